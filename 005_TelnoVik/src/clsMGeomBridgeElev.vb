' Provides an ArcMap command that turns 2D bridge and culvert features into Z-enabled 3D features
' by draping each shape over a terrain surface and writing it into a separate output class.
' OnClick checks that the document is saved, closes any open edit session and calls
' CalcBCElevationsWp. That method picks the layer set for the terrain mode (one TIN, one DEM, or a
' tile index), lets the user match layers through frmBridgesElev, and hands the matched layers to
' one of two workers. CalcBCElevationsWk uses a single surface. CalcBCElevationsWk4TerrainTiles
' opens a raster or TIN per tile and converts only the bridges that tile contains. Both workers
' copy attributes, keep the source HydroID in BC2DID and give each new feature a fresh HydroID,
' with the unique-ID extension's events disabled for the run.
#Region "Option Statements"
Option Strict Off
Option Explicit On
#End Region

#Region "Imports Statements"
Imports esriSystem = ESRI.ArcGIS.esriSystem
Imports esriFramework = ESRI.ArcGIS.Framework
Imports esriArcMapUI = ESRI.ArcGIS.ArcMapUI
Imports esriCarto = ESRI.ArcGIS.Carto
Imports esri3DAnalyst = ESRI.ArcGIS.Analyst3D
Imports esriGeoDatabase = ESRI.ArcGIS.Geodatabase
Imports esriGeoAnalyst = ESRI.ArcGIS.GeoAnalyst
Imports esriDisplay = ESRI.ArcGIS.Display
Imports esriGeometry = ESRI.ArcGIS.Geometry
Imports esriSpatialAnalyst = ESRI.ArcGIS.SpatialAnalyst
Imports esriGeoprocessing = ESRI.ArcGIS.Geoprocessing
Imports esriDataSourcesRaster = ESRI.ArcGIS.DataSourcesRaster
Imports esriDataSourcesFile = ESRI.ArcGIS.DataSourcesFile
Imports esriEditor = ESRI.ArcGIS.Editor
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.APWR.GISXDE
Imports ESRI.APWR.ApFramework
Imports ESRI.APWR.ApFramework.ApConfigWork
Imports ESRI.APWR.ApUniqueIDMgr
Imports ESRI.APWR.ApUniqueIDMgrExt

#End Region


''' <summary>
''' ComClass publishes the command to COM under the three GUID constants below. BaseCommand supplies
''' the command plumbing that New and the overrides fill in.
''' </summary>
<ComClass(clsMGeomBridgeElev.ClassId, clsMGeomBridgeElev.InterfaceId, clsMGeomBridgeElev.EventsId)> _
Public Class clsMGeomBridgeElev
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand

#Region "COM GUIDs"
    ' These GUIDs provide the COM identity for this class
    ' and its COM interfaces. If you change them, existing
    ' clients will no longer be able to access the class.
    Public Const ClassId As String = "7ECC2029-99A6-4E7A-BB61-2B9138B75FC8"
    Public Const InterfaceId As String = "32264815-EAB7-4C50-901E-AD93194D3113"
    Public Const EventsId As String = "73555A06-88B2-4DBF-8D4D-6A97B055344A"
#End Region

    ' ****************************************************
    ' Variables global to this class are insert here
    ' ****************************************************
    Private m_pApp As esriFramework.IApplication
    ''' <summary>
    ''' Re-read from m_pApp on each click and in Init, so it follows whichever document is open when
    ''' the command runs.
    ''' </summary>
    Private m_pMXDoc As esriArcMapUI.IMxDocument
    Private m_pMap As esriCarto.IMap
    Private GeoRasNetConfig As GeoRasNetConfig
    Private m_pEditor As esriEditor.IEditor
    Private m_sHelpTopic As String
    ''' <summary>
    ''' Set by both workers on their error paths and by the tile worker when some bridges are left
    ''' unconverted. CalcBCElevationsWp shows it when a worker returns a code other than 0 or 20000.
    ''' </summary>
    Private m_errMsg As String
    Private m_lErr As Integer
    Private m_ApConfig As ApConfig
    Private m_pLayer As esriCarto.ILayer
    Private m_pInputGDS As esriGeoDatabase.IGeoDataset
    ''' <summary>
    ''' Holds the TIN dataset when a TIN surface is in use. PolygonToMultiPatch receives it as its
    ''' ITinAdvanced2 argument, so the multipatch path depends on it being a TIN.
    ''' </summary>
    Private m_pInputSurfGDS As esriGeoDatabase.IGeoDataset
    ''' <summary>
    ''' The output class. Its ShapeType decides whether the multipatch path or the InterpolateShape
    ''' path is taken.
    ''' </summary>
    Private m_pOutFClass As esriGeoDatabase.IFeatureClass
    ''' <summary>
    ''' Found through the editor in each worker. Its events are switched off with DisableEvent(True)
    ''' before features are created, and switched back on at every exit of the workers and again in
    ''' CalcBCElevationsWp.
    ''' </summary>
    Private m_pUniqueIDExt As UniqueIDMgr
    Private m_bIsTerrainTiled As Boolean
    ''' <summary>
    ''' Taken from the extension's UniqueIDServer when the extension is loaded. Otherwise it is
    ''' created through its ProgID, so new HydroIDs can be requested either way.
    ''' </summary>
    Private pUIDGen As ApUIDGen

    ''' <summary>
    ''' COM registration hooks that add the class to the ArcMap command category from
    ''' ESRI.ArcGIS.ADF.CATIDs, or remove it from that category.
    ''' </summary>
    <ComRegisterFunction()> _
    Public Shared Sub Reg(ByVal regKey As String)
        MxCommands.Register(regKey)
    End Sub
    <ComUnregisterFunction()> _
    Public Shared Sub Unreg(ByVal regKey As String)
        MxCommands.Unregister(regKey)
    End Sub

    ''' <summary>
    ''' Fills the BaseCommand fields that ArcMap shows for the command. A failure here is reported
    ''' in a message box rather than thrown, so COM creation of the command still completes.
    ''' </summary>
    Public Sub New()
        Try
            Me.m_caption = "Elevations"
            Me.m_category = "GeoRasNet"
            Me.m_message = "Elevations"
            Me.m_toolTip = "Elevations"
            Me.m_name = "Elevations"
            Me.m_helpID = 32
            Me.m_helpFile = GeoRasNetConfig.g_sHelpFileName
        Catch ex As Exception
            MsgBox("ApCommand construction failure: " + ex.Message, MsgBoxStyle.Exclamation, "Warning")
        Finally
        End Try
    End Sub

    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try
            ' Only an ArcMap application hook is accepted. For any other host m_pApp stays
            ' Nothing, and the later calls that use it (Enabled, OnClick) would fail.
            If TypeOf hook Is esriArcMapUI.IMxApplication Then
                m_pApp = hook
                m_pMXDoc = m_pApp.Document
                Call GeoRasNetConfig.initConfig("TelnoVik.xml", False, "Ap", 0, "")
            End If
        Catch ex As Exception
            ApConfigBasic.ShowMsg("ApCommand creation failure: " + ex.Message, MsgBoxStyle.Exclamation, "Warning", False, -1)
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Entry point for the button. It requires a saved document, closes an open edit session, then
    ''' runs the silent flag 0 path of CalcBCElevationsWp so success and error messages are shown.
    ''' </summary>
    Public Overrides Sub OnClick()
        Try
            Call GeoRasNetConfig.initConfig("TelnoVik.xml", False, "Ap", 0, "")
            m_pMXDoc = m_pApp.Document
            m_pMap = m_pMXDoc.FocusMap
            Dim bSaved As Boolean
            ' IsDocumentSaved gets the prompt text and the tooltip as the message title. When it
            ' returns False the click ends with nothing changed.
            bSaved = ApConfigWork.apProgMgr.pUtils.IsDocumentSaved(m_pApp, "Please save the ArcMap document before continuing.", Me.m_toolTip, False)
            If Not bSaved Then Exit Sub

            m_pMXDoc = m_pApp.Document
            m_pMap = m_pMXDoc.FocusMap
            m_pEditor = ApConfigWork.Editor
            If GeoRasNetConfig.g_bXmlLoaded = False Then
                Call GeoRasNetConfig.initConfig("TelnoVik.xml", False, "Ap", 0, "")
            End If
            ' pApProgMgr is the framework manager the rest of the command relies on. Without it
            ' neither the help topic nor the layer dialog can be reached, so the click ends
            ' quietly.
            If pApProgMgr Is Nothing Then Exit Sub
            m_sHelpTopic = CStr(pApProgMgr.GetFunctionParam(ApConfig.ConfigNodeName(""), "BridgesCulvertsElevations", pApProgMgr.GetResString(ApKeyConstants.HelpTopic_HTM), "", ""))
            ' Falls back to the caption when the configuration has no help topic for the function.
            ' For example, an empty setting gives "Elevations".
            m_sHelpTopic = IIf(m_sHelpTopic = "", m_caption, m_sHelpTopic)
            ' The workers open their own edit session on the output workspace, so any session
            ' already running is saved or discarded here by the user's choice before they start.
            If m_pEditor.EditState = esriEditor.esriEditState.esriStateEditing Then
                If MsgBox("Do you want to save edits?", MsgBoxStyle.YesNo, _
                "Assign River/ReachID to XS Cutlines") = MsgBoxResult.Yes Then
                    m_pEditor.StopEditing(True)
                Else
                    m_pEditor.StopEditing(False)
                End If
            End If


            Dim m_iRes As Integer
            ' Silent flag 0 means Init is not called again and the result message boxes are shown.
            ' The returned code is not used here; the view is refreshed either way.
            m_iRes = CalcBCElevationsWp(0, m_pApp)
            pApProgMgr.pMxDoc.ActiveView.Refresh()
        Finally

        End Try
    End Sub

    ''' <summary>
    ''' Enabled depends only on the 3D Analyst extension. A found extension that is not enabled is
    ''' switched on and the command reports enabled. A missing extension or any error gives False.
    ''' </summary>
    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            Dim exten As esriSystem.IExtensionConfig

            ' set return code to disabled by default
            Const bEnabledReset As Boolean = False

            On Error GoTo errorHandler

            m_enabled = False

            ' get extension with help of the FindExtensionByName function
            If exten Is Nothing Then exten = m_pApp.FindExtensionByName("3D Analyst")

            ' if we got the extension then we can set the state
            If Not (exten Is Nothing) Then

                ' check if extension is enabled
                If (exten.State = esriSystem.esriExtensionState.esriESEnabled) Then
                    Return True
                Else
                    ' if not enabled then turn it on
                    exten.State = esriSystem.esriExtensionState.esriESEnabled
                    Return True
                End If
            End If

            ' if we get this far then the extension was not found
            Return bEnabledReset
' Any runtime error while looking up or enabling the extension lands here and disables the
' command.
errorHandler:
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Shared setup for the workers and for silent runs. It binds the application, document, focus
    ''' map and editor, and loads the XML configuration once. Errors are shown as "number,
    ''' description".
    ''' </summary>
    Private Sub Init(ByVal hook As Object)
        On Error GoTo errorHandler
        m_pApp = hook
        m_pMXDoc = m_pApp.Document
        m_pMap = m_pMXDoc.FocusMap
        m_pEditor = ApConfigWork.Editor
        If GeoRasNetConfig.g_bXmlLoaded = False Then
            Call GeoRasNetConfig.initConfig("TelnoVik.xml", False, "Ap", 0, "")
        End If

        Exit Sub
