' Implements the SDMX repository contract over the GetKeyFamily, GetDataStructure and GetData
' paths under the base URL given at construction. Each method builds its URL and passes it to
' SDMXDownloader with the "OECD" agency and a resource type. The dataset list is parsed into an
' XDocument. The structure definition is returned as the raw downloaded text. Data calls return
' the string that DownloadFile yields. Categorisation, category schemes, code lists, constraints
' and in-memory dataset content throw NotImplementedException.
Imports System.Xml.Linq
Imports System.Threading


Public Class OECDLegacyRepository
	Implements ISdmxRepository

	Private baseUrl As String

	Sub New(apiBaseUrl As String)
		baseUrl = apiBaseUrl
	End Sub

	Public Function GetDatasetList() As Object Implements ISdmxRepository.GetDatasetList
		Dim url As String = $"{baseUrl}/GetKeyFamily/all"
		Dim xdoc As New XDocument
		' An empty response leaves xdoc as the rootless XDocument created above, so callers get an
		' empty document instead of the XmlException that parsing empty text would raise.
		Dim json As String = SDMXDownloader.DownloadContent(url, "OECD", SDMXResourceType.Dataflow, "gzip")
		If json.Length > 0 Then
			xdoc = XDocument.Parse(json)
		End If

		Return xdoc
	End Function

	Public Function GetCategorisation() As Object Implements ISdmxRepository.GetCategorisation
		Throw New NotImplementedException()
	End Function
	Public Function GetCategorySchemes() As Object Implements ISdmxRepository.GetCategorySchemes
		Throw New NotImplementedException()
	End Function


	Public Function GetDSD(dsdId As String, Optional agencyId As String = "") As Object Implements ISdmxRepository.GetDSD
		Dim url As String = $"{baseUrl}/GetDataStructure/{dsdId}"
		Return SDMXDownloader.DownloadContent(url, "OECD", SDMXResourceType.DSD, "gzip")

	End Function

	Public Function GetCodeList(dimensionId As String, Optional agencyId As String = "") As Object Implements ISdmxRepository.GetCodeList
		Throw New NotImplementedException()
	End Function

	Public Function GetConstraints(datasetId As String, Optional agencyId As String = "") As Object Implements ISdmxRepository.GetConstraints
		Throw New NotImplementedException()
	End Function

	Public Function GetDatasetContent(datasetId As String, seriesKey As String) As Object Implements ISdmxRepository.GetDatasetContent
		Throw New NotImplementedException()
	End Function

	Public Function GetDatasetFile(datasetId As String, seriesKey As String, Optional ByRef cancellationToken As CancellationToken = Nothing) As String Implements ISdmxRepository.GetDatasetFile
		Dim url As String
		url = $"{baseUrl}/GetData/{datasetId}"

		' An empty seriesKey skips its segment. Dataset X with key A.B gives
		' .../GetData/X/A.B/all, and with no key gives .../GetData/X/all.
		If seriesKey <> "" Then url = $"{url}/{seriesKey}"
		url = $"{url}/all"
		Dim file As String = SDMXDownloader.DownloadFile(url, "OECD", SDMXResourceType.Dataset, , , cancellationToken)
		Return file
	End Function

	Public Function GetSingleSeries(datasetId As String, seriesKey As String) As String Implements ISdmxRepository.GetSingleSeries
		Dim url As String
		' Unlike GetDatasetFile, the key segment is always inserted and no /all suffix is added,
		' so an empty key leaves a trailing slash.
		url = $"{baseUrl}/GetData/{datasetId}/{seriesKey}"
		Dim file As String = SDMXDownloader.DownloadFile(url, "OECD", SDMXResourceType.Dataset)
		Return file
	End Function
End Class
