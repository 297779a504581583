' Stand-in for the terminal service behind the API: computes the reply to each request from the
' files in data/<host>/ (securities.txt, history.txt, trades.txt, fields.txt, instruments.txt).
Namespace Bloomberglp.Blpapi

    Friend Class Terminal
        Friend Shared ReadOnly Operations As New Dictionary(Of String, String()) From {
            {"//blp/refdata", {"ReferenceDataRequest", "HistoricalDataRequest", "IntradayBarRequest"}},
            {"//blp/instruments", {"instrumentListRequest"}},
            {"//blp/apiflds", {"FieldInfoRequest", "FieldSearchRequest"}}}
        Private Const BarsPerMessage As Integer = 20
        Private Shared ReadOnly Inv As CultureInfo = CultureInfo.InvariantCulture
        Private Shared ReadOnly Cmp As StringComparer = StringComparer.OrdinalIgnoreCase

        Private ReadOnly securities As New Dictionary(Of String, Dictionary(Of String, String))(Cmp)
        Private ReadOnly history As New Dictionary(Of String, List(Of String()))(Cmp)  ' header row first
        Private ReadOnly trades As New Dictionary(Of String, List(Of String()))(Cmp)
        Private ReadOnly fields As New Dictionary(Of String, String())(Cmp)
        Private ReadOnly instruments As New List(Of String())

        ''' <summary>Loads data/&lt;host&gt;/ beside this assembly; Nothing when the host has no data.</summary>
        Shared Function Open(host As String) As Terminal
            ' CodeBase, not Location: a test runner may run a shadow copy of the assembly.
            Dim dir = Path.Combine(Path.GetDirectoryName(New Uri(GetType(Terminal).Assembly.CodeBase).LocalPath), "data", If(host, ""))
            If host = "" OrElse Not Directory.Exists(dir) Then Return Nothing
            Dim t As New Terminal
            For Each kv In Sections(Path.Combine(dir, "securities.txt"))
                t.securities(kv.Key) = kv.Value.ToDictionary(Function(l) l.Substring(0, l.IndexOf("="c)), Function(l) l.Substring(l.IndexOf("="c) + 1), Cmp)
            Next
            For Each kv In Sections(Path.Combine(dir, "history.txt"))
                t.history(kv.Key) = kv.Value.Select(Function(l) l.Split(","c)).ToList()
            Next
            For Each kv In Sections(Path.Combine(dir, "trades.txt"))
                t.trades(kv.Key) = kv.Value.Skip(1).Select(Function(l) l.Split(","c)).ToList()
            Next
            For Each l In DataLines(Path.Combine(dir, "fields.txt"))
                Dim cols = l.Split(ControlChars.Tab)
                t.fields(cols(0)) = cols
            Next
            t.instruments.AddRange(DataLines(Path.Combine(dir, "instruments.txt")).Select(Function(l) l.Split(ControlChars.Tab)))
            Return t
        End Function

        Private Shared Function DataLines(fileName As String) As IEnumerable(Of String)
            Return File.ReadAllLines(fileName).Where(Function(l) l.Trim <> "" AndAlso Not l.StartsWith("#"))
        End Function

        Private Shared Function Sections(fileName As String) As Dictionary(Of String, List(Of String))
            Dim result As New Dictionary(Of String, List(Of String))
            Dim current As List(Of String) = Nothing
            For Each l In DataLines(fileName)
                If l.StartsWith("[") Then
                    current = New List(Of String)
                    result(l.Trim("["c, "]"c)) = current
                Else
                    current.Add(l)
                End If
            Next
            Return result
        End Function

        Friend Function Answer(request As Request) As List(Of [Event])
            Dim q = request.Root
            Select Case request.Operation
                Case "ReferenceDataRequest" : Return Reply(ReferenceData(q))
                Case "HistoricalDataRequest" : Return HistoricalData(q)
                Case "IntradayBarRequest" : Return IntradayBars(q)
                Case "instrumentListRequest" : Return Reply(InstrumentList(q))
                Case "FieldInfoRequest" : Return Reply(FieldInfo(q))
                Case Else : Return Reply(FieldSearch(q))
            End Select
        End Function

        Private Shared Function Reply(body As Element) As List(Of [Event])
            Return New List(Of [Event]) From {New [Event]([Event].EventType.RESPONSE, body)}
        End Function

        Private Shared Sub AddError(parent As Element, name As String, category As String, subcategory As String, message As String)
            Dim e = parent.Add(name)
            e.Add("source", "stand-in")
            e.Add("code", 1)
            e.Add("category", category)
            e.Add("message", message)
            e.Add("subcategory", subcategory)
        End Sub

        Private Shared Function ErrorReply(root As String, category As String, subcategory As String, message As String) As Element
            Dim body As New Element(root)
            AddError(body, "responseError", category, subcategory, message)
            Return body
        End Function

        Private Shared Function ArrayOf(e As Element, name As String) As IEnumerable(Of String)
            Dim found = e.Find(name)
            Return If(found Is Nothing, New String() {}, found.Values.Select(Function(v) CStr(v)))
        End Function

        Private Function IsHistorical(field As String) As Boolean
            Return fields.ContainsKey(field) AndAlso fields(field)(2) <> "Static"
        End Function

        ''' <summary>A value typed by the field's datatype: Datetime, Double, Integer or String.</summary>
        Private Function Typed(field As String, text As String) As Object
            Select Case If(fields.ContainsKey(field), fields(field)(1), "String")
                Case "Date" : Return New Datetime(Date.ParseExact(text, "yyyy-MM-dd", Inv))
                Case "Float64" : Return Double.Parse(text, Inv)
                Case "Int32", "Int64" : Return CInt(Double.Parse(text, Inv))
                Case Else : Return text
            End Select
        End Function

        ''' <summary>The reference value of a field: stored, or computed from the daily history.</summary>
        Private Function RefValue(sec As String, field As String) As Object
            Dim stored As String = Nothing
            If securities(sec).TryGetValue(field, stored) Then Return Typed(field, stored)
            Dim rows As List(Of String()) = Nothing
            If Not history.TryGetValue(sec, rows) Then Return Nothing
            If field.ToUpper = "HISTORY_START_DT" Then Return Typed("HISTORY_START_DT", rows(1)(0))
            If field.ToUpper = "LAST_UPDATE_DT" OrElse field.ToUpper = "LAST_UPDATE_DATE_EOD" Then Return Typed(field, rows(rows.Count - 1)(0))
            Dim col = Array.FindIndex(rows(0), Function(h) Cmp.Equals(h, field))
            If col < 0 Then Return Nothing
            Return Typed(field, rows(rows.Count - 1)(col))
        End Function

        Private Function ReferenceData(q As Element) As Element
            Dim body As New Element("ReferenceDataResponse")
            Dim data = body.Add("securityData")
            Dim seq = 0
            For Each sec In ArrayOf(q, "securities")
                Dim sd As New Element("securityData")
                data.AppendValue(sd)
                sd.Add("security", sec)
                sd.Add("sequenceNumber", seq)
                seq += 1
                If Not securities.ContainsKey(sec) Then
                    AddError(sd, "securityError", "BAD_SEC", "INVALID_SECURITY", "Unknown/Invalid security")
                    Continue For
                End If
                Dim exceptions = sd.Add("fieldExceptions")
                Dim fieldData = sd.Add("fieldData")
                For Each field In ArrayOf(q, "fields").Distinct(Cmp)
                    If Not fields.ContainsKey(field) Then
                        Dim ex As New Element("fieldExceptions")
                        exceptions.AppendValue(ex)
                        ex.Add("fieldId", field)
                        AddError(ex, "errorInfo", "BAD_FLD", "INVALID_FIELD", "Field not valid")
                    Else
                        Dim value = RefValue(sec, field)
                        If value IsNot Nothing Then fieldData.Add(field, value)
                    End If
                Next
            Next
            Return body
        End Function

        ''' <summary>The key of the period holding a day, for the periodicity asked.</summary>
        Private Shared Function PeriodKey(d As Date, periodicity As String) As Integer
            Select Case periodicity
                Case "DAILY" : Return CInt(d.ToOADate)
                Case "WEEKLY" : Return CInt(d.AddDays((5 - CInt(d.DayOfWeek) + 7) Mod 7).ToOADate) ' the Friday ending the week
                Case "MONTHLY" : Return d.Year * 12 + d.Month
                Case "QUARTERLY" : Return d.Year * 4 + (d.Month - 1) \ 3
                Case "SEMI_ANNUALLY" : Return d.Year * 2 + (d.Month - 1) \ 6
                Case Else : Return d.Year
            End Select
        End Function

        ''' <summary>Factor turning an amount in one currency into another, on a day, from the Curncy histories.</summary>
        Private Function FxRate(fromCcy As String, toCcy As String, day As Date) As Double
            If Cmp.Equals(fromCcy, toCcy) Then Return 1
            For Each pair In {toCcy & fromCcy, fromCcy & toCcy}
                Dim rows As List(Of String()) = Nothing
                If history.TryGetValue(pair & " Curncy", rows) Then
                    Dim rate = rows.Skip(1).Where(Function(r) Date.Parse(r(0), Inv) <= day).Select(Function(r) Double.Parse(r(1), Inv)).DefaultIfEmpty(Double.NaN).Last()
                    Return If(pair = fromCcy & toCcy, rate, 1 / rate)
                End If
            Next
            Return Double.NaN
        End Function

        Private Function HistoricalData(q As Element) As List(Of [Event])
            ' Only periodicity, the dates, maxDataPoints, currency and a CRNCY override shape the
            ' result; other options the service honours, such as periodicityAdjustment or
            ' nonTradingDayFillOption, are ignored here.
            Dim periodicity = If(q.Text("periodicitySelection"), "DAILY").ToUpper
            If Not {"DAILY", "WEEKLY", "MONTHLY", "QUARTERLY", "SEMI_ANNUALLY", "YEARLY"}.Contains(periodicity) Then
                Return Reply(ErrorReply("HistoricalDataResponse", "BAD_ARGS", "INVALID_PERIODICITY", "Invalid periodicitySelection " & periodicity))
            End If
            Dim first = Date.ParseExact(If(q.Text("startDate"), "18800101"), "yyyyMMdd", Inv)
            ' A missing endDate means no upper bound here, whereas the service defaults it to the
            ' current day.
            Dim last = If(q.Text("endDate") Is Nothing, Date.MaxValue, Date.ParseExact(q.Text("endDate"), "yyyyMMdd", Inv))
            Dim maxPoints = If(q.Text("maxDataPoints") Is Nothing, Integer.MaxValue, CInt(q.Text("maxDataPoints")))
            ' The currency option, or a CRNCY override, converts prices from the sec's currency.
            Dim currency = q.Text("currency")
            Dim overrideList = q.Find("overrides")
            If overrideList IsNot Nothing Then
                For Each o As Element In overrideList.Values
                    If Cmp.Equals(o.Text("fieldId"), "CRNCY") Then currency = o.Text("value")
                Next
            End If
            Dim events As New List(Of [Event])
            Dim seq = 0
            For Each sec In ArrayOf(q, "securities")
                Dim body As New Element("HistoricalDataResponse")
                Dim sd = body.Add("securityData")
                sd.Add("security", sec)
                sd.Add("sequenceNumber", seq)
                seq += 1
                ' Each security's reply is its own RESPONSE event here; the API sends every
                ' message of a request but the last as PARTIAL_RESPONSE, so a read loop that stops
                ' at the first RESPONSE sees only the first security.
                events.Add(New [Event]([Event].EventType.RESPONSE, body))
                If Not securities.ContainsKey(sec) Then
                    AddError(sd, "securityError", "BAD_SEC", "INVALID_SECURITY", "Unknown/Invalid security")
                    Continue For
                End If
                Dim exceptions = sd.Add("fieldExceptions")
                Dim wanted As New List(Of String)
                For Each field In ArrayOf(q, "fields")
                    If fields.ContainsKey(field) AndAlso Not IsHistorical(field) Then
                        Dim ex As New Element("fieldExceptions")
                        exceptions.AppendValue(ex)
                        ex.Add("fieldId", field)
                        AddError(ex, "errorInfo", "BAD_FLD", "NOT_APPLICABLE_TO_HIST_DATA", "Not valid historical field")
                    ElseIf Not fields.ContainsKey(field) Then
                        Dim ex As New Element("fieldExceptions")
                        exceptions.AppendValue(ex)
                        ex.Add("fieldId", field)
                        AddError(ex, "errorInfo", "BAD_FLD", "INVALID_FIELD", "Field not valid")
                    Else
                        wanted.Add(field)
                    End If
                Next
                Dim fx = If(currency Is Nothing, Nothing, securities(sec)("CRNCY"))
                Dim rows As List(Of String()) = Nothing
                Dim points As New List(Of Element)
                If history.TryGetValue(sec, rows) Then
                    Dim cols = wanted.Select(Function(f) Array.FindIndex(rows(0), Function(h) Cmp.Equals(h, f))).ToArray()
                    ' Each period gives one point: the last value of each field in it, dated on the
                    ' last active day of the period.
                    Dim inRange = rows.Skip(1).Select(Function(r) New With {.Day = Date.ParseExact(r(0), "yyyy-MM-dd", Inv), .Row = r}).Where(Function(r) r.Day >= first AndAlso r.Day <= last)
                    For Each period In inRange.GroupBy(Function(r) PeriodKey(r.Day, periodicity))
                        Dim point As New Element("fieldData")
                        point.Add("date", New Datetime(period.Last().Day))
                        For i = 0 To wanted.Count - 1
                            Dim col = cols(i)
                            Dim withValue = period.Where(Function(r) col >= 0 AndAlso r.Row(col) <> "")
                            If Not withValue.Any() Then Continue For
                            Dim v = Double.Parse(withValue.Last().Row(col), Inv)
                            If fx IsNot Nothing AndAlso fields(wanted(i))(5).Contains("CRNCY") Then v *= FxRate(fx, currency, withValue.Last().Day)
                            If Double.IsNaN(v) Then Return Reply(ErrorReply("HistoricalDataResponse", "BAD_ARGS", "INVALID_CURRENCY", "No rate from " & fx & " to " & currency))
                            point.Add(wanted(i), v)
                        Next
                        If point.NumElements > 1 Then points.Add(point)
                    Next
                End If
                Dim fieldData = sd.Add("fieldData")
                For Each point In points.Skip(Math.Max(0, points.Count - maxPoints))
                    fieldData.AppendValue(point)
                Next
            Next
            Return events
        End Function

        Private Function IntradayBars(q As Element) As List(Of [Event])
            Dim sec = q.Text("security")
            Dim eventType = If(q.Text("eventType"), "TRADE")
            If eventType <> "TRADE" Then Return Reply(ErrorReply("IntradayBarResponse", "BAD_ARGS", "INVALID_EVENT_TYPE", "No " & eventType & " events in the data"))
            If sec Is Nothing OrElse Not securities.ContainsKey(sec) Then Return Reply(ErrorReply("IntradayBarResponse", "BAD_SEC", "INVALID_SECURITY", "Unknown/Invalid security"))
            Dim interval = CInt(If(q.Text("interval"), "1"))
            Dim start = q.GetElement("startDateTime").GetValueAsDatetime.ToSystemDateTime
            Dim finish = q.GetElement("endDateTime").GetValueAsDatetime.ToSystemDateTime
            Dim ticks As List(Of String()) = Nothing
            If Not trades.TryGetValue(sec, ticks) Then ticks = New List(Of String())
            ' Trades in [start, end) fall into bars of the interval counted from start.
            Dim bars = ticks.Select(Function(t) New With {.Time = Date.ParseExact(t(0), "yyyy-MM-dd HH:mm:ss", Inv), .Price = Double.Parse(t(1), Inv), .Size = Double.Parse(t(2), Inv)}) _
                .Where(Function(t) t.Time >= start AndAlso t.Time < finish) _
                .GroupBy(Function(t) CLng(Math.Floor((t.Time - start).TotalMinutes / interval))).ToList()
            Dim events As New List(Of [Event])
            For chunk = 0 To Math.Max(0, (bars.Count - 1) \ BarsPerMessage)
                Dim body As New Element("IntradayBarResponse")
                Dim tickData = body.Add("barData").Add("barTickData")
                For Each bar In bars.Skip(chunk * BarsPerMessage).Take(BarsPerMessage)
                    Dim b As New Element("barTickData")
                    b.Add("time", New Datetime(start.AddMinutes(bar.Key * interval)))
                    b.Add("open", bar.First().Price)
                    b.Add("high", bar.Max(Function(t) t.Price))
                    b.Add("low", bar.Min(Function(t) t.Price))
                    b.Add("close", bar.Last().Price)
                    b.Add("volume", bar.Sum(Function(t) t.Size))
                    b.Add("numEvents", bar.Count())
                    b.Add("value", bar.Sum(Function(t) t.Size * t.Price))
                    tickData.AppendValue(b)
                Next
                Dim last = (chunk + 1) * BarsPerMessage >= bars.Count
                events.Add(New [Event](If(last, [Event].EventType.RESPONSE, [Event].EventType.PARTIAL_RESPONSE), body))
            Next
            Return events
        End Function

        Private Shared ReadOnly KeyFilters As New Dictionary(Of String, String) From {
            {"GOVT", "govt"}, {"CORP", "corp"}, {"MTGE", "mtge"}, {"MMKT", "m-mkt"}, {"MUNI", "muni"}, {"PRFD", "pfd"},
            {"EQTY", "equity"}, {"CMDT", "comdty"}, {"INDX", "index"}, {"CURR", "curncy"}, {"CLNT", "client"}}

        Private Function InstrumentList(q As Element) As Element
            Dim words = If(q.Text("query"), "").Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
            Dim filter = q.Text("yellowKeyFilter")
            Dim key As String = Nothing
            If filter IsNot Nothing AndAlso Not (filter.StartsWith("YK_FILTER_") AndAlso KeyFilters.TryGetValue(filter.Substring(10), key)) Then
                Return ErrorReply("InstrumentListResponse", "BAD_ARGS", "INVALID_FILTER", "Invalid yellowKeyFilter " & filter)
            End If
            Dim maxResults = If(q.Text("maxResults") Is Nothing, 10, CInt(q.Text("maxResults")))
            Dim body As New Element("InstrumentListResponse")
            Dim results = body.Add("results")
            For Each row In instruments.Where(Function(r) words.All(Function(w) (r(0) & " " & r(1)).IndexOf(w, StringComparison.OrdinalIgnoreCase) >= 0) _
                                                 AndAlso (key Is Nothing OrElse r(0).EndsWith("<" & key & ">"))).Take(maxResults)
                Dim e As New Element("results")
                e.Add("security", row(0))
                e.Add("description", row(1))
                results.AppendValue(e)
            Next
            Return body
        End Function

        Private Function FieldEntry(id As String, meta As String(), withDoc As Boolean) As Element
            Dim e As New Element("fieldData")
            e.Add("id", id)
            If meta Is Nothing Then
                AddError(e, "fieldError", "BAD_FLD", "INVALID_FIELD", "Unknown Field Id/Mnemonic")
                Return e
            End If
            Dim info = e.Add("fieldInfo")
            info.Add("mnemonic", meta(0))
            info.Add("datatype", meta(1))
            info.Add("description", meta(6))
            info.Add("ftype", meta(2))
            info.Add("property")
            info.Add("categoryName").AppendValue(meta(3))
            Dim overrideList = info.Add("overrides")
            For Each o In meta(5).Split({","c}, StringSplitOptions.RemoveEmptyEntries)
                overrideList.AppendValue(o)
            Next
            If withDoc Then info.Add("documentation", meta(7))
            Return e
        End Function

        Private Function FieldInfo(q As Element) As Element
            Dim withDoc = CBool(If(q.Text("returnFieldDocumentation"), "False"))
            Dim body As New Element("fieldResponse")
            Dim data = body.Add("fieldData")
            For Each id In ArrayOf(q, "id")
                Dim meta As String() = Nothing
                fields.TryGetValue(id, meta)
                data.AppendValue(FieldEntry(id, meta, withDoc))
            Next
            Return body
        End Function

        Private Function FieldSearch(q As Element) As Element
            Dim spec = If(q.Text("searchSpec"), "").Trim
            Dim body As New Element("fieldResponse")
            If spec = "" Then
                AddError(body, "fieldSearchError", "BAD_ARGS", "INVALID_SEARCH", "Empty searchSpec")
                Return body
            End If
            Dim words = spec.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
            Dim include = q.Find("include")
            Dim fieldType = If(include Is Nothing, Nothing, include.Text("fieldType"))
            Dim product = If(include Is Nothing, Nothing, include.Text("productType"))
            Dim withDoc = CBool(If(q.Text("returnFieldDocumentation"), "False"))
            Dim data = body.Add("fieldData")
            For Each meta In fields.Values
                If Not words.All(Function(w) (meta(0) & " " & meta(6)).IndexOf(w, StringComparison.OrdinalIgnoreCase) >= 0) Then Continue For
                If fieldType IsNot Nothing AndAlso fieldType <> "All" AndAlso Not Cmp.Equals(meta(2), fieldType) Then Continue For
                If product IsNot Nothing AndAlso product <> "All" AndAlso meta(4) <> "All" AndAlso Not meta(4).Split(","c).Contains(product, Cmp) Then Continue For
                data.AppendValue(FieldEntry(meta(0), meta, withDoc))
            Next
            Return body
        End Function
    End Class

End Namespace
