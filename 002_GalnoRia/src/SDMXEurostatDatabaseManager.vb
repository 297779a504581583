' Exposes a COM-visible database manager, created by its ProgId, that connects its host to
' Eurostat's SDMX 2.1 web service. GetAttributes parses the host's client-info string, applies any
' proxy options to the process-wide default web proxy, and returns a fixed attribute string naming
' the server. OpenDb fills the agency placeholder in the dataflow path and passes the server URL,
' data browser URL, gzip encoding and query parameters to a new SDMXServerDatabase. Copy, delete,
' rename, naming and preference members do nothing or return False or Nothing, in line with the
' readonly and nocreate attributes.
Imports EViewsEdx
Imports System.Collections
Imports System.Net
Imports System.Runtime.InteropServices
Imports System.Linq
Imports Newtonsoft.Json
Imports System.Collections.Generic


<ProgId(SDMXEurostatDatabaseManager.myProgId)>
<ClassInterface(ClassInterfaceType.None)>
<ComVisible(True)>
Public Class SDMXEurostatDatabaseManager
    Implements IDatabaseManager


    Public Const myProgId As String = "GalnoRiaEurostat.DatabaseManager"

    Dim defaultServerUrl As String = "https://ec.europa.eu/eurostat/api/dissemination/sdmx/2.1"
    Dim dataBrowserBaseUrl As String = "https://ec.europa.eu/eurostat/databrowser"
    ''' <summary>
    ''' OpenDb replaces the "/&lt;AGENCY_ID&gt;" placeholder in this field itself, so later calls
    ''' find no placeholder and leave it unchanged.
    ''' </summary>
    Dim allDataSetsUrl As String = "/dataflow/<AGENCY_ID>/all/latest"
    Dim defaultEncodingType As DataEncodingType = DataEncodingType.Gzip
    ''' <summary>
    ''' Each database opened by OpenDb receives this same dictionary instance.
    ''' </summary>
    Private defaultQueryParameters As Dictionary(Of String, String) = New Dictionary(Of String, String) From {
        {"compressed", "true"}
    }

    ''' <summary>
    ''' Splits clientInfo on spaces: the first token gives name and version, the second a build
    ''' date, and the third an optional parenthesised, comma-separated option list.
    ''' </summary>
    Public Shared Sub ParseClientInfo(ByRef appName As String, ByRef appVersion As Double, ByRef buildDate As Date,
                                  ByRef opts As Hashtable, ByVal clientInfo As String)
        Dim appInfo() As String = clientInfo.Split(" "c)
        If appInfo.Count >= 1 Then
            Dim s As String = appInfo(0)
            Dim i As Integer = Len(s)
            appVersion = -1
            ' Scans suffixes from shortest to longest and keeps the last numeric one, so "App13"
            ' tries "3", then "13", and ends with appName "App" and version 13. If no suffix is
            ' numeric, version stays -1 and appName keeps its passed-in value.
            Do While i > 0
                Dim ss As String = s.Substring(i - 1)
                If IsNumeric(ss) Then
                    appName = Left(s, i - 1)
                    appVersion = CDbl(ss)
                End If
                i = i - 1
            Loop
        Else
            appName = Nothing
            appVersion = -1
        End If

        If appInfo.Count >= 2 Then
            ' CDate throws if the second token cannot be read as a date.
            buildDate = CDate(appInfo(1))
        Else
            buildDate = Nothing
        End If

        opts = New Hashtable
        If appInfo.Count >= 3 Then
            Dim s As String = appInfo(2)
            ' Options count only when the token is wrapped in parentheses around at least one
            ' character, for example "(proxyserver=host,proxyuser=dom\name)".
            If s.Length > 2 And Left(s, 1) = "(" And Right(s, 1) = ")" Then
                s = Mid(s, 2, Len(s) - 2)
                Dim sv As String() = s.Split(","c)
                For Each ss As String In sv
                    ss = Trim(ss)
                    Dim i As Integer = ss.IndexOf("=")
                    Dim key As String
                    Dim value As String
                    If i >= 0 Then
                        key = Trim(Left(ss, i))
                        ' Mid is 1-based and i is a 0-based index, so i + 2 starts just after the
                        ' "=".
                        value = Trim(Mid(ss, i + 2))
                    Else
                        key = ss
                        value = Nothing
                    End If
                    ' Hashtable.Add throws on a repeated key, and a key without "=" is stored with
                    ' a value of Nothing.
                    opts.Add(key, value)
                Next
            End If
        End If

    End Sub

    Public Function SetProxyServer(ByRef opts As Hashtable, useSSL As Boolean) As Boolean
        Dim proxyIsUsed As Boolean
        ' A missing Hashtable key reads as Nothing, so a proxyserver option with a value alone
        ' turns the proxy on.
        If Not String.IsNullOrEmpty(CStr(opts("proxyserver"))) Then
            Dim username As String = opts("proxyuser")
            Dim password As String = opts("proxypwd")
            Dim protocol As String
            Dim defaultProxyServerPort As Integer
            Dim proxyServerName As String
            ' The SSL server is used only when useSSL is set and a proxyserverssl option exists.
            ' Otherwise plain HTTP is used on port 80 with proxyserver.
            If Not useSSL Or opts("proxyserverssl") Is Nothing Then
                protocol = "http"
                defaultProxyServerPort = 80
                proxyServerName = opts("proxyserver")
            Else
                protocol = "https"
                defaultProxyServerPort = 443
                proxyServerName = opts("proxyserverssl")
            End If

            ' For example, "proxy" becomes "proxy:80", while "proxy:8080" is kept as given.
            If Not proxyServerName.Contains(":") Then proxyServerName = proxyServerName & ":" & defaultProxyServerPort

            Dim credentials As NetworkCredential = Nothing
            If username IsNot Nothing Then
                If Not username.Contains("\") Then
                    credentials = New NetworkCredential(username, password)
                Else
                    ' "dom\name" gives domain "dom" and user "name". Mid skips the backslash
                    ' itself.
                    Dim i As Integer = username.IndexOf("\"c)
                    Dim u As String = Left(username, i)
                    username = Mid(username, i + 2)
                    credentials = New NetworkCredential(username, password, u)
                End If

            End If

            Dim proxyServer As String = protocol & "://" & proxyServerName & "/"

            If credentials IsNot Nothing Then
                ' DefaultWebProxy is process-wide, so this proxy applies to every later WebRequest
                ' that does not set its own proxy. The proxy is not bypassed for local addresses.
                WebRequest.DefaultWebProxy = New WebProxy(proxyServer, False, Nothing, credentials)
            Else
                WebRequest.DefaultWebProxy = New WebProxy(proxyServer, False, Nothing, CredentialCache.DefaultCredentials)
            End If
            proxyIsUsed = True
        Else
            ' Even without a proxy option, the existing default proxy is given the current user's
            ' credentials.
            WebRequest.DefaultWebProxy.Credentials = CredentialCache.DefaultCredentials
            proxyIsUsed = False
        End If

        Return proxyIsUsed
    End Function

    Public Function ConfigurePreferences(server As String, username As String, password As String, ByRef prefs As String) As Boolean Implements IDatabaseManager.ConfigurePreferences
        Return False
    End Function

    Public Function CopyDb(srcDatabaseId As String, destDatabaseId As String, server As String, username As String, password As String, overwrite As Boolean) As Boolean Implements IDatabaseManager.CopyDb
        Return False
    End Function

    Public Function DeleteDb(databaseId As String, server As String, username As String, password As String) As Boolean Implements IDatabaseManager.DeleteDb
        Return False
    End Function

    Public Function GetAttributes(clientInfo As String) As Object Implements IDatabaseManager.GetAttributes
        Dim appName As String = Nothing
        Dim builddate As Date
        Dim opts As Hashtable = Nothing
        Dim appVersion As Double
        ParseClientInfo(appName, appVersion, builddate, opts, clientInfo)
        Dim useSSL As Boolean = False
        ' useSSL is fixed at False, so this path always chooses the HTTP proxy server and port 80.
        Dim proxyIsUsed As Boolean = SetProxyServer(opts, useSSL)


        ' The attributes are a fixed comma-separated list, and only the server value comes from a
        ' field.
        Dim attributes As String =
        "name=Eurostat, description=Eurostat SDMX Database, type=eurostat, server=" & defaultServerUrl & ",dbids, dbid=Eurostat,nocreate, readonly, features=0x80000000, sig=322DDF8EZ746K8M4G19UFH4VP, results_already_filtered, search=browser, searchattr=name,dotnet=46,minver=100"
        Return attributes
    End Function

    Public Function GetDatabaseIds(server As String, username As String, password As String) As Object Implements IDatabaseManager.GetDatabaseIds
        Return Nothing
    End Function

    Public Function OpenDb(databaseId As String, oc_mode As OpenCreateMode, rw_mode As ReadWriteMode, server As String, username As String, password As String) As IDatabase Implements IDatabaseManager.OpenDb
        allDataSetsUrl = Replace(allDataSetsUrl, "/<AGENCY_ID>", "/ESTAT")
        ' Results are requested with lower-case conversion and gzip encoding.
        Return New SDMXServerDatabase(databaseId, defaultServerUrl, allDataSetsUrl, DataSourceCaseConvert.Lower, defaultEncodingType, defaultQueryParameters, dataBrowserBaseUrl)
    End Function

    Public Function ProposeName(ByRef objectId As String, destFormat As DbFormat, destFreqInfo As String) As Boolean Implements IDatabaseManager.ProposeName
        Return False
    End Function

    Public Function RenameDb(srcDatabaseId As String, destDatabaseId As String, server As String, username As String, password As String) As Boolean Implements IDatabaseManager.RenameDb
        Return False
    End Function

    Public Sub SetPreferences(prefs As String) Implements IDatabaseManager.SetPreferences
    End Sub

    Public Sub AdjustSearchNamePattern(ByRef objectIdPattern As String) Implements IDatabaseManager.AdjustSearchNamePattern
    End Sub

    Public Sub Close() Implements IDatabaseManager.Close
    End Sub

End Class
