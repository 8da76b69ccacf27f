' A dialog that collects an output file name, prefills it from the TelnoVik.xml configuration and
' hands control back to its host through an event when OK is pressed. The host reads the dialog's
' state through the OK and Form* properties. Helper methods export a geodatabase to XML and
' convert it with an XSL transform, and another identifies which XML layout a file uses. Messages
' from the exporter appear in a grid and in the status label while the work runs on the UI thread.
Imports System.Drawing
Imports System.ComponentModel
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Output
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Geoprocessor
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.Analyst3D
Imports ESRI.ArcGIS.Display
Imports System.IO
Imports System.Runtime.InteropServices
Imports Microsoft.Win32
Imports Microsoft.VisualBasic
Imports System.Xml
Imports System.Xml.XPath

Imports ESRI.APWR.ApUniqueIDMgr
Imports ESRI.APWR.GISXDE.Exporter
Imports ESRI.APWR.GISXDE.Message
Imports ESRI.APWR.GISXDE.Config

Public Class frmXMLImport

    ''' <summary>
    ''' Used by cmdHelp_Click: a name containing ".HLP" opens WinHelp at this topic, any other name
    ''' is opened through the shell, and an empty name just shows the topic text.
    ''' </summary>
    Public m_sHelpFileName As String
    Public m_sHelpTopic As String

    ''' <summary>
    ''' Result of GetXmlDataFormat: Georas for a RAS2GIS root element, GxDE when a
    ''' WorkspaceDefinition element is present, and unknown otherwise or after a read error.
    ''' </summary>
    Private Enum DataFormatType
        Georas
        GxDE
        unknown
    End Enum
    Private m_DataFormat As DataFormatType = DataFormatType.unknown

    Public Sub New()
        MyBase.New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()
        ' Runs after InitializeComponent and before the Load event, which reads the default file
        ' name from this same configuration.
        GeoRasNetConfig.initConfig("TelnoVik.xml", False, "Ap", 0, "")

    End Sub

    Dim pMxDoc As IMxDocument
    Dim m_Map As IMap
    Dim m_pApp As IApplication
    Private GeoRasNetConfig As GeoRasNetConfig
    ''' <summary>
    ''' False after Load and after Cancel, and True only after OK is pressed with a non-empty file
    ''' name; the host reads it through the OK property.
    ''' </summary>
    Dim m_OK As Boolean

    ''' <summary>
    ''' Raised from cmdOK_Click. Its handlers run synchronously while the Cancel button is disabled.
    ''' </summary>
    Public Event ImportRASData_Event()


#Region "Utilities"
    Private Function ExportRasData_Classic() As Boolean

    End Function

    Private Function ExportRasData_Updated() As Boolean

    End Function

    ''' <summary>
    ''' Builds a temporary control file from NewRasControl.xml, runs the GxDE exporter into a raw
    ''' XML file, then applies NewDump2OldDump.xsl to write sExportXml in sOutputDir. Any failure
    ''' shows a message box and returns False.
    ''' </summary>
    Private Function ExportGDB2ESRIXML(ByVal sdllPath As String, ByVal sOutputDir As String, _
                                   ByVal sExportXml As String) As Boolean
        Dim sTempControlFile As String = Nothing
        Try
            Dim CaptionStr As String = "Export RAS Data"
            Dim ConfigNodeName As String = ApConfig.ConfigNodeName

            Dim sRasControlFile As String = IO.Path.Combine(sdllPath, "NewRasControl.xml")
            If Not File.Exists(sRasControlFile) Then
                MsgBox(sRasControlFile & " does not exist!", , CaptionStr)
                Return False
            End If

            ' Create a temporary xml configuration file
            Dim sTempName As String = System.IO.Path.GetTempFileName
            File.Delete(sTempName)
            sTempControlFile = IO.Path.Combine(IO.Path.GetTempPath(), _
                                               System.IO.Path.GetFileNameWithoutExtension(sTempName) & ".xml")

            ' Passed as an empty string to the control-file update.
            Dim sGDBName As String = ""
            ' update control file
            If Not GeoRasNetConfig.UpdateExportControlConfig(sRasControlFile, sTempControlFile, _
                                                   ConfigNodeName, sGDBName, Nothing) Then
                MsgBox("Failed to update control file!" & vbLf & sRasControlFile, , CaptionStr)
                Return False
            End If

            Dim pGxDE As New ESRI.APWR.GISXDE.GXDE
            Dim pExporter As GDEExporter = pGxDE.newGDEExporter
            ' Streams each exporter message to the grid as it arrives, so progress is visible
            ' during the export.
            AddHandler pExporter.Messages.Changed, New EventHandler(Of GDEMsgChangeEventArgs)(AddressOf Messages_Changed)
            pExporter.LoadConfigurationPath(sTempControlFile)


            ' Drops the last four characters of the name, assumed to be the extension, and appends
            ' "1.xml", so "dump.xml" gives "dump1.xml". Names shorter than four characters throw
            ' and are caught by the outer Catch.
            Dim sOutputXmlFile As String = IO.Path.Combine(sOutputDir, sExportXml.Substring(0, _
                                                        sExportXml.Length - 4) & "1.xml")
            If File.Exists(sOutputXmlFile) Then
                File.Delete(sOutputXmlFile)
            End If

            Dim xmlFs As FileStream = Nothing
            Dim bExportSuccess As Boolean
            ' Opened with FileShare.None. The inner Finally closes the stream even if Export
            ' throws, so the transform can read the file afterwards.
            xmlFs = New FileStream(sOutputXmlFile, FileMode.Create, FileAccess.ReadWrite, FileShare.None)

            Try
                bExportSuccess = pExporter.Export(xmlFs)
            Finally
                xmlFs.Close()
            End Try

            ' On failure, messages of type message, warning or error are each shown in their own
            ' box. Other message types are skipped.
            If bExportSuccess = False Then
                Dim msgs As GDEMsgs = pExporter.Messages
                Dim msg As GDEMsg
                For i = 0 To msgs.Count - 1
                    msg = msgs(i)
                    If CInt(msg.Type) = GDEMessageType.gdemtMessage Then
                        MsgBox(msg.Message, , CaptionStr)
                    ElseIf CInt(msg.Type) = GDEMessageType.gdemtWarning Then
                        MsgBox(msg.Message, , CaptionStr)
                    ElseIf CInt(msg.Type) = GDEMessageType.gdemtError Then
                        MsgBox(msg.Message, , CaptionStr)
                    End If
                Next

                Return False
            End If

            Dim sESRItoOLDFile As String
            sESRItoOLDFile = "NewDump2OldDump.xsl"
            sESRItoOLDFile = IO.Path.Combine(sdllPath, sESRItoOLDFile)
            If Not File.Exists(sESRItoOLDFile) Then
                MsgBox("Failed to find transform file at:" & vbLf & sESRItoOLDFile, , _
                       "TelnoVik")
                Return False
            End If

            ' Any existing output is deleted first, so the existence check after Transform shows
            ' whether this run actually created the file.
            Dim OutputXMLFile As String = IO.Path.Combine(sOutputDir, sExportXml)
            If File.Exists(OutputXMLFile) Then
                File.Delete(OutputXMLFile)
            End If

            pExporter.Transform(sESRItoOLDFile, sOutputXmlFile, OutputXMLFile)

            If File.Exists(OutputXMLFile) = False Then
                MsgBox("Failed to create intermediate RAS XML file!", , "TelnoVik")
                Return False
            End If

            Return True
        Catch ex As Exception
            MsgBox("Failed to create intermediate ESRI XML file!" & ex.Message, , "TelnoVik")
            Return False
        Finally
            ' Removes the temporary control file on every exit path and ignores errors from the
            ' delete. The variable stays Nothing if the method fails before the name is assigned.
            If sTempControlFile IsNot Nothing Then
                Try
                    File.Delete(sTempControlFile)
                Catch
                End Try
            End If
        End Try
    End Function
    Private Function GetXmlDataFormat(ByVal XmlUri As String) As DataFormatType
        Try
            Dim document As XPathDocument
            Using reader As XmlReader = XmlReader.Create(XmlUri)
                document = New XPathDocument(reader)
            End Using
            Dim xpNav As XPathNavigator = document.CreateNavigator()
            Dim iter As XPathNodeIterator
            ' use the xpath to find something specific for the GxDE format
            Dim xpExpr As XPathExpression = xpNav.Compile("/RAS2GIS")
            iter = xpNav.Select(xpExpr)
            If iter.MoveNext Then
                Return DataFormatType.Georas
            End If
            xpExpr = xpNav.Compile("//WorkspaceDefinition")
            iter = xpNav.Select(xpExpr)
            If iter.MoveNext Then
                Return DataFormatType.GxDE
            End If
        Catch ex As Exception
            ' An unreadable file or malformed XML shows the exception and falls through to
            ' unknown.
            MessageBox.Show(ex.ToString, "Wrong RAS Configuration XML!")
        End Try
        Return DataFormatType.unknown
    End Function

    Private Sub Messages_Changed(ByVal sender As Object, ByVal e As GDEMsgChangeEventArgs)
        Dim Msg As GDEMsg
        Msg = e.ChangedItem
        ' Update the ui inputbox
        AddMessage(Msg)
        ' Pumps pending window messages so the grid and label can repaint while the export keeps
        ' the UI thread busy.
        Application.DoEvents()
        Application.DoEvents()
    End Sub
    Private Sub AddMessage(ByVal Msg As GDEMsg)
        Dim row As DataGridViewRow
        row = New DataGridViewRow
        Dim cell As DataGridViewCell

        ' Start time
        cell = New DataGridViewTextBoxCell
        cell.Value = Msg.Time.ToString
        row.Cells.Add(cell)

        ' Message Level
        cell = New DataGridViewTextBoxCell
        cell.Value = Msg.Type.ToString
        row.Cells.Add(cell)

        ' Message
        cell = New DataGridViewTextBoxCell
        cell.Value = Msg.Message
        row.Cells.Add(cell)

        GxDEMsgsDGV.Rows.Add(row)
        ' Scrolls so the new row is the sixth visible row. For example, row index 8 makes row 3
        ' the first one displayed, and rows up to index 5 scroll to themselves.
        If row.Index > 5 Then
            GxDEMsgsDGV.FirstDisplayedScrollingRowIndex = row.Index - 5
        Else
            GxDEMsgsDGV.FirstDisplayedScrollingRowIndex = row.Index
        End If
        GxDEMsgsDGV.Update()
        ' Also, add the message to the label at the bottom of the form
        statusTxt.Text = Msg.Message
        statusTxt.Update()
    End Sub
    ''' <summary>
    ''' Same output as the GDEMsg overload, but it stamps the current short time and the level
    ''' "Informative".
    ''' </summary>
    Private Sub AddMessage(ByVal Msg As String)
        Dim row As DataGridViewRow
        row = New DataGridViewRow
        Dim cell As DataGridViewCell

        ' Start time
        cell = New DataGridViewTextBoxCell
        cell.Value = Now.ToShortTimeString
        row.Cells.Add(cell)

        ' Message Level
        cell = New DataGridViewTextBoxCell
        cell.Value = "Informative"
        row.Cells.Add(cell)

        ' Message
        cell = New DataGridViewTextBoxCell
        cell.Value = Msg
        row.Cells.Add(cell)

        GxDEMsgsDGV.Rows.Add(row)
        If row.Index > 5 Then
            GxDEMsgsDGV.FirstDisplayedScrollingRowIndex = row.Index - 5
        Else
            GxDEMsgsDGV.FirstDisplayedScrollingRowIndex = row.Index
        End If
        GxDEMsgsDGV.Update()
        ' Also, add the message to the label at the bottom of the form
        statusTxt.Text = Msg
        statusTxt.Update()
    End Sub

