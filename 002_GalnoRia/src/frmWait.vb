' Shows a wait dialog while one URL is downloaded on a background thread, and keeps the result for
' the caller. Load starts DownloadTask with the URL. DownloadTask fills the content, content type,
' status code and error message fields. A 0.4 s timer polls the thread: once it ends, the dialog
' result becomes OK if no error message was recorded and No otherwise, and the form hides. Cancel
' aborts the thread and returns Cancel. The Get methods expose the fields afterwards, and mObj
' guards the started flag shared by the two threads.
Option Explicit On
Option Strict On

Imports System.Net
Imports System.Threading
Imports System.IO
Imports System.IO.Compression
Imports System

Public Class frmWait
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Number of dots (1 to 3) currently appended to Label1 by the timer animation.
    ''' </summary>
    Private miDotCnt As Integer = 0
    ''' <summary>
    ''' Time of the last dot update; the timer redraws only when at least a second has passed since
    ''' then.
    ''' </summary>
    Private mdLastEvent As Date

    Public mbCancelled As Boolean
    Private msMsg As String = ""
    Private msURL As String = ""
    Private msErrorMsg As String = ""
    Private msContentType As String = ""
    Private mThrd As Thread
    Private msContents As String = ""
    ''' <summary>
    ''' Starts at a non-OK value, so GetResponseCode never reports OK if the request fails before a
    ''' status is read.
    ''' </summary>
    Private mStatusCode As HttpStatusCode = HttpStatusCode.MultipleChoices
    ''' <summary>
    ''' Written by the worker and read by the timer, both under mObj; timer ticks do nothing until
    ''' it is True.
    ''' </summary>
    Private mbDownloadTaskStarted As Boolean = False
    Private mObj As Object = New Object
    ''' <summary>
    ''' When not None, this forces the decompression used for the body and ignores the response's
    ''' Content-Encoding header.
    ''' </summary>
    Private defaultEncoding As DataEncodingType
    'link: http://www.codeproject.com/Articles/491778/Compression-and-Decompression-of-Data-using-wrapp
    Public Sub New(ByVal vsMsg As String, ByVal vsURL As String, Optional ByVal defaultEncoding As DataEncodingType = DataEncodingType.None)
        ' Only stores the message, URL and encoding; nothing is fetched until the form's Load
        ' event.
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        miDotCnt = 0
        ' A timestamp far in the past, so the first tick after the worker starts draws a dot at
        ' once.
        mdLastEvent = #1/1/1999#
        mbCancelled = False
        msMsg = vsMsg
        msURL = vsURL
        Me.defaultEncoding = defaultEncoding
        'Add any initialization after the InitializeComponent() call

    End Sub

    Public Function GetErrorMsg() As String
        Return msErrorMsg
    End Function

    Public Function GetContentType() As String
        Return msContentType
    End Function

    Public Function GetContent() As String
        Return msContents
    End Function

    Public Function GetResponseCode() As HttpStatusCode
        Return mStatusCode
    End Function

    Private Sub frmWait_Load _
                (ByVal sender As System.Object, _
                 ByVal e As System.EventArgs) _
                Handles MyBase.Load
        Dim ParameterString As String

        '----- The cursor will become an hourglass when it's within the body of the form.
        Me.Cursor = System.Windows.Forms.Cursors.WaitCursor

        ' An empty message keeps whatever text Label1 already has.
        If msMsg.Length > 0 Then
            Label1.Text = msMsg
        End If

        mbDownloadTaskStarted = False
        mThrd = New Thread(AddressOf DownloadTask)
        ' A background thread does not keep the process running if the form is closed while it
        ' downloads.
        mThrd.IsBackground = True
        mThrd.Start(msURL)

        TimerProgress.Interval = 400 ' 0.4 s
        TimerProgress.Enabled = True

       
    End Sub

    ''' <summary>
    ''' Runs on the worker thread and only writes fields that the UI reads after the thread ends.
    ''' The error paths, apart from an abort, leave msErrorMsg non-empty, which TimerProgress_Tick
    ''' turns into DialogResult.No.
    ''' </summary>
    Sub DownloadTask(ByVal data As Object)
        Dim url As String
        Dim hReq As HttpWebRequest
        Dim sJSONResponse As String
        Dim bGZip As Boolean
        SyncLock mObj
            mbDownloadTaskStarted = True
        End SyncLock
        url = Util.myCStr(data)

        Try

            Dim hRsp As HttpWebResponse = Nothing

            Try


                Dim uri As New Uri(url)
                ' ORs TLS 1.1 and 1.2 into the process-wide setting, keeping protocols already
                ' enabled; later requests in the process are affected too.
                ServicePointManager.SecurityProtocol = ServicePointManager.SecurityProtocol Or SecurityProtocolType.Tls11 Or SecurityProtocolType.Tls12

                hReq = CType(WebRequest.Create(uri), HttpWebRequest)
                hReq.AllowAutoRedirect = True
                hReq.Method = "GET"
                hReq.KeepAlive = False
                hReq.UserAgent = "EViews"
                hReq.Accept = "text/html,application/xhtml+xml,application/xml"
                ' Automatic decompression is not enabled on the request, so a compressed body is
                ' unwrapped by hand below.
                hReq.Headers.Add("Accept-Encoding", "gzip, deflate")

                '----- Get the response object
                hRsp = CType(hReq.GetResponse(), HttpWebResponse)

                '----- Read the status code
                If hRsp Is Nothing Then
                    msErrorMsg = "Could not get response object"
                    Exit Sub
                Else

                    '----- If the status is not 200 (OK) then treat the connection as failed
                    mStatusCode = hRsp.StatusCode
                    ' Redirects are already followed and error statuses raise WebException, so
                    ' this branch rejects the remaining non-200 codes, such as 204 No Content.
                    If Not hRsp.StatusCode = HttpStatusCode.OK Then
                        msErrorMsg = "Response was " & CStr(mStatusCode)
                        Exit Sub
                    End If

                    msContentType = hRsp.ContentType

                    '----- Read the response
                    If defaultEncoding <> DataEncodingType.None Then
                        ' With a forced encoding, any value other than Gzip or Deflate leaves
                        ' msContents empty.
                        If defaultEncoding = DataEncodingType.Gzip Then
                            Using ms As Stream = New GZipStream(hRsp.GetResponseStream(), CompressionMode.Decompress)
                                Using sr As StreamReader = New StreamReader(ms)
                                    msContents = sr.ReadToEnd()
                                End Using
                            End Using
                        ElseIf defaultEncoding = DataEncodingType.Deflate Then
                            Using ms As Stream = New DeflateStream(hRsp.GetResponseStream(), CompressionMode.Decompress)
                                Using sr As StreamReader = New StreamReader(ms)
                                    msContents = sr.ReadToEnd()
                                End Using
                            End Using

                        End If

                    Else


                        ' The header is compared as exact text, so a value such as "GZIP" or
                        ' "gzip, br" falls to Case Else and the raw bytes are read as text.
                        Select Case hRsp.ContentEncoding
                            Case "gzip"
                                Using ms As Stream = New GZipStream(hRsp.GetResponseStream(), CompressionMode.Decompress)
                                    Using sr As StreamReader = New StreamReader(ms)
                                        msContents = sr.ReadToEnd()
                                    End Using
                                End Using


                            Case "deflate"

                                Using ms As Stream = New DeflateStream(hRsp.GetResponseStream(), CompressionMode.Decompress)
                                    Using sr As StreamReader = New StreamReader(ms)
                                        msContents = sr.ReadToEnd()
                                    End Using
                                End Using

                            Case Else
                                ' StreamReader decodes as UTF-8 unless a byte order mark says
                                ' otherwise; the charset in the content type is not consulted.
                                Using sr As StreamReader = New StreamReader(hRsp.GetResponseStream())
                                    msContents = sr.ReadToEnd()
                                End Using
                        End Select
                    End If

                End If


            Catch ex As WebException

                '----- Close the response... and report the failure, so the dialog returns No
                Dim eResp As HttpWebResponse = CType(ex.Response, HttpWebResponse)
                ' A server error status gives, for example, "Response was 404"; with no response,
                ' such as a failed name lookup, the exception text is used.
                msErrorMsg = If(eResp Is Nothing, ex.Message, "Response was " & CInt(eResp.StatusCode).ToString())
                If eResp IsNot Nothing Then eResp.Close()

            Finally

                '----- ...and get rid of the response
                If hRsp IsNot Nothing Then
                    ' Finally also runs on the Exit Sub paths above, so any response that was
                    ' obtained gets closed.
                    hRsp.Close()
                    hRsp = Nothing
                End If

            End Try

        Catch ex As Threading.ThreadAbortException

        Catch ex As Exception
            ' Catches errors such as a malformed URL thrown by New Uri; the abort raised by Cancel
            ' goes to the previous clause and sets no message.
            msErrorMsg = ex.Message
            Exit Sub
        End Try

    End Sub

    Private Sub cmdCancel_Click _
