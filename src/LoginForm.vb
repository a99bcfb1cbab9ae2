''' <summary>
''' Asks for the user ID and password for the claims reception service.
''' </summary>
Friend Class LoginForm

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

    Friend Property ReadOnlyUserId As Boolean
        Get
            Return txtUserId.ReadOnly
        End Get
        Set(value As Boolean)
            txtUserId.ReadOnly = value
        End Set
    End Property

    ''' <summary>
    ''' The destination, shown to the user.
    ''' </summary>
    Friend Property SendURL As String
        Get
            Return lblSendURL.Text
        End Get
        Set(value As String)
            lblSendURL.Text = value
        End Set
    End Property
End Class
