' Adds an ArcMap toolbar command that writes left and right bank stations onto cross-section cut
' line features. A click first saves or discards any open edit session. CalcXSBankStationsWp then
' builds layer and field descriptions, and GetApLayersByWrapper resolves the XSCutLines, BankLines
' and BankPoints layers through a frmBankPoints dialog. CalcXSBankStationsWk checks those layers
' and HydroID values, then, inside its own edit session, stores each station either as the
' fraction of cut line length where a bank line crosses it or as the Position value of two nearby
' bank points. The shared m_err field carries failure text from the worker back to the wrapper,
' which shows it.
Option Explicit On 

Imports System.Runtime.InteropServices

Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Display
Imports ESRI.APWR.ApFramework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry

''' <summary>
''' The three fixed GUID constants give the class a stable COM identity, so its registration as an
''' ArcMap command keeps pointing at the same class.
''' </summary>
<ComClass(clsMGeomXSBanks.ClassId, clsMGeomXSBanks.InterfaceId, clsMGeomXSBanks.EventsId)> _
Public Class clsMGeomXSBanks
    Inherits BaseCommand

    'The GUID for clsMGeomXSBanks
    Public Const ClassId As String = "E4797024-E57F-46F0-A9EE-08BF0B5A9AA2"
    Public Const InterfaceId As String = "C0CDE803-9CAC-4961-99CC-95C0BD71DB39"
    Public Const EventsId As String = "B361F472-8420-4E14-93CB-ED3A34501B24"

    ''' <summary>
    ''' Application hook set in OnCreate or Init; OnClick and the worker reach the document, editor
    ''' and status bar through it, so OnClick relies on OnCreate having received an ArcMap hook.
    ''' </summary>
    Private m_pApp As IApplication
    Private m_pMXDoc As IMxDocument
    Private m_pMap As IMap
    Private GeoRasNetConfig As GeoRasNetConfig
    ''' <summary>
    ''' Editor taken from ApConfigWork; the worker opens and closes its own edit session on the
    ''' cross-section workspace through it.
    ''' </summary>
    Private m_pEditor As IEditor
    ''' <summary>
    ''' Help topic read from the framework's function parameters, falling back to the caption when
    ''' the lookup returns an empty string.
    ''' </summary>
    Private m_sHelpTopic As String

    ''' <summary>
    ''' Failure text shared between the worker and the wrapper: the worker sets it before jumping to
    ''' its handlers, and the wrapper shows it when the worker returns a non-zero code.
    ''' </summary>
    Private m_err As String
    Private m_lErr As Integer
    Private m_ApConfig As ApConfig

    ''' <summary>
    ''' COM registration hooks that add or remove the class in the ArcMap commands component
    ''' category.
    ''' </summary>
    <ComRegisterFunction()> _
    Public Shared Sub Reg(ByVal regKey As String)
        MxCommands.Register(regKey)
    End Sub
    <ComUnregisterFunction()> _
    Public Shared Sub Unreg(ByVal regKey As String)
        MxCommands.Unregister(regKey)
    End Sub
    ''' <summary>
    ''' Sets the texts the base command uses for its caption, category, status message, tooltip and
    ''' name; a failure is only reported in a message box.
    ''' </summary>
    Public Sub New()
        Try
            m_caption = "Bank Stations"
            m_category = "GeoRasNet"
            m_message = "Bank Stations"
            m_toolTip = "Bank Stations"
            m_name = "Bank Stations"
        Catch ex As Exception
            MsgBox("ApCommand construction failure: " + ex.Message, vbExclamation + vbOKOnly, "Warning")
        Finally

        End Try
    End Sub

    'Called when the ArcMap user interface is created.
    Public Overrides Sub OnCreate(ByVal hook As Object)
        ' Only an ArcMap application hook is kept; with any other hook m_pApp stays unset and the
        ' config file is not loaded here.
        Try
            ' hook parameter can be either an mxapplication object or a customviewcontrol object
            If TypeOf hook Is IMxApplication Then
                m_pApp = CType(hook, IApplication)
                m_pMXDoc = CType(m_pApp.Document, IMxDocument)
                ' Load config file
                GeoRasNetConfig.initConfig("TelnoVik.xml", False)
            End If
        Catch ex As Exception
            ApConfigBasic.ShowMsg("ApCommand creation failure: " + ex.Message, vbExclamation + vbOKOnly, "Warning")

        Finally

        End Try
    End Sub

    'Called when the clsMGeomXSBanks button is clicked on the toolbar.
    Public Overrides Sub OnClick()
        ' Reloads the config on every click, checks that the document is saved, and closes any
        ' open edit session before running the wrapper.
        Try
            GeoRasNetConfig.initConfig("TelnoVik.xml", False)
            m_pMXDoc = CType(m_pApp.Document, IMxDocument)
            m_pMap = m_pMXDoc.FocusMap
            ' A False result ends the click before any layer is touched.
            If ApConfigWork.apProgMgr.pUtils.IsDocumentSaved(m_pApp, "Please save the ArcMap document before continuing.", m_toolTip) = False Then
                Exit Sub
            End If
            m_pEditor = ApConfigWork.Editor
            If GeoRasNetConfig.g_bXmlLoaded = False Then
                GeoRasNetConfig.initConfig("TelnoVik.xml", False)
            End If

            ' Without the program manager there is no help topic or layer lookup, so the click
            ' ends at Cleanup.
            If ApConfigWork.pApProgMgr Is Nothing Then GoTo Cleanup
            m_sHelpTopic = ApConfigWork.pApProgMgr.GetFunctionParam(ApConfig.ConfigNodeName, "XSCutLinesBankStations", ApConfigWork.pApProgMgr.GetResString(ApConfigWork.ApKeyConstants.AP_HELP_TOPIC), "")
            m_sHelpTopic = IIf(m_sHelpTopic = "", m_caption, m_sHelpTopic)

            ' An open edit session is closed first, saving or discarding edits according to the
            ' user's answer, because the worker starts its own session with StartEditing.
            If (m_pEditor.EditState = esriEditState.esriStateEditing) Then
                If MsgBox("Do you want to save edits?", vbYesNo, "Bank Stations") = vbYes Then
                    m_pEditor.StopEditing(True)
                Else
                    m_pEditor.StopEditing(False)
                End If
            End If
            Dim i As Integer

            ' Runs the wrapper in interactive mode (0): Init is skipped, and the success or
            ' failure message is shown; the returned number is not used here.
            i = CalcXSBankStationsWp(0, m_pApp)

        Catch ex As Exception
            ApConfigBasic.ShowMsg("ApCommand activation failure: " + ex.Message, vbExclamation + vbOKOnly, "Warning")
        Finally

        End Try
