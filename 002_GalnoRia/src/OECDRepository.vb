' Implements the SDMX repository contract against the dataflow, categorisation, categoryscheme,
' datastructure, codelist, contentconstraint and data paths under the base URL. Every download
' goes through SDMXDownloader tagged with the "OECD" agency. The dataset list, categorisation,
' category schemes and constraints are parsed into an XDocument, and an empty document comes back
' when the download yields no text. Structure and code-list calls return the raw downloaded text,
' and data calls return DownloadFile's string. Only GetDatasetContent throws
' NotImplementedException.
Imports System.Xml.Linq
Imports System.Threading

Public Class OECDRepository
	Implements ISdmxRepository

	Private baseUrl As String

	Sub New(apiBaseUrl As String)
		baseUrl = apiBaseUrl
	End Sub

	Public Function GetDatasetList() As Object Implements ISdmxRepository.GetDatasetList
		Dim url As String = $"{baseUrl}/dataflow"
		Dim xdoc As New XDocument
		Dim content As String = SDMXDownloader.DownloadContent(url, "OECD", SDMXResourceType.Dataflow, "gzip")
		If content.Length > 0 Then
			xdoc = XDocument.Parse(content)
		End If
		Return xdoc
	End Function

	Public Function GetCategorisation() As Object Implements ISdmxRepository.GetCategorisation
		Dim url As String = $"{baseUrl}/categorisation"
		Dim xdoc As New XDocument
		Dim content As String = SDMXDownloader.DownloadContent(url, "OECD", SDMXResourceType.Categorisation, "gzip")
		If content.Length > 0 Then
			xdoc = XDocument.Parse(content)
		End If
		Return xdoc
	End Function

	Public Function GetCategorySchemes() As Object Implements ISdmxRepository.GetCategorySchemes
		Dim url As String = $"{baseUrl}/categoryscheme"
		Dim xdoc As New XDocument
		Dim content As String = SDMXDownloader.DownloadContent(url, "OECD", SDMXResourceType.CategoryScheme, "gzip")
		If content.Length > 0 Then
			xdoc = XDocument.Parse(content)
		End If
		Return xdoc
	End Function

	Public Function GetDSD(dsdId As String, Optional agencyId As String = "") As Object Implements ISdmxRepository.GetDSD
		' The agency segment precedes the id. With the default empty agencyId the path has an
		' empty segment, as in .../datastructure//DSD_X.
		Dim url As String = $"{baseUrl}/datastructure/{agencyId}/{dsdId}"
		Return SDMXDownloader.DownloadContent(url, "OECD", SDMXResourceType.DSD, "gzip")
	End Function

	Public Function GetCodeList(codeListId As String, Optional agencyId As String = "") As Object Implements ISdmxRepository.GetCodeList
		' Built the same way as the DSD path, with the agency before the code-list id.
		Dim url As String = $"{baseUrl}/codelist/{agencyId}/{codeListId}"
		Return SDMXDownloader.DownloadContent(url, "OECD", SDMXResourceType.CodeList, "gzip")
	End Function

	Public Function GetConstraints(datasetId As String, Optional agencyId As String = "") As Object Implements ISdmxRepository.GetConstraints
		' The constraint id is derived by prefixing CR_A_ to the dataset id. Dataset DF_X under
		' agency A gives .../contentconstraint/A/CR_A_DF_X.
		Dim urlConstraint As String = $"{baseUrl}/contentconstraint/{agencyId}/CR_A_{datasetId}"
		Dim content As String = SDMXDownloader.DownloadContent(urlConstraint, "OECD", SDMXResourceType.Constraints, "gzip")
		Dim xdoc As New XDocument
		' Same empty-response rule as the list calls: no text means an empty XDocument rather than
		' a parse error.
		If content.Length > 0 Then xdoc = XDocument.Parse(content)
		Return xdoc
	End Function

	Public Function GetDatasetContent(datasetId As String, seriesKey As String) As Object Implements ISdmxRepository.GetDatasetContent
		Throw New NotImplementedException()
	End Function

	Public Function GetDatasetFile(datasetId As String, seriesKey As String, Optional ByRef cancellationToken As CancellationToken = Nothing) As String Implements ISdmxRepository.GetDatasetFile
		Dim url As String
		url = $"{baseUrl}/data/{datasetId}"
		If seriesKey <> "" Then url = $"{url}/{seriesKey}"
		' The standard SDMX firstNObservations=1 query asks for at most one observation per
		' series, which keeps this download small. GetSingleSeries sends no such limit.
		url = $"{url}?firstNObservations=1"
		Dim file As String = SDMXDownloader.DownloadFile(url, "OECD", SDMXResourceType.Dataset, , , cancellationToken)
		Return file
	End Function

	Public Function GetSingleSeries(datasetId As String, seriesKey As String) As String Implements ISdmxRepository.GetSingleSeries
		Dim url As String
		url = $"{baseUrl}/data/{datasetId}/{seriesKey}"
		Dim file As String = SDMXDownloader.DownloadFile(url, "OECD", SDMXResourceType.Dataset)
		Return file
	End Function

End Class
