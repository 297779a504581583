<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmFilter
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
        Me.Button1 = New System.Windows.Forms.Button()
        Me.grpTimePeriod = New System.Windows.Forms.GroupBox()
        Me.txtEndPeriod = New System.Windows.Forms.TextBox()
        Me.lblEndPeriod = New System.Windows.Forms.Label()
        Me.txtStartPeriod = New System.Windows.Forms.TextBox()
        Me.lblStartPeriod = New System.Windows.Forms.Label()
        Me.Button2 = New System.Windows.Forms.Button()
        Me.grpTimePeriod.SuspendLayout()
        Me.SuspendLayout()
        '
        'Button1
        '
        Me.Button1.Location = New System.Drawing.Point(421, 12)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(75, 23)
        Me.Button1.TabIndex = 0
        Me.Button1.Text = "Get"
        Me.Button1.UseVisualStyleBackColor = True
        '
        'grpTimePeriod
        '
        Me.grpTimePeriod.Controls.Add(Me.txtEndPeriod)
        Me.grpTimePeriod.Controls.Add(Me.lblEndPeriod)
        Me.grpTimePeriod.Controls.Add(Me.txtStartPeriod)
        Me.grpTimePeriod.Controls.Add(Me.lblStartPeriod)
        Me.grpTimePeriod.Location = New System.Drawing.Point(12, 217)
        Me.grpTimePeriod.Name = "grpTimePeriod"
        Me.grpTimePeriod.Size = New System.Drawing.Size(484, 52)
        Me.grpTimePeriod.TabIndex = 5
        Me.grpTimePeriod.TabStop = False
        '
        'txtEndPeriod
        '
        Me.txtEndPeriod.Location = New System.Drawing.Point(311, 19)
        Me.txtEndPeriod.Name = "txtEndPeriod"
        Me.txtEndPeriod.Size = New System.Drawing.Size(100, 20)
        Me.txtEndPeriod.TabIndex = 8
        '
        'lblEndPeriod
        '
        Me.lblEndPeriod.AutoSize = True
        Me.lblEndPeriod.Location = New System.Drawing.Point(250, 22)
        Me.lblEndPeriod.Name = "lblEndPeriod"
        Me.lblEndPeriod.Size = New System.Drawing.Size(59, 13)
        Me.lblEndPeriod.TabIndex = 7
        Me.lblEndPeriod.Text = "End Period"
        '
        'txtStartPeriod
        '
        Me.txtStartPeriod.Location = New System.Drawing.Point(128, 19)
        Me.txtStartPeriod.Name = "txtStartPeriod"
        Me.txtStartPeriod.Size = New System.Drawing.Size(100, 20)
        Me.txtStartPeriod.TabIndex = 6
        '
        'lblStartPeriod
        '
        Me.lblStartPeriod.AutoSize = True
        Me.lblStartPeriod.Location = New System.Drawing.Point(65, 22)
        Me.lblStartPeriod.Name = "lblStartPeriod"
        Me.lblStartPeriod.Size = New System.Drawing.Size(62, 13)
        Me.lblStartPeriod.TabIndex = 5
        Me.lblStartPeriod.Text = "Start Period"
        '
        'Button2
        '
        Me.Button2.Location = New System.Drawing.Point(421, 41)
        Me.Button2.Name = "Button2"
        Me.Button2.Size = New System.Drawing.Size(75, 23)
        Me.Button2.TabIndex = 6
        Me.Button2.Text = "Cancel"
        Me.Button2.UseVisualStyleBackColor = True
        '
        'frmFilter
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(509, 591)
        Me.Controls.Add(Me.Button2)
        Me.Controls.Add(Me.grpTimePeriod)
        Me.Controls.Add(Me.Button1)
        Me.Name = "frmFilter"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "frmFilter"
        Me.grpTimePeriod.ResumeLayout(False)
        Me.grpTimePeriod.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents Button1 As System.Windows.Forms.Button
    Friend WithEvents grpTimePeriod As System.Windows.Forms.GroupBox
    Friend WithEvents txtEndPeriod As System.Windows.Forms.TextBox
    Friend WithEvents lblEndPeriod As System.Windows.Forms.Label
    Friend WithEvents txtStartPeriod As System.Windows.Forms.TextBox
    Friend WithEvents lblStartPeriod As System.Windows.Forms.Label
    Friend WithEvents Button2 As System.Windows.Forms.Button
End Class
