''' <summary>
''' Shows one list box per dimension code list, each starting with "*" followed by the code names,
''' and turns the user's picks into a filter key. Load builds the boxes, the selection handler keeps
''' "*" from mixing with other picks, and GenerateKey reads the selections back, mapping names to
''' codes through the query kept in each box's Tag. Both buttons set mbOK and hide the form, so the
''' caller reads mbOK and then calls GenerateKey.
''' </summary>
Public Class frmFilter

    ''' <summary>
    ''' Keys are 1-based dimension positions, while the list box arrays below are 0-based, hence the
    ''' offset in Load.
    ''' </summary>
    Private mdcls As Hashtable ' from Dimension (by position) to DimCodeList

    Private mbLoaded As Boolean = False

    Private mListBoxes() As ListBox
    ''' <summary>
    ''' Parallel to mListBoxes: whether "*" was the box's selection before the latest change.
    ''' </summary>
    Private mListBoxAsterisk() As Boolean
    Private mbHasTimeDim As Boolean

    Public mbOK As Boolean

    Public Sub New(ByRef rDimCodeLists As Hashtable, ByVal vbHasTimeDim As Boolean)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        mdcls = rDimCodeLists
        mbHasTimeDim = vbHasTimeDim
        mbOK = False

    End Sub

    Private Sub frmFilter_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load

        ' Ensures the boxes are created and added to Controls only once per form instance.
        If Not mbLoaded Then
            mbLoaded = True

            Dim ilb As Integer
            Dim itop As Integer = 0

            ReDim mListBoxes(0 To mdcls.Count - 1)
            ReDim mListBoxAsterisk(0 To mdcls.Count - 1)

            For ilb = 0 To (mdcls.Count - 1)
                mListBoxAsterisk(ilb) = True ' Default assume we are an asterisk
                mListBoxes(ilb) = New ListBox
                With mListBoxes(ilb)
                    .Size = New Size(300, 100)
                    ' Boxes are 100 high and placed 120 apart, so ilb = 2 sits at top 240; after
                    ' the loop itop holds the last box's top, placing the time group one slot
                    ' below it.
                    itop = 120 * ilb
                    .Location = New Point(50, itop)
                    .Visible = False
                    .HorizontalScrollbar = True
                End With
                mListBoxes(ilb).SelectionMode = SelectionMode.MultiExtended
                AddHandler mListBoxes(ilb).SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged

                ' With no entry for a position the box stays empty, and GenerateKey then gives it
                ' an empty segment.
                Dim rdcl As DimCodeList = mdcls.Item(ilb + 1) ' offset by 1
                If rdcl IsNot Nothing Then
                    ' A code list with id "freq" in any case allows a single pick, and the
                    ' selection handler ignores such boxes.
                    If LCase(rdcl.id) = "freq" Then
                        mListBoxes(ilb).SelectionMode = SelectionMode.One
                    End If

                    If rdcl.cl IsNot Nothing Then
                        LoadListBoxWithCodeList(rdcl.cl, mListBoxes(ilb))
                    End If
                End If

                mListBoxes(ilb).Visible = True
                Me.Controls.Add(mListBoxes(ilb))
            Next ilb
            If mbHasTimeDim Then
                grpTimePeriod.Visible = True
                grpTimePeriod.Top = itop + 120
            Else
                grpTimePeriod.Visible = False
            End If
        End If

    End Sub

    Public Sub ListBox_SelectedIndexChanged(sender As Object, e As System.EventArgs)
        Dim rlb As ListBox = DirectCast(sender, ListBox)
        If rlb.SelectionMode = SelectionMode.One Then
            Exit Sub
        End If
        Dim itemp2 As Integer = 0
        ' Finds the sender's index by reference so the matching flag can be read and updated.
        For Each tlb As ListBox In mListBoxes
            If tlb Is rlb Then
                Exit For
            End If
            itemp2 += 1
        Next tlb
        Dim vbIsAsterisk As Boolean = mListBoxAsterisk(itemp2)

        If rlb.SelectedItems.Contains("*") Then
            If rlb.SelectedItems.Count > 1 Then
                ' If "*" was selected and the user adds A, "*" is dropped and A remains; if A was
                ' selected and the user adds "*", only "*" is kept.
                If vbIsAsterisk Then ' Special case is we previously selected asterisk and selected something else - inclusion OR
                    rlb.SelectedItems.Remove("*")
                    mListBoxAsterisk(itemp2) = False
                Else
                    rlb.SelectedItems.Clear()
                    rlb.SelectedItems.Add("*")
                    mListBoxAsterisk(itemp2) = True
                End If
            Else
                mListBoxAsterisk(itemp2) = True
            End If
        Else
            mListBoxAsterisk(itemp2) = False
        End If

    End Sub


    Public Sub LoadListBoxWithCodeList(ByRef xcl As System.Xml.Linq.XElement, ByRef rlb As ListBox)

        rlb.Items.Add("*")
        Dim rEnum = From ch In xcl.Descendants() _
           Where ch.Name.LocalName = "Code"

        ' The query is deferred, so GetCodeFromValue re-runs it over xcl each time it maps a name.
        rlb.Tag = rEnum ' save location of codes (needed when we look for codes to filter)

        For Each x In rEnum

            Dim rId As String = Util.myCAttStr(x.Attribute("id"))
            Dim rText As String = Util.GetSubName(x, rId, "en", "Name")

            rlb.Items.Add(rText)
        Next x

        If rlb.Items.Count > 0 Then
            ' Item 0 is always "*", so each box starts out meaning all codes.
            rlb.SelectedIndex = 0
        End If

    End Sub

    Public Function GenerateKey() As String
        Dim rKey As String = ""
        Dim vbStart As Boolean = True

        ' Each box adds one segment and the segments are joined with "."; for example, codes A and
        ' B in box one, "*" in box two and C in box three give "A+B..C".
        For Each rlb As ListBox In mListBoxes
            Dim rEnum As IEnumerable(Of XElement) = rlb.Tag
            If vbStart = False Then
                rKey = rKey + "."
            End If
            vbStart = False

            Dim sTemp As String = ""
            For Each item In rlb.SelectedItems
                Dim rval As String = Util.myCStr(item)
                ' A selected "*" empties the segment, whatever else was picked.
                If rval = "*" Then
                    sTemp = ""
                    Exit For
                End If
                If sTemp.Length > 0 Then
                    sTemp = sTemp & "+"
                End If
                sTemp = sTemp & GetCodeFromValue(rEnum, Util.myCStr(item))
            Next item

            rKey = rKey & sTemp
        Next rlb

        If mbHasTimeDim Then
            Dim sSubkey As String = ""
            Dim sStartPeriod As String = Trim(txtStartPeriod.Text)
            ' A string compares greater than "" whenever it is non-empty.
            If sStartPeriod > "" Then
                If sSubkey > "" Then
                    sSubkey = sSubkey & "&"
                End If
                sSubkey = sSubkey & "startPeriod=" & System.Net.WebUtility.UrlEncode(sStartPeriod)
            End If
            Dim sEndPeriod As String = Trim(txtEndPeriod.Text)
            If sEndPeriod > "" Then
                If sSubkey > "" Then
                    sSubkey = sSubkey & "&"
                End If
                sSubkey = sSubkey & "endPeriod=" & System.Net.WebUtility.UrlEncode(sEndPeriod)
            End If
            If sSubkey > "" Then
                rKey = rKey & "?" & sSubkey
            End If
        End If

        ' Only dots are left when every box yields an empty segment and there are no period
        ' parameters, and an empty result means no filter.
        Dim rtest As String = rKey.Replace(".", "")

        If rtest.Length = 0 Then
            Return ""
        End If

        Return (rKey)

    End Function
    ''' <summary>
    ''' Scans for a code whose English name equals the shown text, so the first match wins when
    ''' names repeat, and it falls back to the text itself when nothing matches.
    ''' </summary>
    Private Function GetCodeFromValue(ByRef rCodes As IEnumerable(Of XElement), ByVal vsValue As String) As String


        For Each x In rCodes

            Dim rId As String = Util.myCAttStr(x.Attribute("id"))
            Dim rText As String = Util.GetSubName(x, rId, "en", "Name")

            If rText = vsValue Then
                Return rId
            End If

        Next x

        Return vsValue
    End Function

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        mbOK = True
        ' Hide, not Close, keeps the selections readable for GenerateKey.
        Me.Hide()
    End Sub

    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click
        mbOK = False
        Me.Hide()
    End Sub

End Class
