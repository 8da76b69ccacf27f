' Provides an ArcMap command that copies river and reach codes from stream centerline features
' onto the bridge and culvert features that intersect them. A click checks that the document is
' saved, closes any open edit session and calls the wrapper CalcBCRiverReachIDWp. The wrapper
' describes the two input layers and their field rules, asks the framework to resolve them, then
' passes them to the worker CalcBCRiverReachIDWk. The worker validates both layers and their
' HydroIDs, opens one edit session on the bridge workspace, and either saves all edits or discards
' them on any check failure or cancel. The application, editor and error text are kept in instance
' fields shared by these steps.
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Output
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.ADF.CATIDs

Imports ESRI.APWR.ApFramework
Imports ESRI.APWR.ApUniqueIDMgrExt

Imports System.Runtime.InteropServices
Imports System.IO

''' <summary>
''' Exposed to COM so ArcMap can create the command; behaviour comes from overriding the BaseCommand
''' members below.
''' </summary>
<ComClass(clsMGeomBridgeRiverNames.ClassId, clsMGeomBridgeRiverNames.InterfaceId, clsMGeomBridgeRiverNames.EventsId)> _
Public Class clsMGeomBridgeRiverNames
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand

#Region "COM GUIDs"
    ''' <summary>
    ''' These GUIDs are the ComClass attribute's above; changing them registers the
    ''' command under a new COM identity.
    ''' </summary>
    Public Const ClassId As String = "BAAE22A7-2A55-4DEA-990F-E1DA4A70E9FE"
    Public Const InterfaceId As String = "4DA3B4E0-32B5-47E2-A432-4F69212C7404"
    Public Const EventsId As String = "364E3E12-F478-472D-90D3-56D8C276685B"
#End Region

#Region "Class Instance Declarations"
    Private m_pApp As IApplication
    Private m_pMXDoc As IMxDocument
    Private m_pMap As IMap
    Private GeoRasNetConfig As GeoRasNetConfig
    Private m_pEditor As IEditor
    Private m_sHelpTopic As String
    Private m_err As String
    Private m_lErr As Integer
    Private m_ApConfig As ApConfig
#End Region

#Region "COM Registration Function"
    ''' <summary>
    ''' Called during COM registration; adds the class to the ArcMap command category so it appears
    ''' in the Customize dialog, and Unreg removes it again.
    ''' </summary>
    <ComRegisterFunction()> _
        Public Shared Sub Reg(ByVal regKey As String)
        MxCommands.Register(regKey)
    End Sub
    <ComUnregisterFunction()> _
        Public Shared Sub Unreg(ByVal regKey As String)
        MxCommands.Unregister(regKey)
    End Sub