#End Region

#Region "Properties"
    Public Property FormApplication() As IApplication
        Get
            FormApplication = m_pApp
        End Get
        Set(ByVal value As IApplication)
            m_pApp = value
        End Set
    End Property

    Public Property FormDocument() As IMxDocument
        Get
            FormDocument = pMxDoc
        End Get
        Set(ByVal value As IMxDocument)
            pMxDoc = value
        End Set
    End Property

    Public Property FormMap() As IMap
        Get
            FormMap = m_Map
        End Get
        Set(ByVal value As IMap)
            m_Map = value
        End Set
    End Property

    Public Property FormHelpFile() As String
        Get
            FormHelpFile = m_sHelpFileName
        End Get
        Set(ByVal value As String)
            m_sHelpFileName = value
        End Set
    End Property

    Public Property FormHelpTopic() As String
        Get
            FormHelpTopic = m_sHelpTopic
        End Get
        Set(ByVal value As String)
            m_sHelpTopic = value
        End Set
    End Property
    Public Property OK() As Boolean
        Get
            OK = m_OK
        End Get
        Set(ByVal value As Boolean)
            m_OK = value
        End Set
    End Property

#End Region


    Private Sub cmdFileLocation_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

        SaveFileDialog1.ShowDialog()
        txtFileName.Text = SaveFileDialog1.FileName

    End Sub

    ''' <summary>
    ''' Resets the result, fixes the window size and position, and prefills the file name from the
    ''' configuration. A configuration error is shown but does not stop the form from loading.
    ''' </summary>
    Private Sub frmXMLExport_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        m_OK = False
        Me.Icon = MiscUtil.GetRASIcon()
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Try

            txtFileName.Text = GeoRasNetConfig.g_sRASOFileFullName

        Catch ex As Exception
            MsgBox(ex.ToString)
        End Try

    End Sub

    Private Sub cmdHelp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdHelp.Click

        Try
            If m_sHelpFileName <> "" Then
                ' The name is uppercased first, so ".hlp" in any letter case selects WinHelp.
                If InStr(UCase(m_sHelpFileName), ".HLP") > 0 Then
                    GeoRasNetConfig.WinHelpSearch(CInt(Me.Handle.ToInt64), m_sHelpFileName, WinHelpCommands.HELP_PARTIALKEY, m_sHelpTopic)
                Else
                    ' Opens the file with the program associated with its type.
                    Dim ret As Integer = GeoRasNetConfig.ShellExecute(CInt(Me.Handle.ToInt64()), "open", _
                    m_sHelpFileName, 1, 1, WindowShow.SW_SHOWNORMAL)
                End If
            Else
                MsgBox(m_sHelpTopic)
            End If
        Catch ex As Exception

        End Try
    End Sub

    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click
        Try
            cmdOK.Enabled = False
            ' An empty name re-enables OK and leaves the dialog open. After a successful press, OK
            ' stays disabled.
            If txtFileName.Text.Length = 0 Then
                MsgBox("Enter a name", , "TelnoVik")
                cmdOK.Enabled = True
                Exit Sub
            End If

            OK = True
            'This is used to refresh the Arcmap after importing.
            cmdCancel.Enabled = False
            ' Exceptions from the event handlers are swallowed, and the Finally re-enables Cancel
            ' once the handlers return.
            RaiseEvent ImportRASData_Event()
        Catch ex As Exception
        Finally
            cmdCancel.Enabled = True
        End Try

    End Sub

    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        OK = False
        ' Clears the result before disposing, so a host reading OK afterwards sees False.
        MyBase.Dispose()
    End Sub

End Class
