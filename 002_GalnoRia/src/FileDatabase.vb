Imports System
Imports System.Windows.Forms
Imports EViewsEdx
Imports System.IO
Imports System.Xml
Imports System.Collections
Imports <xmlns:ns="http://SdmxSeriesInfo2.org/efx/V1">

''' <include file="Doc.xml" path="docs/members[@name='FileDatabase']/FileDatabase/*" />
Public Class FileDatabase
    Implements IDatabase

    ''' <summary>
    ''' Read-only database over one folder of SDMX-ML files. Every read goes through the parser
    ''' built in the constructor, and the write, copy, rename and delete members do nothing.
    ''' </summary>
    Dim parser As SdmxParser
    Dim searchEnumerator As IDictionaryEnumerator = Nothing
    Dim duplicateSeriesCount As Integer = 0
    Dim reader As XmlDataReader = Nothing
    ''' <summary>
    ''' The folder is scanned once, inside the SdmxParser constructor, so files added to it later
    ''' are not seen by this instance.
    ''' </summary>
    Public Sub New(ByVal filePath As String)
        parser = New SdmxParser(filePath)

    End Sub
    ' Begins a write cycle.
    ''' <include file="Doc.xml" path="docs/members[@name='FileDatabase']/BeginWrite/*" />
    Public Sub BeginWrite(ByVal label As String) Implements IDatabase.BeginWrite

    End Sub


    ' Closes this database.
    ''' <include file="Doc.xml" path="docs/members[@name='FileDatabase']/Close/*" />
    Public Sub Close() Implements IDatabase.Close

    End Sub


    ' Copies an object.
    ''' <include file="Doc.xml" path="docs/members[@name='FileDatabase']/CopyObject/*" />
    Public Sub CopyObject(ByVal srcObjectId As String, ByRef destObjectId As String, Optional ByVal overwrite As Boolean = False) Implements IDatabase.CopyObject

    End Sub

    ' Deletes an object.
    ''' <include file="Doc.xml" path="docs/members[@name='FileDatabase']/DeleteObject/*" />
    Public Sub DeleteObject(ByVal objectId As String) Implements IDatabase.DeleteObject

    End Sub

    ' Allows user-specified commands
    ''' <include file="Doc.xml" path="docs/members[@name='FileDatabase']/DoCommand/*" />
    Public Function DoCommand(ByVal commandId As String, ByVal args As Object) As Object Implements IDatabase.DoCommand

        DoCommand = Nothing
    End Function

    ' Ends a write cycle.
    ''' <include file="Doc.xml" path="docs/members[@name='FileDatabase']/EndWrite/*" />
    Public Sub EndWrite(ByVal reserved As Integer) Implements IDatabase.EndWrite

    End Sub

    ' Gets file attributes.
    ''' <include file="Doc.xml" path="docs/members[@name='FileDatabase']/GetAttributes/*" />
    Public Function GetAttributes() As Object Implements IDatabase.GetAttributes

        GetAttributes = Nothing
    End Function

    ' Gets available custom commands.
    ''' <include file="Doc.xml" path="docs/members[@name='FileDatabase']/GetCommandIds/*" />
    Public Function GetCommandIds() As Object Implements IDatabase.GetCommandIds

        GetCommandIds = Nothing
    End Function

    ' Identifies the custom attributes exposed by the program.
    ''' <include file="Doc.xml" path="docs/members[@name='FileDatabase']/ListObjectAttributes/*" />
    Public Sub ListObjectAttributes(ByRef attributeList As String, ByVal delim As String, ByRef scanForCustom As Boolean) Implements IDatabase.ListObjectAttributes

    End Sub

    ' Reads an SdmxParser series.
    ''' <include file="Doc.xml" path="docs/members[@name='FileDatabase']/ReadObject/*" />
    Public Sub ReadObject(ByVal objectId As String, ByVal destFreqInfo As String, ByRef attr As Object, ByRef vals As Object, ByRef ids As Object) Implements IDatabase.ReadObject

        ' An id whose file is not a data file of the folder, or a missing series, fails, and both
        ' reach the host as a COM error.
        If (Not parser.ReadSeriesInFile(objectId, attr, vals, ids)) Then
            Throw New System.Runtime.InteropServices.COMException("", -2147220491)
        End If

    End Sub

    ' Reads series attributes.
    ''' <include file="Doc.xml" path="docs/members[@name='FileDatabase']/ReadObjectAttributes/*" />
    Public Sub ReadObjectAttributes(ByVal objectId As String, ByVal destFreqInfo As String, ByRef attr As Object) Implements IDatabase.ReadObjectAttributes

        ' Fails the same way when the id names no data file of the folder.
        If (Not parser.ReadSeriesAttributesInFile(objectId, attr)) Then
            Throw New System.Runtime.InteropServices.COMException("Could not read attributes", -2147219387)
        End If
        Return

    End Sub

    ' Batch reads series attributes.
    ''' <include file="Doc.xml" path="docs/members[@name='FileDatabase']/ReadObjects/*" />
    Public Sub ReadObjects(ByVal objectIds As Object, ByVal destFreqInfo As Object, ByRef attr As Object, ByRef vals As Object, ByRef ids As Object) Implements IDatabase.ReadObjects

        Return	'not required to implement this since ReadObject implemented to force a reversion to standard (non-parallel) reading

    End Sub

    ' Renames an object.
    ''' <include file="Doc.xml" path="docs/members[@name='FileDatabase']/RenameObject/*" />
    Public Sub RenameObject(ByVal srcObjectId As String, ByVal destObjectId As String) Implements IDatabase.RenameObject

        Return

    End Sub

    ' Cancels a search
    ''' <include file="Doc.xml" path="docs/members[@name='FileDatabase']/SearchAbort/*" />
    Public Sub SearchAbort() Implements IDatabase.SearchAbort
        Return
    End Sub

    ' Begins a search over the database based on an attributes search.
    ''' <include file="Doc.xml" path="docs/members[@name='FileDatabase']/SearchByAttributes/*" />
    Public Sub SearchByAttributes(ByVal searchExpression As String, ByVal attrNames As String) Implements IDatabase.SearchByAttributes
        Dim ht_dir As New Hashtable
        ' An empty expression is treated as match-all: "*|*" is cut down to "*" below.
        If searchExpression = "" Then
            searchExpression = "*|*"
        End If
        ' Only the text before the first "|" is used. For example "AB*|name" becomes "AB*", and a
        ' string with no "|" passes unchanged.
        searchExpression = searchExpression.Split("|"c)(0)
        ' Nothing means the folder held no SDMX files, so the enumerator is built over an empty
        ' table and SearchNext returns False at once.
        ht_dir = parser.GetAllSdmxFiles()
        Dim ht_results As New Hashtable
        If ht_dir IsNot Nothing Then
            If ht_dir.Count > 0 Then

                Dim ht_dir_enum As IDictionaryEnumerator
                ht_dir_enum = ht_dir.GetEnumerator()
                Dim rXmlReader As XmlDataReader = Nothing
                Dim fileEnum, fVersion, fPath As String
                While ht_dir_enum.MoveNext()
                    Dim c As Object
                    c = ht_dir_enum.Current
                    Dim fInfo As Util.fileInfo



                    fInfo = c.Value
                    fileEnum = fInfo.fType
                    fVersion = fInfo.fVersion
                    fPath = c.Key

                    ' Only files whose root type is one of these data message names are searched,
                    ' and all other files are skipped. The match is case-sensitive and includes
                    ' the prefix.
                    If fileEnum.Equals("CompactData") Or fileEnum.Equals("GenericData") Or
                    fileEnum.Equals("message:MessageGroup") Or fileEnum.Equals("CrossSectionalData") Or fileEnum.Equals("UtilityData") Or fileEnum.Equals("message:CompactData") Or fileEnum.Equals("message:GenericData") Or fileEnum.Equals("message:StructureSpecificData") Or fileEnum.Equals("StructureSpecificData") Or fileEnum.Equals("message:StructureSpecificTimeSeriesData") Or fileEnum.Equals("m:GenericData") Or fileEnum.Equals("message:GenericTimeSeriesData") Then
                        ' Every file adds its matches to the same table, so one enumerator covers
                        ' the whole folder. This call also caches the file's reader, which later
                        ' ReadObject and ReadObjectAttributes calls depend on.
                        parser.SearchFileSeries(fPath, fileEnum, fVersion, searchExpression, ht_results, rXmlReader)
                    End If

                End While
            End If
        End If
        ' Results come back in Hashtable order, not in file or series order.
        searchEnumerator = ht_results.GetEnumerator()
    End Sub


    ' Begins a search over the database based on a browser.
    ''' <include file="Doc.xml" path="docs/members[@name='FileDatabase']/SearchByBrowser/*" />
    Public Function SearchByBrowser(ByVal browserArgs As Object, ByRef attrNames As String) As Object Implements IDatabase.SearchByBrowser

        SearchByBrowser = Nothing
    End Function
    ''' <summary>
    ''' Returns "" for any value CStr cannot convert, so one odd attribute does not abort the
    ''' listing of a result.
    ''' </summary>
    Function myCStr(ByVal rObj As Object) As String

        Try
            myCStr = CStr(rObj)
        Catch ex As System.Exception
            myCStr = ""
        End Try

    End Function

    ' Retrieves items in the search.
    ''' <include file="Doc.xml" path="docs/members[@name='FileDatabase']/SearchNext/*" />
    Public Function SearchNext(ByRef objectId As String, ByRef attr As Object) As Boolean Implements IDatabase.SearchNext
        ' Needs a prior SearchByAttributes call, because searchEnumerator is Nothing before the
        ' first search and again after the last item.
        If searchEnumerator.MoveNext() Then
            objectId = searchEnumerator.Key
            ' Each result value is a table of attribute name to value. Column 0 of attr gets the
            ' name and column 1 the text value.
            Dim ht As Hashtable = searchEnumerator.Value
            attr = New Object(ht.Count - 1, 1) {}
            Dim i As Integer = 0
            For Each key As String In ht.Keys
                attr(i, 0) = key
                attr(i, 1) = myCStr(ht(key))
                i += 1
            Next
            Return True
        End If

        ' The enumerator is cleared once it is exhausted, so further results need a new search.
        searchEnumerator = Nothing
        Return False
    End Function

    ' Writes file attributes.
    ''' <include file="Doc.xml" path="docs/members[@name='FileDatabase']/SetAttributes/*" />
    Public Sub SetAttributes(ByVal attr As Object) Implements IDatabase.SetAttributes

        Return
    End Sub

    ' Writes an object.
    ''' <include file="Doc.xml" path="docs/members[@name='FileDatabase']/WriteObject/*" />
    Public Sub WriteObject(ByRef objectId As String, ByVal attr As Object, ByVal vals As Object, ByVal ids As Object, ByVal overwriteMode As WriteType) Implements IDatabase.WriteObject

        Return
    End Sub

    ' Batch writes objects.
    ''' <include file="Doc.xml" path="docs/members[@name='FileDatabase']/WriteObjects/*" />
    Public Sub WriteObjects(ByRef errors As Object, ByRef objectIds As Object, ByVal attr As Object, ByVal vals As Object, ByVal ids As Object, ByVal overwriteMode As WriteType) Implements IDatabase.WriteObjects

        Return
    End Sub

End Class
