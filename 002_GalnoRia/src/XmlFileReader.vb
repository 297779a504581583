' Reads XML held in gzip files as a stream, without loading the whole document.
' ExtractFirstElementAsReader advances to the first element, or the first with a given local name,
' and returns the positioned XmlReader. The caller then owns that reader and must close it.
' ExtractElementsFromGzipXmlStream lazily yields each matching element as an XElement, and the
' file stays open until enumeration ends or the enumerator is disposed.
Imports System.IO
Imports System.IO.Compression
Imports System.Xml
Imports System.Xml.Linq


Public Class XmlFileReader

    ''' <summary>
    ''' Returns Nothing when the file is missing, no element matches, or reading fails. Cancellation
    ''' is checked on every node read, and the reader is closed before the cancellation exception is
    ''' rethrown.
    ''' </summary>
    Public Shared Function ExtractFirstElementAsReader(gzipFile As String, Optional targetLocalElement As String = "", Optional ByRef cancellationToken As Threading.CancellationToken = Nothing) As XmlReader
        Dim reader As XmlReader = Nothing

        If File.Exists(gzipFile) Then
            ' The streams are not disposed here: the returned reader owns them (CloseInput) and the
            ' caller closes it; without a match they are closed below.
            Dim fs As FileStream = File.OpenRead(gzipFile)
            Dim gzipStream As GZipStream = New GZipStream(fs, CompressionMode.Decompress)
                    Dim settings = New XmlReaderSettings With {
                            .IgnoreWhitespace = True,
                            .CloseInput = True
                        }

                    Dim xReader = XmlReader.Create(gzipStream, settings)
                    Try
                        While xReader.Read()
                            If cancellationToken.IsCancellationRequested Then Throw New Threading.Tasks.TaskCanceledException("Task cancelled")
                            If xReader.NodeType = XmlNodeType.Element Then
                                ' An empty target matches whichever element is read first, which
                                ' is the document's root element.
                                If targetLocalElement = "" OrElse xReader.LocalName = targetLocalElement Then
                                    reader = xReader
                                    Exit While
                                End If
                            End If
                        End While
                    Catch ex As OperationCanceledException
                        xReader.Close()
                        Throw ex
                    Catch ex As Exception
                        ' Ignore errors, eg if the XML file is not well formed.
                    End Try
                    ' Closing xReader also closes the gzip and file streams through CloseInput, so
                    ' a miss or a swallowed parse error does not leave the file locked.
                    If reader Is Nothing Then xReader.Close()
        End If
        Return reader
    End Function

    ''' <summary>
    ''' Unlike the method above, a missing file or malformed XML raises an exception to the caller,
    ''' and there is no cancellation check.
    ''' </summary>
    Shared Iterator Function ExtractElementsFromGzipXmlStream(gzipFile As String, targetElement As String) As IEnumerable(Of XElement)
        Using fStream As FileStream = New FileStream(gzipFile, FileMode.Open, FileAccess.Read)
            Using gzipStream = New GZipStream(fStream, CompressionMode.Decompress)
                Using xReader As XmlReader = XmlReader.Create(gzipStream, New XmlReaderSettings With {.IgnoreWhitespace = True})
                    xReader.Read()
                    Do Until xReader.EOF
                        If xReader.NodeType = XmlNodeType.Element AndAlso xReader.LocalName = targetElement Then
                            ' ReadFrom consumes the whole element and leaves the reader on the
                            ' following node, so Read must not be called on this branch or the
                            ' next sibling would be skipped. Matching elements nested inside a
                            ' yielded one are not yielded separately.
                            Dim element As XElement = TryCast(XNode.ReadFrom(xReader), XElement)
                            If element IsNot Nothing Then
                                Yield element
                            End If
                        Else
                            xReader.Read()
                        End If
                    Loop
                End Using
            End Using
        End Using
    End Function

End Class
