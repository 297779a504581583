' Exposes a FRED-style web API as a read-only EViews EDX database and as the data source of a
' category browser. Each server call builds an http URL from serverUrl, an API path and query
' arguments ending in file_type=json and api_key, then downloads the reply through FetchUrl. The
' bytes are attached to the single shared JsonReader, the FredParser reads them into its cache,
' and results are copied out of that cache. Series reads fetch attributes first and observations
' second; searches and browser selections leave an enumerator that SearchNext walks until it
' returns False. Categories, sources, releases, searches and calendar entries share one integer id
' space, and CacheCategoryInfo maps each range of it to an endpoint.
Imports EViewsEdx
Imports System.Net
Imports System.IO

Public Class ServerDatabase
    Implements EViewsEdx.IDatabase
    Implements CategoryBrowserControl.ICategorySource
    ''' <summary>
    ''' Holds the bytes of the most recent reply. Each AttachToData call here replaces them, so the
    ''' parser must finish reading one reply before the next request reattaches the reader.
    ''' </summary>
    Private tokenizer As EViewsEdx.JsonReader
    ''' <summary>
    ''' Built over tokenizer in the constructor, so each parser Read method works on whatever reply
    ''' was attached last. It also keeps the category tree, child series lists and series attributes
    ''' between calls, and later calls such as GetCategoryInfo and ReadSeriesFromCache read them
    ''' back.
    ''' </summary>
    Private parser As FredParser
    Private serverUrl As String
    ''' <summary>
    ''' Taken from the user argument of the constructor and sent as the api_key query value. Server
    ''' errors whose text mentions api_key are reported as a key problem in ReadObjectAttributesCore
    ''' and CacheCategoryInfo.
    ''' </summary>
    Private apiKey As String
    ''' <summary>
    ''' The initial value is a sentinel meaning no vintage: when a realtime equals it, URLs omit
    ''' realtime_start and realtime_end and the latest revisions are asked for. Any other date is
    ''' sent as both realtime_start and realtime_end in yyyy-MM-dd form. SaveRealtime sets it from
    ''' the browser; ReadObjectAttributesCore uses it for ids without an "@" suffix, and
    ''' CacheCategoryInfo uses it for browsing requests.
    ''' </summary>
    Public defaultRealtime As Date = #12/31/9999#
    Public seriesSearchText As String = Nothing
    ''' <summary>
    ''' Stays -1 until SaveStartupCategory records a category, and is handed to each
    ''' CategoryBrowserControl created by SearchByBrowser. CacheCategoryInfo maps any negative id to
    ''' the root category 500000000.
    ''' </summary>
    Private browserStartupCategory As Integer = -1

    ''' <summary>
    ''' Creates the reader and the parser bound to it; no request is sent until a read, search or
    ''' browser call arrives. The user argument becomes the API key and server becomes the host part
    ''' of the URLs.
    ''' </summary>
    Public Sub New(ByVal defaultDb As String, ByVal server As String, ByVal user As String, ByVal password As String)
        serverUrl = server
        apiKey = user
        tokenizer = New EViewsEdx.JsonReader
        parser = New FredParser(tokenizer)
    End Sub

    ''' <summary>
    ''' Drops the parser, detaches and drops the reader, then forces a garbage collection. After
    ''' this, any method that sends a request or reads the parser fails, since both fields are
    ''' Nothing.
    ''' </summary>
    Public Sub Close() Implements EViewsEdx.IDatabase.Close
        parser = Nothing

        tokenizer.Detach()
        tokenizer = Nothing
        GC.Collect()
    End Sub

    Public Function GetAttributes() As Object Implements EViewsEdx.IDatabase.GetAttributes
        Return Nothing
    End Function

    ''' <summary>Return a list of attributes that an object list supports</summary>
    ''' <param name="attributeList">Return the list of supported attributes,
    ''' delimited by <c>delim</c> parameter</param>
    ''' <param name="delim">The delimiter used to separate attributes</param>
    ''' <param name="scanForCustom">Flag returned to the caller; if set, EViews
    ''' will scan the object definitions in the database for custom attributes.</param>
    Public Sub ListObjectAttributes(ByRef attributeList As String, ByVal delim As String,
                                    ByRef scanForCustom As Boolean) Implements EViewsEdx.IDatabase.ListObjectAttributes
        ' no special attributes to list
    End Sub

    ''' <summary>
    ''' Sends a GET request and reports through status the HTTP code the server answered with. The
    ''' result is True only for a status below 400 whose body was read in full. Error replies (400
    ''' and above) are read into content as well but give False, so callers can hand that body to
    ''' ReadErrorReply. A success reply that is not JSON while requireJsonContent is True gives
    ''' False without reading content.
    ''' </summary>
    Private Shared Function FetchUrl(url As String,
                                     ByRef content As Byte(),
                                     ByRef status As HttpStatusCode,
                                     Optional requireJsonContent As Boolean = True) As Boolean
        ' issue a request to the specified url and fetch the content of the
        ' response stream... returns true if the request returns a non-error response
        ' and false if the request results in an error
        Dim req = CType(HttpWebRequest.Create(url), HttpWebRequest)
        ' Lets the request answer an authentication challenge, for instance from a proxy, with the
        ' current user's credentials.
        req.UseDefaultCredentials = True

        Dim response As HttpWebResponse = Nothing
        Try
            response = req.GetResponse()
        Catch ex As WebException
            ' HttpWebRequest raises WebException for 4xx and 5xx replies, and its Response still
            ' carries the server's error body. Only when there is no response at all, such as
            ' after a failed connection, does the user see a message box; in that case content and
            ' status keep the values the caller set.
            response = ex.Response
            If response Is Nothing Then
                MsgBox(ex.Message)
                Return False
            End If
        End Try

        ' status is set before the content checks, so callers receive it on every path that got a
        ' response.
        status = response.StatusCode
        Dim responseStream As Stream = response.GetResponseStream()

        ' Taking the left 16 characters accepts types with parameters, so application/json;
        ' charset=utf-8 passes. Error statuses are read whatever their content type.
        If status >= 400 OrElse _
           (Left(response.ContentType, 16) = "application/json" _
           Or requireJsonContent = False) Then

            ' ContentLength is -1 when the server sends no length. A value of 0 makes ReDim
            ' produce an empty array, and the loop then reads nothing.
            Dim totalLength As Integer = response.ContentLength
            If totalLength >= 0 Then
                ' When the server returns a length, use it to allocate the content
                ReDim content(totalLength - 1)
                Dim total As Integer = 0
                Do While total < totalLength
                    Dim read = responseStream.Read(content, total, totalLength - total)
                    ' A stream that ends before the announced length has been read gives False,
                    ' leaving content partly filled.
                    If read = 0 Then response.Close() : Return False
                    total += read
                Loop
            Else
                ' When the server does not return a length value (as when content-encoding is used)
                ' allocate an initial amount of space and expand if required
                totalLength = 4000
                ReDim content(totalLength - 1)
                Dim total As Integer = 0
                Do While total < totalLength
                    Dim read = responseStream.Read(content, total, totalLength - total)
                    If read = 0 Then Exit Do
                    total += read
                    If total = totalLength Then
                        ReDim Preserve content(totalLength * 2 - 1)
                        totalLength *= 2
                    End If
                Loop
                ' Shrinks content to the bytes actually read. With no bytes read, total - 1 is -1
                ' and content becomes an empty array.
                ReDim Preserve content(total - 1)
            End If

            response.Close()
            ' True for statuses below 400; the body of a reply with status 400 or higher has been
            ' read above but yields False.
            Return HttpStatusCode.BadRequest > status

        End If

        ' Reached only for a success status with a non-JSON type while requireJsonContent is True;
        ' content is not touched.
        response.Close()
        Return False
    End Function

    ''' <summary>
    ''' Reads one series with its observations. ReadObjectAttributesCore runs first: it removes any
    ''' "@" vintage suffix from objectId (passed ByRef), works out the realtime date, requests the
    ''' series metadata and lets the parser cache it. Only then is the observations request sent,
    ''' for the stripped id. ReadSeriesFromCache fills attr, vals and ids from the parser state left
    ''' by both replies, so the two requests must stay in this order.
    ''' </summary>
    Public Sub ReadObject(ByVal objectId As String, ByVal destFreqInfo As String, ByRef attr As Object, ByRef vals As Object, ByRef ids As Object) Implements EViewsEdx.IDatabase.ReadObject
        Dim realtime As Date
        ReadObjectAttributesCore(objectId, destFreqInfo, attr, realtime)
        Dim url As String
        ' The sentinel value means no vintage was asked for, so the realtime arguments are left
        ' out; the series id is upper-cased in both branches.
        If realtime = #12/31/9999# Then
            ' if realtime is not specified, take the most recent revisions
            url = "http://" & serverUrl & "/series/observations?series_id=" & _
                       StrConv(objectId, VbStrConv.Uppercase) & _
                       "&file_type=json&api_key=" & apiKey
        Else
            ' A vintage date is sent as both realtime_start and realtime_end, asking for the
            ' observations as they stood on that single day.
            Dim rtText = realtime.ToString("yyyy-MM-dd")
            url = "http://" & serverUrl & "/series/observations?series_id=" & _
                       StrConv(objectId, VbStrConv.Uppercase) & _
                       "&realtime_start=" & rtText & _
                       "&realtime_end=" & rtText & _
                       "&file_type=json&api_key=" & apiKey
        End If

        Dim content As Byte() = Nothing
        Dim status As HttpStatusCode
        If FetchUrl(url, content, status) Then
            tokenizer.AttachToData(content, "")
            ' A success reply that the parser cannot read as an observations reply is reported
            ' with the same generic COM error as an unreadable error reply.
            If Not parser.ReadSeriesObservationsReply() Then
                Throw New System.Runtime.InteropServices.COMException(
                    "unexpected content from server",
                    &H80040845)
            End If
        Else
            ' On failure the error body is attached and ReadErrorReply extracts its message, which
            ' is raised as a COMException. A body the parser cannot read raises the generic
            ' unexpected-content error instead.
            tokenizer.AttachToData(content, "")
            Dim status2 As Integer = HttpStatusCode.InternalServerError
            Dim err As String = Nothing
            If Not parser.ReadErrorReply(status2, err) Then
                Throw New System.Runtime.InteropServices.COMException(
                    "unexpected content from server",
                    &H80040845)
            End If
            Throw New System.Runtime.InteropServices.COMException(
                err,
                &H80040845)
        End If

        ' Runs only when both replies were read, since each failure path above throws.
        parser.ReadSeriesFromCache(attr, vals, ids)
    End Sub

    ''' <summary>
    ''' objectId is ByVal here, so the suffix stripping done by the core routine stays local and the
    ''' caller's id keeps its "@" part.
    ''' </summary>
    Public Sub ReadObjectAttributes(ByVal objectId As String, ByVal destFreqInfo As String, ByRef attr As Object) Implements EViewsEdx.IDatabase.ReadObjectAttributes
        Dim realtime As Date
        ReadObjectAttributesCore(objectId, destFreqInfo, attr, realtime)
    End Sub

    ''' <summary>
    ''' Resolves the vintage for objectId, fetches the /series metadata for it, leaves the parsed
    ''' attributes in the parser, then copies them into attr. objectId is ByRef so that ReadObject
    ''' sees the id without its suffix. realtime returns the chosen date: either the sentinel for
    ''' latest data or a specific day.
    ''' </summary>
    Private Sub ReadObjectAttributesCore(ByRef objectId As String, ByVal destFreqInfo As String, ByRef attr As Object, ByRef realtime As Date)
        ' LastIndexOf means only the text after the final "@" is taken as a vintage; an id with no
        ' "@" falls back to defaultRealtime.
        Dim i As Integer = objectId.LastIndexOf("@")
        realtime = #12/31/9999#
        If i >= 0 Then
            ' a yyyy, yyyyMM or yyyyMMdd element after the "@" selects the vintage
            Dim rtText As String = Trim(Mid(objectId, i + 2))
            ' The length selects the format: four digits give January 1 of that year, and six give
            ' day 1 of that month. Any other text must be exactly yyyyMMdd, or ParseExact throws
            ' FormatException.
            If Len(rtText) = 4 Then
                realtime = Date.ParseExact(rtText, "yyyy", Nothing)
            ElseIf Len(rtText) = 6 Then
                realtime = Date.ParseExact(rtText, "yyyyMM", Nothing)
            Else
                realtime = Date.ParseExact(rtText, "yyyyMMdd", Nothing)
            End If
            ' Left with i keeps the i characters before the "@", so ABC@yyyy becomes ABC.
            objectId = Left(objectId, i)
        Else
            ' Without a suffix the browser-wide setting from SaveRealtime applies, which is the
            ' sentinel unless a day other than today was chosen.
            realtime = defaultRealtime
        End If

        Dim url As String
        If realtime = #12/31/9999# Then
            ' if realtime is not specified, take the most recent revisions
            url = "http://" & serverUrl & "/series?series_id=" & _
                       StrConv(objectId, VbStrConv.Uppercase) & _
                       "&file_type=json&api_key=" & apiKey
        Else
            Dim rtText = realtime.ToString("yyyy-MM-dd")
            url = "http://" & serverUrl & "/series?series_id=" & _
                       StrConv(objectId, VbStrConv.Uppercase) & _
                       "&realtime_start=" & rtText & _
                       "&realtime_end=" & rtText & _
                       "&file_type=json&api_key=" & apiKey
        End If

        Dim content As Byte() = Nothing
        Dim status As HttpStatusCode
        If FetchUrl(url, content, status) Then
            tokenizer.AttachToData(content, "")
            If Not parser.ReadSeriesAttributesReply() Then
                Throw New System.Runtime.InteropServices.COMException(
                    "unexpected content from server",
                    &H80040845)
            End If
        Else
            tokenizer.AttachToData(content, "")
            Dim status2 As Integer = HttpStatusCode.InternalServerError
            Dim err As String = Nothing
            If Not parser.ReadErrorReply(status2, err) Then
                Throw New System.Runtime.InteropServices.COMException(
                    "unexpected content from server",
                    &H80040845)
            End If
            ' The error text decides the COM code. A missing series is raised with an empty
            ' message and a code different from the one used for every other failure here. A
            ' message mentioning api_key is replaced by guidance to adjust the key, and any other
            ' message is passed through.
            If err.Contains("series does not exist") Then
                Throw New System.Runtime.InteropServices.COMException(
                    "",
                    &H800403F5)
            ElseIf err.Contains("api_key") Then
                Throw New System.Runtime.InteropServices.COMException(
                    "invalid or unregistered FRED API key - use View/Preferences from the Database menu to adjust the key value.",
                    &H80040845)
            Else
                Throw New System.Runtime.InteropServices.COMException(
                    err,
                    &H80040845)
            End If
        End If

        ' Copies the attributes just parsed from the /series reply into attr.
        parser.ReadSeriesAttributesFromCache(attr)
    End Sub

    Public Sub ReadObjects(ByVal objectIds As Object, ByVal destFreqInfo As Object, ByRef attr As Object, ByRef vals As Object, ByRef ids As Object) Implements EViewsEdx.IDatabase.ReadObjects
        ' No real support for multiples
    End Sub

    ''' <summary>
    ''' Starts a name search. searchExpression must hold two parts separated by "|" (free text, then
    ''' an exact name), because items(1) is read without a check. The chosen pattern may carry an
    ''' "@" vintage suffix; it is split off here and appended again to each name SearchNext returns,
    ''' so the later ReadObject call receives it.
    ''' </summary>
    Public Sub SearchByAttributes(ByVal searchExpression As String,
                                  ByVal attrNames As String) Implements EViewsEdx.IDatabase.SearchByAttributes
        ' searchExpression holds the search text and the exact name, separated by "|"
        Dim items = searchExpression.Split("|")
        Dim text As String = items(0)
        ' "?" is turned into "*", so either character marks a wildcard pattern, which
        ' CacheCategoryInfo sends as a series_id search.
        text = text.Replace("?", "*")
        Dim exact As String = items(1)
        ' A non-empty exact name wins over the text unless it is just "*". With "|ABC" the search
        ' is for ABC, and with "text|*" it is for text.
        If (Len(exact) > 0) And (exact <> "*") Then
            searchExpression = exact
        Else
            searchExpression = text
        End If

        ' Clears the suffix state left by an earlier search or browser selection, so only this
        ' search decides whether names get a suffix.
        searchSuffix = Nothing
        currentSearchSuffix = 0

        ' Only wildcard patterns containing "@" are split. For "ab*@yyyy", IndexOf gives 3, Mid
        ' from one-based position 4 returns "@yyyy" including its "@", and Left keeps "ab*".
        ' currentSearchSuffix is set to 1, so SearchNext's first call advances the enumerator. A
        ' plain name containing "@" is sent unchanged.
        If searchExpression.Contains("*") And _
           searchExpression.Contains("@") Then
            Dim index As Integer = searchExpression.IndexOf("@")
            ReDim searchSuffix(0)
            searchSuffix(0) = Mid(searchExpression, index + 1)
            currentSearchSuffix = searchSuffix.Count
            searchExpression = Left(searchExpression, index)
        End If

        ' Category 300000000 is the search category. CacheCategoryInfo refetches it on every call
        ' regardless of its cached state, so the parser's child series for it hold this search's
        ' results before the enumerator is taken.
        CacheCategoryInfo(300000000, Nothing, searchExpression, Nothing)
        ' The enumerator is keyed by series name and holds FredSeriesInfo values; SearchNext walks
        ' it.
        searchEnumerator = parser.GetChildSeriesEnumerator(300000000)
    End Sub

    ''' <summary>Advance to next match series for an active search</summary>
    ''' <param name="objectId">Return the name of the next series</param>
    ''' <returns><c>True</c> if search has series, <c>False</c> if searchComplete</returns>
    ''' <remarks>Any search should be complete upon return of <c>False</c> value</remarks>
    Private searchEnumerator As Collections.IDictionaryEnumerator = Nothing
    ''' <summary>
    ''' Vintage suffixes to append to returned names; Nothing means names are returned as the parser
    ''' gives them.
    ''' </summary>
    Private searchSuffix As String() = Nothing
    ''' <summary>
    ''' Index of the next suffix to append. A value equal to searchSuffix.Count means the enumerator
    ''' must advance before another name is produced.
    ''' </summary>
    Private currentSearchSuffix As Integer = 0
    Public Function SearchNext(ByRef objectId As String, ByRef attr As Object) As Boolean Implements EViewsEdx.IDatabase.SearchNext
        ' OrElse skips MoveNext while suffixes remain for the current series, so the enumerator
        ' stays on it. An empty suffix array never blocks advancing, because 0 < 0 is False.
        If (Not (searchSuffix Is Nothing) AndAlso _
            currentSearchSuffix < searchSuffix.Count) OrElse _
           searchEnumerator.MoveNext() Then
            objectId = searchEnumerator.Key

            If searchSuffix IsNot Nothing Then
                If currentSearchSuffix >= searchSuffix.Count Then
                    currentSearchSuffix = 0
                End If
                ' An empty suffix array leaves the name as it is.
                If searchSuffix.Count > 0 Then
                    objectId = objectId + searchSuffix(currentSearchSuffix)
                    currentSearchSuffix = currentSearchSuffix + 1
                End If
            End If

            ' Value is cast to FredSeriesInfo, so the enumerator supplied by the parser must hold
            ' that type.
            Dim info As FredSeriesInfo = searchEnumerator.Value
            ' ReDim on the Object parameter creates a new 5 by 2 array; column 0 holds each
            ' attribute's name and column 1 its value.
            ReDim attr(4, 1)
            attr(0, 0) = "description"
            attr(0, 1) = info.description
            attr(1, 0) = "freq"
            attr(1, 1) = info.freq
            attr(2, 0) = "start"
            attr(2, 1) = info.startText
            attr(3, 0) = "end"
            attr(3, 1) = info.endText
            attr(4, 0) = "last_update"
            attr(4, 1) = info.lastUpdate
            Return True
        Else
            ' SearchByAttributes or PrepareBrowserSelection must run again before the next
            ' SearchNext, because SearchNext dereferences searchEnumerator.
            searchEnumerator = Nothing
            Return False
        End If
    End Function

    ''' <summary>
    ''' Only the enumerator is cleared; searchSuffix and currentSearchSuffix keep their values until
    ''' the next search or selection resets them.
    ''' </summary>
    Public Sub SearchAbort() Implements EViewsEdx.IDatabase.SearchAbort
        searchEnumerator = Nothing
    End Sub

    ''' <summary>
    ''' Gives EViews a CategoryBrowserControl that calls back into this object through
    ''' ICategorySource and opens at the category saved by SaveStartupCategory.
    ''' </summary>
    Public Function SearchByBrowser(ByVal browserArgs As Object,
                                    ByRef attrNames As String) As Object Implements EViewsEdx.IDatabase.SearchByBrowser
        ' return columns showing the series name, description, freq and last update
        attrNames = "name,description,freq,last_update"
        Return New CategoryBrowserControl(Me, browserStartupCategory, True)
    End Function

    ''' <summary>
    ''' Called by the browser once series have been picked. The parser builds an enumerator over the
    ''' chosen ids, and the optional suffix array supplies the vintage suffixes to append.
    ''' </summary>
    Public Sub PrepareBrowserSelection(selectedIds As String(),
                                       Optional suffix As String() = Nothing) Implements CategoryBrowserControl.ICategorySource.PrepareBrowserSelection
        ' save the currently selected ids from the browser component for later use
        searchEnumerator = parser.GetSelectedSeriesEnumerator(selectedIds)
        searchSuffix = suffix
        ' Setting the index to the suffix count rather than 0 makes the first SearchNext call
        ' advance the enumerator before any suffix is used.
        currentSearchSuffix = If(suffix Is Nothing, 0, searchSuffix.Count)
    End Sub

    Public Sub SetAttributes(ByVal attr As Object) Implements EViewsEdx.IDatabase.SetAttributes
        ' no attributes to set - read-only database
    End Sub

    Public Sub WriteObject(ByRef objectId As String, ByVal attr As Object, ByVal vals As Object, ByVal ids As Object, ByVal overwriteMode As EViewsEdx.WriteType) Implements EViewsEdx.IDatabase.WriteObject

    End Sub

    Public Sub WriteObjects(ByRef errors As Object, ByRef objectIds As Object, ByVal attr As Object, ByVal vals As Object, ByVal ids As Object, ByVal overwriteMode As EViewsEdx.WriteType) Implements EViewsEdx.IDatabase.WriteObjects

    End Sub

    Public Sub BeginWrite(ByVal label As String) Implements EViewsEdx.IDatabase.BeginWrite
    End Sub

    Public Sub EndWrite(ByVal reserved As Integer) Implements EViewsEdx.IDatabase.EndWrite

    End Sub

    Public Sub CopyObject(ByVal srcObjectId As String,
                          ByRef destObjectId As String,
                          Optional ByVal overwrite As Boolean = False) Implements EViewsEdx.IDatabase.CopyObject
        ' operation not supported, database is read-only
    End Sub

    Public Sub DeleteObject(ByVal objectId As String) Implements EViewsEdx.IDatabase.DeleteObject
        ' operation not supported, database is read-only
    End Sub

    Public Sub RenameObject(ByVal srcObjectId As String, ByVal destObjectId As String) Implements EViewsEdx.IDatabase.RenameObject
        ' operation not supported, database is read-only
    End Sub

    Public Function GetCommandIds() As Object Implements EViewsEdx.IDatabase.GetCommandIds
        Return Nothing
    End Function

    Public Function DoCommand(ByVal commandId As String, ByVal args As Object) As Object Implements EViewsEdx.IDatabase.DoCommand
        Return Nothing
    End Function

    ''' <summary>
    ''' Remembered so the next browser created by SearchByBrowser opens at this category.
    ''' </summary>
    Public Sub SaveStartupCategory(categoryId As Integer) Implements CategoryBrowserControl.ICategorySource.SaveStartupCategory
        browserStartupCategory = categoryId
    End Sub

    ''' <summary>
    ''' Maps a sort label from the browser to a query fragment ending in "&amp;", so it can be
    ''' placed straight before the file_type/api_key suffix. An unknown label or Nothing yields
    ''' Nothing, which concatenates as an empty string and adds no ordering arguments.
    ''' </summary>
    Private Sub ParseSortOrder(ByRef SortOrderCriteria As String, ByVal sortOrderText As String)
        Select Case sortOrderText
            Case "Description"
                SortOrderCriteria = "order_by=title&sort_order=asc&"
            Case "Most Popular"
                SortOrderCriteria = "order_by=popularity&sort_order=desc&"
            Case "Recently Updated"
                SortOrderCriteria = "order_by=last_updated&sort_order=desc&"
            Case "Earliest Values"
                SortOrderCriteria = "order_by=observation_start&sort_order=asc&"
            Case "Latest Values"
                SortOrderCriteria = "order_by=observation_end&sort_order=desc&"
            Case "Highest Frequency"
                SortOrderCriteria = "order_by=frequency&sort_order=desc&"
            Case "Lowest Frequency"
                SortOrderCriteria = "order_by=frequency&sort_order=asc&"
            Case Else
                SortOrderCriteria = Nothing
        End Select

    End Sub
    ''' <summary>
    ''' Makes sure the parser holds the data for categoryId and returns the id actually used;
    ''' negative ids become the root 500000000. Ids below 100000000 are FRED categories, with 0 at
    ''' the top of the tree. 100000000 lists sources and 100000000 + n is source n; 200000000 lists
    ''' releases and 200000000 + n is release n. 300000000 is the name search, 300000001 the lookup
    ''' by series id, 400000000 the calendar with entries 400000001 to 400000005, and 500000000 the
    ''' root.
    ''' </summary>
    Public Function CacheCategoryInfo(ByVal categoryId As Integer,
                                      ByVal filterTags As String(),
                                      ByVal searchText As String,
                                      ByVal sortOrderText As String) As Integer

        ' A category is fetched unless the parser reports a positive state for it. The two search
        ' ids are fetched again each time because their results depend on searchText. The branch
        ' ends by setting the state to 0.
        Dim state As Integer = parser.GetCategoryState(categoryId)
        If state <= 0 _
           Or categoryId = 300000000 _
           Or categoryId = 300000001 Then

            Dim rootUrl = "http://" & serverUrl
            Dim queryArgs = Nothing
            ' A vintage chosen in the browser adds realtime arguments to each request of this call
            ' except the calendar ones, which build their own URLs.
            If defaultRealtime <> #12/31/9999# Then
                Dim rtText = defaultRealtime.ToString("yyyy-MM-dd")
                queryArgs = "realtime_start=" & rtText & "&realtime_end=" & rtText & "&"
            End If
            ' suffix ends each URL built from it, so each fragment placed before it (filterArgs,
            ' SortOrderCriteria) must end in "&". With a vintage, the realtime arguments follow it
            ' after a "&".
            Dim suffix = "file_type=json&api_key=" & apiKey
            If Len(queryArgs) > 0 Then
                suffix &= "&" & queryArgs
            End If

            Dim filterArgs As String = Nothing
            ' Tag names are escaped in place, which changes the caller's array, and joined with
            ' ";": {"a b","c"} becomes tag_names=a%20b;c&.
            If filterTags IsNot Nothing AndAlso filterTags.Count > 0 Then
                filterArgs = Join(EscapeParameterValues(filterTags), ";")
                filterArgs = "tag_names=" & filterArgs & "&"
            End If

            Dim SortOrderCriteria As String = Nothing
            ParseSortOrder(SortOrderCriteria, sortOrderText)

            ' The remap happens after the state check, so a negative id is looked up under its own
            ' value but fetched and stored as 500000000.
            If categoryId < 0 Then
                categoryId = 500000000
            End If

            ' A FRED category needs three requests: children, related categories and series, each
            ' parsed under categoryId. Its ancestors are then fetched so the parser can trace the
            ' path to the root.
            If categoryId < 100000000 Then
                ' Load children categories and series for this parent
                Dim url As String
                Dim content As Byte() = Nothing
                Dim status As HttpStatusCode
                Dim err As String
                Dim errCode As Integer

                ' Category 0 is registered as Categories with parent -1 before its children are
                ' read; the root branch registers it under 500000000.
                If categoryId = 0 Then
                    parser.AddCategory(categoryId, "Categories", -1)
                End If

                url = rootUrl & "/category/children?category_id=" & categoryId & "&" &
                                 suffix

                content = Nothing
                If FetchUrl(url, content, status) Then
                    tokenizer.AttachToData(content, "")
                    If Not parser.ReadCategoriesReply(categoryId, Nothing) Then
                        Throw New System.Runtime.InteropServices.COMException(
                            "server returned unexpected content",
                           &H80040845)

                    End If
                Else
                    tokenizer.AttachToData(content, "")
                    err = Nothing
                    If Not parser.ReadErrorReply(errCode, err) Then
                        Throw New System.Runtime.InteropServices.COMException(
                            "server returned unexpected content",
                           &H80040845)
                    End If
                    If err.Contains("api_key") Then
                        Throw New System.Runtime.InteropServices.COMException(
                            "invalid or unregistered FRED API key - use View/Preferences from the Database menu to adjust the key value.",
                           &H80040845)
                    Else
                        Throw New System.Runtime.InteropServices.COMException(
                            "unable to fetch child categories: " & err,
                           &H80040845)
                    End If
                End If

                ' Related categories are passed to the same parser call, with the same parent id,
                ' as the children above.
                url = rootUrl & "/category/related?category_id=" & categoryId & "&" &
                                 suffix
                content = Nothing
                If FetchUrl(url, content, status) Then
                    tokenizer.AttachToData(content, "")
                    If Not parser.ReadCategoriesReply(categoryId, Nothing) Then
                        Throw New System.Runtime.InteropServices.COMException(
                            "server returned unexpected content",
                           &H80040845)
                    End If
                Else
                    tokenizer.AttachToData(content, "")
                    err = Nothing
                    If Not parser.ReadErrorReply(errCode, err) Then
                        Throw New System.Runtime.InteropServices.COMException(
                            "server returned unexpected content",
                           &H80040845)
                    End If
                    Throw New System.Runtime.InteropServices.COMException(
                        "unable to fetch related categories: " & err,
                       &H80040845)
                End If

                ' Only the series request takes the tag filter and the sort order; a failure here
                ' raises the child-series message.
                url = rootUrl & "/category/series?category_id=" & categoryId & "&" &
                                 filterArgs & SortOrderCriteria & suffix
                content = Nothing
                If FetchUrl(url, content, status) Then
                    tokenizer.AttachToData(content, "")
                    If Not parser.ReadChildSeriesReply(categoryId) Then
                        Throw New System.Runtime.InteropServices.COMException(
                            "server returned unexpected content",
                           &H80040845)
                    End If
                Else
                    tokenizer.AttachToData(content, "")
                    err = Nothing
                    If Not parser.ReadErrorReply(errCode, err) Then
                        Throw New System.Runtime.InteropServices.COMException(
                            "server returned unexpected content",
                           &H80040845)
                    End If
                    Throw New System.Runtime.InteropServices.COMException(
                        "unable to fetch child series: " & err,
                       &H80040845)
                End If

                ' fetch the categories on the path to the root whose parents are not yet cached
                Dim categoryWalker As Integer = categoryId
                ' Walks upward from categoryId. While the walker is not negative and its parent's
                ' state is below zero, the walker's own /category record is fetched and parsed.
                ' The walk then moves up using the parent the parser reports after that reply, and
                ' stops at the first category whose parent already has a state of zero or more.
                Dim parentWalker As Integer = parser.GetCategoryParent(categoryWalker)
                While categoryWalker >= 0 And _
                      parser.GetCategoryState(parentWalker) < 0
                    url = rootUrl & "/category?category_id=" & categoryWalker & "&" &
                                     suffix
                    content = Nothing
                    If FetchUrl(url, content, status) Then
                        tokenizer.AttachToData(content, "")
                        If Not parser.ReadCategoriesReply(-1, Nothing) Then
                            Throw New System.Runtime.InteropServices.COMException(
                                "server returned unexpected content",
                               &H80040845)
                        End If
                    Else
                        tokenizer.AttachToData(content, "")
                        err = Nothing
                        If Not parser.ReadErrorReply(errCode, err) Then
                            Throw New System.Runtime.InteropServices.COMException(
                                "server returned unexpected content",
                               &H80040845)
                        End If
                        Throw New System.Runtime.InteropServices.COMException(
                            "unable to fetch child series: " & err,
                           &H80040845)
                    End If
                    ' Both walkers are read again after the reply has been parsed, so each step
                    ' uses the parent the parser knows only now.
                    categoryWalker = parser.GetCategoryParent(categoryWalker)
                    parentWalker = parser.GetCategoryParent(categoryWalker)
                End While
            ElseIf categoryId = 100000000 Then
                ' Special case, the "Sources" category... create these from the 'source list' action
                parser.AddCategory(categoryId, "Sources", -1)
                ' Sources are listed through /sources and parsed under 100000000. Source
                ' categories are handled below as 100000000 plus the source id.
                Dim url = rootUrl & "/sources?" & suffix
                Dim content As Byte() = Nothing
                Dim status As HttpStatusCode
                If FetchUrl(url, content, status) Then
                    tokenizer.AttachToData(content, "")
                    If Not parser.ReadSourcesReply(categoryId, Nothing) Then
                        Throw New System.Runtime.InteropServices.COMException(
                            "server returned unexpected content",
                           &H80040845)
                    End If
                Else
                    tokenizer.AttachToData(content, "")
                    Dim err As String = Nothing
                    Dim errCode As Integer
                    If Not parser.ReadErrorReply(errCode, err) Then
                        Throw New System.Runtime.InteropServices.COMException(
                            "server returned unexpected content",
                           &H80040845)
                    End If
                    Throw New System.Runtime.InteropServices.COMException(
                        "unable to fetch sources: " & err,
                       &H80040845)
                End If
            ElseIf categoryId = 200000000 Then
                ' Special case, the "Releases" category... create these from the 'release list' action
                parser.AddCategory(categoryId, "Releases", -1)
                ' Releases are listed through /releases and parsed under 200000000. Release
                ' categories are 200000000 plus the release id, so release 53 is 200000053.
                Dim url = rootUrl & "/releases?" & suffix
                Dim content As Byte() = Nothing
                Dim status As HttpStatusCode
                If FetchUrl(url, content, status) Then
                    tokenizer.AttachToData(content, "")
                    If Not parser.ReadReleasesReply(categoryId, Nothing) Then
                        Throw New System.Runtime.InteropServices.COMException(
                            "server returned unexpected content",
                           &H80040845)
                    End If
                Else
                    tokenizer.AttachToData(content, "")
                    Dim err As String = Nothing
                    Dim errCode As Integer
                    If Not parser.ReadErrorReply(errCode, err) Then
                        Throw New System.Runtime.InteropServices.COMException(
                            "server returned unexpected content",
                           &H80040845)
                    End If
                    Throw New System.Runtime.InteropServices.COMException(
                        "unable to fetch sources: " & err,
                       &H80040845)
                End If
            ElseIf categoryId < 200000000 Then
                ' Special case, a source category... child categories are releases, not categories
                Dim sourceId As Integer = categoryId - 100000000
                ' For category 100000007, sourceId is 7; the source's releases are read as its
                ' children with ReadReleasesReply.
                Dim url = rootUrl & "/source/releases?source_id=" & sourceId & "&" &
                                 suffix

                Dim content As Byte() = Nothing
                Dim status As HttpStatusCode
                If FetchUrl(url, content, status) Then
                    tokenizer.AttachToData(content, "")
                    If Not parser.ReadReleasesReply(categoryId, Nothing) Then
                        Throw New System.Runtime.InteropServices.COMException(
                            "server returned unexpected content",
                           &H80040845)
                    End If
                Else
                    tokenizer.AttachToData(content, "")
                    Dim err As String = Nothing
                    Dim errCode As Integer
                    If Not parser.ReadErrorReply(errCode, err) Then
                        Throw New System.Runtime.InteropServices.COMException(
                            "server returned unexpected content",
                           &H80040845)
                    End If
                    Throw New System.Runtime.InteropServices.COMException(
                        "unable to fetch sources: " & err,
                       &H80040845)
                End If
            ElseIf categoryId < 300000000 Then
                ' A release... fetch series list and register its parent source if it
                ' hasn't yet been registered
                Dim ReleaseId As Integer = categoryId - 200000000
                ' For category 200000053, ReleaseId is 53; the release's series are read as its
                ' children, with the tag filter and sort order applied.
                Dim url = rootUrl & "/release/series?release_id=" & ReleaseId & "&" &
                                 filterArgs & SortOrderCriteria & suffix
                Dim content As Byte() = Nothing
                Dim status As HttpStatusCode
                If FetchUrl(url, content, status) Then
                    tokenizer.AttachToData(content, "")
                    If Not parser.ReadChildSeriesReply(categoryId) Then
                        Throw New System.Runtime.InteropServices.COMException(
                            "server returned unexpected content",
                           &H80040845)
                    End If
                Else
                    tokenizer.AttachToData(content, "")
                    Dim err As String = Nothing
                    Dim errCode As Integer
                    If Not parser.ReadErrorReply(errCode, err) Then
                        Throw New System.Runtime.InteropServices.COMException(
                            "server returned unexpected content",
                           &H80040845)
                    End If
                    Throw New System.Runtime.InteropServices.COMException(
                        "unable to fetch sources: " & err,
                       &H80040845)
                End If

                ' Determine if the parent "source" exists in the categories cache...
                ' if not then insert it and parent this release to it
                ' (each cached category's parent ID is used to trace back to the root
                ' node to determine the category path for series selection display
                ' purposes)
                Dim sourceCat As Integer = parser.GetCategoryParent(categoryId)
                ' The parent is read after the series reply. PrepareJump sets it to -1 for
                ' releases whose parent is not a single source, which sends them through this
                ' lookup again.
                If sourceCat < 0 Then
                    url = rootUrl & "/release/sources?release_id=" & ReleaseId & "&" &
                                     suffix
                    content = Nothing
                    If FetchUrl(url, content, status) Then
                        tokenizer.AttachToData(content, "")
                        ' The Sources node is registered before the sources are read, so they have
                        ' a parent. The list receives what ReadSourcesReply adds, and its first
                        ' entry is used as the release's parent id.
                        parser.AddCategory(100000000, "Sources", -1)
                        Dim sources As New System.Collections.ArrayList
                        ' a Release can belong to multiple Sources...
                        ' make the first one the category's parent if there is one
                        If Not parser.ReadSourcesReply(100000000, sources) Then
                            Throw New System.Runtime.InteropServices.COMException(
                                "server returned unexpected content",
                               &H80040845)
                        End If
                        ' A release whose reply lists no sources keeps its negative parent.
                        If sources.Count > 0 Then
                            parser.SetCategoryParent(categoryId, CInt(sources(0)))
                        End If
                    Else
                        tokenizer.AttachToData(content, "")
                        Dim err As String = Nothing
                        Dim errCode As Integer
                        If Not parser.ReadErrorReply(errCode, err) Then
                            Throw New System.Runtime.InteropServices.COMException(
                                "server returned unexpected content",
                               &H80040845)
                        End If
                        Throw New System.Runtime.InteropServices.COMException(
                            "unable to fetch child series: " & err,
                           &H80040845)
                    End If
                End If
            ElseIf categoryId = 300000000 Then
                ' Search category: ensure that the root category has been filled in before
                ' adding and filling in the search category
                If parser.GetCategoryState(500000000) < 0 Then
                    ' The root branch only registers fixed children and sends no request, so this
                    ' recursion ends after one level.
                    CacheCategoryInfo(500000000, Nothing, Nothing, Nothing)
                End If
                parser.AddCategory(categoryId, "Search", 500000000)
                Dim searchArgs As String = Nothing
                ' The result size is 50 by default and 1000 for a wildcard pattern other than a
                ' lone "*". "ab*" becomes a series_id search with limit 1000, "*" one with limit
                ' 50, and "consumer prices" a full_text search with limit 50, sent as
                ' consumer%20prices.
                Dim limit As Integer = 50
                If Len(searchText) > 0 Then
                    If searchText.Contains("*") Then
                        searchArgs = "search_type=series_id&search_text=" & _
                                    EscapeParameterValue(searchText) & "&"
                        If searchText <> "*" Then
                            limit = 1000
                        End If
                    Else
                        searchArgs = "search_type=full_text&search_text=" & _
                                    EscapeParameterValue(searchText) & "&"
                    End If
                End If
                ' Old results are dropped before the request, so an empty searchText leaves the
                ' search category with no series and sends no request.
                parser.ClearChildSeries(categoryId)
                If searchArgs IsNot Nothing Then
                    Dim url = rootUrl & "/series/search?" & _
                                        searchArgs & _
                                        "limit=" & limit & "&" & _
                                        filterArgs & SortOrderCriteria & suffix
                    Dim content As Byte() = Nothing
                    Dim status As HttpStatusCode
                    If FetchUrl(url, content, status) Then
                        tokenizer.AttachToData(content, "")
                        If Not parser.ReadChildSeriesReply(categoryId) Then
                            Throw New System.Runtime.InteropServices.COMException(
                                "server returned unexpected content",
                               &H80040845)
                        End If
                    Else
                        tokenizer.AttachToData(content, "")
                        Dim err As String = Nothing
                        Dim errCode As Integer
                        If Not parser.ReadErrorReply(errCode, err) Then
                            Throw New System.Runtime.InteropServices.COMException(
                                "server returned unexpected content",
                               &H80040845)
                        End If
                        Throw New System.Runtime.InteropServices.COMException(
                            "unable to fetch series: " & err,
                           &H80040845)
                    End If
                End If
            ElseIf categoryId = 300000001 Then
                ' Category for "Add Series by Id" - this is like Search except one series is expected
                parser.AddCategory(categoryId, "SeriesSearch", -1)
                Dim searchArgs As String
                ' Always a series_id search on searchText, sent without a limit argument.
                searchArgs = "search_type=series_id&search_text=" & _
                            EscapeParameterValue(searchText) & "&"
                Dim url = rootUrl & "/series/search?" & _
                                    searchArgs & filterArgs & SortOrderCriteria & suffix
                parser.ClearChildSeries(categoryId)
                Dim content As Byte() = Nothing
                Dim status As HttpStatusCode
                If FetchUrl(url, content, status) Then
                    tokenizer.AttachToData(content, "")
                    If Not parser.ReadChildSeriesReply(categoryId) Then
                        Throw New System.Runtime.InteropServices.COMException(
                            "server returned unexpected content",
                           &H80040845)
                    End If
                Else
                    tokenizer.AttachToData(content, "")
                    Dim err As String = Nothing
                    Dim errCode As Integer
                    If Not parser.ReadErrorReply(errCode, err) Then
                        Throw New System.Runtime.InteropServices.COMException(
                            "server returned unexpected content",
                           &H80040845)
                    End If
                    Throw New System.Runtime.InteropServices.COMException(
                        "unable to fetch series: " & err,
                       &H80040845)
                End If
            ElseIf categoryId = 400000000 Then
                ' The calendar and its five entries are fixed nodes; ids 400000001 to 400000005
                ' are turned into date ranges in the next branch.
                parser.AddCategory(categoryId, "Calendar", -1)
                parser.AddCategory(400000001, "Tomorrow", categoryId)
                parser.AddCategory(400000002, "Today", categoryId)
                parser.AddCategory(400000003, "Yesterday", categoryId)
                parser.AddCategory(400000004, "Last 7 Days", categoryId)
                parser.AddCategory(400000005, "Next 7 Days", categoryId)
            ElseIf categoryId < 500000000 Then
                ' the calendar selections: fetch the release dates that fall
                ' in the selected range

                ' get "now":
                Dim currentTime As Date = Now

                ' compute start and end dates based on the calendar entry:
                Dim startDate As Date
                Dim endDate As Date
                ' The entry number picks a range of whole days around Now. Last 7 Days spans today
                ' and the six days before, and Next 7 Days spans tomorrow and the six days after.
                ' The single-day entries use the same day for start and end.
                Select Case categoryId - 400000000
                    Case 1 ' Tomorrow
                        startDate = currentTime.AddDays(1)
                        endDate = startDate
                    Case 2 ' Today
                        startDate = currentTime
                        endDate = startDate
                    Case 3 ' Yesterday
                        startDate = currentTime.AddDays(-1)
                        endDate = startDate
                    Case 4 ' Last 7 Days
                        endDate = currentTime
                        startDate = endDate.AddDays(-6)
                    Case 5 ' Next 7 Days
                        startDate = currentTime.AddDays(1)
                        endDate = startDate.AddDays(6)
                End Select

                Dim interval As New System.TimeSpan(366, 0, 0, 0)

                Dim nowPlusInterval As Date
                nowPlusInterval = currentTime.Add(interval)

                ' create realtime_end date from nowplusInterval
                Dim rtText As String
                rtText = nowPlusInterval.ToString("yyyy-MM-dd")

                ' The range is sent as realtime_start and realtime_end, with the newest release
                ' date first and up to 1000 entries, including release dates with no data. The
                ' browser's vintage setting is not applied here.
                Dim releasesUrl As String = "http://" & serverUrl & _
                                        "/releases/dates?" & _
                                        "order_by=release_date" & _
                                        "&" & "sort_order=desc" & _
                                        "&" & "realtime_start=" & startDate.ToString("yyyy-MM-dd") & _
                                        "&" & "realtime_end=" & endDate.ToString("yyyy-MM-dd") & _
                                        "&" & "limit=1000" & _
                                        "&" & "include_release_dates_with_no_data=true" & _
                                        "&" & "file_type=json" & _
                                        "&" & "api_key=" & apiKey


                Dim releasesUrlContent As Byte() = Nothing
                Dim releasesUrlReponseStatus As HttpStatusCode

                If FetchUrl(releasesUrl, releasesUrlContent, releasesUrlReponseStatus) Then
                    tokenizer.AttachToData(releasesUrlContent, "")
                    If Not parser.ReadReleasesDatesReply(categoryId, Nothing) Then
                        Throw New System.Runtime.InteropServices.COMException(
                            "server returned unexpected content",
                           &H80040845)
                    End If
                Else
                    ' Unlike the other branches, a failed reply here is not parsed for a server
                    ' message.
                    Throw New System.Runtime.InteropServices.COMException(
                        "unable to fetch release update information from server",
                       &H80040845)
                End If
            ElseIf categoryId = 500000000 Then
                ' FRED specific - write members of the root category
                parser.AddCategory(categoryId, "FRED", -1)
                ' Registers the five top-level nodes under the root; each is filled in by its own
                ' branch when first opened.
                parser.AddCategory(300000000, "All Series Search", categoryId)
                parser.AddCategory(400000000, "Calendar", categoryId)
                parser.AddCategory(0, "Categories", categoryId)
                parser.AddCategory(100000000, "Sources", categoryId)
                parser.AddCategory(200000000, "Releases", categoryId)
            End If
            ' The state is stored under the id after any remapping and is set to 0 for each kind
            ' of category.
            parser.SetCategoryState(categoryId, 0)
        End If
        ' Returned so callers such as GetCategoryInfo query the parser with the id that was
        ' filled, for example 500000000 for -1.
        Return categoryId
    End Function

    Public Function GetCategoryInfo(ByVal categoryId As Integer,
                                    ByVal filterTags As String(),
                                    ByVal searchText As String,
                                    ByVal sortOrderText As String,
                                    ByRef parentId As Integer,
                                    ByRef description As String,
                                    ByRef categoryPath As String,
                                    ByRef childIds As Integer(),
                                    ByRef childDescriptions As String(),
                                    ByRef childSeriesNames As String(),
                                    ByRef childSeriesDescriptions As String()) As Integer Implements CategoryBrowserControl.ICategorySource.GetCategoryInfo

        ' Fills the cache first, then reads the node and its children back. The returned id
        ' differs from the argument when the argument was negative.
        categoryId = CacheCategoryInfo(categoryId, filterTags, searchText, sortOrderText)
        parser.GetCategoryInfo(categoryId, parentId, description, categoryPath,
                               childIds, childDescriptions,
                               childSeriesNames, childSeriesDescriptions)
        Return categoryId
    End Function

    Public Function GetSeriesUpdateInfo(ByVal seriesId As String,
                                        ByRef updates As String()) As Boolean Implements CategoryBrowserControl.ICategorySource.GetSeriesUpdateInfo
        Dim rootUrl = "http://" & serverUrl
        ' Vintage dates for the upper-cased id are requested newest first, and the parser writes
        ' them into updates.
        Dim url = rootUrl & "/series/vintagedates?series_id=" & _
                 StrConv(seriesId, VbStrConv.Uppercase) & _
                 "&sort_order=desc" & _
                 "&file_type=json&api_key=" & apiKey
        Dim content As Byte() = Nothing
        Dim status As HttpStatusCode
        If FetchUrl(url, content, status) Then
            tokenizer.AttachToData(content, "")
            If Not parser.ReadSeriesVintagesReply(updates) Then
                Throw New System.Runtime.InteropServices.COMException(
                    "server returned unexpected content",
                   &H80040845)
            End If
        Else
            Throw New System.Runtime.InteropServices.COMException(
                "unable to fetch series update information from server",
               &H80040845)
        End If

        Return True
    End Function

    Public Function GetCategoryUpdateInfo(ByVal categoryId As Integer,
                                          ByRef updates As String()) As Boolean Implements CategoryBrowserControl.ICategorySource.GetCategoryUpdateInfo
        ' Covers 200000000 through 299999999; any other id returns False and leaves updates
        ' unchanged.
        If categoryId >= 200000000 And categoryId < 300000000 Then
            ' for Release categories, fetch the release dates

            ' operation setup
            Dim releaseId As Integer = categoryId - 200000000

            ' get "now":
            Dim currentTime As Date = Now

            ' compute the end date as 366 days after "now"
            Dim interval As New System.TimeSpan(366, 0, 0, 0)
            Dim nowPlusInterval As Date
            nowPlusInterval = currentTime.Add(interval)

            ' create realtime_end date from nowplusInterval
            Dim realtimeEnd As String
            realtimeEnd = nowPlusInterval.ToString("yyyy-MM-dd")

            ' Asks for dates from a fixed early realtime_start up to 366 days after now, newest
            ' first, so release dates in the future come first in updates.
            Dim releasesUrl As String = "http://" & serverUrl & _
                                        "/release/dates?" & _
                                            "release_id=" & releaseId & _
                                        "&" & "sort_order=desc" & _
                                        "&" & "realtime_start=1900-01-01" & _
                                        "&" & "realtime_end=" & realtimeEnd & _
                                        "&" & "limit=1000" & _
                                        "&" & "include_release_dates_with_no_data=true" & _
                                        "&" & "file_type=json" & _
                                        "&" & "api_key=" & apiKey

            Dim releasesUrlContent As Byte() = Nothing
            Dim releasesUrlReponseStatus As HttpStatusCode

            If FetchUrl(releasesUrl, releasesUrlContent, releasesUrlReponseStatus) Then
                tokenizer.AttachToData(releasesUrlContent, "")
                If Not parser.ReadReleaseDatesReply(updates) Then
                    Throw New System.Runtime.InteropServices.COMException(
                    "server returned unexpected content",
                   &H80040845)
                End If
            Else
                Throw New System.Runtime.InteropServices.COMException(
                "unable to fetch release update information from server",
               &H80040845)
            End If

            ' Find the idx of the first element in the updates array whose value is
            ' not in the future, or the end of the array if no such element exists,
            ' and drop the future values before it except the nearest one
            Dim idx As Integer = 0
            ' updates is in descending order, so the loop stops at the first date not after now;
            ' idx equals the count when every date is in the future.
            For idx = 0 To updates.Count - 1
                If CDate(updates(idx)) <= currentTime Then
                    Exit For
                End If
            Next
            ' Keeps one future date, the nearest, ahead of the past ones. For F3, F2, F1, P1, P2
            ' (F future, P past), idx is 3: elements from position 2 are shifted down by 2 and the
            ' array is cut to F1, P1, P2. With idx 0 or 1 nothing changes, and when all dates are
            ' in the future only the last, nearest one remains.
            Dim firstOfDupSet As Integer = 1
            If idx > firstOfDupSet Then
                For ii = idx - firstOfDupSet To updates.Count - 1
                    updates(ii - (idx - firstOfDupSet)) = updates(ii)
                Next
                ReDim Preserve updates(updates.Count - (idx - firstOfDupSet) - 1)
            End If

            Return True
        Else
            Return False
        End If
    End Function

    Public Function GetSeriesCategories(ByVal seriesid As String,
                                        ByRef categoryIds As System.Collections.ArrayList) As Boolean Implements CategoryBrowserControl.ICategorySource.GetSeriesCategories
        Dim rootUrl = "http://" & serverUrl
        ' The series id goes into the URL as given, without the upper-casing used by the
        ' observations and vintage requests.
        Dim url = rootUrl & "/series/categories?series_id=" & seriesid & "&" & _
                 "file_type=json&api_key=" & apiKey

        Dim content As Byte() = Nothing
        Dim status As HttpStatusCode
        If FetchUrl(url, content, status) Then
            tokenizer.AttachToData(content, "")
            ' The list is created or emptied before parsing, so it holds only the ids from this
            ' reply.
            If categoryIds Is Nothing Then
                categoryIds = New System.Collections.ArrayList
            Else
                categoryIds.Clear()
            End If
            If Not parser.ReadCategoriesReply(-1, categoryIds) Then
                Throw New System.Runtime.InteropServices.COMException(
                    "server returned unexpected content",
                   &H80040845)
            End If
        Else
            Throw New System.Runtime.InteropServices.COMException(
                "unable to fetch series category information from server",
               &H80040845)
        End If

        Return True
    End Function

    Public Function GetSeriesRelease(seriesid As String,
                                     ByRef releaseId As Integer) As Boolean Implements CategoryBrowserControl.ICategorySource.GetSeriesRelease

        Dim rootUrl = "http://" & serverUrl
        Dim url = rootUrl & "/series/release?series_id=" & seriesid & "&" & _
                 "file_type=json&api_key=" & apiKey

        Dim content As Byte() = Nothing
        Dim status As HttpStatusCode
        ' releaseId stays -1 when the reply lists no release.
        releaseId = -1
        If FetchUrl(url, content, status) Then
            tokenizer.AttachToData(content, "")
            Dim releases As New System.Collections.ArrayList
            If Not parser.ReadReleasesReply(-1, releases) Then
                Throw New System.Runtime.InteropServices.COMException(
                    "server returned unexpected content",
                   &H80040845)
            End If
            If releases.Count > 0 Then
                ' The first release the parser adds to the list is taken.
                releaseId = releases(0)
            End If
        Else
            Throw New System.Runtime.InteropServices.COMException(
                "unable to fetch series category information from server",
               &H80040845)
        End If

        Return True
    End Function

    Public Sub DownloadCategoryContent(ByVal id As Integer) Implements CategoryBrowserControl.ICategorySource.DownloadCategoryContent
    End Sub

    Public Sub SaveRealtime(realtime As DateTime) Implements CategoryBrowserControl.ICategorySource.SaveRealtime
        ' Today's date is stored as the sentinel, so browsing at today asks for the latest
        ' revisions rather than a fixed vintage. The comparison is exact, so a value with a time
        ' of day other than midnight is kept as a vintage.
        If realtime <> Today Then
            defaultRealtime = realtime
        Else
            defaultRealtime = #12/31/9999#
        End If
    End Sub

    Public Sub SaveSearchText(searchText As String) Implements CategoryBrowserControl.ICategorySource.SaveSearchText
        ' Surrounding blanks are removed before the text is kept.
        seriesSearchText = Trim(searchText)
    End Sub

    Public Function GetCategoryDescription(ByVal categoryId As Integer,
                                           ByRef parentId As Integer) As String Implements CategoryBrowserControl.ICategorySource.GetCategoryDescription
        ' Answers from the parser cache only; no request is sent.
        Return parser.GetCategoryDescription(categoryId, parentId)
    End Function

    Public Function GetCategoryLink(ByVal categoryId As Integer) As String Implements CategoryBrowserControl.ICategorySource.GetCategoryLink
        ' A cached link is returned as is. Only release categories strictly between 200000000 and
        ' 300000000 that have no link trigger a /release request, after which the parser cache is
        ' asked again.
        Dim link As String = parser.GetCategoryLink(categoryId)
        If Len(link) = 0 AndAlso _
           (categoryId > 200000000 And categoryId < 300000000) Then

            ' Special case - if we're asked for a category link and it falls into the
            ' release category range, then probe for it now
            Dim releaseId As Integer = categoryId - 200000000
            Dim url = "http://" & serverUrl & "/release?" & _
                      "release_id=" & releaseId & "&" & _
                      "file_type=json&api_key=" & apiKey
            Dim content As Byte() = Nothing
            Dim status As HttpStatusCode
            Dim linkCategoryId As Integer = -1
            If FetchUrl(url, content, status) Then
                tokenizer.AttachToData(content, "")
                Dim releases As New System.Collections.ArrayList
                If Not parser.ReadReleasesReply(-1, releases) Then
                    Throw New System.Runtime.InteropServices.COMException(
                        "server returned unexpected content",
                       &H80040845)
                End If
                If releases.Count > 0 Then
                    linkCategoryId = releases(0)
                End If
            Else
                Throw New System.Runtime.InteropServices.COMException(
                    "unable to fetch series category information from server",
                   &H80040845)
            End If

            ' retrieve the category link now available after the releases reply is parsed
            If linkCategoryId >= 0 Then
                ' linkCategoryId only records whether the reply listed a release; the link itself
                ' is read again for categoryId, which the parser has now filled.
                link = parser.GetCategoryLink(categoryId)
            End If
        End If
        Return link
    End Function

    ''' <summary>
    ''' Percent-encodes a query value with Uri.EscapeDataString, then turns any apostrophe still
    ''' present into the %27 escape built by Uri.HexEscape. Nothing is returned unchanged.
    ''' </summary>
    Private Function EscapeParameterValue(val As String) As String
        If val IsNot Nothing Then
            val = Uri.EscapeDataString(val)
            val = Replace(val, "'", Uri.HexEscape(CType("'", Char)))
        End If
        Return val
    End Function

    ''' <summary>
    ''' Escapes the array in place and returns that same array, so the caller's tag list holds the
    ''' escaped values afterwards.
    ''' </summary>
    Private Function EscapeParameterValues(vals As String()) As String()
        If vals IsNot Nothing Then
            For ii = 0 To vals.Count - 1
                vals(ii) = EscapeParameterValue(vals(ii))
            Next
        End If
        Return vals
    End Function

    ''' <summary>
    ''' Fetches the tags of a series in pages of 1000, in tag group order, adding them to tagIds
    ''' through ReadTagsReply. offset grows by 1000 per page: if the values reported in errcode are
    ''' 1000, 1000 and 300, the pages at offsets 0, 1000 and 2000 are fetched. A value of exactly
    ''' 1000 on the last full page costs one more request at the next offset.
    ''' </summary>
    Public Function GetSeriesTags(ByVal seriesId As String,
                                  ByRef tagIds As System.Collections.ArrayList) As Boolean Implements CategoryBrowserControl.ICategorySource.GetSeriesTags
        Dim rootUrl = "http://" & serverUrl
        Dim limit As Integer = 1000
        Dim suffix = "&limit=" & limit & "&order_by=group_id&sort_order=asc&file_type=json&api_key=" & apiKey
        Dim url = rootUrl & "/series/tags?series_id=" & seriesId & suffix
        Dim content As Byte() = Nothing
        Dim status As HttpStatusCode
        Dim errcode As Integer
        Dim offset As Integer = 0
        Do
            ' Reset before each page so the stop test uses only this page's value.
            errcode = 0
            If FetchUrl(url & "&offset=" & offset, content, status) Then
                tokenizer.AttachToData(content, "")
                If Not parser.ReadTagsReply(errcode, tagIds) Then
                    Throw New System.Runtime.InteropServices.COMException(
                        "server returned unexpected content",
                               &H80040845)
                End If
            Else
                Throw New System.Runtime.InteropServices.COMException(
                    "unable to fetch tag information from server",
                           &H80040845)
            End If

            ' stop when a reply holds fewer than limit tags; otherwise fetch the next page
            If errcode < limit Then
                Exit Do
            End If
            offset += limit
        Loop
        Return True
    End Function

    Public Function GetCategoryTags(ByVal categoryId As Integer,
                                    ByVal activeTags As String(),
                                    ByRef tagIds As System.Collections.ArrayList) As Boolean Implements CategoryBrowserControl.ICategorySource.GetCategoryTags
        Dim rootUrl = "http://" & serverUrl
        Dim limit As Integer = 1000
        Dim suffix As String
        Dim url As String
        ' Regular categories use /category/tags, or /category/related_tags with the active tags as
        ' an escaped, ;-joined tag_names value when any tags are active.
        If categoryId < 100000000 Then
            If (activeTags Is Nothing) OrElse activeTags.Count = 0 Then
                suffix = "&limit=" & limit & "&order_by=group_id&sort_order=asc&file_type=json&api_key=" & apiKey
                url = rootUrl & "/category/tags?category_id=" & categoryId & suffix
            Else
                Dim tagList As String = Join(EscapeParameterValues(activeTags), ";")
                suffix = "&limit=" & limit & "&order_by=group_id&sort_order=asc&file_type=json&api_key=" & apiKey
                url = rootUrl & "/category/related_tags?category_id=" & categoryId & _
                                "&tag_names=" & tagList & _
                                suffix
            End If
        ElseIf categoryId > 200000000 And categoryId < 300000000 Then
            ' A release category's tags come from /release/tags with the release id; active tags,
            ' when there are any, are added as an escaped, ;-joined tag_names value.
            Dim releaseId As Integer = categoryId - 200000000
            If (activeTags Is Nothing) OrElse activeTags.Count = 0 Then
                suffix = "&limit=" & limit & "&order_by=group_id&sort_order=asc&file_type=json&api_key=" & apiKey
                url = rootUrl & "/release/tags?release_id=" & releaseId & suffix
            Else
                Dim tagList As String = Join(EscapeParameterValues(activeTags), ";")
                suffix = "&limit=" & limit & "&order_by=group_id&sort_order=asc&file_type=json&api_key=" & apiKey
                url = rootUrl & "/release/tags?release_id=" & releaseId & _
                                "&tag_names=" & tagList & _
                                suffix
            End If
        Else
            ' Sources, search, calendar, root and the Releases list itself have no tag request
            ' here; False is returned and tagIds is not touched.
            Return False
        End If
        Dim content As Byte() = Nothing
        Dim status As HttpStatusCode
        Dim errcode As Integer
        Dim offset As Integer = 0
        Do
            errcode = 0
            If FetchUrl(url & "&offset=" & offset, content, status) Then
                tokenizer.AttachToData(content, "")
                If Not parser.ReadTagsReply(errcode, tagIds) Then
                    Throw New System.Runtime.InteropServices.COMException(
                        "server returned unexpected content",
                               &H80040845)
                End If
            Else
                Throw New System.Runtime.InteropServices.COMException(
                    "unable to fetch tag information from server",
                           &H80040845)
            End If

            ' stop when a reply holds fewer than limit tags; otherwise fetch the next page
            If errcode < limit Then
                Exit Do
            End If
            offset += limit
        Loop
        Return True
    End Function

    ''' <summary>
    ''' Loads tags into FredParser's shared tag tables, either by name or as a whole group, most
    ''' popular first, in pages of 1000 like GetSeriesTags. tagIds receives the tags when it is
    ''' given. After a group fetch the group is flagged as loaded, so GetTagGroupContents requests
    ''' it only once. The function returns True or throws.
    ''' </summary>
    Public Function CacheTagInfo(ByVal tagNames As String(),
                                 ByVal tagGroupId As String,
                                 Optional ByRef tagIds As System.Collections.ArrayList = Nothing) As Boolean

        ' fetch tag information by tag names or tag group id
        Dim tagArgs As String = Nothing
        ' Names take precedence over the group id; escaped names are joined with ";", so {"x
        ' y","z"} gives tag_names=x%20y;z&.
        If tagNames IsNot Nothing AndAlso tagNames.Count > 0 Then
            tagArgs = Join(EscapeParameterValues(tagNames), ";")
            tagArgs = "tag_names=" & tagArgs & "&"
        Else
            tagArgs = "tag_group_id=" & tagGroupId
        End If
        Dim limit As Integer = 1000
        Dim rootUrl = "http://" & serverUrl
        Dim suffix = tagArgs & _
                     "&limit=" & limit & _
                     "&order_by=popularity&sort_order=desc" & _
                     "&file_type=json&api_key=" & apiKey
        Dim url = rootUrl & "/tags?" & suffix

        ' fetch the tags reply
        Dim content As Byte() = Nothing
        Dim status As HttpStatusCode
        Dim errcode As Integer
        Dim offset As Integer = 0
        Do
            errcode = 0
            If FetchUrl(url & "&offset=" & offset, content, status) Then
                tokenizer.AttachToData(content, "")
                If Not parser.ReadTagsReply(errcode, tagIds) Then
                    Throw New System.Runtime.InteropServices.COMException(
                        "server returned unexpected content",
                       &H80040845)
                End If
            Else
                Throw New System.Runtime.InteropServices.COMException(
                    "unable to fetch tag information from server",
                   &H80040845)
            End If

            ' stop when a reply holds fewer than limit tags; otherwise fetch the next page
            If errcode < limit Then
                Exit Do
            End If
            offset += limit
        Loop

        ' mark the tag group as loaded if this was a tag group fetch
        Dim group As FredTagGroupInfo = FredParser.TagGroupLookup(tagGroupId)
        ' For a fetch by name, tagGroupId is Nothing and the lookup receives Nothing; the flag is
        ' set only when the lookup finds a group.
        If group IsNot Nothing Then
            group.isLoaded = True
        End If
        Return True
    End Function

    Public Function GetTagInfo(ByVal tagId As String) As FredTagInfo
        ' just get the description for a tag id
        Dim tagInfo As FredTagInfo = FredParser.TagLookup(tagId)
        ' Only a tag missing from the shared table costs a request. Afterwards the lookup is
        ' repeated, and it can still give Nothing if the reply did not contain that tag.
        If tagInfo Is Nothing Then
            ' fetch the tag from the server and look it up again
            If Not CacheTagInfo(New String() {tagId}, Nothing, Nothing) Then
                Return Nothing
            End If
            tagInfo = FredParser.TagLookup(tagId)
        End If
        Return tagInfo
    End Function

    ''' <summary>
    ''' Reads the tag group list kept by FredParser; no request is sent.
    ''' </summary>
    Public Function GetTagGroups(ByVal includeInAddList As Boolean) As String()
        ' fetch the list of tag groups
        Return FredParser.GetTagGroups(includeInAddList)
    End Function

    Public Function GetTagGroupInfo(ByVal tagGroupId As String) As FredTagGroupInfo
        ' get the info object for this group
        Return FredParser.TagGroupLookup(tagGroupId)
    End Function

    Public Function GetTagGroupContents(ByVal tagGroupId As String,
                                        ByVal itemLimit As Integer,
                                        ByRef limitExceeded As Boolean,
                                        ByVal requiredItem As String) As String() Implements CategoryBrowserControl.ICategorySource.GetTagGroupContents

        ' fetch the contents of a tag group
        Dim group As FredTagGroupInfo = FredParser.TagGroupLookup(tagGroupId)
        ' A group is fetched from the server once; later calls find isLoaded set by CacheTagInfo
        ' and read the shared table directly.
        If group Is Nothing OrElse Not group.isLoaded Then
            If Not CacheTagInfo(Nothing, tagGroupId, Nothing) Then
                ' unable to fetch tag group info... just return an empty list
                limitExceeded = False
                Return Nothing
            End If
            group = FredParser.TagGroupLookup(tagGroupId)
        End If
        ' itemLimit, limitExceeded and requiredItem are handled entirely by
        ' FredParser.TagGroupContents.
        Return FredParser.TagGroupContents(tagGroupId, itemLimit, limitExceeded, requiredItem)
    End Function

    Public Function GetTagDescription(ByVal tagid As String) As String Implements CategoryBrowserControl.ICategorySource.GetTagDescription
        ' Resolves the tag through GetTagInfo, which may send a request, and returns Nothing for a
        ' tag that cannot be found.
        Dim tagInfo As FredTagInfo = GetTagInfo(tagid)
        If tagInfo Is Nothing Then
            Return Nothing
        End If
        Return tagInfo.description
    End Function

    Public Function GetTagGroupId(ByVal tagid As String) As String Implements CategoryBrowserControl.ICategorySource.GetTagGroupId
        Dim tagInfo As FredTagInfo = GetTagInfo(tagid)
        If tagInfo Is Nothing Then
            Return Nothing
        End If
        ' The tag's parent field serves as its tag group id, as GetTagSiblings also relies on.
        Return tagInfo.parent
    End Function

    Public Function GetTagSiblings(ByVal tagId As String,
                                   ByRef tagGroupId As String,
                                   ByVal itemLimit As Integer,
                                   ByRef limitExceeded As Boolean,
                                   ByVal requiredItem As String) As String() Implements CategoryBrowserControl.ICategorySource.GetTagSiblings
        Dim tagInfo As FredTagInfo = GetTagInfo(tagId)
        If tagInfo Is Nothing Then
            Return Nothing
        End If
        ' The group id is handed back through tagGroupId, and the result is that group's contents.
        tagGroupId = tagInfo.parent
        Return GetTagGroupContents(tagGroupId, itemLimit, limitExceeded, requiredItem)
    End Function

    Public Sub PrepareJump(ByVal categoryId As Integer) Implements CategoryBrowserControl.ICategorySource.PrepareJump
        ' Before the browser jumps to a release category, its parent is kept only if it lies
        ' strictly between 100000000 and 200000000, that is, a single source. A parent such as
        ' 100000000 or 200000000 is reset to -1, so the release branch of CacheCategoryInfo looks
        ' up its source again the next time it runs for that release.
        If categoryId > 200000000 And categoryId < 300000000 Then
            ' Special case, a release category... forget its parent unless it is a source category

            Dim SourceCategory As Integer = parser.GetCategoryParent(categoryId)
            If SourceCategory <= 100000000 Or SourceCategory >= 200000000 Then
                parser.SetCategoryParent(categoryId, -1)
            End If
        End If
    End Sub

    ''' <summary>
    ''' forAddFilter is passed straight to FredParser.GetTagGroups, the same call GetTagGroups
    ''' makes.
    ''' </summary>
    Public Function GetTagGroupIds(ByVal forAddFilter As Boolean) As String() Implements CategoryBrowserControl.ICategorySource.GetTagGroupIds
        ' fetch the list of tag groups for the filter add list
        Return FredParser.GetTagGroups(forAddFilter)
    End Function

    Public Function GetTagGroupLabel(ByVal tagGroupId As String) As String Implements CategoryBrowserControl.ICategorySource.GetTagGroupLabel
        Dim group As FredTagGroupInfo = GetTagGroupInfo(tagGroupId)
        ' Returns the group's description, or Nothing for an unknown group id.
        If group IsNot Nothing Then
            Return group.tagGroupDescription
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Passes the request on to the parser, which holds the child series lists.
    ''' </summary>
    Public Sub FlushChildSeries() Implements CategoryBrowserControl.ICategorySource.FlushChildSeries
        parser.FlushChildSeries()
    End Sub
End Class
