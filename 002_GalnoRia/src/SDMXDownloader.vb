' Downloads SDMX resources over HTTP with a file cache in front of them. DownloadContent returns
' text, and DownloadFile returns the path of a gzip file on disk. Both first ask FileStorageCache
' for a hit keyed by agency, resource type and URL, and call Download only on a miss. Download
' sends a GET request and returns the open response. DownloadContent then decodes the body through
' GetContent and stores the text, while DownloadFile streams the body to the cache path itself.
' Download throws on failure, and each caller turns that failure into an empty result.
Imports System.Net
Imports System.IO
Imports System.IO.Compression
Imports System.Threading
Imports System.Threading.Tasks

Public Class SDMXDownloader
  ''' <summary>
  ''' Applied when a caller passes no DownloadOptions, so every such request shares these settings.
  ''' </summary>
  Private Shared defaultOptions As DownloadOptions = New DownloadOptions() With
                                                    {
                                                      .KeepAlive = False,
                                                      .AllowAutoRedirect = True,
                                                      .UserAgent = "EViews",
                                                      .Accept = "*/*",
                                                      .AcceptEncoding = "gzip, deflate"
                                                    }

  Public Shared Function DownloadContent(url As String, agencyName As String, resourceType As SDMXResourceType, Optional defaultContentType As String = "", Optional downloadOptions As DownloadOptions = Nothing) As String
    Try
      Dim content As String
      ' An empty string from the cache counts as a miss.
      content = FileStorageCache.GetContent(agencyName, resourceType, url)
      If content.Length > 0 Then
        Return content
      End If

      Using response As HttpWebResponse = Download(url, downloadOptions)
        ' GetContent decompresses only for exactly "gzip" or "deflate". Content-Encoding is used
        ' when present; otherwise a media-type Content-Type is read as plain text, so a caller can
        ' pass defaultContentType to force decoding.
        If defaultContentType <> "" Then
          content = GetContent(response.GetResponseStream(), defaultContentType)
        ElseIf response.ContentEncoding <> "" Then
          content = GetContent(response.GetResponseStream(), response.ContentEncoding.ToLowerInvariant())
        Else
          content = GetContent(response.GetResponseStream(), response.ContentType)
        End If
      End Using
      ' Execution reaches this line only after a successful read, so a failed download is never
      ' stored here.
      FileStorageCache.StoreContent(content, agencyName, resourceType, url)
      Return content
    Catch ex As Exception
      ' Any failure collapses to an empty string, including a bad URL, a non-200 status or a
      ' decoding error, so callers test Length instead of catching.
      Return ""
    End Try
  End Function

  Public Shared Function Download(url As String, Optional options As DownloadOptions = Nothing) As HttpWebResponse
    Dim response As HttpWebResponse = Nothing
    Try
      Dim request As HttpWebRequest
      Dim requestUri As New Uri(url)
      ' Adds TLS 1.1 and 1.2 to the process-wide setting and keeps any protocols that are already
      ' enabled.
      System.Net.ServicePointManager.SecurityProtocol = System.Net.ServicePointManager.SecurityProtocol Or SecurityProtocolType.Tls11 Or SecurityProtocolType.Tls12
      Dim settings As DownloadOptions = If(options, defaultOptions)
      request = CType(WebRequest.Create(requestUri), HttpWebRequest)
      request.Method = "GET"
      request.AllowAutoRedirect = settings.AllowAutoRedirect
      request.KeepAlive = settings.KeepAlive
      request.UserAgent = settings.UserAgent
      request.Accept = settings.Accept
      request.Headers.Add("Accept-Encoding", settings.AcceptEncoding)
      response = CType(request.GetResponse(), HttpWebResponse)

      If response Is Nothing Then
        Throw New Exception("Could not get response object")
      End If

      ' Only status 200 is accepted. A 204, for example, closes the response and throws "Response
      ' was 204". Error statuses usually arrive as a WebException instead and are handled below.
      If (response.StatusCode <> HttpStatusCode.OK) Then
        Dim statusCode As Integer = CInt(response.StatusCode)
        response.Close()
        Throw New Exception("Response was " & statusCode)
      End If

      ' The caller owns the open response and must close or dispose it.
      Return response
    Catch exception1 As WebException
      Dim webError As WebException = exception1
      Dim exceptionMsg As String
      If (Not webError.Response Is Nothing) Then
        ' The server's status description is put in front of the message, and the error response
        ' is closed before the error is rethrown as a plain Exception.
        exceptionMsg = CType(webError.Response, HttpWebResponse).StatusDescription & webError.Message
        webError.Response.Close()
      Else
        exceptionMsg = webError.Message
      End If
      Throw New Exception(exceptionMsg)
    End Try
  End Function

  Public Shared Function GetContent(ByRef contentStream As Stream, contentType As String) As String
    ' Matching is exact and case-sensitive, so a value such as "application/xml" or "GZIP" is read
    ' as plain text without decompression.
    Select Case contentType
      Case "gzip"
        Dim responseStream As New GZipStream(contentStream, CompressionMode.Decompress)
        Return New StreamReader(responseStream).ReadToEnd()
      Case "deflate"
        Dim responseStream As DeflateStream = New DeflateStream(contentStream, CompressionMode.Decompress)
        Return New StreamReader(responseStream).ReadToEnd()
      Case Else
        Return New StreamReader(contentStream).ReadToEnd()
    End Select
  End Function

  Public Shared Function DownloadFile(url As String, agencyName As String, resourceType As SDMXResourceType, Optional ByRef errorMessage As String = "", Optional downloadOptions As DownloadOptions = Nothing, Optional ByRef cancellationToken As CancellationToken = Nothing) As String
    ' Downloads file and returns full file path
    Dim filePath As String = FileStorageCache.GetFileName(agencyName, resourceType, url)
    ' A cache hit returns the path without any network access.
    If FileStorageCache.IsFileAvailable(filePath) Then
      Return filePath
    End If
    Try
      Dim response As HttpWebResponse = Download(url, downloadOptions)

      ' Cancellation is checked once after the response arrives and again after each chunk, so it
      ' takes effect at most one read later.
      If (cancellationToken.IsCancellationRequested = True) Then
        response.Close()
        Throw New TaskCanceledException("Task cancelled")
      End If

      Using response
        ' The file is always stored gzip-compressed. A body that is already gzip is copied byte
        ' for byte, and any other body is compressed while it is written.
        Dim responseAlreadyCompressed As Boolean = response.Headers("Content-Encoding") = "gzip"

        Using responseStream = response.GetResponseStream()
          ' VB array bounds are inclusive, so this buffer holds 4097 bytes. The first chunk is
          ' read here so its bytes can be inspected before choosing how to write them.
          Dim buffer As Byte() = New Byte(4096) {}
          Dim length As Integer = responseStream.Read(buffer, 0, buffer.Length)

          ' If response didn't get automatically decompressed it could mean that Response 
          ' Header value was omitted. Check first 2 bytes for gzip signature
          Dim readAsGzip As Boolean = CheckIfGzip(buffer)

          IO.Directory.CreateDirectory(String.Format("{0}\{1}", FileStorageCache.galnoRiaTempFolder, agencyName))
          ' FileMode.Create truncates any stale file at the same path.
          Using outFile As FileStream = New FileStream(filePath, FileMode.Create)
            If responseAlreadyCompressed OrElse readAsGzip Then
              ' If content already gzipped, don't apply gzip again
              outFile.Write(buffer, 0, length)

              Do
                length = responseStream.Read(buffer, 0, buffer.Length)
                If (length > 0) Then
                  outFile.Write(buffer, 0, length)
                End If

                If (cancellationToken.IsCancellationRequested = True) Then
                  Throw New TaskCanceledException("Task cancelled")
                End If
              Loop While length > 0
            Else
              Using fileGzip As GZipStream = New GZipStream(outFile, CompressionMode.Compress)
                fileGzip.Write(buffer, 0, length)

                Do
                  length = responseStream.Read(buffer, 0, buffer.Length)
                  If (length > 0) Then
                    fileGzip.Write(buffer, 0, length)
                  End If


                  If (cancellationToken.IsCancellationRequested = True) Then
                    Throw New TaskCanceledException("Task cancelled")
                  End If
                Loop While length > 0
              End Using
            End If
          End Using
        End Using
      End Using
    Catch ex As OperationCanceledException
      ' Delete partially downloaded file
      If File.Exists(filePath) Then
        File.Delete(filePath)
      End If
      ' TaskCanceledException derives from OperationCanceledException, so cancellation lands here
      ' and is rethrown to the caller instead of being reported through errorMessage.
      Throw ex
    Catch ex As Exception
      ' Any other failure is reported through errorMessage and an empty return value, after the
      ' partial file is removed.
      errorMessage = ex.Message
      ' Delete partially downloaded file
      If File.Exists(filePath) Then
        File.Delete(filePath)
      End If
      Return ""
    End Try

    Return filePath
  End Function

  ''' <summary>
  ''' With the 4097-byte buffer the length test always passes. A body shorter than two bytes leaves
  ''' zeros in the buffer, so it is treated as not gzip.
  ''' </summary>
  Private Shared Function CheckIfGzip(buffer As Byte()) As Boolean
    ' We return true if we detect gzip signature in the first 2 bytes. Otherwise we return false.
    Return buffer.Length >= 2 AndAlso buffer(0) = 31 AndAlso buffer(1) = 139
  End Function
End Class
