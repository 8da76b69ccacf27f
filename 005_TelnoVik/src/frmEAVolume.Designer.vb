<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmEAVolume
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

    Private components As System.ComponentModel.IContainer

    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents cmdCancel As System.Windows.Forms.Button
    Friend WithEvents cmdHelp As System.Windows.Forms.Button
    Friend WithEvents cmdOK As System.Windows.Forms.Button
    Friend WithEvents lblApInput2 As System.Windows.Forms.Label
    Friend WithEvents cboApInput2 As System.Windows.Forms.ComboBox
    Friend WithEvents lblApInput1 As System.Windows.Forms.Label
    Friend WithEvents cboApInput1 As System.Windows.Forms.ComboBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents txtApOutput1 As System.Windows.Forms.TextBox
    Friend WithEvents chkUserElev As System.Windows.Forms.CheckBox
    Friend WithEvents txtSliceCount As System.Windows.Forms.TextBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents btnSliceFactor As System.Windows.Forms.Button
    Friend WithEvents sliderSliceFactor As System.Windows.Forms.TrackBar
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label5 As System.Windows.Forms.Label

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.cmdCancel = New System.Windows.Forms.Button()
        Me.cmdHelp = New System.Windows.Forms.Button()
        Me.cmdOK = New System.Windows.Forms.Button()
        Me.lblApInput2 = New System.Windows.Forms.Label()
        Me.cboApInput2 = New System.Windows.Forms.ComboBox()
        Me.lblApInput1 = New System.Windows.Forms.Label()
        Me.cboApInput1 = New System.Windows.Forms.ComboBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.txtSliceCount = New System.Windows.Forms.TextBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.txtApOutput1 = New System.Windows.Forms.TextBox()
        Me.chkUserElev = New System.Windows.Forms.CheckBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.btnSliceFactor = New System.Windows.Forms.Button()
        Me.sliderSliceFactor = New System.Windows.Forms.TrackBar()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.GroupBox1.SuspendLayout()
        CType(Me.sliderSliceFactor, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.cmdCancel)
        Me.GroupBox1.Controls.Add(Me.cmdHelp)
        Me.GroupBox1.Controls.Add(Me.cmdOK)
        Me.GroupBox1.Location = New System.Drawing.Point(27, 172)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(269, 48)
        Me.GroupBox1.TabIndex = 36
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
        Me.lblApInput2.Location = New System.Drawing.Point(12, 39)
        Me.lblApInput2.Name = "lblApInput2"
        Me.lblApInput2.Size = New System.Drawing.Size(88, 16)
        Me.lblApInput2.TabIndex = 34
        Me.lblApInput2.Text = "Terrain"
        '
        'cboApInput2
        '
        Me.cboApInput2.Location = New System.Drawing.Point(156, 36)
        Me.cboApInput2.Name = "cboApInput2"
        Me.cboApInput2.Size = New System.Drawing.Size(156, 21)
        Me.cboApInput2.TabIndex = 32
        Me.cboApInput2.Text = "cboApInput2"
        '
        'lblApInput1
        '
        Me.lblApInput1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblApInput1.Location = New System.Drawing.Point(12, 13)
        Me.lblApInput1.Name = "lblApInput1"
        Me.lblApInput1.Size = New System.Drawing.Size(96, 16)
        Me.lblApInput1.TabIndex = 31
        Me.lblApInput1.Text = "Storage Area"
        '
        'cboApInput1
        '
        Me.cboApInput1.Location = New System.Drawing.Point(156, 10)
        Me.cboApInput1.Name = "cboApInput1"
        Me.cboApInput1.Size = New System.Drawing.Size(156, 21)
        Me.cboApInput1.TabIndex = 30
        Me.cboApInput1.Text = "cboApInput1"
        '
        'Label1
        '
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.Location = New System.Drawing.Point(12, 92)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(120, 15)
        Me.Label1.TabIndex = 38
        Me.Label1.Text = "Number of Slices"
        '
        'txtSliceCount
        '
        Me.txtSliceCount.Location = New System.Drawing.Point(156, 89)
        Me.txtSliceCount.Name = "txtSliceCount"
        Me.txtSliceCount.Size = New System.Drawing.Size(66, 20)
        Me.txtSliceCount.TabIndex = 37
        '
        'Label4
        '
        Me.Label4.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label4.Location = New System.Drawing.Point(12, 65)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(139, 16)
        Me.Label4.TabIndex = 40
        Me.Label4.Text = "Elevation Area Volume "
        '
        'txtApOutput1
        '
        Me.txtApOutput1.Location = New System.Drawing.Point(156, 63)
        Me.txtApOutput1.Name = "txtApOutput1"
        Me.txtApOutput1.Size = New System.Drawing.Size(156, 20)
        Me.txtApOutput1.TabIndex = 39
        Me.txtApOutput1.Text = "txtApOutput1"
        '
        'chkUserElev
        '
        Me.chkUserElev.AutoSize = True
        Me.chkUserElev.Location = New System.Drawing.Point(14, 148)
        Me.chkUserElev.Name = "chkUserElev"
        Me.chkUserElev.Size = New System.Drawing.Size(127, 17)
        Me.chkUserElev.TabIndex = 41
        Me.chkUserElev.Text = "Apply User Elevation "
        Me.chkUserElev.UseVisualStyleBackColor = True
        '
        'Label2
        '
        Me.Label2.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label2.Location = New System.Drawing.Point(12, 120)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(75, 15)
        Me.Label2.TabIndex = 43
        Me.Label2.Text = "Slice Density"
        '
        'btnSliceFactor
        '
        Me.btnSliceFactor.Location = New System.Drawing.Point(280, 109)
        Me.btnSliceFactor.Name = "btnSliceFactor"
        Me.btnSliceFactor.Size = New System.Drawing.Size(32, 31)
        Me.btnSliceFactor.TabIndex = 44
        Me.btnSliceFactor.Text = "?"
        '
        'sliderSliceFactor
        '
        Me.sliderSliceFactor.LargeChange = 1
        Me.sliderSliceFactor.Location = New System.Drawing.Point(147, 114)
        Me.sliderSliceFactor.Maximum = 5
        Me.sliderSliceFactor.Name = "sliderSliceFactor"
        Me.sliderSliceFactor.Size = New System.Drawing.Size(128, 45)
        Me.sliderSliceFactor.TabIndex = 45
        Me.sliderSliceFactor.Value = 2
        '
        'Label3
        '
        Me.Label3.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label3.Location = New System.Drawing.Point(247, 139)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(28, 15)
        Me.Label3.TabIndex = 46
        Me.Label3.Text = "max"
        '
        'Label5
        '
        Me.Label5.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label5.Location = New System.Drawing.Point(153, 139)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(29, 15)
        Me.Label5.TabIndex = 47
        Me.Label5.Text = "min"
        '
        'frmEAVolume
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(324, 229)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.sliderSliceFactor)
        Me.Controls.Add(Me.btnSliceFactor)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.chkUserElev)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.txtApOutput1)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.txtSliceCount)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.lblApInput2)
        Me.Controls.Add(Me.cboApInput2)
        Me.Controls.Add(Me.lblApInput1)
        Me.Controls.Add(Me.cboApInput1)
        Me.Name = "frmEAVolume"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "frmEAVolume"
        Me.GroupBox1.ResumeLayout(False)
        CType(Me.sliderSliceFactor, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
End Class
