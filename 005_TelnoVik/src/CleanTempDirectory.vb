' ArcMap toolbar command in the GeoRasNet category whose click only tells the user the 2D
' animation tool is deprecated and points to ArcMap's own animation tool. OnCreate stores the
' application and document, but OnClick reads neither.
Option Strict Off
Option Explicit On

Imports Microsoft.VisualBasic
Imports System
Imports System.Windows.Forms
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.ConversionTools
Imports ESRI.ArcGIS.ADF
Imports System.Runtime.InteropServices

<ComClass(CleanTempDirectory.ClassId, CleanTempDirectory.InterfaceId, CleanTempDirectory.EventsId)> _
Public Class CleanTempDirectory
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand

#Region "COM GUIDs"
    ''' <summary>
    ''' COM identities used by the ComClass attribute; changing them makes COM see a new component.
    ''' </summary>
    Public Const ClassId As String = "9f303c47-40a1-4e11-8cd4-24ca355de995"
    Public Const InterfaceId As String = "00951ec7-ae2e-4649-8040-6b83951c5b75"
    Public Const EventsId As String = "20abea65-ebfc-49db-8646-b4c8d6dad548"
#End Region

    Private m_pApp As IApplication
    Private m_pMXDoc As IMxDocument
    Private m_pMap As IMap
    Private m_pApConfigGARNEMEXGeoEFM As GeoRasNetConfig

    ''' <summary>
    ''' Caption, message, tooltip and name all read "2D Animation", so ArcMap lists the command
    ''' under that label rather than the class name.
    ''' </summary>
    Public Sub New()
        Try
            m_caption = "2D Animation"
            m_category = "GeoRasNet"
            m_message = "2D Animation"
            m_toolTip = "2D Animation"
            m_name = "2D Animation"
        Catch ex As Exception
            MsgBox("ApCommand construction failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning")
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' The application and document are kept only for an ArcMap application hook; errors are
    ''' swallowed so they do not reach ArcMap.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try
            'Get the IApplication object from the hook
            If TypeOf hook Is IMxApplication Then
                m_pApp = hook
                m_pMXDoc = m_pApp.Document
            End If
        Catch ex As Exception
            'Typically this exception indicates inability to create the command
        Finally
        End Try
    End Sub
    Public Overrides Sub OnClick()
        Try
            MsgBox("The 2D Animation tool has been deprecated." & vbLf &
                   "Please use ArcMap's animation tool to create movies.",
                   MsgBoxStyle.OkOnly,
                   "GARNEMEX-GeoRAS")
        Catch ex As Exception
        Finally
        End Try
    End Sub
    ''' <summary>
    ''' Always enabled, so the notice can be shown in any document state.
    ''' </summary>
    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            Return True
        End Get
    End Property
End Class
