' Adds an ArcMap command that fills the left, right and channel downstream reach lengths of
' cross-section cut lines from the flowpath lines they cross. OnClick checks that the map document
' is saved and closes any open edit session. It then calls CalcXSReachLengthsWp, which describes
' the two required layers and their fields, resolves them through MiscUtil.GetApLayersByWrapper
' and hands them to CalcXSReachLengthsWk. The worker groups cut lines by RiverCode, walks each
' group in ProfileM order, and for each Left, Right or Channel flowpath a cut line crosses, writes
' the along-path distance to the cut line visited before it. All writes happen inside one edit
' session on the cut lines' workspace, which is saved on success and discarded on failure.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Catalogui
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.esriSystem
Imports System.Collections.Generic
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessor
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.ConversionTools
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Analyst3DTools
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.DataManagementTools
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Editor
Imports ESRI.APWR.ApFramework
Imports ESRI.APWR.GISXDE.ArcGISCommun
Imports ESRI.APWR.GISXDE.Utils

''' <summary>
''' The three GUID constants below give the COM class, interface and events identities that the
''' ComClass attribute registers.
''' </summary>
<ComClass(clsMGeomXSReachLengths.ClassId, clsMGeomXSReachLengths.InterfaceId, clsMGeomXSReachLengths.EventsId)> _
Public Class clsMGeomXSReachLengths
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand

#Region "COM GUIDs"
    ''' <summary>
    ''' Changing any of these GUIDs gives the command a new COM identity, so it would have to be
    ''' registered again before ArcMap could find it.
    ''' </summary>
    Public Const ClassId As String = "FDD9BE4E-4283-4527-9CD1-A4FC810A24BE"
    Public Const InterfaceId As String = "ABFB22DD-1A23-4435-A3E7-DBBB8E13F52A"
    Public Const EventsId As String = "23990AD9-B0B7-4C74-8EDC-A6B6B73C7D37"
