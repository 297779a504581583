' EdxEia.FileDatabaseManager: a bulk file (ELEC.eia: series lines, then category lines, one duplicate of each).
Public Class FileDatabaseTests

    <Fact>
    Public Sub ReadsASeriesWithValuesDatesAndAttributes()
        ' Each test opens a fresh database through Fixture.OpenDb, which for the file manager
        ' passes the bulk file ELEC.eia from the test folder as the name and sets the demo key.
        Dim db As IDatabase = OpenDb(FileId)
        Dim attrs As Object = Nothing, vals As Object = Nothing, ids As Object = Nothing
        db.ReadObject("ELEC.GEN.ALL-AK-99.A", "", attrs, vals, ids)
        ' Observation ids come back newest first, so vals(0) is the 2018 value and vals(2) is
        ' 2016, which the file leaves missing and the reader turns into NaN.
        Assert.Equal(New String() {"2018", "2017", "2016"}, ids)
        Assert.Equal(6071.29, vals(0))
        Assert.True(Double.IsNaN(vals(2)))
        Assert.Equal("Net generation : all fuels : Alaska : all sectors : annual", Attr(attrs, "description"))
        Assert.Equal("A", Attr(attrs, "freq"))
        Assert.Equal("thousand megawatthours", Attr(attrs, "units"))
        ' "start" is the oldest period, the last of the ids above, not the first.
        Assert.Equal("2016", Attr(attrs, "start"))
        ' An id the file lacks raises a COMException; the server tests expect the same error code
        ' for the same id.
        Dim e = Assert.Throws(Of COMException)(Sub() db.ReadObject("ELEC.NOPE.A", "", attrs, vals, ids))
        Assert.Equal(&H800403F5, e.ErrorCode)
        db.Close()
    End Sub

    <Fact>
    Public Sub CountsSeriesCategoriesAndDuplicates()
        Dim db As IDatabase = OpenDb(FileId)
        ' The database's own description carries the counts, joined by CRLF, with an empty line
        ' before each duplicate count; the fixture file holds one duplicate series and one
        ' duplicate category.
        Assert.Equal("4 series found" & vbCrLf & "3 categories found" & vbCrLf & vbCrLf & "1 duplicate series found" &
                     vbCrLf & vbCrLf & "1 duplicate categories found", Attr(db.GetAttributes(), "description"))
    End Sub

    <Fact>
    Public Sub ReadsAttributesOnlyAndALineWithoutDataHasNoObservations()
        Dim db As IDatabase = OpenDb(FileId)
        Dim attrs As Object = Nothing, vals As Object = Nothing, ids As Object = Nothing
        ' ReadObjectAttributes fills only attrs; quarterly periods are labelled yyyyQn.
        db.ReadObjectAttributes("ELEC.GEN.ALL-AK-99.Q", "", attrs)
        Assert.Equal("2018Q3", Attr(attrs, "start"))
        Assert.Equal("2019Q1", Attr(attrs, "end"))
        db.ReadObject("ELEC.GEN.ALL-AK-99.M", "", attrs, vals, ids)
        Assert.Equal(New String() {"2019M01", "2018M12", "2018M11"}, ids)
        ' A series line without data still gives its attributes, with empty id and value arrays
        ' rather than an error.
        db.ReadObject("ELEC.PRICE.AK-ALL.A", "", attrs, vals, ids)
        Assert.Empty(ids)
        Assert.Empty(vals)
        Assert.Equal("cents per kilowatthour", Attr(attrs, "units"))
    End Sub

    <Fact>
    Public Sub SearchListsEverySeriesOfTheFile()
        Dim db As IDatabase = OpenDb(FileId)
        ' "name matches *" lists every series; Walk sorts ordinally, so the expected string does
        ' not depend on file order.
        db.SearchByAttributes("name matches *", "name")
        Assert.Equal("ELEC.GEN.ALL-AK-99.A/A ELEC.GEN.ALL-AK-99.M/M ELEC.GEN.ALL-AK-99.Q/Q ELEC.PRICE.AK-ALL.A/A", Walk(db))
        Dim id As String = Nothing, attrs As Object = Nothing
        db.SearchByAttributes("", "")
        Assert.True(db.SearchNext(id, attrs))
        ' last_update is compared in UTC, so the check holds in any time zone of the test machine.
        Assert.Equal(New Date(2019, 12, 20, 15, 12, 31), CDate(Attr(attrs, "last_update")).ToUniversalTime())
    End Sub

    <Fact>
    Public Sub BrowsesTheCategoriesAndHandsTheSelectionToTheHost()
        Dim db As IDatabase = OpenDb(FileId)
        Dim events As New List(Of String)
        Dim browser = ShowBrowser(db, events)
        ' the root is the topmost category in the file; its parent (371) is not there
        Assert.Equal("1 2", Items(browser))
        Assert.Equal("Electricity", List(browser).Columns(0).Text)
        Assert.Equal("ContextMenuStrip1", List(browser).ContextMenuStrip.Name)
        ' Opening category 1 lists ".." first, then its series.
        Choose(browser, "Open", "1")
        Assert.Equal(".. ELEC.GEN.ALL-AK-99.A ELEC.GEN.ALL-AK-99.M ELEC.GEN.ALL-AK-99.Q", Items(browser))
        Assert.Equal("Electricity > Net generation", List(browser).Columns(0).Text)
        Choose(browser, "Copy", "ELEC.GEN.ALL-AK-99.A", "ELEC.GEN.ALL-AK-99.Q")
        ' HideDbWin comes before the first selection event; the handler walks the search, so
        ' CopySelected records each selected id with its freq.
        Assert.Equal({"HideDbWin", "CopySelected ELEC.GEN.ALL-AK-99.A/A ELEC.GEN.ALL-AK-99.Q/Q"}, events)
        browser.FindForm().Close()
    End Sub

    <Fact>
    Public Sub ProposesANameWithoutTheFrequencySuffix()
        ' Both managers must propose the same names, so the checks run once for each.
        For Each progId As String In {FileId, ServerId}
            Dim m As IDatabaseManager = Manager(progId)
            Dim name As String = "ELEC.GEN.ALL-AK-99.M"
            ' For an EViews workfile the name changes and the call returns False: the ".M" suffix
            ' goes, dots become "_" and dashes "$", so ELEC.GEN.ALL-AK-99.M becomes
            ' ELEC_GEN_ALL$AK$99.
            Assert.False(m.ProposeName(name, DbFormat.EViewsWorkfile, "M 2018M11 2019M01"))
            Assert.Equal("ELEC_GEN_ALL$AK$99", name)
            name = "ELEC.GEN.ALL-AK-99.M"
            m.ProposeName(name, DbFormat.SameAsSelf, "M")
            Assert.Equal("ELEC.GEN.ALL-AK-99.M", name)
        Next
    End Sub
End Class
