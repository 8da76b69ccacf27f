' Implements an ArcMap command that turns each 2D levee line into a 3D levee profile line in an
' output class. OnClick reloads configuration, closes any open edit session and calls
' ProfileCompletionWp, which gathers the levee, levee point, terrain and output layers through the
' framework form. It then runs ProfileCompletionWk for a single DEM or TIN, or
' ProfileCompletionWk4TiledTerrain for a tile index. Each worker drapes every levee on the terrain
' surface, copies its attributes and gives it a new HydroID. When the form asks for it, the worker
' also resets vertex heights from the user's levee points. The workers share the editor, the
' unique-ID extension, m_err and the batch flag held in fields, so Init or OnCreate must have set
' the application hook first.
Option Explicit On

Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Analyst3D
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Editor
Imports ESRI.APWR.ApFramework
Imports ESRI.APWR.ApUniqueIDMgrExt
Imports ESRI.APWR.ApUniqueIDMgr

Imports System.Runtime.InteropServices.Marshal

''' <summary>
''' The three GUID constants below are bound here as the class, interface and events identifiers, so
''' COM registration of the command depends on them staying fixed.
''' </summary>
<ComClass(clsMGeomLeveeProfile.ClassId, clsMGeomLeveeProfile.InterfaceId, clsMGeomLeveeProfile.EventsId)> _
Public Class clsMGeomLeveeProfile
    Inherits BaseCommand

#Region "COM GUIDs"
    Public Const ClassId As String = "13B8CC12-47F8-4AD2-9189-DA94D43B8264"
    Public Const InterfaceId As String = "926FF28F-4F16-4F38-B30B-50E98F2BF2B3"
    Public Const EventsId As String = "23B2A72C-1CC2-45DA-9C36-E180529D6EFF"
#End Region

    ''' <summary>
    ''' Required method for ArcGIS Component Category registration -
    ''' Do not modify the contents of this method with the code editor.
    ''' </summary>
    <ComRegisterFunction()> _
    Public Shared Sub Reg(ByVal regKey As String)
        ' Registers the class in the ArcMap commands component category when the assembly is
        ' registered for COM, so the command can be listed and placed on toolbars.
        MxCommands.Register(regKey)
    End Sub

    ''' <summary>
    ''' Required method for ArcGIS Component Category unregistration -
    ''' Do not modify the contents of this method with the code editor.
    ''' </summary>
    <ComUnregisterFunction()> _
    Public Shared Sub Unreg(ByVal regKey As String)
        ' Removes the category entry written by Reg when the assembly is unregistered.
        MxCommands.Unregister(regKey)
    End Sub

    ''' <summary>
    ''' Application hook set by OnCreate or Init; OnClick and the workers reach the document, status
    ''' bar and extensions through it, and a hook of another type leaves it Nothing.
    ''' </summary>
    Private m_pApp As IApplication
    Private m_pMXDoc As IMxDocument
    Private m_pMap As IMap
    Private GeoRasNetConfig As GeoRasNetConfig
    ''' <summary>
    ''' Editor taken from ApConfigWork; the workers open and close an edit session on the levee
    ''' workspace through it and look up the unique-ID extension on it.
    ''' </summary>
    Private m_pEditor As IEditor
    Private m_sHelpTopic As String 'help topic for current menu item
    ''' <summary>
    ''' Error text written by the workers' cleanup code, by the tiled worker's unconverted-levee
    ''' check and by GetRaster; ProfileCompletionWp shows it when a worker returns a code other than
    ''' 0 or 20000.
    ''' </summary>
    Private m_err As String
    Private m_lErr As Integer
    Private m_ApConfig As ApConfig
    Private m_pLayer As ILayer
    ''' <summary>
    ''' Input levee class seen as a geodataset; the workers read its spatial reference so searched
    ''' shapes come back in the input's own reference.
    ''' </summary>
    Private m_pInputGDS As IGeoDataset
    ''' <summary>
    ''' Surface dataset taken from a TIN layer or a TIN tile; a raster surface is held only in a
    ''' local variable and never stored here.
    ''' </summary>
    Private m_pInputSurfGDS As IGeoDataset
    ''' <summary>
    ''' Output class that receives the 3D levee lines; missing input attribute fields are added to
    ''' it before editing starts.
    ''' </summary>
    Private m_pOutFClass As IFeatureClass
    ''' <summary>
    ''' Unique-ID extension found on the editor; its events are switched off during conversion and
    ''' back on by the workers and by ProfileCompletionWp, so the reference has to outlive a single
    ''' worker call.
    ''' </summary>
    Private m_pUniqueIDExt As UniqueIDMgr
    ''' <summary>
    ''' True when the batch levee tool drives this command; it decides which form type the workers
    ''' cast from the CustomForm entry of the hashtable.
    ''' </summary>
    Private mIsBatchProcess As Boolean
    ''' <summary>
    ''' Source of new HydroIDs, taken from the extension's server when the extension exists and
    ''' otherwise created by ProgID.
    ''' </summary>
    Private pUIDGen As ApUIDGen

    ''' <summary>
    ''' Sets the BaseCommand caption, category, tooltip and help settings; a failure is shown in a
    ''' message box instead of being thrown, so the command object is still created.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        Try

            m_caption = "Profile Completion"
            m_category = "GeoRasNet" 'localizable text
            m_message = "Profile Completion"
            m_toolTip = "Profile Completion"
            m_name = "Profile Completion"
            m_helpID = 25
            '
            m_helpFile = GeoRasNetConfig.g_sHelpFileName

        Catch ex As Exception
            MsgBox("ApCommand construction failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning")
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Keeps the hook only when it is an ArcMap application and loads the XML configuration once up
    ''' front; with any other hook type m_pApp stays Nothing and later calls through it fail.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try
            If TypeOf hook Is IMxApplication Then
                m_pApp = hook 'Set the hook
                m_pMXDoc = m_pApp.Document

                'initialize using Global initConfig function
                GeoRasNetConfig.initConfig("TelnoVik.xml", False, "Ap")
            End If

        Catch ex As Exception
            ApConfigBasic.ShowMsg("ApCommand creation failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning")
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Order matters here: configuration is reloaded before the document is read, the
    ''' saved-document and framework checks can end the run early, and any open edit session is
    ''' closed before ProfileCompletionWp so the worker can start its own session on the levee
    ''' workspace.
    ''' </summary>
    Public Overrides Sub OnClick()
        Try
            'reinitialize using Global initConfig function 
            'just in case focusmap changed
            GeoRasNetConfig.initConfig("TelnoVik.xml", False, "Ap")
            m_pMXDoc = m_pApp.Document 'Call after InitConfig()
            m_pMap = m_pMXDoc.FocusMap

            'check if the document is saved
            If ApConfigWork.apProgMgr.pUtils.IsDocumentSaved(m_pApp, "Please save the ArcMap document before continuing.", m_toolTip, False) = False Then
                ' An unsaved document ends the command without further messages from this method.
                Exit Sub
            End If
            m_pEditor = ApConfigWork.Editor
            ' The configuration may still be unloaded after the first initConfig call; it is tried
            ' once more before the framework is needed.
            If GeoRasNetConfig.g_bXmlLoaded = False Then
                GeoRasNetConfig.initConfig("TelnoVik.xml", False, "Ap")
            End If

            ' Without the framework manager no layers can be resolved, so the click ends silently.
            If ApConfigWork.pApProgMgr Is Nothing Then
                Exit Sub
            End If

            ' Reads the help topic from the LeveesProfileCompletion entry of the configuration
            ' node; the resource string supplies the parameter key and an empty string is the
            ' default.
            m_sHelpTopic = ApConfigWork.pApProgMgr.GetFunctionParam(ApConfig.ConfigNodeName, "LeveesProfileCompletion", ApConfigWork.pApProgMgr.GetResString(ApConfigWork.ApKeyConstants.HelpTopic), "", "")
            ' An empty topic falls back to the command caption, so the form always receives some
            ' help topic text.
            m_sHelpTopic = IIf(m_sHelpTopic = "", m_caption, m_sHelpTopic)

            ' The user decides whether pending edits are saved or discarded; either way the
            ' session is closed here, before the worker opens a new one.
            If m_pEditor.EditState = esriEditState.esriStateEditing Then
                If MsgBox("Do you want to save edits?", MsgBoxStyle.YesNo, "Levee Profile") = MsgBoxResult.Yes Then
                    m_pEditor.StopEditing(True)
                Else
                    m_pEditor.StopEditing(False)
                End If
            End If

            Dim lErr As Integer
            ' Mode 0 is interactive, so ProfileCompletionWp itself shows the success or failure
            ' message; the returned code is not inspected here.
            lErr = ProfileCompletionWp(0, m_pApp)

            ' Redraws the view so the new 3D levee lines appear after the run, whatever its
            ' outcome.
            ApConfigWork.pApProgMgr.pMxDoc.ActiveView.Refresh()

        Catch ex As Exception
            ApConfigBasic.ShowMsg("ApCommand activation failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning")
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Reports enabled only while the named extension can be found; if it is found but switched
    ''' off, the getter switches it on and still reports enabled. Any error leaves the value False.
    ''' </summary>
    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            On Error GoTo ErrHandler
            Dim pExtConfig As IExtensionConfig

            ' Default result; only the paths that find the extension overwrite it, by assigning to
            ' Enabled.
            m_enabled = False
            ' The local starts as Nothing on each call, so the extension lookup runs every time
            ' the state is queried.
            If pExtConfig Is Nothing Then
                pExtConfig = m_pApp.FindExtensionByName("3D Analyst")
            End If
            If Not (pExtConfig Is Nothing) Then
                If pExtConfig.State = esriExtensionState.esriESEnabled Then
                    Enabled = True
                    Exit Property
                Else
                    ' Switches the extension on as a side effect of the enabled check.
                    pExtConfig.State = esriExtensionState.esriESEnabled
                    Enabled = True
                    Exit Property
                End If
            Else
                Exit Property
            End If

