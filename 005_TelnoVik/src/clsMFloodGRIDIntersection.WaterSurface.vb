' Builds flood water-surface and floodplain outputs for the command: a water-surface grid is
' combined with a storage-area grid by mosaicking, grids are turned into polygons and copied into
' the cross-section feature dataset, a profile's flood polygons are merged into one feature, and a
' tile polygon is outlined on the map. GetCombinedWaterSurface hands its two raster paths to
' MosaicRasterUsingGP, and the output rasters and temporary shapefiles go to
' GeoRasNetConfig.g_sOutDirFullName. The methods share class fields such as m_pApp, m_pUtils and
' m_pMap, a cached m_pFeatureWorkspace, and the profile choice that the selection dialog's event
' stores. Progress lines go to the log only when bLogFileExists is set.
Option Explicit On

Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.ArcMapUI

Imports ESRI.APWR.GISXDE
Imports ESRI.APWR.GISXDE.ArcGISCommun
Imports ESRI.APWR.ApFramework

Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Framework

Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geoprocessor
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesGDB

Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.esriSystem

Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.ConversionTools
Imports ESRI.ArcGIS.Output
Imports Microsoft.VisualBasic
Imports System.Math
Imports System.Collections
Imports System.IO

Partial Public Class clsMFloodGRIDIntersection
    Inherits BaseCommand

#Region "Class Member Variables"

