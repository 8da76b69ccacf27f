Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Analyst3D

Imports ESRI.APWR.ApFramework         'Used for: ApConfig, ApsUser, etc.,
Imports ESRI.APWR.ApFramework.ApConfigBasic 'Used for general framework functions
Imports ESRI.APWR.ApFramework.ApConfigWork 'Used for project based framework functions
Imports TelnoVik.GeoRasNetConfig

''' 
''' <summary>
''' A class that Creates topology 
''' </summary>
''' <remarks></remarks>
''' 
<ComClass("E033DB1A-2567-46EC-9921-F716F9F55337", "169E887B-A6A2-4601-8695-BFF758A27A53", "90D35E74-FBEE-40C1-B059-FFE0E2930FD9")> _
Public Class clsMGeomStreamTopology
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand '

#Region "COM GUIDs"
    ''' <summary>
    ''' These GUIDs must match the ComClass attribute above. Changing any of them
    ''' registers the command as a new COM class.
    ''' </summary>
    Public Const ClassId As String = "E033DB1A-2567-46EC-9921-F716F9F55337"
    Public Const InterfaceId As String = "169E887B-A6A2-4601-8695-BFF758A27A53"
    Public Const EventsId As String = "90D35E74-FBEE-40C1-B059-FFE0E2930FD9"
#End Region
    '
    Private m_pApp As IApplication
    Private m_pMXDoc As IMxDocument 'we only need to store the document once
    Private m_pMap As IMap
    Private GeoRasNetConfig As GeoRasNetConfig
    Private m_pEditor As IEditor
    Private m_sHelpTopic As String
    Private m_err As String
    Private m_lErr As Integer
    Private m_ApConfig As ApConfig

