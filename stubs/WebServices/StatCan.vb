' Stands in for Statistics Canada's Web Data Service (https://www150.statcan.gc.ca/t1/wds) as 002_GalnoRia's StatCan
' manager, parser, StatCanadaRepository and StatCanService call it, from data/sdmx/statcan.xml:
'   /rest/getAllCubesList   JSON list of cubes (one per flow DF_{productId}): titles, first and last day of its data,
'                           the subject codes it is filed under, its dimensions; gzip
'   /rest/getCodeSets       JSON {"object":{"subject":[...]}}: the subjects (two digits, two more per level),
'                           parents first; gzip
'   /sdmx/statcan/rest/structure/Data_Structure_{productId}   the data structure, plain SDMX-ML 2.1 (SdmxService)
'   /sdmx/statcan/v1/rest/data/DF_{productId}/{key}           GenericData (SdmxService); a key position of "+"
'                                                              alone stands for every code, as StatCan's keys use it
Public Class StatCanSdmx
    Inherits SdmxTreeService
    Public Overrides ReadOnly Property Hosts As String() = {"www150.statcan.gc.ca"}
    Protected Overrides ReadOnly Property BasePath As String = "/t1/wds"
    Protected Overrides ReadOnly Property DataFile As String = "statcan"

    Protected Overrides Function Route(segs As String(), query As NameValueCollection, structural As Boolean, dataOk As Boolean) As Reply
        Dim p = String.Join("/", segs)
        If p.Equals("rest/getAllCubesList", StringComparison.OrdinalIgnoreCase) Then Return Gzip(CubesReply())
        If p.Equals("rest/getCodeSets", StringComparison.OrdinalIgnoreCase) Then Return Gzip(CodeSetsReply())
        If p.StartsWith("sdmx/statcan/rest/structure/", StringComparison.OrdinalIgnoreCase) AndAlso segs.Length = 5 Then
            Return MyBase.Route({"datastructure", Data.Agency, segs(4)}, query, True, False)
        End If
        If p.StartsWith("sdmx/statcan/v1/rest/data/", StringComparison.OrdinalIgnoreCase) AndAlso segs.Length >= 6 Then
            Dim key = If(segs.Length > 6, segs(6), "")
            key = String.Join(".", key.Split("."c).Select(Function(k) If(k.Trim("+"c) = "", "", k)))
            Return DataAnswer(segs(5), key, query)
        End If
        Return ErrorReply(404, 100, "No Results Found")
    End Function

    Private Shared Function J(text As String) As String
        Return Web.HttpUtility.JavaScriptStringEncode(text, True)
    End Function

    Private Function CubesReply() As Reply
        Dim cubes As New List(Of String)
        For Each f In Data.Flows
            Dim first, last As Date
            FlowSpan(f.Id, first, last)
            Dim pos = 0
            Dim dims = Data.DsdOf(f.Id).Dims.Select(Function(m)
                                                       pos += 1
                                                       Return "{""dimensionNameEn"":" & J(m.Name) & ",""dimensionPositionId"":" & pos & ",""hasUOM"":false}"
                                                   End Function)
            cubes.Add("{""productId"":" & f.Id.Substring(3) & ",""cubeTitleEn"":" & J(f.Name) &
                ",""cubeStartDate"":" & J(first.ToString("yyyy-MM-dd")) & ",""cubeEndDate"":" & J(last.ToString("yyyy-MM-dd")) &
                ",""subjectCode"":[" & String.Join(",", CategoriesOf(f.Id).Select(Function(c) J(c.Id))) & "]" &
                ",""dimensions"":[" & String.Join(",", dims) & "],""archived"":""2""}")
        Next
        Return New Reply(200, "application/json", "[" & String.Join(",", cubes) & "]")
    End Function

    Private Function CodeSetsReply() As Reply
        Dim subjects = Schemes.SelectMany(Function(s) s.SelfAndBelow()).Select(Function(c) "{""subjectCode"":" & J(c.Id) & ",""subjectEn"":" & J(c.Name) & ",""subjectFr"":" & J(c.NameFr) & "}")
        Return New Reply(200, "application/json", "{""status"":""SUCCESS"",""object"":{""subject"":[" & String.Join(",", subjects) & "]}}")
    End Function
End Class
