' Disk cache of downloaded resources, one folder per agency below galnoRiaTempFolder, where each
' resource is stored as a gzip-compressed text file. GetFileName builds each file's name from the
' agency, the resource type and the URL. StoreContent writes a file, and GetContent and
' GetContentStream read it back only if it was last written less than a day ago; otherwise they
' return an empty string or Nothing. IOExceptions are swallowed, so callers see a miss rather than
' an error. Every method derives its path through GetFileName, which is what keeps writes, reads
' and deletes pointing at the same file. The delete methods skip any file that IsFileLocked
' reports as open elsewhere.
Imports System.IO.Compression
Imports System.IO

Public Class FileStorageCache

    ''' <summary>
    ''' Parent of the roaming AppData folder, e.g. C:\Users\&lt;user&gt;\AppData\ev_temp\galnoRia.
    ''' </summary>
    Public Shared galnoRiaTempFolder As String = IO.Directory.GetParent(System.Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)).ToString & "\ev_temp\galnoRia"

    ''' <summary>
    ''' Applies IsFileAvailable's one-day test, then reads the whole gzip file as text. A missing or
    ''' stale file, or an IOException, gives an empty string, so a miss looks the same as cached
    ''' empty content.
    ''' </summary>
    Public Shared Function GetContent(ByVal agencyID As String, ByVal resourseType As SDMXResourceType, ByVal resourceURL As String) As String
        Dim cacheFileName As String = GetFileName(agencyID, resourseType, resourceURL)
        Dim content As String = ""

        Try
            ' only read if less than a day has passed
            If IsFileAvailable(cacheFileName) Then
                Using originalFileStream As FileStream = File.OpenRead(cacheFileName)
                    Using decompressionStream As GZipStream = New GZipStream(originalFileStream, CompressionMode.Decompress)
                        Using sw As StreamReader = New StreamReader(decompressionStream)
                            content += sw.ReadToEnd()
                        End Using
                    End Using
                End Using
            End If

        Catch ex As IO.IOException

        End Try
        Return content
    End Function

    ''' <summary>
    ''' Uses the same freshness test as IsFileAvailable, written inline. On a hit the returned
    ''' reader keeps the file open, so the caller must dispose it. While it is open, IsFileLocked
    ''' reports the file as locked and the delete methods skip it. Returns Nothing on a miss or an
    ''' IOException.
    ''' </summary>
    Public Shared Function GetContentStream(ByVal agencyID As String, ByVal resourseType As SDMXResourceType, ByVal resourceURL As String) As IO.StreamReader
        Dim cacheFileName As String = GetFileName(agencyID, resourseType, resourceURL)

        Dim sr As StreamReader = Nothing
        Try
            'get the downloaded date
            ' only read if less than a day has passed
            If (IO.File.Exists(cacheFileName) And IO.File.GetLastWriteTime(cacheFileName) > DateAdd(DateInterval.Day, -1, Date.Now)) Then
                Dim originalFileStream As FileStream = File.OpenRead(cacheFileName)
                ' the reader owns the streams and closes them when it is disposed
                sr = New StreamReader(New GZipStream(originalFileStream, CompressionMode.Decompress))
            End If

        Catch ex As IO.IOException

        End Try
        Return sr
    End Function

    ''' <summary>
    ''' Overwrites any existing file, which resets its write time and so restarts the one-day window
    ''' the readers check. IOExceptions are swallowed silently.
    ''' </summary>
    Public Shared Sub StoreContent(ByVal content As String, ByVal agencyID As String, ByVal resourseType As SDMXResourceType, ByVal resourceURL As String)
        Try
            'ensure directory exists for this data provider
            Dim localFileName As String = GetFileName(agencyID, resourseType, resourceURL)
            ' The agency folder must exist before File.Create, which does not create directories.
            ' CreateDirectory does nothing when the folder already exists.
            IO.Directory.CreateDirectory(String.Format("{0}\{1}", galnoRiaTempFolder, agencyID))
            Using originalFileStream As FileStream = File.Create(localFileName)
                Using compressionStream As GZipStream = New GZipStream(originalFileStream, CompressionMode.Compress)
                    ' The writer is disposed first, so its buffered text is flushed into the
                    ' GZipStream before that stream writes the gzip trailer on its own disposal.
                    Using sw As StreamWriter = New StreamWriter(compressionStream)
                        sw.Write(content)
                    End Using
                End Using
            End Using

        Catch ex As IO.IOException

        End Try
    End Sub

    ''' <summary>
    ''' Locked files are left in place. The catch-all also covers a file that becomes locked between
    ''' the check and the delete.
    ''' </summary>
    Public Shared Sub DeleteFile(ByVal agencyID As String, ByVal resourseType As SDMXResourceType, ByVal resourceURL As String)
        Dim localFileName As String = GetFileName(agencyID, resourseType, resourceURL)
        Try
            If (System.IO.File.Exists(localFileName) AndAlso Not IsFileLocked(localFileName)) Then
                IO.File.Delete(localFileName)
            End If
        Catch ex As Exception
            ' Usually due to file being loaded by the EViews client
        End Try
    End Sub

    ''' <summary>
    ''' Same as the other overload, but for a path the caller has already built, such as one
    ''' returned by GetFileName.
    ''' </summary>
    Public Shared Sub DeleteFile(ByVal fullFileName As String)
        Try
            If (System.IO.File.Exists(fullFileName) AndAlso Not IsFileLocked(fullFileName)) Then
                IO.File.Delete(fullFileName)
            End If
        Catch ex As Exception
            ' Usually due to file being loaded by the EViews client
        End Try
    End Sub

    ''' <summary>
    ''' Deletes each unlocked file directly under the agency folder, whatever its resource type or
    ''' age. Subfolders are left alone, and a missing folder means nothing happens. Unlike
    ''' DeleteFile, failures here are not caught.
    ''' </summary>
    Public Shared Sub ClearCache(ByVal agencyID As String)
        Dim dirInfo As New System.IO.DirectoryInfo(String.Format("{0}\{1}", galnoRiaTempFolder, agencyID))
        Dim agencyFiles As System.IO.FileInfo()
        If (dirInfo.Exists) Then
            agencyFiles = dirInfo.GetFiles()
            For Each f As System.IO.FileInfo In agencyFiles
                If (Not IsFileLocked(f.FullName)) Then
                    f.Delete()
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Opens the file read-write with no sharing and closes it at once. Any IOException counts as
    ''' locked, including FileNotFoundException for a missing file. Other exceptions, such as
    ''' UnauthorizedAccessException for a read-only file, propagate to the caller.
    ''' </summary>
    Public Shared Function IsFileLocked(ByVal fileFullName As String) As Boolean
        Try
            ' make sure that its not being locked by another process
            Using fos As FileStream = File.Open(fileFullName, FileMode.Open)
            End Using
        Catch ex As IOException
            Return True
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Every reader, writer and delete method derives its path here, so changing this scheme
    ''' orphans the files already in the cache.
    ''' </summary>
    Public Shared Function GetFileName(ByVal agencyID As String, ByVal resourseType As SDMXResourceType, ByVal resourceURL As String) As String
        ' remove special characters from URL in order to use it as a filename
        Dim fileFullName As String
        Dim cacheFileName As String
        ' The split is limited to two parts, so only the first colon, the one after the scheme,
        ' separates them. Later colons, such as one before a port, stay in the second part and
        ' become underscores below.
        Dim resourseURLparts() As String = resourceURL.Split(New Char() {":"c}, 2)
        If (resourseURLparts.Length <= 0) Then
            Throw New Exception("Invalid Url")
        End If

        cacheFileName = resourseURLparts(1).Replace("/", "_").Replace("?", "_").Replace("*", "-").Replace(":", "_")

        fileFullName = System.String.Format("{0}\{1}\{2}_{3}.gzip", galnoRiaTempFolder, agencyID, resourseType, cacheFileName)

        Return fileFullName
    End Function

    ''' <summary>
    ''' Stale means the file was last written one day or more ago. Any exception, not just an IO
    ''' error, yields False.
    ''' </summary>
    Public Shared Function IsFileAvailable(ByVal fullFileName As String) As Boolean
        Dim isAvailable As Boolean = False
        Try
            ' only read if less than a day has passed
            If (IO.File.Exists(fullFileName) And IO.File.GetLastWriteTime(fullFileName) > DateAdd(DateInterval.Day, -1, Date.Now)) Then
                isAvailable = True
            End If

        Catch ex As Exception

        End Try
        Return isAvailable
    End Function

    ''' <summary>
    ''' Same test as above, for a path built from the agency, type and URL. GetFileName runs outside
    ''' the Try, so its exceptions reach the caller.
    ''' </summary>
    Public Shared Function IsFileAvailable(ByVal agencyID As String, ByVal resourseType As SDMXResourceType, ByVal resourceURL As String) As Boolean
        Dim fullFileName As String = GetFileName(agencyID, resourseType, resourceURL)
        Dim isAvailable As Boolean = False

        Try
            'get the downloaded date
            ' only read if less than a day has passed
            If (IO.File.Exists(fullFileName) And IO.File.GetLastWriteTime(fullFileName) > DateAdd(DateInterval.Day, -1, Date.Now)) Then
                isAvailable = True
            End If

        Catch ex As Exception

        End Try
        Return isAvailable
    End Function

End Class
