''' <summary>
''' Preferences form whose OK button trims the entered API key and closes with OK only when the key
''' is non-empty; clicking the link label passes its text to Process.Start.
''' </summary>
Public Class ServerPreferencesDialog

    Private Sub OKButton_Click(sender As System.Object, e As System.EventArgs) Handles OKButton.Click
        ApiKeyTextBox.Text = Trim(ApiKeyTextBox.Text)
        If Len(ApiKeyTextBox.Text) > 0 Then
            Me.DialogResult = System.Windows.Forms.DialogResult.OK
            Me.Close()
        Else
            MsgBox("Please enter your API key.")
        End If
    End Sub

    Private Sub LinkLabel1_Click(sender As System.Object, e As System.EventArgs) Handles LinkLabel1.Click
        Process.Start(LinkLabel1.Text)
    End Sub
End Class
