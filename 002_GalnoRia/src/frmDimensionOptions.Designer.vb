<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmDimensionOptions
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

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Me.btnFilter = New System.Windows.Forms.Button
        Me.FindTextBox = New System.Windows.Forms.TextBox
        Me.DimensionOptionsCLB = New System.Windows.Forms.CheckedListBox
        Me.Label1 = New System.Windows.Forms.Label
        Me.SelectAllCB = New System.Windows.Forms.CheckBox
        Me.Panel1 = New System.Windows.Forms.Panel
        Me.cmdGet = New System.Windows.Forms.Button
        Me.cmdCancel = New System.Windows.Forms.Button
        Me.SelectionsLabel = New System.Windows.Forms.Label
        Me.TotalFoundLabel = New System.Windows.Forms.Label
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.SelectedItemsText = New System.Windows.Forms.TextBox
        Me.Panel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'btnFilter
        '
        Me.btnFilter.Location = New System.Drawing.Point(23, 73)
        Me.btnFilter.Name = "btnFilter"
        Me.btnFilter.Size = New System.Drawing.Size(61, 20)
        Me.btnFilter.TabIndex = 104
        Me.btnFilter.Text = "Filter"
        Me.btnFilter.UseVisualStyleBackColor = True
        '
        'FindTextBox
        '
        Me.FindTextBox.Location = New System.Drawing.Point(91, 73)
        Me.FindTextBox.Name = "FindTextBox"
        Me.FindTextBox.Size = New System.Drawing.Size(291, 20)
        Me.FindTextBox.TabIndex = 103
        '
        'DimensionOptionsCLB
        '
        Me.DimensionOptionsCLB.CheckOnClick = True
        Me.DimensionOptionsCLB.FormattingEnabled = True
        Me.DimensionOptionsCLB.HorizontalScrollbar = True
        Me.DimensionOptionsCLB.Location = New System.Drawing.Point(23, 121)
        Me.DimensionOptionsCLB.Name = "DimensionOptionsCLB"
        Me.DimensionOptionsCLB.Size = New System.Drawing.Size(460, 154)
        Me.DimensionOptionsCLB.Sorted = True
        Me.DimensionOptionsCLB.TabIndex = 102
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(27, 65)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(0, 13)
        Me.Label1.TabIndex = 55
        Me.Label1.Visible = False
        '
        'SelectAllCB
        '
        Me.SelectAllCB.AutoSize = True
        Me.SelectAllCB.Location = New System.Drawing.Point(2, 3)
        Me.SelectAllCB.Name = "SelectAllCB"
        Me.SelectAllCB.Size = New System.Drawing.Size(70, 17)
        Me.SelectAllCB.TabIndex = 3
        Me.SelectAllCB.Text = "Select All"
        Me.SelectAllCB.UseVisualStyleBackColor = True
        '
        'Panel1
        '
        Me.Panel1.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Panel1.Controls.Add(Me.Label1)
        Me.Panel1.Controls.Add(Me.SelectAllCB)
        Me.Panel1.Location = New System.Drawing.Point(23, 97)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(460, 22)
        Me.Panel1.TabIndex = 106
        '
        'cmdGet
        '
        Me.cmdGet.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.cmdGet.Location = New System.Drawing.Point(323, 290)
        Me.cmdGet.Name = "cmdGet"
        Me.cmdGet.Size = New System.Drawing.Size(75, 23)
        Me.cmdGet.TabIndex = 107
        Me.cmdGet.Text = "OK"
        Me.cmdGet.UseVisualStyleBackColor = True
        '
        'cmdCancel
        '
        Me.cmdCancel.CausesValidation = False
        Me.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmdCancel.Location = New System.Drawing.Point(408, 290)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(75, 23)
        Me.cmdCancel.TabIndex = 108
        Me.cmdCancel.Text = "Cancel"
        Me.cmdCancel.UseVisualStyleBackColor = True
        '
        'SelectionsLabel
        '
        Me.SelectionsLabel.Location = New System.Drawing.Point(23, 296)
        Me.SelectionsLabel.Name = "SelectionsLabel"
        Me.SelectionsLabel.Size = New System.Drawing.Size(154, 17)
        Me.SelectionsLabel.TabIndex = 112
        '
        'TotalFoundLabel
        '
        Me.TotalFoundLabel.Location = New System.Drawing.Point(23, 281)
        Me.TotalFoundLabel.Name = "TotalFoundLabel"
        Me.TotalFoundLabel.Size = New System.Drawing.Size(154, 17)
        Me.TotalFoundLabel.TabIndex = 113
        '
        'Timer1
        '
        '
        'SelectedItemsText
        '
        Me.SelectedItemsText.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.SelectedItemsText.Location = New System.Drawing.Point(23, 5)
        Me.SelectedItemsText.Multiline = True
        Me.SelectedItemsText.Name = "SelectedItemsText"
        Me.SelectedItemsText.ReadOnly = True
        Me.SelectedItemsText.Size = New System.Drawing.Size(460, 53)
        Me.SelectedItemsText.TabIndex = 114
        '
        'frmDimensionOptions
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(507, 324)
        Me.Controls.Add(Me.SelectedItemsText)
        Me.Controls.Add(Me.SelectionsLabel)
        Me.Controls.Add(Me.TotalFoundLabel)
        Me.Controls.Add(Me.cmdGet)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.btnFilter)
        Me.Controls.Add(Me.FindTextBox)
        Me.Controls.Add(Me.DimensionOptionsCLB)
        Me.Controls.Add(Me.Panel1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Name = "frmDimensionOptions"
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents btnFilter As System.Windows.Forms.Button
    Friend WithEvents FindTextBox As System.Windows.Forms.TextBox
    Friend WithEvents DimensionOptionsCLB As System.Windows.Forms.CheckedListBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents SelectAllCB As System.Windows.Forms.CheckBox
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents cmdGet As System.Windows.Forms.Button
    Friend WithEvents cmdCancel As System.Windows.Forms.Button
    Friend WithEvents SelectionsLabel As System.Windows.Forms.Label
    Friend WithEvents TotalFoundLabel As System.Windows.Forms.Label
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    Friend WithEvents SelectedItemsText As System.Windows.Forms.TextBox
End Class