#Region "Component Category Registration"
    ''' <summary>
    ''' Runs on COM registration and places the command in the ArcMap commands category.
    ''' </summary>
    <ComRegisterFunctionAttribute()> _
    Public Shared Sub Reg(ByVal regKey As String)
        '
        ' Required for ArcGIS Component Category Registrar support
        '
        MxCommands.Register(regKey)
        '
    End Sub

    <ComUnregisterFunctionAttribute()> _
    Public Shared Sub Unreg(ByVal regKey As String)
        '
        ' Required for ArcGIS Component Category Registrar support
        '
        MxCommands.Unregister(regKey)
        '
    End Sub
#End Region
#Region "Class Construction/Destruction and Initialization Handling"
    Public Sub New()
        '
        MyBase.New()
        '
        Try
            '
            m_caption = "Topology"
            m_category = "GeoRasNet" 'localizable text
            m_message = "Topology" 'localizable text
            m_toolTip = "Topology" 'localizable text
            ' The name identifies the command to ArcMap and must stay unique; the caption,
            ' message and tooltip can be translated.
            m_name = "Topology"    'unique id, non-localizable (e.g. "MyCategory_ArcMapCommand")
            '
        Catch ex As Exception
            '
            MsgBox("ApCommand construction failure: " & ex.Message, vbExclamation, "Warning")
            '
        Finally
            '
        End Try
        '
    End Sub
    '
    Public Overrides Sub OnCreate(ByVal hook As Object)
        '
        Try
            '
            If TypeOf hook Is IMxApplication Then
                ' Only an ArcMap hook is accepted. With any other host, m_pApp stays Nothing.
                m_pApp = hook
                m_pMXDoc = m_pApp.Document
                TelnoVik.GeoRasNetConfig.initConfig("TelnoVik.xml", False, "Ap", 0, "")
            End If
            '
        Catch ex As Exception
            '
            Call ApConfigBasic.ShowMsg(("ApCommand creation failure: " & ex.Message), vbExclamation, "Warning", False, -1)
            '
        Finally
            '
        End Try
        '
    End Sub
#End Region
    '

    Public Overrides Sub OnClick()
        '
        Try
            '
            TelnoVik.GeoRasNetConfig.initConfig("TelnoVik.xml", False, "Ap", 0, "")
            m_pMXDoc = m_pApp.Document
            m_pMap = m_pMXDoc.FocusMap

            ' Processing stops here when the map document has not been saved.
            If Not ApConfigWork.apProgMgr.pUtils.IsDocumentSaved(m_pApp, "Please save the ArcMap document before continuing.", m_toolTip, False) Then Exit Sub

            m_pMXDoc = m_pApp.Document
            m_pMap = m_pMXDoc.FocusMap

            m_pEditor = ApConfigWork.Editor
            If Not g_bXmlLoaded Then
                Call TelnoVik.GeoRasNetConfig.initConfig("TelnoVik.xml", False, "Ap", 0, "")
            End If

            If ApConfigWork.pApProgMgr Is Nothing Then Exit Sub

            m_sHelpTopic = ApConfigWork.pApProgMgr.GetFunctionParam(ApConfig.ConfigNodeName(""), "StreamCenterlineTopology", _
                                                                 ApConfigWork.pApProgMgr.GetResString(ApConfigWork.ApKeyConstants.apKeyHelpTopic), "", "")
            ' When the configuration has no help topic for this command, the caption is used.
            m_sHelpTopic = IIf(m_sHelpTopic = "", m_caption, m_sHelpTopic)

            'Remember because editing will close when the form has focus
            If m_pEditor.EditState = esriEditState.esriStateEditing Then
                ' Any open edit session is closed before the input form runs.
                ' GenerateFNodeTNodeWk starts a new one on the stream workspace.
                If MsgBox("Do you want to save edits?", vbYesNo, "Stream Topology") = MsgBoxResult.Yes Then
                    m_pEditor.StopEditing(True)
                Else
                    m_pEditor.StopEditing(False)
                End If
            End If

            'Create topology for stream
            GenerateFNodeTNodeWp(0, m_pApp)
            '
        Catch ex As Exception
            '
            Call ApConfigBasic.ShowMsg(("ApCommand activation failure: " & ex.Message), vbExclamation, "Warning", False, -1)
            '
        Finally
            '
        End Try
        '
    End Sub

    ''' <summary>
    ''' GenerateFNodeTNodeWk calls this on every run, so these fields always reflect the current
    ''' focus map. Errors are shown in a message box and not raised.
    ''' </summary>
    Private Sub Init(ByVal hook As Object)
        '------------------------------------------------------------------------------
        '   NAME: Init
        '   DESC: initialize generation of topology
        '  INPUT: ArcMap application object
        '------------------------------------------------------------------------------

        On Error GoTo ErrorHandler

        m_pApp = hook
        m_pMXDoc = m_pApp.Document
        m_pMap = m_pMXDoc.FocusMap

        m_pEditor = ApConfigWork.Editor
        If Not g_bXmlLoaded Then
            Call TelnoVik.GeoRasNetConfig.initConfig("TelnoVik.xml", False, "Ap", 0, "")
        End If

        If ApConfigWork.pApProgMgr Is Nothing Then Exit Sub

        m_sHelpTopic = ApConfigWork.pApProgMgr.GetFunctionParam(ApConfig.ConfigNodeName(""), "Topology", _
                                                             ApConfigWork.pApProgMgr.GetResString(ApConfigWork.ApKeyConstants.apKeyHelpTopic), "", "")
        m_sHelpTopic = IIf(m_sHelpTopic = "", m_caption, m_sHelpTopic)
        Exit Sub

ErrorHandler:
        MsgBox(Err.Number & ", " & Err.Description)
    End Sub


    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Collects the input layers through the framework form, then runs GenerateFNodeTNodeWk.
    ''' With isilent = 1 it first initializes from pApp, and only isilent = 0 shows the result
    ''' message. Returns 0 on success, 20000 on cancel, otherwise an error code with the text in
    ''' m_err.
    ''' </summary>
    Public Function GenerateFNodeTNodeWp(ByVal isilent As Integer, ByVal pApp As IApplication) As Integer
        '
        On Error GoTo ErrorHandler
        ' Silent callers do not pass through OnClick, so Init supplies the application and
        ' editor from pApp.
        If isilent = 1 Then Call Init(pApp)


        If ApConfigWork.pApProgMgr Is Nothing Then
            MsgBox("ApFramework is not loaded, load the framework and try again!")
            Exit Function
        End If

        ' m_err carries the failure text shown at the end, so it is reset for each run.
        m_err = "" 'Initialize for each run
        ' Called before the lists below, which branch on the tiled and TIN mode flags.
        Call MiscUtil.GetPreProTerrainOptions()        'Sets the terrain options

        Dim strMsg As String

        ' Displays an input form and performs subsequent processing
        Dim pAplayers As ApLayers
        Dim sInputVarList As String
        Dim sScaleVarList As String
        Dim sOffsetVarList As String
        Dim sLayerVarList As String
        Dim sFieldMapList As String
        Dim sDbCopyList As String
        Dim sDbFieldVarList As String
        Dim sWaterwayDbList As String
        Dim sTaskTitle As String
        Dim sStatsVarList As String

        'Create input variable values
        If Not g_bIsTiledPrePro Then
            'Set the input variable list for the DEM or TIN
            If g_bIsTINPrePro Then
                ' The tag names in this list are the ones fetched later with
                ' GetApLayerByTagName, so they must stay in step with GenerateFNodeTNodeWk.
                ' Each comma-separated list below holds one entry per input, in this list's
                ' order.
                sInputVarList = "Stream2d,TerrainTin"
                sScaleVarList = "1,1"
                sOffsetVarList = "0,0"
            Else
                sInputVarList = "Stream2d,TerrainDEM"
                sScaleVarList = "1,1"
                sOffsetVarList = "0,0"
            End If
        Else
            sInputVarList = "Stream2d,TerrainTiles"
            sScaleVarList = "1,1"
            sOffsetVarList = "0,0"
        End If

        'Create field map variable list
        If Not g_bIsTiledPrePro Then
            If g_bIsTINPrePro Then
                sLayerVarList = "0,4"
                sFieldMapList = "3,7"
                sDbCopyList = ""
                sDbFieldVarList = ""
                sTaskTitle = "River,TerrainTin"
                sStatsVarList = "Stream Centerline, Terrain TIN"
                sWaterwayDbList = "StreamCenterline, TerrainTin"
            Else
                sLayerVarList = "0,1"
                sFieldMapList = "3,7"
                sDbCopyList = ""
                sDbFieldVarList = ""
                sTaskTitle = "River,TerrainDEM"
                sStatsVarList = "Stream Centerline, Terrain DEM"
                sWaterwayDbList = "StreamCenterline, TerrainDEM"
            End If
        Else
            sLayerVarList = "0,0"
            sFieldMapList = "3,4"
            sDbCopyList = ""
            sDbFieldVarList = ""
            sTaskTitle = "River,TerrainTiles"
            sStatsVarList = "Stream Centerline, Terrain Tiles"
            sWaterwayDbList = "StreamCenterline, TerrainTiles"
        End If

        'Get ap layers
        Dim aLayersArray As ArrayList
        aLayersArray = MiscUtil.Layers2ArrayList(sInputVarList, sScaleVarList, sOffsetVarList, _
                                        sLayerVarList, sFieldMapList, sDbCopyList, sDbFieldVarList, _
                                        sTaskTitle, sStatsVarList, sWaterwayDbList)

        'Get params
        Dim sMsgTitle As String
        sMsgTitle = "Create River Topology"
        Dim aParamsArray As ArrayList
        Dim sElement As String = ApConfigWork.pApProgMgr.GetElementName(ApConfigWork.pApProgMgr.pMxDoc.FocusMap)
        Dim sMapDeriv As String = CStr(0)
        aParamsArray = MiscUtil.Params2ArrayList(sMsgTitle, g_sHelpFileName, m_sHelpTopic, sMapDeriv, sElement, ApConfig.ConfigNodeName(""))

        Dim colStatsVar As New Collection    'Collection used in the Statistics Variables list box

        'Create the collection based on selected source theme
        With colStatsVar
            ' The field tag names here are the ones GenerateFNodeTNodeWk fetches with
            ' GetApFieldByTagName. Renaming one here breaks that lookup.
            .Add("Stream2d, HydroID, 1, 1, 8, 0, 0, HydroID, HydroID, HydroID")
            .Add("Stream2d, FromNode, 0, 0, 5, 0, 1, FromNode, FromNode, FromNode")
            .Add("Stream2d, ToNode, 0, 0, 5, 0, 1, ToNode, ToNode, ToNode")

            ' Tile fields are only requested in tiled mode, where each node's elevation is
            ' read from the tile that holds it.
            If g_bIsTiledPrePro Then
                .Add("TerrainTiles, HydroID, 0, 1, 8, 0, 0, HydroID, HydroID, HydroID")
                .Add("TerrainTiles, TerrainType, 1, 0, 1, 0, 0, TerrainType, TerrainType, TerrainType")
                .Add("TerrainTiles, TileName, 1, 4, 32, 0, 0, TileName, TileName, TileName")
                .Add("TerrainTiles, TileDirectory, 1, 4, 200, 0, 0, TileDirectory, TileDirectory, TileDirectory")
            End If
        End With

        'Call wrapper function
        Dim apLayersDic As dCollection
        ' The returned collection holds the chosen layers under key "0" and any error under
        ' key "1".
        apLayersDic = MiscUtil.GetApLayersByWrapper(ApConfigWork.pApProgMgr, aLayersArray, aParamsArray, colStatsVar, Nothing, Nothing)
        If apLayersDic Is Nothing Then
            strMsg = "Problem with input themes.  Operation cancelled!"
            GoTo ErrorExit
        End If

        'Set form variables from wrapper function
        pAplayers = CType(apLayersDic.GetValue(CStr(0)), ApLayers)
        If pAplayers Is Nothing Then
            strMsg = "Problem with input themes.  Operation cancelled!"
            g_oAppErr = CType(apLayersDic.GetValue(CStr(1)), ApError)
            If Not g_oAppErr Is Nothing Then
                ' An error message of 20000 marks a user cancel, which ends without a message
                ' box.
                If g_oAppErr.Message <> 20000 Then
                    strMsg = g_oAppErr.ToString() & " " & strMsg
                    MsgBox(strMsg, vbOKOnly, sMsgTitle)
                End If
            End If
            Exit Function
        Else
            GenerateFNodeTNodeWp = GenerateFNodeTNodeWk(ApConfigWork.pApProgMgr, pAplayers, sMsgTitle)
            ' 20000 is the cancel code, so no summary message is shown.
            If GenerateFNodeTNodeWp = 20000 Then
                Exit Function
            Else
                If isilent = 0 Then
                    If GenerateFNodeTNodeWp = 0 Then
                        MsgBox("River topology successfully created!", vbOKOnly, sMsgTitle)
                    Else
                        MsgBox(m_err, vbOKOnly, sMsgTitle)
                    End If
                End If
            End If
            Exit Function
        End If

' ErrorExit falls through into ErrorHandler, so a checked failure is also reported there.
ErrorExit:
        Call TelnoVik.GeoRasNetConfig.ApErrorHandler(20001, "GenerateFNodeTNode", strMsg)

ErrorHandler:
        If Not g_oAppErr Is Nothing Then
            If g_oAppErr.Message <> 20000 Then
                strMsg = Err.Description
                MsgBox(strMsg, vbOKOnly, sMsgTitle)
            End If
        Else
            MsgBox(Err.Number & ", " & Err.Description, vbOKOnly, sMsgTitle)
        End If
    End Function

    ''' <summary>
    ''' Writes FromNode and ToNode on every stream feature with at least two vertices, and
    ''' rebuilds the node table with one row per distinct endpoint. Returns 0 on success. On
    ''' failure it returns iRetCode (20000 cancel, 20003 bad input) or the raised error number,
    ''' with the text in m_err.
    ''' </summary>
    Public Function GenerateFNodeTNodeWk(ByVal pApProgMgr As ApProgworkMgr, ByVal cApLayers As ApLayers, ByVal sTitle As String) As Integer
        '------------------------------------------------------------------------------
        ' NAME: GenerateFNodeTNodeWk
        ' DESC: Generate FromNode and ToNode for the stream centerline features
        '------------------------------------------------------------------------------

        'Handle errors gracefully and bubble up unhandled exceptions to this level 1
        On Error GoTo ErrorHandler

        'Initialize the topology
        Call Init(ApConfigWork.pApProgMgr.pApp)

        'Set mouse cursor
        Dim pMouseCursor As IMouseCursor
        If g_iRunDebug = DebugFlag.DebugOff Then
            pMouseCursor = New MouseCursor
        End If

        Dim iRetCode As Integer
        Dim sMsg As String

        'Make sure there are valid layers in the input collection
        If cApLayers Is Nothing Then
            iRetCode = 20003
            sMsg = "Problem with the input layers,Operation cancelled!"
            GoTo ErrorExit
        End If

        If cApLayers.Count = 0 Then
            iRetCode = 20003
            sMsg = "Problem with input layers,Operation cancelled!"
            GoTo ErrorExit
        End If

        'Declare variables to store Aplayer information
        Dim pApLayer As ApLayer
        Dim pFLayer As IFeatureLayer
        Dim pFC As IFeatureClass
        Dim pField As ApField
        Dim pField1 As ApField
        Dim pField2 As ApField    'Added for TileDir
        Dim pField3 As ApField
        Dim i As Integer
        Dim pApStreamLayer As ApLayer

        If pApProgMgr.pUtils.ProgDebugLevel > 0 Then       'DebugLevel=0, dont't bring a msg

            For Each pApLayer In cApLayers.Values
                i = i + 1 'i starts with 1 at the start
                sMsg = sMsg & "Layer" & i & "=" & pApLayer.TagName & vbCrLf
                sMsg = sMsg & pApLayer.ToString("  ") & vbCrLf
            Next pApLayer
            MsgBox(sMsg, vbOKOnly, sTitle)

        End If

        'Find Layer Type: the 2d stream centerline
        pApStreamLayer = cApLayers.GetApLayerByTagName("Stream2d") 'Get the 2d layer from the list, not from the itemdata 
        ' Only this layer's feature class receives FromNode/ToNode. Its workspace is also
        ' where the node table is looked up or created.
        pFLayer = CType(pApStreamLayer.pLayer, ESRI.ArcGIS.Carto.IFeatureLayer)
        If pFLayer.Valid = False Then
            iRetCode = 20003
            sMsg = "The 2D Stream feature layer is invalid."
            GoTo ErrorExit
        End If

        'Make feature class
        pFC = pFLayer.FeatureClass

        'IF TiledPrePro, then we need the tile layer
        Dim pApLayerTile As ApLayer
        Dim pTileFLayer As IFeatureLayer
        Dim pTileFC As IFeatureClass
        Dim pTileCursor As IFeatureCursor

        Dim iName As Integer
        Dim iDir As Integer
        Dim iTerrainType As Integer
        If g_bIsTiledPrePro Then
            pApLayerTile = cApLayers.GetApLayerByTagName("TerrainTiles")
            pTileFLayer = CType(pApLayerTile.pLayer, ESRI.ArcGIS.Carto.IFeatureLayer)
            If pTileFLayer.Valid = False Then
                sMsg = "Terrain Tile feature layer invalid."
                iRetCode = 20003
                GoTo ErrorExit
            End If

            'Get feature class
            pTileFC = pTileFLayer.FeatureClass

            'Check that the tile featureclass has features.
            If pTileFC.FeatureCount(Nothing) = 0 Then
                iRetCode = 20003
                sMsg = "No features found in terrain tile layer."
                GoTo ErrorExit
            End If

            'Create a cursor that is used in a bit
            pTileCursor = pTileFC.Search(Nothing, False)

            'Get the Tile Directory and Name indexes for use in getting tile names and the raster in the GetRaster function
            pField2 = pApLayerTile.Fields.GetApFieldByTagName("TileDirectory")
            ' These indexes refer to the tile feature class and are passed to
            ' GetRiverNodeElevation for every node.
            iDir = pTileFC.FindField(pField2.Name)
            pField1 = pApLayerTile.Fields.GetApFieldByTagName("TileName")
            iName = pTileFC.FindField(pField1.Name)
            pField3 = pApLayerTile.Fields.GetApFieldByTagName("TerrainType")
            iTerrainType = pTileFC.FindField(pField3.Name)
        End If

        'Make sure that there features in the stream featureclass
        If pFC.FeatureCount(Nothing) = 0 Then
            iRetCode = 20003
            sMsg = "No features found in stream featureclass."
            GoTo ErrorExit
        End If

        'Check that the HydroID for river features is populated
        pField = pApStreamLayer.Fields.GetApFieldByTagName("HydroID")
        Dim iHydroID As Integer
        iHydroID = pFC.FindField(pField.Name) 'Find the field with name "HydroId"
        Dim lBadFid As Integer
        ' Non-zero means failure. -99 is treated as an invalid HydroID field, and any other
        ' value as the OID of a feature with a null HydroID.
        lBadFid = MiscUtil.CheckHydroID(pFC, iHydroID)

        If lBadFid <> 0 Then
            If lBadFid = -99 Then
                iRetCode = 20003
                sMsg = "HydroID for river features are invalid."
            Else
                iRetCode = 20003
                sMsg = "HydroID for river feature OID " & lBadFid & " is null."
            End If
            GoTo ErrorExit
        End If

        'Get the terrain layer--DEM, TIN, or tiles
        Dim pApLayerTIN As ApLayer
        Dim pTin As ITinLayer
        Dim pApLayerDEMTIN As ApLayer
        Dim pRasterLayer As IRasterLayer
        Dim pRaster As IRaster
        Dim pSurface As ISurface
        Dim pRasterSurface As IRasterSurface
        Dim pRBandColl As IRasterBandCollection


        ' In tiled mode pSurface stays Nothing, and each node's elevation comes from its own
        ' tile instead.
        If Not g_bIsTiledPrePro And g_bIsTINPrePro Then
            pApLayerTIN = cApLayers.GetApLayerByTagName("TerrainTin")
            pTin = pApLayerTIN.pLayer
            pSurface = pTin.Dataset 'Cast extensions from the tin layer
        ElseIf Not g_bIsTiledPrePro And Not g_bIsTINPrePro Then
            pApLayerDEMTIN = cApLayers.GetApLayerByTagName("TerrainDEM")
            pRasterLayer = pApLayerDEMTIN.pLayer
            pRaster = pRasterLayer.Raster
            'Create the surface
            pRaster = pRasterLayer.Raster 'Cast extensions from the featurelayer
            pRasterSurface = New RasterSurface
            pRBandColl = pRaster
            ' Only the first raster band is used as the elevation surface.
            pRasterSurface.RasterBand = pRBandColl.Item(0)
            pSurface = pRasterSurface
        End If


        'Get the FNode and TNode fields in the stream layer and in the node table
        Dim pdstFld1 As ApField
        Dim pdstFld2 As ApField
        pdstFld1 = pApStreamLayer.Fields.GetApFieldByTagName("FromNode")
        pdstFld2 = pApStreamLayer.Fields.GetApFieldByTagName("ToNode")


        'Add node table to map
        Dim pDs As IDataset
        Dim pWs As IWorkspace
        Dim pNTable As ITable

        pDs = pFC
        pWs = pDs.Workspace

        ' An existing node table has all its rows deleted here, before the edit session
        ' starts, so the clearing is not undone if the run later fails. The table lives in the
        ' stream layer's workspace, which lets one edit session cover both.
        pNTable = AddTableLayer(m_pMap, pDs)

        'Check that FromNode and ToNode fields were found in the stream layer
        If pdstFld1 Is Nothing Or pdstFld2 Is Nothing Then
            iRetCode = 20003
            sMsg = "Problem with the field definition, operation cancelled!"
            GoTo ErrorExit
        End If

        'Get the field indexes
        Dim iFnode As Integer
        Dim iTnode As Integer
        Dim iNodeId As Integer
        Dim iX As Integer
        Dim iY As Integer
        Dim iZ As Integer

        iFnode = pFC.FindField(pdstFld1.Name)
        iTnode = pFC.FindField(pdstFld2.Name)

        ' These fields are found by literal names, while AddTableLayer creates them from the
        ' NodesTable configuration. The configured names must equal NodeID, X, Y and Z, or the
        ' check below cancels the run.
        iNodeId = pNTable.FindField("NodeID")
        iX = pNTable.FindField("X")
        iY = pNTable.FindField("Y")
        iZ = pNTable.FindField("Z")

        'Check the result of field location process
        If iFnode < 0 Or iTnode < 0 Or iNodeId < 0 Or iX < 0 Or iY < 0 Or iZ < 0 Then
            iRetCode = 20003
            sMsg = "Problem with the field definition,Operation cancelled!"
            GoTo ErrorExit
        End If


        'Start editing the workspace of the river theme
        m_pEditor.StartEditing(pWs)

        'Get search cursor
        Dim pEnumFeature As IFeatureCursor
        pEnumFeature = pFC.Search(Nothing, False)

        Dim pInFeature As IFeature
        pInFeature = pEnumFeature.NextFeature

        'Set the mouse cursor and status bar
        If g_iRunDebug = DebugFlag.DebugOff Then
            pMouseCursor.SetCursor(2)
        End If
        m_pApp.StatusBar.Message(0) = "Generating river topology ..."

        Dim pGeometry As IGeometry
        Dim pPointColl As IPointCollection
        Dim pStartPoint As IPoint
        Dim pEndPoint As IPoint
        Dim iCount As Integer
        Dim iFromPoint As Integer
        Dim iToPoint As Integer
        Dim iNodeCount As Integer
        Dim iPnt As Integer
        Dim pMultipoint As IMultipoint
        Dim pPointCollection As IPointCollection
        Dim pPoint As IPoint
        Dim pTopoOperator As ITopologicalOperator
        Dim pRelationalOp As IRelationalOperator
        Dim pPolygon As IPolygon

        'Collection of the nodes found so far
        pMultipoint = New Multipoint
        ' The multipoint holds one point per node in ID order. The point at index i has node
        ' ID i + 1, so IDs run 1..N without gaps.
        pPointCollection = pMultipoint

        'Setup the progress bar on the status bar
        Dim pProgTable As ITable
        Dim pApp2 As IStatusBar
        Dim pProgressBar As IStepProgressor

        pApp2 = m_pApp.StatusBar
        pProgressBar = pApp2.ProgressBar
        pProgressBar.Show()
        pProgTable = pFC
        iCount = pProgTable.RowCount(Nothing)

        If iCount > 0 Then
            pProgressBar.MaxRange = iCount
            pProgressBar.MinRange = 0
            pProgressBar.Message = "Generating river topology"
            pProgressBar.StepValue = 1
            pProgressBar.Position = 0
        End If

        pProgressBar.Message = "Generating FromNode and TNode for  " & pFC.AliasName

        ' Maps each node ID to its point. The node table loop reads the points back by node ID
        ' key.
        Dim pHydrIDDic As New dCollection
        Dim k As Integer

        'Loop thru features
        k = 1
        Dim pTrackCancel As ITrackCancel
        pTrackCancel = New CancelTracker

        ' Each feature is stored as soon as its nodes are known. A cancel or error mid-loop
        ' leaves earlier features written until the session is stopped without saving.
        Do Until pInFeature Is Nothing
            k = k + 1
            ' Cancelling takes the ErrorExit path with code 20000, which the caller treats as
            ' a quiet cancel.
            If Not pTrackCancel.Continue() Then
                iRetCode = 20000
                sMsg = "Operation cancelled by the user!"
                GoTo ErrorExit
            End If

            Dim iPartCount As Integer

            pGeometry = pInFeature.Shape
            pPointColl = pGeometry 'Cast appropriate extension from Geometry
            iPartCount = pPointColl.PointCount

            ' Features with fewer than two vertices get no nodes and keep whatever FromNode
            ' and ToNode they already had.
            If iPartCount < 2 Then GoTo nextfeature

            pStartPoint = pPointColl.Point(0)
            pEndPoint = pPointColl.Point(iPartCount - 1)

            'Now, look to see if the start point is already in the node collection
            iNodeCount = pPointCollection.PointCount
            ' The first usable feature always creates nodes 1 (start) and 2 (end) without any
            ' matching.
            If iNodeCount = 0 Then
                'This obviously cannot be the "From" point, so must be added
                pPointCollection.AddPoint(pStartPoint, Type.Missing, Type.Missing)
                iFromPoint = 1
                pHydrIDDic.Add(pStartPoint, iFromPoint)

                'Now the end point needs to be checked
                pPointCollection.AddPoint(pEndPoint, Type.Missing, Type.Missing)
                iToPoint = 2
                pHydrIDDic.Add(pEndPoint, iToPoint)
            Else
                iFromPoint = 0
                iToPoint = 0

                For iPnt = 0 To iNodeCount - 1
                    pPoint = pPointCollection.Point(iPnt)
                    pTopoOperator = pPoint
                    ' Two endpoints are the same node when one lies inside a 0.1 buffer around
                    ' the first-registered node point, in the feature class's coordinate
                    ' units. For example, with a node at (100.00, 200.00), an endpoint at
                    ' (100.05, 200.00) takes that node's ID, while one at (100.20, 200.00)
                    ' becomes a new node. Each existing node is buffered again for every
                    ' feature, so run time grows with features times nodes.
                    pPolygon = pTopoOperator.Buffer(0.1)
                    pRelationalOp = pPolygon

                    'Check if start point has already been registered as a node
                    If iFromPoint = 0 Then
                        ' When the buffers of two nodes overlap, the lowest-index node wins,
                        ' because the loop stops looking once a match is set.
                        If pRelationalOp.Contains(pStartPoint) Then iFromPoint = iPnt + 1
                    End If

                    'Check if end point has already been registered as a node
                    If iToPoint = 0 Then
                        If pRelationalOp.Contains(pEndPoint) Then iToPoint = iPnt + 1
                    End If

                    'If both points have been found then exit the for loop early
                    If iFromPoint <> 0 And iToPoint <> 0 Then Exit For 'Exit early since both nodes are found

                Next iPnt

                'If the node was not found, it must be a new confluence
                If iFromPoint = 0 Then
                    pPointCollection.AddPoint(pStartPoint, Type.Missing, Type.Missing)
                    ' The new node's ID is the count after adding it. With 5 nodes registered,
                    ' the new one becomes node 6.
                    iFromPoint = pPointCollection.PointCount
                    pHydrIDDic.Add(pStartPoint, iFromPoint)
                End If

                ' The end point is only compared with nodes that existed before this feature.
                ' A new start and a new end within 0.1 of each other therefore still become
                ' two separate nodes.
                If iToPoint = 0 Then
                    pPointCollection.AddPoint(pEndPoint, Type.Missing, Type.Missing)
                    iToPoint = pPointCollection.PointCount
                    pHydrIDDic.Add(pEndPoint, iToPoint)
                End If

            End If

            'Found both nodes, set the values for FromNode and ToNode
            pInFeature.Value(iFnode) = iFromPoint
            pInFeature.Value(iTnode) = iToPoint

            pInFeature.Store()

nextfeature:
            pInFeature = pEnumFeature.NextFeature()
            pProgressBar.Step()
            pProgressBar.Message = "Generating FromNode and ToNode " & k & ".. Hit Esc to Cancel"

        Loop

        ' The stream cursor is released before node rows are written.
        If Not pEnumFeature Is Nothing Then
            MiscUtil.ReleaseComObject(pEnumFeature)
            pEnumFeature = Nothing
        End If
        If Not pTileCursor Is Nothing Then
            MiscUtil.ReleaseComObject(pTileCursor)
            pTileCursor = Nothing
        End If

        'Now set the values for the node table
        Dim vNodeID As Object
        Dim pRow As IRow
        Dim pPntPt As IPoint
        Dim z As Double

        ' NodeID is the number assigned above, and X/Y come from the endpoint that first
        ' created the node.
        For Each vNodeID In pHydrIDDic.ReturnKeys()
            'Create row and set values
            pPntPt = pHydrIDDic.GetValue(vNodeID)
            pRow = pNTable.CreateRow
            pRow.Value(iNodeId) = CLng(vNodeID)
            pRow.Value(iX) = pPntPt.X
            pRow.Value(iY) = pPntPt.Y
            'Get Z value
            If g_bIsTiledPrePro Then
                ' GetRiverNodeElevation reports failure only through m_lErr and m_err, so
                ' m_lErr is reset before each call and checked after.
                m_lErr = 0
                z = GetRiverNodeElevation(pPntPt, iDir, iName, iTerrainType, pTileFC)
                If m_lErr <> 0 Then
                    sMsg = m_err
                    iRetCode = 20003
                    GoTo ErrorExit
                End If
            Else
                ' A point off the surface yields a void Z. A single node outside the DEM or
                ' TIN cancels the whole run.
                If pSurface.IsVoidZ(pSurface.GetElevation(pPntPt)) Then
                    iRetCode = 20003
                    sMsg = "River node lies outside the terrain!"
                    GoTo ErrorExit
                Else
                    z = pSurface.GetElevation(pPntPt)
                End If
            End If
            pRow.Value(iZ) = z

            pRow.Store()

        Next vNodeID


        'Stop editing and save edits
        m_pEditor.StopEditing(True)

        'Close progress meter
        GenerateFNodeTNodeWk = Err.Number
        pProgressBar.Hide()
        Exit Function

' ErrorExit falls through into ErrorHandler, so checked failures get the same cleanup as raised
' errors.
ErrorExit:
        Call TelnoVik.GeoRasNetConfig.ApErrorHandler(iRetCode, "GenerateFNodeTNodeWk", sMsg)

ErrorHandler:
        If Not g_oAppErr Is Nothing Then
            ' A 20000 message means the user cancelled, and m_err then keeps its previous
            ' text.
            If g_oAppErr.Message <> CStr(20000) Then
                m_err = Err.Description
            End If
            GenerateFNodeTNodeWk = iRetCode
        Else
            m_err = Err.Number & ", " & Err.Description
            GenerateFNodeTNodeWk = Err.Number
        End If
        ' Cleared so the next run does not see this run's error.
        g_oAppErr = Nothing

        'Remove the progress bar
        If Not pProgressBar Is Nothing Then
            pProgressBar.Hide() 'hides step progress on the status bar
        End If

        ' Everything written since StartEditing is discarded, including FromNode/ToNode values
        ' already stored.
        If m_pEditor.EditState = esriEditState.esriStateEditing Then
            m_pEditor.StopOperation("FNODE/TNODE")
            m_pEditor.StopEditing(False)
        End If

        'Remember to release objects even when bailing with an error
        If Not pEnumFeature Is Nothing Then
            MiscUtil.ReleaseComObject(pEnumFeature)
            pEnumFeature = Nothing
        End If
        If Not pTileCursor Is Nothing Then
            MiscUtil.ReleaseComObject(pTileCursor)
            pTileCursor = Nothing
        End If

        pField3 = Nothing
        pField2 = Nothing
        pField1 = Nothing
        pApLayerTile = Nothing
        pTileFLayer = Nothing
        pTileFC = Nothing
        pTileCursor = Nothing
        pField = Nothing
        pSurface = Nothing
        pApLayerTIN = Nothing
        pTin = Nothing
        pApLayerDEMTIN = Nothing
        pRasterLayer = Nothing
        pRasterSurface = Nothing
        pRaster = Nothing
        pRBandColl = Nothing
        pGeometry = Nothing
        pPointColl = Nothing
        pStartPoint = Nothing
        pEndPoint = Nothing
        pMultipoint = Nothing
        pPointCollection = Nothing
        pPoint = Nothing
        pTopoOperator = Nothing
        pRelationalOp = Nothing
        pPolygon = Nothing
        pdstFld1 = Nothing
        pdstFld2 = Nothing
        pDs = Nothing
        pWs = Nothing
        pNTable = Nothing
    End Function

    ''' <summary>
    ''' Returns the elevation of pPoint from the first tile whose polygon contains it. Failure
    ''' is signalled by m_lErr = -99 with the text in m_err, and the return value is then 0. The
    ''' tile raster or TIN is reopened for every node.
    ''' </summary>
    Private Function GetRiverNodeElevation(ByVal pPoint As IPoint, ByVal iDirInTT As Integer, ByVal iNameInTT As Integer, ByVal iTerrainTypeInTT As Integer, ByVal pTileFC As IFeatureClass) As Double
        'An important note to please be careful of:  terrain tiles can overlap if using TINs because the tin covers a
        ' vertical ceiling.

        'Check for error and return code from ApSub
        On Error GoTo ErrorHandler

        'Need to see what tile intersects the node.  If the node lies on a border, the first tile is returned
        Dim pInTileFeature As IFeature
        Dim pEnumFeature As IFeatureCursor
        pEnumFeature = pTileFC.Search(Nothing, False)
        Dim pTileFeature As IFeature
        pTileFeature = pEnumFeature.NextFeature

        Do Until pTileFeature Is Nothing
            ' Tiles are scanned in cursor order and the first match is used. With overlapping
            ' tiles, the order of the tile feature class decides which terrain is sampled.
            If IsWithin(pPoint, pTileFeature) Then
                pInTileFeature = pTileFeature
                Exit Do
            Else
                pTileFeature = pEnumFeature.NextFeature
            End If
        Loop

        If pInTileFeature Is Nothing Then
            m_err = "Terrain tile not found for point shown in red graphic:" & _
                    vbLf & "X = " & pPoint.X & vbLf & "Y = " & pPoint.Y
            m_lErr = -99
            GoTo ErrorHandler
        End If

        'get the raster data set
        Dim sTileDir As String
        Dim sTileName As String
        Dim iTerrainType As Integer
        ' pTileFeature is the matched tile here, because the loop exits without advancing the
        ' cursor.
        sTileDir = pTileFeature.Value(iDirInTT)
        sTileName = pTileFeature.Value(iNameInTT)
        iTerrainType = pTileFeature.Value(iTerrainTypeInTT)

        'Check if terrain is DEM/Grid or TIN
        Dim pSurface As ISurface
        Dim pTin As ITin
        Dim pRasterSurface As IRasterSurface
        Dim pRaster As IRaster
        Dim pRBandColl As IRasterBandCollection
        Dim z As Double
        Dim pGeoDataset As IGeoDataset

        ' TerrainType 0 selects a raster tile; any other value is opened as a TIN.
        If iTerrainType = 0 Then 'Grid/DEM
            pRaster = GetRaster(sTileDir, sTileName)
            If pRaster Is Nothing Then
                m_err = "Failed to open GRID at following location:" & vbLf & _
                "Directory: " & sTileDir & vbLf & "Name: " & sTileName
                m_lErr = -99
                GoTo ErrorHandler
            End If
            pRasterSurface = New RasterSurface
            pRBandColl = pRaster
            pRasterSurface.RasterBand = pRBandColl.Item(0)
            pSurface = pRasterSurface
        Else
            pTin = OpenTin(sTileDir, sTileName)
            If pTin Is Nothing Then
                m_err = "Failed to open TIN at following location:" & vbLf & _
                "Directory: " & sTileDir & vbLf & "Name: " & sTileName
                m_lErr = -99
                GoTo ErrorHandler
            End If
            pGeoDataset = pTin
            pSurface = pGeoDataset
        End If

        'Check if the node is within the terrain--with a tiled data set covering a vertical plane it most
        'likely will not be if using TINs
        If pSurface.IsVoidZ(pSurface.GetElevation(pPoint)) Then
            m_err = "Node shown in red graphic lies outside the terrain tile OID: " & pInTileFeature.OID
            ' Marks the node on the map so the location in the message can be found.
            ApConfigWork.pApUtilsGen.AddGraphicPoint(pPoint, m_pMap, 6, Nothing, 0, "pnt", False, 0, False)
            m_lErr = -99
            GoTo ErrorHandler
        Else
            z = pSurface.GetElevation(pPoint)
        End If

        GetRiverNodeElevation = z
        pGeoDataset = Nothing
        If Not pEnumFeature Is Nothing Then
            MiscUtil.ReleaseComObject(pEnumFeature)
            pEnumFeature = Nothing
        End If
        pTileFeature = Nothing
        pInTileFeature = Nothing
        pSurface = Nothing
        pRasterSurface = Nothing
        pRaster = Nothing
        pRBandColl = Nothing
        pTin = Nothing
        ' Reset so the caller sees success.
        m_lErr = 0
        Exit Function

