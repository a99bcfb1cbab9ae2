''' <summary>
''' A file or key could not be encrypted or decrypted.
''' </summary>
Public Class CryptException
    Inherits Exception

    Public Sub New(message As String, innerException As Exception)
        MyBase.New(message, innerException)
    End Sub
End Class
