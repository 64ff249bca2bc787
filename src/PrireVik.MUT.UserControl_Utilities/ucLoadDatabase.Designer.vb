<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ucLoadDatabase
    Inherits PrireVik.MUT.Usercontrol_Base.ucBase

    'Form overrides dispose to clean up the component list.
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
        Me.TabControl1 = New System.Windows.Forms.TabControl()
        Me.tbLoadDatabase = New System.Windows.Forms.TabPage()
        Me.gbSelect = New System.Windows.Forms.GroupBox()
        Me.btnLoad = New System.Windows.Forms.Button()
        Me.txtFilePathName = New System.Windows.Forms.TextBox()
        Me.btnOpenFileDialog = New System.Windows.Forms.Button()
        Me.dlgOpenDBFile = New System.Windows.Forms.OpenFileDialog()
        Me.TabControl1.SuspendLayout()
        Me.tbLoadDatabase.SuspendLayout()
        Me.gbSelect.SuspendLayout()
        Me.SuspendLayout()
        '
        'TabControl1
        '
        Me.TabControl1.Controls.Add(Me.tbLoadDatabase)
        Me.TabControl1.Location = New System.Drawing.Point(3, 28)
        Me.TabControl1.Name = "TabControl1"
        Me.TabControl1.SelectedIndex = 0
        Me.TabControl1.Size = New System.Drawing.Size(468, 179)
        Me.TabControl1.TabIndex = 2
        '
        'tbLoadDatabase
        '
        Me.tbLoadDatabase.Controls.Add(Me.gbSelect)
        Me.tbLoadDatabase.Font = New System.Drawing.Font("Verdana", 15.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.tbLoadDatabase.Location = New System.Drawing.Point(4, 25)
        Me.tbLoadDatabase.Name = "tbLoadDatabase"
        Me.tbLoadDatabase.Padding = New System.Windows.Forms.Padding(3)
        Me.tbLoadDatabase.Size = New System.Drawing.Size(460, 150)
        Me.tbLoadDatabase.TabIndex = 0
        Me.tbLoadDatabase.Text = "Load Database"
        Me.tbLoadDatabase.UseVisualStyleBackColor = True
        '
        'gbSelect
        '
        Me.gbSelect.Controls.Add(Me.btnLoad)
        Me.gbSelect.Controls.Add(Me.txtFilePathName)
        Me.gbSelect.Controls.Add(Me.btnOpenFileDialog)
        Me.gbSelect.Font = New System.Drawing.Font("Verdana", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.gbSelect.Location = New System.Drawing.Point(6, 18)
        Me.gbSelect.Name = "gbSelect"
        Me.gbSelect.Size = New System.Drawing.Size(448, 123)
        Me.gbSelect.TabIndex = 2
        Me.gbSelect.TabStop = False
        Me.gbSelect.Text = "Select Database MDF File"
        '
        'btnLoad
        '
        Me.btnLoad.Font = New System.Drawing.Font("Verdana", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnLoad.Location = New System.Drawing.Point(360, 94)
        Me.btnLoad.Name = "btnLoad"
        Me.btnLoad.Size = New System.Drawing.Size(78, 23)
        Me.btnLoad.TabIndex = 3
        Me.btnLoad.Text = "Load"
        Me.btnLoad.UseVisualStyleBackColor = True
        '
        'txtFilePathName
        '
        Me.txtFilePathName.BackColor = System.Drawing.SystemColors.ControlLightLight
        Me.txtFilePathName.Font = New System.Drawing.Font("Verdana", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtFilePathName.Location = New System.Drawing.Point(6, 22)
        Me.txtFilePathName.Name = "txtFilePathName"
        Me.txtFilePathName.Size = New System.Drawing.Size(404, 23)
        Me.txtFilePathName.TabIndex = 0
        '
        'btnOpenFileDialog
        '
        Me.btnOpenFileDialog.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btnOpenFileDialog.Font = New System.Drawing.Font("Verdana", 11.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnOpenFileDialog.Location = New System.Drawing.Point(416, 23)
        Me.btnOpenFileDialog.Name = "btnOpenFileDialog"
        Me.btnOpenFileDialog.Size = New System.Drawing.Size(22, 18)
        Me.btnOpenFileDialog.TabIndex = 1
        Me.btnOpenFileDialog.Text = "..."
        Me.btnOpenFileDialog.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnOpenFileDialog.UseVisualStyleBackColor = True
        '
        'dlgOpenDBFile
        '
        Me.dlgOpenDBFile.FileName = "OpenFileDialog1"
        '
        'ucLoadDatabase
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 16.0!)
        Me.Controls.Add(Me.TabControl1)
        Me.Name = "ucLoadDatabase"
        Me.Size = New System.Drawing.Size(474, 213)
        Me.Controls.SetChildIndex(Me.TabControl1, 0)
        Me.TabControl1.ResumeLayout(False)
        Me.tbLoadDatabase.ResumeLayout(False)
        Me.gbSelect.ResumeLayout(False)
        Me.gbSelect.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents TabControl1 As System.Windows.Forms.TabControl
    Friend WithEvents tbLoadDatabase As System.Windows.Forms.TabPage
    Friend WithEvents dlgOpenDBFile As System.Windows.Forms.OpenFileDialog
    Friend WithEvents txtFilePathName As System.Windows.Forms.TextBox
    Friend WithEvents btnOpenFileDialog As System.Windows.Forms.Button
    Friend WithEvents gbSelect As System.Windows.Forms.GroupBox
    Friend WithEvents btnLoad As System.Windows.Forms.Button

End Class
