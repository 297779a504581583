''' <summary>
''' Edits the manager's per-sector lists of default static fields, where entry 0 of
''' defaultStaticFields is the "All" list and each later entry matches a yellow key shown in
''' sectorList. Only one sector is shown in the list view at a time: SynchronizeFieldList writes the
''' visible rows back to the manager's array for the sector being left and fills the view for the
''' new one, so sector selection, OK and the edit-all path all go through it. Each row holds the
''' displayed name, a description and the bare field name in a third subitem that has no column.
''' RetrieveFieldList builds "field(alias)" strings from the rows and PopulateFieldList splits them
''' back, while hasEdits lets Cancel ask before throwing changes away.
''' </summary>
Public Class defaultFieldsDialog

    Dim manager As DatabaseManager
    ''' <summary>
    ''' Index into manager.defaultStaticFields of the sector now in the list view, where 0 is "All"
    ''' and -1 means no sector is loaded, so nothing gets saved on the next switch.
    ''' </summary>
    Dim currentSector As Int32 = -1
    ''' <summary>
    ''' Set by every add, remove, move, rename and edit-all change, and read only by the Cancel
    ''' handler.
    ''' </summary>
    Dim hasEdits = False

    ''' <summary>
    ''' Rebuilds every row from stored specs, with fName passed to SplitFieldSpec, its return value
    ''' used as the field name and the ByRef currentAc used as the displayed name when it is not
    ''' empty. A Nothing array leaves the view empty. Descriptions are only placeholders until
    ''' LookupDescriptions runs.
    ''' </summary>
    Public Sub PopulateFieldList(ByRef fieldNames() As String)

        Dim fieldName As String
        Dim subItems() As String
        Dim currentAc As String
        Dim item As ListViewItem

        fieldList.Items.Clear()
        If Not fieldNames Is Nothing Then

            For Each fName In fieldNames
                ' field name may include an alias in parentheses
                currentAc = Nothing
                fieldName = manager.SplitFieldSpec(currentAc, fName)
                ' Three subitems are filled but only two columns exist, so subItems(2) keeps the
                ' bare field name out of sight for later lookups.
                ReDim subItems(2)
                If Len(currentAc) > 0 Then
                    subItems(0) = currentAc
                Else
                    subItems(0) = fieldName   ' make sure column #1 has non-blank text
                End If
                subItems(1) = "..."
                subItems(2) = fieldName

                item = New ListViewItem(subItems)
                fieldList.Items.Add(item)
            Next

        End If

    End Sub

    ''' <summary>
    ''' Walks the rows in display order, and the order is kept. With the flag set it returns bare
    ''' field names only. Otherwise a renamed row comes back as its spec, for example field ABC
    ''' shown as Close gives "ABC(Close)", while an unrenamed row gives just "ABC". An empty view
    ''' gives a zero-length array, because the bound is Count - 1 = -1.
    ''' </summary>
    Public Function RetrieveFieldList(ByVal bloombergOnly As Boolean) As String()

        Dim nItems As Int32 = fieldList.Items.Count - 1

        Dim fieldNames(nItems) As String
        Dim subItems As System.Windows.Forms.ListViewItem.ListViewSubItemCollection
        Dim currentField As String
        Dim currentAlias As String
        Dim item As ListViewItem

        Dim iField As Int32 = 0
        For Each item In fieldList.Items
            subItems = item.SubItems
            currentField = subItems(2).Text
            If Not bloombergOnly Then
                ' include any field alias to attribute name
                currentAlias = subItems(0).Text
                ' Column 0 matching the field name means no alias, so none is added to the spec.
                If currentAlias <> currentField Then
                    ' field has been renamed
                    currentField = currentField & "(" & currentAlias & ")"
                End If
            End If
            fieldNames(iField) = currentField
            iField += 1
        Next


        Return fieldNames

    End Function

    ''' <summary>
    ''' Row i is matched with fieldInfo(i), so this relies on GetFieldInfo returning one entry per
    ''' name in the same order as the rows it was given.
    ''' </summary>
    Public Sub LookupDescriptions()

        Dim fieldNames() As String
        Dim fieldInfo() As BloomFieldInfo

        fieldNames = RetrieveFieldList(True)
        fieldInfo = manager.GetFieldInfo(fieldNames, True, False)

        Dim info As BloomFieldInfo
        Dim item As ListViewItem
        Dim subItems As System.Windows.Forms.ListViewItem.ListViewSubItemCollection
        For i = 0 To fieldNames.Count - 1
            info = fieldInfo(i)
            item = fieldList.Items(i)
            subItems = item.SubItems
            subItems(1).Text = fieldInfo(i).description
            item.ToolTipText = "Bloomberg Field: " & fieldInfo(i).mnemonic & vbNewLine & vbNewLine & _
                fieldInfo(i).documentation
        Next

    End Sub

    ''' <summary>
    ''' Does nothing when the sector is unchanged, which also stops a repeated selection event from
    ''' reloading the view and losing unsaved row order.
    ''' </summary>
    Private Sub SynchronizeFieldList(ByVal newSector As Int32)

        If newSector <> currentSector Then

            If currentSector >= 0 Then
                ' save the field list retrieved from the control to
                ' the default fields array
                Dim fieldList() As String
                ' Aliases are kept, so renames made in the view survive into the manager's array.
                fieldList = RetrieveFieldList(False)
                manager.defaultStaticFields(currentSector) = fieldList
                If currentSector = 0 Then
                    manager.DoAllListCleanup()
                End If
            End If

            currentSector = newSector

            ' Passing -1 only commits the current rows and leaves the view's contents in place,
            ' which editAllButton_Click depends on.
            If newSector >= 0 Then

                ' update the control from the default fields array
                Dim fieldList() As String
                fieldList = CType(manager.defaultStaticFields(currentSector), String())
                PopulateFieldList(fieldList)
                LookupDescriptions()

            End If

        End If

    End Sub

    ''' <summary>
    ''' The manager is kept for the dialog's lifetime, and every sector list read or written goes
    ''' through it.
    ''' </summary>
    Public Sub New(ByRef mgr As DatabaseManager)

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        manager = mgr

        fieldList.View = View.Details
        fieldList.ShowItemToolTips = True

        fieldList.Columns.Add("Name", 90)
        ' The description column takes the rest of the width after the 90-pixel name column and a
        ' 5-pixel margin, for example a 400-pixel view gives 305.
        fieldList.Columns.Add("Description", fieldList.Width - 5 - 90)

        Dim selectedIndex = 0
        ' "All" goes at index 0, so list index i matches defaultStaticFields(i) and yellowKeys(i -
        ' 1).
        sectorList.Items.Add("All")
        Dim iSector As Int32 = 1

        For Each key In manager.yellowKeys
            sectorList.Items.Add(key)
            If key = manager.lastYellowKeySearch Then selectedIndex = iSector
            iSector += 1
        Next

        ' Reset to -1 so that the selection change below loads the chosen sector without first
        ' saving an empty view over a stored list.
        currentSector = -1
        sectorList.SelectedIndex = selectedIndex
        ' Cleared after the load because filling the first sector is not a user edit.
        hasEdits = False

    End Sub

    Private Sub sectorList_SelectedValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles sectorList.SelectedValueChanged
        SynchronizeFieldList(sectorList.SelectedIndex)
    End Sub

    ''' <summary>
    ''' The browse dialog is given the key text for currentSector - 1 because sector indexes are
    ''' offset by one from the yellow key list.
    ''' </summary>
    Private Sub addButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles addButton.Click

        Dim browseDialog As New fieldBrowse(manager, manager.YellowKeyText(currentSector - 1), "Static", Nothing)

        Dim rv As DialogResult
        rv = browseDialog.ShowDialog()

        If rv = DialogResult.OK Then

            ' get the fields to add
            Dim fieldsToAdd() As String
            fieldsToAdd = browseDialog.GetSelectedFieldNames()

            If Not fieldsToAdd Is Nothing Then

                Dim fieldInfo As BloomFieldInfo
                Dim item As ListViewItem
                Dim selectedIndices As System.Windows.Forms.ListView.SelectedIndexCollection
                Dim existingFields() As String
                Dim defaultFields() As String
                Dim fieldName As String
                Dim isOK As Boolean
                Dim insertAt As Int32
                Dim inserted As Boolean
                For Each fieldName In fieldsToAdd
                    ' Names are upper-cased before validation so the duplicate checks compare the
                    ' same case as the stored mnemonics.
                    fieldName = StrConv(fieldName, VbStrConv.Uppercase)
                    fieldInfo = manager.GetFieldInfo(fieldName, True)
                    If fieldInfo.isValid Then

                        ' check that the same field is not already present in this
                        ' sector or '*' meta-sector as appropriate
                        isOK = True

                        ' Only specific sectors are checked against "All". While editing "All"
                        ' itself only the in-view check below applies.
                        If currentSector > 0 Then

                            defaultFields = manager.defaultStaticFields(0)
                            ' Stored "All" entries may carry an alias, so compare their bare field names.
                            If Not defaultFields Is Nothing Then
                                Dim allAlias As String = Nothing
                                ' The ByRef alias goes into a throwaway variable, and only the
                                ' bare names returned are compared.
                                defaultFields = Array.ConvertAll(Of String, String)(defaultFields, _
                                    Function(spec As String) manager.SplitFieldSpec(allAlias, spec))
                            End If

                            If Not defaultFields Is Nothing AndAlso defaultFields.Contains(fieldName) Then
                                MsgBox("Field '" & fieldName & "' has already been added to All sectors", MsgBoxStyle.Exclamation)
                                isOK = False
                            End If

                        End If

                        If isOK Then

                            ' The flag gives bare names from the hidden subitem, so a renamed row
                            ' still counts as a duplicate.
                            existingFields = RetrieveFieldList(True)
                            If existingFields.Contains(fieldName) Then
                                MsgBox("Field '" & fieldName & "' has already been added to this sector", MsgBoxStyle.Exclamation)
                                isOK = False
                            End If

                        End If

                        If isOK Then

                            ' New rows use the mnemonic for both the shown and the hidden name, so
                            ' they start with no alias.
                            item = New ListViewItem(New String() {fieldInfo.mnemonic, fieldInfo.description, fieldInfo.mnemonic})
                            item.ToolTipText = fieldInfo.documentation

                            selectedIndices = fieldList.SelectedIndices()
                            inserted = False
                            If selectedIndices.Count >= 1 Then
                                insertAt = selectedIndices(0)
                                ' A new row goes before the selected row, except when the last row
                                ' or nothing is selected, where it is appended at the end.
                                If insertAt < fieldList.Items.Count - 1 Then
                                    fieldList.Items.Insert(insertAt, item)
                                    inserted = True
                                End If
                            End If
                            If Not inserted Then fieldList.Items.Add(item)
                            hasEdits = True

                        End If

                    Else

                        MsgBox("Invalid field name: " & fieldName, MsgBoxStyle.Exclamation)

                    End If
                Next

            End If

        End If

    End Sub

    Private Sub removeButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles removeButton.Click

        Dim selectedIndices As System.Windows.Forms.ListView.SelectedIndexCollection
        selectedIndices = fieldList.SelectedIndices

        ' The first selected position is remembered so the row that moves into it after removal
        ' can be selected, which lets Delete be pressed again and again.
        Dim nextIndexToSelect As Int32 = -1
        If selectedIndices.Count >= 1 Then
            nextIndexToSelect = selectedIndices(0)
        End If

        Dim selectedItems As System.Windows.Forms.ListView.SelectedListViewItemCollection
        selectedItems = fieldList.SelectedItems

        For Each item In selectedItems
            fieldList.Items.Remove(CType(item, ListViewItem))
            hasEdits = True
        Next

        If nextIndexToSelect >= 0 And nextIndexToSelect < fieldList.Items.Count Then
            fieldList.Items(nextIndexToSelect).Selected = True
        End If

    End Sub

    Private Sub upButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles upButton.Click

        Dim selectedIndices As System.Windows.Forms.ListView.SelectedIndexCollection
        selectedIndices = fieldList.SelectedIndices
        ' Moving works only with exactly one row selected, by removing the row and inserting it
        ' one place higher.
        If selectedIndices.Count = 1 Then
            Dim selectedIndex = selectedIndices(0)
            If selectedIndex > 0 Then
                Dim item As ListViewItem
                item = fieldList.Items(selectedIndex)
                fieldList.Items.RemoveAt(selectedIndex)
                fieldList.Items.Insert(selectedIndex - 1, item)
                hasEdits = True
            End If
        End If

    End Sub

    Private Sub downButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles downButton.Click

        Dim selectedIndices As System.Windows.Forms.ListView.SelectedIndexCollection
        selectedIndices = fieldList.SelectedIndices
        ' Same as moving up, but the row must not already be last.
        If selectedIndices.Count = 1 Then
            Dim selectedIndex = selectedIndices(0)
            If selectedIndex < fieldList.Items.Count - 1 Then
                Dim item As ListViewItem
                item = fieldList.Items(selectedIndex)
                fieldList.Items.RemoveAt(selectedIndex)
                fieldList.Items.Insert(selectedIndex + 1, item)
                hasEdits = True
            End If
        End If

    End Sub

    Private Sub okButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles okButton.Click

        ' Commits the rows on view to the manager before closing, because switching sectors is the
        ' only other point where they are saved.
        SynchronizeFieldList(-1)
        DialogResult = DialogResult.OK
        Close()

    End Sub

    Private Sub cancelButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles myCancelButton.Click

        Dim ok As MsgBoxResult
        ' The question is only asked when something changed, and answering No leaves the dialog
        ' open.
        If hasEdits = True Then
            ok = MsgBox("Discard all edits?", MsgBoxStyle.YesNo)
        Else
            ok = MsgBoxResult.Yes
        End If
        If ok = MsgBoxResult.Yes Then
            DialogResult = DialogResult.Cancel
            Close()
        End If

    End Sub

    Private Sub RenameButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RenameButton.Click

        Dim selectedIndices As System.Windows.Forms.ListView.SelectedIndexCollection
        selectedIndices = fieldList.SelectedIndices
        If selectedIndices.Count = 1 Then
            Dim selectedIndex = selectedIndices(0)
            Dim listItem = fieldList.Items(selectedIndex)
            Dim subItems As System.Windows.Forms.ListViewItem.ListViewSubItemCollection
            subItems = listItem.SubItems
            Dim fieldName As String
            Dim currentName As String
            fieldName = subItems(2).Text
            ' Column 0 is the item's own Text, which is the alias that RetrieveFieldList compares
            ' with subItems(2).
            currentName = subItems(0).Text
            Dim newName As String
            newName = InputBox("Enter name to be used for EViews attribute containing the value from Bloomberg field " & fieldName & ":", _
                "Rename Attribute", currentName)
            ' An empty result, which InputBox also returns on cancel, leaves the name as it was.
            ' Entering the field name again removes the alias on the next save.
            If Len(newName) > 0 Then
                listItem.Text = newName
                hasEdits = True
            End If
        End If

    End Sub

    Private Sub editAllButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles editAllButton.Click

        ' remember our current sector selection
        Dim thisSector = currentSector
        ' Commits the view so the preference string below includes unsaved rows. This also leaves
        ' currentSector at -1.
        SynchronizeFieldList(-1)

        ' convert the preferences array to text for easy editing
        Dim prefString As String
        prefString = manager.GetAttributePreferenceString()

        Dim editDialog As New EditAllDialog(manager, prefString)

        Dim result As DialogResult
        result = editDialog.ShowDialog()

        If result = DialogResult.OK And (editDialog.preferenceTextBox.Text <> prefString) Then

            ' load in new preferences
            manager.SetAttributePreferencesFromString(editDialog.preferenceTextBox.Text, False)
            ' currentSector is -1 here, so the call just reloads the remembered sector from the
            ' newly set preferences and overwrites nothing.
            SynchronizeFieldList(thisSector)
            hasEdits = True

        Else

            ' restore our sector selection and exit
            currentSector = thisSector

        End If

    End Sub

    Private Sub fieldList_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles fieldList.KeyDown
        ' Delete runs the same removal as the Remove button, including reselecting the next row.
        If e.KeyCode = Keys.Delete Then
            Me.removeButton_Click(sender, e)
        End If
    End Sub

    Private Sub sectorList_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles sectorList.KeyDown
        ' Only keys pressed without modifiers are mapped. FindString selects the first entry
        ' starting with the mapped text, and suppressing the key stops the list's own key handling
        ' from changing the selection again.
        If e.Modifiers = 0 Then
            Dim yellowKeyText As String
            yellowKeyText = manager.FunctionKeyToYellowKey(e.KeyCode)
            If Len(yellowKeyText) > 0 Then
                sectorList.SelectedIndex = sectorList.FindString(yellowKeyText)
                e.SuppressKeyPress = True
            End If
        End If
    End Sub
End Class
