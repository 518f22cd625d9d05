<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMain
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmMain))
        Me.pBar = New System.Windows.Forms.ProgressBar()
        Me.lblMajor = New System.Windows.Forms.Label()
        Me.lblMinor = New System.Windows.Forms.Label()
        Me.lblCivil3DVersions = New System.Windows.Forms.Label()
        Me.lvCivil3DVersions = New System.Windows.Forms.ListView()
        Me.btnInstall = New System.Windows.Forms.Button()
        Me.btnExit = New System.Windows.Forms.Button()
        Me.btnRepair = New System.Windows.Forms.Button()
        Me.btnWhatsNew = New System.Windows.Forms.Button()
        Me.btnHelp = New System.Windows.Forms.Button()
        Me.ckDetailedLogFile = New System.Windows.Forms.CheckBox()
        Me.SuspendLayout()
        '
        'pBar
        '
        Me.pBar.Location = New System.Drawing.Point(9, 188)
        Me.pBar.Name = "pBar"
        Me.pBar.Size = New System.Drawing.Size(711, 17)
        Me.pBar.TabIndex = 0
        '
        'lblMajor
        '
        Me.lblMajor.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblMajor.Location = New System.Drawing.Point(6, 147)
        Me.lblMajor.Name = "lblMajor"
        Me.lblMajor.Size = New System.Drawing.Size(714, 19)
        Me.lblMajor.TabIndex = 1
        Me.lblMajor.Text = "lblMajor"
        Me.lblMajor.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblMinor
        '
        Me.lblMinor.Location = New System.Drawing.Point(6, 166)
        Me.lblMinor.Name = "lblMinor"
        Me.lblMinor.Size = New System.Drawing.Size(714, 19)
        Me.lblMinor.TabIndex = 2
        Me.lblMinor.Text = "lblMinor"
        Me.lblMinor.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblCivil3DVersions
        '
        Me.lblCivil3DVersions.AutoSize = True
        Me.lblCivil3DVersions.Location = New System.Drawing.Point(13, 17)
        Me.lblCivil3DVersions.Name = "lblCivil3DVersions"
        Me.lblCivil3DVersions.Size = New System.Drawing.Size(86, 13)
        Me.lblCivil3DVersions.TabIndex = 4
        Me.lblCivil3DVersions.Text = "Civil 3D Versions"
        '
        'lvCivil3DVersions
        '
        Me.lvCivil3DVersions.AllowColumnReorder = True
        Me.lvCivil3DVersions.FullRowSelect = True
        Me.lvCivil3DVersions.HideSelection = False
        Me.lvCivil3DVersions.Location = New System.Drawing.Point(9, 33)
        Me.lvCivil3DVersions.Name = "lvCivil3DVersions"
        Me.lvCivil3DVersions.Size = New System.Drawing.Size(711, 111)
        Me.lvCivil3DVersions.TabIndex = 5
        Me.lvCivil3DVersions.UseCompatibleStateImageBehavior = False
        Me.lvCivil3DVersions.View = System.Windows.Forms.View.Details
        '
        'btnInstall
        '
        Me.btnInstall.Location = New System.Drawing.Point(268, 251)
        Me.btnInstall.Name = "btnInstall"
        Me.btnInstall.Size = New System.Drawing.Size(84, 25)
        Me.btnInstall.TabIndex = 6
        Me.btnInstall.Text = "Install"
        Me.btnInstall.UseVisualStyleBackColor = True
        '
        'btnExit
        '
        Me.btnExit.Location = New System.Drawing.Point(375, 251)
        Me.btnExit.Name = "btnExit"
        Me.btnExit.Size = New System.Drawing.Size(84, 25)
        Me.btnExit.TabIndex = 7
        Me.btnExit.Text = "Exit"
        Me.btnExit.UseVisualStyleBackColor = True
        '
        'btnRepair
        '
        Me.btnRepair.Location = New System.Drawing.Point(636, 251)
        Me.btnRepair.Name = "btnRepair"
        Me.btnRepair.Size = New System.Drawing.Size(84, 25)
        Me.btnRepair.TabIndex = 8
        Me.btnRepair.Text = "Refresh"
        Me.btnRepair.UseVisualStyleBackColor = True
        '
        'btnWhatsNew
        '
        Me.btnWhatsNew.Location = New System.Drawing.Point(12, 251)
        Me.btnWhatsNew.Name = "btnWhatsNew"
        Me.btnWhatsNew.Size = New System.Drawing.Size(84, 25)
        Me.btnWhatsNew.TabIndex = 9
        Me.btnWhatsNew.Text = "What's New"
        Me.btnWhatsNew.UseVisualStyleBackColor = True
        '
        'btnHelp
        '
        Me.btnHelp.BackgroundImage = CType(resources.GetObject("btnHelp.BackgroundImage"), System.Drawing.Image)
        Me.btnHelp.Location = New System.Drawing.Point(695, 5)
        Me.btnHelp.Name = "btnHelp"
        Me.btnHelp.Size = New System.Drawing.Size(25, 25)
        Me.btnHelp.TabIndex = 10
        Me.btnHelp.UseVisualStyleBackColor = True
        '
        'ckDetailedLogFile
        '
        Me.ckDetailedLogFile.AutoSize = True
        Me.ckDetailedLogFile.Location = New System.Drawing.Point(289, 211)
        Me.ckDetailedLogFile.Name = "ckDetailedLogFile"
        Me.ckDetailedLogFile.Size = New System.Drawing.Size(139, 17)
        Me.ckDetailedLogFile.TabIndex = 11
        Me.ckDetailedLogFile.Text = "Create Detailed Log File"
        Me.ckDetailedLogFile.UseVisualStyleBackColor = True
        '
        'frmMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(732, 285)
        Me.Controls.Add(Me.ckDetailedLogFile)
        Me.Controls.Add(Me.btnHelp)
        Me.Controls.Add(Me.btnWhatsNew)
        Me.Controls.Add(Me.btnRepair)
        Me.Controls.Add(Me.btnExit)
        Me.Controls.Add(Me.btnInstall)
        Me.Controls.Add(Me.lvCivil3DVersions)
        Me.Controls.Add(Me.lblCivil3DVersions)
        Me.Controls.Add(Me.lblMinor)
        Me.Controls.Add(Me.lblMajor)
        Me.Controls.Add(Me.pBar)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "frmMain"
        Me.Text = "frmMain"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents pBar As ProgressBar
    Friend WithEvents lblMajor As Label
    Friend WithEvents lblMinor As Label
    Friend WithEvents lblCivil3DVersions As Label
    Friend WithEvents lvCivil3DVersions As ListView
    Friend WithEvents btnInstall As Button
    Friend WithEvents btnExit As Button
    Friend WithEvents btnRepair As Button
    Friend WithEvents btnWhatsNew As Button
    Friend WithEvents btnHelp As Button
    Friend WithEvents ckDetailedLogFile As CheckBox
End Class
