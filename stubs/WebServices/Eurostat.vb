' Stands in for Eurostat's SDMX 2.1 dissemination API (https://ec.europa.eu/eurostat/api/dissemination/sdmx/2.1)
' and its catalogue's table of contents (.../catalogue/toc/xml), as 002_GalnoRia's Eurostat manager, parser,
' EurostatRepository and EurostatService call them, from data/sdmx/eurostat.xml: /dataflow/ESTAT/all/latest,
' /datastructure/ESTAT/{dsd} and /data/{flow}[/{key}] (SdmxService; ids in any case, as the tree gives the codes in
' lower case), gzip as the parser and DownloadFile read them (the manager asks compressed=true); the table of
' contents is plain XML: a branch per category scheme and category, a leaf per dataset (code in lower case).
Public Class EurostatSdmx
    Inherits SdmxTreeService
    Public Overrides ReadOnly Property Hosts As String() = {"ec.europa.eu"}
    Protected Overrides ReadOnly Property BasePath As String = "/eurostat/api/dissemination/sdmx/2.1"
    Protected Overrides ReadOnly Property DataFile As String = "eurostat"

    Private Shared ReadOnly Nt As XNamespace = "urn:eu.europa.ec.eurostat.navtree"

    Public Overrides Function Answer(host As String, path As String, query As NameValueCollection) As Reply
        If path.Equals("/eurostat/api/dissemination/catalogue/toc/xml", StringComparison.OrdinalIgnoreCase) Then Return TocReply()
        Return MyBase.Answer(host, path, query)
    End Function

    Protected Overrides Function Route(segs As String(), query As NameValueCollection, structural As Boolean, dataOk As Boolean) As Reply
        If segs.Length > 2 AndAlso segs(0).ToLowerInvariant() = "datastructure" Then segs(2) = segs(2).ToUpperInvariant()
        Return MyBase.Route(segs, query, structural, dataOk)
    End Function

    Protected Overrides Function Encode(reply As Reply) As Reply
        Return Gzip(reply)
    End Function

    Private Function TocReply() As Reply
        Return Xml(200, New XDocument(New XElement(Nt + "tree", New XAttribute(XNamespace.Xmlns + "nt", Nt), New XAttribute("creationDate", Data.Prepared),
            Schemes.Select(AddressOf Branch))))
    End Function

    Private Function Branch(c As SdmxCategory) As XElement
        Return New XElement(Nt + "branch", New XElement(Nt + "title", New XAttribute("language", "en"), c.Name), New XElement(Nt + "code", c.Id),
            New XElement(Nt + "children", c.Children.Select(AddressOf Branch), c.Flows.Select(AddressOf Leaf)))
    End Function

    Private Function Leaf(flowId As String) As XElement
        Dim first, last As Date
        FlowSpan(flowId, first, last)
        Return New XElement(Nt + "leaf", New XAttribute("type", "dataset"), New XElement(Nt + "title", New XAttribute("language", "en"), Data.FindFlow(flowId).Name),
            New XElement(Nt + "code", flowId.ToLowerInvariant()), New XElement(Nt + "lastUpdate", Data.Prepared.Substring(0, 10)),
            New XElement(Nt + "dataStart", first.Year), New XElement(Nt + "dataEnd", last.Year))
    End Function
End Class
