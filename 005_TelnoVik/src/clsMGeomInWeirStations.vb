' Implements an ArcMap command that works out a station value for each inline structure line from
' the stream centerline it crosses, and writes that value to the structure's ProfileM field.
' OnClick checks the document and the configuration, closes any open edit session, and then calls
' CalcIWStationsWp. That method describes the layers and fields it needs, lets the framework
' resolve them into an ApLayers set, and passes the set to CalcIWStationsWk. CalcIWStationsWk
' validates both layers and their HydroIDs, opens an edit session on the structures' workspace,
' matches each structure to exactly one river feature, interpolates between that river's FromSta
' and ToSta, and stores the result. The session is committed only when every structure succeeds,
' and error text goes back to CalcIWStationsWp through m_err.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports System.Collections.Generic
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.CartoUI
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.APWR.ApFramework
Imports ESRI.APWR.GISXDE
Imports ESRI.APWR.ApUniqueIDMgr
Imports ESRI.APWR.ApUniqueIDMgrExt

''' <summary>
''' COM-visible ArcMap command; the three GUID constants below identify the class, its interface and
''' its events to COM, so changing them breaks existing registrations and toolbar placements.
''' </summary>
<ComClass(clsMGeomInWeirStations.ClassId, clsMGeomInWeirStations.InterfaceId, clsMGeomInWeirStations.EventsId)>
Public Class clsMGeomInWeirStations
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand

#Region "COM GUIDs"
    Public Const ClassId As String = "300086E1-AD08-4669-B23B-EC8AC461AD16"
    Public Const InterfaceId As String = "A8585764-73BA-4B66-AD92-697A06DE568F"
    Public Const EventsId As String = "D002E9D6-3EA4-43AB-9417-9C0268F7EBAD"
#End Region

    '****************************************************************************************
    'Variables
    '****************************************************************************************
    Private m_pApp As IApplication        'Reference to application
    ''' <summary>
    ''' Refreshed from m_pApp in OnClick and Init, so it always follows the application's current
    ''' document.
    ''' </summary>
    Private m_pMXDoc As IMxDocument       'Reference to document object
    Private m_pMap As IMap                'Element in the arcmap doc
    Private GeoRasNetConfig As GeoRasNetConfig
    ''' <summary>
    ''' Shared by OnClick, which closes any session the user already has open, and by
    ''' CalcIWStationsWk, which opens and closes its own session on the inline structure workspace.
    ''' </summary>
    Private m_pEditor As ESRI.ArcGIS.Editor.IEditor 'Reference to editor object
    ''' <summary>
    ''' Filled in OnClick from the configured InlineStructuresStationing parameter, falling back to
    ''' the command caption, and later passed to Params2ArrayList as the help topic.
    ''' </summary>
    Private m_sHelpTopic As String        'Help ID

    '   error strings
    Private m_err As String
    Private m_lErr As Integer

    Private m_ApConfig As ApConfig

#Region "COM Registration Function(s)"
    ''' <summary>
    ''' Called during COM registration so ArcMap lists the command in its MxCommands category; Unreg
    ''' removes that entry again.
    ''' </summary>
    <ComRegisterFunction()>
    Public Shared Sub Reg(ByVal regKey As String)
        'Register the class in the ArcMap commands category
        MxCommands.Register(regKey)
    End Sub

    <ComUnregisterFunction()>
    Public Shared Sub Unreg(ByVal regKey As String)
        MxCommands.Unregister(regKey)
    End Sub