errorHandler:
        MsgBox(CStr(Err.Number & ", " & Err.Description))
    End Sub

    ''' <summary>
    ''' Orchestrates one run. It builds the layer description strings for the current terrain mode,
    ''' shows the layer-matching dialog, and dispatches to the single-surface or tiled worker.
    ''' Return codes: 0 success, 20000 already handled (no message), other values are errors. With
    ''' isilent 1 it first calls Init, and with isilent 0 it reports the outcome in a message box.
    ''' </summary>
    Public Function CalcBCElevationsWp(ByVal isilent As Integer, ByVal pApp As esriFramework.IApplication) As Integer
        On Error GoTo ErrHandler
        Dim msg As String
        Dim lstrLayers As String
        Dim lsCnstParamValues As String
        Dim lsPreDefinedValues As String
        Dim lsCtrlTitleParamValues As String
        Dim lsLayerTypeValues As String
        Dim FilterLayersElements As String
        Dim lsSelectedFeatures As String
        Dim lsRequiredLayers As String
        Dim ReqLayerNames As String
        Dim lsGeoProcDLayerNames As String
        Dim cLayer2BChecked As Microsoft.VisualBasic.Collection
        Dim pColApLayers As ApFramework.dCollection
        Dim pApLayer As ApFramework.ApLayers
        Dim pColApLayerPairs As dCollection

        ' Silent callers pass their own application object, so Init binds it before anything reads
        ' m_pApp or m_pEditor.
        If isilent = 1 Then Call Init(pApp)
        If pApProgMgr Is Nothing Then
            MsgBox("ApFramework is not loaded, load the framework and try again!")
            Exit Function
        End If
        ' g_bIsTiledPrePro and g_bIsTINPrePro are read only after this call, and together they
        ' choose among three terrain modes: tiled, TIN and DEM.
        Call GetPreProTerrainOptions()

        ' Each description string is a comma-separated list with one entry per layer, in the same
        ' order: bridges, terrain, 3D bridges. The three modes differ only in the terrain tag
        ' name.
        If GeoRasNetConfig.g_bIsTiledPrePro = False Then
            If GeoRasNetConfig.g_bIsTINPrePro = True Then
                lstrLayers = "Bridges," & "TerrainTin," & "Bridges3D"
                lsCnstParamValues = "1,1,0"
                lsPreDefinedValues = "0,0,8"
            Else
                lstrLayers = "Bridges," & "TerrainDEM," & "Bridges3D"
                lsCnstParamValues = "1,1,0"
                lsPreDefinedValues = "0,0,8"
            End If
        Else
            lstrLayers = "Bridges," & "TerrainTiles," & "Bridges3D"
            lsCnstParamValues = "1,1,0"
            lsPreDefinedValues = "0,0,8"
        End If

        ' Second set of per-layer lists for the same three modes. The tiled mode differs in the
        ' terrain's control-title and layer-type entries, and the required-layer tags and display
        ' names change with the mode.
        If GeoRasNetConfig.g_bIsTiledPrePro = False Then
            If GeoRasNetConfig.g_bIsTINPrePro = True Then
                lsCtrlTitleParamValues = "0,4,0"
                lsLayerTypeValues = "3,7,3"
                FilterLayersElements = ""
                lsSelectedFeatures = ""
                lsRequiredLayers = "Bridges,TerrainTin,Bridges3D"
                ReqLayerNames = "Bridges/Culverts, Terrain TIN, Bridges/Culverts Profiles"
                lsGeoProcDLayerNames = "Bridges, TerrainTin, Bridges3D"
            Else
                lsCtrlTitleParamValues = "0,1,0"
                lsLayerTypeValues = "3,7,3"
                FilterLayersElements = ""
                lsSelectedFeatures = ""
                lsRequiredLayers = "Bridges,TerrainDEM,Bridges3D"
                ReqLayerNames = "Bridges/Culverts, Terrain DEM, Bridges/Culverts Profiles"
                lsGeoProcDLayerNames = "Bridges, TerrainDEM, Bridges3D"
            End If
        Else
            lsCtrlTitleParamValues = "0,0,0"
            lsLayerTypeValues = "3,4,3"
            FilterLayersElements = ""
            lsSelectedFeatures = ""
            lsRequiredLayers = "Bridges,TerrainTiles,Bridges3D"
            ReqLayerNames = "Bridges/Culverts, Terrain Tiles, Bridges/Culverts Profiles"
            lsGeoProcDLayerNames = "Bridges, TerrainTiles, Bridges3D"
        End If

        ' Layers2ArrayList packs the parallel lists into one layer specification per layer for
        ' GetApLayersByWrapper.
        Dim m_cLayer As ArrayList = Layers2ArrayList(lstrLayers, lsCnstParamValues, lsPreDefinedValues, _
                                              lsCtrlTitleParamValues, lsLayerTypeValues, FilterLayersElements, lsSelectedFeatures, _
                                             lsRequiredLayers, ReqLayerNames, lsGeoProcDLayerNames)

        Dim m_sTitle As String = "Bridge and Culvert Profiles"
        Dim pElementName As String = pApProgMgr.GetElementName(pApProgMgr.pMxDoc.FocusMap)
        ' Dialog parameters: the title, help file and topic, the map's element name and the
        ' configuration node used to look up stored layer choices.
        Dim Param2Forms As ArrayList = Params2ArrayList(m_sTitle, GeoRasNetConfig.g_sHelpFileName, m_sHelpTopic, CStr(0), pElementName, ApConfig.ConfigNodeName(""))

        ' Each entry is one field to check, as "layer tag, field tag, then numeric settings, then
        ' field names". The four TerrainTiles fields are required only in tiled mode, where the
        ' tiled worker reads TileName, TileDirectory and TerrainType from every tile feature.
        cLayer2BChecked = New Microsoft.VisualBasic.Collection
        With cLayer2BChecked
            .Add("Bridges, HydroID, 1, 1, 8, 0, 0, HydroID, HydroID, HydroID")
            .Add("Bridges3D, BC2DID, 0, 1, 8, 1, 0, BC2DID, BC2DID, BC2DID")
            If GeoRasNetConfig.g_bIsTiledPrePro = True Then
                .Add("TerrainTiles, HydroID, 0, 1, 8, 0, 0, HydroID, HydroID, HydroID")
                .Add("TerrainTiles, TerrainType, 1, 0, 1, 0, 0, TerrainType, TerrainType, TerrainType")
                .Add("TerrainTiles, TileName, 1, 4, 32, 0, 0, TileName, TileName, TileName")
                .Add("TerrainTiles, TileDirectory, 1, 4, 200, 0, 0, TileDirectory, TileDirectory, TileDirectory")
            End If
        End With

        ' The dialog gets the same help file and topic as the command before it is handed to
        ' GetApLayersByWrapper.
        Dim frm As New frmBridgesElev
        frm.m_sHelpFileName = GeoRasNetConfig.g_sHelpFileName
        frm.m_sHelpTopic = m_sHelpTopic
        ' The returned collection is keyed by strings: "0" holds the matched ApLayers, or Nothing
        ' on cancel or failure; "1" holds the error object, which is read only when "0" is empty.
        pColApLayerPairs = GetApLayersByWrapper(pApProgMgr, m_cLayer, Param2Forms, cLayer2BChecked, frm, pColApLayers)
        If pColApLayerPairs Is Nothing Then
            msg = "Problem with input themes.  Operation cancelled!"
            GeoRasNetConfig.ApErrorHandler(20001, "Elevations", msg)
            GoTo ErrHandler
        Else
            ' An empty "0" entry means the user cancelled or the layers failed checks.
            pApLayer = pColApLayerPairs.GetValue(CStr(0))
            If pApLayer Is Nothing Then
                msg = "Problem with input themes.  Operation cancelled!"
                ' An error object whose Message is "20000" marks a case that was already reported
                ' or a plain cancel, so only other errors get a message box here.
                GeoRasNetConfig.g_oAppErr = pColApLayerPairs.GetValue(CStr(1))
                If Not (GeoRasNetConfig.g_oAppErr Is Nothing) Then
                    If GeoRasNetConfig.g_oAppErr.Message <> CStr(20000) Then
                        Dim atmp As String = GeoRasNetConfig.g_oAppErr.ToString()
                        MsgBox(atmp + " " + msg, MsgBoxStyle.OkOnly, m_sTitle)
                    End If
                End If
            Else
                Dim irtn As Integer
                If GeoRasNetConfig.g_bIsTiledPrePro = False Then
                    ' Tiled mode needs the per-tile worker; TIN and DEM modes share the
                    ' single-surface worker, which picks its surface from g_bIsTINPrePro.
                    irtn = CalcBCElevationsWk(pApProgMgr, pApLayer, m_sTitle)
                Else
                    irtn = CalcBCElevationsWk4TerrainTiles(pApProgMgr, pApLayer, m_sTitle)
                End If
                CalcBCElevationsWp = irtn
                ' A worker result of 20000 means the run ended with a case marked as already
                ' handled (for example an Esc cancel), so nothing more is shown. For example, a
                ' worker returning 0 shows the success box, and -99 from the tiled worker shows
                ' its m_errMsg.
                If irtn <> 20000 Then
                    If isilent = 0 Then
                        If irtn = 0 Then
                            MsgBox("Bridges/Culverts converted to 3D layer successfully!", _
                                MsgBoxStyle.OkOnly, m_sTitle)
                        Else
                            MsgBox(m_errMsg, MsgBoxStyle.OkOnly, m_sTitle)
                        End If
                    End If
                End If
            End If
        End If
        ' On the normal path Err.Number is 0, so the worker's code is returned to callers.
        If Err.Number <> 0 Then CalcBCElevationsWp = Err.Number
        If Not m_pUniqueIDExt Is Nothing Then
            m_pUniqueIDExt.DisableEvent(False)
        End If
        Exit Function

