' Provides a COM-registered database manager for the United Nations SDMX web service, presented as
' one read-only database called UN. GetAttributes drives the setup: the client string goes through
' ParseClientInfo, the resulting options reach SetProxyServer, which changes the default proxy
' shared by the whole process, and a fixed attribute string is returned. OpenDb builds a new
' SDMXServerDatabase on the fixed server address each time. The remaining interface members do
' nothing or return False or Nothing.
Imports System.Net
Imports System.Runtime.InteropServices

''' <summary>
''' Database manager to connect to the UN SDMX Database.
''' </summary>
''' <remarks>
''' This database manager connects to an existing web-based SDMX database 
''' provided by the United Nations.  No database(s) need to be created.
''' </remarks>
<ClassInterface(ClassInterfaceType.None)>
<ComVisible(True)>
<ProgId(SDMXUNDatabaseManager.myProgId)>
Public Class SDMXUNDatabaseManager
    Implements EViewsEdx.IDatabaseManager
    ''' <summary>
    ''' Referenced by the ProgId attribute on the class, so this string is the name COM clients use
    ''' to create the manager.
    ''' </summary>
    Public Const myProgId As String = "GalnoRiaUN.DatabaseManager"
    ''' <summary>
    ''' Uses plain http, unlike the other two managers. The same value appears in the server
    ''' attribute and in each SDMXServerDatabase.
    ''' </summary>
    Private defaultServerUrl As String = "http://data.un.org/WS/rest"
    ''' <summary>
    ''' The &lt;AGENCY_ID&gt; marker is passed unchanged to SDMXServerDatabase; nothing in this
    ''' class fills it in.
    ''' </summary>
    Private allDataSetsUrl As String = "/dataflow/<AGENCY_ID>/"

    ''' <summary>
    ''' No-op, so search patterns are used exactly as entered.
    ''' </summary>
    Sub AdjustSearchNamePattern(ByRef objectIdPattern As String) Implements EViewsEdx.IDatabaseManager.AdjustSearchNamePattern
    End Sub

    Sub Close() Implements EViewsEdx.IDatabaseManager.Close
    End Sub

    Function ConfigurePreferences(server As String, username As String, password As String, ByRef prefs As String) As Boolean Implements EViewsEdx.IDatabaseManager.ConfigurePreferences
        Return False
    End Function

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

        ParseClientInfo(appName, appVersion, buildDate, opts, clientInfo)
        ' The Boolean result is ignored; a proxy is installed only when the client options name
        ' one.
        SetProxyServer(opts, False)
        ' The attribute string names UN as both the type and the only dbid, and readonly with
        ' nocreate agrees with the False results of the copy, delete and rename members. The sig
        ' and features values are literal text passed through as is.
        GetAttributes = "name=UN," &
                " description=United Nations SDMX Database," &
                " type=UN," &
                " server=" + defaultServerUrl + "," &
                "dbids, dbid=UN,nocreate, readonly," &
                " features=0x80000000," &
                " sig=36Y2VCTR5G38N41T8UPQHZEPP," &
                " results_already_filtered," &
                " search=browser," &
                " searchattr=name,dotnet=46,minver=100"
    End Function

    Function GetDatabaseIds(server As String, username As String, password As String) As Object Implements EViewsEdx.IDatabaseManager.GetDatabaseIds
        Return Nothing
    End Function

    Function OpenDb(databaseId As String, oc_mode As EViewsEdx.OpenCreateMode, rw_mode As EViewsEdx.ReadWriteMode, server As String, username As String, password As String) As EViewsEdx.IDatabase Implements EViewsEdx.IDatabaseManager.OpenDb
        ' databaseId is the only argument used; the server, credentials and modes are ignored.
        ' Names are converted to lower case, with DataEncodingType.None and no data browser
        ' address.
        Return New SDMXServerDatabase(databaseId, defaultServerUrl, allDataSetsUrl, DataSourceCaseConvert.Lower, DataEncodingType.None, Nothing, "")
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

            While l > 0
                ' Substring(l - 1) returns the last Len - l + 1 characters, so as l counts down
                ' from the token length, the suffixes grow one character wider on each pass.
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
            ' When no build date token is present, buildDate becomes DateTime.MinValue rather than
            ' staying unset.
            buildDate = CDate(args(1))
        Else
            buildDate = [DateTime].MinValue
        End If

        opts = New Hashtable()
        If args.Count >= 3 Then
            Dim optString As String = args(2)
            ' And does not short-circuit, but Left and Right return whatever is there for short
            ' input. A token such as (x) passes, while () or a bare word is skipped.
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

    ''' <summary>
    ''' Changes WebRequest.DefaultWebProxy for the entire process, not just this connector. Returns
    ''' True only when a proxyserver option with a value exists.
    ''' </summary>
    Public Function SetProxyServer(ByRef opts As Hashtable, useSSL As Boolean) As Boolean
        ' A missing key makes Hashtable.Item return Nothing, and CStr keeps it Nothing, so an
        ' absent option and proxyserver= with no value both count as no proxy.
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

            ' Explicit credentials come from proxyuser and proxypwd; otherwise the new proxy uses
            ' the process's default credentials. BypassProxyOnLocal False sends local addresses
            ' through the proxy too.
            If credentials IsNot Nothing Then
                WebRequest.DefaultWebProxy = New WebProxy(proxyurl, False, Nothing, credentials)
            Else
                WebRequest.DefaultWebProxy = New WebProxy(proxyurl, False, Nothing, CredentialCache.DefaultCredentials)
            End If
        Else
            WebRequest.DefaultWebProxy.Credentials = CredentialCache.DefaultCredentials
        End If

        Return proxyExists
    End Function

End Class
