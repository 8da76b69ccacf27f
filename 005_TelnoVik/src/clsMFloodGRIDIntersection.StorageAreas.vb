' Turns a storage-area polygon layer into a depth raster for floodplain delineation, alongside
' helper routines for that work. GetStorageAreaInundation calls GetStorageRaster, which checks the
' elevation field with CheckNullElevations and rasterizes the polygons; it then subtracts terrain
' and keeps only positive depths. Both raster methods reset and install a default Spatial Analyst
' environment, so the most recent setup governs later operations. Shared state includes m_pApp,
' m_pUtils, the mask built from m_pBP and m_pSA, and GeoRasNetConfig's cell size and output
' directory. Errors mostly appear in message boxes, with Nothing or False returned.
Imports System.IO
Imports System.Windows.Forms
Imports Microsoft.VisualBasic
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Geoprocessor
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.DataManagementTools
Imports ESRI.ArcGIS.AnalysisTools
Imports ESRI.ArcGIS.ConversionTools
Imports ESRI.ArcGIS.Output
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.APWR.ApFramework
Imports ESRI.APWR.GISXDE
Imports ESRI.APWR.GISXDE.ArcGISCommun

Partial Public Class clsMFloodGRIDIntersection
    Inherits BaseCommand

    'Derive Storage Area as a GRID
    Private Function GetStorageAreaInundation(ByVal pTerrainRaster As IGeoDataset, ByVal sStorAreaLayerName As String, ByVal sPath As String, ByVal sFieldName As String) As IGeoDataset
        ' Produces a raster of positive storage-area depths: the storage water-surface raster
        ' minus terrain, with cells at or below ground set to NoData. Returns Nothing when the
        ' storage raster cannot be built or any step throws.
        Try
            Dim pMXDoc As IMxDocument
            Dim pMap As IMap
            pMXDoc = m_pApp.Document
            pMap = pMXDoc.FocusMap
            Dim pFeatureLayer As IFeatureLayer
            Dim pStorAreaGrid As IGeoDataset
            Dim pWS As IWorkspace

            ' Passing Nothing for the query filter converts every storage-area feature. A Nothing
            ' result (missing layer, missing field or null elevations) ends the method with
            ' Nothing.
            pStorAreaGrid = GetStorageRaster(sStorAreaLayerName, sPath, sFieldName, Nothing)
            If Not pStorAreaGrid Is Nothing Then
            Else
                GetStorageAreaInundation = Nothing
                Exit Function
            End If


            Dim pRasMakerOp As IRasterMakerOp
            Dim pRFeatureDataset As IFeatureDataset '1018
            Dim pInputFC As IFeatureClass
            Dim pCondOp As IConditionalOp
            Dim pConvOp As IConversionOp
            Dim sFilename As String
            Dim pMathOp As IMathOp
            Dim pLogicalOp As ILogicalOp
            Dim pRasAnaEnv As IRasterAnalysisEnvironment
            pRasMakerOp = New RasterMakerOpClass
            pCondOp = New RasterConditionalOpClass
            pLogicalOp = New RasterMathOpsClass
            pMathOp = New RasterMathOpsClass
            ' The environment is configured through the math operator object.
            ' SetAsNewDefaultEnvironment below is what carries these settings to the conditional,
            ' logical and raster-maker operators created alongside it.
            pRasAnaEnv = pMathOp

            ' Reset environment setting
            pRasAnaEnv.Reset()
            pWS = m_pUtils.SetRasterWorkspace(sPath)
            pRasAnaEnv.OutWorkspace = pWS
            ' Cell size comes from the shared configuration, so the output grid matches the
            ' resolution used by GetStorageRaster.
            pRasAnaEnv.SetCellSize(ESRI.ArcGIS.GeoAnalyst.esriRasterEnvSettingEnum.esriRasterEnvValue, GeoRasNetConfig.g_cellSize)

            Dim pEnv As IEnvelope
            pEnv = New EnvelopeClass
            pEnv = pTerrainRaster.Extent
            ' This terrain extent is only a first setting; the mask extent replaces it below.
            pRasAnaEnv.SetExtent(ESRI.ArcGIS.GeoAnalyst.esriRasterEnvSettingEnum.esriRasterEnvValue, pEnv)

            Dim pSRef As ISpatialReference = pTerrainRaster.SpatialReference
            pRasAnaEnv.OutSpatialReference = pSRef
            'Set the mask feature class
            m_pMaskFC = GetMaskFeatureClass(m_pBP, m_pSA)
            ' m_pMaskFC is rebuilt from m_pBP and m_pSA on every call, and cells outside it become
            ' NoData in the results.
            pRasAnaEnv.Mask = m_pMaskFC

            Dim pGeoDSMask As IGeoDataset
            Dim pRasDS As IRasterDataset
            pGeoDSMask = m_pMaskFC
            pEnv = (pGeoDSMask.Extent).Envelope
            pRasDS = pTerrainRaster
            ' The final extent is the mask's envelope snapped to the terrain raster's cell grid,
            ' so output cells line up with terrain cells.
            pRasAnaEnv.SetExtent(ESRI.ArcGIS.GeoAnalyst.esriRasterEnvSettingEnum.esriRasterEnvValue, pEnv, pRasDS)

            ' Must run before the operations below. Otherwise they would use whatever default
            ' environment was set last, for example the one GetStorageRaster set with the storage
            ' polygons as mask.
            pRasAnaEnv.SetAsNewDefaultEnvironment()

            'Subtract TERRAIN Grid from Storage Area Grid
            Dim pGeoDs As IGeoDataset
            sFilename = m_pUtils.GetUniqueFileName(sPath, "cond")
            Dim pGeoDs1 As IGeoDataset
            Dim pGeoDs2 As IGeoDataset
            pGeoDs = pTerrainRaster
            ' The difference is storage elevation minus ground. For example, a storage surface of
            ' 105.0 over terrain at 102.5 gives 2.5, and over terrain at 106.0 gives -1.0.
            pGeoDs2 = pMathOp.Minus(pStorAreaGrid, pTerrainRaster)

            pRasAnaEnv = pRasMakerOp
            ' Builds a zero constant raster. With no extent given, it takes extent and cell size
            ' from the default environment set above.
            pGeoDs1 = pRasMakerOp.MakeConstant(0, False)
            sFilename = MiscUtil.GetUniqueFileName(sPath, "const", "")
            Dim pGeoDs4 As IGeoDataset
            Dim pGeoDs3 As IGeoDataset
            ' Produces 1 where the difference is zero or negative and 0 elsewhere. Continuing the
            ' example, 2.5 gives 0 and -1.0 gives 1.
            pGeoDs4 = pLogicalOp.LessThanEqual(pGeoDs2, pGeoDs1)
            sFilename = MiscUtil.GetUniqueFileName(sPath, "cond", "")
            ' SetNull returns NoData where the condition is true and the difference value
            ' elsewhere, so the 2.5 cell survives and the -1.0 cell becomes NoData.
            pGeoDs3 = pCondOp.SetNull(pGeoDs4, pGeoDs2)
            sFilename = MiscUtil.GetUniqueFileName(sPath, "Diff", "")

            GetStorageAreaInundation = pGeoDs3

        Catch ex As Exception
            MsgBox("GetStorageAreaInundation " & ex.ToString, , m_sTitle)
            GetStorageAreaInundation = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Rasterizes the storage-area layer found in the focus map by dataset name into a new GRID
    ''' under sPath, using sFieldName as the cell value. Returns Nothing when the layer is absent,
    ''' the field is missing or holds a null, or conversion throws.
    ''' </summary>
    Private Function GetStorageRaster(ByVal sStorAreaLayerName As String, ByVal sPath As String, ByVal sFieldName As String, Optional ByVal pQF As IQueryFilter = Nothing) As IGeoDataset
        '27may
        Try
            Dim pMXDoc As IMxDocument
            Dim pMap As IMap
            pMXDoc = m_pApp.Document
            pMap = pMXDoc.FocusMap
            Dim pFeatureLayer As IFeatureLayer
            Dim pWS As IWorkspace
            Dim pRFeatureDataset As IFeatureDataset '1018
            pFeatureLayer = m_pUtils.GetpLayerByDatasetName(pMap, sStorAreaLayerName, "")

            If pFeatureLayer Is Nothing Then
                GetStorageRaster = Nothing
                Exit Function
            End If

            Dim pFeatureClass As IFeatureClass
            Dim lFieldIndex As Integer
            Dim bDataValid As Boolean

            pFeatureClass = pFeatureLayer.FeatureClass
            ' FindField gives -1 for a missing field, which CheckNullElevations treats as invalid,
            ' so a wrong field name produces the same message as null elevations.
            lFieldIndex = pFeatureClass.FindField(sFieldName)
            bDataValid = CheckNullElevations(pFeatureClass, lFieldIndex)

            If Not bDataValid Then
                MsgBox("Storage Area layer has invalid or null elevation values." & vbLf & "Proceeding to delineate floodplain without storage areas.", MsgBoxStyle.OkOnly, "Floodplain Delineation")
                GetStorageRaster = Nothing
                Exit Function
            End If

            Dim pConvOp As IConversionOp
            Dim pEnv As IRasterAnalysisEnvironment
            Dim pFCDescriptor As IFeatureClassDescriptor

            pConvOp = New RasterConversionOpClass
            pEnv = pConvOp
            pEnv.Reset()
            pFCDescriptor = New FeatureClassDescriptorClass

            ' When pQF is given, only features passing the filter are rasterized; otherwise all
            ' features are.
            If pQF Is Nothing Then
                pFCDescriptor.Create(pFeatureClass, Nothing, sFieldName)
            Else
                pFCDescriptor.Create(pFeatureClass, pQF, sFieldName)
            End If
            ' Masking with the polygons themselves keeps cells outside every storage area as
            ' NoData, so the later subtraction only yields values inside storage areas.
            pEnv.Mask = pFeatureClass

            pWS = m_pUtils.SetRasterWorkspace(sPath)
            pEnv.OutWorkspace = pWS
            pEnv.SetCellSize(ESRI.ArcGIS.GeoAnalyst.esriRasterEnvSettingEnum.esriRasterEnvValue, GeoRasNetConfig.g_cellSize)
            ' This becomes the default environment for later Spatial Analyst calls until another
            ' one is set, which is why GetStorageAreaInundation resets and sets its own
            ' afterwards.
            pEnv.SetAsNewDefaultEnvironment()

            Dim sFilename As String
            sFilename = "s"

            Dim pOutputRasterDataset As IRasterDataset
            ' The unique name is built from the prefix "s", so repeated runs in the same folder do
            ' not collide with earlier grids.
            sFilename = m_pUtils.GetUniqueFileName(sPath, sFilename)
            pOutputRasterDataset = pConvOp.ToRasterDataset(pFCDescriptor, "GRID", pWS, sFilename)
            If pOutputRasterDataset Is Nothing Then
            Else
            End If

            GetStorageRaster = pOutputRasterDataset

        Catch ex As Exception
            GetStorageRaster = Nothing
            MsgBox(ex.ToString, , m_sTitle)
        End Try
    End Function

    ''' <summary>
    ''' Returns True only when a leftover FDTEMP shapefile exists in the configured output directory
    ''' and cannot be removed, after telling the user to delete it manually. Returns False when the
    ''' file is deleted or absent, or when the workspace or class cannot be opened.
    ''' </summary>
    Private Function GetShapeFile() As Boolean
        Try
            Dim pWSFact As IWorkspaceFactory
            pWSFact = New ShapefileWorkspaceFactoryClass
            Dim pFWS As IFeatureWorkspace
            pFWS = pWSFact.OpenFromFile(GeoRasNetConfig.g_sOutDirFullName, 0)
            Dim pFClass As IFeatureClass
            Dim pDataset As IDataset
            ' OpenFeatureClass throws when FDTEMP does not exist, which reaches the outer catch
            ' and yields False.
            pFClass = pFWS.OpenFeatureClass("FDTEMP")
            If Not pFClass Is Nothing Then
                pDataset = pFClass
                If pDataset.CanDelete = True Then
                    Try
                        pDataset.Delete()
                        GetShapeFile = False
                    Catch exDelete As Exception
                        GetShapeFile = True
                        MsgBox("Failed to delete residual 'FDTEMP' shapefile at the location: " & vbLf & GeoRasNetConfig.g_sOutDirFullName & vbLf & "Delete it manually from ArcCatalog, and retry floodplain delineation", MsgBoxStyle.Information, "Floodplain Delineation")
                    End Try
                Else
                    GetShapeFile = True
                    MsgBox("Failed to delete residual 'FDTEMP' shapefile at the location: " & vbLf & GeoRasNetConfig.g_sOutDirFullName & vbLf & "Delete it manually from ArcCatalog, and retry floodplain delineation", MsgBoxStyle.Information, "Floodplain Delineation")
                End If
            Else
                GetShapeFile = False
            End If
        Catch ex As Exception
            GetShapeFile = False
        End Try
    End Function

    ''' <summary>
    ''' True only when the field exists and no feature holds a null in it; a feature class with no
    ''' features passes. A missing field, the first null found, or any exception gives False.
    ''' </summary>
    Private Function CheckNullElevations(ByVal pFC As IFeatureClass, ByVal lFieldIndex As Integer) As Boolean
        '27may
        If lFieldIndex < 0 Then
            CheckNullElevations = False
            Exit Function
        End If

        Dim pFeatCur As IFeatureCursor = Nothing

        Try
            ' Opens a non-recycling cursor. The Finally block releases it on every exit, including
            ' the early Exit Function when a null is found.
            pFeatCur = pFC.Search(Nothing, False)
            CheckNullElevations = True
            Dim pFeat As IFeature

            pFeat = pFeatCur.NextFeature
            Do While Not pFeat Is Nothing
                If MiscUtil.IsDataNull(pFeat, lFieldIndex) Then
                    CheckNullElevations = False
                    Exit Function
                End If
                pFeat = pFeatCur.NextFeature
            Loop

        Catch ex As Exception
            CheckNullElevations = False
        Finally
            If Not pFeatCur Is Nothing Then
                MiscUtil.ReleaseComObject(pFeatCur)
                pFeatCur = Nothing
            End If
        End Try
    End Function

    ''' <summary>
    ''' Gives the floodplain layer a solid light-blue fill with a navy outline of width 1 and 50
    ''' percent transparency, then refreshes the table of contents and the view.
    ''' </summary>
    Private Sub ApplySymbology2Floodplain(ByVal pFeatureLayer As IFeatureLayer)
        Try
            Dim pGeoFeatureLayer As IGeoFeatureLayer
            pGeoFeatureLayer = pFeatureLayer
            Dim pLayerName As String
            pLayerName = pFeatureLayer.FeatureClass.AliasName
            Dim pColorLine As IColor = m_pUtils.GetRGBColor(0, 0, 128)
            Dim pColorFill As IColor = m_pUtils.GetRGBColor(165, 165, 255)
            Dim pLineSym As ILineSymbol
            pLineSym = New SimpleLineSymbolClass
            pLineSym.Color = pColorLine
            pLineSym.Width = 1

            If Not pGeoFeatureLayer Is Nothing Then
                Dim pFillSym As ISimpleFillSymbol
                pFillSym = m_pUtils.CreateSimpleFillSymbol(pColorFill, pLineSym, esriSimpleFillStyle.esriSFSSolid)
                Dim pSimRenderer As ISimpleRenderer
                ' The cast requires the layer's current renderer to be a simple renderer. Any
                ' other renderer throws, and the catch shows the failure message without changing
                ' the symbology.
                pSimRenderer = pGeoFeatureLayer.Renderer
                pSimRenderer.Symbol = pFillSym
            End If
            Dim pLayer As ILayer
            pLayer = pFeatureLayer
            Dim pLayerEffects As ILayerEffects
            pLayerEffects = pLayer
            pLayerEffects.Transparency = 50

            If Not m_pMXDoc Is Nothing Then
                m_pMXDoc.UpdateContents()
                m_pMXDoc.ActiveView.Refresh()
            End If
        Catch ex As Exception
            MsgBox("Failed to apply symbology to floodplain layer!", , m_sTitle)
        End Try
    End Sub

    'Dissolves input boundary selecting features with same value of dissolveField
    'The dissolve is done with a geoprocessing routine
    'Returns the output feature layer stored at sLocation
    Function DissolveFeaturesUsingGP(ByVal pInputFC As IFeatureClass, _
                            ByVal pWS As IWorkspace, _
                            ByVal dissolveField As String, _
                            ByVal SummaryFields As String, _
                            ByVal sOutputName As String, _
                            ByVal sLocation As String) As IFeatureLayer

        ' Runs the Dissolve geoprocessing tool through a late-bound dispatch object, then reopens
        ' the result by name from pWS and wraps it in a new layer. Returns Nothing after showing
        ' the error if any step throws.
        Dim gpDispatch As Object
        Try
            Dim pFL As IFeatureLayer
            Dim pSWS As IFeatureWorkspace
            'This is the current GDB that contains the result
            pSWS = pWS

            Dim sFCName As String
            Dim pRFeatureDataset As IFeatureDataset '1018

            Dim sPathToOutput As String

            'Get a unique feature class name
            sFCName = m_pUtils.GetUniqueFeatureClassName(pSWS, "Dissolve")

            ' This is plain concatenation, so sLocation must end with a path separator.
            sPathToOutput = sLocation & sFCName

            gpDispatch = CreateObject("esriGeoprocessing.GpDispatch.1", "")
            gpDispatch.Toolbox = "management"
            ' "#" leaves statistics fields at the tool default. MULTI_PART merges all features
            ' sharing a dissolveField value into one feature, even where their parts are disjoint.
            gpDispatch.Dissolve_management(pInputFC, sPathToOutput, dissolveField, "#", "MULTI_PART")

            Dim pFClass As IFeatureClass
            Dim pFW As IFeatureWorkspace
            pFW = pWS
            pFClass = MiscUtil.GetFeatureClass(pFW, sFCName)
            pFL = New FeatureLayerClass
            pFL.FeatureClass = pFClass
            pFL.Name = pFClass.AliasName

            gpDispatch = Nothing
            Dim pGPUtils As IGPUtilities

            pGPUtils = New GPUtilitiesClass
            pGPUtils = Nothing

            DissolveFeaturesUsingGP = pFL
        Catch ex As Exception
            MsgBox(ex.ToString, , m_sTitle)
            DissolveFeaturesUsingGP = Nothing
            gpDispatch = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds a fresh environment from the first band of pGeoGrid and installs it as the default:
    ''' cell size, output workspace, extent, spatial reference and optional mask. Returns Nothing
    ''' after a message if the raster cannot be read.
    ''' </summary>
    Private Function SetAnalysisEnvironment1(ByVal pGeoGrid As IRaster, _
        Optional ByVal pExt As IEnvelope = Nothing, _
        Optional ByVal pMask As IGeoDataset = Nothing, _
        Optional ByVal pSnapRaster As IRasterDataset = Nothing) As IRasterAnalysisEnvironment

        Try
            Dim pRasAnaEnv As IRasterAnalysisEnvironment
            pRasAnaEnv = New RasterAnalysisClass
            pRasAnaEnv.Reset()
            Dim pRasProps As IRasterProps
            pRasProps = pGeoGrid
            Dim pRasBands As IRasterBandCollection
            pRasBands = pRasProps
            Dim pRasBand As IRasterBand
            pRasBand = pRasBands.Item(0)
            Dim pDataset As IDataset
            pDataset = pRasBand
            pRasProps = pRasBand
            Dim dWidth, dHeight As Object
            dWidth = (pRasProps.MeanCellSize).X
            dHeight = (pRasProps.MeanCellSize).Y
            ' Uses the coarser of the two cell dimensions, so a 10 by 12.5 cell gives 12.5. A zero
            ' result leaves the cell size unset.
            dWidth = IIf(dWidth > dHeight, dWidth, dHeight)
            If dWidth <> 0 Then
                pRasAnaEnv.SetCellSize(ESRI.ArcGIS.GeoAnalyst.esriRasterEnvSettingEnum.esriRasterEnvValue, dWidth)
            End If

            Dim pWS As IWorkspace = Nothing
            If pWS Is Nothing Then
                pWS = pDataset.Workspace
            End If
            If Not pWS Is Nothing Then
                pRasAnaEnv.OutWorkspace = pWS
            End If

            ' A caller extent takes precedence over the raster's own. With a snap raster, it is
            ' aligned to that raster's cells.
            If Not pExt Is Nothing Then
                If Not pSnapRaster Is Nothing Then
                    pRasAnaEnv.SetExtent(ESRI.ArcGIS.GeoAnalyst.esriRasterEnvSettingEnum.esriRasterEnvValue, pExt, pSnapRaster)
                Else
                    pRasAnaEnv.SetExtent(ESRI.ArcGIS.GeoAnalyst.esriRasterEnvSettingEnum.esriRasterEnvValue, pExt)
                End If
            Else
                If Not pRasProps.Extent Is Nothing Then
                    pRasAnaEnv.SetExtent(ESRI.ArcGIS.GeoAnalyst.esriRasterEnvSettingEnum.esriRasterEnvValue, pRasProps.Extent)
                End If
            End If

            If Not pRasProps.SpatialReference Is Nothing Then
                pRasAnaEnv.OutSpatialReference = pRasProps.SpatialReference
            End If
            If Not pMask Is Nothing Then
                pRasAnaEnv.Mask = pMask
            End If

            ' Unlike SetAnalysisEnvironment2, this makes the settings the default for later
            ' operators.
            pRasAnaEnv.SetAsNewDefaultEnvironment()
            SetAnalysisEnvironment1 = pRasAnaEnv

        Catch ex As Exception
            SetAnalysisEnvironment1 = Nothing
            MsgBox("SetAnalysisEnvironment1 " & vbLf & ex.ToString, , "SetAnalysisEnvironment1 ")
        End Try
    End Function

    ''' <summary>
    ''' Resets and refills the caller's environment object, which is also returned, with the same
    ''' settings as SetAnalysisEnvironment1 except that output goes to the configured output
    ''' directory. It does not make the environment the default, so only operators using pEnv see
    ''' it.
    ''' </summary>
    Private Function SetAnalysisEnvironment2(ByRef pEnv As IRasterAnalysisEnvironment, _
        ByVal pGeoGrid As IRaster, Optional ByVal pExt As IEnvelope = Nothing, _
        Optional ByVal pMask As IGeoDataset = Nothing, _
        Optional ByVal pSnapRaster As IRasterDataset = Nothing) As IRasterAnalysisEnvironment

        Try
            Dim pWS As IWorkspace
            pEnv.Reset()
            Dim pWSF As IWorkspaceFactory
            pWSF = New RasterWorkspaceFactoryClass
            ' If this open returns Nothing, the band's own workspace is used below instead.
            pWS = pWSF.OpenFromFile(GeoRasNetConfig.g_sOutDirFullName, m_pApp.hWnd)
            Dim pRasProps As IRasterProps
            pRasProps = pGeoGrid
            Dim pRasBands As IRasterBandCollection
            pRasBands = pRasProps
            Dim pRasBand As IRasterBand
            pRasBand = pRasBands.Item(0)
            Dim pDataset As IDataset
            pDataset = pRasBand
            pRasProps = pRasBand
            Dim dWidth, dHeight As Double
            dWidth = pRasProps.MeanCellSize.X
            dHeight = pRasProps.MeanCellSize.Y
            dWidth = IIf(dWidth > dHeight, dWidth, dHeight)
            If dWidth <> 0 Then
                pEnv.SetCellSize(ESRI.ArcGIS.GeoAnalyst.esriRasterEnvSettingEnum.esriRasterEnvValue, dWidth)
            End If

            If pWS Is Nothing Then
                pWS = pDataset.Workspace
            End If
            If Not pWS Is Nothing Then
                pEnv.OutWorkspace = pWS
            End If

            If Not pExt Is Nothing Then
                If Not pSnapRaster Is Nothing Then
                    pEnv.SetExtent(ESRI.ArcGIS.GeoAnalyst.esriRasterEnvSettingEnum.esriRasterEnvValue, pExt, _
                        pSnapRaster)
                Else
                    pEnv.SetExtent(ESRI.ArcGIS.GeoAnalyst.esriRasterEnvSettingEnum.esriRasterEnvValue, pExt)
                End If
            Else
                If Not pRasProps.Extent Is Nothing Then
                    pEnv.SetExtent(ESRI.ArcGIS.GeoAnalyst.esriRasterEnvSettingEnum.esriRasterEnvValue, pRasProps.Extent)
                End If
            End If

            If Not pRasProps.SpatialReference Is Nothing Then
                pEnv.OutSpatialReference = pRasProps.SpatialReference
            End If

            If Not pMask Is Nothing Then
                pEnv.Mask = pMask
            End If

            SetAnalysisEnvironment2 = pEnv

        Catch ex As Exception
            SetAnalysisEnvironment2 = Nothing
            MsgBox("SetAnalysisEnvironment2 " & vbLf & ex.ToString, , "SetAnalysisEnvironment2 ")
        End Try
    End Function

    ''' <summary>
    ''' Returns the feature class behind the map layer whose dataset name matches sStorAreaFCName,
    ''' or Nothing when no layer matches or the lookup throws.
    ''' </summary>
    Private Function GetStorageAreaFC(ByRef pMap As IMap, ByVal sStorAreaFCName As String) As IFeatureClass

        Try
            Dim pFeatureLayer As IFeatureLayer

            pFeatureLayer = m_pUtils.GetpLayerByDatasetName(pMap, sStorAreaFCName, "")

            If pFeatureLayer Is Nothing Then
                GetStorageAreaFC = Nothing
                Exit Function
            End If
            GetStorageAreaFC = pFeatureLayer.FeatureClass
        Catch ex As Exception
            GetStorageAreaFC = Nothing
            MsgBox(ex.ToString, , m_sTitle)
        End Try
    End Function

End Class
