' Builds the dataset tree from a single hierarchical list document and reads one dataset's series
' into a Hashtable. PopulateTreeView recurses through branch elements, each becoming a node that
' holds its "children" content. Leaf elements become nodes tagged with a Dataflow whose Id and
' DSDId are both the leaf's code and whose agency is "ESTAT". GetDatasetSeries follows the same
' steps as the other ISDMXService. It passes "m:GenericData" instead, and on a GZip header failure
' it deletes the cached file and raises a retry message.
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Threading
Imports System.Xml
Imports EViewsEdxNet

Public Class EurostatService
    Implements ISDMXService


    ''' <summary>
    ''' GetDataBrowserUrl appends a fixed path to this base.
    ''' </summary>
    Dim dataBrowserBaseURL As String = "https://ec.europa.eu/eurostat/databrowser"

    ''' <summary>
    ''' Set once by the constructor; the source of the list document and of the dataset files.
    ''' </summary>
    Dim sdmxRepository As ISdmxRepository

    Public Sub New(repository As ISdmxRepository)
        sdmxRepository = repository
    End Sub

    Public Function GetAllDatasetsTree() As System.Windows.Forms.TreeNode Implements ISDMXService.GetAllDatasetsTree
        Dim datasetListDocument As XDocument = sdmxRepository.GetDatasetList
        Dim datasetTreeNode As New System.Windows.Forms.TreeNode("Datasets")
        PopulateTreeView(datasetListDocument.Root, datasetTreeNode.Nodes)
        Return datasetTreeNode
    End Function

    ''' <summary>
    ''' Every branch and leaf needs a code child and a title child whose language attribute is "en";
    ''' without them, the Value access throws.
    ''' </summary>
    Sub PopulateTreeView(rootElement As XElement, parentNodeCollection As TreeNodeCollection)
        If rootElement Is Nothing OrElse parentNodeCollection Is Nothing Then
            Return
        End If

        For Each element In rootElement.Elements
            Dim elementNode As New TreeNode
            ' Set tree node text based on element name and value
            Dim textNode As String = element.Elements().Where(Function(e) e.Name.LocalName = "title" And e.Attribute("language") = "en").FirstOrDefault.Value
            Dim idNode As String = element.Elements().Where(Function(e) e.Name.LocalName = "code").FirstOrDefault.Value

            Dim nextLevelChildren = element.Elements().Where(Function(e) e.Name.LocalName = "children").FirstOrDefault
            ' Text reads like "Title (code)".
            elementNode.Text = $"{textNode} ({idNode})"

            ' Recursive call to create child nodes
            If element.Name.LocalName = "branch" Then
                parentNodeCollection.Add(elementNode)
                Dim childNodeCollection = elementNode.Nodes
                If nextLevelChildren IsNot Nothing Then
                    PopulateTreeView(nextLevelChildren, childNodeCollection)
                End If

            ElseIf element.Name.LocalName = "leaf" Then
                Dim datasetId As String = element.Elements().Where(Function(e) e.Name.LocalName = "code").FirstOrDefault.Value
                ' The code serves as both dataset id and structure id.
                Dim leafDataset As New Dataflow() With {.Id = datasetId, .DSDId = datasetId, .AgencyId = "ESTAT"}
                elementNode.Tag = leafDataset
                parentNodeCollection.Add(elementNode)
                If nextLevelChildren IsNot Nothing Then
                    PopulateTreeView(nextLevelChildren, parentNodeCollection)
                End If

            End If

        Next
    End Sub

    Sub EmptyFileCache() Implements ISDMXService.EmptyFileCache
        ' Clears the cache entries stored under the "Eurostat" key.
        FileStorageCache.ClearCache("Eurostat")
    End Sub

    ''' <summary>
    ''' Same steps as the other service's GetDatasetSeries, wrapped so that a corrupt download can
    ''' be turned into a retry message.
    ''' </summary>
    Function GetDatasetSeries(datasetId As String, ByRef dsdContent As String, Optional seriesFilter As String = "", Optional ByRef errorMsg As String = "", Optional ByRef cancellationToken As CancellationToken = Nothing) As Hashtable Implements ISDMXService.GetDatasetSeries
        Try
            Dim dict As New Hashtable
            Dim datasetFilePath As String = sdmxRepository.GetDatasetFile(datasetId, seriesFilter, cancellationToken)
            Dim structureRoot As XDocument = Nothing

            ' check if the Dataset contains data
            Using reader As XmlReader = XmlFileReader.ExtractFirstElementAsReader(datasetFilePath, "DataSet", Nothing)
                If reader Is Nothing OrElse Not reader.Read() OrElse reader.NodeType <> XmlNodeType.Element Then
                    Return dict
                End If
            End Using

            If dsdContent.Length > 0 Then
                structureRoot = XDocument.Parse(dsdContent)
            End If


            Dim sdmxReader = XmlDataReader.InitializeXmlDataReaderWS(datasetFilePath, structureRoot, "m:GenericData", "2.1", datasetId)
            sdmxReader.ReadSeriesSelection("*", dict, Nothing)

            Return dict
        Catch ex As Exception
            ' Matched on the exception's message text. The path is fetched again from the
            ' repository so the cached file can be deleted, and a later call will download it
            ' anew. Any other exception is rethrown.
            If ex.Message.Contains("The magic number in GZip header is not correct. Make sure you are passing in a GZip stream.") Then
                FileStorageCache.DeleteFile(sdmxRepository.GetDatasetFile(datasetId, seriesFilter, cancellationToken))
                Throw New Exception("An error occurred during download. Try again.")
            Else
                Throw ex
            End If
        End Try
    End Function

    Public Function GetDataBrowserUrl() As String Implements ISDMXService.GetDataBrowserUrl
        ' Appends a fixed explore path to the base address.
        Return $"{dataBrowserBaseURL}/explore/all/all_themes"
    End Function

    Public Function GetDSD(dsdId As String, Optional agencyId As String = "") As Object Implements ISDMXService.GetDSD
        Throw New NotImplementedException()
    End Function

End Class
