'********************************************************************************************************
'File Name: frmResource.Designer.vb
'Description: 
'See Form Code file for more History and notes 
'********************************************************************************************************
Partial Class frmResource
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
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

    Friend WithEvents ImgPictures As System.Windows.Forms.ImageList

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmResource))
        Me.ImgPictures = New System.Windows.Forms.ImageList(Me.components)
        Me.SuspendLayout()
        '
        'ImgPictures
        '
        Me.ImgPictures.ImageStream = CType(resources.GetObject("ImgPictures.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.ImgPictures.TransparentColor = System.Drawing.Color.Transparent
        Me.ImgPictures.Images.SetKeyName(0, "")
        Me.ImgPictures.Images.SetKeyName(1, "")
        Me.ImgPictures.Images.SetKeyName(2, "")
        Me.ImgPictures.Images.SetKeyName(3, "")
        Me.ImgPictures.Images.SetKeyName(4, "")
        Me.ImgPictures.Images.SetKeyName(5, "")
        Me.ImgPictures.Images.SetKeyName(6, "")
        Me.ImgPictures.Images.SetKeyName(7, "")
        Me.ImgPictures.Images.SetKeyName(8, "")
        Me.ImgPictures.Images.SetKeyName(9, "")
        Me.ImgPictures.Images.SetKeyName(10, "")
        Me.ImgPictures.Images.SetKeyName(11, "SliceDensity.jpg")
        '
        'frmResource
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(6, 15)
        Me.ClientSize = New System.Drawing.Size(292, 266)
        Me.Name = "frmResource"
        Me.Text = "ImageList"
        Me.ResumeLayout(False)

    End Sub

End Class
