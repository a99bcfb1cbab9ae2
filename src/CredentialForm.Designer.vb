<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class CredentialForm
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
        Me.lblTargetTitle = New Label()
        Me.lblTarget = New Label()
        Me.lblUserId = New Label()
        Me.txtUserId = New TextBox()
        Me.lblPassword = New Label()
        Me.txtPassword = New TextBox()
        Me.btnOK = New Button()
        Me.btnCancel = New Button()
        Me.SuspendLayout()
        '
        'lblTargetTitle
        '
        Me.lblTargetTitle.AutoSize = True
        Me.lblTargetTitle.Location = New Point(12, 15)
        Me.lblTargetTitle.Name = "lblTargetTitle"
        '
        'lblTarget
        '
        Me.lblTarget.AutoSize = True
        Me.lblTarget.Location = New Point(100, 15)
        Me.lblTarget.Name = "lblTarget"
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
        'CredentialForm
        '
        Me.AcceptButton = Me.btnOK
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New Size(334, 152)
        Me.Controls.Add(Me.lblTargetTitle)
        Me.Controls.Add(Me.lblTarget)
        Me.Controls.Add(Me.lblUserId)
        Me.Controls.Add(Me.txtUserId)
        Me.Controls.Add(Me.lblPassword)
        Me.Controls.Add(Me.txtPassword)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.btnCancel)
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "CredentialForm"
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.ResumeLayout(False)
        Me.PerformLayout()
    End Sub

    Friend WithEvents lblTargetTitle As Label
    Friend WithEvents lblTarget As Label
    Friend WithEvents lblUserId As Label
    Friend WithEvents txtUserId As TextBox
    Friend WithEvents lblPassword As Label
    Friend WithEvents txtPassword As TextBox
    Friend WithEvents btnOK As Button
    Friend WithEvents btnCancel As Button
End Class
