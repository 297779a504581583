Imports System.IO.Compression
Imports System.Net

''' <summary>
''' Fills one dimension's constraints and codelist, as jobDownloadCodelistInfo does for a list of
''' dimensions. The URL list holds the content-constraint URL first and the codelist URL second.
''' </summary>
Public Class jobDownloadFiltersInfo
    Inherits BaseJob

    Private miWorkUnits As Integer = 1 'estimated
    Private mdcl As DimCodeList
    Private mUrls As List(Of String)

    ''' <summary>
    ''' rdcl is the caller's object and is filled in place.
    ''' </summary>
    Sub New(ByRef rdcl As DimCodeList, workUnits As Integer, vsJobTitle As String, vUrls As List(Of String))
        MyBase.New(vsJobTitle)
        miWorkUnits = workUnits
        mdcl = rdcl
        mUrls = vUrls
    End Sub

    Public Overrides Sub DownloadTask(data As Object)
        RaiseResetProgress(mUrls.Count)
        Try
            ' A missing constraint is not an error: every code is then offered.
            Dim constraintDoc As String = Download(mUrls(0), "Getting content constraints...")
            msErrorMsg = ""
            If constraintDoc.Length > 0 And Not mbCancelled Then
                ' Only the first CubeRegion is read, and only its KeyValue for this dimension.
                Dim cubeRegion = XDocument.Parse(constraintDoc).Descendants.Where(Function(x) x.Name.LocalName = "CubeRegion").FirstOrDefault
                If cubeRegion IsNot Nothing Then
                    For Each kv In cubeRegion.Descendants.Where(Function(x) x.Name.LocalName = "KeyValue")
                        If Util.myCAttStr(kv.Attribute("id")).Equals(mdcl.id) Then mdcl.constraints = kv
                    Next
                End If
            End If
            If mUrls.Count > 1 And Not mbCancelled Then
                Dim codelistDoc As String = Download(mUrls(1), "Getting codelist...")
                If codelistDoc.Length > 0 Then
                    ' Both spellings of the element name are matched; none leaves cl as Nothing.
                    mdcl.cl = XDocument.Parse(codelistDoc).Descendants.Where(Function(x) x.Name.LocalName = "Codelists" Or x.Name.LocalName = "CodeLists").FirstOrDefault
                ElseIf msErrorMsg.Length = 0 Then
                    msErrorMsg = "Empty codelist response"
                End If
            End If
        Catch exThread As Threading.ThreadAbortException
            Debug.Print("thread aborted: " & exThread.Message)
        Catch ex As Exception
            msErrorMsg = ex.Message
        End Try
        RaiseJobCompleted()
    End Sub

    ''' <summary>
    ''' GET with the request settings of jobDownloadCodelistInfo, through DownloadCache. Returns ""
    ''' with msErrorMsg set on failure.
    ''' </summary>
    Private Function Download(url As String, progressText As String) As String
        Dim responseString As String = ""
        If DownloadCache.GetContent(url, responseString) Then Return responseString
        RaiseUpdateProgress()
        RaiseChangeProgressText(progressText)
        Dim response As HttpWebResponse = Nothing
        Try
            ServicePointManager.SecurityProtocol = ServicePointManager.SecurityProtocol Or
                        SecurityProtocolType.Tls11 Or SecurityProtocolType.Tls12
            Dim req = CType(WebRequest.Create(New Uri(url)), HttpWebRequest)
            req.AllowAutoRedirect = True
            req.Method = "GET"
            req.KeepAlive = False
            req.Timeout = 30000
            req.UserAgent = "EViews"
            req.Accept = "text/html,application/xhtml+xml,application/xml"
            req.Headers.Add("Accept-Encoding", "gzip, deflate")
            response = CType(req.GetResponse(), HttpWebResponse)
            If response.StatusCode <> HttpStatusCode.OK Then
                msErrorMsg = "Response was " & CInt(response.StatusCode)
                Return ""
            End If
            Dim stream As IO.Stream = response.GetResponseStream()
            Select Case response.ContentEncoding
                Case "gzip"
                    stream = New GZipStream(stream, CompressionMode.Decompress)
                Case "deflate"
                    stream = New DeflateStream(stream, CompressionMode.Decompress)
            End Select
            responseString = New IO.StreamReader(stream).ReadToEnd
            DownloadCache.AddFile(url, responseString, response.ContentType)
        Catch wex As WebException
            If wex.Response IsNot Nothing Then
                msErrorMsg = CType(wex.Response, HttpWebResponse).StatusDescription
                wex.Response.Close()
            Else
                msErrorMsg = wex.Message
            End If
        Finally
            If response IsNot Nothing Then response.Close()
        End Try
        Return responseString
    End Function

    Public Overrides Function GetWorkUnits() As Integer
        Return miWorkUnits
    End Function

End Class
