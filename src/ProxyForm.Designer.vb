<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class ProxyForm
    Inherits Form

    <DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    Private components As System.ComponentModel.IContainer

    <DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.lblProxyServerUrlTitle = New Label()
        Me.lblProxyServerUrl = New Label()
        Me.lblUserId = New Label()
        Me.txtUserId = New TextBox()
        Me.lblPassword = New Label()
        Me.txtPassword = New TextBox()
        Me.btnOK = New Button()
        Me.btnCancel = New Button()
        Me.SuspendLayout()
        '
        'lblProxyServerUrlTitle
        '
        Me.lblProxyServerUrlTitle.AutoSize = True
        Me.lblProxyServerUrlTitle.Location = New Point(12, 15)
        Me.lblProxyServerUrlTitle.Name = "lblProxyServerUrlTitle"
        Me.lblProxyServerUrlTitle.Text = "プロキシサーバ"
        '
        'lblProxyServerUrl
        '
        Me.lblProxyServerUrl.AutoSize = True
        Me.lblProxyServerUrl.Location = New Point(100, 15)
        Me.lblProxyServerUrl.Name = "lblProxyServerUrl"
        '
        'lblUserId
        '
        Me.lblUserId.AutoSize = True
        Me.lblUserId.Location = New Point(12, 48)
        Me.lblUserId.Name = "lblUserId"
        Me.lblUserId.Text = "ユーザID"
        '
        'txtUserId
        '
        Me.txtUserId.Location = New Point(100, 45)
        Me.txtUserId.Name = "txtUserId"
        Me.txtUserId.Size = New Size(220, 20)
        Me.txtUserId.TabIndex = 0
        '
        'lblPassword
        '
        Me.lblPassword.AutoSize = True
        Me.lblPassword.Location = New Point(12, 80)
        Me.lblPassword.Name = "lblPassword"
        Me.lblPassword.Text = "パスワード"
        '
        'txtPassword
        '
        Me.txtPassword.Location = New Point(100, 77)
        Me.txtPassword.Name = "txtPassword"
        Me.txtPassword.Size = New Size(220, 20)
        Me.txtPassword.TabIndex = 1
        Me.txtPassword.UseSystemPasswordChar = True
        '
        'btnOK
        '
        Me.btnOK.DialogResult = DialogResult.OK
        Me.btnOK.Location = New Point(164, 115)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New Size(75, 25)
        Me.btnOK.TabIndex = 2
        Me.btnOK.Text = "OK"
        '
        'btnCancel
        '
        Me.btnCancel.DialogResult = DialogResult.Cancel
        Me.btnCancel.Location = New Point(245, 115)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New Size(75, 25)
        Me.btnCancel.TabIndex = 3
        Me.btnCancel.Text = "キャンセル"
        '
        'ProxyForm
        '
        Me.AcceptButton = Me.btnOK
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New Size(334, 152)
        Me.Controls.Add(Me.lblProxyServerUrlTitle)
        Me.Controls.Add(Me.lblProxyServerUrl)
        Me.Controls.Add(Me.lblUserId)
        Me.Controls.Add(Me.txtUserId)
        Me.Controls.Add(Me.lblPassword)
        Me.Controls.Add(Me.txtPassword)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.btnCancel)
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "ProxyForm"
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.Text = "プロキシ認証"
        Me.ResumeLayout(False)
        Me.PerformLayout()
    End Sub

    Friend WithEvents lblProxyServerUrlTitle As Label
    Friend WithEvents lblProxyServerUrl As Label
    Friend WithEvents lblUserId As Label
    Friend WithEvents txtUserId As TextBox
    Friend WithEvents lblPassword As Label
    Friend WithEvents txtPassword As TextBox
    Friend WithEvents btnOK As Button
    Friend WithEvents btnCancel As Button
End Class
