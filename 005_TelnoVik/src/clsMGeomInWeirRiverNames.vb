' Adds an ArcMap command that copies RiverCode and ReachCode from river features in the Stream2d
' layer onto the inline structures that intersect them. OnClick checks that the document is saved,
' asks whether to save or discard any open edits, and then calls CalcIWRiverReachIDWp. That method
' asks ApFramework to resolve the two layers and their fields, then passes them to
' CalcIWRiverReachIDWk. CalcIWRiverReachIDWk checks the layers and HydroIDs, then writes the codes
' one structure at a time inside a single edit session. That session is saved only if every
' structure succeeds. CalcIWRiverReachIDWk reports failure through its return value and the shared
' m_err text, which CalcIWRiverReachIDWp then shows.
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Display
Imports ESRI.APWR.ApFramework
Imports System.IO
Imports System.Math
Imports System.Runtime.InteropServices

''' <summary>
''' The ComClass attribute takes its IDs from the constants below.
''' </summary>
<ComClass(clsMGeomInWeirRiverNames.ClassId, clsMGeomInWeirRiverNames.InterfaceId, clsMGeomInWeirRiverNames.EventsId)> _
Public Class clsMGeomInWeirRiverNames
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand

#Region "COM GUIDs"
    Public Const ClassId As String = "C5537E91-5ADC-4412-B20D-303FD7043D89"
    Public Const InterfaceId As String = "DA8586AD-FB7D-404F-8159-A86EA04290C3"
    Public Const EventsId As String = "4A931DB2-257F-4006-9869-C25BA8339C49"
#End Region

#Region "COM Registration Function(s)"
    ''' <summary>
    ''' Called on COM registration so that ArcMap lists the class in its command category; Unreg
    ''' below removes it again.
    ''' </summary>
    <ComRegisterFunction()> _
    Public Shared Sub Reg(ByVal regKey As [String])
        'Required for ArcGIS Component Category Registrar support
        ESRI.ArcGIS.ADF.CATIDs.MxCommands.Register(regKey)
    End Sub

    <ComUnregisterFunction()> _
    Public Shared Sub Unreg(ByVal regKey As [String])
        'Required for ArcGIS Component Category Registrar support
        ESRI.ArcGIS.ADF.CATIDs.MxCommands.Unregister(regKey)
    End Sub

#End Region

#Region "Methods Inherited from the ImxCommand Interface"
    ''' <summary>
    ''' The application, document, map and editor references are filled by OnCreate, OnClick or
    ''' Init, and are read by CalcIWRiverReachIDWk.
    ''' </summary>
    Private m_pApp As IApplication
    Private m_pMXDoc As IMxDocument
    Private m_pMap As IMap
    Private GeoRasNetConfig As GeoRasNetConfig

    'editor
    Private m_pEditor As IEditor
    ''' <summary>
    ''' Help topic passed to the framework dialog; it falls back to the caption when the
    ''' configuration returns an empty string.
    ''' </summary>
    Private m_sHelpTopic As String

    ''' <summary>
    ''' Error text written by CalcIWRiverReachIDWk's cleanup block and shown by CalcIWRiverReachIDWp
    ''' when the worker returns a nonzero value.
    ''' </summary>
    Private m_err As String
    Private m_lErr As Integer

    Private m_ApConfig As ApConfig

    ''' <summary>
    ''' Sets the BaseCommand display properties; any exception is shown in a message box instead of
    ''' stopping construction.
    ''' </summary>
    Public Sub New()
        Try
            m_caption = "River/Reach Names"
            m_category = "GeoRasNet"

            m_message = "River/Reach Names"
            m_toolTip = "River/Reach Names"
            m_name = "River/Reach Names"        'unique id, non-localizable (e.g. "MyCategory_ArcMapCommand")
            m_helpID = 34
            m_helpFile = GeoRasNetConfig.g_sHelpFileName
        Catch ex As System.Exception
            MsgBox("ApCommand construction failure: " + ex.Message, MsgBoxStyle.Exclamation, "Warning")
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Keeps the hook only when it is an ArcMap application; for any other hook m_pApp stays
    ''' Nothing.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try
            If TypeOf hook Is IMxApplication Then
                m_pApp = hook
                m_pMXDoc = m_pApp.Document
                'initialize configurations         
                GeoRasNetConfig.initConfig("GARNEMEX-GeoRAS.xml", False, "Ap", 0, "")
            End If
        Catch ex As System.Exception
            ApConfigBasic.ShowMsg("ApCommand creation failure: " + ex.Message, MsgBoxStyle.Exclamation, "Warning", False, -1)
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Reloads the configuration on each click, refreshes the document and focus map, and then runs
    ''' the assignment in non-silent mode.
    ''' </summary>
    Public Overrides Sub OnClick()
        Try
            GeoRasNetConfig.initConfig("GARNEMEX-GeoRAS.xml", False, "Ap", 0, "")
            'get mxdoc
            m_pMXDoc = m_pApp.Document
            m_pMap = m_pMXDoc.FocusMap

            Dim bReturn As Boolean
            ' A False result means the document is unsaved; the command stops there without
            ' running anything.
            bReturn = ApConfigWork.apProgMgr.pUtils.IsDocumentSaved(m_pApp, "Please save the ArcMap document before continuing.", m_toolTip, False)
            If Not bReturn Then
                Exit Sub
            End If

            'get mxdoc
            m_pMXDoc = m_pApp.Document
            m_pMap = m_pMXDoc.FocusMap

            m_pEditor = ApConfigWork.Editor

            If Not GeoRasNetConfig.g_bXmlLoaded Then
                GeoRasNetConfig.initConfig("GARNEMEX-GeoRAS.xml", False, "Ap", 0, "")
            End If

            If ApConfigWork.pApProgMgr Is Nothing Then
                Exit Sub
            Else
                'online help topic
                m_sHelpTopic = ApConfigWork.pApProgMgr.GetFunctionParam(ApConfig.ConfigNodeName(""), _
                    "InlineStructuresRiverReachNames", ApConfigWork.pApProgMgr.GetResString(ApConfigWork.ApKeyConstants.apkCmds), _
                    "", "")
                ' For example, an empty topic becomes "River/Reach Names".
                m_sHelpTopic = IIf(m_sHelpTopic = "", m_caption, m_sHelpTopic)
            End If

            Dim msg As String
            ' An edit session that is already open must be closed first, because
            ' CalcIWRiverReachIDWk starts its own session on the structures' workspace.
            If m_pEditor.EditState = esriEditState.esriStateEditing Then

                msg = "Do you want to save edits?"

                Select Case MsgBox(msg, MsgBoxStyle.YesNo, "Assign River/ReachID to XS Cutlines")
                    Case MsgBoxResult.Yes
                        ''save edits
                        m_pEditor.StopEditing(True)
                    ' Any answer other than Yes discards the pending edits.
                    Case Else
                        ''discard edits
                        m_pEditor.StopEditing(False)
                End Select
            End If

            Dim lErr As Integer
            ' Passing 0 makes CalcIWRiverReachIDWp show its own success or failure message.
            lErr = CalcIWRiverReachIDWp(0, m_pApp)
        Finally
        End Try
    End Sub

    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            ' The command is always enabled; the readiness checks run inside OnClick.
            Return True
        End Get
    End Property

