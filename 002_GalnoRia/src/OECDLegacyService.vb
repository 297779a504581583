' Serves legacy OECD.Stat datasets through the ISDMXService contract by reading XML from an
' ISdmxRepository supplied at construction. A dataset list becomes a tree of Dataflow nodes, and
' DSD XML is parsed into ordered dimension names and code lists. Those dimensions drive two key
' builders that turn a user filter into either a positional dot key or a DIM=VALUE pair key.
' GetSeriesValuesAndAttributes ties these together: it splits a dataset__filter expression, builds
' both key forms, fetches one series, finds it with an XmlDataReader and returns its attributes,
' values and ids through ByRef arguments.
Imports System.Threading
Imports System.Xml

''' <summary>
''' Implementation of the OECD.Stat service APIs in legacy versions.
'''  </summary>
Public Class OECDLegacyService
    Implements ISDMXService

    ''' <summary>
    ''' Source of dataset lists, DSDs and series XML; it is set once by the constructor and used by
    ''' every fetching method.
    ''' </summary>
    Private sdmxRepository As ISdmxRepository

    Public Sub New(repository As ISdmxRepository)
        sdmxRepository = repository
    End Sub

    Public Sub EmptyFileCache() Implements ISDMXService.EmptyFileCache
        Throw New NotImplementedException()
    End Sub

    ''' <summary>
    ''' Each KeyFamily element in the dataset list becomes one child node whose Tag is a Dataflow.
    ''' The KeyFamily id serves as both the dataflow id and the DSD id. With no KeyFamily, the root
    ''' is returned with no text and no children.
    ''' </summary>
    Public Function GetAllDatasetsTree() As TreeNode Implements ISDMXService.GetAllDatasetsTree
        Dim tnRoot As New TreeNode
        Dim dfList = CType(sdmxRepository.GetDatasetList, XDocument).Descendants.Where(Function(x) x.Name.LocalName = "KeyFamily" Or x.Name.LocalName = "message:KeyFamily")
        Dim agencyId As String
        Dim ns As DSDStructureInfo
        Dim dfId As String
        For Each el In dfList
            agencyId = el.Attribute("id").Value
            Exit For
        Next
        ns = New DSDStructureInfo
        If dfList.Count > 0 Then
            tnRoot.Text = "OECD.Stat datasets (legacy)"
            For Each el In dfList
                'get id and name
                dfId = Util.myCAttStr(el.Attribute("id"))
                Dim dfName = Util.GetSubName(el, dfId, "en", "Name")
                Dim agencyIdCr = Util.myCAttStr(el.Attribute("agencyID")) 'typically OECD

                ' The agency is fixed to OECD whatever the agencyID attribute holds, so code
                ' reading the node Tag always sees OECD.
                Dim df As New Dataflow With {.AgencyId = "OECD", .Name = dfName, .Id = dfId, .DSDId = dfId}

                Dim tn As New TreeNode
                tn.Tag = df
                tn.Text = String.Format("(Legacy) {0}({1})", dfName, dfId)
                tnRoot.Nodes.Add(tn)
            Next
        End If

        Return tnRoot
    End Function

    Public Function GetDataBrowserUrl() As String Implements ISDMXService.GetDataBrowserUrl
        Throw New NotImplementedException()
    End Function

    ''' <summary>
    ''' The agencyId argument is not passed on; the repository is always asked with an empty agency.
    ''' </summary>
    Public Function GetDSD(dsdId As String, Optional agencyId As String = "") As Object Implements ISDMXService.GetDSD
        Return sdmxRepository.GetDSD(dsdId, "")
    End Function

    ''' <summary>
    ''' Fills dimCodeLists with one DimCodeList per Dimension under the first Components element,
    ''' keyed by 1-based position so the SortedList's index order matches DSD order. Each entry
    ''' pairs the Dimension element with the CodeList whose id equals its codelist attribute, or
    ''' leaves cl unset if none matches. An empty string leaves the list untouched.
    ''' </summary>
    Public Sub GetDimensionCodeList(dsdDocString As String, ByRef dimCodeLists As SortedList)
        If String.IsNullOrEmpty(dsdDocString) Then
            Exit Sub
        End If

        'Get codelists from KeyFamily
        'Get codes from codelist
        Dim objDoc = XDocument.Parse(dsdDocString)

        Dim elCodeLists As IEnumerable(Of XElement)

        ' Only CodeList elements inside the first CodeLists element are searched.
        elCodeLists = objDoc.Descendants.Where(Function(z) z.Name.LocalName = "CodeLists" Or z.Name.LocalName = "message:CodeLists").ElementAtOrDefault(0).Descendants.Where(Function(x1) x1.Name.LocalName = "CodeList")
        Dim elCLComponenets As IEnumerable(Of XElement)
        elCLComponenets = objDoc.Descendants.Where(Function(x) x.Name.LocalName = "Components")
        Dim elComponents As IEnumerable(Of XElement)
        elComponents = elCLComponenets.ElementAtOrDefault(0).Descendants.Where(Function(x) x.Name.LocalName = "Dimension")
        Dim dimCount As Integer = elComponents.Count

        Dim elTimeDim = elCLComponenets.ElementAtOrDefault(0).Descendants.Where(Function(z) z.Name.LocalName = "TimeDimension")

        If dimCount > 0 Then
            Dim index As Integer = 1
            For Each el In elComponents
                Dim dtName As String = Util.myCAttStr(el.Attribute("conceptRef"))
                Dim clName As String = Util.myCAttStr(el.Attribute("codelist"))

                Dim objDcl As New DimCodeList
                objDcl.id = dtName
                objDcl.pos = index
                objDcl.d = el
                For Each cl In elCodeLists
                    If Util.myCAttStr(cl.Attribute("id")).Equals(clName) Then
                        objDcl.cl = cl
                        Exit For
                    End If
                Next
                dimCodeLists.Add(index, objDcl)
                index += 1
            Next
        End If
    End Sub

    ''' <summary>
    ''' Returns the conceptRef of each Dimension under the first Components element, in DSD order
    ''' and lower-cased; empty input gives an empty list.
    ''' </summary>
    Public Function GetDimensionsList(dsdDocString As String) As List(Of String)
        Dim sl As New List(Of String)

        If String.IsNullOrEmpty(dsdDocString) Then
            Return sl
        End If

        Dim objDoc = XDocument.Parse(dsdDocString)
        Dim elComponents = objDoc.Descendants. _
                                Where(Function(x) x.Name.LocalName = "Components").ElementAtOrDefault(0).Descendants. _
                                Where(Function(x) x.Name.LocalName = "Dimension")
        Dim dimCount As Integer = elComponents.Count

        If dimCount > 0 Then
            For Each el In elComponents
                Dim dtName As String = Util.myCAttStr(el.Attribute("conceptRef"))
                sl.Add(dtName.ToLower)
            Next
        End If

        Return sl
    End Function

    ''' <summary>
    ''' Fetches the dataset file filtered by seriesFilter and returns an empty Hashtable if it holds
    ''' no DataSet element; otherwise every series ("*") is read into the table. dsdContent is
    ''' parsed only when non-empty, else the reader gets no DSD.
    ''' </summary>
    Public Function GetDatasetSeries(datasetId As String, ByRef dsdContent As String, Optional seriesFilter As String = "", Optional ByRef errorMsg As String = "", Optional ByRef cancellationToken As CancellationToken = Nothing) As Hashtable Implements ISDMXService.GetDatasetSeries
        Dim ht As New Hashtable
        Dim txtFiltered As String = sdmxRepository.GetDatasetFile(datasetId, seriesFilter, cancellationToken)
        Dim dsdDoc As XDocument = Nothing
        ' This reader only probes for a DataSet start element and is disposed before the full text
        ' goes to the data reader.
        Using xr = XmlFileReader.ExtractFirstElementAsReader(txtFiltered, "DataSet", Nothing)
            If xr Is Nothing OrElse Not xr.Read OrElse Not xr.NodeType = XmlNodeType.Element Then
                Return ht
            End If
        End Using
        If dsdContent.Length > 0 Then
            dsdDoc = XDocument.Parse(dsdContent)
        End If

        Dim xdr As XmlDataReader
        xdr = XmlDataReader.InitializeXmlDataReaderWS(txtFiltered, dsdDoc, "message:MessageGroup", "2.0", datasetId)

        xdr.ReadSeriesSelection("*", ht, Nothing)

        Return ht
    End Function

    ''' <summary>
    ''' Returns False, as an Object, when the expression lacks either part, the fetched text has no
    ''' DataSet, or no series matches. Returns True after filling attr from the series attributes
    ''' and vals and ids from its dimension values.
    ''' </summary>
    Public Function GetSeriesValuesAndAttributes(searchExpression As String, ByRef attr As Object, ByRef vals As Object, ByRef ids As Object) As Object
        ' search expression must be in this format datasetId__seriesFilter
        Dim datasetName As String = searchExpression.Split(New String() {"__"}, StringSplitOptions.None)(0)
        Dim seriesFilter As String = searchExpression.Split(New String() {"__"}, StringSplitOptions.None).ElementAtOrDefault(1)
        If String.IsNullOrEmpty(datasetName) OrElse String.IsNullOrEmpty(seriesFilter) Then
            Return False
        End If
        Dim datasetId As String = datasetName
        Dim key As String = seriesFilter
        Dim keypairkey = seriesFilter
        ' The filter arrives in one of two forms and the other form is derived from it. With
        ' pairs, e.g. "location=AUS.freq=Q", key becomes the positional key sent to the repository
        ' and the pairs stay as keypairkey. With only dots, e.g. "AUS.Q", that text is the
        ' repository key and keypairkey becomes "LOCATION=AUS.FREQUENCY=Q". A filter starting with
        ' "=" gets neither conversion.
        If seriesFilter.IndexOf("=") > 0 Then
            key = BuildSeriesKey(seriesFilter, datasetId)
        ElseIf seriesFilter.IndexOf("=") = -1 Then
            ' no key/value pairs, i.e only dots
            keypairkey = BuildSeriesKeyPairKey(seriesFilter, datasetId)
        End If

        Dim txtFiltered As String = sdmxRepository.GetSingleSeries(datasetName.ToUpper, key)

        Dim dsdDoc As XDocument = Nothing

        Dim xdr As GenericXmlDataReader

        Dim sr As XElement
        Dim dims As Dictionary(Of String, String)
        Dim htOut As Hashtable

        Using xr = XmlFileReader.ExtractFirstElementAsReader(txtFiltered, "DataSet", Nothing)
            If xr Is Nothing OrElse Not xr.Read OrElse Not xr.NodeType = XmlNodeType.Element Then
                Return False
            End If
        End Using
        xdr = XmlDataReader.InitializeXmlDataReaderWS(txtFiltered, dsdDoc, "message:MessageGroup", "2.0", datasetName)
        dims = New Dictionary(Of String, String)
        ' Attribute names in the output table match without regard to case.
        htOut = New Hashtable(StringComparer.InvariantCultureIgnoreCase)
        ' The DSD's lower-cased dimension names go with the pair key to pick the series out of the
        ' fetched data.
        Dim lsDims As List(Of String) = GetDimensionsList(GetDSD(datasetId, ""))
        sr = xdr.GetSeriesByKey(keypairkey, Nothing, lsDims)
        If sr Is Nothing Then
            Return False
        End If

        xdr.ReadObject(sr, htOut, dims, Nothing)

        Util.ConvertHT_2_ObjectArray(attr, htOut)
        Util.ConvertHT_2_ObjectArray(dims, vals, ids)
        Return True
    End Function

    ''' <summary>
    ''' Pairs each DSD dimension, in order, with the segment at the same position in a dot-separated
    ''' filter. For dimensions LOCATION and SUBJECT, filter "aus.gdp" gives
    ''' "LOCATION=aus.SUBJECT=gdp.", then "LOCATION=AUS.SUBJECT=GDP" after trimming and
    ''' upper-casing. The filter needs at least as many segments as the DSD has dimensions; extra
    ''' segments are dropped.
    ''' </summary>
    Private Function BuildSeriesKeyPairKey(filters As String, dsdId As String) As Object
        Dim dims As New SortedList
        GetDimensionCodeList(GetDSD(dsdId, ""), dims)

        Dim keypairkey As String = ""
        For d = 0 To dims.Count - 1
            Dim dimName As String = CType(dims.GetByIndex(d), DimCodeList).id
            Dim val As String = filters.Split("."c)(d)
            keypairkey &= $"{dimName}={val}."
        Next
        keypairkey = keypairkey.TrimEnd("."c).ToUpper
        Return keypairkey
    End Function

    ''' <summary>
    ''' Turns dim=value filters into a positional key with one dot-separated slot per DSD dimension,
    ''' in DSD order, upper-cased.
    ''' </summary>
    Private Function BuildSeriesKey(filters As String, dsdId As String) As Object
        Dim dims As New SortedList
        GetDimensionCodeList(GetDSD(dsdId, ""), dims)

        Dim ht As New Hashtable(StringComparer.InvariantCultureIgnoreCase)

        ' Each dot segment is one dim=value pair. Segments without "=", or with "*" on either
        ' side, are ignored, since a wildcard has the same effect as an empty slot. Hashtable.Add
        ' throws if the same dimension appears twice, whatever its case.
        Dim dimLike As String() = Split(filters, ".")
        If dimLike.Length > 1 Then
            For Each dl As String In dimLike
                Dim pair As String() = Split(dl, "=")
                If pair.Length > 1 Then
                    Dim dimId As String = pair(0)
                    Dim val As String = pair(1)
                    If Not dimId.Contains("*") And Not val.Contains("*") Then
                        ht.Add(dimId, val)
                    End If

                End If
            Next
        Else
            'one filter
            Dim pair As String() = Split(filters, "=")
            If pair.Length > 1 Then
                Dim dimId As String = pair(0)
                Dim val As String = pair(1)
                If Not dimId.Contains("*") And Not val.Contains("*") Then
                    ht.Add(dimId, val)
                End If
            End If
        End If

        'get keys in order of dimensions from datakey and filters
        Dim datakey As String = ""
        Dim first As Boolean = True

        For d = 0 To dims.Count - 1
            Dim dimName As String = CType(dims.GetByIndex(d), DimCodeList).id.ToLower
            ' Any dimension whose name begins with freq is looked up as plain "freq", so a filter
            ' for e.g. FREQUENCY must use that key.
            If dimName.StartsWith("freq") Then
                dimName = "freq"
            End If

            If Not first Then
                datakey = datakey & "."
            End If
            first = False

            'get the value of each dimension. Remove any * as they have the same effect as no value
            Dim val As String = ""
            ' The table ignores case, so filter ids are found in any case.
            val = ht.Item(dimName)
            If val = "*" Then
                val = ""
            Else
                ' Commas become plus signs, SDMX's OR between codes, and a dimension with no
                ' filter leaves its slot empty. For dimensions LOCATION, SUBJECT and FREQUENCY,
                ' filter "location=AUS,NZL.freq=Q" gives "AUS+NZL..Q".
                val = Replace(val, ",", "+")
            End If
            datakey = datakey & val
        Next

        ' A key of dots only, e.g. ".." when no filter matched any dimension, is reduced to an
        ' empty string.
        If datakey.Replace(".", "") = "" Then
            datakey = ""
        End If
        Return datakey.ToUpper
    End Function

End Class
