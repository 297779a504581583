<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
<Global.System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Naming", "CA1726")>
Partial Class ucSearchForSeriesIds
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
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
        components = New ComponentModel.Container()
        TableLayoutPanel1 = New TableLayoutPanel()
        SeriesIdsRichEditBox = New RichTextBox()
        ContextMenuStrip1 = New ContextMenuStrip(components)
        CopyToolStripMenuItem = New ToolStripMenuItem()
        PasteToolStripMenuItem = New ToolStripMenuItem()
        ClearToolStripMenuItem = New ToolStripMenuItem()
        Label1 = New Label()
        Panel1 = New Panel()
        TableLayoutPanel1.SuspendLayout()
        ContextMenuStrip1.SuspendLayout()
        SuspendLayout()
        '
        'TableLayoutPanel1
        '
        TableLayoutPanel1.ColumnCount = 1
        TableLayoutPanel1.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100F))
        TableLayoutPanel1.Controls.Add(SeriesIdsRichEditBox, 0, 1)
        TableLayoutPanel1.Controls.Add(Label1, 0, 0)
        TableLayoutPanel1.Controls.Add(Panel1, 0, 2)
        TableLayoutPanel1.Dock = DockStyle.Fill
        TableLayoutPanel1.Location = New Point(0, 0)
        TableLayoutPanel1.Name = "TableLayoutPanel1"
        TableLayoutPanel1.RowCount = 3
        TableLayoutPanel1.RowStyles.Add(New RowStyle(SizeType.Percent, 4.99554F))
        TableLayoutPanel1.RowStyles.Add(New RowStyle(SizeType.Percent, 89.28571F))
        TableLayoutPanel1.RowStyles.Add(New RowStyle(SizeType.Percent, 5.803571F))
        TableLayoutPanel1.Size = New Size(321, 448)
        TableLayoutPanel1.TabIndex = 0
        '
        'SeriesIdsRichEditBox
        '
        SeriesIdsRichEditBox.BorderStyle = BorderStyle.FixedSingle
        SeriesIdsRichEditBox.ContextMenuStrip = ContextMenuStrip1
        SeriesIdsRichEditBox.Dock = DockStyle.Fill
        SeriesIdsRichEditBox.Location = New Point(5, 25)
        SeriesIdsRichEditBox.Margin = New Padding(5, 3, 5, 3)
        SeriesIdsRichEditBox.Name = "SeriesIdsRichEditBox"
        SeriesIdsRichEditBox.Size = New Size(311, 393)
        SeriesIdsRichEditBox.TabIndex = 0
        SeriesIdsRichEditBox.Text = ""
        '
        'ContextMenuStrip1
        '
        ContextMenuStrip1.ImageScalingSize = New Size(20, 20)
        ContextMenuStrip1.Items.AddRange(New ToolStripItem() {CopyToolStripMenuItem, PasteToolStripMenuItem, ClearToolStripMenuItem})
        ContextMenuStrip1.Name = "ContextMenuStrip1"
        ContextMenuStrip1.Size = New Size(113, 76)
        '
        'CopyToolStripMenuItem
        '
        CopyToolStripMenuItem.Name = "CopyToolStripMenuItem"
        CopyToolStripMenuItem.Size = New Size(112, 24)
        CopyToolStripMenuItem.Text = "Copy"
        '
        'PasteToolStripMenuItem
        '
        PasteToolStripMenuItem.Name = "PasteToolStripMenuItem"
        PasteToolStripMenuItem.Size = New Size(112, 24)
        PasteToolStripMenuItem.Text = "Paste"
        '
        'ClearToolStripMenuItem
        '
        ClearToolStripMenuItem.Name = "ClearToolStripMenuItem"
        ClearToolStripMenuItem.Size = New Size(112, 24)
        ClearToolStripMenuItem.Text = "Clear"
        '
        'Label1
        '
        Label1.AutoSize = True
        Label1.Dock = DockStyle.Top
        Label1.Location = New Point(3, 0)
        Label1.Name = "Label1"
        Label1.Size = New Size(315, 16)
        Label1.TabIndex = 1
        Label1.Text = "Enter Series Id(s):"
        '
        'Panel1
        '
        Panel1.Dock = DockStyle.Fill
        Panel1.Location = New Point(3, 424)
        Panel1.Name = "Panel1"
        Panel1.Size = New Size(315, 21)
        Panel1.TabIndex = 2
        '
        'ucSearchForSeriesIds
        '
        AutoScaleDimensions = New SizeF(8F, 16F)
        AutoScaleMode = AutoScaleMode.Font
        BackColor = SystemColors.Window
        Controls.Add(TableLayoutPanel1)
        Name = "ucSearchForSeriesIds"
        Size = New Size(321, 448)
        TableLayoutPanel1.ResumeLayout(False)
        TableLayoutPanel1.PerformLayout()
        ContextMenuStrip1.ResumeLayout(False)
        ResumeLayout(False)

    End Sub

    Friend WithEvents TableLayoutPanel1 As TableLayoutPanel
    Friend WithEvents SeriesIdsRichEditBox As RichTextBox
    Friend WithEvents Label1 As Label
    Friend WithEvents Panel1 As Panel
    Friend WithEvents Timer1 As Timer
    Friend WithEvents ContextMenuStrip1 As ContextMenuStrip
    Friend WithEvents CopyToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents PasteToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ClearToolStripMenuItem As ToolStripMenuItem
End Class
