Imports System.Runtime.InteropServices
Imports System.Windows.Forms

''' <summary>
''' The IMF (SDMX 2.0 CompactData), UN, ABS, Bundesbank and INSEE (SDMX 2.1 GenericData) managers
''' against their stand-in services (stubs/WebServices, data/sdmx/*.xml), through the host's calls.
''' </summary>
Public Class WebGenericTests
    ''' <summary>
    ''' Starts the web server before any test of the class. StartWebServices returns at once when a
    ''' port is already set, so every class shares the one server.
    ''' </summary>
    Shared Sub New()
        HostCalls.StartWebServices()
    End Sub

    ''' <summary>
    ''' Builds the ProgID from the manager's short name; for example, UN gives
    ''' GalnoRiaUN.DatabaseManager.
    ''' </summary>
    Private Shared Function Open(mgr As String, dbId As String, Optional ByRef attributes As String = Nothing, Optional options As String = "") As IDatabase
        Return HostCalls.OpenDb("GalnoRia" & mgr & ".DatabaseManager", dbId, attributes, options)
    End Function

    ''' <summary>ReadObject: (attributes, "period=value" lines).</summary>
    Private Shared Function Read(db As IDatabase, id As String, ByRef attr As Dictionary(Of String, Object)) As String()
        Dim a As Object = Nothing, vals As Object = Nothing, ids As Object = Nothing
        db.ReadObject(id, "", a, vals, ids)
        attr = HostCalls.ToDictionary(a)
        ' Pairs ids and vals by index. CDbl then CStr turns 681.0 into 681, which is why the
        ' expected strings carry no trailing zeros. A non-numeric value would throw
        ' InvalidCastException here.
        Return Enumerable.Range(0, CType(ids, Array).Length).Select(Function(i) CStr(ids(i)) & "=" & CStr(CDbl(vals(i)))).ToArray()
    End Function

    Private Shared Function ErrorOf(job As Action) As Integer
        ' Returns the HRESULT of the COMException the action must throw; any other outcome fails
        ' the assertion.
        Return Assert.Throws(Of COMException)(job).ErrorCode
    End Function

    <Theory>
    <InlineData("IMF", "IMF"), InlineData("UN", "UN"), InlineData("ABS", "ABS")>
    <InlineData("BBK", "Deutsche Bundesbank"), InlineData("Insee", "Insee")>
    <InlineData("Insee", "Insee", "proxyserver=")>   ' an empty proxy server option: no proxy
    Public Sub DescribeNamesTheDatabase(mgr As String, dbId As String, Optional options As String = "")
        Dim attributes As String = Nothing
        Open(mgr, dbId, attributes, options)
        Assert.Contains("dbid=" & dbId, attributes)
        ' Every manager here reports search=browser, the mode the browse test at the end of this
        ' class drives.
        Assert.Contains("search=browser", attributes)
    End Sub

    <Theory>
    <InlineData("IMF", "IMF", "DS-IFS__A.US.NGDP_XDC@startPeriod=2020", "2020=21060.5|2021=23315.1|2022=25744.1", "A")>
    <InlineData("UN", "UN", "DF_UNDATA_NA__A.FRA.GDP_USD@startPeriod=2020", "2020=2647.9|2021=2959.4|2022=2779.1", "A")>
    <InlineData("ABS", "ABS", "CPI__1.50.Q@startPeriod=2023-Q3", "2023Q3=135.3|2023Q4=136.1", "Q")>
    <InlineData("BBK", "Deutsche Bundesbank", "BBEX3__M.USD.EUR.AA@startPeriod=2023-05", "2023-05=1.0868|2023-06=1.084", "M")>
    <InlineData("Insee", "Insee", "IPC-2015__M.IPC.INDICE@startPeriod=2023-05", "2023-05=116.8|2023-06=117.1", "M")>
    <InlineData("Insee", "Insee", "SERIES_BDM__010565692@startPeriod=2023-Q1", "2023Q1=675.8|2023Q2=681", "T")>
    Public Sub ReadByKeyFromStartPeriod(mgr As String, dbId As String, id As String, expected As String, freq As String)
        Dim attr As Dictionary(Of String, Object) = Nothing
        ' The id is the dataflow, a double underscore, a positional key, then @startPeriod.
        ' Periods come back in each service's own form: ABS's 2023-Q3 becomes 2023Q3, the
        ' Bundesbank's 2023-05 stays as it is, and Insee's quarterly series reports frequency T.
        Assert.Equal(expected, String.Join("|", Read(Open(mgr, dbId), id, attr)))
        Assert.Equal(freq, attr("freq"))
    End Sub

    <Theory>
    <InlineData("IMF", "IMF", "DS-IFS__s1@startPeriod=2023", "2023Q1=127.1|2023Q2=129.7", "GB | PCPI_IX")>
    <InlineData("UN", "UN", "DF_UNDATA_POP__s3@startPeriod=2021", "2021=332|2022=333.3", "USA | POP")>
    <InlineData("ABS", "ABS", "LF__s2@startPeriod=2023-11", "2023-11=4|2023-12=3.8", "M13 | 1 | AUS")>
    <InlineData("BBK", "Deutsche Bundesbank", "BBXE1__s2@startPeriod=2023-05", "2023-05=149.33|2023-06=157.16", "JPY | EUR | EA")>
    <InlineData("Insee", "Insee", "IPC-2015__s3@startPeriod=2023-Q2", "2023Q2=681", "PIB | VALEUR")>
    Public Sub ReadByIndexAmongTheSeriesWithDataInThePeriod(mgr As String, dbId As String, id As String, expected As String, description As String)
        Dim attr As Dictionary(Of String, Object) = Nothing
        ' sN counts only the series that have observations from startPeriod on. So s3 of IPC-2015
        ' is the PIB VALEUR series, with its single 2023Q2 value.
        Assert.Equal(expected, String.Join("|", Read(Open(mgr, dbId), id, attr)))
        Assert.Equal(description, attr("description"))
    End Sub

    <Theory>
    <InlineData("IMF", "IMF", "DS-DOT__A.GB.TMG_CIF_USD", "REF_AREA", "GB", "2019", "2023")>
    <InlineData("UN", "UN", "DF_UNDATA_POP__A.DEU.POP", "REF_AREA", "DEU", "2018", "2022")>
    <InlineData("ABS", "ABS", "LF__M13.3.AUS.M", "SEX", "3", "2023-01", "2023-12")>
    <InlineData("BBK", "Deutsche Bundesbank", "BBEX3__A.USD.EUR.AA", "CURRENCY", "USD", "2019", "2023")>
    <InlineData("Insee", "Insee", "SERIES_BDM__010565692", "freq", "Q", "2022Q1", "2023Q2")>
    Public Sub ReadAttributesOnly(mgr As String, dbId As String, id As String, name As String, value As String, start As String, [end] As String)
        Dim a As Object = Nothing
        Open(mgr, dbId).ReadObjectAttributes(id, "", a)
        Dim attr = HostCalls.ToDictionary(a)
        ' The three values are compared as one array, so a failure shows all of them at once.
        Assert.Equal({value, start, [end]}, {attr(name), attr("start"), attr("end")})
    End Sub

    <Theory>
    <InlineData("IMF", "IMF", "DS-*__REF_AREA=US", "ds-dot__FREQ=A.INDICATOR=TXG_FOB_USD.REF_AREA=US|ds-ifs__FREQ=A.INDICATOR=NGDP_XDC.REF_AREA=US")>
    <InlineData("UN", "UN", "DF_UNDATA_N*__REF_AREA=USA", "df_undata_na__FREQ=A.REF_AREA=USA.SERIES=GDP_USD|df_undata_na__FREQ=Q.REF_AREA=USA.SERIES=GDP_GR")>
    <InlineData("ABS", "ABS", "C*__REGION=50", "cpi__FREQ=Q.MEASURE=1.REGION=50|cpi__FREQ=Q.MEASURE=2.REGION=50")>
    <InlineData("BBK", "Deutsche Bundesbank", "BB*__CURRENCY=JPY", "bbex3__CURRENCY=JPY.CURRENCY_DENOM=EUR.FREQ=M.SERIES_TYPE=AA|bbxe1__CURRENCY=JPY.CURRENCY_DENOM=EUR.FREQ=M.SERIES_TYPE=EA")>
    <InlineData("Insee", "Insee", "IPC*__INDICATEUR=PIB", "ipc-2015__FREQ=A.INDICATEUR=PIB.NATURE=VALEUR|ipc-2015__FREQ=T.INDICATEUR=PIB.NATURE=VALEUR")>
    Public Sub SearchThenReadTheHits(mgr As String, dbId As String, expression As String, expected As String)
        Dim db = Open(mgr, dbId)
        Dim found = HostCalls.Search(db, expression)
        ' Ordinal order sorts by code point, the order the expected string was written in. Each
        ' hit comes back with its dataflow in lower case and its dimensions named in alphabetical
        ' order.
        Assert.Equal(expected, String.Join("|", found.Keys.OrderBy(Function(k) k, StringComparer.Ordinal)))
        For Each hit In found
            Dim attr As Dictionary(Of String, Object) = Nothing
            Dim obs = Read(db, hit.Key, attr)
            ' The start and end a search hit reports must equal the first and last periods a read
            ' of that id returns. Split keeps the period before the =.
            Assert.Equal(hit.Value("start") & "|" & hit.Value("end"), obs.First().Split("="c)(0) & "|" & obs.Last().Split("="c)(0))
        Next
    End Sub

    ' ---- the parser's branches (UN: four dataflows, DSD FREQ.REF_AREA.SERIES) ----

    <Fact>
    Public Sub KeyFormsAndFiltersReadTheSeriesTheyName()
        Dim db = Open("UN", "UN"), attr As Dictionary(Of String, Object) = Nothing
        ' named dimensions, in any order; a short positional key (the rest open); start and end
        Assert.Equal("2016=3469.9", Read(db, "DF_UNDATA_NA__SERIES=GDP_USD.REF_AREA=DEU.FREQ=A", attr)(0))
        ' A one-code positional key fixes FREQ=Q and leaves REF_AREA and SERIES open.
        Assert.Equal("2022Q1=-0.5", Read(db, "DF_UNDATA_NA__Q", attr)(0))
        ' endPeriod follows startPeriod after a dot in the @ part and cuts the series to 2019 and
        ' 2020.
        Assert.Equal({"2019=328.3", "2020=331.5"}, Read(db, "DF_UNDATA_POP__A.USA.POP@startPeriod=2019.endPeriod=2020", attr))
        ' positional and named searches, then a read by position
        Assert.Equal(3, HostCalls.Search(db, "DF_UNDATA_POP__A.*").Count)
        Assert.Equal(2, HostCalls.Search(db, "DF_UNDATA_POP__REF_AREA=FRA,DEU").Count)      ' alternatives, sent as FRA+DEU
        ' A + in a positional key gives alternatives at that position.
        Assert.Equal(2, HostCalls.Search(db, "DF_UNDATA_POP__A.FRA+USA.POP").Count)
        ' s1 reads the dataflow's first series, here France's population starting in 2018.
        Assert.Equal("2018=66.9", Read(db, "DF_UNDATA_POP__s1", attr)(0))
    End Sub

    <Fact>
    Public Sub WrongIdsAndEmptyDataflowsGiveTheirErrors()
        Dim db = Open("UN", "UN")
        ' A dataflow name with no double underscore and no key is rejected.
        Assert.Equal(&H80040847, ErrorOf(Sub() Read(db, "DF_UNDATA_NA", Nothing)))
        Assert.Equal(&H800407F7, ErrorOf(Sub() db.SearchByAttributes("DF*__A", "")))        ' too many matches (4 > 3)
        Assert.Equal(&H800407F7, ErrorOf(Sub() db.SearchByAttributes("ZZ*__A", "")))        ' no dataflow like ZZ*
        Assert.Equal(&H800403F5, ErrorOf(Sub() db.SearchByAttributes("ZZ", "")))            ' none containing ZZ
        Assert.Equal(&H800403F5, ErrorOf(Sub() db.SearchByAttributes("", "")))              ' empty: every dataflow, too many
        Assert.Equal(&H800407F7, ErrorOf(Sub() db.SearchByAttributes("DF_NONE__A.FRA", "")))
        ' An empty reply is not an error; the search just yields no hits.
        Assert.Empty(HostCalls.Search(db, "DF_UNDATA_ENERGY__A"))                            ' the service: no results
        ' Reading from the empty dataflow fails with the same code as asking the national accounts
        ' flow for a POP key.
        Assert.Equal(&H800403F5, ErrorOf(Sub() Read(db, "DF_UNDATA_ENERGY__A.FRA.GDP_USD", Nothing)))
        Assert.Equal(&H800403F5, ErrorOf(Sub() Read(db, "DF_UNDATA_NA__A.FRA.POP", Nothing)))
    End Sub

    ' ---- browse: dataset list (filter, pages) → ucSearchSeries → Open → the host reads the selection ----

    Private events As New List(Of String)
    ''' <summary>
    ''' Kept in a field so the handler can call back into the database the browser came from. xUnit
    ''' builds a new instance for each test, so events and selection start empty.
    ''' </summary>
    Private browseDb As IDatabase
    Private selection As New List(Of String)

    ''' <summary>
    ''' Logs every event. On PreviewSelected it acts as the host does: it drains SearchNext and
    ''' reads each selected id.
    ''' </summary>
    Private Sub OnBrowserEvent(commandId As MessageId, commandArgs As Object, ByRef result As Object)
        events.Add(commandId.ToString())
        If commandId <> MessageId.PreviewSelected Then Return
        Dim id As String = Nothing, a As Object = Nothing, attr As Dictionary(Of String, Object) = Nothing
        While browseDb.SearchNext(id, a)
            selection.Add(id & " " & String.Join(" ", Read(browseDb, id, attr)))
        End While
    End Sub

    Private Shared Function Find(Of T As Control)(parent As Control, name As String) As T
        ' First throws when no control of that name exists anywhere under parent.
        Return CType(parent.Controls.Find(name, True).First(), T)
    End Function

    ''' <summary>
    ''' Runs the message loop until done holds or 20 seconds pass. The final assertion fails the
    ''' test on a timeout.
    ''' </summary>
    Private Shared Sub Pump(done As Func(Of Boolean))
        Dim until = Date.Now.AddSeconds(20)
        While Not done() AndAlso Date.Now < until
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        End While
        Assert.True(done())
    End Sub

    <Theory>
    <InlineData("UN", "4 datasets found|1/2|3", "2/2|1", "popul", "DF_UNDATA_POP", "France (FRA)|Germany (DEU)", ".FRA+DEU.",
        "df_undata_pop__FREQ=A.REF_AREA=DEU.SERIES=POP 2018=82.9 2019=83.1 2020=83.2 2021=83.2 2022=83.8 / df_undata_pop__FREQ=A.REF_AREA=FRA.SERIES=POP 2018=66.9 2019=67.2 2020=67.4 2021=67.6 2022=67.8")>
    <InlineData("IMF", "2 datasets found|1/1|2", "1/1|2", "IFS", "DS-IFS", "United States (US)", ".US.",
        "ds-ifs__FREQ=A.INDICATOR=NGDP_XDC.REF_AREA=US 2018=20533.1 2019=21381 2020=21060.5 2021=23315.1 2022=25744.1")>
    Public Sub BrowseFromTheDatasetListToASelectionTheHostReads(db As String, listed As String, nextPage As String, filter As String, dataset As String, areas As String, key As String, expected As String)
        browseDb = Open(db, db)
        Dim attrNames As String = Nothing
        Dim browser = CType(browseDb.SearchByBrowser(Nothing, attrNames), BrowseControl)
        AddHandler browser.BrowserEvent, AddressOf OnBrowserEvent
        Using window As New Form With {.Width = 800, .Height = 500}
            browser.Dock = DockStyle.Fill
            window.Controls.Add(browser)
            window.Show()
            Dim list = browser.Controls.OfType(Of ucSearchDatasets)().Single()
            ' With three rows a page, UN's four datasets give page 1/2 with 3 rows and page 2/2
            ' with 1. IMF's two datasets fit on 1/1, and NextPage stays on that page.
            list.PageSize = 3
            Dim grid = Find(Of DataGridView)(list, "datasetsGridView")
            ' Counts real rows, leaving out the grid's new-row placeholder.
            Dim rows = Function() grid.Rows.Cast(Of DataGridViewRow)().Count(Function(r) Not r.IsNewRow).ToString()
            Pump(Function() rows() <> "0")   ' the list arrives through the modal wait dialog
            Assert.Equal(listed, Find(Of Label)(list, "TotalFoundLabel").Text & "|" & Find(Of TextBox)(list, "txtPaging").Text & "|" & rows())
            Find(Of Button)(list, "NextPage").PerformClick()
            Assert.Equal(nextPage, Find(Of TextBox)(list, "txtPaging").Text & "|" & rows())
            ' OnClick is protected, so reflection raises the click the filter box reacts to.
            Dim box = Find(Of TextBox)(list, "filterTextBox"), click = GetType(Control).GetMethod("OnClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
            click.Invoke(box, {EventArgs.Empty})   ' clears the placeholder
            box.Text = filter
            click.Invoke(box, {EventArgs.Empty})   ' keeps the user's text
            Assert.Equal(filter, box.Text)
            ' After filtering, the wanted dataset is the first row.
            Assert.Equal(dataset, grid.Rows(0).Cells(0).Value)
            grid.Rows(0).Selected = True
            Find(Of Button)(list, "btnNext").PerformClick()

            Dim series = CType(browser.Controls.Find("ucSearchSeries", True).Single(), ucSearchSeries)
            ' The dimension list arrives later, so wait until it is set.
            Pump(Function() series.mdimensList IsNot Nothing)
            ' the user ticks areas under REF_AREA (position 2) and saves
            Dim dlg = series.CreateFilterDialog("REF_AREA", "Reference area", 1)
            dlg.Show()
            Dim codes = Find(Of CheckedListBox)(dlg, "chckdListBox")
            For Each area In areas.Split("|"c)
                codes.SetItemChecked(codes.Items.IndexOf(area), True)
            Next
            Find(Of Button)(dlg, "btnSave").PerformClick()
            Find(Of Button)(series, "btnGetSeries").PerformClick()
            ' The filter key keeps one slot per dimension of FREQ.REF_AREA.SERIES. Ticking France
            ' and Germany under REF_AREA gives .FRA+DEU., with the other slots empty.
            Assert.Equal(key, series.mDimensFilters)
            Find(Of Button)(Find(Of Control)(series, "flpButtons"), "btnOpen").PerformClick()   ' not a ucDimension's btnOpen
        End Using
        ' The browser first hides the database window and reports its size, and only then previews
        ' the selection.
        Assert.Equal({"HideDbWin", "UserControlSize", "PreviewSelected"}, events.Take(3).ToArray())
        ' Sorted, so the check does not depend on the order SearchNext gave the hits.
        Assert.Equal(expected, String.Join(" / ", selection.OrderBy(Function(s) s)))
    End Sub
End Class