ErrorHandler:
        m_lErr = -99
        pGeoDataset = Nothing
        If Not pEnumFeature Is Nothing Then
            MiscUtil.ReleaseComObject(pEnumFeature)
            pEnumFeature = Nothing
        End If
        pEnumFeature = Nothing
        pTileFeature = Nothing
        pInTileFeature = Nothing
        pSurface = Nothing
        pRasterSurface = Nothing
        pRaster = Nothing
        pRBandColl = Nothing
        pTin = Nothing
    End Function

    ''' <summary>
    ''' Returns Nothing when sTileDir is not a raster workspace or the dataset cannot be opened,
    ''' with the reason in m_err. The caller must check for Nothing.
    ''' </summary>
    Public Function GetRaster(ByVal sTileDir As String, ByVal sTileName As String) As IRaster
        ' Get the raster dataset
        On Error GoTo ErrorHandler
        Dim pWs As IRasterDataset
        Dim pRWorkspace As IRasterWorkspace
        Dim pWsF As IWorkspaceFactory
        pWsF = New RasterWorkspaceFactory

        If Not pWsF.IsWorkspace(sTileDir) Then
            GoTo ErrorHandler
        End If

        'Open the workspace
        pRWorkspace = CType(pWsF.OpenFromFile(sTileDir, 0), IRasterWorkspace)

        'Then get the dataset from that workspace using the file name
        If Not pRWorkspace Is Nothing Then
            pWs = pRWorkspace.OpenRasterDataset(sTileName)
            GetRaster = pWs.CreateDefaultRaster
        End If

        If GetRaster Is Nothing Then
            m_err = "Failed to open GRID at following location:" & vbLf & "Directory: " & sTileDir & vbLf & "Name: " & sTileName
        End If

        pWs = Nothing
        pRWorkspace = Nothing
        pWsF = Nothing
        Exit Function

