' Fetches SDMX data from statistical web services and turns object identifiers shaped like
' "DATASET__SELECTION" into series attributes and values. For the agency names "StatCan" and
' "OECD" (and, in GetData, also "ECB" and "Eurostat"), work is handed to per-agency service
' objects. For any other agency, GetDataSetData resolves the dataset, builds a data URL from the
' selection and downloads the file. GetSeriesInformation and SearchFileSeries then parse that file
' and register an XmlDataReader in sdmxDataReaders under the lowercase dataset id.
' ReadSeriesInFile and ReadSeriesAttributesInFile later look that reader up by the text before
' "__" and pick one series, either by key or by an "s<n>" position. The remaining members download
' and cache dataflow lists and data structure definitions, and read dimension lists from them.
Imports System.IO
Imports System.IO.Compression
Imports System.Net
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions
Imports System.Threading
Imports System.Windows.Forms
Imports System.Xml
Imports System.Xml.Linq
Imports EViewsEdxNet

Public Class SDMXWebServiceParser

    ''' <summary>
    ''' Carries an HttpWebRequest and its response through the async state of a request, so that
    ''' RespCallback can find the request and store the decoded body in responseContent.
    ''' </summary>
    Public Class RequestState
        Public request As HttpWebRequest
        Public response As HttpWebResponse
        Public responseContent As String
    End Class

    ''' <summary>
    ''' Keyed by lowercase dataset id, which is the text before the first "__" of an object id.
    ''' SearchFileSeries fills it, and GetSdmxReaderFromObjectId reads from it.
    ''' ReadSeriesAttributesInFile clears it on every call, and ReadSeriesInFile clears it when
    ''' bNewSearch is set. Init replaces it with an empty table.
    ''' </summary>
    Private sdmxDataReaders As Hashtable = Nothing

    ''' <summary>
    ''' Base service address. GetData strips "/metadata" from it in place, so that change also
    ''' affects every later call on this instance.
    ''' </summary>
    Private serverUrl As String

    ''' <summary>
    ''' Appended to serverUrl for dataflow list requests. Its exact value also chooses the URL
    ''' scheme: "/GetKeyFamily/all" selects the "/GetData/" form, and text containing "dataflow" is
    ''' rewritten into the data structure path.
    ''' </summary>
    Private serverUrlPostfix As String = ""

    ''' <summary>
    ''' GetDataSetData throws once more than this many datasets match a search expression.
    ''' </summary>
    Private Const SearchMaxDataSources As Integer = 3

    ''' <summary>
    ''' ReadSeriesInFile upper-cases or lower-cases the object id by this setting before it parses
    ''' any part of the id.
    ''' </summary>
    Private conversion As DataSourceCaseConvert

    Public mhtBulkSeriesCache As New Hashtable

    ''' <summary>
    ''' Handed to each frmWait that DownloadData creates.
    ''' </summary>
    Private defaultEncodingType As DataEncodingType

    ''' <summary>
    ''' Appended by Util.AddDefaultQueryParams to every data URL and to every DownloadData URL. When
    ''' it is Nothing, no parameters are added.
    ''' </summary>
    Private defaultQueryParameters As Dictionary(Of String, String)

    ''' <summary>
    ''' Shared by all instances. It starts unsignalled, and RespCallback and TimeoutCallback set it
    ''' to wake whichever thread waits on a download.
    ''' </summary>
    Private Shared mAllDoneDownloadData As New ManualResetEvent(False)

    ''' <summary>
    ''' Compared with exact, case-sensitive literals ("StatCan", "OECD", "ECB", "Eurostat", "Insee")
    ''' to choose per-agency branches throughout the class.
    ''' </summary>
    Private agencyName As String

    Public Sub New(webServiceURL As String, urlPostfix As String,
                   operation As DataSourceCaseConvert, agencyName As String,
                   Optional dataEncodingType As DataEncodingType = DataEncodingType.None,
                   Optional ByRef defQueryParams As Dictionary(Of String, String) = Nothing)
        serverUrl = webServiceURL
        serverUrlPostfix = urlPostfix
        conversion = operation
        defaultEncodingType = dataEncodingType
        defaultQueryParameters = defQueryParams
        Me.agencyName = agencyName
        ' Init has to run last, so that sdmxDataReaders exists before any search registers a
        ' reader in it.
        Me.Init()

    End Sub


    ''' <summary>
    ''' Resets the reader table, then uses reflection on the private members of UriParser to clear
    ''' one flag bit on the shared http and https parsers. Because those parsers are shared, the
    ''' change applies to every Uri parsed in the process afterwards, not only to this instance.
    ''' </summary>
    Public Sub Init()
        sdmxDataReaders = New Hashtable

        Dim getSyntax As System.Reflection.MethodInfo =
            GetType(UriParser).GetMethod("GetSyntax",
                                         Reflection.BindingFlags.NonPublic Or
                                         Reflection.BindingFlags.Static)

        Dim flagsField As System.Reflection.FieldInfo =
            GetType(UriParser).GetField("m_Flags",
                                        Reflection.BindingFlags.Instance Or
                                        Reflection.BindingFlags.NonPublic)

        ' If the runtime lacks either private member, the flag change is skipped silently and only
        ' the reader table is reset.
        If (getSyntax IsNot Nothing) And (flagsField IsNot Nothing) Then
            For Each scheme In {"http", "https"}
                Dim parser As UriParser = getSyntax.Invoke(Nothing, New Object() {scheme})
                If parser IsNot Nothing Then
                    ' The flag word is written back only when the bit is currently set, so later
                    ' calls to Init leave the parsers untouched.
                    Dim flagsValue As Integer = flagsField.GetValue(parser)
                    ' Clear the CanonicalizeAsFilePath attribute
                    If (flagsValue And &H1000000) <> 0 Then flagsField.SetValue(parser, flagsValue And (Not &H1000000))
                End If
            Next
        End If

    End Sub


    ''' <summary>
    ''' Builds a reader over a downloaded data file and its parsed DSD, registers it under the
    ''' lowercase dataset id, and asks it to put the series matching searchExpression into htAtt.
    ''' Returns False when no reader could be built or nothing matched. The htAtt entries become the
    ''' hit table that GetDataSetData returns.
    ''' </summary>
    Public Function SearchFileSeries(ByVal sdmxDataFile As String, ByVal sdmxDSD As XDocument, ByVal sdmxDataFileType As String, ByVal sdmxDataFileVersion As String, ByVal searchExpression As String, ByRef htAtt As Hashtable, datasetId As String, Optional filter As String = Nothing) As Boolean
        Dim bFound As Boolean
        Dim rdr As XmlDataReader

        rdr = XmlDataReader.InitializeXmlDataReaderWS(sdmxDataFile, sdmxDSD, sdmxDataFileType, sdmxDataFileVersion, datasetId)
        ' Registration comes before the null check. A reader that fails to initialise therefore
        ' replaces any earlier reader for the same dataset with Nothing, and later lookups for
        ' that dataset return Nothing.
        sdmxDataReaders(datasetId.ToLower()) = rdr

        If Not rdr Is Nothing Then
            ' The ".SDMX" suffix is removed without regard to case before matching. For example,
            ' "EXR.sdmx__M" becomes "EXR__M".
            searchExpression = ReplaceWithStringComparison(searchExpression, ".SDMX", "", StringComparison.InvariantCultureIgnoreCase)
            bFound = rdr.ReadSeriesSelection(searchExpression, htAtt, filter)
            If Not bFound Then
                Return False
            Else
                Return True
            End If
        Else
            Return False
        End If

    End Function


    ''' <summary>
    ''' Fills attr with the attributes of one series and no values. The two delegating agencies pass
    ''' Nothing for values and ids. Any other agency always rebuilds its reader: the cache is
    ''' cleared, GetDataSetData downloads and registers the dataset again, and the series is then
    ''' chosen from the first hit, from the key after "__", or from an "s&lt;n&gt;" position.
    ''' </summary>
    Public Function ReadSeriesAttributesInFile(ByVal id As String, ByRef attr As [Object], Optional bNewSearch As Boolean = False) As Boolean

        If (agencyName = "StatCan") Then

            ' A new service and repository are created on every call, so nothing is kept between
            ' calls on this branch.
            Dim author As StatCanService = New StatCanService(New StatCanadaRepository($"https://www150.statcan.gc.ca/t1/wds"))
            Return author.GetSeriesAttributes(id, attr, Nothing, Nothing)


        ElseIf (agencyName = "OECD") Then
            Dim repository As OECDRepository = New OECDRepository("https://sdmx.oecd.org/public/rest")
            Dim author As OECDService = New OECDService(repository)
            Return author.GetSeriesValuesAndAttributes(id, attr, Nothing, Nothing)
        Else
            ' not statCan
            sdmxDataReaders.Clear()

            Dim emptyErrorMsg = ""
            Dim emptyContentType = ""

            ' GetDataSetData throws a COMException when no dataset or too many datasets match, and
            ' this method does not catch it. Its hit enumerator is used below before the selector
            ' text.
            Dim dataReader As System.Collections.IDictionaryEnumerator = GetDataSetData(id, emptyErrorMsg, emptyContentType)

            Dim rdr As XmlDataReader = GetSdmxReaderFromObjectId(id)
            Dim byIndex As Boolean = True

            Dim typeName As String = Nothing

            If Not rdr Is Nothing Then
                id = id.ToLower()
                byIndex = True
                ' Takes the text after the first "__", for example "m.usd" from "ecb__m.usd".
                ' Without any "__", IndexOf gives -1, so the substring starts at character 1.
                Dim tSelIndex = id.Substring(id.IndexOf("__") + 2)

                ' Only a lowercase "s" can occur here, because the id was lower-cased. TrimStart
                ' removes every leading "s", so both "s12" and "ss12" select position 12, while
                ' "sx" stays a key.
                If tSelIndex.StartsWith("s") Then
                    Dim t As String = tSelIndex
                    t = t.TrimStart("s"c)
                    If IsNumeric(t) Then
                        byIndex = False
                        tSelIndex = t
                    End If
                End If

                'If the alpha sort character is 'a' or less look for a type name
                'ECB__M__ECB.EXR.D.USD.EUR.SP00.A__i__AE.1 

                If Regex.Matches(id, "[a-z]__[a-z]").Count > 2 Then
                    Dim i = id.LastIndexOf("__")
                    typeName = id.Substring(i + 2)
                End If

                ' Anything after "@" is a query suffix and not part of the key, so "m.usd@x" is
                ' reduced to "m.usd".
                If tSelIndex.Contains("@") Then
                    Dim i As Integer = tSelIndex.IndexOf("@")
                    tSelIndex = tSelIndex.Substring(0, i)
                End If

                Dim attrs As New Hashtable(StringComparer.InvariantCultureIgnoreCase)
                Dim s As XElement
                Dim key As String
                ' When GetDataSetData returned hits, the first entry the enumerator yields wins
                ' over the selector text. Its key is lower-cased and split on "__", and element 1
                ' is used, so every hit key must contain "__".
                If Not dataReader Is Nothing AndAlso dataReader.MoveNext Then
                    key = dataReader.Key.ToString().ToLower().Split(New String() {"__"}, StringSplitOptions.None)(1)
                    s = rdr.GetSeriesByKey(key, Nothing, Nothing)
                ElseIf byIndex Then
                    ' The full lowercase id goes to the reader together with the key text.
                    s = rdr.GetSeriesByKey(tSelIndex, id, Nothing)
                Else
                    ' Positions are one-based in the id, so "s1" asks the reader for series 0.
                    s = rdr.GetSeriesByIndex(CInt(tSelIndex) - 1)
                End If

                ' An unknown key or an out-of-range position gives no element, and the method
                ' reports failure without touching attr.
                If (s Is Nothing) Then
                    Return False
                End If
                rdr.ReadObjectAttributes(s, attrs, False)

                ' A type name found in the id is recorded as the attribute "type" with the value
                ' "alpha".
                If (typeName IsNot Nothing) Then attrs.Add("type", "alpha")

                ' Only for this agency, a frequency code "T" is rewritten to "Q". Other codes and
                ' other agencies keep the value read from the file.
                If agencyName = "Insee" Then
                    If (attrs.ContainsKey("freq")) Then
                        If attrs.Item("freq") = "T" Then
                            attrs("freq") = "Q"
                        End If
                    End If
                End If
                ' The case-insensitive attribute table is converted into the object array that the
                ' caller receives through attr.
                Util.ConvertHT_2_ObjectArray(attr, attrs)

                Return True
            Else
                Return False
            End If

        End If

    End Function


    ''' <summary>
    ''' Returns the attributes of one series in attr and its observations in the parallel arrays
    ''' vals and ids. The two delegating agencies answer directly. Any other agency reuses the
    ''' reader cached for the dataset unless bNewSearch is set; otherwise it downloads the dataset
    ''' first, then selects the series by key, by the first hit, or by "s&lt;n&gt;" position.
    ''' </summary>
    Public Function ReadSeriesInFile(ByVal id As String, ByRef attr As [Object], ByRef vals As [Object], ByRef ids As [Object], Optional bNewSearch As Boolean = False) As Boolean


        If (agencyName = "StatCan") Then

            Dim author As StatCanService = New StatCanService(New StatCanadaRepository($"https://www150.statcan.gc.ca/t1/wds"))
            Return author.GetSeriesAttributes(id, attr, vals, ids)


        ElseIf (agencyName = "OECD") Then
            Dim repository As OECDRepository = New OECDRepository("https://sdmx.oecd.org/public/rest")
            Dim author As OECDService = New OECDService(repository)
            Return author.GetSeriesValuesAndAttributes(id, attr, vals, ids)

        Else
            ' not statCan
            ' If vbNewSearch (which is value passed by eviews) then we clear the SDMX
            ' file cache.
            Dim serId As String = Nothing
            Dim byIndex As Boolean = True

            ' Splits off a query suffix. For example, "DS__M.USD@a=1.b=2" leaves id "DS__M.USD"
            ' and serId "a=1.b=2", which GetDataSetData later appends to the data URL as
            ' "?a=1&b=2".
            If id.Contains("@") And Not agencyName = "OECD" Then
                Dim i = id.IndexOf("@")
                serId = id.Substring(i + 1)
                id = id.Substring(0, i)
            End If

            Dim rdr As XmlDataReader = GetSdmxReaderFromObjectId(id)
            If Not rdr Is Nothing Then
                ' A new search drops every cached reader, not just this dataset's reader, which
                ' forces the download below.
                If bNewSearch Then
                    sdmxDataReaders.Clear()
                    rdr = Nothing
                End If
            End If

            Dim typeName As String = Nothing

            ' The case conversion happens before the "__" and "s<number>" parsing. The type-name
            ' pattern only matches lower-case text.
            If conversion = DataSourceCaseConvert.Upper Then
                id = id.ToUpper()
            ElseIf conversion = DataSourceCaseConvert.Lower Then
                id = id.ToLower()
            End If
            Dim selIdentifier As String = ""

            ' Without "__" the selector stays empty. The download below is still attempted, and
            ' afterwards the COMException suggests the same id with "*" appended.
            If id.Contains("__") Then
                selIdentifier = id.Substring(id.IndexOf("__") + 2)

                ' Both cases of "s" are trimmed here, because the case conversion above may have
                ' upper-cased the id. "S3" and "s3" both select position 3.
                If selIdentifier.StartsWith("s", StringComparison.OrdinalIgnoreCase) Then
                    Dim t As String = selIdentifier
                    t = t.TrimStart("s"c, "S"c)
                    If IsNumeric(t) Then
                        byIndex = False
                        selIdentifier = t
                    End If
                End If

                'If the alpha sort character is 'a' or less look for a type name
                'ECB__M__ECB.EXR.D.USD.EUR.SP00.A__i__AE.1

                If Regex.Matches(id, "[a-z]__[a-z]").Count > 2 Then
                    Dim i = id.LastIndexOf("__")
                    typeName = id.Substring(i + 2)
                End If

            End If

            ' This stays Nothing when a cached reader is reused, so the first-hit path at the key
            ' choice applies only right after a fresh download.
            Dim dataReader As System.Collections.IDictionaryEnumerator = Nothing

            If rdr Is Nothing Then

                Dim emptyErrorMsg2 = ""
                Dim emptyContentType = ""

                ' Any failure while downloading or parsing is swallowed here. rdr then stays
                ' Nothing, and the method returns False, unless the selector is empty, in which
                ' case it throws.
                Try
                    ' A series chosen by position needs the whole dataset ("DS__*").
                    dataReader = GetDataSetData(If(byIndex, id, Split(id, "__")(0) + "__*"), emptyErrorMsg2, emptyContentType, serId)
                    ' The ".SDMX" suffix is removed, in any case, before the dataset part is used
                    ' to look up the reader that the download registered.
                    id = ReplaceWithStringComparison(id, ".SDMX", "", StringComparison.InvariantCultureIgnoreCase)
                    rdr = GetSdmxReaderFromObjectId(id)
                Catch ex As Exception
                End Try
            End If

            If selIdentifier = "" Then
                Throw New System.Runtime.InteropServices.COMException(id + " not found.  Try " + id + "*", -2147219385)
            End If

            ' With no reader, because the download failed or nothing was registered, the method
            ' falls through to return False.
            If Not rdr Is Nothing Then

                Dim s As XElement
                Dim key As String
                If byIndex Then
                    Dim s1() = Split(id, "__")
                    ' The comparison with "SERIES_BDM" is case-sensitive, so this path is taken
                    ' only when the id is upper case and has exactly two "__" parts. The whole id
                    ' is then used as the key.
                    If s1.Length = 2 And s1(0).Equals("SERIES_BDM") Then
                        s = rdr.GetSeriesByKey(id, id, Nothing)
                    ElseIf Not dataReader Is Nothing AndAlso dataReader.MoveNext Then
                        ' The key is the part after the first "__" of the first hit, as in
                        ' ReadSeriesAttributesInFile.
                        key = dataReader.Key.ToString().ToLower().Split(New String() {"__"}, StringSplitOptions.None)(1)
                        s = rdr.GetSeriesByKey(key, Nothing, Nothing)
                    Else
                        s = rdr.GetSeriesByKey(selIdentifier, Nothing, Nothing)
                    End If
                Else
                    ' Converts the one-based "s<n>" number into the reader's zero-based position.
                    s = rdr.GetSeriesByIndex(CInt(selIdentifier) - 1)
                End If

                If (s IsNot Nothing) Then
                    Dim extendedchar As New Dictionary(Of String, String)
                    Dim attrs As New Hashtable(StringComparer.InvariantCultureIgnoreCase)
                    ' ReadObject fills attrs with series attributes and extendedchar with
                    ' observations keyed by their ids. typeName is passed through and may be
                    ' Nothing.
                    rdr.ReadObject(s, attrs, extendedchar, typeName)
                    Util.ConvertHT_2_ObjectArray(attr, attrs)
                    ' The observation dictionary is split into two parallel arrays, values and
                    ' their ids, for the caller.
                    Util.ConvertHT_2_ObjectArray(extendedchar, vals, ids)
                    Return True
                End If
            End If
            Return False
        End If

    End Function

    ''' <summary>
    ''' Query the web service to get the list of datasets in a datasource
    ''' </summary>
    ''' <param name="searchExpression"></param>
    ''' <param name="rsErrorMsg"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetDataSetData(ByVal searchExpression As String, ByRef rsErrorMsg As String, Optional ByRef lsContentType As String = Nothing, Optional filterDates As String = Nothing) As System.Collections.IDictionaryEnumerator

        ' Resolves a search expression of the form "DATASET__SELECTION" into series hits. It
        ' chooses the datasets, turns the selection into a key path, downloads each dataset's data
        ' with that path, and collects the series hits of all datasets into one table keyed by
        ' series id. On the way, the reader for each dataset is registered in sdmxDataReaders. It
        ' throws a COMException when no dataset or too many datasets match, when a data file
        ' carries a server error footer, or when any error message is still set at the end.
        Dim alldatasets As Hashtable = New Hashtable(StringComparer.InvariantCultureIgnoreCase)
        Dim datasets As ArrayList = New ArrayList
        Dim isWildCardSearch As Boolean
        Dim dsetSearch As String = ""
        Dim dimSearchString As String = ""

        Dim allDsContent As String = ""
        ' The "/<AGENCY_ID>" placeholder is dropped, so the list request asks for dataflows of all
        ' agencies.
        Dim url As String = Replace(serverUrl + serverUrlPostfix, "/<AGENCY_ID>", "")

        Dim selections As Hashtable = New Hashtable
        Dim dimsCol As ArrayList = New ArrayList
        Dim selectionString As String = ""

        ' An expression of 255 characters or more loses its last "."-separated part. For example,
        ' "...A.B.C" becomes "...A.B".
        If searchExpression.Length >= 255 Then
            Dim index = searchExpression.LastIndexOf(".")
            If index > 0 Then
                searchExpression = searchExpression.Substring(0, index)
            End If
        End If
        ' A "*" anywhere in the expression makes dataset matching use Like patterns and changes
        ' which error code is used when nothing matches.
        isWildCardSearch = searchExpression.Contains("*")

        ' Empty parts from repeated "__" are packed to the front below. For example,
        ' "EXR____M.USD" yields {"EXR", "M.USD"}.
        Dim s = Split(searchExpression, "__")

        Dim i As Integer
        Dim lastIndex As Integer = -1
        'Remove any empty elements in the Split array
        For i = 0 To s.Length - 1
            If Not s(i) = "" Then
                lastIndex = lastIndex + 1
                s(lastIndex) = s(i)
            End If
        Next
        ' ReDim Preserve keeps the packed parts and drops the leftovers.
        ReDim Preserve s(Math.Max(lastIndex, 0)) ' an empty expression keeps s(0) = ""

        ' The dataflow list is skipped only when a dataset and a selection are both given without
        ' "*". A bare "EXR" therefore fetches the list and matches by substring.
        If s.Length > 1 AndAlso Not s(0).Contains("*") AndAlso Not s(1).Contains("*") Then
            dsetSearch = s(0)
            datasets.Add(dsetSearch)

        Else
            ' The list is fetched without a wait dialog, through the shared content cache.
            allDsContent = GetDataSetList(Nothing, url, rsErrorMsg, lsContentType, False)
            If allDsContent.Length = 0 Then
                If rsErrorMsg.Length > 0 Then
                    Throw New COMException(rsErrorMsg, -2147219387)
                Else
                    Throw New COMException("Unable to retrieve Datasets (2) ", -2147219387)
                End If
            End If

            ReadAllDataSets(allDsContent, alldatasets)
            For Each de As DictionaryEntry In alldatasets
                Dim dseturl As String = de.Key.ToString()
                Dim isMatch As Boolean = False
                If isWildCardSearch Then
                    ' Wildcard mode applies VB Like to both sides upper-cased, so "EX*" matches
                    ' "EXR" but not "XEXR".
                    isMatch = dseturl.ToUpper() Like s(0).ToUpper()
                Else
                    ' Without "*" the test is for a substring, so "EX" matches "EXR" and also any
                    ' longer id containing it. That can push the match count past the limit.
                    If InStr(dseturl.ToUpper(), s(0).ToUpper(), CompareMethod.Binary) > 0 Then
                        isMatch = True
                    End If
                End If
                If isMatch Then
                    datasets.Add(dseturl)
                End If
            Next
        End If

        ' Rejoins all parts after the first. For example, {"DS", "A", "B"} gives s(1) = "A__B",
        ' and s keeps its length of 3.
        If s.Length > 2 Then
            s(1) = String.Join("__", s.Skip(1))
        End If

        If datasets.Count = 0 Then
            If isWildCardSearch Then
                Throw New COMException("No dataset found", -2147219465)
            Else
                Throw New COMException("Example message", -2147220491)

            End If

        ElseIf datasets.Count > SearchMaxDataSources Then
            If isWildCardSearch Then
                Throw New COMException("Too many matches", -2147219465)
            Else
                Throw New COMException("Too many matches", -2147220491)
            End If
        End If
        ' Positional mode stays on until some dot part contains "=".
        Dim searchDimensions As Boolean = True

        ' Dot parts of the form "dim=val" become selections unless either side contains "*". Any
        ' part with "=" switches positional mode off. So "FREQ=*" adds no selection, turns
        ' positional mode off, and leads to a request for the whole dataset.
        If s.Length >= 2 Then
            dimSearchString = s(1)
            Dim p() = Split(dimSearchString, ".")

            If p.Length > 1 Then
                For Each dimsel In p
                    Dim dimId As String
                    Dim selId As String

                    Dim e() = Split(dimsel, "=")

                    If e.Length > 1 Then
                        dimId = e(0)
                        selId = e(1)
                        'Forget "*" as a value from the series name, instead change to ALL 06-Feb-2013
                        'so that only LIKE statements produced
                        If (Not dimId.Contains("*")) And Not selId.Contains("*") Then
                            ' A dimension id that appears twice makes Hashtable.Add throw
                            ' ArgumentException.
                            selections.Add(dimId, selId)
                        End If
                        searchDimensions = False
                    ElseIf e.Length = 0 Then
                        searchDimensions = False
                    End If
                Next
            Else
                ' A selection with no dots can still be one "dim=val" pair, such as "FREQ=M".
                ' Plain text with neither "." nor "=" keeps positional mode on.
                Dim dimId As String
                Dim selId As String
                Dim dims() = Split(dimSearchString, "=")

                If dims.Length > 1 Then
                    dimId = dims(0)
                    selId = dims(1)
                    'Forget "*" (see above)
                    If (Not dimId.Contains("*")) And Not selId.Contains("*") Then
                        selections.Add(dimId, selId)
                    End If
                    searchDimensions = False
                End If
            End If
        End If


        Dim dimServerName As String
        Dim serverDimValue As String
        Dim ds As SdmxWSDatasetInfo

        ' Collects hits across all datasets. A later dataset's entry replaces an earlier one that
        ' has the same key.
        Dim seriesInfo As Hashtable = New Hashtable


        ' Download only one dataset at one time (the required one).
        For Each singleDataSet As String In datasets

            Dim dsdid As String = ""
            Dim seriesSelection As String = "*"


            ' Only do the slow function GetDimensions if user has entered a dimension
            ' id with a wildcard or a selection with a wildcard

            If selections.Count > 0 Or searchDimensions Then

                ' Only fetch the datasets if neccessary

                If (allDsContent.Length <= 0) Or (alldatasets.Count = 0) Then
                    url = Replace(url, "/<AGENCY_ID>", "")
                    allDsContent = GetDataSetList(Nothing, url, rsErrorMsg, lsContentType, False)
                    If allDsContent.Length = 0 Then
                        If rsErrorMsg.Length > 0 Then
                            Throw New COMException(rsErrorMsg, -2147219387)
                        Else
                            Throw New COMException("Unable to retrieve Datasets (3) ", -2147219387)
                        End If
                    End If
                    ReadAllDataSets(allDsContent, alldatasets)
                End If

                ' The table filled by ReadAllDataSets compares keys case-sensitively, so the
                ' lowercase id is tried first and then the uppercase one.
                singleDataSet = ReplaceWithStringComparison(singleDataSet, ".SDMX", "", StringComparison.InvariantCultureIgnoreCase)
                ds = alldatasets.Item(singleDataSet.ToLower())
                If (ds Is Nothing) Then
                    singleDataSet = singleDataSet.ToUpper()
                    ds = alldatasets.Item(singleDataSet)

                End If
                ' A dataset missing from the list is skipped, but the message stays in rsErrorMsg.
                ' That makes the method throw at the end even if other datasets produced hits.
                If ds Is Nothing Then
                    rsErrorMsg = String.Format("Could not find dataset {0}", singleDataSet)
                    Continue For
                End If

                Dim KeyFamilyID As String = ""

                If Not ds Is Nothing Then
                    ' The agency and version of the dataflow are the defaults. The first "Ref"
                    ' descendant then overrides the agency with its own agencyID and gives the
                    ' structure id. The version is used later in the data path of the
                    ' "/data/agency,dataset,version" form.
                    dsdid = ds.agencyID
                    seriesSelection = ds.version
                    Dim dsd As XElement = Util.FindFirstNode(ds.xml_element, "Ref")
                    If Not dsd Is Nothing Then
                        KeyFamilyID = Util.myCAttStr(dsd.Attribute("id"))
                        dsdid = Util.myCAttStr(dsd.Attribute("agencyID"))
                    End If
                End If

                ' When no "Ref" element supplied a structure id, the KeyFamilyRef value captured
                ' by ReadAllDataSets is used instead.
                If KeyFamilyID.Length = 0 Then
                    'Our web service reads we need to get the DSD name from the 
                    'dataflow list as we are not using the KeyFamily
                    If Not ds.keyfamilyID Is Nothing AndAlso ds.keyfamilyID.Length > 0 Then
                        KeyFamilyID = ds.keyfamilyID
                    End If
                End If

                Dim errmsg As String = ""

                If Not ds Is Nothing Then
                    ' dimsCol receives the dimension ids in DSD order. errmsg is local, so a
                    ' failed structure download shows up only as an empty dimension list.
                    dimsCol = GetDimensions(Nothing, dsdid, KeyFamilyID, errmsg, dsetSearch)
                End If

                ' Update search criteria, if user input dimensions into the object name the name 
                ' would have chnaged.
                dimSearchString = ""
                Dim firstDim As Boolean = True

                If searchDimensions Then

                    ' Positional key: the i-th dot part of s(1) is paired with the i-th DSD
                    ' dimension. For dims {FREQ, CURRENCY} and "EXR__M.USD", searchExpression
                    ' becomes "EXR__CURRENCY=USD.FREQ=M": the pairs go in ascending order, as
                    ' BuildSeriesKeyFromAttributes keys the hits. Missing or empty dot parts are
                    ' open ("*"), so "EXR__M" and "EXR__*" select every series with FREQ M, or every series.
                    searchExpression = s(0) + "__"
                    Dim i1 As Integer
                    Dim keyParts() As String = If(s.Length > 1, s(1), "").Split(".")
                    Dim pairs As New List(Of String)
                    For i1 = 0 To dimsCol.Count - 1
                        dimServerName = dimsCol.Item(i1).ToString()
                        serverDimValue = If(i1 < keyParts.Length AndAlso keyParts(i1) <> "", keyParts(i1), "*")
                        pairs.Add((dimServerName + "=" + serverDimValue).ToUpper())
                    Next
                    pairs.Sort(StringComparer.Ordinal)

                    searchExpression = (searchExpression + String.Join(".", pairs)).ToUpper()

                    ' The URL gets the key path as the user typed it, upper-cased (for example
                    ' "M.USD"), while searchExpression carries the sorted pairs used to match hits
                    ' locally.
                    selectionString = If(s.Length > 1, s(1), "").ToUpper
                Else

                    ' Named mode builds one dot-separated slot per DSD dimension, in DSD order.
                    ' Each slot looks up the selection by the lower-case dimension id and then by
                    ' the upper-case one, so a mixed-case key such as "Currency" never matches.
                    ' For dims {FREQ, CURRENCY, TYPE} and {CURRENCY: "USD,GBP"}, the result is
                    ' ".USD+GBP.".
                    For i = 0 To dimsCol.Count - 1
                        dimServerName = dimsCol.Item(i).ToString().ToLower()
                        ' Any dimension id that begins with "freq" is looked up as "freq", so a
                        ' selection written as FREQ=... fills it.
                        If dimServerName.StartsWith("freq") Then
                            dimServerName = "freq"
                        End If
                        If Not firstDim Then
                            dimSearchString = dimSearchString & "."
                        End If
                        firstDim = False
                        Dim serverDimValueStr As String = ""

                        serverDimValueStr = CStr(selections.Item(dimServerName))
                        If serverDimValueStr Is Nothing Then
                            serverDimValueStr = CStr(selections.Item(dimServerName.ToUpper()))
                        End If

                        'FIX problems caused be the freq code being confused as "all"
                        ' In EXR, the freq dimension (first dimension)
                        ' can be "ALL" even though troughout the rest of the dataflow, the
                        ' freq dimension is defined. Therefore, an "ALL" search will always
                        ' pick up an entry with a different FREQ variable.  Setting freq as its
                        ' single value means that we exclude quarterly data which does not
                        ' conform to the ALL specification. 28-Oct-2014


                        If serverDimValueStr = "*" Then
                            ' A "*" value leaves its slot empty, which means no restriction on
                            ' that dimension. Comma lists become "+", meaning any of the listed
                            ' codes.
                            serverDimValueStr = ""
                        Else
                            serverDimValueStr = Replace(serverDimValueStr, ",", "+")
                        End If
                        dimSearchString = dimSearchString & serverDimValueStr
                    Next
                    ' A key made only of empty slots, such as "..", becomes "", so no key path is
                    ' added and the whole dataset is requested.
                    If dimSearchString.Replace(".", "") = "" Then
                        dimSearchString = ""
                    End If
                    selectionString = dimSearchString.ToUpper()
                End If

            ElseIf s.Length = 2 And s(0).Equals("SERIES_BDM") Then
                ' For "SERIES_BDM__X", the raw text X is sent as the key path, and no dimensions
                ' are fetched.
                selectionString = s(1)

            End If

            Dim errInf As String = ""

            ''Main url
            Dim dataUrl As String = serverUrl

            ' Don't need to escape special characters e.g. + and , all we need is the data set id and
            ' any dimensions we are searching for.
            If serverUrlPostfix.Equals("/GetKeyFamily/all") Then
                ' Four URL forms are chosen by the server settings: "/GetData/ds",
                ' "/CompactData/ds" with any "DS-" prefix removed, "/data/agency,ds,version" and
                ' "/data/ds". The key path, if any, is then appended after "/", for example
                ' "/data/EXR/M.USD".
                dataUrl = dataUrl + "/GetData/" + singleDataSet
            ElseIf serverUrl.Equals("http://dataservices.imf.org/REST/SDMX_XML.svc") Then
                Dim imfDatasetExpression As String = ReplaceWithStringComparison(singleDataSet, "DS-", "", StringComparison.InvariantCultureIgnoreCase)
                dataUrl = dataUrl + "/CompactData/" + imfDatasetExpression
            ElseIf serverUrl.Equals("https://sdmx.oecd.org/public/rest") Then
                dataUrl += String.Format("/data/{0},{1},{2}", dsdid, singleDataSet, seriesSelection)
            Else
                dataUrl = dataUrl + "/data/" + singleDataSet
            End If
            ' Add the dimensions
            If selectionString.Length > 0 Then
                dataUrl = dataUrl + "/" + selectionString
            End If

            ' The "@" suffix from ReadSeriesInFile arrives dot-separated, and the dots become "&"
            ' in the query. For example, "a=1.b=2" becomes "?a=1&b=2". A Nothing or empty value
            ' adds nothing.
            If filterDates > "" Then
                filterDates = filterDates.Replace(".", "&")
                dataUrl = dataUrl + "?" + filterDates
            End If

            If Not defaultQueryParameters Is Nothing Then
                dataUrl = Util.AddDefaultQueryParams(dataUrl, defaultQueryParameters)
            End If

            ' The downloader returns a local file path, or "" when the download fails. errInf is
            ' local and is not reported.
            Dim fname As String = SDMXDownloader.DownloadFile(dataUrl, agencyName, SDMXResourceType.Dataset, errInf, Nothing, Nothing)
            ' A failed download (e.g. no data for this dataset) skips to the next dataset.
            If fname = "" Then
                Continue For
            End If

            Dim firstDataReader As XmlReader = Nothing
            Dim contentFound As Boolean = False

            '' Make sure the downloaded content is usable by checking the first xml element.
            firstDataReader = XmlFileReader.ExtractFirstElementAsReader(fname, "DataSet", Nothing)

            ' A response without a DataSet element is treated as a server error when it has a footer.
            ' The Text elements under the footer Message are joined, one per line, into the exception.
            ' Without a footer, the file goes on to be searched like any other.
            contentFound = firstDataReader IsNot Nothing AndAlso firstDataReader.Read() AndAlso firstDataReader.NodeType = XmlNodeType.[Element]

            If Not contentFound Then
                ' All Footer elements are taken. Only the first descendant of the first footer is
                ' inspected for the message text.
                Dim dataerr As IEnumerable(Of XElement) = XmlFileReader.ExtractElementsFromGzipXmlStream(fname, "Footer")
                Dim errorMessage As String = ""
                If dataerr.Count > 0 Then
                    Dim msgnode As XElement = dataerr.Descendants.First()
                    ' This assumes message is returned in a footer
                    If (msgnode.Name.LocalName.Equals("Message")) Then
                        For Each el In msgnode.Descendants.Where(Function(y) y.Name.LocalName = "Text")
                            If errorMessage > "" Then
                                errorMessage = errorMessage + vbNewLine
                            End If
                            errorMessage = errorMessage + el.Value
                        Next
                    Else
                        errorMessage = "An unexpected error was returned: " + dataerr.Value
                    End If
                    Throw New COMException(errorMessage, -2147219465)
                End If
            End If

            ' The reader may be Nothing when no DataSet element existed and no footer made the
            ' method throw.
            firstDataReader?.Close()

            Dim sdmxDataFileType2 As String = ""
            ' The series of every dataset processed are collected. GetSeriesInformation also
            ' registers a reader in sdmxDataReaders under the dataset id.
            For Each found As DictionaryEntry In GetSeriesInformation(-1, fname, sdmxDataFileType2, singleDataSet, searchExpression, Nothing)
                seriesInfo(found.Key) = found.Value
            Next
            'seriesinfo is the hashtable containing all Dataset series.
            'The key is the ID, the object is the location path within the hashtable containing the ID

        Next

        ' Any message set by a list download or a missing dataset turns the whole call into a
        ' COMException, even when hits were collected.
        If rsErrorMsg.Length > 0 Then
            Throw New COMException(rsErrorMsg, -2147219465)
        Else
            Return seriesInfo.GetEnumerator
        End If

    End Function


    ''' <summary>
    ''' Replaces every non-overlapping occurrence of search, scanning left to right and using the
    ''' given comparison. For example, with ".SDMX" and a case-insensitive comparison,
    ''' "ds.sdmx.Sdmx" becomes "ds". Text between matches is copied unchanged.
    ''' </summary>
    Public Shared Function ReplaceWithStringComparison(ByVal input As String, ByVal search As String, ByVal replace As String, comparison As StringComparison) As String
        Dim sb As New System.Text.StringBuilder
        Dim index As Integer = 0
        Dim pos As Integer = input.IndexOf(search, comparison)
        Do While pos <> -1
            sb.Append(input.Substring(index, pos - index))
            sb.Append(replace)
            pos += search.Length
            index = pos
            pos = input.IndexOf(search, pos, comparison)
        Loop
        sb.Append(input.Substring(index))
        Return sb.ToString()
    End Function

    Public Function GetSdmxReaderFromObjectId(ByVal objectId As String) As XmlDataReader
        ' Only the dataset part is used, lower-cased, so "ECB__M.USD" looks up "ecb". A key that
        ' is not present returns Nothing from the Hashtable.
        Dim dSdmxId = Split(objectId, "__")(0).ToLower()
        Return sdmxDataReaders.Item(dSdmxId)
    End Function

    ''' <summary>
    ''' Download the list of all dataflows in the dataprovider
    ''' If called from the EViews GUI, then a wait dialog is displayed
    ''' if background is called from the EViews name, vdDisplayWait is false so that
    ''' no GUI is displayed
    ''' </summary>
    ''' <param name="rfrmParent"></param>
    ''' <param name="vsURL"></param>
    ''' <param name="rsErrorMsg"></param>
    ''' <param name="rsContentType"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetDataSetList(ByRef rfrmParent As Control,
                                   ByVal vsURL As String, ByRef rsErrorMsg As String,
                                   Optional ByRef rsContentType As String = Nothing,
                                   Optional ByVal vDisplayWait As Boolean = True) As String

        ' Goes through DownloadData with the Dataflow resource type and caching on, so a repeated
        ' list request is answered from the file cache.
        Return DownloadData(rfrmParent, vsURL, rsErrorMsg, SDMXResourceType.Dataflow, rsContentType, "Getting dataset list...", vDisplayWait, True)

    End Function

    ''' <summary>
    ''' Parses a structure message into SdmxWSDatasetInfo entries keyed by id. When the text is not
    ''' XML, it returns "" and leaves the caller's table untouched. Otherwise it replaces the
    ''' caller's table with a new one that compares keys case-sensitively. Dataflow elements are
    ''' used when present, and older KeyFamily elements otherwise. The returned string is the input
    ''' unchanged, or "" on a parse failure.
    ''' </summary>
    Public Function ReadAllDataSets(contents As String, ByRef alldatasets As Hashtable) As String

        Dim xdoc As XDocument
        Dim datasets As IEnumerable(Of XElement)

        Try
            xdoc = XDocument.Parse(contents)
        Catch ex As Exception
            contents = ""
            Return contents
        End Try

        datasets = (From x In xdoc.Descendants() Where x.Name.LocalName = "Dataflow")

        alldatasets = New Hashtable

        ' Dataflow elements take priority. KeyFamily elements are read only when the message
        ' contains no Dataflow element at all.
        If Not datasets.Count = 0 Then

            Dim row As XElement
            Dim dfId As String
            Dim dfName As String
            Dim dfVersion As String
            Dim dfAgency As String
            Dim keyFamilyId As String
            Dim keyfamilys As IEnumerable(Of XElement)

            Dim sds As SdmxWSDatasetInfo

            For Each row In datasets
                dfId = Util.myCAttStr(row.Attribute("id"))
                dfName = Util.GetSubName(row, dfId, "en", "Name")
                dfVersion = Util.myCAttStr(row.Attribute("version"))
                dfAgency = Util.myCAttStr(row.Attribute("agencyID"))
                keyFamilyId = ""
                'Find the DSD ID
                keyfamilys = row.Descendants.Where(Function(x) x.Name.LocalName = "KeyFamilyRef")
                ' Takes the text of the first child element under any KeyFamilyRef, which becomes
                ' the fallback structure id for GetDataSetData.
                If keyfamilys.Elements.Count > 0 Then
                    keyFamilyId = keyfamilys.Elements.ElementAt(0).Value
                End If
                ' With duplicate ids, the first occurrence wins and later ones are ignored.
                sds = alldatasets.Item(dfId)
                If sds Is Nothing Then
                    sds = New SdmxWSDatasetInfo()
                    sds.description = dfName
                    sds.keyfamilyID = keyFamilyId
                    sds.parent = -1
                    sds.link = dfId
                    sds.xml_element = row
                    sds.agencyID = dfAgency
                    sds.version = dfVersion

                    alldatasets.Add(dfId, sds)

                End If

            Next
        Else

            Dim dsds As IEnumerable(Of XElement)
            Dim dsdId As String
            dsds = (From x In xdoc.Descendants() Where (x.Name.LocalName = "KeyFamily" Or x.Name.LocalName = "message:KeyFamily"))
            For Each fnode As XElement In dsds
                dsdId = fnode.Attribute("id").Value
                Exit For
            Next fnode

            Dim dsdInfoObj As DSDStructureInfo = New DSDStructureInfo

            Dim row As XElement
            Dim name As String
            Dim agencyID As String
            Dim sds As SdmxWSDatasetInfo
            ' KeyFamily entries get no version and no keyfamilyID, so GetDataSetData relies on
            ' their "Ref" descendant or on the key itself.
            If dsds.Count > 0 Then

                For Each row In dsds
                    name = Util.myCAttStr(row.Attribute("id"))
                    Dim dsdName As String = Util.GetSubName(row, name, "en", "Name")
                    agencyID = Util.myCAttStr(row.Attribute("agencyID"))
                    sds = alldatasets.Item(name)
                    If sds Is Nothing Then
                        sds = New SdmxWSDatasetInfo()
                        sds.description = dsdName
                        sds.parent = -1
                        sds.link = name
                        sds.xml_element = row
                        sds.agencyID = agencyID

                        alldatasets.Add(name, sds)
                    End If
                Next
            End If
        End If

        Return contents

    End Function

    ''' <summary>
    ''' 2014-12-17 updates, making dataSet specific values in the datasetvalue a value 
    ''' instead of a property
    ''' </summary>
    ''' <param name="dsetId"></param>
    ''' <param name="rsErrorMsg"></param>
    ''' <param name="filtersString"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetData(ByVal agencyID As String, ByVal dsdID As String, ByVal dsetId As String, ByRef seriesEnumerator As IDictionaryEnumerator, ByRef rsErrorMsg As String, ByRef filtersString As String, ByRef rDsdContents As String, ByVal bChangeFltrDlg As Boolean, Optional ByVal datasetVersion As String = "", Optional ByRef cancellationToken As CancellationToken = Nothing) As Hashtable
        ' Returns all series of one dataset restricted by filtersString, keyed case-insensitively.
        ' Agencies with their own service classes return the result of that service directly. For
        ' any other agency, filtersString becomes the key path of the data URL and the downloaded
        ' file goes to GetSeriesInformation1. Cancellation is rethrown after rsErrorMsg is set to
        ' "cancelled"; any other exception only sets rsErrorMsg and returns an empty table.
        rsErrorMsg = ""
        serverUrl = serverUrl.Replace("/metadata", "")    'set by web services to include metadata

        Dim seriesInfo As New Hashtable(StringComparer.InvariantCultureIgnoreCase)
        Dim url As String = serverUrl
        Dim dimFromSeries As String = "*"

        Try
            ' These delegating branches never use url or dimFromSeries.
            If Me.agencyName = "ECB" Then
                Dim repo As ECBRepository = New ECBRepository("https://data-api.ecb.europa.eu/service")
                Dim author As ECBService = New ECBService(repo)
                Return author.GetDatasetSeries(dsetId, rDsdContents, filtersString, rsErrorMsg, cancellationToken)
            ElseIf Me.agencyName = "Eurostat" Then
                Dim repo As EurostatRepository = New EurostatRepository("https://ec.europa.eu/eurostat/api/dissemination/sdmx/2.1")
                Dim author As EurostatService = New EurostatService(repo)
                Return author.GetDatasetSeries(dsetId, rDsdContents, filtersString, rsErrorMsg, cancellationToken)
            ElseIf Me.agencyName = "OECD" Then
                Dim repository As OECDRepository = New OECDRepository("https://sdmx.oecd.org/public/rest")
                Dim author As OECDService = New OECDService(repository)
                Return author.GetDatasetSeries($"{agencyID},{dsetId},{datasetVersion}", rDsdContents, filtersString, rsErrorMsg, cancellationToken)

            ElseIf Me.agencyName = "StatCan" Then
                Dim repository As StatCanadaRepository = New StatCanadaRepository($"https://www150.statcan.gc.ca/t1/wds")
                Dim author As StatCanService = New StatCanService(repository)
                Return author.GetDatasetSeries(dsetId, rDsdContents, filtersString, rsErrorMsg, cancellationToken)
            Else

                dimFromSeries = filtersString

                If serverUrlPostfix.Equals("/GetKeyFamily/all") Then
                    ' This server form needs a trailing "/all" after the key path, for example
                    ' "/GetData/ds/M.USD/all".
                    url = url + "/GetData/" + dsetId + "/" + dimFromSeries + "/all"

                ElseIf serverUrl.Equals("http://dataservices.imf.org/REST/SDMX_XML.svc") Then
                    Dim imfDsetId = ReplaceWithStringComparison(dsetId, "DS-", "", StringComparison.InvariantCultureIgnoreCase)
                    url = url + "/CompactData/" + imfDsetId + "/" + dimFromSeries
                Else
                    url = url + "/data/" + dsetId + "/" + dimFromSeries
                End If


                Dim fileName As String = SDMXDownloader.DownloadFile(
                url, agencyName, SDMXResourceType.Dataset, rsErrorMsg, Nothing, cancellationToken)

                ' A failed download returns an empty table, with rsErrorMsg already set by the
                ' downloader.
                If fileName = "" Then
                    Return seriesInfo
                End If

                Dim firstDataReader As XmlReader = XmlFileReader.ExtractFirstElementAsReader(fileName, "DataSet", Nothing)

                If (firstDataReader Is Nothing) OrElse Not firstDataReader.Read() OrElse firstDataReader.NodeType <> XmlNodeType.Element Then
                    Dim errorMessage As String = ""
                    Dim msgnodes As XElement = XmlFileReader.ExtractElementsFromGzipXmlStream(fileName, "Footer").FirstOrDefault

                    ' Without a DataSet element or a footer, an empty table is returned and
                    ' rsErrorMsg is left as it was.
                    If (msgnodes Is Nothing) Then Return seriesInfo

                    Dim msgnode As XElement = msgnodes.Descendants.First()

                    If (msgnode.Name.LocalName.Equals("Message")) Then
                        For Each el In msgnode.Descendants.Where(Function(y) y.Name.LocalName = "Text")
                            If errorMessage > "" Then
                                errorMessage = errorMessage + vbNewLine
                            End If
                            errorMessage = errorMessage + el.Value
                            ' Unlike GetDataSetData, only the first Text element is kept, and the
                            ' message is returned in rsErrorMsg instead of being thrown.
                            Exit For
                        Next
                    Else
                        errorMessage = "An unexpected error was returned: " + msgnodes.Value
                    End If

                    rsErrorMsg = errorMessage
                    Return seriesInfo
                End If

                firstDataReader.Close()

                Dim ndimSelstr As String = Nothing

                ' A query after "?" becomes a dot-separated filter for the reader. For example,
                ' "M.USD?a=1&b=2" yields "a=1.b=2".
                If dimFromSeries.Contains("?") Then
                    Dim pos = dimFromSeries.IndexOf("?")
                    If Not pos = -1 Then
                        ndimSelstr = dimFromSeries.Substring(pos + 1)
                        'This causes problems in the webserice read function,
                        ' so convert to "." which is recognised.
                        ndimSelstr = ndimSelstr.Replace("&", ".")
                    End If
                End If

                ' The search expression "*" accepts every series in the file. rDsdContents is
                ' parsed as the DSD only when it is non-empty.
                seriesInfo = GetSeriesInformation1(fileName, rDsdContents, dsetId, "*", ndimSelstr)


            End If

            'seriesinfo is the hashtable containing all Dataset series.
            'The key is the ID, the object is the location path within the hashtable containing the ID

        Catch opCancelled As OperationCanceledException
            rsErrorMsg = "cancelled"
            Throw opCancelled
        Catch ex As Exception
            rsErrorMsg = ex.Message
            Return seriesInfo
        End Try

        Return seriesInfo

    End Function


    ''' <summary>
    ''' Given a datasource (provider) and dataflow (dataset), 
    ''' ask the web service to return the list of dimensions in the dataset
    ''' </summary>
    ''' <param name="agencyID"></param>
    ''' <param name="dsdID"></param>
    ''' <param name="rsErrorMsg"></param>
    ''' <param name="rsDsetId"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetDimensions(ByRef rfrmParent As Control, ByVal agencyID As String, ByVal dsdID As String, ByRef rsErrorMsg As String, ByRef rsDsetId As String) As ArrayList

        ' Returns the dimension ids of a DSD in document order. When dsdID is given, the structure
        ' URL is built by rewriting the dataflow postfix, and an alternate URL is tried if the
        ' first download is empty. When dsdID is empty, the structure is requested through
        ' "/GetDataStructure/" with the dataset id. Both downloads skip the wait dialog but use
        ' the content cache.
        Dim url As String = serverUrl + serverUrlPostfix
        Dim dims As ArrayList = New ArrayList
        Dim dsdContents As String = ""
        Dim contentType As String = ""

        Dim dimUrl As String
        Dim replacementText As String

        If Not dsdID.Length = 0 Then            ' Dataset has a related datastructure (dsd)

            ' Retrieve the DSD (list of dimensions)
            'https://ec.europa.eu/eurostat/SDMX/1_1/rest/datastructure/ESTAT/UNE_RT_A?references=descendants
            ''Look like statcan just uses dataflow without agencies.  The agency is specified after that so first element is ID


            'The dataflow and keyfamily use the same dsdid when the data is statcan
            Dim replacementDSD As String = ""

            ' Example: postfix "/dataflow/<AGENCY_ID>/all/latest" and agency "A" give
            ' "/datastructure/A/all/latest". The clean-up then turns this into
            ' "/datastructure/A/", and the DSD id is appended below.
            If serverUrlPostfix.Contains("dataflow") Then
                replacementDSD = Replace(serverUrlPostfix, "dataflow", "datastructure")
            End If

            'For ECB the agencyID has already been substituted as the datasetid
            If Me.agencyName = "ECB" AndAlso Not replacementDSD.Contains("<AGENCY_ID>") Then
                ' When the postfix has no placeholder, the agency id is appended directly, so
                ' "/datastructure/" becomes "/datastructure/A" and then "/datastructure/A/".
                replacementDSD += agencyID
            Else
                replacementDSD = Replace(replacementDSD, "<AGENCY_ID>", agencyID)
            End If

            'Clean up
            replacementDSD = Replace(replacementDSD, "/all/latest", "/")
            replacementDSD = Replace(replacementDSD, "//", "/")

            'Make sure we just end in a "/"
            If Not replacementDSD.Last.Equals("/"c) Then
                replacementDSD += "/"
            End If


            ' Every occurrence of the postfix inside serverUrl plus postfix is swapped for the
            ' structure path followed by the DSD id.
            dimUrl = Replace(serverUrl + serverUrlPostfix, serverUrlPostfix, replacementDSD + dsdID)

            dsdContents = DownloadData(rfrmParent, dimUrl, rsErrorMsg, SDMXResourceType.DSD, contentType, "Getting DSD " + dsdID, False, True)
            If (dsdContents.Length = 0) Then    'Statcan, replace "KeyFamily" with "DataStructure" and don't use latest/defaults
                replacementText = ""
                If url.Contains("dataflow") Then
                    replacementText = Replace(url, "dataflow", "datastructure")
                End If
                replacementText = replacementText.TrimEnd("/"c)
                ' The fallback URL is the full dataflow URL with "dataflow" changed to
                ' "datastructure" and trailing slashes trimmed, followed by "/agency/dsd".
                dimUrl = replacementText + "/" + agencyID + "/" + dsdID
                dsdContents = DownloadData(Nothing, dimUrl, rsErrorMsg, SDMXResourceType.DSD, contentType, "Getting DSD " + dsdID, False, True)
            End If


            If dsdContents.Length > 0 Then
                Dim xdoc As XDocument = XDocument.Parse(dsdContents)
                Dim dimensionlist As IEnumerable(Of XElement)
                ' The standard layout has a DimensionList. Ids come from the "id" attribute of
                ' every Dimension descendant of the first list, which leaves out the time
                ' dimension.
                dimensionlist = (From x In xdoc.Descendants() Where x.Name.LocalName = "DimensionList")


                Dim timedimensions As IEnumerable(Of XElement) = Nothing
                Dim dimensionsHash As New Hashtable

                If dimensionlist.Count > 0 Then

                    Dim dimlist As XElement = dimensionlist.ElementAt(0)
                    'Find the time dimension code (TSD)
                    timedimensions = (From z In dimlist.Descendants
                                      Where z.Name.LocalName = "TimeDimension")

                    Dim dim_sdmx As XElement
                    Dim conceptId As String
                    Dim dimensions As IEnumerable(Of XElement)

                    dimensions = (From y In dimlist.Descendants
                                Where y.Name.LocalName = "Dimension" Or
                                       y.Name.LocalName = "structure:Dimension")
                    For Each dim_sdmx In dimensions
                        conceptId = Util.myCAttStr(dim_sdmx.Attribute("id"))
                        dims.Add(conceptId)
                    Next

                Else            'No dimension elements so possibly could be statcan
                    'Codelists can either be like this

                    Dim tDim = xdoc.Descendants.Where(Function(z) (z.Name.LocalName = "CodeLists" Or z.Name.LocalName = "message:CodeLists")).ElementAtOrDefault(0).Descendants.Where(Function(x1) x1.Name.LocalName = "CodeList")

                    'or like this
                    Dim tComponents = xdoc.Descendants.Where(Function(x) x.Name.LocalName = "Components").ElementAtOrDefault(0).Descendants.Where(Function(x) x.Name.LocalName = "Dimension")
                    ' In the other layout, dimension ids come from the conceptRef attribute of
                    ' Dimension elements under the first Components element. Their codelist ids
                    ' are read but not kept here.
                    Dim count = tComponents.Count
                    Dim tTimeDimNames = xdoc.Descendants.Where(Function(x) x.Name.LocalName = "Components").ElementAtOrDefault(0).Descendants.Where(Function(z) z.Name.LocalName = "TimeDimension")


                    If count > 0 Then

                        'These are the names of the codelists relating to each dimension
                        For Each el As XElement In tComponents
                            Dim conceptId, cdId As String
                            conceptId = Util.myCAttStr(el.Attribute("conceptRef"))
                            cdId = Util.myCAttStr(el.Attribute("codelist"))
                            dims.Add(conceptId)

                        Next
                    End If

                End If

            End If
        Else            ' Dataset is the actual datastructure (dsd)
            ' When no DSD id is known, the dataset id itself names the structure to request.
            dimUrl = serverUrl + "/GetDataStructure/" + rsDsetId
            dsdContents = DownloadData(rfrmParent, dimUrl, rsErrorMsg, SDMXResourceType.DSD, contentType, "Getting DSD " + dsdID, False, True)

            Dim x = XDocument.Parse(dsdContents)

            Dim dimensions = x.Descendants.Where(Function(y) y.Name.LocalName = "Components").ElementAtOrDefault(0).Descendants.Where(Function(y) y.Name.LocalName = "Dimension")
            Dim count = dimensions.Count

            Dim tTimeDimNames = x.Descendants.Where(Function(y) y.Name.LocalName = "Components").ElementAtOrDefault(0).Descendants.Where(Function(y) y.Name.LocalName = "TimeDimension")

            Dim conceptId As String

            If count > 0 Then
                For Each el In dimensions
                    ' This layout also takes ids from conceptRef, in document order.
                    conceptId = Util.myCAttStr(el.Attribute("conceptRef"))
                    dims.Add(conceptId)
                Next
            End If


        End If

        Return dims

    End Function

    Public Function GetDimensions1(ByRef rfrmParent As Control, ByVal agencyID As String, ByVal dsdID As String, ByRef rsErrorMsg As String, ByRef rDsdContents As String, ByRef dsetId As String) As SortedList

        ' Returns the dimensions keyed by position, each as a DimCodeList holding its id,
        ' position, element and resolved codelist, and passes the raw DSD text back in
        ' rDsdContents. OECD builds the list in its service and returns early. StatCan only
        ' fetches the DSD through its service. Other agencies download it as GetDimensions does,
        ' and everything except OECD is then parsed below.
        Dim sortedDims As SortedList = New SortedList

        Dim url As String = serverUrl + serverUrlPostfix
        ' This variable starts out holding the service URL, and the fallback download below uses
        ' it as its base.
        Dim dsdContents As String = url

        Dim dims As ArrayList = New ArrayList
        Dim contentType As String = ""

        Dim replacementText As String

        If Not dsdID.Length = 0 Then            ' Dataset has a related datastructure (dsd)

            ' Retrieve the DSD (list of dimensions)
            'https://ec.europa.eu/eurostat/SDMX/1_1/rest/datastructure/ESTAT/UNE_RT_A?references=descendants
            ''Look like statcan just uses dataflow without agencies.  The agency is specified after that so first element is ID

            If Me.agencyName = "OECD" Then
                Dim repository As OECDRepository = New OECDRepository("https://sdmx.oecd.org/public/rest")
                Dim author As OECDService = New OECDService(repository)
                ' An empty DSD sets an error naming the dataset and returns an empty list.
                rDsdContents = author.GetDSD(dsdID, agencyID)
                If rDsdContents = "" Then
                    rsErrorMsg = String.Format("Data structure not found for dataset {0}", dsetId)
                    Return sortedDims
                End If

                ' Blocks on the asynchronous result until the codelist map is ready.
                sortedDims = author.GetDimensionCodeList(rDsdContents).Result
                Return sortedDims
            ElseIf Me.agencyName = "StatCan" Then

                Dim repository As StatCanadaRepository = New StatCanadaRepository($"https://www150.statcan.gc.ca/t1/wds")
                Dim author As StatCanService = New StatCanService(repository)
                rDsdContents = author.GetDSD(dsdID, "")
            Else

                Dim dimUrl As String
                'The dataflow and keyfamily use the same dsdid when the data is statcan
                Dim replacementDSD As String = ""

                If serverUrlPostfix.Contains("dataflow") Then
                    replacementDSD = Replace(serverUrlPostfix, "dataflow", "datastructure")
                End If

                'For ECB the agencyID has already been substituted as the datasetid
                If Me.agencyName = "ECB" AndAlso Not replacementDSD.Contains("<AGENCY_ID>") Then
                    replacementDSD += agencyID
                Else
                    replacementDSD = Replace(replacementDSD, "<AGENCY_ID>", agencyID)
                End If

                'Clean up
                replacementDSD = Replace(replacementDSD, "/all/latest", "/")
                replacementDSD = Replace(replacementDSD, "//", "/")

                'Make sure we just end in a "/"
                If Not replacementDSD.Last.Equals("/"c) Then
                    replacementDSD += "/"
                End If

                dimUrl = Replace(url, serverUrlPostfix, replacementDSD + dsdID)

                rDsdContents = DownloadData(rfrmParent, dimUrl, rsErrorMsg, SDMXResourceType.DSD, contentType, "Getting DSD " + dsdID, False, True)
                If (rDsdContents.Length = 0) Then    'Statcan, replace "KeyFamily" with "DataStructure" and don't use latest/defaults
                    replacementText = ""
                    ' The fallback rewrites "dataflow" in the service URL held in dsdContents,
                    ' then appends "/agency/dsd".
                    If dsdContents.Contains("dataflow") Then
                        replacementText = Replace(dsdContents, "dataflow", "datastructure")
                    End If
                    replacementText = replacementText.TrimEnd("/"c)
                    dimUrl = replacementText + "/" + agencyID + "/" + dsdID
                    rDsdContents = DownloadData(rfrmParent, dimUrl, rsErrorMsg, SDMXResourceType.DSD, contentType, "Getting DSD " + dsdID, False, True)
                End If
            End If


            If rDsdContents.Length > 0 Then
                Dim xdoc As XDocument = XDocument.Parse(rDsdContents)
                Dim dimensionlist As IEnumerable(Of XElement)
                ' Both unprefixed names and "str:" names are accepted for the list, and for the
                ' dimensions below.
                dimensionlist = (From x In xdoc.Descendants() Where (x.Name.LocalName = "DimensionList" Or x.Name.LocalName = "str:DimensionList"))

                Dim timedimensions As IEnumerable(Of XElement) = Nothing

                If dimensionlist.Count > 0 Then

                    Dim dimlist As XElement = dimensionlist.ElementAt(0)
                    'Find the time dimension code (TSD)
                    timedimensions = (From z In dimlist.Descendants
                                      Where z.Name.LocalName = "TimeDimension" Or z.Name.LocalName = "str:TimeDimension")

                    Dim dimensions As IEnumerable(Of XElement)

                    dimensions = (From y In dimlist.Descendants
                                Where y.Name.LocalName = "Dimension" Or
                                       y.Name.LocalName = "structure:Dimension" Or
                                       y.Name.LocalName = "str:Dimension")
                    Dim id As XElement
                    Dim conceptId As String
                    Dim pos As Integer
                    Dim cl As XElement
                    Dim dcl As DimCodeList
                    For Each id In dimensions
                        conceptId = Util.myCAttStr(id.Attribute("id"))
                        ' An explicit "position" attribute wins. Otherwise the lowest free key
                        ' from 1 is used. Example: if the first dimension has position 2 and the
                        ' next has none, the next one gets 1. An explicit position that is already
                        ' taken makes SortedList.Add throw ArgumentException.
                        pos = 1
                        Dim positionId = id.Attribute("position")
                        If positionId Is Nothing Then
                            While sortedDims.ContainsKey(pos)
                                pos += 1
                            End While
                        Else
                            pos = Util.myCInt(positionId.Value)
                        End If


                        ' The codelist is found through the dimension's LocalRepresentation
                        ' reference and may be Nothing.
                        cl = FindCodeListFromDim(xdoc, id)
                        dcl = New DimCodeList
                        dcl.id = conceptId
                        dcl.pos = pos
                        dcl.d = (id)
                        dcl.cl = cl

                        sortedDims.Add(pos, dcl)
                    Next
                Else            'No dimension elements so possibly could be statcan
                    'Codelists can either be like this

                    Dim tDim = xdoc.Descendants.Where(Function(z) z.Name.LocalName = "CodeLists" Or z.Name.LocalName = "message:CodeLists").ElementAtOrDefault(0).Descendants.Where(Function(x1) x1.Name.LocalName = "CodeList")

                    'or like this
                    Dim tComponents = xdoc.Descendants.Where(Function(x) x.Name.LocalName = "Components").ElementAtOrDefault(0).Descendants.Where(Function(x) x.Name.LocalName = "Dimension")
                    Dim count = tComponents.Count
                    Dim tTimeDimNames = xdoc.Descendants.Where(Function(x) x.Name.LocalName = "Components").ElementAtOrDefault(0).Descendants.Where(Function(z) z.Name.LocalName = "TimeDimension")


                    If count > 0 Then
                        ' This layout has no position attributes, so positions run 1, 2, 3 in
                        ' document order. Each codelist is the CodeList whose id equals the
                        ' dimension's codelist attribute.
                        Dim pos As Integer = 1
                        'These are the names of the codelists relating to each dimension
                        For Each el As XElement In tComponents
                            Dim conceptId, cdId As String
                            conceptId = Util.myCAttStr(el.Attribute("conceptRef"))
                            cdId = Util.myCAttStr(el.Attribute("codelist"))
                            Dim dcl As DimCodeList = New DimCodeList
                            dcl.id = conceptId
                            dcl.pos = pos
                            dcl.d = (el)
                            For Each codeel As XElement In tDim
                                Dim cdNm As String = Util.myCAttStr(codeel.Attribute("id"))
                                If (cdNm.Equals(cdId)) Then
                                    dcl.cl = codeel
                                    Exit For
                                End If
                            Next
                            sortedDims.Add(pos, dcl)
                            pos = pos + 1
                        Next

                    End If

                End If

            End If
        End If

        Return sortedDims


    End Function

    ''' <summary>
    ''' Builds the same position-keyed DimCodeList list as GetDimensions1, but only from DSD text
    ''' the caller already has, without any download. Empty text gives an empty list. Positions run
    ''' from 1 in document order, and each codelist is matched on its id equal to the dimension's
    ''' codelist attribute, taking the first match.
    ''' </summary>
    Public Function GetDimensionsFromBulk(ByRef rfrmParent As Control, ByVal agencyID As String, ByVal dsdID As String, ByRef rsErrorMsg As String, ByRef rDsdContents As String, ByRef dsetId As String) As SortedList
        'Data structures

        ''2013-06-21, replace DimCodeList data structure with SortedList as GetDimensions1, GetDimensionFromBulk
        ' are the only functions which use them
        Dim dimsProps2 As SortedList = New SortedList

        If Not rDsdContents.Length = 0 Then

            Dim xdoc As XDocument = XDocument.Parse(rDsdContents)
            Dim dimensionlist As IEnumerable(Of XElement)
            Dim codelists As IEnumerable(Of XElement)

            Dim timedimensions As IEnumerable(Of XElement) = Nothing


            'Find the time dimension code (TSD)
            codelists = (From z In xdoc.Descendants() Where (z.Name.LocalName = "CodeLists" Or z.Name.LocalName = "message:CodeLists")).ElementAtOrDefault(0).Descendants.Where(Function(x1) x1.Name.LocalName = "CodeList")


            ' Only Dimension elements under the first Components element count, and their ids come
            ' from conceptRef.
            dimensionlist = (From x In xdoc.Descendants() Where x.Name.LocalName = "Components").ElementAtOrDefault(0).Descendants.Where(Function(x) x.Name.LocalName = "Dimension")
            Dim count = dimensionlist.Count
            timedimensions = (From x In xdoc.Descendants() Where x.Name.LocalName = "Components").ElementAtOrDefault(0).Descendants.Where(Function(z) z.Name.LocalName = "TimeDimension")


            If count > 0 Then
                Dim pos As Integer = 1
                'These are the names of the codelists relating to each dimension
                For Each el As XElement In dimensionlist
                    Dim conceptId As String = Util.myCAttStr(el.Attribute("conceptRef"))
                    Dim conceptcodelist As String = Util.myCAttStr(el.Attribute("codelist"))

                    Dim dcl As DimCodeList = New DimCodeList
                    dcl.id = conceptId
                    dcl.pos = pos
                    dcl.d = el
                    For Each codeel As XElement In codelists
                        If Util.myCAttStr(codeel.Attribute("id")).Equals(conceptcodelist) Then
                            dcl.cl = codeel
                            Exit For
                        End If
                    Next
                    dimsProps2.Add(pos, dcl)
                    pos = pos + 1
                Next
            End If
        End If


        Return dimsProps2

    End Function

    ''' <summary>
    ''' Completion callback for an asynchronous request. It reads the body and decodes it according
    ''' to Content-Encoding into responseContent of the RequestState. A response that is not OK
    ''' leaves responseContent unset, and a WebException is swallowed. The Finally block always
    ''' signals the shared event, so a waiting thread wakes on success and on failure alike.
    ''' </summary>
    Public Shared Sub RespCallback(result As IAsyncResult)

        Try
            ' Enable TLS 1.1 and TLS 1.2.
            ServicePointManager.SecurityProtocol = ServicePointManager.SecurityProtocol Or SecurityProtocolType.Tls11 Or SecurityProtocolType.Tls12

            ' Get the RequestState object from the async result.
            Dim rs As SDMXWebServiceParser.RequestState = CType(result.AsyncState, SDMXWebServiceParser.RequestState)

            ' Get the HttpWebRequest from RequestState.
            Dim req As HttpWebRequest = rs.request

            ' Call EndGetResponse, which produces the WebResponse object
            '  that came from the request issued above.
            rs.response = CType(req.EndGetResponse(result), HttpWebResponse)

            '  Start reading data from the response stream.
            If (Not rs.response Is Nothing) AndAlso (rs.response.StatusCode = HttpStatusCode.OK) Then
                ' Matched exactly against lowercase "gzip" and "deflate". Any other value is read
                ' as plain text.
                Select Case rs.response.ContentEncoding
                    Case "gzip"
                        Dim compressedStream As GZipStream = New GZipStream(rs.response.GetResponseStream(), CompressionMode.Decompress)
                        Dim zipReader As StreamReader = New StreamReader(compressedStream)
                        rs.responseContent = zipReader.ReadToEnd()
                    Case "deflate"            ' Supported by ECB, not eurostat
                        Dim compressedStream As DeflateStream = New DeflateStream(rs.response.GetResponseStream(), CompressionMode.Decompress)
                        Dim zipReader As StreamReader = New StreamReader(compressedStream)
                        rs.responseContent = zipReader.ReadToEnd()
                    Case Else
                        Dim tempReader As StreamReader = New StreamReader(rs.response.GetResponseStream())
                        rs.responseContent = tempReader.ReadToEnd()
                End Select
            End If

        Catch e As WebException
        Finally
            ' Signal the main thread to continue.
            mAllDoneDownloadData.Set()
        End Try

    End Sub


    ''' <summary>
    ''' Wait callback that receives the request as its state. On a timeout it aborts the request and
    ''' signals the shared event. When the response arrives first, timedOut is False and nothing
    ''' happens, because RespCallback signals instead.
    ''' </summary>
    Private Shared Sub TimeoutCallback(state As [Object], timedOut As Boolean)
        ' This is called on the threadpool when the wait handle becomes signalled either because
        ' 1. timeout happened
        ' 2. response arrived
        ' We abort the request if we timed-out.

        If timedOut Then
            Dim request As HttpWebRequest = CType(state, HttpWebRequest)
            If request IsNot Nothing Then
                ' Aborting makes the pending EndGetResponse throw a WebException, which
                ' RespCallback catches.
                request.Abort()

            End If
            mAllDoneDownloadData.Set()
        End If
    End Sub

    ''' <summary>
    ''' Download data onto the local hard disk from a URL (such as web services)
    ''' </summary>
    ''' <param name="vsURL"></param>
    ''' <param name="rsErrorMsg"></param>
    ''' <returns>string  - the content which was downloaded</returns>
    ''' <remarks></remarks>
    Public Function DownloadData(ByRef rfrmParent As Control,
                                 ByVal vsURL As String, ByRef rsErrorMsg As String, resourceType As SDMXResourceType,
                                 Optional ByRef rsContentType As String = Nothing,
                                 Optional ByVal vsLoadingText As String = "", Optional ByVal vbDisplayWait As Boolean = False,
                                 Optional ByVal vUseCache As Boolean = True) As String

        ' Returns the body of vsURL as text, or "" with rsErrorMsg set. The final URL, after the
        ' ECB trim and the default parameters, is the cache key together with the agency and
        ' resource type. On a cache miss, a frmWait either runs as a modal dialog or downloads
        ' directly, and any non-empty result is stored back in the cache.
        Dim contents As String = ""
        Dim dr As DialogResult
        Dim dataFrm As frmWait
        Dim contentType As String = ""

        rsErrorMsg = ""

        ' For this agency only, a trailing slash after "dataflow" is removed, so ".../dataflow/"
        ' is requested as ".../dataflow".
        If Me.agencyName = "ECB" AndAlso vsURL.EndsWith("/dataflow/") Then
            vsURL = Left(vsURL, vsURL.Length - 1)
        End If

        ' Parameters are added before the cache lookup, so URLs that differ only in these
        ' parameters get separate cache entries.
        If Not defaultQueryParameters Is Nothing Then
            vsURL = Util.AddDefaultQueryParams(vsURL, defaultQueryParameters)
        End If

        Dim contextContent As String = ""
        If vUseCache Then
            contextContent = FileStorageCache.GetContent(agencyName, resourceType, vsURL)
        End If

        ' A cache hit returns at once. rsErrorMsg stays "", and rsContentType is not changed.
        If contextContent.Length > 0 Then
            Return contextContent
        End If

        dr = DialogResult.OK

        dataFrm = New frmWait(vsLoadingText, vsURL, defaultEncodingType)
        If vbDisplayWait Then
            If Not rfrmParent Is Nothing Then
                dataFrm.StartPosition = FormStartPosition.CenterParent
                dr = dataFrm.ShowDialog(rfrmParent)
            Else
                dataFrm.StartPosition = FormStartPosition.CenterScreen
                dr = dataFrm.ShowDialog()
            End If

            ' Cancel and No both return "". No carries the form's own error message, and any other
            ' result reads the content from the form.
            If dr = DialogResult.Cancel Then
                rsErrorMsg = "User cancelled"
                Return ""
            ElseIf dr = DialogResult.No Then
                rsErrorMsg = dataFrm.GetErrorMsg()
                Return ""
            Else
                contentType = dataFrm.GetContentType()
                ' Written only when the caller supplied a non-Nothing variable. The optional ByRef
                ' default is Nothing.
                If Not rsContentType Is Nothing Then rsContentType = contentType

                contents = dataFrm.GetContent()
            End If
        Else
            ' Without a dialog, the download runs directly on the calling thread. Content, content
            ' type and error are all copied back, even when an error occurred.
            dataFrm.DownloadTask(vsURL)
            contents = dataFrm.GetContent()
            rsContentType = dataFrm.GetContentType()
            rsErrorMsg = dataFrm.GetErrorMsg()

        End If

        ' Empty results are never cached, so a failed download is tried again on the next call.
        If vUseCache Then
            If contents.Length > 0 Then
                FileStorageCache.StoreContent(contents, agencyName, resourceType, vsURL)
            End If
        End If

        Return contents

    End Function

    ''' <summary>
    ''' Downloads data synchronously
    ''' No GUI containing cancel button is implemented so this file is only suitable for 
    ''' short downloads.
    ''' </summary>
    ''' <param name="vsURL"></param>
    ''' <param name="vsErrorMsg"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function DownloadDataSync(ByVal vsURL As String, ByRef vsErrorMsg As String, Optional ByRef rsContentType As String = Nothing) As String

        ' Shared synchronous download with its own URL-keyed DownloadCache, separate from the
        ' agency file cache used by DownloadData. A WebException becomes vsErrorMsg with ""
        ' returned. A status other than OK throws a plain Exception, which this method does not
        ' catch, so it reaches the caller after the response is closed.
        Dim contents As String = ""
        Dim response As HttpWebResponse = Nothing
        Dim request As HttpWebRequest

        vsErrorMsg = ""

        If DownloadCache.GetContent(vsURL, contents) Then
            If Not rsContentType Is Nothing Then
                rsContentType = DownloadCache.GetContentType(vsURL)
            End If
            Return contents
        End If

        Try

            request = CType(WebRequest.Create(New Uri(vsURL)), HttpWebRequest)
            request.AllowAutoRedirect = True
            request.Method = "GET"
            request.KeepAlive = False
            ' The timeout is 30 seconds, given in milliseconds.
            request.Timeout = 30000
            request.UserAgent = "EViews"
            request.Accept = "text/html,application/xhtml+xml,application/xml"
            ' Compression is requested through the header, and the body is decoded by hand below
            ' according to Content-Encoding.
            request.Headers.Add("Accept-Encoding", "gzip, deflate")   '8-Nov-2011, some servers don't support gzip, but all seem to support deflate
            response = CType(request.GetResponse(), HttpWebResponse)

            If response.StatusCode <> HttpStatusCode.OK Then Throw New Exception("Response was " & CInt(response.StatusCode))

            Select Case response.ContentEncoding
                'ECB does not support gzip, only deflate
                Case "gzip"        'Not Supported by ECB
                    Dim compressedStream As New GZipStream(response.GetResponseStream(), CompressionMode.Decompress)
                    Dim zipReader As New StreamReader(compressedStream)
                    contents = zipReader.ReadToEnd()
                Case "deflate"          ' Supported by ECB, not eurostat
                    Dim compressedStream As New DeflateStream(response.GetResponseStream(), CompressionMode.Decompress)
                    Dim zipReader As New StreamReader(compressedStream)
                    contents = zipReader.ReadToEnd()
                Case Else               ' The content from the web site is not compressed
                    Dim tempReader As New StreamReader(response.GetResponseStream())
                    contents = tempReader.ReadToEnd()
            End Select


            If Not rsContentType Is Nothing Then
                rsContentType = response.ContentType
            End If

            ' The body is cached with its content type after every successful read, including an
            ' empty one, so the next request for the same URL returns it without going to the
            ' network.
            DownloadCache.AddFile(vsURL, contents, response.ContentType)

        Catch ex As WebException

            If Not ex.Response Is Nothing Then
                vsErrorMsg = CType(ex.Response, HttpWebResponse).StatusDescription
            Else
                vsErrorMsg = ex.Message
            End If

        Finally
            ' Runs on every path, including the rethrown non-OK case, so the connection is always
            ' released.
            If Not response Is Nothing Then
                response.Close()
            End If

        End Try

        Return contents

    End Function


    Public Function FindCodeListFromDim(ByRef xdoc As XDocument, ByRef rdim As XElement) As XElement
        ' Finds the Codelist element that a dimension refers to. The first Ref inside its
        ' LocalRepresentation supplies an id, an agency and a version. Every Codelist in the
        ' document must match the id, and must match the agency and version only when the Ref
        ' gives them. The first one that passes is returned, or Nothing when there is no reference
        ' or no match.
        Dim localrepresenatation As IEnumerable(Of XElement)
        Dim codelistobj As IEnumerable(Of XElement)
        Dim codelistid As String
        Dim cdAgency As String
        Dim cdVersion As String

        localrepresenatation = rdim.Descendants.Where(Function(x) x.Name.LocalName = "LocalRepresentation")
        If localrepresenatation.Count > 0 Then
            codelistobj = localrepresenatation.Descendants.Where(Function(y) y.Name.LocalName = "Ref")
            If codelistobj.Count > 0 Then
                Dim el As XElement = codelistobj.ElementAt(0)
                codelistid = Util.myCAttStr(el.Attribute("id"))
                cdAgency = Util.myCAttStr(el.Attribute("agencyID"))
                cdVersion = Util.myCAttStr(el.Attribute("version"))
                If codelistid > "" Then
                    For Each cdel As XElement In xdoc.Descendants.Where(Function(z) z.Name.LocalName = "Codelist")
                        If Util.myCAttStr(cdel.Attribute("id")) = codelistid Then
                            ' An empty agency or version on the Ref matches any value. For
                            ' example, a Ref with id "CL_X" and no version accepts the first
                            ' "CL_X" of the right agency.
                            If cdAgency <> "" Then
                                If Util.myCAttStr(cdel.Attribute("agencyID")) <> cdAgency Then
                                    Continue For
                                End If
                            End If
                            If cdVersion <> "" Then
                                If Util.myCAttStr(cdel.Attribute("version")) <> cdVersion Then
                                    Continue For
                                End If
                            End If
                            Return cdel
                        End If
                    Next

                End If

            End If

        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Obtain the Series Information
    ''' Look first at the series info file if we have already calculated
    ''' the series information
    ''' </summary>
    ''' <param name="parentId"></param>
    ''' <param name="sdmxDataFile"></param>
    ''' <param name="datasetId"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetSeriesInformation(
    parentId As Integer, sdmxDataFile As String, ByVal sdmxDSD As String, datasetId As String,
    ByVal searchExpression As String, Optional filter As String = Nothing) As Hashtable

        ' Reads only the root element of the data file: its name gives the message type and its
        ' namespace gives the version ("2.0", "2.1", or "" otherwise). It parses the DSD text when
        ' there is any, and then runs SearchFileSeries for the recognised root names. An
        ' unrecognised root gives an empty table. The result table compares keys case-sensitively.
        ' Other argument values only pass through to SearchFileSeries.
        Dim seriesInfo As Hashtable = New Hashtable()
        Dim dFileType As String = ""
        Dim dFileVersion As String = ""

        '========================================
        ' Open the SDMXML file

        ' Get the type of data (Timeseries, crosssection, utility) - object gets renamed to the version of the file (1.0, 2.0, 2.1 etc)


        Dim sdmxDataRdr As XmlReader = XmlFileReader.ExtractFirstElementAsReader(sdmxDataFile, "", Nothing)
        ' The name includes the prefix written in the file, so prefixed and unprefixed spellings
        ' are listed separately in the check below.
        dFileType = sdmxDataRdr.Name
        Dim ns = sdmxDataRdr.NamespaceURI
        Dim root2_0 = "http://www.SDMX.org/resources/SDMXML/schemas/v2_0/message"
        Dim root2_1 = "http://www.SDMX.org/resources/SDMXML/schemas/v2_1/message"

        ' Namespaces are compared without regard to case.
        If String.Compare(ns, root2_0, True) = 0 Then
            dFileVersion = "2.0"
        ElseIf String.Compare(ns, root2_1, True) = 0 Then
            dFileVersion = "2.1"
        End If

        Dim sdmx As XDocument = Nothing

        If sdmxDSD.Length > 0 Then
            sdmx = XDocument.Parse(sdmxDSD)
        End If

        ' The reader is closed before the search, so SearchFileSeries opens the file itself.
        sdmxDataRdr.Close()

        '========================================================================
        ' Search for the series sorted according to the file type
        'sdmx_10_data_series_info_File
        'sdmx_below_2_0_data_series_info_File
        'sdmx_20_or_above_StructureSpecificData_series_info_File
        'sdmx_20_or_above_GenericData_series_info_File

        If ((dFileType.Equals("CompactData")) Or
             (dFileType.Equals("GenericData")) Or
             (dFileType.Equals("message:MessageGroup")) Or
             (dFileType.Equals("CrossSectionalData")) Or
             (dFileType.Equals("UtilityData")) Or
             (dFileType.Equals("message:StructureSpecificData")) Or
             (dFileType.Equals("StructureSpecificData")) Or
             (dFileType.Equals("message:StructureSpecificTimeSeriesData")) Or
             (dFileType.Equals("message:GenericData")) Or
             (dFileType.Equals("m:GenericData")) Or        'ECB
             (dFileType.Equals("message:GenericTimeSeriesData"))) Then


            ' The return value is ignored, and the hits reach the caller only through seriesInfo.
            Dim rv As Boolean = SearchFileSeries(sdmxDataFile, sdmx, dFileType, dFileVersion, searchExpression, seriesInfo, datasetId, filter)

        End If
        Return seriesInfo

    End Function


    ''' <summary>
    ''' Obtain the Series Information
    ''' </summary>
    ''' <param name="sdmxDataFile"></param>
    ''' <param name="datasetId"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetSeriesInformation1(sdmxDataFile As String, ByVal sdmxDSD As String, datasetId As String, ByVal searchExpression As String, Optional filter As String = Nothing) As Hashtable

        ' Same steps as GetSeriesInformation, but the result table compares keys
        ' case-insensitively. GetData uses it with the search expression "*".
        Dim seriesInfo As Hashtable = New Hashtable(StringComparer.InvariantCultureIgnoreCase)
        Dim dFileType As String = ""
        Dim dFileVersion As String = ""

        '========================================
        ' Open the SDMXML file

        ' Get the type of data (Timeseries, crosssection, utility) - object gets renamed to the version of the file (1.0, 2.0, 2.1 etc)
        Dim sdmxDataRdr As XmlReader = XmlFileReader.ExtractFirstElementAsReader(sdmxDataFile, "", Nothing)
        dFileType = sdmxDataRdr.Name
        Dim ns = sdmxDataRdr.NamespaceURI

        ' The root reader is closed as soon as its name and namespace are read.
        sdmxDataRdr.Close()

        Dim root2_0 = "http://www.SDMX.org/resources/SDMXML/schemas/v2_0/message"
        Dim root2_1 = "http://www.SDMX.org/resources/SDMXML/schemas/v2_1/message"

        If String.Compare(ns, root2_0, True) = 0 Then
            dFileVersion = "2.0"
        ElseIf String.Compare(ns, root2_1, True) = 0 Then
            dFileVersion = "2.1"
        End If

        Dim sdmx As XDocument = Nothing

        If sdmxDSD.Length > 0 Then
            sdmx = XDocument.Parse(sdmxDSD)
        End If

        '========================================================================
        ' Search for the series sorted according to the file type
        'sdmx_10_data_series_info_File
        'sdmx_below_2_0_data_series_info_File
        'sdmx_20_or_above_StructureSpecificData_series_info_File
        'sdmx_20_or_above_GenericData_series_info_File

        If ((dFileType.Equals("CompactData")) Or
             (dFileType.Equals("GenericData")) Or
             (dFileType.Equals("message:MessageGroup")) Or
             (dFileType.Equals("CrossSectionalData")) Or
             (dFileType.Equals("UtilityData")) Or
             (dFileType.Equals("message:StructureSpecificData")) Or
             (dFileType.Equals("StructureSpecificData")) Or
             (dFileType.Equals("message:StructureSpecificTimeSeriesData")) Or
             (dFileType.Equals("message:GenericData")) Or
             (dFileType.Equals("m:GenericData")) Or        'ECB
             (dFileType.Equals("message:GenericTimeSeriesData"))) Then


            ' As above, the outcome is carried only by the entries SearchFileSeries puts in
            ' seriesInfo.
            Dim rv As Boolean = SearchFileSeries(sdmxDataFile, sdmx, dFileType, dFileVersion, searchExpression, seriesInfo, datasetId, filter)

        End If
        Return seriesInfo

    End Function


End Class