#End Region

    ''' <summary>
    ''' Sets the BaseCommand display fields; the help file name comes from the shared configuration,
    ''' so that configuration must be readable when the object is constructed.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        Try
            m_caption = "Stationing"
            m_category = "GeoRasNet"
            m_message = "Stationing"
            m_toolTip = "Stationing"
            m_name = "Stationing"
            m_helpID = 35
            'use the configured help file at initialization
            m_helpFile = TelnoVik.GeoRasNetConfig.g_sHelpFileName
        Catch ex As System.Exception
            MsgBox("ApCommand construction failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning")
        Finally

        End Try

    End Sub

    ''' <summary>
    ''' Stores the application only when the hook is ArcMap (IMxApplication); OnClick relies on
    ''' m_pApp being set here before it reads the document.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)

        Try
            If TypeOf hook Is IMxApplication Then
                m_pApp = CType(hook, IApplication)
                m_pMXDoc = CType(m_pApp.Document, IMxDocument)
                ' set base configuration parameters

                Call GeoRasNetConfig.initConfig("TelnoVik.xml", False, "Ap", 0, "")


            End If
        Catch ex As System.Exception
            Call ApConfigBasic.ShowMsg("ApCommand creation failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning", False, -1)
        Finally

        End Try
    End Sub

    ''' <summary>
    ''' Runs the checks in order: document saved, configuration loaded, framework manager present,
    ''' help topic, open edits closed. Each failed check leaves without an error message from this
    ''' method.
    ''' </summary>
    Public Overrides Sub OnClick()

        Try

            ' The configuration is reloaded on every click, so edits to TelnoVik.xml take effect
            ' without restarting ArcMap.
            Call GeoRasNetConfig.initConfig("TelnoVik.xml", False, "Ap", 0, "")

            m_pMXDoc = CType(m_pApp.Document, IMxDocument)
            m_pMap = m_pMXDoc.FocusMap

            ' step1: checking to see if the doc has been saved
            If ApConfigWork.apProgMgr.pUtils.IsDocumentSaved(m_pApp, "Please save the ArcMap document before continuing.", m_toolTip, False) = False Then
                Exit Sub
            End If

            ' step2: checking to see if the xml file is loaded
            If TelnoVik.GeoRasNetConfig.g_bXmlLoaded = False Then
                Call GeoRasNetConfig.initConfig("TelnoVik.xml", False, "Ap", 0, "")
            End If

            ' step3: Check to see if the xml file contains the necessary parameters depending on the tool being executed
            If ApConfigWork.pApProgMgr Is Nothing Then
                Exit Sub
            End If

            ' Reads the help topic from the configuration node for this function; an empty result
            ' is replaced by the caption on the next line.
            m_sHelpTopic = ApConfigWork.pApProgMgr.GetFunctionParam(ApConfig.ConfigNodeName(""), "InlineStructuresStationing", ApConfigWork.pApProgMgr.GetResString(102), "", "")
            m_sHelpTopic = IIf(m_sHelpTopic = "", m_caption, m_sHelpTopic)          'Default to command caption

            'Get reference to editor and check edit status 
            m_pEditor = ApConfigWork.Editor

            ' step5: Check if any edits have been made and not saved
            If m_pEditor.EditState = ESRI.ArcGIS.Editor.esriEditState.esriStateEditing Then
                ' Any existing session is ended, saved or not as the user chooses, because
                ' CalcIWStationsWk starts its own edit session on the structures' workspace.
                If MsgBox("Do you want to save edits?", vbYesNo, "Inline Structures Stations") = vbYes Then
                    'Save and stop edit session
                    m_pEditor.StopEditing(True)
                Else
                    'Stop edit session without saving
                    m_pEditor.StopEditing(False)
                End If
            End If

            ' step7: calculate Inline Structures Stations
            Dim lRetval As Integer
            ' Zero selects interactive mode, so CalcIWStationsWp shows its result messages and
            ' does not call Init itself.
            lRetval = CalcIWStationsWp(0, m_pApp)

            Exit Sub        'Return to main procedure

        Catch ex As System.Exception
            Call ApConfigBasic.ShowMsg("ApCommand activation failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning", False, -1)

        Finally

        End Try

    End Sub

    ''' <summary>
    ''' The command is always clickable; all the checks happen inside OnClick.
    ''' </summary>
    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Rebuilds the application, document, map and editor references from a hook and loads the
    ''' configuration if needed. This lets CalcIWStationsWp and CalcIWStationsWk run even when
    ''' OnCreate and OnClick have not prepared these fields.
    ''' </summary>
    Private Sub Init(ByVal hook As Object)
        On Error GoTo L0

        m_pApp = CType(hook, IApplication)
        m_pMXDoc = CType(m_pApp.Document, IMxDocument)
        m_pMap = m_pMXDoc.FocusMap
        m_pEditor = ApConfigWork.Editor

        If TelnoVik.GeoRasNetConfig.g_bXmlLoaded = False Then
            Call GeoRasNetConfig.initConfig("TelnoVik.xml", False, "Ap", 0, "")
        End If

        Exit Sub
L0:
        MsgBox(Err().Number & ", " & Err().Description)
    End Sub

    ''' <summary>
    ''' Returns Err.Number, so it returns 0 when no runtime error occurs, even if CalcIWStationsWk
    ''' reported a validation problem. Passing isilent = 1 runs Init first and suppresses the
    ''' success and failure dialogs.
    ''' </summary>
    Public Function CalcIWStationsWp(ByVal isilent As Integer, ByVal pApp As IApplication) As Integer
        'This function acts as the subroutine called from the menu
        'Most of the work is really done in the CalcIWStationsWk function

        On Error GoTo L0

        If isilent = 1 Then
            Init(pApp)
        End If

        If ApConfigWork.pApProgMgr Is Nothing Then
            MsgBox("ApFramework is not loaded, load the framework and try again!")
            Exit Function
        End If

        Dim cApLayers As ApLayers
        Dim sMsg As String
        Dim sErr As String

        Dim pDock As dCollection
        Dim lRetval As Integer

        Dim sThemeNames As String
        Dim sSelectable As String
        Dim sThemeFields As String
        Dim sRequiredFields As String
        Dim sLblDefault As String
        Dim sLblRequired As String
        Dim sLblText As String

        Dim sLrsTheme As String
        Dim sLrsFields As String
        Dim sLrsNames As String

        Dim sTitle As String

        ' Theme tags "InlineStructures" and "Stream2d" must match the tag names CalcIWStationsWk
        ' later passes to GetApLayerByTagName.
        sThemeNames = "InlineStructures,Stream2d"
        ' Each of these comma-separated lists holds two entries, matching the two themes in
        ' sThemeNames.
        sSelectable = "1,1"
        sThemeFields = "0,0"

        'initialize more variables and collections
        sLblDefault = "0,0"
        sLblRequired = "3,3"
        sLblText = ""
        sRequiredFields = ""

        'lookup table containing themes for the future  
        sLrsTheme = "InlineStructures,River"
        ' These three lists also carry two entries each, here naming the river theme by its River
        ' and StreamCenterline forms.
        sLrsFields = "Inline Structures,Stream Centerline"
        sLrsNames = "InlineStructures,StreamCenterline"

        ' Packs the layer descriptions into the list form the framework's layer wrapper consumes.
        Dim cAllApLayers As ArrayList = MiscUtil.Layers2ArrayList(sThemeNames, sSelectable, sThemeFields, sLblDefault, _
                                              sLblRequired, sLblText, sRequiredFields, _
                                              sLrsTheme, sLrsFields, sLrsNames)

        sTitle = "Station for Inline Structures"

        'Create the list of params to be displayed (requiredparams)
        Dim cRequiredParams As ArrayList = MiscUtil.Params2ArrayList _
            (sTitle, TelnoVik.GeoRasNetConfig.g_sHelpFileName, m_sHelpTopic, "0", ApConfigWork.pApProgMgr.GetElementName(ApConfigWork.pApProgMgr.pMxDoc.FocusMap), ApConfig.ConfigNodeName(""))

        'Add more parameters to the collection required 

        Dim oRequiredParams As New Collection
        ' Each string starts with a layer tag and a field tag. The field tags used here (HydroID,
        ' FromSta, ToSta, ProfileM) are exactly the ones CalcIWStationsWk resolves with
        ' GetApFieldByTagName, so removing an entry here leaves that lookup with nothing to find.
        With oRequiredParams
            'Output theme defs
            'parameters for tablename and type are essentially ignored
            .Add("Stream2d, HydroID, 1, 1, 8, 0, 0, HydroID, HydroID, HydroID")
            .Add("Stream2d, HydroID, 1, 1, 8, 0, 0, HydroID, HydroID, HydroID")

            ' River station fields that the interpolation reads; both must be non-null on every
            ' river feature that an inline structure crosses.
            .Add("Stream2d, ToSta, 1, 2, 13, 4, 1, ToSta, ToSta, ToSta")
            .Add("Stream2d, FromSta, 1, 2, 13, 4, 1, FromSta, FromSta, FromSta")

            .Add("InlineStructures, HydroID, 1, 1, 8, 0, 0, HydroID, HydroID, HydroID")
            .Add("InlineStructures, HydroID, 1, 1, 8, 0, 0, HydroID, HydroID, HydroID")

            '********* the lrs requires the field for the coordinates calc 
            .Add("InlineStructures, ProfileM, 0, 2, 13, 4, 0, ProfileM, Station, ProfileM")

        End With

        ' Asks the framework to match the described themes and fields to map layers. The returned
        ' collection holds the resolved ApLayers under key "0" and an error object under key "1".
        pDock = MiscUtil.GetApLayersByWrapper(ApConfigWork.pApProgMgr, cAllApLayers, cRequiredParams, oRequiredParams, Nothing, Nothing)

        ' A missing result is reported and then handled by the L0 block, which turns it into the
        ' return value and a message.
        If pDock Is Nothing Then
            sMsg = "Problem with input themes.  Operation cancelled!"
            GeoRasNetConfig.ApErrorHandler(20001, "Stationing", sMsg)
            GoTo L0
        End If

        cApLayers = pDock.GetValue(CStr(0))
        If cApLayers Is Nothing Then
            sMsg = "Problem with input themes.  Operation cancelled!"
            ' Keeps the framework's error object in the shared g_oAppErr so that this method and
            ' CalcIWStationsWk can tell a user cancellation from a real error.
            TelnoVik.GeoRasNetConfig.g_oAppErr = pDock.GetValue(CStr(1))
            If Not TelnoVik.GeoRasNetConfig.g_oAppErr Is Nothing Then
                ' An error whose message is "20000" is treated as a cancellation and produces no
                ' dialog; any other error is shown together with sMsg.
                If TelnoVik.GeoRasNetConfig.g_oAppErr.Message <> CStr(20000) Then
                    sErr = TelnoVik.GeoRasNetConfig.g_oAppErr.ToString()
                    MsgBox(sErr & " " & sMsg, , sTitle)
                End If
            End If
        Else

            ' Does the actual station calculation. The value it returns is Err.Number from its own
            ' error handling.
            lRetval = CalcIWStationsWk(ApConfigWork.pApProgMgr, cApLayers, sTitle)

            'If Success tell user 
            If lRetval <> 20000 Then
                If isilent = 0 Then
                    If lRetval = 0 Then
                        MsgBox("Stations for Inline Structures determined successfully!", , sTitle)
                    Else
                        MsgBox(m_err, , sTitle)
                    End If
                End If
            End If
        End If
        ' Zero on this path unless a runtime error was cleared without raising.
        CalcIWStationsWp = Err.Number
        Exit Function

