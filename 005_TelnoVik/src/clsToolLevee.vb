' An ArcMap tool that, on a left click near a levee line, samples the terrain elevation at the
' click and, once the user confirms it in a dialog, creates a levee point that stores the
' elevation, the station along the levee and the levee's HydroID. OnClick prepares the run: it
' loads the configuration, requires a saved document, closes any open edit session, and captures
' the editor, utilities, active view and graphics container into fields. OnMouseDown stores the
' click's screen position in m_X/m_Y and calls LeveeElevationWp. That method resolves the input
' layers through the framework and hands them to LeveeElevationWk, which searches, marks, shows
' the dialog and edits. Errors travel back through m_err and GeoRasNetConfig.g_oAppErr and are
' shown by LeveeElevationWp unless it runs silently.
Imports System.Runtime.InteropServices
Imports ESRI.ApWR.GISXDE.ArcGISCommun
Imports ESRI.ArcGIS
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geoprocessor
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.Editor
Imports stdole
Imports System.Reflection
Imports System.IO
Imports ESRI.ArcGIS.Output
Imports System.Drawing

<ComClass(clsToolLevee.ClassId, clsToolLevee.InterfaceId, clsToolLevee.EventsId)> _
Public Class clsToolLevee
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseTool

#Region "COM GUIDs"
    'These  GUIDs provide the COM identity for this class 
    'and its COM interfaces. If you change them, existing 
    'clients will no longer be able to access the class.
    Public Const ClassId As String = "45FC519B-A3B1-453B-AAEC-C442FE2A62AF"
    Public Const InterfaceId As String = "94669113-3CF0-44E8-BEC6-BFB59F2CCD82"
    Public Const EventsId As String = "CF3083BC-E3F2-4E42-AF7A-FEA4C1CAB912"
#End Region

#Region "COM Registration Function(s)"
    ''' <summary>
    ''' Runs during COM registration and adds the class to the ArcMap commands component category,
    ''' so the tool can be found among ArcMap's commands.
    ''' </summary>
    <ComRegisterFunction()> _
    Public Shared Sub Reg(ByVal regKey As String)

        'Register and unregister the class as a control as part of the 
        'component category.
        ESRI.ArcGIS.ADF.CATIDs.MxCommands.Register(regKey)

    End Sub

    <ComUnregisterFunction()> _
    Public Shared Sub Unreg(ByVal regKey As String)

        'Unregister the class as a control as part of the component category.
        ESRI.ArcGIS.ADF.CATIDs.MxCommands.Unregister(regKey)

    End Sub

#End Region

#Region "Class Implementation"

    'Private variables
    Private m_pApp As IApplication
    Private m_pMXDoc As IMxDocument
    Private m_pMap As IMap
    Private GeoRasNetConfig As GeoRasNetConfig
    ''' <summary>
    ''' Framework editor captured in OnClick; LeveeElevationWk starts and stops its own edit session
    ''' through it and also uses it as the snap environment.
    ''' </summary>
    Private m_pEditor As IEditor
    ''' <summary>
    ''' Help topic read from the framework configuration in OnClick, falling back to the caption; it
    ''' is passed to the dialog and to the parameter list.
    ''' </summary>
    Private m_sHelpTopic As String
    ''' <summary>
    ''' Error text set by LeveeElevationWk and shown by LeveeElevationWp when not silent;
    ''' LeveeElevationWp clears it before each run.
    ''' </summary>
    Private m_err As String
    Private m_lErr As Integer

    Private m_ApConfig As ApConfig

    ''' <summary>
    ''' Dialog recreated on every run of LeveeElevationWp; LeveeElevationWk fills its elevation
    ''' boxes and reads txtElevation, FormOK and UserCancelled after ShowDialog.
    ''' </summary>
    Private m_pForm As frmLevee
    ''' <summary>
    ''' Created in OnClick; LeveeElevationWk uses it to build the red click marker.
    ''' </summary>
    Private m_pUtils As ESRI.APWR.ApFramework.ApUtilsGen

    ''' <summary>
    ''' Copied from the dialog's UserCancelled after each ShowDialog.
    ''' </summary>
    Private m_bCancelled As Boolean

    ''' <summary>
    ''' Active view and graphics container captured in OnClick; the click marker is added to
    ''' m_GraphCon and the view is refreshed through m_pActiveView.
    ''' </summary>
    Private m_pActiveView As IActiveView
    Private m_Cur As IMouseCursor
    Private m_GraphCon As IGraphicsContainer
    Private m_DispTrans As IDisplayTransformation
    ''' <summary>
    ''' Screen pixel position of the last left click, set in OnMouseDown before the workflow starts
    ''' and converted to map coordinates in LeveeElevationWk.
    ''' </summary>
    Private m_X As Integer
    Private m_Y As Integer
    Public m_lElevation As Integer
    Public m_l As Integer
    ''' <summary>
    ''' Layers whose selections ClearSelection clears; while it is Nothing, ClearSelection does
    ''' nothing.
    ''' </summary>
    Private m_pLayerCol As Collection

    ''' <summary>
    ''' Title for message boxes, set in OnClick.
    ''' </summary>
    Private m_sTitle As String   'event default Window title
''' <summary>
''' Sets the tool's caption, category, tooltip, name and help ID, and takes image 4 from the
''' resource form's image list as its 16x16 bitmap; any failure is shown as a warning, but the tool
''' object is still created.
''' </summary>
Public Sub New()
    MyBase.New()
    Try
        MyBase.m_caption = "Assign Levee Elevation"
        MyBase.m_category = "GeoRasNet"
        MyBase.m_message = "Assign Levee Elevation"
        MyBase.m_toolTip = "Assign Levee Elevation"
        MyBase.m_name = "Assign Levee Elevation"
        MyBase.m_helpID = 53
        ' The help file name is read from the shared configuration when the tool is constructed.
        MyBase.m_helpFile = GeoRasNetConfig.g_sHelpFileName
        'Load the bitmap that represents the control, the bitmap should be 16x16
        Dim fResources As New frmResource
        MyBase.m_bitmap = CType(fResources.ImgPictures.Images(4), Bitmap)
        MyBase.m_bitmap.MakeTransparent()
    Catch ex As Exception
        MsgBox("ApTool construction failure: " + ex.Message, MsgBoxStyle.OkOnly Or MsgBoxStyle.Exclamation, "Warning")
    End Try

