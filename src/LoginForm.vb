''' <summary>
''' Asks for the user ID and password for the claims reception service.
''' </summary>
Friend Class LoginForm
    Inherits CredentialForm

    Friend Sub New()
        Text = "ログイン"
        lblTargetTitle.Text = "接続先"
    End Sub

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
            Return lblTarget.Text
        End Get
        Set(value As String)
            lblTarget.Text = value
        End Set
    End Property
End Class
