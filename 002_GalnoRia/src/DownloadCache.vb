''' <summary>
''' Process-wide in-memory cache of downloaded text keyed by URL, held in one shared Hashtable of
''' CacheItem entries that record the content, its content type and the time it was stored. AddFile
''' replaces any entry for the same URL. GetContent reports a miss and removes the entry once
''' DateDiff in minutes reaches 30. GetContentType ignores age and returns Nothing only when the URL
''' is absent.
''' </summary>
Public Class DownloadCache
    Private Structure CacheItem
        Public lastdownloaded As DateTime
        Public contenttype As String
        Public contents As String
    End Structure

    Private Shared mhtList As New Hashtable

    Public Shared Sub AddFile(ByVal vsURL As String, ByVal vsContent As String, ByVal vsContentType As String)
        If mhtList.ContainsKey(vsURL) Then mhtList.Remove(vsURL)
        Dim liItem As CacheItem
        liItem = New CacheItem
        liItem.contents = vsContent
        liItem.lastdownloaded = Now
        liItem.contenttype = vsContentType

        mhtList.Add(vsURL, liItem)
    End Sub

    Public Shared Function GetContent(ByVal vsURL As String, ByRef rsContent As String) As Boolean
        If Not mhtList.ContainsKey(vsURL) Then Return False

        Dim liItem As CacheItem = mhtList.Item(vsURL)
        If DateDiff(DateInterval.Minute, liItem.lastdownloaded, Now) >= 30 Then
            mhtList.Remove(vsURL)
            Return False
        End If
        rsContent = liItem.contents
        Return True
    End Function

    Public Shared Function GetContentType(ByVal vsURL As String) As String
        If Not mhtList.ContainsKey(vsURL) Then Return Nothing

        Dim liItem As CacheItem = mhtList.Item(vsURL)
        Return liItem.contenttype
    End Function
End Class
