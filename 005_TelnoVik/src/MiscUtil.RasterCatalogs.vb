Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessor
Imports ESRI.ArcGIS.Geoprocessing

Imports ESRI.ArcGIS.Output
Imports ESRI.ArcGIS.SpatialAnalyst

Imports System.Runtime.InteropServices.Marshal
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.SystemUI
Partial Public Class MiscUtil

#Region "Layer Routines"

    '
    'Purpose: This Function gets the raster catalog layer that corresponds to a layer name using
    '         feature workers
    'Inputs:
    '   pMap       : The current map
    '   sLayerName : The name of the layer
    'Returns:   The raster catalog layer reference or nothing if not found
    '
    Public Shared Function GetRasterCatalogLayer(ByVal pMap As IMap, ByVal sLayerName As String) As ILayer2
        Try
            'Layer2 is the same as Layer , but with extra function that allows
            'to check the validity of the layer and repair the broken references

            'Get a layer with the given name
            Dim pEnumLayer As IEnumLayer
            Dim pUID As UID = New UIDClass()
            pEnumLayer = pMap.Layers(Nothing, True)
            pEnumLayer.Reset()
            ' Layers(Nothing, True) walks every layer, including those nested in group layers; the
            ' first raster catalog layer whose name matches, ignoring case, is returned.
            Dim pLayer As ILayer2 = pEnumLayer.Next
            Do While pLayer IsNot Nothing
                'Found a layer?
                If TypeOf pLayer Is IGdbRasterCatalogLayer Then
                    'YES. Found the layer corresponding to the image coverage

                    'Is this appropriate raster catalog layer, this one has correct name
                    If UCase(sLayerName) = UCase(pLayer.Name) Then
                        'Yes, we found both layer and the file
                        Return (pLayer)
                    End If
                End If
                pLayer = pEnumLayer.Next
            Loop
        Catch ex As Exception
            'Return without writing the message
        End Try
        'Did not find the layer
        Return (Nothing)
    End Function

    Public Shared Sub GetFieldIndexes4TileLayer(ByVal FC As IFeatureClass, ByRef iTileHydroID As Integer, ByRef iTileName As Integer, ByRef iTileLocation As Integer, ByRef iTerrainType As Integer)
        '
        'Purpose: This routine finds the indexes of the fields of the tile feature class
        'Inputs:
        '    FC : Tile feature class
        '
        Try
            ' The fields are checked in this order and the first missing one stops the search. A
            ' missing field's index is left at the -1 from FindField, and the indexes after it
            ' keep the values the caller passed in.
            iTileHydroID = FC.FindField("HydroID")
            If iTileHydroID < 0 Then
                MsgBox("Field with name HydroID not found in tile feature class")
                Exit Sub
            End If

            iTileName = FC.FindField("TileName")
            If iTileName < 0 Then
                MsgBox("Field with name TileName not found in tile feature class")
                Exit Sub
            End If

            iTileLocation = FC.FindField("TileDirectory")
            If iTileLocation < 0 Then
                MsgBox("Field with name TileDirectory not found in tile feature class")
                Exit Sub
            End If

            iTerrainType = FC.FindField("TerrainType")
            If iTerrainType < 0 Then
                MsgBox("Field with name TerrainType not found in tile feature class")
                Exit Sub
            End If

        Catch ex As Exception
        End Try
    End Sub

    Public Shared Function OpenRasterCatalog(ByVal sLocation As String, ByVal sName As String) As IRasterCatalog
        Try
            Dim pRCWorkSpace As IRasterWorkspaceEx
            Dim pRasterCatalog As IRasterCatalog

            'Open the workspace containing the raster catalog
            pRCWorkSpace = OpenRasterCatalogWorkspace(sLocation)

            'Open the raster catalog
            pRasterCatalog = pRCWorkSpace.OpenRasterCatalog(sName)
            Return pRasterCatalog

        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Shared Function OpenRasterCatalogWorkspace(ByVal sPath As String) As IRasterWorkspaceEx
        Try
            Dim pWsFact As IWorkspaceFactory2

            'Create a file geodatabase workspace
            pWsFact = New FileGDBWorkspaceFactory
            ' Returns Nothing if the file geodatabase cannot be opened, so OpenRasterCatalog then
            ' fails and also returns Nothing.
            OpenRasterCatalogWorkspace = pWsFact.OpenFromFile(sPath, 0)
            pWsFact = Nothing
        Catch ex As Exception
        End Try
    End Function

    Public Shared Function CreateRasterCatalog(ByVal sName As String, ByVal gdbPath As String, Optional ByVal pGeometryCoordinateSystem As ESRI.ArcGIS.Geometry.ISpatialReference = Nothing, Optional ByVal pRasterCoordinateSystem As ESRI.ArcGIS.Geometry.ISpatialReference = Nothing, Optional ByVal templateRC As String = Nothing) As ESRI.ArcGIS.Geodatabase.IRasterCatalog

        Dim pRasterCatalog As IRasterCatalog
        Dim tool As ESRI.ArcGIS.DataManagementTools.CreateRasterCatalog
        Dim gp As ESRI.ArcGIS.Geoprocessor.Geoprocessor
        Try
            'check out 3D Analyst license 
            Dim licenseStatus As esriLicenseStatus = g_AoInitialize.CheckOutExtension(esriLicenseExtensionCode.esriLicenseExtensionCode3DAnalyst)
            If licenseStatus <> esriLicenseStatus.esriLicenseCheckedOut Then
                licenseStatus = CheckOutSpatial3DAnalystLicense()
            End If
            'this will add an entry to geoprocessing history
            gp = New ESRI.ArcGIS.Geoprocessor.Geoprocessor
            ' Keeps the new catalog from being added to the current map as a side effect of
            ' running the tool.
            gp.AddOutputsToMap = False

            tool = New ESRI.ArcGIS.DataManagementTools.CreateRasterCatalog()

            Dim pGCS As ISpatialReference
            Dim pDCS As ISpatialReference
            Dim pSpatialReferenceFactory As ISpatialReferenceFactory2 = New SpatialReferenceEnvironmentClass
            Dim pDCS_folder As IGPCoordinateSystem
            Dim pGCS_folder As IGPSpatialReference

            ' The geometry spatial reference is rebuilt from its factory code, so it must be a
            ' spatial reference with a known code. A Nothing argument ends in the catch below with
            ' a message and a Nothing result.
            pGCS = pSpatialReferenceFactory.CreateSpatialReference(pGeometryCoordinateSystem.FactoryCode)
            pDCS_folder = New GPCoordinateSystemClass
            ' The raster coordinate system is used when given; otherwise the rebuilt spatial
            ' reference is used for both the raster and the geometry coordinate system.
            pDCS_folder.SpatialReference = If(pRasterCoordinateSystem, pGCS) ' raster coord sys
            pGCS_folder = New GPSpatialReferenceClass
            pGCS_folder.SpatialReference = pGCS ' geometry coord sys

            tool.out_name = sName
            tool.out_path = gdbPath
            tool.raster_spatial_reference = pDCS_folder
            tool.spatial_reference = pGCS_folder
            ' "managed" stores the raster data inside the geodatabase rather than referencing the
            ' source files.
            tool.raster_management_type = "managed"

            'execute the tool '
            Dim gpResult As Object = gp.Execute(tool, Nothing)
            'collect the GP messages
            Dim cnt As Integer
            Dim sMessage As String = ""
            If gp.MessageCount > 0 Then
                For cnt = 0 To gp.MessageCount - 1
                    sMessage = sMessage & gp.GetMessage(cnt)
                Next
            End If
            If sMessage.Length > 0 Then
            End If

            ' The tool's result is not the catalog itself, so the catalog is opened again by path
            ' and name.
            pRasterCatalog = OpenRasterCatalog(gdbPath, sName)
            Return (pRasterCatalog)
        Catch ex As Exception
            MsgBox(ex.Message)
            Return Nothing
        Finally
            gp = Nothing
        End Try
    End Function

    Public Shared Function AddRaster2RasterCatalog(ByVal sRasterPath As String, ByVal InputRasterCatalogPath As String, Optional ByVal TileEnvelope As ESRI.ArcGIS.Geometry.IEnvelope = Nothing, Optional ByVal rasterCatalog As ESRI.ArcGIS.Geodatabase.IRasterCatalog = Nothing)
        Try
            Dim gp As ESRI.ArcGIS.Geoprocessor.Geoprocessor
            Try
                'check out 3D Analyst license 
                Dim licenseStatus As esriLicenseStatus = g_AoInitialize.CheckOutExtension(esriLicenseExtensionCode.esriLicenseExtensionCode3DAnalyst)
                If licenseStatus <> esriLicenseStatus.esriLicenseCheckedOut Then
                    licenseStatus = CheckOutSpatial3DAnalystLicense()
                End If

                'RasterToGeodatabase_conversion 
                'add reasters'
                gp = New ESRI.ArcGIS.Geoprocessor.Geoprocessor
                If Not TileEnvelope Is Nothing Then
                    ' Only this geoprocessor instance uses the extent.
                    gp.SetEnvironmentValue("extent", ExtentEnvironmentValue(TileEnvelope))
                End If

                Dim tool_raster2GDB As New ESRI.ArcGIS.ConversionTools.RasterToGeodatabase
                tool_raster2GDB.Input_Rasters = sRasterPath
                tool_raster2GDB.Output_Geodatabase = InputRasterCatalogPath
                Dim gpResult As Object
                gpResult = gp.Execute(tool_raster2GDB, Nothing)

                'calculate default grid index '
                Dim tool_CalculateStatistics As New ESRI.ArcGIS.DataManagementTools.CalculateDefaultGridIndex
                ' The spatial grid index is recalculated after the load, because its grid sizes
                ' depend on the footprints that were just added.
                tool_CalculateStatistics.in_features = InputRasterCatalogPath
                gpResult = gp.Execute(tool_CalculateStatistics, Nothing)

                'refresh the raster catalog to remove layers read lock'
                UpdateFootprints(rasterCatalog)
                Return True
            Catch ex As Exception
                MsgBox(ex.Message)
                Return False
            Finally
                gp = Nothing
            End Try
        Catch ex As Exception
            ' This message only appears if the inner handler itself fails; normal tool errors are
            ' reported by the inner catch.
            MsgBox("Failed to add raster to catalog at " & vbLf & InputRasterCatalogPath)
            Return False
        End Try
    End Function

    Public Shared Function AddRaster2RasterCatalogUpdated(ByVal rasterName As String, ByVal tileRaster As IRaster, ByVal TileFeature As IFeature, ByVal rasterCatalog As IRasterCatalog)
        Dim gp As ESRI.ArcGIS.Geoprocessor.Geoprocessor
        Try
            Try
                Dim rasterValue As New ESRI.ArcGIS.Geodatabase.RasterValue
                rasterValue.Raster = tileRaster

                Dim fs As IFeatureClass = DirectCast(rasterCatalog, IFeatureClass)
                Dim feature As IFeature = fs.CreateFeature
                ' ShapeCopy gives the catalog row its own copy of the tile geometry, so the
                ' footprint matches the tile without sharing the tile feature's shape.
                feature.Shape = TileFeature.ShapeCopy
                feature.Value(rasterCatalog.NameFieldIndex) = rasterName  ''suposedly same tile name as the feature class
                feature.Value(rasterCatalog.RasterFieldIndex) = rasterValue
                ' The row is written only here; if anything above throws, no catalog item is
                ' added.
                feature.Store()

                'refresh the raster catalog to remove layers read lock'
                UpdateFootprints(rasterCatalog)

            Catch ex As Exception
                MsgBox(ex.Message)
            Finally
                gp = Nothing
            End Try
        Catch ex As Exception
            MsgBox("Failed to add raster " & rasterName & " to raster catalog.", MsgBoxStyle.OkOnly, "TelnoVik")
        End Try
    End Function



    Public Shared Sub UpdateFootprints(ByVal rasterCatalog As IRasterCatalog)
        Try
            Dim rcHelper As IRasterCatalogHelper = New RasterCatalogHelper
            ' The footprint is updated before its spatial reference. Any failure is ignored, so
            ' the callers go on as if the refresh succeeded.
            rcHelper.UpdateFootprint(rasterCatalog)
            rcHelper.UpdateFootprintSpatialReference(rasterCatalog)
        Catch ex As Exception
        End Try
    End Sub

    Public Shared Function RemoveAllItemsFromRasterCatalog(ByVal InputRasterCatalogPath As String) As Boolean
        Dim gp As ESRI.ArcGIS.Geoprocessor.Geoprocessor
        Try
            'check out 3D Analyst license 
            Dim licenseStatus As esriLicenseStatus = g_AoInitialize.CheckOutExtension(esriLicenseExtensionCode.esriLicenseExtensionCode3DAnalyst)
            If licenseStatus <> esriLicenseStatus.esriLicenseCheckedOut Then
                licenseStatus = CheckOutSpatial3DAnalystLicense()
            End If

            'remove all items from given raster catalog'
            gp = New ESRI.ArcGIS.Geoprocessor.Geoprocessor
            Dim tool_deleteRasters = New ESRI.ArcGIS.DataManagementTools.DeleteRasterCatalogItems
            tool_deleteRasters.in_raster_catalog = InputRasterCatalogPath
            ' This box is informational only and offers no cancel; the delete runs after it is
            ' closed.
            MsgBox("Delete all items from raster catalog at: " & vbLf & InputRasterCatalogPath)
            Dim gpResult As Object
            gpResult = gp.Execute(tool_deleteRasters, Nothing)
            ' True means the tool ran without throwing, not that any items were present to delete.
            Return True
        Catch ex As Exception
            MsgBox("Failed to delete all items from raster catalog at: " & vbLf & InputRasterCatalogPath & vbLf & ex.ToString)
            Return False
        Finally
            gp = Nothing

        End Try

    End Function

