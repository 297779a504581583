Public Class DD_DataGridView
    Inherits DataGridView

    Public Sub New()
        AllowMultiRowDrag = False 'Set True to support multi-row drag and drop. One may also want to set SelectionMode = DataGridViewSelectionMode.FullRowSelect
    End Sub

    Private _AllowMultiRowDrag As Boolean
    Public Property AllowMultiRowDrag() As Boolean
        Get
            Return _AllowMultiRowDrag
        End Get
        Set(ByVal value As Boolean)
            _AllowMultiRowDrag = value
        End Set
    End Property

    'Get the selected DataGridView via DragAndDropGrid.SelectedRows
    'SelectedCells does not appear to work for drop and drop. No matter, mostly one needs to work with selected rows
    Private dragBoxFromMouseDown As Rectangle
    Private rowIndexFromMouseDown As Integer
    Private lastLeftMouseDownArgs As System.Windows.Forms.MouseEventArgs = Nothing
    Protected Overrides Sub OnMouseDown(e As System.Windows.Forms.MouseEventArgs)
        If (e.Button And Windows.Forms.MouseButtons.Left) = MouseButtons.Left Then
            'Don't start a drag yet, not until the cursor has moved sufficiently away by the end of qualifying for a drag & drop operation
            rowIndexFromMouseDown = Me.HitTest(e.X, e.Y).RowIndex
            If (rowIndexFromMouseDown <> -1) Then
                'set the drag box to a rectange of about same width and height as a drag rectangle based on the current mouse location
                Dim dragSize As Size = SystemInformation.DragSize
                ' The box is centred on the press point; a 4x4 drag size at (100, 50) gives a box
                ' from (98, 48) to (102, 52).
                dragBoxFromMouseDown = New Rectangle(New Point(e.X - (dragSize.Width / 2), e.Y - (dragSize.Height / 2)), dragSize)

                lastLeftMouseDownArgs = e 'cache a reference to the Mouse Down event args, since Mouse Down normally clears the selection

                ' Pressing with more than one row selected turns on multi-row mode, which skips
                ' the base handler below and keeps that selection.
                If Me.SelectedRows.Count > 1 Then  'make sure that at least two rows are selected for a drag.
                    AllowMultiRowDrag = True
                End If

                If AllowMultiRowDrag = True Then Exit Sub 'make sure to avoid clearing other selections inside the original OnMouseDown event
            Else 'the row is -1, then click is in an edit or insert row, so reset the drag area
                ' No row under the pointer, so the drag state is cleared and later moves and
                ' releases do nothing special.
                dragBoxFromMouseDown = Rectangle.Empty
                lastLeftMouseDownArgs = Nothing
            End If
        End If
        MyBase.OnMouseDown(e)
    End Sub

    Protected Overrides Sub OnMouseUp(ByVal e As System.Windows.Forms.MouseEventArgs)
        'If the previous OnMouseDown event was canceled in order to preserve the users multiple selection, then fire the original MouseDown event
        If lastLeftMouseDownArgs IsNot Nothing AndAlso (e.Button And Windows.Forms.MouseButtons.Left) = MouseButtons.Left Then
            ' Base press handling was deferred in multi-row mode; it runs now on release, after
            ' any drag has ended.
            If AllowMultiRowDrag = True Then
                MyBase.OnMouseDown(lastLeftMouseDownArgs) 're-fire the previously cached left mouse down event, so the selection is inadvertently cleared
            End If
        End If

        MyBase.OnMouseUp(e)
    End Sub

    Protected Overrides Sub OnMouseMove(ByVal e As System.Windows.Forms.MouseEventArgs)
        If lastLeftMouseDownArgs IsNot Nothing AndAlso (e.Button And Windows.Forms.MouseButtons.Left) = MouseButtons.Left Then  'If not in a drag, do not do anything.
            ' Moves inside the drag box are swallowed, so the grid neither starts a drag nor
            ' extends the selection until the pointer leaves it.
            If (dragBoxFromMouseDown <> Rectangle.Empty AndAlso _
               Not dragBoxFromMouseDown.Contains(e.X, e.Y)) Then
                ' Leaving the box also sets multi-row mode, so the release replays the cached
                ' press.
                AllowMultiRowDrag = True

                'if single row drag then highlight the row as it will not have through MouseDown when the drag starts
                Me.Rows(rowIndexFromMouseDown).Selected = True
                MyBase.OnMouseMove(e)
            End If
        Else
            ' Any move without a cached left press resets the mode, limiting it to one press, drag
            ' and release.
            AllowMultiRowDrag = False
            MyBase.OnMouseMove(e)
        End If
    End Sub
End Class
