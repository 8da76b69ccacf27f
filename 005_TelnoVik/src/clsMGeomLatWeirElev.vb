' Adds an ArcMap command that turns 2D lateral structure features into 3D features whose Z values
' come from a terrain surface. OnClick checks that the document is saved, ends any open edit
' session and calls CalcLWElevationsWp. CalcLWElevationsWp has the user pick three layers: the 2D
' structures, the terrain and the 3D output layer. It then hands them to CalcLWElevationsWk when
' the terrain is one TIN or DEM, or to CalcLWElevationsWk4TerrainTiles when the terrain is a tile
' index. Both workers open an edit session on the output workspace and write one 3D feature per
' source feature, each with a new HydroID, using PolygonToMultiPatch for multipatch output over a
' TIN. The methods share state through fields: Init must set m_pEditor before a worker runs, the
' unique-ID extension's events stay off while a worker runs, and a worker leaves its failure text
' in m_err for the wrapper to show.
Imports System.Runtime.InteropServices
Imports ESRI.APWR
Imports ESRI.APWR.ApFramework
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Analyst3D
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Display

''' <summary>
''' The three GUID constants below give the class a fixed COM identity, so ArcMap creates the
''' command by ClassId. Changing them makes it a different registered command, and any toolbar
''' placement of the old one is lost.
''' </summary>
<ComClass(clsMGeomLatWeirElev.ClassId, clsMGeomLatWeirElev.InterfaceId, clsMGeomLatWeirElev.EventsId)>
Public Class clsMGeomLatWeirElev
    Inherits BaseCommand

    Public Const ClassId As String = "3E3A84A5-B6AA-492D-8769-BD4A6B4C41C8"
    Public Const InterfaceId As String = "A37C23A0-ABB2-471B-90F8-3D6B85407B28"
    Public Const EventsId As String = "03F3DD1B-7E9C-4527-9345-012062A270A7"

    ''' <summary>
    ''' Runs during COM registration. MxCommands.Register adds the class to ArcMap's command
    ''' component category, which is what lets the command appear in the Customize dialog.
    ''' </summary>
    <ComRegisterFunction()>
    Public Shared Sub Reg(regKey As String)
        'Register the TelnoVik clsMGeomLatWeirElev object in the the GeoRas category.
        MxCommands.Register(regKey)
    End Sub

    ''' <summary>
    ''' Counterpart of Reg, run when the assembly is unregistered. It removes the class from the
    ''' same ArcMap command category.
    ''' </summary>
    <ComUnregisterFunction()>
    Public Shared Sub Unreg(regKey As String)
        'Unregister the TelnoVik clsMGeomLatWeirElev object in the the GeoRas category.
        MxCommands.Unregister(regKey)
    End Sub

    ''' <summary>
    ''' Hosting application, set by OnCreate or Init. Enabled and OnClick dereference it, so both
    ''' depend on OnCreate having received an IMxApplication hook.
    ''' </summary>
    Private m_pApp As IApplication
    Private m_pMXDoc As IMxDocument
    Private m_pMap As IMap
    ''' <summary>
    ''' Shares its name with its type. Through this name the code reads the configuration flags
    ''' g_bIsTiledPrePro and g_bIsTINPrePro, which choose the terrain layer and the worker, and
    ''' g_oAppErr, whose message "20000" marks a cancelled run.
    ''' </summary>
    Private GeoRasNetConfig As GeoRasNetConfig
    Private m_sHelpTopic As String
    ''' <summary>
    ''' m_err holds the failure text a worker produces. CalcLWElevationsWp shows it when the worker
    ''' returns anything other than 0 or 20000 and the run is not silent.
    ''' </summary>
    Private m_err As String, m_lErr As Integer
    Private m_ApConfig As ApConfig, m_pLayer As ILayer
    ''' <summary>
    ''' Editor taken from ApConfigWork.Editor by Init or OnClick. The workers use it to open and
    ''' close their edit session and to find the unique-ID extension.
    ''' </summary>
    Private m_pEditor As IEditor
    Private m_pInputGDS As IGeoDataset
    ''' <summary>
    ''' The TIN dataset that PolygonToMultiPatch receives. It is set only when the surface is a TIN,
    ''' which is also the only case in which the multipatch path runs.
    ''' </summary>
    Private m_pInputSurfGDS As IGeoDataset
    ''' <summary>
    ''' The 3D output feature class, set by each worker before its edit session starts.
    ''' </summary>
    Private m_pOutFClass As IFeatureClass
    ''' <summary>
    ''' Unique-ID manager extension found on the editor. Its events are switched off while a worker
    ''' writes features and switched back on at every exit, and CalcLWElevationsWp switches them on
    ''' again as a second guard.
    ''' </summary>
    Private m_pUniqueIDExt As ApUniqueIDMgrExt.UniqueIDMgr
    Private m_bIsTerrainTiled As Boolean
    ''' <summary>
    ''' HydroID generator. It comes from the extension's UniqueIDServer when the extension is
    ''' loaded, or is created by its ProgID otherwise.
    ''' </summary>
    Private pUIDGen As ApUniqueIDMgr.ApUIDGen

    ''' <summary>
    ''' Fills the caption, category, tooltip and help values that BaseCommand exposes to ArcMap.
    ''' </summary>
    Public Sub New()
        Try

            m_caption = "Elevations"
            m_category = "GeoRasNet"
            m_message = "Elevations"
            m_toolTip = "Elevations"
            m_name = "Elevations"
            m_helpID = 40
            ' The help file name is read at construction, which happens before OnCreate calls
            ' initConfig.
            m_helpFile = GeoRasNetConfig.g_sHelpFileName

        Catch ex As Exception

            ' A failure is reported in a box rather than rethrown, so ArcMap still gets a command
            ' object.
            MsgBox("ApCommand construction failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning")

        Finally

        End Try

    End Sub


    ''' <summary>
    ''' ArcMap passes the application as the hook. Only an IMxApplication hook sets m_pApp; in
    ''' another host it stays Nothing, and Enabled then returns False through its error handler.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)

        Try

            If TypeOf hook Is IMxApplication Then


                m_pApp = hook
                m_pMXDoc = m_pApp.Document

                ' Loads TelnoVik.xml so the configuration flags are available. OnClick loads the
                ' file again before each run.
                GeoRasNetConfig.initConfig("TelnoVik.xml", False, "Ap", 0, "")


            End If

        Catch ex As Exception

            ApConfigBasic.ShowMsg("ApCommand creation failure: " & ex.Message, MsgBoxStyle.Exclamation,
                                  "Warning", False, -1L)

        Finally

        End Try

    End Sub

    ''' <summary>
    ''' The order of steps matters: load the configuration, require a saved document, pick up the
    ''' editor, require the framework, read the help topic, end any open edit session, then run the
    ''' conversion with messages shown.
    ''' </summary>
    Public Overrides Sub OnClick()


        Try

            GeoRasNetConfig.initConfig("TelnoVik.xml", False, "Ap", 0, "")
            m_pMXDoc = m_pApp.Document
            m_pMap = m_pMXDoc.FocusMap

            ' A False result stops the command before any layer is read or any edit is made.
            Dim status As Boolean = ApConfigWork.apProgMgr.pUtils.IsDocumentSaved(m_pApp, _
                      "Please save the ArcMap document before continuing.", Me.m_toolTip, False)

            ' Exit Try jumps past End Try, which ends OnClick.
            If status = False Then Exit Try


            m_pMXDoc = m_pApp.Document
            m_pMap = m_pMXDoc.FocusMap

            m_pEditor = ApConfigWork.Editor
            If GeoRasNetConfig.g_bXmlLoaded = False Then
                GeoRasNetConfig.initConfig("TelnoVik.xml", False, "Ap", 0, "")
            End If
            If ApConfigWork.pApProgMgr Is Nothing Then Exit Try
            ' Looks up a help topic for the LateralStructuresElevations function under this
            ' configuration node. An empty result falls back to the caption on the next line.
            m_sHelpTopic = ApConfigWork.pApProgMgr.GetFunctionParam(ApConfig.ConfigNodeName(""), _
                                                                    "LateralStructuresElevations", _
                                                                    ApConfigWork.pApProgMgr.GetResString(ApConfigWork.ApKeyConstants.hHelpTopic), _
                                                                     "", "")

            m_sHelpTopic = IIf(m_sHelpTopic = "", m_caption, m_sHelpTopic)
            ' A session that is already open is closed here, saved or discarded as the user
            ' chooses, because the worker later starts its own session on the output workspace.
            If m_pEditor.EditState = esriEditState.esriStateEditing Then
                If MsgBox("Do you want to save edits?", MsgBoxStyle.YesNo, "Assign River/ReachID to XS Cutlines") = MsgBoxResult.Yes Then
                    m_pEditor.StopEditing(True)
                Else
                    m_pEditor.StopEditing(False)
                End If

            End If

            Dim etVal As Integer

            ' An isilent value of 0 skips Init, since the fields were just set above, and lets the
            ' success or failure box appear at the end.
            etVal = CalcLWElevationsWp(0, m_pApp)

            ' Redraws the map so that the new 3D features become visible.
            ApConfigWork.pApProgMgr.pMxDoc.ActiveView.Refresh()

        Finally

        End Try

    End Sub

    ''' <summary>
    ''' The command is enabled only when the 3D Analyst extension is found. If the extension is
    ''' found but switched off, the property tries to switch it on. Any raised error, for example
    ''' m_pApp being Nothing before OnCreate, lands at the handler, which returns False.
    ''' </summary>
    Public Overrides ReadOnly Property Enabled() As Boolean

        Get
            On Error GoTo hell
            Dim pExtensionConfig As IExtensionConfig
            Me.m_enabled = False
            ' pExtensionConfig has only just been declared, so this test is always true and the
            ' lookup runs on every call.
            If pExtensionConfig Is Nothing Then
                pExtensionConfig = m_pApp.FindExtensionByName("3D Analyst")
            End If
            If Not pExtensionConfig Is Nothing Then
                If pExtensionConfig.State = esriExtensionState.esriESEnabled Then
                    Return True
                Else
                    ' Setting State asks ArcMap to turn the extension on. If that assignment
                    ' raises an error, the handler returns False and the command stays disabled.
                    pExtensionConfig.State = esriExtensionState.esriESEnabled
                    Return True
                End If

            End If

            Exit Property
