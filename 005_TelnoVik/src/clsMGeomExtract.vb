' Provides an ArcMap command that exports GIS data through the frmXMLExport dialog. OnCreate keeps
' the application and document. Each click reloads the XML configuration if needed and insists the
' document is saved. It then fetches the editor, points the framework manager at the application
' and opens the dialog modally with help file, topic, application, document and focus map filled
' in. The dialog carries out the export; the command only prepares and shows it.
Imports System.Windows.Forms
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Editor
Imports ESRI.APWR.ApFramework
Imports ESRI.APWR.GISXDE.ArcGISCommunicator
''' <summary>
''' The GUIDs below fix the COM identity ArcMap registers; Reg and Unreg add and remove the class
''' from the ArcMap commands category.
''' </summary>
<ComClass(clsMGeomExtract.ClassId, clsMGeomExtract.InterfaceId, _
clsMGeomExtract.EventsId)> _
Public Class clsMGeomExtract
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand

#Region "COM GUIDs"
    Public Const ClassId As String = "393C2554-83B2-478D-ACB0-5313FA945FA4"
    Public Const InterfaceId As String = "0929DFCE-7BDA-402D-9CB9-6EED14B7A1A8"
    Public Const EventsId As String = "B3910490-24E0-4C67-86F2-5C275DDD5989"
#End Region

    Private m_pApp As IApplication
    Private m_pMXDoc As IMxDocument
    Private m_pMap As IMap
    Private GeoRasNetConfig As GeoRasNetConfig
    Private m_pEditor As IEditor
    Private m_sHelpTopic As String
    Private m_err As String
    Private m_lErr As Int32
    Private m_ApConfig As ApConfig
    Public Sub New()
        Try
            Me.m_caption = "Export RAS Data" 'localizable text
            'This is so we do not have to localized everything, categories should be localized!!!
            Me.m_category = "GeoRasNet"  'localizable text 
            Me.m_message = "Extract GIS Data"   'localizable text
            Me.m_toolTip = "Extract GIS Data"   'localizable text
            Me.m_name = "Extract GIS Data"   'unique id, non-localizable (e.g. "MyCategory_ArcMapCommand")       

            Me.m_name = "Extract GIS Data"   'unique id, non-localizable (e.g. "MyCategory_ArcMapCommand") 
            ' m_helpID is the context help number BaseCommand reports to ArcMap for this command.
            Me.m_helpID = 46
        Catch ex As Exception
            MsgBox("ApCommand construction failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning")
        Finally
        End Try
    End Sub


#Region "Component Category Registration"
    <ComRegisterFunction()> _
    Public Shared Sub Reg(ByVal regKey As String)
        MxCommands.Register(regKey)
    End Sub

    <ComUnregisterFunction()> _
    Public Shared Sub Unreg(ByVal regKey As String)
        MxCommands.Unregister(regKey)
    End Sub
#End Region

#Region "override members"
    ''' <summary>
    ''' Only an IMxApplication hook is stored; elsewhere m_pApp stays Nothing, and the click's Catch
    ''' reports the resulting error.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try
            If TypeOf hook Is IMxApplication Then
                m_pApp = hook
                m_pMXDoc = m_pApp.Document
                ' initialize export configuration
                Call GeoRasNetConfig.initConfig("GARNEMEX-GeoRAS.xml", False, "Ap", 0, "")
            End If

        Catch ex As Exception
            ApConfigBasic.ShowMsg("ApCommand creation failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning", False, -1)
        Finally
        End Try
    End Sub

    Public Overrides Sub OnClick()
        Try
            ' initialize export configuration only if not initialized already
            Call GeoRasNetConfig.initConfig("GARNEMEX-GeoRAS.xml", False, "Ap", 0, "")

            m_pMXDoc = m_pApp.Document
            m_pMap = m_pMXDoc.FocusMap

            'Check if document has made some changes and asks to save these changes before continuing
            Dim bOK As Boolean
            ' If the user leaves the document unsaved, IsDocumentSaved returns False and the click
            ' ends before the editor or dialog is touched.
            bOK = apProgMgr.pUtils.IsDocumentSaved(m_pApp, _
                    "Please save the ArcMap document before continuing.", _
                     m_toolTip, _
                     False)
            If bOK = True Then


                ' set editor
                m_pEditor = ApConfigWork.Editor


                ' Set ApConfig configuration (retrieve XML configuration)
                If GeoRasNetConfig.g_bXmlLoaded = False Then
                    GeoRasNetConfig.initConfig("GARNEMEX-GeoRAS.xml", False, "Ap", 0, "")
                End If

                ' When the framework manager exists, its pApp is set on every click, before the
                ' form is created.
                If pApProgMgr Is Nothing Then
                Else
                    ' set application object
                    pApProgMgr.pApp = m_pApp

                    ' Set help topic for exported geometry
                    m_sHelpTopic = pApProgMgr.GetFunctionParam(ApConfig.ConfigNodeName(""), "ExportGISData", pApProgMgr.GetResString(ApKeyConstants.apConfigHelpTopic), "", "")
                    ' An empty ExportGISData topic falls back to the caption "Export RAS Data".
                    m_sHelpTopic = IIf(m_sHelpTopic = "", Me.m_caption, m_sHelpTopic)

                    ' Using disposes the form when the block ends, also when Exit Sub leaves
                    ' because the dialog reports OK = False.
                    Using aForm As New frmXMLExport

                    ' set variables for help topic
                    aForm.FormHelpFile = GeoRasNetConfig.g_sHelpFileName
                    aForm.FormHelpTopic = m_sHelpTopic

                    ' set application
                    Dim pMxDocument As IMxDocument
                    pMxDocument = m_pApp.Document
                    aForm.FormApplication() = m_pApp
                    aForm.FormDocument = pMxDocument
                    aForm.FormMap = pMxDocument.FocusMap

                    ' ShowDialog blocks until the form closes, and only then is its OK flag read.
                    aForm.ShowDialog()
                    If aForm.OK = False Then Exit Sub
                    End Using
                End If
            End If

        Catch ex As Exception
            ApConfigBasic.ShowMsg("ApCommand activation failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning", False, -1)
        Finally
        End Try
    End Sub

    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            Return True
        End Get
    End Property

#End Region


End Class