#End Region

    ''' <summary>
    ''' Sets the caption, category, tooltip and help fields that BaseCommand reports to ArcMap; the
    ''' help file name is read once, here at construction.
    ''' </summary>
    Public Sub New()
        Try
            m_caption = "River/Reach Names"
            m_category = "GeoRasNet"
            m_message = "River/Reach Names"
            m_toolTip = "River/Reach Names"
            m_name = "River/Reach Names"
            m_helpID = 30
            m_helpFile = GeoRasNetConfig.g_sHelpFileName
        Catch ex As Exception
            MsgBox("ApCommand construction failure: " + ex.Message, MsgBoxStyle.Exclamation, "Warning")
        End Try
    End Sub

    ''' <summary>
    ''' Only an IMxApplication hook is stored, so outside ArcMap m_pApp stays Nothing and OnClick
    ''' fails into its error handler.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try
            If TypeOf hook Is IMxApplication Then
                m_pApp = hook
                m_pMXDoc = m_pApp.Document
                ' Loads the TelnoVik.xml configuration when the command is created, so the help
                ' file name and other settings are available before the first click.
                GeoRasNetConfig.initConfig("TelnoVik.xml", False, "Ap", 0, "")

            End If
        Catch ex As Exception
            ApConfigBasic.ShowMsg("ApCommand creation failure: " + ex.Message, MsgBoxStyle.Exclamation, "Warning", False, -1L)
        End Try
    End Sub

    Public Overrides Sub OnClick()
        On Error GoTo ErrorHandler

        ' Reloads the configuration on each click, so settings read later come from the current
        ' XML.
        GeoRasNetConfig.initConfig("TelnoVik.xml", False, "Ap", 0, "")

        m_pMXDoc = m_pApp.Document
        m_pMap = m_pMXDoc.FocusMap

        ' Stops when the document is unsaved; the utility shows the given prompt, and nothing is
        ' edited in that case.
        If ApConfigWork.apProgMgr.pUtils.IsDocumentSaved(m_pApp, "Please save the ArcMap document before continuing.", m_toolTip, False) = False Then Exit Sub

        m_pMXDoc = m_pApp.Document
        m_pMap = m_pMXDoc.FocusMap
        ' The editor comes from the framework, not from the hook, so the edit state checked below
        ' is the framework's own editor.
        m_pEditor = ApConfigWork.Editor

        If Not GeoRasNetConfig.g_bXmlLoaded Then GeoRasNetConfig.initConfig("TelnoVik.xml", False, "Ap", 0, "")

        ' Without the framework's program manager no layers can be resolved, so the command
        ' quietly does nothing.
        If ApConfigWork.pApProgMgr Is Nothing Then Exit Sub

        ' Looks up a help topic for this function in the configuration; when none is configured,
        ' the caption is used as the topic instead.
        m_sHelpTopic = ApConfigWork.pApProgMgr.GetFunctionParam(ApConfig.get_ConfigNodeName(""), "BridgesCulvertsRiverReachNames", ApConfigWork.pApProgMgr.GetResString(ApConfigWork.ApKeyConstants.apApDialogHelpIdOffset), "", "")
        m_sHelpTopic = IIf(m_sHelpTopic = "", m_caption, m_sHelpTopic)

        ' Any open edit session is closed first because the worker opens its own session on the
        ' bridge workspace.
        If m_pEditor.EditState = esriEditState.esriStateEditing Then
            If MsgBox("Do you want to save edits?", MsgBoxStyle.YesNo, "Assign River/ReachID to XS Cutlines") = MsgBoxResult.Yes Then
                m_pEditor.StopEditing(True)
            Else
                m_pEditor.StopEditing(False)
            End If
        End If

        Dim ires As Integer
        ' Passing 0 runs in non-silent mode, so the wrapper reports success or failure in message
        ' boxes; Init is skipped because the fields were set above.
        ires = CalcBCRiverReachIDWp(0, m_pApp)

        Exit Sub
ErrorHandler:
        MsgBox(CStr(Err.Number) & ", " & Err.Description, MsgBoxStyle.OkOnly, m_toolTip)
    End Sub

    ''' <summary>
    ''' Always enabled; the preconditions are checked inside OnClick instead.
    ''' </summary>
    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            Enabled = True
        End Get
    End Property


    ''' <summary>
    ''' Refreshes the application, document, map and editor fields from a hook and loads the
    ''' configuration if needed; errors are shown in a message box and not raised to the caller.
    ''' </summary>
    Private Sub Init(ByVal hook As Object)
        'Procedure to initialize the class 

        On Error GoTo ch
        'Initialize the Application Object
        m_pApp = hook
        'Initialize the MxDocument and Map Objects

        m_pMXDoc = m_pApp.Document
        m_pMap = m_pMXDoc.FocusMap


        'Initialize the Editor object
        m_pEditor = ApConfigWork.Editor

        If Not GeoRasNetConfig.g_bXmlLoaded Then GeoRasNetConfig.initConfig("TelnoVik.xml", False, "Ap", 0, "")
        'Everything is fine so exit the Function 
        Exit Sub
