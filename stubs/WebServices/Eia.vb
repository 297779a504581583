' Stand-in for the EIA open-data API (api.eia.gov) as 004_EdxEia calls it: /series/ (with num=0 for attributes),
' /category/ (the root without category_id) and /bulk/manifest.txt. Replies are computed from data/eia/:
' keys.txt (accepted api_key values), categories.txt (id, parent, name, bulk file key, modified) and series.txt
' (series_id, category, name, f, units, updated, label=value observations oldest first, "-" missing).
' Errors come as the API gives them: HTTP 200 with {"data":{"error":...}}.
Public Class EiaService
    Implements IService

    Public ReadOnly Property Hosts As String() Implements IService.Hosts
        Get
            Return New String() {"api.eia.gov"}
        End Get
    End Property

    Private Shared Function Rows(name As String) As List(Of String())
        Return File.ReadAllLines(Path.Combine(StubServer.DataFolder, "eia", name)).
            Where(Function(l) l.Trim() <> "").Select(Function(l) l.Split(ControlChars.Tab)).ToList()
    End Function

    Private Shared Function Q(text As String) As String
        If text Is Nothing Then Return "null"
        Return """" & text.Replace("\", "\\").Replace("""", "\""") & """"
    End Function

    Private Shared Function Field(row As String(), i As Integer) As String
        Return If(row.Length > i AndAlso row(i) <> "", row(i), Nothing)
    End Function

    Public Function Answer(host As String, path As String, query As NameValueCollection) As Reply Implements IService.Answer
        path = path.TrimEnd("/"c)
        If path = "/bulk/manifest.txt" Then Return Manifest()
        If path <> "/series" AndAlso path <> "/category" Then Return New Reply(404, "text/plain", "not found")
        Dim command As String = path.Substring(1)
        Dim request As String = "{""command"":" & Q(command) &
            If(query(command & "_id") Is Nothing, "", ",""" & command & "_id"":" & Q(query(command & "_id"))) & "}"
        Dim body As String
        If Not Rows("keys.txt").Any(Function(r) r(0) = query("api_key")) Then
            body = Failure("invalid or missing api_key. For key registration, documentation, and examples see https://www.eia.gov/developer/")
        ElseIf command = "series" Then
            ' The real EIA series API also filters observations by its start and end parameters,
            ' but this stub never reads them, so the series data always runs back from the newest
            ' observation and only num shortens it.
            body = SeriesReply(query("series_id"), query("num"))
        Else
            body = CategoryReply(query("category_id"))
        End If
        Return New Reply(200, "application/json; charset=utf-8", "{""request"":" & request & "," & body & "}")
    End Function

    Private Shared Function Failure(message As String) As String
        Return """data"":{""error"":" & Q(message) & "}"
    End Function

    ' a series object; the category listing gives the short form with the older update format
    Private Shared Function SeriesObject(row As String(), full As Boolean, num As String) As String
        Dim updated As DateTimeOffset = DateTimeOffset.Parse(row(5), Globalization.CultureInfo.InvariantCulture)
        Dim text As String = "{""series_id"":" & Q(row(0)) & ",""name"":" & Q(row(2)) & ",""f"":" & Q(row(3)) & ",""units"":" & Q(row(4))
        If Not full Then
            Return text & ",""updated"":" & Q(updated.ToString("dd-MMM-yy hh.mm.ss tt", Globalization.CultureInfo.InvariantCulture).ToUpperInvariant()) & "}"
        End If
        Dim obs As String() = row(6).Split(","c)
        Dim label = Function(o As String) o.Split("="c)(0)
        Dim newestFirst As IEnumerable(Of String) = obs.Reverse()
        If num IsNot Nothing Then newestFirst = newestFirst.Take(CInt(num))
        Dim data As String = String.Join(",", newestFirst.Select(Function(o) "[" & Q(label(o)) & "," & If(o.EndsWith("=-"), "null", o.Split("="c)(1)) & "]"))
        Return text & ",""description"":" & Q(row(2)) & ",""copyright"":""None"",""source"":""EIA, U.S. Energy Information Administration""" &
            ",""geography"":""USA"",""start"":" & Q(label(obs.First())) & ",""end"":" & Q(label(obs.Last())) &
            ",""updated"":" & Q(updated.ToString("yyyy-MM-ddTHH:mm:ss", Globalization.CultureInfo.InvariantCulture) & updated.ToString("zzz").Replace(":", "")) &
            ",""data"":[" & data & "]}"
    End Function

    Private Shared Function SeriesReply(id As String, num As String) As String
        Dim row As String() = Rows("series.txt").FirstOrDefault(Function(r) r(0) = id)
        If row Is Nothing Then Return Failure("invalid series_id. For key registration, documentation, and examples see https://www.eia.gov/developer/")
        Return """series"":[" & SeriesObject(row, True, num) & "]"
    End Function

    Private Shared Function CategoryReply(id As String) As String
        Dim categories As List(Of String()) = Rows("categories.txt")
        Dim row As String() = If(id Is Nothing, categories.FirstOrDefault(Function(r) Field(r, 1) Is Nothing), categories.FirstOrDefault(Function(r) r(0) = id))
        If row Is Nothing Then Return Failure("No category found for category_id " & id)
        Dim children As String = String.Join(",", categories.Where(Function(r) Field(r, 1) = row(0)).
            Select(Function(r) "{""category_id"":" & r(0) & ",""name"":" & Q(r(2)) & "}"))
        Dim series As String = String.Join(",", Rows("series.txt").Where(Function(r) r(1) = row(0)).Select(Function(r) SeriesObject(r, False, Nothing)))
        Return """category"":{""category_id"":" & Q(row(0)) & ",""parent_category_id"":" & Q(Field(row, 1)) & ",""name"":" & Q(row(2)) &
            ",""notes"":"""",""childcategories"":[" & children & "],""childseries"":[" & series & "]}"
    End Function

    ' the bulk file list: one dataset for each category that has a bulk file key
    Private Shared Function Manifest() As Reply
        Dim sets As String = String.Join(",", Rows("categories.txt").Where(Function(r) Field(r, 3) IsNot Nothing).
            Select(Function(r) Q(r(3)) & ":{""identifier"":" & Q("EIA-" & r(3)) & ",""title"":" & Q(r(2)) & ",""category_id"":" & Q(r(0)) &
                ",""accessURL"":" & Q("http://api.eia.gov/bulk/" & r(3) & ".zip") & ",""modified"":" & Q(r(4)) & "}"))
        Return New Reply(200, "text/plain", "{""dataset"":{" & sets & "}}")
    End Function
End Class
