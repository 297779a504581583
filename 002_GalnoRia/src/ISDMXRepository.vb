' Declares fetches of SDMX resources by id, mostly returned as untyped Object; only the file and
' single-series fetches return String.
Imports System.Threading

Public Interface ISdmxRepository

    Function GetDatasetList() As Object

    Function GetCategorisation() As Object

    Function GetCategorySchemes() As Object

    Function GetDSD(ByVal dsdId As String, Optional ByVal agencyId As String = "") As Object

    Function GetCodeList(ByVal codeListId As String, Optional ByVal agencyId As String = "") As Object

    Function GetConstraints(ByVal datasetId As String, Optional ByVal agencyId As String = "") As Object

    Function GetDatasetContent(ByVal datasetId As String, ByVal seriesKey As String) As Object

    ''' <summary>
    ''' When the ByRef token is omitted it defaults to CancellationToken.None, which never signals
    ''' cancellation.
    ''' </summary>
    Function GetDatasetFile(ByVal datasetId As String, ByVal seriesKey As String, Optional ByRef cancellationToken As CancellationToken = Nothing) As String

    Function GetSingleSeries(ByVal datasetId As String, ByVal seriesKey As String) As String

End Interface
