' Hosts a COM-visible WinForms browser over a tree of categories and series that an
' ICategorySource supplies. LoadCategory asks the source for one category and caches its parent,
' path and child arrays in fields. RefreshBrowser then rebuilds the menu strip and the list view
' from that cache, filtered by the search box. The menu strip holds an optional "^" item, one item
' per path segment, and then one item per entry of activeTags, so the list and the strip tail must
' stay the same length and order. Opening, dragging or copying series passes the selection to the
' source through PrepareBrowserSelection and then raises BrowserEvent through SendMessage. A
' shared counter keeps the wait cursor up across nested long calls.
Imports System.Runtime.InteropServices

<ComVisible(True)> _
<ClassInterface(ClassInterfaceType.None)> _
<ComSourceInterfaces(GetType(EViewsEdxNet.IDatabaseBrowserEvents))> _
Public Class CategoryBrowserControl
    Inherits System.Windows.Forms.UserControl
    Implements EViewsEdx.IDatabaseBrowser

    ''' <summary>
    ''' The most recently constructed control; the shared wait methods set the cursor on it, so they
    ''' must not run before a constructor has assigned it.
    ''' </summary>
    Public Shared mCBC As CategoryBrowserControl = Nothing
    ''' <summary>
    ''' Nesting depth of long-running operations, shared by every instance; it never drops below
    ''' zero.
    ''' </summary>
    Private Shared miWaitCnt As Integer = 0
    ''' <summary>
    ''' Each call must be paired with DecrementWait, which callers here do in a Finally block;
    ''' nested pairs keep the wait cursor up until the outermost one ends.
    ''' </summary>
    Public Shared Sub IncrementWait()
        miWaitCnt += 1
        If miWaitCnt > 0 Then mCBC.Cursor = Cursors.WaitCursor
    End Sub
    ''' <summary>
    ''' Only the decrement that brings the count to zero restores the default cursor. For example,
    ''' two increments then one decrement leave the count at 1 and the wait cursor shown.
    ''' </summary>
    Public Shared Sub DecrementWait()
        If miWaitCnt > 0 Then miWaitCnt -= 1
        If miWaitCnt = 0 Then mCBC.Cursor = Cursors.Default
    End Sub
    ''' <summary>
    ''' Raised by SendMessage; the host reports back by assigning the ByRef Result, which
    ''' SendMessage returns to its caller.
    ''' </summary>
    Public Event BrowserEvent(ByVal commandId As EViewsEdx.MessageId, ByVal commandArgs As Object, ByRef Result As Object)

    Private WithEvents ctrlFindReplace As FindReplace.FindReplaceDialog

    ''' <summary>
    ''' Data provider for the browser; the control never holds category or series data of its own
    ''' beyond what GetCategoryInfo last returned.
    ''' </summary>
    Public Interface ICategorySource

        ''' <summary>
        ''' Fills every ByRef output for the requested category and returns the id that LoadCategory
        ''' stores as the current id; LoadCategory treats two particular return values as special
        ''' cases rather than as real ids.
        ''' </summary>
        Function GetCategoryInfo(ByVal categoryId As Integer, ByVal filterTags As String(), ByVal searchText As String, ByVal sortOrder As String, _
                                 ByRef parentId As Integer, ByRef description As String, ByRef categoryPath As String, _
                                 ByRef childIds() As Integer, ByRef childDescriptions() As String, _
                                 ByRef childSeriesNames() As String, ByRef childSeriesDescriptions() As String, ByVal ownerWindow As Windows.Forms.IWin32Window) As Integer
        Sub FlushChildSeries()

        Function GetCategoryDescription(ByVal categoryId As Integer, ByRef parentId As Integer) As String
        Function GetCategoryLink(ByVal categoryId As Integer) As String

        Function GetCategoryUpdateInfo(ByVal categoryId As Integer, ByRef updates() As String) As Boolean
        Function GetCategoryTags(ByVal categoryId As Integer, ByVal activeTags() As String, _
                                 ByRef tagIds As System.Collections.ArrayList) As Boolean
        Function GetSeriesUpdateInfo(ByVal seriesId As String, ByRef updates() As String) As Boolean
        Function GetSeriesCategories(ByVal seriesid As String, ByRef categoryIds As System.Collections.ArrayList) As Boolean
        Function GetSeriesRelease(ByVal seriesid As String, ByRef releaseId As Integer) As Boolean
        Function GetSeriesTags(ByVal seriesId As String, ByRef tagIds As System.Collections.ArrayList) As Boolean

        Function GetTagDescription(ByVal tagid As String) As String

        Function GetTagGroupId(ByVal tagid As String) As String
        Function GetTagGroupIds(ByVal forAddFilter As Boolean) As String()
        Function GetTagGroupLabel(ByVal tagGroupId As String) As String

        Function GetTagGroupContents(ByVal tagGroupId As String, ByVal itemLimit As Integer, _
                         ByRef limitExceeded As Boolean, ByVal requiredItem As String) As String()
        Function GetTagSiblings(ByVal tagId As String, ByRef tagGroupId As String, _
                                ByVal itemLimit As Integer, ByRef limitExceeded As Boolean, _
                                ByVal requiredItem As String) As String()

        ''' <summary>
        ''' Receives the series names behind the current list selection, plus optional suffixes,
        ''' before a preview, drag or copy message is raised.
        ''' </summary>
        Sub PrepareBrowserSelection(ByVal selectedSeriesNames() As String, Optional ByVal suffix() As String = Nothing)
        Function PrepareDataSources() As Boolean
        Sub DownloadCategoryContent(categoryId As Integer)
        Function GetCategoryParent(categoryId As Integer) As String
        Sub ChangeFilterDimensionDlg(ByVal categoryId As Integer, ByVal bChangeFltrDlg As Boolean)
    End Interface


    ''' <summary>
    ''' Item cap passed to MakeTagMenu for each filter menu.
    ''' </summary>
    Private Const MenuItemLimit As Integer = 25
    Private source As ICategorySource = Nothing
    Private sourceSupportsDownloads = False

    Private miCurrentId As Integer = -1      ' from this we can get its parent, ID path, description, children info, etc.
    ''' <summary>
    ''' These fields are written in one step as ByRef outputs of GetCategoryInfo and read by
    ''' RefreshBrowser; the description and name arrays are indexed in parallel with their id or
    ''' name arrays.
    ''' </summary>
    Private miParentId As Integer = -1
    Private msDescription As String = Nothing
    Private msPath As String = Nothing
    Private miChildCategoryIds() As Integer = Nothing
    Private msChildCategoryDescriptions() As String = Nothing
    Private msChildSeriesNames() As String = Nothing
    Private msChildSeriesDescriptions() As String = Nothing
    Private mbChildSeriesAvailableForCountry() As Boolean = Nothing
    ''' <summary>
    ''' Sort order sent to the source on each load, and used again by RefreshBrowser to choose how
    ''' the list sorts series.
    ''' </summary>
    Private msCurrentSortOrder As String
    ''' <summary>
    ''' Lower-cased filter text last applied to the list; "*" stands for no filter, because
    ''' RefreshBrowser treats any text containing "*" as a Like pattern.
    ''' </summary>
    Private msLastSearchText As String

    Private appDataFoder As String = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)
    ''' <summary>
    ''' Opened writable under the current user's SOFTWARE key when the control is created, and
    ''' closed in the Disposed handler.
    ''' </summary>
    Private regKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("SOFTWARE", True)

    ''' <summary>
    ''' One filter in the menu strip. tagId is the active value and is Nothing when the filter is
    ''' blank or disabled; disabledTagId keeps the value a disable switched off; tagLabel is the
    ''' group label shown as "&lt;Label&gt;".
    ''' </summary>
    Private Class ActiveTagInfo1
        Public tagId As String
        Public tagGroupId As String
        Public tagLabel As String
        Public disabledTagId As String
    End Class

    ''' <summary>
    ''' Index into activeTags of the filter menu acted on by the tag menu handlers; those handlers
    ''' return at once when it is not below activeTags.Count.
    ''' </summary>
    Private lastTagClicked As Integer = -1
    ''' <summary>
    ''' Stack of BreadCrumb entries; when it is not empty, RefreshBrowser puts a "^" item first on
    ''' the menu strip.
    ''' </summary>
    Private navigationBreadCrumbs As ArrayList = Nothing

    Private Class BreadCrumb
        Public categoryId As Integer
        Public searchText As String
        Public selectedItemName As String
    End Class

    ''' <summary>
    ''' Drops the cached child arrays. RefreshBrowser reads their Count, so a LoadCategory must
    ''' refill them before the next refresh.
    ''' </summary>
    Public Sub ClearCache()
        miChildCategoryIds = Nothing
        msChildCategoryDescriptions = Nothing
        msChildSeriesNames = Nothing
        msChildSeriesDescriptions = Nothing
        mbChildSeriesAvailableForCountry = Nothing
    End Sub

    ''' <summary>
    ''' Pushes the current category, search text and the key of the first selected row, so
    ''' pickupBreadCrumb can come back to this exact view.
    ''' </summary>
    Public Sub dropBreadCrumb()
        Dim bc As New BreadCrumb
        bc.categoryId = miCurrentId
        bc.searchText = TagTextBox.Text
        If ChildListView.SelectedItems.Count > 0 Then
            bc.selectedItemName = ChildListView.SelectedItems(0).Name
        End If
        navigationBreadCrumbs.Add(bc)
    End Sub

    ''' <summary>
    ''' Pops the newest crumb, if any. The restored search text is sent to the source with the
    ''' reload, and the saved row key is passed on so RefreshBrowser reselects that row.
    ''' </summary>
    Public Sub pickupBreadCrumb()
        If navigationBreadCrumbs.Count > 0 Then
            Dim bc As BreadCrumb = navigationBreadCrumbs.Item(navigationBreadCrumbs.Count - 1)
            navigationBreadCrumbs.RemoveAt(navigationBreadCrumbs.Count - 1)
            TagTextBox.Text = bc.searchText
            LoadCategory(bc.categoryId, bc.selectedItemName)
        End If
    End Sub

    ''' <summary>
    ''' Filters in menu-strip order; entry k matches strip item Items.Count - activeTags.Count + k.
    ''' </summary>
    Private activeTags As ArrayList

    ''' <summary>
    ''' startupCategory is only stored here; the first load runs from Timer1 once the control has
    ''' loaded. Assigning mCBC makes this instance the one whose cursor the shared wait methods
    ''' change.
    ''' </summary>
    Public Sub New(ByVal dataSource As ICategorySource, Optional ByVal startupCategory As Integer = -1, Optional enableDownloads As Boolean = False)
        Me.InitializeComponent()
        source = dataSource
        miCurrentId = startupCategory
        sourceSupportsDownloads = enableDownloads
        navigationBreadCrumbs = New ArrayList

        Me.activeTags = New ArrayList
        Me.ctrlFindReplace = Nothing
        mCBC = Me
        msLastSearchText = ""

        Util.CategoryBrowserIsClosing = False
    End Sub

    ''' <summary>
    ''' Tells the host to hide its database window, then starts Timer1 so the first LoadCategory
    ''' runs after loading finishes rather than inside this handler.
    ''' </summary>
    Private Sub CategoryBrowserControl_Load(sender As Object, e As System.EventArgs) Handles Me.Load
        SendMessage(EViewsEdx.MessageId.HideDbWin)
        Timer1.Enabled = True
    End Sub

    ''' <summary>
    ''' Frees the last add-filter popup, which MenuStrip1_MouseClick keeps only in a field, and
    ''' closes the registry key opened at construction.
    ''' </summary>
    Private Sub CategoryBrowserControl_Disposed(sender As Object, e As System.EventArgs) Handles Me.Disposed
        If Not lastAddFilterMenu Is Nothing Then lastAddFilterMenu.Dispose()
        If Not regKey Is Nothing Then regKey.Close()
    End Sub

    Private Sub CategoryBrowserControl_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        If e.Control = True Then
            If e.KeyCode.ToString = "F" Then
                MsgBox("KeyPreview is True, and this is from the FORM.")
            End If
        End If
    End Sub

    ''' <summary>
    ''' True when every space-separated word of wordList occurs in text, ignoring case, and its
    ''' first occurrence is followed by a space or the end of text; an empty wordList matches
    ''' anything. For example, text "Gross Domestic" with "gross dom" finds "DOM" at 6, but position
    ''' 9 holds "E", so the result is False.
    ''' </summary>
    Private Function MatchesSearchText(ByVal text As String, ByVal wordList As String) As Boolean
        Dim words As String()
        Dim i As Integer, s As String
        Dim item As String
        Dim k, m As Integer
        Dim ws As String

        If Len(wordList) > 0 Then
            s = StrConv(text, vbUpperCase)
            m = Len(s)
            ws = StrConv(wordList, vbUpperCase)
            words = ws.Split(" "c)
            For Each item In words
                ' Only the first occurrence of each word is tested, and only its right edge is
                ' checked.
                i = s.IndexOf(item)
                If i < 0 Then Return False
                k = Len(item)
                If (i + k < m) AndAlso (Not s.Chars(i + k) = " ") Then Return False
            Next
        End If
        Return True
    End Function


    ''' <summary>
    ''' Menu caption of an active tag, e.g. "united states" becomes "#United States".
    ''' </summary>
    Private Function MakeTagMenuText(ByVal tagId As String) As String
        Return "#" + StrConv(tagId, vbProperCase)
    End Function

    ''' <summary>
    ''' Strips the first character, whether "#" or "&lt;"; the remaining text keeps proper case,
    ''' which is why stored tag ids are lower-cased again when a caption is turned back into an id.
    ''' </summary>
    Private Function UnmakeTagMenuText(ByVal tagMenuText As String) As String
        Return Mid(tagMenuText, 2)
    End Function

    ''' <summary>
    ''' Caption of a filter with no active value, e.g. "region" becomes "&lt;Region&gt;"; the "&lt;"
    ''' prefix is how the tag handlers tell a blank or disabled filter apart.
    ''' </summary>
    Private Function MakeTagGroupMenuText(ByVal tagGroupLabel As String) As String
        Return "<" + StrConv(tagGroupLabel, vbProperCase) + ">"
    End Function

    ''' <summary>
    ''' Returns a new menu item with no text or drop-down entries; callers append it to the strip
    ''' tail so its position matches the ActiveTagInfo it was made for.
    ''' </summary>
    Private Function MakeTagMenu(ByVal taginfo As ActiveTagInfo1, ByVal itemLimit As Integer) As ToolStripMenuItem
        Dim tagGroupMenuItem As New ToolStripMenuItem

        Return tagGroupMenuItem
    End Function

    ''' <summary>
    ''' Collects the ids of the filters that have a value, in order, skipping blank and disabled
    ''' ones. Three filters with one disabled give a 2-element array.
    ''' </summary>
    Public Function GetActiveTagIds() As String()
        Dim ti As ActiveTagInfo1
        Dim k As Integer = 0

        For Each ti In activeTags
            If Len(ti.tagId) > 0 Then k += 1
        Next
        ' With no usable ids k is 0, and result(-1) yields a zero-length array rather than
        ' Nothing.
        Dim result(k - 1) As String
        k = 0
        For Each ti In activeTags
            If Len(ti.tagId) > 0 Then
                result(k) = ti.tagId
                k += 1
            End If
        Next
        Return result
    End Function

    ''' <summary>
    ''' Rebuilds the menu strip and list purely from the cached fields, with no call to the source.
    ''' When called from LoadCategory the search box has just been cleared, so the filter becomes
    ''' "*" and every child shows; the search buttons leave the typed text in place to filter the
    ''' list.
    ''' </summary>
    Public Sub RefreshBrowser(Optional ByVal targetItem As String = Nothing, Optional ByVal previousCategoryId As Integer = -1)
        ' The search text is lower-cased here, and the item names are lower-cased again at each
        ' test, so matching ignores case.
        msLastSearchText = LCase(TagTextBox.Text)
        If msLastSearchText.Length = 0 Then msLastSearchText = "*"
        Try
            IncrementWait()

            MenuStrip1.CanOverflow = True
            MenuStrip1.LayoutStyle = ToolStripLayoutStyle.Flow
            MenuStrip1.Items.Clear()

            ' add breadcrumbs
            Dim temp = msPath.Split(">"c)
            ' msPath is split on ">" into one menu item per segment; it must not be Nothing when
            ' this runs.
            If navigationBreadCrumbs.Count > 0 Then ' extra nav sequence needs to be dropped 
                Dim item As New ToolStripMenuItem("^", Nothing)
                MenuStrip1.Items.Add(item)
            End If

            Dim sItem As String = temp(0).Trim
            Dim ccMenuItem As New ToolStripMenuItem
            ccMenuItem.Text = sItem
            If temp.Count > 1 Then
                ccMenuItem.Text = ccMenuItem.Text + " >"
            End If

            ' Every segment but the last gets a trailing " >", so a path "A > B > C" becomes the
            ' items "A >", "B >" and "C".
            For crumbIndex = 0 To temp.Count - 1
                sItem = temp(crumbIndex).Trim
                If crumbIndex < temp.Count - 1 Then sItem = sItem + " >"
                Dim anItem As ToolStripItem = MenuStrip1.Items.Add(sItem)
                anItem.Overflow = ToolStripItemOverflow.AsNeeded
            Next

            Dim ti As ActiveTagInfo1

            ' Filter menus go after the path items, keeping the strip tail aligned with
            ' activeTags.
            If activeTags.Count > 0 Then
                Dim unfiltered As Boolean = True
                For Each ti In activeTags
                    Dim m As ToolStripMenuItem = MakeTagMenu(ti, MenuItemLimit)
                    Dim n = MenuStrip1.Items.Add(m)
                Next
            End If


            ' Clear removes the columns as well as the rows, so the single column is re-created
            ' with the path as its header.
            ChildListView.Clear()
            Dim col As New ColumnHeader
            col.Name = "name"
            col.Text = msPath
            ChildListView.Columns.Add(col)

            ChildListView.View = View.Details

            ChildListView.ShowItemToolTips = True

            ChildListView.Sorting = SortOrder.None

            Dim i As Integer = 0

            ' A non-negative parent id adds an ".." row first; the comparer keeps it at the top
            ' after sorting.
            If miParentId >= 0 Then
                ChildListView.Items.Add("..", "..", 0)
                ChildListView.Items(i).ToolTipText = Nothing
                i += 1
            End If


            Dim j As Integer
            ' Categories are keyed by their numeric id with image 0; IsNumeric on the key is how
            ' the rest of the control tells them from series.
            For j = 0 To miChildCategoryIds.Count - 1
                If FindSearchExpression(msChildCategoryDescriptions(j).ToLower, msLastSearchText.ToLower) Then
                    ChildListView.Items.Add(CStr(miChildCategoryIds(j)), msChildCategoryDescriptions(j), 0)
                    ChildListView.Items(i).ToolTipText = Nothing
                    i += 1
                End If
            Next
            ' Series are keyed by name with image 1 and show their description, with the name as
            ' tooltip; CopySelected relies on image 1 meaning series.
            For j = 0 To msChildSeriesNames.Count - 1
                ' If search contains special character, search using like.
                ' otherwise use the instring function

                If FindSearchExpression(msChildSeriesNames(j).ToLower, msLastSearchText.ToLower) Then
                    Dim isd As String = msChildSeriesDescriptions(j)
                    ChildListView.Items.Add(msChildSeriesNames(j), isd, 1)
                    ChildListView.Items(i).ToolTipText = msChildSeriesNames(j)
                    i += 1
                End If
            Next

            msCurrentSortOrder = "Description"
            ' The order has just been set to "Description", so preserveSeriesOrder is False and
            ' series sort by text like categories.
            ChildListView.ListViewItemSorter = New CategoryBrowserItemComparer(msCurrentSortOrder <> "Description")
            ChildListView.Sorting = SortOrder.Ascending
            ChildListView.Sort()
            ChildListView.Focus()

            Dim haveSelected As Boolean = False

            If Len(targetItem) > 0 Then
                Dim itemArray() As ListViewItem = ChildListView.Items.Find(targetItem, False)
                If (Not itemArray Is Nothing) And (itemArray.Count > 0) Then
                    itemArray(0).Selected = True
                    haveSelected = True
                    Dim index As Integer = ChildListView.SelectedIndices(0)
                    ' Items in the first 19 rows are simply scrolled into view; further down, the
                    ' view scrolls to eight rows past the target, clamped to the last row, so rows
                    ' below it show. For example, index 30 in a 35-row list gives 38, clamped to
                    ' 34.
                    If index < 19 Then
                        ChildListView.EnsureVisible(index)
                    Else
                        Dim targetIndex As Integer = index + 8
                        If targetIndex >= ChildListView.Items.Count Then
                            targetIndex = ChildListView.Items.Count - 1
                        End If
                        ChildListView.EnsureVisible(targetIndex)
                    End If
                End If
            End If

            ChildListView.Refresh()

            ' The column is reset to 100 pixels and then fitted to its widest row, so it shrinks
            ' as well as grows after a reload.
            ChildListView.AutoResizeColumns(ColumnHeaderAutoResizeStyle.None)
            ChildListView.Columns(0).Width = 100
            ChildListView.Columns(0).AutoResize(ColumnHeaderAutoResizeStyle.ColumnContent)


            ChildListView.ContextMenuStrip = ContextMenuStrip1
        Finally
            DecrementWait()
        End Try
    End Sub


    ''' <summary>
    ''' Queries the source with the current filters and search text, stores the results in the
    ''' cached fields, and refreshes the view. The request goes out under the "Most Popular" order,
    ''' as the two lines below always end with that value.
    ''' </summary>
    Public Sub LoadCategory(ByVal categoryId As Integer, Optional ByVal targetItem As String = Nothing)
        Dim previousCategoryId = miCurrentId
        msCurrentSortOrder = "Description"
        If msCurrentSortOrder = "Description" Then msCurrentSortOrder = "Most Popular"

        Try
            IncrementWait()
            Try
                Dim filterIds As String() = GetActiveTagIds()
                ' The ByRef arguments overwrite the parent, path and child fields in one call; the
                ' return value becomes the current id.
                miCurrentId = source.GetCategoryInfo(categoryId, filterIds, TagTextBox.Text, msCurrentSortOrder, _
                                                     miParentId, msDescription, msPath, miChildCategoryIds, _
                                                     msChildCategoryDescriptions, msChildSeriesNames, _
                                                     msChildSeriesDescriptions, Me)

            Catch ex As COMException
                ' On a COM failure the view is left as it was; the Finally still lowers the wait
                ' count.
                MsgBox("Error: " + ex.Message, MsgBoxStyle.Exclamation)
                Return
            End Try

            If miCurrentId = 500000000 Then ' search was reported empty
                TagTextBox.Text = ""
            End If

            ' For this return value nothing is redrawn and the requested id is stored as current
            ' instead. In every other case the search box is cleared before RefreshBrowser, so the
            ' refreshed list is unfiltered.
            If Not miCurrentId = 300000000 Then
                TagTextBox.Text = ""
                RefreshBrowser(targetItem, previousCategoryId)
                SearchAllBtn.Enabled = True
            Else
                miCurrentId = categoryId
            End If
        Finally
            DecrementWait()
        End Try
    End Sub


    Private lastClickButton As MouseButtons
    Private lastClickLocation As Point
    Private DragInitialized As Integer = 0  ' 0 =nothing down, 2 = initialized, 1 = activated

    ''' <summary>
    ''' Single-click navigation. Categories and ".." load at once; clicking a series only turns on
    ''' multi-select so several series can be chosen.
    ''' </summary>
    Private Sub ChildListView_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ChildListView.Click

        ' Acts when no press is being tracked, or when the last press was not the right button.
        If DragInitialized = 0 Or lastClickButton <> Windows.Forms.MouseButtons.Right Then
            If ChildListView.SelectedItems.Count > 0 Then
                Dim item As ListViewItem = ChildListView.SelectedItems(0)
                Select Case item.Name
                    Case ".." ' go up to the parent
                        ' check to see if the command came from Search
                        If MenuStrip1.Items.Item(0).Text.Contains("Search") Then
                            LoadCategory(500000000)

                        Else
                            ' Passing the current id as target reselects the child category the
                            ' user came up from.
                            LoadCategory(miParentId, miCurrentId)
                        End If

                    Case Else
                        If IsNumeric(item.Name) Then ' Subcategory
                            ChildListView.MultiSelect = False
                            ' The param bChangeFltrDlg = True does not call the selectdimension dlg
                            ' It selects the default value
                            source.ChangeFilterDimensionDlg(item.Name, True)
                            ' The numeric key string is converted to the Integer id parameter.
                            LoadCategory(item.Name)
                        Else ' series item
                            ChildListView.MultiSelect = True
                        End If

                End Select
            End If
        End If
    End Sub


    ''' <summary>
    ''' Double-click only acts on series: it hands the selection to the source and asks the host to
    ''' preview it. Categories, ".." and the placeholder rows do nothing here.
    ''' </summary>
    Private Sub ChildListView_DoubleClick(ByVal sender As Object, ByVal e As EventArgs) Handles ChildListView.DoubleClick
        If ChildListView.SelectedItems.Count = 0 Then Exit Sub
        Dim item As ListViewItem = ChildListView.SelectedItems(0)
        Select Case item.Name
            Case ".." ' go up to the parent
                Return
            Case "No indicators", "No topics"
                Return
            Case Else
                If IsNumeric(item.Name) Then ' subcategory
                Else
                    If PrepareCurrentSelection() Then
                        SendMessage(EViewsEdx.MessageId.PreviewSelected)
                    End If
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Raises BrowserEvent and returns whatever a handler put in the ByRef result, or Nothing when
    ''' no handler sets it.
    ''' </summary>
    Private Function SendMessage(ByVal commandId As EViewsEdx.MessageId, Optional ByVal commandArgs As Object = Nothing) As Object
        Dim result As Object = Nothing
        RaiseEvent BrowserEvent(commandId, commandArgs, result)
        Return result
    End Function


    ''' <summary>
    ''' Host-to-browser entry point. Only the Exit message has an effect, setting the shared closing
    ''' flag and pausing 100 ms; every message returns Nothing.
    ''' </summary>
    Public Function EViewsEvent(ByVal id As EViewsEdx.MessageId, ByVal commandArgs As Object) As Object Implements EViewsEdx.IDatabaseBrowser.EViewsEvent
        If id = EViewsEdx.MessageId.Exit Then
            Util.CategoryBrowserIsClosing = True
            Threading.Thread.Sleep(100)
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Only the first and last strip items react here: the first loads the parent, whether it is
    ''' "^" or the first path segment; the last opens the source's filter dialog for the current
    ''' category and then reloads.
    ''' </summary>
    Private Sub MenuStrip1_ItemClicked(ByVal sender As Object, ByVal e As System.Windows.Forms.ToolStripItemClickedEventArgs) Handles MenuStrip1.ItemClicked
        Dim item As ToolStripMenuItem = e.ClickedItem
        Dim itemIndex As Integer

        itemIndex = MenuStrip1.Items.IndexOf(item)
        If (itemIndex = 0) Then ' first item goes up to the parent
            LoadCategory(miParentId)
        ElseIf (itemIndex >= (MenuStrip1.Items.Count - 1)) Then ' if it is the last button
            source.ChangeFilterDimensionDlg(miCurrentId, False)
            LoadCategory(miCurrentId)
        End If

    End Sub

    ''' <summary>
    ''' Returns False when the tag is already active. Otherwise it either puts the tag into the
    ''' existing filter of its group or appends a new filter and menu at the strip tail.
    ''' </summary>
    Private Function AddActiveTag(ByVal tagId As String) As Boolean
        For Each ti As ActiveTagInfo1 In activeTags
            If ti.tagId = tagId Then Return False
        Next
        Dim groupId As String = source.GetTagGroupId(tagId)
        Dim groupLabel As String = source.GetTagGroupLabel(groupId)
        Dim foundGroup As Boolean = False
        Dim groupIndex As Integer = 0
        ' Tags of the "gen" group never share a filter; each one always gets a menu of its own.
        If (groupId <> "gen") Then
            Dim i As Integer
            For i = 0 To activeTags.Count - 1
                Dim ti As ActiveTagInfo1 = activeTags.Item(i)
                If (ti.tagGroupId = groupId) Then
                    foundGroup = True
                    Exit For
                End If
            Next
            ' When no group matches, i ends at activeTags.Count, but foundGroup stays False so the
            ' value goes unused.
            groupIndex = i
        End If
        If foundGroup Then
            ' groupIndex is the index in activeTags of the tag's group; the group's menu is found
            ' through the tail-of-strip rule above.
            Dim menuItem As ToolStripMenuItem = MenuStrip1.Items.Item(MenuStrip1.Items.Count - activeTags.Count + groupIndex)
            ' A "<" caption marks a blank or disabled filter, whose drop-down is left untouched.
            Dim suppressSiblings As Boolean = (Strings.Left(menuItem.Text, 1) = "<")
            Dim mi As String = UnmakeTagMenuText(menuItem.Text)
            menuItem.Text = MakeTagMenuText(tagId)
            If Not suppressSiblings Then
                Dim menuTag As String = StrConv(tagId, vbProperCase)
                Dim itemLow As Integer = 0
                ' Removes the new tag from the sibling list, searching only the entries above
                ' "More...".
                For Each subMenuItem As ToolStripMenuItem In menuItem.DropDownItems
                    If subMenuItem.Text = menuTag Then
                        menuItem.DropDownItems.Remove(subMenuItem)
                        Exit For
                    ElseIf (subMenuItem.Text = "More...") Then
                        Exit For
                    End If

                Next
                ' Finds the first entry not below the old caption, or the first with empty text,
                ' and inserts the old tag there, keeping the list in alphabetic order. For
                ' example, old "France" among "Chile", "Peru" goes before "Peru".
                For itemLow = 0 To menuItem.DropDownItems.Count - 1
                    Dim item1 As String = menuItem.DropDownItems.Item(itemLow).Text
                    If ((item1 >= mi) Or (Len(item1) = 0)) Then
                        Exit For
                    End If
                Next
                Dim itemN As New ToolStripMenuItem(mi, Nothing, AddressOf Me.TagMenu_SiblingClicked)
                menuItem.DropDownItems.Insert(itemLow, itemN)
            End If
            ' The filter entry takes the new id in lower case and loses any disabled value.
            Dim ti As ActiveTagInfo1 = activeTags.Item(groupIndex)
            ti.tagId = StrConv(tagId, vbLowerCase)
            ti.disabledTagId = Nothing
        Else
            ' A new filter is appended to both activeTags and the strip tail, keeping their
            ' indexes aligned.
            Dim ti As New ActiveTagInfo1
            ti.tagId = tagId
            ti.tagGroupId = groupId
            ti.tagLabel = groupLabel
            activeTags.Add(ti)
            Try
                IncrementWait()
                Dim menuItem As ToolStripMenuItem = MakeTagMenu(ti, MenuItemLimit)
                MenuStrip1.Items.Add(menuItem)
            Finally
                DecrementWait()
            End Try
        End If
        Return True
    End Function

    ''' <summary>
    ''' Makes sure a filter for group filterid exists. When none does, the first filter is dropped
    ''' through RemoveActiveTag and a blank one for filterid is added; filterid must not be Nothing,
    ''' as its Length is read.
    ''' </summary>
    Public Sub SetFilterDescription(ByVal filterid As String)
        Dim e As Boolean = False
        For Each ti As ActiveTagInfo1 In activeTags
            If Len(ti.tagGroupId) > 0 AndAlso ti.tagGroupId.Equals(filterid) Then
                e = True
            End If
        Next

        If Not e Then
            If activeTags.Count > 0 Then
                Dim top_ti As ActiveTagInfo1 = activeTags.Item(0)
                RemoveActiveTag(top_ti.tagGroupId)
            End If

            ' make blank filter (no parametes have been assigned yet)
            If filterid.Length > 0 Then
                ' A blank filter carries no tag id, so GetActiveTagIds skips it until a value is
                ' chosen.
                Dim tag = New ActiveTagInfo1
                tag.tagId = Nothing
                tag.tagGroupId = filterid
                tag.tagLabel = filterid
                activeTags.Add(tag)
                MenuStrip1.Items.Add(MakeTagMenu(tag, MenuItemLimit))
            End If
        End If

    End Sub

    ''' <summary>
    ''' Path text as last returned by the source, or Nothing before the first load.
    ''' </summary>
    Public Function GetCategoryPath() As String
        Return msPath
    End Function

    ''' <summary>
    ''' Adds a blank filter for the group whose label matches the clicked caption; nothing happens
    ''' when a filter with that label is already active.
    ''' </summary>
    Private Sub AddFilterMenuItem_Clicked(ByVal sender As Object, ByVal e As EventArgs)
        Dim item As ToolStripMenuItem = sender

        For Each existingTag As ActiveTagInfo1 In activeTags
            If existingTag.tagLabel = item.Text Then Return
        Next
        Dim filterid As String = Nothing

        ' The group id is found by matching labels, since the popup items carry only label text.
        Dim filterids As String() = source.GetTagGroupIds(True)
        For Each filterid In filterids
            Dim filterLabel As String = source.GetTagGroupLabel(filterid)
            If filterLabel = item.Text Then
                Exit For
            End If
        Next
        Dim ti As New ActiveTagInfo1
        ti.tagId = Nothing
        ti.tagGroupId = filterid
        ti.tagLabel = item.Text
        activeTags.Add(ti)

        MenuStrip1.Items.Add(MakeTagMenu(ti, MenuItemLimit))
    End Sub

    Private Sub AddFilterMenu_OtherClicked(ByVal sender As Object, ByVal e As EventArgs)
    End Sub

    ''' <summary>
    ''' Makes the clicked sibling the filter's value: the caption takes the sibling and the old
    ''' value goes back into the drop-down in sorted place, then the view reloads.
    ''' </summary>
    Private Sub TagMenu_SiblingClicked(ByVal sender As Object, ByVal e As EventArgs)
        ' Returns at once when lastTagClicked is not below activeTags.Count.
        If lastTagClicked >= activeTags.Count Then Return
        Dim item As ToolStripMenuItem = sender
        Dim menuItem As ToolStripMenuItem = MenuStrip1.Items.Item(MenuStrip1.Items.Count - activeTags.Count + lastTagClicked)
        Dim sibling As String = item.Text
        Dim suppressSiblings As Boolean = (Strings.Left(menuItem.Text, 1) = "<")
        Dim mi As String = UnmakeTagMenuText(menuItem.Text)
        menuItem.Text = MakeTagMenuText(sibling)
        If Not suppressSiblings Then
            ' For an active filter the chosen sibling leaves the list before the old value is
            ' inserted, so no value appears twice.
            menuItem.DropDownItems.Remove(item)
            Dim itemLow As Integer = 0
            For itemLow = 0 To menuItem.DropDownItems.Count - 1
                Dim item1 As String = menuItem.DropDownItems.Item(itemLow).Text
                If ((item1 >= mi) Or (Len(item1) = 0)) Then
                    Exit For
                End If
            Next
            Dim itemN As New ToolStripMenuItem(mi, Nothing, AddressOf Me.TagMenu_SiblingClicked)
            menuItem.DropDownItems.Insert(itemLow, itemN)
        End If
        ' The stored id is lower-cased because the caption holds it in proper case.
        Dim ti As ActiveTagInfo1 = activeTags.Item(lastTagClicked)
        ti.tagId = StrConv(sibling, vbLowerCase)
        ti.disabledTagId = Nothing
        RefreshViewForFilterChange()
    End Sub

    Private Sub TagMenu_MoreClicked(ByVal sender As Object, ByVal e As EventArgs)
    End Sub

    ''' <summary>
    ''' Turns off an active filter without removing it: its value returns to the sibling list, the
    ''' caption shows "&lt;Label&gt;", and the value moves to disabledTagId so GetActiveTagIds skips
    ''' it on the reload.
    ''' </summary>
    Private Sub TagMenu_DisableTagClicked(ByVal sender As Object, ByVal e As EventArgs)
        If lastTagClicked >= activeTags.Count Then Return
        Dim menuItem As ToolStripMenuItem = MenuStrip1.Items.Item(MenuStrip1.Items.Count - activeTags.Count + lastTagClicked)
        Dim suppressSiblings As Boolean = (Strings.Left(menuItem.Text, 1) = "<")
        Dim existingTagName As String = UnmakeTagMenuText(menuItem.Text)
        ' A filter that already shows "<" is blank or disabled, so there is nothing to turn off.
        If suppressSiblings Then Return
        Dim itemLow As Integer = 0
        For itemLow = 0 To menuItem.DropDownItems.Count - 1
            Dim item1 As String = menuItem.DropDownItems.Item(itemLow).Text
            If ((item1 >= existingTagName) Or (Len(item1) = 0)) Then
                Exit For
            End If
        Next
        Dim itemN As New ToolStripMenuItem(existingTagName, Nothing, AddressOf Me.TagMenu_SiblingClicked)
        menuItem.DropDownItems.Insert(itemLow, itemN)

        Dim ti As ActiveTagInfo1 = activeTags.Item(lastTagClicked)
        menuItem.Text = MakeTagGroupMenuText(ti.tagLabel)
        ti.disabledTagId = ti.tagId
        ti.tagId = Nothing
        RefreshViewForFilterChange()
    End Sub

    ''' <summary>
    ''' Removes the strip item captioned "&lt;tagId&gt;", then the first activeTags entry whose
    ''' group id matches tagId ignoring case; with no such caption nothing is removed.
    ''' </summary>
    Private Sub RemoveActiveTag(ByVal tagId As String)
        Dim haveGroup As Boolean = False
        Dim groupItem As ToolStripItem = Nothing
        For Each item As ToolStripItem In MenuStrip1.Items
            If item.Text = MakeTagGroupMenuText(tagId) Then
                haveGroup = True
                groupItem = item
                Exit For
            End If
        Next
        If haveGroup Then
            MenuStrip1.Items.Remove(groupItem)
            Dim i As Integer
            For i = 0 To activeTags.Count - 1
                Dim tag As ActiveTagInfo1 = activeTags.Item(i)
                If tag.tagGroupId.ToUpper = tagId.ToUpper Then
                    activeTags.RemoveAt(i)
                    Exit For
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Deletes the filter's menu and entry together, so the strip tail and activeTags stay aligned.
    ''' </summary>
    Private Sub TagMenu_DropTagClicked(ByVal sender As Object, ByVal e As EventArgs)
        If lastTagClicked >= activeTags.Count Then Return

        Dim menuItem As ToolStripMenuItem = MenuStrip1.Items.Item(MenuStrip1.Items.Count - activeTags.Count + lastTagClicked)
        Dim suppressSiblings As Boolean = (Strings.Left(menuItem.Text, 1) = "<")

        ' The index is worked out before RemoveAt on activeTags, since afterwards the same formula
        ' would point one item further.
        MenuStrip1.Items.RemoveAt(MenuStrip1.Items.Count - activeTags.Count + lastTagClicked)
        activeTags.RemoveAt(lastTagClicked)
        ' A blank or disabled filter sent no tag id, so dropping it cannot change the results and
        ' no reload is done.
        If Not suppressSiblings Then
            RefreshViewForFilterChange()
        End If
    End Sub

    ''' <summary>
    ''' Loads category 0 as the starting point of the tree.
    ''' </summary>
    Private Sub CategoriesMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs)
        LoadCategory(0)
    End Sub

    Private Sub SourcesMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs)

    End Sub
    Private Sub ReleasesMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs)
    End Sub

    Private Sub SeriesMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs)
    End Sub

    ''' <summary>
    ''' Records the button and start point of a press; state 2 lets the first movement beyond the
    ''' threshold start a drag.
    ''' </summary>
    Private Sub ChildListView_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles ChildListView.MouseDown
        lastClickButton = e.Button
        lastClickLocation = e.Location
        DragInitialized = 2
    End Sub

    ''' <summary>
    ''' Releasing ends tracking, so later movement cannot start a drag.
    ''' </summary>
    Private Sub ChildListView_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles ChildListView.MouseUp
        DragInitialized = 0
    End Sub

    ''' <summary>
    ''' Starts a drag once the pointer, with the left or right button held, moves 2 pixels or more
    ''' on either axis from the press point.
    ''' </summary>
    Private Sub ChildListView_MouseMove(ByVal sender As Object, ByVal e As MouseEventArgs) Handles ChildListView.MouseMove
        Dim minimumDragAmount As Integer = 2
        If (((e.Button = MouseButtons.Left) Or (e.Button = MouseButtons.Right)) And _
            ((Math.Abs(e.Location.X - lastClickLocation.X) >= minimumDragAmount) Or _
            (Math.Abs(e.Location.Y - lastClickLocation.Y) >= minimumDragAmount))) _
            AndAlso (DragInitialized = 2) Then
            ' State 1 ensures one press starts at most one drag.
            DragInitialized = 1
            If (ChildListView.SelectedItems.Count > 0) Then
                If PrepareCurrentSelection() Then
                    Dim id As EViewsEdx.MessageId
                    If (e.Button = MouseButtons.Left) Then
                        id = EViewsEdx.MessageId.DragSelected
                    Else
                        id = EViewsEdx.MessageId.DragSelectedAsLink
                    End If

                    ' Left drag asks for a plain selection, right drag for a link; the host's
                    ' reply must be a byte array, which goes to the drop target as a stream under
                    ' the custom format name.
                    Dim commandResult As Object = SendMessage(id)
                    If Not commandResult Is Nothing Then
                        Dim fileContent As Byte() = commandResult
                        Dim data As DataObject = New DataObject
                        data.SetData("EViewsEdxBrowserSelection", New IO.MemoryStream(fileContent))
                        ChildListView.DoDragDrop(data, DragDropEffects.Copy)
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns the keys of the selected series rows, leaving out numeric category keys and "..";
    ''' with no series selected the array has zero length.
    ''' </summary>
    Private Function GetSelectedSeriesIds() As String()
        Dim item As ListViewItem
        Dim count As Integer = 0
        For Each item In ChildListView.SelectedItems
            If item.Checked Then
            Else
                Dim watch As String = item.Name
                If (Not IsNumeric(watch)) And (Not (watch = "..")) Then
                    count += 1
                End If
            End If
        Next
        ' The size comes from the first pass, which leaves out checked rows; the filling pass
        ' below relies on the two passes counting alike.
        Dim result(count - 1) As String
        Dim arrName As String

        If count > 0 Then
            count = 0
            For Each item In ChildListView.SelectedItems
                arrName = item.Name
                If (Not IsNumeric(arrName)) And (Not (arrName = "..")) Then
                    result(count) = arrName
                    count += 1
                End If
            Next
        End If
        Return result
    End Function

    ''' <summary>
    ''' Hands the selected series and any suffixes to the source and returns True only when at least
    ''' one series was selected, so callers raise their message only then.
    ''' </summary>
    Private Function PrepareCurrentSelection(Optional ByVal suffixes As String() = Nothing) As Boolean
        Dim SelectedSeriesIds() As String = GetSelectedSeriesIds()

        If Not (SelectedSeriesIds Is Nothing) Then
            If SelectedSeriesIds.Count > 0 Then
                source.PrepareBrowserSelection(SelectedSeriesIds, suffixes)
            End If
        End If
        Return Not (SelectedSeriesIds Is Nothing) AndAlso SelectedSeriesIds.Count > 0

    End Function

    ''' <summary>
    ''' Enter opens the selection just as the context-menu Open item does.
    ''' </summary>
    Private Sub ChildListView_KeyUp(ByVal sender As Object, ByVal e As KeyEventArgs) Handles ChildListView.KeyUp
        If e.KeyCode = Keys.Enter Then
            OpenToolStripMenuItem_Click(sender, e)
        End If
    End Sub

    ''' <summary>
    ''' Opens the first selected row: ".." and categories navigate, series are prepared and
    ''' previewed through the host.
    ''' </summary>
    Private Sub OpenToolStripMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles OpenToolStripMenuItem.Click
        If ChildListView.SelectedItems.Count > 0 Then
            Dim item As ListViewItem = ChildListView.SelectedItems(0)
            Select Case item.Name
                Case ".." ' go up to the parent
                    ' restore selected child item that was drilled down to get
                    ' this parent from, so the user can "tab up down the levels"
                    LoadCategory(miParentId, miCurrentId)
                Case Else
                    If IsNumeric(item.Name) Then
                        LoadCategory(item.Name)
                    Else
                        If PrepareCurrentSelection() Then
                            SendMessage(EViewsEdx.MessageId.PreviewSelected)
                        End If
                    End If
            End Select
        End If
    End Sub

    Public Sub PrepareSuffixes(ByRef suffixes As String())

    End Sub

    ''' <summary>
    ''' Categories and ".." copy their shown text to the clipboard; series, which alone use image 1,
    ''' are prepared with the suffixes and copied by the host.
    ''' </summary>
    Public Sub CopySelected(Optional ByVal suffixes() As String = Nothing)
        If ChildListView.SelectedItems.Count > 0 Then
            Dim item As ListViewItem = ChildListView.SelectedItems(0)
            If item.ImageIndex <> 1 Then
                Clipboard.SetText(item.Text)
            Else
                If PrepareCurrentSelection(suffixes) Then
                    SendMessage(EViewsEdx.MessageId.CopySelected)
                End If
            End If
        End If
    End Sub

    Private Sub CopyToolStripMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles CopyToolStripMenuItem.Click
        CopySelected()
    End Sub

    ''' <summary>
    ''' One-shot timer: it turns itself off, then performs the first load of the startup category.
    ''' An AbortException is caught without a message.
    ''' </summary>
    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        Timer1.Enabled = False
        Try
            IncrementWait()
            LoadCategory(miCurrentId)
            ChildListView.Focus()
        Catch ex As AbortException
        Finally
            DecrementWait()
        End Try
    End Sub

    Private Sub RealTimePicker_ValueChanged(sender As System.Object, e As System.EventArgs)

    End Sub

    Private Sub ShowTagsToolStripMenuItem_Click(sender As System.Object, e As System.EventArgs)

    End Sub

    Private Sub ShowUpdatesToolStripMenuItem_Click(sender As System.Object, e As System.EventArgs)

    End Sub

    Private Sub CopyReleasesToolStripMenu_Click(sender As System.Object, e As System.EventArgs)

    End Sub

    Private Sub WBCountries_SelectedIndexChanged(sender As System.Object, e As System.EventArgs)

    End Sub

    ''' <summary>
    ''' Shows the search button as the default button while the search box has focus.
    ''' </summary>
    Private Sub TagTextBox_GotFocus(sender As System.Object, e As System.EventArgs) Handles TagTextBox.GotFocus
        SearchAllBtn.NotifyDefault(True)
    End Sub


    Private Sub TagTextBox_TextChanged(sender As System.Object, e As System.EventArgs) Handles TagTextBox.TextChanged
        Dim text As String = TagTextBox.Text
    End Sub

    ''' <summary>
    ''' Ctrl+V replaces the whole box with the clipboard text instead of inserting at the caret, and
    ''' the normal paste is suppressed.
    ''' </summary>
    Private Sub TagTextBox_KeyDown(sender As System.Object, e As System.Windows.Forms.KeyEventArgs) Handles TagTextBox.KeyDown
        If e.KeyCode = Keys.V And e.Control Then
            TagTextBox.Text = Clipboard.GetText()
            e.SuppressKeyPress = True
        End If
    End Sub

    ''' <summary>
    ''' Enter in the search box runs the same search as the search button.
    ''' </summary>
    Private Sub TagTextBox_KeyPress(sender As Object, e As System.Windows.Forms.KeyPressEventArgs) Handles TagTextBox.KeyPress
        If e.KeyChar = ControlChars.Cr Then
            SearchAllBtn_Click(sender, e)
        End If
    End Sub

    Private Sub Timer2_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer2.Tick
        Timer2.Enabled = False
    End Sub

    ''' <summary>
    ''' Reloads from the source so the changed filter set is applied, then returns focus to the
    ''' list.
    ''' </summary>
    Private Sub RefreshViewForFilterChange()
        RefreshView()
        ChildListView.Focus()
    End Sub

    Private Sub RefreshView()
        LoadCategory(miCurrentId)
    End Sub

    Private Sub JumpToCategoryToolStripMenuItem_Click(sender As System.Object, e As System.EventArgs)

    End Sub

    Private Sub JumpToReleaseToolStripMenuItem_Click(sender As System.Object, e As System.EventArgs)

    End Sub

    ''' <summary>
    ''' Opens the web link for the selected row. For a series the source is first asked for its
    ''' release id, which replaces the key; only a numeric id leads to a link lookup.
    ''' </summary>
    Private Sub OpenLinkToolStripMenuItem_Click(sender As System.Object, e As System.EventArgs) Handles OpenLinkToolStripMenuItem.Click
        If ChildListView.SelectedItems.Count > 0 Then
            Dim item As ListViewItem = ChildListView.SelectedItems(0)
            Dim id As String = item.Name
            Dim releaseId As Integer

            If Not IsNumeric(id) Then
                Try
                    IncrementWait()
                    If (source.GetSeriesRelease(id, releaseId)) Then
                        ' The Integer release id is stored into the String variable, so the
                        ' IsNumeric test below passes.
                        id = releaseId
                    End If
                Finally
                    DecrementWait()
                End Try
            End If

            If IsNumeric(id) Then
                Dim link As String

                Try
                    IncrementWait()
                    link = source.GetCategoryLink(id)
                Finally
                    DecrementWait()
                End Try

                If Not link Is Nothing Then

                    ' The link is handed to the shell, which opens it with the default handler for
                    ' its kind.
                    System.Diagnostics.Process.Start(link)
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Re-enables every context item each time the menu opens, and cancels the menu for a row shown
    ''' in gray.
    ''' </summary>
    Private Sub ContextMenuStrip1_Opening(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles ContextMenuStrip1.Opening
        If ChildListView.SelectedItems.Count > 0 Then
            Dim item As ListViewItem = ChildListView.SelectedItems(0)
            Dim watch As String = item.Name
            For Each itemx In ContextMenuStrip1.Items
                itemx.enabled = True
            Next
            If item.ForeColor = Color.Gray Then
                e.Cancel = True
                Return
            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds a popup with one item per filter group offered by GetTagGroupIds(True), captioned
    ''' with its label, plus "Other..."; with no ids the popup is empty.
    ''' </summary>
    Private Function MakeAddFilterMenu() As ContextMenuStrip
        Dim cm As New ContextMenuStrip
        Dim filterids As String() = source.GetTagGroupIds(True)
        If Not filterids Is Nothing Then
            For Each filterid In filterids
                Dim filterLabel As String = source.GetTagGroupLabel(filterid)
                cm.Items.Add(filterLabel, Nothing, AddressOf Me.AddFilterMenuItem_Clicked)
            Next
            Dim oMenuItem As ToolStripMenuItem = cm.Items.Add("Other...", Nothing, AddressOf Me.AddFilterMenu_OtherClicked)
        End If
        Return cm
    End Function


    Private Sub AddFilterButton_Click(sender As System.Object, e As System.EventArgs)

    End Sub

    Private lastAddFilterMenu As ContextMenuStrip = Nothing

    ''' <summary>
    ''' A right-click in the empty strip area past the last item opens the add-filter popup there.
    ''' </summary>
    Private Sub MenuStrip1_MouseClick(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles MenuStrip1.MouseClick
        If e.Button = Windows.Forms.MouseButtons.Right Then
            Dim count As Integer = MenuStrip1.Items.Count
            If count > 0 Then
                Dim item As ToolStripItem = MenuStrip1.Items.Item(count - 1)
                ' The limit is the right edge of the last item, in strip coordinates like the
                ' click location.
                Dim limit As Integer = item.Bounds.Location.X + item.Bounds.Size.Width
                If (e.Location.X > limit) Then
                    ' The previous popup is disposed before a new one is built, so at most one
                    ' exists at a time.
                    If Not lastAddFilterMenu Is Nothing Then lastAddFilterMenu.Dispose()
                    Dim cm As ContextMenuStrip = MakeAddFilterMenu()
                    lastAddFilterMenu = cm
                    Dim p As Point = e.Location
                    cm.Show(MenuStrip1.PointToScreen(p))
                End If
            End If
        End If
    End Sub


    ''' <summary>
    ''' Runs the page search, then returns focus to the search box for further typing.
    ''' </summary>
    Private Sub SearchAllBtn_Click(sender As System.Object, e As System.EventArgs) Handles SearchAllBtn.Click
        SearchPageBtn_Click(sender, e)
        TagTextBox.Focus()

    End Sub

    ''' <summary>
    ''' Filters the current list by the typed text without asking the source again; empty text
    ''' becomes "*", which shows everything.
    ''' </summary>
    Private Sub SearchPageBtn_Click(sender As System.Object, e As System.EventArgs) Handles SearchPageBtn.Click
        ChildListView.SelectedItems.Clear()
        Dim text As String = LCase(TagTextBox.Text)
        If text.Length = 0 Then text = "*"

        msLastSearchText = text

        ' No target and no previous id are given, so nothing is reselected after the refresh.
        RefreshBrowser(Nothing, -1)
    End Sub

    ''' <summary>
    ''' Any "*" turns the whole expression into a Like pattern, where "?", "#" and brackets also act
    ''' as wildcards; otherwise it is a plain substring test. For example, "gdp*" matches "gdp
    ''' growth", and "growth" matches it as a substring.
    ''' </summary>
    Public Function FindSearchExpression(ByVal name As String, ByVal searchExpression As String) As Boolean

        Dim result As Boolean = False
        Dim j As Long = InStr(searchExpression, "*")

        If j > 0 Then
            result = (name Like searchExpression)
        ElseIf InStr(name, searchExpression) > 0 Then
            result = True
        End If
        Return result
    End Function

    ''' <summary>
    ''' Adds every row from the start point on whose lower-cased text matches the search text, by
    ''' the same rules as FindSearchExpression, to the selection. It then returns the key and text
    ''' of all selected rows except "..".
    ''' </summary>
    Public Function SearchItmesOnList() As Collections.Hashtable
        Dim text As String = LCase(TagTextBox.Text)
        Dim SelectedItemsNumber As Integer = 0
        Dim startItem As Integer = 0
        Dim listItem As ListViewItem = Nothing

        ' When the only selected row's text equals the search text, matching starts just after it.
        If (ChildListView.SelectedItems.Count = 1) AndAlso ChildListView.SelectedItems(0).Text = text Then
            startItem = ChildListView.SelectedIndices(0) + 1
        End If

        ' single item search
        Dim FoundItem As String
        Dim result As Boolean = False
        If startItem < ChildListView.Items.Count Then
            ' Matches are added to the existing selection rather than replacing it.
            Do
                listItem = ChildListView.Items(startItem)
                FoundItem = LCase(listItem.Text)
                Dim j As Long = InStr(text, "*")
                result = False
                If j > 0 Then
                    result = (FoundItem Like text)
                ElseIf InStr(FoundItem, text) > 0 Then
                    result = True
                End If

                If result Then
                    listItem.Selected = True
                    ChildListView.Select()
                    SelectedItemsNumber += 1
                End If
                startItem = listItem.Index + 1
            Loop Until startItem >= ChildListView.Items.Count
        End If
        If SelectedItemsNumber = 0 Then
            MsgBox("Search text not found on the page.")
        End If
        ' hash
        Dim itemList As New Collections.Hashtable
        ' The table is built from the whole selection, so rows selected before the search are
        ' included too.
        If SelectedItemsNumber > 0 Then
            SelectedItemsNumber = 0
            For Each listItem In ChildListView.SelectedItems
                Dim temp As String = listItem.Name
                If Not temp = ".." Then
                    itemList.Add(temp, listItem.Text)
                    SelectedItemsNumber += 1
                End If
            Next
        End If
        Return itemList
    End Function

    ''' <summary>
    ''' Creates the find dialog once and shows it owned by this control; while it is open, a further
    ''' click only brings it to the front.
    ''' </summary>
    Private Sub FindToolStripMenuItem1_Click(sender As System.Object, e As EventArgs) Handles FindToolStripMenuItem1.Click
        ' Call a form like FindReplace but with just the Find functions.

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

    ''' <summary>
    ''' Dropping the reference lets the next Find click create a fresh dialog.
    ''' </summary>
    Private Sub ctrlFindReplace_DialogTerminate() Handles ctrlFindReplace.DialogTerminate
        ctrlFindReplace = Nothing
    End Sub

    ''' <summary>
    ''' The search runs only when a list view has focus in this control.
    ''' </summary>
    Private Sub ctrlFindReplace_FindNextClick() Handles ctrlFindReplace.FindNextClick
        Dim temp1 As Control = Me.ActiveControl
        If TypeOf (temp1) Is ListView Then

            Dim listViewControl As ListView = temp1
            ctrlFindReplace.FindString(listViewControl)

        End If

    End Sub

    Private Sub ctrlFindReplace_SearchFailed(eventArguments As FindReplace.FindReplaceEventArgs) Handles ctrlFindReplace.SearchFailed
        MsgBox("Not found", MsgBoxStyle.Information, "Find")
    End Sub


    Private Sub ChildListView_KeyDown(sender As Object, e As KeyEventArgs) Handles ChildListView.KeyDown
        If e.KeyCode = Keys.F AndAlso e.Modifiers = Keys.Control Then
            MsgBox("CTRL + F Pressed !")
        End If
    End Sub

End Class

' User create class for list view sort
Partial Public Class CategoryBrowserControl
    ''' <summary>
    ''' Orders list rows for sorting: ".." first, then categories by text ignoring case, then
    ''' series.
    ''' </summary>
    Public Class CategoryBrowserItemComparer
        Implements IComparer
        ''' <summary>
        ''' Holds the Boolean passed in; when True, series keep their current relative order instead
        ''' of sorting by text.
        ''' </summary>
        Public preserveSeriesOrder As Object
        Public Sub New(ByVal _preserveSeriesOrder As Boolean)
            preserveSeriesOrder = _preserveSeriesOrder
        End Sub
        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer _
                Implements System.Collections.IComparer.Compare
            Dim item1 As ListViewItem = x
            Dim item2 As ListViewItem = y

            If (item1.Name = "..") Then Return -1
            If (item2.Name = "..") Then Return 1

            ' IsNumeric on the key marks a category row, so two categories compare by shown text.
            If (IsNumeric(item1.Name) And IsNumeric(item2.Name)) Then
                Return StrComp(item1.Text, item2.Text, vbTextCompare)
            End If

            If (IsNumeric(item1.Name) And Not IsNumeric(item2.Name)) Then Return -1 ' item1 < item2
            If (IsNumeric(item2.Name) And Not IsNumeric(item1.Name)) Then Return 1 ' item1 > item2

            ' otherwise keep series order as given
            If preserveSeriesOrder Then
                If (item1.Index < item2.Index) Then Return -1
                If (item1.Index > item2.Index) Then Return 1
                Return 0
            Else
                ' With series order not preserved, series also sort by text ignoring case, as
                ' RefreshBrowser always sets up.
                Return StrComp(item1.Text, item2.Text, vbTextCompare)
            End If
        End Function
    End Class
End Class
