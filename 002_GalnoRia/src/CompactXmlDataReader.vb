' Reads series XML in which each series element carries its codes as attributes and each Obs child
' carries its period and value as attributes. ReadObject first calls ReadObjectAttributes to fill
' a Hashtable with the series codes, a description, start and end periods and last_update. It then
' maps each Obs period to its value. Both methods depend on GetTimeAndValueDimensions, which picks
' the Obs attribute names from the DSD reader and the first Obs in serieslist.
' ReadObjectAttributes also uses GetTimeRange for the period span, and both rewrite hyphenated
' quarter, month and half-year periods and B periods into one compact form.
Imports System.Data
Imports System.Xml.Linq
Public Class CompactXmlDataReader
    Inherits XmlDataReader
    Public Sub New(ByVal datapath As String, ByVal dsdFileList As Hashtable, ByVal dsdReader As XmlDsdReader)
        MyBase.New(datapath, dsdFileList, dsdReader)
    End Sub
    Public Sub New(ByVal dataDoc As XDocument, ByVal dsdReader As XmlDsdReader, ByVal dSourceKey As String)
        MyBase.New(dataDoc, dsdReader, dSourceKey)
    End Sub
    Public Sub New(ByVal dataFilePath As String, ByVal dsdReader As XmlDsdReader, ByVal dSourceKey As String)
        MyBase.New(dataFilePath, dsdReader, dSourceKey)
    End Sub
    Public Overrides Function ReadObject(ByVal seriesObj As XElement, ByRef seriesAttributeInfo As Hashtable, ByRef seriesObservationInfo As Dictionary(Of String, String), Optional ByVal seriesSuffixIdentifier As String = Nothing) As Boolean
        ' The attribute table is filled first so that a TIME_FORMAT series attribute, if present,
        ' is available below; a Hashtable lookup of a missing key gives Nothing, which skips the
        ' format conversion.
        ReadObjectAttributes(seriesObj, seriesAttributeInfo)
        Dim temp As String = seriesAttributeInfo("TIME_FORMAT")
        Dim observations As IEnumerable(Of XElement) = seriesObj.Descendants().Where(Function(ob) ob.Name.LocalName = "Obs")
        Dim timeattr As String = Nothing
        Dim valuedim As String = Nothing
        GetTimeAndValueDimensions(timeattr, valuedim)
        If timeattr Is Nothing Or valuedim Is Nothing Then
            Return False 'possibly no observations
        End If
        For Each obs As XElement In observations

            Dim value As String = obs.Attribute(valuedim)
            Dim ptd As String = obs.Attribute(timeattr)

            If Not temp Is Nothing And Not ptd Is Nothing Then
                Util.ConvertDateFormat(temp, ptd)
            End If


            ' Hyphens are dropped for quarterly, monthly and half-yearly periods, so "2020-Q1" is
            ' stored as "2020Q1".
            If ptd.Contains("-Q") Or ptd.Contains("-M") Or ptd.Contains("-S") Then
                ptd = ptd.Replace("-", "")
            End If

            ' B periods are renamed to S and lose their hyphen, so "2020-B1" becomes "2020S1", the
            ' same key as a half-year period.
            If ptd.Contains("B") Then
                ptd = ptd.Replace("B", "S")
                ptd = ptd.Replace("-", "")
            End If

            ' When two Obs share a period, the first value in document order is kept and later
            ' ones are ignored.
            If Not seriesObservationInfo.ContainsKey(ptd) Then
                seriesObservationInfo.Add(ptd, value)
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Hashtable.Add raises an exception on a key already present, so the table passed in must not
    ''' already hold the keys added here.
    ''' </summary>
    Public Overrides Sub ReadObjectAttributes(ByVal seriesObj As XElement, ByRef seriesAttributeInfo As Hashtable, Optional ByVal vbForKey As Boolean = False)
        Dim description As String = ""
        Dim strtdate As String = ""
        Dim enddate As String = ""

        Dim xmlAtts As IEnumerable(Of XAttribute) = seriesObj.Attributes()
        Dim freq_dim As String = ""
        If Not (dsdReader Is Nothing) Then
            freq_dim = dsdReader.GetFrequencyDimension()
        End If

        ' With no DSD reader, or an empty frequency name from it, attributes whose names start
        ' with FREQ are treated as the frequency.
        If (freq_dim.Length = 0) Then
            freq_dim = "FREQ"
        End If
        For Each attr In xmlAtts
            Dim name As String = attr.Name.ToString()
            If Not name.Equals("ID_INDICATOR") Then
                Dim id As String = attr.Value.ToString()
                Dim codeDesc As String = ""
                If Not (dsdReader Is Nothing) Then
                    codeDesc = dsdReader.GetCodeDesc(name, id)
                End If

                ' The frequency code is stored raw under "freq" and is left out of the
                ' description.
                If (name.ToString().StartsWith(freq_dim)) Then
                    seriesAttributeInfo.Add("freq", id)
                Else
                    ' The description joins code descriptions with " | ", falling back to the raw
                    ' code. For example, REF_AREA="US" described as "United States" and UNIT="X"
                    ' with no description give "United States | X". With vbForKey set, raw codes
                    ' are stored and the description stays empty.
                    If (Not vbForKey) Then
                        If (description.Length > 0) Then
                            description &= " | "
                        End If
                        If (codeDesc.Equals("")) Then
                            codeDesc = id
                        End If
                        description &= codeDesc
                    End If

                    If (Not vbForKey) Then
                        seriesAttributeInfo.Add(name, codeDesc)
                    Else
                        seriesAttributeInfo.Add(name, id)
                    End If
                End If
            End If
        Next
        ' A series attribute named "description" already in the table takes precedence over the
        ' built text.
        If (Not seriesAttributeInfo.ContainsKey("description")) Then
            seriesAttributeInfo.Add("description", description)
        End If

        ' If GetTimeRange finds no range, start and end are stored as empty strings.
        GetTimeRange(seriesObj, strtdate, enddate)
        Dim temp As String = seriesAttributeInfo("TIME_FORMAT")
        If Not temp Is Nothing And enddate.Length > 0 Then
            Util.ConvertDateFormat(temp, enddate)
        End If
        If Not temp Is Nothing And strtdate.Length > 0 Then
            Util.ConvertDateFormat(temp, strtdate)
        End If

        seriesAttributeInfo.Add("start", strtdate.ToString())
        seriesAttributeInfo.Add("end", enddate.ToString())
        ' Either spelling of LAST_UPDATE taken from the series attributes prevents the "Extracted"
        ' entry of header from being used.
        If (Not seriesAttributeInfo.ContainsKey("LAST_UPDATE") And Not seriesAttributeInfo.ContainsKey("last_update")) Then
            seriesAttributeInfo.Add("last_update", header("Extracted"))
        End If

    End Sub

    ''' <summary>
    ''' Returns True with startDt and endDt set, ordered so that start is not later than end. It
    ''' returns False and leaves both untouched when the Obs attribute names or the Obs elements are
    ''' missing.
    ''' </summary>
    Public Function GetTimeRange(ByRef seriesObj As XElement, ByRef startDt As String, ByRef endDt As String) As Boolean
        Dim timeattr As String = Nothing
        Dim valuedim As String = Nothing
        GetTimeAndValueDimensions(timeattr, valuedim)
        If timeattr Is Nothing Or valuedim Is Nothing Then
            Return False 'possibly no observations
        End If

        Dim observations As IEnumerable(Of XElement) = seriesObj.Descendants().Where(Function(ob) ob.Name.LocalName = "Obs")
        ' Takes the first and last Obs in document order, not the earliest and latest. With no
        ' Obs, no range is set and False is returned.
        If Not observations.Any() Then
            Return False
        End If
        Dim firstObs As XElement = observations.ElementAt(0)
        ' Count and ElementAt each enumerate the Descendants query again.
        Dim lastObs As XElement = observations.ElementAt(observations.Count - 1)

        Dim str As String = firstObs.Attribute(timeattr)
        Dim ed As String = lastObs.Attribute(timeattr)

        If str.Contains("B") Or ed.Contains("B") Then
            str = str.Replace("B", "S")
            ed = ed.Replace("B", "S")
        End If
        Dim strtDate As Date
        Dim endDate As Date
        ' For period forms only the year before the first hyphen is compared. For example,
        ' "2020-Q3" and "2019-Q4" give years 2020 and 2019, so they are swapped to start "2019Q4"
        ' and end "2020Q3". Within one year, document order is kept.
        If str.Contains("-Q") Or str.Contains("-M") Or str.Contains("-S") Or ed.Contains("-Q") Or ed.Contains("-M") Or ed.Contains("-S") Then
            Dim str_mo As String() = str.Split("-")
            Dim ed_mo As String() = ed.Split("-")
            Dim text1 As New DateTime(CInt(str_mo(0)), 1, 1, 0, 0, 0)
            Dim text2 As New DateTime(CInt(ed_mo(0)), 1, 1, 0, 0, 0)
            If text1 < text2 Or text1 = text2 Then
                startDt = str.Replace("-", "")
                endDt = ed.Replace("-", "")
            Else
                endDt = str.Replace("-", "")
                startDt = ed.Replace("-", "")
            End If
            Return True
        Else
            Try
                strtDate = Util.myCDate(str)
            Catch ex As Exception
                ' When Util.myCDate throws, the string is taken as a year number, so "2015"
                ' becomes 1 January 2015.
                strtDate = New DateTime(str, 1, 1, 0, 0, 0)
            End Try
            Try
                endDate = Util.myCDate(ed)
            Catch ex As Exception
                endDate = New DateTime(ed, 1, 1, 0, 0, 0)
            End Try
            Dim comparison As Integer = DateTime.Compare(strtDate, endDate)
            ' Equal dates keep document order; otherwise the earlier one becomes the start.
            If comparison < 0 Or comparison = 0 Then
                startDt = str
                endDt = ed
            Else
                startDt = ed
                endDt = str
            End If
            Return True
        End If
    End Function

    Public Sub GetTimeAndValueDimensions(ByRef timeDimension As String, ByRef valueDimension As String)
        ' Without a DSD reader both names stay empty, so only TIME or VALUE attribute names on the
        ' Obs can set the outputs.
        Dim timeDim As String = ""
        Dim valueDim As String = ""
        If (dsdReader IsNot Nothing) Then
            timeDim = dsdReader.GetTimeDimension()
            valueDim = dsdReader.GetPrimaryMeasure()
        End If
        ' Attribute names come from the first Obs found in any series in serieslist and are reused
        ' for every series. The DSD names are the defaults, and a name containing TIME or VALUE
        ' replaces them only when the Obs do not carry the DSD name.
        Dim firstObs As XElement = Nothing
        For Each ser As XElement In serieslist
            firstObs = ser.Descendants().Where(Function(ob) ob.Name.LocalName = "Obs").FirstOrDefault()
            If firstObs IsNot Nothing Then
                Exit For
            End If
        Next
        ' When no series has any Obs, the ByRef outputs are left as the caller passed them;
        ' ReadObject and GetTimeRange pass Nothing and then return False.
        If firstObs Is Nothing Then
            Return
        End If
        Dim attributes As IEnumerable(Of XAttribute) = firstObs.Attributes()
        If (timeDim.Length > 0) Then
            timeDimension = timeDim
        End If
        If (valueDim.Length > 0) Then
            valueDimension = valueDim
        End If
        For Each att As XAttribute In attributes
            Dim attname As String = att.Name.ToString()
            If attname.Contains("TIME") And attname.Equals(timeDim) Then
                timeDimension = timeDim
            ElseIf attname.Contains("TIME") AndAlso attributes.All(Function(a) a.Name.ToString() <> timeDim) Then
                timeDimension = attname
            End If
            If attname.Contains("VALUE") And attname.Equals(valueDim) Then
                valueDimension = valueDim
            ElseIf attname.Contains("VALUE") AndAlso attributes.All(Function(a) a.Name.ToString() <> valueDim) Then
                valueDimension = attname
            End If
        Next

    End Sub
End Class
