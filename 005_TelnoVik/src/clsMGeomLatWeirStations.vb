' Writes a station value into each lateral structure feature, measured along the stream centerline
' reach whose River and Reach codes match its own. OnCreate and OnClick load the configuration,
' require a saved document and close any open edit session, then call CalcLWStationsWp. That
' wrapper describes the two source layers and their field mappings, resolves them through the
' framework, and passes the resulting layers to CalcLWStationsWk. The worker checks both layers
' and their HydroIDs, opens its own edit session, projects each structure onto its reach and
' stores ToSta minus the distance along the reach in ProfileM. Failures pass through
' ApErrorHandler and m_err back to the wrapper, which shows them unless the error message is
' "20000".
Option Explicit On
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Output
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.esriSystem.esriStatusMode
Imports ESRI.ArcGIS.Display
Imports System.Windows.Forms
Imports ESRI.APWR
Imports ESRI.APWR.ApFramework
Imports ESRI.ArcGIS.Editor
Imports ESRI.APWR.GISXDE.Utils
''' <summary>
''' The ComClass attribute exposes the command to COM under the three GUID constants below, and the
''' registration functions add it to the ArcMap commands category.
''' </summary>
<ComClass(clsMGeomLatWeirStations.ClassId, clsMGeomLatWeirStations.InterfaceId, clsMGeomLatWeirStations.EventsId)> _
Public Class clsMGeomLatWeirStations
    Inherits BaseCommand

    ''' <summary>
    ''' These identifiers are what COM and ArcMap use to find the command, so changing them makes it
    ''' a different component that has to be registered again.
    ''' </summary>
    Public Const ClassId As String = "F96D90EB-B84B-4C41-AAF0-023720F9346A"
    Public Const InterfaceId As String = "B9AE8A1A-C0F2-460C-AB40-75C214A99C50"
    Public Const EventsId As String = "B41F52F1-2F9A-4D93-A678-41DA93AFC355"

#Region "Private Variables"
    ''' <summary>
    ''' Set in OnCreate and again in Init, and used by the worker for the status bar and progress
    ''' bar.
    ''' </summary>
    Private m_pApp As IApplication
    Private m_pMXDoc As IMxDocument
    Private m_pMap As IMap
    Private GeoRasNetConfig As GeoRasNetConfig
    ''' <summary>
    ''' Taken from ApConfigWork.Editor; the worker uses it to start and stop edit sessions, so it
    ''' has to be set by OnClick or Init before the worker runs.
    ''' </summary>
    Private m_pEditor As IEditor
    ''' <summary>
    ''' Help topic read from the configuration in OnClick and passed to the framework as part of the
    ''' layer dialog parameters.
    ''' </summary>
    Private m_sHelpTopic As String
    ''' <summary>
    ''' Message the worker leaves after an error, which the wrapper shows when it is not silent.
    ''' </summary>
    Private m_err As String
    Private m_lErr As Integer
    Private m_ApConfig As ApConfig
#End Region

#Region "Component Category Registration"
    ''' <summary>
    ''' Called by COM registration so that ArcMap lists the command under its commands category.
    ''' </summary>
    <ComRegisterFunction()> _
    Public Shared Sub Reg(ByVal regKey As String)

        'Register the class with the ArcMap commands component
        'category.
        MxCommands.Register(regKey)

    End Sub

    <ComUnregisterFunction()> _
    Public Shared Sub Unreg(ByVal regKey As String)

        'Unregister the class from the ArcMap commands component
        'category.
        MxCommands.Unregister(regKey)

    End Sub
