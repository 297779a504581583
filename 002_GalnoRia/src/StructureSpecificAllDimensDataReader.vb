' Reads structure-specific data in which each Obs element carries every dimension as an attribute,
' so each DataSet element is handled as one series. The series list (DataSet elements) is filled
' either by GetSeriesByIndex or by ReadSeriesSelection. GetTimeAndValueDimensions reads the first
' Obs in that list, so one of those two must run first. ReadSeriesSelection names one candidate
' series per Obs attribute. ReadObject then turns the chosen attribute's values into numbered
' observations.
Imports System.IO.Compression

Public Class StructureSpecificAllDimensDataReader
    Inherits XmlDataReader



    Sub New(datapath As String, dsdFileList As Hashtable, dsdReader As XmlDsdReader)
        MyBase.new(datapath, dsdFileList, dsdReader)
    End Sub


    Sub New(dataDoc As XDocument, dsdReader As XmlDsdReader, dSourceKey As String)
        MyBase.New(dataDoc, dsdReader, dSourceKey)
    End Sub


    Sub New(dataFilePath As String, dsdReader As XmlDsdReader, dSourceKey As String)
        MyBase.New(dataFilePath, dsdReader, dSourceKey)
    End Sub


    ''' <summary>
    ''' Fills serieslist only on the first call and reuses it afterwards. An index outside 0 to
    ''' Count-1 returns Nothing instead of throwing.
    ''' </summary>
    Overrides Function GetSeriesByIndex(viIdx As Integer) As XElement

        If serieslist Is Nothing Then
            serieslist = dataSource.Descendants().Where(Function(x) x.Name.LocalName = "DataSet")
        End If

        If viIdx >= 0 AndAlso viIdx < serieslist.Count Then
            Return serieslist.ElementAt(viIdx)
        Else
            Return Nothing
        End If

    End Function


    ''' <summary>
    ''' The candidate names come from the attributes of the first Obs only. With dataset ABC and
    ''' attribute OBS_VALUE the name is abc__s001__OBS_VALUE, because seriesIndex stays 1. The
    ''' method always returns True.
    ''' </summary>
    Overrides Function ReadSeriesSelection(searchExpression As String, ByRef matchedSeriesInfo As Hashtable, Optional filter As String = Nothing) As Boolean
        Dim seriesIndex As Integer = 1
        Dim dsid As String = ""
        dsid = Me.DatasetID
        Dim FreqCode As String = Nothing
        Dim valueDimension As String = Nothing

        ' Unlike GetSeriesByIndex, this rebuilds serieslist on every call. Without an in-memory
        ' document, it extracts the DataSet elements from the gzip file.
        If Me.dataSource IsNot Nothing Then
            serieslist = dataSource.Descendants.Where(Function(x) x.Name.LocalName = "DataSet")
        Else
            serieslist = XmlFileReader.ExtractElementsFromGzipXmlStream(Me.DataFilePath, "DataSet")
        End If


        GetTimeAndValueDimensions(FreqCode, valueDimension)

        Dim globalAttributes As Hashtable
        globalAttributes = New Hashtable(StringComparer.InvariantCultureIgnoreCase)

        Dim obsElements As IEnumerable(Of XElement)
        obsElements = serieslist.Descendants.Where(Function(ob) ob.Name.LocalName = "Obs")
        obsElements.Count()

        Dim definedAttribute As IEnumerable(Of XAttribute)
        definedAttribute = obsElements.Take(1).Attributes

        ' Every matched name receives this same Hashtable instance, so changing one entry's
        ' attributes changes all of them.
        ReadObjectAttributes(serieslist.ElementAt(0), globalAttributes)

        Dim seriesName As String = Nothing
        Dim attribName As String = Nothing
        For Each att As XAttribute In definedAttribute
            attribName = att.Name.LocalName.ToString
            If attribName.Contains("FREQ") Then
                Continue For
            End If
            seriesName = dsid.ToLower & "__s" + seriesIndex.ToString("D3") & "__" & attribName

            Dim searchParts As String() = Split(searchExpression, "__")
            If Util.MatchSearchExpression(seriesName, searchExpression) Then

                ' In VB, And binds tighter than Or. A name is therefore stored when it is new, or
                ' when the search expression splits into exactly two parts and the first is
                ' SERIES_BDM.
                If Not matchedSeriesInfo.ContainsKey(seriesName) Or searchParts.Length = 2 And searchParts(0).Equals("SERIES_BDM") Then
                    matchedSeriesInfo(seriesName) = globalAttributes
                End If

            End If
        Next att

        Return True
    End Function


    ''' <summary>
    ''' Returns False only when neither the caller nor the DSD supplies an attribute name to read.
    ''' Observations are keyed "1", "2", … in document order, and a key already present in the
    ''' dictionary keeps its earlier value.
    ''' </summary>
    Overrides Function ReadObject(seriesObj As XElement, ByRef seriesAttributeInfo As Hashtable, ByRef seriesObservationInfo As Dictionary(Of String, String), Optional seriesSuffixIdentifier As String = Nothing) As Boolean

        Me.ReadObjectAttributes(seriesObj, seriesAttributeInfo)
        Dim timeDimension As String = Nothing, valueDimension As String = Nothing
        Me.GetTimeAndValueDimensions(timeDimension, valueDimension)

        Dim allNumeric As Boolean = True
        'determine time format.

        Dim timeFormat As String
        ' ReadObjectAttributes never adds TIME_FORMAT, so this value is only set when the caller
        ' put it into the table beforehand.
        timeFormat = CStr(seriesAttributeInfo("TIME_FORMAT"))

        If seriesSuffixIdentifier Is Nothing Then seriesSuffixIdentifier = valueDimension
        If seriesSuffixIdentifier Is Nothing Then Return False
        seriesSuffixIdentifier = seriesSuffixIdentifier.ToUpper
        Dim obsCount As Integer = 1
        Dim seriesobs = seriesObj.Descendants.Where(Function(ob) ob.Name.LocalName = "Obs")

        For Each li As XElement In seriesobs
            Dim obsCode As String
            obsCode = CStr(li.Attribute(seriesSuffixIdentifier))
            Dim obsTime As String = CStr(li.Attribute(timeDimension))
            If timeFormat IsNot Nothing And obsTime IsNot Nothing Then
                Util.ConvertDateFormat(timeFormat, obsTime)
            End If

            Dim obsCodeDesc As String = Nothing
            Dim dateDesc as String = ""
            If dsdReader IsNot Nothing Then
                dateDesc = dsdReader.GetCodeDesc(seriesSuffixIdentifier, obsCode)
            End If
            ' A non-empty DSD description replaces the raw code. Otherwise the attribute value
            ' itself is stored.
            If dateDesc.ToString.Length > 0 Then    ' cannot make the assumption for all data sets since some have code and name
                obsCodeDesc = dateDesc.ToString
            Else
                obsCodeDesc = obsCode
            End If

            'Check if series is NUMERIC and set type attribute
            allNumeric = allNumeric AndAlso IsNumeric(obsCodeDesc)

            If Not seriesObservationInfo.ContainsKey(CStr(obsCount)) Then
                seriesObservationInfo.Add(CStr(obsCount), obsCodeDesc)
            End If
            obsCount += 1

        Next li


        ' allNumeric stays true only while every observation's value is numeric, so any text value
        ' sets the type.
        If Not seriesAttributeInfo.ContainsKey("type") AndAlso Not allNumeric Then
            seriesAttributeInfo.Add("type", "alpha")
        End If


        Return True

    End Function

    ''' <summary>
    ''' Hashtable.Add throws on a duplicate key, so the table passed in must not already hold start
    ''' or end. Calling this twice on the same table fails.
    ''' </summary>
    Overrides Sub ReadObjectAttributes(seriesObj As XElement, ByRef seriesAttributeInfo As Hashtable, Optional vbForKey As Boolean = False)

        Dim SeriesStart As String = ""
        Dim SeriesEnd As String = ""
        If Not seriesAttributeInfo.ContainsKey("freq") Then
            seriesAttributeInfo.Add("freq", "u")
        End If

        ' start and end are positions rather than dates, for example "1" and "12" for a series
        ' with 12 Obs.
        Call GetTimeRange(seriesObj, SeriesStart, SeriesEnd)
        seriesAttributeInfo.Add("start", SeriesStart.ToString)
        seriesAttributeInfo.Add("end", SeriesEnd.ToString)
        ' Either spelling of the key counts as already present. Only when both are absent is the
        ' header's Prepared value copied in.
        If Not seriesAttributeInfo.ContainsKey("LAST_UPDATE") And Not seriesAttributeInfo.ContainsKey("last_update") Then seriesAttributeInfo.Add("last_update", header.Item("Prepared"))

    End Sub

    ''' <summary>
    ''' With no Obs the range comes out as "1" to "0".
    ''' </summary>
    Function GetTimeRange(ByRef seriesObj As XElement, ByRef startDt As String, ByRef endDt As String) As Boolean

        Dim varObs = seriesObj.Descendants(). _
                 Where(Function(ob) ob.Name.LocalName = "Obs")

        startDt = CStr(1)
        endDt = CStr(varObs.Count)
        Return True
    End Function

    ''' <summary>
    ''' Needs serieslist to be set already, because it inspects the first Obs. If neither the DSD
    ''' nor an attribute supplies a name, the ByRef arguments keep whatever the caller passed in.
    ''' </summary>
    Sub GetTimeAndValueDimensions(ByRef timeDimension As String, ByRef valueDimension As String)

        Dim tDim As String = ""
        Dim valDim As String = ""
        If dsdReader IsNot Nothing Then
            tDim = dsdReader.GetTimeDimension()
            valDim = dsdReader.GetPrimaryMeasure()
        End If

        Dim varAtt As IEnumerable(Of XAttribute)
        varAtt = serieslist.Descendants(). _
                 Where(Function(ob) ob.Name.LocalName = "Obs").Take(1).Attributes

        ' The time and value names start as the DSD names when there are some, and a TIME or VALUE
        ' attribute overrides them when the Obs do not carry the DSD name.
        If tDim.Length > 0 Then timeDimension = tDim
        If valDim.Length > 0 Then valueDimension = valDim
        For Each obsAttribute As XAttribute In varAtt
            Dim attname As String = obsAttribute.Name.ToString
            ' Without a DSD, tDim is empty, so every attribute name passes the All check. Any
            ' attribute containing TIME is then taken, and when several do, the last one wins.
            If attname.Contains("TIME") And attname.Equals(tDim) Then
                timeDimension = tDim
            ElseIf attname.Contains("TIME") AndAlso varAtt.All(Function(a) a.Name.ToString() <> tDim) Then
                timeDimension = attname
            End If


            ' For example, with a DSD measure OBS_VALUE and Obs that only carry VALUE_X,
            ' valueDimension becomes VALUE_X.
            If attname.Contains("VALUE") And attname.Equals(valDim) Then
                valueDimension = valDim
            ElseIf attname.Contains("VALUE") AndAlso varAtt.All(Function(a) a.Name.ToString() <> valDim) Then
                valueDimension = attname
            End If
        Next
    End Sub
End Class
