Imports System.Xml.Linq

Public Class CrossSectionalXmlDataReader
    Inherits XmlDataReader

    Dim groupList As IEnumerable(Of XElement)
    Dim sectionList As IEnumerable(Of XElement)

    Public Sub New(datapath As String, dsdFileList As Hashtable, dsdReader As XmlDsdReader)
        MyBase.New(datapath, dsdFileList, dsdReader)
    End Sub
    Public Sub New(dataDoc As XDocument, dsdReader As XmlDsdReader, dSourceKey As String)
        MyBase.New(dataDoc, dsdReader, dSourceKey)
    End Sub
    Public Sub New(dataFilePath As String, dsdReader As XmlDsdReader, dSourceKey As String)
        MyBase.New(dataFilePath, dsdReader, dSourceKey)
    End Sub
    Public Overrides Function GetSeriesByIndex(viIdx As Integer) As XElement
        If sectionList Is Nothing Then ' Get all section elements and store them in sectionList IEnumerable
            sectionList = From x In dataSource.Descendants() Where x.Name.LocalName = "Section"
        End If
        ' sectionList holds a lazy query, so Count and ElementAt walk the descendants again on
        ' each call. Once ReadSeriesSelection has run, sectionList holds the sections of all
        ' groups in search order, and the index counts across groups.
        If viIdx >= 0 AndAlso viIdx < sectionList.Count Then Return sectionList.ElementAt(viIdx)
        Return Nothing
    End Function
    Public Overrides Function ReadSeriesSelection(ByVal searchExpression As String, ByRef matchedSeriesInfo As Hashtable, Optional filter As String = Nothing) As Boolean
        '***  Return the series names (according to above specifications) that matches with the searchExpression
        '***  The searchExpression could contain wildcard (*) characters.  A boolean True is returned if search is successfully performed.       
        Dim iSeries As Integer = 0
        Dim fileSerieKey As String = ""
        If DataFilePath.Length > 0 Then
            fileSerieKey = GetFileName(DataFilePath)
        Else
            fileSerieKey = DatasetID
        End If
        groupList = From x In dataSource.Descendants() Where x.Name.LocalName = "Group"   ' Get all group elements and store them in groupList IEnumerable
        Dim sSerieKey As String = Nothing
        Dim attrInfo As Hashtable
        For Each group In groupList
            sectionList = From x In group.Descendants() Where x.Name.LocalName = "Section" ' Get all section elements and store them in sectionList IEnumerable
            For Each elem In sectionList
                iSeries += 1   ' Keep track of last series index
                ' The series number is padded to three digits: DatasetID "weo" and the seventh
                ' section give "weo__s007". Past 999 the number simply grows to four digits.
                Dim vSerieKey As String = fileSerieKey & "__s" & iSeries.ToString("D3")
                ' Generate an Hashtable for series attributes.     
                attrInfo = New Hashtable
                ReadObjectAttributes(elem, attrInfo)
                ' Keys are matched in lower case on both sides, so the search is
                ' case-insensitive here. The "__ID" key selects the section's element names as
                ' observation values.
                Dim serieAttr As XElement = sectionList.ElementAt(0)
                Dim attrIndex As Integer = 0
                sSerieKey = vSerieKey & "__ID"
                If Util.MatchSearchExpression(sSerieKey.ToLower, searchExpression.ToLower) = True Then
                    If Not matchedSeriesInfo.ContainsKey(sSerieKey) Then
                        ' The same attrInfo table is stored for the ID key and for every
                        ' attribute key of this section.
                        matchedSeriesInfo.Add(sSerieKey, attrInfo)
                    End If
                End If

                ' Each attribute on each child element yields a key "<series>__<attribute
                ' name>". A name repeated across children adds only one key, and that key
                ' keeps the first table.
                For iAttr = 0 To elem.Elements.Count - 1
                    Dim attributesSeries As IEnumerable(Of XAttribute) = elem.Elements.ElementAt(iAttr).Attributes
                    For Each attrib As XAttribute In attributesSeries
                        attrIndex += 1
                        sSerieKey = vSerieKey & "__" & attrib.Name.LocalName.ToString
                        If Util.MatchSearchExpression(sSerieKey.ToLower, searchExpression.ToLower) = True Then
                            If Not matchedSeriesInfo.ContainsKey(sSerieKey) Then
                                matchedSeriesInfo.Add(sSerieKey, attrInfo)
                            End If
                        End If
                    Next
                Next
            Next
        Next
        sectionList = From g In groupList, x In g.Descendants() Where x.Name.LocalName = "Section" Select x
        Return True
    End Function

    Public Overloads Overrides Function ReadObject(sectObj As XElement, ByRef seriesAttributeInfo As Hashtable, ByRef seriesObservationInfo As Dictionary(Of String, String), Optional seriesSuffixIdentifier As String = Nothing) As Boolean
        Dim iObservation As Integer = 1
        ' Extract group information and store it in serieAttributeInfo
        ReadObjectAttributes(sectObj, seriesAttributeInfo)
        ' If the seriesSuffixIdentifier is "value" keep the SuffixIdentifier as is, else convert it to uppercase
        If seriesSuffixIdentifier Is Nothing Then seriesSuffixIdentifier = "value"
        If Not seriesSuffixIdentifier.Equals("value") Then seriesSuffixIdentifier = seriesSuffixIdentifier.ToUpper

        ' Read the series observations as defined by the seriesSuffixIdentifier
        Dim isNumericSerie As Boolean = True   ' keep track wether the serie is alphanumeric or numeric only (to add a "type" attribute if series is alpha)
        For Each sectionObs As XElement In sectObj.Elements
            ' For "ID" the child element's own name becomes the observation value instead of
            ' an attribute.
            If seriesSuffixIdentifier.Equals("ID") Then ' Read the ID attribute of the section template as observation value
                Dim sVal As String = sectionObs.Name.LocalName
                ' Observation keys run 1, 2, 3… in child order. ContainsKey keeps any entry
                ' already in a reused dictionary rather than throwing.
                If Not seriesObservationInfo.ContainsKey(iObservation) Then seriesObservationInfo.Add(iObservation, sVal)
                'Check if it numeric variable
                isNumericSerie = isNumericSerie AndAlso IsNumeric(sVal)
            Else
                'convert code to its full description 
                Dim vLObs As String = sectionObs.Attribute(seriesSuffixIdentifier)
                Dim sCodeLabel As String = Nothing
                Dim sCodeDesc As String = ""
                If Not dsdReader Is Nothing Then sCodeDesc = dsdReader.GetCodeDesc(seriesSuffixIdentifier, vLObs)
                ' When the DSD gives no description, the raw attribute code is used as the
                ' value.
                If sCodeDesc.ToString.Length > 0 Then sCodeLabel = sCodeDesc.ToString Else sCodeLabel = vLObs
                ' Check if it numeric variable
                isNumericSerie = isNumericSerie AndAlso IsNumeric(sCodeLabel)
                If Not seriesObservationInfo.ContainsKey(iObservation) Then seriesObservationInfo.Add(iObservation, sCodeLabel)
            End If
            iObservation += 1
        Next
        ' add to attributes frequency and type alpha if not added
        If Not seriesAttributeInfo.ContainsKey("freq") Then seriesAttributeInfo.Add("freq", "u")
        ' ReadObjectAttributes always sets "end" to "0", so this always runs. Twelve child
        ' elements leave iObservation at 13, and "end" becomes "12", giving a range of 1 to
        ' 12.
        If seriesAttributeInfo.ContainsKey("end") Then
            Dim iEnd As Integer = (iObservation - 1)
            seriesAttributeInfo("end") = iEnd.ToString
        End If
        If Not seriesAttributeInfo.ContainsKey("type") AndAlso Not isNumericSerie Then seriesAttributeInfo.Add("type", "alpha")
        Return True
    End Function

    Public Overrides Sub ReadObjectAttributes(elementObj As XElement, ByRef seriesAttributeInfo As Hashtable, Optional vbForKey As Boolean = False)
        ' This stays 0, so "end" defaults to "0" until ReadObject overwrites it.
        Dim iObservation As Integer = 0
        Dim serieDesc As String = ""
        Dim seriesAttributeKey As String = Nothing
        Dim seriesAttributeCode As String = Nothing
        Dim seriesAttributeLabel As String = Nothing
        If elementObj.Name.LocalName = "Section" Then
            ' Attributes of the parent Group are read before the section's own attributes.
            ' Their labels therefore come first in the description, and for a shared key the
            ' group's value wins.
            Dim groupStruct As XElement = elementObj.Parent   ' get only the first serieAttributes record in a dataset
            If Not groupStruct Is Nothing AndAlso groupStruct.Name.LocalName = "Group" Then
                'Attributes
                For Each groupAttr As XAttribute In groupStruct.Attributes
                    ' XName.ToString includes the namespace in braces for namespaced
                    ' attributes, so such keys look like "{ns}NAME".
                    seriesAttributeKey = groupAttr.Name.ToString
                    seriesAttributeCode = groupAttr.Value.ToString
                    seriesAttributeLabel = ""
                    ' Attributes whose names start with "FREQ" are left out of both the
                    ' description and the table. "freq" is later defaulted to "u".
                    If Not seriesAttributeKey.ToString.StartsWith("FREQ") Then  ' might move the frequency as part of series codes that will select the series in other operations
                        If Not dsdReader Is Nothing Then seriesAttributeLabel = dsdReader.GetCodeDesc(seriesAttributeKey, seriesAttributeCode)
                        ' Construct the serie description from the concatenation of attributes
                        If serieDesc.Length > 0 Then serieDesc &= " | "
                        ' The label falls back to the code before it is appended. Without a
                        ' DSD, the group part of the description and the table both get the
                        ' codes.
                        If seriesAttributeLabel.Equals("") Then seriesAttributeLabel = seriesAttributeCode
                        serieDesc &= seriesAttributeLabel
                        ' We now add the code description in the series attribute info
                        If Not seriesAttributeInfo.ContainsKey(seriesAttributeKey) Then seriesAttributeInfo.Add(seriesAttributeKey, seriesAttributeLabel)
                    End If
                Next
            End If
        End If

        For Each attr As XAttribute In elementObj.Attributes
            seriesAttributeKey = attr.Name.ToString
            seriesAttributeCode = attr.Value.ToString
            seriesAttributeLabel = seriesAttributeCode
            ' Unlike the group loop, the label starts as the code before the DSD lookup.
            If Not dsdReader Is Nothing Then seriesAttributeLabel = dsdReader.GetCodeDesc(seriesAttributeKey, seriesAttributeCode)
            ' Construct the serie description from the concatenation of attributes
            If serieDesc.Length > 0 Then serieDesc &= " | "
            serieDesc &= seriesAttributeLabel
            ' We now add the code description in the series attribute info.
            If Not seriesAttributeInfo.ContainsKey(seriesAttributeKey) Then seriesAttributeInfo.Add(seriesAttributeKey, seriesAttributeLabel)
        Next
        ' Add additional info 
        ' and copy description in series attributes
        ' Placed here so that the serie description captures all dimensions AND attributes
        If Not seriesAttributeInfo.ContainsKey("description") Then
            seriesAttributeInfo.Add("description", serieDesc)
        End If
        If Not seriesAttributeInfo.ContainsKey("freq") Then seriesAttributeInfo.Add("freq", "u")
        If Not seriesAttributeInfo.ContainsKey("start") Then seriesAttributeInfo.Add("start", "1")
        If Not seriesAttributeInfo.ContainsKey("end") Then seriesAttributeInfo.Add("end", iObservation.ToString)
        ' "last_update" takes the header's "Extracted" entry.
        If Not seriesAttributeInfo.ContainsKey("last_update") Then seriesAttributeInfo.Add("last_update", header("Extracted"))
    End Sub


