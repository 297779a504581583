<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' The host's side: the stand-in FRED server (started once), the manager made by ProgId, and helpers
' that drive the plug-in's modal dialogs and private handlers.
Module Host
    Public Const Key As String = "0123456789abcdef0123456789abcdef"
    ''' <summary>
    ''' Zero until the first Manager call starts the server; tests run one at a time, so this
    ''' happens once per run.
    ''' </summary>
    Private port As Integer = 0

    Function Manager(Optional prefs As String = "ApiKey:" & Key) As IDatabaseManager
        If port = 0 Then
            ' Port 0 lets the system pick a free loopback port; the listener is stopped at once so
            ' StubServer can bind that number and serve every later test.
            Dim probe As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
            probe.Start() : port = CType(probe.LocalEndpoint, Net.IPEndPoint).Port : probe.Stop()
            Call New WebServices.StubServer(port).Start()
            WebServices.Redirect.Register(port)
        End If
        ' Creating by ProgId loads the plug-in through COM registration as the host does;
        ' GetAttributes is checked before any preferences are set.
        Dim m As IDatabaseManager = CreateObject("EdxFred.DatabaseManager")
        Assert.Contains("dbid=FRED", CStr(m.GetAttributes("EViews10.0 2020-01-01")))
        ' Nothing leaves the manager without a key, which the dialog test and the keyless error
        ' case rely on.
        If prefs IsNot Nothing Then m.SetPreferences(prefs)
        Return m
    End Function

    Function Open(Optional prefs As String = "ApiKey:" & Key, Optional server As String = "api.stlouisfed.org/fred") As IDatabase
        Return Manager(prefs).OpenDb("FRED", OpenCreateMode.OpenExisting, ReadWriteMode.ReadOnly, server, "", "")
    End Function

    ' the series the host gets by SearchNext, sorted
    Function Walk(db As IDatabase) As String
        Dim id As String = Nothing, attr As Object = Nothing, ids As New List(Of String)
        Do While db.SearchNext(id, attr)
            ids.Add(id)
        Loop
        ' Ordinal sorting removes the plug-in's order from the result: '@' sorts before 'C', so
        ' GDP@2024 precedes GDPC1@2024.
        ids.Sort(StringComparer.Ordinal)
        Return String.Join(",", ids)
    End Function

    Function AttrOf(a As Object, name As String) As Object
        For i As Integer = 0 To UBound(a, 1)
            ' Column 0 holds the name and column 1 its value; the first match wins and a missing
            ' name gives Nothing.
            If a(i, 0) = name Then Return a(i, 1)
        Next
        Return Nothing
    End Function

    ' acts on the next dialog of type T as soon as it is shown (modally)
    Sub OnDialog(Of T As Form)(act As Action(Of T))
        ' A Windows Forms timer ticks inside the modal loop ShowDialog runs, so the handler fires
        ' while the plug-in's call is blocked; set it up before that call, and stopping first
        ' makes the action run once.
        Dim timer As New Timer With {.Interval = 50}
        AddHandler timer.Tick, Sub()
                                   Dim f As T = Application.OpenForms.OfType(Of T)().FirstOrDefault(Function(x) x.Visible)
                                   If f IsNot Nothing Then timer.Stop() : act(f)
                               End Sub
        timer.Start()
    End Sub

    Function Find(Of T As Control)(parent As Control, name As String) As T
        Return CType(parent.Controls.Find(name, True)(0), T)
    End Function

    ' calls a private method of the plug-in's control or form, as the UI event would
    Function Raise(target As Object, method As String, ParamArray args As Object()) As Object
        Return target.GetType().GetMethod(method, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(target, args)
    End Function
End Module

Public Class JobTests
    <Fact>
    Sub ReadObjectReadsLatestOrVintage()
        Dim db As IDatabase = Open()
        Dim attr As Object = Nothing, vals As Object = Nothing, ids As Object = Nothing
        db.ReadObject("GDPC1", "", attr, vals, ids)
        Assert.Equal(New Object() {"2023Q1", "2024Q1", "Quarterly"}, {AttrOf(attr, "start"), AttrOf(attr, "end"), AttrOf(attr, "freq")})
        Assert.Equal({22112.329, 22225.35, 22490.692, 22679.255, 22768.866}, CType(vals, Double()))
        Assert.Equal("2023-01-01", ids(0))
        db.ReadObject("unrate@20240410", "", attr, vals, ids)
        Assert.Equal({3.7, 3.9, 3.8}, CType(vals, Double()))
        Assert.Equal("2024M03", AttrOf(attr, "end"))
        db.Close()
    End Sub

    ''' <summary>
    ''' A missing DGS10 observation comes back as NaN in its own place, keeping values and date ids
    ''' aligned.
    ''' </summary>
    <Fact>
    Sub ReadObjectAttributesAndMissingValue()
        Dim db As IDatabase = Open()
        Dim attr As Object = Nothing, vals As Object = Nothing, ids As Object = Nothing
        db.ReadObjectAttributes("WM2NS", "", attr)
        Assert.Equal(New Object() {"Weekly(Monday)", "2024-05-06", "M2"}, {AttrOf(attr, "freq"), AttrOf(attr, "start"), AttrOf(attr, "description")})
        db.ReadObject("DGS10", "", attr, vals, ids)
        Assert.Equal(6, vals.Length)
        Assert.True(Double.IsNaN(vals(3)))
        Assert.Equal("2024-06-19", ids(3))
    End Sub

    <Theory>
    <InlineData("domestic|", "GDP,GDPC1")>
    <InlineData("gdp?@2024|", "GDP@2024,GDPC1@2024")>
    <InlineData("x|UNRATE", "UNRATE")>
    Sub SearchByAttributesListsMatches(expression As String, expected As String)
        Dim db As IDatabase = Open()
        db.SearchByAttributes(expression, "name,description")
        Assert.Equal(expected, Walk(db))
    End Sub

    <Theory>
    <InlineData(True)>
    <InlineData(False)>
    Sub ConfigurePreferencesAsksForTheKey(ok As Boolean)
        Dim m As IDatabaseManager = Manager(Nothing)
        Dim prefs As String = Nothing
        OnDialog(Of ServerPreferencesDialog)(Sub(f)
                              ' The spaces typed around the key check that the stored preference
                              ' is trimmed.
                              Find(Of TextBox)(f, "ApiKeyTextBox").Text = " " & Key & " "
                              Find(Of Button)(f, If(ok, "OKButton", "MyCancelButton")).PerformClick()
                          End Sub)
        Assert.Equal(ok, m.ConfigurePreferences("api.stlouisfed.org/fred", "", "", prefs))
        If Not ok Then Exit Sub
        Assert.Equal("ApiKey:" & Key, prefs)
        Dim attr As Object = Nothing
        ' No SetPreferences here: the read works only with the key ConfigurePreferences stored in
        ' the manager.
        m.OpenDb("FRED", OpenCreateMode.OpenExisting, ReadWriteMode.ReadOnly, "api.stlouisfed.org/fred", "", "").ReadObjectAttributes("GDP", "", attr)
        Assert.Equal("Gross Domestic Product", AttrOf(attr, "description"))
    End Sub
End Class

Public Class ErrorTests
    ''' <summary>
    ''' A wrong id or vintage, a missing key and a server path without /fred each give a
    ''' COMException with the listed code.
    ''' </summary>
    <Theory>
    <InlineData("NOSUCH", "api.stlouisfed.org/fred", True, &H800403F5, "")>
    <InlineData("UNRATE@2023", "api.stlouisfed.org/fred", True, &H800403F5, "")>
    <InlineData("GDP", "api.stlouisfed.org/fred", False, &H80040845, "FRED API key")>
    <InlineData("GDP", "api.stlouisfed.org", True, &H80040845, "unexpected content")>
    Sub ReadObjectFailsWithComError(id As String, server As String, withKey As Boolean, code As Integer, message As String)
        Dim db As IDatabase = Open(If(withKey, "ApiKey:" & Key, Nothing), server)
        Dim attr As Object = Nothing, vals As Object = Nothing, ids As Object = Nothing
        Dim ex = Assert.Throws(Of COMException)(Sub() db.ReadObject(id, "", attr, vals, ids))
        Assert.Equal(code, ex.ErrorCode)
        ' Every message contains the empty string, so the first two cases check only the code.
        Assert.Contains(message, ex.Message)
    End Sub
End Class
