<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmDimensionFilter
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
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
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.btnSave = New System.Windows.Forms.Button()
        Me.chckdListBox = New System.Windows.Forms.CheckedListBox()
        Me.lblSelectedFilters = New System.Windows.Forms.Label()
        Me.txtFilterInput = New System.Windows.Forms.TextBox()
        Me.btnResetFilters = New System.Windows.Forms.Button()
        Me.lblSearch = New System.Windows.Forms.Label()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.btnRevertSelection = New System.Windows.Forms.Button()
        Me.lblSelectedCount = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'btnSave
        '
        Me.btnSave.Location = New System.Drawing.Point(440, 280)
        Me.btnSave.Name = "btnSave"
        Me.btnSave.Size = New System.Drawing.Size(75, 23)
        Me.btnSave.TabIndex = 4
        Me.btnSave.Text = "Save"
        Me.btnSave.UseVisualStyleBackColor = True
        '
        'chckdListBox
        '
        Me.chckdListBox.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.chckdListBox.FormattingEnabled = True
        Me.chckdListBox.HorizontalScrollbar = True
        Me.chckdListBox.Location = New System.Drawing.Point(29, 87)
        Me.chckdListBox.Name = "chckdListBox"
        Me.chckdListBox.Size = New System.Drawing.Size(486, 123)
        Me.chckdListBox.TabIndex = 5
        '
        'lblSelectedFilters
        '
        Me.lblSelectedFilters.AutoSize = True
        Me.lblSelectedFilters.Location = New System.Drawing.Point(30, 244)
        Me.lblSelectedFilters.MaximumSize = New System.Drawing.Size(486, 16)
        Me.lblSelectedFilters.Name = "lblSelectedFilters"
        Me.lblSelectedFilters.Size = New System.Drawing.Size(44, 16)
        Me.lblSelectedFilters.TabIndex = 6
        Me.lblSelectedFilters.Text = "<Any>"
        '
        'txtFilterInput
        '
        Me.txtFilterInput.Location = New System.Drawing.Point(29, 49)
        Me.txtFilterInput.Name = "txtFilterInput"
        Me.txtFilterInput.Size = New System.Drawing.Size(213, 22)
        Me.txtFilterInput.TabIndex = 7
        '
        'btnResetFilters
        '
        Me.btnResetFilters.Location = New System.Drawing.Point(423, 48)
        Me.btnResetFilters.Name = "btnResetFilters"
        Me.btnResetFilters.Size = New System.Drawing.Size(92, 23)
        Me.btnResetFilters.TabIndex = 8
        Me.btnResetFilters.Text = "Reset"
        Me.btnResetFilters.UseVisualStyleBackColor = True
        '
        'lblSearch
        '
        Me.lblSearch.AutoSize = True
        Me.lblSearch.Location = New System.Drawing.Point(26, 21)
        Me.lblSearch.Name = "lblSearch"
        Me.lblSearch.Size = New System.Drawing.Size(50, 16)
        Me.lblSearch.TabIndex = 9
        Me.lblSearch.Text = "Search"
        '
        'btnCancel
        '
        Me.btnCancel.Location = New System.Drawing.Point(342, 280)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(75, 23)
        Me.btnCancel.TabIndex = 11
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'btnRevertSelection
        '
        Me.btnRevertSelection.Location = New System.Drawing.Point(287, 49)
        Me.btnRevertSelection.Name = "btnRevertSelection"
        Me.btnRevertSelection.Size = New System.Drawing.Size(130, 23)
        Me.btnRevertSelection.TabIndex = 12
        Me.btnRevertSelection.Text = "Invert Selection"
        Me.btnRevertSelection.UseVisualStyleBackColor = True
        '
        'lblSelectedCount
        '
        Me.lblSelectedCount.AutoSize = True
        Me.lblSelectedCount.Location = New System.Drawing.Point(29, 222)
        Me.lblSelectedCount.Name = "lblSelectedCount"
        Me.lblSelectedCount.Size = New System.Drawing.Size(87, 16)
        Me.lblSelectedCount.TabIndex = 14
        Me.lblSelectedCount.Text = "0/15 selected"
        '
        'frmDimensionFilter
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 16.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(545, 315)
        Me.ControlBox = False
        Me.Controls.Add(Me.lblSelectedCount)
        Me.Controls.Add(Me.btnRevertSelection)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.lblSearch)
        Me.Controls.Add(Me.btnResetFilters)
        Me.Controls.Add(Me.txtFilterInput)
        Me.Controls.Add(Me.lblSelectedFilters)
        Me.Controls.Add(Me.chckdListBox)
        Me.Controls.Add(Me.btnSave)
        Me.Name = "frmDimensionFilter"
        Me.Text = "Select Filters"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents btnSave As Windows.Forms.Button
    Friend WithEvents chckdListBox As Windows.Forms.CheckedListBox
    Friend WithEvents lblSelectedFilters As Windows.Forms.Label
    Friend WithEvents txtFilterInput As Windows.Forms.TextBox
    Friend WithEvents btnResetFilters As Windows.Forms.Button
    Friend WithEvents lblSearch As Windows.Forms.Label
    Friend WithEvents btnCancel As Windows.Forms.Button
    Friend WithEvents btnRevertSelection As Windows.Forms.Button
    Friend WithEvents lblSelectedCount As Windows.Forms.Label
End Class
