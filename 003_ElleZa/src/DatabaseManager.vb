' Lets EViews read the Bloomberg API as a database through COM. It opens a Bloomberg API session
' and opens its services on first use. It parses EViews object ids, either plain tickers followed
' by trailing name=value overrides or @BDH(...) formulas, into a security, a yellow key, a field
' and an override table. It keeps per-sector default static field lists in defaultStaticFields,
' loads them from a preference string, lets the defaults dialog edit them, and writes them back as
' a string. Field lookups run as synchronous request loops with a timeout. The constructor must
' fill yellowKeys before the field slots are built, and the session must be open before any
' service or field query is used.
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions
Imports EViewsEdx
Imports System.Windows.Forms
Imports System.Drawing
Imports Bloomberglp.Blpapi

''' <summary>
''' With ClassInterfaceType.None, COM clients reach this class only through IDatabaseManager, so any
''' member that must be callable from EViews needs to be on that interface as well as marked
''' Implements here.
''' </summary>
<Guid(DatabaseManager.myGuid),
ComVisible(True),
ClassInterface(ClassInterfaceType.None),
ProgId(DatabaseManager.myProgId)>
Public Class DatabaseManager
    Implements IDatabaseManager

    ''' <summary>
    ''' The class attributes read these two constants, so the registration identity is defined in
    ''' one place; changing either one changes how COM clients find the class.
    ''' </summary>
    Public Const myGuid As String = "25E8E0DB-2947-4206-A749-6E50CEB56086"
    Public Const myProgId As String = "ElleZa.DatabaseManager"

    ''' <summary>
    ''' OpenDb falls back to these values when the server string is empty or has no ":port" part;
    ''' the port also appears in the server= default that GetAttributes advertises.
    ''' </summary>
    Private Const defaultServerHost As String = "localhost"
    Private Const defaultServerPort As Integer = 8194
    ''' <summary>
    ''' The values are in milliseconds: each NextEvent call waits timeOutInterval, and consecutive
    ''' waits are added up against timeOutTotal. With 100 and 30000, the 300th consecutive timeout
    ''' brings the total to 30000, which is still allowed, and the 301st brings it to 30100, which
    ''' throws timeOutMessage.
    ''' </summary>
    Public timeOutInterval As Integer = 100
    Public timeOutTotal As Integer = 30000
    Public timeOutMessage As String = "Server is not responding"
    ''' <summary>
    ''' Parsed by SetAttributePreferencesFromString. Sectors are separated by ';', and each has a
    ''' key, then ':', then comma-separated mnemonics, each with an optional attribute label in
    ''' parentheses. Keys must be "All" or an entry of yellowKeys. GetAttributes applies this string
    ''' only while preferencesInitialized is still False.
    ''' </summary>
    Private Const defaultPreferences As String = _
        "All:SECURITY_TYP(Security Type),CRNCY(Currency);" & _
        "Govt:SECURITY_DES(Description),ISSUER,ISSUE_DT(Issue Date),MATURITY,CPN(Coupon),CPN_TYP(Coupon Type),CPN_FREQ(Coupon Freq);" & _
        "Corp:SECURITY_DES(Description),ISSUER,ISSUE_DT(Issue Date),MATURITY,CPN(Coupon),CPN_TYP(Coupon Type),CPN_FREQ(Coupon Freq);" & _
        "M-Mkt:SECURITY_DES(Description),ISSUER,ISSUE_DT(Issue Date),MATURITY,CPN(Coupon),CPN_TYP(Coupon Type),CPN_FREQ(Coupon Freq);" & _
        "Mtge:SECURITY_DES(Description),ISSUER,ISSUE_DT(Issue Date),MATURITY,CPN(Coupon),CPN_TYP(Coupon Type),CPN_FREQ(Coupon Freq);" & _
        "Muni:SECURITY_DES(Description),ISSUER,ISSUE_DT(Issue Date),MATURITY,CPN(Coupon),CPN_TYP(Coupon Type),CPN_FREQ(Coupon Freq);" & _
        "Equity:NAME(Description),ISSUER;" & _
        "Comdty:NAME(Description);" & _
        "Index:LONG_COMP_NAME(Description),INDX_SOURCE(Source),INDX_UNITS(Units),SEASONALITY_AND_TRANSFORMATION(Transform),DES_NOTES(Remarks);" & _
        "Curncy:LONG_COMP_NAME(Description)"

    ''' <summary>
    ''' The order of yellowKeys sets the numbering used everywhere else: YellowKeyNumber returns the
    ''' index in this list, and defaultStaticFields stores entry k in slot k+1.
    ''' </summary>
    Public yellowKeys As ArrayList
    Public excelOptions As ArrayList
    ''' <summary>
    ''' Each slot holds a String() or Nothing. Slot 0 is the "All" list and slot k+1 belongs to
    ''' yellowKeys(k), so the 11 yellow keys give 12 slots.
    ''' </summary>
    Public defaultStaticFields As ArrayList
    ''' <summary>
    ''' SetPreferences sets this flag and GetAttributes reads it, so the built-in defaults never
    ''' overwrite a preference string that was supplied earlier.
    ''' </summary>
    Public preferencesInitialized As Boolean = False
    ''' <summary>
    ''' GetRefService, GetInstrumentService and GetFieldService call methods on this field without
    ''' checking it, so OpenSession has to have succeeded before any of them runs.
    ''' </summary>
    Public session As Bloomberglp.Blpapi.Session
    ''' <summary>
    ''' The services are cached per session; Close clears them so that a new session opens its own.
    ''' </summary>
    Dim refService As Bloomberglp.Blpapi.Service
    Dim instrumentService As Bloomberglp.Blpapi.Service
    Dim fieldService As Bloomberglp.Blpapi.Service
    Public notHistoricalFieldTable As New HashSet(Of String) 'contains all of the field names
    ' that appear in BDH and BDP field strings, but are known not to be valid in BDH sources
    Public lastInstrumentSearch As String
    Public lastYellowKeySearch As String
    Public lastMaxItemsReturned As Integer = 25
    Public lastFieldSpecification As String
    Public lastOverrideSpecification As String

    ''' <summary>
    ''' Does nothing if a session already exists, so it is safe to call repeatedly. The server and
    ''' port are passed through unchanged; OpenDb has already worked out the defaults.
    ''' </summary>
    Sub OpenSession(server As String, port As Integer)
        If session Is Nothing Then
            Dim newSession As Bloomberglp.Blpapi.Session
            Dim m_sessionOptions As New Bloomberglp.Blpapi.SessionOptions
            Dim opened As Boolean

            m_sessionOptions.ServerHost = server ' "localhost"
            m_sessionOptions.ServerPort = port   ' 8194
            newSession = New Bloomberglp.Blpapi.Session(m_sessionOptions)
            ' The session is stored only after Start succeeds, so a failed attempt leaves session
            ' as Nothing and the next call tries again from the start.
            opened = newSession.Start()
            If (Not opened) Then
                Throw New COMException("Unable to open session. Please verify that the Bloomberg Professional software has been installed on this machine and that the Bloomberg Communication Server is listening on the specified port.", &H80040845)
            End If
            session = newSession
            ' Opening the reference data service here makes a missing service fail at open time
            ' instead of at the first request.
            GetRefService()
        End If
    End Sub

    ''' <summary>
    ''' Opens "//blp/refdata" once per session and returns the cached handle after that; if the open
    ''' fails, a COMException is thrown and nothing is cached.
    ''' </summary>
    Function GetRefService() As Bloomberglp.Blpapi.Service
        If refService Is Nothing Then
            Dim opened As Boolean = session.OpenService("//blp/refdata")

            If (Not opened) Then
                Throw New COMException("Unable to open reference data service", &H80040845)
            End If
            refService = session.GetService("//blp/refdata")
        End If
        Return refService
    End Function

    ''' <summary>
    ''' Works the same way as GetRefService, but for "//blp/instruments".
    ''' </summary>
    Function GetInstrumentService() As Bloomberglp.Blpapi.Service
        If instrumentService Is Nothing Then
            Dim opened As Boolean = session.OpenService("//blp/instruments")

            If (Not opened) Then
                Throw New COMException("Unable to open instrument list service", &H80040845)
            End If
            instrumentService = session.GetService("//blp/instruments")
        End If
        Return instrumentService
    End Function

    ''' <summary>
    ''' Works the same way as GetRefService, but for "//blp/apiflds". GetFieldInfo and
    ''' SearchFieldInfo both get the field service from here.
    ''' </summary>
    Function GetFieldService() As Bloomberglp.Blpapi.Service
        If fieldService Is Nothing Then
            Dim opened As Boolean = session.OpenService("//blp/apiflds")

            If (Not opened) Then
                Throw New COMException("Unable to open field service", &H80040845)
            End If
            fieldService = session.GetService("//blp/apiflds")
        End If
        Return fieldService
    End Function

    ''' <summary>
    ''' Clears the cached services before stopping the session, so none of them outlives the session
    ''' it came from. Calling Close when no session is open only resets the caches.
    ''' </summary>
    Sub Close() Implements IDatabaseManager.Close
        refService = Nothing
        instrumentService = Nothing
        fieldService = Nothing
        If session IsNot Nothing Then
            session.Stop()
            session = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Always ends by throwing a COMException, so any request loop that calls it is abandoned at
    ''' that message.
    ''' </summary>
    Sub ProcessError(exception As Bloomberglp.Blpapi.Element, elementType As String, elementValue As String)
        Dim message As String
        Dim description As String
        Dim category As String
        Dim subcat As String

        Dim errorCode As Integer = exception.GetElementAsInt32("code")
        message = exception.GetElementAsString("message")
        category = exception.GetElementAsString("category")
        ' A subcategory such as "BAD_FLD" becomes "Bad Fld". NOT_APPLICABLE_TO_HIST_DATA, and any
        ' error without a subcategory, uses the server's message text instead.
        If exception.HasElement("subcategory") Then
            subcat = exception.GetElementAsString("subcategory")
            If subcat <> "NOT_APPLICABLE_TO_HIST_DATA" Then
                subcat = StrConv(subcat.Replace("_", " "), VbStrConv.ProperCase)
                description = subcat
            Else
                description = message
            End If
        Else
            description = message
        End If
        ' elementValue is appended after a space; the field service callers pass "", so their text
        ' ends in a single trailing space.
        Throw New COMException(description & " " & elementValue, &H80040845)
    End Sub

    ''' <summary>
    ''' Runs again without effect once the list exists, which lets IsYellowKey and GetDatabaseIds
    ''' call it freely.
    ''' </summary>
    Private Sub FillYellowKeys()
        'this procedure initializes the list of valid yellow keys
        If yellowKeys Is Nothing Then
            yellowKeys = New ArrayList
            yellowKeys.Add("Govt")
            yellowKeys.Add("Corp")
            yellowKeys.Add("Mtge")
            yellowKeys.Add("M-Mkt")
            yellowKeys.Add("Muni")
            yellowKeys.Add("Pfd")
            yellowKeys.Add("Equity")
            yellowKeys.Add("Comdty")
            yellowKeys.Add("Index")
            yellowKeys.Add("Curncy")
            yellowKeys.Add("Client")
        End If
    End Sub

    ''' <summary>
    ''' The inverse of YellowKeyNumber for -1 through 10. Any other index falls outside the
    ''' ArrayList and throws.
    ''' </summary>
    Function YellowKeyText(index As Integer) As String
        Dim keyText As String
        'convert a yellow key number to a string
        If index = -1 Then
            keyText = "All"
        Else
            keyText = yellowKeys(index)
        End If
        Return keyText
    End Function


    ''' <summary>
    ''' Returns -1 for "All", 0 to 10 for a known key and -2 for anything else, so callers can use
    ''' "&gt;= -1" as the test for valid. The match is case-sensitive.
    ''' </summary>
    Private Function YellowKeyNumber(yellowKeyText As String) As Integer
        Dim yellowKeyNum As Integer

        If yellowKeyText = "All" Then
            yellowKeyNum = -1
        Else
            yellowKeyNum = yellowKeys.IndexOf(yellowKeyText)
            If yellowKeyNum < 0 Then yellowKeyNum = -2
        End If
        Return yellowKeyNum
    End Function

    ''' <summary>
    ''' ticker is ByRef because the short aliases are rewritten to their canonical form, for example
    ''' "Cmdty" becomes "Comdty". Matching is case-sensitive, so callers convert to proper case
    ''' first. A Nothing argument returns False.
    ''' </summary>
    Function IsYellowKey(ByRef ticker As String) As Boolean
        FillYellowKeys()
        If yellowKeys.Contains(ticker) Then
            Return True
        ElseIf ticker = "Crncy" Then
            ticker = "Curncy"
            Return True
        ElseIf ticker = "Cmdty" Then
            ticker = "Comdty"
            Return True
        ElseIf ticker = "Mmkt" Then
            ticker = "M-Mkt"
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' These names are options for the spreadsheet add-in, not field overrides. The BDH parser in
    ''' ParseObjectId uses this list to leave them out of the override table.
    ''' </summary>
    Private Sub FillExcelOptions()
        'this procedure initializes the list of Bloomberg Excel Add-In override options
        If excelOptions Is Nothing Then
            excelOptions = New ArrayList
            excelOptions.Add("ARRAY")
            excelOptions.Add("CDR")
            excelOptions.Add("COLS")
            excelOptions.Add("DATEFORMAT")
            excelOptions.Add("DTFMT")
            excelOptions.Add("DATES")
            excelOptions.Add("DTS")
            excelOptions.Add("DAYS")
            excelOptions.Add("DIRECTION")
            excelOptions.Add("DIR")
            excelOptions.Add("ORIENTATION")
            excelOptions.Add("FACTOR")
            excelOptions.Add("FILL")
            excelOptions.Add("PERIOD")
            excelOptions.Add("PER")
            excelOptions.Add("POINTS")
            excelOptions.Add("ROWS")
            excelOptions.Add("SORT")
            excelOptions.Add("TZ")
        End If
    End Sub


    ''' <summary>
    ''' The comparison ignores case because the name is uppercased first, so "per" matches "PER".
    ''' The argument itself is not changed.
    ''' </summary>
    Function IsExcelOption(ByRef optname As String) As Boolean
        FillExcelOptions()
        Dim caseOptname As String = StrConv(optname, VbStrConv.Uppercase)
        If excelOptions.Contains(caseOptname) Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' For example, "Equity" gives "EQTY", and keys without a special case are only uppercased, so
    ''' "Govt" gives "GOVT".
    ''' </summary>
    Function FourLetterYellowKey(yellowKeyText As String) As String
        'convert from the two-letter Bloomberg table names to the four-letter names used in the @BDP field strings
        Dim yellowKey As String
        If yellowKeyText = "M-Mkt" Then
            yellowKey = "MMKT"
        ElseIf yellowKeyText = "Pfd" Then
            yellowKey = "PRFD"
        ElseIf yellowKeyText = "Equity" Then
            yellowKey = "EQTY"
        ElseIf yellowKeyText = "Comdty" Then
            yellowKey = "CMDT"
        ElseIf yellowKeyText = "Curncy" Then
            yellowKey = "CURR"
        ElseIf yellowKeyText = "Index" Then
            yellowKey = "INDX"
        ElseIf yellowKeyText = "Client" Then
            yellowKey = "CLNT"
        Else
            yellowKey = StrConv(yellowKeyText, VbStrConv.Uppercase)
        End If
        Return yellowKey
    End Function

    ''' <summary>
    ''' Converts the key to a slot through YellowKeyNumber: "All" maps to slot 0 and "Equity" (index
    ''' 6) to slot 7. The stored array itself is returned, not a copy. The result is Nothing for an
    ''' unknown key and also for a slot that has no list.
    ''' </summary>
    Function StaticFieldListByYellowKey(yellowKeyText As String) As String()
        Dim keyNumber As Integer = YellowKeyNumber(yellowKeyText)
        If keyNumber >= -1 Then
            Return DirectCast(defaultStaticFields(keyNumber + 1), String())
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' F1 maps to "All", and F2 to F12 follow the order of yellowKeys, so F(n+2) matches
    ''' yellowKeys(n); any other key returns Nothing.
    ''' </summary>
    Function FunctionKeyToYellowKey(keyCode As System.Windows.Forms.Keys) As String
        Dim yellowKeyText As String
        'converts a function key to a yellow key
        If keyCode = Keys.F1 Then
            yellowKeyText = "All"
        ElseIf keyCode = Keys.F2 Then
            yellowKeyText = "Govt"
        ElseIf keyCode = Keys.F3 Then
            yellowKeyText = "Corp"
        ElseIf keyCode = Keys.F4 Then
            yellowKeyText = "Mtge"
        ElseIf keyCode = Keys.F5 Then
            yellowKeyText = "M-Mkt"
        ElseIf keyCode = Keys.F6 Then
            yellowKeyText = "Muni"
        ElseIf keyCode = Keys.F7 Then
            yellowKeyText = "Pfd"
        ElseIf keyCode = Keys.F8 Then
            yellowKeyText = "Equity"
        ElseIf keyCode = Keys.F9 Then
            yellowKeyText = "Comdty"
        ElseIf keyCode = Keys.F10 Then
            yellowKeyText = "Index"
        ElseIf keyCode = Keys.F11 Then
            yellowKeyText = "Curncy"
        ElseIf keyCode = Keys.F12 Then
            yellowKeyText = "Client"
        Else
            yellowKeyText = Nothing
        End If
        Return yellowKeyText
    End Function
    ''' <summary>
    ''' Builds one Nothing slot for "All" plus one for each yellow key. This depends on
    ''' FillYellowKeys having run first, which the constructor guarantees.
    ''' </summary>
    Private Sub LoadDefaultStaticFields()
        'if my static fields have not been loaded, do so now
        Dim dflt As Object
        Dim key As Object
        If defaultStaticFields Is Nothing Then
            'load the default list of static fields
            defaultStaticFields = New ArrayList()
            dflt = Nothing
            defaultStaticFields.Add(dflt)

            For Each key In yellowKeys
                dflt = Nothing
                defaultStaticFields.Add(dflt)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Makes a deep copy: every String() is copied element by element, so changes made in place to
    ''' the stored arrays do not reach the backup. Nothing slots stay Nothing.
    ''' </summary>
    Private Function CloneDefaultFields() As Object
        'make a copy of our defaultStaticFields so we can restore if user clicks Cancel
        Dim newList As Object = New ArrayList()
        For Each element As Object In defaultStaticFields
            Dim listArray As String() = DirectCast(element, String())
            Dim newListArray As String() = Nothing
            If listArray IsNot Nothing Then
                ReDim newListArray(0 To listArray.Count - 1)
                For i As Integer = 0 To listArray.Count - 1
                    newListArray(i) = listArray(i)
                Next
            End If
            newList.Add(newListArray)
        Next
        Return newList
    End Function

    ''' <summary>
    ''' The order matters: LoadDefaultStaticFields loops over yellowKeys, so that list must exist
    ''' before it runs.
    ''' </summary>
    Sub New()
        FillYellowKeys()
        LoadDefaultStaticFields()
    End Sub

    ''' <summary>
    ''' Replaces the first "&lt;n/d&gt;" eighth with its decimal, for example "T 4&lt;1/2&gt;
    ''' 05/15/20 Govt" becomes "T 4.5 05/15/20 Govt". The text is returned unchanged if there is no
    ''' closing "&gt;" or the fraction is not an eighth. Only the first pair of brackets is
    ''' examined.
    ''' </summary>
    Function ReplaceFractions(fractionId As String) As String
        Dim pos As Integer
        pos = fractionId.IndexOf("<")
        If pos >= 0 Then
            Dim endpos As Integer = fractionId.IndexOf(">", pos + 1)
            If endpos >= 0 Then
                Dim fraction As String = fractionId.Substring(pos + 1, endpos - pos - 1)
                Dim decimal_frac As String
                If fraction = "1/8" Then
                    decimal_frac = ".125"
                ElseIf fraction = "1/4" Then
                    decimal_frac = ".25"
                ElseIf fraction = "3/8" Then
                    decimal_frac = ".375"
                ElseIf fraction = "1/2" Then
                    decimal_frac = ".5"
                ElseIf fraction = "5/8" Then
                    decimal_frac = ".625"
                ElseIf fraction = "3/4" Then
                    decimal_frac = ".75"
                ElseIf fraction = "7/8" Then
                    decimal_frac = ".875"
                Else
                    decimal_frac = ""
                End If
                If Len(decimal_frac) > 0 Then  'convert the fraction to decimals
                    fractionId = Left(fractionId, pos) & decimal_frac & fractionId.Substring(endpos + 1)
                End If
            End If
        End If
        Return fractionId
    End Function

    ''' <summary>
    ''' Removes one pair of enclosing double quotes, so "\"ibm us equity\"" becomes ibm us equity; a
    ''' string with only one quote, or shorter than two characters, is returned as it is.
    ''' </summary>
    Private Function StripQuotes(ByRef val As String) As String
        If Len(val) >= 2 And Left(val, 1) = """" And Right(val, 1) = """" Then
            Return val.Substring(1, Len(val) - 2)
        Else
            Return val
        End If
    End Function
    ''' <summary>
    ''' Splits an EViews object id into its parts. The ticker is returned, and securityName,
    ''' yellowKeyName, fieldName and overrideTable are filled through ByRef. Results from the two
    ''' recognised forms return early; everything else reaches the default-key fallback at the end.
    ''' </summary>
    Function ParseObjectId(ByRef securityName As String, _
                           ByRef yellowKeyName As String, _
                           ByRef fieldName As String, _
                           ByRef overrideTable As Hashtable, _
                           objectId As String, ByRef defaultKey As String) _
                           As Object

        ' Handles an id that arrived wrapped in quotes, such as "\"IBM US Equity\"", so the
        ' formula and space checks below see the bare text.
        If Len(objectId) >= 2 And Left(objectId, 1) = """" And Right(objectId, 1) = """" Then
            objectId = Mid(objectId, 2, Len(objectId) - 2)
        End If

        objectId = ReplaceFractions(objectId)

        ' The caller's table is reused if one is passed, and cleared first, so overrides from a
        ' previous parse never carry over.
        If overrideTable Is Nothing Then
            overrideTable = New Hashtable
        Else
            overrideTable.Clear()
        End If
        Dim object_length As Integer
        Dim pos1 As Integer
        Dim tickerName As String = Nothing
        ' Handles the @BDH( ... ) form. For @BDH("ibm us equity","dx046"), the ticker is ibm us
        ' equity, the security is ibm us, the yellow key is Equity and the field is dx046.
        If Left(objectId, 5) = "@BDH(" And Right(objectId, 1) = ")" Then
            'looks like we have a BDH function, and the series name may be specified as
            ' series show_syntaxBDH("ibm us equity", "dx046")
            Dim fieldSpec As String = objectId.Substring(5, Len(objectId) - 6)
            ' Doubled quotes (the escaped form inside a quoted string) are collapsed first, so
            ' StripQuotes can then remove each argument's own quotes.
            fieldSpec = fieldSpec.Replace("""""", """")
            ' The split is a plain comma split, so a comma inside a quoted argument also starts a
            ' new argument.
            Dim fields As String() = fieldSpec.Split(","c)
            Dim numFields As Integer = fields.Count()
            If numFields >= 1 Then
                tickerName = StripQuotes(fields(0))
                ' Only the last word can be a yellow key. A ticker without a space leaves
                ' securityName and yellowKeyName as the caller passed them.
                Dim spacePos As Integer = tickerName.LastIndexOf(" ")
                If spacePos > 0 Then
                    Dim yellowKey = StrConv(tickerName.Substring(spacePos + 1), VbStrConv.ProperCase)
                    If Me.IsYellowKey(yellowKey) Then
                        yellowKeyName = yellowKey
                        securityName = Left(tickerName, spacePos)
                    Else
                        yellowKeyName = ""
                        securityName = tickerName
                    End If
                End If
                If numFields >= 2 Then
                    fieldName = StripQuotes(fields(1))
                    ' PX_LAST is the default series, so fieldName is cleared for it; the
                    ' comparison is case-sensitive, so "px_last" is kept.
                    If fieldName = "PX_LAST" Then fieldName = Nothing
                    If numFields >= 5 Then 'element 2 is the start date, and element 3 is end date, so skip those
                        For Index As Integer = 4 To numFields - 1
                            Dim field As String = StripQuotes(fields(Index))
                            Dim eqPos As Integer = field.IndexOf("=")
                            If eqPos > 0 Then
                                Dim overrideName As String = Left(field, eqPos)
                                Dim overrideValue As String = field.Substring(eqPos + 1)
                                ' Add-in options such as "PER=CM" are skipped and only real
                                ' overrides are stored. Hashtable.Add throws if the same override
                                ' name appears twice.
                                If Not Me.IsExcelOption(overrideName) Then
                                    overrideTable.Add(overrideName, overrideValue)
                                End If
                            End If
                        Next
                    End If
                End If
            End If
            Return tickerName
        End If
        object_length = Len(objectId)

        ' Removes trailing name=value tokens from the right. For "IBM US EQUITY X100
        ' P_LAST=DAILY", it stores P_LAST=DAILY and then stops at X100 because that token has no
        ' '='.
        pos1 = objectId.LastIndexOf(" ")
        While pos1 > 0 'for each space character from end to beginning .....
            Dim optionPart As String = objectId.Substring(pos1 + 1, object_length - (pos1 + 1)) 'capture the part after the space
            Dim eqPos As Integer = optionPart.IndexOf("=")  'if it looks like an option....
            ' A token with no '=', or one that starts with '=', ends the scan; every token to its
            ' left is part of the security text.
            If eqPos <= 0 Then Exit While 'not an option, so we are done
            Dim overrideName As String = Left(optionPart, eqPos)
            Dim overrideValue As String = optionPart.Substring(eqPos + 1)
            overrideTable.Add(overrideName, overrideValue)
            ' it's an option.  Probably.  But, just in case, ....
            object_length = pos1 ' ..... look for another option before this one
            pos1 = objectId.LastIndexOf(" ", pos1 - 1)
        End While
        ' See if it matches securities that HAVE options
        objectId = Trim(Left(objectId, object_length))
        Dim firstSpacePos As Integer
        Dim secondSpacePos As Integer
        ' After the options are removed, the last word is a field candidate and the word before it
        ' may be a yellow key.
        firstSpacePos = objectId.LastIndexOf(" ")
        If firstSpacePos > 0 Then
            fieldName = StrConv(objectId.Substring(firstSpacePos + 1), VbStrConv.ProperCase)
            Dim firstWord As String = Nothing
            secondSpacePos = objectId.LastIndexOf(" ", firstSpacePos - 1)
            If secondSpacePos > 0 Then
                firstWord = StrConv(objectId.Substring(secondSpacePos + 1, firstSpacePos - secondSpacePos - 1), VbStrConv.ProperCase)
            End If
            ' This case handles "ibm us equity": the last word becomes "Equity", which is a yellow
            ' key, and "Us" is not, so the ticker is the whole text, the security is "ibm us" and
            ' the field is left empty.
            If Not Me.IsYellowKey(firstWord) AndAlso Me.IsYellowKey(fieldName) Then
                'possibly (entered with spaces in the name) ibm us equity x100
                ' handle this form
                tickerName = objectId
                securityName = Left(objectId, firstSpacePos)
                yellowKeyName = fieldName
                fieldName = ""
                Return tickerName
            ElseIf Me.IsYellowKey(firstWord) Then
                ' possibly (entered with spaces in the name, and an option) IBM US EQUITY X100 P_LAST=DAILY
                tickerName = Left(objectId, firstSpacePos)
                securityName = Left(objectId, secondSpacePos)
                yellowKeyName = firstWord
                fieldName = fieldName.ToUpper
                Return tickerName
            End If
        End If

        ' The fallback: the id did not end in a recognised yellow key or a key-plus-field pair.
        fieldName = ""
        If Len(defaultKey) > 0 Then

            ' The search only runs when a default key is supplied. It looks for " Govt", " Corp"
            ' and so on anywhere after the first character, with case-sensitive matching.
            For Each test_yellow_key As Object In yellowKeys
                If objectId.IndexOf(" " & test_yellow_key) > 0 Then
                    yellowKeyName = test_yellow_key
                    Exit For
                End If
            Next
        End If
        ' yellowKeyName is ByRef, so a non-empty value passed in by the caller also selects this
        ' branch, which keeps the id as it is and clears the key.
        If Len(yellowKeyName) > 0 Then
            tickerName = objectId
            securityName = objectId
            yellowKeyName = ""
            fieldName = ""
        Else
            ' For example, "IBM US" with defaultKey "Equity" gives the ticker "IBM US Equity" and
            ' the security "IBM US".
            tickerName = objectId & " " & defaultKey
            securityName = objectId
            yellowKeyName = defaultKey ' so the sector's static fields are asked for too
        End If
        Return tickerName
    End Function
    Sub AdjustSearchNamePattern(ByRef objectIdPattern As String) Implements IDatabaseManager.AdjustSearchNamePattern
        Dim pos As Integer
        pos = 1
    End Sub
   
    ''' <summary>
    ''' Serialises defaultStaticFields back into the format that SetAttributePreferencesFromString
    ''' reads. For example, with slot 0 holding SECURITY_TYP(Security Type),CRNCY(Currency) and slot
    ''' 7 holding NAME(Description),ISSUER, the result is "All:SECURITY_TYP(Security
    ''' Type),CRNCY(Currency);Equity:NAME(Description),ISSUER". Nothing slots and empty slots are
    ''' left out.
    ''' </summary>
    Function GetAttributePreferenceString() As String
        Dim stringList As String()
        Dim stringArray As String()
        Dim total As Integer = 0
        For Each element As Object In defaultStaticFields
            If element IsNot Nothing Then
                stringArray = DirectCast(element, String())
                If stringArray.Count > 0 Then
                    total += 1
                End If
            End If
        Next

        ' The first pass only counts lists so this array can be sized exactly. If no list is
        ' non-empty, the array has length zero and the join returns "".
        ReDim stringList(0 To total - 1)
        Dim i As Integer = 0
        total = 0
        For Each element As Object In defaultStaticFields
            If element IsNot Nothing Then
                stringArray = DirectCast(element, String())
                If stringArray.Count > 0 Then
                    Dim nextString As String = String.Join(",", stringArray)
                    ' i counts every slot, including the skipped ones, so i - 1 maps slot 0 to
                    ' "All" and slot 1 to "Govt".
                    stringList(total) = YellowKeyText(i - 1) & ":" & nextString
                    total += 1
                End If
            End If
            i += 1
        Next

        GetAttributePreferenceString = String.Join(";", stringList)
    End Function

    ''' <summary>
    ''' Shows the defaults dialog over this manager's state. OK returns True and writes the
    ''' serialised lists to prefs. Cancel returns False and leaves prefs unchanged.
    ''' </summary>
    Function ConfigurePreferences(server As String, _
                                  username As String, _
                                  password As String, _
                                  ByRef prefs As String) As Boolean Implements IDatabaseManager.ConfigurePreferences

        Dim defaultFieldsWnd As defaultFieldsDialog
        Dim backup As Object

        ' The dialog looks fields up on the terminal, so the session opens first, as OpenDb opens it.
        OpenDb("None", OpenCreateMode.OpenExisting, ReadWriteMode.ReadOnly, server, username, password)
        defaultFieldsWnd = New defaultFieldsDialog(Me)
        ' The backup is taken before the dialog opens, so whatever the lists look like after a
        ' cancel, the earlier state can be put back.
        backup = CloneDefaultFields()
        Dim result = defaultFieldsWnd.ShowDialog()
        ' The dialog is disposed right after its result is read, so every later step depends only
        ' on result.
        defaultFieldsWnd.Dispose()
        If result = DialogResult.OK Then
            'save the static lists and return a preference string
            prefs = GetAttributePreferenceString()
            ConfigurePreferences = True
        Else
            'restore the static lists we saved before we changed them
            defaultStaticFields = DirectCast(backup, ArrayList)
            ConfigurePreferences = False
        End If
    End Function
    ''' <summary>
    ''' Removes from every sector list any entry that also appears in the "All" list. For example,
    ''' if All holds CRNCY(Currency), the Govt list [SECURITY_DES(Description), CRNCY(Currency)]
    ''' becomes [SECURITY_DES(Description)].
    ''' </summary>
    Sub DoAllListCleanup()
        Dim newField As String
        Dim count As Integer
        Dim allFields As String() = DirectCast(defaultStaticFields(0), String())
        If allFields IsNot Nothing Then
            If allFields.Count > 0 Then
                ' remove fields from ALL from every other field (BLANK shows up as all)
                For i As Integer = 1 To defaultStaticFields.Count - 1
                    count = 0
                    Dim fields As String() = DirectCast(defaultStaticFields(i), String())
                    If fields IsNot Nothing Then
                        For j As Integer = 0 To fields.Count - 1
                            newField = fields(j)
                            ' The match is exact and case-sensitive on the whole entry, label
                            ' included, so CRNCY and CRNCY(Currency) do not count as duplicates.
                            If allFields.Contains(newField) Then
                                fields(j) = ""
                                count += 1
                            End If
                        Next
                        If count > 0 Then 'removed at least one
                            ' Matched entries are first set to "" and then compacted into an array
                            ' that is count entries shorter. A list that loses every entry becomes
                            ' a zero-length array, not Nothing.
                            Dim newArray(0 To fields.Count - 1 - count) As String
                            Dim k As Integer = 0
                            For Each item In fields
                                If Len(item) > 0 Then
                                    newArray(k) = item
                                    k += 1
                                End If
                            Next
                            defaultStaticFields(i) = newArray
                        End If
                    End If
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Splits a "FIELD(label)" spec: "ISSUE_DT(Issue Date)" returns "ISSUE_DT" and sets eviewsName
    ''' to "Issue Date". A spec without "(" returns itself and sets eviewsName to Nothing. The last
    ''' character is assumed to be ")" and is dropped.
    ''' </summary>
    Function SplitFieldSpec(ByRef eviewsName As String, fieldSpec As String) As String
        Dim pos As Integer
        Dim BloombergTicker As String
        pos = fieldSpec.IndexOf("(")
        If pos >= 0 Then
            BloombergTicker = Left(fieldSpec, pos)
            eviewsName = fieldSpec.Substring(pos + 1, Len(fieldSpec) - pos - 2)
        Else
            BloombergTicker = fieldSpec
            eviewsName = Nothing
        End If
        Return BloombergTicker
    End Function

    ''' <summary>
    ''' Parses the preference format shown in defaultPreferences. Sections without ':' or with an
    ''' unknown key are skipped silently. The first invalid name shows a message box and returns
    ''' False.
    ''' </summary>
    Function SetAttributePreferencesFromString(prefs As String, validateOnly As Boolean) As Boolean 'validates that
        'we can parse it.  If validateOnly is False, it also saves the values
        Dim fields As String()
        ' Names and labels may contain only letters, digits, underscores and spaces; this also
        ' rejects a stray "(" that has no matching ")".
        Dim fieldRegex As New Regex("^[0-9A-Za-z_ ]+$")
        prefs = prefs.Trim
        ' Only one trailing ';' is removed. Any other empty section has no ':' and is skipped.
        If Right(prefs, 1) = ";" Then
            prefs = Left(prefs, Len(prefs) - 1)
        End If
        Dim allLists As New ArrayList
        Dim total As Integer = 0
        fields = prefs.Split(";"c)
        For Each item As String In fields
            Dim ch As Integer = item.IndexOf(":")
            If ch >= 0 Then
                Dim yellowKeyText As String = Left(item, ch).Trim
                ' The key is converted to proper case before the lookup, so "equity:" and
                ' "EQUITY:" both reach the Equity slot.
                Dim yellowKeyCode = YellowKeyNumber(StrConv(yellowKeyText, VbStrConv.ProperCase))
                If yellowKeyCode >= -1 Then ' is defining the fields for a valid yellowKey
                    Dim fieldList As String = item.Substring(ch + 1)
                    ' Empty items are collapsed, so ",NAME,,ISSUER," becomes "NAME,ISSUER" before
                    ' the split.
                    While fieldList.IndexOf(",,") >= 0
                        fieldList = fieldList.Replace(",,", ",")
                    End While
                    fieldList = fieldList.Trim(","c)
                    If Len(fieldList) > 0 Then
                        Dim fieldNames As String() = fieldList.Split(","c)
                        For i As Integer = 0 To fieldNames.Count - 1
                            Dim fieldName As String
                            Dim ePos As Integer
                            fieldName = fieldNames(i)
                            fieldName = fieldName.Trim
                            ePos = fieldName.IndexOf("(")
                            ' In the FIELD(label) form, the mnemonic is uppercased and the label
                            ' keeps its case, giving "NAME(Description)" from "name ( Description
                            ' )".
                            If ePos >= 0 And Right(fieldName, 1) = ")" Then
                                ' assume they are saying something like this : FIELDNAME(eviewsname)
                                Dim f_mnemonic = Left(fieldName, ePos).Trim.ToUpper
                                Dim f_attr = fieldName.Substring(ePos + 1, Len(fieldName) - ePos - 2).Trim
                                If (Not fieldRegex.IsMatch(f_mnemonic)) Then
                                    MsgBox(f_mnemonic & " is not a valid Bloomberg field name", MsgBoxStyle.Exclamation)
                                    ' In save mode, the slots stored before this point keep their
                                    ' new lists, because nothing is rolled back.
                                    Return False
                                End If
                                If (Not fieldRegex.IsMatch(f_attr)) Then
                                    MsgBox(f_attr & " is not a valid EViews attribute name", MsgBoxStyle.Exclamation)
                                    Return False
                                End If
                                fieldName = f_mnemonic & "(" & f_attr & ")"
                            Else
                                fieldName = fieldName.ToUpper
                                If (Not fieldRegex.IsMatch(fieldName)) Then
                                    MsgBox(fieldName & " is not a valid Bloomberg field name", MsgBoxStyle.Exclamation)
                                    Return False
                                End If
                            End If
                            fieldNames(i) = fieldName
                        Next
                        ' In save mode each list goes straight into its slot. Validate mode only
                        ' collects the names so they can be checked against the field service
                        ' below.
                        If Not validateOnly Then
                            defaultStaticFields(yellowKeyCode + 1) = fieldNames
                        Else
                            allLists.Add(fieldNames)
                            total += fieldNames.Count
                        End If
                    ElseIf Not validateOnly Then
                        ' An empty field list in save mode clears that sector's slot to Nothing.
                        defaultStaticFields(yellowKeyCode + 1) = Nothing
                    End If
                End If
            End If
        Next
        If Not validateOnly Then
            ' Entries duplicated in "All" are removed only when saving; validation leaves the
            ' lists as written.
            DoAllListCleanup()
        Else
            ' make sure everything is a valid field
            Dim tempArray As String() = New String(0 To total - 1) {}
            Dim i As Integer = 0
            For Each item As Object In allLists
                For Each fieldName As String In item
                    Dim ep As Integer = fieldName.IndexOf("(")
                    If ep >= 0 Then
                        fieldName = Left(fieldName, ep)
                    End If
                    fieldName = fieldName.Trim.ToUpper
                    ' Labels are removed and names uppercased, so NAME(Description) in two sectors
                    ' is checked only once.
                    If Not tempArray.Contains(fieldName) Then
                        tempArray(i) = fieldName.Trim
                        i += 1
                    End If
                Next
            Next
            ' now slice it down to size
            ReDim Preserve tempArray(0 To i - 1)
            ' This needs an open session, because GetFieldInfo gets the field service from it.
            ' With no names at all, GetFieldInfo returns an empty array without any request.
            Dim getAllInfo = GetFieldInfo(tempArray, False, False)
            For Each info In getAllInfo
                ' Names that the service reports with a fieldError never reach the line that sets
                ' isValid to True, so they fail this check.
                If info.isValid = False Then
                    MsgBox(info.mnemonic & " is not a valid Bloomberg field name", MsgBoxStyle.Exclamation)
                    Return False
                End If
            Next
        End If
        Return True
    End Function
    ''' <summary>
    ''' Empty strings and strings starting with "{" are ignored. Otherwise the string is saved and
    ''' the flag is set even if parsing stopped at an invalid name, because the return value is not
    ''' checked.
    ''' </summary>
    Sub SetPreferences(prefs As String) Implements IDatabaseManager.SetPreferences
        If Len(prefs) > 0 And Not prefs.StartsWith("{") Then
            SetAttributePreferencesFromString(prefs, False)
            preferencesInitialized = True
        End If
    End Sub
    ''' <summary>
    ''' Returns False for every input; GetAttributes also advertises the source as nocreate and
    ''' readonly.
    ''' </summary>
    Function CopyDb(srcDatabaseId As String, _
                                 destDatabaseId As String, _
                                 server As String, _
                                 username As String, _
                                 password As String, _
                                 overwrite As Boolean) As Boolean Implements IDatabaseManager.CopyDb

        Return False
    End Function
    Function DeleteDb(databaseId As String, _
                            server As String, _
                            username As String, _
                            password As String) As Boolean Implements IDatabaseManager.DeleteDb

        Return False
    End Function

    ''' <summary>
    ''' Splits text such as "EViews8.1 &lt;build date&gt;" at spaces. The second token goes through
    ''' CDate, which throws if it cannot be parsed. The first token is split into a name and a
    ''' numeric version.
    ''' </summary>
    Sub ParseClientInfo(ByRef appName As String, _
                        ByRef appVersion As Double, _
                        ByRef buildDate As Date, _
                        clientInfo As String)
        Dim info = clientInfo.Split(" "c)
        If info.Count >= 2 Then
            buildDate = CDate(info(1))
        Else
            buildDate = Nothing
        End If
        If info.Count >= 1 Then
            Dim appNameAndVersion = info(0)
            Dim pos As Integer = Len(appNameAndVersion)
            appVersion = -1
            ' Every numeric suffix overwrites the previous one, so the longest numeric suffix
            ' wins. For "EViews8.1", the suffixes "1", ".1" and "8.1" all pass, which gives
            ' "EViews" and 8.1. If no suffix is numeric, the version stays at -1 and appName keeps
            ' its incoming value.
            While pos > 0
                Dim test_part = appNameAndVersion.Substring(pos - 1)
                If IsNumeric(test_part) Then
                    appName = Left(appNameAndVersion, pos - 1)
                    appVersion = CDbl(test_part)
                End If
                pos -= 1
            End While
        Else
            appName = Nothing
            appVersion = -1
        End If
    End Sub

    Function GetAttributes(clientInfo As String) As Object Implements IDatabaseManager.GetAttributes
        Dim appName As String = Nothing
        Dim appVersion As Double = 0
        Dim build As Date = Nothing

        ParseClientInfo(appName, appVersion, build, clientInfo)

        ' In Visual Basic a Nothing string compares as "", so a client string without a name also
        ' fails this check and throws.
        If appName <> "EViews" Or appVersion < 8 Then
            MsgBox("The Bloomberg Database Extension requires version 8 of EViews.", _
                   MsgBoxStyle.OkOnly + MsgBoxStyle.Information)
            Throw New COMException("Unable to initialize the Bloomberg Database Extension", &H80040843)
        ElseIf build < CDate("2014-09-01") Then
            MsgBox("The Bloomberg Database Extension requires a newer build of EViews. Please use Help/EViews Update from your EViews menus to update to the latest build.", _
                   MsgBoxStyle.OkOnly + MsgBoxStyle.Information)
            Throw New COMException("Unable to initialize the Bloomberg Database Extension", &H80040843)
        End If

        ' Loads the built-in defaults only if no preference string has set the lists yet.
        If Not preferencesInitialized Then
            SetPreferences(defaultPreferences) 'in case our prefs are not inited yet
        End If

        ' Each attribute is a comma-separated name or name=value item; the default server is
        ' "localhost:" plus defaultServerPort.
        GetAttributes = "name=Bloomberg" & _
                        ", description=Bloomberg Database" & _
                        ", type=bloom" & _
                        ", login=server|dbid" & _
                        ", server=localhost:" & defaultServerPort & _
                        ", dbids,dbid=None" & _
                        ",dbidlabel=Default Sector" & _
                        ", nocreate" & _
                        ", readonly" & _
                        ", search=browser" & _
                        ", searchattr=name" & _
                        ",dotnet=40" & _
                        ",sig=<EXTENSION_SIGNATURE>"
    End Function

    ''' <summary>
    ''' Lists the 11 yellow keys in order, each followed by Chr(10), the trailing one included.
    ''' </summary>
    Function GetDatabaseIds(server As String, username As String, password As String) As Object Implements IDatabaseManager.GetDatabaseIds

        Dim result As String
        FillYellowKeys()
        result = ""

        For Each key As Object In yellowKeys
            result = result & key & Chr(10)
        Next

        GetDatabaseIds = result
    End Function
    ''' <summary>
    ''' Splits "host:port": "myhost:9000" gives myhost and 9000, "myhost" gives myhost and 8194, and
    ''' "" gives localhost and 8194. A non-numeric port makes CInt throw. A string that starts with
    ''' ':' is used whole as the host name.
    ''' </summary>
    Function OpenDb(databaseId As String, _
                    oc_mode As OpenCreateMode, _
                    rw_mode As ReadWriteMode, _
                    server As String, _
                    username As String, _
                    password As String) As IDatabase Implements IDatabaseManager.OpenDb

        Dim serverName As String
        Dim portNumber As Integer
        Dim pos As Integer

        If Len(server) > 0 Then
            pos = server.IndexOf(":")
            If pos > 0 Then
                serverName = Left(server, pos)
                portNumber = CInt(server.Substring(pos + 1))
            Else
                serverName = server
                portNumber = defaultServerPort
            End If
        Else
            serverName = defaultServerHost
            portNumber = defaultServerPort
        End If
        Return New Database(Me, databaseId, serverName, portNumber)
    End Function

    ''' <summary>
    ''' Only rewrites objectId when the destination is an EViews database or workfile, and always
    ''' returns False.
    ''' </summary>
    Function ProposeName(ByRef objectId As String, _
                         destFormat As EViewsEdx.DbFormat, _
                         destFreqInfo As String) As Boolean Implements IDatabaseManager.ProposeName

        ' This function identifies the best Eviews name for the specified object.  If the user
        ' has already explicitly specified a name, the this function DOESN'T NEED TO DO ANYTHING,
        ' and the 'objectId' should remain as it is.

        If (destFormat <> DbFormat.SameAsSelf) Then
            ' We are exporting to or renaming in another native database
            ' Provide the default variable name
            If (destFormat = DbFormat.EViewsDatabase) Or (destFormat = DbFormat.EViewsWorkfile) Then
                Dim securityName As String = Nothing
                Dim yellowKeyName As String = Nothing
                Dim FieldName As String = Nothing
                Dim overrideTable As Hashtable = Nothing
                ' Passing "" as the default key skips the yellow-key search in the fallback, so
                ' only the security and field parts are used. For example, "IBM US EQUITY X100"
                ' becomes "IBM US X100".
                ParseObjectId(securityName, yellowKeyName, FieldName, overrideTable, objectId, "")
                If Len(FieldName) > 0 Then
                    objectId = securityName & " " & FieldName
                Else
                    objectId = securityName
                End If
            End If
        End If
        Return False

    End Function

    Function RenameDb(srcDatabaseId As String, _
                                 destDatabaseId As String, _
                                 server As String, _
                                 username As String, _
                                 password As String) As Boolean Implements IDatabaseManager.RenameDb

        Return False

    End Function
    ''' <summary>
    ''' Sends one FieldInfoRequest for all names and waits until the RESPONSE event. The result
    ''' array has one slot per requested name, in request order.
    ''' </summary>
    Function GetFieldInfo(fieldNames() As String, ByVal includeDocumentation As Boolean, assumeNoErrors As Boolean) As BloomFieldInfo()
        Dim num_fields As Integer
        Dim allInfo As BloomFieldInfo()
        If fieldNames Is Nothing Then
            num_fields = 0
        Else
            num_fields = fieldNames.Count
        End If

        ' With no names, the bounds 0 To -1 give a zero-length array and no request is sent.
        ReDim allInfo(0 To num_fields - 1)
        If num_fields > 0 Then
            Dim fieldService As Bloomberglp.Blpapi.Service = Me.GetFieldService()
            Dim request As Bloomberglp.Blpapi.Request = fieldService.CreateRequest("FieldInfoRequest")
            For Each fieldId In fieldNames
                request.Append("id", fieldId)
            Next
            request.Set("returnFieldDocumentation", includeDocumentation)
            ' The call is synchronous on the shared session: this loop takes every event from
            ' NextEvent until the final RESPONSE arrives.
            session.SendRequest(request, Nothing)
            Dim timeOutCounter As Integer = 0
            While (True)
                ' The timeout counter only grows across consecutive TIMEOUT events; any other
                ' event resets it to zero.
                Dim [event] As Bloomberglp.Blpapi.Event = session.NextEvent(timeOutInterval)
                If [event].Type = Bloomberglp.Blpapi.Event.EventType.TIMEOUT Then
                    timeOutCounter += timeOutInterval
                    If timeOutCounter > timeOutTotal Then
                        Throw New COMException(timeOutMessage, &H80040845)
                    End If
                Else
                    timeOutCounter = 0
                End If

                If [event].Type = Bloomberglp.Blpapi.Event.EventType.RESPONSE _
                    Or [event].Type = Bloomberglp.Blpapi.Event.EventType.PARTIAL_RESPONSE Then
                    For Each message As Bloomberglp.Blpapi.Message In [event]
                        If message.HasElement("fieldSearchError") Then
                            Dim errorElement As Bloomberglp.Blpapi.Element = message.GetElement("fieldSearchError")
                            ' ProcessError throws, so a message-level search error ends the whole
                            ' call and no partial array is returned.
                            ProcessError(errorElement, "response", "")
                        Else
                            Dim fieldData = message.GetElement("fieldData")
                            Dim numValues As Integer = fieldData.NumValues
                            For Index As Integer = 0 To numValues - 1
                                Dim fieldValue As Bloomberglp.Blpapi.Element = fieldData(Index)
                                Dim fieldId As String = fieldValue.GetElementAsString("id")
                                Dim newInfo As New BloomFieldInfo
                                ' A rejected name gets only its mnemonic, set to the requested id,
                                ' so the name lookup below can still find its slot, and isValid is
                                ' not set to True.
                                If fieldValue.HasElement("fieldError") Then
                                    Dim errorElement As Bloomberglp.Blpapi.Element = fieldValue.GetElement("fieldError")
                                    newInfo.mnemonic = fieldId 'rest will just go blank
                                Else
                                    Dim fieldInfo As Bloomberglp.Blpapi.Element = fieldValue.GetElement("fieldInfo")
                                    Dim mnemonic As String = fieldInfo.GetElementAsString("mnemonic")
                                    newInfo.mnemonic = mnemonic
                                    newInfo.dataType = fieldInfo.GetElementAsString("datatype")
                                    newInfo.description = fieldInfo.GetElementAsString("description")
                                    newInfo.ftype = fieldInfo.GetElementAsString("ftype")
                                    Dim properties As Bloomberglp.Blpapi.Element = fieldInfo.GetElement("property")
                                    Dim categoryList As Bloomberglp.Blpapi.Element = fieldInfo.GetElement("categoryName")
                                    Dim overridesList As Bloomberglp.Blpapi.Element = fieldInfo.GetElement("overrides")
                                    Dim numOverrides As Integer = overridesList.NumValues
                                    If numOverrides > 0 Then
                                        Dim listOfOverrides(0 To numOverrides - 1) As String
                                        For ovIndex As Integer = 0 To numOverrides - 1
                                            listOfOverrides(ovIndex) = overridesList(ovIndex)
                                        Next
                                        newInfo.overrideList = listOfOverrides
                                    End If
                                    If includeDocumentation Then
                                        newInfo.documentation = fieldInfo.GetElementAsString("documentation")
                                    End If
                                    newInfo.isValid = True
                                End If
                                ' Fills slots by position within the message, which is only
                                ' correct when the response lists fields in request order. The
                                ' single-field overload relies on this.
                                If assumeNoErrors Then
                                    allInfo(Index) = newInfo
                                Else
                                    ' Matches the uppercased requested name against the returned
                                    ' mnemonic, so a lowercase input such as "px_last" still lands
                                    ' in its own slot.
                                    Dim idx As Integer
                                    For idx = 0 To fieldNames.Count - 1
                                        If fieldNames(idx).ToUpper = newInfo.mnemonic Then
                                            Exit For
                                        End If
                                    Next
                                    allInfo(idx) = newInfo
                                End If
                            Next
                        End If
                    Next
                End If
                ' PARTIAL_RESPONSE events are processed and the loop continues; only RESPONSE ends
                ' the loop.
                If [event].Type = Bloomberglp.Blpapi.Event.EventType.RESPONSE Then 'final event for this request
                    Exit While
                End If
            End While
        End If
        GetFieldInfo = allInfo
    End Function

    ''' <summary>
    ''' Wraps one name in a single-item array and uses position-based filling, which is exact for a
    ''' single field.
    ''' </summary>
    Function GetFieldInfo(fieldName As String, includeDocumentation As Boolean) As BloomFieldInfo
        Dim singleField(0 To 0) As String
        singleField(0) = fieldName
        Dim allInfo() As BloomFieldInfo
        allInfo = GetFieldInfo(singleField, includeDocumentation, True)
        GetFieldInfo = allInfo(0)
    End Function

    ''' <summary>
    ''' Runs a FieldSearchRequest and returns one entry for each returned field, in response order.
    ''' Empty includeFieldType skips that filter, while productType is always set.
    ''' </summary>
    Function SearchFieldInfo(searchSpec As String, includeYellowKeyText As String, includeFieldType As String, includeDocumentation As Boolean) As ArrayList
        Dim result As New ArrayList
        Dim fieldService As Bloomberglp.Blpapi.Service = Me.GetFieldService()
        Dim request As Bloomberglp.Blpapi.Request = fieldService.CreateRequest("FieldSearchRequest")
        request.Set("searchSpec", searchSpec)

        'NOTE: Bloomberg docs say to do this in the "include" section, but the search doesn't actually work if you do
        Dim include As Bloomberglp.Blpapi.Element = request.GetElement("include")
        If Len(includeFieldType) > 0 Then
            include.SetElement("fieldType", includeFieldType)
        End If
        'Warning: a yellowkey of "Comdty" will coredump the field service!
        If includeYellowKeyText = "Comdty" Then includeYellowKeyText = "Cmdty"
        ' productType is set even when includeYellowKeyText is empty, so the request always
        ' carries that element.
        include.SetElement("productType", includeYellowKeyText)
        request.Set("returnFieldDocumentation", includeDocumentation)
        session.SendRequest(request, Nothing)
        Dim timeOutCounter As Integer = 0
        While (True)
            Dim [event] As Bloomberglp.Blpapi.Event = session.NextEvent(timeOutInterval)
            If [event].Type = Bloomberglp.Blpapi.Event.EventType.TIMEOUT Then
                timeOutCounter += timeOutInterval
                If timeOutCounter > timeOutTotal Then
                    Throw New COMException(timeOutMessage, &H80040845)
                End If
            Else
                timeOutCounter = 0
            End If

            If [event].Type = Bloomberglp.Blpapi.Event.EventType.RESPONSE _
                Or [event].Type = Bloomberglp.Blpapi.Event.EventType.PARTIAL_RESPONSE Then
                For Each message As Bloomberglp.Blpapi.Message In [event]
                    If message.HasElement("fieldSearchError") Then
                        Dim errorElement As Bloomberglp.Blpapi.Element = message.GetElement("fieldSearchError")
                        ProcessError(errorElement, "response", "")
                    Else
                        Dim fieldData = message.GetElement("fieldData")
                        Dim numValues As Integer = fieldData.NumValues
                        For Index As Integer = 0 To numValues - 1
                            Dim fieldValue As Bloomberglp.Blpapi.Element = fieldData(Index)
                            Dim fieldId As String = fieldValue.GetElementAsString("id")
                            Dim newInfo As New BloomFieldInfo
                            ' Here an error entry is added to the list with isValid False and no
                            ' mnemonic, unlike GetFieldInfo, which keeps the id.
                            If fieldValue.HasElement("fieldError") Then
                                Dim errorElement As Bloomberglp.Blpapi.Element = fieldValue.GetElement("fieldError")
                                newInfo.isValid = False
                            Else
                                Dim fieldInfo As Bloomberglp.Blpapi.Element = fieldValue.GetElement("fieldInfo")
                                newInfo.mnemonic = fieldInfo.GetElementAsString("mnemonic")
                                newInfo.dataType = fieldInfo.GetElementAsString("datatype")
                                newInfo.description = fieldInfo.GetElementAsString("description")
                                newInfo.ftype = fieldInfo.GetElementAsString("ftype")
                                Dim categoryList As Bloomberglp.Blpapi.Element = fieldInfo.GetElement("categoryName")
                                Dim overridesList As Bloomberglp.Blpapi.Element = fieldInfo.GetElement("overrides")
                                Dim numOverrides As Integer = overridesList.NumValues
                                If numOverrides > 0 Then
                                    Dim listOfOverrides(0 To numOverrides - 1) As String
                                    For ovIndex As Integer = 0 To numOverrides - 1
                                        listOfOverrides(ovIndex) = overridesList(ovIndex)
                                    Next
                                    newInfo.overrideList = listOfOverrides
                                End If
                                If includeDocumentation Then
                                    newInfo.documentation = fieldInfo.GetElementAsString("documentation")
                                End If
                                newInfo.isValid = True
                            End If
                            ' Results arrive across PARTIAL_RESPONSE events and are appended as
                            ' they come, so the list order follows the server's order.
                            result.Add(newInfo)
                        Next
                    End If
                Next
            End If
            If [event].Type = Bloomberglp.Blpapi.Event.EventType.RESPONSE Then 'final event for this request
                Exit While
            End If
        End While
        Return result
    End Function
    ''' <summary>
    ''' Text shorter than lineLength is returned as it is, with no newline. Longer text is broken at
    ''' the last space, and every line ends with Chr(10). With 8, "hello world foo" becomes "hello
    ''' \nworld \nfoo\n", and each line keeps its trailing space.
    ''' </summary>
    Function WordWrap(input As String, lineLength As Integer) As String
        If Len(input) < lineLength Then
            Return input
        End If

        Dim list = New ArrayList

        Do While Len(input) > lineLength
            Dim line As String = Left(input, lineLength)
            Dim lp As Integer = lineLength
            ' Moves lp left until the character before it is a space. The lp = 1 test runs before
            ' position 0 is looked at, so a leading space never counts as a break.
            While lp > 0 And Not line.Substring(lp - 1, 1) = " "
                lp -= 1
                ' When there is no break point, the word is cut at lineLength - 1. With 8,
                ' "abcdefghij" gives "abcdefg" and then "hij".
                If lp = 1 Then 'no spaces in my first word, just break the word
                    lp = lineLength - 1
                    Exit While
                End If
            End While

            If lp > 0 Then
                line = Left(line, lp)
            End If

            list.Add(line)
            ' The rest of the text starts right after the cut, so the space that ended the
            ' previous line is not carried into the next one.
            input = input.Substring(lp)
        Loop

        If Len(input) > 0 Then
            list.Add(input)
        End If

        Dim retVal As String = ""

        For Each element As Object In list
            retVal = retVal & element & Chr(10)
        Next

        Return retVal
    End Function

End Class
