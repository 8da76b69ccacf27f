' A dialog that collects the inputs for tiling polygons: a polyline split-line layer, a surface
' layer (TIN, raster or terrain), a polygon tile layer and a buffer distance. The caller must set
' App and Map before the form loads, because Load reads the document and the map's layers to fill
' the three lists. cmdOK checks the inputs, then sets OK and hides the form. Cancelling disposes
' the form and sets UserCancelled. The caller reads these flags and the control values afterwards.
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.DataManagementTools
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Public Class frmTilePolygons

    Public m_sHelpFileName As String
    Public m_sHelpTopic As String
    Private m_pMap As IMap
    Private m_pApp As IApplication
    Private m_pMxDoc As IMxDocument
    Private m_OK As Boolean
    Private m_mxdPath As String
    ''' <summary>
    ''' The help file name decides how help is shown. A name containing ".HLP" in any case gets a
    ''' WinHelp partial-key search for the topic. Any other non-empty name is opened by the shell.
    ''' An empty name shows the topic text in a message box. Any exception is caught and ignored.
    ''' </summary>
    Private Sub cmdHelp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdHelp.Click
        Try
            If Not m_sHelpFileName = "" Then
                If InStr(UCase(m_sHelpFileName), ".HLP") > 0 Then
                    GeoRasNetConfig.WinHelpSearch(Me.Handle.ToInt64, m_sHelpFileName, WinHelpCommands.HELP_PARTIALKEY, m_sHelpTopic)
                Else
                    Dim i As Integer = GeoRasNetConfig.ShellExecute(Me.Handle.ToInt64, _
                                       "open", m_sHelpFileName, 1, 1, WindowShow.SW_SHOWNORMAL)
                End If 'first help file
            Else
                MsgBox(m_sHelpTopic)
            End If 'empty help file
        Catch ex As Exception
        End Try
    End Sub
    Public Property OK() As Boolean
        Get
            Return m_OK
        End Get
        Set(ByVal value As Boolean)
            m_OK = value
        End Set
    End Property

    Public Property Map() As IMap
        Get
            Return m_pMap
        End Get
        Set(ByVal value As IMap)
            m_pMap = value
        End Set
    End Property

    Public Property App() As IApplication
        Get
            Return m_pApp
        End Get
        Set(ByVal value As IApplication)
            m_pApp = value
        End Set
    End Property

    ''' <summary>
    ''' If App or Map is unset, the dereference after the lists are cleared throws, and the catch
    ''' leaves all three lists empty.
    ''' </summary>
    Private Sub frmTilePolygons_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim i As Integer, pLayer As ILayer = Nothing, pFLayer As IFeatureLayer = Nothing
        Try
            Me.cboSplitLine.Items.Clear()
            Me.cboTerrain.Items.Clear()
            Me.cboTerrainTile.Items.Clear()
            m_pMxDoc = m_pApp.Document
            ' The search tolerance is rounded to whole units to seed the buffer box, so 2.6 shows
            ' as "3".
            Dim searchDist As Double = m_pMxDoc.SearchTolerance
            Me.txtBuffer.Text = FormatNumber(searchDist, 0)
            'list feature classes of polyline
            For i = 0 To m_pMap.LayerCount - 1
                pLayer = m_pMap.Layer(i)
                If TypeOf pLayer Is IFeatureLayer Then
                    pFLayer = pLayer
                    If pFLayer.FeatureClass IsNot Nothing AndAlso pFLayer.FeatureClass.ShapeType = esriGeometryType.esriGeometryPolyline Then
                        Me.cboSplitLine.Items.Add(pFLayer.Name)
                    End If
                End If
            Next
            ' Preselecting the first entry lets OK's empty-text check pass whenever the map offers
            ' at least one candidate.
            If Me.cboSplitLine.Items.Count > 0 Then Me.cboSplitLine.SelectedIndex = 0
            'list TIN/Raster/Terrain
            For i = 0 To m_pMap.LayerCount - 1
                pLayer = m_pMap.Layer(i)
                ' TIN, raster and terrain layers are all accepted as surfaces for the same list.
                If TypeOf pLayer Is ITinLayer Or TypeOf pLayer Is IRasterLayer Or TypeOf pLayer Is ITerrainLayer Then
                    Me.cboTerrain.Items.Add(pLayer.Name)
                End If
            Next
            If Me.cboTerrain.Items.Count > 0 Then Me.cboTerrain.SelectedIndex = 0
            'list terrain tile layers
            For i = 0 To m_pMap.LayerCount - 1
                pLayer = m_pMap.Layer(i)
                If TypeOf pLayer Is IFeatureLayer Then
                    pFLayer = pLayer
                    If pFLayer.FeatureClass IsNot Nothing AndAlso pFLayer.FeatureClass.ShapeType = esriGeometryType.esriGeometryPolygon Then
                        Me.cboTerrainTile.Items.Add(pFLayer.Name)
                    End If
                End If
            Next
            If Me.cboTerrainTile.Items.Count > 0 Then Me.cboTerrainTile.SelectedIndex = 0
        Catch ex As Exception
        End Try
    End Sub

    Private m_bUserCancelled As Boolean
    ''' <summary>
    ''' Disposing here rather than hiding means the caller should check UserCancelled before
    ''' touching the controls.
    ''' </summary>
    Private Sub cmdCancel_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdCancel.Click
        Me.Dispose()
        Me.m_bUserCancelled = True
    End Sub

    Property UserCancelled() As Boolean
        Get
            Return Me.m_bUserCancelled
        End Get
        Set(ByVal value As Boolean)
            Me.m_bUserCancelled = value
        End Set
    End Property
    ''' <summary>
    ''' Checks run in a fixed order and stop at the first failure, showing a message and leaving OK
    ''' False. Only when every check passes is OK set True and the form hidden, so its controls stay
    ''' readable.
    ''' </summary>
    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click
        Try
            Me.m_OK = False
            If Me.cboSplitLine.Text.Length = 0 Then
                MsgBox("Select Terrain Split Line Layer!", MsgBoxStyle.OkOnly, "GARNEMEX-GeoRAS")
                Me.m_OK = False
                Exit Sub
            End If
            If Me.cboTerrain.Text.Length = 0 Then
                MsgBox("Select Terrain Layer!", MsgBoxStyle.OkOnly, "GARNEMEX-GeoRAS")
                Me.m_OK = False
                Exit Sub
            End If

            If Me.cboTerrainTile.Text.Length = 0 Then
                MsgBox("Select Terrain Tile Layer!", MsgBoxStyle.OkOnly, "GARNEMEX-GeoRAS")
                Me.m_OK = False
                Exit Sub
            End If

            ' The buffer distance must be present and numeric.
            If Me.txtBuffer.Text.Length = 0 OrElse Not IsNumeric(Me.txtBuffer.Text) Then
                MsgBox("Enter a buffer distance for tile polygons!", MsgBoxStyle.OkOnly, "GARNEMEX-GeoRAS")
                Me.m_OK = False
                Exit Sub
            End If

            Me.m_OK = True
            Me.Hide()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' The path is stored for the caller only. Nothing in this form reads it.
    ''' </summary>
    Property mxdPath() As String
        Get
            Return Me.m_mxdPath
        End Get
        Set(ByVal value As String)
            Me.m_mxdPath = value
        End Set
    End Property

    Private Sub cmdTIN_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
    End Sub

End Class
