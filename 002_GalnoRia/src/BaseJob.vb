''' <summary>
''' Abstract base for background jobs behind IJob. It keeps a title, an error message that starts
''' empty, and a cancellation flag that CancelOperation sets for derived classes to read. Derived
''' classes supply DownloadTask and GetWorkUnits. The public Raise methods fire the UpdateProgress,
''' ChangeProgressText, ResetProgress and JobCompleted events, so a job or its caller can report
''' progress to any listener.
''' </summary>
Public MustInherit Class BaseJob
    Implements IJob
    Protected mbCancelled As Boolean
    Protected msTitle As String
    Protected msErrorMsg As String

    Public Sub CancelOperation() Implements IJob.CancelOperation
        mbCancelled = True
    End Sub

    Public MustOverride Sub DownloadTask(ByVal data As Object) Implements IJob.DownloadTask
    Public Function GetTitle() As String
        Return msTitle
    End Function
    Public Sub New(ByVal vsTitle As String)
        msTitle = vsTitle
        mbCancelled = False
        msErrorMsg = ""
    End Sub

    Public MustOverride Function GetWorkUnits() As Integer Implements IJob.GetWorkUnits

    Public Function GetErrorMsg() As String Implements IJob.GetErrorMsg
        Return msErrorMsg
    End Function

    Public Event UpdateProgress()

    Public Sub RaiseUpdateProgress()
        RaiseEvent UpdateProgress()
    End Sub

    Public Event JobCompleted()

    Public Sub RaiseChangeProgressText(ByVal vsText As String)
        RaiseEvent ChangeProgressText(vsText)
    End Sub

    Public Event ChangeProgressText(ByVal vsText As String)

    Public Sub RaiseJobCompleted()
        RaiseEvent JobCompleted()
    End Sub

    Public Sub RaiseResetProgress(ByVal viWorkUnits As Integer)
        RaiseEvent ResetProgress(viWorkUnits)

    End Sub

    Public Event ResetProgress(ByVal viWorkUnits As Integer)

End Class
