Imports EViewsEdx

''' <summary>
''' COM-visible manager registered under the same ProgId as myProgId; with ClassInterfaceType.None,
''' COM callers reach it only through IDatabaseManager.
''' </summary>
<System.Runtime.InteropServices.ComVisible(True), System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None), System.Runtime.InteropServices.ProgId("EdxFred.DatabaseManager")>
Public Class ServerDatabaseManager
    Implements IDatabaseManager

    ''' <summary>
    ''' Fallback key that OpenDb stores and uses when neither SetPreferences nor
    ''' ConfigurePreferences has supplied a non-empty key.
    ''' </summary>
    Private Const FRED_API_KEY As String = "YOUR_FRED_API_KEY"

    Dim defaultServerUrl As String = "api.stlouisfed.org/fred"
    ''' <summary>
    ''' Key shared by SetPreferences, ConfigurePreferences and OpenDb; it stays Nothing until one of
    ''' them assigns it.
    ''' </summary>
    Dim defaultApiKey As String = Nothing

    Public currentBrowserCategory As Object = Nothing

    Public Const myProgId As String = "EdxFred.DatabaseManager"


    Sub Close() Implements IDatabaseManager.Close
        ' No action currently required
    End Sub


    ''' <summary>
    ''' Reads semicolon-separated "name:value" entries, e.g. "ApiKey: abc ; Other:x" sets the key to
    ''' "abc" and ignores Other; a later ApiKey entry overwrites an earlier one, and a bare "ApiKey"
    ''' with no colon clears the key to Nothing.
    ''' </summary>
    Sub SetPreferences(prefs As String) Implements IDatabaseManager.SetPreferences
        Dim parts() As String = prefs.Split(New Char() {";"c})
        For Each part As String In parts
            Dim myoption, val As String
            Dim start As Integer
            part = Trim(part)
            ' InStr is 1-based and finds only the first colon, so a value may itself contain
            ' colons.
            start = InStr(part, ":")
            If start > 0 Then
                myoption = Trim(Left(part, start - 1))
                val = Trim(Mid(part, start + 1))
            Else
                myoption = part
                val = Nothing
            End If
            Select Case myoption
                Case "ApiKey"
                    defaultApiKey = val
            End Select
        Next
    End Sub

    ''' <summary>
    ''' Prefills the dialog with the current key; on OK the dialog has already trimmed it, and the
    ''' key is returned in the "ApiKey:" form SetPreferences reads back, while Cancel leaves prefs
    ''' unchanged and returns False.
    ''' </summary>
    Function ConfigurePreferences(server As String, username As String, password As String, ByRef prefs As String) As Boolean Implements IDatabaseManager.ConfigurePreferences
        Dim dialog As New ServerPreferencesDialog
        dialog.ApiKeyTextBox.Text = defaultApiKey
        If dialog.ShowDialog() = DialogResult.OK Then
            defaultApiKey = dialog.ApiKeyTextBox.Text
            prefs = "ApiKey:" & defaultApiKey
            Return True
        End If
        Return False
    End Function

    Function GetAttributes(clientInfo As String) As Object Implements IDatabaseManager.GetAttributes
        Dim appName As String = Nothing
        Dim appVersion As Double
        Dim buildDate As Date
        Dim opts As Hashtable = Nothing
        ParseClientInfo(appName, appVersion, buildDate, opts, clientInfo)

        ' Or evaluates both sides; any other application name or a parsed version below 8 shows a
        ' message and aborts with a COMException.
        If appName <> "EViews" Or appVersion < 8 Then
            MsgBox("The FRED Database Extension requires version 8.1 of EViews.", MsgBoxStyle.Information)
            Throw New System.Runtime.InteropServices.COMException("Unable to initialize the FRED Database Extension", -2147219389)
        End If
        ' A clientInfo without a build date leaves the default Date, which is earlier than this
        ' cutoff, so such clients are rejected here too.
        If buildDate < CDate("2014-08-29") Then
            MsgBox("The FRED Database Extension requires a newer build of EViews. Please use Help/EViews Update from your EViews menus to update to the latest build.", MsgBoxStyle.Information)
            Throw New System.Runtime.InteropServices.COMException("Unable to initialize the FRED Database Extension", -2147219389)
        End If

        ' Only the non-SSL proxy settings are applied; SetProxyServer replaces the process-wide
        ' default proxy used by later web requests.
        SetProxyServer(opts, False)

        Return "name=FRED, description=FRED Database, type=fred, login=server, server=" & defaultServerUrl & ",dbids,dbid=FRED,nocreate, readonly, copyright, features=0x80000000, sig=YOUR_EDX_SIGNATURE, search=attr|browser, searchattr=name|description,dotnet=40"
    End Function

    ''' <summary>
    ''' The API key replaces the username passed to ServerDatabase; Len of Nothing is 0, so an unset
    ''' key also triggers the fallback, which is then kept for later calls.
    ''' </summary>
    Function OpenDb(databaseId As String, oc_mode As OpenCreateMode, rw_mode As ReadWriteMode, server As String, username As String, password As String) As IDatabase Implements IDatabaseManager.OpenDb
        If Len(defaultApiKey) = 0 Then
            defaultApiKey = FRED_API_KEY
        End If
        username = defaultApiKey
        Return New ServerDatabase(databaseId, server, username, password)
    End Function

    ''' <summary>
    ''' These remaining members report no database ids, refuse rename, copy, delete and name
    ''' proposals by returning Nothing or False, and leave the search pattern unchanged.
    ''' </summary>
    Function GetDatabaseIds(server As String, username As String, password As String) As Object Implements IDatabaseManager.GetDatabaseIds
        Return Nothing
    End Function

    Function RenameDb(srcDatabaseId As String, destDatabaseId As String, server As String, username As String, password As String) As Boolean Implements IDatabaseManager.RenameDb
        Return False
    End Function

    Function CopyDb(srcDatabaseId As String, destDatabaseId As String, server As String, username As String, password As String, overwrite As Boolean) As Boolean Implements IDatabaseManager.CopyDb
        Return False
    End Function

    Function DeleteDb(databaseId As String, server As String, username As String, password As String) As Boolean Implements IDatabaseManager.DeleteDb
        Return False
    End Function

    Function ProposeName(ByRef objectId As String, destFormat As DbFormat, destFreqInfo As String) As Boolean Implements IDatabaseManager.ProposeName
        Return False
    End Function

    Sub AdjustSearchNamePattern(ByRef objectIdPattern As String) Implements IDatabaseManager.AdjustSearchNamePattern

    End Sub


    '   SUPPORTING
    Shared Sub ParseClientInfo(ByRef appName As String, ByRef appVersion As Double, ByRef buildDate As Date, ByRef opts As Hashtable, clientInfo As String)
        ' Splits clientInfo on single spaces into an application token, a build date and an
        ' optional parenthesised flag list, e.g. "App8.1 2014-09-01 (proxyserver=host:8080)".
        Dim parts() As String = clientInfo.Split(New Char() {" "c})
        Dim appPart As String
        If parts.Count >= 1 Then
            appPart = parts(0)
            Dim appLen As Integer = Len(appPart)
            appVersion = -1
            ' Tests ever longer suffixes of appPart with IsNumeric; the longest numeric one wins,
            ' e.g. "App8.1" yields "1", ".1", then "8.1", giving appName "App" and version 8.1.
            ' With no numeric suffix appVersion stays -1 and appName keeps the value passed in.
            Do While (appLen > 0)
                Dim ver As String = appPart.Substring(appLen - 1)
                If IsNumeric(ver) Then
                    appName = Left(appPart, appLen - 1)
                    appVersion = ver
                End If
                appLen -= 1
            Loop
        Else
            appName = Nothing
            appVersion = -1
        End If
        If parts.Count >= 2 Then
            ' Implicit String-to-Date conversion; a token that is not a date throws an
            ' InvalidCastException.
            buildDate = parts(1)
        Else
            buildDate = New Date
        End If
        ' opts is always a new Hashtable, even when there are no flags, so SetProxyServer can read
        ' from it directly.
        opts = New Hashtable
        If parts.Count >= 3 Then
            Dim flags As String = parts(2)
            ' The flag token must be longer than two characters and wrapped in parentheses,
            ' otherwise no flags are recorded.
            If flags.Length > 2 And Left(flags, 1) = "(" And Right(flags, 1) = ")" Then
                flags = Mid(flags, 2, Len(flags) - 2)
                Dim flagParts() As String = flags.Split(New Char() {","c})
                For Each flag As String In flagParts
                    flag = Trim(flag)
                    Dim eq As Integer = flag.IndexOf("=")
                    Dim flagName, flagVal As String
                    If eq >= 0 Then
                        flagName = Trim(Left(flag, eq))
                        ' Mid is 1-based, so eq + 2 starts just after the "=" found by the 0-based
                        ' IndexOf, e.g. "proxyserver=host:8080" gives proxyserver and host:8080.
                        flagVal = Trim(Mid(flag, eq + 2))
                    Else
                        flagName = flag
                        flagVal = Nothing
                    End If
                    ' Hashtable.Add throws if the same flag name appears twice.
                    opts.Add(flagName, flagVal)
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns False and leaves the default proxy untouched when proxyserver is missing or empty;
    ''' otherwise installs a process-wide proxy and returns True.
    ''' </summary>
    Function SetProxyServer(ByRef opts As Hashtable, useSSL As Boolean) As Object
        Dim proxyServer As String = opts.Item("proxyserver")
        Dim proxyUser As String = opts.Item("proxyuser")
        Dim proxyPwd As String = opts.Item("proxypwd")
        Dim proxyScheme As String
        Dim proxyPort As Integer

        If String.IsNullOrEmpty(proxyServer) Then
            Return False
        End If

        ' Or evaluates both sides; the https scheme and proxyserverssl are used only when useSSL
        ' is True and that flag is present.
        If useSSL = False Or opts.Item("proxyserverssl") Is Nothing Then
            proxyScheme = "http"
            proxyPort = 80
            proxyServer = opts.Item("proxyserver")
        Else
            proxyScheme = "https"
            proxyPort = 443
            proxyServer = opts.Item("proxyserverssl")
        End If

        ' A host without a colon gets the scheme's default port, e.g. "proxy" becomes "proxy:80".
        If Not proxyServer.Contains(":") Then
            proxyServer = proxyServer & ":" & proxyPort
        End If

        Dim proxyCreds As System.Net.NetworkCredential = Nothing
        If proxyUser IsNot Nothing Then
            Dim proxyDomain As String
            If Not proxyUser.Contains("\") Then
                proxyCreds = New System.Net.NetworkCredential(proxyUser, proxyPwd)
            Else
                Dim slash As Integer = proxyUser.IndexOf("\"c)
                proxyDomain = Left(proxyUser, slash)
                proxyUser = Mid(proxyUser, slash + 2)
                proxyCreds = New System.Net.NetworkCredential(proxyUser, proxyPwd, proxyDomain)
            End If
        End If

        Dim proxyAddress As String = proxyScheme & "://" & proxyServer & "/"
        If proxyCreds IsNot Nothing Then
            System.Net.WebRequest.DefaultWebProxy = New System.Net.WebProxy(proxyAddress, False, Nothing, proxyCreds)
        Else
            System.Net.WebRequest.DefaultWebProxy = New System.Net.WebProxy(proxyAddress, False, Nothing)
        End If
        Return True
    End Function

End Class
