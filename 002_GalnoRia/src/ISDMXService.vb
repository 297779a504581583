' Service contract returning a Windows Forms dataset tree and, per dataset, a Hashtable of series.
Imports System.Threading
Imports System.Windows.Forms

Public Interface ISDMXService

    Function GetAllDatasetsTree() As System.Windows.Forms.TreeNode

    Function GetDataBrowserUrl() As String

    ''' <summary>
    ''' dsdContent and errorMsg are ByRef, so they return extra outputs beside the Hashtable.
    ''' </summary>
    Function GetDatasetSeries(ByVal datasetId As String, ByRef dsdContent As String, Optional ByVal seriesFilter As String = "", Optional ByRef errorMsg As String = "", Optional ByRef cancellationToken As CancellationToken = Nothing) As Hashtable

    Function GetDSD(ByVal dsdId As String, Optional ByVal agencyId As String = "") As Object

    Sub EmptyFileCache()
End Interface
