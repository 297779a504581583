' Lists the datasets an SDMX web service offers and lets the user choose one. The constructor
' takes the service URL, parser and database name from the shared preferences. Load only starts a
' timer, and its tick fetches and parses the list, loads it into a DataTable and binds a sorted
' view to the grid. The filter button rebinds the grid to a filtered view of that same table. Next
' disposes open codelist-filter and series forms, stores the chosen row in mdsInfo, hides this
' form and shows a codelist-filter form modally.
Imports GalnoRia.SDMXServerDatabase

Public Class frmPickDataset
    Public mPrefs As SDMXPrefs
    Private mfrmParent As frmMain
    Private mSdmxWebServiceUrl As String = Nothing
    Public parser As SDMXWebServiceParser
    Private mds As New DataSet
    Private mdv As DataView
    ''' <summary>
    ''' Filled from the selected row in btnNext_Click and passed to the next form.
    ''' </summary>
    Public mdsInfo As New DataSetInfo

    ''' <summary>
    ''' frmParent must be a frmMain, or the DirectCast throws InvalidCastException; the parent's
    ''' caption is also set to the database name.
    ''' </summary>
    Public Sub New(ByVal frmParent As Form, ByRef rPrefs As SDMXPrefs)
        InitializeComponent()
        mfrmParent = DirectCast(frmParent, frmMain)
        mPrefs = rPrefs
        mSdmxWebServiceUrl = mPrefs.sdmxWebServiceUrl
        frmParent.Text = mPrefs.dbName
        parser = mPrefs.parser

    End Sub
    Private Sub frmPickDataset_HandleDestroyed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.HandleDestroyed
        ' Sets the result to Cancel whenever the window handle is destroyed.
        MyBase.DialogResult = DialogResult.Cancel
    End Sub
    Private Sub frmPickDataset_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Me.CenterToParent()
        Me.Text = mPrefs.dbName
        CrumbLabel.Text = "Select Dataset"
        ' The fetch runs on a later tick, after Load has returned.
        Timer1.Enabled = True

    End Sub

    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick
        ' Disabled first so the fetch runs only once.
        Timer1.Enabled = False
        Dim sFolder As String = ""
        Dim sDataFilter As String = ""
        Dim sContent As String = ""

        Dim colDataSets As Hashtable

        ' Strips the agency placeholder segment, so "base/<AGENCY_ID>/x" becomes "base/x".
        mSdmxWebServiceUrl = Replace(mSdmxWebServiceUrl, "/<AGENCY_ID>", "")
        sContent = parser.GetDataSetList(Me, mSdmxWebServiceUrl, sFolder, sDataFilter)
        If sContent.Length = 0 Then
        End If
        colDataSets = New Hashtable
        ' ReadAllDataSets fills colDataSets keyed by dataset id; a zero-length result shows the
        ' error and leaves the grid unbound.
        Dim r As Integer = parser.ReadAllDataSets(sContent, colDataSets).Length
        If r = 0 Then
            MsgBox(String.Format("Unable to retrieve Datasets from {0} ({1})", mPrefs.dbName, mPrefs.ServerURL), MsgBoxStyle.Critical, "Error")
            Exit Sub
        End If
        Dim datasets As New DataTable("DataSets")
        datasets.Columns.Add("DataSetId")
        datasets.Columns.Add("DataSetDescription")
        datasets.Columns.Add("AgencyId")
        datasets.Columns.Add("DSDId")
        For Each de As DictionaryEntry In colDataSets
            Dim ds_id As String = CStr(de.Key)
            Dim ds_info As SdmxWSCategoryInfo = DirectCast(de.Value, SdmxWSCategoryInfo)
            Dim row As DataRow = datasets.NewRow
            row("DataSetId") = ds_id
            row("DataSetDescription") = ds_info.description
            row("AgencyId") = ds_info.agencyID
            ' When the dataset XML holds a Ref element, its id becomes DSDId and its agencyID
            ' replaces the one from the info object.
            Dim xml_ref As XElement = Util.FindFirstNode(ds_info.xml_element, "Ref")
            If xml_ref IsNot Nothing Then
                row("DSDId") = Util.myCAttStr(xml_ref.Attribute("id"))
                row("AgencyId") = Util.myCAttStr(xml_ref.Attribute("agencyID"))
            End If
            datasets.Rows.Add(row)
        Next
        ' The table is added and the sorted view built only while mds is still empty.
        If mds.Tables.Count = 0 Then
            mds.Tables.Add(datasets)
            mdv = New DataView(mds.Tables(0))
            mdv.Sort = "DataSetId"
        End If

        DataSetsGridView.DataSource = mdv


        ' Indexes follow the table's column order: 0 id, 1 description, 2 agency, 3 DSD; columns 2
        ' and 3 are hidden but still read in btnNext_Click.
        DataSetsGridView.Columns(0).ReadOnly = True  'Dataset
        DataSetsGridView.Columns(0).HeaderText = "Dataset"
        DataSetsGridView.Columns(1).ReadOnly = True  'DatasetDescription
        DataSetsGridView.Columns(1).HeaderText = "Description"
        DataSetsGridView.Columns(2).Visible = False
        DataSetsGridView.Columns(3).Visible = False
        DataSetsGridView.Columns(1).AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
        SelectionsLabel.Text = "Datasets: " & DataSetsGridView.RowCount.ToString
    End Sub

    Private Sub btnNext_Click(sender As Object, e As EventArgs) Handles btnNext.Click
        'Close all hanging forms
        Dim lKeys As New List(Of String)
        For Each kvp As KeyValuePair(Of String, Form) In mfrmParent.frmDict
            If TypeOf kvp.Value Is frmPickCodelistFilters _
          Or TypeOf kvp.Value Is frmPickSeries Then
                lKeys.Add(kvp.Key)
            End If
        Next

        For Each key As String In lKeys
            mfrmParent.frmDict(key).Dispose()
            mfrmParent.frmDict.Remove(key)
        Next

        ' With no current row the method returns after the cleanup, leaving this form shown.
        If DataSetsGridView.CurrentRow Is Nothing Then
            Exit Sub
        End If
        Dim irow As Integer = DataSetsGridView.CurrentRow.Index
        ' Cells are read by index from the grid, so this works whichever view is bound, sorted or
        ' filtered.
        mdsInfo.dsId = CStr(DataSetsGridView.Item(0, irow).Value)
        mdsInfo.dsDescription = CStr(DataSetsGridView.Item(1, irow).Value)
        mdsInfo.dsAgencyId = CStr(DataSetsGridView.Item(2, irow).Value)
        mdsInfo.dsDSDId = CStr(DataSetsGridView.Item(3, irow).Value)
        Me.Hide()
        Dim frmPick As New frmPickCodelistFilters(mfrmParent, mPrefs, mdsInfo)
        ' Earlier codelist-filter forms were removed above, so a key left by one of them cannot
        ' collide with this Add.
        mfrmParent.frmDict.Add(frmPick.Name, frmPick)
        frmPick.StartPosition = FormStartPosition.CenterParent
        frmPick.Size = Me.Size
        frmPick.ShowDialog(mfrmParent)

    End Sub

    Private Sub ApplyFilter_Click(sender As Object, e As EventArgs) Handles ApplyFilter.Click
        If mds.Tables.Count = 0 Then
            Exit Sub
        End If
        ' This view has no Sort, so rows appear in table order rather than by DataSetId as in mdv;
        ' with empty filter text every row is shown.
        Dim dvDataSet As New DataView(mds.Tables(0))
        If FilterTB.TextLength > 0 Then
            ' Single quotes are doubled so the typed text stays inside the RowFilter string
            ' literal, and pattern characters are bracketed so they match literally.
            Dim filter As String = String.Format("DataSetId like '%{0}%' Or DataSetDescription like '%{0}%'", ucSearchDatasets.EscapeLikeValue(FilterTB.Text))
            dvDataSet.RowFilter = filter
        End If
        DataSetsGridView.DataSource = dvDataSet
        If FilterTB.TextLength > 0 Then
            TotalFoundLabel.Text = DataSetsGridView.RowCount & " item(s) found"
        Else
            TotalFoundLabel.Text = ""
        End If

    End Sub

End Class
