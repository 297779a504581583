' Provides the SDMX queries for the agency tagged "Eurostat". The dataset list comes from a fixed
' table-of-contents address rather than from the base URL. Data requests are built from the base
' URL as {baseUrl}/data/{datasetId}[/{seriesKey}]. All network access and caching go through
' SDMXDownloader under the agency name "Eurostat".
Imports System.Xml.Linq
Imports System.Runtime.InteropServices
Imports System.Threading

Public Class EurostatRepository
  Implements ISdmxRepository

  Private baseUrl As String
  ''' <summary>
  ''' This address does not depend on the constructor argument, so changing the base URL does not
  ''' move the catalogue request.
  ''' </summary>
  Private tocURL As String = "https://ec.europa.eu/eurostat/api/dissemination/catalogue/toc/xml"

  Public Sub New(apiBaseUrl As String)
    Me.baseUrl = apiBaseUrl
  End Sub

  Public Function GetDatasetList() As Object Implements ISdmxRepository.GetDatasetList
    Dim tocXMLTree As XDocument = New XDocument
    Dim content As String = SDMXDownloader.DownloadContent(tocURL, "Eurostat", SDMXResourceType.Dataflow)

    ' An empty string means the cache lookup and download both produced nothing, and the method
    ' then returns an XDocument without a root.
    If (content.Length > 0) Then
      tocXMLTree = XDocument.Parse(content)
    End If

    Return tocXMLTree
  End Function

  Public Function GetDSD(dsdId As String, Optional agencyId As String = "") As Object Implements ISdmxRepository.GetDSD
    Throw New NotImplementedException()
  End Function

  Public Function GetCodeList(dimensionId As String, Optional agencyId As String = "") As Object Implements ISdmxRepository.GetCodeList
    Throw New NotImplementedException()
  End Function

  Public Function GetConstraints(datasetId As String, Optional agencyId As String = "") As Object Implements ISdmxRepository.GetConstraints
    Throw New NotImplementedException()
  End Function

  Public Function GetDatasetContent(datasetId As String, seriesKey As String) As Object Implements ISdmxRepository.GetDatasetContent
    Dim url As String = $"{baseUrl}/data/{datasetId}"

    If seriesKey <> "" Then
      url = $"{url}/{seriesKey}"
    End If

    ' Data is requested compressed. The "gzip" content type passed below makes DownloadContent
    ' decompress the stream even when the response carries no Content-Encoding header.
    url &= "?compressed=true"

    Dim objectReturned As String = SDMXDownloader.DownloadContent(url, "Eurostat", SDMXResourceType.Dataset, "gzip")
    Return objectReturned
  End Function

  Public Function GetDatasetFile(datasetId As String, seriesKey As String, Optional ByRef cancellationToken As CancellationToken = Nothing) As String Implements ISdmxRepository.GetDatasetFile
    Dim url As String = $"{baseUrl}/data/{datasetId}"

    If seriesKey <> "" Then
      url = $"{url}/{seriesKey}"
    End If

    url &= "?compressed=true"

    ' Returns the path of the cached file, or an empty string when the download fails. A cancelled
    ' token raises TaskCanceledException after the partial file has been deleted.
    Dim objectReturned As String = SDMXDownloader.DownloadFile(url, "Eurostat", SDMXResourceType.Dataset, "", Nothing, cancellationToken)
    Return objectReturned
  End Function

  Public Function GetCategorisation() As Object Implements ISdmxRepository.GetCategorisation
    Throw New NotImplementedException()
  End Function

  Public Function GetCategorySchemes() As Object Implements ISdmxRepository.GetCategorySchemes
    Throw New NotImplementedException()
  End Function

  Public Function GetSingleSeries(datasetId As String, seriesKey As String) As String Implements ISdmxRepository.GetSingleSeries
    Throw New NotImplementedException()
  End Function
End Class
