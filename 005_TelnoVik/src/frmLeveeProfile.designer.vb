<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmLeveeProfile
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

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.lblApInput3 = New System.Windows.Forms.Label
        Me.cboApInput3 = New System.Windows.Forms.ComboBox
        Me.lblApInput2 = New System.Windows.Forms.Label
        Me.GroupBox2 = New System.Windows.Forms.GroupBox
        Me.optNo = New System.Windows.Forms.RadioButton
        Me.optYes = New System.Windows.Forms.RadioButton
        Me.GroupBox1 = New System.Windows.Forms.GroupBox
        Me.cmdCancel = New System.Windows.Forms.Button
        Me.cmdHelp = New System.Windows.Forms.Button
        Me.cmdOK = New System.Windows.Forms.Button
        Me.lblApInput4 = New System.Windows.Forms.Label
        Me.txtApOutput1 = New System.Windows.Forms.TextBox
        Me.cboApInput2 = New System.Windows.Forms.ComboBox
        Me.lblApInput1 = New System.Windows.Forms.Label
        Me.cboApInput1 = New System.Windows.Forms.ComboBox
        Me.GroupBox2.SuspendLayout()
        Me.GroupBox1.SuspendLayout()
        Me.SuspendLayout()
        '
        'lblApInput3
        '
        Me.lblApInput3.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblApInput3.Location = New System.Drawing.Point(14, 162)
        Me.lblApInput3.Name = "lblApInput3"
        Me.lblApInput3.Size = New System.Drawing.Size(116, 18)
        Me.lblApInput3.TabIndex = 54
        Me.lblApInput3.Text = "Terrain"
        '
        'cboApInput3
        '
        Me.cboApInput3.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboApInput3.Location = New System.Drawing.Point(144, 157)
        Me.cboApInput3.Name = "cboApInput3"
        Me.cboApInput3.Size = New System.Drawing.Size(192, 24)
        Me.cboApInput3.TabIndex = 53
        '
        'lblApInput2
        '
        Me.lblApInput2.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblApInput2.Location = New System.Drawing.Point(14, 129)
        Me.lblApInput2.Name = "lblApInput2"
        Me.lblApInput2.Size = New System.Drawing.Size(125, 19)
        Me.lblApInput2.TabIndex = 52
        Me.lblApInput2.Text = "Levee Points"
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.optNo)
        Me.GroupBox2.Controls.Add(Me.optYes)
        Me.GroupBox2.Location = New System.Drawing.Point(14, 42)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(322, 78)
        Me.GroupBox2.TabIndex = 50
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Select Levee Points Option"
        '
        'optNo
        '
        Me.optNo.Location = New System.Drawing.Point(14, 51)
        Me.optNo.Name = "optNo"
        Me.optNo.Size = New System.Drawing.Size(284, 23)
        Me.optNo.TabIndex = 35
        Me.optNo.Text = "Do Not Use Levee Points"
        '
        'optYes
        '
        Me.optYes.Location = New System.Drawing.Point(14, 23)
        Me.optYes.Name = "optYes"
        Me.optYes.Size = New System.Drawing.Size(284, 23)
        Me.optYes.TabIndex = 34
        Me.optYes.Text = "Use Levee Points"
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.cmdCancel)
        Me.GroupBox1.Controls.Add(Me.cmdHelp)
        Me.GroupBox1.Controls.Add(Me.cmdOK)
        Me.GroupBox1.Location = New System.Drawing.Point(14, 222)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(322, 55)
        Me.GroupBox1.TabIndex = 49
        Me.GroupBox1.TabStop = False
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
        'lblApInput4
        '
        Me.lblApInput4.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblApInput4.Location = New System.Drawing.Point(14, 194)
        Me.lblApInput4.Name = "lblApInput4"
        Me.lblApInput4.Size = New System.Drawing.Size(125, 18)
        Me.lblApInput4.TabIndex = 48
        Me.lblApInput4.Text = "Levees Profiles"
        '
        'txtApOutput1
        '
        Me.txtApOutput1.Location = New System.Drawing.Point(144, 189)
        Me.txtApOutput1.Name = "txtApOutput1"
        Me.txtApOutput1.Size = New System.Drawing.Size(192, 22)
        Me.txtApOutput1.TabIndex = 46
        Me.txtApOutput1.Text = "txtApOutput1"
        '
        'cboApInput2
        '
        Me.cboApInput2.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboApInput2.Location = New System.Drawing.Point(144, 125)
        Me.cboApInput2.Name = "cboApInput2"
        Me.cboApInput2.Size = New System.Drawing.Size(192, 24)
        Me.cboApInput2.TabIndex = 45
        '
        'lblApInput1
        '
        Me.lblApInput1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblApInput1.Location = New System.Drawing.Point(14, 14)
        Me.lblApInput1.Name = "lblApInput1"
        Me.lblApInput1.Size = New System.Drawing.Size(116, 18)
        Me.lblApInput1.TabIndex = 44
        Me.lblApInput1.Text = "Levees"
        '
        'cboApInput1
        '
        Me.cboApInput1.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboApInput1.Location = New System.Drawing.Point(144, 14)
        Me.cboApInput1.Name = "cboApInput1"
        Me.cboApInput1.Size = New System.Drawing.Size(192, 24)
        Me.cboApInput1.TabIndex = 43
        '
        'frmLeveeProfile
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(6, 15)
        Me.ClientSize = New System.Drawing.Size(350, 291)
        Me.Controls.Add(Me.lblApInput3)
        Me.Controls.Add(Me.cboApInput3)
        Me.Controls.Add(Me.lblApInput2)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.lblApInput4)
        Me.Controls.Add(Me.txtApOutput1)
        Me.Controls.Add(Me.cboApInput2)
        Me.Controls.Add(Me.lblApInput1)
        Me.Controls.Add(Me.cboApInput1)
        Me.Name = "frmLeveeProfile"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "frmLeveeProfile"
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox1.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lblApInput3 As System.Windows.Forms.Label
    Friend WithEvents cboApInput3 As System.Windows.Forms.ComboBox
    Friend WithEvents lblApInput2 As System.Windows.Forms.Label
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents optNo As System.Windows.Forms.RadioButton
    Friend WithEvents optYes As System.Windows.Forms.RadioButton
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents cmdCancel As System.Windows.Forms.Button
    Friend WithEvents cmdHelp As System.Windows.Forms.Button
    Friend WithEvents cmdOK As System.Windows.Forms.Button
    Friend WithEvents lblApInput4 As System.Windows.Forms.Label
    Friend WithEvents txtApOutput1 As System.Windows.Forms.TextBox
    Friend WithEvents cboApInput2 As System.Windows.Forms.ComboBox
    Friend WithEvents lblApInput1 As System.Windows.Forms.Label
    Friend WithEvents cboApInput1 As System.Windows.Forms.ComboBox
End Class
