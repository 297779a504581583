' Stand-in for the host's interop types (EViewsEdx.dll), written from what the plug-ins implement and call.
' It is not the host's assembly; the host stand-in (stubs/Host) drives the plug-ins through these types.
Namespace EViewsEdx

    Public Enum OpenCreateMode
        OpenExisting = 0
        CreateNew = 1
        OpenOrCreate = 2
    End Enum

    Public Enum ReadWriteMode
        [ReadOnly] = 0
        ReadWrite = 1
    End Enum

    Public Enum DbFormat
        SameAsSelf = 0
        EViewsDatabase = 1
        EViewsWorkfile = 2
    End Enum

    Public Enum WriteType
        Overwrite = 0
        Merge = 1
    End Enum

    Public Enum MessageId
        HideDbWin = 1
        UserControlSize = 2
        PreviewSelected = 3
        CopySelected = 4
        DragSelected = 5
        DragSelectedAsLink = 6
        [Exit] = 7
    End Enum

    Public Interface IDatabaseManager
        Sub Close()
        Sub SetPreferences(prefs As String)
        Function ConfigurePreferences(server As String, username As String, password As String, ByRef prefs As String) As Boolean
        Function GetAttributes(clientInfo As String) As Object
        Function OpenDb(databaseId As String, oc_mode As OpenCreateMode, rw_mode As ReadWriteMode, server As String, username As String, password As String) As IDatabase
        Function GetDatabaseIds(server As String, username As String, password As String) As Object
        Function RenameDb(srcDatabaseId As String, destDatabaseId As String, server As String, username As String, password As String) As Boolean
        Function CopyDb(srcDatabaseId As String, destDatabaseId As String, server As String, username As String, password As String, overwrite As Boolean) As Boolean
        Function DeleteDb(databaseId As String, server As String, username As String, password As String) As Boolean
        Function ProposeName(ByRef objectId As String, destFormat As DbFormat, destFreqInfo As String) As Boolean
        Sub AdjustSearchNamePattern(ByRef objectIdPattern As String)
    End Interface

    Public Interface IDatabase
        Sub Close()
        Function GetAttributes() As Object
        Sub ListObjectAttributes(ByRef attributeList As String, delim As String, ByRef scanForCustom As Boolean)
        Sub ReadObject(objectId As String, destFreqInfo As String, ByRef attr As Object, ByRef vals As Object, ByRef ids As Object)
        Sub ReadObjectAttributes(objectId As String, destFreqInfo As String, ByRef attr As Object)
        Sub ReadObjects(objectIds As Object, destFreqInfo As Object, ByRef attr As Object, ByRef vals As Object, ByRef ids As Object)
        Sub SearchByAttributes(searchExpression As String, attrNames As String)
        Function SearchNext(ByRef objectId As String, ByRef attr As Object) As Boolean
        Sub SearchAbort()
        Function SearchByBrowser(browserArgs As Object, ByRef attrNames As String) As Object
        Sub SetAttributes(attr As Object)
        Sub WriteObject(ByRef objectId As String, attr As Object, vals As Object, ids As Object, overwriteMode As WriteType)
        Sub WriteObjects(ByRef errors As Object, ByRef objectIds As Object, attr As Object, vals As Object, ids As Object, overwriteMode As WriteType)
        Sub BeginWrite(label As String)
        Sub EndWrite(reserved As Integer)
        Sub CopyObject(srcObjectId As String, ByRef destObjectId As String, Optional overwrite As Boolean = False)
        Sub DeleteObject(objectId As String)
        Sub RenameObject(srcObjectId As String, destObjectId As String)
        Function GetCommandIds() As Object
        Function DoCommand(commandId As String, args As Object) As Object
    End Interface

    Public Interface IDatabaseBrowser
        Function EViewsEvent(id As MessageId, commandArgs As Object) As Object
    End Interface

End Namespace

Namespace EViewsEdxNet

    Public Interface IDatabaseBrowserEvents
        Sub BrowserEvent(commandId As EViewsEdx.MessageId, commandArgs As Object, ByRef Result As Object)
    End Interface

End Namespace
