''' <summary>
''' Set by the calling program for unattended runs: the dialogs are replaced by these values.
''' </summary>
Public Class SilentModeManager
    Public Shared silentModeFlag As Boolean
    Public Shared ignoreWarningFlag As Boolean
    Public Shared password As String
    Public Shared proxyUserId As String
    Public Shared proxyPassword As String
    Public Shared additionalData As MemoryStream
End Class