ErrHandler:
        ' Reached from runtime errors and from the input-layer failure above. The extension's
        ' events are switched back on here as well, since a worker may have turned them off before
        ' raising.
        CalcBCElevationsWp = Err.Number
        If Not m_pUniqueIDExt Is Nothing Then
            m_pUniqueIDExt.DisableEvent(False)
        End If
        If Not (GeoRasNetConfig.g_oAppErr Is Nothing) Then
            If GeoRasNetConfig.g_oAppErr.Message <> CStr(20000) Then
                Dim atmp As String = Err.Description
                MsgBox(atmp, MsgBoxStyle.OkOnly, m_sTitle)
            End If
        Else
            MsgBox(Err.Number & ", " & Err.Description, MsgBoxStyle.OkOnly, m_sTitle)
        End If
    End Function

    ''' <summary>
    ''' Converts every bridge feature against one surface, either the TIN layer's dataset or band 0
    ''' of the DEM wrapped as a RasterSurface. It writes one 3D feature per bridge whose
    ''' interpolation succeeds, inside its own edit session on the output workspace. It returns 0 on
    ''' success, otherwise Err.Number or the local lErrCode, and leaves an error text in m_errMsg.
    ''' </summary>
    Public Function CalcBCElevationsWk(ByVal pApProgMgr As ApProgworkMgr, _
                        ByVal cApLayers As ApFramework.ApLayers, ByVal sTitle As String) As Integer
        On Error GoTo ErrHandler
        Dim pMouseCursor As esriFramework.IMouseCursor
        Dim strMsg As String
        Dim lErrCode As Integer
        Dim lFldCount As Integer
        Dim pFldIdxArray As esriSystem.ILongArray
        ' Binds the framework's application again so m_pApp, m_pMXDoc and m_pEditor are set even
        ' when the worker is called directly rather than through OnClick.
        Init(ApConfigWork.pApProgMgr.pApp)
        ' The wait cursor is used only when debugging is off. The same check guards SetCursor
        ' below, so the two must stay paired.
        If GeoRasNetConfig.g_iRunDebug = DebugFlag.DebugOff Then
            pMouseCursor = New esriFramework.MouseCursor
        End If
        If cApLayers Is Nothing Then
            lErrCode = 20003
            strMsg = "Problem with the input layers,Operation cancelled!"
            GoTo ErrMsgHandler
        End If
        If cApLayers.Count = 0 Then
            lErrCode = 20003
            strMsg = "Problem with input layers,Operation cancelled!"
            GoTo ErrMsgHandler
        End If

        Dim pApLayer As ApLayer
        Dim i As Integer = 0
        ' At a debug level above zero, every matched layer and its settings are listed in one
        ' message box before any work starts.
        If pApProgMgr.pUtils.ProgDebugLevel > 0 Then
            For Each pApLayer In cApLayers.Values
                i = i + 1
                strMsg = strMsg & "Layer" & CStr(i) & "=" & pApLayer.TagName & vbCrLf
                strMsg = strMsg & pApLayer.ToString("  ") & vbCrLf
            Next
            MsgBox(strMsg, MsgBoxStyle.OkOnly, sTitle)
        End If

        If (GeoRasNetConfig.g_iRunDebug = DebugFlag.DebugOff) Then
            pMouseCursor.SetCursor(2)
        End If
        Dim uid As New esriSystem.UID
        Dim strGuid As String = "ESRI.APWR.ApUniqueIDMgrExt.UniqueIDMgr"
        uid.Value = strGuid
        ' With the extension present, its events are turned off so that creating features here
        ' does not trigger its own ID handling, and its ID server is reused for the HydroID
        ' request below.
        m_pUniqueIDExt = m_pEditor.FindExtension(uid)
        If Not m_pUniqueIDExt Is Nothing Then
            m_pUniqueIDExt.DisableEvent(True)
            pUIDGen = m_pUniqueIDExt.UniqueIDServer
        Else
            pUIDGen = CreateObject("ESRI.APWR.ApUniqueIDMgr.ApUIDGen")
        End If


        m_pApp.StatusBar.Message(0) = "Converting Bridges/Culverts features ..."
        Dim pApBridgeLayer, pApB3DLayer As ApLayer
        Dim pGLayerBridge, pGLayer3DB As esriCarto.IFeatureLayer
        Dim pGCBridge, pGC3DB As esriGeoDatabase.IFeatureClass
        ' The layer tags used here must match the tags built in CalcBCElevationsWp ("Bridges",
        ' "Bridges3D", "TerrainTin", "TerrainDEM").
        pApBridgeLayer = cApLayers.GetApLayerByTagName("Bridges")
        pGLayerBridge = pApBridgeLayer.pLayer
        If Not pGLayerBridge.Valid Then
            lErrCode = 20003
            strMsg = "Bridge layer is invalid."
            GoTo ErrMsgHandler

        End If
        pGCBridge = pGLayerBridge.FeatureClass
        If pGCBridge.FeatureCount(Nothing) = 0 Then
            lErrCode = 20003
            strMsg = "No features found in bridge layer."
            GoTo ErrMsgHandler
        End If
        Dim pApField2D As ApFramework.ApField
        pApField2D = pApBridgeLayer.Fields.GetApFieldByTagName("HydroID")
        Dim iFieldIdx As Integer = pGCBridge.FindField(pApField2D.Name)
        ' CheckHydroID returns 0 when all HydroIDs are usable and -99 when they are invalid as a
        ' whole. Any other value is the OID of a feature with a null HydroID and is quoted in the
        ' message. For example, 17 gives "feature OID 17 is null."
        Dim lIndex As Integer = CheckHydroID(pGCBridge, iFieldIdx)
        If lIndex <> 0 Then
            If lIndex = -99 Then
                lErrCode = 20003
                strMsg = "HydroID for bridge/culvert features are invalid."
            Else
                lErrCode = 20003
                strMsg = "HydroID for bridge/culvert feature OID " & CStr(lIndex) & " is null."
            End If
            GoTo ErrMsgHandler
        End If
        pApB3DLayer = cApLayers.GetApLayerByTagName("Bridges3D")
        pGLayer3DB = pApB3DLayer.pLayer
        pGC3DB = pGLayer3DB.FeatureClass
        ' The output layer gets a grey line symbol before conversion; AssignSymbol swallows its
        ' own errors.
        AssignSymbol(pGLayer3DB)

        m_pInputGDS = pGCBridge
        m_pOutFClass = pGC3DB

        Dim pC2 As esriGeoDatabase.ISurface
        ' TIN mode keeps the dataset in m_pInputSurfGDS as well, because the multipatch path needs
        ' it as a TIN, not just as an ISurface.
        If GeoRasNetConfig.g_bIsTINPrePro = True Then
            Dim pApTinLayer As ApLayer
            pApTinLayer = cApLayers.GetApLayerByTagName("TerrainTin")
            Dim pGLayerTin As esriCarto.ITinLayer
            pGLayerTin = pApTinLayer.pLayer
            m_pInputSurfGDS = pGLayerTin.Dataset
            pC2 = m_pInputSurfGDS
        Else
            Dim pApDemLayer As ApLayer
            pApDemLayer = cApLayers.GetApLayerByTagName("TerrainDEM")
            Dim pGLayerDem As esriCarto.IRasterLayer
            pGLayerDem = pApDemLayer.pLayer
            Dim pRaster3D As esri3DAnalyst.IRasterSurface
            Dim pRaster As esriGeoDatabase.IRaster
            pRaster = pGLayerDem.Raster
            pRaster = pGLayerDem.Raster
            ' A raster layer is not itself a surface, so its first band is wrapped in a
            ' RasterSurface to give InterpolateShape an ISurface.
            pRaster3D = New esri3DAnalyst.RasterSurface
            Dim pRasterBC As esriDataSourcesRaster.IRasterBandCollection
            pRasterBC = pRaster
            pRaster3D.RasterBand = pRasterBC.Item(0)
            pC2 = pRaster3D
        End If


        Dim pWS As esriGeoDatabase.IWorkspace
        pWS = CType(pGC3DB, esriGeoDatabase.IDataset).Workspace
        Dim pGC As esriGeoDatabase.IFeatureClass = pGCBridge
        ' Matching fields are added to the output class before the edit session opens, since
        ' ArcGIS does not allow schema changes inside an edit session. The field-by-name copy in
        ' the loop depends on these fields existing.
        Call dbUtil.CopyFeatureClassFields(pGC, m_pOutFClass, lFldCount, pFldIdxArray)
        m_pEditor.StartEditing(pWS)

        Dim pFCursor As esriGeoDatabase.IFeatureCursor
        ' A non-recycling cursor over all bridge features; each feature is processed in cursor
        ' order, and that order decides which new HydroID it receives.
        pFCursor = pGC.Search(Nothing, False)
        Dim pFeat As esriGeoDatabase.IFeature
        pFeat = pFCursor.NextFeature

        Dim eGeomType As esriGeometry.esriGeometryType = m_pOutFClass.ShapeType

        ' The multipatch path needs an ITinAdvanced2 and a multipatch output class, so it is taken
        ' only for multipatch output over a TIN. Raster surfaces, line and polygon output go
        ' through InterpolateShape.
        Dim bMultPatch As Boolean = eGeomType = esriGeometry.esriGeometryType.esriGeometryMultiPatch And TypeOf pC2 Is esriGeoDatabase.ITin

        ' The cancel tracker lets Esc stop the loop. On cancel the code is 20000 and the edit
        ' session is discarded by the error path.
        Dim pTrackCancel As esriSystem.ITrackCancel
        pTrackCancel = New esriDisplay.CancelTracker
        Dim pStatusBar As esriSystem.IStatusBar
        Dim pStepPro As esriSystem.IStepProgressor
        pStatusBar = m_pApp.StatusBar
        pStepPro = pStatusBar.ProgressBar
        pStepPro.Show()

        Dim pTable As esriGeoDatabase.ITable
        pTable = pGCBridge
        ' The progress bar range is the bridge row count and it advances one step per feature,
        ' whether or not that feature yields a 3D shape.
        Dim iRowNum As Integer = pTable.RowCount(Nothing)
        If iRowNum > 0 Then
            pStepPro.MaxRange = iRowNum
            pStepPro.MinRange = 0
            pStepPro.Message = "Converting Bridges/Culverts features from 2D to 3D..."
            pStepPro.StepValue = 1
            pStepPro.Position = 0
        End If


        Dim pFCShape As String = pGC3DB.ShapeFieldName
        Dim pFlds As esriGeoDatabase.IFields = pGC3DB.Fields
        Dim iShape As Integer = pFlds.FindField(pFCShape)
        Dim pField As esriGeoDatabase.IField = pFlds.Field(iShape)
        Dim pGeomDef As esriGeoDatabase.IGeometryDef = pField.GeometryDef
        ' The output shape field must carry Z values. Without them the run stops before any
        ' feature is written, and the open edit session is discarded on the error path.
        If pGeomDef.HasZ = False Then
            lErrCode = 20003
            strMsg = "HasZ is false for 3D cross-section feature class!" + vbCrLf + _
                "Operation terminated."
            GoTo ErrMsgHandler
        End If
        Dim lFtrCt As Integer = pGCBridge.FeatureCount(Nothing)
        Dim adOIDs(1) As Double
        ' Requests one new HYDROID per bridge feature into adOIDs. The loop hands them out by
        ' processing position, so the n-th feature read takes adOIDs(n - 1).
        pUIDGen.GetUniqueIDs(pGCBridge.AliasName, pGCBridge, lFtrCt, adOIDs, "HYDROID", "", "")

        Dim pFldsF3D As esriGeoDatabase.IFields = pGCBridge.Fields
        Dim pFldsT3D As esriGeoDatabase.IFields = pGC3DB.Fields
        Dim sHydroIDNm As String
        Dim iHIndex2B, iHIndex3B As Integer
        sHydroIDNm = pApBridgeLayer.Fields.GetApFieldByTagName("HydroID").Name
        ' iHIndex3B is the output column that stores the source bridge's HydroID (BC2DID).
        ' iHIndex2B is the output's own HydroID column, found by the bridge layer's HydroID field
        ' name.
        iHIndex3B = pFldsT3D.FindField(pApB3DLayer.Fields.GetApFieldByTagName("BC2DID").Name)
        iHIndex2B = pFldsT3D.FindField(sHydroIDNm)
        Dim iStrmCh As Integer = 0
        Dim pZAware As esriGeometry.IZAware
        Do Until pFeat Is Nothing
            If Not pTrackCancel.Continue Then
                lErrCode = 20000
                strMsg = "Operation cancelled by the user!"
                GoTo ErrMsgHandler
            End If
            iStrmCh = iStrmCh + 1
            pStepPro.Step()
            pStepPro.Message = "Processing Bridges/Culverts " & CStr(iStrmCh) & " ... Hit Esc to Cancel"
            Dim pias3D As esriGeometry.IGeometry
            ' Multipatch output over a TIN builds a surface-following multipatch. All other cases
            ' drape the 2D shape with InterpolateShape, and CheckDirectionOnGeometry then returns
            ' the geometry that is stored.
            If bMultPatch Then
                pias3D = PolygonToMultiPatch(CType(pFeat.Shape, esriGeometry.IPolygon), m_pInputSurfGDS)
            Else
                pias3D = InterpolateShape(pC2, pFeat.Shape)
                If Not (pias3D Is Nothing) Then
                    pias3D = CheckDirectionOnGeometry(pFeat.Shape, pias3D, m_pMXDoc)
                End If
            End If

            ' A shape that could not be made 3D (Nothing) creates no output feature. Its counter
            ' position is still used up, so its new HydroID slot goes unassigned.
            If Not (pias3D Is Nothing) Then
                pZAware = pias3D
                pZAware.ZAware = True
                Dim pFeatureT As esriGeoDatabase.IFeature
                pFeatureT = pGC3DB.CreateFeature
                pFeatureT.Shape = pias3D
                Dim m As Integer
                For m = 0 To pFldsF3D.FieldCount - 1
                    Dim pFldName As String = pFldsF3D.Field(m).Name
                    ' Geometry, OID and the length and area fields are skipped because the
                    ' geodatabase maintains them; every other source value is copied to the output
                    ' field of the same name.
                    If pFldsF3D.Field(m).Type <> esriGeoDatabase.esriFieldType.esriFieldTypeGeometry And pFldsF3D.Field(m).Type <> esriGeoDatabase.esriFieldType.esriFieldTypeOID _
                    And pFldName <> "Shape_Length" And pFldName <> "Shape_Area" And pFldName <> "SHAPE.LEN" And pFldName <> "SHAPE.AREA" Then
                        ' For the HydroID field this first copies the source value into the output
                        ' HydroID. The next lines keep that value in BC2DID and then replace the
                        ' output HydroID with 0 or a new ID.
                        pFeatureT.Value(pFldsT3D.FindField(pFldName)) = pFeat.Value(m)
                        If UCase(pFldName) = UCase(sHydroIDNm) Then
                            pFeatureT.Value(iHIndex3B) = pFeat.Value(m)
                            ' Trace: the third feature read has iStrmCh 3. If adOIDs has at least
                            ' 3 entries, its HydroID becomes CInt(adOIDs(2)); otherwise it stays
                            ' 0.
                            pFeatureT.Value(iHIndex2B) = 0
                            If adOIDs.Length >= iStrmCh Then
                                pFeatureT.Value(iHIndex2B) = CInt(adOIDs(iStrmCh - 1))
                            End If
                        End If
                    End If
                Next
                ' Each output feature is stored one at a time inside the edit session opened
                ' above.
                pFeatureT.Store()
            End If
            pFeat = pFCursor.NextFeature
        Loop
        If Not pFCursor Is Nothing Then
            MiscUtil.ReleaseComObject(pFCursor)
            pFCursor = Nothing
        End If
        ' Saves the edit session once all features are written.
        m_pEditor.StopEditing(True)
        Dim bReturn As Boolean = VerifyUniqueHydroID(pGC3DB, iHIndex3B, iHIndex2B)

        ' On the normal path Err.Number is 0, so the worker reports success.
        CalcBCElevationsWk = Err.Number
        pStepPro.Hide()

        If Not m_pUniqueIDExt Is Nothing Then
            m_pUniqueIDExt.DisableEvent(False)
        End If

        Exit Function