ErrorHandler:
        pWs = Nothing
        pRWorkspace = Nothing
        pWsF = Nothing
        m_err = "Failed to open GRID at following location:" & vbLf & "Directory: " & sTileDir & vbLf & "Name: " & sTileName
    End Function

    ''' <summary>
    ''' Returns Nothing without setting m_err when sDir is not a TIN workspace or sName is not a
    ''' TIN in it. m_err is set only when a call raises an error.
    ''' </summary>
    Public Function OpenTin(ByVal sDir As String, ByVal sName As String) As ITin
        ' Opens tin dataset
        On Error GoTo ErrorHandler
        Dim pTrn As ITin
        Dim pTrnWsF As IWorkspaceFactory
        pTrnWsF = New TinWorkspaceFactory

        Dim pTrnWs As ITinWorkspace

        If pTrnWsF.IsWorkspace(sDir) Then
            pTrnWs = CType(pTrnWsF.OpenFromFile(sDir, 0), ITinWorkspace)

            If pTrnWs.IsTin(sName) Then
                pTrn = pTrnWs.OpenTin(sName)
            End If
        End If

        OpenTin = pTrn

        pTrn = Nothing
        pTrnWsF = Nothing
        pTrnWs = Nothing
        Exit Function

ErrorHandler:
        m_err = "Failed to open TIN at following location:" & vbLf & "Directory: " & sDir & vbLf & "Name: " & sName
        pTrn = Nothing
        pTrnWsF = Nothing
        pTrnWs = Nothing
    End Function

    ''' <summary>
    ''' Returns False when the check raises, after showing the error.
    ''' </summary>
    Private Function IsWithin(ByVal pPoint As IPoint, ByVal pPolyFeature As IFeature) As Boolean
        'Error trap
        On Error GoTo ErrorHandler

        Dim pRelationalOp As IRelationalOperator
        pRelationalOp = pPoint

        IsWithin = pRelationalOp.Within(pPolyFeature.Shape)
        Exit Function
ErrorHandler:
        MsgBox(Err.Number & ", " & Err.Description, vbOKOnly, "IsWithin")
    End Function

    ''' <summary>
    ''' Returns the node table from the stream workspace. If it already exists it is cleared of
    ''' all rows; otherwise it is created with NodeID, X, Y and Z. Either way it is added to the
    ''' map's standalone tables if not already there. Returns Nothing after a message box when
    ''' anything fails.
    ''' </summary>
    Private Function AddTableLayer(ByVal pMap As IMap, ByVal pDataset As IDataset) As ITable
        'Add the node table to the table of contents, if necessary
        'Return the node table and send an error message if it cannot be located or created

        Dim pApLayer As ApLayer
        Dim sTable As String
        Dim sElement As String
        Dim sFramework As String
        Dim pContentsView As IContentsView

        Dim pFeatWs As IFeatureWorkspace
        Dim pWs As IWorkspace

        Dim pStTable As IStandaloneTable
        Dim pStTableColl As IStandaloneTableCollection
        Dim pNewTable As ITable
        Dim sTableName As String

        Dim pApUtilsGen As ApUtilsGen

        Try
            pApUtilsGen = New ApUtilsGen

            'Get Aplayer
            sFramework = ApConfig.ConfigNodeName("")
            sElement = ApConfigWork.pApProgMgr.GetElementName(m_pMXDoc.FocusMap)
            sTable = "//FrameworkConfig/" & ApConfig.ConfigNodeName("") & "/TemplateView/ApLayers/ApLayer"
            ' The table name and field names come from the NodesTable layer in the framework
            ' configuration.
            pApLayer = ApConfigWork.pApProgMgr.GetApLayerByTagName("NodesTable", "TagName", sTable)

            'Get content view, draw order
            pContentsView = m_pMXDoc.CurrentContentsView
            pFeatWs = pDataset.Workspace
            pWs = pFeatWs

            'Set table name
            sTableName = pApLayer.Name

            pStTableColl = CType(pMap, IStandaloneTableCollection)


            'Check for existing table
            pNewTable = pApUtilsGen.GetpTableInWorkspace(pWs, sTableName)

            'When table is there, set the output and return
            If pNewTable IsNot Nothing Then
                ' Every run rebuilds the node table, so node IDs from earlier runs are not
                ' kept.
                pNewTable.DeleteSearchedRows(Nothing) 'Remove all rows (start up table)
                AddTableLayer = pNewTable

                'Add to toc if not yet part of toc
                If Not IsTableInTOC(m_pMap, sTableName) Then
                    pStTable = New StandaloneTable
                    pStTable.Table = pNewTable
                    pStTableColl.AddStandaloneTable(pStTable)
                    pContentsView.Refresh(pStTableColl)
                End If

            Else
                'Create new table
                pNewTable = pApUtilsGen.CreatepTable(pFeatWs, pApLayer.Name, Nothing)
                Dim pField As ApField

                'Add fields
                pField = pApLayer.Fields.GetApFieldByTagName("NodeID")
                ' NodeID is an integer field holding the IDs 1..N assigned in
                ' GenerateFNodeTNodeWk.
                dbUtil.AddField2Table(pNewTable, pField.Name, True, esriFieldType.esriFieldTypeInteger,
                               pField.FieldWidth, 0, 1)

                pField = pApLayer.Fields.GetApFieldByTagName("X")
                ' X, Y and Z are single-precision, about seven significant digits. An X of
                ' 512345.67 is kept as roughly 512345.7.
                dbUtil.AddField2Table(pNewTable, pField.Name, True, esriFieldType.esriFieldTypeSingle,
                               pField.FieldWidth, pField.Decimals, 1)

                pField = pApLayer.Fields.GetApFieldByTagName("Y")
                dbUtil.AddField2Table(pNewTable, pField.Name, True, esriFieldType.esriFieldTypeSingle,
                               pField.FieldWidth, pField.Decimals, 1)

                pField = pApLayer.Fields.GetApFieldByTagName("Z")
                dbUtil.AddField2Table(pNewTable, pField.Name, True, esriFieldType.esriFieldTypeSingle,
                               pField.FieldWidth, pField.Decimals, 1)

                'Add new table to toc
                pStTable = New StandaloneTable
                pStTable.Table = pNewTable
                pStTableColl.AddStandaloneTable(pStTable)

                'Refresh the toc
                pContentsView.Refresh(pStTableColl)

                'return
                AddTableLayer = pNewTable
            End If

        Catch ex As Exception
            MsgBox("Failed to add Node table!" & vbLf & ex.ToString)
        End Try
    End Function

    ''' <summary>
    ''' Returns False for a missing map, an empty name, no match or any error.
    ''' </summary>
    Private Function IsTableInTOC(ByVal pMap As IMap, ByVal sTableName As String) As Boolean
        On Error GoTo ErrorHandler

        Dim pStTable As IStandaloneTable
        Dim pStTableColl As IStandaloneTableCollection
        Dim i As Integer

        'Return immediately if pass an empty variable
        If pMap Is Nothing Then Exit Function
        If sTableName = "" Then Exit Function

        'Loop to search for table in toc
        pStTableColl = CType(pMap, IStandaloneTableCollection)
        For i = 0 To pStTableColl.StandaloneTableCount - 1
            pStTable = pStTableColl.StandaloneTable(i)
            If pStTable.Name = sTableName Then
                IsTableInTOC = True
                Exit Function
            End If
        Next

        Exit Function
