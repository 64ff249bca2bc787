<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ucManageUsers
    Inherits Usercontrol_Base.ucBase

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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ucManageUsers))
        Me.tsManageUsers = New System.Windows.Forms.ToolStrip
        Me.tsbNewUser = New System.Windows.Forms.ToolStripButton
        Me.tsbEdit = New System.Windows.Forms.ToolStripButton
        Me.tsbSave = New System.Windows.Forms.ToolStripButton
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator
        Me.tsbDelete = New System.Windows.Forms.ToolStripButton
        Me.ToolStripSeparator2 = New System.Windows.Forms.ToolStripSeparator
        Me.tsbImport = New System.Windows.Forms.ToolStripButton
        Me.tsbExport = New System.Windows.Forms.ToolStripButton
        Me.ToolStripSeparator3 = New System.Windows.Forms.ToolStripSeparator
        Me.tsbClose = New System.Windows.Forms.ToolStripButton
        Me.imlButtons = New System.Windows.Forms.ImageList(Me.components)
        Me.tcMain = New System.Windows.Forms.TabControl
        Me.tabGeneral = New System.Windows.Forms.TabPage
        Me.cmbAccessLevel = New System.Windows.Forms.ComboBox
        Me.lblMAccess = New System.Windows.Forms.Label
        Me.cmbLevel = New System.Windows.Forms.ComboBox
        Me.grdUsers = New System.Windows.Forms.DataGridView
        Me.txtConfirm = New System.Windows.Forms.TextBox
        Me.txtPassword = New System.Windows.Forms.TextBox
        Me.txtUsername = New System.Windows.Forms.TextBox
        Me.lblGuiLevel = New System.Windows.Forms.Label
        Me.lblGuiConfirm = New System.Windows.Forms.Label
        Me.lblGuiPassword = New System.Windows.Forms.Label
        Me.lblGuiUsername = New System.Windows.Forms.Label
        Me.tsManageUsers.SuspendLayout()
        Me.tcMain.SuspendLayout()
        Me.tabGeneral.SuspendLayout()
        CType(Me.grdUsers, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'tsManageUsers
        '
        Me.tsManageUsers.Font = New System.Drawing.Font("Verdana", 9.75!)
        Me.tsManageUsers.GripStyle = System.Windows.Forms.ToolStripGripStyle.Hidden
        Me.tsManageUsers.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.tsbNewUser, Me.tsbEdit, Me.tsbSave, Me.ToolStripSeparator1, Me.tsbDelete, Me.ToolStripSeparator2, Me.tsbImport, Me.tsbExport, Me.ToolStripSeparator3, Me.tsbClose})
        Me.tsManageUsers.Location = New System.Drawing.Point(0, 25)
        Me.tsManageUsers.Name = "tsManageUsers"
        Me.tsManageUsers.RenderMode = System.Windows.Forms.ToolStripRenderMode.System
        Me.tsManageUsers.Size = New System.Drawing.Size(560, 25)
        Me.tsManageUsers.TabIndex = 6
        '
        'tsbNewUser
        '
        Me.tsbNewUser.Image = CType(resources.GetObject("tsbNewUser.Image"), System.Drawing.Image)
        Me.tsbNewUser.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tsbNewUser.Name = "tsbNewUser"
        Me.tsbNewUser.Size = New System.Drawing.Size(56, 22)
        Me.tsbNewUser.Text = "New"
        '
        'tsbEdit
        '
        Me.tsbEdit.Image = CType(resources.GetObject("tsbEdit.Image"), System.Drawing.Image)
        Me.tsbEdit.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tsbEdit.Name = "tsbEdit"
        Me.tsbEdit.Size = New System.Drawing.Size(53, 22)
        Me.tsbEdit.Text = "Edit"
        '
        'tsbSave
        '
        Me.tsbSave.Image = CType(resources.GetObject("tsbSave.Image"), System.Drawing.Image)
        Me.tsbSave.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tsbSave.Name = "tsbSave"
        Me.tsbSave.Size = New System.Drawing.Size(61, 22)
        Me.tsbSave.Text = "Save"
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        Me.ToolStripSeparator1.Size = New System.Drawing.Size(6, 25)
        '
        'tsbDelete
        '
        Me.tsbDelete.Image = CType(resources.GetObject("tsbDelete.Image"), System.Drawing.Image)
        Me.tsbDelete.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tsbDelete.Name = "tsbDelete"
        Me.tsbDelete.Size = New System.Drawing.Size(70, 22)
        Me.tsbDelete.Text = "Delete"
        '
        'ToolStripSeparator2
        '
        Me.ToolStripSeparator2.Name = "ToolStripSeparator2"
        Me.ToolStripSeparator2.Size = New System.Drawing.Size(6, 25)
        '
        'tsbImport
        '
        Me.tsbImport.Image = CType(resources.GetObject("tsbImport.Image"), System.Drawing.Image)
        Me.tsbImport.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tsbImport.Name = "tsbImport"
        Me.tsbImport.Size = New System.Drawing.Size(71, 22)
        Me.tsbImport.Text = "Import"
        '
        'tsbExport
        '
        Me.tsbExport.Image = CType(resources.GetObject("tsbExport.Image"), System.Drawing.Image)
        Me.tsbExport.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tsbExport.Name = "tsbExport"
        Me.tsbExport.Size = New System.Drawing.Size(70, 22)
        Me.tsbExport.Text = "Export"
        '
        'ToolStripSeparator3
        '
        Me.ToolStripSeparator3.Name = "ToolStripSeparator3"
        Me.ToolStripSeparator3.Size = New System.Drawing.Size(6, 25)
        '
        'tsbClose
        '
        Me.tsbClose.Image = CType(resources.GetObject("tsbClose.Image"), System.Drawing.Image)
        Me.tsbClose.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tsbClose.Name = "tsbClose"
        Me.tsbClose.Size = New System.Drawing.Size(63, 22)
        Me.tsbClose.Text = "Close"
        '
        'imlButtons
        '
        Me.imlButtons.ImageStream = CType(resources.GetObject("imlButtons.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.imlButtons.TransparentColor = System.Drawing.Color.Transparent
        Me.imlButtons.Images.SetKeyName(0, "new.ico")
        Me.imlButtons.Images.SetKeyName(1, "edit.ico")
        Me.imlButtons.Images.SetKeyName(2, "save.ico")
        Me.imlButtons.Images.SetKeyName(3, "delete.ico")
        Me.imlButtons.Images.SetKeyName(4, "exit.ico")
        '
        'tcMain
        '
        Me.tcMain.Controls.Add(Me.tabGeneral)
        Me.tcMain.Font = New System.Drawing.Font("Verdana", 9.75!)
        Me.tcMain.Location = New System.Drawing.Point(-1, 29)
        Me.tcMain.Margin = New System.Windows.Forms.Padding(4)
        Me.tcMain.Name = "tcMain"
        Me.tcMain.SelectedIndex = 0
        Me.tcMain.Size = New System.Drawing.Size(557, 439)
        Me.tcMain.TabIndex = 19
        '
        'tabGeneral
        '
        Me.tabGeneral.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.tabGeneral.Controls.Add(Me.cmbAccessLevel)
        Me.tabGeneral.Controls.Add(Me.lblMAccess)
        Me.tabGeneral.Controls.Add(Me.cmbLevel)
        Me.tabGeneral.Controls.Add(Me.grdUsers)
        Me.tabGeneral.Controls.Add(Me.txtConfirm)
        Me.tabGeneral.Controls.Add(Me.txtPassword)
        Me.tabGeneral.Controls.Add(Me.txtUsername)
        Me.tabGeneral.Controls.Add(Me.lblGuiLevel)
        Me.tabGeneral.Controls.Add(Me.lblGuiConfirm)
        Me.tabGeneral.Controls.Add(Me.lblGuiPassword)
        Me.tabGeneral.Controls.Add(Me.lblGuiUsername)
        Me.tabGeneral.Font = New System.Drawing.Font("Verdana", 9.75!)
        Me.tabGeneral.Location = New System.Drawing.Point(4, 25)
        Me.tabGeneral.Margin = New System.Windows.Forms.Padding(4)
        Me.tabGeneral.Name = "tabGeneral"
        Me.tabGeneral.Padding = New System.Windows.Forms.Padding(4)
        Me.tabGeneral.Size = New System.Drawing.Size(549, 410)
        Me.tabGeneral.TabIndex = 1
        Me.tabGeneral.Text = "General"
        '
        'cmbAccessLevel
        '
        Me.cmbAccessLevel.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbAccessLevel.FormattingEnabled = True
        Me.cmbAccessLevel.Location = New System.Drawing.Point(241, 179)
        Me.cmbAccessLevel.Margin = New System.Windows.Forms.Padding(4)
        Me.cmbAccessLevel.Name = "cmbAccessLevel"
        Me.cmbAccessLevel.Size = New System.Drawing.Size(235, 24)
        Me.cmbAccessLevel.TabIndex = 23
        '
        'lblMAccess
        '
        Me.lblMAccess.AutoSize = True
        Me.lblMAccess.Font = New System.Drawing.Font("Verdana", 9.75!)
        Me.lblMAccess.Location = New System.Drawing.Point(33, 179)
        Me.lblMAccess.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblMAccess.Name = "lblMAccess"
        Me.lblMAccess.Size = New System.Drawing.Size(100, 16)
        Me.lblMAccess.TabIndex = 0
        Me.lblMAccess.Text = "Access Level:"
        '
        'cmbLevel
        '
        Me.cmbLevel.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbLevel.FormattingEnabled = True
        Me.cmbLevel.Location = New System.Drawing.Point(241, 140)
        Me.cmbLevel.Margin = New System.Windows.Forms.Padding(4)
        Me.cmbLevel.Name = "cmbLevel"
        Me.cmbLevel.Size = New System.Drawing.Size(235, 24)
        Me.cmbLevel.TabIndex = 22
        '
        'grdUsers
        '
        Me.grdUsers.AllowUserToAddRows = False
        Me.grdUsers.AllowUserToDeleteRows = False
        Me.grdUsers.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.grdUsers.Location = New System.Drawing.Point(20, 227)
        Me.grdUsers.Margin = New System.Windows.Forms.Padding(4)
        Me.grdUsers.MultiSelect = False
        Me.grdUsers.Name = "grdUsers"
        Me.grdUsers.ReadOnly = True
        Me.grdUsers.RowHeadersVisible = False
        Me.grdUsers.RowHeadersWidthSizeMode = System.Windows.Forms.DataGridViewRowHeadersWidthSizeMode.DisableResizing
        Me.grdUsers.RowTemplate.Height = 24
        Me.grdUsers.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.grdUsers.Size = New System.Drawing.Size(508, 173)
        Me.grdUsers.TabIndex = 0
        Me.grdUsers.TabStop = False
        '
        'txtConfirm
        '
        Me.txtConfirm.Location = New System.Drawing.Point(240, 104)
        Me.txtConfirm.Margin = New System.Windows.Forms.Padding(4)
        Me.txtConfirm.Name = "txtConfirm"
        Me.txtConfirm.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.txtConfirm.Size = New System.Drawing.Size(236, 23)
        Me.txtConfirm.TabIndex = 21
        '
        'txtPassword
        '
        Me.txtPassword.Location = New System.Drawing.Point(240, 66)
        Me.txtPassword.Margin = New System.Windows.Forms.Padding(4)
        Me.txtPassword.MaxLength = 20
        Me.txtPassword.Name = "txtPassword"
        Me.txtPassword.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.txtPassword.Size = New System.Drawing.Size(236, 23)
        Me.txtPassword.TabIndex = 20
        '
        'txtUsername
        '
        Me.txtUsername.Location = New System.Drawing.Point(240, 28)
        Me.txtUsername.Margin = New System.Windows.Forms.Padding(4)
        Me.txtUsername.MaxLength = 8
        Me.txtUsername.Name = "txtUsername"
        Me.txtUsername.Size = New System.Drawing.Size(236, 23)
        Me.txtUsername.TabIndex = 19
        '
        'lblGuiLevel
        '
        Me.lblGuiLevel.AutoSize = True
        Me.lblGuiLevel.Font = New System.Drawing.Font("Verdana", 9.75!)
        Me.lblGuiLevel.Location = New System.Drawing.Point(33, 140)
        Me.lblGuiLevel.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblGuiLevel.Name = "lblGuiLevel"
        Me.lblGuiLevel.Size = New System.Drawing.Size(82, 16)
        Me.lblGuiLevel.TabIndex = 0
        Me.lblGuiLevel.Text = "User Level:"
        '
        'lblGuiConfirm
        '
        Me.lblGuiConfirm.AutoSize = True
        Me.lblGuiConfirm.Font = New System.Drawing.Font("Verdana", 9.75!)
        Me.lblGuiConfirm.Location = New System.Drawing.Point(33, 104)
        Me.lblGuiConfirm.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblGuiConfirm.Name = "lblGuiConfirm"
        Me.lblGuiConfirm.Size = New System.Drawing.Size(63, 16)
        Me.lblGuiConfirm.TabIndex = 0
        Me.lblGuiConfirm.Text = "Confirm:"
        '
        'lblGuiPassword
        '
        Me.lblGuiPassword.AutoSize = True
        Me.lblGuiPassword.Font = New System.Drawing.Font("Verdana", 9.75!)
        Me.lblGuiPassword.Location = New System.Drawing.Point(33, 66)
        Me.lblGuiPassword.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblGuiPassword.Name = "lblGuiPassword"
        Me.lblGuiPassword.Size = New System.Drawing.Size(76, 16)
        Me.lblGuiPassword.TabIndex = 0
        Me.lblGuiPassword.Text = "Password:"
        '
        'lblGuiUsername
        '
        Me.lblGuiUsername.AutoSize = True
        Me.lblGuiUsername.Font = New System.Drawing.Font("Verdana", 9.75!)
        Me.lblGuiUsername.Location = New System.Drawing.Point(33, 28)
        Me.lblGuiUsername.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblGuiUsername.Name = "lblGuiUsername"
        Me.lblGuiUsername.Size = New System.Drawing.Size(78, 16)
        Me.lblGuiUsername.TabIndex = 0
        Me.lblGuiUsername.Text = "Username:"
        '
        'ucManageUsers
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.tcMain)
        Me.Controls.Add(Me.tsManageUsers)
        Me.Font = New System.Drawing.Font("Microsoft Sans Serif", 7.8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Margin = New System.Windows.Forms.Padding(3)
        Me.Name = "ucManageUsers"
        Me.Size = New System.Drawing.Size(560, 472)
        Me.Controls.SetChildIndex(Me.tsManageUsers, 0)
        Me.Controls.SetChildIndex(Me.tcMain, 0)
        Me.tsManageUsers.ResumeLayout(False)
        Me.tsManageUsers.PerformLayout()
        Me.tcMain.ResumeLayout(False)
        Me.tabGeneral.ResumeLayout(False)
        Me.tabGeneral.PerformLayout()
        CType(Me.grdUsers, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents tsManageUsers As System.Windows.Forms.ToolStrip
    Friend WithEvents tsbNewUser As System.Windows.Forms.ToolStripButton
    Friend WithEvents tsbEdit As System.Windows.Forms.ToolStripButton
    Friend WithEvents tsbSave As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripSeparator1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents tsbDelete As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripSeparator2 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents tsbClose As System.Windows.Forms.ToolStripButton
    Friend WithEvents imlButtons As System.Windows.Forms.ImageList
    Friend WithEvents tcMain As System.Windows.Forms.TabControl
    Friend WithEvents tabGeneral As System.Windows.Forms.TabPage
    Friend WithEvents cmbLevel As System.Windows.Forms.ComboBox
    Friend WithEvents grdUsers As System.Windows.Forms.DataGridView
    Friend WithEvents txtConfirm As System.Windows.Forms.TextBox
    Friend WithEvents txtPassword As System.Windows.Forms.TextBox
    Friend WithEvents txtUsername As System.Windows.Forms.TextBox
    Friend WithEvents lblGuiLevel As System.Windows.Forms.Label
    Friend WithEvents lblGuiConfirm As System.Windows.Forms.Label
    Friend WithEvents lblGuiPassword As System.Windows.Forms.Label
    Friend WithEvents lblGuiUsername As System.Windows.Forms.Label
    Friend WithEvents tsbImport As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripSeparator3 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents tsbExport As System.Windows.Forms.ToolStripButton
    Friend WithEvents lblMAccess As System.Windows.Forms.Label
    Friend WithEvents cmbAccessLevel As System.Windows.Forms.ComboBox

End Class
