' EiaParser's rules for a series reply: start/end and observation labels by frequency, and the update dates.
Public Class ParserTests

    ''' <summary>
    ''' Feeds a JSON string through a JsonReader into an EiaParser and requires ReadWebReply to
    ''' succeed, so each test starts from a parsed reply.
    ''' </summary>
    Private Shared Function Parse(json As String) As EdxEia.EiaParser
        Dim reader As New JsonReader()
        reader.AttachToData(Text.Encoding.UTF8.GetBytes(json), "")
        Dim parser As New EdxEia.EiaParser(reader)
        Assert.True(parser.ReadWebReply())
        Return parser
    End Function

    ''' <summary>
    ''' Columns: EIA's frequency code, raw start and end, the expected start and end attributes, and
    ''' the expected label of the newest observation; for Q and 4 that label stays the raw period
    ''' while start and end are reformatted.
    ''' </summary>
    <Theory>
    <InlineData("M", "201103", "201104", "2011M03", "2011M04", "2011M04")>
    <InlineData("Q", "20111", "20112", "2011Q1", "2011Q2", "20112")>
    <InlineData("4", "20110318", "20110325", "2011-03-18", "2011-03-25", "20110325")>
    <InlineData("H", "20110318T08Z", "20110318T09Z", "2011-03-18 08:00", "2011-03-18 09:00", "2011-03-18 09:00")>
    <InlineData("A", "2010", "2011", "2010", "2011", "2011")>
    Public Sub DatesFollowTheFrequency(f As String, start As String, [end] As String, startText As String, endText As String, label As String)
        ' The data lists the end period first with 1.5, then the start period with null, so ids(0)
        ' is the end label and vals is 1.5, NaN.
        Dim parser = Parse("{""series"":[{""series_id"":""S"",""f"":""" & f & """,""start"":""" & start & """,""end"":""" & [end] &
                           """,""updated"":""2011-03-18T08:58:11-04:00"",""data"":[[""" & [end] & """,1.5],[""" & start & """,null]]}]}")
        Dim attrs As Object = Nothing, vals As Object = Nothing, ids As Object = Nothing
        parser.FetchSeriesFromCache(attrs, vals, ids)
        ' Frequency "4" is reported as "W"; every other code passes through.
        Assert.Equal(If(f = "4", "W", f), Attr(attrs, "freq"))
        Assert.Equal(startText, Attr(attrs, "start"))
        Assert.Equal(endText, Attr(attrs, "end"))
        Assert.Equal(label, ids(0))
        Assert.Equal(New Double() {1.5, Double.NaN}, vals)
    End Sub

    <Fact>
    Public Sub BothUpdateFormatsAreRead()
        Dim parser = Parse("{""category"":{""category_id"":5,""parent_category_id"":null,""name"":""C"",""childseries"":[" &
                           "{""series_id"":""S1"",""f"":""A"",""updated"":""18-MAR-11 08.58.11 PM""}," &
                           "{""series_id"":""S2"",""f"":""A"",""updated"":""2011-03-18T20:58:11-04:00""}]}}")
        Assert.Equal("category", parser.lastObjectType)
        Dim seen As New Dictionary(Of String, Date)
        Dim e As IDictionaryEnumerator = parser.GetCachedSeriesEnumerator()
        Do While e.MoveNext()
            seen(CStr(e.Key)) = CType(e.Value, EdxEia.EiaSeriesInfo).lastUpdate
        Loop
        ' The "18-MAR-11 08.58.11 PM" form is read as 20:58:11 with no offset; the ISO form at
        ' -04:00 is 00:58:11 UTC on the next day.
        Assert.Equal(New Date(2011, 3, 18, 20, 58, 11), seen("S1"))
        Assert.Equal(New Date(2011, 3, 19, 0, 58, 11), seen("S2").ToUniversalTime())
    End Sub
End Class
