' Stand-in for the ArcHydro GIS data exchange (ESRI.APWR.GISXDE.Exporter): GDEExporter, which
' writes the datasets a control file names to XML and transforms XML with an XSL style sheet.
Imports System.IO
Imports System.Xml
Imports ESRI.APWR.GISXDE.Message

Namespace ESRI.APWR.GISXDE.Exporter

    Public Class GDEExporter
        Private ReadOnly m_messages As New GDEMsgs()
        Private ReadOnly m_exports As New List(Of GDEWSExport)

        Public ReadOnly Property Messages As GDEMsgs
            Get
                Return m_messages
            End Get
        End Property

        ''' <summary>The workspaces to export, as the control file names them.</summary>
        Public ReadOnly Property GDEWSExports As List(Of GDEWSExport)
            Get
                Return m_exports
            End Get
        End Property

        Public Sub LoadConfigurationPath(ByVal sControlFile As String)
            Throw New NotImplementedException()
        End Sub

        Public Function Export(ByVal output As Stream) As Boolean
            Throw New NotImplementedException()
        End Function

        ''' <summary>Transforms the XML file with the style sheet into the output file.</summary>
        Public Sub Transform(ByVal sXslFile As String, ByVal sInputXml As String, ByVal sOutputXml As String)
            Dim xslt As New System.Xml.Xsl.XslCompiledTransform()
            xslt.Load(sXslFile, System.Xml.Xsl.XsltSettings.Default, Nothing)
            xslt.Transform(sInputXml, sOutputXml)
            m_messages.Add(GDEMessageType.gdemtMessage, "Transformed " & sInputXml & " to " & sOutputXml)
        End Sub
    End Class

    ''' <summary>One workspace of an export.</summary>
    Public Class GDEWSExport
        Public Property Path As String = ""
    End Class

End Namespace

Namespace ESRI.APWR.GISXDE

    Public Class GxDEWSExportUtil
        ''' <summary>Makes sure each export's workspace can be opened.</summary>
        Public Shared Sub PrepareGxdeWorkspaces(ByVal exports As List(Of Exporter.GDEWSExport))
            Throw New NotImplementedException()
        End Sub
    End Class

End Namespace
