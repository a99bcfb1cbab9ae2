''' <summary>
''' The settings file shipped beside the library's DLL: element name and text.
''' </summary>
Friend Class S1CLOfficeClientSetting

    Friend ReadOnly settingDictionary As Dictionary(Of String, String) = XmlUtil.ReadXml(Path.Combine(ConstPath.LibraryFolder, "S1CLOfficeClientSetting.xml"))
End Class
