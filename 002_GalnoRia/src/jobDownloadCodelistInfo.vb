' Downloads the code list for each dimension in a sorted list and turns each one into (code id,
' English name) pairs, stored in a hashtable keyed by dimension id. DownloadTask builds a request
' URL from each dimension's LocalRepresentation reference and tries the download cache before
' making an HTTP request. Responses fetched over the network are decompressed by hand, added to
' the cache, and passed to CreateCodeListInfoList. That method fills the hashtable shared with the
' caller, and it also sets the dimension's cl element.
Imports System.IO.Compression
Imports System.Net

Public Class jobDownloadCodelistInfo
    Inherits BaseJob

    Private msContentType As String = ""
    Private mThrd As System.Threading.Thread
    ''' <summary>
    ''' Starts as a non-OK value, so it only reads OK after a real successful response.
    ''' </summary>
    Private mStatusCode As HttpStatusCode = HttpStatusCode.MultipleChoices
    Private miWorkUnits As Integer = 1 'estimated
    Private msServerUrl As String

    Private mdimensList As SortedList
    Private mCodeListInfo As New Hashtable
    Private mDataflowId As String

    Sub New(ByRef rCodeListInfo As Hashtable, workUnits As Integer, vsJobTitle As String, vdimensList As SortedList, vServerURL As String,
            Optional vDataflowId As String = "")
        MyBase.New(vsJobTitle)
        mbCancelled = False
        miWorkUnits = workUnits
        mdimensList = vdimensList
        ' The hashtable comes from the caller, so the entries added here are what the caller reads
        ' back.
        mCodeListInfo = rCodeListInfo
        msServerUrl = vServerURL
        mDataflowId = vDataflowId
    End Sub

    Public Overrides Sub DownloadTask(data As Object)
        Dim url As String, dimCdL As DimCodeList, responseString As String, agencyID As String, theId As String, s As String

        RaiseResetProgress(mdimensList.Count)

        dimCdL = Nothing
        agencyID = "SDMX"
        ' agencyID is not reset for each dimension, so a dimension whose Ref has no agencyID
        ' attribute reuses the previous dimension's value.
        For Each objentry As DictionaryEntry In mdimensList
            dimCdL = CType(objentry.Value, DimCodeList)
            theId = dimCdL.id
            Dim cdlid As String
            cdlid = ""
            ' Reads the attributes of every Ref under LocalRepresentation. When several match, the
            ' last id and agencyID seen win. For example, id="CL_X" and agencyID="AG1" give
            ' msServerUrl & "/codelist/AG1/CL_X".
            For Each itm2 In (From itm1 In dimCdL.d.Descendants Where itm1.Name.LocalName = "LocalRepresentation").Descendants.Where(Function(itm3) itm3.Name.LocalName = "Ref").Attributes()
                s = itm2.Name.ToString
                If s.Equals("id") Then
                    cdlid = itm2.Value.ToString
                ElseIf s.Equals("agencyID") Then
                    agencyID = itm2.Value.ToString
                End If
            Next
            url = ""
            ' One server URL takes the id from the dimension's own codelist attribute. One agency
            ' ID uses a path with "/metadata". All others use the agency/id form.
            If msServerUrl.Equals("http://dataservices.imf.org/REST/SDMX_XML.svc") Then
                Dim id As String
                id = Util.myCAttStr(dimCdL.d.Attribute("codelist"))
                url = msServerUrl & "/codelist/" & id
            ElseIf agencyID.Equals("BBK") Then
                url = msServerUrl & "/metadata/codelist/" & agencyID & "/" & cdlid
            Else
                url = msServerUrl & "/codelist/" & agencyID & "/" & cdlid
            End If
            responseString = ""
            Dim contentType As String = ""
            ' On a cache hit the cached text is parsed and progress advances once, with no request
            ' made.
            If DownloadCache.GetContent(url, responseString) Then
                If contentType IsNot Nothing Then contentType = DownloadCache.GetContentType(url)
                CreateCodeListInfoList(responseString, theId, dimCdL)
                RaiseUpdateProgress()
                Continue For
            End If
            Try
                Dim response As HttpWebResponse = Nothing
                Try
                    ' The TLS 1.1 and 1.2 flags are ORed into the existing process-wide setting,
                    ' so protocols already enabled stay on.
                    ServicePointManager.SecurityProtocol = ServicePointManager.SecurityProtocol Or
                                SecurityProtocolType.Tls11 Or SecurityProtocolType.Tls12
                    Dim uri = New Uri(url)
                    RaiseUpdateProgress()
                    RaiseChangeProgressText("Getting codelist " & cdlid & " results...")
                    Dim req = CType(WebRequest.Create(uri), HttpWebRequest)
                    req.AllowAutoRedirect = True
                    req.Method = "GET"
                    req.KeepAlive = False
                    req.Timeout = 30000
                    req.UserAgent = "EViews"
                    req.Accept = "text/html,application/xhtml+xml,application/xml"
                    ' Compression is requested through a raw header rather than automatic
                    ' decompression, so the Select below must decode gzip and deflate itself.
                    req.Headers.Add("Accept-Encoding", "gzip, deflate")
                    response = CType(req.GetResponse(), HttpWebResponse)
                    If response Is Nothing Then
                        msErrorMsg = "Could not get response object"
                        ' Exit Sub ends the whole task, so the remaining dimensions and
                        ' RaiseJobCompleted are skipped. The Finally block still closes the
                        ' response.
                        Exit Sub
                    End If
                    mStatusCode = response.StatusCode
                    If response.StatusCode <> HttpStatusCode.OK Then
                        msErrorMsg = "Response was " & CInt(mStatusCode)
                        Exit Sub
                    End If
                    msContentType = response.ContentType
                    Select Case response.ContentEncoding
                        Case "gzip"
                            Dim GetResponseStream = response.GetResponseStream()
                            Dim gzipStream = New GZipStream(GetResponseStream, CompressionMode.Decompress)
                            Dim sr = New System.IO.StreamReader(gzipStream)
                            responseString = sr.ReadToEnd
                        Case "deflate"
                            Dim GetResponseStream = response.GetResponseStream()
                            Dim deflateStream = New DeflateStream(GetResponseStream, CompressionMode.Decompress)
                            Dim sr = New System.IO.StreamReader(deflateStream)
                            responseString = sr.ReadToEnd
                        Case Else
                            Dim GetResponseStream = response.GetResponseStream()
                            Dim sr = New System.IO.StreamReader(GetResponseStream)
                            responseString = sr.ReadToEnd
                    End Select
                    ' Only network downloads that reach this point are cached, together with their
                    ' content type.
                    DownloadCache.AddFile(url, responseString, response.ContentType)
                Catch wex As WebException
                    If wex.Response IsNot Nothing Then
                        ' An HTTP error carries a response whose status description becomes the
                        ' error text. That response must be closed here because the Finally block
                        ' only sees the local variable.
                        msErrorMsg = CType(wex.Response, HttpWebResponse).StatusDescription
                        wex.Response.Close()
                    Else
                        msErrorMsg = wex.Message
                    End If
                Finally
                    If Not (response Is Nothing) Then
                        response.Close()
                        response = Nothing
                    End If
                End Try
            Catch exThread As Threading.ThreadAbortException
                Debug.Print("thread aborted: " & exThread.Message)
            Catch ex As Exception
                msErrorMsg = ex.Message
            End Try
            ' If the request failed, responseString is still empty, so this dimension gets an
            ' empty list and the loop goes on to the next one.
            CreateCodeListInfoList(responseString, theId, dimCdL)
        Next

        RaiseJobCompleted()
    End Sub

    Public Sub CreateCodeListInfoList(ByRef responseString As String, id As String, ByRef dcl As DimCodeList)
        Dim lstKVCdLsts As New List(Of KeyValuePair(Of String, String))
        If responseString.Length > 0 Then
            ' Accepts both spellings of the container element. Indexing the query gives Nothing
            ' when there is no match, which the check below handles.
            Dim cdlists = From itm2 In (XDocument.Parse(responseString)).Descendants Where itm2.Name.LocalName = "Codelists" Or itm2.Name.LocalName = "CodeLists"
            dcl.cl = cdlists(0)
            If dcl.cl IsNot Nothing Then
                Dim xcodes = From x In dcl.cl.Descendants Where x.Name.LocalName = "Code"
                For Each codeX In xcodes
                    Dim cdid = Util.myCAttStr(codeX.Attribute("id"))
                    ' Falls back to the value attribute when id is missing or empty. Likewise, the
                    ' name falls back to the English Description when there is no English Name.
                    If cdid.Length = 0 Then cdid = Util.myCAttStr(codeX.Attribute("value"))
                    Dim cdname = Util.GetSubName(codeX, cdid, "en", "Name")
                    If cdname.Length = 0 Then cdname = Util.GetSubName(codeX, cdid, "en", "Description")
                    lstKVCdLsts.Add(New KeyValuePair(Of String, String)(cdid, cdname))
                Next
            End If
        End If
        ' Only the first list stored for a dimension id is kept. Later calls with the same id are
        ' ignored. An empty response still stores an empty list.
        If Not mCodeListInfo.ContainsKey(id) Then mCodeListInfo.Add(id, lstKVCdLsts)
    End Sub


    ''' <summary>
    ''' Returns the estimate passed to the constructor, not a count of the requests actually made.
    ''' </summary>
    Public Overrides Function GetWorkUnits() As Integer
        Return miWorkUnits
    End Function

End Class
