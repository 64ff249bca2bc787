<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ucReport
    Inherits PrireVik.MUT.Usercontrol_Base.ucBase

    'UserControl overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.rtfReport = New System.Windows.Forms.RichTextBox
        Me.cmdMode = New System.Windows.Forms.Button
        Me.SuspendLayout()
        '
        'rtfReport
        '
        Me.rtfReport.Dock = System.Windows.Forms.DockStyle.Fill
        Me.rtfReport.Location = New System.Drawing.Point(0, 27)
        Me.rtfReport.Margin = New System.Windows.Forms.Padding(10)
        Me.rtfReport.Name = "rtfReport"
        Me.rtfReport.Size = New System.Drawing.Size(630, 296)
        Me.rtfReport.TabIndex = 2
        Me.rtfReport.Text = ""
        '
        'cmdMode
        '
        Me.cmdMode.Location = New System.Drawing.Point(278, 212)
        Me.cmdMode.Name = "cmdMode"
        Me.cmdMode.Size = New System.Drawing.Size(122, 25)
        Me.cmdMode.TabIndex = 3
        Me.cmdMode.Text = "Show FRAM"
        Me.cmdMode.UseVisualStyleBackColor = True
        Me.cmdMode.Visible = False
        '
        'ucReport
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(120.0!, 120.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.AutoSize = True
        Me.Controls.Add(Me.cmdMode)
        Me.Controls.Add(Me.rtfReport)
        Me.Name = "ucReport"
        Me.Size = New System.Drawing.Size(630, 323)
        Me.Controls.SetChildIndex(Me.rtfReport, 0)
        Me.Controls.SetChildIndex(Me.cmdMode, 0)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents rtfReport As System.Windows.Forms.RichTextBox
    Friend WithEvents cmdMode As System.Windows.Forms.Button

End Class
