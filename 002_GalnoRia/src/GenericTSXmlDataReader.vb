''' <summary>
''' Reads SDMX-style series from an in-memory XML document or a gzip-compressed XML file and turns
''' each "Series" element into attribute tables and time/value pairs. ReadSeriesSelection walks
''' every series, builds a lower-cased key from the dataset id and the series key values, and
''' records the series whose key or attributes match a search expression. ReadObject then reads the
''' observations of one series element. Both rely on ReadObjectAttributes, which gathers SeriesKey
''' values, frequency, description, the time range from GetTimeRange and a last-update stamp. The
''' optional dsdReader supplies code descriptions and the name of the frequency dimension, and
''' shared state such as DatasetID, dataSource, serieslist and header is read throughout.
''' </summary>
Public Class GenericTSXmlDataReader
    Inherits XmlDataReader

    Public Sub New(ByVal datapath As String, ByVal dsdFileList As Hashtable, dsdReader As XmlDsdReader)
        MyBase.New(datapath, dsdFileList, dsdReader)
    End Sub

    Public Sub New(ByVal dataDoc As XDocument, ByVal dsdReader As XmlDsdReader, dSourceKey As String)
        MyBase.New(dataDoc, dsdReader, dSourceKey)
    End Sub

    Public Sub New(ByVal dataFilePath As String, ByVal dsdReader As XmlDsdReader, dSourceKey As String)
        MyBase.New(dataFilePath, dsdReader, dSourceKey)
    End Sub

    ''' <summary>
    ''' Always returns True. Results are added to the caller's matchedSeriesInfo, keyed by series
    ''' key, and a key already present keeps its first entry.
    ''' </summary>
    Public Overrides Function ReadSeriesSelection(ByVal searchExpression As String, ByRef matchedSeriesInfo As Hashtable, Optional filter As String = Nothing) As Boolean
        Dim n As Integer = 0 ' count series in DB
        Dim dsdIdx As String = "" ' index of dataset/ dsd to be used for key generation
        dsdIdx = DatasetID
        ' An in-memory document is searched for Series descendants. Without one, Series elements
        ' are pulled from the gzip file at DataFilePath.
        If dataSource IsNot Nothing Then
            serieslist = dataSource.Descendants().Where(Function(x) x.Name.LocalName = "Series")
        Else
            serieslist = XmlFileReader.ExtractElementsFromGzipXmlStream(DataFilePath, "Series")
        End If

        For Each Group As XElement In serieslist
            ' n counts every series, matched or not, so the fallback name of the third series is
            ' "s003".
            n = n + 1

            Dim atts As New Hashtable(StringComparer.InvariantCultureIgnoreCase)
            Dim targetTLO As String = dsdIdx.ToLower
            ' This first pass uses vbForKey True, so it collects only SeriesKey values and freq,
            ' with no description, time range or last update.
            ReadObjectAttributes(Group, atts, True) ' it is the case for SDMX datasets

            ' now try to match search expression to series' attribute info (only for attributes with SERIES or OBSERVATION level)
            Dim isFound = False
            ' The search expression is parsed again for each series. isFound becomes True when the
            ' series attributes satisfy it.
            Dim matchAttributes As Hashtable = Util.CreateAttrHTFromSearchExpression(searchExpression)
            If matchAttributes IsNot Nothing AndAlso matchAttributes.Count > 0 Then
                isFound = Util.MatchSearchHT(atts, matchAttributes)
            End If

            ' create series key
            Dim sDim As List(Of String) = Nothing
            Dim sKey As String = BuildSeriesKeyFromAttributes(atts, sDim)

            ' create series key according to syntax dsIdentifier__Frequency_[timelag]__SeasAdj__Area__Nace__Class__ObsValue_[measurement/Nominal_value] for standard composite key/ using _ as seperator
            If sKey > "" Then
                ' For example, DatasetID "ABC" with key "A_DE" gives "abc__A_DE". Only the dataset
                ' part is lower-cased, and an empty key gives "abc__s003" instead.
                targetTLO = dsdIdx.ToLower + "__" + sKey
            Else
                targetTLO = dsdIdx.ToLower + "__" + "s" + n.ToString("D3")
            End If

            ' A fresh Hashtable with the default case-sensitive comparer replaces the key table,
            ' so the full read below starts empty. When the series does not match, this empty
            ' table is what any pseudo-series below receive.
            atts = New Hashtable()
            If (filter IsNot Nothing) Then
                targetTLO = targetTLO + "@" + filter
            End If

            'set serie attributes and attach to series map
            If Util.MatchSearchExpression(targetTLO, searchExpression) Or isFound Then
                ' A series is kept if its key matches the expression or its attributes did. Only
                ' then is the full attribute read done.
                ReadObjectAttributes(Group, atts, False)
                If Not matchedSeriesInfo.ContainsKey(targetTLO) Then
                    matchedSeriesInfo.Add(targetTLO, atts)
                End If
            End If

            ' Each attribute Value in the Attributes block of the first Obs becomes its own
            ' pseudo-series, with the attribute id appended as a suffix. All pseudo-series of one
            ' series share the same atts table as the series entry.
            If bUseAttributesAsSeries Then
                ' check if series contains attributes with OBSERVATION level => then these should be regarded as own pseudo-series
                ' so far the sequence matchedSeriesInfo => read data =>ReadData => Read object => daInfo is complete for daKey  
                ' i.e. SERIES KEY + OBSERVATION ATTRIBUTES => it might be better to include observation attributes in the dataInfo part
                For Each obsAttributeValue In Group.Descendants().Where(Function(ob) ob.Name.LocalName = "Obs").Take(1).Descendants().Where(Function(obattr) obattr.Name.LocalName = "Attributes").Descendants().Where(Function(x) x.Name.LocalName = "Value")
                    ' register one (pseudo) series for each attribute value
                    Dim seriesSuffixOV As String = obsAttributeValue.Attribute("id")
                    If sKey > "" Then
                        targetTLO = dsdIdx.ToLower + "__" + sKey + "__" + seriesSuffixOV
                    Else
                        targetTLO = dsdIdx.ToLower + "__" + "s" + n.ToString("D3") + "__" + seriesSuffixOV
                    End If
                    ' Here an empty filter adds no "@". The main key above gets "@" for any filter
                    ' that is not Nothing.
                    If filter > "" Then targetTLO = targetTLO + "@" + filter

                    ' Pseudo-series are added only on a key match; an attribute match (isFound)
                    ' does not count here.
                    If Util.MatchSearchExpression(targetTLO, searchExpression) AndAlso Not matchedSeriesInfo.ContainsKey(targetTLO) Then
                        matchedSeriesInfo.Add(targetTLO, atts)
                    End If

                Next
            End If
        Next
        Return True
    End Function


    ' this method is for reading observation values and observation attributes according ot the specified value of seriesSuffixIdentifier 
    Public Overrides Function ReadObject(seriesObj As XElement, ByRef seriesAttributeInfo As Hashtable,
                                         ByRef seriesObservationInfo As Dictionary(Of String, String),
                                         ByVal Optional seriesSuffixIdentifier As String = Nothing) As Boolean
        ' iterate through series attributes and set attributes into hash table
        ReadObjectAttributes(seriesObj, seriesAttributeInfo)

        ' Attributes are read before this check because ReadObjectAttributes skips a Nothing
        ' element without failing.
        If seriesObj Is Nothing Then
            Return False
        End If
        If seriesSuffixIdentifier IsNot Nothing Then
            ' Hashtable.Add throws if "type" is already in the table, so the caller must pass a
            ' table without it.
            seriesAttributeInfo.Add("type", "alpha")
        End If
        ' TIME_FORMAT is Nothing when the series did not supply it, and then no date conversion
        ' happens.
        Dim timeFormat As String = seriesAttributeInfo("TIME_FORMAT")
        For Each Obs As XElement In seriesObj.Descendants().Where(Function(ob) ob.Name.LocalName = "Obs")
            ' copy obs attributes and set observation values
            ' e.g. 2013,1.11
            If seriesSuffixIdentifier IsNot Nothing Then
                ' The suffix is upper-cased, then compared case-sensitively with each Value id as
                ' written in the XML.
                seriesSuffixIdentifier = seriesSuffixIdentifier.ToUpper
                ' In this branch the time comes from the first child element's value attribute and
                ' is not reformatted.
                Dim timeID As String = Obs.Elements().ElementAt(0).Attribute("value").Value
                For Each Obvalattr As XElement In Obs.Descendants().Where(Function(x) x.Name.LocalName = "Value")
                    Dim id As String = Obvalattr.Attribute("id")
                    If seriesSuffixIdentifier.Equals(id) Then
                        Dim val As String = Obvalattr.Attribute("value")
                        Dim valueDesc As String = val
                        ' The suffix id is used as the code list for the description lookup. An
                        ' empty description falls back to the raw value.
                        If dsdReader IsNot Nothing Then valueDesc = dsdReader.GetCodeDesc(seriesSuffixIdentifier, val)
                        If String.IsNullOrEmpty(valueDesc) Then valueDesc = val
                        ' Only the first observation for a given time is kept.
                        If Not (seriesObservationInfo.ContainsKey(timeID)) Then seriesObservationInfo.Add(timeID, valueDesc)
                    End If
                Next
            Else
                ' time period
                Dim timeID As String = Obs.Elements().ElementAtOrDefault(0)?.Attribute("value").Value

                ' Util.ConvertDateFormat is applied to timeID according to the series TIME_FORMAT.
                If timeFormat IsNot Nothing And timeID IsNot Nothing Then
                    ' convert date
                    Util.ConvertDateFormat(timeFormat, timeID)
                End If

                ' observation value
                If Obs.Elements().ElementAtOrDefault(1) IsNot Nothing AndAlso Obs.Elements().ElementAt(1).Attribute("value") IsNot Nothing Then
                    ' The observation value is the value attribute of the second child element. An
                    ' Obs without it is skipped entirely.
                    Dim val As String = Obs.Elements().ElementAt(1).Attribute("value").Value
                    ' convert B03-Q3 instance into S03-3
                    If timeID.Contains("B") Then
                        ' For example, "2013-B2" becomes "2013-S2" and then "2013S2".
                        timeID = timeID.Replace("B", "S")
                        timeID = timeID.Replace("-", "")
                    End If
                    ' For example, "2017-M05" becomes "2017M05". Plain years and full dates keep
                    ' their hyphens or stay unchanged.
                    If timeID.Contains("-Q") OrElse timeID.Contains("-M") OrElse timeID.Contains("-S") Then
                        'adjust date now from 2017-Q1 to 2017Q1
                        timeID = timeID.Replace("-", "")
                    End If

                    ' As in the other branch, the first value per time wins.
                    If Not (seriesObservationInfo.ContainsKey(timeID)) Then seriesObservationInfo.Add(timeID, val)
                End If
            End If

        Next
        Return True
    End Function

    Public Overrides Sub ReadObjectAttributes(seriesObj As XElement, ByRef seriesAttributeInfo As Hashtable, Optional vbForKey As Boolean = False)
        ' iterate through series attributes and set attributes into hash table
        Dim description As String = ""
        Dim fromDate As String = ""
        Dim toDate As String = ""
        Dim FreqDim As String = ""
        If dsdReader IsNot Nothing Then
            ' The frequency dimension name comes from the DSD when available, otherwise "FREQ".
            FreqDim = dsdReader.GetFrequencyDimension()
        End If
        If FreqDim.Length = 0 Then FreqDim = "FREQ"

        If seriesObj IsNot Nothing Then
            ' Only the first SeriesKey child is processed; the Exit For inside its branch ends the
            ' loop.
            For Each Group As XElement In seriesObj.Elements() ' Nach SDMX Konvention gibt es entweder "SeriesKey" oder "Attributes" 

                If Group.Name.LocalName.ToString.Equals("SeriesKey") Then
                    For Each Keyvalue As XElement In Group.Descendants().Where(Function(x) x.Name.LocalName = "Value")
                        Dim id As String = Keyvalue.Attribute("id")
                        Dim val As String = Keyvalue.Attribute("value")
                        Dim valueDesc As String = ""
                        If dsdReader IsNot Nothing Then
                            valueDesc = dsdReader.GetCodeDesc(id, val)
                        End If

                        ' if key element id starts with FREQ then take as frequency
                        If (id.ToString.StartsWith(FreqDim) Or id.ToString.IndexOf(FreqDim, 0, StringComparison.CurrentCultureIgnoreCase) > -1) And Not seriesAttributeInfo.ContainsKey("freq") Then
                            seriesAttributeInfo.Add("freq", val)
                        Else
                            If Not vbForKey Then
                                ' Descriptions of the non-frequency values are joined with " | ".
                                ' For example, "Germany" and a code N without a description give
                                ' "Germany | N".
                                If description.Length > 0 Then description = description + " | "
                                If valueDesc.Equals("") Then valueDesc = val
                                description = description + valueDesc
                            End If
                            ' add attributes in VB
                            If Not vbForKey Then
                                ' Both branches store the raw code under the upper-cased id.
                                ' TryAdd leaves an existing key untouched.
                                Util.TryAdd(seriesAttributeInfo, id.ToUpper, val)
                            Else
                                Util.TryAdd(seriesAttributeInfo, id.ToUpper, val)
                            End If
                        End If

                    Next
                    Exit For ' only one 
                End If
            Next

            ' add more info to attribute hash table
            If Not vbForKey Then
                If Not seriesAttributeInfo.ContainsKey("description") Then
                    seriesAttributeInfo.Add("description", description)
                End If

                ' GetTimeRange leaves both dates empty when the series has no Obs, and empty dates
                ' are not converted.
                GetTimeRange(seriesObj, fromDate, toDate)
                Dim timeFormat As String = seriesAttributeInfo("TIME_FORMAT")
                If timeFormat IsNot Nothing And toDate.Length > 0 Then
                    Util.ConvertDateFormat(timeFormat, toDate)
                End If
                If timeFormat IsNot Nothing And fromDate.Length > 0 Then
                    Util.ConvertDateFormat(timeFormat, fromDate)
                End If
                ' Hashtable.Add throws if "start" or "end" is already present, so a full read must
                ' go into a table that lacks them.
                seriesAttributeInfo.Add("start", fromDate.ToString)
                seriesAttributeInfo.Add("end", toDate.ToString)


                ' Both spellings are checked because the table's comparer may be case-sensitive.
                ' The header's "Prepared" value fills in the date.
                If Not seriesAttributeInfo.ContainsKey("LAST_UPDATE") And Not seriesAttributeInfo.ContainsKey("last_update") Then
                    seriesAttributeInfo.Add("last_update", header("Prepared"))
                End If
            End If
        End If
    End Sub


    ''' <summary>
    ''' Takes the time of the first and last Obs and returns them in order. It returns False and
    ''' leaves the outputs untouched when there are no observations.
    ''' </summary>
    Public Function GetTimeRange(ByRef seriesObj As XElement, ByRef startDt As String, ByRef endDt As String) As Boolean
        Dim ObsList = seriesObj.Descendants().Where(Function(ob) ob.Name.LocalName = "Obs")
        Dim c As Integer = ObsList.Count
        If ObsList Is Nothing OrElse c = 0 Then Return False
        Dim dtFrom, dtTo As Date
        Dim FromDate = ObsList.ElementAtOrDefault(0).Elements().ElementAt(0).Attribute("value").Value
        Dim ToDate = ObsList.ElementAtOrDefault(c - 1).Elements().ElementAt(0).Attribute("value").Value
        ' Both values get B replaced by S, as ReadObject does with observation times.
        If FromDate.Contains("B") Or ToDate.Contains("B") Then
            'To convert date
            FromDate = FromDate.Replace("B", "S")
            ToDate = ToDate.Replace("B", "S")
        End If
        ' here: order date
        If FromDate.Contains("-Q") Or FromDate.Contains("-M") Or FromDate.Contains("-W") Or ToDate.Contains("-Q") Or ToDate.Contains("-M") Or ToDate.Contains("-S") Then
            Dim strFD() As String = FromDate.Split("-"c)
            Dim strTD() As String = ToDate.Split("-"c)
            Dim fd1, fd2 As Date
            fd1 = New Date(CInt(strFD(0)), 1, 1)
            fd2 = New Date(CInt(strTD(0)), 1, 1)
            Select Case fd1.CompareTo(fd2)
                Case -1, 0
                    startDt = FromDate.Replace("-", "")
                    endDt = ToDate.Replace("-", "")
                Case 1
                    endDt = FromDate.Replace("-", "")
                    startDt = ToDate.Replace("-", "")
            End Select
            Return True
        End If
        ' When Util.myCDate throws, the value is read as a bare year, so "2015" becomes 1 January
        ' 2015.
        Try
            dtFrom = Util.myCDate(FromDate)
        Catch ex As Exception
            dtFrom = New Date(CInt(FromDate), 1, 1)
        End Try
        Try
            dtTo = Util.myCDate(ToDate)
        Catch ex As Exception
            dtTo = New Date(CInt(ToDate), 1, 1)
        End Try

        ' The original strings are returned, not the parsed dates, only swapped when the first is
        ' later than the last.
        Select Case dtFrom.CompareTo(dtTo)
            Case -1, 0
                startDt = FromDate
                endDt = ToDate
            Case 1
                startDt = ToDate
                endDt = FromDate
        End Select
        Return True
    End Function
End Class
