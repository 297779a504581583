''' <summary>
''' Holds the identifier, description, position and three XML elements for one dimension and its
''' code list, filled in by callers.
''' </summary>
Public Class DimCodeList
    Public id As String
    Public desc As String
    Public pos As Integer
    Public d As Xml.Linq.XElement
    Public cl As Xml.Linq.XElement
    Public constraints As Xml.Linq.XElement
    Public Sub New()
    End Sub
End Class
