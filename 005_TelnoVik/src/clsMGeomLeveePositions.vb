' Implements an ArcMap command that, for each 3D levee polyline, finds the cross-section cut lines
' it crosses and writes one row per crossing into the LeveePositions table. Each row holds both
' HydroIDs, the crossing's position along the cut line as a fraction of its length, the terrain
' elevation there, and the levee crest elevation interpolated from the levee's own vertex Z
' values. OnClick checks that the map document is saved, closes any open edit session and calls
' LeveePositionsWp. LeveePositionsWp resolves the input layers and fields through the framework,
' then hands them to LeveePositionsWk (one TIN or DEM surface) or LeveePositionsWk4TerrainTiles
' (one surface per terrain tile). The workers share m_pApp and m_pEditor, which Init refreshes,
' and pass failure text back through m_err. All rows are written inside an edit session on the
' levee workspace that is saved on success and discarded on error.
Imports System.IO
Imports System.Runtime.InteropServices

Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry

Imports ESRI.APWR.ApFramework
Imports ESRI.APWR.ApUniqueIDMgr

Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Output
Imports ESRI.ArcGIS.DataSourcesGDB

Imports ESRI.ArcGIS.Analyst3D
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Editor
Imports System.Runtime.InteropServices.Marshal
Imports ESRI.APWR.GISXDE

''' <summary>
''' The three GUIDs here are the COM class, interface and events identifiers, and they are repeated
''' as constants below; changing one without the other breaks registration lookups.
''' </summary>
<ComClass("ADE5BD98-0DB4-4F45-BBAC-DEC0B76DA794", "1E896CE4-F279-4623-BBDA-262F91F7D540", _
"91B97E35-52DC-4274-AD67-7D2649FE34BE")> _
Public Class clsMGeomLeveePositions
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand
#Region "COMRegistration"
    ''' <summary>
    ''' These identifiers must match the ComClass attribute above. The command is
    ''' registered under them.
    ''' </summary>
    Public Const ClassId As String = "ADE5BD98-0DB4-4F45-BBAC-DEC0B76DA794"
    Public Const InterfaceId As String = "1E896CE4-F279-4623-BBDA-262F91F7D540"
    Public Const EventsId As String = "91B97E35-52DC-4274-AD67-7D2649FE34BE"

    ''' <summary>
    ''' Required method for ArcGIS Component Category registration -
    ''' Do not modify the contents of this method with the code editor.
    ''' </summary>
    <ComRegisterFunction()> _
    Public Shared Sub Reg(ByVal regKey As String)
        ' Adds the class to ArcMap's commands component category so the command can be found and
        ' placed on a toolbar after COM registration.
        MxCommands.Register(regKey)
    End Sub

    ''' <summary>
    ''' Required method for ArcGIS Component Category unregistration -
    ''' Do not modify the contents of this method with the code editor.
    ''' </summary>
    <ComUnregisterFunction()> _
    Public Shared Sub Unreg(ByVal regKey As String)
        ' Removes the category entry written by Reg, so unregistering the assembly also takes the
        ' command out of ArcMap's command list.
        MxCommands.Unregister(regKey)
    End Sub


#End Region

    ''' <summary>
    ''' Application hook captured in OnCreate and reset by Init; the workers read the status bar and
    ''' progress bar through it.
    ''' </summary>
    Private m_pApp As IApplication
    Private m_pMXDoc As IMxDocument
    Private m_pMap As IMap
    ''' <summary>
    ''' Shared configuration holder; its g_bIsTiledPrePro and g_bIsTINPrePro flags choose which
    ''' terrain layer is requested and which worker runs, and g_oAppErr carries the framework error
    ''' used to decide whether a message is shown.
    ''' </summary>
    Private GeoRasNetConfig As GeoRasNetConfig
    ''' <summary>
    ''' Editor used both to close a user's open session in OnClick and to open and close the
    ''' worker's own edit session around the row inserts.
    ''' </summary>
    Private m_pEditor As IEditor

    ''' <summary>
    ''' Help topic passed to the parameter dialog; filled in OnClick from the framework's function
    ''' parameters, with the caption as fallback.
    ''' </summary>
    Private m_sHelpTopic As String
    ''' <summary>
    ''' Failure text set by the workers' error handlers (and by the tile-coverage check);
    ''' LeveePositionsWp shows it when the worker returns a code other than 0 or 20000.
    ''' </summary>
    Private m_err As String
    Private m_lErr As Integer
    Private m_ApConfig As ApConfig

    ''' <summary>
    ''' Fills the BaseCommand display fields read by ArcMap when it builds the command's button,
    ''' tooltip and help link; a failure here only shows a warning, so the command still gets
    ''' created.
    ''' </summary>
    Public Sub New()
        Try
            MyBase.m_caption = "Positions"
            MyBase.m_category = "GeoRasNet"
            MyBase.m_message = "Positions"
            MyBase.m_toolTip = "Positions"
            MyBase.m_name = "Positions"
            MyBase.m_helpID = 26
            MyBase.m_helpFile = GeoRasNetConfig.g_sHelpFileName
        Catch ex As Exception
            MsgBox("ApCommand construction failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning")
        Finally

        End Try
    End Sub

    ''' <summary>
    ''' Keeps the hook only when it is an ArcMap application, so in any other host m_pApp stays
    ''' Nothing and later calls through it fail inside their Try blocks.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try
            If TypeOf hook Is IMxApplication Then
                m_pApp = CType(hook, IApplication)
                m_pMXDoc = CType(m_pApp.Document(), IMxDocument)
                ' Loads the XML configuration once the hook is known, so the configuration flags
                ' are set before the first click.
                GeoRasNetConfig.initConfig("GARNEMEX-GeoRAS.xml", _
                                                        False, "Ap", COPSWrapper.GISConfig.ConfigType.Workspace, _
                                                        String.Empty)
            End If
        Catch ex As Exception
            ApConfigBasic.ShowMsg("ApCommand creation failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning")
        Finally

        End Try
    End Sub
    ''' <summary>
    ''' Entry point for a user click: reloads configuration, insists on a saved document, ends any
    ''' open edit session, then runs the wrapper in non-silent mode (isilent = 0) so result messages
    ''' are shown.
    ''' </summary>
    Public Overrides Sub OnClick()

        Try
            GeoRasNetConfig.initConfig("GARNEMEX-GeoRAS.xml", _
                                                                    False, "Ap", COPSWrapper.GISConfig.ConfigType.Workspace, _
                                                                    String.Empty)

            ' The document and focus map are re-read on each click because the user may have
            ' opened another document or switched the focus map since OnCreate.
            m_pMXDoc = CType(m_pApp.Document(), IMxDocument)
            m_pMap = m_pMXDoc.FocusMap

            ' Returns False when the document has not been saved, after prompting with the given
            ' message; the run is then skipped entirely.
            Dim IsDocSaved = ApConfigWork.apProgMgr.pUtils.IsDocumentSaved(m_pApp, _
                                        "Please save the ArcMap document before continuing.", _
                                        m_toolTip, False)


            ' Jumps past the Try block to the Done label, so nothing else in OnClick runs when the
            ' document is unsaved.
            If IsDocSaved = False Then GoTo Done

            m_pEditor = ApConfigWork.Editor

            ' Guards against the earlier initConfig calls not having loaded the XML; the flag is
            ' checked before any configuration values are read.
            If GeoRasNetConfig.g_bXmlLoaded = False Then
                GeoRasNetConfig.initConfig("GARNEMEX-GeoRAS.xml", _
                                                        False, "Ap", COPSWrapper.GISConfig.ConfigType.Workspace, _
                                                        String.Empty)
            End If


            ' Without the framework's program manager none of the layer or parameter lookups can
            ' run, so the click silently ends here.
            If ApConfigWork.pApProgMgr Is Nothing Then Exit Sub
            m_sHelpTopic = ApConfigWork.pApProgMgr.GetFunctionParam( _
                                                        ApConfig.ConfigNodeName(String.Empty), _
                                                        "LeveesPositions", _
                                                        ApConfigWork.pApProgMgr.GetResString(APResourceIDs.ApHelpTopicDisplayedInParameterDialog), _
                                                        String.Empty, String.Empty)
            ' An empty help topic falls back to the command caption, for example "Positions".
            m_sHelpTopic = IIf(m_sHelpTopic = String.Empty, m_caption, m_sHelpTopic)

            ' The worker opens its own edit session with StartEditing on the levee workspace,
            ' which cannot begin while another session is active, so any current session is closed
            ' first, saving or discarding by the user's choice.
            If m_pEditor.EditState = esriEditState.esriStateEditing Then

                If MsgBox("Do you want to save edits?", MsgBoxStyle.YesNo, "Levee Positions") = MsgBoxResult.Yes Then
                    m_pEditor.StopEditing(True)
                Else
                    m_pEditor.StopEditing(False)
                End If
            End If

            ' isilent = 0 means the wrapper shows success or failure messages; the returned code
            ' is not used further here.
            Dim iRetCode As Integer = LeveePositionsWp(0, m_pApp)
        Catch ex As Exception
            ApConfigBasic.ShowMsg("ApCommand activation failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning")
        Finally

        End Try

