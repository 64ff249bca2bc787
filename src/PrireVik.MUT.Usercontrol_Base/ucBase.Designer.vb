<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ucBase
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ucBase))
        Me.tsMain = New System.Windows.Forms.ToolStrip()
        Me.tsbRevert = New System.Windows.Forms.ToolStripButton()
        Me.tsbRecall = New System.Windows.Forms.ToolStripButton()
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator()
        Me.tsbSave = New System.Windows.Forms.ToolStripButton()
        Me.tsbPrint = New System.Windows.Forms.ToolStripButton()
        Me.tsbClose = New System.Windows.Forms.ToolStripButton()
        Me.tsMain.SuspendLayout()
        Me.SuspendLayout()
        '
        'tsMain
        '
        Me.tsMain.Font = New System.Drawing.Font("Verdana", 9.75!)
        Me.tsMain.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.tsbRevert, Me.tsbRecall, Me.ToolStripSeparator1, Me.tsbSave, Me.tsbPrint, Me.tsbClose})
        Me.tsMain.Location = New System.Drawing.Point(0, 0)
        Me.tsMain.Name = "tsMain"
        Me.tsMain.RenderMode = System.Windows.Forms.ToolStripRenderMode.System
        Me.tsMain.Size = New System.Drawing.Size(476, 25)
        Me.tsMain.TabIndex = 1
        Me.tsMain.Text = "tsMain"
        '
        'tsbRevert
        '
        Me.tsbRevert.Image = CType(resources.GetObject("tsbRevert.Image"), System.Drawing.Image)
        Me.tsbRevert.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tsbRevert.Name = "tsbRevert"
        Me.tsbRevert.Size = New System.Drawing.Size(71, 22)
        Me.tsbRevert.Text = "Revert"
        '
        'tsbRecall
        '
        Me.tsbRecall.Image = CType(resources.GetObject("tsbRecall.Image"), System.Drawing.Image)
        Me.tsbRecall.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tsbRecall.Name = "tsbRecall"
        Me.tsbRecall.Size = New System.Drawing.Size(66, 22)
        Me.tsbRecall.Text = "Recall"
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        Me.ToolStripSeparator1.Size = New System.Drawing.Size(6, 25)
        '
        'tsbSave
        '
        Me.tsbSave.Image = CType(resources.GetObject("tsbSave.Image"), System.Drawing.Image)
        Me.tsbSave.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tsbSave.Name = "tsbSave"
        Me.tsbSave.Size = New System.Drawing.Size(61, 22)
        Me.tsbSave.Text = "Save"
        '
        'tsbPrint
        '
        Me.tsbPrint.Image = CType(resources.GetObject("tsbPrint.Image"), System.Drawing.Image)
        Me.tsbPrint.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tsbPrint.Name = "tsbPrint"
        Me.tsbPrint.Size = New System.Drawing.Size(58, 22)
        Me.tsbPrint.Text = "Print"
        '
        'tsbClose
        '
        Me.tsbClose.Image = CType(resources.GetObject("tsbClose.Image"), System.Drawing.Image)
        Me.tsbClose.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tsbClose.Name = "tsbClose"
        Me.tsbClose.Size = New System.Drawing.Size(63, 22)
        Me.tsbClose.Text = "Close"
        '
        'ucBase
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 16.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.tsMain)
        Me.Font = New System.Drawing.Font("Verdana", 9.75!)
        Me.Margin = New System.Windows.Forms.Padding(5, 4, 5, 4)
        Me.Name = "ucBase"
        Me.Size = New System.Drawing.Size(476, 325)
        Me.tsMain.ResumeLayout(False)
        Me.tsMain.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

#Region "UCBase Toolstrip Buttons"

    Public WithEvents tsMain As System.Windows.Forms.ToolStrip
    Friend WithEvents tsbRevert As System.Windows.Forms.ToolStripButton
    Friend WithEvents tsbRecall As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripSeparator1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents tsbSave As System.Windows.Forms.ToolStripButton
    Friend WithEvents tsbClose As System.Windows.Forms.ToolStripButton
    Friend WithEvents tsbPrint As System.Windows.Forms.ToolStripButton

#End Region

End Class
