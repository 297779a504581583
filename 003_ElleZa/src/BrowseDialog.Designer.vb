<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class BrowseDialog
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
        Me.InstrumentSearchText = New System.Windows.Forms.TextBox()
        Me.SectorList = New System.Windows.Forms.ComboBox()
        Me.SectorLabel = New System.Windows.Forms.Label()
        Me.InstrumentLabel = New System.Windows.Forms.Label()
        Me.itemsReturnedList = New System.Windows.Forms.ComboBox()
        Me.itemLabel = New System.Windows.Forms.Label()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.fieldSpecification = New System.Windows.Forms.TextBox()
        Me.fieldBrowseButton = New System.Windows.Forms.Button()
        Me.overrideSpecification = New System.Windows.Forms.TextBox()
        Me.overrideBrowseButton = New System.Windows.Forms.Button()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.OverrideLabel = New System.Windows.Forms.Label()
        Me.Fieldlabel = New System.Windows.Forms.Label()
        Me.OKButton = New System.Windows.Forms.Button()
        Me.myCancelButton = New System.Windows.Forms.Button()
        Me.GroupBox1.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.SuspendLayout()
        '
        'InstrumentSearchText
        '
        Me.InstrumentSearchText.Location = New System.Drawing.Point(102, 29)
        Me.InstrumentSearchText.Name = "InstrumentSearchText"
        Me.InstrumentSearchText.Size = New System.Drawing.Size(138, 20)
        Me.InstrumentSearchText.TabIndex = 0
        '
        'SectorList
        '
        Me.SectorList.AutoCompleteMode = System.Windows.Forms.AutoCompleteMode.Append
        Me.SectorList.AutoCompleteSource = System.Windows.Forms.AutoCompleteSource.ListItems
        Me.SectorList.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.SectorList.FormattingEnabled = True
        Me.SectorList.Location = New System.Drawing.Point(164, 65)
        Me.SectorList.Name = "SectorList"
        Me.SectorList.Size = New System.Drawing.Size(76, 21)
        Me.SectorList.TabIndex = 1
        '
        'SectorLabel
        '
        Me.SectorLabel.AutoSize = True
        Me.SectorLabel.Location = New System.Drawing.Point(20, 70)
        Me.SectorLabel.Name = "SectorLabel"
        Me.SectorLabel.Size = New System.Drawing.Size(77, 13)
        Me.SectorLabel.TabIndex = 2
        Me.SectorLabel.Text = "Market Sector:"
        '
        'InstrumentLabel
        '
        Me.InstrumentLabel.AutoSize = True
        Me.InstrumentLabel.Location = New System.Drawing.Point(20, 34)
        Me.InstrumentLabel.Name = "InstrumentLabel"
        Me.InstrumentLabel.Size = New System.Drawing.Size(68, 13)
        Me.InstrumentLabel.TabIndex = 3
        Me.InstrumentLabel.Text = "Search Text:"
        '
        'itemsReturnedList
        '
        Me.itemsReturnedList.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.itemsReturnedList.FormattingEnabled = True
        Me.itemsReturnedList.Items.AddRange(New Object() {"10", "25", "50", "100", "250", "500", "1000"})
        Me.itemsReturnedList.Location = New System.Drawing.Point(167, 105)
        Me.itemsReturnedList.Name = "itemsReturnedList"
        Me.itemsReturnedList.Size = New System.Drawing.Size(73, 21)
        Me.itemsReturnedList.TabIndex = 4
        '
        'itemLabel
        '
        Me.itemLabel.AutoSize = True
        Me.itemLabel.Location = New System.Drawing.Point(20, 108)
        Me.itemLabel.Name = "itemLabel"
        Me.itemLabel.Size = New System.Drawing.Size(82, 13)
        Me.itemLabel.TabIndex = 5
        Me.itemLabel.Text = "Items to Return:"
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.itemLabel)
        Me.GroupBox1.Controls.Add(Me.itemsReturnedList)
        Me.GroupBox1.Controls.Add(Me.InstrumentLabel)
        Me.GroupBox1.Controls.Add(Me.SectorLabel)
        Me.GroupBox1.Controls.Add(Me.SectorList)
        Me.GroupBox1.Controls.Add(Me.InstrumentSearchText)
        Me.GroupBox1.Location = New System.Drawing.Point(19, 15)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(260, 144)
        Me.GroupBox1.TabIndex = 0
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Security Search Criteria"
        '
        'fieldSpecification
        '
        Me.fieldSpecification.Location = New System.Drawing.Point(22, 41)
        Me.fieldSpecification.Name = "fieldSpecification"
        Me.fieldSpecification.Size = New System.Drawing.Size(194, 20)
        Me.fieldSpecification.TabIndex = 0
        '
        'fieldBrowseButton
        '
        Me.fieldBrowseButton.Location = New System.Drawing.Point(223, 41)
        Me.fieldBrowseButton.Name = "fieldBrowseButton"
        Me.fieldBrowseButton.Size = New System.Drawing.Size(25, 20)
        Me.fieldBrowseButton.TabIndex = 1
        Me.fieldBrowseButton.Text = "..."
        Me.fieldBrowseButton.UseVisualStyleBackColor = True
        '
        'overrideSpecification
        '
        Me.overrideSpecification.Location = New System.Drawing.Point(22, 86)
        Me.overrideSpecification.Name = "overrideSpecification"
        Me.overrideSpecification.Size = New System.Drawing.Size(194, 20)
        Me.overrideSpecification.TabIndex = 2
        '
        'overrideBrowseButton
        '
        Me.overrideBrowseButton.Location = New System.Drawing.Point(223, 86)
        Me.overrideBrowseButton.Name = "overrideBrowseButton"
        Me.overrideBrowseButton.Size = New System.Drawing.Size(25, 20)
        Me.overrideBrowseButton.TabIndex = 3
        Me.overrideBrowseButton.Text = "..."
        Me.overrideBrowseButton.UseVisualStyleBackColor = True
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.OverrideLabel)
        Me.GroupBox2.Controls.Add(Me.Fieldlabel)
        Me.GroupBox2.Controls.Add(Me.overrideBrowseButton)
        Me.GroupBox2.Controls.Add(Me.overrideSpecification)
        Me.GroupBox2.Controls.Add(Me.fieldBrowseButton)
        Me.GroupBox2.Controls.Add(Me.fieldSpecification)
        Me.GroupBox2.Location = New System.Drawing.Point(19, 167)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(260, 130)
        Me.GroupBox2.TabIndex = 2
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Field Specification"
        '
        'OverrideLabel
        '
        Me.OverrideLabel.AutoSize = True
        Me.OverrideLabel.Location = New System.Drawing.Point(21, 67)
        Me.OverrideLabel.Name = "OverrideLabel"
        Me.OverrideLabel.Size = New System.Drawing.Size(55, 13)
        Me.OverrideLabel.TabIndex = 5
        Me.OverrideLabel.Text = "Overrides:"
        '
        'Fieldlabel
        '
        Me.Fieldlabel.AutoSize = True
        Me.Fieldlabel.Location = New System.Drawing.Point(21, 22)
        Me.Fieldlabel.Name = "Fieldlabel"
        Me.Fieldlabel.Size = New System.Drawing.Size(63, 13)
        Me.Fieldlabel.TabIndex = 4
        Me.Fieldlabel.Text = "Field Name:"
        '
        'OKButton
        '
        Me.OKButton.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.OKButton.Location = New System.Drawing.Point(45, 307)
        Me.OKButton.Name = "OKButton"
        Me.OKButton.Size = New System.Drawing.Size(75, 23)
        Me.OKButton.TabIndex = 3
        Me.OKButton.Text = "OK"
        Me.OKButton.UseVisualStyleBackColor = True
        '
        'myCancelButton
        '
        Me.myCancelButton.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.myCancelButton.Location = New System.Drawing.Point(179, 308)
        Me.myCancelButton.Name = "myCancelButton"
        Me.myCancelButton.Size = New System.Drawing.Size(75, 23)
        Me.myCancelButton.TabIndex = 4
        Me.myCancelButton.Text = "Cancel"
        Me.myCancelButton.UseVisualStyleBackColor = True
        '
        'BrowseDialog
        '
        Me.AcceptButton = Me.OKButton
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(300, 347)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.myCancelButton)
        Me.Controls.Add(Me.OKButton)
        Me.Controls.Add(Me.GroupBox1)
        Me.Name = "BrowseDialog"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Browse Bloomberg"
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents InstrumentSearchText As System.Windows.Forms.TextBox
    Friend WithEvents SectorList As System.Windows.Forms.ComboBox
    Friend WithEvents SectorLabel As System.Windows.Forms.Label
    Friend WithEvents InstrumentLabel As System.Windows.Forms.Label
    Friend WithEvents itemsReturnedList As System.Windows.Forms.ComboBox
    Friend WithEvents itemLabel As System.Windows.Forms.Label
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents fieldSpecification As System.Windows.Forms.TextBox
    Friend WithEvents fieldBrowseButton As System.Windows.Forms.Button
    Friend WithEvents overrideSpecification As System.Windows.Forms.TextBox
    Friend WithEvents overrideBrowseButton As System.Windows.Forms.Button
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents OKButton As System.Windows.Forms.Button
    Friend WithEvents myCancelButton As System.Windows.Forms.Button
    Friend WithEvents OverrideLabel As System.Windows.Forms.Label
    Friend WithEvents Fieldlabel As System.Windows.Forms.Label
End Class