Done:

    End Sub
    ''' <summary>
    ''' Checks the 3D Analyst extension: when it is found but not enabled, it tries to switch it on,
    ''' and clears m_enabled again if the extension then reports itself unavailable.
    ''' </summary>
    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            Dim pExtensionMgr As ESRI.ArcGIS.esriSystem.IExtensionConfig
            Dim pExtensionManager As ESRI.ArcGIS.esriSystem.IExtensionManager

            m_enabled = False
            ' The local is always Nothing at this point, so the lookup by name runs on every read
            ' of the property.
            If pExtensionMgr Is Nothing Then _
                pExtensionMgr = m_pApp.FindExtensionByName("3D Analyst")
            If Not pExtensionMgr Is Nothing Then
                Select Case pExtensionMgr.State
                    Case ESRI.ArcGIS.esriSystem.esriExtensionState.esriESEnabled
                        m_enabled = True
                    Case Else
                        pExtensionMgr.State = esriExtensionState.esriESEnabled
                        m_enabled = True
                End Select
                If pExtensionMgr.State = esriExtensionState.esriESUnavailable Then
                    m_enabled = False
                End If
            End If

            Return True
        End Get
    End Property
    ''' <summary>
    ''' Re-establishes the application, document, focus map and editor from a hook, and loads the
    ''' XML configuration if it is not loaded yet. Used by silent runs and by both workers, which
    ''' call it with the framework's application; errors are only shown in a message box and do not
    ''' propagate.
    ''' </summary>
    Private Sub Init(ByVal hook As Object)
        On Error GoTo ErrorHandler
        m_pApp = CType(hook, IApplication)
        m_pMXDoc = CType(m_pApp.Document(), IMxDocument)
        m_pMap = m_pMXDoc.FocusMap

        m_pEditor = ApConfigWork.Editor

        If GeoRasNetConfig.g_bXmlLoaded = False Then
            GeoRasNetConfig.initConfig("GARNEMEX-GeoRAS.xml", _
                                                    False, "Ap", COPSWrapper.GISConfig.ConfigType.Workspace, _
                                                    String.Empty)
        End If
        Exit Sub
ErrorHandler:
        MsgBox(Err.Number & ", " & Err.Description)
    End Sub
    ''' <summary>
    ''' Gathers inputs and dispatches the work. It builds the layer list for the active terrain
    ''' mode, asks the framework to resolve layers and fields (possibly through a dialog), then
    ''' calls the matching worker. The return value is the worker's code: 0 on success, 20000 for a
    ''' user cancel or suppressed error, anything else is a failure whose text is in m_err.
    ''' </summary>
    Function LeveePositionsWp(ByVal isilent As Integer, ByVal pApp As ESRI.ArcGIS.Framework.IApplication) As Integer
        ''High level sub/function
        ''All input theme gathering should be collected over here.
        ''Once the inputs are collected, appropriate values should be passed to the
        ''lower level function for doing the work

        On Error GoTo ErrorHandler
        Dim sResult As String
        Dim cApLayers As ApLayers
        Dim sFields As String
        Dim sHelpTopic As String
        Dim iCtr As Integer
        Dim Layers As System.Collections.ArrayList
        Dim alParams As System.Collections.ArrayList
        Dim sdefvalues As String
        Dim sTitle As String
        Dim lRet As Integer
        Dim sRequest As String
        Dim cParamValues As Collection


        ' A silent caller (isilent = 1) has not gone through OnClick, so the class fields must be
        ' set up from the passed application first.
        If isilent = 1 Then
            Init(pApp)
        End If


        If ApConfigWork.pApProgMgr Is Nothing Then
            MsgBox("ApFramework is not loaded, load the framework and try again!")
            Exit Function
        End If

        ' Reads the terrain preprocessing options that set the tiled and TIN flags tested just
        ' below, so it must run before the layer lists are chosen.
        Call MiscUtil.GetPreProTerrainOptions()

        Dim sLayersList As String
        Dim sDispOrderValues As String
        Dim sSaveInDocValues As String
        Dim sSymbologyValues As String
        Dim sLayersDispNameList As String
        Dim sEventNameList As String
        Dim sSaveSymbolsInDocValues As String
        Dim sNewLayerValues As String
        Dim sLayersTagList As String
        Dim sLayersNameList As String

        'Information for the layer to be loaded
        If GeoRasNetConfig.g_bIsTiledPrePro = False Then
            If GeoRasNetConfig.g_bIsTINPrePro = True Then
                ' Each comma list below has four entries, one per layer, in the same order as this
                ' list; Layers2ArrayList pairs them by position, so a layer added here needs a
                ' matching entry in every other list.
                sLayersList = "Levees3D,XSCutLines,TerrainTin,LeveePositions"
                sDispOrderValues = "1,1,1,0"

                sSymbologyValues = "0,0,0,8"
            Else
                sLayersList = "Levees3D,XSCutLines,TerrainDEM,LeveePositions"
                sDispOrderValues = "1,1,1,0"

                sSymbologyValues = "0,0,0,8"
            End If
        Else
            sLayersList = "Levees3D,XSCutLines,TerrainTiles,LeveePositions"
            sDispOrderValues = "1,1,1,0"

            sSymbologyValues = "0,0,0,8"
        End If

        ' Second set of per-layer settings for the same three terrain modes; only the terrain
        ' entry (third position) changes between modes, plus its tag and display name.
        If GeoRasNetConfig.g_bIsTiledPrePro = False Then
            If GeoRasNetConfig.g_bIsTINPrePro = True Then
                sSaveInDocValues = "0,0,4,10"
                sSaveSymbolsInDocValues = "3,3,7,0"
                sEventNameList = String.Empty

                sNewLayerValues = "False,False,False,True"
                sLayersTagList = "Levees3D,XSCutLines,TerrainTin,LeveePositions"

                sLayersDispNameList = "Levee Profiles,XS Cut Lines,Terrain TIN,Levee Positions"
                sLayersNameList = "Levees3D,XSCutLines,TerrainTin,LeveePositions"
            Else
                sSaveInDocValues = "0,0,1,10"
                sSaveSymbolsInDocValues = "3,3,7,0"
                sEventNameList = String.Empty

                sNewLayerValues = "False,False,False,True"
                sLayersTagList = "Levees3D,XSCutLines,TerrainDEM,LeveePositions"

                sLayersDispNameList = "Levee Profiles,XS Cut Lines,Terrain DEM,Levee Positions"
                sLayersNameList = "Levees3D,XSCutLines,TerrainDEM,LeveePositions"
            End If
        Else
            sSaveInDocValues = "0,0,0,10"
            sSaveSymbolsInDocValues = "3,3,4,0"
            sEventNameList = String.Empty

            sNewLayerValues = "False,False,False,True"
            sLayersTagList = "Levees3D,XSCutLines,TerrainTiles,LeveePositions"

            sLayersDispNameList = "Levee Profiles,XS Cut Lines,Terrain Tiles,Levee Positions"
            sLayersNameList = "Levees3D,XSCutLines,TerrainTiles,LeveePositions"
        End If


        ' Combines the ten parallel lists into one layer description per layer for the framework's
        ' layer resolver.
        Layers = MiscUtil.Layers2ArrayList(sLayersList, sDispOrderValues, sSymbologyValues, sSaveInDocValues, sSaveSymbolsInDocValues, sEventNameList, sNewLayerValues, sLayersTagList, sLayersDispNameList, sLayersNameList)

        sTitle = "Levee Positions"

        ' The name of the focus map element is passed as the function name, so the framework's
        ' stored parameter choices are kept per map.
        Dim sFuncName As String = ApConfigWork.pApProgMgr.GetElementName(ApConfigWork.pApProgMgr.pMxDoc.FocusMap)

        ' Assigning 0 to the String variable stores "0" as the default value passed to the
        ' parameter dialog.
        sdefvalues = 0
        alParams = MiscUtil.Params2ArrayList(sTitle, GeoRasNetConfig.g_sHelpFileName, _
                                    m_sHelpTopic, sdefvalues, sFuncName, ApConfig.ConfigNodeName(String.Empty))
        ' Each entry begins with a layer tag and a field tag; the workers later find fields by
        ' these tags through GetApFieldByTagName, so a tag missing here makes that lookup fail at
        ' run time.
        cParamValues = New Collection
        With cParamValues
            ' The tile fields are requested only in tiled mode, because only
            ' LeveePositionsWk4TerrainTiles reads the tile directory, name and terrain type.
            If GeoRasNetConfig.g_bIsTiledPrePro = True Then
                .Add("TerrainTiles, HydroID, 0, 1, 8, 0, 0, HydroID, HydroID, HydroID")
                .Add("TerrainTiles, TerrainType, 1, 0, 1, 0, 0, TerrainType, TerrainType, TerrainType")
                .Add("TerrainTiles, TileName, 1, 4, 32, 0, 0, TileName, TileName, TileName")
                .Add("TerrainTiles, TileDirectory, 1, 4, 200, 0, 0, TileDirectory, TileDirectory, TileDirectory")
            End If

            ' Output fields of the LeveePositions table that each created row fills: both
            ' HydroIDs, the fraction along the cut line, the ground elevation and the levee
            ' elevation.
            .Add("LeveePositions, Lev2DID, 0, 1, 8, 0, 0, Lev2DID, Lev2DID, Lev2DID")
            .Add("LeveePositions, XS2DID, 0, 1, 8, 0, 0, XS2DID, XS2DID, XS2DID")
            .Add("LeveePositions, Fraction, 0, 2, 8, 5, 0, Fraction, Fraction, Fraction")
            .Add("LeveePositions, GrndElev, 0, 2, 8, 3, 0, GrndElev, GrndElev, GrndElev")
            .Add("LeveePositions, Elevation, 0, 2, 8, 3, 0, Elevation, Elevation, Elevation")

            ' HydroID is the identifier copied from each levee and cut line into the output row.
            .Add("Levees3D, HydroID, 1, 1, 8, 0, 0, HydroID, HydroID, HydroID")
            .Add("XSCutLines, HydroID, 1, 1, 8, 0, 0, HydroID, HydroID, HydroID")
        End With

        Dim dcApLayers As dCollection
        ' Resolves the described layers and fields against the map. The returned collection holds
        ' the resolved ApLayers in slot 0 and, when resolution fails, an error object in slot 1.
        dcApLayers = MiscUtil.GetApLayersByWrapper(ApConfigWork.pApProgMgr, _
                                         Layers, _
                                         alParams, _
                                         cParamValues, _
                                         Nothing, _
                                         Nothing)

        ' A Nothing result and an empty slot 0 both end with the same cancel text; the second case
        ' also picks up the framework's error so it can be shown.
        If dcApLayers Is Nothing Then
            sResult = "Problem with input themes.  Operation cancelled!"
        Else

            cApLayers = dcApLayers.GetValue(0)

            If cApLayers Is Nothing Then
                sResult = "Problem with input themes.  Operation cancelled!"
                GeoRasNetConfig.g_oAppErr = dcApLayers.GetValue(1)
                If Not GeoRasNetConfig.g_oAppErr Is Nothing Then
                    ' Message "20000" marks a cancel or an error already reported, so no further
                    ' message box is shown for it.
                    If GeoRasNetConfig.g_oAppErr.Message <> CStr(20000) Then
                        MsgBox(GeoRasNetConfig.g_oAppErr.ToString() & " " & sResult, , sTitle)
                    End If
                End If
            Else
                ' Non-tiled runs use a single surface for the whole job; tiled runs open one
                ' surface per tile and only process levees inside that tile.
                If GeoRasNetConfig.g_bIsTiledPrePro = False Then

                    lRet = LeveePositionsWk(ApConfigWork.pApProgMgr, _
                                                cApLayers, _
                                                sTitle)

                Else
                    lRet = LeveePositionsWk4TerrainTiles(ApConfigWork.pApProgMgr, _
                                               cApLayers, _
                                               sTitle)
                End If
                ' Code 20000 suppresses all messages; otherwise 0 shows the success box and any
                ' other value shows the worker's m_err text.
                If lRet <> 20000 Then
                    If isilent = 0 Then
                        If lRet = 0 Then
                            MsgBox("Levee positions calculated successfully!", MsgBoxStyle.OkOnly, sTitle)
                        Else
                            MsgBox(m_err, MsgBoxStyle.OkOnly, sTitle)
                        End If
                    End If

                End If
            End If
            ' Normal exit: returns the worker's code without reaching the error handler below.
            LeveePositionsWp = lRet
            Exit Function
        End If

        ' Reached only when the layers could not be resolved; the error is logged through the
        ' configuration's handler and execution then falls into ErrorHandler.
        Call GeoRasNetConfig.ApErrorHandler(20001, "LeveePositions", sResult)

