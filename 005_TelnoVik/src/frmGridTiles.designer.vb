<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmGridTiles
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
    Friend WithEvents lblApInput2 As System.Windows.Forms.Label
    Friend WithEvents cboLocTiles As System.Windows.Forms.ComboBox
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents cmdCancel As System.Windows.Forms.Button
    Friend WithEvents cmdHelp As System.Windows.Forms.Button
    Friend WithEvents cmdOK As System.Windows.Forms.Button
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents btnGrid As System.Windows.Forms.Button
    Friend WithEvents txtLocation As System.Windows.Forms.TextBox
    Friend WithEvents OpenFileDialog1 As System.Windows.Forms.OpenFileDialog
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents cboTerrain As System.Windows.Forms.ComboBox
    Friend WithEvents txtDirName As System.Windows.Forms.TextBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents chkAddTiles2Map As System.Windows.Forms.CheckBox
    Friend WithEvents radTin As System.Windows.Forms.RadioButton
    Friend WithEvents radGrid As System.Windows.Forms.RadioButton
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents txtCellSize As System.Windows.Forms.TextBox
    Friend WithEvents Label5 As System.Windows.Forms.Label

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmGridTiles))
        Me.lblApInput2 = New System.Windows.Forms.Label()
        Me.cboLocTiles = New System.Windows.Forms.ComboBox()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.cmdCancel = New System.Windows.Forms.Button()
        Me.cmdHelp = New System.Windows.Forms.Button()
        Me.cmdOK = New System.Windows.Forms.Button()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.txtLocation = New System.Windows.Forms.TextBox()
        Me.btnGrid = New System.Windows.Forms.Button()
        Me.OpenFileDialog1 = New System.Windows.Forms.OpenFileDialog()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.Label2 = New System.Windows.Forms.Label()
        Me.cboTerrain = New System.Windows.Forms.ComboBox()
        Me.txtDirName = New System.Windows.Forms.TextBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.chkAddTiles2Map = New System.Windows.Forms.CheckBox()
        Me.radTin = New System.Windows.Forms.RadioButton()
        Me.radGrid = New System.Windows.Forms.RadioButton()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.txtCellSize = New System.Windows.Forms.TextBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.GroupBox1.SuspendLayout()
        Me.SuspendLayout()
        '
        'lblApInput2
        '
        Me.lblApInput2.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblApInput2.Location = New System.Drawing.Point(10, 37)
        Me.lblApInput2.Name = "lblApInput2"
        Me.lblApInput2.Size = New System.Drawing.Size(84, 17)
        Me.lblApInput2.TabIndex = 79
        Me.lblApInput2.Text = "Tile Polygons"
        '
        'cboLocTiles
        '
        Me.cboLocTiles.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboLocTiles.Location = New System.Drawing.Point(112, 37)
        Me.cboLocTiles.Name = "cboLocTiles"
        Me.cboLocTiles.Size = New System.Drawing.Size(175, 21)
        Me.cboLocTiles.TabIndex = 78
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.cmdCancel)
        Me.GroupBox1.Controls.Add(Me.cmdHelp)
        Me.GroupBox1.Controls.Add(Me.cmdOK)
        Me.GroupBox1.Location = New System.Drawing.Point(15, 173)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(268, 48)
        Me.GroupBox1.TabIndex = 80
        Me.GroupBox1.TabStop = False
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
        'Label1
        '
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.Location = New System.Drawing.Point(10, 93)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(97, 16)
        Me.Label1.TabIndex = 81
        Me.Label1.Text = "Output Path"
        '
        'txtLocation
        '
        Me.txtLocation.Location = New System.Drawing.Point(112, 93)
        Me.txtLocation.Name = "txtLocation"
        Me.txtLocation.Size = New System.Drawing.Size(146, 20)
        Me.txtLocation.TabIndex = 82
        '
        'btnGrid
        '
        Me.btnGrid.Image = CType(resources.GetObject("btnGrid.Image"), System.Drawing.Image)
        Me.btnGrid.Location = New System.Drawing.Point(267, 94)
        Me.btnGrid.Name = "btnGrid"
        Me.btnGrid.Size = New System.Drawing.Size(20, 20)
        Me.btnGrid.TabIndex = 84
        '
        'Label2
        '
        Me.Label2.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label2.Location = New System.Drawing.Point(10, 10)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(84, 16)
        Me.Label2.TabIndex = 88
        Me.Label2.Text = "Terrain"
        '
        'cboTerrain
        '
        Me.cboTerrain.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboTerrain.Location = New System.Drawing.Point(112, 10)
        Me.cboTerrain.Name = "cboTerrain"
        Me.cboTerrain.Size = New System.Drawing.Size(175, 21)
        Me.cboTerrain.TabIndex = 87
        '
        'txtDirName
        '
        Me.txtDirName.Location = New System.Drawing.Point(112, 120)
        Me.txtDirName.Name = "txtDirName"
        Me.txtDirName.Size = New System.Drawing.Size(77, 20)
        Me.txtDirName.TabIndex = 90
        '
        'Label3
        '
        Me.Label3.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label3.Location = New System.Drawing.Point(10, 120)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(97, 17)
        Me.Label3.TabIndex = 89
        Me.Label3.Text = "Output Directory"
        '
        'chkAddTiles2Map
        '
        Me.chkAddTiles2Map.AutoSize = True
        Me.chkAddTiles2Map.Location = New System.Drawing.Point(12, 150)
        Me.chkAddTiles2Map.Name = "chkAddTiles2Map"
        Me.chkAddTiles2Map.Size = New System.Drawing.Size(101, 17)
        Me.chkAddTiles2Map.TabIndex = 91
        Me.chkAddTiles2Map.Text = "Add tiles to map"
        Me.chkAddTiles2Map.UseVisualStyleBackColor = True
        '
        'radTin
        '
        Me.radTin.AutoSize = True
        Me.radTin.Checked = True
        Me.radTin.Location = New System.Drawing.Point(112, 66)
        Me.radTin.Name = "radTin"
        Me.radTin.Size = New System.Drawing.Size(40, 17)
        Me.radTin.TabIndex = 92
        Me.radTin.TabStop = True
        Me.radTin.Text = "Tin"
        Me.radTin.UseVisualStyleBackColor = True
        '
        'radGrid
        '
        Me.radGrid.AutoSize = True
        Me.radGrid.Location = New System.Drawing.Point(152, 66)
        Me.radGrid.Name = "radGrid"
        Me.radGrid.Size = New System.Drawing.Size(44, 17)
        Me.radGrid.TabIndex = 93
        Me.radGrid.Text = "Grid"
        Me.radGrid.UseVisualStyleBackColor = True
        '
        'Label4
        '
        Me.Label4.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label4.Location = New System.Drawing.Point(10, 66)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(84, 16)
        Me.Label4.TabIndex = 94
        Me.Label4.Text = "Output Type"
        '
        'txtCellSize
        '
        Me.txtCellSize.Location = New System.Drawing.Point(258, 66)
        Me.txtCellSize.Name = "txtCellSize"
        Me.txtCellSize.Size = New System.Drawing.Size(29, 20)
        Me.txtCellSize.TabIndex = 95
        '
        'Label5
        '
        Me.Label5.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label5.Location = New System.Drawing.Point(201, 68)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(52, 16)
        Me.Label5.TabIndex = 96
        Me.Label5.Text = "Cell Size"
        '
        'frmGridTiles
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(300, 234)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.txtCellSize)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.radGrid)
        Me.Controls.Add(Me.radTin)
        Me.Controls.Add(Me.chkAddTiles2Map)
        Me.Controls.Add(Me.txtDirName)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.cboTerrain)
        Me.Controls.Add(Me.btnGrid)
        Me.Controls.Add(Me.txtLocation)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.lblApInput2)
        Me.Controls.Add(Me.cboLocTiles)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmGridTiles"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Extract Tiles"
        Me.GroupBox1.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
