' Registers the ABS SDMX service with EViews as a COM database manager that is read-only and
' cannot create databases. EViews calls GetAttributes first: it parses the client information
' string into options, installs any proxy found there on the process-wide default web proxy, and
' returns the attribute list. OpenDb then builds an SDMXServerDatabase from the fixed server and
' dataflow fields. The copy, delete, rename, naming and preference methods do nothing, and those
' with a result report False.
Imports EViewsEdx
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Net


''' <summary>
''' Implements EViews extension class that manages SDMX online databases.
''' </summary>
<System.Runtime.InteropServices.ComVisible(True)>
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)>
<System.Runtime.InteropServices.ProgId(SDMXABSDatabaseMgr.myProgId)>
Public Class SDMXABSDatabaseMgr
    Implements EViewsEdx.IDatabaseManager

    ''' <summary>
    ''' Kept as a constant because the ProgId attribute on the class reads it; it is the COM name
    ''' under which this class is registered and created.
    ''' </summary>
    Public Const myProgId As String = "GalnoRiaABS.DatabaseManager"
    Dim defaultServerUrl As String = "https://api.data.abs.gov.au"
    ''' <summary>
    ''' OpenDb passes this path unchanged to SDMXServerDatabase; nothing in this class replaces the
    ''' &lt;AGENCY_ID&gt; token.
    ''' </summary>
    Dim allDataSetsUrl As String = "/dataflow/<AGENCY_ID>/"

    Public Sub AdjustSearchNamePattern(ByRef objectIdPattern As String) Implements EViewsEdx.IDatabaseManager.AdjustSearchNamePattern
        ' do nothing Is all Is good
    End Sub

    Public Sub Close() Implements EViewsEdx.IDatabaseManager.Close
        'Nothing to do, this object has a good sense of the cleanup.
    End Sub

    Public Function ConfigurePreferences(server As String, username As String, password As String, ByRef prefs As String) As Boolean Implements EViewsEdx.IDatabaseManager.ConfigurePreferences
        Return False
    End Function

    Public Function CopyDb(srcDatabaseId As String, destDatabaseId As String, server As String, username As String, password As String, overwrite As Boolean) As Boolean Implements EViewsEdx.IDatabaseManager.CopyDb
        Return False
    End Function

    Public Function DeleteDb(databaseId As String, server As String, username As String, password As String) As Boolean Implements EViewsEdx.IDatabaseManager.DeleteDb
        Return False
    End Function

    Public Function GetAttributes(clientInfo As String) As Object Implements EViewsEdx.IDatabaseManager.GetAttributes
        Dim appName As String = Nothing
        Dim appVersion As Double
        Dim buildDate As DateTime
        Dim opts As Hashtable = Nothing
        ' Only opts is read after this call; a second client token that is not a date makes CDate
        ' throw, which aborts GetAttributes.
        SDMXABSDatabaseMgr.ParseClientInfo(appName, appVersion, buildDate, opts, clientInfo)
        SetProxyServer(opts, False)

        ' server= echoes defaultServerUrl, so changing that field changes what EViews is told;
        ' nocreate and readonly agree with the write methods that only return False.
        Dim Attributes As String = "name=ABS, description=ABS SDMX Database, " &
            "type=ABS, " &
            "server=" & defaultServerUrl & "," &
            "dbids, dbid=ABS" & "," &
            "nocreate, readonly, " &
            "features=0x80000000" & ", " &
            "sig=32ZG78EDKCSP54QAAP9AYV620, results_already_filtered, search=browser, searchattr=name,dotnet=46" & "," &
            "minver=100"
        Return Attributes
    End Function

    ''' <summary>
    ''' Implement this function to return a list of database identifiers.
    ''' </summary>
    Public Function GetDatabaseIds(server As String, username As String, password As String) As Object Implements EViewsEdx.IDatabaseManager.GetDatabaseIds
        'Return Nothing if there is no eligible database found. 
        Return Nothing
    End Function

    Public Function OpenDb(databaseId As String, oc_mode As EViewsEdx.OpenCreateMode, rw_mode As EViewsEdx.ReadWriteMode, server As String, username As String, password As String) As EViewsEdx.IDatabase Implements EViewsEdx.IDatabaseManager.OpenDb
        ' A new database object is built on each call. Only databaseId is forwarded, while the
        ' modes, server and credentials are ignored in favour of the fixed fields.
        Return New SDMXServerDatabase(databaseId, defaultServerUrl, allDataSetsUrl, DataSourceCaseConvert.Upper, DataEncodingType.None, Nothing, "")
    End Function

    Public Function ProposeName(ByRef objectId As String, destFormat As EViewsEdx.DbFormat, destFreqInfo As String) As Boolean Implements EViewsEdx.IDatabaseManager.ProposeName
        Return False
    End Function

    Public Function RenameDb(srcDatabaseId As String, destDatabaseId As String, server As String, username As String, password As String) As Boolean Implements EViewsEdx.IDatabaseManager.RenameDb
        Return False
    End Function

    Public Sub SetPreferences(prefs As String) Implements EViewsEdx.IDatabaseManager.SetPreferences
    End Sub

    ' Parse specific options passed to the object with "-d: clientInfo=""..."" command.
    Public Shared Sub ParseClientInfo(ByRef appName As String, ByRef appVersion As Double, ByRef buildDate As DateTime, ByRef opts As Hashtable, clientInfo As String)
        ' Parse clientInfo proper.
        Dim clientArr() As String = clientInfo.Split({" "c})
        If clientArr.Count >= 1 Then
            ' First arg is AppName and possibly AppVersion
            Dim arg1 As String = clientArr(0)
            ' Suffixes of the first token are tried from shortest to longest, and each numeric one
            ' overwrites the earlier result, so the longest wins. For EViews13, i=8 gives EViews1
            ' and 3, i=7 gives EViews and 13, and longer suffixes such as s13 are not numeric,
            ' leaving EViews and 13.
            Dim i As Integer = Len(arg1)
            appVersion = -1
            While i > 0
                Dim s As String = arg1.Substring(i - 1)
                If IsNumeric(s) Then
                    appName = Left(arg1, i - 1)
                    appVersion = CDbl(s)
                End If
                i -= 1
            End While
        Else
            appName = Nothing
            appVersion = -1
        End If

        ' CDate follows the current culture and throws InvalidCastException on a token that is not
        ' a date.
        If clientArr.Count >= 2 Then
            ' 2nd arg is BuildDate
            buildDate = CDate(clientArr(1))
        Else
            buildDate = DateTime.MinValue
        End If

        opts = New Hashtable
        If clientArr.Count >= 3 Then
            ' 3rd parameters and the rest are client options
            Dim arg3 As String = clientArr(2)
            ' Only the third space-separated token is read, so the option list must contain no
            ' spaces: (proxyserver=host,proxyuser=u) is parsed, but a space after the comma splits
            ' it so that no single token both opens and closes, leaving opts empty.
            If arg3.Length > 2 And Left(arg3, 1) = "(" And Right(arg3, 1) = ")" Then
                arg3 = Mid(arg3, 2, Len(arg3) - 2)
                For Each opt As String In arg3.Split(","c)
                    opt = Trim(opt)
                    Dim j As Integer = opt.IndexOf("=")
                    Dim key As String
                    Dim value As String
                    If j >= 0 Then
                        key = Trim(Left(opt, j))
                        ' IndexOf is zero-based and Mid one-based, so j + 2 starts just after the
                        ' '='. For proxyserver=host:8080, j is 11 and the value read from position
                        ' 13 is host:8080.
                        value = Trim(Mid(opt, j + 2))
                    Else
                        key = opt
                        value = Nothing
                    End If
                    ' Hashtable.Add throws ArgumentException on a repeated key, and keys are
                    ' compared case-sensitively, so ProxyServer would not match the lowercase
                    ' names looked up later.
                    opts.Add(key, value)
                Next
            End If
        End If

    End Sub


    ''' <summary>
    ''' Specify the proxy server for the current request.
    ''' </summary>
    ''' <param name="useSSL">When True, the "proxyserverssl" option is requested.</param>
    ''' <returns>Indicates if a proxy was installed or not (then the default proxy is used)</returns>
    Public Function SetProxyServer(ByRef opts As Hashtable, useSSL As Boolean) As Boolean
        ' A missing key and a key written without '=' both read back as Nothing, and either one
        ' skips proxy installation.
        If Not String.IsNullOrEmpty(CStr(opts.Item("proxyserver"))) Then

            ' Set default proxy according to eviews settings
            Dim proxyUser As String = CStr(opts.Item("proxyuser"))
            Dim proxyPwd As String = CStr(opts.Item("proxypwd"))

            Dim proxyServer As String
            Dim proxyminport As Integer
            Dim proxyProt As String
            If Not useSSL Or opts.Item("proxyserverssl") Is Nothing Then
                proxyProt = "http"
                proxyminport = 80
                proxyServer = CStr(opts.Item("proxyserver"))
            Else
                proxyProt = "https"
                proxyminport = 443
                proxyServer = CStr(opts.Item("proxyserverssl"))
            End If
            ' The default port is appended only when no colon is present: proxyhost becomes
            ' proxyhost:80, while proxyhost:3128 is kept.
            If Not proxyServer.Contains(":") Then
                proxyServer &= ":" & CStr(proxyminport)
            End If
            Dim creds As NetworkCredential = Nothing
            If proxyUser IsNot Nothing Then
                If Not proxyUser.Contains("\") Then
                    creds = New NetworkCredential(proxyUser, proxyPwd)
                Else
                    Dim pos As Integer = proxyUser.IndexOf("\"c)
                    Dim authDomain As String = Left(proxyUser, pos)
                    proxyUser = Mid(proxyUser, pos + 2)
                    creds = New NetworkCredential(proxyUser, proxyPwd, authDomain)
                End If
            End If
            Dim proxystr As String = proxyProt & "://" & proxyServer & "/"
            If creds IsNot Nothing Then
                ' Replaces the process-wide default proxy, so later web requests in the process
                ' that use the default proxy go through it. bypassOnLocal is False and there is no
                ' bypass list.
                WebRequest.DefaultWebProxy = New WebProxy(proxystr, False, Nothing, creds)
            Else
                WebRequest.DefaultWebProxy = New WebProxy(proxystr, False, Nothing, CredentialCache.DefaultCredentials)
            End If
            Return True
        End If
        ' With no proxy option, the current default proxy stays in place, including one installed
        ' by an earlier call, and only its credentials are replaced with those of the current
        ' security context.
        WebRequest.DefaultWebProxy.Credentials = CredentialCache.DefaultCredentials
        Return False
    End Function

End Class
