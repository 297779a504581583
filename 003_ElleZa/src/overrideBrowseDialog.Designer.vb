<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class overrideBrowseDialog
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.fieldLabel = New System.Windows.Forms.Label()
        Me.overrideList = New System.Windows.Forms.ListView()
        Me.valueLabel = New System.Windows.Forms.Label()
        Me.valueBox = New System.Windows.Forms.TextBox()
        Me.setButton = New System.Windows.Forms.Button()
        Me.textLabel = New System.Windows.Forms.Label()
        Me.OverrideTextBox = New System.Windows.Forms.TextBox()
        Me.okButton = New System.Windows.Forms.Button()
        Me.myCancelButton = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'fieldLabel
        '
        Me.fieldLabel.AutoSize = True
        Me.fieldLabel.Location = New System.Drawing.Point(12, 9)
        Me.fieldLabel.Name = "fieldLabel"
        Me.fieldLabel.Text = "Overrides:"
        '
        'overrideList
        '
        Me.overrideList.FullRowSelect = True
        Me.overrideList.HideSelection = False
        Me.overrideList.Location = New System.Drawing.Point(12, 28)
        Me.overrideList.MultiSelect = False
        Me.overrideList.Name = "overrideList"
        Me.overrideList.Size = New System.Drawing.Size(420, 160)
        Me.overrideList.TabIndex = 0
        '
        'valueLabel
        '
        Me.valueLabel.AutoSize = True
        Me.valueLabel.Location = New System.Drawing.Point(12, 200)
        Me.valueLabel.Name = "valueLabel"
        Me.valueLabel.Text = "Value:"
        '
        'valueBox
        '
        Me.valueBox.Location = New System.Drawing.Point(60, 197)
        Me.valueBox.Name = "valueBox"
        Me.valueBox.Size = New System.Drawing.Size(291, 20)
        Me.valueBox.TabIndex = 1
        '
        'setButton
        '
        Me.setButton.Location = New System.Drawing.Point(357, 195)
        Me.setButton.Name = "setButton"
        Me.setButton.Size = New System.Drawing.Size(75, 23)
        Me.setButton.TabIndex = 2
        Me.setButton.Text = "Set"
        '
        'textLabel
        '
        Me.textLabel.AutoSize = True
        Me.textLabel.Location = New System.Drawing.Point(12, 232)
        Me.textLabel.Name = "textLabel"
        Me.textLabel.Text = "Overrides:"
        '
        'OverrideTextBox
        '
        Me.OverrideTextBox.Location = New System.Drawing.Point(75, 229)
        Me.OverrideTextBox.Name = "OverrideTextBox"
        Me.OverrideTextBox.Size = New System.Drawing.Size(357, 20)
        Me.OverrideTextBox.TabIndex = 3
        '
        'okButton
        '
        Me.okButton.Location = New System.Drawing.Point(276, 264)
        Me.okButton.Name = "okButton"
        Me.okButton.Size = New System.Drawing.Size(75, 23)
        Me.okButton.TabIndex = 4
        Me.okButton.Text = "OK"
        '
        'myCancelButton
        '
        Me.myCancelButton.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.myCancelButton.Location = New System.Drawing.Point(357, 264)
        Me.myCancelButton.Name = "myCancelButton"
        Me.myCancelButton.Size = New System.Drawing.Size(75, 23)
        Me.myCancelButton.TabIndex = 5
        Me.myCancelButton.Text = "Cancel"
        '
        'overrideBrowseDialog
        '
        Me.AcceptButton = Me.okButton
        Me.CancelButton = Me.myCancelButton
        Me.ClientSize = New System.Drawing.Size(444, 299)
        Me.Controls.Add(Me.fieldLabel)
        Me.Controls.Add(Me.overrideList)
        Me.Controls.Add(Me.valueLabel)
        Me.Controls.Add(Me.valueBox)
        Me.Controls.Add(Me.setButton)
        Me.Controls.Add(Me.textLabel)
        Me.Controls.Add(Me.OverrideTextBox)
        Me.Controls.Add(Me.okButton)
        Me.Controls.Add(Me.myCancelButton)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "overrideBrowseDialog"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Browse Overrides"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents fieldLabel As System.Windows.Forms.Label
    Friend WithEvents overrideList As System.Windows.Forms.ListView
    Friend WithEvents valueLabel As System.Windows.Forms.Label
    Friend WithEvents valueBox As System.Windows.Forms.TextBox
    Friend WithEvents setButton As System.Windows.Forms.Button
    Friend WithEvents textLabel As System.Windows.Forms.Label
    Friend WithEvents OverrideTextBox As System.Windows.Forms.TextBox
    Friend WithEvents okButton As System.Windows.Forms.Button
    Friend WithEvents myCancelButton As System.Windows.Forms.Button
End Class
