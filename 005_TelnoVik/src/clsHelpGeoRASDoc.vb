' Provides an ArcMap toolbar command that opens the TelnoVik PDF manual. OnCreate keeps the ArcMap
' application that hosts the command. OnClick later reads that application's current document,
' turns the application path into a doc folder path, and hands the PDF to the shell if the file
' exists. The constructor only fills the caption, category and tooltip fields that the base
' command displays.
Option Explicit On

Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.APWR.ApFramework
Imports System.Runtime.InteropServices
Imports System.Windows.Forms

''' <summary>
''' ClassId must not change, because a new value registers a different
''' COM class and drops the command from existing toolbars.
''' </summary>
<ComClass(clsHelpGeoRASDoc.ClassId, clsHelpGeoRASDoc.InterfaceId, clsHelpGeoRASDoc.EventsId)> _
Public Class clsHelpGeoRASDoc
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand

#Region "Guids"
    Public Const ClassId As String = "9CBBA63A-5455-4310-8001-A3CD762CABC9"
    Public Const InterfaceId As String = "0693692D-DB0F-46EC-9427-C933FB8BA0CF"
    Public Const EventsId As String = "0DE3DC19-550D-48E7-AEC7-5BC580728E33"
#End Region

    Private m_pApp As IApplication
    Private m_pMXDoc As IMxDocument
    Private m_pMap As ESRI.ArcGIS.Carto.IMap
    Private GeoRasNetConfig As GeoRasNetConfig

    Private Const m_sHelpFile As String = "TelnoVik 10 for ArcGIS 10.pdf"

    Public Sub New()
        Try
            'Change the caption parameters to your desire
            m_caption = "TelnoVik Help"
            m_category = "GeoRasNet"
            m_message = "TelnoVik Help"
            m_toolTip = "TelnoVik Help"
            m_name = "TelnoVik Help"

        Catch ex As Exception
            MsgBox("ApCommand construction failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning")
        Finally
        End Try
    End Sub

#Region "COM Registration Function(s)"
    ''' <summary>
    ''' Called during COM registration to place the class in the ArcMap commands category, which
    ''' lets users add it to toolbars; Unreg below removes it from that category again.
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

            ' Any hook other than an ArcMap application leaves m_pApp unset, so a later OnClick
            ' fails on m_pApp.Document and reports the error through its catch block.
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
            ' The same configuration call as OnCreate is repeated on every click, before
            ' ApConfig.AppPath is read.
            GeoRasNetConfig.initConfig("TelnoVik.xml", False, "Ap", 0, "")

            m_pMXDoc = m_pApp.Document
            m_pMap = m_pMXDoc.FocusMap

            Dim help_P As String
            Dim helpFile As String

            ' The last "bin" in the lowercased path becomes "doc", so c:\georas\bin maps to
            ' c:\georas\doc.
            help_P = ApConfig.AppPath.ToLower
            ' The match is on plain text rather than a whole folder name. When no "bin" occurs,
            ' binPos is -1 and the PDF is looked for in the application folder itself.
            Dim binPos As Integer = help_P.LastIndexOf("bin")
            If binPos >= 0 Then help_P = help_P.Remove(binPos, 3).Insert(binPos, "doc")
            helpFile = IO.Path.Combine(help_P, m_sHelpFile)


            ' Process.Start on a file path opens the file with whatever viewer Windows associates
            ' with PDFs. If the file is missing, the message shows the full path that was
            ' searched.
            If IO.File.Exists(helpFile) Then
                System.Diagnostics.Process.Start(helpFile)

            Else
                MessageBox.Show("Failed to find help file: " & helpFile, "TelnoVik")
            End If

        Catch ex As Exception
            Debug.Print(ex.Message)
            MessageBox.Show("Failed to open help file: " & ex.Message, "TelnoVik")
        Finally
        End Try
    End Sub
    ''' <summary>
    ''' Always True, so the command is never greyed out.
    ''' </summary>
    Public Overloads Overrides ReadOnly Property Enabled() As Boolean
        Get
            Return True
        End Get
    End Property

End Class