#End Region

    ''' <summary>
    ''' Fills in the BaseCommand display text and help reference; any exception is shown in a
    ''' message box instead of being thrown, so construction still completes.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        Try
            '
            m_caption = "Stationing"                'localizable text
            m_category = "GeoRasNet" 'localizable text 
            m_message = "Stationing"   'localizable text
            m_toolTip = "Stationing" 'localizable text
            m_name = "Stationing"   'unique id, non-localizable (e.g. "MyCategory_ArcMapCommand")
            m_helpID = 39
            ' The help file name comes from the configuration object rather than being hard coded.
            m_helpFile = GeoRasNetConfig.g_sHelpFileName
        Catch ex As Exception
            MsgBox("ApCommand construction failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning")
        Finally
        End Try

    End Sub

    ''' <summary>
    ''' Only binds the application when hosted by ArcMap (IMxApplication); under any other hook
    ''' m_pApp stays Nothing.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try
            If TypeOf hook Is IMxApplication Then
                m_pApp = CType(hook, IApplication)
                m_pMXDoc = CType(m_pApp.Document, IMxDocument)
                Call GeoRasNetConfig.initConfig("TelnoVik.xml", False, "Ap", 0, "")
            End If

        Catch ex As Exception
            ApConfigBasic.ShowMsg("ApCommand creation failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning", False, -1)
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Reloads configuration, requires a saved document, closes any open edit session, then runs
    ''' the wrapper in non-silent mode.
    ''' </summary>
    Public Overrides Sub OnClick() '
        Try
            Call GeoRasNetConfig.initConfig("TelnoVik.xml", False, "Ap", 0, "")
            m_pMXDoc = CType(m_pApp.Document, IMxDocument)
            m_pMap = m_pMXDoc.FocusMap
            ' IsDocumentSaved shows the prompt itself; a false result ends the command before any
            ' data is read.
            If Not ApConfigWork.apProgMgr.pUtils.IsDocumentSaved(m_pApp, "Please save the ArcMap document before continuing.", m_toolTip, False) Then Exit Sub
            m_pMXDoc = CType(m_pApp.Document, IMxDocument)
            m_pMap = m_pMXDoc.FocusMap
            m_pEditor = ApConfigWork.Editor
            If GeoRasNetConfig.g_bXmlLoaded = False Then
                Call GeoRasNetConfig.initConfig("TelnoVik.xml", False, "Ap", 0, "")
            End If
            ' Without the program manager none of the layer or field lookups below can run.
            If ApConfigWork.pApProgMgr Is Nothing Then Exit Sub
            m_sHelpTopic = ApConfigWork.pApProgMgr.GetFunctionParam(ApConfig.ConfigNodeName(""), "LateralStructuresStationing", ApConfigWork.pApProgMgr.GetResString(ApConfigWork.ApKeyConstants.ApKeyNotFound), "", "")
            ' If the configuration has no help topic, the caption is used instead.
            m_sHelpTopic = IIf(m_sHelpTopic = "", m_caption, m_sHelpTopic)
            ' The worker starts its own edit session on the structures' workspace, so any session
            ' already open is closed first, saving or discarding edits as the user answers.
            If (m_pEditor.EditState = esriEditState.esriStateEditing) Then
                Dim dialogRes = MsgBox("Do you want to save edits?", MsgBoxStyle.YesNo, "Assign River/Reach names to XS Cutlines")
                If dialogRes = MsgBoxResult.Yes Then
                    m_pEditor.StopEditing(True)
                Else
                    m_pEditor.StopEditing(False)
                End If

            End If
            ' isilent 0 makes the wrapper show its success or error message; the returned code is
            ' not used here.
            Dim lErr = CalcLWStationsWp(0, m_pApp)
        Finally
        End Try