(ByVal sender As System.Object, _
ByVal e As System.EventArgs) _
Handles cmdCancel.Click

        ' The timer is stopped first so that a later tick cannot replace the Cancel result with OK
        ' or No.
        TimerProgress.Enabled = False
        cmdCancel.Enabled = False
        mbCancelled = True
        Label1.Text = "Cancelling..."
        ' Lets "Cancelling..." paint before the thread is aborted and the form hides.
        Application.DoEvents()
        If mThrd.IsAlive Then
            mThrd.Abort()
        End If
        DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Hide()

    End Sub

    Private Sub TimerProgress_Tick _
(ByVal sender As System.Object, _
ByVal e As System.EventArgs) _
Handles TimerProgress.Tick


        Dim sLabel As String

        SyncLock mObj
            ' The worker may not have run yet, so its state is not judged until it reports that it
            ' has started.
            If Not mbDownloadTaskStarted Then
                Exit Sub
            End If
        End SyncLock

        ' The thread has ended, either normally or through an error path, so the outcome rests
        ' only on whether msErrorMsg was set.
        If Not mThrd.IsAlive Then
            '----- If not cancelled, hide the form

            If msErrorMsg.Length > 0 Then
                DialogResult = System.Windows.Forms.DialogResult.No
                TimerProgress.Enabled = False
            Else
                DialogResult = System.Windows.Forms.DialogResult.OK
            End If
            Me.Hide()
            Exit Sub
        End If

        '----- If no cancellation. Update the progress
        If Not mbCancelled Then
            ' With 0.4 s ticks, the dots change at most once a second: "Loading" becomes
            ' "Loading.", "Loading..", "Loading...", then "Loading." again, because a count of 4
            ' wraps to 1.
            If DateDiff(DateInterval.Second, mdLastEvent, Now) >= 1 Then
                mdLastEvent = Now
                miDotCnt += 1
                If miDotCnt = 4 Then
                    miDotCnt = 1
                End If

                sLabel = Label1.Text
                ' Trailing dots are stripped before new ones are added so they don't pile up; this
                ' also removes dots that ended the original message.
                Do While sLabel.EndsWith(".")
                    sLabel = Mid(sLabel, 1, sLabel.Length - 1)
                Loop

                For i As Integer = 1 To miDotCnt
                    sLabel += "."
                Next i
                Label1.Text = sLabel
                Application.DoEvents()
            End If
        End If

    End Sub
End Class
