' Resolves SDMX structure files into readable text, chiefly by turning a dimension or attribute id
' plus a code value into that code's name. The constructors pick, from the base reader's
' document-to-structure table, the documents to search, and bestDsdList then feeds every lookup.
' GetCodeDesc chains FindStructure, FindConcept, GetConceptScheme, FindCodeList or
' FindCodeListFromConcept and GetCodelistValue, and may load further documents named by a concept
' scheme's structureURL. Results of structure, codelist and description lookups are kept in
' per-instance caches, misses included, so repeated calls skip the XML scans.
Imports System.IO

Public Class XmlDSDReader2_1
    Inherits XmlDsdReader


    ''' <summary>
    ''' Maps "[annotation][value]" to the text GetCodeDesc returned, which is the value itself when
    ''' no code name was found.
    ''' </summary>
    Dim mhtCodeDescCache As New System.Collections.Hashtable
    ''' <summary>
    ''' Maps a codelist id and agency to the matching Codelist element, or Nothing for a cached
    ''' miss. It is kept in step with the next table under the same key.
    ''' </summary>
    Dim mhtCodeListCache1 As New System.Collections.Hashtable
    ''' <summary>
    ''' Holds the CodelistInfo that FindCodeList passes back by reference, so a cache hit can
    ''' restore it along with the element.
    ''' </summary>
    Dim mhtCodeListCache2 As New System.Collections.Hashtable
    ''' <summary>
    ''' Holds FindStructure results, including Nothing for a miss, under a key that includes the
    ''' document's hash code.
    ''' </summary>
    Dim mhtStructureCache As New System.Collections.Hashtable

    ''' <summary>
    ''' Documents that the lookup methods search in list order. The first document that yields an
    ''' answer ends the search.
    ''' </summary>
    Public bestDsdList As List(Of XDocument)

    ''' <summary>
    ''' Lets the base reader load the files first, because SelectBestDsdDocs reads the base's
    ''' dsdStructuresList and needs entries to choose from.
    ''' </summary>
    Public Sub New(ByVal dsdFileList As ArrayList, ByVal structId As String, ByVal structAgencyId As String)
        MyBase.New(dsdFileList, structId, structAgencyId)

        bestDsdList = CType(SelectBestDsdDocs(structId, structAgencyId), List(Of XDocument))

    End Sub

    ''' <summary>
    ''' With a single document there is nothing to choose, so that document alone becomes the search
    ''' list.
    ''' </summary>
    Public Sub New(ByVal dsdDoc As XDocument, ByVal structId As String, ByVal structAgencyId As String)
        MyBase.New(dsdDoc, structId, structAgencyId)

        bestDsdList = New List(Of XDocument)
        bestDsdList.Add(dsdDoc)

    End Sub


    ''' <summary>
    ''' Keeps only documents whose recorded structure matches both id and agency and which hold a
    ''' ConceptScheme of that agency. It then prefers one document whose chosen scheme is not an
    ''' external reference. If none qualifies, it returns every kept document, and it returns an
    ''' empty list when no document matches.
    ''' </summary>
    Function SelectBestDsdDocs(structid As String, structagencyID As String) As IEnumerable(Of XDocument)
        Dim ln = dsdStructuresList.Count
        Dim ofilteredList As New Hashtable
        Dim xreturnList As List(Of XDocument)
        Dim xenumerator = dsdStructuresList.GetEnumerator()

        While xenumerator.MoveNext

            Dim xitem As DictionaryEntry = xenumerator.Current
            Dim xdoc As XDocument = CType(xitem.Key, XDocument)
            Dim xstructInfo As DSDStructureInfo = CType(xitem.Value, DSDStructureInfo)

            ' `And` evaluates both sides, so a match needs both the structure id and its agency to
            ' be equal.
            If (xstructInfo.id.Equals(structid) And xstructInfo.agencyId.Equals(structagencyID)) Then
                Dim xconceptSchemes As IEnumerable(Of XElement) = xdoc.Descendants.Where(Function(x) x.Name.LocalName = "ConceptScheme")

                For Each itm As XElement In xconceptSchemes
                    ' Only concept schemes owned by the requested agency count. Schemes from other
                    ' agencies in the same document are ignored.
                    If (structagencyID.Equals(itm.Attribute("agencyID").Value.ToString)) Then
                        Dim xconceptSchemeInfo As New ConceptScheme()
                        xconceptSchemeInfo.id = itm.Attribute("id").Value
                        xconceptSchemeInfo.agencyId = itm.Attribute("agencyID").Value
                        xconceptSchemeInfo.version = itm.Attribute("version").Value

                        If (itm.Attribute("isExternalReference") IsNot Nothing) Then
                            xconceptSchemeInfo.isExternalReference = itm.Attribute("isExternalReference").Value
                        End If
                        ' A document keeps one entry. A later scheme replaces it only when it is
                        ' not an external reference.
                        If Not ofilteredList.ContainsKey(xdoc) OrElse "false".Equals(xconceptSchemeInfo.isExternalReference) Then
                            ofilteredList(xdoc) = xconceptSchemeInfo
                        End If
                    End If
                Next
            End If
        End While

        xreturnList = New List(Of XDocument)

        ' Hashtable order is not insertion order, so when several documents hold an internal
        ' scheme, which one is returned depends on the table. Exactly one is returned.
        Dim oEnumerator1 As IDictionaryEnumerator = ofilteredList.GetEnumerator()
        While oEnumerator1.MoveNext()
            Dim oItem As DictionaryEntry = oEnumerator1.Current
            Dim structinfo As ConceptScheme = CType(oItem.Value, ConceptScheme)
            Dim document As XDocument = CType(oItem.Key, XDocument)

            If (structinfo.isExternalReference.Equals("false")) Then
                xreturnList.Add(document)
                Exit While
            End If
        End While

        ' No internal scheme was found, so all matching documents are returned, again in the
        ' table's order.
        If (xreturnList.Count = 0) Then
            Dim oEnumerator2 As IDictionaryEnumerator = ofilteredList.GetEnumerator()
            While oEnumerator2.MoveNext()
                Dim oItem As DictionaryEntry = oEnumerator2.Current
                Dim document As XDocument = CType(oItem.Key, XDocument)
                xreturnList.Add(document)
            End While
        End If

        Return xreturnList
    End Function

    ''' <summary>
    ''' Returns the name of code vsConceptValue in the codelist bound to the component vsAnnotation,
    ''' or vsConceptValue itself when no name is found. The search walks bestDsdList and can follow
    ''' one or two structureURL links into other files.
    ''' </summary>
    Public Overrides Function GetCodeDesc(vsAnnotation As String, vsConceptValue As String) As String
        ' For example, annotation "FREQ" and value "A" give the key "[FREQ][A]".
        Dim cacheKey As String = "[" & vsAnnotation & "]" & "[" & vsConceptValue & "]"
        If mhtCodeDescCache.ContainsKey(cacheKey) Then Return Util.myCStr(mhtCodeDescCache(cacheKey))
        Dim sStructureDecription As String = ""
        Dim structureURL As String = Nothing
        'remember the current directory
        Dim currentPath As String = Directory.GetCurrentDirectory()

        ' set current directory
        If filepath.Length > 0 Then
            ' The working directory is process-wide, so it is switched here, letting a relative
            ' structureURL load against filepath. It is put back before each return below.
            Directory.SetCurrentDirectory(filepath)
        End If

        For Each dsdDoc As XDocument In bestDsdList

            ' Dimensions are searched first. Attributes are searched only when no dimension has
            ' this id.
            Dim oStructureInfo As StructureInfo = FindStructure(dsdDoc, vsAnnotation, "DimensionList", "Dimension")

            If oStructureInfo Is Nothing Then
                ' get the annotation from the attribute list
                oStructureInfo = FindStructure(dsdDoc, vsAnnotation, "AttributeList", "Attribute")
            End If

            ' Not finding the concept in a document moves the search on to the next one.
            If oStructureInfo Is Nothing Then
                Continue For
            Else
                ' Besides the concept, this passes back the structureURL of the concept scheme
                ' whose urn matched, which may point to a file holding the full scheme.
                Dim oConceptInfo As ConceptInfo = FindConcept(dsdDoc, oStructureInfo.urn, oStructureInfo.id, structureURL)
                If oConceptInfo Is Nothing AndAlso structureURL IsNot Nothing Then
                    ' The concept lives in an external scheme. Its file replaces dsdDoc for the
                    ' rest of this iteration, so the codelist search below also runs against the
                    ' loaded file.
                    dsdDoc = XDocument.Load(structureURL)
                    'getting conceptscheme
                    Dim csObj As ConceptScheme
                    csObj = GetConceptScheme(dsdDoc, oStructureInfo.urn)

                    ' The loaded file may itself refer onward through its own scheme's
                    ' structureURL. That second hop is followed once, then the concept is searched
                    ' again.
                    If csObj IsNot Nothing AndAlso csObj.structureUrl IsNot Nothing Then
                        dsdDoc = XDocument.Load(csObj.structureUrl)
                    End If

                    oConceptInfo = FindConcept(dsdDoc, oStructureInfo.urn, oStructureInfo.id, structureURL)
                End If

                If oConceptInfo IsNot Nothing AndAlso oConceptInfo.urn IsNot Nothing Then
                    Dim vrCodeListInfo As CodelistInfo = Nothing
                    Dim xcodeList As XElement
                    ' A codelist named in LocalRepresentation is looked up by id. Otherwise the
                    ' codelist is found through the concept's urn.
                    If (oStructureInfo.codelist.Length > 0) Then

                        xcodeList = FindCodeList(dsdDoc, oStructureInfo.codelist, oConceptInfo.agencyId, vrCodeListInfo)
                    Else
                        xcodeList = FindCodeListFromConcept(dsdDoc, oConceptInfo.urn, oConceptInfo.agencyId, vrCodeListInfo)
                    End If

                    ' This early return is not cached, so the same pair is looked up again on a
                    ' later call.
                    If xcodeList Is Nothing Then
                        Directory.SetCurrentDirectory(currentPath)
                        Return vsConceptValue
                    Else
                        Dim xstructure As DSDStructureInfo = CType(dsdStructuresList(dsdDoc), DSDStructureInfo)
                        ' The codelist's language, taken from its Description, selects which of a
                        ' code's names is returned.
                        sStructureDecription = GetCodelistValue(xcodeList, vsConceptValue, vrCodeListInfo.language)

                        ' The key is absent here, since a hit returned at the top and nothing
                        ' between adds it.
                        mhtCodeDescCache.Add(cacheKey, sStructureDecription)
                        Directory.SetCurrentDirectory(currentPath)
                        Return sStructureDecription
                    End If

                End If
            End If
        Next

        'back to original directory
        Directory.SetCurrentDirectory(currentPath)

        ' No document gave a name, so the raw value is cached and every later call with this pair
        ' returns it without searching.
        mhtCodeDescCache.Add(cacheKey, vsConceptValue)
        Return vsConceptValue

    End Function

    ''' <summary>
    ''' Finds the component whose id equals vsName inside the first element called
    ''' structureListName. It returns its concept reference as "agency:scheme(version)" in urn, the
    ''' concept id in id, and any LocalRepresentation Ref id in codelist. It returns Nothing when no
    ''' component matches, or when the match has no concept reference.
    ''' </summary>
    Public Function FindStructure(ByRef doc As XDocument, vsName As String, structureListName As String, structureName As String) As StructureInfo

        ' The key holds the document's hash code, so a miss in one document leaves later
        ' documents to be searched.
        Dim sKey As String = "[" & vsName & "]" & "[" & structureListName & "][" & doc.GetHashCode() & "]"
        If mhtStructureCache.ContainsKey(sKey) Then Return CType(mhtStructureCache(sKey), StructureInfo)

        Dim foundStructure As StructureInfo = Nothing

        ' Take(1) limits the search to the first list of that name in the document. Components in
        ' any later list of the same name are never seen.
        Dim oDimensionList As IEnumerable(Of XElement) = doc.Descendants.Where(Function(x) x.Name.LocalName = structureListName).Take(1).Descendants.Where(Function(x) x.Name.LocalName = structureName)

        Dim ii As Integer = oDimensionList.Count()
        Dim urn As String = ""
        Dim id As String = ""
        Dim agencyId As String = ""
        Dim maintainableParentVersion As String = ""
        Dim codelist As String = ""

        For Each itm As XElement In oDimensionList
            ' Each component needs an id attribute. One without it makes .Value fail on Nothing.
            Dim typeName As String = itm.Attribute("id").Value

            'searching for "ConceptIdentity" node
            Dim xconceptIdentity As IEnumerable(Of XElement) = itm.Descendants.Where(Function(itm1) itm1.Name.LocalName = "ConceptIdentity")

            'process if "ConceptIdentity" is found
            If Not xconceptIdentity Is Nothing Then

                'searching for "URN" node
                Dim xref As IEnumerable(Of XElement) = xconceptIdentity.Descendants.Where(Function(itm2) itm2.Name.LocalName = "URN")

                If xref.Count > 0 Then
                    ' The URN form carries the whole reference as text, for example
                    ' "...Concept=AG:CS(1.0).FREQ". It is split further down.
                    urn = xref.ElementAt(0).FirstNode.ToString
                Else
                    'searching for "Ref" node
                    Dim xs As IEnumerable(Of XAttribute) = xconceptIdentity.Descendants.Where(Function(itm2) itm2.Name.LocalName = "Ref").Attributes
                    ' The Ref form spreads the reference over attributes. The parent scheme id
                    ' goes into urn, and the urn then takes the no-dot branch below.
                    For Each xAttr As XAttribute In xs
                        Dim attrName As String = xAttr.Name.ToString
                        If attrName.Equals("maintainableParentID") Then
                            urn = xAttr.Value.ToString
                        ElseIf attrName.Equals("id") Then
                            id = xAttr.Value.ToString
                        ElseIf attrName.Equals("agencyID") Then
                            agencyId = xAttr.Value.ToString
                        ElseIf attrName.Equals("maintainableParentVersion") Then
                            maintainableParentVersion = xAttr.Value.ToString
                        End If
                    Next
                End If

            End If

            ' The codelist is reset for each component, so one component's LocalRepresentation
            ' never carries over to the next.
            codelist = ""
            'searching for "LocalRepresentation" node
            Dim xlocalrepresentation As IEnumerable(Of XElement) = itm.Descendants.Where(Function(itm1) itm1.Name.LocalName = "LocalRepresentation")

            'process if "Localrepresentation" is found
            If Not xlocalrepresentation Is Nothing Then

                'searching for "Ref" node
                Dim xref As IEnumerable(Of XAttribute) = xlocalrepresentation.Descendants.Where(Function(itm2) itm2.Name.LocalName = "Ref").Attributes
                For Each xAttr As XAttribute In xref
                    ' If several Ref id attributes appear under LocalRepresentation, the last one
                    ' read wins.
                    If (xAttr.Name.ToString.Equals("id")) Then codelist = xAttr.Value.ToString
                Next

            End If

            ' The first component whose id matches ends the search. The result is cached and
            ' returned even when no concept reference was found, in which case foundStructure is
            ' Nothing.
            If typeName.Equals(vsName) Then
                If urn.Length > 0 Then
                    foundStructure = New StructureInfo
                    foundStructure.codelist = codelist
                    ' InStrRev gives the 1-based position of the last dot. For
                    ' "...Concept=AG:CS(1.0).FREQ", Substring at that position gives id "FREQ",
                    ' and Substring(0, position - 1) keeps "...Concept=AG:CS(1.0)". The dot inside
                    ' the version does not interfere, because only the last dot counts.
                    Dim structureIndex As Integer = InStrRev(urn, ".")
                    If structureIndex > 0 Then
                        foundStructure.id = urn.Substring(structureIndex)
                        urn = urn.Substring(0, structureIndex - 1)

                        Dim seperators() As String = {"="}
                        Dim xarray As String()
                        ' The part after the first "=" is the scheme reference, here "AG:CS(1.0)".
                        ' It is the form FindConcept and GetConceptScheme compare against.
                        xarray = urn.Split(seperators, StringSplitOptions.None)
                        If (xarray.Length > 1) Then
                            foundStructure.urn = xarray(1)
                        End If

                    Else
                        ' The Ref path builds the same form from its attributes, e.g. agencyID
                        ' "AG", parent "CS" and version "1.0" give "AG:CS(1.0)".
                        foundStructure.urn = agencyId & ":" & urn & "(" & maintainableParentVersion & ")"
                        foundStructure.id = id
                        foundStructure.codelist = codelist
                    End If

                End If

                mhtStructureCache.Add(sKey, foundStructure)
                Return foundStructure
            End If
        Next
        ' The miss is cached too, so later calls for this name, list and document return Nothing
        ' without scanning.
        mhtStructureCache.Add(sKey, foundStructure)
        Return foundStructure
    End Function


    ''' <summary>
    ''' Finds the concept vsName inside the concept scheme whose urn, after "=", equals vsURN. The
    ''' scheme's agency is copied onto the result. structureURL is cleared first and set only by a
    ''' scheme whose urn matched, so GetCodeDesc can tell whether a link to follow exists.
    ''' </summary>
    Public Function FindConcept(ByRef doc As XDocument, vsURN As String, vsName As String, ByRef structureURL As String) As ConceptInfo

        Dim conceptSchemes As IEnumerable(Of XElement) = doc.Descendants.Where(Function(x) x.Name.LocalName = "ConceptScheme")
        structureURL = Nothing

        For Each xscheme As XElement In conceptSchemes
            Dim urn As String = xscheme.Attribute("urn").Value
            Dim agencyId As String = xscheme.Attribute("agencyID").Value
            ' Converting a missing attribute to String gives Nothing. Only the matching scheme's
            ' URL is passed back.
            Dim schemeURL As String = xscheme.Attribute("structureURL")
            Dim seperators() As String = {"="}
            Dim xarray As String()
            ' A scheme urn such as "urn:...ConceptScheme=AG:CS(1.0)" is reduced to "AG:CS(1.0)". A
            ' urn without "=" is compared whole.
            xarray = urn.Split(seperators, StringSplitOptions.None)
            If (xarray.Length > 1) Then
                urn = xarray(1)
            End If

            ' A matching scheme with no such concept leaves structureURL set and moves on. A later
            ' matching scheme overwrites it.
            If vsURN.Equals(urn) Then
                structureURL = schemeURL
                ' Concepts are searched only inside the matching scheme. The first Concept with
                ' this id wins.
                Dim xconcept As IEnumerable(Of XElement) = xscheme.Descendants.Where(Function(x) x.Name.LocalName = "Concept")
                Dim ii As Integer = xconcept.Count()
                For Each itm1 As XElement In xconcept
                    Dim name As String = itm1.Attribute("id").Value
                    If vsName.Equals(name) Then
                        Dim foundConcept As New ConceptInfo
                        ' The concept's own urn is what FindCodeListFromConcept later compares
                        ' with a Codelist's urn attribute.
                        foundConcept.urn = itm1.Attribute("urn").Value

                        Dim xconceptNames As IEnumerable(Of XElement) = itm1.Descendants.Where(Function(itm) itm.Name.LocalName = "Name")
                        If xconceptNames.Count > 0 Then
                            Dim focnode As XElement = xconceptNames.ElementAt(0)
                            foundConcept.id = name
                            foundConcept.name = focnode.FirstNode.ToString
                        End If

                        ' id and name are set only when the concept has a Name element, but urn
                        ' and agency are always set. GetCodeDesc needs only urn.
                        foundConcept.agencyId = agencyId
                        Return foundConcept
                    End If
                Next
            End If
        Next

        Return Nothing

    End Function

    ''' <summary>
    ''' Returns the first Codelist whose urn attribute equals urn exactly and whose agency matches,
    ''' and fills codelistInfo from it. Unlike FindCodeList, nothing is cached here and the urn is
    ''' not split.
    ''' </summary>
    Public Function FindCodeListFromConcept(ByRef dsdDocument As XDocument, urn As String, agencyID As String, ByRef codelistInfo As CodelistInfo) As XElement

        Dim codelists As IEnumerable(Of XElement) = dsdDocument.Descendants.Where(Function(x) x.Name.LocalName = "Codelist")
        For Each xcodelist As XElement In codelists
            Dim cl_urn As String = xcodelist.Attribute("urn").Value
            Dim cl_agencyId As String = xcodelist.Attribute("agencyID").Value

            If (cl_urn.Equals(urn) And cl_agencyId.Equals(agencyID)) Then
                codelistInfo = New CodelistInfo

                Dim cl_id As String = xcodelist.Attribute("id").Value
                Dim cl_version As String = xcodelist.Attribute("version").Value

                codelistInfo.id = cl_id
                codelistInfo.version = cl_version
                codelistInfo.urn = cl_urn
                codelistInfo.agencyId = cl_agencyId

                ' Descendants runs in document order, so the first Description anywhere under the
                ' codelist supplies the language and the description text.
                Dim xdescription As IEnumerable(Of XElement) = xcodelist.Descendants.Where(Function(itm) itm.Name.LocalName = "Description")
                If xdescription.Count > 0 Then
                    Dim xdesc As XElement = xdescription.ElementAt(0)
                    codelistInfo.language = Util.GetNodeAttribute(xdesc, "lang", True)
                    codelistInfo.description = xdesc.FirstNode.ToString
                End If


                Dim xname As IEnumerable(Of XElement) = xcodelist.Descendants.Where(Function(itm) itm.Name.LocalName = "Name")
                If xname.Count > 0 Then
                    Dim xname1 As XElement = xname.ElementAt(0)
                    codelistInfo.name = xname1.FirstNode.ToString
                End If
                Return xcodelist
            End If
        Next
        Return Nothing
    End Function


    ''' <summary>
    ''' Returns the first Codelist whose id or full urn equals clIdentification and whose agencyID
    ''' matches, and fills codelistInfo by reference. Hits and misses are both stored in the two
    ''' parallel caches.
    ''' </summary>
    Public Function FindCodeList(ByRef dsdDocument As XDocument, clIdentification As String, agencyID As String, ByRef codelistInfo As CodelistInfo) As XElement

        ' The key holds no document, so the first lookup of an id and agency decides the result,
        ' found or Nothing, for every later document and every loaded external file.
        Dim cacheKey As String = "[" & clIdentification & "]" & "[" & agencyID & "]" & "["
        If mhtCodeListCache1.ContainsKey(cacheKey) Then
            ' On a hit, codelistInfo is restored from the paired cache, so callers see the same
            ' info as on the first lookup, Nothing for a cached miss.
            codelistInfo = CType(mhtCodeListCache2(cacheKey), CodelistInfo)
            Return CType(mhtCodeListCache1(cacheKey), XElement)
        End If

        Dim codelists As IEnumerable(Of XElement) = dsdDocument.Descendants.Where(Function(x) x.Name.LocalName = "Codelist")
        For Each xcodelist As XElement In codelists
            Dim cl_urn As String = xcodelist.Attribute("urn").Value

            Dim seperators() As String = {"="}
            Dim cl_agencyID As String = xcodelist.Attribute("agencyID").Value
            Dim cl_identification As String = xcodelist.Attribute("id").Value

            ' Either identifier may match, so a LocalRepresentation Ref id such as "CL_FREQ" and a
            ' full urn are both accepted.
            If (clIdentification.Equals(cl_urn) Or clIdentification.Equals(cl_identification)) And cl_agencyID.Equals(agencyID) Then
                codelistInfo = New CodelistInfo
                Dim cl_version As String = xcodelist.Attribute("version").Value

                codelistInfo.id = cl_identification
                codelistInfo.version = cl_version
                codelistInfo.urn = cl_urn
                codelistInfo.agencyId = cl_agencyID

                Dim xdescription As IEnumerable(Of XElement) = xcodelist.Descendants.Where(Function(itm) itm.Name.LocalName = "Description")
                If xdescription.Count > 0 Then
                    Dim xdesc As XElement = xdescription.ElementAt(0)
                    codelistInfo.language = Util.GetNodeAttribute(xdesc, "lang", True)
                    codelistInfo.description = xdesc.FirstNode.ToString
                End If


                Dim xname As IEnumerable(Of XElement) = xcodelist.Descendants.Where(Function(itm) itm.Name.LocalName = "Name")
                If xname.Count > 0 Then
                    Dim xname1 As XElement = xname.ElementAt(0)
                    codelistInfo.name = xname1.FirstNode.ToString
                End If

                ' Both caches are written under the same key. FindCodeList checks only the first,
                ' so the two must stay in step.
                mhtCodeListCache1.Add(cacheKey, xcodelist)
                Dim cinfo As CodelistInfo = codelistInfo
                mhtCodeListCache2.Add(cacheKey, cinfo)

                Return xcodelist
            End If
        Next

        ' Recording the miss makes later calls return Nothing at once and set codelistInfo to
        ' Nothing.
        mhtCodeListCache1.Add(cacheKey, Nothing)
        mhtCodeListCache2.Add(cacheKey, Nothing)
        Return Nothing

    End Function

    ''' <summary>
    ''' Returns the Name in the requested language, else the first Name, of the code whose id
    ''' matches, and the code id itself when there is no match.
    ''' </summary>
    Public Function GetCodelistValue(ByRef codelist As XElement, codeId As String, Optional structlang As String = "") As String
        ' Only the first Code with a matching id is used. Its Name children are searched, and
        ' FirstNode.ToString returns the first child node of the chosen Name as XML text.
        Dim cds As IEnumerable(Of XElement) = codelist.Descendants.Where(Function(x) x.Name.LocalName = "Code")
        For Each xcode As XElement In cds
            If xcode.Attribute("id").Value.Equals(codeId) Then
                Dim xnames As IEnumerable(Of XElement)
                xnames = xcode.Descendants.Where(Function(itm) itm.Name.LocalName = "Name")

                Dim firstName As XElement = xnames.FirstOrDefault()
                ' this bit of code is retaining if lang=" " matches
                If structlang.Length > 0 Then
                    For Each xname As XElement In xnames
                        If Util.GetNodeAttribute(xname, "lang", True) = structlang Then
                            Return xname.FirstNode.ToString
                        End If
                    Next
                End If

                If firstName Is Nothing Then Return codeId
                Return firstName.FirstNode.ToString
            End If
        Next

        Return codeId

    End Function

    ''' <summary>
    ''' Returns the first ConceptScheme whose urn, after the first "=", equals urn, with its id,
    ''' agency, version, optional external flag and structureURL. It returns Nothing when no scheme
    ''' matches.
    ''' </summary>
    Public Function GetConceptScheme(ByRef dsdDocument As XDocument, urn As String) As ConceptScheme

        Dim conceptSchemes As IEnumerable(Of XElement) = dsdDocument.Descendants.Where(Function(x) x.Name.LocalName = "ConceptScheme")

        For Each itm As XElement In conceptSchemes
            Dim agencyID As String = itm.Attribute("agencyID").Value
            Dim ConceptId As String = itm.Attribute("urn").Value
            Dim seperators() As String = {"="}
            Dim xarray As String()
            xarray = ConceptId.Split(seperators, StringSplitOptions.None)
            If (xarray.Length > 1) Then
                ConceptId = xarray(1)
            End If


            If (ConceptId.Equals(urn)) Then
                Dim xconceptSchemeInfo As New ConceptScheme
                xconceptSchemeInfo.urn = ConceptId
                ' Converting a missing attribute to String gives Nothing, so structureUrl stays
                ' Nothing and GetCodeDesc does not load a second file.
                Dim xstructureURL As String = itm.Attribute("structureURL")
                xconceptSchemeInfo.structureUrl = xstructureURL
                xconceptSchemeInfo.id = itm.Attribute("id").Value
                xconceptSchemeInfo.agencyId = itm.Attribute("agencyID").Value
                xconceptSchemeInfo.version = itm.Attribute("version").Value
                If (itm.Attribute("isExternalReference") IsNot Nothing) Then
                    xconceptSchemeInfo.isExternalReference = itm.Attribute("isExternalReference").Value
                End If
                Return xconceptSchemeInfo
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Records one DSDStructureInfo per document in the base's dsdStructuresList, keyed by the
    ''' document. SelectBestDsdDocs filters on these entries.
    ''' </summary>
    Public Overrides Sub GetDataStructures(dsdDoc As XDocument)
        Dim xdatastructures As IEnumerable(Of XElement) = dsdDoc.Descendants.Where(Function(x) x.Name.LocalName = "DataStructures")
        Dim xstructureInfo As New DSDStructureInfo
        ' Only the first child of the first DataStructures element is read. Other structures in
        ' the same document are not recorded.
        Dim xdatastructure As XElement = xdatastructures.Elements.ElementAt(0)
        xstructureInfo.id = CStr(xdatastructure.Attribute("id"))
        xstructureInfo.agencyId = CStr(xdatastructure.Attribute("agencyID"))
        xstructureInfo.version = CStr(xdatastructure.Attribute("version"))

        ' Each document holds exactly one entry, the structure read above.
        dsdStructuresList.Add(dsdDoc, xstructureInfo)
    End Sub

    ''' <summary>
    ''' Returns a fixed id and reads no document.
    ''' </summary>
    Public Overrides Function GetFrequencyDimension() As String
        Return "FREQ"
    End Function

    ''' <summary>
    ''' Returns the id of the first TimeDimension inside the first DimensionList of the first
    ''' document in bestDsdList that has one. It returns an empty string when none does.
    ''' </summary>
    Public Overrides Function GetTimeDimension() As String
        Dim response As String = ""
        Dim currentPath As String = Directory.GetCurrentDirectory()

        ' set current directory
        If filepath.Length > 0 Then
            Directory.SetCurrentDirectory(filepath)
        End If

        For Each dsdDoc As XDocument In bestDsdList
            ' ElementAtOrDefault(0) takes only the document's first DimensionList. TimeDimension
            ' elements elsewhere are not considered.
            Dim timeDimensions As IEnumerable(Of XElement) = dsdDoc.Descendants.Where(Function(x) x.Name.LocalName = "DimensionList").ElementAtOrDefault(0).Descendants.Where(Function(x) x.Name.LocalName = "TimeDimension")
            Dim xi As Integer = timeDimensions.Count()
            Dim xitm As XElement
            ' The loop body returns on its first pass, restoring the working directory first, so
            ' only the first TimeDimension counts.
            For Each xitm In timeDimensions
                response = xitm.Attribute("id").Value
                Directory.SetCurrentDirectory(currentPath)
                Return response
            Next
        Next

        Directory.SetCurrentDirectory(currentPath)
        Return response
    End Function

    ''' <summary>
    ''' Returns the primary measure's concept id, taken from the first URN under a ConceptIdentity
    ''' in the first MeasureList. It returns an empty string when no document in bestDsdList has
    ''' one.
    ''' </summary>
    Public Overrides Function GetPrimaryMeasure() As String
        Dim response As String = ""

        Dim currentPath As String = Directory.GetCurrentDirectory()
        ' set current directory
        If filepath.Length > 0 Then
            Directory.SetCurrentDirectory(filepath)
        End If
        For Each dsdDoc As XDocument In bestDsdList
            Dim measureList As IEnumerable(Of XElement) = dsdDoc.Descendants.Where(Function(x) x.Name.LocalName = "MeasureList").ElementAtOrDefault(0).Descendants
            ' Only the URN form of the concept reference is read. A MeasureList that uses a Ref
            ' element yields nothing, and the search moves to the next document.
            Dim collection As IEnumerable(Of XElement) = measureList.Where(Function(x) x.Name.LocalName = "ConceptIdentity").Descendants.Where(Function(itm) itm.Name.LocalName = "URN")
            If (collection.Count > 0) Then
                response = collection.ElementAt(0).FirstNode.ToString
                ' For "...Concept=AG:CS(1.0).OBS_VALUE" the last dot gives "OBS_VALUE". With no
                ' dot, InStrRev returns 0 and Substring(0) keeps the whole text.
                Dim structureIndex As Integer = InStrRev(response, ".")
                response = response.Substring(structureIndex)
                Directory.SetCurrentDirectory(currentPath)
                Return response
            End If
        Next

        Directory.SetCurrentDirectory(currentPath)
        Return response
    End Function
End Class
