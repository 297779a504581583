' Stands in for the category side of the SDMX services that 002_GalnoRia browses as a tree (ECB, Eurostat,
' OECD, StatCan): SdmxTreeService adds to SdmxService (Sdmx.vb) the category schemes written in the same data
' set file, data/sdmx/<name>.xml, each category naming the flows filed under it:
'   <scheme id="S1" name="Topic" nameFr="Thème">
'     <category id="ECO" name="Economy"><category id="NAD" name="National accounts" flows="DF_A DF_B"/></category>
'   </scheme>
' and the SDMX 2.1 replies built from them: category schemes and categorisations (a nested category's target
' id is its dot path, e.g. ECO.NAD). Each service picks the replies its callers ask for.

Public Class SdmxCategory
    Public Id, Name, NameFr, Path As String
    Public Flows As New List(Of String)
    Public Children As New List(Of SdmxCategory)
    Public Parent As SdmxCategory

    ''' <summary>This category and all below it, parents first.</summary>
    Public Iterator Function SelfAndBelow() As IEnumerable(Of SdmxCategory)
        Yield Me
        For Each c In Children
            For Each d In c.SelfAndBelow()
                Yield d
            Next
        Next
    End Function
End Class

Public MustInherit Class SdmxTreeService
    Inherits SdmxService

    Private mSchemes As List(Of SdmxCategory)

    ''' <summary>The category schemes of the data set file; a scheme is an SdmxCategory whose Children are its categories.</summary>
    Protected ReadOnly Property Schemes As List(Of SdmxCategory)
        Get
            If mSchemes Is Nothing Then
                Dim root = XDocument.Load(Path.Combine(StubServer.DataFolder, "sdmx", DataFile & ".xml")).Root
                mSchemes = root.Elements("scheme").Select(Function(e) ReadCategory(e, Nothing)).ToList()
            End If
            Return mSchemes
        End Get
    End Property

    Private Shared Function ReadCategory(e As XElement, parent As SdmxCategory) As SdmxCategory
        Dim c As New SdmxCategory With {.Id = e.@id, .Name = e.@name, .NameFr = If(e.@nameFr, e.@name), .Parent = parent}
        c.Path = If(parent Is Nothing OrElse parent.Parent Is Nothing, c.Id, parent.Path & "." & c.Id)
        c.Flows.AddRange(If(e.@flows, "").Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries))
        c.Children.AddRange(e.Elements("category").Select(Function(x) ReadCategory(x, c)))
        Return c
    End Function

    ''' <summary>The scheme of a category (the top of its chain).</summary>
    Protected Shared Function SchemeOf(c As SdmxCategory) As SdmxCategory
        Do While c.Parent IsNot Nothing
            c = c.Parent
        Loop
        Return c
    End Function

    ''' <summary>/categoryscheme: every scheme with its nested categories.</summary>
    Protected Function CategorySchemeReply() As Reply
        Return StructureMessage(New XElement(Str + "CategorySchemes", Schemes.Select(Function(s) New XElement(Str + "CategoryScheme",
            New XAttribute("id", s.Id), New XAttribute("urn", Urn("categoryscheme.CategoryScheme", s.Id)), New XAttribute("agencyID", Data.Agency),
            New XAttribute("version", Data.Version), New XAttribute("isFinal", "true"), Name(s.Name), s.Children.Select(Function(c) CategoryElement(s, c))))))
    End Function

    Private Function CategoryElement(scheme As SdmxCategory, c As SdmxCategory) As XElement
        Return New XElement(Str + "Category", New XAttribute("id", c.Id), New XAttribute("urn", Urn("categoryscheme.Category", scheme.Id) & "." & c.Path),
            Name(c.Name), c.Children.Select(Function(x) CategoryElement(scheme, x)))
    End Function

    ''' <summary>/categorisation: one Categorisation per flow filed under a category (source: the dataflow; target: the category).</summary>
    Protected Function CategorisationReply() As Reply
        Dim items As New List(Of XElement)
        For Each s In Schemes
            For Each c In s.SelfAndBelow().Where(Function(x) x.Parent IsNot Nothing)
                For Each f In c.Flows
                    Dim id = "CAT_" & f & "_" & s.Id & "_" & c.Path
                    items.Add(New XElement(Str + "Categorisation", New XAttribute("id", id), New XAttribute("urn", Urn("categoryscheme.Categorisation", id)),
                        New XAttribute("agencyID", Data.Agency), New XAttribute("version", Data.Version), Name("Categorisation of " & f),
                        New XElement(Str + "Source", Ref(f, "Dataflow", "datastructure")),
                        New XElement(Str + "Target", Ref(c.Path, "Category", "categoryscheme", s.Id))))
                Next
            Next
        Next
        Return StructureMessage(New XElement(Str + "Categorisations", items))
    End Function

    ''' <summary>The ids of the categories a flow is filed under.</summary>
    Protected Function CategoriesOf(flowId As String) As List(Of SdmxCategory)
        Return Schemes.SelectMany(Function(s) s.SelfAndBelow()).Where(Function(c) c.Parent IsNot Nothing AndAlso c.Flows.Contains(flowId)).ToList()
    End Function

    ''' <summary>First and last day of the periods of a flow's series.</summary>
    Protected Sub FlowSpan(flowId As String, ByRef first As Date, ByRef last As Date)
        first = Date.MaxValue : last = Date.MinValue
        Dim d1, d2 As Date
        For Each s In Data.Series.Where(Function(x) x.Flow = flowId)
            For Each o In s.Obs
                SdmxDataSet.Bounds(o.Key, d1, d2)
                If d1 < first Then first = d1
                If d2 > last Then last = d2
            Next
        Next
    End Sub
End Class
