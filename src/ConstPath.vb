Friend Class ConstPath

    ''' <summary>
    ''' The folder of the library's DLL: its code base, which stays in place when the DLL is
    ''' shadow-copied.
    ''' </summary>
    Friend Shared ReadOnly LibraryFolder As String = Path.GetDirectoryName(New Uri(GetType(ConstPath).Assembly.CodeBase).LocalPath)

    ''' <summary>
    ''' The stored proxy credentials (ユーザID, パスワード); optional, not shipped.
    ''' </summary>
    Friend Shared ReadOnly GCstrInnerProxyInfoFile As String = Path.Combine(LibraryFolder, "InnerProxyInfo.xml")
End Class
