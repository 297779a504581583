''' <summary>
''' Carries a list of URL strings; the field stays Nothing until assigned.
''' </summary>
Public Class InputData
    Public urlList As List(Of String)
End Class
