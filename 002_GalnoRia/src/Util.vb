' Shared helpers for reading SDMX data: they scan a folder of XML files and classify each by its
' root element and message namespace version, convert objects, attributes and XML nodes to
' strings, numbers and dates without throwing on null, and decode SDMX period codes into dates.
' They also parse dotted "key=value" search expressions into hashtables and match series against
' them, and flatten tables into arrays. CreateAttrHTFromSearchExpression builds the table that
' MatchSearchHT checks series dimensions against. LoadSdmxFiles returns a table of every readable
' file and, as a side effect, fills the caller's structure-file table.
Imports System.IO
Imports System.Xml

Public Class Util

    ''' <summary>
    ''' Holds the root element name and the detected SDMX version ("2.0", "2.1" or "") of one
    ''' scanned file; LoadSdmxFiles stores one as the value for each file path.
    ''' </summary>
    Public Class fileInfo
        Public fType, fVersion As String
    End Class

    Public Enum TextType
        Auto
        Text
        HTML
    End Enum

    ''' <summary>
    ''' The member names are SDMX duration codes, and ConvertDateFormat compares a frequency string
    ''' against their ToString names, such as "P1M".
    ''' </summary>
    Public Enum SDMX_TimeFormat
        P1D 'Daily
        P7D 'Weekly
        P1M 'Monthly
        P3M 'Quarterly
        P6M 'Semi-annual
        P1Y 'Annual
        PT1M 'Minutely
    End Enum
    Public Shared CategoryBrowserIsClosing As Boolean = False

    ''' <summary>
    ''' Only *.xml files directly in sdmxPath are scanned, not subfolders. Each file is read only as
    ''' far as its root element, and both tables are keyed by full path. Hashtable.Add throws if
    ''' dsdFilesList already holds one of the scanned paths.
    ''' </summary>
    Public Shared Function LoadSdmxFiles(ByVal sdmxPath As String, ByRef dsdFilesList As Hashtable) As Hashtable

        Const SDMX_v20_Namespace As String = "http://www.SDMX.org/resources/SDMXML/schemas/v2_0/message"
        Const SDMX_v21_Namespace As String = "http://www.SDMX.org/resources/SDMXML/schemas/v2_1/message"
        ' the test sdmx files are located in another folder within the sdmx folder.
        Dim possibleFiles = Directory.GetFiles(sdmxPath, "*.xml")
        Dim fName As String
        Dim xmlReader As XmlReader
        Dim sdmxFilesHT As New Hashtable 'need to load the xml head here and put into a one level list

        For Each fName In possibleFiles
            Console.WriteLine(fName)
            Try
                xmlReader = XmlReader.Create(fName)
                ' A new reader is in the Initial state, and the first Read may stop on the XML
                ' declaration, a comment or whitespace, so the loop keeps reading until the root
                ' element is reached.
                If xmlReader.ReadState = ReadState.Initial Then
                    xmlReader.Read()
                End If
                If Not xmlReader.NodeType = XmlNodeType.Element Then
                    While xmlReader.Read()
                        If xmlReader.NodeType = XmlNodeType.Element Then
                            Exit While
                        End If
                    End While
                End If

            Catch ex As Exception
                ' A file that cannot be opened or parsed is closed and skipped, so it appears in
                ' neither table.
                If xmlReader IsNot Nothing Then
                    xmlReader.Close()
                End If
                Continue For
            End Try

            Dim namespace_ As String = xmlReader.NamespaceURI
            Dim sdmxVersion As String = ""
            ' The namespace is compared ignoring case; any other namespace leaves the version as
            ' "", and the file is still recorded.
            If String.Compare(namespace_, SDMX_v20_Namespace, True) = 0 Then
                sdmxVersion = "2.0"
            ElseIf String.Compare(namespace_, SDMX_v21_Namespace, True) = 0 Then
                sdmxVersion = "2.1"
            End If

            Dim elementName As String
            Dim fInfo As fileInfo

            'Identify the structure xml
            elementName = xmlReader.Name
            ' Unprefixed "Structure" matches, and so does any prefixed name containing
            ' ":Structure" without "Data". For example, "message:Structure" is a structure file,
            ' while "message:StructureSpecificData" is not.
            If elementName.Equals("Structure") Or (elementName.Contains(":Structure") AndAlso Not (elementName.Contains("Data"))) Then
                dsdFilesList.Add(fName, sdmxVersion)
            End If
            If elementName.Equals("message:MessageGroup") Then
                namespace_ = xmlReader.NamespaceURI
            End If
            xmlReader.Close()

            ' Every file that reached a root element is recorded whatever its type, so callers
            ' filter on fType.
            fInfo = New fileInfo()
            fInfo.fType = elementName
            fInfo.fVersion = sdmxVersion
            sdmxFilesHT.Add(fName, fInfo)
        Next
        Return sdmxFilesHT
    End Function

    ''' <summary>
    ''' A missing attribute yields "" instead of an exception, so optional attributes can be read
    ''' directly.
    ''' </summary>
    Public Shared Function myCAttStr(ByRef rXAtt As XAttribute) As String
        If rXAtt Is Nothing Then
            Return ""
        End If
        Return myCStr(rXAtt.Value)
    End Function

    ''' <summary>
    ''' Nothing, DBNull and any value that CStr cannot convert all give "".
    ''' </summary>
    Public Shared Function myCStr(ByRef rObj As Object) As String
        If rObj Is Nothing Then
            Return ""
        End If
        If rObj Is DBNull.Value Then
            Return ""
        End If

        Try
            Return CStr(rObj)
        Catch ex As Exception
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Same rules as myCStr, but the argument is taken by value.
    ''' </summary>
    Public Shared Function myVStr(ByVal rObj As Object) As String
        If rObj Is Nothing Then
            Return ""
        End If
        If rObj Is DBNull.Value Then
            Return ""
        End If
        Try
            Return CStr(rObj)
        Catch ex As Exception
            Return ""
        End Try
    End Function


    ''' <summary>
    ''' Nothing, DBNull, non-numeric and out-of-range values give 0. CInt rounds fractions with
    ''' halves going to the even integer, so 2.5 gives 2 and 3.5 gives 4.
    ''' </summary>
    Public Shared Function myCInt(ByRef rObj As Object) As Integer
        If rObj Is Nothing Then
            Return 0
        End If
        If rObj Is DBNull.Value Then
            Return 0
        End If
        Try
            Return CInt(rObj)
        Catch ex As Exception
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' The value is turned into a string and parsed with the invariant culture, so "." is always
    ''' the decimal separator. "1.5E3" gives 1500, while "1,234" fails the Float style and gives 0.
    ''' </summary>
    Public Shared Function myCDbl(ByRef rObj As Object) As Double
        If rObj Is Nothing Then
            Return 0
        End If
        If rObj Is DBNull.Value Then
            Return 0
        End If
        Try
            Dim f As String = CStr(rObj)
            Return Double.Parse(f, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture)
        Catch ex As Exception
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' A four-digit numeric string is read as a year, so "2010" gives midnight on 1 January 2010.
    ''' Anything else goes to Date.Parse, which throws on text it cannot parse.
    ''' </summary>
    Public Shared Function myCDate(ByRef rObj) As Date
        If rObj.Length = 4 AndAlso IsNumeric(rObj) Then
            Return New Date(CInt(rObj), 1, 1, 0, 0, 0)
        Else
            Return Date.Parse(rObj)
        End If
    End Function

    ''' <summary>
    ''' The year is taken from the text before the first "-", and the letters Q, B, S and M are
    ''' tested in that order. The result is the first day of the period's first month: "2010-Q3"
    ''' gives 1 July 2010, "2010-B2" gives 1 March, "2010-S2" gives 1 July, and "2010-M05" gives 1
    ''' May. A code with none of these letters, or any failure, gives the default Date.
    ''' </summary>
    Public Shared Function FrequencyDateToDate(ByVal periodicalDate As String) As Date
        'Decodes and calculate an SDMX coded time period into a Date object

        Dim splitedDate() = periodicalDate.Split("-")
        Dim d As Date
        Dim month As Integer
        Try
            ' The period number is everything after the letter, so "2010-Q3" gives 3, and month =
            ' 3 * 3 - 2 = 7.
            If periodicalDate.Contains("Q") Then
                Dim q = CInt(CType(periodicalDate.Substring(periodicalDate.IndexOf("Q") + 1), Integer))
                month = q * 3 - 2 ' if q = 1 -> 3 - 2 = 1, if q = 2 -> 6 - 2 = 4, if q = 3 -> 9 - 2 = 7, if q = 4 -> 12 - 2 = 10
                d = New Date(splitedDate(0), month, 1)
            ElseIf periodicalDate.Contains("B") Then
                Dim q = CInt(periodicalDate.Substring(periodicalDate.IndexOf("B") + 1))
                month = q * 2 - 1 ' if q = 1 -> 2 - 1 = 1, if q = 2 -> 4 - 1 = 3, if q = 3 -> 6 - 1 = 5, if q = 4 -> 8 - 1 = 7, if q = 5 -> 10 - 1 = 9
                d = New Date(splitedDate(0), month, 1)
            ElseIf periodicalDate.Contains("S") Then
                'Semi-annual
                Dim q = CInt(periodicalDate.Substring(periodicalDate.IndexOf("S") + 1))
                month = q * 6 - 5 ' if q = 1 -> 6 - 5 = 1, if q = 2 -> 12 - 5 = 7
                d = New Date(splitedDate(0), month, 1)
            ElseIf periodicalDate.Contains("M") Then
                'Monthly
                month = CInt(periodicalDate.Substring(periodicalDate.IndexOf("M") + 1))
                d = New Date(splitedDate(0), month, 1)
            Else
                'Cannot decode period
                d = New Date()
            End If
            Return d
        Catch ex As Exception
            Return New Date()
        End Try
    End Function

    Public Shared Sub ShowError(ByVal vsLabel As String, ByVal vsDetails As String, Optional ByVal vsTitle As String = "Error", Optional ByVal veDetailType As TextType = TextType.Auto)
        If veDetailType = TextType.Auto Then
            If InStr(LCase(vsDetails), "<html") > 0 Then
            End If
        End If
    End Sub

    ''' <summary>
    ''' All descendants, not only children, whose local name equals vsNameNode are searched,
    ''' ignoring namespaces. The first one with a "lang" attribute (xml:lang included) equal to
    ''' vsLanguage, ignoring case, wins. Otherwise the first match in document order is used, and
    ''' otherwise vsDefaultName is returned; a Nothing parent returns "" instead of the default.
    ''' </summary>
    Public Shared Function GetSubName(ByRef rParent As XElement, ByVal vsDefaultName As String, Optional ByVal vsLanguage As String = "en", Optional vsNameNode As String = "Name") As String
        If rParent Is Nothing Then
            Return ""
        End If

        ' The query is deferred, so it is evaluated again by the loop, by Count and by the index.
        ' XElement.Value concatenates the text of the node and all its descendants.
        Dim nameNodes = From name As XElement In rParent.Descendants() Where name.Name.LocalName = vsNameNode

        Dim vNode As XElement
        Dim vAtt As XAttribute

        'If language is found, it is returned
        If vsLanguage > "" Then
            For Each vNode In nameNodes
                For Each vAtt In vNode.Attributes
                    If vAtt.Name.LocalName = "lang" AndAlso LCase(vAtt.Value) = LCase(vsLanguage) Then
                        Return myCStr(vNode.Value)
                    End If
                Next vAtt
            Next vNode
        End If

        'Else the first node value is returned
        If nameNodes.Count > 0 Then
            Return myCStr(nameNodes(0).Value)
        End If

        'Or not found
        Return vsDefaultName
    End Function

    ''' <summary>
    ''' A node matches on its full XName (a string such as "{namespace}local" converts implicitly)
    ''' or on its local name alone. The first match in document order is returned, or Nothing if
    ''' there is none; a Nothing parent throws from Descendants.
    ''' </summary>
    Public Shared Function FindFirstNode(ByRef rParent As XElement, ByVal vsNodeName As String) As XElement
        'Returns the first found node only

        Dim nameNodes = From name As XElement In rParent.Descendants() Where name.Name = vsNodeName OrElse name.Name.LocalName = vsNodeName

        'Else the first node value is returned
        If nameNodes.Count > 0 Then
            For Each rNode In nameNodes
                Return rNode
            Next
        End If

        'Or not found
        Return Nothing
    End Function

    ''' <summary>
    ''' For example, "M1__FREQ=A.REF_AREA=FRA" loses "M1__", splits into "FREQ=A" and
    ''' "REF_AREA=FRA", and yields freq=A and REF_AREA=FRA. Pieces without "=" or containing "*" are
    ''' dropped. In "a=b=c" only "b" is kept as the value, and a repeated key throws from Add.
    ''' </summary>
    Public Shared Function CreateAttrHTFromSearchExpression(ByVal searchExpression As String) As Hashtable
        'This function works when it has more than one wild card

        Dim retHT As New Hashtable
        If String.IsNullOrEmpty(searchExpression) Then
            Return retHT
        End If

        ' The prefix up to the first "__" is removed only when "__" comes before the first "." or
        ' there is no "."; a "__" at position 0 is kept.
        If searchExpression.Contains("__") Then
            Dim dotOrder = searchExpression.IndexOf(".")
            Dim modelOrder = searchExpression.IndexOf("__")
            If (modelOrder > 0) Then
                If ((dotOrder <> -1) And modelOrder < dotOrder) OrElse dotOrder = -1 Then
                    searchExpression = searchExpression.Substring(modelOrder + 2)
                End If
            End If
        End If

        Dim searchAttr() = Split(searchExpression, ".")
        If searchAttr.Length > 1 Then
            For Each attr In searchAttr
                Dim attr1() = Split(attr, "=")
                If attr1.Length > 1 Then
                    Dim key = attr1(0)
                    Dim value = attr1(1)
                    If Not key.Contains("*") And Not value.Contains("*") Then
                        'Any frequency key is stored as "freq" (needed for reading the OECD SDMX)
                        If key.ToLower().Contains("freq") And retHT.ContainsKey("freq") = False Then
                            retHT.Add("freq", value)
                        Else
                            retHT.Add(key, value)
                        End If
                    End If

                ElseIf attr1.Length > 0 Then
                    'This would never happen
                End If
            Next

        Else
            ' A single "key=value" without dots is stored under its own key, with no renaming of
            ' frequency keys.
            Dim attr1() = Split(searchExpression, "=")
            If attr1.Length > 1 Then
                Dim key = attr1(0)
                Dim value = attr1(1)
                If Not key.Contains("*") And Not value.Contains("*") Then
                    retHT.Add(key, value)
                End If
            End If
        End If

        'CategoryID.CategoryID.TimeSeriesKey=GDP__CPI.DF_COF.DO_UNI400__YA_K20

        Return retHT
    End Function

    ''' <summary>
    ''' Returns False at the first searched key the series lacks or whose value is not listed. Both
    ''' values go through ToString, so non-string values are compared by their text.
    ''' </summary>
    Public Shared Function MatchSearchHT(ByRef seriesDims As Hashtable, ByRef searchDims As Hashtable) As Boolean

        'If it returns false, unable to match.
        For Each search As DictionaryEntry In searchDims
            Dim seriesValue = seriesDims(search.Key)
            ' Keys are looked up case-sensitively, while values are compared ignoring case; a
            ' searched value may list alternatives ("FRA+DEU" or "FRA,DEU", as sent in the key). A
            ' search table with no entries matches every series.
            If seriesValue Is Nothing OrElse Not search.Value.ToString.ToUpper.Split("+"c, ","c).Contains(seriesValue.ToString.ToUpper) Then
                Return False
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' With "*", VB Like is applied to both strings uppercased, so "?", "#" and "[" also act as
    ''' pattern characters. Otherwise the name matches if it equals the expression, or occurs inside
    ''' it, ignoring case: "GDP" matches "gdp.a".
    ''' </summary>
    Public Shared Function MatchSearchExpression(ByVal name As String, ByVal searchExpression As String) As Boolean
        'Tests the name against the searchExpression (* wildcard allowed)

        Dim retVal As Boolean = False

        If InStr(searchExpression, "*") > 0 Then
            retVal = name.ToUpper Like searchExpression.ToUpper
        ElseIf name.Equals(searchExpression, StringComparison.InvariantCultureIgnoreCase) OrElse searchExpression.ToLower.Contains(name.ToLower) Then
            retVal = True
        ElseIf name.Length > 255 Then
            ' e.g. PLIM.NSA.MANEMP+PRVTLEHM+DMNFMANEMP+JOLTSM.M.AUS+AUT+BEL+BGR+BRA+CAN+CHE+CHL+CHN+COL+CYP+CZE+DEU+DNK+ESP+EST+FIN+FRA+GBR+GRC+IND+IRL+ISR+ITA+JPN+KOR+LTU+LUX+LVA+MEX+NLD+NOR+NZL+POL+PRT+RUS+SVK+SVN+SWE+TUR+USA+ZAF.Q 
            ' e.g. .....M.AUS+AUT+BEL+BGR+BRA+CAN+CHE+CHL+CHN+COL+CYP+CZE+DEU+DNK+ESP+EST+FIN+FRA+GBR+GRC+IND+IRL+ISR+ITA+JPN+KOR+LTU+LUX+LVA+MEX+NLD+NOR+NZL+POL+PRT+RUS+SVK+SVN+SWE+TUR+USA+ZAF.Q
            Dim lastPos = searchExpression.LastIndexOf(".")
            ' For names over 255 characters, the last "."-segment of the expression is removed and
            ' the rest is searched in the name with case-sensitive Contains, so "X.Y.Q" becomes
            ' "X.Y".
            If lastPos > 0 Then
                searchExpression = searchExpression.Substring(0, lastPos)
                If name.Contains(searchExpression) Then
                    retVal = True
                End If
            End If
        End If
        Return retVal
    End Function

    ''' <summary>
    ''' Returns True only when the key is newly added, and False when it is already present or when
    ''' the table throws, such as on a Nothing key.
    ''' </summary>
    Public Shared Function TryAdd(ByRef hashTable As Hashtable, key As Object, value As Object)
        Try
            If Not hashTable.ContainsKey(key) Then
                hashTable.Add(key, value)
                Return True
            End If
        Catch ex As Exception
            Return False
        End Try
        Return False
    End Function


    ''' <summary>
    ''' Builds an n-by-2 array in which row i holds a key in column 0 and its value in column 1, in
    ''' the hashtable's enumeration order. An empty table gives an array with zero rows.
    ''' </summary>
    Public Shared Sub ConvertHT_2_ObjectArray(ByRef attr As Object, ByVal seriesAttributeInfo As Hashtable)

        Dim ic As Integer = seriesAttributeInfo.Count
        Dim i As Integer = 0

        ' Turn the hashtable into a 2-dim array object

        attr = New Object(ic - 1, 1) {}
        For Each sa As DictionaryEntry In seriesAttributeInfo
            attr(i, 0) = sa.Key
            attr(i, 1) = sa.Value

            i = i + 1
        Next

    End Sub

    ''' <summary>
    ''' Fills two parallel arrays that share an index: ids(i) is a key and vals(i) its value.
    ''' Numeric-looking values become Doubles through myCDbl, and the rest stay strings.
    ''' </summary>
    Public Shared Sub ConvertHT_2_ObjectArray(ByRef seriesObservationInfo As Generic.Dictionary(Of String, String), ByRef vals As Object, ByRef ids As Object)
        Dim i As Integer = 0
        Dim ic As Integer = seriesObservationInfo.Count

        ' Turn the dictionary into two array objects

        ids = New Object(ic - 1) {}
        vals = New Object(ic - 1) {}
        For Each item In seriesObservationInfo
            ids(i) = item.Key
            If IsNumeric(item.Value) Then
                vals(i) = myCDbl(item.Value)
            Else
                vals(i) = item.Value
            End If

            i = i + 1
        Next

    End Sub
    ''' <summary>
    ''' Either the SDMX code or the English name selects the rule, compared case-sensitively.
    ''' Monthly "2010-05" becomes "2010M05", and quarterly "2010-Q1" becomes "2010Q1". Semi-annual
    ''' and weekly values just lose their hyphens. Annual, daily, minutely and unknown frequencies
    ''' leave the value unchanged.
    ''' </summary>
    Public Shared Sub ConvertDateFormat(ByVal dtFormat As String, ByRef dtValue As String)
        If dtFormat.Equals(SDMX_TimeFormat.P1M.ToString()) Or dtFormat.Equals("Monthly") Then
            dtValue = dtValue.Replace("-", "M")
        ElseIf dtFormat.Equals(SDMX_TimeFormat.P1Y.ToString()) Or dtFormat.Equals("Annual") Then
            dtValue = dtValue
        ElseIf dtFormat.Equals(SDMX_TimeFormat.P3M.ToString()) Or dtFormat.Equals("Quarterly") Then
            dtValue = dtValue.Replace("-", "")
        ElseIf dtFormat.Equals(SDMX_TimeFormat.P6M.ToString()) Or dtFormat.Equals("Semi-annual") Then
            dtValue = dtValue.Replace("-", "")
        ElseIf dtFormat.Equals(SDMX_TimeFormat.P7D.ToString()) Or dtFormat.Equals("Weekly") Then
            dtValue = dtValue.Replace("-", "")
        ElseIf dtFormat.Equals(SDMX_TimeFormat.P1D.ToString()) Or dtFormat.Equals("Daily") Then
            dtValue = dtValue
        ElseIf dtFormat.Equals(SDMX_TimeFormat.PT1M.ToString()) Or dtFormat.Equals("Minutely") Then
            dtValue = dtValue
        End If

    End Sub


    ''' <summary>
    ''' The exact XName is tried first, so a "{namespace}name" string works. Then, if searchLocal is
    ''' set, the first attribute whose local name matches in any namespace is used; "" is returned
    ''' when nothing matches.
    ''' </summary>
    Public Shared Function GetNodeAttribute(ByRef rNode As XElement, ByVal vsAttributeName As String, Optional ByVal searchLocal As Boolean = True) As String
        Dim rAttrib = rNode.Attribute(vsAttributeName)
        If Not rAttrib Is Nothing Then
            Return myCStr(rAttrib.Value)
        End If

        If searchLocal Then
            Dim rAttribs = rNode.Attributes()
            For Each rAttrib In rAttribs
                If rAttrib.Name.LocalName = vsAttributeName Then
                    Return myCStr(rAttrib.Value)
                End If
            Next
        End If

        Return ""
    End Function

    ''' <summary>
    ''' Trailing "/" is removed, then "?" is added, or "&amp;" if the URL already has a query. Each
    ''' pair is appended as "key=value&amp;", and the final "&amp;" is trimmed, so "base/data/" with
    ''' format=xml gives "base/data?format=xml". An empty dictionary leaves the added "?" in place.
    ''' </summary>
    Public Shared Function AddDefaultQueryParams(ByVal vsUrl As String, ByRef defaultParams As Generic.Dictionary(Of String, String)) As String
        vsUrl = vsUrl.TrimEnd("/")
        vsUrl = IIf(vsUrl.Contains("?"), vsUrl & "&", vsUrl & "?")
        For Each item As KeyValuePair(Of String, String) In defaultParams
            vsUrl = (String.Format("{0}{1}={2}&", vsUrl, item.Key, item.Value))
        Next
        vsUrl = vsUrl.TrimEnd("&")
        Return vsUrl
    End Function

End Class
