' Plain data holders describe concept schemes, concepts, codelists and structures. An abstract
' reader loads structure-definition XML and passes each document to a subclass's
' GetDataStructures. Both constructors set agencyId and create an empty dsdStructuresList before
' parsing, so overrides can rely on them.
Imports System.Xml.Linq

Public Class ConceptScheme
    Public id As String
    Public agencyId As String
    Public version As String
    Public isExternalReference As String = "false"
    Public structureUrl As String = Nothing
    Public urn As String
End Class

Public Class ConceptInfo
    Public id As String
    Public urn As String
    Public name As String
    Public agencyId As String
    Public language As String = "en"
End Class

Public Class CodelistInfo
    Public id As String
    Public urn As String
    Public structureURL As String
    Public agencyId As String
    Public version As String
    Public name As String
    Public description As String
    Public language As String = "en"
End Class

Public Class StructureInfo
    Public id As String
    Public urn As String
    Public codelist As String = ""
End Class

Public MustInherit Class XmlDsdReader
    Public dsdStructuresList As Hashtable
    Public filepath As String
    Public agencyId As String


    Public MustOverride Sub GetDataStructures(dsdDoc As XDocument)
    Public MustOverride Function GetCodeDesc(vsAnnotation As String, vsConceptValue As String) As String
    Public MustOverride Function GetFrequencyDimension() As String
    Public MustOverride Function GetTimeDimension() As String
    Public MustOverride Function GetPrimaryMeasure() As String

    Public Sub New(dsdFileList As ArrayList, structId As String, structAgencyId As String)
        Dim dsdDoc As XDocument = Nothing
        agencyId = structAgencyId

        dsdStructuresList = New Hashtable

        For Each datafile In dsdFileList
            Try
                ' filepath is reset for every file before parsing, so GetDataStructures sees the
                ' directory of the document it is currently handling.
                filepath = System.IO.Path.GetDirectoryName(datafile)
                dsdDoc = XDocument.Load(datafile)
            Catch ex As Exception
                ' A failed load stops the whole constructor: later files are skipped, while
                ' structures gathered from earlier files stay in dsdStructuresList.
                Console.WriteLine(ex.Message)
                Exit Sub
            End Try
            GetDataStructures(dsdDoc)
        Next
    End Sub
    Public Sub New(dsdDoc As XDocument, structId As String, structAgencyId As String)
        Dim dsdDoc2 As XDocument = Nothing
        agencyId = structAgencyId

        dsdStructuresList = New Hashtable

        dsdDoc2 = dsdDoc
        ' An in-memory document has no source directory, so filepath is left empty.
        filepath = ""

        GetDataStructures(dsdDoc2)
    End Sub
End Class
