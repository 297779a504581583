''' <summary>
''' Plain record of five public string fields describing one data set.
''' </summary>
Public Class DataSetInfo
    Public dsId As String
    Public dsDescription As String
    Public dsAgencyId As String
    Public dsDSDId As String
    Public dsVersion As String

End Class