Cleanup:

    End Sub

    ''' <summary>
    ''' Always enabled; readiness is checked inside OnClick and the wrapper instead.
    ''' </summary>
    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Rebinds the application, document, focus map, editor and help topic from a hook. The silent
    ''' wrapper path and every worker run call it, and errors are shown as number and description
    ''' rather than raised.
    ''' </summary>
    Private Sub Init(ByVal hook As Object)
        On Error GoTo ErrHandler
        m_pApp = CType(hook, IApplication)
        m_pMXDoc = CType(m_pApp.Document, IMxDocument)
        m_pMap = m_pMXDoc.FocusMap
        m_pEditor = ApConfigWork.Editor

        If GeoRasNetConfig.g_bXmlLoaded = False Then
            GeoRasNetConfig.initConfig("TelnoVik.xml", False)
        End If

        If ApConfigWork.pApProgMgr Is Nothing Then Exit Sub
        ' Reads the help topic under the XSBankStations key, so each call here replaces the topic
        ' OnClick read under XSCutLinesBankStations.
        m_sHelpTopic = ApConfigWork.pApProgMgr.GetFunctionParam(ApConfig.ConfigNodeName, "XSBankStations", ApConfigWork.pApProgMgr.GetResString(ApConfigWork.ApKeyConstants.AP_HELP_TOPIC), "")
        m_sHelpTopic = IIf(m_sHelpTopic = "", m_caption, m_sHelpTopic)
        Exit Sub
