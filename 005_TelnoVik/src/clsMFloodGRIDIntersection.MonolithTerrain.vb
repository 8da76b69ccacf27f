' Builds a water depth grid and a floodplain polygon feature class for one selected profile.
' CreateFloodplain4SingleTerrain drives the whole path: it converts the profile's water surface
' TIN into a grid aligned to the terrain, combines it with storage areas and the profile's
' bounding polygon, and subtracts the terrain to get depth. It then converts the depth grid to
' polygons, optionally dissolves them, and copies the result into the cross-section feature
' dataset. It relies on class fields and GeoRasNetConfig globals set elsewhere, and it stores
' m_RWS, m_sProfileName, m_pTerrainGDS, m_pBP and m_pSA for the helper members it calls.
' OpenRasterWorkspace and OpenRasterDataset are small wrappers that open a raster from a folder,
' and they report failure by returning Nothing rather than throwing.
Option Strict Off
Option Explicit On

Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.ConversionTools
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports System.IO
Imports ESRI.ArcGIS.Geoprocessor
Imports ESRI.ArcGIS.Analyst3D
Imports ESRI.APWR.ApFramework
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.Output
Imports ESRI.ArcGIS.DataManagementTools
Imports ESRI.ArcGIS.AnalysisTools
Imports ESRI.APWR.GISXDE.Utils
Imports ESRI.APWR.GISXDE
Imports ESRI.ArcGIS.Version

