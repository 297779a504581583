Imports System.ComponentModel
Imports System.IO
Imports System.Runtime.InteropServices
Imports EViewsEdx

''' <summary>
''' Category Browser Control
''' </summary>
<ComVisible(True)> _
<ComSourceInterfaces(GetType(EViewsEdxNet.IDatabaseBrowserEvents))> _
<ClassInterface(ClassInterfaceType.None)> _
Partial Public Class CategoryBrowserControl
    Inherits UserControl
    Implements EViewsEdx.IDatabaseBrowser

#Region "Declarations"

    ''' <summary>
    ''' Represents a breadcrumb
    ''' </summary>
    Private Class BreadCrumb
        ''' <summary>
        ''' Restored by pickupBreadCrumb. selectedItemName is reselected by item name after the
        ''' load.
        ''' </summary>
        Public categoryId As Integer
        Public searchText As String
        Public selectedItemName As String
    End Class

    ''' <summary>
    ''' Caches data for display in context menu
    ''' </summary>
    Private Class ActiveTagInfo
        Public tagId As String   ' if empty implies disabled; tag need not be in current tag group
        Public tagGroupId As String    ' "gen" if tagId is a tag group label
        Public tagLabel As String
        Public disabledTagId As String  ' info allowing restoration of a selected tag string if disabled
    End Class

    ''' <summary>
    ''' Comparer for CategoryBrowser ListViewItems
    ''' </summary>
    Public Class CategoryBrowserItemComparer
        Implements IComparer
        ''' <summary>
        ''' True for every sort order except "Description" (see RefreshBrowser).
        ''' </summary>
        Public preserveSeriesOrder As Object

        ''' <summary>
        ''' Enables ListViewItem sorting where category items precede sort on item.text
        ''' Series are sorted first by the listview category and possible by series release order
        ''' </summary>
        ''' <param name="_preserveSeriesOrder">If true, series are sorted by native order.
        ''' If false series are sorted as categories are and always follow the categories</param>
        Sub New(ByVal _preserveSeriesOrder As Boolean)
            preserveSeriesOrder = _preserveSeriesOrder
        End Sub

        ''' <summary>
        ''' ".." always sorts first. Items with numeric names (categories) come before non-numeric
        ''' ones (series). A series whose name parses as a number would be treated as a category
        ''' here and everywhere else IsNumeric is used.
        ''' </summary>
        Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements System.Collections.IComparer.Compare
            Dim x1 As ListViewItem = CType(x, ListViewItem)
            Dim y1 As ListViewItem = CType(y, ListViewItem)

            If x1.Name = ".." Then
                Return -1
            End If

            If y1.Name = ".." Then
                Return 1
            End If

            If IsNumeric(x1.Name) And IsNumeric(y1.Name) Then
                Return StrComp(x1.Text, y1.Text, CompareMethod.Text)
            End If

            If IsNumeric(x1.Name) And IsNumeric(y1.Name) = False Then
                Return -1
            End If

            If IsNumeric(y1.Name) And IsNumeric(x1.Name) = False Then
                Return 1
            End If

            ' Keeps series in their Index order, which is the order the source supplied them while
            ' Sorting was None.
            If preserveSeriesOrder Then
                If x1.Index < y1.Index Then
                    Return -1
                ElseIf x1.Index > y1.Index Then
                    Return 1
                Else
                    Return 0
                End If
            Else
                Return StrComp(x1.Text, y1.Text, CompareMethod.Text)
            End If

        End Function
    End Class


    ''' <summary>
    ''' Defines methods that must be provided by container that supports the browser control
    ''' </summary>
    Public Interface ICategorySource

        ''' <summary>
        ''' Retrieves information for one fred or fred path category
        ''' </summary>
        ''' <param name="categoryId">The "current" category</param>
        ''' <param name="filterTags">A list of tag id's to be used as filters</param>
        ''' <param name="searchText">A search string to be used to further screen category contents</param>
        ''' <param name="sortOrder">Description, recent, popularity, etc...</param>
        ''' <param name="parentId">The parent category ID for the requested category 
        ''' </param>
        ''' <param name="description">Composite description of the category group</param>
        ''' <param name="categoryPath">The path of descriptions from the root to category parentId</param>
        ''' <param name="childIds">Ids of child categories</param>
        ''' <param name="childDescriptions">Category descriptions of the child categories</param>
        ''' <param name="childSeriesNames">Names (mnemonics) of the (filter-qualified) child series</param>
        ''' <param name="childSeriesDescriptions">Series descriptions of the (filter-qualified) child series</param>
        Function GetCategoryInfo(ByVal categoryId As Integer, ByVal filterTags() As String, ByVal searchText As String, ByVal sortOrder As String _
                                    , ByRef parentId As Integer, ByRef description As String, ByRef categoryPath As String, ByRef childIds As Integer(), ByRef childDescriptions As String(), ByRef childSeriesNames As String(), ByRef childSeriesDescriptions As String()) As Integer

        ''' <summary>
        ''' Called by sample browser control when it becomes visible
        ''' </summary>
        Sub FlushChildSeries()

        ''' <summary>
        ''' Happens when the enter key is pressed in the Search For Text Box.
        ''' </summary>
        ''' <param name="categoryId">The database category ID</param>
        ''' <param name="parentId">The parent's category ID</param>
        ''' <returns>The description of the requested category</returns>
        Function GetCategoryDescription(ByVal categoryId As Integer, ByRef parentId As Integer) As String
        ''' <summary>
        ''' As a "request for a web page containing the data for the requested category.
        ''' Browser may construct its own url from category id or call this method for url.
        ''' </summary>
        Function GetCategoryLink(ByVal categoryId As Integer) As String
        ''' <summary>
        ''' When a category with a date in parentheses is selected
        ''' </summary>
        ''' <param name="categoryId">The category ID of the category with a releases</param>
        ''' <param name="updates">An alphabetically sorted list release dates as Date Strings. The first matches the days in list view if available.</param>
        ''' <returns>false if not available or no releases</returns>
        Function GetCategoryUpdateInfo(ByVal categoryId As Integer, ByRef updates() As String) As Boolean
        ''' <summary>
        ''' Filter my list of categories by tags
        ''' </summary>
        ''' <param name="activeTags">Active filter tags</param>
        ''' <param name="tagIds">Tag Ids or "keywords", or "categories" if any container not satisfied</param>
        Function GetCategoryTags(ByVal categoryId As Integer, ByVal activeTags() As String _
                                        , ByRef tagIds As ArrayList) As Boolean

        ''' <summary>
        ''' Special case when clicking on a release date of an update.  Will
        ''' list back the matching release ids and release names for a given seriesid
        ''' and date.
        ''' </summary>
        ''' <param name="seriesId">The series id to look for</param>
        ''' <param name="updates">The available release dates</param>
        ''' <exception cref="ArgumentNullException"></exception>
        ''' <exception cref="System.Runtime.InteropServices.COMException"></exception>
        Function GetSeriesUpdateInfo(ByVal seriesId As String, ByRef updates() As String) As Boolean
        ''' <summary>
        ''' Retrieves the release ids and release names which list
        ''' back the requested series by it's series id and date. 
        ''' </summary>
        ''' <param name="seriesId">The series id</param>
        ''' <returns>Category Ids and Category Names</returns>
        ''' <exception cref="System.Runtime.InteropServices.COMException"></exception>
        Function GetSeriesCategories(ByVal seriesid As String, ByRef categoryIds As ArrayList) As Boolean
        ''' <summary>
        ''' Retrieves the release info for the series
        ''' Presently comes from the MD which uses the most recent release of the series
        ''' </summary>
        ''' <param name="seriesId">The mnemonic of a datasource</param>
        ''' <param name="releaseId">The release id</param>
        ''' <returns>True if we have info for this series, false otherwise</returns>
        Function GetSeriesRelease(ByVal seriesid As String, ByRef releaseId As Integer) As Boolean

        ''' <summary>
        ''' Retrieves the tags corresponding to a series
        ''' </summary>
        ''' <param name="seriesId">The series to be evaluated.  Must be of the form mnemonic@db or 'mnemonic' with 'from' dbConnections filter.</param>
        ''' <returns>database references, if any, matching the seriesName mnemonic</returns>
        ''' <exception cref="ArgumentNullException"></exception>
        ''' <exception cref="System.Runtime.InteropServices.COMException"></exception>
        Function GetSeriesTags(ByVal seriesId As String, ByRef tagIds As ArrayList) As Boolean

        ''' <summary>
        ''' Given a tag id, lists the description
        ''' </summary>
        ''' <returns>The tag description or null if tagid is not found</returns>
        Function GetTagDescription(ByVal tagid As String) As String

        ''' <summary>
        ''' Used to display tag sets with a common kind attribute
        ''' </summary>
        ''' <param name="tagid">A category tag id</param>
        ''' <returns>The tag group id of category containing the tag</returns>
        Function GetTagGroupId(ByVal tagid As String) As String

        ''' <summary>
        ''' Returns the valid tag group ids
        ''' </summary>
        ''' <param name="forAddFilter">Ids suitable for use by an add filter app</param>
        ''' <returns>An array of tag group ids</returns>
        Function GetTagGroupIds(ByVal forAddFilter As Boolean) As String()

        ''' <summary>
        ''' Retrieves the label for a tag group
        ''' </summary>
        ''' <param name="tagGroupId">the id of the tag group</param>
        ''' <returns>the label for the tag group</returns>     
        Function GetTagGroupLabel(ByVal tagGroupId As String) As String

        ''' <summary>
        ''' Lists the tag members of a tag group
        ''' </summary>
        ''' <param name="tagGroupId">The tag group id</param>
        ''' <param name="itemLimit">The maximum allowed members</param>
        ''' <param name="limitExceeded">Indicates itemlimit is insufficient to return all tag group members</param>
        ''' <param name="requiredItem">A member of the tag group that the array must contain</param>
        ''' <returns>An array of tag members</returns>
        Function GetTagGroupContents(ByVal tagGroupId As String, ByVal itemLimit As Integer _
                                        , ByRef limitExceeded As Boolean, ByVal requiredItem As String) As String()

        ''' <summary>
        ''' List the other tags in the indicated tag's tag group
        ''' </summary>
        ''' <param name="tagId">The tag group category</param>
        ''' <param name="tagGroupId">The tag group</param>
        ''' <param name="itemLimit">The maximum allowed siblings</param>
        ''' <param name="limitExceeded"> indicates that "tagId" was not found in the tag group</param>
        ''' <param name="requiredItem">Exception thrown if the required item is not found in the array</param>
        ''' <returns>names of the other tags in the tag group</returns>
        Function GetTagSiblings(ByVal tagId As String, ByRef tagGroupId As String, ByVal itemLimit As Integer _
                                        , ByRef limitExceeded As Boolean, ByVal requiredItem As String) As String()

        ''' <summary>
        ''' The initial category to be browsed  
        ''' </summary>
        ''' <remarks>The category displayed first time the category user control becomes visible.</remarks>
        Sub SaveStartupCategory(ByVal categoryId As Integer)
        ''' <summary>
        ''' Records the effective date across browser invocations during a session
        ''' </summary>
        Sub SaveRealtime(ByVal realtime As DateTime)

        ''' <summary>
        ''' Keep track of existing filter search text
        ''' </summary>
        ''' <param name="realtime">search filter text</param>
        Sub SaveSearchText(ByVal realtime As String)

        ''' <summary>
        ''' The first step in series selection in the browser
        ''' </summary>
        ''' <param name="selectedSeriesNames">Usually this contains a series id</param>
        Sub PrepareBrowserSelection(ByVal selectedSeriesNames() As String, Optional ByVal suffix() As String = Nothing)

        ''' <summary>
        ''' Go download the category contents asynchronously
        ''' </summary>
        Sub DownloadCategoryContent(ByVal categoryId As Integer)
        ''' <summary>
        ''' First step in adjusting frame location when a category is selected from the link dropdown.
        ''' </summary>
        Sub PrepareJump(ByVal categoryId As Integer)


    End Interface

#End Region '  Declarations 


    ' Event to communicate with the Host
    Public Event BrowserEvent(ByVal commandId As EViewsEdx.MessageId, ByVal commandArgs As Object, ByRef Result As Object)

    ''' <summary>
    ''' Maximum number of siblings listed in a tag dropdown before "More..." is added.
    ''' </summary>
    Const MenuItemLimit As Integer = 25

    Private source As ICategorySource = Nothing
    Private sourceSupportsDownloads As Object = False

    ' cached data to support the display of the current category
    Private currentId As Integer = -1
    Private parentId As Integer = -1
    Private rootId As Integer = -1
    Private description As String = Nothing
    Private path As String = Nothing
    ''' <summary>
    ''' childCategoryIds and childCategoryDescriptions are parallel arrays, as are childSeriesNames
    ''' and childSeriesDescriptions. RefreshBrowser indexes each pair with the same i.
    ''' </summary>
    Private childCategoryIds As Integer() = Nothing
    Private childCategoryDescriptions As String() = Nothing
    Private childSeriesNames As String() = Nothing
    Private childSeriesDescriptions As String() = Nothing
    Private currentSortOrder As String

    ' available breadcrumbs.  In the present design, there is one for each last menu item selected
    Private activeTags As ArrayList
    ''' <summary>
    ''' Zero-based index into activeTags, recorded when a tag menu in MenuStrip1 is clicked. The
    ''' dropdown handlers find their menu item at Items.Count - activeTags.Count + lastTagClicked.
    ''' This relies on the tag menus being the last activeTags.Count items of MenuStrip1, in the
    ''' same order as activeTags.
    ''' </summary>
    Private lastTagClicked As Integer = -1
    Private navigationBreadCrumbs As ArrayList = Nothing

    ' Selection preliminaries for active Menu items
    Private lastClickButton As MouseButtons
    Private lastClickLocation As Point

    ' flag set by mouse down action
    ' used to avoid fire up control selection prematurely
    Private DragInitialized As Integer = 0


    ' Adds a breadcrumb to the existing stack
    Sub dropBreadCrumb()
        ' Pushed before a jump so that "^" returns to this category, search text and selected
        ' item.
        Dim crumb As New BreadCrumb
        crumb.categoryId = currentId
        crumb.searchText = TagTextBox.Text

        If ChildListView.SelectedItems.Count > 0 Then
            crumb.selectedItemName = ChildListView.SelectedItems.Item(0).Name
        End If

        navigationBreadCrumbs.Add(crumb)
    End Sub

    ' Retrieves the last dropped bread crumb and makes browser enter the item it points to
    Sub pickupBreadCrumb()
        ' With an empty stack this does nothing. The crumb is popped before LoadCategory, which
        ' never pushes.
        If navigationBreadCrumbs.Count > 0 Then
            Dim crumb As BreadCrumb = navigationBreadCrumbs.Item(navigationBreadCrumbs.Count - 1)
            navigationBreadCrumbs.RemoveAt(navigationBreadCrumbs.Count - 1)
            ' Assigning Text raises TextChanged when the value differs. That starts Timer2, which
            ' reloads again one second later. LoadCategory runs after this line so GetCategoryInfo
            ' sees the restored search text.
            TagTextBox.Text = crumb.searchText
            LoadCategory(crumb.categoryId, crumb.selectedItemName)
        End If
    End Sub

    ''' <summary>
    ''' Create an instance of the CategoryBrowserControl being provided the CategoryDataProvider
    ''' </summary>
    ''' <param name="dataSource"></param>
    Public Sub New(ByVal dataSource As ICategorySource, Optional ByVal startupCategory As Integer = -1 _
                        , Optional ByVal enableDownloads As Boolean = False)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        source = dataSource
        ' With the default of -1, the first GetCategoryInfo call receives -1 and the source picks
        ' the category.
        currentId = startupCategory
        sourceSupportsDownloads = enableDownloads


        navigationBreadCrumbs = New ArrayList
        ' A future as-of date cannot be picked. With Value at Today, PrepareCurrentSelection adds
        ' no date suffix until the user changes it.
        RealTimePicker.MaxDate = Today
        RealTimePicker.Value = Today
        activeTags = New ArrayList

    End Sub

    Private Sub CategoryBrowserControl_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load
        ' This first load runs while SortOrderCombo is still empty. Setting its text below raises
        ' SelectedIndexChanged, which reloads with "Most Popular".
        LoadCategory(currentId)
        SendMessage(EViewsEdx.MessageId.HideDbWin, Nothing)
        ' One-shot: Timer1_Tick disables itself and moves focus to the list after Load returns.
        Timer1.Enabled = True
        RealTimePicker.Format = DateTimePickerFormat.Short

        SortOrderCombo.Text = "Most Popular"
    End Sub

    '
    ' Persist category changes outside of the control
    '
    Private Sub CategoryBrowserControl_VisibleChanged(sender As Object, e As EventArgs) Handles Me.VisibleChanged
        ' Runs on both show and hide, so the source always holds the category last displayed.
        source.SaveStartupCategory(currentId)
    End Sub

    ' Checks search words agains item text (case insensitive)
    Private Function MatchesSearchText(ByVal text As String, ByVal wordList As String) As Boolean

        If Len(wordList) > 0 Then
            Dim searchText As String = StrConv(text, vbUpperCase)
            Dim searchLen As Integer = Len(searchText)
            Dim searchParams As String = StrConv(wordList, vbUpperCase)
            Dim searchWords() As String
            searchWords = searchParams.Split(" "c)

            For Each word As String In searchWords
                ' make sure text contains search word
                Dim matchPos As Integer = searchText.IndexOf(word)
                If matchPos < 0 Then Return False

                ' make sure the text is either at the beginning or end of text
                '  or followed immediately by a space
                Dim wordLen As Integer = Len(word)
                If matchPos + wordLen < searchLen Then
                    If searchText(matchPos + wordLen) <> " "c Then
                        Return False
                    End If
                End If
            Next
        End If

        Return True

    End Function

    ' Converts tag id into appropriate menu text
    Private Function MakeTagMenuText(ByVal tagId As String) As String
        ' For example, "gdp" becomes "#Gdp". RemoveActiveTag finds a tag's menu by this exact
        ' text.
        Return "#" & StrConv(tagId, vbProperCase)
    End Function

    ' Returns the tag string from the menu text
    Private Function UnmakeTagMenuText(ByVal tagMenuText As String) As String
        ' Strips the first character, "#" or "<". The result keeps the proper-case form, so it is
        ' not the stored lowercase id. For example, "#Gdp" becomes "Gdp".
        Return Mid(tagMenuText, 2)
    End Function

    ' Returns the menu text for a tag not yet specified.
    Private Function MakeTagGroupMenuText(ByVal tagGroupLabel As String) As String
        ' For example, label "country" gives "<Country>". The leading "<" is how the handlers
        ' recognise an unset or disabled filter.
        Return "<" & StrConv(tagGroupLabel, vbProperCase) & ">"
    End Function

    ' Creates the drop down menu that appears for a tag search string in the menu strip
    Private Function MakeTagMenu(ByVal taginfo As ActiveTagInfo, ByVal itemLimit As Integer) As ToolStripMenuItem
        Dim tagMenu As New ToolStripMenuItem

        If Len(taginfo.tagId) > 0 Then
            tagMenu.Text = MakeTagMenuText(taginfo.tagId)
        Else
            tagMenu.Text = MakeTagGroupMenuText(taginfo.tagLabel)
        End If

        If taginfo.tagGroupId <> "gen" Then
            Dim limitExceeded As Boolean = False
            ' disabledTagId is passed as the required item, so a disabled tag stays offered even
            ' when it falls beyond itemLimit.
            Dim tags() As String = source.GetTagGroupContents(taginfo.tagGroupId, itemLimit, limitExceeded, taginfo.disabledTagId)

            For Each tag As String In tags
                If tag <> taginfo.tagId Then
                    Dim tagSibling As String = StrConv(tag, vbProperCase)
                    Dim item As ToolStripItem = tagMenu.DropDownItems.Add(tagSibling, Nothing, New EventHandler(AddressOf TagMenu_SiblingClicked))
                    item.ToolTipText = source.GetTagDescription(tag)
                End If
            Next

            If limitExceeded Then
                tagMenu.DropDownItems.Add("More...", Nothing, New EventHandler(AddressOf TagMenu_MoreClicked))
            End If
        Else
            ' Keyword filters have no sibling list. Once disabled, only the disabled keyword is
            ' offered back.
            If Len(taginfo.tagId) = 0 And Len(taginfo.disabledTagId) > 0 Then
                Dim tagSibling As String = StrConv(taginfo.disabledTagId, vbProperCase)
                Dim item As ToolStripItem = tagMenu.DropDownItems.Add(tagSibling, Nothing, New EventHandler(AddressOf TagMenu_SiblingClicked))
                item.ToolTipText = source.GetTagDescription(taginfo.disabledTagId)
            End If
        End If

        If tagMenu.DropDownItems.Count > 0 Then
            ' Adding an item with the text "-" creates a separator, whose Text is empty. The
            ' alphabetical insertion loops stop at the first empty text, so returned siblings land
            ' above the separator.
            tagMenu.DropDownItems.Add("-", Nothing, Nothing)
        End If

        ' Disable and Remove are always the last two dropdown items.
        tagMenu.DropDownItems.Add("Disable filter", Nothing, New EventHandler(AddressOf TagMenu_DisableTagClicked))
        tagMenu.DropDownItems.Add("Remove filter", Nothing, New EventHandler(AddressOf TagMenu_DropTagClicked))

        Return tagMenu
    End Function

    ''' <summary>
    ''' Returns the list of active tag id's on which to filter the list.
    ''' suitable for use on get category info.
    ''' </summary>
    ''' <remarks>If more than one tag for a tag group is active, the only one is used reqardless thru the menu navigation</remarks>
    Public Function GetActiveTagIds() As String()

        ' count the number of actual tags
        Dim tagCount As Integer = 0
        ' Entries with an empty tagId (unset or disabled filters) are left out of the filter list.
        For Each taginfo As ActiveTagInfo In activeTags
            If Len(taginfo.tagId) > 0 Then tagCount = tagCount + 1
        Next

        ' With no active tags this declares an array of length zero, not Nothing, so callers can
        ' pass it on without a check.
        Dim tagIds(tagCount - 1) As String

        tagCount = 0
        For Each taginfo As ActiveTagInfo In activeTags
            If Len(taginfo.tagId) > 0 Then
                tagIds(tagCount) = taginfo.tagId
                tagCount = tagCount + 1
            End If
        Next

        Return tagIds
    End Function

    ''' <summary>
    '''  Update the display of the listview items 
    ''' </summary>
    Public Sub RefreshBrowser(Optional ByVal targetItem As String = Nothing, Optional ByVal previousCategoryId As Integer = -1)
        ' The menu bar is rebuilt in this order: "^" at index 0 only when breadcrumbs exist, then
        ' one item per path segment, then one tag menu per activeTags entry.
        ' MenuStrip1_ItemClicked and the tag handlers index into this layout.
        MenuStrip1.CanOverflow = True
        MenuStrip1.LayoutStyle = ToolStripLayoutStyle.Flow

        ' clear out all previously stacked menu items
        MenuStrip1.Items.Clear()
        Dim pathName As String = path
        ' path must be set by a successful LoadCategory first; Nothing here throws. For example,
        ' "A > B > C" becomes items "A >", "B >" and "C".
        Dim pathNames() As String = pathName.Split(">"c)

        If navigationBreadCrumbs.Count > 0 Then
            Dim backMenuItem As New ToolStripMenuItem("^", Nothing)
            MenuStrip1.Items.Add(backMenuItem)
        End If

        ' the first path item must not overflow to the next line
        ' repopulate the menu bar with the current category path
        ' don't put a line feed at the end of one
        Dim rootPathName As String = pathNames(0).Trim
        Dim rootMenu As New ToolStripMenuItem
        rootMenu.Text = rootPathName
        If pathNames.Count > 1 Then rootMenu.Text = rootMenu.Text & " >"

        For i As Integer = 0 To pathNames.Count - 1
            Dim itemName As String = pathNames(i).Trim
            If i < pathNames.Count - 1 Then itemName = itemName & " >"

            Dim resendMenuItem As ToolStripItem = MenuStrip1.Items.Add(itemName)
            resendMenuItem.Overflow = ToolStripItemOverflow.AsNeeded
        Next

        ' append the active search and filter target tags on the end of the category path
        If activeTags.Count > 0 Then
            Dim leadingMember As Boolean = True

            For Each taginfo As ActiveTagInfo In activeTags
                Dim tagmenu As ToolStripMenuItem = MakeTagMenu(taginfo, MenuItemLimit)
                Dim tagMenuIndex As Integer = MenuStrip1.Items.Add(tagmenu)
            Next
        End If

        ' load the current filtered children of the current category
        ' determine if any finds names match the target item to be highlighted

        ' populate the list view with the child categories
        ChildListView.Clear()
        Dim nameColumn As New ColumnHeader
        nameColumn.Name = "name"
        nameColumn.Text = path
        ChildListView.Columns.Add(nameColumn)
        ChildListView.View = View.Details


        ChildListView.ShowItemToolTips = True
        ' Sorting stays None while items are added, so each Add appends. This keeps menuIndex
        ' pointing at the item just added, and keeps Index in source order for the comparer.
        ChildListView.Sorting = SortOrder.None

        Dim menuIndex As Integer = 0

        ' ".." is the sentinel name that the comparer and click handlers test for. It is shown
        ' whenever a parent exists, except in category 300000000.
        If parentId >= 0 And currentId <> 300000000 Then
            ChildListView.Items.Add("..", "..", 0)
            ChildListView.Items(menuIndex).ToolTipText = Nothing
            menuIndex = menuIndex + 1
        End If

        For i As Integer = 0 To childCategoryIds.Count - 1
            ' Category items are named with their numeric id, and series items with their
            ' mnemonic. IsNumeric on the name is how every handler tells them apart.
            ChildListView.Items.Add(CStr(childCategoryIds(i)), childCategoryDescriptions(i), 0)
            ChildListView.Items(menuIndex).ToolTipText = Nothing
            menuIndex = menuIndex + 1
        Next

        For i As Integer = 0 To childSeriesNames.Count - 1
            Dim description As String = childSeriesDescriptions(i)
            ChildListView.Items.Add(childSeriesNames(i), description, 1)
            ChildListView.Items(menuIndex).ToolTipText = childSeriesNames(i)
            menuIndex = menuIndex + 1
        Next

        ' With "Description", series are sorted by text. With any other order, series keep the
        ' order the source returned, which LoadCategory requested using currentSortOrder.
        ' Categories are always sorted by text.
        ChildListView.ListViewItemSorter = New CategoryBrowserItemComparer((SortOrderCombo.Text <> "Description"))


        ChildListView.Sorting = SortOrder.Ascending
        ChildListView.Sort()
        ChildListView.Focus()

        ' now if there is a target to be highlighted do that here
        Dim itemFound As Boolean = False

        If Len(targetItem) > 0 Then
            Dim listItems() As ListViewItem
            listItems = ChildListView.Items.Find(targetItem, False)
            If Not listItems Is Nothing And listItems.Count > 0 Then
                listItems(0).Selected = True
                itemFound = True
                Dim targetIndex As Integer = ChildListView.SelectedIndices.Item(0)
                ' Up to index 18 the target itself is scrolled into view. Beyond that, the item 8
                ' rows later is made visible, clamped to the last item, so the target sits above
                ' the bottom edge. For example, target 40 in 45 items gives EnsureVisible(44).
                If targetIndex < 19 Then
                    ChildListView.EnsureVisible(targetIndex)
                Else
                    Dim VisibleIndex As Integer = targetIndex + 8
                    If VisibleIndex >= ChildListView.Items.Count Then VisibleIndex = ChildListView.Items.Count - 1
                    ChildListView.EnsureVisible((VisibleIndex))
                End If
            End If
        End If

        ' make search, filter, and "as of" controls visible only on the real Fred
        If currentId = 300000000 Then
            FlowLayoutPanel2.Visible = True
            TagTextBox.Visible = True
            If itemFound = False Then
                If Len(TagTextBox.Text) = 0 And currentId <> previousCategoryId Then
                    ' Seeding "*" raises TextChanged, which starts Timer2. Timer2 is disabled
                    ' right after, so the seed does not trigger a second reload.
                    TagTextBox.Text = "*"
                    TagTextBox.SelectAll()
                    ' Without this, a reload would follow one second later.
                    Timer2.Enabled = False
                End If
                TagTextBox.Focus()
            End If
            ChildListView.Refresh()
        Else
            FlowLayoutPanel2.Visible = False
            TagTextBox.Visible = False
        End If

        ' The width is reset to 100 before fitting the content, so a wide column from the previous
        ' category does not persist.
        ChildListView.AutoResizeColumns(ColumnHeaderAutoResizeStyle.None)
        ChildListView.Columns(0).Width = 100
        ChildListView.Columns(0).AutoResize(ColumnHeaderAutoResizeStyle.ColumnContent)
        ChildListView.ContextMenuStrip = ContextMenuStrip1
    End Sub

    ''' <summary>
    ''' Updates the list of child categories in the view.
    ''' </summary>
    Public Sub LoadCategory(ByVal categoryId As Integer, Optional ByVal targetItem As String = Nothing)

        ' save the current id
        Dim previousCategoryId As Integer = currentId

        ' the category which should be active listed
        Me.Cursor = Cursors.WaitCursor

        Dim filterTags As String()
        currentSortOrder = SortOrderCombo.Text

        ' "Description" ordering is applied locally by CategoryBrowserItemComparer, so the source
        ' is asked for "Most Popular" instead.
        If currentSortOrder = "Description" Then
            currentSortOrder = "Most Popular"
        End If


        Try
            filterTags = GetActiveTagIds()
            ' currentId takes the returned id, which may differ from the requested one. For
            ' example, -1 at startup lets the source choose. The ByRef arguments refill parentId,
            ' description, path and the four child arrays.
            currentId = source.GetCategoryInfo(categoryId, filterTags, TagTextBox.Text, currentSortOrder, parentId, description, path _
                                , childCategoryIds, childCategoryDescriptions, childSeriesNames, childSeriesDescriptions)
        Catch ex As COMException
            ' On a COMException the previous category stays displayed and currentId is unchanged.
            Me.Cursor = Cursors.Default
            MsgBox("Error: " & ex.Message, vbExclamation)
            Exit Sub
        End Try

        Me.Cursor = Cursors.Default

        RefreshBrowser(targetItem, previousCategoryId)
    End Sub

#Region "ChildListView CONTROL METHODS"

    ' Event handlers for child list, the right pane
    ' manages selection and double click
    ' has to mange context menu interaction if user right clicked
    Private Sub ChildListView_Click(sender As System.Object, e As System.EventArgs) Handles ChildListView.Click
        ' Navigation is skipped only when DragInitialized is nonzero and the last button was the
        ' right one. A right-press, whether or not it becomes a right-drag, then leaves the
        ' current category in place.
        If (DragInitialized = 0 Or lastClickButton <> MouseButtons.Right) AndAlso ChildListView.SelectedItems.Count > 0 Then

            Dim selItems As ListViewItem = ChildListView.SelectedItems(0)
            Dim selId As String = selItems.Name

            If selId = ".." Then
                ' currentId is passed as the target item name, so the category just left is
                ' reselected in its parent.
                LoadCategory(parentId, currentId)
            ElseIf IsNumeric(selId) = True Then
                LoadCategory(selId)
            End If
        End If

    End Sub

    Private Sub ChildListView_DoubleClick(sender As System.Object, e As System.EventArgs) Handles ChildListView.DoubleClick
        If ChildListView.SelectedItems.Count > 0 Then
            Dim selItems As ListViewItem = ChildListView.SelectedItems(0)
            Dim selId As String = selItems.Name

            ' Categories are entered by the single click, so a double click only previews series.
            If selId <> ".." AndAlso Not IsNumeric(selId) AndAlso PrepareCurrentSelection() Then
                SendMessage(EViewsEdx.MessageId.PreviewSelected)
            End If
        End If
    End Sub

    '
    ' Ask the parent to begin a specific task, such as viewing or copying releases.
    ' Expect an EViewsEdxListener implementation to handle the action in a specific manner.
    Private Function SendMessage(ByVal commandId As EViewsEdx.MessageId, Optional ByVal commandArgs As Object = Nothing) As Object
        ' Result is passed ByRef so a host handler can fill it. With no handler attached it stays
        ' Nothing.
        Dim Result As Object = Nothing
        RaiseEvent BrowserEvent(commandId, commandArgs, Result)
        Return Result
    End Function

    Function EViewsEvent(id As EViewsEdx.MessageId, commandArgs As Object) As Object Implements EViewsEdx.IDatabaseBrowser.EViewsEvent
        Return Nothing
    End Function

#End Region '  ChildListView CONTROL METHODS

#Region "MenuStrip1 CONTROL METHODS"

    Private Sub MenuStrip1_ItemClicked(sender As System.Object, e As System.Windows.Forms.ToolStripItemClickedEventArgs) Handles MenuStrip1.ItemClicked
        Dim menuItem As ToolStripMenuItem = CType(e.ClickedItem, ToolStripMenuItem)

        ' Look for the search menu item
        Dim menuIndex As Integer = MenuStrip1.Items.IndexOf(menuItem)
        ' "^" exists only while breadcrumbs remain, so index 0 means "back" only then. Otherwise
        ' it is the root path item.
        If navigationBreadCrumbs.Count > 0 And menuIndex = 0 Then
            pickupBreadCrumb()
        ElseIf menuIndex >= MenuStrip1.Items.Count - activeTags.Count Then
            Dim firstTagMenuIndex As Integer = MenuStrip1.Items.Count - activeTags.Count
            ' Only records which tag was clicked. The sibling, More, Disable and Remove handlers
            ' run afterwards, when an item of this tag's dropdown is chosen.
            lastTagClicked = menuIndex - firstTagMenuIndex

        Else
            ' Counts the path steps between the clicked item and the last path item, which is the
            ' current category. For example, with items "^", "A >", "B >", "C" and no tags,
            ' clicking "A >" (index 1) gives 4 - 1 - 0 - 1 = 2. The loop then climbs once, and A
            ' is loaded with B selected. Clicking the last path item gives 0 and does nothing.
            Dim levels As Integer = MenuStrip1.Items.Count - 1 - activeTags.Count - menuIndex

            ' Get the parent of the next higher menu item
            ' then load that category

            If levels > 0 Then
                Dim lastCategoryId As Integer = currentId
                For i As Integer = 1 To levels - 1
                    lastCategoryId = parentId
                    ' This overwrites the parentId field while climbing. The LoadCategory call
                    ' that follows reloads it, so the cached parent is only briefly out of step.
                    source.GetCategoryDescription(parentId, parentId)
                Next
                LoadCategory(parentId, lastCategoryId)
            End If
        End If
    End Sub

    ' Add an active tag info to the the list of active filter tags.  Returns false if already present-- normally returns the active tag info object
    ' where if the tag already exists it adds it to the menu strip is not present
    Private Function AddActiveTag(ByVal tagId As String) As Boolean

        ' ensure that duplicates don't appear
        For Each activeTag As ActiveTagInfo In activeTags
            ' Duplicates are detected by exact tagId text, and the caller gets False so it can
            ' skip the reload.
            If activeTag.tagId = tagId Then
                Return False
            End If
        Next


        Dim tagGroupId As String = source.GetTagGroupId(tagId)
        Dim tagGroup As String = source.GetTagGroupLabel(tagGroupId)
        Dim tagActivated As Boolean = False
        Dim tagIndex As Integer = 0

        ' if not a keyword, maybe it replaces a disabled tag or an existing active tag in the tag group
        If tagGroupId <> "gen" Then
            For tagIndex = 0 To activeTags.Count - 1
                Dim testTag As ActiveTagInfo = activeTags.Item(tagIndex)
                If testTag.tagGroupId = tagGroupId Then
                    tagActivated = True
                    Exit For
                End If
            Next
        End If

        If tagActivated Then
            Dim taginfo As ActiveTagInfo
            Dim menuItem As ToolStripMenuItem = MenuStrip1.Items.Item(MenuStrip1.Items.Count - activeTags.Count + tagIndex)
            ' A "<Label>" menu text marks a filter with no active tag, so there is no previous tag
            ' to return to the sibling list.
            Dim isDisabled As Boolean = (Strings.Left(menuItem.Text, 1) = "<")
            Dim menuText As String = UnmakeTagMenuText(menuItem.Text)
            menuItem.Text = MakeTagMenuText(tagId)

            If isDisabled = False Then
                Dim searchAgenda As String = StrConv(tagId, vbProperCase)
                ' The search for the new tag stops at "More...", so only the listed siblings are
                ' scanned.
                For Each tagSibling As ToolStripMenuItem In menuItem.DropDownItems
                    If (tagSibling.Text = searchAgenda) Then
                        menuItem.DropDownItems.Remove(tagSibling)
                        Exit For
                    End If
                    If (tagSibling.Text = "More...") Then
                        Exit For
                    End If
                Next

                Dim insertionPoint As Integer = 0
                For insertionPoint = 0 To menuItem.DropDownItems.Count - 1
                    Dim text As String = menuItem.DropDownItems(insertionPoint).Text
                    If text >= menuText Or Len(text) = 0 Then
                        Exit For
                    End If
                Next
                Dim siblingItem As New ToolStripMenuItem(menuText, Nothing, New EventHandler(AddressOf TagMenu_SiblingClicked))
                menuItem.DropDownItems.Insert(insertionPoint, siblingItem)
            End If

            taginfo = activeTags.Item(tagIndex)
            ' Stored in lowercase, the same form the other handlers use for tag ids.
            taginfo.tagId = StrConv(tagId, vbLowerCase)
            taginfo.disabledTagId = Nothing
        Else
            ' Appending to both activeTags and MenuStrip1 keeps the tag menus at the end of the
            ' bar in activeTags order. This method does not reload; callers that want the list
            ' refiltered call RefreshViewForFilterChange.
            Dim tagitem As New ActiveTagInfo
            tagitem.tagId = tagId
            tagitem.tagGroupId = tagGroupId
            tagitem.tagLabel = tagGroup
            activeTags.Add(tagitem)

            Me.Cursor = Cursors.WaitCursor
            Dim tagmenu As ToolStripMenuItem = MakeTagMenu(tagitem, MenuItemLimit)
            MenuStrip1.Items.Add(tagmenu)
            Me.Cursor = Cursors.Default
        End If

        Return True
    End Function

    Private Sub AddFilterMenuItem_Clicked(sender As Object, e As EventArgs)
        Dim menuItem As ToolStripMenuItem = CType(sender, ToolStripMenuItem)

        Dim tagLabel As String = menuItem.Text

        ' A group already present, active or not, is not added twice.
        For Each activeTag As ActiveTagInfo In activeTags
            If activeTag.tagLabel = menuItem.Text Then
                Exit Sub
            End If
        Next

        Dim tagGroupIds() As String = source.GetTagGroupIds(True)
        Dim tagGroupId As String = Nothing

        ' The labels come from the same GetTagGroupIds(True) call that built this menu. If none
        ' matches, tagGroupId keeps the last id the loop assigned.
        For Each tagGroupId In tagGroupIds
            Dim label As String = source.GetTagGroupLabel(tagGroupId)
            If label = menuItem.Text Then
                Exit For
            End If
        Next

        ' Adds an unset filter showing "<Label>". It has no tagId, so GetActiveTagIds ignores it
        ' and no reload is needed.
        Dim tagitem As New ActiveTagInfo
        tagitem.tagId = Nothing
        tagitem.tagGroupId = tagGroupId
        tagitem.tagLabel = menuItem.Text
        activeTags.Add(tagitem)

        Cursor.Current = Cursors.WaitCursor
        Dim tagmenu As ToolStripMenuItem = MakeTagMenu(tagitem, MenuItemLimit)
        MenuStrip1.Items.Add(tagmenu)
        Me.UseWaitCursor = False

    End Sub

    Private Sub AddFilterMenu_OtherClicked(sender As Object, e As EventArgs)
        Dim inputForm As New InputTagDialog
        Dim selected As DialogResult = inputForm.ShowDialog()

        ' check the arguments
        If (selected = DialogResult.OK And Len(inputForm.TextBox1.Text) > 0) Then
            Dim tagid As String = inputForm.TextBox1.Text
            tagid = StrConv(Trim(tagid), vbLowerCase)

            If Len(tagid) > 0 Then
                Cursor.Current = Cursors.WaitCursor
                Dim foundTagDescription As String = source.GetTagDescription(tagid)
                If Len(foundTagDescription) > 0 Then
                    ' the user can still potentially cancel the operation here
                    If AddActiveTag(tagid) Then
                        RefreshViewForFilterChange()
                    End If
                    Me.UseWaitCursor = False
                Else
                    Me.UseWaitCursor = False
                    MsgBox("Tag Not Found")
                End If
            End If
        End If

    End Sub

    Private Sub TagMenu_SiblingClicked(sender As Object, e As EventArgs)
        If (lastTagClicked >= activeTags.Count) Then
            Return
        End If

        Dim itemClicked As ToolStripMenuItem = DirectCast(sender, ToolStripMenuItem)
        Dim menuItem As ToolStripMenuItem = MenuStrip1.Items.Item(MenuStrip1.Items.Count() - activeTags.Count() + lastTagClicked)

        Dim itemClickedText As String = itemClicked.Text
        Dim isDisabled As Boolean = (Strings.Left(menuItem.Text, 1) = "<")

        Dim menuText As String = UnmakeTagMenuText(menuItem.Text)

        menuItem.Text = MakeTagMenuText(itemClickedText)

        ' When the menu showed "<Label>", there is no previous tag to put back, so the sibling
        ' list is left as it was.
        If isDisabled = False Then
            menuItem.DropDownItems.Remove(itemClicked)
            Dim insertionPoint As Integer = 0
            For insertionPoint = 0 To menuItem.DropDownItems.Count - 1
                Dim text As String = menuItem.DropDownItems(insertionPoint).Text
                If text >= menuText Or Len(text) = 0 Then
                    Exit For
                End If
            Next
            Dim siblingItem As New ToolStripMenuItem(menuText, Nothing, New EventHandler(AddressOf TagMenu_SiblingClicked))
            menuItem.DropDownItems.Insert(insertionPoint, siblingItem)
        End If

        Dim taginfo As ActiveTagInfo = activeTags.Item(lastTagClicked)
        ' The clicked item shows the proper-case text. For example, "Usa" is stored as "usa".
        taginfo.tagId = StrConv(itemClickedText, vbLowerCase)
        taginfo.disabledTagId = Nothing
        RefreshViewForFilterChange()
    End Sub

    Private Sub TagMenu_MoreClicked(sender As Object, e As EventArgs)
        If (lastTagClicked >= activeTags.Count) Then
            Return
        End If

        Dim taginfo As ActiveTagInfo = activeTags.Item(lastTagClicked)
        Dim moreLimitExceeded As Boolean
        ' 10000 is used as the item limit so the dialog gets the whole group rather than the
        ' dropdown's MenuItemLimit.
        Dim moreThanTen As String() = source.GetTagGroupContents(taginfo.tagGroupId, 10000, moreLimitExceeded, Nothing)
        Dim dialogLabel As String = source.GetTagGroupLabel(taginfo.tagGroupId) & " Tags"
        Dim moreDialog As New ListSelectionDialog(Me, moreThanTen, dialogLabel)
        Dim whichTagId As DialogResult = moreDialog.ShowDialog()

        ' user cancels, or for some reason the returned tag id points to an unknown tag
        If (whichTagId = DialogResult.Cancel OrElse moreDialog.selectedItem Is Nothing OrElse AddActiveTag(moreDialog.selectedItem) = False) Then
            Return
        End If

        RefreshViewForFilterChange()
    End Sub

    Private Sub TagMenu_DisableTagClicked(sender As Object, e As EventArgs)
        If (lastTagClicked >= activeTags.Count) Then
            Return
        End If

        Dim tagitem As ToolStripMenuItem = MenuStrip1.Items.Item(MenuStrip1.Items.Count() - activeTags.Count() + lastTagClicked)
        Dim isDisabled As Boolean = (Strings.Left(tagitem.Text, 1) = "<")
        Dim selectedTag As String = UnmakeTagMenuText(tagitem.Text)

        ' if already disabled, make this the noop
        If isDisabled Then
            Return
        End If

        ' Put the selected tag back among its siblings
        Dim insertPoint As Integer
        ' If every sibling sorts before the tag and there is no separator, insertPoint ends at
        ' Count and the tag is appended.
        For insertPoint = 0 To tagitem.DropDownItems.Count - 1
            Dim text As String = tagitem.DropDownItems(insertPoint).Text
            If text >= selectedTag Or Len(text) = 0 Then
                Exit For
            End If
        Next
        Dim siblingTag As New ToolStripMenuItem(selectedTag, Nothing, New EventHandler(AddressOf TagMenu_SiblingClicked))
        tagitem.DropDownItems.Insert(insertPoint, siblingTag)

        ' Make the tag text the disabled text
        Dim taginfo As ActiveTagInfo = activeTags.Item(lastTagClicked)
        tagitem.Text = MakeTagGroupMenuText(taginfo.tagLabel)
        ' The entry and its menu position are kept. Moving the id into disabledTagId drops it from
        ' GetActiveTagIds, and MakeTagMenu offers it again.
        taginfo.disabledTagId = taginfo.tagId
        taginfo.tagId = Nothing

        RefreshViewForFilterChange()
    End Sub

    ''' <summary>
    ''' Matches the menu by its "#" text and the entry by its exact tagId. Disabled entries have an
    ''' empty tagId, so they are never matched here.
    ''' </summary>
    Private Sub RemoveActiveTag(ByVal tagId As String)
        Dim menuItem As ToolStripItem = Nothing
        Dim found As Boolean = False
        For Each menuItem In MenuStrip1.Items
            If menuItem.Text = MakeTagMenuText(tagId) Then
                found = True
                Exit For
            End If
        Next

        If found Then
            MenuStrip1.Items.Remove(menuItem)
            For i As Integer = 0 To activeTags.Count - 1
                Dim testTag As ActiveTagInfo = activeTags.Item(i)
                If testTag.tagId = tagId Then
                    activeTags.RemoveAt(i)
                    Exit For
                End If
            Next
        End If
    End Sub

    Private Sub TagMenu_DropTagClicked(sender As Object, e As EventArgs)
        If (lastTagClicked >= activeTags.Count) Then
            Return
        End If

        ' Both the menu index and the RemoveAt call below use the count taken before activeTags
        ' shrinks. For that reason the menu item is removed before the activeTags entry.
        Dim tagitem As ToolStripMenuItem = DirectCast(MenuStrip1.Items.Item(MenuStrip1.Items.Count() - activeTags.Count() + lastTagClicked), ToolStripMenuItem)
        Dim isDisabled As Boolean = (Strings.Left(tagitem.Text, 1) = "<")

        MenuStrip1.Items.RemoveAt(MenuStrip1.Items.Count() - activeTags.Count() + lastTagClicked)
        activeTags.RemoveAt(lastTagClicked)

        ' A disabled filter contributed no tag id, so removing it leaves the list unchanged and
        ' needs no reload.
        If isDisabled = False Then
            RefreshViewForFilterChange()
        End If

    End Sub

    Private Sub CategoriesMenuItem_Click(sender As System.Object, e As System.EventArgs)
        LoadCategory(0)
    End Sub

    Private Sub SourcesMenuItem_Click(sender As System.Object, e As System.EventArgs)
        LoadCategory(100000000)
    End Sub

    Private Sub ReleasesMenuItem_Click(sender As System.Object, e As System.EventArgs)
        LoadCategory(200000000)
    End Sub

    Private Sub SeriesMenuItem_Click(sender As System.Object, e As System.EventArgs)
        LoadCategory(300000000)

    End Sub

    Private Sub CalendarMenuItem_Click(sender As System.Object, e As System.EventArgs)
        LoadCategory(400000000)

    End Sub

    ' Event handlers to assist in determining that the mouse click on the list
    ' was thru the right button and whether a drag event is possible

    Private Sub ChildListView_MouseDown(sender As Object, e As MouseEventArgs) Handles ChildListView.MouseDown
        lastClickButton = e.Button
        lastClickLocation = e.Location
        ' 2 means pressed and waiting for movement. MouseMove sets 1 once a drag starts, so each
        ' press starts at most one DoDragDrop, and MouseUp resets it to 0.
        DragInitialized = 2
    End Sub

    Private Sub ChildListView_MouseUp(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles ChildListView.MouseUp
        DragInitialized = 0
    End Sub

    ' Suppose we spot a click and then a "drag-able" move
    ' now if an item is selected, then start the drag operation
    Private Sub ChildListView_MouseMove(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles ChildListView.MouseMove
        ' A drag starts once the pointer moves 2 pixels on either axis from the press point. For
        ' example, a press at (10,10) and a move to (10,12) starts it.
        Dim dragTolerance As Integer = 2
        If (e.Button = MouseButtons.Left Or e.Button = MouseButtons.Right) _
                         And (Math.Abs(e.Location.X - lastClickLocation.X) >= dragTolerance _
                         Or Math.Abs(e.Location.Y - lastClickLocation.Y) >= dragTolerance) AndAlso DragInitialized = 2 Then

            ' Set before DoDragDrop, which blocks until the drop ends, so further MouseMove events
            ' do not start a second drag.
            DragInitialized = 1

            If ChildListView.SelectedItems.Count > 0 AndAlso PrepareCurrentSelection() Then
                Dim messageId As EViewsEdx.MessageId
                If e.Button = MouseButtons.Left Then
                    messageId = EViewsEdx.MessageId.DragSelected
                Else
                    messageId = EViewsEdx.MessageId.DragSelectedAsLink
                End If

                Dim result As Object = SendMessage(messageId)

                If Not result Is Nothing Then
                    ' The host must answer with a Byte array; any other non-Nothing result makes
                    ' DirectCast throw.
                    Dim buf As Byte() = DirectCast(result, Byte())

                    ' Create a MemoryStream.
                    Dim ms As New MemoryStream(buf)

                    ' Create the data object and add the serialized object.
                    Dim data As New System.Windows.Forms.DataObject
                    ' Drop targets can only find the payload under this format name.
                    data.SetData("EViewsEdxBrowserSelection", ms)

                    ChildListView.DoDragDrop(data, DragDropEffects.Copy)

                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Only series are collected; categories and ".." are skipped. With none selected, the array is
    ''' empty.
    ''' </summary>
    Private Function GetSelectedSeriesIds() As String()
        ' Add names of all selected series into the series list
        Dim ItemCount As Integer = 0
        For Each selItem As ListViewItem In ChildListView.SelectedItems
            Dim selId As String = selItem.Name
            If (Not IsNumeric(selId)) And selId <> ".." Then
                ItemCount = ItemCount + 1
            End If
        Next

        Dim selNames As String() = New String(ItemCount - 1) {}
        ItemCount = 0

        For Each selItem As ListViewItem In ChildListView.SelectedItems
            Dim selId As String = selItem.Name
            If (Not IsNumeric(selId)) And selId <> ".." Then
                selNames(ItemCount) = selId
                ItemCount = ItemCount + 1
            End If
        Next
        Return selNames
    End Function

    Private Function PrepareCurrentSelection(Optional ByVal suffixes As String() = Nothing) As Boolean
        Dim selNames As String() = GetSelectedSeriesIds()

        ' The picker date is applied only when the caller gave no suffixes. For example, 5 March
        ' 2013 becomes "@20130305", and Today adds no suffix.
        If suffixes Is Nothing Then
            ' Add real-time qualifications as suffix if applicable
            If (RealTimePicker.Value <> Today) Then
                'Construct a suffix string which is compatible with our date input format.
                Dim dateQualifier As String = "@" & RealTimePicker.Value.ToString("yyyyMMdd")
                suffixes = New String(0 To 0) {}
                suffixes(0) = dateQualifier
            End If
        End If

        ' The source is prepared even with an empty selection. The False return is what stops
        ' callers from sending the message.
        source.PrepareBrowserSelection(selNames, suffixes)

        If selNames Is Nothing OrElse selNames.Count <= 0 Then
            Return False
        Else
            Return True
        End If


    End Function
    ' Handles starting a copy in a series
    ' enter event and apps command event as preamble
    Private Sub ChildListView_KeyUp(sender As Object, e As KeyEventArgs) Handles ChildListView.KeyUp
        If e.KeyCode = Keys.Enter Then
            ' Enter behaves like the context menu's Open.
            OpenToolStripMenuItem_Click(sender, e)
        End If
    End Sub

    Private Sub OpenToolStripMenuItem_Click(sender As System.Object, e As System.EventArgs) Handles OpenToolStripMenuItem.Click

        If ChildListView.SelectedItems.Count > 0 Then
            Dim selItems As ListViewItem = ChildListView.SelectedItems(0)
            Dim selId As String = selItems.Name

            If selId = ".." Then
                ' Selects the category just left, as in ChildListView_Click.
                LoadCategory(parentId, currentId)
                Exit Sub
            End If

            If IsNumeric(selId) Then
                LoadCategory(selId)
            Else
                If PrepareCurrentSelection() Then
                    SendMessage(EViewsEdx.MessageId.PreviewSelected)
                End If
            End If
        End If

    End Sub

    Public Sub PrepareSuffixes(ByRef suffixes() As String)
        For i As Integer = 0 To suffixes.Count - 1
            ' CDate parses with the current culture. For example, "March 5, 2013" becomes
            ' "@20130305".
            Dim netdate As Date = CDate(suffixes(i))
            suffixes(i) = "@" & netdate.ToString("yyyyMMdd")
        Next
    End Sub

    Public Sub CopySelected(Optional ByVal suffixes As String() = Nothing)
        If ChildListView.SelectedItems.Count > 0 AndAlso PrepareCurrentSelection(suffixes) Then
            SendMessage(EViewsEdx.MessageId.CopySelected)
        End If
    End Sub

    Private Sub CopyToolStripMenuItem_Click(sender As System.Object, e As System.EventArgs) Handles CopyToolStripMenuItem.Click
        CopySelected()
    End Sub

#End Region ' MenuStrip1 CONTROL METHODS

#Region "Realtime METHODS"

    Private Sub Timer1_Tick(sender As System.Object, e As System.EventArgs) Handles Timer1.Tick
        Timer1.Enabled = False
        ChildListView.Focus()
    End Sub

    Private Sub RealTimePicker_ValueChanged(sender As System.Object, e As System.EventArgs) Handles RealTimePicker.ValueChanged
        ' InitializeComponent sets Value before the constructor assigns source, so this event can
        ' fire while source is Nothing.
        If source IsNot Nothing Then
            source.SaveRealtime(RealTimePicker.Value)
        End If
    End Sub

#End Region '  Realtime METHODS

#Region "Show Tags METHODS"

    Private Sub ShowTagsToolStripMenuItem_Click(sender As System.Object, e As System.EventArgs) Handles ShowTagsToolStripMenuItem.Click
        If ChildListView.SelectedItems.Count <= 0 Then
            Exit Sub
        End If

        Dim selItems As ListViewItem = ChildListView.SelectedItems(0)
        Dim selId As String = selItems.Name
        Dim tagGroupIds As ArrayList = New ArrayList
        Dim success As Boolean = False
        Dim dialogTitle As String = Nothing
        Dim targetFiltersIndex As Integer = -1
        Dim activeTagids() As String

        ' Retrieve all tag descriptions that will be displayed
        If IsNumeric(selId) Then
            activeTagids = GetActiveTagIds()
            Me.Cursor = Cursors.WaitCursor
            success = source.GetCategoryTags(selId, activeTagids, tagGroupIds)
            Me.Cursor = Cursors.Default

            If CInt(selId) < 100000000 Then
                dialogTitle = "Category Tags"
            Else
                dialogTitle = "Release Tags"
            End If
        Else
            Me.Cursor = Cursors.WaitCursor
            success = source.GetSeriesTags(selId, tagGroupIds)
            Me.Cursor = Cursors.Default
            dialogTitle = "Series Tags"
        End If

        Dim tagGroupDescriptions As String()
        ReDim tagGroupDescriptions(0 To tagGroupIds.Count - 1)

        Dim categoryTagIndex As Integer = 0

        For i As Integer = 0 To tagGroupIds.Count - 1
            tagGroupDescriptions(i) = tagGroupIds(i)
        Next

        activeTagids = GetActiveTagIds()

        If success = True Then

            ' Get all new tag categories
            Dim neededFilterDialog As New ListSelectionDialog(Me, tagGroupDescriptions, dialogTitle, "Apply Filter Changes", , targetFiltersIndex, activeTagids)


            If neededFilterDialog.ShowDialog() = DialogResult.Cancel Then
                Exit Sub
            End If

            Dim selectedDescriptions() As String = neededFilterDialog.selectedItems
            Dim filtersModified As Boolean = False

            ' Delete any existing filter tags that were not selected
            For Each activeTagId As String In activeTagids
                If selectedDescriptions Is Nothing OrElse selectedDescriptions.Contains(activeTagId) = False Then
                    RemoveActiveTag(activeTagId)
                    filtersModified = True
                End If
            Next activeTagId

            ' if there are selected descriptions
            ' add the ones which are needed to the control
            If Not selectedDescriptions Is Nothing Then

                Cursor.Current = Cursors.WaitCursor
                For Each ReferencedTag As String In selectedDescriptions

                    If activeTagids.Contains(ReferencedTag) = False Then
                        ' AddActiveTag may replace an existing same-group tag instead of adding a
                        ' new menu.
                        AddActiveTag(ReferencedTag)
                        filtersModified = True
                    End If
                Next ReferencedTag
                Me.UseWaitCursor = False
            End If

            ' A single reload covers all the removals and additions above.
            If filtersModified = True Then
                RefreshViewForFilterChange()
            End If
        End If


    End Sub

#End Region ' Show Tags METHODS

#Region "Show Updates METHODS"

    ''' <summary>
    ''' Looks for updates for a series or category and allows selection.  Sets real-time if a release change occurs.
    ''' </summary>
    Private Sub ShowUpdatesToolStripMenuItem_Click(sender As System.Object, e As System.EventArgs) Handles ShowUpdatesToolStripMenuItem.Click
        ' At least one item must be selected
        If ChildListView.SelectedItems.Count <= 0 Then
            Exit Sub
        End If

        ' Something must be selected
        Dim selItems As ListViewItem = ChildListView.SelectedItems(0)

        ' numeric names are categories, others are series
        Dim selId As String = selItems.Name

        Dim updates() As String = Nothing

        Dim success As Boolean = False
        Dim dialogTitle As String = Nothing
        Dim targetUpdateIndex As Integer = 0
        If IsNumeric(selId) Then
            Me.Cursor = Cursors.WaitCursor
            success = source.GetCategoryUpdateInfo(selId, updates)
            Me.Cursor = Cursors.Default
            dialogTitle = "Release Dates"
        Else
            Me.Cursor = Cursors.WaitCursor
            success = source.GetSeriesUpdateInfo(selId, updates)
            Me.Cursor = Cursors.Default
            dialogTitle = "Available Releases"
        End If

        ' Most recent time indicated on or before the real time is selected
        If success Then
            Dim targetEntry As Integer = -1
            ' Enumerate thru the returned list of releases
            For i As Integer = 0 To updates.Count - 1

                Dim updateEntry As Date = CDate(updates(i))
                ' Picks the first entry not later than the as-of date. It stays -1 when every
                ' entry is later.
                If (targetEntry < 0 And updateEntry <= RealTimePicker.Value) Then
                    targetEntry = i
                End If

                ' "D" is the current culture's long date. CDate parses it back later, so both
                ' steps must run under the same culture.
                updates(i) = updateEntry.ToString("D")
            Next

            Dim chooseDateDialog As New ListSelectionDialog(Me, updates, dialogTitle, , targetEntry, targetUpdateIndex)
            If chooseDateDialog.ShowDialog() = DialogResult.Cancel Then
                Exit Sub
            End If

            ' Set the real-time picker
            Dim revisedTime As Date = CDate(chooseDateDialog.selectedItem)

            ' The picker's MaxDate is Today (set in New), and assigning a later value raises
            ' ArgumentOutOfRangeException.
            If revisedTime < #12/31/9999# Then
                RealTimePicker.Value = CDate(chooseDateDialog.selectedItem)
            End If
        End If


    End Sub

    ''' <summary>
    ''' Copies the update dates as of a category or series report to the clipboard
    ''' </summary>
    Private Sub CopyReleasesToolStripMenu_Click(sender As System.Object, e As System.EventArgs) Handles CopyReleasesToolStripMenu.Click
        ' At least one item must be selected
        If ChildListView.SelectedItems.Count <= 0 Then
            Exit Sub
        End If

        ' Something must be selected
        Dim selItems As ListViewItem = ChildListView.SelectedItems(0)

        ' is it a series, or a category
        Dim selId As String = selItems.Name

        Dim updates() As String = Nothing

        Dim success As Boolean = False
        Dim dialogTitle As String = Nothing
        Dim targetUpdateIndex As Integer = 0

        ' Only series are handled here. For a category, success stays False and nothing happens.
        If Not IsNumeric(selId) Then
            ' Series
            Me.Cursor = Cursors.WaitCursor
            success = source.GetSeriesUpdateInfo(selId, updates)
            Me.Cursor = Cursors.Default
            dialogTitle = "Available Releases"
            targetUpdateIndex = 1
        End If

        If success Then
            Dim targetEntry As Integer = -1

            ' Enumerate thru the returned list of releases
            For i As Integer = 0 To updates.Count - 1

                Dim updateEntry As Date = CDate(updates(i))
                If (targetEntry < 0 And updateEntry <= RealTimePicker.Value) Then
                    targetEntry = i
                End If

                updates(i) = updateEntry.ToString("D")
            Next

            Dim chooseDateDialog As New ListSelectionDialog(Me, updates, dialogTitle, "Copy Selected Releases", targetEntry, targetUpdateIndex)
            chooseDateDialog.ShowDialog()

            If Not chooseDateDialog.selectedItems Is Nothing AndAlso chooseDateDialog.selectedItems.Count > 0 Then

                ' Convert the selected dates into suffixes
                Dim suffixes() As String = chooseDateDialog.selectedItems

                For i As Integer = 0 To suffixes.Count - 1
                    Dim nextDate As Date = CDate(suffixes(i))
                    ' Same conversion as PrepareSuffixes. The selected long dates become
                    ' "@yyyyMMdd" suffixes.
                    suffixes(i) = "@" & nextDate.ToString("yyyyMMdd")
                Next
                CopySelected(suffixes)
            End If
        End If
    End Sub

#End Region ' Show Updates METHODS

#Region "Filter Search Control METHODS"

    ' When a character is entered, start a timer  and reset any existing timer
    Private Sub TagTextBox_TextChanged(sender As Object, e As System.EventArgs) Handles TagTextBox.TextChanged
        ' Debounce: each change restarts the one-second countdown, so the search runs one second
        ' after the last keystroke.
        Timer2.Stop()
        Timer2.Interval = 1000
        Timer2.Enabled = True
        Timer2.Start()
    End Sub


    ' Enter pressed should expect a keypress event
    Private Sub TagTextBox_KeyPress(sender As System.Object, e As System.Windows.Forms.KeyPressEventArgs) Handles TagTextBox.KeyPress
        If e.KeyChar = Chr(Keys.Enter) Then
            ' Don't signal an error
            e.Handled = True
            ' If the seeded "*" is still fully selected, the caret moves after it, so further
            ' typing appends instead of replacing it.
            If TagTextBox.Text = "*" And TagTextBox.SelectedText = "*" Then TagTextBox.Select(1, 0)
            ' Runs the search at once instead of waiting for the countdown.
            Timer2_Tick(sender, e)
        End If
    End Sub

    ' Timer the keeps track of how much time elapses since the last input change
    Private Sub Timer2_Tick(sender As System.Object, e As System.EventArgs) Handles Timer2.Tick
        ' One-shot timer. Disabling it also cancels a pending tick when this is called directly on
        ' Enter.
        Timer2.Enabled = False
        source.SaveSearchText(TagTextBox.Text)
        RefreshView()

    End Sub

    ''' <summary>
    ''' Handles refresh of the view due to a fter addition or removal
    ''' </summary>
    Private Sub RefreshViewForFilterChange()
        ' Filter and sort changes flush the source's child series first. Plain search text changes
        ' in Timer2_Tick reload without flushing.
        source.FlushChildSeries()
        RefreshView()

    End Sub

    ' Simply refresh the current view
    Private Sub RefreshView()
        LoadCategory(currentId)
    End Sub

    Private Sub SortOrderCombo_SelectedIndexChanged(sender As System.Object, e As System.EventArgs) Handles SortOrderCombo.SelectedIndexChanged
        ' "Description", or re-selecting the order already fetched, only re-sorts the cached
        ' items. Any other change flushes and refetches from the source.
        If SortOrderCombo.Text = "Description" Or SortOrderCombo.Text = currentSortOrder Then
            RefreshBrowser()

            Exit Sub
        End If

        ' Time to do a search
        Cursor.Current = Cursors.WaitCursor
        source.FlushChildSeries()
        RefreshView()
        Me.UseWaitCursor = False
    End Sub

