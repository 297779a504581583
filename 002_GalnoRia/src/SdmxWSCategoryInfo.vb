''' <summary>
''' Public fields describe one category entry with its XML element, link and ids; the constructor
''' starts location and parent at -1.
''' </summary>
Public Class SdmxWSCategoryInfo
    Public location As Long
    Public parent As Integer
    Public description As String
    Public xml_element As Xml.Linq.XElement
    Public link As String
    Public agencyID As String
    Public keyfamilyID As String = ""
Public Sub New()
        location = -1
        parent = -1
    End Sub
End Class
