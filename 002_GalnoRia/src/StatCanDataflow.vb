''' <summary>
''' Data holders for a subject hierarchy: each subject nests child subjects by code and lists its
''' cubes, and each cube keeps its product id, date range, subject codes and dimensions.
''' </summary>
Public Class StatCanDimension
	Property DimensionNameEn As String
	Property DimensionNameFr As String
	Property DimensionPositionId As String
	Property HasUOM As Boolean
End Class

Public Class Subject
	Property SubjectCode As String
	Property SubjectEn As String
	Property SubjectFr As String
	Property Subjects As Dictionary(Of String, Subject)
	Property Tables As List(Of Cube)
End Class

Public Class Cube
	Property ProductId As String
	Property CubeTitleEn As String
	Property CubeStartDate As String
	Property CubeEndDate As String
	Property SubjectCode As List(Of String)
	Property Dimensions As List(Of StatCanDimension)
	Property Archived As Integer
End Class
