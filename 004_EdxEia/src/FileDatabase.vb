' Opens one bulk file as a read-only database. The constructor attaches a JsonReader to the file
' and has an EiaParser scan the whole file once, counting duplicates. Reads, searches and category
' browsing are then all answered from that parser. Search state lives in searchEnumerator:
' SearchByAttributes or PrepareBrowserSelection sets it, SearchNext walks it, and it is cleared at
' the end or on abort. Close must come last, because it drops the parser and detaches the reader.
' The write and copy members do nothing.
Imports EViewsEdx
Imports EdxEia.CategoryBrowserControl

Public Class FileDatabase : Implements IDatabase, ICategorySource
	Private tokenizer As JsonReader
	Private parser As EiaParser
	''' <summary>
	''' Both counts are passed to ScanBulkFile in the constructor, and GetAttributes reports each
	''' one only when it is above zero.
	''' </summary>
	Private duplicateSeriesCount As Integer = 0
	Private duplicateCategoryCount As Integer = 0
	''' <summary>
	''' The value -1 makes GetCategoryInfo substitute the parser's root category.
	''' SaveStartupCategory overwrites it, so the next browser opens at the saved category.
	''' </summary>
	Private browserStartupCategory As Integer = -1 ' always start with the root
	''' <summary>
	''' This is Nothing until a search or browser selection starts, and it is reset to Nothing when
	''' the search ends or is aborted.
	''' </summary>
	Private searchEnumerator As System.Collections.IDictionaryEnumerator = Nothing
	Public Sub New(ByVal filePath As String)
		tokenizer = New JsonReader
		tokenizer.AttachToFile(filePath, "")
		parser = New EiaParser(tokenizer)
		parser.ScanBulkFile(True, duplicateSeriesCount, duplicateCategoryCount)
	End Sub
	Public Sub Close() Implements IDatabase.Close
		' The parser is released before the reader is detached. Any call made after Close would
		' dereference Nothing.
		parser = Nothing
		tokenizer.Detach()
		tokenizer = Nothing
		GC.Collect()
	End Sub
	Public Function GetAttributes() As Object Implements IDatabase.GetAttributes
		Dim series_count, category_count As Integer
		parser.GetCachedObjectCounts(series_count, category_count)
		' For example, 120 series, 15 categories and 2 duplicate series give three lines, with a
		' blank line before the duplicate count.
		Dim desc As String = series_count & " series found" & vbCrLf & category_count & " categories found"
		If duplicateSeriesCount > 0 Then desc &= vbCrLf & vbCrLf & duplicateSeriesCount & " duplicate series found"
		If duplicateCategoryCount > 0 Then desc &= vbCrLf & vbCrLf & duplicateCategoryCount & " duplicate categories found"
		' The result is a 1x2 array of name/value pairs, with row 0 holding "description".
		Dim attr(0, 1) As Object
		attr(0, 0) = "description"
		attr(0, 1) = desc
		Return attr
	End Function

	Public Sub SetAttributes(ByVal attr As Object) Implements IDatabase.SetAttributes
	End Sub
	Public Sub ReadObject(ByVal objectId As String, ByVal destFreqInfo As String,
	 ByRef attr As Object, ByRef vals As Object, ByRef ids As Object) Implements IDatabase.ReadObject
		' A series the parser cannot read is reported as a COMException with a fixed HRESULT.
		' destFreqInfo is ignored.
		If Not parser.ReadSeriesInBulkFile(objectId, attr, vals, ids) Then
			Throw New System.Runtime.InteropServices.COMException("", &H800403F5)
		End If
	End Sub
	Public Sub ReadObjectAttributes(ByVal objectId As String, ByVal destFreqInfo As String, ByRef attr As Object) Implements IDatabase.ReadObjectAttributes
		If Not parser.ReadSeriesAttributesInBulkFile(objectId, attr) Then
			Throw New System.Runtime.InteropServices.COMException("", &H800403F5)
		End If
	End Sub
	Public Sub ReadObjects(ByVal objectIds As Object, ByVal destFreqInfo As Object,
	 ByRef attr As Object, ByRef vals As Object, ByRef ids As Object) Implements IDatabase.ReadObjects
	End Sub


	''' <summary>
	''' Both arguments are ignored, so every cached series is listed whatever the expression.
	''' </summary>
	Public Sub SearchByAttributes(ByVal searchExpression As String, ByVal attrNames As String) Implements IDatabase.SearchByAttributes
		searchEnumerator = parser.GetCachedSeriesEnumerator
	End Sub
	Public Function SearchNext(ByRef objectId As String, ByRef attr As Object) As Boolean Implements IDatabase.SearchNext
		' SearchByAttributes or PrepareBrowserSelection must run first, because otherwise
		' searchEnumerator is Nothing.
		If searchEnumerator.MoveNext Then
			objectId = searchEnumerator.Key
			Dim series_info As EiaSeriesInfo = searchEnumerator.Value
			' This makes five name/value rows; last_update is stored as a DateTime rather than as
			' text.
			ReDim attr(4, 1)
			attr(0, 0) = "description" : attr(0, 1) = series_info.description
			attr(1, 0) = "freq" : attr(1, 1) = series_info.freq
			attr(2, 0) = "start" : attr(2, 1) = series_info.startText
			attr(3, 0) = "end" : attr(3, 1) = series_info.endText
			attr(4, 0) = "last_update" : attr(4, 1) = series_info.lastUpdate
			Return True
		Else
			' Once cleared, another SearchNext needs a fresh search to be started first.
			searchEnumerator = Nothing
			Return False
		End If
	End Function
	Public Sub SearchAbort() Implements IDatabase.SearchAbort
		searchEnumerator = Nothing
	End Sub

	Public Function SearchByBrowser(ByVal browserArgs As Object, ByRef attrNames As String) As Object Implements IDatabase.SearchByBrowser
		' The host is told which columns to show. The browser gets this object as its category
		' source and opens at browserStartupCategory.
		attrNames = "name,description,freq,last_update"
		Return New CategoryBrowserControl(Me, browserStartupCategory, False)
	End Function
	''' <summary>
	''' Called with the ids chosen in the browser, so the SearchNext calls that follow yield only
	''' those series.
	''' </summary>
	Public Sub PrepareBrowserSelection(ByVal selectedIds() As String) Implements ICategorySource.PrepareBrowserSelection
		searchEnumerator = parser.GetSelectedSeriesEnumerator(selectedIds)
	End Sub

	Public Sub ListObjectAttributes(ByRef attributeList As String, ByVal delim As String,
	 ByRef scanForCustom As Boolean) Implements IDatabase.ListObjectAttributes
	End Sub
	Public Sub WriteObject(ByRef objectId As String, ByVal attr As Object, ByVal vals As Object,
	 ByVal ids As Object, ByVal overwriteMode As WriteType) Implements IDatabase.WriteObject
	End Sub
	Public Sub WriteObjects(ByRef errors As Object, ByRef objectIds As Object, ByVal attr As Object,
	 ByVal vals As Object, ByVal ids As Object, ByVal overwriteMode As WriteType) Implements IDatabase.WriteObjects
	End Sub
	Public Sub CopyObject(ByVal srcObjectId As String, ByRef destObjectId As String,
	 Optional ByVal overwrite As Boolean = False) Implements IDatabase.CopyObject
	End Sub
	Public Sub DeleteObject(ByVal objectId As String) Implements IDatabase.DeleteObject
	End Sub
	Public Sub BeginWrite(ByVal label As String) Implements IDatabase.BeginWrite
	End Sub
	Public Sub EndWrite(ByVal reserved As Integer) Implements IDatabase.EndWrite
	End Sub
	Public Sub RenameObject(ByVal srcObjectId As String, ByVal destObjectId As String) Implements IDatabase.RenameObject
	End Sub
	Public Function GetCommandIds() As Object Implements IDatabase.GetCommandIds
		Return Nothing
	End Function
	Public Function DoCommand(ByVal commandId As String, ByVal args As Object) As Object Implements IDatabase.DoCommand
		Return Nothing
	End Function

	Public Function GetCategoryInfo(ByVal id As Integer, ByRef parentId As Integer, ByRef description As String, ByRef categoryPath As String, ByRef childIds() As Integer, ByRef childDescriptions() As String, ByRef childSeriesNames() As String, ByRef childSeriesDescriptions() As String) As Integer Implements ICategorySource.GetCategoryInfo
		' A negative id, such as the default -1, becomes the root. The id actually used is
		' returned, so the caller learns the root's id.
		If id < 0 Then id = parser.GetRootCategory()
		parser.GetCategoryInfo(id, parentId, description, categoryPath, childIds, childDescriptions, childSeriesNames, childSeriesDescriptions)
		' A parent whose state is negative is reported as -1, which the caller receives as "no
		' parent".
		If parser.GetCategoryState(parentId) < 0 Then parentId = -1
		Return id
	End Function

	Public Sub SaveStartupCategory(ByVal id As Integer) Implements ICategorySource.SaveStartupCategory
		browserStartupCategory = id
	End Sub

	''' <summary>
	''' Does nothing; category content comes from the scan made when the file was opened.
	''' </summary>
	Public Sub DownloadCategoryContent(ByVal id As Integer) Implements ICategorySource.DownloadCategoryContent
	End Sub
End Class