End Sub

''' <summary>
''' Accepts the hook only when it is an ArcMap application; for any other host m_pApp stays Nothing,
''' and the later m_pApp.Document call in OnClick raises an exception that its handler shows.
''' </summary>
Public Overrides Sub OnCreate(ByVal hook As Object)
        Try
            If TypeOf hook Is IMxApplication Then
                m_pApp = hook
                m_pMXDoc = m_pApp.Document
                GeoRasNetConfig.initConfig("TelnoVik.xml", False, "Ap", 0, "")
                End If
            Catch ex As Exception
                MsgBox("ApTool creation failure: " + ex.Message, MsgBoxStyle.OkOnly Or MsgBoxStyle.Exclamation, "Warning")
        End Try
    End Sub

    ''' <summary>
    ''' Runs when the tool is chosen; the fields it sets (editor, utilities, active view, graphics
    ''' container, title) are the ones later clicks depend on.
    ''' </summary>
    Public Overrides Sub OnClick()
        Try
            Try
                Dim bEditOn As Boolean
                GeoRasNetConfig.initConfig("TelnoVik.xml", False, "Ap", 0, "")
                m_pMXDoc = CType(m_pApp.Document, IMxDocument)
                m_pMap = m_pMXDoc.FocusMap
                ' When the document is not saved, the method leaves before the editor, utilities
                ' and view fields below are set.
                bEditOn = ESRI.APWR.ApFramework.ApConfigWork.apProgMgr.pUtils.IsDocumentSaved(m_pApp, "Please save the ArcMap document before continuing.", m_toolTip, False)
                If bEditOn = False Then
                    Exit Sub
                End If
                m_pEditor = ESRI.APWR.ApFramework.ApConfigWork.Editor
                m_pUtils = New ESRI.APWR.ApFramework.ApUtilsGen
                ' Reloads the XML configuration only when it is flagged as not loaded.
                If GeoRasNetConfig.g_bXmlLoaded = False Then
                    GeoRasNetConfig.initConfig("TelnoVik.xml", False, "Ap", 0, "")
                End If
                ' A missing program manager leaves through Error_Handler without any message.
                If ESRI.APWR.ApFramework.ApConfigWork.pApProgMgr Is Nothing Then GoTo Error_Handler
                ' Looks up the help-topic parameter of the "AssignLeveeElevation" function in this
                ' module's configuration node; an empty result falls back to the caption on the
                ' next line.
                m_sHelpTopic = ESRI.APWR.ApFramework.ApConfigWork.pApProgMgr.GetFunctionParam(ApConfig.ConfigNodeName(""), "AssignLeveeElevation", ESRI.APWR.ApFramework.ApConfigWork.pApProgMgr.GetResString(ESRI.APWR.ApFramework.ApConfigWork.ApKeyConstants.eHelpTopic), "", "")
                m_sHelpTopic = IIf(m_sHelpTopic = "", Me.m_caption, m_sHelpTopic)

                m_sTitle = "Assign RiverCode/ReachCode"
                ' Any edit session still open is closed here, keeping or discarding edits as the
                ' user chooses, because LeveeElevationWk opens its own session on the levee points
                ' workspace.
                If m_pEditor.EditState = esriEditState.esriStateEditing Then
                    If MsgBox("Do you want to save edits?", MsgBoxStyle.YesNo, m_sTitle) = MsgBoxResult.Yes Then
                        m_pEditor.StopEditing(True)
                    Else
                        m_pEditor.StopEditing(False)
                    End If
                End If
                m_pActiveView = m_pMXDoc.ActiveView
                m_GraphCon = m_pActiveView.GraphicsContainer
                GeoRasNetConfig.g_blnCancel = False
                Exit Sub
Error_Handler:
                Exit Sub
            Catch ex As Exception
                ESRI.APWR.ApFramework.ApConfigBasic.ShowMsg(Me.m_caption + " activation failure:" + vbCrLf + Me.GetType.ToString + vbCrLf + ex.ToString, MsgBoxStyle.OkOnly, "", False, -1)
            End Try
        Finally

        End Try
    End Sub

    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            'Add your own logic here to decide whether the control is
            'enabled or disabled Return false if disabled.
            Return True
        End Get
    End Property


    ''' <summary>
    ''' Returns 0 from the property; the mouse handlers set cursor 3 themselves while debugging is
    ''' off.
    ''' </summary>
    Public Overrides ReadOnly Property Cursor() As Integer
        Get
            Return 0
        End Get
    End Property

    ''' <summary>
    ''' Sets the base class's m_deactivate flag and returns True, so ArcMap may switch to another
    ''' tool.
    ''' </summary>
    Public Overrides Function Deactivate() As Boolean
        m_deactivate = True
        Return True
    End Function

    ''' <summary>
    ''' The right button (2) returns at once; the left button (1) clears selections, records the
    ''' position and runs the whole workflow; other buttons only set the cursor.
    ''' </summary>
    Public Overrides Sub OnMouseDown(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
        Try
            If Button = 2 Then Return
            If GeoRasNetConfig.g_iRunDebug = DebugFlag.DebugOff Then
                m_Cur = New MouseCursorClass
                m_Cur.SetCursor(3)
            End If
            If Button = 1 Then
                ClearSelection()
                m_X = X
                m_Y = Y
                Dim lError As Integer
                ' The status code is ignored here; passing 0 makes LeveeElevationWp show failures
                ' in message boxes.
                lError = LeveeElevationWp(0)
            End If
            Return
        Catch ex As Exception
            MsgBox(Err.Number & " " & Err.Description, , "clsToolRiverReachID.OnMouseDown")
        End Try
    End Sub

    ''' <summary>
    ''' Keeps cursor 3 in place while the mouse moves with debugging off; exceptions are swallowed
    ''' so mouse motion never raises a message.
    ''' </summary>
    Public Overrides Sub OnMouseMove(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
        Try
            If GeoRasNetConfig.g_iRunDebug = DebugFlag.DebugOff Then
                m_Cur = New MouseCursorClass
                m_Cur.SetCursor(3)
            End If
        Catch ex As Exception
        End Try
    End Sub

    Public Overrides Sub OnMouseUp(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
    End Sub

#Region " AoTool private methods"

    ''' <summary>
    ''' Escape only triggers a full refresh of the focus map's view.
    ''' </summary>
    Public Overrides Sub OnKeyDown(ByVal keyCode As Integer, ByVal Shift As Integer)
        ITool_OnKeyDown(keyCode, Shift)
    End Sub

    Private Sub ITool_OnKeyDown(ByVal keyCode As Integer, ByVal Shift As Integer)
        If (keyCode = System.Windows.Forms.Keys.Escape) Then
            DeactivateTool()
        End If
    End Sub

    Private Sub DeactivateTool()
        ' The focus map object also implements IActiveView, so the assignment casts it to refresh
        ' the whole map.
        Dim pAV As IActiveView = m_pMap
        pAV.Refresh()
    End Sub

    ''' <summary>
    ''' Mirrors the setup in OnClick without the saved-document check; any runtime error is shown as
    ''' number and description.
    ''' </summary>
    Private Sub Init(ByVal hook As Object)
        On Error GoTo Error_Handler
        m_pApp = hook
        'find the active view
        m_pMXDoc = CType(m_pApp.Document, IMxDocument)
        m_pMap = m_pMXDoc.FocusMap
        m_pEditor = ESRI.APWR.ApFramework.ApConfigWork.Editor
        If GeoRasNetConfig.g_bXmlLoaded = False Then
            GeoRasNetConfig.initConfig("TelnoVik.xml", False, "Ap", 0, "")
        End If
        Exit Sub
Error_Handler:
        MsgBox(Err.Number & ", " & Err.Description)
    End Sub

    ''' <summary>
    ''' Builds parallel descriptor lists for the three inputs, asks the framework to resolve them
    ''' into ApLayers, runs LeveeElevationWk and reports its status; returns 0 on success or when
    ''' layer resolution fails without a runtime error, otherwise LeveeElevationWk's status.
    ''' </summary>
    Public Function LeveeElevationWp(ByVal isilent As Integer) As Integer
        On Error GoTo Error_Handler
        Dim sMessage As String
        Dim iErr As Integer
        Dim lReturnError As Integer
        Dim vValue As Object
        Dim sWkFields As String
        Dim sTitle As String
        Dim sLayers As String
        Dim iRiverType As Integer
        Dim pTextFile As StreamReader
        Dim sFileName As String
        Dim iIndex As Integer
        Dim sLine As String
        Dim sFileNames As String
        Dim pLayersAdo As ESRI.APWR.ApFramework.dCollection
        Dim pApLayers As ESRI.APWR.ApFramework.ApLayers
        Dim sTemp As String
        Dim sFields As String
        Dim sDefaultExtensions As String
        Dim sDefaultFolders As String
        Dim sValidateExists As String
        Dim sDesc As String
        Dim sDisplayNames As String

        ' lReturnError is still 0 here, so a missing framework returns 0 after the message.
        If ESRI.APWR.ApFramework.ApConfigWork.pApProgMgr Is Nothing Then
            MsgBox("ApFramework is not loaded, load the framework and try again!")
            Return lReturnError
        End If
        Call MiscUtil.GetPreProTerrainOptions()
        ' Both branches list the inputs in the same order (Levees, LeveePoints, then the TIN or
        ' DEM terrain), and every comma list passed to Layers2ArrayList must keep that order and
        ' three entries.
        If GeoRasNetConfig.g_bIsTINPrePro Then
            sLayers = "Levees" & _
                         ",LeveePoints" & _
                         ",TerrainTin"
            sWkFields = "1" & _
                        ",0" & _
                        ",1"
            sFileNames = "0" & _
                        ",5" & _
                        ",0"
        Else
            sLayers = "Levees" & _
                         ",LeveePoints" & _
                         ",TerrainDEM"
            sWkFields = "1" & _
                        ",0" & _
                        ",1"
            sFileNames = "0" & _
                        ",5" & _
                        ",0"
        End If
        If GeoRasNetConfig.g_bIsTINPrePro Then
            ' Overwrites the lists above with the full descriptor set; between the TIN and DEM
            ' cases the field entry for the terrain input differs (4 against 1), along with its
            ' name, description and display name.
            sFields = "0,0,4"
            sDefaultExtensions = "3,1,7"
            sDefaultFolders = ""
            sValidateExists = "False,False,False"
            sDesc = "Levees,LeveePoints,TerrainTin"
            sDisplayNames = "Levee Alignment,Levee Points,Terrain TIN"
            sLayers = "Levees,LeveePoints,TerrainTin"
        Else
            sFields = "0,0,1"

            sDefaultExtensions = "3,1,7"
            sDefaultFolders = ""
            sValidateExists = "False,False,False"
            sDesc = "Levees,LeveePoints,TerrainDEM"
            sDisplayNames = "Levee Alignment,Levee Points,Terrain DEM"
            sLayers = "Levees,LeveePoints,TerrainDEM"
        End If
        Dim pArrFields As System.Collections.ArrayList
        Dim pArrParams As System.Collections.ArrayList
        ' Each position in the comma lists describes the same input; sLayers is passed both as the
        ' first and the last argument.
        pArrFields = MiscUtil.Layers2ArrayList(sLayers, _
                    sWkFields, _
                    sFileNames, _
                    sFields, _
                    sDefaultExtensions, _
                    sDefaultFolders, _
                    sValidateExists, _
                    sDesc, _
                    sDisplayNames, _
                    sLayers)
        Dim pCol As Collection
        ' Used as the message-box title for every report in this method.
        Dim sFunctionName As String = "Profile Completion"
        Dim sFullMname As String = ESRI.APWR.ApFramework.ApConfigWork.pApProgMgr.GetElementName(ESRI.APWR.ApFramework.ApConfigWork.pApProgMgr.pMxDoc.FocusMap)
        Dim sCurModule As String = CStr(0)
        pArrParams = MiscUtil.Params2ArrayList(sFunctionName, _
          TelnoVik.GeoRasNetConfig.g_sHelpFileName, _
            Me.m_sHelpTopic, _
            sCurModule, _
            sFullMname, _
            ApConfig.ConfigNodeName(""))
        ' Each entry names a layer tag and a field tag followed by options and names;
        ' LeveeElevationWk looks up Elevation, LeveeID and ProfileM on LeveePoints and HydroID on
        ' Levees by these tags, so the tags here must match those lookups.
        pCol = New Collection
        With pCol
            .Add(Item:="LeveePoints, LeveeID, 0, 1, 8, 0, 0, LeveeID, LeveeID, LeveeID")
            .Add(Item:="LeveePoints, Elevation, 0, 2, 8, 3, 0, Elevation, Elevation, Elevation")
            .Add(Item:="LeveePoints, ProfileM, 0, 2, 13, 4, 0, ProfileM, Station, ProfileM")
            .Add(Item:="Levees, HydroID, 1, 1, 8, 0, 0, HydroID, HydroID, HydroID")
        End With
        Dim oParamCol As New ESRI.APWR.ApFramework.dCollection
        ' Only one dialog instance exists at a time; the one from the previous click is disposed
        ' before a new one is built.
        If Not m_pForm Is Nothing Then m_pForm.Dispose()
        m_pForm = New frmLevee
        m_pForm.FormHelpFile = TelnoVik.GeoRasNetConfig.g_sHelpFileName
        m_pForm.FormHelpTopic = Me.m_sHelpTopic


        ' The returned collection holds the resolved ApLayers at index 0 and, when resolution
        ' failed, an error object at index 1.
        pLayersAdo = MiscUtil.GetApLayersByWrapper(ESRI.APWR.ApFramework.ApConfigWork.pApProgMgr, _
             pArrFields, _
             pArrParams, _
             pCol, _
             Nothing, _
             Nothing)

        ' Three outcomes: no collection at all, a collection without layers (its error is shown
        ' unless its Message is "20000"), or layers that are passed to LeveeElevationWk.
        If pLayersAdo Is Nothing Then
            sTemp = "Problem with input themes.  Operation cancelled!"
        Else
            pApLayers = pLayersAdo.GetValue(0)
            If pApLayers Is Nothing Then
                sTemp = "Problem with input themes.  Operation cancelled!"
                GeoRasNetConfig.g_oAppErr = pLayersAdo.GetValue(1)
                If Not GeoRasNetConfig.g_oAppErr Is Nothing Then
                    If GeoRasNetConfig.g_oAppErr.Message <> CStr(20000) Then
                        Dim sErrDesc As String = GeoRasNetConfig.g_oAppErr.ToString()
                        MsgBox(sErrDesc & " " & sTemp, , sFunctionName)
                    End If
                End If
            Else
                m_err = ""
                lReturnError = LeveeElevationWk(ESRI.APWR.ApFramework.ApConfigWork.pApProgMgr, pApLayers, sFunctionName)
                ' Status 20000 and silent mode suppress messages, status 0 means success with
                ' nothing to show, and any other status shows m_err.
                If lReturnError <> 20000 Then
                    If isilent = 0 Then
                        If lReturnError = 0 Then
                        Else
                            MsgBox(m_err, , sFunctionName)
                        End If
                    End If
                End If
            End If
            ' Both inner branches return here, so only the case of a missing collection goes on to
            ' the error handler call below.
            Return lReturnError
        End If
        ' Control then falls through into Error_Handler, which returns lReturnError, still 0 on
        ' this path.
        GeoRasNetConfig.ApErrorHandler(20001, "LeveeElevation", sTemp)
Error_Handler:
        ' Also reached by any runtime error under On Error; a pending application error shows
        ' Err.Description unless its Message is "20000", otherwise the number and description are
        ' shown.
        LeveeElevationWp = lReturnError
        If Not GeoRasNetConfig.g_oAppErr Is Nothing Then
            If GeoRasNetConfig.g_oAppErr.Message <> CStr(20000) Then
                Dim sErrDesc As String = Err.Description
                MsgBox(sErrDesc, MsgBoxStyle.OkOnly, sFunctionName)
            End If
        Else
            MsgBox(Err.Number & ", " & Err.Description, MsgBoxStyle.OkOnly, sFunctionName)
        End If
        Exit Function
    End Function

    '-----------------------------------------------------------------------------
    Private Function LeveeElevationWk(ByVal pApProgMgr As ESRI.APWR.ApFramework.ApProgworkMgr, _
    ByVal cApLayers As ESRI.APWR.ApFramework.ApLayers, _
    ByVal sTitle As String) As Integer
        ' Validation failures set status 20003 and a message, then jump to Error_Processing, which
        ' hands both to ApErrorHandler before the shared cleanup at ErrorHandler.
        Dim sMessage, sLeveeID As String
        Dim pApLayer As ESRI.APWR.ApFramework.ApLayer
        Dim i As Integer
        On Error GoTo ErrorHandler
        Dim pCursor As IMouseCursor
        Dim pGraphContainer As IGraphicsContainer
        Dim lrCntRa As Long
        Dim iCurLayerIndex As Integer
        Dim lStatusCode As Integer
        Dim sValue As String

        Dim pQueryFilter As ESRI.ArcGIS.Geodatabase.IQueryFilter
        Dim pFeatCur As IFeatureCursor
        Dim pFeatureClass As IFeatureClass
        Dim pFeatureClassTag As IFeatureClass

        Dim pApFieldLev As ESRI.APWR.ApFramework.ApField
        Dim pApFieldHydroID As ESRI.APWR.ApFramework.ApField
        Dim pApFieldProfM As ESRI.APWR.ApFramework.ApField
        Dim pApFieldID As ESRI.APWR.ApFramework.ApField
        Dim iLevFieldIndex As Integer
        Dim iProfMFieldIndex As Integer
        Dim iIDFieldIndex As Integer
        Dim pApLayerLev As ESRI.APWR.ApFramework.ApLayer 'levee points layer
        Dim pApLayerRa As ESRI.APWR.ApFramework.ApLayer

        Dim pFeatureLayerLev As ESRI.ArcGIS.Carto.IFeatureLayer
        Dim pApLayerTer As ESRI.APWR.ApFramework.ApLayer
        Dim pApLayerTag As ESRI.APWR.ApFramework.ApLayer
        Dim pTinLayer As ESRI.ArcGIS.Carto.ITinLayer
        Dim pRasterLayer As ESRI.ArcGIS.Carto.IRasterLayer
        Dim pGeoDataSet As ESRI.ArcGIS.Geodatabase.IGeoDataset
        Dim pRas As ESRI.ArcGIS.Geodatabase.IRaster
        Dim pSurface As ESRI.ArcGIS.Geodatabase.ISurface
        Dim pRasterSurfaceTer As ESRI.ArcGIS.Analyst3D.IRasterSurface
        Dim pDataset As ESRI.ArcGIS.Geodatabase.IDataset
        Dim pWksTIN As ESRI.ArcGIS.Geodatabase.IWorkspace
        Dim pMxdoc As IMxDocument
        Dim pMxApp As IMxApplication
        Dim pDisplay As IDisplay
        Dim pCenterDisplayTrans As IDisplayTransformation
        Dim pMapPoint As IPoint
        Dim pTopoOperator As ITopologicalOperator
        Dim pSearchGeometry As IGeometry
        Dim pFeat As IFeature
        Dim pNewFeat As IFeature
        Dim pRasterBandCol As ESRI.ArcGIS.DataSourcesRaster.IRasterBandCollection
        Dim pSpatialFilter As ISpatialFilter
        Dim pFeatureSelection As IFeatureSelection

        Dim pFeatureLayerTag As IFeatureLayer
        Dim pRasterLayerTer As IRasterLayer
        Dim iFieldIndex As Integer

        Dim pIMap As IMap

        Dim pElement As IElement
        Dim rgbRed As IColor
        Dim sElementName As String

        Dim pFeatureSnapAgent As IFeatureSnapAgent
        Dim pParameters As IArray
        Dim pCurve As ICurve
        Dim pOutPoint As IPoint
        Dim dProfM As Double
        Dim dDistFromCurve As Double
        Dim bRightSide As Boolean
        Dim vValue As Object
        Dim pSnapEnv As ISnapEnvironment
        ' Cursor 2 is shown while the work runs, only when debugging is off.
        If GeoRasNetConfig.g_iRunDebug = DebugFlag.DebugOff Then
            pCursor = New MouseCursorClass
            pCursor.SetCursor(2)
        End If
        If cApLayers Is Nothing Then
            lStatusCode = 20003
            sMessage = "Problem with the input layers,Operation cancelled!"
            GoTo Error_Processing
        End If
        If cApLayers.Count = 0 Then
            lStatusCode = 20003
            sMessage = "Problem with input layers,Operation cancelled!"
            GoTo Error_Processing
        End If
        ' At a framework debug level above 0, a numbered description of every resolved layer is
        ' shown before any work is done.
        If pApProgMgr.pUtils.ProgDebugLevel > 0 Then
            For Each pApLayer In cApLayers.Values
                iCurLayerIndex = iCurLayerIndex + 1
                sMessage = sMessage & "Layer" & CStr(iCurLayerIndex) & "=" & pApLayer.TagName & vbCrLf
                sMessage = sMessage & pApLayer.ToString("  ") & vbCrLf
            Next
            MsgBox(sMessage, vbOKOnly, sTitle)
        End If
        ' LeveePoints is the point class that receives the new feature; Levees holds the lines
        ' that are searched and that supply HydroID and the station.
        pApLayerLev = cApLayers.GetApLayerByTagName("LeveePoints")
        pFeatureLayerLev = pApLayerLev.pLayer
        pFeatureClass = pFeatureLayerLev.FeatureClass
        pApLayerTag = cApLayers.GetApLayerByTagName("Levees")
        pFeatureLayerTag = pApLayerTag.pLayer
        pFeatureClassTag = pFeatureLayerTag.FeatureClass
        pApFieldLev = pApLayerLev.Fields.GetApFieldByTagName("Elevation")
        pApFieldID = pApLayerLev.Fields.GetApFieldByTagName("LeveeID")
        pApFieldProfM = pApLayerLev.Fields.GetApFieldByTagName("ProfileM")
        pApFieldHydroID = pApLayerTag.Fields.GetApFieldByTagName("HydroID")
        If pApFieldLev Is Nothing Or pApFieldID Is Nothing Or pApFieldProfM Is Nothing Or _
              pApFieldHydroID Is Nothing Then
            m_err = "Problem with the field definition, operation cancelled!"
            lStatusCode = 20003
            GoTo Error_Processing
        End If

        ' FindField returns -1 for a missing field, which the check below turns into status 20003.
        iLevFieldIndex = pFeatureClass.FindField(pApFieldLev.Name)
        iIDFieldIndex = pFeatureClass.FindField(pApFieldID.Name)
        iProfMFieldIndex = pFeatureClass.FindField(pApFieldProfM.Name)
        iFieldIndex = pFeatureClassTag.FindField(pApFieldHydroID.Name)
        If iLevFieldIndex < 0 Or iIDFieldIndex < 0 Or iProfMFieldIndex < 0 Or iFieldIndex < 0 Then
            m_err = "Problem with the field definition, Operation cancelled!"
            lStatusCode = 20003
            GoTo Error_Processing
        End If

        'Instantiate a Tin layer and get its dataset

        If GeoRasNetConfig.g_bIsTINPrePro Then
            ' A TIN dataset is used directly as the surface, while the DEM branch wraps the
            ' raster's first band in a RasterSurface, so both give one ISurface for GetElevation.
            pApLayerTer = cApLayers.GetApLayerByTagName("TerrainTin")
            pTinLayer = pApLayerTer.pLayer
            pGeoDataSet = pTinLayer.Dataset
            pSurface = pGeoDataSet
        Else
            pApLayerTer = cApLayers.GetApLayerByTagName("TerrainDEM")
            pRasterLayer = pApLayerTer.pLayer
            pRas = pRasterLayer.Raster
            pRas = pRasterLayer.Raster
            pRasterSurfaceTer = New ESRI.ArcGIS.Analyst3D.RasterSurfaceClass
            pRasterBandCol = pRas
            pRasterSurfaceTer.RasterBand = pRasterBandCol.Item(0)
            pSurface = pRasterSurfaceTer
        End If
        ' Editing starts on the workspace of the levee points class so the new point can be
        ' created and stored; OnClick has already closed any earlier session.
        pDataset = pFeatureClass
        pWksTIN = pDataset.Workspace

        m_pEditor.StartEditing(pWksTIN)

        pMxApp = m_pApp
        pMxdoc = m_pApp.Document

        pIMap = m_pMap

        ' A snap agent for the levee lines' boundaries is installed with pixel tolerance; the list
        ' of agents is cleared first and cleared again on every exit path.
        pFeatureSnapAgent = New FeatureSnapClass
        pFeatureSnapAgent.FeatureClass = pFeatureClassTag
        pFeatureSnapAgent.HitType = esriGeometryHitPartType.esriGeometryPartBoundary
        pSnapEnv = m_pEditor

        pSnapEnv.SnapToleranceUnits = esriSnapToleranceUnits.esriSnapTolerancePixels

        pSnapEnv.ClearSnapAgents()
        pSnapEnv.AddSnapAgent(pFeatureSnapAgent)

        ' Converts the clicked screen pixel into map coordinates through the focus screen's
        ' display transformation.
        pDisplay = pMxApp.Display.FocusScreen
        pCenterDisplayTrans = pDisplay.DisplayTransformation
        pMapPoint = pCenterDisplayTrans.ToMapPoint(m_X, m_Y)
        pTopoOperator = pMapPoint
        ' The search area is a disk around the click whose radius is the document's search
        ' tolerance; levees that intersect it are candidates.
        pSearchGeometry = pTopoOperator.Buffer(pMxdoc.SearchTolerance)

        pFeatureSelection = pFeatureLayerTag
        pSpatialFilter = New ESRI.ArcGIS.Geodatabase.SpatialFilter
        With pSpatialFilter
            .Geometry = pSearchGeometry
            .GeometryField = "SHAPE"
            .SpatialRel = ESRI.ArcGIS.Geodatabase.esriSpatialRelEnum.esriSpatialRelIntersects
        End With

        ' Only the first feature the cursor returns is used, so when several levees fall within
        ' tolerance one of them is picked without ranking; the cursor is released at once.
        pFeatCur = pFeatureClassTag.Search(pSpatialFilter, False)
        pFeat = pFeatCur.NextFeature
        If Not (pFeatCur Is Nothing) Then
            MiscUtil.ReleaseComObject(pFeatCur)
            pFeatCur = Nothing
        End If

        If pFeat Is Nothing Then
            m_err = "No levee feature found within snapping tolerance!"
            lStatusCode = 20003
            GoTo Error_Processing
        End If

        ' A red circle marker of size 4 marks the click; older elements named "Feature" are
        ' deleted before the new one gets that name, so the new marker survives the deletion and
        ' any earlier marker is removed.
        rgbRed = m_pUtils.GetRGBColor(255, 0, 0)
        pElement = m_pUtils.CreateMarkerElement2(pMapPoint, rgbRed, 4, esriSimpleMarkerStyle.esriSMSCircle)
        If Not pElement Is Nothing Then
            m_GraphCon.AddElement(pElement, 0)
            Me.DeleteElementsByName(m_GraphCon, "Feature")
            Me.SetElementName(pElement, "Feature")
        End If

        m_pActiveView.Refresh()
        m_pForm.txtElevation.Text = ""

        ' IsVoidZ catches points where the surface has no value, such as outside the TIN or on
        ' NoData cells.
        pMapPoint.Z = pSurface.GetElevation(pMapPoint)
        If pSurface.IsVoidZ(pMapPoint.Z) = False Then
            ' FormatNumber rounds to three decimals, so 12.34567 is shown as 12.346; an empty
            ' result falls back to the unrounded value.
            sValue = FormatNumber(pMapPoint.Z)
            If sValue = "" Then
                m_pForm.txtTerrainElev.Text = CStr(pMapPoint.Z)
                m_pForm.txtElevation.Text = CStr(pMapPoint.Z)
            Else
                m_pForm.txtTerrainElev.Text = sValue
                m_pForm.txtElevation.Text = sValue
            End If
        Else
            MsgBox("Selected point has invalid elevation.", vbInformation, m_sTitle)
            ' Leaving through the shared cleanup returns 0, which LeveeElevationWp treats as
            ' success and reports nothing.
            GoTo ErrorHandler
        End If
        ' The dialog is modal; the user may edit txtElevation, while txtTerrainElev keeps the
        ' sampled value.
        m_pForm.ShowDialog()
        m_bCancelled = m_pForm.UserCancelled
        ' When the dialog is not confirmed, the marker and the levee selection are removed, the
        ' edit session is discarded and the function returns 0, which LeveeElevationWp reports as
        ' nothing.
        If m_pForm.FormOK = False Then
            pFeatureSelection = pFeatureLayerTag
            pFeatureSelection.Clear()
            Me.DeleteElementsByName(m_GraphCon, "Feature")
            If m_pEditor.EditState = esriEditState.esriStateEditing Then
                m_pEditor.StopEditing(False)
            End If
            m_pActiveView.Refresh()
            Exit Function
        End If

        ' With asRatio False, dProfM is the distance along the levee from its start to the nearest
        ' point, without extending past its ends; a click nearest the point 250 units along a
        ' 1000-unit levee gives 250, not 0.25.
        pCurve = pFeat.Shape
        pCurve.QueryPointAndDistance(esriSegmentExtension.esriNoExtension, pMapPoint, False, _
          pOutPoint, dProfM, dDistFromCurve, bRightSide)

        pNewFeat = pFeatureClass.CreateFeature

        ' The new point takes the clicked location with its sampled Z, not the nearest point on
        ' the levee returned in pOutPoint.
        pNewFeat.Shape = pMapPoint
        vValue = m_pForm.txtElevation.Text
        If IsNumeric(vValue) Then
            pNewFeat.Value(iLevFieldIndex) = CDbl(vValue)
            pNewFeat.Value(iProfMFieldIndex) = dProfM
            ' Concatenation turns a null HydroID into an empty string, which is caught as a
            ' missing HydroID.
            sLeveeID = sLeveeID & pFeat.Value(iFieldIndex)
            If sLeveeID = "" Then
                m_err = "HydroID not assigned to Levee feature OID " & pFeat.OID
                lStatusCode = 20003
                GoTo Error_Processing
            End If
            pNewFeat.Value(iIDFieldIndex) = pFeat.Value(iFieldIndex)
            ' The stored feature is committed when the session is saved below.
            pNewFeat.Store()
        Else
            m_err = "Invalid elevation value!"
            lStatusCode = 20003
            GoTo Error_Processing
        End If
        pFeatureSelection = pFeatureLayerTag
        pFeatureSelection.Clear()
        Me.DeleteElementsByName(m_GraphCon, "Feature")
        m_pActiveView.Refresh()
        ' Err.Number is normally 0 here, so a completed run returns 0 as success.
        LeveeElevationWk = Err.Number
        m_pEditor.StopEditing(True)
        If Not pSnapEnv Is Nothing Then
            pSnapEnv.ClearSnapAgents()
        End If
        Exit Function

Error_Processing:
        GeoRasNetConfig.ApErrorHandler(lStatusCode, "LeveeElevationWk", m_err)
ErrorHandler:
        If Not (pFeatCur Is Nothing) Then
            MiscUtil.ReleaseComObject(pFeatCur)
            pFeatCur = Nothing
        End If
        If Not pSnapEnv Is Nothing Then
            pSnapEnv.ClearSnapAgents()
        End If
        ' After ApErrorHandler the method returns lStatusCode and keeps any message set earlier;
        ' without an application error, a runtime error supplies both the text and the returned
        ' number.
        If Not GeoRasNetConfig.g_oAppErr Is Nothing Then
            If GeoRasNetConfig.g_oAppErr.Message <> CStr(20000) Then
                Dim sErrDesc As String = Err.Description
                If m_err = "" Then
                    m_err = sErrDesc
                End If
            End If
            LeveeElevationWk = lStatusCode
        Else
            m_err = Err.Number & ", " & Err.Description
            LeveeElevationWk = Err.Number
        End If
        ' Any edit session left open on an error path is discarded, so a partly built feature is
        ' never saved.
        If m_pEditor.EditState = esriEditState.esriStateEditing Then
            m_pEditor.StopEditing(False)
        End If
        ' Clearing the shared error keeps the next run from seeing this run's failure.
        GeoRasNetConfig.g_oAppErr = Nothing
        pFeatureSelection = pFeatureLayerLev
        pFeatureSelection.Clear()
        Me.DeleteElementsByName(m_GraphCon, "Feature")
        m_pActiveView.Refresh()
    End Function
    '-----------------------------------------------------------------------------
    Private Sub RefreshView(ByVal pMap As ESRI.ArcGIS.Carto.IMap, _
 ByVal pTargetLayer As ESRI.ArcGIS.Carto.IFeatureLayer)
        Dim pView As IActiveView
        Dim pFeatSelection As ESRI.ArcGIS.Carto.IFeatureSelection
        ' The geo-selection phase is refreshed both before and after clearing, so the old
        ' selection disappears from the screen.
        pView = pMap
        If Not pTargetLayer Is Nothing Then
            pFeatSelection = pTargetLayer
            pView.PartialRefresh(ESRI.ArcGIS.Carto.esriViewDrawPhase.esriViewGeoSelection, Nothing, Nothing)
            pFeatSelection.Clear()
            pView.PartialRefresh(ESRI.ArcGIS.Carto.esriViewDrawPhase.esriViewGeoSelection, Nothing, Nothing)
        End If
    End Sub
    Private Sub ClearSelection()
        Dim i As Integer
        Dim pFeatureLayer As IFeatureLayer
        Dim pFeatureSelection As ESRI.ArcGIS.Carto.IFeatureSelection
        If m_pLayerCol Is Nothing Then
            Exit Sub
        End If
        With m_pLayerCol
            ' Collection indexes run from 1 to Count; each item must be a feature layer that
            ' supports IFeatureSelection.
            For i = 1 To .Count
                pFeatureLayer = .Item(i)
                pFeatureSelection = pFeatureLayer
                pFeatureSelection.Clear()
            Next i
        End With
        m_pActiveView.PartialRefresh(ESRI.ArcGIS.Carto.esriViewDrawPhase.esriViewGeoSelection, Nothing, Nothing)
    End Sub
    ''' <summary>
    ''' Deletes every element whose name matches, ignoring case; the enumeration restarts from the
    ''' first element after each deletion, so with elements A, feature, Feature it deletes the
    ''' second, restarts, skips A and deletes the last.
    ''' </summary>
    Public Function DeleteElementsByName(ByVal pGraphContainer As ESRI.ArcGIS.Carto.IGraphicsContainer, ByVal sName As String)
        On Error GoTo Error_Processing
        Dim pElement As IElement
        Dim pElementProp As ESRI.ArcGIS.Carto.IElementProperties
        pGraphContainer.Reset()
        pElement = pGraphContainer.Next
        Do Until pElement Is Nothing
            pElementProp = pElement
            If UCase(pElementProp.Name) = UCase(sName) Then
                pGraphContainer.DeleteElement(pElement)
                pGraphContainer.Reset()
            End If
            pElement = pGraphContainer.Next
        Loop
        Exit Function
Error_Processing:
        MsgBox("error" & Err.Description)
    End Function
    ''' <summary>
    ''' Names an element through IElementProperties so DeleteElementsByName can find it later; any
    ''' failure is shown in a message box.
    ''' </summary>
    Public Function SetElementName(ByVal pElement As IElement, ByVal sName As String)
        On Error GoTo Error_Processing
        Dim pElementProp As ESRI.ArcGIS.Carto.IElementProperties
        pElementProp = pElement
        pElementProp.Name = sName
        Exit Function
Error_Processing:
        MsgBox("error" & Err.Description)
    End Function

    ''' <summary>
    ''' Rounds to three decimals without a plus sign, separators or zero padding; any failure
    ''' returns an empty string, which the caller replaces with the unformatted value.
    ''' </summary>
    Private Function FormatNumber(ByVal dValue As Double) As String
        On Error GoTo Error_Processing
        Dim pNumber As ESRI.ArcGIS.esriSystem.INumericFormat
        Dim pInumber As ESRI.ArcGIS.esriSystem.INumberFormat
        'Create a new NumericFormat object and store a pointer to the 
        ' INumericFormat interface.
        pNumber = New ESRI.ArcGIS.esriSystem.NumericFormatClass
        With pNumber
            .AlignmentOption = esriSystem.esriNumericAlignmentEnum.esriAlignLeft
            .RoundingOption = esriSystem.esriRoundingOptionEnum.esriRoundNumberOfDecimals
            .AlignmentWidth = 15
            .RoundingValue = 3
            .ShowPlusSign = False
            .UseSeparator = False
            .ZeroPad = False
        End With
        pInumber = pNumber
        FormatNumber = pInumber.ValueToString(dValue)
        Exit Function
Error_Processing:
        FormatNumber = ""
    End Function
#End Region

#End Region

End Class
