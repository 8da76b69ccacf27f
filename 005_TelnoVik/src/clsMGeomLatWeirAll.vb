' An ArcMap command that runs three lateral-structure processing steps in a fixed order:
' river/reach codes, stationing, then elevations. OnCreate keeps the application and loads the
' TelnoVik.xml configuration. OnClick requires a saved document, resolves the help topic, offers
' to close any open edit session, and then calls LateralStructuresWp. That routine builds parallel
' layer and field descriptors whose terrain entry depends on the tiled and TIN preprocessing
' flags, and collects the input layers through frmLateralStrAll. It passes the same ApLayers to
' each step and stops at the first step that returns neither 0 nor 20000.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports ESRI.APWR
Imports ESRI.APWR.ApFramework
Imports VB = Microsoft.VisualBasic

''' <summary>
''' The three GUID constants below fix the COM class, interface and events identities, so changing
''' any of them registers this as a different COM class.
''' </summary>
<ComClass(clsMGeomLatWeirAll.ClassId, clsMGeomLatWeirAll.InterfaceId, clsMGeomLatWeirAll.EventsId)> _
Public Class clsMGeomLatWeirAll
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand

#Region "COM GUIDs"
    Public Const ClassId As String = "34A73560-3E1D-4728-BF1B-3CBFE1D0EADF"
    Public Const InterfaceId As String = "E67F8DA7-039F-4F7C-8A58-0705DD5FFF2B"
    Public Const EventsId As String = "E7162569-D731-4422-9FA6-068829BF3746"
#End Region

#Region "COM Registration Function(s)"
    ''' <summary>
    ''' Registration places the class in the ArcMap command category, so it can be added to toolbars
    ''' and menus.
    ''' </summary>
    <ComRegisterFunction()> _
    Public Shared Sub Reg(ByVal regKey As String)
        ESRI.ArcGIS.ADF.CATIDs.MxCommands.Register(regKey)
    End Sub
    <ComUnregisterFunction()> _
    Public Shared Sub Unreg(ByVal regKey As String)
        ESRI.ArcGIS.ADF.CATIDs.MxCommands.Unregister(regKey)
    End Sub

#End Region

#Region "Class Constructor"
    Public Sub New()
        MyBase.New()

        ' A failure while setting the caption or help fields only raises a warning box, so
        ' construction still completes and the command keeps whatever fields were already set.
        Try
            m_caption = "All"
            m_category = "GeoRasNet"
            m_message = "All"
            m_toolTip = "All"
            m_name = "All"
            m_helpID = 41
            ' The help file name comes from the shared configuration rather than a literal, so
            ' every GeoRasNet command points to the same file.
            m_helpFile = GeoRasNetConfig.g_sHelpFileName
        Catch ex As System.Exception
            MsgBox("ApCommand construction failure: " + ex.Message, MsgBoxStyle.Exclamation, "Warning")
        Finally
        End Try
    End Sub
#End Region

