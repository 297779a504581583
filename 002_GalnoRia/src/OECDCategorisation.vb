''' <summary>
''' Data holders for a category tree: a scheme keys its top-level categories, and each category keys
''' nested subcategories and lists its dataflows.
''' </summary>
Public Class Category
    Public Id As String
    Public Name As String
    Public Dataflows As New List(Of Dataflow)
    Public Categories As New Dictionary(Of String, Category)

End Class

Public Class CategoryScheme
    Public Id As String
    Public Name As String
    Public Description As String
    Public Categories As New Dictionary(Of String, Category)
End Class

Public Class Dataflow
    Public Name As String
    Public Id As String
    Public AgencyId As String
    Public DSDId As String
    Public Version As String
    Public Archived As Boolean
End Class
