<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ucUserOptions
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
        Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ucUserOptions))
        Me.tcMain = New System.Windows.Forms.TabControl
        Me.tabGeneral = New System.Windows.Forms.TabPage
        Me.picBackColour = New System.Windows.Forms.PictureBox
        Me.picForeColour = New System.Windows.Forms.PictureBox
        Me.chkUseTopLeft = New System.Windows.Forms.CheckBox
        Me.chkStickyPosition = New System.Windows.Forms.CheckBox
        Me.optBalloon = New System.Windows.Forms.RadioButton
        Me.optStandard = New System.Windows.Forms.RadioButton
        Me.chkInfotips = New System.Windows.Forms.CheckBox
        Me.chkAlwaysOnTop = New System.Windows.Forms.CheckBox
        Me.tabComms = New System.Windows.Forms.TabPage
        Me.txtCommPort = New System.Windows.Forms.TextBox
        Me.txtFlagPassword = New System.Windows.Forms.TextBox
        Me.cmbSignOnDelay = New System.Windows.Forms.ComboBox
        Me.cmbBaudRate = New System.Windows.Forms.ComboBox
        Me.lblGuiSignOnDelay = New System.Windows.Forms.Label
        Me.lblGuiFlagPassword = New System.Windows.Forms.Label
        Me.lblGuiBaudRate = New System.Windows.Forms.Label
        Me.lblGuiCommsPort = New System.Windows.Forms.Label
        Me.imlButtons = New System.Windows.Forms.ImageList(Me.components)
        Me.tcMain.SuspendLayout()
        Me.tabGeneral.SuspendLayout()
        CType(Me.picBackColour, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.picForeColour, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.tabComms.SuspendLayout()
        Me.SuspendLayout()
        '
        'tcMain
        '
        Me.tcMain.Controls.Add(Me.tabGeneral)
        Me.tcMain.Controls.Add(Me.tabComms)
        Me.tcMain.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tcMain.Font = New System.Drawing.Font("Verdana", 9.75!)
        Me.tcMain.Location = New System.Drawing.Point(0, 25)
        Me.tcMain.Name = "tcMain"
        Me.tcMain.SelectedIndex = 0
        Me.tcMain.Size = New System.Drawing.Size(400, 275)
        Me.tcMain.TabIndex = 0
        '
        'tabGeneral
        '
        Me.tabGeneral.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.tabGeneral.Controls.Add(Me.picBackColour)
        Me.tabGeneral.Controls.Add(Me.picForeColour)
        Me.tabGeneral.Controls.Add(Me.chkUseTopLeft)
        Me.tabGeneral.Controls.Add(Me.chkStickyPosition)
        Me.tabGeneral.Controls.Add(Me.optBalloon)
        Me.tabGeneral.Controls.Add(Me.optStandard)
        Me.tabGeneral.Controls.Add(Me.chkInfotips)
        Me.tabGeneral.Controls.Add(Me.chkAlwaysOnTop)
        Me.tabGeneral.Font = New System.Drawing.Font("Verdana", 9.75!)
        Me.tabGeneral.Location = New System.Drawing.Point(4, 25)
        Me.tabGeneral.Name = "tabGeneral"
        Me.tabGeneral.Padding = New System.Windows.Forms.Padding(3)
        Me.tabGeneral.Size = New System.Drawing.Size(392, 246)
        Me.tabGeneral.TabIndex = 0
        Me.tabGeneral.Text = "General"
        '
        'picBackColour
        '
        Me.picBackColour.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.picBackColour.Location = New System.Drawing.Point(293, 142)
        Me.picBackColour.Name = "picBackColour"
        Me.picBackColour.Size = New System.Drawing.Size(26, 25)
        Me.picBackColour.TabIndex = 7
        Me.picBackColour.TabStop = False
        Me.picBackColour.Visible = False
        '
        'picForeColour
        '
        Me.picForeColour.BackColor = System.Drawing.SystemColors.WindowText
        Me.picForeColour.Location = New System.Drawing.Point(249, 132)
        Me.picForeColour.Name = "picForeColour"
        Me.picForeColour.Size = New System.Drawing.Size(26, 24)
        Me.picForeColour.TabIndex = 6
        Me.picForeColour.TabStop = False
        Me.picForeColour.Visible = False
        '
        'chkUseTopLeft
        '
        Me.chkUseTopLeft.AutoSize = True
        Me.chkUseTopLeft.Location = New System.Drawing.Point(18, 70)
        Me.chkUseTopLeft.Name = "chkUseTopLeft"
        Me.chkUseTopLeft.Size = New System.Drawing.Size(176, 20)
        Me.chkUseTopLeft.TabIndex = 5
        Me.chkUseTopLeft.Text = "Use top-left anchoring"
        Me.chkUseTopLeft.UseVisualStyleBackColor = True
        '
        'chkStickyPosition
        '
        Me.chkStickyPosition.AutoSize = True
        Me.chkStickyPosition.Location = New System.Drawing.Point(18, 44)
        Me.chkStickyPosition.Name = "chkStickyPosition"
        Me.chkStickyPosition.Size = New System.Drawing.Size(180, 20)
        Me.chkStickyPosition.TabIndex = 4
        Me.chkStickyPosition.Text = "Sticky Window Position"
        Me.chkStickyPosition.UseVisualStyleBackColor = True
        '
        'optBalloon
        '
        Me.optBalloon.AutoSize = True
        Me.optBalloon.Location = New System.Drawing.Point(234, 199)
        Me.optBalloon.Name = "optBalloon"
        Me.optBalloon.Size = New System.Drawing.Size(72, 20)
        Me.optBalloon.TabIndex = 3
        Me.optBalloon.TabStop = True
        Me.optBalloon.Text = "Balloon"
        Me.optBalloon.UseVisualStyleBackColor = True
        Me.optBalloon.Visible = False
        '
        'optStandard
        '
        Me.optStandard.AutoSize = True
        Me.optStandard.Location = New System.Drawing.Point(220, 223)
        Me.optStandard.Name = "optStandard"
        Me.optStandard.Size = New System.Drawing.Size(86, 20)
        Me.optStandard.TabIndex = 2
        Me.optStandard.TabStop = True
        Me.optStandard.Text = "Standard"
        Me.optStandard.UseVisualStyleBackColor = True
        Me.optStandard.Visible = False
        '
        'chkInfotips
        '
        Me.chkInfotips.AutoSize = True
        Me.chkInfotips.Location = New System.Drawing.Point(234, 173)
        Me.chkInfotips.Name = "chkInfotips"
        Me.chkInfotips.Size = New System.Drawing.Size(163, 20)
        Me.chkInfotips.TabIndex = 1
        Me.chkInfotips.Text = "Infotips on Treeview"
        Me.chkInfotips.UseVisualStyleBackColor = True
        Me.chkInfotips.Visible = False
        '
        'chkAlwaysOnTop
        '
        Me.chkAlwaysOnTop.AutoSize = True
        Me.chkAlwaysOnTop.Location = New System.Drawing.Point(18, 18)
        Me.chkAlwaysOnTop.Name = "chkAlwaysOnTop"
        Me.chkAlwaysOnTop.Size = New System.Drawing.Size(121, 20)
        Me.chkAlwaysOnTop.TabIndex = 0
        Me.chkAlwaysOnTop.Text = "Always on top"
        Me.chkAlwaysOnTop.UseVisualStyleBackColor = True
        '
        'tabComms
        '
        Me.tabComms.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.tabComms.Controls.Add(Me.txtCommPort)
        Me.tabComms.Controls.Add(Me.txtFlagPassword)
        Me.tabComms.Controls.Add(Me.cmbSignOnDelay)
        Me.tabComms.Controls.Add(Me.cmbBaudRate)
        Me.tabComms.Controls.Add(Me.lblGuiSignOnDelay)
        Me.tabComms.Controls.Add(Me.lblGuiFlagPassword)
        Me.tabComms.Controls.Add(Me.lblGuiBaudRate)
        Me.tabComms.Controls.Add(Me.lblGuiCommsPort)
        Me.tabComms.Location = New System.Drawing.Point(4, 25)
        Me.tabComms.Name = "tabComms"
        Me.tabComms.Padding = New System.Windows.Forms.Padding(3)
        Me.tabComms.Size = New System.Drawing.Size(392, 244)
        Me.tabComms.TabIndex = 1
        Me.tabComms.Text = "Communications"
        '
        'txtCommPort
        '
        Me.txtCommPort.Location = New System.Drawing.Point(217, 18)
        Me.txtCommPort.MaxLength = 2
        Me.txtCommPort.Name = "txtCommPort"
        Me.txtCommPort.Size = New System.Drawing.Size(121, 23)
        Me.txtCommPort.TabIndex = 1
        '
        'txtFlagPassword
        '
        Me.txtFlagPassword.Location = New System.Drawing.Point(217, 77)
        Me.txtFlagPassword.MaxLength = 8
        Me.txtFlagPassword.Name = "txtFlagPassword"
        Me.txtFlagPassword.Size = New System.Drawing.Size(121, 23)
        Me.txtFlagPassword.TabIndex = 3
        '
        'cmbSignOnDelay
        '
        Me.cmbSignOnDelay.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbSignOnDelay.FormattingEnabled = True
        Me.cmbSignOnDelay.Location = New System.Drawing.Point(217, 106)
        Me.cmbSignOnDelay.Name = "cmbSignOnDelay"
        Me.cmbSignOnDelay.Size = New System.Drawing.Size(121, 24)
        Me.cmbSignOnDelay.TabIndex = 4
        '
        'cmbBaudRate
        '
        Me.cmbBaudRate.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbBaudRate.FormattingEnabled = True
        Me.cmbBaudRate.Location = New System.Drawing.Point(217, 47)
        Me.cmbBaudRate.Name = "cmbBaudRate"
        Me.cmbBaudRate.Size = New System.Drawing.Size(121, 24)
        Me.cmbBaudRate.TabIndex = 2
        '
        'lblGuiSignOnDelay
        '
        Me.lblGuiSignOnDelay.AutoSize = True
        Me.lblGuiSignOnDelay.Location = New System.Drawing.Point(18, 106)
        Me.lblGuiSignOnDelay.Name = "lblGuiSignOnDelay"
        Me.lblGuiSignOnDelay.Size = New System.Drawing.Size(135, 16)
        Me.lblGuiSignOnDelay.TabIndex = 3
        Me.lblGuiSignOnDelay.Text = "Sign On Delay (ms)"
        '
        'lblGuiFlagPassword
        '
        Me.lblGuiFlagPassword.AutoSize = True
        Me.lblGuiFlagPassword.Location = New System.Drawing.Point(18, 77)
        Me.lblGuiFlagPassword.Name = "lblGuiFlagPassword"
        Me.lblGuiFlagPassword.Size = New System.Drawing.Size(102, 16)
        Me.lblGuiFlagPassword.TabIndex = 2
        Me.lblGuiFlagPassword.Text = "Flag Password"
        '
        'lblGuiBaudRate
        '
        Me.lblGuiBaudRate.AutoSize = True
        Me.lblGuiBaudRate.Location = New System.Drawing.Point(18, 47)
        Me.lblGuiBaudRate.Name = "lblGuiBaudRate"
        Me.lblGuiBaudRate.Size = New System.Drawing.Size(75, 16)
        Me.lblGuiBaudRate.TabIndex = 1
        Me.lblGuiBaudRate.Text = "Baud Rate"
        '
        'lblGuiCommsPort
        '
        Me.lblGuiCommsPort.AutoSize = True
        Me.lblGuiCommsPort.Location = New System.Drawing.Point(18, 18)
        Me.lblGuiCommsPort.Name = "lblGuiCommsPort"
        Me.lblGuiCommsPort.Size = New System.Drawing.Size(146, 16)
        Me.lblGuiCommsPort.TabIndex = 0
        Me.lblGuiCommsPort.Text = "Communications Port"
        '
        'imlButtons
        '
        Me.imlButtons.ImageStream = CType(resources.GetObject("imlButtons.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.imlButtons.TransparentColor = System.Drawing.Color.Transparent
        Me.imlButtons.Images.SetKeyName(0, "revert.ico")
        Me.imlButtons.Images.SetKeyName(1, "save.ico")
        Me.imlButtons.Images.SetKeyName(2, "exit.ico")
        '
        'ucUserOptions
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.tcMain)
        Me.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        Me.Margin = New System.Windows.Forms.Padding(6)
        Me.Name = "ucUserOptions"
        Me.Size = New System.Drawing.Size(400, 300)
        Me.Controls.SetChildIndex(Me.tcMain, 0)
        Me.tcMain.ResumeLayout(False)
        Me.tabGeneral.ResumeLayout(False)
        Me.tabGeneral.PerformLayout()
        CType(Me.picBackColour, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.picForeColour, System.ComponentModel.ISupportInitialize).EndInit()
        Me.tabComms.ResumeLayout(False)
        Me.tabComms.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents tcMain As System.Windows.Forms.TabControl
    Friend WithEvents tabGeneral As System.Windows.Forms.TabPage
    Friend WithEvents tabComms As System.Windows.Forms.TabPage
    Friend WithEvents imlButtons As System.Windows.Forms.ImageList
    Friend WithEvents optStandard As System.Windows.Forms.RadioButton
    Friend WithEvents chkInfotips As System.Windows.Forms.CheckBox
    Friend WithEvents chkAlwaysOnTop As System.Windows.Forms.CheckBox
    Friend WithEvents picBackColour As System.Windows.Forms.PictureBox
    Friend WithEvents picForeColour As System.Windows.Forms.PictureBox
    Friend WithEvents chkUseTopLeft As System.Windows.Forms.CheckBox
    Friend WithEvents chkStickyPosition As System.Windows.Forms.CheckBox
    Friend WithEvents optBalloon As System.Windows.Forms.RadioButton
    Friend WithEvents cmbBaudRate As System.Windows.Forms.ComboBox
    Friend WithEvents lblGuiSignOnDelay As System.Windows.Forms.Label
    Friend WithEvents lblGuiFlagPassword As System.Windows.Forms.Label
    Friend WithEvents lblGuiBaudRate As System.Windows.Forms.Label
    Friend WithEvents lblGuiCommsPort As System.Windows.Forms.Label
    Friend WithEvents cmbSignOnDelay As System.Windows.Forms.ComboBox
    Friend WithEvents txtFlagPassword As System.Windows.Forms.TextBox
    Friend WithEvents txtCommPort As System.Windows.Forms.TextBox

End Class
