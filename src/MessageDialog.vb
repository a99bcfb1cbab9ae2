''' <summary>
''' A modal message box with the message ID in its caption. An ID ending in W asks Yes/No.
''' </summary>
Friend Class MessageDialog

    Friend Shared Function ShowMessageDialog(messageId As String, message As String) As DialogResult
        If messageId.EndsWith("W") Then
            Return MessageBox.Show(message, messageId, MessageBoxButtons.YesNo, MessageBoxIcon.Warning)
        End If
        Return MessageBox.Show(message, messageId, MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Function
End Class