#End Region

    'dont remove this function 
    <ComRegisterFunction()> _
    Public Shared Sub Reg(ByVal regKey As String)
        'Register
        MxCommands.Register(regKey)
    End Sub

    'dont remove this function 
    <ComUnregisterFunction()> _
    Public Shared Sub Unreg(ByVal regKey As String)
        ' Unregister
        MxCommands.Unregister(regKey)
    End Sub

    'ApFramework declarations 
    Private m_pApp As IApplication
    ''' <summary>
    ''' Document and focus map are captured by OnCreate, OnClick or Init; the worker calls Init
    ''' first, so these are refreshed before every calculation.
    ''' </summary>
    Private m_pMXDoc As IMxDocument
    Private m_pMap As IMap
    Private GeoRasNetConfig As GeoRasNetConfig
    ''' <summary>
    ''' Editor taken from ApConfigWork; OnClick closes any open session with it, and the worker
    ''' opens, saves or discards its own session through it.
    ''' </summary>
    Private m_pEditor As IEditor
    ''' <summary>
    ''' Help topic passed to the layer dialog; it falls back to the caption when the configuration
    ''' has no entry.
    ''' </summary>
    Private m_sHelpTopic As String
    ''' <summary>
    ''' Error text written by the worker's CleanUp path and shown by CalcXSReachLengthsWp when the
    ''' worker returns a nonzero result in non-silent mode.
    ''' </summary>
    Private m_err As String
    Private m_lErr As Integer
    Private m_ApConfig As ApConfig

    'Constructors
    Public Sub New()
        ' Only fixed strings are set here; any exception is reported in a message box instead of
        ' being thrown out of the constructor.
        MyBase.New()

        Try
            'Define the properties of the command
            m_caption = "Downstream Reach Lengths"
            m_category = "GeoRasNet"
            m_message = "Downstream Reach Lengths"
            m_toolTip = "Downstream Reach Lengths"

            'Set m_name exactly equal to the the name of the command.
            m_name = "Downstream Reach Lengths"
        Catch ex As Exception
            MsgBox("ApCommand construction failure: " & ex.Message, MsgBoxStyle.Exclamation, _
                "Warning")
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' ArcMap passes its application as the hook. Any other host is ignored, so m_pApp stays
    ''' Nothing, and OnClick then fails on m_pApp.Document and reports through its own catch block.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try
            If TypeOf hook Is IMxApplication Then
                m_pApp = CType(hook, IApplication)
                m_pMXDoc = CType(m_pApp.Document, IMxDocument)
                ' Loading the configuration at creation means it is available even before the
                ' first click.
                GeoRasNetConfig.initConfig("TelnoVik.xml", False, "Ap", 0, "")
            End If
        Catch ex As Exception
            ApConfigBasic.ShowMsg("ApCommand creation failure: " & ex.Message, _
                       MsgBoxStyle.Exclamation, "Warning", False, -1)
        Finally
        End Try
    End Sub

    Public Overrides Sub OnClick()
        Try
            ' The configuration is reloaded on every click, so the g_bXmlLoaded check further down
            ' normally finds it already loaded.
            GeoRasNetConfig.initConfig("TelnoVik.xml", False, "Ap", 0, "")

            m_pMXDoc = CType(m_pApp.Document, IMxDocument)
            m_pMap = m_pMXDoc.FocusMap
            'save the document before work is done
            Dim bSaved As Boolean = ApConfigWork.apProgMgr.pUtils.IsDocumentSaved _
                (m_pApp, "Please save the ArcMap document before continuing.", _
                Me.m_toolTip, False)
            ' Nothing runs unless IsDocumentSaved reports the document as saved.
            If bSaved = False Then Return

            m_pEditor = ApConfigWork.Editor

            If Not GeoRasNetConfig.g_bXmlLoaded Then GeoRasNetConfig.initConfig("TelnoVik.xml", False, "Ap", 0, "")

            ' Without the framework's program manager, none of the help, layer or field lookups
            ' below can run, so the click ends silently.
            If ApConfigWork.pApProgMgr Is Nothing Then Exit Sub


            ' Looked up under the XSCutLinesDownstreamReachLengths key. This value goes into the
            ' layer dialog parameters; the worker's later call to Init overwrites it with the
            ' XSReachLengths topic.
            m_sHelpTopic = ApConfigWork.pApProgMgr.GetFunctionParam(ApConfig.ConfigNodeName(""),
                                                    "XSCutLinesDownstreamReachLengths",
                                                    ApConfigWork.pApProgMgr.GetResString(ApConfigWork.ApKeyConstants.apsHelpTopic), "", "")
            ' An empty configuration value falls back to the command caption.
            m_sHelpTopic = IIf(m_sHelpTopic = "", m_caption, m_sHelpTopic)


            'Check for edit session
            If m_pEditor.EditState = esriEditState.esriStateEditing Then
                ' The user decides whether pending edits are saved or dropped. Either way the
                ' session is closed, because the worker calls StartEditing itself and needs no
                ' session already open.
                If MsgBox("Do you want to save edits?", _
                       MsgBoxStyle.YesNo, "Downstream Reach lengths") = MsgBoxResult.Yes Then
                    m_pEditor.StopEditing(True)
                Else
                    m_pEditor.StopEditing(False)
                End If
            End If

            ' Mode 0 shows the final outcome box and skips Init here, since OnClick has already
            ' set the state; the returned code is not used.
            Dim iError As Integer = CalcXSReachLengthsWp(0, m_pApp)

        Catch ex As Exception
            ApConfigBasic.ShowMsg("ApCommand activation failure: " & ex.Message, _
                       MsgBoxStyle.Exclamation, "Warning", False, -1)
        Finally
        End Try
    End Sub

    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            ' Always enabled; the real checks happen in OnClick and in the worker.
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Rebuilds application, document, map, editor and help topic from an application object; a
    ''' runtime error shows its number and description and leaves later fields unchanged.
    ''' </summary>
    Private Sub Init(ByVal hook As Object)
        On Error GoTo ErrHandler

        m_pApp = CType(hook, IApplication)
        m_pMXDoc = CType(m_pApp.Document, IMxDocument)
        m_pMap = m_pMXDoc.FocusMap
        m_pEditor = ApConfigWork.Editor

        ' Loads the configuration only when it is not already in memory.
        If Not GeoRasNetConfig.g_bXmlLoaded Then
            GeoRasNetConfig.initConfig("TelnoVik.xml", False, "Ap", 0, "")
        End If

        If ApConfigWork.pApProgMgr Is Nothing Then
            Exit Sub
        End If

        ' Uses the XSReachLengths key, which differs from the key OnClick uses; an empty result
        ' again falls back to the caption.
        m_sHelpTopic = ApConfigWork.pApProgMgr.GetFunctionParam _
                                  (ApConfig.ConfigNodeName(""), _
                                  "XSReachLengths", ApConfigWork.pApProgMgr.GetResString _
                                  (ApConfigWork.ApKeyConstants.apsHelpTopic), "", "")
        m_sHelpTopic = IIf(m_sHelpTopic = "", m_caption, m_sHelpTopic)

        Exit Sub
ErrHandler:
        MsgBox(Err.Number & ", " & Err.Description)
    End Sub

    ''' <summary>
    ''' When isilent is 1, Init runs first; only isilent 0 shows the final success or failure box.
    ''' Boxes raised from the error paths appear in every mode. The result is Err.Number, so it is
    ''' zero unless a runtime error is pending.
    ''' </summary>
    Public Function CalcXSReachLengthsWp(ByVal isilent As Integer, ByVal pApp As IApplication) As Integer
        On Error GoTo ErrHandler

        If isilent = 1 Then
            Init(pApp)
        End If


        ' Exit Function here leaves the Integer result at its default of 0.
        If ApConfigWork.pApProgMgr Is Nothing Then
            MsgBox("ApFramework is not loaded, load the framework and try again!")
            Exit Function
        End If

        Dim aFields As Collection
        Dim sMsg As String
        Dim sErrDesc As String

        Dim aLayers, aLayerFields As String
        Dim aAliasNames As String
        Dim aScaleID As String

        ' Each descriptor list holds two comma-separated entries, cut lines first and flowpaths
        ' second, and every list keeps that same order.
        aLayers = "XSCutLines,Flowpaths"
        aLayerFields = "1,1"

        Dim aLayerStart As String = "0,0"
        aScaleID = "0,0"
        Dim aLayerEnd As String = "3,3"
        Dim aRed As String = ""
        Dim aGreen As String = ""

        aAliasNames = "XSCutLines,Flowpaths"
        Dim aLayersNames As String = "XS Cut Lines, Flowpath Lines"
        Dim aUpstreamLayers As String = "XSCutLines, Flowpaths"

        ' Packs the parallel descriptor lists into the layer array consumed by
        ' GetApLayersByWrapper.
        Dim aLayerArray As ArrayList = _
                    MiscUtil.Layers2ArrayList(aLayers, aLayerFields, aLayerStart, aScaleID, aLayerEnd, _
                    aRed, aGreen, aAliasNames, aLayersNames, aUpstreamLayers)

        Dim sTitle As String = "Downstream Reach lengths"

        ' The focus map's element name is passed with the title and help settings in the parameter
        ' array.
        Dim sFilename As String = ApConfigWork.pApProgMgr.GetElementName _
            (ApConfigWork.pApProgMgr.pMxDoc.FocusMap)

        ' Title, help file, help topic, a zero flag, the map name and the configuration node are
        ' packed in this order for the wrapper call.
        Dim aParamArray As ArrayList = MiscUtil.Params2ArrayList(sTitle, _
                        TelnoVik.GeoRasNetConfig.g_sHelpFileName, m_sHelpTopic, CStr(0), sFilename, _
                        ApConfig.ConfigNodeName(""))

        ' Each entry begins with a layer tag and a field tag. The tags HydroID, RiverCode,
        ' ProfileM, LLength, RLength, ChLength and LineType are what the worker later passes to
        ' GetApFieldByTagName, so they must stay in step with those lookups.
        aFields = New Collection
        With aFields
            .Add("XSCutLines, HydroID, 1, 1, 8, 0, 0, HydroID, HydroID, HydroID")
            .Add("XSCutLines, RiverCode, 1, 4, 16, 0, 0, RiverCode, River, RiverCode")
            .Add("XSCutLines, ReachCode, 1, 4, 16, 0, 0, ReachCode, Reach, ReachCode")
            .Add("XSCutLines, ProfileM, 1, 2, 13, 4, 0, ProfileM, Station, ProfileM")
            .Add("XSCutLines, LLength, 0, 2, 10, 3, 0, LLength, LLength, LLength")
            .Add("XSCutLines, RLength, 0, 2, 10, 3, 0, RLength, RLength, RLength")
            .Add("XSCutLines, ChLength, 0, 2, 10, 3, 0, ChLength, ChLength, ChLength")
            .Add("Flowpaths, LineType, 1, 4, 7, 0, 0, LineType, LineType, LineType")
        End With

        ' The returned collection holds the resolved layers under key "0" and an error object
        ' under key "1"; Nothing means the lookup itself failed.
        Dim aReturn As dCollection = MiscUtil.GetApLayersByWrapper _
                    (ApConfigWork.pApProgMgr, aLayerArray, aParamArray, aFields, Nothing, Nothing)

        ' Reports through ApErrorHandler and then jumps to the local handler, which decides from
        ' g_oAppErr whether to show a box.
        If aReturn Is Nothing Then
            sMsg = "Problem with input themes.  Operation cancelled!"
            GeoRasNetConfig.ApErrorHandler(20001, "Downstream Reach Lengths", sMsg)
            GoTo ErrHandler
        End If

        ' A Nothing here usually goes with an error object stored under key "1".
        Dim cApLayers As ApLayers = DirectCast(aReturn.GetValue _
                    (CStr(0)), ApLayers)

        ' If the stored error's message is "20000", the failure is treated as a quiet cancel with
        ' no box; any other error shows the current Err description followed by sMsg.
        If cApLayers Is Nothing Then
            sMsg = "Problem with input themes.  Operation cancelled!"
            GeoRasNetConfig.g_oAppErr = DirectCast(aReturn.GetValue _
                    (CStr(1)), ApError)

            If Not GeoRasNetConfig.g_oAppErr Is Nothing Then
                If GeoRasNetConfig.g_oAppErr.Message <> _
                CStr(20000) Then

                    sErrDesc = Err.Description
                    MsgBox(sErrDesc & " " & sMsg, MsgBoxStyle.OkOnly, sTitle)
                End If
            End If
            Return Err.Number
        End If

        ' The worker does all the edits; its result decides which closing box appears.
        Dim iError As Integer = CalcXSReachLengthsWk _
            (ApConfigWork.pApProgMgr, cApLayers, sTitle)

        ' A result of 20000 is treated as quiet, so no box appears; 0 gives the success box, and
        ' any other value shows m_err as set by the worker's cleanup.
        If Not iError = 20000 Then
            If isilent = 0 Then
                If iError = 0 Then
                    MsgBox("Downstream reach lengths determined successfully!", MsgBoxStyle.OkOnly, sTitle)
                Else
                    MsgBox(m_err, MsgBoxStyle.OkOnly, sTitle)
                End If
            End If
        End If

        Return Err.Number