#Region "Overridden Class Methods"
    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try

            ' m_pApp and m_pMXDoc are set only when the hook is an ArcMap application, and OnClick
            ' and Enabled both rely on m_pApp.
            If TypeOf hook Is ESRI.ArcGIS.ArcMapUI.IMxApplication Then
                m_pApp = CType(hook, ESRI.ArcGIS.Framework.IApplication)
                m_pMXDoc = m_pApp.Document

                'Make sure Xml file is loaded
                Call GeoRasNetConfig.initConfig("TelnoVik.xml", False, "Ap", 0, "")

            End If
        Catch ex As System.Exception
            Call ESRI.APWR.ApFramework.ApConfigBasic.ShowMsg("ApCommand creation failure: " + ex.Message, MsgBoxStyle.Exclamation, "Warning", False, -1)
        Finally

        End Try

    End Sub

    Public Overrides Sub OnClick()

        ' The configuration is loaded on every click, not only at creation.
        Call GeoRasNetConfig.initConfig("TelnoVik.xml", False, "Ap", 0, "")

        m_pMXDoc = m_pApp.Document
        m_pMap = m_pMXDoc.FocusMap
        ' If the user does not save the document, IsDocumentSaved returns False and the click does
        ' nothing further.
        Dim bRetVal As Boolean = ApConfigWork.apProgMgr.pUtils.IsDocumentSaved(m_pApp, "Please save the ArcMap document before continuing.", m_toolTip, False)
        If bRetVal = True Then

            m_pMXDoc = m_pApp.Document
            m_pMap = m_pMXDoc.FocusMap
            m_pEditor = ApConfigWork.Editor

            If Not GeoRasNetConfig.g_bXmlLoaded Then     'Make sure Xml file is loaded
                Call GeoRasNetConfig.initConfig("TelnoVik.xml", False, "Ap", 0, "")
            End If

            If ApConfigWork.pApProgMgr Is Nothing Then
                Exit Sub
            End If

            ' The help topic is read from the "LateralStructuresAll" entry under the current
            ' config node; if it is empty, the next line falls back to the caption, "All".
            m_sHelpTopic = ApConfigWork.pApProgMgr.GetFunctionParam(ApConfig.ConfigNodeName(""), "LateralStructuresAll", ApConfigWork.pApProgMgr.GetResString(ApConfigWork.ApKeyConstants.RES_LABEL_HELPTOPIC), "", "")
            m_sHelpTopic = CStr(IIf(m_sHelpTopic = "", m_caption, m_sHelpTopic))

            'Ask to save pending edits and stop editing
            If m_pEditor.EditState = ESRI.ArcGIS.Editor.esriEditState.esriStateEditing Then
                Dim ans As Microsoft.VisualBasic.MsgBoxResult = MsgBox("Do you want to save edits?", MsgBoxStyle.YesNo, "Assign River/ReachID to XS Cutlines")
                If ans = MsgBoxResult.Yes Then
                    m_pEditor.StopEditing(True)
                Else
                    m_pEditor.StopEditing(False)
                End If
            End If

            'Call tool
            Call LateralStructuresWp(False, m_pApp)

        End If

    End Sub

    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            Dim bRetVal As Boolean
            ' pExtConfig is always Nothing at the check below, because it has just been declared,
            ' so the lookup always runs.
            Dim pExtConfig As ESRI.ArcGIS.esriSystem.IExtensionConfig
            On Error GoTo EarlyReturn

            ' The property returns its result directly, so m_enabled does not decide the outcome
            ' here.
            m_enabled = False

            If pExtConfig Is Nothing Then
                pExtConfig = m_pApp.FindExtensionByName("3D Analyst")
            End If

            If Not pExtConfig Is Nothing Then
                If pExtConfig.State = ESRI.ArcGIS.esriSystem.esriExtensionState.esriESEnabled Then
                    Return True
                Else
                    ' As a side effect, asking whether the command is enabled switches the 3D
                    ' Analyst extension on if it is found but disabled.
                    pExtConfig.State = ESRI.ArcGIS.esriSystem.esriExtensionState.esriESEnabled 'Must be enabled to add 3d layers
                    Return True
                End If
            Else
                ' bRetVal is never assigned, so a missing extension yields False, as does any
                ' error through EarlyReturn.
                Return bRetVal
            End If

            Exit Property
EarlyReturn:

            Return False
        End Get
    End Property
#End Region

#Region "Member Variables"
    Private m_pApp As ESRI.ArcGIS.Framework.IApplication
    Private m_pMXDoc As ESRI.ArcGIS.ArcMapUI.IMxDocument
    Private m_pMap As ESRI.ArcGIS.Carto.IMap
    Private GeoRasNetConfig As GeoRasNetConfig
    Private m_pEditor As ESRI.ArcGIS.Editor.IEditor
    Private m_sHelpTopic As String
    Private m_errMsg As String
    Private m_lErr As Integer
    Private m_ApConfig As ApConfig
    Private m_pLayer As ESRI.ArcGIS.Carto.ILayer
    Private m_pInputGDS As ESRI.ArcGIS.Geodatabase.IGeoDataset
    Private m_pInputSurfGDS As ESRI.ArcGIS.Geodatabase.IGeoDataset
    Private m_pOutFClass As ESRI.ArcGIS.Geodatabase.IFeatureClass
    Private m_pUniqueIDExt As ApUniqueIDMgrExt.UniqueIDMgr
    Private m_bIsTerrainTiled As Boolean

#End Region