Exit Sub
    End Sub
    ''' <summary>
    ''' Prepares the inputs and runs the worker. When isilent is 1, Init binds the given application
    ''' first and all result messages are suppressed. The function returns Err.Number.
    ''' </summary>
    Public Function CalcLWStationsWp(ByVal isilent As Integer, ByVal pApp As ESRI.ArcGIS.Framework.IApplication) As Integer
    Dim iPos As Integer
    On Error GoTo L0
    If isilent = 1 Then
        Call Init(pApp)
    End If

    If ApConfigWork.pApProgMgr Is Nothing Then
        MsgBox("ApFramework is not loaded, load the framework and try again!")
        Exit Function
    End If
    Dim sMsg As String
    Dim sErr As String
    Dim dataColl As ApFramework.dCollection
    'SOURCE LAYERS SETUP
    'Set up source control values
    Dim sLayers As String = "LateralStructures,Stream2d"
    Dim sLayerIDs As String = "1,1"
    Dim sLayerY As String
    Dim sLayerX As String = "0,0"
    sLayerY = "0,0"
    Dim sLayerFrom As String = "3,3"
    Dim sLayerTo As String = ""
    Dim sLayerWhere As String = ""
    Dim sLayerArea As String = "LateralStructures,River"
    Dim sLayersTag As String = "Lateral Structures ,Stream Centerline"
    Dim sLayerAliases As String = "LateralStructures,StreamCenterline"

    ' Layers2ArrayList combines the parallel lists into the layer descriptions that the framework
    ' resolves against the map.
    Dim aLayers As ArrayList = MiscUtil.Layers2ArrayList(sLayers, sLayerIDs, sLayerX, sLayerY, sLayerFrom, sLayerTo, sLayerWhere, sLayerArea, sLayersTag, sLayerAliases)

    Dim pParamNames As ArrayList
    Dim sTitle As String = "Stationing for Lateral Structures"
    Dim sApp As String = ApConfigWork.pApProgMgr.GetElementName(ApConfigWork.pApProgMgr.pMxDoc.FocusMap)
    ' Packs the dialog title, help file, help topic, map name and configuration node that the
    ' framework needs to resolve the layers.
    pParamNames = MiscUtil.Params2ArrayList(sTitle, GeoRasNetConfig.g_sHelpFileName, m_sHelpTopic, 0, sApp, ApConfig.ConfigNodeName(""))
    'Set up collection of Joinfields - collection of renaming and reformatting
    Dim cRenamedFields As New Collection
    ' Each entry maps a field on a layer to a tag name. The worker later looks up ToSta,
    ' RiverCode, ReachCode and ProfileM by these tags, so the tag names must stay in step with it.
    With cRenamedFields
        'Layer,InFieldName[,InFieldID,InFieldFormat,InFieldTotLen,InFieldDec],OutFieldName,[OutFieldID,OutFieldFormat,OutFieldTotLen,OutFieldDec]
        'Layer,InFieldID,DefaultStringValue,InFieldName,InFieldID,InFieldFormat,InFieldTotLen, InFieldDec,OutFieldName,OutFieldID,OutFieldFormat,OutFieldTotLen,OutFieldDec
        '(TOSTR,16,0) hard to force string formatting with decimal field - so changed the ReachLen precision to One (.1)
        .Add("Stream2d, ToSta, 1, 2, 13, 4, 1, ToSta, ToSta, ToSta")
        .Add("Stream2d, RiverCode, 1, 4, 16, 0, 0, RiverCode, River, RiverCode")
        .Add("Stream2d, ReachCode, 1, 4, 16, 0, 0, ReachCode, Reach, ReachCode")
        .Add("LateralStructures, ProfileM, 0, 2, 13, 4, 0, ProfileM, Station, ProfileM")
        .Add("LateralStructures, RiverCode, 1, 4, 16, 0, 0, RiverCode, River, RiverCode")
        .Add("LateralStructures, ReachCode, 1, 4, 16, 0, 0, ReachCode, Reach, ReachCode")
    End With
    ' The returned collection holds the resolved ApLayers at index 0 and, when that is Nothing, an
    ' error object at index 1.
    dataColl = MiscUtil.GetApLayersByWrapper(ApConfigWork.pApProgMgr, aLayers, pParamNames, cRenamedFields, Nothing, Nothing)

    Dim pPanelLayers As ApFramework.ApLayers
    If dataColl Is Nothing Then
        sMsg = "Problem with input themes.  Operation cancelled!"
    Else
        pPanelLayers = dataColl.GetValue(0)
        If pPanelLayers Is Nothing Then
            sMsg = "Problem with input themes.  Operation cancelled!"
            GeoRasNetConfig.g_oAppErr = dataColl.GetValue(1)
            If Not (GeoRasNetConfig.g_oAppErr Is Nothing) Then
                ' An error whose message is "20000" is treated as a cancellation and produces no
                ' message box.
                If GeoRasNetConfig.g_oAppErr.Message <> CStr(20000) Then
                    sErr = GeoRasNetConfig.g_oAppErr.ToString()
                    MsgBox(sErr & " " & sMsg, , sTitle)
                End If
            End If
        Else
            ' The worker returns Err.Number, so 0 means no error was raised. A result of 20000
            ' shows nothing; any other nonzero result shows the text the worker left in m_err.
            iPos = CalcLWStationsWk(ApConfigWork.pApProgMgr, pPanelLayers, sTitle)
            If Not iPos = 20000 Then
                If isilent = 0 Then '0) Then
                    If iPos = 0 Then
                        MsgBox("Stations for Lateral Structures determined successfully!", , sTitle)
                    Else
                        MsgBox(m_err, , sTitle)
                    End If
                End If
            End If
        End If
        ' Return leaves here so that a completed run skips the handler block below.
        Return Err.Number
    End If
    ' Reached only when the layers could not be resolved. The error is reported, and control then
    ' falls into L0, which shows the current error.
    GeoRasNetConfig.ApErrorHandler(20001, "Stationing", sMsg)
