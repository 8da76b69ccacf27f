Imports System.Runtime.InteropServices
Imports ESRI.APWR

Imports ESRI.APWR.ApFramework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Editor


''' <summary>
''' Adds an ArcMap command that copies RiverCode and ReachCode from stream centerline features onto
''' the cross-section cut lines they intersect. OnCreate keeps the application hook, and OnClick
''' reloads configuration, closes any open edit session and calls CalcXSRiverReachIDWp. That wrapper
''' describes the two input layers and their fields to the framework and gets the matching layers
''' back. It then hands them to CalcXSRiverReachIDWk, which checks the layers and does the spatial
''' matching and attribute writes inside its own edit session. The worker leaves its error text in
''' m_err, and the wrapper shows that text unless it is running silently.
''' </summary>
<ComClass(clsMGeomXSRiverNames.ClassId, clsMGeomXSRiverNames.InterfaceId, clsMGeomXSRiverNames.EventsId)> _
Public Class clsMGeomXSRiverNames
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand

#Region "COM GUIDs"
    ''' <summary>
    ''' Fixed COM identities passed to the ComClass attribute; changing any of them registers the
    ''' command as a different COM class.
    ''' </summary>
    Public Const ClassId As String = "CDEF1718-4529-4111-B7DD-D4CC0AB10242"
    Public Const InterfaceId As String = "AC032D80-DAC1-4149-B1D4-3F66A61E7EF0"
    Public Const EventsId As String = "F7BC47AB-E03E-4BD9-82D9-1113C4A4ADFE"
#End Region

    ''' <summary>
    ''' Set in OnCreate or Init; OnClick and the worker read the document and status bar through it,
    ''' so it must be set before either runs.
    ''' </summary>
    Private m_pApp As IApplication
    Private m_pMXDoc As IMxDocument
    Private m_pMap As IMap
    Private GeoRasNetConfig As GeoRasNetConfig
    ''' <summary>
    ''' Editor taken from ApConfigWork; OnClick closes its session and the worker opens a new one on
    ''' the cross-section workspace.
    ''' </summary>
    Private m_pEditor As IEditor
    ''' <summary>
    ''' Help topic read from the configuration; if the configuration returns an empty string, the
    ''' caption is used instead.
    ''' </summary>
    Private m_sHelpTopic As String
    ''' <summary>
    ''' Failure text written by CalcXSRiverReachIDWk's error path and shown by CalcXSRiverReachIDWp
    ''' when the result is nonzero.
    ''' </summary>
    Private m_err As String
    Private m_lErr As Integer
    Private m_ApConfig As ApConfig

#Region "ESRI Required Code"

#Region "COM Registration Function(s)"
    ''' <summary>
    ''' Registers the class in the ArcMap commands component category so it appears in the Customize
    ''' dialog.
    ''' </summary>
    <ComRegisterFunction()> Public Shared Sub Reg(ByVal regKey As String)
        'Register the commandctype for the commandbar.
        MxCommands.Register(regKey)
    End Sub

    ''' <summary>
    ''' Removes the class from the ArcMap commands category when the assembly is unregistered from
    ''' COM.
    ''' </summary>
    <ComUnregisterFunction()> Public Shared Sub Unreg(ByVal regKey As String)
        'Unregister the commandctype for the commandbar.
        MxCommands.Unregister(regKey)
    End Sub
#End Region

#End Region

    ''' <summary>
    ''' Sets only the fixed display strings; anything that needs the application or configuration
    ''' waits for OnCreate and OnClick.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        Try
            'Load any global variables          
            m_caption = "River/Reach Names"
            ' The category groups this command with the other GeoRasNet commands in the Customize
            ' dialog.
            m_category = "GeoRasNet"
            m_message = "River/Reach Names"
            m_toolTip = "River/Reach Names"
            m_name = "River/Reach Names"

        Catch ex As Exception
            MsgBox("ApCommand construction failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning")
        Finally
        End Try
    End Sub


    ''' <summary>
    ''' The hook is stored only when it is ArcMap's application; for any other host m_pApp stays
    ''' Nothing, and OnClick depends on it.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try
            'make sure the menu is selected into the xml file
            If TypeOf hook Is IMxApplication Then

                'this section runs once when the command is created to set up error handling and such
                '  it cannot run in the constructor because the config file has not been loaded yet!!!
                m_pApp = CType(hook, IApplication)
                m_pMXDoc = m_pApp.Document

                ' The second argument is False here and in every other initConfig call in this
                ' class.
                Call GeoRasNetConfig.initConfig("TelnoVik.xml", False, "Ap", 0, "")

            End If
        Catch ex As Exception
            Call ApConfigBasic.ShowMsg("ApCommand creation failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning", False, -1)
        Finally
        End Try

    End Sub

    ''' <summary>
    ''' Refreshes configuration and document references, requires a saved document, resolves the
    ''' help topic, closes any edit session and then runs the wrapper non-silently.
    ''' </summary>
    Public Overrides Sub OnClick()
        Try
            ' Called on every click, so edits to the XML file take effect without restarting
            ' ArcMap.
            GeoRasNetConfig.initConfig("TelnoVik.xml", False, "Ap", 0, "")

            'also required each time MxDoc used
            m_pMXDoc = m_pApp.Document
            m_pMap = m_pMXDoc.FocusMap

            ' An unsaved document ends the command: the GoTo jumps to AppErr, which is the end of
            ' the sub.
            If ApConfigWork.apProgMgr.pUtils.IsDocumentSaved(m_pApp, "Please save the ArcMap document before continuing.", m_toolTip, False) = False Then
                GoTo AppErr
            End If

            'also part of say IsOK
            'if you want to go on fro here, you need a valid map document
            m_pMXDoc = m_pApp.Document
            ' Read again after the save check, so the references match the document as it stands
            ' at that point.
            m_pMap = m_pMXDoc.FocusMap

            ' get and store the editor
            m_pEditor = ApConfigWork.Editor

            'end of required classinit code

            'get this config information each time this dialog is opened
            'which allows change of the xml file while ArcMap/GeoRas or application is running
            If GeoRasNetConfig.g_bXmlLoaded = False Then
                Call GeoRasNetConfig.initConfig("TelnoVik.xml", False, "Ap", 0, "")
            End If

            ' Without the framework's program manager the help topic and layer lookups cannot run,
            ' so the click does nothing.
            If ApConfigWork.pApProgMgr Is Nothing Then Exit Sub
            ' Reads the "XSCutLinesRiverReachNames" function entry; Init reads "RiverReachNames"
            ' instead, so silent and interactive runs can get different help topics.
            m_sHelpTopic = ApConfigWork.pApProgMgr.GetFunctionParam(ApConfig.ConfigNodeName(""), "XSCutLinesRiverReachNames", ApConfigWork.pApProgMgr.GetResString(ApConfigWork.ApKeyConstants.KCFnDsscrptn), "", "")
            m_sHelpTopic = IIf(m_sHelpTopic = "", m_caption, m_sHelpTopic)

            '01-15-2004
            If m_pEditor.EditState = esriEditState.esriStateEditing Then
                ' The worker opens its own session on the cross-section workspace, so any session
                ' still open is closed first, with the user choosing whether to save it.
                If MsgBox("Do you want to save edits?", MsgBoxStyle.YesNo, "Assign River/ReachID to XS Cutlines") = MsgBoxResult.Yes Then
                    m_pEditor.StopEditing(True)
                Else
                    m_pEditor.StopEditing(False)
                End If
            End If

            ' Passing 0 means Init is not called again and the success or failure message is
            ' shown.
            Dim iValue As Integer = CalcXSRiverReachIDWp(0, m_pApp)

        Finally
        End Try
AppErr:

    End Sub

    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            ' The command is always enabled; the save check and layer checks happen after the
            ' click.
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Sets up the same state as OnCreate and OnClick for callers that do not go through a click,
    ''' namely silent runs and the worker itself.
    ''' </summary>
    Private Sub Init(ByVal hook As Object)

        ' Any failure here shows the error number and description, and the rest of Init is
        ' skipped.
        On Error GoTo NoMessage

        m_pApp = hook
        m_pMXDoc = m_pApp.Document
        m_pMap = m_pMXDoc.FocusMap

        m_pEditor = ApConfigWork.Editor

        ' The XML is loaded only if it has not been loaded yet, unlike OnClick, which reloads it
        ' every time.
        If GeoRasNetConfig.g_bXmlLoaded = False Then Call GeoRasNetConfig.initConfig("TelnoVik.xml", False, "Ap", 0, "")
        If ApConfigWork.pApProgMgr Is Nothing Then Exit Sub
        m_sHelpTopic = ApConfigWork.pApProgMgr.GetFunctionParam(ApConfig.ConfigNodeName(""), "RiverReachNames", ApConfigWork.pApProgMgr.GetResString(ApConfigWork.ApKeyConstants.KCFnDsscrptn), "", "")
        m_sHelpTopic = IIf(m_sHelpTopic = "", m_caption, m_sHelpTopic)
        Exit Sub
NoMessage:
        MsgBox(Err.Number & ", " & Err.Description)
    End Sub

    ''' <summary>
    ''' Wrapper that collects the input layers through the framework and passes them to the worker;
    ''' isilent = 1 runs Init first and suppresses the result messages.
    ''' </summary>
    Function CalcXSRiverReachIDWp(ByVal isilent As Integer, ByVal pApp As IApplication) As Integer

        On Error GoTo UserErr

        If isilent = 1 Then
            Call Init(pApp)
        End If

        If ApConfigWork.pApProgMgr Is Nothing Then
            MsgBox("ApFramework is not loaded, load the framework and try again!")
            Exit Function
        End If

        Dim sErr As String, sDesc As String
        Dim vInputs As ArrayList, cApLayers As dCollection
        Dim vParams As ArrayList, cParams As Collection
        Dim sLayer As ApLayers

        ' These comma-separated strings are parallel lists: position 1 in each describes the
        ' cross-section input and position 2 the stream input.
        Dim sThemeNames As String = "XSCutLines,Stream2d"
        Dim sDataTypes As String = "1,1"
        Dim sWhat As String = "0,0"
        Dim sWhere As String = "0,0"
        Dim sWithin As String = "3,3"
        Dim sValues As String = ""
        Dim sConstraint As String = ""
        Dim sLayerNames As String = "XSCutLines,River"
        Dim sLayerList As String = "XS Cut Lines,Stream Centerline"
        Dim sLayerTags As String = "XSCutLines, StreamCenterline"

        ' Turns the parallel lists into the input description that GetApLayersByWrapper uses to
        ' pick the layers.
        vInputs = MiscUtil.Layers2ArrayList(sThemeNames, sDataTypes, sWhat, sWhere, sWithin, sValues, sConstraint, sLayerNames, sLayerList, sLayerTags)

        Dim vFields As Collection
        Dim sTitleStr As String = "Assign RiverID and ReachID to XS Cut Lines"
        Dim sCallParams As String = ApConfigWork.pApProgMgr.GetElementName(ApConfigWork.pApProgMgr.pMxDoc.FocusMap)
        Dim iFact As String = 0

        vParams = MiscUtil.Params2ArrayList(sTitleStr, GeoRasNetConfig.g_sHelpFileName, m_sHelpTopic, iFact, sCallParams, ApConfig.ConfigNodeName(""))

        ' Each entry starts with a theme and a field tag; the worker later finds these fields with
        ' GetApFieldByTagName("HydroID"), ("RiverCode") and ("ReachCode").
        vFields = New Collection
        With vFields
            .Add("Stream2d, RiverCode, 1, 4, 16, 0, 0, RiverCode, River, RiverCode")
            .Add("Stream2d, ReachCode, 1, 4, 16, 0, 0, ReachCode, Reach, ReachCode")
            .Add("XSCutLines, HydroID, 1, 1, 8, 0, 0, HydroID, HydroID, HydroID")
            .Add("XSCutLines, RiverCode, 0, 4, 16, 0, 0, RiverCode, River, RiverCode")
            .Add("XSCutLines, ReachCode, 0, 4, 16, 0, 0, ReachCode, Reach, ReachCode")
        End With

        ' The result holds the chosen layers at index 0 and, when those are Nothing, an error
        ' object at index 1.
        cApLayers = MiscUtil.GetApLayersByWrapper(ApConfigWork.pApProgMgr, vInputs, vParams, vFields, Nothing, Nothing)

        If cApLayers Is Nothing Then
            sErr = "Problem with input themes.  Operation cancelled!"
        Else

            sLayer = cApLayers.GetValue(0)

            If sLayer Is Nothing Then
                sErr = "Problem with input themes.  Operation cancelled!"
                ' The error object is stored globally so that UserErr and the worker's handler can
                ' check its message.
                GeoRasNetConfig.g_oAppErr = cApLayers.GetValue(1)
                If Not GeoRasNetConfig.g_oAppErr Is Nothing Then
                    ' A message of "20000" is the cancel code, so no error box is shown for it.
                    If GeoRasNetConfig.g_oAppErr.Message <> "20000" Then
                        sDesc = GeoRasNetConfig.g_oAppErr.ToString()
                        'display the error message
                        MsgBox(sDesc & " " & sErr, , sTitleStr)
                    End If
                End If
            Else
                Dim iRet As Integer
                iRet = CalcXSRiverReachIDWk(ApConfigWork.pApProgMgr, sLayer, sTitleStr)
                ' A worker result of 20000 produces no message box.
                If iRet = 20000 Then
                    'just log this to the errParser
                Else
                    If isilent = 0 Then
                        If iRet = 0 Then
                            MsgBox("River and Reach attributes have been successfully assigned!", , sTitleStr)
                        Else
                            MsgBox(m_err, , sTitleStr)
                        End If
                    End If
                End If
            End If
            ' Success and worker failures leave here, so ApErrorHandler at the next step runs only
            ' when the layer lookup returned Nothing.
            Return Err.Number

        End If

        ' Reports the layer failure; execution then continues into UserErr, which shows the
        ' message.
        Call GeoRasNetConfig.ApErrorHandler(20001, "River/Reach Names", sErr)

UserErr:
        ' Reached either by a raised error or by falling through from the handler call; either way
        ' the function returns the current error number.
        CalcXSRiverReachIDWp = Err.Number
        If Not GeoRasNetConfig.g_oAppErr Is Nothing Then
            If GeoRasNetConfig.g_oAppErr.Message <> "20000" Then
                sDesc = Err.Description
                'display the error message
                MsgBox(sDesc, , sTitleStr)
            End If
        Else
            MsgBox(Err.Number & ", " & Err.Description, , sTitleStr)
        End If

    End Function

    ''' <summary>
    ''' Checks both layers and the cross-section HydroIDs, then, inside an edit session, gives each
    ''' cross-section (the selected ones, or all if none are selected) the RiverCode and ReachCode
    ''' of the one stream feature it intersects. It returns Err.Number and puts failure text in
    ''' m_err.
    ''' </summary>
    Function CalcXSRiverReachIDWk(ByVal pApProgMgr As ApProgworkMgr, ByVal cApLayers As ApLayers, ByVal sTitle As String) As Integer

        ' Add Variables here

        Dim ipCursor As IMouseCursor, sErr As String
        Dim iID As Integer, sNewRiver As String, sNewReach As String, iCnt As Integer

        Dim sMsg As String
        Dim sLayer As ApLayer
        Dim pcRiverLayer As ApLayer, pcCrossSectionLayer As ApLayer
        Dim pRiverLayer As IFeatureClass, pCrossSectionLayer As IFeatureClass
        Dim pRiverRiverFld As ApField, pXSectionRiverFld As ApField
        Dim pRiverCursor As IFeatureCursor, pCurrentRiver As IFeatureCursor
        Dim pXSectionCursor As IFeatureCursor
        Dim pXSectionFeature As IFeature
        Dim pFeatureLayer As IFeatureLayer
        Dim pCurrLayer As ILayer
        Dim pCrossSectionFeature As IFeature, pCurrentRiverFeature As IFeature
        Dim pRiverFLayer As IFeatureLayer, pXSectionFLayer As IFeatureLayer
        Dim iRiverCodeField As Integer, iXSectionRiverFld As Integer
        Dim iRiverReachFld As ApField, iXSectionReachFld As ApField
        Dim iReachCodeField As Integer, iXSReachField As Integer
        Dim iRiverField As ApField, iXSectionField As ApField
        Dim iReturn As Integer, iFeatureCount As Integer
        Dim sOldRiver As String, sOldReach As String
        Dim pID As Integer, pDataset As IDataset, pWorkspace As IWorkspace
        Dim pStatusBar As IStatusBar, pProgressBar As IStepProgressor
        Dim pMxApp As IMxApplication, pTrackCancel As ITrackCancel

        Dim sAddMsg As String, sBadFeatureMsg As String
        Dim myXSFeature As IFeature

        Dim spatFilter As ISpatialFilter
        Dim pSelection As ISelectionSet
        Dim pFeatureSelection As IFeatureSelection

        On Error GoTo UserErr
        '01-15-2004

        Init(ApConfigWork.pApProgMgr.pApp)

        ' The hourglass object is created only with debugging off; the SetCursor call below checks
        ' the same flag, so it never uses a Nothing cursor.
        If GeoRasNetConfig.g_iRunDebug = DebugFlag.DebugOff Then ipCursor = New MouseCursor

        If cApLayers Is Nothing Then
            iReturn = 20003
            sMsg = "Problem with the input layers,Operation cancelled!"
            GoTo GeoRasErr
        Else
            If cApLayers.Count = 0 Then
                iReturn = 20003
                sMsg = "Problem with input layers,Operation cancelled!"
                GoTo GeoRasErr
            Else
                ' At a debug level above zero, lists every layer's tag and details in one message
                ' box before any work starts.
                If pApProgMgr.pUtils.ProgDebugLevel > 0 Then
                    For Each sLayer In cApLayers.Values
                        iCnt = iCnt + 1
                        sMsg = sMsg & "Layer" & iCnt & "=" & sLayer.TagName & vbCrLf
                        sMsg = sMsg & sLayer.ToString("  ") & vbCrLf
                    Next
                    MsgBox(sMsg, , sTitle)
                End If

                ' Layers are looked up by tag; the river and cross-section fields below are read
                ' from these two objects.
                pcRiverLayer = cApLayers.GetApLayerByTagName("Stream2d")
                pcCrossSectionLayer = cApLayers.GetApLayerByTagName("XSCutLines")

                'verify the river layer
                pFeatureLayer = pcRiverLayer.pLayer
                ' A layer whose data source is broken reports Valid = False and stops the run
                ' before its feature class is used.
                If pFeatureLayer.Valid = False Then
                    iReturn = 20003
                    sMsg = "River layer is invalid."
                    GoTo GeoRasErr
                End If

                'get a pointer to the layer as a feature class 
                pRiverLayer = pFeatureLayer.FeatureClass

                'is this layer valid
                If pRiverLayer.FeatureCount(Nothing) = 0 Then
                    'No point in processing further so exit sub
                    iReturn = 20003
                    ' An empty stream class cannot supply codes, so the run stops before any edit
                    ' session is opened.
                    sMsg = "No features found in river layer."
                    GoTo GeoRasErr
                End If

                'verify the Xsection layer
                pFeatureLayer = pcCrossSectionLayer.pLayer
                If pFeatureLayer.Valid = False Then
                    iReturn = 20003
                    sMsg = "Cross-section 2D layer is invalid."
                    GoTo GeoRasErr
                End If

                'get Xsection layer as feature class
                pCrossSectionLayer = pFeatureLayer.FeatureClass
                If pCrossSectionLayer.FeatureCount(Nothing) = 0 Then
                    'No point in processing further so exit sub
                    iReturn = 20003
                    sMsg = "No features found in cross-section layer."
                    GoTo GeoRasErr
                End If

                'check for HydroIDs in XS layer
                Dim iTempValue As Integer
                ' iRiverField first holds the HydroID field; it is reassigned to the cross-section
                ' RiverCode field further down.
                iRiverField = pcCrossSectionLayer.Fields.GetApFieldByTagName("HydroID")

                iTempValue = pCrossSectionLayer.FindField(iRiverField.Name)

                Dim iBadFeatureIndex As Integer
                ' The result is handled as: 0 means every HydroID is set, -99 means the check
                ' itself failed, and any other value is the OID of a feature with a null HydroID.
                iBadFeatureIndex = MiscUtil.CheckHydroID(pCrossSectionLayer, iTempValue)

                If iBadFeatureIndex <> 0 Then
                    If iBadFeatureIndex = -99 Then
                        iReturn = 20003
                        sMsg = "HydroID for cross-section features are invalid."
                    Else
                        iReturn = 20003
                        sMsg = "HydroID for cross-section feature OID " & iBadFeatureIndex & " is null."
                    End If

                    GoTo GeoRasErr
                End If

                ' The stream feature's RiverCode and ReachCode fields are the sources; the
                ' cross-section's fields of the same tags are the targets.
                pRiverRiverFld = pcRiverLayer.Fields.GetApFieldByTagName("RiverCode")
                pXSectionRiverFld = pcRiverLayer.Fields.GetApFieldByTagName("ReachCode")
                iRiverField = pcCrossSectionLayer.Fields.GetApFieldByTagName("RiverCode")
                iRiverReachFld = pcCrossSectionLayer.Fields.GetApFieldByTagName("ReachCode")

                Dim iRiverNameField As Integer
                Dim iReachNameField As Integer
                Dim iXSectionReachcoFld As Integer

                ' These are ArcObjects field indexes, which are -1 if the field name is not in the
                ' class; they are used for every feature in the loop.
                iRiverCodeField = pRiverLayer.FindField(pRiverRiverFld.Name)
                iReachCodeField = pRiverLayer.FindField(pXSectionRiverFld.Name)
                iRiverNameField = pCrossSectionLayer.FindField(iRiverField.Name)
                iReachNameField = pCrossSectionLayer.FindField(iRiverReachFld.Name)

                'get feature count of cross-sections
                iFeatureCount = pCrossSectionLayer.FeatureCount(Nothing)

                ' The step progressor on ArcMap's status bar shows one step per cross-section
                ' processed.
                pStatusBar = m_pApp.StatusBar
                pProgressBar = pStatusBar.ProgressBar
                pProgressBar.Show()

                'get the cross-section selection
                pFeatureSelection = pFeatureLayer
                pSelection = pFeatureSelection.SelectionSet

                'are any cross-sections selected?
                If pSelection.Count > 0 Then
                    'use selected cross-sections
                    pSelection.Search(Nothing, False, pXSectionCursor)
                    ' With a selection only the selected cut lines are updated; for example, 3
                    ' selected out of 200 gives a progress range of 3.
                    iFeatureCount = pSelection.Count
                Else
                    'use all cross-sections
                    pXSectionCursor = pCrossSectionLayer.Search(Nothing, False)
                    iFeatureCount = pCrossSectionLayer.FeatureCount(Nothing)
                End If
                'set up progress bar
                If iFeatureCount > 0 Then
                    ' The range is set only when there is something to process, so an empty
                    ' selection never sets a zero-width range.
                    pProgressBar.MaxRange = iFeatureCount
                    pProgressBar.MinRange = 0
                    pProgressBar.Message = "Calculating RiverCode and ReachCode... "
                    pProgressBar.StepValue = 1
                    pProgressBar.Position = 0
                End If
                'set cursor to hourglass        
                If GeoRasNetConfig.g_iRunDebug = DebugFlag.DebugOff Then
                    ipCursor.SetCursor(2)
                End If

                m_pApp.StatusBar.Message(0) = "Calculating RiverID and ReachID ..."

                'start editing on the cross-section dataset, where the names are stored
                pDataset = pCrossSectionLayer
                ' Editing is started on the cross-section feature class's workspace, because that
                ' is where the codes are written.
                pWorkspace = pDataset.Workspace

                'get the progressor, cancel button
                m_pEditor.StartEditing(pWorkspace)
                pMxApp = m_pApp
                pTrackCancel = New CancelTracker

                'start the loop
                iID = 0

                pXSectionFeature = pXSectionCursor.NextFeature

                While Not pXSectionFeature Is Nothing

                    ' When Continue returns False the run stops with the cancel code 20000, and
                    ' the error path discards the session.
                    If pTrackCancel.Continue Then
                        'keep going
                    Else
                        'User pressed Cancel button on progress bar
                        iReturn = 20000 'special user cancelled report
                        sMsg = "Operation cancelled by the user!"
                        GoTo GeoRasErr
                    End If

                    iID = iID + 1
                    pProgressBar.Step()
                    ' Shows the OID of the cut line being processed so the user can see which one
                    ' is current.
                    pProgressBar.Message = "River and reach names for cross-section " & pXSectionFeature.OID & " ... " & "Hit Esc to Cancel"

                    'use SpatialFilter to get intersecting river features
                    spatFilter = New SpatialFilter

                    With spatFilter
                        ' The cut line's own shape is the query geometry, tested against the
                        ' stream class's "SHAPE" field for any intersection.
                        .Geometry = pXSectionFeature.Shape
                        .GeometryField = "SHAPE"
                        .SpatialRel = ESRI.ArcGIS.Geodatabase.esriSpatialRelEnum.esriSpatialRelIntersects
                    End With

                    ' Counts the matches before reading them; this reuses iFeatureCount, whose
                    ' total was only needed to set the progress range.
                    iFeatureCount = pRiverLayer.FeatureCount(spatFilter)
                    pRiverCursor = pRiverLayer.Search(spatFilter, False)

                    'more than one river feature intersecting this cross-section
                    pCurrentRiverFeature = pRiverCursor.NextFeature
                    ' A cut line crossing two stream features, giving a count of 2, stops the
                    ' whole run, and the error path discards all stored edits.
                    If iFeatureCount > 1 Then
                        'this is an invalid feature found
                        sMsg = "More than one intersecting river feature found!" & vbCrLf & _
                          "RiverID and ReachID assignment failed."
                        iReturn = 20003
                        GoTo GeoRasErr
                    End If

                    'take the one feature and populate its fields
                    'the search should produce 0 or 1 features; with 0 the cross-section is left as it is
                    If Not pCurrentRiverFeature Is Nothing Then
                        ' A matching stream with either code null stops the run and reports that
                        ' stream's OID.
                        If MiscUtil.IsDataNull(pCurrentRiverFeature, iRiverCodeField) Or MiscUtil.IsDataNull(pCurrentRiverFeature, iReachCodeField) Then
                            iReturn = 20000
                            sMsg = vbCrLf & "ReachCode and RiverCode attributes are not populated " _
                                & vbCrLf & "for River feature OID = " & pCurrentRiverFeature.OID
                            GoTo GeoRasErr
                        End If

                        'get the attributes
                        sOldRiver = pCurrentRiverFeature.Value(iRiverCodeField)
                        ' The codes are read as strings and written unchanged into the cut line's
                        ' RiverCode and ReachCode fields.
                        sOldReach = pCurrentRiverFeature.Value(iReachCodeField)

                        'set the cross-section values
                        pXSectionFeature.Value(iRiverNameField) = sOldRiver
                        pXSectionFeature.Value(iReachNameField) = sOldReach
                        ' Store writes the row inside the open edit session; nothing is saved
                        ' until StopEditing(True) after the loop.
                        pXSectionFeature.Store()
                    End If

                    ' Each cut line's stream cursor is released before the next search, so no more
                    ' than one stays open.
                    If Not pRiverCursor Is Nothing Then
                        MiscUtil.ReleaseComObject(pRiverCursor)
                        pRiverCursor = Nothing
                    End If

                    'move on to the next cross-section
                    pXSectionFeature = pXSectionCursor.NextFeature
                End While

                If Not pXSectionCursor Is Nothing Then
                    MiscUtil.ReleaseComObject(pXSectionCursor)
                    pXSectionCursor = Nothing
                End If

                ' Saving happens only after every cut line has been processed; any earlier exit
                ' goes through the handler, which discards the edits.
                m_pEditor.StopEditing(True)

                '01-15-2004
                CalcXSRiverReachIDWk = Err.Number
                ' The progressor is hidden only on success here; the error path hides it
                ' separately.
                pProgressBar.Hide()

                Exit Function
            End If
        End If

' Logs the message set before the jump, then falls through into the shared cleanup below.
GeoRasErr:
        'fall through
        Call GeoRasNetConfig.ApErrorHandler(20001, "CalcXSRiverReachWk", sMsg)
' Cleanup shared by errors and explicit failures: it releases both cursors, reports the current
' cut line and discards the edit session.
UserErr:
        If Not pXSectionCursor Is Nothing Then
            MiscUtil.ReleaseComObject(pXSectionCursor)
            pXSectionCursor = Nothing
        End If
        If Not pRiverCursor Is Nothing Then
            MiscUtil.ReleaseComObject(pRiverCursor)
            pRiverCursor = Nothing
        End If

        ' pXSectionFeature is still set when the failure happened during the loop, so the user
        ' sees which OID was being processed.
        If Not pXSectionFeature Is Nothing Then
            MsgBox("Problem with cross-section OID  " & pXSectionFeature.OID & vbLf & "Terminating task")
        End If

        ' Stops without saving, so a failed run leaves no partial code assignments behind.
        If m_pEditor.EditState = esriEditState.esriStateEditing Then
            m_pEditor.StopEditing(False)
        End If

        CalcXSRiverReachIDWk = Err.Number
        If Not pProgressBar Is Nothing Then
            pProgressBar.Hide()
        End If

        ' m_err is left unchanged when the stored error message is "20000".
        If Not GeoRasNetConfig.g_oAppErr Is Nothing Then
            If GeoRasNetConfig.g_oAppErr.Message <> "20000" Then
                sErr = Err.Description
                'display the error message
                m_err = sErr
            End If
        Else
            m_err = Err.Number & ", " & Err.Description
        End If

    End Function

    ''' <summary>
    ''' Scans every feature and returns the OID of the first one with a null value at the given
    ''' index, 0 if none is null, or -99 if any step raises an error.
    ''' </summary>
    Private Function CheckHydroID(ByVal pFC As IFeatureClass, ByVal iFieldIndex As Integer) As Integer

        On Error GoTo GeoRasErr

        Dim pFeatureCursor As IFeatureCursor
        Dim pFeature As IFeature

        pFeatureCursor = pFC.Search(Nothing, False)

        ' The result starts at 0, so a class with no features, or with no null values, returns 0.
        CheckHydroID = 0
        pFeature = pFeatureCursor.NextFeature

        While Not pFeature Is Nothing
            If MiscUtil.IsDataNull(pFeature, iFieldIndex) Then
                Return pFeature.OID
            End If
            pFeature = pFeatureCursor.NextFeature
        End While

        If Not pFeatureCursor Is Nothing Then
            MiscUtil.ReleaseComObject(pFeatureCursor)
            pFeatureCursor = Nothing
        End If

        Exit Function

' On any error the cursor is released and -99 is returned so that callers can tell a failed check
' from a null-valued feature.
GeoRasErr:
        If Not pFeatureCursor Is Nothing Then
            MiscUtil.ReleaseComObject(pFeatureCursor)
            pFeatureCursor = Nothing
        End If

        Return -99

    End Function


End Class
