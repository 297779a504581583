''' <summary>
''' A dialog for narrowing a data query to chosen codes in each dimension, which builds a
''' dot-separated key and optional startPeriod/endPeriod parameters from the choices. Load adds one
''' grid row per entry in the hashtable, and each row starts as the wildcard "*". Clicking a row's
''' button downloads that dimension's content constraint and codelist on first use and stores them
''' on the DimCodeList. It then opens frmFilterSingle and writes the returned ids and names back
''' into the row. cmdGet normalises the period boxes and closes with OK, after which a caller can
''' read GenerateKey or GenerateFilterDescr.
''' </summary>
Public Class frmFilterGrid
    Public mbOK As Boolean
    ''' <summary>
    ''' DimCodeList objects keyed by the integers 1 to Count; each grid row's Tag holds its key.
    ''' </summary>
    Private mdcls As Hashtable
    Private mbHasTimeDim As Boolean
    ''' <summary>
    ''' Guards Load so that showing the hidden form again does not add a second set of rows.
    ''' </summary>
    Private mbLoaded As Boolean = False
    Private msServerUrl As String = ""
    Private msAgencyId As String = ""
    Private msDataFlowId As String = ""

    ''' <summary>
    ''' Cell indexes into each grid row; they must match the column order of the designer grid.
    ''' </summary>
    Const FILTER_NAME_COLUMN As Integer = 0
    Const FILTER_IDS_COLUMN As Integer = 1
    Const FILTER_VALUES_COLUMN As Integer = 2
    Const FILTER_BTN_COLUMN As Integer = 3
    Public Event dataGridFilterButtonClick(ByVal sender As DataGridView, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs)

    ''' <summary>
    ''' Only stores the arguments; the grid is filled later, in Load.
    ''' </summary>
    Public Sub New(ByRef rDimCodeLists As Hashtable, ByRef rXdoc As System.Xml.Linq.XDocument, ByVal vbHasTimeDim As Boolean, vServerUrl As String, vAgencyId As String, vDataFlowId As String)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Dim str As String = "Enter a date in the following format: YYYY[-MM][-DD]"
        ToolTip1.SetToolTip(txtStartPeriod, str)
        ToolTip1.SetToolTip(txtEndPeriod, str)
        mdcls = rDimCodeLists
        mbHasTimeDim = vbHasTimeDim
        mbOK = False
        mbLoaded = False
        msServerUrl = vServerUrl
        msAgencyId = vAgencyId
        msDataFlowId = vDataFlowId

    End Sub

    Private Sub frmFilterGrid_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If mbLoaded Then Exit Sub
        mbLoaded = True
        Dim i As Integer
        Dim dcl As DimCodeList
        For i = 0 To mdcls.Count - 1 '0 based
            ' Hashtable keys are 1-based, so with Count 3 the loop reads keys 1, 2 and 3.
            dcl = mdcls(i + 1)
            Dim rowIdx As Integer = dataGridFilter.Rows.Add()
            With dataGridFilter.Rows(rowIdx)
                .Cells(FILTER_NAME_COLUMN).Value = dcl.id
                .Cells(FILTER_IDS_COLUMN).Value = "*"
                .Cells(FILTER_VALUES_COLUMN).Value = "*"
                .Cells(FILTER_BTN_COLUMN).Value = "..."
                ' The click handler reads this key to find the row's DimCodeList, so the lookup
                ' does not depend on the row's position.
                .Tag = i + 1
            End With
        Next

        If mdcls.Count <= 4 Then
            dataGridFilter.Width = dataGridFilter.Width - 20
        End If
        grpTimePeriod.Visible = True

        ' The period group is shown but disabled, and GenerateKey and GenerateFilterDescr skip the
        ' period text when there is no time dimension.
        If mbHasTimeDim = False Then grpTimePeriod.Enabled = False

    End Sub
    ''' <summary>
    ''' Keeps each character that IsNumeric accepts on its own, so "2021/03" becomes "202103".
    ''' </summary>
    Public Function NumericOnly(ByVal vsTemp As String) As String
        vsTemp = Trim(vsTemp)
        Dim sReturn As String = ""
        Dim i As Integer
        Dim sTemp As String
        'Strip all non-numeric characters from the passed in string
        For i = 1 To vsTemp.Length
            sTemp = Mid(vsTemp, i, 1)
            If IsNumeric(sTemp) Then
                sReturn += sTemp
            End If
        Next i
        NumericOnly = sReturn
    End Function
    ''' <summary>
    ''' Writes one segment per row, joined by ".", with "*" becoming an empty segment and commas
    ''' becoming "+". For example, rows "A,B", "*" and "X" give "A+B..X", and with a start period of
    ''' 2020 the result is "A+B..X?startPeriod=2020".
    ''' </summary>
    Public Function GenerateKey() As String
        Dim sReturn As String = ""
        Dim sTemp As String
        Dim bFirst As Boolean = True
        Dim i As Integer
        For i = 0 To dataGridFilter.Rows.Count - 1 '0 based
            If bFirst = False Then
                sReturn += "."
            End If
            bFirst = False
            sTemp = myCStr(dataGridFilter.Rows(i).Cells(FILTER_IDS_COLUMN).Value)
            If sTemp = "*" Then
                sTemp = ""
            Else
                sTemp = Replace(sTemp, ",", "+")
            End If
            sReturn += sTemp
        Next
        ' If every row is a wildcard the key is only dots, such as "..", and it collapses to "" so
        ' that only the period parameters, if any, remain.
        Dim sTick As String = sReturn.Replace(".", "")
        If sTick = "" Then sReturn = ""
        'For time dimension add params startperiod, endperiod outside of the key
        If mbHasTimeDim Then
            Dim sParams As String = ""
            Dim sTempStartPeriod As String = Trim(txtStartPeriod.Text)
            Dim sTempEndPeriod As String = Trim(txtEndPeriod.Text)
            If sTempStartPeriod > "" Then
                If sParams > "" Then sParams += "&"
                sParams += "startPeriod=" + System.Net.WebUtility.HtmlEncode(sTempStartPeriod)
            End If
            If sTempEndPeriod > "" Then
                If sParams > "" Then sParams += "&"
                sParams += "endPeriod=" + System.Net.WebUtility.HtmlEncode(sTempEndPeriod)
            End If
            If sParams > "" Then sReturn += "?" + sParams

        End If
        GenerateKey = sReturn
    End Function
    ''' <summary>
    ''' Same shape as GenerateKey but reads the names column and prefixes each chosen segment with
    ''' the dimension id. For example, "Annual" in row FREQ gives "FREQ=Annual".
    ''' </summary>
    Public Function GenerateFilterDescr() As String
        Dim sReturn As String = ""
        Dim sTemp As String
        Dim bFirst As Boolean = True
        Dim i As Integer
        For i = 0 To dataGridFilter.Rows.Count - 1 '0 based
            If bFirst = False Then
                sReturn += "."
            End If
            bFirst = False
            sTemp = myCStr(dataGridFilter.Rows(i).Cells(FILTER_VALUES_COLUMN).Value)
            If sTemp = "*" Then
                sTemp = ""
            Else
                sTemp = Replace(sTemp, ",", "+")
                sTemp = myCStr(dataGridFilter.Rows(i).Cells(FILTER_NAME_COLUMN).Value) + "=" + sTemp
            End If
            sReturn += sTemp
        Next
        Dim sTick As String = sReturn.Replace(".", "")
        If sTick = "" Then sReturn = ""
        'For time dimension add params startperiod, endperiod outside of the key
        If mbHasTimeDim Then
            Dim sParams As String = ""
            Dim sTempStartPeriod As String = Trim(txtStartPeriod.Text)
            Dim sTempEndPeriod As String = Trim(txtEndPeriod.Text)
            If sTempStartPeriod > "" Then
                If sParams > "" Then sParams += "&"
                sParams += "startPeriod=" + System.Net.WebUtility.HtmlEncode(sTempStartPeriod)
            End If
            If sTempEndPeriod > "" Then
                If sParams > "" Then sParams += "&"
                sParams += "endPeriod=" + System.Net.WebUtility.HtmlEncode(sTempEndPeriod)
            End If
            If sParams > "" Then sReturn += "?" + sParams

        End If
        GenerateFilterDescr = sReturn
    End Function
    ''' <summary>
    ''' Returns the id of the first code whose English Name equals the value, or the value itself
    ''' when no name matches.
    ''' </summary>
    Private Function GetCodeFromValue(ByRef rCodes As IEnumerable(Of XElement), ByVal vsValue As String) As String
        For Each itm In rCodes
            Dim sId As String = myCAttStr(itm.Attribute("id"))
            Dim sValue As String = GetSubName(itm, sId, "en", "Name")
            If sValue = vsValue Then
                Return sId
            End If
        Next
        Return vsValue
    End Function

    Private Sub dataGridFilter_CellContentClick(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles dataGridFilter.CellContentClick
        Dim obj As DataGridView = sender
        ' Passes on only button-column clicks on data rows; a RowIndex of -1 is the header.
        If TypeOf obj.Columns(e.ColumnIndex) Is DataGridViewButtonColumn AndAlso e.RowIndex >= 0 Then
            frmFilterGrid_dataGridFilterButtonClick(obj, e)
        End If
    End Sub

    Private Sub frmFilterGrid_dataGridFilterButtonClick(ByVal sender As System.Windows.Forms.DataGridView, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles Me.dataGridFilterButtonClick
        Dim i As Integer = CInt(dataGridFilter.Rows(e.RowIndex).Tag)

        Dim sCurrIds As String = myCStr(dataGridFilter.Rows(e.RowIndex).Cells(FILTER_IDS_COLUMN).Value)
        Dim dcl As DimCodeList = mdcls(i)

        ' Only the first click for a dimension downloads anything; later clicks reuse the cached
        ' codelist.
        If dcl.cl Is Nothing Then
            'Get the target codelist doc
            Dim sId As String = ""
            ' This agency is used when the Ref element has no agencyID attribute.
            Dim sAgencyId As String = "SDMX"
            ' The codelist reference comes from the Ref under LocalRepresentation; if there are
            ' several Ref elements, the last id and agencyID read win.
            Dim ie As IEnumerable(Of XElement) = From itm In dcl.d.Descendants Where itm.Name.LocalName = "LocalRepresentation"
            If ie IsNot Nothing Then
                Dim ie1 As IEnumerable(Of XElement) = From itm2 In ie.Descendants Where itm2.Name.LocalName = "Ref"
                Dim ieA As IEnumerable(Of XAttribute) = ie1.Attributes()
                For Each att In ieA
                    Select Case att.Name.ToString
                        Case "id"
                            sId = att.Value.ToString
                        Case "agencyID"
                            sAgencyId = att.Value.ToString
                    End Select
                Next
            End If
            'Get the content constraints where ids match the selection
            Dim sRet As String = ""
            Dim sErr As String = ""

            ' For example, server/contentconstraint/AG/DF_CONSTRAINT/latest, built from the
            ' dataflow rather than the codelist.
            Dim sUrl As String = msServerUrl + "/contentconstraint/" + msAgencyId + "/" + msDataFlowId + "_CONSTRAINT/latest"

            Dim sConstraintDoc As String = New SDMXWebServiceParser(msServerUrl, "", DataSourceCaseConvert.None, msAgencyId).DownloadData(Me, sUrl, sErr, SDMXResourceType.Constraints, sRet, "Getting cotent constraints " + sId)
            If sConstraintDoc.Length > 0 Then 'Valid constraint document
                Dim xccs As XDocument = XDocument.Parse(sConstraintDoc)
                Dim ie3 As IEnumerable(Of XElement) = From itm2 In xccs.Descendants Where itm2.Name.LocalName = "CubeRegion"
                ' Indexing the query returns Nothing when there is no CubeRegion, so the check
                ' below is needed; only the first CubeRegion is used.
                Dim xcc As XElement = ie3(0)
                If xcc IsNot Nothing Then

                Dim ie4 As IEnumerable(Of XElement) = From itm3 In xcc.Descendants Where itm3.Name.LocalName = "KeyValue"
                'Copy to the dcl structure
                For Each itm In ie4
                    Dim sAtt As String = myCAttStr(itm.Attribute("id"))
                    ' Keeps the KeyValue whose id equals this dimension's id; with duplicates, the
                    ' last one wins.
                    If sAtt.Equals(dcl.id) Then dcl.constraints = itm
                Next
                End If
            Else
                ' A missing constraint is not an error, so its message is dropped and the codelist
                ' download goes ahead.
                sErr = ""
            End If

            'Download the codelist from the web
            Dim codelistUrl As String = msServerUrl + "/codelist/" + sAgencyId + "/" + sId
            Me.Cursor = Cursors.WaitCursor
            Dim sCodelistDoc As String = New SDMXWebServiceParser(msServerUrl, "", DataSourceCaseConvert.None, msAgencyId).DownloadData(Me, codelistUrl, sErr, SDMXResourceType.CodeList, sRet, "Getting codelist " + sId)
            If sCodelistDoc.Length > 0 Then 'Valid codelist document
                Dim xcl As XDocument = XDocument.Parse(sCodelistDoc)
                Dim ie2 As IEnumerable(Of XElement) = From itm2 In xcl.Descendants Where itm2.Name.LocalName = "Codelists"
                'Replace the repository document with the webserver version
                dcl.cl = ie2(0)
                Me.Cursor = Cursors.Default
            Else
                ' On failure the dialog is not opened and dcl.cl stays Nothing, so the next click
                ' tries the download again.
                MsgBox(sErr, MsgBoxStyle.Critical)
                Me.Cursor = Cursors.Default
                Exit Sub
            End If
        End If
        ' The row's current ids are passed so the picker starts from the existing selection.
        Dim frm As New frmFilterSingle(dcl, sCurrIds)
        Dim dr As DialogResult = frm.ShowDialog(Me)
        ' Cancelling leaves the row's ids and names unchanged.
        If dr <> DialogResult.OK Then Exit Sub
        'set the values by id and by value
        Dim sLimitIds As String = ""
        Dim sLimitValues As String = ""
        frm.GetSelected(sLimitIds, sLimitValues)
        ' The ids cell feeds GenerateKey and the names cell feeds GenerateFilterDescr.
        dataGridFilter.Rows(e.RowIndex).Cells(FILTER_IDS_COLUMN).Value = sLimitIds
        dataGridFilter.Rows(e.RowIndex).Cells(FILTER_VALUES_COLUMN).Value = sLimitValues
    End Sub
    Private Sub dataGridFilter_CellMouseEnter(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles dataGridFilter.CellMouseEnter
        ' Cell tooltips are turned off while the pointer is over the button column.
        If e.ColumnIndex = FILTER_BTN_COLUMN Then
            dataGridFilter.ShowCellToolTips = False
        Else
            dataGridFilter.ShowCellToolTips = True
        End If
    End Sub

    ''' <summary>
    ''' Each non-empty period is reduced to digits and reformatted by length: 4 stays as a year, 6
    ''' becomes "2021-03", and 8 becomes "2021-03-15". Any other length, such as "2021/3" giving 5
    ''' digits, shows an error and keeps the form open. Month and day ranges are not checked.
    ''' </summary>
    Private Sub cmdGet_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdGet.Click
        'Here we need to convert numeric dates to SDMX periods
        'Start Period
        Dim sTemp As String = Trim(txtStartPeriod.Text)
        If sTemp > "" Then
            sTemp = NumericOnly(sTemp)
            If sTemp.Length <> 4 Then
                If sTemp.Length = 6 Then
                    sTemp = Mid(sTemp, 1, 4) + "-" + Mid(sTemp, 5)
                ElseIf sTemp.Length = 8 Then
                    sTemp = Mid(sTemp, 1, 4) + "-" + Mid(sTemp, 5, 2) + "-" + Mid(sTemp, 7)
                Else
                    MsgBox("Invalid date value for start period", MsgBoxStyle.Critical)
                    txtStartPeriod.Focus()
                    Exit Sub
                End If
            End If
            ' The start box is rewritten before the end period is checked, so a bad end period
            ' still leaves the start box reformatted.
            txtStartPeriod.Text = sTemp
        End If
        sTemp = Trim(txtEndPeriod.Text)
        If sTemp > "" Then
            sTemp = NumericOnly(sTemp)
            If sTemp.Length <> 4 Then
                If sTemp.Length = 6 Then
                    sTemp = Mid(sTemp, 1, 4) + "-" + Mid(sTemp, 5)
                ElseIf sTemp.Length = 8 Then
                    sTemp = Mid(sTemp, 1, 4) + "-" + Mid(sTemp, 5, 2) + "-" + Mid(sTemp, 7)
                Else
                    MsgBox("Invalid date value for end period", MsgBoxStyle.Critical)
                    txtEndPeriod.Focus()
                    Exit Sub
                End If
            End If
            txtEndPeriod.Text = sTemp
        End If
        ' Hiding rather than closing keeps the grid and text boxes readable after ShowDialog
        ' returns OK.
        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Hide()
    End Sub

End Class
