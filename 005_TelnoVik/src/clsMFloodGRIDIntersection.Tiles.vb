' Computes flood depth by comparing a water surface raster with terrain tiles. CalcDiffGRIDTiled
' walks every feature of the configured terrain tile feature class and opens, or first builds,
' that tile's terrain grid. It subtracts the terrain from the combined water surface and keeps
' only cells where water is not below ground. It then mosaics the per-tile bands into a 0/1
' wet-area grid and a depth grid. The helpers convert a water-surface TIN to a grid for one tile,
' build an object-ID where clause for storage areas crossing a tile, and read a profile's alias.
' They share the class fields m_pApp, m_pUtils, m_pSA, m_pBP and pSbar, and ConvertWSTin2GridTile
' records its output in the m_sWSGrid fields.
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Output
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.GeoAnalyst
Imports System.Runtime.InteropServices
Imports System.IO
Imports System.Collections
Imports ESRI.ArcGIS.ADF.BaseClasses

Partial Public Class clsMFloodGRIDIntersection
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand

    ''' <summary>
    ''' Returns the mosaicked 0/1 wet-area grid and also writes the depth mosaic to the output
    ''' directory under sUniqueDepthGRIDName. A missing tile field, a tile grid that cannot be
    ''' opened or any exception shows a message box and gives Nothing.
    ''' </summary>
    Private Function CalcDiffGRIDTiled(ByVal pWSDS As IGeoDataset, ByVal sUniqueDepthGRIDName As String) As IGeoDataset
        Dim pCursor As IFeatureCursor = Nothing
        Dim pTileFeature As IFeature
        Dim pNextWSGD As IRasterDataset = Nothing
        Dim pNextMaskGD As IGeoDataset
        Dim sTileNameVal, sTilePath As String
        Dim lTileTerrainType, lTileHydroIDVal As Integer
        Dim lTileHydroID, lTileNameField, lTileDirField, lTerrainField As Integer
        Dim sTileGridName, sTileDirVal, sVal As String
        Dim pMathOp As IMathOp
        Dim pENV As IRasterAnalysisEnvironment
        Dim pWS As IWorkspace
        Dim pWF As IWorkspaceFactory
        Dim pDiffGridTile As IRaster
        Dim pRasterConversionOp As IConversionOp
        Dim pTileMaskGDS As IGeoDataset
        Dim pTileCond As IConditionalOp
        Dim pTileDiffIntersection As IGeoDataset
        Dim pNextTileDiffRB As IRasterBandCollection
        Dim pCondPos As IGeoDataset
        Dim pCondNeg As IGeoDataset
        Dim pLogicalOp As ILogicalOp
        Dim pBoolAnd As IGeoDataset
        Dim pRasterConstructOp As IRasterMakerOp
        Dim sTileTempOut As String
        Dim pSR As ISpatialReference2
        Dim pRasterGeomProc As IRasterGeometryProc
        Dim pDiffGridRB As IRasterBandCollection
        Dim pDiffGrid As IRaster
        Dim pDiffGridPoly As IRaster
        Dim pDiffDepth As IRaster
        Dim pDiffPolyRB As IRasterBandCollection
        Dim pDiffGridDS As IRasterDataset
        Dim pDiffPoly As IGeoDataset
        Dim pMapDocument As IMxDocument
        Dim pMap As IMap
        Dim iCount As Integer

        Try
            pMapDocument = m_pApp.Document
            pMap = ESRI.APWR.ApFramework.ApConfigWork.pApProgMgr.pUtils.GetMapByName(pMapDocument, GeoRasNetConfig.g_sAnalysisName)
            ' The argument is replaced by the combined water surface before anything else. The
            ' spatial reference, the analysis environments and the Minus input therefore all come
            ' from the combined surface, not the raster passed in.
            pWSDS = Me.GetCombinedWaterSurface(pWSDS, m_pSA, m_pBP, Nothing)

            ' create a workspace object for saving all new GRs
            pWF = New RasterWorkspaceFactory
            ' Both mosaics are written into this workspace, and the wet-area mosaic is reopened
            ' from the same directory by name at the end.
            pWS = pWF.OpenFromFile(GeoRasNetConfig.g_sOutDirFullName, m_pApp.hWnd)

            ' Kept from the combined water surface and handed to both Mosaic calls, so the two
            ' outputs share one spatial reference.
            pSR = pWSDS.SpatialReference

            pMathOp = New RasterMathOps

            'Set Processing Extent
            pENV = pMathOp
            Dim pWSRaster As IRasterDataset = pWSDS
            Dim pWSRasterLayer As IRaster = pWSRaster.CreateDefaultRaster
            Dim pMaskFC As IFeatureClass = GetMaskFeatureClass(m_pBP, m_pSA)
            Dim pMaskGDS As IGeoDataset = pMaskFC
            ' Each operator gets its own environment, set through SetAnalysisEnvironment2 from the
            ' same raster, mask extent and mask feature class. This keeps every intermediate
            ' raster on the same extent and cells.
            pENV = SetAnalysisEnvironment2(pENV, pWSRasterLayer, pMaskGDS.Extent.Envelope, pMaskFC, pWSRaster)
            ' pENV and pMathOp refer to the same COM object through different interfaces. The
            ' round trip is only a cast, done so the environment can be set and the operator then
            ' used for math.
            pMathOp = pENV

            'setup a constant raster maker operator
            pRasterConstructOp = New RasterMakerOp
            pENV = pRasterConstructOp
            pENV = SetAnalysisEnvironment2(pENV, pWSRasterLayer, pMaskGDS.Extent.Envelope, pMaskFC, pWSRaster)
            pRasterConstructOp = pENV

            'setup a conditional operator for intersecting with WS polygon
            pTileCond = New RasterConditionalOp
            pENV = pTileCond
            pENV = SetAnalysisEnvironment2(pENV, pWSRasterLayer, pMaskGDS.Extent.Envelope, pMaskFC, pWSRaster)
            pTileCond = pENV

            'setup the logical operators
            pLogicalOp = New RasterMathOps
            pENV = pLogicalOp
            pENV = SetAnalysisEnvironment2(pENV, pWSRasterLayer, pMaskGDS.Extent.Envelope, pMaskFC, pWSRaster)
            ' A second RasterMathOps instance is used here only through ILogicalOp, with its
            ' environment configured the same way as the others.
            pLogicalOp = pENV

            'setup a raster geometry processing operator
            pRasterGeomProc = New RasterGeometryProc

            'setup a temporary output rasters
            pDiffGridPoly = New RasterClass
            pDiffDepth = New RasterClass
            ' Both empty rasters act as band collections. Every tile appends one band to each, and
            ' Mosaic later merges those bands into a single dataset.
            pDiffGridRB = pDiffGridPoly
            pNextTileDiffRB = pDiffDepth

            ' FeatureCount with no filter counts all tiles; with none the method returns before
            ' any cursor is opened.
            If (GeoRasNetConfig.g_pTerrainTileFC.FeatureCount(Nothing) = 0) Then
                MsgBox("No features found in the tile feature class!", MsgBoxStyle.OkOnly, "Read RAS Data")
                Return Nothing
            End If

            ' A missing required field stops the whole run here, unlike GetFieldIndexes4TileLayer,
            ' which only reports it.
            lTileHydroID = GeoRasNetConfig.g_pTerrainTileFC.FindField(sTILEHYDROID)
            If (lTileHydroID < 0) Then
                MsgBox("Field with name HydroID not found in tile feature class", MsgBoxStyle.OkOnly)
                Return Nothing
            End If
            lTileNameField = GeoRasNetConfig.g_pTerrainTileFC.FindField(sTileName)
            If (lTileNameField < 0) Then
                MsgBox("Field with name TileName not found in tile feature class", MsgBoxStyle.OkOnly)
                Return Nothing
            End If
            lTileDirField = GeoRasNetConfig.g_pTerrainTileFC.FindField(sTileDir)
            If (lTileDirField < 0) Then
                MsgBox("Field with name TileDirectory not found in tile feature class", MsgBoxStyle.OkOnly)
                Return Nothing
            End If
            lTerrainField = GeoRasNetConfig.g_pTerrainTileFC.FindField(sTERRAINTYPE)
            If (lTerrainField < 0) Then
                MsgBox("Field with name TerrainType not found in tile feature class", MsgBoxStyle.OkOnly)
                Return Nothing
            End If

            ' With recycling off, each NextFeature returns its own feature object rather than one
            ' reused buffer.
            pCursor = GeoRasNetConfig.g_pTerrainTileFC.Search(Nothing, False)
            iCount = 0
            pTileFeature = pCursor.NextFeature
            Do Until pTileFeature Is Nothing
                iCount = iCount + 1
                lTileHydroIDVal = CInt(pTileFeature.Value(lTileHydroID))
                sTileNameVal = CStr(pTileFeature.Value(lTileNameField))
                sTileDirVal = CStr(pTileFeature.Value(lTileDirField))
                ' The combined path is used only as the TIN source for terrain type 1.
                sTilePath = sTileDirVal & "\" & sTileNameVal
                lTileTerrainType = CInt(pTileFeature.Value(lTerrainField))

                pSbar.Message(0) = "Subtracting terrain grid for tile " & sTileNameVal & " ..."
                ' Type 1 tiles are TINs and are converted to a grid named by the prefix plus
                ' HydroID in the output directory. A grid left from an earlier run is reused
                ' instead of being converted again. Type 0 tiles already name an existing grid by
                ' tile name and directory.
                If lTileTerrainType = 1 Then
                    sTileGridName = sGRIDPREFIX & CStr(lTileHydroIDVal)
                    pNextWSGD = m_pUtils.OpenRasterDataset(sTileGridName, GeoRasNetConfig.g_sOutDirFullName, Nothing)
                    If pNextWSGD Is Nothing Then
                        pSbar.Message(0) = "Converting terrain TIN to GRID for tile " & sTileNameVal & "..."
                        pNextWSGD = tinUtil.ConvertTINtoGrid1(m_pApp, sTilePath, GeoRasNetConfig.g_sOutDirFullName, _
                                                               sTileGridName, _
                                                               GeoRasNetConfig.g_cellSize, True, sVal, m_pTerrainGDS.Extent, pWSDS)
                        ' The conversion result is discarded and the grid is reopened from disk by
                        ' name, so a failed conversion shows up as Nothing in the check below.
                        pNextWSGD = Nothing
                        pNextWSGD = m_pUtils.OpenRasterDataset(sTileGridName, GeoRasNetConfig.g_sOutDirFullName, Nothing)
                    End If
                ElseIf lTileTerrainType = 0 Then
                    pNextWSGD = m_pUtils.OpenRasterDataset(sTileNameVal, sTileDirVal, Nothing)
                End If
                ' Any tile without an openable grid ends the whole run; bands already appended for
                ' earlier tiles are never mosaicked.
                If (pNextWSGD Is Nothing) Then
                    MsgBox("GRID at following location not found:" & vbLf & MiscUtil.FixDirectoryName(sTileDirVal) & sTileNameVal)
                    CalcDiffGRIDTiled = Nothing
                    CalcDiffGRIDTiled = Nothing
                    Exit Function
                End If

                pNextMaskGD = pNextWSGD
                'Subtracting the terrain grid from the water surface
                pDiffGridTile = pMathOp.Minus(pWSDS, pNextMaskGD)

                pCondPos = pRasterConstructOp.MakeConstant(0, False)

                'create a conditional where the diff raster is less than zero.
                pTileMaskGDS = pLogicalOp.LessThan(pDiffGridTile, pCondPos)

                'SetNull all areas where eh tile and the wsdiff raster intersect.
                pTileDiffIntersection = pTileCond.SetNull(pTileMaskGDS, pDiffGridTile)

                'convert the raster to only 0's and 1's
                pCondPos = pRasterConstructOp.MakeConstant(1, False)
                'Anding this raster with 1 sets all of the values to 0 or 1
                pCondNeg = pLogicalOp.BooleanAnd(pTileDiffIntersection, pCondPos)

                pDiffGrid = pCondNeg

                ' Each tile contributes one band to each collection, in cursor order, and the two
                ' collections stay paired band for band.
                pDiffGridRB.AppendBands(pCondNeg)
                pNextTileDiffRB.AppendBands(pTileDiffIntersection)
                pTileFeature = pCursor.NextFeature()
            Loop

            'Mosaic the raster from all tiles into one raster.
            sTileTempOut = m_pUtils.GetUniqueFileName(GeoRasNetConfig.g_sOutDirFullName, "poly")
            ' The wet-area mosaic gets a unique name built from "poly" so earlier outputs are not
            ' overwritten. The depth mosaic takes the caller's name unchanged. Both use the
            ' configured cell size.
            pRasterGeomProc.Mosaic(sTileTempOut, pWS, "GRID", GeoRasNetConfig.g_cellSize, pSR, pDiffGridPoly)
            pRasterGeomProc.Mosaic(sUniqueDepthGRIDName, pWS, "GRID", GeoRasNetConfig.g_cellSize, pSR, pDiffDepth)

            'return the poly dataset of the diff raster
            pDiffGridDS = Me.m_pUtils.OpenRasterDataset(sTileTempOut, GeoRasNetConfig.g_sOutDirFullName, Nothing)
            pDiffPoly = pDiffGridDS
            CalcDiffGRIDTiled = pDiffPoly

        Catch ex As System.Exception
            CalcDiffGRIDTiled = Nothing
            MsgBox(ex.ToString, , m_sTitle)
        Finally
            ' The cursor is released explicitly so the COM cursor does not keep holding the tile
            ' feature class after success, an early return or an exception.
            If Not pCursor Is Nothing Then
                MiscUtil.ReleaseComObject(pCursor)
                pCursor = Nothing
            End If
            pCursor = Nothing
            pTileFeature = Nothing
            pDiffPoly = Nothing
            pNextWSGD = Nothing
            pNextMaskGD = Nothing
            pMathOp = Nothing
            pENV = Nothing
            pWS = Nothing
            pWF = Nothing
            pDiffGridTile = Nothing
            pRasterConversionOp = Nothing
            pTileMaskGDS = Nothing
            pTileCond = Nothing
            pDiffPolyRB = Nothing
            pCondNeg = Nothing
            pBoolAnd = Nothing
            pLogicalOp = Nothing
            pCondPos = Nothing
            pRasterConstructOp = Nothing
            pTileDiffIntersection = Nothing
            pSR = Nothing
            pRasterGeomProc = Nothing
            pDiffGridRB = Nothing
            pDiffGridPoly = Nothing
            pDiffGrid = Nothing
            pDiffGridDS = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Fills the four ByRef indexes in order and stops at the first missing field after a message
    ''' box. That index is left negative and later ones keep whatever the caller passed in.
    ''' Exceptions are swallowed, so the caller has to test each index for a value below zero.
    ''' </summary>
    Private Sub GetFieldIndexes4TileLayer(ByVal FC As IFeatureClass, ByRef iTileHydroID As Integer, _
                                        ByRef iTileName As Integer, ByRef iTileLocation As Integer, _
                                        ByRef iTerrainType As Integer)

        Try
            iTileHydroID = FC.FindField(sTILEHYDROID)
            If (iTileHydroID < 0) Then
                MsgBox("Field with name HydroID not found in tile feature class", MsgBoxStyle.OkOnly)
                Exit Sub
            End If
            iTileName = FC.FindField(sTileName)
            If (iTileName < 0) Then
                MsgBox("Field with name TileName not found in tile feature class", MsgBoxStyle.OkOnly)
                Exit Sub
            End If
            iTileLocation = FC.FindField(sTileDir)
            If (iTileLocation < 0) Then
                MsgBox("Field with name TileDirectory not found in tile feature class", MsgBoxStyle.OkOnly)
                Exit Sub
            End If
            iTerrainType = FC.FindField(sTERRAINTYPE)
            If (iTerrainType < 0) Then
                MsgBox("Field with name TerrainType not found in tile feature class", MsgBoxStyle.OkOnly)
                Exit Sub
            End If
        Catch e As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Converts the profile's water-surface TIN to a grid limited to the tile feature's extent and
    ''' aligned with pSnapRasterDataset. It records the grid's name, directory and full name in the
    ''' m_sWSGrid fields. Although optional, pSnapRasterDataset is read at once for its spatial
    ''' reference, so Nothing raises an error that the Catch turns into a message box and a Nothing
    ''' result.
    ''' </summary>
    Private Function ConvertWSTin2GridTile(ByVal pFeature As IFeature, ByVal pApp As IApplication, _
                                           ByVal iTileHydroIDVal As Integer, ByVal sGridDir As String, _
                                           ByVal sProfileName As String, ByVal iGridSize As Double, _
                                           Optional ByVal bPersistent As Boolean = False, _
                                           Optional ByVal pExtentDataset As IEnvelope = Nothing, _
                                           Optional ByVal pSnapRasterDataset As IRasterDataset = Nothing) As IGeoDataset
        Dim pHydCursor As IFeatureCursor = Nothing
        Dim pCursor As IFeatureCursor = Nothing
        Dim pWSGridDS As IGeoDataset
        Dim pOut As IGeoDataset
        Dim pDiffWSGridDS As IRasterDataset
        Dim pRasterDS As IGeoDataset
        Dim pMathOp As IMathOp
        Dim pENV As IRasterAnalysisEnvironment
        Dim pWS As IWorkspace
        Dim pWF As IWorkspaceFactory
        Dim pDiffGrid As IRaster
        Dim pRasterConversionOp As IConversionOp
        Dim pMaskGDS As IGeoDataset
        Dim pCond As IConditionalOp
        Dim pDiffGridRB As IRasterBandCollection
        Dim pCondNeg As IGeoDataset
        Dim pCondPos As IGeoDataset
        Dim pLogicalOp As ILogicalOp
        Dim pBoolAnd As IGeoDataset
        Dim pRasterConstructOp As IRasterMakerOp
        Dim sTempDir As String
        Dim pSR As ISpatialReference2
        Dim sMsg As String

        Try

            'First check to see if a Water Surface GRID already exists
            m_sWSGridName = "w" & sProfileName & "_" & iTileHydroIDVal
            m_sWSGridDir = sGridDir
            m_sWSGridFullname = MiscUtil.FixDirectoryName(m_sWSGridDir) & m_sWSGridName

            pWF = New RasterWorkspaceFactory
            pWS = pWF.OpenFromFile(sGridDir, m_pApp.hWnd)

            pRasterDS = pSnapRasterDataset
            pSR = pRasterDS.SpatialReference
            pWSGridDS = m_pUtils.OpenRasterDataset(m_sWSGridName, m_sWSGridDir, Nothing)
            ' When a grid with the base name already exists, a unique name is taken in the same
            ' directory, so the conversion below still runs and writes a new grid beside the old
            ' one.
            If (Not pWSGridDS Is Nothing) Then
                m_sWSGridName = m_pUtils.GetUniqueFileName(m_sWSGridDir, m_sWSGridName)
            End If
            pSbar.Message(0) = "Converting water surface TIN to GRID for tile with HydroID " & iTileHydroIDVal & "..."
            ' Whatever extent the caller passed is replaced by the tile feature's own extent.
            pExtentDataset = pFeature.Extent
            ' The TIN is read from the output directory under "t" plus the profile name, for
            ' example tPF1.
            sTempDir = MiscUtil.FixDirectoryName(GeoRasNetConfig.g_sOutDirFullName) & "t" & sProfileName
            pWSGridDS = tinUtil.ConvertTINtoGrid1(m_pApp, sTempDir, m_sWSGridDir, m_sWSGridName, GeoRasNetConfig.g_cellSize, True, "", pExtentDataset, pSnapRasterDataset)
            pWSGridDS = Nothing
            ' Success is judged by whether the new grid can be reopened from disk, not by the
            ' value the conversion returned.
            pWSGridDS = m_pUtils.OpenRasterDataset(m_sWSGridName, m_sWSGridDir, Nothing)

            If (Not pWSGridDS Is Nothing) Then
                sMsg = "Water surface grid created for tile with HydroID " & iTileHydroIDVal
            Else
                sMsg = "Failed to create water surface grid for tile with HydroID " & iTileHydroIDVal
            End If
            ' The outcome is logged to the message grid and stream whether the conversion worked
            ' or not.
            Call MiscUtil.WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, sMsg)

            ConvertWSTin2GridTile = pWSGridDS
        Catch ex As System.Exception
            MsgBox("Failed to convert water surface TIN to grid!" & vbLf & ex.ToString, , m_sTitle)
            ConvertWSTin2GridTile = Nothing

        Finally
            If Not pHydCursor Is Nothing Then
                MiscUtil.ReleaseComObject(pHydCursor)
                pHydCursor = Nothing
            End If
            If Not pCursor Is Nothing Then
                MiscUtil.ReleaseComObject(pCursor)
                pCursor = Nothing
            End If
            pFeature = Nothing
            pOut = Nothing
            pDiffWSGridDS = Nothing
            pRasterDS = Nothing
            pMathOp = Nothing
            pENV = Nothing
            pWS = Nothing
            pWF = Nothing
            pDiffGrid = Nothing
            pRasterConversionOp = Nothing
            pMaskGDS = Nothing
            pCond = Nothing
            pDiffGridRB = Nothing
            pCondNeg = Nothing
            pCondPos = Nothing
            pLogicalOp = Nothing
            pBoolAnd = Nothing
            pRasterConstructOp = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns an object-ID where clause for storage areas in m_pSA that intersect the tile. It
    ''' returns Nothing without any message when no area intersects, when the ID list comes back
    ''' Nothing, or on any exception.
    ''' </summary>
    Private Function GetWhereClause4StorageAreasInTile(ByVal pTileFeature As IFeature) As String
        Dim pSFilter As ISpatialFilter, pCursor As IFeatureCursor
        Dim pWhereClause As String
        Dim alObjIDs As ArrayList
        Dim lOIDPos As Integer

        Try
            pSFilter = New SpatialFilterClass
            With pSFilter
                ' ShapeCopy gives the filter its own geometry, so the tile feature's shape is not
                ' shared with the query.
                .Geometry = pTileFeature.ShapeCopy
                .GeometryField = "SHAPE"
                .SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects
            End With
            ' Counting first lets a tile with no storage areas return before a cursor is opened.
            If (m_pSA.FeatureCount(pSFilter) = 0) Then
                GetWhereClause4StorageAreasInTile = Nothing
                Exit Function
            End If

            pCursor = m_pSA.Search(pSFilter, False)
            ' The OID field position is found by name so that the list collects object IDs, which
            ' the clause then matches on the same field.
            lOIDPos = m_pSA.Fields.FindField(m_pSA.OIDFieldName)
            alObjIDs = MiscUtil.Cursor2ArrayList(pCursor, lOIDPos)
            If (alObjIDs Is Nothing) Then
                GetWhereClause4StorageAreasInTile = Nothing
                Exit Function
            End If
            pWhereClause = MiscUtil.CreateWhereClauseNumber(alObjIDs, m_pSA.OIDFieldName)
            GetWhereClause4StorageAreasInTile = pWhereClause
        Catch ex As System.Exception
            GetWhereClause4StorageAreasInTile = Nothing
            Exit Function
        Finally
            If Not pCursor Is Nothing Then
                MiscUtil.ReleaseComObject(pCursor)
                pCursor = Nothing
            End If
        End Try
    End Function

    ''' <summary>
    ''' Looks up the alias for a profile in the profile table. It gives an empty string when the
    ''' table or alias field is missing or no row matches, and also on any exception, after a
    ''' message box. Only the first matching row is read.
    ''' </summary>
    Private Function GetWaterGRIDAlias(ByVal sProfileName As String) As String
        Dim sAlias As String
        Dim pWSP As IFeatureWorkspace
        Dim lTempAliasField As Integer
        Dim pCursor As ICursor
        Dim pQFilter As IQueryFilter
        Dim pRow As IRow

        Try
            pWSP = CType(GeoRasNetConfig.g_pXSectionFC, IDataset).Workspace
            If (GeoRasNetConfig.g_pProfileTable Is Nothing) Then
                GetWaterGRIDAlias = ""
                Exit Function
            End If
            lTempAliasField = GeoRasNetConfig.g_pProfileTable.FindField(ccAlias)
            If lTempAliasField < 0 Then
                GetWaterGRIDAlias = ""
                Exit Function
            End If

            pQFilter = New QueryFilter
            ' Single quotes in the profile name are doubled so the SQL literal stays intact; A'1
            ' becomes 'A''1'.
            pQFilter.WhereClause = "Profile = '" & Replace(sProfileName, "'", "''") & "'"
            If (Not GeoRasNetConfig.g_pProfileTable Is Nothing) Then
                pCursor = GeoRasNetConfig.g_pProfileTable.Search(pQFilter, False)
                pRow = pCursor.NextRow
                If (Not pRow Is Nothing) Then
                    ' CStr on a null field value raises an error, which the Catch turns into an
                    ' empty string and a message box.
                    sAlias = CStr(pRow.Value(lTempAliasField))
                    GetWaterGRIDAlias = sAlias
                Else
                    GetWaterGRIDAlias = ""
                End If
            End If
        Catch ex As System.Exception
            GetWaterGRIDAlias = ""
            MsgBox(ex.ToString, , m_sTitle)
        Finally
            If Not pCursor Is Nothing Then
                MiscUtil.ReleaseComObject(pCursor)
                pCursor = Nothing
            End If
        End Try
    End Function
End Class
