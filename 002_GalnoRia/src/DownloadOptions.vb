''' <summary>
''' Plain holder of HTTP request settings: accept headers, user agent, keep-alive and redirect
''' flags.
''' </summary>
Public Class DownloadOptions
    Property Accept As String
    Property UserAgent As String
    Property KeepAlive As Boolean
    Property AllowAutoRedirect As Boolean
    Property AcceptEncoding As String
End Class
