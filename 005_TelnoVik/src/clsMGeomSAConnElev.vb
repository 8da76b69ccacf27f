' ArcMap command that drapes 2D SA connection features onto a terrain surface and writes each one
' as a new Z-enabled feature in a 3D feature class, copying its attributes, keeping its 2D HydroID
' in the SAC2DID field and giving it a newly generated HydroID. OnClick loads the configuration,
' requires a saved document and closes any open edit session, then calls CalcRiverElevationsWp.
' That method collects the three layers through a form and picks a worker by the tiled-terrain
' global. CalcRiverElevationsWk uses one TIN or DEM surface, while
' CalcRiverElevationsWk4TerrainTiles opens each tile's raster or TIN in turn and handles only the
' input features that lie inside that tile. Both workers edit inside one session on the output
' workspace, saving it on success and discarding it on error, and they report failure through
' their return code and m_Err, which the wrapper displays.
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports System.runtime.InteropServices
Imports ESRI.ArcGIS
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.SpatialAnalystTools
Imports ESRI.ArcGIS.Geoprocessor
Imports ESRI.ArcGIS.Analyst3D
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.esriSystem
Imports System.Windows.Forms
Imports ESRI.APWR
Imports ESRI.APWR.ApFramework
Imports ESRI.APWR.GISXDE
Imports ESRI.APWR.GISXDE.Utils
Imports ESRI.APWR.GISXDE.ArcGISCommun
Imports TelnoVik.GeoRasNetConfig

''' <summary>
''' ClassId is the ComClass attribute's class ID. Changing it needs a fresh COM registration.
''' </summary>
<ComClass(clsMGeomSAConnElev.ClassId, clsMGeomSAConnElev.InterfaceId, clsMGeomSAConnElev.EventsId)> _
Public Class clsMGeomSAConnElev
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand

    'GUIDs for the component COM registration
    Public Const ClassId As String = "95CE42A2-8E03-4A49-91B2-BBB68DFC8A6D"
    Public Const InterfaceId As String = "5C914154-A4BC-404E-B23B-8C5B4AE97D69"
    Public Const EventsId As String = "2B1CFB7B-1632-4F79-A1EE-8803551EBDE6"

    ''' <summary>
    ''' Set from the hook in OnCreate and again in Init; Enabled and both workers read it, so the
    ''' command relies on OnCreate having received an ArcMap application.
    ''' </summary>
    Private m_pApp As ESRI.ArcGIS.Framework.IApplication
    Private m_pMXDoc As ESRI.ArcGIS.ArcMapUI.IMxDocument
    Private m_pMap As ESRI.ArcGIS.Carto.IMap
    Private GeoRasNetConfig As GeoRasNetConfig
    ''' <summary>
    ''' Taken from ApConfigWork.Editor; the workers use it to find the unique-ID extension and to
    ''' open, save or abandon the edit session on the output workspace.
    ''' </summary>
    Private m_pEditor As IEditor
    Private m_sHelpTopic As String
    ''' <summary>
    ''' Error text left by a worker's cleanup block or by the tile-count check;
    ''' CalcRiverElevationsWp shows it when the worker returns any code other than 0 or 20000.
    ''' </summary>
    Private m_Err As String
    Private m_lErr As Integer
    Private m_ApConfig As ApConfig
    Private m_pLayer As ILayer
    Private m_pInputGDS As IGeoDataset
    Private m_pInputSurfGDS As IGeoDataset
    Private m_pOutFClass As IFeatureClass
    ''' <summary>
    ''' Looked up on the editor at the start of each worker; its events are disabled while output
    ''' features are created and re-enabled on every exit path of the workers and of the wrapper.
    ''' </summary>
    Private m_pUniqueIDExt As ApUniqueIDMgrExt.UniqueIDMgr
    Private m_bIsTerrainTiled As Boolean

    ''' <summary>
    ''' ID generator used for the run: the extension's UniqueIDServer when the extension is found,
    ''' otherwise a generator created by its ProgID.
    ''' </summary>
    Dim pUIDGen As ApUniqueIDMgr.ApUIDGen

    'Notes:  If you change the value of any category, you must rerun REGASM

    <ComRegisterFunction()> _
    Public Shared Sub Reg(ByVal regKey As String)

        'Register the COM class as a member of specific control categories
        MxCommands.Register(regKey)

    End Sub

    ''' <summary>
    ''' Both registration hooks delegate to MxCommands, which registers or unregisters the class in
    ''' the ArcMap command category, so a change of category needs a new REGASM run.
    ''' </summary>
    <ComUnregisterFunction()> _
    Public Shared Sub Unreg(ByVal regKey As String)

        'Unregister the COM class as a member of specific control categories
        MxCommands.Unregister(regKey)

        'Note: You can also deregister your COM class from other classes in ArcGIS

    End Sub

    ''' <summary>
    ''' Only the caption, category, tooltip, name and help file are set here; layers and
    ''' configuration are resolved later, when the command is clicked.
    ''' </summary>
    Public Sub New()
        Try
            MyBase.m_caption = "Elevations"
            MyBase.m_category = "GeoRasNet"
            MyBase.m_message = "Elevations"
            MyBase.m_toolTip = "Elevations"
            MyBase.m_name = "Elevations"

            m_helpFile = g_sHelpFileName

        Catch exp As System.Exception
            ' A failure here is only reported in a message box, so the command object still gets
            ' created with whatever properties were set before the failure.
            MsgBox("ApCommand construction failure: " & exp.Message, MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "Warning")
        Finally

        End Try
    End Sub

    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try
            ' Only an ArcMap application is accepted; with any other hook m_pApp stays Nothing and
            ' later members that read it raise errors.
            If (TypeOf hook Is IMxApplication) Then
                m_pApp = CType(hook, IApplication) 'get the app object from the hook object

                m_pMXDoc = m_pApp.Document 'get access to the mxdocument so that access can be made to the dataframe

                ' The configuration is loaded once at creation, and OnClick loads it again so
                ' edits to the file are picked up before each run.
                Call initConfig("TelnoVik.xml", False, "Ap", 0, "")
            End If
        Catch exp As System.Exception
            ApConfigBasic.ShowMsg("ApCommand creation failure: " & exp.Message, MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "Warning", False, -1)
        Finally

        End Try
    End Sub

    Public Overrides Sub OnClick()
        Try
            Call initConfig("TelnoVik.xml", False, "Ap", 0, "")
            m_pMXDoc = m_pApp.Document 'get access to the mxdocument
            m_pMap = m_pMXDoc.FocusMap

            ' An unsaved document ends the click at ExitSub without running anything, and
            ' IsDocumentSaved shows the given prompt.
            If ApConfigWork.apProgMgr.pUtils.IsDocumentSaved(m_pApp, "Please save the ArcMap document before continuing.", (m_toolTip), False) = False Then GoTo ExitSub
            'set editor
            m_pEditor = ApConfigWork.Editor

            ' If the first load left g_bXmlLoaded false, one more attempt is made, and the click
            ' stops quietly when that fails too.
            If Not g_bXmlLoaded Then
                Call initConfig("TelnoVik.xml", False, "Ap", 0, "")
            End If

            If Not g_bXmlLoaded Then
                GoTo ExitSub
            End If
            If ApConfigWork.pApProgMgr Is Nothing Then
                Exit Sub
            End If
            'Get help topic
            m_sHelpTopic = ApConfigWork.pApProgMgr.GetFunctionParam(ApConfig.ConfigNodeName(""), "SACElevations", (ApConfigWork.pApProgMgr.GetResString(ApConfigWork.ApKeyConstants.CMD_NAMES)), "", "")
            m_sHelpTopic = IIf(m_sHelpTopic = "", m_caption, m_sHelpTopic)
            'Check editing status
            If m_pEditor.EditState = esriEditState.esriStateEditing Then
                If MsgBox("Do you want to save edits?", MsgBoxStyle.YesNo, "Convert 2D XS Layer to 3D") = MsgBoxResult.Yes Then
                    m_pEditor.StopEditing(True)
                Else
                    m_pEditor.StopEditing(False)
                End If
            End If
            ' With isilent set to 0 the wrapper skips Init, since this method has already set up
            ' the same state, and it shows the final success or error message itself. The view is
            ' refreshed afterwards whatever the result.
            Dim lErr As Integer = CalcRiverElevationsWp(0, m_pApp)
            ApConfigWork.pApProgMgr.pMxDoc.ActiveView.Refresh()
        Catch exp As System.Exception
            ApConfigBasic.ShowMsg("ApCommand activation failure: " & exp.Message, MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "Warning", False, -1)
        Finally

        End Try
ExitSub:
    End Sub

    ''' <summary>
    ''' Returns True when the 3D Analyst extension exists, and turns the extension on first if it is
    ''' off. It returns False when the extension is not found or any call raises an error, because
    ''' bEnabled is never set.
    ''' </summary>
    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            Dim bEnabled As Boolean
            Dim pExtConfig As IExtensionConfig
            On Error GoTo ErrHandler
            m_enabled = False
            If pExtConfig Is Nothing Then
                pExtConfig = m_pApp.FindExtensionByName("3D Analyst")
            End If

            'Enable the 3D Analyst extension if it is found
            If Not (pExtConfig Is Nothing) Then
                If (pExtConfig.State = esriExtensionState.esriESEnabled) Then
                    Return True
                Else
                    pExtConfig.State = esriExtensionState.esriESEnabled
                    Return True
                End If
            End If
            Return bEnabled
