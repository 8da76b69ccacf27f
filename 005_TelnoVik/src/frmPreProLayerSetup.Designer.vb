<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmPreProLayerSetup
    Inherits ESRI.APWR.ApFramework.ApForm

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

    Friend WithEvents TabControl1 As System.Windows.Forms.TabControl
    Friend WithEvents TabPage1 As System.Windows.Forms.TabPage
    Friend WithEvents TabPage2 As System.Windows.Forms.TabPage
    Friend WithEvents TabPage3 As System.Windows.Forms.TabPage
    Friend WithEvents TabPage4 As System.Windows.Forms.TabPage
    Friend WithEvents lblApInput1 As System.Windows.Forms.Label
    Friend WithEvents cboApInput5 As System.Windows.Forms.ComboBox
    Friend WithEvents cboApInput6 As System.Windows.Forms.ComboBox
    Friend WithEvents cboApInput4 As System.Windows.Forms.ComboBox
    Friend WithEvents lblApInput5 As System.Windows.Forms.Label
    Friend WithEvents lblApInput6 As System.Windows.Forms.Label
    Friend WithEvents lblApInput4 As System.Windows.Forms.Label
    Friend WithEvents chkSymbology As System.Windows.Forms.CheckBox
    Friend WithEvents GroupBox4 As System.Windows.Forms.GroupBox
    Friend WithEvents cmdCancel As System.Windows.Forms.Button
    Friend WithEvents cmdHelp As System.Windows.Forms.Button
    Friend WithEvents cmdOK As System.Windows.Forms.Button
    Friend WithEvents GroupBox3 As System.Windows.Forms.GroupBox
    Friend WithEvents lblApInput3 As System.Windows.Forms.Label
    Friend WithEvents cboApInput3 As System.Windows.Forms.ComboBox
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents lblApInput2 As System.Windows.Forms.Label
    Friend WithEvents cboApInput2 As System.Windows.Forms.ComboBox
    Friend WithEvents cboApInput1 As System.Windows.Forms.ComboBox
    Friend WithEvents optDEM As System.Windows.Forms.RadioButton
    Friend WithEvents optTIN As System.Windows.Forms.RadioButton
    Friend WithEvents optTiled As System.Windows.Forms.RadioButton
    Friend WithEvents optSingle As System.Windows.Forms.RadioButton
    Friend WithEvents lblApInput8 As System.Windows.Forms.Label
    Friend WithEvents lblApInput7 As System.Windows.Forms.Label
    Friend WithEvents lblApInput10 As System.Windows.Forms.Label
    Friend WithEvents lblApInput11 As System.Windows.Forms.Label
    Friend WithEvents lblApInput9 As System.Windows.Forms.Label
    Friend WithEvents lblApInput13 As System.Windows.Forms.Label
    Friend WithEvents lblApInput14 As System.Windows.Forms.Label
    Friend WithEvents lblApInput12 As System.Windows.Forms.Label
    Friend WithEvents lblApInput15 As System.Windows.Forms.Label
    Friend WithEvents lblApInput16 As System.Windows.Forms.Label
    Friend WithEvents lblApInput25 As System.Windows.Forms.Label
    Friend WithEvents lblApInput24 As System.Windows.Forms.Label
    Friend WithEvents lblApInput22 As System.Windows.Forms.Label
    Friend WithEvents lblApInput23 As System.Windows.Forms.Label
    Friend WithEvents lblApInput20 As System.Windows.Forms.Label
    Friend WithEvents lblApInput21 As System.Windows.Forms.Label
    Friend WithEvents lblApInput19 As System.Windows.Forms.Label
    Friend WithEvents lblApInput18 As System.Windows.Forms.Label
    Friend WithEvents lblApInput17 As System.Windows.Forms.Label
    Friend WithEvents lblApInput31 As System.Windows.Forms.Label
    Friend WithEvents lblApInput29 As System.Windows.Forms.Label
    Friend WithEvents lblApInput30 As System.Windows.Forms.Label
    Friend WithEvents lblApInput28 As System.Windows.Forms.Label
    Friend WithEvents lblApInput27 As System.Windows.Forms.Label
    Friend WithEvents lblApInput26 As System.Windows.Forms.Label
    Friend WithEvents cboApInput9 As System.Windows.Forms.ComboBox
    Friend WithEvents cboApInput7 As System.Windows.Forms.ComboBox
    Friend WithEvents cboApInput8 As System.Windows.Forms.ComboBox
    Friend WithEvents cboApInput11 As System.Windows.Forms.ComboBox
    Friend WithEvents cboApInput12 As System.Windows.Forms.ComboBox
    Friend WithEvents cboApInput10 As System.Windows.Forms.ComboBox
    Friend WithEvents cboApInput14 As System.Windows.Forms.ComboBox
    Friend WithEvents cboApInput15 As System.Windows.Forms.ComboBox
    Friend WithEvents cboApInput13 As System.Windows.Forms.ComboBox
    Friend WithEvents cboApInput16 As System.Windows.Forms.ComboBox
    Friend WithEvents cboApInput25 As System.Windows.Forms.ComboBox
    Friend WithEvents cboApInput23 As System.Windows.Forms.ComboBox
    Friend WithEvents cboApInput24 As System.Windows.Forms.ComboBox
    Friend WithEvents cboApInput22 As System.Windows.Forms.ComboBox
    Friend WithEvents cboApInput21 As System.Windows.Forms.ComboBox
    Friend WithEvents cboApInput20 As System.Windows.Forms.ComboBox
    Friend WithEvents cboApInput18 As System.Windows.Forms.ComboBox
    Friend WithEvents cboApInput19 As System.Windows.Forms.ComboBox
    Friend WithEvents cboApInput17 As System.Windows.Forms.ComboBox
    Friend WithEvents cboApInput30 As System.Windows.Forms.ComboBox
    Friend WithEvents cboApInput29 As System.Windows.Forms.ComboBox
    Friend WithEvents cboApInput27 As System.Windows.Forms.ComboBox
    Friend WithEvents cboApInput28 As System.Windows.Forms.ComboBox
    Friend WithEvents cboApInput26 As System.Windows.Forms.ComboBox
    Friend WithEvents cboApInput31 As System.Windows.Forms.ComboBox

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.TabControl1 = New System.Windows.Forms.TabControl
        Me.TabPage1 = New System.Windows.Forms.TabPage
        Me.GroupBox3 = New System.Windows.Forms.GroupBox
        Me.lblApInput3 = New System.Windows.Forms.Label
        Me.cboApInput3 = New System.Windows.Forms.ComboBox
        Me.GroupBox1 = New System.Windows.Forms.GroupBox
        Me.Label1 = New System.Windows.Forms.Label
        Me.lblApInput2 = New System.Windows.Forms.Label
        Me.cboApInput2 = New System.Windows.Forms.ComboBox
        Me.cboApInput1 = New System.Windows.Forms.ComboBox
        Me.optDEM = New System.Windows.Forms.RadioButton
        Me.optTIN = New System.Windows.Forms.RadioButton
        Me.optTiled = New System.Windows.Forms.RadioButton
        Me.optSingle = New System.Windows.Forms.RadioButton
        Me.lblApInput1 = New System.Windows.Forms.Label
        Me.TabPage2 = New System.Windows.Forms.TabPage
        Me.lblApInput5 = New System.Windows.Forms.Label
        Me.cboApInput5 = New System.Windows.Forms.ComboBox
        Me.lblApInput6 = New System.Windows.Forms.Label
        Me.cboApInput6 = New System.Windows.Forms.ComboBox
        Me.lblApInput4 = New System.Windows.Forms.Label
        Me.cboApInput4 = New System.Windows.Forms.ComboBox
        Me.TabPage3 = New System.Windows.Forms.TabPage
        Me.cboApInput32 = New System.Windows.Forms.ComboBox
        Me.Label2 = New System.Windows.Forms.Label
        Me.lblApInput25 = New System.Windows.Forms.Label
        Me.lblApInput24 = New System.Windows.Forms.Label
        Me.cboApInput25 = New System.Windows.Forms.ComboBox
        Me.cboApInput23 = New System.Windows.Forms.ComboBox
        Me.lblApInput22 = New System.Windows.Forms.Label
        Me.lblApInput23 = New System.Windows.Forms.Label
        Me.cboApInput24 = New System.Windows.Forms.ComboBox
        Me.cboApInput22 = New System.Windows.Forms.ComboBox
        Me.cboApInput21 = New System.Windows.Forms.ComboBox
        Me.lblApInput20 = New System.Windows.Forms.Label
        Me.lblApInput21 = New System.Windows.Forms.Label
        Me.lblApInput19 = New System.Windows.Forms.Label
        Me.cboApInput20 = New System.Windows.Forms.ComboBox
        Me.cboApInput18 = New System.Windows.Forms.ComboBox
        Me.lblApInput18 = New System.Windows.Forms.Label
        Me.cboApInput19 = New System.Windows.Forms.ComboBox
        Me.lblApInput17 = New System.Windows.Forms.Label
        Me.cboApInput17 = New System.Windows.Forms.ComboBox
        Me.lblApInput16 = New System.Windows.Forms.Label
        Me.lblApInput15 = New System.Windows.Forms.Label
        Me.cboApInput16 = New System.Windows.Forms.ComboBox
        Me.cboApInput14 = New System.Windows.Forms.ComboBox
        Me.lblApInput13 = New System.Windows.Forms.Label
        Me.lblApInput14 = New System.Windows.Forms.Label
        Me.cboApInput15 = New System.Windows.Forms.ComboBox
        Me.lblApInput12 = New System.Windows.Forms.Label
        Me.cboApInput13 = New System.Windows.Forms.ComboBox
        Me.cboApInput11 = New System.Windows.Forms.ComboBox
        Me.lblApInput10 = New System.Windows.Forms.Label
        Me.lblApInput11 = New System.Windows.Forms.Label
        Me.cboApInput12 = New System.Windows.Forms.ComboBox
        Me.lblApInput9 = New System.Windows.Forms.Label
        Me.cboApInput10 = New System.Windows.Forms.ComboBox
        Me.cboApInput8 = New System.Windows.Forms.ComboBox
        Me.lblApInput8 = New System.Windows.Forms.Label
        Me.cboApInput9 = New System.Windows.Forms.ComboBox
        Me.lblApInput7 = New System.Windows.Forms.Label
        Me.cboApInput7 = New System.Windows.Forms.ComboBox
        Me.TabPage4 = New System.Windows.Forms.TabPage
        Me.lblApInput31 = New System.Windows.Forms.Label
        Me.cboApInput30 = New System.Windows.Forms.ComboBox
        Me.lblApInput29 = New System.Windows.Forms.Label
        Me.lblApInput30 = New System.Windows.Forms.Label
        Me.cboApInput31 = New System.Windows.Forms.ComboBox
        Me.lblApInput28 = New System.Windows.Forms.Label
        Me.cboApInput29 = New System.Windows.Forms.ComboBox
        Me.cboApInput27 = New System.Windows.Forms.ComboBox
        Me.lblApInput27 = New System.Windows.Forms.Label
        Me.cboApInput28 = New System.Windows.Forms.ComboBox
        Me.lblApInput26 = New System.Windows.Forms.Label
        Me.cboApInput26 = New System.Windows.Forms.ComboBox
        Me.chkSymbology = New System.Windows.Forms.CheckBox
        Me.GroupBox4 = New System.Windows.Forms.GroupBox
        Me.cmdCancel = New System.Windows.Forms.Button
        Me.cmdHelp = New System.Windows.Forms.Button
        Me.cmdOK = New System.Windows.Forms.Button
        Me.TabControl1.SuspendLayout()
        Me.TabPage1.SuspendLayout()
        Me.GroupBox3.SuspendLayout()
        Me.GroupBox1.SuspendLayout()
        Me.TabPage2.SuspendLayout()
        Me.TabPage3.SuspendLayout()
        Me.TabPage4.SuspendLayout()
        Me.GroupBox4.SuspendLayout()
        Me.SuspendLayout()
        '
        'TabControl1
        '
        Me.TabControl1.Controls.Add(Me.TabPage1)
        Me.TabControl1.Controls.Add(Me.TabPage2)
        Me.TabControl1.Controls.Add(Me.TabPage3)
        Me.TabControl1.Controls.Add(Me.TabPage4)
        Me.TabControl1.Location = New System.Drawing.Point(8, 8)
        Me.TabControl1.Name = "TabControl1"
        Me.TabControl1.SelectedIndex = 0
        Me.TabControl1.Size = New System.Drawing.Size(612, 352)
        Me.TabControl1.TabIndex = 0
        '
        'TabPage1
        '
        Me.TabPage1.Controls.Add(Me.GroupBox3)
        Me.TabPage1.Controls.Add(Me.GroupBox1)
        Me.TabPage1.Controls.Add(Me.optTiled)
        Me.TabPage1.Controls.Add(Me.optSingle)
        Me.TabPage1.Controls.Add(Me.lblApInput1)
        Me.TabPage1.Location = New System.Drawing.Point(4, 22)
        Me.TabPage1.Name = "TabPage1"
        Me.TabPage1.Size = New System.Drawing.Size(604, 326)
        Me.TabPage1.TabIndex = 0
        Me.TabPage1.Text = "Required Surface"
        '
        'GroupBox3
        '
        Me.GroupBox3.Controls.Add(Me.lblApInput3)
        Me.GroupBox3.Controls.Add(Me.cboApInput3)
        Me.GroupBox3.Location = New System.Drawing.Point(84, 80)
        Me.GroupBox3.Name = "GroupBox3"
        Me.GroupBox3.Size = New System.Drawing.Size(316, 44)
        Me.GroupBox3.TabIndex = 62
        Me.GroupBox3.TabStop = False
        '
        'lblApInput3
        '
        Me.lblApInput3.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblApInput3.Location = New System.Drawing.Point(20, 16)
        Me.lblApInput3.Name = "lblApInput3"
        Me.lblApInput3.Size = New System.Drawing.Size(96, 16)
        Me.lblApInput3.TabIndex = 50
        Me.lblApInput3.Text = "DTM Tiles Layer"
        '
        'cboApInput3
        '
        Me.cboApInput3.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboApInput3.Location = New System.Drawing.Point(136, 12)
        Me.cboApInput3.Name = "cboApInput3"
        Me.cboApInput3.Size = New System.Drawing.Size(160, 21)
        Me.cboApInput3.TabIndex = 49
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.Label1)
        Me.GroupBox1.Controls.Add(Me.lblApInput2)
        Me.GroupBox1.Controls.Add(Me.cboApInput2)
        Me.GroupBox1.Controls.Add(Me.cboApInput1)
        Me.GroupBox1.Controls.Add(Me.optDEM)
        Me.GroupBox1.Controls.Add(Me.optTIN)
        Me.GroupBox1.Location = New System.Drawing.Point(84, 12)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(316, 68)
        Me.GroupBox1.TabIndex = 61
        Me.GroupBox1.TabStop = False
        '
        'Label1
        '
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.Location = New System.Drawing.Point(16, 20)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(96, 16)
        Me.Label1.TabIndex = 58
        Me.Label1.Text = "Terrain Type"
        '
        'lblApInput2
        '
        Me.lblApInput2.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblApInput2.Location = New System.Drawing.Point(16, 44)
        Me.lblApInput2.Name = "lblApInput2"
        Me.lblApInput2.Size = New System.Drawing.Size(96, 16)
        Me.lblApInput2.TabIndex = 57
        Me.lblApInput2.Text = "Select Terrain"
        '
        'cboApInput2
        '
        Me.cboApInput2.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboApInput2.Location = New System.Drawing.Point(136, 40)
        Me.cboApInput2.Name = "cboApInput2"
        Me.cboApInput2.Size = New System.Drawing.Size(160, 21)
        Me.cboApInput2.TabIndex = 56
        '
        'cboApInput1
        '
        Me.cboApInput1.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboApInput1.Location = New System.Drawing.Point(136, 40)
        Me.cboApInput1.Name = "cboApInput1"
        Me.cboApInput1.Size = New System.Drawing.Size(160, 21)
        Me.cboApInput1.TabIndex = 55
        '
        'optDEM
        '
        Me.optDEM.Location = New System.Drawing.Point(232, 16)
        Me.optDEM.Name = "optDEM"
        Me.optDEM.Size = New System.Drawing.Size(68, 20)
        Me.optDEM.TabIndex = 54
        Me.optDEM.Text = "GRID"
        '
        'optTIN
        '
        Me.optTIN.Checked = True
        Me.optTIN.Location = New System.Drawing.Point(136, 16)
        Me.optTIN.Name = "optTIN"
        Me.optTIN.Size = New System.Drawing.Size(68, 20)
        Me.optTIN.TabIndex = 53
        Me.optTIN.TabStop = True
        Me.optTIN.Text = "TIN"
        '
        'optTiled
        '
        Me.optTiled.Location = New System.Drawing.Point(12, 92)
        Me.optTiled.Name = "optTiled"
        Me.optTiled.Size = New System.Drawing.Size(68, 20)
        Me.optTiled.TabIndex = 60
        Me.optTiled.Text = "Multiple"
        '
        'optSingle
        '
        Me.optSingle.Checked = True
        Me.optSingle.Location = New System.Drawing.Point(12, 36)
        Me.optSingle.Name = "optSingle"
        Me.optSingle.Size = New System.Drawing.Size(68, 20)
        Me.optSingle.TabIndex = 59
        Me.optSingle.TabStop = True
        Me.optSingle.Text = "Single"
        '
        'lblApInput1
        '
        Me.lblApInput1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblApInput1.Location = New System.Drawing.Point(348, 232)
        Me.lblApInput1.Name = "lblApInput1"
        Me.lblApInput1.Size = New System.Drawing.Size(96, 16)
        Me.lblApInput1.TabIndex = 46
        Me.lblApInput1.Text = "Levees"
        Me.lblApInput1.Visible = False
        '
        'TabPage2
        '
        Me.TabPage2.Controls.Add(Me.lblApInput5)
        Me.TabPage2.Controls.Add(Me.cboApInput5)
        Me.TabPage2.Controls.Add(Me.lblApInput6)
        Me.TabPage2.Controls.Add(Me.cboApInput6)
        Me.TabPage2.Controls.Add(Me.lblApInput4)
        Me.TabPage2.Controls.Add(Me.cboApInput4)
        Me.TabPage2.Location = New System.Drawing.Point(4, 22)
        Me.TabPage2.Name = "TabPage2"
        Me.TabPage2.Size = New System.Drawing.Size(604, 326)
        Me.TabPage2.TabIndex = 1
        Me.TabPage2.Text = "Required Layers"
        '
        'lblApInput5
        '
        Me.lblApInput5.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblApInput5.Location = New System.Drawing.Point(12, 44)
        Me.lblApInput5.Name = "lblApInput5"
        Me.lblApInput5.Size = New System.Drawing.Size(112, 16)
        Me.lblApInput5.TabIndex = 56
        Me.lblApInput5.Text = "XS Cut Lines"
        '
        'cboApInput5
        '
        Me.cboApInput5.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboApInput5.Location = New System.Drawing.Point(128, 40)
        Me.cboApInput5.Name = "cboApInput5"
        Me.cboApInput5.Size = New System.Drawing.Size(160, 21)
        Me.cboApInput5.TabIndex = 55
        '
        'lblApInput6
        '
        Me.lblApInput6.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblApInput6.Location = New System.Drawing.Point(12, 72)
        Me.lblApInput6.Name = "lblApInput6"
        Me.lblApInput6.Size = New System.Drawing.Size(112, 16)
        Me.lblApInput6.TabIndex = 54
        Me.lblApInput6.Text = "XS Cut Lines Profiles"
        '
        'cboApInput6
        '
        Me.cboApInput6.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboApInput6.Location = New System.Drawing.Point(128, 68)
        Me.cboApInput6.Name = "cboApInput6"
        Me.cboApInput6.Size = New System.Drawing.Size(160, 21)
        Me.cboApInput6.TabIndex = 53
        '
        'lblApInput4
        '
        Me.lblApInput4.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblApInput4.Location = New System.Drawing.Point(12, 16)
        Me.lblApInput4.Name = "lblApInput4"
        Me.lblApInput4.Size = New System.Drawing.Size(112, 16)
        Me.lblApInput4.TabIndex = 52
        Me.lblApInput4.Text = "Stream Centerline"
        '
        'cboApInput4
        '
        Me.cboApInput4.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboApInput4.Location = New System.Drawing.Point(128, 12)
        Me.cboApInput4.Name = "cboApInput4"
        Me.cboApInput4.Size = New System.Drawing.Size(160, 21)
        Me.cboApInput4.TabIndex = 51
        '
        'TabPage3
        '
        Me.TabPage3.Controls.Add(Me.cboApInput32)
        Me.TabPage3.Controls.Add(Me.Label2)
        Me.TabPage3.Controls.Add(Me.lblApInput25)
        Me.TabPage3.Controls.Add(Me.lblApInput24)
        Me.TabPage3.Controls.Add(Me.cboApInput25)
        Me.TabPage3.Controls.Add(Me.cboApInput23)
        Me.TabPage3.Controls.Add(Me.lblApInput22)
        Me.TabPage3.Controls.Add(Me.lblApInput23)
        Me.TabPage3.Controls.Add(Me.cboApInput24)
        Me.TabPage3.Controls.Add(Me.cboApInput22)
        Me.TabPage3.Controls.Add(Me.cboApInput21)
        Me.TabPage3.Controls.Add(Me.lblApInput20)
        Me.TabPage3.Controls.Add(Me.lblApInput21)
        Me.TabPage3.Controls.Add(Me.lblApInput19)
        Me.TabPage3.Controls.Add(Me.cboApInput20)
        Me.TabPage3.Controls.Add(Me.cboApInput18)
        Me.TabPage3.Controls.Add(Me.lblApInput18)
        Me.TabPage3.Controls.Add(Me.cboApInput19)
        Me.TabPage3.Controls.Add(Me.lblApInput17)
        Me.TabPage3.Controls.Add(Me.cboApInput17)
        Me.TabPage3.Controls.Add(Me.lblApInput16)
        Me.TabPage3.Controls.Add(Me.lblApInput15)
        Me.TabPage3.Controls.Add(Me.cboApInput16)
        Me.TabPage3.Controls.Add(Me.cboApInput14)
        Me.TabPage3.Controls.Add(Me.lblApInput13)
        Me.TabPage3.Controls.Add(Me.lblApInput14)
        Me.TabPage3.Controls.Add(Me.cboApInput15)
        Me.TabPage3.Controls.Add(Me.lblApInput12)
        Me.TabPage3.Controls.Add(Me.cboApInput13)
        Me.TabPage3.Controls.Add(Me.cboApInput11)
        Me.TabPage3.Controls.Add(Me.lblApInput10)
        Me.TabPage3.Controls.Add(Me.lblApInput11)
        Me.TabPage3.Controls.Add(Me.cboApInput12)
        Me.TabPage3.Controls.Add(Me.lblApInput9)
        Me.TabPage3.Controls.Add(Me.cboApInput10)
        Me.TabPage3.Controls.Add(Me.cboApInput8)
        Me.TabPage3.Controls.Add(Me.lblApInput8)
        Me.TabPage3.Controls.Add(Me.cboApInput9)
        Me.TabPage3.Controls.Add(Me.lblApInput7)
        Me.TabPage3.Controls.Add(Me.cboApInput7)
        Me.TabPage3.Location = New System.Drawing.Point(4, 22)
        Me.TabPage3.Name = "TabPage3"
        Me.TabPage3.Size = New System.Drawing.Size(604, 326)
        Me.TabPage3.TabIndex = 2
        Me.TabPage3.Text = "Optional Layers"
        '
        'cboApInput32
        '
        Me.cboApInput32.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboApInput32.Location = New System.Drawing.Point(436, 153)
        Me.cboApInput32.Name = "cboApInput32"
        Me.cboApInput32.Size = New System.Drawing.Size(160, 21)
        Me.cboApInput32.TabIndex = 99
        '
        'Label2
        '
        Me.Label2.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label2.Location = New System.Drawing.Point(300, 157)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(112, 15)
        Me.Label2.TabIndex = 98
        Me.Label2.Text = "Bank Points"
        '
        'lblApInput25
        '
        Me.lblApInput25.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblApInput25.Location = New System.Drawing.Point(300, 268)
        Me.lblApInput25.Name = "lblApInput25"
        Me.lblApInput25.Size = New System.Drawing.Size(136, 16)
        Me.lblApInput25.TabIndex = 97
        Me.lblApInput25.Text = "SA Connections Profiles"
        '
        'lblApInput24
        '
        Me.lblApInput24.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblApInput24.Location = New System.Drawing.Point(300, 240)
        Me.lblApInput24.Name = "lblApInput24"
        Me.lblApInput24.Size = New System.Drawing.Size(136, 16)
        Me.lblApInput24.TabIndex = 96
        Me.lblApInput24.Text = "Lateral Structures Profiles"
        '
        'cboApInput25
        '
        Me.cboApInput25.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboApInput25.Location = New System.Drawing.Point(436, 264)
        Me.cboApInput25.Name = "cboApInput25"
        Me.cboApInput25.Size = New System.Drawing.Size(160, 21)
        Me.cboApInput25.TabIndex = 95
        '
        'cboApInput23
        '
        Me.cboApInput23.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboApInput23.Location = New System.Drawing.Point(436, 208)
        Me.cboApInput23.Name = "cboApInput23"
        Me.cboApInput23.Size = New System.Drawing.Size(160, 21)
        Me.cboApInput23.TabIndex = 94
        '
        'lblApInput22
        '
        Me.lblApInput22.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblApInput22.Location = New System.Drawing.Point(300, 184)
        Me.lblApInput22.Name = "lblApInput22"
        Me.lblApInput22.Size = New System.Drawing.Size(136, 16)
        Me.lblApInput22.TabIndex = 93
        Me.lblApInput22.Text = "Bridges/Culverts Profiles"
        '
        'lblApInput23
        '
        Me.lblApInput23.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblApInput23.Location = New System.Drawing.Point(300, 212)
        Me.lblApInput23.Name = "lblApInput23"
        Me.lblApInput23.Size = New System.Drawing.Size(132, 16)
        Me.lblApInput23.TabIndex = 92
        Me.lblApInput23.Text = "Inline Structures Profiles"
        '
        'cboApInput24
        '
        Me.cboApInput24.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboApInput24.Location = New System.Drawing.Point(436, 236)
        Me.cboApInput24.Name = "cboApInput24"
        Me.cboApInput24.Size = New System.Drawing.Size(160, 21)
        Me.cboApInput24.TabIndex = 91
        '
        'cboApInput22
        '
        Me.cboApInput22.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboApInput22.Location = New System.Drawing.Point(436, 180)
        Me.cboApInput22.Name = "cboApInput22"
        Me.cboApInput22.Size = New System.Drawing.Size(160, 21)
        Me.cboApInput22.TabIndex = 89
        '
        'cboApInput21
        '
        Me.cboApInput21.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboApInput21.Location = New System.Drawing.Point(436, 124)
        Me.cboApInput21.Name = "cboApInput21"
        Me.cboApInput21.Size = New System.Drawing.Size(160, 21)
        Me.cboApInput21.TabIndex = 88
        '
        'lblApInput20
        '
        Me.lblApInput20.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblApInput20.Location = New System.Drawing.Point(300, 100)
        Me.lblApInput20.Name = "lblApInput20"
        Me.lblApInput20.Size = New System.Drawing.Size(112, 16)
        Me.lblApInput20.TabIndex = 87
        Me.lblApInput20.Text = "Levees Profiles"
        '
        'lblApInput21
        '
        Me.lblApInput21.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblApInput21.Location = New System.Drawing.Point(300, 128)
        Me.lblApInput21.Name = "lblApInput21"
        Me.lblApInput21.Size = New System.Drawing.Size(112, 16)
        Me.lblApInput21.TabIndex = 86
        Me.lblApInput21.Text = "Levee Points"
        '
        'lblApInput19
        '
        Me.lblApInput19.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblApInput19.Location = New System.Drawing.Point(300, 72)
        Me.lblApInput19.Name = "lblApInput19"
        Me.lblApInput19.Size = New System.Drawing.Size(112, 16)
        Me.lblApInput19.TabIndex = 84
        Me.lblApInput19.Text = "Storage Points"
        '
        'cboApInput20
        '
        Me.cboApInput20.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboApInput20.Location = New System.Drawing.Point(436, 96)
        Me.cboApInput20.Name = "cboApInput20"
        Me.cboApInput20.Size = New System.Drawing.Size(160, 21)
        Me.cboApInput20.TabIndex = 83
        '
        'cboApInput18
        '
        Me.cboApInput18.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboApInput18.Location = New System.Drawing.Point(436, 40)
        Me.cboApInput18.Name = "cboApInput18"
        Me.cboApInput18.Size = New System.Drawing.Size(160, 21)
        Me.cboApInput18.TabIndex = 82
        '
        'lblApInput18
        '
        Me.lblApInput18.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblApInput18.Location = New System.Drawing.Point(300, 44)
        Me.lblApInput18.Name = "lblApInput18"
        Me.lblApInput18.Size = New System.Drawing.Size(116, 20)
        Me.lblApInput18.TabIndex = 81
        Me.lblApInput18.Text = "Storage Areas"
        '
        'cboApInput19
        '
        Me.cboApInput19.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboApInput19.Location = New System.Drawing.Point(436, 68)
        Me.cboApInput19.Name = "cboApInput19"
        Me.cboApInput19.Size = New System.Drawing.Size(160, 21)
        Me.cboApInput19.TabIndex = 80
        '
        'lblApInput17
        '
        Me.lblApInput17.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblApInput17.Location = New System.Drawing.Point(300, 16)
        Me.lblApInput17.Name = "lblApInput17"
        Me.lblApInput17.Size = New System.Drawing.Size(112, 16)
        Me.lblApInput17.TabIndex = 79
        Me.lblApInput17.Text = "Stream Profiles"
        '
        'cboApInput17
        '
        Me.cboApInput17.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboApInput17.Location = New System.Drawing.Point(436, 12)
        Me.cboApInput17.Name = "cboApInput17"
        Me.cboApInput17.Size = New System.Drawing.Size(160, 21)
        Me.cboApInput17.TabIndex = 78
        '
        'lblApInput16
        '
        Me.lblApInput16.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblApInput16.Location = New System.Drawing.Point(12, 268)
        Me.lblApInput16.Name = "lblApInput16"
        Me.lblApInput16.Size = New System.Drawing.Size(112, 16)
        Me.lblApInput16.TabIndex = 77
        Me.lblApInput16.Text = "SA Connections"
        '
        'lblApInput15
        '
        Me.lblApInput15.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblApInput15.Location = New System.Drawing.Point(12, 240)
        Me.lblApInput15.Name = "lblApInput15"
        Me.lblApInput15.Size = New System.Drawing.Size(112, 16)
        Me.lblApInput15.TabIndex = 76
        Me.lblApInput15.Text = "Lateral Structures"
        '
        'cboApInput16
        '
        Me.cboApInput16.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboApInput16.Location = New System.Drawing.Point(132, 264)
        Me.cboApInput16.Name = "cboApInput16"
        Me.cboApInput16.Size = New System.Drawing.Size(160, 21)
        Me.cboApInput16.TabIndex = 75
        '
        'cboApInput14
        '
        Me.cboApInput14.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboApInput14.Location = New System.Drawing.Point(132, 208)
        Me.cboApInput14.Name = "cboApInput14"
        Me.cboApInput14.Size = New System.Drawing.Size(160, 21)
        Me.cboApInput14.TabIndex = 74
        '
        'lblApInput13
        '
        Me.lblApInput13.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblApInput13.Location = New System.Drawing.Point(12, 184)
        Me.lblApInput13.Name = "lblApInput13"
        Me.lblApInput13.Size = New System.Drawing.Size(112, 16)
        Me.lblApInput13.TabIndex = 73
        Me.lblApInput13.Text = "Bridges/Culverts"
        '
        'lblApInput14
        '
        Me.lblApInput14.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblApInput14.Location = New System.Drawing.Point(12, 212)
        Me.lblApInput14.Name = "lblApInput14"
        Me.lblApInput14.Size = New System.Drawing.Size(112, 16)
        Me.lblApInput14.TabIndex = 72
        Me.lblApInput14.Text = "Inline Structures"
        '
        'cboApInput15
        '
        Me.cboApInput15.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboApInput15.Location = New System.Drawing.Point(132, 236)
        Me.cboApInput15.Name = "cboApInput15"
        Me.cboApInput15.Size = New System.Drawing.Size(160, 21)
        Me.cboApInput15.TabIndex = 71
        '
        'lblApInput12
        '
        Me.lblApInput12.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblApInput12.Location = New System.Drawing.Point(12, 156)
        Me.lblApInput12.Name = "lblApInput12"
        Me.lblApInput12.Size = New System.Drawing.Size(112, 16)
        Me.lblApInput12.TabIndex = 70
        Me.lblApInput12.Text = "Blocked Obstructions"
        '
        'cboApInput13
        '
        Me.cboApInput13.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboApInput13.Location = New System.Drawing.Point(132, 180)
        Me.cboApInput13.Name = "cboApInput13"
        Me.cboApInput13.Size = New System.Drawing.Size(160, 21)
        Me.cboApInput13.TabIndex = 69
        '
        'cboApInput11
        '
        Me.cboApInput11.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboApInput11.Location = New System.Drawing.Point(132, 124)
        Me.cboApInput11.Name = "cboApInput11"
        Me.cboApInput11.Size = New System.Drawing.Size(160, 21)
        Me.cboApInput11.TabIndex = 68
        '
        'lblApInput10
        '
        Me.lblApInput10.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblApInput10.Location = New System.Drawing.Point(12, 100)
        Me.lblApInput10.Name = "lblApInput10"
        Me.lblApInput10.Size = New System.Drawing.Size(112, 16)
        Me.lblApInput10.TabIndex = 67
        Me.lblApInput10.Text = "Levee Alignment"
        '
        'lblApInput11
        '
        Me.lblApInput11.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblApInput11.Location = New System.Drawing.Point(12, 128)
        Me.lblApInput11.Name = "lblApInput11"
        Me.lblApInput11.Size = New System.Drawing.Size(112, 16)
        Me.lblApInput11.TabIndex = 66
        Me.lblApInput11.Text = "Ineffective Flow Areas"
        '
        'cboApInput12
        '
        Me.cboApInput12.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboApInput12.Location = New System.Drawing.Point(132, 152)
        Me.cboApInput12.Name = "cboApInput12"
        Me.cboApInput12.Size = New System.Drawing.Size(160, 21)
        Me.cboApInput12.TabIndex = 65
        '
        'lblApInput9
        '
        Me.lblApInput9.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblApInput9.Location = New System.Drawing.Point(12, 72)
        Me.lblApInput9.Name = "lblApInput9"
        Me.lblApInput9.Size = New System.Drawing.Size(112, 16)
        Me.lblApInput9.TabIndex = 64
        Me.lblApInput9.Text = "Land Use"
        '
        'cboApInput10
        '
        Me.cboApInput10.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboApInput10.Location = New System.Drawing.Point(132, 96)
        Me.cboApInput10.Name = "cboApInput10"
        Me.cboApInput10.Size = New System.Drawing.Size(160, 21)
        Me.cboApInput10.TabIndex = 63
        '
        'cboApInput8
        '
        Me.cboApInput8.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboApInput8.Location = New System.Drawing.Point(132, 40)
        Me.cboApInput8.Name = "cboApInput8"
        Me.cboApInput8.Size = New System.Drawing.Size(160, 21)
        Me.cboApInput8.TabIndex = 62
        '
        'lblApInput8
        '
        Me.lblApInput8.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblApInput8.Location = New System.Drawing.Point(12, 44)
        Me.lblApInput8.Name = "lblApInput8"
        Me.lblApInput8.Size = New System.Drawing.Size(116, 20)
        Me.lblApInput8.TabIndex = 61
        Me.lblApInput8.Text = "Flow Path"
        '
        'cboApInput9
        '
        Me.cboApInput9.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboApInput9.Location = New System.Drawing.Point(132, 68)
        Me.cboApInput9.Name = "cboApInput9"
        Me.cboApInput9.Size = New System.Drawing.Size(160, 21)
        Me.cboApInput9.TabIndex = 59
        '
        'lblApInput7
        '
        Me.lblApInput7.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblApInput7.Location = New System.Drawing.Point(12, 16)
        Me.lblApInput7.Name = "lblApInput7"
        Me.lblApInput7.Size = New System.Drawing.Size(112, 16)
        Me.lblApInput7.TabIndex = 58
        Me.lblApInput7.Text = "Bank Lines"
        '
        'cboApInput7
        '
        Me.cboApInput7.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboApInput7.Location = New System.Drawing.Point(132, 12)
        Me.cboApInput7.Name = "cboApInput7"
        Me.cboApInput7.Size = New System.Drawing.Size(160, 21)
        Me.cboApInput7.TabIndex = 57
        '
        'TabPage4
        '
        Me.TabPage4.Controls.Add(Me.lblApInput31)
        Me.TabPage4.Controls.Add(Me.cboApInput30)
        Me.TabPage4.Controls.Add(Me.lblApInput29)
        Me.TabPage4.Controls.Add(Me.lblApInput30)
        Me.TabPage4.Controls.Add(Me.cboApInput31)
        Me.TabPage4.Controls.Add(Me.lblApInput28)
        Me.TabPage4.Controls.Add(Me.cboApInput29)
        Me.TabPage4.Controls.Add(Me.cboApInput27)
        Me.TabPage4.Controls.Add(Me.lblApInput27)
        Me.TabPage4.Controls.Add(Me.cboApInput28)
        Me.TabPage4.Controls.Add(Me.lblApInput26)
        Me.TabPage4.Controls.Add(Me.cboApInput26)
        Me.TabPage4.Location = New System.Drawing.Point(4, 22)
        Me.TabPage4.Name = "TabPage4"
        Me.TabPage4.Size = New System.Drawing.Size(604, 326)
        Me.TabPage4.TabIndex = 3
        Me.TabPage4.Text = "Optional Tables"
        '
        'lblApInput31
        '
        Me.lblApInput31.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblApInput31.Location = New System.Drawing.Point(12, 156)
        Me.lblApInput31.Name = "lblApInput31"
        Me.lblApInput31.Size = New System.Drawing.Size(112, 16)
        Me.lblApInput31.TabIndex = 82
        Me.lblApInput31.Text = "Nodes Table"
        '
        'cboApInput30
        '
        Me.cboApInput30.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboApInput30.Location = New System.Drawing.Point(132, 124)
        Me.cboApInput30.Name = "cboApInput30"
        Me.cboApInput30.Size = New System.Drawing.Size(160, 21)
        Me.cboApInput30.TabIndex = 81
        '
        'lblApInput29
        '
        Me.lblApInput29.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblApInput29.Location = New System.Drawing.Point(12, 100)
        Me.lblApInput29.Name = "lblApInput29"
        Me.lblApInput29.Size = New System.Drawing.Size(112, 16)
        Me.lblApInput29.TabIndex = 80
        Me.lblApInput29.Text = "Blocked Obstructions"
        '
        'lblApInput30
        '
        Me.lblApInput30.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblApInput30.Location = New System.Drawing.Point(12, 128)
        Me.lblApInput30.Name = "lblApInput30"
        Me.lblApInput30.Size = New System.Drawing.Size(112, 16)
        Me.lblApInput30.TabIndex = 79
        Me.lblApInput30.Text = "Elevation Volume"
        '
        'cboApInput31
        '
        Me.cboApInput31.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboApInput31.Location = New System.Drawing.Point(132, 152)
        Me.cboApInput31.Name = "cboApInput31"
        Me.cboApInput31.Size = New System.Drawing.Size(160, 21)
        Me.cboApInput31.TabIndex = 78
        '
        'lblApInput28
        '
        Me.lblApInput28.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblApInput28.Location = New System.Drawing.Point(12, 72)
        Me.lblApInput28.Name = "lblApInput28"
        Me.lblApInput28.Size = New System.Drawing.Size(112, 16)
        Me.lblApInput28.TabIndex = 77
        Me.lblApInput28.Text = "Ineffective Positions"
        '
        'cboApInput29
        '
        Me.cboApInput29.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboApInput29.Location = New System.Drawing.Point(132, 96)
        Me.cboApInput29.Name = "cboApInput29"
        Me.cboApInput29.Size = New System.Drawing.Size(160, 21)
        Me.cboApInput29.TabIndex = 76
        '
        'cboApInput27
        '
        Me.cboApInput27.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboApInput27.Location = New System.Drawing.Point(132, 40)
        Me.cboApInput27.Name = "cboApInput27"
        Me.cboApInput27.Size = New System.Drawing.Size(160, 21)
        Me.cboApInput27.TabIndex = 75
        '
        'lblApInput27
        '
        Me.lblApInput27.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblApInput27.Location = New System.Drawing.Point(12, 44)
        Me.lblApInput27.Name = "lblApInput27"
        Me.lblApInput27.Size = New System.Drawing.Size(116, 20)
        Me.lblApInput27.TabIndex = 74
        Me.lblApInput27.Text = "Levee Positions"
        '
        'cboApInput28
        '
        Me.cboApInput28.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboApInput28.Location = New System.Drawing.Point(132, 68)
        Me.cboApInput28.Name = "cboApInput28"
        Me.cboApInput28.Size = New System.Drawing.Size(160, 21)
        Me.cboApInput28.TabIndex = 73
        '
        'lblApInput26
        '
        Me.lblApInput26.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblApInput26.Location = New System.Drawing.Point(12, 16)
        Me.lblApInput26.Name = "lblApInput26"
        Me.lblApInput26.Size = New System.Drawing.Size(112, 16)
        Me.lblApInput26.TabIndex = 72
        Me.lblApInput26.Text = "Manning"
        '
        'cboApInput26
        '
        Me.cboApInput26.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboApInput26.Location = New System.Drawing.Point(132, 12)
        Me.cboApInput26.Name = "cboApInput26"
        Me.cboApInput26.Size = New System.Drawing.Size(160, 21)
        Me.cboApInput26.TabIndex = 71
        '
        'chkSymbology
        '
        Me.chkSymbology.Location = New System.Drawing.Point(12, 376)
        Me.chkSymbology.Name = "chkSymbology"
        Me.chkSymbology.Size = New System.Drawing.Size(192, 20)
        Me.chkSymbology.TabIndex = 1
        Me.chkSymbology.Text = "Apply TelnoVik Symbology"
        '
        'GroupBox4
        '
        Me.GroupBox4.Controls.Add(Me.cmdCancel)
        Me.GroupBox4.Controls.Add(Me.cmdHelp)
        Me.GroupBox4.Controls.Add(Me.cmdOK)
        Me.GroupBox4.Location = New System.Drawing.Point(352, 360)
        Me.GroupBox4.Name = "GroupBox4"
        Me.GroupBox4.Size = New System.Drawing.Size(268, 48)
        Me.GroupBox4.TabIndex = 50
        Me.GroupBox4.TabStop = False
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
        'frmPreProLayerSetup
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.ClientSize = New System.Drawing.Size(625, 414)
        Me.Controls.Add(Me.chkSymbology)
        Me.Controls.Add(Me.TabControl1)
        Me.Controls.Add(Me.GroupBox4)
        Me.Name = "frmPreProLayerSetup"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Layer Setup for GARNEMEX-RAS PreProcessing"
        Me.TabControl1.ResumeLayout(False)
        Me.TabPage1.ResumeLayout(False)
        Me.GroupBox3.ResumeLayout(False)
        Me.GroupBox1.ResumeLayout(False)
        Me.TabPage2.ResumeLayout(False)
        Me.TabPage3.ResumeLayout(False)
        Me.TabPage4.ResumeLayout(False)
        Me.GroupBox4.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents cboApInput32 As System.Windows.Forms.ComboBox
    Friend WithEvents Label2 As System.Windows.Forms.Label

End Class
