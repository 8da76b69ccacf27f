<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmXSUpdateElev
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
    Friend WithEvents lblApInput1 As System.Windows.Forms.Label
    Friend WithEvents cboApInput1 As System.Windows.Forms.ComboBox
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents cmdCancel As System.Windows.Forms.Button
    Friend WithEvents cmdHelp As System.Windows.Forms.Button
    Friend WithEvents cmdOK As System.Windows.Forms.Button

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.lblApInput1 = New System.Windows.Forms.Label
        Me.cboApInput1 = New System.Windows.Forms.ComboBox
        Me.GroupBox1 = New System.Windows.Forms.GroupBox
        Me.cmdCancel = New System.Windows.Forms.Button
        Me.cmdHelp = New System.Windows.Forms.Button
        Me.cmdOK = New System.Windows.Forms.Button
        Me.Label3 = New System.Windows.Forms.Label
        Me.TextBox1 = New System.Windows.Forms.TextBox
        Me.Label1 = New System.Windows.Forms.Label
        Me.cboApInput2 = New System.Windows.Forms.ComboBox
        Me.TextBox2 = New System.Windows.Forms.TextBox
        Me.TextBox3 = New System.Windows.Forms.TextBox
        Me.Label5 = New System.Windows.Forms.Label
        Me.Label6 = New System.Windows.Forms.Label
        Me.Label7 = New System.Windows.Forms.Label
        Me.chkAddSnapField = New System.Windows.Forms.CheckBox
        Me.CheckBox1 = New System.Windows.Forms.CheckBox
        Me.Label2 = New System.Windows.Forms.Label
        Me.txtApOutput1 = New System.Windows.Forms.TextBox
        Me.GroupBox2 = New System.Windows.Forms.GroupBox
        Me.radBanks = New System.Windows.Forms.RadioButton
        Me.radBathymetry = New System.Windows.Forms.RadioButton
        Me.GroupBox4 = New System.Windows.Forms.GroupBox
        Me.Label12 = New System.Windows.Forms.Label
        Me.txtSnapTol = New System.Windows.Forms.TextBox
        Me.Label11 = New System.Windows.Forms.Label
        Me.Label9 = New System.Windows.Forms.Label
        Me.cboInterpolation = New System.Windows.Forms.ComboBox
        Me.cboApInput6 = New System.Windows.Forms.ComboBox
        Me.radBankPoints = New System.Windows.Forms.RadioButton
        Me.radBankLine = New System.Windows.Forms.RadioButton
        Me.cboApInput5 = New System.Windows.Forms.ComboBox
        Me.GroupBox3 = New System.Windows.Forms.GroupBox
        Me.cboApInput4 = New System.Windows.Forms.ComboBox
        Me.Label8 = New System.Windows.Forms.Label
        Me.cboApInput3 = New System.Windows.Forms.ComboBox
        Me.Label4 = New System.Windows.Forms.Label
        Me.Label10 = New System.Windows.Forms.Label
        Me.cboElevationField = New System.Windows.Forms.ComboBox
        Me.chkDrawGraphics = New System.Windows.Forms.CheckBox
        Me.lblApInput7 = New System.Windows.Forms.Label
        Me.cboApInput7 = New System.Windows.Forms.ComboBox
        Me.GroupBox1.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.GroupBox4.SuspendLayout()
        Me.GroupBox3.SuspendLayout()
        Me.SuspendLayout()
        '
        'lblApInput1
        '
        Me.lblApInput1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblApInput1.Location = New System.Drawing.Point(8, 42)
        Me.lblApInput1.Name = "lblApInput1"
        Me.lblApInput1.Size = New System.Drawing.Size(117, 16)
        Me.lblApInput1.TabIndex = 19
        Me.lblApInput1.Text = "XS Cutlines Profiles"
        '
        'cboApInput1
        '
        Me.cboApInput1.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboApInput1.Location = New System.Drawing.Point(131, 38)
        Me.cboApInput1.Name = "cboApInput1"
        Me.cboApInput1.Size = New System.Drawing.Size(245, 21)
        Me.cboApInput1.TabIndex = 18
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.cmdCancel)
        Me.GroupBox1.Controls.Add(Me.cmdHelp)
        Me.GroupBox1.Controls.Add(Me.cmdOK)
        Me.GroupBox1.Location = New System.Drawing.Point(66, 466)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(268, 48)
        Me.GroupBox1.TabIndex = 28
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
        'Label3
        '
        Me.Label3.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label3.Location = New System.Drawing.Point(435, 111)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(118, 16)
        Me.Label3.TabIndex = 34
        Me.Label3.Text = "Snapping Tolerance"
        '
        'TextBox1
        '
        Me.TextBox1.Location = New System.Drawing.Point(559, 111)
        Me.TextBox1.Name = "TextBox1"
        Me.TextBox1.Size = New System.Drawing.Size(43, 20)
        Me.TextBox1.TabIndex = 33
        '
        'Label1
        '
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.Location = New System.Drawing.Point(8, 71)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(113, 17)
        Me.Label1.TabIndex = 30
        Me.Label1.Text = "Bathymetry Points"
        '
        'cboApInput2
        '
        Me.cboApInput2.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboApInput2.Location = New System.Drawing.Point(131, 67)
        Me.cboApInput2.Name = "cboApInput2"
        Me.cboApInput2.Size = New System.Drawing.Size(245, 21)
        Me.cboApInput2.TabIndex = 29
        '
        'TextBox2
        '
        Me.TextBox2.Location = New System.Drawing.Point(618, 111)
        Me.TextBox2.Name = "TextBox2"
        Me.TextBox2.Size = New System.Drawing.Size(43, 20)
        Me.TextBox2.TabIndex = 35
        '
        'TextBox3
        '
        Me.TextBox3.Location = New System.Drawing.Point(677, 111)
        Me.TextBox3.Name = "TextBox3"
        Me.TextBox3.Size = New System.Drawing.Size(43, 20)
        Me.TextBox3.TabIndex = 36
        '
        'Label5
        '
        Me.Label5.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label5.Location = New System.Drawing.Point(556, 87)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(34, 21)
        Me.Label5.TabIndex = 37
        Me.Label5.Text = "Left"
        '
        'Label6
        '
        Me.Label6.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label6.Location = New System.Drawing.Point(615, 87)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(46, 21)
        Me.Label6.TabIndex = 38
        Me.Label6.Text = "Channel"
        '
        'Label7
        '
        Me.Label7.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label7.Location = New System.Drawing.Point(686, 87)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(34, 21)
        Me.Label7.TabIndex = 39
        Me.Label7.Text = "Right"
        '
        'chkAddSnapField
        '
        Me.chkAddSnapField.AutoSize = True
        Me.chkAddSnapField.Location = New System.Drawing.Point(440, 137)
        Me.chkAddSnapField.Name = "chkAddSnapField"
        Me.chkAddSnapField.Size = New System.Drawing.Size(191, 17)
        Me.chkAddSnapField.TabIndex = 40
        Me.chkAddSnapField.Text = "Add snap field to point source layer"
        Me.chkAddSnapField.UseVisualStyleBackColor = True
        '
        'CheckBox1
        '
        Me.CheckBox1.AutoSize = True
        Me.CheckBox1.Location = New System.Drawing.Point(440, 163)
        Me.CheckBox1.Name = "CheckBox1"
        Me.CheckBox1.Size = New System.Drawing.Size(134, 17)
        Me.CheckBox1.TabIndex = 41
        Me.CheckBox1.Text = "Create snap point layer"
        Me.CheckBox1.UseVisualStyleBackColor = True
        '
        'Label2
        '
        Me.Label2.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label2.Location = New System.Drawing.Point(8, 414)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(136, 16)
        Me.Label2.TabIndex = 42
        Me.Label2.Text = "Updated XS Profiles"
        '
        'txtApOutput1
        '
        Me.txtApOutput1.Location = New System.Drawing.Point(131, 410)
        Me.txtApOutput1.Name = "txtApOutput1"
        Me.txtApOutput1.Size = New System.Drawing.Size(245, 20)
        Me.txtApOutput1.TabIndex = 43
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.radBanks)
        Me.GroupBox2.Controls.Add(Me.radBathymetry)
        Me.GroupBox2.Controls.Add(Me.GroupBox4)
        Me.GroupBox2.Controls.Add(Me.GroupBox3)
        Me.GroupBox2.Location = New System.Drawing.Point(11, 131)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(365, 269)
        Me.GroupBox2.TabIndex = 44
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Select interpolation limits"
        '
        'radBanks
        '
        Me.radBanks.AutoSize = True
        Me.radBanks.Checked = True
        Me.radBanks.Location = New System.Drawing.Point(7, 17)
        Me.radBanks.Name = "radBanks"
        Me.radBanks.Size = New System.Drawing.Size(88, 17)
        Me.radBanks.TabIndex = 3
        Me.radBanks.TabStop = True
        Me.radBanks.Text = "Bank Extents"
        Me.radBanks.UseVisualStyleBackColor = True
        '
        'radBathymetry
        '
        Me.radBathymetry.AutoSize = True
        Me.radBathymetry.Location = New System.Drawing.Point(8, 165)
        Me.radBathymetry.Name = "radBathymetry"
        Me.radBathymetry.Size = New System.Drawing.Size(115, 17)
        Me.radBathymetry.TabIndex = 2
        Me.radBathymetry.Text = "Bathymetry Extents"
        Me.radBathymetry.UseVisualStyleBackColor = True
        '
        'GroupBox4
        '
        Me.GroupBox4.Controls.Add(Me.Label12)
        Me.GroupBox4.Controls.Add(Me.txtSnapTol)
        Me.GroupBox4.Controls.Add(Me.Label11)
        Me.GroupBox4.Controls.Add(Me.Label9)
        Me.GroupBox4.Controls.Add(Me.cboInterpolation)
        Me.GroupBox4.Controls.Add(Me.cboApInput6)
        Me.GroupBox4.Controls.Add(Me.radBankPoints)
        Me.GroupBox4.Controls.Add(Me.radBankLine)
        Me.GroupBox4.Controls.Add(Me.cboApInput5)
        Me.GroupBox4.Location = New System.Drawing.Point(8, 33)
        Me.GroupBox4.Name = "GroupBox4"
        Me.GroupBox4.Size = New System.Drawing.Size(348, 126)
        Me.GroupBox4.TabIndex = 1
        Me.GroupBox4.TabStop = False
        '
        'Label12
        '
        Me.Label12.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label12.Location = New System.Drawing.Point(226, 98)
        Me.Label12.Name = "Label12"
        Me.Label12.Size = New System.Drawing.Size(69, 18)
        Me.Label12.TabIndex = 57
        Me.Label12.Text = "(maps units)"
        '
        'txtSnapTol
        '
        Me.txtSnapTol.Location = New System.Drawing.Point(135, 97)
        Me.txtSnapTol.Name = "txtSnapTol"
        Me.txtSnapTol.Size = New System.Drawing.Size(88, 20)
        Me.txtSnapTol.TabIndex = 56
        Me.txtSnapTol.Text = "100"
        '
        'Label11
        '
        Me.Label11.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label11.Location = New System.Drawing.Point(12, 100)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(117, 16)
        Me.Label11.TabIndex = 55
        Me.Label11.Text = "XS Tolerance"
        '
        'Label9
        '
        Me.Label9.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label9.Location = New System.Drawing.Point(11, 22)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(113, 17)
        Me.Label9.TabIndex = 54
        Me.Label9.Text = "Interpolation Area"
        '
        'cboInterpolation
        '
        Me.cboInterpolation.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboInterpolation.Location = New System.Drawing.Point(135, 18)
        Me.cboInterpolation.Name = "cboInterpolation"
        Me.cboInterpolation.Size = New System.Drawing.Size(201, 21)
        Me.cboInterpolation.TabIndex = 53
        '
        'cboApInput6
        '
        Me.cboApInput6.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboApInput6.Location = New System.Drawing.Point(135, 70)
        Me.cboApInput6.Name = "cboApInput6"
        Me.cboApInput6.Size = New System.Drawing.Size(201, 21)
        Me.cboApInput6.TabIndex = 52
        '
        'radBankPoints
        '
        Me.radBankPoints.AutoSize = True
        Me.radBankPoints.Location = New System.Drawing.Point(11, 72)
        Me.radBankPoints.Name = "radBankPoints"
        Me.radBankPoints.Size = New System.Drawing.Size(82, 17)
        Me.radBankPoints.TabIndex = 51
        Me.radBankPoints.Text = "Bank Points"
        Me.radBankPoints.UseVisualStyleBackColor = True
        '
        'radBankLine
        '
        Me.radBankLine.AutoSize = True
        Me.radBankLine.Checked = True
        Me.radBankLine.Location = New System.Drawing.Point(11, 47)
        Me.radBankLine.Name = "radBankLine"
        Me.radBankLine.Size = New System.Drawing.Size(78, 17)
        Me.radBankLine.TabIndex = 50
        Me.radBankLine.TabStop = True
        Me.radBankLine.Text = "Bank Lines"
        Me.radBankLine.UseVisualStyleBackColor = True
        '
        'cboApInput5
        '
        Me.cboApInput5.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboApInput5.Location = New System.Drawing.Point(135, 44)
        Me.cboApInput5.Name = "cboApInput5"
        Me.cboApInput5.Size = New System.Drawing.Size(201, 21)
        Me.cboApInput5.TabIndex = 49
        '
        'GroupBox3
        '
        Me.GroupBox3.Controls.Add(Me.cboApInput4)
        Me.GroupBox3.Controls.Add(Me.Label8)
        Me.GroupBox3.Controls.Add(Me.cboApInput3)
        Me.GroupBox3.Controls.Add(Me.Label4)
        Me.GroupBox3.Location = New System.Drawing.Point(8, 186)
        Me.GroupBox3.Name = "GroupBox3"
        Me.GroupBox3.Size = New System.Drawing.Size(348, 77)
        Me.GroupBox3.TabIndex = 0
        Me.GroupBox3.TabStop = False
        '
        'cboApInput4
        '
        Me.cboApInput4.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboApInput4.Location = New System.Drawing.Point(135, 46)
        Me.cboApInput4.Name = "cboApInput4"
        Me.cboApInput4.Size = New System.Drawing.Size(202, 21)
        Me.cboApInput4.TabIndex = 32
        '
        'Label8
        '
        Me.Label8.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label8.Location = New System.Drawing.Point(11, 49)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(139, 16)
        Me.Label8.TabIndex = 31
        Me.Label8.Text = "XS Extents"
        '
        'cboApInput3
        '
        Me.cboApInput3.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboApInput3.Location = New System.Drawing.Point(135, 19)
        Me.cboApInput3.Name = "cboApInput3"
        Me.cboApInput3.Size = New System.Drawing.Size(202, 21)
        Me.cboApInput3.TabIndex = 30
        '
        'Label4
        '
        Me.Label4.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label4.Location = New System.Drawing.Point(11, 22)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(118, 18)
        Me.Label4.TabIndex = 20
        Me.Label4.Text = "Bathymetry Extents"
        '
        'Label10
        '
        Me.Label10.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label10.Location = New System.Drawing.Point(8, 99)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(113, 17)
        Me.Label10.TabIndex = 46
        Me.Label10.Text = "Elevation Field"
        '
        'cboElevationField
        '
        Me.cboElevationField.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboElevationField.Location = New System.Drawing.Point(131, 95)
        Me.cboElevationField.Name = "cboElevationField"
        Me.cboElevationField.Size = New System.Drawing.Size(245, 21)
        Me.cboElevationField.TabIndex = 45
        '
        'chkDrawGraphics
        '
        Me.chkDrawGraphics.AutoSize = True
        Me.chkDrawGraphics.Checked = True
        Me.chkDrawGraphics.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkDrawGraphics.Location = New System.Drawing.Point(11, 443)
        Me.chkDrawGraphics.Name = "chkDrawGraphics"
        Me.chkDrawGraphics.Size = New System.Drawing.Size(94, 17)
        Me.chkDrawGraphics.TabIndex = 47
        Me.chkDrawGraphics.Text = "Draw graphics"
        Me.chkDrawGraphics.UseVisualStyleBackColor = True
        '
        'lblApInput7
        '
        Me.lblApInput7.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblApInput7.Location = New System.Drawing.Point(8, 14)
        Me.lblApInput7.Name = "lblApInput7"
        Me.lblApInput7.Size = New System.Drawing.Size(117, 16)
        Me.lblApInput7.TabIndex = 49
        Me.lblApInput7.Text = "XS Cutlines"
        '
        'cboApInput7
        '
        Me.cboApInput7.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboApInput7.Location = New System.Drawing.Point(131, 10)
        Me.cboApInput7.Name = "cboApInput7"
        Me.cboApInput7.Size = New System.Drawing.Size(245, 21)
        Me.cboApInput7.TabIndex = 48
        '
        'frmXSUpdateElev
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScroll = False
        Me.ClientSize = New System.Drawing.Size(389, 527)
        Me.Controls.Add(Me.lblApInput7)
        Me.Controls.Add(Me.cboApInput7)
        Me.Controls.Add(Me.chkDrawGraphics)
        Me.Controls.Add(Me.Label10)
        Me.Controls.Add(Me.cboElevationField)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.txtApOutput1)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.CheckBox1)
        Me.Controls.Add(Me.chkAddSnapField)
        Me.Controls.Add(Me.Label7)
        Me.Controls.Add(Me.Label6)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.TextBox3)
        Me.Controls.Add(Me.TextBox2)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.TextBox1)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.cboApInput2)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.lblApInput1)
        Me.Controls.Add(Me.cboApInput1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Name = "frmXSUpdateElev"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Update XS Profiles"
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        Me.GroupBox4.ResumeLayout(False)
        Me.GroupBox4.PerformLayout()
        Me.GroupBox3.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents TextBox1 As System.Windows.Forms.TextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents cboApInput2 As System.Windows.Forms.ComboBox
    Friend WithEvents TextBox2 As System.Windows.Forms.TextBox
    Friend WithEvents TextBox3 As System.Windows.Forms.TextBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents chkAddSnapField As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBox1 As System.Windows.Forms.CheckBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents txtApOutput1 As System.Windows.Forms.TextBox
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents GroupBox3 As System.Windows.Forms.GroupBox
    Friend WithEvents cboApInput3 As System.Windows.Forms.ComboBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents GroupBox4 As System.Windows.Forms.GroupBox
    Friend WithEvents cboApInput4 As System.Windows.Forms.ComboBox
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents radBanks As System.Windows.Forms.RadioButton
    Friend WithEvents radBathymetry As System.Windows.Forms.RadioButton
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents cboInterpolation As System.Windows.Forms.ComboBox
    Friend WithEvents cboApInput6 As System.Windows.Forms.ComboBox
    Friend WithEvents radBankPoints As System.Windows.Forms.RadioButton
    Friend WithEvents radBankLine As System.Windows.Forms.RadioButton
    Friend WithEvents Label12 As System.Windows.Forms.Label
    Friend WithEvents txtSnapTol As System.Windows.Forms.TextBox
    Friend WithEvents Label11 As System.Windows.Forms.Label
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents cboElevationField As System.Windows.Forms.ComboBox
    Friend WithEvents chkDrawGraphics As System.Windows.Forms.CheckBox
    Friend WithEvents lblApInput7 As System.Windows.Forms.Label
    Friend WithEvents cboApInput7 As System.Windows.Forms.ComboBox
    Friend WithEvents cboApInput5 As System.Windows.Forms.ComboBox
End Class
