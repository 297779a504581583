' Stand-ins for the SDMX 2.1 REST services of the UN, the ABS, the Deutsche Bundesbank and INSEE, and for the
' IMF's SDMX 2.0 service, on the hosts their 002_GalnoRia managers name. Each computes its replies from its own
' data set file (data/sdmx/<name>.xml) through SdmxService (Sdmx.vb).

''' <summary>UN data: http://data.un.org/WS/rest (dataflow, datastructure, codelist, data).</summary>
Public Class UnSdmx
    Inherits SdmxService
    ''' <summary>
    ''' Each class binds SdmxService to one host, base path and data file. BBK adds a prefix for
    ''' structure paths, and INSEE builds its SERIES_BDM flow from the IDBANK attributes of the
    ''' other flows' series. IMF replaces the routing and every reply body with SDMX-ML 2.0 forms,
    ''' reading CompactData/{id} as flow DS-{id}.
    ''' </summary>
    Public Overrides ReadOnly Property Hosts As String() = {"data.un.org"}
    Protected Overrides ReadOnly Property BasePath As String = "/WS/rest"
    Protected Overrides ReadOnly Property DataFile As String = "un"
End Class

''' <summary>Australian Bureau of Statistics: https://api.data.abs.gov.au.</summary>
Public Class AbsSdmx
    Inherits SdmxService
    Public Overrides ReadOnly Property Hosts As String() = {"api.data.abs.gov.au"}
    Protected Overrides ReadOnly Property BasePath As String = ""
    Protected Overrides ReadOnly Property DataFile As String = "abs"
End Class

