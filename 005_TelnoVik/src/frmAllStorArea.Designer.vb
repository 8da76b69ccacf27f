<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmAllStorArea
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
    Friend WithEvents chkUserElev As System.Windows.Forms.CheckBox
    Friend WithEvents sliderSliceFactor As System.Windows.Forms.TrackBar
    Friend WithEvents btnSliceFactor As System.Windows.Forms.Button
    Friend WithEvents Label2 As System.Windows.Forms.Label

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents lblApInput3 As System.Windows.Forms.Label
    Friend WithEvents txtApOutput1 As System.Windows.Forms.TextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents txtSliceCount As System.Windows.Forms.TextBox
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents cmdCancel As System.Windows.Forms.Button
    Friend WithEvents cmdHelp As System.Windows.Forms.Button
    Friend WithEvents cmdOK As System.Windows.Forms.Button
    Friend WithEvents lblApInput2 As System.Windows.Forms.Label
    Friend WithEvents cboApInput2 As System.Windows.Forms.ComboBox
    Friend WithEvents lblApInput1 As System.Windows.Forms.Label
    Friend WithEvents cboApInput1 As System.Windows.Forms.ComboBox
    Friend WithEvents lblApInput4 As System.Windows.Forms.Label
    Friend WithEvents txtApOutput2 As System.Windows.Forms.TextBox

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.lblApInput3 = New System.Windows.Forms.Label()
        Me.txtApOutput1 = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.txtSliceCount = New System.Windows.Forms.TextBox()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.cmdCancel = New System.Windows.Forms.Button()
        Me.cmdHelp = New System.Windows.Forms.Button()
        Me.cmdOK = New System.Windows.Forms.Button()
        Me.lblApInput2 = New System.Windows.Forms.Label()
        Me.cboApInput2 = New System.Windows.Forms.ComboBox()
        Me.lblApInput1 = New System.Windows.Forms.Label()
        Me.cboApInput1 = New System.Windows.Forms.ComboBox()
        Me.lblApInput4 = New System.Windows.Forms.Label()
        Me.txtApOutput2 = New System.Windows.Forms.TextBox()
        Me.chkUserElev = New System.Windows.Forms.CheckBox()
        Me.sliderSliceFactor = New System.Windows.Forms.TrackBar()
        Me.btnSliceFactor = New System.Windows.Forms.Button()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.GroupBox1.SuspendLayout()
        CType(Me.sliderSliceFactor, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'lblApInput3
        '
        Me.lblApInput3.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblApInput3.Location = New System.Drawing.Point(11, 139)
        Me.lblApInput3.Name = "lblApInput3"
        Me.lblApInput3.Size = New System.Drawing.Size(120, 16)
        Me.lblApInput3.TabIndex = 49
        Me.lblApInput3.Text = "Elevation Area Volume "
        '
        'txtApOutput1
        '
        Me.txtApOutput1.Location = New System.Drawing.Point(131, 134)
        Me.txtApOutput1.Name = "txtApOutput1"
        Me.txtApOutput1.Size = New System.Drawing.Size(156, 20)
        Me.txtApOutput1.TabIndex = 48
        Me.txtApOutput1.Text = "txtApOutput1"
        '
        'Label1
        '
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.Location = New System.Drawing.Point(11, 65)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(120, 16)
        Me.Label1.TabIndex = 47
        Me.Label1.Text = "Number of Slices"
        '
        'txtSliceCount
        '
        Me.txtSliceCount.Location = New System.Drawing.Point(131, 61)
        Me.txtSliceCount.Name = "txtSliceCount"
        Me.txtSliceCount.Size = New System.Drawing.Size(156, 20)
        Me.txtSliceCount.TabIndex = 46
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.cmdCancel)
        Me.GroupBox1.Controls.Add(Me.cmdHelp)
        Me.GroupBox1.Controls.Add(Me.cmdOK)
        Me.GroupBox1.Location = New System.Drawing.Point(14, 222)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(268, 48)
        Me.GroupBox1.TabIndex = 45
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
        'lblApInput2
        '
        Me.lblApInput2.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblApInput2.Location = New System.Drawing.Point(11, 39)
        Me.lblApInput2.Name = "lblApInput2"
        Me.lblApInput2.Size = New System.Drawing.Size(88, 16)
        Me.lblApInput2.TabIndex = 44
        Me.lblApInput2.Text = "Terrain"
        '
        'cboApInput2
        '
        Me.cboApInput2.Location = New System.Drawing.Point(131, 35)
        Me.cboApInput2.Name = "cboApInput2"
        Me.cboApInput2.Size = New System.Drawing.Size(156, 21)
        Me.cboApInput2.TabIndex = 43
        Me.cboApInput2.Text = "cboApInput2"
        '
        'lblApInput1
        '
        Me.lblApInput1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblApInput1.Location = New System.Drawing.Point(11, 13)
        Me.lblApInput1.Name = "lblApInput1"
        Me.lblApInput1.Size = New System.Drawing.Size(96, 16)
        Me.lblApInput1.TabIndex = 42
        Me.lblApInput1.Text = "Storage Area"
        '
        'cboApInput1
        '
        Me.cboApInput1.Location = New System.Drawing.Point(131, 9)
        Me.cboApInput1.Name = "cboApInput1"
        Me.cboApInput1.Size = New System.Drawing.Size(156, 21)
        Me.cboApInput1.TabIndex = 41
        Me.cboApInput1.Text = "cboApInput1"
        '
        'lblApInput4
        '
        Me.lblApInput4.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblApInput4.Location = New System.Drawing.Point(12, 168)
        Me.lblApInput4.Name = "lblApInput4"
        Me.lblApInput4.Size = New System.Drawing.Size(120, 16)
        Me.lblApInput4.TabIndex = 51
        Me.lblApInput4.Text = "Storage Area Points"
        '
        'txtApOutput2
        '
        Me.txtApOutput2.Location = New System.Drawing.Point(132, 160)
        Me.txtApOutput2.Name = "txtApOutput2"
        Me.txtApOutput2.Size = New System.Drawing.Size(156, 20)
        Me.txtApOutput2.TabIndex = 50
        Me.txtApOutput2.Text = "TextBox1"
        '
        'chkUserElev
        '
        Me.chkUserElev.AutoSize = True
        Me.chkUserElev.Location = New System.Drawing.Point(14, 199)
        Me.chkUserElev.Name = "chkUserElev"
        Me.chkUserElev.Size = New System.Drawing.Size(98, 17)
        Me.chkUserElev.TabIndex = 52
        Me.chkUserElev.Text = "User Elevation "
        Me.chkUserElev.UseVisualStyleBackColor = True
        '
        'sliderSliceFactor
        '
        Me.sliderSliceFactor.LargeChange = 1
        Me.sliderSliceFactor.Location = New System.Drawing.Point(131, 87)
        Me.sliderSliceFactor.Maximum = 5
        Me.sliderSliceFactor.Name = "sliderSliceFactor"
        Me.sliderSliceFactor.Size = New System.Drawing.Size(119, 45)
        Me.sliderSliceFactor.TabIndex = 55
        Me.sliderSliceFactor.Value = 2
        '
        'btnSliceFactor
        '
        Me.btnSliceFactor.Location = New System.Drawing.Point(256, 87)
        Me.btnSliceFactor.Name = "btnSliceFactor"
        Me.btnSliceFactor.Size = New System.Drawing.Size(32, 31)
        Me.btnSliceFactor.TabIndex = 54
        Me.btnSliceFactor.Text = "?"
        '
        'Label2
        '
        Me.Label2.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label2.Location = New System.Drawing.Point(11, 93)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(75, 15)
        Me.Label2.TabIndex = 53
        Me.Label2.Text = "Slice Density"
        '
        'frmAllStorArea
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(298, 283)
        Me.Controls.Add(Me.sliderSliceFactor)
        Me.Controls.Add(Me.btnSliceFactor)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.chkUserElev)
        Me.Controls.Add(Me.lblApInput4)
        Me.Controls.Add(Me.txtApOutput2)
        Me.Controls.Add(Me.lblApInput3)
        Me.Controls.Add(Me.txtApOutput1)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.txtSliceCount)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.lblApInput2)
        Me.Controls.Add(Me.cboApInput2)
        Me.Controls.Add(Me.lblApInput1)
        Me.Controls.Add(Me.cboApInput1)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmAllStorArea"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "All Storage Area Tools"
        Me.GroupBox1.ResumeLayout(False)
        CType(Me.sliderSliceFactor, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
End Class