ErrHandler:
            Return False
        End Get
    End Property


    ''' <summary>
    ''' Repeats OnClick's setup for calls made outside the click: it sets the application, document,
    ''' map and editor, loads the configuration if needed and resolves the help topic. Errors are
    ''' shown as number and description and are not passed on.
    ''' </summary>
    Private Sub Init(ByVal hook As Object)
        On Error GoTo ErrHandler
        m_pApp = hook
        m_pMXDoc = m_pApp.Document
        m_pMap = m_pMXDoc.FocusMap
        'set editor
        m_pEditor = ApConfigWork.Editor
        If Not g_bXmlLoaded Then
            Call initConfig("TelnoVik.xml", False, "Ap", 0, "")
        End If

        If Not g_bXmlLoaded Then
            Exit Sub
        End If
        If ApConfigWork.pApProgMgr Is Nothing Then
            Exit Sub
        End If
        'Get help topic
        m_sHelpTopic = ApConfigWork.pApProgMgr.GetFunctionParam(ApConfig.ConfigNodeName(""), "SACElevations", (ApConfigWork.pApProgMgr.GetResString(ApConfigWork.ApKeyConstants.CMD_NAMES)), "", "")
        m_sHelpTopic = IIf(m_sHelpTopic = "", m_caption, m_sHelpTopic)
        Exit Sub
ErrHandler:
        MsgBox(Err.Number & ", " & Err.Description)

    End Sub

    ''' <summary>
    ''' Returns the worker's result code: 0 for success, 20000 when the user cancels (no message is
    ''' shown then), or another code or -99 on failure. An isilent value of 1 runs Init and
    ''' suppresses the closing message box.
    ''' </summary>
    Function CalcRiverElevationsWp( _
                                    ByVal isilent As Integer, _
                                    ByVal pApp As ESRI.ArcGIS.Framework.IApplication) _
                                                            As Integer
        On Error GoTo ErrHandler

        If isilent = 1 Then
            Call Init(pApp)
        End If

        'Add some setup
        If ApConfigWork.pApProgMgr Is Nothing Then
            MsgBox("ApFramework is not loaded, load the framework and try again!")
            Exit Function
        End If

        ' Called before g_bIsTiledPrePro and g_bIsTINPrePro are read, since every parameter string
        ' below and the worker choice depend on those two globals.
        GetPreProTerrainOptions()


        Dim sErr As String
        Dim oApLayers As dCollection
        Dim oLayers As ApLayers
        Const sTitle As String = "SA Connections Profiles"
        Dim oParams As ArrayList
        Dim oResults As ArrayList
        Dim sLayers As String, lSwitches As String, iSelectable As String, lRequired As String
        Dim lMaximum As String
        Dim sFieldTags As String, sOutNames As String, iMultiSel As String, iDisAllowed As String
        Dim iDefOut As String
        Dim lRet As Integer

        ' Each comma-separated string lists one entry per layer, matched by position to the three
        ' tags in sLayers: the 2D input, the terrain surface (TIN, DEM or tiles) and the 3D
        ' output.
        If g_bIsTiledPrePro = False Then
            If g_bIsTINPrePro = True Then
                sLayers = "SAConnections,TerrainTin,SAConnections3D"
                lSwitches = "1,1,0"  'Layer preselected
                lRequired = "0,0,8"
            Else
                sLayers = "SAConnections,TerrainDEM,SAConnections3D"
                lSwitches = "1,1,0"
                lRequired = "0,0,8"
            End If
        Else
            sLayers = "SAConnections," & "TerrainTiles,SAConnections3D"
            lSwitches = "1,1,0"
            lRequired = "0,0,8"
        End If


        ' Only lMaximum and iSelectable differ between the three terrain modes; the other strings
        ' repeat that mode's layer tags or display names.
        If g_bIsTiledPrePro = False Then
            If g_bIsTINPrePro = True Then
                lMaximum = "0,4,0"
                iSelectable = "3,7,3"
                sFieldTags = ""
                sOutNames = ""
                iMultiSel = "SAConnections,TerrainTin,SAConnections3D"
                iDisAllowed = "SA Connections, Terrain TIN, SA Connections Profile"
                iDefOut = "SAConnections, TerrainTin, SAConnections3D"
            Else
                lMaximum = "0,1,0"
                iSelectable = "3,7,3"
                sFieldTags = ""
                sOutNames = ""
                iMultiSel = "SAConnections,TerrainDEM,SAConnections3D"
                iDisAllowed = "SAConnections, Terrain DEM, SA Connections Profile"
                iDefOut = "SAConnections, TerrainDEM, SAConnections3D"
            End If
        Else
            lMaximum = "0,0,0"
            iSelectable = "3,4,3"
            sFieldTags = ""
            sOutNames = ""
            iMultiSel = "SAConnections,TerrainTiles,SAConnections3D"
            iDisAllowed = "SAConnections, Terrain Tiles, SA Connections Profile"
            iDefOut = "SAConnections, TerrainTiles, SAConnections3D"
        End If
        oParams = Params2ArrayList(sTitle, g_sHelpFileName, m_sHelpTopic, 0, _
            ApConfigWork.pApProgMgr.GetElementName(ApConfigWork.pApProgMgr.pMxDoc.FocusMap), ApConfig.ConfigNodeName(""))

        oResults = Layers2ArrayList(sLayers, lSwitches, lRequired, lMaximum, _
                                    iSelectable, sFieldTags, sOutNames, iMultiSel, iDisAllowed, iDefOut)

        ' Each entry names a layer tag and then a field tag (HydroID on the 2D layer, SAC2DID on
        ' the 3D layer). The workers later resolve these fields by tag through
        ' GetApFieldByTagName.
        Dim oExcludeFields As Collection
        oExcludeFields = New Collection
        With oExcludeFields
            .Add("SAConnections, HydroID, 1, 1, 8, 0, 0, HydroID, HydroID, HydroID")
            .Add("SAConnections3D, SAC2DID, 0, 1, 8, 1, 0, SAC2DID, SAC2DID, SAC2DID")
        End With

        Dim frmAsk As frmSAConElev
        frmAsk = New frmSAConElev
        frmAsk.m_sHelpFileName = g_sHelpFileName
        frmAsk.m_sHelpTopic = m_sHelpTopic
        ' The form carries the help file and topic. The returned collection holds the chosen
        ' ApLayers under key "0" and an ApError under key "1".
        oApLayers = GetApLayersByWrapper(ApConfigWork.pApProgMgr, oResults, oParams, oExcludeFields, frmAsk, Nothing)
        If oApLayers Is Nothing Then
            sErr = "Problem with input themes.  Operation cancelled!"
            ApErrorHandler(20001, "Elevations", sErr)
            ' ErrHandler returns lRet, which is still 0 at this point, after ApErrorHandler has
            ' reported the message.
            GoTo ErrHandler
        End If

        oLayers = CType(oApLayers.GetValue("0"), ApLayers)
        If oLayers Is Nothing Then
            sErr = "Problem with input themes.  Operation cancelled!"
            g_oAppErr = CType(oApLayers.GetValue("1"), ApError)
            If g_oAppErr IsNot Nothing Then
                ' An error whose message is the cancel code 20000 ends the run silently; any other
                ' error is shown together with the generic input-layer text.
                If g_oAppErr.Message <> CStr(20000) Then
                    Dim sMsg As String = g_oAppErr.ToString()
                    MsgBox(sMsg & " " & sErr, MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, sTitle)
                End If
                GoTo ExitSub
            Else
                GoTo ExitSub
            End If
        End If

        ' The tiled worker reads the TerrainTiles layer, while the other worker expects a
        ' TerrainTin or TerrainDEM layer, matching the layer strings chosen above.
        If g_bIsTiledPrePro = False Then
            lRet = CalcRiverElevationsWk(ApConfigWork.pApProgMgr, oLayers, sTitle)
        Else
            lRet = CalcRiverElevationsWk4TerrainTiles(ApConfigWork.pApProgMgr, oLayers, sTitle)
        End If

        ' A worker result of 20000 (a user cancel or a tile raster that failed to open) skips the
        ' closing message and returns 20000.
        If lRet = 20000 Then
            GoTo ExitSub
        End If


        If isilent = 0 Then
            If lRet = 0 Then
                MsgBox("SA Connection features profiled successfully!", MsgBoxStyle.OkOnly + MsgBoxStyle.Information, sTitle)
            Else
                MsgBox(m_Err, MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, sTitle)
            End If
        End If
