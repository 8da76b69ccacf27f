Imports System.IO
Imports System.Linq

Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports System.Windows.Forms
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.Geoprocessor
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.SpatialAnalyst

Imports ESRI.APWR.ApFramework
Imports ESRI.APWR.GISXDE
Imports ESRI.APWR.GISXDE.ArcGISCommun
Imports ESRI.APWR.GISXDE.Utils

Partial Public Class MiscUtil

#Region " GP Utilities "

  ''' <summary>
  ''' Create a raster dataset using Create Raster Dataset tool
  ''' </summary>
  ''' <param name="rasterPath">Path of the raster data set to be created</param>
  ''' <param name="rasterName">Name of the raster data set to be created</param>
  ''' <param name="cellSize">Cell size of the raster to be created</param>
  ''' <param name="sRef">Spatial reference of the raster to be created</param>
  ''' <remarks></remarks>
  Public Shared Function CreateRasterDataset(ByVal rasterPath As String, _
                                             ByVal rasterName As String, _
                                             ByVal cellSize As Integer, _
                                             ByVal sRef As ISpatialReference) As IRasterDataset

    Dim geoProc As ESRI.ArcGIS.Geoprocessor.Geoprocessor

    ' On any error the message is shown and the function ends without reaching a Return, so the
    ' caller receives Nothing.
    Try

      'checkout 3DA extension
      Dim pLicenseStatus As esriLicenseStatus
      ' If the direct checkout does not succeed, CheckOutSpatial3DAnalystLicense is tried. The
      ' returned status is not tested afterwards, so a tool that cannot run reports its error from
      ' Execute into the Catch.
      pLicenseStatus = g_AoInitialize.CheckOutExtension(esriLicenseExtensionCode.esriLicenseExtensionCode3DAnalyst)
      If pLicenseStatus <> esriLicenseStatus.esriLicenseCheckedOut Then
        pLicenseStatus = CheckOutSpatial3DAnalystLicense()
      End If

      'Create a geoprocessor object
      geoProc = New ESRI.ArcGIS.Geoprocessor.Geoprocessor

      'Create a Create Raster Dataset command object
      Dim createRasDs As ESRI.ArcGIS.DataManagementTools.CreateRasterDataset = New ESRI.ArcGIS.DataManagementTools.CreateRasterDataset

      'Set command properties
      createRasDs.cellsize = cellSize
      createRasDs.number_of_bands = 1
      createRasDs.out_name = rasterName
      createRasDs.out_path = rasterPath
      createRasDs.raster_spatial_reference = sRef
      ' The raster has one band of 32-bit floating point cells, so it can hold fractional values.
      createRasDs.pixel_type = "32_BIT_FLOAT"

      'Execute the command and get the result
      Dim theReturn As Object = geoProc.Execute(createRasDs, Nothing)

      'Open the raster dataset
      Dim pRasterDataset As IRasterDataset = ApConfigWork.apProgMgr.pUtils.OpenRasterDataset(rasterName, rasterPath, Nothing)

      'Return the raster dataset
      Return pRasterDataset

    Catch ex As Exception

      'show the error message
      MsgBox(ex.Message)

    Finally
      'release the geoprocessor object
      geoProc = Nothing

    End Try

  End Function

  ''' <summary>
  ''' Assign a value to a field
  ''' </summary>
  ''' <param name="pRow">Row to be modofied</param>
  ''' <param name="iFldIndex">Index of the cell</param>
  ''' <param name="value">Value to be assigned</param>
  Public Shared Function AssignFieldValue(ByVal pRow As IRow, _
                                          ByVal iFldIndex As Integer, _
                                          ByVal value As Object) As Boolean

    ' Returns False on any failure while setting the value, such as an out-of-range index or an
    ' incompatible type. The row changes only in memory, because Store is not called here.
    Try

      'assign value
      pRow.Value(iFldIndex) = value

      'return true
      Return True

    Catch ex As Exception

      'return false
      Return False

    Finally

    End Try

  End Function

  ''' <summary>
  ''' Convert a terrain to a raster
  ''' </summary>
  ''' <param name="terrainFullName">Terrain to be converted</param>
  ''' <param name="rasterName">Name of the raster</param>
  ''' <param name="rasterPath">Path of the raster to be created</param>
  ''' <param name="pEnv">Extent of the new raster</param>
  ''' <returns>IRasterDataset</returns>
  ''' <remarks></remarks>
  ''' <summary>
  ''' The geoprocessing extent environment value of an envelope: "XMin YMin XMax YMax" separated by
  ''' spaces, so an envelope from (1000, 2000) to (1500, 2600) gives "1000 2000 1500 2600". The
  ''' invariant culture is used, so fractional coordinates always use a period as the decimal
  ''' separator.
  ''' </summary>
  Public Shared Function ExtentEnvironmentValue(ByVal pEnv As IEnvelope) As String
    Return String.Format(System.Globalization.CultureInfo.InvariantCulture, "{0} {1} {2} {3}", pEnv.XMin, pEnv.YMin, pEnv.XMax, pEnv.YMax)
  End Function

  Public Shared Function Terrain2RasterGP(ByVal terrainFullName As String, _
                                                ByVal rasterName As String, _
                                               ByVal rasterPath As String, _
                                               ByVal pEnv As IEnvelope, _
                                               pyramid_level_resolution As String, _
                                                cellsize As String, _
                                                useExtent As Boolean) As IRasterDataset

    Dim geoProc As ESRI.ArcGIS.Geoprocessor.Geoprocessor

    ' As in CreateRasterDataset, a failure shows the message and the caller receives Nothing.
    Try

      'checkout 3DA extension
      Dim pLicenseStatus As esriLicenseStatus
      ' Terrain To Raster is a 3D Analyst tool, so the extension is checked out before the tool is
      ' built, with the same fallback as in CreateRasterDataset.
      pLicenseStatus = g_AoInitialize.CheckOutExtension(esriLicenseExtensionCode.esriLicenseExtensionCode3DAnalyst)
      If pLicenseStatus <> esriLicenseStatus.esriLicenseCheckedOut Then
        pLicenseStatus = CheckOutSpatial3DAnalystLicense()

      End If


      'create a geoprocessor object
      geoProc = New ESRI.ArcGIS.Geoprocessor.Geoprocessor

      'set environment values
      geoProc.OverwriteOutput = True
      ' OverwriteOutput replaces an existing raster of the same name instead of failing.
      ' AddOutputsToMap False keeps the result out of the map, so the caller decides what to
      ' display.
      geoProc.AddOutputsToMap = False

      ' pEnv is read only inside this block, so it may be Nothing when useExtent is False; in that
      ' case this call sets no extent environment.
      If useExtent Then
        geoProc.SetEnvironmentValue("extent", ExtentEnvironmentValue(pEnv))
      End If


      'Create a terrain to raster command
      Dim TerrainToRaster As ESRI.ArcGIS.Analyst3DTools.TerrainToRaster = New ESRI.ArcGIS.Analyst3DTools.TerrainToRaster

      'Set tool parameters
      Dim rasterFullName As String: rasterFullName = IO.Path.Combine(rasterPath, rasterName)

      ' Output cells are floating point, and values are interpolated from the terrain by natural
      ' neighbors.
      TerrainToRaster.data_type = "FLOAT"
      TerrainToRaster.in_terrain = terrainFullName
      TerrainToRaster.method = "NATURAL_NEIGHBORS"
      ' Path.Combine joins folder and name, so "C:\Work" and "dem1" become "C:\Work\dem1". The
      ' same two parts are used to reopen the result after Execute.
      TerrainToRaster.out_raster = rasterFullName
      ' The tool takes the keyword followed by the value, so cellsize "10" gives "CELLSIZE 10".
      ' The text is passed through without any check.
      TerrainToRaster.sample_distance = "CELLSIZE " + cellsize


      'execute the terrain to raster process
      Dim geoProcResults As Object = geoProc.Execute(TerrainToRaster, Nothing)

      'open the resulting raster dataset
      Dim pRasterDataset As IRasterDataset = OpenRasterDataset(rasterPath, rasterName)

      'return the raster
      Return pRasterDataset

    Catch ex As Exception

      'show the error message
      MsgBox(ex.Message)

    Finally

      'release the geoprocessor object
      geoProc = Nothing

    End Try

  End Function

  ''' <summary>
  ''' Returns the catalog path of the terrain behind the layer. Returns Nothing when the layer is
  ''' invalid, after a message box, or silently when reading any of its properties fails.
  ''' </summary>
  Public Shared Function GetCatalogPath4TerrainLayer(ByVal pTerrainLayer As ITerrainLayer) As String

    Try

      'check if the layer has a valid dataset
      If pTerrainLayer.Valid = False Then
        MsgBox("Terrain layer " & pTerrainLayer.Name & " is not valid!", vbOKOnly, "TelnoVik")

        'return nothing
        Return Nothing

      End If

      'get the hosting workspace path
      Dim workspacePath As String = pTerrainLayer.Terrain.FeatureDataset.Workspace.PathName

      'get the hosting dataset name
      Dim datasetName As String = pTerrainLayer.Terrain.FeatureDataset.Name

      'get the terrain name
      Dim terrainName As String = pTerrainLayer.Terrain.Name

      'create the catalog path
      Dim catalogPath As String
      ' The terrain must sit inside a feature dataset. Workspace "C:\Work\a.gdb", dataset
      ' "Terrain" and terrain "T1" give "C:\Work\a.gdb\Terrain\T1". If any part of the chain is
      ' Nothing, the exception is caught and Nothing is returned with no message.
      catalogPath = workspacePath + "\" + datasetName + "\" + terrainName

      'return the catelog path
      Return catalogPath

    Catch ex As Exception

      'return nothing
      Return Nothing

    Finally

    End Try

  End Function

  ''' <summary>
  ''' Clip geoprocessing tool
  ''' </summary>
  ''' <param name="in_features">Features to be clipped</param>
  ''' <param name="clip_features">Clip area</param>
  ''' <param name="out_feature_class">Output feature class</param>
  ''' <remarks>This function has only been tested with shapefiles</remarks>
  Public Shared Function ClipFeaturesGP(ByVal in_features As String, _
                                        ByVal clip_features As String, _
                                        ByVal out_feature_class As String) As IFeatureClass

    Dim geoProc As ESRI.ArcGIS.Geoprocessor.Geoprocessor

    Try

      'create a geoprocessor object
      geoProc = New ESRI.ArcGIS.Geoprocessor.Geoprocessor
      geoProc.OverwriteOutput = True
      ' An existing output of the same name is replaced, and the result is not added to the map.
      geoProc.AddOutputsToMap = False

      'create a command
      Dim clipCmd As New ESRI.ArcGIS.AnalysisTools.Clip


      'Set tool parameters
      clipCmd.in_features = in_features & ".shp"
      ' in_features had ".shp" appended above, so callers pass it without the extension.
      ' clip_features and out_feature_class are used as given, and the output is reopened by that
      ' same string through GetShapeFileByName.
      clipCmd.clip_features = clip_features
      clipCmd.out_feature_class = out_feature_class

      'execute the clip process
      Dim geoProcResults As Object = geoProc.Execute(clipCmd, Nothing)

      'open the output dataset
      Dim pClippedFeatClass As IFeatureClass = GetShapeFileByName(out_feature_class)

      'return the feature class
      Return pClippedFeatClass

    Catch ex As Exception

      'show the error message
      MsgBox(ex.Message)

    Finally

      'release the geoprocessor object
      geoProc = Nothing

    End Try

  End Function

