' Adds an ArcMap command that fills the length and station fields of a stream centerline layer.
' OnClick prepares the configuration and the editor, then calls CalcLengthStationsWp. That method
' resolves the Stream2d layer and its field declarations through the framework and passes them to
' CalcLengthStationsWk. The worker first collects outlet segments, whose downstream end meets no
' other segment of the same river. It then walks upstream from each outlet, storing each segment's
' ArcLength and cumulative FromSta and ToSta. Init refills the shared application, document, map,
' editor and help-topic fields, and m_err carries the worker's error text back to the wrapper.
Imports ESRI.APWR.ApFramework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Editor
Imports ESRI.APWR.GISXDE.ArcGISCommun.Geodatabase
''' <summary>
''' The three GUID constants below form the COM identity of this command class, so they must stay
''' the same for ArcMap to keep finding the registered command.
''' </summary>
<ComClass(clsMGeomStreamLengths.ClassId, clsMGeomStreamLengths.InterfaceId, clsMGeomStreamLengths.EventsId)> _
Public Class clsMGeomStreamLengths
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand

#Region "COM GUIDs"
    Public Const ClassId As String = "2D67A9E8-E72D-4E28-8CEE-2969D4C0116E"
    Public Const InterfaceId As String = "956849C0-19B7-420D-A38A-4B33C48890AD"
    Public Const EventsId As String = "E36DF012-D2AB-418D-966A-3785030A94E0"
#End Region

    ''' <summary>
    ''' Set by OnCreate from the hook and again by Init; every later call to Document and StatusBar
    ''' goes through it.
    ''' </summary>
    Private m_pApp As ESRI.ArcGIS.Framework.IApplication
    Private m_pMXDoc As ESRI.ArcGIS.ArcMapUI.IMxDocument
    Private m_pMap As ESRI.ArcGIS.Carto.IMap
    Private GeoRasNetConfig As GeoRasNetConfig
    ''' <summary>
    ''' Editor taken from the framework; OnClick closes any open session on it, and the worker opens
    ''' and closes its own session on the stream workspace.
    ''' </summary>
    Private m_pEditor As ESRI.ArcGIS.Editor.IEditor
    Private m_sHelpTopic As String
    ''' <summary>
    ''' Error text written by the worker's error block and shown by the wrapper when the worker
    ''' returns a nonzero code outside silent mode.
    ''' </summary>
    Private m_err As String
    Private m_lErr As Integer

#Region ""
    Private m_ApConfig As ApConfig
