' Provides an ArcMap tool for picking one flow path line with the mouse and setting its LineType
' text attribute through a dialog offering Left, Channel or Right. OnCreate keeps the application
' and document. OnClick prepares the map, editor, help topic, a fresh dialog and the graphics
' container, and closes any open edit session. These fields must be set before a left click,
' because OnMouseDown stores the click position and calls RiverReachCodeWp. RiverReachCodeWp asks
' the framework to resolve or create the Flowpaths layer and its LineType field, then hands the
' layers to RiverReachCodeWk, which hit-tests the click, highlights the line, runs the dialog and
' writes the chosen value inside an edit session.
Option Explicit On

Imports System.Runtime.InteropServices
Imports ESRI.APWR.ApFramework
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem


''' <summary>
''' Exposes the tool to COM with the three fixed GUIDs below, so ArcMap can create it by class id
''' once the assembly is registered.
''' </summary>
<ComClass(clsToolFlowpath.ClassId, clsToolFlowpath.InterfaceId, clsToolFlowpath.EventsId)> _
Public Class clsToolFlowpath
    Inherits BaseTool

#Region "COM GUIDs"
    Public Const ClassId As String = "5A418E80-0A3F-4A3E-926D-AFF9426A4659"
    Public Const InterfaceId As String = "91D1E7EB-8737-4B8A-97F3-907D9D5ACDEF"
    Public Const EventsId As String = "3482B84E-B026-4CC4-9A14-31C7F73C2F2B"
#End Region

#Region "Component Category Registration"
    ''' <summary>
    ''' Runs during COM registration and files the class under the ArcMap commands category, so the
    ''' tool appears in ArcMap's customize lists.
    ''' </summary>
    <ComRegisterFunction()> _
    Public Shared Sub Reg(ByVal regKey As String)
        MxCommands.Register(regKey)
    End Sub

    ''' <summary>
    ''' Reverses Reg during COM unregistration, removing the class from the ArcMap commands
    ''' category.
    ''' </summary>
    <ComUnregisterFunction()> _
    Public Shared Sub Unreg(ByVal regKey As String)
        MxCommands.Unregister(regKey)
    End Sub