ExitSub:
        ' Both exit paths re-enable the unique-ID extension events once more, in case the worker
        ' left them disabled.
        CalcRiverElevationsWp = lRet
        If m_pUniqueIDExt IsNot Nothing Then
            m_pUniqueIDExt.DisableEvent(False)
        End If
        Exit Function
ErrHandler:
        CalcRiverElevationsWp = lRet
        If m_pUniqueIDExt IsNot Nothing Then
            m_pUniqueIDExt.DisableEvent(False)
        End If
        ' A g_oAppErr message of 20000 suppresses the box here as well; without any g_oAppErr, the
        ' VB error number and description are shown.
        If g_oAppErr IsNot Nothing Then
            If g_oAppErr.Message <> CStr(20000) Then
                Dim sMsg As String = Err.Description
                MsgBox(sMsg, MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, sTitle)
            End If
        Else
            MsgBox(Err.Number & ", " & Err.Description, MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, sTitle)
        End If
    End Function
    ''' <summary>
    ''' Drapes every 2D feature over a single TIN or DEM surface and creates one 3D feature per
    ''' successful interpolation. Returns 0 on success, lErr for checked failures (20003 for bad
    ''' input, 20000 for a cancel), or the VB error number, and sets m_Err on failure.
    ''' </summary>
    Function CalcRiverElevationsWk( _
        pApProgMgr As ApProgworkMgr, _
        cApLayers As ApLayers, _
        sTitle As String) _
                                            As Integer

        On Error GoTo ErrCleanup

        Dim pMouseCursor As IMouseCursor
        Dim sErr As String
        Dim pLayer As ApLayer
        Dim lField As Integer
        Dim pWSpace As IWorkspace
        Dim lErr As Integer
        Dim pInFX As IFeature
        Dim pGeom As IGeometry
        Dim bIsInterpolationMemoryBased As Boolean
        Dim pStatusbar As IStatusBar
        Dim pStepProg As IStepProgressor
        Dim pTable As ITable
        Dim lNbFeatures As Integer
        Dim pLayer2D As ApLayer
        Dim sShapeName As String
        Dim oFields As IFields
        Dim pGeomDef As IGeometryDef
        Dim pDesField As IField
        Dim iShapeIndex As Integer
        Dim dUID() As Double
        Dim lNbFeature As Integer
        Dim lHydroId3DField As Integer
        Dim lHydroIdField As Integer
        Dim ipZAware As IZAware
        Dim pRasLayer As IRasterLayer
        Dim pRasSurface As Analyst3D.IRasterSurface
        Dim pFieldCount As Integer
        Dim pFieldStruct As ILongArray

        lErr = 0

        ' Init sets m_pEditor and m_pApp, which are used below for the extension lookup, the
        ' status bar and the edit session.
        Init(pApProgMgr.pApp)
        If g_iRunDebug = False Then
            pMouseCursor = New MouseCursor
        End If

        If cApLayers Is Nothing Then
            lErr = 20003
            sErr = "Problem with the input layers,Operation cancelled!"
            GoTo ErrHandler
        End If

        '---------------------------------------------------------
        'Add some checking here
        'Is everything in the dControl found?
        '---------------------------------------------------------
        If cApLayers.Count = 0 Then
            lErr = 20003
            sErr = "Problem with input layers,Operation cancelled!"
            GoTo ErrHandler
        End If

        'Message and bitmap for the progress bar loop
        Dim lLayerLoop As Integer
        lLayerLoop = 0

        ' At a debug level above zero, every selected layer's tag and description is gathered into
        ' sErr and shown before any work starts.
        If pApProgMgr.pUtils.ProgDebugLevel > 0 Then
            For Each pLayer In cApLayers.Values
                lLayerLoop = lLayerLoop + 1
                sErr = sErr & "Layer" & lLayerLoop & "=" & pLayer.TagName & vbCrLf
                sErr = sErr & Mid(pLayer.ToString, 2) & vbCrLf
            Next
            MsgBox(sErr, MsgBoxStyle.OkOnly, sTitle)
        End If

        'Set the cursor
        If g_iRunDebug = False Then
            pMouseCursor.SetCursor(2)
        End If

        Dim pUID As UID
        pUID = New UID

        Dim sUIDEXTCLASS As String = "ESRI.APWR.ApUniqueIDMgrExt.UniqueIDMgr"
        pUID.Value = sUIDEXTCLASS
        ' The extension is found through the editor by its class name; when it is absent,
        ' FindExtension gives Nothing and the fallback generator is created.
        m_pUniqueIDExt = CType(m_pEditor.FindExtension(pUID), ApUniqueIDMgrExt.UniqueIDMgr)

        If m_pUniqueIDExt IsNot Nothing Then
            m_pUniqueIDExt.DisableEvent(True)
            pUIDGen = m_pUniqueIDExt.UniqueIDServer

        Else
            pUIDGen = CreateObject("ESRI.APWR.ApUniqueIDMgr.ApUIDGen")
        End If

        m_pApp.StatusBar.Message(0) = "Converting SA Connections features ..."

        'Open input and output as per the definitions of the config file
        Dim pInFLayer As IFeatureLayer
        Dim pInFClass As IFeatureClass

        ' Layers are found by the configuration tags chosen in the form, not by their names in the
        ' map, and an invalid layer stops the run with code 20003.
        pLayer2D = cApLayers.GetApLayerByTagName("SAConnections")
        pInFLayer = pLayer2D.pLayer
        If pInFLayer.Valid = False Then
            lErr = 20003
            sErr = "The 2D SA Connection feature layer is invalid."
            GoTo ErrHandler
        End If

        pInFClass = pInFLayer.FeatureClass

        'open output feature class
        Dim pOutFLayer As IFeatureLayer
        Dim pOutFClass As IFeatureClass

        pLayer = cApLayers.GetApLayerByTagName("SAConnections3D")
        pOutFLayer = pLayer.pLayer
        If pOutFLayer.Valid = False Then
            lErr = 20003
            sErr = "The 3D SA Connections feature layer is invalid."
            GoTo ErrHandler
        End If

        AssignSymbol(pOutFLayer)
        pOutFClass = pOutFLayer.FeatureClass

        m_pInputGDS = pInFClass
        m_pOutFClass = pOutFClass

        Dim pISurface As ISurface
        Dim pGDSTin As IGeoDataset

        ' For a TIN the dataset itself serves as the ISurface. For a DEM the first band of the
        ' layer's raster is wrapped in a RasterSurface, so only band 0 supplies elevations.
        If g_bIsTINPrePro = True Then
            'Get the TIN layer
            pLayer = cApLayers.GetApLayerByTagName("TerrainTin")
            Dim pTinLayer As ITinLayer
            pTinLayer = pLayer.pLayer
            m_pInputSurfGDS = pTinLayer.Dataset
            pGDSTin = m_pInputSurfGDS
            pISurface = pGDSTin
        Else
            'Get the Terrain DEM
            pLayer = cApLayers.GetApLayerByTagName("TerrainDEM")
            pRasLayer = pLayer.pLayer
            Dim pRasRaster As IRaster
            pRasRaster = pRasLayer.Raster
            pRasRaster = pRasLayer.Raster
            pRasSurface = New Analyst3D.RasterSurface
            Dim pRasterBandCol As IRasterBandCollection
            pRasterBandCol = pRasRaster
            pRasSurface.RasterBand = pRasterBandCol.Item(0)
            pISurface = pRasSurface
        End If


        'Open output workspace for Edit
        Dim pOutDtSet As IDataset
        pOutDtSet = pOutFClass
        pWSpace = pOutDtSet.Workspace

        Dim pFCursor As IFeatureCursor
        Dim pOutFX As IFeature
        Dim lCNT As Integer
        Dim sFieldName As String

        ' Both field arguments are passed to the field copy before the edit session opens on the
        ' output workspace.
        dbUtil.CopyFeatureClassFields(pInFClass, m_pOutFClass, pFieldCount, pFieldStruct)

        m_pEditor.StartEditing(pWSpace)

        Dim pSourceLayer3D As ApLayer
        pSourceLayer3D = cApLayers.GetApLayerByTagName("SAConnections3D")
        Dim aHydroID3DField As ApField
        ' The SAC2DID field index receives the 2D HydroID, and the output's own field with the
        ' configured HydroID name receives the newly generated ID.
        aHydroID3DField = pSourceLayer3D.Fields.GetApFieldByTagName("SAC2DID")
        lHydroId3DField = pOutFClass.FindField(aHydroID3DField.Name)

        Dim sHydroId As String
        sHydroId = pLayer2D.Fields.GetApFieldByTagName("HydroID").Name
        lHydroIdField = pOutFClass.FindField(sHydroId)

        ' A non-recycling cursor returns a separate feature object on each call, so each input
        ' feature stays valid while a new output feature is created from it.
        pFCursor = pInFClass.Search(Nothing, False)

        pInFX = pFCursor.NextFeature

        Dim iGeomType As esriGeometryType
        iGeomType = m_pOutFClass.ShapeType
        If iGeomType = esriGeometryType.esriGeometryPolygon Then
            iGeomType = esriGeometryType.esriGeometryMultiPatch
        End If
        If iGeomType = esriGeometryType.esriGeometryMultiPatch And TypeOf pISurface Is ITin Then
            bIsInterpolationMemoryBased = True
        Else
            bIsInterpolationMemoryBased = False
        End If

        Dim pTrackCanceller As ITrackCancel
        ' A new CancelTracker watches for the Esc key, and Continue returns False once the user
        ' presses it; that ends the loop with code 20000.
        pTrackCanceller = New CancelTracker
        pStatusbar = m_pApp.StatusBar
        pStepProg = pStatusbar.ProgressBar
        pStepProg.Show()
        pTable = pInFClass
        ' The progress bar range equals the input row count and advances by one per feature; for
        ' example, 250 features give the range 0 to 250, and the bar is full after the last one.
        lNbFeatures = pTable.RowCount(Nothing)
        If lNbFeatures > 0 Then
            pStepProg.MaxRange = lNbFeatures
            pStepProg.MinRange = 0
            pStepProg.Message = "Converting SA Connection features from 2D to 3D..."
            pStepProg.StepValue = 1
            pStepProg.Position = 0
        End If

        sShapeName = pOutFClass.ShapeFieldName
        oFields = pOutFClass.Fields
        iShapeIndex = oFields.FindField(sShapeName)
        pDesField = oFields.Field(iShapeIndex)
        pGeomDef = pDesField.GeometryDef
        ' The output class must store Z values, or the run stops with code 20003 before any
        ' feature is created.
        If pGeomDef.HasZ = False Then
            lErr = 20003
            sErr = "HasZ is false for 3D SA Connection feature class!" & vbCrLf & "Operation terminated."
            GoTo ErrHandler
        End If

        'Unique Identifier management
        lNbFeature = pInFClass.FeatureCount(Nothing)
        ReDim dUID(1)

        ' Requests one HYDROID value per input feature from the generator, whether the extension's
        ' server or the one created by ProgID, into dUID; entry lCNT-1 is used for the lCNT-th
        ' feature processed.
        pUIDGen.GetUniqueIDs(pInFClass.AliasName, pInFClass, lNbFeature, dUID, "HYDROID", "", "")

        Dim oFieldsIn As IFields
        Dim oFieldsOut As IFields
        oFieldsIn = pInFClass.Fields
        oFieldsOut = pOutFClass.Fields

        lCNT = 0
        Do Until pInFX Is Nothing
            If pTrackCanceller.Continue = False Then
                lErr = 20000
                sErr = "Operation cancelled by the user!"
                GoTo ErrHandler

            End If
            lCNT = lCNT + 1
            pStepProg.Step()
            pStepProg.Message = "Processing SA Connection " & lCNT & " ... " & "Hit Esc to Cancel"
            ' ISurface.InterpolateShape gives Nothing when a shape cannot be draped, for example
            ' when it lies outside the surface. That feature then gets no output row but is still
            ' counted in lCNT.
            pGeom = InterpolateShape(pISurface, pInFX.Shape)
            If pGeom IsNot Nothing Then
                ' The original 2D shape and the draped result are both passed in, and the returned
                ' geometry replaces pGeom, so a Nothing result here also skips the feature.
                pGeom = CheckDirectionOnGeometry(pInFX.Shape, pGeom, m_pMXDoc)
            End If
            If pGeom IsNot Nothing Then
                ' Marking the draped geometry Z-aware keeps its Z values when it is assigned to
                ' the Z-enabled output shape field.
                ipZAware = pGeom
                ipZAware.ZAware = True

                pOutFX = pOutFClass.CreateFeature
                pOutFX.Shape = pGeom
                'Add attributes
                'Copy all the fields
                For lField = 0 To oFieldsIn.FieldCount - 1
                    sFieldName = oFieldsIn.Field(lField).Name
                    ' Geometry, OID and geodatabase-managed length and area fields are skipped.
                    ' Every other input field must exist by the same name in the output, or
                    ' FindField gives -1 and the assignment raises an error that aborts the run.
                    If oFieldsIn.Field(lField).Type <> esriFieldType.esriFieldTypeGeometry And _
                         oFieldsIn.Field(lField).Type <> esriFieldType.esriFieldTypeOID And _
                         sFieldName <> "Shape_Length" And _
                         sFieldName <> "Shape_Area" And sFieldName <> "SHAPE.LEN" And _
                         sFieldName <> "SHAPE.AREA" Then
                        pOutFX.Value(oFieldsOut.FindField(sFieldName)) = pInFX.Value(lField)
                        ' The name comparison ignores case. A null HydroID stops the whole run
                        ' with code 20003, and the cleanup block then discards every feature
                        ' created so far.
                        If UCase(sFieldName) = UCase(sHydroId) Then
                            If (IsDataNull(pInFX, lField)) Then
                                sErr = "HydroID for SA Connection 2D feature OID " & pInFX.OID & " is null. Operation cancelled."
                                lErr = 20003
                                GoTo ErrHandler
                            End If
                            ' For example, the third processed feature (lCNT 3) gets dUID(2) when
                            ' dUID holds at least three entries. Otherwise its HydroID stays at
                            ' the 0 written just before.
                            pOutFX.Value(lHydroId3DField) = pInFX.Value(lField)
                            pOutFX.Value(lHydroIdField) = 0
                            If Not (dUID.Length < lCNT) Then
                                pOutFX.Value(lHydroIdField) = CInt(dUID(lCNT - 1))
                            End If
                        End If
                    End If
                Next lField
                pOutFX.Store()
            End If
            pInFX = pFCursor.NextFeature
        Loop

        ' The input cursor is released before the edit session ends; the cleanup block does the
        ' same on error paths.
        If Not pFCursor Is Nothing Then
            MiscUtil.ReleaseComObject(pFCursor)
            pFCursor = Nothing
        End If

        ' Saving here commits all created features at once, because every error path calls
        ' StopEditing(False) and discards them instead.
        m_pEditor.StopEditing(True)
        Dim bIsVerifyOK As Boolean
        bIsVerifyOK = VerifyUniqueHydroID(pOutFClass, lHydroId3DField, lHydroIdField)

        ' Reaching this line means no error was trapped, so Err.Number is normally 0 here, the
        ' success code the wrapper tests for.
        CalcRiverElevationsWk = Err.Number

        pStepProg.Hide()
        If m_pUniqueIDExt IsNot Nothing Then
            m_pUniqueIDExt.DisableEvent(False)
        End If
        ' Without this exit, execution would fall into ErrHandler and report an error after a
        ' successful run.
        Exit Function
        Dim sMsg As String
ErrHandler:
        ' Checked failures arrive here by GoTo, are reported through ApErrorHandler, and then fall
        ' into ErrCleanup; runtime errors jump straight to ErrCleanup through On Error.
        ApErrorHandler(20001, "CalcRiverElevationsWk", sErr)
ErrCleanup:
        If Not pFCursor Is Nothing Then
            MiscUtil.ReleaseComObject(pFCursor)
            pFCursor = Nothing
        End If
        If m_pUniqueIDExt IsNot Nothing Then
            m_pUniqueIDExt.DisableEvent(False)
        End If
        CalcRiverElevationsWk = Err.Number
        ' lErr takes precedence over Err.Number, so a user cancel returns 20000 and the wrapper
        ' ends silently.
        If lErr <> 0 Then CalcRiverElevationsWk = lErr
        If pStepProg IsNot Nothing Then pStepProg.Hide()
        ' Any open edit session is abandoned, so no partial output from this run is kept.
        If m_pEditor.EditState <> esriEditState.esriStateNotEditing Then
            m_pEditor.StopEditing(False) 'Abort
        End If
        ' A g_oAppErr whose message is the cancel code leaves m_Err unchanged; without any
        ' g_oAppErr, m_Err gets the VB error number and description.
        If g_oAppErr IsNot Nothing Then
            If g_oAppErr.Message <> CStr(20000) Then
                sMsg = Err.Description
                m_Err = sMsg
            End If
        Else
            m_Err = Err.Number & ", " & Err.Description
        End If

    End Function
    ''' <summary>
    ''' Tiled form of the worker. It walks every tile feature, builds a raster or TIN surface for
    ''' each, and drapes the input features whose shapes that tile contains. Return codes match
    ''' CalcRiverElevationsWk, plus -99 when fewer features were processed than the input holds.
    ''' </summary>
    Function CalcRiverElevationsWk4TerrainTiles( _
            pApProgMgr As ApProgworkMgr, _
            cApLayers As ApLayers, _
            sTitle As String) _
                                                       As Integer

        On Error GoTo ErrCleanup

        Dim pMouseCursor As IMouseCursor
        Dim sErr As String
        Dim pLayer As ApLayer
        Dim lField As Integer
        Dim pWSpace As IWorkspace
        Dim lErr As Integer
        Dim pInFX As IFeature
        Dim pGeom As IGeometry
        Dim bIsInterpolationMemoryBased As Boolean
        Dim pStatusbar As IStatusBar
        Dim pStepProg As IStepProgressor
        Dim pTable As ITable
        Dim lNbFeatures As Integer
        Dim pLayer2D As ApLayer
        Dim sShapeName As String
        Dim oFields As IFields
        Dim pGeomDef As IGeometryDef
        Dim pDesField As IField
        Dim iShapeIndex As Integer
        Dim dUID() As Double
        Dim lNbFeature As Integer
        Dim lHydroId3DField As Integer
        Dim lHydroIdField As Integer
        Dim ipZAware As IZAware
        Dim lNDX As Integer
        Dim m_pBSurface As ISurface
        Dim pRasSurface As Analyst3D.IRasterSurface
        Dim lNbOfFeats As Integer
        Dim pFieldCount As Integer
        Dim pFieldStruct As ILongArray
        ' Keyed by the OID text of each feature already processed, so a feature found again in a
        ' later tile is skipped.
        Dim cDone As New Collection

        lErr = 0

        Init(pApProgMgr.pApp)
        If g_iRunDebug = False Then
            pMouseCursor = New MouseCursor
        End If

        If cApLayers Is Nothing Then
            lErr = 20003
            sErr = "Problem with the input layers,Operation cancelled!"
            GoTo ErrHandler
        End If

        '---------------------------------------------------------
        'Add some checking here
        'Is everything in the dControl found?
        '---------------------------------------------------------
        If cApLayers.Count = 0 Then
            lErr = 20003
            sErr = "Problem with input layers,Operation cancelled!"
            GoTo ErrHandler
        End If

        'Message and bitmap for the progress bar loop
        Dim lLayerLoop As Integer
        lLayerLoop = 0

        If pApProgMgr.pUtils.ProgDebugLevel > 0 Then
            For Each pLayer In cApLayers.Values
                lLayerLoop = lLayerLoop + 1
                sErr = sErr & "Layer" & lLayerLoop & "=" & pLayer.TagName & vbCrLf
                sErr = sErr & Mid(pLayer.ToString, 2) & vbCrLf
            Next
            MsgBox(sErr, MsgBoxStyle.OkOnly, sTitle)
        End If

        'Set the cursor
        If g_iRunDebug = False Then
            pMouseCursor.SetCursor(2)
        End If

        Dim pUID As UID
        pUID = New UID

        Dim sUIDEXTCLASS As String = "ESRI.APWR.ApUniqueIDMgrExt.UniqueIDMgr"
        pUID.Value = sUIDEXTCLASS
        m_pUniqueIDExt = CType(m_pEditor.FindExtension(pUID), ApUniqueIDMgrExt.UniqueIDMgr)

        If m_pUniqueIDExt IsNot Nothing Then
            m_pUniqueIDExt.DisableEvent(True)
            pUIDGen = m_pUniqueIDExt.UniqueIDServer

        Else
            pUIDGen = CreateObject("ESRI.APWR.ApUniqueIDMgr.ApUIDGen")
        End If

        m_pApp.StatusBar.Message(0) = "Converting SA Connections features ..."

        'Open input and output as per the definitions of the config file
        Dim pInFLayer As IFeatureLayer
        Dim pInFClass As IFeatureClass

        pLayer2D = cApLayers.GetApLayerByTagName("SAConnections")
        pInFLayer = pLayer2D.pLayer
        If pInFLayer.Valid = False Then
            lErr = 20003
            sErr = "The 2D SA Connection feature layer is invalid."
            GoTo ErrHandler
        End If

        pInFClass = pInFLayer.FeatureClass

        'open output feature class
        Dim pOutFLayer As IFeatureLayer
        Dim pOutFClass As IFeatureClass

        pLayer = cApLayers.GetApLayerByTagName("SAConnections3D")
        pOutFLayer = pLayer.pLayer
        If pOutFLayer.Valid = False Then
            lErr = 20003
            sErr = "The 3D SA Connections feature layer is invalid."
            GoTo ErrHandler
        End If

        AssignSymbol(pOutFLayer)
        pOutFClass = pOutFLayer.FeatureClass

        ' Unlike the single-surface worker, no surface is chosen here; m_pBSurface is set again
        ' for each tile inside the loop.
        m_pInputGDS = pInFClass
        m_pOutFClass = pOutFClass

        'Open output workspace for Edit
        Dim pOutDtSet As IDataset
        pOutDtSet = pOutFClass
        pWSpace = pOutDtSet.Workspace

        Dim pFCursor As IFeatureCursor
        Dim pOutFX As IFeature
        Dim lCNT As Integer
        Dim sFieldName As String

        Dim pThreeDTileFColl As IFeatureCursor
        Dim pTileFClass As IFeatureClass
        Dim pTileOIDField As ApField
        Dim pTileNameField As ApField
        Dim pTileTypeField As ApField
        Dim lTileOIDField As Integer
        Dim lTileNameField As Integer
        Dim lTileTypeField As Integer
        Dim pThreeDTileRow As IFeature
        Dim sTileName As String
        Dim sTileDir As String
        Dim iTileType As Integer

        Dim pTileFLayer As IFeatureLayer

        ' The fields are copied and the HydroID indices resolved in the same order as in the
        ' single-surface worker, before the tile layer is opened.
        dbUtil.CopyFeatureClassFields(pInFClass, m_pOutFClass, pFieldCount, pFieldStruct)

        m_pEditor.StartEditing(pWSpace)

        Dim pSourceLayer3D As ApLayer
        pSourceLayer3D = cApLayers.GetApLayerByTagName("SAConnections3D")
        Dim aHydroID3DField As ApField
        aHydroID3DField = pSourceLayer3D.Fields.GetApFieldByTagName("SAC2DID")
        lHydroId3DField = pOutFClass.FindField(aHydroID3DField.Name)

        Dim sHydroId As String
        sHydroId = pLayer2D.Fields.GetApFieldByTagName("HydroID").Name
        lHydroIdField = pOutFClass.FindField(sHydroId)

        pFCursor = pInFClass.Search(Nothing, False)

        ' This cursor over all input features is used only when g_bIsTiledPrePro is false; in
        ' tiled mode each tile replaces it with a filtered cursor.
        pInFX = pFCursor.NextFeature

        Dim iGeomType As esriGeometryType
        iGeomType = m_pOutFClass.ShapeType
        If iGeomType = esriGeometryType.esriGeometryPolygon Then
            iGeomType = esriGeometryType.esriGeometryMultiPatch
        End If
        If iGeomType = esriGeometryType.esriGeometryMultiPatch And TypeOf m_pBSurface Is ITin Then
            bIsInterpolationMemoryBased = True
        Else
            bIsInterpolationMemoryBased = False
        End If

        Dim pTrackCanceller As ITrackCancel
        pTrackCanceller = New CancelTracker
        pStatusbar = m_pApp.StatusBar
        pStepProg = pStatusbar.ProgressBar
        pStepProg.Show()
        pTable = pInFClass
        lNbFeatures = pTable.RowCount(Nothing)
        If lNbFeatures > 0 Then
            pStepProg.MaxRange = lNbFeatures
            pStepProg.MinRange = 0
            pStepProg.Message = "Converting SA Connection features from 2D to 3D..."
            pStepProg.StepValue = 1
            pStepProg.Position = 0
        End If

        ' The tile layer must be valid and hold at least one feature. Its TerrainType,
        ' TileDirectory and TileName fields are resolved by tag, and the tile count sets the
        ' number of passes of the outer loop.
        If g_bIsTiledPrePro = True Then
            pLayer = cApLayers.GetApLayerByTagName("TerrainTiles")
            pTileFLayer = pLayer.pLayer
            If pTileFLayer.Valid = False Then
                sErr = "Terrain Tile feature layer invalid."
                lErr = 20003
                GoTo ErrHandler
            End If
            pTileFClass = pTileFLayer.FeatureClass
            If pTileFClass.FeatureCount(Nothing) = 0 Then
                lErr = 20003
                sErr = "No features found in terrain tile layer."
                GoTo ErrHandler
            End If
            pThreeDTileFColl = pTileFClass.Search(Nothing, False)
            pTileTypeField = pLayer.Fields.GetApFieldByTagName("TerrainType")
            lTileTypeField = pTileFClass.FindField(pTileTypeField.Name)
            pTileOIDField = pLayer.Fields.GetApFieldByTagName("TileDirectory")
            lTileOIDField = pTileFClass.FindField(pTileOIDField.Name)
            pTileNameField = pLayer.Fields.GetApFieldByTagName("TileName")
            lTileNameField = pTileFClass.FindField(pTileNameField.Name)
            lNbOfFeats = pTileFClass.FeatureCount(Nothing)
        Else
            ' With no tiles, the outer loop runs once and processes the cursor opened before the
            ' loop.
            lNbOfFeats = 1
        End If

        'Unique Identifier management
        sShapeName = pOutFClass.ShapeFieldName
        oFields = pOutFClass.Fields
        iShapeIndex = oFields.FindField(sShapeName)
        pDesField = oFields.Field(iShapeIndex)
        pGeomDef = pDesField.GeometryDef
        If pGeomDef.HasZ = False Then
            lErr = 20003
            sErr = "HasZ is false for 3D SA Connection feature class!" & vbCrLf & "Operation terminated."
            GoTo ErrHandler
        End If

        lNbFeature = pInFClass.FeatureCount(Nothing)
        ReDim dUID(1)

        ' IDs are requested for the total input feature count, and lCNT runs across all tiles, so
        ' features share one numbering whichever tile they fall in.
        pUIDGen.GetUniqueIDs(pInFClass.AliasName, pInFClass, lNbFeature, dUID, "HYDROID", "", "")

        'Open cursor layer and fields
        Dim oFieldsIn As IFields
        Dim oFieldsOut As IFields
        oFieldsIn = pInFClass.Fields
        oFieldsOut = pOutFClass.Fields

        lNDX = 0
        lCNT = 0
        For lNDX = 0 To (lNbOfFeats - 1)

            If g_bIsTiledPrePro = True Then
                ' Tiles are read in cursor order, one per pass, and the pass count equals the tile
                ' feature count.
                pThreeDTileRow = pThreeDTileFColl.NextFeature

                sTileDir = pThreeDTileRow.Value(lTileOIDField)
                sTileName = pThreeDTileRow.Value(lTileNameField)
                iTileType = pThreeDTileRow.Value(lTileTypeField)

                ' A TerrainType of 0 opens a raster tile from the directory and name; any other
                ' value opens a TIN through dbUtil.OpenTin.
                If iTileType = 0 Then 'Raster

                    Dim pRasRaster As IRaster
                    pRasRaster = GetRaster(sTileDir, sTileName)
                    If pRasRaster Is Nothing Then
                        sErr = "Failed to open GRID at following location:" + vbLf + "Directory: " + sTileDir + vbLf + "Name: " + sTileName
                        ' A raster that cannot be opened uses code 20000, the same as a cancel, so
                        ' after ApErrorHandler reports it the wrapper shows no closing message.
                        lErr = 20000
                        GoTo ErrHandler
                    End If
                    pRasSurface = New Analyst3D.RasterSurface
                    Dim pRasterBandCol As IRasterBandCollection
                    pRasterBandCol = pRasRaster
                    ' Only the first band of the tile raster supplies elevations.
                    pRasSurface.RasterBand = pRasterBandCol.Item(0)

                    m_pBSurface = pRasSurface
                Else
                    Dim pTIN As ITin
                    Dim pGDSTin As IGeoDataset
                    Dim pISurface As ISurface
                    pTIN = dbUtil.OpenTin(sTileDir, sTileName)
                    pGDSTin = pTIN
                    pISurface = pGDSTin
                    m_pBSurface = pISurface
                End If

                'Create new Spatial Filter.
                Dim pSpatialFilter As ISpatialFilter
                pSpatialFilter = New SpatialFilter
                With pSpatialFilter
                    ' The tile's shape is the filter geometry and the relation is Contains, so the
                    ' query returns only input features lying wholly inside this tile.
                    .Geometry = pThreeDTileRow.Shape
                    .GeometryField = UCase(pInFClass.ShapeFieldName)
                    .SpatialRel = esriSpatialRelEnum.esriSpatialRelContains
                End With

                'Find the input features that lie within the current tile feature. One crossing a
                'tile edge is in no tile and is counted as not converted after the loop; one in two
                'overlapping tiles is done for the first only (cDone holds the OIDs done).
                If Not pFCursor Is Nothing Then
                    MiscUtil.ReleaseComObject(pFCursor)
                    pFCursor = Nothing
                End If
                pFCursor = pInFClass.Search(pSpatialFilter, False)
                pInFX = pFCursor.NextFeature

            End If

            Do Until pInFX Is Nothing
                If pTrackCanceller.Continue = False Then
                    lErr = 20000
                    sErr = "Operation cancelled by the user!"
                    GoTo ErrHandler

                End If
                ' A feature already processed in an earlier overlapping tile is skipped before it
                ' is counted, so lCNT counts each OID once.
                If cDone.Contains(CStr(pInFX.OID)) Then pInFX = pFCursor.NextFeature : Continue Do
                cDone.Add(pInFX.OID, CStr(pInFX.OID))
                lCNT = lCNT + 1
                pStepProg.Step()
                pStepProg.Message = "Processing SA Connection " & lCNT & " ... " & "Hit Esc to Cancel"
                ' Each feature is draped on the current tile's surface; a failed interpolation
                ' leaves the feature without output but still counted in lCNT.
                pGeom = InterpolateShape(m_pBSurface, pInFX.Shape)
                If pGeom IsNot Nothing Then
                    pGeom = CheckDirectionOnGeometry(pInFX.Shape, pGeom, m_pMXDoc)
                End If
                If pGeom IsNot Nothing Then
                    ipZAware = pGeom
                    ipZAware.ZAware = True
                    pOutFX = pOutFClass.CreateFeature
                    pOutFX.Shape = pGeom
                    'Add attributes
                    'Copy all the fields
                    For lField = 0 To oFieldsIn.FieldCount - 1
                        sFieldName = oFieldsIn.Field(lField).Name
                        If oFieldsIn.Field(lField).Type <> esriFieldType.esriFieldTypeGeometry And _
                             oFieldsIn.Field(lField).Type <> esriFieldType.esriFieldTypeOID And _
                             sFieldName <> "Shape_Length" And _
                             sFieldName <> "Shape_Area" And sFieldName <> "SHAPE.LEN" And _
                             sFieldName <> "SHAPE.AREA" Then
                            pOutFX.Value(oFieldsOut.FindField(sFieldName)) = pInFX.Value(lField)
                            If UCase(sFieldName) = UCase(sHydroId) Then
                                If (IsDataNull(pInFX, lField)) Then
                                    sErr = "HydroID for SA Connection 2D feature OID " & pInFX.OID & " is null. Operation cancelled."
                                    lErr = 20003
                                    GoTo ErrHandler
                                End If
                                pOutFX.Value(lHydroId3DField) = pInFX.Value(lField)
                                pOutFX.Value(lHydroIdField) = 0
                                ' lCNT is the running count across all tiles; for example, the
                                ' first feature of the second tile after 40 earlier ones has lCNT
                                ' 41 and gets dUID(40) when dUID is long enough.
                                If Not (dUID.Length < lCNT) Then
                                    pOutFX.Value(lHydroIdField) = CInt(dUID(lCNT - 1))
                                End If
                            End If
                        End If
                    Next lField
                    pOutFX.Store()
                End If
                pInFX = pFCursor.NextFeature
            Loop

            ' The tile's filtered cursor is released before the next tile opens a new one.
            If Not pFCursor Is Nothing Then
                MiscUtil.ReleaseComObject(pFCursor)
                pFCursor = Nothing
            End If
        Next

        If Not pThreeDTileFColl Is Nothing Then
            MiscUtil.ReleaseComObject(pThreeDTileFColl)
            pThreeDTileFColl = Nothing
        End If

        ' Features from every tile are saved in one commit, only after all tiles are done.
        m_pEditor.StopEditing(True)

        CalcRiverElevationsWk4TerrainTiles = Err.Number
        ' For example, 120 input features with 115 counted give -99 and the text "Failed to
        ' convert 5". Features skipped by the interpolation or direction checks were still counted
        ' and do not add to this number.
        If lCNT < lNbFeature Then
            CalcRiverElevationsWk4TerrainTiles = -99
            m_Err = "Failed to convert " & (lNbFeature - lCNT) & " SA Connection features" & vbLf & _
            "You may have SA Connections intersecting multiple tiles." & vbLf & _
            "TelnoVik requires that each SA Connection be completely contained in single tile."
        End If

        pStepProg.Hide()
        If m_pUniqueIDExt IsNot Nothing Then
            m_pUniqueIDExt.DisableEvent(False)
        End If
        Exit Function
        Dim sMsg As String
