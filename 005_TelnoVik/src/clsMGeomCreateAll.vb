Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports System.Runtime.InteropServices

''' <summary>
''' "Create All" item of the Create RAS Layers menu: runs the menu's create commands one after the
''' other, in the menu's order, each creating its layer as it does on its own.
''' </summary>
<ComClass(clsMGeomCreateAll.ClassId, clsMGeomCreateAll.InterfaceId, clsMGeomCreateAll.EventsId)> _
Public Class clsMGeomCreateAll
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand
#Region "COM GUIDs"
    Public Const ClassId As String = "FB62ECFD-C24C-40BE-A7B7-A3712723FB45"
    Public Const InterfaceId As String = "02EB9E8C-61BE-42FA-9462-35A465779CA1"
    Public Const EventsId As String = "58AC7209-5469-414D-9270-1B40AE5DCA63"
#End Region
    Private m_pApp As IApplication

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
        MyBase.m_caption = "Create All"
        MyBase.m_category = "GeoRasNet"
        MyBase.m_message = "Create All"
        MyBase.m_toolTip = "Create All"
        MyBase.m_name = "Create All"
    End Sub

    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try
            If TypeOf hook Is IMxApplication Then
                m_pApp = CType(hook, IApplication)
                GeoRasNetConfig.initConfig("GARNEMEX-GeoRAS.xml", False, "Ap", 0, "")
            End If
        Catch ex As Exception
            ApConfigBasic.ShowMsg("ApCommand creation failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning", False, -1L)
        End Try
    End Sub

    ''' <summary>
    ''' Each command gets this application as its hook and is clicked in turn; a command that
    ''' fails reports it itself, and the next one still runs.
    ''' </summary>
    Public Overrides Sub OnClick()
        Dim pCommands() As ESRI.ArcGIS.ADF.BaseClasses.BaseCommand = {New clsMGeomCreateStream, New clsMGeomCreateBanklines, _
            New clsMGeomCreateBankPts, New clsMGeomCreateFlowpaths, New clsMGeomCreateXScutlines, New clsMGeomCreateBridge, _
            New clsMGeomCreateIneff, New clsMGeomCreateBlocked, New clsMGeomCreateLanduse, New clsMGeomCreateLevees, _
            New clsMGeomCreateLeveePoints, New clsMGeomCreateInWeir, New clsMGeomCreateLatWeir, New clsMGeomCreateStoreArea, _
            New clsMGeomCreateStoreConn, New clsMGeomCreateTerrainTile, New clsMGeomCreateTerrainLines}
        GeoRasNetConfig.initConfig("GARNEMEX-GeoRAS.xml", False, "Ap", 0, "")
        For Each pCommand As ESRI.ArcGIS.ADF.BaseClasses.BaseCommand In pCommands
            Try
                pCommand.OnCreate(m_pApp)
                pCommand.OnClick()
            Catch ex As Exception
                ApConfigBasic.ShowMsg(pCommand.GetType.Name & ": " & ex.Message, MsgBoxStyle.Exclamation, "Create All", False, -1L)
            End Try
        Next
    End Sub
End Class