ErrHandler:
            Exit Property
        End Get
    End Property

    ''' <summary>
    ''' Sets the application, document, focus map and editor fields from a hook and loads the
    ''' configuration if it is not loaded yet. The workers call it first so they can run without
    ''' OnClick; errors are shown as number and description.
    ''' </summary>
    Private Sub Init(ByVal hook As Object)
        On Error GoTo ErrHandler
        m_pApp = hook
        m_pMXDoc = m_pApp.Document
        m_pMap = m_pMXDoc.FocusMap

        m_pEditor = ApConfigWork.Editor

        If Not GeoRasNetConfig.g_bXmlLoaded Then
            GeoRasNetConfig.initConfig("TelnoVik.xml", False, "Ap")
        End If

        Exit Sub
ErrHandler: MsgBox(Err.Number & ", " & Err.Description)
    End Sub

    ''' <summary>
    ''' Collects and checks the input layers through the framework form, then runs the tiled or
    ''' untiled worker. isilent = 1 initialises from pApp first and suppresses the result message
    ''' box; 0 is the interactive mode used by OnClick. Returns the worker's code, where 20000 means
    ''' the user cancelled.
    ''' </summary>
    Function ProfileCompletionWp(ByVal isilent As Integer, ByVal pApp As IApplication) As Integer
        On Error GoTo ErrWp
        Dim lErr As Integer
        If isilent = 1 Then
            Init(pApp)
        End If

        ' Check if framework is loaded
        If ApConfigWork.pApProgMgr Is Nothing Then
            ' Shows a message and returns 0 before any layer work when the framework manager is
            ' missing.
            MsgBox("ApFramework is not loaded, load the framework and try again!")
            Exit Function
        End If

        'Get Pre-Processing Terrain Option
        Call MiscUtil.GetPreProTerrainOptions()

        Dim sMsg As String
        Dim asLayers As dCollection
        Dim cApProgMgrObjs As dCollection
        Dim sObjNameString As String

        'populate layer names string and params
        Dim sLayerName As String
        Dim sLayerAlias As String
        Dim sVisible As String
        Dim sSelectable As String
        Dim sObjVariables As String
        Dim sObjFieldsTag As String
        Dim sPresetLayers As String
        Dim sAlias As String
        Dim sObjLayerList As String

        ' The two flags set by GetPreProTerrainOptions choose the terrain layer: the tiled flag
        ' wins over the TIN flag, and with neither a DEM is used.
        If Not GeoRasNetConfig.g_bIsTiledPrePro Then
            If GeoRasNetConfig.g_bIsTINPrePro Then
                ' Each list is positional and comma-separated: entry n of every list describes the
                ' nth layer, in the order Levees, LeveePoints, terrain layer, Levees3D. Only the
                ' terrain entry differs between the three cases.
                sLayerName = "Levees,LeveePoints,TerrainTin,Levees3D"
                sSelectable = "1,1,1,0"
                sVisible = "0,0,0,8"
            Else
                sLayerName = "Levees,LeveePoints,TerrainDEM,Levees3D"
                sSelectable = "1,1,1,0"
                sVisible = "0,0,0,8"
            End If
        Else
            sLayerName = "Levees,LeveePoints,TerrainTiles,Levees3D"
            sSelectable = "1,1,1,0"
            sVisible = "0,0,0,8"
        End If

        ' The preset and object-variable lists differ only at the terrain position: 4, 1 or 0 in
        ' the preset list for TIN, DEM or tiles, and 7 or 4 in the variable list for untiled or
        ' tiled terrain.
        If Not GeoRasNetConfig.g_bIsTiledPrePro Then
            If GeoRasNetConfig.g_bIsTINPrePro Then
                sPresetLayers = "0,0,4,0"
                sObjVariables = "3,1,7,3"
                sObjNameString = ""
                sObjFieldsTag = "False,True,False,True"
                sLayerAlias = "Levees,LeveePoints,TerrainTin,Levees3D"
                sAlias = "Levee Alignment,Levee Points,Terrain TIN,Levee Profiles"
                sObjLayerList = "Levees,LeveePoints,TerrainTin,Levees3D"
            Else
                sPresetLayers = "0,0,1,0"
                sObjVariables = "3,1,7,3"
                sObjNameString = ""
                sObjFieldsTag = "False,True,False,True"
                sLayerAlias = "Levees,LeveePoints,TerrainDEM,Levees3D"
                sAlias = "Levee Alignment,Levee Points,Terrain DEM,Levee Profiles"
                sObjLayerList = "Levees,LeveePoints,TerrainDEM,Levees3D"
            End If
        Else
            sPresetLayers = "0,0,0,0"
            sObjVariables = "3,1,4,3"
            sObjNameString = ""
            sObjFieldsTag = "False,True,False,True"
            sLayerAlias = "Levees,LeveePoints,TerrainTiles,Levees3D"
            sAlias = "Levee Alignment,Levee Points,Terrain Tiles,Levee Profiles"
            sObjLayerList = "Levees,LeveePoints,TerrainTiles,Levees3D"
        End If

        Dim aLayerParams As ArrayList
        ' Converts the parallel lists into one parameter list for the layer wrapper; every list
        ' here holds four entries so positions line up across them.
        aLayerParams = MiscUtil.Layers2ArrayList(sLayerName, sSelectable, sVisible, sPresetLayers, sObjVariables, sObjNameString, sObjFieldsTag, sLayerAlias, sAlias, sObjLayerList)

        'populate layer's fields string and params
        Dim pCollection As Collection
        Dim sTag As String
        ' The tag serves as the title of every message box in this run and is passed to the
        ' framework parameters.
        sTag = "Levee Profiles"
        Dim activeDataFrame As String
        ' The focus map's element name tells the framework which data frame the layers are taken
        ' from.
        activeDataFrame = ApConfigWork.pApProgMgr.GetElementName(ApConfigWork.pApProgMgr.pMxDoc.FocusMap)
        Dim iObjManagedSystemWide As String
        iObjManagedSystemWide = "0"
        Dim aParams As ArrayList
        aParams = MiscUtil.Params2ArrayList(sTag, GeoRasNetConfig.g_sHelpFileName, m_sHelpTopic, iObjManagedSystemWide, activeDataFrame, ApConfig.ConfigNodeName)

        pCollection = New Collection

        ' Each string names a layer tag and a field tag, then seven comma-separated settings and
        ' three names, as in ProfileM, Station, ProfileM. The tile fields are added only when
        ' tiled preprocessing is on, since only that layer set contains TerrainTiles.
        With pCollection
            If GeoRasNetConfig.g_bIsTiledPrePro Then
                .Add("TerrainTiles, HydroID, 0, 1, 8, 0, 0, HydroID, HydroID, HydroID")
                .Add("TerrainTiles, TerrainType, 1, 0, 1, 0, 0, TerrainType, TerrainType, TerrainType")
                .Add("TerrainTiles, TileName, 1, 4, 32, 0, 0, TileName, TileName, TileName")
                .Add("TerrainTiles, TileDirectory, 1, 4, 200, 0, 0, TileDirectory, TileDirectory, TileDirectory")
            End If
            .Add("LeveePoints, LeveeID, 1, 1, 8, 0, 0, LeveeID, LeveeID, LeveeID")
            .Add("LeveePoints, Elevation, 0, 2, 8, 3, 0, Elevation, Elevation, Elevation")
            .Add("LeveePoints, ProfileM, 1, 2, 13, 4, 0, ProfileM, Station, ProfileM")
            .Add("Levees, HydroID, 1, 1, 8, 0, 0, HydroID, HydroID, HydroID")
            .Add("Levees3D, Lev2DID, 0, 1, 8, 1, 0, Lev2DID, Lev2DID, Lev2DID")
        End With

        ' The profile form is passed both to the wrapper and, through the hashtable under
        ' CustomForm, to the worker, which reads its optYes choice.
        Dim pfrmCustomForm As New frmLeveeProfile

        'initialize custom form
        pfrmCustomForm.FormHelpFile = GeoRasNetConfig.g_sHelpFileName
        pfrmCustomForm.FormHelpTopic = m_sHelpTopic

        Dim pPhashtable As Hashtable
        pPhashtable = New Hashtable
        pPhashtable.Add("CustomForm", pfrmCustomForm)

        cApProgMgrObjs = New dCollection
        ' The returned collection holds the chosen layer set at item 0 and an error object at item
        ' 1; Nothing means the wrapper failed outright.
        asLayers = MiscUtil.GetApLayersByWrapper(ApConfigWork.pApProgMgr, aLayerParams, aParams, pCollection, pfrmCustomForm, cApProgMgrObjs)

        ' Reports through the shared handler and then jumps to ErrWp, which also shows the error
        ' unless the shared error object carries the cancel code.
        If asLayers Is Nothing Then
            sMsg = "Problem with input themes.  Operation cancelled!"
            GeoRasNetConfig.ApErrorHandler(20001, "LeveeProfile", sMsg)
            GoTo ErrWp
        Else
            Dim pLayer As ApLayers
            pLayer = asLayers.GetValue(0)

            ' A missing layer set means the dialog did not complete; the error from item 1 is
            ' shown unless its message is the cancel code 20000.
            If pLayer Is Nothing Then
                sMsg = "Problem with input themes.  Operation cancelled!"
                GeoRasNetConfig.g_oAppErr = asLayers.GetValue(1)
                If Not GeoRasNetConfig.g_oAppErr Is Nothing Then
                    If Not (GeoRasNetConfig.g_oAppErr.Message = CStr(20000)) Then
                        Dim sErrMsg As String
                        sErrMsg = GeoRasNetConfig.g_oAppErr.ToString()
                        MsgBox(sErrMsg & " " & sMsg, MsgBoxStyle.OkOnly, sTag)
                    End If
                End If
            Else
                'Determine if Raster Terrain or TIN terrain
                If GeoRasNetConfig.g_bIsTiledPrePro Then
                    ' Tiled terrain takes the per-tile worker; DEM and TIN both take
                    ' ProfileCompletionWk, which chooses raster or TIN from the TIN flag.
                    lErr = ProfileCompletionWk4TiledTerrain(ApConfigWork.pApProgMgr, pLayer, sTag, pPhashtable)
                Else
                    lErr = ProfileCompletionWk(ApConfigWork.pApProgMgr, pLayer, sTag, pPhashtable)
                End If
                ' Code 20000 is a cancel and shows nothing; other codes show a message only in
                ' interactive mode, with m_err as the text on failure.
                If lErr = 20000 Then
                    'operation cancelled by user.  Do nothing
                Else
                    If isilent = 0 Then
                        If lErr = 0 Then
                            MsgBox("Levee profile calculated successfully!", MsgBoxStyle.OkOnly, sTag)
                        Else
                            MsgBox(m_err, MsgBoxStyle.OkOnly, sTag)
                        End If
                    End If
                End If ' if lErr = 20000
            End If
        End If

        ' Re-enables the unique-ID extension events on the normal path as well, so a worker that
        ' left them off does not keep them off.
        ProfileCompletionWp = lErr
        If Not m_pUniqueIDExt Is Nothing Then
            m_pUniqueIDExt.DisableEvent(False)
        End If
        GoTo Exit_Proc
' Also reached by the explicit jump after a wrapper failure; returns whatever lErr holds and shows
' Err.Description unless the shared error object carries the cancel code.
ErrWp:
        ProfileCompletionWp = lErr
        If Not m_pUniqueIDExt Is Nothing Then
            m_pUniqueIDExt.DisableEvent(False)
        End If
        'check if raised from the cancel button
        If Not GeoRasNetConfig.g_oAppErr Is Nothing Then
            If Not (GeoRasNetConfig.g_oAppErr.Message = CStr(20000)) Then
                Dim sErrMsg As String
                sErrMsg = Err.Description
                MsgBox(sErrMsg, MsgBoxStyle.OkOnly, sTag)
            End If
        Else
            ' With no shared error object, the number and description of the run-time error are
            ' shown.
            MsgBox(Err.Number & ", " & Err.Description, MsgBoxStyle.OkOnly, sTag)
        End If

Exit_Proc:

    End Function

    ''' <summary>
    ''' Builds one 3D levee line per 2D levee on a single DEM or TIN surface inside an edit session
    ''' on the levee workspace. Each line is draped on the surface, takes the input attributes,
    ''' keeps the 2D HydroID in Lev2DID and gets a new HydroID. When the form's optYes is checked,
    ''' vertex Z values are then reset from LeveePoints. Returns Err.Number, with m_err set on the
    ''' error path.
    ''' </summary>
    Public Function ProfileCompletionWk(ByVal pApProgMgr As ApProgworkMgr, _
        ByVal cApLayers As ApLayers, ByVal sTitle As String, ByVal phashtable As Hashtable) As Integer
        On Error GoTo errhandler
        'variable declarations
        Dim IMouseCur As IMouseCursor
        Dim sMsg As String
        Dim lErrCode As Integer
        Dim pLayer As ApLayer 'variable for input layers
        Dim pTmpFrmAll As frmAllLeveeTools
        Dim pTmpFrm As frmLeveeProfile
        Dim ProgBar As IStepProgressor
        Dim pStatusBarTemp As IStatusBar
        Dim pTerrainSurface As ISurface
        Dim pTable As ITable
        Dim pLevees3DCls As IFeatureClass
        Dim pLeveesFClass As IFeatureClass
        Dim pLeveePointsFClass As IFeatureClass
        Dim pDistanceArray As dCollection

        Dim iStationField As Integer, iElevationField As Integer
        Dim dElevation As Double, dStation As Double

        Dim pInWorkspace As IWorkspace
        Dim pInDataset As IDataset
        Dim pInFC As IFeatureClass
        Dim lStart2DCopyFieldIndex As Integer
        Dim lCopied2DShpFieldIndexes As ILongArray
        Dim lUnqIds() As Double
        Dim pQFilter As IQueryFilter
        Dim pNewFeature As IFeature
        Dim pFeatureCursor As IFeatureCursor
        Dim pCursor As IFeatureCursor
        Dim pInFCur As IFeatureCursor
        Dim pTemp3DFtre As IFeature
        Dim iHydroIdField3D As Integer
        Dim iHydroId3D As Integer
        Dim sProfileMField As String
        Dim sElevationField As String

        'Variable for storing input profile layers
        Dim pApLevees3DLayer As ApLayer ' Output Feature Layer
        Dim pApLeveePointsLayer As ApLayer
        Dim pApLeveesLayer As ApLayer
        Dim pLevee3DFLayer As IFeatureLayer
        Dim pLeveePointsFLayer As IFeatureLayer
        Dim pLeveeFeatureLayer As IFeatureLayer
        Dim bAddIntgrP As Boolean

        'initialize error variable
        Init(ApConfigWork.pApProgMgr.pApp)

        ' With debugging off a wait cursor is shown; IMouseCur is created only under this test and
        ' used only under the same test.
        If GeoRasNetConfig.g_iRunDebug = DebugFlag.DebugOff Then
            IMouseCur = New MouseCursor
        End If

        ' The batch tool and the single tool pass different form types under the same CustomForm
        ' key.
        If mIsBatchProcess Then
            pTmpFrmAll = CType(phashtable("CustomForm"), frmAllLeveeTools)
        Else
            'set reference to tool form
            pTmpFrm = CType(phashtable("CustomForm"), frmLeveeProfile)
        End If

        'check if there are input layers
        If cApLayers Is Nothing Then
            ' lErrCode is set for each failure, but the function's return value comes from
            ' Err.Number in the cleanup code, not from this variable.
            lErrCode = 20003
            sMsg = "Problem with the input layers,Operation cancelled!"
            GoTo ErrExit
        Else
            'check if there are input layers
            If cApLayers.Count = 0 Then
                lErrCode = 20003
                sMsg = "Problem with input layers,Operation cancelled!"
                GoTo ErrExit
            End If
        End If

        'display all elements in the layer's collection if debugging is on
        If pApProgMgr.pUtils.ProgDebugLevel > 0 Then
            ' At a positive debug level every layer and its settings are listed in one message box
            ' before any work starts.
            Dim iCtr As Integer
            For Each pLayer In cApLayers.Values
                iCtr += 1
                sMsg = sMsg & "Layer" & iCtr & "=" & pLayer.TagName & vbCrLf
                sMsg = sMsg & pLayer.ToString("  ") & vbCrLf
            Next
            MsgBox(sMsg, MsgBoxStyle.OkOnly, sTitle)
        End If

        If GeoRasNetConfig.g_iRunDebug = DebugFlag.DebugOff Then
            Call IMouseCur.SetCursor(2)
        End If

        ' turns off UniqueID Extension
        Dim pUID As UID
        ' The extension is found on the editor by its ProgID string; while it is present its
        ' events are disabled so the features created below do not trigger it, and IDs come from
        ' its server instead.
        pUID = New UID
        Dim uidExt As String
        uidExt = "ESRI.APWR.ApUniqueIDMgrExt.UniqueIDMgr"
        pUID.Value = uidExt
        m_pUniqueIDExt = m_pEditor.FindExtension(pUID)
        If Not m_pUniqueIDExt Is Nothing Then
            m_pUniqueIDExt.DisableEvent(True)
            pUIDGen = m_pUniqueIDExt.UniqueIDServer
        Else
            ' Without the extension, a standalone ID generator is created by ProgID.
            pUIDGen = CreateObject("ESRI.APWR.ApUniqueIDMgr.ApUIDGen")
        End If

        m_pApp.StatusBar.Message(0) = "Calculating Levee Profiles..."

        pApLeveesLayer = cApLayers.GetApLayerByTagName("Levees") ' reference Levee Theme
        pLeveeFeatureLayer = pApLeveesLayer.pLayer

        ' An invalid levee layer, an empty levee class, an invalid LeveePoints layer or a null
        ' HydroID each stops the run before the edit session is opened.
        If pLeveeFeatureLayer.Valid = False Then
            lErrCode = 20003
            sMsg = "Levee feature layer is invalid."
            GoTo ErrExit
        End If

        pLeveesFClass = pLeveeFeatureLayer.FeatureClass

        If pLeveesFClass.FeatureCount(Nothing) = 0 Then
            lErrCode = 20003
            sMsg = "No features found in levee layer."
            GoTo ErrExit
        End If

        If mIsBatchProcess Then
            ' optYes decides whether user-defined LeveePoints elevations are applied; when it is
            ' False the LeveePoints layer is never read.
            bAddIntgrP = pTmpFrmAll.optYes.Checked ' Add Integer Periods to Raw Profile?
        Else
            bAddIntgrP = pTmpFrm.optYes.Checked ' Add Integer Periods to Raw Profile?
        End If

        ' The feature layer is used as a table only for the row count that sizes the progress bar.
        pTable = pLeveeFeatureLayer

        ' Get reference to output profile layer.
        pApLevees3DLayer = cApLayers.GetApLayerByTagName("Levees3D")
        pLevee3DFLayer = pApLevees3DLayer.pLayer

        ' Gives the output layer its line symbol before any features are written.
        Call AssignSymbol(pLevee3DFLayer)

        pLevees3DCls = pLevee3DFLayer.FeatureClass

        If bAddIntgrP Then
            pApLeveePointsLayer = cApLayers.GetApLayerByTagName("LeveePoints")
            pLeveePointsFLayer = pApLeveePointsLayer.pLayer

            If pLeveePointsFLayer.Valid = False Then
                lErrCode = 20003
                sMsg = "LeveePoints feature layer is invalid."
                GoTo ErrExit
            End If

            pLeveePointsFClass = pLeveePointsFLayer.FeatureClass
        End If

        Dim pApLeveeHydrIdField As ApField
        Dim iLeveeHydrIdField As Integer

        ' HydroID must be present on every levee, since it is copied into Lev2DID and used to find
        ' the matching levee points.
        pApLeveeHydrIdField = pApLeveesLayer.Fields.GetApFieldByTagName("HydroID")
        iLeveeHydrIdField = pLeveesFClass.FindField(pApLeveeHydrIdField.Name)
        Dim iResultCheckHydroId As Integer
        ' CheckHydroID returns 0 when all values are present, -99 when reading failed, and
        ' otherwise the OID of the first levee with a null HydroID.
        iResultCheckHydroId = CheckHydroID(pLeveesFClass, iLeveeHydrIdField)
        If iResultCheckHydroId <> 0 Then
            If iResultCheckHydroId = -99 Then
                lErrCode = 20003
                sMsg = "HydroID for levee features are invalid."
                GoTo ErrExit
            Else
                lErrCode = 20003
                sMsg = "HydroID for levee feature OID " & iResultCheckHydroId & " is null."
                GoTo ErrExit
            End If
        End If ' end if resultcheckhydroid <> 0

        If bAddIntgrP Then
            ' Field names come from the framework's field map, so the physical names may differ
            ' from the tags used here.
            sProfileMField = pApLeveePointsLayer.Fields.GetApFieldByTagName("ProfileM").Name
            sElevationField = pApLeveePointsLayer.Fields.GetApFieldByTagName("Elevation").Name

            If bAddIntgrP Then
                iStationField = pLeveePointsFClass.FindField(sProfileMField)
                iElevationField = pLeveePointsFClass.FindField(sElevationField)
            End If
        End If

        Dim dDeltaZ As Double
        Dim pZAware As IZAware
        Dim pTrackCancel As ITrackCancel
        Dim iPls As Integer
        Dim iFieldIndex3D As Integer
        Dim sLeveeIDField As String
        Dim pTableSort As ITableSort
        Dim pQuFilter As IQueryFilter
        Dim iCountRows As Integer

        ' The cancel tracker is polled once per levee; pressing Esc makes Continue return False,
        ' and the run ends through ErrExit with the cancel message.
        pTrackCancel = New CancelTracker
        pStatusBarTemp = m_pApp.StatusBar
        ProgBar = pStatusBarTemp.ProgressBar
        ProgBar.Show()

        ' One progress step per levee; with zero rows the progress range is left unset.
        iCountRows = pTable.RowCount(Nothing)
        If iCountRows > 0 Then
            ProgBar.MaxRange = iCountRows
            ProgBar.MinRange = 0
            ProgBar.Message = "Creating 3D Levee features..."
            ProgBar.StepValue = 1
            ProgBar.Position = 0
        End If
        m_pInputGDS = pLeveesFClass
        m_pOutFClass = pLevees3DCls

        'Get Input Terrain Raster or Tin
        If GeoRasNetConfig.g_bIsTINPrePro Then
            ' A TIN dataset serves directly as the surface.
            Dim pApTerrain_Tin As ApLayer = cApLayers.GetApLayerByTagName("TerrainTin")
            Dim pTinLayer As ITinLayer = pApTerrain_Tin.pLayer
            m_pInputSurfGDS = pTinLayer.Dataset
            pTerrainSurface = m_pInputSurfGDS
        Else
            Dim pApTerrain_Raster As ApLayer = cApLayers.GetApLayerByTagName("TerrainDEM")
            Dim pRasterLayer As IRasterLayer = pApTerrain_Raster.pLayer
            Dim pRasterSurface As IRasterSurface
            Dim pTerrain_Raster As IRaster = pRasterLayer.Raster
            pTerrain_Raster = pRasterLayer.Raster
            ' A raster is wrapped in a RasterSurface on its first band, so a multi-band raster is
            ' sampled from band 0 only.
            pRasterSurface = New RasterSurface
            Dim pRasterBandCol As IRasterBandCollection = pTerrain_Raster
            pRasterSurface.RasterBand = pRasterBandCol.Item(0)
            pTerrainSurface = pRasterSurface
        End If

        pInDataset = pLeveesFClass
        pInWorkspace = pInDataset.Workspace

        pInFC = m_pInputGDS
        ' Adds missing input attribute fields to the output class before editing starts, so the
        ' attribute copy below finds each input field by name.
        CopyFeatureClassFields(pInFC, m_pOutFClass, lStart2DCopyFieldIndex, lCopied2DShpFieldIndexes)

        ' The session is opened on the input levee workspace, and all output features below are
        ' created and stored inside it.
        m_pEditor.StartEditing(pInWorkspace)

        pQFilter = New QueryFilter
        ' Shapes read through this filter come back in the input class's spatial reference.
        pQFilter.OutputSpatialReference("Shape") = m_pInputGDS.SpatialReference

        Dim pFIn As IFeature
        pCursor = pInFC.Search(pQFilter, False)
        pFIn = pCursor.NextFeature()

        Dim pTmpGeo As IGeometry
        ' A buffered insert cursor is opened on the output class and released at the end; the
        ' output features themselves are written with CreateFeature and Store.
        pInFCur = m_pOutFClass.Insert(True)

        Dim pOutFBuf As IFeatureBuffer
        pOutFBuf = m_pOutFClass.CreateFeatureBuffer

        Dim pFType As esriGeometryType
        pFType = m_pOutFClass.ShapeType

        Dim pLeveesInFields As IFields
        Dim pLeveesOutFields As IFields

        pLeveesInFields = pLeveesFClass.Fields
        pLeveesOutFields = pLevees3DCls.Fields

        Dim sLyrLev As String
        sLyrLev = pApLeveesLayer.Fields.GetApFieldByTagName("HydroID").Name
        Dim secHydroIdField As Integer
        ' Lev2DID in the output keeps the source levee's HydroID while the output HydroID field
        ' gets a fresh value; Lev2DID is then the key used to match LeveePoints.
        secHydroIdField = pLeveesOutFields.FindField(pApLevees3DLayer.Fields.GetApFieldByTagName("Lev2DID").Name)
        iHydroIdField3D = pLeveesOutFields.FindField(sLyrLev)

        'create a collection of unique ids
        Dim iCountFeatureSurface As Integer
        iCountFeatureSurface = pLeveesFClass.FeatureCount(Nothing)
        ReDim lUnqIds(1)
        ' Requests one new HydroID per input levee into lUnqIds, which is passed in sized to two
        ' elements; the attribute copy below reads only as many entries as the array then holds.
        Call pUIDGen.GetUniqueIDs(pLeveesFClass.AliasName, pLeveesFClass, iCountFeatureSurface, lUnqIds, "HYDROID", "", "")

        Dim iLv As Integer
        iLv = 0

        While Not pFIn Is Nothing
            ' Cancellation is checked before each levee, so features stored for earlier levees are
            ' discarded with the session on the error path.
            If Not pTrackCancel.Continue Then
                lErrCode = 20000
                sMsg = "Operation cancelled by the user!"
                GoTo ErrExit
            End If
            iLv = iLv + 1
            ProgBar.Step()

            ProgBar.Message = "Converting 2D Levee to 3D Levee feature " & iLv & " ... Hit Esc to Cancel"

            ' Drapes the 2D line on the surface to get Z values; Nothing means the levee gets no
            ' output feature, although the counter and progress bar have already advanced.
            pTmpGeo = MiscUtil.InterpolateShape(pTerrainSurface, pFIn.Shape)

            If Not pTmpGeo Is Nothing Then
                '' the locate plugin may locate a levee feature from end to
                '' beginning, therefore the direction of the new shape
                '' is checked against the input shape
                pTmpGeo = MiscUtil.CheckDirectionOnGeometry(pFIn.Shape, pTmpGeo, m_pMXDoc)
            End If

            If Not pTmpGeo Is Nothing Then
                pZAware = pTmpGeo
                ' The geometry is marked Z aware before it is assigned, so its Z values are kept
                ' on the output feature.
                pZAware.ZAware = True
                pTemp3DFtre = pLevees3DCls.CreateFeature

                pTemp3DFtre.Shape = pTmpGeo
                Dim sFName As String

                ' Copies each attribute except geometry, OID and the computed shape length and
                ' area fields, matching output fields by name; CopyFeatureClassFields added any
                ' that were missing.
                For iPls = 0 To pLeveesInFields.FieldCount - 1
                    sFName = pLeveesInFields.Field(iPls).Name
                    If pLeveesInFields.Field(iPls).Type <> esriFieldType.esriFieldTypeGeometry And _
                       pLeveesInFields.Field(iPls).Type <> esriFieldType.esriFieldTypeOID And _
                       sFName <> "Shape_Length" And sFName <> "Shape_Area" And _
                       sFName <> "SHAPE.LEN" And sFName <> "SHAPE.AREA" Then
                        pTemp3DFtre.Value(pLeveesOutFields.FindField(sFName)) = _
                            pFIn.Value(iPls)
                        ' For the HydroID field the source value also goes to Lev2DID, and the
                        ' output HydroID is replaced by lUnqIds(iLv - 1) when the array holds at
                        ' least iLv entries, else by 0. For the third levee and five IDs,
                        ' lUnqIds(2) is used.
                        If UCase(sFName) = UCase(sLyrLev) Then
                            pTemp3DFtre.Value(secHydroIdField) = pFIn.Value(iPls)
                            'update this field with the unique id
                            pTemp3DFtre.Value(iHydroIdField3D) = 0
                            If Not lUnqIds.Length < iLv Then
                                pTemp3DFtre.Value(iHydroIdField3D) = CInt(lUnqIds(iLv - 1))
                            End If
                        End If
                    End If
                Next
                If bAddIntgrP Then
                    iFieldIndex3D = pLevees3DCls.FindField(pApLeveeHydrIdField.Name)

                    ' A missing HydroID field in the 3D class stops the whole run.
                    If iFieldIndex3D < 0 Then
                        lErrCode = 20000
                        sMsg = "HydroID field not found in Levee 3D layer!"
                        GoTo ErrExit
                    End If
                    ProgBar.Message = "Adjusting elevation for Levee " & iLv & " ... Hit Esc to Cancel"

                    ' The point filter uses the source HydroID now held in Lev2DID, so LeveeID in
                    ' LeveePoints has to hold 2D levee HydroIDs.
                    iHydroId3D = pTemp3DFtre.Value(secHydroIdField)
                    pTableSort = New TableSort
                    pQuFilter = New QueryFilter

                    sLeveeIDField = pApLeveePointsLayer.Fields.GetApFieldByTagName("LeveeID").Name
                    pQuFilter.WhereClause = sLeveeIDField & " = " & iHydroId3D
                    ' Points for this levee are sorted on ProfileM in the default ascending order,
                    ' so stations reach the collection from lowest to highest, which the neighbour
                    ' scan below relies on.
                    With pTableSort
                        .Fields = sProfileMField
                        .QueryFilter = pQuFilter
                        .Table = pLeveePointsFClass
                    End With
                    ' A levee with no matching points keeps its draped Z values unchanged.
                    If pTableSort.Table.RowCount(pQuFilter) > 0 Then
                        pTableSort.Sort(Nothing)
                        pFeatureCursor = pTableSort.Rows

                        pNewFeature = pFeatureCursor.NextFeature

                        pDistanceArray = New dCollection

                        ' Each point adds its elevation keyed by its station converted to text; a
                        ' null station or elevation stops the whole run and names the point's OID.
                        Do Until pNewFeature Is Nothing
                            If MiscUtil.IsDataNull(pNewFeature, iStationField) = False Then
                                If MiscUtil.IsDataNull(pNewFeature, iElevationField) = False Then
                                    dStation = pNewFeature.Value(iStationField)
                                    dElevation = pNewFeature.Value(iElevationField)
                                    pDistanceArray.Add(dElevation, CStr(dStation))
                                    pNewFeature = pFeatureCursor.NextFeature
                                Else
                                    lErrCode = 20000
                                    sMsg = vbCrLf & "Elevation attribute is not populated " & vbCrLf & _
                                        "for user-defined Levee point feature OID = " & CStr(pNewFeature.OID)
                                    GoTo ErrExit
                                End If

                            Else
                                lErrCode = 20000
                                sMsg = vbCrLf & "Station attribute is not populated " & vbCrLf & _
                                    "for user-defined Levee point feature OID = " & CStr(pNewFeature.OID)
                                GoTo ErrExit
                            End If
                        Loop

                        If Not pFeatureCursor Is Nothing Then
                            Call MiscUtil.ReleaseComObject(pFeatureCursor)
                            pFeatureCursor = Nothing
                        End If

                        ' The point collection and the curve both come from the output feature's
                        ' shape; the curve gives each vertex's distance along the line.
                        Dim pPtCol As IPointCollection
                        Dim pPtClp1 As IPoint
                        pPtCol = pTemp3DFtre.Shape
                        Dim iPtx As Integer
                        Dim pCurve As ICurve
                        pCurve = pTemp3DFtre.Shape
                        Dim dCdistFrom As Double
                        Dim dCdistAlong As Double
                        Dim bCis_RightSide As Boolean
                        Dim pPoint As IPoint
                        For iPtx = 0 To pPtCol.PointCount - 1
                            pPoint = pPtCol.Point(iPtx)
                            ' With no segment extension and the ratio flag False, dCdistAlong is
                            ' the vertex's distance from the start of the line, in the line's own
                            ' units.
                            pCurve.QueryPointAndDistance(esriSegmentExtension.esriNoExtension, pPoint, False, pPtClp1, dCdistAlong, dCdistFrom, bCis_RightSide)

                            Dim dPLElev As Double, dPLStation As Double
                            Dim dCHElev As Double, dCHstation As Double

                            ' Zero marks not found for both neighbours: PL is the last station at
                            ' or before the vertex and CH the first station after it.
                            dPLElev = 0
                            dCHElev = 0
                            dPLStation = 0
                            dCHstation = 0

                            Dim sKey As Object
                            Dim vKey As String
                            ' Scans the ascending stations: a larger station becomes the next
                            ' neighbour and ends the scan, an equal one gives both neighbours its
                            ' elevation, and a smaller one becomes the previous neighbour.
                            For Each sKey In pDistanceArray.ReturnKeys
                                vKey = CStr(sKey)

                                If (dCdistAlong < CDbl(vKey)) Then
                                    dCHElev = pDistanceArray.GetValue(vKey)
                                    dCHstation = CDbl(vKey)
                                    Exit For
                                End If
                                If (dCdistAlong = CDbl(vKey)) Then
                                    dPLElev = pDistanceArray.GetValue(vKey)

                                    dCHElev = dPLElev
                                    dElevation = dPLElev

                                    dStation = dCdistAlong

                                    Exit For
                                End If
                                dPLElev = pDistanceArray.GetValue(vKey)
                                dPLStation = CDbl(vKey)

                            Next ' for each skey

                            ' With no earlier station, the first vertex's draped Z at distance 0
                            ' stands in as the previous neighbour. With station 100 at elevation
                            ' 10 and a first vertex Z of 8, a vertex 50 along gets 8 + (10 - 8) *
                            ' 50 / 100 = 9.
                            If dPLElev = 0 Then
                                dPLElev = pPtCol.Point(0).Z
                                dPLStation = 0
                                dElevation = dPLElev + (dCHElev - dPLElev) * (dCdistAlong - dPLStation) / (dCHstation - dPLStation)
                                pPoint.Z = dElevation
                                ' Writes the vertex back in place, replacing one point at iPtx
                                ' with one point.
                                pPtCol.ReplacePoints(iPtx, 1, 1, pPoint)
                            Else
                                ' With no later station, the last vertex's Z at the full line
                                ' length stands in. With station 300 at 14, length 500 and a last
                                ' vertex Z of 16, a vertex at 400 gets 14 + (16 - 14) * 100 / 200
                                ' = 15.
                                If dCHElev = 0 Then
                                    dCHElev = pPtCol.Point(pPtCol.PointCount - 1).Z
                                    dCHstation = pCurve.Length
                                    dElevation = dPLElev + (dCHElev - dPLElev) * (dCdistAlong - dPLStation) / (dCHstation - dPLStation)
                                    pPoint.Z = dElevation
                                    pPtCol.ReplacePoints(iPtx, 1, 1, pPoint)
                                Else
                                    ' An exact station match has set both neighbours equal, so the
                                    ' vertex takes that elevation directly; a vertex at station
                                    ' 100 with elevation 10 gets 10.
                                    If dPLElev = dCHElev Then
                                        dElevation = dPLElev
                                        pPoint.Z = dElevation
                                        pPtCol.ReplacePoints(iPtx, 1, 1, pPoint)
                                    Else
                                        ' Linear interpolation between stations: between 100 at 10
                                        ' and 300 at 14, a vertex at 200 gets 10 + (14 - 10) *
                                        ' (200 - 100) / (300 - 100) = 12.
                                        dElevation = dPLElev + (dCHElev - dPLElev) * (dCdistAlong - dPLStation) / (dCHstation - dPLStation)
                                        pPoint.Z = dElevation
                                        pPtCol.ReplacePoints(iPtx, 1, 1, pPoint)
                                    End If
                                End If
                            End If
                        Next

                        pTemp3DFtre.Store()
                    End If ' If pTableSort.Table.RowCount(pQuFilter) > 0 Then
                End If

                ' Every draped levee is stored, whether or not point elevations were applied to
                ' it.
                pTemp3DFtre.Store()
            End If

            pFIn = pCursor.NextFeature
        End While

        ' Releases the COM cursors before the edit session is closed.
        If Not (pCursor Is Nothing) Then
            Call MiscUtil.ReleaseComObject(pCursor)
            pCursor = Nothing
        End If

        If Not (pInFCur Is Nothing) Then
            Call MiscUtil.ReleaseComObject(pInFCur)
            pInFCur = Nothing
        End If

        If Not (pFeatureCursor Is Nothing) Then
            Call MiscUtil.ReleaseComObject(pFeatureCursor)
            pFeatureCursor = Nothing
        End If

        'Close The Edit Session
        If m_pEditor.EditState Then
            m_pEditor.StopEditing(True)
        End If
        Dim bStat As Boolean
        ' Passes the output class and both HydroID field indexes to the uniqueness check after the
        ' edits are saved.
        bStat = MiscUtil.VerifyUniqueHydroID(pLevees3DCls, secHydroIdField, iHydroIdField3D)

        pLevees3DCls = Nothing

        pLeveesOutFields = Nothing

        If Not m_pUniqueIDExt Is Nothing Then
            m_pUniqueIDExt.DisableEvent(False)
        End If

        ' Returns Err.Number, which is 0 when no error is pending at this point.
        ProfileCompletionWk = Err.Number
        ProgBar.Hide()

        Exit Function
