''' <summary>
''' Shows a dataset tree beside a list of the selected node's contents, and passes user actions out
''' through events instead of handling the data itself. Clicking a tree node raises
''' DisplayNodeContentEvent. Double-clicking a list item or pressing Next either opens a branch or
''' raises OpenSelectedDatasetEvent for a leaf. Typing in the search box restarts a 500 ms debounce
''' timer, so SearchEvent fires once after typing pauses. ShowLoading and HideLoading bracket
''' background work with an animated status label, and they, the TreeViewRoot setter and
''' ToggleViewEnabled move cross-thread calls onto the UI thread with Invoke.
''' </summary>
Public Class TreeDatasetListView
    Implements ITreeDatasetListView

    Private statusMsg As String = "Getting Dataset List"

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()
        timerDebounce.Interval = 500
        timerProgress.Interval = 400
        dotCount = 0
        ' A date far in the past makes the first progress tick's DateDiff at least one second, so
        ' the status label changes on the first tick.
        statusLastUpdate = #1/1/1999#
    End Sub

    Private Sub EurostatDatasetListView_Load(sender As Object, e As EventArgs) Handles Me.Load
        RaiseEvent LoadEvent()
    End Sub


    Public Property SearchValue As String Implements ITreeDatasetListView.SearchValue
        Get
            Return txtSearch.Text
        End Get
        Set(value As String)
            txtSearch.Text = value
        End Set
    End Property

    Public Property TreeViewRoot As TreeNode Implements ITreeDatasetListView.TreeViewRoot
        Get
            ' TopNode is the first visible node and may be a descendant when the tree is scrolled,
            ' so the getter climbs through GetRoot to the top-level node.
            If treeDataset.TopNode Is Nothing Then Return Nothing
            Return GetRoot(treeDataset.TopNode)
        End Get
        Set(newtree As TreeNode)
            ' The setter replaces the whole tree, and a call from another thread is marshalled
            ' with Invoke, which waits until the UI thread has applied it.
            If Me.InvokeRequired Then
                Me.Invoke(Sub() UpdateTreeFromThread(newtree))
            Else
                treeDataset.Nodes.Clear()
                treeDataset.Nodes.Add(newtree)
            End If
        End Set
    End Property

    Private Function GetRoot(node As TreeNode) As TreeNode
        If node.Parent Is Nothing Then Return node
        Return GetRoot(node.Parent)
    End Function

    Private Sub UpdateTreeFromThread(tree As TreeNode)
        treeDataset.Nodes.Clear()
        treeDataset.Nodes.Add(tree)
    End Sub

    Public Property DebounceTimer As Timer
        Get
            Return timerDebounce
        End Get
        Set(value As Timer)
            timerDebounce = value
        End Set
    End Property

    Public Property ListviewItems As ListView.ListViewItemCollection Implements ITreeDatasetListView.ListviewItems
        Get
            Return listViewContent.Items
        End Get
        Set(value As ListView.ListViewItemCollection)

        End Set
    End Property

    Public Property DatasetListTitle As String Implements ITreeDatasetListView.DatasetListTitle
        Get
            Return lblTitle.Text
        End Get
        Set(value As String)
            lblTitle.Text = value
        End Set
    End Property

    Public Event DisplayNodeContentEvent(ByRef node As TreeNode) Implements ITreeDatasetListView.DisplayNodeContentEvent
    Public Event OpenSelectedDatasetEvent(ByRef dataset As TreeNode) Implements ITreeDatasetListView.OpenSelectedDatasetEvent
    Public Event SearchEvent(ByVal param As String) Implements ITreeDatasetListView.SearchEvent
    Public Event LoadEvent() Implements ITreeDatasetListView.LoadEvent
    Public Event RefreshData() Implements ITreeDatasetListView.RefreshData
    Public Event OpenDataBrowser() Implements ITreeDatasetListView.OpenDataBrowser

    Private Sub treeDataset_NodeMouseClick(sender As Object, e As TreeNodeMouseClickEventArgs) Handles treeDataset.NodeMouseClick
        RaiseEvent DisplayNodeContentEvent(e.Node)
    End Sub

    Private Sub listViewContent_MouseDoubleClick(sender As Object, e As MouseEventArgs) Handles listViewContent.MouseDoubleClick
        OpenContent()
    End Sub

    Private Sub btnNext_Click(sender As Object, e As EventArgs) Handles btnNext.Click
        OpenContent()
    End Sub

    Private Sub txtSearch_TextChanged(sender As Object, e As EventArgs) Handles txtSearch.TextChanged
        ' Stopping and then starting the timer resets its countdown, so each keystroke pushes the
        ' search back by the full 500 ms.
        DebounceTimer.Stop()
        DebounceTimer.Start()
    End Sub

    Private Sub timerDebounce_Tick(sender As Object, e As EventArgs) Handles timerDebounce.Tick
        ' The timer is stopped before the event is raised, so a pause in typing gives one search
        ' and not one every 500 ms.
        timerDebounce.Stop()
        RaiseEvent SearchEvent(txtSearch.Text)
    End Sub

    Public Sub HideView() Implements ITreeDatasetListView.HideView
        Me.Hide()
    End Sub

    Private statusLastUpdate As Date
    Private dotCount As Integer
    Private Sub timerProgress_Tick(sender As Object, e As EventArgs) Handles timerProgress.Tick
        ' Ticks arrive every 400 ms, but the text changes only once DateDiff reports at least a
        ' second. dotCount then cycles 1, 2, 3, 1, so the label reads "Getting Dataset List." then
        ' ".." then "..." and then one dot again.
        If DateDiff(DateInterval.Second, statusLastUpdate, Now) >= 1 Then
            statusLastUpdate = Now
            dotCount += 1
            If dotCount = 4 Then dotCount = 1
            Dim dots = statusMsg
            For i = 1 To dotCount
                dots += "."
            Next
            ToolStripStatusLabel1.Text = dots

            Application.DoEvents()
        End If
    End Sub

    Public Sub ShowLoading() Implements ITreeDatasetListView.ShowLoading
        If StatusStrip.InvokeRequired Then
            Me.Invoke(Sub() ShowLoading())
        Else
            StatusStrip.Show()
            btnRefresh.Enabled = False
            timerProgress.Start()
        End If
    End Sub

    Public Sub HideLoading() Implements ITreeDatasetListView.HideLoading
        If StatusStrip.InvokeRequired Then
            Me.Invoke(Sub() HideLoading())
        Else
            StatusStrip.Hide()
            btnRefresh.Enabled = True
            ' Hiding the loading state also empties the content list.
            listViewContent.Items.Clear()
            timerProgress.Stop()
        End If
    End Sub

    Private Sub txtSearch_GotFocus(sender As Object, e As EventArgs) Handles txtSearch.GotFocus
        ' Clearing the text raises TextChanged, so focusing the box also leads to a SearchEvent
        ' with an empty string after the debounce delay.
        txtSearch.Text = ""
    End Sub

    Private Sub OpenContent()
        If listViewContent.SelectedItems.Count > 0 Then
            ' Only the first selected item is used, and its Tag is read as the TreeNode it
            ' represents.
            Dim node As TreeNode = listViewContent.SelectedItems.Item(0).Tag
            ' A node with children is treated as a folder: it is expanded, selected in the tree
            ' and its contents requested. A childless node is raised as a dataset to open.
            If node.Nodes IsNot Nothing And node.Nodes.Count > 0 Then
                txtSearch.Text = ""
                node.Expand()
                treeDataset.SelectedNode = node
                treeDataset.Focus()
                RaiseEvent DisplayNodeContentEvent(node)
            Else
                RaiseEvent OpenSelectedDatasetEvent(node)
            End If
        End If
    End Sub

    Private Sub btnRefresh_Click(sender As Object, e As EventArgs) Handles btnRefresh.Click
        RaiseEvent RefreshData()
    End Sub

    Private Sub btnOpenBrowser_Click(sender As Object, e As EventArgs) Handles btnOpenBrowser.Click
        RaiseEvent OpenDataBrowser()
    End Sub

    Public Sub ToggleViewEnabled() Implements ITreeDatasetListView.ToggleViewEnabled
        If Me.InvokeRequired Then
            Me.Invoke(Sub() ToggleViewEnabled())
        Else
            ' Each control's Enabled value is flipped, not set. Calls must come in pairs to
            ' restore the state, and two controls that start out of step stay out of step.
            treeDataset.Enabled = Not treeDataset.Enabled
            listViewContent.Enabled = Not listViewContent.Enabled
        End If
    End Sub
End Class
