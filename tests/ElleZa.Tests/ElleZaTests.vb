<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' 003_ElleZa through the host's calls, against the Blpapi stand-in and its data in
''' data/localhost/ (copied beside these tests). Expected numbers are read from the same data.
''' </summary>
Public Class ElleZaTests
    Const ClientInfo As String = "EViews10 2020-01-01"
    Const DataError As Integer = &H80040845

    ''' <summary>
    ''' Declared as Object so late binding reaches members the interfaces don't declare, such as
    ''' ParseObjectId and session.
    ''' </summary>
    Private ReadOnly mgr As Object

    Public Sub New()
        ' xUnit builds a new instance for each test, so every test starts in the invariant culture
        ' that Date.Parse and Double.Parse in History expect; ReadsStaticFields changes it only
        ' for the rest of its own run.
        Threading.Thread.CurrentThread.CurrentCulture = CultureInfo.InvariantCulture
        mgr = CreateObject("ElleZa.DatabaseManager")
        ' Called first, as the host does, before any database is opened.
        mgr.GetAttributes(ClientInfo)
    End Sub

    Private Function Open(sector As String, Optional server As String = "localhost:8194") As EViewsEdx.IDatabase
        Return mgr.OpenDb(sector, EViewsEdx.OpenCreateMode.OpenExisting, EViewsEdx.ReadWriteMode.ReadOnly, server, "", "")
    End Function

    ''' <summary>Rows (name, value) of an attr array, up to the first empty row.</summary>
    Private Shared Function Attrs(attr As Object) As Dictionary(Of String, Object)
        Dim d As New Dictionary(Of String, Object)
        ' Stopping at the first row without a name skips unused rows at the end of the array; a
        ' repeated name keeps its last value.
        For i = 0 To attr.GetLength(0) - 1
            If attr(i, 0) Is Nothing Then Exit For
            d(attr(i, 0)) = attr(i, 1)
        Next
        Return d
    End Function

    ''' <summary>Daily rows of a security in history.txt: date → the named column.</summary>
    Private Shared Function History(security As String, column As String) As SortedDictionary(Of Date, Double)
        ' Takes the lines after the [security] header up to the next bracketed header; the first
        ' of them names the columns.
        Dim lines = File.ReadAllLines(Path.Combine(AppContext.BaseDirectory, "data", "localhost", "history.txt")).SkipWhile(Function(l) l <> "[" & security & "]").Skip(1).TakeWhile(Function(l) Not l.StartsWith("[")).ToList()
        ' A column missing from the header gives -1, and indexing a split row with it throws; a
        ' repeated date keeps the later row.
        Dim col = Array.IndexOf(lines(0).Split(","c), column)
        Dim result As New SortedDictionary(Of Date, Double)
        For Each l In lines.Skip(1)
            result(Date.Parse(l.Split(","c)(0))) = Double.Parse(l.Split(","c)(col))
        Next
        Return result
    End Function

    ''' <summary>A dialog's control, found by its name as a user finds it by its label.</summary>
    Private Shared Function C(form As Form, name As String) As Object
        ' Single throws unless exactly one control has the name; the Object result lets steps call
        ' SelectedIndex, Items or PerformClick late-bound without casts.
        Return form.Controls.Find(name, True).Single()
    End Function

    Private Shared Function ComError(action As Action) As COMException
        Return Assert.Throws(Of COMException)(action)
    End Function

    ' ---- jobs ----

    <Fact>
    Public Sub DescribesAndListsSectors()
        Dim attributes As String = mgr.GetAttributes(ClientInfo)
        Assert.StartsWith("name=Bloomberg, description=Bloomberg Database, type=bloom", attributes)
        Assert.Contains("server=localhost:8194", attributes)
        ' Sectors come one per line; the trailing | shows the list also ends with a line feed
        ' after Client.
        Assert.Equal("Govt|Corp|Mtge|M-Mkt|Muni|Pfd|Equity|Comdty|Index|Curncy|Client|", mgr.GetDatabaseIds("", "", "").Replace(vbLf, "|"))
    End Sub

    <Fact>
    Public Sub StoredPreferencesChooseTheStaticFields()
        ' Fields before the semicolon apply to All sectors, those after Equity: to that sector
        ' alone; NAME(Title) makes the attribute appear as Title, and freq, start and end follow
        ' the chosen fields.
        mgr.SetPreferences("All:CRNCY;Equity:NAME(Title),ID_ISIN")
        Dim attr As Object = Nothing
        Open("Equity").ReadObjectAttributes("IBM US", "", attr)
        Dim a = Attrs(attr)
        Assert.Equal({"CRNCY", "Title", "ID_ISIN", "freq", "start", "end"}, a.Keys.ToArray())
        Assert.Equal("US4592001014", a("ID_ISIN"))
    End Sub

    <Fact>
    Public Sub PreferencesDialogAddsRemovesMovesAndRenamesFields()
        Dim prefs As String = Nothing
        ' Steps run in order; the third finds the same defaultFieldsDialog again once fieldBrowse
        ' has closed.
        Dim drive = New Driver().Upon(Of ElleZa.defaultFieldsDialog)(
            Sub(d)
                C(d, "sectorList").SelectedIndex = C(d, "sectorList").Items.IndexOf("Equity")
                Assert.Equal("Issuer Name", C(d, "fieldList").Items(1).SubItems(1).Text)
                C(d, "addButton").PerformClick()
            End Sub).Upon(Of ElleZa.fieldBrowse)(
            Sub(f)
                C(f, "FieldSearchBox").Text = "isin"
                C(f, "searchButton").PerformClick()
                C(f, "fieldList").Items(0).Selected = True
                C(f, "okButton").PerformClick()
            End Sub).Upon(Of ElleZa.defaultFieldsDialog)(
            Sub(d)
                ' The field picked in fieldBrowse is appended as the third item.
                Assert.Equal("ID_ISIN", C(d, "fieldList").Items(2).Text)
                C(d, "fieldList").Items(1).Selected = True
                ' The expected preferences trace these clicks: the Issuer Name field is removed,
                ' ID_ISIN moves above NAME, and the label Isin is kept while NAME keeps
                ' Description.
                C(d, "removeButton").PerformClick()
                C(d, "upButton").PerformClick()
                C(d, "fieldList").Items(0).Text = "Isin"   ' what an in-place label edit leaves
                C(d, "okButton").PerformClick()
            End Sub)
        ' ConfigurePreferences returns only after the dialogs close, so Check runs after it and
        ' rethrows any failed step.
        Dim ok As Boolean = mgr.ConfigurePreferences("localhost:8194", "", "", prefs)
        drive.Check()
        Assert.True(ok)
        ' Semicolons on both sides show Equity lies between other sectors in the string.
        Assert.Contains(";Equity:ID_ISIN(Isin),NAME(Description);", prefs)
    End Sub

    <Fact>
    Public Sub EditAllReplacesTheListsItNames()
        Dim prefs As String = Nothing
        Dim drive = New Driver().Upon(Of ElleZa.defaultFieldsDialog)(
            Sub(d) C(d, "editAllButton").PerformClick()).Upon(Of ElleZa.EditAllDialog)(
            Sub(e)
                ' Lowercase names and line breaks are accepted: the expected string has CRNCY
                ' upper-cased and no breaks, while sectors the text does not name, such as Govt
                ' and Curncy, keep their lists.
                C(e, "preferenceTextBox").Text = "All:" & vbCrLf & "crncy;" & vbCrLf & "Index:LONG_COMP_NAME(Description)," & vbCrLf & "INDX_UNITS;"
                C(e, "OKButton").PerformClick()
            End Sub).Upon(Of ElleZa.defaultFieldsDialog)(Sub(d) C(d, "okButton").PerformClick())
        ' An empty server string still opens the dialog.
        Assert.True(mgr.ConfigurePreferences("", "", "", prefs))
        drive.Check()
        Assert.StartsWith("All:CRNCY;Govt:SECURITY_DES(Description)", prefs)
        Assert.EndsWith(";Index:LONG_COMP_NAME(Description),INDX_UNITS;Curncy:LONG_COMP_NAME(Description)", prefs)
    End Sub

    <Fact>
    Public Sub ReadsStaticFields()
        Dim attr As Object = Nothing
        ' The id carries its own Govt key under the None sector; static values keep their types, a
        ' Date for MATURITY and a Double for Coupon.
        Open("None").ReadObjectAttributes("T 4<1/2> 05/15/30 Govt", "", attr)
        Dim a = Attrs(attr)
        Assert.Equal("US GOVERNMENT", a("Security Type"))
        Assert.Equal(#5/15/2030#, a("MATURITY"))
        Assert.Equal(4.5, a("Coupon"))
        Assert.False(a.ContainsKey("start"))   ' no history for the bond
        Open("Equity").ReadObjectAttributes("IBM US Equity", "", attr)
        a = Attrs(attr)
        Assert.Equal("INTL BUSINESS MACHINES CORP", a("Description"))
        ' Daily history gives freq, and start and end as Dates, here October 2019 to December
        ' 2020.
        Assert.Equal({"DAILY", #10/1/2019#, #12/31/2020#}, {a("freq"), a("start"), a("end")})
        Threading.Thread.CurrentThread.CurrentCulture = New CultureInfo("en-US")   ' the start is "1/2/2020", eight characters
        Open("Comdty").ReadObjectAttributes("GC1 Comdty", "", attr)
        Assert.Equal(#1/2/2020#, Attrs(attr)("start"))
    End Sub

    ''' <summary>
    ''' Each period is dated by its last day with data and valued by that day's close: weekly ids
    ''' start 2020-12-04, monthly 2020-01-31, and every case ends 2020-12-31.
    ''' </summary>
    <Theory>
    <InlineData("D5 2020-12-01 2020-12-31", "IBM US Equity", 22, "2020-12-01")>
    <InlineData("W 2020-12-01 2020-12-31", "SPX Index", 5, "2020-12-04")>
    <InlineData("M 2020-01-01 2020-12-31", "SPX Index", 12, "2020-01-31")>
    <InlineData("Q 2020-01-01 2020-12-31", "SPX Index", 4, "2020-03-31")>
    <InlineData("A 2019-01-01 2020-12-31", "SPX Index", 2, "2019-12-31")>
    Public Sub ReadsHistoryAtEachFrequency(freqInfo As String, id As String, count As Integer, firstDate As String)
        Dim attr As Object = Nothing, vals As Object = Nothing, ids As Object = Nothing
        ' The field name follows the security in the id.
        Open("None").ReadObject(id & " PX_LAST", freqInfo, attr, vals, ids)
        Dim daily = History(id, "PX_LAST")
        Assert.Equal(count, vals.Length)
        Assert.Equal(Date.Parse(firstDate), ids(0))
        For i = 0 To count - 1   ' each period gives its last day's close
            ' Indexing by the returned date throws if a period's date is not a row of history.txt.
            Assert.Equal(daily(ids(i)), vals(i))
        Next
        Assert.Equal(#12/31/2020#, ids(count - 1))
    End Sub

    <Fact>
    Public Sub ReadsHistoryInTheBdhFormWithACurrencyOverride()
        Dim attr As Object = Nothing, vals As Object = Nothing, ids As Object = Nothing
        ' The BDH form quotes the lowercase security and field and takes overrides; with CRNCY=EUR
        ' the last value equals the USD open divided by that day's EURUSD close, to nine decimal
        ' places.
        Open("None").ReadObject("@BDH(""ibm us equity"",""px_open"",20201201,20201231,""DTS=S"",""CRNCY=EUR"")", "D5 2020-12-01 2020-12-31", attr, vals, ids)
        Dim opens = History("IBM US Equity", "PX_OPEN"), eurusd = History("EURUSD Curncy", "PX_LAST")
        Assert.Equal(22, vals.Length)
        Assert.Equal(opens(#12/31/2020#) / eurusd(#12/31/2020#), vals(21), 9)
    End Sub

    <Fact>
    Public Sub ReadsIntradayBars()
        Dim attr As Object = Nothing, vals As Object = Nothing, ids As Object = Nothing
        Open("Equity").ReadObject("IBM US Equity PX_HIGH", "15MIN 2020-12-31 2021-01-01", attr, vals, ids)
        ' bars from trades.txt: the highest price in each quarter hour that has trades
        Dim trades = File.ReadAllLines(Path.Combine(AppContext.BaseDirectory, "data", "localhost", "trades.txt")).Where(Function(l) l.StartsWith("2020")).Select(Function(l) l.Split(","c))
        ' Each trade falls in the quarter hour its minute of day floors to: 10:37 is 637 minutes,
        ' 637/15 floors to 42, and 42×15 = 630 gives 10:30.
        Dim bars = trades.GroupBy(Function(t) Date.Parse(t(0)).Date.AddMinutes(Math.Floor(Date.Parse(t(0)).TimeOfDay.TotalMinutes / 15) * 15)).ToList()
        Assert.True(bars.Count > 20)   ' more than one message of bars
        ' GroupBy keeps first-appearance order, so the ids match only while trades.txt lists times
        ' in ascending order.
        Assert.Equal(bars.Select(Function(b) b.Key).ToArray(), ids)
        Assert.Equal(bars.Select(Function(b) b.Max(Function(t) Double.Parse(t(1)))).ToArray(), vals)
    End Sub

    <Fact>
    Public Sub BrowsesAndSearchesInstruments()
        Dim db = Open("None")
        Dim attrNames As String = Nothing
        Dim drive = New Driver().Upon(Of ElleZa.BrowseDialog)(
            Sub(b)
                C(b, "InstrumentSearchText").Text = "ibm equity"
                C(b, "itemsReturnedList").SelectedItem = "10"
                C(b, "OKButton").PerformClick()
            End Sub)
        ' Nothing as the first argument still opens the dialog; attrNames comes back filled with
        ' the names of the attributes SearchNext returns.
        db.SearchByBrowser(Nothing, attrNames)
        drive.Check()
        Assert.Equal("Name,Description", attrNames)
        Dim id As String = Nothing, attr As Object = Nothing, found As New List(Of String)
        While db.SearchNext(id, attr)
            ' Here attr is one name=value string, so it concatenates directly.
            found.Add(id & "|" & attr)
        End While
        Assert.Equal({"IBM US Equity|Description=INTL BUSINESS MACHINES CORP", "IBM LN Equity|Description=INTL BUSINESS MACHINES CORP"}, found)
        db.SearchByAttributes("ln", "")   ' the sector chosen in the dialog still filters
        Assert.True(db.SearchNext(id, attr))
        Assert.Equal("IBM LN Equity", id)
        Assert.False(db.SearchNext(id, attr))
    End Sub

    <Fact>
    Public Sub FieldBrowseFillsTheFieldAndCancelGivesTheCancelError()
        ' Typed text that matches no listed field is checked with the service and copied
        ' upper-cased into fieldSpecification; cancelling BrowseDialog then makes SearchByBrowser
        ' throw.
        Dim drive = New Driver().Upon(Of ElleZa.BrowseDialog)(Sub(b) C(b, "fieldBrowseButton").PerformClick()).Upon(Of ElleZa.fieldBrowse)(
            Sub(f)
                C(f, "FieldSearchBox").Text = "price"
                C(f, "searchButton").PerformClick()
                Assert.Equal({"PX_LAST", "PX_OPEN", "PX_HIGH", "PX_LOW"}, CType(C(f, "fieldList"), ListView).Items.Cast(Of ListViewItem).Select(Function(i) i.Text).ToArray())
                Assert.Equal("Last price of the day.", C(f, "fieldList").Items(0).ToolTipText)
                C(f, "FieldSearchBox").Text = "px_volume"   ' not listed, so the service is asked
                C(f, "okButton").PerformClick()
            End Sub).Upon(Of ElleZa.BrowseDialog)(
            Sub(b)
                Assert.Equal("PX_VOLUME", C(b, "fieldSpecification").Text)
                C(b, "myCancelButton").PerformClick()
            End Sub)
        Dim e = ComError(Sub() Open("Equity").SearchByBrowser(Nothing, ""))
        drive.Check()
        Assert.Equal(&H80040586, e.ErrorCode)
    End Sub

    <Fact>
    Public Sub OverrideBrowseSetsOverridesThatTheReadApplies()
        Dim db = Open("Equity")
        Dim drive = New Driver().Upon(Of ElleZa.BrowseDialog)(
            Sub(b)
                C(b, "InstrumentSearchText").Text = "IBM US"
                ' The typed CAPCHG=Y is kept, and the override chosen in the next dialog is
                ' appended after it.
                C(b, "overrideSpecification").Text = "CAPCHG=Y"
                C(b, "overrideBrowseButton").PerformClick()
            End Sub).Upon(Of ElleZa.overrideBrowseDialog)(
            Sub(o)
                ' Column 2 of each row holds the override's description.
                Assert.Equal({"CRNCY|Currency", "PRICING_SOURCE|Pricing Source"}, CType(C(o, "overrideList"), ListView).Items.Cast(Of ListViewItem).Select(Function(i) i.Text & "|" & i.SubItems(2).Text).ToArray())
                C(o, "overrideList").Items(0).Selected = True
                C(o, "valueBox").Text = "EUR"
                C(o, "setButton").PerformClick()
                C(o, "okButton").PerformClick()
            End Sub).Upon(Of ElleZa.BrowseDialog)(Sub(b) C(b, "OKButton").PerformClick())
        db.SearchByBrowser(Nothing, "")
        drive.Check()
        Dim id As String = Nothing, attr As Object = Nothing, vals As Object = Nothing, ids As Object = Nothing
        Assert.True(db.SearchNext(id, attr))
        ' The sector adds Equity to the searched IBM US, and the id carries both overrides for
        ' ReadObject to apply.
        Assert.Equal("IBM US Equity CAPCHG=Y CRNCY=EUR", id)
        db.ReadObject(id, "D5 2020-12-31 2020-12-31", attr, vals, ids)
        ' The price for 2020-12-31 in EUR: the USD close divided by the EURUSD close.
        Assert.Equal(History("IBM US Equity", "PX_LAST")(#12/31/2020#) / History("EURUSD Curncy", "PX_LAST")(#12/31/2020#), vals(0), 9)
    End Sub

    <Fact>
    Public Sub ProposesAName()
        Dim id As String = "ibm us equity x100"
        ' With the EViewsDatabase format the name is changed and False returned: Equity is dropped
        ' and x100 becomes X100; SameAsSelf leaves the id as it is.
        Assert.False(mgr.ProposeName(id, EViewsEdx.DbFormat.EViewsDatabase, ""))
        Assert.Equal("ibm us X100", id)
        id = "IBM US Equity"
        mgr.ProposeName(id, EViewsEdx.DbFormat.SameAsSelf, "")
        Assert.Equal("IBM US Equity", id)
    End Sub

    <Fact>
    Public Sub CloseStopsTheSessionAndOpenDbStartsAnother()
        Dim attr As Object = Nothing
        Open("Equity")
        ' Close through the interface drops the session; the later read proves the next OpenDb
        ' starts one again.
        CType(mgr, EViewsEdx.IDatabaseManager).Close()
        Assert.Null(mgr.session)
        Open("Index").ReadObjectAttributes("SPX", "", attr)
        Assert.Equal("Index Points", Attrs(attr)("Units"))
    End Sub

    ' ---- rules ----

    <Theory>
    <InlineData("ibm us equity", "", "ibm us equity", "", "")>
    <InlineData("ibm us equity px_open", "", "ibm us equity", "PX_OPEN", "")>
    <InlineData("IBM US Equity PX_LAST CAPCHG=Y FX=EUR", "", "IBM US Equity", "PX_LAST", "CAPCHG=Y FX=EUR")>
    <InlineData("IBM US", "Equity", "IBM US Equity", "", "")>
    <InlineData("IBM", "", "IBM ", "", "")>
    <InlineData("@BDH(""ibm us equity"",""px_open"",d1,d2,""DTS=S"",""CRNCY=EUR"")", "", "ibm us equity", "px_open", "CRNCY=EUR")>
    <InlineData("T 4<1/2> 05/15/30 Govt", "", "T 4.5 05/15/30 Govt", "", "")>
    Public Sub ParsesObjectIds(id As String, defaultKey As String, ticker As String, field As String, pairs As String)
        Dim securityName As String = Nothing, yellowKey As String = Nothing, fieldName As String = Nothing
        Dim table As Hashtable = Nothing
        ' The returned ticker includes the yellow key: a default key is appended, a missing one
        ' leaves a trailing space as in IBM, and the bond's <1/2> becomes .5.
        Assert.Equal(ticker, mgr.ParseObjectId(securityName, yellowKey, fieldName, table, id, defaultKey))
        ' Concatenating with an empty string turns a Nothing field into an empty one.
        Assert.Equal(field, fieldName & "")
        ' Keys are sorted because Hashtable order is not fixed; in the BDH case only CRNCY=EUR
        ' reaches the table, not DTS=S.
        Assert.Equal(pairs, String.Join(" ", table.Keys.Cast(Of String).OrderBy(Function(k) k).Select(Function(k) k & "=" & table(k))))
    End Sub

    <Theory>
    <InlineData("15MIN 2020-12-31 2021-01-01", "MIN", 15, "", "2020-12-31")>
    <InlineData("D5 2020-01-01 2020-12-31", "D5", 1, "", "2020-01-01")>
    <InlineData("2H(x) 2020-01-01 2020-01-02", "H", 2, "x", "2020-01-01")>
    <InlineData("W(Fri) 2020-01-03 2020-12-25", "W", 1, "Fri", "2020-01-03")>
    <InlineData("U", "", 1, "", "0001-01-01")>
    <InlineData("", "", 1, "", "0001-01-01")>
    Public Sub ParsesDestFreqInfo(info As String, unit As String, stepCount As Integer, suffix As String, start As String)
        Dim db As Object = Open("None")
        Dim n As Integer, sfx As String = Nothing, s As Date, e As Date
        ' The unit and step count are split from a leading number, so 15MIN gives MIN and 15,
        ' while D5 stays whole with 1; an empty or U value gives no unit and the minimum date.
        Assert.Equal(unit, db.ParseDestFreqInfo(n, sfx, s, e, info))
        Assert.Equal({stepCount.ToString, suffix, start}, {n.ToString, sfx, s.ToString("yyyy-MM-dd")})
    End Sub

    <Fact>
    Public Sub UnknownSecurityGivesADataError()
        Dim attr As Object = Nothing, vals As Object = Nothing, ids As Object = Nothing
        Dim e = ComError(Sub() Open("Equity").ReadObject("XYZ US", "", attr, vals, ids))
        Assert.Equal(DataError, e.ErrorCode)
        ' The message shows the id completed with the opened Equity sector.
        Assert.Equal("Invalid Security XYZ US Equity", e.Message)
        e = ComError(Sub() Open("Equity").ReadObject("IBM US Equity PX_NONE", "", attr, vals, ids))
        Assert.Equal("Invalid Field PX_NONE", e.Message)
    End Sub

    <Fact>
    Public Sub FieldThatIsNotHistoricalGivesItsReferenceValue()
        Dim attr As Object = Nothing, vals As Object = Nothing, ids As Object = Nothing
        Dim db = Open("Equity")
        For i = 1 To 2   ' the second read knows the field is static and asks no history
            db.ReadObject("IBM US Equity NAME", "D5 2020-01-01 2020-12-31", attr, vals, ids)
            ' A static field comes back as a single string with no date ids.
            Assert.Equal("INTL BUSINESS MACHINES CORP", vals)
            Assert.Null(ids)
            Assert.Equal("string", Attrs(attr)("type"))
        Next
    End Sub

    <Fact>
    Public Sub SessionThatDoesNotStartOrBadSectorGivesADataError()
        ' A host that cannot be reached already fails in OpenDb.
        Dim e = ComError(Sub() Open("Equity", "nohost:8194"))
        Assert.Equal(DataError, e.ErrorCode)
        Assert.StartsWith("Unable to open session", e.Message)
        ' The message shows the sector capitalised as Bogus.
        Assert.Equal("Invalid sector 'Bogus'", ComError(Sub() Open("bogus")).Message)
        Dim prefs As String = Nothing
        Assert.Equal(DataError, ComError(Sub() mgr.ConfigurePreferences("nohost", "", "", prefs)).ErrorCode)
    End Sub
End Class
