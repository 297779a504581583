' The stand-in web server: one HttpListener on http://127.0.0.1:<port>/ that answers, for each service host the
' plug-ins name, the paths they call. A request arrives as /<original host>/<path>?<query> (see Redirect) and
' goes to the IService that serves that host; each service computes its reply from its files under data/.
Public Interface IService
    ''' <summary>The original host names this service answers for.</summary>
    ReadOnly Property Hosts As String()
    Function Answer(host As String, path As String, query As NameValueCollection) As Reply
End Interface

Public Class Reply
    Public Status As Integer = 200
    Public ContentType As String = "application/json"
    Public Body As Byte()
    Public ContentEncoding As String ' "gzip" for a compressed body, sent as Content-Encoding

    Public Sub New(status As Integer, contentType As String, body As Byte())
        Me.Status = status
        Me.ContentType = contentType
        Me.Body = body
    End Sub

    Public Sub New(status As Integer, contentType As String, text As String)
        Me.New(status, contentType, Encoding.UTF8.GetBytes(text))
    End Sub
End Class

Public Class StubServer
    Public Shared ReadOnly DataFolder As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data")
    Private ReadOnly listener As New HttpListener()
    Private ReadOnly services As New Dictionary(Of String, IService)(StringComparer.OrdinalIgnoreCase)
    Public ReadOnly Port As Integer

    Public Sub New(port As Integer)
        Me.Port = port
        For Each service As IService In AllServices()
            For Each host As String In service.Hosts
                services(host) = service
            Next
        Next
        listener.Prefixes.Add("http://127.0.0.1:" & port & "/")
    End Sub

    Public Shared Function AllServices() As List(Of IService)
        Return GetType(StubServer).Assembly.GetTypes().
            Where(Function(t) GetType(IService).IsAssignableFrom(t) AndAlso t.IsClass AndAlso Not t.IsAbstract).
            Select(Function(t) CType(Activator.CreateInstance(t), IService)).ToList()
    End Function

    Public Sub Start()
        listener.Start()
        Dim worker As New Threading.Thread(AddressOf Serve)
        worker.IsBackground = True
        worker.Start()
    End Sub

    Public Sub [Stop]()
        listener.Close()
    End Sub

    Private Sub Serve()
        Do While listener.IsListening
            Dim context As HttpListenerContext
            Try
                context = listener.GetContext()
            Catch ex As Exception
                Exit Sub
            End Try
            Threading.ThreadPool.QueueUserWorkItem(Sub() Respond(context))
        Loop
    End Sub

    Private Sub Respond(context As HttpListenerContext)
        Dim reply As Reply
        Try
            Dim rawPath As String = context.Request.Url.AbsolutePath
            Dim parts As String() = rawPath.TrimStart("/"c).Split(New Char() {"/"c}, 2)
            Dim service As IService = Nothing
            If services.TryGetValue(parts(0), service) Then
                Dim rest As String = "/" & If(parts.Length > 1, Uri.UnescapeDataString(parts(1)), "")
                reply = service.Answer(parts(0), rest, Web.HttpUtility.ParseQueryString(context.Request.Url.Query))
            Else
                reply = New Reply(404, "text/plain", "unknown host " & parts(0))
            End If
        Catch ex As Exception
            reply = New Reply(500, "text/plain", ex.ToString())
        End Try
        Try
            context.Response.StatusCode = reply.Status
            context.Response.ContentType = reply.ContentType
            If reply.ContentEncoding IsNot Nothing Then context.Response.AddHeader("Content-Encoding", reply.ContentEncoding)
            context.Response.ContentLength64 = reply.Body.Length
            context.Response.OutputStream.Write(reply.Body, 0, reply.Body.Length)
            context.Response.Close()
        Catch ex As Exception
            context.Response.Abort()
        End Try
    End Sub
End Class

Module Program
    Sub Main(args As String())
        Dim port As Integer = If(args.Length > 0, CInt(args(0)), 8765)
        Dim server As New StubServer(port)
        server.Start()
        Console.WriteLine("WebServices listening on http://127.0.0.1:" & port & "/")
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub
End Module
