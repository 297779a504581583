Imports System.Runtime.InteropServices

''' <summary>
''' Callers read GetIDs and GetVals after OK. Both stay Nothing until OK is clicked.
''' </summary>
Public Class frmDimensionOptions
    Private mfrmParent As Form   'parent form
    Public mPrefs As SDMXServerDatabase.SDMXPrefs  'program preferences
    Private mSdmxWebServiceUrl As String = Nothing
    Public parser As SDMXWebServiceParser
    Private mdsInfo As DataSetInfo
    Private mdcl As DimCodeList
    Private mIDs As String
    Private mbAsterisk As Boolean     'true if IDs = "*"
    Private Class DescriptionInfo
        Private msDescrPos As String
        Private msDescrNeg As String
        Public Sub New(vsPosStr As String, vsNegStr As String)
            msDescrPos = vsPosStr
            msDescrNeg = vsNegStr
        End Sub
        Public Function GetPosDescr() As String
            Return msDescrPos
        End Function
        Public Function GetNegDescr() As String
            Return msDescrNeg
        End Function
    End Class
    '############################################
    'Class to store values and text in listbox in a listitem and value format
    '############################################
    Private Class LI
        Private msValue As String
        Private msText As String

        Public Sub New(vsValue As String, vsText As String)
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

    Private msServerUrl As String = ""
    Private msAgencyId As String = ""
    Private msDataFlowId As String = ""
    Private msDataFlowDescr As String = ""
    ''' <summary>
    ''' True while code changes check states, so the ItemCheck and CheckedChanged handlers neither
    ''' record nor cascade those changes.
    ''' </summary>
    Private mbSkipCheckChange As Boolean
    Private mbSkipFreqCheck As Boolean
    ''' <summary>
    ''' Keyed by display text (LI.ToString), not code ID. It survives the Items.Clear done by
    ''' filtering.
    ''' </summary>
    Private mselectedFiltersList As New List(Of String) 'used to persist the user's selections/deselections between filter string changes

    Private mdimensionIds As String  'com property for the ids selected in this dimension
    Private mdimensionValues As String  'com property for the dimension values: IDs and Descriptions

    Private mMaxFilters As Integer = 20 'max filters to be listed in filter summaries (pos/neg) - any more than this and user gets the full list language

    ''' <summary>
    ''' When False, Load skips FillDimensionOptions1, so a re-shown dialog keeps its list and
    ''' checks.
    ''' </summary>
    Public mbReloadFrm As Boolean = True 'always reload form, unless user is re-displaying 
    '''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Public Sub New(frmParent As Form, ByRef dcl As DimCodeList, ByRef rPrefs As SDMXServerDatabase.SDMXPrefs, ByRef rdsInfo As DataSetInfo)
        ' This call is required by the Windows Form Designer.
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
        mdcl = dcl
        mbSkipCheckChange = False
        mbSkipFreqCheck = False
    End Sub
    '#################################################################
    'Exposes the value of the IDs property  - a delimited string
    '#################################################################
    Public Function GetIDs() As String
        Return mdimensionIds
    End Function
    '#################################################################
    'Exposes the value of the Values property...also a delimited string
    '#################################################################
    Public Function GetVals() As String
        Return mdimensionValues
    End Function

    Private Sub frmDimensionOptions_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        CenterToParent()

        If LCase(mdcl.id) = "freq" Then
            Me.Text = "Select one item for: " & mdcl.id
        Else
            Me.Text = "Select one or more items for: " & mdcl.id
        End If
        If mbReloadFrm = True Then
            FillDimensionOptions1()
        End If
    End Sub

    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Private Sub FillDimensionOptions1()
        Dim dcl As DimCodeList = mdcl
        With dcl
            'Step 1: If the codelist is not filled in yet go and get it
            If .cl Is Nothing Then
                Dim lsList As New List(Of String)
                Dim sCodelistId As String = ""
                Dim sAgencyId As String = "SDMX"

                'First get the contentconstraints.
                'url string
                Dim constraintResource As String
                Dim codelistResource As String

                Dim iDimension As IEnumerable(Of XElement) = .d.Descendants
                Dim iLocalRep As IEnumerable(Of XElement) = From itm1 In iDimension
                                                            Where itm1.Name.LocalName = "LocalRepresentation"
                If Not iLocalRep Is Nothing Then
                    Dim iRef As IEnumerable(Of XElement) = From itm2 In iLocalRep.Descendants
                                                           Where itm2.Name.LocalName = "Ref"
                    ' If several Ref elements exist, the last id and agencyID read win. sAgencyId
                    ' stays "SDMX" when no agencyID is present.
                    Dim attCL = From itm3 As XAttribute In iRef.Attributes
                    For Each att As XAttribute In attCL
                        Dim sAttName As String = att.Name.ToString
                        If sAttName.Equals("id") Then
                            sCodelistId = att.Value.ToString
                        ElseIf sAttName.Equals("agencyID") Then
                            sAgencyId = att.Value.ToString
                        End If
                    Next
                End If
                ' With server S, agency A and dataflow F this gives
                ' S/contentconstraint/A/F_CONSTRAINT/latest.
                constraintResource = msServerUrl & "/contentconstraint/" & msAgencyId & "/" &
                                msDataFlowId & "_CONSTRAINT/latest"
                lsList.Add(constraintResource)
                codelistResource = msServerUrl & "/codelist/" & sAgencyId & "/" & sCodelistId
                lsList.Add(codelistResource)
                mdcl = dcl
                Dim job As IJob = New jobDownloadFiltersInfo(mdcl, lsList.Count, "Getting codelist " & sCodelistId, lsList)

                ' frmFilterSingleLoad reads mdcl.cl right after this, so the job must leave it
                ' filled. A job error escapes the Load handler as the COMException thrown by
                ' PerformAction.
                PerformAction(job)

            Else
                mdcl = dcl
            End If
            ''''''''''''''''''''''''''''''''''''''''''''
            'Now that some code has executed to get the codelist, fill the frmFilter form
            frmFilterSingleLoad()
        End With


    End Sub

    ''''''''''''''''''''''''''''''''''''''''''''''''
    'Perform the action.  Basically, the different jobs all do the same thing
    'Perform all the steps of getting data here
    Public Function PerformAction(ByRef rJob As IJob) As Object
        Dim oReturn As Object
        Dim dlgr As DialogResult = Windows.Forms.DialogResult.OK


        ' Without the progress form, the job runs synchronously on the UI thread.
        If frmMain.sbDisplayed = True Then
            'Code to run Visible progress bar

            Dim frmJobProg As New FrmJobProgress(rJob)
            frmJobProg.StartPosition = FormStartPosition.CenterParent
            dlgr = frmJobProg.ShowDialog(Me)

        Else
            'Code to run invisible progress bar
            rJob.DownloadTask(Nothing)
        End If

        ' The error check runs before the cancel check, so a failed job throws even after a
        ' cancel. GetErrorMsg must not return Nothing.
        If rJob.GetErrorMsg.Length > 0 Then
            Throw New COMException(rJob.GetErrorMsg, -2147219387)
        End If

        If dlgr = Windows.Forms.DialogResult.Cancel Then
            ' The result is a boxed Boolean, False only when the progress dialog was cancelled.
            oReturn = False '2012-05-04
        Else
            oReturn = True
        End If

        Return oReturn
    End Function

    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    'Fill the listbox with codes
    Private Sub frmFilterSingleLoad()
        Dim lsConstraints As New List(Of String)

        ' Constraint values come from every Value element in the document, whatever dimension they
        ' belong to.
        If Not mdcl.constraints Is Nothing Then
            'Add the constraints
            Dim constraintNodes As IEnumerable(Of XElement) = mdcl.constraints.Descendants
            Dim valueNodes As IEnumerable(Of XElement) = From x In constraintNodes
                                                              Where x.Name.LocalName = "Value"

            For Each xElm As XElement In valueNodes
                lsConstraints.Add(xElm.Value)
            Next
        End If
        Me.Cursor = Cursors.WaitCursor
        ' Lets the wait cursor paint before the list load.
        Application.DoEvents()
        LoadListBoxWithCodeList(mdcl.cl, lsConstraints) 'load the listbox with codes
        Me.Cursor = Cursors.Default
        Timer1.Enabled = True
    End Sub

    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Public Sub LoadListBoxWithCodeList(ByRef xcl As XElement, ByRef rconstraints As List(Of String))

        DimensionOptionsCLB.Items.Clear() 'remove all previous items before filling the box

        If LCase(mdcl.id) = "freq" Then 'add an option to obtain all in frequency
            DimensionOptionsCLB.Items.Add(New LI("*", "*"))
        End If

        Dim lselectedItems As New List(Of KeyValuePair(Of String, String))
        'Fill in the options in the codelist.

        Dim teCodes As IEnumerable(Of XElement) = xcl.Descendants
        Dim codes As IEnumerable(Of XElement) = From teCode In teCodes
                                                        Where teCode.Name.LocalName = "Code"

        DimensionOptionsCLB.Tag = codes

        Me.Cursor = Cursors.WaitCursor
        For Each aCode As XElement In codes
            ' Holds the list index returned by Add, not a CheckState. A value of -1 means the code
            ' was left out.
            Dim checkState As Integer = -1
            Dim att As XAttribute = aCode.Attribute("id")
            Dim sVal As String = Util.myCAttStr(att)
            ' Example: name "Euro" with ID "EUR" shows as "Euro (EUR)". A name equal to its ID
            ' shows once.
            Dim sText As String = Util.GetSubName(aCode, sVal, "en", "Name")
            If Not sText.Equals(sVal) Then
                sText = sText & " (" & sVal & ")"
            End If

            ' A code is listed only if its ID is among the constraint values. An empty constraint
            ' list lets every code through.
            If rconstraints.Count > 0 Then
                If rconstraints.Contains(sVal) Then
                    checkState = Me.DimensionOptionsCLB.Items.Add(New LI(sVal, sText))
                End If
            Else
                checkState = Me.DimensionOptionsCLB.Items.Add(New LI(sVal, sText))
            End If

            If checkState <> -1 Then
                If LCase(mdcl.id) <> "freq" Then 'Don't select these; keeps user from getting too much data by accident
                    ' SetItemChecked raises ItemCheck. Unless mbSkipCheckChange is True, as it is
                    ' from btnFilter, that records the item in mselectedFiltersList and starts
                    ' Timer1.
                    Me.DimensionOptionsCLB.SetItemChecked(checkState, True) 'gotta hate VB6-style indexes
                Else
                    ' For freq, index 0 is checked instead of the new code, so at most one entry
                    ' starts checked. Because the list is Sorted, index 0 is whichever item sorts
                    ' first.
                    Me.DimensionOptionsCLB.SetItemChecked(0, True) 'gotta hate VB6-style indexes
                End If
                lselectedItems.Add(New KeyValuePair(Of String, String)(sVal, sText))
            End If
        Next
        Me.Cursor = Cursors.Default
        UpdateLabel()

    End Sub

    Private Sub UpdateLabel()
        SelectionsLabel.Text = Me.DimensionOptionsCLB.CheckedItems.Count & "/" & Me.DimensionOptionsCLB.Items.Count & " selected."

        '##############################################################
        'Describe the current filter both with a positive filter and a negative filter
        'This is a text string that describes the effects of each specific filter
        '##############################################################
        Dim autoFilter As DescriptionInfo = GetCurrentFilterDescription()
        If autoFilter.GetNegDescr.Equals("*") Or autoFilter.GetPosDescr.Equals("*") Then
            SelectedItemsText.Text = "Filters: All"
            Exit Sub
        End If

        Dim posVal As String = "Filters: " & autoFilter.GetPosDescr
        Dim negVal As String = "Filters: All except " & autoFilter.GetNegDescr

        ' The shorter wording is shown. Example: 12 items with 10 checked gives "All except" plus
        ' two names. Both lists are capped at mMaxFilters names before the lengths are compared.
        If posVal.Length > negVal.Length Then
            SelectedItemsText.Text = negVal
        Else
            SelectedItemsText.Text = posVal
        End If
    End Sub

    ''' <summary>
    ''' ItemCheck is raised before the new state is applied, so CheckedItems is stale inside that
    ''' handler. This one-shot tick recounts after the change has landed. Timer1 keeps its default
    ''' 100 ms interval.
    ''' </summary>
    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        Timer1.Enabled = False
        RestoreSelectAllCB()
        UpdateLabel()
    End Sub

    Private Sub RestoreSelectAllCB()
        Dim bChecked As Boolean = False
        ' While a search is active the list is a subset, so Select All stays unchecked. It also
        ' stays unchecked for an empty list.
        If FindTextBox.TextLength <= 0 Then 'only check/uncheck if text box is empty

            If Me.DimensionOptionsCLB.Items.Count = DimensionOptionsCLB.CheckedItems.Count AndAlso DimensionOptionsCLB.Items.Count > 0 Then
                bChecked = True
            End If
        End If
        ' Syncs the box without letting SelectAllCB_CheckedChanged check or clear every item.
        mbSkipCheckChange = True
        SelectAllCB.Checked = bChecked
        mbSkipCheckChange = False

    End Sub

    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    'Kick off a time when an item gets checked
    Private Sub DimensionOptionsCLB_ItemCheck(ByVal sender As Object, ByVal e As System.Windows.Forms.ItemCheckEventArgs) Handles DimensionOptionsCLB.ItemCheck
        Dim sDimension As String = Me.mdcl.id 'name of the dimension
        Dim bChecked As Boolean = False


        ' mbSkipFreqCheck is a one-shot flag, consumed by the nested ItemCheck raised by the
        ' uncheck below. That nested call exits here, so items unchecked by the freq rule stay in
        ' mselectedFiltersList.
        If mbSkipFreqCheck = True Then
            mbSkipFreqCheck = False
            Exit Sub
        End If
        ' Frequency is single-select. Every checked item is unchecked before the clicked one takes
        ' its new state.
        If LCase(sDimension) = "freq" Then 'if freq is the dimension, then select only one
            For i As Integer = 0 To DimensionOptionsCLB.Items.Count - 1
                If DimensionOptionsCLB.GetItemCheckState(i) = Windows.Forms.CheckState.Checked And mbSkipFreqCheck = False Then
                    mbSkipFreqCheck = True
                    DimensionOptionsCLB.SetItemCheckState(i, Windows.Forms.CheckState.Unchecked)
                End If
            Next
        End If
        ' Because ItemCheck runs before the change, this is the old state and e.NewValue holds the
        ' new one. A value of 1 means Checked. Any other old state is treated as a new check.
        Dim sCheck As Windows.Forms.CheckState = e.CurrentValue 'old check state

        If mbSkipCheckChange = False Then
            'this code not executed if this procedure is called from inside another procedure
            Dim sText As String = DimensionOptionsCLB.Items(e.Index).ToString()
            'find the current item in the list of currently selected items
            bChecked = mselectedFiltersList.Contains(sText)
            If sCheck = 1 Then    'item has been previously checked
                If bChecked Then
                    mselectedFiltersList.Remove(sText)  'remove it from the currently selected list, because it's been unchecked
                End If
            Else    'item was not checked before, but is being checked now
                If bChecked = False Then
                    mselectedFiltersList.Add(sText)     'add to currently selected list, because it's bee checked
                End If
            End If
        End If


        If mbSkipCheckChange = False Then
            Timer1.Enabled = True
        Else
            Timer1.Enabled = False
        End If

    End Sub
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Private Sub SelectAllCB_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SelectAllCB.CheckedChanged
        ' CheckedChanged also fires when code sets SelectAllCB, as in RestoreSelectAllCB and the
        ' freq branch below. The flag keeps those calls from re-checking every item.
        If mbSkipCheckChange = False Then
            Dim sDimension As String = Me.mdcl.id
            'Select all the items
            If LCase(sDimension) <> "freq" Then
                For i As Integer = 0 To DimensionOptionsCLB.Items.Count - 1
                    ' Each call raises ItemCheck with mbSkipCheckChange False, so every item is
                    ' added to or removed from mselectedFiltersList.
                    Me.DimensionOptionsCLB.SetItemChecked(i, (Me.SelectAllCB.CheckState = Windows.Forms.CheckState.Checked))
                Next
            Else
                'Don't allow all frequencies
                Me.SelectAllCB.CheckState = Windows.Forms.CheckState.Unchecked
            End If
            'All the rest of this is in the other routine
            UpdateLabel()
        End If

    End Sub

    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    'Filter the list based on the criteria in the find box
    Private Sub btnFilter_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnFilter.Click
        Dim iFoundCount As Integer = 0
        mbSkipCheckChange = True
        Dim sDimension As String = Me.mdcl.id

        'if find text box is empty, fill in all the codes first
        If (Me.FindTextBox.Text.Length = 0) Or (Me.FindTextBox.Text.Equals("")) Then
            ' An empty search reloads the full list, with no download once mdcl.cl is cached.
            ' mbSkipCheckChange is True here, so the reload's default checks are not recorded. The
            ' clear and re-add below keeps only the checks found in mselectedFiltersList.
            FillDimensionOptions1()
            Me.SelectionsLabel.Visible = True
        Else
            FillDimensionOptions1()
        End If

        Dim nTempIndex As Integer = -1

        '#########################################################################################
        'Grab the text of all items that meet the criteria in the find box
        Dim lstCopy As List(Of Object) = (From it In DimensionOptionsCLB.Items.Cast(Of Object)()
                                          Where it.ToString().IndexOf(FindTextBox.Text, StringComparison.CurrentCultureIgnoreCase) >= 0).ToList()
        '#########################################################################################

        'Now clear and re-add
        DimensionOptionsCLB.BeginUpdate()
        DimensionOptionsCLB.Items.Clear()
        For Each itm As Object In lstCopy
            'Get back the index added
            nTempIndex = DimensionOptionsCLB.Items.Add(itm)
            ' Checks are restored by display text, not by ID. mbSkipCheckChange keeps the
            ' ItemCheck handler from editing mselectedFiltersList meanwhile.
            If mselectedFiltersList.Contains(itm.ToString) Then
                DimensionOptionsCLB.SetItemChecked(nTempIndex, True)
            End If
        Next
        DimensionOptionsCLB.EndUpdate()

        iFoundCount = DimensionOptionsCLB.Items.Count
        If FindTextBox.Text.Length > 0 Then
            SelectionsLabel.Visible = False
            TotalFoundLabel.Text = iFoundCount & " item(s) found"
        Else
            TotalFoundLabel.Text = ""
            SelectionsLabel.Visible = True
            UpdateLabel()
        End If

        mbSkipCheckChange = False

    End Sub

    '###############################################
    'Builds the delimited strings of selected IDs and values
    '###############################################
    Public Sub GetSelected(ByRef rsIDs As String, ByRef rsValues As String)
        rsIDs = ""
        rsValues = ""
        ' All checked with no search text means the whole dimension, returned as "*". An empty
        ' list with no search text also gives "*". With search text, even a fully checked subset
        ' comes back as explicit IDs.
        If DimensionOptionsCLB.CheckedItems.Count = DimensionOptionsCLB.Items.Count And FindTextBox.Text.Length = 0 Then
            rsIDs = "*"
            rsValues = "*"
            Exit Sub
        End If

        For Each oItem As LI In DimensionOptionsCLB.CheckedItems
            Dim sID As String = oItem.GetVal()
            Dim sValue As String = oItem.ToString()
            ' A checked freq "*" entry overrides any other checked item.
            If sValue = "*" Then
                rsIDs = "*"
                rsValues = "*"
                Exit Sub
            End If
            ' Example: checked "Alpha (A)" and "Beta (B)" give IDs "A,B" and values "Alpha (A),
            ' Beta (B)".
            If rsIDs.Length > 0 Then
                rsIDs = rsIDs & ","
                rsValues = rsValues & ", "
            End If
            rsIDs = rsIDs & sID
            rsValues = rsValues & sValue
        Next
    End Sub

    '###############################################
    'When user is done, this OK's and closes the form
    '###############################################
    Private Sub cmdGet_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdGet.Click
        ' Results are captured before Hide. Hiding keeps the instance and its checks for
        ' re-display with mbReloadFrm False.
        mdimensionIds = ""
        mdimensionValues = ""
        GetSelected(mdimensionIds, mdimensionValues)

        Me.DialogResult = DialogResult.OK
        Me.Hide()
    End Sub
    '#########################################################################
    'Creates a filter info list (pos and negative)
    '########################################################################
    Private Function GetCurrentFilterDescription() As DescriptionInfo
        Dim info As DescriptionInfo = Nothing
        ' Select All checked, or nothing checked at all, is summarised as all.
        If SelectAllCB.CheckState = CheckState.Unchecked Then
            If DimensionOptionsCLB.CheckedItems.Count > 0 Then  'some things have been selected
                Dim lsFilterListPos As New List(Of String)
                Dim lsFilterListNeg As New List(Of String)
                'build a negative filter only

                For j As Integer = 0 To DimensionOptionsCLB.Items.Count - 1
                    'determine which items are not checked
                    If DimensionOptionsCLB.GetItemChecked(j) = False Then
                        Dim val As LI = DimensionOptionsCLB.Items(j)
                        lsFilterListNeg.Add(val.GetText())
                    End If
                Next
                'Build a postivie filter only
                For j As Integer = 0 To mMaxFilters - 1
                    If j < DimensionOptionsCLB.CheckedItems.Count Then
                        Dim val As LI = DimensionOptionsCLB.CheckedItems(j)
                        lsFilterListPos.Add(val.GetText())
                    End If
                Next


                Dim negOut As Integer = mMaxFilters

                Dim sNegStr As String = String.Join(", ", lsFilterListNeg.ToArray().Take(negOut))
                Dim sPosStr As String = String.Join(", ", lsFilterListPos.ToArray().Take(negOut))

                info = New DescriptionInfo(sPosStr, sNegStr)
            Else 'all filters
                info = New DescriptionInfo("*", "*")
            End If
        Else
            info = New DescriptionInfo("*", "*")
        End If
        Return info

    End Function

    Private Sub SelectedItemsText_TextChanged(sender As Object, e As EventArgs) Handles SelectedItemsText.TextChanged

    End Sub
End Class
