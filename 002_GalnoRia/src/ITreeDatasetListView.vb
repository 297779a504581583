' Contract for a dataset tree-and-list view with search: callers set its properties and switch its
' loading and enabled state, and it raises events for user actions.
Imports System.Windows.Forms

Public Interface ITreeDatasetListView

    'Properties=========================================================

    Property TreeViewRoot As TreeNode

    Property SearchValue As String

    Property DatasetListTitle As String

    Property ListviewItems As ListView.ListViewItemCollection

    'Methods============================================================

    Sub HideView()

    Sub ShowLoading()

    Sub HideLoading()

    Sub ToggleViewEnabled()

    'Events==========================================================
    Event LoadEvent()
    Event RefreshData()
    ''' <summary>
    ''' The node is passed ByRef, so a handler may assign a different node back to the raiser's
    ''' variable.
    ''' </summary>
    Event DisplayNodeContentEvent(ByRef node As TreeNode)
    Event OpenSelectedDatasetEvent(ByRef dataset As TreeNode)
    Event SearchEvent(ByVal param As String)
    Event OpenDataBrowser()

End Interface
