' Stand-in for the FRED web service (https://api.stlouisfed.org/fred/...), written from the requests 001_EdxFred
' makes and the JSON fields its FredParser reads. Every reply is computed from data/fred/fred.xml: categories,
' sources, releases and their dates, tags, and series with observations by vintage (realtime) date.
' Errors come in FRED's form: an HTTP status with {"error_code":..,"error_message":..}.
Public Class Fred
    Implements IService

    Private ReadOnly data As XElement = XElement.Load(Path.Combine(StubServer.DataFolder, "fred", "fred.xml"))
    Private Shared ReadOnly Inv As Globalization.CultureInfo = Globalization.CultureInfo.InvariantCulture
    Private Const FreqRanks As String = "A SA Q M BW W D"

    Public ReadOnly Property Hosts As String() Implements IService.Hosts
        Get
            Return New String() {"api.stlouisfed.org"}
        End Get
    End Property

    Public Function Answer(host As String, path As String, q As NameValueCollection) As Reply Implements IService.Answer
        ' outside /fred/ the site serves web pages, not the API
        If Not path.StartsWith("/fred/") Then Return New Reply(200, "text/html", "<html><body><h1>FRED API</h1><p>The API is at /fred/.</p></body></html>")
        Dim apiKey As String = q("api_key")
        If String.IsNullOrEmpty(apiKey) Then Return Fail(400, "Bad Request.  Variable api_key is not set.")
        ' Any key of 32 lower-case letters and digits passes this check and is never looked up,
        ' whereas FRED also refuses a well-formed key that is not registered, with a 400 error.
        If Not Text.RegularExpressions.Regex.IsMatch(apiKey, "^[a-z0-9]{32}$") Then Return Fail(400, "Bad Request.  The value for variable api_key is not a 32 character alpha-numeric lower-case string.")
        If q("sort_order") IsNot Nothing AndAlso q("sort_order") <> "asc" AndAlso q("sort_order") <> "desc" Then Return Fail(400, "Bad Request.  Variable sort_order is not one of the values: 'asc', 'desc'")
        Dim s As XElement = Find("series", q("series_id")), c As XElement = Find("category", q("category_id"))
        Dim r As XElement = Find("release", q("release_id")), src As XElement = Find("source", q("source_id"))
        If q("series_id") IsNot Nothing AndAlso s Is Nothing Then Return Fail(400, "Bad Request.  The series does not exist.")
        If q("category_id") IsNot Nothing AndAlso c Is Nothing Then Return Fail(400, "Bad Request.  The category does not exist.")
        If q("release_id") IsNot Nothing AndAlso r Is Nothing Then Return Fail(400, "Bad Request.  The release does not exist.")
        If q("source_id") IsNot Nothing AndAlso src Is Nothing Then Return Fail(400, "Bad Request.  The source does not exist.")
        Dim rtStart As Date = DateArg(q, "realtime_start"), rtEnd As Date = DateArg(q, "realtime_end")
        Dim allSeries As IEnumerable(Of XElement) = data.Elements("series")
        Dim tagNames As String() = If(q("tag_names"), "").Split(New Char() {";"c}, StringSplitOptions.RemoveEmptyEntries)

        Select Case path.Substring(5)
            Case "/series"
                If Obs(s, rtEnd).Count = 0 Then Return Fail(400, "Bad Request.  The series does not exist in ALFRED but may exist in FRED.")
                Return Ok(q, "seriess", {SeriesJson(s, rtEnd)})
            Case "/series/observations"
                Dim first As String = If(q("observation_start"), "0001-01-01"), last As String = If(q("observation_end"), "9999-12-31")
                ' Only the vintage in force at realtime_end is returned, one row per date stamped
                ' with the request's realtime period, and units, frequency and aggregation_method
                ' are never read. FRED returns every revision in force within the realtime window,
                ' each with its own realtime period, and transforms or aggregates the values when
                ' units or frequency is given.
                Return Ok(q, "observations", Obs(s, rtEnd).Where(Function(o) o(0) >= first AndAlso o(0) <= last).
                    Select(Function(o) Obj("realtime_start", Fmt(rtStart), "realtime_end", Fmt(rtEnd), "date", o(0), "value", o(1))))
            Case "/series/vintagedates"
                Return Ok(q, "vintage_dates", Order(Lines(s).Select(Function(f) f(2)).Distinct(), Function(d) d, q("sort_order"), False).Select(AddressOf Str))
            Case "/series/categories"
                Return Ok(q, "categories", s.@category.Split(" "c).Select(Function(id) CategoryJson(Find("category", id))))
            Case "/series/release"
                Return Ok(q, "releases", {ReleaseJson(Find("release", s.@release))})
            Case "/series/tags"
                Return TagList(q, TagsOf({s}))
            Case "/series/search"
                Dim searchText As String = If(q("search_text"), "")
                If q("search_type") = "series_id" Then
                    Dim pattern As String = "^" & Text.RegularExpressions.Regex.Escape(searchText).Replace("\*", ".*") & "$"
                    Return SeriesList(q, allSeries.Where(Function(e) Text.RegularExpressions.Regex.IsMatch(e.@id, pattern, Text.RegularExpressions.RegexOptions.IgnoreCase)), "series_id")
                End If
                Dim words As String() = searchText.ToLowerInvariant().Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
                Return SeriesList(q, allSeries.Where(Function(e) words.All(Function(w) (e.@id & " " & e.@title & " " & e.@notes).ToLowerInvariant().Contains(w))), "search_rank")
            Case "/category"
                Return Ok(q, "categories", {CategoryJson(c)})
            Case "/category/children"
                Return Ok(q, "categories", data.Elements("category").Where(Function(e) e.@parent = c.@id AndAlso e.@id <> c.@id).Select(AddressOf CategoryJson))
            Case "/category/related"
                Return Ok(q, "categories", If(c.@related, "").Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries).Select(Function(id) CategoryJson(Find("category", id))))
            Case "/category/series"
                Return SeriesList(q, InCategory(c), "series_id")
            Case "/category/tags"
                Return TagList(q, TagsOf(InCategory(c)).Where(Function(t) tagNames.Length = 0 OrElse tagNames.Contains(t)))
            Case "/category/related_tags"
                Return TagList(q, TagsOf(InCategory(c).Where(Function(e) tagNames.All(Function(t) TagsOf({e}).Contains(t)))).Except(tagNames))
            Case "/sources"
                Return Ok(q, "sources", data.Elements("source").Select(AddressOf SourceJson))
            Case "/source/releases"
                Return Ok(q, "releases", data.Elements("release").Where(Function(e) e.@source = src.@id).Select(AddressOf ReleaseJson))
            Case "/releases"
                Return Ok(q, "releases", data.Elements("release").Select(AddressOf ReleaseJson))
            Case "/release"
                Return Ok(q, "releases", {ReleaseJson(r)})
            Case "/release/sources"
                Return Ok(q, "sources", {SourceJson(Find("source", r.@source))})
            Case "/release/series"
                Return SeriesList(q, allSeries.Where(Function(e) e.@release = r.@id), "series_id")
            Case "/release/tags"
                Return TagList(q, TagsOf(allSeries.Where(Function(e) e.@release = r.@id)).Where(Function(t) tagNames.Length = 0 OrElse tagNames.Contains(t)))
            Case "/release/dates"
                Return Ok(q, "release_dates", Order(ReleaseDates(r, rtStart, rtEnd), Function(d) d, If(q("sort_order"), "asc"), False).
                    Select(Function(d) Obj("release_id", CInt(r.@id), "date", d)))
            Case "/releases/dates"
                Dim rows = data.Elements("release").SelectMany(Function(e) ReleaseDates(e, rtStart, rtEnd).Select(Function(d) Tuple.Create(e, d)))
                Dim key As Func(Of Tuple(Of XElement, String), IComparable)
                Select Case If(q("order_by"), "release_date")
                    Case "release_date" : key = Function(x) x.Item2 & x.Item1.@name
                    Case "release_id" : key = Function(x) CInt(x.Item1.@id)
                    Case "release_name" : key = Function(x) CStr(x.Item1.@name)
                    Case Else : Return Fail(400, "Bad Request.  Variable order_by is not one of the values: 'release_date', 'release_id', 'release_name'")
                End Select
                Return Ok(q, "release_dates", Order(rows, key, q("sort_order"), q("order_by") Is Nothing).
                    Select(Function(x) Obj("release_id", CInt(x.Item1.@id), "release_name", x.Item1.@name, "date", x.Item2)))
            Case "/tags"
                Return TagList(q, data.Elements("tag").Where(Function(t) (tagNames.Length = 0 OrElse tagNames.Contains(t.@name)) AndAlso
                                                                 (q("tag_group_id") Is Nothing OrElse t.@group = q("tag_group_id"))).Select(Function(t) t.@name))
        End Select
        Return Fail(404, "Not Found.")
    End Function

    ' series lists (category, release, search): at the vintage, with every tag in tag_names, ordered and paged
    Private Function SeriesList(q As NameValueCollection, candidates As IEnumerable(Of XElement), defaultOrder As String) As Reply
        Dim rt As Date = DateArg(q, "realtime_end")
        Dim tagNames As String() = If(q("tag_names"), "").Split(New Char() {";"c}, StringSplitOptions.RemoveEmptyEntries)
        Dim found = candidates.Where(Function(e) Obs(e, rt).Count > 0 AndAlso tagNames.All(Function(t) TagsOf({e}).Contains(t)))
        Dim orderBy As String = If(q("order_by"), defaultOrder)
        Dim key As Func(Of XElement, IComparable)
        Select Case orderBy
            Case "series_id" : key = Function(e) CStr(e.@id)
            Case "title" : key = Function(e) CStr(e.@title)
            Case "popularity", "search_rank" : key = Function(e) CInt(e.@popularity)
            Case "last_updated" : key = Function(e) CStr(e.@last_updated)
            Case "observation_start" : key = Function(e) Obs(e, rt).First()(0)
            Case "observation_end" : key = Function(e) Obs(e, rt).Last()(0)
            Case "frequency" : key = Function(e) Array.IndexOf(FreqRanks.Split(" "c), e.@frequency_short)
            Case Else : Return Fail(400, "Bad Request.  Variable order_by is not one of the values: 'series_id', 'title', 'popularity', 'search_rank', 'last_updated', 'observation_start', 'observation_end', 'frequency'")
        End Select
        Return Ok(q, "seriess", Order(found, key, q("sort_order"), orderBy = "popularity" OrElse orderBy = "search_rank").Select(Function(e) SeriesJson(e, rt)))
    End Function

    Private Function TagList(q As NameValueCollection, names As IEnumerable(Of String)) As Reply
        Dim tags = data.Elements("tag").Where(Function(t) names.Contains(t.@name))
        Dim key As Func(Of XElement, IComparable)
        Select Case If(q("order_by"), "series_count")
            Case "series_count" : key = Function(t) SeriesCount(t.@name)
            Case "popularity" : key = Function(t) CInt(t.@popularity)
            Case "name" : key = Function(t) CStr(t.@name)
            Case "group_id" : key = Function(t) CStr(t.@group)
            Case Else : Return Fail(400, "Bad Request.  Variable order_by is not one of the values: 'series_count', 'popularity', 'name', 'group_id'")
        End Select
        Return Ok(q, "tags", Order(tags, key, q("sort_order"), q("order_by") Is Nothing).
            Select(Function(t) Obj("name", t.@name, "group_id", t.@group, "notes", t.@notes, "popularity", CInt(t.@popularity), "series_count", SeriesCount(t.@name))))
    End Function

    Private Function SeriesCount(tag As String) As Integer
        Return data.Elements("series").Count(Function(e) TagsOf({e}).Contains(tag))
    End Function

    Private Shared Function TagsOf(series As IEnumerable(Of XElement)) As IEnumerable(Of String)
        Return series.SelectMany(Function(e) e.@tags.Split(";"c)).Distinct()
    End Function

    Private Function InCategory(c As XElement) As IEnumerable(Of XElement)
        Return data.Elements("series").Where(Function(e) e.@category.Split(" "c).Contains(c.@id))
    End Function

    Private Function Find(kind As String, id As String) As XElement
        Return data.Elements(kind).FirstOrDefault(Function(e) e.@id = id)
    End Function

    ' the observation lines "date value realtime_start"
    Private Shared Function Lines(s As XElement) As IEnumerable(Of String())
        Return s.Value.Split(ChrW(10)).Select(Function(l) l.Trim().Split(" "c)).Where(Function(f) f.Length = 3)
    End Function

    ' the observations in force at vintage rt: for each date, the latest line published by then
    Private Shared Function Obs(s As XElement, rt As Date) As List(Of String())
        Return Lines(s).Where(Function(f) f(2) <= Fmt(rt)).GroupBy(Function(f) f(0)).
            Select(Function(g) g.OrderBy(Function(f) f(2)).Last()).OrderBy(Function(f) f(0)).ToList()
    End Function

    ' a release's dates within [first, last]: its fixed list plus, if it recurs, its weekdays from "from" to a year ahead
    Private Shared Function ReleaseDates(r As XElement, first As Date, last As Date) As IEnumerable(Of String)
        Dim dates As New SortedSet(Of String)(r.@dates.Split(" "c))
        If r.@weekdays IsNot Nothing Then
            Dim d As Date = Date.ParseExact(r.@from, "yyyy-MM-dd", Inv)
            Do While d <= Today.AddDays(366)
                If r.@weekdays.Contains(CStr(CInt(d.DayOfWeek))) Then dates.Add(Fmt(d))
                d = d.AddDays(1)
            Loop
        End If
        Return dates.Where(Function(d) d >= Fmt(first) AndAlso d <= Fmt(last))
    End Function

    Private Shared Function Order(Of T)(items As IEnumerable(Of T), key As Func(Of T, IComparable), sortOrder As String, descByDefault As Boolean) As IEnumerable(Of T)
        Return If(sortOrder = "desc" OrElse (sortOrder Is Nothing AndAlso descByDefault), items.OrderByDescending(key), items.OrderBy(key))
    End Function

    Private Function SeriesJson(s As XElement, rt As Date) As String
        Dim rows As List(Of String()) = Obs(s, rt)
        Dim pairs As New List(Of Object) From {"id", s.@id, "realtime_start", Fmt(rt), "realtime_end", Fmt(rt),
                                               "observation_start", rows.First()(0), "observation_end", rows.Last()(0)}
        For Each a As XAttribute In s.Attributes().Where(Function(x) "id category release tags".Split(" "c).Contains(x.Name.LocalName) = False)
            pairs.Add(a.Name.LocalName)
            pairs.Add(If(a.Name = "popularity", CObj(CInt(a.Value)), a.Value))
        Next
        Return Obj(pairs.ToArray())
    End Function

    Private Shared Function CategoryJson(c As XElement) As String
        Return Obj("id", CInt(c.@id), "name", c.@name, "parent_id", CInt(c.@parent))
    End Function

    Private Shared Function SourceJson(e As XElement) As String
        Return Obj("id", CInt(e.@id), "name", e.@name, "link", e.@link)
    End Function

    Private Shared Function ReleaseJson(e As XElement) As String
        Return Obj("id", CInt(e.@id), "name", e.@name, "link", e.@link)
    End Function

    Private Shared Function DateArg(q As NameValueCollection, name As String) As Date
        Return If(q(name) Is Nothing, Today, Date.ParseExact(q(name), "yyyy-MM-dd", Inv))
    End Function

    Private Shared Function Fmt(d As Date) As String
        Return d.ToString("yyyy-MM-dd", Inv)
    End Function

    ' a reply object: the realtime period, the count, and one page (offset, limit) of the items
    Private Shared Function Ok(q As NameValueCollection, name As String, items As IEnumerable(Of String)) As Reply
        ' Every reply here, and every error from Fail, is JSON because file_type is never read,
        ' whereas FRED answers in XML unless file_type=json is requested. The default limit is
        ' 1000 for every path, including series/observations, where FRED's default is 100000.
        Dim all As List(Of String) = items.ToList()
        Dim page = all.Skip(CInt(If(q("offset"), "0"))).Take(CInt(If(q("limit"), "1000")))
        Return New Reply(200, "application/json; charset=UTF-8", "{""realtime_start"":" & Str(Fmt(DateArg(q, "realtime_start"))) &
                         ",""realtime_end"":" & Str(Fmt(DateArg(q, "realtime_end"))) & ",""count"":" & all.Count &
                         "," & Str(name) & ":[" & String.Join(",", page) & "]}")
    End Function

    Private Shared Function Fail(status As Integer, message As String) As Reply
        Return New Reply(status, "application/json; charset=UTF-8", Obj("error_code", status, "error_message", message))
    End Function

    ' {"name":value,...}: strings quoted, numbers as they are
    Private Shared Function Obj(ParamArray pairs As Object()) As String
        Dim parts As New List(Of String)
        For i As Integer = 0 To pairs.Length - 2 Step 2
            Dim v As Object = pairs(i + 1)
            parts.Add(Str(CStr(pairs(i))) & ":" & If(TypeOf v Is String, Str(CStr(v)), Convert.ToString(v, Inv)))
        Next
        Return "{" & String.Join(",", parts) & "}"
    End Function

    Private Shared Function Str(text As String) As String
        Dim b As New StringBuilder("""")
        For Each ch As Char In text
            If ch = """"c OrElse ch = "\"c Then
                b.Append("\"c).Append(ch)
            ElseIf AscW(ch) < 32 OrElse AscW(ch) > 126 Then
                b.Append("\u").Append(AscW(ch).ToString("x4"))
            Else
                b.Append(ch)
            End If
        Next
        Return b.Append(""""c).ToString()
    End Function
End Class
