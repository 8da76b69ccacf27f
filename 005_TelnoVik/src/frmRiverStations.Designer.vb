<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmRiverStations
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
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents cmdCancel As System.Windows.Forms.Button
    Friend WithEvents cmdHelp As System.Windows.Forms.Button
    Friend WithEvents cmdOK As System.Windows.Forms.Button
    Friend WithEvents txtToStation As System.Windows.Forms.TextBox
    Friend WithEvents lblToStation As System.Windows.Forms.Label
    Friend WithEvents txtFromStation As System.Windows.Forms.TextBox
    Friend WithEvents lblFromStation As System.Windows.Forms.Label

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmRiverStations))
        Me.GroupBox1 = New System.Windows.Forms.GroupBox
        Me.cmdCancel = New System.Windows.Forms.Button
        Me.cmdHelp = New System.Windows.Forms.Button
        Me.cmdOK = New System.Windows.Forms.Button
        Me.txtToStation = New System.Windows.Forms.TextBox
        Me.lblToStation = New System.Windows.Forms.Label
        Me.txtFromStation = New System.Windows.Forms.TextBox
        Me.lblFromStation = New System.Windows.Forms.Label
        Me.GroupBox1.SuspendLayout()
        Me.SuspendLayout()
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.cmdCancel)
        Me.GroupBox1.Controls.Add(Me.cmdHelp)
        Me.GroupBox1.Controls.Add(Me.cmdOK)
        Me.GroupBox1.Location = New System.Drawing.Point(13, 69)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(322, 56)
        Me.GroupBox1.TabIndex = 53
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
        'txtToStation
        '
        Me.txtToStation.Location = New System.Drawing.Point(130, 42)
        Me.txtToStation.Name = "txtToStation"
        Me.txtToStation.Size = New System.Drawing.Size(201, 22)
        Me.txtToStation.TabIndex = 52
        '
        'lblToStation
        '
        Me.lblToStation.Location = New System.Drawing.Point(14, 46)
        Me.lblToStation.Name = "lblToStation"
        Me.lblToStation.Size = New System.Drawing.Size(87, 19)
        Me.lblToStation.TabIndex = 51
        Me.lblToStation.Text = "To Station"
        '
        'txtFromStation
        '
        Me.txtFromStation.Location = New System.Drawing.Point(130, 9)
        Me.txtFromStation.Name = "txtFromStation"
        Me.txtFromStation.Size = New System.Drawing.Size(201, 22)
        Me.txtFromStation.TabIndex = 55
        '
        'lblFromStation
        '
        Me.lblFromStation.Location = New System.Drawing.Point(14, 14)
        Me.lblFromStation.Name = "lblFromStation"
        Me.lblFromStation.Size = New System.Drawing.Size(87, 18)
        Me.lblFromStation.TabIndex = 54
        Me.lblFromStation.Text = "From Station"
        '
        'frmRiverStations
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(6, 15)
        Me.ClientSize = New System.Drawing.Size(347, 136)
        Me.Controls.Add(Me.txtFromStation)
        Me.Controls.Add(Me.lblFromStation)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.txtToStation)
        Me.Controls.Add(Me.lblToStation)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmRiverStations"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Assign River Stations"
        Me.GroupBox1.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
