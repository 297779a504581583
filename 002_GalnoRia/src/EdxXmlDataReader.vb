''' <summary>
''' Reads statistical series from XML in two layouts, both built on XmlDataReader and an optional
''' XmlDsdReader that supplies the time, primary-measure and frequency names and code descriptions.
''' StructureSpecificXSXmlDataReader works on attributes: ReadSeriesSelection loads the Series
''' elements into the shared serieslist field, builds lower-cased keys and collects the matches into
''' a caller-supplied Hashtable, and ReadObject then fills an observation dictionary keyed by
''' 1-based position for one series. GetTimeAndValueDimensions inspects the first Obs in serieslist,
''' so serieslist must be filled before it, ReadObject or a description-mode attribute read runs.
''' UtilityXmlDataReader reads dimensions from Key child elements and takes each Obs's period and
''' value from its first and second child elements, keying observations by a normalised period. Both
''' ReadObjectAttributes methods fill the Hashtable with Add, so the table must not already hold the
''' keys they write.
''' </summary>
Public Class StructureSpecificXSXmlDataReader
    Inherits XmlDataReader

    ''' <summary>
    ''' The three constructors only forward to XmlDataReader: a data path with a table of DSD files,
    ''' an in-memory XDocument, or a data file path, each paired with the DSD reader.
    ''' </summary>
    Public Sub New(ByVal datapath As String, ByVal dsdFileList As Hashtable, dsdReader As XmlDsdReader)
        MyBase.New(datapath, dsdFileList, dsdReader)
    End Sub
    Public Sub New(ByVal dataDoc As XDocument, dsdReader As XmlDsdReader, ByVal dSourceKey As String)
        MyBase.New(dataDoc, dsdReader, dSourceKey)
    End Sub
    Public Sub New(ByVal dataFilePath As String, dsdReader As XmlDsdReader, ByVal dSourceKey As String)
        MyBase.New(dataFilePath, dsdReader, dSourceKey)
    End Sub

    Public Overrides Function ReadSeriesSelection(ByVal searchExpression As String, ByRef matchedSeriesInfo As Hashtable,
                                                  Optional ByVal filter As String = Nothing) As Boolean

        Dim numSeries As Integer = 0
        Dim serieskeyID As String = ""


        ' Every key built below starts with the dataset id in lower case, then '__' and either the
        ' series key value or a counter.
        serieskeyID = DatasetID

        Dim TIME_DIMENSION As String = Nothing
        Dim VALUE_DIMENSION As String = Nothing

        ' An in-memory document is searched for every element whose local name is Series, at any
        ' depth and in any namespace; otherwise the elements come from the gzip-compressed file at
        ' DataFilePath.
        If Me.dataSource IsNot Nothing Then

            serieslist = (From x In dataSource.Descendants() Where x.Name.LocalName = "Series")

        Else
            serieslist = XmlFileReader.ExtractElementsFromGzipXmlStream(DataFilePath, "Series")
        End If

        ' This must run after serieslist is set, because the names are checked against the first
        ' Obs found in it; with no Obs both names stay Nothing and the time-suffixed keys below
        ' are skipped.
        GetTimeAndValueDimensions(TIME_DIMENSION, VALUE_DIMENSION)

        For Each xSeries In serieslist
            numSeries += 1  ' in case no key is built 

            ' A case-insensitive table holding the raw codes, used only to build the key.
            Dim seriesAttributeInfo As New Hashtable(StringComparer.InvariantCultureIgnoreCase)


            Dim serieskey As String = serieskeyID.ToLower()
            ReadObjectAttributes(xSeries, seriesAttributeInfo, True)

            Dim seriesKeyVal As String = BuildSeriesKeyFromAttributes(seriesAttributeInfo, Nothing)

            ' VB treats a Nothing string as equal to "", so > "" means a non-empty key value.
            ' Example: dataset id ABC with key value X gives 'abc__X'; with no key value the fifth
            ' series gives 'abc__s005', since D3 pads the counter to three digits.
            If seriesKeyVal > "" Then
                serieskey = serieskeyID.ToLower() & "__" & seriesKeyVal
            Else
                serieskey = serieskeyID.ToLower() & "__s" & numSeries.ToString("D3")
            End If
            ' A fresh table is needed because ReadObjectAttributes uses Add, which throws on a key
            ' already present, and the description-mode read below would repeat the key-mode
            ' entries. This same table, empty unless the plain key matched, is shared by every
            ' extra key of the series.
            seriesAttributeInfo = New Hashtable

            '52 2016 could include also batch aggregation identifier
            'in relation to that the serieskey in the datafile could not match the query 
            ' so it will not be found because in applySearch method there is comparison
            ' to binary compare and match the serieskey to the request so required option is to close the serieskey
            ' when the parameter is available
            If filter > "" Then serieskey = serieskey & "@" & filter

            ' On a match the series is read again in description mode for DSD descriptions, the
            ' description text, start, end and last_update; if the key is already in the result,
            ' the first entry is kept.
            If Util.MatchSearchExpression(serieskey, searchExpression) Then ' 52 2015 test also with -----

                ReadObjectAttributes(xSeries, seriesAttributeInfo, False)
                If Not matchedSeriesInfo.ContainsKey(serieskey) Then matchedSeriesInfo.Add(serieskey, seriesAttributeInfo)

            End If

            ' The second key ends in '__' plus the time dimension name unless the key value
            ' already contains that name; in that case it equals the plain key and the ContainsKey
            ' check leaves the earlier entry in place.
            If TIME_DIMENSION IsNot Nothing Then
                If seriesKeyVal > "" Then
                    ' if the SK does not already contain the time dimension it is added at the end of the key

                    If Not seriesKeyVal.Contains(TIME_DIMENSION) Then
                        serieskey = serieskeyID.ToLower() & "__" & seriesKeyVal & "__" & TIME_DIMENSION
                    Else
                        serieskey = serieskeyID.ToLower() & "__" & seriesKeyVal
                    End If
                Else
                    serieskey = serieskeyID.ToLower() & "__s" & numSeries.ToString("D3") & "__" & TIME_DIMENSION
                End If
                If filter > "" Then serieskey = serieskey & "@" & filter

                ' A search expression that splits on '__' into exactly two parts, the first being
                ' SERIES_BDM, takes this time key without the match test. Example: 'SERIES_BDM__x'
                ' gives two parts and is taken; 'SERIES_BDM__x__y' gives three and is not.
                Dim serieskeys() As String = Split(searchExpression, "__", , CompareMethod.Binary)

                If (Util.MatchSearchExpression(serieskey, searchExpression) Or (serieskeys.Length = 2 And serieskeys(0).Equals("SERIES_BDM"))) Then ' 52 2015 test also with -----

                    'Not required here to attach attributes. is done with s000
                    If Not matchedSeriesInfo.ContainsKey(serieskey) Then matchedSeriesInfo.Add(serieskey, seriesAttributeInfo)

                End If
            End If


            ' Each attribute of the series's first Obs, except the value dimension, yields another
            ' key ending in '__' plus the attribute's local name, all sharing this series's
            ' attribute table.
            If bUseAttributesAsSeries Then

                For Each xatt In (From ob As XElement In xSeries.Descendants() Where ob.Name.LocalName = "Obs").ElementAtOrDefault(0).Attributes()
                    Dim attrnamelocal As String = xatt.Name.LocalName.ToString()

                    If attrnamelocal.Equals(VALUE_DIMENSION) Then Continue For

                    If seriesKeyVal > "" Then
                        serieskey = serieskeyID.ToLower() & "__" & seriesKeyVal & "__" & attrnamelocal
                    Else
                        serieskey = serieskeyID.ToLower() & "__s" & numSeries.ToString("D3") & "__" & attrnamelocal
                    End If
                    If filter > "" Then serieskey = serieskey & "@" & filter

                    If Util.MatchSearchExpression(serieskey, searchExpression) Then

                        If Not matchedSeriesInfo.ContainsKey(serieskey) Then matchedSeriesInfo.Add(serieskey, seriesAttributeInfo)

                    End If
                Next

            End If
        Next

        ' True is returned whether or not anything matched; callers see the outcome in
        ' matchedSeriesInfo.
        Return True

    End Function

    Public Overrides Function ReadObject(ByVal seriesObj As XElement,
                                         ByRef seriesAttributeInfo As Hashtable,
                                         ByRef seriesObservationInfo As Dictionary(Of String, String),
                                         Optional ByVal seriesSuffixIdentifier As String = Nothing) As Boolean

        ' The attribute table is filled in description mode first, so it must not already hold
        ' those keys.
        ReadObjectAttributes(seriesObj, seriesAttributeInfo, False)

        ' With a suffix the series is typed alpha before any observation is read.
        If seriesSuffixIdentifier IsNot Nothing Then
            seriesAttributeInfo.Add("type", "alpha")
        End If


        Dim TIME_DIMENSION As String = Nothing
        Dim VALUE_DIMENSION As String = Nothing

        GetTimeAndValueDimensions(TIME_DIMENSION, VALUE_DIMENSION)

        Dim boolNum As Boolean = True
        Dim TIME_FORMAT As String = CStr(seriesAttributeInfo.Item("TIME_FORMAT"))

        '52 2015
        If seriesSuffixIdentifier IsNot Nothing Then

            ' Attribute lookups below are case-sensitive, so the suffix is upper-cased before it
            ' is compared with the time dimension and used as an attribute name.
            seriesSuffixIdentifier = seriesSuffixIdentifier.ToUpper()

            Dim obsCount As Integer = 1
            ' Only direct children of the series are walked, numbered from 1, so observations are
            ' keyed '1', '2', ... by position.
            For Each xchild As XElement In seriesObj.Elements()

                If TIME_DIMENSION.Equals(seriesSuffixIdentifier) Then

                    ' For the time column each child's own time attribute is used, falling back to
                    ' the attribute of the same name on the series element.
                    Dim attValue As String = CStr(If(xchild.Attribute(TIME_DIMENSION), seriesObj.Attribute(TIME_DIMENSION)))

                    If Not seriesObservationInfo.ContainsKey(CStr(obsCount)) Then seriesObservationInfo.Add(CStr(obsCount), attValue)
                Else

                    Dim attValue As String = CStr(xchild.Attribute(seriesSuffixIdentifier))
                    Dim attDetail As String = attValue

                    ' Other columns replace the raw code with the DSD description when a reader
                    ' exists; boolNum ends up reflecting only the last child read.
                    If dsdReader IsNot Nothing Then
                        attDetail = dsdReader.GetCodeDesc(seriesSuffixIdentifier, attValue)
                    End If
                    boolNum = IsNumeric(attDetail)
                    If Not seriesObservationInfo.ContainsKey(CStr(obsCount)) Then seriesObservationInfo.Add(CStr(obsCount), attDetail)
                End If
                obsCount += 1
            Next

            If Not seriesAttributeInfo.ContainsKey("type") AndAlso boolNum = False Then
                seriesAttributeInfo.Add("type", "alpha")
            End If

            Return True
        End If

        ' Without a suffix the primary-measure attribute of every Obs descendant is read; with no
        ' value dimension nothing is read and False is returned.
        Dim xObs As IEnumerable(Of XElement) = (From ob As XElement In seriesObj.Descendants() Where ob.Name.LocalName = "Obs")

        If VALUE_DIMENSION Is Nothing Then Return False

        Dim obscounter As Integer = 1
        For Each xatt In xObs

            Dim attValue As String = CStr(xatt.Attribute(VALUE_DIMENSION))


            ' Keys are positions as strings, so an entry already stored under the same position is
            ' kept rather than overwritten.
            If Not seriesObservationInfo.ContainsKey(CStr(obscounter)) Then seriesObservationInfo.Add(CStr(obscounter), attValue)
            obscounter += 1
        Next

        Return True

    End Function

    Public Overrides Sub ReadObjectAttributes(ByVal seriesObj As XElement,
                                              ByRef seriesAttributeInfo As Hashtable,
                                              Optional ByVal vbForKey As Boolean = False)
        Dim seriesname As String = ""
        Dim seriesInitialPeriod As String = ""
        Dim seriesFinalPeriod As String = ""

        ' Only the series element's own attributes are read here, not those of its Obs children.
        Dim xseriesatts As IEnumerable(Of XAttribute) = seriesObj.Attributes()

        '47 2017 Attention to xseries 
        'ADDED CONTROL ON FREQ NAME
        Dim strFreqDim As String = ""
        ' The frequency name falls back to FREQ when there is no DSD reader or it names none;
        ' attributes whose name starts with it are left out of the table and the description text.
        If dsdReader IsNot Nothing Then
            strFreqDim = dsdReader.GetFrequencyDimension()
        End If
        If strFreqDim.Length() = 0 Then strFreqDim = "FREQ"

        For Each xseriesattr In xseriesatts

            ' Name.ToString() gives the bare name for attributes without a namespace and
            ' '{namespace}local' otherwise, and that form is what is stored and compared.
            Dim attName As String = xseriesattr.Name.ToString()
            Dim attvalue As String = xseriesattr.Value.ToString()
            Dim attdetail As String = ""
            If dsdReader IsNot Nothing Then
                attdetail = dsdReader.GetCodeDesc(attName, attvalue)
            End If
            If Not attName.ToString().StartsWith(strFreqDim) Then
                ' In description mode the DSD description, or the raw value when the description
                ' is empty, is stored and appended to the description text with ' | ' between
                ' parts; key mode stores the raw value.
                If Not vbForKey Then
                    If seriesname.Length > 0 Then seriesname = seriesname & " | "
                    If attdetail.Equals("") Then attdetail = attvalue
                    seriesname = seriesname & attdetail
                End If

                If Not vbForKey Then seriesAttributeInfo.Add(attName, attdetail) Else seriesAttributeInfo.Add(attName, attvalue)
            End If
        Next

        ' The remaining entries are added only in description mode, so key mode leaves just the
        ' attributes and the freq default.
        If Not vbForKey Then

            If Not seriesAttributeInfo.ContainsKey("description") Then
                seriesAttributeInfo.Add("description", seriesname)
            End If

            Dim TIME_DIMENSION As String = Nothing
            Dim VALUE_DIMENSION As String = Nothing

            GetTimeAndValueDimensions(TIME_DIMENSION, VALUE_DIMENSION)
            ' Start and end here are observation positions, not periods: a series with 12 Obs
            ' gives '1' and '12'.
            GetTimeRange(seriesObj, seriesInitialPeriod, seriesFinalPeriod)


            ' TIME_FORMAT is looked up among the attributes just stored; when it is absent, start
            ' and end are stored unconverted.
            Dim TIME_FORMAT As String = CStr(seriesAttributeInfo.Item("TIME_FORMAT"))
            If TIME_FORMAT IsNot Nothing And seriesFinalPeriod.Length > 0 Then Util.ConvertDateFormat(TIME_FORMAT, seriesFinalPeriod)
            If TIME_FORMAT IsNot Nothing And seriesInitialPeriod.Length > 0 Then Util.ConvertDateFormat(TIME_FORMAT, seriesInitialPeriod)

            seriesAttributeInfo.Add("start", seriesInitialPeriod.ToString())
            seriesAttributeInfo.Add("end", seriesFinalPeriod.ToString())

            ' last_update comes from the header's Prepared entry unless an attribute already
            ' supplied it in either casing.
            If Not seriesAttributeInfo.ContainsKey("LAST_UPDATE") And Not seriesAttributeInfo.ContainsKey("last_update") Then
                seriesAttributeInfo.Add("last_update", Me.header("Prepared"))
            End If
        End If

        ' Attributes starting with the frequency name are skipped above, so freq becomes 'u'
        ' unless an attribute stored under that exact name.
        If Not seriesAttributeInfo.ContainsKey("freq") Then seriesAttributeInfo.Add("freq", "u")

    End Sub


    ''' <summary>
    ''' Start is always '1' and end is the Obs count, so a series without Obs gives '1' and '0'; the
    ''' result is always True.
    ''' </summary>
    Public Function GetTimeRange(ByRef seriesObj As XElement,
                                 ByRef startDt As String,
                                 ByRef endDt As String) As Boolean


        Dim xChild As IEnumerable(Of XElement) = seriesObj.Descendants()

        Dim xObs As IEnumerable(Of XElement) = (From ob As XElement In xChild Where ob.Name.LocalName = "Obs")

        startDt = CStr(1)
        endDt = CStr(xObs.Count())

        Return True

    End Function

    ''' <summary>
    ''' Resolves the attribute names Obs elements use for time and value and writes them to the
    ''' ByRef arguments, which keep the caller's values when serieslist has no Obs.
    ''' </summary>
    Public Sub GetTimeAndValueDimensions(ByRef timeDimension As String, ByRef valueDimension As String)
        Dim TIME_DIMENSION As String = ""
        Dim VALUE_DIMENSION As String = ""

        If Me.dsdReader IsNot Nothing Then
            TIME_DIMENSION = dsdReader.GetTimeDimension()
            VALUE_DIMENSION = dsdReader.GetPrimaryMeasure()
        End If

        ' Test on the first obs found in any serie
        Dim firstObs As XElement = (From ob As XElement In serieslist.Descendants() Where ob.Name.LocalName = "Obs").FirstOrDefault()
        If firstObs Is Nothing Then Exit Sub
        ' The DSD names are the defaults, and an attribute containing TIME or VALUE replaces them
        ' only when the Obs do not carry the DSD name.
        If TIME_DIMENSION.Length > 0 Then
            timeDimension = TIME_DIMENSION
        End If
        If VALUE_DIMENSION.Length > 0 Then
            valueDimension = VALUE_DIMENSION
        End If
        ' Example: DSD time TIME_PERIOD and Obs attributes TIME_PERIOD and OBS_VALUE keep
        ' TIME_PERIOD; with no DSD reader both DSD names are empty, so TIME_PERIOD and OBS_VALUE
        ' are taken from the attribute names. When the DSD name is absent and several names
        ' contain TIME, the last wins; Contains is case-sensitive.
        For Each xAtt In firstObs.Attributes()

            Dim strAttName As String = xAtt.Name.ToString()

            If strAttName.Contains("TIME") And strAttName.Equals(TIME_DIMENSION) Then
                timeDimension = TIME_DIMENSION
            Else
                If strAttName.Contains("TIME") AndAlso firstObs.Attributes().All(Function(a) a.Name.ToString() <> TIME_DIMENSION) Then
                    timeDimension = strAttName
                End If
            End If

            If strAttName.Contains("VALUE") And strAttName.Equals(VALUE_DIMENSION) Then
                valueDimension = VALUE_DIMENSION
            Else
                If strAttName.Contains("VALUE") AndAlso firstObs.Attributes().All(Function(a) a.Name.ToString() <> VALUE_DIMENSION) Then
                    valueDimension = strAttName
                End If
            End If


        Next

    End Sub

End Class

''' <summary>
''' Reads series whose dimensions sit in Key child elements and whose observations carry period and
''' value as child elements rather than attributes.
''' </summary>
Public Class UtilityXmlDataReader
    Inherits XmlDataReader

    ''' <summary>
    ''' Same three constructor forms as above, forwarded unchanged to XmlDataReader.
    ''' </summary>
    Public Sub New(ByVal datapath As String, ByVal dsdFileList As Hashtable, dsdReader As XmlDsdReader)
        MyBase.New(datapath, dsdFileList, dsdReader)
    End Sub
    Public Sub New(ByVal dataDoc As XDocument, dsdReader As XmlDsdReader, ByVal dSourceKey As String)
        MyBase.New(dataDoc, dsdReader, dSourceKey)
    End Sub
    Public Sub New(ByVal dataFilePath As String, dsdReader As XmlDsdReader, ByVal dSourceKey As String)
        MyBase.New(dataFilePath, dsdReader, dSourceKey)
    End Sub

    Public Overrides Function ReadObject(ByVal seriesObj As XElement,
                                         ByRef seriesAttributeInfo As Hashtable,
                                         ByRef seriesObservationInfo As Dictionary(Of String, String),
                                         Optional ByVal seriesSuffixIdentifier As String = Nothing) As Boolean

        ' Attributes are read in description mode first, which also stores start, end and
        ' last_update.
        ReadObjectAttributes(seriesObj, seriesAttributeInfo, False)

        ' When TIME_FORMAT is absent the period text is only normalised below, not converted.
        Dim TIME_FORMAT As String = CStr(seriesAttributeInfo.Item("TIME_FORMAT"))

        Dim xObs As IEnumerable(Of XElement) = (From ob As XElement In seriesObj.Descendants() Where ob.Name.LocalName = "Obs")

        For Each xobs1 In xObs

            ' Each Obs needs at least two child elements; the first is read as the period and the
            ' second as the value, whatever their names, and ElementAt throws if either is
            ' missing.
            Dim date1 As String = (xobs1.Elements().ElementAt(0).Value)
            Dim value1 As String = (xobs1.Elements().ElementAt(1).Value)

            If TIME_FORMAT IsNot Nothing And date1 IsNot Nothing Then Util.ConvertDateFormat(TIME_FORMAT, date1)

            ' Periods lose their dashes in these cases: '2015-B1' becomes '2015S1' and '2015-Q3'
            ' becomes '2015Q3', while '2015-01-31' keeps its dashes because none of the markers
            ' occur.
            If date1.Contains("B") Then

                date1 = date1.Replace("B", "S")
                date1 = date1.Replace("-", "")

            End If

            If date1.Contains("-Q") Or date1.Contains("-M") Or date1.Contains("-S") Then
                date1 = date1.Replace("-", "")
            End If
            ' The normalised period is the observation key, so a repeated period keeps its first
            ' value.
            If Not seriesObservationInfo.ContainsKey(date1) Then seriesObservationInfo.Add(date1, value1)

        Next

        Return True

    End Function

    Public Overrides Sub ReadObjectAttributes(ByVal seriesObj As XElement,
                                              ByRef seriesAttributeInfo As Hashtable,
                                              Optional ByVal vbForKey As Boolean = False)

        Dim seriesname As String = ""
        Dim seriesInitialPeriod As String = ""
        Dim seriesFinalPeriod As String = ""

        Dim xseriesatts As IEnumerable(Of XAttribute) = seriesObj.Attributes()

        ' Dimension values are the children of every Key element below the series, named by local
        ' name so namespaces do not affect matching.
        Dim xkeyatts As IEnumerable(Of XElement) = (From x In seriesObj.Descendants() Where x.Name.LocalName = "Key")

        '47 2016
        Dim strFreqDim As String = ""
        If dsdReader IsNot Nothing Then
            strFreqDim = dsdReader.GetFrequencyDimension()
        End If
        If strFreqDim.Length() = 0 Then strFreqDim = "FREQ"
        '47 2016 end

        For Each xkey In xkeyatts.Elements()

            Dim attName As String = xkey.Name.LocalName.ToString()
            Dim attvalue As String = xkey.Value.ToString()
            Dim attdetail As String = ""
            If dsdReader IsNot Nothing Then
                attdetail = dsdReader.GetCodeDesc(attName, attvalue)
            End If

            ' A child whose name contains the frequency name sets freq to its raw code; a second
            ' such child would make Add throw.
            If attName.ToString().Contains(strFreqDim) Then
                seriesAttributeInfo.Add("freq", attvalue)
            Else


                If Not vbForKey Then
                    If seriesname.Length > 0 Then seriesname = seriesname & " | "
                    If attdetail.Equals("") Then attdetail = attvalue
                    seriesname = seriesname & attdetail
                End If
                If Not vbForKey Then seriesAttributeInfo.Add(attName, attdetail) Else seriesAttributeInfo.Add(attName, attvalue)

            End If

        Next

        ' Attributes of the series element itself are added in both modes, as DSD descriptions
        ' when a reader exists, and are always appended to the description text.
        For Each xseriesattr In xseriesatts

            Dim attName As String = xseriesattr.Name.ToString()
            Dim attvalue As String = xseriesattr.Value.ToString()
            Dim attdetail As String = (attvalue)
            If dsdReader IsNot Nothing Then
                attdetail = dsdReader.GetCodeDesc(attName, attvalue)
            End If

            If seriesname.Length > 0 Then seriesname = seriesname & " | "
            seriesname = seriesname & attdetail
            seriesAttributeInfo.Add(attName, attdetail)

        Next

        If Not seriesAttributeInfo.ContainsKey("description") Then seriesAttributeInfo.Add("description", seriesname)

        ' Unlike the attribute-based reader, description, start, end and last_update are filled in
        ' key mode too.
        Call GetTimeRange(seriesObj, seriesInitialPeriod, seriesFinalPeriod)

        Dim TIME_FORMAT As String = CStr(seriesAttributeInfo.Item("TIME_FORMAT"))

        If TIME_FORMAT IsNot Nothing And seriesFinalPeriod.Length > 0 Then Util.ConvertDateFormat(TIME_FORMAT, seriesFinalPeriod)
        If TIME_FORMAT IsNot Nothing And seriesInitialPeriod.Length > 0 Then Util.ConvertDateFormat(TIME_FORMAT, seriesInitialPeriod)

        seriesAttributeInfo.Add("start", seriesInitialPeriod.ToString())
        seriesAttributeInfo.Add("end", seriesFinalPeriod.ToString())

        ' last_update here comes from the header's Extracted entry.
        If Not seriesAttributeInfo.ContainsKey("LAST_UPDATE") And Not seriesAttributeInfo.ContainsKey("last_update") Then seriesAttributeInfo.Add("last_update", Me.header("Extracted"))

    End Sub

    Public Function GetTimeRange(ByRef seriesObj As XElement,
                                 ByRef startDt As String,
                                 ByRef endDt As String) As Boolean

        Dim xObs As IEnumerable(Of XElement) = (From ob As XElement In seriesObj.Descendants() Where ob.Name.LocalName = "Obs")

        ' A series without Obs gives False, and the first child of an Obs is read as its
        ' period. Start and end come from the first and last Obs in document order and are swapped
        ' below if they run backwards.
        If Not xObs.Any() Then Return False
        Dim xobsstart As XElement = (xObs.ElementAt(0).Elements()).ElementAt(0)
        Dim xobsend As XElement = (xObs.ElementAt(xObs.Count() - 1).Elements()).ElementAt(0)

        Dim objstart As String = xobsstart.Value
        Dim objend As String = xobsend.Value

        ' B markers are rewritten as S, so '2015-B2' is handled as '2015-S2' by the test below.
        If objstart.Contains("B") Or objend.Contains("B") Then
            objstart = objstart.Replace("B", "S")
            objend = objend.Replace("B", "S")

        End If

        ' For these periods only the year before the first dash is compared: '2015-Q1' and
        ' '2013-Q4' give start '2013Q4' and end '2015Q1', while two periods in the same year keep
        ' document order. A year part that is not numeric makes CInt throw.
        If objstart.Contains("-Q") Or objstart.Contains("-M") Or objend.Contains("-Q") Or objend.Contains("-M") Or objend.Contains("-S") Then

            Dim objstartTmp() As String = objstart.Split("-"c)
            Dim objendTmp() As String = objend.Split("-"c)
            Dim objdtstart As New DateTime(CInt(objstartTmp(0)), 1, 1, 0, 0, 0)
            Dim objdtend As New DateTime(CInt(objendTmp(0)), 1, 1, 0, 0, 0)

            Select Case DateTime.Compare(objdtstart, objdtend)
                Case Is < 0, 0

                    startDt = (objstart.Replace("-", ""))
                    endDt = (objend.Replace("-", ""))

                Case Else

                    endDt = (objstart.Replace("-", ""))
                    startDt = (objend.Replace("-", ""))

            End Select

            Return True

        End If

        ' Other periods go through Util.myCDate; if it throws, the text is read as a bare year, so
        ' '2015' becomes 1 January 2015, and text that is neither lets the CInt exception escape.
        Dim d1 As DateTime
        Dim d2 As DateTime
        Try
            d1 = Util.myCDate(objstart)
        Catch ex As Exception
            d1 = New DateTime(CInt(objstart), 1, 1, 0, 0, 0)
        End Try
        Try
            d2 = Util.myCDate(objend)
        Catch ex As Exception
            d2 = New DateTime(CInt(objend), 1, 1, 0, 0, 0)
        End Try

        ' Equal dates keep document order; otherwise the earlier becomes the start, and the
        ' original strings, not the parsed dates, are returned.
        Select Case DateTime.Compare(d1, d2)
            Case Is < 0, 0
                startDt = (objstart)
                endDt = (objend)
            Case Else
                startDt = (objend)
                endDt = (objstart)
        End Select

        Return True

    End Function

End Class
