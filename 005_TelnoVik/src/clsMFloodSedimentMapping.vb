' An ArcMap command button for sediment mapping, exposed to COM so ArcMap can load it. OnCreate
' keeps the application and its document only when hosted by ArcMap, then loads the TelnoVik.xml
' settings. Each click loads the settings again, gets the current document and focus map, and
' stops unless the document has been saved. After that it only shows a message with the caption
' and the runtime type name.
Imports System.Runtime.InteropServices
Imports ESRI.APWR.ApFramework
Imports ESRI.APWR.GISXDE
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.SpatialAnalystTools
Imports ESRI.ArcGIS.SystemUI


''' <summary>
''' The three GUID constants below fix the COM class, interface and events identities, so changing
''' them registers this as a different command.
''' </summary>
<ComClass(clsMFloodSedimentMapping.ClassId, clsMFloodSedimentMapping.InterfaceId, clsMFloodSedimentMapping.EventsId)> _
Public Class clsMFloodSedimentMapping
    Inherits BaseCommand
    Public Const ClassId As String = "BB9A4BB5-24F9-4AB7-83EE-B2A3A107E231"
    Public Const InterfaceId As String = "11D77408-F657-4B04-B8E1-9113F3D428A2"
    Public Const EventsId As String = "F8B6EDDF-A2BB-4FF8-AC99-7B71FE5602AE"
    Private m_pApp As IApplication
    Private m_pMXDoc As ESRI.ArcGIS.ArcMapUI.IMxDocument
    Private m_pMap As IMap
    Private GeoRasNetConfig As GeoRasNetConfig
#Region "COM Registration Function(s)"
    ''' <summary>
    ''' COM registration calls this, and MxCommands files the class under the ArcMap commands
    ''' category so it appears in the Customize dialog.
    ''' </summary>
    <ComRegisterFunction()> _
    Public Shared Sub Reg(ByVal regKey As String)
        MxCommands.Register(regKey)
    End Sub

    <ComUnregisterFunction()> _
    Public Shared Sub Unreg(ByVal regKey As String)
        MxCommands.Unregister(regKey)
    End Sub
#End Region
    Public Sub New()
        Try
            MyBase.m_caption = "Sediment Mapping"
            MyBase.m_category = "GeoRasNet" 'localizable text 
            MyBase.m_message = "Sediment Mapping" 'localizable text
            MyBase.m_toolTip = "Sediment Mapping" 'localizable text
            MyBase.m_name = "Sediment Mapping" 'unique id, non-localizable
        Catch ex As Exception
            MsgBox("ApCommand construction failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning")
        Finally
        End Try
    End Sub
    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try
            ' Other hosts leave m_pApp as Nothing, so a later OnClick throws at m_pApp.Document
            ' and the Catch reports an activation failure.
            If TypeOf hook Is ESRI.ArcGIS.ArcMapUI.IMxApplication Then
                m_pApp = CType(hook, IApplication)
                m_pMXDoc = CType(m_pApp.Document, ESRI.ArcGIS.ArcMapUI.IMxDocument)
                GeoRasNetConfig.initConfig("TelnoVik.xml", False, "Ap", 0, "")
            End If

        Catch ex As Exception
            ApConfigBasic.ShowMsg("ApCommand creation failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning", False, -1L)
        Finally
        End Try
    End Sub
    Public Overrides Sub OnClick()
        Try
            GeoRasNetConfig.initConfig("TelnoVik.xml", False, "Ap", 0, "")
            ' The document and map are fetched again on each click, because the user may have
            ' opened another document since OnCreate.
            m_pMXDoc = CType(m_pApp.Document, ESRI.ArcGIS.ArcMapUI.IMxDocument)
            m_pMap = m_pMXDoc.FocusMap
            Dim blnDocSaved As Boolean = ApConfigWork.apProgMgr.pUtils.IsDocumentSaved(m_pApp,
                                               "Please save the ArcMap document before continuing.",
                                               m_toolTip,
                                               False)
            ' An unsaved document ends the click here, after IsDocumentSaved has been given the
            ' prompt text and the tooltip.
            If Not blnDocSaved Then
                Exit Sub
            End If
            ApConfigBasic.ShowMsg(m_caption & vbCrLf & MyBase.GetType().ToString(), MsgBoxStyle.OkOnly, "", False, -1L)
        Catch ex As Exception
            ApConfigBasic.ShowMsg("ApCommand activation failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning", False, -1L)
        Finally
        End Try
    End Sub
    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            ' The button stays enabled whatever the map or document state is.
            Return True
        End Get
    End Property
End Class
