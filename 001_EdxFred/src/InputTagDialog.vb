''' <summary>
''' Modal dialog whose two buttons close it with DialogResult OK or Cancel, so the code that shows
''' it can branch on the value ShowDialog returns.
''' </summary>
Public Class InputTagDialog

    Private Sub Button1_Click(sender As System.Object, e As System.EventArgs) Handles Button1.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Close()

    End Sub


    Private Sub Button2_Click(sender As System.Object, e As System.EventArgs) Handles Button2.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Close()

    End Sub
End Class
