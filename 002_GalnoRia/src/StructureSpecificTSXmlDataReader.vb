' Reads time series from an XML data message in which each Series element carries its key as
' attributes and each Obs child carries a time and a value attribute. ReadSeriesSelection walks
' every Series, names it from the dataset ID plus a key built from its attributes, and collects
' the attribute tables of those whose name or attributes match a search expression. ReadObject
' then fills one series' attributes and a period-to-value dictionary, rewriting period codes and
' spreading bimonthly data over a monthly calendar. ReadObjectAttributes, GetTimeRange and
' GetTimeAndValueDimensions supply descriptions, start and end dates and the names of the time and
' value attributes, preferring the DSD reader's answers when one is present. The dimension lookup
' reads the shared serieslist, which ReadSeriesSelection fills.
Imports EViews
Imports System.Xml.XPath
Imports EViews.Collections
Imports System.Security.Cryptography

Public Class StructureSpecificTSXmlDataReader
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

    ''' <summary>
    ''' Always returns True. The result is carried in matchedSeriesInfo, keyed by generated series
    ''' name, where the first entry for a name is kept and later duplicates are ignored.
    ''' </summary>
    Public Overrides Function ReadSeriesSelection(searchExpression As String, ByRef matchedSeriesInfo As Hashtable, Optional filter As String = Nothing) As Boolean
        Dim sCount As Integer = 0
        Dim datasetName As String = ""

        datasetName = DatasetID
        Dim timeDimension As String = Nothing
        Dim valueDimension As String = Nothing

        If dataSource IsNot Nothing Then
            serieslist = dataSource.Descendants().Where(Function(x) x.Name.LocalName = "Series")
        Else
            serieslist = XmlFileReader.ExtractElementsFromGzipXmlStream(DataFilePath, "Series")
        End If

        ' Must follow the serieslist assignment above, because the dimension lookup reads the
        ' first Obs of serieslist.
        GetTimeAndValueDimensions(timeDimension, valueDimension)

        For Each s As XElement In serieslist
            sCount += 1
            Dim seriesAttributeInfo As New Hashtable(StringComparer.InvariantCultureIgnoreCase)
            Dim name As String = datasetName.ToLower()
            ' Key mode puts raw attribute codes into a case-insensitive table, with no
            ' description, dates or last_update, so BuildSeriesKeyFromAttributes receives codes
            ' rather than labels.
            ReadObjectAttributes(s, seriesAttributeInfo, True)

            Dim attrMatchedSeries As Boolean = False
            ' The search expression is parsed again for every series. An attribute match alone
            ' selects the series even when its generated name does not match.
            Dim searchObjAttr As Hashtable = Util.CreateAttrHTFromSearchExpression(searchExpression)
            If searchObjAttr IsNot Nothing AndAlso searchObjAttr.Count > 0 Then
                attrMatchedSeries = Util.MatchSearchHT(seriesAttributeInfo, searchObjAttr)
            End If

            Dim seriesSuffixKey As String = BuildSeriesKeyFromAttributes(seriesAttributeInfo)

            ' Comparing with "" is false for both Nothing and an empty string, so a series without
            ' a key falls back to a running number: the seventh series of dataset ABC becomes
            ' "abc__s007", and a filter of X then gives "abc__s007@X".
            If seriesSuffixKey > "" Then
                name = datasetName.ToLower() + "__" + seriesSuffixKey
            Else
                name = datasetName.ToLower() + "__s" + sCount.ToString("D3")
            End If
            If filter > "" Then name += "@" + filter


            'Populate SeriesAttributeInfo
            seriesAttributeInfo = New Hashtable()

            Dim namesplit() As String = Split(searchExpression, "__")
            ' Besides a name match, a search expression of exactly two "__"-separated parts whose
            ' first part is SERIES_BDM selects every series, e.g. "SERIES_BDM__anything".
            If Util.MatchSearchExpression(name, searchExpression) Or (namesplit.Length = 2 And namesplit(0).Equals("SERIES_BDM")) Or attrMatchedSeries Then
                ' A fresh table was created above because ReadObjectAttributes uses Add, which
                ' would throw on the keys the key-mode pass already stored. The new table also
                ' compares keys case-sensitively.
                ReadObjectAttributes(s, seriesAttributeInfo)

                If Not matchedSeriesInfo.ContainsKey(name) Then
                    matchedSeriesInfo.Add(name, seriesAttributeInfo)
                End If
            End If


            'ADD ALSO ATTRIBUTES AS SERIES
            If bUseAttributesAsSeries Then
                ' Only the attributes of the series' first Obs decide which extra attribute series
                ' exist. Each attribute other than time and value yields a name with "__" plus the
                ' attribute name, e.g. "abc__s007__OBS_STATUS", stored with the same table object
                ' built for the series above.
                Dim obsAttributes As IEnumerable(Of XAttribute) = s.Descendants().Where(Function(ob) ob.Name.LocalName = "Obs").ElementAtOrDefault(0).Attributes()
                For Each sAttr As XAttribute In obsAttributes
                    Dim attrname As String = sAttr.Name.LocalName.ToString()
                    If Not attrname.Equals(timeDimension) And Not attrname.Equals(valueDimension) Then
                        If seriesSuffixKey > "" Then
                            name = datasetName.ToLower() + "__" + seriesSuffixKey + "__" + attrname
                        Else
                            name = datasetName.ToLower() + "__s" + sCount.ToString("D3") + "__" + attrname
                        End If
                        If filter > "" Then name += "@" + filter
                        If Util.MatchSearchExpression(name, searchExpression) AndAlso Not matchedSeriesInfo.ContainsKey(name) Then
                            matchedSeriesInfo.Add(name, seriesAttributeInfo)
                        End If
                    End If
                Next sAttr
            End If

        Next

        Return True

    End Function

    ''' <summary>
    ''' Fills seriesAttributeInfo through ReadObjectAttributes in full mode, so the table must not
    ''' already hold the keys it adds, then fills seriesObservationInfo keyed by period. With
    ''' seriesSuffixIdentifier, each child element's value for that attribute (name upper-cased)
    ''' becomes the observation, mapped through the DSD code description. Otherwise the Obs value
    ''' attributes are used.
    ''' </summary>
    Public Overrides Function ReadObject(seriesObj As XElement, ByRef seriesAttributeInfo As Hashtable, ByRef seriesObservationInfo As Dictionary(Of String, String), Optional seriesSuffixIdentifier As String = Nothing) As Boolean

        ReadObjectAttributes(seriesObj, seriesAttributeInfo)

        Dim timeDimension As String = Nothing
        Dim valueDimension As String = Nothing
        GetTimeAndValueDimensions(timeDimension, valueDimension)
        Dim isnum As Boolean = True
        ' Nothing when the series has no TIME_FORMAT attribute, which skips date conversion below.
        ' Whether the lookup ignores case depends on the comparer of the caller's table.
        Dim timeFormat As String = seriesAttributeInfo.Item("TIME_FORMAT")

        If seriesSuffixIdentifier IsNot Nothing Then
            seriesSuffixIdentifier = seriesSuffixIdentifier.ToUpper()

            ' Every child element is read here, not only Obs, and the first element for a given
            ' period wins.
            For Each sAttr As XElement In seriesObj.Elements()
                Dim suffixDim As String = sAttr.Attribute(seriesSuffixIdentifier)
                Dim timeDim As String = sAttr.Attribute(timeDimension)

                If (timeFormat IsNot Nothing) And (timeDim IsNot Nothing) Then
                    Util.ConvertDateFormat(timeFormat, timeDim)
                End If

                Dim seriesname As String = suffixDim
                If dsdReader IsNot Nothing Then seriesname = dsdReader.GetCodeDesc(seriesSuffixIdentifier, suffixDim)

                ' isnum stays true only while every element is numeric, so any text element
                ' sets "alpha".
                isnum = isnum AndAlso IsNumeric(seriesname)
                If Not seriesObservationInfo.ContainsKey(timeDim) Then
                    seriesObservationInfo.Add(timeDim, seriesname)
                End If
            Next
            If Not seriesAttributeInfo.ContainsKey("type") AndAlso Not isnum Then
                seriesAttributeInfo.Add("type", "alpha")
            End If
        Else
            Dim observ As IEnumerable(Of XElement) = seriesObj.Descendants().Where(Function(ob) ob.Name.LocalName = "Obs")
            ' This return comes after ReadObjectAttributes, so the attributes are already filled
            ' when False is returned.
            If timeDimension Is Nothing Or valueDimension Is Nothing Then Return False

            Dim isBiMonth As Boolean = False
            For Each obs As XElement In observ
                Dim valueDim As String = obs.Attribute(valueDimension)
                Dim timeDim As String = obs.Attribute(timeDimension)

                If (timeFormat IsNot Nothing) And (timeDim IsNot Nothing) Then
                    Util.ConvertDateFormat(timeFormat, timeDim)
                End If
                ' Periods are normalised before they become keys. For a non-monthly series B
                ' becomes S and dashes go, so "2020-B1" becomes "2020S1". Quarterly and semester
                ' codes lose the dash, so "2020-Q3" becomes "2020Q3". A monthly freq also arises
                ' from ReadObjectAttributes mapping frequency B to M, and B periods in such a
                ' series keep their form, e.g. "2020-B3", for MakeBimonthlyData.
                If Not seriesAttributeInfo.Item("freq").Equals("M") And timeDim.Contains("B") Then
                    timeDim = timeDim.Replace("B", "S")
                    timeDim = timeDim.Replace("-", "")
                End If
                If timeDim.Contains("-Q") Or timeDim.Contains("-S") Then
                    timeDim = timeDim.Replace("-", "")
                End If

                If seriesAttributeInfo.Item("freq").Equals("M") And timeDim.Contains("B") Then isBiMonth = True

                If Not seriesObservationInfo.ContainsKey(timeDim) Then
                    seriesObservationInfo.Add(timeDim, valueDim)
                End If
            Next

            ' The start and end attributes set by ReadObjectAttributes bound the monthly calendar,
            ' and the returned dictionary replaces the ByRef argument.
            If isBiMonth Then
                'check if BDM2 and convert it bimonthly data
                seriesObservationInfo = MakeBimonthlyData(seriesObservationInfo, Util.myCDate(seriesAttributeInfo.Item("start")), Util.myCDate(seriesAttributeInfo.Item("end")))
            End If

        End If

        Return True
    End Function
    ''' <summary>
    ''' Builds one "NA" entry per month from startDate up to endDate, then places each bimonthly
    ''' value on the first month of its pair, period k going to month 2k-1. For example "2020-B3"
    ''' has "3" at index 6 and becomes "2020M05", while February, April and the other even months
    ''' stay "NA". Keys whose month lies outside the calendar, or whose period is not 1 to 6, are
    ''' dropped.
    ''' </summary>
    Public Function MakeBimonthlyData(ByRef vData As Dictionary(Of String, String), startDate As Date, endDate As Date) As Dictionary(Of String, String)
        Dim n As Integer = vData.Count - 1
        Dim dataObs As New Dictionary(Of String, String)
        Dim nYear As Integer
        Dim nMonth As String
        ' The comparison includes the day, so with a start of 15 January and an end of 1 November
        ' the loop stops after October.
        While startDate <= endDate
            nYear = startDate.Year
            nMonth = startDate.Month
            ' nMonth is a String, so the integer month becomes text and padding gives "05" for
            ' May, matching the "yyyyMmm" keys.
            nMonth = nMonth.PadLeft(2, "0"c)
            dataObs.Add(nYear & "M" & nMonth, "NA")
            startDate = startDate.AddMonths(1)
        End While
        For Each obs As KeyValuePair(Of String, String) In vData
            Dim nmonths As Integer = obs.Key.ToString.Substring(6, 1)
            Dim key As String = ""
            Select Case nmonths
                Case 1
                    key = obs.Key.ToString.Replace("-B1", "M01")
                Case 2
                    key = obs.Key.ToString.Replace("-B2", "M03")
                Case 3
                    key = obs.Key.ToString.Replace("-B3", "M05")
                Case 4
                    key = obs.Key.ToString.Replace("-B4", "M07")
                Case 5
                    key = obs.Key.ToString.Replace("-B5", "M09")
                Case 6
                    key = obs.Key.ToString.Replace("-B6", "M11")
            End Select
            If dataObs.ContainsKey(key) Then
                dataObs(key) = obs.Value
            End If
        Next
        Return dataObs
    End Function

    ''' <summary>
    ''' vbForKey selects key mode, which stores raw codes and adds only the attribute entries.
    ''' Otherwise each value is replaced by its DSD code description, or by the raw value when the
    ''' description is empty. Full mode also joins these descriptions with " | " into description
    ''' and adds start, end and last_update. Entries go in with Add, so a key already in the table
    ''' throws.
    ''' </summary>
    Public Overrides Sub ReadObjectAttributes(seriesObj As XElement, ByRef seriesAttributeInfo As Hashtable, Optional vbForKey As Boolean = False)

        Dim SeriesDesc As String = ""
        Dim startDate As String = ""
        Dim endDate As String = ""

        Dim observ As IEnumerable(Of XElement) = seriesObj.Descendants().Where(Function(ob) ob.Name.LocalName = "Obs")

        Dim count As Integer = observ.Count()

        Dim seriesAttributes As IEnumerable(Of XAttribute) = seriesObj.Attributes()

        Dim frequency_dimension As String = ""
        ' The frequency attribute is found by prefix. Any series attribute whose name starts with
        ' the DSD frequency dimension is stored under "freq". When there is no DSD, or it gives no
        ' name, the prefix is FREQ.
        If dsdReader IsNot Nothing Then frequency_dimension = dsdReader.GetFrequencyDimension()
        If frequency_dimension.Length = 0 Then frequency_dimension = "FREQ"

        For Each sAttr As XAttribute In seriesAttributes
            ' Name.ToString gives "{namespace}name" for a namespaced attribute, so both the stored
            ' key and the frequency test use that full form.
            Dim attname As String = sAttr.Name.ToString()
            Dim attvalue As String = sAttr.Value.ToString()
            Dim attdesc As String = ""
            If dsdReader IsNot Nothing Then attdesc = dsdReader.GetCodeDesc(attname, attvalue)

            ' extract the attributes using the id
            If attname.ToString().StartsWith(frequency_dimension) Then
                ' Bimonthly frequency B is stored as monthly M. ReadObject relies on this to spot
                ' B periods in a monthly series and expand them.
                If attvalue.Equals("B") Then attvalue = "M"
                seriesAttributeInfo.Add("freq", attvalue)
            Else
                If Not vbForKey Then
                    If SeriesDesc.Length > 0 Then
                        SeriesDesc = SeriesDesc & " | "
                    End If
                    If attdesc.Equals("") Then attdesc = attvalue
                    SeriesDesc = SeriesDesc & attdesc
                End If

                If Not vbForKey Then
                    seriesAttributeInfo.Add(attname, attdesc)
                Else
                    seriesAttributeInfo.Add(attname, attvalue)
                End If
            End If
        Next


        If Not vbForKey Then
            If Not seriesAttributeInfo.ContainsKey("description") Then
                seriesAttributeInfo.Add("description", SeriesDesc)
            End If

            Dim timeDimension As String = Nothing
            Dim valueDimension As String = Nothing
            GetTimeAndValueDimensions(timeDimension, valueDimension)

            ' The dates come from the first and last Obs. They stay empty when GetTimeRange
            ' returns False, and empty dates skip the format conversion.
            GetTimeRange(timeDimension, valueDimension, seriesObj, startDate, endDate, seriesAttributeInfo.Item("freq"))
            Dim timeFormat As String = seriesAttributeInfo.Item("TIME_FORMAT")

            If timeFormat IsNot Nothing Then
                If endDate.Length > 0 Then Util.ConvertDateFormat(timeFormat, endDate)
                If startDate.Length > 0 Then Util.ConvertDateFormat(timeFormat, startDate)
            End If

            ' start and end are added even when empty. last_update comes from the header's
            ' Prepared entry unless the series already supplies LAST_UPDATE or last_update.
            seriesAttributeInfo.Add("start", startDate.ToString())
            seriesAttributeInfo.Add("end", endDate.ToString())

            If Not seriesAttributeInfo.ContainsKey("LAST_UPDATE") And Not seriesAttributeInfo.ContainsKey("last_update") Then
                seriesAttributeInfo.Add("last_update", header.Item("Prepared"))
            End If

        End If


    End Sub
    ''' <summary>
    ''' Writes the first and last periods of the series into startDt and endDt, earliest first.
    ''' Period codes such as "2020-Q1" go through FrequencyDateToDate and come back as short date
    ''' strings in the current culture. Other values are returned as found, only reordered.
    ''' </summary>
    Public Function GetTimeRange(timeDimens As String, valueDimens As String, ByRef seriesObj As XElement, ByRef startDt As String, ByRef endDt As String, Optional freqAttribute As String = "") As Boolean

        Dim observations As IEnumerable(Of XElement) = seriesObj.Descendants().Where(Function(ob) ob.Name.LocalName = "Obs")

        ' Returns False with the output dates untouched when either dimension is unknown or there
        ' is no Obs.
        If timeDimens Is Nothing Or valueDimens Is Nothing Or Not observations.Any() Then Return False

        ' Only the first and last Obs in document order are compared, and they are swapped if
        ' reversed.
        Dim startObs As XElement = observations.ElementAt(0)
        Dim endObs As XElement = observations.ElementAt(observations.Count() - 1)
        Dim startTime As String = startObs.Attribute(timeDimens)
        Dim endTime As String = endObs.Attribute(timeDimens)
        ' For a non-monthly series, B periods are read as semesters, e.g. "2020-B2" becomes
        ' "2020-S2".
        If Not freqAttribute.Equals("M") And (startTime.Contains("B") Or endTime.Contains("B")) Then
            startTime = startTime.Replace("B", "S")
            endTime = endTime.Replace("B", "S")
        End If

        Dim startDate As Date
        Dim endDate As Date
        If startTime.Contains("-Q") Or startTime.Contains("-B") Or startTime.Contains("-S") Or startTime.Contains("-M") Or
            endTime.Contains("-Q") Or endTime.Contains("-M") Or endTime.Contains("-S") Or endTime.Contains("-B") Then
            Dim d1 As Date = Util.FrequencyDateToDate(startTime)
            Dim d2 As Date = Util.FrequencyDateToDate(endTime)

            Select Case True
                ' Equal dates fall into the first case, so a series with a single Obs gets the
                ' same start and end.
                Case (d1 < d2), (d1 = d2)
                    startDt = d1.ToShortDateString()
                    endDt = d2.ToShortDateString()
                Case (d1 > d2)
                    endDt = d1.ToShortDateString()
                    startDt = d2.ToShortDateString()
            End Select
            Return True
        Else
            ' A value myCDate cannot parse is taken as a bare year, so "2019" becomes 1 January
            ' 2019 for the comparison. The original string is still what is returned.
            Try
                startDate = Util.myCDate(startTime)
            Catch ex As Exception
                startDate = New Date(startTime, 1, 1)
            End Try
            Try
                endDate = Util.myCDate(endTime)
            Catch ex As Exception
                endDate = New Date(endTime, 1, 1)
            End Try

            If startDate <= endDate Then
                startDt = startTime
                endDt = endTime
            Else
                startDt = endTime
                endDt = startTime
            End If
            Return True
        End If

    End Function

    ''' <summary>
    ''' Outputs are only ever assigned, never cleared, so a dimension that neither the DSD nor the
    ''' first Obs supplies keeps the caller's value, which is Nothing in every call here. For
    ''' example, with no DSD and a first Obs carrying TIME_PERIOD and OBS_VALUE, both names pass the
    ''' All test against an empty DSD name and are chosen.
    ''' </summary>
    Public Sub GetTimeAndValueDimensions(ByRef timeDimension As String, ByRef valueDimension As String)

        Dim dsdTimeDimension As String = ""
        Dim dsdValueDimension As String = ""

        ' With no DSD reader these stay empty strings, not Nothing, which the Length checks below
        ' rely on.
        If dsdReader IsNot Nothing Then dsdTimeDimension = dsdReader.GetTimeDimension()
        If dsdReader IsNot Nothing Then dsdValueDimension = dsdReader.GetPrimaryMeasure()


        ' Only the first Obs found in the series is inspected. serieslist must already be set.
        Dim observations As IEnumerable(Of XAttribute) = serieslist.Descendants().Where(Function(ob) ob.Name.LocalName = "Obs").Take(1).Attributes
        'check the first serie

        If dsdTimeDimension.Length > 0 Then timeDimension = dsdTimeDimension
        If dsdValueDimension.Length > 0 Then valueDimension = dsdValueDimension
        For Each obsattr As XAttribute In observations
            ' The "TIME" and "VALUE" tests are case-sensitive on the full name string, so an
            ' attribute named time_period would not count.
            Dim attname As String = obsattr.Name.ToString()
            ' The DSD name is the default. When the Obs do not carry it, an attribute containing
            ' "TIME" overrides it, the last such attribute deciding, and the same holds for VALUE
            ' below.
            If attname.Contains("TIME") And attname.Equals(dsdTimeDimension) Then
                timeDimension = dsdTimeDimension
            ElseIf attname.Contains("TIME") AndAlso observations.All(Function(a) a.Name.ToString() <> dsdTimeDimension) Then
                timeDimension = attname
            End If
            If attname.Contains("VALUE") And attname.Equals(dsdValueDimension) Then
                valueDimension = dsdValueDimension
            ElseIf attname.Contains("VALUE") AndAlso observations.All(Function(a) a.Name.ToString() <> dsdValueDimension) Then
                valueDimension = attname

            End If

        Next

    End Sub

End Class
