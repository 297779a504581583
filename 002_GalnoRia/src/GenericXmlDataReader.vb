' Turns one series element of an XML data document into two maps. ReadObjectAttributes fills a
' Hashtable with the series' concept values, a joined description, the frequency, the start and
' end, and the last update. ReadObject calls it and then fills a dictionary that maps each Obs
' descendant's time to its value. GetTimeRange supplies the start and end from the first and last
' Obs, ordered so the start is not later than the end. Dates are normalised the same way in each
' place: "B" becomes "S", and dashes are dropped from quarterly, monthly and half-year forms. The
' constructors only forward to XmlDataReader; dsdReader, when present, supplies the frequency
' dimension name and the code descriptions.
Imports System.Xml.Linq
Public Class GenericXmlDataReader
    Inherits XmlDataReader


    Public Sub New(datapath As String, dsdFileList As Collections.Hashtable, dsdReader As XmlDsdReader)
        MyBase.New(datapath, dsdFileList, dsdReader)
    End Sub

    Public Sub New(dataDoc As XDocument, dsdReader As XmlDsdReader, dSourceKey As String)
        MyBase.New(dataDoc, dsdReader, dSourceKey)
    End Sub

    Public Sub New(dataFilePath As String, dsdReader As XmlDsdReader, dSourceKey As String)
        MyBase.New(dataFilePath, dsdReader, dSourceKey)
    End Sub

    ''' <summary>
    ''' The attribute table should arrive without the keys that ReadObjectAttributes adds, because
    ''' it uses Hashtable.Add and a duplicate key throws. Returns True whenever it completes.
    ''' </summary>
    Public Overrides Function ReadObject(seriesObj As XElement, ByRef seriesAttributeInfo As Hashtable, ByRef seriesObservationInfo As Generic.Dictionary(Of String, String), Optional seriesSuffixIdentifier As String = Nothing) As Boolean
        Dim timeformat As String
        Dim keycnt As Integer

        ReadObjectAttributes(seriesObj, seriesAttributeInfo)
        ' Read after the attributes are filled, so this is Nothing unless some Value element has
        ' the concept TIME_FORMAT. When it is Nothing, dates are left as written.
        timeformat = seriesAttributeInfo.Item("TIME_FORMAT")

        ' now, get all the observations
        Dim ds1 = From ob In seriesObj.Descendants
                  Where ob.Name.LocalName = "Obs"

        keycnt = 0
        For Each row In ds1
            Dim theDate As String
            Dim theValue As String

            ' The first child of each Obs is the time and the second carries the value attribute.
            ' When the time text is empty, the value comes from the first child's value attribute
            ' and the running count becomes the key, so the third such Obs is keyed "2".
            theDate = row.Elements.ElementAt(0).Value
            If (Not timeformat Is Nothing) And (Not theDate Is Nothing) Then
                Util.ConvertDateFormat(timeformat, theDate)
            End If
            theValue = ""

            If theDate.Length = 0 Then
                theValue = row.Elements.ElementAt(0).Attribute("value")
                theDate = keycnt
            Else
                theValue = row.Elements.ElementAt(1).Attribute("value")
            End If
            ' non-recognized annual dates e.g. 1868B
            If theDate.Contains("B") Then
                theDate = theDate.Replace("B", "S")
                theDate = theDate.Replace("-", "")
            End If
            ' For example, "2001-Q3" becomes "2001Q3" and "2001-M07" becomes "2001M07". Full dates
            ' such as "2001-01-15" match none of these and keep their dashes.
            If theDate.Contains("-Q") Or theDate.Contains("-M") Or theDate.Contains("-S") Then
                theDate = theDate.Replace("-", "")
            End If
            ' When two Obs share a date, the first value is kept.
            If Not seriesObservationInfo.ContainsKey(theDate) Then
                seriesObservationInfo.Add(theDate, theValue)
            End If
            keycnt += 1
        Next
        Return True
    End Function

    ''' <summary>
    ''' With vbForKey False, codes are replaced by dsdReader descriptions where available and joined
    ''' into "description", and the frequency is stored as "freq". With vbForKey True, raw codes are
    ''' stored under their concept ids, including the frequency, and "description" ends up empty.
    ''' </summary>
    Public Overrides Sub ReadObjectAttributes(seriesObj As XElement, ByRef seriesAttributeInfo As Hashtable, Optional vbForKey As Boolean = False)
        Dim desc As String
        Dim start_dt As String
        Dim end_dt As String
        Dim timeformat As String
        Dim frequencyDim As String

        desc = "" : start_dt = "" : end_dt = ""
        frequencyDim = ""
        If (dsdReader IsNot Nothing) Then
            frequencyDim = dsdReader.GetFrequencyDimension
        End If
        ' Falls back to "FREQ" when there is no dsdReader or it returns an empty name.
        If frequencyDim.Length = 0 Then
            frequencyDim = "FREQ"
        End If

        ' store the series related attributes
        Dim y As XElement
        ' Every non-Obs child element is searched for Value descendants carrying concept and value
        ' attributes.
        For Each y In seriesObj.Elements
            If Not y.Name.LocalName.ToString.Equals("Obs") Then
                ' read other attributes
                Dim ds = From ob In y.Descendants
                          Where ob.Name.LocalName = "Value"

                For Each row In ds
                    Dim dimid, dimvalue, dimdesc As String

                    dimid = row.Attribute("concept")
                    dimvalue = row.Attribute("value")
                    dimdesc = ""
                    If (dsdReader IsNot Nothing) Then
                        dimdesc = dsdReader.GetCodeDesc(dimid, dimvalue)
                    End If

                    ' This is a prefix match, so any concept id beginning with the frequency name,
                    ' such as "FREQUENCY" for "FREQ", is treated as the frequency.
                    If dimid.ToString.StartsWith(frequencyDim) Then
                        If vbForKey Then
                            seriesAttributeInfo.Add(dimid, dimvalue)
                        Else
                            seriesAttributeInfo.Add("freq", dimvalue)
                        End If
                    Else
                        If Not vbForKey Then
                            ' Descriptions are joined in document order: "Canada" then "Exports"
                            ' gives "Canada | Exports". The frequency concept is never part of the
                            ' description.
                            If desc.Length > 0 Then
                                desc &= " | "
                            End If
                            ' A code with no description contributes its raw code instead.
                            If dimdesc.Equals("") Then
                                dimdesc = dimvalue
                            End If
                            desc &= dimdesc
                        End If

                        ' A concept id that appears twice among the Value elements makes Add
                        ' throw.
                        If Not vbForKey Then
                            seriesAttributeInfo.Add(dimid, dimdesc)
                        Else
                            seriesAttributeInfo.Add(dimid, dimvalue)
                        End If
                    End If
                Next


            End If
        Next

        ' These defaults only fill gaps. In key mode the frequency is stored under its concept id,
        ' so "freq" is set to "u" unless the caller's table already has it.
        If Not seriesAttributeInfo.ContainsKey("description") Then
            seriesAttributeInfo.Add("description", desc)
        End If
        If Not seriesAttributeInfo.ContainsKey("freq") Then
            seriesAttributeInfo.Add("freq", "u")
        End If

        ' Leaves both values empty when the series has no Obs.
        GetTimeRange(seriesObj, start_dt, end_dt)

        timeformat = seriesAttributeInfo.Item("TIME_FORMAT")
        ' Uses the same Util.ConvertDateFormat call that ReadObject applies to each observation
        ' date.
        If Not timeformat Is Nothing And end_dt.Length > 0 Then
            Util.ConvertDateFormat(timeformat, end_dt)
        End If
        If Not timeformat Is Nothing And start_dt.Length > 0 Then
            Util.ConvertDateFormat(timeformat, start_dt)
        End If

        seriesAttributeInfo.Add("start", start_dt.ToString)
        seriesAttributeInfo.Add("end", end_dt.ToString)
        ' The header's "Extracted" entry is used as the last update only when neither spelling of
        ' the key is present.
        If Not seriesAttributeInfo.ContainsKey("LAST_UPDATE") And Not seriesAttributeInfo.ContainsKey("last_update") Then
            seriesAttributeInfo.Add("last_update", Me.header("Extracted"))
        End If
    End Sub

    ''' <summary>
    ''' Uses only the first child of the first and last Obs, in document order, and returns them
    ''' ordered so the start is not after the end. Returns False, leaving both outputs untouched,
    ''' when there is no Obs.
    ''' </summary>
    Function GetTimeRange(ByRef seriesObj As XElement, ByRef startDt As String, ByRef endDt As String) As Boolean
        Dim startObs As XElement
        Dim EndObs As XElement
        Dim aDate As DateTime, eDate As DateTime
        Dim start_dt As String, end_dt As String

        ' get all the observations
        Dim ds1 = From ob In seriesObj.Descendants
                  Where ob.Name.LocalName = "Obs"
        If Not ds1.Any() Then Return False

        startObs = ds1.ElementAt(0).Elements.ElementAt(0)
        EndObs = ds1.ElementAt(ds1.Count - 1).Elements.ElementAt(0)

        start_dt = startObs.Value
        end_dt = EndObs.Value
        ' non-recognized annual dates e.g. 1868B
        If start_dt.Contains("B") Or end_dt.Contains("B") Then
            start_dt = start_dt.Replace("B", "S")
            end_dt = end_dt.Replace("B", "S")
        End If
        ' Empty times give a count range, e.g. 40 Obs give "0" to "39".
        If start_dt.Length = 0 Then
            startDt = 0
            endDt = ds1.Count - 1
            Return True
        End If

        ' Periodic forms are ordered by their year alone, so "2005-Q1" and "2003-Q4" come out as
        ' start "2003Q4" and end "2005Q1". When both share a year, document order is kept.
        If start_dt.Contains("-Q") Or start_dt.Contains("-M") Or end_dt.Contains("-Q") Or end_dt.Contains("-M") Or end_dt.Contains("-S") Then
            Dim startParts As String() = start_dt.Split("-")
            Dim EndParts As String() = end_dt.Split("-")
            ' The year text is converted to Integer implicitly, so a non-numeric year throws.
            Dim sDate As DateTime = New DateTime(startParts(0), 1, 1)
            Dim eDate2 As DateTime = New DateTime(EndParts(0), 1, 1)
            Dim cp As Integer = DateTime.Compare(sDate, eDate2)
            If cp < 0 Or cp = 0 Then
                startDt = start_dt.Replace("-", "")
                endDt = end_dt.Replace("-", "")
            Else
                endDt = start_dt.Replace("-", "")
                startDt = end_dt.Replace("-", "")
            End If
            Return True
        Else
            ' Other forms are parsed by Util.myCDate. If that throws, the text is taken as a bare
            ' year, so "1999" compares as the first day of 1999. These values are used only for
            ' the comparison; the outputs are the original strings.
            Try
                aDate = Util.myCDate(start_dt)
            Catch exp As Exception
                aDate = New DateTime(start_dt, 1, 1)
            End Try
            Try
                eDate = Util.myCDate(end_dt)
            Catch exp As Exception
                eDate = New DateTime(end_dt, 1, 1)
            End Try

            Dim d As Integer = DateTime.Compare(aDate, eDate)
            If d < 0 Or d = 0 Then
                startDt = start_dt
                endDt = end_dt
            Else
                startDt = end_dt
                endDt = start_dt
            End If
            Return True
        End If

    End Function


End Class
