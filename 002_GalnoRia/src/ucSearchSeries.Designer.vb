<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ucSearchSeries
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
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
        Me.lblDataset = New System.Windows.Forms.Label()
        Me.SplitContainer1 = New System.Windows.Forms.SplitContainer()
        Me.flpDimensions = New System.Windows.Forms.FlowLayoutPanel()
        Me.ucSeriesIds = New GalnoRia.ucSearchForSeriesIds()
        Me.dgvSeries = New GalnoRia.DD_DataGridView()
        Me.pnlBottom = New System.Windows.Forms.Panel()
        Me.lblStatus = New System.Windows.Forms.Label()
        Me.cbSelectAll = New System.Windows.Forms.CheckBox()
        Me.flpButtons = New System.Windows.Forms.FlowLayoutPanel()
        Me.btnCopy = New System.Windows.Forms.Button()
        Me.btnOpen = New System.Windows.Forms.Button()
        Me.btnGetSeries = New System.Windows.Forms.Button()
        Me.btnBack = New System.Windows.Forms.Button()
        Me.SplitContainer1.Panel1.SuspendLayout()
        Me.SplitContainer1.Panel2.SuspendLayout()
        Me.SplitContainer1.SuspendLayout()
        CType(Me.dgvSeries, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnlBottom.SuspendLayout()
        Me.flpButtons.SuspendLayout()
        Me.SuspendLayout()
        '
        'lblDataset
        '
        Me.lblDataset.Dock = System.Windows.Forms.DockStyle.Top
        Me.lblDataset.Location = New System.Drawing.Point(0, 0)
        Me.lblDataset.Name = "lblDataset"
        Me.lblDataset.Padding = New System.Windows.Forms.Padding(3)
        Me.lblDataset.Size = New System.Drawing.Size(828, 44)
        Me.lblDataset.TabIndex = 0
        '
        'SplitContainer1
        '
        Me.SplitContainer1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplitContainer1.Location = New System.Drawing.Point(0, 44)
        Me.SplitContainer1.Name = "SplitContainer1"
        '
        'SplitContainer1.Panel1
        '
        Me.SplitContainer1.Panel1.Controls.Add(Me.flpDimensions)
        Me.SplitContainer1.Panel1.Controls.Add(Me.ucSeriesIds)
        '
        'SplitContainer1.Panel2
        '
        Me.SplitContainer1.Panel2.Controls.Add(Me.dgvSeries)
        Me.SplitContainer1.Size = New System.Drawing.Size(828, 421)
        Me.SplitContainer1.SplitterDistance = 320
        Me.SplitContainer1.TabIndex = 1
        '
        'flpDimensions
        '
        Me.flpDimensions.AutoScroll = True
        Me.flpDimensions.Dock = System.Windows.Forms.DockStyle.Fill
        Me.flpDimensions.FlowDirection = System.Windows.Forms.FlowDirection.TopDown
        Me.flpDimensions.Location = New System.Drawing.Point(0, 0)
        Me.flpDimensions.Name = "flpDimensions"
        Me.flpDimensions.Size = New System.Drawing.Size(320, 421)
        Me.flpDimensions.TabIndex = 0
        Me.flpDimensions.WrapContents = False
        '
        'ucSeriesIds
        '
        Me.ucSeriesIds.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ucSeriesIds.Location = New System.Drawing.Point(0, 0)
        Me.ucSeriesIds.Name = "ucSeriesIds"
        Me.ucSeriesIds.Size = New System.Drawing.Size(320, 421)
        Me.ucSeriesIds.TabIndex = 1
        Me.ucSeriesIds.Visible = False
        '
        'dgvSeries
        '
        Me.dgvSeries.AllowUserToAddRows = False
        Me.dgvSeries.AllowUserToDeleteRows = False
        Me.dgvSeries.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgvSeries.Dock = System.Windows.Forms.DockStyle.Fill
        Me.dgvSeries.Location = New System.Drawing.Point(0, 0)
        Me.dgvSeries.Name = "dgvSeries"
        Me.dgvSeries.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.dgvSeries.Size = New System.Drawing.Size(504, 421)
        Me.dgvSeries.TabIndex = 0
        '
        'pnlBottom
        '
        Me.pnlBottom.Controls.Add(Me.lblStatus)
        Me.pnlBottom.Controls.Add(Me.cbSelectAll)
        Me.pnlBottom.Controls.Add(Me.flpButtons)
        Me.pnlBottom.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.pnlBottom.Location = New System.Drawing.Point(0, 465)
        Me.pnlBottom.Name = "pnlBottom"
        Me.pnlBottom.Size = New System.Drawing.Size(828, 36)
        Me.pnlBottom.TabIndex = 2
        '
        'lblStatus
        '
        Me.lblStatus.AutoEllipsis = True
        Me.lblStatus.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblStatus.Location = New System.Drawing.Point(110, 0)
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.Size = New System.Drawing.Size(384, 36)
        Me.lblStatus.TabIndex = 1
        Me.lblStatus.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'cbSelectAll
        '
        Me.cbSelectAll.Dock = System.Windows.Forms.DockStyle.Left
        Me.cbSelectAll.Location = New System.Drawing.Point(0, 0)
        Me.cbSelectAll.Name = "cbSelectAll"
        Me.cbSelectAll.Padding = New System.Windows.Forms.Padding(4, 0, 0, 0)
        Me.cbSelectAll.Size = New System.Drawing.Size(110, 36)
        Me.cbSelectAll.TabIndex = 0
        Me.cbSelectAll.Text = "Select all"
        Me.cbSelectAll.UseVisualStyleBackColor = True
        '
        'flpButtons
        '
        Me.flpButtons.AutoSize = True
        Me.flpButtons.Controls.Add(Me.btnCopy)
        Me.flpButtons.Controls.Add(Me.btnOpen)
        Me.flpButtons.Controls.Add(Me.btnGetSeries)
        Me.flpButtons.Controls.Add(Me.btnBack)
        Me.flpButtons.Dock = System.Windows.Forms.DockStyle.Right
        Me.flpButtons.FlowDirection = System.Windows.Forms.FlowDirection.RightToLeft
        Me.flpButtons.Location = New System.Drawing.Point(494, 0)
        Me.flpButtons.Name = "flpButtons"
        Me.flpButtons.Size = New System.Drawing.Size(334, 36)
        Me.flpButtons.TabIndex = 2
        Me.flpButtons.WrapContents = False
        '
        'btnCopy
        '
        Me.btnCopy.Location = New System.Drawing.Point(256, 3)
        Me.btnCopy.Name = "btnCopy"
        Me.btnCopy.Size = New System.Drawing.Size(75, 28)
        Me.btnCopy.TabIndex = 3
        Me.btnCopy.Text = "Copy"
        Me.btnCopy.UseVisualStyleBackColor = True
        '
        'btnOpen
        '
        Me.btnOpen.Location = New System.Drawing.Point(175, 3)
        Me.btnOpen.Name = "btnOpen"
        Me.btnOpen.Size = New System.Drawing.Size(75, 28)
        Me.btnOpen.TabIndex = 2
        Me.btnOpen.Text = "Open"
        Me.btnOpen.UseVisualStyleBackColor = True
        '
        'btnGetSeries
        '
        Me.btnGetSeries.Location = New System.Drawing.Point(84, 3)
        Me.btnGetSeries.Name = "btnGetSeries"
        Me.btnGetSeries.Size = New System.Drawing.Size(85, 28)
        Me.btnGetSeries.TabIndex = 1
        Me.btnGetSeries.Text = "Get series"
        Me.btnGetSeries.UseVisualStyleBackColor = True
        '
        'btnBack
        '
        Me.btnBack.Location = New System.Drawing.Point(3, 3)
        Me.btnBack.Name = "btnBack"
        Me.btnBack.Size = New System.Drawing.Size(75, 28)
        Me.btnBack.TabIndex = 0
        Me.btnBack.Text = "< Back"
        Me.btnBack.UseVisualStyleBackColor = True
        '
        'ucSearchSeries
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 16.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.SplitContainer1)
        Me.Controls.Add(Me.pnlBottom)
        Me.Controls.Add(Me.lblDataset)
        Me.Name = "ucSearchSeries"
        Me.Size = New System.Drawing.Size(828, 501)
        Me.SplitContainer1.Panel1.ResumeLayout(False)
        Me.SplitContainer1.Panel2.ResumeLayout(False)
        Me.SplitContainer1.ResumeLayout(False)
        CType(Me.dgvSeries, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnlBottom.ResumeLayout(False)
        Me.pnlBottom.PerformLayout()
        Me.flpButtons.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents lblDataset As System.Windows.Forms.Label
    Friend WithEvents SplitContainer1 As System.Windows.Forms.SplitContainer
    Friend WithEvents flpDimensions As System.Windows.Forms.FlowLayoutPanel
    Friend WithEvents ucSeriesIds As GalnoRia.ucSearchForSeriesIds
    Friend WithEvents dgvSeries As GalnoRia.DD_DataGridView
    Friend WithEvents pnlBottom As System.Windows.Forms.Panel
    Friend WithEvents lblStatus As System.Windows.Forms.Label
    Friend WithEvents cbSelectAll As System.Windows.Forms.CheckBox
    Friend WithEvents flpButtons As System.Windows.Forms.FlowLayoutPanel
    Friend WithEvents btnCopy As System.Windows.Forms.Button
    Friend WithEvents btnOpen As System.Windows.Forms.Button
    Friend WithEvents btnGetSeries As System.Windows.Forms.Button
    Friend WithEvents btnBack As System.Windows.Forms.Button
End Class