L0:
    ' Error exit: returns the current error number and shows its description, unless the stored
    ' application error carries the message "20000".
    CalcLWStationsWp = Err.Number
    If Not (GeoRasNetConfig.g_oAppErr Is Nothing) Then
        If GeoRasNetConfig.g_oAppErr.Message <> CStr(20000) Then
            sErr = Err.Description
            MsgBox(sErr, , sTitle)
        End If
    Else
        MsgBox(Err.Number & ", " & Err.Description, , sTitle)
    End If
End Function
    ''' <summary>
    ''' For the selected lateral structures, or all of them when nothing is selected, finds the
    ''' matching reach, projects the structure's first vertex onto it and writes a station into
    ''' ProfileM. All writes happen in one edit session, which is saved on success and discarded on
    ''' any error.
    ''' </summary>
    Public Function CalcLWStationsWk(ByVal pApProgMgr As ApFramework.ApProgworkMgr, ByVal cApLayers As ApFramework.ApLayers, ByVal sTitle As String) As Integer
        Dim pMouseCursor As IMouseCursor
        Dim sMsg As String
        Dim sErr As String
        Dim pPanelLayer As ApFramework.ApLayer
        Dim sDebug As String
        Dim pFeatureCursor As IFeatureCursor, pFeatureCursor1 As IFeatureCursor
        Dim iFromIndex As Integer, iPos As Integer
        Dim pCount As Integer
        Dim pReachFeature As IFeature
        Dim pStatusBar As IStatusBar
        Dim pProgressBar As IStepProgressor
        Dim sRiverCode As String, sReachCode As String
        Dim iStruct_RCIdx As Integer, iStruct_RSIdx As Integer, iStruct_PMIdx As Integer, iReach_RCIdx As Integer
        Dim pApField2 As ApFramework.ApField, pApField3 As ApFramework.ApField, pApField4 As ApFramework.ApField, pApField_RC As ApFramework.ApField, pApField_RS As ApFramework.ApField, pApField_PM As ApFramework.ApField
        Dim pWorkspace As IWorkspace
        Dim pGeoDataset As IGeoDataset
        Dim pDataset As IDataset
        Dim pMxApp As IMxApplication
        Dim pTrackCancel As ITrackCancel
        Dim pStruct_Feat As IFeature, pReach_Lines As IPolyline, pStructPtOrig As IPoint, pStartPoint As IPoint
        Dim pReach_Curve As ICurve
        Dim pProxOp As IProximityOperator, pNearestPoint As IPoint
        Dim dblToCalibrateStation As Double, dblDistFromCalibStation As Double
        Dim fIsRightSide As Boolean
        Dim pSelectionSet As ISelectionSet
        Dim pFeatureSelection As IFeatureSelection
        Dim pStructCount As Integer
        On Error GoTo L1
        ' Rebinds the application and editor from the program manager, so the worker does not
        ' depend on how the caller was set up.
        Call Init(ApConfigWork.pApProgMgr.pApp)
        ' The wait cursor is only created when debugging is off, and it is only set under the same
        ' condition below.
        If GeoRasNetConfig.g_iRunDebug = DebugFlag.DebugOff Then
            pMouseCursor = New MouseCursor
        End If
        If cApLayers Is Nothing Then
            iPos = 20003
            sMsg = "Problem with the input layers,Operation cancelled!"
            GoTo L0
        Else
            If cApLayers.Count = 0 Then
                iPos = 20003
                sMsg = "Problem with input layers,Operation cancelled!"
                GoTo L0
            End If
        End If
        sDebug = ""
        ' At any debug level above zero, the tag name and details of every resolved layer are
        ' listed in one message box before processing starts.
        If pApProgMgr.pUtils.ProgDebugLevel > 0 Then
            For Each pPanelLayer In cApLayers.Values
                iPos = iPos + 1
                sDebug = sDebug & "Layer" & CStr(iPos) & "=" & pPanelLayer.TagName & vbCrLf
                sDebug = sDebug & pPanelLayer.ToString(vbTab) & vbCrLf
            Next
            MsgBox(sDebug, , sTitle)
        End If
        Dim pApLayer As ApFramework.ApLayer, pApLayer2 As ApFramework.ApLayer
        Dim iRetCode As Integer
        Dim pFeatureLayer As IFeatureLayer, pFeatureLayer2 As IFeatureLayer
        Dim pApField As ApFramework.ApField

        ' These tag names must match the layer names given in sLayers by the wrapper.
        pApLayer = cApLayers.GetApLayerByTagName("Stream2d")
        pApLayer2 = cApLayers.GetApLayerByTagName("LateralStructures")
        '*******************************************************************
        Dim pFeatureClass As IFeatureClass, pFeatureClass2 As IFeatureClass
        '*******************************************************************
        pFeatureLayer = pApLayer.pLayer
        If pFeatureLayer.Valid = False Then
            iPos = 20003
            sMsg = "River layer is invalid."
            GoTo L0
        End If
        pFeatureClass = pFeatureLayer.FeatureClass
        ' A nonzero count counts as True here, so only an empty class reaches the Else branch.
        If pFeatureClass.FeatureCount(Nothing) Then
        Else
            iPos = 20003
            sMsg = "No features found in river layer."
            GoTo L0
        End If

        pFeatureLayer2 = pApLayer2.pLayer
        If pFeatureLayer2.Valid = False Then
            iPos = 20003
            sMsg = "Lateral Structure layer is invalid."
            GoTo L0
        End If
        pFeatureClass2 = pFeatureLayer2.FeatureClass
        If pFeatureClass2.FeatureCount(Nothing) Then
        Else
            iPos = 20003
            sMsg = "No features found in lateral structure layer."
            GoTo L0
        End If

        pApField = pApLayer.Fields.GetApFieldByTagName("HydroID")
        iFromIndex = pFeatureClass.FindField(pApField.Name)
        ' Here CheckHydroID returns 0 when every HydroID is fine, -99 when they are invalid, and
        ' otherwise the OID of a feature whose HydroID is null.
        iRetCode = MiscUtil.CheckHydroID(pFeatureClass, iFromIndex)
        If iRetCode Then
            If (iRetCode = -99) Then
                iPos = 20003
                sMsg = "HydroID for river features are invalid."
                GoTo L0
            Else
                iPos = 20003
                sMsg = "HydroID for river feature OID " & CStr(iRetCode) & " is null."
                GoTo L0
            End If
        End If

        pApField = pApLayer2.Fields.GetApFieldByTagName("HydroID")
        iFromIndex = pFeatureClass2.FindField(pApField.Name)
        iRetCode = MiscUtil.CheckHydroID(pFeatureClass2, iFromIndex)
        If iRetCode Then
            If (iRetCode = -99) Then
                iPos = 20003
                sMsg = "HydroID for lateral structure features are invalid."
                GoTo L0
            Else
                iPos = 20003
                sMsg = "HydroID for lateral structure feature OID " & CStr(iRetCode) & " is null."
                GoTo L0
            End If
        End If

        'Get fields to work with
        'ReachLayer
        pApField_RC = pApLayer.Fields.GetApFieldByTagName("RiverCode")
        pApField_RS = pApLayer.Fields.GetApFieldByTagName("ReachCode")
        pApField2 = pApLayer.Fields.GetApFieldByTagName("ToSta")
        pApField3 = pApLayer2.Fields.GetApFieldByTagName("RiverCode")
        pApField4 = pApLayer2.Fields.GetApFieldByTagName("ReachCode")
        pApField_PM = pApLayer2.Fields.GetApFieldByTagName("ProfileM")
        ' iReach_RCIdx receives the index of the reach's ToSta field, which supplies the base
        ' value for each station.
        iReach_RCIdx = pFeatureClass.FindField(pApField2.Name)
        iStruct_RCIdx = pFeatureClass2.FindField(pApField3.Name)
        iStruct_RSIdx = pFeatureClass2.FindField(pApField4.Name)
        iStruct_PMIdx = pFeatureClass2.FindField(pApField_PM.Name)

        pStatusBar = m_pApp.StatusBar
        pProgressBar = pStatusBar.ProgressBar
        pProgressBar.Show()

        ' When the structures layer has a selection, only the selected features are processed and
        ' counted; otherwise every feature in the class is.
        pFeatureSelection = pFeatureLayer2
        pSelectionSet = pFeatureSelection.SelectionSet
        If pSelectionSet.Count > 0 Then
            pSelectionSet.Search(Nothing, False, pFeatureCursor1)
            pStructCount = pSelectionSet.Count
        Else
            pFeatureCursor1 = pFeatureClass2.Search(Nothing, False)
            pStructCount = pFeatureClass2.FeatureCount(Nothing)
        End If
        ' One progress step per structure, so the bar reaches MaxRange after the last one.
        If pStructCount > 0 Then
            With pProgressBar
                .MaxRange = pStructCount
                .MinRange = 0
                .Message = "Calculating stations for Lateral Structures... "
                .StepValue = 1
                .Position = 0
            End With
        End If

        If GeoRasNetConfig.g_iRunDebug = DebugFlag.DebugOff Then
            pMouseCursor.SetCursor(2)
        End If

        m_pApp.StatusBar.Message(0) = "Calculating stations for Lateral Structures..."

        ' The edit session is started on the lateral structure class's workspace. Structure Store calls below
        ' are made inside that session.
        pDataset = pFeatureClass2
        ' The edit session is opened on the structures' workspace because ProfileM is written to
        ' those features.
        pWorkspace = pDataset.Workspace
        pGeoDataset = pDataset
        'Start edits
        m_pEditor.StartEditing(pWorkspace)

        pMxApp = m_pApp
        ' CancelTracker watches for the Esc key; Continue returning False ends the loop through
        ' the error path, which discards the edits.
        pTrackCancel = New CancelTracker
        pCount = 0
        pStruct_Feat = pFeatureCursor1.NextFeature
        While Not pStruct_Feat Is Nothing
            ' A watch to cancel the operation by clicking ESC
            If Not pTrackCancel.Continue Then
                iPos = 20000
                sMsg = "Operation cancelled by the user!"
                GoTo L0
            End If

            pCount = pCount + 1
            pProgressBar.Step()
            pProgressBar.Message = ("Processing Lateral Structures  " & CStr(pCount) & " ... " & "Hit Esc to Cancel")

            ' A structure with no River or Reach code cannot be matched to a reach, so the whole
            ' run stops and names its OID.
            If MiscUtil.IsDataNull(pStruct_Feat, iStruct_RCIdx) Or MiscUtil.IsDataNull(pStruct_Feat, iStruct_RSIdx) Then
                iPos = 20000
                sMsg = vbCrLf & "ReachCode and RiverCode attributes are not populated " & _
                      vbCrLf & "for Lateral Structure OID = " & pStruct_Feat.OID
                GoTo L0
            End If
            sReachCode = pStruct_Feat.Value(iStruct_RSIdx)
            sRiverCode = pStruct_Feat.Value(iStruct_RCIdx)
            'Using filter here to save time especially with a large reach layer
            Dim pFilt As IQueryFilter
            pFilt = New QueryFilter
            ' Single quotes in the codes are doubled so they stay inside the SQL string literals;
            ' a reach code Mill's becomes 'Mill''s'.
            pFilt.WhereClause = pApField_RS.Name & " = '" & Replace(sReachCode, "'", "''") & "'" & _
                            " AND " & pApField_RC.Name & " = '" & Replace(sRiverCode, "'", "''") & "'"
            pFeatureCursor = pFeatureClass.Search(pFilt, False)
            ' Only the first matching reach is used; any other reach with the same codes is
            ' ignored.
            pReachFeature = pFeatureCursor.NextFeature

            ' The cursor is released as soon as that first row has been read, since no other row
            ' is needed.
            If Not pFeatureCursor Is Nothing Then
                MiscUtil.ReleaseComObject(pFeatureCursor)
                pFeatureCursor = Nothing
            End If
            ' The structure's start vertex (FromPoint) stands for its position along the stream.
            pReach_Curve = pStruct_Feat.Shape
            pStructPtOrig = pReach_Curve.FromPoint 'Get vertex 
            pReach_Lines = New Polyline
            pReach_Lines = pReachFeature.Shape
            pProxOp = pReach_Lines
            ' With no segment extension, a structure beyond either end of the reach is placed at
            ' the nearest end of the reach.
            pNearestPoint = pProxOp.ReturnNearestPoint(pStructPtOrig, esriSegmentExtension.esriNoExtension)
            pReach_Curve = pReach_Lines
            pStartPoint = New PointClass
            ' With asRatio False, dblToCalibrateStation receives the distance along the reach from
            ' its start to the nearest point, in the reach's units.
            pReach_Curve.QueryPointAndDistance(esriSegmentExtension.esriNoExtension, pNearestPoint, False, pStartPoint, dblToCalibrateStation, dblDistFromCalibStation, fIsRightSide)
            ' Station equals ToSta minus the distance along the reach. For example, with ToSta
            ' 1500 and the nearest point 320 along the reach, ProfileM becomes 1180.
            pStruct_Feat.Value(iStruct_PMIdx) = pReachFeature.Value(iReach_RCIdx) - dblToCalibrateStation
            pStruct_Feat.Store()
            pStruct_Feat = pFeatureCursor1.NextFeature
        End While

        If Not pFeatureCursor1 Is Nothing Then
            MiscUtil.ReleaseComObject(pFeatureCursor1)
            pFeatureCursor1 = Nothing
        End If
        If Not pFeatureCursor Is Nothing Then
            MiscUtil.ReleaseComObject(pFeatureCursor)
            pFeatureCursor = Nothing
        End If
        ' Stop editing and save edits
        m_pEditor.StopEditing(True)
        CalcLWStationsWk = Err.Number
        pProgressBar.Hide()
        Exit Function
        '''''''''''''
