' A WinForms user control for browsing a category tree supplied by an ICategorySource, listing the
' current category's subcategories and series and showing its path as a clickable breadcrumb menu.
' LoadCategory is the central routine: it fills the current-category fields from the source, then
' rebuilds the list, the breadcrumb and the context menu. List rows are told apart by their Name:
' ".." is the parent, a numeric name is a category id, and anything else is a series name. Actions
' on series first pass the selection to the source through PrepareBrowserSelection, then notify
' the host by raising BrowserEvent and reading back its ByRef result.
Imports System.Windows.Forms
Imports EViewsEdx

<System.Runtime.InteropServices.ComSourceInterfaces(GetType(EViewsEdxNet.IDatabaseBrowserEvents))> _
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)> _
<System.Runtime.InteropServices.ComVisible(True)> _
Public Class CategoryBrowserControl

    Implements IDatabaseBrowser

    ''' <summary>
    ''' Result is ByRef so that a handler can hand a value back to SendMessage, such as the drag
    ''' payload bytes.
    ''' </summary>
    Public Event BrowserEvent(ByVal commandId As MessageId, ByVal commandArgs As Object, ByRef Result As Object)

    'data source
    Public Interface ICategorySource
        ''' <summary>
        ''' Returns the id of the category actually loaded, which LoadCategory stores as currentId.
        ''' The array outputs must not be Nothing, since LoadCategory reads their Count.
        ''' </summary>
        Function GetCategoryInfo(ByVal categoryId As Integer, ByRef parentId As Integer, ByRef description As String,
                                    ByRef categoryPath As String, ByRef childIds() As Integer, ByRef childDescriptions() As String,
                                    ByRef childSeriesNames() As String, ByRef childSeriesDescriptions() As String) As Integer

        Sub SaveStartupCategory(ByVal categoryId As Integer)

        Sub PrepareBrowserSelection(ByVal selectedSeriesNames() As String)
        Sub DownloadCategoryContent(ByVal categoryId As Integer)

    End Interface
    ''' <summary>
    ''' Set once in the constructor and used for every call; it is never checked for Nothing.
    ''' </summary>
    Private source As ICategorySource = Nothing
    ''' <summary>
    ''' Holds the constructor's Boolean, and is tested with Not when choosing the context menu.
    ''' </summary>
    Private sourceSupportsDownloads As Object = False

    'current category
    Private currentId As Integer = -1
    ''' <summary>
    ''' A negative parentId marks the root: no ".." row is added, and the download menu becomes
    ''' possible.
    ''' </summary>
    Private parentId As Integer = -1
    Private description As String = Nothing
    Private path As String = Nothing
    Private childCategoryIds() As Integer = Nothing
    Private childCategoryDescriptions() As String = Nothing
    Private childSeriesNames() As String = Nothing
    Private childSeriesDescriptions() As String = Nothing

    'drag-drop
    Dim lastClickButton As System.Windows.Forms.MouseButtons
    Dim lastClickLocation As System.Drawing.Point
    ''' <summary>
    ''' Drag state: 2 means a button is down but no drag has started, 1 means a drag was started for
    ''' this press, and 0 means no button is down.
    ''' </summary>
    Dim DragInitialized As Integer = 0

    ''' <summary>
    ''' The default startupCategory of -1 is passed unchanged to GetCategoryInfo when the control
    ''' loads, so the source decides what -1 means.
    ''' </summary>
    Public Sub New(ByVal dataSource As ICategorySource, Optional ByVal startupCategory As Integer = -1, Optional ByVal enableDownloads As Boolean = False)

        ' This call is required by the Windows Form Designer.
        Me.InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me.source = dataSource
        Me.currentId = startupCategory
        Me.sourceSupportsDownloads = enableDownloads

    End Sub

    Private Sub CategoryBrowserControl_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load

        ' The category is loaded on Load, not in the constructor, so the designer-created controls
        ' exist and the host can already receive BrowserEvent.
        Me.LoadCategory(Me.currentId)
        Me.SendMessage(MessageId.HideDbWin)
        ' Timer1 fires once and gives the list focus after loading has finished.
        Me.Timer1.Enabled = True

    End Sub

    Private Sub CategoryBrowserControl_VisibleChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.VisibleChanged

        ' Runs on both hiding and showing, so the source always holds the last category viewed.
        Me.source.SaveStartupCategory(Me.currentId)

    End Sub

    Public Sub LoadCategory(ByVal categoryId As Integer)

        Me.Cursor = System.Windows.Forms.Cursors.WaitCursor
        Try
            ' Every current-category field is passed ByRef and is overwritten by the source in a
            ' single call.
            Me.currentId = Me.source.GetCategoryInfo(categoryId, Me.parentId, Me.description, Me.path, _
                                                    Me.childCategoryIds, Me.childCategoryDescriptions, Me.childSeriesNames, Me.childSeriesDescriptions)

        Catch ex As System.Runtime.InteropServices.COMException
            Me.Cursor = System.Windows.Forms.Cursors.Default
            MsgBox(ex.Message, MsgBoxStyle.Exclamation)
            ' On a COM error the cursor is restored and the list is left as it was.
            Exit Sub

        End Try
        Me.Cursor = System.Windows.Forms.Cursors.Default

        ' Clear removes the columns as well as the items, so the header is rebuilt on every load.
        Me.ChildListView.Clear()

        Dim path As New ColumnHeader
        path.Name = "name"
        path.Text = Me.path
        Me.ChildListView.Columns.Add(path)
        Me.ChildListView.View = View.Details

        Me.ChildListView.ShowItemToolTips = True
        Me.ChildListView.Sorting = SortOrder.None

        ' key is the index of the row just added. This is valid only because Sorting is None while
        ' filling, so rows keep the order they were added in.
        Dim key As Integer = 0

        If Me.parentId >= 0 Then
            Me.ChildListView.Items.Add("..", "..", 0)
            Me.ChildListView.Items(key).ToolTipText = Nothing
            key += 1
        End If

        For i = 0 To Me.childCategoryIds.Count - 1
            ' Category rows are keyed by their id as a string, so IsNumeric later identifies them.
            ' Image 0 is used for categories and ".." alike, and image 1 for series.
            Me.ChildListView.Items.Add(CStr(childCategoryIds(i)), childCategoryDescriptions(i), 0)
            Me.ChildListView.Items(key).ToolTipText = Nothing
            key += 1
        Next

        For i = 0 To Me.childSeriesNames.Count - 1
            ' A series whose name is numeric would be treated as a category everywhere else in the
            ' control.
            Me.ChildListView.Items.Add(childSeriesNames(i), childSeriesDescriptions(i), 1)
            Me.ChildListView.Items(key).ToolTipText = childSeriesNames(i)
            key += 1
        Next

        ' The comparer puts ".." first, then categories, then series, each group in
        ' case-insensitive order of displayed text.
        Me.ChildListView.ListViewItemSorter = New CategoryBrowserItemComparer
        Me.ChildListView.Sorting = SortOrder.Ascending
        Me.ChildListView.Sort()
        Me.ChildListView.AutoResizeColumns(ColumnHeaderAutoResizeStyle.ColumnContent)
        ' After autosizing, the single column is widened to fill the list, less 10 pixels.
        If Me.ChildListView.Columns(0).Width < (Me.ChildListView.Width - 10) Then
            Me.ChildListView.Columns(0).Width = Me.ChildListView.Width - 10
        End If

        Me.MenuStrip1.CanOverflow = True
        Me.MenuStrip1.LayoutStyle = ToolStripLayoutStyle.Flow
        Me.MenuStrip1.Items.Clear()
        ' One breadcrumb item is made per path segment. For example, "All > Prices > Oil" gives
        ' "All >", "Prices >" and "Oil", and the last item is the current category.
        For i = 0 To Me.path.Split(CChar(">")).Count - 1
            Dim label As String = Me.path.Split(CChar(">"))(i).Trim
            If i < Me.path.Split(CChar(">")).Count - 1 Then
                label += " >"
            End If
            Dim item As System.Windows.Forms.ToolStripItem = Me.MenuStrip1.Items.Add(label)
            item.Overflow = ToolStripItemOverflow.AsNeeded
        Next

        ' ContextMenuStrip2 is used only at the root when downloads are enabled; every other case
        ' gets ContextMenuStrip1.
        If Me.parentId >= 0 Or (Not Me.sourceSupportsDownloads) Then
            Me.ChildListView.ContextMenuStrip = Me.ContextMenuStrip1
        Else
            Me.ChildListView.ContextMenuStrip = Me.ContextMenuStrip2
        End If

    End Sub

    ''' <summary>
    ''' A single click or Enter opens a category or "..". Series rows are ignored here, and
    ''' navigation is skipped while a right-button press is still in drag state.
    ''' </summary>
    Private Sub ChildListView_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ChildListView.Click

        'check drag state
        If Me.DragInitialized = 0 Or Not Me.lastClickButton = Windows.Forms.MouseButtons.Right Then

            If Me.ChildListView.SelectedItems.Count > 0 Then

                Dim item As ListViewItem = Me.ChildListView.SelectedItems(0)

                Dim id As String = item.Name
                If Not id = ".." Then
                    If IsNumeric(id) Then
                        Me.LoadCategory(CInt(id))
                    End If
                Else
                    Me.LoadCategory(Me.parentId)
                End If

            End If

        End If

    End Sub

    ''' <summary>
    ''' Category and ".." rows were already opened by the first click of the double click, so only
    ''' series rows are previewed here.
    ''' </summary>
    Private Sub ChildListView_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles ChildListView.DoubleClick

        If Me.ChildListView.SelectedItems.Count > 0 Then

            Dim item As ListViewItem = Me.ChildListView.SelectedItems(0)

            Dim id As String = item.Name
            If id = ".." Then
                Exit Sub
            ElseIf IsNumeric(id) Then
                Exit Sub
            End If

            If Me.PrepareCurrentSelection() Then
                Me.SendMessage(MessageId.PreviewSelected)
            End If

        End If

    End Sub

    ''' <summary>
    ''' The event is raised synchronously. The result stays Nothing unless some handler sets it.
    ''' </summary>
    Private Function SendMessage(ByVal commandId As MessageId, Optional ByVal commandArgs As Object = Nothing) As Object

        Dim result As Object = Nothing
        RaiseEvent BrowserEvent(commandId, commandArgs, result)
        Return result

    End Function

    ''' <summary>
    ''' The id and arguments are ignored.
    ''' </summary>
    Public Function EViewsEvent(id As EViewsEdx.MessageId, commandArgs As Object) As Object Implements IDatabaseBrowser.EViewsEvent

        'parent should not be calling this
        Return Nothing

    End Function

    ''' <summary>
    ''' i is the number of levels to go up. With three items, clicking the first gives i = 2: the
    ''' loop runs once, replacing parentId with the grandparent's id, and LoadCategory then loads
    ''' it. Clicking the last item gives i = 0, and nothing happens.
    ''' </summary>
    Private Sub MenuStrip1_ItemClicked(ByVal sender As Object, ByVal e As System.Windows.Forms.ToolStripItemClickedEventArgs) Handles MenuStrip1.ItemClicked

        Dim clicked As ToolStripMenuItem = DirectCast(e.ClickedItem, ToolStripMenuItem)
        Dim index As Integer = Me.MenuStrip1.Items.IndexOf(clicked)
        Dim i As Integer = Me.MenuStrip1.Items.Count - 1 - index
        If i > 0 Then
            For k = 1 To i - 1
                ' Only parentId matters from this call. The other fields it overwrites are
                ' reloaded by LoadCategory.
                Me.source.GetCategoryInfo(Me.parentId, Me.parentId, Me.description, Me.path, _
                                            Me.childCategoryIds, Me.childCategoryDescriptions, Me.childSeriesNames, Me.childSeriesDescriptions)
            Next
            Me.LoadCategory(Me.parentId)
        End If

    End Sub

    ''' <summary>
    ''' Records the press so that MouseMove can measure the drag distance and tell left drags from
    ''' right drags.
    ''' </summary>
    Private Sub ChildListView_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles ChildListView.MouseDown

        Me.lastClickButton = e.Button
        Me.lastClickLocation = e.Location
        Me.DragInitialized = 2

    End Sub

    Private Sub ChildListView_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles ChildListView.MouseUp

        Me.DragInitialized = 0

    End Sub

    Private Sub ChildListView_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles ChildListView.MouseMove

        Dim minMove As Integer = 2
        ' Movement of 2 pixels or more on either axis, with the left or right button held, counts
        ' as a drag.
        If (e.Button = Windows.Forms.MouseButtons.Left Or e.Button = Windows.Forms.MouseButtons.Right) And (Math.Abs(e.Location.X - Me.lastClickLocation.X) >= minMove Or Math.Abs(e.Location.Y - Me.lastClickLocation.Y) >= minMove) Then

            If Me.DragInitialized = 2 Then

                ' Moving from state 2 to 1 means each press starts at most one drag.
                Me.DragInitialized = 1

                'start drag operation
                If Me.ChildListView.SelectedItems.Count > 0 Then
                    If Me.PrepareCurrentSelection() Then

                        Dim msgId As MessageId
                        If e.Button = Windows.Forms.MouseButtons.Left Then
                            msgId = MessageId.DragSelected
                        Else
                            ' A right-button drag asks the host for a link instead of a copy.
                            msgId = MessageId.DragSelectedAsLink
                        End If

                        Dim result As Object = Me.SendMessage(msgId)
                        ' If the host returns Nothing, no drag starts. Any non-Nothing result must
                        ' be a Byte array, or DirectCast throws.
                        If result IsNot Nothing Then

                            Dim bytes() As Byte = DirectCast(result, Byte())

                            Dim icon As New DataObject()
                            ' The host's bytes are offered as a stream under a custom clipboard
                            ' format name.
                            icon.SetData("EViewsEdxBrowserSelection", New System.IO.MemoryStream(bytes))

                            Me.ChildListView.DoDragDrop(icon, DragDropEffects.Copy)

                        End If

                    End If
                End If

            End If

        End If

    End Sub

    ''' <summary>
    ''' Uses two passes, counting and then filling. With no series selected, num - 1 is -1, which
    ''' yields an empty array rather than Nothing.
    ''' </summary>
    Private Function GetSelectedSeriesIds() As String()

        Dim num As Integer = 0
        For Each item As ListViewItem In Me.ChildListView.SelectedItems
            Dim id As String = item.Name
            If (Not IsNumeric(id)) And (Not id = "..") Then
                num += 1
            End If
        Next
        Dim result(num - 1) As String
        num = 0
        For Each item As ListViewItem In Me.ChildListView.SelectedItems
            Dim id As String = item.Name
            If (Not IsNumeric(id)) And (Not id = "..") Then
                result(num) = id
                num = num + 1
            End If
        Next
        Return result

    End Function

    Private Function PrepareCurrentSelection() As Boolean

        'report selection to source
        Dim seriesNames() As String = Me.GetSelectedSeriesIds()
        ' The source is told even when the selection is empty, so it always sees the current
        ' selection. True is returned only if at least one series is selected.
        Me.source.PrepareBrowserSelection(seriesNames)

        If seriesNames Is Nothing OrElse seriesNames.Count <= 0 Then
            Return False
        Else
            Return True
        End If

    End Function

    Private Sub ChildListView_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles ChildListView.KeyUp

        If e.KeyCode = Keys.Enter Then
            ' Reuses the click logic; ChildListView_Click never reads its EventArgs, so passing
            ' Nothing is harmless.
            Me.ChildListView_Click(sender, Nothing)
        End If

    End Sub


    ''' <summary>
    ''' Serves both context menus and handles all three row kinds: parent, category, and series
    ''' preview.
    ''' </summary>
    Private Sub OpenToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OpenToolStripMenuItem.Click, OpenToolStripMenuItem2.Click

        If Me.ChildListView.SelectedItems.Count > 0 Then

            Dim item As ListViewItem = Me.ChildListView.SelectedItems(0)

            Dim id As String = item.Name
            If id = ".." Then
                Me.LoadCategory(Me.parentId)
            ElseIf IsNumeric(id) Then
                Me.LoadCategory(CInt(id))
            Else
                If Me.PrepareCurrentSelection() Then
                    Me.SendMessage(MessageId.PreviewSelected)
                End If
            End If

        End If

    End Sub

    Private Sub CopyToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CopyToolStripMenuItem.Click

        If Me.ChildListView.SelectedItems.Count > 0 Then
            If Me.PrepareCurrentSelection() Then
                Me.SendMessage(MessageId.CopySelected)
            End If
        End If

    End Sub

    Private Sub DownloadBulkFileToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DownloadBulkFileToolStripMenuItem.Click

        If Me.ChildListView.SelectedItems.Count > 0 Then

            Dim item As ListViewItem = Me.ChildListView.SelectedItems(0)

            Dim id As String = item.Name
            ' Only category rows trigger a download; ".." and series rows do nothing.
            If IsNumeric(id) Then
                Me.Cursor = System.Windows.Forms.Cursors.WaitCursor
                Me.source.DownloadCategoryContent(CInt(id))
                Me.Cursor = System.Windows.Forms.Cursors.Default
            End If

        End If

    End Sub

    ''' <summary>
    ''' Orders rows as ".." first, then categories, then series.
    ''' </summary>
    Public Class CategoryBrowserItemComparer
        Implements System.Collections.IComparer

        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements System.Collections.IComparer.Compare

            Dim item1 As ListViewItem = DirectCast(x, ListViewItem)
            Dim item2 As ListViewItem = DirectCast(y, ListViewItem)

            ' Checking item1 first means two ".." rows would compare as -1, but LoadCategory adds
            ' at most one.
            If item1.Name = ".." Then
                Return -1
            End If

            If item2.Name = ".." Then
                Return 1
            End If

            ' Two categories, or two series, are ordered by their displayed text and not by their
            ' Name.
            If IsNumeric(item1.Name) And IsNumeric(item2.Name) Then
                Return StrComp(item1.Text, item2.Text, CompareMethod.Text)
            ElseIf IsNumeric(item1.Name) And (Not IsNumeric(item2.Name)) Then
                Return -1
            ElseIf IsNumeric(item2.Name) And (Not IsNumeric(item1.Name)) Then
                Return 1
            Else
                Return StrComp(item1.Text, item2.Text, CompareMethod.Text)
            End If

        End Function

    End Class

    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick

        ' Disabling the timer on the first tick makes it a one-shot, deferred focus call.
        Me.Timer1.Enabled = False
        Me.ChildListView.Focus()

    End Sub

End Class
