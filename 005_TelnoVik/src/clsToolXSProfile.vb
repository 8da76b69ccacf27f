' An ArcMap tool that turns a click on the map into a cross-section profile chart. OnCreate keeps
' the application, OnClick refreshes the document, map, editor and profile window, and OnMouseDown
' stores the clicked pixel and calls PlotCrossSectionWp. That method collects the cut-line and
' terrain layers through the framework wrapper and passes them to PlotCrossSectionWk.
' PlotCrossSectionWk finds the cut line under the click, samples elevations from a TIN or DEM
' surface and charts elevation against distance along the line. When the chart window raises its
' bank-point event, the stored distance and the last selected cut line become a new bank point
' feature.
Option Strict Off
Option Explicit On
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs


Imports ESRI.APWR.ApFramework
Imports ESRI.APWR.GISXDE
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.Analyst3D
Imports ESRI.ArcGIS.DataSourcesRaster
Imports System.Math

<ComClass(clsToolXSProfile.ClassId, clsToolXSProfile.InterfaceId, clsToolXSProfile.EventsId), _
 ProgId("TelnoVik.clsToolXSProfile")>
Public NotInheritable Class clsToolXSProfile
    Inherits BaseTool

#Region "COM GUIDs"
    Public Const ClassId As String = "ec816e2c-7b68-49db-bffe-260386dd37d9"
    Public Const InterfaceId As String = "9b203504-8655-49b5-9461-304261cde063"
    Public Const EventsId As String = "12382ef9-0db8-4af9-8ccd-c63358671cdf"
#End Region

#Region "Generated of  ArcGISTool Category Registration"
    <ComRegisterFunction(), ComVisible(False)> Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ArcGISCategoryRegistration(registerType)
    End Sub

    <ComUnregisterFunction(), ComVisible(False)> Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ArcGISCategoryUnregistration(registerType)
    End Sub

    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' The doubled braces in the format string are escapes, so the key ends in the GUID wrapped
        ' in literal braces, for example HKEY_CLASSES_ROOT\CLSID\{guid}, which is the CLSID key
        ' that MxCommands registers the tool under.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Register(regKey)
    End Sub

    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Unregister(regKey)
    End Sub
