' Shared pieces: the stand-in web server (started once, in-process), managers made as the host makes them,
' and helpers that drive the plug-in's windows without blocking.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Module Fixture
    Public Const ClientInfo As String = "EViews10.0 2020-01-01"
    Public Const ServerId As String = "EdxEia.ServerDatabaseManager"
    Public Const FileId As String = "EdxEia.FileDatabaseManager"
    Public ReadOnly BulkFile As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ELEC.eia")
    Private started As Boolean

    Public Function Manager(progId As String) As IDatabaseManager
        If Not started Then
            Dim probe As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
            probe.Start()
            Dim port As Integer = CType(probe.LocalEndpoint, Net.IPEndPoint).Port
            probe.Stop()
            Call New WebServices.StubServer(port).Start()
            WebServices.Redirect.Register(port)
            started = True
        End If
        Dim m As IDatabaseManager = CreateObject(progId)
        Assert.Contains("dotnet=40", CStr(m.GetAttributes(ClientInfo)))
        Return m
    End Function

    Public Function OpenDb(progId As String, Optional prefs As String = "ApiKey:demo-key") As IDatabase
        Dim m As IDatabaseManager = Manager(progId)
        m.SetPreferences(prefs)
        Return m.OpenDb(If(progId = FileId, BulkFile, "eia"), OpenCreateMode.OpenExisting, ReadWriteMode.ReadOnly, "api.eia.gov", "", "")
    End Function

    ' the value of one attribute row
    Public Function Attr(attrs As Object, name As String) As Object
        For i As Integer = 0 To UBound(attrs, 1)
            If CStr(attrs(i, 0)) = name Then Return attrs(i, 1)
        Next
        Return Nothing
    End Function

    ' what the host does after a search or a browser selection: SearchNext until False
    Public Function Walk(db As IDatabase) As String
        Dim id As String = Nothing, attrs As Object = Nothing, found As New List(Of String)
        Do While db.SearchNext(id, attrs)
            found.Add(id & "/" & CStr(Attr(attrs, "freq")))
        Loop
        found.Sort(StringComparer.Ordinal)
        Return String.Join(" ", found)
    End Function

    ' runs action on the first visible form of type T, from a timer that ticks inside ShowDialog's loop
    Public Sub WhenShown(Of T As Form)(action As Action(Of T))
        Dim timer As New Timer With {.Interval = 50}
        AddHandler timer.Tick, Sub()
                                   Dim f As T = Application.OpenForms.OfType(Of T)().FirstOrDefault(Function(x) x.Visible)
                                   If f Is Nothing Then Exit Sub
                                   timer.Stop()
                                   action(f)
                               End Sub
        timer.Start()
    End Sub

    Public Function Find(Of T As Control)(parent As Control, name As String) As T
        Return CType(parent.Controls.Find(name, True)(0), T)
    End Function

    ' shows the browser the database returns in a window, as the host does
    Public Function ShowBrowser(db As IDatabase, events As List(Of String)) As EdxEia.CategoryBrowserControl
        Dim attrNames As String = Nothing
        Dim browser As EdxEia.CategoryBrowserControl = db.SearchByBrowser(Nothing, attrNames)
        Assert.Equal("name,description,freq,last_update", attrNames)
        AddHandler browser.BrowserEvent, Sub(id As MessageId, args As Object, ByRef result As Object)
                                             events.Add(id.ToString() & If(id = MessageId.HideDbWin, "", " " & Walk(db)))
                                         End Sub
        Dim window As New Form With {.Width = 600, .Height = 400}
        browser.Dock = DockStyle.Fill
        window.Controls.Add(browser)
        window.Show()
        Application.DoEvents()
        Return browser
    End Function

    Public Function Items(browser As Control) As String
        Return String.Join(" ", List(browser).Items.Cast(Of ListViewItem)().Select(Function(i) i.Name))
    End Function

    Public Function List(browser As Control) As ListView
        Return Find(Of ListView)(browser, "ChildListView")
    End Function

    ' selects the named items, then clicks the context menu entry with this text
    Public Sub Choose(browser As Control, menuText As String, ParamArray names As String())
        Dim view As ListView = List(browser)
        For Each item As ListViewItem In view.Items
            item.Selected = names.Contains(item.Name)
        Next
        view.ContextMenuStrip.Items.Cast(Of ToolStripItem)().First(Function(i) i.Text = menuText).PerformClick()
        Application.DoEvents()
    End Sub
End Module