' Validation failures and cancels come here: the message is reported through the shared handler,
' then control falls through into the common cleanup.
ErrExit:
        GeoRasNetConfig.ApErrorHandler(20001, "ProfileCompletionWk", sMsg)
' Releases the cursors, re-enables the ID extension, discards the edit session and hides the
' progress bar. m_err receives Err.Description, or number and description when no shared error
' object exists, and is left unchanged for a cancel.
errhandler:
        If Not (pCursor Is Nothing) Then
            Call MiscUtil.ReleaseComObject(pCursor)
            pCursor = Nothing
        End If

        If Not (pInFCur Is Nothing) Then
            Call MiscUtil.ReleaseComObject(pInFCur)
            pInFCur = Nothing
        End If

        If Not (pFeatureCursor Is Nothing) Then
            Call MiscUtil.ReleaseComObject(pFeatureCursor)
            pFeatureCursor = Nothing
        End If

        If Not m_pUniqueIDExt Is Nothing Then
            m_pUniqueIDExt.DisableEvent(False)
        End If

        ProfileCompletionWk = Err.Number

        If m_pEditor.EditState = esriEditState.esriStateEditing Then
            m_pEditor.StopEditing(False)
        End If

        If Not ProgBar Is Nothing Then
            ProgBar.Hide()
        End If

        'check if raised from the cancel button
        If Not GeoRasNetConfig.g_oAppErr Is Nothing Then
            If Not (GeoRasNetConfig.g_oAppErr.Message = CStr(20000)) Then
                Dim sErrMsg As String
                sErrMsg = Err.Description
                m_err = sErrMsg
            End If
        Else
            m_err = Err.Number & ", " & Err.Description
        End If
    End Function

    ''' <summary>
    ''' Does the same conversion as ProfileCompletionWk but drives it from a tile index: each tile
    ''' names a directory, a dataset name and a terrain type, and only levees contained in that
    ''' tile's shape are draped on that tile's surface. ProfileCompletionWp calls it only when tiled
    ''' preprocessing is on. It returns -99 with m_err set when fewer levees were converted than
    ''' exist, and otherwise the error number.
    ''' </summary>
    Function ProfileCompletionWk4TiledTerrain(ByVal pApProgMgr As ApProgworkMgr, _
    ByVal cApLayers As ApLayers, ByVal sTitle As String, ByVal phashtable As Hashtable) As Integer
        On Error GoTo errhandler
        'variable declarations
        Dim IMouseCur As IMouseCursor
        Dim sMsg As String
        Dim lErrCode As Integer
        Dim pLayer As ApLayer 'variable for input layers
        Dim pTmpFrmAll As frmAllLeveeTools
        Dim pTmpFrm As frmLeveeProfile
        Dim ProgBar As IStepProgressor
        Dim pStatusBarTemp As IStatusBar
        Dim pTerrainSurface As ISurface
        Dim pTable As ITable
        Dim pLevees3DCls As IFeatureClass
        Dim pLeveesFClass As IFeatureClass
        Dim pLeveePointsFClass As IFeatureClass
        Dim pDistanceArray As dCollection

        Dim iStationField As Integer, iElevationField As Integer
        Dim dElevation As Double, dStation As Double

        Dim pInWorkspace As IWorkspace
        Dim pInDataset As IDataset
        Dim pInFC As IFeatureClass
        Dim lStart2DCopyFieldIndex As Integer
        Dim lCopied2DShpFieldIndexes As ILongArray
        Dim lUnqIds() As Double
        Dim pTin As ITin
        Dim pTerrain_Raster As IRaster
        Dim pRasterSurface As IRasterSurface
        Dim pRasterBandCol As IRasterBandCollection
        Dim pQFilter As IQueryFilter
        Dim pNewFeature As IFeature
        Dim pFeatureCursor As IFeatureCursor
        Dim pCursor As IFeatureCursor
        Dim pInFCur As IFeatureCursor
        Dim pTemp3DFtre As IFeature
        Dim iHydroIdField3D As Integer
        Dim iHydroId3D As Integer
        Dim sProfileMField As String
        Dim sElevationField As String

        Dim pApTerrainTilesLayer As ApLayer
        Dim pTerrainTileFLayer As IFeatureLayer
        Dim pTerrainTilesFClass As IFeatureClass
        Dim pTerrainTilesFCursor As IFeatureCursor
        Dim pTerrainTileFeature As IFeature
        Dim lTileDirFieldIndex As Integer, lTileNameFieldIndex As Integer, lTerrainTypeFieldIndex As Integer
        Dim pApTileNameField As ApField, pApTileDirField As ApField, pApTerrainTypeField As ApField
        Dim sTerrainTileDir As String
        Dim sTerrainTileName As String
        Dim iTerrainType As Integer
        Dim iNumTiles As Integer

        'Variable for storing input profile layers
        Dim pApLevees3DLayer As ApLayer ' Output Feature Layer
        Dim pApLeveePointsLayer As ApLayer
        Dim pApLeveesLayer As ApLayer
        Dim pLevee3DFLayer As IFeatureLayer
        Dim pLeveePointsFLayer As IFeatureLayer
        Dim pLeveeFeatureLayer As IFeatureLayer
        Dim bAddIntgrP As Boolean

        'initialize error variable
        Init(ApConfigWork.pApProgMgr.pApp)

        If GeoRasNetConfig.g_iRunDebug = DebugFlag.DebugOff Then
            IMouseCur = New MouseCursor
        End If

        If mIsBatchProcess Then
            pTmpFrmAll = CType(phashtable("CustomForm"), frmAllLeveeTools)
        Else
            'set reference to tool form
            pTmpFrm = CType(phashtable("CustomForm"), frmLeveeProfile)
        End If

        'check if there are input layers
        If cApLayers Is Nothing Then
            lErrCode = 20003
            sMsg = "Problem with the input layers,Operation cancelled!"
            GoTo ErrExit
        Else
            'check if there are input layers
            If cApLayers.Count = 0 Then
                lErrCode = 20003
                sMsg = "Problem with input layers,Operation cancelled!"
                GoTo ErrExit
            End If
        End If

        'display all elements in the layer's collection if debugging is on
        If pApProgMgr.pUtils.ProgDebugLevel > 0 Then
            Dim iCtr As Integer
            For Each pLayer In cApLayers.Values
                iCtr += 1
                sMsg = sMsg & "Layer" & iCtr & "=" & pLayer.TagName & vbCrLf
                sMsg = sMsg & pLayer.ToString("  ") & vbCrLf
            Next
            MsgBox(sMsg, MsgBoxStyle.OkOnly, sTitle)
        End If

        If GeoRasNetConfig.g_iRunDebug = DebugFlag.DebugOff Then
            Call IMouseCur.SetCursor(2)
        End If

        ' turns off UniqueID Extension
        Dim pUID As UID
        pUID = New UID
        Dim uidExt As String
        uidExt = "ESRI.APWR.ApUniqueIDMgrExt.UniqueIDMgr"
        pUID.Value = uidExt
        m_pUniqueIDExt = m_pEditor.FindExtension(pUID)
        If Not m_pUniqueIDExt Is Nothing Then
            m_pUniqueIDExt.DisableEvent(True)
            pUIDGen = m_pUniqueIDExt.UniqueIDServer
        Else
            pUIDGen = CreateObject("ESRI.APWR.ApUniqueIDMgr.ApUIDGen")
        End If

        m_pApp.StatusBar.Message(0) = "Calculating Levee Profiles..."

        ' When the tiled flag is off, a single pass is made over the full search opened further
        ' down, and no surface is set in this method.
        If GeoRasNetConfig.g_bIsTiledPrePro Then
            pApTerrainTilesLayer = cApLayers.GetApLayerByTagName("TerrainTiles")
            pTerrainTileFLayer = pApTerrainTilesLayer.pLayer
            If pTerrainTileFLayer.Valid = False Then
                sMsg = "Terrain Tile feature layer invalid."
                lErrCode = 20003
                GoTo ErrExit
            End If

            ' check how many tile layers there are
            pTerrainTilesFClass = pTerrainTileFLayer.FeatureClass
            If pTerrainTilesFClass.FeatureCount(Nothing) = 0 Then
                lErrCode = 20003
                sMsg = "No features found in terrain tile layer."
                GoTo ErrExit
            End If
            ' The tile cursor is read once per pass of the outer loop, one tile per pass, so
            ' iNumTiles matches the number of rows it returns.
            pTerrainTilesFCursor = pTerrainTilesFClass.Search(Nothing, False)
            'set the terrain tile field vars
            pApTileDirField = pApTerrainTilesLayer.Fields.GetApFieldByTagName("TileDirectory")
            lTileDirFieldIndex = pTerrainTilesFClass.FindField(pApTileDirField.Name)
            pApTileNameField = pApTerrainTilesLayer.Fields.GetApFieldByTagName("TileName")
            lTileNameFieldIndex = pTerrainTilesFClass.FindField(pApTileNameField.Name)
            pApTerrainTypeField = pApTerrainTilesLayer.Fields.GetApFieldByTagName("TerrainType")
            lTerrainTypeFieldIndex = pTerrainTilesFClass.FindField(pApTerrainTypeField.Name)
            iNumTiles = pTerrainTilesFClass.FeatureCount(Nothing)
        Else
            ' no tiles
            iNumTiles = 1
        End If

        pApLeveesLayer = cApLayers.GetApLayerByTagName("Levees") ' reference Levee Theme
        pLeveeFeatureLayer = pApLeveesLayer.pLayer

        If pLeveeFeatureLayer.Valid = False Then
            lErrCode = 20003
            sMsg = "Levee feature layer is invalid."
            GoTo ErrExit
        End If

        pLeveesFClass = pLeveeFeatureLayer.FeatureClass

        If pLeveesFClass.FeatureCount(Nothing) = 0 Then
            lErrCode = 20003
            sMsg = "No features found in levee layer."
            GoTo ErrExit
        End If

        If mIsBatchProcess Then
            bAddIntgrP = pTmpFrmAll.optYes.Checked ' Add Integer Periods to Raw Profile?
        Else
            bAddIntgrP = pTmpFrm.optYes.Checked ' Add Integer Periods to Raw Profile?
        End If

        pTable = pLeveeFeatureLayer

        ' Get reference to output profile layer.
        pApLevees3DLayer = cApLayers.GetApLayerByTagName("Levees3D")
        pLevee3DFLayer = pApLevees3DLayer.pLayer

        Call AssignSymbol(pLevee3DFLayer)

        pLevees3DCls = pLevee3DFLayer.FeatureClass

        If bAddIntgrP Then
            pApLeveePointsLayer = cApLayers.GetApLayerByTagName("LeveePoints")
            pLeveePointsFLayer = pApLeveePointsLayer.pLayer

            If pLeveePointsFLayer.Valid = False Then
                lErrCode = 20003
                sMsg = "LeveePoints feature layer is invalid."
                GoTo ErrExit
            End If

            pLeveePointsFClass = pLeveePointsFLayer.FeatureClass
        End If

        Dim pApLeveeHydrIdField As ApField
        Dim iLeveeHydrIdField As Integer

        pApLeveeHydrIdField = pApLeveesLayer.Fields.GetApFieldByTagName("HydroID")
        iLeveeHydrIdField = pLeveesFClass.FindField(pApLeveeHydrIdField.Name)
        Dim iResultCheckHydroId As Integer
        iResultCheckHydroId = CheckHydroID(pLeveesFClass, iLeveeHydrIdField)
        If iResultCheckHydroId <> 0 Then
            If iResultCheckHydroId = -99 Then
                lErrCode = 20003
                sMsg = "HydroID for levee features are invalid."
                GoTo ErrExit
            Else
                lErrCode = 20003
                sMsg = "HydroID for levee feature OID " & iResultCheckHydroId & " is null."
                GoTo ErrExit
            End If
        End If ' end if resultcheckhydroid <> 0

        If bAddIntgrP Then
            sProfileMField = pApLeveePointsLayer.Fields.GetApFieldByTagName("ProfileM").Name
            sElevationField = pApLeveePointsLayer.Fields.GetApFieldByTagName("Elevation").Name

            If bAddIntgrP Then
                iStationField = pLeveePointsFClass.FindField(sProfileMField)
                iElevationField = pLeveePointsFClass.FindField(sElevationField)
            End If
        End If

        Dim dDeltaZ As Double
        Dim pZAware As IZAware
        Dim pTrackCancel As ITrackCancel
        Dim iPls As Integer
        Dim iFieldIndex3D As Integer
        Dim sLeveeIDField As String
        Dim pTableSort As ITableSort
        Dim pQuFilter As IQueryFilter
        Dim iCountRows As Integer

        pTrackCancel = New CancelTracker
        pStatusBarTemp = m_pApp.StatusBar
        ProgBar = pStatusBarTemp.ProgressBar
        ProgBar.Show()

        iCountRows = pTable.RowCount(Nothing)
        If iCountRows > 0 Then
            ProgBar.MaxRange = iCountRows
            ProgBar.MinRange = 0
            ProgBar.Message = "Creating 3D Levee features..."
            ProgBar.StepValue = 1
            ProgBar.Position = 0
        End If
        m_pInputGDS = pLeveesFClass
        m_pOutFClass = pLevees3DCls

        'create spatial filter
        Dim pSpFilter As ISpatialFilter
        ' One spatial filter is reused for every tile; only its geometry changes between passes.
        pSpFilter = New SpatialFilter

        pInDataset = pLeveesFClass
        pInWorkspace = pInDataset.Workspace

        pInFC = m_pInputGDS
        CopyFeatureClassFields(pInFC, m_pOutFClass, lStart2DCopyFieldIndex, lCopied2DShpFieldIndexes)

        m_pEditor.StartEditing(pInWorkspace)

        pQFilter = New QueryFilter
        pQFilter.OutputSpatialReference("Shape") = m_pInputGDS.SpatialReference

        Dim pFIn As IFeature
        ' In tiled mode this full search is released and replaced by a per-tile search before any
        ' feature is read from it.
        pCursor = pInFC.Search(pQFilter, False)
        pFIn = pCursor.NextFeature()

        Dim pTmpGeo As IGeometry
        pInFCur = m_pOutFClass.Insert(True)

        Dim pOutFBuf As IFeatureBuffer
        pOutFBuf = m_pOutFClass.CreateFeatureBuffer

        Dim pFType As esriGeometryType
        pFType = m_pOutFClass.ShapeType

        Dim pLeveesInFields As IFields
        Dim pLeveesOutFields As IFields

        pLeveesInFields = pLeveesFClass.Fields
        pLeveesOutFields = pLevees3DCls.Fields

        Dim sLyrLev As String
        sLyrLev = pApLeveesLayer.Fields.GetApFieldByTagName("HydroID").Name
        Dim secHydroIdField As Integer
        secHydroIdField = pLeveesOutFields.FindField(pApLevees3DLayer.Fields.GetApFieldByTagName("Lev2DID").Name)
        iHydroIdField3D = pLeveesOutFields.FindField(sLyrLev)

        'create a collection of unique ids
        Dim iCountFeatureSurface As Integer
        iCountFeatureSurface = pLeveesFClass.FeatureCount(Nothing)
        ReDim lUnqIds(1)
        ' IDs are requested for all levees up front and handed out in conversion order across
        ' tiles.
        Call pUIDGen.GetUniqueIDs(pLeveesFClass.AliasName, pLeveesFClass, iCountFeatureSurface, lUnqIds, "HYDROID", "", "")

        iPls = 0
        Dim iLv As Integer
        iLv = 0
        Dim iCountTerrainSurface As Integer
        ' Keys are levee OIDs as text, so a levee already converted in an earlier tile is skipped
        ' in later ones.
        Dim cDone As New Collection

        'loop through all terrain tiles
        For iCountTerrainSurface = 0 To iNumTiles - 1

            ' * determine what terrain you use
            If GeoRasNetConfig.g_bIsTiledPrePro Then

                ' Advances to the next tile; its TerrainType selects the surface, 0 for a raster
                ' GRID and any other value for a TIN.
                pTerrainTileFeature = pTerrainTilesFCursor.NextFeature

                sTerrainTileDir = pTerrainTileFeature.Value(lTileDirFieldIndex)
                sTerrainTileName = pTerrainTileFeature.Value(lTileNameFieldIndex)
                iTerrainType = pTerrainTileFeature.Value(lTerrainTypeFieldIndex)

                If iTerrainType = 0 Then   'Raster Terrain

                    'Determine if Terrain GRID Exists
                    pTerrain_Raster = MiscUtil.GetRaster(sTerrainTileDir, sTerrainTileName)
                    ' A GRID that cannot be opened stops the whole run, with the directory and
                    ' name in the message.
                    If pTerrain_Raster Is Nothing Then
                        lErrCode = 20000
                        sMsg = "Failed to open GRID at following location:" & vbLf & _
                            "Directory: " & sTerrainTileDir & vbLf & _
                            "Name: " & sTerrainTileName
                        GoTo ErrExit
                    End If
                    pRasterSurface = New RasterSurface
                    pRasterBandCol = pTerrain_Raster
                    pRasterSurface.RasterBand = pRasterBandCol.Item(0)
                    pTerrainSurface = pRasterSurface

                Else ' TIN
                    'open tin
                    pTin = dbUtil.OpenTin(sTerrainTileDir, sTerrainTileName)
                    ' The opened TIN serves directly as this tile's surface.
                    m_pInputSurfGDS = pTin
                    pTerrainSurface = m_pInputSurfGDS
                End If

                ' The tile's own polygon is the filter shape, tested against the levee class's
                ' shape field.
                With pSpFilter
                    'Select the levees that lie within the tile extent
                    .Geometry = pTerrainTileFeature.Shape
                    .GeometryField = UCase(pLeveesFClass.ShapeFieldName)
                    ' Contains, not intersects, so a levee crossing a tile edge is not drawn
                    ' from a partial surface; it is counted as not converted after the loop. A
                    ' levee inside two overlapping tiles is done for the first only (cDone).
                    .SpatialRel = esriSpatialRelEnum.esriSpatialRelContains
                End With

                ' query the Levees based on the Tile Extent
                If Not (pCursor Is Nothing) Then
                    ' The previous cursor, whether the full search or the last tile's search, is
                    ' released before the new tile search is opened.
                    Call MiscUtil.ReleaseComObject(pCursor)
                    pCursor = Nothing
                End If
                pCursor = pLeveesFClass.Search(pSpFilter, False)

            End If

            ' Reads the first levee of this pass from the tile search, or from the full search
            ' when tiling is off.
            pFIn = pCursor.NextFeature

            While Not pFIn Is Nothing
                If Not pTrackCancel.Continue Then
                    lErrCode = 20000
                    sMsg = "Operation cancelled by the user!"
                    GoTo ErrExit
                End If
                ' Already-converted OIDs are skipped, reading the next feature before continuing
                ' so the loop advances.
                If cDone.Contains(CStr(pFIn.OID)) Then pFIn = pCursor.NextFeature : Continue While
                cDone.Add(pFIn.OID, CStr(pFIn.OID))
                ' iLv counts converted levees across all tiles; it indexes the unique IDs and is
                ' compared with the total after the loop.
                iLv = iLv + 1
                ProgBar.Step()

                ProgBar.Message = "Converting 2D Levee to 3D Levee feature " & iLv & " ... Hit Esc to Cancel"

                pTmpGeo = MiscUtil.InterpolateShape(pTerrainSurface, pFIn.Shape)

                If Not pTmpGeo Is Nothing Then
                    '' the locate plugin may locate a levee feature from end to
                    '' beginning, therefore the direction of the new shape
                    '' is checked against the input shape
                    pTmpGeo = MiscUtil.CheckDirectionOnGeometry(pFIn.Shape, pTmpGeo, m_pMXDoc)
                End If

                If Not pTmpGeo Is Nothing Then
                    pZAware = pTmpGeo
                    pZAware.ZAware = True
                    pTemp3DFtre = pLevees3DCls.CreateFeature

                    pTemp3DFtre.Shape = pTmpGeo
                    Dim sFName As String

                    For iPls = 0 To pLeveesInFields.FieldCount - 1
                        sFName = pLeveesInFields.Field(iPls).Name
                        If pLeveesInFields.Field(iPls).Type <> esriFieldType.esriFieldTypeGeometry And _
                           pLeveesInFields.Field(iPls).Type <> esriFieldType.esriFieldTypeOID And _
                           sFName <> "Shape_Length" And sFName <> "Shape_Area" And _
                           sFName <> "SHAPE.LEN" And sFName <> "SHAPE.AREA" Then
                            pTemp3DFtre.Value(pLeveesOutFields.FindField(sFName)) = _
                                pFIn.Value(iPls)
                            If UCase(sFName) = UCase(sLyrLev) Then
                                pTemp3DFtre.Value(secHydroIdField) = pFIn.Value(iPls)
                                'update this field with the unique id
                                pTemp3DFtre.Value(iHydroIdField3D) = 0
                                ' Because iLv runs across tiles, the nth levee converted overall
                                ' takes lUnqIds(n - 1).
                                If Not lUnqIds.Length < iLv Then
                                    pTemp3DFtre.Value(iHydroIdField3D) = CInt(lUnqIds(iLv - 1))
                                End If
                            End If
                        End If
                    Next
                    If bAddIntgrP Then
                        iFieldIndex3D = pLevees3DCls.FindField(pApLeveeHydrIdField.Name)

                        If iFieldIndex3D < 0 Then
                            lErrCode = 20000
                            sMsg = "HydroID field not found in Levee 3D layer!"
                            GoTo ErrExit
                        End If
                        ProgBar.Message = "Adjusting elevation for Levee " & iLv & " ... Hit Esc to Cancel"

                        iHydroId3D = pTemp3DFtre.Value(secHydroIdField)
                        pTableSort = New TableSort
                        pQuFilter = New QueryFilter

                        sLeveeIDField = pApLeveePointsLayer.Fields.GetApFieldByTagName("LeveeID").Name
                        pQuFilter.WhereClause = sLeveeIDField & " = " & iHydroId3D
                        With pTableSort
                            .Fields = sProfileMField
                            .QueryFilter = pQuFilter
                            .Table = pLeveePointsFClass
                        End With
                        If pTableSort.Table.RowCount(pQuFilter) > 0 Then
                            pTableSort.Sort(Nothing)
                            pFeatureCursor = pTableSort.Rows

                            pNewFeature = pFeatureCursor.NextFeature

                            pDistanceArray = New dCollection

                            Do Until pNewFeature Is Nothing
                                If MiscUtil.IsDataNull(pNewFeature, iStationField) = False Then
                                    If MiscUtil.IsDataNull(pNewFeature, iElevationField) = False Then
                                        dStation = pNewFeature.Value(iStationField)
                                        dElevation = pNewFeature.Value(iElevationField)
                                        pDistanceArray.Add(dElevation, CStr(dStation))
                                        pNewFeature = pFeatureCursor.NextFeature
                                    Else
                                        lErrCode = 20000
                                        sMsg = vbCrLf & "Elevation attribute is not populated " & vbCrLf & _
                                            "for user-defined Levee point feature OID = " & CStr(pNewFeature.OID)
                                        GoTo ErrExit
                                    End If

                                Else
                                    lErrCode = 20000
                                    sMsg = vbCrLf & "Station attribute is not populated " & vbCrLf & _
                                        "for user-defined Levee point feature OID = " & CStr(pNewFeature.OID)
                                    GoTo ErrExit
                                End If
                            Loop

                            If Not pFeatureCursor Is Nothing Then
                                Call MiscUtil.ReleaseComObject(pFeatureCursor)
                                pFeatureCursor = Nothing
                            End If

                            Dim pPtCol As IPointCollection
                            Dim pPtClp1 As IPoint
                            pPtCol = pTemp3DFtre.Shape
                            Dim iPtx As Integer
                            Dim pCurve As ICurve
                            pCurve = pTemp3DFtre.Shape
                            Dim dCdistFrom As Double
                            Dim dCdistAlong As Double
                            Dim bCis_RightSide As Boolean
                            Dim pPoint As IPoint
                            For iPtx = 0 To pPtCol.PointCount - 1
                                pPoint = pPtCol.Point(iPtx)
                                pCurve.QueryPointAndDistance(esriSegmentExtension.esriNoExtension, pPoint, False, pPtClp1, dCdistAlong, dCdistFrom, bCis_RightSide)

                                Dim dPLElev As Double, dPLStation As Double
                                Dim dCHElev As Double, dCHstation As Double

                                dPLElev = 0
                                dCHElev = 0
                                dPLStation = 0
                                dCHstation = 0

                                Dim sKey As Object
                                Dim vKey As String
                                For Each sKey In pDistanceArray.ReturnKeys
                                    vKey = CStr(sKey)

                                    If (dCdistAlong < CDbl(vKey)) Then
                                        dCHElev = pDistanceArray.GetValue(vKey)
                                        dCHstation = CDbl(vKey)
                                        Exit For
                                    End If
                                    If (dCdistAlong = CDbl(vKey)) Then
                                        dPLElev = pDistanceArray.GetValue(vKey)

                                        dCHElev = dPLElev
                                        dElevation = dPLElev

                                        dStation = dCdistAlong

                                        Exit For
                                    End If
                                    dPLElev = pDistanceArray.GetValue(vKey)
                                    dPLStation = CDbl(vKey)

                                Next ' for each skey

                                ' Same neighbour rules as the untiled worker: with no earlier
                                ' station, the first vertex's Z at distance 0 stands in as the
                                ' previous neighbour.
                                If dPLElev = 0 Then
                                    dPLElev = pPtCol.Point(0).Z
                                    dPLStation = 0
                                    dElevation = dPLElev + (dCHElev - dPLElev) * (dCdistAlong - dPLStation) / (dCHstation - dPLStation)
                                    pPoint.Z = dElevation
                                    pPtCol.ReplacePoints(iPtx, 1, 1, pPoint)
                                Else
                                    ' With no later station, the last vertex's Z at the full line
                                    ' length stands in as the next neighbour.
                                    If dCHElev = 0 Then
                                        dCHElev = pPtCol.Point(pPtCol.PointCount - 1).Z
                                        dCHstation = pCurve.Length
                                        dElevation = dPLElev + (dCHElev - dPLElev) * (dCdistAlong - dPLStation) / (dCHstation - dPLStation)
                                        pPoint.Z = dElevation
                                        pPtCol.ReplacePoints(iPtx, 1, 1, pPoint)
                                    Else
                                        If dPLElev = dCHElev Then
                                            dElevation = dPLElev
                                            pPoint.Z = dElevation
                                            pPtCol.ReplacePoints(iPtx, 1, 1, pPoint)
                                        Else
                                            dElevation = dPLElev + (dCHElev - dPLElev) * (dCdistAlong - dPLStation) / (dCHstation - dPLStation)
                                            pPoint.Z = dElevation
                                            pPtCol.ReplacePoints(iPtx, 1, 1, pPoint)
                                        End If
                                    End If
                                End If
                            Next

                            pTemp3DFtre.Store()
                        End If ' If pTableSort.Table.RowCount(pQuFilter) > 0 Then
                    End If

                    pTemp3DFtre.Store()
                End If

                pFIn = pCursor.NextFeature
            End While

            ' Released at the end of each tile pass; later passes find pInFCur and pFeatureCursor
            ' already Nothing.
            If Not (pCursor Is Nothing) Then
                Call MiscUtil.ReleaseComObject(pCursor)
                pCursor = Nothing
            End If

            If Not pInFCur Is Nothing Then
                Call MiscUtil.ReleaseComObject(pInFCur)
                pInFCur = Nothing
            End If

            If Not pFeatureCursor Is Nothing Then
                Call MiscUtil.ReleaseComObject(pFeatureCursor)
                pFeatureCursor = Nothing
            End If
        Next

        ' The tile cursor spans all passes, so it is released only after the loop.
        If Not pTerrainTilesFCursor Is Nothing Then
            Call MiscUtil.ReleaseComObject(pTerrainTilesFCursor)
            pTerrainTilesFCursor = Nothing
        End If

        pLevees3DCls = Nothing

        pLeveesOutFields = Nothing

        'Close The Edit Session
        If m_pEditor.EditState Then
            m_pEditor.StopEditing(True)
        End If

        If Not m_pUniqueIDExt Is Nothing Then
            m_pUniqueIDExt.DisableEvent(False)
        End If

        ProfileCompletionWk4TiledTerrain = Err.Number
        ' Levees never contained in any tile are counted here: with 10 levees and 8 converted, the
        ' message reports 2 and the function returns -99, which ProfileCompletionWp shows through
        ' m_err.
        If iLv < iCountFeatureSurface Then
            ProfileCompletionWk4TiledTerrain = -99
            m_err = "Failed to convert " & (iCountFeatureSurface - iLv) & " levee features" & vbLf & _
                "You may have levees intersecting multiple tiles." & vbLf & _
                "TelnoVik requires that each levee be completely contained in single tile."
        End If
        ProgBar.Hide()

        Exit Function
ErrExit:
        ' Reports under the untiled worker's name, then falls through into the common cleanup.
        GeoRasNetConfig.ApErrorHandler(20001, "ProfileCompletionWk", sMsg)
' Same cleanup as the untiled worker: cursors released, events re-enabled, edits discarded and
' m_err set unless the error was a cancel.
errhandler:
        If Not (pCursor Is Nothing) Then
            Call MiscUtil.ReleaseComObject(pCursor)
            pCursor = Nothing
        End If

        If Not (pInFCur Is Nothing) Then
            Call MiscUtil.ReleaseComObject(pInFCur)
            pInFCur = Nothing
        End If

        If Not (pFeatureCursor Is Nothing) Then
            Call MiscUtil.ReleaseComObject(pFeatureCursor)
            pFeatureCursor = Nothing
        End If

        If Not m_pUniqueIDExt Is Nothing Then
            m_pUniqueIDExt.DisableEvent(False)
        End If

        ProfileCompletionWk4TiledTerrain = Err.Number

        If m_pEditor.EditState = esriEditState.esriStateEditing Then
            m_pEditor.StopEditing(False)
        End If

        If Not ProgBar Is Nothing Then
            ProgBar.Hide()
        End If

        'check if raised from the cancel button
        If Not GeoRasNetConfig.g_oAppErr Is Nothing Then
            If Not (GeoRasNetConfig.g_oAppErr.Message = CStr(20000)) Then
                Dim sErrMsg As String
                sErrMsg = Err.Description
                m_err = sErrMsg
            End If
        Else
            m_err = Err.Number & ", " & Err.Description
        End If
    End Function

    ''' <summary>
    ''' Adds to the output class, as a clone, every input attribute field it lacks, skipping
    ''' geometry, OID and the shape length and area fields. It collects the input indexes of all
    ''' attribute fields.
    ''' </summary>
    Private Sub CopyFeatureClassFields(ByVal pInFC As IFeatureClass, ByVal pOutFC As IFeatureClass, _
            ByRef lOutStartFieldIndex As Integer, ByRef pCopiedFieldIndexes As ILongArray)

        Dim OutFields As IFields
        Dim InFields As IFields

        Dim i As Integer

        InFields = pInFC.Fields
        OutFields = pOutFC.Fields

        'get the field count
        lOutStartFieldIndex = OutFields.FieldCount
        ' The start index is the output field count before anything is added, so the appended
        ' fields begin there; the index array receives the input position of each copied attribute
        ' field, whether newly added or already present.
        pCopiedFieldIndexes = New LongArray

        For i = 0 To InFields.FieldCount - 1
            Dim sFieldName As String
            sFieldName = InFields.Field(i).Name
            ' A name lookup on the output decides between adding a clone and only recording the
            ' index.
            If OutFields.FindField(sFieldName) < 0 Then
                If (InFields.Field(i).Type <> esriFieldType.esriFieldTypeGeometry) And _
                    (InFields.Field(i).Type <> esriFieldType.esriFieldTypeOID) And _
                    InFields.Field(i).Name <> "Shape_Length" And InFields.Field(i).Name <> "Shape_Area" And _
                    InFields.Field(i).Name <> "SHAPE.LEN" And InFields.Field(i).Name <> "SHAPE.AREA" Then
                    Dim pTempFl As IFieldEdit
                    Dim pClone As IClone

                    ' The output class receives a cloned field object, not the input class's own
                    ' field.
                    pClone = InFields.Field(i)
                    pTempFl = pClone.Clone

                    pOutFC.AddField(pTempFl)
                    pCopiedFieldIndexes.Add(i)
                End If
            Else
                If (InFields.Field(i).Type <> esriFieldType.esriFieldTypeGeometry) And _
                    (InFields.Field(i).Type <> esriFieldType.esriFieldTypeOID) And _
                    InFields.Field(i).Name <> "Shape_Length" And InFields.Field(i).Name <> "Shape_Area" And _
                    InFields.Field(i).Name <> "SHAPE.LEN" And InFields.Field(i).Name <> "SHAPE.AREA" Then
                    pCopiedFieldIndexes.Add(i)
                End If
            End If
        Next

    End Sub

    ''' <summary>
    ''' Creates one field and adds it to the class. Precision is set only when above 0 and scale
    ''' only when above 0, so the default scale of 100 applies unless 0 or less is passed. Errors
    ''' show a message box and are not raised.
    ''' </summary>
    Private Sub AddField(ByVal pFeatureCls As IFeatureClass, ByVal sFieldName As String, _
         ByVal isN As Boolean, ByVal fieldType As esriFieldType, ByVal fieldLength As Integer, Optional ByVal fieldPrecision As Integer = 0, Optional ByVal fieldScale As Integer = 100)

        Dim pFieldEdit As IFieldEdit
        Dim pField As IField

        On Error GoTo ErrHandler
        pFieldEdit = New Field

        With pFieldEdit
            .Name = sFieldName
            ' Nullability is written through a late-bound call on the field editor.
            CObj(pFieldEdit).IsNull_2 = isN
            .Type = fieldType
            .Length = fieldLength
            If fieldPrecision > 0 Then
                .Precision = fieldPrecision
            End If
            If fieldScale > 0 Then
                .Scale = fieldScale
            End If
        End With
        pField = pFieldEdit
        pFeatureCls.AddField(pField)
        Exit Sub

ErrHandler:
        MsgBox("AddField: " & Err.Description, MsgBoxStyle.OkOnly)

    End Sub

    ''' <summary>
    ''' Deletes the attribute fields of the class, keeping geometry, OID and the shape length and
    ''' area fields. It shows a message box for each deleted field and one for the final field
    ''' count.
    ''' </summary>
    Private Sub DeleteFeatureClassFields(ByVal pOutFC As IFeatureClass)

        Dim iCtr As Integer
        Dim OutFields As IFields
        Dim fld As IFieldEdit

        On Error GoTo ErrHandler

        OutFields = pOutFC.Fields
        For iCtr = 0 To OutFields.FieldCount - 1
            If OutFields.Field(iCtr).Type <> esriFieldType.esriFieldTypeGeometry And _
                    OutFields.Field(iCtr).Type <> esriFieldType.esriFieldTypeOID And _
                    OutFields.Field(iCtr).Name <> "Shape_Length" And OutFields.Field(iCtr).Name <> "Shape_Area" And _
                    OutFields.Field(iCtr).Name <> "SHAPE.LEN" And OutFields.Field(iCtr).Name <> "SHAPE.AREA" Then

                fld = OutFields.Field(iCtr)
                MsgBox("pOutFields.Field(i).name  " & OutFields.Field(iCtr).Name)
                pOutFC.DeleteField(fld)
            End If

        Next iCtr

        MsgBox("Field count in output FC:  " & pOutFC.Fields.FieldCount)
        Exit Sub

