Friend Class RegistryUtil

    ''' <summary>
    ''' A string value under HKEY_LOCAL_MACHINE, or Nothing when the key or value is missing.
    ''' </summary>
    Friend Shared Function GetValue(subKey As String, valueName As String) As String
        Using key = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(subKey)
            If key Is Nothing Then Return Nothing
            Return CStr(key.GetValue(valueName))
        End Using
    End Function
End Class