ch:
        MsgBox(CStr(Err.Number) & ", " & Err.Description)
    End Sub

    ''' <summary>
    ''' Wrapper: describes the inputs, resolves them through the framework and runs the worker.
    ''' isilent 1 first calls Init with pApp and suppresses the result messages, while 0 shows them.
    ''' Returns the worker's code, 20001 when the layers could not be resolved, or Err.Number from
    ''' the error path.
    ''' </summary>
    Public Function CalcBCRiverReachIDWp(ByVal isilent As Integer, ByVal pApp As IApplication) As Integer
        Dim ApWrapperInfo As String
        Dim sDebugInfo As String
        Dim cApLayers As ApLayers
        Dim iResult As Integer

        On Error GoTo ChWp

        If isilent = 1 Then Init(pApp)

        If ApConfigWork.pApProgMgr Is Nothing Then
            MsgBox("ApFramework is not loaded, load the framework and try again!")
            Exit Function
        End If

        Dim sInputLayers As String

        ' These comma lists are parallel: position 1 describes the Bridges layer and position 2
        ' the Stream2d layer, in the layer list, index, optional, required, field index and prompt
        ' strings alike.
        sInputLayers = "Bridges,Stream2d"

        Dim sInputLayersIdx As String

        sInputLayersIdx = "1,1"

        Dim sInputLayersReq As String

        Dim sInputLayersOpt As String = "0,0"

        sInputLayersReq = "0,0"

        Dim sFldIdx As String

        sFldIdx = "3,3"

        Dim sInputTables As String

        sInputTables = ""

        Dim sOutputTables As String

        sOutputTables = ""

        Dim sInputThemePrompt As String

        sInputThemePrompt = "Bridges,River"

        Dim sOutputThemePrompt As String

        sOutputThemePrompt = "Bridges/Culverts,Stream Centerline"

        Dim sINputsFieldsPrompt As String

        sINputsFieldsPrompt = "Bridges,StreamCenterline"

        Dim sListInputThemes As ArrayList
        ' Packs the parallel lists into one ArrayList in the form MiscUtil.GetApLayersByWrapper
        ' expects.
        sListInputThemes = MiscUtil.Layers2ArrayList(sInputLayers, sInputLayersIdx, sInputLayersOpt, sInputLayersReq, sFldIdx, sInputTables, sOutputTables, sInputThemePrompt, sOutputThemePrompt, sINputsFieldsPrompt)

        Dim sOperationName As String

        sOperationName = "Assign RiverID and ReachID attributes to Bridges/Culverts"

        Dim sSection As String

        ' The section name is derived from the focus map, so settings are scoped to the map that
        ' is active when the command runs.
        sSection = ApConfigWork.pApProgMgr.GetElementName(ApConfigWork.pApProgMgr.pMxDoc.FocusMap)


        Dim sListParams As ArrayList
        sListParams = MiscUtil.Params2ArrayList(sOperationName, GeoRasNetConfig.g_sHelpFileName, m_sHelpTopic, 0, sSection, ApConfig.get_ConfigNodeName(""))

        Dim sCalcFieldRules As New Collection

        ' Each rule is a comma-separated record whose first value is the layer tag and whose
        ' second is the field tag. The worker later looks up the HydroID, RiverCode and ReachCode
        ' tags in exactly these layers. The two layers differ only in the third value of the code
        ' rows: 1 for Stream2d and 0 for Bridges.
        With sCalcFieldRules
            .Add("Stream2d, HydroID, 1, 1, 8, 0, 0, HydroID, HydroID, HydroID")
            .Add("Stream2d, RiverCode, 1, 4, 16, 0, 0, RiverCode, River, RiverCode")
            .Add("Stream2d, ReachCode, 1, 4, 16, 0, 0, ReachCode, Reach, ReachCode")
            .Add("Bridges, HydroID, 1, 1, 8, 0, 0, HydroID, HydroID, HydroID")
            .Add("Bridges, RiverCode, 0, 4, 16, 0, 0, RiverCode, River, RiverCode")
            .Add("Bridges, ReachCode, 0, 4, 16, 0, 0, ReachCode, Reach, ReachCode")
        End With

        Dim cLayers As dCollection

        ' Returns a keyed collection: key "0" holds the resolved ApLayers, and when that is
        ' Nothing, key "1" holds the error object read below.
        cLayers = MiscUtil.GetApLayersByWrapper(ApConfigWork.pApProgMgr, sListInputThemes, sListParams, sCalcFieldRules, Nothing, Nothing)

        ' The CheckErr path reports through ApErrorHandler and then falls through into ChWp, which
        ' sets the return value from Err.Number.
        If cLayers Is Nothing Then
            ApWrapperInfo = "Problem with input themes.  Operation cancelled!"
            GoTo CheckErr
        End If

        cApLayers = cLayers.GetValue(CStr(0))
        If cApLayers Is Nothing Then
            ApWrapperInfo = "Problem with input themes.  Operation cancelled!"
            iResult = 20001
            GeoRasNetConfig.g_oAppErr = cLayers.GetValue(CStr(1))
            If Not GeoRasNetConfig.g_oAppErr Is Nothing Then
                ' An error whose message is "20000" is passed over silently; any other error is
                ' shown together with the cancel text.
                If GeoRasNetConfig.g_oAppErr.Message <> CStr(20000) Then
                    sDebugInfo = GeoRasNetConfig.g_oAppErr.ToString()
                    MsgBox(sDebugInfo & " " & ApWrapperInfo, MsgBoxStyle.OkOnly, sOperationName)
                End If
            End If
        Else
            iResult = CalcBCRiverReachIDWk(ApConfigWork.pApProgMgr, cApLayers, sOperationName)
            ' Code 20000 marks a user cancel, so no message is shown; any other nonzero code shows
            ' the worker's text from m_err.
            If Not iResult = 20000 Then
                If isilent = 0 Then
                    If iResult = 0 Then
                        MsgBox("RiverID and ReachID attributes have been successfully assigned!", MsgBoxStyle.OkOnly, sOperationName)
                    Else
                        MsgBox(m_err, MsgBoxStyle.OkCancel, sOperationName)
                    End If
                End If
            End If
        End If
        ' On success this is 0, because the worker returns Err.Number when nothing failed.
        CalcBCRiverReachIDWp = iResult
        Exit Function
