''' <summary>
''' The dialog shared by LoginForm and ProxyForm: a destination shown to the user, then a user ID
''' and password, with OK and Cancel.
''' </summary>
Friend Class CredentialForm

    Friend Property UserId As String
        Get
            Return txtUserId.Text
        End Get
        Set(value As String)
            txtUserId.Text = value
        End Set
    End Property

    Friend Property Password As String
        Get
            Return txtPassword.Text
        End Get
        Set(value As String)
            txtPassword.Text = value
        End Set
    End Property
End Class
