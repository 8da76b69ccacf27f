<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmRenderRaster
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
    Friend WithEvents cmdCancel As System.Windows.Forms.Button
    Friend WithEvents cmdHelp As System.Windows.Forms.Button
    Friend WithEvents cmdOK As System.Windows.Forms.Button
    Friend WithEvents btnRemove As System.Windows.Forms.Button
    Friend WithEvents btnAdd As System.Windows.Forms.Button
    Friend WithEvents lstGrids As System.Windows.Forms.ListBox
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents OpenFileDialog1 As System.Windows.Forms.OpenFileDialog
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents radExistingSymbology As System.Windows.Forms.RadioButton
    Friend WithEvents radNewSymbology As System.Windows.Forms.RadioButton
    Friend WithEvents txtNumClasses As System.Windows.Forms.TextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents cboGrids As System.Windows.Forms.ComboBox
    Friend WithEvents Label2 As System.Windows.Forms.Label

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.cmdCancel = New System.Windows.Forms.Button()
        Me.cmdHelp = New System.Windows.Forms.Button()
        Me.cmdOK = New System.Windows.Forms.Button()
        Me.btnRemove = New System.Windows.Forms.Button()
        Me.btnAdd = New System.Windows.Forms.Button()
        Me.lstGrids = New System.Windows.Forms.ListBox()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.OpenFileDialog1 = New System.Windows.Forms.OpenFileDialog()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.txtNumClasses = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.radNewSymbology = New System.Windows.Forms.RadioButton()
        Me.radExistingSymbology = New System.Windows.Forms.RadioButton()
        Me.cboGrids = New System.Windows.Forms.ComboBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.GroupBox1.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.SuspendLayout()
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.cmdCancel)
        Me.GroupBox1.Controls.Add(Me.cmdHelp)
        Me.GroupBox1.Controls.Add(Me.cmdOK)
        Me.GroupBox1.Location = New System.Drawing.Point(12, 322)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(268, 47)
        Me.GroupBox1.TabIndex = 85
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
        'btnRemove
        '
        Me.btnRemove.Location = New System.Drawing.Point(380, 166)
        Me.btnRemove.Name = "btnRemove"
        Me.btnRemove.Size = New System.Drawing.Size(60, 23)
        Me.btnRemove.TabIndex = 84
        Me.btnRemove.Text = "Remove"
        '
        'btnAdd
        '
        Me.btnAdd.Location = New System.Drawing.Point(377, 139)
        Me.btnAdd.Name = "btnAdd"
        Me.btnAdd.Size = New System.Drawing.Size(60, 23)
        Me.btnAdd.TabIndex = 83
        Me.btnAdd.Text = "Add"
        '
        'lstGrids
        '
        Me.lstGrids.Location = New System.Drawing.Point(12, 66)
        Me.lstGrids.Name = "lstGrids"
        Me.lstGrids.SelectionMode = System.Windows.Forms.SelectionMode.MultiExtended
        Me.lstGrids.Size = New System.Drawing.Size(265, 160)
        Me.lstGrids.TabIndex = 82
        '
        'Label9
        '
        Me.Label9.Location = New System.Drawing.Point(12, 45)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(268, 17)
        Me.Label9.TabIndex = 81
        Me.Label9.Text = "Select rasters to apply symbology of source raster"
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.txtNumClasses)
        Me.GroupBox2.Controls.Add(Me.Label1)
        Me.GroupBox2.Controls.Add(Me.radNewSymbology)
        Me.GroupBox2.Controls.Add(Me.radExistingSymbology)
        Me.GroupBox2.Location = New System.Drawing.Point(12, 232)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(260, 84)
        Me.GroupBox2.TabIndex = 88
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Apply Symbology"
        '
        'txtNumClasses
        '
        Me.txtNumClasses.Location = New System.Drawing.Point(196, 52)
        Me.txtNumClasses.Name = "txtNumClasses"
        Me.txtNumClasses.Size = New System.Drawing.Size(24, 20)
        Me.txtNumClasses.TabIndex = 89
        Me.txtNumClasses.Text = "5"
        Me.txtNumClasses.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(88, 56)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(104, 16)
        Me.Label1.TabIndex = 88
        Me.Label1.Text = "Number of Classes"
        '
        'radNewSymbology
        '
        Me.radNewSymbology.Location = New System.Drawing.Point(12, 52)
        Me.radNewSymbology.Name = "radNewSymbology"
        Me.radNewSymbology.Size = New System.Drawing.Size(68, 24)
        Me.radNewSymbology.TabIndex = 2
        Me.radNewSymbology.Text = "New"
        '
        'radExistingSymbology
        '
        Me.radExistingSymbology.Checked = True
        Me.radExistingSymbology.Location = New System.Drawing.Point(12, 20)
        Me.radExistingSymbology.Name = "radExistingSymbology"
        Me.radExistingSymbology.Size = New System.Drawing.Size(68, 24)
        Me.radExistingSymbology.TabIndex = 1
        Me.radExistingSymbology.TabStop = True
        Me.radExistingSymbology.Text = "Existing"
        '
        'cboGrids
        '
        Me.cboGrids.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboGrids.Location = New System.Drawing.Point(105, 17)
        Me.cboGrids.Name = "cboGrids"
        Me.cboGrids.Size = New System.Drawing.Size(172, 21)
        Me.cboGrids.TabIndex = 89
        '
        'Label2
        '
        Me.Label2.Location = New System.Drawing.Point(12, 21)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(88, 15)
        Me.Label2.TabIndex = 90
        Me.Label2.Text = "Source Raster"
        '
        'frmRenderRaster
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(289, 375)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.cboGrids)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.btnRemove)
        Me.Controls.Add(Me.btnAdd)
        Me.Controls.Add(Me.lstGrids)
        Me.Controls.Add(Me.Label9)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmRenderRaster"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Symbolize Rasters"
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
End Class
