' Adds an ArcMap command that writes a station value onto each bridge/culvert feature by finding
' where it crosses a river centerline and interpolating between that river feature's FromSta and
' ToSta values. OnCreate and OnClick load the TelnoVik.xml configuration. OnClick then checks that
' the document is saved, closes any open edit session and calls CalcBCStationsWp. CalcBCStationsWp
' describes the needed layers and fields, lets the framework resolve them, and passes the result
' to CalcBCStationsWk, which does the geometry work inside its own edit session. When the worker
' fails, it reports back through the shared m_err field, which the wrapper shows unless it runs
' silently.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.Output
Imports ESRI.APWR.GISXDE.Utils
Imports ESRI.APWR.ApFramework
Imports ESRI.APWR.GISXDE

''' <summary>
''' The three GUID constants below fix the COM identity under which ArcMap registers and finds this
''' command, so changing any of them makes it a different command to the host.
''' </summary>
<ComClass(clsMGeomBridgeStations.ClassId, clsMGeomBridgeStations.InterfaceId, clsMGeomBridgeStations.EventsId)> _
Public Class clsMGeomBridgeStations
    Inherits BaseCommand

#Region "COM GUIDs"
    Public Const ClassId As String = "C9BADF45-B7F4-4AC5-BC96-B9ED78179E68"
    Public Const InterfaceId As String = "69E3E9B1-E821-4EBD-96FA-FB3B0B51FD57"
    Public Const EventsId As String = "2CFB3216-F105-49D4-BDE3-8388977231CE"
#End Region

