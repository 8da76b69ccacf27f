' Adds an ArcMap command that copies RiverCode and ReachCode from the nearest stream centerline
' onto each lateral structure feature. A click saves the document and closes any open edit
' session. It then calls the wrapper method, which collects the two layers and their field
' mappings through a layer-picking dialog. The wrapper passes the resolved layers to the worker
' method, which checks them and updates each structure inside its own edit session. The worker
' reports back through a numeric code and the shared m_err text: 0 is success, 20000 is a user
' cancel and 20003 is a failed check.
Option Strict Off
Option Explicit On

Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessor
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.APWR.ApFramework
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Analyst3D
Imports ESRI.ArcGIS.Analyst3DTools
Imports ESRI.ArcGIS.SpatialAnalystTools
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.DataManagementTools
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.CartoUI
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.APWR.GISXDE
Imports ESRI.APWR.GISXDE.Utils
Imports ESRI.APWR.GISExtension
Imports ESRI.APWR.ApUniqueIDMgr
Imports ESRI.APWR.ApUniqueIDMgrExt
Imports ESRI.APWR.GISXDE.Interfaces

<Microsoft.VisualBasic.ComClass(clsMGeomLatWeirRiverNames.ClassId, clsMGeomLatWeirRiverNames.InterfaceId, clsMGeomLatWeirRiverNames.EventsId)> _
Public Class clsMGeomLatWeirRiverNames
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand

#Region "COM Registration...."
    ''' <summary>
    ''' These three GUIDs are fixed COM identities used by the ComClass attribute; changing them
    ''' makes ArcMap treat the command as a new, unregistered class.
    ''' </summary>
    Public Const ClassId As String = "FB6C2B3F-86E7-46EA-A853-8ADC1A658617"
    Public Const InterfaceId As String = "4CEDF9EB-4E59-431B-ADFE-4A768343615D"
    Public Const EventsId As String = "43F6EEFC-FBE1-433C-9D1B-329CAC2A28ED"

    ''' <summary>
    ''' Adds the class to the ArcMap commands component category so it appears in the Customize
    ''' dialog.
    ''' </summary>
    <Runtime.InteropServices.ComRegisterFunction()> Public Shared Sub Reg(ByVal regKey As String)
        CATIDs.MxCommands.Register(regKey)
    End Sub

    <Runtime.InteropServices.ComUnregisterFunction()> Public Shared Sub Unreg(ByVal regKey As String)
        CATIDs.MxCommands.Unregister(regKey)
    End Sub
#End Region
#Region "Variables...."
    ''' <summary>
    ''' The application, document, map and editor references are refreshed by OnClick and Init
    ''' before each run, so stale values from OnCreate are not relied upon.
    ''' </summary>
    Private m_pApp As ESRI.ArcGIS.Framework.IApplication
    Private m_pMXDoc As IMxDocument
    Private m_pMap As IMap
    Private GeoRasNetConfig As TelnoVik.GeoRasNetConfig
    Private m_pEditor As ESRI.ArcGIS.Editor.IEditor
    Private m_sHelpTopic As String
    Private m_err As String
    Private m_lErr As Integer
    ''' <summary>
    ''' Holds the last failure text built by the worker's error path; the wrapper shows it when the
    ''' worker returns a nonzero code other than 20000.
    ''' </summary>
    Private m_ApConfig As ApConfig
