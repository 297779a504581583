''' <summary>
''' Shows a dialog with the bulk file's name and last update time. The name is the text after the
''' last "/" of the display URL: the index is 0-based and Mid is 1-based, so "a/b/c.zip" gives index
''' 3 and Mid from 5, which is "c.zip". The link shows the display URL, but a click opens the actual
''' URL, and the button closes the dialog.
''' </summary>
Public Class DownloadDialog
	Private myBulkFileUrl As Object
	Public Sub New(ByVal bulkFileActualUrl As String, ByVal bulkFileDisplayUrl As String, ByVal bulkFileModified As DateTime)
		myBulkFileUrl = bulkFileActualUrl
		' This call is required by the designer.
		InitializeComponent()

		' Add any initialization after the InitializeComponent() call.
		Dim bulkFileName As String
		Dim index As Integer = bulkFileDisplayUrl.LastIndexOf("/")
		bulkFileName = bulkFileDisplayUrl
		If index >= 0 Then bulkFileName = Mid(bulkFileName, index + 2)

		TitleLabel.Text = "Bulk file " & bulkFileName & " was last udpated " & bulkFileModified

		LinkLabel1.Text = bulkFileDisplayUrl
	End Sub

	Private Sub LinkLabel1_LinkClicked(ByVal sender As Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles LinkLabel1.LinkClicked
		Process.Start(myBulkFileUrl)
	End Sub

	Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
		Me.Close()
	End Sub
End Class
