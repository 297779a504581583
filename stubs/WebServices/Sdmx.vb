' Stands in for SDMX REST web services (SDMX 2.1 REST, as called by 002_GalnoRia's parser and services).
' Shared base: SdmxService loads one small data set file, data/sdmx/<DataFile>.xml, and computes each reply
' from it and from the request: dataflow list, data structure (with its concepts and codelists), codelist,
' and data by flow and key (dot-separated positions, "+" alternatives, empty or "*" for all, "all" for the
' whole flow; startPeriod, endPeriod, firstNObservations, lastNObservations), as SDMX-ML 2.1 GenericData
' with a header naming dimensionAtObservation=TIME_PERIOD. Unknown flows and empty results are HTTP 404
' replies with an SDMX-ML Error message (code 100), as SDMX services give them.
'
' How a subclass uses it (one small class per service, in its own file or below):
'   Public Class XyzSdmx : Inherits SdmxService
'       Public Overrides ReadOnly Property Hosts As String() = {"host.as.the.manager.names.it"}
'       Protected Overrides ReadOnly Property BasePath As String = "/service"   ' path of the manager's server field
'       Protected Overrides ReadOnly Property DataFile As String = "xyz"        ' data/sdmx/xyz.xml
'   End Class
' Overridable bits for path quirks and formats:
'   StructurePath     prefix of structure resources below BasePath (BBK: "/metadata")
'   Route(...)        maps the path segments (after BasePath) to a reply; call MyBase.Route for the usual ones
'   FlowsReply, StructureReply, CodelistReply, DataReply: the reply bodies (IMF overrides them with 2.0 forms)
'   FlowId(flowRef)   flow id from the data path's flow reference ("AG,ID,VER" or "ID")
'   SeriesOf(flow)    the series of a flow (INSEE computes SERIES_BDM from the idbank attributes)
'   Encode(reply)     last change to every reply (e.g. gzip the body for services whose replies are gzip)
' Data file (data/sdmx/<name>.xml):
'   <sdmx agency="AG" version="1.0" prepared="2024-01-31T00:00:00">
'     <codelist id="CL_FREQ" name="Frequency"><code id="A" name="Annual"/>...</codelist>
'     <dsd id="DSD_X" name="..."><dim id="FREQ" name="Frequency" codelist="CL_FREQ"/>...</dsd>   (a dim without codelist is text)
'     <flow id="DF_X" name="..." dsd="DSD_X"/>
'     <series flow="DF_X" key="A.FR.GDP" start="2015" obs="1.5 2.1 NaN 2.4" attrs="UNIT_MULT=0;IDBANK=001"/>
'   </sdmx>
'   Periods follow the key's FREQ position: A 2015, Q or T 2015-Q1, M 2015-01 (S 2015-S1, D 2015-01-01).
Imports System.IO.Compression

