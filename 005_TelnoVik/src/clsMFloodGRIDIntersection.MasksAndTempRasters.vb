' Builds the polygon mask feature class that limits raster work, deletes temporary rasters and
' folders, adds rasters to the map, and mosaics a tile's water-surface grid with a storage-area
' grid. Both mask builders find the mask class by ccMask in the feature dataset of the
' bounding-polygon class, empty it, refill it inside an edit session and store the result in
' m_pMaskFC. GetCombinedWaterSurface4Tile builds the tile mask twice: first clipped to the
' profile's bounding polygon, then as the whole tile. Shared state includes m_pMaskFC, m_pBP,
' m_sProfileName, m_sWSGridDir and m_sWSGridName.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.catalogUI
Imports System.Windows.Forms
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Geodatabase
Imports System.IO
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataManagementTools
Imports ESRI.ArcGIS.Geoprocessor
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.CartoUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.ArcScene
Imports ESRI.ArcGIS.SpatialAnalyst
Imports System.Data.OleDb
Imports ESRI.APWR.ApFramework
Imports ESRI.APWR.GISXDE.Utils
Imports ESRI.APWR.GISXDE.ArcGISCommun
Imports ESRI.APWR.GISXDE
Imports ESRI.ArcGIS.ADF.BaseClasses


