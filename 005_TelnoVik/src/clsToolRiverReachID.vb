' Lets the user click a stream centerline in ArcMap and edit the RiverCode and ReachCode
' attributes of the polyline under the cursor. OnClick loads the configuration, requires a saved
' document, closes any open edit session, creates a fresh dialog and caches the active view and
' its graphics container. A left click in OnMouseDown stores the pixel position and calls
' RiverReachCodeWp. That method declares the required stream layer and its two fields, resolves
' them through the ApFramework manager and passes them to RiverReachCodeWk. RiverReachCodeWk
' hit-tests the click, highlights the feature, shows the dialog and stores the values inside its
' own edit session. OnClick must therefore run before the first click, and failure text returns to
' RiverReachCodeWp through m_err.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports System.ComponentModel
Imports System.Windows.Forms
Imports System.Drawing
Imports ESRI.APWR.ApFramework
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.DataManagementTools
Imports ESRI.ArcGIS.AnalysisTools

''' <summary>
''' The three GUID constants below give the class a fixed COM identity, and the registration
''' functions add it to the ArcMap command category so it can be placed on a toolbar.
''' </summary>
<ComClass(clsToolRiverReachID.ClassId, clsToolRiverReachID.InterfaceId, clsToolRiverReachID.EventsId)>
Public Class clsToolRiverReachID
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseTool

#Region "COM GUIDs"
    ''' <summary>
    ''' These values are the keys the registry holds for the tool, so changing them means an already
    ''' registered tool is no longer found under its old identity.
    ''' </summary>
    Public Const ClassId As String = "5514EA25-6AA7-4D43-8F17-1B302D06F4C9"
    Public Const InterfaceId As String = "C7E891C4-7F68-419D-8C93-02D247FDA9F8"
    Public Const EventsId As String = "5A7BE36F-A075-448C-834B-15260F15FC14"
#End Region

