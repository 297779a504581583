''' <summary>
''' Series record of text fields and update time, with location and parent starting at -1.
''' </summary>
Public Class FredSeriesInfo
    Public location As Long = -1
    Public parent As Integer = -1
    Public description, freq, startText, endText As String
    Public lastUpdate As DateTime
    Public freqShort, saShort, unitsShort As String
End Class