''' <summary>Deutsche Bundesbank: https://api.statistiken.bundesbank.de/rest; structures under /metadata/, data under /data/.</summary>
Public Class BbkSdmx
    Inherits SdmxService
    Public Overrides ReadOnly Property Hosts As String() = {"api.statistiken.bundesbank.de"}
    Protected Overrides ReadOnly Property BasePath As String = "/rest"
    Protected Overrides ReadOnly Property StructurePath As String = "/metadata"
    Protected Overrides ReadOnly Property DataFile As String = "bbk"
End Class

''' <summary>INSEE BDM: https://bdm.insee.fr/series/sdmx. The SERIES_BDM flow holds every series by its idbank
''' (key IDBANK.FREQ), computed from the IDBANK attribute of the series of the other flows.</summary>
Public Class InseeSdmx
    Inherits SdmxService
    Public Overrides ReadOnly Property Hosts As String() = {"bdm.insee.fr"}
    Protected Overrides ReadOnly Property BasePath As String = "/series/sdmx"
    Protected Overrides ReadOnly Property DataFile As String = "insee"

    Protected Overrides Function SeriesOf(flow As SdmxFlow) As List(Of SdmxSeries)
        If flow.Id <> "SERIES_BDM" Then Return MyBase.SeriesOf(flow)
        Dim result As New List(Of SdmxSeries)
        For Each s In Data.Series.Where(Function(x) x.Attrs.Any(Function(a) a.Key = "IDBANK"))
            Dim fi = Data.DsdOf(s.Flow).Dims.FindIndex(Function(m) m.Id = "FREQ")
            result.Add(New SdmxSeries With {.Flow = flow.Id, .Key = {s.Attrs.First(Function(a) a.Key = "IDBANK").Value, s.Key(fi)},
                       .Attrs = s.Attrs.Where(Function(a) a.Key <> "IDBANK").ToList(), .Obs = s.Obs})
        Next
        Return result
    End Function
End Class

''' <summary>IMF: http://dataservices.imf.org/REST/SDMX_XML.svc, SDMX 2.0: /dataflow, /datastructure/{dsd},
''' /codelist/{id} and /CompactData/{flow without "DS-"}/{key}, replies in SDMX-ML 2.0.</summary>
Public Class ImfSdmx
    Inherits SdmxService
    Public Overrides ReadOnly Property Hosts As String() = {"dataservices.imf.org"}
    Protected Overrides ReadOnly Property BasePath As String = "/REST/SDMX_XML.svc"
    Protected Overrides ReadOnly Property DataFile As String = "imf"

    Private Shared ReadOnly M20 As XNamespace = "http://www.SDMX.org/resources/SDMXML/schemas/v2_0/message"
    Private Shared ReadOnly S20 As XNamespace = "http://www.SDMX.org/resources/SDMXML/schemas/v2_0/structure"

    Protected Overrides Function Route(segs As String(), query As NameValueCollection, structural As Boolean, dataOk As Boolean) As Reply
        Dim arg = If(segs.Length > 1, segs(1), "")
        Select Case segs(0).ToLowerInvariant()
            Case "dataflow"
                If segs.Length = 1 Then Return FlowsReply(Data.Flows)
            Case "datastructure"
                Dim dsd = Data.Dsds.Find(Function(s) s.Id = arg)
                If dsd IsNot Nothing AndAlso segs.Length = 2 Then Return StructureReply(dsd)
            Case "codelist"
                Dim cl = Data.Codelists.Find(Function(c) c.Id = arg)
                If cl IsNot Nothing AndAlso segs.Length = 2 Then Return CodelistReply(cl)
            Case "compactdata"
                If segs.Length >= 2 Then Return DataAnswer("DS-" & arg, If(segs.Length > 2, segs(2), ""), query)
        End Select
        Return ErrorReply(404, 100, "No Results Found")
    End Function

    Private Function Message(root As String, ParamArray parts As Object()) As Reply
        Return Xml(200, New XDocument(New XElement(M20 + root, New XAttribute("xmlns", M20.NamespaceName), New XAttribute(XNamespace.Xmlns + "structure", S20),
            New XElement(M20 + "Header", New XElement(M20 + "ID", "IMF" & Math.Abs(Data.Prepared.GetHashCode())), New XElement(M20 + "Test", "false"),
                New XElement(M20 + "Prepared", Data.Prepared), New XElement(M20 + "Sender", New XAttribute("id", Data.Agency)), New XElement(M20 + "Extracted", Data.Prepared)),
            parts)))
    End Function

    Private Shared Function Name20(text As String) As XElement
        Return New XElement(S20 + "Name", New XAttribute(XmlNs + "lang", "en"), text)
    End Function

    Protected Overrides Function FlowsReply(flows As List(Of SdmxFlow)) As Reply
        Return Message("Structure", New XElement(M20 + "Dataflows", flows.Select(Function(f) New XElement(S20 + "Dataflow",
            New XAttribute("id", f.Id), New XAttribute("version", Data.Version), New XAttribute("agencyID", Data.Agency), Name20(f.Name),
            New XElement(S20 + "KeyFamilyRef", New XElement(S20 + "KeyFamilyID", f.Dsd), New XElement(S20 + "KeyFamilyAgencyID", Data.Agency))))))
    End Function

    Private Function CodeList20(cl As SdmxCodelist) As XElement
        Return New XElement(S20 + "CodeList", New XAttribute("id", cl.Id), New XAttribute("agencyID", Data.Agency), New XAttribute("version", Data.Version), Name20(cl.Name),
            cl.Codes.Select(Function(c) New XElement(S20 + "Code", New XAttribute("value", c.Id), New XElement(S20 + "Description", New XAttribute(XmlNs + "lang", "en"), c.Name))))
    End Function

    Protected Overrides Function CodelistReply(cl As SdmxCodelist) As Reply
        Return Message("Structure", New XElement(M20 + "CodeLists", CodeList20(cl)))
    End Function

    Protected Overrides Function StructureReply(dsd As SdmxDsd) As Reply
        Return Message("Structure",
            New XElement(M20 + "CodeLists", dsd.Dims.Select(Function(m) CodeList20(Data.Codelists.Find(Function(c) c.Id = m.Codelist)))),
            New XElement(M20 + "Concepts", New XElement(S20 + "ConceptScheme", New XAttribute("id", "CS_" & dsd.Id), New XAttribute("agencyID", Data.Agency), New XAttribute("version", Data.Version),
                dsd.Dims.Select(Function(m) New XElement(S20 + "Concept", New XAttribute("id", m.Id), Name20(m.Name))))),
            New XElement(M20 + "KeyFamilies", New XElement(S20 + "KeyFamily", New XAttribute("id", dsd.Id), New XAttribute("agencyID", Data.Agency), New XAttribute("version", Data.Version), Name20(dsd.Name),
                New XElement(S20 + "Components",
                    dsd.Dims.Select(Function(m) New XElement(S20 + "Dimension", New XAttribute("conceptRef", m.Id), New XAttribute("codelist", m.Codelist),
                        If(m.Id = "FREQ", New XAttribute("isFrequencyDimension", "true"), Nothing))),
                    New XElement(S20 + "TimeDimension", New XAttribute("conceptRef", "TIME_PERIOD")),
                    New XElement(S20 + "PrimaryMeasure", New XAttribute("conceptRef", "OBS_VALUE"))))))
    End Function

    ''' <summary>SDMX-ML 2.0 CompactData: series key and attributes as Series attributes, Obs TIME_PERIOD/OBS_VALUE.</summary>
    Protected Overrides Function DataReply(flow As SdmxFlow, dsd As SdmxDsd, series As List(Of SdmxSeries)) As Reply
        Dim ds As XNamespace = "http://dataservices.imf.org/compact/" & dsd.Id
        Return Message("CompactData", New XElement(ds + "DataSet", New XAttribute(XNamespace.Xmlns + "c", ds),
            series.Select(Function(s) New XElement(ds + "Series",
                dsd.Dims.Select(Function(m, i) New XAttribute(m.Id, s.Key(i))), s.Attrs.Select(Function(a) New XAttribute(a.Key, a.Value)),
                s.Obs.Select(Function(o) New XElement(ds + "Obs", New XAttribute("TIME_PERIOD", o.Key), New XAttribute("OBS_VALUE", o.Value)))))))
    End Function
End Class
