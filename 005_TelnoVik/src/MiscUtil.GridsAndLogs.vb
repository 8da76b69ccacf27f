' Raster helpers turn ASCII float files into GRID datasets, prepare the default raster analysis
' environment, find terrain grids and raster layers, and add raster catalogs to a map. Logging
' helpers create a text log and write timestamped lines to it, optionally mirroring them to a
' message grid. Float2GridGPUpdated depends on SetAnalysisEnvironment1 running first, so that cell
' size, extent, snap raster and output workspace are already the process default when the
' conversion operator is created. The remaining members stand alone: query-string builders,
' cursor-to-list copying, elapsed-time splitting and string-based rounding.
Imports System.IO
Imports ESRI.APWR.ApFramework
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.Geoprocessor
Imports ESRI.ArcGIS.DataManagementTools
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.GeoprocessingUI
Imports ESRI.ArcGIS.ConversionTools
Imports ESRI.APWR.GISXDE
Imports ESRI.APWR.GISXDE.ArcGISCommun
Imports ESRI.ArcGIS.Analyst3DTools
Imports ESRI.ArcGIS.CartoUI
Imports WinForms = System.Windows.Forms
Imports ESRI.ArcGIS.Output
Imports ESRI.ArcGIS.AnalysisTools
Imports ESRI.ArcGIS.ArcScene
Imports ESRI.ArcGIS.Analyst3D
Imports ESRI.ArcGIS.SpatialAnalystTools

