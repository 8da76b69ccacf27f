' Stand-in for ArcObjects (ESRI.ArcGIS.Geodatabase): how tables and feature classes live on disk.
' A table is a dBase file, a feature class a shapefile (NetTopologySuite.IO.Esri.Shapefile); a small
' side file "<name>.fields" keeps what dBase can't hold (full field names and types, aliases, the
' geometry definition), and "<name>.prj" the spatial reference. A workspace is a folder.
Imports System.IO
Imports System.Globalization
Imports ESRI.ArcGIS.Geometry
Imports NTS = NetTopologySuite.Geometries
Imports NetTopologySuite.IO.Esri
Imports NetTopologySuite.IO.Esri.Dbf
Imports NetTopologySuite.IO.Esri.Dbf.Fields

Namespace ESRI.ArcGIS.Geodatabase

    Friend NotInheritable Class TableStore

        ''' <summary>Open tables by full path (without extension), so that every opener shares one copy.</summary>
        Private Shared ReadOnly s_cache As New Dictionary(Of String, Tuple(Of Table, String))(StringComparer.OrdinalIgnoreCase)

        Friend Shared Function DataFile(ByVal basePath As String) As String
            If File.Exists(basePath & ".shp") Then Return basePath & ".shp"
            Return basePath & ".dbf"
        End Function

        Friend Shared Function Exists(ByVal basePath As String) As Boolean
            Return File.Exists(basePath & ".shp") OrElse File.Exists(basePath & ".dbf")
        End Function

        Friend Shared Function IsFeatureClass(ByVal basePath As String) As Boolean
            Return File.Exists(basePath & ".shp")
        End Function

        ''' <summary>What tells a table's files apart from others put in their place: the data
        ''' file's time and the sizes of the files.</summary>
        Friend Shared Function Stamp(ByVal basePath As String) As String
            Dim f = DataFile(basePath)
            If Not File.Exists(f) Then Return ""
            Dim sizes = String.Join("/", {".shp", ".dbf", ".fields"}.Select(Function(x) If(File.Exists(basePath & x), New FileInfo(basePath & x).Length, -1L).ToString(CultureInfo.InvariantCulture)))
            Return File.GetLastWriteTimeUtc(f).Ticks.ToString(CultureInfo.InvariantCulture) & "|" & sizes
        End Function

        Friend Shared Function Open(ByVal ws As Workspace, ByVal basePath As String) As Table
            SyncLock s_cache
                Dim hit As Tuple(Of Table, String) = Nothing
                If s_cache.TryGetValue(basePath, hit) Then
                    If Exists(basePath) AndAlso Stamp(basePath) = hit.Item2 Then Return hit.Item1
                    s_cache.Remove(basePath)
                End If
                If Not Exists(basePath) Then Return Nothing
                Dim t As Table = Load(ws, basePath)
                s_cache(basePath) = Tuple.Create(t, Stamp(basePath))
                Return t
            End SyncLock
        End Function

        Friend Shared Sub Forget(ByVal basePath As String)
            SyncLock s_cache
                s_cache.Remove(basePath)
            End SyncLock
        End Sub

        Friend Shared Sub Remember(ByVal t As Table)
            SyncLock s_cache
                s_cache(t.BasePath) = Tuple.Create(t, Stamp(t.BasePath))
            End SyncLock
        End Sub

        Friend Shared Sub DeleteFiles(ByVal basePath As String)
            EditSession.BeforeWrite(basePath)
            Discard(basePath)
            Forget(basePath)
            For Each ext In {".shp", ".shx", ".dbf", ".prj", ".cpg", ".fields", ".sbn", ".sbx", ".shp.xml"}
                If File.Exists(basePath & ext) Then File.Delete(basePath & ext)
            Next
        End Sub

        '------------------------------------------------ side file

        Private Shared Function Esc(ByVal s As String) As String
            Return If(s, "").Replace("|", "/")
        End Function

        Private Shared Sub WriteSide(ByVal t As Table)
            Dim sb As New Text.StringBuilder()
            For i As Integer = 0 To t.FieldList.FieldCount - 1
                Dim f As Field = DirectCast(t.FieldList.Field(i), Field)
                Dim g As String = ""
                If f.GeometryDef IsNot Nothing Then
                    g = String.Format(CultureInfo.InvariantCulture, "{0}|{1}|{2}", CInt(f.GeometryDef.GeometryType), f.GeometryDef.HasZ, f.GeometryDef.HasM)
                End If
                sb.AppendLine(String.Join("|", Esc(f.Name), CInt(f.Type).ToString(CultureInfo.InvariantCulture), f.Length.ToString(CultureInfo.InvariantCulture),
                                          f.Precision.ToString(CultureInfo.InvariantCulture), f.Scale.ToString(CultureInfo.InvariantCulture), Esc(f.AliasName), f.IsNullable.ToString(), g))
            Next
            sb.AppendLine("#" & t.FeatureTypeValue.ToString() & "|" & t.NextOID.ToString(CultureInfo.InvariantCulture))
            File.WriteAllText(t.BasePath & ".fields", sb.ToString())
        End Sub

        Private Shared Function ReadSide(ByVal basePath As String, ByRef featureType As esriFeatureType) As Fields
            Dim p = basePath & ".fields"
            If Not File.Exists(p) Then Return Nothing
            Dim fs As New Fields()
            For Each line In File.ReadAllLines(p)
                If line.StartsWith("#") Then
                    Dim parts = line.Substring(1).Split("|"c)
                    [Enum].TryParse(parts(0), featureType)
                    Continue For
                End If
                Dim a = line.Split("|"c)
                If a.Length < 7 Then Continue For
                Dim f As New Field()
                f.Name = a(0)
                f.Type = CType(Integer.Parse(a(1), CultureInfo.InvariantCulture), esriFieldType)
                f.Length = Integer.Parse(a(2), CultureInfo.InvariantCulture)
                f.Precision = Integer.Parse(a(3), CultureInfo.InvariantCulture)
                f.Scale = Integer.Parse(a(4), CultureInfo.InvariantCulture)
                f.AliasName = a(5)
                f.IsNullable = Boolean.Parse(a(6))
                If a.Length >= 10 AndAlso a(7) <> "" Then
                    Dim gd As New GeometryDef()
                    gd.GeometryType = CType(Integer.Parse(a(7), CultureInfo.InvariantCulture), esriGeometryType)
                    gd.HasZ = Boolean.Parse(a(8))
                    gd.HasM = Boolean.Parse(a(9))
                    f.GeometryDef = gd
                End If
                fs.AddField(f)
            Next
            Return fs
        End Function

        '------------------------------------------------ loading

        Private Shared Function Load(ByVal ws As Workspace, ByVal basePath As String) As Table
            ' what is read from disk sees every change made so far
            FlushAll(Nothing)
            Dim isFC = IsFeatureClass(basePath)
            Dim featureType As esriFeatureType = esriFeatureType.esriFTSimple
            Dim fields As Fields = ReadSide(basePath, featureType)
            Dim sr As ISpatialReference = Nothing
            If File.Exists(basePath & ".prj") Then sr = SpatialReferenceStandIn.FromWkt(File.ReadAllText(basePath & ".prj"))
            Dim rows As New List(Of Object())
            Dim dbfNames As New List(Of String)
            Dim geoms As New List(Of NTS.Geometry)
            Dim shpType As ShapeType = ShapeType.NullShape
            If isFC Then
                Using r = Shapefile.OpenRead(basePath & ".shp")
                    shpType = r.ShapeType
                    For Each f In r.Fields
                        dbfNames.Add(f.Name)
                    Next
                    While r.Read()
                        geoms.Add(r.Geometry)
                        rows.Add(r.Fields.Select(Function(f) f.Value).ToArray())
                    End While
                End Using
            Else
                Using r As New DbfReader(basePath & ".dbf", Text.Encoding.UTF8)
                    For Each f In r.Fields
                        dbfNames.Add(f.Name)
                    Next
                    While r.Read()
                        rows.Add(r.Fields.Select(Function(f) f.Value).ToArray())
                    End While
                End Using
            End If

            If fields Is Nothing Then
                ' a plain shapefile or dBase file: fields from the dBase header
                fields = New Fields()
                ' A shapefile or dBase file without a side file gets a made-up OID field first
                ' and, for a shapefile, a Shape field second. Both sit ahead of the dBase columns,
                ' and the first ten characters of their names are what rows are matched against
                ' below.
                Dim oid As New Field() With {.Name = If(isFC, "FID", "OID"), .Type = esriFieldType.esriFieldTypeOID}
                fields.AddField(oid)
                If isFC Then
                    Dim gd As New GeometryDef()
                    gd.GeometryType = ShapeToGeometryType(shpType)
                    gd.HasZ = shpType.ToString().EndsWith("ZM") OrElse shpType = ShapeType.MultiPatch
                    gd.HasM = shpType.ToString().EndsWith("M")
                    gd.SpatialReference = sr
                    fields.AddField(New Field() With {.Name = "Shape", .Type = esriFieldType.esriFieldTypeGeometry, .GeometryDef = gd})
                End If
                Using r As New DbfReader(basePath & ".dbf", Text.Encoding.UTF8)
                    For Each f In r.Fields
                        fields.AddField(FieldFromDbf(f))
                    Next
                End Using
            End If

            Dim t As Table = If(isFC, If(RasterCatalog.IsCatalogTable(basePath), New RasterCatalog(), New FeatureClass()), New Table())
            t.Init(ws, basePath, fields, featureType)
            Dim shapeIdx = fields.ShapeIndex
            If shapeIdx >= 0 AndAlso fields.Field(shapeIdx).GeometryDef IsNot Nothing Then DirectCast(fields.Field(shapeIdx).GeometryDef, GeometryDef).SpatialReference = sr
            Dim oidIdx = fields.OidIndex
            Dim dataIdx = fields.DataFieldIndexes()
            Dim nextOid As Integer = t.NextOID
            For k As Integer = 0 To rows.Count - 1
                Dim vals(fields.FieldCount - 1) As Object
                For j As Integer = 0 To Math.Min(dataIdx.Count, rows(k).Length) - 1
                    vals(dataIdx(j)) = FromDbf(rows(k)(j), fields.Field(dataIdx(j)).Type)
                Next
                Dim oid As Integer
                ' A row takes its OID from a dBase column whose name matches the OID field's first
                ' ten characters. Otherwise it takes the next free number counting up from
                ' NextOID. ArcGIS instead gives each shapefile row its record position as FID.
                If oidIdx >= 0 AndAlso dbfNames.Contains(DbfName(fields.Field(oidIdx).Name, dbfNames)) AndAlso vals(oidIdx) IsNot Nothing AndAlso Not IsDBNull(vals(oidIdx)) Then
                    oid = CInt(vals(oidIdx))
                Else
                    oid = nextOid
                End If
                nextOid = Math.Max(nextOid, oid + 1)
                If oidIdx >= 0 Then vals(oidIdx) = oid
                If shapeIdx >= 0 Then
                    Dim gd = fields.Field(shapeIdx).GeometryDef
                    vals(shapeIdx) = ShapeFromNts(geoms(k), gd, sr)
                End If
                t.RowStore(oid) = vals
            Next
            t.NextOID = nextOid
            Return t
        End Function

        Private Shared Function DbfName(ByVal name As String, ByVal names As List(Of String)) As String
            Return names.FirstOrDefault(Function(n) n.Equals(Left10(name), StringComparison.OrdinalIgnoreCase))
        End Function

        Private Shared Function Left10(ByVal s As String) As String
            Return If(s.Length > 10, s.Substring(0, 10), s)
        End Function

        Private Shared Function ShapeToGeometryType(ByVal s As ShapeType) As esriGeometryType
            Select Case s
                Case ShapeType.Point, ShapeType.PointM, ShapeType.PointZM : Return esriGeometryType.esriGeometryPoint
                Case ShapeType.MultiPoint, ShapeType.MultiPointM, ShapeType.MultiPointZM : Return esriGeometryType.esriGeometryMultipoint
                Case ShapeType.PolyLine, ShapeType.PolyLineM, ShapeType.PolyLineZM : Return esriGeometryType.esriGeometryPolyline
                Case ShapeType.MultiPatch : Return esriGeometryType.esriGeometryMultiPatch
                Case Else : Return esriGeometryType.esriGeometryPolygon
            End Select
        End Function

        Private Shared Function FieldFromDbf(ByVal f As DbfField) As Field
            Dim r As New Field() With {.Name = f.Name, .Length = f.Length, .Scale = f.NumericScale}
            Select Case f.FieldType
                Case DbfType.Character : r.Type = esriFieldType.esriFieldTypeString
                Case DbfType.Date : r.Type = esriFieldType.esriFieldTypeDate
                Case DbfType.Numeric, DbfType.Float
                    r.Type = If(f.NumericScale = 0 AndAlso f.Length <= 9, If(f.Length <= 4, esriFieldType.esriFieldTypeSmallInteger, esriFieldType.esriFieldTypeInteger), esriFieldType.esriFieldTypeDouble)
                Case Else : r.Type = esriFieldType.esriFieldTypeString
            End Select
            Return r
        End Function

        Private Shared Function FromDbf(ByVal v As Object, ByVal t As esriFieldType) As Object
            If v Is Nothing Then Return DBNull.Value
            Try
                Select Case t
                    Case esriFieldType.esriFieldTypeSmallInteger : Return CShort(Convert.ToDouble(v, CultureInfo.InvariantCulture))
                    Case esriFieldType.esriFieldTypeInteger, esriFieldType.esriFieldTypeOID : Return CInt(Convert.ToDouble(v, CultureInfo.InvariantCulture))
                    Case esriFieldType.esriFieldTypeSingle : Return CSng(Convert.ToDouble(v, CultureInfo.InvariantCulture))
                    Case esriFieldType.esriFieldTypeDouble : Return Convert.ToDouble(v, CultureInfo.InvariantCulture)
                    Case esriFieldType.esriFieldTypeDate : Return Convert.ToDateTime(v, CultureInfo.InvariantCulture)
                    Case Else : Return Convert.ToString(v, CultureInfo.InvariantCulture).TrimEnd()
                End Select
            Catch ex As FormatException
                Return DBNull.Value
            End Try
        End Function

        Friend Shared Function ShapeFromNts(ByVal g As NTS.Geometry, ByVal gd As IGeometryDef, ByVal sr As ISpatialReference) As IGeometry
            If g Is Nothing OrElse g.IsEmpty Then Return Nothing
            Dim target = If(gd Is Nothing, esriGeometryType.esriGeometryPolygon, gd.GeometryType)
            Dim r As GeometryBase
            Select Case target
                Case esriGeometryType.esriGeometryPoint, esriGeometryType.esriGeometryMultipoint
                    r = GeometryConvert.FromNts(g, esriGeometryDimension.esriGeometry0Dimension, False)
                    If target = esriGeometryType.esriGeometryPoint AndAlso TypeOf r Is Multipoint Then r = DirectCast(DirectCast(r, Multipoint).Point(0), GeometryBase)
                Case esriGeometryType.esriGeometryPolyline
                    r = GeometryConvert.FromNts(g, esriGeometryDimension.esriGeometry1Dimension, False)
                Case esriGeometryType.esriGeometryMultiPatch
                    Dim mp As New MultiPatch()
                    For i As Integer = 0 To g.NumGeometries - 1
                        Dim ring = TryCast(g.GetGeometryN(i), NTS.Polygon)
                        If ring Is Nothing Then Continue For
                        Dim cs = ring.ExteriorRing.Coordinates
                        Dim ts As New TriangleStrip()
                        ' Every part of a multipatch read back becomes a triangle strip built from
                        ' the polygon's exterior ring, minus its closing vertex, with M set to
                        ' NaN. ArcGIS keeps the stored part type of each multipatch part instead.
                        ts.m_parts.Add(cs.Take(Math.Max(0, cs.Length - 1)).Select(Function(c) New Vtx(c.X, c.Y, c.Z, Double.NaN)).ToList())
                        mp.AddGeometry(ts)
                    Next
                    r = mp
                Case Else
                    r = GeometryConvert.FromNts(g, esriGeometryDimension.esriGeometry2Dimension, False)
            End Select
            ' M values come along as read
            r.ZAware = gd IsNot Nothing AndAlso gd.HasZ
            r.SpatialReference = sr
            Return r
        End Function

        '------------------------------------------------ saving

        ''' <summary>Reads a table's files again into the copy every opener shares (after an edit is undone).</summary>
        Friend Shared Sub Reload(ByVal basePath As String)
            Dim t As Table = Nothing
            SyncLock s_cache
                Dim hit As Tuple(Of Table, String) = Nothing
                If s_cache.TryGetValue(basePath, hit) Then t = hit.Item1
                s_cache.Remove(basePath)
            End SyncLock
            If t Is Nothing OrElse Not Exists(basePath) Then
                If t IsNot Nothing Then t.RowStore.Clear()
                Return
            End If
            Dim fresh = Load(t.Workspace, basePath)
            t.FieldList = fresh.FieldList
            t.RowStore = fresh.RowStore
            t.NextOID = fresh.NextOID
            Remember(t)
        End Sub

        '------------------------------------------------ writing behind

        Private Shared ReadOnly s_dirty As New HashSet(Of Table)
        Private Shared s_hooked As Boolean

        ''' <summary>A table has changed: its files are written now, or (when it was written less
        ''' than two seconds ago, or an insert cursor buffers) at the next flush point: the end of an
        ''' edit session or operation, a tool run, another table read from disk, the end of the
        ''' process.</summary>
        Friend Shared Sub MarkDirty(ByVal t As Table)
            EditSession.BeforeWrite(t.BasePath)
            SyncLock s_dirty
                If Not s_hooked Then
                    AddHandler AppDomain.CurrentDomain.ProcessExit, Sub(s, e) FlushAll(Nothing)
                    AddHandler AppDomain.CurrentDomain.DomainUnload, Sub(s, e) FlushAll(Nothing)
                    s_hooked = True
                End If
                ' In ArcObjects, Store writes the row out before it returns when no edit session
                ' is open. Here a table saved less than two seconds ago, or one with a buffering
                ' insert cursor, waits in s_dirty. Its files change only at the next FlushAll or
                ' Save.
                If t.Buffering = 0 AndAlso (DateTime.UtcNow - t.LastSaved).TotalSeconds >= 2 Then
                    Save(t)
                Else
                    s_dirty.Add(t)
                End If
            End SyncLock
        End Sub

        ''' <summary>Writes every changed table (under a folder, when one is given).</summary>
        Friend Shared Sub FlushAll(ByVal root As String)
            SyncLock s_dirty
                For Each t In s_dirty.ToList()
                    If root IsNot Nothing AndAlso Not t.BasePath.StartsWith(root & IO.Path.DirectorySeparatorChar, StringComparison.OrdinalIgnoreCase) Then Continue For
                    ' files deleted from outside since they were written are not brought back
                    If t.LastSaved <> DateTime.MinValue AndAlso Not Exists(t.BasePath) Then s_dirty.Remove(t) : Continue For
                    Save(t)
                Next
            End SyncLock
        End Sub

        ''' <summary>Forgets the unwritten changes of a table (its files are put back).</summary>
        Friend Shared Sub Discard(ByVal basePath As String)
            SyncLock s_dirty
                s_dirty.RemoveWhere(Function(t) String.Equals(t.BasePath, basePath, StringComparison.OrdinalIgnoreCase))
            End SyncLock
        End Sub

        Friend Shared Sub Save(ByVal t As Table)
            SyncLock s_dirty
                s_dirty.Remove(t)
            End SyncLock
            t.LastSaved = DateTime.UtcNow
            EditSession.BeforeWrite(t.BasePath)
            Directory.CreateDirectory(IO.Path.GetDirectoryName(t.BasePath))
            Dim fields = t.FieldList
            Dim dataIdx = fields.DataFieldIndexes()
            Dim used As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            Dim dbf As New List(Of DbfField)
            For Each i In dataIdx
                Dim f = fields.Field(i)
                ' Field names are cut to ten characters for dBase, and a clash gets a numbered
                ' suffix. For example, ELEVATION_MIN and ELEVATION_MAX both cut to ELEVATION_, so
                ' the second becomes ELEVATIO_1. WriteSide still records the full names, so a
                ' reloaded table shows them again, where ArcGIS would show the cut names.
                Dim n = Left10(f.Name)
                Dim k As Integer = 1
                While used.Contains(n)
                    Dim suffix = "_" & k.ToString(CultureInfo.InvariantCulture)
                    n = Left10(f.Name).Substring(0, Math.Min(Left10(f.Name).Length, 10 - suffix.Length)) & suffix
                    k += 1
                End While
                used.Add(n)
                dbf.Add(ToDbfField(n, f))
            Next
            Dim shapeIdx = fields.ShapeIndex
            Dim sr As ISpatialReference = t.SpatialRef
            Dim prj As String = Nothing
            If sr IsNot Nothing AndAlso TypeOf sr Is IESRISpatialReference Then
                Dim n As Integer
                DirectCast(sr, IESRISpatialReference).ExportToESRISpatialReference(prj, n)
            End If
            Dim oidIdx = fields.OidIndex
            If shapeIdx >= 0 Then
                DeleteFiles(t.BasePath)
                Dim gd = fields.Field(shapeIdx).GeometryDef
                Dim opts As New Shapefiles.Writers.ShapefileWriterOptions(ShapeTypeFor(gd), dbf.ToArray())
                opts.Projection = prj
                Using w = Shapefile.OpenWrite(t.BasePath & ".shp", opts)
                    For Each kv In t.RowStore
                        If oidIdx >= 0 Then kv.Value(oidIdx) = kv.Key
                        w.Geometry = ShapeToNts(TryCast(kv.Value(shapeIdx), IGeometry), gd)
                        For j As Integer = 0 To dataIdx.Count - 1
                            w.Fields(j).Value = ToDbf(kv.Value(dataIdx(j)))
                        Next
                        w.Write()
                    Next
                End Using
            Else
                DeleteFiles(t.BasePath)
                Using w As New DbfWriter(t.BasePath & ".dbf", dbf, Text.Encoding.UTF8)
                    For Each kv In t.RowStore
                        If oidIdx >= 0 Then kv.Value(oidIdx) = kv.Key
                        For j As Integer = 0 To dataIdx.Count - 1
                            w.Fields(j).Value = ToDbf(kv.Value(dataIdx(j)))
                        Next
                        w.Write()
                    Next
                End Using
            End If
            WriteSide(t)
            Remember(t)
        End Sub

        Private Shared Function ToDbfField(ByVal name As String, ByVal f As IField) As DbfField
            Select Case f.Type
                Case esriFieldType.esriFieldTypeSmallInteger : Return New DbfNumericInt32Field(name, 5)
                Case esriFieldType.esriFieldTypeInteger, esriFieldType.esriFieldTypeOID : Return New DbfNumericInt32Field(name, 10)
                Case esriFieldType.esriFieldTypeSingle : Return New DbfNumericDoubleField(name, 13, 6)
                Case esriFieldType.esriFieldTypeDouble : Return New DbfNumericDoubleField(name, 19, 11)
                Case esriFieldType.esriFieldTypeDate : Return DbfField.Create(name, GetType(DateTime))
                Case Else : Return New DbfCharacterField(name, Math.Max(1, Math.Min(254, If(f.Length > 0, f.Length, 50))))
            End Select
        End Function

        Private Shared Function ToDbf(ByVal v As Object) As Object
            If v Is Nothing OrElse IsDBNull(v) Then Return Nothing
            If TypeOf v Is Short OrElse TypeOf v Is Integer OrElse TypeOf v Is Long OrElse TypeOf v Is Byte Then Return CInt(v)
            If TypeOf v Is Single OrElse TypeOf v Is Double OrElse TypeOf v Is Decimal Then Return CDbl(v)
            If TypeOf v Is DateTime Then Return v
            If TypeOf v Is Boolean Then Return If(CBool(v), 1, 0)
            Return Convert.ToString(v, CultureInfo.InvariantCulture)
        End Function

        Private Shared Function ShapeTypeFor(ByVal gd As IGeometryDef) As ShapeType
            Dim z = gd IsNot Nothing AndAlso gd.HasZ
            Dim m = gd IsNot Nothing AndAlso gd.HasM
            Select Case If(gd Is Nothing, esriGeometryType.esriGeometryPolygon, gd.GeometryType)
                Case esriGeometryType.esriGeometryPoint : Return If(z, ShapeType.PointZM, If(m, ShapeType.PointM, ShapeType.Point))
                Case esriGeometryType.esriGeometryMultipoint : Return If(z, ShapeType.MultiPointZM, If(m, ShapeType.MultiPointM, ShapeType.MultiPoint))
                Case esriGeometryType.esriGeometryPolyline : Return If(z, ShapeType.PolyLineZM, If(m, ShapeType.PolyLineM, ShapeType.PolyLine))
                ' A multipatch feature class is written as a PolygonZM shapefile, not as the
                ' multipatch shape type ArcGIS writes. Only the side file's stored geometry type
                ' sends it back through the multipatch branch when it is loaded again.
                Case Else : Return If(z OrElse gd.GeometryType = esriGeometryType.esriGeometryMultiPatch, ShapeType.PolygonZM, If(m, ShapeType.PolygonM, ShapeType.Polygon))
            End Select
        End Function

        Private Shared Function ShapeToNts(ByVal g As IGeometry, ByVal gd As IGeometryDef) As NTS.Geometry
            Dim f = GeometryBase.Factory
            If g Is Nothing OrElse g.IsEmpty Then Return Nothing
            Dim n As NTS.Geometry = GeometryConvert.ToNts(g)
            Dim gt = If(gd Is Nothing, g.GeometryType, gd.GeometryType)
            Select Case gt
                Case esriGeometryType.esriGeometryPolyline
                    If TypeOf n Is NTS.LineString Then n = f.CreateMultiLineString(New NTS.LineString() {DirectCast(n, NTS.LineString)})
                Case esriGeometryType.esriGeometryPolygon, esriGeometryType.esriGeometryMultiPatch
                    If TypeOf n Is NTS.Polygon Then n = f.CreateMultiPolygon(New NTS.Polygon() {DirectCast(n, NTS.Polygon)})
                Case esriGeometryType.esriGeometryMultipoint
                    If TypeOf n Is NTS.Point Then n = f.CreateMultiPoint(New NTS.Point() {DirectCast(n, NTS.Point)})
            End Select
            Return n
        End Function

        ''' <summary>Writes an empty table or feature class.</summary>
        Friend Shared Sub Create(ByVal t As Table)
            Save(t)
        End Sub

    End Class

End Namespace
