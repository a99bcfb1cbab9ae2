''' <summary>
''' Gives this assembly's version as four dotted numbers, for example 1.0.0.0.
''' </summary>
Friend Class VersionUtil

    Friend Shared Function GetDSInstallerVersion() As String
        Return GetType(VersionUtil).Assembly.GetName().Version.ToString()
    End Function
End Class