ErrHandler:
        MsgBox("DeleteField: " & Err.Description, MsgBoxStyle.OkOnly)

    End Sub

    ''' <summary>
    ''' Scans every feature for a null in the given field. Returns 0 when none is null, the OID of
    ''' the first null feature otherwise, and -99 when any error occurs, such as a bad index; the
    ''' cursor is released on each path.
    ''' </summary>
    Private Function CheckHydroID(ByVal pFC As IFeatureClass, _
    ByVal iFieldIndex As Integer) As Integer
        On Error GoTo ErrHandler
        Dim pFCurs As IFeatureCursor
        Dim pFeat As IFeature
        pFCurs = pFC.Search(Nothing, False)

        CheckHydroID = 0

        pFeat = pFCurs.NextFeature

        Do Until pFeat Is Nothing
            If MiscUtil.IsDataNull(pFeat, iFieldIndex) Then
                CheckHydroID = pFeat.OID
                Call MiscUtil.ReleaseComObject(pFCurs)
                pFCurs = Nothing
                Exit Function

            End If
            pFeat = pFCurs.NextFeature
        Loop
        If Not pFCurs Is Nothing Then
            Call MiscUtil.ReleaseComObject(pFCurs)
            pFCurs = Nothing
        End If
        Exit Function

ErrHandler:
        If Not pFCurs Is Nothing Then
            Call MiscUtil.ReleaseComObject(pFCurs)
            pFCurs = Nothing
        End If
        CheckHydroID = -99

    End Function

    ''' <summary>
    ''' Sets the layer's simple renderer to a width-1 magenta line, then refreshes the table of
    ''' contents and the view. Any error, for example a renderer that is not a simple renderer, is
    ''' ignored.
    ''' </summary>
    Private Sub AssignSymbol(ByVal pLineFeatureLayer As IFeatureLayer)

        Dim pGeoFLayer As IGeoFeatureLayer
        Dim pColor As IColor
        Dim pLineSymbol As ILineSymbol
        Dim pSimpleRenderer As ISimpleRenderer

        On Error GoTo ErrHandler

        pGeoFLayer = pLineFeatureLayer
        'Create a line symbol and set its color and width
        pColor = ApConfigWork.pApProgMgr.pUtils.GetRGBColor(255, 0, 255)

        pLineSymbol = New SimpleLineSymbol

        pLineSymbol.Color = pColor
        pLineSymbol.Width = 1

        pSimpleRenderer = pGeoFLayer.Renderer
        pSimpleRenderer.Symbol = pLineSymbol

        ApConfigWork.pApProgMgr.pMxDoc.UpdateContents()
        ApConfigWork.pApProgMgr.pMxDoc.ActiveView.Refresh()

        Exit Sub