ErrHandler:
        MsgBox(Err.Number & ", " & Err.Description)
    End Sub

    ''' <summary>
    ''' Prepares the inputs, resolves the layers, and runs the worker. With isilent 1 it calls Init
    ''' first and shows no success message; with 0 it relies on the state OnClick set. The return is
    ''' Err.Number, not the worker's code.
    ''' </summary>
    Public Function CalcXSBankStationsWp(ByVal isilent As Integer, ByVal pApp As IApplication) As Integer
        ' Any runtime error jumps straight to Cleanup, which reports it and returns its number.
        On Error GoTo Cleanup

        If isilent = 1 Then
            Init(pApp)
        End If

        If ApConfigWork.pApProgMgr Is Nothing Then
            MsgBox("ApFramework is not loaded, load the framework and try again!")
            Exit Function
        End If

        ' The layer description strings are parallel comma-separated lists passed together to
        ' Layers2ArrayList, so each must keep three entries in the order XSCutLines, BankLines,
        ' BankPoints.
        Dim sLayers As String
        sLayers = "XSCutLines,BankLines,BankPoints" 'Layers
        Dim sLayerTypes As String
        sLayerTypes = "1,1,1" 'Layers type: 1 - polyline, 2-polygon, 3-point, 0 - raster
        Dim sLayerAttributes As String
        Dim sLayerGrids As String
        Dim sLayerWeights As String
        sLayerAttributes = "0,0,0" 'Layer primary attribute: 0 - None, 1 - value, 2 - label 
        sLayerGrids = "0,0,0"  ''Layer primary grid, not used 
        sLayerWeights = "3,3,1" 'Layer base weights

        Dim sSubtypes As String
        sSubtypes = "" 'SubTypes
        Dim sAllowSelection As String
        sAllowSelection = "False,True,True" 'Allow to make selection
        Dim sBufferLayers As String
        Dim sBufferLayerDefs As String
        Dim sBufferLayerSelectedDefs As String

        sBufferLayers = "XSCutLines,Banks,BankPoints" 'Buffer layers
        sBufferLayerDefs = "XS Cut Lines, Bank Lines,BankPoints"
        sBufferLayerSelectedDefs = "XSCutLines, Banks,BankPoints" 'Layer dafs
        Dim AlArray As ArrayList
        AlArray = MiscUtil.Layers2ArrayList(sLayers, sLayerTypes, sLayerAttributes, sLayerGrids, sLayerWeights, sSubtypes, sAllowSelection, sBufferLayers, sBufferLayerDefs, sBufferLayerSelectedDefs)

        Dim sTitle As String
        sTitle = "Bank Stations"
        Dim AlParms As ArrayList
        ' Bundles the dialog title, help file and topic with the focus map's element name and the
        ' config node for GetApLayersByWrapper.
        AlParms = MiscUtil.Params2ArrayList(sTitle, GeoRasNetConfig.g_sHelpFileName, m_sHelpTopic, 1, ApConfigWork.pApProgMgr.GetElementName(ApConfigWork.pApProgMgr.pMxDoc.FocusMap), ApConfig.ConfigNodeName)

        Dim cBuilds As Collection
        ' Each entry describes one field that XSCutLines must provide: HydroID, LeftBank and
        ' RightBank. The worker later finds them by these tag names through GetApFieldByTagName,
        ' so the texts must match.
        cBuilds = New Collection()
        With cBuilds
            .Add("XSCutLines, HydroID, 1, 1, 8, 0, 0, HydroID, HydroID, HydroID")
            .Add("XSCutLines, LeftBank, 0, 2, 7, 5, 0, LeftBank, LeftBank, LeftBank")
            .Add("XSCutLines, RightBank, 0, 2, 7, 5, 0, RightBank, RightBank, RightBank")
        End With

        Dim frmBankpointsdlg As frmBankPoints
        ' The dialog receives the same help file and topic as the parameter list.
        frmBankpointsdlg = New frmBankPoints()
        frmBankpointsdlg.m_sHelpFileName = GeoRasNetConfig.g_sHelpFileName
        frmBankpointsdlg.m_sHelpTopic = m_sHelpTopic

        Dim cApLayersResults As dCollection

        'Load & Check input layers
        cApLayersResults = MiscUtil.GetApLayersByWrapper(ApConfigWork.pApProgMgr, AlArray, AlParms, cBuilds, frmBankpointsdlg)

        ' A Nothing result means no layer answer at all; ErrHandler reports m_err through
        ' ApErrorHandler and then falls through to Cleanup.
        If cApLayersResults Is Nothing Then
            m_err = "Problem with input themes.  Operation cancelled!"
            GoTo ErrHandler
        End If

        Dim cApLayers As ApLayers
        ' Element 0 of the result holds the chosen layers and element 1 an ApError that explains
        ' why they are missing.
        cApLayers = CType(cApLayersResults.GetValue(0), ApLayers)

        ' With no layers, the ApError is stored globally and shown together with m_err, unless its
        ' message is "20000", which is left unreported.
        If cApLayers Is Nothing Then
            m_err = "Problem with input themes.  Operation cancelled!"
            GeoRasNetConfig.g_oAppErr = CType(cApLayersResults.GetValue(1), ApError)
            If Not GeoRasNetConfig.g_oAppErr Is Nothing Then
                If GeoRasNetConfig.g_oAppErr.Message <> "20000" Then
                    Dim sErr As String
                    sErr = GeoRasNetConfig.g_oAppErr.ToString()
                    MsgBox(sErr + " " & m_err, vbOKOnly + vbApplicationModal, sTitle)
                End If
            End If
            CalcXSBankStationsWp = Err.Number
            Exit Function
        End If

        Dim iFlag As Integer
        ' The worker returns 0 on success, 20000 when the user cancels, 20003 when an input or
        ' geometry check fails, or else a runtime error number.
        iFlag = CalcXSBankStationsWk(ApConfigWork.pApProgMgr, cApLayers, sTitle)

        ' AndAlso binds tighter than OrElse, so this exits quietly on a cancel in either mode, or
        ' on success in silent mode; every other case falls through to the messages below.
        If iFlag = 20000 OrElse iFlag = 0 AndAlso isilent = 1 Then
            Exit Function
        End If

        ' In interactive mode a failure shows the text the worker left in m_err.
        If isilent = 0 Then
            If iFlag = 0 Then
                MsgBox("Bank stations for XSCutlines determined successfully!", vbOKOnly + vbApplicationModal, sTitle)
            Else
                MsgBox(m_err, vbOKOnly + vbApplicationModal, sTitle)
            End If
        End If

        ' The return is Err.Number rather than iFlag, so a failed worker check is reported by
        ' message, not by this value.
        CalcXSBankStationsWp = Err.Number
        Exit Function

' Records the failure through ApErrorHandler with code 20001, then falls through into Cleanup,
' which shows the message.
ErrHandler:
        GeoRasNetConfig.ApErrorHandler(20001, "Bank Stations", m_err)

' Reached after ErrHandler or directly on a runtime error. When a global ApError exists, its
' message decides whether Err.Description is shown; otherwise the raw number and description are
' shown.
Cleanup:
        CalcXSBankStationsWp = Err.Number
        If Not GeoRasNetConfig.g_oAppErr Is Nothing Then
            If GeoRasNetConfig.g_oAppErr.Message <> "20000" Then
                Dim sErr As String
                sErr = Err.Description
                MsgBox(sErr, vbOKOnly + vbApplicationModal, sTitle)
            End If
        Else
            MsgBox(Err.Number & ", " & Err.Description, vbOKOnly + vbApplicationModal, sTitle)
        End If

    End Function

    ''' <summary>
    ''' Does the update on the layers the wrapper resolved. It validates each needed layer and
    ''' field, picks the cut lines to process, writes LeftBank and RightBank inside an edit session,
    ''' and saves. Any failed check sets code 20003 and m_err, then jumps to ErrHandler and Cleanup,
    ''' which discard the edits.
    ''' </summary>
    Public Function CalcXSBankStationsWk(ByVal pApProgMgr As ApProgworkMgr, ByVal cApLayers As ApLayers, ByVal sTitle As String) As Integer

        On Error GoTo Cleanup
        ' Init rebinds the application, document and editor from the manager's application, so the
        ' worker does not depend on state that OnClick set.
        Init(pApProgMgr.pApp)
        Dim pCursor As IMouseCursor
        ' The wait cursor object is created only when debugging is off; the later SetCursor call
        ' uses the same test.
        If GeoRasNetConfig.g_iRunDebug = DebugFlag.DebugOff Then
            pCursor = New MouseCursor
        End If

        If cApLayers Is Nothing Then
            CalcXSBankStationsWk = 20003
            m_err = "Problem with the input layers,Operation cancelled!"
            GoTo ErrHandler
        End If

        If cApLayers.Count = 0 Then
            CalcXSBankStationsWk = 20003
            m_err = "Problem with input layers,Operation cancelled!"
            GoTo ErrHandler
        End If

        ' At a positive debug level, each resolved layer's tag name and description are appended
        ' to m_err and shown once before processing.
        If pApProgMgr.pUtils.ProgDebugLevel > 0 Then
            Dim i As Integer
            For Each cLayer As ApLayer In cApLayers.Values
                i += 1
                'Show each layer in the collection
                m_err &= "Layer" & i & "=" & cLayer.TagName & vbCrLf
                m_err &= vbTab & cLayer.ToString & vbCrLf
            Next
            MsgBox(m_err, vbOKOnly + vbApplicationModal, sTitle)
        End If

        Dim bUseBankPoints As Boolean
        bUseBankPoints = False

        Dim pBPFClass As IFeatureClass
        Dim pBankFClass As IFeatureClass
        Dim iPositionIndex As Integer

        ' The global g_bUseBankPoints chooses the method: when set, only the BankPoints layer is
        ' checked, otherwise only BankLines; the other layer is never examined.
        If GeoRasNetConfig.g_bUseBankPoints = True Then
            Dim pBPApLayer As ApLayer
            Dim pBPFLayer As IFeatureLayer

            pBPApLayer = cApLayers.GetApLayerByTagName("BankPoints")
            pBPFLayer = pBPApLayer.pLayer

            If pBPFLayer.Valid = False Then
                m_err = "BankPoint feature layer invalid."
                CalcXSBankStationsWk = 20003
                GoTo ErrHandler
            End If

            pBPFClass = pBPFLayer.FeatureClass
            ' FeatureCount with no filter counts the whole class, so an empty layer stops the run
            ' before any edit session starts.
            If pBPFClass.FeatureCount(Nothing) = 0 Then
                m_err = "No bank point features found in feature class!"
                CalcXSBankStationsWk = 20003
                GoTo ErrHandler
            Else
                bUseBankPoints = True
            End If
        Else
            Dim pBankApLayer As ApLayer
            Dim pBankFLayer As IFeatureLayer

            pBankApLayer = cApLayers.GetApLayerByTagName("BankLines")
            pBankFLayer = pBankApLayer.pLayer

            If pBankFLayer.Valid = False Then
                m_err = "Bank feature layer invalid."
                CalcXSBankStationsWk = 20003
                GoTo ErrHandler
            End If

            pBankFClass = pBankFLayer.FeatureClass
            If pBankFClass.FeatureCount(Nothing) = 0 Then
                m_err = "No bank features found in feature class!"
                CalcXSBankStationsWk = 20003
                GoTo ErrHandler
            End If

        End If

        Dim pXSCutLineApLayer As ApLayer
        Dim pXSCutLineFLayer As IFeatureLayer
        Dim pXSCutLineFClass As IFeatureClass

        pXSCutLineApLayer = cApLayers.GetApLayerByTagName("XSCutLines")
        pXSCutLineFLayer = pXSCutLineApLayer.pLayer

        If pXSCutLineFLayer.Valid = False Then
            m_err = "Cross-section feature layer invalid."
            CalcXSBankStationsWk = 20003
            GoTo ErrHandler
        End If

        pXSCutLineFClass = pXSCutLineFLayer.FeatureClass

        If pXSCutLineFClass.FeatureCount(Nothing) = 0 Then
            CalcXSBankStationsWk = 20003
            m_err = "No features found in cross-section layer."
            GoTo ErrHandler
        End If

        Dim iFlag As Integer
        Dim pFld As ApField
        Dim iHydroIDIndex As Integer

        ' Every cut line must have a HydroID: CheckHydroID returns 0 when all are set, the OID of
        ' the first null one, or -99 if the scan itself fails.
        pFld = pXSCutLineApLayer.Fields.GetApFieldByTagName("HydroID")
        iHydroIDIndex = pXSCutLineFClass.FindField(pFld.Name)
        iFlag = CheckHydroID(pXSCutLineFClass, iHydroIDIndex)

        If iFlag <> 0 Then
            If iFlag = -99 Then
                CalcXSBankStationsWk = 20003
                m_err = "HydroID for cross-section features are invalid."
                GoTo ErrHandler
            Else
                CalcXSBankStationsWk = 20003
                m_err = "HydroID for cross-section feature OID " & iFlag & " is null."
                GoTo ErrHandler
            End If
        End If

        Dim pLeftBankFld As ApField
        Dim pRightBankFld As ApField
        Dim iLeftBankIndex As Integer
        Dim iRightBankIndex As Integer

        pLeftBankFld = pXSCutLineApLayer.Fields.GetApFieldByTagName("LeftBank")
        pRightBankFld = pXSCutLineApLayer.Fields.GetApFieldByTagName("RightBank")
        ' FindField returns -1 for a field name the class lacks; these indices are used as they
        ' are when the stations are written.
        iLeftBankIndex = pXSCutLineFClass.FindField(pLeftBankFld.Name)
        iRightBankIndex = pXSCutLineFClass.FindField(pRightBankFld.Name)

        ' The BankPoints layer is fetched again here to find the Position field, whose value is
        ' copied as the station of each bank point.
        If bUseBankPoints = True Then
            Dim pBPFld As ApField
            Dim pBPFLayer As IFeatureLayer
            Dim pBPApLayer As ApLayer

            pBPApLayer = cApLayers.GetApLayerByTagName("BankPoints")
            pBPFLayer = pBPApLayer.pLayer
            pBPFClass = pBPFLayer.FeatureClass
            pBPFld = pBPApLayer.Fields.GetApFieldByTagName("Position")
            iPositionIndex = pBPFClass.FindField(pBPFld.Name)
        End If

        Dim pStatusBar As IStatusBar
        pStatusBar = m_pApp.StatusBar
        Dim pStepPro As IStepProgressor
        ' The status bar's step progressor advances one step per processed cut line.
        pStepPro = pStatusBar.ProgressBar
        pStepPro.Show()

        If GeoRasNetConfig.g_iRunDebug = DebugFlag.DebugOff Then
            pCursor.SetCursor(2)
        End If
        m_pApp.StatusBar.Message(0) = "Calculating bank stations ..."
        Dim pPoint As IPoint
        ' One point object is reused as the output point of every QueryPointAndDistance call.
        pPoint = New ESRI.ArcGIS.Geometry.Point

        Dim pFeature As IFeature
        Dim pBankFeature As IFeature
        Dim pBPFeature As IFeature

        Dim pSelCutLineSet As ISelectionSet
        Dim pFeatSel As IFeatureSelection
        Dim ifeatNum As Integer
        Dim pFCursor As IFeatureCursor
        Dim pFeatCursor As IFeatureCursor

        'check if has some selected features to calculate
        pFeatSel = pXSCutLineFLayer
        ' A selection on the cut line layer limits the run to those features; with no selection,
        ' every cut line in the class is processed. For example, with 3 of 40 lines selected, the
        ' progressor runs from 0 to 3.
        pSelCutLineSet = pFeatSel.SelectionSet
        If pSelCutLineSet.Count > 0 Then
            pSelCutLineSet.Search(Nothing, False, pFCursor)
            ifeatNum = pSelCutLineSet.Count
        Else
            pFCursor = pXSCutLineFClass.Search(Nothing, False)
            ifeatNum = pXSCutLineFClass.FeatureCount(Nothing)
        End If

        ' Show progressor
        If ifeatNum > 0 Then
            pStepPro.MaxRange = ifeatNum
            pStepPro.MinRange = 0
            pStepPro.Message = "Calculating bank stations ..."
            pStepPro.StepValue = 1
            pStepPro.Position = 0
        End If

        Dim pDataSet As IDataset
        Dim pWorkspace As IWorkspace
        Dim pMxApp As IMxApplication
        Dim pTrackCancel As ESRI.ArcGIS.esriSystem.ITrackCancel

        pDataSet = pXSCutLineFClass
        pWorkspace = pDataSet.Workspace

        ' Edits are made in an edit session on the cut lines' workspace. Success saves with
        ' StopEditing(True), and Cleanup discards the session on any cancel or error, so none of
        ' the values written so far are kept.
        m_pEditor.StartEditing(pWorkspace)

        pMxApp = m_pApp
        ' The cancel tracker is polled once per cut line; when Continue returns False, the run
        ' ends with code 20000.
        pTrackCancel = New CancelTracker
        Dim lFeatureCount As Integer
        lFeatureCount = 0

        pFeature = pFCursor.NextFeature
        While Not (pFeature Is Nothing)
            If pTrackCancel.Continue() = False Then
                CalcXSBankStationsWk = 20000
                m_err = "Operation cancelled by the user!"
                GoTo ErrHandler
            End If

            lFeatureCount += 1
            pStepPro.Step()
            pStepPro.Message = "Banks on cross-section " + CStr(lFeatureCount) + " ... Hit Esc to Cancel"

            Dim pSpatialFilter As ISpatialFilter
            ' The filter finds features that intersect the current cut line; the bank point branch
            ' replaces its geometry with a buffer.
            pSpatialFilter = New ESRI.ArcGIS.Geodatabase.SpatialFilter
            With pSpatialFilter
                .Geometry = pFeature.Shape
                .GeometryField = "SHAPE"
                .SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects
            End With

            '!!!!! start to fill up the values
            Dim Position As Double
            Dim PositionLeft As Double
            Dim PositionRight As Double

            If bUseBankPoints = True Then
                Dim lBPNum As Integer
                Dim pTopoOper As ITopologicalOperator3
                Dim pGeomBuffer As IGeometry

                pTopoOper = pFeature.Shape
                ' The cut line is buffered by the document's search tolerance, so bank points
                ' lying near the line, not only exactly on it, are found. Exactly two points must
                ' fall in the buffer; any other count stops the whole run.
                pGeomBuffer = pTopoOper.Buffer(m_pMXDoc.SearchTolerance)
                pSpatialFilter.Geometry = pGeomBuffer
                pSpatialFilter.GeometryField = "SHAPE"
                pSpatialFilter.SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects
                pFeatCursor = pBPFClass.Search(pSpatialFilter, False)
                lBPNum = pBPFClass.FeatureCount(pSpatialFilter)

                If lBPNum <> 2 Then
                    m_err = "Error! " + CStr(lBPNum) + " bank points found on XS cutline OID: " + CStr(pFeature.OID) + vbLf + "Only 2 bank points are allowed."
                    CalcXSBankStationsWk = 20003
                    GoTo ErrHandler
                End If

                ' Left bank
                pBPFeature = pFeatCursor.NextFeature
                ' The first point read is treated as left and the second as right only
                ' provisionally; the swap below orders them. A null Position stops the run.
                Dim bR As Boolean
                bR = MiscUtil.IsDataNull(pBPFeature, iPositionIndex)

                If bR = False Then
                    PositionLeft = CDbl(pBPFeature.Value(iPositionIndex))
                Else
                    m_err = "Left bank positions is invalid on XS cutline OID " + CStr(pFeature.OID)
                    CalcXSBankStationsWk = 20003
                    GoTo ErrHandler
                End If

                ' Right bank
                pBPFeature = pFeatCursor.NextFeature
                ' The second point is fetched before the cursor is released, so both values come
                ' from the same query.
                If Not pFeatCursor Is Nothing Then
                    MiscUtil.ReleaseComObject(pFeatCursor)
                    pFeatCursor = Nothing
                End If
                bR = MiscUtil.IsDataNull(pBPFeature, iPositionIndex)

                If bR = False Then
                    PositionRight = pBPFeature.Value(iPositionIndex)
                Else
                    m_err = "Right bank position is invalid on XS cutline OID " + CStr(pFeature.OID)
                    CalcXSBankStationsWk = 20003
                    GoTo ErrHandler
                End If

                Dim dUnknown As Double
                ' The smaller Position becomes LeftBank, so the stored pair is always ordered; for
                ' example, values 0.8 and 0.3 are stored as 0.3 left and 0.8 right.
                If PositionLeft > PositionRight Then
                    dUnknown = PositionRight
                    PositionRight = PositionLeft
                    PositionLeft = dUnknown
                End If

                ' Bank point Position values are stored as they are, with no division by cut line
                ' length as in the bank line branch.
                pFeature.Value(iLeftBankIndex) = PositionLeft
                pFeature.Value(iRightBankIndex) = PositionRight
                pFeature.Store()
            Else
                pFeatCursor = pBankFClass.Search(pSpatialFilter, False)
                Dim lBankNum As Integer
                lBankNum = pBankFClass.FeatureCount(pSpatialFilter)
                ' Exactly two bank lines must cross the cut line. With any other count, this cut
                ' line is skipped without an error and keeps its previous LeftBank and RightBank
                ' values.
                If lBankNum = 2 Then

                    pBankFeature = pFeatCursor.NextFeature

                    Dim PointOnLine As IPoint
                    Dim dDis As Double
                    Dim pCurve As ICurve
                    Dim Offset As Double
                    Dim bRight As Boolean
                    Dim dTotal As Double
                    Dim dTotalBankFirst As Double
                    Dim dTotalBankSecond As Double

                    Dim pTopoOper As ITopologicalOperator
                    Dim pPolyline As IGeometryCollection

                    pTopoOper = pBankFeature.Shape
                    ' Intersecting with zero-dimension output returns the crossing points as a
                    ' point collection; exactly one crossing per bank line is required, and zero
                    ' or several stop the run.
                    pPolyline = pTopoOper.Intersect(pFeature.Shape, esriGeometryDimension.esriGeometry0Dimension)

                    If pPolyline.GeometryCount = 0 Then
                        m_err = "Error! No intersection between polylines:" & vbCrLf & _
                        "BankLine OID = " & pBankFeature.OID & vbCrLf & _
                        "XS Line OID = " & pFeature.OID
                        CalcXSBankStationsWk = 20003
                        GoTo ErrHandler
                    End If

                    If pPolyline.GeometryCount > 1 Then
                        m_err = "Error! More than 1 intersection point between polylines:" & vbCrLf & _
                        "BankLine OID = " & pBankFeature.OID & vbCrLf & _
                        "XS Line OID = " & pFeature.OID
                        CalcXSBankStationsWk = 20003
                        GoTo ErrHandler
                    End If

                    PointOnLine = pPolyline.Geometry(0)
                    pCurve = pFeature.Shape
                    ' With asRatio False and no extension, dDis is the distance along the cut line
                    ' from its start to the point nearest the crossing.
                    pCurve.QueryPointAndDistance(esriSegmentExtension.esriNoExtension, PointOnLine, False, pPoint, dDis, Offset, bRight)
                    dTotalBankFirst = dDis

                    ' Second bank
                    pBankFeature = pFeatCursor.NextFeature
                    If Not pFeatCursor Is Nothing Then
                        MiscUtil.ReleaseComObject(pFeatCursor)
                        pFeatCursor = Nothing
                    End If

                    pTopoOper = pBankFeature.Shape
                    pPolyline = pTopoOper.Intersect(pFeature.Shape, esriGeometryDimension.esriGeometry0Dimension)

                    If pPolyline.GeometryCount = 0 Then
                        m_err = "Error! No intersection between polylines:" & vbCrLf & _
                        "BankLine OID = " & pBankFeature.OID & vbCrLf & _
                        "XS Line OID = " & pFeature.OID
                        CalcXSBankStationsWk = 20003
                        GoTo ErrHandler
                    End If

                    If pPolyline.GeometryCount > 1 Then
                        m_err = "Error! More than 1 intersection point between polylines:" & vbCrLf & _
                        "BankLine OID = " & pBankFeature.OID & vbCrLf & _
                        "XS Line OID = " & pFeature.OID
                        CalcXSBankStationsWk = 20003
                        GoTo ErrHandler
                    End If

                    PointOnLine = pPolyline.Geometry(0)
                    ' pCurve still refers to the current cut line, set for the first bank, so both
                    ' distances are measured along the same line.
                    pCurve.QueryPointAndDistance(esriSegmentExtension.esriNoExtension, PointOnLine, False, pPoint, dDis, Offset, bRight)
                    dTotalBankSecond = dDis

                    ' Stations are distances divided by the cut line length, with the smaller one
                    ' as left. Example: a 200-unit line crossed at 150 and then at 50 gives
                    ' LeftBank 0.25 and RightBank 0.75.
                    dTotal = pCurve.Length
                    If dTotalBankFirst > dTotalBankSecond Then
                        PositionLeft = dTotalBankSecond / dTotal
                        PositionRight = dTotalBankFirst / dTotal
                    Else
                        PositionLeft = dTotalBankFirst / dTotal
                        PositionRight = dTotalBankSecond / dTotal
                    End If

                    pFeature.Value(iLeftBankIndex) = PositionLeft
                    pFeature.Value(iRightBankIndex) = PositionRight
                    pFeature.Store()
                Else
                    If Not pFeatCursor Is Nothing Then
                        MiscUtil.ReleaseComObject(pFeatCursor)
                        pFeatCursor = Nothing
                    End If
                End If
            End If
            pFeature = pFCursor.NextFeature
        End While

        ' Both cursors are released on the success path; Cleanup repeats the same releases for the
        ' failure paths.
        If Not pFCursor Is Nothing Then
            MiscUtil.ReleaseComObject(pFCursor)
            pFCursor = Nothing
        End If
        If Not pFeatCursor Is Nothing Then
            MiscUtil.ReleaseComObject(pFeatCursor)
            pFeatCursor = Nothing
        End If

        m_pEditor.StopEditing(True)

        ' The return on this path is Err.Number, which the wrapper treats as success when it is 0.
        CalcXSBankStationsWk = Err.Number
        pStepPro.Hide()
        Exit Function

' Reports through ApErrorHandler with code 20001, then falls into Cleanup; the return keeps the
' code set before the jump.
ErrHandler:
        GeoRasNetConfig.ApErrorHandler(20001, "CalcXSBankStationWk", m_err)

Cleanup:

        If Not pFCursor Is Nothing Then
            MiscUtil.ReleaseComObject(pFCursor)
            pFCursor = Nothing
        End If
        If Not pFeatCursor Is Nothing Then
            MiscUtil.ReleaseComObject(pFeatCursor)
            pFeatCursor = Nothing
        End If
        ' A code set by a failed check is kept; only when none was set does Err.Number become the
        ' result.
        If CalcXSBankStationsWk = 0 Then CalcXSBankStationsWk = Err.Number
        If Not pStepPro Is Nothing Then pStepPro.Hide()
        ' An edit session still open here means the run did not reach the save, so its edits are
        ' discarded.
        If m_pEditor.EditState = esriEditState.esriStateEditing Then
            m_pEditor.StopEditing(False)
        End If

        ' m_err is rewritten from the error state for the wrapper: with a global ApError whose
        ' message is not "20000" it takes Err.Description, and with no ApError it takes the error
        ' number and description.
        If Not GeoRasNetConfig.g_oAppErr Is Nothing Then
            If GeoRasNetConfig.g_oAppErr.Message <> "20000" Then
                Dim sErr As String
                sErr = Err.Description
                m_err = sErr
            End If
        Else
            m_err = Err.Number & ", " & Err.Description
        End If

    End Function

    ''' <summary>
    ''' Scans the whole class, not a selection, for the first feature whose value at iFieldIndex is
    ''' null. It returns 0 if there is none, that feature's OID if one is found, or -99 if the scan
    ''' raises an error, and it releases the cursor on both paths.
    ''' </summary>
    Private Function CheckHydroID(ByVal pFC As IFeatureClass, ByVal iFieldIndex As Integer) As Integer
        On Error GoTo ErrHandler
        Dim pFeatCursor As IFeatureCursor
        Dim pFeature As IFeature

        pFeatCursor = pFC.Search(Nothing, False)
        CheckHydroID = 0
        pFeature = pFeatCursor.NextFeature
        Dim bRetVal As Boolean

        While Not pFeature Is Nothing
            bRetVal = MiscUtil.IsDataNull(pFeature, iFieldIndex)

            If bRetVal = True Then
                CheckHydroID = pFeature.OID
                Exit While
            Else
                pFeature = pFeatCursor.NextFeature
            End If
        End While
        If Not pFeatCursor Is Nothing Then
            MiscUtil.ReleaseComObject(pFeatCursor)
            pFeatCursor = Nothing
        End If
        Exit Function
ErrHandler:
        If Not pFeatCursor Is Nothing Then
            MiscUtil.ReleaseComObject(pFeatCursor)
            pFeatCursor = Nothing
        End If
        Return -99
    End Function

End Class