#End Region
#Region "COM Registration Function(s)"
    ''' <summary>
    ''' Registers the class in the ArcMap commands category, so it can be added from the Customize
    ''' dialog.
    ''' </summary>
    <System.Runtime.InteropServices.ComRegisterFunction()> _
    Public Shared Sub Reg(ByVal regKey As String)

        ESRI.ArcGIS.ADF.CATIDs.MxCommands.Register(regKey)

    End Sub
    ''' <summary>
    ''' Removes the category registration when the assembly is unregistered.
    ''' </summary>
    <System.Runtime.InteropServices.ComUnregisterFunction()> _
    Public Shared Sub Unreg(ByVal regKey As String)

        ESRI.ArcGIS.ADF.CATIDs.MxCommands.Unregister(regKey)

    End Sub

#End Region
    ''' <summary>
    ''' Only sets the display strings; m_name must stay unique among commands.
    ''' </summary>
    Public Sub New()
        Try
            m_caption = "Lengths/Stations"
            m_category = "GeoRasNet"
            m_message = "Lengths/Stations"
            m_toolTip = "Lengths/Stations"
            m_name = "Lengths/Stations"    'unique id, non-localizable (e.g. "MyCategory_MyCommand"


        Catch ex As Exception
            MsgBox("ApCommand construction failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning")
        Finally
        End Try

    End Sub

    ''' <summary>
    ''' Only an ArcMap hook is accepted; under any other host m_pApp stays Nothing, so OnClick fails
    ''' at m_pApp.Document and its catch block reports the failure.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try

            If TypeOf hook Is IMxApplication Then

                m_pApp = hook
                m_pMXDoc = m_pApp.Document

                Call GeoRasNetConfig.initConfig("TelnoVik.xml", False, "Ap", 0, "")

            End If

        Catch ex As Exception
            ApConfigBasic.ShowMsg("ApCommand creation failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning", False, -1)
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Runs the interactive path: load configuration, require a saved document, close any open edit
    ''' session, then run the wrapper with messages enabled.
    ''' </summary>
    Public Overrides Sub OnClick()

        Try

            Dim retValue As Integer

            Call GeoRasNetConfig.initConfig("TelnoVik.xml", False, "Ap", 0, "")
            m_pMXDoc = m_pApp.Document
            m_pMap = m_pMXDoc.FocusMap

            ' The calculation never starts on an unsaved document; the utility shows the given
            ' prompt and the command returns.
            If Not ApConfigWork.apProgMgr.pUtils.IsDocumentSaved(m_pApp, "Please save the ArcMap document before continuing.", m_toolTip, False) Then
                Exit Sub
            End If

            m_pMXDoc = m_pApp.Document
            m_pMap = m_pMXDoc.FocusMap

            m_pEditor = ApConfigWork.Editor

            If Not GeoRasNetConfig.g_bXmlLoaded Then
                Call GeoRasNetConfig.initConfig("TelnoVik.xml", False, "Ap", 0, "")
            End If

            If ApConfigWork.pApProgMgr Is Nothing Then Exit Sub

            ' Looks up the help topic under the StreamCenterlineLengthStations key and falls back
            ' to the caption when the lookup returns an empty string.
            m_sHelpTopic = ApConfigWork.pApProgMgr.GetFunctionParam(ApConfig.ConfigNodeName(""), "StreamCenterlineLengthStations", ApConfigWork.pApProgMgr.GetResString(ApConfigWork.ApKeyConstants.KEY_TOPIC), "", "")
            m_sHelpTopic = IIf(m_sHelpTopic = "", m_caption, m_sHelpTopic)



            'Stop Editing
            If m_pEditor.EditState = esriEditState.esriStateEditing Then
                ' An open edit session is closed first, keeping or discarding pending edits as the
                ' user chooses, so the worker starts its own session on the stream workspace from
                ' a stopped editor and ends it with a single save or discard.
                If MsgBox("Do you want to save edits?", MsgBoxStyle.YesNo, "Stream Topology") = vbYes Then
                    m_pEditor.StopEditing(True)
                Else
                    m_pEditor.StopEditing(False)
                End If
            End If


            ' Passing 0 selects the non-silent path, so the wrapper skips Init (the fields were
            ' just set here) and shows the success or failure box.
            retValue = CalcLengthStationsWp(0, m_pApp)

        Catch ex As Exception
            ApConfigBasic.ShowMsg("ApCommand activation failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning", False, -1)

        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Never disabled; preconditions are checked inside OnClick instead.
    ''' </summary>
    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Refills the shared fields from a hook so the wrapper and worker can run without OnClick. Its
    ''' help key, LengthStations, differs from the key used in OnClick. Any error is shown as number
    ''' and description, and the method then returns.
    ''' </summary>
    Private Sub Init(ByVal hook As Object)
        On Error GoTo L0

        m_pApp = hook
        m_pMXDoc = m_pApp.Document
        m_pMap = m_pMXDoc.FocusMap


        m_pEditor = ApConfigWork.Editor

        If Not (GeoRasNetConfig.g_bXmlLoaded) Then
            Call GeoRasNetConfig.initConfig("TelnoVik.xml", False, "Ap", 0, "")
        End If
        If ApConfigWork.pApProgMgr Is Nothing Then Exit Sub

        m_sHelpTopic = ApConfigWork.pApProgMgr.GetFunctionParam(ApConfig.ConfigNodeName(""), "LengthStations", ApConfigWork.pApProgMgr.GetResString(ApConfigWork.ApKeyConstants.KEY_TOPIC), "", "")

        Exit Sub

L0:
        MsgBox(Err.Number & ", " & Err.Description)

    End Sub

    ''' <summary>
    ''' Framework-facing wrapper. An isilent of 1 calls Init first and suppresses the result message
    ''' boxes, while 0 is used by OnClick. On the normal path it returns the worker's code: 0 for
    ''' success, 20000 for a user cancel, otherwise an error number.
    ''' </summary>
    Public Function CalcLengthStationsWp(ByVal isilent As Integer, ByVal pApp As ESRI.ArcGIS.Framework.IApplication) As Integer
        On Error GoTo L0

        If isilent = 1 Then
            Init(pApp)
        End If

        ' Without the program manager none of the layer or parameter lookups below can run, so the
        ' function exits and returns its default of 0.
        If ApConfigWork.pApProgMgr Is Nothing Then
            MsgBox("ApFramework is not loaded, load the framework and try again!")
            Exit Function
        End If

        Dim sMsg As String
        Dim sTitle As String = "Calculate Length for Stations"
        Dim lRetErr As Integer


        Dim pApLayers As ApLayers
        Dim pApLayersWrapper As dCollection = Nothing
        Dim sStreamLinesLayer As String = "Stream2d"
        Dim sMinLayerCount As String = "1"
        Dim sMinSelectionCount As String = "0"
        Dim sMaxSelectionCount As String = "0"
        Dim lGeomType As String = "3"
        Dim sSelFeatLayers As String = ""
        Dim slayerTagNames As String = ""
        Dim sStreamLinesLayerDisplay As String = "River"
        Dim sStreamLinesLayerAliasName As String = "Stream Centerline"
        Dim sStreamLinesTag As String = "StreamCenterline"


        ' Requests exactly one layer tagged Stream2d (shown as River, alias Stream Centerline) and
        ' sets both selection counts to 0.
        Dim colApLayersParams As ArrayList = Layers2ArrayList(sStreamLinesLayer, sMinLayerCount, sMinSelectionCount, sMaxSelectionCount, lGeomType, sSelFeatLayers, slayerTagNames, sStreamLinesLayerDisplay, sStreamLinesLayerAliasName, sStreamLinesTag)

        'getting parameters for ApProgworkMgr
        Dim sLayerSourceFunction As String = "Calculate Length for Stations"
        ' The focus map's element name is passed as the application name in the program-manager
        ' parameters.
        Dim sAppName As String = ApConfigWork.pApProgMgr.GetElementName(ApConfigWork.pApProgMgr.pMxDoc.FocusMap)
        Dim sTopicID As String = CStr(0)

        Dim colApprogMgrParams As ArrayList = Params2ArrayList(sLayerSourceFunction, GeoRasNetConfig.g_sHelpFileName, m_sHelpTopic, sTopicID, sAppName, ApConfig.ConfigNodeName(""))

        'Set Layer Declaration Class
        Dim colApLayersDec As Collection
        colApLayersDec = New Collection

        With colApLayersDec
            ' Each entry declares one Stream2d field, with its tag in second position. The worker
            ' looks up HydroID, RiverCode, ReachCode, FromSta, ToSta and ArcLength by these tags,
            ' so removing or renaming an entry breaks that lookup.
            .Add("Stream2d, HydroID, 1, 1, 8, 0, 0, HydroID, HydroID, HydroID")
            .Add("Stream2d, RiverCode, 1, 4, 16, 0, 0, RiverCode, River, RiverCode")
            .Add("Stream2d, ReachCode, 1, 4, 16, 0, 0, ReachCode, Reach, ReachCode")
            .Add("Stream2d, FromSta, 0, 2, 13, 4, 1, FromSta, FromSta, FromSta")
            .Add("Stream2d, ToSta, 0, 2, 13, 4, 1, ToSta, ToSta, ToSta")
            .Add("Stream2d, ArcLength, 0, 2, 10, 3, 1, ArcLength, ArcLength, ArcLength")
        End With

        ' The returned collection holds the resolved ApLayers under key "0" and an error object
        ' under key "1" when resolution fails.
        pApLayersWrapper = GetApLayersByWrapper(ApConfigWork.pApProgMgr, colApLayersParams, colApprogMgrParams, colApLayersDec, Nothing, Nothing)

        If pApLayersWrapper Is Nothing Then
            sMsg = "Problem with input themes.  Operation cancelled!"
        Else
            pApLayers = pApLayersWrapper.GetValue(CStr(0))
            If pApLayers Is Nothing Then
                sMsg = "Problem with input themes.  Operation cancelled!"
                GeoRasNetConfig.g_oAppErr = pApLayersWrapper.GetValue(CStr(1))
                If Not GeoRasNetConfig.g_oAppErr Is Nothing Then
                    ' An error whose message is "20000" is not shown; that code is the one this
                    ' file uses for a user cancel.
                    If GeoRasNetConfig.g_oAppErr.Message <> CStr(20000) Then
                        Dim pErrStr As String = GeoRasNetConfig.g_oAppErr.ToString()
                        MsgBox(pErrStr & " " & sMsg, , sTitle)
                    End If
                End If

            Else
                lRetErr = CalcLengthStationsWk(ApConfigWork.pApProgMgr, pApLayers, sTitle)
                ' A cancel (20000) shows nothing, 0 shows the success box, and any other code
                ' shows the text the worker left in m_err.
                If lRetErr <> 20000 Then
                    If isilent = 0 Then
                        If lRetErr = 0 Then
                            MsgBox("River length and station distance successfully calculated!", , sTitle)
                        Else
                            MsgBox(m_err, , sTitle)
                        End If
                    End If
                End If
                Return lRetErr
            End If
        End If

        ' Reached only when the layers could not be resolved; the message goes to the shared error
        ' handler, and execution then continues into L0.
        Call GeoRasNetConfig.ApErrorHandler(20001, "Length/Stations", sMsg)