#End Region

    Private m_bCancelled As Boolean
    Private m_sHelpTopic As String

    Private m_pApp As IApplication
    Private m_pActiveView As IActiveView

    Private m_Cur As IMouseCursor

    Private m_GraphCon As IGraphicsContainer
    Private m_pMxDoc As IMxDocument
    Private m_pMap As IMap
    Private m_pEditor As IEditor
    Private m_DispTrans As IDisplayTransformation
    ''' <summary>
    ''' Pixel coordinates of the last left click, set in OnMouseDown and turned into a map point in
    ''' PlotCrossSectionWk.
    ''' </summary>
    Private m_X As Long
    Private m_Y As Long
    Public m_pTargetLayer As IFeatureLayer
    Private m_pLayerCol As Collection
    Private m_sTitle As String
    Private m_err As String
    Private m_bInService As Boolean

    Private m_pXSFeatureClass As IFeatureClass
    ''' <summary>
    ''' Field indexes in the cut-line feature class, looked up from the framework field names on
    ''' every plot. FindField returns -1 when a name is missing.
    ''' </summary>
    Private m_iRiverCode As Integer
    Private m_iReachCode As Integer
    Private m_iStation As Integer


    Private Const c_sModuleFileName As String = "D:\Programs\TelnoVik\Src\ArcMap\GeoRASTools\clsToolXSPlot.cls"


    Private m_pDockWinMgr As IDockableWindowManager
    Private m_pDockWin As ESRI.ArcGIS.Framework.IDockableWindow
    Private m_pBankPtFeatureClass As IFeatureClass
    ''' <summary>
    ''' The cut line found by the last plot. CreateBankPoints builds its bank point on this feature,
    ''' so a plot must have run before a bank point can be added.
    ''' </summary>
    Private m_pSelectedFeature As IFeature
    ''' <summary>
    ''' Set from the chart window's bank-point event and read by CreateBankPoints as a distance
    ''' along the selected cut line, not as a screen position.
    ''' </summary>
    Private m_XBank As Long
    Private m_YBank As Long

    Public g_bIsTINPrePro As Boolean

    Public WithEvents m_frmProfileWin As frmProfileWin

    Private GeoRasNetConfig As GeoRasNetConfig


    'Constructor
    Public Sub New()
        MyBase.New()
        Try
            'Base class properties
            m_caption = "Plot Cross Section"
            m_category = "GeoRasNet"
            m_message = "Plot Cross Section"
            m_toolTip = "Plot Cross Section"

            Dim res As New frmResource()
            ' Image 3 of the resource form's image list is used as the toolbar bitmap. A missing
            ' image ends up in the Catch and only shows a warning, so the tool is still built.
            m_bitmap = res.ImgPictures.Images.Item(3)
            m_bitmap.MakeTransparent()
        Catch ex As Exception
            MsgBox("ApCommand construction failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning")
        Finally

        End Try
    End Sub 'Sub New

    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try
            ' Only an ArcMap application hook keeps a reference. With any other hook m_pApp stays
            ' Nothing, and later calls through it fail.
            If TypeOf hook Is IMxApplication Then
                'Assign a reference to the current application
                m_pApp = CType(hook, IApplication)
                m_pMxDoc = m_pApp.Document
                GeoRasNetConfig.initConfig("TelnoVik.xml", False, "Ap", 0, "")

            End If
        Catch ex As Exception
            ApConfigBasic.ShowMsg("ApCommand creation failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning", False, -1)
        Finally

        End Try

    End Sub

    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides Sub OnClick()

        On Error GoTo L0

        ' The config is reloaded on each click as well as at creation, so settings changed since
        ' the tool was created apply to this session.
        GeoRasNetConfig.initConfig("TelnoVik.xml", False, "Ap", 0, "")
        'Change the mxdoc document to application document that may be different than the original one
        'when running multiple ARcMap
        m_pMxDoc = CType(m_pApp.Document, IMxDocument)

        m_pMap = m_pMxDoc.FocusMap


        ' The profile window is created once and reused across clicks. OnMouseDown builds a new
        ' one when the user has closed and disposed it.
        If m_frmProfileWin Is Nothing Then
            m_frmProfileWin = New frmProfileWin
            m_frmProfileWin.MyApplication = m_pApp

        End If
        ' Reset here and set True once PlotCrossSectionWk starts working.
        m_bInService = False

        m_pMxDoc = CType(m_pApp.Document, IMxDocument)

        m_pMap = m_pMxDoc.FocusMap

        m_pEditor = ApConfigWork.Editor

        If ApConfigWork.pApProgMgr Is Nothing Then
            MsgBox("Failed to read XML, failed to get global prog manager")
            Exit Sub
        End If
        ' The help topic comes from the PlotCrossSection function parameters in the config, with
        ' resource string 102 as the default. It is later passed to the layer dialog.
        m_sHelpTopic = ApConfigWork.pApProgMgr.GetFunctionParam(g_sConfigNodeName, "PlotCrossSection", ApConfigWork.pApProgMgr.GetResString(102), "", "")
        m_sTitle = "Plot Cross Section"

        ' If the editor is in an edit session, ask if he/she wants to save edits
        ' before running the plot cross section dialog, as the tool is likely being accessed
        ' from within the editing process
        If m_pEditor.EditState = ESRI.ArcGIS.Editor.esriEditState.esriStateEditing Then
            If MsgBox("Do you want to save edits?", MsgBoxStyle.YesNo, m_sTitle) = MsgBoxResult.Yes Then
                m_pEditor.StopEditing(True)
            Else
                m_pEditor.StopEditing(False)
            End If
        End If


        m_pActiveView = m_pMxDoc.ActiveView
        m_GraphCon = m_pActiveView.GraphicsContainer

        g_blnCancel = False
        Exit Sub
' Any failure in the steps above jumps here and shows only the error description. The fields set
' before the failure keep their new values.
L0:
        MsgBox("CommandClick:" & Err.Description)
    End Sub

    Private Sub Init(ByVal hook As Object)
        On Error GoTo L0
        'Assign a reference to the current application
        m_pApp = CType(hook, IApplication)
        m_pMxDoc = CType(m_pApp.Document, IMxDocument)
        m_pMap = m_pMxDoc.FocusMap

        m_pEditor = ApConfigWork.Editor
        ' g_bXmlLoaded guards the read, so the XML file is parsed only once however many times
        ' Init runs.
        If Not g_bXmlLoaded Then
            g_bXmlLoaded = ReadXmlFile(m_pApp, "TelnoVik.xml")


        End If
        Exit Sub
