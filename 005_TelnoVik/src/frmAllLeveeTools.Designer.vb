<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmAllLeveeTools
    Inherits ESRI.APWR.ApFramework.ApForm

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

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.lblApInput1 = New System.Windows.Forms.Label()
        Me.cboApInput1 = New System.Windows.Forms.ComboBox()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.optYes = New System.Windows.Forms.RadioButton()
        Me.optNo = New System.Windows.Forms.RadioButton()
        Me.lblApInput2 = New System.Windows.Forms.Label()
        Me.cboApInput2 = New System.Windows.Forms.ComboBox()
        Me.lblApInput3 = New System.Windows.Forms.Label()
        Me.cboApInput3 = New System.Windows.Forms.ComboBox()
        Me.lblApInput4 = New System.Windows.Forms.Label()
        Me.cboApInput4 = New System.Windows.Forms.ComboBox()
        Me.lblApOutput1 = New System.Windows.Forms.Label()
        Me.txtApOutput1 = New System.Windows.Forms.TextBox()
        Me.lblApOutput2 = New System.Windows.Forms.Label()
        Me.txtApOutput2 = New System.Windows.Forms.TextBox()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.cmdOK = New System.Windows.Forms.Button()
        Me.cmdHelp = New System.Windows.Forms.Button()
        Me.cmdCancel = New System.Windows.Forms.Button()
        Me.GroupBox2.SuspendLayout()
        Me.GroupBox1.SuspendLayout()
        Me.SuspendLayout()
        '
        'lblApInput1
        '
        Me.lblApInput1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblApInput1.Location = New System.Drawing.Point(14, 18)
        Me.lblApInput1.Name = "lblApInput1"
        Me.lblApInput1.Size = New System.Drawing.Size(125, 18)
        Me.lblApInput1.Text = "Levees"
        '
        'cboApInput1
        '
        Me.cboApInput1.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboApInput1.Location = New System.Drawing.Point(144, 14)
        Me.cboApInput1.Name = "cboApInput1"
        Me.cboApInput1.Size = New System.Drawing.Size(192, 24)
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.optYes)
        Me.GroupBox2.Controls.Add(Me.optNo)
        Me.GroupBox2.Location = New System.Drawing.Point(14, 42)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(322, 78)
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Select Levee Points Option"
        '
        'optYes
        '
        Me.optYes.Location = New System.Drawing.Point(14, 23)
        Me.optYes.Name = "optYes"
        Me.optYes.Size = New System.Drawing.Size(284, 23)
        Me.optYes.Text = "Use Levee Points"
        '
        'optNo
        '
        Me.optNo.Location = New System.Drawing.Point(14, 51)
        Me.optNo.Name = "optNo"
        Me.optNo.Size = New System.Drawing.Size(284, 23)
        Me.optNo.Text = "Do Not Use Levee Points"
        '
        'lblApInput2
        '
        Me.lblApInput2.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblApInput2.Location = New System.Drawing.Point(14, 129)
        Me.lblApInput2.Name = "lblApInput2"
        Me.lblApInput2.Size = New System.Drawing.Size(125, 18)
        Me.lblApInput2.Text = "Levee Points"
        '
        'cboApInput2
        '
        Me.cboApInput2.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboApInput2.Location = New System.Drawing.Point(144, 125)
        Me.cboApInput2.Name = "cboApInput2"
        Me.cboApInput2.Size = New System.Drawing.Size(192, 24)
        '
        'lblApInput3
        '
        Me.lblApInput3.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblApInput3.Location = New System.Drawing.Point(14, 161)
        Me.lblApInput3.Name = "lblApInput3"
        Me.lblApInput3.Size = New System.Drawing.Size(125, 18)
        Me.lblApInput3.Text = "XS Cut Lines"
        '
        'cboApInput3
        '
        Me.cboApInput3.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboApInput3.Location = New System.Drawing.Point(144, 157)
        Me.cboApInput3.Name = "cboApInput3"
        Me.cboApInput3.Size = New System.Drawing.Size(192, 24)
        '
        'lblApInput4
        '
        Me.lblApInput4.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblApInput4.Location = New System.Drawing.Point(14, 193)
        Me.lblApInput4.Name = "lblApInput4"
        Me.lblApInput4.Size = New System.Drawing.Size(125, 18)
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
        Me.txtApOutput1.Name = "txtApOutput1"
        Me.txtApOutput1.Size = New System.Drawing.Size(192, 22)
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
        Me.GroupBox1.Controls.Add(Me.cmdOK)
        Me.GroupBox1.Controls.Add(Me.cmdHelp)
        Me.GroupBox1.Controls.Add(Me.cmdCancel)
        Me.GroupBox1.Location = New System.Drawing.Point(14, 285)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(322, 55)
        Me.GroupBox1.TabStop = False
        '
        'cmdOK
        '
        Me.cmdOK.Location = New System.Drawing.Point(10, 14)
        Me.cmdOK.Name = "cmdOK"
        Me.cmdOK.Size = New System.Drawing.Size(96, 32)
        Me.cmdOK.Text = "OK"
        '
        'cmdHelp
        '
        Me.cmdHelp.Location = New System.Drawing.Point(113, 14)
        Me.cmdHelp.Name = "cmdHelp"
        Me.cmdHelp.Size = New System.Drawing.Size(96, 32)
        Me.cmdHelp.Text = "Help"
        '
        'cmdCancel
        '
        Me.cmdCancel.Location = New System.Drawing.Point(216, 14)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(96, 32)
        Me.cmdCancel.Text = "Cancel"
        '
        'frmAllLeveeTools
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(6, 15)
        Me.ClientSize = New System.Drawing.Size(350, 354)
        Me.Controls.Add(Me.lblApInput1)
        Me.Controls.Add(Me.cboApInput1)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.lblApInput2)
        Me.Controls.Add(Me.cboApInput2)
        Me.Controls.Add(Me.lblApInput3)
        Me.Controls.Add(Me.cboApInput3)
        Me.Controls.Add(Me.lblApInput4)
        Me.Controls.Add(Me.cboApInput4)
        Me.Controls.Add(Me.lblApOutput1)
        Me.Controls.Add(Me.txtApOutput1)
        Me.Controls.Add(Me.lblApOutput2)
        Me.Controls.Add(Me.txtApOutput2)
        Me.Controls.Add(Me.GroupBox1)
        Me.Name = "frmAllLeveeTools"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "All Levees Tools"
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox1.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lblApInput1 As System.Windows.Forms.Label
    Friend WithEvents cboApInput1 As System.Windows.Forms.ComboBox
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents optYes As System.Windows.Forms.RadioButton
    Friend WithEvents optNo As System.Windows.Forms.RadioButton
    Friend WithEvents lblApInput2 As System.Windows.Forms.Label
    Friend WithEvents cboApInput2 As System.Windows.Forms.ComboBox
    Friend WithEvents lblApInput3 As System.Windows.Forms.Label
    Friend WithEvents cboApInput3 As System.Windows.Forms.ComboBox
    Friend WithEvents lblApInput4 As System.Windows.Forms.Label
    Friend WithEvents cboApInput4 As System.Windows.Forms.ComboBox
    Friend WithEvents lblApOutput1 As System.Windows.Forms.Label
    Friend WithEvents txtApOutput1 As System.Windows.Forms.TextBox
    Friend WithEvents lblApOutput2 As System.Windows.Forms.Label
    Friend WithEvents txtApOutput2 As System.Windows.Forms.TextBox
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents cmdOK As System.Windows.Forms.Button
    Friend WithEvents cmdHelp As System.Windows.Forms.Button
    Friend WithEvents cmdCancel As System.Windows.Forms.Button
End Class