#End Region ' Filter Search Control METHODS

#Region "Context Menu Behavior"

    Private Sub JumpToCategoryToolStripMenuItem_Click(sender As System.Object, e As System.EventArgs) Handles OpenCategoryToolStripMenuItem.Click
        If ChildListView.SelectedItems.Count <= 0 Then
            Exit Sub
        End If

        Dim selItems As ListViewItem = ChildListView.SelectedItems(0)
        Dim selId As String = selItems.Name
        Dim success As Boolean = False
        Dim categoryIds As ArrayList = Nothing

        ' Only series can jump to a category
        If IsNumeric(selId) = True Then
            Exit Sub
        End If

        Me.Cursor = Cursors.WaitCursor
        success = source.GetSeriesCategories(selId, categoryIds)
        Me.Cursor = Cursors.Default


        If success = False Or categoryIds Is Nothing Then
            Exit Sub
        End If

        If categoryIds.Count <= 0 Then
            Exit Sub
        End If

        ' If only one category, then just go there.
        If categoryIds.Count = 1 Then
            ' The crumb is dropped before LoadCategory changes currentId, so "^" returns here.
            dropBreadCrumb()
            LoadCategory(categoryIds.Item(0), selItems.Name)
            Exit Sub
        End If

        Dim catgeoryDescriptions As String()
        ReDim catgeoryDescriptions(0 To categoryIds.Count - 1)
        Dim listItem As Integer = 0

        For Each catId As Object In categoryIds
            Dim catParentId As Integer
            Dim description As String = source.GetCategoryDescription(CType(catId, Integer), catParentId)
            catgeoryDescriptions(listItem) = description
            listItem = listItem + 1
        Next

        Dim categoryChooser As New ListSelectionDialog(Me, catgeoryDescriptions, "Categories")

        If categoryChooser.ShowDialog() = DialogResult.Cancel OrElse categoryChooser.selectedItem Is Nothing Then
            Exit Sub
        End If

        Dim selectedIndex As Integer = 0

        ' The choice is matched back by description text. With duplicate descriptions, the first
        ' id is used.
        For Each selection As String In catgeoryDescriptions
            If selection = categoryChooser.selectedItem Then
                Exit For
            End If
            selectedIndex = selectedIndex + 1
        Next

        dropBreadCrumb()
        LoadCategory(categoryIds.Item(selectedIndex), selItems.Name)
    End Sub

    Private Sub JumpToReleaseToolStripMenuItem_Click(sender As System.Object, e As System.EventArgs) Handles OpenReleaseToolStripMenuItem.Click
        If ChildListView.SelectedItems.Count <= 0 Then
            Exit Sub
        End If

        Dim selItems As ListViewItem = ChildListView.SelectedItems(0)
        Dim selId As String = selItems.Name
        Dim success As Boolean = False
        Dim categoryIds As ArrayList = Nothing
        Dim releaseId As Integer

        ' Only series can jump to a release
        If IsNumeric(selId) = True Then
            Exit Sub
        End If

        Me.Cursor = Cursors.WaitCursor
        success = source.GetSeriesRelease(selId, releaseId)
        Me.Cursor = Cursors.Default

        If success = False Then
            Exit Sub
        End If

        dropBreadCrumb()
        ' PrepareJump runs before LoadCategory so the source is set up before the release is
        ' fetched.
        source.PrepareJump(releaseId)
        LoadCategory(releaseId, selItems.Name)
    End Sub

    Private Sub OpenLinkToolStripMenuItem_Click(sender As System.Object, e As System.EventArgs) Handles OpenLinkToolStripMenuItem.Click
        If ChildListView.SelectedItems.Count <= 0 Then
            Exit Sub
        End If

        Dim selItems As ListViewItem = ChildListView.SelectedItems(0)
        Dim selId As String = selItems.Name

        ' A series maps to its release, and the link opened is the release's. If there is no
        ' release, selId stays non-numeric and nothing opens.
        If Not IsNumeric(selId) Then
            ' Its a series, maybe
            Dim releaseId As Integer
            Me.Cursor = Cursors.WaitCursor

            If source.GetSeriesRelease(selId, releaseId) Then
                selId = releaseId
            End If

            Me.Cursor = Cursors.Default
        End If

        If IsNumeric(selId) = True Then
            Me.Cursor = Cursors.WaitCursor
            Dim url As String = source.GetCategoryLink(selId)
            Me.Cursor = Cursors.Default

            If Not url Is Nothing Then
                ' Starting a URL opens it with the system's default handler.
                Process.Start(url)
            End If
        End If
    End Sub

    Private Sub ContextMenuStrip1_Opening(sender As System.Object, e As System.ComponentModel.CancelEventArgs) Handles ContextMenuStrip1.Opening
        ' With nothing selected, items keep whatever state the last opening left.
        If ChildListView.SelectedItems.Count <= 0 Then
            Exit Sub
        End If

        Dim selItems As ListViewItem = ChildListView.SelectedItems(0)
        Dim selId As String = selItems.Name

        ' Every item is re-enabled first, because the rules below only disable. The indexes follow
        ' the designer order: 0 Open, 1 Jump to Category, 2 Jump to Release, 3 Filter by Tags, 4
        ' Show Release Dates, 6 Copy, 7 Copy As Of, 9 Browse Web Link, with separators at 5 and 8.
        ' Reordering the menu means updating them.
        For Each item As Object In ContextMenuStrip1.Items
            item.enabled = True
        Next


        If IsNumeric(selId) = True Then

            ' disable jumps on categories
            ContextMenuStrip1.Items.Item(1).Enabled = False
            ContextMenuStrip1.Items.Item(2).Enabled = False

            ' disable tags on children of real Fred or  tag submenus
            If selId = 0 Or (selId >= 100000000 And selId <= 200000000) Or selId >= 300000000 Then
                ContextMenuStrip1.Items.Item(3).Enabled = False
            End If

            ' disable update ops unless on a release
            If (selId <= 200000000 Or selId >= 300000000) Then
                ContextMenuStrip1.Items.Item(4).Enabled = False
            End If

            ' disable copy item when item is a category
            ContextMenuStrip1.Items.Item(6).Enabled = False

            ' disable date specific copy when item is a category
            ContextMenuStrip1.Items.Item(7).Enabled = False


            ' disable web link unless on a source or a release
            If (selId <= 100000000 Or selId = 200000000 Or selId >= 300000000) Then
                ContextMenuStrip1.Items.Item(9).Enabled = False
            End If
        Else
            If currentId < 100000000 Then
                ContextMenuStrip1.Items.Item(1).Enabled = False
            End If

            If currentId >= 100000000 And currentId < 300000000 Then
                ContextMenuStrip1.Items.Item(2).Enabled = False
            End If
        End If

    End Sub