ErrorHandler:
        IsTableInTOC = False
    End Function


    ''' <summary>
    ''' Stops at the first feature whose HydroID converts to an empty string.
    ''' </summary>
    Private Function CheckHydroID(ByVal pFC As IFeatureClass, ByVal iFieldIndex As Integer) As Integer
        '  Returns 0 if all river segments contain an approriate HydroID
        '  Returns -99 if a field error
        '  Other wise returns the first OID with missing river information
        On Error GoTo ErrorHandler

        Dim pEnum As IFeatureCursor
        Dim pInFeature As IFeature

        pEnum = pFC.Search(Nothing, False)
        CheckHydroID = 0
        pInFeature = pEnum.NextFeature

        Do Until pInFeature Is Nothing

            If CStr(pInFeature.Value(iFieldIndex)) = "" Then
                CheckHydroID = pInFeature.OID
                Exit Do
            End If
            pInFeature = pEnum.NextFeature

        Loop

        If Not pEnum Is Nothing Then
            MiscUtil.ReleaseComObject(pEnum)
            pEnum = Nothing
        End If


        Exit Function
ErrorHandler:
        If Not pEnum Is Nothing Then
            MiscUtil.ReleaseComObject(pEnum)
            pEnum = Nothing
        End If

        CheckHydroID = -99
    End Function
End Class
