<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmLayers
    Inherits System.Windows.Forms.Form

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
        Me.clbLayers = New System.Windows.Forms.CheckedListBox()
        Me.lblLocation = New System.Windows.Forms.Label()
        Me.txtLocation = New System.Windows.Forms.TextBox()
        Me.cmdBrowse = New System.Windows.Forms.Button()
        Me.chkLaunch = New System.Windows.Forms.CheckBox()
        Me.pbar = New System.Windows.Forms.ProgressBar()
        Me.lbKMZFiles = New System.Windows.Forms.ListBox()
        Me.cmdPublish = New System.Windows.Forms.Button()
        Me.cmdClose = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'clbLayers
        '
        Me.clbLayers.CheckOnClick = True
        Me.clbLayers.Location = New System.Drawing.Point(12, 12)
        Me.clbLayers.Name = "clbLayers"
        Me.clbLayers.Size = New System.Drawing.Size(360, 139)
        Me.clbLayers.TabIndex = 0
        '
        'lblLocation
        '
        Me.lblLocation.Location = New System.Drawing.Point(12, 163)
        Me.lblLocation.Name = "lblLocation"
        Me.lblLocation.Size = New System.Drawing.Size(80, 18)
        Me.lblLocation.Text = "Output folder"
        '
        'txtLocation
        '
        Me.txtLocation.Location = New System.Drawing.Point(95, 160)
        Me.txtLocation.Name = "txtLocation"
        Me.txtLocation.Size = New System.Drawing.Size(242, 20)
        Me.txtLocation.TabIndex = 1
        '
        'cmdBrowse
        '
        Me.cmdBrowse.Location = New System.Drawing.Point(343, 158)
        Me.cmdBrowse.Name = "cmdBrowse"
        Me.cmdBrowse.Size = New System.Drawing.Size(29, 23)
        Me.cmdBrowse.TabIndex = 2
        Me.cmdBrowse.Text = "..."
        '
        'chkLaunch
        '
        Me.chkLaunch.Location = New System.Drawing.Point(12, 188)
        Me.chkLaunch.Name = "chkLaunch"
        Me.chkLaunch.Size = New System.Drawing.Size(360, 20)
        Me.chkLaunch.TabIndex = 3
        Me.chkLaunch.Text = "Open the KMZ files in the KML viewer"
        '
        'pbar
        '
        Me.pbar.Location = New System.Drawing.Point(12, 214)
        Me.pbar.Name = "pbar"
        Me.pbar.Size = New System.Drawing.Size(360, 16)
        '
        'lbKMZFiles
        '
        Me.lbKMZFiles.HorizontalScrollbar = True
        Me.lbKMZFiles.Location = New System.Drawing.Point(12, 236)
        Me.lbKMZFiles.Name = "lbKMZFiles"
        Me.lbKMZFiles.Size = New System.Drawing.Size(360, 82)
        Me.lbKMZFiles.TabIndex = 4
        '
        'cmdPublish
        '
        Me.cmdPublish.Location = New System.Drawing.Point(196, 326)
        Me.cmdPublish.Name = "cmdPublish"
        Me.cmdPublish.Size = New System.Drawing.Size(85, 28)
        Me.cmdPublish.TabIndex = 5
        Me.cmdPublish.Text = "Publish"
        '
        'cmdClose
        '
        Me.cmdClose.Location = New System.Drawing.Point(287, 326)
        Me.cmdClose.Name = "cmdClose"
        Me.cmdClose.Size = New System.Drawing.Size(85, 28)
        Me.cmdClose.TabIndex = 6
        Me.cmdClose.Text = "Close"
        '
        'frmLayers
        '
        Me.ClientSize = New System.Drawing.Size(384, 366)
        Me.Controls.Add(Me.clbLayers)
        Me.Controls.Add(Me.lblLocation)
        Me.Controls.Add(Me.txtLocation)
        Me.Controls.Add(Me.cmdBrowse)
        Me.Controls.Add(Me.chkLaunch)
        Me.Controls.Add(Me.pbar)
        Me.Controls.Add(Me.lbKMZFiles)
        Me.Controls.Add(Me.cmdPublish)
        Me.Controls.Add(Me.cmdClose)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmLayers"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Publish Layer to KML Client"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents clbLayers As System.Windows.Forms.CheckedListBox
    Friend WithEvents lblLocation As System.Windows.Forms.Label
    Friend WithEvents txtLocation As System.Windows.Forms.TextBox
    Friend WithEvents cmdBrowse As System.Windows.Forms.Button
    Friend WithEvents chkLaunch As System.Windows.Forms.CheckBox
    Friend WithEvents pbar As System.Windows.Forms.ProgressBar
    Friend WithEvents lbKMZFiles As System.Windows.Forms.ListBox
    Friend WithEvents cmdPublish As System.Windows.Forms.Button
    Friend WithEvents cmdClose As System.Windows.Forms.Button
End Class