#End Region

#Region " Processing utilities "

  ''' <summary>
  ''' Clip a feature
  ''' </summary>
  ''' <param name="inputFeatureClass">Feature to be clipped</param>
  ''' <param name="clipFeatureClass">Clip feature</param>
  ''' <returns>Clipped Feature</returns>
  ''' <remarks></remarks>
  Public Shared Function ClipLayers(
                                     ByVal inputFeatureClass As IFeatureClass, _
                                     ByVal clipFeatureClass As IFeatureClass) As IFeatureClass

    ' Any failure returns Nothing without a message.
    Try

      'FeatureClassName to be used as an output of the clip operation
      Dim aFeatureClassName As IFeatureClassName
      aFeatureClassName = New FeatureClassName

      With aFeatureClassName
        .FeatureDatasetName = Nothing
        .FeatureType = ESRI.ArcGIS.Geodatabase.esriFeatureType.esriFTSimple
        .ShapeFieldName = "Shape"
        ' The output is always declared as simple polygon features with a "Shape" field, whatever
        ' the input geometry type. It is not placed in a feature dataset.
        .ShapeType = ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolygon
      End With 'aFeatureClassName

      'Create an instance of IBasicGeoprocessor
      Dim aBasicGeoprocessor As IBasicGeoprocessor
      aBasicGeoprocessor = New BasicGeoprocessor

      'Clip the feature
      Dim aFeatureClass As IFeatureClass
      ' The arguments in order are: input, use only selected input features (False), clip
      ' features, use only selected clip features (False), tolerance 0, and output name. All
      ' features of both classes take part.
      aFeatureClass = aBasicGeoprocessor.Clip( _
                        inputFeatureClass, _
                        False, _
                        clipFeatureClass, _
                        False, _
                        0, _
                        aFeatureClassName)

      'return the clipped featureclass
      Return aFeatureClass

    Catch ex As Exception

      'return nothing on error
      Return Nothing

    Finally

    End Try
  End Function


  ''' <summary>
  ''' Interpolate a polyline
  ''' </summary>
  ''' <param name="pSurf">Input surface</param>
  ''' <param name="pInGeom">Input polyline</param>
  ''' <returns>Interpolated polyline</returns>
  ''' <remarks></remarks>
  Public Shared Function InterpolateShape(ByVal pSurf As ISurface, ByVal pInGeom As _
    ESRI.ArcGIS.Geometry.IGeometry5) As ESRI.ArcGIS.Geometry.IGeometry5

    Try

      Dim pOutGeom As ESRI.ArcGIS.Geometry.IGeometry5 = Nothing
      ' The draped geometry comes back through the second argument. If the call throws, a message
      ' is shown and the function returns Nothing.
      pSurf.InterpolateShape(pInGeom, pOutGeom)

      Return pOutGeom

    Catch ex As Exception

      MsgBox("Failed to interpolate")

    End Try

  End Function


