''' <summary>
''' Category record whose location and parent fields start at -1.
''' </summary>
Public Class FredCategoryInfo
    Public location As Long = -1
    Public parent As Integer = -1
    Public description, notes, link As String
End Class
