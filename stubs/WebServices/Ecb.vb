' Stands in for the ECB SDMX 2.1 REST service (https://data-api.ecb.europa.eu/service) as 002_GalnoRia's ECB
' manager, parser and ECBRepository call it: /dataflow, /datastructure/ECB/{dsd}, /data/{flow}[/{key}] (SdmxService)
' and the browser's /categorisation and /categoryscheme (SdmxTreeService), SDMX-ML from data/sdmx/ecb.xml. Every reply
' body is gzip, labelled Content-Encoding: gzip, as ECB compresses its replies to callers that accept gzip (all do).
Public Class EcbSdmx
    Inherits SdmxTreeService
    Public Overrides ReadOnly Property Hosts As String() = {"data-api.ecb.europa.eu"}
    Protected Overrides ReadOnly Property BasePath As String = "/service"
    Protected Overrides ReadOnly Property DataFile As String = "ecb"

    Protected Overrides Function Route(segs As String(), query As NameValueCollection, structural As Boolean, dataOk As Boolean) As Reply
        Select Case segs(0).ToLowerInvariant()
            Case "categorisation" : Return CategorisationReply()
            Case "categoryscheme" : Return CategorySchemeReply()
        End Select
        Return MyBase.Route(segs, query, structural, dataOk)
    End Function

    Protected Overrides Function Encode(reply As Reply) As Reply
        Return Gzip(reply)
    End Function
End Class
