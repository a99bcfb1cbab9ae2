''' <summary>
''' A file, folder or registry value could not be used.
''' </summary>
Public Class DataAccessException
    Inherits Exception

    ''' <summary>
    ''' True when the message is the signing tool's own error message.
    ''' </summary>
    Public ReadOnly Property IsToolError As Boolean

    Public Sub New(message As String, Optional isToolError As Boolean = False)
        MyBase.New(message)
        Me.IsToolError = isToolError
    End Sub
End Class