L0:
        MsgBox(Err.Number & ", " & Err.Description)
    End Sub

    Public Overrides Function Deactivate() As Boolean
        Return MyBase.Deactivate()
    End Function

    Public Overrides Function OnContextMenu(ByVal X As Integer, ByVal Y As Integer) As Boolean
        Return MyBase.OnContextMenu(X, Y)
    End Function


    Public Overrides Sub OnMouseDown(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)


        MyBase.OnMouseDown(Button, Shift, X, Y)

        ' The user may have closed the chart window since the last plot, and a disposed form
        ' cannot be shown again, so a fresh one is built and given the application.
        If m_frmProfileWin.IsDisposed Then
            m_frmProfileWin = New frmProfileWin
            m_frmProfileWin.MyApplication = m_pApp
        End If

        ' A right click returns before the selection is cleared. Only button 1 goes on to plot.
        ' Any other button clears the selection and sets the cursor but plots nothing.
        If Button = 2 Then
            Exit Sub
        End If

        m_pMap.ClearSelection()
        ' The busy cursor is swapped only when debugging is off, so cursor changes do not get in
        ' the way of a debug session.
        If g_iRunDebug = DebugFlag.DebugOff Then
            m_Cur = New MouseCursor
            m_Cur.SetCursor(3)
        End If

        Dim rtn As Long
        Dim msg As String = "Plot Cross Section"

        If Button = 1 Then


            m_X = X
            m_Y = Y
            ' An isilent value of 0 lets PlotCrossSectionWp show the worker's error text in a
            ' message box.
            rtn = PlotCrossSectionWp(0)
        End If

    End Sub

    Public Overrides Sub OnMouseMove(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)


        ' Re-applying cursor 3 on every move keeps the tool's cursor over the map, since ArcMap
        ' may reset it between events.
        If GeoRasNetConfig.g_iRunDebug = DebugFlag.DebugOff Then
            m_Cur = New MouseCursor
            m_Cur.SetCursor(3)
        End If

    End Sub
    Public Function PlotCrossSectionWp(ByVal isilent As Integer) As Long

        On Error GoTo L0

        If ApConfigWork.pApProgMgr Is Nothing Then
            MsgBox("ApFramework is not loaded, load the framework and try again!")
            Exit Function
        End If

        ' Refreshes g_bIsTINPrePro, which picks both the layer list and the tags used below. A TIN
        ' setting asks for a TerrainTin layer and any other setting asks for TerrainDEM.
        MiscUtil.GetPreProTerrainOptions()

        Dim sTinLayers As String
        Dim sDefaultLayerIDS As String
        Dim sLayerTypes As String

        If GeoRasNetConfig.g_bIsTINPrePro = True Then
            sTinLayers = "XSCutLines,TerrainTin" ' get profiles from tin instead of dem
            sDefaultLayerIDS = "1,1"
            sLayerTypes = "0,0"
        Else
            sTinLayers = "XSCutLines,TerrainDEM"
            sDefaultLayerIDS = "1,1"
            sLayerTypes = "0,0"
        End If
        Dim sTitle As String = "Plot Cross Section"
        Dim cApLayers As ApLayers

        ' The XSCutLines and Terrain layer must be set(use Parameters form)


        Dim sCutLines As String
        Dim sBankPoints As String
        Dim sReturnValues As String
        Dim sReturnCheckboxes As String
        Dim sTagNames As String
        Dim sDisplayNames As String
        Dim sDescriptions As String

        ' These comma lists run in parallel with sTinLayers, one entry per layer, so the first
        ' entry of each describes the cut lines and the second the terrain. They must keep the
        ' same number of entries.
        If GeoRasNetConfig.g_bIsTINPrePro Then
            sCutLines = "0,4"
            sBankPoints = "3,7"
            sReturnValues = ""
            sReturnCheckboxes = "False,False"
            sTagNames = "XSCutLines,TerrainTin"
            sDisplayNames = "XS Cut Lines,Terrain TIN"
            sDescriptions = "XSCutLines,TerrainTin"
        Else
            sCutLines = "0,1"
            sBankPoints = "3,7"
            sReturnValues = ""
            sReturnCheckboxes = "False,False"
            sTagNames = "XSCutLines,TerrainDEM"
            sDisplayNames = "XS Cut Lines,Terrain DEM"
            sDescriptions = "XSCutLines,TerrainDEM"
        End If

        Dim argarr As ArrayList = MiscUtil.Layers2ArrayList(sTinLayers, sDefaultLayerIDS, sLayerTypes, _
            sCutLines, sBankPoints, sReturnValues, sReturnCheckboxes, sTagNames, sDisplayNames, sDescriptions)

        Dim oRetarrparams As ArrayList
        Dim oReturnCollection As Collection

        Dim args As String = "Plot Cross Section"
        Dim UI As String = ApConfigWork.pApProgMgr.GetElementName(ApConfigWork.pApProgMgr.pMxDoc.FocusMap)
        Dim priority As String = 0
        oRetarrparams = MiscUtil.Params2ArrayList(args, g_sHelpFileName, m_sHelpTopic, priority, _
                                        UI, ApConfig.ConfigNodeName(""))

        oReturnCollection = New Collection
        With oReturnCollection

            ' Each entry asks the wrapper for one field of the XSCutLines layer under a tag. The
            ' worker later looks fields up by these tags (RiverCode, ReachCode, ProfileM) to label
            ' the chart with river, reach and station.
            .Add("XSCutLines, RiverCode, 1, 4, 16, 0, 0, RiverCode, River, RiverCode")
            .Add("XSCutLines, ReachCode, 1, 4, 16, 0, 0, ReachCode, Reach, ReachCode")
            .Add("XSCutLines, ProfileM, 1, 2, 13, 4, 0, ProfileM, Station, ProfileM")

        End With


        Dim cApLayersDic As dCollection
        cApLayersDic = MiscUtil.GetApLayersByWrapper(ApConfigWork.pApProgMgr, argarr, oRetarrparams, oReturnCollection, _
                                                     Nothing, Nothing)
        ' Nothing means the wrapper itself failed. The error is reported and control jumps to L0,
        ' which returns Err.Number.
        If cApLayersDic Is Nothing Then
            sReturnValues = "Problem with input themes.  Operation cancelled!"
            ApErrorHandler(20001, "PlotCrossSection", sReturnValues)
            GoTo L0
        End If

        ' Slot 0 of the returned collection holds the chosen layers and slot 1 holds any error
        ' object. An empty slot 0 with an error in slot 1 is how a failure is reported.
        cApLayers = cApLayersDic.GetValue(0)

        If cApLayers Is Nothing Then
            sReturnValues = "Problem with input themes.  Operation cancelled!"
            g_oAppErr = cApLayersDic.GetValue(1)
            If Not g_oAppErr Is Nothing Then
                ' An error whose message is 20000 has already been shown, so only other errors get
                ' a message box here.
                If Not GeoRasNetConfig.g_oAppErr.Message = CStr(20000) Then

                    Dim sMsg As String = g_oAppErr.ToString()
                    MsgBox(sMsg & " " & sReturnValues, MsgBoxStyle.OkOnly, args)
                End If
            End If
        Else
            Dim lRtn As Long = PlotCrossSectionWk(ApConfigWork.pApProgMgr, cApLayers, sTitle)
            '20000 means caller has already handled it
            If Not lRtn = 20000 Then
                If isilent = 0 Then
                    If lRtn <> 0 Then
                        MsgBox(m_err, MsgBoxStyle.OkOnly, sTitle)
                    End If
                End If
            End If
        End If
        ' On the normal path Err.Number is 0, so success returns 0.
        Return Err.Number

