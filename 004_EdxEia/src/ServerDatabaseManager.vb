' COM-registered EDX database manager that EViews creates by ProgId to reach the EIA online
' service. GetAttributes checks the client string through ParseClientInfo and sets the
' process-wide web proxy from the client's options. It then returns a descriptor that declares the
' database read-only and searched by browser. The API key is the only preference kept:
' SetPreferences and ConfigurePreferences set it, OpenDb refuses to open without it, and each
' ServerDatabase reads it back through GetApiKey. ProposeName turns series ids into EViews object
' names.
Imports EViewsEdx
Imports System.Collections
Imports System.Windows.Forms
Imports System.Net
Imports System.Runtime.InteropServices


<Runtime.InteropServices.ProgId(ServerDatabaseManager.myProgId)> _
<Runtime.InteropServices.ClassInterface(Runtime.InteropServices.ClassInterfaceType.None)> _
<Runtime.InteropServices.ComVisible(True)> _
Public Class ServerDatabaseManager
    Implements IDatabaseManager

    Public Const myProgId As String = "EdxEia.ServerDatabaseManager"

    ''' <summary>
    ''' Reported to the host as server= in the descriptor string.
    ''' </summary>
    Private defaultServerUrl As String = "api.eia.gov"
    ''' <summary>
    ''' Stays Nothing until preferences supply a key, and OpenDb refuses to open while it is empty.
    ''' </summary>
    Private defaultApiKey As String = Nothing

    ''' <summary>
    ''' Set by SetProxyServer to the last proxy address it built.
    ''' </summary>
    Public defaultProxyHost As String = Nothing

    Public Sub Close() Implements IDatabaseManager.Close
    End Sub

    Public Sub SetPreferences(ByVal prefs As String) Implements IDatabaseManager.SetPreferences
        ' Entries are "name:value" pairs separated by semicolons, e.g. " ApiKey : abc ;x:1" sets
        ' the key to "abc"; other names are ignored, and an entry without a colon yields a Nothing
        ' value.
        For Each elements As String In prefs.Split(New String() {";"}, StringSplitOptions.None)
            Dim elem As String = Trim(elements)
            Dim i As Integer = InStr(elem, ":")
            Dim opt, val As String
            If i > 0 Then
                opt = Trim(Left(elem, i - 1))
                val = Trim(Mid(elem, i + 1))
            Else
                opt = elem
                val = Nothing
            End If
            If opt = "ApiKey" Then
                defaultApiKey = val
            End If
        Next
    End Sub

    Public Function ConfigurePreferences(ByVal server As String, ByVal username As String, ByVal password As String, ByRef prefs As String) As Boolean Implements EViewsEdx.IDatabaseManager.ConfigurePreferences
        Dim dialog As New ServerPreferencesDialog
        ' The dialog is pre-filled with the current key; on OK the prefs string handed back
        ' carries the trimmed key in the form SetPreferences reads.
        dialog.ApiKeyTextBox.Text = defaultApiKey
        If dialog.ShowDialog() = DialogResult.OK Then
            defaultApiKey = dialog.ApiKeyTextBox.Text
            prefs = "ApiKey:" + Trim(defaultApiKey)
            Return True
        Else
            Return False
        End If
    End Function

    Public Function GetAttributes(ByVal clientInfo As String) As Object Implements IDatabaseManager.GetAttributes
        Dim appName As String = Nothing
        Dim appVersion As Double
        Dim buildDate As Date
        Dim opts As Hashtable = Nothing
        ParseClientInfo(appName, appVersion, buildDate, opts, clientInfo)

        ' Check client version
        If appName <> "EViews" Or appVersion < 8.0 Then
            MsgBox("The EIA Database Extension requires version 8.1 of EViews.", MsgBoxStyle.Information)
            Throw New COMException("Unable to initialize the EIA Database Extension", -2147219389)
        End If
        ' Clients built before this date are rejected as well.
        If buildDate < CDate("2014-09-15") Then      ' Need active-x control
            MsgBox("The EIA Database Extension requires a newer build of EViews. Please use Help/EViews Update from your EViews menus to update to the latest build.", MsgBoxStyle.Information)
            Throw New COMException("Unable to initialize the EIA Database Extension", -2147219389)
        End If

        ' Proxy options come from the client string; useSSL is False here, so the plain
        ' proxyserver entry is used when no proxypac is given.
        SetProxyServer(opts, False, False)

        Return "name=EIA Online, description=EIA Online Database, type=eia, login=server, server=" & defaultServerUrl & ",dbid=eia,nocreate, copyright, readonly, search=browser, searchattr=name,dotnet=40"
    End Function

    Public Function OpenDb(ByVal databaseId As String, ByVal oc_mode As OpenCreateMode, ByVal rw_mode As ReadWriteMode, ByVal server As String, ByVal username As String, ByVal password As String) As IDatabase Implements IDatabaseManager.OpenDb

        ' The body throws, so this runs at most once: an empty or Nothing key raises a
        ' COMException before any database opens.
        While Len(defaultApiKey) = 0
            Throw New COMException("", -2147219380)
        End While

        ' ServerDatabase does not keep this argument; it asks for the key again through GetApiKey.
        username = defaultApiKey
        Return New ServerDatabase(Me, databaseId, server, username, password)
    End Function

    Public Function GetDatabaseIds(ByVal server As String, ByVal username As String, ByVal password As String) As Object Implements IDatabaseManager.GetDatabaseIds
        Return Nothing
    End Function

    Public Function RenameDb(ByVal srcDatabaseId As String, ByVal destDatabaseId As String, ByVal server As String, ByVal username As String, ByVal password As String) As Boolean Implements IDatabaseManager.RenameDb
        Return False
    End Function

    Public Function CopyDb(ByVal srcDatabaseId As String, ByVal destDatabaseId As String, ByVal server As String, ByVal username As String, ByVal password As String, ByVal overwrite As Boolean) As Boolean Implements IDatabaseManager.CopyDb
        Return False
    End Function

    Public Function DeleteDb(ByVal databaseId As String, ByVal server As String, ByVal username As String, ByVal password As String) As Boolean Implements IDatabaseManager.DeleteDb
        Return False
    End Function

    Public Function ProposeName(ByRef objectId As String, ByVal destFormat As EViewsEdx.DbFormat, ByVal destFreqInfo As String) As Boolean Implements IDatabaseManager.ProposeName
        ' Only EViews targets are renamed. If the id ends with "." plus the first space-separated
        ' token of destFreqInfo, that ending is cut, so "ELEC.GEN.A" with "A" becomes "ELEC_GEN".
        ' The dash becomes "$". The new name is passed back by reference, and the return is False
        ' either way.
        If destFormat = DbFormat.EViewsWorkfile Or destFormat = DbFormat.EViewsDatabase Then
            Dim spl() As String = Split(destFreqInfo, " ")
            Dim newd As String = spl(0)
            If objectId.EndsWith("." + newd) Then
                objectId = Left(objectId, Len(objectId) - Len(newd) - 1)
            End If
            objectId = objectId.Replace(".", "_")
            objectId = objectId.Replace("-", "$")

            Return False
        End If

        Return False
    End Function

    Public Sub AdjustSearchNamePattern(ByRef objectIdPattern As String) Implements IDatabaseManager.AdjustSearchNamePattern
    End Sub

    ''' <summary>
    ''' Expects "AppVersion Date (k=v,...)" split on spaces; each part is optional, and missing
    ''' parts leave Nothing or -1.
    ''' </summary>
    Public Shared Sub ParseClientInfo(ByRef appName As String, ByRef appVersion As Double, ByRef buildDate As Date, ByRef opts As Hashtable, ByVal clientInfo As String)
        Dim app() As String = clientInfo.Split(New String() {" "}, StringSplitOptions.None)
        If app.Count >= 1 Then
            Dim ver As String = app(0)
            Dim i As Integer = Len(ver)
            appVersion = -1
            ' Scans ever longer suffixes and keeps the last numeric one: for "EViews8.1", "1" then
            ' ".1" then "8.1" match, "s8.1" does not, so the version ends as 8.1 and the name as
            ' "EViews".
            While i > 0
                Dim v As String = ver.Substring(i - 1)
                If IsNumeric(v) Then
                    appName = Left(ver, i - 1)
                    appVersion = CDbl(v)
                End If
                i -= 1
            End While
        Else
            appName = Nothing
            appVersion = -1
        End If
        If app.Count >= 2 Then
            ' CDate throws when the second token is not a date.
            buildDate = CDate(app(1))
        Else
            buildDate = Nothing
        End If
        opts = New System.Collections.Hashtable()
        If app.Count >= 3 Then
            Dim o As String = app(2)
            ' The options token must be wrapped in parentheses and longer than two characters;
            ' anything else leaves the table empty.
            If o.Length > 2 And Left(o, 1) = "(" And Right(o, 1) = ")" Then
                o = Mid(o, 2, Len(o) - 2)
                Dim ol() As String = o.Split(New String() {","}, StringSplitOptions.None)
                For Each opt As String In ol
                    opt = Trim(opt)
                    Dim key, val As String
                    Dim i As Integer = opt.IndexOf("=")
                    If i >= 0 Then
                        key = Trim(Left(opt, i))
                        ' IndexOf is zero-based and Mid is one-based, so i + 2 starts right after
                        ' the "="; a key with no "=" maps to Nothing.
                        val = Trim(Mid(opt, i + 2))
                    Else
                        key = opt
                        val = Nothing
                    End If
                    ' Hashtable.Add throws on a repeated key, so duplicate options abort parsing.
                    opts.Add(key, val)
                Next
            End If
        End If
    End Sub

    Public Function SetProxyServer(ByRef opts As Hashtable, ByVal useSSL As Boolean, ByVal ignoreProxyPac As Boolean) As Object
        Dim proxyPac As String = If(ignoreProxyPac, Nothing, opts.Item("proxypac"))
        Dim hasPac As Boolean = False
        If proxyPac IsNot Nothing Or opts.Item("proxyserver") IsNot Nothing Then
            Dim proxyHost As String = Nothing
            If proxyPac IsNot Nothing Then
                proxyHost = proxyPac
                hasPac = True
            Else
                Dim networkProt As String
                Dim networkPort As Integer
                Dim networkHost As String
                ' The https entry is used only when useSSL is True and proxyserverssl is present.
                If (Not useSSL) Or opts.Item("proxyserverssl") Is Nothing Then
                    networkProt = "http"
                    networkPort = 80
                    networkHost = opts.Item("proxyserver")
                Else
                    networkProt = "https"
                    networkPort = 443
                    networkHost = opts.Item("proxyserverssl")
                End If
                If networkHost.Contains(":") = False Then
                    networkHost += ":" + CStr(networkPort)
                End If
                proxyHost = networkProt + "://" + networkHost + "/"
            End If

            Dim proxyNetCred As NetworkCredential = Nothing
            Dim proxyUser As String = opts.Item("proxyuser")
            Dim proxyPwd As String = opts.Item("proxypwd")
            If proxyUser IsNot Nothing Then
                If proxyUser.Contains("\") = False Then
                    proxyNetCred = New NetworkCredential(proxyUser, proxyPwd)
                Else
                    Dim indx As Integer = proxyUser.IndexOf("\"c)
                    Dim proxyDomain As String = Left(proxyUser, indx)
                    proxyUser = Mid(proxyUser, indx + 2)
                    proxyNetCred = New NetworkCredential(proxyUser, proxyPwd, proxyDomain)
                End If
            End If

            ' Setting DefaultWebProxy affects every later WebRequest in the process, including
            ' ServerDatabase's fetches.
            defaultProxyHost = proxyHost
            Try
                If proxyNetCred IsNot Nothing Then
                    System.Net.WebRequest.DefaultWebProxy = New WebProxy(proxyHost, False, Nothing, proxyNetCred)
                Else
                    System.Net.WebRequest.DefaultWebProxy = New WebProxy(proxyHost, False)
                End If
            Catch ex As Exception
                ' If a proxypac address cannot be turned into a WebProxy, the call retries once
                ' ignoring proxypac, falling back to proxyserver, and yields False if that is
                ' absent.
                If hasPac = True Then
                    Return SetProxyServer(opts, useSSL, True)
                Else
                    Return False
                End If
            End Try

            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Returned as Object; callers apply CStr or concatenate it into request URLs.
    ''' </summary>
    Public Function GetApiKey() As Object
        Return defaultApiKey
    End Function

End Class
