<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' What the tests share: the host's calls (CreateObject, GetAttributes, OpenDb, the search loop)
''' and a private HOME, set once before any plug-in code runs, so the download cache of the web
''' databases lands in a temporary folder.
''' </summary>
Public Class HostCalls
    ' Host name and version, build date and an empty option list; 002 has no version gate.
    Public Const ClientInfo As String = "EViews10.0 2020-01-01 ()"
    Public Shared ReadOnly Home As String = Path.Combine(Path.GetTempPath(), "galnoria-tests")
    ' data\files, not data\sdmx: the stand-in web services' data sets are copied to data\sdmx.
    Public Shared ReadOnly SdmxFolder As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", "files")

    Shared Sub New()
        ' Emptied at the start of each run, so no cached download outlives it.
        If Directory.Exists(Home) Then Directory.Delete(Home, True)
        Directory.CreateDirectory(Path.Combine(Home, ".config"))
        Environment.SetEnvironmentVariable("HOME", Home)
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", Path.Combine(Home, ".config"))
    End Sub

    Private Shared webPort As Integer = 0

    ''' <summary>
    ''' Starts the stand-in web server (stubs/WebServices) once per run on a free port and redirects
    ''' the services' hosts to it. Call it before opening a web database.
    ''' </summary>
    Public Shared Sub StartWebServices()
        SyncLock GetType(HostCalls)
            If webPort <> 0 Then Return
            Dim l As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
            l.Start()
            webPort = CType(l.LocalEndpoint, Net.IPEndPoint).Port
            l.Stop()
            Call New WebServices.StubServer(webPort).Start()
            WebServices.Redirect.Register(webPort)
        End SyncLock
    End Sub

    ''' <summary>CreateObject(progId), GetAttributes(ClientInfo, with options in its brackets), OpenDb(dbId).</summary>
    Public Shared Function OpenDb(progId As String, dbId As String, Optional ByRef attributes As String = Nothing, Optional options As String = "") As IDatabase
        Dim mgr As IDatabaseManager = CreateObject(progId)
        attributes = mgr.GetAttributes(ClientInfo.Replace("()", "(" & options & ")"))
        Return mgr.OpenDb(dbId, OpenCreateMode.OpenExisting, ReadWriteMode.ReadOnly, "", "", "")
    End Function

    ''' <summary>SearchByAttributes, then SearchNext until False: id → (attribute → value).</summary>
    Public Shared Function Search(db As IDatabase, expression As String) As Dictionary(Of String, Dictionary(Of String, Object))
        Dim found As New Dictionary(Of String, Dictionary(Of String, Object))
        db.SearchByAttributes(expression, "name")
        Dim id As String = Nothing, attr As Object = Nothing
        While db.SearchNext(id, attr)
            found.Add(id, ToDictionary(attr))
        End While
        Return found
    End Function

    ''' <summary>The host's attribute array (n x 2: name, value) as a dictionary.</summary>
    Public Shared Function ToDictionary(attr As Object) As Dictionary(Of String, Object)
        Dim d As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        For i As Integer = 0 To attr.GetUpperBound(0)
            d.Add(attr(i, 0), attr(i, 1))
        Next
        Return d
    End Function
End Class
