''' <summary>
''' User control for editing a list of series ids in a rich edit box, with its own Ctrl+V handling
''' and a context menu for copy, paste and clear.
''' </summary>
Public Class ucSearchForSeriesIds
    Private Sub ucSearchForSeriesIds_Load(sender As Object, e As EventArgs) Handles MyBase.Load

    End Sub

    Private Sub SeriesIdsRichEditBox_KeyDown(sender As Object, e As KeyEventArgs) Handles SeriesIdsRichEditBox.KeyDown
        ' Ctrl+V is swallowed and clipboard text is appended to the end as plain text, whatever
        ' the caret or selection.
        If e.Control AndAlso e.KeyCode = Keys.V Then
            e.SuppressKeyPress = True
            Me.SeriesIdsRichEditBox.Text += Clipboard.GetText()
        End If
    End Sub

    Private Sub CopyToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles CopyToolStripMenuItem.Click
        SeriesIdsRichEditBox.Copy()
    End Sub

    Private Sub PasteToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles PasteToolStripMenuItem.Click
        ' With a selection, the caret moves to the end first, so the paste appends instead of
        ' replacing the selected text.
        If (SeriesIdsRichEditBox.SelectionLength > 0) Then
            Me.SeriesIdsRichEditBox.Select(SeriesIdsRichEditBox.Text.Length, 0)
        End If
        SeriesIdsRichEditBox.Paste()
    End Sub

    Private Sub ClearToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ClearToolStripMenuItem.Click
        SeriesIdsRichEditBox.Clear()
    End Sub
End Class