#End Region

    ''' <summary>
    ''' Returns a water-surface grid in which the storage-area grid takes priority over the
    ''' bounding-polygon water surface where the two overlap. It returns pWSDS unchanged when there
    ''' is no storage-area class or no storage raster is found, and Nothing when the bounding
    ''' polygon is missing or any step throws.
    ''' </summary>
    Private Function GetCombinedWaterSurface(ByVal pWSDS As IGeoDataset, ByVal pSA As IFeatureClass, _
            ByVal pBP As IFeatureClass, Optional ByVal pQF As IQueryFilter = Nothing) As IGeoDataset
        Dim pSAExtent As IEnvelope
        Dim pSARasterDS As IRasterDataset
        Dim pSARaster As IRaster
        Dim pGeoAnalEnv As IRasterAnalysisEnvironment
        Dim pMapDoc As IMxDocument
        Dim pMap As IMap
        Dim pBPGeoDS As IGeoDataset
        Dim pRasterMaker As IRasterMakerOp
        Dim pZeroGeoDS, pOneGeoDS As IGeoDataset
        Dim pCondOp As IConditionalOp
        Dim pCombSurfaceGeoDS As IGeoDataset
        Dim pSARasterBandCollection As IRasterBandCollection
        Dim sSAFCName As String
        Dim pRasterWSFactory As IWorkspaceFactory
        Dim pRasterWS As IWorkspace
        Dim pSARasterGeomProc As IRasterGeometryProc
        Dim pSAWSRaster As IGeoDataset
        Dim pMaskFC As IFeatureClass
        Dim pSAGeoDS1 As IGeoDataset
        Dim pSpatRef As ISpatialReference
        Dim pInRasColl As Collection
        Dim sRasterPath As String
        Dim pOutRasLayer As IRasterLayer
        Dim pOutRas As IRaster


        Try
            ' A missing storage-area class is checked first, so pWSDS comes back even when pBP is
            ' also Nothing.
            If pSA Is Nothing Then
                GetCombinedWaterSurface = pWSDS
                Exit Function
            ElseIf pBP Is Nothing Then
                GetCombinedWaterSurface = Nothing
                Exit Function
            End If
            pMapDoc = m_pApp.Document
            pMap = pMapDoc.FocusMap

            If bLogFileExists Then MiscUtil.WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Start getting bounding polygon water grid.")
            ' The bounding-polygon class is used as a geodataset so that its extent sets the first
            ' analysis environment.
            pBPGeoDS = pBP
            pSAExtent = pBPGeoDS.Extent
            pSARasterDS = pWSDS
            pSARaster = pSARasterDS.CreateDefaultRaster()
            pGeoAnalEnv = SetAnalysisEnvironment1(pSARaster, pSAExtent, pBPGeoDS, pSARasterDS)
            pRasterMaker = New RasterMakerOp
            ' The rasters made here are constant zero over the analysis extent and serve only as
            ' the condition and true input of the Con call below.
            pZeroGeoDS = pRasterMaker.MakeConstant(0.0#, False)
            pOneGeoDS = pRasterMaker.MakeConstant(0.0#, False)

            pCondOp = New RasterConditionalOp
            ' With a condition of zero everywhere, Con always takes the false input, so the result
            ' is pWSDS copied over the bounding-polygon environment.
            pCombSurfaceGeoDS = pCondOp.Con(pZeroGeoDS, pZeroGeoDS, pWSDS)
            If bLogFileExists Then MiscUtil.WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Bounding polygon water grid obtained.")

            sSAFCName = pSA.AliasName
            ' The storage raster is looked up by the storage-area alias name, the output
            ' directory, the current profile name and the optional filter.
            pSAWSRaster = GetStorageRaster(sSAFCName, GeoRasNetConfig.g_sOutDirFullName, m_sProfileName, pQF)
            If Not pSAWSRaster Is Nothing Then
                If bLogFileExists Then
                    MiscUtil.WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Storage area grid obtained.")
                    MiscUtil.WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Starting to mosaic the bounding polygon and storage grids.")
                End If
            Else
                GetCombinedWaterSurface = pWSDS 'Return the total WS grid
                Exit Function
            End If
            ' The environment is set again, this time from the mask built from both feature
            ' classes, so later raster work uses the mask extent rather than the bounding-polygon
            ' extent.
            pMaskFC = GetMaskFeatureClass(pBP, pSA)
            If bLogFileExists Then MiscUtil.WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Mask feature class obtained.")
            pBPGeoDS = pMaskFC
            pSAExtent = pBPGeoDS.Extent
            pGeoAnalEnv = SetAnalysisEnvironment1(pSARaster, pSAExtent, pMaskFC, pSARasterDS)
            If bLogFileExists Then MiscUtil.WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Raster analysis environment set.")

            pSpatRef = pWSDS.SpatialReference
            pRasterWSFactory = New RasterWorkspaceFactory
            pRasterWS = pRasterWSFactory.OpenFromFile(GeoRasNetConfig.g_sOutDirFullName, m_pApp.hWnd)
            pSARasterGeomProc = New RasterGeometryProc
            pOutRas = New Raster
            pSARasterBandCollection = pOutRas
            If bLogFileExists Then MiscUtil.WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "New empty mosaic raster created.")

            ' Band appends sit in their own Try blocks, so a failure shows a message box and the
            ' method goes on to the mosaic step.
            Try
                pSARaster = pCombSurfaceGeoDS
                pSARasterBandCollection.AppendBands(pSARaster)
            Catch ex As Exception
                MsgBox(ex.ToString)
            End Try
            If bLogFileExists Then MiscUtil.WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, _
                    "Bounding polygon grid added to mosaic raster.")
            Try
                pSARasterDS = pSAWSRaster
                pSARaster = pSARasterDS.CreateDefaultRaster()
                pSARasterBandCollection.AppendBands(pSARaster)
            Catch ex As Exception
                MsgBox(ex.ToString)
            End Try
            If bLogFileExists Then MiscUtil.WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, _
                    "Storage raster added to mosaic raster.")

            ' sSAFCName is reused here to hold a new unique output raster name with the prefix WS.
            sSAFCName = m_pUtils.GetUniqueFileName(GeoRasNetConfig.g_sOutDirFullName, "WS")
            pInRasColl = New Collection
            pSARasterDS = pSAWSRaster
            ' The storage raster path is added to the collection first. Because the mosaic uses
            ' the FIRST method, storage values win over the bounding-polygon surface wherever both
            ' have cells.
            sRasterPath = pSARasterDS.CompleteName
            pInRasColl.Add(sRasterPath)
            pSARaster = pCombSurfaceGeoDS
            pOutRasLayer = New RasterLayer
            ' A temporary raster layer is built only to read back the file path of the Con result,
            ' which then becomes the second mosaic input.
            pOutRasLayer.CreateFromRaster(pSARaster)
            sRasterPath = pOutRasLayer.FilePath
            pInRasColl.Add(sRasterPath)

            pSAGeoDS1 = MosaicRasterUsingGP(pInRasColl, GeoRasNetConfig.g_sOutDirFullName, sSAFCName, "")
            If bLogFileExists Then
                MiscUtil.WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Mosaic raster saved ")
            End If

            ' The mosaic output is opened again by name from the output directory, and this
            ' reference is what the method returns.
            pSAGeoDS1 = m_pUtils.OpenRasterDataset(sSAFCName, GeoRasNetConfig.g_sOutDirFullName, Nothing) 'open mosaiced raster layer
            GetCombinedWaterSurface = pSAGeoDS1
            If bLogFileExists Then MiscUtil.WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, _
                        "Reference to mosaiced water surface grid obtained.")

        Catch ex As Exception
            ' Any failure is reported in a message box and gives Nothing rather than the input
            ' grid.
            MsgBox(ex.ToString, , "GetCombinedWaterSurface")
            GetCombinedWaterSurface = Nothing
        Finally
            pCondOp = Nothing
            pRasterMaker = Nothing
            pZeroGeoDS = Nothing
            pSARasterGeomProc = Nothing
            pSpatRef = Nothing
            pRasterWSFactory = Nothing
            pRasterWS = Nothing
            pSARasterGeomProc = Nothing
            pOutRas = Nothing
            pSARasterBandCollection = Nothing
            pSAWSRaster = Nothing
        End Try

    End Function
    ''' <summary>
    ''' Runs the geoprocessing MosaicToNewRaster tool on the paths in pInRasterPath and returns the
    ''' new single-band raster opened from Output_Location, or Nothing if anything throws.
    ''' </summary>
    Private Function MosaicRasterUsingGP(ByVal pInRasterPath As Collection, ByVal Output_Location As String, ByVal sOutRaster As String, Optional ByVal cellsize As String = "") As IRasterDataset
        'Mosaic raster layers using gp
        Dim sRasterPath As String
        Dim pGeoProcessor As Geoprocessor
        Dim i As Integer
        Dim r As Object
        Dim strMsg As String
        Dim pMosaicToNewRaster As ESRI.ArcGIS.DataManagementTools.MosaicToNewRaster

        Dim pOutFC As IFeatureClass = Nothing

        Try
            Dim pLicenser32D1 As esriLicenseStatus
            ' The 3D Analyst extension is checked out first. If that does not succeed, the
            ' MiscUtil helper is tried, and its status is not checked again afterwards.
            pLicenser32D1 = MiscUtil.g_AoInitialize.CheckOutExtension(esriLicenseExtensionCode.esriLicenseExtensionCode3DAnalyst)
            If pLicenser32D1 <> esriLicenseStatus.esriLicenseCheckedOut Then
                pLicenser32D1 = CType(CInt(MiscUtil.CheckOutSpatial3DAnalystLicense()), esriLicenseStatus)
            End If
            pGeoProcessor = New Geoprocessor
            pGeoProcessor.ResetEnvironments()
            pGeoProcessor.AddOutputsToMap = False
            ' Outputs are kept off the map, and an existing raster with the same name in the
            ' output location is overwritten.
            pGeoProcessor.OverwriteOutput = True

            ' The Collection is 1-based and its paths are joined with semicolons, so the inputs A
            ' and B become "A;B", keeping the order that FIRST mosaicking relies on.
            For i = 1 To pInRasterPath.Count
                If i = 1 Then
                    sRasterPath = pInRasterPath.Item(i)
                Else
                    sRasterPath = sRasterPath & ";" & pInRasterPath.Item(i)
                End If
            Next i

            pMosaicToNewRaster = New ESRI.ArcGIS.DataManagementTools.MosaicToNewRaster
            pMosaicToNewRaster.input_rasters = sRasterPath
            pMosaicToNewRaster.number_of_bands = 1
            pMosaicToNewRaster.output_location = Output_Location
            pMosaicToNewRaster.raster_dataset_name_with_extension = sOutRaster
            pMosaicToNewRaster.mosaic_method = "FIRST"
            ' An empty cellsize string leaves the tool's own cell-size default in place. Any other
            ' value must parse as a Double, or the Catch below handles it.
            If cellsize.Length > 0 Then
                pMosaicToNewRaster.cellsize = CDbl(cellsize)
            End If

            r = pGeoProcessor.Execute(pMosaicToNewRaster, Nothing)

            strMsg = ""
            ' All tool messages are gathered into one line-feed-separated string.
            If pGeoProcessor.MessageCount > 0 Then
                For i = 0 To pGeoProcessor.MessageCount - 1
                    strMsg = strMsg & pGeoProcessor.GetMessage(i) & vbLf
                Next i
            End If
            If strMsg.Length > 0 Then
            End If

            Dim pUtils As New ApUtilsGen
            ' The result is opened from disk by name instead of being taken from the Execute
            ' return value.
            Dim pRasterDS As IRasterDataset = pUtils.OpenRasterDataset(sOutRaster, Output_Location, Nothing)
            MosaicRasterUsingGP = pRasterDS

        Catch ex As Exception
            ' Failures show a fixed message without exception details.
            MsgBox("Failed to mosaic rasters", , "Floodplain Delineation")
            MosaicRasterUsingGP = Nothing
            Exit Function
        Finally
            pGeoProcessor = Nothing
        End Try



    End Function
    ''' <summary>
    ''' The data actually converted to polygons is pGeoIn. pRaster and pGeoIn's extent only feed the
    ''' analysis environment set up on the conversion operator.
    ''' </summary>
    Private Function GridToPolygon1(pRaster As IRaster, pGeoIn As IGeoDataset, _
            pWS As IWorkspace, sName As String, sWeeding As Boolean) As IGeoDataset
        '   Purpose:    Converts a GRID data set to polygon and stores it in a given feature database.
        '   Input:      pRaster:        IRaster interface [SOURCE] to the input data <raster>, required argument.
        '               pGeoIn:         IGeoDataset of the polygon template to be used to export the polygon, required
        '               pWS:            IWorkspace interface specifying feature database for the output polygon, required.
        '               sName:          String specifying name of the output polygon, required.
        '               sWeeding:       Boolean value with true indicating to weed (simplify) the output polygons, required.
        Dim pConvOp As IConversionOp
        Dim pRAEnv As IRasterAnalysisEnvironment
        Dim pGeoDSOut As IGeoDataset
        Try
            pConvOp = New RasterConversionOp
            ' The conversion operator also implements the analysis-environment interface, so this
            ' cast lets its extent and cell settings be changed before the conversion.
            pRAEnv = pConvOp
            pRAEnv = SetAnalysisEnvironment2(pRAEnv, pRaster, pGeoIn.Extent.Envelope, pGeoIn, Nothing)
            pGeoDSOut = pConvOp.RasterDataToPolygonFeatureData(pGeoIn, pWS, sName, sWeeding)
            GridToPolygon1 = pGeoDSOut
        Catch pError As System.Exception
            MsgBox(pError.ToString)
            GridToPolygon1 = Nothing
        End Try

    End Function

