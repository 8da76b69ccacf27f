' Stand-in for the ArcHydro GIS data exchange (ESRI.APWR.GISXDE.Importer): GDEImporter, which
' imports a RAS GIS export (root RAS2GIS, element names as the README settles them) into a
' feature dataset of a geodatabase, and GeoRasFormat, the settings of that import.
Imports System.Globalization
Imports System.Xml
Imports ESRI.APWR.GISXDE.Message
Imports ESRI.APWR.GISXDE.ArcGISCommun.Workspaces.ConnectionParams
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

Namespace ESRI.APWR.GISXDE.Importer

    ''' <summary>The settings of a RAS import: the spatial reference (or its factory code), the extent and the feature dataset's name.</summary>
    Public Class GeoRasFormat
        Public Property SpatialReference As ISpatialReference
        Public Property ProjectionFactoryCode As Integer
        Public Property Envelope As IEnvelope
        Public Property FeatureDatasetName As String = "RasResults"
    End Class

    ''' <summary>
    ''' Imports a RAS export into the feature dataset: XSCutlines (cut lines with RiverCode,
    ''' ReachCode, ProfileM = station, LeftBank/RightBank fractions, HydroID), River2D (reach
    ''' centre lines), BoundingPolygons (one feature per profile, HydroID and Profile, whose rings
    ''' enclose the cut lines of each reach, joined to the next reach downstream), and the tables ProfileDefinition (Profile,
    ''' Alias, Description, Processed), WaterElevationsByXSection (XSOID, Profile, Elevation) and,
    ''' for each kind of values the export holds, VelocityData, IceThicknessData, ShearStressData
    ''' or StreamPowerData (RiverCode, ReachCode, ProfileM, Profile, AlongF and the value).
    ''' </summary>
    Public Class GDEImporter
        Private ReadOnly m_messages As New GDEMsgs()

        ' Per kind of values: the cross section's element, its group element, the table and the value field.
        Private Shared ReadOnly s_valueKinds As String()() = {
            New String() {"Velocities", "VelocityValues", "VelocityData", "Velocity"},
            New String() {"IceThicknessData", "IceThicknessValues", "IceThicknessData", "IceThick"},
            New String() {"ShearStressData", "ShearStressValues", "ShearStressData", "ShearStres"},
            New String() {"StreamPowerData", "StreamPowerValues", "StreamPowerData", "StreamPwr"}}

        Public ReadOnly Property Messages As GDEMsgs
            Get
                Return m_messages
            End Get
        End Property

        ''' <summary>Imports the export the reader reads; True when it was imported (the messages tell what was done or went wrong).</summary>
        Public Function Import(ByVal reader As XmlReader, ByVal format As GeoRasFormat, ByVal connection As WSConnectionParams) As Boolean
            Dim doc As New XmlDocument()
            doc.XmlResolver = Nothing
            Try
                doc.Load(reader)
            Catch ex As XmlException
                m_messages.Add(GDEMessageType.gdemtError, "The export is not well-formed XML: " & ex.Message)
                Return False
            End Try
            If doc.DocumentElement Is Nothing OrElse doc.DocumentElement.Name <> "RAS2GIS" Then
                m_messages.Add(GDEMessageType.gdemtError, "The export has no RAS2GIS root element.")
                Return False
            End If
            Try
                Return ImportDocument(doc.DocumentElement, format, connection)
            Catch ex As Exception When TypeOf ex Is Runtime.InteropServices.COMException OrElse TypeOf ex Is IO.IOException OrElse
                                       TypeOf ex Is InvalidOperationException OrElse TypeOf ex Is ArgumentException OrElse TypeOf ex Is FormatException
                m_messages.Add(GDEMessageType.gdemtError, "Import failed: " & ex.Message)
                Return False
            End Try
        End Function

        Private Function ImportDocument(ByVal root As XmlElement, ByVal format As GeoRasFormat, ByVal connection As WSConnectionParams) As Boolean
            Dim sr As ISpatialReference = SpatialReferenceOf(format)
            Dim ws As IWorkspace = connection.OpenOrCreate()
            m_messages.Add(GDEMessageType.gdemtMessage, "Geodatabase: " & connection.Path)
            Dim fws As IFeatureWorkspace = CType(ws, IFeatureWorkspace)
            Dim dsName As String = If(String.IsNullOrEmpty(format.FeatureDatasetName), "RasResults", format.FeatureDatasetName)
            Dim utils As New ESRI.APWR.ApFramework.ApUtilsGen()
            Dim fds As IFeatureDataset = TryCast(utils.GetDatasetByName(ESRI.APWR.ApFramework.ApGxDatasetWorkType.esriGxFeatureDatasets, "", "", dsName, esriDatasetType.esriDTFeatureDataset, ws), IFeatureDataset)
            If fds Is Nothing Then fds = fws.CreateFeatureDataset(dsName, sr)

            Dim xsFC As IFeatureClass = FeatureClass(utils, fds, "XSCutlines", esriGeometryType.esriGeometryPolyline,
                {Fld("HydroID", esriFieldType.esriFieldTypeInteger), Fld("RiverCode", esriFieldType.esriFieldTypeString, 16),
                 Fld("ReachCode", esriFieldType.esriFieldTypeString, 16), Fld("ProfileM", esriFieldType.esriFieldTypeDouble),
                 Fld("LeftBank", esriFieldType.esriFieldTypeDouble), Fld("RightBank", esriFieldType.esriFieldTypeDouble)})
            Dim riverFC As IFeatureClass = FeatureClass(utils, fds, "River2D", esriGeometryType.esriGeometryPolyline,
                {Fld("HydroID", esriFieldType.esriFieldTypeInteger), Fld("RiverCode", esriFieldType.esriFieldTypeString, 16),
                 Fld("ReachCode", esriFieldType.esriFieldTypeString, 16)})
            Dim boundFC As IFeatureClass = FeatureClass(utils, fds, "BoundingPolygons", esriGeometryType.esriGeometryPolygon,
                {Fld("HydroID", esriFieldType.esriFieldTypeInteger), Fld("Profile", esriFieldType.esriFieldTypeString, 32)})
            Dim profTable As ITable = Table(utils, fws, "ProfileDefinition",
                {Fld("Profile", esriFieldType.esriFieldTypeString, 32), Fld("Alias", esriFieldType.esriFieldTypeString, 64),
                 Fld("Description", esriFieldType.esriFieldTypeString, 64), Fld("Processed", esriFieldType.esriFieldTypeSmallInteger)})
            Dim wseTable As ITable = Table(utils, fws, "WaterElevationsByXSection",
                {Fld("XSOID", esriFieldType.esriFieldTypeInteger), Fld("Profile", esriFieldType.esriFieldTypeString, 32),
                 Fld("Elevation", esriFieldType.esriFieldTypeDouble)})

            ' Profiles.
            Dim nProfiles As Integer = 0
            Dim profileIDs As New List(Of String)
            For Each p As XmlElement In root.SelectNodes("Header/Profiles/Profile")
                Dim id As String = p.GetAttribute("ProfileID")
                Dim aliasName As String = If(p.HasAttribute("Alias"), p.GetAttribute("Alias"), id)
                StoreRow(profTable, {"Profile", id, "Alias", aliasName, "Description", aliasName, "Processed", 0})
                profileIDs.Add(id)
                nProfiles += 1
            Next
            m_messages.Add(GDEMessageType.gdemtMessage, nProfiles & " profiles imported to ProfileDefinition.")

            ' Reach centre lines.
            Dim reaches As New List(Of ReachInfo)
            Dim hydroID As Integer = 0
            For Each r As XmlElement In root.SelectNodes("StreamNetwork/Reach")
                Dim info As New ReachInfo With {.River = r.GetAttribute("StreamID"), .Reach = r.GetAttribute("ReachID"), .Line = ReadPoints(r.SelectSingleNode("CenterLine"))}
                reaches.Add(info)
                If info.Line.Count < 2 Then Continue For
                hydroID += 1
                StoreFeature(riverFC, MakePolyline(info.Line, sr), {"HydroID", hydroID, "RiverCode", info.River, "ReachCode", info.Reach}, format.Envelope)
            Next

            ' Cross sections, their water elevations and their values.
            Dim valueTables(s_valueKinds.Length - 1) As ITable
            Dim sections As New List(Of SectionInfo)
            Dim nValues As Integer = 0
            hydroID = 0
            For Each xs As XmlElement In root.SelectNodes("CrossSections/CrossSection")
                Dim s As New SectionInfo With {.River = xs.GetAttribute("StreamID"), .Reach = xs.GetAttribute("ReachID"),
                                               .Station = Num(xs.GetAttribute("Station")), .Line = ReadPoints(xs.SelectSingleNode("CutLine"))}
                If s.Line.Count < 2 Then
                    m_messages.Add(GDEMessageType.gdemtWarning, "Cross section " & s.River & "/" & s.Reach & "/" & xs.GetAttribute("Station") & " has no cut line and was skipped.")
                    Continue For
                End If
                sections.Add(s)
                hydroID += 1
                Dim banks As XmlElement = TryCast(xs.SelectSingleNode("BankPositions"), XmlElement)
                Dim values As New List(Of Object) From {"HydroID", hydroID, "RiverCode", s.River, "ReachCode", s.Reach, "ProfileM", s.Station}
                If banks IsNot Nothing AndAlso banks.HasAttribute("LeftBank") Then values.AddRange({"LeftBank", Num(banks.GetAttribute("LeftBank"))})
                If banks IsNot Nothing AndAlso banks.HasAttribute("RightBank") Then values.AddRange({"RightBank", Num(banks.GetAttribute("RightBank"))})
                Dim oid As Integer = StoreFeature(xsFC, MakePolyline(s.Line, sr), values.ToArray(), format.Envelope)
                For Each we As XmlElement In xs.SelectNodes("WaterElevations/WaterElevation")
                    StoreRow(wseTable, {"XSOID", oid, "Profile", we.GetAttribute("ProfileID"), "Elevation", Num(we.GetAttribute("Value"))})
                Next
                For k As Integer = 0 To s_valueKinds.Length - 1
                    Dim kind As String() = s_valueKinds(k)
                    For Each grp As XmlElement In xs.SelectNodes(kind(0) & "/" & kind(1))
                        If valueTables(k) Is Nothing Then
                            valueTables(k) = Table(utils, fws, kind(2),
                                {Fld("RiverCode", esriFieldType.esriFieldTypeString, 16), Fld("ReachCode", esriFieldType.esriFieldTypeString, 16),
                                 Fld("ProfileM", esriFieldType.esriFieldTypeDouble), Fld("Profile", esriFieldType.esriFieldTypeString, 32),
                                 Fld("AlongF", esriFieldType.esriFieldTypeDouble), Fld(kind(3), esriFieldType.esriFieldTypeDouble)})
                        End If
                        Dim profile As String = grp.GetAttribute("ProfileID")
                        For Each pt As XmlElement In grp.SelectNodes("*[@AlongF]")
                            StoreRow(valueTables(k), {"RiverCode", s.River, "ReachCode", s.Reach, "ProfileM", s.Station, "Profile", profile,
                                                      "AlongF", Num(pt.GetAttribute("AlongF")), kind(3), Num(pt.GetAttribute("Value"))})
                            nValues += 1
                        Next
                    Next
                Next
            Next
            m_messages.Add(GDEMessageType.gdemtMessage, sections.Count & " cross sections imported to XSCutlines; " & nValues & " values along them.")

            ' Bounding polygons: per reach, the cut lines' left ends downstream and their right ends back.
            Dim rings As New List(Of List(Of Double()))
            For Each reach As ReachInfo In reaches
                Dim own As List(Of SectionInfo) = sections.FindAll(Function(x) x.River = reach.River AndAlso x.Reach = reach.Reach)
                own.Sort(Function(a, b) b.Station.CompareTo(a.Station))
                Dim nextReach As ReachInfo = reaches.Find(Function(o) o IsNot reach AndAlso o.Line.Count > 0 AndAlso reach.Line.Count > 0 AndAlso
                                                                    SamePoint(o.Line(0), reach.Line(reach.Line.Count - 1)))
                If nextReach IsNot Nothing Then
                    Dim down As List(Of SectionInfo) = sections.FindAll(Function(x) x.River = nextReach.River AndAlso x.Reach = nextReach.Reach)
                    If down.Count > 0 Then own.Add(down.Aggregate(Function(a, b) If(a.Station >= b.Station, a, b)))
                End If
                If own.Count < 2 Then Continue For
                Dim ring As New List(Of Double())
                For Each x As SectionInfo In own
                    ring.Add(x.Line(0))
                Next
                For i As Integer = own.Count - 1 To 0 Step -1
                    ring.Add(own(i).Line(own(i).Line.Count - 1))
                Next
                rings.Add(ring)
            Next
            If rings.Count > 0 Then
                ' One feature per profile (the same rings): the commands take a profile's by its Profile.
                For i As Integer = 0 To profileIDs.Count - 1
                    StoreFeature(boundFC, MakePolygon(rings, sr), {"HydroID", i + 1, "Profile", profileIDs(i)}, Nothing)
                Next
                m_messages.Add(GDEMessageType.gdemtMessage, "Bounding polygon of " & rings.Count & " reaches imported to BoundingPolygons for each profile.")
            End If
            Return Not m_messages.HasErrors
        End Function

        Private Class ReachInfo
            Public River As String
            Public Reach As String
            Public Line As List(Of Double())
        End Class

        Private Class SectionInfo
            Public River As String
            Public Reach As String
            Public Station As Double
            Public Line As List(Of Double())
        End Class

        ''' <summary>The spatial reference given, else the one of the factory code (projected, else geographic), else none.</summary>
        Private Function SpatialReferenceOf(ByVal format As GeoRasFormat) As ISpatialReference
            If format.SpatialReference IsNot Nothing Then Return format.SpatialReference
            If format.ProjectionFactoryCode = 0 Then Return Nothing
            Dim factory As ISpatialReferenceFactory = New SpatialReferenceEnvironment()
            Try
                Return factory.CreateProjectedCoordinateSystem(format.ProjectionFactoryCode)
            Catch ex As ArgumentException
            Catch ex As Runtime.InteropServices.COMException
            End Try
            Try
                Return factory.CreateGeographicCoordinateSystem(format.ProjectionFactoryCode)
            Catch ex As Exception When TypeOf ex Is ArgumentException OrElse TypeOf ex Is Runtime.InteropServices.COMException
                m_messages.Add(GDEMessageType.gdemtWarning, "Unknown spatial reference factory code " & format.ProjectionFactoryCode & "; imported without one.")
                Return Nothing
            End Try
        End Function

        Private Shared Function Fld(ByVal name As String, ByVal type As esriFieldType, Optional ByVal width As Integer = 0) As ESRI.APWR.ApFramework.ApField
            Return New ESRI.APWR.ApFramework.ApField() With {.TagName = name, .Name = name, .AliasName = name, .FieldType = type, .FieldWidth = width}
        End Function

        ''' <summary>The feature class of the dataset, emptied, or a new one with these fields.</summary>
        Private Function FeatureClass(ByVal utils As ESRI.APWR.ApFramework.ApUtilsGen, ByVal fds As IFeatureDataset, ByVal name As String,
                                      ByVal geomType As esriGeometryType, ByVal fields As ESRI.APWR.ApFramework.ApField()) As IFeatureClass
            Dim fc As IFeatureClass = utils.GetpFeatureClass(fds, name)
            If fc IsNot Nothing Then
                CType(fc, ITable).DeleteSearchedRows(Nothing)
                Return fc
            End If
            Dim fs As IFields = New Fields()
            For Each f As ESRI.APWR.ApFramework.ApField In fields
                CType(fs, IFieldsEdit).AddField(ESRI.APWR.ApFramework.ApUtilsGen.MakeField(f))
            Next
            Return utils.CreateDatasetFeatureClass(fds, name, esriFeatureType.esriFTSimple, geomType, fs)
        End Function

        ''' <summary>The table of the workspace, emptied, or a new one with these fields.</summary>
        Private Function Table(ByVal utils As ESRI.APWR.ApFramework.ApUtilsGen, ByVal fws As IFeatureWorkspace, ByVal name As String,
                               ByVal fields As ESRI.APWR.ApFramework.ApField()) As ITable
            Dim t As ITable = utils.GetpTableInWorkspace(CType(fws, IWorkspace), name)
            If t IsNot Nothing Then
                t.DeleteSearchedRows(Nothing)
                Return t
            End If
            Dim fs As IFields = New Fields()
            For Each f As ESRI.APWR.ApFramework.ApField In fields
                CType(fs, IFieldsEdit).AddField(ESRI.APWR.ApFramework.ApUtilsGen.MakeField(f))
            Next
            Return utils.CreatepTable(fws, name, fs)
        End Function

        ''' <summary>Stores a row of name/value pairs.</summary>
        Private Shared Sub StoreRow(ByVal table As ITable, ByVal pairs As Object())
            Dim row As IRow = table.CreateRow()
            For i As Integer = 0 To pairs.Length - 2 Step 2
                Dim idx As Integer = table.FindField(CStr(pairs(i)))
                If idx >= 0 Then row.Value(idx) = pairs(i + 1)
            Next
            row.Store()
        End Sub

        ''' <summary>Stores a feature of the shape and name/value pairs and returns its object ID; a shape outside the extent is reported.</summary>
        Private Function StoreFeature(ByVal fc As IFeatureClass, ByVal shape As IGeometry, ByVal pairs As Object(), ByVal extent As IEnvelope) As Integer
            Dim f As IFeature = fc.CreateFeature()
            f.Shape = shape
            For i As Integer = 0 To pairs.Length - 2 Step 2
                Dim idx As Integer = fc.FindField(CStr(pairs(i)))
                If idx >= 0 Then f.Value(idx) = pairs(i + 1)
            Next
            f.Store()
            If extent IsNot Nothing AndAlso Not extent.IsEmpty Then
                Dim e As IEnvelope = shape.Envelope
                If e.XMin < extent.XMin OrElse e.XMax > extent.XMax OrElse e.YMin < extent.YMin OrElse e.YMax > extent.YMax Then
                    m_messages.Add(GDEMessageType.gdemtWarning, CType(fc, IDataset).Name & " feature " & f.OID & " lies partly outside the export's spatial extent.")
                End If
            End If
            Return f.OID
        End Function

        Private Shared Function ReadPoints(ByVal node As XmlNode) As List(Of Double())
            Dim pts As New List(Of Double())
            If node Is Nothing Then Return pts
            For Each p As XmlElement In node.SelectNodes("Point")
                pts.Add(New Double() {Num(p.GetAttribute("X")), Num(p.GetAttribute("Y"))})
            Next
            Return pts
        End Function

        Private Shared Function MakePolyline(ByVal pts As List(Of Double()), ByVal sr As ISpatialReference) As IGeometry
            Dim pc As IPointCollection = New Polyline()
            For Each p As Double() In pts
                Dim pt As IPoint = New Point()
                pt.PutCoords(p(0), p(1))
                pc.AddPoint(pt)
            Next
            If sr IsNot Nothing Then CType(pc, IGeometry).SpatialReference = sr
            Return CType(pc, IGeometry)
        End Function

        Private Shared Function MakePolygon(ByVal rings As List(Of List(Of Double())), ByVal sr As ISpatialReference) As IGeometry
            Dim gc As IGeometryCollection = New Polygon()
            For Each r As List(Of Double()) In rings
                Dim ring As IPointCollection = New Ring()
                For Each p As Double() In r
                    Dim pt As IPoint = New Point()
                    pt.PutCoords(p(0), p(1))
                    ring.AddPoint(pt)
                Next
                CType(ring, IRing).Close()
                gc.AddGeometry(CType(ring, IGeometry))
            Next
            If sr IsNot Nothing Then CType(gc, IGeometry).SpatialReference = sr
            Return CType(gc, IGeometry)
        End Function

        Private Shared Function SamePoint(ByVal a As Double(), ByVal b As Double()) As Boolean
            Return Math.Abs(a(0) - b(0)) < 0.000001 AndAlso Math.Abs(a(1) - b(1)) < 0.000001
        End Function

        ''' <summary>A number as the export writes it (invariant culture, else the current one).</summary>
        Private Shared Function Num(ByVal s As String) As Double
            Dim d As Double
            If Double.TryParse(s, NumberStyles.Float, CultureInfo.InvariantCulture, d) Then Return d
            If Double.TryParse(s, NumberStyles.Float, CultureInfo.CurrentCulture, d) Then Return d
            Throw New FormatException("'" & s & "' is not a number.")
        End Function
    End Class

End Namespace
