Partial Class frmConvert
    Inherits System.Windows.Forms.Form

    Public Sub New()
        InitializeComponent()
    End Sub

    'Form overrides dispose to clean up the component list.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents GroupBox5 As System.Windows.Forms.GroupBox
    Friend WithEvents cmdCancel As System.Windows.Forms.Button
    Friend WithEvents cmdHelp As System.Windows.Forms.Button
    Friend WithEvents cmdOK As System.Windows.Forms.Button
    Friend WithEvents txtSDF As System.Windows.Forms.TextBox
    Friend WithEvents cmdSelectSDF As System.Windows.Forms.Button
    Friend WithEvents dlgOpenSDF As System.Windows.Forms.OpenFileDialog
    Friend WithEvents txtXML As System.Windows.Forms.TextBox
    Friend WithEvents tt As System.Windows.Forms.ToolTip

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmConvert))
        Me.dlgOpenSDF = New System.Windows.Forms.OpenFileDialog
        Me.Label1 = New System.Windows.Forms.Label
        Me.txtSDF = New System.Windows.Forms.TextBox
        Me.txtXML = New System.Windows.Forms.TextBox
        Me.Label2 = New System.Windows.Forms.Label
        Me.GroupBox5 = New System.Windows.Forms.GroupBox
        Me.cmdCancel = New System.Windows.Forms.Button
        Me.cmdHelp = New System.Windows.Forms.Button
        Me.cmdOK = New System.Windows.Forms.Button
        Me.cmdSelectSDF = New System.Windows.Forms.Button
        Me.tt = New System.Windows.Forms.ToolTip(Me.components)
        Me.GroupBox5.SuspendLayout()
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(14, 18)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(92, 19)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "RAS SDF File"
        '
        'txtSDF
        '
        Me.txtSDF.Location = New System.Drawing.Point(106, 14)
        Me.txtSDF.Name = "txtSDF"
        Me.txtSDF.Size = New System.Drawing.Size(312, 22)
        Me.txtSDF.TabIndex = 1
        '
        'txtXML
        '
        Me.txtXML.Location = New System.Drawing.Point(106, 46)
        Me.txtXML.Name = "txtXML"
        Me.txtXML.Size = New System.Drawing.Size(312, 22)
        Me.txtXML.TabIndex = 3
        '
        'Label2
        '
        Me.Label2.Location = New System.Drawing.Point(14, 51)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(92, 18)
        Me.Label2.TabIndex = 2
        Me.Label2.Text = "RAS XML File"
        '
        'GroupBox5
        '
        Me.GroupBox5.Controls.Add(Me.cmdCancel)
        Me.GroupBox5.Controls.Add(Me.cmdHelp)
        Me.GroupBox5.Controls.Add(Me.cmdOK)
        Me.GroupBox5.Location = New System.Drawing.Point(84, 78)
        Me.GroupBox5.Name = "GroupBox5"
        Me.GroupBox5.Size = New System.Drawing.Size(322, 56)
        Me.GroupBox5.TabIndex = 39
        Me.GroupBox5.TabStop = False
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
        'cmdSelectSDF
        '
        Me.cmdSelectSDF.Image = CType(resources.GetObject("cmdSelectSDF.Image"), System.Drawing.Image)
        Me.cmdSelectSDF.Location = New System.Drawing.Point(427, 14)
        Me.cmdSelectSDF.Name = "cmdSelectSDF"
        Me.cmdSelectSDF.Size = New System.Drawing.Size(29, 23)
        Me.cmdSelectSDF.TabIndex = 40
        '
        'frmConvert
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(6, 15)
        Me.ClientSize = New System.Drawing.Size(472, 145)
        Me.Controls.Add(Me.cmdSelectSDF)
        Me.Controls.Add(Me.GroupBox5)
        Me.Controls.Add(Me.txtXML)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.txtSDF)
        Me.Controls.Add(Me.Label1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "frmConvert"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Import RAS SDF Data"
        Me.GroupBox5.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
