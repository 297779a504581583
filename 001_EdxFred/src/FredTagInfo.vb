''' <summary>
''' Tag record holding a location, a string parent, a series count and a popularity score.
''' </summary>
Public Class FredTagInfo
    Public location As Long
    Public parent As String
    Public description As String
    Public seriesCount As Integer
    Public popularity As Double
End Class
