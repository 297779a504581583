' EdxEia.ServerDatabaseManager against the stand-in EIA API (stubs/WebServices/Eia.vb, data/eia).
Public Class ServerDatabaseTests

    <Fact>
    Public Sub PreferencesDialogSetsTheKeyThatOpenDbNeeds()
        ' A new manager has no key yet.
        Dim m As IDatabaseManager = Manager(ServerId)
        ' Without a key OpenDb raises a COMException whose code differs from the one for an
        ' unknown series.
        Dim e = Assert.Throws(Of COMException)(Sub() m.OpenDb("eia", OpenCreateMode.OpenExisting, ReadWriteMode.ReadOnly, "api.eia.gov", "", ""))
        Assert.Equal(&H8004084C, e.ErrorCode)
        Dim prefs As String = Nothing
        ' WhenShown arms a timer before the modal dialog opens; its tick runs inside ShowDialog's
        ' loop and clicks Cancel, so ConfigurePreferences returns False.
        WhenShown(Of EdxEia.ServerPreferencesDialog)(Sub(f) Find(Of Button)(f, "MyCancelButton").PerformClick())
        Assert.False(m.ConfigurePreferences("api.eia.gov", "", "", prefs))
        WhenShown(Of EdxEia.ServerPreferencesDialog)(Sub(f)
                                                         ' The key is typed with spaces around it; the
                                                         ' expected prefs string shows they are trimmed.
                                                         Find(Of TextBox)(f, "ApiKeyTextBox").Text = " demo-key "
                                                         Find(Of Button)(f, "OKButton").PerformClick()
                                                     End Sub)
        Assert.True(m.ConfigurePreferences("api.eia.gov", "", "", prefs))
        Assert.Equal("ApiKey:demo-key", prefs)
        Dim attrs As Object = Nothing
        ' Once the dialog has stored the key, the same manager opens the database and reads from
        ' the stub server.
        m.OpenDb("eia", OpenCreateMode.OpenExisting, ReadWriteMode.ReadOnly, "api.eia.gov", "", "").ReadObjectAttributes("ELEC.GEN.ALL-US-99.A", "", attrs)
        Assert.Equal("A", Attr(attrs, "freq"))
    End Sub

    <Fact>
    Public Sub ReadsASeriesWithObservations()
        Dim db As IDatabase = OpenDb(ServerId)
        Dim attrs As Object = Nothing, vals As Object = Nothing, ids As Object = Nothing
        ' more than two requests in a row: each response must be closed
        For Each id As String In {"ELEC.GEN.ALL-US-99.A", "ELEC.SALES.US-ALL.A", "elec.gen.all-us-99.m"}
            ' Three reads on one database; the last id is lower case and still resolves, so the
            ' values below belong to the monthly series.
            db.ReadObject(id, "", attrs, vals, ids)
        Next
        Assert.Equal(New String() {"2019M01", "2018M12", "2018M11"}, ids)
        ' Values pair with the ids above, newest first: 364531 is 2019M01 and 319543 is 2018M11.
        Assert.Equal(New Double() {364531, 351257, 319543}, vals)
        Assert.Equal("2018M11", Attr(attrs, "start"))
        ' last_update keeps the server's text with its offset instead of being turned into a date.
        Assert.Equal("2020-01-15T09:30:00-0500", Attr(attrs, "last_update"))
        Assert.Equal("thousand megawatthours", Attr(attrs, "units"))
    End Sub

    <Fact>
    Public Sub ReadsAttributesOnly()
        Dim db As IDatabase = OpenDb(ServerId)
        Dim attrs As Object = Nothing
        db.ReadObjectAttributes("ELEC.SALES.US-ALL.A", "", attrs)
        Assert.Equal("Retail sales of electricity : United States : all sectors : annual", Attr(attrs, "description"))
        Assert.Equal("2018", Attr(attrs, "end"))
    End Sub

    <Fact>
    Public Sub ErrorRepliesBecomeComErrors()
        Dim db As IDatabase = OpenDb(ServerId)
        Dim attrs As Object = Nothing, vals As Object = Nothing, ids As Object = Nothing
        ' An unknown id gives the same code whether values or only attributes are read.
        Dim e = Assert.Throws(Of COMException)(Sub() db.ReadObject("ELEC.NOPE.A", "", attrs, vals, ids))
        Assert.Equal(&H800403F5, e.ErrorCode)
        e = Assert.Throws(Of COMException)(Sub() db.ReadObjectAttributes("ELEC.NOPE.A", "", attrs))
        Assert.Equal(&H800403F5, e.ErrorCode)
        ' A key the server refuses gives another error code, and the message starts with the
        ' server's own text.
        db = OpenDb(ServerId, "ApiKey:wrong-key")
        e = Assert.Throws(Of COMException)(Sub() db.ReadObject("ELEC.GEN.ALL-US-99.A", "", attrs, vals, ids))
        Assert.Equal(&H80040845, e.ErrorCode)
        Assert.StartsWith("invalid or missing api_key", e.Message)
    End Sub

    <Fact>
    Public Sub BrowsesCategoriesHandsTheSelectionToTheHostAndSearchesWhatItSaw()
        Dim db As IDatabase = OpenDb(ServerId)
        Dim events As New List(Of String)
        Dim browser = ShowBrowser(db, events)
        ' The root lists two categories, 0 and 40203, under the header "EIA Data Sets".
        Assert.Equal("0 40203", Items(browser))
        Assert.Equal("EIA Data Sets", List(browser).Columns(0).Text)
        Choose(browser, "Open", "0")
        Assert.Equal(".. 1 2", Items(browser))
        ' a click on a category opens it
        List(browser).Items("1").Selected = True
        ' Invoking the protected OnClick through reflection stands for a user's click on the list,
        ' which opens the selected category 1.
        GetType(Control).GetMethod("OnClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(List(browser), {EventArgs.Empty})
        Assert.Equal(".. ELEC.GEN.ALL-US-99.A ELEC.GEN.ALL-US-99.M ELEC.GEN.ALL-US-99.Q", Items(browser))
        Assert.Equal("EIA Data Sets > Electricity > Net generation", List(browser).Columns(0).Text)
        ' Open on a series does not navigate; it sends PreviewSelected for that series.
        Choose(browser, "Open", "ELEC.GEN.ALL-US-99.Q")
        Choose(browser, "Copy", "ELEC.GEN.ALL-US-99.A", "ELEC.GEN.ALL-US-99.M")
        Assert.Equal({"HideDbWin", "PreviewSelected ELEC.GEN.ALL-US-99.Q/Q", "CopySelected ELEC.GEN.ALL-US-99.A/A ELEC.GEN.ALL-US-99.M/M"}, events)
        ' the breadcrumb goes back to the root
        Dim crumbs As MenuStrip = Find(Of MenuStrip)(browser, "MenuStrip1")
        ' Invoking OnItemClicked with the first breadcrumb item reloads the root list.
        GetType(ToolStrip).GetMethod("OnItemClicked", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(crumbs, {New ToolStripItemClickedEventArgs(crumbs.Items(0))})
        Assert.Equal("0 40203", Items(browser))
        browser.FindForm().Close()
        ' After the window closes, a name search returns only the three series of the category the
        ' browser opened, none from 40203, which was never opened.
        db.SearchByAttributes("name matches *", "name")
        Assert.Equal("ELEC.GEN.ALL-US-99.A/A ELEC.GEN.ALL-US-99.M/M ELEC.GEN.ALL-US-99.Q/Q", Walk(db))
    End Sub

    <Fact>
    Public Sub DraggingASeriesHandsItToTheHost()
        Dim db As IDatabase = OpenDb(ServerId)
        Dim events As New List(Of String)
        Dim browser = ShowBrowser(db, events)
        Choose(browser, "Open", "40203")
        Dim view As ListView = List(browser)
        view.Items("NG.N9070US2.A").Selected = True
        Dim raise = Sub(name As String, e As MouseEventArgs) GetType(Control).GetMethod(name, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(view, {e})
        ' A left-button MouseDown at (10,10), then a MouseMove to (20,10) with the button held,
        ' starts a drag of the selected series, reported as DragSelected after HideDbWin.
        raise("OnMouseDown", New MouseEventArgs(MouseButtons.Left, 1, 10, 10, 0))
        raise("OnMouseMove", New MouseEventArgs(MouseButtons.Left, 0, 20, 10, 0))
        Assert.Equal({"HideDbWin", "DragSelected NG.N9070US2.A/A"}, events)
        browser.FindForm().Close()
    End Sub

    <Fact>
    Public Sub DownloadBulkFileShowsTheManifestAddressAndDate()
        Dim db As IDatabase = OpenDb(ServerId)
        Dim browser = ShowBrowser(db, New List(Of String))
        ' The server browser shows a different context menu from the file browser's
        ' ContextMenuStrip1.
        Assert.Equal("ContextMenuStrip2", List(browser).ContextMenuStrip.Name)
        Dim link As String = Nothing, title As String = Nothing
        ' The handler reads the link and title before Button1 closes the dialog, so both are set
        ' by the time Choose returns.
        WhenShown(Of EdxEia.DownloadDialog)(Sub(f)
                                                link = Find(Of LinkLabel)(f, "LinkLabel1").Text
                                                title = Find(Of Label)(f, "TitleLabel").Text
                                                Find(Of Button)(f, "Button1").PerformClick()
                                            End Sub)
        Choose(browser, "Download Bulk File...", "0")
        ' The link names the bulk zip of the ELEC set; the title shows the date through CStr, so
        ' it follows the current culture's format.
        Assert.Equal("http://api.eia.gov/bulk/ELEC.zip", link)
        Assert.StartsWith("Bulk file ELEC.zip was last udpated " & CStr(New Date(2020, 1, 15, 9, 30, 0)), title)
        browser.FindForm().Close()
    End Sub
End Class
