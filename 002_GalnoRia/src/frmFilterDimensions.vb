''' <summary>
''' Lets the user choose, for each dimension of an SDMX dataflow, which codes to filter a query by,
''' and turns those choices into a dot-separated key and a readable description. On load, one grid
''' row is added per DimCodeList in the hashtable, with each row starting at "*". A one-shot timer
''' then opens the first row's options. Clicking a row downloads that dimension's content constraint
''' and codelist, caches them on the DimCodeList, and fills the list box. Each selection change
''' writes comma-joined IDs and display names back to the current row, and GenerateKey and
''' GenerateFilterDescr read the grid after cmdGet hides the form with DialogResult OK.
''' </summary>
Public Class frmFilterDimensions

    ''' <summary>
    ''' Set to False in the constructor; acceptance is signalled through DialogResult in
    ''' cmdGet_Click instead.
    ''' </summary>
    Public mbOK As Boolean

    ''' <summary>
    ''' Keyed by 1-based integers: Load reads mdcls(i + 1) for i from 0 to Count - 1, so the keys
    ''' must run from 1 to Count, and each grid row's Tag stores its key.
    ''' </summary>
    Private mdcls As Hashtable

    Private mbHasTimeDim As Boolean
    ''' <summary>
    ''' Guards Load so the grid rows are not added a second time.
    ''' </summary>
    Private mbLoaded As Boolean = False

    Private msServerUrl As String = ""
    Private msAgencyId As String = ""
    Private msDataFlowId As String = ""
    Private msDataFlowDescr As String = ""

    ''' <summary>
    ''' Created lazily by the Find menu item and reset to Nothing when the dialog terminates, so the
    ''' next Find builds a fresh dialog.
    ''' </summary>
    Private WithEvents ctrlFindReplace As FindReplace.FindReplaceDialog


    Public Event dataGridFilterButtonClick(ByVal sender As DataGridView,
                                    ByVal e As DataGridViewCellEventArgs)

    ''' <summary>
    ''' lbxMain_SelectedIndexChanged writes to literal columns 1 and 2, which must stay equal to
    ''' FILTER_IDS_COLUMN and FILTER_VALUES_COLUMN.
    ''' </summary>
    Private Const FILTER_NAME_COLUMN = 0
    Private Const FILTER_IDS_COLUMN = 1
    Private Const FILTER_VALUES_COLUMN = 2

    ''' <summary>
    ''' The dimension now shown in lbxMain, and the comma-separated IDs its row held when it was
    ''' opened.
    ''' </summary>
    Private mdcl As DimCodeList
    Private mIDs As String
    ''' <summary>
    ''' Whether "*" was selected before the latest selection change; lbxMain_SelectedIndexChanged
    ''' uses it to decide which side of a mixed selection to keep.
    ''' </summary>
    Private mbAsterisk As Boolean

    Private findWhat As String = ""
    Public Sub New(ByRef rDimCodeLists As Hashtable,
                   ByRef rXdoc As System.Xml.Linq.XDocument,
                   ByVal vbHasTimeDim As Boolean,
                   ByVal vServerUrl As String,
                   ByVal vAgencyId As String,
                   ByVal vDataFlowId As String,
                   ByVal vDataFlowDesc As String)

        InitializeComponent()
        Dim sFormatErrMsg As String = "Enter a date in the following format: YYYY[-MM][-DD]"


        mdcls = rDimCodeLists

        mbHasTimeDim = vbHasTimeDim

        mbOK = False
        mbLoaded = False
        msServerUrl = vServerUrl
        msAgencyId = vAgencyId
        msDataFlowId = vDataFlowId
        msDataFlowDescr = vDataFlowDesc

        ctrlFindReplace = Nothing

    End Sub


    Private Sub frmFilterDimensions_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        If Not mbLoaded Then
            mbLoaded = True

            Dim dcl As DimCodeList
            ' Each row's Tag keeps the hashtable key, so FillDimensionOptions can find the
            ' DimCodeList even though rows are addressed by 0-based index.
            For i As Integer = 0 To mdcls.Count - 1
                dcl = mdcls(i + 1)
                Dim rNew As Integer = dataGridFilter.Rows.Add()

                With dataGridFilter.Rows(rNew)

                    .Cells(FILTER_NAME_COLUMN).Value = dcl.id
                    .Cells(FILTER_IDS_COLUMN).Value = "*"
                    .Cells(FILTER_VALUES_COLUMN).Value = "*"
                    .Tag = i + 1
                End With

            Next
            Me.Text = msDataFlowId

            Label1.Text = "To filter the results for '" & msDataFlowDescr & "', select specific values for available dimension(s) below:"

            ' Timer1 lets Load return first, so the first dimension's downloads run from the
            ' message loop after the form is shown.
            Timer1.Enabled = True

        End If
    End Sub

    ''' <summary>
    ''' Keeps each single character that IsNumeric accepts; for example, " 2020-05 " trims to
    ''' "2020-05", drops the "-", and returns "202005".
    ''' </summary>
    Public Function NumericOnly(ByVal vsTemp As String) As String
        vsTemp = Trim(vsTemp)
        Dim sRV As String = ""
        For n = 1 To vsTemp.Length
            Dim s As String = Mid(vsTemp, n, 1)
            If IsNumeric(s) Then sRV += s
        Next
        Return sRV
    End Function

    ''' <summary>
    ''' Joins each row's IDs in grid order with ".", turning "*" into an empty part and commas into
    ''' "+". For example, rows "A,M", "*" and "X" give "A+M..X". When every row is "*", the result
    ''' is only dots, which the check below reduces to "".
    ''' </summary>
    Public Function GenerateKey() As String
        Dim sRV As String = ""
        Dim vbFirst As Boolean = True
        For i As Integer = 0 To dataGridFilter.Rows.Count - 1
            If Not vbFirst Then
                sRV += "."
            End If
            vbFirst = False
            Dim sThis As String = myCStr(dataGridFilter.Rows(i).Cells(FILTER_IDS_COLUMN).Value)
            Select Case sThis
                Case "*"
                    sThis = ""
                Case Else
                    sThis = Replace(sThis, ",", "+")
            End Select
            sRV += sThis
        Next
        Dim sTemp As String = sRV.Replace(".", "")
        If sTemp = "" Then
            sRV = ""
        End If

        Return sRV
    End Function

    ''' <summary>
    ''' Works like GenerateKey but uses the display column, prefixed with the dimension id. For
    ''' example, "Annual (A), Monthly (M)" in row FREQ becomes "FREQ=Annual (A)+ Monthly (M)", since
    ''' only the comma of the ", " separator is replaced.
    ''' </summary>
    Public Function GenerateFilterDescr() As String
        Dim sRV As String = ""
        Dim vbFirst As Boolean = True
        For i As Integer = 0 To dataGridFilter.Rows.Count - 1
            If Not vbFirst Then
                sRV += "."
            End If
            vbFirst = False

            Dim sThis As String = myCStr(dataGridFilter.Rows(i).Cells(FILTER_VALUES_COLUMN).Value)
            Select Case sThis
                Case "*"
                    sThis = ""
                Case Else
                    sThis = Replace(sThis, ",", "+")

                    sThis = myCStr(dataGridFilter.Rows(i).Cells(FILTER_NAME_COLUMN).Value) & "=" & sThis
            End Select
            sRV += sThis
        Next
        Dim sTemp As String = sRV.Replace(".", "")
        If sTemp = "" Then
            sRV = ""
        End If

        Return sRV
    End Function


    ''' <summary>
    ''' Linear search for the code whose English Name equals vsValue; if nothing matches, the input
    ''' is returned unchanged.
    ''' </summary>
    Private Function GetCodeFromValue(ByRef rCodes As IEnumerable(Of XElement),
                                      ByVal vsValue As String) As String
        For Each itm As XElement In rCodes
            Dim sCode As String = myCAttStr(itm.Attribute("id"))
            Dim sValue As String = GetSubName(itm, sCode, "en", "Name")
            If sValue = vsValue Then
                Return sCode
            End If
        Next
        Return vsValue
    End Function


    Private Sub dataGridFilter_CellClick(sender As Object, e As DataGridViewCellEventArgs) Handles dataGridFilter.CellClick
        Dim dgv As DataGridView = sender
        Dim iCurRow As Integer = e.RowIndex
        ' Clicks on the header row (index -1) are ignored; any cell of a data row reloads that
        ' row's options.
        If e.RowIndex < 0 Then Exit Sub

        FillDimensionOptions(iCurRow)
    End Sub

    ''' <summary>
    ''' Each dimension is downloaded once; later clicks reuse dcl.cl and dcl.constraints. The list
    ''' box's current IDs are captured before loading so frmFilterSingleLoad can reselect them.
    ''' </summary>
    Private Sub FillDimensionOptions(ByVal rowIndx As Integer)
        Dim indx As Integer = dataGridFilter.Rows(rowIndx).Tag
        Dim sCurIDs As String = myCStr(dataGridFilter.Rows(rowIndx).Cells(FILTER_IDS_COLUMN).Value)

        Dim dcl As DimCodeList = mdcls(indx)

        lbxMain.Items.Clear()
        lbxMain.Items.Add("Loading...")
        lbxMain.Enabled = False
        ' Lets the "Loading..." item paint before the blocking downloads below.
        Application.DoEvents()

        If dcl.cl Is Nothing Then
            Dim sCode As String = ""
            ' Used when the Ref element carries no agencyID attribute.
            Dim sAgency As String = "SDMX"
            Dim queryTopNode = From itm1 In dcl.d.Descendants
                               Where itm1.Name.LocalName = "LocalRepresentation"
            If Not queryTopNode Is Nothing Then
                Dim queryItm2 = From itm2 In queryTopNode.Descendants
                                Where itm2.Name.LocalName = "Ref"
                ' Attributes of every Ref under LocalRepresentation are scanned in order, so the
                ' last id and agencyID seen win.
                For Each att As XAttribute In queryItm2.Attributes
                    Dim sAttName As String = att.Name.ToString
                    If sAttName.Equals("id") Then
                        sCode = att.Value.ToString
                    ElseIf sAttName.Equals("agencyID") Then
                        sAgency = att.Value.ToString
                    End If
                Next
            End If

            Dim sDetail As String = ""
            Dim sErrMsg As String = ""

            ' Constraint URL has the form
            ' server/contentconstraint/agency/dataflow_CONSTRAINT/latest.
            Dim sUrl As String = msServerUrl & "/contentconstraint/" & msAgencyId & "/" & msDataFlowId & "_CONSTRAINT/latest"
            Dim sTemp As String = New SDMXWebServiceParser(msServerUrl, "", DataSourceCaseConvert.None, msAgencyId).DownloadData(Me, sUrl, sErrMsg, SDMXResourceType.Constraints, sDetail, "Getting cotent constraints " & sCode)
            If sTemp.Length > 0 Then
                Dim xdocC As System.Xml.Linq.XDocument = System.Xml.Linq.XDocument.Parse(sTemp)
                Dim queryCR = From itm2 In xdocC.Descendants
                              Where itm2.Name.LocalName = "CubeRegion"
                ' Only the first CubeRegion is read; if there is none, an empty element yields no
                ' KeyValue matches and the dimension stays unconstrained.
                Dim xc As XElement = If(queryCR(0), New XElement("CubeRegion"))
                Dim queryCon = From itm3 In xc.Descendants
                               Where itm3.Name.LocalName = "KeyValue"

                For Each xcon In queryCon
                    Dim s As String = myCAttStr(xcon.Attribute("id"))
                    ' The KeyValue whose id matches this dimension becomes its constraint list; if
                    ' several match, the last one is kept.
                    If s.Equals(dcl.id) Then
                        dcl.constraints = xcon
                    End If
                Next
            Else
                ' A failed constraint download is not reported, and the dimension then lists every
                ' code of its codelist.
                sErrMsg = ""
            End If

            ' Codelist URL has the form server/codelist/agency/code, using the id and agency read
            ' from the Ref above.
            Dim sCodeListUrl As String = msServerUrl & "/codelist/" & sAgency & "/" & sCode
            Me.Cursor = Cursors.WaitCursor
            Dim sCodeListXml As String = New SDMXWebServiceParser(msServerUrl, "", DataSourceCaseConvert.None, msAgencyId).DownloadData(Me, sCodeListUrl, sErrMsg, SDMXResourceType.CodeList, sDetail, "Getting codelist " & sCode)
            If sCodeListXml.Length > 0 Then
                Dim xdoc As System.Xml.Linq.XDocument = System.Xml.Linq.XDocument.Parse(sCodeListXml)
                Dim queryCL = From itm2 In xdoc.Descendants
                                   Where itm2.Name.LocalName = "Codelists"
                ' Caches the first Codelists element, so the next click on this row skips both
                ' downloads.
                dcl.cl = queryCL(0)

                Me.Cursor = Cursors.Default

            Else
                ' On failure the method returns before mdcl and mIDs are updated, so they still
                ' describe the previously shown dimension.
                MsgBox(sErrMsg, MsgBoxStyle.Critical)
                Me.Cursor = Cursors.Default
                Exit Sub
            End If
        End If
        mdcl = dcl
        mIDs = sCurIDs

        frmFilterSingleLoad()

    End Sub

    Private Sub frmFilterSingleLoad()
        lbxMain.Enabled = True
        ' The FREQ dimension (case-insensitive) allows a single choice; all others allow extended
        ' multi-selection.
        If LCase(mdcl.id) = "freq" Then
            lbxMain.SelectionMode = SelectionMode.One
        Else
            lbxMain.SelectionMode = SelectionMode.MultiExtended
        End If

        Dim constraints As New List(Of String)

        If Not mdcl.constraints Is Nothing Then
            Dim queryConstraints = From x In mdcl.constraints.Descendants
                                   Where x.Name.LocalName = "Value"
            For Each xcon In queryConstraints
                constraints.Add(xcon.Value)
            Next
        End If

        LoadListBoxWithCodeList(mdcl.cl, constraints, lbxMain)

        mbAsterisk = False
        If mIDs.Length > 0 Then
            ' For each saved ID, only the first list item with an equal value is selected. A saved
            ' "*" matches the "*" item and sets mbAsterisk. Each Add raises SelectedIndexChanged,
            ' which rewrites the current row from the selection as it is rebuilt.
            Dim sa() As String = Split(mIDs, ",")
            For Each s As String In sa
                For Each oItem As LI In lbxMain.Items
                    If oItem.GetVal = s Then
                        lbxMain.SelectedItems.Add(oItem)
                        If oItem.GetText = "*" Then
                            mbAsterisk = True
                            Exit For
                        Else
                            Exit For
                        End If
                    End If
                Next
            Next
        Else
            ' No saved IDs, as GetSelected leaves when "*" is chosen, means the "*" item at index
            ' 0 is selected.
            If lbxMain.Items.Count > 0 Then
                lbxMain.SelectedIndex = 0
                mbAsterisk = True
            End If
        End If

    End Sub
    ''' <summary>
    ''' Fills rlb with "*" first, then each Code of the codelist. When rconstraints is non-empty,
    ''' only codes whose id it contains are added. Labels are "Name (id)" unless the English name
    ''' equals the id, for example "Annual (A)".
    ''' </summary>
    Public Sub LoadListBoxWithCodeList(ByRef xcl As XElement,
                                       ByRef rconstraints As List(Of String),
                                       ByRef rlb As ListBox)
        rlb.Items.Clear()

        rlb.Items.Add(New LI("*", "*"))

        Dim queryCodes As IEnumerable(Of XElement) = (
                              From x In xcl.Descendants
                              Where x.Name.LocalName = "Code")


        ' Keeps the deferred Code query on the list box; it is re-evaluated each time it is
        ' enumerated.
        rlb.Tag = queryCodes

        For Each itm2 As XElement In queryCodes
            Dim lItems As Integer = 0
            Dim sId As String = myCAttStr(itm2.Attribute("id"))
            Dim sValue As String = GetSubName(itm2, sId, "en", "Name")
            If Not sValue.Equals(sId) Then
                sValue = sValue & " (" & sId & ")"
            End If


            If rconstraints.Count > 0 Then
                If rconstraints.Contains(sId) Then
                    lItems = rlb.Items.Add(New LI(sId, sValue))
                End If
            Else
                lItems = rlb.Items.Add(New LI(sId, sValue))
            End If

        Next
    End Sub

    ''' <summary>
    ''' Keeps "*" exclusive. If "*" was already selected and the user adds "A", "*" is dropped; if
    ''' "A,M" were selected and the user adds "*", only "*" remains. The Remove, Clear and Add calls
    ''' re-enter this handler, and on that pass the selection is already consistent.
    ''' </summary>
    Private Sub lbxMain_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lbxMain.SelectedIndexChanged
        Dim lb As ListBox = lbxMain
        Dim bAsterisk As Boolean = mbAsterisk
        Dim oAsterisk As LI = Nothing
        For Each oEntry As Object In lb.Items
            Dim oCandidate As LI = TryCast(oEntry, LI)
            If oCandidate IsNot Nothing AndAlso oCandidate.GetText = "*" Then
                oAsterisk = oCandidate
                Exit For
            End If
        Next
        If oAsterisk IsNot Nothing AndAlso lb.SelectedItems.Contains(oAsterisk) Then
            If lb.SelectedItems.Count > 1 Then
                If bAsterisk Then
                    lb.SelectedItems.Remove(oAsterisk)
                    mbAsterisk = False
                Else
                    lb.SelectedItems.Clear()
                    lb.SelectedItems.Add(oAsterisk)
                    mbAsterisk = True
                End If
            Else
                mbAsterisk = True
            End If
        Else
            mbAsterisk = False
        End If

        Dim sIDs As String = ""
        Dim sValues As String = ""

        GetSelected(sIDs, sValues)
        dataGridFilter.Rows(dataGridFilter.CurrentRow.Index).Cells(1).Value = sIDs
        dataGridFilter.Rows(dataGridFilter.CurrentRow.Index).Cells(2).Value = sValues


    End Sub

    ''' <summary>
    ''' List entry pairing a code (GetVal) with its display text; ToString returns the text, which
    ''' ListBox displays.
    ''' </summary>
    Private Class LI
        Private msValue As String
        Private msText As String

        Public Sub New(ByVal vsValue As String,
                       ByVal vsText As String)
            msValue = vsValue
            msText = vsText
        End Sub
        Public Overrides Function ToString() As String
            Return GetText()
        End Function
        Public Function GetVal() As String
            Return msValue
        End Function
        Public Function GetText() As String
            Return msText
        End Function
    End Class
    ''' <summary>
    ''' Builds comma-joined codes and ", "-joined texts in list order. Because "*" sits at index 0,
    ''' selecting it returns at once with rsIDs "" and rsValues "*". For example, selecting A and M
    ''' gives "A,M" and "Annual (A), Monthly (M)".
    ''' </summary>
    Public Sub GetSelected(ByRef rsIDs As String,
                           ByRef rsValues As String)
        rsIDs = ""
        rsValues = ""

        For Each oSel As Object In lbxMain.SelectedItems
            Dim itm As LI = TryCast(oSel, LI)
            If itm Is Nothing Then Continue For
            Dim sValue As String = itm.GetVal
            Dim sText As String = itm.ToString
            If sText = "*" Then
                sValue = "*"
                rsValues = "*"
                Exit Sub
            Else
                If rsIDs.Length > 0 Then
                    rsIDs = rsIDs & ","
                    rsValues = rsValues & ", "
                End If
                rsIDs = rsIDs & sValue
                rsValues = rsValues & sText
            End If
        Next
    End Sub

    Private Sub cmdGet_Click(sender As Object, e As EventArgs) Handles cmdGet.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
        ' Hiding rather than closing keeps the grid available for GenerateKey and
        ' GenerateFilterDescr after the dialog returns.
        Me.Hide()
    End Sub

    Private Sub cmdReset_Click(sender As Object, e As EventArgs) Handles cmdReset.Click
        If MsgBox("Reset all selections?", MsgBoxStyle.YesNo, "Reset") = MsgBoxResult.Yes Then
            With lbxMain
                .SelectedItems.Clear()
                .SelectedItems.Add("*")
            End With

            ' Puts every grid row back to "*" in both the ID and display columns.
            For n = 0 To mdcls.Count - 1
                dataGridFilter.Rows(n).Cells(FILTER_VALUES_COLUMN).Value = "*"
                dataGridFilter.Rows(n).Cells(FILTER_IDS_COLUMN).Value = "*"
                lbxMain.SelectedIndex = 0
            Next
        End If
    End Sub

    Private Sub FindToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles FindToolStripMenuItem.Click
        ' The dialog is shown modeless, owned by this form; a second menu click only refocuses the
        ' existing one.
        If ctrlFindReplace Is Nothing Then
            ctrlFindReplace = New FindReplace.FindReplaceDialog
            ctrlFindReplace.Direction = FindReplace.FindDirection.Down
            ctrlFindReplace.FindWhat = ""
            ctrlFindReplace.ReplaceWith = ""
            ctrlFindReplace.Type = FindReplace.FindReplaceDialogType.Find
            ctrlFindReplace.DirectionEnabled = True
            ctrlFindReplace.DirectionVisible = True
            ctrlFindReplace.HelpVisible = False
            ctrlFindReplace.MatchWholeWordVisible = False
            ctrlFindReplace.Show(Me)
        Else
            ctrlFindReplace.MySetFocus()
        End If

    End Sub

    Private Sub ctrlFindReplace_DialogTerminate() Handles ctrlFindReplace.DialogTerminate
        ctrlFindReplace = Nothing
    End Sub

    Private Sub ctrlFindReplace_FindNextClick() Handles ctrlFindReplace.FindNextClick
        ' Searches the entries of lbxMain.
        ctrlFindReplace.FindString(lbxMain)
    End Sub

    Private Sub ctrlFindReplace_SearchFailed(ByVal eventArguments As FindReplace.FindReplaceEventArgs) Handles ctrlFindReplace.SearchFailed
        MsgBox("Not found", MsgBoxStyle.Information, "Find")
    End Sub

    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick
        ' Disabled first so the tick fires only once.
        Timer1.Enabled = False

        FillDimensionOptions(0)

    End Sub
End Class
