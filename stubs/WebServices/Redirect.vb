' Sends the plug-ins' requests for the real service hosts to the stand-in server on this machine:
' scheme://host/path?query becomes http://127.0.0.1:<port>/host/path?query. The plug-ins' URLs stay as they are.
Public Class Redirect
    Implements IWebRequestCreate

    Private ReadOnly baseUrl As String

    Public Sub New(port As Integer)
        baseUrl = "http://127.0.0.1:" & port & "/"
    End Sub

    Public Function Create(uri As Uri) As WebRequest Implements IWebRequestCreate.Create
        Dim request As WebRequest = WebRequest.CreateDefault(New Uri(baseUrl & uri.Host & uri.PathAndQuery))
        request.Proxy = Nothing
        Return request
    End Function

    ''' <summary>Registers the redirect for every host a stand-in service answers for.</summary>
    Public Shared Sub Register(port As Integer)
        Dim creator As New Redirect(port)
        For Each service As IService In StubServer.AllServices()
            For Each host As String In service.Hosts
                WebRequest.RegisterPrefix("http://" & host & "/", creator)
                WebRequest.RegisterPrefix("https://" & host & "/", creator)
            Next
        Next
        ' anything not redirected fails on this machine instead of going out
        WebRequest.DefaultWebProxy = New WebProxy("http://127.0.0.1:9", True)
    End Sub
End Class
