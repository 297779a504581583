' Builds a category tree of dataflows from three structure documents that the repository supplies,
' and reads the series of one dataset into a Hashtable. GetAllDatasetsTree parses dataflows and
' category schemes into dictionaries. It then walks each Categorisation element to attach
' dataflows to categories, gathers the dataflows no categorisation reached under an added "Others"
' scheme, and turns the result into WinForms TreeNodes. The helpers match elements by local name
' only, so namespace prefixes in the documents make no difference. GetDatasetSeries gets a local
' file path from the repository, returns an empty table when the file has no DataSet element, and
' otherwise hands the file to XmlDataReader.
Imports System.Threading
Imports System.Xml

Public Class ECBService
    Implements ISDMXService

    ''' <summary>
    ''' Returned unchanged by GetDataBrowserUrl.
    ''' </summary>
    Dim dataBroswerBaseUrl As String = "https://data.ecb.europa.eu/data"
    ''' <summary>
    ''' Set once by the constructor; every document and dataset file this class reads comes through
    ''' it.
    ''' </summary>
    Dim sdmxRepository As ISdmxRepository

    Public Sub New(repository As ISdmxRepository)
        sdmxRepository = repository
    End Sub

    ''' <summary>
    ''' dsdContent must not be Nothing, because its Length is read; an empty string means the reader
    ''' gets no structure document. errorMsg is not assigned here, and cancellationToken is only
    ''' passed on to the repository.
    ''' </summary>
    Public Function GetDatasetSeries(datasetId As String, ByRef dsdContent As String, Optional seriesFilter As String = "", Optional ByRef errorMsg As String = "", Optional ByRef cancellationToken As CancellationToken = Nothing) As Hashtable Implements ISDMXService.GetDatasetSeries
        Dim dict As New Hashtable
        ' seriesFilter and the token go only to the repository, which returns the path of a local
        ' file that the steps below read twice.
        Dim datasetFilePath As String = sdmxRepository.GetDatasetFile(datasetId, seriesFilter, cancellationToken)
        Dim structureRoot As XDocument = Nothing

        ' check if the Dataset contains data
        Using reader As XmlReader = XmlFileReader.ExtractFirstElementAsReader(datasetFilePath, "DataSet", Nothing)
            ' Returns the empty table when no DataSet element is found, the reader can't advance,
            ' or its first node is not an element; Using disposes the reader on both paths.
            If reader Is Nothing OrElse Not reader.Read() OrElse reader.NodeType <> XmlNodeType.Element Then
                Return dict
            End If
        End Using

        ' With empty content, structureRoot stays Nothing and is passed as such.
        If dsdContent.Length > 0 Then
            structureRoot = XDocument.Parse(dsdContent)
        End If


        ' The root element name "message:GenericData" and "2.1" are fixed here; the other service
        ' passes "m:GenericData".
        Dim sdmxReader = XmlDataReader.InitializeXmlDataReaderWS(datasetFilePath, structureRoot, "message:GenericData", "2.1", datasetId)
        ' "*" selects every series, and the reader adds them into dict, which is returned as
        ' filled.
        sdmxReader.ReadSeriesSelection("*", dict, Nothing)

        Return dict
    End Function

    ''' <summary>
    ''' Produces three levels under a "Datasets" root: category scheme, category, dataflow.
    ''' </summary>
    Public Function GetAllDatasetsTree() As System.Windows.Forms.TreeNode Implements ISDMXService.GetAllDatasetsTree
        'dataset-category association xml
        Dim dataflowList As XDocument = sdmxRepository.GetDatasetList()
        Dim categorisation As XDocument = sdmxRepository.GetCategorisation()
        Dim categorySchemesDocument As XDocument = sdmxRepository.GetCategorySchemes()

        Dim dataflows As Dictionary(Of String, Dataflow) = GetDataflows(dataflowList)
        ' Only the first CategorySchemes element in the document is used.
        Dim categorySchemes As Dictionary(Of String, CategoryScheme) = GetCategorySchemes(GetSDMXNodesByName(categorySchemesDocument, "CategorySchemes").FirstOrDefault)

        ' Each Categorisation links one dataflow, from the id on Source/Ref, to one category, from
        ' the id on Target/Ref inside the scheme named by maintainableParentID.
        Dim categoriesElementsList = GetSDMXNodesByName(categorisation, "Categorisation")
        Dim categorizedDataflows As New Dictionary(Of String, Dataflow)
        For Each categorizationNode As XElement In categoriesElementsList
            Dim source As XElement = GetSDMXFirstChildByName(categorizationNode, "Source")
            Dim target As XElement = GetSDMXFirstChildByName(categorizationNode, "Target")

            ' A Categorisation that lacks Source, Target or either Ref is skipped without notice.
            If Not source Is Nothing AndAlso Not target Is Nothing Then
                Dim sourceRefNode As XElement = GetSDMXFirstChildByName(source, "Ref")
                Dim targetRefNode As XElement = GetSDMXFirstChildByName(target, "Ref")
                If Not sourceRefNode Is Nothing AndAlso Not targetRefNode Is Nothing Then
                    Dim dataflowValue As String = GetAttributeValue(sourceRefNode, "id")
                    Dim categorySchemeValue As String = GetAttributeValue(targetRefNode, "maintainableParentID")
                    Dim categoryValue As String = GetAttributeValue(targetRefNode, "id")

                    ' Ids that are not in the dictionaries are skipped, and so is an empty string
                    ' from a missing attribute.
                    Dim dataflow = If(dataflows.ContainsKey(dataflowValue), dataflows(dataflowValue), Nothing)
                    Dim categoryScheme = If(categorySchemes.ContainsKey(categorySchemeValue), categorySchemes(categorySchemeValue), Nothing)
                    If Not dataflow Is Nothing AndAlso Not categoryScheme Is Nothing AndAlso categoryScheme.Categories.ContainsKey(categoryValue) Then
                        ' A dataflow may be listed under several categories. Example: one dataflow
                        ' linked to two categories appears under both, is recorded once in
                        ' categorizedDataflows, and is therefore left out of Others.
                        categoryScheme.Categories(categoryValue).Dataflows.Add(dataflow)
                        If Not categorizedDataflows.ContainsKey(dataflowValue) Then
                            categorizedDataflows.Add(dataflowValue, dataflow)
                        End If
                    End If
                End If
            End If

        Next

        ' new category scheme for the "others" dataflows
        Dim othersCategoryScheme As New CategoryScheme() With {.Id = "Others", .Name = "Others"}
        ' The category id is "Other", while its scheme id and both names are "Others".
        Dim othersCategory As New Category() With {.Id = "Other", .Name = "Others"}
        ' Collects every dataflow that no categorisation matched, in the dictionary's order.
        For Each dataflow As Dataflow In dataflows.Values
            If Not categorizedDataflows.ContainsKey(dataflow.Id) Then
                othersCategory.Dataflows.Add(dataflow)
            End If
        Next
        othersCategoryScheme.Categories.Add(othersCategory.Id, othersCategory)


        ' Add throws if a parsed scheme already has the id "Others".
        categorySchemes.Add(othersCategoryScheme.Id, othersCategoryScheme)

        Dim datasetTreeNode As New System.Windows.Forms.TreeNode("Datasets")
        For Each categoryScheme As CategoryScheme In categorySchemes.Values
            Dim categorySchemeNode As New System.Windows.Forms.TreeNode
            categorySchemeNode.Text = categoryScheme.Name
            For Each category As Category In categoryScheme.Categories.Values
                ' A scheme node is still added even when every one of its categories was skipped
                ' here.
                If category.Dataflows.Count = 0 Then
                    'filtering out categories without datasets
                    Continue For
                End If
                Dim categoryNode As New System.Windows.Forms.TreeNode
                categoryNode.Text = category.Name
                For Each dataflow In category.Dataflows

                    Dim dataflowNode As New System.Windows.Forms.TreeNode
                    ' Text reads like "Name (ID)"; the Tag carries the Dataflow so the consumer of
                    ' a selected node can read its Id, AgencyId and DSDId.
                    dataflowNode.Text = $"{dataflow.Name} ({dataflow.Id})"
                    dataflowNode.Tag = dataflow
                    categoryNode.Nodes.Add(dataflowNode)
                Next
                categorySchemeNode.Nodes.Add(categoryNode)
            Next
            datasetTreeNode.Nodes.Add(categorySchemeNode)
        Next

        Return datasetTreeNode
    End Function

    ''' <summary>
    ''' Matches by local name at any depth and ignores the namespace; the query runs lazily each
    ''' time it is enumerated.
    ''' </summary>
    Function GetSDMXNodesByName(document As XDocument, nodeName As String) As IEnumerable(Of XElement)
        Return document.Descendants().Where(Function(x) x.Name.LocalName = nodeName)
    End Function

    ''' <summary>
    ''' Looks only at direct children and returns Nothing when none match.
    ''' </summary>
    Function GetSDMXFirstChildByName(root As XElement, nodeName As String) As XElement
        Return root.Elements().Where(Function(x) x.Name.LocalName = nodeName).FirstOrDefault
    End Function
    ''' <summary>
    ''' Searches all depths and returns the first match in document order, or Nothing.
    ''' </summary>
    Function GetSDMXFirstDescendantByName(root As XElement, nodeName As String) As XElement
        Return root.Descendants().Where(Function(x) x.Name.LocalName = nodeName).FirstOrDefault
    End Function

    ''' <summary>
    ''' Returns "" when the element is Nothing or lacks the attribute; only the missing-attribute
    ''' case writes a line to the console.
    ''' </summary>
    Function GetAttributeValue(element As XElement, attributeName As String) As String
        Dim attributeValue As String = ""
        If Not element Is Nothing Then
            Dim attribute As XAttribute = element.Attribute(attributeName)
            If Not attribute Is Nothing Then
                attributeValue = attribute.Value
            Else
                Console.WriteLine("Attribute not found")
            End If
        End If
        Return attributeValue
    End Function

    ''' <summary>
    ''' Returns the text of the first direct Name child, or "" when there is none.
    ''' </summary>
    Function GetDataflowName(dataflow As XElement) As String
        Dim name As String = ""
        Dim nameElement As XElement = dataflow.Elements.FirstOrDefault(Function(e) e.Name.LocalName = "Name")
        If nameElement IsNot Nothing Then
            name = nameElement.Value
        End If
        Return name
    End Function

    ''' <summary>
    ''' Same lookup as GetDataflowName, applied to a Category element.
    ''' </summary>
    Function GetCategoryName(category As XElement) As String
        Dim name As String = ""
        Dim nameElement As XElement = category.Elements.FirstOrDefault(Function(e) e.Name.LocalName = "Name")
        If nameElement IsNot Nothing Then
            name = nameElement.Value
        End If
        Return name
    End Function

    ''' <summary>
    ''' Same lookup, applied to a CategoryScheme element.
    ''' </summary>
    Function GetCategorySchemeName(categoryScheme As XElement) As String
        Dim name As String = ""
        Dim nameElement As XElement = categoryScheme.Elements.FirstOrDefault(Function(e) e.Name.LocalName = "Name")
        If nameElement IsNot Nothing Then
            name = nameElement.Value
        End If
        Return name
    End Function
    ''' <summary>
    ''' Takes the first direct Description child instead of Name; "" when it is absent.
    ''' </summary>
    Function GetCategorySchemeDescription(categoryScheme As XElement) As String
        Dim name As String = ""
        Dim nameElement As XElement = categoryScheme.Elements.FirstOrDefault(Function(e) e.Name.LocalName = "Description")
        If nameElement IsNot Nothing Then
            name = nameElement.Value
        End If
        Return name
    End Function

    ''' <summary>
    ''' Id comes from the element's id attribute, while AgencyId and DSDId are both read from the
    ''' first Ref descendant at any depth; with no Ref, both are "".
    ''' </summary>
    Function GetDataflows(dataflowDocument As XDocument) As Dictionary(Of String, Dataflow)
        Dim dataflowsList As IEnumerable(Of XElement) = Nothing
        Dim datafowDictionary As New Dictionary(Of String, Dataflow)
        dataflowsList = GetSDMXNodesByName(dataflowDocument, "Dataflow")
        If dataflowsList IsNot Nothing Then

            For Each dataflowNode As XElement In dataflowsList

                Dim newDataflow As New Dataflow() With {.Id = GetAttributeValue(dataflowNode, "id"),
                    .AgencyId = GetAttributeValue(GetSDMXFirstDescendantByName(dataflowNode, "Ref"), "agencyID"),
                    .Name = GetDataflowName(dataflowNode),
                    .DSDId = GetAttributeValue(GetSDMXFirstDescendantByName(dataflowNode, "Ref"), "id")
                }
                ' When ids repeat, the first dataflow is kept and later ones are dropped.
                If Not datafowDictionary.ContainsKey(newDataflow.Id) Then datafowDictionary.Add(newDataflow.Id, newDataflow)
            Next
        End If
        Return datafowDictionary
    End Function

    ''' <summary>
    ''' Reads only direct Category children, so nested categories are not collected; a repeated
    ''' category id makes Add throw.
    ''' </summary>
    Function GetCategoriesFromCategoryScheme(categoryScheme As XElement) As Dictionary(Of String, Category)
        Dim categoriesDictionary As New Dictionary(Of String, Category)
        Dim categoryElements As IEnumerable(Of XElement) = categoryScheme.Elements().Where(Function(e) e.Name.LocalName = "Category")
        For Each categoryNode As XElement In categoryElements
            Dim categoryId = GetAttributeValue(categoryNode, "id")
            Dim categoryName = GetCategoryName(categoryNode)
            Dim newCategory As New Category() With {.Id = categoryId, .Name = categoryName}
            categoriesDictionary.Add(categoryId, newCategory)
        Next

        Return categoriesDictionary
    End Function


    ''' <summary>
    ''' Each scheme is keyed by its id attribute; a repeated id makes Add throw.
    ''' </summary>
    Function GetCategorySchemes(categorySchemesElement As XElement) As Dictionary(Of String, CategoryScheme)
        Dim categorySchemesDictionary As New Dictionary(Of String, CategoryScheme)
        Dim categorySchemeElements As IEnumerable(Of XElement) = categorySchemesElement.Elements.Where(Function(e) e.Name.LocalName = "CategoryScheme")
        For Each categorySchemeNode As XElement In categorySchemeElements
            Dim categorySchemeId = GetAttributeValue(categorySchemeNode, "id")
            Dim categorySchemeName = GetCategorySchemeName(categorySchemeNode)
            Dim categorySchemeDescription = GetCategorySchemeDescription(categorySchemeNode)
            Dim categorySchemeItem As New CategoryScheme() With {.Id = categorySchemeId, .Name = categorySchemeName, .Description = categorySchemeDescription}
            Dim categoriesDictionary As Dictionary(Of String, Category) = GetCategoriesFromCategoryScheme(categorySchemeNode)
            categorySchemeItem.Categories = categoriesDictionary
            categorySchemesDictionary.Add(categorySchemeId, categorySchemeItem)
        Next

        Return categorySchemesDictionary
    End Function

    ''' <summary>
    ''' Clears the cache entries stored under the "ECB" key.
    ''' </summary>
    Sub EmptyFileCache() Implements ISDMXService.EmptyFileCache
        FileStorageCache.ClearCache("ECB")
    End Sub

    Public Function GetDataBrowserUrl() As String Implements ISDMXService.GetDataBrowserUrl
        Return dataBroswerBaseUrl
    End Function

    Public Function GetDSD(dsdId As String, Optional agencyId As String = "") As Object Implements ISDMXService.GetDSD
        Throw New NotImplementedException()
    End Function
End Class
