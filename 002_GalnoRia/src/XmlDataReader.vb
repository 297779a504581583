' Reads SDMX-style XML data messages and turns each Series element into an attribute table and a
' searchable key. The two Initialize functions come first: they reset the shared header tables,
' fill them from the message header, build a structure reader for version "2.0" or "2.1", and pick
' a concrete subclass from the root element name and, for 2.1, the header's
' dimensionAtObservation. Subclasses supply ReadObject and ReadObjectAttributes. The base class
' calls ReadObjectAttributes on each series, BuildSeriesKeyFromAttributes derives a sorted
' "DIM=value" key from the result, and GetSeriesByKey and ReadSeriesSelection match those keys
' against search expressions. Series come from a loaded XDocument when there is one, else from the
' gzip stream at DataFilePath. Because the header tables are shared, a later Initialize call
' changes what every existing reader sees through header and headerMsgStruct.
Imports System.Xml.Linq

Public MustInherit Class XmlDataReader
    Dim filePath As String
    Dim datasourceID As String
    ''' <summary>
    ''' Set by the first constructor to whatever DetermineBestDsd returns, which is the caller's
    ''' dsdFileList table itself; the other constructors leave it Nothing.
    ''' </summary>
    Dim structureList As Hashtable
    ''' <summary>
    ''' Stays Nothing when loading fails or when the path-only constructor is used; series lookups
    ''' then fall back to the gzip stream at DataFilePath.
    ''' </summary>
    Dim dSource As XDocument = Nothing
    '2019-09-17: Added XmlDSDReader object
    Dim structureReader As XmlDsdReader = Nothing
    '2019-10-04: added header as a public static field
    Public Shared headerInfo As Hashtable
    ''' <summary>
    ''' Shared by every instance: holds the header Structure attributes and its reference attributes
    ''' (such as id, agencyID, dimensionAtObservation), plus an agencyID that ReadKeyFamilyName may
    ''' add.
    ''' </summary>
    Public Shared headerMsgSructure As Hashtable

    ''' <summary>
    ''' Holds a deferred LINQ query or the gzip extraction result; GetSeriesByIndex and
    ''' GetSeriesByKey reuse it, and ReadSeriesSelection replaces it on each call.
    ''' </summary>
    Public serieslist As IEnumerable(Of XElement)
    Public Shared bUseAttributesAsSeries As Boolean = False

    ''' <summary>
    ''' Loads the whole file at once; a load error is only printed, leaving dSource Nothing, and
    ''' DatasetID starts as an empty string.
    ''' </summary>
    Sub New(ByVal filePath As String, ByVal dsdFileList As Hashtable, dsdReader As XmlDsdReader)
        Me.filePath = filePath
        datasourceID = ""

        structureReader = dsdReader

        Me.structureList = DetermineBestDsd(dsdFileList, filePath)

        Try
            dSource = XDocument.Load(filePath)

        Catch ex As Exception
            Console.WriteLine(ex.Message)

        End Try
    End Sub

    '2023-02-16: added constructor for a data document that is already loaded
    Sub New(ByVal dataDoc As XDocument, ByVal dsdReader As XmlDsdReader, ByVal datasetID As String)
        ' DataFilePath is set to an empty string, so GetSeriesByKey cannot fall back to the gzip
        ' path and relies on the given document.
        structureReader = dsdReader
        DataFilePath = ""

        '2019-05-21: the next line now stores the dataset ID
        datasourceID = datasetID
        Try
            dSource = dataDoc

        Catch ex As Exception
            Console.WriteLine(ex.Message)

        End Try
    End Sub
    Sub New(ByVal dataFilePath As String, ByVal dsdReader As XmlDsdReader, ByVal datasetID As String)
        ' Loads nothing, so dSource stays Nothing and every series lookup reads the gzip stream at
        ' dataFilePath.
        structureReader = dsdReader
        Me.DataFilePath = dataFilePath
        '2019-05-21: the next line now stores the dataset ID
        datasourceID = datasetID
    End Sub
    Public Shared Function InitializeXmlDataReader(ByVal dataFilePath As String, ByVal rootNodeType As String, ByVal sdmxVersion As String, ByVal dsdFileList As Hashtable) As XmlDataReader
        ' ReadHeader must fill the shared tables before dsID, agencyID and dimensionAtObservation
        ' can be read from them.
        Dim xmlDataReader As XmlDataReader = Nothing
        Dim dsdReader As XmlDsdReader = Nothing
        ' Fresh tables are needed because ReadHeader adds entries with Hashtable.Add, which throws
        ' on a key that is already present.
        headerInfo = New Hashtable
        headerMsgSructure = New Hashtable

        ReadHeader(dataFilePath)

        '2019-06-05: changed code to accomodate new Utility data file by using the header.
        '            there is no clean way to handle this at header level

        Dim dsID As String = headerMsgSructure("id")
        ' Falls back to the header's ID element when the Structure reference gave no id attribute.
        If dsID Is Nothing Then
            dsID = headerInfo("ID")
        End If
        Dim agencyID As String = headerMsgSructure("agencyID")
        ' Only DSD files whose table value equals the requested version are passed on; for example
        ' {"a.xml":"2.0","b.xml":"2.1"} with "2.1" gives ["b.xml"]. With an empty list or any
        ' other version, dsdReader stays Nothing.
        If dsdFileList.Count > 0 Then
            If sdmxVersion.Equals("2.0") Then
                Dim filteredList As New ArrayList
                Dim dsdEnum As IDictionaryEnumerator = dsdFileList.GetEnumerator()
                Dim dsdEntry As DictionaryEntry
                While (dsdEnum.MoveNext)
                    dsdEntry = dsdEnum.Current
                    If dsdEntry.Value.Equals("2.0") Then
                        filteredList.Add(dsdEntry.Key)
                    End If
                End While

                dsdReader = New XmlDSDReader2_0(filteredList, dsID, agencyID)

            ElseIf sdmxVersion.Equals("2.1") Then
                Dim filteredList As New ArrayList
                Dim dsdEnum As IDictionaryEnumerator = dsdFileList.GetEnumerator()
                Dim dsdEntry As DictionaryEntry
                While (dsdEnum.MoveNext)
                    dsdEntry = dsdEnum.Current
                    If dsdEntry.Value.Equals("2.1") Then
                        filteredList.Add(dsdEntry.Key)
                    End If
                End While
                dsdReader = New XmlDSDReader2_1(filteredList, dsID, agencyID)
            End If
        End If

        ' An empty version is tried as 2.0 first; if no 2.0 root name matches, it also reaches the
        ' 2.1 branch below.
        If sdmxVersion.Equals("2.0") OrElse sdmxVersion.Length = 0 Then 'if no sdmx version what should happen. Assume version 2.0 directly works
            If rootNodeType.Equals("CompactData") Or rootNodeType.Equals("message:CompactData") Then
                xmlDataReader = New CompactXmlDataReader(dataFilePath, dsdFileList, dsdReader)

            ElseIf rootNodeType.Equals("GenericData") Or rootNodeType.Equals("message:GenericData") Then
                xmlDataReader = New GenericXmlDataReader(dataFilePath, dsdFileList, dsdReader)

            ElseIf rootNodeType.Equals("CrossSectionalData") Then
                xmlDataReader = New CrossSectionalXmlDataReader(dataFilePath, dsdFileList, dsdReader)

            ElseIf rootNodeType.Equals("UtilityData") Then
                xmlDataReader = New UtilityXmlDataReader(dataFilePath, dsdFileList, dsdReader)

            End If
        End If
        '2023-10-02: added xmlDataReader.Nothing, check for dsd version 2.1
        If xmlDataReader Is Nothing Then
            If sdmxVersion.Equals("2.1") OrElse sdmxVersion.Length = 0 Then
                ' An empty header structure table means the 2.1 readers are never chosen and
                ' Nothing is returned.
                If headerMsgSructure.Count > 0 Then
                    If rootNodeType.Equals("message:StructureSpecificData") Or rootNodeType.Equals("StructureSpecificData") Or
                    rootNodeType.Equals("message:StructureSpecificTimeSeriesData") Then
                        Dim dimensionAtObservation As String = headerMsgSructure("dimensionAtObservation")
                        ' "TIME_PERIOD" selects the time-series reader and "AllDimensions" the
                        ' all-dimensions reader; any other dimension ID falls to the XS reader.
                        If dimensionAtObservation.Equals("TIME_PERIOD") Then
                            xmlDataReader = New StructureSpecificTSXmlDataReader(dataFilePath, dsdFileList, dsdReader)
                        ElseIf dimensionAtObservation.Equals("AllDimensions") Then
                            xmlDataReader = New StructureSpecificAllDimensDataReader(dataFilePath, dsdFileList, dsdReader)
                        Else
                            xmlDataReader = New StructureSpecificXSXmlDataReader(dataFilePath, dsdFileList, dsdReader)
                        End If
                    ElseIf rootNodeType.Equals("message:GenericData") Or
                           rootNodeType.Equals("message:GenericTimeSeriesData") Then
                        Dim dimensionAtObservation As String = headerMsgSructure("dimensionAtObservation")
                        If dimensionAtObservation.Equals("TIME_PERIOD") Then
                            xmlDataReader = New GenericTSXmlDataReader(dataFilePath, dsdFileList, dsdReader)
                        ElseIf dimensionAtObservation.Equals("AllDimensions") Then
                            xmlDataReader = New GenericAllDimensDataReader(dataFilePath, dsdFileList, dsdReader)
                        Else
                            xmlDataReader = New GenericXSXmlDataReader(dataFilePath, dsdFileList, dsdReader)
                        End If
                    End If
                End If
            End If
        End If
        ' Nothing when no version and root-name combination matched, so callers must check the
        ' result.
        Return xmlDataReader
    End Function

    '2023-02-15: reader initialisation for a dsd reader declared outside the class.
    Public Shared Function InitializeXmlDataReaderWS(ByVal dataFilePath As String, ByVal dsdDoc As XDocument, ByVal rootNodeType As String, sdmxVersion As String, dSourceKey As String) As XmlDataReader
        ' Same selection as InitializeXmlDataReader, but the header comes from a gzip stream and
        ' the structure reader from an in-memory document. Each subclass is built with the
        ' path-only constructor, so no data document is loaded here.
        Dim xmlDataReader As XmlDataReader = Nothing
        Dim dsdReader As XmlDsdReader = Nothing
        headerInfo = New Hashtable
        headerMsgSructure = New Hashtable

        ReadHeaderWS(dataFilePath)

        '2019-06-05: changed code to accomodate new Utility data file by using the header.
        '            there is no clean way to handle this at header level

        Dim dsID As String = headerMsgSructure("id")
        If dsID Is Nothing Then
            dsID = headerInfo("ID")
        End If
        Dim agencyID As String = headerMsgSructure("agencyID")
        ' No structure reader is created when dsdDoc is Nothing or the version is neither "2.0"
        ' nor "2.1".
        If dsdDoc IsNot Nothing Then
            If sdmxVersion.Equals("2.0") Then
                dsdReader = New XmlDSDReader2_0(dsdDoc, dsID, agencyID)

            ElseIf sdmxVersion.Equals("2.1") Then
                dsdReader = New XmlDSDReader2_1(dsdDoc, dsID, agencyID)
            End If
        End If

        If sdmxVersion.Equals("2.0") OrElse sdmxVersion.Length = 0 Then 'if no sdmx version what should happen. Assume version 2.0 directly works
            If rootNodeType.Equals("CompactData") Or rootNodeType.Equals("message:CompactData") Then
                xmlDataReader = New CompactXmlDataReader(dataFilePath, dsdReader, dSourceKey)

            ElseIf rootNodeType.Equals("GenericData") Or rootNodeType.Equals("message:MessageGroup") Then
                xmlDataReader = New GenericXmlDataReader(dataFilePath, dsdReader, dSourceKey)

            ElseIf rootNodeType.Equals("CrossSectionalData") Then
                xmlDataReader = New CrossSectionalXmlDataReader(dataFilePath, dsdReader, dSourceKey)

            ElseIf rootNodeType.Equals("UtilityData") Then
                xmlDataReader = New UtilityXmlDataReader(dataFilePath, dsdReader, dSourceKey)

            End If
        End If
        '2023-10-02: added sdmx version 2.1 check
        If xmlDataReader Is Nothing Then
            If sdmxVersion.Equals("2.1") OrElse sdmxVersion.Length = 0 Then
                If headerMsgSructure.Count > 0 Then
                    If rootNodeType.Equals("message:StructureSpecificData") Or rootNodeType.Equals("StructureSpecificData") Or
                    rootNodeType.Equals("message:StructureSpecificTimeSeriesData") Then
                        Dim dimensionAtObservation As String = headerMsgSructure("dimensionAtObservation")
                        If dimensionAtObservation.Equals("TIME_PERIOD") Then
                            xmlDataReader = New StructureSpecificTSXmlDataReader(dataFilePath, dsdReader, dSourceKey)
                        ElseIf dimensionAtObservation.Equals("AllDimensions") Then
                            xmlDataReader = New StructureSpecificAllDimensDataReader(dataFilePath, dsdReader, dSourceKey)
                        Else
                            xmlDataReader = New StructureSpecificXSXmlDataReader(dataFilePath, dsdReader, dSourceKey)
                        End If
                    ElseIf rootNodeType.Equals("message:GenericData") Or rootNodeType.Equals("m:GenericData") Or
                           rootNodeType.Equals("message:GenericTimeSeriesData") Then
                        Dim dimensionAtObservation As String = headerMsgSructure("dimensionAtObservation")
                        If dimensionAtObservation.Equals("TIME_PERIOD") Then
                            xmlDataReader = New GenericTSXmlDataReader(dataFilePath, dsdReader, dSourceKey)
                        ElseIf dimensionAtObservation.Equals("AllDimensions") Then
                            xmlDataReader = New GenericAllDimensDataReader(dataFilePath, dsdReader, dSourceKey)
                        Else
                            xmlDataReader = New GenericXSXmlDataReader(dataFilePath, dsdReader, dSourceKey)
                        End If
                    End If
                End If
            End If
        End If
        Return xmlDataReader
    End Function

    Public Property dsdlist() As Hashtable
        Get
            Return structureList
        End Get
        Set(ByVal value As Hashtable)
            structureList = value
        End Set
    End Property

    Public Property DataFilePath() As String
        Get
            Return filePath
        End Get
        Set(ByVal value As String)
            filePath = value
        End Set
    End Property

    Public Property DatasetID() As String
        Get
            Return datasourceID
        End Get
        Set(ByVal value As String)
            datasourceID = value
        End Set
    End Property

    Public Property dataSource() As XDocument
        Get
            Return dSource
        End Get
        Set(ByVal value As XDocument)
            dSource = value
        End Set
    End Property

    Public Property dsdReader() As XmlDsdReader
        Get
            Return structureReader
        End Get
        Set(ByVal value As XmlDsdReader)
            structureReader = value
        End Set
    End Property

    Public Property header() As Hashtable
        Get
            Return headerInfo
        End Get
        Set(ByVal value As Hashtable)
            ' Replacing this replaces the shared table for every reader instance, not just this
            ' one.
            headerInfo = value
            '2020-01-10: header now a static class variable
        End Set
    End Property

    Public Property headerMsgStruct() As Hashtable
        Get
            Return headerMsgSructure
        End Get
        Set(ByVal value As Hashtable)
            headerMsgSructure = value
        End Set
    End Property

    ''' <summary>
    ''' Zero-based lookup that needs a loaded document; with three series, index 3 or -1 returns
    ''' Nothing. Count and ElementAt each walk the deferred query again, so every call rescans the
    ''' document.
    ''' </summary>
    Public Overridable Function GetSeriesByIndex(viIdx As Integer) As XElement

        If serieslist Is Nothing Then
            serieslist = dataSource.Descendants().
              Where(Function(x) x.Name.LocalName = "Series")
        End If

        If viIdx >= 0 AndAlso viIdx < serieslist.Count Then
            Return serieslist.ElementAt(viIdx)
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Tries each series in document order. It returns the first one whose attributes match the
    ''' pattern, or whose key equals or contains vsKey, or any series that reaches the SERIES_BDM
    ''' check. Failing those, it returns the first series whose key contains vsKey minus its last
    ''' dot part.
    ''' </summary>
    Public Overridable Function GetSeriesByKey(vsKey As String, Optional vsSeriesId As String = Nothing, Optional ByRef seriesAttrFromDsd As List(Of String) = Nothing) As XElement
        Dim ary As String()
        Dim loAtt As Hashtable
        Dim lsKey As String
        Dim liInstr As Integer
        Dim lsExpr As String

        ' Lower-casing here matches the lower-cased keys built below, so the comparison ignores
        ' case.
        vsKey = vsKey.ToLower
        ary = Split(vsKey, "__")
        If serieslist Is Nothing Then
            If dataSource IsNot Nothing Then
                ' A loaded document (a local file) takes precedence; only downloads, which are
                ' gzip files, are read from the path.
                serieslist = dataSource.Descendants().
                    Where(Function(x) x.Name.LocalName = "Series")
            ElseIf DataFilePath IsNot Nothing AndAlso DataFilePath.Length > 0 Then
                serieslist = XmlFileReader.ExtractElementsFromGzipXmlStream(DataFilePath, "Series")
            End If
        End If

        ' Nothing is returned when there is neither a loaded document nor a non-empty path.
        If serieslist Is Nothing Then Return Nothing
        Dim looseMatch As XElement = Nothing
        For Each ser In serieslist
            loAtt = New Hashtable
            ReadObjectAttributes(ser, loAtt, True)

            ' Only attributes listed in seriesAttrFromDsd count toward the key when that list is
            ' given, so extra attributes in the file do not break a match.
            lsKey = Util.myCStr(BuildSeriesKeyFromAttributes(loAtt, seriesAttrFromDsd)).ToLower
            Dim loPattern As Hashtable = Util.CreateAttrHTFromSearchExpression(vsKey)
            Dim loKey As Hashtable = Util.CreateAttrHTFromSearchExpression(lsKey)

            ' The series key is the pattern here, so a search like "freq=m" can match a series key
            ' that carries more dimensions.
            If Util.MatchSearchHT(loPattern, loKey) Then  ' allow search expression to imply further attributes (additional attributes)
                Return ser
            End If

            ' Containment lets a partial key match; "freq=m" matches "freq=m.ref_area=de". Because
            ' "Or" evaluates both sides, this applies even when the keys are not equal.
            If vsKey.Equals(lsKey) Or lsKey.Contains(vsKey) Then
                Return ser
            Else
                ' Keys longer than 255 characters never reach the SERIES_BDM check below; they go
                ' straight to the loose match.
                If lsKey.Length > 255 Then
                    If lsKey.Contains(vsKey) Then
                        Return ser
                    Else
                        ' The last dot-separated part is dropped, so "freq=m.ref_area=de" is tried
                        ' as "freq=m". A key with no dot, or one starting with a dot, is not tried
                        ' this way. The first such series is taken only when no series matches the key.
                        liInstr = vsKey.LastIndexOf(".")
                        If liInstr > 0 Then
                            lsExpr = ""
                            lsExpr = vsKey.Substring(0, liInstr)
                            If lsKey.Contains(lsExpr) AndAlso looseMatch Is Nothing Then
                                looseMatch = ser
                            End If
                        End If
                    End If
                ElseIf vsSeriesId IsNot Nothing Then
                    ' A two-part series id whose first part is SERIES_BDM (in any case) returns
                    ' the current series whatever its key, provided earlier checks did not already
                    ' return.
                    ary = Split(vsSeriesId, "__")
                    If ary.Length = 2 And ary(0).ToUpper.Equals("SERIES_BDM") Then
                        Return ser
                    End If

                Else
                    ' Same loose rule as above: "freq=m.ref_area=de" is tried as "freq=m", and the
                    ' first series containing that is kept as a fallback.
                    liInstr = vsKey.LastIndexOf(".")
                    If liInstr > 0 Then
                        lsExpr = ""
                        lsExpr = vsKey.Substring(0, liInstr)
                        If lsKey.Contains(lsExpr) AndAlso looseMatch Is Nothing Then
                            looseMatch = ser
                        End If
                    End If
                End If

            End If

        Next ser

        Return looseMatch
    End Function

    ''' <summary>
    ''' Builds a key such as "FREQ=M.REF_AREA=DE" from an attribute table. Names are upper-cased,
    ''' entries are kept sorted, and the final dot is removed.
    ''' </summary>
    Public Overridable Function BuildSeriesKeyFromAttributes(ByRef rseriesAtt As Hashtable, Optional ByRef seriesAttrFromDsd As List(Of String) = Nothing) As String
        Dim lsKey As String = ""
        Dim larKeys As New ArrayList
        Dim loAtt As Object

        '2020-09-25: replaced keysonly with seriesdimensions
        loAtt = rseriesAtt.Clone

        If seriesAttrFromDsd IsNot Nothing AndAlso seriesAttrFromDsd.Count > 0 Then
            Dim loAtt2 As New Hashtable
            For Each sdmxObj As String In loAtt.Keys
                ' A DSD list name matches the attribute name as written, in upper case, or in
                ' lower case.
                If seriesAttrFromDsd.Contains(sdmxObj) OrElse seriesAttrFromDsd.Contains(sdmxObj.ToUpper) OrElse seriesAttrFromDsd.Contains(sdmxObj.ToLower) Then
                    loAtt2.Add(sdmxObj, loAtt(sdmxObj))
                End If
            Next sdmxObj
            loAtt = loAtt2
        End If

        For Each sdmxObj As String In loAtt.Keys
            ' These names are compared case-sensitively, so for example "START" is not excluded
            ' while "start" is.
            If Not (sdmxObj.Equals("start") OrElse sdmxObj.Equals("end") OrElse
                sdmxObj.Equals("description") OrElse sdmxObj.Equals("last_update") OrElse
                            sdmxObj.Equals("TIME_FORMAT") OrElse sdmxObj.Equals("NAMEPT_INDICATOR")) Then

                Dim sdmxvalue As String = Util.myVStr(loAtt.Item(sdmxObj))
                If sdmxvalue IsNot Nothing Then
                    ' Values containing a space are left out of the key entirely.
                    If InStr(sdmxvalue, " ") <= 0 Then
                        '2017-10-06: accomodate replacement here
                        sdmxvalue = Replace(sdmxvalue, ".", "_")
                        ' Only the first of these cases applies because of ElseIf; "(a)" becomes
                        ' "a)" and keeps its closing parenthesis.
                        If sdmxvalue IsNot Nothing AndAlso sdmxvalue.Contains("??") Then
                            sdmxvalue = Replace(sdmxvalue, "??", "")
                        ElseIf sdmxvalue IsNot Nothing AndAlso sdmxvalue.Contains("(") Then
                            sdmxvalue = Replace(sdmxvalue, "(", "")
                        ElseIf sdmxvalue IsNot Nothing AndAlso sdmxvalue.Contains(")") Then
                            sdmxvalue = Replace(sdmxvalue, ")", "")
                        End If

                        Dim lsDimK As String = sdmxObj.ToUpper & "=" & sdmxvalue & "."
                        Dim llInserted As Boolean = False
                        ' Insertion keeps entries in ascending order with the < operator; adding
                        ' "FREQ=M." to ["REF_AREA=DE."] inserts it at index 0, giving
                        ' "FREQ=M.REF_AREA=DE".
                        For liDim As Integer = 0 To larKeys.Count - 1
                            Dim lsDim As String = larKeys.Item(liDim)
                            If lsDimK < lsDim Then
                                larKeys.Insert(liDim, lsDimK)
                                llInserted = True
                                Exit For
                            End If
                        Next liDim
                        If Not llInserted Then larKeys.Add(lsDimK)
                    End If
                End If
            End If
        Next

        If larKeys.Count > 0 Then
            lsKey = ""
            For Each lsDim As String In larKeys
                lsKey &= lsDim
            Next lsDim
            ' Every entry ends with ".", so this strips the separator left after the last entry.
            If lsKey.EndsWith("_") OrElse lsKey.EndsWith(".") Then lsKey = Mid(lsKey, 1, lsKey.Length - 1)
            BuildSeriesKeyFromAttributes = lsKey
        Else
            ' An empty result tells ReadSeriesSelection to use its numbered fallback key instead.
            Return ""
        End If
    End Function

    '2020-08-24: added a joker parameter similar to access code
    Public Overridable Function ReadSeriesSelection(ByVal searchExpression As String, ByRef matchedSeriesInfo As Hashtable, Optional filter As String = Nothing) As Boolean
        ' Adds every series whose key or attributes match searchExpression to matchedSeriesInfo,
        ' keyed by "dataset__key", and always returns True.
        Dim lsKey As String
        Dim loAttributeValues As Hashtable
        Dim lvSerie As XElement
        Dim liIdx As Integer = 0
        Dim lsDataSetName As String = ""

        '2019-05-21: 1. get the current datsetID from (renamed) property
        '            2. get the current series info based on provided search epression
        lsDataSetName = DatasetID
        ' The series list is re-read from the loaded document (a local file) or else from the
        ' gzip file at DataFilePath. This replaces the cached serieslist that GetSeriesByIndex and
        ' GetSeriesByKey reuse.
        If dataSource IsNot Nothing Then
            ' Rebuilding the list here means the series found reflect the current document or file
            ' on each call.
            serieslist = dataSource.Descendants().Where(Function(x) x.Name.LocalName = "Series")
        Else
            serieslist = XmlFileReader.ExtractElementsFromGzipXmlStream(DataFilePath, "Series")
        End If
        For Each lvSerie In serieslist

            liIdx = liIdx + 1

            ' A case-insensitive table lets pattern matching ignore the case of attribute names.
            loAttributeValues = New Hashtable(StringComparer.InvariantCultureIgnoreCase)
            lsKey = lsDataSetName.ToLower

            ' added a readObjectAttributes routine to implicitly obtain observations if they match the search expression
            ReadObjectAttributes(lvSerie, loAttributeValues, True)
            Dim lbFinalOK As Boolean = False
            Dim loPattern As Hashtable = Util.CreateAttrHTFromSearchExpression(searchExpression)
            If loPattern IsNot Nothing AndAlso loPattern.Count > 0 Then
                ' An attribute match alone is enough to select the series, even if the built key
                ' does not match.
                lbFinalOK = Util.MatchSearchHT(loAttributeValues, loPattern)
            End If

            lsKey = BuildSeriesKeyFromAttributes(loAttributeValues)
            If lsKey > "" Then
                lsKey = lsDataSetName.ToLower & "__" & lsKey
            Else
                ' A series without a usable key gets a numbered key; the third series of dataset
                ' "EXR" becomes "exr__s003".
                lsKey = lsDataSetName.ToLower & "__s" & liIdx.ToString("D3")
            End If

            ' A fresh table is filled with vbForKey False, so the stored attributes can differ
            ' from those used to build the key.
            loAttributeValues = New Hashtable
            ' With filter "q1", the key "exr__freq=m" becomes "exr__freq=m@q1" before matching.
            If filter > "" Then lsKey &= "@" & filter

            ' "Or" evaluates MatchSearchExpression even when lbFinalOK is already True.
            If Util.MatchSearchExpression(lsKey, searchExpression) Or lbFinalOK Then
                ReadObjectAttributes(lvSerie, loAttributeValues, False)
                ' The check uses the key as it is stored. When keys are duplicated, the first series
                ' found is kept.
                If Not matchedSeriesInfo.ContainsKey(If(lsKey.Length > 255, lsKey.Substring(0, 255), lsKey)) Then
                    '2023-01-04: added check for key length here.
                    If lsKey.Length > 255 Then
                        lsKey = lsKey.Substring(0, 255)
                    End If
                    matchedSeriesInfo.Add(lsKey, loAttributeValues)
                End If
            End If

        Next lvSerie

        Return True
    End Function


    ''' <summary>
    ''' Subclasses decode one series element into its attribute table and observation dictionary for
    ''' their message layout.
    ''' </summary>
    Public MustOverride Function ReadObject(seriesObj As XElement, ByRef seriesAttributeInfo As Hashtable, ByRef seriesObservationInfo As Dictionary(Of String, String), Optional ByVal seriesSuffixIdentifier As String = Nothing) As Boolean
    ''' <summary>
    ''' Subclasses fill the table with the series attributes; the base class passes True when it
    ''' builds or matches a key and False when it stores matched attributes.
    ''' </summary>
    Public MustOverride Sub ReadObjectAttributes(seriesObj As XElement, ByRef seriesAttributeInfo As Hashtable, Optional vbForKey As Boolean = False)

    '2018-12-21: added read of header information to top-level xml reader
    '2018-12-21: removed option to read data/structure header from msg:header
    '2018-12-21: Changed the function to a shared function to prevent read of header for each time series

    Public Shared Sub ReadHeader(datapath As String)
        ' When loading fails the error is printed and the shared tables stay as the caller left
        ' them, which after Initialize means empty.
        Dim vDoc As XDocument = Nothing

        Try
            vDoc = XDocument.Load(datapath)

        Catch ex As Exception
            Console.WriteLine(ex.Message)
            Exit Sub
        End Try

        ' Every element named Header counts, whatever its namespace or depth.
        Dim headerList As IEnumerable(Of XElement) = vDoc.Descendants().
            Where(Function(x) x.Name.LocalName = "Header")

        If headerList.Count > 0 Then
            ' Elements of the whole Header list gives the direct children of each Header; two
            ' children with the same local name make Hashtable.Add throw.
            For Each item As XElement In headerList.Elements
                Dim objName As String = item.Name.LocalName.ToString
                Dim FileAgency As String = item.Value.ToString
                headerInfo.Add(objName, FileAgency)
                If objName.Equals("Structure") Then
                    ReadHeaderStructure(item)
                End If
            Next
        End If
        ' Runs after the header loop so that its fallback can read DataSetAgency from headerInfo.
        ReadKeyFamilyName(vDoc.Root)
    End Sub

    '2023-02-10: added read header function for Web Services data source
    Public Shared Sub ReadHeaderWS(dataFilePath As String)

        ' The header is taken from the gzip stream, and ReadKeyFamilyName is not called, so
        ' agencyID can only come from the Structure attributes.
        Dim headerList As IEnumerable(Of XElement) = XmlFileReader.ExtractElementsFromGzipXmlStream(dataFilePath, "Header")

        If headerList.Count > 0 Then
            For Each item As XElement In headerList.Elements
                Dim objName As String = item.Name.LocalName.ToString
                Dim FileAgency As String = item.Value.ToString
                headerInfo.Add(objName, FileAgency)
                If objName.Equals("Structure") Then
                    ReadHeaderStructure(item)
                End If
            Next
        End If
    End Sub

    Public Shared Sub ReadKeyFamilyName(item As XElement)
        Dim strGenericData As String = "http://www.SDMX.org/resources/SDMXML/schemas/v2_0/message"
        Dim agencyName As String = ""
        ' Agency lookup happens only when the root's first attribute value equals strGenericData;
        ' otherwise nothing is added here.
        If item.FirstAttribute.Value.Equals(strGenericData) Then
            Dim itemAttributes As IEnumerable(Of XAttribute) = item.Attributes()
            For Each attrib As XAttribute In itemAttributes
                Dim attribName As String = attrib.Name.LocalName.ToString
                Dim schemaLocation As String = ""
                If attribName.Contains("schemaLocation") Then
                    Dim schemaHostLocation As String = attrib.Value.ToString
                    ' Traced: a schemaLocation value "x=AG:DSD:1.0" splits on "=" to "AG:DSD:1.0"
                    ' and on ":" to three parts, giving agency "AG". Fewer than three parts adds
                    ' nothing.
                    Dim locationArray As String() = schemaHostLocation.Split(New String() {"="}, StringSplitOptions.None)
                    If locationArray.Length > 1 Then
                        schemaLocation = locationArray(1)
                    End If
                    Dim strArray As String() = schemaLocation.Split(New String() {":"}, StringSplitOptions.None)
                    If strArray.Count > 2 Then
                        agencyName = strArray(0) 'agency Name is passed as the first element of the schema local array
                        headerMsgSructure.Add("agencyID", agencyName)
                    End If
                End If
            Next


            ' When the schema location gave no agency, headerInfo's DataSetAgency is used; if that
            ' entry is absent, Nothing is stored as the agencyID.
            If agencyName.Length <= 0 Then 'if no agency name from the schema URL take from the header
                agencyName = headerInfo.Item("DataSetAgency")
                headerMsgSructure.Add("agencyID", agencyName)
            End If

        End If
    End Sub

    ''' <summary>
    ''' Copies the Structure element's own attributes, then the attributes of the first child of the
    ''' first descendant named Structure or StructureUsage.
    ''' </summary>
    Public Shared Sub ReadHeaderStructure(item As XElement)
        Dim itemAttributes As IEnumerable(Of XAttribute) = item.Attributes()

        For Each attrib As XAttribute In itemAttributes
            Dim attribName As String = attrib.Name.LocalName.ToString
            Dim attribValue As String = attrib.Value.ToString
            headerMsgSructure.Add(attribName, attribValue)
        Next
        ' For a header Structure with dimensionAtObservation="TIME_PERIOD" that wraps a Structure
        ' whose first child has id="X" and agencyID="A", the table ends up with those three keys.
        ' ElementAt(0) throws when no such descendant with a child element exists.
        itemAttributes = item.Descendants().
            Where(Function(x) x.Name.LocalName = "Structure" Or x.Name.LocalName = "StructureUsage").Elements.ElementAt(0).Attributes()
        For Each attrib As XAttribute In itemAttributes
            Dim attribName As String = attrib.Name.LocalName.ToString
            Dim attribValue As String = attrib.Value.ToString
            headerMsgSructure.Add(attribName, attribValue)
        Next
    End Sub

    ''' <summary>
    ''' "C:\data\exr.xml" (or "/data/exr.xml") gives "exr".
    ''' </summary>
    Public Function GetFileName(filepath As String) As String
        Return System.IO.Path.GetFileNameWithoutExtension(filepath)
    End Function

    Public Function DetermineBestDsd(dsdFileList As Hashtable, datapath As String) As Hashtable
        ' Returns the given table unchanged, so structureList refers to the caller's own list.
        Return dsdFileList
    End Function
End Class

''' <summary>
''' Plain holder for identifying a structure definition; language defaults to "en" and the other
''' fields start as Nothing.
''' </summary>
Public Class DSDStructureInfo
    Public id As String
    Public agencyId As String
    Public version As String
    Public language As String = "en"

End Class