' Reached through GoTo or a runtime error; a stored non-cancellation error shows only its
' description, while the absence of a stored error shows both number and text.
L0:
        'On error, tell the user, making sure to avoid the user cancelled message
        CalcIWStationsWp = Err.Number

        If Not TelnoVik.GeoRasNetConfig.g_oAppErr Is Nothing Then
            If TelnoVik.GeoRasNetConfig.g_oAppErr.Message <> CStr(20000) Then
                sErr = Err.Description
                MsgBox(sErr, , sTitle)
            End If
        Else
            MsgBox(Err.Number & ", " & Err.Description, , sTitle)
        End If


    End Function

    ''' <summary>
    ''' Validates the inputs in a nested chain where each failure sets sMsg and lRet and falls
    ''' through to L0, then processes the structures inside one edit session. The success path exits
    ''' before L0. Runtime errors jump straight to L1, skipping the ApErrorHandler call, and L1
    ''' always releases cursors, discards uncommitted edits, hides the progress bar and fills m_err.
    ''' </summary>
    Public Function CalcIWStationsWk(ByVal pApProgMgr As ApProgworkMgr, ByVal cApLayers As ApLayers, ByVal sTitle As String) As Integer
        On Error GoTo L1

        Dim sMsg As String
        Dim lRet As Integer
        Dim hjCursor As IMouseCursor
        Dim pStepPro As IStepProgressor
        Dim pFeatCur As ESRI.ArcGIS.Geodatabase.IFeatureCursor
        Dim pRiverFeatCur As ESRI.ArcGIS.Geodatabase.IFeatureCursor

        ' Set the current theme
        Init(ApConfigWork.pApProgMgr.pApp)

        ' The wait cursor exists only with debugging off; the later SetCursor call is guarded by
        ' the same test, so hjCursor is never used while Nothing.
        If TelnoVik.GeoRasNetConfig.g_iRunDebug = DebugFlag.DebugOff Then
            hjCursor = New MouseCursorClass
        End If

        If cApLayers Is Nothing Then
            sMsg = "Problem with the input layers,Operation cancelled!"
            lRet = 20003

        ElseIf cApLayers.Count = 0 Then
            sMsg = "Problem with input layers,Operation cancelled!"
            lRet = 20003

        Else

            ' get the internal layers or themes
            Dim cApLayerRiver As ApLayer = cApLayers.GetApLayerByTagName("Stream2d")
            Dim cApLayerInlineStr As ApLayer = cApLayers.GetApLayerByTagName("InlineStructures")

            ' convert the layers to feature layers and feature classes
            Dim lyrRiver As ESRI.ArcGIS.Carto.IFeatureLayer = CType(cApLayerRiver.pLayer, ESRI.ArcGIS.Carto.IFeatureLayer)
            Dim lyrInlineStr As ESRI.ArcGIS.Carto.IFeatureLayer = CType(cApLayerInlineStr.pLayer, ESRI.ArcGIS.Carto.IFeatureLayer)

            If Not lyrRiver.Valid Then
                sMsg = "River layer is invalid."
                lRet = 20003

            Else

                Dim pFeatRiver As IFeatureClass = lyrRiver.FeatureClass
                ' A Nothing filter counts every feature in the class; an empty river class stops
                ' the run before any editing starts.
                If pFeatRiver.FeatureCount(Nothing) = 0 Then
                    sMsg = "No features found in river layer."
                    lRet = 20003
                Else

                    If Not lyrInlineStr.Valid Then
                        sMsg = "Inline Structure layer is invalid."
                        lRet = 20003

                    Else

                        Dim pFeatInlineStr As IFeatureClass = lyrInlineStr.FeatureClass
                        If pFeatInlineStr.FeatureCount(Nothing) = 0 Then
                            sMsg = "No features found in inline structure layer."
                            lRet = 20003
                        Else
                            'use HydroID only instead of FromStation tagname
                            'to check HydroID for both river and inline structures layer 
                            Dim cTmpApField As ApField = cApLayerRiver.Fields.GetApFieldByTagName("HydroID")          'HydroID is required for river/stream
                            ' Finds the column through the field name the framework resolved for
                            ' the HydroID tag, so the physical column name can differ from the
                            ' tag.
                            Dim lIndex As Integer = pFeatRiver.FindField(cTmpApField.Name)
                            Dim lRiverErrCode As Integer = MiscUtil.CheckHydroID(pFeatRiver, lIndex)

                            ' As these messages read, CheckHydroID returns 0 when all values are
                            ' fine, -99 when the HydroIDs are invalid, and otherwise the OID of a
                            ' feature whose HydroID is null.
                            If lRiverErrCode <> 0 Then
                                If lRiverErrCode = -99 Then
                                    sMsg = "HydroID for river features are invalid."
                                    lRet = 20003

                                Else
                                    sMsg = "HydroID for river feature OID " & lRiverErrCode & " is null."
                                    lRet = 20003
                                End If

                            Else

                                cTmpApField = cApLayerInlineStr.Fields.GetApFieldByTagName("HydroID")
                                lIndex = pFeatInlineStr.FindField(cTmpApField.Name)
                                Dim lILErrCode As Integer = MiscUtil.CheckHydroID(pFeatInlineStr, lIndex)

                                If lILErrCode <> 0 Then
                                    If lILErrCode = -99 Then
                                        sMsg = "HydroID for inline structure features are invalid."
                                        lRet = 20003

                                    Else
                                        sMsg = "HydroID for inline structure feature OID " & lILErrCode & " is null."
                                        lRet = 20003
                                    End If

                                Else

                                    ' get the river layer attributes
                                    Dim cTmpApFieldFrom As ApField = cApLayerRiver.Fields.GetApFieldByTagName("FromSta")
                                    Dim cTmpApFieldTo As ApField = cApLayerRiver.Fields.GetApFieldByTagName("ToSta")
                                    Dim cTmpApFieldPM As ApField = cApLayerInlineStr.Fields.GetApFieldByTagName("ProfileM")

                                    ' Column indexes are looked up once and reused for every
                                    ' feature in the loop below.
                                    Dim iFromStaFldIdx As Integer = pFeatRiver.FindField(cTmpApFieldFrom.Name)
                                    Dim iToStaFldIdx As Integer = pFeatRiver.FindField(cTmpApFieldTo.Name)
                                    Dim iPMStaFldIdx As Integer = pFeatInlineStr.FindField(cTmpApFieldPM.Name)

                                    ' display the process in the status bar and show a progress bar
                                    Dim pStatusBar As ESRI.ArcGIS.esriSystem.IStatusBar = m_pApp.StatusBar
                                    pStepPro = pStatusBar.ProgressBar
                                    pStepPro.Show()

                                    Dim pNewStrucLine As IFeature
                                    Dim pNewRiverFeat As IFeature
                                    Dim pPointColl As IGeometryCollection
                                    Dim pPoint As IPoint
                                    ' QueryPointAndDistance writes into an existing point object,
                                    ' so the output point has to be created before the call.
                                    Dim pPointTag As IPoint = New ESRI.ArcGIS.Geometry.Point
                                    Dim dCalib1 As Double
                                    Dim dDist As Double
                                    Dim bRet As Boolean
                                    ' Option Strict Off allows this implicit cast of the feature
                                    ' layer to its selection interface.
                                    Dim pFeatSelect As IFeatureSelection = lyrInlineStr
                                    Dim pSelectionSet As ISelectionSet
                                    pSelectionSet = pFeatSelect.SelectionSet
                                    Dim lFeatCount As Integer
                                    Dim pOldCurve As ICurve
                                    Dim pRiverFeatTopo As ITopologicalOperator

                                    'check is there are selected features and process the selected
                                    If pSelectionSet.Count > 0 Then

                                        pSelectionSet.Search(Nothing, False, pFeatCur)
                                        lFeatCount = pSelectionSet.Count

                                    Else
                                        pFeatCur = pFeatInlineStr.Search(Nothing, False)
                                        lFeatCount = pFeatInlineStr.FeatureCount(Nothing)

                                    End If

                                    ' The progress range matches the number of structures, so each
                                    ' loop pass advances the bar by exactly one step.
                                    If lFeatCount > 0 Then
                                        pStepPro.MaxRange = lFeatCount
                                        pStepPro.MinRange = 0
                                        pStepPro.Message = "Calculating station for Cross-Sections..."
                                        pStepPro.StepValue = 1
                                        pStepPro.Position = 0
                                    End If

                                    If TelnoVik.GeoRasNetConfig.g_iRunDebug = DebugFlag.DebugOff Then
                                        hjCursor.SetCursor(2)
                                    End If

                                    m_pApp.StatusBar.Message(0) = "Calculating station for Cross-Sections..."

                                    ' Start editing the data and assign new values
                                    '----------------------------------------------
                                    Dim pDataset As IDataset = pFeatInlineStr
                                    ' Edits are opened on the inline structure class's workspace
                                    ' only, and the river features are only read.
                                    Dim pWorkspace As IWorkspace = pDataset.Workspace
                                    ' The edit session is opened on the inline structure class's
                                    ' workspace. The Store calls on the structures happen inside
                                    ' this session and are committed or discarded with it.
                                    m_pEditor.StartEditing(pWorkspace)

                                    Dim mxApp As IMxApplication = m_pApp
                                    ' The cancel tracker is polled once per structure, so pressing
                                    ' Esc stops the run before the next structure.
                                    Dim cancelTracker As ESRI.ArcGIS.esriSystem.ITrackCancel = New ESRI.ArcGIS.Display.CancelTracker

                                    Dim iCounter As Integer = 0
                                    pNewStrucLine = pFeatCur.NextFeature

                                    ' get each inline structure feature and calculate the attributes for this feature
                                    While Not pNewStrucLine Is Nothing
                                        If Not cancelTracker.Continue() Then
                                            ' A cancel sets 20000, the value CalcIWStationsWp
                                            ' treats as a user cancellation, and goes to L0, where
                                            ' the edit session is ended without saving.
                                            lRet = 20000
                                            sMsg = "Operation cancelled by the user!"
                                            GoTo L0
                                        End If

                                        iCounter = iCounter + 1
                                        pStepPro.Step()
                                        pStepPro.Message = "Processing Cross-Section " & iCounter & " ... Hit Esc to Cancel"

                                        '       New Section           '****************************************************************

                                        Dim pSpatialFilter As ISpatialFilter
                                        pSpatialFilter = New ESRI.ArcGIS.Geodatabase.SpatialFilter
                                        With pSpatialFilter
                                            ' Finds river features whose geometry intersects the
                                            ' structure line; the field name "SHAPE" is fixed
                                            ' here, not taken from the class.
                                            .Geometry = pNewStrucLine.Shape
                                            .GeometryField = "SHAPE"
                                            .SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects
                                        End With
                                        ' lFeatCount is reused here as the per-structure river
                                        ' count; the progress range was already set, so
                                        ' overwriting it is harmless.
                                        lFeatCount = pFeatRiver.FeatureCount(pSpatialFilter)
                                        pRiverFeatCur = pFeatRiver.Search(pSpatialFilter, False)

                                        ' More than one crossed river makes the station ambiguous,
                                        ' so the whole run stops and no structure is saved.
                                        If lFeatCount > 1 Then
                                            sMsg = "The Inline Structures feature intersects more than one river feature!"
                                            lRet = 20003
                                            GoTo L0
                                        End If

                                        ' Only the first match is needed once the count is at most
                                        ' one, so the river cursor is released right away.
                                        pNewRiverFeat = pRiverFeatCur.NextFeature
                                        If Not pRiverFeatCur Is Nothing Then
                                            MiscUtil.ReleaseComObject(pRiverFeatCur)
                                            pRiverFeatCur = Nothing
                                        End If

                                        ' With a count of zero the cursor yields Nothing, and the
                                        ' run stops with the structure's OID in the message.
                                        If pNewRiverFeat Is Nothing Then
                                            sMsg = "The Inline Structures feature does not intersect any river feature!" & vbCrLf & "Inline Structures Line OID = " & pNewStrucLine.OID
                                            lRet = 20003
                                            GoTo L0
                                        End If

                                        pRiverFeatTopo = CType(pNewRiverFeat.Shape, ITopologicalOperator)
                                        ' A zero-dimension intersection returns the crossing
                                        ' points; exactly one point is required, so a structure
                                        ' that touches the river twice or not at all stops the
                                        ' run.
                                        pPointColl = pRiverFeatTopo.Intersect(pNewStrucLine.Shape, esriGeometryDimension.esriGeometry0Dimension)

                                        If pPointColl.GeometryCount = 0 Then
                                            sMsg = "Error! No intersection between polylines:" & vbCrLf & "River OID = " & pNewRiverFeat.OID & vbCrLf & "Inline Structures Line OID = " & pNewStrucLine.OID
                                            lRet = 20003
                                            GoTo L0
                                        ElseIf pPointColl.GeometryCount > 1 Then
                                            sMsg = "Error! More than 1 intersection point between polylines:" & vbCrLf & "River OID = " & pNewRiverFeat.OID & vbCrLf & "Inline Structures Line OID = " & pNewStrucLine.OID
                                            lRet = 20003
                                            GoTo L0
                                        Else
                                            pPoint = pPointColl.Geometry(0)
                                        End If

                                        pOldCurve = pNewRiverFeat.Shape
                                        ' Projects the crossing point onto the river line without
                                        ' extending it. dCalib1 receives the distance from the
                                        ' line's start point, because the ratio flag is False, and
                                        ' dDist receives the offset from the line.
                                        pOldCurve.QueryPointAndDistance _
                                         (esriSegmentExtension.esriNoExtension, _
                                          pPoint, _
                                          False, _
                                          pPointTag, _
                                          dCalib1, _
                                          dDist, _
                                          bRet)

                                        ' if the station attributes are populated, then calculate the attribute
                                        If MiscUtil.IsDataNull(pNewRiverFeat, iToStaFldIdx) Then
                                            lRet = 20000
                                            sMsg = vbCrLf & "ToStation attribute is not populated " & vbCrLf & _
                                                    "for River feature OID = " & pNewRiverFeat.OID
                                            GoTo L0
                                        ElseIf MiscUtil.IsDataNull(pNewRiverFeat, iFromStaFldIdx) Then
                                            lRet = 20000
                                            sMsg = vbCrLf & "FromStation attribute is not populated " & vbCrLf & _
                                                     "for River feature OID = " & pNewRiverFeat.OID
                                            GoTo L0
                                        Else
                                            ' Phase = FromSta + (ToSta - FromSta) * (1 - DistanceAlongCurve / Length)
                                            Dim dPhase As Double

                                            ' The phase is 1 at the river line's start point and 0
                                            ' at its end. Example: FromSta = 100, ToSta = 500,
                                            ' length = 400, distance = 100 gives phase 0.75 and a
                                            ' station of 100 + 400 × 0.75 = 400.
                                            dPhase = 1.0 - (dCalib1 / pOldCurve.Length)

                                            ' With this formula the line's start point takes the
                                            ' ToSta value and its end point takes FromSta, so the
                                            ' station counts toward FromSta as the line is walked
                                            ' forward.
                                            pNewStrucLine.Value(iPMStaFldIdx) = pNewRiverFeat.Value(iFromStaFldIdx) + _
                                                    ((pNewRiverFeat.Value(iToStaFldIdx) - pNewRiverFeat.Value(iFromStaFldIdx)) * dPhase)

                                        End If

                                        ' Writes the new ProfileM value inside the open edit
                                        ' session; it becomes permanent only when
                                        ' StopEditing(True) runs after the loop.
                                        pNewStrucLine.Store()

                                        pNewStrucLine = pFeatCur.NextFeature

                                    End While

                                    ' release feature cursors
                                    If Not pFeatCur Is Nothing Then
                                        MiscUtil.ReleaseComObject(pFeatCur)
                                        pFeatCur = Nothing
                                    End If
                                    If Not pRiverFeatCur Is Nothing Then
                                        MiscUtil.ReleaseComObject(pRiverFeatCur)
                                        pRiverFeatCur = Nothing
                                    End If

                                    ' Commits every stored structure at once; it is reached only
                                    ' after the loop has finished without any jump to L0 or L1.
                                    m_pEditor.StopEditing(True)

                                    ' Returns 0 on success because no runtime error has been
                                    ' raised on this path.
                                    CalcIWStationsWk = Err.Number

                                    pStepPro.Hide()

                                    Exit Function

                                End If
                            End If
                        End If
                    End If
                End If
            End If
        End If
