' Registers a COM-visible database manager that presents the INSEE SDMX web service as one
' read-only database named Insee. GetAttributes is the entry point for the host's client
' description. It passes that string to ParseClientInfo, hands the resulting option table to
' SetProxyServer so that later web requests use any configured proxy, and then returns a fixed
' attribute string. OpenDb wraps the fixed server URL and dataflow path in a new
' SDMXServerDatabase. The other interface members do nothing or return False or Nothing.
Imports System.Net
Imports System.Runtime.InteropServices

''' <summary>
''' Database manager to connect to the INSEE SDMX Database.
''' </summary>
''' <remarks>
''' This database manager connects to an existing web-based SDMX database 
''' provided by INSEE (The English language web page is: https://bdm.insee.fr/series/sdmx).  No
''' database(s) need to be created.
''' </remarks>
<ClassInterface(ClassInterfaceType.None)>
<ComVisible(True)>
<ProgId(SDMXInseeDbMgr.myProgId)>
Public Class SDMXInseeDbMgr
    Implements EViewsEdx.IDatabaseManager
    Public Const myProgId As String = "GalnoRiaInsee.DatabaseManager"
    ''' <summary>
    ''' Base address used in two places: as the server attribute in GetAttributes and as the root
    ''' given to SDMXServerDatabase in OpenDb, so changing it changes both.
    ''' </summary>
    Private defaultServerUrl As String = "https://bdm.insee.fr/series/sdmx"
    Private allDataSetsUrl As String = "/dataflow/"

    Sub AdjustSearchNamePattern(ByRef objectIdPattern As String) Implements EViewsEdx.IDatabaseManager.AdjustSearchNamePattern
    End Sub

    Sub Close() Implements EViewsEdx.IDatabaseManager.Close
    End Sub

    Function ConfigurePreferences(server As String, username As String, password As String, ByRef prefs As String) As Boolean Implements EViewsEdx.IDatabaseManager.ConfigurePreferences
        Return False
    End Function

    ''' <summary>
    ''' Copy, delete and rename are all refused by returning False, without any contact with the
    ''' service.
    ''' </summary>
    Function CopyDb(srcDatabaseId As String, destDatabaseId As String, server As String, username As String, password As String, overwrite As Boolean) As Boolean Implements EViewsEdx.IDatabaseManager.CopyDb
        Return False
    End Function

    Function DeleteDb(databaseId As String, server As String, username As String, password As String) As Boolean Implements EViewsEdx.IDatabaseManager.DeleteDb
        Return False
    End Function

    Function GetAttributes(clientInfo As String) As Object Implements EViewsEdx.IDatabaseManager.GetAttributes
        Dim appName As String = Nothing
        Dim appVersion As Double
        Dim buildDate As Date
        Dim opts As Hashtable = Nothing

        ' ParseClientInfo always assigns a fresh Hashtable to opts, even when clientInfo has fewer
        ' than three tokens, so SetProxyServer can read it without a null check. clientInfo itself
        ' must not be Nothing. appName, appVersion and buildDate are not used afterwards.
        ParseClientInfo(appName, appVersion, buildDate, opts, clientInfo)
        SetProxyServer(opts, False)
        ' One comma-separated attribute string. dbid=Insee names the only database, and readonly
        ' with nocreate matches CopyDb, DeleteDb and RenameDb returning False. The features and
        ' sig values are literal text passed through unchanged.
        GetAttributes = "name=Insee," &
                " description=Insee SDMX Database," &
                " type=INSEE," &
                " server=" + defaultServerUrl + "," &
                "dbids, dbid=Insee,nocreate, readonly," &
                " features=0x80000000," &
                " sig=32ZG78EDKCSP5DEEH5K9PQHGE," &
                " results_already_filtered," &
                " search=browser," &
                " searchattr=name,dotnet=46,minver=100"
    End Function

    Function GetDatabaseIds(server As String, username As String, password As String) As Object Implements EViewsEdx.IDatabaseManager.GetDatabaseIds
        Return Nothing
    End Function

    Function OpenDb(databaseId As String, oc_mode As EViewsEdx.OpenCreateMode, rw_mode As EViewsEdx.ReadWriteMode, server As String, username As String, password As String) As EViewsEdx.IDatabase Implements EViewsEdx.IDatabaseManager.OpenDb
        ' Each call builds a new SDMXServerDatabase. Only databaseId comes from the caller; the
        ' server, credentials and open modes are ignored, and names are converted to upper case.
        Return New SDMXServerDatabase(databaseId, defaultServerUrl, allDataSetsUrl, DataSourceCaseConvert.Upper, DataEncodingType.None, Nothing, "")
    End Function

    Function ProposeName(ByRef objectId As String, destFormat As EViewsEdx.DbFormat, destFreqInfo As String) As Boolean Implements EViewsEdx.IDatabaseManager.ProposeName
        Return False
    End Function


    Function RenameDb(srcDatabaseId As String, destDatabaseId As String, server As String, username As String, password As String) As Boolean Implements EViewsEdx.IDatabaseManager.RenameDb
        Return False
    End Function

    Sub SetPreferences(prefs As String) Implements EViewsEdx.IDatabaseManager.SetPreferences
    End Sub

    Public Shared Sub ParseClientInfo(ByRef appName As String, ByRef appVersion As Double, ByRef buildDate As DateTime, ByRef opts As Hashtable, clientInfo As String)
        Dim args As String() = clientInfo.Split(" "c)
        If args.Count >= 1 Then
            Dim app_and_ver = args(0)
            Dim l As Integer = Len(app_and_ver)
            appVersion = -1

            ' Every suffix is tested, from the last character out to the whole token, and each
            ' numeric one overwrites the results, so the widest numeric suffix wins. For App12, 2
            ' and 12 pass and p12 fails, giving App and 12. With no trailing digits, appVersion
            ' stays -1 and appName keeps its incoming value.
            While l > 0
                Dim ver_str As String = app_and_ver.Substring(l - 1)
                If IsNumeric(ver_str) Then
                    appName = Left(app_and_ver, l - 1)
                    appVersion = CDbl(ver_str)
                End If
                l -= 1
            End While
        Else
            appName = Nothing
            appVersion = -1
        End If

        If args.Count >= 2 Then
            buildDate = CDate(args(1))
        Else
            buildDate = [DateTime].MinValue
        End If

        opts = New Hashtable()
        If args.Count >= 3 Then
            Dim optString As String = args(2)
            ' The third token must be parenthesised and have content, such as (proxyserver=host).
            ' Because clientInfo was split on spaces, no option name or value can contain a space.
            If optString.Length > 2 And Left(optString, 1) = "(" And Right(optString, 1) = ")" Then
                optString = Mid(optString, 2, Len(optString) - 2)
                Dim optList As String() = optString.Split(","c)
                For Each opt As String In optList
                    Dim optName As String
                    Dim optValue As String
                    opt = Trim(opt)
                    Dim i As Integer = opt.IndexOf("=")
                    If i >= 0 Then
                        optName = Trim(Left(opt, i))
                        ' i is zero-based and Mid is one-based, so i + 2 starts just after the
                        ' equals sign. "proxyserver=host:8080" yields "host:8080", while
                        ' "proxyserver=" yields an empty string, which SetProxyServer treats as absent.
                        optValue = Trim(Mid(opt, i + 2))
                    Else
                        optName = opt
                        optValue = Nothing
                    End If
                    opts.Add(optName, optValue)
                Next
            End If
        End If

    End Sub

    Public Function SetProxyServer(ByRef opts As Hashtable, useSSL As Boolean) As Boolean
        Dim proxyExists As Boolean = Not String.IsNullOrEmpty(CStr(opts.Item("proxyserver")))

        If proxyExists Then
            Dim proxyuser As String = opts.Item("proxyuser")
            Dim proxypwd As String = opts.Item("proxypwd")
            Dim proxyscheme As String
            Dim proxyserver As String
            Dim proxyport As Integer

            If Not useSSL Or opts.Item("proxyserverssl") Is Nothing Then
                proxyscheme = "http"
                proxyport = 80
                proxyserver = opts.Item("proxyserver")
            Else
                proxyscheme = "https"
                proxyport = 443
                proxyserver = opts.Item("proxyserverssl")
            End If

            ' A value without a colon gets the scheme's default port, so host becomes host:80,
            ' while a value that already reads host:8080 is kept.
            If Not proxyserver.Contains(":") Then
                proxyserver += ":" & proxyport
            End If

            Dim credentials As NetworkCredential = Nothing
            If proxyuser IsNot Nothing Then
                If Not proxyuser.Contains("\") Then
                    credentials = New NetworkCredential(proxyuser, proxypwd)
                Else
                    Dim k As Integer = proxyuser.IndexOf("\"c)
                    Dim domain As String = Left(proxyuser, k)
                    proxyuser = Mid(proxyuser, k + 2)
                    credentials = New NetworkCredential(proxyuser, proxypwd, domain)
                End If
            End If

            Dim proxyurl As String = proxyscheme + "://" + proxyserver + "/"

            If credentials IsNot Nothing Then
                WebRequest.DefaultWebProxy = New WebProxy(proxyurl, False, Nothing, credentials)
            Else
                WebRequest.DefaultWebProxy = New WebProxy(proxyurl, False, Nothing, CredentialCache.DefaultCredentials)
            End If
        Else
            ' With no proxy option, the existing default proxy object stays in place and only its
            ' credentials are replaced.
            WebRequest.DefaultWebProxy.Credentials = CredentialCache.DefaultCredentials
        End If

        Return proxyExists

    End Function

End Class