L0:
        PlotCrossSectionWp = Err.Number
        ' When a framework error object is set, its message was already handled elsewhere, so the
        ' function returns without a second message box.
        If Not g_oAppErr Is Nothing Then

            Exit Function
        End If
        MsgBox(Err.Number & ", " & Err.Description, , sTitle)
    End Function

    Private Function PlotCrossSectionWk(ByVal pApProgMgr As ApProgworkMgr, ByVal cApLayers As ApLayers, ByVal sTitle As String) As Long
        On Error GoTo L1

        Dim X(), Y(), Z() As Double

        Dim sReturnValues As String, sMsg As String
        Dim cApLayer As ApLayer

        ' Cursor 2 marks the start of work. It is set back to 3 only at the end of a successful
        ' plot.
        If g_iRunDebug = DebugFlag.DebugOff Then
            If Not m_Cur Is Nothing Then
                m_Cur.SetCursor(2)
            End If
        End If
        m_bInService = True
        If cApLayers Is Nothing Then
            PlotCrossSectionWk = 20003
            sReturnValues = "Problem with the input layers,Operation cancelled!"
            GoTo L0
        End If

        If cApLayers.Count = 0 Then
            PlotCrossSectionWk = 20003
            sReturnValues = "Problem with input layers,Operation cancelled!"
            GoTo L0
        End If
        Dim n As Integer

        ' With a framework debug level above 0, a numbered list of every input layer and its
        ' settings is shown before any geometry work, for example "Layer1=XSCutLines".
        If pApProgMgr.pUtils.ProgDebugLevel > 0 Then

            For Each cApLayer In cApLayers.Values
                n = n + 1
                sMsg = sMsg & "Layer" & n & "=" & cApLayer.TagName & vbCrLf

                sMsg = sMsg & cApLayer.ToString("  ") & vbCrLf

            Next
            MsgBox(sMsg, MsgBoxStyle.OkOnly, sTitle)
        End If

        Dim cXSCutLinesdApLayer As ApLayer = cApLayers.GetApLayerByTagName("XSCutLines") 'Cut Lines
        Dim pXSLayer As IFeatureLayer
        pXSLayer = cXSCutLinesdApLayer.pLayer
        m_pXSFeatureClass = pXSLayer.FeatureClass

        Dim vSurface As ISurface
        Dim pGeoData As IGeoDataset

        ' A TIN dataset is used as the surface directly. A DEM has to be wrapped in a
        ' RasterSurface that reads its first band before it can be sampled the same way.
        If GeoRasNetConfig.g_bIsTINPrePro = True Then

            'Get the TIN Layer .
            Dim cTinApLayer As ApLayer = cApLayers.GetApLayerByTagName("TerrainTin")

            Dim Tinlayer As ITinLayer

            Tinlayer = cTinApLayer.pLayer

            pGeoData = Tinlayer.Dataset
            vSurface = pGeoData

        Else


            'Get the DEM layer from accumulated layers
            Dim cDemApLayer As ApLayer = cApLayers.GetApLayerByTagName("TerrainDEM")
            Dim pRasterLayer As IRasterLayer
            pRasterLayer = cDemApLayer.pLayer

            Dim pRaster As IRaster
            pRaster = pRasterLayer.Raster

            pRaster = pRasterLayer.Raster

            Dim pSurf As IRasterSurface
            pSurf = New RasterSurface
            Dim pRasterBandCol As IRasterBandCollection = pRaster
            pSurf.RasterBand = pRasterBandCol.Item(0)
            vSurface = pSurf

        End If
        Dim cField As ApField
        cField = cXSCutLinesdApLayer.Fields.GetApFieldByTagName("RiverCode")
        m_iRiverCode = m_pXSFeatureClass.Fields.FindField(cField.Name)
        cField = cXSCutLinesdApLayer.Fields.GetApFieldByTagName("ReachCode")
        m_iReachCode = m_pXSFeatureClass.Fields.FindField(cField.Name)
        cField = cXSCutLinesdApLayer.Fields.GetApFieldByTagName("ProfileM")
        m_iStation = m_pXSFeatureClass.Fields.FindField(cField.Name)
        ' Set the workspace
        Dim pDataset As IDataset = m_pXSFeatureClass
        ' pWorkspace is fetched here but not used by the later steps of this method.
        Dim pWorkspace As IWorkspace = pDataset.Workspace

        Dim pMxApp As IMxApplication = m_pApp

        Dim pMxDoc As IMxDocument = m_pApp.Document

        Dim cFocusMap As IMap = m_pMap

        Dim layerFeatureCommand As IFeatureSelection
        layerFeatureCommand = pXSLayer

        Dim pDisp As IDisplay
        pDisp = pMxApp.Display.FocusScreen
        Dim pDispTrans As IDisplayTransformation
        pDispTrans = pDisp.DisplayTransformation

        Dim pPoint As IPoint
        Dim pGeometry As IGeometry
        Dim pTopoOp As ITopologicalOperator

        'Buffer the clicked point by the search tolerance
        pPoint = pDispTrans.ToMapPoint(m_X, m_Y)
        pTopoOp = pPoint
        pGeometry = pTopoOp.Buffer(pMxDoc.SearchTolerance)

        Dim hitFeatureCursor As IFeatureCursor
        Dim hitFeature As IFeature
        Dim spatialFilter As ISpatialFilter

        spatialFilter = New SpatialFilter
        With spatialFilter
            .Geometry = pGeometry
            .SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects
        End With

        'Cut Line features
        hitFeatureCursor = m_pXSFeatureClass.Search(spatialFilter, False)
        ' Only the first intersecting cut line is used, even when the buffer touches several. The
        ' cursor is released at once because no other rows are read.
        hitFeature = hitFeatureCursor.NextFeature
        MiscUtil.ReleaseComObject(hitFeatureCursor)
        m_pSelectedFeature = hitFeature
        If hitFeature Is Nothing Then
            sReturnValues = "No XS Cut Line found within snapping tolerance!"
            PlotCrossSectionWk = 20003
            GoTo L0
        End If

        'Clear selected features
        cFocusMap.ClearSelection()
        cFocusMap.SelectFeature(pXSLayer, hitFeature)
        layerFeatureCommand.SelectionChanged()

        ' pGeometry is reused as the output: the cut line draped on the surface, with a Z value at
        ' each vertex. The buffer polygon is no longer needed.
        vSurface.InterpolateShape(hitFeature.Shape, pGeometry)

        'Check for Z Direction
        If Not pGeometry Is Nothing Then
            ' The 3D result is checked against the direction of the original line, so that
            ' distances measured below run the same way as the cut line. A Nothing result means
            ' the line could not be draped, usually because it falls outside the surface.
            pGeometry = MiscUtil.CheckDirectionOnGeometry(hitFeature.Shape, pGeometry, m_pMxDoc)
        End If

        If pGeometry Is Nothing Then
            sReturnValues = "Conversion to 3D feature failed, check its extent."
            PlotCrossSectionWk = 20003
            GoTo L0
        End If

        ' Interpolate coordinates along the new geometry and fill X(), Y() & Z() arrays

        Dim pCurve As ICurve
        Dim pPointCollection As IPointCollection

        pPointCollection = pGeometry

        Dim iPointCount As Integer
        Dim iCount As Integer
        iPointCount = pPointCollection.PointCount

        ' ReDim bounds are inclusive, so each array gets one slot more than there are points. For
        ' 5 points, X(5) has slots 0 to 5, the loop fills 0 to 4, and the chart loop stops at
        ' UBound minus 1, which leaves the spare slot out.
        ReDim X(iPointCount)
        ReDim Y(iPointCount)
        ReDim Z(iPointCount)

        Dim XM As Double
        Dim DistanceAlong As Double
        Dim RightSide As Boolean
        Dim pXSPointY As IPoint = New Point

        pCurve = hitFeature.Shape
        For iCount = 0 To iPointCount - 1

            X(iCount) = pPointCollection.Point(iCount).X
            Y(iCount) = pPointCollection.Point(iCount).Y

            Dim sValue As String

            ' The elevation goes through a string so that a missing value turns into an empty
            ' string. That stops the plot with an error naming the point instead of plotting a bad
            ' elevation.
            sValue = CStr(vSurface.Z(X(iCount), Y(iCount))) & ""
            If sValue = "" Then
                sReturnValues = "Valid elevation not found at point (" & X(iCount) & "," & Y(iCount) & ")"
                PlotCrossSectionWk = 20003
                GoTo L0
            End If
            Z(iCount) = CDbl(sValue)

            pPointCollection.QueryPoint(iCount, pPoint)

            ' The draped vertex is projected back onto the 2D cut line, and its distance from the
            ' start in map units replaces X. The chart's horizontal axis is therefore station
            ' along the line. Y is left as the map Y and is not plotted.
            pCurve.QueryPointAndDistance(esriSegmentExtension.esriNoExtension, pPoint, False, pXSPointY, XM, DistanceAlong, RightSide)
            X(iCount) = XM
        Next iCount

        Dim sTemp As String
        Dim sRiverCode As String
        Dim sReachCode As String
        Dim sStation As String

        ' Prefixing "" turns Null field values into empty text, so a missing river, reach or
        ' station still builds a title such as "Cross-Section Profile: , , Station ".
        sRiverCode = "" & hitFeature.Value(m_iRiverCode)
        sReachCode = "" & hitFeature.Value(m_iReachCode)
        sStation = "" & hitFeature.Value(m_iStation)

        sTemp = "Cross-Section Profile: " & sRiverCode & ", " & sReachCode & ", Station " & sStation

        ' Do the cross section profile plot
        MakeProfileChart3(X, Z, sTemp)

        ' The map view is refreshed so the new selection of the plotted cut line is drawn.
        m_pActiveView = m_pMap
        m_pActiveView.Refresh()

        If Not m_Cur Is Nothing Then
            m_Cur.SetCursor(3)
        End If

        ' Err.Number is 0 here, so a successful plot returns 0.
        PlotCrossSectionWk = Err.Number
        Exit Function