#End Region

#Region " HashTable utilities "

  ''' <summary>
  ''' Populate a hashtable with values from a cursor
  ''' </summary>
  ''' <param name="Cur">Cursor used to populate the hashtable</param>
  ''' <param name="FieldIndexKey">Key field index</param>
  ''' <param name="FieldIndexValue">Value field index</param>
  ''' <returns>Populated hash table</returns>
  ''' <remarks></remarks>
  Public Shared Function Cursor2HashTable(ByVal Cur As ICursor, _
                                          ByVal FieldIndexKey As Integer, _
                                          ByVal FieldIndexValue As Integer) As Hashtable

    Try

      'declare variables
      Dim pRow As IRow
      Dim HashVals As Hashtable: HashVals = New Hashtable

      'clear the hash table
      HashVals.Clear()

      'populate the table
      pRow = Cur.NextRow
      Do Until pRow Is Nothing
        ' Each row adds one key/value pair through HashtableAddValue. The cursor is read to its
        ' end and is neither reset nor released here, so the caller still owns it. An error ends
        ' in the empty Catch, and the function returns Nothing.
        ApConfigBasic.HashtableAddValue(HashVals, pRow.Value(FieldIndexKey), pRow.Value(FieldIndexValue), False)

        'get the next row
        pRow = Cur.NextRow
      Loop

      'return the table
      Return HashVals

    Catch ex As Exception

    End Try

  End Function

  ''' <summary>
  ''' Populate a hashtable with values from a table
  ''' </summary>
  ''' <param name="theTable">Table used to populate the table</param>
  ''' <param name="FieldIndexKey">Key field index</param>
  ''' <param name="FieldIndexValue">Value field index</param>
  ''' <returns>Populated hash table</returns>
  ''' <remarks></remarks>
  Public Shared Function Table2HashTable(ByVal theTable As ITable, _
                                         ByVal FieldIndexKey As Integer, _
                                         ByVal FieldIndexValue As Integer) As Hashtable

    Dim pTabCursor As ICursor = Nothing
    Try

      'declare variables
      pTabCursor = theTable.Search(Nothing, False)

      Dim pRow As IRow
      Dim HashVals As Hashtable: HashVals = New Hashtable

      'clear the hash table
      HashVals.Clear()

      'populate the table
      pRow = pTabCursor.NextRow
      Do Until pRow Is Nothing
        ApConfigBasic.HashtableAddValue(HashVals, pRow.Value(FieldIndexKey), pRow.Value(FieldIndexValue), False)

        'get the next row
        pRow = pTabCursor.NextRow
      Loop

      'return the table
      Return HashVals

    Catch ex As Exception
      ' A bad field index or a failed read ends here, and any pairs already collected are dropped.
      Return Nothing
    Finally
      ' The cursor is released in Finally on both success and failure. This frees the COM object
      ' at once instead of waiting for garbage collection.
      If Not pTabCursor Is Nothing Then
        MiscUtil.ReleaseComObject(pTabCursor)
        pTabCursor = Nothing
      End If
    End Try

  End Function

