' Adds an ArcMap command that sets the USSA and DSSA attributes of storage area connection lines
' from the two storage area polygons found around each line's midpoint. The side of the line on
' which each polygon's centroid falls decides which attribute it fills. OnCreate stores the
' application, and OnClick requires a saved document and closes any open edit session before
' calling AssignNearestSAWp. That wrapper describes the required layers and fields to the
' framework, gets back the matching ApLayers, and hands them to AssignNearestSAWk. The worker
' validates the data, edits inside its own edit session and leaves its error text in m_err for the
' wrapper to show.
Imports System.Runtime.InteropServices                'Access to the GUID/ComClass attributes
Imports ESRI.APWR
Imports ESRI.APWR.ApFramework

''' <summary>
''' The three GUID constants fix the COM identity of this command, so changing them makes ArcMap
''' treat it as a new command, separate from existing registrations and toolbar placements.
''' </summary>
<ComClass(clsMGeomSAConnNearest.ClassId, clsMGeomSAConnNearest.InterfaceId, clsMGeomSAConnNearest.EventsId)> _
Public Class clsMGeomSAConnNearest
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand

    '----------------------------------------------------------------------
    'COM GUIDs
    '----------------------------------------------------------------------

#Region "COM GUIDs"
    ''' <summary>
    ''' Class GUID used by the ComClass attribute above.
    ''' </summary>
    Public Const ClassId As String = "2E0EA5B0-8D4F-4FA3-9C1A-3FB52887614D"
    Public Const InterfaceId As String = "07129E49-2B16-4A3A-8086-41075753A274"
    Public Const EventsId As String = "2ECDEC6E-4247-4217-9621-EB13382254A8"

#End Region

    '----------------------------------------------------------------------
    'COM Registration Function(s)
    '----------------------------------------------------------------------

#Region "COM Registration Function(s)"
    ''' <summary>
    ''' Called during COM registration so that ArcMap lists the command in its Customize dialog.
    ''' </summary>
    <ComRegisterFunction()> _
    Public Shared Sub Reg(ByVal regKey As String)

        'Register this command in the ESRI.ArcGIS.ADF.CATIDs.MxCommands category.
        ESRI.ArcGIS.ADF.CATIDs.MxCommands.Register(regKey)

    End Sub

    ''' <summary>
    ''' Reverses Reg when the assembly is unregistered.
    ''' </summary>
    <ComUnregisterFunction()> _
    Public Shared Sub Unreg(ByVal regKey As String)

        'Unregister this command in the ESRI.ArcGIS.ADF.CATIDs.MxCommands category.
        ESRI.ArcGIS.ADF.CATIDs.MxCommands.Unregister(regKey)

    End Sub

#End Region
    '----------------------------------------------------------------------
    'Class members and constructor.
    '----------------------------------------------------------------------
    Private m_pApp As ESRI.ArcGIS.Framework.IApplication
    ''' <summary>
    ''' Refreshed from m_pApp on each click, so a newly opened document is picked up.
    ''' </summary>
    Private m_pMXDoc As ESRI.ArcGIS.ArcMapUI.IMxDocument
    Private m_pMap As ESRI.ArcGIS.Carto.IMap
    ''' <summary>
    ''' Every visible use reaches initConfig through this name with the same XML file.
    ''' </summary>
    Private GeoRasNetConfig As GeoRasNetConfig
    Private m_pEditor As ESRI.ArcGIS.Editor.IEditor

    ''' <summary>
    ''' Help topic from the framework's function parameters, or the caption when none is configured;
    ''' passed on to the framework parameters in AssignNearestSAWp.
    ''' </summary>
    Private m_sHelpTopic As String
    ''' <summary>
    ''' Error text written by AssignNearestSAWk's cleanup and shown by AssignNearestSAWp when the
    ''' worker returns a nonzero code other than 20000.
    ''' </summary>
    Private m_err As String
    Private m_sTitle As String


    ''' <summary>
    ''' Fills the BaseCommand caption, category, tooltip and help fields that ArcMap reads to show
    ''' the button.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        Try

            'Setup Name Properties..
            'Caption (button text) can be changed
            'Menu captions cannot be changed directly as they represent Menu identifiers.
            'Menu captions cannot contain ampersands '&'
            'Category is menu category in Tools Customize Dialog
            'Name and Message do not appear anywhere in ArcMap
            'ToolTip text appears when user hovers over the button
            'HelpID and HelpFile cannot be changed at runtime

            m_caption = "Assign Nearest SA"
            m_category = "GeoRasNet"         'Localizable text
            m_message = "Assign Nearest SA"   'Localizable text
            m_toolTip = "Assign Nearest SA"
            m_name = "Assign Nearest SA"  'unique id, non-localizable (e.g. "MyCategory_MyCommand")
            m_helpID = 42
            m_helpFile = g_sHelpFileName

        Catch ex As Exception
            MsgBox("ApCommand construction failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning")
        End Try
    End Sub

    Public Overrides Sub OnCreate(ByVal hook As Object)

        'This method initializes object variables.

        Try
            ' Only an ArcMap application hook sets m_pApp; with any other hook m_pApp stays
            ' Nothing.
            If TypeOf hook Is ESRI.ArcGIS.ArcMapUI.IMxApplication Then

                m_pApp = hook
                m_pMXDoc = m_pApp.Document

                ' Loads the TelnoVik.xml configuration as soon as the command is created.
                GeoRasNetConfig.initConfig("TelnoVik.xml", False, "Ap", 0, "")
            End If
        Catch ex As Exception
            ApConfigBasic.ShowMsg("ApCommand creation failure: " & ex.Message, vbExclamation, "Warning", False, -1)
        End Try
    End Sub

    ''' <summary>
    ''' Runs the whole assignment interactively: setup, checks, then the wrapper in non-silent mode.
    ''' </summary>
    Public Overrides Sub OnClick()
        'Called when the command has been clicked.

        Try
            ' Configuration is loaded again on each click, before the document and map are read.
            GeoRasNetConfig.initConfig("TelnoVik.xml", False, "Ap", 0, "")
            m_pMXDoc = m_pApp.Document
            m_pMap = m_pMXDoc.FocusMap
            ' Stops here without a message if the document has not been saved.
            If Not ApConfigWork.apProgMgr.pUtils.IsDocumentSaved(m_pApp, "Please save the ArcMap document before continuing.", m_toolTip, False) Then Exit Sub
            m_pEditor = ApConfigWork.Editor

            If g_bXmlLoaded = False Then
                GeoRasNetConfig.initConfig("TelnoVik.xml", False, "Ap", 0, "")
            End If
            ' Without the framework manager no parameters or layers can be resolved, so the click
            ' ends quietly.
            If ApConfigWork.pApProgMgr Is Nothing Then Exit Sub

            m_sHelpTopic = ApConfigWork.pApProgMgr.GetFunctionParam(ApConfig.ConfigNodeName, "SAConnectionsNearest", _
                                        ApConfigWork.pApProgMgr.GetResString(ApConfigWork.ApKeyConstants.csExcludeFunctions), "", "")
            ' Falls back to the caption when no help topic is configured, e.g. an empty parameter
            ' gives "Assign Nearest SA".
            m_sHelpTopic = IIf(m_sHelpTopic = "", m_caption, m_sHelpTopic)
            ' Any open edit session is closed first, keeping or discarding edits as the user
            ' chooses, because the worker starts its own session on the connections workspace.
            If m_pEditor.EditState = ESRI.ArcGIS.Editor.esriEditState.esriStateEditing Then
                If MsgBox("Do you want to save edits?", vbYesNo, "Assign Nearest SA") = MsgBoxResult.Yes Then
                    m_pEditor.StopEditing(True)
                Else
                    m_pEditor.StopEditing(False)
                End If
            End If

            Dim ist As Integer
            ' isilent 0 shows result messages; the returned error number is not used here.
            ist = AssignNearestSAWp(0, m_pApp)

        Catch ex As Exception
            ApConfigBasic.ShowMsg("ApCommand activation failure: " & ex.Message, vbExclamation, "Warning", False, -1)
        End Try
Err0:
    End Sub

    ''' <summary>
    ''' The command is always enabled; the checks run inside OnClick instead.
    ''' </summary>
    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            Return True

        End Get
    End Property

    ''' <summary>
    ''' Does the same setup as OnClick without the saved-document check or the edit-session prompt.
    ''' Callers are AssignNearestSAWp when running silently and AssignNearestSAWk on every call.
    ''' </summary>
    Private Sub Init(ByVal hook As Object)

        ' Any runtime error shows its number and description and leaves the remaining fields as
        ' they were.
        On Error GoTo L0
        m_pApp = hook
        m_pMXDoc = m_pApp.Document
        m_pMap = m_pMXDoc.FocusMap
        m_pEditor = ApConfigWork.Editor
        If g_bXmlLoaded = False Then
            GeoRasNetConfig.initConfig("TelnoVik.xml", False, "Ap", 0, "")
        End If


        If ApConfigWork.pApProgMgr Is Nothing Then Exit Sub

        m_sHelpTopic = ApConfigWork.pApProgMgr.GetFunctionParam(ApConfig.ConfigNodeName, "SAConnectionsNearest", _
                                    ApConfigWork.pApProgMgr.GetResString(ApConfigWork.ApKeyConstants.csExcludeFunctions), "", "")
        m_sHelpTopic = IIf(m_sHelpTopic = "", m_caption, m_sHelpTopic)
        Exit Sub
