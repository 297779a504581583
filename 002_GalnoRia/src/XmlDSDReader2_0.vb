' Resolves code descriptions and key components (frequency, time and primary measure) from one or
' more data structure definition XML documents. Construction picks the documents to search into
' bestDsdList, using the per-document DSDStructureInfo held in dsdStructuresList, which
' GetDataStructures fills. GetCodeDesc chains FindStructure, FindCodeList and GetCodelistValue
' over those documents. Each lookup step keeps its own Hashtable cache keyed by its inputs, so
' repeated lookups skip the XML scans, including lookups that found nothing.
Imports System.Linq
Imports System.Xml.Linq

Public Class XmlDSDReader2_0
    Inherits XmlDsdReader

    ''' <summary>
    ''' Maps "[concept][code]" keys to the resolved description, or to the raw code when no document
    ''' resolved it.
    ''' </summary>
    Private mhtCodeDescCache As New Hashtable
    ''' <summary>
    ''' Cache1 holds the matched CodeList element and cache2 its CodelistInfo under the same key;
    ''' FindCodeList always adds to both together, so a key in cache1 is also in cache2.
    ''' </summary>
    Private mhtCodeListCache1 As New Hashtable
    Private mhtCodeListCache2 As New Hashtable
    ''' <summary>
    ''' Holds StructureInfo per concept, list, structure and document; a Nothing value records a
    ''' miss.
    ''' </summary>
    Private mhtStructureCache As New Hashtable


    ''' <summary>
    ''' Documents searched, in list order, by GetCodeDesc and the component getters.
    ''' </summary>
    Public bestDsdList As List(Of XDocument)

    Public Sub New(ByVal dsdFileList As ArrayList, ByVal structId As String, ByVal structAgencyId As String)
        MyBase.New(dsdFileList, structId, structAgencyId)
        ' Narrows the documents handed to the base class down to those matching the structure's
        ' agency.
        bestDsdList = SelectBestDsdDocs(structAgencyId)
    End Sub
    Public Sub New(ByVal dsdDoc As XDocument, ByVal structId As String, ByVal structAgencyId As String)
        MyBase.New(dsdDoc, structId, structAgencyId)
        ' A single supplied document is searched as is, with no agency filtering.
        bestDsdList = New List(Of XDocument)
        bestDsdList.Add(dsdDoc)
    End Sub

    ''' <summary>
    ''' Keeps documents whose structure agency equals structagencyID and that contain at least one
    ''' ConceptScheme of that same agency. The Hashtable adds each document only once, and the
    ''' result follows Hashtable enumeration order rather than the input order. If no document
    ''' qualifies, every document in dsdStructuresList is returned, so the result is empty only when
    ''' that list is empty.
    ''' </summary>
    Function SelectBestDsdDocs(ByVal structagencyID As String) As IEnumerable(Of XDocument)

        Dim myDocCount As Integer = dsdStructuresList.Count
        Dim TempDocList As New Hashtable
        Dim myDocList As List(Of XDocument)

        For Each entry As DictionaryEntry In dsdStructuresList
            Dim dsd As XDocument = entry.Key
            If CType(entry.Value, DSDStructureInfo).agencyId.Equals(structagencyID) Then
                Dim ConceptSchemes = From x In dsd.Descendants() Where x.Name.LocalName = "ConceptScheme"
                For Each item As XElement In ConceptSchemes
                    ' A ConceptScheme without an agencyID attribute throws here.
                    If structagencyID.Equals(item.Attribute("agencyID").Value.ToString) Then
                        Dim ConceptSchemeItem As New ConceptScheme
                        ConceptSchemeItem.id = item.Attribute("id").Value
                        ConceptSchemeItem.agencyId = item.Attribute("agencyID").Value
                        If Not TempDocList.ContainsKey(dsd) Then
                            TempDocList.Add(dsd, ConceptSchemeItem)
                        End If
                    End If
                Next
            End If
        Next
        myDocList = New List(Of XDocument)

        For Each entry As DictionaryEntry In TempDocList
            Dim dsd As XDocument = entry.Key
            myDocList.Add(dsd)
        Next
        If myDocList.Count = 0 Then
            For Each entry As DictionaryEntry In dsdStructuresList
                Dim dsd As XDocument = entry.Key
                myDocList.Add(dsd)
            Next
        End If

        Return myDocList

    End Function

    Public Overrides Function GetCodeDesc(ByVal vsAnnotation As String, ByVal vsConceptValue As String) As String
        ' For example, GetCodeDesc("FREQ", "A") uses the key "[FREQ][A]".
        Dim cacheId As String = "[" & vsAnnotation & "][" & vsConceptValue & "]"
        If mhtCodeDescCache.ContainsKey(cacheId) Then
            Dim str As String = Util.myCStr(mhtCodeDescCache(cacheId))
            Return str
        End If

        Dim CodeValue As String = ""
        ' A document that lacks the concept or its code list is skipped, so later documents in
        ' bestDsdList are searched too.
        For Each myDsd As XDocument In bestDsdList
            ' find structure information (ID, codelist ID)
            Dim structInfo As StructureInfo = FindStructure(myDsd, vsAnnotation, "Components", "Dimension")
            If structInfo Is Nothing Then
                ' Dimensions are tried before attributes, so a concept that appears as both
                ' resolves through its dimension.
                structInfo = FindStructure(myDsd, vsAnnotation, "Components", "Attribute")
            End If
            If structInfo Is Nothing Then
                ' The concept is not in this document, so the next one is searched.
                Continue For
            End If

            ' find code list
            Dim listInfo As CodelistInfo = Nothing
            ' The code list is matched against this reader's agencyId rather than an agency taken
            ' from the component.
            Dim myCodeList As XElement = FindCodeList(myDsd, structInfo.codelist, agencyId, listInfo)
            If myCodeList Is Nothing Then
                Continue For
            End If

            Dim DSDStructInfo As DSDStructureInfo = dsdStructuresList(myDsd)
            ' The description is chosen in the language recorded for the whole document by
            ' GetDataStructures.
            CodeValue = GetCodelistValue(myCodeList, vsConceptValue, DSDStructInfo.language)
            ' Once a code list is found, its result is final and later documents are not tried,
            ' even if GetCodelistValue fell back to the raw code.
            mhtCodeDescCache.Add(cacheId, CodeValue)

            Return CodeValue
        Next
        ' This line is reached when no document has both the concept and its code list.
        mhtCodeDescCache.Add(cacheId, vsConceptValue)
        Return vsConceptValue
    End Function

    Function FindStructure(ByRef doc As XDocument, _
                           ByVal vsName As String, _
                           ByVal structureListName As String, _
                           ByVal structureName As String) As StructureInfo

        ' The key holds the concept name, list name, structure name and the document's hash code,
        ' e.g. "[FREQ][Components][Dimension][12345]".
        Dim cacheId As String = "[" & vsName & "][" & structureListName & "][" & structureName & "][" & doc.GetHashCode() & "]"
        If mhtStructureCache.ContainsKey(cacheId) Then
            Return mhtStructureCache(cacheId)
        End If

        Dim structInfo As StructureInfo = Nothing

        ' Only descendants of the first element named structureListName are searched.
        Dim descendents = doc.Descendants _
            .Where(Function(x) x.Name.LocalName = structureListName)(0) _
            .Descendants _
            .Where(Function(x) x.Name.LocalName = structureName)

        Dim iCount = descendents.Count()

        For Each item As XElement In descendents
            ' A matching element without conceptRef throws here; one without codelist gets "".
            Dim name = item.Attribute("conceptRef").Value
            If name.Equals(vsName) Then
                Dim codelist = Util.myCAttStr(item.Attribute("codelist"))
                structInfo = New StructureInfo
                structInfo.id = name
                structInfo.codelist = codelist
                ' Hits and misses are both cached, so a missing concept is scanned for only once
                ' per document and structure type.
                mhtStructureCache.Add(cacheId, structInfo)
                Return structInfo
            End If
        Next
        mhtStructureCache.Add(cacheId, structInfo)
        Return structInfo
    End Function

    Public Function FindCodeList(ByRef dsdDocument As XDocument, _
                                 ByVal codelistId As String, _
                                 ByVal agencyID As String, _
                                 ByRef codelistInfo As CodelistInfo) As XElement

        Dim language As String = ""
        ' The key holds the codelist id, agency and the document's hash code, e.g.
        ' "[CL_X][AG][12345".
        Dim cacheId As String = "[" & codelistId & "][" & agencyID & "][" & dsdDocument.GetHashCode()
        ' A cached miss returns Nothing and also resets codelistInfo to Nothing.
        If mhtCodeListCache1.ContainsKey(cacheId) Then
            codelistInfo = mhtCodeListCache2(cacheId)
            Dim codeList1 As XElement = mhtCodeListCache1(cacheId)
            Return codeList1
        End If

        Dim descendents = dsdDocument.Descendants _
                       .Where(Function(x) x.Name.LocalName = "CodeList")
        For Each item In descendents
            Dim ag As String = item.Attribute("agencyID").Value
            Dim id As String = item.Attribute("id").Value
            ' Both id and agency must match exactly. A matching list with no Name descendant is
            ' passed over and the scan continues.
            If codelistId.Equals(id) And ag.Equals(agencyID) Then
                Dim Names = item.Descendants.Where(Function(itm) itm.Name.LocalName = "Name")
                If Names.Count > 0 Then
                    Dim NameNodeItem As XElement = Names.ElementAt(0)
                    Dim NameNodeAttributes As IEnumerable(Of XAttribute) = NameNodeItem.Attributes

                    codelistInfo = New CodelistInfo
                    codelistInfo.agencyId = ag
                    ' The name is the string form of the first child node of the first Name
                    ' element.
                    codelistInfo.name = NameNodeItem.FirstNode.ToString

                    For Each a As XAttribute In NameNodeAttributes
                        ' Compares the local name only, so a namespaced lang attribute such as
                        ' xml:lang matches; if several match, the last one sets the language.
                        If a.Name.LocalName.ToString.Equals("lang") Then
                            language = a.Value.ToString
                            codelistInfo.language = language
                        End If
                    Next

                    mhtCodeListCache1.Add(cacheId, item)
                    Dim ci As CodelistInfo = codelistInfo
                    mhtCodeListCache2.Add(cacheId, ci)
                    Return item
                End If
            End If
        Next
        mhtCodeListCache1.Add(cacheId, Nothing)
        mhtCodeListCache2.Add(cacheId, Nothing)
        Return Nothing
    End Function


    ''' <summary>
    ''' Returns a description for the first Code whose value attribute equals codeId. With
    ''' Descriptions "Annual" (en) and "Annuel" (fr) under code "A", structlang "fr" gives "Annuel"
    ''' and structlang "de" falls through to the first, "Annual". When the code is missing or has no
    ''' Description, codeId itself is returned.
    ''' </summary>
    Function GetCodelistValue(ByRef codelist As XElement,
                              ByVal codeId As String,
                              Optional ByVal structlang As String = "") As String
        Dim descendents = codelist.Descendants _
                        .Where(Function(x) x.Name.LocalName = "Code")

        For Each item As XElement In descendents
            If Util.GetNodeAttribute(item, "value", True) = codeId Then

                Dim descriptions = item.Descendants.Where(Function(itm) itm.Name.LocalName = "Description")

                If structlang.Length > 0 Then
                    For Each desc In descriptions
                        Dim langAttr = Util.GetNodeAttribute(desc, "lang", True)
                        If langAttr = structlang Then
                            Return desc.FirstNode.ToString
                        End If
                    Next
                End If

                ' else take 1st item
                For Each desc In descriptions
                    Return desc.FirstNode.ToString
                Next
                ' The first matching code ends the search even when it has no description, so
                ' later codes with the same value are never examined.
                Exit For

            End If
        Next

        Return codeId
    End Function


    Public Overrides Sub GetDataStructures(ByVal dsdDoc As XDocument)
        ' Collects structure details from the first child element under the KeyFamilies elements.
        Dim StructureList = dsdDoc.Descendants.Where(Function(x) (x.Name.LocalName = "KeyFamilies" Or x.Name.LocalName = "message:KeyFamilies"))
        Dim dsdInfo As New DSDStructureInfo
        If StructureList.Count > 0 Then
            Dim StructureElements As System.Collections.Generic.IEnumerable(Of XElement) = StructureList.Elements()
            Dim structureNode As XElement = StructureElements.ElementAt(0)

            dsdInfo.id = structureNode.Attribute("id")
            dsdInfo.agencyId = structureNode.Attribute("agencyID")
            dsdInfo.version = structureNode.Attribute("version")

            Dim NameNodeItem = StructureList.Descendants _
                .Where(Function(x) x.Name.LocalName = "Name")

            Dim NameNodeAttributes As IEnumerable(Of XAttribute) = NameNodeItem.Attributes()

            ' Looks at the attributes of every Name under KeyFamilies, so the last lang value
            ' found becomes the document's language.
            For Each attr As XAttribute In NameNodeAttributes
                If attr.Name.LocalName.ToString.Equals("lang") Then
                    dsdInfo.language = attr.Value.ToString
                End If
            Next

            ' A document without KeyFamilies is never added, so it takes no part in
            ' SelectBestDsdDocs or the lookups.
            dsdStructuresList.Add(dsdDoc, dsdInfo)
        End If
    End Sub
    ''' <summary>
    ''' Returns the conceptRef of the first Dimension, scanning documents in bestDsdList order,
    ''' whose isFrequencyDimension attribute is exactly "true". Other casings do not match, and an
    ''' empty string means none was found.
    ''' </summary>
    Public Overrides Function GetFrequencyDimension() As String

        Dim freqDim As String = ""
        For Each dsdDoc As XDocument In bestDsdList
            Dim descendents = dsdDoc.Descendants _
                        .Where(Function(x) x.Name.LocalName = "Components")(0) _
                        .Descendants _
                        .Where(Function(x) x.Name.LocalName = "Dimension")

            Dim iCount = descendents.Count()

            For Each item As XElement In descendents
                ' Dimensions without the attribute are skipped instead of throwing on a missing
                ' attribute.
                If (item.Attribute("isFrequencyDimension") Is Nothing) Then
                    Continue For
                End If
                Dim freq = item.Attribute("isFrequencyDimension").Value
                If freq IsNot Nothing Then
                    If freq.Equals("true") Then
                        freqDim = item.Attribute("conceptRef").Value
                        Return freqDim
                    End If
                End If

            Next
        Next
        Return freqDim
    End Function

    ''' <summary>
    ''' Each TimeDimension found overwrites the previous one, so the last one in the last document
    ''' that has any wins; the result is empty when there are none.
    ''' </summary>
    Public Overrides Function GetTimeDimension() As String

        Dim timeDim As String = ""
        For Each dsdDoc As XDocument In bestDsdList
            Dim descendents = dsdDoc.Descendants _
                .Where(Function(x) x.Name.LocalName = "Components")(0) _
                .Descendants _
                .Where(Function(x) x.Name.LocalName = "TimeDimension")

            Dim iCount = descendents.Count()

            For Each item As XElement In descendents
                timeDim = item.Attribute("conceptRef").Value
            Next
        Next
        Return timeDim
    End Function

    ''' <summary>
    ''' Like GetTimeDimension, the last PrimaryMeasure across all documents wins, and the result is
    ''' empty when none exists.
    ''' </summary>
    Public Overrides Function GetPrimaryMeasure() As String
        Dim primaryMeasure As String = ""
        For Each dsdDoc As XDocument In bestDsdList
            Dim descendents = dsdDoc.Descendants _
                .Where(Function(x) x.Name.LocalName = "Components")(0) _
                .Descendants _
                .Where(Function(x) x.Name.LocalName = "PrimaryMeasure")

            Dim iCount = descendents.Count()

            For Each item As XElement In descendents
                primaryMeasure = item.Attribute("conceptRef").Value
            Next

        Next
        Return primaryMeasure
    End Function
End Class