ErrMsgHandler:
        ' Logic failures come here with strMsg set, are reported through ApErrorHandler, and then
        ' fall through into the shared cleanup below.
        GeoRasNetConfig.ApErrorHandler(20003, "CalcBCElevationsWk", strMsg)
ErrHandler:
        If Not pFCursor Is Nothing Then
            MiscUtil.ReleaseComObject(pFCursor)
            pFCursor = Nothing
        End If
        If Not m_pUniqueIDExt Is Nothing Then
            m_pUniqueIDExt.DisableEvent(False)
        End If
        ' When no runtime error is pending the local code is returned. Trace: an Esc cancel sets
        ' lErrCode 20000, Err.Number stays 0, and the worker returns 20000, which
        ' CalcBCElevationsWp does not report again.
        CalcBCElevationsWk = Err.Number
        If CalcBCElevationsWk = 0 Then CalcBCElevationsWk = lErrCode
        If Not pStepPro Is Nothing Then pStepPro.Hide()
        ' Any session still open at failure is stopped without saving, so a failed run leaves no
        ' partial output.
        If m_pEditor.EditState <> esriEditor.esriEditState.esriStateNotEditing Then
            m_pEditor.StopEditing(False)
        End If
        ' m_errMsg is the text CalcBCElevationsWp shows for a non-zero result other than 20000.
        If Not (GeoRasNetConfig.g_oAppErr Is Nothing) Then
            If GeoRasNetConfig.g_oAppErr.Message <> CStr(20000) Then
                Dim atmp As String = Err.Description
                m_errMsg = atmp
            End If
        Else
            m_errMsg = CStr(Err.Number & ", " & Err.Description)
        End If
    End Function

    ''' <summary>
    ''' Tiled variant: it walks the tile index, opens each tile as a raster GRID (TerrainType 0) or
    ''' a TIN, and converts the bridges that the tile's outline contains. A bridge is processed at
    ''' most once across tiles. It returns -99 with a message when fewer bridges were converted than
    ''' exist, and otherwise follows the same codes and cleanup as CalcBCElevationsWk.
    ''' </summary>
    Public Function CalcBCElevationsWk4TerrainTiles(ByVal pApProgMgr As ApProgworkMgr, _
                        ByVal cApLayers As ApFramework.ApLayers, ByVal sTitle As String) As Integer
        On Error GoTo ErrHandler
        Dim pMouseCursor As esriFramework.IMouseCursor
        Dim strMsg As String
        Dim lErrCode As Integer
        Dim lFldCount As Integer
        Dim pFldIdxArray As esriSystem.ILongArray
        ' Keyed by the OID as a string. It records bridges already processed so that a bridge
        ' found again by a later overlapping tile is skipped.
        Dim cDone As New Microsoft.VisualBasic.Collection
        Init(ApConfigWork.pApProgMgr.pApp)
        If GeoRasNetConfig.g_iRunDebug = DebugFlag.DebugOff Then
            pMouseCursor = New esriFramework.MouseCursor
        End If
        If cApLayers Is Nothing Then
            lErrCode = 20003
            strMsg = "Problem with the input layers,Operation cancelled!"
            GoTo ErrMsgHandler
        End If
        If cApLayers.Count = 0 Then
            lErrCode = 20003
            strMsg = "Problem with input layers,Operation cancelled!"
            GoTo ErrMsgHandler
        End If

        Dim pApLayer As ApLayer
        Dim i As Integer = 0
        If pApProgMgr.pUtils.ProgDebugLevel > 0 Then
            For Each pApLayer In cApLayers.Values
                i = i + 1
                strMsg = strMsg & "Layer" & CStr(i) & "=" & pApLayer.TagName & vbCrLf
                strMsg = strMsg & pApLayer.ToString("  ") & vbCrLf
            Next
            MsgBox(strMsg, MsgBoxStyle.OkOnly, sTitle)
        End If

        If (GeoRasNetConfig.g_iRunDebug = DebugFlag.DebugOff) Then
            pMouseCursor.SetCursor(2)
        End If
        Dim uid As New esriSystem.UID
        Dim strGuid As String = "ESRI.APWR.ApUniqueIDMgrExt.UniqueIDMgr"
        uid.Value = strGuid
        m_pUniqueIDExt = m_pEditor.FindExtension(uid)
        If Not m_pUniqueIDExt Is Nothing Then
            m_pUniqueIDExt.DisableEvent(True)
            pUIDGen = m_pUniqueIDExt.UniqueIDServer
        Else
            pUIDGen = CreateObject("ESRI.APWR.ApUniqueIDMgr.ApUIDGen")
        End If

        m_pApp.StatusBar.Message(0) = "Converting Bridges/Culverts features ..."

        Dim pGLayerTiles As esriCarto.IFeatureLayer
        Dim pApTileLayer As ApLayer
        Dim pGCTerrainTiles As esriGeoDatabase.IFeatureClass
        Dim pApField2D, pApField As ApFramework.ApField


        Dim pApBridgeLayer, pApB3DLayer As ApLayer
        Dim pGLayerBridge, pGLayer3DB As esriCarto.IFeatureLayer
        Dim pGCBridge, pGC3DB As esriGeoDatabase.IFeatureClass

        Dim pTileCursor As esriGeoDatabase.IFeatureCursor
        Dim pFCursor As esriGeoDatabase.IFeatureCursor
        Dim pFeat As esriGeoDatabase.IFeature
        Dim sDirectory, sTileName As String
        Dim iTerrainType As Integer
        Dim iNumTerrainTiles As Integer
        Dim iTileDirectoryIdx, iTileNameIdx, iTerrainTypeIdx As Integer

        ' The three tile field indexes are read from the tile layer's configured field names, and
        ' the tile cursor is opened here for the per-tile loop.
        If GeoRasNetConfig.g_bIsTiledPrePro = True Then
            pApTileLayer = cApLayers.GetApLayerByTagName("TerrainTiles")
            pGLayerTiles = pApTileLayer.pLayer
            If pGLayerTiles.Valid = False Then
                strMsg = "Terrain Tile feature layer invalid."
                lErrCode = 20003
                GoTo ErrMsgHandler
            End If
            pGCTerrainTiles = pGLayerTiles.FeatureClass
            If (pGCTerrainTiles.FeatureCount(Nothing) = 0) Then
                lErrCode = 20003
                strMsg = "No features found in terrain tile layer."
                GoTo ErrMsgHandler
            End If
            pTileCursor = pGCTerrainTiles.Search(Nothing, False)
            pApField = pApTileLayer.Fields.GetApFieldByTagName("TileDirectory")
            iTileDirectoryIdx = pGCTerrainTiles.FindField(pApField.Name)
            pApField = pApTileLayer.Fields.GetApFieldByTagName("TileName")
            iTileNameIdx = pGCTerrainTiles.FindField(pApField.Name)
            pApField = pApTileLayer.Fields.GetApFieldByTagName("TerrainType")
            iTerrainTypeIdx = pGCTerrainTiles.FindField(pApField.Name)
            ' One pass of the outer loop is made per tile feature, reading the next tile from the
            ' cursor each time.
            iNumTerrainTiles = pGCTerrainTiles.FeatureCount(Nothing)
        Else
            iNumTerrainTiles = 1
        End If

        pApBridgeLayer = cApLayers.GetApLayerByTagName("Bridges")
        pGLayerBridge = pApBridgeLayer.pLayer
        If Not pGLayerBridge.Valid Then
            lErrCode = 20003
            strMsg = "Bridge layer is invalid."
            GoTo ErrMsgHandler

        End If
        pGCBridge = pGLayerBridge.FeatureClass
        If pGCBridge.FeatureCount(Nothing) = 0 Then
            lErrCode = 20003
            strMsg = "No features found in bridge layer."
            GoTo ErrMsgHandler
        End If

        pApField2D = pApBridgeLayer.Fields.GetApFieldByTagName("HydroID")
        Dim iFieldIdx As Integer = pGCBridge.FindField(pApField2D.Name)
        Dim lIndex As Integer = CheckHydroID(pGCBridge, iFieldIdx)
        If lIndex <> 0 Then
            If lIndex = -99 Then
                lErrCode = 20003
                strMsg = "HydroID for bridge/culvert features are invalid."
            Else
                lErrCode = 20003
                strMsg = "HydroID for bridge/culvert feature OID " & CStr(lIndex) & " is null."
            End If
            GoTo ErrMsgHandler
        End If
        pApB3DLayer = cApLayers.GetApLayerByTagName("Bridges3D")

        pGLayer3DB = pApB3DLayer.pLayer
        pGC3DB = pGLayer3DB.FeatureClass
        AssignSymbol(pGLayer3DB)

        m_pInputGDS = pGCBridge
        m_pOutFClass = pGC3DB

        Dim pCC As esriGeoDatabase.ISurface
        Dim pGDS As esriGeoDatabase.IGeoDataset
        Dim pTIN As esriGeoDatabase.ITin

        Dim pWS As esriGeoDatabase.IWorkspace
        pWS = CType(pGC3DB, esriGeoDatabase.IDataset).Workspace
        Dim pGC As esriGeoDatabase.IFeatureClass
        pGC = pGCBridge

        Call dbUtil.CopyFeatureClassFields(pGC, m_pOutFClass, lFldCount, pFldIdxArray)
        m_pEditor.StartEditing(pWS)


        Dim pGeomTypeT As esriGeometry.esriGeometryType = m_pOutFClass.ShapeType
        If pGeomTypeT = esriGeometry.esriGeometryType.esriGeometryPolygon Then
            pGeomTypeT = esriGeometry.esriGeometryType.esriGeometryMultiPatch
        End If
        Dim bMultPatch As Boolean
        ' pCC has no surface yet at this point, so this first value of bMultPatch is replaced
        ' inside the tile loop once a tile surface is open.
        bMultPatch = pGeomTypeT = esriGeometry.esriGeometryType.esriGeometryMultiPatch And TypeOf pCC Is esriGeoDatabase.ITin

        Dim pSpatFilter As esriGeoDatabase.ISpatialFilter
        Dim pTrackCancel As esriSystem.ITrackCancel
        pTrackCancel = New esriDisplay.CancelTracker
        Dim pStatusBar As esriSystem.IStatusBar
        Dim pStepPro As esriSystem.IStepProgressor
        pStatusBar = m_pApp.StatusBar
        pStepPro = pStatusBar.ProgressBar
        pStepPro.Show()

        Dim pTable As esriGeoDatabase.ITable
        pTable = pGCBridge
        Dim iRowNum As Integer = pTable.RowCount(Nothing)
        If iRowNum > 0 Then
            pStepPro.MaxRange = iRowNum
            pStepPro.MinRange = 0
            pStepPro.Message = "Converting Bridges/Culverts features from 2D to 3D..."
            pStepPro.StepValue = 1
            pStepPro.Position = 0
        End If

        Dim pFCShape As String = pGC3DB.ShapeFieldName
        Dim pFlds As esriGeoDatabase.IFields = pGC3DB.Fields
        Dim iShape As Integer = pFlds.FindField(pFCShape)
        Dim pField As esriGeoDatabase.IField = pFlds.Field(iShape)
        Dim pGeomDef As esriGeoDatabase.IGeometryDef = pField.GeometryDef
        If pGeomDef.HasZ = False Then
            lErrCode = 20003
            strMsg = "HasZ is false for 3D cross-section feature class!" + vbCrLf + _
                "Operation terminated."
            GoTo ErrMsgHandler
        End If
        Dim lFtrCt As Integer = pGCBridge.FeatureCount(Nothing)
        Dim adOIDs(1) As Double
        pUIDGen.GetUniqueIDs(pGCBridge.AliasName, pGCBridge, lFtrCt, adOIDs, "HYDROID", "", "")

        Dim pFldsF3D As esriGeoDatabase.IFields = pGCBridge.Fields
        Dim pFldsT3D As esriGeoDatabase.IFields = pGC3DB.Fields
        Dim sHydroIDNm As String
        Dim iHIndex2B, iHIndex3B As Integer
        sHydroIDNm = pApBridgeLayer.Fields.GetApFieldByTagName("HydroID").Name
        iHIndex3B = pFldsT3D.FindField(pApB3DLayer.Fields.GetApFieldByTagName("BC2DID").Name)
        iHIndex2B = pFldsT3D.FindField(sHydroIDNm)
        Dim m0, iStrmCh2 As Integer
        iStrmCh2 = 0
        Dim pZAware As esriGeometry.IZAware
        ' Each pass sets pFeat to the current tile; its shape later becomes the spatial filter for
        ' the bridge search.
        For m0 = 0 To iNumTerrainTiles - 1
            pFeat = pTileCursor.NextFeature
            sDirectory = pFeat.Value(iTileDirectoryIdx)
            sTileName = pFeat.Value(iTileNameIdx)
            iTerrainType = pFeat.Value(iTerrainTypeIdx)
            ' TerrainType 0 opens the tile as a GRID and wraps band 0 in a RasterSurface. Code
            ' 20000 is used when a GRID cannot be opened, so CalcBCElevationsWp shows no second
            ' message after ApErrorHandler.
            If iTerrainType = 0 Then
                Dim pRaster As esriGeoDatabase.IRaster = GetRaster(sDirectory, sTileName)
                If pRaster Is Nothing Then
                    lErrCode = 20000
                    strMsg = "Failed to open GRID at following location:" + vbLf + _
                        "Directory: " + sDirectory + vbLf + "Name: " + sTileName
                    GoTo ErrMsgHandler
                End If
                Dim pRaster3D As esri3DAnalyst.IRasterSurface
                pRaster3D = New esri3DAnalyst.RasterSurface
                Dim pRasterBC As esriDataSourcesRaster.IRasterBandCollection
                pRasterBC = pRaster
                pRaster3D.RasterBand = pRasterBC.Item(0)
                pCC = pRaster3D
            Else
                ' Any other TerrainType opens a TIN. It is stored in m_pInputSurfGDS too, so
                ' PolygonToMultiPatch uses this tile's TIN.
                pTIN = dbUtil.OpenTin(sDirectory, sTileName)
                pGDS = pTIN
                pCC = pGDS
                m_pInputSurfGDS = pGDS
            End If
            ' Recomputed for each tile because tiles may mix rasters and TINs. Multipatch output
            ' over a TIN tile takes the multipatch path; a raster tile uses InterpolateShape.
            bMultPatch = m_pOutFClass.ShapeType = esriGeometry.esriGeometryType.esriGeometryMultiPatch And TypeOf pCC Is esriGeoDatabase.ITin

            pSpatFilter = New esriGeoDatabase.SpatialFilter
            With pSpatFilter
                .Geometry = pFeat.Shape
                .GeometryField = UCase(pGCTerrainTiles.ShapeFieldName)
                ' With Contains, only bridges lying wholly inside this tile's outline are
                ' returned. A bridge that crosses a tile edge is matched by no tile and is
                ' counted as not converted after the loop; one inside overlapping tiles is
                ' processed for the first of them only (cDone holds the OIDs done).
                .SpatialRel = esriGeoDatabase.esriSpatialRelEnum.esriSpatialRelContains
            End With
            pFCursor = pGC.Search(pSpatFilter, False)
            Dim pFeatT As esriGeoDatabase.IFeature
            Dim pFeat2 As esriGeoDatabase.IFeature
            pFeat2 = pFCursor.NextFeature
            Do Until pFeat2 Is Nothing
                If Not pTrackCancel.Continue Then
                    lErrCode = 20000
                    strMsg = "Operation cancelled by the user!"
                    GoTo ErrMsgHandler
                End If
                ' A bridge already in cDone is skipped without moving the progress bar or the
                ' counter, so iStrmCh2 counts distinct bridges processed.
                If cDone.Contains(CStr(pFeat2.OID)) Then pFeat2 = pFCursor.NextFeature : Continue Do
                cDone.Add(pFeat2.OID, CStr(pFeat2.OID))
                iStrmCh2 = iStrmCh2 + 1
                pStepPro.Step()
                pStepPro.Message = "Processing Bridges/Culverts " & CStr(iStrmCh2) & " ... Hit Esc to Cancel"
                Dim pias3D As esriGeometry.IGeometry
                If bMultPatch Then
                    pias3D = PolygonToMultiPatch(CType(pFeat2.Shape, esriGeometry.IPolygon), m_pInputSurfGDS)
                Else
                    pias3D = InterpolateShape(pCC, pFeat2.Shape)
                    If Not (pias3D Is Nothing) Then
                        pias3D = CheckDirectionOnGeometry(pFeat2.Shape, pias3D, m_pMXDoc)
                    End If
                End If

                If Not (pias3D Is Nothing) Then
                    pZAware = pias3D
                    pZAware.ZAware = True
                    pFeatT = pGC3DB.CreateFeature
                    pFeatT.Shape = pias3D
                    Dim m As Integer
                    For m = 0 To pFldsF3D.FieldCount - 1
                        Dim pFldName As String = pFldsF3D.Field(m).Name
                        If pFldsF3D.Field(m).Type <> esriGeoDatabase.esriFieldType.esriFieldTypeGeometry And pFldsF3D.Field(m).Type <> esriGeoDatabase.esriFieldType.esriFieldTypeOID _
                        And pFldName <> "Shape_Length" And pFldName <> "Shape_Area" And pFldName <> "SHAPE.LEN" And pFldName <> "SHAPE.AREA" Then
                            pFeatT.Value(pFldsT3D.FindField(pFldName)) = pFeat2.Value(m)
                            If UCase(pFldName) = UCase(sHydroIDNm) Then
                                pFeatT.Value(iHIndex3B) = pFeat2.Value(m)
                                pFeatT.Value(iHIndex2B) = 0
                                ' iStrmCh2 runs across all tiles and is never reset per tile.
                                ' This guard stops the index from running past the array.
                                If adOIDs.Length >= iStrmCh2 Then
                                    pFeatT.Value(iHIndex2B) = CInt(adOIDs(iStrmCh2 - 1))
                                End If
                            End If
                        End If
                    Next
                    pFeatT.Store()
                End If
                pFeat2 = pFCursor.NextFeature
            Loop
            If Not pFCursor Is Nothing Then
                MiscUtil.ReleaseComObject(pFCursor)
                pFCursor = Nothing
            End If

        Next
        If Not pTileCursor Is Nothing Then
            MiscUtil.ReleaseComObject(pTileCursor)
            pTileCursor = Nothing
        End If
        m_pEditor.StopEditing(True)
        CalcBCElevationsWk4TerrainTiles = Err.Number
        ' Trace: 10 bridges in the layer and 8 processed in any tile gives -99 and "Failed to
        ' convert 2". The edits already saved above are kept.
        If iStrmCh2 < lFtrCt Then
            CalcBCElevationsWk4TerrainTiles = -99
            m_errMsg = "Failed to convert " & CStr(lFtrCt - iStrmCh2) & " bridge/culvert features" & vbLf & _
                "You may have bridges/culverts intersecting multiple tiles." & vbLf & _
                "TelnoVik requires that each bridge/culvert be completely contained in single tile."
        End If
        pStepPro.Hide()

        If Not m_pUniqueIDExt Is Nothing Then
            m_pUniqueIDExt.DisableEvent(False)
        End If

        Exit Function
