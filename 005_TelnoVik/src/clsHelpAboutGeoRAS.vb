' ArcMap command that shows the product's About message. OnCreate keeps the application and
' document and initialises the configuration. OnClick initialises it again, reads the focus map
' and shows the version text only after the document-saved check passes. Errors in either step are
' reported through ApConfigBasic.ShowMsg.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports Microsoft.VisualBasic
Imports System
Imports System.Drawing
Imports System.Windows.Forms
Imports System.Runtime.InteropServices
Imports System.ComponentModel
Imports ESRI.ArcGIS
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Output
Imports ESRI.ArcGIS.AnalysisTools
Imports ESRI.ArcGIS.ConversionTools
Imports ESRI.ArcGIS.DataManagementTools
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geoprocessor
Imports ESRI.ArcGIS.GeoprocessingUI
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.SpatialAnalyst

Imports ESRI.APWR.ApFramework
Imports ESRI.APWR.ApFramework.ApEnum
Imports ESRI.APWR.ApFramework.ApDataStruct
<ComClass(clsHelpAboutGeoRAS.ClassId, clsHelpAboutGeoRAS.InterfaceId, clsHelpAboutGeoRAS.EventsId)> _
Public Class clsHelpAboutGeoRAS
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand
#Region "COM GUIDs"
    Public Const ClassId As String = "F176BFC2-474B-43C8-92DE-945EEF7D40F8"
    Public Const InterfaceId As String = "CD68FC44-AD74-43B7-995F-03645E1CC92B"
    Public Const EventsId As String = "42DAD1B6-634A-4B22-9AE9-0F539B3B10CC"
#End Region

    Private m_pApp As IApplication
    Private m_pMXDoc As IMxDocument
    Private m_pMap As IMap
    Private GeoRasNetConfig As GeoRasNetConfig


#Region " Component Category Registration "
    ''' <summary>
    ''' Run by COM registration with the registry key; adds the class to ArcMap's MxCommands
    ''' component category so ArcMap offers it as a command, and Unreg removes that entry.
    ''' </summary>
    <ComRegisterFunction()> Public Shared Sub Reg(ByVal regKey As String)
        ESRI.ArcGIS.ADF.CATIDs.MxCommands.Register(regKey)
    End Sub

    <ComUnregisterFunction()> Public Shared Sub Unreg(ByVal regKey As String)
        ESRI.ArcGIS.ADF.CATIDs.MxCommands.Unregister(regKey)
    End Sub
#End Region

    ''' <summary>
    ''' The same About label fills every text; m_toolTip is also passed to the save check in
    ''' OnClick.
    ''' </summary>
    Public Sub New()
        Try
            m_caption = "About GARNEMEX-GeoRAS"
            m_category = "GeoRasNet"
            m_message = "About GARNEMEX-GeoRAS"
            m_toolTip = "About GARNEMEX-GeoRAS"
            m_name = "About GARNEMEX-GeoRAS"
        Catch ex As Exception
            MsgBox("ApCommand construction failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning")
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Keeps the application only for an ArcMap application hook; OnClick reads m_pApp set here.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try
            'Get the IApplication object from the hook
            If TypeOf hook Is IMxApplication Then
                m_pApp = hook
                m_pMXDoc = m_pApp.Document
                GeoRasNetConfig.initConfig("GARNEMEX-GeoRAS.xml", False, "Ap", 0, "")
            End If
        Catch ex As Exception
            'Typically this exception indicates inability to create the command
            ApConfigBasic.ShowMsg("ApCommand creation failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning", False, -1)
        Finally
        End Try
    End Sub

    Public Overrides Sub OnClick()
        Try
            GeoRasNetConfig.initConfig("GARNEMEX-GeoRAS.xml", False, "Ap", 0, "")
            m_pMXDoc = m_pApp.Document
            m_pMap = m_pMXDoc.FocusMap

            Dim bResult As Boolean
            ' IsDocumentSaved gets the application, the prompt text, the tooltip and False; a
            ' False result ends the click without the About message.
            bResult = ApConfigWork.apProgMgr.pUtils.IsDocumentSaved(m_pApp, "Please save the ArcMap document before continuing.", m_toolTip, False)

            If bResult = False Then
                Exit Sub
            End If

            ' The version text is a fixed string and is not read from the configuration.
            MsgBox("This is GARNEMEX-GeoRAS 10.5 for ArcGIS 10.5", MsgBoxStyle.OkOnly, "GARNEMEX-GeoRAS")

            Exit Sub
        Catch ex As Exception
            ApConfigBasic.ShowMsg("ApCommand activation failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning", False, -1)
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Returns True in every state, so the command is never greyed out.
    ''' </summary>
    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            Return True
        End Get
    End Property

End Class
