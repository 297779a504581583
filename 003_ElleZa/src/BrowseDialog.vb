' A modal dialog that collects an instrument search string, a sector, a field and override
' specification and a maximum item count, pre-filled from the last values stored on the shared
' DatabaseManager. SectorList index 0 is "All", and index i holds yellowKeys entry i-1; the field
' browser relies on that offset. A function key mapped to a yellow key appends it to the search
' text and selects the matching sector. On OK, a trailing yellow-key word in the search text is
' moved into the sector choice. The field and override browsers write their results back into the
' text boxes.
Option Explicit On
Public Class BrowseDialog
    Private manager As DatabaseManager   'Contains connection information
    Public Sub New(ByRef mgr As DatabaseManager)

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        manager = mgr
        InstrumentSearchText.Text = manager.lastInstrumentSearch
        fieldSpecification.Text = manager.lastFieldSpecification
        overrideSpecification.Text = manager.lastOverrideSpecification
        Dim i, item As Integer
        Dim key As Object
        item = 0
        SectorList.Items.Add("All")
        ' Counting starts at 1 because "All" already occupies index 0; if no key matches the last
        ' search, item stays 0 and "All" is selected.
        i = 1
        For Each key In manager.yellowKeys
            SectorList.Items.Add(key)
            If key = manager.lastYellowKeySearch Then item = i
            i = i + 1
        Next
        SectorList.SelectedIndex = item
        SetMaxItems(manager.lastMaxItemsReturned)
    End Sub

    Public Sub SetMaxItems(ByVal val As Integer)
        Dim tmp As String
        ' The list holds text items, so the count is converted to a string before it is matched
        ' against them.
        tmp = val
        itemsReturnedList.SelectedItem = tmp
    End Sub

    Public Function GetMaxitems() As Integer
        GetMaxitems = itemsReturnedList.SelectedItem
    End Function

    Private Sub OKButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OKButton.Click
        ' Runs before closing so a sector typed at the end of the search text is reflected in
        ' SectorList and removed from the text.
        StripYellowKey()
        DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub CancelButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles myCancelButton.Click
        DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub fieldBrowseButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles fieldBrowseButton.Click
        Dim theDialog As fieldBrowse
        Dim result As DialogResult
        Dim idx As Int32
        idx = SectorList.SelectedIndex
        ' idx - 1 undoes the offset added by the "All" entry, mapping the list position back to
        ' the yellowKeys position.
        theDialog = New fieldBrowse(manager, manager.YellowKeyText(idx - 1), "All", fieldSpecification.Text)
        result = theDialog.ShowDialog
        If result = DialogResult.OK Then
            Dim selectItems() As String
            selectItems = theDialog.GetSelectedFieldNames()
            If Not selectItems Is Nothing Then
                ' Only the first selected field name is kept.
                If selectItems.Count > 0 Then fieldSpecification.Text = selectItems(0)
            End If
        End If
    End Sub

    Private Sub overrideBrowseButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles overrideBrowseButton.Click
        Dim fieldName As String
        fieldName = fieldSpecification.Text
        ' An empty field falls back to PX_LAST, so the override browser always gets a field name.
        If Len(fieldName) = 0 Then fieldName = "PX_LAST"
        Me.Cursor = Cursors.WaitCursor
        Dim theDialog As overrideBrowseDialog
        theDialog = New overrideBrowseDialog(manager, fieldName, overrideSpecification.Text)
        ' The wait cursor covers only construction of the override dialog, not its display.
        Me.Cursor = Cursors.Default
        ' The dialog is shown only when it reports itself valid; otherwise the override text is
        ' left unchanged.
        If theDialog.isValid Then

            Dim result As DialogResult = theDialog.ShowDialog
            If result = DialogResult.OK Then
                overrideSpecification.Text = theDialog.OverrideTextBox.Text
            End If
        End If

    End Sub

    Public Sub StripYellowKey()
        Dim tmpStr As String
        Dim idx As Integer
        tmpStr = InstrumentSearchText.Text.Trim
        ' Example: "IBM US equity" splits at the last space, giving "Equity" after proper-casing;
        ' if that is a yellow key, the sector is selected and the text becomes "IBM US". Text
        ' without a space is left alone.
        idx = tmpStr.LastIndexOf(" ")
        If idx >= 0 Then
            Dim tmpKey As String
            tmpKey = StrConv(tmpStr.Substring(idx + 1), vbProperCase)
            If manager.IsYellowKey(tmpKey) Then
                SectorList.SelectedIndex = SectorList.FindString(tmpKey)
                InstrumentSearchText.Text = tmpStr.Substring(0, idx)
            End If
        End If
    End Sub

    Private Sub InstrumentSearchText_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles InstrumentSearchText.KeyDown
        If e.Modifiers = Keys.None Then
            Dim tmpStr As String
            tmpStr = manager.FunctionKeyToYellowKey(e.KeyCode)
            If Len(tmpStr) > 0 Then
                ' Stripping first makes a new key replace an existing trailing key instead of
                ' adding a second one.
                StripYellowKey()
                InstrumentSearchText.Text = InstrumentSearchText.Text + " " + StrConv(tmpStr, vbLowerCase)
                InstrumentSearchText.SelectionStart = 999 ' Forces the selection point to the end
                SectorList.SelectedIndex = SectorList.FindString(tmpStr)
                ' Suppressing the key stops the function key from reaching the text box once it
                ' has been handled.
                e.SuppressKeyPress = True
            End If
        End If
    End Sub

    Private Sub SectorList_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles SectorList.KeyDown
        ' Only unmodified keys are mapped, so modified function keys keep their normal behaviour.
        If e.Modifiers = Keys.None Then
            Dim tmpStr As String
            tmpStr = manager.FunctionKeyToYellowKey(e.KeyCode)
            If Len(tmpStr) > 0 Then
                SectorList.SelectedIndex = SectorList.FindString(tmpStr)
                e.SuppressKeyPress = True
            End If
        End If
    End Sub
End Class