#Region "COM Registration Function(s)"
    ''' <summary>
    ''' Called during COM registration with the registry key of this class.
    ''' </summary>
    <ComRegisterFunctionAttribute()>
    Public Shared Sub Reg(ByVal regKey As String)
        'Register the COM class as a MxCommand
        MxCommands.Register(regKey)
    End Sub

    <ComUnregisterFunctionAttribute()>
    Public Shared Sub Unreg(ByVal regKey As String)
        'Unregister the COM class as a MxCommand.
        MxCommands.Unregister(regKey)
    End Sub
#End Region

    Dim m_pApp As ESRI.ArcGIS.Framework.IApplication
    Dim m_pMXDoc As ESRI.ArcGIS.ArcMapUI.IMxDocument
    Dim m_pMap As ESRI.ArcGIS.Carto.IMap
    ''' <summary>
    ''' Supplies the help file name, the loaded-configuration flag, the debug flag, the cancel flag
    ''' and the shared application error object used throughout the tool.
    ''' </summary>
    Dim GeoRasNetConfig As GeoRasNetConfig 'Initially global past
    Dim m_pEditor As ESRI.ArcGIS.Editor.IEditor
    Dim m_sHelpTopic As String
    ''' <summary>
    ''' Holds the message of the last failure recorded by RiverReachCodeWk; RiverReachCodeWp shows
    ''' it when not running silently.
    ''' </summary>
    Dim m_err As String
    Dim m_lErr As Integer

    Dim m_ApConfig As ApConfig

    ''' <summary>
    ''' Copied from the dialog's FormCancelled after it closes; when set, RiverReachCodeWp returns
    ''' without showing any message.
    ''' </summary>
    Dim m_bCancelled As Boolean 'Indicates whether operation was cancelled

    Private m_pActiveView As IActiveView
    Private m_Cur As ESRI.ArcGIS.Framework.IMouseCursor
    Private m_GraphCon As IGraphicsContainer
    Private m_DispTrans As IDisplayTransformation

    ''' <summary>
    ''' Screen pixel coordinates of the last left click, converted to a map point in
    ''' RiverReachCodeWk.
    ''' </summary>
    Private m_X As Integer
    Private m_Y As Integer

    ''' <summary>
    ''' Set to the resolved stream layer each time RiverReachCodeWk runs.
    ''' </summary>
    Public m_pTargetLayer As IFeatureLayer
    Public m_pTargetFeature As IFeature
    Public m_lRiverCode As Integer
    Public m_lReachCode As Integer

    ''' <summary>
    ''' ClearSelection clears the selection of each layer in this collection and does nothing while
    ''' it is Nothing.
    ''' </summary>
    Private m_pLayerCol As Collection
    Private m_sTitle As String

    ''' <summary>
    ''' Replaced on every activation, with the previous instance disposed first, so each session
    ''' starts with an empty dialog.
    ''' </summary>
    Private m_pForm As frmRiverReachCode
    Private m_pUtils As ApUtilsGen

    ''' <summary>
    ''' Sets the caption, category, tooltip, help data and bitmap; a failure shows a warning instead
    ''' of throwing out of the constructor.
    ''' </summary>
    Public Sub New()
        Try
            'Get resource strings
            MyBase.m_caption = "Assign RiverCode/ReachCode"
            MyBase.m_category = "GeoRasNet" ' localizable text on menu or toolbar
            MyBase.m_message = "Assign RiverCode and ReachCode to River"
            MyBase.m_toolTip = "Assign RiverCode and ReachCode to River"
            MyBase.m_name = "Assign RiverCode/ReachCode"

            MyBase.m_helpID = 53

            ' The help file name is read from the configuration at construction time, so it
            ' reflects whatever value that holds at that moment.
            MyBase.m_helpFile = GeoRasNetConfig.g_sHelpFileName

            Dim pFrmResource As New frmResource
            ' Uses the first image of the resource form's image list; MakeTransparent without an
            ' argument treats the bitmap's bottom-left pixel colour as transparent.
            MyBase.m_bitmap = pFrmResource.ImgPictures.Images(0) 'Resource image
            MyBase.m_bitmap.MakeTransparent()
        Catch ex As System.Exception
            MsgBox("ApTool construction failure: " & ex.Message, MsgBoxStyle.ApplicationModal + MsgBoxStyle.Exclamation, "Warning")
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Stores the application and its document only when hosted by ArcMap; for any other hook these
    ''' fields stay Nothing.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try
            If TypeOf hook Is IMxApplication Then
                m_pApp = hook
                m_pMXDoc = m_pApp.Document
            Else
                'GeoRasNet is probably embedded in Map
            End If

        Catch ex As Exception
            MsgBox("ApTool creation failure: " & ex.Message, MsgBoxStyle.ApplicationModal + MsgBoxStyle.Exclamation, "Warning")
        Finally
        End Try

    End Sub

    ''' <summary>
    ''' Prepares state each time the tool is chosen, before any click on the map is handled.
    ''' </summary>
    Public Overrides Sub OnClick()
        Try
            'If XMl file is not loaded  then load it 
            'Must be in FUnction or a Sub  just after 'Try'
            GeoRasNetConfig.initConfig("TelnoVik.xml", False, "Ap", 0, "")

            m_pMXDoc = m_pApp.Document

            m_pMap = m_pMXDoc.FocusMap

            'Check if the document is saved -must do here because the class must be created
            'and set its variables
            Dim bDocSaved As Boolean
            ' Leaves activation unfinished when the user has not saved the document, so no form,
            ' view or graphics container is set up.
            bDocSaved = ApConfigWork.apProgMgr.pUtils.IsDocumentSaved(m_pApp, "Please save the ArcMap document before continuing.", MyBase.m_toolTip, False)
            If bDocSaved = False Then Exit Sub

            'For Geoprocessing functions to work, the Editor must not be in Edit mode
            m_pEditor = ApConfigWork.Editor

            'We can use the ApFramework utilities
            m_pUtils = New ApUtilsGen

            'If executing from ArcMap no need to initialize AFramework, just load the configuration file
            If GeoRasNetConfig.g_bXmlLoaded = False Then GeoRasNetConfig.initConfig("TelnoVik.xml", False, "Ap", 0, "")

            'Check for the Ap Framework
            If ApConfigWork.pApProgMgr Is Nothing Then Exit Sub


            'Get param for help
            m_sHelpTopic = ApConfigWork.pApProgMgr.GetFunctionParam(ApConfig.ConfigNodeName(""), "AssignRiverReachID", _
               ApConfigWork.pApProgMgr.GetResString(ApConfigWork.ApKeyConstants.ApKeyConst_ControlIDStr), "", "")
            ' Falls back to the caption when the configuration provides no help topic.
            m_sHelpTopic = IIf(m_sHelpTopic = "", MyBase.m_caption, m_sHelpTopic)

            If Not m_pForm Is Nothing Then m_pForm.Dispose()
            'Create a new instance of the form
            m_pForm = New frmRiverReachCode

            'Assign the file and topic to the form
            m_pForm.FormHelpFile = GeoRasNetConfig.g_sHelpFileName
            m_pForm.FormHelpTopic = m_sHelpTopic

            m_sTitle = "Assign RiverCode/ReachCode"

            ' RiverReachCodeWk opens its own edit session on the stream workspace, so any open
            ' session is ended first: Yes saves the pending edits and No discards them.
            If m_pEditor.EditState = esriEditState.esriStateEditing Then
                Dim iResponse As Microsoft.VisualBasic.MsgBoxResult
                iResponse = MsgBox("Do you want to save edits?", MsgBoxStyle.YesNo, m_sTitle)
                If iResponse = MsgBoxResult.Yes Then
                    m_pEditor.StopEditing(True)
                Else
                    m_pEditor.StopEditing(False)
                End If
            End If

            ' The cached view and graphics container are used by RiverReachCodeWk to draw and
            ' remove the red highlight.
            m_pActiveView = m_pMXDoc.ActiveView
            m_GraphCon = m_pActiveView.GraphicsContainer

            GeoRasNetConfig.g_blnCancel = False 'Reset 

        Catch ex As System.Exception
            ' Reports the failure with the class type and the full exception text rather than
            ' letting it reach ArcMap.
            ApConfigBasic.ShowMsg(MyBase.m_caption & " activation failure:" & vbCrLf & Me.GetType.ToString() & vbCrLf & ex.ToString, MsgBoxStyle.OkOnly, "", False, -1)
        Finally
        End Try

    End Sub

    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Sets the base class flag and always allows the tool to be deactivated.
    ''' </summary>
    Public Overrides Function Deactivate() As Boolean
        Try
            m_deactivate = True
            Return True
        Catch ex As Exception
        End Try

    End Function

    Public Overrides ReadOnly Property Cursor() As Integer
        Get
            Return 0
        End Get
    End Property

    ''' <summary>
    ''' Button 2 (right) returns at once so the context menu is handled by OnContextMenu. Only
    ''' button 1 (left) clears selections, stores the click and runs the workflow; any other button
    ''' does nothing further.
    ''' </summary>
    Public Overrides Sub OnMouseDown(ByVal Button As Integer, ByVal Shift As Integer, _
                                    ByVal X As Integer, ByVal Y As Integer)
        Try
            'Return if it was a  right click (popupmenu)

            'Don't ignore other clicks for this tool

            If Button = 2 Then Return

            ' The cursor is replaced only when debugging is off.
            If GeoRasNetConfig.g_iRunDebug = DebugFlag.DebugOff Then
                m_Cur = New MouseCursor
                m_Cur.SetCursor(3)
            End If

            If Button = 1 Then
                ClearSelection()
                m_X = X
                m_Y = Y


                Dim lErr As Integer
                ' An isilent value of 0 makes RiverReachCodeWp show its own messages, so the
                ' returned code is not examined here.
                lErr = RiverReachCodeWp(0)
            End If
        Catch ex As Exception
            MsgBox(Err.Number & " " & Err.Description, , "clsToolRiverReachID.OnMouseDown")
        Finally

        End Try

    End Sub

    ''' <summary>
    ''' Reapplies the cursor on every move so it stays in place while the tool is active.
    ''' </summary>
    Public Overrides Sub OnMouseMove(ByVal Button As Integer, ByVal Shift As Integer, _
                                     ByVal X As Integer, ByVal Y As Integer)
        Try
            If GeoRasNetConfig.g_iRunDebug = DebugFlag.DebugOff Then
                m_Cur = New MouseCursor
                m_Cur.SetCursor(3)
            End If

        Catch ex As Exception
        End Try
    End Sub

    Public Overrides Sub OnMouseUp(ByVal Button As Integer, ByVal Shift As Integer, _
                                    ByVal X As Integer, ByVal Y As Integer)
        'Don't ignore left click for this tool

    End Sub

    ''' <summary>
    ''' Alternative setup from a hook: stores the application, document, focus map and editor and
    ''' loads the configuration if it is not loaded yet; any error shows its number and description.
    ''' </summary>
    Private Sub Init(ByVal hook As Object)

        On Error GoTo L0
        m_pApp = hook
        m_pMXDoc = m_pApp.Document
        m_pMap = m_pMXDoc.FocusMap
        m_pEditor = ApConfigWork.Editor

        If GeoRasNetConfig.g_bXmlLoaded = False Then GeoRasNetConfig.initConfig("TelnoVik.xml", False, "Ap", 0, "")
        Exit Sub
L0:
        MsgBox(Err.Number & ", " & Err.Description)
    End Sub

    ''' <summary>
    ''' Returning True marks the context menu as handled by the tool, so ArcMap does not show its
    ''' default one.
    ''' </summary>
    Public Overrides Function OnContextMenu(X As Integer, Y As Integer) As Boolean
        Return True
    End Function

    Public Overrides Sub OnKeyDown(ByVal keyCode As Integer, ByVal Shift As Integer)
        ITool_OnKeyDown(keyCode, Shift)
    End Sub

    ''' <summary>
    ''' Key code 27 is Escape, which only redraws the map through DeactivateTool.
    ''' </summary>
    Private Sub ITool_OnKeyDown(ByVal keyCode As Integer, ByVal Shift As Integer)
        If keyCode = 27 Then
            DeactivateTool()
        End If
    End Sub

    Private Sub DeactivateTool()
        Try
            Dim pActiveView As IActiveView
            ' The map object also implements IActiveView, so the cast gives the map's view to
            ' refresh.
            pActiveView = m_pMap
            pActiveView.Refresh()
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Describes the inputs the tool needs, resolves them against the focus map through
    ''' ApProgworkMgr, and runs RiverReachCodeWk when they are found. When the framework or the
    ''' layers are missing, it returns while lErr still holds 0. A nonzero isilent suppresses the
    ''' failure message after the work step.
    ''' </summary>
    Public Function RiverReachCodeWp(isilent As Integer) As Integer

        'On son action RiverReachCode
        'Assign river profile based on stream location
        Dim lErr As Integer
        Dim sErr As String

        On Error GoTo L0

        If ApConfigWork.pApProgMgr Is Nothing Then
            MsgBox("ApFramework is not loaded, load the framework and try again!")
            Return lErr
        End If

        Dim pUID As New UID
        Dim pApProgMgr As ApProgworkMgr = ApConfigWork.pApProgMgr
        Dim pApLayers As New ApLayers
        Dim pApLayer As ApLayer

        Dim pApFields As New ApFields 'Column of features, that will be used in all layers
        Dim pApFiel As ApField

        'Create these fields argument 1
        pApFiel = pApFields.Create("ReachCode", ApField.ApFieldMustExist.apFldExistIfMatch, esriFieldType.esriFieldTypeString, "ReachCode", "ReachCode", 16, 0, "ReachCode", 0)
        pApFields.Add(pApFiel, pApFiel.TagName)
        pApFiel = pApFields.Create("RiverCode", ApField.ApFieldMustExist.apFldExistIfMatch, esriFieldType.esriFieldTypeString, "RiverCode", "RiverCode", 16, 0, "RiverCode", 0)
        pApFields.Add(pApFiel, pApFiel.TagName)
        ' Declares a simple polyline feature layer tagged "Stream2d"; RiverReachCodeWk retrieves
        ' the resolved layer by this exact tag.
        pApLayer = pApLayers.Create("Stream2d", True, ApLayer.ApLayerType.apLTypeISFeatureLayer, ApLayer.ApLayerCreation.apLCreateNone, pApFields, esriGeometryType.esriGeometryPolyline, esriFeatureType.esriFTSimple, False, "River", "Stream Centerline", "StreamCenterline")
        pApLayers.Add(pApLayer, pApLayer.TagName)

        'Get a list of ApLayers currently in the display if the can be found only include these
        Dim colLayers As dCollection
        Dim sTitle As String, sHelpFile As String, sHelpTopic As String, sTmp As String
        Dim sProgPath As String

        sTitle = "Assign RiverCode/ReachCode"
        sProgPath = ApConfig.ConfigNodeName("")

        'Add additional parameter
        sHelpFile = GeoRasNetConfig.g_sHelpFileName
        sHelpTopic = m_sHelpTopic

        colLayers = New dCollection
        'Add layers or check layers in a collection of ApLayers available in the current data frame

        'Add additional parameter
        sTmp = ApConfigWork.pApProgMgr.GetElementName(m_pMXDoc.FocusMap)

        'Add the caption, help file, help topic and current displayed focus map name
        colLayers.Add(MyBase.m_caption, pApProgMgr.GetResString(ApConfigWork.ApKeyConstants.ApKeyConst_ControlCaptionStr))
        colLayers.Add(sHelpFile, pApProgMgr.GetResString(ApConfigWork.ApKeyConstants.ApKeyConst_ControlHelpFileStr))
        colLayers.Add(sHelpTopic, pApProgMgr.GetResString(ApConfigWork.ApKeyConstants.ApKeyConst_ControlIDStr))
        colLayers.Add(0, pApProgMgr.GetResString(ApConfigWork.ApKeyConstants.ApKeyConst_ControlDebugModeStr))
        colLayers.Add(sTmp, pApProgMgr.GetResString(ApConfigWork.ApKeyConstants.ApKeyConst_ControlElementNameStr))
        colLayers.Add(sProgPath, pApProgMgr.GetResString(ApConfigWork.ApKeyConstants.ApKeyConst_ControlPathStr))

        'GetApLayers checks the layers
        'Add the function Name, program path and actual layers


        colLayers = pApProgMgr.GetApLayersByCollection(pApLayers, colLayers)
        pApLayers = colLayers.GetValue(0)
        If pApLayers Is Nothing Then
            sTmp = "Problem with input themes.  Operation cancelled!"
            'Pass the error from colLayers key=1
            GeoRasNetConfig.g_oAppErr = colLayers.GetValue(1)
            If GeoRasNetConfig.g_oAppErr IsNot Nothing Then
                ' An error whose Message is the text "20000" is not shown to the user.
                If GeoRasNetConfig.g_oAppErr.Message <> CStr(20000) Then
                    sErr = GeoRasNetConfig.g_oAppErr.ToString()
                    MsgBox(sErr & " " & sTmp, vbOKOnly, sTitle)
                End If
            End If
            Return lErr
        End If
        ' Reset before each run because only the dialog inside RiverReachCodeWk sets it again.
        m_bCancelled = False
        lErr = RiverReachCodeWk(pApProgMgr, pApLayers, sTitle)
        If m_bCancelled Then Exit Function
        ' A result of 20000 shows nothing. Any other nonzero result shows m_err when isilent is 0;
        ' for example, 20003 with no river under the click shows that message.
        If lErr = 20000 Then
        ElseIf isilent = 0 Then
            If lErr = 0 Then
            Else
                MsgBox(m_err, , sTitle)
            End If
        End If
        Return lErr