#End Region

#Region "hidden methods"

    ''' <summary>
    ''' Fills the application, document, map, editor and help-topic fields from a hook, the same way
    ''' OnClick does, so the worker can run without a click; an error shows its number and
    ''' description.
    ''' </summary>
    Private Sub Init(ByVal hook As Object)
        On Error GoTo L0

        m_pApp = hook
        m_pMXDoc = m_pApp.Document
        m_pMap = m_pMXDoc.FocusMap
        m_pEditor = ApConfigWork.Editor

        If Not GeoRasNetConfig.g_bXmlLoaded Then
            GeoRasNetConfig.initConfig("GARNEMEX-GeoRAS.xml", False, "Ap", 0, "")
        End If

        If ApConfigWork.pApProgMgr Is Nothing Then
            Exit Sub
        Else
            'online help topic
            m_sHelpTopic = ApConfigWork.pApProgMgr.GetFunctionParam(ApConfig.ConfigNodeName(""), _
                "InlineStructuresRiverReachNames", ApConfigWork.pApProgMgr.GetResString(ApConfigWork.ApKeyConstants.apkCmds), _
                "", "")
            m_sHelpTopic = IIf(m_sHelpTopic = "", m_caption, m_sHelpTopic)
        End If

        Exit Sub
L0:
        MsgBox(Err.Number & ", " & Err.Description)
    End Sub

    ''' <summary>
    ''' Prepares inputs and runs the assignment; the isilent value 1 runs Init first and suppresses
    ''' the result messages, while 0 shows them. It returns Err.Number as it stands at exit.
    ''' </summary>
    Public Function CalcIWRiverReachIDWp(isilent As Integer, pApp As IApplication) As Integer

        On Error GoTo L0

        If isilent = 1 Then
            Init(pApp)
        End If
        Dim sReturn As String
        Dim sError As String

        'check if ApFramework is loaded
        If ApConfigWork.pApProgMgr Is Nothing Then
            MsgBox("ApFramework is not loaded, load the framework and try again!")
            Exit Function
        End If

        Dim sInLayers As String
        Dim sInLayerNames As String
        Dim sTemplateLayerNames As String
        Dim sTemplateFieldNames As String
        Dim sGeometricNetworkLayers As String
        Dim sGeometricNetworkLayerNames As String
        'layers
        sInLayers = "InlineStructures,Stream2d"
        sInLayerNames = "1,1"
        Dim sStreamSplitFields As String
        Dim sFlowpathSplitFields As String
        Dim sNetworkFields As String
        Dim sNetworkFieldNames As String
        sStreamSplitFields = "0,0"
        sFlowpathSplitFields = "0,0"
        sNetworkFields = "3,3"
        sNetworkFieldNames = ""
        sGeometricNetworkLayerNames = ""
        'geometric networks
        sTemplateLayerNames = "InlineStructures,River"
        sTemplateFieldNames = "Inline Structures ,Stream Centerline"
        sGeometricNetworkLayers = "InlineStructures,StreamCenterline"

        'parse layer strings
        Dim ayInLayers As ArrayList
        ayInLayers = MiscUtil.Layers2ArrayList(sInLayers, sInLayerNames, sStreamSplitFields, sFlowpathSplitFields, sNetworkFields, sNetworkFieldNames, _
            sGeometricNetworkLayerNames, sTemplateLayerNames, sTemplateFieldNames, sGeometricNetworkLayers)

        Dim sTitle As String
        sTitle = "Assign River and Reach names"

        'parse function params
        Dim ayTitleParameters As ArrayList
        Dim sProjName As String
        Dim sProgSilent As String
        sProjName = ApConfigWork.pApProgMgr.GetElementName(ApConfigWork.pApProgMgr.pMxDoc.FocusMap)
        ' The progress-silent flag is passed as the string "0".
        sProgSilent = CStr(0)
        ' The title, help file, help topic, silent flag, map name and configuration node name are
        ' packed for the framework's input dialog.
        ayTitleParameters = MiscUtil.Params2ArrayList(sTitle, GeoRasNetConfig.g_sHelpFileName, m_sHelpTopic, sProgSilent, sProjName, ApConfig.ConfigNodeName(""))

        'setup template fields
        Dim cTemplateFields As Collection
        ' In each entry the first two items are the layer tag and the field tag;
        ' CalcIWRiverReachIDWk later looks fields up by these same tags through
        ' GetApFieldByTagName.
        cTemplateFields = New Collection
        With cTemplateFields
            'layer names
            .Add("Stream2d, HydroID, 1, 1, 8, 0, 0, HydroID, HydroID, HydroID")
            .Add("Stream2d, RiverCode, 1, 4, 16, 0, 0, RiverCode, River, RiverCode")
            .Add("Stream2d, ReachCode, 1, 4, 16, 0, 0, ReachCode, Reach, ReachCode")
            .Add("InlineStructures, HydroID, 1, 1, 8, 0, 0, HydroID, HydroID, HydroID")
            .Add("InlineStructures, RiverCode, 0, 4, 16, 0, 0, RiverCode, River, RiverCode")
            .Add("InlineStructures, ReachCode, 0, 4, 16, 0, 0, ReachCode, Reach, ReachCode")
        End With

        Dim cApLayers As dCollection
        ' Returns a collection whose first value is the prepared ApLayers and whose second is read
        ' as an ApError when the first is Nothing.
        cApLayers = MiscUtil.GetApLayersByWrapper(ApConfigWork.pApProgMgr, ayInLayers, ayTitleParameters, cTemplateFields, Nothing, Nothing)

        If cApLayers Is Nothing Then
            sError = "Problem with input themes.  Operation cancelled!"
            ' The handler is given code 20001 with the message, and the code then falls into the
            ' common error block at L0.
            GeoRasNetConfig.ApErrorHandler(20001, "River/Reach Names", sError)
            GoTo L0
        End If

        'collection of prepared inputs
        Dim layerStreams2d As ApLayers
        layerStreams2d = CType(cApLayers.GetValue(0), ApLayers)
        If layerStreams2d Is Nothing Then
            sError = "Problem with input themes.  Operation cancelled!"
            GeoRasNetConfig.g_oAppErr = CType(cApLayers.GetValue(1), ApError)
            If Not GeoRasNetConfig.g_oAppErr Is Nothing Then
                ' The message 20000 is treated as a user cancel, so no box is shown for it.
                If GeoRasNetConfig.g_oAppErr.Message <> CStr(20000) Then
                    sReturn = GeoRasNetConfig.g_oAppErr.ToString()
                    MsgBox(sReturn & " " & sError, MsgBoxStyle.OkOnly, sTitle)
                End If
            End If
            CalcIWRiverReachIDWp = Err.Number
            Exit Function
        End If

        'assign riverid reachid
        Dim lReturn As Integer
        lReturn = CalcIWRiverReachIDWk(ApConfigWork.pApProgMgr, layerStreams2d, sTitle)
        ' A return of 20000 produces no message; 0 reports success, and any other value shows the
        ' m_err text set by the worker.
        If lReturn <> 20000 Then

            If isilent = 0 Then
                'return
                If lReturn = 0 Then
                    MsgBox("RiverID and ReachID attributes have been successfully assigned!", MsgBoxStyle.OkOnly, sTitle)
                Else
                    MsgBox(m_err, MsgBoxStyle.OkOnly, sTitle)
                End If
            End If
        End If

        CalcIWRiverReachIDWp = Err.Number
        Exit Function
' The error block shows only the error description when an application error object exists, unless
' that object carries the cancel code; without one it shows both the number and the description.
L0:
        CalcIWRiverReachIDWp = Err.Number
        If Not GeoRasNetConfig.g_oAppErr Is Nothing Then
            If GeoRasNetConfig.g_oAppErr.Message <> CStr(20000) Then
                sReturn = Err.Description
                MsgBox(sReturn, MsgBoxStyle.OkOnly, sTitle)
            End If
        Else
            MsgBox(Err.Number & ", " & Err.Description, MsgBoxStyle.OkOnly, sTitle)
        End If
    End Function

    ''' <summary>
    ''' Does the assignment for prepared layers. It returns Err.Number at exit and, after any
    ''' failure, fills m_err; the existing edit state of m_pEditor is replaced by its own session.
    ''' </summary>
    Public Function CalcIWRiverReachIDWk(ByVal pApProgMgr As ApProgworkMgr, ByVal cApLayers As ApLayers, ByVal sTitle As String) As Integer
        'returns the error number as function value
        'if any error sets the global m_err string

        On Error GoTo L1
        Dim pMouseCursor As IMouseCursor
        Dim sError As String
        Dim sReturn As String
        Dim lErr As Integer
        Dim layerRivers As ApLayer

        ' Init runs again so the fields point at the framework's current application, even when
        ' the caller set them already.
        Init(ApConfigWork.pApProgMgr.pApp)

        If GeoRasNetConfig.g_iRunDebug = DebugFlag.DebugOff Then
            ' The wait cursor object is created only when debugging is off; the SetCursor call
            ' further down uses the same test.
            pMouseCursor = New MouseCursor
        End If

        ' input
        If cApLayers Is Nothing Then
            lErr = 20003
            sError = "Problem with the input layers,Operation cancelled!"
            GoTo L0
        Else
            If cApLayers.Count = 0 Then
                lErr = 20003
                sError = "Problem with input layers,Operation cancelled!"
                GoTo L0
            End If
        End If

        'collection of prepared inputs
        Dim i As Integer

        ' At a debug level above zero, each layer's tag and description is listed in one message
        ' before any work starts.
        If pApProgMgr.pUtils.ProgDebugLevel > 0 Then
            For Each layerRivers In cApLayers.Values
                i = i + 1
                sError = sError + "Layer" & i & "=" & layerRivers.TagName & vbNewLine
                sError = sError + layerRivers.ToString("  ") & vbNewLine
            Next
            MsgBox(sError, MsgBoxStyle.OkOnly, sTitle)
        End If

        'input layers
        Dim layerStreamsPb As ApLayer
        Dim layerStructuresPb As ApLayer
        ' These tags must match the layer tags given in sInLayers and in the template field
        ' entries.
        layerStreamsPb = cApLayers.GetApLayerByTagName("Stream2d")
        layerStructuresPb = cApLayers.GetApLayerByTagName("InlineStructures")

        Dim featLayerStreamsPb As IFeatureLayer
        featLayerStreamsPb = layerStreamsPb.pLayer
        If Not featLayerStreamsPb.Valid Then
            lErr = 20003
            sError = "River layer is invalid."
            GoTo L0
        End If

        'feature class
        Dim featClassStreamsPb As IFeatureClass
        featClassStreamsPb = featLayerStreamsPb.FeatureClass
        ' FeatureCount with no filter counts the whole class, so an empty river class stops the
        ' run with 20003.
        If featClassStreamsPb.FeatureCount(Nothing) = 0 Then
            lErr = 20003
            sError = "No features found in river layer."
            GoTo L0
        End If

        Dim featLayerInlineStrPb As IFeatureLayer
        featLayerInlineStrPb = layerStructuresPb.pLayer
        If Not featLayerInlineStrPb.Valid Then
            lErr = 20003
            sError = "Inline Structure layer is invalid."
            GoTo L0
        End If

        'feature class
        Dim featClassInlineStrPb As IFeatureClass
        featClassInlineStrPb = featLayerInlineStrPb.FeatureClass
        If featClassInlineStrPb.FeatureCount(Nothing) = 0 Then
            lErr = 20003
            sError = "No features found in inline structure layer."
            GoTo L0
        End If

        Dim pApField As ApField
        Dim lStrPbHydroIndex As Integer
        pApField = layerStreamsPb.Fields.GetApFieldByTagName("HydroID")
        lStrPbHydroIndex = featClassStreamsPb.FindField(pApField.Name)
        Dim lHydroid As Integer

        'check HYDROID in Streams2d
        lHydroid = MiscUtil.CheckHydroID(featClassStreamsPb, lStrPbHydroIndex)
        If lHydroid <> 0 Then
            If lHydroid = -99 Then
                lErr = 20003
                sError = "HydroID for river features are invalid."
            Else
                lErr = 20003
                sError = "HydroID for river feature OID " & lHydroid & " is null."
            End If

            GoTo L0
        End If

        'check hydroid for inlinestructures
        pApField = layerStructuresPb.Fields.GetApFieldByTagName("HydroID")
        lStrPbHydroIndex = featClassInlineStrPb.FindField(pApField.Name)
        lHydroid = MiscUtil.CheckHydroID(featClassInlineStrPb, lStrPbHydroIndex)
        If lHydroid <> 0 Then
            If lHydroid = -99 Then
                lErr = 20003
                sError = "HydroID for inline structure features are invalid."
            Else
                lErr = 20003
                sError = "HydroID for inline structure feature OID " & lHydroid & " is null."
            End If

            GoTo L0
        End If
        Dim pApFieldRCode As ApField
        Dim pApFieldRechCode As ApField
        Dim pApFieldSRCode As ApField
        Dim pApFieldSReachCode As ApField

        ' The InlineStructures field indexes are looked up with the InlineStructures layer's own
        ' RiverCode and ReachCode field names.
        pApFieldRCode = layerStreamsPb.Fields.GetApFieldByTagName("RiverCode")
        pApFieldRechCode = layerStreamsPb.Fields.GetApFieldByTagName("ReachCode")

        pApFieldSRCode = layerStructuresPb.Fields.GetApFieldByTagName("RiverCode")
        pApFieldSReachCode = layerStructuresPb.Fields.GetApFieldByTagName("ReachCode")

        Dim iRiverIDx As Integer
        Dim iReachIDx As Integer
        Dim iDRiverIDx As Integer
        Dim iDReachIDx As Integer

        Dim iCount As Integer
        Dim iDCount As Integer
        ' FindField resolves the configured field names to column indexes in each class; these
        ' indexes are used for every read and write in the loop.
        iRiverIDx = featClassStreamsPb.FindField(pApFieldRCode.Name)
        iReachIDx = featClassStreamsPb.FindField(pApFieldRechCode.Name)

        iDRiverIDx = featClassInlineStrPb.FindField(pApFieldSRCode.Name)
        iDReachIDx = featClassInlineStrPb.FindField(pApFieldSReachCode.Name)
        iDCount = featClassInlineStrPb.FeatureCount(Nothing)

        'progressor
        Dim pStatusBar As IStatusBar
        Dim pProgressor As IStepProgressor

        'set up progressor
        pStatusBar = m_pApp.StatusBar
        pProgressor = pStatusBar.ProgressBar
        pProgressor.Show()

        'if a selection exists, process only the selected inline structures
        Dim pFeatureSelection As IFeatureSelection
        Dim pSelectionSet As ISelectionSet
        Dim pInlFeatCursor As IFeatureCursor
        Dim pFC As IFeatureCursor
        pFeatureSelection = featLayerInlineStrPb
        pSelectionSet = pFeatureSelection.SelectionSet
        ' A selection on the structure layer limits both the cursor and the progress range. For
        ' example, 5 selected out of 40 gives a maximum of 5 steps; with no selection, every
        ' structure is processed.
        If pSelectionSet.Count > 0 Then
            pSelectionSet.Search(Nothing, False, pInlFeatCursor)
            iDCount = pSelectionSet.Count
        Else
            pInlFeatCursor = featClassInlineStrPb.Search(Nothing, False)
            iDCount = featClassInlineStrPb.FeatureCount(Nothing)
        End If

        'set progress properties
        If iDCount > 0 Then
            'set up progressor
            pProgressor.MaxRange = iDCount
            pProgressor.MinRange = 0
            pProgressor.Message = "Calculating RiverCode and ReachCode... "
            pProgressor.StepValue = 1
            pProgressor.Position = 0
        End If

        'show progress
        If GeoRasNetConfig.g_iRunDebug = DebugFlag.DebugOff Then
            pMouseCursor.SetCursor(2)
        End If

        m_pApp.StatusBar.Message(0) = "Calculating RiverID and ReachID ..."

        Dim pStFeatureClass As IDataset
        Dim pWs As IWorkspace
        ' The feature class is read through IDataset to get the workspace that the edit session
        ' must open on.
        pStFeatureClass = featClassInlineStrPb
        pWs = pStFeatureClass.Workspace
        ' The edit session is opened on the workspace of the inline structure class. On success it
        ' is saved only after every structure is stored. On cancel or error L1 stops it without
        ' saving.
        m_pEditor.StartEditing(pWs)

        Dim pMxApp As IMxApplication
        pMxApp = m_pApp
        Dim pTrackCancel As ITrackCancel
        ' The tracker is checked once per structure; a cancel exits with code 20000 and discards
        ' the whole session.
        pTrackCancel = New CancelTracker

        Dim lStructPbCount As Integer
        lStructPbCount = 0
        Dim pStFeat As IFeature
        pStFeat = pInlFeatCursor.NextFeature
        Do While Not pStFeat Is Nothing
            If Not pTrackCancel.Continue Then
                lErr = 20000
                sError = "Operation cancelled by the user!"
                GoTo L0
            End If

            'update progress
            lStructPbCount = lStructPbCount + 1
            pProgressor.Step()
            pProgressor.Message = "Processing Inline Structures  " & lStructPbCount & " ... Hit Esc to Cancel"
            'find the river feature intersecting the inline structure
            Dim pSFltr As ISpatialFilter
            pSFltr = New SpatialFilter
            With pSFltr
                ' The structure's own shape is the query geometry, so any river line touching or
                ' crossing it counts; the river class must expose its geometry in a field named
                ' SHAPE.
                .Geometry = pStFeat.Shape
                .GeometryField = "SHAPE"
                .SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects
            End With
            Dim lFeatCount As Integer
            ' The matches are counted before the search so that more than one intersecting river
            ' can be rejected. With none, pStrPb is Nothing and the structure is left as it is.
            lFeatCount = featClassStreamsPb.FeatureCount(pSFltr)
            Dim pStrPb As IFeature
            pFC = featClassStreamsPb.Search(pSFltr, False)
            pStrPb = pFC.NextFeature
            If Not pFC Is Nothing Then
                MiscUtil.ReleaseComObject(pFC)
                pFC = Nothing
            End If
            ' If any single structure touches two or more river features, the whole run stops, and
            ' the codes already stored are discarded along with the session.
            If lFeatCount > 1 Then
                'should not be more than one intersected feature,error
                sError = "More than one intersecting river feature found!" & vbNewLine & "RiverID and ReachID assignment failed."
                lErr = 20003
                GoTo L0
            End If
            Dim lR As String
            Dim lD As String
            ' The river's values are converted to strings and written onto the structure's code
            ' columns; Store records the change inside the open edit session.
            If Not pStrPb Is Nothing Then
                lR = CStr(pStrPb.Value(iRiverIDx))
                lD = CStr(pStrPb.Value(iReachIDx))
                pStFeat.Value(iDRiverIDx) = lR
                pStFeat.Value(iDReachIDx) = lD
                pStFeat.Store()
            End If
            pStFeat = pInlFeatCursor.NextFeature
        Loop

        ' The structure cursor and any leftover search cursor are released before the session is
        ' saved.
        If Not pInlFeatCursor Is Nothing Then
            MiscUtil.ReleaseComObject(pInlFeatCursor)
            pInlFeatCursor = Nothing
        End If
        If Not pFC Is Nothing Then
            MiscUtil.ReleaseComObject(pFC)
            pFC = Nothing
        End If
        'stop the editing session
        m_pEditor.StopEditing(True)

        CalcIWRiverReachIDWk = Err.Number
        'hide progress
        pProgressor.Hide()
        Exit Function

' Failures detected by the code report sError with code 20001, then fall through to the same
' cleanup that runtime errors jump to.
L0:
        Call GeoRasNetConfig.ApErrorHandler(20001, "CalcIWRiverReachWk", sError)
L1:
        If Not pInlFeatCursor Is Nothing Then
            MiscUtil.ReleaseComObject(pInlFeatCursor)
            pInlFeatCursor = Nothing
        End If

        If Not pFC Is Nothing Then
            MiscUtil.ReleaseComObject(pFC)
            pFC = Nothing
        End If
        ' Stops the session only if one is still open, discarding edits, so an error raised before
        ' StartEditing does not touch the editor.
        If m_pEditor.EditState = esriEditState.esriStateEditing Then
            m_pEditor.StopEditing(False)
        End If

        CalcIWRiverReachIDWk = Err.Number
        'hide progress
        If Not pProgressor Is Nothing Then pProgressor.Hide()
        ' When an application error object exists without the cancel code, the description becomes
        ' m_err. When no such object exists, m_err holds both the number and the description.
        If Not GeoRasNetConfig.g_oAppErr Is Nothing Then
            If GeoRasNetConfig.g_oAppErr.Message <> CStr(20000) Then
                sReturn = Err.Description
                m_err = sReturn
            End If
        Else
            m_err = Err.Number & ", " & Err.Description
        End If
    End Function

#End Region

End Class