#Region "Methods and Properties defining this tool"
    ''' <summary>
    ''' Init refreshes the application, document, map and editor from the given hook; late binding
    ''' under Option Strict Off lets the Object hook be assigned to IApplication.
    ''' </summary>
    Private Sub Init(ByVal hook As Object)
        On Error GoTo EarlyReturn

        m_pApp = hook
        m_pMXDoc = m_pApp.Document
        m_pMap = m_pMXDoc.FocusMap
        m_pEditor = ApConfigWork.Editor
        If Not GeoRasNetConfig.g_bXmlLoaded Then    'Make sure Xml file is loaded
            Call GeoRasNetConfig.initConfig("TelnoVik.xml", False, "Ap", 0, "")
        End If

        Exit Sub
EarlyReturn:
        ' An error is reported as number and description and Init returns normally, so the caller
        ' goes on with whatever fields were set.
        MsgBox(Err.Number & ", " & Err.Description)
    End Sub

    Public Sub LateralStructuresWp(ByVal isilent As Integer, ByVal pApp As ESRI.ArcGIS.Framework.IApplication)
        Dim sRetMsg As String
        'Copied here for minimum integration
        Dim pDCol As ApFramework.dCollection

        ' A runtime error anywhere below jumps straight to NextStep and bypasses the
        ' ApErrorHandler call at EarlyReturn.
        On Error GoTo NextStep

        'Shared things for all tools - begin
        Call Init(pApp) 'Frequently used initializations

        If ApConfigWork.pApProgMgr Is Nothing Then
            MsgBox("ApFramework is not loaded, load the framework and try again!")
            Exit Sub
        End If

        ' The tiled and TIN flags tested in the branches below are read only after this call.
        Call MiscUtil.GetPreProTerrainOptions()

        'Get the layers from DB/view/theme, incl. terrain tiles options
        Dim sLayerNames As String
        Dim pDcLayers As ApFramework.dCollection
        Dim pInputLayers As ApFramework.ApLayers
        Dim sInclLayers As String
        Dim sLayerRoles As String
        Dim sLayerSnapTypes As String
        ' sLayerNames, sInclLayers, sLayerSnapTypes and the lists that follow are parallel: entry
        ' i in each describes the same layer. Only the third entry, the terrain layer, changes
        ' between branches, and the fourth, LateralStructures3D, is the one with include 0 and
        ' snap type 8.
        If Not GeoRasNetConfig.g_bIsTiledPrePro Then
            If GeoRasNetConfig.g_bIsTINPrePro Then
                sLayerNames = "LateralStructures" & "," & "Stream2d" & "," & "TerrainTin" & "," & "LateralStructures3D"
                sInclLayers = "1,1,1,0"
                sLayerSnapTypes = "0,0,0,8"
            Else
                sLayerNames = "LateralStructures" & "," & "Stream2d" & "," & "TerrainDEM" & "," & "LateralStructures3D"
                sInclLayers = "1,1,1,0"
                sLayerSnapTypes = "0,0,0,8"
            End If
        Else
            sLayerNames = "LateralStructures" & "," & "Stream2d" & "," & "TerrainTiles" & "," & "LateralStructures3D"
            sInclLayers = "1,1,1,0"
            sLayerSnapTypes = "0,0,0,8"
        End If

        'Get result layer params, incl. terrain tiles options
        Dim sResLayerTypes As String
        Dim sResLayerFC1Names As String
        Dim sResLayerFC2Names As String
        Dim sResLayerFC3Names As String
        Dim sResLayerFC4Names As String
        ' Worked cases for the terrain entry: with tiles it is TerrainTiles with role 0 and result
        ' type 4; with a TIN it is TerrainTin with role 4 and type 7; otherwise it is TerrainDEM
        ' with role 1 and type 7.
        If Not GeoRasNetConfig.g_bIsTiledPrePro Then
            If GeoRasNetConfig.g_bIsTINPrePro Then
                sLayerRoles = "0,0,4,0"
                sResLayerTypes = "3,3,7,3"
                sResLayerFC1Names = ""
                sResLayerFC2Names = ""
                sResLayerFC3Names = "LateralStructures,River,TerrainTin,LateralStructures3D"
                sResLayerFC4Names = "Lateral Structures/Culverts, Stream Centerline, Terrain TIN, Lateral Structures 3D"
                sRetMsg = "LateralStructures, StreamCenterline, TerrainTin, LateralStructures3D"
            Else
                sLayerRoles = "0,0,1,0"
                sResLayerTypes = "3,3,7,3"
                sResLayerFC1Names = ""
                sResLayerFC2Names = ""
                sResLayerFC3Names = "LateralStructures,River,TerrainDEM,LateralStructures3D"
                sResLayerFC4Names = "Lateral Structures/Culverts, Stream Centerline, Terrain DEM, Lateral Structures 3D"
                sRetMsg = "LateralStructures, StreamCenterline, TerrainDEM, LateralStructures3D"
            End If
        Else
            sLayerRoles = "0,0,0,0"
            sResLayerTypes = "3,3,4,3"
            sResLayerFC1Names = ""
            sResLayerFC2Names = ""
            sResLayerFC3Names = "LateralStructures,River,TerrainTiles,LateralStructures3D"
            sResLayerFC4Names = "Lateral Structures/Culverts, Stream Centerline, Terrain Tiles, Lateral Structures 3D"
            sRetMsg = "LateralStructures, StreamCenterline, TerrainTiles, LateralStructures3D"
        End If

        ' All nine descriptor lists here hold four entries, so adding a layer means adding an
        ' entry at the same position in each list.
        Dim colLayers As ArrayList = MiscUtil.Layers2ArrayList(sLayerNames, sInclLayers, sLayerSnapTypes, sLayerRoles, sResLayerTypes, _
                                                               sResLayerFC1Names, sResLayerFC2Names, sResLayerFC3Names, sResLayerFC4Names, _
                                                               sRetMsg)

        'Shared things for all tools - end

        'The functionality of tool comes here
        'Smaller tool related initializations
        Dim strToolName As String = "All Lateral Structures Tools"
        Dim sMxdocName As String = ApConfigWork.pApProgMgr.GetElementName(ApConfigWork.pApProgMgr.pMxDoc.FocusMap)
        ' Under Option Strict Off, the numeric 0 is stored as the string "0".
        Dim sElsePartUnique As String = 0
        Dim pArrCommParams As ArrayList = MiscUtil.Params2ArrayList(strToolName, GeoRasNetConfig.g_sHelpFileName, _
                                                                    m_sHelpTopic, sElsePartUnique, sMxdocName, ApConfig.ConfigNodeName(""))

        ' Each descriptor names a layer from sLayerNames, then a field, five numeric settings and
        ' three further names. The four TerrainTiles fields are added only in tiled mode, where
        ' that layer is the one in the list.
        Dim pFieldCollection As VB.Collection = New VB.Collection

        With pFieldCollection

            .Add("Stream2d, RiverCode, 1, 4, 16, 0, 0, RiverCode, River, RiverCode")
            .Add("Stream2d, ReachCode, 1, 4, 16, 0, 0, ReachCode, Reach, ReachCode")
            .Add("LateralStructures, RiverCode, 0, 4, 16, 0, 0, RiverCode, River, RiverCode")
            .Add("LateralStructures, ReachCode, 0, 4, 16, 0, 0, ReachCode, Reach, ReachCode")
            .Add("Stream2d, ToSta, 1, 2, 13, 4, 1, ToSta, ToSta, ToSta")
            .Add("LateralStructures, ProfileM, 0, 2, 13, 4, 0, ProfileM, Station, ProfileM")
            .Add("LateralStructures3D, LS2DID, 0, 1, 8, 1, 0, LS2DID, LS2DID, LS2DID")
            If GeoRasNetConfig.g_bIsTiledPrePro Then
                .Add("TerrainTiles, HydroID, 0, 1, 8, 0, 0, HydroID, HydroID, HydroID")
                .Add("TerrainTiles, TerrainType, 1, 0, 1, 0, 0, TerrainType, TerrainType, TerrainType")
                .Add("TerrainTiles, TileName, 1, 4, 32, 0, 0, TileName, TileName, TileName")
                .Add("TerrainTiles, TileDirectory, 1, 4, 200, 0, 0, TileDirectory, TileDirectory, TileDirectory")

            End If
        End With

        'Open front-end form and get the input layers
        Dim pLCmdFrontEnd As New frmLateralStrAll

        ' The wrapper shows frmLateralStrAll and returns a dCollection holding the chosen ApLayers
        ' at index 0 and an ApError at index 1, or returns Nothing.
        pDcLayers = MiscUtil.GetApLayersByWrapper(ApConfigWork.pApProgMgr, colLayers, pArrCommParams, pFieldCollection, pLCmdFrontEnd, pDCol)

        If pDcLayers Is Nothing Then
            sRetMsg = "Problem with input themes.  Operation cancelled!"
            GoTo EarlyReturn
        End If

        pInputLayers = CType(pDcLayers.GetValue(0), ApFramework.ApLayers)
        ' When no layers come back and the error message is "20000", or there is no error, nothing
        ' is shown and the routine reaches the Exit Sub after the If block.
        If pInputLayers Is Nothing Then
            sRetMsg = "Problem with input themes.  Operation cancelled!"
            GeoRasNetConfig.g_oAppErr = CType(pDcLayers.GetValue(1), ApFramework.ApError)
            If Not GeoRasNetConfig.g_oAppErr Is Nothing Then
                If Not GeoRasNetConfig.g_oAppErr.Message = CStr(20000) Then
                    Dim sTypeOfProblem As String = GeoRasNetConfig.g_oAppErr.ToString()
                    MsgBox(sTypeOfProblem & " " & sRetMsg, , strToolName)
                    Exit Sub
                End If
            End If
        Else

            'Standard operation of the tool - begin
            Dim lErr As Integer

            'Step1: River/ReachID
            Dim pLWRiverReachChild As New clsMGeomLatWeirRiverNames
            ' Every step returns a code, and both 0 and 20000 let the run go on; for example,
            ' 20000 from this step still leads to stationing.
            lErr = pLWRiverReachChild.CalcLWRiverReachIDWk(ApConfigWork.pApProgMgr, pInputLayers, strToolName)

            'Check the result of step1
            If lErr = 20000 Then
            ElseIf lErr = 0 Then
            Else
                sRetMsg = "Error occurred in River/Reach Names tool!"
                GoTo EarlyReturn
            End If

            'Step2: Station
            Dim pLWStationSub As New clsMGeomLatWeirStations
            lErr = pLWStationSub.CalcLWStationsWk(ApConfigWork.pApProgMgr, pInputLayers, strToolName)

            'Check the result of step2
            If lErr = 20000 Then
            ElseIf lErr = 0 Then
            Else
                sRetMsg = "Error occurred in Stationing tool!"
                GoTo EarlyReturn
            End If

            'Step3: Elevations
            Dim pLWElevChild As New clsMGeomLatWeirElev
            ' Tiled terrain needs its own elevation routine, while TIN and DEM terrain share one.
            If Not GeoRasNetConfig.g_bIsTiledPrePro Then
                lErr = pLWElevChild.CalcLWElevationsWk(ApConfigWork.pApProgMgr, pInputLayers, strToolName)
            Else
                lErr = pLWElevChild.CalcLWElevationsWk4TerrainTiles(ApConfigWork.pApProgMgr, pInputLayers, strToolName)
            End If

            'Check the result of step3
            If lErr = 20000 Then
            ElseIf lErr = 0 Then
            Else
                sRetMsg = "Error occurred in Elevations tool!"
                GoTo EarlyReturn
            End If

            'Standard operation of the tool - end
            MsgBox("Batch process on Lateral Structures tools completed successfully!", , strToolName)

        End If

        Exit Sub
EarlyReturn:

        ' EarlyReturn has no Exit Sub, so after ApErrorHandler reports code 20003, control also
        ' falls into NextStep.
        Call GeoRasNetConfig.ApErrorHandler(20003, strToolName, sRetMsg)

NextStep:

        ' A stored error whose message is "20000" is treated as handled and shows nothing; any
        ' other stored error shows Err.Description; with no stored error, Err.Number and
        ' Err.Description are shown.
        If Not GeoRasNetConfig.g_oAppErr Is Nothing Then
            If Not GeoRasNetConfig.g_oAppErr.Message = CStr(20000) Then
                Dim sTypeOfProblem As String = Err.Description
                MsgBox(sTypeOfProblem, , strToolName)
            End If
        Else
            MsgBox(Err.Number & ", " & Err.Description, , strToolName)
        End If

    End Sub
#End Region

End Class
