' Serves as the COM entry point that the host creates by ProgId. GetAttributes checks the host
' name, version and build parsed from the client info, and rejects older clients with a message
' and a COMException. It then returns a capability string declaring a read-only, non-creatable
' format with extension eia and three search modes. OpenDb treats the database id as a file path
' and returns a FileDatabase for it. ProposeName rewrites object ids for EViews workfiles and
' databases, and the server-style operations return False or Nothing.
Imports EViewsEdx
Imports System.Runtime.InteropServices

''' <summary>
''' The ProgId is taken from myProgId, so the registered name and the constant always match.
''' </summary>
<ComVisible(True), ClassInterface(ClassInterfaceType.None), ProgId(EdxEia.FileDatabaseManager.myProgId)>
Public Class FileDatabaseManager
	Implements IDatabaseManager
	Public Const myProgId = "EdxEia.FileDatabaseManager"
	Public Sub Close() Implements IDatabaseManager.Close
	End Sub
	Public Function GetAttributes(ByVal clientInfo As String) As Object Implements IDatabaseManager.GetAttributes
		Dim ev_version As String = Nothing
		Dim supported_version As Double
		Dim release_date As Date
		Dim clientSettings As Hashtable = Nothing
		' ParseClientInfo fills the version, release date and settings from clientInfo. Both
		' checks below use these values.
		ServerDatabaseManager.ParseClientInfo(ev_version, supported_version, release_date, clientSettings, clientInfo)
		' Each failed check shows a message and then throws the same COMException, so
		' initialization stops.
		If ev_version <> "EViews" Or supported_version < 8.0 Then
			MsgBox("The EIA Database Extension requires version 8.1 of EViews.", vbOKOnly Or vbInformation)
			Throw New System.Runtime.InteropServices.COMException("Unable to initialize the EIA Database Extension", &H80040843)
		End If
		If release_date < CDate("2014-09-15") Then
			MsgBox("The EIA Database Extension requires a newer build of EViews. Please use Help/EViews Update from your EViews menus to update to the latest build.", vbOKOnly Or vbInformation)
			Throw New System.Runtime.InteropServices.COMException("Unable to initialize the EIA Database Extension", &H80040843)
		End If
		' The capabilities are a comma-separated list of key=value items and bare flags.
		Return "name=EIA Bulk, description=EIA Bulk File, type=eiabulk, nocreate, readonly, copyright, ext = eia," +
			"search=all|attr|browser, searchattr=name,dotnet=40"
	End Function
	Public Function OpenDb(ByVal databaseId As String, ByVal oc_mode As OpenCreateMode,
	 ByVal rw_mode As ReadWriteMode, ByVal server As String, ByVal username As String, ByVal password As String) As IDatabase _
	 Implements IDatabaseManager.OpenDb
		' Modes and credentials are ignored. The file is attached and fully scanned here, so open
		' errors surface from this call.
		Return New FileDatabase(databaseId)
	End Function
	Public Function ConfigurePreferences(ByVal server As String, ByVal username As String,
	 ByVal password As String, ByRef prefs As String) As Boolean Implements IDatabaseManager.ConfigurePreferences
		Return False
	End Function

	Public Sub SetPreferences(ByVal prefs As String) Implements IDatabaseManager.SetPreferences

	End Sub

	Public Function GetDatabaseIds(ByVal server As String, ByVal username As String, ByVal password As String) As Object Implements IDatabaseManager.GetDatabaseIds
		Return Nothing
	End Function
	Public Function RenameDb(ByVal srcDatabaseId As String, ByVal destDatabaseId As String,
	 ByVal server As String, ByVal username As String, ByVal password As String) As Boolean Implements IDatabaseManager.RenameDb
		Return False
	End Function
	Public Function CopyDb(ByVal srcDatabaseId As String, ByVal destDatabaseId As String,
	 ByVal server As String, ByVal username As String, ByVal password As String, ByVal overwrite As Boolean) As Boolean Implements IDatabaseManager.CopyDb
		Return False
	End Function
	Public Function DeleteDb(ByVal databaseId As String, ByVal server As String,
	 ByVal username As String, ByVal password As String) As Boolean Implements IDatabaseManager.DeleteDb
		Return False
	End Function

	''' <summary>
	''' Example: objectId "AB.CD-EF.M" with destFreqInfo "M x" gives freq "M". Trimming ".M" leaves
	''' "AB.CD-EF", which becomes "AB_CD$EF". The id is changed through ByRef, while the function
	''' returns False either way.
	''' </summary>
	Public Function ProposeName(ByRef objectId As String, ByVal destFormat As DbFormat, ByVal destFreqInfo As String) As Boolean Implements IDatabaseManager.ProposeName
		If destFormat = DbFormat.EViewsWorkfile Or destFormat = DbFormat.EViewsDatabase Then
			' Only the first space-separated token is used as the frequency. An empty destFreqInfo
			' yields "", so only ids ending in "." are trimmed.
			Dim words() As String = Split(destFreqInfo, " ")
			Dim freq As String = words(0)
			If objectId.EndsWith("." & freq) Then objectId = Left(objectId, Len(objectId) - Len(freq) - 1)
			objectId = objectId.Replace("."c, "_"c)
			objectId = objectId.Replace("-"c, "$"c)
			Return False
		End If
		Return False
	End Function

	Public Sub AdjustSearchNamePattern(ByRef objectIdPattern As String) Implements IDatabaseManager.AdjustSearchNamePattern
	End Sub
End Class
