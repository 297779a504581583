''' <summary>
''' Lets the user choose field names. A search fills a two-column list, using the yellow-key and
''' field-type filters fixed in the constructor, and the first 25 rows then get tooltips from a
''' second, batched GetFieldInfo call. OK or a double-click validates the choice and closes the
''' dialog. The caller then reads GetSelectedFieldNames, which falls back to the search box text.
''' </summary>
Public Class fieldBrowse
    Dim manager As DatabaseManager
    Dim yellowKeyFilter As String
    Dim fieldTypeFilter As String

    Sub New(ByRef mgr As DatabaseManager, ByVal yellowKeyText As String, ByVal fieldType As String, ByVal initialSearchText As String)

        ' This call is required by the designer.
        InitializeComponent()
        manager = mgr
        yellowKeyFilter = yellowKeyText
        fieldTypeFilter = fieldType
        Me.fieldList.View = View.Details
        Me.fieldList.ShowItemToolTips = True
        Me.fieldList.Columns.Add("Name", 110)
        Me.fieldList.Columns.Add("Description", 200)
        Me.FieldSearchBox.Text = initialSearchText
    End Sub

    ''' <summary>
    ''' Selected rows win. With no selection, it returns the trimmed, upper-cased search text as a
    ''' one-element array. It returns Nothing when both are empty.
    ''' </summary>
    Public Function GetSelectedFieldNames() As String()

        If fieldList.SelectedItems.Count > 0 Then
            Dim i As Integer
            Dim names(fieldList.SelectedItems.Count - 1) As String
            Dim item As ListViewItem
            For i = 0 To fieldList.SelectedItems.Count - 1
                item = fieldList.SelectedItems(i)
                names(i) = item.Text
            Next
            Return names
        Else
            Dim searchText As String = Me.FieldSearchBox.Text.Trim().ToUpper()
            If Len(searchText) > 0 Then
                Dim names(0) As String
                names(0) = searchText
                Return names
            End If
            Dim names2() As String
            names2 = Nothing
            Return Nothing
        End If
    End Function


    Private Sub okButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles okButton.Click
        Dim doClose As Boolean
        ' An empty box closes the dialog too, so GetSelectedFieldNames then returns Nothing.
        ' Otherwise the typed text must match a listed name, ignoring case, or be confirmed by the
        ' database.
        If fieldList.SelectedItems.Count > 0 Or Len(Trim(FieldSearchBox.Text)) = 0 Then
            doClose = True
        Else
            doClose = False
            For i As Integer = 0 To fieldList.Items.Count - 1
                Dim item As ListViewItem = fieldList.Items(i)
                ' This comparison uses the untrimmed box text, so " px" does not match a row "PX".
                ' Such a name falls through to the database check, which trims it.
                If item.Text.ToUpper = FieldSearchBox.Text.ToUpper Then
                    doClose = True
                    Exit For
                End If
            Next
            If Not doClose Then
                ' Check database
                Dim newFieldName As String
                newFieldName = FieldSearchBox.Text.ToUpper()
                newFieldName = newFieldName.Trim().ToUpper()
                Dim fld As BloomFieldInfo = manager.GetFieldInfo(newFieldName, True)
                doClose = fld.isValid
                If doClose Then
                    ' Writing back the normalized name makes GetSelectedFieldNames return exactly
                    ' the name that was validated.
                    Me.FieldSearchBox.Text = newFieldName
                End If
            End If
        End If
        If doClose Then
            Me.DialogResult = Windows.Forms.DialogResult.OK
            Me.Close()
        Else
            ' The dialog stays open so the user can correct the name.
            MsgBox("Invalid field name: " + Me.FieldSearchBox.Text, MsgBoxStyle.Exclamation)
        End If
    End Sub

    Private Sub searchButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles searchButton.Click
        Dim showCount As Integer
        Dim newNames() As String
        If Len(Trim(Me.FieldSearchBox.Text)) > 0 Then
            Me.Cursor = Cursors.WaitCursor
            Dim fields As ArrayList = manager.SearchFieldInfo(Me.FieldSearchBox.Text, Me.yellowKeyFilter, Me.fieldTypeFilter, False)
            Me.Cursor = Cursors.Default
            Me.fieldList.Items.Clear()
            Dim i As Integer
            Dim item As ListViewItem
            For i = 0 To fields.Count - 1
                Dim subitems(1) As String
                subitems(0) = fields(i).Mnemonic
                subitems(1) = fields(i).Description
                item = New ListViewItem(subitems)
                item.ToolTipText = fields(i).Documentation
                Me.fieldList.Items.Add(item)
            Next
            showCount = Me.fieldList.Items.Count
            ' Tooltips are re-fetched for at most 25 rows. With 40 results, only rows 0 to 24 are
            ' requested and rows 25 to 39 keep their search tooltips.
            If showCount > 25 Then
                showCount = 25
            End If
            ' With zero results, showCount is 0 and this creates an empty array for the lookup.
            ReDim newNames(showCount - 1)
            Dim pos As Integer = 0
            For i = 0 To showCount - 1
                newNames(i) = fields(i).Mnemonic
            Next
            Dim newInfo As BloomFieldInfo() = manager.GetFieldInfo(newNames, True, False)

            For i = 0 To showCount - 1
                item = Me.fieldList.Items(i)
                ' Row i is paired with newInfo(i) purely by position, matching the order of
                ' newNames.
                item.ToolTipText = newInfo(i).documentation
            Next

        Else
            Me.fieldList.Items.Clear()
        End If
    End Sub
 
    Private Sub fieldBrowse_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load

    End Sub

    Private Sub fieldList_MouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles fieldList.MouseDoubleClick
        ' A double-click runs the same validation as the OK button.
        okButton_Click(sender, e)
    End Sub
End Class
