''' <summary>
''' Asks for the user ID and password of the proxy server.
''' </summary>
Friend Class ProxyForm
    Inherits CredentialForm

    Friend Sub New()
        Text = "プロキシ認証"
        lblTargetTitle.Text = "プロキシサーバ"
    End Sub

    ''' <summary>
    ''' The proxy server, shown to the user.
    ''' </summary>
    Friend Property ProxyServerUrl As String
        Get
            Return lblTarget.Text
        End Get
        Set(value As String)
            lblTarget.Text = value
        End Set
    End Property
End Class