#End Region

#Region "Layer utilities"

#Region " Get layer functions "

  ''' <summary>
  ''' Find a layer of specified type in the map
  ''' </summary>
  ''' <param name="pMap">Document to be searched</param>
  ''' <param name="sLayer">Layer name</param>
  ''' <param name="LayerType">Layer type</param>
  ''' <returns>ILayer interface if found otherwise null</returns>
  ''' <remarks></remarks>
  Public Shared Function GetLayerFromMap(pMap As IMap, ByVal sLayer As String, ByVal LayerType As ESRI.ArcGIS.Geodatabase.esriDatasetType) As ILayer

    Try

      ' Only the five listed types and esriDTAny are handled. Any other type falls through and
      ' returns Nothing.
      Select Case LayerType

        Case ESRI.ArcGIS.Geodatabase.esriDatasetType.esriDTRasterDataset
          Return GetRasterLayerFromMap(pMap, sLayer)

        Case ESRI.ArcGIS.Geodatabase.esriDatasetType.esriDTRasterCatalog
          Return GetRasterCatalogLayerFromMap(pMap, sLayer)

        Case ESRI.ArcGIS.Geodatabase.esriDatasetType.esriDTFeatureClass
          Return GetFeatureLayerFromMap(pMap, sLayer)

        Case ESRI.ArcGIS.Geodatabase.esriDatasetType.esriDTTerrain
          Return GetTerrainLayerFromMap(pMap, sLayer)

        Case ESRI.ArcGIS.Geodatabase.esriDatasetType.esriDTTin
          Return GetTinLayerFromMap(pMap, sLayer)

        ' Searches up to three levels: top-level layers, children of group layers, and children of
        ' nested groups. Groups at the first two levels are entered, not compared by name. Layers
        ' below the third level are never visited. Names match case-insensitively, and the first
        ' match in map order wins.
        Case ESRI.ArcGIS.Geodatabase.esriDatasetType.esriDTAny

          'compsite layer or map layer
          Dim pLyr As ILayer
          Dim pGrLyr As IGroupLayer
          Dim pCpLyr As ICompositeLayer

          Dim pLyr2 As ILayer
          Dim pGrLyr2 As IGroupLayer
          Dim pCpLyr2 As ICompositeLayer

          Dim pLyr3 As ILayer

          Dim LyrIdx As Integer, LyrIdx2 As Integer, LyrIdx3 As Integer

          'scroll thru the layers to count the number of features
          For LyrIdx = 0 To pMap.LayerCount - 1

            pLyr = pMap.Layer(LyrIdx)

            'if a group layer
            If TypeOf pLyr Is IGroupLayer Then

              pGrLyr = pLyr
              pCpLyr = pLyr

              'scroll thru the feature class
              For LyrIdx2 = 0 To pCpLyr.Count - 1

                pLyr2 = pCpLyr.Layer(LyrIdx2)

                'if a group layer
                If TypeOf pLyr2 Is IGroupLayer Then

                  pGrLyr2 = pLyr2
                  pCpLyr2 = pLyr2

                  'scroll thru the feature class
                  For LyrIdx3 = 0 To pCpLyr2.Count - 1

                    pLyr3 = pCpLyr2.Layer(LyrIdx3)

                    'check if the layer name is the one used
                    If UCase(pLyr3.Name) = UCase(sLayer) Then Return pLyr3

                  Next LyrIdx3
                Else

                  'check if the layer name is the one used
                  If UCase(pLyr2.Name) = UCase(sLayer) Then Return pLyr2

                End If

              Next LyrIdx2
            Else

              'check if the layer name is the one used
              If UCase(pLyr.Name) = UCase(sLayer) Then Return pLyr

            End If

          Next LyrIdx

      End Select

    Catch ex As Exception

      'return nothing
      Return Nothing

    Finally

    End Try

  End Function

  ''' <summary>
  ''' Find if the specified feature layer already exists
  ''' </summary>
  ''' <param name="pMap">Document to be searched</param>
  ''' <param name="sLayer">Feature layer name</param>
  ''' <returns>ILayer interface if found otherwise null</returns>
  ''' <remarks></remarks>
  Public Shared Function GetFeatureLayerFromMap(ByVal pMap As ESRI.ArcGIS.Carto.IMap, _
                                                ByVal sLayer As String) As ILayer

    ' Returns the first feature layer whose name matches case-insensitively. Returns Nothing when
    ' the map is empty, when no layer matches, or when an error occurs.
    Try

      'simple layer or map layer
      Dim pLyr As ILayer
      Dim pGrLyr As IGroupLayer
      Dim pCpLyr As ICompositeLayer

      Dim pLyr2 As ILayer
      Dim pGrLyr2 As IGroupLayer
      Dim pCpLyr2 As ICompositeLayer

      Dim pLyr3 As ILayer

      Dim LyrIdx As Integer, LyrIdx2 As Integer, LyrIdx3 As Integer

      'scroll thru the layers to count the number of features
      For LyrIdx = 0 To pMap.LayerCount - 1

        ' Group layers pass the type test so that they are entered; other layers must implement
        ' IFeatureLayer. Children are filtered by the same type at each level.
        pLyr = pMap.Layer(LyrIdx)

        'check if a feature layer
        If TypeOf pLyr Is IFeatureLayer OrElse TypeOf pLyr Is IGroupLayer Then

          'if a group layer
          If TypeOf pLyr Is IGroupLayer Then

            pGrLyr = pLyr
            pCpLyr = pLyr

            'scroll thru the feature class
            For LyrIdx2 = 0 To pCpLyr.Count - 1

              pLyr2 = pCpLyr.Layer(LyrIdx2)

              'check if a feature layer
              If TypeOf pLyr2 Is IFeatureLayer OrElse TypeOf pLyr2 Is IGroupLayer Then

                'if a group layer
                If TypeOf pLyr2 Is IGroupLayer Then

                  pGrLyr2 = pLyr2
                  pCpLyr2 = pLyr2

                  'scroll thru the feature class
                  For LyrIdx3 = 0 To pCpLyr2.Count - 1

                    pLyr3 = pCpLyr2.Layer(LyrIdx3)

                    'check if a feature layer
                    If TypeOf pLyr3 Is IFeatureLayer Then

                      'check if the layer name is the one used
                      If UCase(pLyr3.Name) = UCase(sLayer) Then Return pLyr3

                    End If

                  Next LyrIdx3
                Else

                  'check if the layer name is the one used
                  If UCase(pLyr2.Name) = UCase(sLayer) Then Return pLyr2

                End If

              End If

            Next LyrIdx2
          Else

            'check if the layer name is the one used
            If UCase(pLyr.Name) = UCase(sLayer) Then Return pLyr

          End If

        End If

      Next LyrIdx

    Catch ex As Exception

      'return nothing
      Return Nothing

    Finally

    End Try

  End Function

  ''' <summary>
  ''' Find if the specified raster layer already exists
  ''' </summary>
  ''' <param name="pMap">Document to be searched</param>
  ''' <param name="sLayer">Raster layer name</param>
  ''' <returns>ILayer interface if found otherwise null</returns>
  ''' <remarks></remarks>
  Public Shared Function GetRasterLayerFromMap(ByVal pMap As ESRI.ArcGIS.Carto.IMap, _
                                               ByVal sLayer As String) As ILayer

    ' Same search as GetFeatureLayerFromMap, with IRasterLayer as the type test at every level.
    ' Returns Nothing when not found or on error.
    Try

      'raster layer or map layer
      Dim pLyr As ILayer
      Dim pGrLyr As IGroupLayer
      Dim pCpLyr As ICompositeLayer

      Dim pLyr2 As ILayer
      Dim pGrLyr2 As IGroupLayer
      Dim pCpLyr2 As ICompositeLayer

      Dim pLyr3 As ILayer

      Dim LyrIdx As Integer, LyrIdx2 As Integer, LyrIdx3 As Integer

      'scroll thru the layers to count the number of features
      For LyrIdx = 0 To pMap.LayerCount - 1

        pLyr = pMap.Layer(LyrIdx)

        'check if a raster layer
        If TypeOf pLyr Is IRasterLayer OrElse TypeOf pLyr Is IGroupLayer Then

          'if a group layer
          If TypeOf pLyr Is IGroupLayer Then

            pGrLyr = pLyr
            pCpLyr = pLyr

            'scroll thru the feature class
            For LyrIdx2 = 0 To pCpLyr.Count - 1

              pLyr2 = pCpLyr.Layer(LyrIdx2)

              'check if a raster layer
              If TypeOf pLyr2 Is IRasterLayer OrElse TypeOf pLyr2 Is IGroupLayer Then

                'if a group layer
                If TypeOf pLyr2 Is IGroupLayer Then

                  pGrLyr2 = pLyr2
                  pCpLyr2 = pLyr2

                  'scroll thru the feature class
                  For LyrIdx3 = 0 To pCpLyr2.Count - 1

                    pLyr3 = pCpLyr2.Layer(LyrIdx3)

                    'check if a raster layer
                    If TypeOf pLyr3 Is IRasterLayer Then

                      'check if the layer name is the one used
                      If UCase(pLyr3.Name) = UCase(sLayer) Then Return pLyr3

                    End If

                  Next LyrIdx3
                Else

                  'check if the layer name is the one used
                  If UCase(pLyr2.Name) = UCase(sLayer) Then Return pLyr2

                End If

              End If

            Next LyrIdx2
          Else

            'check if the layer name is the one used
            If UCase(pLyr.Name) = UCase(sLayer) Then Return pLyr

          End If

        End If

      Next LyrIdx

    Catch ex As Exception

      'return nothing
      Return Nothing

    Finally

    End Try

  End Function

  ''' <summary>
  ''' Find if the specified tin layer already exists
  ''' </summary>
  ''' <param name="pMap">Document to be searched</param>
  ''' <param name="sLayer">Tin layer name</param>
  ''' <returns>ILayer interface if found otherwise null</returns>
  ''' <remarks></remarks>
  Public Shared Function GetTinLayerFromMap(ByVal pMap As ESRI.ArcGIS.Carto.IMap, _
                                            ByVal sLayer As String) As ILayer

    ' Same search as GetFeatureLayerFromMap, with ITinLayer as the type test at every level.
    ' Returns Nothing when not found or on error.
    Try

      'tin layer or map layer
      Dim pLyr As ILayer
      Dim pGrLyr As IGroupLayer
      Dim pCpLyr As ICompositeLayer

      Dim pLyr2 As ILayer
      Dim pGrLyr2 As IGroupLayer
      Dim pCpLyr2 As ICompositeLayer

      Dim pLyr3 As ILayer

      Dim LyrIdx As Integer, LyrIdx2 As Integer, LyrIdx3 As Integer

      'scroll thru the layers to count the number of features
      For LyrIdx = 0 To pMap.LayerCount - 1

        pLyr = pMap.Layer(LyrIdx)

        'check if a tin layer
        If TypeOf pLyr Is ITinLayer OrElse TypeOf pLyr Is IGroupLayer Then

          'if a group layer
          If TypeOf pLyr Is IGroupLayer Then

            pGrLyr = pLyr
            pCpLyr = pLyr

            'scroll thru the feature class
            For LyrIdx2 = 0 To pCpLyr.Count - 1

              pLyr2 = pCpLyr.Layer(LyrIdx2)

              'check if a tin layer
              If TypeOf pLyr2 Is ITinLayer OrElse TypeOf pLyr2 Is IGroupLayer Then

                'if a group layer
                If TypeOf pLyr2 Is IGroupLayer Then

                  pGrLyr2 = pLyr2
                  pCpLyr2 = pLyr2

                  'scroll thru the feature class
                  For LyrIdx3 = 0 To pCpLyr2.Count - 1

                    pLyr3 = pCpLyr2.Layer(LyrIdx3)

                    'check if a tin layer
                    If TypeOf pLyr3 Is ITinLayer Then

                      'check if the layer name is the one used
                      If UCase(pLyr3.Name) = UCase(sLayer) Then Return pLyr3

                    End If

                  Next LyrIdx3
                Else

                  'check if the layer name is the one used
                  If UCase(pLyr2.Name) = UCase(sLayer) Then Return pLyr2

                End If

              End If

            Next LyrIdx2
          Else

            'check if the layer name is the one used
            If UCase(pLyr.Name) = UCase(sLayer) Then Return pLyr

          End If

        End If

      Next LyrIdx

    Catch ex As Exception

      'return nothing
      Return Nothing

    Finally

    End Try

  End Function

  ''' <summary>
  ''' Find if the specified terrain layer already exists
  ''' </summary>
  ''' <param name="pMap">Document to be searched</param>
  ''' <param name="sLayer">Terrain layer name</param>
  ''' <returns>ILayer interface if found otherwise null</returns>
  ''' <remarks></remarks>
  Public Shared Function GetTerrainLayerFromMap(ByVal pMap As ESRI.ArcGIS.Carto.IMap, _
                                                ByVal sLayer As String) As ILayer

    ' Same search as GetFeatureLayerFromMap, with ITerrainLayer as the type test at every level.
    ' Returns Nothing when not found or on error.
    Try

      'terrain layer or map layer
      Dim pLyr As ILayer
      Dim pGrLyr As IGroupLayer
      Dim pCpLyr As ICompositeLayer

      Dim pLyr2 As ILayer
      Dim pGrLyr2 As IGroupLayer
      Dim pCpLyr2 As ICompositeLayer

      Dim pLyr3 As ILayer

      Dim LyrIdx As Integer, LyrIdx2 As Integer, LyrIdx3 As Integer

      'scroll thru the layers to count the number of features
      For LyrIdx = 0 To pMap.LayerCount - 1

        pLyr = pMap.Layer(LyrIdx)

        'check if a terrain layer
        If TypeOf pLyr Is ITerrainLayer OrElse TypeOf pLyr Is IGroupLayer Then

          'if a group layer
          If TypeOf pLyr Is IGroupLayer Then

            pGrLyr = pLyr
            pCpLyr = pLyr

            'scroll thru the feature class
            For LyrIdx2 = 0 To pCpLyr.Count - 1

              pLyr2 = pCpLyr.Layer(LyrIdx2)

              'check if a terrain layer
              If TypeOf pLyr2 Is ITerrainLayer OrElse TypeOf pLyr2 Is IGroupLayer Then

                'if a group layer
                If TypeOf pLyr2 Is IGroupLayer Then

                  pGrLyr2 = pLyr2
                  pCpLyr2 = pLyr2

                  'scroll thru the feature class
                  For LyrIdx3 = 0 To pCpLyr2.Count - 1

                    pLyr3 = pCpLyr2.Layer(LyrIdx3)

                    'check if a terrain layer
                    If TypeOf pLyr3 Is ITerrainLayer Then

                      'check if the layer name is the one used
                      If UCase(pLyr3.Name) = UCase(sLayer) Then Return pLyr3

                    End If

                  Next LyrIdx3
                Else

                  'check if the layer name is the one used
                  If UCase(pLyr2.Name) = UCase(sLayer) Then Return pLyr2

                End If

              End If


            Next LyrIdx2
          Else

            'check if the layer name is the one used
            If UCase(pLyr.Name) = UCase(sLayer) Then Return pLyr

          End If

        End If

      Next LyrIdx

    Catch ex As Exception

      'return nothing
      Return Nothing

    Finally

    End Try

  End Function

#End Region

#End Region

End Class