' Runtime errors in this method land here and are shown, using only the description when an
' application error object is present.
L0:

        If GeoRasNetConfig.g_oAppErr IsNot Nothing Then
            If GeoRasNetConfig.g_oAppErr.Message <> CStr(20000) Then
                sErr = Err.Description
                MsgBox(sErr, vbOKOnly, sTitle)
            End If
        Else
            MsgBox(Err.Number & ", " & Err.Description, vbOKOnly, sTitle)
        End If

        Exit Function

    End Function

    ''' <summary>
    ''' Validates the layer and its fields and starts an edit session on the layer's workspace. It
    ''' then finds the stream under the click, draws it in red, fills the dialog and, on OK, writes
    ''' both codes and saves the edits. Errors with a prepared message jump to L0, which reports
    ''' them and falls through into the L1 cleanup shared with runtime errors. That cleanup records
    ''' m_err, discards edits this call started, and removes the selection and highlight.
    ''' </summary>
    Private Function RiverReachCodeWk(ByVal pApProgMgr As ApProgworkMgr, ByVal cApLayers As ApLayers, ByVal sTitle As String) As Integer
        Dim lErr As Integer
        Dim sErr As String
        Dim sTmp As String
        Dim pFeature As IFeature
        Dim pElement As IElement

        Dim pMouseCursor As ESRI.ArcGIS.Framework.IMouseCursor

        On Error GoTo L1

        If GeoRasNetConfig.g_iRunDebug = DebugFlag.DebugOff Then
            pMouseCursor = New MouseCursor
            pMouseCursor.SetCursor(2)
        End If

        Dim iErrCode As Integer
        Dim pApLayer As ApLayer
        Dim pFC As IFeatureClass
        Dim pFLayer As IFeatureLayer
        Dim pApField As ApField
        Dim pApFiel As ApField
        Dim lRiverField As Integer, lReachCodeField As Integer
        Dim pDataset As IDataset
        Dim pWSpace As IWorkspace
        Dim pMxDoc As IMxDocument
        Dim pMxApp As IMxApplication
        Dim pMap As IMap
        Dim i As Integer
        Dim pFLayerCB As IFeatureLayer
        Dim pRGBColor As ESRI.ArcGIS.Display.IColor

        Dim pDisplay As IDisplay
        Dim pDisplayTransformation As IDisplayTransformation
        Dim pPointHit As IPoint
        Dim pByPtGeoTopo As ITopologicalOperator
        Dim pByPtGeom As IGeometry
        Dim pMatchFeature As IFeature
        Dim pFeatureCursor As IFeatureCursor
        Dim sCode As String
        Dim pSpatialfilter As ISpatialFilter
        Dim pFSelection As IFeatureSelection
        Dim pSSelect As ISelectionSet
        Dim bEditStarted As Boolean

        If cApLayers Is Nothing Then
            iErrCode = 20003
            sErr = "Problem with the input layers,Operation cancelled!"
            'Raise ap error defaults to abort
            GoTo L0
        End If

        If cApLayers.Count = 0 Then
            iErrCode = 20003
            sErr = "Problem with input layers,Operation cancelled!"
            'Raise ap error defaults to abort
            GoTo L0
        End If

        ' When framework debugging is on, the resolved layer details are listed in a message box
        ' before any work is done.
        If pApProgMgr.pUtils.ProgDebugLevel > ApDebugLevel.apDebugLevel_None Then
            For i = 1 To cApLayers.Count
                pApLayer = cApLayers.GetApLayerByTagName("Stream2d")
                sErr = sErr & "Layer" & i & "=" & pApLayer.TagName & vbCrLf
                sErr = sErr & pApLayer.ToString("  ") & vbCrLf
            Next
            MsgBox(sErr, , sTitle)
        End If

        'Set input layers
        pApLayer = cApLayers.GetApLayerByTagName("Stream2d")
        pFLayer = pApLayer.pLayer
        pFC = pFLayer.FeatureClass
        m_pTargetLayer = pFLayer

        pApField = pApLayer.Fields.GetApFieldByTagName("RiverCode")
        pApFiel = pApLayer.Fields.GetApFieldByTagName("ReachCode")

        If pApField Is Nothing Or pApFiel Is Nothing Then
            sErr = "Problem with the field definition, operation cancelled!"
            GoTo L0
        End If

        ' FindField returns -1 for a missing field, which the next check turns into a cancelled
        ' operation.
        lRiverField = pFC.FindField(pApField.Name)
        lReachCodeField = pFC.FindField(pApFiel.Name)

        If lRiverField < 0 Or lReachCodeField < 0 Then
            sErr = "Problem with the field definition, Operation cancelled!"
            GoTo L0
        End If

        pDataset = pFC
        pWSpace = pDataset.Workspace
        ' bEditStarted lets the cleanup discard edits only when this call opened the session.
        m_pEditor.StartEditing(pWSpace)
        bEditStarted = True

        pMxApp = m_pApp
        pMxDoc = m_pApp.Document
        pMap = m_pMap
        ' The target layer is forced selectable and visible so the spatial selection below can
        ' find its features.
        pFLayer.Selectable = True
        pFLayer.Visible = True

        Dim pEnumLayer As IEnumLayer
        Dim pLayer As ILayer


        ' A Nothing type filter with recursion set enumerates every layer, including those inside
        ' group layers.
        pEnumLayer = pMap.Layers(Nothing, True)
        pLayer = pEnumLayer.Next
        While Not pLayer Is Nothing
            If TypeOf pLayer Is IFeatureLayer Then
                pFLayerCB = pLayer
                pFLayerCB.Selectable = False
            End If
            pLayer = pEnumLayer.Next
        End While

        pDisplay = pMxApp.Display.FocusScreen
        pDisplayTransformation = pDisplay.DisplayTransformation
        ' Converts the stored pixel position to map coordinates of the focus screen. For example,
        ' a click at pixel (300, 200) becomes a map point, and a search tolerance of 5 map units
        ' turns it into a circle of radius 5.
        pPointHit = pDisplayTransformation.ToMapPoint(m_X, m_Y)
        pByPtGeoTopo = pPointHit
        pByPtGeom = pByPtGeoTopo.Buffer(pMxDoc.SearchTolerance)

        ' Reset restarts the enumeration, and every feature layer ends up selectable again,
        ' including the target.
        pEnumLayer.Reset()
        pLayer = pEnumLayer.Next
        While Not pLayer Is Nothing
            If TypeOf pLayer Is IFeatureLayer Then
                pFLayerCB = pLayer
                pFLayerCB.Selectable = True
            End If
            pLayer = pEnumLayer.Next
        End While


        pFSelection = pFLayer

        Dim pSpatialFil As New SpatialFilter
        pSpatialfilter = pSpatialFil
        pSpatialfilter.Geometry = pByPtGeom
        pSpatialfilter.SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects
        ' A new selection replaces any earlier one on the layer, and the final True limits it to a
        ' single feature that intersects the buffer.
        pFSelection.SelectFeatures(pSpatialfilter, esriSelectionResultEnum.esriSelectionResultNew, True)

        pSSelect = pFSelection.SelectionSet
        ' Only the first selected feature is needed, so the cursor is released as soon as it has
        ' been read.
        pSSelect.Search(Nothing, False, pFeatureCursor)
        pMatchFeature = pFeatureCursor.NextFeature

        If Not pFeatureCursor Is Nothing Then
            MiscUtil.ReleaseComObject(pFeatureCursor)
            pFeatureCursor = Nothing
        End If

        If Not pMatchFeature Is Nothing Then

            ' A highlight is built only for polylines; for other shapes pElement stays Nothing and
            ' nothing is drawn.
            If pMatchFeature.Shape.GeometryType = esriGeometryType.esriGeometryPolyline Then
                pRGBColor = m_pUtils.GetRGBColor(255, 0, 0)
                pElement = m_pUtils.CreateLineElement(pMatchFeature.Shape, esriSimpleLineStyle.esriSLSSolid, pRGBColor, 4)

            End If
            If Not pElement Is Nothing Then
                ' The new element is added before the old ones are deleted and is named only
                ' afterwards, so the deletion removes earlier highlights named "Feature" but not
                ' this one.
                m_GraphCon.AddElement(pElement, 0)
                DeleteElementsByName(m_GraphCon, "Feature")
                SetElementName(pElement, "Feature")
            End If

            m_pActiveView.Refresh()

            ' Scans every feature of the class and collects each non-null RiverCode, keyed by its
            ' own value, to fill the river code list.
            Dim pCol As New dCollection
            pFeatureCursor = pFC.Search(Nothing, False)
            pFeature = pFeatureCursor.NextFeature
            While Not pFeature Is Nothing
                If MiscUtil.IsDataNull(pFeature, lRiverField) = False Then
                    sCode = pFeature.Value(lRiverField)
                    pCol.Add(sCode, sCode)
                End If
                pFeature = pFeatureCursor.NextFeature
            End While
            If Not pFeatureCursor Is Nothing Then
                MiscUtil.ReleaseComObject(pFeatureCursor)
                pFeatureCursor = Nothing
            End If
            Dim vKey As Object
            Dim lcounter As Integer

            m_pForm.txtReachCode.Text = MiscUtil.GetFeatureValue(pMatchFeature, lReachCodeField)
            m_pForm.cboRiverCode.Items.Clear()
            lcounter = 0
            ' The first collected code becomes the combo text only until the matched feature's own
            ' river code overwrites it below.
            For Each vKey In pCol.ReturnKeys
                lcounter = lcounter + 1
                If lcounter = 1 Then m_pForm.cboRiverCode.Text = vKey
                m_pForm.cboRiverCode.Items.Add(CStr(vKey))
            Next

            m_pForm.cboRiverCode.Text = MiscUtil.GetFeatureValue(pMatchFeature, lRiverField)

            ' Modal, so execution waits here until the dialog closes; its FormCancelled and FormOK
            ' flags are read right after.
            m_pForm.ShowDialog()

            m_bCancelled = m_pForm.FormCancelled

            ' A close without OK clears the selection and highlight, discards the edit session and
            ' returns lErr, which is still 0.
            If m_pForm.FormOK = False Then
                pFSelection = pFLayer
                pFSelection.Clear()
                DeleteElementsByName(m_GraphCon, "Feature")
                If m_pEditor.EditState = esriEditState.esriStateEditing Then m_pEditor.StopEditing(False)
                m_pActiveView.Refresh()
                Return lErr 'User click Close
            End If

            ' Both codes must be non-empty; otherwise the run ends as error 20003 with the
            ' invalid-value message.
            If m_pForm.cboRiverCode.Text <> "" And m_pForm.txtReachCode.Text <> "" Then

                pMatchFeature.Value(lRiverField) = m_pForm.cboRiverCode.Text
                pMatchFeature.Value(lReachCodeField) = m_pForm.txtReachCode.Text

                ' The stored values are committed by the StopEditing(True) that follows the
                ' cleanup below.
                pMatchFeature.Store()
            Else
                sErr = "Invalid RiverCode/ReachCode value!"
                iErrCode = 20003
                GoTo L0
            End If
        Else
            sErr = "No river feature found within snapping tolerance!"
            iErrCode = 20003
            GoTo L0
        End If

        pFSelection = pFLayer
        pFSelection.Clear()
        DeleteElementsByName(m_GraphCon, "Feature")
        m_pActiveView.Refresh()

        ' Err.Number is 0 here unless an error is still pending.
        RiverReachCodeWk = Err.Number
        m_pEditor.StopEditing(True)
        Exit Function
' Reports the prepared code, method name and message through ApErrorHandler, then continues into
' L1, because no exit separates the two labels.
L0:
        'If an appError was passed use it otherwise create one

        GeoRasNetConfig.ApErrorHandler(iErrCode, "RiverReachCodeWk", sErr)

L1:
        If Not pFeatureCursor Is Nothing Then
            MiscUtil.ReleaseComObject(pFeatureCursor)
            pFeatureCursor = Nothing
        End If


        ' With an application error object, m_err takes the error description (unless its Message
        ' is "20000") and the prepared code is returned; without one, m_err holds "number,
        ' description" and the runtime error number is returned.
        If GeoRasNetConfig.g_oAppErr IsNot Nothing Then
            If GeoRasNetConfig.g_oAppErr.Message <> CStr(20000) Then
                sTmp = Err.Description
                m_err = sTmp
            End If
            RiverReachCodeWk = iErrCode
        Else
            sTmp = Err.Number & ", " & Err.Description
            m_err = sTmp
            RiverReachCodeWk = Err.Number
        End If

        ' Edits are discarded only when this call opened the session and it is still open.
        If bEditStarted And m_pEditor.EditState = esriEditState.esriStateEditing Then m_pEditor.StopEditing(False)

        ' The shared error object is cleared so the next run does not report this failure again.
        GeoRasNetConfig.g_oAppErr = Nothing
        pFSelection = pFLayer
        pFSelection.Clear()
        DeleteElementsByName(m_GraphCon, "Feature")
        m_pActiveView.Refresh()

        Exit Function
    End Function

    ''' <summary>
    ''' Redraws the selection phase both before and after clearing the layer's selection, so the
    ''' area of the old selection is repainted.
    ''' </summary>
    Private Sub RefreshView(pMap As ESRI.ArcGIS.Carto.IMap, pTargetLayer As ESRI.ArcGIS.Carto.IFeatureLayer)
        Dim pActiveView As IActiveView
        pActiveView = pMap
        If pTargetLayer IsNot Nothing Then
            Dim pFLayerSelection As IFeatureSelection
            pFLayerSelection = pTargetLayer
            pActiveView.PartialRefresh(esriViewDrawPhase.esriViewGeoSelection, Nothing, Nothing)
            pFLayerSelection.Clear()
            pActiveView.PartialRefresh(esriViewDrawPhase.esriViewGeoSelection, Nothing, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Clears the selection of each layer held in m_pLayerCol, then redraws only the selection
    ''' phase of the view.
    ''' </summary>
    Private Sub ClearSelection()
        If m_pLayerCol Is Nothing Then Exit Sub

        Dim i As Integer
        Dim pFLayer As IFeatureLayer
        Dim pFLayerSelection As IFeatureSelection

        For i = 1 To m_pLayerCol.Count
            pFLayer = m_pLayerCol.Item(i)
            pFLayerSelection = pFLayer
            pFLayerSelection.Clear()
        Next
        m_pActiveView.PartialRefresh(esriViewDrawPhase.esriViewGeoSelection, Nothing, Nothing)

    End Sub

    ''' <summary>
    ''' Deletes every graphic whose name matches sName without regard to case. After each deletion
    ''' the container is reset and scanned from the start again, so no element is skipped by changes
    ''' made during the walk. Errors show their description in a message box, and no value is
    ''' assigned to the result.
    ''' </summary>
    Public Function DeleteElementsByName(ByVal pGraphContainer As IGraphicsContainer, _
                                     ByVal sName As String) 'Result

        On Error GoTo L0

        pGraphContainer.Reset()
        Dim pElement As IElement
        pElement = pGraphContainer.Next()
        While Not pElement Is Nothing
            Dim pElementProperties As IElementProperties
            pElementProperties = pElement
            If UCase(pElementProperties.Name) = UCase(sName) Then
                pGraphContainer.DeleteElement(pElement)
                pGraphContainer.Reset()
            End If
            pElement = pGraphContainer.Next()
        End While

        Exit Function

L0:
        MsgBox("error" & Err.Description)
        Exit Function
    End Function

    ''' <summary>
    ''' Names the element through IElementProperties so that DeleteElementsByName can find and
    ''' remove it later.
    ''' </summary>
    Public Function SetElementName(ByVal pElement As IElement, _
                                   ByVal sName As String) 'Result

        On Error GoTo L0

        Dim pElementProperties As IElementProperties
        pElementProperties = pElement
        pElementProperties.Name = sName

        Exit Function

L0:
        MsgBox("error" & Err.Description)
        Exit Function
    End Function

End Class