ErrHandler:

    End Sub

    ''' <summary>
    ''' Set by the batch levee tool before it calls the workers; when True, the CustomForm entry has
    ''' to hold a frmAllLeveeTools, because that is the type the workers cast it to.
    ''' </summary>
    Public Property InvokedFromLeveeAllTool() As Boolean
        Get
            Return mIsBatchProcess
        End Get
        Set(ByVal Value As Boolean)
            mIsBatchProcess = Value
        End Set
    End Property

    ''' <summary>
    ''' Opens a raster dataset by name in a directory workspace and returns its default raster. It
    ''' returns Nothing with m_err set when the directory is not a raster workspace, the dataset
    ''' cannot be opened or any error occurs.
    ''' </summary>
    Public Function GetRaster(ByVal sTileDir As String, ByVal sTileName As String) As IRaster
        Dim pRDSet As IRasterDataset
        Dim pRWorkSpace As IRasterWorkspace
        Dim pWorkspaceFact As IWorkspaceFactory

        On Error GoTo errhandler
        'open terrain data source (tiled terrain)
        pWorkspaceFact = New RasterWorkspaceFactory
        ' A path that is not a raster workspace goes straight to the error text without
        ' OpenFromFile being called.
        If Not pWorkspaceFact.IsWorkspace(sTileDir) Then
            GoTo errhandler
        End If

        'get raster workspace
        pRWorkSpace = pWorkspaceFact.OpenFromFile(sTileDir, 0)
        If Not pRWorkSpace Is Nothing Then
            ' open terrain raster dataset
            pRDSet = pRWorkSpace.OpenRasterDataset(sTileName)

            ' create terrain raster
            GetRaster = pRDSet.CreateDefaultRaster

        End If
        If GetRaster Is Nothing Then
            m_err = "Failed to open GRID at following location:" & vbLf & _
                "Directory: " & sTileDir & vbLf & _
                "Name: " & sTileName
        End If

        pRDSet = Nothing
        pRWorkSpace = Nothing
        pWorkspaceFact = Nothing

        Exit Function
errhandler:
        m_err = "Failed to open GRID at following location:" & vbLf & _
            "Directory: " & sTileDir & vbLf & _
            "Name: " & sTileName

        pRDSet = Nothing
        pRWorkSpace = Nothing
        pWorkspaceFact = Nothing
    End Function
End Class
