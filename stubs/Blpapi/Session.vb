' Stand-in for the terminal API's session objects (Bloomberglp.Blpapi SessionOptions, Session,
' Service, Request, Message and Event), written from the calls 003_ElleZa makes. No network: each
' request is answered at once by Terminal from the data files, and NextEvent hands the answer out.
Namespace Bloomberglp.Blpapi

    Public Class SessionOptions
        Public Property ServerHost As String = "localhost"
        Public Property ServerPort As Integer = 8194
    End Class

    Public Class Service
        Private ReadOnly uri As String
        Friend Sub New(serviceUri As String)
            uri = serviceUri
        End Sub
        Public Function CreateRequest(operationName As String) As Request
            If Not Terminal.Operations(uri).Contains(operationName) Then Throw New ArgumentException("Operation '" & operationName & "' is not part of " & uri)
            Return New Request(operationName)
        End Function
    End Class

    Public Class Request
        Friend ReadOnly Operation As String
        Friend ReadOnly Root As Element
        Friend Sub New(operationName As String)
            Operation = operationName
            Root = New Element(operationName)
        End Sub
        Public Function GetElement(name As String) As Element
            Return Root.Child(name)
        End Function
        Public Sub [Set](name As String, value As Object)
            Root.SetElement(name, value)
        End Sub
        Public Sub Append(name As String, value As Object)
            Root.Child(name).AppendValue(value)
        End Sub
    End Class

    Public Class Message
        Private ReadOnly root As Element
        Friend Sub New(body As Element)
            root = body
        End Sub
        Public Function HasElement(name As String) As Boolean
            Return root.HasElement(name)
        End Function
        Public Function GetElement(name As String) As Element
            Return root.GetElement(name)
        End Function
    End Class

    Public Class [Event]
        Implements IEnumerable(Of Message)
        Public Enum EventType
            TIMEOUT
            PARTIAL_RESPONSE
            RESPONSE
        End Enum
        Private ReadOnly kind As EventType
        Private ReadOnly messages As List(Of Message)
        Friend Sub New(eventKind As EventType, ParamArray bodies As Element())
            kind = eventKind
            messages = bodies.Select(Function(b) New Message(b)).ToList()
        End Sub
        Public ReadOnly Property [Type] As EventType
            Get
                Return kind
            End Get
        End Property
        Public Function GetEnumerator() As IEnumerator(Of Message) Implements IEnumerable(Of Message).GetEnumerator
            Return messages.GetEnumerator()
        End Function
        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return messages.GetEnumerator()
        End Function
    End Class

    Public Class Session
        Private ReadOnly options As SessionOptions
        Private terminal As Terminal
        Private ReadOnly pending As New Queue(Of [Event])
        Private ReadOnly opened As New HashSet(Of String)

        Public Sub New(sessionOptions As SessionOptions)
            options = sessionOptions
        End Sub

        ''' <summary>False when there is no data for the configured host.</summary>
        Public Function Start() As Boolean
            ' No status events are queued, so NextEvent yields only replies; in the API, Start and
            ' OpenService also deliver SESSION_STATUS and SERVICE_STATUS events through NextEvent.
            terminal = Terminal.Open(options.ServerHost)
            Return terminal IsNot Nothing
        End Function

        Public Sub [Stop]()
            terminal = Nothing
            pending.Clear()
        End Sub

        Public Function OpenService(uri As String) As Boolean
            If terminal Is Nothing OrElse Not Terminal.Operations.ContainsKey(uri) Then Return False
            opened.Add(uri)
            Return True
        End Function

        Public Function GetService(uri As String) As Service
            If Not opened.Contains(uri) Then Throw New InvalidOperationException("Service " & uri & " is not open")
            Return New Service(uri)
        End Function

        ''' <summary>Queues the reply: any PARTIAL_RESPONSE events, then one RESPONSE.</summary>
        Public Sub SendRequest(request As Request, correlationId As CorrelationID)
            ' The correlation ID is ignored and reply messages carry none, unlike the API, where
            ' each reply message carries the ID the request was sent with.
            If terminal Is Nothing Then Throw New InvalidOperationException("Session is not started")
            For Each ev In terminal.Answer(request)
                pending.Enqueue(ev)
            Next
        End Sub

        ''' <summary>The next queued event, or a TIMEOUT event after timeout ms when there is none.</summary>
        Public Function NextEvent(timeout As Integer) As [Event]
            If pending.Count > 0 Then Return pending.Dequeue()
            ' A timeout of 0 gives a TIMEOUT at once here, whereas the API's NextEvent treats 0 as
            ' waiting without limit.
            Threading.Thread.Sleep(timeout)
            Return New [Event]([Event].EventType.TIMEOUT)
        End Function
    End Class

End Namespace
