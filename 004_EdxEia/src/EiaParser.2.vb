' 20090727
' 20090729
' 20090730 - fix pb
' 20090805
' 20120226

''' <summary>
''' EIA reads a json string containing one to many lines of data
''' </summary>
Public Class EiaParser

#Region "Declarations"

    ''' <summary>
    ''' The class keeps one reader and one token position. t and val always hold the last token
    ''' read or peeked, so each routine tests them right after its own ReadToken or PeekToken.
    ''' </summary>
    Dim j As EViewsEdx.JsonReader

    Dim t As EViewsEdx.JsonTokenType ' token type
    Dim val As Object = Nothing ' Token value
    Public lastObjectType As String = Nothing
    Public lastErrorMessage As String = Nothing

#End Region

#Region "Private"

    ''' <summary>
    ''' These buffers are shared by all series reads and hold only the most recent series. A
    ''' count of -1 means the last read did not finish.
    ''' </summary>
    Private cachedSeriesId As String = Nothing
    Private seriesAttributeBufferSize As Integer = -1
    Private seriesAttributeBufferNames() As String
    Private seriesAttributeBufferVals() As Object
    Private seriesAttributeBufferCount As Integer = -1
    Private seriesObsBufferSize As Integer = -1
    Private seriesObsBufferIds() As String = Nothing
    Private seriesObsBufferVals() As Double = Nothing
    Private seriesObsBufferCount As Integer = -1
    Public lastCategoryId As Integer
    ''' <summary>
    ''' Series are keyed by name (String) and categories by id (Integer). Category lookups must
    ''' pass an Integer, since a String key with the same digits is a different key.
    ''' </summary>
    Private cachedSeriesInfo As Hashtable = Nothing
    Private cachedCategoryInfo As Hashtable = Nothing

#End Region

#Region "Functions"

    Sub New(jsonReader As EViewsEdx.JsonReader)
        '
        ' initialize new instance
        '
        j = jsonReader
        '
        ' initialize seriesInfo and categoryInfo objects used to store information during a bulk
        ' load.
        '
        cachedSeriesInfo = New Hashtable
        cachedCategoryInfo = New Hashtable
    End Sub

#Region "General"

    ''' <summary>
    ''' Called wherever the input departs from what the parser expects. Its body is empty, so
    ''' these calls never change a result.
    ''' </summary>
    Public Sub DebugBreak()
    End Sub

    ''' <summary>
    ''' A JSON_ERROR token stays in t, so the caller's type test fails and it returns False.
    ''' </summary>
    Private Sub ReadToken()
        t = j.ReadToken(val)
        '
        ' skip these
        '
        If t = EViewsEdx.JsonTokenType.JSON_ERROR Then
            DebugBreak()
        End If
    End Sub

    ''' <summary>
    ''' Leaves the reader where it is, so the routine called next can read the same token as its
    ''' own first one.
    ''' </summary>
    Private Sub PeekToken()
        t = j.PeekToken(val)
        '
        ' skip these
        '
        If t = EViewsEdx.JsonTokenType.JSON_ERROR Then
            DebugBreak()
        End If
    End Sub

#End Region

