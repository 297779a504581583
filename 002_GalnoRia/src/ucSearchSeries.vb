''' <summary>
''' The series screen both dataset views open (successor of frmPickSeries): one ucDimension per
''' dimension of the dataset, each filtered through frmDimensionFilter; "Get series" lists the
''' matching series through parser.GetData in a checkbox grid; Open, Copy and drag hand the
''' checked series to the host through the BrowseControl.
''' </summary>
Public Class ucSearchSeries

    Private mfrmParent As BrowseControl
    Private mPrefs As SDMXServerDatabase.SDMXPrefs

    Public mdsInfo As DataSetInfo
    Public mseriesFromBulkDownload As Hashtable
    ''' <summary>
    ''' Dimensions from GetDimensions1, keyed by their 1-based position.
    ''' </summary>
    Public mdimensList As SortedList
    ''' <summary>
    ''' FilteredCodeList per dimension, keyed by the 0-based position frmDimensionFilter reports.
    ''' </summary>
    Public mFilters As New Hashtable
    ''' <summary>
    ''' The key of the last listing, e.g. "A+M..EUR".
    ''' </summary>
    Public mDimensFilters As String = ""
    Private mDsdContents As String = ""
    Private mds As New DataSet
    Private mbSkipCheckChange As Boolean
    Private mbDragSent As Boolean
    Private mbSeriesIds As Boolean

    ''' <summary>
    ''' rReader and fileParser are always Nothing at both call sites and are not used.
    ''' </summary>
    Public Sub New(frmParent As BrowseControl, ByRef rPrefs As SDMXServerDatabase.SDMXPrefs, rdsInfo As DataSetInfo, seriesFromBulk As Hashtable, rReader As XmlDataReader, fileParser As SdmxParser)

        ' This call is required by the designer.
        InitializeComponent()

        mfrmParent = frmParent
        mPrefs = rPrefs
        mdsInfo = rdsInfo
        ' The tree view passes Nothing; ucSearchDatasets compares its Count.
        mseriesFromBulkDownload = If(seriesFromBulk, New Hashtable)
    End Sub

    Private Sub ucSearchSeries_Load(sender As Object, e As EventArgs) Handles Me.Load
        Me.Size = mfrmParent.Size
        lblDataset.Text = "Dataset: " & mdsInfo.dsDescription & " (" & mdsInfo.dsId & ")" & vbCrLf & "Agency: " & mdsInfo.dsAgencyId
        LoadDimensions()
    End Sub

    ''' <summary>
    ''' Reads the dataset's dimensions (and the DSD text GetData needs) and adds one ucDimension
    ''' per dimension. INSEE's SERIES_BDM dataflow is queried by series ids instead, typed in
    ''' ucSeriesIds.
    ''' </summary>
    Public Sub LoadDimensions()
        Dim vsErrMsg As String = ""
        Me.Cursor = Cursors.WaitCursor
        mdimensList = mPrefs.parser.GetDimensions1(Me, mdsInfo.dsAgencyId, mdsInfo.dsDSDId, vsErrMsg, mDsdContents, mdsInfo.dsId)
        lblStatus.Text = vsErrMsg

        mbSeriesIds = mdsInfo.dsId = DataflowsWithSeriesIds.SERIES_BDM.ToString
        If mbSeriesIds Then
            flpDimensions.Visible = False
            ucSeriesIds.Visible = True
        Else
            For Each dcl As DimCodeList In mdimensList.Values
                If dcl.desc Is Nothing Then dcl.desc = dcl.id
                Dim ucd As New ucDimension(dcl)
                ucd.UpdateDimensionsLabel(dcl.id)
                ucd.UpdateLblSelectedFilters("<Any>")
                AddHandler ucd.OpenDialogEvent, AddressOf Dimension_OpenDialogEvent
                flpDimensions.Controls.Add(ucd)
            Next
        End If
        Me.Cursor = Cursors.Default
    End Sub

    ''' <summary>
    ''' Opens frmDimensionFilter over the dimension's codes (limited to its constraints, if any),
    ''' with the codes saved earlier checked.
    ''' </summary>
    Private Sub Dimension_OpenDialogEvent(dimId As String, dimName As String, dimPosition As Integer)
        Dim dlg As frmDimensionFilter = CreateFilterDialog(dimId, dimName, dimPosition)
        dlg.ShowDialog(Me)
    End Sub

    Public Function CreateFilterDialog(dimId As String, dimName As String, dimPosition As Integer) As frmDimensionFilter
        Dim dcl As DimCodeList = Nothing
        For Each d As DimCodeList In mdimensList.Values
            If d.id = dimId Then dcl = d
        Next
        If dcl.cl Is Nothing Then
            GetCodelist(dcl)
        End If

        Dim lsConstraints As New List(Of String)
        If dcl.constraints IsNot Nothing Then
            For Each xElm As XElement In dcl.constraints.Descendants.Where(Function(x) x.Name.LocalName = "Value")
                lsConstraints.Add(xElm.Value)
            Next
        End If

        Dim saved As FilteredCodeList = mFilters(dimPosition)
        Dim dlg As New frmDimensionFilter(dimId, dimName, dimPosition)
        If dcl.cl IsNot Nothing Then
            For Each aCode As XElement In dcl.cl.Descendants.Where(Function(x) x.Name.LocalName = "Code")
                ' SDMX 2.1 codes: @id and Name; 2.0 codes (IMF): @value and Description.
                Dim sVal As String = Util.myCAttStr(If(aCode.Attribute("id"), aCode.Attribute("value")))
                ' As frmDimensionOptions: "Euro (EUR)", or the id alone when it is the name.
                Dim sText As String = Util.GetSubName(aCode, sVal, "en", If(aCode.Attribute("id") Is Nothing, "Description", "Name"))
                If Not sText.Equals(sVal) Then sText = sText & " (" & sVal & ")"
                If lsConstraints.Count = 0 OrElse lsConstraints.Contains(sVal) Then
                    dlg.filterIds.Add(sVal)
                    dlg.originalItems.Add(sText)
                    dlg.checkedItems.Add(saved IsNot Nothing AndAlso saved.filteredIs.Contains(sVal))
                End If
            Next
        Else
            ' A dimension without a codelist offers the codes its constraint lists.
            For Each sVal As String In lsConstraints
                dlg.filterIds.Add(sVal)
                dlg.originalItems.Add(sVal)
                dlg.checkedItems.Add(saved IsNot Nothing AndAlso saved.filteredIs.Contains(sVal))
            Next
        End If
        AddHandler dlg.SaveFilters, AddressOf SaveDimensionFilters
        Return dlg
    End Function

    ''' <summary>
    ''' Fetches the constraint and, where the dimension names one, the codelist of a dimension that
    ''' came without codes, with the URLs and job of frmDimensionOptions.
    ''' </summary>
    Private Sub GetCodelist(dcl As DimCodeList)
        Dim sCodelistId As String = ""
        Dim sAgencyId As String = "SDMX"
        Dim iRef = dcl.d.Descendants.Where(Function(x) x.Name.LocalName = "LocalRepresentation").Descendants.Where(Function(x) x.Name.LocalName = "Ref")
        For Each att As XAttribute In iRef.Attributes
            If att.Name.ToString.Equals("id") Then
                sCodelistId = att.Value
            ElseIf att.Name.ToString.Equals("agencyID") Then
                sAgencyId = att.Value
            End If
        Next
        Dim lsList As New List(Of String)
        lsList.Add(mPrefs.ServerURL & "/contentconstraint/" & mdsInfo.dsAgencyId & "/" & mdsInfo.dsId & "_CONSTRAINT/latest")
        If sCodelistId <> "" Then lsList.Add(mPrefs.ServerURL & "/codelist/" & sAgencyId & "/" & sCodelistId)
        Me.Cursor = Cursors.WaitCursor
        Dim job As IJob = New jobDownloadFiltersInfo(dcl, lsList.Count, "Getting codelist " & sCodelistId, lsList)
        job.DownloadTask(Nothing)
        lblStatus.Text = job.GetErrorMsg
        Me.Cursor = Cursors.Default
    End Sub

    ''' <summary>
    ''' frmDimensionFilter's SaveFilters: keeps the choice and shows it under the dimension.
    ''' </summary>
    Public Sub SaveDimensionFilters(dimensionPosition As Integer, dimensionId As String, filterIds As List(Of String), filterNames As List(Of String))
        Dim fcl As New FilteredCodeList
        fcl.dimCodeId = dimensionId
        fcl.dimCodePos = dimensionPosition
        fcl.filteredIs = filterIds
        fcl.filterNames = filterNames
        mFilters(dimensionPosition) = fcl

        For Each ucd As ucDimension In flpDimensions.Controls
            If ucd.dimCodeList.id = dimensionId Then
                ucd.UpdateLblSelectedFilters(If(filterNames.Count = 0, "<Any>", String.Join(", ", filterNames)))
            End If
        Next
    End Sub

    ''' <summary>
    ''' Builds the series key as frmPickCodelistFilters.GenerateKey does: one part per dimension in
    ''' position order joined by ".", codes of a part joined by "+", an unfiltered dimension empty,
    ''' and "" when nothing is filtered. For SERIES_BDM the typed ids joined by "+".
    ''' </summary>
    Public Function GenerateKey() As String
        If mbSeriesIds Then
            Return String.Join("+", ucSeriesIds.SeriesIdsRichEditBox.Text.Split(New Char() {" "c, ","c, ";"c, vbCr, vbLf, vbTab}, StringSplitOptions.RemoveEmptyEntries))
        End If
        Dim parts As New List(Of String)
        For Each dcl As DimCodeList In mdimensList.Values
            Dim fcl As FilteredCodeList = mFilters(dcl.pos - 1)
            If fcl Is Nothing Then
                parts.Add("")
            Else
                parts.Add(String.Join("+", fcl.filteredIs))
            End If
        Next
        Dim key As String = String.Join(".", parts)
        If key.Replace(".", "") = "" Then
            key = ""
        End If
        Return key
    End Function

    Private Sub btnGetSeries_Click(sender As Object, e As EventArgs) Handles btnGetSeries.Click
        GetSeries()
    End Sub

    ''' <summary>
    ''' Lists the series matching the key through parser.GetData (synchronous), in the table
    ''' frmPickSeries builds: MyCheck (all ticked), one column per attribute of the first series
    ''' (upper-cased), and SeriesName holding the series id.
    ''' </summary>
    Public Sub GetSeries()
        Dim vsErrMsg As String = ""
        Dim omStnEnum As IDictionaryEnumerator = Nothing
        mDimensFilters = GenerateKey()
        Me.Cursor = Cursors.WaitCursor
        Dim dht As Hashtable = mPrefs.parser.GetData(mdsInfo.dsAgencyId, mdsInfo.dsDSDId, mdsInfo.dsId, omStnEnum, vsErrMsg, mDimensFilters, mDsdContents, True, mdsInfo.dsVersion)

        Dim loStationsTable As New DataTable("StationsTable")
        loStationsTable.Columns.Add("MyCheck", GetType(Boolean)).ReadOnly = False
        For Each odEntry As DictionaryEntry In dht
            For Each entry As DictionaryEntry In CType(odEntry.Value, Hashtable)
                loStationsTable.Columns.Add(entry.Key.ToString.ToUpper).ReadOnly = True
            Next
            Exit For
        Next
        loStationsTable.Columns.Add("SeriesName")

        For Each odEntry As DictionaryEntry In dht
            Dim ordb1NewRow As DataRow = loStationsTable.NewRow()
            ordb1NewRow("MyCheck") = True
            For Each entry As DictionaryEntry In CType(odEntry.Value, Hashtable)
                If loStationsTable.Columns.Contains(entry.Key.ToString) Then
                    ordb1NewRow(entry.Key.ToString) = Util.myCStr(entry.Value)
                End If
            Next
            ordb1NewRow("SeriesName") = odEntry.Key.ToString
            loStationsTable.Rows.Add(ordb1NewRow)
        Next

        mds.Tables.Clear()
        mds.Tables.Add(loStationsTable)
        dgvSeries.DataSource = New DataView(loStationsTable)
        dgvSeries.Columns("MyCheck").HeaderText = "  "
        dgvSeries.Columns("MyCheck").Frozen = True
        For Each sCol As String In {"DESCRIPTION", "START", "END", "LAST_UPDATE", "SeriesName"}
            If dgvSeries.Columns.Contains(sCol) Then dgvSeries.Columns(sCol).Visible = False
        Next

        mbSkipCheckChange = True
        cbSelectAll.Checked = loStationsTable.Rows.Count > 0
        mbSkipCheckChange = False
        UpdateLabel()
        If vsErrMsg.Length > 0 Then
            lblStatus.Text = "No results found: " & vsErrMsg
        End If
        Me.Cursor = Cursors.Default
    End Sub

    Private Sub UpdateLabel()
        Dim iSelectionCount As Integer = 0
        If mds.Tables.Count > 0 Then
            For Each row As DataRow In mds.Tables(0).Rows
                If CBool(row("MyCheck")) Then
                    iSelectionCount += 1
                End If
            Next
            lblStatus.Text = iSelectionCount & " / " & mds.Tables(0).Rows.Count & " series selected."
        End If
    End Sub

    Private Sub cbSelectAll_CheckedChanged(sender As Object, e As EventArgs) Handles cbSelectAll.CheckedChanged
        If mbSkipCheckChange OrElse mds.Tables.Count = 0 Then Return
        mbSkipCheckChange = True
        For Each row As DataRow In mds.Tables(0).Rows
            row("MyCheck") = cbSelectAll.Checked
        Next
        mbSkipCheckChange = False
        UpdateLabel()
    End Sub

    Private Sub dgvSeries_CellContentClick(sender As Object, e As DataGridViewCellEventArgs) Handles dgvSeries.CellContentClick
        ' Pushes a checkbox click at once, so CellValueChanged fires.
        dgvSeries.CommitEdit(DataGridViewDataErrorContexts.Commit)
    End Sub

    Private Sub dgvSeries_CellValueChanged(sender As Object, e As DataGridViewCellEventArgs) Handles dgvSeries.CellValueChanged
        If Not mbSkipCheckChange Then UpdateLabel()
    End Sub

    ''' <summary>
    ''' Hands the checked series to the host source, in the shape of frmPickSeries.btnNext: series
    ''' id → Hashtable(column name → value) over every column, MyCheck and SeriesName included.
    ''' True when at least one series was handed over.
    ''' </summary>
    Public Function PrepareSelection() As Boolean
        Dim collOfTables As New Hashtable
        If mds.Tables.Count = 0 Then Return False
        dgvSeries.EndEdit()
        For Each Row As DataRow In mds.Tables(0).Rows
            If CBool(Row("MyCheck")) Then
                Dim seriesName As String = Row("SeriesName")
                Dim rowOfTables As New Hashtable
                For Each col As DataColumn In mds.Tables(0).Columns
                    rowOfTables.Add(col.ColumnName, Row(col.ColumnName))
                Next
                collOfTables.Add(seriesName, rowOfTables)
            End If
        Next
        If collOfTables.Count = 0 Then Return False
        Return mfrmParent.PrepareCurrentSelection(collOfTables)
    End Function

    Private Sub btnOpen_Click(sender As Object, e As EventArgs) Handles btnOpen.Click
        If PrepareSelection() Then
            mfrmParent.NotifyTheSelection()
        End If
    End Sub

    Private Sub btnCopy_Click(sender As Object, e As EventArgs) Handles btnCopy.Click
        If PrepareSelection() Then
            mfrmParent.NotifySeleted()
        End If
    End Sub

    ''' <summary>
    ''' Re-shows the hidden dataset list (tree view or ucSearchDatasets) and hides this screen; it
    ''' stays in the parent, so opening the same dataset again shows it as it was.
    ''' </summary>
    Public Sub GoBack()
        Me.Hide()
        For Each ctl As Control In mfrmParent.Controls
            If TypeOf ctl Is TreeDatasetListView OrElse TypeOf ctl Is ucSearchDatasets Then
                ctl.Show()
            End If
        Next
    End Sub

    Private Sub btnBack_Click(sender As Object, e As EventArgs) Handles btnBack.Click
        GoBack()
    End Sub

    Private Sub dgvSeries_MouseMove(sender As Object, e As MouseEventArgs) Handles dgvSeries.MouseMove
        ' DD_DataGridView passes a left-button move on only once the pointer has left the drag box
        ' of the press, and then sets AllowMultiRowDrag: that starts one drag per press.
        If e.Button = MouseButtons.Left AndAlso dgvSeries.AllowMultiRowDrag AndAlso Not mbDragSent Then
            mbDragSent = True
            If PrepareSelection() Then
                mfrmParent.NotifyDrag(EViewsEdx.MessageId.DragSelected)
            End If
        End If
    End Sub

    Private Sub dgvSeries_MouseUp(sender As Object, e As MouseEventArgs) Handles dgvSeries.MouseUp
        mbDragSent = False
    End Sub

End Class