CheckErr:
        GeoRasNetConfig.ApErrorHandler(20001, "River/Reach Names", ApWrapperInfo)
' Reached both from CheckErr and from any runtime error; it returns Err.Number and shows either
' the description or the number and description.
ChWp:
        CalcBCRiverReachIDWp = Err.Number
        If Not GeoRasNetConfig.g_oAppErr Is Nothing Then
            If GeoRasNetConfig.g_oAppErr.Message <> CStr(20000) Then
                sDebugInfo = Err.Description
                MsgBox(sDebugInfo, MsgBoxStyle.OkOnly, sOperationName)
            End If
        Else
            MsgBox(CStr(Err.Number) & ", " & Err.Description, MsgBoxStyle.OkOnly, sOperationName)
        End If

    End Function

#Region "The Work Mode Toolkit"
    ''' <summary>
    ''' Worker: writes river and reach codes onto bridge features inside one edit session. Returns
    ''' Err.Number, or a failed check's code (20000 on a cancel); on failure the text for the caller
    ''' is left in m_err and all edits are discarded.
    ''' </summary>
    Public Function CalcBCRiverReachIDWk(ByVal pApProgMgr As ApProgworkMgr, ByVal cApLayers As ApLayers, ByVal sTitle As String) As Integer
        Dim pMouseCursor As IMouseCursor
        Dim sDebugInfo As String
        Dim apl As ApLayer
        Dim klay As Integer
        Dim statusBar As IStatusBar
        Dim progressBar As IStepProgressor
        Dim pFeatCur As IFeatureCursor, pFeatCur2 As IFeatureCursor
        Dim pAcesSelFilter As IFeatureSelection
        Dim pAcesSelSet As ISelectionSet
        Dim pAcesFeat As IFeature
        Dim ifeaturecount As Integer
        Dim i As Integer
        Dim pSpatFilter As ISpatialFilter
        Dim pRiverFound As IFeature
        Dim pAcesDS As IDataset, pWorkspace As IWorkspace
        Dim iOperationKey As Integer

        On Error GoTo ChWk
        ' Refreshes the application and editor fields from the framework, so the worker also works
        ' when called without a prior OnClick.
        Init(ApConfigWork.pApProgMgr.pApp)
        'set the wait mouse cursor
        If GeoRasNetConfig.g_iRunDebug = DebugFlag.DebugOff Then pMouseCursor = New MouseCursor

        If cApLayers Is Nothing Then
            iOperationKey = 20003
            sDebugInfo = "Problem with the input layers,Operation cancelled!"
            GoTo CheckErr
        End If

        If cApLayers.Count = 0 Then
            iOperationKey = 20003
            sDebugInfo = "Problem with input layers,Operation cancelled!"
            GoTo CheckErr
        End If
        ' At a debug level above 0, each resolved layer is dumped with its tag name in one message
        ' box before any work starts.
        If pApProgMgr.pUtils.ProgDebugLevel > 0 Then
            For Each apl In cApLayers.Values
                klay = klay + 1
                sDebugInfo = sDebugInfo & "Layer" & CStr(klay) & "=" & apl.TagName & vbCrLf
                sDebugInfo = sDebugInfo & apl.ToString("  ") & vbCrLf
            Next
            MsgBox(sDebugInfo, MsgBoxStyle.OkOnly, sTitle)
        End If

        Dim pRiverApLayer As ApLayer, pXsApLayer As ApLayer
        Dim pRiverFLayer As IFeatureLayer, pRiverFClass As IFeatureClass, pXsFLayer As IFeatureLayer, pXsFClass As IFeatureClass
        Dim pSrcApField As ApField, pRiverHidx As Integer, iret As Integer
        Dim sRvRcIdx As String, sRvRhIdx As String
        Dim pRcApField As ApField, pRhApField As ApField, pXsRcApField As ApField, pXsRhApField As ApField
        Dim pXsRcIdx1 As Integer, pXsRhIdx1 As Integer, pXsRcIdx2 As Integer, pXsRhIdx2 As Integer

        ' These tags must match the layer names passed to Layers2ArrayList in the wrapper.
        pRiverApLayer = cApLayers.GetApLayerByTagName("Stream2d")
        pXsApLayer = cApLayers.GetApLayerByTagName("Bridges")
        pRiverFLayer = pRiverApLayer.pLayer
        'if river layer is invalid
        If Not pRiverFLayer.Valid Then
            iOperationKey = 20003
            sDebugInfo = "River layer is invalid."
            GoTo CheckErr
        End If
        pRiverFClass = pRiverFLayer.FeatureClass
        'if river layer has no features
        If pRiverFClass.FeatureCount(Nothing) = 0 Then
            iOperationKey = 20003
            sDebugInfo = "No features found in river layer."
            GoTo CheckErr
        End If

        pXsFLayer = pXsApLayer.pLayer
        'if bridge layer is invalid
        If Not pXsFLayer.Valid Then
            iOperationKey = 20003
            sDebugInfo = "Bridge layer is invalid."
            GoTo CheckErr
        End If
        pXsFClass = pXsFLayer.FeatureClass
        'if bridge layer has no features
        If pXsFClass.FeatureCount(Nothing) = 0 Then
            iOperationKey = 20003
            sDebugInfo = "No features found in bridge layer."
            GoTo CheckErr
        End If

        pSrcApField = pRiverApLayer.Fields.GetApFieldByTagName("HydroID")
        pRiverHidx = pRiverFClass.FindField(pSrcApField.Name)
        ' CheckHydroID returning -99 is reported as invalid HydroIDs for the whole class; any
        ' other nonzero value is taken as the OID of a feature whose HydroID is null.
        iret = MiscUtil.CheckHydroID(pRiverFClass, pRiverHidx)
        If Not iret = 0 Then
            If iret = -99 Then
                iOperationKey = 20003
                sDebugInfo = "HydroID for river features are invalid."
            Else
                iOperationKey = 20003
                sDebugInfo = "HydroID for river feature OID " & iret & " is null."
            End If
            GoTo CheckErr
        End If

        pSrcApField = pXsApLayer.Fields.GetApFieldByTagName("HydroID")
        ' pRiverHidx is reused here to hold the bridge class's HydroID index.
        pRiverHidx = pXsFClass.FindField(pSrcApField.Name)
        iret = MiscUtil.CheckHydroID(pXsFClass, pRiverHidx)
        If Not iret = 0 Then
            If iret = -99 Then
                iOperationKey = 20003
                sDebugInfo = "HydroID for bridge/culvert features are invalid."
            Else
                iOperationKey = 20003
                sDebugInfo = "HydroID for bridge/culvert feature OID " & iret & " is null."
            End If
            GoTo CheckErr
        End If

        pRcApField = pRiverApLayer.Fields.GetApFieldByTagName("RiverCode")
        pRhApField = pRiverApLayer.Fields.GetApFieldByTagName("ReachCode")
        pXsRcApField = pXsApLayer.Fields.GetApFieldByTagName("RiverCode")
        pXsRhApField = pXsApLayer.Fields.GetApFieldByTagName("ReachCode")

        ' Indices ending in 1 are on the river class and those ending in 2 on the bridge class;
        ' the loop copies river value 1 into bridge value 2 for each code.
        pXsRcIdx1 = pRiverFClass.FindField(pRcApField.Name)
        pXsRhIdx1 = pRiverFClass.FindField(pRhApField.Name)

        pXsRcIdx2 = pXsFClass.FindField(pXsRcApField.Name)
        pXsRhIdx2 = pXsFClass.FindField(pXsRhApField.Name)

        'Get a handle to the StatusBar object's ProgressBar
        statusBar = m_pApp.StatusBar
        progressBar = statusBar.ProgressBar
        'Show the progressBar
        progressBar.Show()

        'Retrieve the selected bridge features from the Selection Set 
        pAcesSelFilter = pXsFLayer
        pAcesSelSet = pAcesSelFilter.SelectionSet
        ' A bridge selection limits the run to the selected features. For example, 5 selected
        ' bridges out of 200 give 5 iterations; with no selection, all features in the class are
        ' processed.
        If pAcesSelSet.Count > 0 Then
            pAcesSelSet.Search(Nothing, False, pFeatCur)
            ifeaturecount = pAcesSelSet.Count
        Else
            pFeatCur = pXsFClass.Search(Nothing, False)
            ifeaturecount = pXsFClass.FeatureCount(Nothing)
        End If

        ' Sets up the progress bar so that each bridge advances it by one step, up to the feature
        ' count found above.
        If ifeaturecount > 0 Then
            'Define the progress bar.
            progressBar.MaxRange = ifeaturecount
            progressBar.MinRange = 0
            progressBar.Message = "Calculating RiverCode and ReachCode... "
            progressBar.StepValue = 1
            progressBar.Position = 0
        End If

        If GeoRasNetConfig.g_iRunDebug = DebugFlag.DebugOff Then pMouseCursor.SetCursor(2)
        m_pApp.StatusBar.Message(0) = "Calculating RiverID and ReachID ..."
        'Define the edit workspace
        pAcesDS = pXsFClass
        ' The edit session is opened on the bridge class's workspace, so every Store below belongs
        ' to this session. The session is saved only at the normal end and is discarded on any
        ' error.
        pWorkspace = pAcesDS.Workspace
        'Start editing the workspace
        m_pEditor.StartEditing(pWorkspace)


        Dim mxApp As IMxApplication
        mxApp = m_pApp

        ' Make a ITrackCancel to allow user to interrupt the search
        Dim pTrackCancel As ITrackCancel = New CancelTracker

        'Loop through each bridge feature
        i = 0
        pAcesFeat = pFeatCur.NextFeature
        Do While Not pAcesFeat Is Nothing
            If Not pTrackCancel.Continue Then
                iOperationKey = 20000
                sDebugInfo = "Operation cancelled by the user!"
                GoTo CheckErr
            End If
            i = i + 1

            'Update the progress bar
            progressBar.Step()
            progressBar.Message = "Processing Bridges/Culverts " & CStr(i) & " ... Hit Esc to Cancel"

            'Search river features that intersect the current bridge feature
            pSpatFilter = New SpatialFilter
            With pSpatFilter
                .Geometry = pAcesFeat.Shape
                .GeometryField = "SHAPE"
                .SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects
            End With

            ' The count is taken separately because only the first river from the cursor is kept,
            ' and that cursor is released right away. Reusing ifeaturecount does not affect the
            ' progress bar, whose range is already set.
            ifeaturecount = pRiverFClass.FeatureCount(pSpatFilter)
            pFeatCur2 = pRiverFClass.Search(pSpatFilter, False)
            pRiverFound = pFeatCur2.NextFeature
            If Not pFeatCur2 Is Nothing Then
                MiscUtil.ReleaseComObject(pFeatCur2)
                pFeatCur2 = Nothing
            End If

            ' if there are more than one river features, report an error and stop operation
            If ifeaturecount > 1 Then
                sDebugInfo = "More than one intersecting river feature found!" & vbCrLf & "RiverID and ReachID assignment failed."
                iOperationKey = 20003
                GoTo CheckErr
            End If

            'update rivercode and reachcode in bridge layer
            If Not pRiverFound Is Nothing Then
                sRvRcIdx = CStr(pRiverFound.Value(pXsRcIdx1))
                sRvRhIdx = CStr(pRiverFound.Value(pXsRhIdx1))
                pAcesFeat.Value(pXsRcIdx2) = sRvRcIdx
                pAcesFeat.Value(pXsRhIdx2) = sRvRhIdx
                pAcesFeat.Store()
            End If

            'Get the next bridge feature
            pAcesFeat = pFeatCur.NextFeature
        Loop

        If Not pFeatCur Is Nothing Then
            MiscUtil.ReleaseComObject(pFeatCur)
            pFeatCur = Nothing
        End If
        If Not pFeatCur2 Is Nothing Then
            MiscUtil.ReleaseComObject(pFeatCur2)
            pFeatCur2 = Nothing
        End If

        'Stop editing and save the edits
        m_pEditor.StopEditing(True)

        ' Err.Number is 0 on this normal path, which the wrapper treats as success.
        CalcBCRiverReachIDWk = Err.Number
        progressBar.Hide()
        Exit Function
CheckErr:
        ' Records the check failure and then falls through into ChWk, so cleanup runs the same way
        ' for checks, cancels and runtime errors.
        GeoRasNetConfig.ApErrorHandler(iOperationKey, "CalcBCRiverReachWk", sDebugInfo)
ChWk:
        If Not pFeatCur Is Nothing Then
            MiscUtil.ReleaseComObject(pFeatCur)
            pFeatCur = Nothing
        End If
        If Not pFeatCur2 Is Nothing Then
            MiscUtil.ReleaseComObject(pFeatCur2)
            pFeatCur2 = Nothing
        End If
        ' Stopping without saving rolls back every Store made in this run.
        If m_pEditor.EditState = ESRI.ArcGIS.Editor.esriEditState.esriStateEditing Then
            m_pEditor.StopEditing(False)
        End If
        CalcBCRiverReachIDWk = Err.Number
        ' A check or a cancel returns its own code (20000 for a cancel, which callers keep silent).
        If iOperationKey <> 0 Then CalcBCRiverReachIDWk = iOperationKey
        If Not progressBar Is Nothing Then progressBar.Hide()
        ' When the framework error's message is "20000", m_err is left unchanged; otherwise it
        ' receives the text the wrapper shows.
        If Not GeoRasNetConfig.g_oAppErr Is Nothing Then
            If GeoRasNetConfig.g_oAppErr.Message <> CStr(20000) Then
                sDebugInfo = Err.Description
                m_err = sDebugInfo
            End If
        Else
            m_err = CStr(Err.Number) & ", " & Err.Description
        End If

    End Function
#End Region

End Class
