' Implements the SDMX repository contract for a service whose listings come from
' rest/getAllCubesList and rest/getCodeSets, while structure and data come from sdmx/statcan paths
' under the base URL. Every download is tagged with the agency name fixed in the constructor.
' Results are returned as the downloader gives them, with no XML parsing here. An empty or null id
' returns early without any request. Constraints and in-memory dataset content throw
' NotImplementedException.
Imports System.Threading

Public Class StatCanadaRepository
    Implements ISdmxRepository

    Private baseURL As String
    ''' <summary>
    ''' Set once in the constructor and passed to every SDMXDownloader call as the agency tag.
    ''' </summary>
    Private agencyName As String

    Sub New(baseURL As String)
        Me.baseURL = baseURL
        Me.agencyName = "StatCan"
    End Sub

    Public Function GetDatasetList() As Object Implements ISdmxRepository.GetDatasetList

        Return SDMXDownloader.DownloadContent($"{baseURL}/rest/getAllCubesList", agencyName, SDMXResourceType.Dataflow, "gzip")

    End Function

    Public Function GetCategorisation() As Object Implements ISdmxRepository.GetCategorisation
        ' Categorisation and category schemes both resolve to the same code-set download.
        Return GetCategorySchemes()
    End Function

    Public Function GetCategorySchemes() As Object Implements ISdmxRepository.GetCategorySchemes
        Return SDMXDownloader.DownloadContent($"{baseURL}/rest/getCodeSets", agencyName, SDMXResourceType.CategoryScheme, "gzip")
    End Function

    Public Function GetDSD(dsdId As String, Optional agencyId As String = "") As Object Implements ISdmxRepository.GetDSD
        Dim url As String = $"{baseURL}/sdmx/statcan/rest/structure"
        ' An empty or null id returns an empty string without a request. GetCodeList returns
        ' Nothing in the same case, so callers must handle both.
        If String.IsNullOrEmpty(dsdId) Then Return ""
        url = $"{url}/{dsdId}"

        ' Only this call sends explicit options: an SDMX 2.1 structure XML Accept header,
        ' redirects allowed, and gzip/deflate in AcceptEncoding. The separate encoding argument is
        ' left empty.
        Dim opt = New DownloadOptions() With {
            .Accept = "application/vnd.sdmx.structure+xml;version=2.1",
            .KeepAlive = False,
            .AllowAutoRedirect = True,
            .UserAgent = "EViews",
            .AcceptEncoding = "gzip, deflate"
        }
        Dim content As String = SDMXDownloader.DownloadContent(url, agencyName, SDMXResourceType.DSD, "", opt)
        Return content
    End Function


    Public Function GetCodeList(dimensionId As String, Optional agencyId As String = "") As Object Implements ISdmxRepository.GetCodeList
        Dim url As String = $"{baseURL}/sdmx/statcan/rest/structure"
        If String.IsNullOrEmpty(dimensionId) Then Return Nothing
        ' A code list is fetched as a whole structure named Data_Structure_ plus the id, under the
        ' DSD resource type. Id 123 gives .../structure/Data_Structure_123.
        url = $"{url}/Data_Structure_{dimensionId}"
        Return SDMXDownloader.DownloadContent(url, agencyName, SDMXResourceType.DSD, "")
    End Function

    Public Function GetConstraints(datasetId As String, Optional agencyId As String = "") As Object Implements ISdmxRepository.GetConstraints
        Throw New NotImplementedException()
    End Function

    Public Function GetDatasetContent(datasetId As String, seriesKey As String) As Object Implements ISdmxRepository.GetDatasetContent
        Throw New NotImplementedException()
    End Function

    Public Function GetDatasetFile(datasetId As String, seriesKey As String, Optional ByRef cancellationToken As CancellationToken = Nothing) As String Implements ISdmxRepository.GetDatasetFile
        Dim url As String = $"{baseURL}/sdmx/statcan/v1/rest/data"
        If String.IsNullOrEmpty(datasetId) Then Return ""
        ' The key segment is always inserted, so an empty seriesKey yields
        ' .../data/X/?firstNObservations=1. The query limits each series to one observation, while
        ' GetSingleSeries fetches without the limit.
        url = $"{url}/{datasetId}/{seriesKey}?firstNObservations=1"
        Return SDMXDownloader.DownloadFile(url, agencyName, SDMXResourceType.Dataset, , , cancellationToken)
    End Function

    Public Function GetSingleSeries(datasetId As String, seriesKey As String) As String Implements ISdmxRepository.GetSingleSeries
        Dim url As String = $"{baseURL}/sdmx/statcan/v1/rest/data"
        If String.IsNullOrEmpty(datasetId) Then Return ""
        url = $"{url}/{datasetId}/{seriesKey}"
        Return SDMXDownloader.DownloadFile(url, agencyName, SDMXResourceType.Dataset)
    End Function

End Class
