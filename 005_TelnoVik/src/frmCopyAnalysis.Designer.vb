<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmCopyAnalysis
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
    Friend WithEvents txtCellSize As System.Windows.Forms.TextBox
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents cmdGDB As System.Windows.Forms.Button
    Friend WithEvents txtDatasetName As System.Windows.Forms.TextBox
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents txtGDBName As System.Windows.Forms.TextBox
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents cmdOutDir As System.Windows.Forms.Button
    Friend WithEvents txtOutDirName As System.Windows.Forms.TextBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents cmdCancel As System.Windows.Forms.Button
    Friend WithEvents cmdHelp As System.Windows.Forms.Button
    Friend WithEvents cmdOK As System.Windows.Forms.Button
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents OpenFileDialog1 As System.Windows.Forms.OpenFileDialog
    Friend WithEvents GroupBox5 As System.Windows.Forms.GroupBox
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents optTiled As System.Windows.Forms.RadioButton
    Friend WithEvents optSingle As System.Windows.Forms.RadioButton
    Friend WithEvents GroupBox4 As System.Windows.Forms.GroupBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents cmdTiles As System.Windows.Forms.Button
    Friend WithEvents txtFCName As System.Windows.Forms.TextBox
    Friend WithEvents GroupBox3 As System.Windows.Forms.GroupBox
    Friend WithEvents cmdTIN As System.Windows.Forms.Button
    Friend WithEvents txtTINName As System.Windows.Forms.TextBox
    Friend WithEvents optDEM As System.Windows.Forms.RadioButton
    Friend WithEvents optTIN As System.Windows.Forms.RadioButton
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents cmdRASOFile As System.Windows.Forms.Button
    Friend WithEvents txtRASOFileName As System.Windows.Forms.TextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents txtNewAnalysisDesc As System.Windows.Forms.TextBox
    Friend WithEvents comboAnalysis As System.Windows.Forms.ComboBox
    Friend WithEvents OptNewAnalysis As System.Windows.Forms.Label
    Friend WithEvents OptExistingAnalysis As System.Windows.Forms.Label
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmCopyAnalysis))
        Me.txtCellSize = New System.Windows.Forms.TextBox
        Me.Label8 = New System.Windows.Forms.Label
        Me.cmdGDB = New System.Windows.Forms.Button
        Me.txtDatasetName = New System.Windows.Forms.TextBox
        Me.Label7 = New System.Windows.Forms.Label
        Me.txtGDBName = New System.Windows.Forms.TextBox
        Me.Label6 = New System.Windows.Forms.Label
        Me.cmdOutDir = New System.Windows.Forms.Button
        Me.txtOutDirName = New System.Windows.Forms.TextBox
        Me.Label5 = New System.Windows.Forms.Label
        Me.Label9 = New System.Windows.Forms.Label
        Me.cmdCancel = New System.Windows.Forms.Button
        Me.cmdHelp = New System.Windows.Forms.Button
        Me.cmdOK = New System.Windows.Forms.Button
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.OpenFileDialog1 = New System.Windows.Forms.OpenFileDialog
        Me.GroupBox5 = New System.Windows.Forms.GroupBox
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
        Me.cmdRASOFile = New System.Windows.Forms.Button
        Me.txtRASOFileName = New System.Windows.Forms.TextBox
        Me.Label1 = New System.Windows.Forms.Label
        Me.txtNewAnalysisDesc = New System.Windows.Forms.TextBox
        Me.comboAnalysis = New System.Windows.Forms.ComboBox
        Me.OptNewAnalysis = New System.Windows.Forms.Label
        Me.OptExistingAnalysis = New System.Windows.Forms.Label
        Me.GroupBox1 = New System.Windows.Forms.GroupBox
        Me.GroupBox5.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.GroupBox4.SuspendLayout()
        Me.GroupBox3.SuspendLayout()
        Me.GroupBox1.SuspendLayout()
        Me.SuspendLayout()
        '
        'txtCellSize
        '
        Me.txtCellSize.Location = New System.Drawing.Point(167, 338)
        Me.txtCellSize.Name = "txtCellSize"
        Me.txtCellSize.Size = New System.Drawing.Size(110, 22)
        Me.txtCellSize.TabIndex = 52
        Me.txtCellSize.Text = "20"
        '
        'Label8
        '
        Me.Label8.Location = New System.Drawing.Point(9, 343)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(144, 18)
        Me.Label8.TabIndex = 51
        Me.Label8.Text = "Rasterization Cell Size"
        '
        'cmdGDB
        '
        Me.cmdGDB.Enabled = False
        Me.cmdGDB.Image = CType(resources.GetObject("cmdGDB.Image"), System.Drawing.Image)
        Me.cmdGDB.Location = New System.Drawing.Point(515, 310)
        Me.cmdGDB.Name = "cmdGDB"
        Me.cmdGDB.Size = New System.Drawing.Size(34, 23)
        Me.cmdGDB.TabIndex = 50
        Me.cmdGDB.Visible = False
        '
        'txtDatasetName
        '
        Me.txtDatasetName.Enabled = False
        Me.txtDatasetName.Location = New System.Drawing.Point(354, 310)
        Me.txtDatasetName.Name = "txtDatasetName"
        Me.txtDatasetName.Size = New System.Drawing.Size(154, 22)
        Me.txtDatasetName.TabIndex = 49
        Me.txtDatasetName.Visible = False
        '
        'Label7
        '
        Me.Label7.Enabled = False
        Me.Label7.Location = New System.Drawing.Point(287, 315)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(58, 18)
        Me.Label7.TabIndex = 48
        Me.Label7.Text = "Dataset"
        Me.Label7.Visible = False
        '
        'txtGDBName
        '
        Me.txtGDBName.Enabled = False
        Me.txtGDBName.Location = New System.Drawing.Point(167, 310)
        Me.txtGDBName.Name = "txtGDBName"
        Me.txtGDBName.Size = New System.Drawing.Size(110, 22)
        Me.txtGDBName.TabIndex = 47
        '
        'Label6
        '
        Me.Label6.Location = New System.Drawing.Point(9, 287)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(144, 19)
        Me.Label6.TabIndex = 46
        Me.Label6.Text = "Output Directory"
        '
        'cmdOutDir
        '
        Me.cmdOutDir.Image = CType(resources.GetObject("cmdOutDir.Image"), System.Drawing.Image)
        Me.cmdOutDir.Location = New System.Drawing.Point(515, 283)
        Me.cmdOutDir.Name = "cmdOutDir"
        Me.cmdOutDir.Size = New System.Drawing.Size(34, 23)
        Me.cmdOutDir.TabIndex = 45
        '
        'txtOutDirName
        '
        Me.txtOutDirName.Enabled = False
        Me.txtOutDirName.Location = New System.Drawing.Point(167, 283)
        Me.txtOutDirName.Name = "txtOutDirName"
        Me.txtOutDirName.Size = New System.Drawing.Size(341, 22)
        Me.txtOutDirName.TabIndex = 44
        '
        'Label5
        '
        Me.Label5.Location = New System.Drawing.Point(9, 315)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(144, 18)
        Me.Label5.TabIndex = 43
        Me.Label5.Text = "Geodatabase"
        '
        'Label9
        '
        Me.Label9.Location = New System.Drawing.Point(287, 343)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(102, 18)
        Me.Label9.TabIndex = 53
        Me.Label9.Text = "(map units)"
        '
        'cmdCancel
        '
        Me.cmdCancel.Location = New System.Drawing.Point(216, 14)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(96, 32)
        Me.cmdCancel.TabIndex = 20
        Me.cmdCancel.Text = "Cancel"
        '
        'cmdHelp
        '
        Me.cmdHelp.Location = New System.Drawing.Point(113, 14)
        Me.cmdHelp.Name = "cmdHelp"
        Me.cmdHelp.Size = New System.Drawing.Size(96, 32)
        Me.cmdHelp.TabIndex = 19
        Me.cmdHelp.Text = "Help"
        '
        'cmdOK
        '
        Me.cmdOK.Location = New System.Drawing.Point(10, 14)
        Me.cmdOK.Name = "cmdOK"
        Me.cmdOK.Size = New System.Drawing.Size(96, 32)
        Me.cmdOK.TabIndex = 18
        Me.cmdOK.Text = "OK"
        '
        'GroupBox5
        '
        Me.GroupBox5.Controls.Add(Me.cmdCancel)
        Me.GroupBox5.Controls.Add(Me.cmdHelp)
        Me.GroupBox5.Controls.Add(Me.cmdOK)
        Me.GroupBox5.Location = New System.Drawing.Point(119, 366)
        Me.GroupBox5.Name = "GroupBox5"
        Me.GroupBox5.Size = New System.Drawing.Size(322, 55)
        Me.GroupBox5.TabIndex = 54
        Me.GroupBox5.TabStop = False
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.optTiled)
        Me.GroupBox2.Controls.Add(Me.optSingle)
        Me.GroupBox2.Controls.Add(Me.GroupBox4)
        Me.GroupBox2.Controls.Add(Me.GroupBox3)
        Me.GroupBox2.Location = New System.Drawing.Point(9, 126)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(542, 147)
        Me.GroupBox2.TabIndex = 42
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Terrain"
        '
        'optTiled
        '
        Me.optTiled.Location = New System.Drawing.Point(14, 88)
        Me.optTiled.Name = "optTiled"
        Me.optTiled.Size = New System.Drawing.Size(111, 41)
        Me.optTiled.TabIndex = 4
        Me.optTiled.Text = "Multiple"
        '
        'optSingle
        '
        Me.optSingle.Checked = True
        Me.optSingle.Location = New System.Drawing.Point(14, 32)
        Me.optSingle.Name = "optSingle"
        Me.optSingle.Size = New System.Drawing.Size(111, 42)
        Me.optSingle.TabIndex = 3
        Me.optSingle.TabStop = True
        Me.optSingle.Text = "Single"
        '
        'GroupBox4
        '
        Me.GroupBox4.Controls.Add(Me.Label4)
        Me.GroupBox4.Controls.Add(Me.cmdTiles)
        Me.GroupBox4.Controls.Add(Me.txtFCName)
        Me.GroupBox4.Location = New System.Drawing.Point(158, 83)
        Me.GroupBox4.Name = "GroupBox4"
        Me.GroupBox4.Size = New System.Drawing.Size(375, 55)
        Me.GroupBox4.TabIndex = 2
        Me.GroupBox4.TabStop = False
        '
        'Label4
        '
        Me.Label4.Location = New System.Drawing.Point(14, 23)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(116, 19)
        Me.Label4.TabIndex = 9
        Me.Label4.Text = "DTM Tiles Layer"
        '
        'cmdTiles
        '
        Me.cmdTiles.Image = CType(resources.GetObject("cmdTiles.Image"), System.Drawing.Image)
        Me.cmdTiles.Location = New System.Drawing.Point(331, 18)
        Me.cmdTiles.Name = "cmdTiles"
        Me.cmdTiles.Size = New System.Drawing.Size(34, 24)
        Me.cmdTiles.TabIndex = 8
        '
        'txtFCName
        '
        Me.txtFCName.Location = New System.Drawing.Point(144, 18)
        Me.txtFCName.Name = "txtFCName"
        Me.txtFCName.Size = New System.Drawing.Size(182, 22)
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
        Me.GroupBox3.Location = New System.Drawing.Point(158, 14)
        Me.GroupBox3.Name = "GroupBox3"
        Me.GroupBox3.Size = New System.Drawing.Size(375, 69)
        Me.GroupBox3.TabIndex = 0
        Me.GroupBox3.TabStop = False
        '
        'cmdTIN
        '
        Me.cmdTIN.Image = CType(resources.GetObject("cmdTIN.Image"), System.Drawing.Image)
        Me.cmdTIN.Location = New System.Drawing.Point(331, 37)
        Me.cmdTIN.Name = "cmdTIN"
        Me.cmdTIN.Size = New System.Drawing.Size(34, 23)
        Me.cmdTIN.TabIndex = 6
        '
        'txtTINName
        '
        Me.txtTINName.Location = New System.Drawing.Point(67, 37)
        Me.txtTINName.Name = "txtTINName"
        Me.txtTINName.Size = New System.Drawing.Size(259, 22)
        Me.txtTINName.TabIndex = 4
        '
        'optDEM
        '
        Me.optDEM.Location = New System.Drawing.Point(168, 14)
        Me.optDEM.Name = "optDEM"
        Me.optDEM.Size = New System.Drawing.Size(73, 18)
        Me.optDEM.TabIndex = 3
        Me.optDEM.Text = "GRID"
        '
        'optTIN
        '
        Me.optTIN.Checked = True
        Me.optTIN.Location = New System.Drawing.Point(106, 14)
        Me.optTIN.Name = "optTIN"
        Me.optTIN.Size = New System.Drawing.Size(62, 18)
        Me.optTIN.TabIndex = 2
        Me.optTIN.TabStop = True
        Me.optTIN.Text = "TIN"
        '
        'Label3
        '
        Me.Label3.Location = New System.Drawing.Point(10, 42)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(48, 18)
        Me.Label3.TabIndex = 1
        Me.Label3.Text = "Terrain"
        '
        'Label2
        '
        Me.Label2.Location = New System.Drawing.Point(10, 14)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(91, 18)
        Me.Label2.TabIndex = 0
        Me.Label2.Text = "Terrain Type"
        '
        'cmdRASOFile
        '
        Me.cmdRASOFile.Image = CType(resources.GetObject("cmdRASOFile.Image"), System.Drawing.Image)
        Me.cmdRASOFile.Location = New System.Drawing.Point(517, 98)
        Me.cmdRASOFile.Name = "cmdRASOFile"
        Me.cmdRASOFile.Size = New System.Drawing.Size(34, 23)
        Me.cmdRASOFile.TabIndex = 41
        '
        'txtRASOFileName
        '
        Me.txtRASOFileName.Location = New System.Drawing.Point(167, 98)
        Me.txtRASOFileName.Name = "txtRASOFileName"
        Me.txtRASOFileName.Size = New System.Drawing.Size(341, 22)
        Me.txtRASOFileName.TabIndex = 40
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(13, 103)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(144, 18)
        Me.Label1.TabIndex = 39
        Me.Label1.Text = "RAS GIS Export File"
        '
        'txtNewAnalysisDesc
        '
        Me.txtNewAnalysisDesc.Location = New System.Drawing.Point(158, 46)
        Me.txtNewAnalysisDesc.Name = "txtNewAnalysisDesc"
        Me.txtNewAnalysisDesc.Size = New System.Drawing.Size(370, 22)
        Me.txtNewAnalysisDesc.TabIndex = 3
        '
        'comboAnalysis
        '
        Me.comboAnalysis.Location = New System.Drawing.Point(158, 14)
        Me.comboAnalysis.Name = "comboAnalysis"
        Me.comboAnalysis.Size = New System.Drawing.Size(370, 24)
        Me.comboAnalysis.TabIndex = 2
        '
        'OptNewAnalysis
        '
        Me.OptNewAnalysis.Location = New System.Drawing.Point(14, 51)
        Me.OptNewAnalysis.Name = "OptNewAnalysis"
        Me.OptNewAnalysis.Size = New System.Drawing.Size(140, 18)
        Me.OptNewAnalysis.TabIndex = 1
        Me.OptNewAnalysis.TabStop = True
        Me.OptNewAnalysis.Text = "New Analysis"
        '
        'OptExistingAnalysis
        '
        Me.OptExistingAnalysis.Location = New System.Drawing.Point(14, 23)
        Me.OptExistingAnalysis.Name = "OptExistingAnalysis"
        Me.OptExistingAnalysis.Size = New System.Drawing.Size(140, 19)
        Me.OptExistingAnalysis.TabIndex = 0
        Me.OptExistingAnalysis.Text = "Existing Analysis"
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.txtNewAnalysisDesc)
        Me.GroupBox1.Controls.Add(Me.comboAnalysis)
        Me.GroupBox1.Controls.Add(Me.OptNewAnalysis)
        Me.GroupBox1.Controls.Add(Me.OptExistingAnalysis)
        Me.GroupBox1.Location = New System.Drawing.Point(9, 10)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(542, 79)
        Me.GroupBox1.TabIndex = 38
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Analysis Type"
        '
        'frmCopyAnalysis
        '
        Me.ClientSize = New System.Drawing.Size(561, 430)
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
        Me.Controls.Add(Me.Label9)
        Me.Controls.Add(Me.GroupBox5)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.cmdRASOFile)
        Me.Controls.Add(Me.txtRASOFileName)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.GroupBox1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmCopyAnalysis"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Copy Analysis"
        Me.GroupBox5.ResumeLayout(False)
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox4.ResumeLayout(False)
        Me.GroupBox4.PerformLayout()
        Me.GroupBox3.ResumeLayout(False)
        Me.GroupBox3.PerformLayout()
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
