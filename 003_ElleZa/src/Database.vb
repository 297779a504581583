' Exposes a Bloomberg API session, owned by a DatabaseManager, as an EViews EDX database that
' reads series and searches instruments. Each read or search builds one Bloomberg request, sends
' it on the shared manager.session and then pumps NextEvent until the final RESPONSE event,
' throwing a COMException when quiet time passes manager.timeOutTotal. ReadObjectAttributes and
' ReadObject both start with ReadObjectAttributesCore, which issues a ReferenceDataRequest and
' turns its fields into the attribute array plus a source frequency and date range. ReadObject
' then uses those to choose a HistoricalDataRequest or an IntradayBarRequest. Searching runs
' SearchByBrowser or SearchByAttributes first, which fill searchResults, and SearchNext then hands
' the results out one per call, while settings stored on the manager carry over between calls and
' instances.
Imports Bloomberglp.Blpapi
Imports System.Globalization
Imports System.Runtime.InteropServices

''' <summary>
''' An instance serves one opened database. The DatabaseManager carries the session, time-out
''' settings, last-search settings and the non-historical field cache, while the instance holds only
''' its sector, a culture and the current search results.
''' </summary>
Public Class Database
    Implements EViewsEdx.IDatabase

    ''' <summary>
    ''' Every request goes through manager.session and every Bloomberg error through
    ''' manager.ProcessError, so instances built from the same manager share one session.
    ''' </summary>
    Private manager As DatabaseManager
    ''' <summary>
    ''' Proper-cased sector (yellow key) such as "Equity", or empty for no sector; it is handed to
    ''' ParseObjectId on each read.
    ''' </summary>
    Private databaseId As String

    ''' <summary>
    ''' Formats the start and end dates of the HistoricalDataRequest, e.g. 15 March 2020 becomes
    ''' "20200315".
    ''' </summary>
    Const isoDateFormatShort As String = "yyyyMMdd"
    ''' <summary>
    ''' Parses start dates that contain a dash, including the "1880-01-01" fallback in
    ''' ReadObjectAttributesCore.
    ''' </summary>
    Const isoDateFormatLong As String = "yyyy-MM-dd"
    Const bloombergDateFormat As String = "M/d/yyyy"
    Const altBloombergDateFormat As String = "d/M/yyyy"

    ''' <summary>
    ''' Two-column string array built by SearchByAttributes: column 0 holds the security code,
    ''' column 1 its description; rows at or past searchResultCount are empty.
    ''' </summary>
    Private searchResults As Object
    ''' <summary>
    ''' Number of usable rows in searchResults; SearchAbort sets it to -1 so SearchNext stops at
    ''' once.
    ''' </summary>
    Private searchResultCount As Integer
    ''' <summary>
    ''' Index of the next row SearchNext returns; SearchByAttributes resets it.
    ''' </summary>
    Private currentSearchResult As Integer

    Private fieldHashTable As Hashtable
    ''' <summary>
    ''' Fixed en-US culture passed as the format provider to Date.ParseExact.
    ''' </summary>
    Private USCultInfo As CultureInfo

    Declare Function GetModuleHandle Lib "kernel32" Alias "GetModuleHandleA" (ByVal lpModuleName As String) As Long
    Declare Function GetModuleFileName Lib "kernel32" Alias "GetModuleFileNameA" (ByVal hModule As Long, ByVal lpFileName As String, ByVal nSize As Long) As Long


    ' Processes the initial open of the database.  This initial
    ' processing opens the session if it is not already open.

    Public Sub New(ByRef mgr As DatabaseManager, ByVal dbid As String, ByVal server As String, ByVal port As Integer)
        ' The reference is stored, so the session and settings kept on the manager are shared with
        ' any other Database built from it.
        manager = mgr
        USCultInfo = System.Globalization.CultureInfo.CreateSpecificCulture("en-US")

        ' Connect as appropriate for the database selected

        ' Blank Database name in edb file will be shown as "None"
        databaseId = StrConv(Trim(dbid), VbStrConv.ProperCase)
        ' Because of the ProperCase step, "NONE" or "none" also matches here and becomes the empty
        ' sector.
        If (databaseId = "None") Then
            databaseId = ""
        End If
        ' Validation runs before OpenSession, so an unknown sector throws COMException 0x80040845
        ' without touching the session; because And does not short-circuit, IsYellowKey is still
        ' called for an empty id, and its result is then ignored.
        If Len(databaseId) > 0 And Not manager.IsYellowKey(databaseId) Then
            Throw New COMException("Invalid sector '" & databaseId & "'", &H80040845)
        End If
        ' Only an empty lastYellowKeySearch is seeded, so a sector chosen earlier, including one
        ' from the browse dialog, is kept; SearchByAttributes reads it as its yellow key filter.
        If Len(manager.lastYellowKeySearch) = 0 Then
            manager.lastYellowKeySearch = databaseId
        End If

        manager.OpenSession(server, port)

    End Sub

    ' This subroutine processes a Blpapi exception


    Private Sub ProcessError(ByVal exception As Element, ByVal elementType As String, ByVal elementValue As String)
        ' Bloomberg error elements in this class go through here, tagged with their level such as
        ' "response", "security" or "field" and the security code or field name concerned; what
        ' follows is up to the manager.
        manager.ProcessError(exception, elementType, elementValue)
    End Sub

    Public Sub BeginWrite(ByVal label As String) Implements EViewsEdx.IDatabase.BeginWrite
        Return
    End Sub

    Public Sub Close() Implements EViewsEdx.IDatabase.Close
        Return
    End Sub

    Public Sub CopyObject(ByVal srcObjectId As String, ByRef destObjectId As String, Optional ByVal overwrite As Boolean = False) Implements EViewsEdx.IDatabase.CopyObject
        Return
    End Sub

    Public Sub DeleteObject(ByVal objectId As String) Implements EViewsEdx.IDatabase.DeleteObject
        Return
    End Sub

    Public Function DoCommand(ByVal commandId As String, ByVal args As Object) As Object Implements EViewsEdx.IDatabase.DoCommand
        Return Nothing
    End Function

    Public Sub EndWrite(ByVal reserved As Integer) Implements EViewsEdx.IDatabase.EndWrite
        Return
    End Sub

    Public Function GetAttributes() As Object Implements EViewsEdx.IDatabase.GetAttributes
        Return Nothing
    End Function

    Public Function GetCommandIds() As Object Implements EViewsEdx.IDatabase.GetCommandIds
        Return Nothing
    End Function

    Public Sub ListObjectAttributes(ByRef attributeList As String, ByVal delim As String, ByRef scanForCustom As Boolean) Implements EViewsEdx.IDatabase.ListObjectAttributes
        Return
    End Sub

    ''' <summary>
    ''' Linear search of column 0 of a two-column attribute array for an exact name; returns the
    ''' paired value, or Nothing when the name is absent. Callers test the result with Len, which
    ''' gives 0 for Nothing, so a missing attribute and an empty one behave alike.
    ''' </summary>
    Private Function GetAttribute(ByRef attr As Object, ByVal fieldName As String) As Object
        Dim cntr As Integer
        Dim numberOfAttributes As Integer

        ' GetLength(0) counts every row, including rows cleared to Nothing at the end of
        ' ReadObjectAttributesCore; those never equal a real name.
        numberOfAttributes = attr.GetLength(0)
        For cntr = 0 To numberOfAttributes - 1
            If attr(cntr, 0) = fieldName Then
                Return attr(cntr, 1)
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Updates the value of an existing name in place; otherwise stores the pair in the first row
    ''' whose name is empty. It depends on such a row: ReadObjectAttributesCore reserves three spare
    ''' rows and clears trailing housekeeping rows, which supply it.
    ''' </summary>
    Private Sub SetAttribute(ByRef attr As Object, ByVal fieldName As String, ByVal fieldVal As Object)
        Dim cntr As Integer
        Dim numberOfAttributes As Integer

        numberOfAttributes = attr.GetLength(0)
        For cntr = 0 To numberOfAttributes - 1
            If attr(cntr, 0) = fieldName Then
                attr(cntr, 1) = fieldVal
                Return
            End If
            ' Exit out of loop when finding end of attributes
            If Len(attr(cntr, 0)) = 0 Then
                Exit For
            End If
        Next
        ' With Exit For taken, cntr is the index of the first free row found above.
        attr(cntr, 0) = fieldName
        attr(cntr, 1) = fieldVal
    End Sub

    ''' <summary>
    ''' Splits a destination frequency description of the form "&lt;step&gt;&lt;unit&gt;[(suffix)]
    ''' &lt;start&gt; &lt;end&gt;". It returns the unit in upper case and sets step, suffix and the
    ''' two dates through ByRef arguments. E.g. "15MIN 2020-03-02 2020-03-03" gives step 15, suffix
    ''' "" and "MIN". Empty input, or input starting with "U", returns "" with step 1 and an empty
    ''' suffix, and leaves destStart and destEnd as passed in.
    ''' </summary>
    Public Function ParseDestFreqInfo(ByRef destFreqStep As Integer, ByRef destFreqSuffix As String, ByRef destStart As Date, ByRef destEnd As Date, ByVal destFreqInfo As String) As String
        If (Len(destFreqInfo) > 0 And Not (Left(destFreqInfo, 1) = "U")) Then
            Dim tokenArray As Object
            Dim destFreq As String
            Dim openParenIdx As Integer
            Dim destPeriodicity As String
            Dim d As Integer
            Dim destPeriodUnit As String

            ' The text must hold at least three space-separated tokens; tokens 1 and 2 become
            ' Dates through implicit string conversion, which follows the current culture.
            tokenArray = destFreqInfo.Split(New Char() {CChar(" ")})
            destFreq = tokenArray(0)
            destStart = tokenArray(1)
            destEnd = tokenArray(2)
            ' A parenthesis at position 0 is not taken as a suffix start, because IndexOf must be
            ' greater than 0.
            openParenIdx = destFreq.IndexOf("(")
            If openParenIdx > 0 Then
                destPeriodicity = Left(destFreq, openParenIdx)
                ' Takes the characters between "(" and the last character, assuming the token ends
                ' with ")": for "W(Fri)" openParenIdx is 1, so Substring(2, 6 - 1 - 2) gives
                ' "Fri".
                destFreqSuffix = destFreq.Substring(openParenIdx + 1, Len(destFreq) - openParenIdx - 2)
            Else
                destPeriodicity = destFreq
                destFreqSuffix = ""
            End If
            ' Finds the longest numeric prefix by shrinking d from the full length; for "15MIN"
            ' the loop stops at d = 2. If no prefix is numeric the loop runs out with d = 0, so
            ' the whole text becomes the unit and the step defaults to 1, e.g. "M" gives unit "M"
            ' and step 1.
            For d = Len(destPeriodicity) To 1 Step -1
                If IsNumeric(Left(destPeriodicity, d)) Then
                    Exit For
                End If
            Next
            destPeriodUnit = destPeriodicity.Substring(d)
            If d > 0 Then
                destFreqStep = CInt(Left(destPeriodicity, d))
            Else
                destFreqStep = 1
            End If
            Return destPeriodUnit.ToUpper
        Else
            destFreqStep = 1
            destFreqSuffix = ""
            Return ""
        End If
    End Function

    ' srcStartDate = date of first observation (start of available history)
    ' srcEndDate = date of last observation (most recent observation)
    Public Function ReadObjectAttributesCore(ByRef srcFreq As String, ByRef srcStartdate As Date, ByRef srcEndDate As Date, ByVal objectId As String, ByVal destFreqInfo As String, ByRef attr As Object, ByVal userFieldName As String, ByRef fieldVal As Object, isKnownScalar As Boolean) As Integer
        Dim yellowKeyClause As String = Nothing
        Dim securities As String = Nothing
        Dim fields As String = Nothing
        Dim overrideLists As Hashtable = Nothing

        Dim requestId As String = Nothing
        Dim sourceFreqInfo As String
        Dim msg As Message
        Dim fieldExceptions As Element
        Dim fieldException As Element
        Dim fieldError As Element
        Dim fldId As String
        Dim securityDataArray As Element
        Dim fieldData As Element
        Dim fieldError_std As Element
        Dim scode As String
        Dim seqNum As Integer
        Dim reqstr As Request
        Dim ev As [Event]
        Dim elem As Element
        Dim secdata As Element
        Dim service As Bloomberglp.Blpapi.Service
        ' Maps a Bloomberg field name to the attribute name SplitFieldSpec returned for it, so the
        ' value is stored under that name.
        Dim attrCorrespondence As Hashtable
        Dim pbscode As String
        Dim field As Element
        Dim fieldName As String
        Dim cntr As Integer
        Dim secIndex As Integer
        Dim excIndex As Integer
        Dim numFields As Integer
        Dim numSec As Integer
        Dim lastUpdateStr As Object
        Dim localDateFormat As String
        Dim altLocalDateFormat As String
        Dim quotedLocalDateFormat As String
        Dim isBloombergFormat As Boolean
        Dim dateVal As Object
        Dim sDate As String
        Dim labeledFields As String()
        Dim derivedFields As String()

        Dim thisField As String

        Dim fieldVA As String

        Dim startDateStr As String
        Dim timeOutElapsed As Integer
        Dim hstFieldList As ArrayList
        Dim startHstDateStr As Object
        Dim desiredField As String

        Dim numObs As Integer
        Dim endHstDate As Date
        Dim startHstDate As Date
        Dim freqTokenPos As Integer
        Dim indxFreqName As String

        ' There are several uses for this function:
        ' 1. Read series attributes in contexts which do not involve reading the historical data
        ' 2. Derive the series attributes during the Read operation.
        ' 3. Read the series attributes for a series with an inline formula

        ' Parse the object description to get the yellow key, if applicable

        securities = manager.ParseObjectId(requestId, yellowKeyClause, fields, overrideLists, objectId, databaseId)

        ' If labelField name is not explicitly specified, use the userFieldName
        ' that was passed into this call (which is the default label field)

        If Len(fields) = 0 Then
            ' ReadObjectAttributes passes Nothing here, so only ReadObject, which passes its
            ' field, gets a requested field when the id itself names none.
            fields = userFieldName
        End If

        sourceFreqInfo = Nothing
        numObs = 0
        indxFreqName = Nothing
        startHstDate = CDate(Nothing)
        endHstDate = CDate(Nothing)
        ' Only the returned unit (e.g. "M") is used later; numObs and indxFreqName take the step
        ' and suffix here but are reassigned before they are read again.
        sourceFreqInfo = ParseDestFreqInfo(numObs, indxFreqName, startHstDate, endHstDate, destFreqInfo)

        ' create reference data request

        service = manager.GetRefService

        ' The request holds a single security; its fields element collects the static lists, the
        ' date fields and the requested field.
        reqstr = service.CreateRequest("ReferenceDataRequest")
        secdata = reqstr.GetElement("securities")
        secdata.AppendValue(securities)
        elem = reqstr.GetElement("fields")
        attrCorrespondence = New Hashtable ' correspondence between Bloomberg element name and e-views attribute

        numFields = 0
        ' When ReadObject already knows the field is not historical, the static attribute lists
        ' are skipped and only the date fields and the field itself are requested.
        If Not isKnownScalar Then
            ' Fields listed for every sector come first, then those for this object's sector.
            labeledFields = manager.StaticFieldListByYellowKey("All")
            If labeledFields IsNot Nothing Then
                For Each thisField In labeledFields
                    fieldVA = Nothing
                    desiredField = manager.SplitFieldSpec(fieldVA, thisField)
                    elem.AppendValue(desiredField)
                    If Len(fieldVA) > 0 Then
                        ' Hashtable.Add throws ArgumentException if the same field receives an
                        ' alias twice, for example when it appears in both lists.
                        attrCorrespondence.Add(desiredField, fieldVA)
                    End If
                Next
                numFields += labeledFields.Count
            End If
            derivedFields = manager.StaticFieldListByYellowKey(yellowKeyClause)
            If derivedFields IsNot Nothing Then
                For Each thisField In derivedFields
                    fieldVA = Nothing
                    desiredField = manager.SplitFieldSpec(fieldVA, thisField)
                    elem.AppendValue(desiredField)
                    If Len(fieldVA) > 0 Then
                        attrCorrespondence.Add(desiredField, fieldVA)
                    End If
                Next
                numFields += derivedFields.Count
            End If
        End If
        ' These date fields are always requested to derive the range, and they also serve as the
        ' list of names cleared from the end of attr before returning. Index securities add the
        ' frequency and per-frequency start fields.
        hstFieldList = New ArrayList
        hstFieldList.Add("HISTORY_START_DT")
        hstFieldList.Add("LAST_UPDATE_DT")
        hstFieldList.Add("LAST_UPDATE_DATE_EOD")
        If yellowKeyClause = "Index" Then
            hstFieldList.Add("INDX_FREQ")
            hstFieldList.Add("INDX_HIST_START_DT")
            hstFieldList.Add("INDX_HIST_START_DT_DAILY")
            hstFieldList.Add("INDX_HIST_START_DT_WEEKLY")
            hstFieldList.Add("INDX_HIST_START_DT_MONTHLY")
            hstFieldList.Add("INDX_HIST_START_DT_QUARTERLY")
            hstFieldList.Add("INDX_HIST_START_DT_YEARLY")
        End If
        If Len(fields) > 0 Then
            ' The requested field rides in the same request so its value can come back through
            ' fieldVal; being in hstFieldList, it is cleared too when it falls in the trailing
            ' run.
            hstFieldList.Add(fields)
        End If
        For Each startHstDateStr In hstFieldList
            elem.AppendValue(startHstDateStr)
        Next

        ' send the reference data request

        manager.session.SendRequest(reqstr, Nothing)

        ' create date formatting strings based on regional setting on the local
        ' computer

        ' Remove dots from DateTimeFormat.ShortDatePattern (use a slash instead).

        localDateFormat = CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern
        ' Dotted patterns are rewritten with slashes, e.g. "dd.MM.yyyy" becomes "dd/MM/yyyy".
        If localDateFormat.Contains(".") Then
            localDateFormat = Replace(localDateFormat, ".", "/")
        End If
        ' Escaping the slash makes it a literal "/" in format strings instead of the culture's
        ' date separator, e.g. "M/d/yyyy" becomes "M\/d\/yyyy".
        quotedLocalDateFormat = Replace(localDateFormat, "/", "\/")
        ' The two-digit-year variant, e.g. "M\/d\/yy", is offered to ParseExact as the second
        ' choice.
        altLocalDateFormat = Replace(quotedLocalDateFormat, "yyyy", "yy")

        ' A pattern that starts with the day marks a day-first locale; month-first string dates
        ' are then swapped below so they parse with the local pattern.
        isBloombergFormat = Mid(localDateFormat, 1, 1) = "d"

        ' cntr stays 0 if no fieldData arrives, so the trim loop does nothing and 0 is returned.
        cntr = 0
        numSec = -1
        timeOutElapsed = 0
        ' Every request loop here keeps the same time-out rule: each TIMEOUT event adds
        ' timeOutInterval and any other event resets the count, so COMException 0x80040845 is
        ' thrown only after more than timeOutTotal of silence, not of total time. E.g. with
        ' interval 5 and total 20, the fifth consecutive time-out (25) throws.
        Do
            ev = manager.session.NextEvent(manager.timeOutInterval)
            If ev.Type = [Event].EventType.TIMEOUT Then
                timeOutElapsed += manager.timeOutInterval
                If timeOutElapsed > manager.timeOutTotal Then
                    Throw New COMException(manager.timeOutMessage, &H80040845)
                End If
            Else
                timeOutElapsed = 0
            End If
            ' For each message, check for errors and for error fields
            If ev.Type = [Event].EventType.RESPONSE Or ev.Type = [Event].EventType.PARTIAL_RESPONSE Then
                For Each msg In ev
                    If msg.HasElement("responseError") Then
                        fieldExceptions = msg.GetElement("responseError")
                        ProcessError(fieldExceptions, "response", "")
                    Else
                        ' In a reference data response securityData is an array with one entry per
                        ' requested security, here one.
                        securityDataArray = msg.GetElement("securityData")
                        numSec = securityDataArray.NumValues
                        For secIndex = 0 To numSec - 1
                            secdata = securityDataArray(secIndex)
                            scode = secdata.GetElementAsString("security")
                            seqNum = CInt(secdata.GetElementAsString("sequenceNumber"))
                            If secdata.HasElement("securityError") Then
                                fieldError_std = secdata.GetElement("securityError")
                                ProcessError(fieldError_std, "security", scode)

                            Else
                                fieldError = secdata.GetElement("fieldExceptions")
                                ' numFields is reused to count this security's field exceptions.
                                numFields = fieldError.NumValues
                                For excIndex = 0 To numFields - 1
                                    fieldException = fieldError.GetValueAsElement(excIndex)
                                    fldId = fieldException.GetElementAsString("fieldId")
                                    ' Only exceptions for the requested field are reported;
                                    ' failures of the static attribute fields are ignored so one
                                    ' bad attribute does not stop the read.
                                    If Len(fields) > 0 And fldId = fields Then
                                        field = fieldException.GetElement("errorInfo")
                                        If Not field.HasElement("subcategory") Then
                                            ProcessError(field, "field", fields)
                                        Else
                                            pbscode = field.GetElementAsString("subcategory")
                                            ' A field with this subcategory has no reference
                                            ' value, which is not an error here because ReadObject
                                            ' asks for it as history next.
                                            If pbscode <> "NOT_APPLICABLE_TO_REF_DATA" Then
                                                ProcessError(field, "field", fields)
                                            End If
                                        End If
                                    End If
                                Next

                                fieldData = secdata.GetElement("fieldData")
                                ' numObs counts returned fields, not observations. ReDim without
                                ' Preserve discards the caller's array and adds three spare rows,
                                ' which ReadObjectAttributes fills with freq, start and end, or
                                ' SetAttribute with type.
                                numObs = fieldData.NumElements
                                cntr = numObs
                                ReDim attr(numObs - 1 + 3, 1)
                                Dim fieldIndex As Integer
                                Dim currentElement As Element
                                For fieldIndex = 0 To numObs - 1
                                    currentElement = fieldData.GetElement(fieldIndex)
                                    Dim nm As Name = currentElement.Name
                                    fieldName = nm.ToString
                                    Dim value As Object = currentElement.GetValue()
                                    dateVal = Nothing
                                    ' Values are normalised by type: Bloomberg datetimes to System
                                    ' DateTime, numbers to Double, anything else to its string.
                                    If TypeOf value Is Bloomberglp.Blpapi.Datetime Then
                                        dateVal = currentElement.GetValueAsTime.ToSystemDateTime
                                    ElseIf IsNumeric(value) Then
                                        dateVal = currentElement.GetValueAsFloat64
                                    Else
                                        dateVal = currentElement.GetValueAsString
                                        sDate = dateVal
                                        ' Swaps month and day for day-first locales when the
                                        ' string has slashes at positions 3 and 6. E.g.
                                        ' "03/15/2020" gives sMonth "03", sDay "15" and Mid(sDate,
                                        ' 7, 4) = "2020", hence "15/03/2020".
                                        If isBloombergFormat And (Mid(sDate, 3, 1) = "/") And (Mid(sDate, 6, 1) = "/") Then
                                            Dim sLen As Integer
                                            Dim sMonth As String
                                            Dim sDay As String
                                            sLen = sDate.Length
                                            sMonth = Mid(sDate, 1, 2)
                                            sDay = Mid(sDate, 4, 2)
                                            dateVal = sDay & "/" & sMonth & "/" & Mid(sDate, 7, sLen - 6)
                                        End If
                                        ' Text longer than 100 characters is wrapped at 80 columns
                                        ' by the manager; shorter strings stay as they are.
                                        If Len(dateVal) > 100 Then
                                            dateVal = manager.WordWrap(CStr(dateVal), 80)
                                        End If
                                    End If
                                    ' Compared before renaming, so fieldVal is matched by the
                                    ' Bloomberg name even when an alias is stored.
                                    If fieldName = fields Then
                                        fieldVal = dateVal
                                    End If
                                    If attrCorrespondence.ContainsKey(fieldName) Then
                                        fieldName = CStr(attrCorrespondence(fieldName))
                                    End If
                                    attr(fieldIndex, 0) = fieldName
                                    attr(fieldIndex, 1) = dateVal
                                Next
                            End If
                        Next
                    End If
                Next
            End If
            ' Only the final RESPONSE ends the loop; if several securityData messages arrive, each
            ' ReDim replaces attr, so the last one is kept.
            If ev.Type = [Event].EventType.RESPONSE Then
                Exit Do
            End If
        Loop

        ' Determine the date range

        startDateStr = ""
        If Len(sourceFreqInfo) > 0 Then
            ' Destination units map to fields: D-prefixed, T and BM to daily, W and F to weekly, M
            ' to monthly, Q and S to quarterly, A to yearly; any other unit leaves startDateStr
            ' empty. A Date value assigned to this String turns into text through the current
            ' culture.
            If Left(sourceFreqInfo, 1) = "D" Or sourceFreqInfo = "T" Or sourceFreqInfo = "BM" Then
                startDateStr = GetAttribute(attr, "INDX_HIST_START_DT_DAILY") : indxFreqName = "Daily"
            ElseIf sourceFreqInfo = "W" Or sourceFreqInfo = "F" Then
                startDateStr = GetAttribute(attr, "INDX_HIST_START_DT_WEEKLY") : indxFreqName = "Weekly"
            ElseIf sourceFreqInfo = "M" Then
                startDateStr = GetAttribute(attr, "INDX_HIST_START_DT_MONTHLY") : indxFreqName = "Monthly"
            ElseIf sourceFreqInfo = "Q" Or sourceFreqInfo = "S" Then
                startDateStr = GetAttribute(attr, "INDX_HIST_START_DT_QUARTERLY") : indxFreqName = "Quarterly"
            ElseIf sourceFreqInfo = "A" Then
                startDateStr = GetAttribute(attr, "INDX_HIST_START_DT_YEARLY") : indxFreqName = "Yearly"
            End If
            ' The frequency of the field picked follows the date, as for INDX_FREQ below.
            If Len(startDateStr) > 0 Then startDateStr = startDateStr & " " & indxFreqName
        End If
        ' Bloomberg provides the Index Frequency, so use it to pick the start date field
        If Len(startDateStr) = 0 Then
            ' Reached only when no destination match was found; INDX_FREQ text such as "Daily" or
            ' "Monthly" picks the field, and any text starting with "Weekly" picks the weekly one.
            indxFreqName = GetAttribute(attr, "INDX_FREQ")
            If Len(indxFreqName) > 0 Then
                If indxFreqName = "Daily" Or indxFreqName = "Intraday" Then
                    startDateStr = GetAttribute(attr, "INDX_HIST_START_DT_DAILY")
                ElseIf Left(indxFreqName, 6) = "Weekly" Then
                    startDateStr = GetAttribute(attr, "INDX_HIST_START_DT_WEEKLY")
                ElseIf indxFreqName = "Monthly" Then
                    startDateStr = GetAttribute(attr, "INDX_HIST_START_DT_MONTHLY")
                ElseIf indxFreqName = "Quarterly" Then
                    startDateStr = GetAttribute(attr, "INDX_HIST_START_DT_QUARTERLY")
                ElseIf indxFreqName = "Yearly" Then
                    startDateStr = GetAttribute(attr, "INDX_HIST_START_DT_YEARLY")
                End If
                ' Falls back to the generic index start, then HISTORY_START_DT, then the fixed ISO
                ' date 1880-01-01, so once INDX_FREQ is present a date is always produced.
                If Len(startDateStr) = 0 Then
                    startDateStr = GetAttribute(attr, "INDX_HIST_START_DT")
                    If Len(startDateStr) = 0 Then
                        startDateStr = GetAttribute(attr, "HISTORY_START_DT")
                        If Len(startDateStr) = 0 Then
                            startDateStr = "1880-01-01"
                        End If
                    End If
                End If
                ' The INDX_FREQ text becomes the frequency word, e.g. "Monthly" yields srcFreq
                ' "MONTHLY", which ReadObject compares as its periodicity.
                startDateStr = startDateStr & " " & indxFreqName
            End If
        End If
        ' Next, try the index history start date fields.
        If Len(startDateStr) = 0 Then
            ' Takes the first per-frequency index field present, from daily through yearly,
            ' without a frequency word.
            startDateStr = GetAttribute(attr, "INDX_HIST_START_DT_DAILY")
            If Len(startDateStr) = 0 Then
                startDateStr = GetAttribute(attr, "INDX_HIST_START_DT_WEEKLY")
                If Len(startDateStr) = 0 Then
                    startDateStr = GetAttribute(attr, "INDX_HIST_START_DT_MONTHLY")
                    If Len(startDateStr) = 0 Then
                        startDateStr = GetAttribute(attr, "INDX_HIST_START_DT_QUARTERLY")
                        If Len(startDateStr) = 0 Then
                            startDateStr = GetAttribute(attr, "INDX_HIST_START_DT_YEARLY")
                        End If
                    End If
                End If
            End If
        End If
        '
        ' If monthly or quarterly prices do not exist, or if the security is not an 
        ' index, then look for daily data.
        ' 
        If Len(startDateStr) = 0 Then
            startDateStr = GetAttribute(attr, "INDX_HIST_START_DT")
            If Len(startDateStr) > 0 Then
                startDateStr = startDateStr & " Daily"
            End If
            If Len(startDateStr) = 0 Then
                ' A missing HISTORY_START_DT converts to Date.MinValue, which still formats to
                ' non-empty text; it parses back to MinValue, which ReadObjectAttributes treats as
                ' no start date, so no range rows are added.
                startHstDate = GetAttribute(attr, "HISTORY_START_DT")
                ' Formatted with the same escaped local pattern the parse below tries first, so
                ' the text round-trips.
                startDateStr = startHstDate.ToString(quotedLocalDateFormat)
                If Len(startDateStr) > 0 Then
                    startDateStr = startDateStr & " Daily"
                End If
            End If
        End If
        If Len(startDateStr) > 0 Then

            ' The first space, or failing that a tab, separates date from frequency word; when
            ' INDX_FREQ text contains spaces, everything after the first space becomes srcFreq.
            freqTokenPos = startDateStr.IndexOf(" ")
            If freqTokenPos = -1 Then
                freqTokenPos = startDateStr.IndexOf(vbTab)
            End If
            ' A date with no frequency word (the first index start field found below INDX_FREQ)
            ' leaves srcFreq empty.
            If freqTokenPos = -1 Then
                startDateStr = startDateStr & " "
                freqTokenPos = Len(startDateStr) - 1
            End If
            sDate = Left(startDateStr, freqTokenPos)
            ' A dash after the first character means ISO yyyy-MM-dd. Otherwise the four-digit local
            ' pattern is tried first and the two-digit-year one, for a date such as "15/03/20", next.
            If sDate.IndexOf("-") > 0 Then
                srcStartdate = Date.ParseExact(sDate, isoDateFormatLong, USCultInfo)
            Else
                Try
                    ' Passing both formats lets ParseExact accept four- or two-digit years; text
                    ' matching neither throws FormatException out of this method.
                    srcStartdate = Date.ParseExact(sDate, {quotedLocalDateFormat, altLocalDateFormat}, USCultInfo, DateTimeStyles.None)
                Catch ex As Exception
                    Throw ex
                End Try
            End If

            ' Everything after the separator in upper case, e.g. "Daily" becomes "DAILY"; empty
            ' when no word was attached.
            srcFreq = startDateStr.Substring(freqTokenPos + 1).ToUpper
        Else
            srcFreq = Nothing
            srcStartdate = CDate(Nothing)
        End If

        ' Determine the ending date

        lastUpdateStr = GetAttribute(attr, "LAST_UPDATE_DT")
        If Not lastUpdateStr Is Nothing Then
            srcEndDate = CDate(lastUpdateStr)
        Else
            srcEndDate = CDate(Nothing)
        End If

        ' Clears the trailing run of housekeeping rows (date fields and the requested field) so
        ' only attributes remain; the first other name stops the walk. E.g. 12 fields whose last 4
        ' are housekeeping leave cntr = 8, and rows from 8 on are free.
        While cntr > 0
            If hstFieldList.Contains(attr(cntr - 1, 0)) Then
                attr(cntr - 1, 0) = Nothing
                attr(cntr - 1, 1) = Nothing
                cntr = cntr - 1
            Else
                Exit While
            End If
        End While

        Return cntr
    End Function

    ' This subroutine reads the attribute information for the series identified
    ' by objectId

    Public Sub ReadObjectAttributes(ByVal objectId As String, ByVal destFreqInfo As String, ByRef attr As Object) Implements EViewsEdx.IDatabase.ReadObjectAttributes
        Dim maxIdx As Integer
        Dim sourceFreq As String = ""
        Dim sourceStartDate As Date = Nothing
        Dim sourceEndDate1 As Date = Nothing
        Dim tmpFreqStartVal As Object = Nothing

        ' srcStartDate = date of first observation (start of available history)
        ' srcEndDate = date of last observation (most recent observation)
        maxIdx = ReadObjectAttributesCore(sourceFreq, sourceStartDate, sourceEndDate1, objectId, destFreqInfo, attr, Nothing, tmpFreqStartVal, False)

        ' MinValue means no start date; then none of the three rows is added, not even freq.
        If (sourceStartDate <> CDate(Nothing)) Then
            ' Insert the date range attributes into the attr array
            If Len(sourceFreq) > 0 Then
                attr(maxIdx, 0) = "freq"
                attr(maxIdx, 1) = sourceFreq
                maxIdx = maxIdx + 1
            End If
            ' Start dates on or before 1800-01-01 are left out, and end is added only together
            ' with start; the 1880-01-01 fallback still passes.
            If (Not sourceStartDate = CDate(Nothing)) And (sourceStartDate > CDate("1800-01-01")) Then
                attr(maxIdx, 0) = "start"
                attr(maxIdx, 1) = sourceStartDate
                maxIdx = maxIdx + 1

                If (sourceEndDate1 <> CDate(Nothing)) Then
                    attr(maxIdx, 0) = "end"
                    attr(maxIdx, 1) = sourceEndDate1
                    maxIdx = maxIdx + 1
                End If
            End If
        End If
    End Sub

    ' This subroutine reads values and dates for the series identified by
    ' objectId.  The dates and values are returned in the variant arrays 
    ' ids and vals.

    Public Sub ReadObject(ByVal objectId As String, ByVal destFreqInfo As String, ByRef attr As Object, ByRef vals As Object, ByRef ids As Object) Implements EViewsEdx.IDatabase.ReadObject
        Dim securities As String = Nothing
        Dim fields As String = Nothing
        Dim overrideLists As Hashtable = Nothing
        Dim requestId As String = Nothing
        Dim yellowKeyClause As String = Nothing
        Dim seqNum As Integer
        Dim numFields As Integer
        Dim destFreqStep As Integer
        Dim destFreqSuffix As String
        Dim destStart As Date
        Dim destEnd As Date
        Dim sourceStartDate As Date
        Dim sourceEndDate As Date
        Dim sourceFreqInfo As String
        Dim calcHistAndSplitAdjChg As Boolean
        Dim headers As Boolean
        Dim msg As Message
        Dim fieldExceptions As Element
        Dim fieldException As Element
        Dim fieldError As Element
        Dim fldId As String
        Dim fieldData As Element
        Dim fieldError_std As Element
        Dim errorInfo As Element
        Dim histValue As Element
        Dim scode As String
        Dim reqstr As Request
        Dim ev As [Event]
        Dim elem As Element
        Dim secdata As Element
        Dim service As Bloomberglp.Blpapi.Service
        Dim cntr As Integer
        Dim dateToken As Bloomberglp.Blpapi.Datetime
        Dim hstDataField As String
        Dim termRequest As Request
        Dim numObs As Integer
        Dim periodicityOverride As String
        Dim didError As Boolean
        Dim eventType As String
        Dim intradayStart As String
        Dim field As Object
        Dim intervalLength As Integer
        Dim securityElement As Element
        Dim curTickClose As Name
        Dim barTickData As Element
        Dim barData As Element
        Dim numberOfObservs As Integer
        Dim scalarVal As Object
        Dim objectIndex As Integer
        Dim numberOfObjects As Integer
        Dim securityIndex As Integer
        Dim listIndex As Integer
        Dim operationTotal As Integer
        Dim dateArray As Date()
        Dim dateList As ArrayList
        Dim valueList As ArrayList
        Dim timeOutElapsed As Integer

        ' Parse the object description to get the yellow key, if applicable

        securities = manager.ParseObjectId(requestId, yellowKeyClause, fields, overrideLists, objectId, databaseId)

        didError = False

        ' If the field is known not to be historical, then return the data
        ' in vals using the single value.
        calcHistAndSplitAdjChg = False
        ' notHistoricalFieldTable is filled further down when Bloomberg rejects a field as
        ' historical, so later reads of that field skip the history request.
        If Len(fields) > 0 And manager.notHistoricalFieldTable.Contains(fields) Then
            calcHistAndSplitAdjChg = True
        End If
        periodicityOverride = ""
        scalarVal = Nothing
        ' securities, not objectId, is passed, and the field goes separately as userFieldName;
        ' periodicityOverride receives srcFreq such as "DAILY" or "MONTHLY", or empty.
        ReadObjectAttributesCore(periodicityOverride, sourceStartDate, sourceEndDate, securities, destFreqInfo, attr, fields, scalarVal, calcHistAndSplitAdjChg)
        If calcHistAndSplitAdjChg And scalarVal IsNot Nothing Then
            vals = scalarVal
            ids = Nothing
            ' Numbers and dates are typed scalar, anything else string; SetAttribute writes into
            ' one of the spare rows left by the core.
            If (IsNumeric(scalarVal) Or IsDate(scalarVal)) Then
                SetAttribute(attr, "type", "scalar")
            Else
                SetAttribute(attr, "type", "string")
            End If
            Exit Sub
        End If

        sourceFreqInfo = Nothing
        destFreqSuffix = Nothing
        destStart = CDate(Nothing)
        destEnd = CDate(Nothing)
        ' The destination is parsed again for the step and window, which the core does not return.
        sourceFreqInfo = ParseDestFreqInfo(destFreqStep, destFreqSuffix, destStart, destEnd, destFreqInfo)
        ' Hour, minute and second destinations are the candidates for intraday bars.
        headers = sourceFreqInfo = "H" Or sourceFreqInfo = "MIN" Or sourceFreqInfo = "SEC"

        ' Reused as a flag: True keeps the full source range from the attributes, False means the
        ' source periodicity matches the destination and the range is clipped to the destination
        ' window below. E.g. source "MONTHLY" with destination "M" clears it, while "MONTHLY" with
        ' "Q" keeps the full range.
        calcHistAndSplitAdjChg = True
        ' With no source frequency, only intraday or daily destinations clip; an INTRADAY source
        ' always clips.
        If Len(periodicityOverride) = 0 Then
            If headers Or (Left(sourceFreqInfo, 1) = "D") Then
                calcHistAndSplitAdjChg = False
            End If
        ElseIf periodicityOverride = "DAILY" Then
            If Left(sourceFreqInfo, 1) = "D" Then
                calcHistAndSplitAdjChg = False
            End If
        ElseIf periodicityOverride = "WEEKLY" Then
            If (sourceFreqInfo = "W") Or (sourceFreqInfo = "F") Then
                calcHistAndSplitAdjChg = False
            End If
        ElseIf periodicityOverride = "MONTHLY" Then
            If sourceFreqInfo = "M" Then
                calcHistAndSplitAdjChg = False
            End If
        ElseIf periodicityOverride = "QUARTERLY" Then
            If (sourceFreqInfo = "Q") Or (sourceFreqInfo = "S") Then
                calcHistAndSplitAdjChg = False
            End If
        ElseIf periodicityOverride = "YEARLY" Then
            If sourceFreqInfo = "A" Then
                calcHistAndSplitAdjChg = False
            End If
        ElseIf periodicityOverride = "INTRADAY" Then
            calcHistAndSplitAdjChg = False
        End If

        If Not calcHistAndSplitAdjChg Then
            ' Takes the later of the two starts and the earlier of the two ends, with MinValue
            ' standing for unknown so the destination date is used. E.g. source start 1990-01-01
            ' and destination start 2000-01-01 give 2000-01-01.
            If (sourceStartDate = CDate(Nothing) Or (destStart > sourceStartDate)) Then
                sourceStartDate = destStart
            End If
            If (sourceEndDate = CDate(Nothing) Or (destEnd < sourceEndDate)) Then
                sourceEndDate = destEnd
            End If
        End If

        ' Determine whether to retrieve High, Low, Open, High, or Close

        eventType = ""
        ' Only intraday destinations need a bar field; names with no bar equivalent leave
        ' eventType empty, which sends the read to the historical request.
        If headers Then
            If (Len(fields) = 0) Then
                eventType = "close"
            ElseIf fields = "CLOSE" Or fields = "PX_CLOSE" Then
                eventType = "close"
            ElseIf fields = "OPEN" Or fields = "PX_OPEN" Then
                eventType = "open"
            ElseIf fields = "HIGH" Or fields = "PX_HIGH" Then
                eventType = "high"
            ElseIf fields = "LOW" Or fields = "PX_LOW" Then
                eventType = "low"
            ElseIf fields = "NUMEVENTS" Or fields = "TICKCOUNT" Then
                eventType = "numEvents"
            ElseIf fields = "VOLUME" Or fields = "PX_VOLUME" Then
                eventType = "volume"
            ElseIf fields = "VALUE" Then
                eventType = "value"
            End If
        End If

        ' create historical data request
        If ((Not headers) Or ((Len(periodicityOverride) > 0) And (Not (periodicityOverride = "DAILY")) And _
                (Not (periodicityOverride = "INTRADAY"))) Or Len(eventType) = 0) Then
            ' Create a History request to get daily data via History request

            If Len(periodicityOverride) = 0 Or periodicityOverride = "INTRADAY" Then
                ' History is used when the destination is not intraday, when the source
                ' periodicity is something other than DAILY or INTRADAY, or when the field has no
                ' bar name. Empty or INTRADAY periodicity is sent as DAILY and any text starting
                ' with WEEKLY as WEEKLY; words such as MONTHLY go to periodicitySelection
                ' unchanged.
                periodicityOverride = "DAILY"
            ElseIf Left(periodicityOverride, 6) = "WEEKLY" Then
                periodicityOverride = "WEEKLY"
            End If

            service = manager.GetRefService()
            termRequest = service.CreateRequest("HistoricalDataRequest")
            secdata = termRequest.GetElement("securities")
            secdata.AppendValue(securities)
            ' PX_LAST is the default field and the one read for "CLOSE"; the final name is also
            ' the element read from each history row.
            hstDataField = "PX_LAST"
            If Len(fields) = 0 Then
                fields = hstDataField
            Else
                If fields = "CLOSE" Then
                    fields = "PX_LAST"
                End If
            End If
            elem = termRequest.GetElement("fields")
            elem.AppendValue(fields)

            termRequest.Set("periodicitySelection", periodicityOverride)
            ' Only trading days are returned, with missing values left nil, up to 100000 points.
            termRequest.Set("nonTradingDayFillOption", "ACTIVE_DAYS_ONLY")
            termRequest.Set("nonTradingDayFillMethod", "NIL_VALUE")
            termRequest.Set("maxDataPoints", 100000)
            ' An unknown start asks for history from 18800101; an unknown end is left out of the
            ' request.
            If sourceStartDate <> CDate(Nothing) Then
                intradayStart = CDate(sourceStartDate).ToString(isoDateFormatShort)
            Else
                intradayStart = "18800101"
            End If
            termRequest.Set("startDate", intradayStart)
            If sourceEndDate <> CDate(Nothing) Then
                termRequest.Set("endDate", CDate(sourceEndDate).ToString(isoDateFormatShort))
            End If

            ' Apply overrides to the History request securities path.

            securityElement = termRequest.GetElement("overrides")
            ' overrideLists is walked as key/value entries. Known keys set request options, with
            ' Y/YES and N/NO turned into booleans and other values sent as text; every other key
            ' becomes a fieldId/value pair in the overrides element.
            For Each field In overrideLists

                If field.Key = "FX" Or field.Key = "CURR" Or field.Key = "CURRENCY" Then
                    termRequest.Set("currency", field.Value.ToString)
                ElseIf field.Key = "USEDPDF" Then
                    If field.Value = "Y" Or field.Value = "YES" Then
                        termRequest.Set("adjustmentFollowDPDF", True)
                    ElseIf field.Value = "N" Or field.Value = "NO" Then
                        termRequest.Set("adjustmentFollowDPDF", False)
                    Else
                        termRequest.Set("adjustmentFollowDPDF", field.Value.ToString)
                    End If
                ElseIf field.Key = "CSHADJNORMAL" Then
                    If field.Value = "Y" Or field.Value = "YES" Then
                        termRequest.Set("adjustmentNormal", True)
                    ElseIf field.Value = "N" Or field.Value = "NO" Then
                        termRequest.Set("adjustmentNormal", False)
                    Else
                        termRequest.Set("adjustmentNormal", field.Value.ToString)
                    End If
                ElseIf field.Key = "CSHADJABNORMAL" Then
                    If field.Value = "Y" Or field.Value = "YES" Then
                        termRequest.Set("adjustmentAbnormal", True)
                    ElseIf field.Value = "N" Or field.Value = "NO" Then
                        termRequest.Set("adjustmentAbnormal", False)
                    Else
                        termRequest.Set("adjustmentAbnormal", field.Value.ToString)
                    End If
                ElseIf field.Key = "CAPCHG" Then
                    If field.Value = "Y" Or field.Value = "YES" Then
                        termRequest.Set("adjustmentSplit", True)
                    ElseIf field.Value = "N" Or field.Value = "NO" Then
                        termRequest.Set("adjustmentSplit", False)
                    Else
                        termRequest.Set("adjustmentSplit", field.Value.ToString)
                    End If

                ElseIf field.Key = "QUOTE" Then
                    ' Accepted short forms are C or CLOSE for close pricing and A, G or AVERAGE
                    ' for average pricing; other text is sent as is.
                    If field.Value = "C" Or field.Value = "CLOSE" Then
                        termRequest.Set("overrideOption", "OVERRIDE_OPTION_CLOSE")
                    ElseIf field.Value = "A" Or field.Value = "G" Or field.Value = "AVERAGE" Then
                        termRequest.Set("overrideOption", "OVERRIDE_OPTION_GPA")
                    Else
                        termRequest.Set("overrideOption", field.Value.ToString)
                    End If
                ElseIf field.Key = "QUOTETYPE" Or field.Key = "QTTYP" Then
                    If field.Value = "Y" Or field.Value = "YIELD" Then
                        termRequest.Set("pricingOption", "PRICING_OPTION_YIELD")
                    ElseIf field.Value = "P" Or field.Value = "PRICE" Then
                        termRequest.Set("pricingOption", "PRICING_OPTION_PRICE")
                    Else
                        termRequest.Set("pricingOption", field.Value.ToString)
                    End If

                Else
                    elem = securityElement.AppendElement
                    elem.SetElement("fieldId", field.Key)
                    elem.SetElement("value", field.Value)
                End If
            Next

            ' send the historical data request

            manager.session.SendRequest(termRequest, Nothing)

            ' didError records a "Not valid historical field" exception, which sends the read to
            ' the scalar fallback after the loop.
            didError = False
            timeOutElapsed = 0
            Do
                ev = manager.session.NextEvent(manager.timeOutInterval)
                If ev.Type = [Event].EventType.TIMEOUT Then
                    timeOutElapsed += manager.timeOutInterval
                    If timeOutElapsed > manager.timeOutTotal Then
                        Throw New COMException(manager.timeOutMessage, &H80040845)
                    End If
                Else
                    timeOutElapsed = 0
                End If
                ' For each message, check for errors and for error fields
                If ev.Type = [Event].EventType.RESPONSE Or ev.Type = [Event].EventType.PARTIAL_RESPONSE Then
                    For Each msg In ev
                        If msg.HasElement("responseError") Then
                            fieldExceptions = msg.GetElement("responseError")
                            ProcessError(fieldExceptions, "response", "")
                        Else
                            ' In a historical response securityData is a single element per
                            ' message rather than an array.
                            fieldData = msg.GetElement("securityData")
                            scode = fieldData.GetElement("security").GetValueAsString
                            seqNum = CInt(fieldData.GetElementAsString("sequenceNumber"))
                            If fieldData.HasElement("securityError") Then
                                fieldError_std = fieldData.GetElement("securityError")
                                ProcessError(fieldError_std, "security", scode)

                            Else
                                fieldError = fieldData.GetElement("fieldExceptions")
                                numFields = fieldError.NumValues
                                For cntr = 0 To numFields - 1
                                    fieldException = fieldError.GetValueAsElement(cntr)
                                    fldId = fieldException.GetElementAsString("fieldId")
                                    errorInfo = fieldException.GetElement("errorInfo")
                                    ' This exact message is the only field exception not reported;
                                    ' it marks a field that has no history.
                                    If (errorInfo.GetElementAsString("message") = "Not valid historical field") Then
                                        didError = True
                                    Else
                                        ProcessError(errorInfo, "field", fldId)
                                    End If

                                Next

                                fieldData = fieldData.GetElement("fieldData")
                                numObs = fieldData.NumValues
                                ' Arrays are sized to this message's observation count and replace
                                ' any earlier contents, with each date and value at the same
                                ' index.
                                vals = New Double(numObs - 1) {}
                                ids = New Date(numObs - 1) {}
                                For cntr = 0 To numObs - 1
                                    histValue = fieldData.GetValueAsElement(cntr)
                                    dateToken = histValue.GetElement("date").GetValueAsDatetime()
                                    ids(cntr) = dateToken.ToSystemDateTime
                                    vals(cntr) = histValue.GetElement(fields).GetValueAsFloat64
                                Next
                            End If
                        End If
                    Next
                End If
                If ev.Type = [Event].EventType.RESPONSE Then
                    Exit Do
                End If
            Loop
            ' An empty result has three outcomes: a field rejected as historical is added to the
            ' cache and returned as a scalar, a reference value from the attribute pass is
            ' returned as a scalar, otherwise one NaN observation dated at the range start is
            ' returned.
            If vals.GetLength(0) = 0 Then
                If didError Then
                    manager.notHistoricalFieldTable.Add(fields)
                End If
                If didError Or scalarVal IsNot Nothing Then
                    vals = scalarVal
                    ids = Nothing
                    If (IsNumeric(scalarVal) Or IsDate(scalarVal)) Then
                        SetAttribute(attr, "type", "scalar")

                    Else
                        SetAttribute(attr, "type", "string")
                    End If
                Else
                    vals = New Double(0) {}
                    ' The string converts to Double.NaN on assignment into the Double array.
                    vals(0) = "NaN"
                    ids = New Date(0) {}
                    ids(0) = sourceStartDate
                End If

            End If

        Else
            ' The user wanted to fetch time series data which Bloomberg stores as 
            ' intraday data (open, low, high, and close).

            If sourceFreqInfo = "H" Then
                intervalLength = destFreqStep * 60
            ElseIf sourceFreqInfo = "MIN" Then
                intervalLength = destFreqStep
            Else
                intervalLength = 1
            End If

            ' Create an intraday bar request

            service = manager.GetRefService()
            reqstr = service.CreateRequest("IntradayBarRequest")

            securityElement = reqstr.GetElement("security")

            reqstr.Set("security", securities)
            ' TRADE is the default event type; an EVENT override replaces it below.
            reqstr.Set("eventType", "TRADE")
            reqstr.Set("interval", intervalLength)  ' bar interval in minutes
            ' Bars cover the destination window itself, not the clipped source range.
            reqstr.Set("startDateTime", New Bloomberglp.Blpapi.Datetime(destStart))
            reqstr.Set("endDateTime", New Bloomberglp.Blpapi.Datetime(destEnd))
            reqstr.Set("gapFillInitialBar", False)

            ' Apply the overrides supported for intraday data.
            For Each field In overrideLists
                If field.Key = "CSHADJNORMAL" Then
                    If field.Value = "Y" Or field.Value = "YES" Then
                        reqstr.Set("adjustmentNormal", True)
                    ElseIf field.Value = "N" Or field.Value = "NO" Then
                        reqstr.Set("adjustmentNormal", False)
                    Else
                        reqstr.Set("adjustmentNormal", field.Value.ToString)
                    End If
                ElseIf field.Key = "CSHADJABNORMAL" Then
                    If field.Value = "Y" Or field.Value = "YES" Then
                        reqstr.Set("adjustmentAbnormal", True)
                    ElseIf field.Value = "N" Or field.Value = "NO" Then
                        reqstr.Set("adjustmentAbnormal", False)
                    Else
                        reqstr.Set("adjustmentAbnormal", field.Value.ToString)
                    End If
                ElseIf field.Key = "CAPCHG" Then
                    If field.Value = "Y" Or field.Value = "YES" Then
                        reqstr.Set("adjustmentSplit", True)
                    ElseIf field.Value = "N" Or field.Value = "NO" Then
                        reqstr.Set("adjustmentSplit", False)
                    Else
                        reqstr.Set("adjustmentSplit", field.Value.ToString)
                    End If
                ElseIf field.Key = "USEDPDF" Then
                    If field.Value = "Y" Or field.Value = "YES" Then
                        reqstr.Set("adjustmentFollowDPDF", True)
                    ElseIf field.Value = "N" Or field.Value = "NO" Then
                        reqstr.Set("adjustmentFollowDPDF", False)
                    Else
                        reqstr.Set("adjustmentFollowDPDF", field.Value.ToString)
                    End If
                ElseIf field.Key = "EVENT" Then
                    reqstr.Set("eventType", StrConv(field.Value.ToString, VbStrConv.Uppercase))
                Else
                    Throw New COMException("Override " & StrConv(field.Key, VbStrConv.Uppercase) & _
    " not supported for intraday data", &H80040845)
                End If
            Next
            ' send the intraday bar request

            manager.session.SendRequest(reqstr, Nothing)

            ' Each response message carries its own block of bars; blocks are kept in arrival
            ' order and joined after the loop.
            dateList = New ArrayList
            valueList = New ArrayList
            securityIndex = 0
            operationTotal = 0
            timeOutElapsed = 0
            Do
                ev = manager.session.NextEvent(manager.timeOutInterval)
                If ev.Type = [Event].EventType.TIMEOUT Then
                    timeOutElapsed += manager.timeOutInterval
                    If timeOutElapsed > manager.timeOutTotal Then
                        Throw New COMException(manager.timeOutMessage, &H80040845)
                    End If
                Else
                    timeOutElapsed = 0
                End If
                ' For each message, check for errors and for error fields
                If ev.Type = [Event].EventType.RESPONSE Or ev.Type = [Event].EventType.PARTIAL_RESPONSE Then
                    For Each msg In ev
                        If msg.HasElement("responseError") Then
                            fieldExceptions = msg.GetElement("responseError")
                            ProcessError(fieldExceptions, "response", "")
                        Else
                            fieldData = msg.GetElement("barData")
                            barTickData = fieldData.GetElement("barTickData")
                            numberOfObservs = barTickData.NumValues

                            dateArray = New Date(numberOfObservs - 1) {}
                            Dim dataValues As Double() = New Double(numberOfObservs - 1) {}
                            Dim timeName As New Name("time")
                            ' eventType names the bar element read from each bar, e.g. "close" or
                            ' "volume".
                            curTickClose = New Name(eventType)
                            For cntr = 0 To numberOfObservs - 1
                                barData = barTickData.GetValueAsElement(cntr)
                                dateToken = barData.GetElement(timeName).GetValueAsDatetime
                                Dim curVal As Double = barData.GetElement(curTickClose).GetValueAsFloat64
                                dateArray(cntr) = dateToken.ToSystemDateTime
                                dataValues(cntr) = curVal
                            Next
                            dateList.Add(dateArray)
                            valueList.Add(dataValues)
                            securityIndex = securityIndex + 1
                            operationTotal = operationTotal + numberOfObservs
                        End If
                    Next
                End If
                If ev.Type = [Event].EventType.RESPONSE Then
                    Exit Do
                End If
            Loop

            ' A single block is used as is; otherwise operationTotal sizes the joined arrays and
            ' each block is copied at its running offset, e.g. blocks of 3 and 2 bars fill indexes
            ' 0-2 and 3-4. With no block both arrays have length 0.
            If securityIndex = 1 Then
                ids = dateList(0)
                vals = valueList(0)
            Else
                ids = New Date(operationTotal - 1) {}
                vals = New Double(operationTotal - 1) {}

                objectIndex = 0
                For listIndex = 0 To securityIndex - 1
                    Dim tmpDates As Date()
                    Dim tmpVals As Double()
                    tmpDates = CType(dateList(listIndex), Date())
                    tmpVals = CType(valueList(listIndex), Double())
                    numberOfObjects = tmpDates.GetLength(0)
                    For numberOfObservs = 0 To numberOfObjects - 1
                        ids(objectIndex + numberOfObservs) = tmpDates(numberOfObservs)
                        vals(objectIndex + numberOfObservs) = tmpVals(numberOfObservs)
                    Next
                    objectIndex = objectIndex + numberOfObjects
                Next
            End If
        End If
    End Sub

    ' This subroutine reads values and dates for a set of series.  The
    ' dates and values are returned in the variant arrays ids and vals.

    Public Sub ReadObjects(ByVal objectIds As Object, ByVal destFreqInfo As Object, ByRef attr As Object, ByRef vals As Object, ByRef ids As Object) Implements EViewsEdx.IDatabase.ReadObjects
        Return
    End Sub

    Public Sub RenameObject(ByVal srcObjectId As String, ByVal destObjectId As String) Implements EViewsEdx.IDatabase.RenameObject
        Return
    End Sub

    ' This subroutine sets the search result count to -1 in order
    ' to denote that the current search result is invalid.

    Public Sub SearchAbort() Implements EViewsEdx.IDatabase.SearchAbort
        ' The cursor never drops below -1, so SearchNext's test fails until the next search resets
        ' the count.
        searchResults = Nothing
        searchResultCount = -1
    End Sub

    ' This subroutine performs a search and sets the first match in the result
    ' set as the current search result.

    Public Sub SearchByAttributes(ByVal searchExpression As String, ByVal attrNames As String) Implements EViewsEdx.IDatabase.SearchByAttributes
        Dim service As Bloomberglp.Blpapi.Service
        Dim msg As Message
        Dim instruments As Element
        Dim reqstr As Request
        Dim secCode As String
        Dim parenIndex As Integer
        Dim ev As [Event]
        Dim yellowKey As String
        Dim fourLetterYellowKey As String
        Dim results As Element
        Dim elemCount As Integer
        Dim name As String
        Dim timeOutElapsed As Integer
        Dim currentElement As Element
        Dim cntr As Integer

        service = manager.GetInstrumentService

        reqstr = service.CreateRequest("instrumentListRequest")

        ' instrumentListRequest Blpapi fields: query, yellowKeyFilter, maxResults

        reqstr.Set("query", searchExpression + " ")
        yellowKey = manager.lastYellowKeySearch
        ' No filter for an empty sector or "All"; otherwise the sector's four-letter code is
        ' turned into a YK_FILTER_ name.
        If Len(yellowKey) > 0 And yellowKey <> "All" Then
            fourLetterYellowKey = manager.FourLetterYellowKey(yellowKey)
            reqstr.Set("yellowKeyFilter", "YK_FILTER_" & fourLetterYellowKey)
        End If
        reqstr.Set("maxResults", manager.lastMaxItemsReturned)

        manager.session.SendRequest(reqstr, Nothing)

        ' Start search from beginning of search result list

        currentSearchResult = -1
        timeOutElapsed = 0
        Do
            ev = manager.session.NextEvent(manager.timeOutInterval)
            If ev.Type = [Event].EventType.TIMEOUT Then
                timeOutElapsed += manager.timeOutInterval
                If timeOutElapsed > manager.timeOutTotal Then
                    Throw New COMException(manager.timeOutMessage, &H80040845)
                End If
            Else
                timeOutElapsed = 0
            End If
            ' For each message, check for errors and for error fields
            If ev.Type = [Event].EventType.RESPONSE Or ev.Type = [Event].EventType.PARTIAL_RESPONSE Then
                For Each msg In ev
                    If msg.HasElement("responseError") Then
                        instruments = msg.GetElement("responseError")
                        ProcessError(instruments, "Response", "")
                    Else
                        results = msg.GetElement("results")
                        elemCount = results.NumValues
                        ' Each results message replaces the array with one row per returned
                        ' instrument and restarts the count and cursor at 0.
                        searchResults = New String(elemCount - 1, 1) {}
                        currentSearchResult = 0
                        searchResultCount = 0
                        For cntr = 0 To elemCount - 1
                            currentElement = results(cntr)
                            secCode = currentElement.GetElementAsString("security")
                            name = currentElement.GetElementAsString("description")
                            ' Descriptions marked "(Multiple Matches)" are dropped, so rows past
                            ' searchResultCount stay empty; e.g. 10 results with 2 such entries
                            ' leave 8 usable rows.
                            parenIndex = name.IndexOf("(Multiple Matches)")
                            ' Only include unique results
                            If parenIndex < 0 Then
                                searchResults(searchResultCount, 0) = secCode
                                searchResults(searchResultCount, 1) = name
                                searchResultCount = searchResultCount + 1
                            End If
                        Next

                    End If
                Next
            End If
            If ev.Type = [Event].EventType.RESPONSE Then
                Exit Do
            End If
        Loop
    End Sub

    ' This function brings up a browse dialog, stores the entered search
    ' settings and then invokes SearchByAttributes with the entered search text.

    Public Function SearchByBrowser(ByVal browserArgs As Object, ByRef attrNames As String) As Object Implements EViewsEdx.IDatabase.SearchByBrowser
        Dim thisDialog As BrowseDialog

        thisDialog = New BrowseDialog(manager)

        Dim result As DialogResult = thisDialog.ShowDialog
        If result = DialogResult.OK Then
            manager.lastInstrumentSearch = thisDialog.InstrumentSearchText.Text
            ' Stored as a sector name, possibly "All", which SearchByAttributes turns into a
            ' filter or skips.
            manager.lastYellowKeySearch = CStr(thisDialog.SectorList.SelectedItem)
            manager.lastMaxItemsReturned = thisDialog.GetMaxitems
            manager.lastFieldSpecification = thisDialog.fieldSpecification.Text
            manager.lastOverrideSpecification = thisDialog.overrideSpecification.Text
            Dim browserQuery As String = thisDialog.InstrumentSearchText.Text
            SearchByAttributes(browserQuery, "Name,Description")
            attrNames = "Name,Description"
        Else
            Throw New COMException("", &H80040586)
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the next stored result as an object id ready for ReadObject plus a "Description=..."
    ''' attribute string, advancing the cursor; returns False once the cursor reaches
    ''' searchResultCount.
    ''' </summary>
    Public Function SearchNext(ByRef objectId As String, ByRef attr As Object) As Boolean Implements EViewsEdx.IDatabase.SearchNext
        If (currentSearchResult < searchResultCount) Then
            Dim parenPosition As Integer
            Dim yellowKey As String
            objectId = searchResults(currentSearchResult, 0)
            attr = "Description=" & searchResults(currentSearchResult, 1)
            ' A trailing "<key>" is rewritten as a space plus the proper-cased key when the
            ' manager knows it, e.g. "ABC<equity>" becomes "ABC Equity"; unknown keys stay in
            ' angle brackets.
            If Right(objectId, 1) = ">" Then
                parenPosition = objectId.LastIndexOf("<")
                If parenPosition >= 0 Then
                    yellowKey = StrConv(objectId.Substring(parenPosition + 1, objectId.Length - parenPosition - 2), VbStrConv.ProperCase)
                    If manager.IsYellowKey(yellowKey) Then
                        objectId = Left(objectId, parenPosition) + " " + yellowKey
                    End If
                End If
            End If
            ' The field and override texts from the dialog are appended after spaces so
            ' ParseObjectId finds them when the id is read.
            If Len(manager.lastFieldSpecification) > 0 Then
                objectId = objectId + " " + manager.lastFieldSpecification
            End If
            If Len(manager.lastOverrideSpecification) > 0 Then
                objectId = objectId + " " + manager.lastOverrideSpecification
            End If
            currentSearchResult += 1
            Return True
        End If
        Return False
    End Function

    Public Sub SetAttributes(ByVal attr As Object) Implements EViewsEdx.IDatabase.SetAttributes
        Return
    End Sub

    Public Sub WriteObject(ByRef objectId As String, ByVal attr As Object, ByVal vals As Object, ByVal ids As Object, ByVal overwriteMode As EViewsEdx.WriteType) Implements EViewsEdx.IDatabase.WriteObject
        Return
    End Sub

    Public Sub WriteObjects(ByRef errors As Object, ByRef objectIds As Object, ByVal attr As Object, ByVal vals As Object, ByVal ids As Object, ByVal overwriteMode As EViewsEdx.WriteType) Implements EViewsEdx.IDatabase.WriteObjects
        Return
    End Sub

End Class ' Database
