<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmAllLeveeTools
    Inherits frmLeveeProfile

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.cboApInput4 = New System.Windows.Forms.ComboBox()
        Me.lblApOutput1 = New System.Windows.Forms.Label()
        Me.lblApOutput2 = New System.Windows.Forms.Label()
        Me.txtApOutput2 = New System.Windows.Forms.TextBox()
        Me.SuspendLayout()
        '
        'lblApInput3
        '
        Me.lblApInput3.Text = "XS Cut Lines"
        '
        'lblApInput4
        '
        Me.lblApInput4.Location = New System.Drawing.Point(14, 193)
        Me.lblApInput4.Text = "Terrain"
        '
        'cboApInput4
        '
        Me.cboApInput4.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboApInput4.Location = New System.Drawing.Point(144, 189)
        Me.cboApInput4.Name = "cboApInput4"
        Me.cboApInput4.Size = New System.Drawing.Size(192, 24)
        '
        'lblApOutput1
        '
        Me.lblApOutput1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblApOutput1.Location = New System.Drawing.Point(14, 225)
        Me.lblApOutput1.Name = "lblApOutput1"
        Me.lblApOutput1.Size = New System.Drawing.Size(125, 18)
        Me.lblApOutput1.Text = "Levees Profiles"
        '
        'txtApOutput1
        '
        Me.txtApOutput1.Location = New System.Drawing.Point(144, 221)
        '
        'lblApOutput2
        '
        Me.lblApOutput2.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblApOutput2.Location = New System.Drawing.Point(14, 257)
        Me.lblApOutput2.Name = "lblApOutput2"
        Me.lblApOutput2.Size = New System.Drawing.Size(125, 18)
        Me.lblApOutput2.Text = "Levee Positions"
        '
        'txtApOutput2
        '
        Me.txtApOutput2.Location = New System.Drawing.Point(144, 253)
        Me.txtApOutput2.Name = "txtApOutput2"
        Me.txtApOutput2.Size = New System.Drawing.Size(192, 22)
        '
        'GroupBox1
        '
        Me.GroupBox1.Location = New System.Drawing.Point(14, 285)
        '
        'frmAllLeveeTools
        '
        Me.ClientSize = New System.Drawing.Size(350, 354)
        Me.Controls.Add(Me.cboApInput4)
        Me.Controls.Add(Me.lblApOutput1)
        Me.Controls.Add(Me.lblApOutput2)
        Me.Controls.Add(Me.txtApOutput2)
        Me.Name = "frmAllLeveeTools"
        Me.Text = "All Levees Tools"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents cboApInput4 As System.Windows.Forms.ComboBox
    Friend WithEvents lblApOutput1 As System.Windows.Forms.Label
    Friend WithEvents lblApOutput2 As System.Windows.Forms.Label
    Friend WithEvents txtApOutput2 As System.Windows.Forms.TextBox
End Class