hell:
            Return False
        End Get

    End Property

    'initiates objects
    Private Sub Init(ByVal hook As Object)
        ' Sets the application, document, map and editor fields from the hook and loads the
        ' configuration if it is not loaded yet. On an error it shows the number and text and
        ' returns, so fields after the failing step stay as they were.
        On Error GoTo ProcError
        m_pApp = hook
        m_pMXDoc = m_pApp.Document
        m_pMap = m_pMXDoc.FocusMap

        m_pEditor = ApConfigWork.Editor
        If GeoRasNetConfig.g_bXmlLoaded = False Then
            GeoRasNetConfig.initConfig("TelnoVik.xml", False, "Ap", 0, "")
        End If
        Exit Sub
ProcError:
        MsgBox(CStr(Err.Number) & ", " & Err.Description)

    End Sub

    ''' <summary>
    ''' Runs the whole conversion and returns the worker's code: 0 on success, 20000 when the run is
    ''' cancelled, -99 when tiles left structures unconverted, and an error number otherwise. When
    ''' isilent is 1, Init runs first and the final success or failure box is not shown. Other
    ''' message boxes still appear.
    ''' </summary>
    Public Function CalcLWElevationsWp(ByVal isilent As Integer, pApp As IApplication) As Integer

        On Error GoTo hell

        If isilent = 1 Then
            Init(pApp)
        End If

        ' Without the framework the function returns its default of 0 and converts nothing.
        If ApConfigWork.pApProgMgr Is Nothing Then
            MsgBox("ApFramework is not loaded, load the framework and try again!")
            Exit Function
        End If

        ' Called before g_bIsTiledPrePro and g_bIsTINPrePro are read below.
        MiscUtil.GetPreProTerrainOptions()

        Dim pErrorMsg As String, sErrDesc As String
        Dim lRetVal As Integer
        'get and fill the layers needed
        Dim clsLayers As ApFramework.dCollection, clsApLayers As ApFramework.ApLayers, clsLayersInfo As ApFramework.dCollection
        Dim slayers As String, sMinScaleValues As String, sMaxScaleValues As String, sScaleCodes As String
        ' Each list is comma-separated with one position per layer, always in the order 2D
        ' structures, terrain, 3D output. Only the terrain entry changes between the branches:
        ' TerrainTin, TerrainDEM or TerrainTiles.
        If GeoRasNetConfig.g_bIsTiledPrePro = False Then
            If GeoRasNetConfig.g_bIsTINPrePro = True Then
                slayers = "LateralStructures,TerrainTin,LateralStructures3D"
                sScaleCodes = "1,1,0"
                sMaxScaleValues = "0,0,8"
            Else
                slayers = "LateralStructures,TerrainDEM,LateralStructures3D"
                sScaleCodes = "1,1,0"
                sMaxScaleValues = "0,0,8"
            End If
        Else
            slayers = "LateralStructures,TerrainTiles,LateralStructures3D"
            sScaleCodes = "1,1,0"
            sMaxScaleValues = "0,0,8"
        End If

        Dim sIsOptionalValues As String, sMinScaleCodes As String, sInitialValues As String, sDefs As String, _
            ssourceLayers As String, slayersCaptions As String, slayersTagNames As String
        If GeoRasNetConfig.g_bIsTiledPrePro = False Then
            If GeoRasNetConfig.g_bIsTINPrePro = True Then
                ' These per-layer settings follow the same three-position order. The branches
                ' differ only in the terrain position, for example its optional code is 4 for a
                ' TIN, 1 for a DEM and 0 for tiles.
                sIsOptionalValues = "0,4,0"
                sMinScaleCodes = "3,7,3"
                sInitialValues = ""
                sDefs = ""
                slayersTagNames = "LateralStructures,TerrainTin,LateralStructures3D"
                slayersCaptions = "Lateral Structures, Terrain TIN, Lateral Structures Profiles"
                ssourceLayers = "LateralStructures, TerrainTin, LateralStructures3D"
            Else
                sIsOptionalValues = "0,1,0"
                sMinScaleCodes = "3,7,3"
                sInitialValues = ""
                sDefs = ""
                slayersTagNames = "LateralStructures,TerrainDEM,LateralStructures3D"
                slayersCaptions = "Lateral Structures, Terrain DEM, Lateral Structures Profiles"
                ssourceLayers = "LateralStructures, TerrainDEM, LateralStructures3D"
            End If
        Else
            sIsOptionalValues = "0,0,0"
            sMinScaleCodes = "3,4,3"
            sInitialValues = ""
            sDefs = ""
            slayersTagNames = "LateralStructures,TerrainTiles,LateralStructures3D"
            slayersCaptions = "Lateral Structures, Terrain Tiles, Lateral Structures Profiles"
            ssourceLayers = "LateralStructures, TerrainTiles, LateralStructures3D"
        End If

        ' Layers2ArrayList combines the parallel lists into one layer description per position.
        ' The lists must therefore have the same number of entries.
        Dim alLayersInfo As ArrayList = MiscUtil.Layers2ArrayList(slayers, sScaleCodes, sMaxScaleValues, _
                       sIsOptionalValues, sMinScaleCodes, sInitialValues, sDefs, slayersTagNames, slayersCaptions, ssourceLayers)

        Dim sTitle As String = "Lateral Structures Profiles"

        ' Dialog settings: the title, the help file and topic, the focus map's element name and
        ' the configuration node.
        Dim alParams As ArrayList = MiscUtil.Params2ArrayList(sTitle, GeoRasNetConfig.g_sHelpFileName, _
                                                              m_sHelpTopic, 0, ApConfigWork.pApProgMgr.GetElementName(ApConfigWork.pApProgMgr.pMxDoc.FocusMap), ApConfig.ConfigNodeName(""))
        ' Each string requests one field on a layer by layer tag and field tag, followed by codes
        ' and names. The workers later look fields up by these same tags (HydroID, LS2DID,
        ' TileDirectory, TileName, TerrainType), so the tags here and there must match. The tile
        ' fields are requested only in tiled mode.
        Dim clsTargetLayerFields As New Collection

        With clsTargetLayerFields
            .Add("LateralStructures, HydroID, 1, 1, 8, 0, 0, HydroID, HydroID, HydroID")
            .Add("LateralStructures3D, LS2DID, 0, 1, 8, 1, 0, LS2DID, LS2DID, LS2DID")
            If GeoRasNetConfig.g_bIsTiledPrePro = True Then
                .Add("TerrainTiles, HydroID, 0, 1, 8, 0, 0, HydroID, HydroID, HydroID")
                .Add("TerrainTiles, TerrainType, 1, 0, 1, 0, 0, TerrainType, TerrainType, TerrainType")
                .Add("TerrainTiles, TileName, 1, 4, 32, 0, 0, TileName, TileName, TileName")
                .Add("TerrainTiles, TileDirectory, 1, 4, 200, 0, 0, TileDirectory, TileDirectory, TileDirectory")
            End If
        End With

        Dim pLateralStrForm As New frmLateralStrElev
        ' Shows frmLateralStrElev so the user can pick the layers. Item 0 of the result holds the
        ' chosen ApLayers, and item 1 holds an error object when item 0 is Nothing.
        clsLayers = MiscUtil.GetApLayersByWrapper(ApConfigWork.pApProgMgr, alLayersInfo, alParams, clsTargetLayerFields, pLateralStrForm, clsLayersInfo)

        If clsLayers Is Nothing Then
            pErrorMsg = "Problem with input themes.  Operation cancelled!"
            ' The jump runs ApErrorHandler and then falls into the hell block, so the return value
            ' becomes Err.Number.
            GoTo ErrMsg
        Else
            clsApLayers = clsLayers.GetValue(0)
            If clsApLayers Is Nothing Then
                pErrorMsg = "Problem with input themes.  Operation cancelled!"
                ' 20000 marks a cancel. The box appears only when the error message is not
                ' "20000", so a cancelled dialog ends without a message and the function returns
                ' 20000.
                lRetVal = 20000
                GeoRasNetConfig.g_oAppErr = clsLayers.GetValue(1)
                If GeoRasNetConfig.g_oAppErr IsNot Nothing Then
                    If GeoRasNetConfig.g_oAppErr.Message <> "20000" Then
                        sErrDesc = GeoRasNetConfig.g_oAppErr.ToString()
                        MsgBox(sErrDesc & " " & pErrorMsg, vbOKOnly, sTitle)
                    End If
                End If
            Else
                ' A single TIN or DEM goes to CalcLWElevationsWk, and a tile index goes to
                ' CalcLWElevationsWk4TerrainTiles. Both return 0 on success and leave their
                ' failure text in m_err.
                If GeoRasNetConfig.g_bIsTiledPrePro = False Then
                    lRetVal = CalcLWElevationsWk(ApConfigWork.pApProgMgr, clsApLayers, sTitle)
                Else
                    lRetVal = CalcLWElevationsWk4TerrainTiles(ApConfigWork.pApProgMgr, clsApLayers, sTitle)
                End If

                ' A return of 20000 shows nothing. For any other non-zero code, such as -99 from
                ' the tile worker, the box shows m_err.
                If lRetVal <> 20000 Then
                    If isilent = 0 Then
                        If lRetVal = 0 Then
                            MsgBox("Lateral Structures converted to 3D layer successfully!", vbOKOnly, sTitle)
                        Else
                            MsgBox(m_err, MsgBoxStyle.OkOnly, sTitle)

                        End If
                    End If
                End If
            End If
        End If

        ' On the normal exit the unique-ID events are switched back on even if the worker already
        ' did so. Calling this twice leaves them on.
        CalcLWElevationsWp = lRetVal

        If m_pUniqueIDExt IsNot Nothing Then
            m_pUniqueIDExt.DisableEvent(False)
        End If

        Exit Function

