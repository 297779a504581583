<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class CategoryBrowserControl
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
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(CategoryBrowserControl))
        Me.ChildListView = New System.Windows.Forms.ListView()
        Me.ContextMenuStrip1 = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.OpenToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.OpenCategoryToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.OpenReleaseToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ShowTagsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ShowUpdatesToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator()
        Me.CopyToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.CopyReleasesToolStripMenu = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator2 = New System.Windows.Forms.ToolStripSeparator()
        Me.OpenLinkToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ImageList1 = New System.Windows.Forms.ImageList(Me.components)
        Me.MenuStrip1 = New System.Windows.Forms.MenuStrip()
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.FlowLayoutPanel1 = New System.Windows.Forms.FlowLayoutPanel()
        Me.realtimeLabel = New System.Windows.Forms.Label()
        Me.RealTimePicker = New System.Windows.Forms.DateTimePicker()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.SortOrderCombo = New System.Windows.Forms.ComboBox()
        Me.AddFilterButton = New System.Windows.Forms.Button()
        Me.MenuStrip2 = New System.Windows.Forms.MenuStrip()
        Me.Timer2 = New System.Windows.Forms.Timer(Me.components)
        Me.FlowLayoutPanel2 = New System.Windows.Forms.FlowLayoutPanel()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.TagTextBox = New System.Windows.Forms.TextBox()
        Me.ContextMenuStrip1.SuspendLayout()
        Me.FlowLayoutPanel1.SuspendLayout()
        Me.FlowLayoutPanel2.SuspendLayout()
        Me.SuspendLayout()
        '
        'ChildListView
        '
        Me.ChildListView.ContextMenuStrip = Me.ContextMenuStrip1
        Me.ChildListView.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ChildListView.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.ChildListView.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.None
        Me.ChildListView.LabelWrap = False
        Me.ChildListView.Location = New System.Drawing.Point(0, 51)
        Me.ChildListView.Name = "ChildListView"
        Me.ChildListView.Size = New System.Drawing.Size(383, 259)
        Me.ChildListView.SmallImageList = Me.ImageList1
        Me.ChildListView.TabIndex = 1
        Me.ChildListView.UseCompatibleStateImageBehavior = False
        Me.ChildListView.View = System.Windows.Forms.View.List
        '
        'ContextMenuStrip1
        '
        Me.ContextMenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.OpenToolStripMenuItem, Me.OpenCategoryToolStripMenuItem, Me.OpenReleaseToolStripMenuItem, Me.ShowTagsToolStripMenuItem, Me.ShowUpdatesToolStripMenuItem, Me.ToolStripSeparator1, Me.CopyToolStripMenuItem, Me.CopyReleasesToolStripMenu, Me.ToolStripSeparator2, Me.OpenLinkToolStripMenuItem})
        Me.ContextMenuStrip1.Name = "ContextMenuStrip1"
        Me.ContextMenuStrip1.Size = New System.Drawing.Size(187, 192)
        '
        'OpenToolStripMenuItem
        '
        Me.OpenToolStripMenuItem.Name = "OpenToolStripMenuItem"
        Me.OpenToolStripMenuItem.Size = New System.Drawing.Size(186, 22)
        Me.OpenToolStripMenuItem.Text = "Open"
        '
        'OpenCategoryToolStripMenuItem
        '
        Me.OpenCategoryToolStripMenuItem.Name = "OpenCategoryToolStripMenuItem"
        Me.OpenCategoryToolStripMenuItem.Size = New System.Drawing.Size(186, 22)
        Me.OpenCategoryToolStripMenuItem.Text = "Jump to Category"
        '
        'OpenReleaseToolStripMenuItem
        '
        Me.OpenReleaseToolStripMenuItem.Name = "OpenReleaseToolStripMenuItem"
        Me.OpenReleaseToolStripMenuItem.Size = New System.Drawing.Size(186, 22)
        Me.OpenReleaseToolStripMenuItem.Text = "Jump to Release"
        '
        'ShowTagsToolStripMenuItem
        '
        Me.ShowTagsToolStripMenuItem.Name = "ShowTagsToolStripMenuItem"
        Me.ShowTagsToolStripMenuItem.Size = New System.Drawing.Size(186, 22)
        Me.ShowTagsToolStripMenuItem.Text = "Filter by Tags..."
        '
        'ShowUpdatesToolStripMenuItem
        '
        Me.ShowUpdatesToolStripMenuItem.Name = "ShowUpdatesToolStripMenuItem"
        Me.ShowUpdatesToolStripMenuItem.Size = New System.Drawing.Size(186, 22)
        Me.ShowUpdatesToolStripMenuItem.Text = "Show Release Dates..."
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        Me.ToolStripSeparator1.Size = New System.Drawing.Size(183, 6)
        '
        'CopyToolStripMenuItem
        '
        Me.CopyToolStripMenuItem.Name = "CopyToolStripMenuItem"
        Me.CopyToolStripMenuItem.Size = New System.Drawing.Size(186, 22)
        Me.CopyToolStripMenuItem.Text = "Copy"
        '
        'CopyReleasesToolStripMenu
        '
        Me.CopyReleasesToolStripMenu.Name = "CopyReleasesToolStripMenu"
        Me.CopyReleasesToolStripMenu.Size = New System.Drawing.Size(186, 22)
        Me.CopyReleasesToolStripMenu.Text = "Copy As Of..."
        '
        'ToolStripSeparator2
        '
        Me.ToolStripSeparator2.Name = "ToolStripSeparator2"
        Me.ToolStripSeparator2.Size = New System.Drawing.Size(183, 6)
        '
        'OpenLinkToolStripMenuItem
        '
        Me.OpenLinkToolStripMenuItem.Name = "OpenLinkToolStripMenuItem"
        Me.OpenLinkToolStripMenuItem.Size = New System.Drawing.Size(186, 22)
        Me.OpenLinkToolStripMenuItem.Text = "Browse Web Link"
        '
        'ImageList1
        '
        Me.ImageList1.ImageStream = CType(resources.GetObject("ImageList1.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.ImageList1.TransparentColor = System.Drawing.Color.Transparent
        Me.ImageList1.Images.SetKeyName(0, "folder.ico")
        Me.ImageList1.Images.SetKeyName(1, "Series.ico")
        '
        'MenuStrip1
        '
        Me.MenuStrip1.Font = New System.Drawing.Font("Segoe UI", 8.5!)
        Me.MenuStrip1.Location = New System.Drawing.Point(0, 0)
        Me.MenuStrip1.Name = "MenuStrip1"
        Me.MenuStrip1.Padding = New System.Windows.Forms.Padding(0)
        Me.MenuStrip1.Size = New System.Drawing.Size(383, 24)
        Me.MenuStrip1.TabIndex = 1
        Me.MenuStrip1.Text = "MenuStrip1"
        '
        'Timer1
        '
        '
        'FlowLayoutPanel1
        '
        Me.FlowLayoutPanel1.Controls.Add(Me.realtimeLabel)
        Me.FlowLayoutPanel1.Controls.Add(Me.RealTimePicker)
        Me.FlowLayoutPanel1.Controls.Add(Me.Label1)
        Me.FlowLayoutPanel1.Controls.Add(Me.SortOrderCombo)
        Me.FlowLayoutPanel1.Controls.Add(Me.AddFilterButton)
        Me.FlowLayoutPanel1.Controls.Add(Me.MenuStrip2)
        Me.FlowLayoutPanel1.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.FlowLayoutPanel1.Location = New System.Drawing.Point(0, 310)
        Me.FlowLayoutPanel1.Name = "FlowLayoutPanel1"
        Me.FlowLayoutPanel1.Size = New System.Drawing.Size(383, 26)
        Me.FlowLayoutPanel1.TabIndex = 3
        '
        'realtimeLabel
        '
        Me.realtimeLabel.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.realtimeLabel.AutoSize = True
        Me.realtimeLabel.Location = New System.Drawing.Point(3, 8)
        Me.realtimeLabel.Margin = New System.Windows.Forms.Padding(3, 0, 0, 0)
        Me.realtimeLabel.Name = "realtimeLabel"
        Me.realtimeLabel.Size = New System.Drawing.Size(36, 13)
        Me.realtimeLabel.TabIndex = 4
        Me.realtimeLabel.Text = "As Of:"
        Me.realtimeLabel.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'RealTimePicker
        '
        Me.RealTimePicker.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.RealTimePicker.CustomFormat = """MMMM dd yyyy"""
        Me.RealTimePicker.Location = New System.Drawing.Point(42, 4)
        Me.RealTimePicker.Name = "RealTimePicker"
        Me.RealTimePicker.Size = New System.Drawing.Size(82, 20)
        Me.RealTimePicker.TabIndex = 3
        Me.RealTimePicker.Value = New Date(2014, 9, 12, 8, 50, 40, 0)
        '
        'Label1
        '
        Me.Label1.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(133, 8)
        Me.Label1.Margin = New System.Windows.Forms.Padding(6, 0, 0, 0)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(51, 13)
        Me.Label1.TabIndex = 9
        Me.Label1.Text = "Order By:"
        '
        'SortOrderCombo
        '
        Me.SortOrderCombo.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.SortOrderCombo.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.SortOrderCombo.FormattingEnabled = True
        Me.SortOrderCombo.Items.AddRange(New Object() {"Description", "Most Popular", "Recently Updated", "Earliest Values", "Latest Values", "Highest Frequency", "Lowest Frequency"})
        Me.SortOrderCombo.Location = New System.Drawing.Point(184, 4)
        Me.SortOrderCombo.Margin = New System.Windows.Forms.Padding(0, 3, 3, 3)
        Me.SortOrderCombo.Name = "SortOrderCombo"
        Me.SortOrderCombo.Size = New System.Drawing.Size(112, 21)
        Me.SortOrderCombo.TabIndex = 6
        '
        'AddFilterButton
        '
        Me.AddFilterButton.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.AddFilterButton.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.AddFilterButton.Location = New System.Drawing.Point(305, 3)
        Me.AddFilterButton.Margin = New System.Windows.Forms.Padding(6, 3, 3, 3)
        Me.AddFilterButton.Name = "AddFilterButton"
        Me.AddFilterButton.Size = New System.Drawing.Size(75, 23)
        Me.AddFilterButton.TabIndex = 8
        Me.AddFilterButton.Text = "Add Filter"
        Me.AddFilterButton.UseVisualStyleBackColor = True
        '
        'MenuStrip2
        '
        Me.MenuStrip2.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.MenuStrip2.Dock = System.Windows.Forms.DockStyle.None
        Me.MenuStrip2.Location = New System.Drawing.Point(0, 29)
        Me.MenuStrip2.Name = "MenuStrip2"
        Me.MenuStrip2.Size = New System.Drawing.Size(202, 24)
        Me.MenuStrip2.TabIndex = 7
        Me.MenuStrip2.Text = "MenuStrip2"
        '
        'Timer2
        '
        Me.Timer2.Interval = 1000
        '
        'FlowLayoutPanel2
        '
        Me.FlowLayoutPanel2.Controls.Add(Me.Label2)
        Me.FlowLayoutPanel2.Controls.Add(Me.TagTextBox)
        Me.FlowLayoutPanel2.Dock = System.Windows.Forms.DockStyle.Top
        Me.FlowLayoutPanel2.Location = New System.Drawing.Point(0, 24)
        Me.FlowLayoutPanel2.Name = "FlowLayoutPanel2"
        Me.FlowLayoutPanel2.Size = New System.Drawing.Size(383, 27)
        Me.FlowLayoutPanel2.TabIndex = 4
        '
        'Label2
        '
        Me.Label2.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(3, 6)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(62, 13)
        Me.Label2.TabIndex = 1
        Me.Label2.Text = "Search For:"
        '
        'TagTextBox
        '
        Me.TagTextBox.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.TagTextBox.Location = New System.Drawing.Point(74, 3)
        Me.TagTextBox.Margin = New System.Windows.Forms.Padding(6, 3, 3, 3)
        Me.TagTextBox.Name = "TagTextBox"
        Me.TagTextBox.Size = New System.Drawing.Size(284, 20)
        Me.TagTextBox.TabIndex = 0
        '
        'CategoryBrowserControl
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.ChildListView)
        Me.Controls.Add(Me.FlowLayoutPanel2)
        Me.Controls.Add(Me.FlowLayoutPanel1)
        Me.Controls.Add(Me.MenuStrip1)
        Me.Name = "CategoryBrowserControl"
        Me.Size = New System.Drawing.Size(383, 336)
        Me.ContextMenuStrip1.ResumeLayout(False)
        Me.FlowLayoutPanel1.ResumeLayout(False)
        Me.FlowLayoutPanel1.PerformLayout()
        Me.FlowLayoutPanel2.ResumeLayout(False)
        Me.FlowLayoutPanel2.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents ChildListView As System.Windows.Forms.ListView
    Friend WithEvents MenuStrip1 As System.Windows.Forms.MenuStrip
    Friend WithEvents ImageList1 As System.Windows.Forms.ImageList
    Friend WithEvents ContextMenuStrip1 As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents OpenToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents CopyToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    Friend WithEvents ShowUpdatesToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents FlowLayoutPanel1 As System.Windows.Forms.FlowLayoutPanel
    Friend WithEvents RealTimePicker As System.Windows.Forms.DateTimePicker
    Friend WithEvents realtimeLabel As System.Windows.Forms.Label
    Friend WithEvents Timer2 As System.Windows.Forms.Timer
    Friend WithEvents SortOrderCombo As System.Windows.Forms.ComboBox
    Friend WithEvents OpenCategoryToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents OpenLinkToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents OpenReleaseToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ToolStripSeparator2 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ShowTagsToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents CopyReleasesToolStripMenu As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MenuStrip2 As System.Windows.Forms.MenuStrip
    Friend WithEvents FlowLayoutPanel2 As System.Windows.Forms.FlowLayoutPanel
    Friend WithEvents TagTextBox As System.Windows.Forms.TextBox
    Friend WithEvents AddFilterButton As System.Windows.Forms.Button
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label

End Class