L0:

        ' Check failures report through ApErrorHandler and then fall through into L1, where the
        ' return code is set again. The 20003 set earlier does not survive to the caller.
        ApErrorHandler(PlotCrossSectionWk, "PlotCrossSectionWk", sReturnValues)

L1:


        ' Something went wrong
        If Not g_oAppErr Is Nothing Then
            If Not GeoRasNetConfig.g_oAppErr.Message = CStr(20000) Then
                sMsg = Err.Description
                m_err = sMsg & vbLf & sReturnValues
            End If
            m_err = GeoRasNetConfig.g_oAppErr.Message
            PlotCrossSectionWk = -99
        Else
            m_err = Err.Number & ", " & Err.Description
            PlotCrossSectionWk = Err.Number
        End If
        g_oAppErr = Nothing

        ' Deselect selected features
        cFocusMap.ClearSelection()

    End Function

    Private Sub DeactivateTool()
        ' Force a blank display before deactivating the tool
        Dim pActiveView As IActiveView
        pActiveView = m_pMap
        pActiveView.Refresh()
    End Sub

    Private Sub MakeProfileChart3(ByVal X() As Double, ByVal Y() As Double, ByVal Title As String)
        Dim I As Integer

        On Error GoTo L0

        If m_frmProfileWin Is Nothing Then
            m_frmProfileWin = New frmProfileWin
            m_frmProfileWin.MyApplication = m_pApp
        End If

        ' The series is emptied first, so each click replaces the previous profile instead of
        ' adding to it.
        m_frmProfileWin.FastLine1.Clear()
        ' Stops at UBound minus 1 to match the spare last slot that PlotCrossSectionWk allocates.
        For I = 0 To UBound(X) - 1
            ' Add the data
            m_frmProfileWin.FastLine1.Add(X(I), Y(I), System.Drawing.Color.Green)
        Next I

        m_frmProfileWin.Text = Title
        m_frmProfileWin.TChart1.Legend.Visible = False
        m_frmProfileWin.TChart1.Axes.Bottom.TicksInner.Visible = True
        m_frmProfileWin.TChart1.Axes.Left.TicksInner.Visible = True
        m_frmProfileWin.TChart1.Axes.Bottom.MinorTickCount = 10
        m_frmProfileWin.TChart1.Axes.Left.MinorTickCount = 10

        ' Kept on top so the chart stays visible above ArcMap while the user goes on clicking cut
        ' lines.
        m_frmProfileWin.TopMost = True
        m_frmProfileWin.Show()
        Exit Sub
