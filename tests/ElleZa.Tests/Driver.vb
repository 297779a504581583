''' <summary>
''' Drives modal dialogs as a user would: a timer runs each step once a visible form of the step's
''' type is open. A step may press a button that opens another modal dialog; a fresh timer then
''' ticks inside that dialog's loop and runs the next step there. On a failing step or after
''' 20 s every open form is closed, so no modal loop is left waiting.
''' </summary>
Public Class Driver
    Private ReadOnly steps As New Queue(Of KeyValuePair(Of Type, Action(Of Form)))
    Private ticker As Timer
    Private ReadOnly watch As Stopwatch = Stopwatch.StartNew()
    Public Failure As Exception

    Public Function Upon(Of T As Form)(stepAction As Action(Of T)) As Driver
        steps.Enqueue(New KeyValuePair(Of Type, Action(Of Form))(GetType(T), Sub(f) stepAction(DirectCast(f, T))))
        If ticker Is Nothing Then NewTicker()
        Return Me
    End Function

    ''' <summary>A timer busy in a step does not tick again, so each step gets a fresh one.</summary>
    Private Sub NewTicker()
        If ticker IsNot Nothing Then ticker.Stop()
        ticker = New Timer With {.Interval = 50}
        AddHandler ticker.Tick, AddressOf Tick
        ticker.Start()
    End Sub

    Private Sub Tick(sender As Object, e As EventArgs)
        If steps.Count = 0 Then ticker.Stop() : Return
        Dim nextStep = steps.Peek()
        Dim target = Application.OpenForms.Cast(Of Form).LastOrDefault(Function(f) f.GetType Is nextStep.Key AndAlso f.Visible)
        If watch.Elapsed.TotalSeconds > 20 Then Abort(New TimeoutException("no " & nextStep.Key.Name & " appeared"))
        If target Is Nothing Then Return
        steps.Dequeue()
        NewTicker()
        Try
            nextStep.Value.Invoke(target)
        Catch ex As Exception
            Abort(ex)
        End Try
    End Sub

    Private Sub Abort(ex As Exception)
        If Failure Is Nothing Then Failure = ex
        steps.Clear()
        For Each f In Application.OpenForms.Cast(Of Form).Reverse().ToList()
            f.DialogResult = DialogResult.Cancel
        Next
    End Sub

    ''' <summary>Rethrows a step's failure, and fails when steps were left undone.</summary>
    Public Sub Check()
        ticker.Stop()
        If Failure IsNot Nothing Then Throw New Exception("dialog step failed", Failure)
        Assert.Empty(steps)
    End Sub
End Class
