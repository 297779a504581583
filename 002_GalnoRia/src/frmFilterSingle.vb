' A dialog that lets the user pick codes from one code list to filter by that dimension. The
' constructor stores the code list and a comma-separated string of already chosen ids, and Load
' reads both. Load fills the list box, limited to any constraint values, and preselects the given
' ids. A "*" entry means every code, and the selection handler keeps it from being combined with
' other codes. The caller reads the result back through GetSelected.
Imports System.Xml.Linq

Public Class frmFilterSingle

    Dim mdcl As DimCodeList
    Dim mIDs As String
    Dim mbAsterisk As Boolean

    ''' <summary>
    ''' List box entry that shows its display text through ToString while carrying the code id as a
    ''' separate value.
    ''' </summary>
    Private Class LI
        Private msValue As String
        Private msText As String

        Public Sub New(ByVal vsValue As String, ByVal vsText As String)
            msValue = vsValue
            msText = vsText
        End Sub

        Overrides Function ToString() As String
            Return GetText()
        End Function
        Public Function GetVal() As String
            Return msValue
        End Function
        Public Function GetText() As String
            Return msText
        End Function

    End Class


    Sub New(ByRef rdcl As DimCodeList, ByVal ids As String)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        mdcl = rdcl
        mIDs = ids
    End Sub

    Private Sub frmFilterSingle_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Me.Text = "Filter by " & mdcl.id
        ' Only the "freq" dimension is limited to a single choice; all others allow multiple
        ' selection.
        If LCase(mdcl.id) = "freq" Then
            lbxMain.SelectionMode = SelectionMode.One
        Else
            lbxMain.SelectionMode = SelectionMode.MultiExtended
        End If
        'retrieve the constraint values if any
        Dim constraints As New List(Of String)
        If Not mdcl.constraints Is Nothing Then
            ' Constraint values are taken from every "Value" element at any depth, matched by
            ' local name so namespaces don't matter.
            Dim xconstraints As IEnumerable(Of XElement) = From x As XElement In mdcl.constraints.Descendants Where x.Name.LocalName = "Value"
            Dim xconstraint As XElement
            For Each xconstraint In xconstraints
                constraints.Add(xconstraint.Value)
            Next
        End If

        LoadListBoxWithCodeList(mdcl.cl, constraints, lbxMain)
        mbAsterisk = False
        ' Each stored id selects the first item whose value matches it; the flag records whether
        ' "*" ended up selected.
        If mIDs.Length > 0 Then
            Dim ids() As String = Split(mIDs, ",")
            Dim item As Object
            For Each id As String In ids
                For Each item In lbxMain.Items
                    Dim listItem As frmFilterSingle.LI = CType(item, frmFilterSingle.LI)
                    If listItem.GetVal = id Then
                        lbxMain.SelectedItems.Add(item)
                        If listItem.GetText = "*" Then
                            mbAsterisk = True
                            Exit For
                        Else
                            Exit For
                        End If
                    End If
                Next
            Next
        Else
            ' With no stored ids, index 0 is selected, which is the "*" entry that
            ' LoadListBoxWithCodeList always adds first.
            If lbxMain.Items.Count > 0 Then
                lbxMain.SelectedIndex = 0
                mbAsterisk = True
            End If
        End If

    End Sub
    Sub LoadListBoxWithCodeList(ByRef xcl As XElement, ByRef rconstraints As List(Of String), ByRef rlb As ListBox)
        Dim name As String
        Dim i As Integer

        ' The "*" entry is added before any codes, so it always sits at index 0.
        rlb.Items.Add(New LI("*", "*"))
        Dim xcodes As IEnumerable(Of XElement) = From x As XElement In xcl.Descendants Where x.Name.LocalName = "Code"
        rlb.Tag = xcodes
        Dim xcode As XElement
        Dim id As String
        For Each xcode In xcodes
            i = 0
            id = Util.myCAttStr(xcode.Attribute("id"))
            name = Util.GetSubName(xcode, id, "en", "Name")
            ' When the English name differs from the id, the id is appended, e.g. id "A" named
            ' "Apple" gives "Apple (A)".
            If Not name.Equals(id) Then
                name = name & " (" & id & ")"
            End If
            ' An empty constraint list means no filtering; otherwise only codes whose id is listed
            ' are added.
            If rconstraints.Count > 0 Then
                If rconstraints.Contains(id) Then
                    i = rlb.Items.Add(New LI(id, name))
                End If
            Else
                i = rlb.Items.Add(New LI(id, name))
            End If


        Next

    End Sub

    Private Sub lbxMain_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lbxMain.SelectedIndexChanged
        With lbxMain
            If .SelectionMode = SelectionMode.One Then Return
            Dim frmP As frmFilterGrid = CType(Me.ParentForm, frmFilterGrid)
            ' The earlier flag shows which side changed. If "*" was already selected, the user
            ' added a code, so "*" is dropped. Otherwise the user just picked "*", so the other
            ' codes are cleared.
            Dim mbAlreadyAsterisk As Boolean = mbAsterisk
            Dim oAll As Object = .Items.Cast(Of Object)().FirstOrDefault(Function(o) o.ToString() = "*")
            If oAll IsNot Nothing AndAlso .SelectedItems.Contains(oAll) Then
                If .SelectedItems.Count > 1 Then
                    If mbAlreadyAsterisk Then
                        .SelectedItems.Remove(oAll)
                        mbAsterisk = False
                    Else
                        .SelectedItems.Clear()
                        .SelectedItems.Add(oAll)
                        mbAsterisk = True
                    End If
                Else
                    mbAsterisk = True
                End If
            Else
                mbAsterisk = False
            End If
        End With
    End Sub
    ''' <summary>
    ''' Selected ids are joined with "," and their display texts with ", ", e.g. "A,B" and "Apple
    ''' (A), B". Reaching "*" stops the loop at once and sets the values to "*".
    ''' </summary>
    Public Sub GetSelected(ByRef rsIDs As String, ByRef rsValues As String)
        rsIDs = ""
        rsValues = ""
        For Each o As frmFilterSingle.LI In lbxMain.SelectedItems
            Dim sID As String = o.GetVal
            Dim sValue As String = o.ToString

            If sValue = "*" Then
                sID = "*"
                rsValues = "*"
                Return
            End If
            If rsIDs.Length > 0 Then
                rsIDs = rsIDs & ","
                rsValues = rsValues & ", "
            End If
            rsIDs = rsIDs & sID
            rsValues = rsValues & sValue
        Next


    End Sub
End Class
