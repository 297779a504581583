''' <summary>
''' Lets the user narrow a dataset's dimensions before picking series. On load it asks the parser
''' for the dataset's dimensions and adds one grid row per dimension, with "*" (all) in the ids and
''' values columns. If no dimensions come back, it goes straight to the series picker instead.
''' Double-clicking a row opens an options dialog for that dimension and writes the chosen ids and
''' values back into the row. Next turns the ids column into a dot-separated key and shows a
''' frmPickSeries kept in the parent's frmDict; Back reshows the dataset picker.
''' </summary>
Public Class frmPickCodelistFilters
    Dim mfrmParent As frmMain
    Public mPrefs As SDMXServerDatabase.SDMXPrefs
    Dim mSdmxWebServiceUrl As String = Nothing
    Public parser As SDMXWebServiceParser
    Dim mdsInfo As DataSetInfo
    Dim msServerUrl As String = ""
    Dim msAgencyId As String = ""
    Dim msDataFlowId As String = ""
    Dim msDataFlowDescr As String = ""
    ''' <summary>
    ''' Dimensions returned by the parser; Load reads them by the keys 1 to Count, so row i holds
    ''' the dimension under key i + 1.
    ''' </summary>
    Dim mdimensList As SortedList
    Dim mSelectedDimensList As Hashtable
    Dim mDsdContents As String = ""
    ''' <summary>
    ''' Grid column positions; cmdReset, GenerateKey and GenerateFilterDescr use the literals 0, 1
    ''' and 2, which match these.
    ''' </summary>
    Const FILTER_NAME_COLUMN = 0
    Const FILTER_IDS_COLUMN = 1
    Const FILTER_VALUES_COLUMN = 2
    ''' <summary>
    ''' Options dialogs cached by dimension id, so reopening a row shows the earlier choices;
    ''' cmdReset disposes and clears them.
    ''' </summary>
    Dim filterOptionsDlgsHT As New Hashtable
    Dim pickFilterOpts As frmDimensionOptions = Nothing

    Public Sub New(ByVal frmParent As Form,
                   ByRef rPrefs As SDMXServerDatabase.SDMXPrefs,
                   ByRef rdsInfo As DataSetInfo)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        mfrmParent = frmParent
        mPrefs = rPrefs
        mdsInfo = rdsInfo
        mSdmxWebServiceUrl = mPrefs.ServerURL
        parser = mPrefs.parser
        msServerUrl = mPrefs.ServerURL

        msAgencyId = mdsInfo.dsAgencyId
        msDataFlowId = mdsInfo.dsId
        msDataFlowDescr = mdsInfo.dsDescription

        mSelectedDimensList = New Hashtable

    End Sub

    ''' <summary>
    ''' Once the window handle is gone the form reports Cancel to whoever showed it.
    ''' </summary>
    Private Sub frmPickCodelistFilters_HandleDestroyed(sender As Object, e As System.EventArgs) Handles Me.HandleDestroyed
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
    End Sub

    Private Sub frmPickCodelistFilters_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load
        Me.Text = mPrefs.dbName
        InstructionLabel.Text = "Double click a row to edit values"

        CrumbLabel.Text = "Select Filter Criteria:" + Chr(13) + Chr(10) + Chr(13) + Chr(10) +
                      "DataSet: " + mdsInfo.dsDescription + " (" + mdsInfo.dsId + ")" + Chr(13) + Chr(10) +
                      "Agency: " + mdsInfo.dsAgencyId

        Dim tableName As String = ""

        ' DoEvents lets the wait cursor paint before the blocking dimension fetch.
        Me.Cursor = Cursors.WaitCursor
        Application.DoEvents()

        ' mDsdContents is later handed to every frmPickSeries this form creates.
        mdimensList = parser.GetDimensions1(Me, mdsInfo.dsAgencyId, mdsInfo.dsDSDId, tableName, mDsdContents, mdsInfo.dsId)
        If mdimensList.Count > 0 Then ' got dimensions successfully

            Dim loopTo As Integer = mdimensList.Count - 1
            For i As Integer = 0 To loopTo
                ' Keys start at 1, so row 0 gets key 1.
                Dim dimension As DimCodeList = mdimensList(i + 1)
                Dim newrowindex As Integer = dataGridFilter.Rows.Add()

                With dataGridFilter.Rows(newrowindex)
                    .Cells(FILTER_NAME_COLUMN).Value = dimension.id   'name
                    .Cells(FILTER_IDS_COLUMN).Value = "*"    'ids
                    .Cells(FILTER_VALUES_COLUMN).Value = "*"  'values
                    ' The row Tag keeps the list key of the row's dimension.
                    .Tag = (i + 1)
                End With
            Next
            Me.Cursor = Cursors.Default
        Else
            Dim tname As String = ""
            ' With no dimensions there is nothing to filter: this form hides and drops out of
            ' frmDict, and the series picker opens with an empty key.
            Me.Hide()
            ' Keys are collected first because removing from frmDict inside its own For Each would
            ' break the enumeration.
            Dim toRemove As New List(Of String)
            For Each kvp As KeyValuePair(Of String, Form) In mfrmParent.frmDict
                If TypeOf kvp.Value Is frmPickCodelistFilters Then
                    toRemove.Add(kvp.Key)
                End If
            Next
            For Each rkey As String In toRemove
                mfrmParent.frmDict.Remove(rkey)
            Next
            Me.Cursor = Cursors.Default
            Dim frmSeries As New frmPickSeries(mfrmParent, mPrefs, mdsInfo, tname, mDsdContents, mdimensList)
            frmSeries.StartPosition = FormStartPosition.CenterParent
            frmSeries.ShowDialog(mfrmParent)
        End If
        If dataGridFilter.CurrentCell IsNot Nothing Then
            Dim rowIndex As Integer = dataGridFilter.CurrentCell.RowIndex
            Dim dimID As String = CStr(dataGridFilter.Rows(rowIndex).Cells(FILTER_NAME_COLUMN).Value)
        End If

    End Sub

    Private Sub btnNext_Click(sender As System.Object, e As System.EventArgs) Handles btnNext.Click
        Dim key As String = GenerateKey()
        Dim isDuplicate As Boolean = False
        Dim tmpSeriesFrm As frmPickSeries = Nothing
        Dim alreadyDisplayed As Boolean = False

        Me.Hide()

        ' A series form whose mDimensFilters equals the new key is reshown as it is; any series
        ' form with other filters sets alreadyDisplayed.
        For Each kvp As KeyValuePair(Of String, Form) In mfrmParent.frmDict
            If TypeOf kvp.Value Is frmPickSeries Then
                tmpSeriesFrm = kvp.Value
                If key.Equals(tmpSeriesFrm.mDimensFilters) Then
                    'send to the forground
                    tmpSeriesFrm.StartPosition = FormStartPosition.CenterParent
                    tmpSeriesFrm.Size = Me.Size
                    tmpSeriesFrm.ShowDialog(mfrmParent)
                    isDuplicate = True
                    Exit For
                Else
                    alreadyDisplayed = True
                End If
            End If
        Next

        ' Removes and disposes the last series form the loop looked at, using its Name as the
        ' frmDict key.
        If alreadyDisplayed Then
            mfrmParent.frmDict.Remove(tmpSeriesFrm.Name)
            tmpSeriesFrm.Dispose()
        End If

        'key does not currently exist in the Dictionary so lets 'Show' that form
        If Not isDuplicate Then
            tmpSeriesFrm = New frmPickSeries(mfrmParent, mPrefs, mdsInfo, key, mDsdContents, mdimensList)
            mfrmParent.frmDict.Add(tmpSeriesFrm.Name, tmpSeriesFrm)
            tmpSeriesFrm.StartPosition = FormStartPosition.CenterParent
            tmpSeriesFrm.Size = Me.Size
            tmpSeriesFrm.ShowDialog(mfrmParent)
        End If
    End Sub

    ''' <summary>
    ''' Reshows the first frmPickDataset found in frmDict at this form's size.
    ''' </summary>
    Private Sub btnBack_Click(sender As System.Object, e As System.EventArgs) Handles btnBack.Click
        Me.Hide()
        For Each kvp As KeyValuePair(Of String, Form) In mfrmParent.frmDict
            If TypeOf kvp.Value Is frmPickDataset Then
                Dim tmpPickDatafrm As frmPickDataset = kvp.Value
                tmpPickDatafrm.Size = Me.Size
                tmpPickDatafrm.Show()
                Exit For
            End If
        Next

    End Sub

    Private Sub cmdReset_Click(sender As System.Object, e As System.EventArgs) Handles cmdReset.Click
        If MsgBox("Reset all selections?", vbYesNo, "Reset") = MsgBoxResult.Yes Then

            ' Row count equals mdimensList.Count because Load added one row per dimension.
            Dim loopTo As Integer = mdimensList.Count - 1
            For i As Integer = 0 To loopTo
                dataGridFilter.Rows(i).Cells(2).Value = "*"
                dataGridFilter.Rows(i).Cells(1).Value = "*"
            Next
            ' Disposing the cached dialogs makes the next double-click build fresh ones with no
            ' earlier selections.
            For Each dlg As Form In filterOptionsDlgsHT.Values
                dlg.Dispose()
            Next
            filterOptionsDlgsHT.Clear()
        End If
    End Sub
    ''' <summary>
    ''' Builds the key from the ids column, one dot-separated slot per row. "*" gives an empty slot
    ''' so positions stay aligned. Example: rows "*", "A,B", "X" give "" &amp; ".A+B" &amp; ".X" =
    ''' ".A+B.X".
    ''' </summary>
    Public Function GenerateKey() As String
        Dim key As String = ""
        Dim skipCount As Boolean = True
        Dim loopTo As Integer = dataGridFilter.Rows.Count - 1
        For rowCap As Integer = 0 To loopTo
            If Not skipCount Then
                key &= "."
            Else
            End If
            ' After the first row every slot is preceded by a dot.
            skipCount = False
            Dim sval As String = Util.myCStr(dataGridFilter.Rows(rowCap).Cells(1).Value)
            'transition filters that are set to the all wild card
            If sval = "*" Then
                sval = ""
            Else
                sval = Replace(sval, ",", "+")
            End If
            key &= sval
        Next
        'set key to nothing just choose the series
        If key.Replace(".", "") = "" Then
            key = ""
        End If
        Return key
    End Function

    ''' <summary>
    ''' Same slot layout as GenerateKey, but it reads the values column and prefixes each
    ''' non-wildcard slot with the row's name. Example: FREQ "*" and REF_AREA "France,Italy" give
    ''' ".REF_AREA=France+Italy".
    ''' </summary>
    Public Function GenerateFilterDescr() As String
        Dim key As String = ""
        Dim skipCount As Boolean = True
        Dim loopTo As Integer = dataGridFilter.Rows.Count - 1
        For rowCap As Integer = 0 To loopTo
            If Not skipCount Then
                key &= "."
            Else
            End If
            skipCount = False
            Dim sval As String = Util.myCStr(dataGridFilter.Rows(rowCap).Cells(2).Value)
            'transition filters that are set to the all wild card
            If sval = "*" Then
                sval = ""
            Else
                sval = Replace(sval, ",", "+")
                sval = Util.myCStr(dataGridFilter.Rows(rowCap).Cells(0).Value) & "=" & sval
            End If
            key &= sval
        Next
        'set key to nothing just choose the series
        If key.Replace(".", "") = "" Then
            key = ""
        End If
        Return key
    End Function

    Private Sub dataGridFilter_CellDoubleClick(ByVal sender As System.Object, e As System.Windows.Forms.DataGridViewCellEventArgs) Handles dataGridFilter.CellDoubleClick
        Dim rowIndex As Integer = e.RowIndex
        ' A double-click on the header row reports -1.
        If rowIndex < 0 Then
            Exit Sub
        End If
        Dim dimensionId As String = CStr(dataGridFilter.Rows(rowIndex).Cells(FILTER_NAME_COLUMN).Value)
        Dim dimension As New DimCodeList
        ' Linear search by id; if nothing matches, dimension is left as the last entry enumerated.
        For Each entry As DictionaryEntry In mdimensList
            dimension = entry.Value
            If dimension.id.Equals(dimensionId) Then
                Exit For
            End If
        Next
        If rowIndex >= 0 Then
            Dim ids As String = ""
            Dim vals As String = ""
            ' A cached dialog is reused with mbReloadFrm set to False; otherwise a new dialog is
            ' built for this dimension.
            pickFilterOpts = filterOptionsDlgsHT.Item(dimension.id)
            If filterOptionsDlgsHT.Item(dimension.id) Is Nothing Then
                pickFilterOpts = New frmDimensionOptions(mfrmParent, dimension, mPrefs, mdsInfo)
            Else
                pickFilterOpts.mbReloadFrm = False
            End If
            ' Only OK updates the row and the cache; on any other result a newly built dialog is
            ' not cached.
            If pickFilterOpts.ShowDialog(mfrmParent) = Windows.Forms.DialogResult.OK Then
                ids = pickFilterOpts.GetIDs()
                vals = pickFilterOpts.GetVals()
                dataGridFilter.Rows(rowIndex).Cells(FILTER_IDS_COLUMN).Value = ids 'code ids
                dataGridFilter.Rows(rowIndex).Cells(FILTER_VALUES_COLUMN).Value = vals 'code values
                ' Hashtable.Add throws on an existing key, so a reused dialog is assigned through
                ' Item instead.
                If filterOptionsDlgsHT.Item(dimension.id) Is Nothing Then
                    filterOptionsDlgsHT.Add(dimension.id, pickFilterOpts)
                Else
                    filterOptionsDlgsHT.Item(dimension.id) = pickFilterOpts
                End If
            End If
        End If

    End Sub
End Class
