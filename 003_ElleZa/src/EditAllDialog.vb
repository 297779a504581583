' Lets the user edit a preferences string as multi-line text and hands the edited result back to
' the DatabaseManager. The constructor spreads the string across lines at its separators. OK
' removes those line breaks again and closes the dialog only if the manager accepts the string.
Imports System.Windows.Forms
Public Class EditAllDialog
    Dim manager As DatabaseManager

    Sub New(ByVal mgr As DatabaseManager, ByVal prefs As String)

        ' This call is required by the designer.
        InitializeComponent()

        manager = mgr
        Dim newline = Chr(13) & Chr(10)
        ' For example, "a:b,c" becomes "a:", "b,", "c" on separate lines, and each ";" is followed
        ' by a blank line.
        prefs = prefs.Replace(":", ":" & newline)
        prefs = prefs.Replace(";", ";" & newline & newline)
        prefs = prefs.Replace(",", "," & newline)
        prefs = prefs & ";" & newline
        preferenceTextBox.Text = prefs
    End Sub

    Private Sub OKButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OKButton.Click
        Dim preferences As String = Me.preferenceTextBox.Text

        ' remove all line breaks from textbox string 
        preferences = preferences.Replace(Chr(13) & Chr(10), Nothing)
        preferences = preferences.Replace(vbCr, "")
        preferences = preferences.Replace(vbLf, "")

        ' remove any trailing semicolon
        If Microsoft.VisualBasic.Right(preferences, 1) = ";" Then
            preferences = Strings.Left(preferences, Len(preferences) - 1)
        End If

        ' When this returns False, the dialog stays open and the user's text is left as typed.
        If manager.SetAttributePreferencesFromString(preferences, True) Then
            Me.preferenceTextBox.Text = preferences
            Me.DialogResult = Windows.Forms.DialogResult.OK
            Me.Close()
        End If

    End Sub


End Class
