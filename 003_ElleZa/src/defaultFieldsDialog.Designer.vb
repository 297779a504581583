<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class defaultFieldsDialog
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
        Me.sectorList = New System.Windows.Forms.ComboBox
        Me.Label1 = New System.Windows.Forms.Label
        Me.okButton = New System.Windows.Forms.Button
        Me.myCancelButton = New System.Windows.Forms.Button
        Me.addButton = New System.Windows.Forms.Button
        Me.removeButton = New System.Windows.Forms.Button
        Me.fieldList = New System.Windows.Forms.ListView
        Me.Label2 = New System.Windows.Forms.Label
        Me.upButton = New System.Windows.Forms.Button
        Me.downButton = New System.Windows.Forms.Button
        Me.RenameButton = New System.Windows.Forms.Button
        Me.editAllButton = New System.Windows.Forms.Button
        Me.SuspendLayout()
        '
        'sectorList
        '
        Me.sectorList.AutoCompleteMode = System.Windows.Forms.AutoCompleteMode.Suggest
        Me.sectorList.AutoCompleteSource = System.Windows.Forms.AutoCompleteSource.ListItems
        Me.sectorList.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.sectorList.FormattingEnabled = True
        Me.sectorList.Location = New System.Drawing.Point(163, 52)
        Me.sectorList.Name = "sectorList"
        Me.sectorList.Size = New System.Drawing.Size(130, 21)
        Me.sectorList.TabIndex = 0
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(33, 56)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(77, 13)
        Me.Label1.TabIndex = 1
        Me.Label1.Text = "Market Sector:"
        '
        'okButton
        '
        Me.okButton.Location = New System.Drawing.Point(94, 403)
        Me.okButton.Name = "okButton"
        Me.okButton.Size = New System.Drawing.Size(75, 23)
        Me.okButton.TabIndex = 2
        Me.okButton.Text = "OK"
        Me.okButton.UseVisualStyleBackColor = True
        '
        'myCancelButton
        '
        Me.myCancelButton.Location = New System.Drawing.Point(234, 402)
        Me.myCancelButton.Name = "myCancelButton"
        Me.myCancelButton.Size = New System.Drawing.Size(75, 23)
        Me.myCancelButton.TabIndex = 3
        Me.myCancelButton.Text = "Cancel"
        Me.myCancelButton.UseVisualStyleBackColor = True
        '
        'addButton
        '
        Me.addButton.Location = New System.Drawing.Point(379, 120)
        Me.addButton.Name = "addButton"
        Me.addButton.Size = New System.Drawing.Size(75, 23)
        Me.addButton.TabIndex = 5
        Me.addButton.Text = "Add"
        Me.addButton.UseVisualStyleBackColor = True
        '
        'removeButton
        '
        Me.removeButton.Location = New System.Drawing.Point(379, 153)
        Me.removeButton.Name = "removeButton"
        Me.removeButton.Size = New System.Drawing.Size(75, 23)
        Me.removeButton.TabIndex = 6
        Me.removeButton.Text = "Remove"
        Me.removeButton.UseVisualStyleBackColor = True
        '
        'fieldList
        '
        Me.fieldList.FullRowSelect = True
        Me.fieldList.GridLines = True
        Me.fieldList.LabelEdit = True
        Me.fieldList.Location = New System.Drawing.Point(35, 105)
        Me.fieldList.Name = "fieldList"
        Me.fieldList.Size = New System.Drawing.Size(319, 255)
        Me.fieldList.TabIndex = 7
        Me.fieldList.UseCompatibleStateImageBehavior = False
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(33, 15)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(321, 13)
        Me.Label2.TabIndex = 8
        Me.Label2.Text = "Select Additional Static Fields to fetch as EViews Object Attributes:"
        '
        'upButton
        '
        Me.upButton.Location = New System.Drawing.Point(379, 235)
        Me.upButton.Name = "upButton"
        Me.upButton.Size = New System.Drawing.Size(75, 23)
        Me.upButton.TabIndex = 9
        Me.upButton.Text = "Move Up"
        Me.upButton.UseVisualStyleBackColor = True
        '
        'downButton
        '
        Me.downButton.Location = New System.Drawing.Point(379, 270)
        Me.downButton.Name = "downButton"
        Me.downButton.Size = New System.Drawing.Size(75, 23)
        Me.downButton.TabIndex = 10
        Me.downButton.Text = "Move Down"
        Me.downButton.UseVisualStyleBackColor = True
        '
        'RenameButton
        '
        Me.RenameButton.Location = New System.Drawing.Point(379, 185)
        Me.RenameButton.Name = "RenameButton"
        Me.RenameButton.Size = New System.Drawing.Size(75, 23)
        Me.RenameButton.TabIndex = 11
        Me.RenameButton.Text = "Rename"
        Me.RenameButton.UseVisualStyleBackColor = True
        '
        'editAllButton
        '
        Me.editAllButton.Location = New System.Drawing.Point(379, 325)
        Me.editAllButton.Name = "editAllButton"
        Me.editAllButton.Size = New System.Drawing.Size(75, 23)
        Me.editAllButton.TabIndex = 12
        Me.editAllButton.Text = "Edit All"
        Me.editAllButton.UseVisualStyleBackColor = True
        '
        'defaultFieldsDialog
        '
        Me.AcceptButton = Me.okButton
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(488, 449)
        Me.Controls.Add(Me.editAllButton)
        Me.Controls.Add(Me.RenameButton)
        Me.Controls.Add(Me.downButton)
        Me.Controls.Add(Me.upButton)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.fieldList)
        Me.Controls.Add(Me.removeButton)
        Me.Controls.Add(Me.addButton)
        Me.Controls.Add(Me.myCancelButton)
        Me.Controls.Add(Me.okButton)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.sectorList)
        Me.Name = "defaultFieldsDialog"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Configure Preferences"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents sectorList As System.Windows.Forms.ComboBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents okButton As System.Windows.Forms.Button
    Friend WithEvents myCancelButton As System.Windows.Forms.Button
    Friend WithEvents addButton As System.Windows.Forms.Button
    Friend WithEvents removeButton As System.Windows.Forms.Button
    Friend WithEvents fieldList As System.Windows.Forms.ListView
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents upButton As System.Windows.Forms.Button
    Friend WithEvents downButton As System.Windows.Forms.Button
    Friend WithEvents RenameButton As System.Windows.Forms.Button
    Friend WithEvents editAllButton As System.Windows.Forms.Button
End Class