Partial Public Class clsMFloodGRIDIntersection
    Inherits BaseCommand

    ''' <summary>
    ''' Refills the mask with copies of the pBP shapes whose Profile equals m_sProfileName, then
    ''' with every pSA feature when pSA is given. On success the edits are saved and the class is
    ''' also kept in m_pMaskFC. On an exception the edits are discarded, a message is shown and
    ''' Nothing is returned.
    ''' </summary>
    Private Function GetMaskFeatureClass(ByVal pBP As IFeatureClass, ByVal pSA As IFeatureClass) As IFeatureClass
        Dim outFeatureClass As IFeatureClass
        Dim pOutDS As IDataset
        Dim pOutFD As IFeatureDataset
        Dim pWorkspaceEdit As IWorkspaceEdit
        Dim pSAFeatureCursor As IFeatureCursor = Nothing
        Try
            If pBP Is Nothing Then
                Return Nothing
            End If
            ' pBP must sit in a feature dataset, because the mask class is looked up in that
            ' dataset and edited through its workspace.
            pOutFD = pBP.FeatureDataset
            pOutDS = pOutFD
            Dim pWS As IWorkspace = pOutFD.Workspace
            pWorkspaceEdit = pWS
            ' Editing starts only when it is not already active, and False means no undo/redo.
            ' StopEditing later runs either way, so it also ends a session this method did not
            ' open.
            If Not pWorkspaceEdit.IsBeingEdited Then
                pWorkspaceEdit.StartEditing(False)
            End If
            outFeatureClass = m_pUtils.GetpFeatureClass(pOutDS, ccMask)
            If Not outFeatureClass Is Nothing Then
                Dim pMaskTable As ITable = outFeatureClass
                ' Deleting every row leaves the mask holding only the shapes inserted by this
                ' call.
                pMaskTable.DeleteSearchedRows(Nothing)
            Else
            End If
            pOutDS = outFeatureClass
            Dim pQF As IQueryFilter = New QueryFilterClass
            ' Doubling single quotes keeps the SQL literal valid. For example, profile 1'a becomes
            ' Profile = '1''a'.
            pQF.WhereClause = "Profile = '" & Replace(m_sProfileName, "'", "''") & "'"
            pSAFeatureCursor = pBP.Search(pQF, False)
            'Insert feature into Mask Feature Class here
            Dim pFLoad As IFeatureClassLoad
            pFLoad = outFeatureClass
            ' Load-only mode speeds up the bulk insert. It is switched off before the edits are
            ' saved.
            pFLoad.LoadOnlyMode = True
            Dim pF As IFeature
            Dim pBPFeature As IFeature
            pBPFeature = pSAFeatureCursor.NextFeature
            Do Until pBPFeature Is Nothing
                pF = outFeatureClass.CreateFeature
                ' ShapeCopy gives each mask feature its own geometry, independent of the source
                ' feature.
                pF.Shape = pBPFeature.ShapeCopy
                pF.Store()
                pBPFeature = pSAFeatureCursor.NextFeature
            Loop
            ' The cursor is released before the variable is reused for pSA. If an exception
            ' occurs, Finally releases whichever cursor is still held.
            MiscUtil.ReleaseComObject(pSAFeatureCursor)
            pSAFeatureCursor = Nothing
            If Not pSA Is Nothing Then
                'Insert storage area features into Mask Feature Class here
                pSAFeatureCursor = pSA.Search(Nothing, False)
                pBPFeature = pSAFeatureCursor.NextFeature
                Do Until pBPFeature Is Nothing
                    pF = outFeatureClass.CreateFeature
                    pF.Shape = pBPFeature.ShapeCopy
                    pF.Store()
                    pBPFeature = pSAFeatureCursor.NextFeature
                Loop
                MiscUtil.ReleaseComObject(pSAFeatureCursor)
                pSAFeatureCursor = Nothing
            End If
            pFLoad.LoadOnlyMode = False
            If Not pWorkspaceEdit Is Nothing Then
                pWorkspaceEdit.StopEditing(True)
            End If
            If outFeatureClass Is Nothing Then
                MsgBox("Failed to create mask feature class!")
                Return Nothing
            End If
            m_pMaskFC = outFeatureClass
            Return outFeatureClass
        Catch ex As Exception
            If Not pWorkspaceEdit Is Nothing Then
                pWorkspaceEdit.StopEditing(False)
            End If
            MsgBox("Failed to create mask feature class!" & vbLf & ex.ToString)
            Return Nothing
        Finally
            If Not pSAFeatureCursor Is Nothing Then
                MiscUtil.ReleaseComObject(pSAFeatureCursor)
                pSAFeatureCursor = Nothing
            End If
        End Try
    End Function
    ''' <summary>
    ''' Builds a one-polygon mask for a tile. With IsMaskTilePolygon True the polygon is the
    ''' simplified tile shape. Otherwise it is the intersection of the tile with the first bounding
    ''' polygon in pBPFC whose Profile equals sProfilename. The mask class and edit workspace come
    ''' from pBPFC's feature dataset, not from the tile's class.
    ''' </summary>
    Private Function GetMaskFeatureClass4Tile(ByVal pTileFeature As IFeature, ByVal sProfilename As String, ByVal pBPFC As IFeatureClass, Optional ByVal IsMaskTilePolygon As Boolean = False) As IFeatureClass
        'Copy feature for current flow to construct Mask feature class for tile
        Dim pTileFC As IFeatureClass
        Dim outFeatureClass As IFeatureClass
        Dim pOutDS As IDataset
        Dim pOutFD As IFeatureDataset
        Dim pWorkspaceEdit As IWorkspaceEdit
        Dim pSAFeatureCursor As IFeatureCursor = Nothing
        Try
            If Not pTileFeature Is Nothing Then
                pTileFC = pTileFeature.Class
            Else
                Return Nothing
            End If
            If pBPFC Is Nothing Then
                Return Nothing
            End If
            pOutFD = pBPFC.FeatureDataset
            pOutDS = pOutFD
            Dim pWS As IWorkspace = pOutFD.Workspace
            pWorkspaceEdit = pWS
            If Not pWorkspaceEdit.IsBeingEdited Then
                pWorkspaceEdit.StartEditing(False)
            End If
            outFeatureClass = m_pUtils.GetpFeatureClass(pOutDS, ccMask)
            If Not outFeatureClass Is Nothing Then
                Dim pMaskTable As ITable = outFeatureClass
                ' The RowCount check skips the delete when the mask is already empty.
                If pMaskTable.RowCount(Nothing) > 0 Then pMaskTable.DeleteSearchedRows(Nothing)
            Else
            End If
            pOutDS = outFeatureClass

            ' Topological operators need simple geometry. Setting IsKnownSimple False makes
            ' Simplify actually check and repair the shape before Intersect.
            Dim pTileTopoOp As ITopologicalOperator2 = pTileFeature.ShapeCopy
            With pTileTopoOp
                .IsKnownSimple = False
                .Simplify()
            End With
            Dim pQF As IQueryFilter = New QueryFilterClass
            pQF.WhereClause = "Profile = '" & Replace(sProfilename, "'", "''") & "'"
            pSAFeatureCursor = pBPFC.Search(pQF, False)
            ' Only the first matching bounding polygon is used. If none matches, the feature is
            ' Nothing, ShapeCopy throws, and the Catch block discards the edits and returns
            ' Nothing.
            Dim pBoundingPolyFeature As IFeature = pSAFeatureCursor.NextFeature
            Dim pTopoOp As ITopologicalOperator2 = pBoundingPolyFeature.ShapeCopy
            With pTopoOp
                .IsKnownSimple = False
                .Simplify()
            End With
            Dim pGeometry1 As IGeometry
            If IsMaskTilePolygon Then
                pGeometry1 = pTileTopoOp
            Else
                ' Asking for dimension 2 returns a polygon. Shapes that do not overlap give an
                ' empty geometry, which is handled just below.
                pGeometry1 = pTileTopoOp.Intersect(pTopoOp, esriGeometryDimension.esriGeometry2Dimension)
                If pGeometry1.IsEmpty Then
                    MsgBox("Failed to find intersection of bounding polygon and tile feature OID " & pTileFeature.OID)
                    ' The edits are discarded before returning early; Finally still releases the
                    ' cursor.
                    If Not pWorkspaceEdit Is Nothing Then
                        pWorkspaceEdit.StopEditing(False)
                    End If
                    Return Nothing
                End If
            End If
            'Insert feature into Mask Feature Class here
            Dim pF As IFeature
            pF = outFeatureClass.CreateFeature
            pF.Shape = pGeometry1
            pF.Store()
            If Not pWorkspaceEdit Is Nothing Then
                pWorkspaceEdit.StopEditing(True)
            End If
            m_pMaskFC = outFeatureClass
            Return outFeatureClass
        Catch ex As Exception
            If Not pWorkspaceEdit Is Nothing Then
                pWorkspaceEdit.StopEditing(False)
            End If
            MsgBox("Failed to create mask feature class" & vbLf & ex.ToString)
            Return Nothing
        Finally
            If Not pSAFeatureCursor Is Nothing Then
                MiscUtil.ReleaseComObject(pSAFeatureCursor)
                pSAFeatureCursor = Nothing
            End If
        End Try
    End Function
    ''' <summary>
    ''' Branches on GeoRasNetConfig.g_bIsTiled. Each step sits in its own Try, so a failure in one
    ''' step stops only that step. Name filters match case-insensitively anywhere in the raster
    ''' name.
    ''' </summary>
    Private Sub RemoveTempRasters(ByVal isTiled As Boolean, Optional ByVal sProfilename As String = Nothing)
        Dim pRasWS As IRasterWorkspace = Nothing
        Dim pWSFactory As IWorkspaceFactory = New RasterWorkspaceFactory
        Try
            pRasWS = pWSFactory.OpenFromFile(GeoRasNetConfig.g_sOutDirFullName, 0)
            Me.RemoveRastersWildCard(pRasWS, "raster")
        Catch ex As Exception

        End Try
        Try
            If GeoRasNetConfig.g_bIsTiled Then
                pWSFactory = New RasterWorkspaceFactory
                ' In tiled mode, nothing beyond the first step runs unless a profile name is
                ' given. Because matching is by substring, the filter "s" removes every raster in
                ' the profile folder whose name contains an S.
                If Not sProfilename Is Nothing Then
                    pRasWS = pWSFactory.OpenFromFile(MiscUtil.FixDirectoryName(GeoRasNetConfig.g_sOutDirFullName) & sProfilename, 0)
                    RemoveRastersWildCard(pRasWS, "s")
                    RemoveRastersWildCard(pRasWS, "w")
                    Me.RemoveRastersWildCard(pRasWS, "raster")
                    pRasWS = pWSFactory.OpenFromFile(GeoRasNetConfig.g_sOutDirFullName, 0)
                    Me.RemoveRastersWildCard(pRasWS, "raster")
                End If
            End If
            ' Non-tiled runs clean only the output folder, removing names containing wsgrid or
            ' raster.
            If Not GeoRasNetConfig.g_bIsTiled Then
                pRasWS = pWSFactory.OpenFromFile(GeoRasNetConfig.g_sOutDirFullName, 0)
                Me.RemoveRastersWildCard(pRasWS, "wsgrid")
                Me.RemoveRastersWildCard(pRasWS, "raster")
            End If
        Catch ex As Exception
        Finally
            pRasWS = Nothing
            pWSFactory = Nothing
        End Try

    End Sub
    ''' <summary>
    ''' Deletes the raster datasets in the workspace whose upper-cased name contains the upper-cased
    ''' filter, or all of them when the filter is empty. It returns how many were deleted. For
    ''' example, with filter raster, a dataset named wsRaster1 becomes WSRASTER1, contains RASTER
    ''' and is deleted. A Nothing workspace leaves the Try at once, so the function returns the
    ''' Integer default 0.
    ''' </summary>
    Private Function RemoveRastersWildCard( _
                        Optional ByVal pRasterWorkspace As IRasterWorkspace = Nothing, _
                        Optional ByVal sNameFilter As String = "") As Integer
        Dim deleteCount As Integer
        Dim sMsg As String
        Try
            If pRasterWorkspace Is Nothing Then Exit Try
            If Not pRasterWorkspace Is Nothing Then
                Dim DSEnum As IEnumDataset
                Dim pWS As IWorkspace = pRasterWorkspace
                DSEnum = pWS.Datasets(esriDatasetType.esriDTRasterDataset)
                Dim pDS As IDataset
                pDS = DSEnum.Next
                If sNameFilter <> "" Then
                    sNameFilter = UCase(sNameFilter)

                End If
                Do Until pDS Is Nothing
                    Dim bDelete As Boolean = False
                    If sNameFilter = "" Then
                        bDelete = True
                    Else
                        If (InStr(UCase(pDS.Name), sNameFilter) > 0) Then
                            bDelete = True
                        End If
                    End If
                    ' Errors are caught per dataset, so one raster that fails to delete does not
                    ' stop the loop.
                    Try
                        If (bDelete) Then
                            ' Datasets that report they cannot be deleted are skipped and not
                            ' counted.
                            If pDS.CanDelete Then
                                pDS.Delete()
                                deleteCount += 1
                            End If

                        End If
                    Catch ex As Exception
                    End Try
                    pDS = DSEnum.Next
                Loop
            End If


            Return deleteCount
        Catch ex As Exception
        End Try
    End Function
    ''' <summary>
    ''' Recursively deletes the subfolders of dirpath whose names start with wildcard. For example,
    ''' tmp matches tmp1 and tmpA. Failures for a single folder, or for the listing as a whole, are
    ''' swallowed.
    ''' </summary>
    Private Sub DeleteDirWildCard(ByVal dirpath As String, ByVal wildcard As String)
        Try
            dirpath = MiscUtil.FixDirectoryName(dirpath)
            Dim paths() As String = Directory.GetDirectories(dirpath, wildcard & "*")
            Dim dir As String
            For Each dir In paths
                Try
                    Directory.Delete(dir, True)
                Catch ex As Exception
                End Try
            Next
        Catch ex As Exception
        End Try


    End Sub
    ''' <summary>
    ''' Adds a raster layer to the map through m_pUtils. It accepts either a raster object or a
    ''' raster dataset, which is turned into its default raster.
    ''' </summary>
    Private Sub AddRaster2Map(ByVal pGDS As IGeoDataset, Optional ByVal sName As String = "")
        Try
            Dim pGeoDS As IRasterDataset
            Dim pR As IRaster
            ' IRaster is tested first so a raster object is used as it is. Only other datasets are
            ' treated as raster datasets.
            If TypeOf pGDS Is IRaster Then
                pR = pGDS
            ElseIf TypeOf pGDS Is IGeoDataset Then
                ' Assigning to IRasterDataset is a cast. A dataset that is not a raster dataset
                ' throws, and the error is shown in a message box.
                pGeoDS = pGDS
                pR = pGeoDS.CreateDefaultRaster
            End If
            If sName = "" Then
                m_pUtils.AddRasterLayer(m_pApp, pR, "", True, True)
            Else
                m_pUtils.AddRasterLayer(m_pApp, pR, sName, True, True)
            End If
        Catch ex As Exception
            MsgBox(ex.ToString, , "AddRaster2Map")
        End Try
    End Sub
    ''' <summary>
    ''' Follows the steps listed below: it clips the water surface to the tile-and-bounding-polygon
    ''' mask, then mosaics it with the storage raster over the full tile. The mask is rebuilt from
    ''' m_pBP and m_sProfileName, and the passed pMaskFC is replaced. It returns pWSDS unchanged
    ''' when there is no storage raster, the reopened mosaic on success, and Nothing on error.
    ''' </summary>
    Private Function GetCombinedWaterSurface4Tile( _
                    ByVal pTileFeature As IFeature, _
                    ByVal pMaskFC As IFeatureClass, _
                    ByVal pWSDS As IGeoDataset, _
                    ByVal pSA As IFeatureClass, _
                    ByVal pBP As IFeatureClass, _
                    Optional ByVal pQF As IQueryFilter = Nothing) As IGeoDataset
        'Function to return mosaiced water surface grid over new terrain
        'Overview:
        '     Recreate mask boundary polygon feature class
        '     Create constant raster from mask boundary polygon
        '     Clip raster of water surface to mask boundary
        '     Create storage raster
        '     Create mosaic raster for area over which water incise new terrain
        '     Mosaic rasters from 2 above steps.
        Dim pMxDocument As IMxDocument
        Dim pMap As IMap
        Dim pFlowLayer As IFeatureLayer
        Dim pWS As IWorkspace
        Dim pFDS As IFeatureDataset
        Dim pFeatureClass As IFeatureClass
        Dim pWSpaceFactory As IWorkspaceFactory
        Dim sRasSupportFiles As String
        Dim pReclassRaster1 As IGeoDataset
        Dim pReclassRaster2 As IGeoDataset
        Dim pRasterAnalEnv As IRasterAnalysisEnvironment
        Dim pLogicalOp As ILogicalOp
        Dim pRasterMakerOp As IRasterMakerOp
        Dim pEnv1 As IEnvelope
        Dim pGDS1 As IGeoDataset
        Dim pConditionalOp As IConditionalOp
        Dim pRasterDS As IRasterDataset
        Dim pRaster As IRaster
        Dim pGDS2 As IGeoDataset
        Dim pRasDS As IRasterDataset
        Dim pRasBandCol As IRasterBandCollection
        Dim pRaster2 As IRaster
        Dim pRasterDS2 As IRasterDataset
        Dim pRasterGeomProc As IRasterGeometryProc
        Dim pOutputSR As ISpatialReference
        Try

            If bLogFileExists Then
                MiscUtil.WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Start getting extent of tile polygon for profile " & m_sProfileName)
            End If

            ' The first mask is the tile intersected with the profile's bounding polygon. The
            ' water surface is read against an environment built from this mask and the tile
            ' extent.
            m_pMaskFC = Me.GetMaskFeatureClass4Tile(pTileFeature, m_sProfileName, m_pBP, False)
            pMaskFC = m_pMaskFC
            pGDS1 = pMaskFC
            pEnv1 = pTileFeature.Extent
            pRasDS = pWSDS
            pRaster2 = pRasDS.CreateDefaultRaster
            ' The returned environment is kept, and its extent is widened again before the mosaic.
            pRasterAnalEnv = Me.SetAnalysisEnvironment1(pRaster2, pEnv1, pGDS1, pRasDS)
            pRasterMakerOp = New RasterMakerOp
            pReclassRaster1 = pRasterMakerOp.MakeConstant(0, False)
            pReclassRaster2 = pRasterMakerOp.MakeConstant(0, False)

            pConditionalOp = New RasterConditionalOp
            ' Con(condition, true, false) with a constant 0 condition always takes the false
            ' branch. For example, a cell with condition 0 gets the pWSDS value there, so the
            ' result is the water surface as produced under the current analysis settings.
            Dim pGDSws As IGeoDataset = pConditionalOp.Con(pReclassRaster1, pReclassRaster1, pWSDS)
            If bLogFileExists Then
                MiscUtil.WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Water surface grid obtained for tile feature polygon for profile " & m_sProfileName)
            End If
            Dim sName As String = pSA.AliasName
            ' The storage raster is looked up by the storage-area class alias, the output folder,
            ' the profile and the optional filter. A Nothing result means there is nothing to
            ' combine.
            Dim pGDSsr As IGeoDataset = Me.GetStorageRaster( _
                                            sName, _
                                            GeoRasNetConfig.g_sOutDirFullName, _
                                            m_sProfileName, _
                                            pQF)
            If Not pGDSsr Is Nothing Then
                If bLogFileExists Then
                    MiscUtil.WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Storage area grid obtained for profile " & m_sProfileName)
                    MiscUtil.WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Starting to combine water surface and storage grid for profile " & m_sProfileName)
                End If
            Else
                Return pWSDS
            End If
            ' The second mask is the whole simplified tile, and the environment is rebuilt with it
            ' for the mosaic step.
            m_pMaskFC = Me.GetMaskFeatureClass4Tile(pTileFeature, m_sProfileName, m_pBP, True)
            pMaskFC = m_pMaskFC
            pGDS1 = pMaskFC
            pEnv1 = pTileFeature.Extent
            pRasDS = pWSDS
            pRaster2 = pRasDS.CreateDefaultRaster
            pRasterAnalEnv = Me.SetAnalysisEnvironment1(pRaster2, pEnv1, pGDS1, pRasDS)
            pOutputSR = pWSDS.SpatialReference
            pWSpaceFactory = New RasterWorkspaceFactory
            ' The mosaic is written to the m_sWSGridDir workspace; the application window handle
            ' is passed to OpenFromFile.
            pWS = pWSpaceFactory.OpenFromFile(m_sWSGridDir, m_pApp.hWnd)
            pRasterGeomProc = New RasterGeometryProc
            pRaster = New Raster
            pRasBandCol = pRaster
            If bLogFileExists Then
                MiscUtil.WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "New empty mosaic raster created for profile " & m_sProfileName)
            End If
            ' The bands are appended in this order: water surface first, storage raster second.
            pRasBandCol.AppendBands(pGDSws)
            If bLogFileExists Then
                MiscUtil.WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Water surface grid added to mosaic raster for profile " & m_sProfileName)
            End If
            pRasBandCol.AppendBands(pGDSsr)
            If bLogFileExists Then
                MiscUtil.WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Storage raster added to mosaic raster for profile " & m_sProfileName)
            End If
            ' The unique name is stored back in m_sWSGridName, so later calls start from the name
            ' used here.
            Dim sOutRaster As String = m_pUtils.GetUniqueFileName(m_sWSGridDir, m_sWSGridName)
            m_sWSGridName = sOutRaster
            ' MaxOf makes the analysis extent at least as large as the water-surface extent.
            pRasterAnalEnv.SetExtent( _
                esriRasterEnvSettingEnum.esriRasterEnvMaxOf, _
                pGDSws.Extent)
            ' Writes a GRID with the configured cell size and the water surface's spatial
            ' reference.
            pRasterGeomProc.Mosaic(sOutRaster, pWS, "GRID", GeoRasNetConfig.g_cellSize, pOutputSR, pRaster)
            If bLogFileExists Then
                MiscUtil.WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Mosaic raster saved at " & sOutRaster)
            End If
            ' The result is reopened by name from the profile subfolder of the output folder. The
            ' lookup finds the new grid only when m_sWSGridDir is that folder.
            pGDS2 = m_pUtils.OpenRasterDataset(sOutRaster, IO.Path.Combine(GeoRasNetConfig.g_sOutDirFullName, m_sProfileName), Nothing)

            If bLogFileExists Then
                MiscUtil.WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Reference to water surface grid mosaiced with storage area obtained for profile " & m_sProfileName)
            End If
            Return pGDS2

        Catch ex As Exception
            ' A failure is both shown in a message box and written to the log, without checking
            ' bLogFileExists.
            MsgBox("Failed to mosaic water surface grid with storage area grid for tile OID " & pTileFeature.OID & " for profile " & m_sProfileName)
            MiscUtil.WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Failed to mosaic water surface grid with storage area grid for tile OID " & pTileFeature.OID & " for profile " & m_sProfileName)
            Return Nothing
        Finally
            ' Finally only drops references; no COM objects are released here.
            pOutputSR = Nothing
            pWSpaceFactory = Nothing
            pWS = Nothing
            pRasterGeomProc = Nothing
            pRaster = Nothing
            pRasBandCol = Nothing
            pConditionalOp = Nothing
            pRasterMakerOp = Nothing
            pReclassRaster1 = Nothing
        End Try
    End Function

End Class
