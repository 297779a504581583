' Exposes a read-only Statistics Canada database to the host application through IDatabaseManager.
' GetAttributes parses the client info string, applies any proxy options to the process-wide
' WebRequest.DefaultWebProxy, and returns a fixed descriptor string. OpenDb returns an
' SDMXServerDatabase built from fixed server, data-set list and data-browser URLs. The create,
' copy, rename, delete and preference members report failure, return Nothing or do nothing. A
' proxy set during GetAttributes applies to any later request that relies on WebRequest's default
' proxy.
Imports EViewsEdx

<Runtime.InteropServices.ProgIdAttribute("GalnoRiaStatCan.DatabaseManager")> _
<Runtime.InteropServices.ClassInterface(Runtime.InteropServices.ClassInterfaceType.None), _
Runtime.InteropServices.ComVisible(True)> _
Public Class SDMXStatCanDbMgr
    Implements IDatabaseManager

    ''' <summary>
    ''' Same string as the ProgId attribute on the class.
    ''' </summary>
    Public Const myProgId = "GalnoRiaStatCan.DatabaseManager"

    ''' <summary>
    ''' Every opened database uses this server, and GetAttributes reports it as server=.
    ''' </summary>
    Dim defaultServerUrl As String = "https://www150.statcan.gc.ca/t1/wds"
    Dim dataBroswerBaseUrl As String = "https://www150.statcan.gc.ca/n1/en/type/data"
    ''' <summary>
    ''' Relative path passed to SDMXServerDatabase together with defaultServerUrl.
    ''' </summary>
    Dim allDataSetsUrl As String = "/rest/getAllCubesList"


    Public Sub AdjustSearchNamePattern(ByRef objectIdPattern As String) Implements IDatabaseManager.AdjustSearchNamePattern
        '### With most database systems, you don't need to do anything here.
    End Sub

    Public Sub Close() Implements IDatabaseManager.Close
        '### With most database managers, you don't need to do anything here.
    End Sub

    Public Function ConfigurePreferences(ByVal server As String, ByVal username As String, ByVal password As String, ByRef prefs As String) As Boolean Implements IDatabaseManager.ConfigurePreferences
        Return False
    End Function

    Public Function CopyDb(ByVal srcDatabaseId As String, ByVal destDatabaseId As String, ByVal server As String, ByVal username As String, ByVal password As String, ByVal overwrite As Boolean) As Boolean Implements IDatabaseManager.CopyDb
        Return False
    End Function

    Public Function DeleteDb(ByVal databaseId As String, ByVal server As String, ByVal username As String, ByVal password As String) As Boolean Implements IDatabaseManager.DeleteDb
        Return False
    End Function

    ''' <summary>
    ''' Runs ParseClientInfo, then SetProxyServer with useSSL False, so only the "proxyserver"
    ''' option is used, never "proxyserverssl". The proxy change affects the whole process.
    ''' </summary>
    Public Function GetAttributes(ByVal clientInfo As String) As Object Implements IDatabaseManager.GetAttributes
        Dim appName As String = Nothing
        Dim appVer As Double
        Dim appBuildDate As Date
        Dim opts As Collections.Hashtable = Nothing
        ParseClientInfo(appName, appVer, appBuildDate, opts, clientInfo)
        SetProxyServer(opts, False)

        ' Comma-separated descriptor; the only computed part is the server value, taken from
        ' defaultServerUrl.
        Return ("name=StatCan, description=Statistics Canada SDMX Database, type=statcan, server=" + defaultServerUrl + ",dbids, dbid=StatCan,nocreate, readonly, features=0x80000000, results_already_filtered, search=browser, searchattr=name,dotnet=46,minver=100")

    End Function

    Public Function GetDatabaseIds(ByVal server As String, ByVal username As String, ByVal password As String) As Object Implements IDatabaseManager.GetDatabaseIds
        Return Nothing
    End Function

    ''' <summary>
    ''' The mode, server and credential arguments are ignored. The database always targets
    ''' defaultServerUrl, with no case conversion or data encoding.
    ''' </summary>
    Public Function OpenDb(ByVal databaseId As String, ByVal oc_mode As OpenCreateMode, ByVal rw_mode As ReadWriteMode, ByVal server As String, ByVal username As String, ByVal password As String) As IDatabase Implements IDatabaseManager.OpenDb
        Return New SDMXServerDatabase(databaseId, defaultServerUrl, allDataSetsUrl, DataSourceCaseConvert.None, DataEncodingType.None, Nothing, dataBroswerBaseUrl)
    End Function

    Public Function ProposeName(ByRef objectId As String, ByVal destFormat As DbFormat, ByVal destFreqInfo As String) As Boolean Implements IDatabaseManager.ProposeName
        Return False ' Return true if you modified objectId
    End Function

    Public Function RenameDb(ByVal srcDatabaseId As String, ByVal destDatabaseId As String, ByVal server As String, ByVal username As String, ByVal password As String) As Boolean Implements IDatabaseManager.RenameDb
        Return False
    End Function

    Public Sub SetPreferences(ByVal prefs As String) Implements IDatabaseManager.SetPreferences
    End Sub

    ''' <summary>
    ''' clientInfo is split on single spaces into a name with its version, a build date, and an
    ''' optional parenthesised option list; tokens after the third are ignored. opts is always
    ''' replaced with a new table.
    ''' </summary>
    Public Shared Sub ParseClientInfo(ByRef appName As String, ByRef appVersion As Double, ByRef buildDate As Date, ByRef opts As Collections.Hashtable, ByVal clientInfo As String)
        Dim m() As String, s, t As String
        Dim i As Integer, n As Integer

        m = clientInfo.Split(" "c)

        If m.Count >= 1 Then ' help out old EViews versions that don't send the version info
            s = m(0)
            n = Len(s)
            appVersion = -1.0
            ' The first token is scanned from its end, and each numeric suffix overwrites the
            ' previous result, so the longest one wins. For "App10.1" the suffixes "1", ".1" and
            ' "0.1" are passed, then "10.1" gives name "App" and version 10.1. With no numeric
            ' suffix the name is left unchanged and the version stays -1.
            For i = n To 1 Step -1
                t = s.Substring(i - 1)
                If IsNumeric(t) Then
                    appName = Left(s, i - 1)
                    appVersion = t
                End If
            Next
        Else
            appName = Nothing
            appVersion = -1
        End If
        If m.Count >= 2 Then
            ' Converted implicitly, so a second token that is not a valid date throws
            ' InvalidCastException.
            buildDate = m(1)
        Else
            buildDate = Date.MinValue
        End If

        opts = New Collections.Hashtable()

        If m.Count >= 3 Then
            s = m(2)
            ' Because clientInfo was split on spaces, the option list must contain none.
            ' "(a=1,b=2)" is parsed, but "(a=1, b=2)" yields the token "(a=1," and no options.
            If s.Length > 2 And Left(s, 1) = "(" And Right(s, 1) = ")" Then
                s = Mid(s, 2, Len(s) - 2)
                m = s.Split(","c)
                For Each t In m
                    t = Trim(t)
                    i = t.IndexOf("=")
                    If i >= 0 Then
                        s = Trim(Left(t, i))
                        t = Trim(Mid(t, i + 2))
                    Else
                        s = t
                        t = Nothing
                    End If
                    opts.Add(s, t)
                Next

            End If
        End If


    End Sub

    ''' <summary>
    ''' When a proxyserver option is present, installs a new process-wide WebRequest.DefaultWebProxy
    ''' and returns True. Otherwise it keeps the current default proxy, gives it the default
    ''' credentials and returns False.
    ''' </summary>
    Function SetProxyServer(ByRef opts As Collections.Hashtable, ByVal useSSL As Boolean) As Boolean

        If Not String.IsNullOrEmpty(CStr(opts("proxyserver"))) Then
            Dim proxyuser As String = opts("proxyuser")
            Dim proxypwd As String = opts("proxypwd")
            Dim proxyproto As String
            Dim proxyport As Integer
            Dim proxyserver As String
            ' The SSL server and port 443 are used only when useSSL is True and proxyserverssl is
            ' present.
            If Not useSSL Or opts("proxyserverssl") Is Nothing Then
                proxyproto = "http"
                proxyport = 80
                proxyserver = opts("proxyserver")
            Else
                proxyproto = "https"
                proxyport = 443
                proxyserver = opts("proxyserverssl")
            End If
            If Not proxyserver.Contains(":") Then
                proxyserver = proxyserver & ":" & proxyport
            End If
            Dim creden As Net.NetworkCredential = Nothing
            If proxyuser IsNot Nothing Then
                If Not proxyuser.Contains("\") Then
                    creden = New Net.NetworkCredential(proxyuser, proxypwd)
                Else
                    Dim loc As Integer = proxyuser.IndexOf("\"c)
                    Dim domain As String = Left(proxyuser, loc)
                    proxyuser = Mid(proxyuser, loc + 2)
                    creden = New Net.NetworkCredential(proxyuser, proxypwd, domain)
                End If
            End If

            Dim proxyURL As String = proxyproto + "://" & proxyserver + "/"

            If creden IsNot Nothing Then
                ' The bypass-on-local flag is False, so local addresses also go through the proxy.
                Net.WebRequest.DefaultWebProxy = New Net.WebProxy(proxyURL, False, Nothing, creden)
            Else
                Net.WebRequest.DefaultWebProxy = New Net.WebProxy(proxyURL, False, Nothing, Net.CredentialCache.DefaultCredentials)
            End If
            Return True
        Else
            Net.WebRequest.DefaultWebProxy.Credentials = Net.CredentialCache.DefaultCredentials
            Return False
        End If

    End Function


End Class
