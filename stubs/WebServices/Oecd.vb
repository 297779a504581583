' Stands in for the OECD SDMX 2.1 REST service (https://sdmx.oecd.org/public/rest) as 002_GalnoRia's OECD manager,
' parser, OECDRepository and the series screen call it: /dataflow, /datastructure/{ag}/{dsd}, /codelist/{ag}/{id},
' /data/{ag},{flow},{ver}[/{key}] and /data/{flow}/{key} (SdmxService), /categorisation and /categoryscheme with
' nested categories (SdmxTreeService), and /contentconstraint/{ag}/CR_A_{flow} or {flow}_CONSTRAINT[/latest]: the
' codes each dimension takes in the flow's series. Every reply body is gzip, as OECDRepository unzips it itself.
Public Class OecdSdmx
    Inherits SdmxTreeService
    Public Overrides ReadOnly Property Hosts As String() = {"sdmx.oecd.org"}
    Protected Overrides ReadOnly Property BasePath As String = "/public/rest"
    Protected Overrides ReadOnly Property DataFile As String = "oecd"

    Protected Overrides Function Route(segs As String(), query As NameValueCollection, structural As Boolean, dataOk As Boolean) As Reply
        Select Case segs(0).ToLowerInvariant()
            Case "categorisation" : Return CategorisationReply()
            Case "categoryscheme" : Return CategorySchemeReply()
            Case "contentconstraint"
                Dim id = If(segs.Length > 2, segs(2), "")
                Dim flow = Data.FindFlow(If(id.StartsWith("CR_A_"), id.Substring(5), If(id.EndsWith("_CONSTRAINT"), id.Substring(0, id.Length - 11), "")))
                If flow Is Nothing OrElse Not AgencyFits(segs(1)) Then Return ErrorReply(404, 100, "No Results Found")
                Return ConstraintReply(id, flow)
        End Select
        Return MyBase.Route(segs, query, structural, dataOk)
    End Function

    ''' <summary>An Actual ContentConstraint on the flow with one CubeRegion: per dimension the codes its series use.</summary>
    Private Function ConstraintReply(id As String, flow As SdmxFlow) As Reply
        Dim dsd = Data.DsdOf(flow.Id)
        Dim series = SeriesOf(flow)
        Return StructureMessage(New XElement(Str + "Constraints", New XElement(Str + "ContentConstraint", New XAttribute("id", id),
            New XAttribute("urn", Urn("registry.ContentConstraint", id)), New XAttribute("agencyID", Data.Agency), New XAttribute("version", Data.Version),
            New XAttribute("type", "Actual"), Name("Availability of " & flow.Name),
            New XElement(Str + "ConstraintAttachment", New XElement(Str + "Dataflow", Ref(flow.Id, "Dataflow", "datastructure"))),
            New XElement(Str + "CubeRegion", New XAttribute("include", "true"),
                dsd.Dims.Select(Function(m, i) New XElement(Com + "KeyValue", New XAttribute("id", m.Id),
                    series.Select(Function(s) s.Key(i)).Distinct().Select(Function(v) New XElement(Com + "Value", v))))))))
    End Function

    Protected Overrides Function Encode(reply As Reply) As Reply
        Return Gzip(reply)
    End Function
End Class
