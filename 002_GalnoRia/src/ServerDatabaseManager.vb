' A COM-visible manager that the host creates by ProgId to reach folders of SDMX-ML files.
' GetAttributes parses the host's client info with ParseClientInfo, applies any proxy options
' through SetProxyServer, and returns a fixed capability string for a read-only, searchable file
' source. OpenDb treats the database id as a folder path and wraps it in a new FileDatabase. The
' remaining management calls create, copy, rename or configure nothing; they answer False or
' Nothing, or simply return.
Imports System
Imports System.Windows.Forms
Imports EViewsEdx
Imports System.IO
Imports System.Xml
Imports System.Collections
Imports System.Runtime.InteropServices


''' <include file="Doc.xml" path="docs/members[@name='ServerDatabaseManager']/ServerDatabaseManager/*" />
<ProgId("GalnoRia.DatabaseManager")> ' when registering add: /f ProgID:GalnoRia.DatabaseManager
<ClassInterface(ClassInterfaceType.None)>
<ComVisible(True)>
Public Class ServerDatabaseManager
    Implements IDatabaseManager

    ''' <summary>
    ''' Must match the ProgId attribute on the class.
    ''' </summary>
    Public Const myProgId As String = "GalnoRia.DatabaseManager"

    ' Adjust search name pattern.
    ''' <include file="Doc.xml" path="docs/members[@name='ServerDatabaseManager']/AdjustSearchNamePattern/*" />
    Public Sub AdjustSearchNamePattern(ByRef objectIdPattern As String) Implements IDatabaseManager.AdjustSearchNamePattern
        Return
    End Sub

    ' Closes the Db Manager.
    ''' <include file="Doc.xml" path="docs/members[@name='ServerDatabaseManager']/CloseDbManager/*" />
    Public Sub Close() Implements IDatabaseManager.Close
        Return
    End Sub

    ' Displays a dialog containing database settings.
    ''' <include file="Doc.xml" path="docs/members[@name='ServerDatabaseManager']/ConfigurePreferences/*" />
    Public Function ConfigurePreferences(ByVal server As String, ByVal username As String, ByVal password As String, ByRef prefs As String) As Boolean Implements IDatabaseManager.ConfigurePreferences
        ConfigurePreferences = False
    End Function

    ' Copies an existing database.
    ''' <include file="Doc.xml" path="docs/members[@name='ServerDatabaseManager']/CopyDb/*" />
    Public Function CopyDb(ByVal srcDatabaseId As String, ByVal destDatabaseId As String, ByVal server As String, ByVal username As String, ByVal password As String, ByVal overwrite As Boolean) As Boolean Implements IDatabaseManager.CopyDb
        CopyDb = False
    End Function

    ' Deletes an existing database.
    ''' <include file="Doc.xml" path="docs/members[@name='ServerDatabaseManager']/DeleteDb/*" />
    Public Function DeleteDb(ByVal databaseId As String, ByVal server As String, ByVal username As String, ByVal password As String) As Boolean Implements IDatabaseManager.DeleteDb

        DeleteDb = False
    End Function

    ' Gets file attributes.
    ''' <include file="Doc.xml" path="docs/members[@name='ServerDatabaseManager']/GetAttributes/*" />
    Public Function GetAttributes(ByVal clientInfo As String) As Object Implements IDatabaseManager.GetAttributes

        Dim appName As String = Nothing
        Dim appVersion As Double
        Dim buildDate As System.DateTime
        Dim opts As Hashtable = Nothing
        ' ParseClientInfo always assigns a new table to opts, which satisfies SetProxyServer's
        ' need for a non-Nothing table. Because useSSL is False here, only the proxyserver option
        ' can take effect.
        ParseClientInfo(appName, appVersion, buildDate, opts, clientInfo)
        SetProxyServer(opts, False)
        ' A comma-separated capability list read by the host. The search expression the host later
        ' sends is cut at the first "|" by FileDatabase.SearchByAttributes.
        Return "name=SDMX_ML Files, description=SDMX_ML Files, type=sdmx, nocreate, readonly, supports_dir,dbidlabel=SDMX path, search=all|attr,searchattr=name,results_already_filtered, dotnet=46,minver=100"
    End Function

    ' Gets available databases on a server.
    ''' <include file="Doc.xml" path="docs/members[@name='ServerDatabaseManager']/GetDatabaseIds/*" />
    Public Function GetDatabaseIds(ByVal server As String, ByVal username As String, ByVal password As String) As Object Implements IDatabaseManager.GetDatabaseIds
        GetDatabaseIds = Nothing
    End Function

    ' Opens an SdmxParser database instance.
    ''' <include file="Doc.xml" path="docs/members[@name='ServerDatabaseManager']/OpenDb/*" />
    Public Function OpenDb(ByVal databaseId As String, ByVal oc_mode As OpenCreateMode, ByVal rw_mode As ReadWriteMode, ByVal server As String, ByVal username As String, ByVal password As String) As IDatabase Implements IDatabaseManager.OpenDb


        ' Each call builds a new FileDatabase whose parser loads the folder's file list again, so
        ' cached readers are never shared between opened databases.
        Dim db As IDatabase = New FileDatabase(databaseId)
        Return db

    End Function

    ' Proposes a name for a file
    ''' <include file="Doc.xml" path="docs/members[@name='ServerDatabaseManager']/ProposeName/*" />
    Public Function ProposeName(ByRef objectId As String, ByVal destFormat As DbFormat, ByVal destFreqInfo As String) As Boolean Implements IDatabaseManager.ProposeName
        ProposeName = False
    End Function

    ' Renames an existing database.
    ''' <include file="Doc.xml" path="docs/members[@name='ServerDatabaseManager']/RenameDb/*" />
    Public Function RenameDb(ByVal srcDatabaseId As String, ByVal destDatabaseId As String, ByVal server As String, ByVal username As String, ByVal password As String) As Boolean Implements IDatabaseManager.RenameDb

        RenameDb = False
    End Function

    ' Sets Db Manager preferences.
    ''' <include file="Doc.xml" path="docs/members[@name='ServerDatabaseManager']/SetPreferences/*" />
    Public Sub SetPreferences(ByVal prefs As String) Implements IDatabaseManager.SetPreferences
        Return
    End Sub
    ''' <summary>
    ''' Expects client info shaped like "&lt;name&gt;&lt;version&gt; &lt;date&gt; (&lt;options&gt;)"
    ''' and splits it on single spaces. Neither the date nor the option list may contain a space, or
    ''' its parts land in the wrong token.
    ''' </summary>
    Public Shared Sub ParseClientInfo(ByRef appName As String, ByRef appVersion As Double, ByRef buildDate As Date,
                                      ByRef opts As Hashtable, ByVal clientInfo As String)
        Dim items() As String
        items = clientInfo.Split(" "c)

        If items.Count() >= 1 Then
            Dim nameVersion As String = items(0)
            Dim curPos As Integer = Len(nameVersion)

            appVersion = -1

            ' Tries suffixes from shortest to longest, and each numeric suffix overwrites the
            ' previous one, so the longest wins. For "App13", the suffix "3" gives "App1" with
            ' version 3, and then "13" gives "App" with version 13. With no numeric suffix,
            ' appName keeps its incoming value and appVersion stays -1.
            Do While curPos > 0
                Dim tempVersion As String = nameVersion.Substring(curPos - 1)

                If IsNumeric(tempVersion) Then
                    appName = Left(nameVersion, curPos - 1)
                    appVersion = CDbl(tempVersion)
                End If
                curPos = curPos - 1
            Loop
        Else
            appName = Nothing
            appVersion = -1
        End If

        If items.Count() >= 2 Then
            ' CDate parses with the current culture and throws InvalidCastException when the token
            ' is not a date.
            buildDate = CDate(items(1))
        Else
            ' The same value as DateTime.MinValue, used when no second token is present.
            buildDate = #1/1/0001#
        End If

        opts = New Hashtable
        If items.Count() >= 3 Then
            Dim optString As String = items(2)

            ' The token must be more than just "()" and must be wrapped in parentheses, for
            ' example "(proxyserver=host,proxyuser=u)". Otherwise opts stays empty.
            If optString.Length > 2 And Left(optString, 1) = "(" And Right(optString, 1) = ")" Then
                Dim items2() As String
                optString = Mid(optString, 2, Len(optString) - 2)
                items2 = optString.Split(","c)

                For Each optString In items2
                    optString = Trim(optString)
                    Dim index As Integer = optString.IndexOf("=")
                    Dim key As String
                    Dim value As String
                    If index >= 0 Then
                        key = Trim(Left(optString, index))
                        ' index is 0-based while Mid is 1-based, so index + 2 starts just after
                        ' the "=". For "proxyserver=host:8080", index 11 gives Mid from position
                        ' 13, which is "host:8080".
                        value = Trim(Mid(optString, index + 2))
                    Else
                        key = optString
                        value = Nothing
                    End If

                    ' Hashtable.Add throws ArgumentException on a repeated key such as
                    ' "(a=1,a=2)". Keys compare with case, so "ProxyServer" is not "proxyserver".
                    opts.Add(key, value)
                Next
            End If
        End If

    End Sub

    ''' <summary>
    ''' Sets WebRequest.DefaultWebProxy for the whole process. Returns False and leaves the current
    ''' proxy untouched when there is no proxyserver option with a value. opts must not be Nothing.
    ''' </summary>
    Public Function SetProxyServer(ByRef opts As Hashtable, ByVal useSSL As Boolean) As Boolean

        ' A missing key and an empty value both count as no proxy.
        If Not String.IsNullOrEmpty(CStr(opts.Item("proxyserver"))) Then
            Dim proxyuser As String = opts.Item("proxyuser")
            Dim proxypwd As String = opts.Item("proxypwd")
            Dim protocol As String
            Dim portDefault As Integer
            Dim proxyserver As String

            ' Comparison operators bind tighter than Not, so the second part means "proxyserverssl
            ' is Nothing". HTTP is therefore chosen unless useSSL is True and a proxyserverssl
            ' option exists.
            If Not useSSL Or (Not opts.Item("proxyserverssl") Is Nothing = False) Then
                protocol = "http"
                portDefault = 80
                proxyserver = opts.Item("proxyserver")
            Else
                protocol = "https"
                portDefault = 443
                proxyserver = opts.Item("proxyserverssl")
            End If

            ' A server given without a port gets the protocol default, so "proxy.local" becomes
            ' "proxy.local:80".
            If proxyserver.Contains(":") = False Then
                proxyserver += ":" & CStr(portDefault)
            End If

            Dim proxycreds As System.Net.NetworkCredential = Nothing

            If (proxyuser Is Nothing = False) Then
                If proxyuser.Contains("\") = False Then
                    proxycreds = New System.Net.NetworkCredential(proxyuser, proxypwd)
                Else
                    Dim pos As Integer = proxyuser.IndexOf("\"c)
                    Dim domain As String = Left(proxyuser, pos)
                    proxyuser = Mid(proxyuser, pos + 2)
                    proxycreds = New System.Net.NetworkCredential(proxyuser, proxypwd, domain)
                End If
            End If

            Dim proxyuri As String = protocol + "://" + proxyserver + "/"

            If proxycreds Is Nothing = False Then
                ' Local addresses are not bypassed and there is no bypass list. The proxy replaces
                ' DefaultWebProxy for every later web request in the process.
                System.Net.WebRequest.DefaultWebProxy = New System.Net.WebProxy(proxyuri, False, Nothing, proxycreds)
            Else
                System.Net.WebRequest.DefaultWebProxy = New System.Net.WebProxy(proxyuri, False, Nothing)
            End If


            Return True
        Else
            Return False
        End If
    End Function

End Class