ErrMsgHandler:
        ' Logic failures are reported and then fall through into the shared cleanup, which also
        ' releases the tile cursor.
        GeoRasNetConfig.ApErrorHandler(20003, "CalcBCElevationsWk", strMsg)
ErrHandler:
        If Not pFCursor Is Nothing Then
            MiscUtil.ReleaseComObject(pFCursor)
            pFCursor = Nothing
        End If
        If Not m_pUniqueIDExt Is Nothing Then
            m_pUniqueIDExt.DisableEvent(False)
        End If
        CalcBCElevationsWk4TerrainTiles = Err.Number
        If CalcBCElevationsWk4TerrainTiles = 0 Then CalcBCElevationsWk4TerrainTiles = lErrCode
        ' The tile cursor is released here on failure as well as on the normal path, since it
        ' stays open across all tiles.
        If Not pTileCursor Is Nothing Then
            MiscUtil.ReleaseComObject(pTileCursor)
            pTileCursor = Nothing
        End If
        If Not pStepPro Is Nothing Then pStepPro.Hide()
        If m_pEditor.EditState <> esriEditor.esriEditState.esriStateNotEditing Then
            m_pEditor.StopEditing(False)
        End If
        If Not (GeoRasNetConfig.g_oAppErr Is Nothing) Then
            If GeoRasNetConfig.g_oAppErr.Message <> CStr(20000) Then
                Dim atmp As String = Err.Description
                m_errMsg = atmp
            End If
        Else
            m_errMsg = CStr(Err.Number & ", " & Err.Description)
        End If
    End Function

    ''' <summary>
    ''' Builds a multipatch that follows the TIN for a polygon. The polygon is first draped with
    ''' InterpolateShape. Each of its parts is then burnt into an in-memory TIN edit as a
    ''' hard-edged, tagged polygon, and the tagged triangles are read back as triangle strips. The
    ''' in-memory edits are always discarded, on the normal, Nothing and exception paths, so the
    ''' source TIN is not changed. It returns Nothing when the draped polygon or the result is
    ''' empty.
    ''' </summary>
    Private Function PolygonToMultiPatch(ByVal pInPoly As esriGeometry.IPolygon, _
                                         ByVal pTinAdv As esriGeoDatabase.ITinAdvanced2) _
    As esriGeometry.IMultiPatch

        ' seed the tag value in the source TIN prior to the interpolation
        Dim pTinEdit As esriGeoDatabase.ITinFeatureEdit = pTinAdv
        ' Opens an in-memory edit on the TIN; all later AddPolygonZ calls stay in memory until
        ' StopEditing(False) throws them away.
        pTinEdit.StartInMemoryEditing()
        Try
        Dim pSurface As esriGeoDatabase.ISurface = pTinAdv

        ' The part boundaries come from the draped polygon, so they carry surface Z values when
        ' added to the TIN.
        Dim pOutPoly As esriGeometry.IPolygon = InterpolateShape(pSurface, pInPoly)
        If pOutPoly Is Nothing Then
            CType(pTinEdit, esriGeoDatabase.ITinEdit).StopEditing(False)
            Return Nothing
        End If

        Dim pInGeomColl, pTmpGeomColl As esriGeometry.IGeometryCollection
        pInGeomColl = pOutPoly

        Dim lPrtCt As Integer = pInGeomColl.GeometryCount
        Dim lPrtCtr As Integer

        Dim pOutGeomColl As esriGeometry.IGeometryCollection
        pTmpGeomColl = New esriGeometry.Polygon
        Dim pTmpZA As esriGeometry.IZAware
        pTmpZA = pTmpGeomColl
        pTmpZA.ZAware = True

        Dim pTmpGeom As esriGeometry.IGeometry
        pTmpGeom = pTmpGeomColl

        ' acquire a unique tag value in the TIN triangle layer
        Dim lTagValue As Integer
        ' A tag value not yet used by any triangle, so that extracting by this value returns only
        ' the triangles inside the added polygon.
        lTagValue = pTinAdv.GenerateUniqueTagValue( _
                    esriGeoDatabase.esriTinElementType.esriTinTriangle)

        Dim pSeedTri As esriGeoDatabase.ITinFeatureSeed
        pSeedTri = New esriGeoDatabase.TinTriangle
        pSeedTri.UseTagValue = True

        pOutGeomColl = New esriGeometry.MultiPatch

        ' The value filter selects triangles whose tag equals lTagValue; ExtractPolygon uses it
        ' together with the seed.
        Dim pTinValFilt As esriGeoDatabase.ITinValueFilter = New esriGeoDatabase.TinValueFilter
        pTinValFilt.ActiveBound = esriGeoDatabase.esriTinBoundType.esriTinUniqueValue
        pTinValFilt.UniqueValue = lTagValue

        For lPrtCtr = 0 To lPrtCt - 1

            ' create an area feature for each part by incrementally
            ' adding parts to the output feature.
            pTmpGeomColl.AddGeometry(pInGeomColl.Geometry(lPrtCtr))
            ' Adding the part as hard edges carrying lTagValue lets the extracted TIN polygon
            ' follow the part's boundary.
            pTinEdit.AddPolygonZ(pTmpGeomColl, esriGeoDatabase.esriTinEdgeType.esriTinHardEdge, _
                                  lTagValue, 0, 0, pSeedTri)

            ' acquire single triangulation including the current part boundary
            Dim pTinPoly As esriGeoDatabase.ITinPolygon = _
                pTinAdv.ExtractPolygon(pSeedTri, pTinValFilt, False)

            ' convert the TIN polygon to a TIN triangles enumerator
            Dim pETriangles As esriGeoDatabase.IEnumTinTriangle = pTinPoly.AsTriangles


            Dim plTriIdx As esriSystem.ILongArray
            ' Strip indices are read batch by batch until NextTriangleStripIndices returns
            ' Nothing; each batch becomes one TriangleStrip in the multipatch.
            plTriIdx = pETriangles.NextTriangleStripIndices(512)

            ' use the TIN enumerator to create the out point collection
            Do While Not plTriIdx Is Nothing
                Dim lIdxCtr As Integer
                Dim pOutPtColl As esriGeometry.IPointCollection = _
                    New esriGeometry.TriangleStrip
                For lIdxCtr = 0 To plTriIdx.Count - 1
                    Dim pGeomPt As esriGeometry.IPoint = New esriGeometry.Point
                    ' Each index is a TIN node; its point, with the node's Z, is queried into a
                    ' fresh Point so every strip vertex is a separate object.
                    pTinAdv.QueryElementAsGeometry(esriGeoDatabase.esriTinElementType.esriTinNode, _
                                                   plTriIdx.Element(lIdxCtr), pGeomPt)

                    pOutPtColl.AddPoint(pGeomPt)
                Next
                pOutGeomColl.AddGeometry(pOutPtColl)
                plTriIdx = pETriangles.NextTriangleStripIndices(512)
            Loop

            ' cleanup for next part
            pTmpGeom.SetEmpty()

        Next

        Dim pInEnum As esriGeoDatabase.ITinEdit = pTinEdit
        ' Discards the in-memory TIN changes, keeping the source surface as it was before the
        ' call.
        pInEnum.StopEditing(False)

        ' return the output feature only when a value is assigned to the object
        Dim pOutGeom As esriGeometry.IGeometry = pOutGeomColl
        ' If no strips were produced the method returns Nothing, and the caller then creates no
        ' feature for this bridge.
        If pOutGeom.IsEmpty Then pOutGeomColl = Nothing
        Return pOutGeomColl
        Catch
            ' Stops the in-memory edit before the exception is rethrown, so a failure inside the
            ' loop does not leave the TIN in edit mode.
            CType(pTinEdit, esriGeoDatabase.ITinEdit).StopEditing(False)
            Throw
        End Try

    End Function ' PolygonToMultiPatch

    ''' <summary>
    ''' Gives the output layer a grey (128, 128, 128) line symbol of width 2 and refreshes the table
    ''' of contents and view. It expects the layer's renderer to be a simple renderer.
    ''' </summary>
    Private Sub AssignSymbol(ByVal pLineFeatureLayer As esriCarto.IFeatureLayer)
        On Error GoTo ErrHandler
        Dim pGeoFLayer As esriCarto.IGeoFeatureLayer
        pGeoFLayer = pLineFeatureLayer

        ' Create a gray line symbol
        Dim pLineRGBColor As esriDisplay.IColor
        pLineRGBColor = pApProgMgr.pUtils.GetRGBColor(128, 128, 128)

        Dim pLineSymbol As esriDisplay.ILineSymbol = New esriDisplay.SimpleLineSymbol
        pLineSymbol.Color = pLineRGBColor
        pLineSymbol.Width = 2

        Dim pSimpleRenderer As esriCarto.ISimpleRenderer
        ' A renderer that is not a simple renderer makes this cast fail. The error jumps to
        ' ErrHandler and the sub returns without changing the symbol.
        pSimpleRenderer = pGeoFLayer.Renderer
        pSimpleRenderer.Symbol = pLineSymbol

        ' Update the view
        pApProgMgr.pMxDoc.UpdateContents()
        pApProgMgr.pMxDoc.ActiveView.Refresh()

        Exit Sub
' Errors are ignored so that a symbol problem never stops the conversion that calls this sub.
ErrHandler:


    End Sub
End Class
