' An ArcMap command that runs the bridge/culvert preprocessing chain as one batch. OnCreate
' captures the application and loads the TelnoVik.xml configuration. OnClick reloads that
' configuration, requires the map document to be saved, closes any open edit session, then hands
' off to BridgesAllWp. BridgesAllWp chooses a layer set that matches the terrain mode (TIN, DEM or
' tiles) and collects the layers through the frmBridgesAll dialog. It then runs the river/reach,
' stationing and elevation tools in that order, stopping at the first one that returns a code
' other than 0 or 20000. The application, document, map and editor references are shared fields
' that Init refreshes before each batch.
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessor
Imports ESRI.ArcGIS.DataSourcesRaster
Imports System.IO
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Analyst3DTools
Imports ESRI.ArcGIS.ConversionTools
Imports ESRI.ArcGIS.DataManagementTools
Imports ESRI.ArcGIS.SpatialAnalystTools
Imports ESRI.APWR.ApUniqueIDMgrExt
Imports ESRI.APWR.ApFramework

''' <summary>
''' The ComClass attribute takes its IDs from the constants below.
''' </summary>
<ComClass(clsMGeomBridgeAll.ClassId, clsMGeomBridgeAll.InterfaceId, clsMGeomBridgeAll.EventsId)> _
Public Class clsMGeomBridgeAll
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand
#Region "COM GUIDs"
    ' These  GUIDs provide the COM identity for this class 
    ' and its COM interfaces. If you change them, existing 
    ' clients will no longer be able to access the class.
    Public Const ClassId As String = "5825AE27-9BD1-465B-9180-F3EE7CF4740C"
    Public Const InterfaceId As String = "927A1043-E2AF-46CD-90AB-8EDF709129F9" 'clsMGeomBridgeAll interface
    Public Const EventsId As String = "82156336-68D9-40F7-92C0-DDD8E154F82B" 'clsMGeomBridgeAll events
#End Region
    ''' <summary>
    ''' Set in OnCreate only when the hook is an ArcMap application; OnClick, Enabled and Init all
    ''' read it without checking for Nothing.
    ''' </summary>
    Private m_pApp As IApplication
    Private m_pMXDoc As IMxDocument
    Private m_pMap As IMap
    Private GeoRasNetConfig As GeoRasNetConfig
    Private m_pEditor As IEditor

    'Error Handling variables
    Private m_sHelpTopic As String
    Private m_errMsg As String
    Private m_lErr As Integer
    Private m_ApConfig As ApConfig
    Private m_pLayer As ILayer
    Private m_pInputGDS As IGeoDataset
    Private m_pInputSurfGDS As IGeoDataset
    Private m_pOutFClass As IFeatureClass
    Private m_pUniqueIDExt As UniqueIDMgr
    Private m_bIsTerrainTiled As Boolean
#Region "COM Registration Function(s)"
    ''' <summary>
    ''' Adds the class to the ArcMap commands category so that it can be placed on toolbars and
    ''' menus; Unreg reverses this.
    ''' </summary>
    <ComRegisterFunction()> _
    Public Shared Sub Reg(ByVal regKey As String)
        ESRI.ArcGIS.ADF.CATIDs.MxCommands.Register(regKey) 'register to be a ArcGIS Desktop Command
    End Sub

    <ComUnregisterFunction()> _
    Public Shared Sub Unreg(ByVal regKey As String)
        ESRI.ArcGIS.ADF.CATIDs.MxCommands.Unregister(regKey) 'unregister
    End Sub
#End Region

    ''' <summary>
    ''' Fills the BaseCommand caption, category, tooltip and help fields. Any failure is shown in a
    ''' message box rather than thrown, so the COM object is still created.
    ''' </summary>
    Public Sub New()
        Try
            MyBase.m_caption = "All"
            MyBase.m_category = "GeoRasNet"
            MyBase.m_message = "All"
            MyBase.m_toolTip = "All"
            MyBase.m_name = "All"
            MyBase.m_helpID = 33

            ' load the help file name for the framework form help
            MyBase.m_helpFile = GeoRasNetConfig.g_sHelpFileName
        Catch ex As Exception
            MsgBox("ApCommand construction failure: " & ex.Message, vbExclamation, "Warning")
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Captures the application and document only for an ArcMap hook; any other hook leaves the
    ''' fields unset and skips loading the configuration.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try
            If TypeOf hook Is IMxApplication Then
                m_pApp = CType(hook, IApplication)
                m_pMXDoc = CType(m_pApp.Document, IMxDocument)

                ' initialize the configurations here in case the framework is not loaded
                Call GeoRasNetConfig.initConfig("TelnoVik.xml", False, "Ap", 0, "")
            End If
        Catch ex As Exception
            ApConfigBasic.ShowMsg("ApCommand creation failure: " & ex.Message, vbExclamation, "Warning", False, -1)
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Reloads the configuration on every click, gets the document saved, resolves the edit state
    ''' and then starts the batch. There is no Catch block, so exceptions leave this method after
    ''' the Finally block runs.
    ''' </summary>
    Public Overrides Sub OnClick()
        Dim bSaved As Boolean

        Try
            'seems add-ins and toolbar BOs do not work well with other extensions.  Reinitialize..
            Call GeoRasNetConfig.initConfig("TelnoVik.xml", False, "Ap", 0, "")

            m_pMXDoc = CType(m_pApp.Document, IMxDocument)
            m_pMap = m_pMXDoc.FocusMap
            'Make sure the document is saved
            bSaved = ApConfigWork.apProgMgr.pUtils.IsDocumentSaved(m_pApp, "Please save the ArcMap document before continuing.", Me.m_toolTip, False)
            ' The saved-document check shows its prompt using the tooltip text as the title; an
            ' unsaved document ends the click with nothing changed.
            If bSaved = False Then Exit Sub
            'Re-initialize after document is saved
            m_pMXDoc = CType(m_pApp.Document, IMxDocument)
            m_pMap = m_pMXDoc.FocusMap
            m_pEditor = ApConfigWork.Editor
            If GeoRasNetConfig.g_bXmlLoaded = False Then
                'Initialize configuration with the macro configuration file
                Call GeoRasNetConfig.initConfig("TelnoVik.xml", False, "Ap", 0, "")
            End If

            ' Without the framework's program manager there is no configuration to read the help
            ' topic from, so the command stops here.
            If ApConfigWork.pApProgMgr Is Nothing Then Exit Sub

            ' Looks up the caption field under the BridgesCulvertsAll entry of the configuration
            ' node; an empty result falls back to the command caption on the next line, so "All"
            ' becomes the help topic.
            m_sHelpTopic = ApConfigWork.pApProgMgr.GetFunctionParam(ApConfig.ConfigNodeName, _
                "BridgesCulvertsAll", ApConfigWork.pApProgMgr.GetResString(ApConfigWork.ApKeyConstants.Key_Caption_Field), "", "")
            m_sHelpTopic = CStr(IIf(m_sHelpTopic = "", m_caption, m_sHelpTopic))

            ' An open edit session is stopped before the batch, keeping or discarding pending
            ' edits depending on the user's answer, so the batch begins with no edit session
            ' active.
            If m_pEditor.EditState = esriEditState.esriStateEditing Then
                If MsgBox("Do you want to save edits?", vbYesNo, "Assign River/ReachID to XS Cutlines") = vbYes Then
                    m_pEditor.StopEditing(True)
                Else
                    m_pEditor.StopEditing(False)
                End If
            End If

            ' Passes the stored application so that Init can refresh the map and editor references
            ' from it.
            BridgesAllWp(0, m_pApp)

        Finally

        End Try
    End Sub

    ''' <summary>
    ''' The button is enabled when the 3D Analyst extension can be found. If the extension exists
    ''' but is not enabled, its state is switched to enabled and True is returned. If it is not
    ''' found, b keeps its default of False, and any error jumps to EH, which also returns False.
    ''' </summary>
    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            On Error GoTo EH
            ' add your own criteria to decide whether this button should 
            ' be enabled
            Dim b As Boolean
            Dim ext As ESRI.ArcGIS.esriSystem.IExtensionConfig


            m_enabled = False

            If (ext Is Nothing) Then
                ext = CType(m_pApp.FindExtensionByName("3D Analyst"), _
                ESRI.ArcGIS.esriSystem.IExtensionConfig)
            End If

            If (Not (ext) Is Nothing) Then
                ''the extension is installed and loaded in this app
                If (ext.State = ESRI.ArcGIS.esriSystem.esriExtensionState.esriESEnabled) Then
                    ''the extension is installed and enabled in this app
                    Return True
                Else
                    ext.State = ESRI.ArcGIS.esriSystem.esriExtensionState.esriESEnabled
                    Return True
                End If
            End If
            Return b
