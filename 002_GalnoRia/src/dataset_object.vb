''' <summary>
''' Holds a dataset's code and name as two public strings, with no behavior.
''' </summary>
Public Class dataset_object
    Public dataset_code, dataset_name As String

End Class
