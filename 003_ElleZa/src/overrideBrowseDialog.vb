''' <summary>
''' Override browse, opened from BrowseDialog's override button: lists the overrides the chosen field
''' accepts (BloomFieldInfo.overrideList) with their descriptions, lets the user give each a value,
''' and builds OverrideTextBox.Text as "NAME=VALUE ...", which SearchNext appends to each id.
''' </summary>
Public Class overrideBrowseDialog
    Dim manager As DatabaseManager
    ''' <summary>
    ''' False when the service does not know the field; the caller then does not show the dialog.
    ''' </summary>
    Public isValid As Boolean = False
    ''' <summary>
    ''' Pairs of the initial text that name none of the field's overrides (request options such as
    ''' FX=EUR or CAPCHG=Y); they are kept, in front, as typed.
    ''' </summary>
    Dim otherOverrides As New List(Of String)

    Public Sub New(ByRef mgr As DatabaseManager, ByVal fieldName As String, ByVal initialOverrides As String)

        ' This call is required by the designer.
        InitializeComponent()
        manager = mgr
        overrideList.View = View.Details
        overrideList.Columns.Add("Override", 150)
        overrideList.Columns.Add("Value", 80)
        overrideList.Columns.Add("Description", 180)

        Dim info As BloomFieldInfo = manager.GetFieldInfo(fieldName.Trim.ToUpper, True)
        isValid = info.isValid
        If Not isValid Then Return
        fieldLabel.Text = "Overrides accepted by " & info.mnemonic & ":"

        Dim accepted() As String = If(info.overrideList, New String() {})
        Dim values(accepted.Count - 1) As String
        For Each pair As String In Trim(initialOverrides & "").Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
            Dim eqPos As Integer = pair.IndexOf("=")
            Dim idx As Integer = If(eqPos > 0, Array.IndexOf(accepted, pair.Substring(0, eqPos).ToUpper), -1)
            If idx >= 0 Then
                values(idx) = pair.Substring(eqPos + 1)
            Else
                otherOverrides.Add(pair)
            End If
        Next
        Dim descriptions() As BloomFieldInfo = manager.GetFieldInfo(accepted, False, False)
        For i As Integer = 0 To accepted.Count - 1
            overrideList.Items.Add(New ListViewItem(New String() {accepted(i), values(i), descriptions(i).description}))
        Next
        UpdateOverrideText()
    End Sub

    ''' <summary>
    ''' The other pairs first, then NAME=VALUE for each override that has a value, in list order.
    ''' </summary>
    Private Sub UpdateOverrideText()
        Dim pairs As New List(Of String)(otherOverrides)
        For Each item As ListViewItem In overrideList.Items
            If Len(item.SubItems(1).Text) > 0 Then pairs.Add(item.Text & "=" & item.SubItems(1).Text)
        Next
        OverrideTextBox.Text = String.Join(" ", pairs)
    End Sub

    Private Sub overrideList_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles overrideList.SelectedIndexChanged
        If overrideList.SelectedItems.Count > 0 Then valueBox.Text = overrideList.SelectedItems(0).SubItems(1).Text
    End Sub

    ''' <summary>
    ''' Gives the selected override the typed value; a blank value drops it from the text. Spaces
    ''' are removed, because the id is split on spaces.
    ''' </summary>
    Private Sub setButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles setButton.Click
        If overrideList.SelectedItems.Count > 0 Then
            overrideList.SelectedItems(0).SubItems(1).Text = valueBox.Text.Replace(" ", "")
            UpdateOverrideText()
        End If
    End Sub

    Private Sub okButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles okButton.Click
        DialogResult = Windows.Forms.DialogResult.OK
        Close()
    End Sub

    Private Sub cancelButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles myCancelButton.Click
        DialogResult = Windows.Forms.DialogResult.Cancel
        Close()
    End Sub
End Class
