' Adapts Statistics Canada data to the SDMX service interface. It builds a Windows Forms tree of
' subjects and data cubes, downloads series for a dataset, and reads the attributes of one series.
' All remote content comes through the injected repository as JSON or XML text or as local file
' paths, which are parsed here with Newtonsoft JSON and LINQ to XML or passed to XmlDataReader.
' Subject codes grow by two digits per level, so a parent is found from a code's prefixes. Series
' keys are converted between positional form and dimension=value form using the dimension order
' read from the structure definition that GetDSD returns.
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Windows.Forms
Imports System.Xml
Imports System.Xml.Linq
Imports System.IO.Compression

Public Class StatCanService
    Implements ISDMXService

    ''' <summary>
    ''' Set once by the constructor. Every download and lookup in this class goes through it.
    ''' </summary>
    Private sdmxRepository As ISdmxRepository

    Public Sub New(sdmxRepository As ISdmxRepository)
        Me.sdmxRepository = sdmxRepository
    End Sub

    Public Sub EmptyFileCache() Implements ISDMXService.EmptyFileCache
        FileStorageCache.ClearCache("StatCan")
    End Sub


    Public Function GetAllDatasetsTree() As TreeNode Implements ISDMXService.GetAllDatasetsTree
        'For StatCan, The tree will be retrieved from Categories, which for each category have datasets.
        'In addition, The IDs will be xx (two-digited numbers).
        'So, We iterate through all categories, while building our hierarchical tree.
        'Responses:
        'https://www150.statcan.gc.ca/t1/wds/rest/getDataCubeList  returns the list of cubes with several attributes
        'https://www150.statcan.gc.ca/n1/en/type/data?getml=true returns the list of categories with subjects
        'We will first load the categories. Then will  assign the cubes to the ultimate nodes of the nested categories.
        'Tree: Category --> SubjectCode=2 digits.
        Dim datasets As List(Of Cube) = JsonConvert.DeserializeObject(Of List(Of Cube))(sdmxRepository.GetDatasetList())
        ' The cube list is deserialized first, but if the category request returns nothing the
        ' cubes are discarded and an empty node is returned.
        Dim catResponseRaw As String = sdmxRepository.GetCategorySchemes()

        'Some times this service is down!!
        If String.IsNullOrEmpty(catResponseRaw) Then
            Return New TreeNode() 'Empty tree
        Else
            Dim allCategories As List(Of JToken) = JObject.Parse(catResponseRaw)("object")("subject").Children.ToList()
            If allCategories Is Nothing Then
                Return New TreeNode() 'Empty tree
            Else
                ' The root only holds the two-digit top-level subjects. Its title becomes the
                ' label of the top tree node, and its code "0" is never used in lookups.
                Dim rootSubject As New Subject With {.SubjectCode = "0", .SubjectEn = "Categories", .Subjects = New Dictionary(Of String, Subject), .Tables = New List(Of Cube)}

                For Each subjectToken As JToken In allCategories
                    'Hierarchy Level is based on SubjectID
                    Dim s As Subject = subjectToken.ToObject(Of Subject)()
                    s.Subjects = New Dictionary(Of String, Subject)
                    s.Tables = New List(Of Cube)
                    If s.SubjectCode.Length > 2 Then
                        ' Example: "1301" starts at subject "13", and FindParentInSubjects returns
                        ' "13" because 4 is not greater than 2+2. "130101" starts at "13", steps
                        ' to "1301" and stops there. A child listed before its parent raises
                        ' KeyNotFoundException, which this loop does not catch.
                        FindParentInSubjects(s.SubjectCode, rootSubject.Subjects(s.SubjectCode.Substring(0, 2))).Subjects.Add(s.SubjectCode, s)
                    Else
                        rootSubject.Subjects.Add(s.SubjectCode, s)
                    End If
                Next

                'Add "Others" Category
                Dim othersCategory As New Subject With {.SubjectCode = "00", .Tables = New List(Of Cube), .Subjects = New Dictionary(Of String, Subject), .SubjectEn = "Others"}
                ' Cubes without any subject code collect here. The node is added after the
                ' category loop, so it sits last among the top-level subjects.
                rootSubject.Subjects.Add(othersCategory.SubjectCode, othersCategory)

                'Assign Cube to Categories
                For Each d As Cube In datasets
                    ' SubjectCode is a collection of codes. A cube with several codes is placed
                    ' under each subject it names.
                    If IsNullOrEmpty(d.SubjectCode) Then 'Empty Categories:
                        othersCategory.Tables.Add(d)
                    Else
                        For Each subjectCode As String In d.SubjectCode
                            If subjectCode Is Nothing Or subjectCode = "" Then
                                Continue For
                            End If
                            ' A code missing from the subject list leaves the cube out of that
                            ' subject only. A cube listing the same code twice is added twice.
                            Try
                                If subjectCode.Length > 2 Then
                                    ' The parent is found the same way as when the subjects were
                                    ' added, then the subject itself is taken from the parent by
                                    ' its full code.
                                    FindParentInSubjects(subjectCode, rootSubject.Subjects(subjectCode.Substring(0, 2))).Subjects(subjectCode).Tables.Add(d)
                                Else
                                    rootSubject.Subjects(subjectCode).Tables.Add(d)
                                End If
                            Catch ex As KeyNotFoundException
                            End Try
                        Next
                    End If
                Next

                ' Subjects with no cubes anywhere beneath them are pruned. If nothing is left,
                ' BuildCategoriesTree returns Nothing and a bare node is returned instead.
                Dim categoriesNode As TreeNode = BuildCategoriesTree(rootSubject)
                Return If(categoriesNode, New TreeNode())
            End If
        End If
    End Function

    Public Function GetDataBrowserUrl() As String Implements ISDMXService.GetDataBrowserUrl
        Return "https://www150.statcan.gc.ca/n1/en/type/data"
    End Function

    Public Function GetDatasetSeries(datasetId As String, ByRef dsdContent As String, Optional seriesFilter As String = "", Optional ByRef errorMsg As String = "", Optional ByRef cancellationToken As System.Threading.CancellationToken = Nothing) As Hashtable Implements ISDMXService.GetDatasetSeries
        Try
            Dim ht_series As New Hashtable
            'The service returns -all- observations with +special divisor for wildcardd
            seriesFilter = If(String.IsNullOrEmpty(seriesFilter), GetWildCardSeriesFilter(dsdContent), GetCanadaSeriesFilter(seriesFilter))
            Dim localfile As String = sdmxRepository.GetDatasetFile(datasetId, seriesFilter, cancellationToken)

            Dim xDsd As XDocument = Nothing

            ' The reader only probes whether the file holds a DataSet element with content. It is
            ' disposed before the file is opened again for the full read.
            Using reader As XmlReader = XmlFileReader.ExtractFirstElementAsReader(localfile, "DataSet")
                If reader Is Nothing OrElse Not reader.Read() OrElse reader.NodeType <> XmlNodeType.Element Then
                    errorMsg = "Server response is empty or invalid."
                    Return ht_series
                End If
            End Using

            If dsdContent.Length > 0 Then
                ' When dsdContent is empty, xDsd stays Nothing and the data reader gets no
                ' structure.
                xDsd = XDocument.Parse(dsdContent)
            End If

            ' All series read from the download are collected into ht_series under the selection
            ' "*".
            XmlDataReader.InitializeXmlDataReaderWS(localfile, xDsd, "message:GenericData", "2.1", datasetId).ReadSeriesSelection("*", ht_series, Nothing)
            Return ht_series
        Catch ex As OperationCanceledException
            ' Cancellation is marked in errorMsg and rethrown, while any other failure is turned
            ' into a message and an empty table.
            errorMsg = "cancelled"
            Throw ex
        Catch ex As Exception
            errorMsg = "An error has ocurred. Could not load series with the provided filters."
            Return New Hashtable()
        End Try
    End Function

    ''' <summary>
    ''' searchExpression is "&lt;dataflowId&gt;__&lt;key&gt;", for example "DF_123__1.2.3".
    ''' Without "__" False is returned. The key is either positional or a list of
    ''' dimension=value pairs, and each form is converted to the other.
    ''' </summary>
    Public Function GetSeriesAttributes(searchExpression As String, ByRef attr As Object, ByRef vals As Object, ByRef ids As Object)
        ' Example: "DF_123__1.2.3" gives dataflowId "DF_123" and key "1.2.3". Any text after a
        ' second "__" is ignored.
        Dim dataflowId As String = searchExpression.Split(New String() {"__"}, StringSplitOptions.None)(0)
        Dim key As String = searchExpression.Split(New String() {"__"}, StringSplitOptions.None).ElementAtOrDefault(1)

        If String.IsNullOrEmpty(dataflowId) OrElse String.IsNullOrEmpty(key) Then
            Return False
        End If

        ' Takes the part after the first underscore, so "DF_123" gives "Data_Structure_123", the
        ' same form used for the tree node tags. A dataflow id without an underscore makes this
        ' index fail.
        Dim dsdId As String = "Data_Structure_" + dataflowId.Split("_"c)(1)
        Dim sanitizedKey As String = key
        Dim keyPair As String = key

        ' A key with "=" after its first character is treated as pairs and gets a positional form.
        ' A key without "=" gets a pair form. A key that begins with "=" is kept unchanged in both
        ' forms.
        If key.IndexOf("=") > 0 Then
            sanitizedKey = BuildSeriesKey(key, dsdId)
        ElseIf key.IndexOf("=") = -1 Then
            keyPair = BuildSeriesKeyPairKey(key, dsdId)
        End If
        ' Either builder returns Nothing when the DSD has no DimensionList.
        If sanitizedKey Is Nothing OrElse keyPair Is Nothing Then
            Return False
        End If

        ' The download uses the positional key, while the series inside the file is looked up
        ' below by the pair form.
        Dim localfile As String = sdmxRepository.GetSingleSeries(dataflowId.ToUpper, sanitizedKey)
        Dim xDsd As XDocument = Nothing

        Using reader As XmlReader = XmlFileReader.ExtractFirstElementAsReader(localfile, "DataSet")
            If reader Is Nothing OrElse Not reader.Read() OrElse reader.NodeType <> XmlNodeType.Element Then
                Return False
            End If
        End Using

        ' No DSD is passed here, because xDsd is never assigned in this method.
        Dim xrdr As GenericTSXmlDataReader = CType(XmlDataReader.InitializeXmlDataReaderWS(localfile, xDsd, "message:GenericData", "2.1", dataflowId), GenericTSXmlDataReader)

        Dim dic As New Dictionary(Of String, String)
        Dim ht_attr As New Hashtable(StringComparer.InvariantCultureIgnoreCase)
        Dim series As XElement = xrdr.GetSeriesByKey(keyPair, Nothing, Nothing)
        xrdr.ReadObject(series, ht_attr, dic, Nothing)

        Util.ConvertHT_2_ObjectArray(attr, ht_attr)
        Util.ConvertHT_2_ObjectArray(dic, vals, ids)

        Return True
    End Function

    ''' <summary>
    ''' Returns the dimension ids in document order from the first DimensionList. That order defines
    ''' the positions of a series key. The result is an empty list when the DSD text is empty, and
    ''' Nothing when no DimensionList exists.
    ''' </summary>
    Private Function GetDimensions(dsdId As String)
        Dim dsd As Object = GetDSD(dsdId)
        Dim lstDimensions As List(Of String) = New List(Of String)
        If String.IsNullOrEmpty(dsd) Then
            Return lstDimensions
        End If
        Dim allNodes As IEnumerable(Of XElement) = XDocument.Parse(dsd).Descendants()
        Dim oNodes As IEnumerable(Of XElement) = allNodes.Where(Function(x) x.Name.LocalName = "DimensionList")
        Dim selNodes As IEnumerable(Of XElement) = Nothing
        Dim myht As New Hashtable
        If oNodes.Count > 0 Then
            Dim node As XElement = oNodes.ElementAt(0)
            Dim elements As IEnumerable(Of XElement) = node.Descendants().Where(Function(x) x.Name.LocalName = "TimeDimension")
            ' Only elements named Dimension are kept, so the TimeDimension does not take a key
            ' position.
            elements = node.Descendants().Where(Function(x) x.Name.LocalName = "Dimension" Or x.Name.LocalName = "structure:Dimension")
            Dim selDimensionNodes = elements
            For Each dm As XElement In selDimensionNodes
                Dim dmID As String = ""
                Dim attr As XAttribute
                attr = dm.Attribute("id")
                dmID = Util.myCAttStr(attr)
                lstDimensions.Add(dmID)
            Next
        Else
            Return Nothing
        End If
        Return lstDimensions
    End Function

    Public Function GetDSD(dsdId As String, Optional agencyName As String = "") As Object Implements ISDMXService.GetDSD
        Return sdmxRepository.GetDSD(dsdId, "")
    End Function

    ''' <summary>
    ''' Example: dimensions [GEO, FREQ, UOM] and "1.2.3" give "GEO=1.FREQ=2.UOM=3". Extra key parts
    ''' are ignored, and a key with fewer parts than there are dimensions makes the Split index
    ''' fail.
    ''' </summary>
    Private Function BuildSeriesKeyPairKey(filters As String, dsdId As String)
        Dim myDimensions = GetDimensions(dsdId)
        If myDimensions Is Nothing Then Return Nothing
        Dim myVal = ""
        For i = 0 To myDimensions.Count - 1
            Dim k As String = myDimensions(i).ToString
            Dim v As String = filters.Split("."c)(i)
            myVal += String.Format("{0}={1}.", k, v)
        Next
        myVal = myVal.TrimEnd("."c).ToUpper
        Return myVal
    End Function

    ''' <summary>
    ''' Example: dimensions [GEO, FREQ, UOM] and "geo=1.uom=3" give "1..3". Unnamed dimensions stay
    ''' empty, and the result is upper-cased.
    ''' </summary>
    Private Function BuildSeriesKey(filters As String, dsdId As String)
        Dim myDimensions = GetDimensions(dsdId)
        If myDimensions Is Nothing Then Return Nothing
        Dim ht As New Hashtable(StringComparer.InvariantCultureIgnoreCase)
        Dim arr = Split(filters, ".")
        Dim k As String
        Dim v As String
        ' A single pair contains no dot, so it is split on "=" directly.
        If arr.Length > 1 Then
            For Each f In arr
                Dim arr2 = Split(f, "=")
                If arr2.Length > 1 Then
                    k = arr2(0)
                    v = arr2(1)

                    ' Pairs with "*" in the name or value are dropped, which leaves their position
                    ' empty in the key.
                    If Not k.Contains("*") And Not v.Contains("*") Then
                        ' A dimension named twice makes Hashtable.Add throw.
                        ht.Add(k, v)
                    End If

                End If
            Next
        Else
            arr = Split(filters, "=")
            If arr.Length > 1 Then
                k = arr(0)
                v = arr(1)
                If Not k.Contains("*") And Not v.Contains("*") Then
                    ht.Add(k, v)
                End If
            End If
        End If

        Dim myKey = ""
        Dim nodot = True
        For i = 0 To myDimensions.Count - 1
            Dim dmID As String = myDimensions(i).ToString.ToLower
            ' Any dimension whose id starts with "freq" is matched against a pair named "freq".
            If dmID.StartsWith("freq") Then
                dmID = "freq"
            End If
            If Not nodot Then myKey += "."
            nodot = False
            Dim dimVal = ""
            ' The Hashtable ignores case, so names are found whatever their case, including
            ' a mixed-case name such as "Geo".
            dimVal = ht(dmID)
            If dimVal = "*" Then
                dimVal = ""
            Else
                ' Several values for one dimension become "+"-joined, for example "1,2" becomes
                ' "1+2".
                dimVal = Replace(dimVal, ",", "+")
            End If
            myKey += dimVal
        Next
        ' A key made only of separators, for example "..", is returned as an empty string.
        If myKey.Replace(".", "") = "" Then myKey = ""
        Return myKey.ToUpper
    End Function

    Private Function GetCanadaSeriesFilter(seriesFilter As String) As String
        Dim filter As String = ""
        For Each k As String In seriesFilter.Split("."c)
            ' An empty position, including one left by a trailing dot, becomes "+", for example
            ' "A." becomes "A.+".
            If k = "" Then k = "+"
            filter += String.Format("{0}.", k)
        Next
        filter = filter.TrimEnd("."c)
        Return filter
    End Function

    Private Function GetWildCardSeriesFilter(dsdContent As String) As String
        ' To maximize available data, a "+" which acts as wild card is passed for every dimension.
        Try
            Dim allNodes As IEnumerable(Of XElement) = XDocument.Parse(dsdContent).Descendants()
            Dim oNodes As IEnumerable(Of XElement) = allNodes.Where(Function(x) x.Name.LocalName = "DimensionList" Or x.Name.LocalName = "str:DimensionList")
            Dim selectNodes As IEnumerable(Of XElement) = oNodes.ElementAt(0).Descendants()
            ' Counts the Dimension elements under the first DimensionList. Any failure, such as
            ' unparsable text or no DimensionList at all, ends in the catch and returns an empty
            ' filter.
            Dim dn As Integer = selectNodes.Where(Function(x) x.Name.LocalName = "Dimension" Or x.Name.LocalName = "structure:Dimension" Or x.Name.LocalName = "str:Dimension").Count()
            Dim filter As String = ""
            For ct As Integer = 1 To dn
                filter += "+."
            Next
            filter = filter.TrimEnd("."c)
            Return filter
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Moves down two digits per level until the code is exactly two longer than the current
    ''' parent's code. Each intermediate code must already be among the parent's Subjects, or the
    ''' lookup throws.
    ''' </summary>
    Private Function FindParentInSubjects(subjectCode As String, currentParent As Subject) As Subject
        If subjectCode.Length > currentParent.SubjectCode.Length + 2 Then
            Dim subjectCode2 As String = subjectCode.Substring(0, currentParent.SubjectCode.Length + 2)
            Dim currentParent2 As Subject = currentParent.Subjects(subjectCode2)
            Return FindParentInSubjects(subjectCode, currentParent2)
        Else
            Return currentParent
        End If
    End Function

    Private Function IsNullOrEmpty(collection As System.Collections.ICollection)
        If collection Is Nothing OrElse collection.Count = 0 Then Return True
        Return False
    End Function


    ''' <summary>
    ''' Builds the tree depth first, adding child subjects before the subject's own cubes. A subject
    ''' that yields no child nodes and holds no cubes returns Nothing, so its parent leaves it out.
    ''' </summary>
    Private Function BuildCategoriesTree(rootSubject As Subject) As TreeNode

        If IsNullOrEmpty(rootSubject.Subjects) And IsNullOrEmpty(rootSubject.Tables) Then
            Return Nothing
        End If

        Dim parentNode As New TreeNode
        parentNode.Text = rootSubject.SubjectEn

        If Not IsNullOrEmpty(rootSubject.Subjects) Then
            For Each s As Subject In rootSubject.Subjects.Values
                Dim subjectTreenode As TreeNode = BuildCategoriesTree(s)
                If subjectTreenode IsNot Nothing Then
                    parentNode.Nodes.Add(subjectTreenode)
                End If
            Next
        End If

        If Not IsNullOrEmpty(rootSubject.Tables) OrElse Not IsNullOrEmpty(parentNode.Nodes) Then
            For Each d As Cube In rootSubject.Tables
                Dim newDatasetNode As New TreeNode
                newDatasetNode.Text = String.Format("{0} ({1})", d.CubeTitleEn, d.ProductId)
                ' The tag derives all ids from ProductId. Product 123 gives "DF_123" and
                ' "Data_Structure_123", and Archived is True only when the cube's Archived value
                ' equals 1.
                newDatasetNode.Tag = New Dataflow With {
                .Id = String.Format("DF_{0}", d.ProductId),
                    .Name = d.CubeTitleEn,
                    .DSDId = String.Format("Data_Structure_{0}", d.ProductId),
                    .AgencyId = "StatCan",
                .Archived = d.Archived = 1
            }
                parentNode.Nodes.Add(newDatasetNode)
            Next
        End If

        ' A subject whose sub-subjects were all pruned and that holds no cubes ends with no nodes,
        ' so it is dropped.
        Return If(IsNullOrEmpty(parentNode.Nodes), Nothing, parentNode)

    End Function

End Class
