Imports System.Runtime.InteropServices
Imports System.Windows.Forms

''' <summary>
''' The four managers that browse with the tree (ECB, Eurostat, OECD, StatCan) against the stand-in
''' services (stubs/WebServices: Ecb.vb, Eurostat.vb, Oecd.vb, StatCan.vb over data/sdmx/*.xml).
''' </summary>
Public Class WebTreeTests

    ''' <summary>
    ''' Each open makes sure the web server runs; after the first call StartWebServices returns at
    ''' once.
    ''' </summary>
    Private Shared Function Open(progId As String, dbId As String, Optional ByRef attributes As String = Nothing) As IDatabase
        HostCalls.StartWebServices()
        Return HostCalls.OpenDb(progId, dbId, attributes)
    End Function

    ''' <summary>
    ''' ids and vals come back ByRef; the returned attributes are a case-insensitive dictionary.
    ''' </summary>
    Private Shared Function Read(db As IDatabase, id As String, ByRef ids As Object, ByRef vals As Object) As Dictionary(Of String, Object)
        Dim attr As Object = Nothing
        db.ReadObject(id, "", attr, vals, ids)
        Return HostCalls.ToDictionary(attr)
    End Function

    <Theory>
    <InlineData("GalnoRiaECB.DatabaseManager", "ECB")>
    <InlineData("GalnoRiaEurostat.DatabaseManager", "Eurostat")>
    <InlineData("GalnoRiaOECD.DatabaseManager", "OECD")>
    <InlineData("GalnoRiaStatCan.DatabaseManager", "StatCan")>
    Public Sub DescribeNamesTheDatabaseAndTheBrowser(progId As String, dbId As String)
        Dim attributes As String = Nothing
        Open(progId, dbId, attributes)
        ' Spaces are removed and a comma is required after the id, so the value must end there
        ' rather than merely begin with it.
        Assert.Contains("dbid=" & dbId & ",", attributes.Replace(" ", ""))
        Assert.Contains("search=browser", attributes)
    End Sub

    <Theory>
    <InlineData("GalnoRiaECB.DatabaseManager", "ECB", "EXR__M.USD.EUR.SP00.A", "M", "2023-01", 1.0785, 6)>
    <InlineData("GalnoRiaEurostat.DatabaseManager", "Eurostat", "nama_10_gdp__A.CP_MEUR.B1GQ.FR", "A", "2019", 2437635.0, 5)>
    <InlineData("GalnoRiaOECD.DatabaseManager", "OECD", "DSD_NAMAIN1@DF_QNA__Q.USA.B1GQ", "Q", "2023Q1", 26813.6, 4)>
    <InlineData("GalnoRiaStatCan.DatabaseManager", "StatCan", "DF_14100287__M.3.7", "M", "2023-07", 4.3, 6)>
    Public Sub ReadGivesTheSeries(progId As String, dbId As String, id As String, freq As String, firstPeriod As String, firstValue As Double, count As Integer)
        Dim ids As Object = Nothing, vals As Object = Nothing
        Dim a = Read(Open(progId, dbId), id, ids, vals)
        Assert.Equal(freq, a("freq"))
        ' count is the number of periods in the reply, and ids is an Object array.
        Assert.Equal(count, CType(ids, Object()).Length)
        Assert.Equal(firstPeriod, ids(0))
        ' firstValue is a Double, so the first cell must hold a number, not text.
        Assert.Equal(firstValue, vals(0))
    End Sub

    <Theory>
    <InlineData("GalnoRiaECB.DatabaseManager", "ECB", "BSI__Q.U2.L21", "BS_ITEM", "L21", "2022Q1", "2023Q2")>
    <InlineData("GalnoRiaEurostat.DatabaseManager", "Eurostat", "une_rt_m__M.SA.PC_ACT.DE", "GEO", "DE", "2023-07", "2023-12")>
    <InlineData("GalnoRiaOECD.DatabaseManager", "OECD", "DSD_PRICES@DF_PRICES_ALL__FREQ=A.REF_AREA=DEU.MEASURE=CPI", "MEASURE", "CPI", "2019", "2023")>
    <InlineData("GalnoRiaStatCan.DatabaseManager", "StatCan", "DF_17100009__FREQ=Q.GEOGRAPHY=2", "GEOGRAPHY", "2", "2023Q1", "2023Q4")>
    Public Sub AttributesOnly(progId As String, dbId As String, id As String, dimension As String, code As String, first As String, last As String)
        Dim attr As Object = Nothing
        Open(progId, dbId).ReadObjectAttributes(id, "", attr)
        Dim a = HostCalls.ToDictionary(attr)
        Assert.Equal(code, a(dimension))
        ' Periods keep each service's form: Eurostat months read like 2023-07, while StatCan
        ' quarters read like 2023Q1.
        Assert.Equal(first, a("start"))
        Assert.Equal(last, a("end"))
    End Sub

    <Theory>
    <InlineData("GalnoRiaECB.DatabaseManager", "ECB", "EXR__FREQ=A", "exr__CURRENCY=JPY.CURRENCY_DENOM=EUR.EXR_SUFFIX=A.EXR_TYPE=SP00.FREQ=A|exr__CURRENCY=USD.CURRENCY_DENOM=EUR.EXR_SUFFIX=A.EXR_TYPE=SP00.FREQ=A")>
    <InlineData("GalnoRiaEurostat.DatabaseManager", "Eurostat", "une_rt_m__M.SA.PC_ACT.*", "une_rt_m__FREQ=M.GEO=DE.S_ADJ=SA.UNIT=PC_ACT|une_rt_m__FREQ=M.GEO=FR.S_ADJ=SA.UNIT=PC_ACT")>
    <InlineData("GalnoRiaOECD.DatabaseManager", "OECD", "DSD_NAMAIN1@DF_QNA__Q.*.*", "dsd_namain1@df_qna__FREQ=Q.REF_AREA=JPN.TRANSACTION=B1GQ|dsd_namain1@df_qna__FREQ=Q.REF_AREA=USA.TRANSACTION=B1GQ")>
    <InlineData("GalnoRiaECB.DatabaseManager", "ECB", "EXR__*", "exr__CURRENCY=JPY.CURRENCY_DENOM=EUR.EXR_SUFFIX=A.EXR_TYPE=SP00.FREQ=A|exr__CURRENCY=JPY.CURRENCY_DENOM=EUR.EXR_SUFFIX=A.EXR_TYPE=SP00.FREQ=M|exr__CURRENCY=USD.CURRENCY_DENOM=EUR.EXR_SUFFIX=A.EXR_TYPE=SP00.FREQ=A|exr__CURRENCY=USD.CURRENCY_DENOM=EUR.EXR_SUFFIX=A.EXR_TYPE=SP00.FREQ=M")>
    Public Sub SearchFindsTheSeriesAndTheHostReadsAHit(progId As String, dbId As String, expression As String, expected As String)
        Dim db = Open(progId, dbId)
        Dim found = HostCalls.Search(db, expression)
        ' An ordinal sort matches the expected string. Hits list the dataflow in lower case and
        ' the dimensions by name in alphabetical order, whether the expression was named
        ' (EXR__FREQ=A) or positional with * slots.
        Assert.Equal(expected.Split("|"c), found.Keys.OrderBy(Function(k) k, StringComparer.Ordinal).ToArray())
        Dim ids As Object = Nothing, vals As Object = Nothing
        ' Reads the first hit and checks that its last period equals the end attribute the search
        ' reported for that same hit.
        Read(db, found.Keys.First(), ids, vals)
        Assert.Equal(found.Values.First()("end"), ids(UBound(ids)))
    End Sub

    <Fact>
    Public Sub StatCanSearchFindsNoDataflowListInTheCubeList()
        ' The search reads the dataflow list as SDMX-ML; StatCan's list of cubes is JSON.
        Dim ex = Assert.Throws(Of COMException)(Sub() HostCalls.Search(Open("GalnoRiaStatCan.DatabaseManager", "StatCan"), "DF_17100009__Q.1"))
        Assert.Equal(&H800407F7, ex.ErrorCode)
    End Sub

    <Fact>
    Public Sub StatCanTreeLoadsFromTheCubeListASearchCached()
        ' Empties StatCan's cache first, so the tree can only load from what this test's search
        ' fetched.
        FileStorageCache.ClearCache("StatCan")
        Dim db = Open("GalnoRiaStatCan.DatabaseManager", "StatCan")
        ' The search fails, as in the test above, but only its exception type is checked here.
        Assert.Throws(Of COMException)(Sub() HostCalls.Search(db, "DF_18100004*"))
        Dim browser As BrowseControl = db.SearchByBrowser(Nothing, Nothing)
        Dim tree As TreeView = Nothing
        Using window = ShowTree(browser, tree)
            ' Node throws if any part of the path is missing, so NotNull is reached only when the
            ' whole branch exists.
            Assert.NotNull(Node(tree, "Labour/Employment and unemployment"))
        End Using
    End Sub

    <Fact>
    Public Sub UnknownIdsGiveComErrors()
        Dim ids As Object = Nothing, vals As Object = Nothing, attr As Object = Nothing
        ' OECD: a new-style id (DSD_…@DF_…) not in the dataflow list returns without the old-id warning box.
        Dim ex = Assert.Throws(Of COMException)(Sub() Read(Open("GalnoRiaOECD.DatabaseManager", "OECD"), "DSD_X@DF_NONE__Q.USA", ids, vals))
        Assert.Equal(&H800403F5, ex.ErrorCode)
        ex = Assert.Throws(Of COMException)(Sub() Read(Open("GalnoRiaStatCan.DatabaseManager", "StatCan"), "DF_99999999__M.1", ids, vals))
        ' An unknown StatCan cube ends with the same code as the unknown OECD flow.
        Assert.Equal(&H800403F5, ex.ErrorCode)
        ' A known dataflow without "__" and a key is not found either.
        ex = Assert.Throws(Of COMException)(Sub() Read(Open("GalnoRiaOECD.DatabaseManager", "OECD"), "DSD_NAMAIN1@DF_QNA", ids, vals))
        Assert.Equal(&H800403F5, ex.ErrorCode)
        ex = Assert.Throws(Of COMException)(Sub() Read(Open("GalnoRiaStatCan.DatabaseManager", "StatCan"), "DF_17100009", ids, vals))
        Assert.Equal(&H800403F5, ex.ErrorCode)
        ex = Assert.Throws(Of COMException)(Sub() Open("GalnoRiaECB.DatabaseManager", "ECB").ReadObjectAttributes("NOPE__M.USD", "", attr))
        ' ECB reports an unknown dataflow with a different code, and its message names the id.
        Assert.Equal(&H800407F7, ex.ErrorCode)
        Assert.Contains("NOPE", ex.Message)
    End Sub

    ''' <summary>Every node of a tree as its path of texts, e.g. "Datasets/Topic/Economy".</summary>
    Private Shared Function Paths(node As TreeNode, Optional prefix As String = "") As List(Of String)
        ' Pre-order: each node's path comes first, then its children's, joined with /.
        Dim p = prefix & node.Text
        Dim result As New List(Of String) From {p}
        For Each child As TreeNode In node.Nodes
            result.AddRange(Paths(child, p & "/"))
        Next
        Return result
    End Function

    <Fact>
    Public Sub TreesFollowTheCategoriesOfEachService()
        ' These services are built directly rather than through Open, so the server and its
        ' redirect are started here first.
        HostCalls.StartWebServices()
        ' ECB: scheme > category > dataflow; an empty category is left out, an uncategorised flow goes to Others,
        ' a categorisation of a flow missing from the dataflow list (STS) is skipped.
        Dim ecb = Paths(New ECBService(New ECBRepository("https://data-api.ecb.europa.eu/service")).GetAllDatasetsTree())
        Assert.Contains("Datasets/Economic concepts/Exchange rates/Exchange Rates (EXR)", ecb)
        Assert.Contains("Datasets/Economic concepts/Prices, output, demand and labour/Indices of Consumer prices (ICP)", ecb)
        Assert.Contains("Datasets/Others/Others/Real Time Database (RTD)", ecb)
        Assert.DoesNotContain(ecb, Function(p) p.Contains("Government finance"))
        ' OECD: the categorisation target is a dot path into nested categories.
        Dim oecd = Paths(New OECDService(New OECDRepository("https://sdmx.oecd.org/public/rest")).GetAllDatasetsTree())
        Assert.Contains("Datasets/Topic/Employment/Labour market statistics/Monthly unemployment rates (DSD_PRICES@DF_IALFS_UNE_M)", oecd)
        Assert.Contains("Datasets/Others/Others/Key short-term economic indicators (DSD_KEI@DF_KEI)", oecd)
        ' Eurostat: branches and leaves of the table of contents; the leaf carries the dataset code.
        Dim estat = New EurostatService(New EurostatRepository("https://ec.europa.eu/eurostat/api/dissemination/sdmx/2.1")).GetAllDatasetsTree()
        Assert.Contains("Datasets/Population and social conditions (popul)/Labour market (labour)/Unemployment by sex and age - monthly data (une_rt_m)", Paths(estat))
        ' Tag holds the Dataflow; for Eurostat its DSDId is the dataset code itself.
        Assert.Equal("une_rt_m", CType(estat.Nodes(1).Nodes(0).Nodes(0).Tag, Dataflow).DSDId)
        ' StatCan: subject codes grow two digits a level; a cube without a subject goes to Others.
        Dim statcan = New StatCanService(New StatCanadaRepository("https://www150.statcan.gc.ca/t1/wds")).GetAllDatasetsTree()
        Assert.Contains("Categories/Labour/Employment and unemployment/Labour force characteristics by province, monthly (14100287)", Paths(statcan))
        Assert.Contains("Categories/Others/Gross domestic product, expenditure-based, quarterly (36100104)", Paths(statcan))
        ' StatCan's DSD id adds a prefix to the cube number.
        Assert.Equal("Data_Structure_14100287", CType(statcan.Nodes(1).Nodes(0).Nodes(0).Tag, Dataflow).DSDId)
    End Sub

    ' ---- the browser, driven as a user would ----

    Private Shared Sub Pump(done As Func(Of Boolean), Optional seconds As Integer = 30)
        ' Runs the message loop until done holds or the time is up, thirty seconds unless another
        ' limit is given.
        Dim until = Date.Now.AddSeconds(seconds)
        Do Until done() OrElse Date.Now > until
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        Loop
        Assert.True(done(), "timed out")
    End Sub

    Private Shared Function Find(Of T As Control)(parent As Control, name As String) As T
        ' FirstOrDefault gives Nothing for a control not created yet, which lets Pump poll until
        ' it appears.
        Return CType(parent.Controls.Find(name, True).FirstOrDefault(), T)
    End Function

    Private Shared Function Node(tree As TreeView, path As String) As TreeNode
        ' Starts at the root node, so paths leave out the root's own text; First throws on a
        ' missing part.
        Dim current As TreeNode = tree.Nodes(0)
        For Each part In path.Split("/"c)
            current = current.Nodes.Cast(Of TreeNode)().First(Function(n) n.Text = part)
        Next
        Return current
    End Function

    ''' <summary>Shows the browser in a window and waits until its tree has loaded.</summary>
    Private Shared Function ShowTree(browser As BrowseControl, ByRef tree As TreeView) As Form
        Dim window As New Form With {.Width = 900, .Height = 600}
        browser.Dock = DockStyle.Fill
        window.Controls.Add(browser)
        window.Show()
        Dim loaded = Find(Of TreeView)(browser, "treeDataset")
        ' Waits both for the nodes and for the Refresh button to be enabled again.
        Pump(Function() loaded.Nodes.Count > 0 AndAlso Find(Of Button)(browser, "btnRefresh").Enabled)
        tree = loaded
        Return window
    End Function

    Private Shared Sub Mouse(grid As Control, handler As String, e As MouseEventArgs)
        ' Calls the grid's protected mouse handlers directly by reflection, in place of real mouse
        ' messages.
        grid.GetType().GetMethod(handler, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(grid, {e})
    End Sub

    Private Shared Sub Click(tree As TreeView, n As TreeNode)
        ' Raises the node click the browser listens to, without a real mouse.
        GetType(TreeView).GetMethod("OnNodeMouseClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).
            Invoke(tree, {New TreeNodeMouseClickEventArgs(n, MouseButtons.Left, 1, 0, 0)})
    End Sub

    ''' <summary>
    ''' In the last row, UNIT_MEASURE offers the codes GY and IX, and ticking IX leaves a single
    ''' series.
    ''' </summary>
    <Theory>
    <InlineData("GalnoRiaECB.DatabaseManager", "ECB", "Economic concepts/Exchange rates", "Exchange Rates (EXR)", 4, "btnOpen")>
    <InlineData("GalnoRiaEurostat.DatabaseManager", "Eurostat", "Economy and finance (economy)/National accounts (ESA 2010) (na10)", "Gross domestic product (GDP) and main components (nama_10_gdp)", 3, "btnCopy")>
    <InlineData("GalnoRiaOECD.DatabaseManager", "OECD", "Topic/Economy/National accounts", "Quarterly GDP and components (DSD_NAMAIN1@DF_QNA)", 3, "drag")>
    <InlineData("GalnoRiaStatCan.DatabaseManager", "StatCan", "Labour/Employment and unemployment", "Labour force characteristics by province, monthly (14100287)", 2, "btnCopy")>
    <InlineData("GalnoRiaOECD.DatabaseManager", "OECD", "Others/Others", "Key short-term economic indicators (DSD_KEI@DF_KEI)", 1, "btnCopy", "UNIT_MEASURE", "GY|IX", "IX")>
    Public Sub BrowseFromTheTreeToASelectionTheHostReads(progId As String, dbId As String, category As String, dataset As String, seriesCount As Integer, button As String,
                                                         Optional dimension As String = Nothing, Optional offered As String = Nothing, Optional code As String = Nothing)
        Dim db = Open(progId, dbId)
        Dim attrNames As String = Nothing
        Dim browser As BrowseControl = db.SearchByBrowser(Nothing, attrNames)
        Dim events As New List(Of MessageId)
        Dim selected As New Dictionary(Of String, Dictionary(Of String, Object))
        ' The handler plays the host: on any of the three selection events it drains SearchNext
        ' into selected. Dictionary.Add would throw on a repeated id.
        AddHandler browser.BrowserEvent, Sub(id As MessageId, args As Object, ByRef result As Object)
                                             events.Add(id)
                                             ' DragSelected is the only event answered through
                                             ' result, here with the one-byte array {1}.
                                             If id = MessageId.DragSelected Then result = New Byte() {1}
                                             If id = MessageId.PreviewSelected OrElse id = MessageId.CopySelected OrElse id = MessageId.DragSelected Then
                                                 Dim sid As String = Nothing, attr As Object = Nothing
                                                 While db.SearchNext(sid, attr)
                                                     selected.Add(sid, HostCalls.ToDictionary(attr))
                                                 End While
                                             End If
                                         End Sub
        Dim tree As TreeView = Nothing
        Using window = ShowTree(browser, tree)
            ' A click on the category lists its datasets; the user picks one and presses Next.
            Click(tree, Node(tree, category))
            Dim list = Find(Of ListView)(browser, "listViewContent")
            Dim item = list.Items.Cast(Of ListViewItem)().Single(Function(i) i.Text = dataset)
            item.Selected = True
            Find(Of Button)(browser, "btnNext").PerformClick()
            Dim series As ucSearchSeries = Nothing
            ' The series control exists only after Next, so each poll looks it up again and also
            ' waits for its dimension list.
            Pump(Function()
                     series = Find(Of ucSearchSeries)(browser, "ucSearchSeries")
                     Return series IsNot Nothing AndAlso series.mdimensList IsNot Nothing
                 End Function)
            If dimension IsNot Nothing Then
                ' A dimension without a codelist offers the codes of the flow's content constraint.
                Dim dlg = series.CreateFilterDialog(dimension, dimension, series.mdimensList.Values.Cast(Of DimCodeList)().Single(Function(d) d.id = dimension).pos - 1)
                dlg.Show()
                Dim codes = Find(Of CheckedListBox)(dlg, "chckdListBox")
                Assert.Equal(offered.Split("|"c), codes.Items.Cast(Of Object)().Select(Function(i) i.ToString()).OrderBy(Function(c) c).ToArray())
                codes.SetItemChecked(codes.Items.IndexOf(code), True)
                Find(Of Button)(dlg, "btnSave").PerformClick()
            End If
            Dim buttons = Find(Of Control)(series, "flpButtons")
            Find(Of Button)(buttons, "btnGetSeries").PerformClick()
            Dim grid = Find(Of DataGridView)(series, "dgvSeries")
            Assert.Equal(seriesCount, grid.Rows.Count)
            ' Open, Copy or a drag out of the grid hands the ticked series (all of them) to the host.
            If button = "drag" Then
                ' Presses inside the second cell of the first row, then moves 38 pixels right and
                ' down with the left button still held.
                Dim cell = grid.GetCellDisplayRectangle(1, 0, False)
                Mouse(grid, "OnMouseDown", New MouseEventArgs(MouseButtons.Left, 1, cell.X + 2, cell.Y + 2, 0))
                Mouse(grid, "OnMouseMove", New MouseEventArgs(MouseButtons.Left, 0, cell.X + 40, cell.Y + 40, 0))
            Else
                Find(Of Button)(buttons, button).PerformClick()
            End If
        End Using
        Assert.Equal(MessageId.HideDbWin, events(0))
        ' Maps each action to its event: btnOpen to PreviewSelected, btnCopy to CopySelected, and
        ' a drag to DragSelected.
        Assert.Contains(If(button = "btnOpen", MessageId.PreviewSelected, If(button = "btnCopy", MessageId.CopySelected, MessageId.DragSelected)), events)
        Assert.Equal(seriesCount, selected.Count)
        ' With a filter, exactly one series is selected, and its attribute for the dimension is
        ' the ticked code.
        If dimension IsNot Nothing Then Assert.Equal(code, selected.Values.Single()(dimension))
        ' The host reads a selected series.
        Dim ids As Object = Nothing, vals As Object = Nothing
        Dim first = selected.Keys.OrderBy(Function(k) k).First()
        Read(db, first, ids, vals)
        Assert.True(CType(vals, Object()).Length > 1)
        ' START finds the start attribute because ToDictionary ignores case; the first period read
        ' must equal it.
        Assert.Equal(selected(first)("START"), ids(0))
    End Sub

    <Fact>
    Public Sub TreeSearchBoxAndRefresh()
        Dim browser As BrowseControl = Open("GalnoRiaECB.DatabaseManager", "ECB").SearchByBrowser(Nothing, Nothing)
        Dim tree As TreeView = Nothing
        Using window = ShowTree(browser, tree)
            ' Typing in the search box lists, after a pause, every node whose title holds the text.
            Dim list = Find(Of ListView)(browser, "listViewContent")
            ' Setting Text raises TextChanged, as typing would.
            Find(Of TextBox)(browser, "txtSearch").Text = "PRICES"
            Pump(Function() list.Items.Count > 0)
            ' Both a category title and a dataset title contain prices; the match ignores case.
            Assert.Equal({"Indices of Consumer prices (ICP)", "Prices, output, demand and labour"}, list.Items.Cast(Of ListViewItem)().Select(Function(i) i.Text).OrderBy(Function(t) t).ToArray())
            ' Refresh empties ECB's file cache and loads the tree again.
            Dim cached = FileStorageCache.GetFileName("ECB", SDMXResourceType.Categorisation, "https://data-api.ecb.europa.eu/service/categorisation")
            Dim before = File.GetLastWriteTimeUtc(cached)
            Dim oldRoot = tree.Nodes(0)
            ' Waits over a second so the rewritten file gets a later write time even on file
            ' systems with coarse timestamps.
            Threading.Thread.Sleep(1100)
            Find(Of Button)(browser, "btnRefresh").PerformClick()
            ' Compares node objects, so the old tree cannot pass as the reloaded one.
            Pump(Function() tree.Nodes.Count > 0 AndAlso tree.Nodes(0) IsNot oldRoot AndAlso Find(Of Button)(browser, "btnRefresh").Enabled)
            Assert.True(File.GetLastWriteTimeUtc(cached) > before)
            ' The reload gives the same number of top-level branches under the root.
            Assert.Equal(oldRoot.Nodes.Count, tree.Nodes(0).Nodes.Count)
        End Using
    End Sub
End Class