' L0 is reached both by a runtime error and by falling through from the failed-layer path. It
' reports through the shared error object when one is set, skipping the cancel code, and otherwise
' shows Err directly.
L0:
        CalcLengthStationsWp = lRetErr

        'if the err object is not null then there is a need to report the error
        If Not GeoRasNetConfig.g_oAppErr Is Nothing Then
            If GeoRasNetConfig.g_oAppErr.Message <> CStr(20000) Then
                Dim pErrstr As String = Err.Description
                MsgBox(pErrstr, , sTitle)
            End If
        Else
            MsgBox(Err.Number & ", " & Err.Description, , sTitle)
        End If


    End Function


    ''' <summary>
    ''' Worker that validates the stream layer, opens an edit session, and writes length and station
    ''' values. On success it saves the edits and returns Err.Number, which is 0. Handled problems
    ''' go to L0 with an explanatory sMsg; runtime errors jump straight to L1, which discards the
    ''' edits.
    ''' </summary>
    Public Function CalcLengthStationsWk(ByVal pApProgMgr As ESRI.APWR.ApFramework.ApProgworkMgr, ByVal cApLayers As ESRI.APWR.ApFramework.ApLayers, ByVal sTitle As String) As Integer
        Dim pMouseCursor As ESRI.ArcGIS.Framework.IMouseCursor
        Dim sMsg As String
        Dim retStr As String

        Dim k, i As Integer
        Dim pFeatureLayer As ESRI.ArcGIS.Carto.IFeatureLayer
        Dim pFeatureClass As ESRI.ArcGIS.Geodatabase.IFeatureClass
        Dim pApField As ESRI.APWR.ApFramework.ApField
        Dim pApLayer As ESRI.APWR.ApFramework.ApLayer

        On Error GoTo L1
        Init(ApConfigWork.pApProgMgr.pApp)

        ' The cursor object exists only when debugging is off, and it is used below only under the
        ' same condition.
        If GeoRasNetConfig.g_iRunDebug = DebugFlag.DebugOff Then
            pMouseCursor = New ESRI.ArcGIS.Framework.MouseCursor
        End If

        ' 20003 marks every input-data problem in this method, and each such case leaves through
        ' L0 with its own message.
        If cApLayers Is Nothing Then
            i = 20003
            sMsg = "Problem with the input layers,Operation cancelled!"
            GoTo L0
        End If

        If cApLayers.Count = 0 Then
            i = 20003
            sMsg = "Problem with input layers,Operation cancelled!"
            GoTo L0
        End If

        Dim j As Integer

        Dim pDataset As ESRI.ArcGIS.Geodatabase.IDataset
        Dim pWorkspace As ESRI.ArcGIS.Geodatabase.IWorkspace
        Dim pPoint As ESRI.ArcGIS.Geometry.IPoint
        Dim pGeom As ESRI.ArcGIS.Geometry.IGeometry
        Dim pSFilter As ESRI.ArcGIS.Geodatabase.ISpatialFilter
        Dim pFeature As ESRI.ArcGIS.Geodatabase.IFeature
        Dim pFieldIndex As Integer

        ' At debug levels above off, lists every resolved layer with its tag and details in one
        ' message box before any work starts.
        If pApProgMgr.pUtils.ProgDebugLevel > enumProgDebugLevel.DebugOff Then

            For Each pApLayer In cApLayers.Values
                j += 1
                sMsg = sMsg + "Layer" & j & "=" & pApLayer.TagName & ChrW(13) + ChrW(10)
                sMsg = sMsg & pApLayer.ToString("  ") & ChrW(13) + ChrW(10)

            Next
            MsgBox(sMsg, , sTitle)

        End If

        'stream centerline
        pApLayer = cApLayers.GetApLayerByTagName("Stream2d")
        ' The layer tagged Stream2d must exist in the collection; a missing tag surfaces as a
        ' runtime error at L1 rather than a handled message.
        pFeatureLayer = pApLayer.pLayer

        If Not pFeatureLayer.Valid Then
            i = 20003
            sMsg = "The 2D Stream feature layer is invalid."
            GoTo L0
        End If

        pFeatureClass = pFeatureLayer.FeatureClass
        If pFeatureClass.FeatureCount(Nothing) = 0 Then
            i = 20003
            sMsg = "No features found in stream featureclass."
            GoTo L0
        End If

        'check hydroid
        pApField = pApLayer.Fields.GetApFieldByTagName("HydroID")
        pFieldIndex = pFeatureClass.FindField(pApField.Name)

        ' CheckHydroID returns 0 when all values are valid, -99 when the HydroIDs are invalid, and
        ' otherwise a value reported as the OID of a feature with a null HydroID.
        j = CheckHydroID(pFeatureClass, pFieldIndex)
        If j <> 0 Then
            If j = -99 Then
                i = 20003
                sMsg = "HydroID for river features are invalid."
            Else
                i = 20003
                sMsg = "HydroID for river feature OID " & CStr(j) + " is null."
            End If
            GoTo L0
        End If

        Dim pRiverIDIndex As Integer
        Dim pReachIDIndex As Integer
        Dim pToStaIndex As Integer
        Dim pArcLengthIndex As Integer
        Dim pFromStaIndex As Integer

        'Get river and reach  index from the Stream2D layer
        pRiverIDIndex = pFeatureClass.FindField(pApLayer.Fields.GetApFieldByTagName("RiverCode").Name)
        ' Field positions are resolved once from the declared tags; the reach index is used only
        ' in the null check of the first pass.
        pReachIDIndex = pFeatureClass.FindField(pApLayer.Fields.GetApFieldByTagName("ReachCode").Name)
        pArcLengthIndex = pFeatureClass.FindField(pApLayer.Fields.GetApFieldByTagName("ArcLength").Name)
        pToStaIndex = pFeatureClass.FindField(pApLayer.Fields.GetApFieldByTagName("ToSta").Name)
        pFromStaIndex = pFeatureClass.FindField(pApLayer.Fields.GetApFieldByTagName("FromSta").Name)

        Dim pStatusBar As ESRI.ArcGIS.esriSystem.IStatusBar
        Dim pStepProgressor As ESRI.ArcGIS.esriSystem.IStepProgressor
        pStatusBar = m_pApp.StatusBar
        pStepProgressor = pStatusBar.ProgressBar
        pStepProgressor.Show()

        Dim pTable As ITable
        Dim iCount As Integer
        pTable = pFeatureClass
        ' The progressor first spans every row for the outlet pass and is reset later for the
        ' upstream walk.
        iCount = pTable.RowCount(Nothing)
        If iCount > 0 Then
            pStepProgressor.MaxRange = iCount
            pStepProgressor.MinRange = 0
            pStepProgressor.Message = "Calculating river length and station..."
            pStepProgressor.StepValue = 1
            pStepProgressor.Position = 0

        End If

        If GeoRasNetConfig.g_iRunDebug = DebugFlag.DebugOff Then
            pMouseCursor.SetCursor(2)
        End If

        m_pApp.StatusBar.Message(0) = "Calculating river length and station..."
        '****************************************
        'Definition:  A stream is defined as a sequence of
        'reaches that flow into each other within the same
        'RiverID.
        '****************************************
        Dim pFeatureCursor As IFeatureCursor
        Dim pUpFeatureCursor As IFeatureCursor
        Dim pUpFeature As IFeature
        Dim iStreamFeatNum As Integer

        ' A non-recycling cursor returns a separate feature object on each call, which is required
        ' because features are kept in colOutlet after the cursor has moved on.
        pFeatureCursor = pFeatureClass.Search(Nothing, False)

        pDataset = pFeatureClass
        pWorkspace = pDataset.Workspace
        ' All Store calls below happen inside this session on the feature class's workspace; it is
        ' saved at the end of the success path and discarded in L1.
        m_pEditor.StartEditing(pWorkspace)
        Dim pMxApp As ESRI.ArcGIS.ArcMapUI.IMxApplication
        pMxApp = m_pApp

        Dim pTrackCancel As ESRI.ArcGIS.esriSystem.ITrackCancel
        ' The cancel tracker reports Continue as False once the user presses Esc; both loops poll
        ' it and leave with code 20000.
        pTrackCancel = New ESRI.ArcGIS.Display.CancelTracker

        'Create a collection to store all the outlets.
        Dim colOutlet As Collection
        colOutlet = New Collection
        Dim iCounter As Integer
        iCounter = 0

        ' First pass: tests every feature to decide whether its downstream end is an outlet of its
        ' river.
        pFeature = pFeatureCursor.NextFeature
        Do Until pFeature Is Nothing
            If pTrackCancel.Continue = False Then
                i = 20000
                sMsg = "Operation cancelled by the user!"
                GoTo L0
            End If
            iCounter = iCounter + 1
            pStepProgressor.Step()
            pStepProgressor.Message = "Processing stream " & iCounter & " ... Hit Esc to Cancel"
            ' A null river code or reach code stops the whole run, although the message names only
            ' the RiverID field.
            If IsDataNull(pFeature, pRiverIDIndex) Or IsDataNull(pFeature, pReachIDIndex) Then

                sMsg = "RiverID field in river feature OID " & CStr(pFeature.OID) & " not populated!"
                i = 20003
                GoTo L0

            End If
            '**********************************************************************************************************************
            'Find if there's any feature snapping to the "From Point"
            '**********************************************************************************************************************
            Dim pCurve As ICurve
            ' The curve's ToPoint is treated as the downstream end, so lines must be digitized in
            ' the direction of flow.
            pCurve = pFeature.Shape
            pPoint = New ESRI.ArcGIS.Geometry.Point
            pCurve.QueryToPoint(pPoint)

            '**********************************************************************************************************************
            'Create a spatial filter to represent the search criteria for downstream feature.
            '**********************************************************************************************************************
            Dim pTopoOp As ESRI.ArcGIS.Geometry.ITopologicalOperator

            pTopoOp = pPoint
            ' A 0.1 map-unit buffer around the endpoint serves as the snapping tolerance;
            ' endpoints closer than that count as connected.
            pGeom = pTopoOp.Buffer(0.1)
            pSFilter = New ESRI.ArcGIS.Geodatabase.SpatialFilter

            With pSFilter
                .Geometry = pGeom
                .GeometryField = "SHAPE"
                .SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects
            End With
            ' The count includes the feature itself, because its own endpoint lies inside the
            ' buffer.
            iStreamFeatNum = pFeatureClass.FeatureCount(pSFilter)
            If Not pUpFeatureCursor Is Nothing Then
                MiscUtil.ReleaseComObject(pUpFeatureCursor)
            End If
            pUpFeatureCursor = pFeatureClass.Search(pSFilter, False)
            '**********************************************************************************************************************
            'If there's only one feature snaping on the outlet, then store the stream line feature in the collection.
            '**********************************************************************************************************************
            If iStreamFeatNum = 1 Then
                colOutlet.Add(pFeature)
            Else
                'This sould not happen since by definition, it can't have two reaches flow into the same RiverId and ReachID.
                '*******************************************************************************************************************
                'If there's more than one, then search for the feature that has the same RiverID as the original feature.
                'There's will be only one snapping point at the outlet with the same riverid.
                '*******************************************************************************************************************
                Dim iSnapCount As Integer
                ' Starts at 1 to account for the feature itself, then counts each touching feature
                ' of a different river.
                iSnapCount = 1
                pUpFeature = pUpFeatureCursor.NextFeature
                Do Until pUpFeature Is Nothing
                    If pUpFeature.OID <> pFeature.OID Then
                        If pUpFeature.Value(pRiverIDIndex) = pFeature.Value(pRiverIDIndex) Then
                            '**************************************************************************************************************************************
                            'Once the feature that has the same RiverID as the original feature is found, exit the search.
                            '**************************************************************************************************************************************
                            Exit Do
                        Else
                            'Count how many feature has been selected. Need for the same count in the inner do...loop below.
                            iSnapCount = iSnapCount + 1
                        End If
                    End If
                    pUpFeature = pUpFeatureCursor.NextFeature
                Loop
                '*******************************************************************************************************************
                'If no other feature with the same RiverID as the original feature is found, then store the stream line
                'feature in the collection
                '*******************************************************************************************************************
                If iSnapCount = iStreamFeatNum Then
                    colOutlet.Add(pFeature)
                End If
            End If

            pFeature = pFeatureCursor.NextFeature
        Loop

        'Loop through each feature in the collection to calculate the Lengths and Stations
        If colOutlet.Count > 0 Then
            ' Resets the progressor to the number of outlets for the upstream walk.
            pStepProgressor.MaxRange = colOutlet.Count
            pStepProgressor.MinRange = 0
            pStepProgressor.Message = "Calculating river length and station..."
            pStepProgressor.StepValue = 1
            pStepProgressor.Position = 0
        End If
        iCounter = 0

        ' i is reused here as the loop index and is also overwritten with error codes before each
        ' jump to L0.
        For i = 1 To colOutlet.Count
            pFeature = colOutlet.Item(i)
            Dim pCurve As ICurve

            pCurve = pFeature.Shape
            '****************************************************************
            'Calculate the length of the first feature in the collection.
            'Calculate the stations for the feature.
            '****************************************************************
            Dim dLength As Double
            Dim dStationFrom As Double 'this is upstream start point
            Dim dStationTo As Double 'this is downstream start point

            ' An outlet starts at station 0 and ends at its own length. Example: a length of 120
            ' gives FromSta 0 and ToSta 120.
            dLength = pCurve.Length
            dStationTo = dLength
            dStationFrom = 0
            pFeature.Value(pArcLengthIndex) = dLength
            pFeature.Value(pToStaIndex) = dStationTo
            pFeature.Value(pFromStaIndex) = dStationFrom
            pFeature.Store()
            Dim bDone As Boolean
            bDone = False
            '******************************************************************************************************************************************
            'While-wend loop will traverse all the features in a stream, form downstream to upstream.  Stations for each feature will be calculated.
            '******************************************************************************************************************************************
            Do While bDone = False
                If pTrackCancel.Continue = False Then
                    i = 20000
                    sMsg = "Operation cancelled by the user!"
                    GoTo L0
                End If
                iCounter = iCounter + 1
                pStepProgressor.Step()
                pStepProgressor.Message = "Processing stream outlet " & iCounter & " ... Hit Esc to Cancel"


                pCurve = pFeature.Shape
                pPoint = New ESRI.ArcGIS.Geometry.Point
                ' The FromPoint is the upstream end under the same digitizing-direction rule used
                ' in the first pass.
                pCurve.QueryFromPoint(pPoint)

                '**********************************************************************************************************************
                'Create a spatial filter to represent the search criteria for the upstream feature.
                '*******************************************************************************************************
                Dim pTopoOp As ESRI.ArcGIS.Geometry.ITopologicalOperator

                pTopoOp = pPoint
                pGeom = pTopoOp.Buffer(0.1)
                pSFilter = New ESRI.ArcGIS.Geodatabase.SpatialFilter
                With pSFilter
                    .Geometry = pGeom
                    .GeometryField = "SHAPE"
                    .SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects
                End With

                If Not pUpFeatureCursor Is Nothing Then
                    MiscUtil.ReleaseComObject(pUpFeatureCursor)
                End If
                pUpFeatureCursor = pFeatureClass.Search(pSFilter, False)

                'Check if there's an upstream feature
                iStreamFeatNum = 0
                Dim pUpRiverCode As String
                Dim pRiverCode As String
                Dim pUpperFeature As IFeature
                pRiverCode = pFeature.Value(pRiverIDIndex)
                pUpFeature = pUpFeatureCursor.NextFeature

                'Check if there's an upstream feature
                Do Until pUpFeature Is Nothing
                    ' Only other features with the same river code continue the stream;
                    ' tributaries of other rivers at the junction are ignored.
                    pUpRiverCode = pUpFeature.Value(pRiverIDIndex)
                    If pUpFeature.OID <> pFeature.OID Then
                        If pUpRiverCode = pRiverCode Then
                            iStreamFeatNum = iStreamFeatNum + 1
                            ' Two same-river features at one upstream end make the walk ambiguous,
                            ' so the run stops with 20003 and discards every edit.
                            If iStreamFeatNum > 1 Then
                                'Show a message if there's two or more stream features flow into the same Reach.
                                sMsg = "More than one upstream feature with the same RiverID!"
                                i = 20003
                                GoTo L0
                            Else
                                pUpperFeature = pUpFeature
                                pCurve = pUpFeature.Shape
                                dLength = pCurve.Length
                                ' Stations accumulate from the segment below. Example: a previous
                                ' ToSta of 120 and an upstream length of 80 give FromSta 120 and
                                ' ToSta 200.
                                dStationFrom = dStationTo
                                dStationTo = dStationTo + dLength
                            End If
                        End If
                    End If
                    pUpFeature = pUpFeatureCursor.NextFeature
                Loop

                'This also means the end of the river system if there's no upstream feature.
                If iStreamFeatNum = 1 Then
                    ' Moves up to the single matching segment and stores its values; that segment
                    ' becomes the current one for the next search.
                    pFeature = pUpperFeature

                    pFeature.Value(pArcLengthIndex) = dLength
                    pFeature.Value(pToStaIndex) = dStationTo
                    pFeature.Value(pFromStaIndex) = dStationFrom
                    pFeature.Store()
                Else
                    'End of the river system.  Exit the while-wend loop.
                    bDone = True
                End If
            Loop
        Next
        ' Success path: the cursors are released so no workspace references remain before the edit
        ' session is saved.
        If Not pFeatureCursor Is Nothing Then
            MiscUtil.ReleaseComObject(pFeatureCursor)
            pFeatureCursor = Nothing
        End If
        If Not pUpFeatureCursor Is Nothing Then
            MiscUtil.ReleaseComObject(pUpFeatureCursor)
            pUpFeatureCursor = Nothing
        End If
        pStepProgressor.Hide()
        ' Saves every value stored during the run in one step.
        m_pEditor.StopEditing(True)
        Return Err.Number