ErrHandler:
        ApErrorHandler(20001, "CalcRiverElevationsWk4TerrainTiles", sErr)
ErrCleanup:
        If Not pFCursor Is Nothing Then
            MiscUtil.ReleaseComObject(pFCursor)
            pFCursor = Nothing
        End If
        If m_pUniqueIDExt IsNot Nothing Then
            m_pUniqueIDExt.DisableEvent(False)
        End If
        ' The tile cursor is released here as well, because an error can occur partway through the
        ' tiles.
        If Not pThreeDTileFColl Is Nothing Then
            MiscUtil.ReleaseComObject(pThreeDTileFColl)
            pThreeDTileFColl = Nothing
        End If

        CalcRiverElevationsWk4TerrainTiles = Err.Number
        If lErr <> 0 Then CalcRiverElevationsWk4TerrainTiles = lErr
        If pStepProg IsNot Nothing Then pStepProg.Hide()
        If m_pEditor.EditState <> esriEditState.esriStateNotEditing Then
            m_pEditor.StopEditing(False)
        End If
        If g_oAppErr IsNot Nothing Then
            If g_oAppErr.Message <> CStr(20000) Then
                sMsg = Err.Description
                m_Err = sMsg
            End If
        Else
            m_Err = Err.Number & ", " & Err.Description
        End If

    End Function
    ''' <summary>
    ''' Drapes a polygon over a TIN, and for each part inserts it into the TIN in memory as a
    ''' hard-edged polygon tagged with one unique triangle tag value. It then extracts the tagged
    ''' triangles as triangle strips into a multipatch. StopEditing(False) discards the in-memory
    ''' TIN changes, and an empty result returns Nothing.
    ''' </summary>
    Private Function PolygonToMultiPatch(ByVal pInPoly As IPolygon, ByVal pTinAdv As ITinAdvanced2) As IMultiPatch
        Dim pTinEd As ITinFeatureEdit
        pTinEd = pTinAdv
        pTinEd.StartInMemoryEditing()
        Dim pClipped As IPolygon
        Dim pSurf As ISurface

        pSurf = pTinAdv
        pClipped = InterpolateShape(pSurf, pInPoly)
        If pClipped Is Nothing Then
            Return Nothing
        End If
        Dim pCollCl As IGeometryCollection
        pCollCl = pClipped

        Dim n As Integer
        n = pCollCl.GeometryCount - 1

        Dim pColl As IGeometryCollection
        Dim pPol As IGeometry

        Dim pZAware As IZAware
        pColl = New Polygon
        pZAware = pColl
        pZAware.ZAware = True
        pPol = pColl

        Dim p As Integer
        ' A single unused triangle tag value is generated once and reused for every part, so the
        ' value filter below selects only triangles tagged by the last inserted part.
        p = pTinAdv.GenerateUniqueTagValue(esriTinElementType.esriTinTriangle)

        Dim pTinFeatureSeed As ITinFeatureSeed
        pTinFeatureSeed = New TinTriangle
        pTinFeatureSeed.UseTagValue = True
        Dim pOutColl As IGeometryCollection
        pOutColl = New MultiPatch
        Dim e As Integer
        Dim pTinPoly As ITinPolygon
        Dim enumtris As IEnumTinTriangle
        Dim idx As Integer
        Dim triindices As ILongArray
        Dim pGeom As IGeometry
        Dim pTinValueFilter As ITinValueFilter

        pTinValueFilter = New TinValueFilter
        pTinValueFilter.ActiveBound = esriTinBoundType.esriTinUniqueValue
        pTinValueFilter.UniqueValue = p
        ' pColl holds one part at a time: the part is added, inserted into the TIN and extracted,
        ' and then SetEmpty on the same object clears it for the next part.
        For e = 0 To n
            pColl.AddGeometry(pCollCl.Geometry(e))
            pTinEd.AddPolygonZ(pColl, esriTinEdgeType.esriTinHardEdge, p, 0, 0, pTinFeatureSeed)
            pTinPoly = pTinAdv.ExtractPolygon(pTinFeatureSeed, pTinValueFilter, False)
            enumtris = pTinPoly.AsTriangles
            ' Strip indices arrive in batches of up to 512, and a Nothing result ends the batches
            ' for this part. Each index is a TIN node turned into a point of a new TriangleStrip.
            triindices = enumtris.NextTriangleStripIndices(512)
            Do Until triindices Is Nothing
                Dim pPts As IPointCollection
                pPts = New TriangleStrip
                For idx = 0 To triindices.Count - 1
                    Dim pPt As IPoint
                    pPt = New Point
                    pTinAdv.QueryElementAsGeometry(esriTinElementType.esriTinNode, triindices.Element(idx), pPt)
                    pPts.AddPoint(pPt)
                Next idx
                pOutColl.AddGeometry(pPts)
                triindices = enumtris.NextTriangleStripIndices(512)
            Loop
            pPol.SetEmpty()
        Next

        Dim pTinEd2 As ITinEdit
        pTinEd2 = pTinEd
        pTinEd2.StopEditing(False)
        pGeom = pOutColl
        If pGeom.IsEmpty = True Then
            pOutColl = Nothing
        End If
        Return pOutColl
    End Function

    ''' <summary>
    ''' Gives the layer a grey line symbol 2 points wide through its simple renderer, then refreshes
    ''' the table of contents and the view. The error handler swallows every failure, so a layer
    ''' whose renderer is not a simple renderer keeps its symbology.
    ''' </summary>
    Private Sub AssignSymbol(ByVal pLineFeatureLayer As IFeatureLayer)
        Dim pGeoFeatureLayer As IGeoFeatureLayer
        Dim pColor As IColor
        Dim pLineSymbol As ILineSymbol
        Dim pSimpleRenderer As ISimpleRenderer
        'create a symbol
        On Error GoTo ErrHandler
        pGeoFeatureLayer = pLineFeatureLayer
        ' The RGB value 128,128,128 is a mid grey, and the width is set in points.
        pColor = ApConfigWork.pApProgMgr.pUtils.GetRGBColor(128, 128, 128)
        pLineSymbol = New SimpleLineSymbol
        pLineSymbol.Color = pColor
        pLineSymbol.Width = 2

        pSimpleRenderer = pGeoFeatureLayer.Renderer
        pSimpleRenderer.Symbol = pLineSymbol
        ApConfigWork.pApProgMgr.pMxDoc.UpdateContents()
        ApConfigWork.pApProgMgr.pMxDoc.ActiveView.Refresh()
        Exit Sub
ErrHandler:
    End Sub
End Class
