''' <summary>
''' Results that the library hands back to its caller.
''' </summary>
Public Class ResultClass

    ''' <summary>
    ''' What the signing tool reported for one submission of claim files.
    ''' </summary>
    Public Class SendResultData
        Public existCode As String
        Public messageId As String
        Public message As String
        Public userID As String
        Public password As String
        Public lastConnectTime As String
        Public arriveNo As String
        Public result As [Enum].Result
        Public HasLoginError As Boolean
        Public arriveDate As Date
    End Class
End Class
