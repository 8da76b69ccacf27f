Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.Carto
Imports System.Runtime.InteropServices

''' <summary>
''' "All" item of the Stream Centerline Attributes menu: one dialog (frmStreamAll) for the stream
''' and terrain layers, then Topology, Lengths/Stations and Elevations run in that order on them.
''' </summary>
<ComClass(clsMGeomStreamAll.ClassId, clsMGeomStreamAll.InterfaceId, clsMGeomStreamAll.EventsId)> _
Public Class clsMGeomStreamAll
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand
#Region "COM GUIDs"
    Public Const ClassId As String = "FC817DCD-832F-4CE0-8A7C-5C37AB255720"
    Public Const InterfaceId As String = "5B056B97-4283-4514-BEB7-7B622ACBF722"
    Public Const EventsId As String = "1C138502-ADFA-4EE9-957B-863D39D04388"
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

            m_sHelpTopic = ApConfigWork.pApProgMgr.GetFunctionParam(ApConfig.ConfigNodeName(""), "StreamCenterlineAll", _
                ApConfigWork.pApProgMgr.GetResString(ApConfigWork.ApKeyConstants.Key_Caption_Field), "", "")
            ' Falls back to the caption when the configuration gives no help topic.
            m_sHelpTopic = CStr(IIf(m_sHelpTopic = "", m_caption, m_sHelpTopic))

            ' Pending edits are saved or discarded first, because the tools open their own edits.
            If m_pEditor.EditState = esriEditState.esriStateEditing Then
                m_pEditor.StopEditing(MsgBox("Do you want to save edits?", vbYesNo, "All Stream Tools") = vbYes)
            End If

            StreamAllWp(0, m_pApp)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "All Stream Tools")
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
    ''' Takes the stream centerline, the terrain (TIN, DEM or tiles, as the preprocessing setup
    ''' says) and the stream profile output in frmStreamAll, then runs Topology, Lengths/Stations
    ''' and Elevations on them. 20000 (cancelled) lets the batch go on; any other nonzero result
    ''' stops it.
    ''' </summary>
    Public Sub StreamAllWp(ByVal isilent As Integer, ByVal pApp As IApplication)
        Dim sRes As String = ""
        Dim sErrDesc As String
        Dim ishown As Integer
        Const ApplicationName As String = "All Stream Tools"
        On Error GoTo EndCommand
        Call Init(pApp)
        If ApConfigWork.pApProgMgr Is Nothing Then
            MsgBox("ApFramework is not loaded, load the framework and try again!")
            Exit Sub
        End If
        Call MiscUtil.GetPreProTerrainOptions()

        ' One entry per layer, in the order stream, terrain, stream profiles.
        Dim sTerrain As String = IIf(GeoRasNetConfig.g_bIsTiledPrePro, "TerrainTiles", IIf(GeoRasNetConfig.g_bIsTINPrePro, "TerrainTin", "TerrainDEM"))
        Dim sTerrainType As String = IIf(GeoRasNetConfig.g_bIsTiledPrePro, "0", IIf(GeoRasNetConfig.g_bIsTINPrePro, "4", "1"))
        Dim sTerrainShape As String = IIf(GeoRasNetConfig.g_bIsTiledPrePro, "4", "7")
        Dim sTerrainDesc As String = IIf(GeoRasNetConfig.g_bIsTiledPrePro, "Terrain Tiles", IIf(GeoRasNetConfig.g_bIsTINPrePro, "Terrain TIN", "Terrain DEM"))
        Dim layerParams As ArrayList = MiscUtil.Layers2ArrayList("Stream2d," & sTerrain & ",Stream3d", "1,1,0", "0,0,8", _
            "0," & sTerrainType & ",0", "3," & sTerrainShape & ",3", "", "", "River," & sTerrain & ",Stream3d", _
            "Stream Centerline, " & sTerrainDesc & ", Stream Profiles", "StreamCenterline, " & sTerrain & ", StreamProfile")
        Dim commandParams As ArrayList = MiscUtil.Params2ArrayList(ApplicationName, GeoRasNetConfig.g_sHelpFileName, m_sHelpTopic, CStr(isilent), _
            ApConfigWork.pApProgMgr.GetElementName(ApConfigWork.pApProgMgr.pMxDoc.FocusMap), ApConfig.ConfigNodeName(""))

        ' The fields of the three tools.
        Dim args As New Collection
        With args
            .Add("Stream2d, HydroID, 1, 1, 8, 0, 0, HydroID, HydroID, HydroID")
            .Add("Stream2d, FromNode, 0, 0, 5, 0, 1, FromNode, FromNode, FromNode")
            .Add("Stream2d, ToNode, 0, 0, 5, 0, 1, ToNode, ToNode, ToNode")
            .Add("Stream2d, RiverCode, 1, 4, 16, 0, 0, RiverCode, River, RiverCode")
            .Add("Stream2d, ReachCode, 1, 4, 16, 0, 0, ReachCode, Reach, ReachCode")
            .Add("Stream2d, FromSta, 0, 2, 13, 4, 1, FromSta, FromSta, FromSta")
            .Add("Stream2d, ToSta, 0, 2, 13, 4, 1, ToSta, ToSta, ToSta")
            .Add("Stream2d, ArcLength, 0, 2, 10, 3, 1, ArcLength, ArcLength, ArcLength")
            .Add("Stream3d, Riv2DID, 0, 1, 8, 1, 0, Riv2DID, Riv2DID, Riv2DID")
            If GeoRasNetConfig.g_bIsTiledPrePro Then
                .Add("TerrainTiles, HydroID, 0, 1, 8, 0, 0, HydroID, HydroID, HydroID")
                .Add("TerrainTiles, TerrainType, 1, 0, 1, 0, 0, TerrainType, TerrainType, TerrainType")
                .Add("TerrainTiles, TileName, 1, 4, 32, 0, 0, TileName, TileName, TileName")
                .Add("TerrainTiles, TileDirectory, 1, 4, 200, 0, 0, TileDirectory, TileDirectory, TileDirectory")
            End If
        End With

        Dim dlgHelper As New frmStreamAll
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

        ishown = New clsMGeomStreamTopology().GenerateFNodeTNodeWk(ApConfigWork.pApProgMgr, pAppLayers, ApplicationName)
        If ishown <> 20000 AndAlso ishown <> 0 Then
            sRes = "Error occurred in Topology tool!"
            GoTo ErrHandler
        End If
        ishown = New clsMGeomStreamLengths().CalcLengthStationsWk(ApConfigWork.pApProgMgr, pAppLayers, ApplicationName)
        If ishown <> 20000 AndAlso ishown <> 0 Then
            sRes = "Error occurred in Lengths/Stations tool!"
            GoTo ErrHandler
        End If
        ' Tiled terrain has its own elevation routine.
        Dim CalcElev As New clsMGeomStreamElev
        If Not GeoRasNetConfig.g_bIsTiledPrePro Then
            ishown = CalcElev.CalcRiverElevationsWk(ApConfigWork.pApProgMgr, pAppLayers, ApplicationName)
        Else
            ishown = CalcElev.CalcRiverElevationsWk4TerrainTiles(ApConfigWork.pApProgMgr, pAppLayers, ApplicationName)
        End If
        If ishown <> 20000 AndAlso ishown <> 0 Then
            sRes = "Error occurred in Elevations tool!"
            GoTo ErrHandler
        End If
        MsgBox("Batch process on stream centerline tools completed successfully!", , ApplicationName)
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