L0:
        ' Reports the validation or cancellation message under code 20001, then falls through into
        ' the same cleanup as raised errors.
        GeoRasNetConfig.ApErrorHandler(20001, "CalcLWStationWk", sMsg)
L1:
        '************************************
        If Not pFeatureCursor1 Is Nothing Then
            MiscUtil.ReleaseComObject(pFeatureCursor1)
            pFeatureCursor1 = Nothing
        End If
        If Not pFeatureCursor Is Nothing Then
            MiscUtil.ReleaseComObject(pFeatureCursor)
            pFeatureCursor = Nothing
        End If
        ' Discards the whole session on failure, so stations already stored in this run are not
        ' kept.
        If m_pEditor.EditState = esriEditState.esriStateEditing Then
            m_pEditor.StopEditing(False)
        End If
        CalcLWStationsWk = Err.Number
        If Not pProgressBar Is Nothing Then
            pProgressBar.Hide()
        End If

        '************************************
        If Not (GeoRasNetConfig.g_oAppErr Is Nothing) Then
            If GeoRasNetConfig.g_oAppErr.Message <> CStr(20000) Then
                sErr = Err.Description
                m_err = sErr
            End If
        Else
            m_err = Err.Number & ", " & Err.Description
        End If
    End Function

    ''' <summary>
    ''' Binds the application, document, map and editor, and loads the configuration if it is not
    ''' loaded yet. Any error is shown in a message box, and execution continues after it.
    ''' </summary>
    Private Sub Init(ByVal hook As Object)
        On Error GoTo L0
        m_pApp = hook
        m_pMXDoc = m_pApp.Document
        m_pMap = m_pMXDoc.FocusMap
        m_pEditor = ApConfigWork.Editor
        If GeoRasNetConfig.g_bXmlLoaded = False Then
            Call GeoRasNetConfig.initConfig("TelnoVik.xml", False, "Ap", 0, "")
        End If

        Exit Sub
L0:
        MsgBox(Err.Number & ", " & Err.Description)

    End Sub

    ''' <summary>
    ''' The command is always enabled; the checks happen when it is clicked.
    ''' </summary>
    Public Overrides ReadOnly Property Enabled() As Boolean
        Get

            Return True
        End Get
    End Property
End Class
