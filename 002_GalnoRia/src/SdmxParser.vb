Imports System
Imports System.Collections.Generic
Imports System.Windows.Forms
Imports EViewsEdx
Imports System.IO
Imports System.Xml
Imports System.Collections
Imports System.Runtime.InteropServices
Imports <xmlns:ns="http://SdmxParser.org/efx/V1">

Public Class SdmxParser
    ''' <summary>
    ''' Maps lower-cased full file paths to readers. Only SearchFileSeries adds entries and nothing
    ''' removes them, so a reader that has been built is reused for the life of the parser.
    ''' </summary>
    Dim sdmxDataReaders As Hashtable = Nothing
    ''' <summary>
    ''' Maps each file path to its Util.fileInfo (type and version). It is set once by the
    ''' constructor and is the only file list the other methods consult.
    ''' </summary>
    Dim allSdmxFiles As Hashtable = New Hashtable
    ''' <summary>
    ''' Handed to Util.LoadSdmxFiles by the constructor, then to every
    ''' XmlDataReader.InitializeXmlDataReader call.
    ''' </summary>
    Dim dsdFilesList As Hashtable = New Hashtable()
    Dim sdmxPath As String

    Sub New(ByVal sdmxFilePath As String)
        sdmxDataReaders = New Hashtable
        allSdmxFiles = Util.LoadSdmxFiles(sdmxFilePath, dsdFilesList)
        sdmxPath = sdmxFilePath
    End Sub

    ''' <summary>
    ''' Returns the shared table itself, not a copy. It returns Nothing rather than an empty table
    ''' when the folder held no files, so callers must test for Nothing before reading Count.
    ''' </summary>
    Public Function GetAllSdmxFiles() As Hashtable
        Dim ht_files As Hashtable
        If allSdmxFiles.Count = 0 Then
            Console.WriteLine("Sdmx files were not found")
            Return Nothing
        End If

        ht_files = allSdmxFiles
        Return ht_files
    End Function

    ''' <summary>
    ''' Runs a "*" selection over every data file, which also builds and caches each file's reader.
    ''' Each call overwrites rXmlReader, so the result depends only on the file the enumeration
    ''' visits last, and the matches gathered in htAtt are discarded.
    ''' </summary>
    Public Function CheckDataReaderExists() As Boolean
        Dim ht_files As New Hashtable
        Dim rXmlReader As XmlDataReader = Nothing
        ht_files = GetAllSdmxFiles()
        Dim htAtt As New Hashtable
        If ht_files IsNot Nothing Then
            If ht_files.Count > 0 Then
                Dim ht_dir_enum As IDictionaryEnumerator
                ht_dir_enum = ht_files.GetEnumerator()
                Dim fileEnum, fVersion, fPath As String

                While ht_dir_enum.MoveNext()
                    Dim c As Object
                    c = ht_dir_enum.Current
                    Dim fInfo As Util.fileInfo
                    fInfo = c.Value
                    fileEnum = fInfo.fType
                    fVersion = fInfo.fVersion
                    fPath = c.Key

                    ' Only these root element names count as data files, and any other file in the
                    ' table is skipped. FileDatabase.SearchByAttributes tests the same names, so
                    ' the two lists must stay in step.
                    If fileEnum.Equals("CompactData") Or fileEnum.Equals("GenericData") Or
                    fileEnum.Equals("message:MessageGroup") Or fileEnum.Equals("CrossSectionalData") Or fileEnum.Equals("UtilityData") Or fileEnum.Equals("message:CompactData") Or fileEnum.Equals("message:GenericData") Or fileEnum.Equals("message:StructureSpecificData") Or fileEnum.Equals("StructureSpecificData") Or fileEnum.Equals("message:StructureSpecificTimeSeriesData") Or fileEnum.Equals("m:GenericData") Or fileEnum.Equals("message:GenericTimeSeriesData") Then

                        SearchFileSeries(fPath, fileEnum, fVersion, "*", htAtt, rXmlReader)
                    End If

                End While
            End If
        End If

        If rXmlReader IsNot Nothing Then
            Return True
        Else
            Return False
        End If

    End Function


    ''' <summary>
    ''' Builds or reuses the reader for one file, then lets ReadSeriesSelection add the matching
    ''' series to htAtt. rXmlReader receives the reader even when the selection fails. The result is
    ''' False when no reader could be built or when the selection reports failure.
    ''' </summary>
    Public Function SearchFileSeries(ByVal sdmxDataFilePath As String, ByVal sdmxDataFileType As String,
                                     ByVal vers As String, ByVal searchExpression As String,
                                     ByRef htAtt As Hashtable,
                                     ByRef rXmlReader As XmlDataReader) As Boolean
        Dim xmlSdmxReader As XmlDataReader
        xmlSdmxReader = sdmxDataReaders(sdmxDataFilePath.ToLower())
        If xmlSdmxReader Is Nothing Then
            xmlSdmxReader = XmlDataReader.InitializeXmlDataReader(sdmxDataFilePath, sdmxDataFileType, vers, dsdFilesList)

            If xmlSdmxReader IsNot Nothing Then
                ' Series ids start with the file name, "data__KEY" for data.xml, which is how
                ' GetSdmxReaderFromObjectId finds the file again.
                xmlSdmxReader.DatasetID = xmlSdmxReader.GetFileName(sdmxDataFilePath)
                ' Stored under the same lower-cased key that the lookup above uses, so differently
                ' cased paths to one file share a single reader.
                sdmxDataReaders.Add(sdmxDataFilePath.ToLower(), xmlSdmxReader)

            End If
        End If
        rXmlReader = xmlSdmxReader
        If xmlSdmxReader IsNot Nothing Then

            If Not xmlSdmxReader.ReadSeriesSelection(searchExpression, htAtt, Nothing) Then
                Return False
            End If


            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Resolves the id to a reader and then to a series, and flattens that series' attributes into
    ''' attr. For example, "data__s007" gives seriesKey "s007" and index 7, which selects position
    ''' 6. "data__A.B" is a named key and reaches GetSeriesByKey lower-cased as "a.b".
    ''' </summary>
    Public Function ReadSeriesAttributesInFile(ByVal id As String, ByRef attr As Object) As Boolean

        Dim xmlSdmxReader As XmlDataReader = GetSdmxReaderFromObjectId(id)

        Dim customAttr As String = Nothing

        If xmlSdmxReader IsNot Nothing Then

            id = id.ToLower()
            Dim parts() As String
            parts = Split(id, "__")
            Dim isNamed As Boolean = True
            Dim seriesKey As String = id.Substring(id.IndexOf("__") + 2)
            ' An index is "s<n>" alone, as the readers emit it ("data__s007"), or followed by "_".
            Dim indexOfCustom = seriesKey.IndexOf("_")
            Dim seriesIndex As String = seriesKey
            If indexOfCustom > -1 Then
                seriesIndex = seriesKey.Substring(0, indexOfCustom)
            End If
            ' TrimStart removes every leading "s", so "ss3" is also read as index 3. A key such as
            ' "sales" stays named because "ales" is not numeric.
            If seriesIndex.StartsWith("s") Then
                Dim temp As String = seriesIndex
                temp = temp.TrimStart("s"c)
                If IsNumeric(temp) Then
                    isNamed = False
                    seriesIndex = temp


                End If
            End If


            ' Only index ids carry a custom suffix. "data__s3__x" splits into three parts and
            ' gives customAttr "x", while its index part is still "s3".
            If isNamed = False Then
                If parts.Count > 2 Then
                    Dim cust As Integer = id.LastIndexOf("__")
                    customAttr = id.Substring(cust + 2)

                End If
            End If
            Dim htAtt As Hashtable = New Hashtable(StringComparer.InvariantCultureIgnoreCase)

            Dim element As XElement

            If isNamed Then
                element = xmlSdmxReader.GetSeriesByKey(seriesKey, Nothing, Nothing)
            Else
                'by index
                element = xmlSdmxReader.GetSeriesByIndex(CInt(seriesIndex) - 1)
            End If
            If element Is Nothing Then Return False
            xmlSdmxReader.ReadObjectAttributes(element, htAtt, False)
            If customAttr IsNot Nothing Then
                htAtt.Add("type", "alpha")
            End If
            Util.ConvertHT_2_ObjectArray(attr, htAtt)
            Return True
        Else
            Return False
        End If

    End Function


    ''' <summary>
    ''' Returns False when the id names no data file of the folder or no series matches it.
    ''' </summary>
    Function ReadSeriesInFile(ByVal id As String, ByRef attr As Object, ByRef vals As Object, ByRef ids As Object) As Boolean
        ' Parses the id the same way as ReadSeriesAttributesInFile. Here customAttr goes on to the
        ' reader's ReadObject, which fills both the attribute table and the value dictionary.
        Dim xmlSdmxReader As XmlDataReader = GetSdmxReaderFromObjectId(id)
        Dim customAttr As String = Nothing
        id = id.ToLower()
        Dim parts() As String
        parts = Split(id, "__")
        Dim isNamed As Boolean = True
        Dim seriesKey As String = id.Substring(id.IndexOf("__") + 2)

        Dim indexOfCustom = seriesKey.IndexOf("_")
        Dim seriesIndex As String = seriesKey
        If indexOfCustom > -1 Then
            seriesIndex = seriesKey.Substring(0, indexOfCustom)
        End If


        If seriesIndex.StartsWith("s") Then
            Dim temp As String = seriesIndex
            temp = temp.TrimStart("s"c)
            If IsNumeric(temp) Then
                isNamed = False
                seriesIndex = temp


            End If
        End If


        If isNamed = False Then
            If parts.Count > 2 Then
                Dim cust As Integer = id.LastIndexOf("__")
                customAttr = id.Substring(cust + 2)
            End If
        End If



        If xmlSdmxReader IsNot Nothing Then

            Dim element As XElement
            If isNamed Then
                element = xmlSdmxReader.GetSeriesByKey(seriesKey, Nothing, Nothing)
            Else
                'by index
                element = xmlSdmxReader.GetSeriesByIndex(CInt(seriesIndex) - 1)
            End If

            If element IsNot Nothing Then
                Dim gDataHT As New Dictionary(Of String, String)()
                Dim htAtt As Hashtable = New Hashtable(StringComparer.InvariantCultureIgnoreCase)
                xmlSdmxReader.ReadObject(element, htAtt, gDataHT, customAttr)
                Util.ConvertHT_2_ObjectArray(attr, htAtt)
                ' This overload splits the value dictionary into the vals and ids arrays returned
                ' to the host.
                Util.ConvertHT_2_ObjectArray(gDataHT, vals, ids)
                Return True
            End If

            Return False
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' The file is the id text before the first "__" plus ".xml" in the folder, so "data__s3" maps
    ''' to "data.xml". A file no search has loaded yet gets its reader here, as a search would.
    ''' </summary>
    Public Function GetSdmxReaderFromObjectId(ByVal objectId As String) As XmlDataReader
        ' If the id contains no "__", Split leaves the whole id in parts(0). The prefix keeps its
        ' case for Path.Combine, and only the lookups lower-case it.
        Dim parts() As String
        parts = Split(objectId, "__")
        Dim sdmxDataFilePath As String = Path.Combine(sdmxPath, parts(0) + ".xml")
        Dim xmlSdmxReader As XmlDataReader
        xmlSdmxReader = sdmxDataReaders(sdmxDataFilePath.ToLower())
        If xmlSdmxReader Is Nothing Then
            ' Scans the file list with a case-insensitive match. A prefix that names no listed
            ' file leaves the reader Nothing, and both callers then return False.
            For Each f As DictionaryEntry In allSdmxFiles
                If CStr(f.Key).ToLower() = sdmxDataFilePath.ToLower() Then
                    Dim fInfo As Util.fileInfo = f.Value
                    ' The empty expression only serves to build and cache the reader, and the
                    ' match table is thrown away. The next lookup for this file then finds it in
                    ' the cache.
                    SearchFileSeries(f.Key, fInfo.fType, fInfo.fVersion, "", New Hashtable, xmlSdmxReader)
                End If
            Next
        End If
        Return xmlSdmxReader

    End Function

End Class