#End Region ' Context Menu Behavior

#Region "CONTEXT MENU ON ADD FILTER"

    ' Make a menu which enables add or other
    Private Function MakeAddFilterMenu() As ContextMenuStrip
        ' Rebuilt on every request from GetTagGroupIds(True). AddFilterMenuItem_Clicked matches
        ' the chosen label against the same list.
        Dim AddFilterMenuStrip As New ContextMenuStrip
        Dim tagGroupIds() As String = source.GetTagGroupIds(True)

        For Each tgid As String In tagGroupIds
            Dim label As String = source.GetTagGroupLabel(tgid)
            AddFilterMenuStrip.Items.Add(label, Nothing, New EventHandler(AddressOf AddFilterMenuItem_Clicked))
        Next

        Dim OtherMenu = DirectCast(AddFilterMenuStrip.Items.Add("Other...", Nothing, New EventHandler(AddressOf AddFilterMenu_OtherClicked)), ToolStripMenuItem)
        Return AddFilterMenuStrip
    End Function

    Private Sub AddFilterButton_Click(sender As System.Object, e As System.EventArgs) Handles AddFilterButton.Click

        Dim addFilterMenu As ContextMenuStrip = MakeAddFilterMenu()
        ' The button's location is relative to FlowLayoutPanel1, so that panel converts it to
        ' screen coordinates.
        Dim location As Point = AddFilterButton.Location
        location.Y = location.Y + AddFilterButton.Height
        addFilterMenu.Show(FlowLayoutPanel1.PointToScreen(location))

    End Sub

    Private lastAddFilterMenu As ContextMenuStrip = Nothing

    Private Sub MenuStrip1_MouseClick(sender As System.Object, e As System.Windows.Forms.MouseEventArgs) Handles MenuStrip1.MouseClick
        If e.Button = MouseButtons.Right Then
            ' Get the last menu item for the addfilter menu
            Dim menuCount As Integer = MenuStrip1.Items.Count

            If menuCount > 0 Then

                ' Get the lastmenu bounds, it is where the add filter menu will appear
                Dim menuItem As ToolStripItem = MenuStrip1.Items(menuCount - 1)
                Dim thresholdX As Integer = menuItem.Bounds.Location.X + menuItem.Bounds.Size.Width

                ' Only pop up Add Filter Menu if  right click occurs to right of menu
                ' otherwise ignore the reequest
                If e.Location.X > thresholdX Then
                    If Not lastAddFilterMenu Is Nothing Then lastAddFilterMenu.Dispose()
                    Dim addFilterMenu As ContextMenuStrip = MakeAddFilterMenu()
                    lastAddFilterMenu = addFilterMenu
                    Dim location As Point = e.Location
                    addFilterMenu.Show(MenuStrip1.PointToScreen(location))
                End If
            End If
        End If
    End Sub

#End Region ' CONTEXT MENU ON ADD FILTER

End Class
