''' <summary>
''' Shows a list of strings in a form and hands the user's choice back through the public
''' selectedItem and selectedItems fields, which the caller reads once the form has closed with
''' DialogResult.OK. A style of zero or more uses ListBox1: 1 allows multi-extended selection and 0
''' allows a single selection. A negative style uses CheckedListBox1 instead, and -1 also turns on
''' check-on-click and pre-checks the defaultChecks entries. The constructor fills and configures
''' the visible list. Timer1 finishes any deferred default selection. CaptureSelection copies the
''' selection or checks into the fields before the form closes through a double-click or the action
''' button.
''' </summary>
Public Class ListSelectionDialog

    Dim browser As CategoryBrowserControl
    Public selectedItem As String = Nothing
    Public selectedItems() As String = Nothing
    ''' <summary>
    ''' Index still to be selected by Timer1_Tick; -1 means nothing is waiting.
    ''' </summary>
    Public pendingItem As Integer = -1
    Public listStyle As Integer = 0
    Public activeListBox As ListBox

    Public Sub New(ByVal owner As CategoryBrowserControl, _
                   ByRef items() As String, _
                   ByVal caption As String, _
                   Optional ByVal actionButtonText As String = Nothing, _
                   Optional ByVal defaultItem As Integer = -1, _
                   Optional ByVal style As Integer = 0, _
                   Optional ByRef defaultChecks() As String = Nothing)

        InitializeComponent()

        browser = owner
        listStyle = style

        ' Only one of the two list boxes is shown, and activeListBox points at it so that the
        ' later steps work on either one.
        If listStyle >= 0 Then
            activeListBox = ListBox1
            ListBox1.Visible = True
            CheckedListBox1.Visible = False
        Else
            activeListBox = CheckedListBox1
            ListBox1.Visible = False
            CheckedListBox1.Visible = True
        End If


        If Not (items Is Nothing) Then
            Dim item As String
            Dim itemIdx As Integer
            For Each item In items
                itemIdx = activeListBox.Items.Add(item)

            Next
        End If
        If defaultItem >= 0 Then
            ' Indexes below 19 are selected at once; higher ones are reached in two steps.
            If defaultItem < 19 Then
                activeListBox.SelectedItem = activeListBox.Items(defaultItem)
            Else
                ' For example, with defaultItem 30 and 35 items, 38 is clamped to 34, so item 34
                ' is selected now and item 30 is selected on the first tick, 20 ms later.
                Dim JustBeforeTargetItem As Integer = defaultItem + 8
                If JustBeforeTargetItem >= items.Count Then
                    JustBeforeTargetItem = items.Count - 1
                End If
                activeListBox.SelectedItem = activeListBox.Items(JustBeforeTargetItem)
                pendingItem = defaultItem
                Timer1.Interval = 20
                Timer1.Enabled = True
                Timer1.Start()
            End If
        End If
        Me.Text = caption

        If listStyle = 1 Then
            ListBox1.SelectionMode = SelectionMode.MultiExtended
        ElseIf listStyle = 0 Then
            ListBox1.SelectionMode = SelectionMode.One
        ElseIf listStyle = -1 Then
            CheckedListBox1.CheckOnClick = True
            If Not (defaultChecks Is Nothing) Then
                Dim check As String
                Dim checkIdx As Integer
                For Each check In defaultChecks
                    checkIdx = activeListBox.Items.IndexOf(check)
                    If checkIdx >= 0 Then
                        CheckedListBox1.SetItemChecked(checkIdx, True)
                    End If
                Next
            End If

        End If
        ' With no action-button text, the button's panel is collapsed, so a double-click is the
        ' only way to confirm a plain list.
        If Len(actionButtonText) > 0 Then
            Button1.Text = actionButtonText
        Else
            Button1.Visible = False
            SplitContainer1.Panel2Collapsed = True
            SplitContainer1.Panel2.Hide()
        End If

    End Sub

    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick

        ' The timer is stopped first so that the deferred selection runs only once.
        Timer1.Stop()
        Timer1.Enabled = False

        If pendingItem >= 0 Then
            activeListBox.SelectedItem = activeListBox.Items(pendingItem)
            pendingItem = -1
        End If

    End Sub

    ''' <summary>
    ''' Fills the result fields from the active list and reports whether anything was captured.
    ''' </summary>
    Private Function CaptureSelection() As Boolean


        Dim item As String
        Dim itemIdx As Integer

        If listStyle >= 0 Then
            If activeListBox.SelectedItems.Count > 0 Then
                item = activeListBox.SelectedItems(0)
                selectedItem = item

                ' In single-selection mode, selectedItems is left as it was and only selectedItem
                ' is set.
                If activeListBox.SelectionMode = SelectionMode.MultiExtended Then
                    ReDim selectedItems(activeListBox.SelectedItems.Count - 1)
                    For itemIdx = 0 To activeListBox.SelectedItems.Count - 1
                        selectedItems(itemIdx) = activeListBox.SelectedItems(itemIdx)
                    Next
                End If
                Return True
            End If

        Else 'checked list

            ' When nothing is checked, this branch leaves both fields unchanged and still returns
            ' True.
            If CheckedListBox1.CheckedItems.Count > 0 Then
                item = CheckedListBox1.CheckedItems(0)
                selectedItem = item
                ReDim selectedItems(CheckedListBox1.CheckedItems.Count - 1)

                For itemIdx = 0 To CheckedListBox1.CheckedItems.Count - 1
                    selectedItems(itemIdx) = CheckedListBox1.CheckedItems(itemIdx)
                Next

            End If
            Return True

        End If
        ' Reached only for a plain list with no selection, so both results are cleared.
        selectedItem = Nothing
        selectedItems = Nothing
        Return False ' no change

    End Function

    Private Sub activeListBox_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles ListBox1.DoubleClick, CheckedListBox1.DoubleClick

        ' A double-click does not confirm the -1 checked list, so toggling checks does not close
        ' the form.
        If listStyle <> -1 Then
            CaptureSelection()
            Me.DialogResult = DialogResult.OK
            Me.Close()
        End If

    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click

        CaptureSelection()
        Me.DialogResult = DialogResult.OK

        Me.Close()

    End Sub


    Private Sub ListSelectionDialog_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
    End Sub

    Private Sub ListBox1_Resize(ByVal sender As Object, ByVal e As System.EventArgs)

        CheckedListBox1.Left = ListBox1.Left
        CheckedListBox1.Top = ListBox1.Top
        CheckedListBox1.Height = ListBox1.Height
        CheckedListBox1.Width = ListBox1.Width
    End Sub
End Class