''' <summary>
''' Serves SDMX 2.1 REST replies computed from one XML data file per service. SdmxDataSet.Load reads
''' the file's codelists, structures, flows and series, turning each series' obs list into periods
''' counted from its start in the frequency found at the FREQ key position. Answer strips BasePath
''' and StructurePath from the path. Route then picks a dataflow, datastructure, codelist or data
''' reply, and DataAnswer filters series by key and by period bounds. The reply builders write
''' SDMX-ML 2.1 bodies, which Encode may change last. Data loads the file on first use and keeps it
''' for later requests.
''' </summary>
Public Class SdmxCode
    Public Id, Name As String
End Class

Public Class SdmxCodelist
    Public Id, Name As String
    Public Codes As New List(Of SdmxCode)
End Class

Public Class SdmxDim
    Public Id, Name, Codelist As String
End Class

Public Class SdmxDsd
    Public Id, Name As String
    Public Dims As New List(Of SdmxDim)
End Class

Public Class SdmxFlow
    Public Id, Name, Dsd As String
End Class

Public Class SdmxSeries
    Public Flow As String
    Public Key As String()
    Public Attrs As New List(Of KeyValuePair(Of String, String))
    Public Obs As New List(Of KeyValuePair(Of String, String))   ' period -> value
End Class

Public Class SdmxDataSet
    Public Agency, Version, Prepared As String
    Public Codelists As New List(Of SdmxCodelist)
    Public Dsds As New List(Of SdmxDsd)
    Public Flows As New List(Of SdmxFlow)
    Public Series As New List(Of SdmxSeries)

    Public Shared Function Load(file As String) As SdmxDataSet
        Dim x As XElement = XDocument.Load(file).Root
        ' Prepared comes from the data file or a fixed default, so every message names the same
        ' preparation time, unlike real SDMX messages, which give the time each message was
        ' prepared.
        Dim d As New SdmxDataSet With {.Agency = x.@agency, .Version = If(x.@version, "1.0"), .Prepared = If(x.@prepared, "2024-01-31T00:00:00")}
        For Each c In x.Elements("codelist")
            Dim cl As New SdmxCodelist With {.Id = c.@id, .Name = c.@name}
            For Each k In c.Elements("code")
                cl.Codes.Add(New SdmxCode With {.Id = k.@id, .Name = k.@name})
            Next
            d.Codelists.Add(cl)
        Next
        For Each s In x.Elements("dsd")
            Dim dsd As New SdmxDsd With {.Id = s.@id, .Name = s.@name}
            For Each m In s.Elements("dim")
                dsd.Dims.Add(New SdmxDim With {.Id = m.@id, .Name = m.@name, .Codelist = m.@codelist})
            Next
            d.Dsds.Add(dsd)
        Next
        For Each f In x.Elements("flow")
            d.Flows.Add(New SdmxFlow With {.Id = f.@id, .Name = f.@name, .Dsd = f.@dsd})
        Next
        For Each s In x.Elements("series")
            Dim ser As New SdmxSeries With {.Flow = s.@flow, .Key = s.@key.Split("."c)}
            If s.@attrs IsNot Nothing Then
                For Each a In s.@attrs.Split(";"c)
                    Dim kv = a.Split("="c)
                    ser.Attrs.Add(New KeyValuePair(Of String, String)(kv(0), kv(1)))
                Next
            End If
            Dim dsd = d.DsdOf(ser.Flow)
            Dim fi = dsd.Dims.FindIndex(Function(m) m.Id.StartsWith("FREQ"))
            Dim freq = If(fi >= 0, ser.Key(fi), "A")
            Dim n = 0
            For Each v In s.@obs.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
                ser.Obs.Add(New KeyValuePair(Of String, String)(Period(s.@start, freq, n), v))
                n += 1
            Next
            d.Series.Add(ser)
        Next
        Return d
    End Function

    Public Function DsdOf(flowId As String) As SdmxDsd
        Dim f = FindFlow(flowId)
        Return If(f Is Nothing, Nothing, Dsds.Find(Function(s) s.Id = f.Dsd))
    End Function

    Public Function FindFlow(flowId As String) As SdmxFlow
        Return Flows.Find(Function(f) String.Equals(f.Id, flowId, StringComparison.OrdinalIgnoreCase))
    End Function

    ''' <summary>The n-th period after start (start written in the frequency's own form).</summary>
    Public Shared Function Period(start As String, freq As String, n As Integer) As String
        Dim y = CInt(start.Substring(0, 4))
        Select Case freq
            Case "Q", "T"   ' T: quarterly (trimestriel)
                Dim q = CInt(start.Substring(6)) - 1 + n
                Return (y + q \ 4) & "-Q" & (q Mod 4 + 1)
            Case "S"
                Dim h = CInt(start.Substring(6)) - 1 + n
                Return (y + h \ 2) & "-S" & (h Mod 2 + 1)
            Case "M"
                Dim m = CInt(start.Substring(5, 2)) - 1 + n
                Return (y + m \ 12) & "-" & (m Mod 12 + 1).ToString("00")
            Case "D"
                Return Date.ParseExact(start, "yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture).AddDays(n).ToString("yyyy-MM-dd")
            Case Else
                Return (y + n).ToString()
        End Select
    End Function

    ''' <summary>First and last day of a period written as 2015, 2015-Q2, 2015-S1, 2015-03 or 2015-03-31.</summary>
    Public Shared Sub Bounds(p As String, ByRef first As Date, ByRef last As Date)
        Dim y = CInt(p.Substring(0, 4))
        If p.Length = 4 Then
            first = New Date(y, 1, 1) : last = New Date(y, 12, 31)
        ElseIf p.Contains("Q") Then
            first = New Date(y, (CInt(p.Substring(6)) - 1) * 3 + 1, 1) : last = first.AddMonths(3).AddDays(-1)
        ElseIf p.Contains("S") Then
            first = New Date(y, (CInt(p.Substring(6)) - 1) * 6 + 1, 1) : last = first.AddMonths(6).AddDays(-1)
        ElseIf p.Length = 7 Then
            first = New Date(y, CInt(p.Substring(5, 2)), 1) : last = first.AddMonths(1).AddDays(-1)
        Else
            first = Date.ParseExact(p.Substring(0, 10), "yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture) : last = first
        End If
    End Sub
End Class

Public MustInherit Class SdmxService
    Implements IService

    Public MustOverride ReadOnly Property Hosts As String() Implements IService.Hosts
    Protected MustOverride ReadOnly Property BasePath As String
    Protected MustOverride ReadOnly Property DataFile As String
    Protected Overridable ReadOnly Property StructurePath As String = ""

    Protected Shared ReadOnly Msg As XNamespace = "http://www.sdmx.org/resources/sdmxml/schemas/v2_1/message"
    Protected Shared ReadOnly Str As XNamespace = "http://www.sdmx.org/resources/sdmxml/schemas/v2_1/structure"
    Protected Shared ReadOnly Com As XNamespace = "http://www.sdmx.org/resources/sdmxml/schemas/v2_1/common"
    Protected Shared ReadOnly Gen As XNamespace = "http://www.sdmx.org/resources/sdmxml/schemas/v2_1/data/generic"
    Protected Shared ReadOnly XmlNs As XNamespace = XNamespace.Xml

    Private mData As SdmxDataSet

    Protected ReadOnly Property Data As SdmxDataSet
        Get
            If mData Is Nothing Then mData = SdmxDataSet.Load(Path.Combine(StubServer.DataFolder, "sdmx", DataFile & ".xml"))
            Return mData
        End Get
    End Property

    ''' <summary>
    ''' Only the path and a few data parameters decide the reply. Query parameters such as
    ''' references, detail, dimensionAtObservation and updatedAfter have no effect here, and every
    ''' reply is SDMX-ML XML, unlike SDMX 2.1 REST services, which honour them and negotiate the
    ''' format.
    ''' </summary>
    Public Overridable Function Answer(host As String, path As String, query As NameValueCollection) As Reply Implements IService.Answer
        If Not path.StartsWith(BasePath & "/", StringComparison.OrdinalIgnoreCase) Then Return ErrorReply(404, 100, "No service at " & path)
        Dim rest = path.Substring(BasePath.Length)
        Dim structural = StructurePath <> "" AndAlso rest.StartsWith(StructurePath & "/", StringComparison.OrdinalIgnoreCase)
        If structural Then rest = rest.Substring(StructurePath.Length)
        Dim segs = rest.Trim("/"c).Split("/"c)
        Return Encode(Route(segs, query, structural OrElse StructurePath = "", Not structural))
    End Function

    ''' <summary>segs: the path below BasePath (and StructurePath), split on "/"; structural/data: those paths allowed here.</summary>
    Protected Overridable Function Route(segs As String(), query As NameValueCollection, structural As Boolean, dataOk As Boolean) As Reply
        Dim arg = Function(i As Integer) If(i < segs.Length, segs(i), "")
        ' The version segment (arg(3)) and any later segments are never checked, so a request for
        ' any version matches the stored structures, unlike SDMX 2.1 REST, where the version
        ' selects what is returned.
        Select Case If(structural, segs(0).ToLowerInvariant(), "")
            Case "dataflow"
                If Not AgencyFits(arg(1)) Then Return ErrorReply(404, 100, "No Results Found")
                Dim flows = Data.Flows.Where(Function(f) arg(2) = "" OrElse arg(2) = "all" OrElse String.Equals(f.Id, arg(2), StringComparison.OrdinalIgnoreCase)).ToList()
                If flows.Count = 0 Then Return ErrorReply(404, 100, "No Results Found")
                Return FlowsReply(flows)
            Case "datastructure"
                Dim dsd = Data.Dsds.Find(Function(s) s.Id = arg(2))
                If dsd Is Nothing OrElse Not AgencyFits(arg(1)) Then Return ErrorReply(404, 100, "No Results Found")
                Return StructureReply(dsd)
            Case "codelist"
                Dim cl = Data.Codelists.Find(Function(c) c.Id = arg(2))
                If cl Is Nothing OrElse Not AgencyFits(arg(1)) Then Return ErrorReply(404, 100, "No Results Found")
                Return CodelistReply(cl)
        End Select
        If dataOk AndAlso segs(0).ToLowerInvariant() = "data" AndAlso segs.Length >= 2 Then Return DataAnswer(FlowId(segs(1)), arg(2), query)
        Return ErrorReply(404, 100, "No Results Found")
    End Function

    Protected Function AgencyFits(agency As String) As Boolean
        Return agency = "" OrElse agency = "all" OrElse String.Equals(agency, Data.Agency, StringComparison.OrdinalIgnoreCase)
    End Function

    Protected Overridable Function FlowId(flowRef As String) As String
        Dim p = flowRef.Split(","c)
        Return If(p.Length >= 2, p(1), p(0))
    End Function

    Protected Overridable Function SeriesOf(flow As SdmxFlow) As List(Of SdmxSeries)
        Return Data.Series.Where(Function(s) s.Flow = flow.Id).ToList()
    End Function

    Protected Overridable Function Encode(reply As Reply) As Reply
        Return reply
    End Function

    ''' <summary>The data reply: series of the flow that fit the key, with the observations the query keeps.</summary>
    Protected Function DataAnswer(flowId As String, key As String, query As NameValueCollection) As Reply
        Dim flow = Data.FindFlow(flowId)
        If flow Is Nothing Then Return ErrorReply(404, 100, "Could not find Dataflow and/or DSD related with this data request")
        Dim dsd = Data.DsdOf(flow.Id)
        Dim parts = If(key = "" OrElse key.ToLowerInvariant() = "all", New String() {}, key.Split("."c))
        If parts.Length > dsd.Dims.Count Then Return ErrorReply(400, 140, "Syntax error: the key has " & parts.Length & " positions, the data structure " & dsd.Dims.Count)
        Dim fromDay = Date.MinValue, toDay = Date.MaxValue, d1, d2 As Date
        If query("startPeriod") IsNot Nothing Then SdmxDataSet.Bounds(query("startPeriod"), fromDay, d2)
        If query("endPeriod") IsNot Nothing Then SdmxDataSet.Bounds(query("endPeriod"), d1, toDay)
        Dim result As New List(Of SdmxSeries)
        For Each s In SeriesOf(flow)
            Dim fits = True
            For i = 0 To parts.Length - 1
                If parts(i) <> "" AndAlso parts(i) <> "*" AndAlso Not parts(i).Split("+"c).Contains(s.Key(i), StringComparer.OrdinalIgnoreCase) Then fits = False
            Next
            If Not fits Then Continue For
            Dim obs = s.Obs.Where(Function(o)
                                      SdmxDataSet.Bounds(o.Key, d1, d2)
                                      Return d1 >= fromDay AndAlso d2 <= toDay
                                  End Function).ToList()
            If query("firstNObservations") IsNot Nothing Then obs = obs.Take(CInt(query("firstNObservations"))).ToList()
            If query("lastNObservations") IsNot Nothing Then obs = obs.Skip(Math.Max(0, obs.Count - CInt(query("lastNObservations")))).ToList()
            If obs.Count = 0 AndAlso (fromDay <> Date.MinValue OrElse toDay <> Date.MaxValue) Then Continue For
            result.Add(New SdmxSeries With {.Flow = s.Flow, .Key = s.Key, .Attrs = s.Attrs, .Obs = obs})
        Next
        If result.Count = 0 Then Return ErrorReply(404, 100, "No Results Found")
        Return DataReply(flow, dsd, result)
    End Function

    ' ---- SDMX-ML 2.1 replies ----

    Protected Function Header() As XElement
        Return New XElement(Msg + "Header",
            New XElement(Msg + "ID", "IREF" & Math.Abs(Data.Prepared.GetHashCode())),
            New XElement(Msg + "Test", "false"),
            New XElement(Msg + "Prepared", Data.Prepared),
            New XElement(Msg + "Sender", New XAttribute("id", Data.Agency)))
    End Function

    Protected Shared Function Name(text As String) As XElement
        Return New XElement(Com + "Name", New XAttribute(XmlNs + "lang", "en"), text)
    End Function

    Protected Function Urn(cls As String, id As String) As String
        Return "urn:sdmx:org.sdmx.infomodel." & cls & "=" & Data.Agency & ":" & id & "(" & Data.Version & ")"
    End Function

    Protected Function Ref(id As String, cls As String, pkg As String, Optional parent As String = Nothing) As XElement
        Dim r As New XElement("Ref", New XAttribute("id", id))
        If parent IsNot Nothing Then r.Add(New XAttribute("maintainableParentID", parent), New XAttribute("maintainableParentVersion", Data.Version))
        If parent Is Nothing Then r.Add(New XAttribute("version", Data.Version))
        r.Add(New XAttribute("agencyID", Data.Agency), New XAttribute("package", pkg), New XAttribute("class", cls))
        Return r
    End Function

    Protected Function StructureMessage(ParamArray parts As Object()) As Reply
        Dim doc As New XDocument(New XElement(Msg + "Structure",
            New XAttribute(XNamespace.Xmlns + "message", Msg), New XAttribute(XNamespace.Xmlns + "structure", Str),
            New XAttribute(XNamespace.Xmlns + "common", Com), Header(), New XElement(Msg + "Structures", parts)))
        Return Xml(200, doc)
    End Function

    Protected Shared Function Xml(status As Integer, doc As XDocument) As Reply
        Using ms As New MemoryStream()
            Using w = System.Xml.XmlWriter.Create(ms, New System.Xml.XmlWriterSettings With {.Encoding = New UTF8Encoding(False), .Indent = True})
                doc.Save(w)
            End Using
            Return New Reply(status, "application/xml", ms.ToArray())
        End Using
    End Function

    Protected Overridable Function FlowsReply(flows As List(Of SdmxFlow)) As Reply
        Return StructureMessage(New XElement(Str + "Dataflows", flows.Select(Function(f) New XElement(Str + "Dataflow",
            New XAttribute("id", f.Id), New XAttribute("urn", Urn("datastructure.Dataflow", f.Id)), New XAttribute("agencyID", Data.Agency),
            New XAttribute("version", Data.Version), New XAttribute("isFinal", "true"), Name(f.Name),
            New XElement(Str + "Structure", Ref(f.Dsd, "DataStructure", "datastructure"))))))
    End Function

    Protected Function CodelistElement(cl As SdmxCodelist) As XElement
        Return New XElement(Str + "Codelist", New XAttribute("id", cl.Id), New XAttribute("urn", Urn("codelist.Codelist", cl.Id)),
            New XAttribute("agencyID", Data.Agency), New XAttribute("version", Data.Version), New XAttribute("isFinal", "true"), Name(cl.Name),
            cl.Codes.Select(Function(c) New XElement(Str + "Code", New XAttribute("id", c.Id),
                New XAttribute("urn", Urn("codelist.Code", cl.Id) & "." & c.Id), Name(c.Name))))
    End Function

    Protected Overridable Function CodelistReply(cl As SdmxCodelist) As Reply
        Return StructureMessage(New XElement(Str + "Codelists", CodelistElement(cl)))
    End Function

    ''' <summary>The data structure with its codelists and concepts (references=children).</summary>
    Protected Overridable Function StructureReply(dsd As SdmxDsd) As Reply
        ' Codelists and concepts are always included, as references=children would give, whatever
        ' the references parameter says; in SDMX 2.1 REST the default is references=none.
        Dim cs = "CS_" & dsd.Id
        Dim concepts = dsd.Dims.Select(Function(m) New KeyValuePair(Of String, String)(m.Id, m.Name)).ToList()
        concepts.Add(New KeyValuePair(Of String, String)("TIME_PERIOD", "Time period"))
        concepts.Add(New KeyValuePair(Of String, String)("OBS_VALUE", "Observation value"))
        Dim pos = 0
        Return StructureMessage(
            New XElement(Str + "Codelists", dsd.Dims.Where(Function(m) m.Codelist IsNot Nothing).Select(Function(m) CodelistElement(Data.Codelists.Find(Function(c) c.Id = m.Codelist)))),
            New XElement(Str + "Concepts", New XElement(Str + "ConceptScheme", New XAttribute("id", cs), New XAttribute("urn", Urn("conceptscheme.ConceptScheme", cs)),
                New XAttribute("isExternalReference", "false"), New XAttribute("agencyID", Data.Agency), New XAttribute("version", Data.Version), Name("Concepts of " & dsd.Name),
                concepts.Select(Function(c) New XElement(Str + "Concept", New XAttribute("id", c.Key), New XAttribute("urn", Urn("conceptscheme.Concept", cs) & "." & c.Key), Name(c.Value))))),
            New XElement(Str + "DataStructures", New XElement(Str + "DataStructure", New XAttribute("id", dsd.Id),
                New XAttribute("urn", Urn("datastructure.DataStructure", dsd.Id)), New XAttribute("agencyID", Data.Agency), New XAttribute("version", Data.Version), Name(dsd.Name),
                New XElement(Str + "DataStructureComponents",
                    New XElement(Str + "DimensionList", New XAttribute("id", "DimensionDescriptor"),
                        dsd.Dims.Select(Function(m)
                                            pos += 1
                                            Return New XElement(Str + "Dimension", New XAttribute("id", m.Id), New XAttribute("position", pos),
                                                New XElement(Str + "ConceptIdentity", Ref(m.Id, "Concept", "conceptscheme", cs)),
                                                New XElement(Str + "LocalRepresentation", If(m.Codelist Is Nothing, New XElement(Str + "TextFormat", New XAttribute("textType", "String")),
                                                    New XElement(Str + "Enumeration", Ref(m.Codelist, "Codelist", "codelist")))))
                                        End Function),
                        New XElement(Str + "TimeDimension", New XAttribute("id", "TIME_PERIOD"), New XAttribute("position", dsd.Dims.Count + 1),
                            New XElement(Str + "ConceptIdentity", Ref("TIME_PERIOD", "Concept", "conceptscheme", cs)))),
                    New XElement(Str + "MeasureList", New XAttribute("id", "MeasureDescriptor"),
                        New XElement(Str + "PrimaryMeasure", New XAttribute("id", "OBS_VALUE"),
                            New XElement(Str + "ConceptIdentity", Ref("OBS_VALUE", "Concept", "conceptscheme", cs))))))))
    End Function

    ''' <summary>SDMX-ML 2.1 GenericData, one observation dimension: TIME_PERIOD.</summary>
    Protected Overridable Function DataReply(flow As SdmxFlow, dsd As SdmxDsd, series As List(Of SdmxSeries)) As Reply
        ' dimensionAtObservation is always TIME_PERIOD and detail is ignored, so every series
        ' carries its full key, attributes and observations, whereas SDMX 2.1 REST lets the
        ' request pick another observation dimension or series keys only.
        Dim head = Header()
        head.Add(New XElement(Msg + "Structure", New XAttribute("structureID", dsd.Id), New XAttribute("dimensionAtObservation", "TIME_PERIOD"),
            New XElement(Com + "Structure", Ref(dsd.Id, "DataStructure", "datastructure"))))
        Dim doc As New XDocument(New XElement(Msg + "GenericData",
            New XAttribute(XNamespace.Xmlns + "message", Msg), New XAttribute(XNamespace.Xmlns + "generic", Gen), New XAttribute(XNamespace.Xmlns + "common", Com),
            head,
            New XElement(Msg + "DataSet", New XAttribute("structureRef", dsd.Id), New XAttribute("action", "Information"),
                series.Select(Function(s) New XElement(Gen + "Series",
                    New XElement(Gen + "SeriesKey", dsd.Dims.Select(Function(m, i) New XElement(Gen + "Value", New XAttribute("id", m.Id), New XAttribute("value", s.Key(i))))),
                    If(s.Attrs.Count = 0, Nothing, New XElement(Gen + "Attributes", s.Attrs.Select(Function(a) New XElement(Gen + "Value", New XAttribute("id", a.Key), New XAttribute("value", a.Value))))),
                    s.Obs.Select(Function(o) New XElement(Gen + "Obs", New XElement(Gen + "ObsDimension", New XAttribute("value", o.Key)),
                        New XElement(Gen + "ObsValue", New XAttribute("value", o.Value)))))))))
        Return Xml(200, doc)
    End Function

    ''' <summary>An SDMX-ML 2.1 Error message (code 100 no results, 140 syntax error) with its HTTP status.</summary>
    Protected Overridable Function ErrorReply(status As Integer, code As Integer, text As String) As Reply
        Return Xml(status, New XDocument(New XElement(Msg + "Error", New XAttribute(XNamespace.Xmlns + "message", Msg), New XAttribute(XNamespace.Xmlns + "common", Com),
            New XElement(Msg + "ErrorMessage", New XAttribute("code", code), New XElement(Com + "Text", New XAttribute(XmlNs + "lang", "en"), text)))))
    End Function

    ''' <summary>For services whose bodies are gzip: Encode can return Gzip(reply), labelled Content-Encoding: gzip.</summary>
    Protected Shared Function Gzip(reply As Reply) As Reply
        Using ms As New MemoryStream()
            Using gz As New GZipStream(ms, CompressionMode.Compress)
                gz.Write(reply.Body, 0, reply.Body.Length)
            End Using
            Return New Reply(reply.Status, reply.ContentType, ms.ToArray()) With {.ContentEncoding = "gzip"}
        End Using
    End Function
End Class
