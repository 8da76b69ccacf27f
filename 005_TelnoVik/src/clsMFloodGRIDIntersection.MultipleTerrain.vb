' Builds the flood depth outputs for one profile when the terrain is split into tiles, and
' provides helpers that add a grid file to a named map, find a raster layer by name and return the
' terrain source. CreateFloodplain4MultipleTerrain maps the requested profile to its dataset name
' and checks for the water surface folder. It then empties the outputs of any earlier run and
' hands the tiled calculation to CalcDiffGRIDTiledUpdated, then puts the resulting raster catalog
' and boundary feature class on the map. It writes the fields m_RWS, m_sProfileName and
' m_sRasterCatalogName and clears m_pMaskFC when it finishes. GetTerrainGrid returns the tile
' feature class when tiling is on, otherwise a terrain raster.
Option Strict Off
Option Explicit On

Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.Geoprocessor
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.SpatialAnalystTools
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.esriSystem
Imports System.IO
Imports ESRI.ArcGIS.Geometry
Imports ESRI.APWR.ApFramework
Partial Public Class clsMFloodGRIDIntersection
    Inherits BaseCommand


    ''' <summary>
    ''' Returns True when the run completes. Returns False when the water surface folder is missing,
    ''' when CalcDiffGRIDTiledUpdated yields no catalog, or when any step throws; the exception text
    ''' is shown in a message box and not rethrown. Existing layers and outputs for the profile are
    ''' replaced, not added alongside.
    ''' </summary>
    Private Function CreateFloodplain4MultipleTerrain(ByVal sProfileName As String) As Boolean

        Dim pRasterCatalog As IRasterCatalog
        Dim pDepthLayer As ILayer
        Dim pDepthFCLayer As IFeatureLayer
        Dim pDepthRasterLayer As IRasterLayer

        Dim pDepthGrid, pDif_Grid As IRasterDataset
        Dim pTerrainGrid, pConditionGrid As IGeoDataset
        Dim pDataset As IDataset

        Dim pGridDataset As IRasterDataset
        Dim pMxDoc As IMxDocument
        Dim pMap As IMap
        Dim sProfile_Current As String
        Dim sProfileName_Alias As String

        Dim datestart As DateTime
        Dim dateend As DateTime
        Dim hr As Integer
        Dim min, sec As Integer
        Dim sVDTMGRID, sHDTMGRID As String
        Dim sProfileIDDatasetName, sProfileIDArcLayerName As String
        Dim TableMdla As ITable
        Dim RowMdla As IRow

        Dim pFeClsQuery As IQueryFilter

        Dim pWSFact As IWorkspaceFactory
        Dim pRWS As IRasterWorkspace

        Dim pXSFDS As IFeatureDataset
        Dim pFeatureWorkspace As IFeatureWorkspace
        Dim pMdlaFC As IFeatureClass
        Dim pMdlaLayerFC As IFeatureClass
        Dim pCursor1 As ICursor
        Dim sRasterCatalogPath As String

        Try
            pWSFact = New RasterWorkspaceFactory
            pRWS = pWSFact.OpenFromFile(GeoRasNetConfig.g_sOutDirFullName, 0)

            ' The output directory workspace is kept in the field m_RWS so it outlives this call;
            ' the local reference is cleared in Finally.
            m_RWS = pRWS

            datestart = DateTime.Now

            sProfile_Current = sProfileName
            ' The incoming name is a key into m_pSelectedProfiles; the mapped value, or an empty
            ' string when the key is absent, replaces sProfileName for every dataset name below.
            ' sProfile_Current keeps the key for messages, so key P1 mapped to 7 logs "P1" but
            ' works on t7, d7 and b7.
            m_sProfileName = ApConfigBasic.HashtableGetString(m_pSelectedProfiles, sProfileName, "")

            sProfileName = m_sProfileName

            If bLogFileExists Then
                WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "")
                WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Floodplain delineation started for profile " & sProfile_Current)
            End If

            pSbar = m_pApp.StatusBar
            pSbar.Visible = True

            pMxDoc = m_pApp.Document
            pMap = ApConfigWork.pApProgMgr.pUtils.GetMapByName(pMxDoc, GeoRasNetConfig.g_sAnalysisName)

            ' Dataset paths are the output directory plus a one-letter prefix and the mapped name,
            ' e.g. output folder C:\out and name 7 give C:\out\t7.
            sVDTMGRID = FixDirectoryName(GeoRasNetConfig.g_sOutDirFullName) & "t" & sProfileName
            sHDTMGRID = FixDirectoryName(GeoRasNetConfig.g_sOutDirFullName) & "d" & sProfileName


            If bLogFileExists Then
                WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Checking if the water surface TIN for the current profile " & sProfile_Current & " exists.")
            End If
            pSbar.Message(0) = "Checking for water surface TIN..."

            ' The water surface check is only a folder existence test on the t-prefixed path;
            ' failing it returns before anything from a previous run is deleted.
            If Not System.IO.Directory.Exists(sVDTMGRID) Then
                MsgBox("Water surface TIN for profile " & sProfile_Current & " not found!", MsgBoxStyle.Critical)
                CreateFloodplain4MultipleTerrain = False
                Exit Function
            End If

            If bLogFileExists Then
                WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Water surface TIN for the current profile " & sProfile_Current & " exists.")
            End If

            pXSFDS = GeoRasNetConfig.g_pXSectionFC.FeatureDataset

            pFeatureWorkspace = GeoRasNetConfig.g_pXSectionFC.FeatureDataset.Workspace


            pFeClsQuery = New QueryFilter
            ' Single quotes in the name are doubled so a name containing an apostrophe still forms
            ' a valid SQL string literal.
            pFeClsQuery.WhereClause = "Profile = '" & Replace(sProfileName, "'", "''") & "'"
            pCursor1 = GeoRasNetConfig.g_pProfileTable.Search(pFeClsQuery, False)
            ' Only the first matching row is read. If no row matches, RowMdla is Nothing, the
            ' Value call throws and the Catch returns False.
            RowMdla = pCursor1.NextRow
            sProfileName_Alias = CStr(RowMdla.Value(GeoRasNetConfig.g_pProfileTable.Fields.FindField("Alias")))
            sProfileIDDatasetName = "d" & sProfileName
            If pCursor1 IsNot Nothing Then
                ' The cursor is released as soon as its row is read; setting it to Nothing keeps
                ' the Finally block from releasing it a second time.
                MiscUtil.ReleaseComObject(pCursor1)
                pCursor1 = Nothing
            End If

            sProfileIDArcLayerName = "b" & sProfileName
            ' The b-prefixed feature class is looked up in the workspace of the cross-section
            ' feature dataset. If it exists, DeleteSearchedRows with no filter removes every row,
            ' so the run starts from an empty class; if not, Nothing is passed on to the tiled
            ' calculation.
            pMdlaFC = ApConfigWork.pApProgMgr.pUtils.GetpFeatureClassInWorkspace(pFeatureWorkspace, sProfileIDArcLayerName)
            If pMdlaFC IsNot Nothing Then
                'delete any previous MDLA records
                pMdlaLayerFC = pMdlaFC
                TableMdla = pMdlaLayerFC
                TableMdla.DeleteSearchedRows(Nothing)
            Else
                pMdlaLayerFC = Nothing
            End If

            'delete any previous depth grid records for this profile
            m_sRasterCatalogName = "d" & sProfileName
            sRasterCatalogPath = FixDirectoryName(GeoRasNetConfig.g_sOutDirFullName) & GeoRasNetConfig.g_sGDBShortName & "\" & m_sRasterCatalogName

            ' An existing d-prefixed catalog in the output geodatabase is emptied rather than
            ' dropped, so items from an earlier run cannot mix with the new tiles.
            pRasterCatalog = OpenRasterCatalog(FixDirectoryName(GeoRasNetConfig.g_sOutDirFullName) & GeoRasNetConfig.g_sGDBShortName, m_sRasterCatalogName)
            If pRasterCatalog IsNot Nothing Then
                RemoveAllItemsFromRasterCatalog(pRasterCatalog, Nothing)

            End If

            ' The tiled depth calculation fills the catalog and receives the boundary feature
            ' class, which may be Nothing. Graphics are cleared before the result is checked, so
            ' they go away on failure as well.
            pRasterCatalog = CalcDiffGRIDTiledUpdated(sProfileName, sProfile_Current, pMdlaLayerFC)

            m_pUtils.RemoveAllGraphics(m_pMap, True)

            If pRasterCatalog Is Nothing Then
                Return False
            End If

            If m_bAddLayers Then
                ' Two layer names are removed, the bare d-prefixed dataset name and "d " plus the
                ' alias, so a rerun replaces a layer under either naming instead of duplicating
                ' it.
                pDepthLayer = m_pUtils.GetpLayerByName(m_pMap, ("d" & sProfileName), False)
                If pDepthLayer IsNot Nothing Then
                    pSbar.Message(0) = "Removing floodplain layer from map..."
                    m_pMap.DeleteLayer(pDepthLayer)
                    pDepthLayer = Nothing

                    WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Removed floodplain grid layer for profile " & sProfileName & " to replace it with new layer")
                End If

                pDepthLayer = m_pUtils.GetpLayerByName(m_pMap, ("d " & sProfileName_Alias), False)
                If pDepthLayer IsNot Nothing Then
                    pSbar.Message(0) = "Removing floodplain layer from map..."
                    m_pMap.DeleteLayer(pDepthLayer)
                    pDepthLayer = Nothing

                    WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Removed floodplain grid layer for profile " & sProfileName & " to replace it with new layer")
                End If

                ' The catalog is reopened from the geodatabase by name instead of reusing the
                ' object returned by the calculation.
                pRasterCatalog = OpenRasterCatalog(FixDirectoryName(GeoRasNetConfig.g_sOutDirFullName) & GeoRasNetConfig.g_sGDBShortName, m_sRasterCatalogName)

                If pRasterCatalog IsNot Nothing Then
                    pSbar.Message(0) = "Adding water depth GRID to map for profile " & sProfile_Current & "..."
                    sProfileIDArcLayerName = "d " & sProfileName_Alias
                    ' The depth layer is added to m_pMap, while the feature layer below is looked
                    ' up and added in pMap, the map found by the analysis name.
                    pDepthLayer = AddRasterCatalog(m_pMXDoc, m_pMap, pRasterCatalog, sProfileIDArcLayerName, True, "Floodplain", m_bDrawLayers)
                    pDepthLayer.Name = sProfileIDArcLayerName
                Else
                    MsgBox("Failed to obtain floodplain raster for profile " & sProfileName, MsgBoxStyle.OkOnly, m_sTitle)
                End If
                If bLogFileExists Then
                    If pDepthLayer IsNot Nothing Then
                        WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Depth raster catalog added to map.")
                    Else
                        WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Failed to add depth raster catalog to map.")
                    End If
                End If
            End If


            If m_bAddLayers Then
                sProfileIDArcLayerName = "b " & sProfileName_Alias
                ' The lookup uses the feature class alias. When pMdlaLayerFC is Nothing, reading
                ' AliasName throws and the method returns False through the Catch. A new layer is
                ' created only when none is found, so an existing layer keeps its place in the
                ' map.
                pDepthFCLayer = ApConfigWork.pApProgMgr.pUtils.GetpLayerByDatasetName(pMap, pMdlaLayerFC.AliasName, "")
                If pDepthFCLayer Is Nothing Then
                    pDepthFCLayer = New FeatureLayer
                    pDepthFCLayer.FeatureClass = pMdlaLayerFC
                    pDepthFCLayer.Name = sProfileIDArcLayerName
                    pMap.AddLayer(pDepthFCLayer)
                    tinUtil.ExpandLayer(pDepthFCLayer, False)
                End If
            End If

            If m_bAddLayers Then
                ' Symbology and visibility are applied only when a boundary layer was found or
                ' created, and visibility follows m_bDrawLayers.
                If pDepthFCLayer IsNot Nothing Then
                    ApplySymbology2Floodplain(pDepthFCLayer)
                    pDepthFCLayer.Visible = m_bDrawLayers
                End If
            End If

            If bLogFileExists Then
                If pDepthFCLayer IsNot Nothing Then
                    WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Floodplain feature layer created for profile " & sProfile_Current & ".")
                    WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Floodplain feature layer added to map for profile " & sProfile_Current & ".")
                Else
                    WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Failed to create floodplain feature layer for profile " & sProfile_Current & ".")
                    WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Failed to add floodplain feature layer to map for profile " & sProfile_Current & ".")

                End If
            End If

            pWSFact = New RasterWorkspaceFactory
            pRWS = pWSFact.OpenFromFile(GeoRasNetConfig.g_sOutDirFullName, 0)

            ' Temporary rasters for this profile are removed only after the layers are on the map,
            ' on the success path.
            RemoveTempRasters(True, sProfileName)

            dateend = System.DateTime.Now
            ' hr, min and sec are passed to GetHrMinSec to receive the elapsed time between start
            ' and end for the log line.
            GetHrMinSec(datestart, dateend, hr, min, sec)

            If bLogFileExists Then
                WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Floodplain delineation completed for profile " & sProfile_Current & ".")

                WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Execution time: " & hr & " hr " & min & " min " & sec & " s")
                WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "")
            End If

            Dim pCntView As IContentsView = pMxDoc.CurrentContentsView
            ' The table of contents is refreshed for pMap so the replaced and added layers show in
            ' it.
            pCntView.Refresh(pMap)

            CreateFloodplain4MultipleTerrain = True

        Catch ex As System.Exception
            MsgBox("Error while creating floodplain " & vbCrLf & ex.ToString, MsgBoxStyle.OkOnly, m_sTitle)
            Return False

        Finally
            ' Runs on every exit path, including the early returns. m_pMaskFC is a shared field
            ' and is cleared here too. The cursor is released again only if an exception left it
            ' held between Search and its first release.
            pDataset = Nothing
            m_pMaskFC = Nothing
            pDepthFCLayer = Nothing
            pFeatureWorkspace = Nothing
            pXSFDS = Nothing
            pMdlaLayerFC = Nothing
            pTerrainGrid = Nothing
            pDepthGrid = Nothing
            pConditionGrid = Nothing
            pDif_Grid = Nothing
            pDepthRasterLayer = Nothing
            pMap = Nothing
            pMxDoc = Nothing
            pGridDataset = Nothing
            pRWS = Nothing
            pWSFact = Nothing
            TableMdla = Nothing
            pDepthLayer = Nothing
            If pCursor1 IsNot Nothing Then
                MiscUtil.ReleaseComObject(pCursor1)
                pCursor1 = Nothing
            End If
        End Try

    End Function


    ''' <summary>
    ''' Resolves the map by name and creates it when missing; after creation the document's focus
    ''' map becomes the target. The raster layer is built from the file path, renamed to the alias
    ''' when one is given, and added only if no layer of that final name exists. Otherwise the new
    ''' layer is dropped. Errors are shown in a message box and not rethrown.
    ''' </summary>
    Public Sub AddGridToArcMap(ByVal sGridName As String, ByVal sAliasName As String, ByVal sMapName As String, ByVal pApp As IApplication)
        Try
            Dim pMxDoc As IMxDocument
            Dim pMap As IMap
            Dim pNewLayer As ILayer
            Dim pRasterLayer As IRasterLayer

            pMxDoc = pApp.Document
            pMap = ApConfigWork.pApProgMgr.pUtils.GetMapByName(pMxDoc, sMapName)
            If pMap Is Nothing Then
                m_pUtils.AddNewMap(pMxDoc, sMapName)
                pMap = pMxDoc.FocusMap
            End If
            pRasterLayer = New RasterLayer
            pRasterLayer.CreateFromFilePath(sGridName)

            If sAliasName <> "" Then
                pRasterLayer.Name = sAliasName
            End If

            ' The duplicate check uses the final layer name, so with an alias it compares the
            ' alias and not the grid's own name.
            pNewLayer = ApConfigWork.pApProgMgr.pUtils.GetpLayerByName(pMap, pRasterLayer.Name, False)
            If pNewLayer Is Nothing Then
                pMap.AddLayer(pRasterLayer)
                tinUtil.ExpandLayer(pRasterLayer, False)
            End If

            pRasterLayer = Nothing
            pNewLayer = Nothing
            pMap = Nothing
            pMxDoc = Nothing
        Catch ex As System.Exception
            MsgBox("Failed to add grid " & sGridName & " to map!" & vbCrLf & ex.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' Returns the first raster layer whose name matches sLayerName ignoring case, or Nothing when
    ''' none matches or enumeration fails.
    ''' </summary>
    Private Function GetRasterLayer(ByVal pMap As IMap, ByVal sLayerName As String) As ILayer

        Dim pLayer As ILayer = Nothing
        Try
            Dim pUID As UID = New UIDClass
            pUID.Value = "{6CA416B1-E160-11D2-9F4E-00C04F6BC78E}"

            ' The UID limits the enumeration to one kind of layer, and True makes it descend into
            ' group layers; the TypeOf test below then keeps only raster layers.
            Dim pEnumLayer As IEnumLayer = pMap.Layers(pUID, True)
            pEnumLayer.Reset()

            Dim pCntLayer As ILayer
            pCntLayer = pEnumLayer.Next

            Do Until pCntLayer Is Nothing
                If TypeOf pCntLayer Is IRasterLayer Then
                    ' Both names are upper-cased, so "flood" matches a layer named "FLOOD".
                    If UCase(sLayerName) = UCase(pCntLayer.Name) Then
                        pLayer = pCntLayer
                        Exit Do
                    End If
                End If
                pCntLayer = pEnumLayer.Next
            Loop

            Return pLayer
        Catch ex As System.Exception
            MsgBox("error in clsMFloodDelineation::GetRasterLayer..." & vbCrLf & ex.ToString)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns Nothing on failure and picks the terrain source from configuration in this order:
    ''' the tile feature class when tiling is on, then a grid made from the TIN, then an existing
    ''' grid given by its full path.
    ''' </summary>
    Private Function GetTerrainGrid() As IGeoDataset
        Try

            Dim pGeoDS As IGeoDataset
            Dim pRasterDataset2 As IRasterDataset
            Dim pRasMkOp As IRasterMakerOp = New RasterMakerOp

            Dim pDsCoordConvOp As IConversionOp = New RasterConversionOp
            Dim pCondOp As IConditionalOp = New RasterConditionalOp
            Dim pRasLogOp As ILogicalOp = New RasterMathOps
            Dim pWSFact As IWorkspaceFactory
            Dim pRWS As IRasterWorkspace
            Dim sWorkspaceName, sGridName As String
            Dim nPathPos As Integer

            If GeoRasNetConfig.g_bIsTiled Then
                ' In tiled mode the result is a feature class of tiles, not a raster, so callers
                ' receive an IGeoDataset of a different kind.
                GetTerrainGrid = CType(GeoRasNetConfig.g_pTerrainTileFC, IGeoDataset)
                Exit Function
            End If

            If GeoRasNetConfig.g_bTIN Then
                ' A DTMGRID already in the output directory is reused, so the TIN is converted
                ' only once across calls.
                pRasterDataset2 = m_pUtils.OpenRasterDataset("DTMGRID", GeoRasNetConfig.g_sOutDirFullName, Nothing)
                If pRasterDataset2 Is Nothing Then

                    pRasterDataset2 = tinUtil.ConvertTINtoGrid1(m_pApp, GeoRasNetConfig.g_sTINFullName, GeoRasNetConfig.g_sOutDirFullName, "DTMGRID", GeoRasNetConfig.g_cellSize, True, "", Nothing, Nothing)
                    ' The conversion's return value is discarded and the grid is reopened from
                    ' disk by name, which also confirms it was written.
                    pRasterDataset2 = Nothing
                    pRasterDataset2 = m_pUtils.OpenRasterDataset("DTMGRID", GeoRasNetConfig.g_sOutDirFullName, Nothing)
                    If pRasterDataset2 Is Nothing Then
                        MsgBox("Failed to convert terrain TIN to GRID", MsgBoxStyle.Information, "Floodplain Delineation")
                        Return Nothing
                    End If
                End If

            Else

                ' The path is split at the last directory separator, e.g. C:\data\dem gives
                ' workspace C:\data and grid dem. With no separator, Left receives -1 and the
                ' catch returns Nothing.
                nPathPos = InStrRev(GeoRasNetConfig.g_sTINFullName, IO.Path.DirectorySeparatorChar)
                sWorkspaceName = Left(GeoRasNetConfig.g_sTINFullName, nPathPos - 1)
                sGridName = Right(GeoRasNetConfig.g_sTINFullName, Len(GeoRasNetConfig.g_sTINFullName) - nPathPos)

                pWSFact = New RasterWorkspaceFactory
                ' A folder that is not a raster workspace returns Nothing without a message,
                ' unlike the TIN branch.
                If Not pWSFact.IsWorkspace(sWorkspaceName) Then
                    Return Nothing
                End If
                pRWS = pWSFact.OpenFromFile(sWorkspaceName, 0)
                pRasterDataset2 = pRWS.OpenRasterDataset(sGridName)
                pRWS = Nothing
                pWSFact = Nothing
            End If

            ' Both raster branches reach this cast; the tiled branch has already returned.
            pGeoDS = pRasterDataset2
            Return pGeoDS
        Catch ex As System.Exception
            MsgBox("Failed to get terrain grid" & vbLf & ex.ToString, MsgBoxStyle.Critical, m_sTitle)
            Return Nothing
        End Try

    End Function


End Class
