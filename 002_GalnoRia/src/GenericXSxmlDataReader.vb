' Turns the Series elements of an XML dataset into hashtables of attribute descriptions and into
' per-observation value lists, resolving codes through the DSD reader when one is set.
' ReadSeriesSelection walks every Series element and first builds a table of raw codes to derive
' the series key. It then files a table of described attributes under that key, and under any
' alias keys, that the search expression accepts. ReadObject reads one chosen series into
' position-numbered observation entries: the measure value, or, for an alias suffix, the period,
' the first-child value or a named attribute. ReadObjectAttributes and GetTimeAndValueDimensions
' are helpers shared by both paths.
Imports System.Data
Imports System.Collections.Generic
Imports System.Data.OleDb
Imports System.Xml.Linq

Public Class GenericXSXmlDataReader
    Inherits XmlDataReader

    Sub New(ByVal datapath As String, ByVal dsdFileList As Collections.Hashtable, ByVal dsdReader As XmlDsdReader)
        MyBase.New(datapath, dsdFileList, dsdReader)
    End Sub

    Sub New(ByVal dataDoc As XDocument, ByVal dsdReader As XmlDsdReader, ByVal dSourceKey As String)
        MyBase.New(dataDoc, dsdReader, dSourceKey)
    End Sub

    Sub New(ByVal dataFilePath As String, ByVal dsdReader As XmlDsdReader, ByVal dSourceKey As String)
        MyBase.New(dataFilePath, dsdReader, dSourceKey)


    End Sub


    ''' <summary>
    ''' Always returns True, and results go only into matchedSeriesInfo. That table must already
    ''' exist and may hold entries from earlier calls, because a key already present is left as it
    ''' is rather than replaced.
    ''' </summary>
    Public Overrides Function ReadSeriesSelection(ByVal searchExpression As String, ByRef matchedSeriesInfo As Collections.Hashtable, Optional ByVal filter As String = Nothing) As Boolean

        Dim sequence As Integer = 0
        Dim seriesKey As String = ""
        Dim suffixDimension As String = Nothing
        Dim suffixDimensionCode As String = Nothing
        seriesKey = Me.DatasetID

        Dim seriesAttributeInfo As Collections.Hashtable
        Dim completeSeriesKey As String = ""

        If Not Me.dataSource Is Nothing Then
            ' An in-memory document yields every Series descendant at any depth; otherwise the
            ' series are pulled from the gzip-compressed file at DataFilePath.
            Me.serieslist = Me.dataSource.Descendants().Where(Function(x) x.Name.LocalName = "Series")
        Else
            Me.serieslist = XmlFileReader.ExtractElementsFromGzipXmlStream(Me.DataFilePath, "Series")
        End If

        ' Only the first out-argument matters here: it receives the DSD time dimension id, which
        ' later names the time alias key. Without a DSD reader it stays Nothing, which turns that
        ' alias off.
        GetTimeAndValueDimensions(suffixDimension, suffixDimensionCode)

        For Each xSeries As XElement In Me.serieslist
            sequence = sequence + 1

            ' This case-insensitive table is filled with raw codes (vbForKey True), so
            ' BuildSeriesKeyFromAttributes composes the key from code values rather than
            ' descriptions.
            seriesAttributeInfo = New Collections.Hashtable(StringComparer.InvariantCultureIgnoreCase)
            completeSeriesKey = seriesKey.ToLower()

            ReadObjectAttributes(xSeries, seriesAttributeInfo, True)
            Dim SeriesKeys As List(Of String) = Nothing
            Dim compSeriesKey As String = Me.BuildSeriesKeyFromAttributes(seriesAttributeInfo, SeriesKeys)

            ' A Nothing or empty composite key falls back to a sequence key padded to three
            ' digits; for dataset "ABC" and the 7th series that gives "abc__s007".
            If compSeriesKey > "" Then
                completeSeriesKey = Me.DatasetID.ToLower() & "__" & compSeriesKey
            Else
                completeSeriesKey = Me.DatasetID.ToLower() & "__s" & sequence.ToString("D3")
            End If

            ' The first table held raw codes only to build the key. This new table is filled with
            ' descriptions only when the plain key or an alias key matches. Every alias key below
            ' stores this same table instance.
            seriesAttributeInfo = New Collections.Hashtable()
            ' The key that is matched and stored carries "@" plus the filter, e.g. "abc__s007@x"
            ' for filter "x"; a Nothing or empty filter adds nothing.
            If filter > "" Then
                completeSeriesKey = completeSeriesKey + "@" + filter
            End If


            If Util.MatchSearchExpression(completeSeriesKey, searchExpression) Then
                ReadObjectAttributes(xSeries, seriesAttributeInfo)
                ' When a key was seen earlier, for instance when two series build the same
                ' composite key, the first table is kept and the later series is not added under
                ' it.
                If Not matchedSeriesInfo.ContainsKey(completeSeriesKey) Then
                    matchedSeriesInfo.Add(completeSeriesKey, seriesAttributeInfo)
                End If
            End If


            ' Adds alias keys per series: the first Obs id, the time dimension, and each attribute
            ' id on the first Obs. The Obs id and time keys need a first Obs whose first child carries an id.
            If XmlDataReader.bUseAttributesAsSeries Then
                ' This is a lazy query over all Obs descendants, and only its first element is
                ' used, both for the Obs id here and for the attribute ids further down.
                Dim oElemFirst = xSeries.Descendants().Where(Function(ob) ob.Name.LocalName = "Obs")
                ' The null-conditional chain yields Nothing when the series has no Obs, the first
                ' Obs has no child, or that child lacks an id attribute.
                Dim obIDAttr As String = CStr(oElemFirst.FirstOrDefault()?.Elements().FirstOrDefault()?.Attribute(XName.Get("id")))
                If obIDAttr IsNot Nothing Then
                    If compSeriesKey > "" Then
                        completeSeriesKey = Me.DatasetID.ToLower() & "__" & compSeriesKey & "__" & obIDAttr
                    Else
                        completeSeriesKey = Me.DatasetID.ToLower() & "__s" & sequence.ToString("D3") & "__" & obIDAttr
                    End If

                    If filter > "" Then
                        completeSeriesKey = completeSeriesKey + "@" + filter
                    End If



                    If Util.MatchSearchExpression(completeSeriesKey, searchExpression) Then
                        If Not matchedSeriesInfo.ContainsKey(completeSeriesKey) Then
                            ' Count is zero only while the plain key has not matched, because a
                            ' described read always adds at least freq, start and end. The
                            ' descriptions are therefore read at most once per series and shared
                            ' by all its keys.
                            If seriesAttributeInfo.Count = 0 Then ReadObjectAttributes(xSeries, seriesAttributeInfo)
                            matchedSeriesInfo.Add(completeSeriesKey, seriesAttributeInfo)
                        End If
                    End If

                    If Not suffixDimension Is Nothing Then
                        If compSeriesKey > "" Then
                            ' The alias uses the time dimension id as written; for "TIME_PERIOD"
                            ' the key becomes e.g. "abc__s007__TIME_PERIOD". Given this suffix,
                            ' ReadObject fills every Obs with the series period.
                            completeSeriesKey = Me.DatasetID.ToLower() & "__" & compSeriesKey & "__" & suffixDimension
                        Else
                            completeSeriesKey = Me.DatasetID.ToLower() & "__s" & sequence.ToString("D3") & "__" & suffixDimension
                        End If

                        If filter > "" Then
                            completeSeriesKey = completeSeriesKey + "@" + filter
                        End If

                        If Util.MatchSearchExpression(completeSeriesKey, searchExpression) Then
                            If Not matchedSeriesInfo.ContainsKey(completeSeriesKey) Then
                                If seriesAttributeInfo.Count = 0 Then ReadObjectAttributes(xSeries, seriesAttributeInfo)
                                matchedSeriesInfo.Add(completeSeriesKey, seriesAttributeInfo)
                            End If
                        End If

                    End If
                End If


                ' Take(1) limits this to the first Obs, so attribute ids found only on later
                ' observations produce no alias key.
                Dim vElem = oElemFirst.Take(1).Descendants().Where(Function(obattr) obattr.Name.LocalName = "Attributes").Descendants().Where(Function(x) x.Name.LocalName = "Value")
                For Each vAttr As XElement In vElem

                    ' Ids keep their case from the document; only the dataset part of the key is
                    ' lower-cased.
                    Dim vAttrId As String = vAttr.Attribute(XName.Get("id"))
                    If compSeriesKey > "" Then
                        completeSeriesKey = Me.DatasetID.ToLower() & "__" & compSeriesKey & "__" & vAttrId
                    Else
                        completeSeriesKey = Me.DatasetID.ToLower() & "__s" & sequence.ToString("D3") & "__" & vAttrId
                    End If

                    If filter > "" Then
                        completeSeriesKey = completeSeriesKey + "@" + filter
                    End If

                    If Util.MatchSearchExpression(completeSeriesKey, searchExpression) Then
                        If Not matchedSeriesInfo.ContainsKey(completeSeriesKey) Then
                            If seriesAttributeInfo.Count = 0 Then ReadObjectAttributes(xSeries, seriesAttributeInfo)
                            matchedSeriesInfo.Add(completeSeriesKey, seriesAttributeInfo)
                        End If
                    End If
                Next



            End If

        Next


        Return True
    End Function


    ''' <summary>
    ''' Fills seriesObservationInfo with one entry per Obs, keyed by its 1-based position converted
    ''' to a string. An Obs that yields no value still uses up its number, so keys can have gaps. A
    ''' non-Nothing suffix chooses which value each Obs contributes.
    ''' </summary>
    Public Overrides Function ReadObject(seriesObj As XElement, ByRef seriesAttributeInfo As Collections.Hashtable, ByRef seriesObservationInfo As Dictionary(Of String, String), Optional ByVal seriesSuffixIdentifier As String = Nothing) As Boolean

        Dim timeDimension As String = Nothing
        Dim valueDimension As String = Nothing

        ' seriesAttributeInfo must not already hold any key this adds, because Hashtable.Add
        ' throws on a duplicate; the same holds for "type" below.
        ReadObjectAttributes(seriesObj, seriesAttributeInfo)

        If Not seriesSuffixIdentifier Is Nothing Then
            seriesAttributeInfo.Add("type", "alpha")
        End If

        Dim timeFormat As String = seriesAttributeInfo("TIME_FORMAT")

        Dim oElems = seriesObj.Descendants().Where(Function(ob) ob.Name.LocalName = "Obs")
        Dim k As Integer = 1

        GetTimeAndValueDimensions(timeDimension, valueDimension)

        Dim currPeriod As String = Nothing
        Dim oSeriesKey As IEnumerable(Of XElement) = seriesObj.Descendants().Where(Function(x) x.Name.LocalName = "SeriesKey")
        ' The series must contain at least one SeriesKey descendant, or ElementAt(0) throws.
        Dim oSerKeyElem As XElement = oSeriesKey.ElementAt(0)

        ' Looks through the children of every SeriesKey for the one whose id equals the time
        ' dimension exactly (case-sensitive) and keeps its value as the period; if none matches,
        ' currPeriod stays Nothing.
        For Each vAttr As XElement In oSeriesKey.Elements()
            If CType(vAttr.Attribute(XName.Get("id")), String).Equals(timeDimension) Then
                currPeriod = CType(vAttr.Attribute(XName.Get("value")), String)
                Exit For
            End If
        Next


        For Each sfNode As XElement In oElems
            If Not seriesSuffixIdentifier Is Nothing Then
                ' Each Obs must have a first child carrying both id and value attributes,
                ' otherwise ElementAt(0) or .Value throws.
                Dim obsId As String = sfNode.Elements().ElementAt(0).Attribute(XName.Get("id")).Value
                ' The suffix is checked against the time dimension, then the first child's id,
                ' then attribute ids, each compared ignoring case. The first branch records the
                ' same series-level period for every Obs.
                If String.Compare(seriesSuffixIdentifier, timeDimension, True) = 0 Then

                    If Not seriesObservationInfo.ContainsKey(k) Then
                        seriesObservationInfo.Add(k, currPeriod)
                    End If
                ElseIf String.Compare(seriesSuffixIdentifier, obsId, True) = 0 Then
                    Dim obsCodeDesc As String = sfNode.Elements().ElementAt(0).Attribute(XName.Get("value")).Value

                    If Not seriesObservationInfo.ContainsKey(k) Then
                        seriesObservationInfo.Add(k, obsCodeDesc)
                    End If

                Else
                    ' After upper-casing, the Equals below matches only attribute ids written in
                    ' upper case: suffix "obs_status" matches id "OBS_STATUS" but not
                    ' "Obs_Status".
                    seriesSuffixIdentifier = seriesSuffixIdentifier.ToUpper()

                    Dim vElem = sfNode.Descendants().Where(Function(x) x.Name.LocalName = "Value")
                    For Each vAttr As XElement In vElem

                        Dim vAttrId As String = vAttr.Attribute(XName.Get("id"))

                        If seriesSuffixIdentifier.Equals(vAttrId) Then
                            Dim obsCodeValue As String = vAttr.Attribute(XName.Get("value"))

                            Dim obsCodeDesc As String = obsCodeValue
                            If dsdReader IsNot Nothing Then
                                obsCodeDesc = dsdReader.GetCodeDesc(seriesSuffixIdentifier, obsCodeValue)
                            End If


                            ' Only the first matching Value per Obs is kept.
                            If Not seriesObservationInfo.ContainsKey(k) Then
                                seriesObservationInfo.Add(k, obsCodeDesc)
                            End If
                        End If
                    Next

                End If
            Else
                ' Without a suffix the measure comes from the second child element's value
                ' attribute, so every Obs needs at least two children.
                Dim valueStr As String = sfNode.Elements().ElementAt(1).Attribute(XName.Get("value")).Value
                If Not seriesObservationInfo.ContainsKey(k) Then
                    seriesObservationInfo.Add(k, valueStr)
                End If
            End If
            k = k + 1
        Next


        Return True

    End Function


    ''' <summary>
    ''' With vbForKey True only raw code values are stored. Otherwise descriptions are stored,
    ''' falling back to the raw value, and description, start, end and last_update are added.
    ''' </summary>
    Public Overrides Sub ReadObjectAttributes(ByVal seriesObj As XElement, ByRef seriesAttributeInfo As Collections.Hashtable, Optional ByVal vbForKey As Boolean = False)

        Dim description As String = ""
        Dim firstPeriod As String = ""
        Dim lastPeriod As String = ""
        Dim frequency As String = ""

        If dsdReader IsNot Nothing Then
            frequency = dsdReader.GetFrequencyDimension()
        End If
        ' An empty DSD frequency id, or no DSD reader, falls back to "FREQ".
        If frequency.Length = 0 Then
            frequency = "FREQ"
        End If

        For Each xNode As XElement In seriesObj.Elements()
            ' Only non-Obs children such as SeriesKey and Attributes are scanned, so values at
            ' observation level never reach the series table.
            If Not xNode.Name.LocalName.ToString().Equals("Obs") Then

                Dim vlist = xNode.Descendants().Where(Function(x) x.Name.LocalName = "Value")

                For Each vAttr As XElement In vlist
                    Dim attrName As String = vAttr.Attribute(XName.Get("id"))
                    Dim attrValue As String = vAttr.Attribute(XName.Get("value"))
                    Dim attrCodeDesc As String = ""

                    If dsdReader IsNot Nothing Then
                        attrCodeDesc = dsdReader.GetCodeDesc(attrName, attrValue)
                    End If

                    ' StartsWith is case-sensitive and matches prefixes: with "FREQ", both "FREQ"
                    ' and "FREQ_X" are skipped, while "freq" is kept.
                    If Not attrName.ToString().StartsWith(frequency) Then
                        If Not vbForKey Then
                            If description.Length > 0 Then
                                description = description & " | "
                            End If
                            If attrCodeDesc.Equals("") Then
                                attrCodeDesc = attrValue
                            End If
                            description = description & attrCodeDesc
                        End If
                        If Not vbForKey Then
                            ' Hashtable.Add throws when the same id appears twice among the
                            ' scanned Value elements.
                            seriesAttributeInfo.Add(attrName, attrCodeDesc)
                        Else
                            seriesAttributeInfo.Add(attrName, attrValue)
                        End If
                    End If
                Next
            End If
        Next

        ' Unless a stored id already equals "freq" under the table's comparer, this stores the
        ' placeholder "u".
        If Not seriesAttributeInfo.ContainsKey("freq") Then
            seriesAttributeInfo.Add("freq", "u")
        End If

        If Not vbForKey Then

            If Not seriesAttributeInfo.ContainsKey("description") Then
                seriesAttributeInfo.Add("description", description)
            End If

            ' GetTimeRange returns positions, not dates: start is "1" and end is the Obs count,
            ' e.g. "12" for twelve observations.
            Call GetTimeRange(seriesObj, firstPeriod, lastPeriod)

            ' The Hashtable indexer returns Nothing for a missing TIME_FORMAT, which skips both
            ' ConvertDateFormat calls.
            Dim trimDateFormat As String = seriesAttributeInfo("TIME_FORMAT")
            If Not trimDateFormat Is Nothing And lastPeriod.Length > 0 Then
                Util.ConvertDateFormat(trimDateFormat, lastPeriod)
            End If

            If Not trimDateFormat Is Nothing And firstPeriod.Length > 0 Then
                Util.ConvertDateFormat(trimDateFormat, firstPeriod)
            End If

            seriesAttributeInfo.Add("start", firstPeriod.ToString())
            seriesAttributeInfo.Add("end", lastPeriod.ToString())

            ' Either spelling counts as present; otherwise the header's Prepared value is stored.
            If Not seriesAttributeInfo.ContainsKey("LAST_UPDATE") And Not seriesAttributeInfo.ContainsKey("last_update") Then
                seriesAttributeInfo.Add("last_update", header("Prepared"))
            End If

        End If


    End Sub

    ''' <summary>
    ''' The Integer results are converted implicitly into the String out-arguments; the return is
    ''' always True.
    ''' </summary>
    Public Function GetTimeRange(ByRef seriesObj As XElement, ByRef startDt As String, ByRef endDt As String) As Boolean

        Dim oElem = seriesObj.Descendants().Where(Function(ob) ob.Name.LocalName = "Obs")

        startDt = 1
        endDt = oElem.Count()
        Return True
    End Function


    ''' <summary>
    ''' Without a DSD reader both arguments keep what the caller passed, and each call in this class
    ''' passes Nothing.
    ''' </summary>
    Public Sub GetTimeAndValueDimensions(ByRef timeDimension As String, ByRef valueDimension As String)
        If dsdReader IsNot Nothing Then
            timeDimension = dsdReader.GetTimeDimension()
            valueDimension = dsdReader.GetPrimaryMeasure()
        End If
    End Sub

End Class
