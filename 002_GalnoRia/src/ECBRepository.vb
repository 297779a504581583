' Fetches SDMX structure listings and dataset data for the agency tagged "ECB". Each method builds
' its request URL from the base URL given to the constructor and hands it to SDMXDownloader. The
' three structure queries parse the downloaded text into an XDocument. The two data queries return
' either the raw text or the path of a cached file. SDMXDownloader answers from FileStorageCache
' first, so a repeated call for the same URL need not reach the network.
Imports System.Xml.Linq
Imports System.Runtime.InteropServices
Imports System.Threading

Public Class ECBRepository
  Implements ISdmxRepository

  Private baseUrl As String

  Public Sub New(apiBaseUrl As String)
    Me.baseUrl = apiBaseUrl
  End Sub

  Public Function GetDatasetList() As Object Implements ISdmxRepository.GetDatasetList
    ' The downloader returns an empty string on any failure, so a failure yields this new
    ' XDocument with no root rather than an exception.
    Dim url As String = $"{baseUrl}/dataflow"
    Dim objectReturned As XDocument = New XDocument
    Dim content As String = SDMXDownloader.DownloadContent(url, "ECB", SDMXResourceType.Dataflow)

    If (content.Length > 0) Then
      objectReturned = XDocument.Parse(content)
    End If

    Return objectReturned
  End Function

  Public Function GetCategorisation() As Object Implements ISdmxRepository.GetCategorisation
    Dim url As String = $"{baseUrl}/categorisation"
    Dim objectReturned As XDocument = New XDocument
    Dim content As String = SDMXDownloader.DownloadContent(url, "ECB", SDMXResourceType.Categorisation)

    If (content.Length > 0) Then
      objectReturned = XDocument.Parse(content)
    End If

    Return objectReturned
  End Function

  Public Function GetCategorySchemes() As Object Implements ISdmxRepository.GetCategorySchemes
    Dim url As String = $"{baseUrl}/categoryscheme"
    Dim objectReturned As XDocument = New XDocument
    Dim content As String = SDMXDownloader.DownloadContent(url, "ECB", SDMXResourceType.CategoryScheme)

    If (content.Length > 0) Then
      objectReturned = XDocument.Parse(content)
    End If

    Return objectReturned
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

  Public Function GetDatasetFile(
                                 datasetId As String,
                                 seriesKey As String,
                                 Optional ByRef cancellationToken As CancellationToken = Nothing
                                ) As String Implements ISdmxRepository.GetDatasetFile
    ' An empty seriesKey requests the whole dataflow: dataset "X" gives {baseUrl}/data/X, while a
    ' non-empty key appends one more path segment, as in {baseUrl}/data/X/{seriesKey}.
    Dim url As String = $"{baseUrl}/data/{datasetId}"

    If seriesKey <> "" Then
      url = $"{url}/{seriesKey}"
    End If

    ' The SDMX REST parameter firstNObservations=1 limits each series to a single observation,
    ' which keeps the response small.
    url &= "?firstNObservations=1"

    Dim objectReturned As String = SDMXDownloader.DownloadFile(url, "ECB", SDMXResourceType.Dataset, "", Nothing, cancellationToken)
    Return objectReturned
  End Function

  Public Function GetDatasetContent(datasetId As String, seriesKey As String) As Object Implements ISdmxRepository.GetDatasetContent
    Dim url As String = $"{baseUrl}/data/{datasetId}"

    If seriesKey <> "" Then
      url = $"{url}/{seriesKey}"
    End If

    url &= "?firstNObservations=1"

    ' Unlike the structure methods, this method returns the text unparsed, and the text is empty
    ' when the download fails.
    Dim objectReturned As String = SDMXDownloader.DownloadContent(url, "ECB", SDMXResourceType.Dataset)
    Return objectReturned
  End Function

  Public Function GetSingleSeries(datasetId As String, seriesKey As String) As String Implements ISdmxRepository.GetSingleSeries
    Throw New NotImplementedException()
  End Function
End Class
