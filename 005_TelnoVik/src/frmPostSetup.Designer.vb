<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmPostSetup
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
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

    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents OptExistingAnalysis As System.Windows.Forms.RadioButton
    Friend WithEvents OptNewAnalysis As System.Windows.Forms.RadioButton
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents comboAnalysis As System.Windows.Forms.ComboBox
    Friend WithEvents txtNewAnalysisDesc As System.Windows.Forms.TextBox
    Friend WithEvents txtRASOFileName As System.Windows.Forms.TextBox
    Friend WithEvents cmdRASOFile As System.Windows.Forms.Button
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents GroupBox3 As System.Windows.Forms.GroupBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents txtTINName As System.Windows.Forms.TextBox
    Friend WithEvents cmdTIN As System.Windows.Forms.Button
    Friend WithEvents GroupBox4 As System.Windows.Forms.GroupBox
    Friend WithEvents cmdTiles As System.Windows.Forms.Button
    Friend WithEvents txtFCName As System.Windows.Forms.TextBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents cmdOutDir As System.Windows.Forms.Button
    Friend WithEvents txtOutDirName As System.Windows.Forms.TextBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents txtGDBName As System.Windows.Forms.TextBox
    Friend WithEvents txtDatasetName As System.Windows.Forms.TextBox
    Friend WithEvents cmdGDB As System.Windows.Forms.Button
    Friend WithEvents txtCellSize As System.Windows.Forms.TextBox
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents GroupBox5 As System.Windows.Forms.GroupBox
    Friend WithEvents cmdCancel As System.Windows.Forms.Button
    Friend WithEvents cmdHelp As System.Windows.Forms.Button
    Friend WithEvents cmdOK As System.Windows.Forms.Button
    Friend WithEvents optTIN As System.Windows.Forms.RadioButton
    Friend WithEvents optDEM As System.Windows.Forms.RadioButton
    Friend WithEvents optSingle As System.Windows.Forms.RadioButton
    Friend WithEvents optTiled As System.Windows.Forms.RadioButton
    Friend WithEvents OpenFileDialog1 As System.Windows.Forms.OpenFileDialog
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmPostSetup))
        Me.GroupBox1 = New System.Windows.Forms.GroupBox
        Me.txtNewAnalysisDesc = New System.Windows.Forms.TextBox
        Me.comboAnalysis = New System.Windows.Forms.ComboBox
        Me.OptNewAnalysis = New System.Windows.Forms.RadioButton
        Me.OptExistingAnalysis = New System.Windows.Forms.RadioButton
        Me.Label1 = New System.Windows.Forms.Label
        Me.txtRASOFileName = New System.Windows.Forms.TextBox
        Me.cmdRASOFile = New System.Windows.Forms.Button
        Me.GroupBox2 = New System.Windows.Forms.GroupBox
        Me.optTiled = New System.Windows.Forms.RadioButton
        Me.optSingle = New System.Windows.Forms.RadioButton
        Me.GroupBox4 = New System.Windows.Forms.GroupBox
        Me.Label4 = New System.Windows.Forms.Label
        Me.cmdTiles = New System.Windows.Forms.Button
        Me.txtFCName = New System.Windows.Forms.TextBox
        Me.GroupBox3 = New System.Windows.Forms.GroupBox
        Me.cmdTIN = New System.Windows.Forms.Button
        Me.txtTINName = New System.Windows.Forms.TextBox
        Me.optDEM = New System.Windows.Forms.RadioButton
        Me.optTIN = New System.Windows.Forms.RadioButton
        Me.Label3 = New System.Windows.Forms.Label
        Me.Label2 = New System.Windows.Forms.Label
        Me.cmdOutDir = New System.Windows.Forms.Button
        Me.txtOutDirName = New System.Windows.Forms.TextBox
        Me.Label5 = New System.Windows.Forms.Label
        Me.txtGDBName = New System.Windows.Forms.TextBox
        Me.Label6 = New System.Windows.Forms.Label
        Me.txtDatasetName = New System.Windows.Forms.TextBox
        Me.Label7 = New System.Windows.Forms.Label
        Me.cmdGDB = New System.Windows.Forms.Button
        Me.txtCellSize = New System.Windows.Forms.TextBox
        Me.Label8 = New System.Windows.Forms.Label
        Me.Label9 = New System.Windows.Forms.Label
        Me.GroupBox5 = New System.Windows.Forms.GroupBox
        Me.cmdCancel = New System.Windows.Forms.Button
        Me.cmdHelp = New System.Windows.Forms.Button
        Me.cmdOK = New System.Windows.Forms.Button
        Me.OpenFileDialog1 = New System.Windows.Forms.OpenFileDialog
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.GroupBox1.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.GroupBox4.SuspendLayout()
        Me.GroupBox3.SuspendLayout()
        Me.GroupBox5.SuspendLayout()
        Me.SuspendLayout()
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.txtNewAnalysisDesc)
        Me.GroupBox1.Controls.Add(Me.comboAnalysis)
        Me.GroupBox1.Controls.Add(Me.OptNewAnalysis)
        Me.GroupBox1.Controls.Add(Me.OptExistingAnalysis)
        Me.GroupBox1.Location = New System.Drawing.Point(8, 8)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(452, 68)
        Me.GroupBox1.TabIndex = 0
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Analysis Type"
        '
        'txtNewAnalysisDesc
        '
        Me.txtNewAnalysisDesc.Location = New System.Drawing.Point(132, 40)
        Me.txtNewAnalysisDesc.Name = "txtNewAnalysisDesc"
        Me.txtNewAnalysisDesc.Size = New System.Drawing.Size(308, 20)
        Me.txtNewAnalysisDesc.TabIndex = 3
        '
        'comboAnalysis
        '
        Me.comboAnalysis.Location = New System.Drawing.Point(132, 12)
        Me.comboAnalysis.Name = "comboAnalysis"
        Me.comboAnalysis.Size = New System.Drawing.Size(308, 21)
        Me.comboAnalysis.TabIndex = 2
        '
        'OptNewAnalysis
        '
        Me.OptNewAnalysis.Checked = True
        Me.OptNewAnalysis.Location = New System.Drawing.Point(12, 44)
        Me.OptNewAnalysis.Name = "OptNewAnalysis"
        Me.OptNewAnalysis.Size = New System.Drawing.Size(116, 16)
        Me.OptNewAnalysis.TabIndex = 1
        Me.OptNewAnalysis.TabStop = True
        Me.OptNewAnalysis.Text = "New Analysis"
        '
        'OptExistingAnalysis
        '
        Me.OptExistingAnalysis.Location = New System.Drawing.Point(12, 20)
        Me.OptExistingAnalysis.Name = "OptExistingAnalysis"
        Me.OptExistingAnalysis.Size = New System.Drawing.Size(116, 16)
        Me.OptExistingAnalysis.TabIndex = 0
        Me.OptExistingAnalysis.Text = "Existing Analysis"
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(12, 88)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(120, 16)
        Me.Label1.TabIndex = 1
        Me.Label1.Text = "RAS GIS Export File"
        '
        'txtRASOFileName
        '
        Me.txtRASOFileName.Location = New System.Drawing.Point(140, 84)
        Me.txtRASOFileName.Name = "txtRASOFileName"
        Me.txtRASOFileName.Size = New System.Drawing.Size(284, 20)
        Me.txtRASOFileName.TabIndex = 4
        '
        'cmdRASOFile
        '
        Me.cmdRASOFile.Image = CType(resources.GetObject("cmdRASOFile.Image"), System.Drawing.Image)
        Me.cmdRASOFile.Location = New System.Drawing.Point(432, 84)
        Me.cmdRASOFile.Name = "cmdRASOFile"
        Me.cmdRASOFile.Size = New System.Drawing.Size(28, 20)
        Me.cmdRASOFile.TabIndex = 5
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.optTiled)
        Me.GroupBox2.Controls.Add(Me.optSingle)
        Me.GroupBox2.Controls.Add(Me.GroupBox4)
        Me.GroupBox2.Controls.Add(Me.GroupBox3)
        Me.GroupBox2.Location = New System.Drawing.Point(8, 108)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(452, 128)
        Me.GroupBox2.TabIndex = 6
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Terrain"
        '
        'optTiled
        '
        Me.optTiled.Location = New System.Drawing.Point(12, 76)
        Me.optTiled.Name = "optTiled"
        Me.optTiled.Size = New System.Drawing.Size(92, 36)
        Me.optTiled.TabIndex = 4
        Me.optTiled.Text = "Multiple"
        '
        'optSingle
        '
        Me.optSingle.Checked = True
        Me.optSingle.Location = New System.Drawing.Point(12, 28)
        Me.optSingle.Name = "optSingle"
        Me.optSingle.Size = New System.Drawing.Size(92, 36)
        Me.optSingle.TabIndex = 3
        Me.optSingle.TabStop = True
        Me.optSingle.Text = "Single"
        '
        'GroupBox4
        '
        Me.GroupBox4.Controls.Add(Me.Label4)
        Me.GroupBox4.Controls.Add(Me.cmdTiles)
        Me.GroupBox4.Controls.Add(Me.txtFCName)
        Me.GroupBox4.Location = New System.Drawing.Point(132, 72)
        Me.GroupBox4.Name = "GroupBox4"
        Me.GroupBox4.Size = New System.Drawing.Size(312, 48)
        Me.GroupBox4.TabIndex = 2
        Me.GroupBox4.TabStop = False
        '
        'Label4
        '
        Me.Label4.Location = New System.Drawing.Point(12, 20)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(96, 16)
        Me.Label4.TabIndex = 9
        Me.Label4.Text = "DTM Tiles Layer"
        '
        'cmdTiles
        '
        Me.cmdTiles.Image = CType(resources.GetObject("cmdTiles.Image"), System.Drawing.Image)
        Me.cmdTiles.Location = New System.Drawing.Point(276, 16)
        Me.cmdTiles.Name = "cmdTiles"
        Me.cmdTiles.Size = New System.Drawing.Size(28, 20)
        Me.cmdTiles.TabIndex = 8
        '
        'txtFCName
        '
        Me.txtFCName.Location = New System.Drawing.Point(120, 16)
        Me.txtFCName.Name = "txtFCName"
        Me.txtFCName.Size = New System.Drawing.Size(152, 20)
        Me.txtFCName.TabIndex = 7
        '
        'GroupBox3
        '
        Me.GroupBox3.Controls.Add(Me.cmdTIN)
        Me.GroupBox3.Controls.Add(Me.txtTINName)
        Me.GroupBox3.Controls.Add(Me.optDEM)
        Me.GroupBox3.Controls.Add(Me.optTIN)
        Me.GroupBox3.Controls.Add(Me.Label3)
        Me.GroupBox3.Controls.Add(Me.Label2)
        Me.GroupBox3.Location = New System.Drawing.Point(132, 12)
        Me.GroupBox3.Name = "GroupBox3"
        Me.GroupBox3.Size = New System.Drawing.Size(312, 60)
        Me.GroupBox3.TabIndex = 0
        Me.GroupBox3.TabStop = False
        '
        'cmdTIN
        '
        Me.cmdTIN.Image = CType(resources.GetObject("cmdTIN.Image"), System.Drawing.Image)
        Me.cmdTIN.Location = New System.Drawing.Point(276, 32)
        Me.cmdTIN.Name = "cmdTIN"
        Me.cmdTIN.Size = New System.Drawing.Size(28, 20)
        Me.cmdTIN.TabIndex = 6
        '
        'txtTINName
        '
        Me.txtTINName.Location = New System.Drawing.Point(56, 32)
        Me.txtTINName.Name = "txtTINName"
        Me.txtTINName.Size = New System.Drawing.Size(216, 20)
        Me.txtTINName.TabIndex = 4
        '
        'optDEM
        '
        Me.optDEM.Location = New System.Drawing.Point(140, 12)
        Me.optDEM.Name = "optDEM"
        Me.optDEM.Size = New System.Drawing.Size(61, 16)
        Me.optDEM.TabIndex = 3
        Me.optDEM.Text = "GRID"
        '
        'optTIN
        '
        Me.optTIN.Checked = True
        Me.optTIN.Location = New System.Drawing.Point(88, 12)
        Me.optTIN.Name = "optTIN"
        Me.optTIN.Size = New System.Drawing.Size(52, 16)
        Me.optTIN.TabIndex = 2
        Me.optTIN.TabStop = True
        Me.optTIN.Text = "TIN"
        '
        'Label3
        '
        Me.Label3.Location = New System.Drawing.Point(8, 36)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(40, 16)
        Me.Label3.TabIndex = 1
        Me.Label3.Text = "Terrain"
        '
        'Label2
        '
        Me.Label2.Location = New System.Drawing.Point(8, 12)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(76, 16)
        Me.Label2.TabIndex = 0
        Me.Label2.Text = "Terrain Type"
        '
        'cmdOutDir
        '
        Me.cmdOutDir.Image = CType(resources.GetObject("cmdOutDir.Image"), System.Drawing.Image)
        Me.cmdOutDir.Location = New System.Drawing.Point(430, 244)
        Me.cmdOutDir.Name = "cmdOutDir"
        Me.cmdOutDir.Size = New System.Drawing.Size(28, 20)
        Me.cmdOutDir.TabIndex = 9
        '
        'txtOutDirName
        '
        Me.txtOutDirName.Enabled = False
        Me.txtOutDirName.Location = New System.Drawing.Point(140, 244)
        Me.txtOutDirName.Name = "txtOutDirName"
        Me.txtOutDirName.Size = New System.Drawing.Size(284, 20)
        Me.txtOutDirName.TabIndex = 8
        '
        'Label5
        '
        Me.Label5.Location = New System.Drawing.Point(8, 272)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(120, 16)
        Me.Label5.TabIndex = 7
        Me.Label5.Text = "Geodatabase"
        '
        'txtGDBName
        '
        Me.txtGDBName.Enabled = False
        Me.txtGDBName.Location = New System.Drawing.Point(140, 268)
        Me.txtGDBName.Name = "txtGDBName"
        Me.txtGDBName.Size = New System.Drawing.Size(92, 20)
        Me.txtGDBName.TabIndex = 11
        '
        'Label6
        '
        Me.Label6.Location = New System.Drawing.Point(8, 248)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(120, 16)
        Me.Label6.TabIndex = 10
        Me.Label6.Text = "Output Directory"
        '
        'txtDatasetName
        '
        Me.txtDatasetName.Enabled = False
        Me.txtDatasetName.Location = New System.Drawing.Point(296, 268)
        Me.txtDatasetName.Name = "txtDatasetName"
        Me.txtDatasetName.Size = New System.Drawing.Size(128, 20)
        Me.txtDatasetName.TabIndex = 13
        Me.txtDatasetName.Visible = False
        '
        'Label7
        '
        Me.Label7.Enabled = False
        Me.Label7.Location = New System.Drawing.Point(240, 272)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(48, 16)
        Me.Label7.TabIndex = 12
        Me.Label7.Text = "Dataset"
        Me.Label7.Visible = False
        '
        'cmdGDB
        '
        Me.cmdGDB.Enabled = False
        Me.cmdGDB.Image = CType(resources.GetObject("cmdGDB.Image"), System.Drawing.Image)
        Me.cmdGDB.Location = New System.Drawing.Point(430, 268)
        Me.cmdGDB.Name = "cmdGDB"
        Me.cmdGDB.Size = New System.Drawing.Size(28, 20)
        Me.cmdGDB.TabIndex = 14
        Me.cmdGDB.Visible = False
        '
        'txtCellSize
        '
        Me.txtCellSize.Location = New System.Drawing.Point(140, 292)
        Me.txtCellSize.Name = "txtCellSize"
        Me.txtCellSize.Size = New System.Drawing.Size(92, 20)
        Me.txtCellSize.TabIndex = 16
        Me.txtCellSize.Text = "20"
        '
        'Label8
        '
        Me.Label8.Location = New System.Drawing.Point(8, 296)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(120, 16)
        Me.Label8.TabIndex = 15
        Me.Label8.Text = "Rasterization Cell Size"
        '
        'Label9
        '
        Me.Label9.Location = New System.Drawing.Point(240, 296)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(85, 16)
        Me.Label9.TabIndex = 17
        Me.Label9.Text = "(map units)"
        '
        'GroupBox5
        '
        Me.GroupBox5.Controls.Add(Me.cmdCancel)
        Me.GroupBox5.Controls.Add(Me.cmdHelp)
        Me.GroupBox5.Controls.Add(Me.cmdOK)
        Me.GroupBox5.Location = New System.Drawing.Point(100, 316)
        Me.GroupBox5.Name = "GroupBox5"
        Me.GroupBox5.Size = New System.Drawing.Size(268, 48)
        Me.GroupBox5.TabIndex = 37
        Me.GroupBox5.TabStop = False
        '
        'cmdCancel
        '
        Me.cmdCancel.Location = New System.Drawing.Point(180, 12)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(80, 28)
        Me.cmdCancel.TabIndex = 20
        Me.cmdCancel.Text = "Cancel"
        '
        'cmdHelp
        '
        Me.cmdHelp.Location = New System.Drawing.Point(94, 12)
        Me.cmdHelp.Name = "cmdHelp"
        Me.cmdHelp.Size = New System.Drawing.Size(80, 28)
        Me.cmdHelp.TabIndex = 19
        Me.cmdHelp.Text = "Help"
        '
        'cmdOK
        '
        Me.cmdOK.Location = New System.Drawing.Point(8, 12)
        Me.cmdOK.Name = "cmdOK"
        Me.cmdOK.Size = New System.Drawing.Size(80, 28)
        Me.cmdOK.TabIndex = 18
        Me.cmdOK.Text = "OK"
        '
        'frmPostSetup
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(468, 373)
        Me.Controls.Add(Me.GroupBox5)
        Me.Controls.Add(Me.Label9)
        Me.Controls.Add(Me.txtCellSize)
        Me.Controls.Add(Me.Label8)
        Me.Controls.Add(Me.cmdGDB)
        Me.Controls.Add(Me.txtDatasetName)
        Me.Controls.Add(Me.Label7)
        Me.Controls.Add(Me.txtGDBName)
        Me.Controls.Add(Me.Label6)
        Me.Controls.Add(Me.cmdOutDir)
        Me.Controls.Add(Me.txtOutDirName)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.cmdRASOFile)
        Me.Controls.Add(Me.txtRASOFileName)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.GroupBox1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmPostSetup"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Layer Setup for GARNEMEX-RAS PostProcessing"
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox4.ResumeLayout(False)
        Me.GroupBox4.PerformLayout()
        Me.GroupBox3.ResumeLayout(False)
        Me.GroupBox3.PerformLayout()
        Me.GroupBox5.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
End Class
