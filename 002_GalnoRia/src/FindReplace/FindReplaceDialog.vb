Option Compare Text

Imports System.Runtime.InteropServices
Imports GalnoRia.FindReplace.basDeclares

Namespace FindReplace
    ''' <summary>
    ''' A modeless Find (or Find/Replace) box. The window is a managed Form; Find Next raises
    ''' FindNextClick and the caller then calls FindString on its list. When the common-dialog
    ''' messages of basDeclares are at hand (Windows), messages carrying a FINDREPLACE structure that
    ''' reach this window through OwnerWindow are handled the same way.
    ''' </summary>
    Public Class FindReplaceDialog
        Inherits Form

        ''' <summary>
        ''' Raised from OnFormClosed after the hook is released, whatever closed the form: Cancel,
        ''' Escape, an FR_DIALOGTERM message or the host.
        ''' </summary>
        Public Event DialogTerminate()
        ''' <summary>
        ''' Raised both by the Find Next button and by an FR_FINDNEXT message; the handler is
        ''' expected to call FindString, which reads FindWhat and Direction at that moment.
        ''' </summary>
        Public Event FindNextClick()
        ''' <summary>
        ''' Carries the searched list, FindWhat and the start index, which is -1 when nothing was
        ''' selected.
        ''' </summary>
        Public Event SearchFailed(eventArguments As FindReplaceEventArgs)

        ' Flags of the FINDREPLACE structure.
        Private Const FR_DOWN As Integer = &H1
        Private Const FR_FINDNEXT As Integer = &H8
        ''' <summary>
        ''' HandleFindMsgString tests this flag before FR_FINDNEXT, so a message carrying both only
        ''' closes the dialog.
        ''' </summary>
        Private Const FR_DIALOGTERM As Integer = &H40

        ''' <summary>Registered window messages; -1 (never matched) where User32 is missing.</summary>
        Friend Shared findMessage As Integer = RegisterMessage("commdlg_FindReplace")
        Friend Shared helpMessage As Integer = RegisterMessage("commdlg_help")

        Private txtFind As New TextBox
        Private txtReplace As New TextBox
        Private lblReplace As New Label With {.Text = "Replace with:", .AutoSize = True}
        Private chkWholeWord As New CheckBox With {.Text = "Match whole word only", .AutoSize = True}
        Private grpDirection As New GroupBox With {.Text = "Direction"}
        Private optUp As New RadioButton With {.Text = "Up", .AutoSize = True}
        Private optDown As New RadioButton With {.Text = "Down", .AutoSize = True, .Checked = True}
        Private WithEvents btnFindNext As New Button With {.Text = "Find Next"}
        Private WithEvents btnCancel As New Button With {.Text = "Cancel"}
        Private btnHelp As New Button With {.Text = "Help"}
        ''' <summary>
        ''' Set only in OnHandleCreated when findMessage was registered, and released in
        ''' OnFormClosed; it stays Nothing where User32 is missing.
        ''' </summary>
        Private hook As OwnerWindow
        Private mType As FindReplaceDialogType = FindReplaceDialogType.Find

        Public Sub New()
            Text = "Find"
            FormBorderStyle = FormBorderStyle.FixedDialog
            MaximizeBox = False
            MinimizeBox = False
            ShowInTaskbar = False
            ClientSize = New Drawing.Size(360, 130)
            Controls.Add(New Label With {.Text = "Find what:", .AutoSize = True, .Location = New Drawing.Point(8, 12)})
            txtFind.SetBounds(90, 8, 170, 20)
            lblReplace.Location = New Drawing.Point(8, 40)
            txtReplace.SetBounds(90, 36, 170, 20)
            chkWholeWord.Location = New Drawing.Point(8, 100)
            grpDirection.SetBounds(150, 62, 110, 44)
            optUp.Location = New Drawing.Point(8, 18)
            optDown.Location = New Drawing.Point(55, 18)
            grpDirection.Controls.AddRange({optUp, optDown})
            btnFindNext.SetBounds(272, 8, 80, 24)
            btnCancel.SetBounds(272, 38, 80, 24)
            btnHelp.SetBounds(272, 68, 80, 24)
            Controls.AddRange({txtFind, lblReplace, txtReplace, chkWholeWord, grpDirection, btnFindNext, btnCancel, btnHelp})
            AcceptButton = btnFindNext
            CancelButton = btnCancel
            ' Going through the property rather than the mType default hides the Replace label and
            ' box and sets the caption, so a new dialog starts as a plain Find box.
            Type = FindReplaceDialogType.Find
        End Sub

        ''' <summary>
        ''' The -1 result is the value that MySetFocus and OnHandleCreated test to choose between
        ''' the User32 path and the managed-only path.
        ''' </summary>
        Private Shared Function RegisterMessage(name As String) As Integer
            Try
                ' The check comes first so non-Windows platforms never reach the User32 call, and
                ' any exception from that call also falls through to -1.
                If Environment.OSVersion.Platform = PlatformID.Win32NT Then Return RegisterWindowMessage(name)
            Catch ex As Exception
            End Try
            Return -1
        End Function

        Public Property Direction As FindDirection
            Get
                ' Down is reported whenever Up is not checked, including when neither button is
                ' checked.
                Return If(optUp.Checked, FindDirection.Up, FindDirection.Down)
            End Get
            Set(value As FindDirection)
                ' Both buttons are assigned, so a value that is neither Up nor Down clears both,
                ' and the getter then reads Down.
                optUp.Checked = (value = FindDirection.Up)
                optDown.Checked = (value = FindDirection.Down)
            End Set
        End Property

        Public Property FindWhat As String
            Get
                Return txtFind.Text
            End Get
            Set(value As String)
                txtFind.Text = value
            End Set
        End Property

        Public Property ReplaceWith As String
            Get
                Return txtReplace.Text
            End Get
            Set(value As String)
                txtReplace.Text = value
            End Set
        End Property

        Public Property Type As FindReplaceDialogType
            Get
                Return mType
            End Get
            Set(value As FindReplaceDialogType)
                mType = value
                ' The label and box are shown only for Replace and hidden for every other value.
                lblReplace.Visible = (value = FindReplaceDialogType.Replace)
                txtReplace.Visible = (value = FindReplaceDialogType.Replace)
                Text = If(value = FindReplaceDialogType.Replace, "Replace", "Find")
            End Set
        End Property

        Public Property DirectionEnabled As Boolean
            Get
                Return grpDirection.Enabled
            End Get
            Set(value As Boolean)
                grpDirection.Enabled = value
            End Set
        End Property

        Public Property DirectionVisible As Boolean
            Get
                Return grpDirection.Visible
            End Get
            Set(value As Boolean)
                grpDirection.Visible = value
            End Set
        End Property

        Public Property HelpVisible As Boolean
            Get
                Return btnHelp.Visible
            End Get
            Set(value As Boolean)
                btnHelp.Visible = value
            End Set
        End Property

        Public Property MatchWholeWordVisible As Boolean
            Get
                Return chkWholeWord.Visible
            End Get
            Set(value As Boolean)
                chkWholeWord.Visible = value
            End Set
        End Property

        ''' <summary>Brings the open dialog back to the front.</summary>
        Public Sub MySetFocus()
            ' SetForegroundWindow is used only when the messages are registered; otherwise
            ' Activate. Either way the caret ends in the Find box so typing replaces the search
            ' text.
            If findMessage <> -1 Then SetForegroundWindow(Handle) Else Activate()
            txtFind.Focus()
        End Sub

        ''' <summary>Selects the next item after the selection (in Direction) containing FindWhat.</summary>
        Public Sub FindString(list As ListView)
            ' Only the first selected index is used as the starting point; -1 means nothing is
            ' selected.
            Dim start As Integer = If(list.SelectedIndices.Count > 0, list.SelectedIndices(0), -1)
            ' The lambda gives NextMatch each item's Text, so the same search loop serves the
            ' ListView and ListBox overloads.
            Dim found As Integer = NextMatch(list.Items.Count, start, Function(i) list.Items(i).Text)
            If found < 0 Then
                RaiseEvent SearchFailed(New FindReplaceEventArgs(list, FindWhat, start))
                Return
            End If
            ' The selection is cleared first so a multi-select list ends with only the found item
            ' selected.
            list.SelectedItems.Clear()
            list.Items(found).Selected = True
            list.Items(found).Focused = True
            list.EnsureVisible(found)
        End Sub

        Public Sub FindString(list As ListBox)
            ' SelectedIndex is -1 with no selection, so a Down search then starts at item 0.
            Dim start As Integer = list.SelectedIndex
            Dim found As Integer = NextMatch(list.Items.Count, start, Function(i) list.GetItemText(list.Items(i)))
            If found < 0 Then
                RaiseEvent SearchFailed(New FindReplaceEventArgs(list, FindWhat, start))
                Return
            End If
            ' Only the multi-select modes are cleared, because in single mode setting
            ' SelectedIndex already replaces the selection.
            If list.SelectionMode = SelectionMode.MultiExtended OrElse list.SelectionMode = SelectionMode.MultiSimple Then list.ClearSelected()
            list.SelectedIndex = found
            ' TopIndex scrolls the found item to the top of the visible rows.
            list.TopIndex = found
        End Sub

        ' Case-insensitive (Option Compare Text); -1 when no item after start holds the text.
        Private Function NextMatch(count As Integer, start As Integer, itemText As Func(Of Integer, String)) As Integer
            ' An empty search text never matches, so FindString raises SearchFailed instead of
            ' selecting anything.
            If FindWhat = "" Then Return -1
            Dim stp As Integer = If(Direction = FindDirection.Down, 1, -1)
            ' With no selection, an Up search starts past the end. For example, with count 5 the
            ' start becomes 5 and the first item checked is 4.
            If start < 0 AndAlso stp < 0 Then start = count
            ' The item at start is skipped. For example, a Down search from 2 with count 5 checks
            ' 3 and 4, then returns -1 without wrapping to the top.
            Dim i As Integer = start + stp
            While i >= 0 AndAlso i < count
                ' InStr returns a 1-based position or 0. Under Option Compare Text, "pp" and "PP"
                ' both match "Apple".
                If InStr(itemText(i), FindWhat) > 0 Then Return i
                i += stp
            End While
            Return -1
        End Function

        Protected Overrides Sub OnHandleCreated(e As EventArgs)
            ' The base call runs first so Handle is valid when it is assigned to the hook.
            MyBase.OnHandleCreated(e)
            If findMessage <> -1 Then
                hook = New OwnerWindow(Me)
                ' From here on, messages sent to this window pass through OwnerWindow before the
                ' form sees them.
                hook.AssignHandle(Handle)
            End If
        End Sub

        ''' <summary>Reads the FINDREPLACE structure the message points to and acts on its flags.</summary>
        Friend Sub HandleFindMsgString(m As Message)
            ' LParam must point to a structFindReplace; PtrToStructure makes a managed copy of it,
            ' so nothing written to fr reaches the sender.
            Dim fr As structFindReplace = CType(Marshal.PtrToStructure(m.LParam, GetType(structFindReplace)), structFindReplace)
            If (fr.findReplaceFlags And FR_DIALOGTERM) <> 0 Then
                Close()
            ElseIf (fr.findReplaceFlags And FR_FINDNEXT) <> 0 Then
                ' findWhat is read as a null-terminated string at that pointer, replacing whatever
                ' was typed in the box.
                FindWhat = Marshal.PtrToStringAuto(fr.findWhat)
                ' A clear FR_DOWN bit means Up.
                Direction = If((fr.findReplaceFlags And FR_DOWN) <> 0, FindDirection.Down, FindDirection.Up)
                RaiseEvent FindNextClick()
            End If
        End Sub

        Friend Sub HandleHlpMsg(m As Message)
        End Sub

        Private Sub btnFindNext_Click(sender As Object, e As EventArgs) Handles btnFindNext.Click
            RaiseEvent FindNextClick()
        End Sub

        Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
            Close()
        End Sub

        Protected Overrides Sub OnFormClosed(e As FormClosedEventArgs)
            ' ReleaseHandle takes the hook off the window before the base close logic and the
            ' DialogTerminate handlers run.
            If hook IsNot Nothing Then hook.ReleaseHandle()
            MyBase.OnFormClosed(e)
            RaiseEvent DialogTerminate()
        End Sub

    End Class
End Namespace