' Execution continues into the hell block, which sets the return value to Err.Number and
' re-enables the events.
ErrMsg:
        GeoRasNetConfig.ApErrorHandler(20001, "Elevations", pErrorMsg)
hell:
        CalcLWElevationsWp = Err.Number

        If m_pUniqueIDExt IsNot Nothing Then
            m_pUniqueIDExt.DisableEvent(False)
        End If

        ' When g_oAppErr is set, the message "20000" marks a cancel and suppresses the box.
        ' Without g_oAppErr, the raw error number and text are shown.
        If GeoRasNetConfig.g_oAppErr IsNot Nothing Then

            If GeoRasNetConfig.g_oAppErr.Message <> "20000" Then

                pErrorMsg = Err.Description
                MsgBox(pErrorMsg, vbOKOnly, sTitle)

            End If

        Else
            MsgBox(CStr(Err.Number) & ", " & Err.Description, vbOKOnly, sTitle)

        End If

    End Function

    ''' <summary>
    ''' Converts every 2D structure using a single surface: the TIN dataset itself, or a
    ''' RasterSurface over the DEM. Every check that fails sets sMsg and jumps to ErrHandler, which
    ''' reports sMsg and falls into hell for cleanup. The function returns Err.Number, which is 0
    ''' after a clean run.
    ''' </summary>
    Public Function CalcLWElevationsWk(ByVal pApProgMgr As ApFramework.ApProgworkMgr, ByVal cApLayers As ApFramework.ApLayers, ByVal sTitle As String) As Integer
        On Error GoTo hell

        ' Init refreshes m_pEditor and the other fields from the framework's application, so this
        ' worker also runs correctly when called without OnClick.
        Init(ApConfigWork.pApProgMgr.pApp)

        Dim pMouseCursor As IMouseCursor
        ' The cursor object exists only when debug is off. The SetCursor call below is guarded by
        ' the same test, so it never runs on Nothing.
        If GeoRasNetConfig.g_iRunDebug = DebugFlag.DebugOff Then
            pMouseCursor = New MouseCursor
        End If

        Dim iCount As Integer, sMsg As String, pErrorMsg As String
        Dim iApLayers As Integer, j As Integer
        If cApLayers Is Nothing Then
            iCount = 20003
            sMsg = "Problem with the input layers,Operation cancelled!"
            GoTo ErrHandler
        ElseIf cApLayers.Count = 0 Then
            iCount = 20003
            sMsg = "Problem with input layers,Operation cancelled!"
            GoTo ErrHandler
        End If

        iApLayers = 0

        Dim sMessage As String

        ' At a positive debug level, the tag and description of every chosen layer are listed in
        ' one box before any work starts.
        If pApProgMgr.pUtils.ProgDebugLevel > 0 Then
            For Each pTargetLayer As ApFramework.ApLayer In cApLayers.Values
                iApLayers = iApLayers + 1

                sMessage = sMessage & "Layer" & iApLayers & "=" & pTargetLayer.TagName & vbCr & vbLf
                sMessage = sMessage & pTargetLayer.ToString("  ") & vbCr & vbLf
            Next
            MsgBox(sMessage, MsgBoxStyle.OkOnly, sTitle)
        End If

        If GeoRasNetConfig.g_iRunDebug = DebugFlag.DebugOff Then
            pMouseCursor.SetCursor(2)

        End If

        ' The UID value is a ProgID, and FindExtension returns the ID manager extension only if
        ' the editor has it loaded. Its events stay off until one of the exits below switches them
        ' back on.
        Dim AppUID As New UID
        Dim UniqueIDExtClass As String
        UniqueIDExtClass = "ESRI.APWR.ApUniqueIDMgrExt.UniqueIDMgr"
        AppUID.Value = UniqueIDExtClass
        m_pUniqueIDExt = m_pEditor.FindExtension(AppUID)
        If m_pUniqueIDExt IsNot Nothing Then
            m_pUniqueIDExt.DisableEvent(True)
            pUIDGen = m_pUniqueIDExt.UniqueIDServer
        Else
            pUIDGen = CreateObject("ESRI.APWR.ApUniqueIDMgr.ApUIDGen")
        End If

        Dim lkIncr As Integer, pFieldIndexes As ILongArray
        m_pApp.StatusBar.Message(0) = "Converting Lateral Structures features ..."

        Dim pSourceLayer As ApFramework.ApLayer
        pSourceLayer = cApLayers.GetApLayerByTagName("LateralStructures")
        Dim pLStrFLayer As IFeatureLayer

        pLStrFLayer = pSourceLayer.pLayer
        ' An invalid layer has a broken data source, so the run stops before any feature class is
        ' read.
        If pLStrFLayer.Valid = False Then
            iCount = 20003
            sMsg = "Lateral Structure layer is invalid."
            GoTo ErrHandler
        End If

        Dim pLStrFClass As IFeatureClass

        pLStrFClass = pLStrFLayer.FeatureClass

        If pLStrFClass.FeatureCount(Nothing) = 0 Then
            iCount = 20003
            sMsg = "No features found in lateral structure layer."
            GoTo ErrHandler
        End If

        Dim pLStrFieldHydroID As ApFramework.ApField
        pLStrFieldHydroID = pSourceLayer.Fields.GetApFieldByTagName("HydroID")

        Dim iIndex As Integer

        iIndex = pLStrFClass.FindField(pLStrFieldHydroID.Name)

        Dim lOid As Integer
        ' CheckHydroID returns 0 when the source HydroIDs are usable. It returns -99 when they are
        ' invalid as a whole, and any other value is the OID of a feature whose HydroID is null.
        ' Each non-zero case stops the run before editing starts.
        lOid = MiscUtil.CheckHydroID(pLStrFClass, iIndex)

        If lOid <> 0 Then

            If lOid = -99 Then
                iCount = 20003
                sMsg = "HydroID for lateral structure features are invalid."
                GoTo ErrHandler

            Else
                iCount = 20003
                sMsg = "HydroID for lateral structure feature OID " & CStr(lOid) & " is null."
                GoTo ErrHandler

            End If

        End If

        'Assign LS2D Surface Elevations
        'read LStr layer
        Dim pLSStrLayer As ApFramework.ApLayer = Nothing
        pLSStrLayer = cApLayers.GetApLayerByTagName("LateralStructures3D")

        Dim pLStr3DFLayer As IFeatureLayer = Nothing
        pLStr3DFLayer = pLSStrLayer.pLayer
        Dim pLStr3DFClass As IFeatureClass = Nothing
        pLStr3DFClass = pLStr3DFLayer.FeatureClass
        ' Gives the output layer a gray line symbol before it is filled.
        AssignSymbol(pLStr3DFLayer)

        'copy from LStr feature class -  existing features if any
        m_pInputGDS = pLStrFClass
        m_pOutFClass = pLStr3DFClass
        Dim pSurface As ISurface
        ' A TIN dataset serves both as the ISurface and as m_pInputSurfGDS for the multipatch
        ' path. A DEM is wrapped in a RasterSurface over its first band, index 0, and takes the
        ' interpolation path only.
        If GeoRasNetConfig.g_bIsTINPrePro = True Then
            ' read Terrain layer - TerrainTIN
            Dim pTerrainLayer As ApFramework.ApLayer = Nothing
            pTerrainLayer = cApLayers.GetApLayerByTagName("TerrainTin")

            Dim pTinLayer As ITinLayer
            pTinLayer = pTerrainLayer.pLayer
            m_pInputSurfGDS = pTinLayer.Dataset
            pSurface = m_pInputSurfGDS
        Else
            Dim pTerrainLayerDEM As ApFramework.ApLayer = Nothing
            pTerrainLayerDEM = cApLayers.GetApLayerByTagName("TerrainDEM")
            Dim pRAsLayer As IRasterLayer

            pRAsLayer = pTerrainLayerDEM.pLayer
            Dim pRasterSurface As IRasterSurface
            Dim pRasDs As IRaster
            pRasDs = pRAsLayer.Raster
            pRasDs = pRAsLayer.Raster

            pRasterSurface = New RasterSurface
            Dim pRasBandColl As IRasterBandCollection = pRasDs
            pRasterSurface.RasterBand = pRasBandColl.Item(0)
            pSurface = pRasterSurface
        End If
        Dim pDs As IDataset, pWs As IWorkspace
        pDs = pLStr3DFClass
        ' The edit session opens on the workspace of the 3D class, so only output writes belong to
        ' it. The 2D class is only read.
        pWs = pDs.Workspace
        ' The edit session is opened on the workspace of the output class. Fields are copied
        ' before it starts, before any feature is created and before the target field indexes are
        ' looked up below.
        dbUtil.CopyFeatureClassFields(pLStrFClass, m_pOutFClass, lkIncr, pFieldIndexes)
        m_pEditor.StartEditing(pWs)

        Dim pLStrFCursor As IFeatureCursor
        ' A Nothing filter returns every source feature. With recycling off, each NextFeature call
        ' yields a separate feature object.
        pLStrFCursor = pLStrFClass.Search(Nothing, False)


        Dim pSrcFeat As IFeature
        pSrcFeat = pLStrFCursor.NextFeature


        Dim pFeatureType As esriGeometryType
        pFeatureType = m_pOutFClass.ShapeType()
        ' The multipatch path is taken only for a multipatch output class over a TIN; a raster
        ' surface and line or polygon output go through shape interpolation.
        Dim bUseMultiPatch As Boolean

        bUseMultiPatch = pFeatureType = esriGeometryType.esriGeometryMultiPatch And TypeOf pSurface Is ITin

        ' Continue is polled once per feature. When it returns False (the progress message tells
        ' the user to press Esc), the run jumps to ErrHandler, and hell discards every feature
        ' created so far.
        Dim pTrackCancel As ITrackCancel = New CancelTracker()
        Dim pStatusBar As IStatusBar
        pStatusBar = m_pApp.StatusBar
        Dim pStepProgressor As IStepProgressor
        pStepProgressor = pStatusBar.ProgressBar
        pStepProgressor.Show()
        Dim pTable As ITable
        pTable = pLStrFClass
        Dim lFeatureCount As Integer
        lFeatureCount = pTable.RowCount(Nothing)
        ' The range equals the source row count and each feature advances the bar by one. With 40
        ' features, for example, MaxRange is 40 and the bar is full after the last feature.
        If lFeatureCount > 0 Then
            pStepProgressor.MaxRange = lFeatureCount
            pStepProgressor.MinRange = 0
            pStepProgressor.Message = "Converting Lateral Structures features from 2D to 3D..."
            pStepProgressor.StepValue = 1
            pStepProgressor.Position = 0

        End If


        Dim pOutFields As IFields, pShapeFieldName As String
        Dim pOutField As IField, pGeometryDefOut As IGeometryDef
        Dim lFieldIndex As Integer


        pShapeFieldName = m_pOutFClass.ShapeFieldName
        pOutFields = m_pOutFClass.Fields
        lFieldIndex = pOutFields.FindField(pShapeFieldName)

        pOutField = pOutFields.Field(lFieldIndex)

        ' Check If the Output Feature Class is Z enabled.
        pGeometryDefOut = pOutField.GeometryDef
        ' The Z check runs after StartEditing, so a failure here exits through hell, which closes
        ' the session without saving.
        If pGeometryDefOut.HasZ = False Then
            iCount = 20003
            sMsg = "HasZ is false for 3D cross-section feature class!" & vbCrLf & "Operation terminated."
            GoTo ErrHandler
        End If


        ' One new HydroID is requested per source feature, using the 2D class's alias. The k-th
        ' feature processed takes element k-1 of the array. If the array holds fewer than k IDs,
        ' the feature keeps the 0 written first; for example, with 3 IDs the fourth feature keeps
        ' 0.
        Dim lMaxUIDGet As Integer = pLStrFClass.FeatureCount(Nothing)
        Dim arrAssignedIDs(1) As Double

        'assign ID here
        pUIDGen.GetUniqueIDs(pLStrFClass.AliasName, pLStrFClass, lMaxUIDGet, arrAssignedIDs, "HYDROID", "", "")
        Dim pSourceFields As IFields, pTargetFields As IFields
        pSourceFields = pLStrFClass.Fields
        pTargetFields = pLStr3DFClass.Fields
        Dim sSourceLayerFieldNameHydroIDue As String
        ' lFieldIndex is reused here. From this point it indexes the field in the 3D class that
        ' has the same name as the source HydroID field, not the shape field.
        sSourceLayerFieldNameHydroIDue = pSourceLayer.Fields.GetApFieldByTagName("HydroID").Name

        Dim idxLS2DID As Integer
        ' LS2DID receives the source HydroID, which links each 3D feature back to the 2D feature
        ' it came from.
        idxLS2DID = pTargetFields.FindField(pLSStrLayer.Fields.GetApFieldByTagName("LS2DID").Name)

        lFieldIndex = pTargetFields.FindField(sSourceLayerFieldNameHydroIDue)

        Dim iCount2 As Integer
        iCount2 = 0

        Dim sFieldName As String
        While Not pSrcFeat Is Nothing
            If Not pTrackCancel.Continue Then
                iCount = 20000
                sMsg = "Operation cancelled by the user!"

                GoTo ErrHandler
            End If

            iCount2 = iCount2 + 1
            pStepProgressor.Step()
            pStepProgressor.Message = "Processing Lateral Structures " & CStr(iCount2) & " ... Hit Esc to Cancel"

            Dim pLStrGeometry As IGeometry
            ' A multipatch is built from the TIN when bUseMultiPatch is set. Otherwise the 2D
            ' shape is interpolated onto the surface, and CheckDirectionOnGeometry compares the
            ' result with the source shape.
            If bUseMultiPatch Then
                pLStrGeometry = PolygonToMultiPatch(pSrcFeat.Shape, m_pInputSurfGDS)
            Else
                pLStrGeometry = MiscUtil.InterpolateShape(pSurface, pSrcFeat.Shape)
                If Not pLStrGeometry Is Nothing Then
                    pLStrGeometry = MiscUtil.CheckDirectionOnGeometry(pSrcFeat.Shape, pLStrGeometry, m_pMXDoc)
                End If
            End If
            ' When no geometry comes back, no 3D feature is written for this source feature.
            ' iCount2 has already advanced, though, so later features still take their IDs by
            ' their position in the cursor order.
            If Not pLStrGeometry Is Nothing Then
                Dim pLStrZAware As IZAware
                pLStrZAware = pLStrGeometry
                ' ZAware is switched on so that the interpolated Z values are kept when the shape
                ' is stored in the Z-enabled class.
                pLStrZAware.ZAware = True
                Dim pOutLS3DFeat As IFeature
                pOutLS3DFeat = m_pOutFClass.CreateFeature
                pOutLS3DFeat.Shape = pLStrGeometry
                'set attributes for LR 3D feature
                'add from 2D LS
                For j = 0 To pSourceFields.FieldCount - 1

                    sFieldName = pSourceFields.Field(j).Name
                    ' Every attribute except the geometry, the OID and the length and area fields
                    ' is copied. Both the file geodatabase spelling (Shape_Length) and the
                    ' enterprise spelling (SHAPE.LEN) are skipped, and the name comparison is
                    ' case-sensitive. A name missing from the 3D class gives index -1, and the
                    ' assignment then raises an error that ends the run through hell.
                    If pSourceFields.Field(j).Type <> esriFieldType.esriFieldTypeGeometry And
                       pSourceFields.Field(j).Type <> esriFieldType.esriFieldTypeOID And
                       sFieldName <> "Shape_Length" And
                       sFieldName <> "Shape_Area" And
                       sFieldName <> "SHAPE.LEN" And
                       sFieldName <> "SHAPE.AREA" Then
                        pOutLS3DFeat.Value(pTargetFields.FindField(sFieldName)) = pSrcFeat.Value(j)


                        ' This match is case-insensitive. The plain copy above has already put the
                        ' source HydroID into the same-named target field, so that value is
                        ' overwritten here with 0 and then with the newly assigned ID, while the
                        ' old value stays in LS2DID.
                        If UCase(sFieldName) = UCase(sSourceLayerFieldNameHydroIDue) Then
                            pOutLS3DFeat.Value(idxLS2DID) = pSrcFeat.Value(j)
                            pOutLS3DFeat.Value(lFieldIndex) = 0 'initial, force assign new id after elev and then look for overlaps when processing
                            If arrAssignedIDs.Length >= iCount2 Then
                                pOutLS3DFeat.Value(lFieldIndex) = CInt(arrAssignedIDs(iCount2 - 1))
                            End If

                        End If

                    End If
                Next
                ' Store writes the feature inside the open edit session. Nothing is saved to the
                ' database until StopEditing(True) runs.
                pOutLS3DFeat.Store()

            End If
            pSrcFeat = pLStrFCursor.NextFeature
        End While

        If pLStrFCursor IsNot Nothing Then
            MiscUtil.ReleaseComObject(pLStrFCursor)
            pLStrFCursor = Nothing
        End If


        ' Saves every 3D feature created in this run in one step. The HydroID check below then
        ' runs against the saved class.
        m_pEditor.StopEditing(True)

        Dim bLSIDOK As Boolean
        'verify the Hydroid is OK - if not, reassign
        bLSIDOK = MiscUtil.VerifyUniqueHydroID(pLStr3DFClass, idxLS2DID, lFieldIndex)

        ' Err.Number is 0 here after a clean run, because any raised error would have jumped to
        ' hell.
        CalcLWElevationsWk = Err.Number

        pStepProgressor.Hide()

        If m_pUniqueIDExt IsNot Nothing Then
            m_pUniqueIDExt.DisableEvent(False)
        End If

        Exit Function