L0:
        MsgBox(Err.Description, , "MakeProfileChart3")
    End Sub

    Private Function CreateBankPoints(ByVal cApLayers As ApLayers) As Long

        Dim cApLayer As ApLayer
        ' Set the current target theme to add features to
        Dim pLayer As IFeatureLayer
        Dim pBankPtFeatureClass As IFeatureClass
        Dim pEditWS As IWorkspaceEdit
        On Error GoTo L0
        Dim sReturnValues As String
        Dim lRtn As Long
        Dim pFeature As IFeature
        Dim XSCutLine As ICurve2
        Dim pActiveView As IActiveView
        pActiveView = m_pMap

        'Get the BankPoint Layer
        cApLayer = cApLayers.GetApLayerByTagName("BankPoints") 'BankPoints Point
        If cApLayer Is Nothing Then
            MsgBox("oBankPtlayer not found", , "Plot Cross Section")
            Exit Function
        End If
        pLayer = cApLayer.pLayer
        If pLayer Is Nothing Then Exit Function
        ' An invalid layer sets m_err and returns 20003. Because lRtn is then non-zero, L0 skips
        ' its own message box and leaves the reporting to the caller.
        If pLayer.Valid = False Then
            sReturnValues = "BankPoint feature layer invalid."
            lRtn = 20003
            m_err = sReturnValues
            CreateBankPoints = lRtn
            GoTo L0
        End If
        pBankPtFeatureClass = pLayer.FeatureClass
        m_pBankPtFeatureClass = pBankPtFeatureClass
        pFeature = m_pSelectedFeature
        Dim cPoint As IPoint
        Dim pNearestPoint As IPoint

        cPoint = New Point
        pNearestPoint = New Point

        ' Raises an error, handled at L0, when no cut line has been plotted yet and
        ' m_pSelectedFeature is Nothing.
        XSCutLine = pFeature.Shape

        ' Point on the cut line at the picked distance along it
        XSCutLine.QueryPoint(esriSegmentExtension.esriNoExtension, CDbl(m_XBank), False, pNearestPoint)

        ' A temporary graphic marks the spot on the map before the feature is written.
        ApConfigWork.pApProgMgr.pUtils.AddGraphicPoint(pNearestPoint, m_pMap, 6, Nothing, 0, "pnt", False, 0, False)

        pActiveView.Refresh()

        Dim pFDS As IFeatureDataset
        Dim pDataSet As IDataset
        Dim pWorkspace As IWorkspace
        ' The workspace is reached through the feature dataset, so the bank-point class has to
        ' belong to a feature dataset.
        pFDS = pBankPtFeatureClass.FeatureDataset
        pDataSet = pFDS
        pWorkspace = pDataSet.Workspace

        pEditWS = pWorkspace
        ' An edit session is started only if none is open. Store writes the new feature inside it,
        ' and the session is then stopped with saving, so the new point is committed at once.
        If pEditWS.IsBeingEdited() = False Then
            pEditWS.StartEditing(False)
        End If
        Dim featureHost As IFeature
        featureHost = pBankPtFeatureClass.CreateFeature()

        featureHost.Shape = pNearestPoint

        'Needed when edit ws begins with start editing
        featureHost.Store()

        If pEditWS.IsBeingEdited = True Then
            pEditWS.StopEditing(True)
        End If

        pActiveView.Refresh()
        Exit Function