#Region "Profile Selection OK Event"
    ''' <summary>
    ''' Stores the profiles chosen in the selection dialog and sets m_bDlgOK, so code that waits for
    ''' the dialog can tell that it was confirmed.
    ''' </summary>
    Private Sub m_pFrmProfileSelect_SelectedProfiles(ByRef pDict As System.Collections.Hashtable) Handles m_pFrmProfileSelect.SelectedProfiles

        Try
            'Get selected profiles from return
            m_pSelectedProfiles = pDict
            m_bDlgOK = True
        Catch ex As Exception
            MsgBox(ex.ToString, , m_sTitle)
        End Try

    End Sub
#End Region

    ''' <summary>
    ''' Opens a raster catalog by name. As a side effect it leaves the opened workspace in the
    ''' shared field m_pRWSEx.
    ''' </summary>
    Private Function OpenRasterCatalog(sLocation As String, sName As String) As IRasterCatalog
        'Purpose:   Opens the given Raster catalog
        'Inputs:    sLocation: String specifying the workspace of the raster catalog, required.
        '           sName: String specifying raster catalog name, required.
        'Uses:      MiscUtil.OpenRasterCatalogWorkspace(sLocation) to set m_pRWSEx.
        Dim pRCLX As IRasterCatalog
        Try
            m_pRWSEx = MiscUtil.OpenRasterCatalogWorkspace(sLocation)
            pRCLX = m_pRWSEx.OpenRasterCatalog(sName)
            OpenRasterCatalog = pRCLX
        Catch ex As Exception
            ' Any error, such as a missing workspace or catalog, returns Nothing without a
            ' message.
            OpenRasterCatalog = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns the feature class named "b" plus the profile name inside the cross-section feature
    ''' dataset, for example bPF1 for profile PF1, or Nothing when the conversion fails.
    ''' </summary>
    Private Function ConvertGrid2Poly4Tile(sProfileName As String, sProfileDesc As String, _
            ByVal pPolyRaster As IGeoDataset, ByVal pRaster As IRaster) As IFeatureClass
        'Purpose:   Converts the floodplain grid of a profile to polygons and copies them
        '           into the feature dataset of the cross sections.

        Dim sMsg As String
        Dim pFC As IFeatureClass
        Dim pGeoDS2 As IGeoDataset
        Dim pFLay As IFeatureLayer
        Dim pFL As IFeatureLayer
        Dim pDelLayer As IFeatureLayer
        Dim pID As IDataset
        Dim sDSName As String
        Dim pWS As IWorkspace
        Dim pFeatWkspc As IFeatureWorkspace
        Dim pOutFeatClass As IFeatureClass
        Dim pAppRef As ESRI.ArcGIS.Framework.AppRef

        Try
            'Build file name
            sDSName = "b" & sProfileName
            'Open feature workspace
            pWS = m_pUtils.OpenVectorWorkSpace(GeoRasNetConfig.g_sOutDirFullName, m_pApp.hWnd)
            If bLogFileExists Then MiscUtil.WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Converting floodplain GRID to polygon for profile " & sProfileDesc & ".")
            pSbar.Message(0) = "Converting floodplain GRID to polygon for profile " & sProfileDesc & "..."
            'Convert the grid to poly
            Dim sFCName As String = m_pUtils.GetUniqueFileName(GeoRasNetConfig.g_sOutDirFullName, "poly")
            ' GetShapeFile returning True means a leftover FDTemp shapefile could not be cleared.
            ' Conversion is then skipped, pGeoDS2 stays Nothing, and the method exits below.
            If Not GetShapeFile() Then
                pGeoDS2 = MiscUtil.GridToPolygon(pPolyRaster, pWS, "FDTemp", m_bGeneralize)
            Else
                sMsg = "FDTEMP shapefile exists already, and could not be removed programmatically" & vbLf & "User needs to delete it from ArcCatalog."
                MiscUtil.WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, sMsg & vbLf & " profile " & sProfileDesc & ".")
                MsgBox(sMsg & vbLf & " profile " & sProfileDesc)
            End If
            pRaster = Nothing 'remove lock on the grid
            If bLogFileExists Then
                If pGeoDS2 Is Nothing Then
                    MiscUtil.WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Failed to convert floodplain GRID to polygon for profile " & sProfileDesc & ".")
                    Exit Function
                Else
                    MiscUtil.WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Successfully converted floodplain GRID to polygon for profile " & sProfileDesc & ".")
                End If
            End If

            ' This check is needed because the one above only runs when logging is on.
            If pGeoDS2 Is Nothing Then Exit Function

            pFL = New FeatureLayer
            pFL.FeatureClass = pGeoDS2
            ' When merging is ticked, polygons are dissolved on GRIDCODE into a new class.
            ' Otherwise the FDTemp class itself is wrapped in a layer and carried forward.
            If m_pFrmProfileSelect.chkMergeFeatures.Checked Then
                If bLogFileExists Then MiscUtil.WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Dissolving floodplain polygon for profile " & sProfileDesc & ".")
                pSbar.Message(0) = "Dissolving floodplain polygon for profile " & sProfileDesc & "..."
                pFLay = MiscUtil.DissolveFeaturesGP(m_pApp, pGeoDS2, "Dissolve", pWS, "GRIDCODE", sMsg)
                If bLogFileExists Then
                    If pFLay Is Nothing Then
                        MiscUtil.WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Failed to dissolve floodplain polygon for profile " & sProfileDesc & ".")
                    Else
                        MiscUtil.WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Successfully dissolved floodplain polygon for profile " & sProfileDesc & ".")
                    End If
                End If
            Else
                pFLay = New FeatureLayer
                pFLay.FeatureClass = pGeoDS2
            End If
            pFC = pFLay.FeatureClass

            ' After a dissolve, the undissolved FDTemp class is no longer needed and is deleted.
            If m_pFrmProfileSelect.chkMergeFeatures.Checked Then
                'Remove the transient polygon feature class from workspace
                pID = pFL.FeatureClass
                If pID.CanDelete Then
                    pID.Delete()
                End If
            End If
            'Copy the polygon feature class into the cross-section feature dataset
            If bLogFileExists Then MiscUtil.WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Creating floodplain feature class for profile " & sProfileDesc & ".")
            pSbar.Message(0) = "Creating floodplain feature class for profile " & sProfileDesc & "..."
            pAppRef = m_pApp
            With GeoRasNetConfig.g_pXSectionFC.FeatureDataset
                pFeatWkspc = GeoRasNetConfig.g_pXSectionFC.FeatureDataset.Workspace
                ' If the target class already exists, the data is copied into it under its alias
                ' name with mode 1. Otherwise mode 0 creates it, and it is then fetched by name.
                If MiscUtil.IsFeatureClassInWorkSpace(sDSName, pFeatWkspc) Then
                    pOutFeatClass = MiscUtil.GetFeatureClass(pFeatWkspc, sDSName)
                    m_pUtils.CopyFeatureClassWithData(pAppRef, pFC, .Name, pOutFeatClass.AliasName, pFeatWkspc, 1)
                Else
                    m_pUtils.CopyFeatureClassWithData(pAppRef, pFC, .Name, sDSName, pFeatWkspc, 0)
                    pOutFeatClass = MiscUtil.GetFeatureClass(pFeatWkspc, sDSName)
                End If
            End With
            pAppRef = Nothing
            If bLogFileExists Then
                If pOutFeatClass Is Nothing Then
                    MiscUtil.WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Failed to create floodplain feature class for profile " & sProfileDesc & ".")
                Else
                    MiscUtil.WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Floodplain feature class created for profile " & sProfileDesc & ".")
                End If
            End If
            ' Any map layer with the transient layer's name is removed before its class is
            ' deleted, so the map keeps no layer pointing at data that no longer exists.
            If Not pFLay Is Nothing Then
                pDelLayer = m_pUtils.GetpLayerByName(m_pMap, pFLay.Name, False)
                If Not pDelLayer Is Nothing Then
                    m_pMap.DeleteLayer(pDelLayer)
                End If
            End If
            ' This deletes the dissolve output, or FDTemp itself when merging is off. The copy in
            ' the cross-section dataset is kept.
            pID = pFLay.FeatureClass
            If pID.CanDelete Then
                pID.Delete()
                MiscUtil.WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Deleted transient dissolve shapefile for profile " & sProfileDesc & ".")
            Else
                MiscUtil.WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Failed to delete transient dissolve shapefile for profile " & sProfileDesc & ".")
            End If
            Return pOutFeatClass 'Return copied feature class

        Catch ex As Exception
            MsgBox("Failed to convert raster catalog to flood polygons " & vbLf & ex.ToString, , "ConvertGrid2Poly4Tile")
            MiscUtil.WriteLine("Information", frmMsg.GxDEMsgsDGV, TStream, "Failed to delete transient dissolve shapefile for profile " & sProfileDesc & "." & vbLf & ex.ToString)
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Replaces every feature of pFloodFC with a single feature whose shape is the union of all of
    ''' them, and returns the same class, or Nothing on failure.
    ''' </summary>
    Private Function UnionFloodPolygons4Tile(ByRef pFloodFC As IFeatureClass) As IFeatureClass
        'Purpose:   Unions all the flood polygons of a profile into a single polygon.
        'Returns:   poly feature class with all the flood polygons unioned into a single polygon.
        Dim pFCursor As IFeatureCursor
        Dim pTopoOp As ITopologicalOperator2
        Dim pFeature As IFeature
        Dim pWSE As IWorkspaceEdit
        Dim pWS As IWorkspace
        Dim i As Integer
        Dim pTable As ITable
        Dim pQFilter As IQueryFilter
        Dim pField As IField
        Dim bStartedEdit As Boolean = False

        Try
            ' The geodatabase workspace is opened once and cached in m_pFeatureWorkspace for later
            ' calls.
            If m_pFeatureWorkspace Is Nothing Then
                pWS = MiscUtil.GetGeodatabase(GeoRasNetConfig.g_sGDBShortName, True, GeoRasNetConfig.g_sOutDirFullName)
                m_pFeatureWorkspace = pWS
            End If
            pWS = m_pFeatureWorkspace
            pWSE = pWS
            ' An edit session is started only if none is running, and bStartedEdit makes sure that
            ' only a session started here gets stopped here.
            If Not pWSE.IsBeingEdited Then
                pWSE.StartEditing(False)
                bStartedEdit = True
            End If
            pFCursor = pFloodFC.Search(Nothing, False)
            pFeature = pFCursor.NextFeature
            i = 0
            ' The first feature's shape copy seeds the union and each later shape is added to it.
            ' For three features the result is (A ∪ B) ∪ C.
            Do While Not pFeature Is Nothing
                i = i + 1
                If i = 1 Then
                    pTopoOp = pFeature.ShapeCopy
                Else
                    pTopoOp = pTopoOp.Union(pFeature.ShapeCopy)
                End If
                pFeature = pFCursor.NextFeature
            Loop
            ' The cursor is released before features are created and deleted. Setting it to
            ' Nothing keeps the Finally block from releasing it a second time.
            If Not pFCursor Is Nothing Then
                MiscUtil.ReleaseComObject(pFCursor)
                pFCursor = Nothing
            End If

            'Create a new merge feature in the input feature class and delete the original polys
            Dim pNewFeature As IFeature = pFloodFC.CreateFeature
            ' The new feature's OID is read so that this feature can be kept when the rest are
            ' deleted.
            Dim iFID As Integer = pNewFeature.OID
            pNewFeature.Shape = pTopoOp
            pNewFeature.Store()

            'Delete features with FIDs other than the one of the dissolved merge polygon
            pQFilter = New QueryFilter
            ' The first field is taken as the ID column. For a new OID of 57 and a field named
            ' FID, the clause is "FID <> 57", which deletes every original polygon.
            pField = pFloodFC.Fields.Field(0)
            pQFilter.WhereClause = pField.Name & " <> " & iFID
            pTable = pFloodFC
            pTable.DeleteSearchedRows(pQFilter)

            ' Edits are saved only when this method opened the session.
            If Not pWSE Is Nothing AndAlso bStartedEdit Then pWSE.StopEditing(True)
            UnionFloodPolygons4Tile = pFloodFC

        Catch ex As Exception
            ' Edits of a session started here are discarded on failure, so the original polygons
            ' remain when the union or delete throws.
            If Not pWSE Is Nothing AndAlso bStartedEdit Then pWSE.StopEditing(False)
            MsgBox("Failed to union flood polygons for profile " & m_sProfileName & vbLf & ex.ToString, , m_sTitle)
            UnionFloodPolygons4Tile = Nothing
            Exit Function
        Finally
            If Not pFCursor Is Nothing Then
                MiscUtil.ReleaseComObject(pFCursor)
                pFCursor = Nothing
            End If
        End Try

    End Function
    ''' <summary>
    ''' Draws the boundary of the feature's shape as a graphic line on the map and refreshes the
    ''' active view.
    ''' </summary>
    Private Function OutlineTilePolygon(pFeature As IFeature)
        Dim pTopoOp As ITopologicalOperator2
        Dim pLineGeom As ICurve

        ' Errors are swallowed, so a failure to draw leaves the map unchanged without any message.
        Try
            pTopoOp = pFeature.ShapeCopy
            ' Boundary of a polygon gives its outline as a curve, which AddGraphicLine draws as a
            ' map graphic.
            pLineGeom = pTopoOp.Boundary
            m_pUtils.AddGraphicLine(pLineGeom, m_pMap, 2, Nothing, 0, "line", False, 0, False)
            m_pMXDoc.ActiveView.Refresh()
        Catch ex As Exception
        Finally
            pTopoOp = Nothing
            pLineGeom = Nothing
        End Try

    End Function

End Class
