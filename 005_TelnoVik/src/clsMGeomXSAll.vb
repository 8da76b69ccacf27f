Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.Carto
Imports System.Runtime.InteropServices

''' <summary>
''' "All" item of the XS Cut Line Attributes menu: one dialog (frmXSAll) for the stream, bank line,
''' flowpath, cross-section and terrain layers, then River/Reach Names, Stationing, Bank Stations,
''' Downstream Reach Lengths and Elevations run in that order on them.
''' </summary>
<ComClass(clsMGeomXSAll.ClassId, clsMGeomXSAll.InterfaceId, clsMGeomXSAll.EventsId)> _
Public Class clsMGeomXSAll
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand
#Region "COM GUIDs"
    Public Const ClassId As String = "58D5F00B-619C-4E21-ACEE-C9261F01B016"
    Public Const InterfaceId As String = "0E7674BC-5A32-4CAA-85EB-EFB0DC7818AC"
    Public Const EventsId As String = "5453B560-2A23-4410-B380-68A59FD526B5"
#End Region
    Private m_pApp As IApplication
    Private m_pMXDoc As IMxDocument
    Private m_pMap As IMap
    Private m_pEditor As IEditor
    Private m_sHelpTopic As String

#Region "COM Registration Function(s)"
    <ComRegisterFunction()> _
    Public Shared Sub Reg(ByVal regKey As String)
        ESRI.ArcGIS.ADF.CATIDs.MxCommands.Register(regKey)
    End Sub

    <ComUnregisterFunction()> _
    Public Shared Sub Unreg(ByVal regKey As String)
        ESRI.ArcGIS.ADF.CATIDs.MxCommands.Unregister(regKey)
    End Sub
#End Region

    Public Sub New()
        MyBase.m_caption = "All"
        MyBase.m_category = "GeoRasNet"
        MyBase.m_message = "All"
        MyBase.m_toolTip = "All"
        MyBase.m_name = "All"
    End Sub

    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try
            If TypeOf hook Is IMxApplication Then
                m_pApp = CType(hook, IApplication)
                m_pMXDoc = CType(m_pApp.Document, IMxDocument)
                GeoRasNetConfig.initConfig("GARNEMEX-GeoRAS.xml", False, "Ap", 0, "")
            End If
        Catch ex As Exception
            ApConfigBasic.ShowMsg("ApCommand creation failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning", False, -1L)
        End Try
    End Sub

    Public Overrides Sub OnClick()
        Try
            GeoRasNetConfig.initConfig("GARNEMEX-GeoRAS.xml", False, "Ap", 0, "")
            m_pMXDoc = CType(m_pApp.Document, IMxDocument)
            If Not ApConfigWork.apProgMgr.pUtils.IsDocumentSaved(m_pApp, "Please save the ArcMap document before continuing.", Me.m_toolTip, False) Then Exit Sub
            m_pEditor = ApConfigWork.Editor
            If ApConfigWork.pApProgMgr Is Nothing Then Exit Sub

            m_sHelpTopic = ApConfigWork.pApProgMgr.GetFunctionParam(ApConfig.ConfigNodeName(""), "XSCutLinesAll", _
                ApConfigWork.pApProgMgr.GetResString(ApConfigWork.ApKeyConstants.Key_Caption_Field), "", "")
            ' Falls back to the caption when the configuration gives no help topic.
            m_sHelpTopic = CStr(IIf(m_sHelpTopic = "", m_caption, m_sHelpTopic))

            ' Pending edits are saved or discarded first, because the tools open their own edits.
            If m_pEditor.EditState = esriEditState.esriStateEditing Then
                m_pEditor.StopEditing(MsgBox("Do you want to save edits?", vbYesNo, "All XS Cut Line Tools") = vbYes)
            End If

            XSAllWp(0, m_pApp)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "All XS Cut Line Tools")
        End Try
    End Sub

    ''' <summary>
    ''' Reloads the application, document, map and editor from the hook.
    ''' </summary>
    Private Sub Init(ByVal hook As Object)
        m_pApp = CType(hook, IApplication)
        m_pMXDoc = CType(m_pApp.Document, IMxDocument)
        m_pMap = m_pMXDoc.FocusMap
        m_pEditor = ApConfigWork.Editor
        If GeoRasNetConfig.g_bXmlLoaded = False Then GeoRasNetConfig.initConfig("GARNEMEX-GeoRAS.xml", False, "Ap", 0, "")
    End Sub

    ''' <summary>
    ''' Takes the stream centerline, bank lines, flowpaths, cross sections, the terrain (TIN, DEM or
    ''' tiles, as the preprocessing setup says) and the cross-section profile output in frmXSAll,
    ''' then runs the five cross-section tools on them. 20000 (cancelled) lets the batch go on; any
    ''' other nonzero result stops it.
    ''' </summary>
    Public Sub XSAllWp(ByVal isilent As Integer, ByVal pApp As IApplication)
        Dim sRes As String = ""
        Dim sErrDesc As String
        Dim ishown As Integer
        Const ApplicationName As String = "All XS Cut Line Tools"
        On Error GoTo EndCommand
        Call Init(pApp)
        If ApConfigWork.pApProgMgr Is Nothing Then
            MsgBox("ApFramework is not loaded, load the framework and try again!")
            Exit Sub
        End If
        Call MiscUtil.GetPreProTerrainOptions()

        ' One entry per layer, in the order of the dialog: stream, bank lines, flowpaths, cross
        ' sections, terrain, cross-section profiles.
        Dim sTerrain As String = IIf(GeoRasNetConfig.g_bIsTiledPrePro, "TerrainTiles", IIf(GeoRasNetConfig.g_bIsTINPrePro, "TerrainTin", "TerrainDEM"))
        Dim sTerrainType As String = IIf(GeoRasNetConfig.g_bIsTiledPrePro, "0", IIf(GeoRasNetConfig.g_bIsTINPrePro, "4", "1"))
        Dim sTerrainShape As String = IIf(GeoRasNetConfig.g_bIsTiledPrePro, "4", "7")
        Dim sTerrainDesc As String = IIf(GeoRasNetConfig.g_bIsTiledPrePro, "Terrain Tiles", IIf(GeoRasNetConfig.g_bIsTINPrePro, "Terrain TIN", "Terrain DEM"))
        Dim layerParams As ArrayList = MiscUtil.Layers2ArrayList("Stream2d,BankLines,Flowpaths,XSCutLines," & sTerrain & ",XSCutLines3D", "1,1,1,1,1,0", "0,0,0,0,0,8", _
            "0,0,0,0," & sTerrainType & ",0", "3,3,3,3," & sTerrainShape & ",3", "", "", "River,Banks,Flowpaths,XSCutLines," & sTerrain & ",XSCutLines3D", _
            "Stream Centerline, Bank Lines, Flowpath Lines, XS Cut Lines, " & sTerrainDesc & ", XS Cutlines Profiles", _
            "StreamCenterline, Banks, Flowpaths, XSCutLines, " & sTerrain & ", XSCutLines3D")
        Dim commandParams As ArrayList = MiscUtil.Params2ArrayList(ApplicationName, GeoRasNetConfig.g_sHelpFileName, m_sHelpTopic, CStr(isilent), _
            ApConfigWork.pApProgMgr.GetElementName(ApConfigWork.pApProgMgr.pMxDoc.FocusMap), ApConfig.ConfigNodeName(""))

        ' The fields of the five tools.
        Dim args As New Collection
        With args
            .Add("Stream2d, RiverCode, 1, 4, 16, 0, 0, RiverCode, River, RiverCode")
            .Add("Stream2d, ReachCode, 1, 4, 16, 0, 0, ReachCode, Reach, ReachCode")
            .Add("Stream2d, FromSta, 1, 2, 13, 4, 1, FromSta, FromSta, FromSta")
            .Add("Stream2d, ToSta, 1, 2, 13, 4, 1, ToSta, ToSta, ToSta")
            .Add("XSCutLines, HydroID, 1, 1, 8, 0, 0, HydroID, HydroID, HydroID")
            .Add("XSCutLines, RiverCode, 0, 4, 16, 0, 0, RiverCode, River, RiverCode")
            .Add("XSCutLines, ReachCode, 0, 4, 16, 0, 0, ReachCode, Reach, ReachCode")
            .Add("XSCutLines, ProfileM, 0, 2, 13, 4, 0, ProfileM, Station, ProfileM")
            .Add("XSCutLines, LeftBank, 0, 2, 7, 5, 0, LeftBank, LeftBank, LeftBank")
            .Add("XSCutLines, RightBank, 0, 2, 7, 5, 0, RightBank, RightBank, RightBank")
            .Add("XSCutLines, LLength, 0, 2, 10, 3, 0, LLength, LLength, LLength")
            .Add("XSCutLines, RLength, 0, 2, 10, 3, 0, RLength, RLength, RLength")
            .Add("XSCutLines, ChLength, 0, 2, 10, 3, 0, ChLength, ChLength, ChLength")
            .Add("Flowpaths, LineType, 1, 4, 7, 0, 0, LineType, LineType, LineType")
            .Add("XSCutLines3D, XS2DID, 0, 1, 8, 1, 0, XS2DID, XS2DID, XS2DID")
            If GeoRasNetConfig.g_bIsTiledPrePro Then
                .Add("TerrainTiles, HydroID, 0, 1, 8, 0, 0, HydroID, HydroID, HydroID")
                .Add("TerrainTiles, TerrainType, 1, 0, 1, 0, 0, TerrainType, TerrainType, TerrainType")
                .Add("TerrainTiles, TileName, 1, 4, 32, 0, 0, TileName, TileName, TileName")
                .Add("TerrainTiles, TileDirectory, 1, 4, 200, 0, 0, TileDirectory, TileDirectory, TileDirectory")
            End If
        End With

        Dim dlgHelper As New frmXSAll
        dlgHelper.m_sHelpFileName = GeoRasNetConfig.g_sHelpFileName
        dlgHelper.m_sHelpTopic = m_sHelpTopic
        Dim pAppRes As dCollection = MiscUtil.GetApLayersByWrapper(ApConfigWork.pApProgMgr, layerParams, commandParams, args, dlgHelper, Nothing)
        If pAppRes Is Nothing Then
            sRes = "Problem with input themes.  Operation cancelled!"
            GoTo ErrHandler
        End If
        ' Key "0" holds the layers and key "1" the error object.
        Dim pAppLayers As ApLayers = CType(pAppRes.GetValue(CStr(0)), ApLayers)
        If pAppLayers Is Nothing Then
            GeoRasNetConfig.g_oAppErr = CType(pAppRes.GetValue(CStr(1)), ApError)
            If Not GeoRasNetConfig.g_oAppErr Is Nothing AndAlso GeoRasNetConfig.g_oAppErr.Message <> CStr(20000) Then
                MsgBox(GeoRasNetConfig.g_oAppErr.ToString() & " Problem with input themes.  Operation cancelled!", vbOKOnly, ApplicationName)
            End If
            Exit Sub
        End If

        ishown = New clsMGeomXSRiverNames().CalcXSRiverReachIDWk(ApConfigWork.pApProgMgr, pAppLayers, ApplicationName)
        If ishown <> 20000 AndAlso ishown <> 0 Then
            sRes = "Error occurred in River/Reach Names tool!"
            GoTo ErrHandler
        End If
        ishown = New clsMGeomXSStations().CalcXSStationsWk(ApConfigWork.pApProgMgr, pAppLayers, ApplicationName)
        If ishown <> 20000 AndAlso ishown <> 0 Then
            sRes = "Error occurred in Stationing tool!"
            GoTo ErrHandler
        End If
        ishown = New clsMGeomXSBanks().CalcXSBankStationsWk(ApConfigWork.pApProgMgr, pAppLayers, ApplicationName)
        If ishown <> 20000 AndAlso ishown <> 0 Then
            sRes = "Error occurred in Bank Stations tool!"
            GoTo ErrHandler
        End If
        ishown = New clsMGeomXSReachLengths().CalcXSReachLengthsWk(ApConfigWork.pApProgMgr, pAppLayers, ApplicationName)
        If ishown <> 20000 AndAlso ishown <> 0 Then
            sRes = "Error occurred in Downstream Reach Lengths tool!"
            GoTo ErrHandler
        End If
        ishown = New clsMGeomXSElev().CalcXSElevationsWk(ApConfigWork.pApProgMgr, pAppLayers, ApplicationName)
        If ishown <> 20000 AndAlso ishown <> 0 Then
            sRes = "Error occurred in Elevations tool!"
            GoTo ErrHandler
        End If
        MsgBox("Batch process on XS cut line tools completed successfully!", , ApplicationName)
        Exit Sub
ErrHandler:
        GeoRasNetConfig.ApErrorHandler(20003, ApplicationName, sRes)
EndCommand:
        If Not GeoRasNetConfig.g_oAppErr Is Nothing Then
            ' "20000" is the cancel code of the dialog.
            If GeoRasNetConfig.g_oAppErr.Message <> CStr(20000) Then
                sErrDesc = Err.Description
                MsgBox(sErrDesc, vbOKOnly, ApplicationName)
            End If
        Else
            MsgBox(CStr(Err.Number) & ", " & Err.Description, vbOKOnly, ApplicationName)
        End If
    End Sub
End Class