' ApErrorHandler receives sMsg, and execution falls into hell for the shared cleanup.
ErrHandler:
        GeoRasNetConfig.ApErrorHandler(20003, "CalcLWElevationsWk", sMsg)
hell:
        ' Cleanup releases the cursor, switches the events back on, hides the progress bar and
        ' stops editing without saving. All features from this run are therefore discarded. The
        ' fields copied before the session began are not part of the session and stay in place.
        If pLStrFCursor IsNot Nothing Then
            MiscUtil.ReleaseComObject(pLStrFCursor)
            pLStrFCursor = Nothing
        End If

        If m_pUniqueIDExt IsNot Nothing Then
            m_pUniqueIDExt.DisableEvent(False)
        End If

        CalcLWElevationsWk = Err.Number

        If pStepProgressor IsNot Nothing Then pStepProgressor.Hide()
        If m_pEditor.EditState <> esriEditState.esriStateNotEditing Then
            m_pEditor.StopEditing(False)
        End If

        ' m_err is set for CalcLWElevationsWp to show. When g_oAppErr's message is "20000", m_err
        ' is left unchanged.
        If Not GeoRasNetConfig.g_oAppErr Is Nothing Then

            If GeoRasNetConfig.g_oAppErr.Message <> "20000" Then

                pErrorMsg = Err.Description
                m_err = pErrorMsg

            End If

        Else
            m_err = CStr(Err.Number) & ", " & Err.Description

        End If

    End Function

    ''' <summary>
    ''' Works like CalcLWElevationsWk, but with a tile index instead of a single surface. For each
    ''' tile feature it opens that tile's GRID or TIN, selects the structures lying inside the tile,
    ''' and converts each structure not yet done. After the loop it returns -99 and sets m_err when
    ''' fewer structures were visited than exist in the source.
    ''' </summary>
    Public Function CalcLWElevationsWk4TerrainTiles(ByVal pApProgMgr As ApFramework.ApProgworkMgr, ByVal cApLayers As ApFramework.ApLayers, ByVal sTitle As String) As Integer
        On Error GoTo hell

        Init(ApConfigWork.pApProgMgr.pApp)

        Dim pMouseCursor As IMouseCursor
        If GeoRasNetConfig.g_iRunDebug = DebugFlag.DebugOff Then
            pMouseCursor = New MouseCursor
        End If

        Dim iCount As Integer, sMsg As String, pErrorMsg As String
        Dim iApLayers As Integer, j As Integer
        ' The surface is set once per tile inside the loop below, not once for the whole run.
        Dim pSurface As ISurface
        If cApLayers Is Nothing Then
            iCount = 20003
            sMsg = "Problem with the input layers,Operation cancelled!"
            GoTo ErrHandler
        ElseIf cApLayers.Count = 0 Then
            iCount = 20003
            sMsg = "Problem with input layers,Operation cancelled!"
            GoTo ErrHandler
        End If

        iApLayers = 0

        Dim sMessage As String

        If pApProgMgr.pUtils.ProgDebugLevel > 0 Then
            For Each pTargetLayer As ApFramework.ApLayer In cApLayers.Values
                iApLayers = iApLayers + 1

                sMessage = sMessage & "Layer" & iApLayers & "=" & pTargetLayer.TagName & vbCr & vbLf
                sMessage = sMessage & pTargetLayer.ToString("  ") & vbCr & vbLf
            Next
            MsgBox(sMessage, MsgBoxStyle.OkOnly, sTitle)
        End If

        If GeoRasNetConfig.g_iRunDebug = DebugFlag.DebugOff Then
            pMouseCursor.SetCursor(2)

        End If

        Dim AppUID As New UID
        Dim UniqueIDExtClass As String
        UniqueIDExtClass = "ESRI.APWR.ApUniqueIDMgrExt.UniqueIDMgr"
        AppUID.Value = UniqueIDExtClass
        m_pUniqueIDExt = m_pEditor.FindExtension(AppUID)
        If m_pUniqueIDExt IsNot Nothing Then
            m_pUniqueIDExt.DisableEvent(True)
            pUIDGen = m_pUniqueIDExt.UniqueIDServer
        Else
            pUIDGen = CreateObject("ESRI.APWR.ApUniqueIDMgr.ApUIDGen")
        End If

        Dim lkIncr As Integer, pFieldIndexes As ILongArray
        m_pApp.StatusBar.Message(0) = "Converting Lateral Structures features ..."

        Dim pSourceLayer As ApFramework.ApLayer
        pSourceLayer = cApLayers.GetApLayerByTagName("LateralStructures")
        Dim pLStrFLayer As IFeatureLayer

        pLStrFLayer = pSourceLayer.pLayer
        If pLStrFLayer.Valid = False Then
            iCount = 20003
            sMsg = "Lateral Structure layer is invalid."
            GoTo ErrHandler
        End If

        Dim pLStrFClass As IFeatureClass

        pLStrFClass = pLStrFLayer.FeatureClass

        If pLStrFClass.FeatureCount(Nothing) = 0 Then
            iCount = 20003
            sMsg = "No features found in lateral structure layer."
            GoTo ErrHandler
        End If

        Dim pLStrFieldHydroID As ApFramework.ApField
        pLStrFieldHydroID = pSourceLayer.Fields.GetApFieldByTagName("HydroID")

        Dim iIndex As Integer

        iIndex = pLStrFClass.FindField(pLStrFieldHydroID.Name)

        Dim lOid As Integer
        lOid = MiscUtil.CheckHydroID(pLStrFClass, iIndex)

        If lOid <> 0 Then

            If lOid = -99 Then
                iCount = 20003
                sMsg = "HydroID for lateral structure features are invalid."
                GoTo ErrHandler

            Else
                iCount = 20003
                sMsg = "HydroID for lateral structure feature OID " & CStr(lOid) & " is null."
                GoTo ErrHandler

            End If

        End If

        'Assign LS2D Surface Elevations
        'read LStr layer
        Dim pLSStrLayer As ApFramework.ApLayer = Nothing
        pLSStrLayer = cApLayers.GetApLayerByTagName("LateralStructures3D")

        Dim pLStr3DFLayer As IFeatureLayer = Nothing
        pLStr3DFLayer = pLSStrLayer.pLayer
        Dim pLStr3DFClass As IFeatureClass = Nothing
        pLStr3DFClass = pLStr3DFLayer.FeatureClass
        AssignSymbol(pLStr3DFLayer)

        'copy from LStr feature class -  existing features if any
        m_pInputGDS = pLStrFClass
        m_pOutFClass = pLStr3DFClass
        Dim pDs As IDataset, pWs As IWorkspace
        pDs = pLStr3DFClass
        pWs = pDs.Workspace

        dbUtil.CopyFeatureClassFields(pLStrFClass, m_pOutFClass, lkIncr, pFieldIndexes)
        m_pEditor.StartEditing(pWs)
        Dim pLStrFCursor As IFeatureCursor
        pLStrFCursor = pLStrFClass.Search(Nothing, False)


        Dim pSrcFeat As IFeature
        pSrcFeat = pLStrFCursor.NextFeature


        Dim pFeatureType As esriGeometryType
        pFeatureType = m_pOutFClass.ShapeType()
        Dim bUseMultiPatch As Boolean

        ' pSurface is still Nothing at this point, so this first value is False. The value
        ' actually used is computed again for each tile inside the loop.
        bUseMultiPatch = pFeatureType = esriGeometryType.esriGeometryMultiPatch And TypeOf pSurface Is ITin

        Dim pTrackCancel As ITrackCancel = New CancelTracker()
        Dim pStatusBar As IStatusBar
        pStatusBar = m_pApp.StatusBar
        Dim pStepProgressor As IStepProgressor
        pStepProgressor = pStatusBar.ProgressBar
        pStepProgressor.Show()
        Dim pTable As ITable
        pTable = pLStrFClass
        Dim lFeatureCount As Integer
        lFeatureCount = pTable.RowCount(Nothing)
        If lFeatureCount > 0 Then
            pStepProgressor.MaxRange = lFeatureCount
            pStepProgressor.MinRange = 0
            pStepProgressor.Message = "Converting Lateral Structures features from 2D to 3D..."
            pStepProgressor.StepValue = 1
            pStepProgressor.Position = 0

        End If

        Dim pTerrainLayer As ApFramework.ApLayer, pTerrainTileLayer As IFeatureLayer, pTerrainTileFeatClass As IFeatureClass
        Dim pTileFeatCur As IFeatureCursor
        Dim iTileDirectoryFieldIndex As Integer, iTileNameFieldIndex As Integer, iTerrainTypeFieldIndex As Integer
        Dim pTileDirectoryField As ApFramework.ApField, pTileNameField As ApFramework.ApField, pTerrainTypeField As ApFramework.ApField
        Dim itCount As Integer

        ' itCount is the number of tile features. The loop below reads exactly one tile from
        ' pTileFeatCur per pass, so the count and the cursor must agree.
        If GeoRasNetConfig.g_bIsTiledPrePro = True Then
            pTerrainLayer = cApLayers.GetApLayerByTagName("TerrainTiles")

            pTerrainTileLayer = pTerrainLayer.pLayer
            If pTerrainTileLayer.Valid = False Then
                sMsg = "Terrain Tile feature layer invalid."
                iCount = 20003
                GoTo ErrHandler
            Else
                pTerrainTileFeatClass = pTerrainTileLayer.FeatureClass
                If pTerrainTileFeatClass.FeatureCount(Nothing) = 0 Then
                    iCount = 20003
                    sMsg = "No features found in terrain tile layer."
                    GoTo ErrHandler
                Else
                    pTileFeatCur = pTerrainTileFeatClass.Search(Nothing, False)

                    pTileDirectoryField = pTerrainLayer.Fields.GetApFieldByTagName("TileDirectory")

                    ' The tile fields are found by the tags requested in CalcLWElevationsWp. Their
                    ' indexes refer to the tile feature class, not to the structure class.
                    iTileDirectoryFieldIndex = pTerrainTileFeatClass.FindField(pTileDirectoryField.Name)
                    pTileNameField = pTerrainLayer.Fields.GetApFieldByTagName("TileName")
                    iTileNameFieldIndex = pTerrainTileFeatClass.FindField(pTileNameField.Name)
                    pTerrainTypeField = pTerrainLayer.Fields.GetApFieldByTagName("TerrainType")
                    iTerrainTypeFieldIndex = pTerrainTileFeatClass.FindField(pTerrainTypeField.Name)
                    itCount = pTerrainTileFeatClass.FeatureCount(Nothing)
                End If
            End If
        Else
            itCount = 1
        End If

        Dim pOutFields As IFields, pShapeFieldName As String
        Dim pOutField As IField, pGeometryDefOut As IGeometryDef
        Dim lFieldIndex As Integer


        pShapeFieldName = m_pOutFClass.ShapeFieldName
        pOutFields = m_pOutFClass.Fields
        lFieldIndex = pOutFields.FindField(pShapeFieldName)

        pOutField = pOutFields.Field(lFieldIndex)

        ' Check If the Output Feature Class is Z enabled.
        pGeometryDefOut = pOutField.GeometryDef
        If pGeometryDefOut.HasZ = False Then
            iCount = 20003
            sMsg = "HasZ is false for 3D cross-section feature class!" & vbCrLf & "Operation terminated."
            GoTo ErrHandler
        End If


        Dim lMaxUIDGet As Integer = pLStrFClass.FeatureCount(Nothing)
        Dim arrAssignedIDs(1) As Double

        'assign ID here
        pUIDGen.GetUniqueIDs(pLStrFClass.AliasName, pLStrFClass, lMaxUIDGet, arrAssignedIDs, "HYDROID", "", "")
        Dim pSourceFields As IFields, pTargetFields As IFields
        pSourceFields = pLStrFClass.Fields
        pTargetFields = pLStr3DFClass.Fields
        Dim sSourceLayerFieldNameHydroIDue As String
        sSourceLayerFieldNameHydroIDue = pSourceLayer.Fields.GetApFieldByTagName("HydroID").Name

        Dim idxLS2DID As Integer
        idxLS2DID = pTargetFields.FindField(pLSStrLayer.Fields.GetApFieldByTagName("LS2DID").Name)

        lFieldIndex = pTargetFields.FindField(sSourceLayerFieldNameHydroIDue)

        Dim iCount2 As Integer
        Dim iterCount As Integer
        Dim cDone As New Collection
        iterCount = 0
        iCount2 = 0
        ' Each pass opens one tile's surface and converts the structures inside it. cDone and
        ' iCount2 carry over from one pass to the next.
        For iterCount = 0 To itCount - 1
            Dim pTerrFeat As IFeature
            Dim sTerrainTileDirectory As String, sTerrainTileName As String, iTerrainType As Integer
            pTerrFeat = pTileFeatCur.NextFeature
            sTerrainTileDirectory = CStr(pTerrFeat.Value(iTileDirectoryFieldIndex))
            sTerrainTileName = CStr(pTerrFeat.Value(iTileNameFieldIndex))
            iTerrainType = CInt(pTerrFeat.Value(iTerrainTypeFieldIndex))
            Dim pSurfaceG As IGeoDataset
            ' A TerrainType of 0 opens the tile as a GRID through GetRaster, and any other value
            ' opens it as a TIN through OpenTin. A GRID that fails to open stops the run with a
            ' message giving the directory and name.
            If iTerrainType = 0 Then
                'Grid
                Dim pGrid As IRaster
                pGrid = MiscUtil.GetRaster(sTerrainTileDirectory, sTerrainTileName)
                If pGrid Is Nothing Then
                    iCount = 20000
                    sMsg = "Failed to open GRID at following location:" & vbLf & "Directory: " & sTerrainTileDirectory & vbLf & "Name: " & sTerrainTileName
                    GoTo ErrHandler
                End If
                Dim pRasterSurface As IRasterSurface
                pRasterSurface = New RasterSurface
                Dim pRasBandColl As IRasterBandCollection = pGrid
                pRasterSurface.RasterBand = pRasBandColl.Item(0)
                pSurface = pRasterSurface

            Else
                Dim pTin As ITin
                pTin = dbUtil.OpenTin(sTerrainTileDirectory, sTerrainTileName)
                pSurfaceG = pTin
                pSurface = pSurfaceG
                ' m_pInputSurfGDS is updated only for TIN tiles, which is the only case in which
                ' PolygonToMultiPatch reads it.
                m_pInputSurfGDS = pSurfaceG
            End If
            ' The value is recomputed for each tile, because a tile index can mix GRID and TIN
            ' tiles and only TIN tiles produce multipatches.
            bUseMultiPatch = pFeatureType = esriGeometryType.esriGeometryMultiPatch And TypeOf pSurface Is ITin


            'get features from layer in the filtered tile
            Dim pSpatFilter As ISpatialFilter
            pSpatFilter = New SpatialFilter
            With pSpatFilter
                .Geometry = pTerrFeat.Shape
                .GeometryField = UCase(pTerrainTileFeatClass.ShapeFieldName)
                ' Contains selects only structures lying wholly inside this tile. A structure that
                ' crosses a tile boundary is inside no single tile, gets no 3D feature and is
                ' counted as not converted after the loop. A structure inside overlapping tiles is
                ' written for the first of them only (cDone holds the OIDs done).
                .SpatialRel = esriSpatialRelEnum.esriSpatialRelContains
            End With


            ' A fresh cursor over the structures is opened for each tile, limited by the filter,
            ' and released at the end of the pass.
            pLStrFCursor = pLStrFClass.Search(pSpatFilter, False)
            pSrcFeat = pLStrFCursor.NextFeature

            Dim sFieldName As String
            While Not pSrcFeat Is Nothing
                If Not pTrackCancel.Continue Then
                    iCount = 20000
                    sMsg = "Operation cancelled by the user!"

                    GoTo ErrHandler
                End If
                ' cDone is keyed by the OID as a string. A structure already written from an
                ' earlier overlapping tile is skipped before iCount2 advances. For example, OID 7
                ' inside tiles A and B is written for A, adds key "7", and is skipped for B.
                If cDone.Contains(CStr(pSrcFeat.OID)) Then pSrcFeat = pLStrFCursor.NextFeature : Continue While
                cDone.Add(pSrcFeat.OID, CStr(pSrcFeat.OID))

                ' iCount2 counts distinct structures visited and also indexes arrAssignedIDs. New
                ' IDs therefore follow the order of tiles and then cursor order, not the source
                ' order.
                iCount2 = iCount2 + 1
                pStepProgressor.Step()
                pStepProgressor.Message = "Processing Lateral Structures " & CStr(iCount2) & " ... Hit Esc to Cancel"

                Dim pLStrGeometry As IGeometry
                If bUseMultiPatch Then
                    pLStrGeometry = PolygonToMultiPatch(pSrcFeat.Shape, m_pInputSurfGDS)
                Else
                    pLStrGeometry = MiscUtil.InterpolateShape(pSurface, pSrcFeat.Shape)
                    If Not pLStrGeometry Is Nothing Then
                        pLStrGeometry = MiscUtil.CheckDirectionOnGeometry(pSrcFeat.Shape, pLStrGeometry, m_pMXDoc)
                    End If
                End If
                If Not pLStrGeometry Is Nothing Then
                    Dim pLStrZAware As IZAware
                    pLStrZAware = pLStrGeometry
                    pLStrZAware.ZAware = True
                    Dim pOutLS3DFeat As IFeature
                    pOutLS3DFeat = m_pOutFClass.CreateFeature
                    pOutLS3DFeat.Shape = pLStrGeometry
                    'set attributes for LR 3D feature
                    'add from 2D LS
                    For j = 0 To pSourceFields.FieldCount - 1

                        sFieldName = pSourceFields.Field(j).Name
                        If pSourceFields.Field(j).Type <> esriFieldType.esriFieldTypeGeometry And
                           pSourceFields.Field(j).Type <> esriFieldType.esriFieldTypeOID And
                           sFieldName <> "Shape_Length" And
                           sFieldName <> "Shape_Area" And
                           sFieldName <> "SHAPE.LEN" And
                           sFieldName <> "SHAPE.AREA" Then
                            pOutLS3DFeat.Value(pTargetFields.FindField(sFieldName)) = pSrcFeat.Value(j)


                            If UCase(sFieldName) = UCase(sSourceLayerFieldNameHydroIDue) Then
                                pOutLS3DFeat.Value(idxLS2DID) = pSrcFeat.Value(j)
                                pOutLS3DFeat.Value(lFieldIndex) = 0 'initial, force assign new id after elev and then look for overlaps when processing
                                If arrAssignedIDs.Length >= iCount2 Then
                                    pOutLS3DFeat.Value(lFieldIndex) = CInt(arrAssignedIDs(iCount2 - 1))
                                End If

                            End If

                        End If
                    Next
                    pOutLS3DFeat.Store()

                End If
                pSrcFeat = pLStrFCursor.NextFeature
            End While
            If pLStrFCursor IsNot Nothing Then
                MiscUtil.ReleaseComObject(pLStrFCursor)
                pLStrFCursor = Nothing
            End If
        Next
        If pTileFeatCur IsNot Nothing Then
            MiscUtil.ReleaseComObject(pTileFeatCur)
            pTileFeatCur = Nothing
        End If

        ' Saves all features written across all tiles. The shortfall check below does not undo
        ' them.
        m_pEditor.StopEditing(True)

        CalcLWElevationsWk4TerrainTiles = Err.Number
        ' lMaxUIDGet is the source feature count. For example, 10 structures of which 8 were
        ' visited gives -99 and the message "Failed to convert 2". A structure that was visited
        ' but got no geometry still counts as converted here.
        If iCount2 < lMaxUIDGet Then
            CalcLWElevationsWk4TerrainTiles = -99
            m_err = "Failed to convert " & CStr(lMaxUIDGet - iCount2) & " lateral structure features" & vbLf & _
                "You may have lateral structures intersecting multiple tiles." & vbLf & _
                "TelnoVik requires that each lateral structure be completely contained in single tile."
        End If

        pStepProgressor.Hide()

        If m_pUniqueIDExt IsNot Nothing Then
            m_pUniqueIDExt.DisableEvent(False)
        End If

        Exit Function

