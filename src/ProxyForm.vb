''' <summary>
''' Asks for the user ID and password of the proxy server.
''' </summary>
Friend Class ProxyForm

    ''' <summary>
    ''' The proxy server, shown to the user.
    ''' </summary>
    Friend Property ProxyServerUrl As String
        Get
            Return lblProxyServerUrl.Text
        End Get
        Set(value As String)
            lblProxyServerUrl.Text = value
        End Set
    End Property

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
