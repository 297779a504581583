Imports System.Data.OleDb
Imports System.Drawing.Printing
Imports System.Threading

Public Class frmPickSeries

    Dim mfrmParent As frmMain
    Public mPrefs As SDMXServerDatabase.SDMXPrefs

    Dim mSdmxWebServiceUrl As String = Nothing
    Public parser As SDMXWebServiceParser

    Dim mdsInfo As DataSetInfo    'data agency
    Dim msServerUrl As String = ""
    Dim msAgencyId As String = ""
    Dim msDataFlowId As String = ""
    Dim msDataFlowDescr As String = ""

    ''' <summary>
    ''' Raised around code-driven changes to SelectAllCB so its CheckedChanged handler does not
    ''' rewrite every row's checkbox.
    ''' </summary>
    Dim mbSkipCheckChange As Boolean      '* = false

    Sub New(ByVal frmParent As Form, ByRef rPrefs As SDMXServerDatabase.SDMXPrefs, ByRef rdsInfo As DataSetInfo, ByRef dimensionFilters As String, ByRef rDsdContents As String, ByRef dimensList As SortedList)

        ' This call is required by the designer.
        InitializeComponent()
        mfrmParent = frmParent
        mPrefs = rPrefs
        mdsInfo = rdsInfo

        mSdmxWebServiceUrl = mPrefs.ServerURL
        parser = mPrefs.parser

        msServerUrl = mPrefs.ServerURL
        msAgencyId = mdsInfo.dsAgencyId
        msDataFlowId = mdsInfo.dsId
        msDataFlowDescr = mdsInfo.dsDescription
        mbSkipCheckChange = False

        mDsdContents = rDsdContents
        mDimensFilters = dimensionFilters
        mdimensList = dimensList
    End Sub

    Private Sub frmPickSeries_HandleDestroyed(sender As Object, e As EventArgs) Handles Me.HandleDestroyed
        ' Reports Cancel whenever the window handle is destroyed.
        Me.DialogResult = DialogResult.Cancel
    End Sub

    Public mDimensFilters As String
    Private mDsdContents As String = ""
    Private mds As DataSet = New DataSet
    Private mCodeListInfo As Hashtable = New Hashtable
    Dim mSelectedRows As Collection = New Collection
    Public mdimensList As SortedList
    Private msErrorMsg As String = ""

    Private Sub frmPickSeries_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        '=================================================
        Dim loStationsTable As DataTable = New DataTable("StationsTable")
        Me.Text = mPrefs.dbName
        CrumbLabel.Text = "Select Series:" & vbCrLf & vbCrLf & "Dataset: " & mdsInfo.dsDescription & _
                          " (" & mdsInfo.dsId & ")" & vbCrLf & "Agency: " & mdsInfo.dsAgencyId
        Dim vsErrMgs As String = ""
        Dim vbIsFirst As Boolean = True

        Dim omStnEnum As IDictionaryEnumerator = Nothing
        Dim dht As Hashtable = parser.GetData(mdsInfo.dsAgencyId, mdsInfo.dsDSDId, msDataFlowId, omStnEnum, vsErrMgs, mDimensFilters, mDsdContents, vbIsFirst)

        ' The message is kept so the hover tooltip on TotalFoundLabel can show it again.
        If vsErrMgs.Length > 0 And Not vsErrMgs.Equals("") Then
            SelectAllCB.Visible = False
            TotalFoundLabel.Text = "No results found. Go back to change your filters selection."
            msErrorMsg = vsErrMgs
            ToolTip1.SetToolTip(TotalFoundLabel, vsErrMgs)
        End If

        Me.Cursor = Cursors.WaitCursor
        ' Lets the wait cursor paint before the table is built.
        System.Windows.Forms.Application.DoEvents()

        If dht.Count > 0 Then
            Dim omStnEnum2 As IDictionaryEnumerator = dht.GetEnumerator()
            Dim odEntry As DictionaryEntry

            ' MyCheck is added first, so it is column 0 of the table and of the grid. The handlers
            ' that use Cells(0) and the MouseDown test on ColumnIndex = 0 all rely on this
            ' position.
            loStationsTable.Columns.Add("MyCheck", GetType(Boolean)).ReadOnly = False

            While omStnEnum2.MoveNext
                Dim oStnProfile As Hashtable = omStnEnum2.Value
                Dim stnEnum As IDictionaryEnumerator = oStnProfile.GetEnumerator()
                While stnEnum.MoveNext
                    Dim entry As DictionaryEntry = stnEnum.Current
                    loStationsTable.Columns.Add(entry.Key.ToString.ToUpper).ReadOnly = True
                End While
                ' Columns come from the first series' profile only. Keys that appear only in later
                ' series have no column and are dropped at the Contains test below.
                Exit While
            End While

            loStationsTable.Columns.Add("SeriesName")

            ' The table is added and bound only when the dataset is still empty.
            If mds.Tables.Count = 0 Then
                mds.Tables.Add(loStationsTable)
                Dim ovDataView As DataView = New DataView(mds.Tables(0))
                SeriesDataGridView.DataSource = ovDataView

                SeriesDataGridView.Columns("MyCheck").HeaderText = "  "
                SeriesDataGridView.Columns("MyCheck").Frozen = True

                ' These lookups assume the first series' profile has description, start, end and
                ' last_update keys.
                SeriesDataGridView.Columns("description").Visible = False
                SeriesDataGridView.Columns("start").Visible = False
                SeriesDataGridView.Columns("end").Visible = False
                SeriesDataGridView.Columns("last_update").Visible = False

                SeriesDataGridView.Columns("SeriesName").Visible = False
            End If

            ' Code descriptions must be loaded before the rows are filled, because each cell is
            ' translated as it is added.
            If mdimensList.Count > 0 Then
                GetAllCodelistInfo()
            End If

            omStnEnum = dht.GetEnumerator()
            While omStnEnum.MoveNext
                odEntry = omStnEnum.Current
                Dim osSeriesName As String = odEntry.Key.ToString
                Dim oStnProfile As Hashtable = odEntry.Value
                Dim ordb1NewRow As DataRow = loStationsTable.NewRow()
                Dim stnEnum As IDictionaryEnumerator = oStnProfile.GetEnumerator()
                While stnEnum.MoveNext
                    Dim entry As DictionaryEntry = stnEnum.Current

                    ' Every series starts ticked.
                    ordb1NewRow("MyCheck") = 1

                    Dim vValue As String = entry.Value
                    If mdimensList.Count > 0 Then
                        'only get the code desr if we have that code list element
                        Dim alValue As List(Of KeyValuePair(Of String, String)) = mCodeListInfo(entry.Key.ToString.ToUpper)
                        If alValue IsNot Nothing Then
                            ' The first matching code wins; with no match the raw code stays.
                            ' Example: code "A" with list [("A","Annual")] shows "Annual".
                            For Each kvpItem In alValue
                                If kvpItem.Key.Equals(vValue) Then
                                    vValue = kvpItem.Value
                                    Exit For
                                End If
                            Next
                        End If
                    End If

                    If loStationsTable.Columns.Contains(entry.Key.ToString) Then
                        ordb1NewRow(entry.Key) = vValue
                    End If
                End While

                ' The hidden SeriesName column carries the dictionary key, which btnNext uses as
                ' the key for each selected series.
                ordb1NewRow("SeriesName") = osSeriesName
                loStationsTable.Rows.Add(ordb1NewRow)
            End While

            ' The rows were all ticked as they were added, so only the box itself is changed here,
            ' not the rows.
            mbSkipCheckChange = True
            SelectAllCB.Checked = True
            mbSkipCheckChange = False
        End If
        UpdateLabel()
        Me.Cursor = Cursors.Default
    End Sub
    '/**
    ' * This method recounts and updates the selected series count
    ' * 
    ' * REQUIRES: Nothing
    ' * EFFECTS:  Compute the count of all check = true and update SelectedLabel's text
    ' * PARAMETERS: Nothing
    ' * MODIFIES: Nothing
    ' * RETURNS: Nothing
    ' */
    Private Sub UpdateLabel()
        Dim iSelectionCount As Integer = 0
        ' With no table loaded, the label keeps its previous text. Example: 3 ticked of 10 rows
        ' reads "3 / 10 item(s) selected."
        If mds.Tables.Count > 0 Then
            'compute the number of MyCheck = True
            For Each row As DataRow In mds.Tables(0).Rows
                If CBool(row("MyCheck")) Then
                    iSelectionCount += 1
                End If
            Next
            SelectionsLabel.Text = iSelectionCount & " / " & mds.Tables(0).Rows.Count & " item(s) selected."

        End If

    End Sub
    '/**
    'This method moves on to the next step with the checked series
    '
    'REQUIRES: Nothing
    'EFFECTS: Moves on to the next window, Create a list of series checked
    'MODIFIES: mfrmParent
    'PARAMETERS: sender should be the btnNext control
    '            e stands for the click event
    'RETURN: Nothing
    ' */
    Private Sub btnNext_Click(sender As Object, e As EventArgs) Handles btnNext.Click
        ' btnNext has DialogResult OK, so the modal result is OK once the handler finishes.
        Me.Hide()

        Dim checkedRowsList As List(Of String) = New List(Of String)
        Dim collOfTables As Hashtable = New Hashtable
        If mds.Tables.Count = 0 Then
            mfrmParent.PrepareCurrentSelection(collOfTables)
            Return
        End If
        Dim columnCount As Integer = mds.Tables(0).Columns.Count

        ' Walks the table, not the filtered view, so ticked series hidden by the current filter
        ' are still passed on.
        For Each Row As DataRow In mds.Tables(0).Rows
            If CBool(Row("MyCheck")) Then
                Dim seriesName As String = Row("SeriesName")

                Dim rowOfTables As Hashtable = New Hashtable
                For i As Integer = 0 To columnCount - 1
                    Dim key As String = mds.Tables(0).Columns(i).ColumnName

                    ' Every column is copied, including MyCheck and SeriesName, keyed by column
                    ' name.
                    rowOfTables.Add(key, Row(key))
                Next
                checkedRowsList.Add(seriesName)
                ' Series names come from hashtable keys, so they are distinct and Add does not
                ' meet a duplicate key.
                collOfTables.Add(seriesName, rowOfTables)
            End If
        Next
        mfrmParent.PrepareCurrentSelection(collOfTables)

    End Sub

    '/**
    '* This method filters the grid view of series based on which cell it is on.
    '* REQUIRES: Nothing
    '* EFFECTS: Create a filter expression and filter on grid view of series
    '*
    '* MODIFIES: text of TotalFoundLabel
    '* PARAMETERS: sender indicates which object is triggering the event;
    '* 		      e represents events.
    '* RETURNS: Nothing
    '*/
    Private Sub ApplyFilter_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ApplyFilter.Click
        Dim piNumCol As Integer = SeriesDataGridView.ColumnCount

        Dim rowFilter As String = ""
        ' Single quotes are doubled so the text stays inside the quoted RowFilter literal, and
        ' pattern characters are bracketed so they match literally.
        Dim filterText As String = ucSearchDatasets.EscapeLikeValue(FilterTB.Text)
        'get header text fields of all visible columns and and add them to filter
        Dim list As List(Of String) = New List(Of String)
        For i As Integer = 0 To piNumCol - 1
            ' The header text is used as the column name in the filter, so this only works while
            ' headers equal column names. The MyCheck header "  " and hidden columns are left out.
            Dim colName As String = (SeriesDataGridView.Columns(i).HeaderText)    'column header name
            If SeriesDataGridView.Columns(i).Visible AndAlso colName.Length > 0 And Not colName.Equals("  ") Then
                ' The text is matched as a substring of any visible column. Example: text ab with
                ' columns FREQ and REF_AREA gives "FREQ like '%ab%' Or REF_AREA like '%ab%'".
                rowFilter = String.Format("{0} like '%{1}%'", colName, filterText)
                list.Add(rowFilter)
            End If
        Next
        If mds.Tables.Count = 0 Then Return
        Dim list2 As DataView = New DataView(mds.Tables(0))
        ' With no qualifying columns the joined filter is empty and every row is shown.
        list2.RowFilter = String.Join(" Or ", list.ToArray())
        SeriesDataGridView.DataSource = list2

        ' An empty filter text still filters with '%%'. Only the count line is cleared.
        If FilterTB.TextLength > 0 Then
            TotalFoundLabel.Text = SeriesDataGridView.RowCount & " item(s) found"
        Else
            TotalFoundLabel.Text = ""
        End If

    End Sub
    '/**
    'This method allows user to go back
    ' 
    'REQUIRES: Nothing
    ' 
    'EFFECTS: Navigates back to the codelist filter selection
    ' 
    'MODIFIES: Nothing	- nothing to modify
    ' 
    'PARAMETERS: sender - sender indicates which object is triggering the event
    '            - e stands for events
    ' 
    'RETURN: Nothing
    ' 
    ' */
    Private Sub btnBack_Click(sender As Object, e As EventArgs) Handles btnBack.Click
        Me.Hide()
        Dim frmPickDF As frmPickCodelistFilters = Nothing
        ' Returns to the codelist filter form if one exists, otherwise to the dataset form, each
        ' resized to this dialog. If neither exists, this dialog is only hidden.
        For Each kvp In mfrmParent.frmDict
            If TypeOf kvp.Value Is frmPickCodelistFilters Then
                frmPickDF = kvp.Value
                frmPickDF.Size = Me.Size
                frmPickDF.Show()
                Exit For
            End If
        Next
        If frmPickDF Is Nothing Then
            For Each kvp In mfrmParent.frmDict
                If TypeOf kvp.Value Is frmPickDataset Then
                    Dim frmPickDS As Form = kvp.Value
                    frmPickDS.Size = Me.Size
                    frmPickDS.Show()
                    Exit For
                End If
            Next
        End If

    End Sub

    '/**
    ' * This method retrieves codelist information for every dimension from sdmx web services (if needed).
    ' * 
    ' * REQUIRES: each of element of mdimensList has to be of the type DimCodeList
    ' * EFFECTS: add agecy id of dimension and (code, codeDescr) pair into hashtable:mCodeListInfo
    ' *          notifying the user of the progress if needed
    ' * 
    ' * MODIFIES: mCodeListInfo
    ' * PARAMETERS: nothing
    ' * RETURNS: nothing
    ' */
    Public Sub GetAllCodelistInfo()
        'if user wants to select certain codelist entries within a dimension. goes online to get the dimension
        If mdimensList.Count > 0 Then
            Dim job As IJob = New jobDownloadCodelistInfo(mCodeListInfo, mdimensList.Count, "Getting codelist results...", mdimensList, msServerUrl)
            PerformAction(job)
        End If

    End Sub
    '/**
    ' * This method runs a job, showing its progress dialog when the main window is displayed.
    ' * 
    ' * PARAMETERS: rJob is the job to run
    ' * RETURNS: False if the user cancelled the job, True otherwise
    ' */
    Public Function PerformAction(ByRef rJob As IJob) As Object
        Dim vDialogResult As DialogResult = DialogResult.OK
        ' The progress dialog is shown only while the main window is displayed. Otherwise the job
        ' runs directly and the result is always True.
        If frmMain.sbDisplayed Then
            Dim frmProgress As FrmJobProgress = New FrmJobProgress(rJob)
            frmProgress.StartPosition = FormStartPosition.CenterParent
            vDialogResult = frmProgress.ShowDialog(Me)
        Else
            rJob.DownloadTask(Nothing)
        End If

        ' The Boolean is returned boxed as Object, and GetAllCodelistInfo ignores it.
        If vDialogResult = DialogResult.Cancel Then
            Return False
        Else
            Return True
        End If
    End Function
    '/*This method gets information for every dimension's codelist from sdmx web services 
    'and updates the mCodeListInfo hashtable accordingly
    'REQUIRES: each of element of mdimensList has to be of the type DimCodeList
    'EFFECTS: add agecy id of dimension and (code, codeDescr) pair into hashtable:mCodeListInfo
    '         notifying the user of the progress if needed

    'MODIFIES: mCodeListInfo
    'PARAMETERS: nothing
    'RETURNS: nothing
    '*/
    Public Sub GetAllCodelistInfo1()

        Dim sProxyURL As String = ""
        Dim sProxyPort As String = ""

        'if user wants to select certain codelist entries within a dimension. goes online to get the dimension
        Dim currentDimension As DimCodeList = Nothing

        ' Used when a Ref has no agencyID. The value is not reset per dimension, so a later
        ' dimension without agencyID reuses the previous dimension's agency.
        Dim currentAgencyId As String = "SDMX"
        Dim dimensionEnum As IDictionaryEnumerator = mdimensList.GetEnumerator()
        While dimensionEnum.MoveNext
            Dim entry = dimensionEnum.Current
            currentDimension = entry.Value
            Dim dimId As String = currentDimension.id

            Dim dimensionId As String = ""
            Dim members As IEnumerable = currentDimension.d.Descendants.Where(Function(itm1) itm1.Name.LocalName = "LocalRepresentation").Descendants().Where(Function(itm2) itm2.Name.LocalName = "Ref").Attributes()
            If members IsNot Nothing Then
                'loops thru "Ref" node attributes
                For Each xa1 As XAttribute In members
                    Select Case xa1.Name.ToString
                        Case "id"
                            dimensionId = xa1.Value.ToString
                        Case "agencyID"
                            currentAgencyId = xa1.Value.ToString
                    End Select
                Next
            End If

            'store (codelist entry, codelist entry description) pair into currentCodeList
            Dim currentCodeList As List(Of KeyValuePair(Of String, String)) = New List(Of KeyValuePair(Of String, String))

            ' Example: agency SDMX and codelist CL_FREQ give <server>/codelist/SDMX/CL_FREQ.
            Dim codeListItemsUrl As String = msServerUrl & "/codelist/" & currentAgencyId & "/" & dimensionId

            Cursor = Cursors.WaitCursor

            Dim strCodelistWebstring = parser.DownloadData(mfrmParent, codeListItemsUrl, sProxyPort, SDMXResourceType.CodeList, sProxyURL, "Getting codelist " & dimensionId)

            ' An empty download ends the whole loop, so later dimensions get no descriptions.
            If strCodelistWebstring.Length > 0 Then
                currentDimension.cl = XDocument.Parse(strCodelistWebstring).Descendants.Where(Function(itm2) itm2.Name.LocalName = "Codelists").ElementAtOrDefault(0)
                For Each xCode As XElement In currentDimension.cl.Descendants().Where(Function(x) x.Name.LocalName = "Code")
                    Dim strId As String = Util.myCAttStr(xCode.Attribute("id"))
                    Dim strDescr As String = Util.GetSubName(xCode, strId, "en", "Name")

                    currentCodeList.Add(New KeyValuePair(Of String, String)(strId, strDescr))

                Next
                Cursor = Cursors.Default

            Else
                Cursor = Cursors.Default
                Return
            End If

            ' The first list stored for a dimension id is kept.
            If Not mCodeListInfo.ContainsKey(dimId) Then
                mCodeListInfo.Add(dimId, currentCodeList)
            End If

        End While

    End Sub
    '/**
    '* The two methods below are helper method designed to select all rows in the datagridview in a
    '* 'mouse friendly' way.
    '* 
    '* REQUIRES: Nothing
    '* EFFECTS: checks all checkBoxes in the datagridview
    '*
    '* MODIFIES: the myCheck column of the datagridview
    '* PARAMETERS: sender indicates which object is triggering the event;
    '* 		      e represents events.
    '* RETURNS: Nothing
    '*/
    Private Sub SelectAllCB_CheckedChanged(sender As Object, e As EventArgs) Handles SelectAllCB.CheckedChanged
        If mbSkipCheckChange Then Return

        For Each row As DataGridViewRow In SeriesDataGridView.Rows
            row.Cells(0).Value = SelectAllCB.Checked
        Next
        UpdateLabel()
    End Sub

    Private Sub SeriesDataGridView_CellBeginEdit(sender As Object, e As DataGridViewCellCancelEventArgs) Handles SeriesDataGridView.CellBeginEdit
        Dim rowIndex As Integer = e.RowIndex
        If rowIndex <> -1 Then
            If mSelectedRows.Contains(rowIndex) Then
                For Each row As DataGridViewRow In mSelectedRows
                    row.Selected = True
                Next
                ' The new value is the negation of the clicked cell's value before its edit
                ' commits. The other selected rows are set to it, and the clicked row is skipped
                ' because the grid flips that one itself.
                Dim newValue As Boolean = Not SeriesDataGridView.Rows(rowIndex).Cells(0).Value
                ToggleCheckbox(newValue, rowIndex)
            End If
        End If

    End Sub
    '/**
    'This method toggles the check boxes of all selected rows with the exception of the edited cell and puts all such selected rows into the collection mSelectedRows.
    'REQUIRES: nothing
    'EFFECTS: sets all selected rows to be = newValue and put such rows into mSelectedRows
    'MODIFIES: the checkBox columns, mSelectedRows
    'PARAMETERS: vbChecked is a boolean to indicate whether this checkbox is checked or not
    'RETURNS: nothing
    '*/
    Private Sub ToggleCheckbox(ByVal vbChecked As Boolean, Optional ByVal viRowToSkip As Integer = -1)
        ' With no selected rows there is nothing to toggle.
        If SeriesDataGridView.SelectedRows.Count = 0 Then
            Return
        End If
        For Each row As DataGridViewRow In SeriesDataGridView.SelectedRows
            If row.Index <> viRowToSkip Then
                row.Cells(0).Value = vbChecked
            End If
        Next

    End Sub

    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick
        ' Disabled first so the recount runs once per burst of changes, not on every interval.
        Timer1.Enabled = False
        RestoreSelectAllCB()
    End Sub
    '/**
    'The method below controls the selectAllCheckBox so that it is changed only when all the rows in the datagridview are selected, either with a click on all the row header cells
    'or through the use of the Ctrl-A keys depending directly on the rows' checkboxes.
    'REQUIRES: nothing
    'EFFECTS: checks all checkBoxes in the datagridview
    'MODIFIES: the myCheck column of the datagridview
    'PARAMETERS: sender indicates which object is triggering the event; 
    '                    e represents events.
    'RETURNS: nothing
    '*/
    Private Sub RestoreSelectAllCB()
        Dim vbAllChecked As Boolean = False
        Dim viCheckCount As Integer = 0
        ' This can be replaced by a math equation instead of iteraring over all the rows.
        For Each row As DataGridViewRow In SeriesDataGridView.Rows
            If row.Cells(0).Value = "1" Then
                viCheckCount += 1  'check (and count) all entries
            End If
        Next row
        ' The box is ticked only when the grid has rows and all of them are ticked.
        If SeriesDataGridView.RowCount = viCheckCount AndAlso SeriesDataGridView.RowCount > 0 Then
            vbAllChecked = True
        End If
        mbSkipCheckChange = True
        SelectAllCB.Checked = vbAllChecked
        mbSkipCheckChange = False

        UpdateLabel()
    End Sub
    '/**
    'This method handles the problem with the cell editing by restarting the timer as soon as a cell VALUE is changed
    'REQUIRES: nothing
    'EFFECTS: commits edits to checkBoxes and restart timer if teh value was changed.
    'MODIFIES: the Timer1
    'PARAMETERS: sender indicates which object is triggering the event;
    '                  e represents events.
    'RETURNS: nothing
    '*/
    Private Sub SeriesDataGridView_CellContentClick(sender As Object, e As DataGridViewCellEventArgs) Handles SeriesDataGridView.CellContentClick
        ' A checkbox cell stays in edit mode until the cell is left. Committing on click pushes
        ' the new value at once, so CellValueChanged fires.
        SeriesDataGridView.CommitEdit(DataGridViewDataErrorContexts.Commit)
    End Sub

    Private Sub SeriesDataGridView_CellValueChanged(sender As Object, e As DataGridViewCellEventArgs) Handles SeriesDataGridView.CellValueChanged
        ' Each change restarts the timer rather than recounting. A select-all loop fires this once
        ' per row, and the recount then runs once on the next tick.
        Timer1.Enabled = True
    End Sub
    '/**
    ' * This method adds rows (when checkboxes were clicked) to the collection mSelectedRows
    ' * 
    ' * REQUIRES: nothing
    ' * EFFECTS: add selected rows into mSelectedRows (which will be looped thru when any of those rows is edited/toggled)
    ' * 
    ' * MODIFIES: mSelectedRows
    ' * PARAMETERS: sender should be the SeriesDataGridView object
    ' *            e references the mouse event being triggered
    ' *		      
    ' * RETURNS: nothing
    ' */
    Private Sub SeriesDataGridView_MouseDown(sender As Object, e As MouseEventArgs) Handles SeriesDataGridView.MouseDown

        Dim hti As DataGridView.HitTestInfo = SeriesDataGridView.HitTest(e.X, e.Y)

        If e.Button = MouseButtons.Left Then
            ' Snapshots the selection before the click can change it, so CellBeginEdit can restore
            ' it and toggle every row in it. Keys are the row indexes, which lets
            ' Contains(rowIndex) find the clicked row.
            If hti.ColumnIndex = 0 Then
                mSelectedRows.Clear()
                ' Below does not scale to large collection. When Windows XP is no longer supported, the row version could be used instead of the index.
                For Each row As DataGridViewRow In SeriesDataGridView.SelectedRows    'which should only occur when a Shift or Control mouse key is pressed simultaneously with the mouseclick; otherwise, only one rows may be selected.
                    mSelectedRows.Add(row, row.Index)
                Next row
            End If
        End If

    End Sub

    Private Sub TotalFoundLabel_MouseHover(sender As Object, e As EventArgs) Handles TotalFoundLabel.MouseHover
        ' Shows the stored error, which is empty when the load succeeded.
        ToolTip1.Show(msErrorMsg, TotalFoundLabel)
    End Sub
End Class