Partial Public Class clsMFloodGRIDIntersection
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand

    ''' <summary>
    ''' Opens the folder first with OpenRasterWorkspace and then the named raster inside it. A
    ''' failed workspace open leaves pRWS as Nothing, so the next line throws and lands in the same
    ''' Catch. Callers therefore get Nothing for either failure, after a message box.
    ''' </summary>
    Public Function OpenRasterDataset(ByVal sDir As String, ByVal sName As String) As ESRI.ArcGIS.Geodatabase.IRasterDataset
        Try

            Dim pRWS As ESRI.ArcGIS.DataSourcesRaster.IRasterWorkspace = OpenRasterWorkspace(sDir)
            OpenRasterDataset = pRWS.OpenRasterDataset(sName)

        Catch ex As Exception
            MsgBox("Error in clsMFloodDelineation::OpenRasterDataset" & vbCrLf & ex.ToString & vbCrLf & ex.ToString)
            OpenRasterDataset = Nothing
        End Try
    End Function

    ''' <summary>
    ''' A new RasterWorkspaceFactory is created on every call. The folder is opened with a window
    ''' handle of 0, so no parent window is given. Any failure is shown in a message box and
    ''' returned as Nothing, so callers must test the result.
    ''' </summary>
    Public Function OpenRasterWorkspace(ByVal sDir As String) As ESRI.ArcGIS.DataSourcesRaster.IRasterWorkspace
        Try
            Dim paramRasterWSF As ESRI.ArcGIS.Geodatabase.IWorkspaceFactory
            paramRasterWSF = New ESRI.ArcGIS.DataSourcesRaster.RasterWorkspaceFactory

            OpenRasterWorkspace = paramRasterWSF.OpenFromFile(sDir, 0)

        Catch ex As Exception
            MsgBox("Error in clsMFloodDelineation::OpenRasterWorkspace" & vbCrLf & ex.ToString & vbCrLf & ex.ToString)
            OpenRasterWorkspace = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Returns True only when the end is reached. It returns False when the TIN, terrain or
    ''' boundary is missing, when grid or polygon conversion fails, when a dissolve fails, or on any
    ''' exception. The cursor uc is declared outside Try so Finally can release it on every exit
    ''' path, including the early Exit Function branches.
    ''' </summary>
    Private Function CreateFloodplain4SingleTerrain(ByVal sProfileName As String) As Boolean
        Dim uc As ESRI.ArcGIS.Geodatabase.IFeatureCursor = Nothing
        Try
            Dim pRWSF As ESRI.ArcGIS.Geodatabase.IWorkspaceFactory

            pRWSF = New ESRI.ArcGIS.DataSourcesRaster.RasterWorkspaceFactory
            Dim pRWS As ESRI.ArcGIS.DataSourcesRaster.IRasterWorkspace
            pRWS = pRWSF.OpenFromFile(GeoRasNetConfig.g_sOutDirFullName, 0)
            ' The output folder as a raster workspace is kept in the field m_RWS for other
            ' members. It is also used below to open an existing depth grid.
            m_RWS = pRWS

            Dim dtStart As DateTime
            dtStart = Now()

            Dim sProfileToShow As String
            sProfileToShow = sProfileName
            ' The argument is the key shown to the user. The selected-profiles hashtable maps it
            ' to the internal name used in every dataset name and query, with an empty string if
            ' the key is absent. From here on sProfileName holds the mapped name and
            ' sProfileToShow keeps the key for messages.
            m_sProfileName = ApConfigBasic.HashtableGetString(m_pSelectedProfiles, sProfileName, "")
            sProfileName = m_sProfileName

            If bLogFileExists Then WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Floodplain delineation started for profile " & sProfileToShow)

            pSbar = m_pApp.StatusBar
            pSbar.Visible = True

            Dim pMxDocument As ESRI.ArcGIS.ArcMapUI.IMxDocument
            pMxDocument = CType(m_pApp.Document, ESRI.ArcGIS.ArcMapUI.IMxDocument)

            Dim map As ESRI.ArcGIS.Carto.IMap
            map = ApConfigWork.pApProgMgr.pUtils.GetMapByName(pMxDocument, GeoRasNetConfig.g_sAnalysisName)

            Dim sWaterSurfaceTINDir As String
            Dim sWaterSurfaceGRIDDir As String
            ' For a mapped name X, the TIN is read from folder tX and an earlier depth grid would
            ' sit in folder dX, both under the output directory.
            sWaterSurfaceTINDir = FixDirectoryName(GeoRasNetConfig.g_sOutDirFullName) & "t" & sProfileName
            sWaterSurfaceGRIDDir = FixDirectoryName(GeoRasNetConfig.g_sOutDirFullName) & "d" & sProfileName


            If bLogFileExists Then WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Checking if the water surface TIN for the current profile " & sProfileToShow & " exists.")
            pSbar.Message(0) = "Checking for water surface TIN..."

            ' This step only reads the water surface TIN, so it must already exist. Without it the
            ' method stops with False before any map or disk changes.
            If Not Directory.Exists(sWaterSurfaceTINDir) Then
                MsgBox("Water surface TIN for profile " & sProfileToShow & " not found!", MsgBoxStyle.Critical)
                CreateFloodplain4SingleTerrain = False
                Exit Function
            Else
                If bLogFileExists Then WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Water surface TIN for the current profile " & sProfileToShow & " exists.")
            End If


            Dim pRasterMakerOp As ESRI.ArcGIS.GeoAnalyst.IRasterMakerOp
            pRasterMakerOp = New ESRI.ArcGIS.GeoAnalyst.RasterMakerOp

            Dim pConstGDS As ESRI.ArcGIS.Geodatabase.IGeoDataset
            pConstGDS = pRasterMakerOp.MakeConstant(0, False)

            Dim pLogicalOp As ESRI.ArcGIS.SpatialAnalyst.ILogicalOp
            pLogicalOp = New ESRI.ArcGIS.SpatialAnalyst.RasterMathOps

            If bLogFileExists Then WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Constant GRID constructed.")

            pSbar.Message(0) = "Getting unique name for floodplain GRID..."
            Dim pRD As ESRI.ArcGIS.Geodatabase.IRasterDataset
            Dim pRDS As ESRI.ArcGIS.Geodatabase.IDataset
            Dim pGDSMinusGDS As ESRI.ArcGIS.Geodatabase.IGeoDataset
            Dim sFloodplainGridName As String ' For the Temporary water GRID.
            ' If a depth grid dX from an earlier run exists, the new grid gets a unique name from
            ' GetUniqueFileName so the old dataset is not overwritten. Otherwise the plain dX name
            ' is used.
            If Directory.Exists(sWaterSurfaceGRIDDir) Then
                pRD = pRWS.OpenRasterDataset("d" & sProfileName)
                pRDS = pRD 'For removing dataset
                pGDSMinusGDS = pRD 'to calculate subtractions
                sFloodplainGridName = m_pUtils.GetUniqueFileName(GeoRasNetConfig.g_sOutDirFullName, "d" & sProfileName)

                If bLogFileExists Then WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Unique name for temporary water GRID obtained.")
            Else
                sFloodplainGridName = "d" & sProfileName
            End If

            Dim sWaterGridAlias As String = GetWaterGRIDAlias(sProfileName)
            Dim pFloodplainLayer As ESRI.ArcGIS.Carto.ILayer
            ' Depth layers are shown as "d " plus the water grid alias. Any earlier depth layer
            ' for this profile is therefore removed before a new one is added at the end.
            pFloodplainLayer = m_pUtils.GetpLayerByName(map, "d " & sWaterGridAlias, False)

            If Not pFloodplainLayer Is Nothing Then
                pSbar.Message(0) = "Removing depth layer from map..."
                map.DeleteLayer(pFloodplainLayer)
                pFloodplainLayer = Nothing
            End If

            If bLogFileExists Then WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Starting to create water surface GRID.")

            pSbar.Message(0) = "Get unique name for water surface GRID for profile " & sProfileToShow & "..."
            Dim sWaterSurfaceGRIDName As String
            ' The same naming rule applies to the water surface grid: wsgridX, or a unique variant
            ' when that folder already exists.
            If Directory.Exists(FixDirectoryName(GeoRasNetConfig.g_sOutDirFullName) & "wsgrid" & sProfileName) Then
                sWaterSurfaceGRIDName = m_pUtils.GetUniqueFileName(GeoRasNetConfig.g_sOutDirFullName, "wsgrid" & sProfileName)
            Else
                sWaterSurfaceGRIDName = "wsgrid" & sProfileName
            End If

            ' The terrain grid is stored in the field m_pTerrainGDS. Its extent, envelope and
            ' raster dataset all drive the TIN-to-grid conversion below.
            m_pTerrainGDS = GetTerrainGrid()
            If m_pTerrainGDS Is Nothing Then
                MsgBox("Failed to obtain terrain layer, exiting", vbExclamation, m_sTitle)
                CreateFloodplain4SingleTerrain = False
                Exit Function
            End If
            Dim sExtent As String
            ' The extent becomes a space-separated "XMin YMin XMax YMax" string. For example, an
            ' envelope from (100, 200) to (500, 800) gives "100 200 500 800". The string is passed
            ' together with the envelope and the terrain dataset so the water grid lines up with
            ' the terrain at the configured cell size.
            sExtent = CStr(m_pTerrainGDS.Extent.XMin) & " " & CStr(m_pTerrainGDS.Extent.YMin) & " " & CStr(m_pTerrainGDS.Extent.XMax) & " " & CStr(m_pTerrainGDS.Extent.YMax)
            pSbar.Message(0) = "Converting water surface TIN to GRID for profile " & sProfileToShow & "..."
            Dim pTerrainExtent As ESRI.ArcGIS.Geometry.IEnvelope
            pTerrainExtent = m_pTerrainGDS.Extent
            Dim pIRD2 As ESRI.ArcGIS.Geodatabase.IRasterDataset
            ' The implicit cast works because Option Strict is Off. If the terrain geodataset does
            ' not also expose IRasterDataset, the cast throws and the outer Catch returns False.
            pIRD2 = m_pTerrainGDS

            pRD = tinUtil.ConvertTINtoGrid1(m_pApp, sWaterSurfaceTINDir, GeoRasNetConfig.g_sOutDirFullName, sWaterSurfaceGRIDName, GeoRasNetConfig.g_cellSize, True, sExtent, pTerrainExtent, pIRD2)
            ' This failure is written to the message grid whether or not bLogFileExists is set,
            ' unlike most of the logging here.
            If pRD Is Nothing Then
                WriteLine("Error", frmMsg.GxDEMsgsDGV, TStream, "Failed to create water Surface GRID for profile " & m_sProfileName)
                Return False
            End If
            Dim pWGDS As ESRI.ArcGIS.Geodatabase.IGeoDataset
            pWGDS = pRD

            ' Removes any map layer named after the new water surface grid, so the intermediate
            ' grid is not left on display.
            pFloodplainLayer = m_pUtils.GetpLayerByName(map, sWaterSurfaceGRIDName, False)
            If Not pFloodplainLayer Is Nothing Then
                pSbar.Message(0) = "Removing water surface grid layer from map..."
                map.DeleteLayer(pFloodplainLayer)
                pFloodplainLayer = Nothing
            End If

            If bLogFileExists Then WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Water Surface GRID created.")

            pSbar.Message(0) = "Setting the analysis environment for profile " & sProfileToShow & "..."
            Dim pBFC As ESRI.ArcGIS.Geodatabase.IFeatureClass
            ' When the global boundary class is Nothing, pBFC stays Nothing and the next check
            ' stops the run.
            If Not (GeoRasNetConfig.g_pBoundaryFC Is Nothing) Then pBFC = GeoRasNetConfig.g_pBoundaryFC

            If pBFC Is Nothing Then
                MsgBox("Bounding polygon not found", MsgBoxStyle.Critical, "Floodplain Delineation")
                CreateFloodplain4SingleTerrain = False
                Exit Function
            End If

            If bLogFileExists Then WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Obtaining the bounding polygon.")
            Dim pQ As ESRI.ArcGIS.Geodatabase.IQueryFilter
            pQ = New ESRI.ArcGIS.Geodatabase.QueryFilter
            ' Selects this profile's bounding polygon, doubling single quotes so a name such as
            ' O'Neil becomes 'O''Neil'. Only the first match is used. If nothing matches,
            ' NextFeature returns Nothing, reading Shape throws, and the outer Catch returns
            ' False.
            pQ.WhereClause = "Profile = '" & Replace(sProfileName, "'", "''") & "'"

            uc = pBFC.Search(pQ, False)
            Dim pFa As ESRI.ArcGIS.Geodatabase.IFeature
            pFa = uc.NextFeature
            Dim pPolygon As ESRI.ArcGIS.Geometry.IPolygon
            pPolygon = pFa.Shape
            If bLogFileExists Then WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Bounding polygon feature obtained.")

            Dim pExtractOperation As ESRI.ArcGIS.SpatialAnalyst.IExtractionOp2
            pExtractOperation = New ESRI.ArcGIS.SpatialAnalyst.RasterExtractionOp

            Dim pWaterRaster As ESRI.ArcGIS.Geodatabase.IRaster
            pRD = m_pUtils.OpenRasterDataset(sWaterSurfaceGRIDName, GeoRasNetConfig.g_sOutDirFullName, Nothing)
            pWaterRaster = pRD.CreateDefaultRaster
            If bLogFileExists Then WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Water surface GRID obtained.")

            Dim pSAFC As ESRI.ArcGIS.Geodatabase.IFeatureClass
            ' The storage area class is optional. A Nothing result is passed on unchanged.
            pSAFC = GetStorageAreaFC(map, "StorageAreas")
            If Not pSAFC Is Nothing Then
                If bLogFileExists Then WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Storage area feature class obtained.")
            End If

            'Get the Combined Water Surface GRID
            m_pBP = pBFC
            ' The boundary and storage area classes are kept in fields m_pBP and m_pSA, so
            ' GetCombinedWaterSurface and later members see the same inputs.
            m_pSA = pSAFC

            Dim pFloodplainWaterSurfaceGDS As ESRI.ArcGIS.Geodatabase.IGeoDataset
            ' The combined surface may come back as Nothing. That outcome is only logged, and the
            ' value is still passed to CalcDiffGRIDMonolith.
            pFloodplainWaterSurfaceGDS = GetCombinedWaterSurface(pWGDS, m_pSA, m_pBP, Nothing)

            If bLogFileExists Then
                If Not pFloodplainWaterSurfaceGDS Is Nothing Then
                    WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Starting to use water surface grid for delineation.")
                Else
                    WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Failed to obtain combined water surface grid for delineation.")
                End If
            End If

            'Subtract the TERRAIN GRID from the Water Surface GRID
            If bLogFileExists Then WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Subtracting the terrain GRID from water surface GRID for profile " & sProfileToShow & ".")
            pSbar.Message(0) = "Subtracting the terrain GRID from water surface GRID for profile " & sProfileToShow & "..."
            Dim pGDS As ESRI.ArcGIS.Geodatabase.IGeoDataset
            ' Subtracts terrain from the combined water surface. The depth grid is written under
            ' sFloodplainGridName in the output folder and reopened by that name further down.
            pGDS = CalcDiffGRIDMonolith(pFloodplainWaterSurfaceGDS, sFloodplainGridName)

            ' The early False return is nested inside the bLogFileExists test, so it applies only
            ' when logging is on.
            If bLogFileExists Then
                If pGDS Is Nothing Then
                    WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Failed to subtract grid for profile " & sProfileToShow & ".")
                    CreateFloodplain4SingleTerrain = False
                    Exit Function
                Else
                    WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Subtraction of grids successful for profile " & sProfileToShow & ".")
                End If
            End If

            pSbar.Message(0) = "Adding water depth GRID to map for profile " & sProfileToShow & "..."
            WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, pSbar.Message(0))

            Dim pRaster As ESRI.ArcGIS.Geodatabase.IRaster
            ' Reopens the depth grid from disk by its possibly unique name. The resulting raster
            ' is used both for display and for polygon conversion.
            pRD = m_pUtils.OpenRasterDataset(sFloodplainGridName, GeoRasNetConfig.g_sOutDirFullName, Nothing)
            pRaster = pRD.CreateDefaultRaster

            ' The layer is added under the grid's dataset name, then found again and renamed "d "
            ' plus the alias. That is the same name a later run removes first.
            If m_bAddLayers Then
                m_pUtils.AddRasterLayer(m_pApp, pRaster, sFloodplainGridName, m_bDrawLayers, True)
                Dim pRasterLayer As ESRI.ArcGIS.Carto.IRasterLayer
                pRasterLayer = GetRasterLayer(map, sFloodplainGridName)
                If Not pRasterLayer Is Nothing Then pRasterLayer.Name = "d " & sWaterGridAlias

                tinUtil.ExpandLayer(pRasterLayer, False)
                If bLogFileExists Then
                    If Not pRasterLayer Is Nothing Then
                        WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Depth grid added to map.")
                    Else
                        WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Failed to add depth grid to map.")
                    End If
                End If
            End If

            'Get the FeatureDataset...
            Dim pFeatureDataset As ESRI.ArcGIS.Geodatabase.IFeatureDataset
            ' The floodplain feature class is written into the same feature dataset and workspace
            ' that hold the cross-section feature class.
            pFeatureDataset = GeoRasNetConfig.g_pXSectionFC.FeatureDataset
            Dim pFDSWksp As ESRI.ArcGIS.Geodatabase.IFeatureWorkspace
            Dim pFWS As ESRI.ArcGIS.Geodatabase.IWorkspace
            pFWS = GeoRasNetConfig.g_pXSectionFC.FeatureDataset.Workspace
            pFDSWksp = pFWS

            Dim wc As ESRI.ArcGIS.Geodatabase.ICursor
            Dim pQF2 As ESRI.ArcGIS.Geodatabase.IQueryFilter
            pQF2 = New ESRI.ArcGIS.Geodatabase.QueryFilter
            ' Reads the first profile-table row whose Profile matches, with quotes escaped as
            ' above. A missing row leaves pProfileRow as Nothing, so reading Value throws into the
            ' outer Catch. The table cursor is released straight after the read.
            pQF2.WhereClause = "Profile = '" & Replace(sProfileName, "'", "''") & "'"
            wc = GeoRasNetConfig.g_pProfileTable.Search(pQF2, False)
            Dim pProfileRow As ESRI.ArcGIS.Geodatabase.IRow
            pProfileRow = wc.NextRow
            Dim sProfileAlias As String
            sProfileAlias = pProfileRow.Value(GeoRasNetConfig.g_pProfileTable.Fields.FindField("Alias"))
            If Not wc Is Nothing Then
                MiscUtil.ReleaseComObject(wc)
                wc = Nothing
            End If

            'This is the variable where Grid shall be saved.
            Dim vFloodplainGridName As String
            Dim vFloodplainTableName As String
            vFloodplainGridName = "d" & sProfileName
            ' The permanent floodplain feature class for mapped name X is named bX.
            vFloodplainTableName = "b" & sProfileName

            Dim pWorkspace2 As ESRI.ArcGIS.Geodatabase.IWorkspace
            ' The output folder is opened as a vector workspace to hold the temporary FDTemp and
            ' Dissolve shapefiles.
            pWorkspace2 = m_pUtils.OpenVectorWorkSpace(GeoRasNetConfig.g_sOutDirFullName, m_pApp.hWnd)


            If bLogFileExists Then WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Converting floodplain GRID to polygon for profile " & sProfileToShow & ".")
            pSbar.Message(0) = "Converting floodplain GRID to polygon for profile " & sProfileToShow & "..."
            Dim sPolygonFCName As String
            sPolygonFCName = m_pUtils.GetUniqueFileName(GeoRasNetConfig.g_sOutDirFullName, "poly")
            Dim pLyrGDS As ESRI.ArcGIS.Geodatabase.IGeoDataset
            Dim sErrMsg As String

            ' Conversion runs only when GetShapeFile returns False. Otherwise the user is told
            ' FDTemp could not be removed, pLyrGDS stays Nothing, and the method returns False
            ' just below.
            If Not GetShapeFile() Then
                ' Builds polygons from the depth raster and grid into the FDTemp shapefile,
                ' passing the class's m_bGeneralize setting.
                pLyrGDS = GridToPolygon1(pRaster, pGDS, pWorkspace2, "FDTemp", m_bGeneralize)
            Else
                sErrMsg = "FDTEMP shapefile exists already, and could not be removed programmatically" & vbLf & "User needs to delete it from ArcCatalog."
                WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, sErrMsg & vbLf & " profile " & sProfileToShow & ".")
                MsgBox(sErrMsg & vbLf & " profile " & sProfileToShow)
            End If

            pRaster = Nothing

            Dim pFloodFC As ESRI.ArcGIS.Geodatabase.IFeatureClass
            Dim pFloodLayer1 As ESRI.ArcGIS.Carto.IFeatureLayer
            ' This return happens whether or not logging is on. After it, pLyrGDS is known to be
            ' set, so the following log block takes only its success branch.
            If pLyrGDS Is Nothing Then
                Dim iErrNo As Integer = 20003
                Dim sMessage As String = "Could not convert Grid to Polygon!" 'Error 20003
                WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, sMessage & " for profile " & sProfileToShow & ".")

                Return False
            End If


            If bLogFileExists Then
                If pLyrGDS Is Nothing Then
                    WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Failed to convert floodplain GRID to polygon for profile " & sProfileToShow & ".")
                Else
                    WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Successfully converted floodplain GRID to polygon for profile " & sProfileToShow & ".")
                End If
            End If

            ' pFloodLayer1 wraps the undissolved FDTemp class so that class can still be reached
            ' and deleted after a dissolve replaces it.
            pFloodLayer1 = New ESRI.ArcGIS.Carto.FeatureLayer
            pFloodLayer1.FeatureClass = pLyrGDS

            Dim pFloodLayer As ESRI.ArcGIS.Carto.IFeatureLayer
            If m_pFrmProfileSelect.chkMergeFeatures.Checked Then 'Dissolve the features if needed...
                If bLogFileExists Then WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Dissolving floodplain polygon for profile " & sProfileToShow & ".")
                pSbar.Message(0) = "Dissolving floodplain polygon for profile " & sProfileToShow & "..."
                ' When merging is checked, polygons are dissolved on GRIDCODE into a Dissolve
                ' dataset in the output workspace. A Nothing result ends the run with False.
                pFloodLayer = MiscUtil.DissolveFeaturesGP(m_pApp, pLyrGDS, "Dissolve", pWorkspace2, "GRIDCODE", sErrMsg)
                If pFloodLayer Is Nothing Then
                    Dim iErrNo As Integer = 20003
                    Dim sMessage As String = "Could not dissolve the Polygon!" 'Error 20003
                    WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, sMessage & " for profile " & sProfileToShow & ".")

                    CreateFloodplain4SingleTerrain = False
                    Exit Function
                End If
                If bLogFileExists Then
                    If pFloodLayer Is Nothing Then
                        WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Failed to dissolve floodplain polygon for profile " & sProfileToShow & ".")
                    Else
                        WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Successfully dissolved floodplain polygon for profile " & sProfileToShow & ".")
                    End If
                End If

            Else
                ' Without merging, the FDTemp class itself becomes the source for the copy.
                pFloodLayer = New ESRI.ArcGIS.Carto.FeatureLayer
                pFloodLayer.FeatureClass = pLyrGDS
            End If

            Dim pFloodFC2 As ESRI.ArcGIS.Geodatabase.IDataset ' Hold the name of it to work it out with the dataset.
            pFloodFC = pFloodLayer.FeatureClass ' I have changed this to get the dissolve if not than the orig.


            ' After a dissolve only the dissolved class is copied, so the undissolved FDTemp class
            ' is deleted when the workspace allows it.
            If m_pFrmProfileSelect.chkMergeFeatures.Checked Then 'This is to avoid problems later...
                pFloodFC2 = pFloodLayer1.FeatureClass ' I have changed this to get the nondissolve
                If pFloodFC2.CanDelete Then pFloodFC2.Delete()
            End If

            If bLogFileExists Then WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Creating floodplain feature class for profile " & sProfileToShow & ".")
            pSbar.Message(0) = "Creating floodplain feature class for profile " & sProfileToShow & "..."

            Dim pAppRef As AppRef = CType(m_pApp, AppRef)
            'Copy ....

            Dim pFloodplainFC As ESRI.ArcGIS.Geodatabase.IFeatureClass
            'Check if b& exists thiugh other profiles...
            If IsFeatureClassInWorkSpace(vFloodplainTableName, pFDSWksp) Then
                Dim pVTb As ESRI.ArcGIS.Geodatabase.ITable
                pFloodplainFC = GetFeatureClass(pFDSWksp, vFloodplainTableName)
                pVTb = CType(pFloodplainFC, ESRI.ArcGIS.Geodatabase.ITable)
                pVTb.DeleteSearchedRows(Nothing)

                m_pUtils.CopyFeatureClassWithData(pAppRef, pFloodFC, pFeatureDataset.Name, pFloodplainFC.AliasName, pFDSWksp, 1)

            Else
                m_pUtils.CopyFeatureClassWithData(pAppRef, pFloodFC, pFeatureDataset.Name, vFloodplainTableName, pFDSWksp, 0)
                pFloodplainFC = GetFeatureClass(pFDSWksp, vFloodplainTableName)
            End If

            pAppRef = Nothing

            If bLogFileExists Then
                If Not pFloodplainFC Is Nothing Then
                    WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Floodplain feature class created for profile " & sProfileToShow & ".")
                Else
                    WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Failed to create floodplain feature class for profile " & sProfileToShow & ".")
                End If
            End If

            ' Removes any map layer carrying the temporary layer's name before the temporary
            ' dataset is deleted.
            If Not pFloodLayer Is Nothing Then
                Dim pFloodFeatLayer As ESRI.ArcGIS.Carto.IFeatureLayer
                pFloodFeatLayer = CType( _
                    m_pUtils.GetpLayerByName(map, pFloodLayer.Name, False), ESRI.ArcGIS.Carto.IFeatureLayer)
                If Not pFloodFeatLayer Is Nothing Then
                    map.DeleteLayer(pFloodFeatLayer)
                End If
            End If
            ' Delete the temporary polygon shape file :
            Dim pDs As ESRI.ArcGIS.Geodatabase.IDataset
            ' Deletes the temporary source shapefile, which is Dissolve or FDTemp. The outcome is
            ' logged either way and never fails the run.
            pDs = CType(pFloodLayer.FeatureClass, ESRI.ArcGIS.Geodatabase.IDataset)
            If pDs.CanDelete = True Then
                pDs.Delete()
                WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Deleted transient dissolve shapefile for profile " & sProfileToShow & ".")
            Else
                WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Failed to delete transient dissolve shapefile for profile " & sProfileToShow & ".")
            End If

            pSbar.Message(0) = "Adding floodplain feature class to map for profile " & sProfileToShow & "..."
            WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, pSbar.Message(0))

            'This has to be opened from the FDO, as it is created and deleted by other profiles.
            Dim sFloodplainLayerName As String = "b " & sWaterGridAlias

            Dim pFloodLayer_2 As ESRI.ArcGIS.Carto.IFeatureLayer
            Try
                ' Looks the layer up by dataset name, because bX is shared across profile runs and
                ' its layer may already be in the map. With none found, a layer named "b " plus
                ' the alias is added only when m_bAddLayers is set. An existing layer is removed
                ' when layers are not wanted; otherwise it is re-symbolized and its visibility
                ' set. Any exception here returns False without logging.
                pFloodLayer_2 = CType(ApConfigWork.pApProgMgr.pUtils.GetpLayerByDatasetName(map, pFloodplainFC.AliasName, ""), ESRI.ArcGIS.Carto.IFeatureLayer)

                If pFloodLayer_2 Is Nothing Then ' Note that it may exist through other profiles.

                    If m_bAddLayers Then
                        pFloodLayer_2 = New ESRI.ArcGIS.Carto.FeatureLayer
                        pFloodLayer_2.FeatureClass = pFloodplainFC
                        pFloodLayer_2.Name = sFloodplainLayerName
                        map.AddLayer(pFloodLayer_2)
                        tinUtil.ExpandLayer(pFloodLayer_2, False)

                        'Apply a symbology
                        ApplySymbology2Floodplain(pFloodLayer_2)
                        pFloodLayer_2.Visible = m_bDrawLayers

                    End If
                Else
                    If Not m_bAddLayers Then
                        map.DeleteLayer(pFloodLayer_2)
                    Else
                        'Apply a symbology
                        ApplySymbology2Floodplain(pFloodLayer_2)
                        pFloodLayer_2.Visible = m_bDrawLayers
                    End If
                End If
            Catch ex As Exception
                Return False
            End Try

            If bLogFileExists Then
                If Not pFloodLayer_2 Is Nothing Then
                    WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Floodplain feature layer created for profile " & sProfileToShow & ".")
                Else
                    WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Failed to create floodplain feature layer for profile " & sProfileToShow & ".")
                End If
            End If

            'remove the LyrGDS Data...
            Dim pLyrgds2 As ESRI.ArcGIS.Geodatabase.IGeoDataset
            pLyrgds2 = CType(pFloodFC, ESRI.ArcGIS.Geodatabase.IGeoDataset)
            ApConfigWork.pApProgMgr.pUtils.DeleteDataset(pLyrgds2)

            Try
                If Not m_pMaskFC Is Nothing Then
                End If
            Catch ex As Exception
                Return False
            End Try

            If bLogFileExists Then WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Trying to remove temp rasters...")

            ' Clears the temporary rasters built during this run, now that the depth grid and
            ' polygons are saved.
            RemoveTempRasters(False, Nothing)

            Dim nHr As Integer
            Dim nMin As Integer
            Dim nSec As Integer
            Dim dtEnd As DateTime
            dtEnd = Now()
            ' The span between dtStart and dtEnd is reported in hours, minutes and seconds.
            GetHrMinSec(dtStart, dtEnd, nHr, nMin, nSec)

            If bLogFileExists Then
                WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Floodplain delineation completed for profile " & sProfileToShow & ".")
                WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Execution time: " & CStr(nHr) & " hr " & CStr(nMin) & " min " & CStr(nSec) & " s")
            End If

            Dim pContentsView As ESRI.ArcGIS.ArcMapUI.IContentsView
            pContentsView = pMxDocument.CurrentContentsView
            ' Refreshes the table of contents so layers added, renamed or removed above appear at
            ' once.
            pContentsView.Refresh(map)

            Return True

        Catch ex As Exception
            Return False
        Finally
            ' Releases the boundary-polygon cursor on success, on early returns and after
            ' exceptions alike.
            If Not (uc Is Nothing) Then
                MiscUtil.ReleaseComObject(uc)
                uc = Nothing
            End If
        End Try
    End Function
End Class
