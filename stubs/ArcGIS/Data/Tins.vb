' Stand-in for ArcObjects TINs and surfaces (ESRI.ArcGIS.Geodatabase TIN interfaces): a TIN is a
' Delaunay triangulation (NetTopologySuite) of the points and line vertices given to it, kept in a
' folder as a text file of nodes and triangles. Surfaces give Z by linear interpolation on triangles.
Imports System.IO
Imports System.Globalization
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry
Imports NTS = NetTopologySuite.Geometries

Namespace ESRI.ArcGIS.Geodatabase

    ''' <summary>What every surface does from its Z function: elevations, void tests, interpolated shapes.</summary>
    Public MustInherit Class SurfaceBase
        Implements ISurface, IFunctionalSurface

        ''' <summary>Z at a place, NaN outside the surface.</summary>
        Friend MustOverride Function ZAt(ByVal x As Double, ByVal y As Double) As Double
        Friend MustOverride ReadOnly Property StepSize As Double
        Friend MustOverride Function DomainGeometry() As NTS.Geometry
        Public Function GetElevation(ByVal pPoint As IPoint) As Double Implements ISurface.GetElevation
            Return ZAt(pPoint.X, pPoint.Y)
        End Function
        Public Function Z(ByVal X As Double, ByVal Y As Double) As Double Implements ISurface.Z, IFunctionalSurface.Z
            Return ZAt(X, Y)
        End Function
        Public Function IsVoidZ(ByVal Z As Double) As Boolean Implements ISurface.IsVoidZ
            Return Double.IsNaN(Z)
        End Function

        ''' <summary>The shape with Z from the surface: lines and rings densified at the step size,
        ''' vertices off the surface left out; Nothing when nothing of it lies on the surface.</summary>
        Public Sub InterpolateShape(ByVal pShape As IGeometry, ByRef ppOutShape As IGeometry, Optional ByRef pStepSize As Object = Nothing) Implements ISurface.InterpolateShape
            Dim stp As Double = StepSize
            If pStepSize IsNot Nothing AndAlso Not TypeOf pStepSize Is Reflection.Missing Then stp = Convert.ToDouble(pStepSize, CultureInfo.InvariantCulture)
            ppOutShape = Nothing
            If pShape Is Nothing OrElse pShape.IsEmpty Then Return
            If TypeOf pShape Is Point Then
                Dim p = DirectCast(DirectCast(pShape, IClone).Clone(), Point)
                p.Z = ZAt(p.X, p.Y)
                If Double.IsNaN(p.Z) Then Return
                p.ZAware = True
                ppOutShape = p
                Return
            End If
            Dim src = TryCast(pShape, PointSet)
            If src Is Nothing Then Throw New ArgumentException("Can't interpolate a " & pShape.GeometryType.ToString())
            Dim outG = DirectCast(DirectCast(src, IClone).Clone(), PointSet)
            outG.m_parts.Clear()
            Dim closed = TypeOf src Is Polygon OrElse TypeOf src Is Ring
            For Each part In src.m_parts
                Dim dense As New List(Of Vtx)
                For i As Integer = 0 To part.Count - 1
                    dense.Add(part(i).Copy())
                    If i = part.Count - 1 OrElse Not TypeOf src Is CurveSet Then Continue For
                    Dim a = part(i), b = part(i + 1)
                    Dim l = Math.Sqrt((b.X - a.X) ^ 2 + (b.Y - a.Y) ^ 2)
                    Dim n = If(stp > 0, CInt(Math.Floor(l / stp)), 0)
                    For k As Integer = 1 To n
                        Dim t = k * stp / l
                        If t >= 1 Then Exit For
                        dense.Add(Vtx.Lerp(a, b, t))
                    Next
                Next
                Dim run As New List(Of Vtx)
                For Each v In dense
                    v.Z = ZAt(v.X, v.Y)
                    If Double.IsNaN(v.Z) Then
                        If run.Count > 0 AndAlso Not closed Then outG.m_parts.Add(run) : run = New List(Of Vtx)
                        Continue For
                    End If
                    run.Add(v)
                Next
                If run.Count > If(closed, 2, 1) Then outG.m_parts.Add(run)
            Next
            If outG.m_parts.Count = 0 Then Return
            outG.ZAware = True
            ppOutShape = outG
        End Sub
    End Class

    '====================================================================== TIN elements

    Public MustInherit Class TinElementBase
        Implements ITinElement
        Friend m_tin As Tin
        Friend m_index As Integer = -1
        Public ReadOnly Property Index As Integer Implements ITinElement.Index
            Get
                Return m_index
            End Get
        End Property
        Public ReadOnly Property IsEmpty As Boolean Implements ITinElement.IsEmpty
            Get
                Return m_tin Is Nothing OrElse m_index < 0
            End Get
        End Property
        Public MustOverride ReadOnly Property TagValue As Integer Implements ITinElement.TagValue
        Friend Sub SetTo(ByVal t As Tin, ByVal i As Integer)
            m_tin = t : m_index = i
        End Sub
    End Class

    Public Class TinNode
        Inherits TinElementBase
        Implements ITinNode
        Public Overrides ReadOnly Property TagValue As Integer
            Get
                Return m_tin.NodeTag(m_index)
            End Get
        End Property
        Public ReadOnly Property X As Double Implements ITinNode.X
            Get
                Return m_tin.Nodes(m_index).X
            End Get
        End Property
        Public ReadOnly Property Y As Double Implements ITinNode.Y
            Get
                Return m_tin.Nodes(m_index).Y
            End Get
        End Property
        Public ReadOnly Property Z As Double Implements ITinNode.Z
            Get
                Return m_tin.Nodes(m_index).Z
            End Get
        End Property
    End Class


    ''' <summary>Edge k of triangle t has index 3t + k; it runs from node k to node k+1 of the triangle.</summary>
    Public Class TinEdge
        Inherits TinElementBase
        Implements ITinEdge
        Public Overrides ReadOnly Property TagValue As Integer
            Get
                Return 0
            End Get
        End Property
        Private Function NodeAt(ByVal k As Integer) As ITinNode
            Dim n As New TinNode()
            n.SetTo(m_tin, m_tin.Tris(m_index \ 3)((m_index Mod 3 + k) Mod 3))
            Return n
        End Function
        Public ReadOnly Property FromNode As ITinNode Implements ITinEdge.FromNode
            Get
                Return NodeAt(0)
            End Get
        End Property
        Public ReadOnly Property ToNode As ITinNode Implements ITinEdge.ToNode
            Get
                Return NodeAt(1)
            End Get
        End Property
        Public ReadOnly Property Type As esriTinEdgeType Implements ITinEdge.Type
            Get
                Return m_tin.EdgeType(m_index)
            End Get
        End Property
    End Class


    Public Class TinTriangle
        Inherits TinElementBase
        Implements ITinTriangle, ITinFeatureSeed
        Public Overrides ReadOnly Property TagValue As Integer
            Get
                Return m_tin.TriTag(m_index)
            End Get
        End Property
        Public ReadOnly Property Node(ByVal Index As Integer) As ITinNode Implements ITinTriangle.Node
            Get
                Dim n As New TinNode()
                n.SetTo(m_tin, m_tin.Tris(m_index)(Index))
                Return n
            End Get
        End Property
        Public Sub QueryCentroid(ByVal pCentroid As IPoint) Implements ITinTriangle.QueryCentroid
            Dim t = m_tin.Tris(m_index)
            Dim a = m_tin.Nodes(t(0)), b = m_tin.Nodes(t(1)), c = m_tin.Nodes(t(2))
            pCentroid.PutCoords((a.X + b.X + c.X) / 3, (a.Y + b.Y + c.Y) / 3)
            pCentroid.Z = (a.Z + b.Z + c.Z) / 3
        End Sub
        Public Property UseTagValue As Boolean Implements ITinFeatureSeed.UseTagValue
    End Class


    Public Class TinValueFilter
        Implements ITinValueFilter
        Public Property ActiveBound As esriTinBoundType = esriTinBoundType.esriTinUniqueValue Implements ITinValueFilter.ActiveBound
        Public Property UniqueValue As Double Implements ITinValueFilter.UniqueValue
        Friend Function Passes(ByVal tin As Tin, ByVal tri As Integer) As Boolean
            ' Only the tag equality with UniqueValue is tested and ActiveBound is never read, so a
            ' range filter set through ActiveBound has no effect in this stub, unlike ArcObjects,
            ' where ITinValueFilter also filters against lower and upper bounds.
            Return tin.TriTag(tri) = UniqueValue
        End Function
    End Class

    Public Class TinValueFilterClass
        Inherits TinValueFilter
    End Class

    Friend NotInheritable Class EnumTinNode
        Implements IEnumTinNode
        Private ReadOnly m_tin As Tin
        Private ReadOnly m_nodes As List(Of Integer)
        Private m_pos As Integer
        Friend Sub New(ByVal t As Tin, ByVal nodes As List(Of Integer))
            m_tin = t : m_nodes = nodes
        End Sub
        ''' <summary>Sets the node to the next one, or empties it past the last.</summary>
        Public Sub QueryNext(ByVal pNode As ITinNode) Implements IEnumTinNode.QueryNext
            Dim n = DirectCast(pNode, TinNode)
            If m_pos >= m_nodes.Count Then n.SetTo(m_tin, -1) : Return
            n.SetTo(m_tin, m_nodes(m_pos))
            m_pos += 1
        End Sub
        Public Sub Reset() Implements IEnumTinNode.Reset
            m_pos = 0
        End Sub
    End Class

    Friend NotInheritable Class EnumTinTriangle
        Implements IEnumTinTriangle, ITinPolygon
        Private ReadOnly m_tin As Tin
        Private ReadOnly m_tris As List(Of Integer)
        Private m_pos As Integer
        Private m_stripPos As Integer
        Friend Sub New(ByVal t As Tin, ByVal tris As List(Of Integer))
            m_tin = t : m_tris = tris
        End Sub
        Friend ReadOnly Property Indices As List(Of Integer)
            Get
                Return m_tris
            End Get
        End Property
        Public Sub QueryNext(ByVal pTriangle As ITinTriangle) Implements IEnumTinTriangle.QueryNext
            Dim tt = DirectCast(pTriangle, TinTriangle)
            If m_pos >= m_tris.Count Then tt.SetTo(m_tin, -1) : Return
            tt.SetTo(m_tin, m_tris(m_pos))
            m_pos += 1
        End Sub
        ''' <summary>Node indices of strips: here each triangle is its own strip of three nodes.</summary>
        Public Function NextTriangleStripIndices(ByVal maxStripSize As Integer) As ILongArray Implements IEnumTinTriangle.NextTriangleStripIndices
            ' maxStripSize is ignored, and every strip holds the three nodes of one triangle,
            ' unlike ArcObjects, which joins neighbouring triangles into longer strips up to that
            ' size.
            If m_stripPos >= m_tris.Count Then Return Nothing
            Dim a As New LongArray()
            For Each n In m_tin.Tris(m_tris(m_stripPos))
                a.Add(n)
            Next
            m_stripPos += 1
            Return a
        End Function
        Public Sub Reset() Implements IEnumTinTriangle.Reset
            m_pos = 0 : m_stripPos = 0
        End Sub
        Public ReadOnly Property AsTriangles As IEnumTinTriangle Implements ITinPolygon.AsTriangles
            Get
                Return New EnumTinTriangle(m_tin, m_tris)
            End Get
        End Property
    End Class

    '====================================================================== the TIN

    Public Class Tin
        Inherits SurfaceBase
        Implements ITinAdvanced2, ITinEdit, ITinFeatureEdit, ITinSurface, ITinSelection, IDataset, IGeoDataset

        Private Const DataFile As String = "tin.txt"
        Friend Owner As Workspace
        Friend Folder As String
        Friend Nodes As New List(Of Vtx)
        Friend NodeTag As New List(Of Integer)
        Friend Tris As New List(Of Integer())
        Friend TriTag As New List(Of Integer)
        Friend InsideData As New List(Of Boolean)
        Private m_edgeTypes As New Dictionary(Of Integer, esriTinEdgeType)
        Private m_hardLines As New List(Of Tuple(Of Vtx, Vtx, esriTinEdgeType))
        Private m_clips As New List(Of NTS.Geometry)
        Private m_dirty As Boolean
        Private m_editing As Boolean
        Private m_memEditing As Boolean
        Private m_extent As IEnvelope
        Private m_sr As ISpatialReference
        Private ReadOnly m_selection As New Dictionary(Of esriTinElementType, HashSet(Of Integer))
        Private m_nextTag As Integer = 1
        Private m_index As NetTopologySuite.Index.Strtree.STRtree(Of Integer)
        Private m_indexCount As Integer = -1

        Friend Shared Function IsTinFolder(ByVal d As String) As Boolean
            Return File.Exists(IO.Path.Combine(d, DataFile))
        End Function

        '---- storage
        Friend Shared Function Load(ByVal ws As Workspace, ByVal folder As String) As Tin
            Dim t As New Tin() With {.Owner = ws, .Folder = folder}
            t.ReadFile(IO.Path.Combine(folder, DataFile))
            Return t
        End Function

        Private Sub ReadFile(ByVal f As String)
            Dim inv = CultureInfo.InvariantCulture
            Nodes.Clear() : NodeTag.Clear() : Tris.Clear() : TriTag.Clear() : InsideData.Clear() : m_edgeTypes.Clear() : m_index = Nothing
            For Each line In File.ReadAllLines(f)
                Dim a = line.Split(" "c)
                Select Case a(0)
                    Case "N"
                        Nodes.Add(New Vtx(Double.Parse(a(1), inv), Double.Parse(a(2), inv), Double.Parse(a(3), inv), Double.NaN))
                        NodeTag.Add(Integer.Parse(a(4), inv))
                    Case "T"
                        Tris.Add({Integer.Parse(a(1), inv), Integer.Parse(a(2), inv), Integer.Parse(a(3), inv)})
                        TriTag.Add(Integer.Parse(a(4), inv))
                        InsideData.Add(a(5) = "1")
                    Case "E" : m_edgeTypes(Integer.Parse(a(1), inv)) = CType(Integer.Parse(a(2), inv), esriTinEdgeType)
                    Case "S" : m_sr = SpatialReferenceStandIn.FromWkt(line.Substring(2))
                End Select
            Next
            m_nextTag = If(TriTag.Count > 0, TriTag.Max() + 1, 1)
        End Sub

        Private Sub WriteFile(ByVal folder As String)
            Directory.CreateDirectory(folder)
            Dim inv = CultureInfo.InvariantCulture
            Dim sb As New Text.StringBuilder()
            If m_sr IsNot Nothing AndAlso TypeOf m_sr Is IESRISpatialReference Then
                Dim wkt As String = Nothing, n As Integer
                DirectCast(m_sr, IESRISpatialReference).ExportToESRISpatialReference(wkt, n)
                sb.AppendLine("S " & wkt)
            End If
            For i As Integer = 0 To Nodes.Count - 1
                sb.AppendLine(String.Format(inv, "N {0:R} {1:R} {2:R} {3}", Nodes(i).X, Nodes(i).Y, Nodes(i).Z, NodeTag(i)))
            Next
            For i As Integer = 0 To Tris.Count - 1
                sb.AppendLine(String.Format(inv, "T {0} {1} {2} {3} {4}", Tris(i)(0), Tris(i)(1), Tris(i)(2), TriTag(i), If(InsideData(i), 1, 0)))
            Next
            For Each kv In m_edgeTypes
                sb.AppendLine(String.Format(inv, "E {0} {1}", kv.Key, CInt(kv.Value)))
            Next
            File.WriteAllText(IO.Path.Combine(folder, DataFile), sb.ToString())
        End Sub

        '---- building
        ''' <summary>Triangulates the nodes: Delaunay, conforming to the hard and soft lines (points
        ''' the lines need are added with Z taken along the line); then clips, tags and edge types.
        ''' Tags and the data area of an earlier triangulation carry over to the triangles whose
        ''' centres they held.</summary>
        Private Sub Triangulate()
            If Not m_dirty Then Return
            m_dirty = False
            m_index = Nothing
            Dim oldGeoms = Enumerable.Range(0, Tris.Count).Select(Function(k) TriangleGeometry(k)).ToList()
            Dim oldTags = TriTag.ToList(), oldInside = InsideData.ToList()
            Dim oldEdges As New Dictionary(Of Tuple(Of Integer, Integer), esriTinEdgeType)
            For Each kv In m_edgeTypes
                Dim a = Tris(kv.Key \ 3)(kv.Key Mod 3), c = Tris(kv.Key \ 3)((kv.Key Mod 3 + 1) Mod 3)
                oldEdges(Tuple.Create(Math.Min(a, c), Math.Max(a, c))) = kv.Value
            Next
            Tris.Clear() : TriTag.Clear() : InsideData.Clear() : m_edgeTypes.Clear()
            Dim distinct As New Dictionary(Of Tuple(Of Double, Double), Integer)
            Dim keep As New List(Of Integer)
            For i As Integer = 0 To Nodes.Count - 1
                Dim k = Tuple.Create(Nodes(i).X, Nodes(i).Y)
                If Not distinct.ContainsKey(k) Then distinct(k) = i : keep.Add(i)
            Next
            If keep.Count < 3 Then Return
            Dim f = GeometryBase.Factory
            Dim sites = keep.Select(Function(i) New NTS.Coordinate(Nodes(i).X, Nodes(i).Y)).ToList()
            Dim triGeoms As NTS.Geometry = Nothing
            Dim lines = m_hardLines.Where(Function(h) Not h.Item1.SameXY(h.Item2)).Select(Function(h) f.CreateLineString({New NTS.Coordinate(h.Item1.X, h.Item1.Y), New NTS.Coordinate(h.Item2.X, h.Item2.Y)})).ToArray()
            If lines.Length > 0 Then
                Try
                    Dim cb As New NetTopologySuite.Triangulate.ConformingDelaunayTriangulationBuilder()
                    cb.SetSites(f.CreateMultiPointFromCoords(sites.ToArray()))
                    cb.Constraints = f.CreateMultiLineString(lines)
                    triGeoms = cb.GetTriangles(f)
                Catch ex As Exception
                    triGeoms = Nothing   ' the lines can't be honoured: plain Delaunay below
                End Try
            End If
            If triGeoms Is Nothing Then
                Dim b As New NetTopologySuite.Triangulate.DelaunayTriangulationBuilder()
                b.SetSites(sites)
                triGeoms = b.GetTriangles(f)
            End If
            For i As Integer = 0 To triGeoms.NumGeometries - 1
                Dim cs = triGeoms.GetGeometryN(i).Coordinates
                Dim idx(2) As Integer
                For k As Integer = 0 To 2
                    Dim key = Tuple.Create(cs(k).X, cs(k).Y)
                    If Not distinct.TryGetValue(key, idx(k)) Then
                        idx(k) = Nodes.Count
                        Nodes.Add(New Vtx(cs(k).X, cs(k).Y, ZOnLines(cs(k).X, cs(k).Y), Double.NaN))
                        NodeTag.Add(0)
                        distinct(key) = idx(k)
                    End If
                Next
                Tris.Add(idx)
                TriTag.Add(0)
                InsideData.Add(True)
            Next
            Dim oldIndex As NetTopologySuite.Index.Strtree.STRtree(Of Integer) = Nothing
            If oldGeoms.Count > 0 Then
                oldIndex = New NetTopologySuite.Index.Strtree.STRtree(Of Integer)()
                For k As Integer = 0 To oldGeoms.Count - 1
                    oldIndex.Insert(oldGeoms(k).EnvelopeInternal, k)
                Next
            End If
            For t As Integer = 0 To Tris.Count - 1
                Dim cen = CentroidOf(t)
                If oldIndex IsNot Nothing Then
                    For Each k In oldIndex.Query(cen.EnvelopeInternal)
                        If oldGeoms(k).Covers(cen) Then TriTag(t) = oldTags(k) : InsideData(t) = oldInside(k) : Exit For
                    Next
                End If
            Next
            For Each clip In m_clips
                Dim prep = NTS.Prepared.PreparedGeometryFactory.Prepare(clip)
                For t As Integer = 0 To Tris.Count - 1
                    If Not prep.Covers(CentroidOf(t)) Then InsideData(t) = False
                Next
            Next
            For e As Integer = 0 To Tris.Count * 3 - 1
                Dim ia = Tris(e \ 3)(e Mod 3), ic = Tris(e \ 3)((e Mod 3 + 1) Mod 3)
                Dim old As esriTinEdgeType
                If oldEdges.TryGetValue(Tuple.Create(Math.Min(ia, ic), Math.Max(ia, ic)), old) Then m_edgeTypes(e) = old
                Dim a = Nodes(ia), c = Nodes(ic)
                For Each hl In m_hardLines
                    If OnSegment(a, hl.Item1, hl.Item2) AndAlso OnSegment(c, hl.Item1, hl.Item2) Then m_edgeTypes(e) = hl.Item3 : Exit For
                Next
            Next
        End Sub

        ''' <summary>Z at a point on one of the lines added (NaN when on none).</summary>
        Private Function ZOnLines(ByVal x As Double, ByVal y As Double) As Double
            Dim p As New Vtx(x, y, Double.NaN, Double.NaN)
            For Each hl In m_hardLines
                If OnSegment(p, hl.Item1, hl.Item2) Then
                    Dim l2 = (hl.Item2.X - hl.Item1.X) ^ 2 + (hl.Item2.Y - hl.Item1.Y) ^ 2
                    Dim tt = If(l2 > 0, ((x - hl.Item1.X) * (hl.Item2.X - hl.Item1.X) + (y - hl.Item1.Y) * (hl.Item2.Y - hl.Item1.Y)) / l2, 0)
                    Return hl.Item1.Z + (hl.Item2.Z - hl.Item1.Z) * tt
                End If
            Next
            Return Double.NaN
        End Function

        Private Shared Function OnSegment(ByVal p As Vtx, ByVal a As Vtx, ByVal b As Vtx) As Boolean
            Dim l = Math.Sqrt((b.X - a.X) ^ 2 + (b.Y - a.Y) ^ 2)
            If l = 0 Then Return p.SameXY(a)
            Dim cross = Math.Abs((b.X - a.X) * (p.Y - a.Y) - (b.Y - a.Y) * (p.X - a.X)) / l
            Dim t = ((p.X - a.X) * (b.X - a.X) + (p.Y - a.Y) * (b.Y - a.Y)) / (l * l)
            Return cross < 0.000001 * Math.Max(1, l) AndAlso t >= -0.000001 AndAlso t <= 1.000001
        End Function

        Private Function CentroidOf(ByVal t As Integer) As NTS.Point
            Dim a = Nodes(Tris(t)(0)), b = Nodes(Tris(t)(1)), c = Nodes(Tris(t)(2))
            Return GeometryBase.Factory.CreatePoint(New NTS.Coordinate((a.X + b.X + c.X) / 3, (a.Y + b.Y + c.Y) / 3))
        End Function

        Friend Function TriangleGeometry(ByVal t As Integer) As NTS.Polygon
            Dim cs = Tris(t).Select(Function(i) CType(New NTS.CoordinateZ(Nodes(i).X, Nodes(i).Y, Nodes(i).Z), NTS.Coordinate)).ToList()
            cs.Add(cs(0).Copy())
            Return GeometryBase.Factory.CreatePolygon(cs.ToArray())
        End Function

        Private Sub AddNode(ByVal x As Double, ByVal y As Double, ByVal z As Double, ByVal tag As Integer)
            If Double.IsNaN(z) Then Return
            Nodes.Add(New Vtx(x, y, z, Double.NaN))
            NodeTag.Add(tag)
            m_dirty = True
            If m_extent Is Nothing Then m_extent = New Envelope()
            DirectCast(m_extent, Envelope).ExpandToInclude(x, y, z)
        End Sub

        ''' <summary>Adds a shape's vertices; lines become hard or soft edges, polygons clip or tag.</summary>
        Private Sub AddGeometry(ByVal shape As IGeometry, ByVal type As esriTinSurfaceType, ByVal tag As Integer, ByVal zField As Double, ByVal useShapeZ As Boolean)
            If shape Is Nothing OrElse shape.IsEmpty Then Return
            Dim gb = DirectCast(shape, GeometryBase)
            Dim zOf As Func(Of Vtx, Double) = Function(v) If(useShapeZ, v.Z, If(Double.IsNaN(zField), ZAt(v.X, v.Y), zField))
            Dim zLess = type = esriTinSurfaceType.esriTinHardClip OrElse type = esriTinSurfaceType.esriTinSoftClip OrElse type = esriTinSurfaceType.esriTinZLessHardLine OrElse type = esriTinSurfaceType.esriTinZLessSoftLine
            If type = esriTinSurfaceType.esriTinHardClip OrElse type = esriTinSurfaceType.esriTinSoftClip Then
                m_clips.Add(gb.ToNts())
                m_dirty = True
                Return
            End If
            Dim edgeType As esriTinEdgeType = If(type = esriTinSurfaceType.esriTinHardLine OrElse type = esriTinSurfaceType.esriTinZLessHardLine, esriTinEdgeType.esriTinHardEdge, If(type = esriTinSurfaceType.esriTinSoftLine, esriTinEdgeType.esriTinSoftEdge, esriTinEdgeType.esriTinRegularEdge))
            For Each v In gb.AllVertices().ToList()
                Dim z = zOf(v)
                If zLess AndAlso Double.IsNaN(z) Then Continue For
                AddNode(v.X, v.Y, z, tag)
            Next
            If TypeOf gb Is CurveSet AndAlso edgeType <> esriTinEdgeType.esriTinRegularEdge Then
                For Each s In DirectCast(gb, CurveSet).AllSegs()
                    m_hardLines.Add(Tuple.Create(s.Item1, s.Item2, edgeType))
                Next
            End If
        End Sub

        '---- ITin / ITinAdvanced
        Public ReadOnly Property Extent As IEnvelope Implements ITin.Extent, IGeoDataset.Extent
            Get
                Dim e As New Envelope()
                For Each n In Nodes
                    e.ExpandToInclude(n.X, n.Y, n.Z)
                Next
                e.SpatialReference = m_sr
                Return e
            End Get
        End Property
        Public ReadOnly Property IsEmpty As Boolean Implements ITin.IsEmpty
            Get
                Return Nodes.Count = 0
            End Get
        End Property
        Public Sub Init(ByVal tinFileName As String) Implements ITinAdvanced.Init
            If Not IsTinFolder(tinFileName) Then Throw New DirectoryNotFoundException("TIN not found: " & tinFileName)
            Folder = tinFileName
            Owner = New Workspace(IO.Path.GetDirectoryName(tinFileName), WorkspaceKind.Folder, New ESRI.ArcGIS.DataSourcesFile.TinWorkspaceFactory())
            ReadFile(IO.Path.Combine(tinFileName, DataFile))
        End Sub
        Public ReadOnly Property TriangleCount As Integer Implements ITinAdvanced.TriangleCount
            Get
                Triangulate()
                Return Tris.Count
            End Get
        End Property
        Public ReadOnly Property ProcessCancelled As Boolean Implements ITinAdvanced.ProcessCancelled
            Get
                Return TrackCancel IsNot Nothing AndAlso Not TrackCancel.Continue()
            End Get
        End Property
        Public Property TrackCancel As ITrackCancel Implements ITinAdvanced.TrackCancel
        Public Sub QueryTriangle(ByVal Index As Integer, ByVal pTriangle As ITinTriangle) Implements ITinAdvanced.QueryTriangle
            Triangulate()
            DirectCast(pTriangle, TinTriangle).SetTo(Me, If(Index >= 0 AndAlso Index < Tris.Count, Index, -1))
        End Sub

        ''' <summary>Triangles reachable from the seed across shared edges that pass the filter (or
        ''' share the seed's tag), stopping at hard edges when no filter is given.</summary>
        Public Function ExtractPolygon(ByVal pSeed As ITinElement, ByVal pFilter As ITinFilter, ByVal bUseTagValue As Boolean) As ITinPolygon Implements ITinAdvanced.ExtractPolygon
            Triangulate()
            Dim seed = DirectCast(pSeed, TinElementBase)
            If seed.IsEmpty Then Return New EnumTinTriangle(Me, New List(Of Integer))
            Dim filt = TryCast(pFilter, TinValueFilter)
            Dim seedTag = TriTag(seed.Index)
            Dim passes As Func(Of Integer, Boolean) = Function(t)
                                                          If filt IsNot Nothing Then Return filt.Passes(Me, t)
                                                          If bUseTagValue Then Return TriTag(t) = seedTag
                                                          Return InsideData(t) = InsideData(seed.Index)
                                                      End Function
            Dim edgeOwner As New Dictionary(Of Tuple(Of Integer, Integer), List(Of Integer))
            For t As Integer = 0 To Tris.Count - 1
                For k As Integer = 0 To 2
                    Dim a = Tris(t)(k), b = Tris(t)((k + 1) Mod 3)
                    Dim key = Tuple.Create(Math.Min(a, b), Math.Max(a, b))
                    If Not edgeOwner.ContainsKey(key) Then edgeOwner(key) = New List(Of Integer)
                    edgeOwner(key).Add(t)
                Next
            Next
            Dim result As New List(Of Integer), seen As New HashSet(Of Integer) From {seed.Index}
            Dim q As New Queue(Of Integer)
            q.Enqueue(seed.Index)
            While q.Count > 0
                Dim t = q.Dequeue()
                result.Add(t)
                For k As Integer = 0 To 2
                    If filt Is Nothing AndAlso Not bUseTagValue AndAlso EdgeType(3 * t + k) = esriTinEdgeType.esriTinHardEdge Then Continue For
                    Dim a = Tris(t)(k), b = Tris(t)((k + 1) Mod 3)
                    For Each n In edgeOwner(Tuple.Create(Math.Min(a, b), Math.Max(a, b)))
                        If seen.Add(n) AndAlso passes(n) Then q.Enqueue(n)
                    Next
                Next
            End While
            result.Sort()
            Return New EnumTinTriangle(Me, result)
        End Function

        Friend Function EdgeType(ByVal e As Integer) As esriTinEdgeType
            Dim t As esriTinEdgeType
            If m_edgeTypes.TryGetValue(e, t) Then Return t
            Return esriTinEdgeType.esriTinRegularEdge
        End Function

        Public Function GenerateUniqueTagValue(ByVal elementType As esriTinElementType) As Integer Implements ITinAdvanced2.GenerateUniqueTagValue
            Dim used = If(elementType = esriTinElementType.esriTinNode, NodeTag, TriTag)
            Dim v = Math.Max(m_nextTag, If(used.Count > 0, used.Max() + 1, 1))
            m_nextTag = v + 1
            Return v
        End Function
        Public Sub QueryElementAsGeometry(ByVal elementType As esriTinElementType, ByVal Index As Integer, ByVal pGeometry As IGeometry) Implements ITinAdvanced2.QueryElementAsGeometry
            Triangulate()
            Select Case elementType
                Case esriTinElementType.esriTinNode
                    Dim p = DirectCast(pGeometry, IPoint)
                    p.PutCoords(Nodes(Index).X, Nodes(Index).Y)
                    p.Z = Nodes(Index).Z
                    p.SpatialReference = m_sr
                Case esriTinElementType.esriTinTriangle
                    Dim ps = DirectCast(pGeometry, PointSet)
                    ps.m_parts.Clear()
                    Dim part = Tris(Index).Select(Function(i) Nodes(i).Copy()).ToList()
                    part.Add(part(0).Copy())
                    ps.m_parts.Add(part)
                    ps.ZAware = True
                Case Else
                    Dim ps = DirectCast(pGeometry, PointSet)
                    ps.m_parts.Clear()
                    Dim t = Tris(Index \ 3), k = Index Mod 3
                    ps.m_parts.Add(New List(Of Vtx) From {Nodes(t(k)).Copy(), Nodes(t((k + 1) Mod 3)).Copy()})
                    ps.ZAware = True
            End Select
        End Sub
        ''' <summary>The edge nearest a point; tells whether it is a hard edge.</summary>
        Public Sub QueryNearestEdge(ByVal pPoint As IPoint, ByVal pEdge As ITinEdge, ByRef pbHardEdge As Boolean) Implements ITinAdvanced2.QueryNearestEdge
            Triangulate()
            Dim best = -1, bestD = Double.MaxValue
            For e As Integer = 0 To Tris.Count * 3 - 1
                Dim a = Nodes(Tris(e \ 3)(e Mod 3)), b = Nodes(Tris(e \ 3)((e Mod 3 + 1) Mod 3))
                Dim dx = b.X - a.X, dy = b.Y - a.Y, l2 = dx * dx + dy * dy
                Dim t = If(l2 > 0, Math.Max(0, Math.Min(1, ((pPoint.X - a.X) * dx + (pPoint.Y - a.Y) * dy) / l2)), 0)
                Dim d = (pPoint.X - a.X - t * dx) ^ 2 + (pPoint.Y - a.Y - t * dy) ^ 2
                If d < bestD Then bestD = d : best = e
            Next
            DirectCast(pEdge, TinEdge).SetTo(Me, best)
            pbHardEdge = best >= 0 AndAlso EdgeType(best) = esriTinEdgeType.esriTinHardEdge
        End Sub

        '---- ITinEdit
        Public Sub InitNew(ByVal pExtent As IEnvelope) Implements ITinEdit.InitNew
            Nodes.Clear() : NodeTag.Clear() : Tris.Clear() : TriTag.Clear() : InsideData.Clear() : m_index = Nothing
            m_hardLines.Clear() : m_clips.Clear() : m_edgeTypes.Clear()
            m_extent = pExtent
            If pExtent IsNot Nothing Then m_sr = pExtent.SpatialReference
            m_editing = True
        End Sub
        Public Sub SetSpatialReference(ByVal pSpatialReference As ISpatialReference) Implements ITinEdit.SetSpatialReference
            m_sr = pSpatialReference
        End Sub
        Public Sub AddFromFeatureClass(ByVal pFeatureClass As IFeatureClass, ByVal pFilter As IQueryFilter, ByVal pHeightField As IField, ByVal pTagValueField As IField, ByVal Type As esriTinSurfaceType, Optional ByRef pbUseShapeZ As Object = Nothing) Implements ITinEdit.AddFromFeatureClass
            Dim fc = DirectCast(pFeatureClass, FeatureClass)
            Dim hi = If(pHeightField Is Nothing, -1, fc.FindField(pHeightField.Name))
            Dim ti = If(pTagValueField Is Nothing, -1, fc.FindField(pTagValueField.Name))
            Dim useZ = If(pbUseShapeZ Is Nothing OrElse TypeOf pbUseShapeZ Is Reflection.Missing, hi < 0, CBool(pbUseShapeZ))
            Dim si = fc.FieldList.ShapeIndex
            For Each id In fc.Query(pFilter)
                Dim row = fc.RowStore(id)
                Dim z As Double = Double.NaN
                If hi >= 0 AndAlso row(hi) IsNot Nothing AndAlso Not IsDBNull(row(hi)) AndAlso fc.FieldList.Field(hi).Type <> esriFieldType.esriFieldTypeGeometry Then z = Convert.ToDouble(row(hi), CultureInfo.InvariantCulture)
                If hi >= 0 AndAlso fc.FieldList.Field(hi).Type = esriFieldType.esriFieldTypeGeometry Then useZ = True
                Dim tag = If(ti >= 0 AndAlso row(ti) IsNot Nothing AndAlso Not IsDBNull(row(ti)), Convert.ToInt32(row(ti), CultureInfo.InvariantCulture), 0)
                AddGeometry(TryCast(row(si), IGeometry), Type, tag, z, useZ)
            Next
            If m_sr Is Nothing Then m_sr = fc.SpatialReference
        End Sub
        Public Sub AddShape(ByVal pShape As IGeometry, ByVal Type As esriTinSurfaceType, ByVal tagValue As Integer, Optional ByRef pbUseShapeZ As Object = Nothing) Implements ITinEdit.AddShape
            Dim useZ = If(pbUseShapeZ Is Nothing OrElse TypeOf pbUseShapeZ Is Reflection.Missing, False, CBool(pbUseShapeZ))
            AddGeometry(pShape, Type, tagValue, Double.NaN, useZ)
        End Sub
        Public Sub AddShapeZ(ByVal pShape As IGeometry, ByVal Type As esriTinSurfaceType, ByVal tagValue As Integer, Optional ByRef pbUseShapeZ As Object = Nothing) Implements ITinEdit.AddShapeZ
            AddGeometry(pShape, Type, tagValue, Double.NaN, True)
        End Sub
        Public ReadOnly Property IsInEditMode As Boolean Implements ITinEdit.IsInEditMode
            Get
                Return m_editing
            End Get
        End Property
        Public Function StartEditing() As Boolean Implements ITinEdit.StartEditing
            m_editing = True
            Return True
        End Function
        Public Sub StopEditing(ByVal saveEdits As Boolean) Implements ITinEdit.StopEditing
            If saveEdits AndAlso Folder IsNot Nothing Then Save()
            If Not saveEdits AndAlso Folder IsNot Nothing AndAlso IsTinFolder(Folder) Then ReadFile(IO.Path.Combine(Folder, DataFile))
            m_editing = False : m_memEditing = False
        End Sub
        Public Sub Save() Implements ITinEdit.Save
            If Folder Is Nothing Then Throw New InvalidOperationException("The TIN has no location yet: use SaveAs")
            Triangulate()
            WriteFile(Folder)
        End Sub
        Public Sub SaveAs(ByVal tinName As String, Optional ByRef pbOverwrite As Object = Nothing) Implements ITinEdit.SaveAs
            Dim overwrite = pbOverwrite IsNot Nothing AndAlso Not TypeOf pbOverwrite Is Reflection.Missing AndAlso CBool(pbOverwrite)
            If Directory.Exists(tinName) AndAlso IsTinFolder(tinName) AndAlso Not overwrite Then Throw New IOException("The TIN already exists: " & tinName)
            Triangulate()
            WriteFile(tinName)
            Folder = tinName
            Owner = New Workspace(IO.Path.GetDirectoryName(IO.Path.GetFullPath(tinName)), WorkspaceKind.Folder, New ESRI.ArcGIS.DataSourcesFile.TinWorkspaceFactory())
        End Sub
        Public Sub SetEdgeType(ByVal Index As Integer, ByVal Type As esriTinEdgeType) Implements ITinEdit.SetEdgeType
            Triangulate()
            m_edgeTypes(Index) = Type
        End Sub
        Public Sub SetTriangleInsideDataArea(ByVal Index As Integer) Implements ITinEdit.SetTriangleInsideDataArea
            Triangulate()
            InsideData(Index) = True
        End Sub
        Public Sub SetTriangleOutsideDataArea(ByVal Index As Integer) Implements ITinEdit.SetTriangleOutsideDataArea
            Triangulate()
            InsideData(Index) = False
        End Sub

        '---- ITinFeatureEdit
        Public ReadOnly Property IsInMemoryEditMode As Boolean Implements ITinFeatureEdit.IsInMemoryEditMode
            Get
                Return m_memEditing
            End Get
        End Property
        Public Sub StartInMemoryEditing() Implements ITinFeatureEdit.StartInMemoryEditing
            m_memEditing = True : m_editing = True
        End Sub
        ''' <summary>Adds a polygon with Z as hard edges; triangles inside it take the tag, and the
        ''' seed is set to one of them.</summary>
        Public Sub AddPolygonZ(ByVal pPolygon As IPolygon, ByVal edgeType As esriTinEdgeType, ByVal tagValue As Integer, ByVal NodeTagValue As Integer, ByVal bAddAsNodes As Integer, ByVal pSeed As ITinTriangle) Implements ITinFeatureEdit.AddPolygonZ
            AddGeometry(pPolygon, If(edgeType = esriTinEdgeType.esriTinHardEdge, esriTinSurfaceType.esriTinHardLine, esriTinSurfaceType.esriTinSoftLine), NodeTagValue, Double.NaN, True)
            Triangulate()
            Dim prep = NTS.Prepared.PreparedGeometryFactory.Prepare(GeometryConvert.ToNts(pPolygon))
            Dim first = -1
            For t As Integer = 0 To Tris.Count - 1
                If prep.Covers(CentroidOf(t)) Then
                    TriTag(t) = tagValue
                    If first < 0 Then first = t
                End If
            Next
            If pSeed IsNot Nothing Then DirectCast(pSeed, TinTriangle).SetTo(Me, first)
        End Sub

        '---- surface
        ''' <summary>Z on the triangle holding (x, y) (inside the data area), NaN elsewhere.</summary>
        Friend Overrides Function ZAt(ByVal x As Double, ByVal y As Double) As Double
            Triangulate()
            If m_index Is Nothing OrElse m_indexCount <> Tris.Count Then
                m_index = New NetTopologySuite.Index.Strtree.STRtree(Of Integer)()
                For k As Integer = 0 To Tris.Count - 1
                    Dim e As New NTS.Envelope()
                    For Each n In Tris(k)
                        e.ExpandToInclude(Nodes(n).X, Nodes(n).Y)
                    Next
                    m_index.Insert(e, k)
                Next
                m_indexCount = Tris.Count
            End If
            For Each t In m_index.Query(New NTS.Envelope(x, x, y, y))
                If Not InsideData(t) Then Continue For
                Dim a = Nodes(Tris(t)(0)), b = Nodes(Tris(t)(1)), c = Nodes(Tris(t)(2))
                Dim d = (b.Y - c.Y) * (a.X - c.X) + (c.X - b.X) * (a.Y - c.Y)
                If d = 0 Then Continue For
                Dim l1 = ((b.Y - c.Y) * (x - c.X) + (c.X - b.X) * (y - c.Y)) / d
                Dim l2 = ((c.Y - a.Y) * (x - c.X) + (a.X - c.X) * (y - c.Y)) / d
                Dim l3 = 1 - l1 - l2
                Const eps As Double = -0.000000001
                If l1 >= eps AndAlso l2 >= eps AndAlso l3 >= eps Then Return l1 * a.Z + l2 * b.Z + l3 * c.Z
            Next
            Return Double.NaN
        End Function
        Friend Overrides ReadOnly Property StepSize As Double
            Get
                Dim e = Extent
                Return If(e.IsEmpty, 1, Math.Max(e.Width, e.Height) / 250)
            End Get
        End Property
        Friend Overrides Function DomainGeometry() As NTS.Geometry
            Triangulate()
            Dim polys = Enumerable.Range(0, Tris.Count).Where(Function(t) InsideData(t)).Select(Function(t) CType(TriangleGeometry(t), NTS.Geometry)).ToList()
            If polys.Count = 0 Then Return GeometryBase.Factory.CreatePolygon()
            Return NetTopologySuite.Operation.Union.CascadedPolygonUnion.Union(polys)
        End Function

        ''' <summary>Volume and area of the surface above or below a plane (z-factor scales heights).</summary>
        Public Sub GetPartialVolumeAndArea(ByVal reference As Double, ByVal Type As esriPlaneReferenceType, ByVal pTriangles As IEnumTinTriangle, ByRef pVolume As Double, ByRef pArea As Double, ByRef pProjectedArea As Double) Implements ITinSurface.GetPartialVolumeAndArea
            Triangulate()
            pVolume = 0 : pArea = 0 : pProjectedArea = 0
            Dim which As IEnumerable(Of Integer) = Enumerable.Range(0, Tris.Count)
            If pTriangles IsNot Nothing Then which = DirectCast(pTriangles, EnumTinTriangle).Indices
            For Each t In which
                If Not InsideData(t) Then Continue For
                Dim pts = Tris(t).Select(Function(i) New Vtx(Nodes(i).X, Nodes(i).Y, (Nodes(i).Z - reference) * If(Type = esriPlaneReferenceType.esriPlaneReferenceAbove, 1, -1), Double.NaN)).ToList()
                ClipTriangle(pts, pVolume, pArea, pProjectedArea)
            Next
        End Sub

        ''' <summary>Adds the part of a triangle with positive heights (heights relative to the plane).</summary>
        Private Shared Sub ClipTriangle(ByVal pts As List(Of Vtx), ByRef vol As Double, ByRef area3d As Double, ByRef area2d As Double)
            Dim poly As New List(Of Vtx)
            For i As Integer = 0 To 2
                Dim a = pts(i), b = pts((i + 1) Mod 3)
                If a.Z >= 0 Then poly.Add(a)
                If (a.Z >= 0) <> (b.Z >= 0) Then poly.Add(Vtx.Lerp(a, b, a.Z / (a.Z - b.Z)))
            Next
            For i As Integer = 1 To poly.Count - 2
                Dim a = poly(0), b = poly(i), c = poly(i + 1)
                Dim a2 = Math.Abs((b.X - a.X) * (c.Y - a.Y) - (c.X - a.X) * (b.Y - a.Y)) / 2
                area2d += a2
                vol += a2 * (a.Z + b.Z + c.Z) / 3
                Dim ux = b.X - a.X, uy = b.Y - a.Y, uz = b.Z - a.Z, vx = c.X - a.X, vy = c.Y - a.Y, vz = c.Z - a.Z
                area3d += Math.Sqrt((uy * vz - uz * vy) ^ 2 + (uz * vx - ux * vz) ^ 2 + (ux * vy - uy * vx) ^ 2) / 2
            Next
        End Sub

        ''' <summary>
        ''' Fills a pixel block, or in place the (column, row) array its PixelDataByRef gives, with
        ''' elevations at cell centres from the origin (the upper-left cell centre); NodataValue off the surface.
        ''' </summary>
        Public Sub QueryPixelBlock(ByVal xOrigin As Double, ByVal yOrigin As Double, ByVal xPixelInterval As Double, ByVal yPixelInterval As Double, ByVal Type As esriRasterizationType, ByVal NodataValue As Object, ByVal pixelBlock As Object) Implements ITinSurface.QueryPixelBlock
            ' The rasterization type argument is never read, so the block always gets elevations,
            ' unlike ArcObjects, where esriRasterizationType can also ask for slope or aspect
            ' values.
            Dim pb = TryCast(pixelBlock, PixelBlock)
            Dim arr = TryCast(pixelBlock, System.Array)
            Dim w = If(pb IsNot Nothing, pb.Width, arr.GetLength(0)), h = If(pb IsNot Nothing, pb.Height, arr.GetLength(1))
            Dim elemType = If(arr Is Nothing, Nothing, arr.GetType().GetElementType())
            For x As Integer = 0 To w - 1
                For y As Integer = 0 To h - 1
                    Dim z = ZAt(xOrigin + x * xPixelInterval, yOrigin - y * yPixelInterval)
                    If pb IsNot Nothing Then
                        If Double.IsNaN(z) Then pb.SetNoData(x, y) Else pb.SetVal(0, x, y, z)
                    Else
                        arr.SetValue(Convert.ChangeType(If(Double.IsNaN(z), Convert.ToDouble(NodataValue, CultureInfo.InvariantCulture), z), elemType, CultureInfo.InvariantCulture), x, y)
                    End If
                Next
            Next
        End Sub

        '---- ITinSelection
        Private Function Sel(ByVal t As esriTinElementType) As HashSet(Of Integer)
            If Not m_selection.ContainsKey(t) Then m_selection(t) = New HashSet(Of Integer)
            Return m_selection(t)
        End Function
        Public Sub ClearSelection(ByVal elementType As esriTinElementType) Implements ITinSelection.ClearSelection
            Sel(elementType).Clear()
        End Sub
        ''' <summary>An enumerator of the selected nodes or triangles (IEnumTinNode, IEnumTinTriangle); edges as their indices.</summary>
        Public Function GetSelection(ByVal elementType As esriTinElementType) As Object Implements ITinSelection.GetSelection
            Dim ids = Sel(elementType).OrderBy(Function(k) k).ToList()
            If elementType = esriTinElementType.esriTinNode Then Return New EnumTinNode(Me, ids)
            If elementType = esriTinElementType.esriTinTriangle Then Return New EnumTinTriangle(Me, ids)
            Dim a As New LongArray()
            For Each i In ids
                a.Add(i)
            Next
            Return a
        End Function
        Public Function IsSelected(ByVal Index As Integer, ByVal elementType As esriTinElementType) As Boolean Implements ITinSelection.IsSelected
            Return Sel(elementType).Contains(Index)
        End Function
        Public Sub SetSelected(ByVal Index As Integer, ByVal elementType As esriTinElementType, ByVal bSelect As Boolean) Implements ITinSelection.SetSelected
            If bSelect Then Sel(elementType).Add(Index) Else Sel(elementType).Remove(Index)
        End Sub
        Public Function SelectedElementCount(ByVal elementType As esriTinElementType) As Integer Implements ITinSelection.SelectedElementCount
            Return Sel(elementType).Count
        End Function
        ''' <summary>Selects the elements inside a polygon (or touching it, when partial is allowed).</summary>
        Public Sub SelectByArea(ByVal elementType As esriTinElementType, ByVal pArea As IPolygon, Optional ByVal bPartialAllowed As Boolean = False, Optional ByVal bUseTagFilter As Boolean = False, Optional ByVal selType As esriTinSelectionType = esriTinSelectionType.esriTinSelectionNew) Implements ITinSelection.SelectByArea
            Triangulate()
            Dim prep = NTS.Prepared.PreparedGeometryFactory.Prepare(GeometryConvert.ToNts(pArea))
            Dim s = Sel(elementType)
            ' Completely/partially within set the test and start a new selection.
            If selType = esriTinSelectionType.esriTinCompletelyWithin Then bPartialAllowed = False
            If selType = esriTinSelectionType.esriTinPartiallyWithin Then bPartialAllowed = True
            If selType = esriTinSelectionType.esriTinSelectionNew OrElse selType >= esriTinSelectionType.esriTinCompletelyWithin Then s.Clear()
            Dim count = If(elementType = esriTinElementType.esriTinNode, Nodes.Count, If(elementType = esriTinElementType.esriTinEdge, Tris.Count * 3, Tris.Count))
            For i As Integer = 0 To count - 1
                Dim g As NTS.Geometry
                Select Case elementType
                    Case esriTinElementType.esriTinNode
                        g = GeometryBase.Factory.CreatePoint(New NTS.Coordinate(Nodes(i).X, Nodes(i).Y))
                    Case esriTinElementType.esriTinTriangle
                        g = TriangleGeometry(i)
                    Case Else
                        Dim a = Nodes(Tris(i \ 3)(i Mod 3)), b = Nodes(Tris(i \ 3)((i Mod 3 + 1) Mod 3))
                        g = GeometryBase.Factory.CreateLineString({New NTS.Coordinate(a.X, a.Y), New NTS.Coordinate(b.X, b.Y)})
                End Select
                If Not If(bPartialAllowed, prep.Intersects(g), prep.Covers(g)) Then Continue For
                If selType = esriTinSelectionType.esriTinSelectionSubtract Then s.Remove(i) Else s.Add(i)
            Next
        End Sub

        '---- IDataset / IGeoDataset
        Public ReadOnly Property SpatialReference As ISpatialReference Implements IGeoDataset.SpatialReference
            Get
                Return m_sr
            End Get
        End Property
        Public ReadOnly Property Name As String Implements IDataset.Name
            Get
                Return If(Folder Is Nothing, "", IO.Path.GetFileName(Folder))
            End Get
        End Property
        ''' <summary>
        ''' The setter discards the value and the getter always returns Name, unlike ArcObjects,
        ''' where IDataset.BrowseName can be set to another display name.
        ''' </summary>
        Public Property BrowseName As String Implements IDataset.BrowseName
            Get
                Return Name
            End Get
            Set(ByVal value As String)
            End Set
        End Property
        Public ReadOnly Property Category As String Implements IDataset.Category
            Get
                Return "TIN"
            End Get
        End Property
        Public ReadOnly Property FullName As IName Implements IDataset.FullName
            Get
                Return If(Folder Is Nothing, Nothing, New ESRI.ArcGIS.Geoprocessing.CatalogPathName(Folder))
            End Get
        End Property
        Public ReadOnly Property Type As esriDatasetType Implements IDataset.Type
            Get
                Return esriDatasetType.esriDTTin
            End Get
        End Property
        Public ReadOnly Property Workspace As IWorkspace Implements IDataset.Workspace
            Get
                Return Owner
            End Get
        End Property
        Public ReadOnly Property Subsets As IEnumDataset Implements IDataset.Subsets
            Get
                Return New EnumDataset(New List(Of IDataset))
            End Get
        End Property
        Public Function CanDelete() As Boolean Implements IDataset.CanDelete
            Return Folder IsNot Nothing
        End Function
        Public Sub Delete() Implements IDataset.Delete
            If Folder IsNot Nothing AndAlso Directory.Exists(Folder) Then Directory.Delete(Folder, True)
        End Sub
    End Class

    Public Class TinClass
        Inherits Tin
    End Class

End Namespace
