' Provides an ArcMap command that opens the product web page in the default browser. OnCreate
' stores the hosting ArcMap application. Each OnClick repeats the configuration call, refreshes
' the document and focus map from that application, and then passes the page address to the shell.
Option Explicit On

Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.APWR.ApFramework
Imports System.Runtime.InteropServices

<ComClass(clsHelpGeoRASOnWeb.ClassId, clsHelpGeoRASOnWeb.InterfaceId, clsHelpGeoRASOnWeb.EventsId)> _
Public Class clsHelpGeoRASOnWeb
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand

#Region "Guids"
    ''' <summary>
    ''' These must not change, because a new ClassId registers a different COM class.
    ''' </summary>
    Public Const ClassId As String = "2281490D-ECBE-4C3D-9BEB-8D1FDD246493"
    Public Const InterfaceId As String = "E19056BB-E8FD-4E24-A936-8A4B70EF402D"
    Public Const EventsId As String = "0FFF7772-EBC4-40A1-BE15-23F09F4DBA2D"
#End Region

    Private m_pApp As IApplication
    Private m_pMXDoc As IMxDocument
    Private m_pMap As ESRI.ArcGIS.Carto.IMap
    Private GeoRasNetConfig As GeoRasNetConfig

    Private Const m_sURL As String = "http://www.riverstudio.example/software/riveranalysis.html"

    Public Sub New()
        Try
            'Change the caption parameters to your desire
            m_caption = "TelnoVik on Web"
            m_category = "GeoRasNet"
            m_message = "TelnoVik on Web"
            m_toolTip = "TelnoVik on Web"
            m_name = "TelnoVik on Web"

        Catch ex As Exception
            MsgBox("ApCommand construction failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning")
        Finally
        End Try
    End Sub

#Region "COM Registration Function(s)"
    ''' <summary>
    ''' COM registration hooks that add the class to the ArcMap commands category and remove it
    ''' again.
    ''' </summary>
    <ComRegisterFunction()> _
    Public Shared Sub Reg(ByVal regKey As String)
        'Register 
        MxCommands.Register(regKey)
    End Sub

    <ComUnregisterFunction()> _
    Public Shared Sub Unreg(ByVal regKey As String)
        'Unregister
        MxCommands.Unregister(regKey)
    End Sub
#End Region

    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try

            ' With a non-ArcMap hook, m_pApp stays Nothing, and OnClick's first use of it throws.
            If Not (TypeOf hook Is IMxApplication) Then
                Exit Sub
            End If
            m_pApp = hook
            m_pMXDoc = m_pApp.Document
            GeoRasNetConfig.initConfig("TelnoVik.xml", False, "Ap", 0, "")

        Catch ex As Exception
            ApConfigBasic.ShowMsg("ApCommand creation failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning", False, -1)
        Finally
        End Try
    End Sub

    Public Overrides Sub OnClick()
        Try

            GeoRasNetConfig.initConfig("TelnoVik.xml", False, "Ap", 0, "")

            m_pMXDoc = m_pApp.Document
            m_pMap = m_pMXDoc.FocusMap
            ' Process.Start with a web address launches the system's default browser. The empty
            ' catch below means any failure, including an unset m_pApp, ends the click without a
            ' message.
            System.Diagnostics.Process.Start(m_sURL)

        Catch ex As Exception
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Returns True unconditionally, so the command is always clickable.
    ''' </summary>
    Public Overloads Overrides ReadOnly Property Enabled() As Boolean
        Get
            Return True
        End Get
    End Property
End Class