#End Region

    ''' <summary>
    ''' Only sets the caption, category, tooltip and help fields the base command reads, so a
    ''' failure here just shows a warning and leaves the command without them.
    ''' </summary>
    Public Sub New()
        Try
            m_caption = "River/Reach Names"
            m_category = "GeoRasNet"
            m_message = "River/Reach Names"
            m_toolTip = "River/Reach Names"
            m_name = "River/Reach Names"
            m_helpID = 38
            m_helpFile = TelnoVik.GeoRasNetConfig.g_sHelpFileName
        Catch ex As Exception
            MsgBox("ApCommand construction failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning")
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Keeps the hook only when it is an ArcMap application; under any other host m_pApp stays
    ''' Nothing.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try
            If TypeOf (hook) Is IMxApplication Then
                m_pApp = CType(hook, ESRI.ArcGIS.Framework.IApplication)
                m_pMXDoc = m_pApp.Document
                TelnoVik.GeoRasNetConfig.initConfig("TelnoVik.xml", False)
            End If
        Catch ex As Exception
            ApConfigBasic.ShowMsg("ApCommand creation failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning")
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Runs the full flow interactively. The document must be saved, the framework must be loaded
    ''' and any edit session is closed before the wrapper is called with isilent 0.
    ''' </summary>
    Public Overrides Sub OnClick()
        Try
            TelnoVik.GeoRasNetConfig.initConfig("TelnoVik.xml", False)
            m_pMXDoc = m_pApp.Document
            m_pMap = m_pMXDoc.FocusMap
            'Make sure we save the document before doing anything.
            Dim bSaved As Boolean
            ' If the user declines to save, the command stops before any layers are touched.
            bSaved = ApConfigWork.apProgMgr.pUtils.IsDocumentSaved(m_pApp, "Please save the ArcMap document before continuing.", m_toolTip, False)
            If (Not (bSaved)) Then
                Return
            End If
            'Avoid the cashing of the frmwork settings
            m_pMXDoc = m_pApp.Document
            m_pMap = m_pMXDoc.FocusMap
            m_pEditor = ApConfigWork.Editor

            If (Not (TelnoVik.GeoRasNetConfig.g_bXmlLoaded)) Then
                TelnoVik.GeoRasNetConfig.initConfig("TelnoVik.xml", False)
            End If
            ' Without the program manager the wrapper dialog and help lookup cannot be built, so
            ' the click ends quietly here.
            If (ApConfigWork.pApProgMgr Is Nothing) Then
                Return
            End If

            ' Looks up a configured help topic for this function; an empty result falls back to
            ' the caption on the next line.
            m_sHelpTopic = ApConfigWork.pApProgMgr.GetFunctionParam(ApConfig.get_ConfigNodeName(), "LateralStructuresRiverReachNames", ApConfigWork.pApProgMgr.GetResString(ApConfigWork.ApKeyConstants.apKeyHelpTopic))
            m_sHelpTopic = IIf(m_sHelpTopic = "", m_caption, m_sHelpTopic)

            ' The worker opens its own edit session on the lateral structure workspace. Any
            ' session already open is committed or discarded here according to the user's choice,
            ' so the worker starts from a closed editor.
            If (m_pEditor.EditState = ESRI.ArcGIS.Editor.esriEditState.esriStateEditing) Then
                If (MsgBox("Do you want to save edits?", vbYesNo, "Assign River/ReachID to XS Cutlines") = MsgBoxResult.Yes) Then
                    m_pEditor.StopEditing(True)
                Else
                    m_pEditor.StopEditing(False)
                End If
            End If
            Dim lOper As Integer
            ' Passing 0 means Init is skipped (OnClick has already set the fields) and result
            ' messages are shown.
            lOper = CalcLWRiverReachIDWp(0, m_pApp)
        Finally

        End Try
    End Sub

    ''' <summary>
    ''' The command is never disabled; the checks inside OnClick and the wrapper decide whether it
    ''' can run.
    ''' </summary>
    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            'Sets whether or not the command button is disabled or not
            Return True
        End Get
    End Property

    '**************************************************************
    'Initialize variables
    '***************************************************************
    Private Sub Init(ByVal hook As Object)

        On Error GoTo L0
        ' Used when the worker or a silent wrapper call starts without OnClick. It rebinds the
        ' application, document, map and editor, and loads the XML configuration if it is not yet
        ' loaded.
        m_pApp = CType(hook, ESRI.ArcGIS.Framework.IApplication)
        m_pMXDoc = m_pApp.Document
        m_pMap = m_pMXDoc.FocusMap
        m_pEditor = ApConfigWork.Editor
        If (Not (TelnoVik.GeoRasNetConfig.g_bXmlLoaded)) Then
            TelnoVik.GeoRasNetConfig.initConfig("TelnoVik.xml", False)
        End If

        Exit Sub
L0:
        ' Any failure while binding is only reported, so the caller continues with whatever fields
        ' were already set.
        MsgBox(Err.Number & ", " & Err.Description)
    End Sub

    '*****************************************************************************************************************************************
    'Purpose:   Assign RiverCode and ReachCode to LW Cutlines by finding nearest River, uses a workspace wrapper.
    'In: isilent As Integer - 0 shows result messages, 1 initializes from pApp and runs silently
    'In: pApp As IApplication - the application
    'Note: HydroID for River must be pre-calculated to have unique values.
    '******************************************************************************************************************************************
    Public Function CalcLWRiverReachIDWp(ByVal isilent As Integer, ByVal pApp As ESRI.ArcGIS.Framework.IApplication) As Integer
        On Error GoTo L0

        ' Only the silent mode (1) rebinds the member fields from pApp; with 0 they are expected
        ' to be set by OnClick.
        If (isilent = 1) Then
            Init(pApp)
        End If
        If (ApConfigWork.pApProgMgr Is Nothing) Then
            MsgBox("ApFramework is not loaded, load the framework and try again!")
            Exit Function
        End If

        Dim sNextLine As String
        Dim coll As dCollection
        Dim cLayers As ApLayers

        '====================Prepare parameters for Wrapper

        Dim layersList As String = "LateralStructures,Stream2d"
        Dim fieldsList As String = "1,1"
        Dim fieldCategoryList As String
        Dim fieldHasDefaultList As String = "0,0"
        fieldCategoryList = "0,0"
        Dim fieldWeightsList As String = "3,3"
        Dim fieldDefaultValuesList As String = ""
        Dim forceLayersList As String = ""
        Dim layertagnames As String = "LateralStructures,River"
        Dim layeraliases As String = "Lateral Structures ,Stream Centerline"
        Dim fieldtagnames As String = "LateralStructures,StreamCenterline"

        'Params array list for WrapperSpec dialog
        Dim paramslist As ArrayList = MiscUtil.Layers2ArrayList(layersList, fieldsList, fieldHasDefaultList, fieldCategoryList, fieldWeightsList, fieldDefaultValuesList, forceLayersList, layertagnames, layeraliases, fieldtagnames)

        '****************************************************
        'Parameters array list for WrapperSpec dialgo caption
        Dim sTitle As String
        sTitle = "Assign River/Reach Names to Lateral Structures"
        'Get element name for the active data frame
        Dim sElementName As String
        sElementName = ApConfigWork.pApProgMgr.GetElementName(ApConfigWork.pApProgMgr.pMxDoc.FocusMap)
        Dim arLayerParams As ArrayList
        Dim lOption As String
        ' Option 0 is passed to Params2ArrayList along with the title, help file, help topic and
        ' focus map element name to configure the dialog.
        lOption = 0
        arLayerParams = MiscUtil.Params2ArrayList(sTitle, TelnoVik.GeoRasNetConfig.g_sHelpFileName, m_sHelpTopic, lOption, sElementName, ApConfig.get_ConfigNodeName())

        '****************************************************
        'Get layers using wrapper
        '(need to define stream2d, River, RiverCode and ReachCode fields)
        Dim aFields As Collection
        aFields = New Collection 'dynamic field requirements.

        'Consolidate arrayFields
        With aFields
            .Add("Stream2d, RiverCode, 1, 4, 16, 0, 0, RiverCode, River, RiverCode")
            .Add("Stream2d, ReachCode, 1, 4, 16, 0, 0, ReachCode, Reach, ReachCode")
            .Add("LateralStructures, RiverCode, 0, 4, 16, 0, 0, RiverCode, River, RiverCode")
            .Add("LateralStructures, ReachCode, 0, 4, 16, 0, 0, ReachCode, Reach, ReachCode")

        End With

        ' The returned collection holds the resolved ApLayers at index 0 and an error object at
        ' index 1. Nothing means the dialog produced no usable result at all.
        coll = MiscUtil.GetApLayersByWrapper(ApConfigWork.pApProgMgr, paramslist, arLayerParams, aFields)
        If (coll Is Nothing) Then
            sNextLine = "Problem with input themes.  Operation cancelled!"
        Else
            cLayers = coll.GetValue(0)
            If (cLayers Is Nothing) Then
                sNextLine = "Problem with input themes.  Operation cancelled!"
                ' The error object is kept in the shared configuration, so the L0 block and the
                ' worker's error path can tell a cancel (message "20000") from a real failure.
                TelnoVik.GeoRasNetConfig.g_oAppErr = coll.GetValue(1)
                If (Not (TelnoVik.GeoRasNetConfig.g_oAppErr Is Nothing)) Then
                    If (TelnoVik.GeoRasNetConfig.g_oAppErr.Message <> CStr(20000)) Then
                        Dim er As String
                        er = TelnoVik.GeoRasNetConfig.g_oAppErr.ToString()
                        MsgBox(er & " " & sNextLine, vbOKOnly, sTitle)
                    End If
                End If
            Else
                '*********************************************************************
                Dim iOper As Integer
                ' The worker returns 0 on success, 20000 on cancel and an error or check code
                ' otherwise. A cancel gets no message, and other outcomes are shown only when not
                ' silent.
                iOper = CalcLWRiverReachIDWk(ApConfigWork.pApProgMgr, cLayers, sTitle)
                If (iOper <> 20000) Then 'Not cancelled by the user.
                    If (isilent = 0) Then
                        If (iOper = 0) Then
                            MsgBox("RiverID and ReachID attributes successfully assigned!", vbOKOnly, sTitle)
                        Else
                            MsgBox(m_err, vbOKOnly, sTitle)
                        End If
                    End If
                End If
            End If
            ' Once the wrapper returned a collection, the method ends here with the current error
            ' number (0 if nothing was trapped), whether or not the layers resolved.
            Return Err.Number
        End If
        ' Reached only when the wrapper returned Nothing. The handler receives 20001 with the
        ' cancel text, and execution then continues into the L0 block.
        TelnoVik.GeoRasNetConfig.ApErrorHandler(20001, "River/Reach Names", sNextLine)
L0:
        ' Any trapped error or the fall-through from the previous line ends up here. The message
        ' uses only the description when a non-cancel error object exists, and the number and
        ' description when none exists.
        CalcLWRiverReachIDWp = Err.Number
        If (Not (TelnoVik.GeoRasNetConfig.g_oAppErr Is Nothing)) Then
            If (TelnoVik.GeoRasNetConfig.g_oAppErr.Message <> CStr(20000)) Then

                Dim er As String
                er = Err.Description
                MsgBox(er, vbOKOnly, sTitle)
            End If
        Else
            MsgBox(Err.Number & ", " & Err.Description, vbOKOnly, sTitle)
        End If
        Exit Function


    End Function

    '*****************************************************************************************************************************************
    'Purpose:   Assign RiverCode and ReachCode to LW Cutlines by finding nearest River(s), works with app layers collection.
    '  In: pApProgMgr As ApProgworkMgr - the program workspace object
    'In: cApLayers As ApLayers - layers collection
    'In: sTitle As String - the title/name of the method
    'NOTE: HyroID for River must be pre-calculated to have unique values
    '******************************************************************************************************************************************
    Public Function CalcLWRiverReachIDWk(ByVal pApProgMgr As ApProgworkMgr, ByVal cApLayers As ApLayers, ByVal sTitle As String) As Integer

        ' Any runtime error jumps to L1, which closes the cursor, discards the edit session and
        ' records m_err. A check that fails jumps first to CalcLWRiverReachError so its code is
        ' reported.
        On Error GoTo L1
        ' Rebinding through the program manager lets the worker run when called directly, without
        ' OnClick having set m_pApp and m_pEditor.
        Init(ApConfigWork.pApProgMgr.pApp)
        Dim pMouseCursor As ESRI.ArcGIS.Framework.IMouseCursor

        ' The wait cursor object is created only when debugging is off, and it is used under the
        ' same condition later.
        If (TelnoVik.GeoRasNetConfig.g_iRunDebug = DebugFlag.DebugOff) Then
            pMouseCursor = New ESRI.ArcGIS.Framework.MouseCursor
        End If

        Dim sErrorDescription As String
        Dim lErrorNum As Integer

        '**************************************************
        'Layers supplied?
        If cApLayers Is Nothing Then
            lErrorNum = 20003
            sErrorDescription = "Problem with the input layers,Operation cancelled!"
            GoTo CalcLWRiverReachError
        End If
        '***************************************************
        'Layers supplied?
        If cApLayers.Count = 0 Then
            lErrorNum = 20003
            sErrorDescription = "Problem with input layers,Operation cancelled!"
            GoTo CalcLWRiverReachError
        End If
        ' The tag names match the layersList entries passed to the wrapper, so the wrapper must
        ' have resolved both tags for these lookups to return layers.
        Dim pStream2dApLayer As ApLayer = cApLayers.GetApLayerByTagName("Stream2d")
        Dim pLWApLayer As ApLayer = cApLayers.GetApLayerByTagName("LateralStructures")
        'NOTE: One cannot get into this routine
        ' if Rivers and/or lateral weir cutlines do not exist
        Dim pRiverFeatureLayer As IFeatureLayer = pStream2dApLayer.pLayer
        If pRiverFeatureLayer.Valid = False Then
            lErrorNum = 20003
            sErrorDescription = "River layer is invalid."
            GoTo CalcLWRiverReachError
        End If
        Dim pRiverFeatureClass As IFeatureClass = pRiverFeatureLayer.FeatureClass
        If (pRiverFeatureClass.FeatureCount(Nothing) = 0) Then
            lErrorNum = 20003
            sErrorDescription = "No features found in river layer."
            GoTo CalcLWRiverReachError
        End If
        'Lateral Weir Layer
        Dim pLWFeatureLayer As IFeatureLayer = pLWApLayer.pLayer
        If pLWFeatureLayer.Valid = False Then
            lErrorNum = 20003
            sErrorDescription = "Lateral Structure layer is invalid."
            GoTo CalcLWRiverReachError
        End If
        Dim pLWFeatureClass As IFeatureClass = pLWFeatureLayer.FeatureClass
        If (pLWFeatureClass.FeatureCount(Nothing) = 0) Then
            lErrorNum = 20003
            sErrorDescription = "No features found in lateral structure layer."
            GoTo CalcLWRiverReachError
        End If

        '***************************************************
        'Layer's schema reconciliation
        'Make sure that all attributes are defined
        'Make sure that HydroID attribute is defined
        Dim pApFld As ApField
        Dim lFldIdx As Integer
        Dim lFCode As Integer
        ' CheckHydroID returns 0 when every HydroID is set, -99 when the field is unusable, and
        ' otherwise the OID of a feature with a null HydroID. For example, a return of 57 yields
        ' "HydroID for river feature OID 57 is null."
        pApFld = pStream2dApLayer.Fields.GetApFieldByTagName("HydroID")
        lFldIdx = pRiverFeatureClass.FindField(pApFld.Name)
        lFCode = MiscUtil.CheckHydroID(pRiverFeatureClass, lFldIdx)
        If (lFCode <> 0) Then
            If (lFCode = -99) Then
                lErrorNum = 20003
                sErrorDescription = "HydroID for river features are invalid."
            Else
                lErrorNum = 20003
                sErrorDescription = "HydroID for river feature OID " & lFCode & " is null."
            End If
            GoTo CalcLWRiverReachError
        End If
        ' The same HydroID check is run on the lateral structures, with the same three outcomes.
        pApFld = pLWApLayer.Fields.GetApFieldByTagName("HydroID")
        lFldIdx = pLWFeatureClass.FindField(pApFld.Name)
        lFCode = MiscUtil.CheckHydroID(pLWFeatureClass, lFldIdx)
        If (lFCode <> 0) Then
            If (lFCode = -99) Then
                lErrorNum = 20003
                sErrorDescription = "HydroID for lateral structure features are invalid."
            Else
                lErrorNum = 20003
                sErrorDescription = "HydroID for lateral structure feature OID " & lFCode & " is null."
            End If
            GoTo CalcLWRiverReachError
        End If

        'Determine relevant field names in lateral weir layer and river layer
        'River Code and river
        ' ReachCode and reach
        Dim pStream2dRiverCodeApFld, pStream2dReachCodeApFld, pLWRiverCodeApFld, pLWReachCodeApFld As ApField
        pStream2dRiverCodeApFld = pStream2dApLayer.Fields.GetApFieldByTagName("RiverCode")
        pStream2dReachCodeApFld = pStream2dApLayer.Fields.GetApFieldByTagName("ReachCode")
        pLWRiverCodeApFld = pLWApLayer.Fields.GetApFieldByTagName("RiverCode")
        pLWReachCodeApFld = pLWApLayer.Fields.GetApFieldByTagName("ReachCode")


        Dim lStream2dRiverCodeFldIdx, lStream2dReachCodeFldIdx, lLWRiverCodeFldIdx, lLWReachCodeFldIdx As Integer
        ' FindField resolves the mapped field names to column indexes once, before the loop. The
        ' loop reads and writes values through these indexes.
        lStream2dRiverCodeFldIdx = (pRiverFeatureClass.FindField(pStream2dRiverCodeApFld.Name))
        lStream2dReachCodeFldIdx = (pRiverFeatureClass.FindField(pStream2dReachCodeApFld.Name))
        lLWRiverCodeFldIdx = (pLWFeatureClass.FindField(pLWRiverCodeApFld.Name))
        lLWReachCodeFldIdx = (pLWFeatureClass.FindField(pLWReachCodeApFld.Name))

        Dim sReplaceRiverCode, sReplaceReachCode As String
        Dim pRiverFeature, pLWFeature As IFeature
        Dim lIdxRiver As Integer
        Dim pIndexQueryRiver As IIndexQuery2
        Dim pFeatureIndexRiver As IFeatureIndex2
        Dim dRiverPairedDist As Double
        Dim pCancelTracker As ITrackCancel
        Dim pStatusBar As ESRI.ArcGIS.esriSystem.IStatusBar
        Dim pStepProgressor As IStepProgressor
        Dim pMxApp As IMxApplication
        pStatusBar = m_pApp.StatusBar
        pStepProgressor = pStatusBar.ProgressBar
        pStepProgressor.Show()
        Dim pFeatureSelection As IFeatureSelection
        Dim pSelected As ISelectionSet
        ' A selection on the lateral structure layer limits the run to those features. With no
        ' selection, every feature in the class is processed.
        pFeatureSelection = pLWFeatureLayer
        pSelected = pFeatureSelection.SelectionSet

        Dim pLWFeatureCursor As IFeatureCursor
        Dim lSelectedCount As Integer
        If (pSelected.Count > 0) Then
            pSelected.Search(Nothing, False, pLWFeatureCursor)
            lSelectedCount = pSelected.Count
        Else
            pLWFeatureCursor = pLWFeatureClass.Search(Nothing, False)
            lSelectedCount = pLWFeatureClass.FeatureCount(Nothing)
        End If
        Dim pWS As IWorkspace
        Dim pFLGeoDataset As IGeoDataset
        Dim pDataset As IDataset
        ' The progress bar range follows the processed count. For example, 3 selected structures
        ' give MaxRange 3 and StepValue 1, so each loop pass moves one step until the bar is full.
        If (lSelectedCount > 0) Then
            pStepProgressor.MaxRange = lSelectedCount
            pStepProgressor.MinRange = 0
            pStepProgressor.Message = "Calculating RiverCode and ReachCode... "
            pStepProgressor.StepValue = 1
            pStepProgressor.Position = 0
        End If
        If (TelnoVik.GeoRasNetConfig.g_iRunDebug = DebugFlag.DebugOff) Then
            pMouseCursor.SetCursor(2)
        End If
        m_pApp.StatusBar.Message(0) = "Calculating RiverCode and ReachCode..."
        pDataset = pRiverFeatureClass
        ' Only the lateral structure workspace is put into the edit session, because only lateral
        ' structure features are stored. The river class is read only.
        pWS = CType(pLWFeatureClass, IDataset).Workspace
        pFLGeoDataset = pDataset
        ' The edit session is opened on the lateral structure class's workspace. Every Store on a
        ' lateral structure below happens inside this session.
        m_pEditor.StartEditing(pWS)
        pMxApp = m_pApp
        ' The cancel tracker is checked at the top of each pass and is also handed to the index
        ' build. Pressing Esc ends the run with code 20000.
        pCancelTracker = New ESRI.ArcGIS.Display.CancelTracker
        Dim lIndCnter As Integer
        lIndCnter = 0
        pLWFeature = pLWFeatureCursor.NextFeature

        ' Each pass handles one lateral structure: it checks for cancel, advances progress, finds
        ' the nearest river, checks the river codes are not null, copies them as strings and
        ' stores the feature.
        While Not pLWFeature Is Nothing
            If (pCancelTracker.Continue() = False) Then
                lErrorNum = 20000
                sErrorDescription = "Operation cancelled by the user!"
                ' A cancel leaves through the error path, which stops editing without saving.
                ' Structures already stored in this run are therefore discarded too.
                GoTo CalcLWRiverReachError
            End If

            lIndCnter = lIndCnter + 1
            pStepProgressor.Step()
            pStepProgressor.Message = "Processing Lateral Structures  " & lIndCnter & " ... Hit Esc to Cancel"
            'Find the nearest stream
            pFeatureIndexRiver = New FeatureIndex
            pIndexQueryRiver = CType(pFeatureIndexRiver, IIndexQuery2)
            pFeatureIndexRiver.FeatureClass = pRiverFeatureClass
            pFeatureIndexRiver.OutputSpatialReference(pLWFeatureClass.ShapeFieldName) = pFLGeoDataset.SpatialReference
            pFeatureIndexRiver.Index(pCancelTracker, pFLGeoDataset.Extent)
            ' NearestFeature returns the river feature ID in lIdxRiver, or -1 when none is found.
            ' The ID is then used with GetFeature to load that river.
            pIndexQueryRiver.NearestFeature(pLWFeature.Shape, lIdxRiver, dRiverPairedDist)
            If (lIdxRiver > -1) Then
                pRiverFeature = pRiverFeatureClass.GetFeature(lIdxRiver)
            Else
                sErrorDescription = "No nearby river feature found!" & vbCrLf & "RiverID and ReachID assignment failed."
                lErrorNum = 20003
                GoTo CalcLWRiverReachError
            End If
            'Make sure that Field used for ReachCode is not Null
            If (MiscUtil.IsDataNull(pRiverFeature, lStream2dRiverCodeFldIdx) Or MiscUtil.IsDataNull(pRiverFeature, lStream2dReachCodeFldIdx)) Then
                lErrorNum = 20003
                sErrorDescription = vbCrLf & "ReachCode and RiverCode attributes are not populated " & vbCrLf & _
                "for River feature OID = " & pRiverFeature.OID
                GoTo CalcLWRiverReachError
            End If

            ' The values are converted with CStr, so the target fields receive text whatever the
            ' source field type.
            sReplaceRiverCode = CStr(pRiverFeature.Value(lStream2dRiverCodeFldIdx))
            sReplaceReachCode = CStr(pRiverFeature.Value(lStream2dReachCodeFldIdx))


            '*********************************************************************
            'Update the lateral weir line
            pLWFeature.Value(lLWRiverCodeFldIdx) = sReplaceRiverCode
            pLWFeature.Value(lLWReachCodeFldIdx) = sReplaceReachCode
            ' Store writes the change within the open edit session. Nothing is committed until
            ' StopEditing(True) after the loop.
            pLWFeature.Store()
            pLWFeature = pLWFeatureCursor.NextFeature
        End While

        ' The cursor is released explicitly so its COM reference does not hold the workspace after
        ' the run.
        If Not pLWFeatureCursor Is Nothing Then
            MiscUtil.ReleaseComObject(pLWFeatureCursor)
            pLWFeatureCursor = Nothing
        End If
        'Save edits
        m_pEditor.StopEditing(True)
        ' On this path no error was trapped, so the returned Err.Number is 0, which the wrapper
        ' reports as success.
        CalcLWRiverReachIDWk = Err.Number
        pStepProgressor.Hide()
        Exit Function

' Checks and cancels arrive here with lErrorNum and sErrorDescription set. They are passed to the
' shared error handler and then continue into L1.
CalcLWRiverReachError:
        TelnoVik.GeoRasNetConfig.ApErrorHandler(lErrorNum, "CalcLWRiverReachWk", sErrorDescription)
L1:
        If Not pLWFeatureCursor Is Nothing Then
            MiscUtil.ReleaseComObject(pLWFeatureCursor)
            pLWFeatureCursor = Nothing
        End If
        ' Any session still open is stopped without saving, so a failed or cancelled run leaves
        ' the lateral structures unchanged.
        If (m_pEditor.EditState = ESRI.ArcGIS.Editor.esriEditState.esriStateEditing) Then
            m_pEditor.StopEditing(False)
        End If
        CalcLWRiverReachIDWk = Err.Number
        ' A check or a cancel returns its own code (20000 for a cancel, which callers keep silent).
        If lErrorNum <> 0 Then CalcLWRiverReachIDWk = lErrorNum
        If Not pStepProgressor Is Nothing Then
            pStepProgressor.Hide()
        End If

        ' m_err keeps only the description when a non-cancel error object exists, and the number
        ' and description when none exists. The wrapper later shows this text.
        If (Not (TelnoVik.GeoRasNetConfig.g_oAppErr Is Nothing)) Then
            If (TelnoVik.GeoRasNetConfig.g_oAppErr.Message <> CStr(20000)) Then
                Dim er As String
                er = Err.Description
                m_err = er
            End If
        Else
            m_err = Err.Number & ", " & Err.Description
        End If
        Exit Function
    End Function
End Class