End Class

Public Class GenericAllDimensDataReader
    Inherits XmlDataReader

    Public Sub New(datapath As String, dsdFileList As Hashtable, dsdReader As XmlDsdReader)
        MyBase.New(datapath, dsdFileList, dsdReader)
    End Sub

    Public Sub New(dataDoc As XDocument, dsdReader As XmlDsdReader, dSourceKey As String)
        MyBase.New(dataDoc, dsdReader, dSourceKey)
    End Sub

    Public Sub New(dataFilePath As String, dsdReader As XmlDsdReader, dSourceKey As String)
        MyBase.New(dataFilePath, dsdReader, dSourceKey)
    End Sub

    Public Overrides Function GetSeriesByIndex(viIdx As Integer) As XElement
        If serieslist Is Nothing Then ' Get all series elements and store them in serieslist IEnumerable
            ' In this format each DataSet element is one series.
            serieslist = From x In dataSource.Descendants() Where x.Name.LocalName = "DataSet"
        End If
        If viIdx >= 0 AndAlso viIdx < serieslist.Count Then Return serieslist.ElementAt(viIdx)
        Return Nothing
    End Function
    ''' <summary>
    ''' Reads the searchexpression to return the series names (according to above specifications) that matches with the searchexpression
    ''' The searchexpression could contain wildcard (*) characters.  A boolean True is returned if search is successfully performed.  
    ''' </summary>
    ''' <param name="searchExpression">The series search expression such as *,*Coffee*Arabica*,*Arabica*Coffee,*Arabica*. Asterisk characters (*) in the searchExpression define wildcard matches.</param>
    ''' <param name="matchedSeriesInfo">The Hashtable of matched series</param>
    ''' <param name="filter">The constraint on the series</param>
    ''' <returns>True when the search has been performed</returns>
    ''' <remarks>Matched Series ID look like weoapr__s007__2017-10-01__Argentina</remarks>
    Public Overrides Function ReadSeriesSelection(ByVal searchExpression As String, ByRef matchedSeriesInfo As Hashtable, Optional filter As String = Nothing) As Boolean
        '***  Return the series names (according to above specifications) that matches with the searchExpression
        '***  The searchExpression could contain wildcard (*) characters.  A boolean True is returned if search is successfully performed.      
        Dim iSeries As Integer = 0
        Dim fileSerieKey As String = ""
        fileSerieKey = DatasetID ' consolidate serie keys within each edx file, so we use DatasetID instead of GetFileName(DataFilePath)

        Dim vSerieKey As String = Nothing
        If Not dataSource Is Nothing Then
            serieslist = From x In dataSource.Descendants() Where x.Name.LocalName = "DataSet"   ' Get all series elements and store them in serieslist IEnumerable
        Else ' the data is not loaded but stored in a file, so load 
            ' With no document loaded, DataSet elements are read from the gzip file at
            ' DataFilePath.
            serieslist = XmlFileReader.ExtractElementsFromGzipXmlStream(DataFilePath, "DataSet")
        End If

        ' Each series gets its own table, shared by every matched key of that series.
        Dim attrInfo As Hashtable
        Dim serieObs = From ob In serieslist.Descendants() Where ob.Name.LocalName = "Obs"
        Dim iserieObs As Integer = serieObs.Count
        ' The key ids come only from the first Obs in the whole selection and are reused for
        ' every DataSet. All series are assumed to share that layout.
        Dim serieObs0key = serieObs.Take(1).Descendants().Where(Function(obattr) obattr.Name.LocalName = "Attributes" Or obattr.Name.LocalName = "ObsKey").Descendants().Where(Function(x) x.Name.LocalName = "Value")

        For Each serie As XElement In serieslist ' Each serie elment contains 01 unique Obs element
            iSeries += 1   ' Keep track of last series index
            attrInfo = New Hashtable(StringComparer.InvariantCultureIgnoreCase)
            ReadObjectAttributes(serie, attrInfo)

            ' Create the serie unique keys
            For Each obs0Value In serieObs0key ' extract all attributes of the obs0 node
                Dim obsKey = CStr(obs0Value.Attribute("id"))
                ' Any id containing "FREQ" (case-sensitive) is skipped, in line with the
                ' cross-sectional reader.
                If Not obsKey.Contains("FREQ") Then
                    ' Only the DatasetID part is lowercased. obsKey keeps its case, and
                    ' searchExpression is passed as given, e.g. "weoapr__s007__COUNTRY".
                    vSerieKey = fileSerieKey.ToLower & "__s" & iSeries.ToString("D3") & "__" & obsKey
                    If Util.MatchSearchExpression(vSerieKey, searchExpression) Then
                        If Not matchedSeriesInfo.ContainsKey(vSerieKey) Then matchedSeriesInfo.Add(vSerieKey, attrInfo)
                    End If
                End If
            Next
        Next
        Return True
    End Function

    ''' <summary>
    ''' Reads the entire series or series identified by suffixidentifier
    ''' </summary>
    Public Overloads Overrides Function ReadObject(seriesObj As XElement, ByRef seriesAttributeInfo As Hashtable, ByRef seriesObservationInfo As Dictionary(Of String, String), Optional seriesSuffixIdentifier As String = Nothing) As Boolean
        ReadObjectAttributes(seriesObj, seriesAttributeInfo)
        ' With a suffix the values are code descriptions, so the series is marked alpha. Add
        ' throws if "type" is already present.
        If seriesSuffixIdentifier IsNot Nothing Then seriesAttributeInfo.Add("type", "alpha")
        ' Get the available time format to apply to the series start & end dates
        Dim timeFormat As String = seriesAttributeInfo("TIME_FORMAT")

        ' Read the series data
        Dim serieObs = From ob In seriesObj.Descendants() Where ob.Name.LocalName = "Obs" ' do not take account of the IEnumerable Dataset Element 
        Dim iObservation As Integer = 1
        For Each obs As XElement In serieObs
            ' Get observation value
            If seriesSuffixIdentifier IsNot Nothing Then
                ' Values are compared case-sensitively against the upper-case suffix.
                seriesSuffixIdentifier = seriesSuffixIdentifier.ToUpper
                Dim valueObj = From x In obs.Descendants() Where x.Name.LocalName = "Value"
                For Each sObs As XElement In valueObj
                    'Find the value element with the wanted suffix attribute id. 
                    Dim suffix As String = sObs.Attribute("id")
                    If seriesSuffixIdentifier.Equals(suffix) Then
                        Dim sObsVal As String = sObs.Attribute("value")
                        If Not dsdReader Is Nothing Then sObsVal = dsdReader.GetCodeDesc(seriesSuffixIdentifier, sObsVal)
                        ' An Obs with no matching Value adds nothing, but the counter still
                        ' advances. A missing second observation leaves keys 1, 3, …
                        If Not seriesObservationInfo.ContainsKey(iObservation) Then seriesObservationInfo.Add(iObservation, sObsVal)
                    End If
                Next
            Else
                'Read the value of the second element of the observation
                Dim sObsVal As String = obs.Elements.ElementAt(1).Attribute("value").Value
                If Not seriesObservationInfo.ContainsKey(iObservation) Then seriesObservationInfo.Add(iObservation, sObsVal)
            End If
            iObservation += 1
        Next
        Return True
    End Function

    Public Overrides Sub ReadObjectAttributes(seriesObj As XElement, ByRef seriesAttributeInfo As Hashtable, Optional vbForKey As Boolean = False)
        Dim serieStartDt As String = ""
        Dim serieEndDt As String = ""
        'Get serie information in attributes of Obs element
        If Not seriesAttributeInfo.ContainsKey("freq") Then seriesAttributeInfo.Add("freq", "u")  ' some timeperiod variables do not have the freq attribute

        GetTimeRange(seriesObj, serieStartDt, serieEndDt)
        ' Get the available time format to apply to the series start & end dates
        Dim timeFormat As String = seriesAttributeInfo("TIME_FORMAT")
        ' Convert the series end date to the appropriate time format
        ' The conversion must be done BEFORE seriesAttributeInfo("start") et seriesAttributeInfo("end") are copied in the seriesAttributeInfo() hstable
        If Not timeFormat Is Nothing And serieEndDt.Length > 0 Then Util.ConvertDateFormat(timeFormat, serieEndDt)
        If Not timeFormat Is Nothing And serieStartDt.Length > 0 Then Util.ConvertDateFormat(timeFormat, serieStartDt)

        ' Store the date range
        seriesAttributeInfo.Add("start", serieStartDt.ToString)
        seriesAttributeInfo.Add("end", serieEndDt.ToString)
        seriesAttributeInfo.Add("last_update", header("Prepared"))
    End Sub

    Public Function GetTimeRange(ByRef seriesObj As XElement, ByRef startDt As String, ByRef endDt As String) As Boolean
        Dim serieObs = From ob In seriesObj.Descendants() Where ob.Name.LocalName = "Obs"
        ' The range is an observation index, not a date: 24 Obs elements give "1" and "24".
        startDt = 1
        endDt = serieObs.Count
        Return True
    End Function

End Class
