' Exposes the EIA web service to EViews as a read-only EDX database. Each network read builds an
' https query against the server host and downloads the reply with FetchUrl. The bytes are
' attached to the shared JsonReader and decoded by the EiaParser, whose lastObjectType and
' lastErrorMessage decide whether outputs are filled or a COMException is thrown. Searches,
' browser selections and already-loaded categories are answered from data the parser holds rather
' than by new requests. SearchNext walks one enumerator field, which SearchByAttributes or
' PrepareBrowserSelection must set first. Close detaches the tokenizer, so no read may follow it.
Imports EViewsEdx

Imports System.Net
Imports System.IO
Imports System.Runtime.InteropServices

Public Class ServerDatabase
    Implements IDatabase
    Implements CategoryBrowserControl.ICategorySource

    ''' <summary>
    ''' Asked for the API key on every request, so a key changed through the manager's preferences
    ''' applies to later reads of this open database.
    ''' </summary>
    Private manager As ServerDatabaseManager
    ''' <summary>
    ''' The tokenizer holds one reply at a time: every fetch re-attaches new bytes to it, and the
    ''' parser reads from it, so calls must not overlap.
    ''' </summary>
    Private tokenizer As JsonReader
    Private parser As EiaParser
    Private serverUrl As String

    ''' <summary>
    ''' -1 until the browser saves a category; a negative id makes GetCategoryInfo request the root
    ''' category without a category_id.
    ''' </summary>
    Private browserStartupCategory As Integer = -1
    ''' <summary>
    ''' Nothing whenever no search or browser selection is in progress.
    ''' </summary>
    Private searchEnumerator As IDictionaryEnumerator = Nothing

    ' Associates to a given server
    Public Sub New(ByRef mgr As ServerDatabaseManager, ByVal defaultDb As String, ByVal server As String, ByVal user As String, ByVal password As String)
        ' The defaultDb, user and password arguments are not kept; the key is taken from the
        ' manager at request time instead.
        manager = mgr
        serverUrl = server

        tokenizer = New JsonReader()
        parser = New EiaParser(tokenizer)
    End Sub

    Public Sub Close() Implements IDatabase.Close
        parser = Nothing
        tokenizer.Detach()
        tokenizer = Nothing

        GC.Collect()
    End Sub

    Public Function GetAttributes() As Object Implements IDatabase.GetAttributes
        Return Nothing
    End Function

    Public Sub ReadObject(ByVal objectId As String, _
            ByVal destFreqInfo As String, _
            ByRef attr As Object, ByRef vals As Object, ByRef ids As Object) Implements IDatabase.ReadObject

        ' No need to do anything with destFreqInfo in this case
        ' EViews will gracefully convert to whatever it intended ...
        Dim apiKey As String = CStr(manager.GetApiKey())
        ' The id is upper-cased before it goes into the query, so "elec.gen" is requested as
        ' "ELEC.GEN".
        Dim url As String = String.Concat( _
            "https://", serverUrl, "/series/?series_id=", StrConv(objectId, VbStrConv.Uppercase), "&api_key=", apiKey)

        Dim content As Byte() = Nothing
        ' FetchUrl returns True only with content filled, and by default only for a JSON content
        ' type.
        If FetchUrl(url, content) Then
            tokenizer.AttachToData(content, "")
            ' A "series" reply fills the outputs; an error mentioning "invalid series_id" gets an
            ' empty message and its own code; other errors pass the server's message on; anything
            ' else is reported as unexpected.
            If (parser.ReadWebReply()) Then
                If (parser.lastObjectType = "series") Then
                    ' attr, vals and ids all come from the series the parser has just read from
                    ' this reply.
                    parser.FetchSeriesFromCache(attr, vals, ids)
                ElseIf (parser.lastObjectType = "error" And parser.lastErrorMessage.Contains("invalid series_id")) Then
                    Throw New COMException("", -2147220491)
                ElseIf (parser.lastObjectType = "error") Then
                    Throw New COMException(parser.lastErrorMessage, -2147219387)
                Else
                    Throw New COMException("unexpected reply from server", -2147219387)
                End If
            Else
                Throw New COMException("unexpected reply from server", -2147219387)
            End If
        Else
            Throw New COMException("unable to fetch series from server", -2147219387)
        End If
    End Sub

    Public Sub ReadObjectAttributes(ByVal objectId As String, _
            ByVal destFreqInfo As String, _
            ByRef attr As Object) Implements IDatabase.ReadObjectAttributes

        ' We GET the description and freq to send back
        Dim url As String = _
            "https://" & serverUrl & "/series/?series_id=" & StrConv(objectId, VbStrConv.Uppercase) & "&api_key=" & manager.GetApiKey() & "&num=0"

        Dim content As Byte() = Nothing
        If FetchUrl(url, content) Then
            tokenizer.AttachToData(content, "")
            If (parser.ReadWebReply()) Then
                If (parser.lastObjectType = "series") Then
                    Dim idsUnused As Object
                    ' FetchSeriesFromCache needs all three outputs, so values and ids go into
                    ' locals that are then dropped.
                    Dim valsUnused As Object = Nothing
                    idsUnused = Nothing
                    parser.FetchSeriesFromCache(attr, valsUnused, idsUnused)
                ElseIf (parser.lastObjectType = "error" And parser.lastErrorMessage.Contains("invalid series_id")) Then
                    Throw New COMException("", -2147220491)
                ElseIf (parser.lastObjectType = "error") Then
                    Throw New COMException(parser.lastErrorMessage, -2147219387)
                Else
                    Throw New COMException("unexpected reply from server", -2147219387)
                End If
            Else
                Throw New COMException("unexpected reply from server", -2147219387)
            End If
        Else
            Throw New COMException("unable to fetch series information from server", -2147219387)
        End If
    End Sub


    Public Sub ReadObjects(ByVal objectIds As Object, _
            ByVal destFreqInfo As Object, _
            ByRef attr As Object, ByRef vals As Object, ByRef ids As Object) Implements IDatabase.ReadObjects
    End Sub

    Public Sub SearchByAttributes(ByVal searchExpression As String, ByVal attrNames As String) Implements IDatabase.SearchByAttributes
        ' The expression and attribute names are ignored: the search yields every series the
        ' parser has cached, from earlier reads or browsing.
        searchEnumerator = parser.GetCachedSeriesEnumerator()
    End Sub

    Public Function SearchNext(ByRef objectId As String, _
                               ByRef attr As Object) As Boolean Implements IDatabase.SearchNext
        ' Depends on an enumerator set beforehand by SearchByAttributes or
        ' PrepareBrowserSelection.
        If searchEnumerator.MoveNext() Then
            objectId = CStr(searchEnumerator.Key)
            ' DirectCast throws unless each cached value is an EiaSeriesInfo.
            Dim elem As EiaSeriesInfo = DirectCast(searchEnumerator.Value, EiaSeriesInfo)

            ' Bounds 0..4 by 0..1 give five rows, each with the attribute name in column 0 and its
            ' value in column 1.
            attr = New Object(4, 1) {}
            attr(0, 0) = "description": attr(0, 1) = elem.description
            attr(1, 0) = "freq": attr(1, 1) = elem.freq
            attr(2, 0) = "start": attr(2, 1) = elem.startText
            attr(3, 0) = "end": attr(3, 1) = elem.endText
            attr(4, 0) = "last_update": attr(4, 1) = elem.lastUpdate

            Return True
        Else
            ' Cleared at the end so a finished search leaves no enumerator behind for the next
            ' one.
            searchEnumerator = Nothing
            Return False
        End If
    End Function

    Public Sub SearchAbort() Implements IDatabase.SearchAbort
        searchEnumerator = Nothing
    End Sub

    Public Function SearchByBrowser(ByVal browserArgs As Object, ByRef attrNames As String) As Object _
        Implements IDatabase.SearchByBrowser
        ' Ought to use category 0 in the browser control to include top-level series list
        ' if not then top-level series are presented in "0" child category
        attrNames = "name,description,freq,last_update"
        ' The control opens at the saved category, or at the root on first use when the value is
        ' -1, and calls back into this object through ICategorySource.
        Return New CategoryBrowserControl(Me, browserStartupCategory, True)
    End Function

    Public Sub PrepareBrowserSelection(ByVal selectedIds As String()) Implements CategoryBrowserControl.ICategorySource.PrepareBrowserSelection
        ' Replaces the search enumerator, so the host's following SearchNext calls return exactly
        ' the series picked in the browser.
        searchEnumerator = parser.GetSelectedSeriesEnumerator(selectedIds)
    End Sub

    Public Sub SetAttributes(ByVal attr As Object) Implements IDatabase.SetAttributes
    End Sub

    Public Sub ListObjectAttributes(ByRef attributeList As String, ByVal delim As String, ByRef scanForCustom As Boolean) Implements IDatabase.ListObjectAttributes
    End Sub

    Public Sub WriteObject(ByRef objectId As String, ByVal attr As Object, ByVal vals As Object, ByVal ids As Object, ByVal overwriteMode As EViewsEdx.WriteType) Implements IDatabase.WriteObject
    End Sub

    Public Sub WriteObjects(ByRef errors As Object, _
        ByRef objectIds As Object, ByVal attr As Object, ByVal vals As Object, ByVal ids As Object, _
        ByVal overwriteMode As EViewsEdx.WriteType) Implements IDatabase.WriteObjects
    End Sub

    Public Sub BeginWrite(ByVal label As String) Implements IDatabase.BeginWrite
    End Sub

    Public Sub EndWrite(ByVal reserved As Integer) Implements IDatabase.EndWrite
    End Sub

    Public Sub CopyObject(ByVal srcObjectId As String, _
                ByRef destObjectId As String, Optional ByVal overwrite As Boolean = False) Implements IDatabase.CopyObject
    End Sub

    Public Sub DeleteObject(ByVal objectId As String) Implements IDatabase.DeleteObject
    End Sub

    Public Sub RenameObject(ByVal srcObjectId As String, ByVal destObjectId As String) Implements IDatabase.RenameObject
    End Sub

    Public Function GetCommandIds() As Object Implements IDatabase.GetCommandIds
        Return Nothing
    End Function

    Public Function DoCommand(ByVal commandId As String, ByVal args As Object) As Object Implements IDatabase.DoCommand
        Return Nothing
    End Function

    Public Sub SaveStartupCategory(ByVal categoryId As Integer) Implements CategoryBrowserControl.ICategorySource.SaveStartupCategory
        ' Kept only for this object's lifetime; the next SearchByBrowser opens the browser here.
        browserStartupCategory = categoryId
    End Sub

    Public Function GetCategoryInfo(ByVal categoryId As Integer, ByRef parentId As Integer, ByRef description As String, ByRef categoryPath As String, ByRef childIds() As Integer, ByRef childDescriptions() As String, _
        ByRef childSeriesNames() As String, ByRef childSeriesDescriptions() As String) As Integer Implements CategoryBrowserControl.ICategorySource.GetCategoryInfo

        ' The network is used only when the parser reports a state of zero or below for this
        ' category; otherwise its stored data is returned directly.
        If parser.GetCategoryState(categoryId) <= 0 Then
            Dim url As String
            ' A negative id requests the root; after the reply the id becomes
            ' parser.lastCategoryId, so a first call with -1 resolves to the real root id.
            If categoryId >= 0 Then
                url = _
                      "https://" & serverUrl & "/category/?category_id=" & CStr(categoryId) & _
                      "&api_key=" & manager.GetApiKey
            Else
                url = _
                      "https://" & serverUrl & "/category/?api_key=" & manager.GetApiKey
            End If
            Dim content As Byte() = Nothing
            If FetchUrl(url, content) Then
                tokenizer.AttachToData(content, "")
                If parser.ReadWebReply() Then
                    If parser.lastObjectType = "category" Then
                        If categoryId < 0 Then
                            categoryId = parser.lastCategoryId
                        End If
                    ElseIf parser.lastObjectType = "error" Then
                        Throw New COMException(parser.lastErrorMessage, -2147219387)
                    Else
                        Throw New COMException("unexpected reply from server", -2147219387)
                    End If
                Else
                    Throw New COMException("unexpected reply from server", -2147219387)
                End If
            Else
                Throw New COMException("unable to fetch category information from server", -2147219387)
            End If
        End If

        parser.GetCategoryInfo(categoryId, parentId, description, categoryPath, childIds, childDescriptions, childSeriesNames, childSeriesDescriptions)
        ' Returns the resolved id, which differs from the argument only when a negative id was
        ' replaced by the root's id.
        Return categoryId
    End Function

    Public Sub DownloadCategoryContent(ByVal id As Integer) Implements CategoryBrowserControl.ICategorySource.DownloadCategoryContent
        Dim url As String = "https://" & serverUrl & "/bulk/manifest.txt"
        Dim content As Byte() = Nothing

        Dim lastUpdate As Date
        ' The manifest is plain text, so the JSON content-type check is turned off for this fetch.
        If FetchUrl(url, content, False) Then
            tokenizer.AttachToData(content, "")
            Dim urlGroup As String = Nothing
            ' ReadManifest looks up the entry for this category id; when it returns False nothing
            ' is shown.
            If parser.ReadManifest(id, urlGroup, lastUpdate) Then
                Dim finalName As String
                Dim i As Integer = urlGroup.LastIndexOf("/"c)
                finalName = Nothing
                If i >= 0 Then
                    finalName = Mid(urlGroup, i + 2)
                End If

                ' The dialog gets both the keyed URL, with "?&api_key=" appended, and the plain
                ' URL.
                Dim urlGroupAPI As Object = urlGroup & "?&api_key=" & manager.GetApiKey
                Dim diag As New DownloadDialog(CStr(urlGroupAPI), urlGroup, lastUpdate)
                diag.ShowDialog()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns True with content filled; a WebException is shown in a message box and turned into
    ''' False, while other exceptions reach the caller.
    ''' </summary>
    Private Function FetchUrl(ByVal url As String, ByRef content As Byte(), Optional ByVal requireJsonContentType As Boolean = True) As Boolean
        Try

            Dim wr As HttpWebRequest = DirectCast(WebRequest.Create(url), System.Net.HttpWebRequest)

            ' Sends the current Windows credentials with the request.
            wr.UseDefaultCredentials = True
            Using response As WebResponse = wr.GetResponse()
            Dim receiveStream As Stream = response.GetResponseStream()
            Dim headersIn As WebHeaderCollection = response.Headers

            ' Compares only the first 16 characters so a type such as "application/json;
            ' charset=utf-8" is accepted.
            If Left(response.ContentType, 16) = "application/json" Or requireJsonContentType = False Then

                Dim length As Long = response.ContentLength
                ' ContentLength is -1 when the server does not state a length, which sends control
                ' to the growing-buffer path.
                If length >= 0 Then
                    ' Have fixed length of data to collect
                    content = New Byte(CInt(length - 1)) {}
                    Dim offset As Integer = 0
                    While offset < length
                        Dim read As Integer = receiveStream.Read(content, offset, CInt(length - offset))
                        If read = 0 Then
                            Return False
                        End If
                        offset += read
                    End While
                    Return True
                End If

                ' Don't have length of data to collect
                length = 4000
                content = New Byte(CInt(length - 1)) {}
                Dim received As Integer = 0
                While received < length
                    Dim read As Integer = receiveStream.Read(content, received, CInt(length - received))
                    If read = 0 Then
                        Exit While
                    End If
                    received += read
                    If received = length Then
                        ' Double length of buffer
                        ReDim Preserve content(CInt(length * 2 - 1))
                        length = length * 2
                    End If
                End While

                ' Shrink to final size
                ReDim Preserve content(received - 1)
                Return True
            End If
            End Using

        Catch exc As WebException
            MsgBox(exc.Message)
        End Try

        ' Reached after a non-JSON content type or a caught WebException, so callers never see a
        ' partial buffer.
        content = Nothing
        Return False
    End Function


End Class
