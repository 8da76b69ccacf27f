' Provides an ArcMap command that opens the frmRemoveAnalysis dialog modally. OnCreate captures
' the application and loads the project XML configuration. OnClick reloads that configuration,
' requires a saved document, resolves a help topic, and hands the application and help details to
' the form before showing it. The form is disposed in a Finally block whatever happens while it is
' shown.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.DataManagementTools
Imports ESRI.ArcGIS.Geoprocessor
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.APWR.ApFramework

Imports System.Data.OleDb
Imports ESRI.ArcGIS.DataSourcesGDB

<ComClass(clsMFlooddUtilRemoveAnalysis.ClassId, clsMFlooddUtilRemoveAnalysis.InterfaceId, clsMFlooddUtilRemoveAnalysis.EventsId)> _
Public Class clsMFlooddUtilRemoveAnalysis
    Inherits BaseCommand

#Region "Class Constant"
#Region "COM Registration Function(s)"
    <ComRegisterFunction()> _
    Public Shared Sub Reg(ByVal regKey As String)
        MxCommands.Register(regKey)
    End Sub

    <ComUnregisterFunction()> _
    Public Shared Sub Unreg(ByVal regKey As String)
        MxCommands.Unregister(regKey)
    End Sub
#End Region

    Public Const ClassId As String = "E62C8DD7-0CE1-4F23-9C55-C34302E3508C"
    Public Const InterfaceId As String = "E27D7CE0-0059-42E3-B4E1-39710E600298"
    Public Const EventsId As String = "19C5B5FA-C7C0-47AF-80C3-6FDAB9AF3BBE"
#End Region

#Region "Class instance declarations"
    Private m_pApp As IApplication
    Private m_pMXDoc As IMxDocument
    Private m_pMap As IMap
    Private GeoRasNetConfig As GeoRasNetConfig
    Private m_sHelpTopic As String
    ''' <summary>
    ''' Lives only for the duration of one OnClick; the Finally block disposes and clears it.
    ''' </summary>
    Private m_pForm As frmRemoveAnalysis
#End Region

    Public Sub New()
        MyBase.New()

        Try
            m_caption = "Delete Analysis"
            m_category = "GeoRasNet"
            m_message = "Delete Analysis"
            m_toolTip = "Delete Analysis"

            ' Is there a way to read this string from the Resource file?
            m_name = "Delete Analysis"
            ' The help file is read from the configuration at construction, before OnCreate has
            ' run initConfig, so it holds whatever value the configuration has at that moment.
            ' OnClick passes the file to the form again after reloading.
            m_helpID = 47
            m_helpFile = GeoRasNetConfig.g_sHelpFileName

        Catch ex As Exception
            MsgBox("ApCommand construction failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning")
        End Try

    End Sub

    '-----------------------------------------------------
    '  PURPOSE: Initializes the command and its associated
    '           handles.
    '-----------------------------------------------------
    Public Overrides Sub OnCreate(ByVal hook As Object)

        Try

            ' Determine what kind of hook it is. 
            '
            If TypeOf hook Is IMxApplication Then

                ' Any other hook type leaves m_pApp unset, and OnClick then fails into its catch
                ' block.
                m_pApp = hook
                m_pMXDoc = CType(m_pApp.Document, IMxDocument)

                GeoRasNetConfig.initConfig("GARNEMEX-GeoRAS.xml", False, "Ap", 0, "")
            End If

        Catch ex As Exception
            ApConfigBasic.ShowMsg("ApCommand creation failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning", False, -1)
        End Try

    End Sub

    '-----------------------------------------------------
    '  PURPOSE: Occurs when this command is clicked
    '-----------------------------------------------------
    Public Overrides Sub OnClick()

        Try
            'Try to reinitialized config first
            GeoRasNetConfig.initConfig("GARNEMEX-GeoRAS.xml", False, "Ap", 0, "")

            m_pMXDoc = CType(m_pApp.Document, IMxDocument)
            m_pMap = m_pMXDoc.FocusMap

            ' Check if document is saved
            Dim bOK As Boolean
            bOK = ApConfigWork.apProgMgr.pUtils.IsDocumentSaved(m_pApp, "Please save the ArcMap document before continuing.", m_toolTip, False)
            If Not bOK Then Exit Sub

            ' Makes one more load attempt when the configuration reports its XML as not loaded.
            If Not GeoRasNetConfig.g_bXmlLoaded Then GeoRasNetConfig.initConfig("GARNEMEX-GeoRAS.xml", False, "Ap", 0, "")

            ' Reads the topic from the RASPostProcessSetup function parameters; an empty result
            ' falls back to the caption, so the form always receives a topic.
            m_sHelpTopic = ApConfigWork.pApProgMgr.GetFunctionParam(ApConfig.ConfigNodeName(""), "RASPostProcessSetup", ApConfigWork.pApProgMgr.GetResString(ApConfigWork.ApKeyConstants.apLabel), "", "")

            m_sHelpTopic = IIf(m_sHelpTopic = "", m_caption, m_sHelpTopic)

            m_pForm = New frmRemoveAnalysis

            m_pForm.MyApp = m_pApp

            m_pForm.FormHelpFilename = GeoRasNetConfig.g_sHelpFileName
            m_pForm.FormHelpTopic = m_sHelpTopic

            ' Blocks until the user closes the dialog; all further work happens inside the form.
            m_pForm.ShowDialog()

        Catch ex As Exception
            ' Catches any failure from the configuration, form creation or the dialog and shows
            ' the error text.
            MsgBox("Error in TelnoVik::clsMFloodLayerSetup" & vbCrLf & Err.Description)
        Finally
            If Not m_pForm Is Nothing Then
                m_pForm.Dispose()
                m_pForm = Nothing
            End If
        End Try

    End Sub

    '-----------------------------------------------------
    '  PURPOSE: Occurs when this command is updated 
    '-----------------------------------------------------
    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            ' Always enabled; the saved-document check in OnClick is the only gate before the
            ' dialog opens.
            Return True
        End Get
    End Property

End Class
