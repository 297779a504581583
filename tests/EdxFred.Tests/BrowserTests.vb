' The browser the host gets from SearchByBrowser, shown in a window and driven through its list, menus and
' dialogs; the host reads each selection it is sent with SearchNext.
Public Class BrowserTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit makes a new instance for each test, so each test gets its own database, browser,
    ''' window and event list; Dispose closes the window and the database.
    ''' </summary>
    Private ReadOnly db As IDatabase = Open()
    Private ReadOnly browser As CategoryBrowserControl
    Private ReadOnly window As New Form With {.Width = 900, .Height = 600}
    ''' <summary>
    ''' One entry per BrowserEvent: the message id, and for every id but HideDbWin the selection as
    ''' Walk reads it.
    ''' </summary>
    Private ReadOnly events As New List(Of String)

    Sub New()
        Dim attrNames As String = Nothing
        browser = db.SearchByBrowser(Nothing, attrNames)
        Assert.Equal("name,description,freq,last_update", attrNames)
        AddHandler browser.BrowserEvent, Sub(id As MessageId, args As Object, ByRef result As Object) events.Add(id.ToString() & If(id = MessageId.HideDbWin, "", " " & Walk(db)))
        browser.Dock = DockStyle.Fill
        window.Controls.Add(browser)
        window.Show()
        ' DoEvents lets the window finish showing and the control fill its list before a test
        ' reads it.
        Application.DoEvents()
    End Sub

    Sub Dispose() Implements IDisposable.Dispose
        window.Close()
        db.Close()
    End Sub

    Private Function List() As ListView
        Return Find(Of ListView)(browser, "ChildListView")
    End Function

    Private Function Items() As String
        ' Names joined in display order without sorting, so the assertions check the order the
        ' browser shows.
        Return String.Join(",", List().Items.Cast(Of ListViewItem)().Select(Function(i) i.Name))
    End Function

    Private Function Texts(items As ToolStripItemCollection) As String
        Return String.Join(",", items.Cast(Of ToolStripItem)().Select(Function(i) i.Text))
    End Function

    ''' <summary>
    ''' Clicks the first item whose text matches exactly, then pumps messages so the click's
    ''' handlers finish before the test goes on.
    ''' </summary>
    Private Sub Click(items As ToolStripItemCollection, text As String)
        items.Cast(Of ToolStripItem)().First(Function(i) i.Text = text).PerformClick()
        Application.DoEvents()
    End Sub

    ' selects these items, then clicks a command of the list's context menu
    Private Sub Command(text As String, ParamArray names As String())
        For Each item As ListViewItem In List().Items
            item.Selected = names.Contains(item.Name)
        Next
        Click(List().ContextMenuStrip.Items, text)
    End Sub

    ''' <summary>
    ''' Types into the tag box and invokes its KeyPress handler with Enter (13) to run the search.
    ''' </summary>
    Private Sub Search(text As String)
        Dim box As TextBox = Find(Of TextBox)(browser, "TagTextBox")
        box.Text = text
        Raise(browser, "TagTextBox_KeyPress", box, New KeyPressEventArgs(ChrW(13)))
    End Sub

    ''' <summary>
    ''' Arms OnDialog for the next ListSelectionDialog, so it must be called before the command that
    ''' opens it; it selects the indexes and confirms with Button1 when visible, otherwise through
    ''' the list's double-click handler.
    ''' </summary>
    Private Sub PickInList(ParamArray indexes As Integer())
        OnDialog(Of ListSelectionDialog)(Sub(f)
                                             Dim box As ListBox = Find(Of ListBox)(f, "ListBox1")
                                             box.ClearSelected()
                                             For Each i As Integer In indexes
                                                 box.SetSelected(i, True)
                                             Next
                                             If Find(Of Button)(f, "Button1").Visible Then Find(Of Button)(f, "Button1").PerformClick() Else Raise(f, "activeListBox_DoubleClick", box, EventArgs.Empty)
                                         End Sub)
    End Sub

    <Fact>
    Sub CategoriesLeadToSeriesThatOpenCopyAndDrag()
        ' HideDbWin is sent once, before any selection; later checks skip it.
        Assert.Equal("HideDbWin", events(0))
        Assert.Equal("300000000,400000000,0,200000000,100000000", Items())
        Command("Open", "0")
        Assert.Equal("..,32991,32992,10", Items())
        Command("Open", "32992")
        Command("Open", "18")
        ' Category 18 lists its subcategory 104 ahead of its series.
        Assert.Equal("..,104,GDP,GDPC1,B230RC0A052NBEA", Items())
        Assert.Equal("Real Gross Domestic Product (Q,SAAR,Bil. of 2017 $)", List().Items("GDPC1").Text)
        Command("Copy", "GDP", "GDPC1")
        Command("Open", "GDPC1")
        ' Opening GDPC1 left it selected; a left-button press, then a move of 10 pixels each way,
        ' drags it.
        Raise(browser, "ChildListView_MouseDown", List(), New MouseEventArgs(MouseButtons.Left, 1, 5, 5, 0))
        Raise(browser, "ChildListView_MouseMove", List(), New MouseEventArgs(MouseButtons.Left, 0, 15, 15, 0))
        ' Copy sends the whole selection, and Open on a series sends PreviewSelected.
        Assert.Equal({"CopySelected GDP,GDPC1", "PreviewSelected GDPC1", "DragSelected GDPC1"}, events.Skip(1))
        ' ".." goes back to 32992, the parent of 18.
        Command("Open", "..")
        Assert.Equal("..,18", Items())
    End Sub

    <Fact>
    Sub SourcesReleasesAndReleaseDatesSetTheAsOfDate()
        ' LoadCategory jumps straight to a root without going through the list.
        browser.LoadCategory(100000000)
        Assert.Equal("..,100000001,100000018,100000022", Items())
        Command("Open", "100000001")
        Assert.Equal("..,200000018,200000021", Items())
        Command("Open", "200000021")
        Assert.Equal("..,WM2NS", Items())
        browser.LoadCategory(200000000)
        Assert.Equal("..,200000050,200000053,200000018,200000021", Items())
        PickInList(2) ' 2024-04-05, the dates being newest first
        ' The picked release date goes into RealTimePicker, and later copies carry it as an
        ' @yyyymmdd suffix.
        Command("Show Release Dates...", "200000050")
        Assert.Equal(#4/5/2024#, Find(Of DateTimePicker)(browser, "RealTimePicker").Value)
        Command("Open", "200000050")
        Command("Copy", "UNRATE")
        Assert.Equal("CopySelected UNRATE@20240405", events.Last())
        Dim attr As Object = Nothing, vals As Object = Nothing, ids As Object = Nothing
        ' Reading the suffixed id returns that vintage's values.
        db.ReadObject("UNRATE@20240405", "", attr, vals, ids)
        Assert.Equal({3.7, 3.9, 3.8}, CType(vals, Double()))
    End Sub

    <Fact>
    Sub CalendarListsThisWeeksReleases()
        browser.LoadCategory(400000000)
        Assert.Equal("..,400000004,400000005,400000002,400000001,400000003", Items())
        Command("Open", "400000004")
        ' Only membership is checked, not the full list or its order.
        Assert.Contains("200000018", Items())
        Assert.Contains("200000021", Items())
        Command("Open", "200000018")
        Assert.Equal("..,DGS10", Items())
    End Sub

    <Fact>
    Sub SearchViewFindsAndSortsSeries()
        browser.LoadCategory(300000000)
        Assert.Equal("*", Find(Of TextBox)(browser, "TagTextBox").Text)
        Search("domestic")
        Assert.Equal("GDP,GDPC1", Items())
        Search("*")
        ' "*" lists all six series in the search's default order.
        Assert.Equal("UNRATE,GDP,DGS10,GDPC1,WM2NS,B230RC0A052NBEA", Items())
        Dim order As ComboBox = Find(Of ComboBox)(browser, "SortOrderCombo")
        order.SelectedItem = "Highest Frequency"
        ' Only the first three are checked: DGS10, then WM2NS, then UNRATE under Highest
        ' Frequency.
        Assert.Equal("DGS10,WM2NS,UNRATE", String.Join(",", Items().Split(","c).Take(3)))
        order.SelectedItem = "Description"
        Assert.Equal("GDP,WM2NS,DGS10,B230RC0A052NBEA,GDPC1,UNRATE", Items())
    End Sub

    <Fact>
    Sub TagFiltersNarrowTheSeries()
        browser.LoadCategory(18)
        Dim bar As MenuStrip = Find(Of MenuStrip)(browser, "MenuStrip1")
        ' MakeAddFilterMenu builds the menu of tag groups through the browser's private method.
        Dim addFilter As ContextMenuStrip = Raise(browser, "MakeAddFilterMenu")
        Assert.Equal("Frequency,Seasonality,Geography,Source,Release,Other...", Texts(addFilter.Items))
        Click(addFilter.Items, "Frequency")
        ' Adding a group appends its menu as the last item of the bar, labelled "<Frequency>".
        Dim tagMenu As ToolStripMenuItem = bar.Items(bar.Items.Count - 1)
        Assert.Equal("<Frequency>", tagMenu.Text)
        Raise(browser, "MenuStrip1_ItemClicked", bar, New ToolStripItemClickedEventArgs(tagMenu))
        Click(tagMenu.DropDownItems, "Quarterly")
        ' Quarterly keeps the subcategory 104 and drops B230RC0A052NBEA.
        Assert.Equal("..,104,GDP,GDPC1", Items())
        ' Armed before "Other..." is clicked; the typed tag "Real" leaves only GDPC1.
        OnDialog(Of InputTagDialog)(Sub(f)
                                        Find(Of TextBox)(f, "TextBox1").Text = "Real"
                                        Find(Of Button)(f, "Button1").PerformClick()
                                    End Sub)
        Click(CType(Raise(browser, "MakeAddFilterMenu"), ContextMenuStrip).Items, "Other...")
        Assert.Equal("..,104,GDPC1", Items())
        OnDialog(Of ListSelectionDialog)(Sub(f)
                                             Dim checks As CheckedListBox = Find(Of CheckedListBox)(f, "CheckedListBox1")
                                             ' The tag dialog shows the active tags in lower case;
                                             ' swapping real for sa brings GDP back.
                                             Assert.Equal({"quarterly", "real"}, checks.CheckedItems.Cast(Of String)())
                                             checks.SetItemChecked(checks.Items.IndexOf("real"), False)
                                             checks.SetItemChecked(checks.Items.IndexOf("sa"), True)
                                             Find(Of Button)(f, "Button1").PerformClick()
                                         End Sub)
        Command("Filter by Tags...", "GDPC1")
        Assert.Equal("..,104,GDP,GDPC1", Items())
        ' Active tags appear at the end of the bar, capitalised, in the order they were added.
        Assert.EndsWith("#Quarterly,#Sa", Texts(bar.Items))
        ' over the limit, a group without a sort field keeps its most popular tags
        Dim exceeded As Boolean
        ' The group is read directly through ICategorySource with a limit of 3, so three tags come
        ' back and exceeded is set.
        Assert.Equal({"monthly", "quarterly", "annual"}, CType(db, CategoryBrowserControl.ICategorySource).GetTagGroupContents("freq", 3, exceeded, Nothing))
        Assert.True(exceeded)
    End Sub

    <Fact>
    Sub JumpsAndCopyAsOf()
        browser.LoadCategory(300000000)
        Search("population")
        PickInList(0) ' "Population" of the series' two categories
        ' Jump to Category opens the picked category; the last part of the header shows its name.
        Command("Jump to Category", "B230RC0A052NBEA")
        Assert.Equal("..,B230RC0A052NBEA", Items())
        Assert.Equal("Population", List().Columns(0).Text.Split(">"c).Last().Trim())
        ' Jump to Release lists the series of the release the series belongs to.
        Command("Jump to Release", "B230RC0A052NBEA")
        Assert.Equal("..,GDP,GDPC1,B230RC0A052NBEA", Items())
        PickInList(2, 3) ' 2024-04-25 and 2024-01-25 of the vintage dates, newest first
        Command("Copy As Of...", "GDP")
        ' One id per picked date; Walk sorts ordinally, so 20240125 comes before 20240425.
        Assert.Equal("CopySelected GDP@20240125,GDP@20240425", events.Last())
    End Sub
End Class
