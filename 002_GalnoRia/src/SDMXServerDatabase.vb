Imports System.Runtime.InteropServices
Imports EViewsEdx

''' <summary>
''' The database every SDMX web-service manager's OpenDb returns: a read-only wrapper over one
''' SDMXWebServiceParser. Reads and searches go to the parser; the browser is a BrowseControl that
''' hands its selection back through PrepareBrowserSelection, and the host then walks it with
''' SearchNext. The write, copy, rename and delete members do nothing.
''' </summary>
Public Class SDMXServerDatabase
    Implements IDatabase, BrowseControl.ICategorySource

    ''' <summary>
    ''' What the browser screens need of this database: its name (which picks the view and the
    ''' parser's provider branches), the REST base, the dataflow-list URL, the web data browser
    ''' base ("" when there is none) and the parser.
    ''' </summary>
    Public Class SDMXPrefs
        Public dbName As String = ""
        Public ServerURL As String = ""
        Public sdmxWebServiceUrl As String = ""
        Public dataBrowserBaseURL As String = ""
        Public parser As SDMXWebServiceParser
    End Class

    Private prefs As New SDMXPrefs
    Private searchEnumerator As IDictionaryEnumerator = Nothing

    Public Sub New(databaseId As String, serverUrl As String, allDataSetsUrl As String,
                   caseConvert As DataSourceCaseConvert, encoding As DataEncodingType,
                   defaultQueryParams As Dictionary(Of String, String), dataBrowserBaseUrl As String)
        prefs.dbName = databaseId
        prefs.ServerURL = serverUrl
        prefs.sdmxWebServiceUrl = serverUrl & allDataSetsUrl
        prefs.dataBrowserBaseURL = dataBrowserBaseUrl
        prefs.parser = New SDMXWebServiceParser(serverUrl, allDataSetsUrl, caseConvert, databaseId, encoding, defaultQueryParams)
    End Sub

    Public Sub ReadObject(objectId As String, destFreqInfo As String, ByRef attr As Object, ByRef vals As Object, ByRef ids As Object) Implements IDatabase.ReadObject
        ' bNewSearch: each read fetches its own series; a reader cached by an earlier read or
        ' search of the same dataset may not hold it (the download cache serves repeats).
        If Not prefs.parser.ReadSeriesInFile(objectId, attr, vals, ids, True) Then
            Throw New COMException("", -2147220491)
        End If
    End Sub

    Public Sub ReadObjectAttributes(objectId As String, destFreqInfo As String, ByRef attr As Object) Implements IDatabase.ReadObjectAttributes
        If Not prefs.parser.ReadSeriesAttributesInFile(objectId, attr) Then
            Throw New COMException("Could not read attributes", -2147219387)
        End If
    End Sub

    ''' <summary>Does nothing, which makes the host read series one at a time.</summary>
    Public Sub ReadObjects(objectIds As Object, destFreqInfo As Object, ByRef attr As Object, ByRef vals As Object, ByRef ids As Object) Implements IDatabase.ReadObjects
    End Sub

    ''' <summary>Only the text before the first "|" is the expression, as in FileDatabase.</summary>
    Public Sub SearchByAttributes(searchExpression As String, attrNames As String) Implements IDatabase.SearchByAttributes
        Dim err As String = ""
        searchExpression = Split(searchExpression, "|")(0)
        searchEnumerator = prefs.parser.GetDataSetData(searchExpression, err)
    End Sub

    ''' <summary>
    ''' Walks the search or browser selection: the key is the object id and the value a table of
    ''' attribute name to value. At the end the enumerator is dropped and False returned.
    ''' </summary>
    Public Function SearchNext(ByRef objectId As String, ByRef attr As Object) As Boolean Implements IDatabase.SearchNext
        If searchEnumerator IsNot Nothing AndAlso searchEnumerator.MoveNext() Then
            objectId = searchEnumerator.Key
            Util.ConvertHT_2_ObjectArray(attr, CType(searchEnumerator.Value, Hashtable))
            Return True
        End If
        searchEnumerator = Nothing
        Return False
    End Function

    Public Sub SearchAbort() Implements IDatabase.SearchAbort
        searchEnumerator = Nothing
    End Sub

    Public Function SearchByBrowser(browserArgs As Object, ByRef attrNames As String) As Object Implements IDatabase.SearchByBrowser
        attrNames = "name,description,freq,start,end,last_update"
        Return New BrowseControl(Me, prefs)
    End Function

    ''' <summary>Keeps the browser's selection (series id → attribute table) for SearchNext.</summary>
    Public Sub PrepareBrowserSelection(selectedSeries As Hashtable) Implements BrowseControl.ICategorySource.PrepareBrowserSelection
        searchEnumerator = If(selectedSeries Is Nothing, Nothing, selectedSeries.GetEnumerator())
    End Sub

    Public Sub Close() Implements IDatabase.Close
        searchEnumerator = Nothing
        prefs.parser = Nothing
    End Sub

    Public Function GetAttributes() As Object Implements IDatabase.GetAttributes
        Return Nothing
    End Function

    Public Function GetCommandIds() As Object Implements IDatabase.GetCommandIds
        Return Nothing
    End Function

    Public Function DoCommand(commandId As String, args As Object) As Object Implements IDatabase.DoCommand
        Return Nothing
    End Function

    Public Sub ListObjectAttributes(ByRef attributeList As String, delim As String, ByRef scanForCustom As Boolean) Implements IDatabase.ListObjectAttributes
    End Sub

    Public Sub SetAttributes(attr As Object) Implements IDatabase.SetAttributes
    End Sub

    Public Sub WriteObject(ByRef objectId As String, attr As Object, vals As Object, ids As Object, overwriteMode As WriteType) Implements IDatabase.WriteObject
    End Sub

    Public Sub WriteObjects(ByRef errors As Object, ByRef objectIds As Object, attr As Object, vals As Object, ids As Object, overwriteMode As WriteType) Implements IDatabase.WriteObjects
    End Sub

    Public Sub BeginWrite(label As String) Implements IDatabase.BeginWrite
    End Sub

    Public Sub EndWrite(reserved As Integer) Implements IDatabase.EndWrite
    End Sub

    Public Sub CopyObject(srcObjectId As String, ByRef destObjectId As String, Optional overwrite As Boolean = False) Implements IDatabase.CopyObject
    End Sub

    Public Sub DeleteObject(objectId As String) Implements IDatabase.DeleteObject
    End Sub

    Public Sub RenameObject(srcObjectId As String, destObjectId As String) Implements IDatabase.RenameObject
    End Sub

End Class