L0:

        ' After a failure any open edit session on the workspace is stopped without saving, which
        ' discards the new point.
        If Not pEditWS Is Nothing Then
            If pEditWS.IsBeingEdited = True Then
                pEditWS.StopEditing(False)

            End If
        End If

        If lRtn = 0 Then MsgBox(Err.Description, , "CreateBankPoints")
        Exit Function

    End Function
    Private Sub GetXYMinMax(ByVal X() As Double, ByVal Y() As Double, ByRef xMax As Double, ByRef xMin As Double, _
    ByRef yMax As Double, ByRef yMin As Double)
        Dim I As Integer
        On Error GoTo L0

        ' get the ranges
        Dim y_min As Double = 9.999999999E+09
        Dim y_max As Double = -9.999999999E+09
        Dim x_min As Double = 9.999999999E+09
        Dim x_max As Double = -9.999999999E+09
        ' Stops at UBound minus 1, matching arrays that carry one spare slot at the end.
        For I = 0 To UBound(Y) - 1
            If Y(I) < y_min Then y_min = Y(I)
            If Y(I) > y_max Then y_max = Y(I)
        Next I
        yMin = y_min
        yMax = y_max
        ' Each range is shown in a message box as it is found.
        MsgBox("y   " & y_min & "         " & y_max)
        For I = 0 To UBound(X) - 1
            If X(I) < x_min Then x_min = X(I)
            If X(I) > x_max Then x_max = X(I)
        Next I
        xMin = x_min
        xMax = x_max
        MsgBox("x   " & x_min & "         " & x_max)
        Exit Sub