Partial Public Class MiscUtil


    ''' <summary>
    ''' Runs the FloatToRaster tool found through the ArcToolbox extension of pApp, then reopens the
    ''' output by name and folder. It stamps the output with the focus map's spatial reference. On
    ''' any exception it shows iLine, which records the last step reached, and returns Nothing.
    ''' </summary>
    Public Shared Function Float2GridGP(ByVal pApp As ESRI.ArcGIS.ArcScene.Application, ByVal sInput As String, ByVal sOutputGrid As String, ByVal sOutputPath As String) As ESRI.ArcGIS.Geodatabase.IRasterDataset
        Dim iLine As Integer
        Try
            If pApp Is Nothing Then
                MsgBox("Failed to find entry application object!", , "TelnoVik")
                Exit Function
            End If

            Dim pGp As IGPUtilities = New GPUtilitiesClass

            iLine = 0
            Dim sMsg As String = ""

            'get toolbox extension
            Dim pUID As UID = New UIDClass()
            pUID.Value = "esriGeoprocessingUI.ArcToolboxExtension"
            iLine = 1
            ' If the extension is not loaded, this cast or the next line throws, and the outer
            ' handler reports iLine 1 or 2.
            Dim mArcToolboxExt As IArcToolboxExtension = CType(pApp.FindExtensionByCLSID(pUID), IArcToolboxExtension)
            iLine = 2
            Dim pToolbox As IArcToolbox = mArcToolboxExt.ArcToolbox
            iLine = 3

            ' Locate the tool specified by name
            Dim gpTool As IGPTool
            gpTool = pToolbox.GetToolbyNameString("FloatToRaster")

            iLine = 4

            'Set Float raster name
            Dim pInArray As IArray = gpTool.ParameterInfo
            ' Parameter 0 is the input float file. The value is built through the parameter's own
            ' data type so the tool accepts the path string.
            Dim InParam As IGPParameter = pInArray.Element(0)
            Dim pInParamEdit As IGPParameterEdit = InParam
            Dim pInDT As IGPDataType = InParam.DataType
            pInParamEdit.Value = pInDT.CreateValue(sInput)


            'set outRaster
            Dim sOutFullName As String
            ' Parameter 1 takes the full output path, the folder with its separator fixed plus the
            ' grid name. For example, folder "C:\out" and grid "dem" give "C:\out\dem" when
            ' FixDirectoryName adds the trailing separator.
            sOutFullName = FixDirectoryName(sOutputPath) & sOutputGrid
            InParam = pInArray.Element(1)
            pInParamEdit = CType(InParam, IGPParameterEdit)
            pInDT = InParam.DataType
            pInParamEdit.Value = pInDT.CreateValue(sOutFullName)

            iLine = 5
            'check parameters before executing
            Dim pMessages As IGPMessages = gpTool.Validate(pInArray, True, Nothing)
            Dim pGPMsg As IGPMessage = pMessages.GetMessage(0)
            If pGPMsg IsNot Nothing Then
                ' A validation error ends the function before execution, so it returns Nothing
                ' without running the tool.
                If pGPMsg.ErrorCode Then
                    sMsg = "Failed to create GRID" & vbLf & pGPMsg.Description & "."
                    Exit Function
                End If
            End If

            iLine = 6
            ' Execute the tool 
            gpTool.Execute(pInArray, Nothing, Nothing, pMessages)

            iLine = 7
            'check return messages and create output layer 
            pGPMsg = pMessages.GetMessage(0)
            If pGPMsg IsNot Nothing Then
                ' An execution error is only shown; the code still goes on to try opening the
                ' output below.
                If pGPMsg.ErrorCode Then
                    sMsg = "Failed to create GRID" & vbLf & pGPMsg.Description & "."
                    MsgBox(sMsg, , "Float2GridGP conversion")
                End If
            End If

            iLine = 8
            'open output raster
            Dim pUtils As New ApUtilsGen
            ' The output is read back from disk by name and folder rather than taken from the tool
            ' result, so a failed run leaves outRaster as whatever OpenRasterDataset gives for a
            ' missing grid.
            Dim outRaster As IRasterDataset = pUtils.OpenRasterDataset(sOutputGrid, sOutputPath, Nothing)

            'assign spatial reference 
            Try
                Dim mxdoc As IMxDocument
                Dim pMap As IMap

                mxdoc = pApp.Document
                pMap = mxdoc.FocusMap
                Dim pSpatialRef As ISpatialReference = pMap.SpatialReference
                Dim pDataset As IDataset = outRaster
                AssignSpatialReference(pSpatialRef, pDataset)
            Catch ex As Exception
            End Try    'assign spatial reference 


            Float2GridGP = outRaster

        Catch ex As Exception
            MsgBox("Float2GridGP conversion error" + vbLf + Err.Description + " lineposition= " + CStr(iLine))
            Float2GridGP = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Converts a float file held in the workspace folder into a GRID with the Spatial Analyst
    ''' conversion operator, without the toolbox. The grid takes the tile's cell size and extent,
    ''' snapped to the terrain dataset, and then gets pSR as its spatial reference.
    ''' </summary>
    Public Shared Function Float2GridGPUpdated(ByVal pTileRaster As IRaster, ByVal pTileExtent As IEnvelope, ByVal pTileTerrainGDS As IGeoDataset, ByVal pWS As IWorkspace, ByVal pSR As ISpatialReference, sFloatRasterName As String, ByVal sOutputGrid As String, ByVal sOutputPath As String) As ESRI.ArcGIS.Geodatabase.IRasterDataset
        Dim pConversionOp As IRasterImportOp
        Dim pOutRaster As IRasterDataset
        Dim pDataset As IDataset
        Dim pGDS As IGeoDataset
        Dim pUtils As ApUtilsGen
        Try
            'set processing environment
            Dim pRasAnalEnv As IRasterAnalysisEnvironment
            ' This must run before the operator is created: SetAnalysisEnvironment1 makes its
            ' settings the new default, and the conversion operator created next picks them up.
            ' The returned environment object itself is not used again.
            pRasAnalEnv = SetAnalysisEnvironment1(pTileRaster, pTileExtent, Nothing, pTileTerrainGDS)


            pConversionOp = New RasterConversionOpClass()

            ' The input path is the workspace folder plus sFloatRasterName, and the GRID output is
            ' written into that same workspace under sOutputGrid.
            pOutRaster = pConversionOp.ImportFromFLOAT(FixDirectoryName(pWS.PathName) & sFloatRasterName, pWS, sOutputGrid, "GRID")
            pUtils = New ApUtilsGen
            ' The dataset is reopened from the workspace path, replacing the reference returned by
            ' the import.
            pOutRaster = pUtils.OpenRasterDataset(sOutputGrid, pWS.PathName, Nothing)

            'assign spatial reference 
            Try
                pDataset = pOutRaster
                AssignSpatialReference(pSR, pDataset)
            Catch ex As Exception
            End Try    'assign spatial reference 

            Float2GridGPUpdated = pOutRaster
        Catch ex As Exception
            MsgBox("Float2GridGP conversion error:" + vbLf + ex.ToString)
            Float2GridGPUpdated = Nothing
        Finally
            pConversionOp = Nothing
            pOutRaster = Nothing
            pDataset = Nothing
            pGDS = Nothing
            pUtils = Nothing
        End Try

    End Function
    ''' <summary>
    ''' Builds a raster analysis environment from the first band of pRaster, with optional extent,
    ''' mask and snap raster, and registers it as the default. Any failure shows the exception and
    ''' returns Nothing.
    ''' </summary>
    Public Shared Function SetAnalysisEnvironment1(ByVal pRaster As IRaster,
                                                   Optional ByVal pExt As IEnvelope = Nothing,
                                                   Optional ByVal pMask As IGeoDataset = Nothing,
                                                   Optional ByVal pSnapRaster As IRasterDataset = Nothing) As ESRI.ArcGIS.GeoAnalyst.IRasterAnalysisEnvironment
        Dim pRasAnalEnv As IRasterAnalysisEnvironment
        Dim pRasProps As IRasterProps
        Dim pWS As IWorkspace
        Dim pGD As IDataset
        Dim pRasBC As IRasterBandCollection
        Dim pRasBand As IRasterBand
        Dim dCellsize As Object
        Dim dCellsizeY As Object

        'Start with routine
        Try
            pRasAnalEnv = New RasterAnalysisClass
            pRasAnalEnv.Reset()


            pRasProps = pRaster
            pRasBC = pRasProps
            ' Band 0 supplies the dataset (for the workspace) and, from here on, the properties
            ' used for cell size, extent and spatial reference.
            pRasBand = pRasBC.Item(0)
            pGD = pRasBand
            pRasProps = pRasBand
            dCellsize = pRasProps.MeanCellSize.X
            dCellsizeY = pRasProps.MeanCellSize.Y
            ' Takes the coarser of the two cell dimensions. For example, a mean cell size of 10 by
            ' 12.5 gives 12.5, so output cells are square at the larger size.
            dCellsize = IIf(dCellsize > dCellsizeY, dCellsize, dCellsizeY)

            'set up cell size and output workspace
            If dCellsize <> 0 Then
                pRasAnalEnv.SetCellSize(esriRasterEnvSettingEnum.esriRasterEnvValue, dCellsize)
            End If

            ' pWS is a fresh local and so is always Nothing here, which means the output workspace
            ' always comes from the band's dataset.
            If pWS Is Nothing Then
                pWS = pGD.Workspace
            End If
            If Not pWS Is Nothing Then
                pRasAnalEnv.OutWorkspace = pWS
            End If

            'set up extent & snap raster
            If Not pExt Is Nothing Then
                ' With a snap raster, the extent is aligned to that raster's cells; without one it
                ' is used as given.
                If Not pSnapRaster Is Nothing Then
                    pRasAnalEnv.SetExtent(esriRasterEnvSettingEnum.esriRasterEnvValue, pExt, pSnapRaster)
                Else
                    pRasAnalEnv.SetExtent(esriRasterEnvSettingEnum.esriRasterEnvValue, pExt)
                End If
            Else
                ' With no extent passed, the band's full extent is used.
                If Not pRasProps.Extent Is Nothing Then
                    pRasAnalEnv.SetExtent(esriRasterEnvSettingEnum.esriRasterEnvValue, pRasProps.Extent)
                End If
            End If

            If Not pRasProps.SpatialReference Is Nothing Then
                pRasAnalEnv.OutSpatialReference = pRasProps.SpatialReference
            End If
            If Not pMask Is Nothing Then
                pRasAnalEnv.Mask = pMask
            End If
            ' After this call, raster operators created later in the process use these settings by
            ' default.
            pRasAnalEnv.SetAsNewDefaultEnvironment()

            SetAnalysisEnvironment1 = pRasAnalEnv
        Catch ex As Exception
            SetAnalysisEnvironment1 = Nothing
            MsgBox("SetAnalysisEnvironment1 " + vbLf + ex.ToString, , "SetAnalysisEnvironment1 ")
        End Try


    End Function
    'Retrieve the valid terrain Grid
    Public Shared Function GetTerrainGrid(pApp As IApplication) As IGeoDataset
        On Error GoTo errorhandler
        ' When tiled, the stored tile dataset is returned at once and nothing is opened or
        ' converted.
        If GeoRasNetConfig.g_bIsTiled Then
            Return GeoRasNetConfig.g_pTerrainTileFC
        End If
        Dim pGRASTER As ESRI.ArcGIS.Geodatabase.IRasterDataset
        Dim pWSF As IWorkspaceFactory
        Dim pGDS As IGeoDataset
        Dim pCOPR As IConditionalOp
        Dim pCO As IConversionOp
        Dim pLOPR As ILogicalOp
        Dim pRMO As IRasterMakerOp = New RasterMakerOpClass()
        pCO = New RasterConversionOpClass()
        pCOPR = New RasterConditionalOpClass()
        pLOPR = New RasterMathOpsClass()

        ' For a TIN terrain, a grid called DTMGRID is reused from the output folder if it exists.
        ' Otherwise it is built from the TIN at the configured cell size and then reopened from
        ' disk.
        If GeoRasNetConfig.g_bTIN Then
            pGRASTER = ApConfigWork.pApUtilsGen.OpenRasterDataset("DTMGRID", GeoRasNetConfig.g_sOutDirFullName, Nothing)
            If pGRASTER Is Nothing Then
                'convert from TIN to GRID if is TIN terrain
                pGRASTER = tinUtil.ConvertTINtoGrid1(pApp, GeoRasNetConfig.g_sTINFullName, GeoRasNetConfig.g_sOutDirFullName, "DTMGRID", GeoRasNetConfig.g_cellSize, True, "", Nothing, Nothing)
                pGRASTER = Nothing
                pGRASTER = ApConfigWork.pApUtilsGen.OpenRasterDataset("DTMGRID", GeoRasNetConfig.g_sOutDirFullName, Nothing)
                If pGRASTER Is Nothing Then
                    MsgBox("Failed to convert terrain TIN to GRID", MsgBoxStyle.Information, "Floodplain Delineation")
                    Return Nothing
                End If
            End If
        Else
            Dim pRWSF As IRasterWorkspace
            Dim pGRASTER_FOLDER As String
            Dim pGRASTER_FILE As String
            ' g_sTINFullName holds the grid's full path here, split at the last directory separator.
            ' For example, "folder\dem" gives folder "folder" and name "dem". A path with no
            ' separator makes nLen 0, so Left gets -1 and execution jumps to the error handler.
            Dim nLen As Integer = InStrRev(GeoRasNetConfig.g_sTINFullName, IO.Path.DirectorySeparatorChar)
            pGRASTER_FOLDER = Microsoft.VisualBasic.Left(GeoRasNetConfig.g_sTINFullName, nLen - 1)
            pGRASTER_FILE = Microsoft.VisualBasic.Right(GeoRasNetConfig.g_sTINFullName, Len(GeoRasNetConfig.g_sTINFullName) - nLen)
            pWSF = New RasterWorkspaceFactory
            ' If the folder is not a raster workspace, the function returns Nothing without a
            ' message.
            If Not pWSF.IsWorkspace(pGRASTER_FOLDER) Then
                Return Nothing
            End If
            pRWSF = pWSF.OpenFromFile(pGRASTER_FOLDER, 0)
            pGRASTER = pRWSF.OpenRasterDataset(pGRASTER_FILE) 'terrain
            pRWSF = Nothing
            pWSF = Nothing
        End If
        pGDS = pGRASTER

        Return pGDS
' Reached only through an error jump, since the success path returns just above.
errorhandler:
        GetTerrainGrid = Nothing
        MsgBox("Failed to get terrain grid", MsgBoxStyle.Critical, "Terrain")
    End Function

    'Retrieve a ILayer with a specific layer name
    Public Shared Function GetRasterLayer(ByVal pMap As IMap, sLayerName As String) As ILayer
        ' Walks every layer, including those nested in group layers (recursive enumeration with no
        ' type filter), and returns the first raster layer whose name matches regardless of case.
        ' It returns Nothing when no layer matches.
        On Error GoTo errorhandler

        Dim pUID = New UIDClass()
        Dim pEnumLayer As IEnumLayer
        pEnumLayer = pMap.Layers(Nothing, True)
        pEnumLayer.Reset()
        Dim pLayer As ILayer
        pLayer = pEnumLayer.Next
        While Not (pLayer Is Nothing)
            If TypeOf pLayer Is IRasterLayer Then
                If UCase(sLayerName) = UCase(pLayer.Name) Then
                    Return pLayer
                End If
            End If
            pLayer = pEnumLayer.Next
        End While

        Return Nothing
errorhandler:
        MsgBox("Failed to get raster layer " & vbCrLf & Err.Description)
    End Function


    'function to round down to integer of a given number
    'this may be a long version program, but avoids use of FLOOR function
    'of Math that is CPU intensive when used in tight FOR-NEXT loop
    Public Shared Function roundDown(dblValue As Double) As Double
        On Error GoTo errorhandler
        Dim iPos As Integer, sValue As String
        ' This works on the number's string form, with a dot in any culture and no exponent. For
        ' example, 7.9 becomes "7.9", and Left up to the dot gives "7.", which is 7; a negative
        ' fraction goes one lower, so -7.9 gives -8.
        sValue = dblValue.ToString("0.###############", System.Globalization.CultureInfo.InvariantCulture)
        iPos = InStr(1, sValue, ".", vbTextCompare)
        If (iPos > 0) Then
            Return Val(Microsoft.VisualBasic.Left(sValue, iPos)) - If(dblValue < 0, 1.0, 0.0)
        Else
            Return dblValue
        End If
errorhandler:
        MsgBox(Err.Description, MsgBoxStyle.Information, "Round Down")
    End Function

    'function to round up to integer of a given number
    'this may be a long version program, but avoids use of FLOOR function
    'of Math that is CPU intensive when used in tight FOR-NEXT loop
    Public Shared Function roundUp(dblValue As Double) As Double
        On Error GoTo errorhandler
        Dim iPos As Integer, sValue As String
        ' For example, 2.5 gives "2." and then 3, while -2.5 gives "-2.", which is -2. A whole
        ' number such as 2.0 prints with no dot, so it is returned unchanged rather than increased.
        sValue = dblValue.ToString("0.###############", System.Globalization.CultureInfo.InvariantCulture)
        iPos = InStr(1, sValue, ".", vbTextCompare)
        If (iPos > 0) Then
            Return Val(Microsoft.VisualBasic.Left(sValue, iPos)) + If(dblValue > 0, 1.0, 0.0)
        Else
            Return dblValue
        End If
errorhandler:
        MsgBox(Err.Description, MsgBoxStyle.Information, "Round Up")
    End Function

    ''' <summary>
    ''' Writes a timestamped line to the log stream when one is given, then passes the raw message
    ''' to the message grid through AddMessage. The two steps are guarded separately, so a failure
    ''' in one does not stop the other, and errors are never raised to the caller.
    ''' </summary>
    Public Shared Sub WriteLine(msgType As String,
                            GxDEMsgsDGV As System.Windows.Forms.DataGridView,
                            pStream As StreamWriter,
                            sMessage As String)
        Dim sMsg As String
        Try
            If pStream Is Nothing Then
            Else
                ' An empty or Nothing message (VB treats both as equal to "") writes a blank line
                ' with no timestamp.
                If sMessage = "" Then
                    pStream.WriteLine("")
                Else
                    ' The timestamp comes from Date.Now, converted to a string in the current
                    ' culture, followed by " :  ". For example, a message "Start" becomes the date
                    ' and time, then " :  Start".
                    sMsg = Date.Now & " :  " & sMessage
                    pStream.WriteLine(sMsg)
                    ' Turning AutoFlush on makes this and later writes reach the file straight
                    ' away, so the log survives a crash.
                    pStream.AutoFlush = True
                End If
            End If
        Catch ex As Exception
        End Try
        Try
            ' An empty string is still passed to the grid; only Nothing is skipped.
            If Not (sMessage Is Nothing) Then
                AddMessage(sMessage, "Information", GxDEMsgsDGV)
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Same file output as the grid overload above, with no message grid, and with errors
    ''' swallowed.
    ''' </summary>
    Public Shared Sub WriteLine(pStream As StreamWriter, sMessage As String)
        Dim sMsg As String
        Try
            If pStream Is Nothing Then
            Else
                If sMessage = "" Then
                    pStream.WriteLine("")
                Else
                    sMsg = Date.Now & " :  " & sMessage
                    pStream.WriteLine(sMsg)
                    pStream.AutoFlush = True
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Writes only when the caller says a log exists. Unlike WriteLine it does not set AutoFlush,
    ''' so lines may stay buffered until the stream is flushed or closed. Errors end the sub
    ''' silently.
    ''' </summary>
    Public Shared Sub WriteLine1(bLogExists As Boolean, pStream As StreamWriter, sMessage As String)
        Dim sMsg As String
        On Error GoTo errorhandler

        If Not bLogExists Then Exit Sub

        If sMessage = "" Then
            pStream.WriteLine("")
        Else
            sMsg = Date.Now & " :  " & sMessage
            pStream.WriteLine(sMsg)
        End If
        Exit Sub
errorhandler:
    End Sub


    ''' <summary>
    ''' Creates or overwrites sFilename as a UTF-8 text file and returns the writer, which the
    ''' caller must close. If creation fails, the function result is never assigned, so it returns
    ''' Nothing.
    ''' </summary>
    Public Shared Function CreateLogFile(ByVal sFilename As String) As StreamWriter
        Dim pStream As StreamWriter
        Dim sMessage As String
        Dim sMsg As String
        Try
            Dim pInfo As System.IO.FileInfo
            pInfo = New System.IO.FileInfo(sFilename)
            pStream = pInfo.CreateText
            Dim SuccessfullyFinished As Boolean = True
            CreateLogFile = pStream
        Catch ex As Exception
            Dim SuccessfullyFinished As Boolean = False
        End Try
    End Function
    ''' <summary>
    ''' Splits the elapsed time into hour, minute and second parts. For example, 1:02:03 gives 1, 2
    ''' and 3. Hours does not include whole days, so 25 hours gives iHour 1. If EndTime is earlier
    ''' than StartTime, the parts come out negative. The ByRef outputs stay as they were if an error
    ''' occurs.
    ''' </summary>
    Public Shared Sub GetHrMinSec(ByVal StartTime As Date, ByVal EndTime As Date, ByRef iHour As Integer, ByRef iMin As Integer, ByRef iSec As Integer)
        Try
            Dim elapsedTime As System.TimeSpan

            elapsedTime = EndTime.Subtract(StartTime)
            iHour = elapsedTime.Hours
            iMin = elapsedTime.Minutes
            iSec = elapsedTime.Seconds
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Builds a "FieldName IN (...)" clause with each item quoted as text. For example, items a and
    ''' O'Neil on field NAME give NAME IN ('a','O''Neil'). The single-quote doubling keeps quotes
    ''' inside a value from ending the literal.
    ''' </summary>
    Public Shared Function CreateWhereClauseString(ByVal ArrayList As System.Collections.ArrayList, ByVal FieldName As String) As String
        Dim ab As String
        Dim sWhere As String
        Try
            Dim i As Integer
            For i = 0 To ArrayList.Count - 1
                ab = Replace(CStr(ArrayList(i)), "'", "''")
                If i < ArrayList.Count - 1 Then
                    sWhere = sWhere & "'" & ab & "'" & ","
                ElseIf i = ArrayList.Count - 1 Then
                    sWhere = sWhere & "'" & ab & "'"
                End If
            Next
            sWhere = FieldName & " " & "IN" & " " & "(" & sWhere & ")"
            CreateWhereClauseString = sWhere
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Same as the string version but puts items in unquoted, as given. For example, 1, 2 and 3 on
    ''' OID give OID IN (1,2,3). The items must already be valid numeric literals.
    ''' </summary>
    Public Shared Function CreateWhereClauseNumber(ByVal ArrayList As System.Collections.ArrayList, ByVal FieldName As String) As String
        Dim ab As String
        Dim sWhere As String
        Try
            Dim i As Integer
            For i = 0 To ArrayList.Count - 1
                ab = ArrayList(i)
                If i < ArrayList.Count - 1 Then
                    sWhere = sWhere & ab & ","
                ElseIf i = ArrayList.Count - 1 Then
                    sWhere = sWhere & ab
                End If
            Next
            sWhere = FieldName & " " & "IN" & " " & "(" & sWhere & ")"
            CreateWhereClauseNumber = sWhere
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Copies the value at FieldIndex from every remaining row into a list. A row whose value
    ''' cannot be read is reported to the debug output and skipped. The cursor is released in
    ''' Finally even on success, so callers must not use it afterwards. An unexpected failure
    ''' returns Nothing.
    ''' </summary>
    Public Shared Function Cursor2ArrayList(ByVal Cur As ESRI.ArcGIS.Geodatabase.ICursor, _
                                     ByVal FieldIndex As Integer) As System.Collections.ArrayList
        Try
            Dim pTempRow As ESRI.ArcGIS.Geodatabase.IRow
            Dim pArrayObjs As ArrayList = New ArrayList
            pTempRow = Cur.NextRow
            While Not pTempRow Is Nothing
                Try
                    pArrayObjs.Add(pTempRow.Value(FieldIndex))
                Catch ex As Exception
                    Debug.WriteLine(ApConfigBasic.ShowMsg(ex.Message, MsgBoxStyle.OkOnly, "", False, -1L))
                End Try
                pTempRow = Cur.NextRow
            End While
            Return pArrayObjs
        Catch ex As Exception
        Finally
            If Not Cur Is Nothing Then
                MiscUtil.ReleaseComObject(Cur)
                Cur = Nothing
            End If
        End Try
    End Function


    ''' <summary>
    ''' Opens the named feature class from pFWS and wraps it in a feature layer named after the
    ''' class alias. The layer is added to the focus map only when bAdd2Map is set. It returns
    ''' Nothing when pMxdoc is Nothing or opening fails.
    ''' </summary>
    Public Shared Function AddRasterCatalogByName(ByVal pMxdoc As ESRI.ArcGIS.ArcMapUI.IMxDocument, pFWS As IFeatureWorkspace, sRasterCatalogName As String, Optional bAdd2Map As Boolean = False) As ILayer
        Try
            If Not pMxdoc Is Nothing Then
                Dim pMap As ESRI.ArcGIS.Carto.IMap
                pMap = pMxdoc.FocusMap

                Dim pWSF As ESRI.ArcGIS.Geodatabase.IWorkspaceFactory = New ESRI.ArcGIS.DataSourcesGDB.AccessWorkspaceFactoryClass

                Dim pFC As IFeatureClass = pFWS.OpenFeatureClass(sRasterCatalogName)
                Dim pFL As IFeatureLayer = New FeatureLayerClass
                pFL.FeatureClass = pFC
                pFL.Name = pFC.AliasName
                Dim pLayer As ILayer = pFL
                If bAdd2Map Then pMap.AddLayer(pFL)
                Return pLayer
            End If
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Replaces any existing catalog layer that GetRasterCatalogLayer finds under sLayerDatasetName
    ''' with a new geodatabase raster catalog layer over pRasterCatalog. The new layer is styled
    ''' with a stretch color ramp chosen by LayerType. If pMap is Nothing, the function returns
    ''' Nothing without doing anything.
    ''' </summary>
    Public Shared Function AddRasterCatalog(pMxDoc As IMxDocument, pMap As IMap, pRasterCatalog As IRasterCatalog, sLayerDatasetName As String, Optional bAdd2Map As Boolean = False, Optional ByVal LayerType As String = "", Optional ByVal drawLayer As Boolean = True) As ILayer
        Try
            If pMap Is Nothing Then
            Else
                Dim pRasterCatalogFC As IFeatureClass
                pRasterCatalogFC = pRasterCatalog

                Dim pLayer As ILayer2
                pLayer = GetRasterCatalogLayer(pMap, sLayerDatasetName)
                If Not pLayer Is Nothing Then
                    ' The old layer is deleted even when bAdd2Map is False, so a call that does
                    ' not add the layer still removes the previous one from the map.
                    pMap.DeleteLayer(pLayer)
                End If

                Dim pTable As ITable
                pTable = pRasterCatalogFC
                Dim pRasterCatalogLayer As IGdbRasterCatalogLayer
                pRasterCatalogLayer = New GdbRasterCatalogLayer
                ' The catalog is passed as a table because the layer's Setup takes its source that
                ' way. The cast only succeeds for a catalog that is also a feature class.
                pRasterCatalogLayer.Setup(pTable)

                Dim pFromColor As IColor = New RgbColor
                Dim pToColor As IColor = New RgbColor

                ' A Nothing LayerType gives the Floodplain ramp; the renderer call below does the
                ' same for the default "".
                If LayerType Is Nothing Then LayerType = "Floodplain"

                ApplyRasterCatalogStretchColorRampRender(pMxDoc, pMap, pRasterCatalogLayer, pFromColor, pToColor, LayerType)

                pLayer = pRasterCatalogLayer

                If bAdd2Map Then
                    pMap.AddLayer(pLayer)
                End If
                ' Visibility is set whether or not the layer was added, so a returned, unadded
                ' layer carries the drawLayer setting for when the caller adds it.
                pLayer.Visible = drawLayer
                AddRasterCatalog = pLayer
            End If
        Catch ex As Exception
            MsgBox(ex.ToString)
            AddRasterCatalog = Nothing
        End Try


    End Function

End Class
