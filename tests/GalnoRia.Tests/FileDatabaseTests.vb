Imports System.Runtime.InteropServices

''' <summary>
''' GalnoRia.DatabaseManager over data\sdmx: dsd_test.xml (2.1 structure), compact20.xml (2.0
''' compact, two series) and generic21.xml (2.1 generic, one series).
''' </summary>
Public Class FileDatabaseTests
    ''' <summary>
    ''' Series ids are the data file's name without extension, a double underscore, then the key as
    ''' DIM=code pairs joined by dots. Every search hit below lists its dimensions in name order:
    ''' FREQ, REF_AREA, UNIT.
    ''' </summary>
    Private Const AnnualXA As String = "compact20__FREQ=A.REF_AREA=XA.UNIT=EUR"
    Private Const QuarterlyXB As String = "generic21__FREQ=Q.REF_AREA=XB"

    ''' <summary>
    ''' Passes attributes ByRef through to HostCalls.OpenDb, so the string GetAttributes returned
    ''' reaches a test that asks for it.
    ''' </summary>
    Private Shared Function Open(Optional ByRef attributes As String = Nothing) As IDatabase
        Return HostCalls.OpenDb("GalnoRia.DatabaseManager", HostCalls.SdmxFolder, attributes)
    End Function

    <Fact>
    Public Sub SearchListsEverySeriesOfTheDataFiles()
        Dim attributes As String = Nothing
        Dim found = HostCalls.Search(Open(attributes), "*")
        Assert.Contains("supports_dir", attributes)
        ' Both files' series come back: the two compact series plus the generic one. Sorting keeps
        ' the check independent of file and series order.
        Assert.Equal({AnnualXA, "compact20__FREQ=M.REF_AREA=XA.UNIT=EUR", QuarterlyXB}, found.Keys.OrderBy(Function(k) k).ToArray())
        ' Generic 2.1: the code's name comes from the DSD, the period range from the Obs.
        Assert.Equal("Area B", found(QuarterlyXB)("description"))
        Assert.Equal("2020Q1", found(QuarterlyXB)("start"))
        Assert.Equal("2020Q2", found(QuarterlyXB)("end"))
        ' Exactly six attributes, so an extra or lost attribute fails even when description, start
        ' and end are right.
        Assert.Equal(6, found(QuarterlyXB).Count)
    End Sub

    <Fact>
    Public Sub SearchInARelativeFolderLeavesTheCurrentDirectory()
        ' The 2.1 structure reader changes to the folder for each code looked up and must change back.
        Dim before = Directory.GetCurrentDirectory()
        ' The relative folder passed below resolves against the base directory. The current
        ' directory is process-wide, and the assembly attribute in HostCalls turns off parallel
        ' test runs, so no other test sees this change.
        Directory.SetCurrentDirectory(AppDomain.CurrentDomain.BaseDirectory)
        Try
            Dim cwd = Directory.GetCurrentDirectory()
            Dim found = HostCalls.Search(HostCalls.OpenDb("GalnoRia.DatabaseManager", Path.Combine("data", "files")), "*")
            Assert.Equal(3, found.Count)
            ' Equal only if the reader restored the directory after each lookup, including the
            ' last.
            Assert.Equal(cwd, Directory.GetCurrentDirectory())
        Finally
            ' Restores the runner's directory even when an assertion above throws.
            Directory.SetCurrentDirectory(before)
        End Try
    End Sub

    <Fact>
    Public Sub SearchMatchesByWildcardOrByAttribute()
        Dim db = Open()
        ' A wildcard on the file part picks only generic21's single series.
        Assert.Equal({QuarterlyXB}, HostCalls.Search(db, "generic*|name").Keys.ToArray())
        ' With no wildcard and no double underscore, the text is matched against the series'
        ' attributes, and only the monthly series has FREQ=M.
        Assert.Equal({"compact20__FREQ=M.REF_AREA=XA.UNIT=EUR"}, HostCalls.Search(db, "FREQ=M").Keys.ToArray())
    End Sub

    <Fact>
    Public Sub ReadReturnsValuesAndAttributes()
        Dim attr As Object = Nothing, vals As Object = Nothing, ids As Object = Nothing
        ' No search first: the read loads the file by the id's file name.
        Open().ReadObject(QuarterlyXB, "", attr, vals, ids)
        Assert.Equal({"2020Q1", "2020Q2"}, ids)
        Assert.Equal({3.5, 4.0}, vals)
        Dim a = HostCalls.ToDictionary(attr)
        Assert.Equal("Q", a("freq"))
        Assert.Equal("XB", a("REF_AREA"))
        Assert.Equal("2024-01-15T00:00:00", a("last_update"))
    End Sub

    <Fact>
    Public Sub ReadByKeyTakesTheSeriesWithThatKeyOverAnEarlierNearMatch()
        ' data\harbour: one 2.1 structure-specific file, HAM before RTM with the same other dimensions.
        Dim db = HostCalls.OpenDb("GalnoRia.DatabaseManager", Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", "harbour"))
        Dim attr As Object = Nothing, vals As Object = Nothing, ids As Object = Nothing
        ' Both series share CARGO and FREQ and differ only in PORT, so a match on the leading
        ' dimensions alone would give HAM's values.
        db.ReadObject("harbour__CARGO=CONT.FREQ=Q.PORT=RTM", "", attr, vals, ids)
        Assert.Equal("RTM", HostCalls.ToDictionary(attr)("PORT"))
        Assert.Equal({21.5, 22.5}, vals)
    End Sub

    <Fact>
    Public Sub CompactReadKeepsTextValuesAndConvertsTheTimeFormat()
        Dim db = Open()
        Dim attr As Object = Nothing, vals As Object = Nothing, ids As Object = Nothing
        db.ReadObject(AnnualXA, "", attr, vals, ids)
        Assert.Equal({"2019", "2020", "2021"}, ids)
        ' A non-numeric observation stays as the text NA in the value array, beside the Doubles.
        Assert.Equal({10.0, 12.5, "NA"}, vals)
        Dim a = HostCalls.ToDictionary(attr)
        Assert.Equal("2019", a("start"))
        ' The description joins the key's codes other than FREQ with " | ", giving XA | EUR.
        Assert.Equal("XA | EUR", a("description"))
        ' TIME_FORMAT P1M: "2020-01" is read as 2020M01.
        db.ReadObject("compact20__FREQ=M.REF_AREA=XA.UNIT=EUR", "", attr, vals, ids)
        Assert.Equal({"2020M01", "2020M02"}, ids)
        Assert.Equal("2020M02", HostCalls.ToDictionary(attr)("end"))
    End Sub

    <Fact>
    Public Sub CompactSearchSkipsAnEmptySeriesAndReadsMonthlyPeriods()
        ' data\compact: months.xml, a series without Obs before one with "2020-M01" periods;
        ' longkey.xml, two series whose keys differ only after 255 characters.
        Dim db = HostCalls.OpenDb("GalnoRia.DatabaseManager", Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", "compact"))
        Dim found = HostCalls.Search(db, "*")
        ' The series without Obs yields no hit, yet the search still goes on to the series after
        ' it.
        Assert.Equal({"months__FREQ=M.REF_AREA=XA", "months__FREQ=M.REF_AREA=XB"}, found.Keys.Where(Function(k) k.StartsWith("months")).OrderBy(Function(k) k).ToArray())
        ' The keys are cut to 255 characters, so the second series gives no id of its own.
        Assert.Equal(255, Assert.Single(found.Keys, Function(k) k.StartsWith("longkey")).Length)
        Dim attr As Object = Nothing, vals As Object = Nothing, ids As Object = Nothing
        db.ReadObject("months__FREQ=M.REF_AREA=XB", "", attr, vals, ids)
        Assert.Equal({"2020M01", "2020M02"}, ids)
        Dim a = HostCalls.ToDictionary(attr)
        ' The start and end attributes use the same converted period form as the ids.
        Assert.Equal({"2020M01", "2020M02"}, {a("start"), a("end")})
    End Sub

    <Fact>
    Public Sub ReadByPositionAndAttributesOnly()
        Dim db = Open()
        Dim attr As Object = Nothing, vals As Object = Nothing, ids As Object = Nothing
        ' A position id picks a series by its place instead of by its key. Here s002 gives the
        ' monthly series' periods.
        db.ReadObject("compact20__s002", "", attr, vals, ids)
        Assert.Equal({"2020M01", "2020M02"}, ids)
        ' Reads only the attributes, into the same variable. The description is the code's name
        ' from the 2.1 structure.
        db.ReadObjectAttributes(QuarterlyXB, "", attr)
        Assert.Equal("Area B", HostCalls.ToDictionary(attr)("description"))
    End Sub

    <Fact>
    Public Sub GenericAllDimensionsListsEveryDataSet()
        ' data\alldims: a 2.1 generic AllDimensions file, where each DataSet is one series.
        Dim db = HostCalls.OpenDb("GalnoRia.DatabaseManager", Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", "alldims"))
        ' Each DataSet gets a position id, followed by the dimension name after a second double
        ' underscore.
        Assert.Equal({"alldims__s001__REF_AREA", "alldims__s002__REF_AREA"}, HostCalls.Search(db, "*").Keys.OrderBy(Function(k) k).ToArray())
        Dim attr As Object = Nothing, vals As Object = Nothing, ids As Object = Nothing
        db.ReadObject("alldims__s002__REF_AREA", "", attr, vals, ids)
        ' The observation read here is the text XB rather than a number.
        Assert.Equal({"XB"}, vals)
    End Sub

    <Fact>
    Public Sub UnknownIdsGiveComErrors()
        Dim db = Open()
        Dim attr As Object = Nothing, vals As Object = Nothing, ids As Object = Nothing
        Dim ex = Assert.Throws(Of COMException)(Sub() db.ReadObject("compact20__FREQ=W.REF_AREA=ZZ", "", attr, vals, ids))
        ' An unknown key in a known file and an id whose file is missing end in different
        ' HRESULTs. VB types these eight-digit hex literals as Integer, so they compare directly
        ' with ErrorCode.
        Assert.Equal(&H800403F5, ex.ErrorCode)
        ex = Assert.Throws(Of COMException)(Sub() db.ReadObjectAttributes("nofile__FREQ=A", "", attr))
        Assert.Equal(&H80040845, ex.ErrorCode)
    End Sub
End Class
