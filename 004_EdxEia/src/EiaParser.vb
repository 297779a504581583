' Plain holders for cached series and category metadata, where location and parent default to -1.
Imports EViewsEdx

Public Class EiaSeriesInfo
	Public location As Long = -1
	Public parent As Integer = -1
	Public description As String
	Public freq As String
	Public startText As String
	Public endText As String
	Public lastUpdate As DateTime
End Class
Public Class EiaCategoryInfo
	Public location As Long = -1
	Public parent As Integer = -1
	Public description As String
	Public notes As String
End Class
