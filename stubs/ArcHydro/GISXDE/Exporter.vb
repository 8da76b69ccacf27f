' Stand-in for the ArcHydro GIS data exchange (ESRI.APWR.GISXDE.Exporter): GDEExporter, which
' writes the feature classes and tables a control file names to XML, and transforms XML with an
' XSL style sheet. The control file (see the README):
'   <GxDEControl ConfigNodeName="..."><WorkspaceDefinition Path="...gdb"><Dataset Name="XSCutlines"/>...
'   (an empty Path: the focus map's layer or stand-alone table of that name, from its own workspace)
'   or <Dataset Tag="XSCutLines"/>: the map's layer of that layer definition, from its own workspace.
Imports System.IO
Imports System.Xml
Imports ESRI.APWR.GISXDE.Message
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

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

        ''' <summary>
        ''' Reads the control file: each WorkspaceDefinition (its Path) and the datasets named under
        ''' it, by Name in that workspace or by Tag: the focus map's layer of that layer
        ''' definition (TemplateView or MapViews of the configuration node ConfigNodeName), exported
        ''' from its own workspace.
        ''' </summary>
        Public Sub LoadConfigurationPath(ByVal sControlFile As String)
            m_exports.Clear()
            Dim doc As New XmlDocument()
            doc.XmlResolver = Nothing
            doc.Load(sControlFile)
            Dim configNode As String = ESRI.APWR.ApFramework.ApConfig.ConfigNodeName("")
            Dim cn As XmlNode = doc.SelectSingleNode("//@ConfigNodeName | //ConfigNodeName")
            If cn IsNot Nothing AndAlso cn.InnerText.Trim() <> "" Then configNode = cn.InnerText.Trim()
            For Each wd As XmlElement In doc.SelectNodes("//WorkspaceDefinition")
                For Each ds As XmlElement In wd.SelectNodes("Dataset")
                    If ds.HasAttribute("Tag") Then
                        AddTagged(ds.GetAttribute("Tag"), configNode)
                    ElseIf wd.GetAttribute("Path").Trim() = "" Then
                        AddMapLayer(ds.GetAttribute("Name"), ds.GetAttribute("Name"))
                    Else
                        ExportOf(wd.GetAttribute("Path")).DatasetNames.Add(ds.GetAttribute("Name"))
                    End If
                Next
            Next
            m_messages.Add(GDEMessageType.gdemtMessage, m_exports.Count & " workspaces to export from " & sControlFile)
        End Sub

        Private Function ExportOf(ByVal path As String) As GDEWSExport
            Dim e As GDEWSExport = m_exports.Find(Function(x) String.Equals(x.Path, path, StringComparison.OrdinalIgnoreCase))
            If e Is Nothing Then
                e = New GDEWSExport() With {.Path = path}
                m_exports.Add(e)
            End If
            Return e
        End Function

        ''' <summary>Adds the feature class of the map layer a layer tag names, under its workspace.</summary>
        Private Sub AddTagged(ByVal sTag As String, ByVal configNode As String)
            Dim mgr As ESRI.APWR.ApFramework.ApProgworkMgr = ESRI.APWR.ApFramework.ApConfigWork.pApProgMgr
            Dim root As String = "//FrameworkConfig/" & configNode
            Dim def As ESRI.APWR.ApFramework.ApLayer = mgr.GetApLayerByTagName(sTag, "TagName", root & "/TemplateView/ApLayers/ApLayer | " & root & "/MapViews/MapView/ApLayers/ApLayer")
            AddMapLayer(If(def Is Nothing OrElse def.Name = "", sTag, def.Name), sTag)
        End Sub

        ''' <summary>Adds the feature class of the focus map's layer (layer or dataset name), else the table of its stand-alone table, of this name, under its workspace.</summary>
        Private Sub AddMapLayer(ByVal name As String, ByVal sWhat As String)
            Dim mgr As ESRI.APWR.ApFramework.ApProgworkMgr = ESRI.APWR.ApFramework.ApConfigWork.pApProgMgr
            Dim fl As ESRI.ArcGIS.Carto.IFeatureLayer = TryCast(mgr.pUtils.GetpLayerByName(mgr.pMap, name), ESRI.ArcGIS.Carto.IFeatureLayer)
            If fl Is Nothing Then fl = mgr.pUtils.GetpLayerByDatasetName(mgr.pMap, name, "")
            Dim ds As IDataset = If(fl Is Nothing, Nothing, TryCast(fl.FeatureClass, IDataset))
            If ds Is Nothing Then ds = TryCast(mgr.pUtils.FindStandaloneTable(mgr.pMap, name), IDataset)
            If ds Is Nothing Then
                m_messages.Add(GDEMessageType.gdemtError, "No layer of " & sWhat & " (" & name & ") in the map.")
                Return
            End If
            Dim e As GDEWSExport = ExportOf(ds.Workspace.PathName)
            e.Workspace = ds.Workspace
            e.DatasetNames.Add(ds.Name)
        End Sub

        ''' <summary>
        ''' Writes every dataset of every workspace: WorkspaceDefinition/Dataset (Name, Type) with its
        ''' fields and rows; a shape is written as its parts' points. False when a workspace or
        ''' dataset cannot be read (the messages tell which).
        ''' </summary>
        Public Function Export(ByVal output As Stream) As Boolean
            Dim ok As Boolean = True
            Dim settings As New XmlWriterSettings() With {.Indent = True, .CloseOutput = False}
            Using w As XmlWriter = XmlWriter.Create(output, settings)
                w.WriteStartElement("GxDEExport")
                For Each e As GDEWSExport In m_exports
                    If e.Workspace Is Nothing Then e.Workspace = ESRI.APWR.ApFramework.ApUtilsGen.OpenWorkspace(e.Path)
                    w.WriteStartElement("WorkspaceDefinition")
                    w.WriteAttributeString("Path", e.Path)
                    For Each name As String In e.DatasetNames
                        Dim t As ITable = New ESRI.APWR.ApFramework.ApUtilsGen().GetpTableInWorkspace(e.Workspace, name)
                        If t Is Nothing Then
                            m_messages.Add(GDEMessageType.gdemtError, "Dataset " & name & " not found in " & e.Path)
                            ok = False
                            Continue For
                        End If
                        WriteTable(w, name, t)
                        m_messages.Add(GDEMessageType.gdemtMessage, "Exported " & name)
                    Next
                    w.WriteEndElement()
                Next
                w.WriteEndElement()
            End Using
            Return ok
        End Function

        Private Shared Sub WriteTable(ByVal w As XmlWriter, ByVal name As String, ByVal t As ITable)
            w.WriteStartElement("Dataset")
            w.WriteAttributeString("Name", name)
            w.WriteAttributeString("Type", If(TypeOf t Is IFeatureClass, "FeatureClass", "Table"))
            w.WriteStartElement("Fields")
            For i As Integer = 0 To t.Fields.FieldCount - 1
                w.WriteStartElement("Field")
                w.WriteAttributeString("Name", t.Fields.Field(i).Name)
                w.WriteAttributeString("Type", t.Fields.Field(i).Type.ToString())
                w.WriteEndElement()
            Next
            w.WriteEndElement()
            w.WriteStartElement("Records")
            Dim cursor As ICursor = t.Search(Nothing, False)
            Dim row As IRow = cursor.NextRow()
            While row IsNot Nothing
                w.WriteStartElement("Record")
                ' The attributes first, then the shape (an element).
                For i As Integer = 0 To t.Fields.FieldCount - 1
                    Dim f As IField = t.Fields.Field(i)
                    Dim v As Object = row.Value(i)
                    If v Is Nothing OrElse IsDBNull(v) OrElse f.Type = esriFieldType.esriFieldTypeGeometry Then Continue For
                    w.WriteAttributeString(f.Name, Convert.ToString(v, Globalization.CultureInfo.InvariantCulture))
                Next
                For i As Integer = 0 To t.Fields.FieldCount - 1
                    If t.Fields.Field(i).Type = esriFieldType.esriFieldTypeGeometry Then WriteShape(w, t.Fields.Field(i).Name, TryCast(row.Value(i), IGeometry))
                Next
                w.WriteEndElement()
                row = cursor.NextRow()
            End While
            w.WriteEndElement()
            w.WriteEndElement()
        End Sub

        Private Shared Sub WriteShape(ByVal w As XmlWriter, ByVal name As String, ByVal g As IGeometry)
            If g Is Nothing Then Return
            w.WriteStartElement(name)
            Dim parts As IGeometryCollection = TryCast(g, IGeometryCollection)
            Dim count As Integer = If(parts Is Nothing, 1, parts.GeometryCount)
            For k As Integer = 0 To count - 1
                w.WriteStartElement("Part")
                Dim part As IGeometry = If(parts Is Nothing, g, parts.Geometry(k))
                Dim pc As IPointCollection = TryCast(part, IPointCollection)
                If pc Is Nothing Then
                    WritePoint(w, TryCast(part, IPoint))
                Else
                    For i As Integer = 0 To pc.PointCount - 1
                        WritePoint(w, pc.Point(i))
                    Next
                End If
                w.WriteEndElement()
            Next
            w.WriteEndElement()
        End Sub

        Private Shared Sub WritePoint(ByVal w As XmlWriter, ByVal p As IPoint)
            If p Is Nothing Then Return
            w.WriteStartElement("Point")
            w.WriteAttributeString("X", p.X.ToString("R", Globalization.CultureInfo.InvariantCulture))
            w.WriteAttributeString("Y", p.Y.ToString("R", Globalization.CultureInfo.InvariantCulture))
            Dim za As IZAware = TryCast(p, IZAware)
            If za IsNot Nothing AndAlso za.ZAware AndAlso Not Double.IsNaN(p.Z) Then w.WriteAttributeString("Z", p.Z.ToString("R", Globalization.CultureInfo.InvariantCulture))
            w.WriteEndElement()
        End Sub

        ''' <summary>Transforms the XML file with the style sheet into the output file.</summary>
        Public Sub Transform(ByVal sXslFile As String, ByVal sInputXml As String, ByVal sOutputXml As String)
            Dim xslt As New System.Xml.Xsl.XslCompiledTransform()
            xslt.Load(sXslFile, System.Xml.Xsl.XsltSettings.Default, Nothing)
            xslt.Transform(sInputXml, sOutputXml)
            m_messages.Add(GDEMessageType.gdemtMessage, "Transformed " & sInputXml & " to " & sOutputXml)
        End Sub
    End Class

    ''' <summary>One workspace of an export: its path, the datasets to write and, once prepared, the open workspace.</summary>
    Public Class GDEWSExport
        Friend Property Path As String = ""
        Friend ReadOnly Property DatasetNames As New List(Of String)
        Friend Property Workspace As IWorkspace
    End Class

End Namespace

Namespace ESRI.APWR.GISXDE

    Public Class GxDEWSExportUtil
        ''' <summary>Opens the workspace of each export (an error is thrown for one that cannot be opened).</summary>
        Public Shared Sub PrepareGxdeWorkspaces(ByVal exports As List(Of Exporter.GDEWSExport))
            For Each e As Exporter.GDEWSExport In exports
                e.Workspace = ESRI.APWR.ApFramework.ApUtilsGen.OpenWorkspace(e.Path)
            Next
        End Sub
    End Class

End Namespace
