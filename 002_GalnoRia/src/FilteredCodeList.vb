''' <summary>
''' Groups a string code id and integer position with two string lists, each created empty.
''' </summary>
Public Class FilteredCodeList
    Public dimCodeId As String
    Public dimCodePos As Integer
    Public filteredIs As New List(Of String)
    Public filterNames As New List(Of String)
End Class