' Handled failures pass their sMsg to the shared error handler and then fall into L1 for cleanup.
L0:

        Call GeoRasNetConfig.ApErrorHandler(20001, "CalcLengthStationsWk", sMsg)

L1:
        ' Cleanup shared by handled and runtime failures. It releases both cursors, hides the
        ' progressor, and discards the edit session, so a failed or cancelled run leaves no
        ' partial stations.
        If Not pFeatureCursor Is Nothing Then
            MiscUtil.ReleaseComObject(pFeatureCursor)
            pFeatureCursor = Nothing
        End If
        If Not pUpFeatureCursor Is Nothing Then
            MiscUtil.ReleaseComObject(pUpFeatureCursor)
            pUpFeatureCursor = Nothing
        End If
        Dim lErrTemp As Integer
        ' Captures the error number that the method returns as its result.
        lErrTemp = Err.Number
        If Not pStepProgressor Is Nothing Then pStepProgressor.Hide()

        If m_pEditor.EditState = esriEditState.esriStateEditing Then
            m_pEditor.StopEditing(False)
        End If

        'if the err object is not null then there is a need to report the error
        If Not GeoRasNetConfig.g_oAppErr Is Nothing Then
            If GeoRasNetConfig.g_oAppErr.Message <> CStr(20000) Then
                Dim pErrstr As String = Err.Description
                retStr = pErrstr
                m_err = retStr
            End If
        Else
            retStr = Err.Number & ", " & Err.Description
            m_err = retStr
        End If

        Return lErrTemp
    End Function

End Class
