' Hosts the series selection and, as it loads, opens the dataset picker modally as its child.
' Cancelling the picker closes this form. PrepareCurrentSelection stores the chosen series and
' sets DialogResult to OK.
Imports System.Windows.Forms

Public Class frmMain
    Public mSelectedSeries As System.Collections.Hashtable

    Public mPrefs As SDMXServerDatabase.SDMXPrefs
    ''' <summary>
    ''' Child forms keyed by Name; Add throws if a second form with the same name is registered.
    ''' </summary>
    Public frmDict As Dictionary(Of String, Form) = New Dictionary(Of String, Form)

    ''' <summary>
    ''' Shared across instances: true from Load until the window handle is destroyed.
    ''' </summary>
    Public Shared sbDisplayed As Boolean = False

    Public Sub New(ByRef rPrefs As SDMXServerDatabase.SDMXPrefs)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        mPrefs = rPrefs
    End Sub


    Private Sub frmMain_HandleDestroyed(sender As Object, e As EventArgs) Handles Me.HandleDestroyed
        sbDisplayed = False
    End Sub

#Region "Set Series and DataType"
    Private Sub BrowseSelection_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Me.CenterToParent()

        Dim frmPick As New frmPickDataset(Me, mPrefs)
        sbDisplayed = True
        frmDict.Add(frmPick.Name, frmPick)

        frmPick.StartPosition = FormStartPosition.CenterParent
        If frmPick.ShowDialog(Me) = System.Windows.Forms.DialogResult.Cancel Then
            Me.Close()
        End If

    End Sub

#End Region
    Public Sub PrepareCurrentSelection(ByRef SelectedSeries As System.Collections.Hashtable)

        mSelectedSeries = SelectedSeries
        ' Setting DialogResult closes this form when it is shown modally and returns OK to the
        ' caller.
        DialogResult = System.Windows.Forms.DialogResult.OK
    End Sub

End Class