ErrorHandler:
        ' If no worker ran, lRet is still 0 here.
        LeveePositionsWp = lRet
        If Not GeoRasNetConfig.g_oAppErr Is Nothing Then
            'Manual error - do not display error message
            If GeoRasNetConfig.g_oAppErr.Message <> CStr(20000) Then
                sResult = Err.Description
                MsgBox(sResult, , sTitle)
            End If
        Else
            ' Without a framework error object, the runtime error number and description are shown
            ' directly.
            MsgBox(CStr(Err.Number) & ", " & Err.Description, , sTitle)
        End If

    End Function
    ''' <summary>
    ''' Computes levee positions against a single TIN or DEM surface. It validates the layers, opens
    ''' an edit session on the levee workspace, walks the selected levees (or all levees when none
    ''' are selected), and for every cut line each levee intersects writes one LeveePositions row.
    ''' It returns Err.Number, which is 0 on success.
    ''' </summary>
    Function LeveePositionsWk(ByVal pApProgMgr As ApProgworkMgr, ByVal cApLayers As ApLayers, ByVal sTitle As String) As Integer
        On Error GoTo ErrorHandler
        Dim k As Integer
        Dim i As Integer
        Dim sResult As String
        Dim pCursor As IFeatureCursor = Nothing
        Dim pCurs As IFeatureCursor = Nothing
        Dim pMouseCursor As IMouseCursor
        Dim pStepPro As IStepProgressor
        Dim m_dElevation As Double
        Dim vArray As Object
        Dim pTrackCancel As ITrackCancel
        Dim pStatusBar As IStatusBar
        Dim dDEM As Double
        Dim dLength As Double
        Dim pPoint As ESRI.ArcGIS.Geometry.IPoint
        Dim pProximityPoint As IPoint
        Dim dDL As Double
        Dim dOffset As Double
        Dim pCurve As ICurve
        Dim bRightSide As Boolean
        Dim idx As Integer

        ' Refreshes m_pApp and m_pEditor from the framework's application, since this worker can
        ' be reached without OnClick having set them.
        Init(ApConfigWork.pApProgMgr.pApp)

        If GeoRasNetConfig.g_iRunDebug = DebugFlag.DebugOff Then pMouseCursor = New MouseCursorClass
        ' Any validation failure sets sResult and jumps to ManualError, which logs it and then
        ' runs the shared cleanup in ErrorHandler.
        If cApLayers Is Nothing Then
            k = 20003
            sResult = "Problem with the input layers,Operation cancelled!"
            GoTo ManualError
        Else
            If cApLayers.Count = 0 Then
                k = 20003
                sResult = "Problem with input layers,Operation cancelled!"
                GoTo ManualError
            End If
        End If

        If GeoRasNetConfig.g_iRunDebug = DebugFlag.DebugOff Then pMouseCursor.SetCursor(2)
        ' The message is set before the surface and edit session are opened, so the user sees
        ' progress while the layers are checked.
        m_pApp.StatusBar.Message(0) = "Calculating Levee positions..."


        Dim pApLayer As ApLayer
        Dim pFeaLayerLev3D As IFeatureLayer
        Dim pLev3DFeaCls As IFeatureClass
        Dim pLev3DTable As ITable
        Dim iLev3DHydroIDField As Integer


        pApLayer = cApLayers.GetApLayerByTagName("Levees3D")
        pFeaLayerLev3D = pApLayer.pLayer
        ' Valid is False when the layer's data source cannot be reached, so the class is not read
        ' from a broken layer.
        If Not pFeaLayerLev3D.Valid Then
            k = 20003
            sResult = "Levee 3D layer is invalid."
            GoTo ManualError
        Else
            pLev3DFeaCls = pFeaLayerLev3D.FeatureClass
            pLev3DTable = pLev3DFeaCls
            ' FeatureCount with Nothing counts every feature in the class, ignoring any selection.
            If pLev3DFeaCls.FeatureCount(Nothing) = 0 Then
                k = 20003
                sResult = "No features found in levee 3D layer."
                GoTo ManualError
            End If
        End If

        Dim pFeaLayerXSCutLines As IFeatureLayer
        Dim pXSFeaCls As IFeatureClass
        Dim pXSTable As ITable
        Dim iXSHydroIDField As Integer
        Dim pApLayerXS As ApLayer

        pApLayerXS = cApLayers.GetApLayerByTagName("XSCutLines")
        pFeaLayerXSCutLines = pApLayerXS.pLayer
        If Not pFeaLayerXSCutLines.Valid Then
            k = 20003
            sResult = "Cross-section layer is invalid."
            GoTo ManualError
        Else
            pXSFeaCls = pFeaLayerXSCutLines.FeatureClass
            pXSTable = pXSFeaCls
            If pXSFeaCls.FeatureCount(Nothing) = 0 Then
                k = 20003
                sResult = "No features found in cross-section 2D layer."
                GoTo ManualError
            End If
        End If

        Dim pApLayerLevPos As ApLayer
        Dim pParamTable As ITable
        pApLayerLevPos = cApLayers.GetApLayerByTagName("LeveePositions")
        ' The output is taken as a table (pTable), not a feature layer, because only attribute
        ' rows are created in it.
        pParamTable = pApLayerLevPos.pTable

        Dim iLev2DIDField As Integer
        Dim iXS2DIDField As Integer
        Dim iFractionField As Integer
        Dim iGrndElevField As Integer
        Dim iElevationField As Integer

        '----------GET DEM Surface
        Dim pDemSurface As ISurface
        ' TIN mode uses the TIN dataset directly as the surface; DEM mode wraps the first raster
        ' band in a RasterSurface so both give the same ISurface calls for elevation lookup and
        ' void tests.
        If GeoRasNetConfig.g_bIsTINPrePro = True Then
            Dim pApLayerTin As ApLayer
            Dim pTINLayer As ITinLayer
            pApLayerTin = cApLayers.GetApLayerByTagName("TerrainTin")
            pTINLayer = pApLayerTin.pLayer
            pDemSurface = pTINLayer.Dataset
        Else
            Dim pApLayerDEM As ApLayer
            Dim pDEMLayer As IRasterLayer
            Dim pRaster As IRaster
            pApLayerDEM = cApLayers.GetApLayerByTagName("TerrainDEM")
            pDEMLayer = pApLayerDEM.pLayer
            pRaster = pDEMLayer.Raster
            Dim pRasterSurface As IRasterSurface
            pRaster = pDEMLayer.Raster
            pRasterSurface = New RasterSurface
            ' Only band 0 is used, so a multiband raster contributes its first band as the
            ' elevation.
            pRasterSurface.RasterBand = CType(pRaster, _
                                            IRasterBandCollection).Item(0)
            pDemSurface = CType(pRasterSurface, ISurface)

        End If

        ' Field indexes are looked up once, through the tags resolved by the framework, so the
        ' loops below can read and write by index; FindField returns -1 for a name not present in
        ' the class.
        iLev3DHydroIDField = pLev3DFeaCls.FindField(pApLayer.Fields.GetApFieldByTagName("HydroID").Name)
        iXSHydroIDField = pXSFeaCls.FindField(pApLayerXS.Fields.GetApFieldByTagName("HydroID").Name)
        iLev2DIDField = pParamTable.FindField(pApLayerLevPos.Fields.GetApFieldByTagName("Lev2DID").Name)
        iXS2DIDField = pParamTable.FindField(pApLayerLevPos.Fields.GetApFieldByTagName("XS2DID").Name)
        iFractionField = pParamTable.FindField(pApLayerLevPos.Fields.GetApFieldByTagName("Fraction").Name)
        iGrndElevField = pParamTable.FindField(pApLayerLevPos.Fields.GetApFieldByTagName("GrndElev").Name)
        iElevationField = pParamTable.FindField(pApLayerLevPos.Fields.GetApFieldByTagName("Elevation").Name)

        '-----

        pTrackCancel = New CancelTracker
        pStatusBar = m_pApp.StatusBar
        pStepPro = pStatusBar.ProgressBar
        ' The progress bar lives on the ArcMap status bar and is hidden again on both the success
        ' and error paths.
        pStepPro.Show()

        Dim pMxApp As IMxApplication = m_pApp
        pTrackCancel = New CancelTracker


        Dim sworkspacePath As String

        '-------Start Editing
        Dim pDS As IDataset
        Dim pWS As IWorkspace
        pDS = CType(pLev3DFeaCls, IDataset)
        pWS = pDS.Workspace
        ' Rows are created inside this session; StopEditing(True) at the end saves them and the
        ' error path calls StopEditing(False) to discard them.
        m_pEditor.StartEditing(pWS)


        '----------START PROCESSING

        Dim pFeaSel As IFeatureSelection
        Dim pSelSet As ISelectionSet
        pFeaSel = CType(pFeaLayerLev3D, IFeatureSelection)
        pSelSet = pFeaSel.SelectionSet

        Dim dx As Integer
        Dim dy As Integer

        '-------Go through each line feature
        dx = 0
        Dim walkCount As Integer

        ' A selection on the levee layer limits the run to the selected levees; with no selection
        ' every levee in the class is processed.
        If pSelSet.Count > 0 Then
            pSelSet.Search(Nothing, False, pCursor)
            dx = pSelSet.Count
        Else

            pCursor = pLev3DFeaCls.Search(Nothing, False)
            dx = pLev3DFeaCls.FeatureCount(Nothing)
        End If

        ' The progress range is the number of levees to walk, and it is advanced by one per levee.
        If dx > 0 Then
            pStepPro.MaxRange = dx
            pStepPro.MinRange = 0
            pStepPro.Message = "Calculating Levee positions..."
            pStepPro.StepValue = 1
            pStepPro.Position = 0
        End If

        Dim feature As IFeature

        feature = pCursor.NextFeature()

        ' Outer loop: one pass per levee feature from the cursor chosen above.
        Do While Not feature Is Nothing
            i = i + 1
            pStepPro.Step()
            pStepPro.Message = "Processing Levee " & CStr(i) & " ... Hit Esc to Cancel"

            Dim dcValues As New dCollection
            Dim pLevPointCol As IPointCollection
            Dim dTotLLength As Double

            ' Builds the levee's Z profile: for each vertex, its distance along the levee is found
            ' with QueryPointAndDistance (ratio off, so an absolute distance) and stored as the
            ' key with the vertex Z as value. Example: vertices at distances 0, 10 and 30 with Z
            ' 5, 7 and 11 give keys "0", "10", "30".
            pLevPointCol = feature.Shape
            pCurve = CType(feature.Shape, ICurve)
            dTotLLength = pCurve.Length
            Dim iPtIndex As Integer
            For iPtIndex = 0 To pLevPointCol.PointCount - 1
                pPoint = pLevPointCol.Point(iPtIndex)
                pCurve.QueryPointAndDistance(ESRI.ArcGIS.Geometry.esriSegmentExtension.esriNoExtension, _
                                            pPoint, False, _
                                            pProximityPoint, dOffset, dDL, bRightSide)
                dcValues.Add(pPoint.Z, CStr(dOffset))
            Next

            Dim pSpatFilt As ISpatialFilter

            ' Finds candidate cut lines as those whose geometry intersects the levee; the geometry
            ' field name is the literal SHAPE.
            pSpatFilt = New SpatialFilter
            With pSpatFilt
                .Geometry = feature.Shape
                .GeometryField = "SHAPE"
                .SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects
            End With
            pCurs = pXSFeaCls.Search(pSpatFilt, False)
            dx = pXSFeaCls.FeatureCount(pSpatFilt)
            Dim pCrsCutLineFea As IFeature

            'Go through each cross section feature that intersects the Levee
            pCrsCutLineFea = pCurs.NextFeature
            ' Inner loop: one pass per intersecting cut line, each producing at most one output
            ' row.
            Do Until pCrsCutLineFea Is Nothing
                'Process levees and XS that intersect
                If pTrackCancel.Continue = False Then
                    k = 20000
                    sResult = "Operation cancelled by the user!"
                    GoTo ManualError
                End If


                Dim pTopoOp As ITopologicalOperator
                Dim pGeoCol As IGeometryCollection
                Dim pGeo As IGeometry
                Dim dZiXSMod As Double
                Dim dZiMod As Double
                Dim dDisMod As Double


                pTopoOp = feature.Shape
                ' A zero-dimension intersection returns the crossing points of the two polylines
                ' as a point collection.
                pGeoCol = pTopoOp.Intersect(pCrsCutLineFea.Shape, esriGeometryDimension.esriGeometry0Dimension)

                ' Exactly one crossing per levee and cut line pair is expected; two or more stop
                ' the whole run and name both OIDs.
                If pGeoCol.GeometryCount > 1 Then
                    sResult = "Error! More than 1 intersection point between polylines:" & vbCrLf & "Levee OID = " & feature.OID & vbCrLf & "XS Line OID = " & pCrsCutLineFea.OID
                    k = 20003
                    GoTo ManualError
                Else
                    pPoint = pGeoCol.Geometry(0)
                    ' Ground elevation is taken from the terrain surface at the crossing; a void
                    ' value means the point is outside the surface's data area and stops the run.
                    dZiXSMod = pDemSurface.GetElevation(pPoint)
                    If pDemSurface.IsVoidZ(dZiXSMod) Then
                        k = 20003
                        sResult = "Intersection point not located within interpolation zone of TIN surface!" & vbCrLf & "Levee OID = " & feature.OID & vbCrLf & "XS Line OID = " & pCrsCutLineFea.OID
                        GoTo ManualError
                    End If
                    pCurve = feature.Shape
                    ' With the crossing point as input, dOffset becomes the distance from the
                    ' levee's start to the crossing, which is compared with the vertex distances
                    ' below.
                    pCurve.QueryPointAndDistance(ESRI.ArcGIS.Geometry.esriSegmentExtension.esriNoExtension, _
                                            pPoint, False, _
                                            pProximityPoint, dOffset, dDL, bRightSide)

                    dZiMod = dOffset

                    Dim key As Object
                    Dim strkey As String
                    Dim dZi As Double = 0
                    Dim dDis As Double = 0
                    Dim dZiMax As Double = 0
                    Dim dDisMax As Double = 0
                    Dim dZiMin As Double = 0
                    Dim dDisMin As Double = 0

                    ' Scans the profile for the vertices before and after the crossing, assuming
                    ' keys come back in increasing distance (the order the vertices were added).
                    ' Example: profile 0→5, 10→7, 30→11 and dOffset 18 gives min (10, 7) and max
                    ' (30, 11).
                    For Each key In dcValues.ReturnKeys
                        strkey = CStr(key)
                        dZi = dcValues.GetValue(strkey)
                        dDis = CDbl(key)
                        If dOffset < dDis Then
                            dZiMax = dZi
                            dDisMax = dDis
                            Exit For
                        ElseIf dOffset = dDis Then
                            dZiMin = dZi
                            dZiMax = dZi
                            m_dElevation = dZi
                            dZiMod = dDis
                            Exit For
                        Else
                            dZiMin = dZi
                            dDisMin = dDis
                        End If
                    Next key


                    ' Linear interpolation between the bracketing vertices; a zero distance span
                    ' is skipped to avoid division by zero. With the example above: 7 + (11 − 7) ×
                    ' (18 − 10) / (30 − 10) = 8.6.
                    If dDisMax - dDisMin = 0 Then
                        'Do nothing
                    Else
                        'Go through interpolation
                        m_dElevation = dZiMin + ((dZiMax - dZiMin) * (dOffset - dDisMin) / (dDisMax - dDisMin))
                    End If

                    ' A null HydroID on either feature stops the run, because the output row would
                    ' have no identifier to link it back to its levee or cut line.
                    If MiscUtil.IsDataNull(feature, iLev3DHydroIDField) Then
                        k = 20000
                        sResult = vbCrLf & "HydroID attribute is not populated " & vbCrLf & "for Levee 3D feature OID = " & CStr(feature.OID)
                        GoTo ManualError
                    End If

                    If MiscUtil.IsDataNull(pCrsCutLineFea, iXSHydroIDField) Then
                        k = 20000
                        sResult = vbCrLf & "HydroID attribute is not populated " & vbCrLf & "for XS CutLine feature OID = " & CStr(pCrsCutLineFea.OID)
                        GoTo ManualError
                    End If

                    If MiscUtil.IsDataNull(feature, iLev3DHydroIDField) Then
                        sResult = "HydroID for levee 2D feature OID " & feature.OID & " is null. Operation cancelled."
                        k = 20003
                        GoTo ManualError
                    End If

                    If MiscUtil.IsDataNull(pCrsCutLineFea, iXSHydroIDField) Then
                        sResult = "HydroID for cross-section 2D feature OID " & pCrsCutLineFea.OID & " is null. Operation cancelled."
                        k = 20003
                        GoTo ManualError
                    End If

                    'Calculate the XS Fraction for each levee
                    pCurve = pCrsCutLineFea.Shape
                    pCurve.QueryPointAndDistance(ESRI.ArcGIS.Geometry.esriSegmentExtension.esriNoExtension, _
                                            pPoint, False, _
                                            pProximityPoint, dOffset, dDL, bRightSide)

                    Dim pLevRow As IRow
                    ' One row per levee and cut line pair; Store writes it inside the open edit
                    ' session.
                    pLevRow = pParamTable.CreateRow
                    With pLevRow
                        .Value(iLev2DIDField) = feature.Value(iLev3DHydroIDField)
                        .Value(iXS2DIDField) = pCrsCutLineFea.Value(iXSHydroIDField)
                        ' Fraction is the distance along the cut line over its full length.
                        ' Example: crossing 50 units along a 200-unit cut line gives 0.25.
                        .Value(iFractionField) = dOffset / pCurve.Length
                        .Value(iGrndElevField) = dZiXSMod
                        .Value(iElevationField) = m_dElevation
                        .Store()
                    End With

                End If


                pCrsCutLineFea = pCurs.NextFeature

            Loop

            ' The per-levee cut line cursor is released before the next levee opens a new one, so
            ' COM cursors do not pile up across levees.
            If Not (pCurs Is Nothing) Then
                MiscUtil.ReleaseComObject(pCurs)
                pCurs = Nothing
            End If

            feature = pCursor.NextFeature()

        Loop

        ' Releases whichever cursors are still held after the last levee, before the edits are
        ' saved.
        If Not (pCurs Is Nothing) Then
            MiscUtil.ReleaseComObject(pCurs)
            pCurs = Nothing
        End If

        If Not (pCursor Is Nothing) Then
            MiscUtil.ReleaseComObject(pCursor)
            pCursor = Nothing
        End If

        ' Saves all rows created during the run; LeveePositionsWk then returns Err.Number, which
        ' is 0 when nothing failed.
        m_pEditor.StopEditing(True)
        '----END PROCESSING

        LeveePositionsWk = Err.Number
        pStepPro.Hide()
        Exit Function