#End Region

    Private m_pApp As IApplication
    Private m_pMXDoc As IMxDocument
    ''' <summary>
    ''' Focus map taken in OnClick; RiverReachCodeWk reads it for its layer loops and DeactivateTool
    ''' refreshes it, so OnClick must run before either.
    ''' </summary>
    Private m_pMap As IMap
    Private GeoRasNetConfig As GeoRasNetConfig
    Private m_pUtils As New ApUtilsGen
    Private m_pEditor As IEditor
    Private m_sHelpTopic As String
    ''' <summary>
    ''' Error text set by RiverReachCodeWk's error path and shown by RiverReachCodeWp when the
    ''' worker returns a code other than 0 or 20000.
    ''' </summary>
    Private m_err As String
    Private m_lErr As Integer
    Private m_ApConfig As ApConfig
    ''' <summary>
    ''' Dialog rebuilt on each OnClick; RiverReachCodeWk fills its combo box and reads FormOK and
    ''' FormCancelled after ShowDialog.
    ''' </summary>
    Private m_pForm As frmFlowpath
    ''' <summary>
    ''' Set from the dialog's FormCancelled; when true, RiverReachCodeWp returns without showing any
    ''' message.
    ''' </summary>
    Private m_bCancelled As Boolean
    Private m_pActiveView As IActiveView
    Private m_Cur As IMouseCursor
    ''' <summary>
    ''' Graphics container of the active view, where the red highlight element named "Feature" is
    ''' added and later removed.
    ''' </summary>
    Private m_GraphCon As IGraphicsContainer
    Private m_DispTrans As IDisplayTransformation
    ''' <summary>
    ''' Screen pixel position of the last left click, stored by OnMouseDown and turned into map
    ''' coordinates in RiverReachCodeWk.
    ''' </summary>
    Private m_X As Integer
    Private m_Y As Integer

    ''' <summary>
    ''' Set by RiverReachCodeWk to the resolved flow path layer on each run.
    ''' </summary>
    Public m_pTargetLayer As IFeatureLayer
    Public m_pTargetFeature As IFeature
    Public m_lRiverCode As Integer
    Public m_lReachCode As Integer
    ''' <summary>
    ''' Layers whose selections ClearSelection empties; when it is Nothing, ClearSelection does
    ''' nothing.
    ''' </summary>
    Private m_pLayerCol As Collection
    Private m_sTitle As String

    Public Sub New()
        MyBase.New()
        Try
            ' Fills the BaseTool fields ArcMap reads for the tool's caption, category, status
            ' message, tooltip, name, help and button image.
            With Me ' Me refers to this tool object
                m_caption = "Flowpath"  'localizable text 
                m_category = "GeoRasNet" 'localizable text 
                m_message = "Select Flowpath and Assign LineType Attributes" 'localizable text 
                m_toolTip = "Select Flowpath and Assign LineType Attributes"  'localizable text 
                m_name = "Assign LineType"  'unique id, non-localizable (e.g. "MyCategory_MyTool")
                m_helpID = 51
                m_helpFile = GeoRasNetConfig.g_sHelpFileName

                ' For help on how to load help topics, please see the help files provided with the
                ' ArcObjects install, under ArcObjects SDK > Additional Resources > Tips and Tricks
                ' for the help topic: "Help in custom applications and extensions : Creating and
                ' designing help : Adding online help".

                Dim frmResource As New frmResource
                ' Takes the third image from the resource form's image list as the button bitmap
                ' and makes its background transparent.
                m_bitmap = frmResource.ImgPictures.Images(2)
                m_bitmap.MakeTransparent()


            End With

        Catch localException As Exception
            ' A failure here only shows a warning; the tool object is still created, possibly
            ' without its bitmap or help file.
            MsgBox("ApTool construction failure: " + localException.Message,
                   MsgBoxStyle.Exclamation, "Warning")
        End Try
    End Sub

    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try
            ' Only an ArcMap application hook is kept; for any other host the fields stay unset
            ' and no configuration is loaded.
            If TypeOf (hook) Is IMxApplication Then
                ' get a reference to the Application object based on the
                'hook that was passed in.
                m_pApp = hook
                m_pMXDoc = m_pApp.Document
                GeoRasNetConfig.initConfig("TelnoVik.xml", False, "Ap", 0, "")
            End If
        Catch localException As Exception
            MsgBox("ApTool creation failure: " + localException.Message,
                   MsgBoxStyle.Exclamation, "Warning")

        End Try
    End Sub

    Public Overrides Sub OnClick()
        Try
            ' The configuration is loaded again on every activation, and the document and focus
            ' map are read again so a newly opened document or changed focus map is used.
            GeoRasNetConfig.initConfig("TelnoVik.xml", False, "Ap", 0, "")
            m_pMXDoc = m_pApp.Document
            m_pMap = m_pMXDoc.FocusMap
            '------------------------------
            ' Make sure the document has been saved
            '------------------------------
            Dim blnSaved As Boolean
            ' Stops activation when the ArcMap document has not been saved; the helper shows the
            ' given prompt under the tool's tooltip as title.
            blnSaved = ApConfigWork.apProgMgr.pUtils.IsDocumentSaved(m_pApp,
                                                                     "Please save the ArcMap document before continuing.",
                                                                     Me.m_toolTip, False)
            'document not saved. Exit.
            If Not blnSaved Then Exit Sub

            m_pEditor = ApConfigWork.Editor
            m_pUtils = New ApUtilsGen

            '------------------------------
            'Load the help topic from the menu/toolbar or config file
            '------------------------------
            If GeoRasNetConfig.g_bXmlLoaded = False Then GeoRasNetConfig.initConfig("TelnoVik.xml", False, "Ap", 0, "")
            ' Without the framework's program manager no help topic can be read, so activation
            ' stops here and the later fields stay unset.
            If ApConfigWork.pApProgMgr Is Nothing Then
                Exit Sub
            End If
            ' Looks up the help topic under the AssignLineType function in the configuration node;
            ' when the lookup yields an empty string the caption "Flowpath" is used instead.
            m_sHelpTopic = ApConfigWork.pApProgMgr.GetFunctionParam(ApConfig.ConfigNodeName(""), "AssignLineType",
                                                                    ApConfigWork.pApProgMgr.GetResString(
                                                                        ApConfigWork.ApKeyConstants.KeyHelpTopic),
                                                                    "", "")
            m_sHelpTopic = IIf(m_sHelpTopic = "", m_caption, m_sHelpTopic)
            ' Disposes the previous dialog before building a new one, so each activation starts
            ' with an empty form carrying the current help file and topic.
            If Not m_pForm Is Nothing Then m_pForm.Dispose()
            m_pForm = New frmFlowpath
            m_pForm.FormHelpFile = GeoRasNetConfig.g_sHelpFileName
            m_pForm.FormHelpTopic = m_sHelpTopic

            m_sTitle = "Assign RiverCode/ReachCode"

            ' Any open edit session is closed first, saving or discarding edits as the user
            ' chooses, so RiverReachCodeWk later starts editing the flow path workspace from a
            ' stopped editor.
            If m_pEditor.EditState = esriEditState.esriStateEditing Then
                If MsgBox("Do you want to save edits?", MsgBoxStyle.YesNo, m_sTitle) = _
                    MsgBoxResult.Yes Then
                    m_pEditor.StopEditing(True)
                Else
                    m_pEditor.StopEditing(False)
                End If
            End If

            ' Caches the active view and its graphics container; the highlight, refresh and
            ' cleanup code in RiverReachCodeWk and ClearSelection use these fields.
            m_pActiveView = m_pMXDoc.ActiveView
            m_GraphCon = m_pActiveView.GraphicsContainer
            ' Resets the shared cancel flag for the new activation.
            GeoRasNetConfig.g_blnCancel = False
        Catch localException As Exception
            ApConfigBasic.ShowMsg(m_caption & " activation failure:" & vbNewLine & Me.GetType.ToString & vbNewLine _
                      & localException.ToString, MsgBoxStyle.OkOnly, "", False, -1)
        Finally
        End Try
        Exit Sub

    End Sub

    ''' <summary>
    ''' Always true, so ArcMap's polling never disables the tool.
    ''' </summary>
    Public Overrides ReadOnly Property Enabled() As Boolean
        'ArcGIS calls the Enabled function in this class to set the enabled/disabled
        'state of the tool.
        '
        'ArcGIS uses polling to keep enabled/disabled state up to date.  The polling period
        'depends on the context of what is happening in ArcGIS.
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Returns 0, leaving the tool's cursor to ArcMap; the mouse handlers set a cursor directly
    ''' through MouseCursor when debugging is off.
    ''' </summary>
    Public Overrides ReadOnly Property Cursor() As Integer
        Get
            Return 0
        End Get
    End Property

    Public Overrides Sub OnMouseDown(
        ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
        Try

            ' A Button value of 2 returns at once; only Button 1 clears selections, stores the
            ' click and starts the assignment.
            If Button = 2 Then Exit Sub

            If GeoRasNetConfig.g_iRunDebug = DebugFlag.DebugOff Then
                m_Cur = New MouseCursor
                m_Cur.SetCursor(3)
            End If

            If Button = 1 Then
                ClearSelection()
                m_X = X
                m_Y = Y
                Dim lErr As Integer
                ' Runs the whole pick and assign sequence in non-silent mode, so failures other
                ' than code 20000 are reported by message box.
                lErr = RiverReachCodeWp(0)
            End If

        Catch eError As Exception
            MsgBox(Err.Number & " " & Err.Description, , "clsToolRiverReachID.OnMouseDown")
        End Try
    End Sub

    Public Overrides Sub OnMouseMove(
        ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
        Try

            ' Re-applies the same cursor on every move while debugging is off, so other tools or
            ' windows do not leave their cursor in place.
            If GeoRasNetConfig.g_iRunDebug = DebugFlag.DebugOff Then
                m_Cur = New MouseCursor
                m_Cur.SetCursor(3)
            End If
        Catch localException As Exception

        End Try
    End Sub

    Public Overrides Sub OnMouseUp(
        ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
    End Sub

    Public Overrides Sub OnKeyDown(ByVal keyCode As Integer, ByVal Shift As Integer)
        ' Forwards to the private handler, where only the Escape key has an effect.
        ITool_OnKeyDown(keyCode, Shift)
    End Sub

    Private Sub ITool_OnKeyDown(ByVal keyCode As Integer, ByVal Shift As Integer)
        ' Escape refreshes the focus map through DeactivateTool; the tool itself stays active.
        If keyCode = System.Windows.Forms.Keys.Escape Then
            DeactivateTool()
        End If
    End Sub

    ''' <summary>
    ''' Marks the tool as deactivated and returns true, so ArcMap may switch to another tool at any
    ''' time.
    ''' </summary>
    Public Overrides Function Deactivate() As Boolean
        '---------------------------------
        'Call if user selects another tool. Any selected feature will be cleared as well.
        '---------------------------------

        m_deactivate = True
        Return True
    End Function

    ''' <summary>
    ''' Repeats the map, editor and help topic setup from OnClick for a given hook, without the save
    ''' check, dialog or edit-session handling; any error is shown as a message.
    ''' </summary>
    Private Sub Init(ByVal hook As Object)
        On Error GoTo errHandler
        m_pApp = CType(hook, IApplication)
        m_pMXDoc = m_pApp.Document
        m_pMap = m_pMXDoc.FocusMap
        m_pEditor = ApConfigWork.Editor
        '------------------------------
        'Load the help topic from the menu/toolbar or config file
        '------------------------------
        If GeoRasNetConfig.g_bXmlLoaded = False Then
            GeoRasNetConfig.initConfig("TelnoVik.xml", False, "Ap", 0, "")
        End If
        If ApConfigWork.pApProgMgr Is Nothing Then
            Exit Sub
        End If
        m_sHelpTopic = ApConfigWork.pApProgMgr.GetFunctionParam(ApConfig.ConfigNodeName(""), "AssignLineType",
                                                                ApConfigWork.pApProgMgr.GetResString(
                                                                    ApConfigWork.ApKeyConstants.KeyHelpTopic), "",
                                                                "")
        m_sHelpTopic = IIf(m_sHelpTopic = "", m_caption, m_sHelpTopic)

        Exit Sub
errHandler:
        MsgBox(Err.Number & ", " & Err.Description)
    End Sub

    ''' <summary>
    ''' Wrapper for RiverReachCodeWk: it describes the required layer and field, has the framework
    ''' resolve them, then runs the worker and reports its result. Returns the worker's code; 0
    ''' means success or a dialog closed without OK.
    ''' </summary>
    Public Function RiverReachCodeWp(ByVal isilent As Integer) As Integer
        On Error GoTo errHandler
        If ApConfigWork.pApProgMgr Is Nothing Then
            MsgBox("ApFramework is not loaded, load the framework and try again!")
            Exit Function
        End If

        Dim sErr As String
        Dim oUID As UID
        oUID = New UID
        Dim pApProgMgr As ApProgworkMgr
        pApProgMgr = ApConfigWork.pApProgMgr
        Dim cApLayers As ApLayers
        cApLayers = New ApLayers
        '------------------------------------------------------
        ' Add an attribute LineType of the type text (16 chars) to the 'Flowpaths' feature class
        '------------------------------------------------------
        Dim oApLayer As ApLayer
        Dim cApFields As ApFields
        cApFields = New ApFields

        Dim oApField As ApField
        ' Describes a 16-character string field named LineType that the framework adds to the
        ' layer when it is missing.
        oApField = cApFields.Create("LineType", ApField.ApFieldMustExist.AP_ADD_IF_NOT_EXIST, _
                                    esriFieldType.esriFieldTypeString, "LineType", "LineType", 16, 0, "LineType", 0)
        cApFields.Add(oApField, oApField.TagName)
        ' Describes the Flowpaths polyline vector layer holding that field, to be added when not
        ' already present; the tag "Flowpaths" is how RiverReachCodeWk finds it again.
        oApLayer = cApLayers.Create("Flowpaths", True, ApLayer.ApLayerType.AP_THEME_VECTOR_FILE,
                                    ApLayer.ApLayerCreation.AP_LAYER_ADD_IF_NOT_EXIST, _
                                    cApFields, esriGeometryType.esriGeometryPolyline,
                                    esriFeatureType.esriFTSimple, False, _
                                    "Flowpaths", "Flow Path Centerlines", "Flowpaths")
        cApLayers.Add(oApLayer, oApLayer.TagName)

        Dim dCol As dCollection
        Dim sTitle As String
        sTitle = "Assign LineType"
        Dim pDCollection As dCollection
        Dim sConfigKey As String
        Dim sHelpFile As String
        Dim sHelpTopic As String
        Dim sProject As String
        sConfigKey = ApConfig.ConfigNodeName("")
        sHelpFile = GeoRasNetConfig.g_sHelpFileName
        sHelpTopic = m_sHelpTopic
        ' Builds the parameters the framework needs to resolve the layers: function name, help
        ' file and topic, silent flag, project name taken from the focus map, and configuration
        ' node.
        pDCollection = New dCollection
        sProject = pApProgMgr.GetElementName(m_pMXDoc.FocusMap)
        pDCollection.Add(m_caption, pApProgMgr.GetResString(ApConfigWork.ApKeyConstants.KeyFunctionName))
        pDCollection.Add(sHelpFile, pApProgMgr.GetResString(ApConfigWork.ApKeyConstants.KeyHelpFile))
        pDCollection.Add(sHelpTopic, pApProgMgr.GetResString(ApConfigWork.ApKeyConstants.KeyHelpTopic))
        ' The framework's silent flag is fixed at 0 here; the isilent argument only affects the
        ' messages shown after the worker returns.
        pDCollection.Add(0, pApProgMgr.GetResString(ApConfigWork.ApKeyConstants.KeyIsSilent))
        pDCollection.Add(sProject, pApProgMgr.GetResString(ApConfigWork.ApKeyConstants.KeyProjectPath))
        pDCollection.Add(sConfigKey, pApProgMgr.GetResString(ApConfigWork.ApKeyConstants.keyConfigNode))
        ' The returned collection holds the resolved layers under key "0" and an error object
        ' under key "1" when resolution fails.
        dCol = pApProgMgr.GetApLayersByCollection(cApLayers, pDCollection)
        cApLayers = dCol.GetValue(CStr(0))
        Dim lRet As Integer
        If cApLayers Is Nothing Then
            sErr = "Problem with input themes.  Operation cancelled!"
            GeoRasNetConfig.g_oAppErr = dCol.GetValue(CStr(1))
            If Not GeoRasNetConfig.g_oAppErr Is Nothing Then
                ' Errors whose message is "20000" are suppressed, while any other framework error
                ' is shown followed by the cancellation note.
                If GeoRasNetConfig.g_oAppErr.Message <> CStr(20000) Then
                    Dim sTmp As String
                    sTmp = GeoRasNetConfig.g_oAppErr.ToString()
                    MsgBox(sTmp & " " & sErr, , sTitle)
                End If
            End If
        Else
            lRet = RiverReachCodeWk(ApConfigWork.pApProgMgr, cApLayers, sTitle)
            ' A cancelled dialog ends the call with no message.
            If m_bCancelled Then
                Exit Function
            End If
            ' Code 0 is success and 20000 is a suppressed code, so only other codes show m_err,
            ' and only when isilent is 0. For example, a click beside every flow path returns
            ' 20003 and shows the "No flow path feature found" text.
            If lRet <> 20000 Then
                If isilent = 0 Then
                    If lRet = 0 Then
                    Else
                        MsgBox(m_err, , sTitle)
                    End If
                End If
            End If
        End If

        RiverReachCodeWp = lRet
        Exit Function


' Runtime errors in this method end up here; the framework error's text is shown unless its
' message is "20000". The function's value stays at its default of 0.
errHandler:
        If Not GeoRasNetConfig.g_oAppErr Is Nothing Then
            If GeoRasNetConfig.g_oAppErr.Message <> CStr(20000) Then
                Dim sTmp As String
                sTmp = Err.Description()
                MsgBox(sTmp, , sTitle)
            End If
        Else
            MsgBox(Err.Number & ", " & Err.Description, , sTitle)
        End If
        Exit Function
    End Function

    ''' <summary>
    ''' Worker: validates the resolved layer and field, starts editing the layer's workspace,
    ''' selects the flow path under the stored click, highlights it, runs the dialog and stores the
    ''' chosen LineType. Every failure jumps to Process_Exit with code 20003.
    ''' </summary>
    Private Function RiverReachCodeWk(ByVal pApProgMgr As ApProgworkMgr, ByVal cApLayers As ApLayers,
                                      ByVal sTitle As String) As Integer
        On Error GoTo ErrHandler

        ' This local hides the field of the same name, so the cursor object set here exists only
        ' for this call.
        Dim m_Cur As IMouseCursor
        If GeoRasNetConfig.g_iRunDebug = DebugFlag.DebugOff Then
            m_Cur = New MouseCursor
            m_Cur.SetCursor(2)
        End If

        Dim sErr As String
        Dim lErr As Integer

        If cApLayers Is Nothing Then
            lErr = 20003
            sErr = "Problem with the input layers,Operation cancelled!"
            GoTo Process_Exit
        End If
        If cApLayers.Count = 0 Then
            lErr = 20003
            sErr = "Problem with input layers,Operation cancelled!"
            GoTo Process_Exit
        End If
        Dim i As Integer
        ' When the framework debug level is above zero, a description of the Flowpaths layer is
        ' collected once per entry and shown before any work.
        If pApProgMgr.pUtils.ProgDebugLevel > 0 Then
            For i = 1 To cApLayers.Count
                Dim oApLayer As ApLayer = cApLayers.GetApLayerByTagName("Flowpaths")
                sErr = sErr & "Layer" & i & "=" & oApLayer.TagName & vbCrLf
                sErr = sErr & oApLayer.ToString("  ") & vbCrLf
            Next i
            MsgBox(sErr, , sTitle)
        End If

        '------------------------------------------------------
        ' Get input theme using tag, flowpaths
        '------------------------------------------------------
        Dim pFPApLayer As ApLayer
        Dim pFlowpathLayer As IFeatureLayer
        Dim pFlowpathFClass As IFeatureClass
        pFPApLayer = cApLayers.GetApLayerByTagName("Flowpaths")
        pFlowpathLayer = pFPApLayer.pLayer
        pFlowpathFClass = pFlowpathLayer.FeatureClass
        ' Exposes the resolved flow path layer through the public field.
        m_pTargetLayer = pFlowpathLayer
        Dim pApField As ApField
        Dim lFieldIndex As Integer
        pApField = pFPApLayer.Fields.GetApFieldByTagName("LineType")
        If pApField Is Nothing Then
            lErr = 20003
            sErr = "Problem with the field definition, operation cancelled!"
            GoTo Process_Exit
        End If
        ' FindField returns -1 when the feature class lacks the field, which is treated as a field
        ' definition problem.
        lFieldIndex = pFlowpathFClass.FindField(pApField.Name)
        If lFieldIndex < 0 Then
            lErr = 20003
            sErr = "Problem with the field definition, Operation cancelled!"
            GoTo Process_Exit
        End If

        Dim pDataset As IDataset
        Dim pWS As IWorkspace
        pDataset = pFlowpathFClass

        pWS = pDataset.Workspace
        ' Opens an edit session on the flow path data's workspace; it is closed with saving only
        ' on the success path and without saving on every other path.
        m_pEditor.StartEditing(pWS)

        Dim m_pMxApp As IMxApplication
        Dim pMxDoc As IMxDocument

        m_pMxApp = m_pApp
        pMxDoc = m_pApp.Document

        Dim m_pLayer As ILayer
        Dim m_pEnumLayer As IEnumLayer
        Dim m_pFeatureLayer As IFeatureLayer
        Dim m_pFeatureSelection As IFeatureSelection

        Dim pMap As IMap
        pMap = m_pMap
        ' Forces the flow path layer to be selectable and visible, so the spatial selection below
        ' can work on it.
        pFlowpathLayer.Selectable = True
        pFlowpathLayer.Visible = True

        ' Turns every feature layer in the map off for selection, including nested layers because
        ' the recursive flag is true.
        m_pEnumLayer = pMap.Layers(Nothing, True)
        m_pLayer = m_pEnumLayer.Next
        Do While Not m_pLayer Is Nothing
            If TypeOf m_pLayer Is IFeatureLayer Then
                m_pFeatureLayer = m_pLayer
                m_pFeatureLayer.Selectable = False
            End If
            m_pLayer = m_pEnumLayer.Next
        Loop

        Dim m_pPoint As IPoint
        Dim m_pDisplay As IDisplay
        Dim m_pDispTrans As IDisplayTransformation
        m_pDisplay = m_pMxApp.Display.FocusScreen
        m_pDispTrans = m_pDisplay.DisplayTransformation
        ' Converts the stored pixel position to a map point and buffers it by the document's
        ' search tolerance. With a tolerance of 5 map units, any flow path passing within 5 units
        ' of the click intersects the buffer.
        m_pPoint = m_pDispTrans.ToMapPoint(m_X, m_Y)
        Dim m_pBuf As ITopologicalOperator
        m_pBuf = m_pPoint
        Dim m_pClipGeo As IGeometry

        m_pClipGeo = m_pBuf.Buffer(pMxDoc.SearchTolerance)

        ' Walks the same layers again and makes every feature layer selectable, so after this loop
        ' all feature layers, the flow path layer among them, are selectable.
        m_pEnumLayer.Reset()
        m_pLayer = m_pEnumLayer.Next
        Do While Not m_pLayer Is Nothing
            If TypeOf m_pLayer Is IFeatureLayer Then
                m_pFeatureLayer = m_pLayer
                m_pFeatureLayer.Selectable = True
            End If
            m_pLayer = m_pEnumLayer.Next
        Loop

        Dim pFeat As IFeature
        m_pFeatureSelection = pFlowpathLayer
        Dim pSpatialFilter As ISpatialFilter
        pSpatialFilter = New SpatialFilter
        With pSpatialFilter
            .Geometry = m_pClipGeo
            .SpatialRel = ESRI.ArcGIS.Geodatabase.esriSpatialRelEnum.esriSpatialRelIntersects
        End With
        ' Replaces the flow path layer's selection with every feature intersecting the buffer;
        ' only the first feature read from it is used.
        m_pFeatureSelection.SelectFeatures(pSpatialFilter, esriSelectionResultEnum.esriSelectionResultNew, True)

        Dim pSelSet As ISelectionSet
        pSelSet = m_pFeatureSelection.SelectionSet

        Dim pCursor As IFeatureCursor    'ICursor
        ' The non-recycling cursor gives each feature its own object, so the first feature stays
        ' usable after the cursor is released right away.
        pSelSet.Search(Nothing, False, pCursor)

        pFeat = pCursor.NextFeature
        If Not pCursor Is Nothing Then
            MiscUtil.ReleaseComObject(pCursor)
            pCursor = Nothing
        End If

        Dim m_pLineElement As IElement
        If Not pFeat Is Nothing Then

            ' Only a polyline shape gets a highlight: a solid red line of width 4.
            If pFeat.Shape.GeometryType = esriGeometryType.esriGeometryPolyline Then

                Dim m_pColor As IColor
                m_pColor = m_pUtils.GetRGBColor(255, 0, 0)
                m_pLineElement = m_pUtils.CreateLineElement(pFeat.Shape,
                                                            esriSimpleLineStyle.esriSLSSolid, m_pColor, 4)
            End If
            If Not m_pLineElement Is Nothing Then
                ' The new element is added before stale "Feature" elements are deleted and only
                ' named afterwards, so the delete clears earlier highlights but not this one.
                m_GraphCon.AddElement(m_pLineElement, 0)
                DeleteElementsByName(m_GraphCon, "Feature")
                SetElementName(m_pLineElement, "Feature")
            End If

            m_pActiveView.Refresh()

            Dim sLineType As String

            ' Offers the three allowed values and pre-fills the combo box with the feature's
            ' current LineType before showing the dialog modally.
            With m_pForm
                .cboLineType.Items.Clear()
                .cboLineType.Items.Add("Left")
                .cboLineType.Items.Add("Channel")
                .cboLineType.Items.Add("Right")
                sLineType = MiscUtil.GetFeatureValue(pFeat, lFieldIndex)
                .cboLineType.Text = sLineType
                .ShowDialog()
                m_bCancelled = .FormCancelled
                ' When the dialog is not confirmed, the selection and highlight are cleared, edits
                ' are discarded and the function returns 0.
                If Not .FormOK Then
                    m_pFeatureSelection = pFlowpathLayer
                    m_pFeatureSelection.Clear()
                    DeleteElementsByName(m_GraphCon, "Feature")
                    If m_pEditor.EditState = esriEditState.esriStateEditing Then
                        m_pEditor.StopEditing(False)
                    End If
                    m_pActiveView.Refresh()
                    Exit Function
                Else
                    ' A confirmed but empty value is rejected with code 20003; otherwise the text
                    ' is written to the LineType field and stored within the open edit session.
                    If Not m_pForm.cboLineType.Text = "" Then
                        pFeat.Value(lFieldIndex) = m_pForm.cboLineType.Text
                        pFeat.Store()
                    Else
                        sErr = "Invalid LineType value!"
                        lErr = 20003
                        GoTo Process_Exit
                    End If
                End If
            End With
        Else
            sErr =
                "No flow path feature found withing snapping tolerance!" & vbLf & _
                "You must click on the flow path feature" & vbLf & _
                "which may require you to zoom in."
            lErr = 20003
            GoTo Process_Exit
        End If

        ' Success path cleanup: clears the selection and highlight before the edits are saved.
        m_pFeatureSelection = pFlowpathLayer
        m_pFeatureSelection.Clear()
        DeleteElementsByName(m_GraphCon, "Feature")
        m_pActiveView.Refresh()


        ' With no runtime error pending, Err.Number is 0, which is the success code
        ' RiverReachCodeWp expects.
        RiverReachCodeWk = Err.Number

        ' Ends the edit session and saves the stored LineType value.
        m_pEditor.StopEditing(True)

        Exit Function

' Validation failures arrive here and hand their code and text to the framework's error handler,
' then fall through into ErrHandler for cleanup.
Process_Exit:

        GeoRasNetConfig.ApErrorHandler(lErr, "RiverReachCodeWk", sErr)

ErrHandler:
        If Not pCursor Is Nothing Then
            MiscUtil.ReleaseComObject(pCursor)
            pCursor = Nothing
        End If

        ' With a framework error set, its description becomes m_err unless the message is "20000",
        ' and the validation code is returned; otherwise the runtime error number and text are
        ' used.
        If Not GeoRasNetConfig.g_oAppErr Is Nothing Then
            If GeoRasNetConfig.g_oAppErr.Message <> CStr(20000) Then
                Dim sTmp As String
                sTmp = Err.Description()
                m_err = sTmp
            End If
            RiverReachCodeWk = lErr
        Else
            m_err = Err.Number & ", " & Err.Description
            RiverReachCodeWk = Err.Number
        End If

        ' Any edit session still open on a failure path is closed without saving, so a partly
        ' applied change is discarded.
        If m_pEditor.EditState = esriEditState.esriStateEditing Then
            m_pEditor.StopEditing(False)
        End If

        ' Clears the shared error object, so the next run does not see this failure.
        GeoRasNetConfig.g_oAppErr = Nothing

        m_pFeatureSelection = pFlowpathLayer
        m_pFeatureSelection.Clear()
        DeleteElementsByName(m_GraphCon, "Feature")
        m_pActiveView.Refresh()

    End Function

    ''' <summary>
    ''' Clears the target layer's selection, with a partial refresh of the selection phase before
    ''' and after clearing.
    ''' </summary>
    Private Sub RefreshView(ByVal pMap As IMap, ByVal pTargetLayer As IFeatureLayer)

        Dim pActiveView As IActiveView
        pActiveView = pMap
        If Not pTargetLayer Is Nothing Then
            Dim pFeatureSel As IFeatureSelection
            pFeatureSel = pTargetLayer
            pActiveView.PartialRefresh(esriViewDrawPhase.esriViewGeoSelection, Nothing, Nothing)
            pFeatureSel.Clear()
            pActiveView.PartialRefresh(esriViewDrawPhase.esriViewGeoSelection, Nothing, Nothing)
        End If

    End Sub

    ''' <summary>
    ''' Removes every element in the container whose name matches, ignoring case. After each
    ''' deletion the enumeration restarts from the first element, so with elements "Feature",
    ''' "Label" and "feature" both named ones are removed and "Label" stays.
    ''' </summary>
    Public Function DeleteElementsByName(ByVal pGraphContainer As IGraphicsContainer, ByVal sName As String)
        On Error GoTo ErrHandler

        pGraphContainer.Reset()
        Dim pElement As IElement
        pElement = pGraphContainer.Next
        Do Until pElement Is Nothing
            Dim pElementProps As IElementProperties
            pElementProps = pElement
            If UCase(pElementProps.Name) = UCase(sName) Then
                pGraphContainer.DeleteElement(pElement)
                pGraphContainer.Reset()
            End If
            pElement = pGraphContainer.Next()
        Loop
        Exit Function
ErrHandler:
        MsgBox("error" & Err.Description)
    End Function

    ''' <summary>
    ''' Names the element through IElementProperties so DeleteElementsByName can find it later.
    ''' </summary>
    Public Function SetElementName(ByVal pElement As IElement, ByVal sName As String)
        On Error GoTo ErrHandler
        Dim pElementProps As IElementProperties
        pElementProps = pElement
        pElementProps.Name = sName
        Exit Function
ErrHandler:
        MsgBox("error" & Err.Description)
    End Function

    ''' <summary>
    ''' Redraws the whole focus map; the local variable hides the field of the same name.
    ''' </summary>
    Private Sub DeactivateTool()
        Dim m_pActiveView As IActiveView

        m_pActiveView = m_pMap
        m_pActiveView.Refresh()
    End Sub


    ''' <summary>
    ''' Clears the selection of every layer held in m_pLayerCol, then redraws only the selection
    ''' phase of the active view.
    ''' </summary>
    Private Sub ClearSelection()
        If m_pLayerCol Is Nothing Then Exit Sub

        Dim m_i As Integer
        Dim m_pFeatureLayer As IFeatureLayer
        Dim m_pFeatureSel As IFeatureSelection
        For m_i = 1 To m_pLayerCol.Count
            m_pFeatureLayer = m_pLayerCol.Item(m_i)
            m_pFeatureSel = m_pFeatureLayer
            m_pFeatureSel.Clear()
        Next


        m_pActiveView.PartialRefresh(esriViewDrawPhase.esriViewGeoSelection, Nothing, Nothing)
    End Sub


End Class
