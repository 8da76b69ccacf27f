Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.GeoAnalyst
Imports System.Runtime.InteropServices

''' <summary>
''' The depth grids of the single-terrain and tiled-terrain runs (the piece of this Partial class
''' that CreateFloodplain4SingleTerrain and CreateFloodplain4MultipleTerrain call), computed as
''' CalcDiffGRIDTiled does: water surface minus terrain, cells below zero set to NoData.
''' </summary>
Partial Public Class clsMFloodGRIDIntersection

    ''' <summary>
    ''' Subtracts the terrain grid (m_pTerrainGDS) from the combined water surface within the
    ''' bounding polygon mask. The depth grid is written to the output folder as sDepthGridName;
    ''' the 0/1 wet grid (1 where the depth is above zero, 0 where it is zero) is returned as the
    ''' template of the polygon conversion. Nothing on failure.
    ''' </summary>
    Private Function CalcDiffGRIDMonolith(ByVal pWSDS As IGeoDataset, ByVal sDepthGridName As String) As IGeoDataset
        Try
            Dim pWF As IWorkspaceFactory = New RasterWorkspaceFactory
            Dim pWS As IWorkspace = pWF.OpenFromFile(GeoRasNetConfig.g_sOutDirFullName, m_pApp.hWnd)
            Dim pSR As ISpatialReference = pWSDS.SpatialReference
            Dim pWSRaster As IRasterDataset = pWSDS
            Dim pWSRasterLayer As IRaster = pWSRaster.CreateDefaultRaster
            Dim pMaskFC As IFeatureClass = GetMaskFeatureClass(m_pBP, m_pSA)
            Dim pMaskGDS As IGeoDataset = pMaskFC

            ' Each operator gets the same extent, mask and snap raster.
            Dim pENV As IRasterAnalysisEnvironment
            Dim pMathOp As IMathOp = New RasterMathOps
            pENV = pMathOp
            pMathOp = SetAnalysisEnvironment2(pENV, pWSRasterLayer, pMaskGDS.Extent.Envelope, pMaskFC, pWSRaster)
            Dim pLogicalOp As ILogicalOp = New RasterMathOps
            pENV = pLogicalOp
            pLogicalOp = SetAnalysisEnvironment2(pENV, pWSRasterLayer, pMaskGDS.Extent.Envelope, pMaskFC, pWSRaster)
            Dim pCond As IConditionalOp = New RasterConditionalOp
            pENV = pCond
            pCond = SetAnalysisEnvironment2(pENV, pWSRasterLayer, pMaskGDS.Extent.Envelope, pMaskFC, pWSRaster)
            Dim pMakerOp As IRasterMakerOp = New RasterMakerOp
            pENV = pMakerOp
            pMakerOp = SetAnalysisEnvironment2(pENV, pWSRasterLayer, pMaskGDS.Extent.Envelope, pMaskFC, pWSRaster)

            Dim pDiff As IGeoDataset = pMathOp.Minus(pWSDS, m_pTerrainGDS)
            Dim pDepth As IGeoDataset = pCond.SetNull(pLogicalOp.LessThan(pDiff, pMakerOp.MakeConstant(0, False)), pDiff)
            Dim pWet As IGeoDataset = pLogicalOp.BooleanAnd(pDepth, pMakerOp.MakeConstant(1, False))

            Dim pRasterGeomProc As IRasterGeometryProc = New RasterGeometryProc
            Dim pDepthOut As IRaster = New RasterClass
            CType(pDepthOut, IRasterBandCollection).AppendBands(pDepth)
            pRasterGeomProc.Mosaic(sDepthGridName, pWS, "GRID", GeoRasNetConfig.g_cellSize, pSR, pDepthOut)
            Dim sWetName As String = m_pUtils.GetUniqueFileName(GeoRasNetConfig.g_sOutDirFullName, "poly")
            Dim pWetOut As IRaster = New RasterClass
            CType(pWetOut, IRasterBandCollection).AppendBands(pWet)
            pRasterGeomProc.Mosaic(sWetName, pWS, "GRID", GeoRasNetConfig.g_cellSize, pSR, pWetOut)

            Return m_pUtils.OpenRasterDataset(sWetName, GeoRasNetConfig.g_sOutDirFullName, Nothing)
        Catch ex As System.Exception
            MsgBox(ex.ToString, , m_sTitle)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' For each terrain tile: the tile's terrain grid (a TIN tile converted once to GRD&lt;HydroID&gt;
    ''' in the output folder), the profile's water surface over the tile with its storage areas,
    ''' and their difference kept where the depth is not negative. Each tile's depth grid becomes
    ''' an item of the raster catalog m_sRasterCatalogName in the output geodatabase (created when
    ''' missing), and its wet area is converted into the profile's floodplain class ("b" plus the
    ''' profile), which is handed back in pMdlaLayerFC and unioned into one polygon at the end.
    ''' Returns the catalog, or Nothing when a tile or step fails.
    ''' </summary>
    Private Function CalcDiffGRIDTiledUpdated(ByVal sProfileName As String, ByVal sProfileDesc As String, ByRef pMdlaLayerFC As IFeatureClass) As IRasterCatalog
        Dim pCursor As IFeatureCursor = Nothing
        Try
            Dim sGDBPath As String = MiscUtil.FixDirectoryName(GeoRasNetConfig.g_sOutDirFullName) & GeoRasNetConfig.g_sGDBShortName
            Dim pRasterCatalog As IRasterCatalog = OpenRasterCatalog(sGDBPath, m_sRasterCatalogName)
            If pRasterCatalog Is Nothing Then
                pRasterCatalog = MiscUtil.CreateRasterCatalog(m_sRasterCatalogName, sGDBPath, CType(GeoRasNetConfig.g_pTerrainTileFC, IGeoDataset).SpatialReference)
            End If
            If pRasterCatalog Is Nothing Then Return Nothing

            Dim lTileHydroID, lTileName, lTileDir, lTerrainType As Integer
            lTileHydroID = -1 : lTileName = -1 : lTileDir = -1 : lTerrainType = -1
            GetFieldIndexes4TileLayer(GeoRasNetConfig.g_pTerrainTileFC, lTileHydroID, lTileName, lTileDir, lTerrainType)
            If lTileHydroID < 0 OrElse lTileName < 0 OrElse lTileDir < 0 OrElse lTerrainType < 0 Then Return Nothing
            ' The bounding polygons and the analysis map's storage areas, as the single-terrain run takes them.
            m_pBP = GeoRasNetConfig.g_pBoundaryFC
            m_pSA = GetStorageAreaFC(ApConfigWork.pApProgMgr.pUtils.GetMapByName(m_pMXDoc, GeoRasNetConfig.g_sAnalysisName), "StorageAreas")

            Dim pMathOp As IMathOp = New RasterMathOps
            Dim pLogicalOp As ILogicalOp = New RasterMathOps
            Dim pCond As IConditionalOp = New RasterConditionalOp
            Dim pMakerOp As IRasterMakerOp = New RasterMakerOp
            Dim pENV As IRasterAnalysisEnvironment

            pCursor = GeoRasNetConfig.g_pTerrainTileFC.Search(Nothing, False)
            Dim pTile As IFeature = pCursor.NextFeature
            Do Until pTile Is Nothing
                Dim lHydroID As Integer = CInt(pTile.Value(lTileHydroID))
                Dim sTileNameVal As String = CStr(pTile.Value(lTileName))
                Dim sTileDirVal As String = CStr(pTile.Value(lTileDir))
                OutlineTilePolygon(pTile)
                pSbar.Message(0) = "Subtracting terrain grid for tile " & sTileNameVal & " ..."

                Dim pTerrainRD As IRasterDataset
                If CInt(pTile.Value(lTerrainType)) = 1 Then
                    Dim sTileGridName As String = sGRIDPREFIX & CStr(lHydroID)
                    pTerrainRD = m_pUtils.OpenRasterDataset(sTileGridName, GeoRasNetConfig.g_sOutDirFullName, Nothing)
                    If pTerrainRD Is Nothing Then
                        tinUtil.ConvertTINtoGrid1(m_pApp, sTileDirVal & "\" & sTileNameVal, GeoRasNetConfig.g_sOutDirFullName, sTileGridName, _
                                                  GeoRasNetConfig.g_cellSize, True, "", pTile.Extent, Nothing)
                        pTerrainRD = m_pUtils.OpenRasterDataset(sTileGridName, GeoRasNetConfig.g_sOutDirFullName, Nothing)
                    End If
                Else
                    pTerrainRD = m_pUtils.OpenRasterDataset(sTileNameVal, sTileDirVal, Nothing)
                End If
                If pTerrainRD Is Nothing Then
                    MsgBox("GRID at following location not found:" & vbLf & MiscUtil.FixDirectoryName(sTileDirVal) & sTileNameVal)
                    Return Nothing
                End If

                Dim pWSGDS As IGeoDataset = ConvertWSTin2GridTile(pTile, m_pApp, lHydroID, GeoRasNetConfig.g_sOutDirFullName, sProfileName, _
                                                                  GeoRasNetConfig.g_cellSize, True, pTile.Extent, pTerrainRD)
                If pWSGDS Is Nothing Then Return Nothing
                If Not m_pSA Is Nothing Then pWSGDS = GetCombinedWaterSurface4Tile(pTile, m_pMaskFC, pWSGDS, m_pSA, m_pBP)
                If pWSGDS Is Nothing Then Return Nothing

                ' The tile clipped to the bounding polygon is the mask of every operator.
                m_pMaskFC = GetMaskFeatureClass4Tile(pTile, sProfileName, m_pBP, False)
                Dim pWSRD As IRasterDataset = pWSGDS
                Dim pWSRaster As IRaster = pWSRD.CreateDefaultRaster
                pENV = pMathOp
                pMathOp = SetAnalysisEnvironment2(pENV, pWSRaster, pTile.Extent.Envelope, m_pMaskFC, pWSRD)
                pENV = pLogicalOp
                pLogicalOp = SetAnalysisEnvironment2(pENV, pWSRaster, pTile.Extent.Envelope, m_pMaskFC, pWSRD)
                pENV = pCond
                pCond = SetAnalysisEnvironment2(pENV, pWSRaster, pTile.Extent.Envelope, m_pMaskFC, pWSRD)
                pENV = pMakerOp
                pMakerOp = SetAnalysisEnvironment2(pENV, pWSRaster, pTile.Extent.Envelope, m_pMaskFC, pWSRD)

                Dim pDiff As IGeoDataset = pMathOp.Minus(pWSGDS, pTerrainRD)
                Dim pDepth As IGeoDataset = pCond.SetNull(pLogicalOp.LessThan(pDiff, pMakerOp.MakeConstant(0, False)), pDiff)
                Dim pWet As IGeoDataset = pLogicalOp.BooleanAnd(pDepth, pMakerOp.MakeConstant(1, False))

                MiscUtil.AddRaster2RasterCatalogUpdated(m_sRasterCatalogName & "_" & CStr(lHydroID), CType(pDepth, IRaster), pTile, pRasterCatalog)
                Dim pTileFloodFC As IFeatureClass = ConvertGrid2Poly4Tile(sProfileName, sProfileDesc, pWet, CType(pDepth, IRaster))
                If pTileFloodFC Is Nothing Then Return Nothing
                pMdlaLayerFC = pTileFloodFC
                pTile = pCursor.NextFeature
            Loop

            If Not pMdlaLayerFC Is Nothing Then UnionFloodPolygons4Tile(pMdlaLayerFC)
            Return pRasterCatalog
        Catch ex As System.Exception
            MsgBox(ex.ToString, , m_sTitle)
            Return Nothing
        Finally
            If Not pCursor Is Nothing Then
                MiscUtil.ReleaseComObject(pCursor)
                pCursor = Nothing
            End If
        End Try
    End Function
End Class