' Validation and manual errors log sResult through the configuration's handler and then fall
' through into ErrorHandler for the shared cleanup.
ManualError:
        Call GeoRasNetConfig.ApErrorHandler(20001, "LeveePositionsWk", sResult)
ErrorHandler:
        ' Cleanup releases any open cursors first, so a failed run does not leave cursors held on
        ' the classes.
        If Not (pCurs Is Nothing) Then
            MiscUtil.ReleaseComObject(pCurs)
            pCurs = Nothing
        End If

        If Not (pCursor Is Nothing) Then
            MiscUtil.ReleaseComObject(pCursor)
            pCursor = Nothing
        End If

        ' The return code is the current error number, which the wrapper compares with 0 and
        ' 20000.
        LeveePositionsWk = Err.Number

        ' Any rows written before the failure are thrown away by stopping the session without
        ' saving.
        If m_pEditor.EditState = esriEditState.esriStateEditing Then
            m_pEditor.StopEditing(False)
        End If

        If Not pStepPro Is Nothing Then pStepPro.Hide()
        '-------Error reporting
        If Not GeoRasNetConfig.g_oAppErr Is Nothing Then
            'Manual error - do not display error message
            If GeoRasNetConfig.g_oAppErr.Message <> CStr(20000) Then
                ' Error text is kept in m_err rather than shown here; LeveePositionsWp decides
                ' whether to display it.
                sResult = Err.Description
                m_err = sResult
            End If
        Else
            ' With no framework error object, the number and description of the runtime error are
            ' kept for display.
            m_err = CStr(Err.Number) & ", " & Err.Description
        End If

    End Function
    ''' <summary>
    ''' Tiled version of the worker. It walks the terrain tile polygons, opens each tile's raster or
    ''' TIN as the surface, and processes only the levees lying wholly inside that tile, using the
    ''' same profile, interpolation and row-writing steps as LeveePositionsWk. At the end it
    ''' compares the number of levees processed with the class count and returns -99 when some were
    ''' never reached.
    ''' </summary>
    Function LeveePositionsWk4TerrainTiles(ByVal pApProgMgr As ApProgworkMgr, ByVal cApLayers As ApLayers, ByVal sTitle As String) As Integer
        On Error GoTo ErrorHandler
        Dim k As Integer
        Dim i As Integer
        Dim sResult As String
        Dim pCursor As IFeatureCursor = Nothing
        Dim pCurs As IFeatureCursor = Nothing
        Dim pMouseCursor As IMouseCursor
        Dim pStepPro As IStepProgressor
        Dim m_dElevation As Double
        Dim vArray As Object
        Dim pTrackCancel As ITrackCancel
        Dim pStatusBar As IStatusBar
        Dim dDEM As Double
        Dim dLength As Double
        Dim pPoint As ESRI.ArcGIS.Geometry.IPoint
        Dim pProximityPoint As IPoint
        Dim dDL As Double
        Dim dOffset As Double
        Dim pCurve As ICurve
        Dim bRightSide As Boolean
        Dim idx As Integer
        ' Holds the OIDs, as string keys, of levees already processed, so a levee found again
        ' through another tile is skipped.
        Dim cDone As New Collection

        Init(ApConfigWork.pApProgMgr.pApp)

        If GeoRasNetConfig.g_iRunDebug = DebugFlag.DebugOff Then pMouseCursor = New MouseCursorClass
        If cApLayers Is Nothing Then
            k = 20003
            sResult = "Problem with the input layers,Operation cancelled!"
            GoTo ManualError

        Else
            If cApLayers.Count = 0 Then
                k = 20003
                sResult = "Problem with input layers,Operation cancelled!"
                GoTo ManualError

            End If
        End If


        If GeoRasNetConfig.g_iRunDebug = DebugFlag.DebugOff Then pMouseCursor.SetCursor(2)
        m_pApp.StatusBar.Message(0) = "Calculating Levee positions..."

        '----------GET DEM Surface

        Dim pApLayerTerrainTile As ApLayer
        Dim pTerrainTileFeaLayer As IFeatureLayer
        Dim pTerrainTileFeaCls As IFeatureClass
        Dim pTerrainTileCursor As IFeatureCursor
        Dim pFeaTerrainTile As ESRI.ArcGIS.Geodatabase.IFeature
        Dim sTileDirectory As String
        Dim sTileName As String
        Dim iTerrainData As Integer
        Dim pTileDirField As ApField
        Dim pTileNameField As ApField
        Dim pTerrainTypeField As ApField
        Dim iTileDirField As Integer
        Dim iTileNameField As Integer
        Dim iTerrainTypeField As Integer
        Dim irow As Integer

        Dim pApLayer As ApLayer
        Dim pFeaLayerLev3D As IFeatureLayer
        Dim pLev3DFeaCls As IFeatureClass = Nothing
        Dim pLev3DTable As ITable
        Dim iLev3DHydroIDField As Integer

        Dim pFeaLayerXSCutLines As IFeatureLayer
        Dim pXSFeaCls As IFeatureClass
        Dim pXSTable As ITable
        Dim iXSHydroIDField As Integer
        Dim pApLayerXS As ApLayer

        Dim pApLayerLevPos As ApLayer
        Dim pParamTable As ITable


        Dim iLev2DIDField As Integer
        Dim iXS2DIDField As Integer
        Dim iFractionField As Integer
        Dim iGrndElevField As Integer
        Dim iElevationField As Integer
        Dim pDemSurface As ISurface
        Dim pTrinSurface As ESRI.ArcGIS.Geodatabase.ITin
        Dim pTrinGeoDataset As ESRI.ArcGIS.Geodatabase.IGeoDataset

        ' In tiled mode, the number of passes is the number of tile features, and the tile field
        ' indexes are looked up once from their tags before the loop.
        If GeoRasNetConfig.g_bIsTiledPrePro = True Then

            pApLayerTerrainTile = cApLayers.GetApLayerByTagName("TerrainTiles")
            pTerrainTileFeaLayer = pApLayerTerrainTile.pLayer
            If Not pTerrainTileFeaLayer.Valid Then
                sResult = "Terrain Tile feature layer invalid."
                k = 20003
                GoTo ManualError

            Else
                pTerrainTileFeaCls = pTerrainTileFeaLayer.FeatureClass
                If pTerrainTileFeaCls.FeatureCount(Nothing) = 0 Then
                    k = 20003
                    sResult = "No features found in terrain tile layer."
                    GoTo ManualError

                Else
                    ' This cursor is read once per pass of the tile loop, so the loop count must
                    ' match the tile feature count taken just below.
                    pTerrainTileCursor = pTerrainTileFeaCls.Search(Nothing, False)

                    pTileDirField = pApLayerTerrainTile.Fields.GetApFieldByTagName("TileDirectory")
                    iTileDirField = pTerrainTileFeaCls.FindField(pTileDirField.Name)

                    pTileNameField = pApLayerTerrainTile.Fields.GetApFieldByTagName("TileName")
                    iTileNameField = pTerrainTileFeaCls.FindField(pTileNameField.Name)

                    pTerrainTypeField = pApLayerTerrainTile.Fields.GetApFieldByTagName("TerrainType")
                    iTerrainTypeField = pTerrainTileFeaCls.FindField(pTerrainTypeField.Name)

                    irow = pTerrainTileFeaCls.FeatureCount(Nothing)

                End If
            End If
        Else
            ' Outside tiled mode there is a single pass over the levee cursor opened before the
            ' loop.
            irow = 1
        End If


        pApLayer = cApLayers.GetApLayerByTagName("Levees3D")
        pFeaLayerLev3D = pApLayer.pLayer
        If Not pFeaLayerLev3D.Valid Then
            k = 20003
            sResult = "Levee 3D layer is invalid."
            GoTo ManualError
        Else
            pLev3DFeaCls = pFeaLayerLev3D.FeatureClass
            pLev3DTable = pLev3DFeaCls
            If pLev3DFeaCls.FeatureCount(Nothing) = 0 Then
                k = 20003
                sResult = "No features found in levee 3D layer."
                GoTo ManualError
            End If
        End If

        pApLayerXS = cApLayers.GetApLayerByTagName("XSCutLines")
        pFeaLayerXSCutLines = pApLayerXS.pLayer
        If Not pFeaLayerXSCutLines.Valid Then
            k = 20003
            sResult = "Cross-section layer is invalid."
            GoTo ManualError
        Else
            pXSFeaCls = pFeaLayerXSCutLines.FeatureClass
            pXSTable = pXSFeaCls
            If pXSFeaCls.FeatureCount(Nothing) = 0 Then
                k = 20003
                sResult = "No features found in cross-section 2D layer."
                GoTo ManualError
            End If
        End If

        pApLayerLevPos = cApLayers.GetApLayerByTagName("LeveePositions")
        pParamTable = pApLayerLevPos.pTable

        ' Field indexes are found by tag, as in LeveePositionsWk; the tile fields were resolved
        ' earlier in the tile branch.
        iLev3DHydroIDField = pLev3DFeaCls.FindField(pApLayer.Fields.GetApFieldByTagName("HydroID").Name)
        iXSHydroIDField = pXSFeaCls.FindField(pApLayerXS.Fields.GetApFieldByTagName("HydroID").Name)
        iLev2DIDField = pParamTable.FindField(pApLayerLevPos.Fields.GetApFieldByTagName("Lev2DID").Name)
        iXS2DIDField = pParamTable.FindField(pApLayerLevPos.Fields.GetApFieldByTagName("XS2DID").Name)
        iFractionField = pParamTable.FindField(pApLayerLevPos.Fields.GetApFieldByTagName("Fraction").Name)
        iGrndElevField = pParamTable.FindField(pApLayerLevPos.Fields.GetApFieldByTagName("GrndElev").Name)
        iElevationField = pParamTable.FindField(pApLayerLevPos.Fields.GetApFieldByTagName("Elevation").Name)


        '-----

        pTrackCancel = New CancelTracker
        pStatusBar = m_pApp.StatusBar
        pStepPro = pStatusBar.ProgressBar
        pStepPro.Show()

        Dim pMxApp As IMxApplication = m_pApp
        pTrackCancel = New CancelTracker


        Dim sworkspacePath As String
        Dim pLyr As ILayer
        Dim pAppLayer As ApLayer

        '-------Start Editing
        Dim pLayer As ILayer
        Dim pDS As IDataset
        Dim pWS As IWorkspace

        pDS = CType(pLev3DFeaCls, IDataset)
        pWS = pDS.Workspace
        ' One edit session spans all tiles, so a failure in any tile discards the rows written for
        ' the earlier tiles too.
        m_pEditor.StartEditing(pWS)


        '----------START PROCESSING

        Dim pFeaSel As IFeatureSelection
        Dim pSelSet As ISelectionSet
        pFeaSel = CType(pFeaLayerLev3D, IFeatureSelection)
        pSelSet = pFeaSel.SelectionSet

        Dim dx As Integer
        Dim dy As Integer

        '-------Go through each line feature
        dx = 0
        Dim walkCount As Integer

        ' In tiled mode this cursor is released at the start of the first tile pass and replaced
        ' by a per-tile search, so here the selection only sets the progress range.
        If pSelSet.Count > 0 Then
            pSelSet.Search(Nothing, False, pCursor)
            dx = pSelSet.Count
        Else

            pCursor = pLev3DFeaCls.Search(Nothing, False)
            dx = pLev3DFeaCls.FeatureCount(Nothing)
        End If

        If dx > 0 Then
            pStepPro.MaxRange = dx
            pStepPro.MinRange = 0
            pStepPro.Message = "Calculating Levee positions..."
            pStepPro.StepValue = 1
            pStepPro.Position = 0
        End If

        Dim feature As IFeature
        Dim irowCount As Integer = 0
        Dim intLoop As Integer = 0
        ' One pass per tile: open its surface, search the levees inside it, then process those
        ' levees against that surface.
        For intLoop = 0 To irow - 1
            If GeoRasNetConfig.g_bIsTiledPrePro = True Then
                feature = pTerrainTileCursor.NextFeature()
                ' Tile directory, name and terrain type are read from the tile feature; the pair
                ' of directory and name locates the terrain dataset on disk.
                sTileDirectory = feature.Value(iTileDirField)
                sTileName = feature.Value(iTileNameField)
                iTerrainData = feature.Value(iTerrainTypeField)

                ' Terrain type 0 opens the tile as a raster wrapped in a RasterSurface on its
                ' first band; any other value opens it as a TIN.
                If iTerrainData = 0 Then

                    Dim pDemRaster As IRaster
                    Dim pRasterSurface As IRasterSurface
                    pDemRaster = MiscUtil.GetRaster(sTileDirectory, sTileName)
                    ' A tile whose raster cannot be opened stops the run with code 20000, so the
                    ' wrapper shows no further message for it.
                    If pDemRaster Is Nothing Then
                        k = 20000
                        sResult = "Failed to open GRID at following location:" & vbLf & "Directory: " & sTileDirectory & vbLf & "Name: " & sTileName
                        GoTo ManualError

                    End If
                    pRasterSurface = New RasterSurface
                    pRasterSurface.RasterBand = CType(pDemRaster, _
                             IRasterBandCollection).Item(0)
                    pDemSurface = CType(pRasterSurface, ISurface)

                Else
                    pTrinSurface = dbUtil.OpenTin(sTileDirectory, sTileName)
                    pTrinGeoDataset = pTrinSurface
                    ' The TIN is assigned through its geodataset interface to the surface variable
                    ' used by the elevation lookups.
                    pDemSurface = pTrinGeoDataset

                End If

                Dim pSpatialFilter As ISpatialFilter
                pSpatialFilter = New SpatialFilter
                With pSpatialFilter
                    .Geometry = feature.Shape
                    ' The levee class's own shape field name is used here in upper case.
                    .GeometryField = UCase(pLev3DFeaCls.ShapeFieldName)
                    ' Contains only matches levees lying wholly inside this tile polygon. A levee
                    ' that spans two tiles is contained by neither, so it gets no rows and is
                    ' counted as not converted after the loop. One inside two overlapping tiles is
                    ' done for the first only (cDone holds the OIDs done).
                    .SpatialRel = esriSpatialRelEnum.esriSpatialRelContains
                End With
                ' The previous tile's levee cursor (or, on the first pass, the cursor from above)
                ' is released before the new search replaces it.
                If Not (pCursor Is Nothing) Then
                    MiscUtil.ReleaseComObject(pCursor)
                    pCursor = Nothing
                End If
                pCursor = pLev3DFeaCls.Search(pSpatialFilter, False)

            End If

            ' Walks the levees contained in the current tile; each gets the same per-cut-line
            ' processing as in LeveePositionsWk.
            Dim pFeatLevee3D As IFeature
            pFeatLevee3D = pCursor.NextFeature
            While Not pFeatLevee3D Is Nothing
                ' Levees already handled for an earlier tile are skipped without counting or
                ' writing rows.
                If cDone.Contains(CStr(pFeatLevee3D.OID)) Then pFeatLevee3D = pCursor.NextFeature : Continue While
                cDone.Add(pFeatLevee3D.OID, CStr(pFeatLevee3D.OID))

                ' i counts processed levees and is compared with the class count after the loop to
                ' detect levees never covered by a tile.
                i = i + 1
                pStepPro.Step()
                pStepPro.Message = "Processing Levee " & CStr(i) & " ... Hit Esc to Cancel"

                Dim dcValues As New dCollection
                Dim pLevPointCol As IPointCollection
                Dim dTotLLength As Double

                ' Same Z profile as in LeveePositionsWk: vertex distance along the levee as key,
                ' vertex Z as value.
                pLevPointCol = pFeatLevee3D.Shape
                pCurve = CType(pFeatLevee3D.Shape, ICurve)
                dTotLLength = pCurve.Length
                Dim iPtIndex As Integer
                For iPtIndex = 0 To pLevPointCol.PointCount - 1
                    pPoint = pLevPointCol.Point(iPtIndex)
                    pCurve.QueryPointAndDistance(ESRI.ArcGIS.Geometry.esriSegmentExtension.esriNoExtension, _
                                                pPoint, False, _
                                                pProximityPoint, dOffset, dDL, bRightSide)
                    dcValues.Add(pPoint.Z, CStr(dOffset))
                Next

                Dim pSpatFilt As ISpatialFilter

                ' A fresh filter per levee selects the cut lines crossing it, using the literal
                ' SHAPE field name.
                pSpatFilt = Nothing
                pSpatFilt = New SpatialFilter
                With pSpatFilt
                    .Geometry = pFeatLevee3D.Shape
                    .GeometryField = "SHAPE"
                    .SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects
                End With
                pCurs = pXSFeaCls.Search(pSpatFilt, False)
                dx = pXSFeaCls.FeatureCount(pSpatFilt)
                Dim pCrsCutLineFea As IFeature

                'Go through each cross section feature that intersects the Levee
                pCrsCutLineFea = pCurs.NextFeature
                Do Until pCrsCutLineFea Is Nothing
                    'Process levees and XS that intersect
                    If pTrackCancel.Continue = False Then
                        k = 20000
                        sResult = "Operation cancelled by the user!"
                        GoTo ManualError
                    End If


                    Dim pTopoOp As ITopologicalOperator
                    Dim pGeoCol As IGeometryCollection
                    Dim pGeo As IGeometry
                    Dim dZiXSMod As Double
                    Dim dZiMod As Double
                    Dim dDisMod As Double


                    pTopoOp = pFeatLevee3D.Shape
                    pGeoCol = pTopoOp.Intersect(pCrsCutLineFea.Shape, esriGeometryDimension.esriGeometry0Dimension)

                    If pGeoCol.GeometryCount > 1 Then
                        sResult = "Error! More than 1 intersection point between polylines:" & vbCrLf & "Levee OID = " & pFeatLevee3D.OID & vbCrLf & "XS Line OID = " & pCrsCutLineFea.OID
                        k = 20003
                        GoTo ManualError
                    Else
                        pPoint = pGeoCol.Geometry(0)
                        ' The ground elevation comes from the current tile's surface, so a
                        ' crossing outside that tile's data area is reported as void.
                        dZiXSMod = pDemSurface.GetElevation(pPoint)
                        If pDemSurface.IsVoidZ(dZiXSMod) Then
                            k = 20003
                            sResult = "Intersection point not located within interpolation zone of TIN surface!" & vbCrLf & "Levee OID = " & pFeatLevee3D.OID & vbCrLf & "XS Line OID = " & pCrsCutLineFea.OID
                            GoTo ManualError
                        End If
                        pCurve = pFeatLevee3D.Shape
                        pCurve.QueryPointAndDistance(ESRI.ArcGIS.Geometry.esriSegmentExtension.esriNoExtension, _
                                                pPoint, False, _
                                                pProximityPoint, dOffset, dDL, bRightSide)

                        dZiMod = dOffset

                        Dim key As Object

                        Dim strkey As String

                        '--------Interpolate------
                        Dim dZi As Double = 0
                        Dim dDis As Double = 0
                        Dim dZiMax As Double = 0
                        Dim dDisMax As Double = 0
                        Dim dZiMin As Double = 0
                        Dim dDisMin As Double = 0

                        ' Same bracketing scan over the profile as in LeveePositionsWk; for
                        ' example, profile 0→5, 10→7, 30→11 with dOffset 18 brackets between 10
                        ' and 30.
                        For Each key In dcValues.ReturnKeys
                            strkey = CStr(key)
                            dZi = dcValues.GetValue(strkey)
                            dDis = CDbl(key)


                            If dOffset < dDis Then
                                dZiMax = dZi
                                dDisMax = dDis
                                Exit For
                            ElseIf dOffset = dDis Then
                                dZiMin = dZi
                                dZiMax = dZi
                                m_dElevation = dZi
                                dZiMod = dDis
                                Exit For
                            Else
                                dZiMin = dZi
                                dDisMin = dDis

                            End If
                        Next key

                        ' Interpolates only when the bracketing span is non-zero, giving 8.6 for
                        ' the example above.
                        If dDisMax - dDisMin <> 0 Then
                            m_dElevation = dZiMin + _
                                ((dZiMax - dZiMin) * (dOffset - dDisMin) / (dDisMax - dDisMin))
                        End If

                        If MiscUtil.IsDataNull(pFeatLevee3D, iLev3DHydroIDField) Then
                            k = 20000
                            sResult = vbCrLf & "HydroID attribute is not populated " & vbCrLf & "for Levee 3D feature OID = " & CStr(pFeatLevee3D.OID)
                            GoTo ManualError

                        End If

                        If MiscUtil.IsDataNull(pCrsCutLineFea, iXSHydroIDField) Then
                            k = 20000
                            sResult = vbCrLf & "HydroID attribute is not populated " & vbCrLf & "for XS CutLine feature OID = " & CStr(pCrsCutLineFea.OID)
                            GoTo ManualError

                        End If

                        If MiscUtil.IsDataNull(pFeatLevee3D, iLev3DHydroIDField) Then
                            sResult = "HydroID for levee 2D feature OID " & pFeatLevee3D.OID & " is null. Operation cancelled."
                            k = 20003
                            GoTo ManualError
                        End If

                        If MiscUtil.IsDataNull(pCrsCutLineFea, iXSHydroIDField) Then
                            sResult = "HydroID for cross-section 2D feature OID " & pCrsCutLineFea.OID & " is null. Operation cancelled."
                            k = 20003
                            GoTo ManualError
                        End If


                        'Calculate the XS Fraction for each levee
                        pCurve = pCrsCutLineFea.Shape
                        ' dOffset becomes the distance along the cut line, used for the fraction
                        ' written to the row.
                        pCurve.QueryPointAndDistance(ESRI.ArcGIS.Geometry.esriSegmentExtension.esriNoExtension, _
                                                pPoint, False, _
                                                pProximityPoint, dOffset, dDL, bRightSide)

                        Dim pLevRow As IRow
                        pLevRow = pParamTable.CreateRow
                        With pLevRow
                            .Value(iLev2DIDField) = pFeatLevee3D.Value(iLev3DHydroIDField)
                            .Value(iXS2DIDField) = pCrsCutLineFea.Value(iXSHydroIDField)
                            ' Fraction of the cut line's length at the crossing, for example 50 /
                            ' 200 = 0.25.
                            .Value(iFractionField) = dOffset / pCurve.Length
                            .Value(iGrndElevField) = dZiXSMod
                            .Value(iElevationField) = m_dElevation
                            .Store()

                        End With

                    End If


                    pCrsCutLineFea = pCurs.NextFeature
                Loop

                ' Releases the cut line cursor for this levee before the next levee opens its own.
                If Not (pCurs Is Nothing) Then
                    MiscUtil.ReleaseComObject(pCurs)
                    pCurs = Nothing
                End If

                pFeatLevee3D = pCursor.NextFeature
            End While

            If Not (pCurs Is Nothing) Then
                MiscUtil.ReleaseComObject(pCurs)
                pCurs = Nothing
            End If

            ' The tile's levee cursor is released at the end of every pass, so each tile starts
            ' with a fresh search.
            If Not (pCursor Is Nothing) Then
                MiscUtil.ReleaseComObject(pCursor)
                pCursor = Nothing
            End If
        Next
        ' The tile cursor is released once all tiles have been read.
        If Not (pTerrainTileCursor Is Nothing) Then
            MiscUtil.ReleaseComObject(pTerrainTileCursor)
            pTerrainTileCursor = Nothing
        End If

        ' Saves all rows from every tile in a single step.
        m_pEditor.StopEditing(True)
        '----END PROCESSING

        LeveePositionsWk4TerrainTiles = Err.Number
        ' Levees that lie in no single tile are never counted. Example: 10 levees in the class
        ' with 8 processed gives -99 and the text "Failed to convert 2 levee features", which the
        ' wrapper shows because -99 is neither 0 nor 20000.
        If i < pLev3DFeaCls.FeatureCount(Nothing) Then
            LeveePositionsWk4TerrainTiles = -99
            m_err = "Failed to convert " & CStr(pLev3DFeaCls.FeatureCount(Nothing) - i) & " levee features" & vbCrLf & _
                "You may have levees intersecting multiple tiles." & vbCrLf & _
                "TelnoVik requires that each levee be completely contained in single tile."
        End If
        pStepPro.Hide()
        Exit Function
' Logs the manual error through the configuration's handler, then continues into ErrorHandler for
' cleanup.
ManualError:
        Call GeoRasNetConfig.ApErrorHandler(20001, "LeveePositionsWk", sResult)
ErrorHandler:

        ' Cleanup releases the cut line cursor, the levee cursor and the tile cursor, whichever
        ' are still held.
        If Not (pCurs Is Nothing) Then
            MiscUtil.ReleaseComObject(pCurs)
            pCurs = Nothing
        End If

        If Not (pCursor Is Nothing) Then
            MiscUtil.ReleaseComObject(pCursor)
            pCursor = Nothing
        End If

        If Not (pTerrainTileCursor Is Nothing) Then
            MiscUtil.ReleaseComObject(pTerrainTileCursor)
            pTerrainTileCursor = Nothing
        End If

        ' The error number becomes the return code for the wrapper's 0 / 20000 test.
        LeveePositionsWk4TerrainTiles = Err.Number

        ' Discards every row written in this run, across all tiles processed so far.
        If m_pEditor.EditState = esriEditState.esriStateEditing Then
            m_pEditor.StopEditing(False)
        End If

        If Not pStepPro Is Nothing Then pStepPro.Hide()
        '-------Error reporting
        If Not GeoRasNetConfig.g_oAppErr Is Nothing Then
            'Manual error - do not display error message
            If GeoRasNetConfig.g_oAppErr.Message <> CStr(20000) Then
                ' The error text is kept in m_err for the wrapper to show, unless the framework
                ' error marks it as already handled.
                sResult = Err.Description
                m_err = sResult
            End If
        Else
            m_err = CStr(Err.Number) & ", " & Err.Description
        End If


    End Function
End Class
