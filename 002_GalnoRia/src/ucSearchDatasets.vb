' Lists the datasets a statistical-data web service offers in a paged, filterable grid, and opens
' a series-search control for the chosen one. On load a one-shot timer defers the service call, so
' the control can paint a busy cursor and status text first. The datasets then become one
' DataTable, kept whole in DataSource, while ShowData binds one page of it to the grid. The row ID
' remembered by click and key handlers lets a sort keep the same dataset selected. Choosing a
' dataset hides this control and either re-shows a matching ucSearchSeries on the parent or adds a
' new one.
Imports System.Xml.Linq

Public Class ucSearchDatasets


    Private mPrefs As SDMXServerDatabase.SDMXPrefs

    Private mfrmParent As BrowseControl
    Private mSdmxWebServiceUrl As String = Nothing

    Public parser As SDMXWebServiceParser
    Public filexml_parser As SdmxParser
    Private mds As New DataSet
    Private mdv As DataView
    Private mEntitiesList As List(Of String)
    Private mlookupFieldsHT As Hashtable
    Private mMetadataHT As Hashtable
    Private mVarsList As List(Of String)
    ''' <summary>
    ''' Current page number, 1-based; the paging buttons keep it between 1 and the page count.
    ''' </summary>
    Private Const Filter = "Price"
    Private miDotCnt As Integer = 0
    Private mbTaskFinished As Boolean = False
    Private mdatasetsHT As New Hashtable
    Private mSelectedRowID As String
    Private mUrlBrowse As String
    Private grayedText As String = "Click here to enter text"
    Private allDatasets As New Hashtable
    Private mCurrentPage As Integer = 1
    Private mPageSize As Integer = 50
    Private dataBrowserBaseURL As String
    ''' <summary>
    ''' Full, unpaged dataset table; ShowData slices pages from it and the page-count sums use its
    ''' row count.
    ''' </summary>
    Private mDataSource As DataTable

    Public Property PageSize As Integer
        Get
            Return mPageSize
        End Get
        Set(value As Integer)
            mPageSize = value
        End Set
    End Property


    Public Sub New(frmParent As UserControl, ByRef rPrefs As SDMXServerDatabase.SDMXPrefs)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        mfrmParent = frmParent
        mPrefs = rPrefs
        ' Any "/<AGENCY_ID>" placeholder is stripped later, in GetDatasetInformation, before the
        ' list request.
        mSdmxWebServiceUrl = mPrefs.sdmxWebServiceUrl
        parser = mPrefs.parser
        dataBrowserBaseURL = mPrefs.dataBrowserBaseURL
        mSelectedRowID = ""
    End Sub

    Private Sub ucSearchDatasets_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' Sized to the parent so that the page fills the host control, just as Resize keeps a
        ' sibling series page the same size.
        Me.Size = mfrmParent.Size
        If dataBrowserBaseURL <> "" Then
            btnOpenBrowser.Visible = True
        End If
        StatusLabel.Text = "Getting dataset list...."
        Me.Cursor = Cursors.WaitCursor
        ' DoEvents lets the status text and wait cursor paint before the slow request starts on
        ' the next timer tick.
        Application.DoEvents()
        Timer1.Enabled = True
    End Sub

    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick
        ' Disabled first so the tick runs once; without this every interval would fetch the
        ' dataset list again.
        Timer1.Enabled = False
        GetDatasetInformation()
    End Sub


    Private Sub GetDatasetInformation()
        Dim sMsg As String = ""
        Dim sResp As String = ""
        Dim sRefUrl As String = ""


        mSdmxWebServiceUrl = Replace(mSdmxWebServiceUrl, "/<AGENCY_ID>", "")

        sResp = parser.GetDataSetList(Me, mSdmxWebServiceUrl, sMsg, sRefUrl, True)
        Dim ret As String = parser.ReadAllDataSets(sResp, allDatasets)
        TotalFoundLabel.Text = allDatasets.Count & " datasets found"
        ' An empty string from ReadAllDataSets is treated as failure: the user sees the database
        ' name and server URL, and the grid stays unbound.
        If ret.Length = 0 Then
            MsgBox(String.Format("Unable to retrieve Datasets from {0} ({1})", mPrefs.dbName, mPrefs.ServerURL), MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "Error")
            Me.Cursor = Cursors.Default
            Exit Sub
        End If

        Dim dttmp As New DataTable("DataSets")
        dttmp.Columns.Add("DataSetId")
        dttmp.Columns.Add("DataSetDescription")
        dttmp.Columns.Add("AgencyId")
        dttmp.Columns.Add("DSDId")

        Me.Cursor = Cursors.WaitCursor
        Application.DoEvents()

        For Each de As DictionaryEntry In allDatasets
            Dim ds_key As String = de.Key
            Dim dsinfo As SdmxWSDatasetInfo = de.Value
            Dim dr As DataRow = dttmp.NewRow
            dr("DataSetId") = ds_key
            dr("DataSetDescription") = dsinfo.description
            dr("AgencyId") = dsinfo.agencyID
            ' A "Ref" child of the dataset element gives the structure ID and overrides the agency
            ' ID. Without one the key-family ID is used, or an empty string, so the column never
            ' holds DBNull.
            Dim xedsdid As XElement = FindFirstNode(dsinfo.xml_element, "Ref")
            If xedsdid IsNot Nothing Then
                dr("DSDId") = myCAttStr(xedsdid.Attribute("id"))
                dr("AgencyId") = myCAttStr(xedsdid.Attribute("agencyID"))
            Else
                If dsinfo.keyfamilyID.Length > 0 Then
                    dr("DSDId") = dsinfo.keyfamilyID
                Else
                    dr("DSDId") = ""
                End If
            End If
            dttmp.Rows.Add(dr)
        Next

        mdv = New DataView(dttmp)
        mdv.Sort = "DataSetId"

        ' Only the first load adds the table to mds, and the filter handler always reads
        ' mds.Tables(0).
        If mds.Tables.Count = 0 Then
            mds.Tables.Add(dttmp)
        End If

        ' Column indexes below follow the order the columns were added: 0 ID, 1 description, 2
        ' agency, 3 structure ID. Columns 2 and 3 are hidden but still read by NextPageSelect.
        DataBind(dttmp)

        datasetsGridView.Columns(0).ReadOnly = True
        datasetsGridView.Columns(0).HeaderText = "Dataset"
        datasetsGridView.Columns(0).MinimumWidth = 200
        datasetsGridView.Columns(1).ReadOnly = True
        datasetsGridView.Columns(1).HeaderText = "Description"
        datasetsGridView.Columns(2).Visible = False
        datasetsGridView.Columns(3).Visible = False

        datasetsGridView.Columns(1).AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
        datasetsGridView.ColumnHeadersHeight = 30
        datasetsGridView.DefaultCellStyle.SelectionBackColor = Color.LightGray
        datasetsGridView.DefaultCellStyle.SelectionForeColor = Color.Black
        datasetsGridView.DefaultCellStyle.Padding = New Padding(0, 5, 0, 0)
        SearchPanel.Visible = True
        filterTextBox.Visible = True
        filterTextBox.Text = grayedText
        filterTextBox.ForeColor = Color.Gray
        filterTextBox.Enabled = True
        ToolStripProgressBar1.Value = 0
        StatusLabel.Text = "Select dataset"
        Me.Cursor = Cursors.Default
    End Sub


    Private Sub ucSearchDatasets_Resize(sender As Object, e As EventArgs) Handles Me.Resize
        Dim c As Object
        If mfrmParent Is Nothing Then Exit Sub
        ' Only the first ucSearchSeries found on the parent is resized to match this control.
        For Each c In mfrmParent.Controls
            If TypeOf c Is ucSearchSeries Then
                c.Size = Me.Size
                Exit For
            End If
        Next

    End Sub

    Delegate Sub SetProgressCallback(ByVal iPercent As Integer)
    ''' <summary>
    ''' Can be called from a worker thread. In that case it re-invokes itself through the delegate
    ''' on the status strip's UI thread, since the progress bar may only be set there.
    ''' </summary>
    Private Sub UpdateStatusBarProgress(ByVal iperc As Integer)
        ' Check to see if the callback has been invoked before an update
        ' was requested by the client.
        If StatusStrip1.InvokeRequired Then
            ' Set up the callback.
            Dim d As New SetProgressCallback(AddressOf UpdateStatusBarProgress)
            StatusStrip1.Invoke(d, New Object() {iperc})
            ' Call StatusBar.SetProgress from the main thread.

        Else
            ToolStripProgressBar1.Value = iperc
        End If
    End Sub

    Private Sub datasetsGridView_Sorted(sender As Object, e As EventArgs) Handles datasetsGridView.Sorted
        ' mSelectedRowID is set by the KeyUp and CellClick handlers. Every row whose first cell
        ' equals it is selected again after the grid re-sorts.
        If mSelectedRowID.Length > 0 Then
            ' This is a frig to ensure that the dataset selected previously remains selected
            Dim datasetRow As DataGridViewRow
            For Each datasetRow In datasetsGridView.Rows
                If datasetRow.Cells(0).Value = mSelectedRowID Then
                    datasetRow.Selected = True
                End If
            Next
        End If
        Me.Cursor = Cursors.Default
    End Sub


    Private Sub datasetsGridView_KeyUp(sender As Object, e As KeyEventArgs) Handles datasetsGridView.KeyUp
        If datasetsGridView.CurrentRow Is Nothing Then Exit Sub
        Dim rowindx As Integer = datasetsGridView.CurrentCell.RowIndex
        ' KeyUp takes the row from the current cell, while CellClick takes it from the event.
        ' There, -1 means the header was clicked, so a sort click does not change the remembered
        ' ID.
        If rowindx = -1 Then Exit Sub
        If datasetsGridView.Rows(rowindx).Cells(0).Value Is DBNull.Value Then Exit Sub
        mSelectedRowID = datasetsGridView.Rows(rowindx).Cells(0).Value
    End Sub

    Private Sub datasetsGridView_CellClick(sender As Object, e As DataGridViewCellEventArgs) Handles datasetsGridView.CellClick
        If datasetsGridView.CurrentRow Is Nothing Then Exit Sub
        Dim rowindx As Integer = e.RowIndex
        If rowindx = -1 Then Exit Sub
        If datasetsGridView.Rows(rowindx).Cells(0).Value Is DBNull.Value Then Exit Sub
        mSelectedRowID = datasetsGridView.Rows(rowindx).Cells(0).Value
    End Sub
    Private Sub filterTextBox_TextChanged(sender As Object, e As EventArgs) Handles filterTextBox.TextChanged
        ' The gray placeholder text itself raises TextChanged when it is set, and must not be used
        ' as a filter.
        If filterTextBox.Text.Equals(grayedText) Then
            Return
        End If

        If mds.Tables.Count <= 0 Then
            Exit Sub
        End If

        ' Non-empty text binds the grid to every matching row of the full table, with no paging.
        ' Clearing the text goes back to page 1 of the unfiltered data.
        If filterTextBox.Text.Length > 0 Then
            Dim dv As New DataView(mds.Tables(0))

            If (Not filterTextBox.Text.Equals(grayedText)) AndAlso filterTextBox.TextLength > 0 Then
                ' Matches the text anywhere in the ID or the description. For example, typing
                ' "CPI" keeps rows whose ID or description contain "CPI".
                Dim filt As String = String.Format("DataSetId like '%{0}%'   Or DataSetDescription like '%{0}%' ", EscapeLikeValue(filterTextBox.Text))
                dv.RowFilter = filt
                datasetsGridView.DataSource = dv
                TotalFoundLabel.Text = dv.Count & " datasets matching your search found"
                ' Page count is matches divided by page size, rounded up; for example 51 matches
                ' at 50 per page show as "x/2".
                txtPaging.Text = String.Format("{0}/{1}", mCurrentPage, (dv.Count + PageSize - 1) \ PageSize)
            End If
        Else
            ShowData(1)
        End If

    End Sub

    ''' <summary>
    ''' Makes user text literal inside a DataView LIKE pattern. Quotes are doubled, and wildcard or
    ''' bracket characters are wrapped in brackets. For example "O'Neil 5%" becomes "O''Neil 5[%]".
    ''' </summary>
    Friend Shared Function EscapeLikeValue(sValue As String) As String
        Dim sb As New System.Text.StringBuilder()
        For Each ch As Char In sValue
            If ch = "'"c Then
                sb.Append("''")
            ElseIf "[]*%".IndexOf(ch) >= 0 Then
                sb.Append("[").Append(ch).Append("]")
            Else
                sb.Append(ch)
            End If
        Next
        Return sb.ToString()
    End Function

    Private Sub filterTextBox_Click(sender As Object, e As EventArgs) Handles filterTextBox.Click
        ' The first click clears the grey placeholder; later clicks leave the user's text alone.
        If filterTextBox.ForeColor <> Color.Gray Then Return
        grayedText = filterTextBox.Text
        filterTextBox.Text = ""
        filterTextBox.ForeColor = Color.Black
    End Sub

    Private Sub btnNext_Click(sender As Object, e As EventArgs) Handles btnNext.Click
        Dim seriesFrombulk As New Hashtable(StringComparer.InvariantCultureIgnoreCase)
        Dim rdr As XmlDataReader = Nothing
        NextPageSelect(seriesFrombulk, rdr)
    End Sub

    ''' <summary>
    ''' Fills a DataSetInfo from the selected cells in grid column order. If the parser's bulk cache
    ''' has an entry for that dataset ID, it replaces the passed table. An existing series page for
    ''' the same ID, holding the same number of bulk series, is shown again instead of building a
    ''' new one.
    ''' </summary>
    Private Sub NextPageSelect(ByRef seriesInfoFromBulkDownload As Hashtable, ByRef rReader As XmlDataReader)
        Dim bRefreshingSameDS As Boolean = False
        Dim requiredAttributes As New List(Of String)


        Dim dsInfo As New DataSetInfo
        dsInfo.dsId = datasetsGridView.SelectedCells(0).Value.ToString
        dsInfo.dsDescription = datasetsGridView.SelectedCells(1).Value.ToString
        dsInfo.dsAgencyId = datasetsGridView.SelectedCells(2).Value.ToString
        dsInfo.dsDSDId = datasetsGridView.SelectedCells(3).Value.ToString

        If parser IsNot Nothing Then
            If parser.mhtBulkSeriesCache.Contains(dsInfo.dsId) Then
                seriesInfoFromBulkDownload = parser.mhtBulkSeriesCache(dsInfo.dsId)
            End If
        End If

        ' Searches the parent and all of its children for controls named "ucSearchSeries". Every
        ' match is cast to ucSearchSeries.
        Dim cntrls() As Control = mfrmParent.Controls.Find("ucSearchSeries", True)
        If cntrls.Count > 0 Then
            Dim ucss As ucSearchSeries
            For Each c In cntrls
                ucss = c
                If ucss.mdsInfo.dsId.Equals(dsInfo.dsId) Then
                    If ucss.mseriesFromBulkDownload.Count = seriesInfoFromBulkDownload.Count Then
                        bRefreshingSameDS = True
                        Me.Hide()
                        ucss.Show()
                        Exit For
                    End If
                End If
            Next
        End If
        If bRefreshingSameDS Then Exit Sub

        Me.Hide()
        ' Gets the same prefs, the dataset info, the bulk series table, the reader and the file
        ' parser. Added to the parent while this control stays hidden, so navigating back can show
        ' it again.
        Dim ucss1 As New ucSearchSeries(mfrmParent, mPrefs, dsInfo, seriesInfoFromBulkDownload, rReader, filexml_parser)
        mfrmParent.Controls.Add(ucss1)
    End Sub

    Private Sub datasetsGridView_CellDoubleClick(sender As Object, e As DataGridViewCellEventArgs) Handles datasetsGridView.CellDoubleClick
        Dim seriesFrombulk As New Hashtable(StringComparer.InvariantCultureIgnoreCase)
        Dim rdr As XmlDataReader = Nothing
        NextPageSelect(seriesFrombulk, rdr)
    End Sub

    Private Sub FirstPage_Click(sender As Object, e As EventArgs) Handles FirstPage.Click
        If mCurrentPage <> 1 Then
            mCurrentPage = 1
            datasetsGridView.DataSource = ShowData(mCurrentPage)
        End If
    End Sub

    Private Sub PreviousPage_Click(sender As Object, e As EventArgs) Handles PreviousPage.Click
        If mCurrentPage <> 1 Then
            mCurrentPage -= 1
            datasetsGridView.DataSource = ShowData(mCurrentPage)
        End If
    End Sub

    Private Sub NextPage_Click(sender As Object, e As EventArgs) Handles NextPage.Click
        ' Last page is rows divided by page size, rounded up; with 100 rows at 50 per page, Next
        ' stops at page 2.
        If mCurrentPage <> (DataSource.Rows.Count + PageSize - 1) \ PageSize Then
            mCurrentPage += 1
            datasetsGridView.DataSource = ShowData(mCurrentPage)
        End If
    End Sub

    Private Sub LastPage_Click(sender As Object, e As EventArgs) Handles LastPage.Click
        Dim current As Integer = mCurrentPage
        mCurrentPage = (DataSource.Rows.Count + PageSize - 1) \ PageSize
        If current <> mCurrentPage Then
            ' The grid ends up bound to the returned DataTable, which replaces the sorted view
            ' that ShowData bound inside itself.
            datasetsGridView.DataSource = ShowData(mCurrentPage)
        End If
    End Sub


    ''' <summary>
    ''' Stores the full table, then shows page 1. This is the only place the paged source is
    ''' replaced.
    ''' </summary>
    Public Sub DataBind(dataTable As DataTable)
        Me.DataSource = dataTable
        datasetsGridView.DataSource = ShowData(1)
    End Sub

    Public Property DataSource As DataTable
        Get
            Return mDataSource
        End Get
        Set(value As DataTable)
            mDataSource = value
        End Set
    End Property

    ''' <summary>
    ''' Show Data
    ''' </summary>
    ''' <param name="pageNumber"></param>
    Private Function ShowData(pageNumber As Integer) As DataTable
        Dim dtbData As New DataTable()
        ' Pages start at 1; page 3 at 50 per page starts at index 100 and takes indexes 100 to
        ' 149.
        Dim startIndex As Integer = PageSize * (pageNumber - 1)
        ' The indexed Where keeps rows by position in the full table, so a page holds rows in
        ' table order. Only after that are they sorted.
        Dim filteredData = Me.DataSource.AsEnumerable().Where(Function(dataRow, i) i >= startIndex AndAlso i < startIndex + PageSize)

        Dim dv As DataView

        For Each column As DataColumn In Me.DataSource.Columns
            ' Columns are added by name only, so every copied value goes into a column of the
            ' default type, String.
            dtbData.Columns.Add(column.ColumnName)
        Next

        For Each row As DataRow In filteredData
            dtbData.ImportRow(row)
        Next

        dv = dtbData.DefaultView
        ' Sorting happens after the page is cut, so it orders rows within this page only, not
        ' across the whole table.
        dv.Sort = "DataSetId ASC"

        mdv = dv

        datasetsGridView.DataSource = dv
        ' Page count is Rows.Count / PageSize rounded up. For example, 120 rows at 50 per page show as
        ' "1/3".
        txtPaging.Text = String.Format("{0}/{1}", pageNumber, (Me.DataSource.Rows.Count + PageSize - 1) \ PageSize)
        ShowData = dtbData
    End Function


    Private Sub btnOpenBrowser_Click(sender As Object, e As EventArgs) Handles btnOpenBrowser.Click
        ' The browser opens only for this one database name. For others the button does nothing,
        ' even when it is visible because a base URL is set.
        If mPrefs.dbName = "ECB" Then
            System.Diagnostics.Process.Start(dataBrowserBaseURL)
        End If
    End Sub
End Class