' The result is set to Err.Number before any message. The "20000" message rule suppresses the box,
' and without an error object the raw number and description are shown.
ErrHandler:
        CalcXSReachLengthsWp = Err.Number
        If Not GeoRasNetConfig.g_oAppErr Is Nothing Then
            If GeoRasNetConfig.g_oAppErr.Message <> _
            CStr(20000) Then

                sErrDesc = Err.Description
                MsgBox(sErrDesc, MsgBoxStyle.OkOnly, sTitle)
            End If
        Else
            MsgBox(Err.Number & ", " & Err.Description, MsgBoxStyle.OkOnly, sTitle)
        End If

    End Function


    ''' <summary>
    ''' Computes the reach lengths for the already resolved layers. The normal path saves the edit
    ''' session and returns Err.Number. The ErrorHandler and CleanUp paths discard the session and
    ''' leave the error text in m_err for the caller.
    ''' </summary>
    Public Function CalcXSReachLengthsWk(ByVal pApProgMgr As ApProgworkMgr, ByVal cApLayers As ApLayers, ByVal sTitle As String) As Integer

        Dim fsFeatureSelection As IFeatureSelection
        Dim pMxApp As IMxApplication
        Dim pSelectionSet As ISelectionSet
        Dim pEnumFeature As IFeatureCursor
        Dim pFeature As IFeature
        Dim tFeature As IFeature
        Dim cUID As ESRI.ArcGIS.esriSystem.UID
        Dim sMsg As String
        Dim lCount As Integer
        Dim ilogError As Integer
        Dim sType As String
        Dim localAppPath As String
        Dim sWksName As String
        Dim pProgressor As ESRI.ArcGIS.esriSystem.IStepProgressor
        Dim pCursor As ESRI.ArcGIS.Framework.IMouseCursor
        Dim tCursor As ESRI.ArcGIS.Framework.IMouseCursor
        Dim pLayer As ApLayer
        Dim pXSLayer As ApLayer
        Dim pNewFLayer As IFeatureLayer
        Dim pNewFClass As IFeatureClass
        Dim pNewXSLayer As IFeatureLayer
        Dim pNewXSClass As IFeatureClass
        Dim pFLine As IPolyline
        Dim pXSLine As IPolyline
        Dim pXSFieldCheck As ApField
        Dim pFieldCheck As ApField
        Dim iXSField As Integer
        Dim iStatus As Integer
        Dim iFieldCheck As Integer
        Dim pXSFields As ApFields
        Dim pFields As ApFields
        Dim pFLineNoFeatures As IEnumFeature
        Dim pPolylineIntersection As IEnumFeature
        Dim pFeatureLayer As IFeatureLayer
        Dim m_pBookmarks As ArrayList
        Dim iMarkerPos As Integer
        Dim lReachOID As Integer
        Dim lFlowpathOID As Integer
        Dim sReachLineType As String
        Dim iLineTypeReturn As Integer
        Dim iField As Integer
        Dim iFields As Integer

        Dim lProgStep As Int32

        Dim pStatusBar As IStatusBar

        Dim pNewFeature As IFeature

        Dim cLineTypeApFields As ApFields

        Dim cXSLineTypeApField As ApField

        Dim iError As Integer

        Dim dProfileM As Double
        Dim lHydroID As Integer
        Dim lPreviousHydroID As Integer
        Dim dRiverStationCode As Double
        Dim iRiverStationCodeIndex As Integer
        Dim iLLengthIndex As Integer
        Dim dLLength As Double

        Dim iRLengthIndex As Integer
        Dim dRLength As Double

        Dim iChLengthIndex As Integer
        Dim dChLength As Double

        Dim dLeftLength As Double
        Dim dRightLength As Double
        Dim dChannelLength As Double

        Dim iReachLineType As Integer

        Dim pQueryFilter As IQueryFilter
        Dim pFeatureClass As IFeatureClass

        Dim vHydroID As Object
        Dim lXSCutlineOID As Integer
        Dim pRowCursor As ICursor
        Dim pDataset As IDataset
        Dim pWorkspace As IWorkspace

        Dim pPath As IPath
        Dim pPoint As IPoint
        Dim pPoint1 As IPoint
        Dim pPoint2 As IPoint

        Dim pFirstFCLeftFeature As IFeature
        Dim sLineType As String
        Dim pLastFCLeftFeature As IFeature

        Dim pFirstFCRightFeature As IFeature
        Dim pLastFCRightFeature As IFeature

        Dim pFirstFCChannelFeature As IFeature
        Dim pLastFCChannelFeature As IFeature

        Dim pDistance As Double

        Dim dFirstFCLeftDistAlongCurve As Double
        Dim dLastFCLeftDistAlongCurve As Double

        Dim dFirstFCRightDistAlongCurve As Double
        Dim dLastFCRightDistAlongCurve As Double

        Dim dFirstFCChannelDistAlongCurve As Double
        Dim dLastFCChannelDistAlongCurve As Double

        Dim iRecordCount As Integer

        Dim bFirstFlowpathFound As Boolean
        Dim bFirstFlowpathRightFound As Boolean
        Dim bFirstFlowpathChannelFound As Boolean

        Dim iCounter As Integer

        Dim bFirstXSLeftFeature As Boolean

        Dim cFlowCurve As ICurve
        Dim pNoFeaturesCount As IFeatureCursor
        Dim pFeature2 As IFeature

        Dim pSpatialFilter As ISpatialFilter
        Dim dFlowpathTotalRightLength As Double
        Dim dRightDistAlongCurve As Double
        Dim pFlowpathRightFeature As IFeature
        Dim bFirstXSRightFeature As Boolean

        Dim dFlowpathTotalChannelLength As Double

        Dim dChannelDistAlongCurve As Double

        Dim pFlowpathChannelFeature As IFeature
        Dim bFirstXSChannelFeature As Boolean

        Dim dFlowpathTotalLeftLength As Double
        Dim dLeftDistAlongCurve As Double
        Dim pFlowpathLeftFeature As IFeature

        Dim cCuttoff As Double
        Dim iCutOffType As Integer
        Dim iCutOffLCRType As Integer
        Dim iReachTypeIndex As Integer

        Dim lPreviousRivername As String
        Dim lPreviousReachname As String

        Dim lCurrentFeatureRiverStationCode As Double

        Dim fPreviousFeatureMaxProfileM As Double

        Dim pSpatialFilter2 As ISpatialFilter

        Dim lFlowpathOIDUsed As Double

        Dim pFeatureLayer2 As ESRI.ArcGIS.Carto.IFeatureLayer
        Dim pTopoOp As ESRI.ArcGIS.Geometry.ITopologicalOperator
        Dim pPointCollection As ESRI.ArcGIS.Geometry.IPointCollection
        Dim pGeometryCollection As ESRI.ArcGIS.Geometry.IGeometryCollection
        Dim fsFeatureSel As IFeatureSelection
        Dim pFeatureCursor3 As IFeatureCursor

        Dim pNoFeaturesCount2 As IFeatureCursor
        Dim pFeature3 As IFeature
        Dim pCurrentFeature As IFeature

        Dim pFeatureCursorTempXSLines As IFeatureCursor
        Dim pFeatureCount As IFeatureCursor
        Dim cXSCutLinesApFields As ApFields

        Dim cXSReachLengthsApFields As ApFields

        Dim iStartProgStep As Integer
        Dim iEndProgStep As Integer
        Dim iDecProgStep As Integer

        Dim iStartProgSubstep As Integer
        Dim iEndProgSubstep As Integer
        Dim iDecProgSubstep As Integer

        Dim iSumSubsteps As Integer

        Dim iDiffSubsteps As Integer


        Dim lStartProgSubstep As Int32
        Dim lEndProgSubstep As Int32
        Dim lDecProgSubstep As Int32

        Dim lSumSubsteps As Int32


        Dim lDiffSubsteps As Int32

        Dim iStepOffset As Integer
        Dim lStepOffset As Int32

        Dim pOutGrid As IGeoDataset

        Dim i As Integer

        Dim iNewStep As Integer

        Dim iCurrentSubstep As Integer

        Dim sLayerName As String
        Dim sLayerType As String
        Dim sLayerMessage As String
        Dim pDistanceArea As IPoint
        Dim pNextFeature3 As IFeature

        Dim iCounter2 As Integer

        Dim lJunctionType As Integer

        Dim iLayerCount As Integer

        Dim lPreviousFeatureOID As Integer
        Dim pTemptNextFeature2 As IFeature

        Dim pNextFeature2 As IFeature

        Dim pFlowpathNextFeature As IFeature
        Dim pTempFlowpathNextFeature As IFeature

        Dim dTempFirstFCLeftDistAlongCurve As Double
        Dim dTempFirstFCRightDistAlongCurve As Double
        Dim dTempFirstFCChannelDistAlongCurve As Double

        Dim pTempFirstFCLeftFeature As IFeature
        Dim pTempFirstFCRightFeature As IFeature
        Dim pTempFirstFCChannelFeature As IFeature

        Dim bFirstLeftFlowpathFound As Boolean
        Dim bFirstRightFlowpathFound As Boolean
        Dim bFirstChannelFlowpathFound As Boolean

        Dim dBeforeFirstXSCutLineRightDist As Double
        Dim dBeforeFirstXSCutLineLeftDist As Double
        Dim dBeforeFirstXSCutLineChannelDist As Double

        Dim dBeforeLastXSCutLineRightDist As Double
        Dim dBeforeLastXSCutLineLeftDist As Double
        Dim dBeforeLastXSCutLineChannelDist As Double

        Dim lpCurrentFeature As IFeature
        Dim lpNextFeature As IFeature

        Dim dTotalRightTravelLine As Double
        Dim dTotalLeftTravelLine As Double
        Dim dTotalChannelTravelLine As Double

        Dim bFirstXSLeftFromReachFound As Boolean

        Dim dRightTravelLine As Double
        Dim dLeftTravelLine As Double
        Dim dChannelTravelLine As Double

        Dim dCurveLength As Double
        Dim pFeature2Seg As ICurve
        Dim pFeatureSeg As ICurve
        Dim pPointTemp As IPoint
        Dim pXSPoint As IPoint

        Dim dXSRightStation As Double
        Dim dXSLeftStation As Double
        Dim dXSChannelStation As Double


        Dim dFromMeasure As Double
        Dim dToMeasure As Double
        Dim bundef As Boolean

        Dim jPreviousFeatureOID As Integer

        Dim dXSLeftLengthField As Double
        Dim dXSRightLengthField As Double
        Dim dXSChannelLengthField As Double

        Dim dTempLeftDist As Double
        Dim dTempRightDist As Double
        Dim dTempChannelDist As Double

        Dim pFlowpathTempChannelFeature As IFeature
        Dim pFlowpathTempLeftFeature As IFeature
        Dim pFlowpathTempRightFeature As IFeature

        Dim bFirstLeftXSLeftFromReachFound As Boolean
        Dim bFirstRightXSRightFromReachFound As Boolean
        Dim bFirstChannelXSChannelFromReachFound As Boolean

        Dim sRiverCode As String
        Dim dLastTempRightDist As Double

        Dim dLastTempLeftDist As Double

        Dim dLastTempChannelDist As Double

        Dim sReachname As String

        Dim pFeatureList As dCollection
        Dim pFeatureOIDList As Dictionary(Of String, Integer)

        Dim pTableSort As ESRI.ArcGIS.Geodatabase.ITableSort
        Dim pFieldCheck2 As ApField

        Dim pCursor2 As ESRI.ArcGIS.Geodatabase.ICursor
        Dim pQueryFilter2 As IQueryFilter
        Dim lFeatureCount As Integer
        Dim pRow As IRow
        Dim vKey As Object
        Dim sReachLength As String

        Dim dLastTotalLeftLength As Double
        Dim dLastTotalRightLength As Double
        Dim dLastTotalChannelLength As Double

        Dim lPreviousFlowPathOID As Integer

        Dim pCurserTracker As ITrackCancel
        Dim sErrDesc As String

        ' Runtime errors jump straight to CleanUp and skip ApErrorHandler, which only runs for
        ' failures reached through GoTo ErrorHandler.
        On Error GoTo CleanUp

        ' Refreshes the map, editor and help topic from the program manager's application, even
        ' when the wrapper skipped Init.
        Init(ApConfigWork.pApProgMgr.pApp)

        ' The mouse cursor object exists only when debugging is off, which is why the later
        ' SetCursor call carries the same guard.
        If GeoRasNetConfig.g_iRunDebug = DebugFlag.DebugOff Then
            pCursor = New MouseCursorClass()
        End If

        ' An empty or missing layer set stops the run before any layer is touched.
        If cApLayers Is Nothing Then
            iError = 20003
            sMsg = "Problem with the input layers,Operation cancelled!"
            GoTo ErrorHandler
        End If

        If cApLayers.Count = 0 Then
            iError = 20003
            sMsg = "Problem with input layers,Operation cancelled!"
            GoTo ErrorHandler
        End If

        ' At any debug level above zero, every resolved layer is listed with its tag and details
        ' in one box before the work starts.
        If pApProgMgr.pUtils.ProgDebugLevel > 0 Then
            For Each pLayer In cApLayers.Values
                iLayerCount = iLayerCount + 1
                sMsg = sMsg & "Layer" & CStr(iLayerCount) & "=" & _
                pLayer.TagName & vbCrLf
                sMsg = sMsg & pLayer.ToString("  ") & vbCrLf
            Next
            MsgBox(sMsg, MsgBoxStyle.OkOnly, sTitle)
        End If
        'grab the layers one by one


        pLayer = cApLayers.GetApLayerByTagName("Flowpaths")
        ' These tags must match the layer names given in the wrapper's aLayers list; pLayer holds
        ' the flowpaths and pXSLayer holds the cut lines.
        pXSLayer = cApLayers.GetApLayerByTagName("XSCutLines")


        ' pNewFClass holds the flowpath class from here on, and pNewXSClass, set below, holds the
        ' cut line class.
        pFeatureLayer = DirectCast(pLayer.pLayer, ESRI.ArcGIS.Carto.IFeatureLayer)
        If Not pFeatureLayer.Valid Then
            iError = 20003
            sMsg = "Flowpath layer is invalid."
            GoTo ErrorHandler
        End If

        pNewFClass = pFeatureLayer.FeatureClass
        Dim pCheckFLCount As Integer
        ' An empty flowpath class would leave every length at zero, so the run stops.
        pCheckFLCount = pNewFClass.FeatureCount(Nothing)
        If pCheckFLCount = 0 Then
            iError = 20003
            sMsg = "No features found in flowpath layer."
            GoTo ErrorHandler
        End If

        pFeatureLayer = DirectCast(pXSLayer.pLayer, ESRI.ArcGIS.Carto.IFeatureLayer)
        If Not pFeatureLayer.Valid Then
            iError = 20003
            sMsg = "Cross-section 2D layer is invalid."
            GoTo ErrorHandler
        End If

        pNewXSClass = pFeatureLayer.FeatureClass

        Dim pCounterCheck As Integer
        ' Without cut lines there is nothing to write, so the run stops before the edit session
        ' starts.
        pCounterCheck = pNewXSClass.FeatureCount(Nothing)
        If pCounterCheck = 0 Then
            iError = 20003
            sMsg = "No features found in cross-section layer."
            GoTo ErrorHandler
        End If


        'check HydroID of the XSCutLine

        pXSFieldCheck = pXSLayer.Fields.GetApFieldByTagName("HydroID")
        ' FindField resolves the configured HydroID field name to its column index in the cut line
        ' class.
        iXSField = pNewXSClass.FindField(pXSFieldCheck.Name)

        iStatus = MiscUtil.CheckHydroID(pNewXSClass, iXSField)

        ' A status of -99 is reported as invalid HydroIDs; any other nonzero status is reported as
        ' the OID of a cut line whose HydroID is null.
        If iStatus <> 0 Then
            If iStatus = -99 Then
                iError = 20003
                sMsg = "HydroID for cross-section features are invalid."
            Else
                iError = 20003
                sMsg = "HydroID for cross-section feature OID " & CStr(iStatus) & _
                    " is null."
            End If
            GoTo ErrorHandler
        End If

        ' pXSFieldCheck is reused here for ProfileM, and its field name later becomes the sort
        ' field for each river's cut lines.
        pFieldCheck = pLayer.Fields.GetApFieldByTagName("LineType")
        pXSFieldCheck = pXSLayer.Fields.GetApFieldByTagName("ProfileM")

        'allow for multiple river codes.
        Dim pXSRiverCodeCheck As ApField
        ' RiverCode splits the cut lines into separate river groups, each measured on its own.
        pXSRiverCodeCheck = pXSLayer.Fields.GetApFieldByTagName("RiverCode")


        Dim pXSLTravelLeftLengthApField As ApField
        Dim pXSLTravelRightLengthApField As ApField
        Dim pXSLTravelChannelLengthApField As ApField

        ' These three fields receive the computed left, right and channel lengths.
        pXSLTravelLeftLengthApField = _
            pXSLayer.Fields.GetApFieldByTagName("LLength")
        pXSLTravelRightLengthApField = _
            pXSLayer.Fields.GetApFieldByTagName("RLength")
        pXSLTravelChannelLengthApField = _
            pXSLayer.Fields.GetApFieldByTagName("ChLength")

        ' FindField returns -1 for a name that is not present, and a later Value call with that
        ' index raises an error that ends in CleanUp.
        iFieldCheck = pNewFClass.FindField(pFieldCheck.Name)
        Dim iXSRiverCodeCheck As Integer
        iXSRiverCodeCheck = pNewXSClass.FindField(pXSRiverCodeCheck.Name)

        iLLengthIndex = pNewXSClass.FindField(pXSLTravelLeftLengthApField.Name)
        iRLengthIndex = pNewXSClass.FindField(pXSLTravelRightLengthApField.Name)
        iChLengthIndex = pNewXSClass.FindField(pXSLTravelChannelLengthApField.Name)

        pStatusBar = m_pApp.StatusBar

        pProgressor = pStatusBar.ProgressBar

        ' The status bar progressor shows one step per cut line visited.
        pProgressor.Show()

        If GeoRasNetConfig.g_iRunDebug = DebugFlag.DebugOff Then
            pCursor.SetCursor(2)
        End If

        m_pApp.StatusBar.Message(0) = "Calculate downstream reach lengths ..."

        ' One point object is reused as the output of every QueryPointAndDistance call.
        pXSPoint = New PointClass
        pFeatureList = New dCollection

        ' This first pass collects the river codes and checks that each cut line has one, before
        ' any edit begins.
        pFeatureCursorTempXSLines = pNewXSClass.Search(Nothing, False)
        pFeature3 = pFeatureCursorTempXSLines.NextFeature

        Dim bundef2 As Boolean
        Do Until pFeature3 Is Nothing

            ' A null RiverCode stops the run with the quiet 20000 code and a message naming the
            ' cut line's OID.
            bundef2 = MiscUtil.IsDataNull(pFeature3, iXSRiverCodeCheck)

            If bundef2 = True Then
                iError = 20000


                sMsg = vbCrLf & "RiverCode attribute is not populated " & vbCrLf & "for XS CutLine feature OID = " & pFeature3.OID

                GoTo ErrorHandler

            End If

            sRiverCode = pFeature3.Value(iXSRiverCodeCheck)
            ' The code is added with itself as the key; the main loop below walks those keys.
            pFeatureList.Add(sRiverCode, sRiverCode)


            pFeature3 = pFeatureCursorTempXSLines.NextFeature

        Loop
        ' Releases the first-pass cursor before the edit session opens.
        If Not pFeatureCursorTempXSLines Is Nothing Then
            MiscUtil.ReleaseComObject _
                                        (pFeatureCursorTempXSLines)

            pFeatureCursorTempXSLines = Nothing
        End If
        ' The progress range equals the cut line count. Each cut line is visited once in its river
        ' group, so the bar ends full when every row is reached.
        iCounter = pNewXSClass.FeatureCount(Nothing)
        If iCounter > 0 Then

            pProgressor.MaxRange = iCounter
            pProgressor.MinRange = 0

            pProgressor.Message = "Calculating downstream reach length for XS CutLines..."

            pProgressor.StepValue = 1
            pProgressor.Position = 0

        End If


        pDataset = CType(pNewXSClass, ESRI.ArcGIS.Geodatabase.IDataset)

        pWorkspace = pDataset.Workspace

        ' The edit session is opened on the cut lines' workspace, and every Value and Store call
        ' below relies on it.
        m_pEditor.StartEditing(pWorkspace)

        ' Continue on this tracker returns False once the user presses Esc, which the row loop
        ' checks.
        pCurserTracker = New ESRI.ArcGIS.Display.CancelTracker

        sReachLength = pXSFieldCheck.Name

        ' lHydroID is only a running counter for the progress text, not the HydroID attribute.
        lHydroID = 0
        For Each vKey In pFeatureList.ReturnKeys

            pTableSort = New TableSort
            pQueryFilter2 = New QueryFilter
            ' Single quotes in the code are doubled, so O'Neil becomes the literal 'O''Neil' in
            ' the where clause.
            pQueryFilter2.WhereClause = pXSRiverCodeCheck.Name & " = '" & Replace(CStr(vKey), "'", "''") & "'"

            lFeatureCount = pNewXSClass.FeatureCount(pQueryFilter2)

            ' TableSort sorts ascending by default, so rows arrive from the lowest ProfileM upward
            ' within the river group.
            With pTableSort
                .Fields = sReachLength
                .QueryFilter = pQueryFilter2
                .Table = CType(pNewXSClass, ITable)
            End With

            pTableSort.Sort(Nothing)

            pCursor2 = pTableSort.Rows

            pRow = pCursor2.NextRow

            ' All per-river state starts fresh, so lengths never run across two river codes.
            pFirstFCLeftFeature = Nothing
            pFirstFCRightFeature = Nothing
            pFirstFCChannelFeature = Nothing

            ' After a cut line is handled on a flowpath, each travel line equals that flowpath's
            ' length minus the cut line's distance along it, which is the part of the flowpath
            ' downstream of that cut line.
            dLeftTravelLine = 0
            dRightTravelLine = 0
            dChannelTravelLine = 0

            ' The temp distances hold how far along its flowpath the last handled cut line lies.
            dTempLeftDist = 0
            dTempRightDist = 0
            dTempChannelDist = 0

            bFirstLeftFlowpathFound = True
            bFirstRightFlowpathFound = True
            bFirstChannelFlowpathFound = True

            Do Until pRow Is Nothing
                lHydroID = lHydroID + 1

                pProgressor.Step()
                pProgressor.Message = _
                    "Calculating downstream reach length for cross-section " & _
                                                        CStr(lHydroID) & " ... Hit Esc to Cancel"

                pCurrentFeature = CType(pRow, IFeature)

                'check to see if operation is cancelled
                If pCurserTracker.Continue() = False Then
                    ' Esc gives the quiet 20000 code; CleanUp then discards every length written
                    ' so far in this run.
                    iError = 20000
                    sMsg = "Operation cancelled by the user!"
                    GoTo ErrorHandler
                End If

                ' Zeros are set first, so a side that no flowpath crosses holds 0 when Store runs
                ' for another side; a cut line that crosses no flowpath never reaches Store.
                pCurrentFeature.Value(iLLengthIndex) = 0
                pCurrentFeature.Value(iRLengthIndex) = 0
                pCurrentFeature.Value(iChLengthIndex) = 0
                ' Selects flowpaths that intersect the cut line; the flowpath class's shape field
                ' must be named SHAPE for this filter.
                pSpatialFilter = New SpatialFilter
                With pSpatialFilter
                    .Geometry = pCurrentFeature.Shape
                    .GeometryField = "SHAPE"
                    .SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects
                End With

                Dim iNoIntersectFlowpathsCount As Integer

                iNoIntersectFlowpathsCount = pNewFClass.FeatureCount(pSpatialFilter)

                ' A cut line may cross at most three flowpaths, which is one each for the left,
                ' right and channel line types.
                If iNoIntersectFlowpathsCount > 3 Then
                    sMsg = "The XS CutLine OID " & CStr(pCurrentFeature.OID) & _
                        " intersects more than 3 flowpath features!"
                    iError = 20003
                    GoTo ErrorHandler
                End If

                ' Each flowpath found updates only the side named by its LineType.
                pEnumFeature = pNewFClass.Search(pSpatialFilter, False)

                pNextFeature3 = pEnumFeature.NextFeature

                Do Until pNextFeature3 Is Nothing

                    pTopoOp = CType(pNextFeature3.Shape, ESRI.ArcGIS.Geometry.ITopologicalOperator)
                    ' Intersecting with a zero-dimensional result gives the crossing points
                    ' between the flowpath and the cut line.
                    pGeometryCollection = CType(pTopoOp.Intersect(pCurrentFeature.Shape, _
                                        esriGeometryDimension.esriGeometry0Dimension), ESRI.ArcGIS.Geometry.IGeometryCollection)

                    ' Exactly one crossing point is required; none or several stops the run with
                    ' both OIDs in the message.
                    If pGeometryCollection.GeometryCount = 0 Then
                        sMsg = "Error! No intersection between polylines:" & _
                        vbCrLf & "Flowpath OID = " & pNextFeature3.OID & vbCrLf & _
                        "XS Line OID = " & pCurrentFeature.OID
                        iError = 20003
                        GoTo ErrorHandler


                    ElseIf pGeometryCollection.GeometryCount > 1 Then
                        sMsg = "Error! More than 1 intersection point between polylines:" & _
                        vbCrLf & "River OID = " & pNextFeature3.OID & vbCrLf & _
                        "XS Line OID = " & pCurrentFeature.OID
                        iError = 20003
                        GoTo ErrorHandler
                    End If

                    pPointTemp = CType(pGeometryCollection.Geometry(0), ESRI.ArcGIS.Geometry.IPoint)


                    pFeatureSeg = CType(pNextFeature3.Shape, ESRI.ArcGIS.Geometry.ICurve)
                    ' With asRatio False, pDistance receives the distance from the flowpath's
                    ' start to the crossing. dFromMeasure and bundef receive the offset from the
                    ' curve and the side flag, and neither is used.
                    Call pFeatureSeg.QueryPointAndDistance _
                    (esriSegmentExtension.esriNoExtension, pPointTemp, _
                    False, pXSPoint, pDistance, dFromMeasure, bundef)

                    ' A null LineType stops the run with the quiet 20000 code.
                    bundef2 = MiscUtil.IsDataNull(pNextFeature3, iFieldCheck)
                    If bundef2 = True Then
                        iError = 20000

                        sMsg = vbCrLf & "Linetype attribute is not populated " & vbCrLf & "for flowpath feature OID = " & pNextFeature3.OID

                        GoTo ErrorHandler

                    End If


                    sLineType = pNextFeature3.Value(iFieldCheck)


                    ' Line types are compared without regard to case; a value other than Left,
                    ' Right or Channel leaves that flowpath without effect.
                    If Trim(sLineType.ToLower) = "Left".ToLower Then
                        ' For the first left crossing on a river, the travel line is 0. On a
                        ' 1000-long flowpath crossed at 900, LLength becomes 1000 - 900 - 0 = 100,
                        ' and the travel line becomes 100.
                        If bFirstLeftFlowpathFound = True Then
                            pCurrentFeature.Value(iLLengthIndex) = CType(pFeatureSeg.Length - _
                                pDistance - dLeftTravelLine, Double)

                            dLeftTravelLine = dLeftTravelLine + pCurrentFeature.Value(iLLengthIndex)

                            dTempLeftDist = pDistance
                            pFirstFCLeftFeature = pNextFeature3
                            bFirstLeftFlowpathFound = False
                        Else
                            ' The flowpath has changed. If the previous cut line lay 50 along the
                            ' old flowpath, and the new flowpath is 800 long and crossed at 700,
                            ' the travel line becomes 100 and LLength becomes 150, the path length
                            ' when the new flowpath ends where the old one starts.
                            If pNextFeature3.OID <> pFirstFCLeftFeature.OID Then
                                'because the previous flowpath OID has changed

                                dLeftTravelLine = pFeatureSeg.Length - pDistance

                                pCurrentFeature.Value(iLLengthIndex) = dLeftTravelLine + dTempLeftDist

                            Else
                                'before and after flowapth indices are the same 
                                'and the previous flowpath OID has not changed

                                pCurrentFeature.Value(iLLengthIndex) = pFeatureSeg.Length - pDistance - dLeftTravelLine

                                ' On the same flowpath, continuing the 1000-long example, the next
                                ' crossing at 600 gives LLength = 1000 - 600 - 100 = 300, the gap
                                ' from 900 to 600, and the travel line becomes 400.
                                dLeftTravelLine = dLeftTravelLine + pCurrentFeature.Value(iLLengthIndex)

                            End If

                            ' Remembers this crossing's distance and flowpath for the next cut
                            ' line on the left side.
                            dTempLeftDist = pDistance
                            pFirstFCLeftFeature = pNextFeature3
                        End If

                    ElseIf sLineType.ToLower = "Right".ToLower Then

                        ' Right-side lengths follow the same three cases as the left side, using
                        ' their own travel line, temp distance and flowpath.
                        If bFirstRightFlowpathFound = True Then

                            pCurrentFeature.Value(iRLengthIndex) = CType(pFeatureSeg.Length - _
                                pDistance - dRightTravelLine, Double)

                            dRightTravelLine = dRightTravelLine + pCurrentFeature.Value(iRLengthIndex)

                            dTempRightDist = pDistance
                            pFirstFCRightFeature = pNextFeature3


                            bFirstRightFlowpathFound = False
                        Else
                            If pNextFeature3.OID <> pFirstFCRightFeature.OID Then
                                'because the previous flowpath OID has changed

                                dRightTravelLine = pFeatureSeg.Length - pDistance

                                pCurrentFeature.Value(iRLengthIndex) = dRightTravelLine + dTempRightDist
                            Else
                                'before and after flowapth indices are the same 
                                'and the previous flowpath OID has not changed


                                pCurrentFeature.Value(iRLengthIndex) = pFeatureSeg.Length - pDistance - dRightTravelLine

                                dRightTravelLine = dRightTravelLine + pCurrentFeature.Value(iRLengthIndex)

                            End If

                            dTempRightDist = pDistance

                            pFirstFCRightFeature = pNextFeature3

                        End If


                    ElseIf sLineType.ToLower = "Channel".ToLower Then
                        ' Channel lengths follow the same three cases, using the channel travel
                        ' line, temp distance and flowpath.
                        If bFirstChannelFlowpathFound = True Then

                            pCurrentFeature.Value(iChLengthIndex) = CType(pFeatureSeg.Length - _
                                pDistance - dChannelTravelLine, Double)
                            dChannelTravelLine = dChannelTravelLine + pCurrentFeature.Value(iChLengthIndex)

                            dTempChannelDist = pDistance

                            pFirstFCChannelFeature = pNextFeature3


                            bFirstChannelFlowpathFound = False
                        Else
                            If pNextFeature3.OID <> pFirstFCChannelFeature.OID Then
                                dChannelTravelLine = pFeatureSeg.Length - pDistance

                                pCurrentFeature.Value(iChLengthIndex) = dChannelTravelLine + dTempChannelDist
                            Else
                                pCurrentFeature.Value(iChLengthIndex) = pFeatureSeg.Length - pDistance - dChannelTravelLine

                                dChannelTravelLine = dChannelTravelLine + pCurrentFeature.Value(iChLengthIndex)

                            End If
                            dTempChannelDist = pDistance
                            pFirstFCChannelFeature = pNextFeature3


                        End If
                    End If

                    ' Store runs once for each crossing flowpath, each time saving whatever sides
                    ' have been set so far.
                    pCurrentFeature.Store()
                    pNextFeature3 = pEnumFeature.NextFeature
                Loop

                ' Releases the flowpath cursor before the next cut line opens a new one.
                If Not pEnumFeature Is Nothing Then
                    MiscUtil.ReleaseComObject _
                                                    (pEnumFeature)
                    pEnumFeature = Nothing
                End If

                pRow = pCursor2.NextRow

            Loop

            ' Releases the sorted cursor of the finished river group.
            If Not pCursor2 Is Nothing Then
                MiscUtil.ReleaseComObject _
                                                (pCursor2)
                pCursor2 = Nothing
            End If

            'reset these variables
            bFirstLeftFlowpathFound = True
            ' The flags and features are cleared again so nothing from this river reaches the next
            ' one.
            bFirstRightFlowpathFound = True
            bFirstChannelFlowpathFound = True

            pFirstFCLeftFeature = Nothing
            pFirstFCRightFeature = Nothing
            pFirstFCChannelFeature = Nothing


        Next

        pFirstFCLeftFeature = Nothing
        pFirstFCRightFeature = Nothing
        pFirstFCChannelFeature = Nothing

        If Not pFeatureCursorTempXSLines Is Nothing Then
            MiscUtil.ReleaseComObject _
                                        (pFeatureCursorTempXSLines)

            pFeatureCursorTempXSLines = Nothing
        End If

        ' Only the normal path reaches this point, and it saves every length written in this run.
        m_pEditor.StopEditing(True)
        ' Err.Number is still 0 on this path, which the wrapper reads as success.
        CalcXSReachLengthsWk = Err.Number
        pProgressor.Hide()

        ' Keeps the normal path out of the ErrorHandler and CleanUp blocks below.
        Exit Function


ErrorHandler:
        ' Reports sMsg under code 20001 whatever iError holds, then falls through into CleanUp.
        GeoRasNetConfig.ApErrorHandler(20001, "CalcXSReachLengthsWk", sMsg)
CleanUp:
        ' Releases whichever cursors are still open, since the failure may have come from any
        ' loop.
        If Not pCursor2 Is Nothing Then
            MiscUtil.ReleaseComObject _
                                        (pCursor2)
            pCursor2 = Nothing
        End If
        If Not pFeatureCursorTempXSLines Is Nothing Then
            MiscUtil.ReleaseComObject _
                                        (pFeatureCursorTempXSLines)

            pFeatureCursorTempXSLines = Nothing
        End If
        If Not pEnumFeature Is Nothing Then
            MiscUtil.ReleaseComObject _
                                        (pEnumFeature)
            pEnumFeature = Nothing
        End If

        CalcXSReachLengthsWk = Err.Number

        If Not pProgressor Is Nothing Then
            pProgressor.Hide()
        End If

        ' A session still open here means the run failed, so all its edits are dropped.
        If m_pEditor.EditState = esriEditState.esriStateEditing Then
            m_pEditor.StopEditing(False)
        End If


        ' With an error object whose message is not "20000", m_err takes the current Err
        ' description; without one, m_err takes the error number and description.
        If Not GeoRasNetConfig.g_oAppErr Is Nothing Then
            If GeoRasNetConfig.g_oAppErr.Message <> _
            CStr(20000) Then
                sErrDesc = Err.Description
                m_err = sErrDesc
            End If
        Else
            m_err = Err.Number & ", " & Err.Description

        End If

    End Function
    ''' <summary>
    ''' Returns dFlowLength unchanged when pFlowpathDown is Nothing. Otherwise, since both curve
    ''' variables come from pFlowFeature, the result is that curve's length, doubled when the two
    ''' features' OIDs differ.
    ''' </summary>
    Private Function GetFlowLength _
        (ByVal pFlowpathDown As IFeature, ByVal pFlowFeature As IFeature, ByVal dFlowLength As Double) As Double


        Dim cFlowCurve1 As ICurve = CType(pFlowFeature, ICurve)

        Dim cFlowCurve2 As ICurve = CType(pFlowFeature, ICurve)

        Dim dPartialFlowLength As Double

        If Not pFlowpathDown Is Nothing Then
            If pFlowpathDown.OID <> pFlowFeature.OID Then
                dFlowLength = cFlowCurve1.Length + cFlowCurve2.Length
            Else
                dFlowLength = cFlowCurve1.Length
            End If

        End If

        Return dFlowLength

    End Function
    ''' <summary>
    ''' Scans every feature and returns 0 when the field is populated throughout, the OID of the
    ''' first feature with a null value, or -99 if any runtime error occurs.
    ''' </summary>
    Private Function CheckHydroID _
        (ByVal pFC As IFeatureClass, ByVal iFieldIndex As Integer) As Integer
        On Error GoTo ErrorHandler
        'check to see that all HydroID are populated first
        Dim pCursor As IFeatureCursor
        pCursor = pFC.Search(Nothing, False)

        CheckHydroID = 0
        Dim pFeature As IFeature
        pFeature = pCursor.NextFeature
        Do Until pFeature Is Nothing
            If MiscUtil.IsDataNull(pFeature, iFieldIndex) = True Then
                ' The scan stops at the first null, so only one OID is ever reported.
                CheckHydroID = pFeature.OID
                Exit Do
            End If
            pFeature = pCursor.NextFeature
        Loop
        If Not pCursor Is Nothing Then
            MiscUtil.ReleaseComObject _
                                        (pCursor)
            pCursor = Nothing
        End If
        Exit Function

ErrorHandler:
        If Not pCursor Is Nothing Then
            MiscUtil.ReleaseComObject _
                                (pCursor)
            pCursor = Nothing
        End If
        ' The cursor is released before -99 is returned, so a failed check leaves no cursor open.
        Return -99
    End Function

End Class
