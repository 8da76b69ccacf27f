<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmXSManning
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

    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents cmdCancel As System.Windows.Forms.Button
    Friend WithEvents cmdHelp As System.Windows.Forms.Button
    Friend WithEvents cmdOK As System.Windows.Forms.Button
    Friend WithEvents txtApOutput1 As System.Windows.Forms.TextBox
    Friend WithEvents cboApInput2 As System.Windows.Forms.ComboBox
    Friend WithEvents lblApInput1 As System.Windows.Forms.Label
    Friend WithEvents cboApInput1 As System.Windows.Forms.ComboBox
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents lblApInput4 As System.Windows.Forms.Label
    Friend WithEvents lblManning As System.Windows.Forms.Label
    Friend WithEvents optLUManTab As System.Windows.Forms.RadioButton
    Friend WithEvents optLandUseField As System.Windows.Forms.RadioButton
    Friend WithEvents lblApInput2 As System.Windows.Forms.Label
    Friend WithEvents cboFields As System.Windows.Forms.ComboBox
    Friend WithEvents lblApInput3 As System.Windows.Forms.Label
    Friend WithEvents cboLanduseField As System.Windows.Forms.ComboBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents cboApInput3 As System.Windows.Forms.ComboBox
    ' NOTE: The following procedure is required by the Windows Form Designer
    ' It can be modified using the Windows Form Designer.  
    ' Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.cmdCancel = New System.Windows.Forms.Button()
        Me.cmdHelp = New System.Windows.Forms.Button()
        Me.cmdOK = New System.Windows.Forms.Button()
        Me.lblApInput4 = New System.Windows.Forms.Label()
        Me.lblManning = New System.Windows.Forms.Label()
        Me.txtApOutput1 = New System.Windows.Forms.TextBox()
        Me.cboApInput2 = New System.Windows.Forms.ComboBox()
        Me.lblApInput1 = New System.Windows.Forms.Label()
        Me.cboApInput1 = New System.Windows.Forms.ComboBox()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.optLUManTab = New System.Windows.Forms.RadioButton()
        Me.optLandUseField = New System.Windows.Forms.RadioButton()
        Me.lblApInput2 = New System.Windows.Forms.Label()
        Me.cboFields = New System.Windows.Forms.ComboBox()
        Me.lblApInput3 = New System.Windows.Forms.Label()
        Me.cboApInput3 = New System.Windows.Forms.ComboBox()
        Me.cboLanduseField = New System.Windows.Forms.ComboBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.GroupBox1.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.SuspendLayout()
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.cmdCancel)
        Me.GroupBox1.Controls.Add(Me.cmdHelp)
        Me.GroupBox1.Controls.Add(Me.cmdOK)
        Me.GroupBox1.Location = New System.Drawing.Point(30, 257)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(268, 48)
        Me.GroupBox1.TabIndex = 35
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
        'lblApInput4
        '
        Me.lblApInput4.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblApInput4.Location = New System.Drawing.Point(12, 235)
        Me.lblApInput4.Name = "lblApInput4"
        Me.lblApInput4.Size = New System.Drawing.Size(104, 16)
        Me.lblApInput4.TabIndex = 34
        Me.lblApInput4.Text = "XS Manning Table"
        '
        'lblManning
        '
        Me.lblManning.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblManning.Location = New System.Drawing.Point(22, 46)
        Me.lblManning.Name = "lblManning"
        Me.lblManning.Size = New System.Drawing.Size(104, 16)
        Me.lblManning.TabIndex = 33
        Me.lblManning.Text = "Manning Field"
        '
        'txtApOutput1
        '
        Me.txtApOutput1.Location = New System.Drawing.Point(120, 231)
        Me.txtApOutput1.Name = "txtApOutput1"
        Me.txtApOutput1.Size = New System.Drawing.Size(197, 20)
        Me.txtApOutput1.TabIndex = 32
        Me.txtApOutput1.Text = "txtApOutput1"
        '
        'cboApInput2
        '
        Me.cboApInput2.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboApInput2.Location = New System.Drawing.Point(133, 126)
        Me.cboApInput2.Name = "cboApInput2"
        Me.cboApInput2.Size = New System.Drawing.Size(160, 21)
        Me.cboApInput2.TabIndex = 31
        '
        'lblApInput1
        '
        Me.lblApInput1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblApInput1.Location = New System.Drawing.Point(12, 12)
        Me.lblApInput1.Name = "lblApInput1"
        Me.lblApInput1.Size = New System.Drawing.Size(96, 16)
        Me.lblApInput1.TabIndex = 30
        Me.lblApInput1.Text = "Land Use"
        '
        'cboApInput1
        '
        Me.cboApInput1.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboApInput1.Location = New System.Drawing.Point(120, 12)
        Me.cboApInput1.Name = "cboApInput1"
        Me.cboApInput1.Size = New System.Drawing.Size(197, 21)
        Me.cboApInput1.TabIndex = 29
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.cboLanduseField)
        Me.GroupBox2.Controls.Add(Me.optLUManTab)
        Me.GroupBox2.Controls.Add(Me.Label1)
        Me.GroupBox2.Controls.Add(Me.optLandUseField)
        Me.GroupBox2.Controls.Add(Me.cboApInput2)
        Me.GroupBox2.Controls.Add(Me.lblManning)
        Me.GroupBox2.Controls.Add(Me.lblApInput2)
        Me.GroupBox2.Controls.Add(Me.cboFields)
        Me.GroupBox2.Location = New System.Drawing.Point(12, 39)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(305, 158)
        Me.GroupBox2.TabIndex = 36
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Select Manning Option"
        '
        'optLUManTab
        '
        Me.optLUManTab.Location = New System.Drawing.Point(6, 70)
        Me.optLUManTab.Name = "optLUManTab"
        Me.optLUManTab.Size = New System.Drawing.Size(236, 20)
        Me.optLUManTab.TabIndex = 35
        Me.optLUManTab.Text = "Table of Manning Values"
        '
        'optLandUseField
        '
        Me.optLandUseField.Location = New System.Drawing.Point(6, 19)
        Me.optLandUseField.Name = "optLandUseField"
        Me.optLandUseField.Size = New System.Drawing.Size(236, 20)
        Me.optLandUseField.TabIndex = 34
        Me.optLandUseField.Text = "Manning Values in Landuse Layer"
        '
        'lblApInput2
        '
        Me.lblApInput2.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblApInput2.Location = New System.Drawing.Point(25, 130)
        Me.lblApInput2.Name = "lblApInput2"
        Me.lblApInput2.Size = New System.Drawing.Size(104, 16)
        Me.lblApInput2.TabIndex = 40
        Me.lblApInput2.Text = "Manning Table"
        '
        'cboFields
        '
        Me.cboFields.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboFields.Location = New System.Drawing.Point(132, 43)
        Me.cboFields.Name = "cboFields"
        Me.cboFields.Size = New System.Drawing.Size(160, 21)
        Me.cboFields.TabIndex = 39
        '
        'lblApInput3
        '
        Me.lblApInput3.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblApInput3.Location = New System.Drawing.Point(12, 207)
        Me.lblApInput3.Name = "lblApInput3"
        Me.lblApInput3.Size = New System.Drawing.Size(96, 16)
        Me.lblApInput3.TabIndex = 42
        Me.lblApInput3.Text = "XS Cutlines"
        '
        'cboApInput3
        '
        Me.cboApInput3.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboApInput3.Location = New System.Drawing.Point(120, 203)
        Me.cboApInput3.Name = "cboApInput3"
        Me.cboApInput3.Size = New System.Drawing.Size(197, 21)
        Me.cboApInput3.TabIndex = 41
        '
        'cboLanduseField
        '
        Me.cboLanduseField.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboLanduseField.Location = New System.Drawing.Point(132, 98)
        Me.cboLanduseField.Name = "cboLanduseField"
        Me.cboLanduseField.Size = New System.Drawing.Size(160, 21)
        Me.cboLanduseField.TabIndex = 44
        '
        'Label1
        '
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.Location = New System.Drawing.Point(24, 102)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(104, 16)
        Me.Label1.TabIndex = 43
        Me.Label1.Text = "Landuse Field"
        '
        'frmXSManning
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.ClientSize = New System.Drawing.Size(328, 311)
        Me.Controls.Add(Me.lblApInput3)
        Me.Controls.Add(Me.cboApInput3)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.lblApInput4)
        Me.Controls.Add(Me.txtApOutput1)
        Me.Controls.Add(Me.lblApInput1)
        Me.Controls.Add(Me.cboApInput1)
        Me.Name = "frmXSManning"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "frmXSManning"
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox2.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
