Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geometry

''' <summary>
''' The raster and TIN half of the KML publish, the piece of this Partial class that Layer2KMZ
''' calls for any layer that is not a feature layer.
''' </summary>
Partial Public NotInheritable Class PublishLayers

    ''' <summary>
    ''' Draws the layer alone in a temporary map (a raster first projected to WGS 1984, since the
    ''' LatLonBox is in degrees), exports the view to an image beside sKMLFile, writes the
    ''' GroundOverlay KML over the layer's extent in WGS 1984 and packs both into a KMZ. Returns the KMZ path,
    ''' or "" when a step fails; the temporary map is removed and the focus map made active again.
    ''' </summary>
    Private Function TinNRaster2KMZ(ByVal pLayer As ILayer, ByVal sKMLFile As String) As String
        Const sMapName As String = "KML Export"
        Dim pFocusMap As IMap = m_pMXDoc.FocusMap
        Try
            Dim sDir As String = System.IO.Path.GetDirectoryName(sKMLFile)
            Dim sLayerName As String = System.IO.Path.GetFileNameWithoutExtension(sKMLFile)
            Dim sImage As String = System.IO.Path.Combine(sDir, sLayerName & ccImageFormat)

            Dim pExportLayer As ILayer = pLayer
            If TypeOf pLayer Is IRasterLayer Then
                Dim sProjected As String = ProjectRaster(CType(pLayer, IRasterLayer))
                If sProjected = "" Then Return ""
                pExportLayer = GetRasterLayer(sProjected)
                If pExportLayer Is Nothing Then Return ""
            End If

            Dim pMap As IMap = AddNewMap(m_pMXDoc, sMapName)
            If pMap Is Nothing Then Return ""
            pMap.AddLayer(pExportLayer)
            ' The layer's extent is the exported bounds; the overlay's LatLonBox is that extent in WGS
            ' 1984 (a TIN's projected here, a raster's already is).
            Dim pEnvelope As IEnvelope = CType(pExportLayer, ESRI.ArcGIS.Geodatabase.IGeoDataset).Extent
            Dim pLatLonBox As IEnvelope = CType(CType(pEnvelope, ESRI.ArcGIS.esriSystem.IClone).Clone(), IEnvelope)
            pLatLonBox.Project(New SpatialReferenceEnvironment().CreateGeographicCoordinateSystem(4326))
            CType(pMap, IActiveView).Refresh()

            If Not ExportActiveView(sImage, ccResolution, pEnvelope) Then Return ""
            If Not CreateRasterKML(sKMLFile, sImage, pLatLonBox, pMap) Then Return ""
            Dim sKMZFile As String = ArchiveRasterKML(sDir, sLayerName, sKMLFile, sImage)
            If sKMZFile Is Nothing Then Return ""
            CallGoogleEarth(sKMZFile)
            Return sKMZFile
        Catch ex As Exception
            Return ""
        Finally
            RemoveMap(sMapName)
            If Not pFocusMap Is Nothing Then m_pMXDoc.ActiveView = pFocusMap
        End Try
    End Function
End Class
