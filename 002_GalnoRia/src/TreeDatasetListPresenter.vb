' Drives a tree-and-list dataset browser. The constructor subscribes to the view's events. Load
' and refresh fetch the dataset tree from the SDMX service on a background task and hand it to the
' view, and selection, search and open requests then work on that tree. The list pane is rebuilt
' from tree nodes: each item's Tag holds its node, image index 1 marks a leaf and 0 marks a
' branch. Opening a dataset hides this view and shows a search-series control inside the shared
' BrowseControl, reusing one already open for the same dataset id.
Imports System.Threading.Tasks
Imports System.Windows.Forms

Public Class TreeDatasetListPresenter
  Private view As ITreeDatasetListView
  Private sdmxService As ISDMXService
  Private browserControl As BrowseControl
  Private prefs As SDMXServerDatabase.SDMXPrefs

  Public Sub New(ByRef view As ITreeDatasetListView, ByRef sdmxService As ISDMXService, ByRef browserControl As BrowseControl, ByRef prefs As SDMXServerDatabase.SDMXPrefs)
    Me.view = view
    Me.browserControl = browserControl
    Me.prefs = prefs
    Me.sdmxService = sdmxService

    ' This call comes after prefs is assigned because the title is chosen from prefs.dbName.
    SetViewTitle()

    AddHandler view.LoadEvent, AddressOf LoadData
    AddHandler view.RefreshData, AddressOf RefreshData
    AddHandler view.DisplayNodeContentEvent, AddressOf DisplayNodeContent
    AddHandler view.SearchEvent, AddressOf SearchDatasets
    AddHandler view.OpenDataBrowser, AddressOf OpenDataBrowser
    AddHandler view.OpenSelectedDatasetEvent, AddressOf OpenSelectedDatasetEvent
  End Sub

  Private Sub SetViewTitle()
    Select Case prefs.dbName
      Case "ECB"
        view.DatasetListTitle = "ECB Dataset List"

      Case "OECD"
        view.DatasetListTitle = "OECD Dataset List"

      Case "Eurostat"
        view.DatasetListTitle = "Eurostat Dataset Catalog"

      Case "StatCan"
        view.DatasetListTitle = "Statistics Canada Dataset List"

      Case Else
        view.DatasetListTitle = "Dataset List"

    End Select
  End Sub

  Private Sub PopulateDatasetList(datasetListTree As TreeNode)
    UpdateTreeIcons(datasetListTree)

    view.TreeViewRoot = datasetListTree
  End Sub

  ''' <summary>
  ''' Recursively marks only the leaves with image 1, and branch nodes keep whatever image index
  ''' they already have.
  ''' </summary>
  Private Sub UpdateTreeIcons(root As TreeNode)
    If root.Nodes Is Nothing OrElse root.Nodes.Count = 0 Then
      root.ImageIndex = 1
      root.SelectedImageIndex = 1
      Return
    End If

    For Each child As TreeNode In root.Nodes
      UpdateTreeIcons(child)
    Next
  End Sub

  Private Sub SearchDatasets(param As String)
    Dim rootNode As TreeNode = view.TreeViewRoot
    Dim filteredListViewItems As List(Of ListViewItem) = New List(Of ListViewItem)()
    Dim filteredListViewItemsDictionary As Dictionary(Of String, ListViewItem) = New Dictionary(Of String, ListViewItem)()

    ' An empty query or an unloaded tree leaves the current list as it is rather than clearing it.
    If (param <> "" AndAlso Not rootNode Is Nothing) Then
      Dim searchParam As String = param.ToLower
      FindItemMatches(rootNode, searchParam, filteredListViewItemsDictionary)


      ChangeListViewContent(filteredListViewItemsDictionary.Values.ToArray)
    End If
  End Sub

  ''' <summary>
  ''' The walk is depth-first: it visits a node's descendants before testing the node itself, and it
  ''' never tests the root. Matches are keyed by display text, so when two nodes share a title only
  ''' the first one reached is listed.
  ''' </summary>
  Private Sub FindItemMatches(ByRef rootNode As TreeNode, ByRef param As String, ByRef dictViewItems As Dictionary(Of String, ListViewItem))
    If Not rootNode Is Nothing AndAlso Not rootNode.Nodes Is Nothing Then
      For Each node As TreeNode In rootNode.Nodes
        If Not node.Nodes Is Nothing AndAlso node.Nodes.Count > 0 Then
          FindItemMatches(node, param, dictViewItems)
        End If

        If (node.Text.ToLower.Contains(param)) Then
          Dim item As ListViewItem = New ListViewItem()
          item.Text = node.Text
          item.Tag = node
          item.ImageIndex = IIf((node.Nodes Is Nothing OrElse node.Nodes.Count = 0), 1, 0)

          If Not dictViewItems.ContainsKey(node.Text) Then
            dictViewItems.Add(node.Text, item)
          End If
        End If
      Next
    End If
  End Sub

  Private Sub DisplayNodeContent(ByRef node As TreeNode)
    Dim filteredListViewItems As List(Of ListViewItem) = New List(Of ListViewItem)()

    ' A leaf shows itself as the only list entry, and a branch shows its direct children but not
    ' their descendants.
    If (node.Nodes Is Nothing OrElse node.Nodes.Count = 0) Then
      Dim item As ListViewItem = New ListViewItem()
      item.Text = node.Text
      item.Tag = node
      item.ImageIndex = 1
      filteredListViewItems.Add(item)
    End If

    For Each childNode As TreeNode In node.Nodes
      Dim item As ListViewItem = New ListViewItem()
      item.Text = childNode.Text
      item.Tag = childNode
      item.ImageIndex = IIf((childNode.Nodes Is Nothing OrElse childNode.Nodes.Count = 0), 1, 0)
      filteredListViewItems.Add(item)
    Next

    ChangeListViewContent(filteredListViewItems.ToArray)
  End Sub

  Private Sub ChangeListViewContent(ByRef listViewItems As ListViewItem())
    view.ListviewItems.Clear()
    view.ListviewItems.AddRange(listViewItems)
  End Sub

  Private Sub OpenDataBrowser()
    Process.Start(sdmxService.GetDataBrowserUrl())
  End Sub

  Private Sub OpenSelectedDatasetEvent(ByRef dataset As TreeNode)
    ' The node's Tag must hold a Dataflow, whose ids fill the DataSetInfo used to find or create
    ' the series control.
    Dim df As Dataflow = dataset.Tag
    Dim mdsInfo = New DataSetInfo() With {
        .dsId = df.Id,
        .dsDescription = dataset.Text,
        .dsAgencyId = df.AgencyId,
        .dsDSDId = df.DSDId,
        .dsVersion = df.Version
    }

    ' Searches all nested controls by name. If one already shows the same dataset id, it is shown
    ' instead of adding a duplicate.
    Dim controls() As Control = browserControl.Controls.Find("ucSearchSeries", True)
    If controls.Count > 0 Then
      For Each ctrl As ucSearchSeries In controls 'look for user control
        If (ctrl.mdsInfo.dsId.Equals(mdsInfo.dsId)) Then
          view.HideView()

          ctrl.Show()

          Return
        End If
      Next
    End If

    view.HideView()

    Dim ssc As New ucSearchSeries(browserControl, prefs, mdsInfo, Nothing, Nothing, Nothing)
    browserControl.Controls.Add(ssc)
  End Sub

  Private Async Sub LoadData()
    view.ShowLoading()

    Try
      ' An Async Sub has no caller to observe its errors, so failures are shown in a message box,
      ' and the loading indicator is hidden in every case.
      Await LoadDataSetAsync()
    Catch ex As Exception
      MessageBox.Show(ex.Message)
    Finally
      view.HideLoading()
    End Try
  End Sub

  Private Async Sub RefreshData()
    view.ShowLoading()
    ' ToggleViewEnabled is called again in Finally, so the enabled state flips back whether the
    ' refresh succeeds or fails.
    view.ToggleViewEnabled()

    Try
      Await LoadDataSetAsync(True)
    Catch ex As Exception
      MessageBox.Show(ex.Message)
    Finally
      view.ToggleViewEnabled()
      view.HideLoading()
    End Try
  End Sub

  Private Async Function LoadDataSetAsync(Optional clearCache As Boolean = False) As Task
    Await Task.Run(
      Sub()
        If (clearCache = True) Then
          ' On refresh, the service's file cache is emptied before the tree is requested again.
          sdmxService.EmptyFileCache()
        End If

        Dim datasetListTree As TreeNode = sdmxService.GetAllDatasetsTree()
        PopulateDatasetList(datasetListTree)
      End Sub)
  End Function
End Class
