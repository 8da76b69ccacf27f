Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Framework

''' <summary>
''' Layer picker of PublishLayers: lists the focus map's top-level layers; Publish raises
''' SelectedLayers with the checked layer names as the table's values, while the dialog stays open
''' for the command to fill pbar and lbKMZFiles.
''' </summary>
Public Class frmLayers
    Private m_pApp As IApplication
    Private m_pMXDoc As IMxDocument
    Private m_pMap As IMap

    Public Event SelectedLayers(ByRef pLayerCol As Hashtable)

    Public WriteOnly Property SetApplication() As IApplication
        Set(ByVal value As IApplication)
            m_pApp = value
        End Set
    End Property

    Public WriteOnly Property SetDocument() As IMxDocument
        Set(ByVal value As IMxDocument)
            m_pMXDoc = value
        End Set
    End Property

    ''' <summary>
    ''' Fills the layer list with the names of the map's top-level layers, the ones the command
    ''' searches.
    ''' </summary>
    Public WriteOnly Property SetMap() As IMap
        Set(ByVal value As IMap)
            m_pMap = value
            clbLayers.Items.Clear()
            If m_pMap Is Nothing Then Exit Property
            For i As Integer = 0 To m_pMap.LayerCount - 1
                clbLayers.Items.Add(m_pMap.Layer(i).Name)
            Next
        End Set
    End Property

    ''' <summary>
    ''' The folder the KML/KMZ files are written to.
    ''' </summary>
    Public ReadOnly Property KMLFileLocation() As String
        Get
            Return Trim(txtLocation.Text)
        End Get
    End Property

    Private Sub cmdBrowse_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdBrowse.Click
        Using pDlg As New FolderBrowserDialog
            pDlg.SelectedPath = txtLocation.Text
            If pDlg.ShowDialog(Me) = DialogResult.OK Then txtLocation.Text = pDlg.SelectedPath
        End Using
    End Sub

    Private Sub cmdPublish_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdPublish.Click
        Dim pLayerCol As New Hashtable
        For Each oName As Object In clbLayers.CheckedItems
            pLayerCol.Add(pLayerCol.Count, CStr(oName))
        Next
        If pLayerCol.Count = 0 Then
            MsgBox("Select at least one layer.", MsgBoxStyle.Information, Me.Text)
            Exit Sub
        End If
        RaiseEvent SelectedLayers(pLayerCol)
    End Sub

    Private Sub cmdClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdClose.Click
        Me.Close()
    End Sub
End Class
