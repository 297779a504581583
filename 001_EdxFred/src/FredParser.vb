' Parses JSON replies from an economic-data web service one token at a time through a JsonReader.
' The results go into per-series attribute and observation buffers, arrays of date strings, and
' hashtables describing series, categories, sources, releases and tags. Each Read...Reply method
' checks the outer object, passes its payload array to a matching Read...Array method, skips
' unknown fields and requires the input to end after the object. The type and payload of the
' latest token sit in shared fields that every reader inspects and overwrites, so values are
' copied out before the next read. Series and category caches belong to each instance, while the
' tag tables are Shared; the query methods follow parent ids to build paths, roots and child
' lists.
Imports EViewsEdx
Imports System.Collections
Imports System.Linq
Imports System.Diagnostics.Debugger

''' <summary>
''' Each instance owns one reader and two caches, but the tag-group and tag tables declared near the
''' end are Shared, so tags read by one parser are visible to every other parser.
''' </summary>
Public Class FredParser


    ''' <summary>
    ''' Has an empty body, so a JSON_ERROR token only leaves t set to JSON_ERROR; callers that
    ''' compare t against the token type they expect then return False.
    ''' </summary>
    Public Sub DebugBreak()
    End Sub

    ''' <summary>
    ''' Both caches start empty, and nothing is read until one of the Read methods is called.
    ''' </summary>
    Sub New(ByVal jsonReader As JsonReader)
        j = jsonReader
        cachedSeriesInfo = New Hashtable
        cachedCategoryInfo = New Hashtable
    End Sub

    Private j As JsonReader
    ''' <summary>
    ''' Type and payload of the most recent ReadToken or PeekToken. val is an Object that is
    ''' compared with field names and assigned to typed locals through implicit conversion.
    ''' </summary>
    Private t As JsonTokenType
    Private val As Object = Nothing
    Public lastObjectType As String = Nothing
    Public lastErrorMessage As String = Nothing

    ''' <summary>
    ''' Consumes the next token into t and val; the parsing methods test these fields rather than a
    ''' return value.
    ''' </summary>
    Private Sub ReadToken()
        t = j.ReadToken(val)
        If (t = JsonTokenType.JSON_ERROR) Then
            DebugBreak()
        End If
    End Sub

    ''' <summary>
    ''' Fills t and val without consuming the token. Array readers peek to detect JSON_ARRAY_END and
    ''' otherwise call a per-element reader, which reads the same JSON_OBJECT_BEGIN again.
    ''' </summary>
    Private Sub PeekToken()
        t = j.PeekToken(val)
        If (t = JsonTokenType.JSON_ERROR) Then
            DebugBreak()
        End If
    End Sub

    Private cachedSeriesId As String = Nothing
    ''' <summary>
    ''' Attribute buffers hold the name/value pairs of the last series read. Size -1 means not yet
    ''' allocated, and count -1 means no complete series, because the count is only published when
    ''' ReadSeries succeeds.
    ''' </summary>
    Private seriesAttributeBufferSize As Integer = -1
    Private seriesAttributeBufferNames() As String
    Private seriesAttributeBufferVals() As Object
    Private seriesAttributeBufferCount As Integer = -1
    ''' <summary>
    ''' Observation buffers hold the date strings and numeric values of the most recent observations
    ''' array, in array order, and are reused rather than reallocated from one series to the next.
    ''' </summary>
    Private seriesObsBufferSize As Integer = -1
    Private seriesObsBufferIds() As String = Nothing
    Private seriesObsBufferVals() As Double = Nothing
    Private seriesObsBufferCount As Integer = -1

    ''' <summary>
    ''' Copies the first seriesAttributeBufferCount pairs into a new two-column array, with the
    ''' attribute name in column 0 and its value in column 1. Call it only after a successful
    ''' ReadSeries, because the count is -1 until then.
    ''' </summary>
    Public Sub ReadSeriesAttributesFromCache(ByRef attr As Object)
        attr = New Object(seriesAttributeBufferCount - 1, 1) {}
        For k = 0 To seriesAttributeBufferCount - 1
            attr(k, 0) = seriesAttributeBufferNames(k)
            attr(k, 1) = seriesAttributeBufferVals(k)
        Next
    End Sub

    ''' <summary>
    ''' Returns the attributes plus the observation dates and values as exact-length arrays. The
    ''' observations are whatever the last observations array filled, so they belong to the last
    ''' series only if it was read with its observations.
    ''' </summary>
    Public Sub ReadSeriesFromCache(ByRef attr As Object, ByRef vals As Object, ByRef ids As Object)
        ReadSeriesAttributesFromCache(attr)

        ids = New String(seriesObsBufferCount - 1) {}
        vals = New Double(seriesObsBufferCount - 1) {}
        For k = 0 To seriesObsBufferCount - 1
            ids(k) = seriesObsBufferIds(k)
            vals(k) = seriesObsBufferVals(k)
        Next
    End Sub

    ''' <summary>
    ''' Returns an enumerator over every entry of the series cache, keyed by series id.
    ''' </summary>
    Public Function GetCachedSeriesEnumerator(Optional ByVal namePattern As String = Nothing) As IDictionaryEnumerator
        Return cachedSeriesInfo.GetEnumerator
    End Function

    ''' <summary>
    ''' Copies the cached series whose parent equals category into a new hashtable, so later
    ''' additions to or removals from the cache do not disturb the enumeration. An unknown category
    ''' yields an empty enumerator.
    ''' </summary>
    Public Function GetChildSeriesEnumerator(ByVal category As Integer) As IDictionaryEnumerator
        Dim enumerator As IDictionaryEnumerator = cachedSeriesInfo.GetEnumerator()
        Dim childSeries As New System.Collections.Hashtable
        Dim key As String
        Dim info As FredSeriesInfo

        While enumerator.MoveNext
            info = enumerator.Value
            If (info.parent = category) Then
                key = enumerator.Key
                childSeries.Add(key, info)
            End If
        End While
        Return childSeries.GetEnumerator
    End Function

    ''' <summary>
    ''' Looks up each id in the series cache. An id that is not cached is added with a Nothing
    ''' value, and a repeated id makes Hashtable.Add throw. A Nothing array returns Nothing rather
    ''' than an empty enumerator.
    ''' </summary>
    Public Function GetSelectedSeriesEnumerator(ByVal ids As String()) As IDictionaryEnumerator
        If (ids IsNot Nothing) Then
            Dim selectedSeries As New System.Collections.Hashtable
            Dim text As String
            For Each text In ids
                Call selectedSeries.Add(text, Me.cachedSeriesInfo(text))
            Next
            Return selectedSeries.GetEnumerator
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Reads an error object and copies error_code and error_message into the ByRef arguments.
    ''' Fields missing from the reply leave those arguments as the caller passed them. Returns False
    ''' on any unexpected token, and does not look for end of input.
    ''' </summary>
    Public Function ReadErrorReply(ByRef errorCode As Integer, ByRef errorMessage As String) As Boolean
        Call Me.ReadToken()
        If (Me.t <> JsonTokenType.JSON_OBJECT_BEGIN) Then
            Return False
        End If
        Dim flag As Boolean = False
        Do
            Call Me.ReadToken()
            If (Me.t = JsonTokenType.JSON_OBJECT_END) Then
                Exit Do
            End If
            If (Me.t <> JsonTokenType.JSON_FIELDNAME) Then
                Return False
            End If
            If (Me.val = "error_code") Then
                Call Me.ReadToken()
                If (Me.t <> JsonTokenType.JSON_NUMBER) Then
                    Return False
                End If
                errorCode = Me.val
            ElseIf (Me.val = "error_message") Then
                Call Me.ReadToken()
                If (Me.t <> JsonTokenType.JSON_STRING) Then
                    Return False
                End If
                errorMessage = Me.val
            Else
                ' Unrecognised fields are skipped whole, including nested values.
                Me.j.SkipValue()
            End If
        Loop
        Return True
    End Function

    ''' <summary>
    ''' Three-way lookup: -1 when the id is not cached, 1 when its location is zero or more, 0 when
    ''' it is negative. The readers store a reader position there when they cache a series.
    ''' </summary>
    Public Function GetSeriesState(ByVal seriesId As String) As Integer
        Dim info As Object = Me.cachedSeriesInfo(seriesId)
        If (info IsNot Nothing) Then
            If (info.location >= 0) Then
                Return 1
            End If
            Return 0
        End If
        Return -1
    End Function

    ''' <summary>
    ''' Accepts an object whose "seriess" field is an array of series. Each element goes through
    ''' ReadSeries, so afterwards the attribute buffers describe the last series in the array.
    ''' </summary>
    Public Function ReadSeriesAttributesReply() As Boolean
        Call Me.ReadToken()
        If (Me.t <> JsonTokenType.JSON_OBJECT_BEGIN) Then
            Return False
        End If
        Dim foundResults As Boolean = False
        Do
            Call Me.ReadToken()
            If (Me.t = JsonTokenType.JSON_OBJECT_END) Then
                Exit Do
            End If
            If (Me.t <> JsonTokenType.JSON_FIELDNAME) Then
                Return False
            End If
            If (Me.val = "seriess") Then
                foundResults = True
                Call Me.ReadSeriesArray()
            Else
                Call Me.j.SkipValue()
            End If
        Loop
        ' The token after the outer object must be JSON_EOF. Trailing content fails the reply even
        ' though the series buffers are already filled.
        Call Me.ReadToken()
        If (Me.t <> JsonTokenType.JSON_EOF) Then
            Return False
        End If
        Return True
    End Function


    ''' <summary>
    ''' Reads series objects, observations included, until the closing bracket and discards their
    ''' ids. Because the buffers are shared, only the last series stays available to the cache
    ''' readers, and a failing element stops the loop partway through the array.
    ''' </summary>
    Public Function ReadSeriesArray() As Boolean
        Call Me.ReadToken()
        If (Me.t <> JsonTokenType.JSON_ARRAY_BEGIN) Then
            Return False
        End If
        Do
            Call Me.PeekToken()
            If (Me.t = JsonTokenType.JSON_ARRAY_END) Then
                Exit Do
            End If
            Dim seriesId As String = Nothing
            If Not ReadSeries(seriesId) Then
                Return False
            End If

        Loop
        ' Consumes the JSON_ARRAY_END that the peek detected.
        Call Me.ReadToken()
        Return True
    End Function


    ''' <summary>
    ''' Parses one series object into the attribute buffer, renaming and deriving the attribute
    ''' names the rest of the program reads. id receives the series id, skipSeriesData skips the
    ''' observations array, and a supplied seriesInfo receives the summary fields and the starting
    ''' position.
    ''' </summary>
    Public Function ReadSeries(ByRef id As String, Optional ByVal skipSeriesData As Boolean = False,
                               Optional ByRef seriesInfo As FredSeriesInfo = Nothing) As Boolean

        ' Reader position before the opening brace. It becomes seriesInfo.location, and
        ' GetCategoryInfo uses it to list series in the order they appeared.
        Dim posReset As Long = j.GetPosition()
        Call Me.ReadToken()
        If (t <> JsonTokenType.JSON_OBJECT_BEGIN) Then
            Return False
        End If
        ' The first call allocates 50 slots; later calls reuse and grow the same arrays.
        If (Me.seriesAttributeBufferSize < 0) Then
            Me.seriesAttributeBufferSize = 50
            Me.seriesAttributeBufferNames = New String((Me.seriesAttributeBufferSize) - 1) {}
            Me.seriesAttributeBufferVals = New Object((Me.seriesAttributeBufferSize) - 1) {}
        End If
        ' Clears the previous series' count before parsing, so a failure partway through leaves
        ' the cache readers with no valid count.
        Me.seriesAttributeBufferCount = -1
        Dim attributeBufferIndex As Integer = 0
        Dim hasId As Boolean = False
        Dim hasObservations As Boolean = False
        Dim description As String = Nothing
        Dim freq As String = Nothing
        Dim seriesStart As String = Nothing
        Dim seriesEnd As String = Nothing
        Dim lastUpdate As DateTime
        Dim freqShort As String = Nothing
        Dim saShort As String = Nothing
        Dim unitsShort As String = Nothing

        Do
            Call Me.ReadToken()
            If (Me.t = JsonTokenType.JSON_OBJECT_END) Then
                Exit Do
            End If
            If (Me.t <> JsonTokenType.JSON_FIELDNAME) Then
                Return False
            End If
            ' Doubles the size field, for example from 50 to 100 when the write index reaches 50;
            ' ReDim Preserve keeps the entries already written.
            If (attributeBufferIndex >= Me.seriesAttributeBufferSize) Then
                Me.seriesAttributeBufferSize = (2 * Me.seriesAttributeBufferSize)
                ReDim Preserve Me.seriesAttributeBufferNames(Me.seriesAttributeBufferSize)
                ReDim Preserve Me.seriesAttributeBufferVals(Me.seriesAttributeBufferSize)
            End If
            ' The id stays out of the attribute buffer and is returned through the ByRef argument;
            ' its presence is what lets the parse succeed.
            If (Me.val = "id") Then
                hasId = True
                Call Me.ReadToken()
                If (Me.t <> JsonTokenType.JSON_STRING) Then
                    Return False
                End If
                id = val
            ElseIf (Me.val = "frequency") Then
                Dim freqValue As String
                Call Me.ReadToken()
                If (Me.t <> JsonTokenType.JSON_STRING) Then
                    Return False
                End If
                freqValue = val
                freq = val
                ' Mid(freq, 10) keeps everything after the nine characters of Bi-Weekly, so
                ' "Bi-Weekly, Ending Monday" becomes "biweekly, Ending Monday", and the next rule
                ' turns that into "biweekly(Monday)".
                If (Strings.Left(freq, 9) = "Bi-Weekly") Then
                    freq = "biweekly" & Mid(freq, 10)
                ElseIf (Strings.Left(freq, 6) = "5 Year") Then
                    freq = Nothing
                ElseIf (freq = "Not Applicable") Then
                    freq = Nothing
                End If
                If freq IsNot Nothing Then
                    ' IndexOf is zero-based and Mid is one-based, so commaIndex + 10 is the first
                    ' character after the nine-character ", Ending ". For example, "Weekly, Ending
                    ' Friday" has commaIndex 6 and becomes "Weekly(Friday)".
                    Dim commaIndex As Integer = freq.IndexOf(", Ending ")
                    If commaIndex >= 0 Then
                        freq = Strings.Left(freq, commaIndex) & "(" &
                            Strings.Mid(freq, commaIndex + 10) & ")"
                    Else
                        ' Replaces the -Years suffix with Year, so "3-Years" becomes "3Year". This
                        ' is checked only when no Ending clause was found.
                        commaIndex = freq.IndexOf("-Years")
                        If commaIndex >= 0 Then
                            freq = Strings.Left(freq, commaIndex) & "Year"
                        Else
                            'search legacy ending types
                            Dim endType As String = Nothing
                            Dim endTypeFound As Boolean = False
                            ' The three older suffixes are tried in order and the first match
                            ' wins. End of Period and End of Month map to "last", and Beg. of
                            ' Period maps to "first".
                            Dim endTypeIndex As Integer = freq.IndexOf(", End of Period")
                            If endTypeIndex >= 0 Then
                                endType = "last"
                                endTypeFound = True
                            End If
                            If Not endTypeFound Then
                                endTypeIndex = freq.IndexOf(", End of Month")
                                If endTypeIndex >= 0 Then
                                    endType = "last"
                                    endTypeFound = True
                                End If
                            End If
                            If Not endTypeFound Then
                                endTypeIndex = freq.IndexOf(", Beg. of Period")
                                If endTypeIndex >= 0 Then
                                    endType = "first"
                                    endTypeFound = True
                                End If
                            End If
                            ' With a known suffix, a convert_hilo entry is buffered ahead of
                            ' frequency and freq, and the text is cut at the suffix: "Monthly, End
                            ' of Period" gives convert_hilo "last" and freq "Monthly".
                            If Len(endType) > 0 Then
                                seriesAttributeBufferNames(attributeBufferIndex) = "convert_hilo"
                                seriesAttributeBufferVals(attributeBufferIndex) = endType
                                attributeBufferIndex += 1
                                freq = Strings.Left(freq, endTypeIndex)
                            Else
                                ' Any other comma clause is dropped, so "Daily, 7-Day" becomes
                                ' "Daily".
                                commaIndex = freq.IndexOf(",")
                                If commaIndex >= 0 Then
                                    freq = Strings.Left(freq, commaIndex)
                                End If
                            End If
                        End If
                    End If
                End If
                ' frequency always holds the original text, even when freq was dropped.
                seriesAttributeBufferNames(attributeBufferIndex) = "frequency"
                seriesAttributeBufferVals(attributeBufferIndex) = freqValue
                attributeBufferIndex += 1
                If (Len(freq) > 0) Then
                    seriesAttributeBufferNames(attributeBufferIndex) = "freq"
                    seriesAttributeBufferVals(attributeBufferIndex) = freq
                    attributeBufferIndex += 1
                End If
            ElseIf (Me.val = "frequency_short") Then
                ' frequency_short, seasonal_adjustment_short and units_short go only to
                ' seriesInfo. frequency_short also picks the date format for start and end below.
                Call Me.ReadToken()
                If (Me.t <> JsonTokenType.JSON_STRING) Then
                    Return False
                End If
                freqShort = val
            ElseIf (Me.val = "seasonal_adjustment_short") Then
                Call Me.ReadToken()
                If (Me.t <> JsonTokenType.JSON_STRING) Then
                    Return False
                End If
                saShort = val
            ElseIf (Me.val = "observation_start") Then
                Call Me.ReadToken()
                If (Me.t <> JsonTokenType.JSON_STRING) Then
                    Return False
                End If
                seriesStart = val
            ElseIf (Me.val = "observation_end") Then
                Call Me.ReadToken()
                If (Me.t <> JsonTokenType.JSON_STRING) Then
                    Return False
                End If
                seriesEnd = val
            ElseIf (Me.val = "last_updated") Then
                Call Me.ReadToken()
                If (Me.t <> JsonTokenType.JSON_STRING) Then
                    Return False
                End If
                ' Assigning the string to the DateTime local converts it using the current culture
                ' and throws on text it cannot parse. The buffered last_update entry keeps the
                ' original string.
                lastUpdate = val
                seriesAttributeBufferNames(attributeBufferIndex) = "last_update"
                seriesAttributeBufferVals(attributeBufferIndex) = val
                attributeBufferIndex += 1
            ElseIf (Me.val = "units_short") Then
                Call Me.ReadToken()
                If (Me.t <> JsonTokenType.JSON_STRING) Then
                    Return False
                End If
                unitsShort = val
                ' Units beginning with Index collapse to "Index". Otherwise " Chn. " is removed:
                ' "Bil. of Chn. 2012 $" becomes "Bil. of 2012 $", because Mid restarts at the
                ' space that ended the removed text.
                If (Strings.Left(unitsShort, 5) = "Index") Then
                    unitsShort = "Index"
                Else
                    Dim index As Integer = unitsShort.IndexOf(" Chn. ")
                    If (index >= 0) Then
                        unitsShort = Strings.Left(unitsShort, index) &
                          Strings.Mid(unitsShort, (index + 6))
                    End If
                End If
            ElseIf (Me.val = "title") Then
                Call Me.ReadToken()
                If (Me.t <> JsonTokenType.JSON_STRING) Then
                    Return False
                End If
                description = val
                ' title is buffered under the name description and is also kept for seriesInfo.
                seriesAttributeBufferNames(attributeBufferIndex) = "description"
                seriesAttributeBufferVals(attributeBufferIndex) = val
                attributeBufferIndex += 1
            ElseIf (Me.val = "notes") Then
                Call Me.ReadToken()
                If (Me.t <> JsonTokenType.JSON_STRING) Then
                    Return False
                End If
                ' An incoming notes field maps to remarks and an incoming remarks field to
                ' remarks2, so the two cannot collide in the buffer.
                seriesAttributeBufferNames(attributeBufferIndex) = "remarks"
                seriesAttributeBufferVals(attributeBufferIndex) = val
                attributeBufferIndex += 1
            ElseIf (Me.val = "remarks") Then
                Call Me.ReadToken()
                If (Me.t <> JsonTokenType.JSON_STRING) Then
                    Return False
                End If
                seriesAttributeBufferNames(attributeBufferIndex) = "remarks2"
                seriesAttributeBufferVals(attributeBufferIndex) = val
                attributeBufferIndex += 1
            ElseIf (Me.val = "realtime_start") Then
                ' Real-time bounds are consumed and not stored.
                Call Me.j.SkipValue()
            ElseIf (Me.val = "realtime_end") Then
                Call Me.j.SkipValue()
            ElseIf (Me.val = "observations") Then
                hasObservations = True
                ' With skipSeriesData set, the observation array is consumed without touching the
                ' observation buffers, so they keep the previous data.
                If Not skipSeriesData Then
                    If Not Me.ReadSeriesObservationsArray() Then
                        Return False
                    End If
                Else
                    Call Me.j.SkipValue()
                End If
            Else
                ' Other fields keep their own name. The name is always written, but the index only
                ' advances for scalar values, so an object or array value leaves a slot that the
                ' next entry overwrites.
                seriesAttributeBufferNames(attributeBufferIndex) = val

                ' The peek reveals the value's type and leaves the value for SkipValue, which
                ' consumes it in every case; val already holds a scalar payload after the peek.
                Me.PeekToken()
                If (Me.t = JsonTokenType.JSON_STRING _
                    Or t = JsonTokenType.JSON_NUMBER _
                    Or t = JsonTokenType.JSON_BOOL _
                    Or t = JsonTokenType.JSON_NULL) Then
                    seriesAttributeBufferVals(attributeBufferIndex) = val
                    attributeBufferIndex += 1
                End If
                Call Me.j.SkipValue()
            End If
        Loop
        ' An object without an id is rejected after the reader's RewindValue is called, and
        ' seriesAttributeBufferCount stays -1.
        If Not hasId Then
            j.RewindValue()
            Return False
        End If
        If Len(seriesStart) > 0 Then
            ' Monthly and quarterly dates take the letter after the year: "1990-01-01" with
            ' frequency_short "M" becomes "1990M01", and "1990-04-01" with "Q" becomes "1990Q2".
            If freqShort = "M" And InStr(seriesStart, "M") <= 0 Then
                seriesStart = Left(seriesStart, 4) & "M" & Mid(seriesStart, 6, 2)
            ElseIf freqShort = "Q" And InStr(seriesStart, "Q") <= 0 Then
                ' Integer division maps months 1 to 3 to quarter 1, 4 to 6 to quarter 2, and so
                ' on; October gives (10 + 2) \ 3 = 4.
                seriesStart = Left(seriesStart, 4) & "Q" & ((CInt(Mid(seriesStart, 6, 2)) + 2) \ 3)
            ElseIf Len(seriesStart) = 8 Then
                seriesStart = Left(seriesStart, 4) & "-" & Mid(seriesStart, 5, 2) & "-" & Right(seriesStart, 2)
            End If
            ' start and end are appended after every field-derived entry, so when present they are
            ' the last pairs in the buffer.
            seriesAttributeBufferNames(attributeBufferIndex) = "start"
            seriesAttributeBufferVals(attributeBufferIndex) = seriesStart
            attributeBufferIndex += 1
        End If
        ' The end date goes through the same conversion as the start date.
        If Len(seriesEnd) > 0 Then
            If freqShort = "M" And InStr(seriesEnd, "M") <= 0 Then
                seriesEnd = Left(seriesEnd, 4) & "M" & Mid(seriesEnd, 6, 2)
            ElseIf freqShort = "Q" And InStr(seriesEnd, "Q") <= 0 Then
                seriesEnd = Left(seriesEnd, 4) & "Q" & ((CInt(Mid(seriesEnd, 6, 2)) + 2) \ 3)
            ElseIf Len(seriesEnd) = 8 Then
                seriesEnd = Left(seriesEnd, 4) & "-" & Mid(seriesEnd, 5, 2) & "-" & Right(seriesEnd, 2)
            End If
            seriesAttributeBufferNames(attributeBufferIndex) = "end"
            seriesAttributeBufferVals(attributeBufferIndex) = seriesEnd
            attributeBufferIndex += 1
        End If
        ' seriesInfo gets the derived freq rather than the raw frequency text, and unitsShort
        ' after its trimming.
        If seriesInfo IsNot Nothing Then
            seriesInfo.location = posReset
            seriesInfo.description = description
            seriesInfo.freq = freq
            seriesInfo.startText = seriesStart
            seriesInfo.endText = seriesEnd
            seriesInfo.lastUpdate = lastUpdate
            seriesInfo.freqShort = freqShort
            seriesInfo.saShort = saShort
            seriesInfo.unitsShort = unitsShort
        End If
        ' Publishing the count last means readers see either a complete series or -1.
        Me.seriesAttributeBufferCount = attributeBufferIndex
        Return True
    End Function

    ''' <summary>
    ''' Same outer-object pattern, with "observations" read into the observation buffers. The
    ''' Boolean result is returned boxed as Object.
    ''' </summary>
    Public Function ReadSeriesObservationsReply() As Object
        Call Me.ReadToken()
        If (Me.t <> JsonTokenType.JSON_OBJECT_BEGIN) Then
            Return False
        End If
        Dim foundResults As Boolean = False
        Do
            Call Me.ReadToken()
            If (Me.t = JsonTokenType.JSON_OBJECT_END) Then
                Exit Do
            End If
            If (Me.t <> JsonTokenType.JSON_FIELDNAME) Then
                Return False
            End If
            If (Me.val = "observations") Then
                foundResults = True
                Call Me.ReadSeriesObservationsArray()
            Else
                Call Me.j.SkipValue()
            End If
        Loop
        Call Me.ReadToken()
        If (Me.t <> JsonTokenType.JSON_EOF) Then
            Return False
        End If
        Return True
    End Function


    ''' <summary>
    ''' Reads observation objects into the observation buffers, allocating 1000 slots on first use,
    ''' and sets seriesObsBufferCount to the number read. Fields other than date and value are
    ''' skipped.
    ''' </summary>
    Public Function ReadSeriesObservationsArray() As Boolean
        Call Me.ReadToken()
        If (Me.t <> JsonTokenType.JSON_ARRAY_BEGIN) Then
            Return False
        End If
        If (Me.seriesObsBufferSize < 0) Then
            Me.seriesObsBufferSize = 1000
            Me.seriesObsBufferIds = New String((Me.seriesObsBufferSize) - 1) {}
            Me.seriesObsBufferVals = New Double((Me.seriesObsBufferSize) - 1) {}
        End If
        ' The count is -1 while parsing, so a failure partway through publishes no count.
        Me.seriesObsBufferCount = -1
        Dim dateBufferIndex As Integer = 0

        Do
            Dim vdate As String = Nothing
            Dim vval As String = Nothing
            Call Me.ReadToken()
            If (Me.t = JsonTokenType.JSON_ARRAY_END) Then
                Exit Do
            End If
            If (Me.t <> JsonTokenType.JSON_OBJECT_BEGIN) Then
                Return False
            End If
            ' Capacity doubles before an observation is stored; 1000 becomes 2000 when the index
            ' reaches 1000.
            If (dateBufferIndex >= Me.seriesObsBufferSize) Then
                Me.seriesObsBufferSize = (2 * Me.seriesObsBufferSize)
                ReDim Preserve Me.seriesObsBufferIds(Me.seriesObsBufferSize)
                ReDim Preserve Me.seriesObsBufferVals(Me.seriesObsBufferSize)
            End If
            Do
                Call Me.ReadToken()
                If (Me.t = JsonTokenType.JSON_OBJECT_END) Then
                    Exit Do
                End If
                If (Me.t <> JsonTokenType.JSON_FIELDNAME) Then
                    Return False
                End If
                If (Me.val = "date") Then
                    Call Me.ReadToken()
                    If (Me.t <> JsonTokenType.JSON_STRING) Then
                        Return False
                    End If
                    vdate = Me.val
                Else
                    If (Me.val = "value") Then
                        Call Me.ReadToken()
                        If (Me.t <> JsonTokenType.JSON_STRING) Then
                            Return False
                        End If
                        vval = Me.val
                    Else
                        Call Me.j.SkipValue()
                    End If
                End If
            Loop
            ' The date is stored as text; an object without a date field stores Nothing.
            Me.seriesObsBufferIds(dateBufferIndex) = vdate
            Try
                ' Dots are replaced with the current culture's decimal separator before CDbl,
                ' which parses with that culture. With a comma separator, "3.25" becomes "3,25"
                ' and then the number 3.25. Start 1 and count -1 make Replace change every dot.
                vval = Replace(vval, ".", System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator,
                               1, -1, CompareMethod.Binary)
                Me.seriesObsBufferVals(dateBufferIndex) = CDbl(vval)
            Catch
                Me.seriesObsBufferVals(dateBufferIndex) = Double.NaN
            End Try
            dateBufferIndex += 1
        Loop
        ' The count is published only once the closing bracket is reached.
        Me.seriesObsBufferCount = dateBufferIndex
        Return True
    End Function

    ''' <summary>
    ''' Passes the "vintage_dates" field to ReadVintageDatesArray and fails if it fails. If that
    ''' field is absent, updates keeps whatever the caller passed.
    ''' </summary>
    Public Function ReadSeriesVintagesReply(ByRef updates() As String) As Boolean
        Call Me.ReadToken()
        If (Me.t <> JsonTokenType.JSON_OBJECT_BEGIN) Then
            Return False
        End If
        Dim foundResults As Boolean = False
        Do
            Call Me.ReadToken()
            If (Me.t = JsonTokenType.JSON_OBJECT_END) Then
                Exit Do
            End If
            If (Me.t <> JsonTokenType.JSON_FIELDNAME) Then

                Return False
            End If
            If (Me.val = "vintage_dates") Then
                If Not Me.ReadVintageDatesArray(updates) Then
                    Return False
                End If
            Else
                Call Me.j.SkipValue()
            End If
        Loop
        Call Me.ReadToken()
        If (Me.t <> JsonTokenType.JSON_EOF) Then
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Collects the array's strings into updates, trimmed to exactly the number read. An array
    ''' passed in by the caller is filled from index 0, and its length serves as the starting
    ''' capacity.
    ''' </summary>
    Public Function ReadVintageDatesArray(ByRef updates() As String) As Boolean
        ' Five slots is the default starting capacity.
        If (updates Is Nothing) Then
            updates = New String(4) {}
        End If
        Call Me.ReadToken()
        If (Me.t <> JsonTokenType.JSON_ARRAY_BEGIN) Then
            Return False
        End If
        Dim updateIndex As Integer = 0
        Do
            Call Me.ReadToken()
            If (Me.t = JsonTokenType.JSON_ARRAY_END) Then
                Exit Do
            End If
            If (Me.t <> JsonTokenType.JSON_STRING) Then
                Return False
            End If
            ' A full array doubles: after 5 entries, ReDim Preserve updates(9) gives 10 slots.
            ' Count here is the LINQ extension applied to the array.
            If (updateIndex = updates.Count) Then
                ReDim Preserve updates((updateIndex * 2) - 1)
            End If
            updates(updateIndex) = val
            updateIndex += 1
        Loop
        ' Trims the array to updateIndex entries. For an empty array the upper bound -1 produces a
        ' zero-length array, not Nothing.
        ReDim Preserve updates(updateIndex - 1)
        Return True
    End Function

    ''' <summary>
    ''' Same shape as ReadSeriesVintagesReply, with the dates taken from the objects in
    ''' release_dates.
    ''' </summary>
    Public Function ReadReleaseDatesReply(ByRef updates() As String) As Boolean
        ReadToken()
        If (t <> JsonTokenType.JSON_OBJECT_BEGIN) Then
            Return False
        End If
        Dim foundResults As Boolean = False
        Do
            ReadToken()
            If t = JsonTokenType.JSON_OBJECT_END Then
                Exit Do
            End If
            If (t <> JsonTokenType.JSON_FIELDNAME) Then
                Return False
            End If
            If (val = "release_dates") Then
                If Not ReadReleaseDatesArray(updates) Then
                    Return False
                End If
            Else
                j.SkipValue()
            End If
        Loop
        ReadToken()
        If (t <> JsonTokenType.JSON_EOF) Then
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Like ReadVintageDatesArray, except that each element is an object whose date field fills one
    ''' slot; its other fields are skipped.
    ''' </summary>
    Public Function ReadReleaseDatesArray(ByRef updates() As String) As Boolean
        If (updates Is Nothing) Then
            updates = New String(4) {}
        End If
        ReadToken()
        If (t <> JsonTokenType.JSON_ARRAY_BEGIN) Then
            Return False
        End If
        Dim updateIndex As Integer = 0
        Do
            ReadToken()
            If t = JsonTokenType.JSON_ARRAY_END Then
                Exit Do
            End If
            If (t <> JsonTokenType.JSON_OBJECT_BEGIN) Then
                Return False
            End If
            If (updateIndex = updates.Count) Then
                ReDim Preserve updates((updateIndex * 2) - 1)
            End If
            Do
                ReadToken()
                If t = JsonTokenType.JSON_OBJECT_END Then
                    Exit Do
                End If
                If (t <> JsonTokenType.JSON_FIELDNAME) Then
                    Return False
                End If
                If (val = "date") Then
                    ReadToken()
                    If (t <> JsonTokenType.JSON_STRING) Then
                        Return False
                    End If
                    ' An object without a date leaves its slot unchanged (Nothing in a new array,
                    ' or the caller's old value), while the index still advances below.
                    updates(updateIndex) = val
                Else
                    j.SkipValue()
                End If
            Loop
            updateIndex += 1
        Loop
        ReDim Preserve updates(updateIndex - 1)
        Return True
    End Function


    ''' <summary>
    ''' Returns True only when a categories field was present and the input ended after the object.
    ''' categoryIds, if given, collects each category id in reply order.
    ''' </summary>
    Public Function ReadCategoriesReply(ByVal parentId As Integer, Optional ByRef categoryIds As ArrayList = Nothing) As Boolean
        Call Me.ReadToken()
        If (Me.t <> JsonTokenType.JSON_OBJECT_BEGIN) Then
            Return False
        End If
        Dim foundResults As Boolean = False
        Do
            Call Me.ReadToken()
            If (Me.t = JsonTokenType.JSON_OBJECT_END) Then
                Exit Do
            End If
            If (Me.t <> JsonTokenType.JSON_FIELDNAME) Then
                Return False
            End If
            If (Me.val = "categories") Then
                foundResults = True
                Call Me.ReadCategoriesArray(parentId, categoryIds)
            Else
                Call Me.j.SkipValue()
            End If
        Loop
        Call Me.ReadToken()
        If (Me.t <> JsonTokenType.JSON_EOF) Then
            Return False
        End If
        Return foundResults
    End Function

    ''' <summary>
    ''' Merges each category object into cachedCategoryInfo, keyed by its Integer id. A parentId of
    ''' 0 or more forces the parent; a negative parentId keeps the parent_id from the reply.
    ''' </summary>
    Public Function ReadCategoriesArray(ByVal parentId As Integer, Optional ByRef categoryIds As ArrayList = Nothing) As Boolean
        Call Me.ReadToken()
        If (Me.t <> JsonTokenType.JSON_ARRAY_BEGIN) Then
            Return False
        End If
        Dim bufferIndex As Integer = 0
        Do
            Dim childId As Integer = -1
            Dim childDescription As String = Nothing
            Dim ParentIdnew As Integer = -1
            Dim val2 As Object

            Call Me.PeekToken()
            If (Me.t = JsonTokenType.JSON_ARRAY_END) Then
                Exit Do
            End If
            ' ReadCategory succeeds even when the id or parent_id field is missing, leaving
            ' childId or ParentIdnew at -1.
            If Not ReadCategory(childId, childDescription, ParentIdnew) Then
                Return False
            End If
            val2 = Me.cachedCategoryInfo(childId)
            If (val2 Is Nothing) Then
                val2 = New FredCategoryInfo()
                If (parentId >= 0) Then
                    val2.parent = parentId
                Else
                    ' A category that names itself as its parent becomes a root with parent -1;
                    ' without this, GetRootCategory and GetCategoryPath would follow the self-link
                    ' forever.
                    If ParentIdnew <> childId Then
                        val2.parent = ParentIdnew
                    Else
                        val2.parent = -1
                    End If
                End If
                val2.description = childDescription
                Me.cachedCategoryInfo.Add(childId, val2)
            Else
                ' An existing entry moves only when an explicit parentId differs. The old parent's
                ' location is set to -1, so GetCategoryState then reports 0 for it. Descriptions
                ' of existing entries are not refreshed.
                If ((parentId >= 0) AndAlso (val2.parent <> parentId)) Then
                    Call Me.SetCategoryState(val2.parent, -1)
                    val2.parent = parentId
                End If
            End If
            If (categoryIds IsNot Nothing) Then
                Call categoryIds.Add(childId)
            End If
            bufferIndex += 1
        Loop
        Call Me.ReadToken()
        Return True
    End Function

    ''' <summary>
    ''' Reads id, name and parent_id from one category object into the ByRef arguments, and returns
    ''' True whenever the object is well formed, whichever fields it had.
    ''' </summary>
    Private Function ReadCategory(ByRef childId As Integer, ByRef childDescription As String, ByRef parentId As Integer) As Boolean
        Call Me.ReadToken()
        If (Me.t <> JsonTokenType.JSON_OBJECT_BEGIN) Then
            Return False
        End If
        Do
            Call Me.ReadToken()
            If (Me.t = JsonTokenType.JSON_OBJECT_END) Then
                Exit Do
            End If
            If (Me.t <> JsonTokenType.JSON_FIELDNAME) Then
                Return False
            End If
            If (Me.val = "id") Then
                Call Me.ReadToken()
                If (Me.t <> JsonTokenType.JSON_NUMBER) Then
                    Return False
                End If
                childId = val
            ElseIf (Me.val = "name") Then
                Call Me.ReadToken()
                If (Me.t <> JsonTokenType.JSON_STRING) Then
                    Return False
                End If
                childDescription = val
            ElseIf (Me.val = "parent_id") Then
                Call Me.ReadToken()
                If (Me.t <> JsonTokenType.JSON_NUMBER) Then
                    Return False
                End If
                parentId = val
            Else
                Call Me.j.SkipValue()
            End If
        Loop
        Return True
    End Function

    ''' <summary>
    ''' Sets parent to -1 on each cached series under parentId; the entries stay cached.
    ''' </summary>
    Public Sub ClearChildSeries(ByVal parentId As Integer)
        Dim enumerator As IDictionaryEnumerator = Me.cachedSeriesInfo.GetEnumerator
        Dim entry As Object
        Dim info As FredSeriesInfo
        While enumerator.MoveNext()
            entry = enumerator.Current
            info = entry.Value
            If (info.parent = parentId) Then
                info.parent = -1
            End If
        End While
    End Sub

    ''' <summary>
    ''' Detaches every series from its category and sets location -1 on all categories. Afterwards
    ''' GetCategoryState reports 0 for every cached category, and GetChildSeriesEnumerator finds no
    ''' children.
    ''' </summary>
    Public Sub FlushChildSeries()
        Dim enumerator As IDictionaryEnumerator = Me.cachedSeriesInfo.GetEnumerator
        Dim entry As Object
        Dim info As FredSeriesInfo

        While enumerator.MoveNext()
            entry = enumerator.Current
            info = entry.Value
            If (info.parent >= 0) Then
                ' The cast lets a parent id missing from the category cache come back as Nothing,
                ' which is then skipped.
                Dim parentCategory As FredCategoryInfo = CType(Me.cachedCategoryInfo.Item(info.parent), FredCategoryInfo)
                If (parentCategory IsNot Nothing) Then
                    parentCategory.location = -1
                End If
                info.parent = -1
            End If
        End While
        enumerator = Me.cachedCategoryInfo.GetEnumerator()
        While enumerator.MoveNext()
            entry = enumerator.Current
            Dim category As FredCategoryInfo = entry.Value
            category.location = -1
        End While
    End Sub

    ''' <summary>
    ''' Reads a "seriess" array without observations, caching each series under parentId. Returns
    ''' True only when that field appeared and the input ended after the object.
    ''' </summary>
    Public Function ReadChildSeriesReply(ByVal parentId As Integer) As Boolean
        Call Me.ReadToken()
        If (Me.t <> JsonTokenType.JSON_OBJECT_BEGIN) Then
            Return False
        End If
        Dim foundResults As Boolean = False
        Do
            Call Me.ReadToken()
            If (Me.t = JsonTokenType.JSON_OBJECT_END) Then
                Exit Do
            End If
            If (Me.t <> JsonTokenType.JSON_FIELDNAME) Then
                Return False
            End If
            If (Me.val = "seriess") Then
                foundResults = True
                Call Me.ReadSeriesArray(parentId)
            Else
                Call Me.j.SkipValue()
            End If
        Loop
        Call Me.ReadToken()
        If (Me.t <> JsonTokenType.JSON_EOF) Then
            Return False
        End If
        Return foundResults

    End Function

    ''' <summary>
    ''' Caches a FredSeriesInfo for each series object, keyed by its id string. Observation arrays
    ''' are skipped, but the attribute buffer is still refilled for each series.
    ''' </summary>
    Private Function ReadSeriesArray(Optional ByVal parentId As Integer = -1) As Boolean

        Call Me.ReadToken()
        If (Me.t <> JsonTokenType.JSON_ARRAY_BEGIN) Then
            Return False
        End If

        Dim bufferIndex As Integer = 0
        Do

            Dim info As FredSeriesInfo
            Dim info2 As Object
            Dim childId As String = Nothing
            Call Me.PeekToken()
            If (Me.t = JsonTokenType.JSON_ARRAY_END) Then
                Exit Do
            End If
            If (Me.t <> JsonTokenType.JSON_OBJECT_BEGIN) Then
                Return False
            End If
            '-----Read Series
            info = New FredSeriesInfo()
            ' A fresh info object receives the summary fields, including the reader position as
            ' location.
            If Not Me.ReadSeries(childId, True, info) Then
                Return False
            End If

            ' A new id is cached with parent set to parentId, which may be -1.
            info2 = Me.cachedSeriesInfo(childId)
            If (info2 Is Nothing) Then
                info.parent = parentId
                Me.cachedSeriesInfo.Add(childId, info)
            Else
                ' For a known id, only the parent (when an explicit one differs) and the location
                ' are updated. The earlier summary fields stay, and the fresh info object is
                ' dropped.
                If ((parentId >= 0) AndAlso (info2.parent <> parentId)) Then
                    Call Me.SetCategoryState(info2.parent, -1)
                    info2.parent = parentId
                End If
                info2.location = info.location
            End If

            bufferIndex += 1

        Loop

        Call Me.ReadToken()
        Return True

    End Function

    ''' <summary>
    ''' Same pattern as ReadCategoriesReply for a sources field, with the Boolean result boxed as
    ''' Object.
    ''' </summary>
    Public Function ReadSourcesReply(ByVal parentId As Integer, Optional ByRef sourceIds As ArrayList = Nothing) As Object
        Call Me.ReadToken()
        If (Me.t <> JsonTokenType.JSON_OBJECT_BEGIN) Then
            Return False
        End If
        Dim foundResults As Boolean = False
        Do
            Call Me.ReadToken()
            If (Me.t = JsonTokenType.JSON_OBJECT_END) Then
                Exit Do
            End If
            If (Me.t <> JsonTokenType.JSON_FIELDNAME) Then
                Return False
            End If
            If (Me.val = "sources") Then
                foundResults = True
                Call Me.ReadSourcesArray(parentId, sourceIds)
            Else
                Call Me.j.SkipValue()
            End If
        Loop
        Call Me.ReadToken()
        If (Me.t <> JsonTokenType.JSON_EOF) Then
            Return False
        End If
        Return foundResults
    End Function

    ''' <summary>
    ''' Sources are stored in the category cache, so the category queries can treat them as nodes.
    ''' </summary>
    Public Function ReadSourcesArray(ByVal parentId As Integer, Optional ByRef sourceIds As ArrayList = Nothing) As Boolean
        Call Me.ReadToken()
        If (Me.t <> JsonTokenType.JSON_ARRAY_BEGIN) Then
            Return False
        End If
        Dim bufferIndex As Integer = 0
        Do
            Dim analogSource As FredCategoryInfo
            Dim source As Integer, sourceDescription As String, sourceLink As String
            source = -1
            sourceDescription = Nothing
            sourceLink = Nothing

            Call Me.PeekToken()
            If (Me.t = JsonTokenType.JSON_ARRAY_END) Then
                Exit Do
            End If
            If Not ReadSource(source, sourceDescription, sourceLink) Then
                Return False
            End If
            ' Moves the source id into its own key range of the shared table: source 7 becomes key
            ' 100000007, and sourceIds receives that shifted key.
            source += 100000000
            analogSource = CType(Me.cachedCategoryInfo.Item(source), FredCategoryInfo)
            If (analogSource Is Nothing) Then
                analogSource = New FredCategoryInfo
                ' Unlike categories, a new source keeps FredCategoryInfo's default parent when
                ' parentId is negative.
                If (parentId >= 0) Then
                    analogSource.parent = parentId
                End If
                analogSource.description = sourceDescription
                analogSource.link = sourceLink
                Me.cachedCategoryInfo.Add(source, analogSource)
            Else
                ' Reparenting follows the category rule: the previous parent's location becomes
                ' -1.
                If (((parentId >= 0) AndAlso (analogSource.parent <> parentId))) Then
                    Call Me.SetCategoryState(analogSource.parent, -1)
                    analogSource.parent = parentId
                End If
            End If
            If (sourceIds IsNot Nothing) Then
                Call sourceIds.Add(source)
            End If

            bufferIndex += 1
        Loop
        Call Me.ReadToken()
        Return True
    End Function

    ''' <summary>
    ''' Reads id, name and link. sourceId is reset to -1, so an object without an id returns False
    ''' and stops ReadSourcesArray.
    ''' </summary>
    Private Function ReadSource(ByRef sourceId As Integer, ByRef sourceDescription As String, ByRef sourceLink As String) As Boolean
        Call Me.ReadToken()
        If (Me.t <> JsonTokenType.JSON_OBJECT_BEGIN) Then
            Return False
        End If
        sourceId = -1
        Do
            Call Me.ReadToken()
            If (Me.t = JsonTokenType.JSON_OBJECT_END) Then
                Exit Do
            End If
            If (Me.t <> JsonTokenType.JSON_FIELDNAME) Then
                Return False
            End If
            If (Me.val = "id") Then
                Call Me.ReadToken()
                If (Me.t <> JsonTokenType.JSON_NUMBER) Then
                    Return False
                End If
                sourceId = val
            ElseIf (Me.val = "name") Then
                Call Me.ReadToken()
                If (Me.t <> JsonTokenType.JSON_STRING) Then
                    Return False
                End If
                sourceDescription = val
            ElseIf (Me.val = "link") Then
                Call Me.ReadToken()
                If (Me.t <> JsonTokenType.JSON_STRING) Then
                    Return False
                End If
                sourceLink = val
            Else
                Call Me.j.SkipValue()
            End If
        Loop
        Return (sourceId >= 0)
    End Function

    ''' <summary>
    ''' Same pattern for a releases field, with the Boolean result boxed as Object.
    ''' </summary>
    Public Function ReadReleasesReply(ByVal parentId As Integer, Optional ByRef releaseIds As ArrayList = Nothing) As Object
        ReadToken()
        If (Me.t <> JsonTokenType.JSON_OBJECT_BEGIN) Then
            Return False
        End If
        Dim foundResults As Boolean = False
        Do
            Call Me.ReadToken()
            If (Me.t = JsonTokenType.JSON_OBJECT_END) Then
                Exit Do
            End If
            If (Me.t <> JsonTokenType.JSON_FIELDNAME) Then
                Return False
            End If
            If (Me.val = "releases") Then
                foundResults = True
                ReadReleasesArray(parentId, releaseIds)
            Else
                Call Me.j.SkipValue()
            End If
        Loop
        Call Me.ReadToken()
        If (Me.t <> JsonTokenType.JSON_EOF) Then
            Return False
        End If
        Return foundResults
    End Function


    Public Function ReadReleasesArray(ByVal parentId As Integer, Optional ByRef releaseIds As ArrayList = Nothing) As Boolean
        Call Me.ReadToken()
        If (Me.t <> JsonTokenType.JSON_ARRAY_BEGIN) Then
            Return False
        End If
        Dim bufferIndex As Integer = 0
        Do
            Dim analogRelease As FredCategoryInfo
            Dim release As Integer, releaseDescription As String, releaseLink As String
            release = -1
            releaseDescription = Nothing
            releaseLink = Nothing

            Call Me.PeekToken()
            If (Me.t = JsonTokenType.JSON_ARRAY_END) Then
                Exit Do
            End If
            If Not ReadRelease(release, releaseDescription, releaseLink) Then
                Return False
            End If
            ' Releases share the category cache under their own offset, so release 7 becomes key
            ' 200000007.
            release += 200000000
            analogRelease = CType(Me.cachedCategoryInfo.Item(release), FredCategoryInfo)
            If (analogRelease Is Nothing) Then
                analogRelease = New FredCategoryInfo
                ' A new release always takes parentId, even a negative one.
                analogRelease.parent = parentId
                analogRelease.description = releaseDescription
                analogRelease.link = releaseLink
                Me.cachedCategoryInfo.Add(release, analogRelease)
            Else
                If (((parentId >= 0) AndAlso (analogRelease.parent <> parentId))) Then
                    Call Me.SetCategoryState(analogRelease.parent, -1)
                    analogRelease.parent = parentId
                End If
                ' For a known release, an empty link is filled from this reply and a non-empty
                ' link is kept.
                If (Len(analogRelease.link) = 0) Then
                    analogRelease.link = releaseLink
                End If
            End If
            If (releaseIds IsNot Nothing) Then
                Call releaseIds.Add(release)
            End If

            bufferIndex += 1
        Loop
        Call Me.ReadToken()
        Return True
    End Function

    ''' <summary>
    ''' Same as ReadSource, for release objects; an object without an id fails.
    ''' </summary>
    Private Function ReadRelease(ByRef releaseId As Integer, ByRef releaseDescription As String, ByRef releaseLink As String) As Boolean
        Call Me.ReadToken()
        If (Me.t <> JsonTokenType.JSON_OBJECT_BEGIN) Then
            Return False
        End If
        releaseId = -1
        Do
            Call Me.ReadToken()
            If (Me.t = JsonTokenType.JSON_OBJECT_END) Then
                Exit Do
            End If
            If (Me.t <> JsonTokenType.JSON_FIELDNAME) Then
                Return False
            End If
            If (Me.val = "id") Then
                Call Me.ReadToken()
                If (Me.t <> JsonTokenType.JSON_NUMBER) Then
                    Return False
                End If
                releaseId = val
            ElseIf (Me.val = "name") Then
                Call Me.ReadToken()
                If (Me.t <> JsonTokenType.JSON_STRING) Then
                    Return False
                End If
                releaseDescription = val
            ElseIf (Me.val = "link") Then
                Call Me.ReadToken()
                If (Me.t <> JsonTokenType.JSON_STRING) Then
                    Return False
                End If
                releaseLink = val
            Else
                Call Me.j.SkipValue()
            End If
        Loop
        Return (releaseId >= 0)
    End Function

    ''' <summary>
    ''' Reads "release_dates", whose objects carry release_id and release_name, and merges them into
    ''' the same release entries that ReadReleasesArray maintains.
    ''' </summary>
    Public Function ReadReleasesDatesReply(ByVal parentId As Integer, Optional ByRef releaseIds As ArrayList = Nothing) As Object
        Call Me.ReadToken()
        If (Me.t <> JsonTokenType.JSON_OBJECT_BEGIN) Then
            Return False
        End If
        Dim foundResults As Boolean = False
        Do
            Call Me.ReadToken()
            If (Me.t = JsonTokenType.JSON_OBJECT_END) Then
                Exit Do
            End If
            If (Me.t <> JsonTokenType.JSON_FIELDNAME) Then
                Return False
            End If
            If (Me.val = "release_dates") Then
                foundResults = True
                Call Me.ReadReleasesDatesArray(parentId, releaseIds)
            Else
                Call Me.j.SkipValue()
            End If
        Loop
        Call Me.ReadToken()
        If (Me.t <> JsonTokenType.JSON_EOF) Then
            Return False
        End If
        Return foundResults
    End Function

    Public Function ReadReleasesDatesArray(ByVal parentId As Integer, Optional ByRef releaseIds As ArrayList = Nothing) As Boolean
        Call Me.ReadToken()
        If (Me.t <> JsonTokenType.JSON_ARRAY_BEGIN) Then
            Return False
        End If
        Dim bufferIndex As Integer = 0
        Do
            Dim analogRelease As FredCategoryInfo
            Dim release As Integer, releaseDescription As String, releaseDate As Date
            release = -1
            releaseDescription = Nothing
            releaseDate = Nothing
            Call Me.PeekToken()
            If (Me.t = JsonTokenType.JSON_ARRAY_END) Then
                Exit Do
            End If
            If Not ReadReleasesDate(release, releaseDescription, releaseDate) Then
                Return False
            End If
            ' The same offset as ReadReleasesArray, so both kinds of reply update a single entry
            ' per release.
            release += 200000000
            analogRelease = CType(Me.cachedCategoryInfo.Item(release), FredCategoryInfo)
            If (analogRelease Is Nothing) Then
                analogRelease = New FredCategoryInfo
                analogRelease.parent = parentId
                analogRelease.description = releaseDescription
                Me.cachedCategoryInfo.Add(release, analogRelease)
            Else
                If (((parentId >= 0) AndAlso (analogRelease.parent <> parentId))) Then
                    Call Me.SetCategoryState(analogRelease.parent, -1)
                    analogRelease.parent = parentId
                End If
            End If
            If (releaseIds IsNot Nothing) Then
                Call releaseIds.Add(release)
            End If
            bufferIndex += 1
        Loop
        Call Me.ReadToken()
        Return True
    End Function

    ''' <summary>
    ''' Reads release_id, release_name and date; the date string is converted to Date by implicit
    ''' conversion. The result requires a release_id.
    ''' </summary>
    Private Function ReadReleasesDate(ByRef releaseId As Integer, ByRef releaseDescription As String, ByRef releaseDate As Date) As Boolean
        Call Me.ReadToken()
        If (Me.t <> JsonTokenType.JSON_OBJECT_BEGIN) Then
            Return False
        End If
        releaseId = -1
        Do
            Call Me.ReadToken()
            If (Me.t = JsonTokenType.JSON_OBJECT_END) Then
                Exit Do
            End If
            If (Me.t <> JsonTokenType.JSON_FIELDNAME) Then
                Return False
            End If
            If (Me.val = "release_id") Then
                Call Me.ReadToken()
                If (Me.t <> JsonTokenType.JSON_NUMBER) Then
                    Return False
                End If
                releaseId = val
            ElseIf (Me.val = "release_name") Then
                Call Me.ReadToken()
                If (Me.t <> JsonTokenType.JSON_STRING) Then
                    Return False
                End If
                releaseDescription = val
            ElseIf (Me.val = "date") Then
                Call Me.ReadToken()
                If (Me.t <> JsonTokenType.JSON_STRING) Then
                    Return False
                End If
                releaseDate = val
            Else
                Call Me.j.SkipValue()
            End If
        Loop
        Return (releaseId >= 0)
    End Function

    ''' <summary>
    ''' Adds a category only if its id is not cached, with location -1 so that GetCategoryState
    ''' reports 0. For an existing id it returns False and changes nothing.
    ''' </summary>
    Public Function AddCategory(ByVal categoryId As Integer, ByVal description As String, Optional ByVal parentId As Integer = -1) As Boolean
        Dim analogCategory = DirectCast(cachedCategoryInfo.Item(categoryId), FredCategoryInfo)
        If (analogCategory Is Nothing) Then
            analogCategory = New FredCategoryInfo()
            analogCategory.location = -1
            analogCategory.parent = parentId
            analogCategory.description = description
            cachedCategoryInfo.Add(categoryId, analogCategory)
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Finds the root of the category tree by following parents from each cached entry until it
    ''' reaches an id that is not cached; the last id found on the way is that entry's root. With 5
    ''' under 2 under 0, and 0's parent not cached, the walk from 5 gives root 0. An empty cache
    ''' returns -1.
    ''' </summary>
    Public Function GetRootCategory() As Integer

        Dim seek As IDictionaryEnumerator = cachedCategoryInfo.GetEnumerator
        Dim analog As FredCategoryInfo = Nothing
        Dim last As Integer
        Dim current As Integer
        Dim root As Integer = -1

        Do While seek.MoveNext
            current = seek.Key
            analog = seek.Value
            ' Parent chains must end at an id that is not cached; a cycle would keep this loop
            ' from ending.
            Do
                last = current
                current = analog.parent
                analog = cachedCategoryInfo(current)
            Loop Until analog Is Nothing
            ' When entries lead to different roots, DebugBreak is called and the root found for
            ' the last entry enumerated is returned.
            If root >= 0 And last <> root Then
                DebugBreak() 'multiple trees
            End If
            root = last
        Loop

        Return root

    End Function

    ''' <summary>
    ''' Returns 1 for a location of 0 or more, 0 for a negative location and -1 for an unknown id,
    ''' the same scheme as GetSeriesState.
    ''' </summary>
    Public Function GetCategoryState(ByVal categoryid As Integer) As Integer
        Dim analogCategory = DirectCast(Me.cachedCategoryInfo.Item(categoryid), FredCategoryInfo)
        If (analogCategory IsNot Nothing) Then
            If (analogCategory.location >= 0) Then
                Return 1
            End If
            Return 0
        End If
        Return -1
    End Function

    ''' <summary>
    ''' The default location 0 makes GetCategoryState return 1, and the readers pass -1 to return a
    ''' former parent to state 0. An unknown id is ignored.
    ''' </summary>
    Public Sub SetCategoryState(ByVal categoryId As Integer, Optional ByVal location As Integer = 0)
        Dim analogCategory = DirectCast(cachedCategoryInfo.Item(categoryId), FredCategoryInfo)
        If (analogCategory IsNot Nothing) Then
            analogCategory.location = location
        End If

    End Sub

    ''' <summary>
    ''' Returns -1 for an unknown id.
    ''' </summary>
    Public Function GetCategoryParent(ByVal categoryId As Integer) As Integer
        Dim analogCategory = DirectCast(cachedCategoryInfo.Item(categoryId), FredCategoryInfo)
        If (analogCategory IsNot Nothing) Then
            Return analogCategory.parent
        End If
        Return -1
    End Function

    ''' <summary>
    ''' Changing the parent resets the old parent's location to -1, following the readers'
    ''' reparenting rule. The same parent or an unknown id changes nothing.
    ''' </summary>
    Public Sub SetCategoryParent(ByVal categoryId As Integer, ByVal parentId As Integer)
        Dim analogCategory = DirectCast(cachedCategoryInfo.Item(categoryId), FredCategoryInfo)
        If (analogCategory IsNot Nothing) Then
            If (analogCategory.parent <> parentId) Then
                Call Me.SetCategoryState(analogCategory.parent, -1)
                analogCategory.parent = parentId
            End If
        End If
    End Sub

    ''' <summary>
    ''' For an unknown id, Parentid becomes -1 and the result is Nothing.
    ''' </summary>
    Public Function GetCategoryDescription(ByVal categoryId As Integer, ByRef Parentid As Integer) As String
        Dim analogCategory = DirectCast(cachedCategoryInfo.Item(categoryId), FredCategoryInfo)
        If (analogCategory IsNot Nothing) Then
            Parentid = analogCategory.parent
            Return analogCategory.description
        End If
        Parentid = -1
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns Nothing for an unknown id. The readers set links only on source and release entries.
    ''' </summary>
    Public Function GetCategoryLink(ByVal categoryId As Integer) As String
        Dim analogCategory = DirectCast(cachedCategoryInfo.Item(categoryId), FredCategoryInfo)
        If (analogCategory IsNot Nothing) Then
            Return analogCategory.link
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Fills the ByRef outputs for one category: parent, description, path, direct child categories
    ''' with their descriptions, and direct child series with display text. For an unknown id it
    ''' returns False and leaves them untouched.
    ''' </summary>
    Public Function GetCategoryInfo(ByVal categoryid As Integer, ByRef parentId As Integer,
                                      ByRef description As String, ByRef categoryPath As String,
                                        ByRef childIds As Integer(),
                                      ByRef childDescriptions As String(),
                                      ByRef childSeriesNames As String(),
                                      ByRef childSeriesDescriptions As String()) As Boolean
        Dim analogCategory = DirectCast(cachedCategoryInfo.Item(categoryid), FredCategoryInfo)
        If (analogCategory IsNot Nothing) Then
            parentId = analogCategory.parent
            description = analogCategory.description

            'concatenate child categories

            Dim childIndex As Integer
            Dim seek As IDictionaryEnumerator
            Dim analogChildren As ArrayList
            Dim childCount As Integer

            ' Child categories are found by scanning every entry for a matching parent, so they
            ' come out in hashtable enumeration order, which is unsorted.
            analogChildren = New ArrayList
            seek = cachedCategoryInfo.GetEnumerator()
            While seek.MoveNext
                analogCategory = DirectCast(seek.Value, FredCategoryInfo)
                If (analogCategory.parent = categoryid) Then
                    analogChildren.Add(seek.Key)
                End If
            End While
            childCount = analogChildren.Count
            ' With no children, ReDim to -1 yields empty arrays rather than Nothing.
            ReDim childIds(childCount - 1)
            ReDim childDescriptions(childCount - 1)
            childIndex = 0
            For Each entry In analogChildren
                childIds(childIndex) = entry
                analogCategory = DirectCast(cachedCategoryInfo.Item(entry), FredCategoryInfo)
                childDescriptions(childIndex) = analogCategory.description
                childIndex += 1
            Next

            'concatenate child series

            Dim analogSeries As FredSeriesInfo
            analogSeries = Nothing
            Dim sortedChildren As Collections.SortedList
            Dim seriesCount As Integer
            ' A SortedList keyed by location orders child series by the reader position recorded
            ' for them. Add throws on a repeated key, so the series under one category need
            ' distinct locations.
            sortedChildren = New Collections.SortedList
            seek = cachedSeriesInfo.GetEnumerator()
            While seek.MoveNext
                analogSeries = DirectCast(seek.Value, FredSeriesInfo)
                If (analogSeries.parent = categoryid) Then
                    sortedChildren.Add(analogSeries.location, seek.Key)
                End If
            End While
            seriesCount = sortedChildren.Count
            ReDim childSeriesNames(seriesCount - 1)
            ReDim childSeriesDescriptions(seriesCount - 1)
            childIndex = 0
            Dim sortedSeek As IDictionaryEnumerator = sortedChildren.GetEnumerator()
            While sortedSeek.MoveNext
                Dim i_pair As Object = sortedSeek.Current
                Dim i_entry = i_pair.Value
                childSeriesNames(childIndex) = i_entry
                analogSeries = DirectCast(cachedSeriesInfo.Item(i_entry), FredSeriesInfo)
                ' Display text joins the title with the short codes, for example "Title
                ' (M,SA,Index)".
                childSeriesDescriptions(childIndex) = analogSeries.description &
                                                            " (" & analogSeries.freqShort &
                                                            "," & analogSeries.saShort &
                                                            "," & analogSeries.unitsShort & ")"
                childIndex += 1
            End While

            categoryPath = GetCategoryPath(categoryid)

            Return True

        Else
            Return False

        End If
    End Function

    ''' <summary>
    ''' Walks up from the category through its parents, prepending each description, so C under B
    ''' under A yields "A &gt; B &gt; C". An unknown id gives Nothing.
    ''' </summary>
    Public Function GetCategoryPath(ByVal categoryId As Integer, Optional ByVal delim As String = " > ") As String

        Dim path As String = Nothing
        Dim analogCategory = DirectCast(cachedCategoryInfo.Item(categoryId), FredCategoryInfo)
        While analogCategory IsNot Nothing
            If path Is Nothing Then
                path = analogCategory.description
            Else
                path = analogCategory.description & delim & path
            End If
            ' The loop ends at the first parent id that is not in the cache.
            analogCategory = DirectCast(cachedCategoryInfo.Item(analogCategory.parent), FredCategoryInfo)
        End While

        Return path

    End Function

    ''' <summary>
    ''' categoryCount includes the source and release entries, because they are stored in the same
    ''' table as categories.
    ''' </summary>
    Public Sub GetCachedObjectCounts(ByRef seriesCount As Integer,
                                    ByRef categoryCount As Integer)
        seriesCount = Me.cachedSeriesInfo.Count
        categoryCount = Me.cachedCategoryInfo.Count

    End Sub

    ''' <summary>
    ''' Builds the fixed list of seven tag groups once and creates the empty TagTable alongside it.
    ''' Every Shared tag method except TagGroupContents calls this first.
    ''' </summary>
    Shared Sub InitializeTagGroupTable()
        If TagGroupTable Is Nothing Then
            TagGroupTable = New ArrayList
            TagGroupTable.Add(New FredTagGroupInfo("freq", "Frequency", Nothing, True))
            TagGroupTable.Add(New FredTagGroupInfo("seas", "Seasonality", Nothing, True))
            TagGroupTable.Add(New FredTagGroupInfo("geot", "Geography Type", Nothing, False))
            TagGroupTable.Add(New FredTagGroupInfo("geo", "Geography", "popularity", True))
            TagGroupTable.Add(New FredTagGroupInfo("src", "Source", "seriesCount", True))
            TagGroupTable.Add(New FredTagGroupInfo("rls", "Release", "seriesCount", True))
            TagGroupTable.Add(New FredTagGroupInfo("gen", "Concept", "popularity", False))
            TagTable = New Hashtable
        End If
    End Sub

    ''' <summary>
    ''' Counts the matching groups first to size the array, then fills it in table order;
    ''' forAddFilter keeps only groups flagged includeTagInAddFilter. Groups registered by
    ''' ReadTagsArray are listed too.
    ''' </summary>
    Shared Function GetTagGroups(Optional ByVal forAddFilter As Boolean = False) As String()
        InitializeTagGroupTable()
        Dim itemCount As Integer = 0
        For k = 0 To TagGroupTable.Count - 1
            Dim taggroup As FredTagGroupInfo = DirectCast(TagGroupTable(k), FredTagGroupInfo)
            If Not forAddFilter OrElse taggroup.includeTagInAddFilter Then
                itemCount += 1
            End If
        Next
        Dim result As String() = New String(itemCount - 1) {}
        itemCount = 0
        For k = 0 To TagGroupTable.Count - 1
            Dim taggroup As FredTagGroupInfo = DirectCast(TagGroupTable(k), FredTagGroupInfo)
            If Not forAddFilter OrElse taggroup.includeTagInAddFilter Then
                result(itemCount) = taggroup.tagGroupId
                itemCount += 1
            End If
        Next
        Return result
    End Function

    ''' <summary>
    ''' Linear search by group id; returns Nothing when the id is absent.
    ''' </summary>
    Shared Function TagGroupLookup(ByVal groupId As String) As FredTagGroupInfo
        InitializeTagGroupTable()
        For Each taggroup As FredTagGroupInfo In TagGroupTable
            If taggroup.tagGroupId = groupId Then
                Return taggroup
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns Nothing for a tag that has not been read yet.
    ''' </summary>
    Shared Function TagLookup(ByVal tagId As String) As FredTagInfo
        InitializeTagGroupTable()
        Dim taginfo As FredTagInfo = DirectCast(TagTable.Item(tagId), FredTagInfo)
        Return taginfo
    End Function

    ''' <summary>
    ''' Orders tag ids by a numeric field of their TagTable entries, ascending or descending.
    ''' </summary>
    Class tagComparer
        Implements IComparer
        Dim sortField As String
        Dim descending As Boolean
        Public Sub New(ByVal _sortField As String,
                       ByVal _descending As Boolean)
            sortField = _sortField
            descending = _descending
        End Sub
        ''' <summary>
        ''' x and y are tag ids looked up in TagTable. Equal values compare as 0, and ArrayList.Sort
        ''' keeps no set order among ties.
        ''' </summary>
        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
            Dim tagX As FredTagInfo = TagTable(x)
            Dim tagY As FredTagInfo = TagTable(y)
            Dim direction = 1
            If descending Then direction = -1
            If sortField = "seriesCount" Then
                If tagX.seriesCount < tagY.seriesCount Then
                    Return -1 * direction
                ElseIf tagX.seriesCount > tagY.seriesCount Then
                    Return 1 * direction
                Else
                    Return 0
                End If
            ElseIf sortField = "popularity" Then
                If tagX.popularity < tagY.popularity Then
                    Return -1 * direction
                ElseIf tagX.popularity > tagY.popularity Then
                    Return 1 * direction
                Else
                    Return 0
                End If
            Else
                ' A sort field other than seriesCount or popularity breaks into an attached
                ' debugger and treats the pair as equal.
                Debugger.Break()
                Return 0
            End If
        End Function
    End Class

    ''' <summary>
    ''' Lists the ids of the tags in one group: all of them, sorted by id, when they fit within
    ''' itemLimit; otherwise the itemLimit highest ranked, with limitExceeded set. TagTable must
    ''' already exist.
    ''' </summary>
    Shared Function TagGroupContents(ByVal groupId As String, ByVal itemLimit As Integer,
                                     ByRef limitExceeded As Boolean, ByVal requiredItem As String) As String()
        Dim analogList As ArrayList = New ArrayList()
        Dim seek As IDictionaryEnumerator = TagTable.GetEnumerator
        Dim temp
        Dim tag As FredTagInfo
        Dim result As String()
        While seek.MoveNext
            temp = seek.Current
            tag = temp.Value
            If tag.parent = groupId Then
                analogList.Add(temp.Key)
            End If
        End While
        ' TagGroupLookup finds the group of any tag that has been read, because ReadTagsArray
        ' registers unknown group ids.
        If analogList.Count > itemLimit Then
            limitExceeded = True
            Dim c As FredTagGroupInfo = TagGroupLookup(groupId)
            ' Sorted descending, so the truncation below keeps the itemLimit highest ranked tags. A
            ' group without a sort field, such as Frequency, is ranked by popularity.
            analogList.Sort(New tagComparer(If(c.tagSortField, "popularity"), True))
            analogList.RemoveRange(itemLimit, analogList.Count - itemLimit)
            ' After truncation, requiredItem is moved or inserted at the front. With itemLimit 3
            ' and a required id outside the top three, the result has 4 entries.
            If Len(requiredItem) > 0 Then
                Dim f_index As Integer = analogList.IndexOf(requiredItem)
                If f_index >= 0 Then analogList.RemoveAt(f_index)
                analogList.Insert(0, requiredItem)
            End If
        Else
            limitExceeded = False
            ' Within the limit, ids are sorted alphabetically with the default comparer rather
            ' than by rank, and requiredItem is not added.
            analogList.Sort()
        End If
        'convert array list to string array
        result = New String(analogList.Count - 1) {}
        For k = 0 To analogList.Count - 1
            result(k) = analogList(k)
        Next
        Return result
    End Function

    ''' <summary>
    ''' Shared by all parser instances and created together by InitializeTagGroupTable.
    ''' </summary>
    Shared TagGroupTable As ArrayList = Nothing
    Shared TagTable As Hashtable = Nothing
    ''' <summary>
    ''' cachedCategoryInfo keys are Integer ids: plain categories, plus sources and releases shifted
    ''' by their offsets. cachedSeriesInfo keys are series id strings.
    ''' </summary>
    Private cachedCategoryInfo As Hashtable = Nothing
    Private cachedSeriesInfo As Hashtable = Nothing
    Public lastCategoryId As Integer

    ''' <summary>
    ''' Makes sure the shared tables exist, then merges the "tags" array. tagsRead receives the
    ''' number of tags in the array, and the result is True only when the field appeared and the
    ''' input ended after the object.
    ''' </summary>
    Public Function ReadTagsReply(ByRef tagsRead As Integer,
                                Optional ByRef tagIds As ArrayList = Nothing) As Boolean

        InitializeTagGroupTable()
        Call Me.ReadToken()
        If (Me.t <> JsonTokenType.JSON_OBJECT_BEGIN) Then
            Return False
        End If
        tagsRead = 0
        Dim foundResults As Boolean = False
        Do
            Call Me.ReadToken()
            If (Me.t = JsonTokenType.JSON_OBJECT_END) Then
                Exit Do
            End If
            If (Me.t <> JsonTokenType.JSON_FIELDNAME) Then
                Return False
            End If
            If (Me.val = "tags") Then
                foundResults = True
                If Not Me.ReadTagsArray(tagsRead, tagIds) Then
                    Return False
                End If
            Else
                Call Me.j.SkipValue()
            End If
        Loop
        Call Me.ReadToken()
        If (Me.t <> JsonTokenType.JSON_EOF) Then
            Return False
        End If
        Return foundResults
    End Function

    ''' <summary>
    ''' tagCount counts the elements of this array and also becomes each tag's location, its
    ''' position within this reply.
    ''' </summary>
    Public Function ReadTagsArray(ByRef tagCount As Integer, Optional ByRef tagIds As ArrayList = Nothing) As Boolean


        Call Me.ReadToken()
        If (Me.t <> JsonTokenType.JSON_ARRAY_BEGIN) Then
            Return False
        End If
        tagCount = 0
        Do
            Dim analogTag As FredTagInfo
            Dim tId As String, tGroup As String, tDescription As String
            Dim Popularity As Double
            Dim tSeriesCount As Integer
            tId = Nothing
            tGroup = Nothing
            tDescription = Nothing
            Popularity = 0
            tSeriesCount = 0

            Call Me.PeekToken()
            If (Me.t = JsonTokenType.JSON_ARRAY_END) Then
                Exit Do
            End If
            If Not ReadTag(tId, tGroup, tDescription, Popularity, tSeriesCount) Then
                Return False
            End If
            ' A new tag stores all of its fields, and a group id the table lacks is registered
            ' from the id alone, so TagGroupContents can find it.
            analogTag = CType(FredParser.TagTable.Item(tId), FredTagInfo)
            If (analogTag Is Nothing) Then
                analogTag = New FredTagInfo
                analogTag.parent = tGroup
                analogTag.description = tDescription
                analogTag.location = tagCount
                analogTag.popularity = Popularity
                analogTag.seriesCount = tSeriesCount
                FredParser.TagTable.Add(tId, analogTag)
                Dim groupInfo As FredTagGroupInfo = TagGroupLookup(tGroup)
                If groupInfo Is Nothing Then
                    groupInfo = New FredTagGroupInfo(tGroup, Nothing, Nothing, False)
                    FredParser.TagGroupTable.Add(groupInfo)
                End If
            Else
                analogTag.location = tagCount
                analogTag.seriesCount = tSeriesCount
            End If
            If (tagIds IsNot Nothing) Then
                Call tagIds.Add(tId)
            End If
            tagCount += 1
        Loop
        Call Me.ReadToken()
        Return True
    End Function

    ''' <summary>
    ''' Reads name as the tag id, group_id, notes as the description, popularity and series_count.
    ''' Fields the object lacks keep the caller's values, which ReadTagsArray resets for each
    ''' element.
    ''' </summary>
    Private Function ReadTag(ByRef tagId As String, ByRef tagGroup As String, ByRef tagDescription As String,
                             ByRef Popularity As Double, ByRef seriesCount As Integer) As Boolean
        Call Me.ReadToken()
        If (Me.t <> JsonTokenType.JSON_OBJECT_BEGIN) Then
            Return False
        End If
        tagId = Nothing
        Do
            Call Me.ReadToken()
            If (Me.t = JsonTokenType.JSON_OBJECT_END) Then
                Exit Do
            End If
            If (Me.t <> JsonTokenType.JSON_FIELDNAME) Then
                Return False
            End If
            If (Me.val = "name") Then
                Call Me.ReadToken()
                If (Me.t <> JsonTokenType.JSON_STRING) Then
                    Return False
                End If
                tagId = val
            ElseIf (Me.val = "group_id") Then
                Call Me.ReadToken()
                If (Me.t <> JsonTokenType.JSON_STRING) Then
                    Return False
                End If
                tagGroup = val
            ElseIf (Me.val = "notes") Then
                Call Me.ReadToken()
                If (Me.t <> JsonTokenType.JSON_STRING) Then
                    Return False
                End If
                tagDescription = val
            ElseIf (Me.val = "popularity") Then
                Call Me.ReadToken()
                If (Me.t <> JsonTokenType.JSON_NUMBER) Then
                    Return False
                End If
                Popularity = val
            ElseIf (Me.val = "series_count") Then
                Call Me.ReadToken()
                If (Me.t <> JsonTokenType.JSON_NUMBER) Then
                    Return False
                End If
                seriesCount = val
            Else
                Call Me.j.SkipValue()
            End If
        Loop
        ' A tag without a non-empty name fails, which stops ReadTagsArray.
        Return Len(tagId) > 0

    End Function

End Class
