<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmCreateCross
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

    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents txtInter As System.Windows.Forms.TextBox
    Friend WithEvents txtWidth As System.Windows.Forms.TextBox
    Friend WithEvents GroupBox5 As System.Windows.Forms.GroupBox
    Friend WithEvents cmdCancel As System.Windows.Forms.Button
    Friend WithEvents cmdHelp As System.Windows.Forms.Button
    Friend WithEvents cmdOK As System.Windows.Forms.Button
    Friend WithEvents lblInterval As System.Windows.Forms.Label
    Friend WithEvents lblWidth As System.Windows.Forms.Label
    Friend WithEvents lblApInput1 As System.Windows.Forms.Label
    Friend WithEvents cboApInput1 As System.Windows.Forms.ComboBox
    Friend WithEvents cboApInput2 As System.Windows.Forms.ComboBox
    Friend WithEvents lblApInput2 As System.Windows.Forms.Label
    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.lblApInput1 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.cboApInput1 = New System.Windows.Forms.ComboBox()
        Me.txtInter = New System.Windows.Forms.TextBox()
        Me.txtWidth = New System.Windows.Forms.TextBox()
        Me.GroupBox5 = New System.Windows.Forms.GroupBox()
        Me.cmdCancel = New System.Windows.Forms.Button()
        Me.cmdHelp = New System.Windows.Forms.Button()
        Me.cmdOK = New System.Windows.Forms.Button()
        Me.lblInterval = New System.Windows.Forms.Label()
        Me.lblWidth = New System.Windows.Forms.Label()
        Me.cboApInput2 = New System.Windows.Forms.ComboBox()
        Me.lblApInput2 = New System.Windows.Forms.Label()
        Me.GroupBox5.SuspendLayout()
        Me.SuspendLayout()
        '
        'lblApInput1
        '
        Me.lblApInput1.Location = New System.Drawing.Point(12, 12)
        Me.lblApInput1.Name = "lblApInput1"
        Me.lblApInput1.Size = New System.Drawing.Size(112, 20)
        Me.lblApInput1.TabIndex = 1
        Me.lblApInput1.Text = "XS Cutlines"
        '
        'Label3
        '
        Me.Label3.Location = New System.Drawing.Point(12, 68)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(112, 20)
        Me.Label3.TabIndex = 2
        Me.Label3.Text = "Interval"
        '
        'Label4
        '
        Me.Label4.Location = New System.Drawing.Point(12, 96)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(112, 20)
        Me.Label4.TabIndex = 3
        Me.Label4.Text = "Width"
        '
        'cboApInput1
        '
        Me.cboApInput1.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboApInput1.Location = New System.Drawing.Point(128, 8)
        Me.cboApInput1.Name = "cboApInput1"
        Me.cboApInput1.Size = New System.Drawing.Size(191, 21)
        Me.cboApInput1.TabIndex = 5
        '
        'txtInter
        '
        Me.txtInter.Location = New System.Drawing.Point(128, 66)
        Me.txtInter.Name = "txtInter"
        Me.txtInter.Size = New System.Drawing.Size(72, 20)
        Me.txtInter.TabIndex = 6
        '
        'txtWidth
        '
        Me.txtWidth.Location = New System.Drawing.Point(128, 92)
        Me.txtWidth.Name = "txtWidth"
        Me.txtWidth.Size = New System.Drawing.Size(72, 20)
        Me.txtWidth.TabIndex = 7
        '
        'GroupBox5
        '
        Me.GroupBox5.Controls.Add(Me.cmdCancel)
        Me.GroupBox5.Controls.Add(Me.cmdHelp)
        Me.GroupBox5.Controls.Add(Me.cmdOK)
        Me.GroupBox5.Location = New System.Drawing.Point(31, 116)
        Me.GroupBox5.Name = "GroupBox5"
        Me.GroupBox5.Size = New System.Drawing.Size(268, 48)
        Me.GroupBox5.TabIndex = 38
        Me.GroupBox5.TabStop = False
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
        'lblInterval
        '
        Me.lblInterval.Location = New System.Drawing.Point(204, 68)
        Me.lblInterval.Name = "lblInterval"
        Me.lblInterval.Size = New System.Drawing.Size(80, 20)
        Me.lblInterval.TabIndex = 39
        '
        'lblWidth
        '
        Me.lblWidth.Location = New System.Drawing.Point(204, 92)
        Me.lblWidth.Name = "lblWidth"
        Me.lblWidth.Size = New System.Drawing.Size(80, 20)
        Me.lblWidth.TabIndex = 40
        '
        'cboApInput2
        '
        Me.cboApInput2.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboApInput2.Location = New System.Drawing.Point(128, 36)
        Me.cboApInput2.Name = "cboApInput2"
        Me.cboApInput2.Size = New System.Drawing.Size(191, 21)
        Me.cboApInput2.TabIndex = 42
        '
        'lblApInput2
        '
        Me.lblApInput2.Location = New System.Drawing.Point(12, 44)
        Me.lblApInput2.Name = "lblApInput2"
        Me.lblApInput2.Size = New System.Drawing.Size(112, 20)
        Me.lblApInput2.TabIndex = 41
        Me.lblApInput2.Text = "Stream Centerline"
        '
        'frmCreateCross
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.ClientSize = New System.Drawing.Size(331, 172)
        Me.Controls.Add(Me.cboApInput2)
        Me.Controls.Add(Me.lblApInput2)
        Me.Controls.Add(Me.lblWidth)
        Me.Controls.Add(Me.lblInterval)
        Me.Controls.Add(Me.GroupBox5)
        Me.Controls.Add(Me.txtWidth)
        Me.Controls.Add(Me.txtInter)
        Me.Controls.Add(Me.cboApInput1)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.lblApInput1)
        Me.Name = "frmCreateCross"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "frmCreateCross"
        Me.GroupBox5.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
End Class
