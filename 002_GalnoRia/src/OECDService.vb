' Builds a service over an SDMX repository for OECD data, turning the repository's XML documents
' into a WinForms dataset tree, series values with attributes, dimension lists and per-dimension
' code lists. GetAllDatasetsTree joins three structure documents (dataflows, categorisations and
' category schemes) into CategoryScheme, Category and Dataflow objects before rendering nodes.
' Series reads split a search expression, look the dataflow up, translate the filter between
' positional and name=value key forms using the DSD's dimension order, and then parse the returned
' generic-data XML. Each legacy fallback runs only when enableLegacysearch is True, and every XML
' lookup matches on local names, so namespace prefixes do not matter.
Imports System.Threading
Imports System.Xml
Imports System.Windows.Forms
Imports System.Text.RegularExpressions

Public Class OECDService
    Implements ISDMXService

    Private ReadOnly dataBroswerBaseUrl As String = "https://data-explorer.oecd.org/"
    ''' <summary>
    ''' Gates each branch that builds an OECDLegacyService; while it is False, an empty or missing
    ''' result is returned as it stands.
    ''' </summary>
    Private ReadOnly enableLegacysearch As Boolean = False

    Private sdmxRepository As ISdmxRepository

    Public Sub New(repository As ISdmxRepository)
        sdmxRepository = repository
    End Sub

    Public Function GetDataBrowserUrl() As String Implements ISDMXService.GetDataBrowserUrl
        Return dataBroswerBaseUrl
    End Function

    ''' <summary>
    ''' Returns the DSD as a raw XML string; an empty string means the repository had nothing for
    ''' this id and agency, and GetDimensions treats that as having no dimensions.
    ''' </summary>
    Public Function GetDSD(dsdId As String, Optional agencyId As String = "") As Object Implements ISDMXService.GetDSD
        Dim dsd As String = sdmxRepository.GetDSD(dsdId, agencyId)
        If dsd.Length = 0 And enableLegacysearch = True Then
            Dim legacyService As New OECDLegacyService(New OECDLegacyRepository("http://stats.oecd.org/restsdmx/sdmx.ashx"))
            Return legacyService.GetDSD(dsdId)
        End If
        Return dsd
    End Function

    ''' <summary>
    ''' Categorisations join the other two documents: the Source Ref id names a dataflow, the Target
    ''' Ref maintainableParentID names a scheme, and the Target Ref id names a category path within
    ''' it. A dataflow categorised in several places shows up under each of them.
    ''' </summary>
    Public Function GetAllDatasetsTree() As TreeNode Implements ISDMXService.GetAllDatasetsTree
        Dim dataflowDoc As XDocument = sdmxRepository.GetDatasetList()
        Dim categorisationDoc As XDocument = sdmxRepository.GetCategorisation()
        Dim categorySchemeDoc As XDocument = sdmxRepository.GetCategorySchemes()


        Dim dataflows As Dictionary(Of String, Dataflow) = GetDataflows(dataflowDoc)
        Dim categorySchemes As Dictionary(Of String, CategoryScheme) = GetCategorySchemes(GetSDMXNodesByName(categorySchemeDoc, "CategorySchemes").FirstOrDefault())

        ' Unlike the schemes, these come from any depth of the categorisation document, so every
        ' Categorisation element is visited, whatever its wrapper.
        Dim categorisations As IEnumerable(Of XElement) = GetSDMXNodesByName(categorisationDoc, "Categorisation")

        Dim rootNode As New TreeNode("Datasets")
        Dim categorisedDataflows As New Dictionary(Of String, Dataflow)

        For Each categorisation In categorisations
            Dim source As XElement = GetSDMXFirstNodeByName(categorisation, "Source")
            Dim target As XElement = GetSDMXFirstNodeByName(categorisation, "Target")
            If source Is Nothing OrElse target Is Nothing Then
                Continue For
            End If

            Dim sourceRef As XElement = GetSDMXFirstNodeByName(source, "Ref")
            Dim targetRef As XElement = GetSDMXFirstNodeByName(target, "Ref")
            If sourceRef Is Nothing OrElse targetRef Is Nothing Then
                Continue For
            End If

            Dim dataflowId As String = GetAttributeValue(sourceRef, "id")
            Dim categorySchemeId As String = GetAttributeValue(targetRef, "maintainableParentID")
            Dim categoryName As String = GetAttributeValue(targetRef, "id")

            ' GetAttributeValue returns "" rather than Nothing for a missing attribute, so the
            ' empty-string tests are the ones that actually filter here; an unknown dataflow or
            ' scheme id also skips the entry.
            If dataflowId Is Nothing OrElse dataflowId = "" OrElse dataflows.ContainsKey(dataflowId) = False OrElse categorySchemes.ContainsKey(categorySchemeId) = False OrElse categorySchemeId Is Nothing OrElse categorySchemeId = "" OrElse categoryName = "" OrElse categoryName Is Nothing Then
                Continue For
            End If

            Dim matchedDataflow As Dataflow = dataflows.Item(dataflowId)
            Dim matchedScheme As CategoryScheme = categorySchemes.Item(categorySchemeId)

            If matchedScheme Is Nothing OrElse matchedDataflow Is Nothing Then
                Continue For
            End If

            ' The target id is a dot-separated path through nested categories, so "ECO.GDP"
            ' resolves to Categories("ECO").Categories("GDP"). A segment absent from the scheme
            ' skips the categorisation.
            Dim categoryNames As String() = categoryName.Split("."c)
            Dim targetCategory As Category = Nothing
            If categoryNames.Length > 1 Then
                matchedScheme.Categories.TryGetValue(categoryNames(0), targetCategory)
                For i = 1 To categoryNames.Length - 1
                    If targetCategory Is Nothing Then Exit For
                    ' On a miss TryGetValue sets targetCategory to Nothing, which ends the walk on
                    ' the next pass and is then caught by the check below.
                    targetCategory.Categories.TryGetValue(categoryNames(i), targetCategory)
                Next
            Else
                matchedScheme.Categories.TryGetValue(categoryName, targetCategory)
            End If

            If targetCategory Is Nothing Then
                Continue For
            End If

            targetCategory.Dataflows.Add(matchedDataflow)

            ' Records that the dataflow was placed at least once, so it stays out of the Others
            ' bucket built next.
            If categorisedDataflows.ContainsKey(dataflowId) = False Then
                categorisedDataflows.Add(dataflowId, matchedDataflow)
            End If
        Next

        ' Categorize all other dataflows that are not yet categorized
        Dim otherCategoryScheme As New CategoryScheme With {.Id = "Others", .Name = "Others"}
        Dim otherCategory As New Category With {.Id = "Other", .Name = "Others"}
        For Each otherDataflow In dataflows.Values
            If Not categorisedDataflows.ContainsKey(otherDataflow.Id) Then
                otherCategory.Dataflows.Add(otherDataflow)
            End If
        Next
        otherCategoryScheme.Categories.Add(otherCategory.Id, otherCategory)
        categorySchemes.Add(otherCategoryScheme.Id, otherCategoryScheme)

        ' Schemes without categories get no node, but a scheme node is still added even when
        ' PopulateCategory adds none of its categories.
        If Not categorySchemes Is Nothing And categorySchemes.Values.Count > 0 Then
            For Each scheme As CategoryScheme In categorySchemes.Values
                If scheme.Categories.Count = 0 Then
                    Continue For
                End If
                Dim categorySchemeNode As New TreeNode With {.Text = scheme.Name}
                For Each schemeCategory As Category In scheme.Categories.Values
                    PopulateCategory(schemeCategory, categorySchemeNode)
                Next
                rootNode.Nodes.Add(categorySchemeNode)
            Next
        End If

        If enableLegacysearch Then
            Dim legacyService As New OECDLegacyService(New OECDLegacyRepository("http://stats.oecd.org/restsdmx/sdmx.ashx"))
            Dim legacyNode As TreeNode = legacyService.GetAllDatasetsTree()
            rootNode.Nodes.Add(legacyNode)
        End If

        Return rootNode
    End Function

    ''' <summary>
    ''' Adds a node for currentCategory under rootNode and returns True when the category turned out
    ''' empty. A category with neither subcategories nor dataflows returns True at once without
    ''' making a node. Otherwise subcategories are handled first, so their nodes come before the
    ''' dataflow leaves. The node is attached only if a subcategory was non-empty or the category
    ''' holds dataflows of its own.
    ''' </summary>
    Private Function PopulateCategory(currentCategory As Category, ByRef rootNode As TreeNode)
        Dim categoryEmpty As Boolean = True
        If currentCategory.Categories.Count = 0 And currentCategory.Dataflows.Count = 0 Then
            Return categoryEmpty
        End If

        Dim categoryNode As New TreeNode With {.Text = currentCategory.Name}
        If currentCategory.Categories.Count > 0 Then
            For Each subCategory As Category In currentCategory.Categories.Values
                Dim populated = PopulateCategory(subCategory, categoryNode)
                If categoryEmpty AndAlso Not populated Then
                    categoryEmpty = False
                End If
            Next
        End If

        If currentCategory.Dataflows.Count > 0 Then
            categoryEmpty = False
            For Each childDataflow As Dataflow In currentCategory.Dataflows
                ' Leaf text shows name then id, e.g. "Gross domestic product (DF_GDP)", and Tag
                ' keeps the Dataflow object for whoever handles the selected node.
                Dim dataflowNode As New TreeNode With {
                    .Text = String.Format("{0} ({1})", childDataflow.Name, childDataflow.Id),
                    .Tag = childDataflow
                }
                categoryNode.Nodes.Add(dataflowNode)
            Next
        End If

        If Not categoryEmpty Then
            rootNode.Nodes.Add(categoryNode)
        End If

        Return categoryEmpty
    End Function

    ''' <summary>
    ''' Expects "dataflowId__filter", e.g. "DF_X__FREQ=A.REF_AREA=AUS", and returns False when
    ''' either half is missing, the dataflow is unknown, the dimensions cannot be read or the
    ''' response has no DataSet element. On success vals and ids hold the series sorted by period,
    ''' and attr holds the series attributes plus "start" and "end".
    ''' </summary>
    Public Function GetSeriesValuesAndAttributes(searchExpression As String, ByRef attr As Object, ByRef vals As Object, ByRef ids As Object)

        Dim datasetId = searchExpression.Split(New String() {"__"}, StringSplitOptions.None)(0)
        Dim seriesfilter = searchExpression.Split(New String() {"__"}, StringSplitOptions.None).ElementAtOrDefault(1)
        If String.IsNullOrEmpty(datasetId) OrElse String.IsNullOrEmpty(seriesfilter) Then
            Return False
        End If

        Dim dataflowDoc As XDocument = sdmxRepository.GetDatasetList()
        Dim dataflows = GetDataflows(dataflowDoc)

        Dim datasetFlow = New Dataflow()
        ' Dataflow ids are looked up in upper case, so "df_x" finds "DF_X"; the New Dataflow above
        ' is replaced by TryGetValue either way.
        If Not dataflows.TryGetValue(datasetId.ToUpper(), datasetFlow) Then

            Dim dsdPattern = "^dsd.*@df.*$"
            Dim dsdRegex As Regex = New Regex(dsdPattern)

            ' An expression whose lower-cased form does not match "dsd…@df…" gets the warning box
            ' below; one that matches returns False silently.
            If Not dsdRegex.IsMatch(searchExpression.ToLower()) Then
                MessageBox.Show($"{searchExpression} could not be found.  This object may have been linked to the original OECD API interface that has been discontinued. Object names have changed in their new API and linking the old name to the new one is not automatically available.  Please search for and re-link this series to continue to get future updates.", "Object could not be found", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End If
            Return False
        End If

        Dim dsdId As String = datasetFlow.DSDId
        Dim agencyId As String = datasetFlow.AgencyId
        Dim seriesKey As String = seriesfilter
        Dim seriesKeyPairKey As String = seriesfilter

        ' A filter with "=" after its first character is in name=value form and must be turned
        ' into a positional key for the request; one without "=" is positional and must be turned
        ' into name=value form for the reader. In each case the other variable keeps the raw
        ' filter, and a filter starting with "=" is used unchanged in both roles.
        If seriesfilter.IndexOf("=") > 0 Then
            seriesKey = BuildSeriesKey(seriesfilter, dsdId, agencyId)
        ElseIf seriesfilter.IndexOf("=") = -1 Then
            seriesKeyPairKey = BuildSeriesKeyPairKey(seriesfilter, dsdId, agencyId)
        End If
        If seriesKey Is Nothing OrElse seriesKeyPairKey Is Nothing Then
            Return False
        End If

        'get series values
        Dim seriesFile As String = sdmxRepository.GetSingleSeries(datasetId.ToUpper(), seriesKey)
        Dim dsdXDoc As XDocument = Nothing
        ' Opens the downloaded data only to check that a DataSet element exists and reads as an
        ' element; the reader is disposed before the full parse below.
        Using reader As XmlReader = XmlFileReader.ExtractFirstElementAsReader(seriesFile, "DataSet", Nothing)
            If reader Is Nothing OrElse Not reader.Read() OrElse reader.NodeType <> XmlNodeType.Element Then
                Return False
            End If
        End Using
        ' Reads with no DSD document (dsdXDoc stays Nothing); the CType fails if the factory hands
        ' back a reader of any other type.
        Dim rdr As GenericTSXmlDataReader = CType(XmlDataReader.InitializeXmlDataReaderWS(seriesFile, dsdXDoc, "message:GenericData", "2.1", datasetId), GenericTSXmlDataReader)
        Dim dhSV As New Dictionary(Of String, String)
        Dim htSeriesAttList As Hashtable = New Hashtable(StringComparer.InvariantCultureIgnoreCase)
        ' The series is looked up by its name=value form, e.g. "FREQ=A.REF_AREA=AUS", which is why
        ' that form is built even when the caller passed a positional key.
        rdr.ReadObject(rdr.GetSeriesByKey(seriesKeyPairKey, Nothing, Nothing), htSeriesAttList, dhSV, Nothing)
        Util.ConvertHT_2_ObjectArray(dhSV, vals, ids)
        Dim objVals() As Object = vals
        Dim objIds() As Object = ids
        SortSeriesVals(objVals, objIds)
        ids = objIds
        vals = objVals

        ' Runs after sorting, so ids(0) is the earliest period and the last index is the latest,
        ' e.g. "2015" and "2022" for eight annual points.
        If TypeOf ids Is Array AndAlso CType(ids, Array).Length > 0 Then
            htSeriesAttList("start") = ids(0)
            htSeriesAttList("end") = ids(dhSV.Count - 1)

        End If
        Util.ConvertHT_2_ObjectArray(attr, htSeriesAttList)

        Return True
    End Function

    ''' <summary>
    ''' Reorders the two parallel arrays in step by period id. The ordering is by string comparison,
    ''' which is chronological for ids of equal format, such as "2020-Q1" before "2020-Q2".
    ''' </summary>
    Private Sub SortSeriesVals(ByRef vals() As Object, ByRef ids() As Object)
        Dim dateVals As New List(Of Tuple(Of String, String))

        For i As Integer = 0 To ids.GetLength(0) - 1
            dateVals.Add(Tuple.Create(ids(i).ToString(), vals(i).ToString()))
        Next

        ' Pairs are kept as strings, so after the write-back both arrays hold String values even
        ' if they held other types before.
        dateVals = (From x In dateVals Order By x.Item1).ToList()

        For i As Integer = 0 To dateVals.Count - 1
            ids(i) = dateVals.Item(i).Item1
            vals(i) = dateVals.Item(i).Item2
        Next

    End Sub

    ''' <summary>
    ''' Returns a Hashtable filled by the reader's series selection, or an empty one when the
    ''' download has no DataSet element. datasetId must contain a comma, because only the segment
    ''' after the first comma, e.g. "B" in "A,B,C", is handed on.
    ''' </summary>
    Public Function GetDatasetSeries(datasetId As String, ByRef dsdContent As String, Optional seriesFilter As String = "", Optional ByRef errorMsg As String = "", Optional ByRef cancellationToken As CancellationToken = Nothing) As Hashtable Implements ISDMXService.GetDatasetSeries
        Dim htSeriesLevels As New Hashtable()
        Dim datasetFile As String = sdmxRepository.GetDatasetFile(datasetId, seriesFilter, cancellationToken)

        Dim dsdXDoc As XDocument = Nothing
        Using reader As XmlReader = XmlFileReader.ExtractFirstElementAsReader(datasetFile, "DataSet", Nothing)
            If reader Is Nothing OrElse Not reader.Read() OrElse reader.NodeType <> XmlNodeType.Element Then
                If enableLegacysearch Then
                    Dim legacyService As New OECDLegacyService(New OECDLegacyRepository("http://stats.oecd.org/restsdmx/sdmx.ashx"))
                    Return legacyService.GetDatasetSeries(datasetId.Split(","c)(1), dsdContent, seriesFilter, errorMsg, cancellationToken)
                End If
                Return htSeriesLevels
            End If
        End Using

        ' An empty dsdContent leaves dsdXDoc as Nothing, and the reader is then started without a
        ' structure document.
        If dsdContent.Length > 0 Then
            dsdXDoc = XDocument.Parse(dsdContent)
        End If

        datasetId = datasetId.Split(","c)(1)
        Dim rdr As XmlDataReader = XmlDataReader.InitializeXmlDataReaderWS(datasetFile, dsdXDoc, "message:GenericData", "2.1", datasetId)
        ' The selection "*" asks for every series in the file, with no narrowing at this level.
        rdr.ReadSeriesSelection("*", htSeriesLevels, Nothing)

        Return htSeriesLevels
    End Function

    ' Clear the cache of SDMX files
    Public Sub EmptyFileCache() Implements ISDMXService.EmptyFileCache
        FileStorageCache.ClearCache("OECD")
    End Sub

    ''' <summary>
    ''' Runs on a worker task from GetDimensionCodeList and fills dcl.cl with the first
    ''' Codelists/CodeLists element of the fetched code list; if the repository returns an empty
    ''' string, dcl.cl is left as it was.
    ''' </summary>
    Private Sub GetCodeList(ByRef dcl As DimCodeList)
        Dim d As XElement = dcl.d
        Dim agencId As String = ""
        Dim cId As String = "SDMX"

        Dim lrRefChildren = d.Descendants() _
           .Where(Function(itm1) itm1.Name.LocalName = "LocalRepresentation")


        If Not lrRefChildren Is Nothing Then

            Dim refAttributes As IEnumerable(Of XAttribute) = lrRefChildren.Descendants().Where(Function(itm2) itm2.Name.LocalName = "Ref").Attributes()

            ' Every Ref attribute under every LocalRepresentation is scanned, so when several Refs
            ' exist the last id and agencyID seen are the ones used.
            For Each refAttribute As XAttribute In refAttributes
                Select Case refAttribute.Name.ToString()
                    Case "id"
                        agencId = refAttribute.Value.ToString()
                    Case "agencyID"
                        cId = refAttribute.Value.ToString()
                End Select
            Next
        End If


        ' Passes the Ref's id first and its agencyID second; without a Ref these stay "" and
        ' "SDMX".
        Dim cl = sdmxRepository.GetCodeList(agencId, cId)
        If cl.Length > 0 Then

            ' Both spellings are accepted, and the match is on local names, so prefixed and
            ' unprefixed documents work alike.
            Dim clChildren = XDocument.Parse(cl).Descendants().Where(Function(itm2) itm2.Name.LocalName = "Codelists" Or itm2.Name.LocalName = "CodeLists")
            dcl.cl = clChildren.ElementAtOrDefault(0)
        End If
    End Sub

    ''' <summary>
    ''' Searches the whole document at any depth, while GetSDMXFirstNodeByName below only looks at
    ''' direct children.
    ''' </summary>
    Private Function GetSDMXNodesByName(document As XDocument, nodeName As String) As IEnumerable(Of XElement)
        Return document.Descendants().Where(Function(x) x.Name.LocalName = nodeName)
    End Function

    Private Function GetSDMXFirstNodeByName(root As XElement, nodeName As String) As XElement
        Return root.Elements().Where(Function(x) x.Name.LocalName = nodeName).FirstOrDefault()
    End Function

    ''' <summary>
    ''' Never returns Nothing: a missing element or attribute gives "", which is why callers test
    ''' for "" to detect absence.
    ''' </summary>
    Private Function GetAttributeValue(element As XElement, attributeName As String) As String
        Dim value As String = ""
        If Not element Is Nothing Then
            Dim attribute As XAttribute = element.Attribute(attributeName)
            If Not attribute Is Nothing Then
                value = attribute.Value
            End If
        End If
        Return value
    End Function

    Private Function GetDataflowName(dataflowElement As XElement) As String
        Dim name As String = ""
        Dim element As XElement = dataflowElement.Elements.FirstOrDefault(Function(e) e.Name.LocalName = "Name")
        If Not element Is Nothing Then
            name = element.Value
        End If
        Return name
    End Function

    Private Function GetCategoryName(categoryElement As XElement) As String
        Dim name As String = ""
        Dim element As XElement = categoryElement.Elements.FirstOrDefault(Function(e) e.Name.LocalName = "Name")
        If Not element Is Nothing Then
            name = element.Value
        End If
        Return name
    End Function

    Private Function GetCategorySchemeName(schemeElement As XElement) As String
        Dim name As String = ""
        Dim element As XElement = schemeElement.Elements.FirstOrDefault(Function(e) e.Name.LocalName = "Name")
        If Not element Is Nothing Then
            name = element.Value
        End If
        Return name
    End Function

    Private Function GetCategorySchemeDescription(schemeElement As XElement) As String
        Dim name As String = ""
        Dim element As XElement = schemeElement.Elements.FirstOrDefault(Function(e) e.Name.LocalName = "Description")
        If Not element Is Nothing Then
            name = element.Value
        End If
        Return name
    End Function

    ''' <summary>
    ''' Builds an id-keyed dictionary from every Dataflow element at any depth; when ids repeat, the
    ''' first element wins.
    ''' </summary>
    Private Function GetDataflows(dataflowDocument As XDocument) As Dictionary(Of String, Dataflow)
        Dim dataflows As IEnumerable(Of XElement) = Nothing

        Dim dataflowDictionary As New Dictionary(Of String, Dataflow)
        dataflows = GetSDMXNodesByName(dataflowDocument, "Dataflow")

        If Not dataflows Is Nothing Then
            For Each dataflowElement As XElement In dataflows
                ' AgencyId and DSDId both come from the first Ref found anywhere under the
                ' Dataflow, so they describe the same referenced structure.
                Dim newDataflow = New Dataflow With {
                    .Id = GetAttributeValue(dataflowElement, "id"),
                    .Version = GetAttributeValue(dataflowElement, "version"),
                    .AgencyId = GetAttributeValue(GetSDMXFirstDescendantByName(dataflowElement, "Ref"), "agencyID"),
                    .Name = GetDataflowName(dataflowElement),
                    .DSDId = GetAttributeValue(GetSDMXFirstDescendantByName(dataflowElement, "Ref"), "id")
                    }
                If Not dataflowDictionary.ContainsKey(newDataflow.Id) Then
                    dataflowDictionary.Add(newDataflow.Id, newDataflow)
                End If
            Next
        End If
        Return dataflowDictionary
    End Function

    Private Function GetSDMXFirstDescendantByName(root As XElement, nodeName As String) As XElement
        Return root.Descendants().Where(Function(x) x.Name.LocalName = nodeName).FirstOrDefault()
    End Function

    ''' <summary>
    ''' Reads only direct Category children, then recurses into each, so the nesting depth of the
    ''' result follows the XML. A repeated id at the same level makes Dictionary.Add throw.
    ''' </summary>
    Private Function GetCategories(rootCategoryElement As XElement) As Dictionary(Of String, Category)
        Dim categoryDictionary As New Dictionary(Of String, Category)
        Dim categories As IEnumerable(Of XElement) = rootCategoryElement.Elements().Where(Function(e) e.Name.LocalName = "Category")
        If Not categories.Any() Then
            Return categoryDictionary
        End If

        For Each categoryElement As XElement In categories
            Dim subCategories As Dictionary(Of String, Category) = GetCategories(categoryElement)
            Dim categoryId As String = GetAttributeValue(categoryElement, "id")
            Dim categoryName As String = GetCategoryName(categoryElement)

            Dim newCategory As New Category With {.Id = categoryId, .Name = categoryName}
            ' A leaf category keeps whatever Categories collection Category starts with, instead
            ' of receiving the new empty dictionary.
            If subCategories.Count > 0 Then
                newCategory.Categories = subCategories
            End If
            categoryDictionary.Add(categoryId, newCategory)
        Next

        Return categoryDictionary
    End Function

    ''' <summary>
    ''' Takes the CategorySchemes container and keys each direct CategoryScheme child by id; the
    ''' description is read but not stored on the scheme.
    ''' </summary>
    Private Function GetCategorySchemes(categorySchemesElement As XElement) As Dictionary(Of String, CategoryScheme)
        Dim categorySchemeDictionary As New Dictionary(Of String, CategoryScheme)
        Dim elements As IEnumerable(Of XElement) = categorySchemesElement.Elements().Where(Function(e) e.Name.LocalName = "CategoryScheme")
        For Each element As XElement In elements
            Dim schemeId As String = GetAttributeValue(element, "id")
            Dim schemeName As String = GetCategorySchemeName(element)
            Dim schemeDescription As String = GetCategorySchemeDescription(element)

            Dim newScheme = New CategoryScheme With {
                .Id = schemeId,
                .Name = schemeName
            }
            Dim categories As Dictionary(Of String, Category) = GetCategories(element)
            newScheme.Categories = categories

            categorySchemeDictionary.Add(schemeId, newScheme)
        Next

        Return categorySchemeDictionary
    End Function

    ''' <summary>
    ''' Pairs each dimension id with the filter segment at the same position, e.g. dimensions FREQ,
    ''' REF_AREA and filter "a.aus" give "FREQ=A.REF_AREA=AUS". Returns Nothing only when the DSD
    ''' has no DimensionList.
    ''' </summary>
    Private Function BuildSeriesKeyPairKey(filters As String, dsdId As String, agencyId As String)
        Dim dims = GetDimensions(dsdId, agencyId)
        If dims Is Nothing Then Return Nothing
        Dim seriesKey = ""
        For i As Integer = 0 To dims.Count - 1
            Dim dim_name As String = dims(i).ToString()
            Dim dim_val As String = filters.Split("."c)(i)
            seriesKey &= String.Format("{0}={1}.", dim_name, dim_val)
        Next

        seriesKey = seriesKey.TrimEnd("."c).ToUpper()
        Return seriesKey

    End Function

    ''' <summary>
    ''' Turns "REF_AREA=AUS,FRA.FREQ=A" into a positional key in DSD dimension order. With
    ''' dimensions FREQ, REF_AREA, MEASURE this gives "A.AUS+FRA." — commas become "+", and a
    ''' dimension with no filter leaves an empty slot.
    ''' </summary>
    Private Function BuildSeriesKey(filters As String, dsdId As String, agencyId As String)

        'get dimensions in order
        Dim dims = GetDimensions(dsdId, agencyId)
        If dims Is Nothing Then Return Nothing

        Dim htFilters As New Hashtable(StringComparer.InvariantCultureIgnoreCase)
        Dim parts = Split(filters, ".")

        ' With a single part there are no dots, so the whole filter is read as one name=value
        ' pair, e.g. "FREQ=A".
        If parts.Length > 1 Then
            For Each part As String In parts
                Dim kv = Split(part, "=")
                If kv.Length > 1 Then
                    Dim k As String = kv(0)
                    Dim v As String = kv(1)
                    ' Pairs with "*" in the name or value are dropped, so that dimension ends up
                    ' as an empty slot in the key.
                    If Not (k.Contains("*") Or v.Contains("*")) Then
                        htFilters.Add(k, v)
                    End If
                End If
            Next
        Else
            Dim kv = Split(filters, "=")
            If kv.Length > 1 Then
                Dim k As String = kv(0)
                Dim v As String = kv(1)
                If Not (k.Contains("*") Or v.Contains("*")) Then
                    htFilters.Add(k, v)
                End If
            End If
        End If

        Dim seriesKey As String = ""

        'loop through dimensions and pick out the right filter value to make series key
        Dim bFirst As Boolean = True
        ' Dimension names are lower-cased before the lookup; the case-insensitive table still
        ' matches filter keys typed in any case.
        For i = 0 To dims.Count - 1

            Dim dimName = dims.Item(i).ToString().ToLower()
            If dimName.StartsWith("freq") Then
                dimName = "freq"
                'name might be freq1, FREQ1 or freq2, freq2, etc
                'need to convert to FREQ
            End If

            If Not bFirst Then
                seriesKey &= "."
            End If
            bFirst = False

            Dim dimVal As String = ""

            ' The table ignores case, so filter keys match in any case.
            dimVal = htFilters(dimName)
            If dimVal = "*" Then
                'EViews does not like * in flat-file path and it gives an error
                dimVal = ""
            Else
                dimVal = Replace(dimVal, ",", "+")
            End If

            seriesKey &= dimVal
        Next

        'if seriesKey is all dots then turn it into empty string
        If seriesKey.Replace(".", "") = "" Then
            seriesKey = ""
        End If


        Return seriesKey.ToUpper()

    End Function

    ''' <summary>
    ''' Lists dimension ids in the document order of the Dimension elements inside the first
    ''' DimensionList, and that order sets the slot order of series keys. Returns an empty list for
    ''' an empty DSD and Nothing when there is no DimensionList, and only Nothing makes the key
    ''' builders give up.
    ''' </summary>
    Private Function GetDimensions(dsdId As String, agencyId As String)
        Dim dsdDocString As String = GetDSD(dsdId, agencyId)
        Dim dimensionIdList As List(Of String) = New List(Of String)
        If dsdDocString.Length = 0 Then
            Return dimensionIdList
        End If

        Dim dsdChildren = XDocument.Parse(dsdDocString).Descendants().Where(Function(x) x.Name.LocalName = "DimensionList")
        Dim dims As IEnumerable(Of XElement) = Nothing


        Dim htSeriesDimIndex As New Hashtable
        Dim dimLists As IEnumerable(Of XElement) = dsdChildren

        If dimLists.Count > 0 Then
            Dim dimList As XElement = dimLists.ElementAt(0)


            Dim dimList_Children = dimList.Descendants().Where(Function(z) z.Name.LocalName = "TimeDimension")

            ' Only Dimension elements are collected; the time dimension has a different local name
            ' and takes no slot.
            Dim dimChildren = dimList.Descendants().Where(Function(y) y.Name.LocalName = "Dimension" Or y.Name.LocalName = "structure:Dimension")
            dims = dimChildren

            For Each dimChild As XElement In dims

                Dim dimId As String = Util.myCAttStr(dimChild.Attribute("id"))
                dimensionIdList.Add(dimId)
            Next
        Else
            Return Nothing
        End If

        Return dimensionIdList
    End Function

    ''' <summary>
    ''' Returns the dimensions keyed by position, so iterating the SortedList follows DSD position
    ''' order. The code lists for all dimensions are fetched in parallel and the method completes
    ''' only after every fetch has finished.
    ''' </summary>
    Public Async Function GetDimensionCodeList(dsdDocString As String) As Task(Of SortedList)
        Dim dimCL As New SortedList()
        If String.IsNullOrEmpty(dsdDocString) Then
            Return dimCL
        End If

        Dim dsdChildren = XDocument.Parse(dsdDocString).Descendants().Where(Function(x) x.Name.LocalName = "DimensionList" Or x.Name.LocalName = "str:DimensionList")
        Dim dimChildren As IEnumerable(Of XElement) = Nothing
        If dsdChildren.Count > 0 Then
            Dim tasks = New List(Of Task)()

            dimChildren = dsdChildren.FirstOrDefault().Descendants().Where(Function(y) y.Name.LocalName = "Dimension" Or y.Name.LocalName = "structure:Dimension" Or y.Name.LocalName = "str:Dimension")

            For Each dimChild As XElement In dimChildren

                Dim dimId As String = Util.myCAttStr(dimChild.Attribute("id"))
                Dim dimPos As Integer = 1
                Dim dimPosAtt As XAttribute = dimChild.Attribute("position")
                ' A dimension without a position attribute takes the lowest unused key from 1
                ' upward; if 1 and 2 are taken, it gets 3. An explicit position that repeats an
                ' existing key makes SortedList.Add throw.
                If dimPosAtt Is Nothing Then
                    'the dimension does not have attribute position, search for a position which is not yet used.
                    Do While dimCL.ContainsKey(dimPos)
                        dimPos += 1
                    Loop
                Else
                    dimPos = Util.myCInt(dimPosAtt.Value)
                End If
                Dim cl As New DimCodeList
                cl.id = dimId
                cl.pos = dimPos
                cl.d = dimChild
                cl.cl = Nothing
                ' cl is declared inside the loop, so each task's lambda works on its own
                ' DimCodeList, and the entry is stored in dimCL while its fetch may still be
                ' running.
                tasks.Add(Task.Run(Sub() GetCodeList(cl)))
                dimCL.Add(dimPos, cl)

            Next

            ' Not resumed on the caller's context: GetDimensions1 waits on .Result from the UI thread.
            Await Task.WhenAll(tasks).ConfigureAwait(False)
        Else
            If enableLegacysearch Then
                Dim legacyService As New OECDLegacyService(New OECDLegacyRepository("http://stats.oecd.org/restsdmx/sdmx.ashx"))
                legacyService.GetDimensionCodeList(dsdDocString, dimCL)
            End If
        End If

        ' When the DSD has no DimensionList and the legacy flag is off, the SortedList is returned
        ' empty.
        Return dimCL

    End Function


End Class
