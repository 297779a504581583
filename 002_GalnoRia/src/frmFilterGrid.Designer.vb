<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmFilterGrid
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
        Me.components = New System.ComponentModel.Container()
        Me.grpTimePeriod = New System.Windows.Forms.GroupBox()
        Me.txtEndPeriod = New System.Windows.Forms.TextBox()
        Me.lblEndPeriod = New System.Windows.Forms.Label()
        Me.txtStartPeriod = New System.Windows.Forms.TextBox()
        Me.lblStartPeriod = New System.Windows.Forms.Label()
        Me.cmdGet = New System.Windows.Forms.Button()
        Me.cmdCancel = New System.Windows.Forms.Button()
        Me.dataGridFilter = New System.Windows.Forms.DataGridView()
        Me.DataGridViewTextBoxColumn1 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Ids = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.DataGridViewTextBoxColumn2 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.DataGridViewButtonColumn1 = New System.Windows.Forms.DataGridViewButtonColumn()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.grpTimePeriod.SuspendLayout()
        CType(Me.dataGridFilter, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'grpTimePeriod
        '
        Me.grpTimePeriod.Controls.Add(Me.txtEndPeriod)
        Me.grpTimePeriod.Controls.Add(Me.lblEndPeriod)
        Me.grpTimePeriod.Controls.Add(Me.txtStartPeriod)
        Me.grpTimePeriod.Controls.Add(Me.lblStartPeriod)
        Me.grpTimePeriod.Location = New System.Drawing.Point(7, 203)
        Me.grpTimePeriod.Name = "grpTimePeriod"
        Me.grpTimePeriod.Size = New System.Drawing.Size(371, 52)
        Me.grpTimePeriod.TabIndex = 8
        Me.grpTimePeriod.TabStop = False
        Me.grpTimePeriod.Visible = False
        '
        'txtEndPeriod
        '
        Me.txtEndPeriod.Location = New System.Drawing.Point(251, 19)
        Me.txtEndPeriod.Name = "txtEndPeriod"
        Me.txtEndPeriod.Size = New System.Drawing.Size(100, 20)
        Me.txtEndPeriod.TabIndex = 8
        Me.txtEndPeriod.Visible = False
        '
        'lblEndPeriod
        '
        Me.lblEndPeriod.AutoSize = True
        Me.lblEndPeriod.Location = New System.Drawing.Point(190, 22)
        Me.lblEndPeriod.Name = "lblEndPeriod"
        Me.lblEndPeriod.Size = New System.Drawing.Size(59, 13)
        Me.lblEndPeriod.TabIndex = 7
        Me.lblEndPeriod.Text = "End Period"
        Me.lblEndPeriod.Visible = False
        '
        'txtStartPeriod
        '
        Me.txtStartPeriod.Location = New System.Drawing.Point(70, 19)
        Me.txtStartPeriod.Name = "txtStartPeriod"
        Me.txtStartPeriod.Size = New System.Drawing.Size(100, 20)
        Me.txtStartPeriod.TabIndex = 6
        Me.txtStartPeriod.Visible = False
        '
        'lblStartPeriod
        '
        Me.lblStartPeriod.AutoSize = True
        Me.lblStartPeriod.Location = New System.Drawing.Point(7, 22)
        Me.lblStartPeriod.Name = "lblStartPeriod"
        Me.lblStartPeriod.Size = New System.Drawing.Size(62, 13)
        Me.lblStartPeriod.TabIndex = 5
        Me.lblStartPeriod.Text = "Start Period"
        Me.lblStartPeriod.Visible = False
        '
        'cmdGet
        '
        Me.cmdGet.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.cmdGet.Location = New System.Drawing.Point(295, 12)
        Me.cmdGet.Name = "cmdGet"
        Me.cmdGet.Size = New System.Drawing.Size(75, 23)
        Me.cmdGet.TabIndex = 7
        Me.cmdGet.Text = "Get"
        Me.cmdGet.UseVisualStyleBackColor = True
        '
        'cmdCancel
        '
        Me.cmdCancel.CausesValidation = False
        Me.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmdCancel.Location = New System.Drawing.Point(295, 41)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(75, 23)
        Me.cmdCancel.TabIndex = 9
        Me.cmdCancel.Text = "Cancel"
        Me.cmdCancel.UseVisualStyleBackColor = True
        '
        'dataGridFilter
        '
        Me.dataGridFilter.AllowUserToAddRows = False
        Me.dataGridFilter.AllowUserToDeleteRows = False
        Me.dataGridFilter.AllowUserToResizeRows = False
        Me.dataGridFilter.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dataGridFilter.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.DataGridViewTextBoxColumn1, Me.Ids, Me.DataGridViewTextBoxColumn2, Me.DataGridViewButtonColumn1})
        Me.dataGridFilter.Location = New System.Drawing.Point(7, 12)
        Me.dataGridFilter.MultiSelect = False
        Me.dataGridFilter.Name = "dataGridFilter"
        Me.dataGridFilter.RowHeadersVisible = False
        Me.dataGridFilter.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.dataGridFilter.Size = New System.Drawing.Size(273, 115)
        Me.dataGridFilter.TabIndex = 10
        '
        'DataGridViewTextBoxColumn1
        '
        Me.DataGridViewTextBoxColumn1.HeaderText = "Filter Name"
        Me.DataGridViewTextBoxColumn1.Name = "DataGridViewTextBoxColumn1"
        Me.DataGridViewTextBoxColumn1.ReadOnly = True
        Me.DataGridViewTextBoxColumn1.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        '
        'Ids
        '
        Me.Ids.HeaderText = "Ids"
        Me.Ids.Name = "Ids"
        Me.Ids.Visible = False
        '
        'DataGridViewTextBoxColumn2
        '
        Me.DataGridViewTextBoxColumn2.HeaderText = "Value"
        Me.DataGridViewTextBoxColumn2.Name = "DataGridViewTextBoxColumn2"
        Me.DataGridViewTextBoxColumn2.ReadOnly = True
        Me.DataGridViewTextBoxColumn2.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        Me.DataGridViewTextBoxColumn2.Width = 130
        '
        'DataGridViewButtonColumn1
        '
        Me.DataGridViewButtonColumn1.HeaderText = ""
        Me.DataGridViewButtonColumn1.Name = "DataGridViewButtonColumn1"
        Me.DataGridViewButtonColumn1.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.DataGridViewButtonColumn1.Width = 20
        '
        'frmFilterGrid
        '
        Me.AcceptButton = Me.cmdGet
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.cmdCancel
        Me.ClientSize = New System.Drawing.Size(379, 151)
        Me.ControlBox = False
        Me.Controls.Add(Me.dataGridFilter)
        Me.Controls.Add(Me.grpTimePeriod)
        Me.Controls.Add(Me.cmdGet)
        Me.Controls.Add(Me.cmdCancel)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Name = "frmFilterGrid"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Select Filter Criteria"
        Me.grpTimePeriod.ResumeLayout(False)
        Me.grpTimePeriod.PerformLayout()
        CType(Me.dataGridFilter, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents grpTimePeriod As System.Windows.Forms.GroupBox
    Friend WithEvents txtEndPeriod As System.Windows.Forms.TextBox
    Friend WithEvents lblEndPeriod As System.Windows.Forms.Label
    Friend WithEvents txtStartPeriod As System.Windows.Forms.TextBox
    Friend WithEvents lblStartPeriod As System.Windows.Forms.Label
    Friend WithEvents cmdGet As System.Windows.Forms.Button
    Friend WithEvents cmdCancel As System.Windows.Forms.Button
    Friend WithEvents dataGridFilter As System.Windows.Forms.DataGridView
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents DataGridViewTextBoxColumn1 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Ids As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents DataGridViewTextBoxColumn2 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents DataGridViewButtonColumn1 As System.Windows.Forms.DataGridViewButtonColumn
End Class