' Reached by the validation fall-through and by every GoTo L0 in the loop; the message is passed
' to the shared error handler before cleanup.
L0:
        GeoRasNetConfig.ApErrorHandler(20001, "CalcIWStationWk", sMsg)

' Shared cleanup for both kinds of failure: it releases any open cursors so their COM references
' do not stay alive after the failed run.
L1:
        'clean up only
        If Not pFeatCur Is Nothing Then
            MiscUtil.ReleaseComObject(pFeatCur)
            pFeatCur = Nothing
        End If
        If Not pRiverFeatCur Is Nothing Then
            MiscUtil.ReleaseComObject(pRiverFeatCur)
            pRiverFeatCur = Nothing
        End If

        ' Ends any session still open without saving, so a failure part-way through the loop
        ' leaves none of the structures changed.
        If m_pEditor.EditState = esriEditState.esriStateEditing Then
            m_pEditor.StopEditing(False)
        End If
        CalcIWStationsWk = Err.Number
        If Not pStepPro Is Nothing Then
            pStepPro.Hide()
        End If

        ' Keeps the error text in m_err, where CalcIWStationsWp reads it to show to the user. The
        ' text is left unchanged when the stored error marks a cancellation.
        If Not TelnoVik.GeoRasNetConfig.g_oAppErr Is Nothing Then
            If TelnoVik.GeoRasNetConfig.g_oAppErr.Message <> CStr(20000) Then
                sMsg = Err.Description
                m_err = sMsg
            End If
        Else
            m_err = Err.Number & ", " & Err.Description

        End If


    End Function ' CalcIWStationsWk

End Class
