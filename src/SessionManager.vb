''' <summary>
''' Logins accepted by the claims reception service, kept in memory by user ID.
''' </summary>
Friend Class SessionManager

    ''' <summary>
    ''' Process-wide and keyed with the default comparer, so "User1" and "user1" are separate
    ''' sessions.
    ''' </summary>
    Private Shared ReadOnly sessions As New Dictionary(Of String, SessionInfo)

    Friend Shared Function GetSession(userId As String) As SessionInfo
        Dim info As SessionInfo = Nothing
        ' A Nothing or empty ID returns Nothing before the lookup, since TryGetValue throws
        ' ArgumentNullException for a Nothing key.
        If String.IsNullOrEmpty(userId) OrElse Not sessions.TryGetValue(userId, info) Then Return Nothing
        Return info
    End Function

    Friend Shared Sub CreateSession(userId As String, password As String)
        If String.IsNullOrEmpty(userId) Then Return
        ' A second login for the same ID replaces the entry, so the latest password is kept.
        sessions(userId) = New SessionInfo With {.password = password}
    End Sub

    Friend Shared Sub ClearSession(userId As String)
        If String.IsNullOrEmpty(userId) Then Return
        ' Removing an ID that has no session does nothing.
        sessions.Remove(userId)
    End Sub
End Class

Friend Class SessionInfo
    Friend password As String
End Class
