Friend Class ConstNetwork

    ''' <summary>
    ''' The claims reception service, from the settings file.
    ''' </summary>
    Friend Shared ReadOnly URL As String = New S1CLOfficeClientSetting().settingDictionary("URL")
End Class
