Public Class frmDimensionFilter
    Dim dimensionId As String
    Dim dimensionName As String
    Dim dimensionPosition As Int32
    Public filterIds As New List(Of String)
    Public originalItems As New List(Of String)
    Public checkedItems As New List(Of Boolean)

    Public Sub New(dimensionId As String, dimensionName As String, dimensionPosition As Int32)
        ' Initializes a new form
        Me.dimensionId = dimensionId
        Me.dimensionName = dimensionName
        Me.dimensionPosition = dimensionPosition
        InitializeComponent()
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.Text = $"{dimensionName} ({dimensionId})"
    End Sub

    Private Sub frmDimensionFilter_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' The form loads by circulating through the filters and setting values for both the filtered list
        ' and an aggregated selection text block (bottom of the form for ease of overview)
        UpdateSummarizedSelection()
        ' originalItems, checkedItems and filterIds are parallel lists and must be filled to the
        ' same length before the form is shown. Each SetItemChecked raises ItemCheck, which writes
        ' the same value back.
        For i = 0 To originalItems.Count - 1
            chckdListBox.Items.Add(originalItems(i))
            chckdListBox.SetItemChecked(i, checkedItems(i))
        Next
    End Sub

    Private Sub txtFilterInput_TextChanged(sender As Object, e As EventArgs) Handles txtFilterInput.TextChanged
        ' If a user starts typing something in the search box, filters out everything that does not match the search term
        chckdListBox.Items.Clear()
        For i = 0 To originalItems.Count - 1
            ' The match ignores case, and an empty search shows every item.
            If originalItems(i).ToLower().Contains(txtFilterInput.Text.ToLower()) Then
                chckdListBox.Items.Add(originalItems(i), checkedItems(i))
            End If
        Next
    End Sub

    Private Sub chckdListBox_ItemCheck(sender As Object, e As ItemCheckEventArgs) Handles chckdListBox.ItemCheck
        ' While items are being checked from the filtered list (selection is happening), each check is also
        ' being reflected in the underlying storage list
        Dim itemValue = chckdListBox.Items.Item(e.Index)
        ' ItemCheck fires before the state changes, so the new state comes from e.NewValue.
        ' Duplicate names resolve to the first match in originalItems.
        Dim foundIdx As Int32 = originalItems.IndexOf(itemValue)
        checkedItems(foundIdx) = CType(e.NewValue, Boolean)

        ' Update the aggregate selection text block with the current selection
        UpdateSummarizedSelection()

    End Sub


    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        ' No need to do anything with the captured selection
        Me.Close()
    End Sub

    Private Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click
        ' Save changes into a new list and throw the list to the event which is handled in the calling class
        Dim newFilterIds As New List(Of String)
        Dim newFilterNames As New List(Of String)

        ' Hidden items are included, and the output keeps the order of originalItems.
        For i = 0 To checkedItems.Count - 1
            If checkedItems(i) = True Then
                newFilterIds.Add(filterIds.Item(i))
                newFilterNames.Add(originalItems.Item(i))
            End If
        Next

        RaiseEvent SaveFilters(dimensionPosition, dimensionId, newFilterIds, newFilterNames)
        Me.Close()
    End Sub


    Private Sub btnResetFilters_Click(sender As Object, e As EventArgs) Handles btnResetFilters.Click
        ' Reset the storage list and the filtered list fully
        For i = 0 To chckdListBox.Items.Count - 1
            chckdListBox.SetItemChecked(i, False)
        Next
        ' The second loop also clears items hidden by the search.
        For i = 0 To checkedItems.Count - 1
            checkedItems(i) = False
        Next
        UpdateSummarizedSelection()
    End Sub

    Private Sub btnRevertSelection_Click(sender As Object, e As EventArgs) Handles btnRevertSelection.Click
        ' Revert both visual and underlying list selection
        For i = 0 To chckdListBox.Items.Count - 1
            ' Only items visible under the current search are inverted; ItemCheck carries each
            ' change into checkedItems.
            chckdListBox.SetItemChecked(i, Not chckdListBox.GetItemChecked(i))
        Next
    End Sub

    Private Sub UpdateSummarizedSelection()
        ' Update the aggregate selection box and the selected items count
        Dim currentlyChecked = checkedItems.FindAll(Function(checked) checked)
        ' For example, "3/15 selected".
        lblSelectedCount.Text = currentlyChecked.Count.ToString() + "/" + originalItems.Count.ToString() + " selected"

        If currentlyChecked.Count = 0 Then
            lblSelectedFilters.Text = "<Any>"
            Return
        End If

        lblSelectedFilters.Text = ""
        For i = 0 To checkedItems.Count - 1
            If checkedItems(i) Then
                lblSelectedFilters.Text = (lblSelectedFilters.Text + ", " + originalItems.Item(i)).TrimStart(",", " ")
                ' A summary over 83 characters is cut to 81 plus "...", so a 90-character text
                ' shows as 84.
                If lblSelectedFilters.Text.Length > 83 Then
                    lblSelectedFilters.Text = lblSelectedFilters.Text.Substring(0, 81) + "..."
                    Exit For
                End If
            End If
        Next
    End Sub

    Public Event SaveFilters(dimensionPosition As Int32, dimensionId As String, filterIds As List(Of String), filterNames As List(Of String))

End Class
