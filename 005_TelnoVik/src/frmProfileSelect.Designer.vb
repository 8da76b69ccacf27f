<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmProfileSelect
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components) Is Nothing Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents cmdOK As System.Windows.Forms.Button
    Friend WithEvents cmdHelp As System.Windows.Forms.Button
    Friend WithEvents cmdCancel As System.Windows.Forms.Button
    Friend WithEvents chkSmooth As System.Windows.Forms.CheckBox
    Friend WithEvents chkDrawLayers As System.Windows.Forms.CheckBox
    Friend WithEvents chkAddOutLayers As System.Windows.Forms.CheckBox
    Friend WithEvents chkMergeFeatures As System.Windows.Forms.CheckBox

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents lstProfiles As System.Windows.Forms.ListBox
    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer. 
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmProfileSelect))
        Me.lstProfiles = New System.Windows.Forms.ListBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.cmdOK = New System.Windows.Forms.Button()
        Me.cmdHelp = New System.Windows.Forms.Button()
        Me.cmdCancel = New System.Windows.Forms.Button()
        Me.chkSmooth = New System.Windows.Forms.CheckBox()
        Me.chkDrawLayers = New System.Windows.Forms.CheckBox()
        Me.chkAddOutLayers = New System.Windows.Forms.CheckBox()
        Me.chkMergeFeatures = New System.Windows.Forms.CheckBox()
        Me.SuspendLayout()
        '
        'lstProfiles
        '
        Me.lstProfiles.Location = New System.Drawing.Point(16, 36)
        Me.lstProfiles.Name = "lstProfiles"
        Me.lstProfiles.SelectionMode = System.Windows.Forms.SelectionMode.MultiExtended
        Me.lstProfiles.Size = New System.Drawing.Size(279, 134)
        Me.lstProfiles.TabIndex = 0
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(16, 12)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(176, 20)
        Me.Label1.TabIndex = 39
        Me.Label1.Text = "Select Water Surface Profile"
        '
        'cmdOK
        '
        Me.cmdOK.Location = New System.Drawing.Point(315, 36)
        Me.cmdOK.Name = "cmdOK"
        Me.cmdOK.Size = New System.Drawing.Size(80, 28)
        Me.cmdOK.TabIndex = 40
        Me.cmdOK.Text = "OK"
        '
        'cmdHelp
        '
        Me.cmdHelp.Location = New System.Drawing.Point(315, 69)
        Me.cmdHelp.Name = "cmdHelp"
        Me.cmdHelp.Size = New System.Drawing.Size(80, 28)
        Me.cmdHelp.TabIndex = 41
        Me.cmdHelp.Text = "Help"
        '
        'cmdCancel
        '
        Me.cmdCancel.Location = New System.Drawing.Point(315, 102)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(80, 28)
        Me.cmdCancel.TabIndex = 42
        Me.cmdCancel.Text = "Cancel"
        '
        'chkSmooth
        '
        Me.chkSmooth.AutoSize = True
        Me.chkSmooth.Checked = True
        Me.chkSmooth.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkSmooth.Location = New System.Drawing.Point(16, 216)
        Me.chkSmooth.Name = "chkSmooth"
        Me.chkSmooth.Size = New System.Drawing.Size(169, 17)
        Me.chkSmooth.TabIndex = 43
        Me.chkSmooth.Text = "Smooth Floodplain Delineation"
        Me.chkSmooth.UseVisualStyleBackColor = True
        '
        'chkDrawLayers
        '
        Me.chkDrawLayers.AutoSize = True
        Me.chkDrawLayers.Checked = True
        Me.chkDrawLayers.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkDrawLayers.Location = New System.Drawing.Point(206, 187)
        Me.chkDrawLayers.Name = "chkDrawLayers"
        Me.chkDrawLayers.Size = New System.Drawing.Size(120, 17)
        Me.chkDrawLayers.TabIndex = 44
        Me.chkDrawLayers.Text = "Draw Output Layers"
        Me.chkDrawLayers.UseVisualStyleBackColor = True
        '
        'chkAddOutLayers
        '
        Me.chkAddOutLayers.AutoSize = True
        Me.chkAddOutLayers.Checked = True
        Me.chkAddOutLayers.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkAddOutLayers.Location = New System.Drawing.Point(16, 187)
        Me.chkAddOutLayers.Name = "chkAddOutLayers"
        Me.chkAddOutLayers.Size = New System.Drawing.Size(114, 17)
        Me.chkAddOutLayers.TabIndex = 45
        Me.chkAddOutLayers.Text = "Add Output Layers"
        Me.chkAddOutLayers.UseVisualStyleBackColor = True
        '
        'chkMergeFeatures
        '
        Me.chkMergeFeatures.AutoSize = True
        Me.chkMergeFeatures.Location = New System.Drawing.Point(206, 216)
        Me.chkMergeFeatures.Name = "chkMergeFeatures"
        Me.chkMergeFeatures.Size = New System.Drawing.Size(151, 17)
        Me.chkMergeFeatures.TabIndex = 46
        Me.chkMergeFeatures.Text = "Merge Floodplain Features"
        Me.chkMergeFeatures.UseVisualStyleBackColor = True
        '
        'frmProfileSelect
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(412, 241)
        Me.Controls.Add(Me.chkMergeFeatures)
        Me.Controls.Add(Me.chkAddOutLayers)
        Me.Controls.Add(Me.chkDrawLayers)
        Me.Controls.Add(Me.chkSmooth)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.cmdHelp)
        Me.Controls.Add(Me.cmdOK)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.lstProfiles)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "frmProfileSelect"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Select Water Surface Profile"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