L0:
        MsgBox(CStr(Err.Number) & ", " & Err.Description)

    End Sub

    ''' <summary>
    ''' Runs the tool in two stages. The framework first resolves the StorArea and SAConnections
    ''' layers and their fields into an ApLayers collection, and AssignNearestSAWk then does the
    ''' edits. An isilent value of 1 runs Init first and suppresses the result dialogs, which suits
    ''' calls made without a click. The return value is Err.Number at exit, so 0 means no runtime
    ''' error was pending.
    ''' </summary>
    Function AssignNearestSAWp(ByVal isilent As Integer, ByVal pApp As ESRI.ArcGIS.Framework.IApplication) As Integer
        'Returns the error number, 0 on success

        On Error GoTo L0
        If isilent = 1 Then
            Init(pApp)
        End If

        If ApConfigWork.pApProgMgr Is Nothing Then
            MsgBox("ApFramework is not loaded, load the framework and try again!")
            Exit Function
        End If

        Dim sErrMessage As String
        Dim pApLayersCollection As dCollection, pApLayer As ApLayers
        ' The layer settings are parallel comma-separated lists with one entry per layer, in the
        ' order StorArea, SAConnections, so every list must keep two entries in that order.
        Dim sLayernamesDesc As String = "StorArea,SAConnections"
        Dim sLayernames As String = "1,1"
        Dim sLayerselectable As String
        Dim sLayervisible As String = "0,0"
        sLayerselectable = "0,0"
        Dim sLayerfieldsinbuffer As String = "4,3"
        Dim sLayerfieldsinoutput As String = "1,1"
        Dim sAllFieldsInOutput As String = "False,False"
        Dim sOutLayernames As String = "StorArea,SAConnections"
        Dim sOutLayernamesDesc As String = "Storage Area, Storage Area Connections"
        Dim sOutLayersNecessary As String = "StorArea,SAConnections"
        Dim alApParams As ArrayList
        ' Packs the parallel lists into the layer descriptions that GetApLayersByWrapper expects.
        Dim alApLayers As ArrayList = MiscUtil.Layers2ArrayList(sLayernamesDesc, sLayernames, sLayervisible, sLayerselectable, sLayerfieldsinbuffer, sLayerfieldsinoutput, sAllFieldsInOutput, sOutLayernames, sOutLayernamesDesc, sOutLayersNecessary)
        Dim cApParams As Collection
        Dim sTitle As String = "Assign Nearest Storage Area"
        Dim sDefaultMapName As String = ApConfigWork.pApProgMgr.GetElementName(ApConfigWork.pApProgMgr.pMxDoc.FocusMap)
        Dim sDebugLevel As String = CStr(0)
        ' General run parameters, including the title, help file and topic, debug level, focus map
        ' name and config node.
        alApParams = MiscUtil.Params2ArrayList(sTitle, g_sHelpFileName, m_sHelpTopic, sDebugLevel, sDefaultMapName, ApConfig.ConfigNodeName)
        cApParams = New Collection
        Dim dResultCode As Integer
        Dim sAppErr As String
        With cApParams
            ' Field specs as "layer tag, field tag, ..., output names". HydroID is required on
            ' both layers, and USSA and DSSA on SAConnections are the fields the worker writes.
            .Add("StorArea, HydroID, 1, 1, 8, 0, 0, HydroID, HydroID, HydroID")
            .Add("SAConnections, HydroID, 1, 1, 8, 0, 0, HydroID, HydroID, HydroID")
            .Add("SAConnections, USSA, 0, 1, 8, 0, 0, USSA, USSA, USSA")
            .Add("SAConnections, DSSA, 0, 1, 8, 0, 0, DSSA, DSSA, DSSA")
        End With
        ' The returned collection holds the resolved ApLayers under key "0" and, on failure, an
        ' error object under key "1".
        pApLayersCollection = MiscUtil.GetApLayersByWrapper(ApConfigWork.pApProgMgr, alApLayers, alApParams, cApParams, Nothing, Nothing)

        ' A Nothing collection jumps to Err0, which reports the error and then runs the L0 message
        ' handling.
        If pApLayersCollection Is Nothing Then
            sErrMessage = "Problem with input themes.  Operation cancelled!"
            GoTo Err0
        End If

        pApLayer = pApLayersCollection.GetValue(CStr(0))
        If pApLayer Is Nothing Then
            sErrMessage = "Problem with input themes.  Operation cancelled!"
            g_oAppErr = pApLayersCollection.GetValue(CStr(1))
            If Not g_oAppErr Is Nothing Then
                ' An error whose message is "20000" stands for a cancel, so no dialog is shown for
                ' it.
                If g_oAppErr.Message <> CStr(20000) Then
                    sAppErr = g_oAppErr.ToString()
                    MsgBox(sAppErr & " " & sErrMessage, vbOKOnly, sTitle)
                End If
            End If
        Else
            dResultCode = AssignNearestSAWk(ApConfigWork.pApProgMgr, pApLayer, sTitle)
            ' 20000 is the cancel code and gets no dialog. A return of 0 gives the success
            ' message, and any other value shows the text the worker left in m_err.
            If dResultCode <> 20000 Then
                If isilent = 0 Then
                    If dResultCode = 0 Then
                        MsgBox("Nearest storage areas assigned successfully!", vbOKOnly, sTitle)
                    Else
                        MsgBox(m_err, vbOKOnly, sTitle)
                    End If
                End If
            End If
        End If
        ' Err.Number is still 0 here unless an error was raised and cleared nowhere along the way.
        AssignNearestSAWp = Err.Number
        Exit Function

Err0:
        ApErrorHandler(20001, "Elevation Range", sErrMessage)
L0:
        ' The return value is the pending error number, and the message text depends on whether
        ' the framework recorded an application error.
        AssignNearestSAWp = Err.Number
        If Not g_oAppErr Is Nothing Then
            If g_oAppErr.Message <> CStr(20000) Then
                sAppErr = Err.Description
                MsgBox(sAppErr, vbOKOnly, sTitle)
            End If
        Else
            MsgBox(CStr(Err.Number) & ", " & Err.Description, vbOKOnly, sTitle)
        End If
        Exit Function

    End Function

    ''' <summary>
    ''' Checks both layers and then processes each connection line, from the selection if there is
    ''' one or else the whole class. Each line's midpoint is buffered and the buffer grown until
    ''' exactly two storage areas intersect it. Their HydroIDs go to USSA or DSSA by side. Edits
    ''' happen inside an edit session that is committed only when the loop completes, and any
    ''' failure or cancel falls through to L1, which releases cursors, discards edits and hides the
    ''' progress bar.
    ''' </summary>
    Function AssignNearestSAWk(ByVal pApProgMgr As ApFramework.ApProgWorkMgr, ByVal cApLayers As ApLayers, ByVal sTitle As String) As Integer
        'Returns the error number, 0 on success

        Dim sErrMessage As String
        Dim iLayer As Integer
        Dim pApLayer As ApLayer
        Dim sAppErr As String
        Dim lLayerCount As Integer
        Dim pMouseCursor As ESRI.ArcGIS.Framework.IMouseCursor

        ' From here a runtime error jumps straight to L1, skipping the ApErrorHandler call at L0.
        On Error GoTo L1
        ' Re-reads the application, map and editor from the framework, so m_pEditor and m_pApp are
        ' current even when the call did not come from OnClick.
        Init(ApConfigWork.pApProgMgr.pApp)

        ' The cursor object exists only outside debug runs, and the SetCursor call further on
        ' checks the same flag.
        If g_iRunDebug = False Then pMouseCursor = New ESRI.ArcGIS.Framework.MouseCursor

        If cApLayers Is Nothing Then
            lLayerCount = 20003
            sErrMessage = "Problem with the input layers,Operation cancelled!"
            GoTo L0

        End If
        If cApLayers.Count = 0 Then
            lLayerCount = 20003
            sErrMessage = "Problem with input layers,Operation cancelled!"
            GoTo L0
        End If

        ' At a debug level above 0, every resolved layer and its settings are listed in one dialog
        ' before processing.
        If pApProgMgr.pUtils.ProgDebugLevel > 0 Then
            For Each pApLayer In cApLayers.Values
                iLayer = iLayer + 1
                sErrMessage = sErrMessage & "Layer" & CStr(iLayer) & "=" & pApLayer.TagName & vbCrLf
                sErrMessage = sErrMessage & pApLayer.ToString("  ") & vbCrLf
            Next
            MsgBox(sErrMessage, vbOKOnly, sTitle)
        End If


        Dim pApLayerStorageArea As ApLayer = cApLayers.GetApLayerByTagName("StorArea")
        ' The ESRI feature layer behind the StorArea tag; its class is the one searched for nearby
        ' polygons.
        Dim pStorageAreaLayer As ESRI.ArcGIS.Carto.IFeatureLayer = pApLayerStorageArea.pLayer

        If Not pStorageAreaLayer.Valid Then
            lLayerCount = 20003
            sErrMessage = "River layer is invalid."
            GoTo L0
        End If

        Dim pStorageAreaClass As ESRI.ArcGIS.Geodatabase.IFeatureClass = pStorageAreaLayer.FeatureClass
        If pStorageAreaClass.FeatureCount(Nothing) = 0 Then
            lLayerCount = 20003
            sErrMessage = "No features found in storage area layer."
            GoTo L0
        End If

        Dim pHydroIDSTField As ApFramework.ApField = pApLayerStorageArea.Fields.GetApFieldByTagName("HydroID")
        ' This field index is also used to read HydroID from each storage area found, further on.
        Dim pHydroIDSTIndex As Integer = pStorageAreaClass.FindField(pHydroIDSTField.Name)
        Dim lFC As Integer
        ' CheckHydroID returns 0 when all is well and -99 for invalid HydroIDs. Any other value is
        ' shown as the OID of a feature with a null HydroID.
        lFC = MiscUtil.CheckHydroID(pStorageAreaClass, pHydroIDSTIndex)

        If lFC <> 0 Then
            If lFC = -99 Then
                lLayerCount = 20003
                sErrMessage = "HydroID for storage area features are invalid."
            Else
                lLayerCount = 20003
                sErrMessage = "HydroID for storage area feature OID " & CStr(lFC) & " is null."
            End If
            GoTo L0
        End If

        Dim pApLayerSAConnections As ApLayer = cApLayers.GetApLayerByTagName("SAConnections")
        ' The connection layer holds the line features that are edited.
        Dim pSAConnectionsLayer As ESRI.ArcGIS.Carto.IFeatureLayer = pApLayerSAConnections.pLayer

        If Not pSAConnectionsLayer.Valid Then
            lLayerCount = 20003
            sErrMessage = "River layer is invalid."
            GoTo L0
        End If


        Dim pSAConnectionsClass As ESRI.ArcGIS.Geodatabase.IFeatureClass = pSAConnectionsLayer.FeatureClass
        If pSAConnectionsClass.FeatureCount(Nothing) = 0 Then
            lLayerCount = 20003
            sErrMessage = "No features found in SA connections layer."
            GoTo L0
        End If

        Dim pHydroIDField As ApFramework.ApField = pApLayerSAConnections.Fields.GetApFieldByTagName("HydroID")
        ' Used in the loop to reject any connection whose HydroID is null.
        Dim pHydroIDIndex As Integer = pSAConnectionsClass.FindField(pHydroIDField.Name)



        lFC = MiscUtil.CheckHydroID(pSAConnectionsClass, pHydroIDIndex)
        If lFC <> 0 Then
            If lFC = -99 Then
                lLayerCount = 20003
                sErrMessage = "HydroID for SA Connections features are invalid."
            Else
                lLayerCount = 20003
                sErrMessage = "HydroID for SA Connections feature OID " & CStr(lFC) & " is null."
            End If
            GoTo L0
        End If

        Dim pApFieldHydroIDStrg As ApField, pApFieldFromUSSA As ApField, pApFieldFromDSSA As ApField
        pApFieldHydroIDStrg = pApLayerStorageArea.Fields.GetApFieldByTagName("HydroID")

        pApFieldFromUSSA = pApLayerSAConnections.Fields.GetApFieldByTagName("USSA")
        pApFieldFromDSSA = pApLayerSAConnections.Fields.GetApFieldByTagName("DSSA")

        Dim iStorageHydroIDFld As Integer, iConnectionsUSSAFld As Integer, iConnectionsDSSAFld As Integer
        ' Recomputes the same StorArea HydroID index as pHydroIDSTIndex, which is the one the loop
        ' reads from.
        iStorageHydroIDFld = pStorageAreaClass.FindField(pApFieldHydroIDStrg.Name)

        ' Indexes of the two attributes written per connection; they depend on the USSA and DSSA
        ' specs passed in by the wrapper.
        iConnectionsUSSAFld = pSAConnectionsClass.FindField(pApFieldFromUSSA.Name)
        iConnectionsDSSAFld = pSAConnectionsClass.FindField(pApFieldFromDSSA.Name)

        Dim pStatusBar As ESRI.ArcGIS.esriSystem.IStatusBar = m_pApp.StatusBar
        Dim pProgressBar As ESRI.ArcGIS.esriSystem.IStepProgressor = pStatusBar.ProgressBar
        pProgressBar.Show()

        Dim lFeatureCount As Integer

        Dim pFeatureSelection As ESRI.ArcGIS.Carto.IFeatureSelection
        Dim pSelSet As ESRI.ArcGIS.Geodatabase.ISelectionSet
        Dim pSACCursor As ESRI.ArcGIS.Geodatabase.IFeatureCursor

        pFeatureSelection = pSAConnectionsLayer
        pSelSet = pFeatureSelection.SelectionSet

        ' A non-empty selection limits processing to the selected connections; otherwise every
        ' feature in the class is visited.
        If pSelSet.Count > 0 Then
            pSelSet.Search(Nothing, False, pSACCursor)
            lFeatureCount = pSelSet.Count
        Else
            pSACCursor = pSAConnectionsClass.Search(Nothing, False)
            lFeatureCount = pSAConnectionsClass.FeatureCount(Nothing)
        End If

        If lFeatureCount > 0 Then
            ' One step per connection, so for 250 connections the bar runs from 0 to 250.
            pProgressBar.MaxRange = lFeatureCount
            pProgressBar.MinRange = 0
            pProgressBar.Message = "Assigning nearest storage areas to connections... "
            pProgressBar.StepValue = 1
            pProgressBar.Position = 0
        End If

        If g_iRunDebug = False Then
            pMouseCursor.SetCursor(2)
        End If

        m_pApp.StatusBar.Message(0) = "Assigning nearest storage areas to connections..."

        Dim pDataset As ESRI.ArcGIS.Geodatabase.IDataset
        Dim pGeoDataset As ESRI.ArcGIS.Geodatabase.IGeoDataset
        Dim pWorkspace As ESRI.ArcGIS.Geodatabase.IWorkspace
        Dim pMxApp As ESRI.ArcGIS.ArcMapUI.IMxApplication
        Dim pTrackCancel As ESRI.ArcGIS.esriSystem.ITrackCancel
        'Build the spatial index for the storage areas
        Dim pFeatureIndex As ESRI.ArcGIS.Carto.IFeatureIndex2
        Dim pIndexQuery As ESRI.ArcGIS.Carto.IIndexQuery2

        pDataset = pSAConnectionsClass
        pGeoDataset = pDataset
        pWorkspace = pDataset.Workspace
        ' The edit session opens on the connections workspace, which is the data the loop writes
        ' to.
        m_pEditor.StartEditing(pWorkspace)

        pMxApp = m_pApp
        ' The cancel tracker is checked for each connection so the loop can stop early.
        pTrackCancel = New ESRI.ArcGIS.Display.CancelTracker

        pFeatureIndex = New ESRI.ArcGIS.Carto.FeatureIndexClass
        pIndexQuery = pFeatureIndex

        ' Indexes the storage areas over the connections' extent, using the connections' spatial
        ' reference as the output reference.
        pFeatureIndex.FeatureClass = pStorageAreaClass
        pFeatureIndex.OutputSpatialReference(pSAConnectionsClass.ShapeFieldName) = pGeoDataset.SpatialReference
        pFeatureIndex.Index(pTrackCancel, pGeoDataset.Extent)

        Dim iCounter As Integer = 0
        Dim pFeature As ESRI.ArcGIS.Geodatabase.IFeature
        Dim pSACCurve As ESRI.ArcGIS.Geometry.ICurve
        Dim pSACPoint As ESRI.ArcGIS.Geometry.IPoint
        Dim pSACTopoOp As ESRI.ArcGIS.Geometry.ITopologicalOperator
        Dim pNearPoint As ESRI.ArcGIS.Geometry.IPoint

        pFeature = pSACCursor.NextFeature
        Dim sngSearchDistance As Double
        Dim pSpatFilter As ESRI.ArcGIS.Geodatabase.ISpatialFilter
        Dim lProperSACFeatureCount As Integer
        Dim pProperSACCursor As ESRI.ArcGIS.Geodatabase.IFeatureCursor
        Dim bFoundNearestStorageAreas As Boolean
        Dim iIterationCount As Integer

        ' Each pass handles one connection line, and any failure inside the loop leaves through L0
        ' and L1.
        Do Until pFeature Is Nothing

            ' A cancel sets code 20000 and leaves through the shared error path, so the edits made
            ' so far are discarded.
            If Not pTrackCancel.Continue = True Then
                lLayerCount = 20000
                sErrMessage = "Operation cancelled by the user!"
                GoTo L0
            End If

            iCounter = iCounter + 1
            pProgressBar.Step()
            pProgressBar.Message = "Processing SA Connections " & CStr(iCounter) & " ... Hit Esc to Cancel"

            ' Report error if the SA Connection HydroID attribute is not defined
            If MiscUtil.IsDataNull(pFeature, pHydroIDIndex) Then
                lLayerCount = 20000
                sErrMessage = vbCrLf & "HydroID attribute is not defined" & vbCrLf & "for SA Connections OID = " & CStr(pFeature.OID)
                GoTo L0
            End If

            pSACPoint = New ESRI.ArcGIS.Geometry.Point

            ' ShapeCopy gives the loop its own geometry to query.
            pSACCurve = pFeature.ShapeCopy

            Dim sngDistance2 As Double
            sngDistance2 = pSACCurve.Length / 2

            pSACCurve.QueryPoint(ESRI.ArcGIS.Geometry.esriSegmentExtension.esriNoExtension, sngDistance2, False, pSACPoint)
            ' build an inmemory buffer around the connection midpoint; reiterate with a larger radius until two storage areas are found
            pSACTopoOp = pSACPoint
            bFoundNearestStorageAreas = False
            For iIterationCount = 1 To 10

                ' The step grows with the pass number as a tenth of the line length times that
                ' number.
                sngSearchDistance = iIterationCount * 0.1 * pSACCurve.Length
                Dim pBufferInMemPolygon As ESRI.ArcGIS.Geometry.IPolygon = pSACTopoOp.Buffer(sngSearchDistance)
                pSACTopoOp = pBufferInMemPolygon
                pSpatFilter = New ESRI.ArcGIS.Geodatabase.SpatialFilter

                With pSpatFilter
                    .Geometry = pBufferInMemPolygon
                    ' The geometry field is fixed as "SHAPE", so the storage area class must use
                    ' that shape field name.
                    .GeometryField = "SHAPE"
                    .SpatialRel = ESRI.ArcGIS.Geodatabase.esriSpatialRelEnum.esriSpatialRelIntersects
                End With

                lProperSACFeatureCount = pStorageAreaClass.FeatureCount(pSpatFilter)
                ' Only a count of exactly 2 is accepted. Each buffer contains the previous one, so
                ' the count cannot fall, and once it passes 2 no later pass can succeed.
                If lProperSACFeatureCount = 2 Then
                    bFoundNearestStorageAreas = True
                    pProperSACCursor = pStorageAreaClass.Search(pSpatFilter, False)
                    Exit For
                End If


            Next


            ' An unresolved connection only shows a message per OID; it is not stored and the loop
            ' goes on.
            If Not bFoundNearestStorageAreas Then

                MsgBox("Nearest storage area could not be found for connector OID " & CStr(pFeature.OID), vbOKOnly, m_sTitle)


            End If
            If bFoundNearestStorageAreas Then
                Dim pStorageAreaFeature As ESRI.ArcGIS.Geodatabase.IFeature
                Dim pArea As ESRI.ArcGIS.Geometry.IArea
                Dim dRow As Double, dCol As Double, bRightSide As Boolean


                pNearPoint = New ESRI.ArcGIS.Geometry.Point
                ' The cursor is expected to return exactly the two polygons just counted with the
                ' same filter.
                pStorageAreaFeature = pProperSACCursor.NextFeature

                pArea = pStorageAreaFeature.ShapeCopy
                pSACPoint = pArea.Centroid
                ' bRightSide reports whether the polygon's centroid lies to the right of the line
                ' in its digitized direction.
                pSACCurve.QueryPointAndDistance(ESRI.ArcGIS.Geometry.esriSegmentExtension.esriNoExtension, pSACPoint, False, pNearPoint, dRow, dCol, bRightSide)

                ' A centroid on the right fills USSA and one on the left fills DSSA. If both
                ' centroids lie on one side, the second polygon's HydroID is the value kept there.
                If bRightSide Then 'right
                    pFeature.Value(iConnectionsUSSAFld) = pStorageAreaFeature.Value(pHydroIDSTIndex)
                Else
                    pFeature.Value(iConnectionsDSSAFld) = pStorageAreaFeature.Value(pHydroIDSTIndex)
                End If


                pStorageAreaFeature = pProperSACCursor.NextFeature
                pArea = pStorageAreaFeature.ShapeCopy
                pSACPoint = pArea.Centroid
                pSACCurve.QueryPointAndDistance(ESRI.ArcGIS.Geometry.esriSegmentExtension.esriNoExtension, pSACPoint, False, pNearPoint, dRow, dCol, bRightSide)

                If bRightSide Then 'right
                    pFeature.Value(iConnectionsUSSAFld) = pStorageAreaFeature.Value(pHydroIDSTIndex)
                Else
                    pFeature.Value(iConnectionsDSSAFld) = pStorageAreaFeature.Value(pHydroIDSTIndex)
                End If

                ' Writes both attribute changes at once inside the open edit session.
                pFeature.Store()

            End If
            ' Released on every pass so that the next connection's search starts with no cursor
            ' still open.
            If Not pProperSACCursor Is Nothing Then
                MiscUtil.ReleaseComObject(pProperSACCursor)
                pProperSACCursor = Nothing
            End If

            pFeature = pSACCursor.NextFeature
        Loop

        If Not pSACCursor Is Nothing Then
            MiscUtil.ReleaseComObject(pSACCursor)
            pSACCursor = Nothing
        End If
        If Not pProperSACCursor Is Nothing Then
            MiscUtil.ReleaseComObject(pProperSACCursor)
            pProperSACCursor = Nothing
        End If


        ' Commits all edits only after every connection has been visited without error or cancel.
        m_pEditor.StopEditing(True)

        AssignNearestSAWk = Err.Number
        pProgressBar.Hide()
        Exit Function
' The layer checks, the null HydroID case and a cancel all arrive here with a message, then fall
' through into the L1 cleanup.
L0:
        ApErrorHandler(20001, "AssignNearestSAWk", sErrMessage)
L1:
        If Not pSACCursor Is Nothing Then
            MiscUtil.ReleaseComObject(pSACCursor)
            pSACCursor = Nothing
        End If
        If Not pProperSACCursor Is Nothing Then
            MiscUtil.ReleaseComObject(pProperSACCursor)
            pProperSACCursor = Nothing
        End If
        ' Discards this run's edits whenever the session is still open, so a failure partway
        ' through leaves the data unchanged.
        If m_pEditor.EditState = ESRI.ArcGIS.Editor.esriEditState.esriStateEditing Then m_pEditor.StopEditing(False)
        AssignNearestSAWk = Err.Number
        If Not pProgressBar Is Nothing Then pProgressBar.Hide()

        ' The text is kept in m_err for AssignNearestSAWp to show. A framework error whose message
        ' is "20000" leaves m_err unchanged.
        If Not g_oAppErr Is Nothing Then
            If g_oAppErr.Message <> CStr(20000) Then
                sAppErr = Err.Description
                m_err = sAppErr
            End If
        Else
            m_err = CStr(Err.Number) & ", " & Err.Description
        End If

        Exit Function

    End Function

End Class
