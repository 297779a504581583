' Shows the progress of a BaseJob while the job runs on a background thread. Load reads the
' initial work-unit count and starts Timer1, whose first tick starts the worker thread and then
' Timer2. The job's event handlers only store values in the form's fields. Timer2 copies those
' fields into the bar and label every half second, and hides the form once the job reports
' completion.
Imports System.Threading
Imports System.Windows.Forms

Public Class FrmJobProgress
#Region "Variables"
    Private WithEvents mJob As BaseJob
    Private mThrd As Thread
    Private mProgressCount As Integer
    Private mbDone As Boolean
    Private msProgressString As String
    ''' <summary>
    ''' Total for the progress bar; ResetProgress can change it while the job runs.
    ''' </summary>
    Private miWorkUnits As Integer = 0

#End Region
    Private Sub FrmDownloadProgress_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        miWorkUnits = mJob.GetWorkUnits

        Timer1.Interval = 100
        Timer1.Enabled = True
        Me.Text = mJob.GetTitle
    End Sub

    Public Sub New(ByRef rJob As BaseJob)
        InitializeComponent()

        mJob = rJob
        mThrd = Nothing
        mProgressCount = 0
        msProgressString = "Please Wait ..."
        mbDone = False
    End Sub

    Private Sub Timer1_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        ' Timer1 stays enabled, so every 100 ms it re-applies a changed work-unit count to the bar
        ' and restarts the bar at zero.
        If miWorkUnits <> ProgressBar1.Maximum Then
            ProgressBar1.Maximum = miWorkUnits
            ProgressBar1.Minimum = 0
            ProgressBar1.Value = 0
        End If

        ' mThrd is only Nothing before the first tick, so the job starts exactly once.
        If mThrd Is Nothing Then
            ' Start() is called with no argument, so StartTask receives Nothing as data.
            mThrd = New Thread(AddressOf StartTask)
            mThrd.IsBackground = True
            mThrd.Start()

            Timer2.Interval = 500
            Timer2.Enabled = True
        End If
    End Sub

    Private Sub StartTask(ByVal data As Object)
        mJob.DownloadTask(data)
    End Sub

#Region "TImer2Code"

    Private Sub mJob_ChangeProgressText(ByVal vsText As String) Handles mJob.ChangeProgressText
        msProgressString = vsText
    End Sub

    Private Sub mJob_JobCompleted() Handles mJob.JobCompleted
        mbDone = True
    End Sub

    Private Sub mJob_ResetProgress(ByVal viWorkUnits As Integer) Handles mJob.ResetProgress
        mProgressCount = 0
        miWorkUnits = viWorkUnits
    End Sub

    Private Sub mJob_UpdateProgress() Handles mJob.UpdateProgress
        ' Each UpdateProgress event adds one work unit; Timer2 copies this count into
        ' ProgressBar1.Value.
        mProgressCount += 1
    End Sub

    Private Sub Timer2_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer2.Tick
        ProgressBar1.Value = mProgressCount
        ProgressLabel.Text = msProgressString
        If mbDone Then
            Timer2.Enabled = False
            ' A non-empty error message turns the result into Abort; otherwise the form hides with
            ' its DialogResult unchanged.
            If mJob.GetErrorMsg.Length > 0 Then
                DialogResult = System.Windows.Forms.DialogResult.Abort
            End If
            Me.Hide()
        End If
    End Sub
#End Region

    Private Sub btnStop_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnStop.Click
        msProgressString = "Cancelling..."
        Timer2.Enabled = False
        If mThrd.IsAlive Then
            ' Abort stops the worker thread.
            mThrd.Abort()
        End If
        DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Hide()
    End Sub

End Class