#Region "Methods"


    ' ReSharper disable once UnusedMember.Global
    ' ReSharper disable once RedundantAssignment
    <ComRegisterFunction()> _
    Public Shared Sub Reg(ByVal regKey As String)
        ' Runs during COM registration and adds the class to the ArcMap commands category, so the
        ' command can be found in the host's customize list.
        MxCommands.Register(regKey)
    End Sub

    ' ReSharper disable MemberCanBePrivate.Global
    ' ReSharper disable once UnusedMember.Global
    ' ReSharper disable once RedundantAssignment
    <ComUnregisterFunction()> _
    Public Shared Sub Unreg(ByVal regKey As String)
        ' Reverses Reg by removing the class from the ArcMap commands category during COM
        ' unregistration.
        MxCommands.Unregister(regKey)
    End Sub
    ' ReSharper restore MemberCanBePrivate.Global
    Public Sub New()
        Try
        ' These inherited BaseCommand fields set what ArcMap shows for the command, and the
        ' category groups it under GeoRasNet.
        m_caption = "Stationing"
        m_category = "GeoRasNet"
        m_message = "Stationing"
        m_toolTip = "Stationing"
        m_name = "Stationing"
        m_helpID = 31
        m_helpFile = GeoRasNetConfig.g_sHelpFileName
        Catch ex As Exception
            ' ReSharper disable LocalizableElement
            MsgBox("ApCommand construction failure: " & ex.Message, vbExclamation, "Warning")
            ' ReSharper restore LocalizableElement
        Finally
        End Try
    End Sub

    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try
            ' m_pApp and m_pMXDoc are set only when the hook is an ArcMap application; OnClick
            ' relies on m_pApp afterwards.
            If TypeOf hook Is IMxApplication Then
                m_pApp = CType(hook, IApplication)
                m_pMXDoc = CType(m_pApp.Document, IMxDocument)

                GeoRasNetConfig.initConfig("TelnoVik.xml", False, "Ap", 0, "")
            End If
        Catch ex As Exception
            ApConfigBasic.ShowMsg("ApCommand creation failure: " & ex.Message, _
                    vbExclamation, "Warning", False, -1L)
        Finally
        End Try
    End Sub

    Public Overrides Sub OnClick()
        Try
            GeoRasNetConfig.initConfig("TelnoVik.xml", False, "Ap", 0, "")
            m_pMXDoc = CType(m_pApp.Document, IMxDocument)
            m_pMap = m_pMXDoc.FocusMap

            ' Stops here when IsDocumentSaved returns False; the given text is the prompt it uses.
            Dim lOk As Boolean = ApConfigWork.apProgMgr.pUtils.IsDocumentSaved(m_pApp, "Please save the ArcMap document before continuing.", m_toolTip, False)
            If (lOk = False) Then
                return
            End If

            m_pMXDoc = CType(m_pApp.Document, IMxDocument)
            m_pMap = m_pMXDoc.FocusMap
            m_pEditor = ApConfigWork.Editor

            ' Loads the configuration again only when the framework flag says the XML has not been
            ' loaded yet.
            If (GeoRasNetConfig.g_bXmlLoaded = False) Then
                GeoRasNetConfig.initConfig("TelnoVik.xml", False, "Ap", 0, "")
            End If

            If ApConfigWork.pApProgMgr Is Nothing Then
                Return
            End If

            ' Looks up the help topic for the BridgesCulvertsStationing function in the
            ' configuration node, with a resource string as the default.
            m_sHelpTopic = ApConfigWork.pApProgMgr.GetFunctionParam(ApConfig.ConfigNodeName(""), _
                    "BridgesCulvertsStationing", _
                    ApConfigWork.pApProgMgr.GetResString(CType(102, ApConfigWork.ApKeyConstants)), _
                    "", "")
            ' An empty lookup result falls back to the command caption, so m_sHelpTopic is never
            ' empty when passed to the dialog parameters.
            m_sHelpTopic = IIf(m_sHelpTopic = "", m_caption, m_sHelpTopic)

            ' Ends any running edit session here, saving or discarding per the user's answer, so
            ' the worker can start its own session on the bridge workspace and commit or roll back
            ' only its own changes.
            If (m_pEditor.EditState = ESRI.ArcGIS.Editor.esriEditState.esriStateEditing) Then
                If (MsgBox("Do you want to save edits?", MsgBoxStyle.YesNo, "Assign River/ReachID to XS Cutlines") = MsgBoxResult.Yes) Then
                    m_pEditor.StopEditing(True)
                Else
                    m_pEditor.StopEditing(False)
                End If
            End If


            ' Passes 0 so the wrapper shows result messages; the returned code is not used
            ' further.
            Dim iErr As Integer = CalcBCStationsWp(0, m_pApp)

        Finally
        End Try

    End Sub

    ' ReSharper disable InconsistentNaming
    Public Overrides ReadOnly Property Enabled() As Boolean
        ' ReSharper restore InconsistentNaming
        Get
            ' Always enabled; the real preconditions are checked when OnClick runs.
            Enabled = True
        End Get
    End Property

    ''' <summary>
    ''' Binds the application, document, map and editor from the given hook and loads the
    ''' configuration if needed; any error is shown in a message box instead of being raised to the
    ''' caller.
    ''' </summary>
    Private Sub Init(ByVal hook As Object)
        On Error GoTo L0

        m_pApp = CType(hook, IApplication)
        m_pMXDoc = CType(m_pApp.Document, IMxDocument)
        m_pMap = m_pMXDoc.FocusMap
        m_pEditor = ApConfigWork.Editor

        If (GeoRasNetConfig.g_bXmlLoaded = False) Then
            GeoRasNetConfig.initConfig("TelnoVik.xml", False, "Ap", 0, "")
        End If
        Exit Sub
L0:
        ' ReSharper disable LocalizableElement
        MsgBox(Err.Number & ", " & Err.Description)
        ' ReSharper restore LocalizableElement
    End Sub
    '*****************************************************************
    'PURPOSE: Wrapper for command line or batch function.
    '
    'INPUT: isilent: 1 runs without result messages, 0 shows them
    '       pApp: the hosting application
    'RETURN: 0-success, not 0 failed
    '*****************************************************************
    Public Function CalcBCStationsWp(isilent As Integer, pApp As IApplication) As Integer
        ' Any runtime error jumps to L0, which reports it and returns Err.Number.
        On Error GoTo L0
        'declarations and initializations
        Dim sMsg As String

        Dim lErr As Integer

        'check for the presence of framework, needed only when run in standalone mode 
        If isilent = 1 Then
            ' In silent mode OnClick has not run, so Init must bind m_pApp and m_pEditor before
            ' the worker uses them.
            Init(pApp)
        End If
        If ApConfigWork.pApProgMgr Is Nothing Then
            MsgBox("ApFramework is not loaded, load the framework and try again!")
            Exit Function
        End If

        'declarations and initializations
        Dim cApLayers As ApLayers, cApFields As dCollection, agpThemeNames As String, agpFieldNames As String, sFieldTypes As String, sExcludeValues As String, sRequiredFields As String
        Dim spThemeNamesAlt As String, sFieldNamesAlt As String, sThemeTitles As String, sButtonParam As String, sFunctionParameters As String
        Dim sFrom As String, sTo As String
        Dim xArrFromParams As ArrayList, xArrToParams As ArrayList
        Dim xColFieldNames As Collection
        ' assemble graphic parameters for dialogs
        agpThemeNames = "Bridges,Stream2d" : agpFieldNames = "1,1" : sFieldTypes = "0,0" : sExcludeValues = "0,0" : sRequiredFields = "3,3" : spThemeNamesAlt = "" : sFieldNamesAlt = ""
        sThemeTitles = "Bridges,River" : sButtonParam = "Bridges/Culverts,Stream Centerline"
        ' assemble tool parameters
        sFunctionParameters = "Bridges,StreamCenterline"
        ' dialog layers 
        xArrFromParams = MiscUtil.Layers2ArrayList(agpThemeNames, agpFieldNames, sFieldTypes, sExcludeValues, sRequiredFields, spThemeNamesAlt, sFieldNamesAlt, sThemeTitles, sButtonParam, sFunctionParameters)
        ' ouput parameters 

        sFrom = "Station for Bridges/Culverts"
        ' sTo is the element name of the framework's current focus map.
        sTo = ApConfigWork.pApProgMgr.GetElementName(ApConfigWork.pApProgMgr.pMxDoc.FocusMap)
        'action params
        xArrToParams = MiscUtil.Params2ArrayList(sFrom, GeoRasNetConfig.g_sHelpFileName, m_sHelpTopic, 0, sTo, ApConfig.ConfigNodeName(""))
        ' fields
        ' the order is not important
        xColFieldNames = New Collection
        ' Each entry begins with a layer tag and a field tag; the worker looks fields up by
        ' exactly these tags, so renaming one here breaks the lookups there.
        xColFieldNames.Add("Stream2d, HydroID, 1, 1, 8, 0, 0, HydroID, HydroID, HydroID") ' required key field
        xColFieldNames.Add("Stream2d, ToSta, 1, 2, 13, 4, 1, ToSta, ToSta, ToSta")
        xColFieldNames.Add("Stream2d, FromSta, 1, 2, 13, 4, 1, FromSta, FromSta, FromSta")
        xColFieldNames.Add("Bridges, HydroID, 1, 1, 8, 0, 0, HydroID, HydroID, HydroID") ' required key field
        xColFieldNames.Add("Bridges, ProfileM, 0, 2, 13, 4, 0, ProfileM, Station, ProfileM")

        ' The framework resolves the layer and field descriptions into a collection; element 0
        ' holds the chosen layers, and Nothing stops the run.
        cApFields = MiscUtil.GetApLayersByWrapper(ApConfigWork.pApProgMgr, xArrFromParams, xArrToParams, xColFieldNames, Nothing, Nothing)

        If cApFields Is Nothing Then
            sMsg = "Problem with input themes.  Operation cancelled!"
            GeoRasNetConfig.ApErrorHandler(20001, "Stationing", sMsg)
            GoTo L0
        End If
        ' get layers
        cApLayers = CType(cApFields.GetValue(0), ApLayers)
        ' check layers 
        If cApLayers Is Nothing Then
            sMsg = "Problem with input themes.  Operation cancelled!"
            ' check the cause for standalone mode
            If Not GeoRasNetConfig.g_oAppErr Is Nothing Then
                ' An application error whose message is the code 20000 is not shown; the worker
                ' returns 20000 for user cancellation and for unpopulated station attributes.
                If GeoRasNetConfig.g_oAppErr.Message <> CStr(20000) Then
                    Dim sErr As String = GeoRasNetConfig.g_oAppErr.ToString()
                    ' ReSharper disable LocalizableElement
                    MsgBox(sErr & " " & sMsg, vbOKOnly, sFrom)
                    ' ReSharper restore LocalizableElement
                End If
            End If
        Else
            lErr = CalcBCStationsWk(ApConfigWork.pApProgMgr, cApLayers, sFrom)
            ' A worker result of 20000 suppresses both the success and the failure message; any
            ' other non-zero result shows m_err, the text the worker saved on its failure path.
            If lErr <> 20000 Then
                If isilent = 0 Then
                    ' check return codes 
                    If lErr = 0 Then
                        MsgBox("Stations for Bridges/Culverts determined successfully!", vbOKOnly, sFrom)
                    Else
                        MsgBox(m_err, vbOKOnly, sFrom)
                    End If
                End If
            End If
        End If
        ' Reaching this line means no runtime error occurred, so it returns 0; the worker's lErr
        ' is not part of this return value.
        Return Err.Number

L0:
        ' The error path returns the current Err.Number and shows either the application error's
        ' description or the number and description.
        CalcBCStationsWp = Err.Number

        ' for ArcGIS exceptions, show the text message
        ' check the cause for standalone mode
        If Not GeoRasNetConfig.g_oAppErr Is Nothing Then
            If GeoRasNetConfig.g_oAppErr.Message <> CStr(20000) Then
                Dim sErr As String = Err.Description
                ' ReSharper disable LocalizableElement
                MsgBox(sErr, vbOKOnly, sFrom)
                ' ReSharper restore LocalizableElement
            End If
        Else
            ' ReSharper disable LocalizableElement
            MsgBox(Err.Number & ", " & Err.Description, vbOKOnly, sFrom)
            ' ReSharper restore LocalizableElement
        End If

    End Function
    '*****************************************************************
    'PURPOSE: Command interface for command line or batch function.
    '
    'INPUT: pApProgMgr: framework manager
    '       cApLayers: holds the river and bridge/culvert layers
    '       sTitle: title of the operation
    'RETURN: 0-success, not 0 failed
    '*****************************************************************
    Public Function CalcBCStationsWk(pApProgMgr As ApProgworkMgr, cApLayers As ApLayers, sTitle As String) As Integer
        ' Runtime errors jump straight to L1 for cleanup, while validation failures use GoTo L0,
        ' which logs sMsg first and then falls through into L1.
        On Error GoTo L1
        'declarations and initializations
        Const sModuleName As String = "CalcBCStationWk"

        'error handling variables
        Dim sMsg As String
        Dim iErr As Integer
        Dim mCursor As IMouseCursor = Nothing
        Dim pProgressor As IStepProgressor

        Dim xFeature As IFeature

        Dim xRiverFC As IFeatureClass
        Dim xBCFC As IFeatureClass
        Dim xSpatialFilter As ISpatialFilter

        Dim xRiverLayer As IFeatureLayer
        Dim xBCLayer As IFeatureLayer

        Dim lHydroIdRiver As Integer
        Dim lHydroIDBC As Integer
        Dim xToStaIdx As Integer
        Dim xFromStaIdx As Integer
        Dim xProfileMIdx As Integer

        Dim xCursor As IFeatureCursor
        Dim xCalcBCStationsCursor As IFeatureCursor
        Dim xColl As IGeometryCollection
        Dim xCurve As ICurve
        Dim xPoint As IPoint
        Dim pApFld As ApField
        Dim lCount As Integer

        Dim pt_proj As IPoint = New ESRI.ArcGIS.Geometry.Point

        Dim dist_along As Double
        Dim dist_from As Double
        Dim lRHS As Boolean

        Dim xApLayerStream2d As ApLayer
        Dim xApLayerBridges As ApLayer

        Dim xMxApp As IMxApplication
        Dim pDataset As IDataset
        Dim pWork As IWorkspace
        Dim lfeatCount As Integer

        ' cursor for progress
        Dim pStBar As IStatusBar
        Dim pSelSet As ISelectionSet
        Dim xTopoOp As ITopologicalOperator

        ' Rebinds the app, editor and map from the framework's application, so the worker also
        ' works when called directly rather than through OnClick.
        Init(ApConfigWork.pApProgMgr.pApp)

        ' mCursor is created only when debugging is off; the same condition guards its use at the
        ' SetCursor call.
        If GeoRasNetConfig.g_iRunDebug = DebugFlag.DebugOff Then mCursor = New MouseCursorClass

        If cApLayers Is Nothing Then
            iErr = 20003
            sMsg = "Problem with the input layers,Operation cancelled!"
            GoTo L0
        End If

        If cApLayers.Count = 0 Then
            iErr = 20003
            sMsg = "Problem with input layers,Operation cancelled!"
            GoTo L0
        End If


        ' Fetches the layers by the tag names listed in the wrapper's theme list.
        xApLayerStream2d = cApLayers.GetApLayerByTagName("Stream2d")
        xApLayerBridges = cApLayers.GetApLayerByTagName("Bridges")

        xRiverLayer = CType(xApLayerStream2d.pLayer, IFeatureLayer)

        If xRiverLayer.Valid = False Then
            iErr = 20003
            sMsg = "River layer is invalid."
            GoTo L0
        End If

        xRiverFC = xRiverLayer.FeatureClass
        ' FeatureCount(Nothing) counts every feature in the class, ignoring any layer selection.
        If xRiverFC.FeatureCount(Nothing) = 0 Then
            iErr = 20003
            sMsg = "No features found in river layer."
            GoTo L0
        End If

        xBCLayer = CType(xApLayerBridges.pLayer, IFeatureLayer)

        If xBCLayer.Valid = False Then
            iErr = 20003
            sMsg = "Bridge layer is invalid."
            GoTo L0
        End If

        xBCFC = xBCLayer.FeatureClass
        If xBCFC.FeatureCount(Nothing) = 0 Then
            iErr = 20003
            sMsg = "No features found in bridge layer."
            GoTo L0
        End If

        pApFld = xApLayerStream2d.Fields.GetApFieldByTagName("HydroID")
        lHydroIdRiver = xRiverFC.FindField(pApFld.Name)
        lCount = MiscUtil.CheckHydroID(xRiverFC, lHydroIdRiver)
        ' Per the messages, CheckHydroID returns 0 when all HydroIDs are usable, -99 when they are
        ' invalid, and otherwise the OID of a feature with a null HydroID.
        Select Case lCount
            Case 0
            Case -99
                iErr = 20003
                sMsg = "HydroID for river features are invalid."
                GoTo L0
            Case Else
                iErr = 20003
                sMsg = "HydroID for river feature OID " & lCount & " is null."
                GoTo L0
        End Select


        pApFld = xApLayerBridges.Fields.GetApFieldByTagName("HydroID")
        lHydroIDBC = xBCFC.FindField(pApFld.Name)
        lCount = MiscUtil.CheckHydroID(xBCFC, lHydroIDBC)
        Select Case lCount
            Case 0
            Case -99
                iErr = 20003
                sMsg = "HydroID for bridge/culvert features are invalid."
                GoTo L0
            Case Else
                iErr = 20003
                sMsg = "HydroID for bridge/culvert feature OID " & lCount & " is null."
                GoTo L0
        End Select

        'check availability of station fields
        Dim pApFldFromSta As ApField = xApLayerStream2d.Fields.GetApFieldByTagName("FromSta")
        Dim pApFldToSta As ApField = xApLayerStream2d.Fields.GetApFieldByTagName("ToSta")
        Dim pApFldProfileM As ApField = xApLayerBridges.Fields.GetApFieldByTagName("ProfileM")

        ' Field indexes are found by the names configured for the FromSta, ToSta and ProfileM
        ' tags, so the physical field names may differ from the tags.
        xFromStaIdx = xRiverFC.FindField(pApFldFromSta.Name)
        xToStaIdx = xRiverFC.FindField(pApFldToSta.Name)
        xProfileMIdx = xBCFC.FindField(pApFldProfileM.Name)

        'start progress bar and cursor
        pStBar = m_pApp.StatusBar
        pProgressor = pStBar.ProgressBar
        pProgressor.Show()

        ' When bridge features are selected, only the selection is processed and counted;
        ' otherwise every feature is. For example, with 3 of 50 bridges selected, the progress
        ' range is 0 to 3.
        pSelSet = CType(xBCLayer, IFeatureSelection).SelectionSet
        If pSelSet.Count > 0 Then

            pSelSet.Search(Nothing, False, xCalcBCStationsCursor)
            lfeatCount = pSelSet.Count

        Else
            xCalcBCStationsCursor = xBCFC.Search(Nothing, False)
            lfeatCount = xBCFC.FeatureCount(Nothing)
        End If

        ' The progress bar is set up only when there is at least one feature to process.
        If lfeatCount > 0 Then
            pProgressor.MaxRange = lfeatCount
            pProgressor.MinRange = 0
            pProgressor.Message = "Calculating station for Cross-Sections..."
            pProgressor.StepValue = 1
            pProgressor.Position = 0
        End If

        If GeoRasNetConfig.g_iRunDebug = DebugFlag.DebugOff Then mCursor.SetCursor(2)

        m_pApp.StatusBar.Message(0) = "Calculating station for Cross-Sections..."

        ' get bridge workspace and start editing
        pDataset = CType(xBCFC, IDataset)
        pWork = pDataset.Workspace
        ' All ProfileM writes happen in this session; they are committed together at the end of
        ' the loop or discarded on the failure path, so an error on any bridge also drops the
        ' values already stored for earlier bridges in this run.
        m_pEditor.StartEditing(pWork)
        xMxApp = CType(m_pApp, IMxApplication)
        ' The tracker's Continue returns False once the user presses Esc, which matches the
        ' progress message below.
        Dim pTrackCancel As ITrackCancel = New CancelTracker
        Dim iCntr As Integer = 0
        xFeature = xCalcBCStationsCursor.NextFeature
        Do While Not xFeature Is Nothing
            ' 'check if operation cancelled by the user
            If Not pTrackCancel.Continue Then
                iErr = 20000
                sMsg = "Operation cancelled by the user!"
                GoTo L0
            End If

            iCntr = iCntr + 1
            pProgressor.Step()
            pProgressor.Message = "Processing Cross-Section " & iCntr & " ... Hit Esc to Cancel"

            xSpatialFilter = New SpatialFilter
            With xSpatialFilter
                ' The whole bridge shape is tested against the river class, so a bridge touching a
                ' river anywhere along it counts as an intersection.
                .Geometry = xFeature.Shape
                .GeometryField = "SHAPE"
                .SpatialRel = ESRI.ArcGIS.Geodatabase.esriSpatialRelEnum.esriSpatialRelIntersects
            End With
            ' The count is taken first so that a bridge crossing two or more river features stops
            ' the run before any value is written for it.
            lCount = xRiverFC.FeatureCount(xSpatialFilter)
            xCursor = xRiverFC.Search(xSpatialFilter, False)

            If lCount > 1 Then
                sMsg = "The Bridges/Culverts feature intersects more than one river feature!"
                iErr = 20003
                GoTo L0
            End If

            Dim xRiverFeature As IFeature = xCursor.NextFeature
            If xRiverFeature Is Nothing Then
                sMsg = "The Bridges/Culverts feature does not intersect any river feature!" & vbNewLine & "Bridges/Culverts Line OID = " & xFeature.OID
                iErr = 20003
                GoTo L0
            End If

            xTopoOp = CType(xRiverFeature.Shape, ITopologicalOperator)
            ' Intersecting with a 0-dimension result returns the crossing points as a collection;
            ' exactly one point is required below.
            xColl = xTopoOp.Intersect(xFeature.Shape, esriGeometryDimension.esriGeometry0Dimension)

            ' The river cursor is released on each pass, while the river feature already fetched
            ' stays usable for the rest of the iteration.
            If Not xCursor Is Nothing Then
                MiscUtil.ReleaseComObject(xCursor)
                xCursor = Nothing
            End If

            If xColl.GeometryCount = 0 Then
                sMsg = "Error! No intersection between polylines:" & vbNewLine & "River OID = " & xRiverFeature.OID & vbNewLine & "Bridges/Culverts Line OID = " & xFeature.OID
                iErr = 20003
                GoTo L0
            ElseIf xColl.GeometryCount > 1 Then
                sMsg = "Error! More than 1 intersection point between polylines:" & vbNewLine & "River OID = " & xRiverFeature.OID & vbNewLine & "Bridges/Culverts Line OID = " & xFeature.OID
                iErr = 20003
                GoTo L0
            Else
                xPoint = xColl.Geometry(0)
                xCurve = xRiverFeature.Shape
                ' With asRatio False, dist_along is the distance in map units from the start of
                ' the river polyline to the crossing point; with no extension, points past the
                ' ends are measured at the nearest end.
                xCurve.QueryPointAndDistance(esriSegmentExtension.esriNoExtension, xPoint, False, pt_proj, dist_along, dist_from, lRHS)
            End If

            ' A null ToSta or FromSta stops the run with code 20000, the same code as
            ' cancellation, so the wrapper shows no closing message for it.
            If MiscUtil.IsDataNull(xRiverFeature, xToStaIdx) Then
                iErr = 20000
                sMsg = vbNewLine & "ToStation attribute is not populated " & vbNewLine & "for River feature OID = " & xRiverFeature.OID
                GoTo L0
            End If

            If MiscUtil.IsDataNull(xRiverFeature, xFromStaIdx) Then
                iErr = 20000
                sMsg = vbNewLine & "FromStation attribute is not populated " & vbNewLine & "for River feature OID = " & xRiverFeature.OID
                GoTo L0
            End If

            ' check fromsta to tosta
            Dim xPercent As Double = 1 - dist_along / xCurve.Length

            xFeature.Value(xProfileMIdx) = xRiverFeature.Value(xFromStaIdx) + (xRiverFeature.Value(xToStaIdx) - xRiverFeature.Value(xFromStaIdx)) * xPercent
            ' Store writes the bridge inside the open edit session; the value is not permanent
            ' until StopEditing(True).
            xFeature.Store()
            xFeature = xCalcBCStationsCursor.NextFeature
        Loop

        If Not xCalcBCStationsCursor Is Nothing Then
            MiscUtil.ReleaseComObject(xCalcBCStationsCursor)
            xCalcBCStationsCursor = Nothing
        End If

        If Not xCursor Is Nothing Then
            MiscUtil.ReleaseComObject(xCursor)
            xCursor = Nothing
        End If

        ' Saves every stored ProfileM value in one commit.
        m_pEditor.StopEditing(True)

        ' On this path no runtime error was raised, so iErr and the return value are 0.
        iErr = Err.Number

        pProgressor.Hide()

        CalcBCStationsWk = iErr

        Exit Function
L0:

        ' Logs the validation or cancellation message under the module name, then continues into
        ' the shared cleanup at L1.
        GeoRasNetConfig.ApErrorHandler(20001, sModuleName, sMsg)

L1:
        If Not xCalcBCStationsCursor Is Nothing Then
            MiscUtil.ReleaseComObject(xCalcBCStationsCursor)
            xCalcBCStationsCursor = Nothing
        End If

        If Not xCursor Is Nothing Then
            MiscUtil.ReleaseComObject(xCursor)
            xCursor = Nothing
        End If

        ' An open session here is the one started by this method, so all stored values from this
        ' run are discarded.
        If (m_pEditor.EditState = ESRI.ArcGIS.Editor.esriEditState.esriStateEditing) Then
            m_pEditor.StopEditing(False)
        End If

        iErr = Err.Number
        If Not pProgressor Is Nothing Then
            pProgressor.Hide()
        End If

        ' for ArcGIS exceptions, show the text message
        If Not GeoRasNetConfig.g_oAppErr Is Nothing Then
            If GeoRasNetConfig.g_oAppErr.Message <> CStr(20000) Then
                Dim sErr As String = Err.Description
                m_err = sErr
            End If
        Else
            m_err = Err.Number & ", " & Err.Description
        End If

        CalcBCStationsWk = iErr

    End Function

#End Region
    ''' <summary>
    ''' Set by OnCreate or Init; CalcBCStationsWk uses it for the status bar and progress bar.
    ''' </summary>
    Private m_pApp As IApplication
    Private m_pMXDoc As IMxDocument
    Private m_pMap As IMap
    Private GeoRasNetConfig As GeoRasNetConfig
    ''' <summary>
    ''' Taken from the framework's editor; it opens and closes the edit session around the station
    ''' writes.
    ''' </summary>
    Private m_pEditor As IEditor
    Private m_sHelpTopic As String
    ''' <summary>
    ''' Written only on the worker's failure path and read by CalcBCStationsWp to build its failure
    ''' message.
    ''' </summary>
    Private m_err As String
    Private m_lErr As Integer

    Private m_ApConfig As ApConfig
End Class