L0:
    End Sub
    Private Function Check4BankPointsLayer(ByVal isilent As Integer) As Integer


        Dim sReturnValues As String

        On Error GoTo L0

        ' The same wrapper flow as PlotCrossSectionWp, but it asks only for the BankPoints layer
        ' and no fields, so the return collection is left empty.
        If ApConfigWork.pApProgMgr Is Nothing Then
            MsgBox("ApFramework is not loaded, load the framework and try again!")
            Exit Function
        End If

        Dim sLayerIDs As String
        Dim sLayerTypes As String
        Dim sGeometryType As String
        Dim sDefaultValue As String

        Dim sDefaultLayerIDS As String
        Dim sDefaultLayerTypes As String
        sLayerIDs = "BankPoints"
        sDefaultLayerIDS = "1"
        sLayerTypes = "0"
        sDefaultLayerTypes = "0"
        sGeometryType = "1"
        sDefaultValue = ""
        sReturnValues = "False"
        Dim sTitle As String = "Plot Cross Section"

        Dim oArgParams As ArrayList = MiscUtil.Layers2ArrayList(sLayerIDs, sDefaultLayerIDS, sLayerTypes, _
                                                             sDefaultLayerTypes, sGeometryType, _
                                                             sDefaultValue, sReturnValues, _
                                                             "BankPoints", "Bank Points", "Bank Points")

        'retrieve  parameters arraylist
        Dim oRetarrparams As ArrayList

        Dim oReturnCollection As Collection


        Dim args As String = "Plot Cross Section"
        Dim UI As String = ApConfigWork.pApProgMgr.GetElementName(ApConfigWork.pApProgMgr.pMxDoc.FocusMap)
        Dim priority As String = 0
        oRetarrparams = MiscUtil.Params2ArrayList(args, g_sHelpFileName, m_sHelpTopic, priority, _
                                        UI, g_sConfigNodeName)

        oReturnCollection = New Collection
        With oReturnCollection

        End With


        Dim cApLayersDic As dCollection
        'Show no form
        cApLayersDic = _
            MiscUtil.GetApLayersByWrapper(ApConfigWork.pApProgMgr, oArgParams, oRetarrparams, oReturnCollection, Nothing, Nothing)
        If cApLayersDic Is Nothing Then
            sReturnValues = "Failed to get bank points layer, operation cancelled!"
            GeoRasNetConfig.ApErrorHandler(20001, "Elevations", sReturnValues)
            GoTo L0
        End If

        Dim cApLayers As ApLayers = cApLayersDic.GetValue(0)

        If cApLayers Is Nothing Then
            sReturnValues = "Failed to get bank points layer, operation cancelled!"
            MsgBox(sReturnValues, MsgBoxStyle.OkOnly, sTitle)
        Else
            ' Only a layer set that resolved leads to a write. The 20000 and isilent rules match
            ' those in PlotCrossSectionWp.
            Dim lRtn As Long = CreateBankPoints(cApLayers)
            '20000 means caller has already handled it
            If Not lRtn = 20000 Then
                If isilent = 0 Then
                    If lRtn <> 0 Then
                        MsgBox(m_err, MsgBoxStyle.OkOnly, sTitle)
                    End If
                End If
            End If
        End If
        Return Err.Number

L0:

        ' Returns Err.Number. An error already marked with message 20000 is not shown again.
        Check4BankPointsLayer = Err.Number
        If Not g_oAppErr Is Nothing Then
            If Not GeoRasNetConfig.g_oAppErr.Message = CStr(20000) Then
                Dim sMsg As String = Err.Description
                MsgBox(sMsg, MsgBoxStyle.OkOnly, sTitle)
            End If
            Exit Function
        End If
        MsgBox(Err.Number & ", " & Err.Description, , sTitle)
        Exit Function
    End Function
    Private Function IsTerrainTIN() As Boolean
        On Error GoTo L0
        ' The terrain options are re-read first, so the answer reflects the current setting. On
        ' error the function returns False.
        MiscUtil.GetPreProTerrainOptions()
        IsTerrainTIN = GeoRasNetConfig.g_bIsTINPrePro

        Exit Function
L0:
    End Function
    Private Sub m_frmProfileWin_AddBankPointsEvent(ByRef X As Integer, ByRef Y As Integer) Handles m_frmProfileWin.AddBankPointsEvent

        Try

            'will add this point if checks pass
            m_XBank = X
            m_YBank = Y

            ' Called with isilent 0, so non-zero errors from CreateBankPoints are shown to the
            ' user.
            Dim lRtn As Integer = Check4BankPointsLayer(0)

        Catch ex As Exception
            MsgBox("Failed to add bank point" & ex.Message, MsgBoxStyle.OkOnly, "Add Bank Points")
        End Try


    End Sub

End Class