#End Region

#Region "Raster Routines"
    Public Shared Function SaveRaster(ByVal pRaster As ESRI.ArcGIS.Geodatabase.IRaster, _
    ByVal workspace As IWorkspace, _
    ByVal sFormat As String, ByVal sName As String) As ESRI.ArcGIS.Geodatabase.IRasterDataset
        Try
            Dim pSaveAs As ISaveAs
            Dim rasterDtSet As IRasterDataset

            'Exit if can not save using this format
            pSaveAs = pRaster
            ' If the raster cannot be saved in this format, the function falls through and returns
            ' Nothing, as it does on any error.
            If pSaveAs.CanSaveAs(sFormat) = True Then
                rasterDtSet = pSaveAs.SaveAs(sName, workspace, sFormat)
                Return (rasterDtSet)
            End If
        Catch ex As Exception
            Return (Nothing)
        End Try
    End Function

    Shared Function SaveSymbol2Image(ByRef pBitmap As System.Drawing.Bitmap, ByVal Filename As String, ByVal ImageType As ImageFormat) As Boolean

        Try

            'save the image to the file'
            pBitmap.Save(Filename, ImageType)

            Return True

        Catch ex As Exception
        End Try
        Return False
    End Function


    Public Shared Function Symbol_CreateBitmap(ByVal ipSymbol As ISymbol, ByVal intWidth As Integer, ByVal intHeight As Integer, ByVal dblScale As Double) As Bitmap

        Try
            ' The bitmap is one pixel smaller than the requested size in each direction. The white
            ' fill uses the full size and is clipped to the bitmap.
            Dim bm As Bitmap = New Bitmap(intWidth - 1, intHeight - 1)
            Dim g As Graphics = Graphics.FromImage(bm)
            g.FillRegion(System.Drawing.Brushes.White, New Region(New Rectangle(0, 0, intWidth, intHeight)))

            'Transformation
            Dim ipTransformation As ITransformation = Transformation_Generate(g.DpiY, intWidth, intHeight)

            'Generate Geometry
            Dim ipEnvelope As IEnvelope
            Dim ipPoint As IPoint
            Dim ipStartPoint As IPoint
            Dim ipEndPoint As IPoint
            Dim ipPolyline As IPolyline

            Dim ipDC As IntPtr
            Dim ipGeometry As IGeometry = Nothing
            Dim lngStartX, lngStartY As Integer

            ' The offset is the part of the size left over after scaling. For example, width 100
            ' and scale 0.8 give a start of 20 and an end of 100 - 20 = 80. A scale of 0.5 or less
            ' makes the start reach or pass the end.
            lngStartX = intWidth - CInt(intWidth * dblScale)
            lngStartY = intHeight - CInt(intHeight * dblScale)

            ' Only fill, marker and line symbols get geometry. Any other symbol is drawn with
            ' Nothing.
            If TypeOf ipSymbol Is IFillSymbol Then
                ipEnvelope = New EnvelopeClass()
                ipEnvelope.PutCoords(lngStartX, lngStartY, intWidth - lngStartX, intHeight - lngStartY)
                ipGeometry = Envelope_GetPolygon(ipEnvelope)
            ElseIf TypeOf ipSymbol Is IMarkerSymbol Then
                ipPoint = New PointClass
                ipPoint.PutCoords(intWidth / 2, intHeight / 2)
                ipGeometry = ipPoint
            ElseIf TypeOf ipSymbol Is ILineSymbol Then
                ipStartPoint = New PointClass
                ipEndPoint = New PointClass
                ipStartPoint.PutCoords(lngStartX, intHeight / 2)
                ipEndPoint.PutCoords(intWidth - lngStartX, intHeight / 2)

                ipPolyline = New PolylineClass
                ipPolyline.FromPoint = ipStartPoint
                ipPolyline.ToPoint = ipEndPoint
                ipGeometry = ipPolyline
            End If

            'Draw it
            ipDC = g.GetHdc
            Try
                ipSymbol.SetupDC(ipDC.ToInt32, ipTransformation)
                ipSymbol.Draw(ipGeometry)
                ipSymbol.ResetDC()
            Catch
                g.ReleaseHdc(ipDC)
                g.Dispose()
                bm.Dispose()
                Throw
            End Try
            g.ReleaseHdc(ipDC)

            g.Dispose()

            Return bm

        Catch ex As Exception
            Return Nothing
        End Try

    End Function


    ''' <summary>
    '''   Generate ITransformation By BitmapDPI And BitmapSize
    ''' </summary>
    ''' <param name="dblDPI">Bitmap's Resolution</param>
    ''' <param name="intWidth">Pixel Width</param>
    ''' <param name="intHeight">Pixel Height</param>
    ''' <returns>ITransformation</returns>
    Public Shared Function Transformation_Generate(ByVal dblDPI As Double, ByVal intWidth As Integer, ByVal intHeight As Integer) As ITransformation

        Try
            'Generate Transformation
            Dim ipTransformation As IDisplayTransformation
            ipTransformation = New DisplayTransformationClass

            Dim ipEnvelope As IEnvelope
            ipEnvelope = New EnvelopeClass
            ' Bounds, visible bounds and device frame all span 0 to size - 1, so one map unit
            ' equals one pixel. The geometry coordinates built by the caller are therefore pixel
            ' positions.
            ipEnvelope.PutCoords(0, 0, intWidth - 1, intHeight - 1)
            ipTransformation.VisibleBounds = ipEnvelope
            ipTransformation.Bounds = ipEnvelope

            Dim DeviceFrame As tagRECT
            DeviceFrame = New tagRECT
            DeviceFrame.left = 0
            DeviceFrame.top = 0
            DeviceFrame.right = intWidth - 1
            DeviceFrame.bottom = intHeight - 1
            ' DeviceFrame is set late-bound through Object.
            CObj(ipTransformation).set_DeviceFrame(DeviceFrame)
            ipTransformation.Resolution = dblDPI

            Return ipTransformation

        Catch ex As Exception
            Return Nothing
        End Try

    End Function
    Public Shared Function Envelope_GetPolygon(ByVal ipEnvelope As IEnvelope) As IPolygon
        Dim ipSegColl As ISegmentCollection
        Dim ipPolygon As IPolygon

        Try
            ipPolygon = New PolygonClass
            ipSegColl = ipPolygon
            ' SetRectangle makes a closed ring from the envelope's four corners. On error the
            ' function returns Nothing.
            ipSegColl.SetRectangle(ipEnvelope)
            Envelope_GetPolygon = ipPolygon

        Catch ex As Exception
        End Try
    End Function


    Public Shared Sub Raster2Image(ByVal pMxDoc As IMxDocument, ByVal pRasterLayer As IRasterLayer, ByVal sFullImageName As String, ByVal sImageType As String, ByVal iResolution As Integer)
        Try
            Dim pActiveView As IActiveView
            pActiveView = pMxDoc.ActiveView

            Dim pExportFile As IExport
            Select Case UCase(sImageType).TrimStart("."c)
                Case "PNG"
                    pExportFile = New ExportPNGClass()
                Case "TIF", "TIFF"
                    pExportFile = New ExportTIFFClass()
                Case "BMP"
                    pExportFile = New ExportBMPClass()
                Case "GIF"
                    pExportFile = New ExportGIFClass()
                Case Else
                    pExportFile = New ExportJPEGClass()
            End Select
            pExportFile.ExportFileName = sFullImageName
            pExportFile.Resolution = iResolution

            ' The image's pixel size follows the active view's current export frame, and the map
            ' extent drawn into it is the raster layer's extent.
            Dim ipExportRect As tagRECT = pActiveView.ExportFrame
            Dim ipEnvelope As IEnvelope = DirectCast(pRasterLayer, IGeoDataset).Extent
            Dim ipPixelBounds As IEnvelope = New EnvelopeClass
            ipPixelBounds.PutCoords(ipExportRect.left, ipExportRect.top, ipExportRect.right, ipExportRect.bottom)

            pExportFile.PixelBounds = ipPixelBounds

            ' StartExporting returns the device context to draw into. FinishExporting writes the
            ' file, and Cleanup releases the exporter afterwards.
            Dim ipHdc As Integer = pExportFile.StartExporting
            Try
                pActiveView.Output(ipHdc, CInt(pExportFile.Resolution), ipExportRect, ipEnvelope, Nothing)

                pExportFile.FinishExporting()
            Finally
                pExportFile.Cleanup()
            End Try

        Catch ex As Exception
            MsgBox("Failed to export raster to image " & sFullImageName & vbLf & ex.Message)
        End Try
    End Sub

    Public Shared Sub Raster2KMZ1(ByVal pRasterLayer As IRasterLayer, ByVal sKMZ As String)
        Try
        Catch ex As Exception
        End Try
    End Sub
    Public Shared Function ProjectRaster2WGS84(ByVal pRasterLayer As IRasterLayer) As String
    End Function

    '*****************************************************************************
    '	Purpose:		Reprojects the Raster Dataset from the current coordinate
    '					system to the projected coordinate system
    '   Input:			rasterWorkspaceName - Workspace to hold the new raster
    '                   inRasterDatasetName - Full Pathname of the original raster
    '					projectedCoordinateCode - Project code of the project coord
    '                   system, represents a datum and a projection zone (UTM zone)
    '   Output:			Reprojected ESRI.ArcGIS.Geodatabase.IRaster Interface representing the new
    '					raster
    '*****************************************************************************
    Public Shared Function reprojectRasterDataset(ByVal rasterWorkspaceName As String, ByVal inRasterDatasetName As String, _
                                            ByVal projectedCoordinateCode As Integer) As ESRI.ArcGIS.Geodatabase.IRaster
        'Create the raster workspace
        ' Create workspace
        Dim workspaceFactory As IWorkspaceFactory = New RasterWorkspaceFactory
        ' Nothing here catches errors, so a bad workspace, dataset name or coordinate code is
        ' thrown to the caller.
        Dim rasterWorkspace As IRasterWorkspace = workspaceFactory.OpenFromFile(rasterWorkspaceName, 0)

        'Create the raster dataset
        Dim rasterDataset As IRasterDataset = rasterWorkspace.OpenRasterDataset(inRasterDatasetName)

        'Create a default raster from the raster dataset - doesn't create real data until
        'the raster is interogated.
        Dim raster As IRaster = rasterDataset.CreateDefaultRaster

        System.Console.WriteLine("Created default raster: " + inRasterDatasetName)

        'This sets the coordinate system of the output raster from this method
        'and halves the number of its rows and columns

        'Create Projected Spatial Reference using Spatial Reference Environment
        Dim spatialRefEnv As SpatialReferenceEnvironment = New SpatialReferenceEnvironment
        ' The code has to identify a projected coordinate system; CreateProjectedCoordinateSystem
        ' does not accept a geographic one.
        Dim projectedCoordinateSystem As ESRI.ArcGIS.Geometry.ISpatialReference = spatialRefEnv.CreateProjectedCoordinateSystem(projectedCoordinateCode)

        'Update the spatial reference
        Dim rasterProperties As IRasterProps = raster
        System.Console.WriteLine("Orig Raster Coordinate System: ." + rasterProperties.SpatialReference.Name.ToString)
        ' The new spatial reference takes effect when the raster is read or saved, where the data
        ' is resampled into it.
        rasterProperties.SpatialReference = projectedCoordinateSystem
        System.Console.WriteLine("New Raster Coordinate System: ." + rasterProperties.SpatialReference.Name.ToString)
        ' Halving rows and columns over the same extent doubles the cell size, e.g. 1000 x 800
        ' becomes 500 x 400. Convert.ToInt32 rounds halves to even, so 3 rows give 2 and 5 rows
        ' give 2.
        rasterProperties.Height = System.Convert.ToInt32(rasterProperties.Height / 2)
        rasterProperties.Width = System.Convert.ToInt32(rasterProperties.Width / 2)

        Return (raster)
    End Function


#End Region


    Public Shared Function GetUniqueFileName(ByVal sDir As String, Optional ByVal sPrefix As String = "ai", Optional ByVal sSuffix As String = "") As String
        'Purpose:    Produces a name for the uniquely named file in a given directory
        'Inputs:
        '   sDir : The directory for creating the file
        '   sPrefix : The prefix of the new file (optional)
        '   sSuffix : The suffix of the new file (optional)

        Dim fso As Object = CreateObject("Scripting.FileSystemObject")
        Dim i As Long
        Dim bDone As Boolean = False
        Dim sFilename As String
        Dim sDirectory As String

        'Check and remove the delimiter from the end of the string
        'it will be added back during the assignement
        sDirectory = sDir
        ' Only one trailing backslash is removed; the name is joined back with a single "\".
        If Right(sDir, 1) = "\" Then sDirectory = Left(sDir, Len(sDir) - 1)

        'Incrementally add numbers to the suffix and build full path and check the file uniqueness
        i = 1
        Do While bDone = False
            'Build the new name - Filename grows with the increase of the counter
            sFilename = sPrefix & Right(Str(i), Len(Str(i)) - 1) & sSuffix

            'Check if the file exists
            If Not fso.FolderExists(sDirectory & "\" & sFilename) And Not fso.FileExists(sDirectory & "\" & sFilename) Then
                Return sFilename
            Else
                i = i + 1
            End If
        Loop
    End Function

    Public Shared Function FolderFromFileName(ByVal FileFullPath As String) As String

        'Purpose: This function returns the folder part of a file path
        'Input:  A file path (i.e. C:\Program Files\TelnoVik 10.1\TelnoVik.mdb)
        'Output: A folder path (i.e. C:\Program Files\TelnoVik 10.1\)

        Dim I As Integer
        I = FileFullPath.LastIndexOfAny("\")
        I = I + 1
        Return FileFullPath.Substring(0, I)

    End Function

    Public Shared Function NameOnlyFromFullPath(ByVal FileFullPath As String) As String
        'Purpose:  Get the filename and discart the path
        Dim I As Integer
        I = FileFullPath.LastIndexOfAny("\")
        I = I + 1
        Return FileFullPath.Substring(I, Len(FileFullPath) - I)

    End Function

    Public Shared Function GetTempFileName(ByVal sRasterName As String) As String
        Dim s As String
        ' A unique name starting with the raster name is chosen in the temp folder; no file is
        ' created.
        Dim strPath As String = IO.Path.GetTempPath()
        s = GetUniqueFileName(strPath, sRasterName, "")
        strPath = IO.Path.Combine(strPath, s)
        Return strPath
    End Function

    Public Shared Function GetOutputRasterName() As String
        Try
            Dim strPath As String = IO.Path.GetTempPath()
            ' A Nothing prefix is concatenated as an empty string, giving names like "1" in the
            ' temp folder. Any error returns Nothing.
            Dim sName As String = GetUniqueFileName(strPath, g_sRasterPrefix, "")
            Return IO.Path.Combine(strPath, sName)
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Deletes the rasters GetOutputRasterName named in the temp folder (prefix g_sRasterPrefix),
    ''' left there by earlier projections for publishing.
    ''' </summary>
    Public Shared Function DeleteTempRasters()
        Dim pWS As IWorkspace = New RasterWorkspaceFactory().OpenFromFile(IO.Path.GetTempPath(), 0)
        Return New ESRI.APWR.ApFramework.ApUtilsGen().Try2RemoveTempRasters(pWS, g_sRasterPrefix)
    End Function

End Class
