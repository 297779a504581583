''' <summary>
''' Holds one series' name, description, frequency, period texts and last-update time.
''' </summary>
Public Class SdmxSeriesInfo2
    Public name, description, freq, startText, endText As String
    Public lastUpdate As DateTime
End Class
