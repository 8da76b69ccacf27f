Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports ESRI.APWR.ApFramework
Imports ESRI.APWR.ApFramework.ApProgworkMgr
Imports ESRI.APWR.ApFramework.ApConfigWork
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.esriSystem

''' <summary>
''' These GUIDs identify the command in COM registration. Changing them makes ArcMap treat it as a
''' different command.
''' </summary>
<ComClass(clsMGeomXSStations.ClassId, clsMGeomXSStations.InterfaceId, clsMGeomXSStations.EventsId)>
Public Class clsMGeomXSStations
    Inherits BaseCommand

#Region "COM GUIDs"
    Public Const ClassId As String = "5045B631-04CC-4D04-ADC6-442C0C352A9D"
    Public Const InterfaceId As String = "0263D1E9-1A7F-4EAA-BC0A-617451C90982"
    Public Const EventsId As String = "3EE2DE1E-CA9E-45DE-B3BC-72EBD3ABEFAA"
#End Region

#Region "COM Registration Function(s)"
    ''' <summary>
    ''' Registering under the MxCommands category is what makes ArcMap list the command.
    ''' </summary>
    <ComRegisterFunction()>
    Public Shared Sub Reg(ByVal regKey As String)
        'Register
        ESRI.ArcGIS.ADF.CATIDs.MxCommands.Register(regKey)
    End Sub

    <ComUnregisterFunction()>
    Public Shared Sub Unreg(ByVal regKey As String)
        'Unregister
        ESRI.ArcGIS.ADF.CATIDs.MxCommands.Unregister(regKey)
    End Sub
#End Region

    Private m_pApp As IApplication
    Private m_pMXDoc As IMxDocument
    Private m_pMap As IMap
    Dim GeoRasNetConfig As GeoRasNetConfig
    Private m_pEditor As IEditor
    Private m_sHelpTopic As String
    Private m_err As String               'Last error message string
    Private m_lErr As Integer             'Last error number
    Private m_ApConfig As ApConfig

    Public Sub New()
        MyBase.New()
        Try
            m_caption = "Stationing"
            m_category = "GeoRasNet"
            m_message = "Stationing"
            m_toolTip = "Stationing"
            m_name = "Stationing"

        Catch ex As Exception
            MsgBox("ApCommand construction failure: " & ex.Message, MsgBoxStyle.Exclamation + MsgBoxStyle.ApplicationModal + MsgBoxStyle.OkOnly, "Warning")
        End Try
    End Sub

    Overrides Sub OnCreate(ByVal hook As Object)
        'Called when the command is created
        Try
            ' Only the ArcMap application is accepted as the hook. Any other hook leaves m_pApp
            ' unset.
            If TypeOf hook Is IMxApplication Then
                m_pApp = hook
                m_pMXDoc = m_pApp.Document
                ' initiate config file if not loaded yet
                GeoRasNetConfig.initConfig("TelnoVik.xml", False, "Ap", 0, "")
            End If
        Catch ex As Exception
            ApConfigBasic.ShowMsg("ApCommand creation failure: " & ex.Message, MsgBoxStyle.Exclamation + MsgBoxStyle.ApplicationModal + MsgBoxStyle.OkOnly, "Warning", False, -1L)
        End Try
    End Sub

    Overrides Sub OnClick()
        Try
            GeoRasNetConfig.initConfig("TelnoVik.xml", False, "Ap", 0, "")
            m_pMXDoc = m_pApp.Document
            m_pMap = m_pMXDoc.FocusMap
            'checks to see if the document is saved
            If Not apProgMgr.pUtils.IsDocumentSaved(m_pApp, "Please save the ArcMap document before continuing.", m_toolTip, False) Then Exit Sub
            m_pEditor = ApConfigWork.Editor
            If Not GeoRasNetConfig.g_bXmlLoaded Then
                GeoRasNetConfig.initConfig("TelnoVik.xml", False, "Ap", 0, "")
            End If

            If pApProgMgr Is Nothing Then Exit Sub
            'the function message should be in <debugMsg> node to be honored
            m_sHelpTopic = pApProgMgr.GetFunctionParam(ApConfig.ConfigNodeName(""), "XSCutLinesStationing", pApProgMgr.GetResString(ApConfigWork.ApKeyConstants.ApConfig), "", "")

            ' Falls back to the caption when the config has no help topic for this function.
            m_sHelpTopic = IIf(m_sHelpTopic = "", m_caption, m_sHelpTopic)

            ' The command starts its own edit session further on, so any open session is closed
            ' here first. The user's answer decides whether pending edits are saved or discarded.
            If m_pEditor.EditState = esriEditState.esriStateEditing Then
                If MsgBox("Do you want to save edits?", MsgBoxStyle.YesNo, "Station for XS CutLines") = MsgBoxResult.Yes Then
                    m_pEditor.StopEditing(True)
                Else
                    m_pEditor.StopEditing(False)
                End If
            End If

            'Bellow is a wrapper subroutine for calculating the stations
            'This will prompt user to choose input themes
            Dim lRet As Integer
            lRet = CalcXSStationsWp(0, m_pApp)


        Catch ex As Exception
            ApConfigBasic.ShowMsg("ApCommand activation failure: " & ex.Message, MsgBoxStyle.Exclamation + MsgBoxStyle.ApplicationModal + MsgBoxStyle.OkOnly, "Warning", False, -1L)
        End Try
        Exit Sub

    End Sub

    Overrides ReadOnly Property Enabled() As Boolean
        Get
            'Enables or disable menu
            Return True
        End Get
    End Property

    Private Sub Init(ByVal hook As Object)
        On Error GoTo ErrHandler
        m_pApp = hook
        m_pMXDoc = m_pApp.Document
        m_pMap = m_pMXDoc.FocusMap
        m_pEditor = ApConfigWork.Editor
        If Not GeoRasNetConfig.g_bXmlLoaded Then
            GeoRasNetConfig.initConfig("TelnoVik.xml", False, "Ap", 0, "")
        End If

        If pApProgMgr Is Nothing Then Exit Sub
        'the function message should be in <debugMsg> node to be honored
        m_sHelpTopic = pApProgMgr.GetFunctionParam(ApConfig.ConfigNodeName(""), "XSStations", pApProgMgr.GetResString(ApConfigWork.ApKeyConstants.ApConfig), "", "")

        ' Falls back to the caption when the config has no help topic.
        m_sHelpTopic = IIf(m_sHelpTopic = "", m_caption, m_sHelpTopic)

        Exit Sub
ErrHandler:

        MsgBox(Err.Number & ", " & Err.Description)

    End Sub

    Public Function CalcXSStationsWp(ByVal isilent As Integer, ByVal pApp As IApplication) As Integer

        On Error GoTo ErrHandlerWp

        'isilent = 1 =>Run silent without prompting of warning and alert messages
        'isilent = 0 =>Run with prompting of warning and alert messages
        If isilent = 1 Then Init(pApp)

        ' Check if Framework is loaded
        If pApProgMgr Is Nothing Then
            MsgBox("ApFramework is not loaded, load the framework and try again!")
            Exit Function
        End If

        Dim sErr As String

        '"Hardcoded" parameters
        'if we have only one extension (not including ApEngine and ApCommonFeatures),
        '   we can load the desired layers through the layer's tagname attribute to
        '   remove the hard coded strings for the layer names
        Dim sThemeDescParam As String = "XSCutLines,Stream2d" 'Themename, Tag Names comma-separated
        Dim sNumThemesParam As String = "1,1" 'minimum,maximum
        Dim sRecSelParam As String = "0,0"
        Dim sDistUnitParam As String = "0,0"
        Dim sDecDigitParam As String = "3,3"
        Dim sAddFldNamesParam As String = ""           'Index,#0
        Dim sAddFldTypesParam As String = "" 'num,str
        'add fields to input layer(s) if they don't exist
        'field parameters: LayerName, FieldName, Index, DataType, Precision, Scale
        'use Index indicator for layer to be modified, use 1s based index for all
        'data types are based on cDataTypes parameters as documented below
        'Fields names can also be specified on these parameters
        Dim sKeepFldNamesParam As String = "XSCutLines,River"
        Dim sDistanceLayerParam As String = "XS Cut Lines,Stream Centerline"
        Dim sXSLyrParam As String = "XSCutLines,StreamCenterline"
        'end "hardcoded" params

        Dim cApLays As dCollection, cAddFldParams As Collection
        Dim oApLayersAL As ArrayList
        Dim oParamsAL As ArrayList
        oApLayersAL = MiscUtil.Layers2ArrayList(sThemeDescParam, sNumThemesParam, sRecSelParam, _
                                        sDistUnitParam, sDecDigitParam, sAddFldNamesParam, _
                                        sAddFldTypesParam, sKeepFldNamesParam, sDistanceLayerParam, _
                                        sXSLyrParam)

        Dim thisTitle As String = "Station for XS CutLines"
        Dim extName As String = pApProgMgr.GetElementName(pApProgMgr.pMxDoc.FocusMap)
        Dim xmlFile As String = ApConfig.ConfigNodeName("")
        oParamsAL = MiscUtil.Params2ArrayList(thisTitle, GeoRasNetConfig.g_sHelpFileName, m_sHelpTopic, 0, extName, xmlFile)
        cAddFldParams = New Collection


        With cAddFldParams
            ' FromSta and ToSta on Stream2d and HydroID and ProfileM on XSCutLines are the fields
            ' later looked up by tag name. Their tags must match those lookups.
            .Add("Stream2d, FromSta, 1, 2, 13, 4, 1, FromSta, FromSta, FromSta")
            .Add("Stream2d, ToSta, 1, 2, 13, 4, 1, ToSta, ToSta, ToSta")
            .Add("XSCutLines, HydroID, 1, 1, 8, 0, 0, HydroID, HydroID, HydroID")
            .Add("XSCutLines, ProfileM, 0, 2, 13, 4, 0, ProfileM, Station, ProfileM")
        End With
        Dim pApLayers As ApLayers = Nothing

        cApLays = MiscUtil.GetApLayersByWrapper(pApProgMgr, oApLayersAL, oParamsAL, cAddFldParams, Nothing, Nothing)
        If cApLays Is Nothing Then
            sErr = "Problem with input themes.  Operation cancelled!"
        Else
            pApLayers = cApLays.GetValue(0)
            If pApLayers Is Nothing Then
                sErr = "Problem with input themes.  Operation cancelled!"
                GeoRasNetConfig.g_oAppErr = cApLays.GetValue(1)
                If Not GeoRasNetConfig.g_oAppErr Is Nothing Then
                    ' A message of "20000" marks a user cancel, so the warning is suppressed.
                    If Not GeoRasNetConfig.g_oAppErr.Message = "20000" Then
                        Dim ErrWarn As String = GeoRasNetConfig.g_oAppErr.ToString()
                        MsgBox(ErrWarn & " " & sErr, MsgBoxStyle.OkOnly, thisTitle)
                    End If
                End If
            Else
                Dim lErrCalcXSStations As Integer
                lErrCalcXSStations = CalcXSStationsWk(pApProgMgr, pApLayers, thisTitle)

                ' 20000 is the cancel code, so no success or failure message is shown for it.
                ' isilent = 1 also suppresses both messages.
                If Not lErrCalcXSStations = 20000 Then
                    If isilent = 0 Then
                        If lErrCalcXSStations = 0 Then
                            MsgBox("Stations for XS Cutlines determined successfully!", MsgBoxStyle.OkOnly, thisTitle)
                        Else
                            MsgBox(m_err, MsgBoxStyle.OkOnly, thisTitle)
                        End If
                    End If
                End If
            End If

            ' Returns Err.Number, which is 0 when no runtime error was raised.
            CalcXSStationsWp = Err.Number
            Exit Function
        End If

        ' Reached only when the input themes could not be obtained. It falls through into
        ' ErrHandlerWp.
        GeoRasNetConfig.ApErrorHandler(20001, "Stationing", sErr)

ErrHandlerWp:
        CalcXSStationsWp = Err.Number
        If Not GeoRasNetConfig.g_oAppErr Is Nothing Then
            If Not GeoRasNetConfig.g_oAppErr.Message = "20000" Then
                Dim ErrWarn As String = Err.Description
                MsgBox(ErrWarn, MsgBoxStyle.OkOnly, thisTitle)
            End If
        Else
            MsgBox(Err.Number & ", " & Err.Description, MsgBoxStyle.OkOnly, thisTitle)
        End If

    End Function

    'This sub calculates XS Stations based on the relative distance from its intersection point
    'to the upstream flowline
    'XS Stations range from 0 at DS to ReachLength at US of reach
    Public Function CalcXSStationsWk(ByVal pApProgMgr As ApProgworkMgr, ByVal cApLayers As ApLayers, ByVal sTitle As String) As Integer

        On Error GoTo ErrHandlerWkXS
        'returns 20000 if operation is cancelled by the user
        Init(ApConfigWork.pApProgMgr.pApp)
        Dim pMxCursor As ESRI.ArcGIS.Framework.IMouseCursor
        'If g_iRunDebug generate an InvalidCastException
        'when it tries to convert to IUID and IRow
        'Comment this out when debugging is not needed
        If GeoRasNetConfig.g_iRunDebug = DebugFlag.DebugOff Then pMxCursor = New ESRI.ArcGIS.Framework.MouseCursor

        Dim i As Integer
        Dim sTmpDescr As String
        Dim pApLayer As ApLayer
        Dim lErr As Integer
        'if there no descriptors show the number of Apchemes
        If cApLayers Is Nothing Then
            lErr = 20003
            sTmpDescr = "Problem with the input layers,Operation cancelled!"
            GoTo ErrHandlerWk
        End If

        If cApLayers.Count = 0 Then
            lErr = 20003
            sTmpDescr = "Problem with input layers,Operation cancelled!"
            GoTo ErrHandlerWk
        End If

        If pApProgMgr.pUtils.ProgDebugLevel > 0 Then
            For Each pApLayer In cApLayers.Values
                i = i + 1
                sTmpDescr = sTmpDescr & "Layer" & CStr(i) & "=" & pApLayer.TagName _
                                             & vbCrLf
                sTmpDescr = sTmpDescr & CStr(pApLayer.ToString("  ")) & vbCrLf
            Next
            MsgBox(sTmpDescr, MsgBoxStyle.OkOnly, sTitle)
        End If

        'Check if input is valid
        'there are 2 input layers
        Dim pRiverApLayer As ApLayer = cApLayers.GetApLayerByTagName("Stream2d")
        Dim pXSApLayer As ApLayer = cApLayers.GetApLayerByTagName("XSCutLines")

        'check if layers are valid and have features
        'Layer 1 - River
        Dim pRiverLayer As ESRI.ArcGIS.Carto.IFeatureLayer
        Dim pRiverFC As ESRI.ArcGIS.Geodatabase.IFeatureClass
        pRiverLayer = pRiverApLayer.pLayer
        If Not pRiverLayer.Valid Then
            lErr = 20003
            sTmpDescr = "River layer is invalid."
            GoTo ErrHandlerWk
        End If

        pRiverFC = pRiverLayer.FeatureClass
        ' FeatureCount(Nothing) counts all features, so an empty layer is rejected before any
        ' editing starts.
        If pRiverFC.FeatureCount(Nothing) = 0 Then
            lErr = 20003
            sTmpDescr = "No features found in river layer."
            GoTo ErrHandlerWk
        End If

        'Layer 2 - Cross sections
        Dim pXSLayer As ESRI.ArcGIS.Carto.IFeatureLayer
        Dim pXSFC As ESRI.ArcGIS.Geodatabase.IFeatureClass
        pXSLayer = pXSApLayer.pLayer
        If Not pXSLayer.Valid Then
            lErr = 20003
            sTmpDescr = "Cross-section 2D layer is invalid."
            GoTo ErrHandlerWk
        End If

        pXSFC = pXSLayer.FeatureClass
        If pXSFC.FeatureCount(Nothing) = 0 Then
            lErr = 20003
            sTmpDescr = "No features found in cross-section layer."
            GoTo ErrHandlerWk
        End If

        'check if XS HydroID field has values
        Dim pHydroIDAPField As ApField = pXSApLayer.Fields.GetApFieldByTagName("HydroID")
        Dim iHydroIDFld As Integer = pXSFC.FindField(pHydroIDAPField.Name)
        Dim iRet As Integer
        iRet = MiscUtil.CheckHydroID(pXSFC, iHydroIDFld)

        ' A return of 0 means every HydroID is set. -99 is reported as invalid HydroIDs, and any
        ' other value is shown as the OID of a feature with a null HydroID.
        If Not iRet = 0 Then
            If iRet = -99 Then
                lErr = 20003
                sTmpDescr = "HydroID for cross-section features are invalid."
            Else
                lErr = 20003
                sTmpDescr = "HydroID for cross-section feature OID " & iRet & " is null."
            End If

            GoTo ErrHandlerWk

        End If

        Dim lFrmFld, lToFld As Integer
        Dim pFrmStaAPField As ApField
        Dim pToStaAPField As ApField
        Dim pPrfMAPField As ApField
        Dim lXSPrfMFld As Integer
        pFrmStaAPField = pRiverApLayer.Fields.GetApFieldByTagName("FromSta")
        pToStaAPField = pRiverApLayer.Fields.GetApFieldByTagName("ToSta")
        pPrfMAPField = pXSApLayer.Fields.GetApFieldByTagName("ProfileM")
        lFrmFld = pRiverFC.FindField(pFrmStaAPField.Name)
        ' FindField returns -1 when a name is not found in the feature class.
        lToFld = pRiverFC.FindField(pToStaAPField.Name)
        lXSPrfMFld = pXSFC.FindField(pPrfMAPField.Name)
        'end input layers check

        'set up progress bar and cursor
        Dim pStatusBar As ESRI.ArcGIS.esriSystem.IStatusBar = m_pApp.StatusBar
        Dim pStepPro As ESRI.ArcGIS.esriSystem.IStepProgressor = pStatusBar.ProgressBar
        pStepPro.Show()

        Dim pNewFeat As IFeature
        Dim pRaverFeat As IFeature
        Dim pPtColl As IGeometryCollection
        Dim pFromPoint As ESRI.ArcGIS.Geometry.IPoint
        Dim pToPoint As ESRI.ArcGIS.Geometry.IPoint
        pToPoint = New ESRI.ArcGIS.Geometry.Point
        'select XS cutlines
        'if selection set is empty work with all records in the layer
        Dim pXSFSel As IFeatureSelection = pXSLayer
        Dim pXSFSelSet As ISelectionSet = pXSFSel.SelectionSet
        Dim pFeatCur As IFeatureCursor
        Dim pRiverCur As IFeatureCursor = Nothing
        Dim lFeatCount As Integer
        Dim pTmpPoint As ESRI.ArcGIS.Geometry.IPoint
        Dim dDistAlongCurve, dDistFromCurve As Double
        Dim bRightSide As Boolean
        ' Only the selected cross-sections get new stations when a selection exists. Otherwise
        ' every feature in the layer is processed.
        If pXSFSelSet.Count > 0 Then
            'work with selected set
            pXSFSelSet.Search(Nothing, False, pFeatCur)
            lFeatCount = pXSFSelSet.Count
        Else
            'no features are selected. Then work with all features
            pFeatCur = pXSFC.Search(Nothing, False)
            lFeatCount = pXSFC.FeatureCount(Nothing)
        End If
        'initialize progress bar
        If lFeatCount > 0 Then
            pStepPro.MaxRange = lFeatCount
            pStepPro.MinRange = 0
            pStepPro.Message = "Calculating station for Cross-Sections..."
            pStepPro.StepValue = 1
            pStepPro.Position = 0
        End If

        ' Uses the same debug test as the creation of pMxCursor above.
        If GeoRasNetConfig.g_iRunDebug = DebugFlag.DebugOff Then pMxCursor.SetCursor(2)
        m_pApp.StatusBar.Message(0) = "Calculating station for Cross-Sections..."

        'start edit
        Dim pXSDataset As ESRI.ArcGIS.Geodatabase.IDataset
        pXSDataset = pXSFC
        Dim pXSWorkspace As ESRI.ArcGIS.Geodatabase.IWorkspace
        pXSWorkspace = pXSDataset.Workspace
        ' The edit session is opened on the workspace of the cross-section feature class. The
        ' pNewFeat.Store calls below run inside this session.
        m_pEditor.StartEditing(pXSWorkspace)
        Dim pApp As ESRI.ArcGIS.ArcMapUI.IMxApplication = m_pApp

        Dim pCancelTracker As ITrackCancel
        pCancelTracker = New ESRI.ArcGIS.Display.CancelTracker
        Dim lCalcStationXSCnt As Integer = 0
        pNewFeat = pFeatCur.NextFeature
        Do Until pNewFeat Is Nothing
            ' Continue turns false once the user presses Esc, as the progress message says.
            ' Cancelling takes the same rollback path as an error.
            If Not pCancelTracker.Continue Then
                lErr = 20000
                sTmpDescr = "Operation cancelled by the user!"
                GoTo ErrHandlerWk
            End If
            lCalcStationXSCnt = lCalcStationXSCnt + 1
            pStepPro.Step()
            pStepPro.Message = "Station for cross-section " & CStr(lCalcStationXSCnt) & " ... Hit Esc to Cancel"
            'find the river feature that intersect each XS cutline
            'intersect spatial filter for the XS cutline
            Dim pSFilter As ISpatialFilter = New ESRI.ArcGIS.Geodatabase.SpatialFilter
            With pSFilter
                .Geometry = pNewFeat.Shape
                .GeometryField = "SHAPE"
                .SpatialRel = ESRI.ArcGIS.Geodatabase.esriSpatialRelEnum.esriSpatialRelIntersects
            End With
            ' Counts the intersecting river features before reading any. A cut line crossing more
            ' than one river feature stops the run, because the station must come from a single
            ' reach.
            lFeatCount = pRiverFC.FeatureCount(pSFilter)
            pRiverCur = pRiverFC.Search(pSFilter, False)
            If lFeatCount > 1 Then
                sTmpDescr = "The XS CutLine intersects more than one river feature!"
                lErr = 20003
                GoTo ErrHandlerWk
            End If
            If lFeatCount = 0 Then
                sTmpDescr = "The XS CutLine does not intersect any river feature!" & vbCrLf & _
                            "XS Line OID = " & CStr(pNewFeat.OID)
                lErr = 20003
                GoTo ErrHandlerWk
            End If

            pRaverFeat = pRiverCur.NextFeature()

            'first clip the line to its intersect point with the river
            Dim pTopoOper As ESRI.ArcGIS.Geometry.ITopologicalOperator
            pTopoOper = pRaverFeat.Shape
            ' A 0-dimension intersect of the river with the cut line yields the crossing points.
            ' Exactly one point is required for the station to have a single position on the
            ' reach.
            pPtColl = pTopoOper.Intersect(pNewFeat.Shape, esriGeometryDimension.esriGeometry0Dimension)

            'There should be only one intersection point
            If pPtColl.GeometryCount = 0 Then
                sTmpDescr = "Error! No intersection between polylines:" & vbCrLf & _
                            "River OID = " & CStr(pRaverFeat.OID) & vbCrLf & _
                            "XS Line OID = " & CStr(pNewFeat.OID)
                lErr = 20003
                GoTo ErrHandlerWk
            ElseIf pPtColl.GeometryCount > 1 Then
                sTmpDescr = "Error! More than 1 intersection point between polylines:" & vbCrLf & _
                            "River OID = " & CStr(pRaverFeat.OID) & vbCrLf & _
                            "XS Line OID = " & CStr(pNewFeat.OID)
                lErr = 20003
                GoTo ErrHandlerWk
            Else
                pFromPoint = pPtColl.Geometry(0)
            End If

            'Set the Profile M value in the XS layer, store the Profile M
            Dim pPolyline As ESRI.ArcGIS.Geometry.ICurve = pRaverFeat.Shape
            ' esriNoExtension projects the crossing point onto the river without extending its
            ' ends. asRatio False returns dDistAlongCurve in map units, which is why it is divided
            ' by the full length below.
            pPolyline.QueryPointAndDistance(ESRI.ArcGIS.Geometry.esriSegmentExtension.esriNoExtension _
                                            , pFromPoint, False, pToPoint, dDistAlongCurve, dDistFromCurve, bRightSide)

            'the To Station must be populated in the stream layer
            If MiscUtil.IsDataNull(pRaverFeat, lToFld) Then
                lErr = 20003
                sTmpDescr = vbCrLf & "ToStation attribute is not populated " & vbCrLf & _
                                             "for River feature OID = " & CStr(pRaverFeat.OID)
                GoTo ErrHandlerWk

            End If

            If MiscUtil.IsDataNull(pRaverFeat, lFrmFld) Then
                lErr = 20003
                sTmpDescr = vbCrLf & "FromStation attribute is not populated " & vbCrLf & _
                                             "for River feature OID = " & CStr(pRaverFeat.OID)
                GoTo ErrHandlerWk
            End If

            Dim dRelDist As Double
            ' Relative distance from the downstream end. QueryPointAndDistance measures from the
            ' start of the river polyline, so the start maps to ToSta and the end maps to FromSta.
            ' Example: length 1000 and distance along 250 give 1 - 0.25 = 0.75.
            dRelDist = 1 - (dDistAlongCurve / pPolyline.Length)
            'Calculate the station of the XS based on its relative distance from the ToStation.
            'XS Stations range from 0 at DS to ReachLength at US of reach
            pNewFeat.Value(lXSPrfMFld) = pRaverFeat.Value(lFrmFld) + ((pRaverFeat.Value(lToFld) - pRaverFeat.Value(lFrmFld)) * dRelDist)
            pNewFeat.Store()

            'Release the Ptr to the features
            If Not pRiverCur Is Nothing Then
                MiscUtil.ReleaseComObject(pRiverCur)
                pRiverCur = Nothing
            End If

            pNewFeat = pFeatCur.NextFeature
        Loop
        If Not pFeatCur Is Nothing Then
            MiscUtil.ReleaseComObject(pFeatCur)
            pFeatCur = Nothing
        End If

        ' Saves all stored stations in one step; only reached when every feature in the cursor was
        ' processed.
        m_pEditor.StopEditing(True)
        CalcXSStationsWk = Err.Number
        pStepPro.Hide()
        Exit Function

ErrHandler:
        If lErr <> 0 Then CalcXSStationsWk = lErr Else CalcXSStationsWk = Err.Number
        If Not pStepPro Is Nothing Then pStepPro.Hide()

        If Not GeoRasNetConfig.g_oAppErr Is Nothing Then
            If Not GeoRasNetConfig.g_oAppErr.Message = "20000" Then
                Dim ErrWarn As String = Err.Description
                m_err = ErrWarn
            End If
        Else
            m_err = Err.Number & ", " & Err.Description
        End If

        Exit Function

' ErrHandlerWk has no Exit, so it falls through into ErrHandlerWkXS and then jumps to ErrHandler.
' Every validation failure and user cancel therefore ends with StopEditing(False).
ErrHandlerWk:
        GeoRasNetConfig.ApErrorHandler(20001, "CalcXSStationWk", sTmpDescr)

ErrHandlerWkXS:
        If Not pNewFeat Is Nothing Then MsgBox("Problem with XS OID " & pNewFeat.OID)
        If Not pRiverCur Is Nothing Then MiscUtil.ReleaseComObject(pRiverCur)
        If Not pFeatCur Is Nothing Then MiscUtil.ReleaseComObject(pFeatCur)

        ' Discards every ProfileM value stored so far in this run, so a failure part way leaves no
        ' cross-section partly updated.
        If m_pEditor.EditState = esriEditState.esriStateEditing Then
            m_pEditor.StopEditing(False)
        End If
        GoTo ErrHandler

    End Function

    ''' <summary>
    ''' Returns 0 when no feature has a null value in the field. Otherwise it returns the OID of the
    ''' first null found, or -99 if the search raises an error.
    ''' </summary>
    Private Function CheckHydroID(ByVal pFC As ESRI.ArcGIS.Geodatabase.IFeatureClass, ByVal iFieldIndex As Integer) As Integer
        On Error GoTo ErrHandler
        Dim pFeatCur As IFeatureCursor
        Dim pFeat As IFeature
        pFeatCur = pFC.Search(Nothing, False)
        CheckHydroID = 0
        pFeat = pFeatCur.NextFeature

        Do Until pFeat Is Nothing
            If MiscUtil.IsDataNull(pFeat, iFieldIndex) Then
                CheckHydroID = pFeat.OID
                Exit Do
            End If
            pFeat = pFeatCur.NextFeature
        Loop
        MiscUtil.ReleaseComObject(pFeatCur)
        Exit Function
ErrHandler:
        Return -99 'HydroID not found
    End Function
End Class