#Region "Bulk Import"

    ''' <summary>
    ''' Reads EIA bulk ZIP file and returns caches object counts.
    ''' </summary>
    ''' <param name="skipSeriesValues">Flag to skip over series value sections</param>
    ''' <param name="duplicateSeriesCount">Number of duplicate series encountered</param>
    ''' <param name="duplicateCategoryCount">Number of duplicate categories encountered</param>
    ''' <returns>True if successful.</returns>
    Function ScanBulkFile(
            ByVal skipSeriesValues As Boolean,
            ByRef duplicateSeriesCount As Integer,
            ByRef duplicateCategoryCount As Integer
    ) As Boolean
        '
        ' Read series and category objects at the top level of the
        ' bulk file. We need to keep start and end times from the
        ' series attributes and parentage from the categories in
        ' order to be able to preview importing one or more series.
        '
        Dim seriesName As String
        Dim seriesInfo As EiaSeriesInfo
        Dim seriesCount As Integer
        Dim categoryId As Integer
        Dim categoryCount As Integer

        Dim location As Long

        '
        ' who deliniates series and categories
        '
        cachedSeriesInfo.Clear()
        cachedCategoryInfo.Clear()
        '
        ' preload series info obj
        '
        seriesCount = 0
        categoryCount = 0
        duplicateSeriesCount = 0
        '
        Do
            '
            ' PeekToken() scan top level categories and series in the bulkfile.
            ' Note that we're collecting info from both the "data" and
            ' "childseries" sections
            '
            PeekToken()
            '
            If t = EViewsEdx.JsonTokenType.JSON_EOF Then
                Exit Do
            End If
            '
            If t <> EViewsEdx.JsonTokenType.JSON_OBJECT_BEGIN Then
                Return False
            End If
            '
            location = j.GetPosition()
            seriesName = Nothing
            seriesInfo = New EiaSeriesInfo
            seriesInfo.location = location
            ' ReadSeries returning False ends the series loop, not the scan.
            If Not ReadSeries(seriesName, skipSeriesValues, seriesInfo) Then
                Exit Do
            End If
            '
            ' scan this series name
            '
            Try
                ' Hashtable.Add throws on a key already present, so the first occurrence keeps
                ' its cache entry and later ones are only counted. seriesName is never Nothing
                ' here, because ReadSeries returns True only after reading a string
                ' "series_id".
                cachedSeriesInfo.Add(seriesName, seriesInfo)
            Catch
                duplicateSeriesCount += 1
            End Try
            seriesCount += 1
        Loop
        '
        ' So far so good.
        '
        If duplicateSeriesCount > 0 Then
            DebugBreak()
        End If
        '
        duplicateCategoryCount = 0
        '
        If (t <> EViewsEdx.JsonTokenType.JSON_EOF And t <> EViewsEdx.JsonTokenType.JSON_ERROR) Then
            '
            ' optional categories are back
            '
            Do
                '
                ' PeekToken() scan top level categories and series in the bulkfile.
                ' Note that we're collecting info from both the "data" and
                ' "childseries" sections
                '
                PeekToken()
                '
                If t = EViewsEdx.JsonTokenType.JSON_EOF Then
                    Exit Do
                End If
                '
                If t <> EViewsEdx.JsonTokenType.JSON_OBJECT_BEGIN Then
                    Return False
                End If
                '
                location = j.GetPosition()
                categoryId = -1
                If Not ReadCategory(categoryId) Then
                    Exit Do
                End If
                '
                ' Set the cached category object start location
                '
                If cachedCategoryInfo(categoryId).location > 0 Then
                    duplicateCategoryCount += 1
                Else
                    cachedCategoryInfo(categoryId).location = location
                End If
                categoryCount += 1
            Loop
        End If
        '
        If duplicateCategoryCount > 0 Then
            DebugBreak()
        End If
        '
        ' Note that sometimes we end up pointing
        ' to the end of the file rather than pointing to token EOF when starting
        ' read operations. In this case, we've probably read beyond the end of the
        ' data and it kinds of makes sense to back up a step.
        '
        If t <> EViewsEdx.JsonTokenType.JSON_EOF Then
            DebugBreak()
            Return False
        End If
        '
        ScanBulkFile = True
    End Function

    ''' <summary>
    ''' Caches series information in the bulk file at the specified file position
    ''' </summary>
    ''' <param name="id">Series name</param>
    ''' <param name="skipSeriesdata">Flags we want to skip the value section</param>
    ''' <returns></returns>
    Function CacheSeriesInBulkFile(ByVal id As String, ByVal skipSeriesdata As Boolean) As Boolean
        Dim seriesInfo As Object
        '
        seriesInfo = cachedSeriesInfo(id)
        If Not (seriesInfo Is Nothing) Then
            '
            ' we have the series start location. move to it and cache
            ' cache attributes and values
            '
            j.Restart(seriesInfo.location)
            '
            If Not ReadSeries(Nothing, skipSeriesdata) Then
                CacheSeriesInBulkFile = False
                Exit Function
            End If
            '
            CacheSeriesInBulkFile = True
            Exit Function
        End If
        '
        CacheSeriesInBulkFile = False
    End Function

    ''' <summary>
    ''' Gets cached series
    ''' </summary>
    ''' <param name="attr"></param>
    Sub FetchSeriesAttributesFromCache(ByRef attr As Object)
        Dim i As Integer

        ' Each row is one attribute, with column 0 the name and column 1 the value. Call only
        ' after a successful ReadSeries has set the count; a count of 0 gives an empty array.
        attr = New Object(seriesAttributeBufferCount - 1, 1) {}

        For i = 0 To seriesAttributeBufferCount - 1
            attr(i, 0) = seriesAttributeBufferNames(i)
            attr(i, 1) = seriesAttributeBufferVals(i)
        Next i
    End Sub

    Function ReadSeriesAttributesInBulkFile(ByVal id As String, ByRef attr As Object) As Boolean
        ' Reads attributes only, without refilling the observation buffers. When the id is not
        ' cached or its object fails to parse, attr is left untouched and False is returned.
        If CacheSeriesInBulkFile(id, True) Then
            FetchSeriesAttributesFromCache(attr)
            ReadSeriesAttributesInBulkFile = True
        End If
    End Function

    Sub FetchSeriesFromCache(ByRef attr As Object, ByRef vals As Object, ByRef ids As Object)
        Dim i As Integer

        FetchSeriesAttributesFromCache(attr)

        ' New arrays, so the caller's copies survive the next read reusing the buffers.
        ids = New String(seriesObsBufferCount - 1) {}
        vals = New Double(seriesObsBufferCount - 1) {}

        For i = 0 To seriesObsBufferCount - 1
            ids(i) = seriesObsBufferIds(i)
            vals(i) = seriesObsBufferVals(i)
        Next i

    End Sub

    Function ReadSeriesInBulkFile(ByVal id As String, ByRef attr As Object, ByRef vals As Object, ByRef ids As Object) As Boolean
        '
        ' Briefly note that we don't cache data if the series turns up in
        ' more than one place (duplicate). If we do want this stuff cached
        ' and run into a lot of duplicates, we will run out of memory.
        '
        If CacheSeriesInBulkFile(id, False) Then

            FetchSeriesFromCache(attr, vals, ids)

            ReadSeriesInBulkFile = True
        End If
    End Function

    ''' <summary>
    ''' The enumerator walks the live cache. Anything that adds to it, such as another scan or a
    ''' reply with new child series, ends the enumeration with InvalidOperationException.
    ''' </summary>
    Function GetCachedSeriesEnumerator() As IDictionaryEnumerator
        Return cachedSeriesInfo.GetEnumerator()
    End Function

    ''' <summary>
    ''' Duplicate ids in the list throw on Add, and ids not in the cache come back with a value
    ''' of Nothing. A Nothing list returns Nothing.
    ''' </summary>
    Function GetSelectedSeriesEnumerator(ids() As String) As IDictionaryEnumerator
        Dim cachedSeries As Hashtable
        Dim id As String
        '
        If Not (ids Is Nothing) Then
            cachedSeries = New Hashtable()
            '
            For Each id In ids
                cachedSeries.Add(id, cachedSeriesInfo(id))
            Next id
            Return cachedSeries.GetEnumerator()
        End If

        Return Nothing

    End Function

#End Region

    ' 20090729 ' handle data order bug
    Function ReadWebReply() As Boolean
        ' A web reply is exactly one top-level object; any token after its closing brace fails
        ' the reply.
        If Not ReadWebObject() Then
            ReadWebReply = False
        Else
            ReadToken()
            If t <> EViewsEdx.JsonTokenType.JSON_EOF Then
                ReadWebReply = False
            Else
                ReadWebReply = True
            End If
        End If
    End Function

#Region "Seek to field"

    ''' <summary>
    ''' Finds the next JSON object at root level. Returns its field
    ''' and value. Use lastObjectType to determine the result.
    ''' </summary>
    ''' <returns></returns>
    Function ReadWebObject() As Boolean
        ReadToken()
        '
        If t <> EViewsEdx.JsonTokenType.JSON_OBJECT_BEGIN Then
            ReadWebObject = False
        Else
            Do
                ReadToken()
                '
                If t = EViewsEdx.JsonTokenType.JSON_OBJECT_END Then
                    Exit Do
                End If
                '
                If t <> EViewsEdx.JsonTokenType.JSON_FIELDNAME Then
                    ReadWebObject = False
                    Exit Function
                End If
                '
                If val = "request" Then
                    j.SkipValue()
                ElseIf val = "series" Then
                    lastObjectType = val
                    If Not ReadSeriesArray() Then
                        ReadWebObject = False
                        Exit Function
                    End If
                ElseIf val = "category" Then
                    lastObjectType = val
                    ' lastCategoryId is passed by reference, so a "category" section replaces
                    ' it. Its previous value is what children get if "category_id" comes late
                    ' in the object.
                    If Not ReadCategory(lastCategoryId) Then
                        ReadWebObject = False
                        Exit Function
                    End If
                ElseIf val = "data" Then

                    ' Set before the object is read, so it stays "error" even when ReadError
                    ' fails. An error reply still lets ReadWebObject and ReadWebReply succeed,
                    ' with the message in lastErrorMessage.
                    lastObjectType = "error"
                    If Not ReadError(lastErrorMessage) Then
                        ReadWebObject = False
                        Exit Function
                    End If
                    DebugBreak()
                Else
                    j.SkipValue()
                End If
            Loop
            '
            ReadWebObject = True
        End If

    End Function

    Function ReadError(ByRef errmsg As String) As Boolean
        Dim hasError As Boolean
        '
        ReadToken()
        If t <> EViewsEdx.JsonTokenType.JSON_OBJECT_BEGIN Then
            ReadError = False
        Else
            hasError = False
            Do
                ReadToken()
                '
                If t = EViewsEdx.JsonTokenType.JSON_OBJECT_END Then
                    Exit Do
                End If
                '
                If t <> EViewsEdx.JsonTokenType.JSON_FIELDNAME Then
                    ReadError = False
                    Exit Function
                End If
                '
                If val = "error" Then
                    ReadToken()
                    If t <> EViewsEdx.JsonTokenType.JSON_STRING Then
                        ReadError = False
                        Exit Function
                    Else
                        hasError = True
                        errmsg = val
                    End If
                Else
                    j.SkipValue()
                End If
                '
            Loop

            ' A "data" object without "error" is rewound and reported as a failure, so the
            ' reply fails as well.
            If Not hasError Then
                j.RewindValue()
                ReadError = False
                Exit Function
            End If
            ReadError = True
        End If

    End Function

    ''' <summary>
    ''' Finds the next series json object at root level
    ''' </summary>
    ''' <returns></returns>
    Function ReadSeriesArray() As Boolean
        ReadToken()
        '
        If t <> EViewsEdx.JsonTokenType.JSON_ARRAY_BEGIN Then
            ReadSeriesArray = False
        Else
            Do
                ' Peeked so ReadSeries can check the opening brace itself.
                PeekToken()
                If t = EViewsEdx.JsonTokenType.JSON_ARRAY_END Then
                    Exit Do
                End If
                '
                If Not ReadSeries(Nothing) Then
                    ReadSeriesArray = False
                    Exit Function
                End If
                '
            Loop
            '
            ReadToken() ' ARRAY_END
            ReadSeriesArray = True
        End If

    End Function

    ''' <summary>
    ''' Reads a series configuration object from the json input string and returns True
    ''' if it can do so. Used for web service API and downloading bulk data
    ''' from a zip file. The startText and endText strings need a little bit of 
    ''' manipulation before being used. If so, that workup is done automatically at
    ''' this level of the code.
    ''' </summary>
    ''' <param name="id"></param>
    ''' <param name="skipSeriesData"></param>
    ''' <param name="seriesInfo"></param>
    ''' <returns></returns>
    Function ReadSeries(
            ByRef id As String,
            Optional ByVal skipSeriesData As Boolean = False,
            Optional ByRef seriesInfo As EiaSeriesInfo = Nothing
    ) As Boolean
        Dim seriesDesc As String = Nothing
        Dim seriesFreq As String = Nothing
        Dim startText As String = Nothing
        Dim endText As String = Nothing
        Dim seriesLastUpdate As Date = Nothing
        '
        Dim attributeCount As Integer
        Dim i As Integer
        '
        Dim hasSeriesId As Boolean = False
        Dim hasSeriesobs As Boolean = False
        '
        Const lowseriesAttributeBufferSize As Integer = 50

        ReadToken()
        '
        If t <> EViewsEdx.JsonTokenType.JSON_OBJECT_BEGIN Then
            ReadSeries = False
            Exit Function
        End If
        ' Allocated once on the first call and reused for every series afterwards; the buffers
        ' grow but never shrink.
        If seriesAttributeBufferSize < 0 Then
            seriesAttributeBufferSize = lowseriesAttributeBufferSize
            ReDim seriesAttributeBufferNames(seriesAttributeBufferSize - 1)
            ReDim seriesAttributeBufferVals(seriesAttributeBufferSize - 1)
        End If
        ' Stays -1 until the whole object has been read, so a failed read never leaves a count
        ' that matches partly filled buffers.
        seriesAttributeBufferCount = -1
        seriesObsBufferCount = 0
        '
        attributeCount = 0
        Do
            ReadToken() ' OBJECT_FIELDNAME
            '
            If t = EViewsEdx.JsonTokenType.JSON_OBJECT_END Then
                Exit Do
            End If
            '
            If t <> EViewsEdx.JsonTokenType.JSON_FIELDNAME Then
                ReadSeries = False
                Exit Function
            End If
            '
            If attributeCount >= seriesAttributeBufferSize Then
                seriesAttributeBufferSize = seriesAttributeBufferSize * 2
                ReDim Preserve seriesAttributeBufferNames(seriesAttributeBufferSize)
                ReDim Preserve seriesAttributeBufferVals(seriesAttributeBufferSize)
            End If

            If val = "series_id" Then
                hasSeriesId = True
                ReadToken()
                If t <> EViewsEdx.JsonTokenType.JSON_STRING Then
                    ReadSeries = False
                    Exit Function
                End If
                id = val
            ElseIf val = "description" Then
                ReadToken()
                If t <> EViewsEdx.JsonTokenType.JSON_STRING Then
                    ReadSeries = False
                    Exit Function
                End If
            ElseIf val = "f" Then
                ReadToken()
                If t <> EViewsEdx.JsonTokenType.JSON_STRING Then
                    ReadSeries = False
                    Exit Function
                End If
                '
                ' transform frequency to desired ascii character
                '
                seriesFreq = val
                ' Frequency code "4" is stored as "W", so the date conversions below and the
                ' stored attribute both see "W".
                If seriesFreq = "4" Then
                    seriesFreq = "W"
                End If
                seriesAttributeBufferNames(attributeCount) = "freq"
                seriesAttributeBufferVals(attributeCount) = seriesFreq
                attributeCount += 1
            ElseIf val = "start" Then
                ReadToken()
                If t <> EViewsEdx.JsonTokenType.JSON_STRING Then
                    ReadSeries = False
                    Exit Function
                End If
                startText = val

            ElseIf val = "end" Then
                ReadToken()
                If t <> EViewsEdx.JsonTokenType.JSON_STRING Then
                    ReadSeries = False
                    Exit Function
                End If
                endText = val


            ElseIf val = "update" Or val = "updated" Or val = "last_updated" Then
                ReadToken()
                If t <> EViewsEdx.JsonTokenType.JSON_STRING Then
                    ReadSeries = False
                    Exit Function
                End If
                Dim dateFormat() As String
                '
                ' This date is surrounded by zulu...
                '
                Dim ci As System.Globalization.CultureInfo
                ci = System.Globalization.CultureInfo.InvariantCulture
                dateFormat = New String() {
                        "dd-MMM-yy hh.mm.ss tt",
                        "yyyy-MM-ddThh:mm:sszzz",
                        "yyyy-MM-ddTHH:mm:sszzz"
                }
                ' ParseExact throws FormatException when the text matches none of the three
                ' patterns, and the exception leaves ReadSeries and its callers. Since the
                ' patterns end in zzz, the parsed value is adjusted to local time. The "hh"
                ' form accepts hours 01 to 12 only and the "HH" form 00 to 23;
                ' "2011-03-18T08:58:11-04:00" matches both.
                seriesLastUpdate = Date.ParseExact(val, dateFormat, ci, Globalization.DateTimeStyles.None)
                seriesAttributeBufferNames(attributeCount) = "last_update"
                ' The attribute keeps the text as delivered; only seriesInfo.lastUpdate gets
                ' the parsed Date.
                seriesAttributeBufferVals(attributeCount) = val
                attributeCount += 1
            ElseIf val = "name" Then
                ReadToken()
                If t <> EViewsEdx.JsonTokenType.JSON_STRING Then
                    ReadSeries = False
                    Exit Function
                End If
                seriesDesc = val
                seriesAttributeBufferNames(attributeCount) = "description"
                seriesAttributeBufferVals(attributeCount) = val
                attributeCount += 1
            ElseIf val = "data" Then
                hasSeriesobs = True
                '
                ' Pass through series data
                '
                If Not skipSeriesData Then
                    If Not ReadSeriesObservations() Then
                        ReadSeries = False
                        Exit Function
                    End If
                Else
                    j.SkipValue()
                End If
            Else
                ' The name is written before its value is known. The count only advances for a
                ' scalar, so an array or object value leaves the name to be overwritten by the
                ' next attribute. PeekToken fills val without consuming it, and SkipValue then
                ' consumes the value whatever its type.
                seriesAttributeBufferNames(attributeCount) = val
                '
                PeekToken()
                '
                If t = EViewsEdx.JsonTokenType.JSON_STRING Or
                   t = EViewsEdx.JsonTokenType.JSON_NUMBER Or
                   t = EViewsEdx.JsonTokenType.JSON_BOOL Or
                   t = EViewsEdx.JsonTokenType.JSON_NULL Then
                    seriesAttributeBufferVals(attributeCount) = val
                    attributeCount += 1
                End If
                '
                ' Skip over values we haven't configured for
                '
                j.SkipValue()
            End If
        Loop

        '
        ' we must have a series id if we want to cache this stuff
        '
        If hasSeriesId Then
        Else
            ' A series object without "series_id" fails here after the reader is rewound over
            ' it. ScanBulkFile depends on this: the first category object in a bulk file ends
            ' its series loop, and the rewind lets the category loop read that same object
            ' again.
            j.RewindValue()
            ReadSeries = False
            Exit Function
        End If

        '
        ' transform end dates to eviews format.
        ' For example; "2011-03-18T08:58:11-04:00"
        '
        ' At this time, we don't preserve minutes etc in EViews objects. Later...
        '
        '
        ' Start time
        '
        If Len(startText) > 0 Then
            ' The branches in order: monthly "201103" becomes "2011M03", and quarterly "20111"
            ' becomes "2011Q1". Any other eight-character text such as "20110318" becomes
            ' "2011-03-18". Hourly "20110318T08" becomes "2011-03-18 08:00", with the ninth
            ' character dropped. The length test comes before the hourly one, and text
            ' matching no branch, such as "2011", is kept unchanged.
            If seriesFreq = "M" And InStr(startText, "M") <= 0 Then
                startText = Left(startText, 4) + "M" + Mid(startText, 5)
            ElseIf seriesFreq = "Q" And InStr(startText, "Q") <= 0 Then
                startText = Left(startText, 4) + "Q" + Right(startText, 1)
            ElseIf Len(startText) = 8 Then
                startText = Left(startText, 4) + "-" + Mid(startText, 5, 2) + "-" + Right(startText, 2)
            ElseIf seriesFreq = "H" Then
                startText = Left(startText, 4) + "-" + Mid(startText, 5, 2) + "-" + Mid(startText, 7, 2) + " " + Mid(startText, 10, 2) + ":00"
            End If
            seriesAttributeBufferNames(attributeCount) = "start"
            seriesAttributeBufferVals(attributeCount) = startText
            attributeCount += 1
        End If
        '
        ' End time
        '
        If Len(endText) > 0 Then
            ' Same rules and examples as for the start text.
            If seriesFreq = "M" And InStr(endText, "M") <= 0 Then
                endText = Left(endText, 4) + "M" + Mid(endText, 5)
            ElseIf seriesFreq = "Q" And InStr(endText, "Q") <= 0 Then
                endText = Left(endText, 4) + "Q" + Right(endText, 1)
            ElseIf Len(endText) = 8 Then
                endText = Left(endText, 4) + "-" + Mid(endText, 5, 2) + "-" + Right(endText, 2)
            ElseIf seriesFreq = "H" Then
                endText = Left(endText, 4) + "-" + Mid(endText, 5, 2) + "-" + Mid(endText, 7, 2) + " " + Mid(endText, 10, 2) + ":00"
            End If
            seriesAttributeBufferNames(attributeCount) = "end"
            seriesAttributeBufferVals(attributeCount) = endText
            attributeCount += 1
        End If
        '
        ' convert series row labels to common format
        ' n.b.: "W" strings are already in eviews format
        '
        If seriesFreq = "M" Then
            For i = 0 To seriesObsBufferCount - 1
                Dim a, b As String
                a = seriesObsBufferIds(i)
                b = Left(a, 4) + "M" + Mid(a, 5)
                seriesObsBufferIds(i) = b
            Next
        ElseIf seriesFreq = "H" Then
            '
            ' That is, if this format isn't already in the series ob label...
            '
            For i = 0 To (seriesObsBufferCount - 1)
                Dim a As String
                a = seriesObsBufferIds(i)
                seriesObsBufferIds(i) = Left(a, 4) + "-" + Mid(a, 5, 2) + "-" + Mid(a, 7, 2) + " " + Mid(a, 10, 2) + ":00"
            Next
        End If
        '
        ' save series attributes in seriesInfo hash storage. We also
        ' save name in objects to make it easy to serialize them for
        ' caching.
        '
        If Not seriesInfo Is Nothing Then
            seriesInfo.description = seriesDesc
            seriesInfo.freq = seriesFreq
            seriesInfo.startText = startText
            seriesInfo.endText = endText
            seriesInfo.lastUpdate = seriesLastUpdate
        End If


        ' Published last, so any early return above leaves the count at -1.
        seriesAttributeBufferCount = attributeCount
        ReadSeries = True
    End Function

    ''' <summary>
    ''' Reads an array; each entry of which is an array of two values. First value is
    ''' the series row label; second value is value. Actual conversion is in specialized 
    ''' code outside the scope of this routine. This process stores labels and values in
    ''' the series observation buffers.
    ''' 
    ''' We stipulate that all rows are in ascending order. The series data import code
    ''' must resolve problems with NAN's.
    ''' </summary>
    Function ReadSeriesObservations() As Boolean
        ReadToken() ' should be array begin
        '
        If t <> EViewsEdx.JsonTokenType.JSON_ARRAY_BEGIN Then
            ReadSeriesObservations = False
            Exit Function
        End If

        '
        Const lowseriesObsBufferSize As Integer = 1000
        ' Allocated once with 1000 entries and reused by every series that reads observations.
        If seriesObsBufferSize < 0 Then
            seriesObsBufferSize = lowseriesObsBufferSize
            ReDim seriesObsBufferIds(seriesObsBufferSize - 1)
            ReDim seriesObsBufferVals(seriesObsBufferSize - 1)
        End If
        ' Stays -1 until the closing bracket is reached, for the same reason as the attribute
        ' count.
        seriesObsBufferCount = -1
        '
        Dim ir As Integer
        ir = 0

        Do
            ReadToken() ' array begin
            '
            If t = EViewsEdx.JsonTokenType.JSON_ARRAY_END Then
                Exit Do
            End If
            '
            If t <> EViewsEdx.JsonTokenType.JSON_ARRAY_BEGIN Then
                ReadSeriesObservations = False
                Exit Function
            End If
            '
            ' double buffer as memory allows
            '
            If ir >= seriesObsBufferSize Then
                seriesObsBufferSize = seriesObsBufferSize * 2
                ReDim Preserve seriesObsBufferIds(seriesObsBufferSize)
                ReDim Preserve seriesObsBufferVals(seriesObsBufferSize)
            End If
            '
            ' we need a string rep of each obs date and a double rep of each
            ' value - might need to refine for NAN eventually
            '
            ReadToken() ' obs label
            If t <> EViewsEdx.JsonTokenType.JSON_STRING Then
                ReadSeriesObservations = False
                Exit Function
            End If
            '
            seriesObsBufferIds(ir) = val

            ReadToken() ' obs value
            If t = EViewsEdx.JsonTokenType.JSON_NUMBER Then
                seriesObsBufferVals(ir) = val
            ElseIf t = EViewsEdx.JsonTokenType.JSON_BOOL Then
                seriesObsBufferVals(ir) = val
            ElseIf t = EViewsEdx.JsonTokenType.JSON_STRING Then
                ' Any string value and null are both stored as NaN, which the import code
                ' treats as missing.
                seriesObsBufferVals(ir) = Double.NaN ' missing
            ElseIf t = EViewsEdx.JsonTokenType.JSON_NULL Then
                seriesObsBufferVals(ir) = Double.NaN ' missing
            Else
                '
                ' screwed up data
                '
                ReadSeriesObservations = False
                Exit Function
            End If

            ' Each row must hold exactly a label and one value; a third entry fails the read.
            ReadToken() ' ARRAY_END
            If t <> EViewsEdx.JsonTokenType.JSON_ARRAY_END Then
                ReadSeriesObservations = False
                Exit Function
            End If

            ir += 1

        Loop

        '
        seriesObsBufferCount = ir
        '
        ReadSeriesObservations = True
    End Function

    ''' <summary>
    ''' Reads one category object from the json input string and returns True
    ''' if it can do successfully.
    ''' </summary>
    ''' <param name="categoryId">Category id recovered by the function</param>
    ''' <returns></returns>
    Function ReadCategory(ByRef categoryId As Integer) As Boolean
        Dim categoryDescription As String = Nothing
        Dim categoryHasId As Boolean = False
        Dim categoryParentId As Integer = -1
        Dim categoryNotes As String = Nothing

        ReadToken()

        If t <> EViewsEdx.JsonTokenType.JSON_OBJECT_BEGIN Then
            ReadCategory = False
            Exit Function
        End If


        Do
            '
            ' Read fields
            '
            ReadToken() ' OBJECT_FIELDNAME

            If t = EViewsEdx.JsonTokenType.JSON_OBJECT_END Then
                Exit Do
            End If

            If t <> EViewsEdx.JsonTokenType.JSON_FIELDNAME Then
                ReadCategory = False
                Exit Function
            End If
            '
            If val = "category_id" Then
                categoryHasId = True
                ReadToken()
                ' A string or a number is accepted. Assignment to the Integer converts it, and
                ' a string that is not numeric throws InvalidCastException.
                If t <> EViewsEdx.JsonTokenType.JSON_STRING And t <> EViewsEdx.JsonTokenType.JSON_NUMBER Then
                    ReadCategory = False
                    Exit Function
                End If
                categoryId = val
            ElseIf val = "parent_category_id" Then
                ReadToken()
                If t = EViewsEdx.JsonTokenType.JSON_STRING Or t = EViewsEdx.JsonTokenType.JSON_NUMBER Then
                    categoryParentId = val
                ElseIf t = EViewsEdx.JsonTokenType.JSON_NULL Then
                    categoryParentId = -1
                Else
                    ReadCategory = False
                    Exit Function
                End If
            ElseIf val = "name" Then
                ReadToken()
                If t <> EViewsEdx.JsonTokenType.JSON_STRING Then
                    ReadCategory = False
                    Exit Function
                End If
                categoryDescription = val
            ElseIf val = "notes" Then
                ReadToken()
                If t <> EViewsEdx.JsonTokenType.JSON_STRING Then
                    ReadCategory = False
                    Exit Function
                End If
                categoryNotes = val
            ElseIf val = "childcategories" Then
                If Not ReadChildCategoriesArray(categoryId) Then
                    ReadCategory = False
                    Exit Function
                End If
            ElseIf val = "childseries" Then
                If Not ReadChildSeriesArray(categoryId) Then
                    ReadCategory = False
                    Exit Function
                End If
            Else
                j.SkipValue()
            End If
            '
        Loop

        If categoryHasId Then
            Dim cat As EiaCategoryInfo
            '
            ' --- Load cachedCategoryInfo hashtable
            '
            ' If the category doesn't exist in the hash, then create a basic
            ' category object and configure it.
            '
            ' If the category does exist in the hash, then it was already
            ' partially created as a parent of one of its children. We
            ' recover it and configure it.
            '
            cat = cachedCategoryInfo.Item(categoryId)
            '
            If cat Is Nothing Then
                '
                ' Category is not in the hash. Create an entry in the hash
                ' and configure it
                '
                cat = New EiaCategoryInfo()
                ' Location 0 marks a category read in full; ScanBulkFile then replaces it with
                ' the file position.
                cat.location = 0
                cat.parent = categoryParentId
                cat.description = categoryDescription
                cat.notes = categoryNotes
                cachedCategoryInfo.Add(categoryId, cat)
            Else
                '
                ' Category is in the hash. It might have previously been created
                ' as a parent of one of its children if this node is reached
                ' after its children.
                '
                cat.notes = categoryNotes
                ' Notes always take the new value, even Nothing. A negative location is raised
                ' to 0, so GetCategoryState reports the category as read in full.
                If cat.location < 0 Then
                    cat.location = 0
                End If
                '
                ' confirm parent id and description unchanged
                '
                If categoryParentId <> cat.parent Or Not (categoryDescription = cat.description) Then
                    ' A mismatch only reaches DebugBreak, and the parent and description
                    ' cached first are kept.
                    DebugBreak()
                End If
            End If

            '
            ' --- Finished!
            '
            ReadCategory = True
            '
        Else
            ' Without "category_id" nothing is cached. In a bulk file this ends the category
            ' loop in ScanBulkFile.
            ReadCategory = False
            Exit Function
        End If
    End Function

    Function ReadChildCategoriesArray(parentId As Integer) As Boolean

        Dim childCategoryId As Integer
        Dim childCategoryDescription As String
        Dim cat As Object
        Dim cnt As Integer

        ReadToken() ' array begin
        '
        If t <> EViewsEdx.JsonTokenType.JSON_ARRAY_BEGIN Then
            ReadChildCategoriesArray = False
        Else
            cnt = 0
            Do
                ' Peeked so ReadChildCategory can consume the object's opening brace itself.
                PeekToken() ' peek to balance child object
                If t = EViewsEdx.JsonTokenType.JSON_ARRAY_END Then
                    Exit Do
                End If

                childCategoryId = -1
                childCategoryDescription = Nothing
                If Not ReadChildCategory(childCategoryId, childCategoryDescription) Then
                    ReadChildCategoriesArray = False
                    Exit Function
                End If

                cat = cachedCategoryInfo.Item(childCategoryId)
                ' A child already in the cache is left unchanged, so the first parent recorded
                ' for a category is the one kept.
                If cat Is Nothing Then
                    '
                    ' When a category is reached in random order, its entry might
                    ' not be in the hash yet. In this case we create an entry in the
                    ' hash and configure the part of the child we know: its parent
                    ' and its description. The rest is populated by a subsequent read.
                    '
                    cat = New EiaCategoryInfo()
                    cat.parent = parentId
                    cat.description = childCategoryDescription
                    cachedCategoryInfo.Add(childCategoryId, cat)
                End If

                cnt += 1
            Loop
            ReadToken() ' array end
            ReadChildCategoriesArray = True
        End If
    End Function

    Private Function ReadChildCategory(ByRef childId As Integer, ByRef childDescription As String) As Boolean
        ReadToken()
        '
        If t <> EViewsEdx.JsonTokenType.JSON_OBJECT_BEGIN Then
            ReadChildCategory = False
        Else
            Do
                ReadToken() ' fieldname
                '
                If t = EViewsEdx.JsonTokenType.JSON_OBJECT_END Then
                    Exit Do
                End If
                '
                If t <> EViewsEdx.JsonTokenType.JSON_FIELDNAME Then
                    ReadChildCategory = False
                    Exit Function
                End If
                '
                If val = "category_id" Then
                    ReadToken()
                    If t <> EViewsEdx.JsonTokenType.JSON_STRING And t <> EViewsEdx.JsonTokenType.JSON_NUMBER Then
                        ReadChildCategory = False
                        Exit Function
                    End If
                    childId = val
                ElseIf val = "name" Then
                    ReadToken()
                    If t <> EViewsEdx.JsonTokenType.JSON_STRING Then
                        ReadChildCategory = False
                        Exit Function
                    End If
                    childDescription = val
                Else
                    j.SkipValue()
                End If
                '
            Loop
            '
            ReadChildCategory = True
            '
        End If

    End Function

    ''' <summary>
    ''' Read the childseries array
    ''' </summary>
    ''' <param name="parentId">Reads parent id</param>
    ''' <returns>True on success</returns>
    Private Function ReadChildSeriesArray(Optional parentId As Integer = -999) As Boolean

        Dim childSeriesCategory As Object
        Dim childSeriesInfo As EiaSeriesInfo
        Dim childSeriesId As String
        Dim cnt As Integer

        ReadToken()
        '
        If t <> EViewsEdx.JsonTokenType.JSON_ARRAY_BEGIN Then
            ReadChildSeriesArray = False
        Else
            cnt = 0
            Do
                PeekToken()
                If t = EViewsEdx.JsonTokenType.JSON_ARRAY_END Then
                    Exit Do
                End If

                '
                ' Series given by name only
                '
                If t = EViewsEdx.JsonTokenType.JSON_STRING Then
                    ReadToken()
                    ' A series named by string only gets its parent when it is already in the
                    ' cache and the parent id is not negative. In a bulk file the series come
                    ' before the categories, so every series read by ScanBulkFile is already
                    ' cached by this point.
                    If parentId >= 0 Then
                        ' Keyed by the name exactly as delivered.
                        childSeriesCategory = cachedSeriesInfo.Item(val)
                        If Not (childSeriesCategory Is Nothing) Then
                            childSeriesCategory.parent = parentId

                        Else

                            DebugBreak()
                        End If

                    End If
                ElseIf t = EViewsEdx.JsonTokenType.JSON_OBJECT_BEGIN Then

                    childSeriesId = Nothing
                    childSeriesInfo = New EiaSeriesInfo
                    ' Data is skipped, but this still refills the shared attribute buffers,
                    ' replacing whatever series was last read there.
                    If Not ReadSeries(childSeriesId, True, childSeriesInfo) Then
                        ReadChildSeriesArray = False
                        Exit Function
                    End If
                    '
                    '
                    ' Scan series object to cache
                    '
                    childSeriesCategory = cachedSeriesInfo.Item(childSeriesId)
                    '
                    If Not (childSeriesCategory Is Nothing) Then
                        '
                        ' probably came in through normal search order. But if this is
                        ' a bulk file, we can only get here if there are duplicates in
                        ' the bulk file.
                        '
                        childSeriesCategory.parent = parentId
                    Else
                        ' A series first seen here is cached with this parent. One already
                        ' cached keeps its entry and only has its parent replaced.
                        childSeriesInfo.parent = parentId
                        cachedSeriesInfo.Add(childSeriesId, childSeriesInfo)
                    End If

                Else

                    ReadChildSeriesArray = False
                    Exit Function
                End If

                cnt += 1
            Loop
            ReadToken() ' array end

            ReadChildSeriesArray = True

        End If

    End Function

#End Region

#Region "Search Cache"

    ''' <summary>
    ''' Returns the topmost cached category reached by walking up from the cached categories.
    ''' </summary>
    Function GetRootCategory() As Integer
        Dim e As IDictionaryEnumerator
        Dim parentId, rootId, childId As Integer
        Dim category As EiaCategoryInfo = Nothing
        '
        ' We are looking for the fixed root category. Normally, we can click up
        ' from the bottom of the tree to the top using the category graph (parents
        ' lead to children).
        '
        rootId = -1
        '
        ' Try clicking up past the top-most category returned in the
        ' original query. We can do this quickly because all parent ids 
        ' are always available
        '
        e = cachedCategoryInfo.GetEnumerator()
        '
        Do While e.MoveNext()
            '
            ' preload category id
            '
            childId = e.Key
            category = e.Value
            '
            ' click through tree contacting root node
            '
            Do
                ' Walks up until the parent id is not in the cache. parentId then holds the
                ' topmost cached ancestor, not the missing parent. Parent links must not form
                ' a cycle, or this loop never ends.
                parentId = childId
                childId = category.parent
                category = cachedCategoryInfo.Item(childId)
            Loop Until category Is Nothing
            '
            If rootId >= 0 And Not parentId = rootId Then
                DebugBreak()
            End If
            '
            rootId = parentId
        Loop
        '
        GetRootCategory = rootId
    End Function

    ''' <summary>
    ''' Returns category state. Returns =0 if we haven't sampled this category. Returns -1
    ''' if we haven't found the object. Returns =1 if we sampled the category object.
    ''' </summary>
    ''' <param name="categoryid"></param>
    ''' <returns></returns>
    Function GetCategoryState(categoryid As Integer) As Integer
        Dim state As Integer
        Dim category As Object
        '
        category = cachedCategoryInfo.Item(categoryid)
        If Not (category Is Nothing) Then
            If category.location >= 0 Then
                state = 1 ' category
            Else
                state = 0 ' series parent

            End If
        Else
            state = -1 ' we haven't read lineage before
        End If

        GetCategoryState = state
    End Function

    Function GetCategoryDescription(ByVal categoryId As Integer) As String
        Dim category As Object
        category = cachedCategoryInfo.Item(categoryId)
        If Not (category Is Nothing) Then
            Return category.description
        End If
        Return Nothing
    End Function

    Function GetCategoryInfo(
            categoryid As Integer,
            ByRef parentId As Integer,
            ByRef description As String,
            ByRef categoryPath As String,
            ByRef childIds() As Integer,
            ByRef childDescriptions() As String,
            ByRef childSeriesNames() As String,
            ByRef childSeriesDescriptions() As String) As Boolean

        Dim category As EiaCategoryInfo
        Dim e As IDictionaryEnumerator
        Dim cnt As Integer
        Dim ilist As ArrayList
        Dim scnt As Integer
        Dim slist As ArrayList
        Dim i As Integer
        Dim e1 As IDictionaryEnumerator
        Dim seriesInfo As EiaSeriesInfo
        '
        ' do we already have the lineage and stuff?
        '
        category = cachedCategoryInfo.Item(categoryid)
        If Not (category Is Nothing) Then
            parentId = category.parent
            description = category.description
            '
            ' get pointers to count and search for child id's
            '
            ilist = New ArrayList()
            ' Child lists come from a full scan of both caches. Each call therefore costs time
            ' in proportion to the cache size, and the order follows Hashtable enumeration
            ' rather than the file.
            e = cachedCategoryInfo.GetEnumerator()
            Do While e.MoveNext()
                category = e.Value
                If category.parent = categoryid Then ilist.Add(e.Key)
            Loop
            cnt = ilist.Count
            '
            ' set pointers and values
            '
            ReDim childIds(cnt - 1)
            ReDim childDescriptions(cnt - 1)
            i = 0
            For Each childcode As Object In ilist
                childIds(i) = childcode
                category = cachedCategoryInfo.Item(childcode)
                childDescriptions(i) = category.description
                i += 1
            Next childcode
            '
            ' We should also collect series codes along with categories
            '
            seriesInfo = Nothing
            slist = New ArrayList()

            e1 = cachedSeriesInfo.GetEnumerator()
            Do While e1.MoveNext()
                seriesInfo = e1.Value
                If seriesInfo.parent = categoryid Then
                    slist.Add(e1.Key)
                End If
            Loop

            scnt = slist.Count
            ReDim childSeriesNames(scnt - 1)
            ReDim childSeriesDescriptions(scnt - 1)
            '
            i = 0
            For Each childcode As Object In slist
                childSeriesNames(i) = childcode
                seriesInfo = cachedSeriesInfo.Item(childcode)
                childSeriesDescriptions(i) = seriesInfo.description
                i += 1
            Next
            '
            categoryPath = GetCategoryPath(categoryid)
            GetCategoryInfo = True
        Else
            GetCategoryInfo = False
        End If
    End Function

    ''' <summary>
    ''' Builds the path from the topmost cached ancestor down. For 3 under 2 under 1, with the
    ''' parent of 1 not cached, it returns "d1 &gt; d2 &gt; d3". An id not in the cache returns
    ''' Nothing, and parent links must not loop.
    ''' </summary>
    Function GetCategoryPath(ByVal categoryId As Integer, Optional delim As String = " > ") As String
        Dim category As EiaCategoryInfo
        Dim path As String = Nothing
        '
        ' Click up from the category to the top-most category. We can do
        ' this quickly because all parent ids are always available
        '
        category = cachedCategoryInfo.Item(categoryId)
        '
        ' click through tree contacting root node
        '
        Do Until category Is Nothing
            If path Is Nothing Then
                path = category.description
            Else
                path = category.description + delim + path

            End If
            ' The walk ends at the first parent id that is not in the cache.
            category = cachedCategoryInfo.Item(category.parent)
        Loop
        '
        GetCategoryPath = path
    End Function

    Sub GetCachedObjectCounts(ByRef seriesCount As Integer, ByRef categoryCount As Integer)
        seriesCount = cachedSeriesInfo.Count
        categoryCount = cachedCategoryInfo.Count
    End Sub

    ''' <summary>
    ''' Reads the manifest and finds the dataset url and modification date of
    ''' the dataset with the given category id.
    ''' 
    ''' $(req).collect("dataset").collect("category_id").
    ''' </summary>
    ''' <returns></returns>
    Function ReadManifest(
        searchCategoryId As Integer,
        ByRef searchDatasetUrl As String,
        ByRef searchDatasetModified As Date
    ) As Boolean
        Dim categoryId As String
        Dim datasetUrl As String
        Dim datasetModified As Date
        Dim field As Object
        '
        searchDatasetUrl = Nothing
        '
        PeekToken()
        '
        If t <> EViewsEdx.JsonTokenType.JSON_OBJECT_BEGIN Then
            ReadManifest = False
        Else
            ' The next ReadToken must find an object as the value of "dataset".
            If Not j.SkipToField("dataset") Then
                ReadManifest = False
                Exit Function
            End If
            '
            ReadToken()
            If t <> EViewsEdx.JsonTokenType.JSON_OBJECT_BEGIN Then
                ReadManifest = False
                Exit Function
            End If
            '
            Do
                ReadToken()
                If t = EViewsEdx.JsonTokenType.JSON_OBJECT_END Then
                    Exit Do
                End If
                If t <> EViewsEdx.JsonTokenType.JSON_FIELDNAME Then
                    Exit Do
                End If
                '
                field = val
                '
                ReadToken()
                If t <> EViewsEdx.JsonTokenType.JSON_OBJECT_BEGIN Then
                    ReadManifest = False
                    Exit Function
                End If
                '
                categoryId = -1
                datasetUrl = Nothing
                Do
                    ReadToken()
                    If t = EViewsEdx.JsonTokenType.JSON_OBJECT_END Then
                        Exit Do
                    End If
                    If t <> EViewsEdx.JsonTokenType.JSON_FIELDNAME Then
                        Exit Do
                    End If

                    If val = "category_id" Then
                        ReadToken()
                        If t <> EViewsEdx.JsonTokenType.JSON_STRING Then
                            Exit Do
                        End If
                        ' categoryId is a String here, and the comparison below converts it to
                        ' a number. A non-numeric "category_id" therefore throws
                        ' InvalidCastException.
                        categoryId = val
                    ElseIf val = "accessURL" Then
                        ReadToken()
                        If t <> EViewsEdx.JsonTokenType.JSON_STRING Then
                            Exit Do
                        End If
                        datasetUrl = val
                    ElseIf val = "modified" Then
                        ReadToken()
                        If t <> EViewsEdx.JsonTokenType.JSON_STRING Then
                            Exit Do
                        End If
                        ' Converted by VB's implicit String to Date rules, which follow the
                        ' current culture; text they cannot read throws InvalidCastException.
                        datasetModified = val
                    Else
                        j.SkipValue()
                    End If

                Loop

                ' A later matching entry overwrites an earlier one.
                If (categoryId = searchCategoryId) Then
                    searchDatasetUrl = datasetUrl
                    searchDatasetModified = datasetModified
                End If
            Loop
            ' Success means a non-empty URL was found; Len of Nothing is 0.
            ReadManifest = Len(searchDatasetUrl) > 0
            '
        End If

    End Function

#End Region

#End Region

End Class
