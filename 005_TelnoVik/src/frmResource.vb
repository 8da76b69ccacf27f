'********************************************************************************************************
'File Name: frmResource.vb
'Description: 
'
'-------------------------------------------------------------------------------
Imports System.Windows.Forms

''' <summary>
''' Hidden holder form whose ImageList supplies the toolbar and command images.
''' </summary>
Public Class frmResource

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()
    End Sub

End Class