' Reports sMsg and falls into hell. Besides the cleanup done by the single-surface worker, hell
' also releases the tile cursor.
ErrHandler:
        GeoRasNetConfig.ApErrorHandler(20003, "CalcLWElevationsWk", sMsg)
hell:
        If pLStrFCursor IsNot Nothing Then
            MiscUtil.ReleaseComObject(pLStrFCursor)
            pLStrFCursor = Nothing
        End If

        If m_pUniqueIDExt IsNot Nothing Then
            m_pUniqueIDExt.DisableEvent(False)
        End If

        If pTileFeatCur IsNot Nothing Then
            MiscUtil.ReleaseComObject(pTileFeatCur)
            pTileFeatCur = Nothing
        End If

        CalcLWElevationsWk4TerrainTiles = Err.Number

        If pStepProgressor IsNot Nothing Then pStepProgressor.Hide()
        If m_pEditor.EditState <> esriEditState.esriStateNotEditing Then
            m_pEditor.StopEditing(False)
        End If

        If Not GeoRasNetConfig.g_oAppErr Is Nothing Then

            If GeoRasNetConfig.g_oAppErr.Message <> "20000" Then

                pErrorMsg = Err.Description
                m_err = pErrorMsg

            End If

        Else
            m_err = CStr(Err.Number) & ", " & Err.Description

        End If

    End Function

    ''' <summary>
    ''' Drapes a 2D polygon over the TIN and returns the TIN triangles inside it as a multipatch of
    ''' triangle strips. The TIN is edited only in memory, and those edits are discarded before the
    ''' method returns. It returns Nothing when interpolation fails or no triangles come out, and
    ''' the caller then writes no feature.
    ''' </summary>
    Private Function PolygonToMultiPatch(ByVal pInPoly As IPolygon, ByVal pTinAdv As ITinAdvanced2) As IMultiPatch
        'get interpolated 2D polygon
        Dim pTinEdit As ITinFeatureEdit
        pTinEdit = pTinAdv
        ' In-memory editing lets polygons be added to the TIN for triangle extraction without
        ' changing the dataset on disk.
        pTinEdit.StartInMemoryEditing()
        Dim pSurfaceG As ISurface
        pSurfaceG = pTinAdv

        Dim pPoly As IPolygon
        ' Interpolation gives the polygon Z values from the TIN, which AddPolygonZ uses for the
        ' new hard edges.
        pPoly = MiscUtil.InterpolateShape(pSurfaceG, pInPoly)

        If pPoly Is Nothing Then
            ' The in-memory edit is ended before the early return, so the TIN is not left in an
            ' editing state.
            CType(pTinEdit, ITinEdit).StopEditing(False)
            Return Nothing
        End If

        Dim pPolyColl As IGeometryCollection
        pPolyColl = pPoly
        Dim i As Integer
        Dim iCount As Integer
        ' iCount is the index of the last part, so the loop visits each ring of the polygon.
        iCount = pPolyColl.GeometryCount - 1
        Dim pGeomColl As IGeometryCollection
        Dim pSubPolyGeom As IGeometry
        ' pGeomColl and pSubPolyGeom are the same Z-aware polygon. SetEmpty at the end of each
        ' pass clears it, so each AddPolygonZ call receives exactly one ring. A polygon with an
        ' outer ring and one hole, for example, takes two passes.
        pGeomColl = New Polygon
        Dim pZAware As IZAware
        pZAware = pGeomColl
        pZAware.ZAware = True
        pSubPolyGeom = pGeomColl
        Dim pTinPoly As ITinPolygon
        Dim lTag As Integer
        Dim pTinElement As ITinFeatureSeed
        Dim pTinTriFilter As ITinValueFilter
        Dim pTinTris As IEnumTinTriangle
        Dim pMPGeomColl As IGeometryCollection
        ' A tag value not yet used on any triangle is generated, so that the filter picks out only
        ' the triangles tagged by AddPolygonZ. The same tag is used for every ring.
        lTag = pTinAdv.GenerateUniqueTagValue(esriTinElementType.esriTinTriangle)
        pTinElement = New TinTriangle
        pTinElement.UseTagValue = True
        pMPGeomColl = New MultiPatch
        pTinTriFilter = New TinValueFilter
        ' The filter accepts only triangles whose tag equals lTag.
        pTinTriFilter.ActiveBound = esriTinBoundType.esriTinUniqueValue
        pTinTriFilter.UniqueValue = lTag
        Dim pTinEditor As ITinEdit
        Dim pMPGeom As IGeometry

        For i = 0 To iCount
            pGeomColl.AddGeometry(pPolyColl.Geometry(i))
            pTinEdit.AddPolygonZ(pGeomColl, esriTinEdgeType.esriTinHardEdge, lTag, 0, 0, pTinElement)
            pTinPoly = pTinAdv.ExtractPolygon(pTinElement, pTinTriFilter, False)

            pTinTris = pTinPoly.AsTriangles()
            Dim pIndexArray As ILongArray
            ' Each call returns up to 512 node indices describing one triangle strip, and Nothing
            ' when no strips remain. Every strip becomes a TriangleStrip part of the multipatch.
            pIndexArray = pTinTris.NextTriangleStripIndices(512)
            While Not pIndexArray Is Nothing
                Dim iCount2 As Integer
                iCount2 = pIndexArray.Count - 1
                Dim pPtColl2 As IPointCollection
                pPtColl2 = New TriangleStrip
                Dim j As Integer, pPts As IPoint
                For j = 0 To iCount2
                    pPts = New PointClass
                    ' Each node index is turned into a point with its TIN coordinates, Z included,
                    ' so the strip follows the terrain.
                    pTinAdv.QueryElementAsGeometry(esriTinElementType.esriTinNode, pIndexArray.Element(j), pPts)
                    pPtColl2.AddPoint(pPts)
                Next
                pMPGeomColl.AddGeometry(pPtColl2)
                pIndexArray = pTinTris.NextTriangleStripIndices(512)
            End While
            pSubPolyGeom.SetEmpty()
        Next

        pTinEditor = pTinEdit
        ' Ends in-memory editing without saving, so the polygons added above never reach the TIN
        ' dataset.
        pTinEditor.StopEditing(False)

        pMPGeom = pMPGeomColl
        ' An empty multipatch is returned as Nothing, which makes the caller skip the feature.
        If pMPGeom.IsEmpty = True Then
            pMPGeomColl = Nothing
        End If

        Return pMPGeomColl
    End Function

    ''' <summary>
    ''' Draws the layer with a 2-point simple line symbol in RGB 128,128,128 by replacing the symbol
    ''' of the layer's current renderer. It then refreshes the table of contents and the view. If
    ''' the layer is not a geo feature layer or its renderer is not a simple renderer, the error
    ''' lands at the empty handler and the symbology stays as it was.
    ''' </summary>
    Private Sub AssignSymbol(pLineFeatureLayer As IFeatureLayer)
        On Error GoTo hell
        ' Assign layer symbology
        Dim pLineGeoFeatLayer As IGeoFeatureLayer
        pLineGeoFeatLayer = pLineFeatureLayer
        Dim pAlbersColor As IColor
        pAlbersColor = ApConfigWork.pApProgMgr.pUtils.GetRGBColor(128, 128, 128)

        Dim pSimpleLineSymbol As ILineSymbol
        pSimpleLineSymbol = New SimpleLineSymbolClass
        pSimpleLineSymbol.Color = pAlbersColor
        pSimpleLineSymbol.Width = 2

        Dim pSimpleRenderer As ISimpleRenderer
        pSimpleRenderer = pLineGeoFeatLayer.Renderer

        pSimpleRenderer.Symbol = pSimpleLineSymbol
        ApConfigWork.pApProgMgr.pMxDoc.UpdateContents()
        ApConfigWork.pApProgMgr.pMxDoc.ActiveView.Refresh()
        Exit Sub

hell:

    End Sub

End Class
