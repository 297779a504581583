' Stand-in for the host program: it does the host's part and no more. It creates a plug-in's manager with
' CreateObject(progId), makes the calls one command line asks for, and prints what comes back.
'   Host.exe <ProgId> attributes | dbids | prefs
'   Host.exe <ProgId> read <db> <id> [destFreqInfo] | attrs <db> <id> | search <db> <expression> [attrNames]
'   Host.exe <ProgId> browse <db> | propose <id> [destFreqInfo]
'   options: --prefs "ApiKey:..."  --server S  --user U  --password P
Imports System.Runtime.InteropServices

''' <summary>
''' Parses the options into shared fields and keeps every other argument as a positional word. It
''' then asks the manager for its attribute description before anything else, and takes the server
''' from that description's server= entry when no --server was given. Manager-level commands run
''' directly. Any other command opens the named database read-only, runs through Run and then closes
''' it. Searches and browser selections are listed through the same SearchNext loop. A browser
''' control is hosted in a form, with its BrowserEvent wired by reflection. The exit code is 2 for
''' fewer than two words, 1 for any exception, and 0 otherwise.
''' </summary>
Module Program
    Const ClientInfo As String = "EViews10.0 2020-01-01"

    Private server As String, user As String = "", password As String = ""
    Private db As IDatabase

    Function Main(args As String()) As Integer
        Dim words As New List(Of String)
        Dim prefs As String = Nothing
        For i As Integer = 0 To args.Length - 1
            Select Case args(i)
                Case "--prefs" : i += 1 : prefs = args(i)
                Case "--server" : i += 1 : server = args(i)
                Case "--user" : i += 1 : user = args(i)
                Case "--password" : i += 1 : password = args(i)
                Case Else : words.Add(args(i))
            End Select
        Next
        If words.Count < 2 Then
            Console.Error.WriteLine("usage: Host.exe <ProgId> attributes|dbids|prefs|read|attrs|search|browse|propose ...")
            Return 2
        End If
        WebServices.Redirect.Register(CInt(Configuration.ConfigurationManager.AppSettings("WebServicesPort")))
        Try
            Dim manager As IDatabaseManager = CreateObject(words(0))
            Dim description As String = CStr(manager.GetAttributes(ClientInfo))
            If server Is Nothing Then server = DescriptorValue(description, "server")
            If prefs IsNot Nothing Then manager.SetPreferences(prefs)
            Dim arg = Function(n As Integer) If(words.Count > n, words(n), "")
            Select Case words(1)
                Case "attributes"
                    Console.WriteLine(description)
                Case "dbids"
                    Print(manager.GetDatabaseIds(server, user, password))
                Case "prefs"
                    Dim newPrefs As String = prefs
                    Console.WriteLine(manager.ConfigurePreferences(server, user, password, newPrefs))
                    Console.WriteLine(newPrefs)
                Case "propose"
                    Dim id As String = arg(2)
                    Console.WriteLine(manager.ProposeName(id, DbFormat.EViewsWorkfile, arg(3)))
                    Console.WriteLine(id)
                Case Else
                    db = manager.OpenDb(arg(2), OpenCreateMode.OpenExisting, ReadWriteMode.ReadOnly, server, user, password)
                    Run(words(1), arg(3), arg(4))
                    db.Close()
            End Select
            manager.Close()
            Return 0
        Catch ex As Exception ' under COM every exception reaches the host as a failed call with its HRESULT
            Console.WriteLine("error 0x" & ex.HResult.ToString("X8") & ": " & ex.Message)
            Return 1
        End Try
    End Function

    Private Sub Run(command As String, arg1 As String, arg2 As String)
        Dim attr As Object = Nothing, vals As Object = Nothing, ids As Object = Nothing
        Select Case command
            Case "read"
                db.ReadObject(arg1, arg2, attr, vals, ids)
                Print(attr)
                If TypeOf vals Is Array Then
                    For i As Integer = 0 To UBound(vals)
                        Console.WriteLine(If(ids Is Nothing, "", ids(i) & " ") & CStr(vals(i)))
                    Next
                ElseIf vals IsNot Nothing Then
                    Console.WriteLine(CStr(vals))
                End If
            Case "attrs"
                db.ReadObjectAttributes(arg1, arg2, attr)
                Print(attr)
            Case "search"
                db.SearchByAttributes(arg1, arg2)
                ListSearch()
            Case "browse"
                Browse()
            Case Else
                Throw New COMException("unknown command " & command)
        End Select
    End Sub

    ' the host walks a search or a browser selection with SearchNext
    Private Sub ListSearch()
        Dim id As String = Nothing, attr As Object = Nothing
        Do While db.SearchNext(id, attr)
            Console.WriteLine(id)
            Print(attr)
        Loop
    End Sub

    Private Sub Browse()
        Dim attrNames As String = ""
        Dim control As Control = db.SearchByBrowser(Nothing, attrNames)
        If control Is Nothing Then ListSearch() : Exit Sub ' a modal browse dialog that stored a search
        Dim browserEvent = control.GetType().GetEvent("BrowserEvent")
        browserEvent.AddEventHandler(control, [Delegate].CreateDelegate(browserEvent.EventHandlerType, GetType(Program).GetMethod("OnBrowserEvent", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static)))
        Dim window As New Form With {.Text = "Browse " & attrNames, .Width = 900, .Height = 600}
        control.Dock = DockStyle.Fill
        window.Controls.Add(control)
        Application.Run(window)
    End Sub

    Private Sub OnBrowserEvent(commandId As MessageId, commandArgs As Object, ByRef result As Object)
        Console.WriteLine("BrowserEvent " & commandId.ToString() & If(commandArgs Is Nothing, "", " " & CStr(commandArgs)))
        Select Case commandId
            Case MessageId.PreviewSelected, MessageId.CopySelected
                ListSearch()
            Case MessageId.DragSelected, MessageId.DragSelectedAsLink
                ListSearch()
                result = Text.Encoding.UTF8.GetBytes(commandId.ToString())
        End Select
    End Sub

    ' a 2-D name/value array, a 1-D array or a scalar
    Private Sub Print(value As Object)
        If value Is Nothing Then Exit Sub
        If TypeOf value Is Array AndAlso CType(value, Array).Rank = 2 Then
            For i As Integer = 0 To UBound(value, 1)
                If value(i, 0) IsNot Nothing Then Console.WriteLine("  " & CStr(value(i, 0)) & " = " & CStr(value(i, 1)))
            Next
        ElseIf TypeOf value Is Array Then
            For Each item As Object In CType(value, Array)
                Console.WriteLine("  " & CStr(item))
            Next
        Else
            Console.WriteLine("  " & CStr(value))
        End If
    End Sub

    Private Function DescriptorValue(description As String, name As String) As String
        For Each part As String In description.Split(","c)
            Dim pair As String() = part.Split(New Char() {"="c}, 2)
            If pair.Length = 2 AndAlso pair(0).Trim() = name Then Return pair(1).Trim()
        Next
        Return ""
    End Function
End Module