EH:
            Return False

        End Get
    End Property

#Region "Private procedures and functions"

    ''' <summary>
    ''' Re-derives the application, document, focus map and editor from the hook. The configuration
    ''' is loaded only if the XML has not been loaded yet, and errors are reported as number and
    ''' description in a message box.
    ''' </summary>
    Private Sub Init(ByVal hook As Object)
        On Error GoTo ErrHandler
        m_pApp = CType(hook, IApplication)
        m_pMXDoc = CType(m_pApp.Document, IMxDocument)
        m_pMap = m_pMXDoc.FocusMap
        m_pEditor = ApConfigWork.Editor
        If GeoRasNetConfig.g_bXmlLoaded = False Then
            'Initialize configuration with the macro configuration file
            Call GeoRasNetConfig.initConfig("TelnoVik.xml", False, "Ap", 0, "")
        End If
        Exit Sub

ErrHandler:
        MsgBox(CStr(Err.Number) & ", " & Err.Description)
    End Sub

#End Region
    ''' <summary>
    ''' Drives the whole batch: it validates the framework, builds the layer and field descriptions,
    ''' shows the dialog, then calls the three bridge/culvert tools in sequence on the layers that
    ''' were returned.
    ''' </summary>
    Public Sub BridgesAllWp(ByVal isilent As Integer, ByVal pApp As IApplication)
        On Error GoTo EndCommand

        Dim args As Collection
        Dim sRes As String
        Dim sErrDesc As String
        Dim pAppLayers As ApLayers
        Dim layerParams As ArrayList
        Dim commandParams As ArrayList
        Dim dlgHelper As frmBridgesAll
        Dim pAppRes As dCollection
        Dim ApplicationName As String

        Dim ishown As Integer
        ' Must run first, because the framework check and every ApConfigWork lookup below rely on
        ' the refreshed configuration.
        Call Init(pApp)

        If Not ApConfigWork.pApProgMgr Is Nothing Then
        Else
            MsgBox("ApFramework is not loaded, load the framework and try again!")
            Exit Sub
        End If

        ' Runs before the tiled and TIN preprocessing flags are read, so the branches below see
        ' the current terrain options.
        Call MiscUtil.GetPreProTerrainOptions()

        'layers to load --------------------------------------------------------------
        Dim sNamesLayers As String
        Dim sLayerIsRequired As String
        Dim sMustExist As String
        ' The tiled flag takes precedence over the TIN flag. Each string holds four
        ' comma-separated entries that are matched by position to Bridges, Stream2d, the terrain
        ' layer and Bridges3D. Across the three modes, only the terrain layer name changes.
        If Not GeoRasNetConfig.g_bIsTiledPrePro Then
            If GeoRasNetConfig.g_bIsTINPrePro Then
                sNamesLayers = "Bridges,Stream2d,TerrainTin,Bridges3D"
                sLayerIsRequired = "1,1,1,0"
                sMustExist = "0,0,0,8"
            Else
                sNamesLayers = "Bridges,Stream2d,TerrainDEM,Bridges3D"
                sLayerIsRequired = "1,1,1,0"
                sMustExist = "0,0,0,8"
            End If
        Else
            sNamesLayers = "Bridges,Stream2d,TerrainTiles,Bridges3D"
            sLayerIsRequired = "1,1,1,0"
            sMustExist = "0,0,0,8"
        End If

        'Field maps for template FC, templateFCName, checkExist, modify, 
        '  so fields must exist in the templates, 
        'fields are empty, if this layer is not there, delete it. 
        '  that is there, all of the input value is from project FC
        'createTemplate

        'Field maps for project FC, templateFCName, checkExist, modify, 
        '  so fields is from the project FC, 
        'fields are empty, if it is missing, add it. 
        ' All three input values are from project FC
        'createFld

        Dim checkExist As String
        Dim modify As String
        Dim templateFCName As String
        Dim createTemplate As String
        Dim createFld As String

        Dim sBVTTemp, sBVTRef As String


        ' The three modes differ only in the terrain entry: checkExist uses 4 for TIN, 1 for DEM
        ' and 0 for tiles, and modify uses 7 except 4 for tiles. The names in sBVTTemp, sBVTRef
        ' and createFld must stay in the same four-slot order as sNamesLayers.
        If Not GeoRasNetConfig.g_bIsTiledPrePro Then
            If GeoRasNetConfig.g_bIsTINPrePro Then
                checkExist = "0,0,4,0"
                modify = "3,3,7,3"
                templateFCName = ""
                createTemplate = ""
                sBVTTemp = "Bridges,River,TerrainTin,Bridges3D"
                sBVTRef = "Bridges/Culverts, Stream Centerline, Terrain TIN, Bridges/Culverts Profiles"
                createFld = "Bridges, StreamCenterline, TerrainTin, Bridges3D"
            Else
                checkExist = "0,0,1,0"
                modify = "3,3,7,3"
                templateFCName = ""
                createTemplate = ""
                sBVTTemp = "Bridges,River,TerrainDEM,Bridges3D"
                sBVTRef = "Bridges/Culverts, Stream Centerline, Terrain DEM, Bridges/Culverts Profiles"
                createFld = "Bridges, StreamCenterline, TerrainDEM, Bridges3D"
            End If
        Else
            checkExist = "0,0,0,0"
            modify = "3,3,4,3"
            templateFCName = ""
            createTemplate = ""
            sBVTTemp = "Bridges,River,TerrainTiles,Bridges3D"
            sBVTRef = "Bridges/Culverts, Stream Centerline, Terrain Tiles, Bridges/Culverts Profiles"
            createFld = "Bridges, StreamCenterline, TerrainTiles, Bridges3D"
        End If

        ' All ten strings are combined by position, so adding or reordering a layer means editing
        ' every string in the same slot.
        layerParams = MiscUtil.Layers2ArrayList(sNamesLayers, sLayerIsRequired, sMustExist, _
            checkExist, modify, templateFCName, createTemplate, sBVTTemp, sBVTRef, createFld)

        ApplicationName = "All Bridge/Culverts Tools"
        ' At this point ishown still holds its Integer default, so CStr(ishown) passes "0". The
        ' focus map's element name and the configuration node name are passed as well.
        commandParams = MiscUtil.Params2ArrayList(ApplicationName, GeoRasNetConfig.g_sHelpFileName, m_sHelpTopic, CStr(ishown), ApConfigWork.pApProgMgr.GetElementName(ApConfigWork.pApProgMgr.pMxDoc.FocusMap) _
                                                  , ApConfig.ConfigNodeName)

        '#################################################################
        '# extra parameters to capture by the dialog ##
        '#################################################################

        args = New Collection

        ' Each entry names a layer, then one of its fields, followed by numeric settings and three
        ' further names. The layer names must match those in sNamesLayers for the dialog to attach
        ' the fields.
        With args
            .Add("Stream2d, RiverCode, 1, 4, 16, 0, 0, RiverCode, River, RiverCode")
            .Add("Stream2d, ReachCode, 1, 4, 16, 0, 0, ReachCode, Reach, ReachCode")
            .Add("Bridges, RiverCode, 0, 4, 16, 0, 0, RiverCode, River, RiverCode")
            .Add("Bridges, ReachCode, 0, 4, 16, 0, 0, ReachCode, Reach, ReachCode")

            .Add("Stream2d, ToSta, 1, 2, 13, 4, 1, ToSta, ToSta, ToSta")
            .Add("Stream2d, FromSta, 1, 2, 13, 4, 1, FromSta, FromSta, FromSta")
            .Add("Bridges, ProfileM, 0, 2, 13, 4, 0, ProfileM, Station, ProfileM")
            'for structures
            .Add("Bridges3D, BC2DID, 0, 1, 8, 1, 0, BC2DID, BC2DID, BC2DID")
            ' The four TerrainTiles field entries are added only in tiled mode, because only that
            ' mode lists the TerrainTiles layer.
            If Not GeoRasNetConfig.g_bIsTiledPrePro Then
                'do nothing
            Else
                Call .Add("TerrainTiles, HydroID, 0, 1, 8, 0, 0, HydroID, HydroID, HydroID")
                .Add("TerrainTiles, TerrainType, 1, 0, 1, 0, 0, TerrainType, TerrainType, TerrainType")
                .Add("TerrainTiles, TileName, 1, 4, 32, 0, 0, TileName, TileName, TileName")
                .Add("TerrainTiles, TileDirectory, 1, 4, 200, 0, 0, TileDirectory, TileDirectory, TileDirectory")
            End If
        End With

        '# tool dialog construction
        dlgHelper = New frmBridgesAll
        dlgHelper.m_sHelpFileName = GeoRasNetConfig.g_sHelpFileName
        dlgHelper.m_sHelpTopic = m_sHelpTopic


        'this function must be called if the tool dialog contains any LayerComboBoxes that need to be initialized
        pAppRes = MiscUtil.GetApLayersByWrapper(ApConfigWork.pApProgMgr, layerParams, commandParams, args, dlgHelper, _
            pAppRes)

        ' A missing result and a missing layer set both cancel the batch. In the first case the
        ' message goes through ErrHandler; in the second, the ApError stored under key "1" is
        ' shown.
        If pAppRes Is Nothing Then
            sRes = "Problem with input themes.  Operation cancelled!"
            GoTo ErrHandler
        End If
        ' The wrapper returns its results keyed by the strings "0" (the chosen layers) and "1"
        ' (any error).
        pAppLayers = CType(pAppRes.GetValue(CStr(0)), ApLayers)
        If pAppLayers Is Nothing Then
            sRes = "Problem with input themes.  Operation cancelled!"
            GeoRasNetConfig.g_oAppErr = CType(pAppRes.GetValue(CStr(1)), ApError)
            If GeoRasNetConfig.g_oAppErr Is Nothing = False Then
                'dlgHelper.ShowDialog returns "20000" when the user cancels the dialog
                If GeoRasNetConfig.g_oAppErr.Message <> CStr(20000) Then
                    sErrDesc = GeoRasNetConfig.g_oAppErr.ToString()
                    MsgBox(sErrDesc & " " & sRes, vbOKOnly, ApplicationName)
                End If
            End If

        Else
            'check river and reach names
            Dim RiverNames As New clsMGeomBridgeRiverNames
            ' Each tool returns 0 on success, and 20000 is also allowed to continue. Any other
            ' code records a tool-specific message and jumps to ErrHandler, which skips the
            ' remaining tools.
            ishown = RiverNames.CalcBCRiverReachIDWk(ApConfigWork.pApProgMgr, pAppLayers, ApplicationName)
            If ishown <> 20000 Then
                If ishown <> 0 Then
                    sRes = "Error occurred in River/Reach Names tool!"
                    GoTo ErrHandler
                End If
            End If

            'Call re-sequence tool
            Dim CalcStations As New clsMGeomBridgeStations
            ' Stationing runs after the river/reach step and before elevations, so each tool works
            ' on the output of the previous one.
            ishown = CalcStations.CalcBCStationsWk(ApConfigWork.pApProgMgr, pAppLayers, ApplicationName)
            If ishown <> 20000 Then
                If ishown <> 0 Then
                    sRes = "Error occurred in Stationing tool!"
                    GoTo ErrHandler
                End If
            End If

            Dim CalcElev As New clsMGeomBridgeElev
            ' Tiled terrain uses the tile-aware elevation routine; TIN and DEM modes share the
            ' standard one.
            If Not GeoRasNetConfig.g_bIsTiledPrePro Then
                ishown = CalcElev.CalcBCElevationsWk(ApConfigWork.pApProgMgr, pAppLayers, ApplicationName)
            Else
                ishown = CalcElev.CalcBCElevationsWk4TerrainTiles(ApConfigWork.pApProgMgr, pAppLayers, ApplicationName)
            End If

            If ishown <> 20000 Then
                If ishown <> 0 Then
                    sRes = "Error occurred in Elevations tool!"
                    GoTo ErrHandler
                End If
            End If
            ' Reached only when no tool returned an error code, including the case where some
            ' tools returned 20000.
            MsgBox("Batch process on bridge/culverts tools completed successfully!", , ApplicationName)
        End If

        Exit Sub
' Passes code 20003 with the message collected in sRes, then falls through into EndCommand, so a
' second message box may follow.
ErrHandler:
        GeoRasNetConfig.ApErrorHandler(20003, ApplicationName, sRes)
EndCommand:
        ' Runtime errors enter here directly through On Error. If an application error is set and
        ' its message is not the cancel code, the current Err description is shown; otherwise the
        ' error number and description are shown.
        If Not GeoRasNetConfig.g_oAppErr Is Nothing Then
            'dlgHelper.ShowDialog returns "20000" when the user cancels the dialog
            If GeoRasNetConfig.g_oAppErr.Message = CStr(20000) Then
            Else
                sErrDesc = Err.Description
                MsgBox(sErrDesc, vbOKOnly, ApplicationName)
            End If
        Else
            MsgBox(CStr(Err.Number) & ", " & Err.Description, vbOKOnly, ApplicationName)
        End If
        Exit Sub

    End Sub
End Class
