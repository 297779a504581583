''' <summary>
''' Contract for a job started with an untyped argument, cancellable, and queryable afterwards.
''' </summary>
Public Interface IJob
    Sub DownloadTask(ByVal data As Object)
    Sub CancelOperation()
    Function GetWorkUnits() As Integer
    Function GetErrorMsg() As String
End Interface
