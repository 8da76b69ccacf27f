' Stand-in for ArcObjects (ESRI.ArcGIS.Geometry): the geometries made of vertices (Line, Path, Ring,
' Polyline, Polygon, Multipoint, TriangleStrip, MultiPatch), GeometryBag, the conversions to and from
' NetTopologySuite, and spatial references as plain objects (factory code, name and, where known, the
' well-known text that ProjNET projects between).
Imports NTS = NetTopologySuite.Geometries

Namespace ESRI.ArcGIS.Geometry

    ''' <summary>A geometry held as parts of vertices. A part handed out by Geometry(i) shares its
    ''' vertex list with the whole, as in ArcObjects.</summary>
    Public MustInherit Class PointSet
        Inherits GeometryBase
        Implements IPointCollection, IGeometryCollection

        Friend m_parts As New List(Of List(Of Vtx))

        Public Overrides ReadOnly Property IsEmpty As Boolean
            Get
                Return Not m_parts.Any(Function(p) p.Count > 0)
            End Get
        End Property
        Public Overrides Sub SetEmpty()
            m_parts.Clear()
        End Sub
        Friend Overrides Function AllVertices() As IEnumerable(Of Vtx)
            Return m_parts.SelectMany(Function(p) p)
        End Function
        Protected Overrides Function CloneCore() As GeometryBase
            Dim c As PointSet = DirectCast(MemberwiseClone(), PointSet)
            c.m_parts = m_parts.Select(Function(p) p.Select(Function(v) v.Copy()).ToList()).ToList()
            Return c
        End Function
        Friend Overrides Sub ReplaceWith(ByVal g As GeometryBase)
            Dim ps As PointSet = TryCast(g, PointSet)
            m_parts = If(ps Is Nothing, New List(Of List(Of Vtx)), ps.m_parts)
        End Sub

        ''' <summary>The part i as its own geometry (Path, Ring, Point ...), sharing the vertices.</summary>
        Friend MustOverride Function PartGeometry(ByVal i As Integer) As IGeometry

        Private Function Locate(ByVal index As Integer, ByRef part As Integer) As Integer
            Dim k As Integer = index
            For part = 0 To m_parts.Count - 1
                If k < m_parts(part).Count Then Return k
                k -= m_parts(part).Count
            Next
            Throw New ArgumentOutOfRangeException(NameOf(index), "No point " & index)
        End Function

        Private Function LastPart() As List(Of Vtx)
            If m_parts.Count = 0 Then m_parts.Add(New List(Of Vtx))
            Return m_parts(m_parts.Count - 1)
        End Function

        '---- IPointCollection
        Public ReadOnly Property PointCount As Integer Implements IPointCollection.PointCount
            Get
                Return m_parts.Sum(Function(p) p.Count)
            End Get
        End Property

        Public ReadOnly Property Point(ByVal i As Integer) As IPoint Implements IPointCollection.Point
            Get
                Dim part As Integer, k As Integer = Locate(i, part)
                Dim p As Point = m_parts(part)(k).ToPoint()
                p.SpatialReference = m_sr
                p.ZAware = m_zAware
                Return p
            End Get
        End Property

        Public Sub QueryPoint(ByVal i As Integer, ByVal outPoint As IPoint) Implements IPointCollection.QueryPoint
            Dim part As Integer, k As Integer = Locate(i, part)
            Dim v = m_parts(part)(k)
            outPoint.PutCoords(v.X, v.Y)
            outPoint.Z = v.Z : outPoint.M = v.M : outPoint.ID = v.ID
            outPoint.SpatialReference = m_sr
        End Sub

        Public Sub AddPoint(ByVal inPoint As IPoint, Optional ByRef before As Object = Nothing, Optional ByRef after As Object = Nothing) Implements IPointCollection.AddPoint
            Dim v = Vtx.FromPoint(inPoint)
            If before IsNot Nothing AndAlso Not TypeOf before Is Reflection.Missing Then
                Dim part As Integer, k As Integer = Locate(CInt(before), part)
                m_parts(part).Insert(k, v)
            ElseIf after IsNot Nothing AndAlso Not TypeOf after Is Reflection.Missing Then
                Dim part As Integer, k As Integer = Locate(CInt(after), part)
                m_parts(part).Insert(k + 1, v)
            Else
                LastPart().Add(v)
            End If
        End Sub

        Public Sub AddPointCollection(ByVal newPoints As IPointCollection) Implements IPointCollection.AddPointCollection
            Dim src As PointSet = TryCast(newPoints, PointSet)
            If src IsNot Nothing Then
                LastPart().AddRange(src.AllVertices().Select(Function(v) v.Copy()).ToList())
            Else
                For i As Integer = 0 To newPoints.PointCount - 1
                    LastPart().Add(Vtx.FromPoint(newPoints.Point(i)))
                Next
            End If
        End Sub

        ''' <summary>
        ''' Only one vertex is inserted, inside the single part that holds Index, whatever goingIn
        ''' says; in ArcObjects newPoints is the first element of an array of goingIn points, and
        ''' all of them go in.
        ''' </summary>
        Public Sub ReplacePoints(ByVal Index As Integer, ByVal goingAway As Integer, ByVal goingIn As Integer, ByRef newPoints As IPoint) Implements IPointCollection.ReplacePoints
            Dim part As Integer, k As Integer = Locate(Index, part)
            m_parts(part).RemoveRange(k, Math.Min(goingAway, m_parts(part).Count - k))
            If goingIn > 0 AndAlso newPoints IsNot Nothing Then m_parts(part).Insert(k, Vtx.FromPoint(newPoints))
        End Sub

        '---- IGeometryCollection
        Public ReadOnly Property GeometryCount As Integer Implements IGeometryCollection.GeometryCount
            Get
                ' a multipoint's geometries are its points (PartGeometry)
                If TypeOf Me Is Multipoint Then Return PointCount
                Return m_parts.Count
            End Get
        End Property

        Public ReadOnly Property Geometry(ByVal i As Integer) As IGeometry Implements IGeometryCollection.Geometry
            Get
                Return PartGeometry(i)
            End Get
        End Property

        Public Overridable Sub AddGeometry(ByVal inGeometry As IGeometry, Optional ByRef before As Object = Nothing, Optional ByRef after As Object = Nothing) Implements IGeometryCollection.AddGeometry
            Dim newParts As New List(Of List(Of Vtx))
            If TypeOf inGeometry Is PointSet Then
                For Each p In DirectCast(inGeometry, PointSet).m_parts
                    newParts.Add(p.Select(Function(v) v.Copy()).ToList())
                Next
            ElseIf TypeOf inGeometry Is Point Then
                newParts.Add(New List(Of Vtx) From {Vtx.FromPoint(DirectCast(inGeometry, IPoint))})
            ElseIf TypeOf inGeometry Is Envelope Then
                Dim e As IEnvelope = DirectCast(inGeometry, IEnvelope)
                newParts.Add(New List(Of Vtx) From {New Vtx(e.XMin, e.YMin, e.ZMin, Double.NaN), New Vtx(e.XMin, e.YMax, e.ZMin, Double.NaN), New Vtx(e.XMax, e.YMax, e.ZMin, Double.NaN), New Vtx(e.XMax, e.YMin, e.ZMin, Double.NaN), New Vtx(e.XMin, e.YMin, e.ZMin, Double.NaN)})
            Else
                Throw New ArgumentException("Can't add a " & inGeometry.GeometryType.ToString())
            End If
            Dim at As Integer = m_parts.Count
            If before IsNot Nothing AndAlso Not TypeOf before Is Reflection.Missing Then at = CInt(before)
            If after IsNot Nothing AndAlso Not TypeOf after Is Reflection.Missing Then at = CInt(after) + 1
            m_parts.InsertRange(at, newParts)
            If TypeOf inGeometry Is IZAware AndAlso DirectCast(inGeometry, IZAware).ZAware Then m_zAware = True
        End Sub

        Public Sub RemoveGeometries(ByVal Index As Integer, ByVal Count As Integer) Implements IGeometryCollection.RemoveGeometries
            m_parts.RemoveRange(Index, Count)
        End Sub
    End Class

    ''' <summary>Curves: length, points along, projection onto the curve, tangents and normals,
    ''' segments. Parts follow each other in order.</summary>
    Public MustInherit Class CurveSet
        Inherits PointSet
        Implements IPolycurve, ISegmentCollection

        Friend Overridable ReadOnly Property ClosedParts As Boolean
            Get
                Return False
            End Get
        End Property

        ''' <summary>Segments of a part (a ring's closing segment included).</summary>
        Friend Iterator Function Segs(ByVal part As List(Of Vtx)) As IEnumerable(Of Tuple(Of Vtx, Vtx))
            For i As Integer = 0 To part.Count - 2
                Yield Tuple.Create(part(i), part(i + 1))
            Next
            If ClosedParts AndAlso part.Count > 2 AndAlso Not part(0).SameXY(part(part.Count - 1)) Then Yield Tuple.Create(part(part.Count - 1), part(0))
        End Function

        Friend Function AllSegs() As List(Of Tuple(Of Vtx, Vtx))
            Return m_parts.SelectMany(Function(p) Segs(p)).ToList()
        End Function

        Private Shared Function SegLen(ByVal s As Tuple(Of Vtx, Vtx)) As Double
            Return Math.Sqrt((s.Item2.X - s.Item1.X) ^ 2 + (s.Item2.Y - s.Item1.Y) ^ 2)
        End Function

        Public ReadOnly Property Length As Double Implements ICurve.Length
            Get
                Return AllSegs().Sum(Function(s) SegLen(s))
            End Get
        End Property

        Public Property FromPoint As IPoint Implements ICurve.FromPoint
            Get
                Dim p As New Point()
                QueryFromPoint(p)
                Return p
            End Get
            Set(ByVal value As IPoint)
                Dim part = m_parts.FirstOrDefault(Function(x) x.Count > 0)
                If part Is Nothing Then m_parts.Add(New List(Of Vtx) From {Vtx.FromPoint(value)}) Else part(0) = Vtx.FromPoint(value)
            End Set
        End Property

        Public Property ToPoint As IPoint Implements ICurve.ToPoint
            Get
                Dim p As New Point()
                QueryToPoint(p)
                Return p
            End Get
            Set(ByVal value As IPoint)
                Dim part = m_parts.LastOrDefault(Function(x) x.Count > 0)
                If part Is Nothing Then
                    m_parts.Add(New List(Of Vtx) From {Vtx.FromPoint(value)})
                ElseIf part.Count = 1 Then
                    part.Add(Vtx.FromPoint(value))
                Else
                    part(part.Count - 1) = Vtx.FromPoint(value)
                End If
            End Set
        End Property

        Private Sub Fill(ByVal v As Vtx, ByVal p As IPoint)
            If v Is Nothing Then p.SetEmpty() : Return
            p.PutCoords(v.X, v.Y)
            p.Z = v.Z : p.M = v.M : p.ID = v.ID
            p.SpatialReference = m_sr
            If TypeOf p Is IZAware Then DirectCast(p, IZAware).ZAware = m_zAware
        End Sub

        Public Sub QueryFromPoint(ByVal from As IPoint) Implements ICurve.QueryFromPoint
            Dim part = m_parts.FirstOrDefault(Function(x) x.Count > 0)
            Fill(If(part Is Nothing, Nothing, part(0)), from)
        End Sub

        Public Sub QueryToPoint(ByVal [to] As IPoint) Implements ICurve.QueryToPoint
            Dim part = m_parts.LastOrDefault(Function(x) x.Count > 0)
            If part IsNot Nothing AndAlso ClosedParts Then Fill(part(0), [to]) : Return
            Fill(If(part Is Nothing, Nothing, part(part.Count - 1)), [to])
        End Sub

        ''' <summary>The segment at a distance along the curve and the fraction within it.</summary>
        Private Function SegAt(ByVal extension As esriSegmentExtension, ByVal d As Double, ByVal asRatio As Boolean, ByRef t As Double) As Tuple(Of Vtx, Vtx)
            Dim segs = AllSegs()
            If segs.Count = 0 Then Throw New InvalidOperationException("The curve is empty")
            Dim total = segs.Sum(Function(s) SegLen(s))
            If asRatio Then d *= total
            Dim extFrom = (extension And (esriSegmentExtension.esriExtendTangentAtFrom Or esriSegmentExtension.esriExtendEmbeddedAtFrom)) <> 0
            Dim extTo = (extension And (esriSegmentExtension.esriExtendTangentAtTo Or esriSegmentExtension.esriExtendEmbeddedAtTo)) <> 0
            If d <= 0 Then
                Dim l0 = SegLen(segs(0))
                t = If(extFrom AndAlso l0 > 0, d / l0, 0)
                Return segs(0)
            End If
            Dim acc As Double = 0
            For i As Integer = 0 To segs.Count - 1
                Dim l = SegLen(segs(i))
                If d <= acc + l OrElse i = segs.Count - 1 Then
                    t = If(l > 0, (d - acc) / l, 0)
                    If t > 1 AndAlso Not extTo Then t = 1
                    Return segs(i)
                End If
                acc += l
            Next
            Return Nothing
        End Function

        Public Sub QueryPoint(ByVal extension As esriSegmentExtension, ByVal DistanceAlongCurve As Double, ByVal asRatio As Boolean, ByVal outPoint As IPoint) Implements ICurve.QueryPoint
            Dim t As Double, s = SegAt(extension, DistanceAlongCurve, asRatio, t)
            Fill(Vtx.Lerp(s.Item1, s.Item2, t), outPoint)
        End Sub

        Private Sub DirectedLine(ByVal extension As esriSegmentExtension, ByVal d As Double, ByVal asRatio As Boolean, ByVal len As Double, ByVal normal As Boolean, ByVal result As ILine)
            Dim t As Double, s = SegAt(extension, d, asRatio, t)
            Dim p = Vtx.Lerp(s.Item1, s.Item2, t)
            Dim l = SegLen(s)
            Dim ux = (s.Item2.X - s.Item1.X) / l, uy = (s.Item2.Y - s.Item1.Y) / l
            If normal Then
                ' the normal stands to the left of the curve's direction
                Dim tmp = ux : ux = -uy : uy = tmp
            End If
            Dim a As New Point(), b As New Point()
            a.PutCoords(p.X, p.Y) : a.Z = p.Z
            b.PutCoords(p.X + ux * len, p.Y + uy * len) : b.Z = p.Z
            result.PutCoords(a, b)
            result.SpatialReference = m_sr
        End Sub

        Public Sub QueryTangent(ByVal extension As esriSegmentExtension, ByVal DistanceAlongCurve As Double, ByVal asRatio As Boolean, ByVal Length As Double, ByVal tangent As ILine) Implements ICurve.QueryTangent
            DirectedLine(extension, DistanceAlongCurve, asRatio, Length, False, tangent)
        End Sub

        Public Sub QueryNormal(ByVal extension As esriSegmentExtension, ByVal DistanceAlongCurve As Double, ByVal asRatio As Boolean, ByVal Length As Double, ByVal normal As ILine) Implements ICurve.QueryNormal
            DirectedLine(extension, DistanceAlongCurve, asRatio, Length, True, normal)
        End Sub

        ''' <summary>Nearest place on the curve to (x, y): distance along, distance from, side; the point itself.</summary>
        Friend Function Project(ByVal x As Double, ByVal y As Double, ByRef along As Double, ByRef dist As Double, ByRef right As Boolean, ByVal extension As esriSegmentExtension) As Vtx
            Dim segs = AllSegs()
            If segs.Count = 0 Then Throw New InvalidOperationException("The curve is empty")
            Dim best As Vtx = Nothing, acc As Double = 0
            dist = Double.MaxValue
            For i As Integer = 0 To segs.Count - 1
                Dim s = segs(i), l = SegLen(s)
                Dim dx = s.Item2.X - s.Item1.X, dy = s.Item2.Y - s.Item1.Y
                Dim t As Double = If(l > 0, ((x - s.Item1.X) * dx + (y - s.Item1.Y) * dy) / (l * l), 0)
                Dim lo As Double = If(i = 0 AndAlso (extension And esriSegmentExtension.esriExtendTangentAtFrom) <> 0, Double.NegativeInfinity, 0)
                Dim hi As Double = If(i = segs.Count - 1 AndAlso (extension And esriSegmentExtension.esriExtendTangentAtTo) <> 0, Double.PositiveInfinity, 1)
                t = Math.Max(lo, Math.Min(hi, t))
                Dim q = Vtx.Lerp(s.Item1, s.Item2, t)
                Dim d = Math.Sqrt((x - q.X) ^ 2 + (y - q.Y) ^ 2)
                If d < dist Then
                    dist = d : best = q : along = acc + t * l
                    right = (dx * (y - s.Item1.Y) - dy * (x - s.Item1.X)) < 0
                End If
                acc += l
            Next
            Return best
        End Function

        Public Sub QueryPointAndDistance(ByVal extension As esriSegmentExtension, ByVal inPoint As IPoint, ByVal asRatio As Boolean, ByVal outPoint As IPoint, ByRef DistanceAlongCurve As Double, ByRef distanceFromCurve As Double, ByRef bRightSide As Boolean) Implements ICurve.QueryPointAndDistance
            Dim q = Project(inPoint.X, inPoint.Y, DistanceAlongCurve, distanceFromCurve, bRightSide, extension)
            If asRatio Then
                Dim l = Length
                DistanceAlongCurve = If(l > 0, DistanceAlongCurve / l, 0)
            End If
            If outPoint IsNot Nothing Then Fill(q, outPoint)
        End Sub

        Friend Overrides Sub QueryNearestPoint(ByVal p As IPoint, ByVal extension As esriSegmentExtension, ByVal nearest As IPoint)
            If Dimension = esriGeometryDimension.esriGeometry2Dimension Then
                MyBase.QueryNearestPoint(p, extension, nearest)
                Return
            End If
            Dim a As Double, d As Double, r As Boolean
            Fill(Project(p.X, p.Y, a, d, r, extension), nearest)
        End Sub

        ''' <summary>Each part runs the other way; the parts of a polyline also swap order (its from
        ''' and to points change places), a polygon's rings keep theirs.</summary>
        Public Sub ReverseOrientation() Implements ICurve.ReverseOrientation
            If Not ClosedParts Then m_parts.Reverse()
            For Each p In m_parts
                p.Reverse()
            Next
        End Sub

        Public Sub Generalize(ByVal maxAllowableOffset As Double) Implements IPolycurve.Generalize
            For i As Integer = 0 To m_parts.Count - 1
                Dim part = m_parts(i)
                If part.Count < 3 Then Continue For
                Dim keep = New Boolean(part.Count - 1) {}
                keep(0) = True : keep(part.Count - 1) = True
                DouglasPeucker(part, 0, part.Count - 1, maxAllowableOffset, keep)
                Dim kept = Enumerable.Range(0, part.Count).Where(Function(k) keep(k)).Select(Function(k) part(k)).ToList()
                part.Clear()
                part.AddRange(kept)
            Next
        End Sub

        Private Shared Sub DouglasPeucker(ByVal pts As List(Of Vtx), ByVal a As Integer, ByVal b As Integer, ByVal tol As Double, ByVal keep As Boolean())
            If b <= a + 1 Then Return
            Dim dx = pts(b).X - pts(a).X, dy = pts(b).Y - pts(a).Y, l = Math.Sqrt(dx * dx + dy * dy)
            Dim worst As Integer = -1, wd As Double = -1
            For i As Integer = a + 1 To b - 1
                Dim d As Double
                If l = 0 Then
                    d = Math.Sqrt((pts(i).X - pts(a).X) ^ 2 + (pts(i).Y - pts(a).Y) ^ 2)
                Else
                    d = Math.Abs(dx * (pts(a).Y - pts(i).Y) - dy * (pts(a).X - pts(i).X)) / l
                End If
                If d > wd Then wd = d : worst = i
            Next
            If wd > tol Then
                keep(worst) = True
                DouglasPeucker(pts, a, worst, tol, keep)
                DouglasPeucker(pts, worst, b, tol, keep)
            End If
        End Sub

        '---- ISegmentCollection
        Public ReadOnly Property SegmentCount As Integer Implements ISegmentCollection.SegmentCount
            Get
                Return AllSegs().Count
            End Get
        End Property

        ''' <summary>
        ''' Returns a detached Line built from copied vertices, so changing it leaves this geometry
        ''' as it was; in ArcObjects the segment returned is the one stored in the geometry, which
        ''' is why ISegmentCollection has SegmentsChanged.
        ''' </summary>
        Public ReadOnly Property Segment(ByVal i As Integer) As ISegment Implements ISegmentCollection.Segment
            Get
                Dim s = AllSegs()(i)
                Dim l As New Line()
                l.m_parts.Add(New List(Of Vtx) From {s.Item1.Copy(), s.Item2.Copy()})
                l.SpatialReference = m_sr
                l.ZAware = m_zAware
                Return l
            End Get
        End Property

        Public ReadOnly Property EnumSegments As IEnumSegment Implements ISegmentCollection.EnumSegments
            Get
                Dim list As New List(Of Tuple(Of ISegment, Integer, Integer))
                For pi As Integer = 0 To m_parts.Count - 1
                    Dim si As Integer = 0
                    For Each s In Segs(m_parts(pi))
                        Dim l As New Line()
                        l.m_parts.Add(New List(Of Vtx) From {s.Item1.Copy(), s.Item2.Copy()})
                        l.SpatialReference = m_sr
                        list.Add(Tuple.Create(CType(l, ISegment), pi, si))
                        si += 1
                    Next
                Next
                Return New EnumSegment(list)
            End Get
        End Property

        Public Sub SetRectangle(ByVal inEnvelope As IEnvelope) Implements ISegmentCollection.SetRectangle
            Dim e = inEnvelope
            m_parts.Clear()
            m_parts.Add(New List(Of Vtx) From {New Vtx(e.XMin, e.YMin, Double.NaN, Double.NaN), New Vtx(e.XMin, e.YMax, Double.NaN, Double.NaN),
                                                New Vtx(e.XMax, e.YMax, Double.NaN, Double.NaN), New Vtx(e.XMax, e.YMin, Double.NaN, Double.NaN),
                                                New Vtx(e.XMin, e.YMin, Double.NaN, Double.NaN)})
            If m_sr Is Nothing Then m_sr = e.SpatialReference
        End Sub

        Friend Overrides Function ToNts() As NTS.Geometry
            Dim lines As New List(Of NTS.LineString)
            For Each p In m_parts
                Dim cs = GeometryConvert.Coords(p, False)
                If cs.Length >= 2 Then lines.Add(Factory.CreateLineString(cs))
            Next
            If lines.Count = 1 Then Return lines(0)
            Return Factory.CreateMultiLineString(lines.ToArray())
        End Function
    End Class

    Friend NotInheritable Class EnumSegment
        Implements IEnumSegment
        Private ReadOnly m_list As List(Of Tuple(Of ISegment, Integer, Integer))
        Private m_pos As Integer
        Public Sub New(ByVal list As List(Of Tuple(Of ISegment, Integer, Integer)))
            m_list = list
        End Sub
        Public Sub [Next](ByRef outSegment As ISegment, ByRef partIndex As Integer, ByRef segmentIndex As Integer) Implements IEnumSegment.Next
            If m_pos >= m_list.Count Then outSegment = Nothing : Return
            outSegment = m_list(m_pos).Item1 : partIndex = m_list(m_pos).Item2 : segmentIndex = m_list(m_pos).Item3
            m_pos += 1
        End Sub
        Public Sub Reset() Implements IEnumSegment.Reset
            m_pos = 0
        End Sub
    End Class

    '====================================================================== Line, Path, Ring

    Public Class Line
        Inherits CurveSet
        Implements ILine

        Public Overrides ReadOnly Property GeometryType As esriGeometryType
            Get
                Return esriGeometryType.esriGeometryLine
            End Get
        End Property
        Friend Overrides Function PartGeometry(ByVal i As Integer) As IGeometry
            Return Me
        End Function
        Public ReadOnly Property Angle As Double Implements ILine.Angle
            Get
                Dim s = AllSegs()(0)
                Return Math.Atan2(s.Item2.Y - s.Item1.Y, s.Item2.X - s.Item1.X)
            End Get
        End Property
        Public Sub PutCoords(ByVal from As IPoint, ByVal [to] As IPoint) Implements ILine.PutCoords
            m_parts.Clear()
            m_parts.Add(New List(Of Vtx) From {Vtx.FromPoint(from), Vtx.FromPoint([to])})
        End Sub
    End Class


    Public Class Path
        Inherits CurveSet
        Implements IPath

        Public Sub New()
        End Sub
        Friend Sub New(ByVal sharedPart As List(Of Vtx))
            m_parts.Add(sharedPart)
        End Sub
        Public Overrides ReadOnly Property GeometryType As esriGeometryType
            Get
                Return esriGeometryType.esriGeometryPath
            End Get
        End Property
        Friend Overrides Function PartGeometry(ByVal i As Integer) As IGeometry
            Return Me
        End Function
    End Class


    Public Class Ring
        Inherits CurveSet
        Implements IRing

        Public Sub New()
        End Sub
        Friend Sub New(ByVal sharedPart As List(Of Vtx))
            m_parts.Add(sharedPart)
        End Sub
        Public Overrides ReadOnly Property GeometryType As esriGeometryType
            Get
                Return esriGeometryType.esriGeometryRing
            End Get
        End Property
        Friend Overrides ReadOnly Property ClosedParts As Boolean
            Get
                Return True
            End Get
        End Property
        Friend Overrides Function PartGeometry(ByVal i As Integer) As IGeometry
            Return Me
        End Function
        Friend Overrides Function ToNts() As NTS.Geometry
            Return GeometryConvert.PolygonsToNts(m_parts)
        End Function
        ''' <summary>Exterior rings run clockwise.</summary>
        Public ReadOnly Property IsExterior As Boolean Implements IRing.IsExterior
            Get
                Return GeometryConvert.SignedArea(m_parts(0)) >= 0
            End Get
        End Property
        Public Sub Close() Implements IRing.Close
            GeometryConvert.ClosePart(m_parts(0))
        End Sub
    End Class


    '====================================================================== Polyline, Polygon

    Public Class Polyline
        Inherits CurveSet
        Implements IPolyline, ICurve2

        Public Overrides ReadOnly Property GeometryType As esriGeometryType
            Get
                Return esriGeometryType.esriGeometryPolyline
            End Get
        End Property
        Friend Overrides Function PartGeometry(ByVal i As Integer) As IGeometry
            Dim p As New Path(m_parts(i))
            p.SpatialReference = m_sr
            p.ZAware = m_zAware
            Return p
        End Function
        Public Overrides Sub Simplify()
            ' drop repeated vertices and parts that have no length left
            For Each p In m_parts
                For i As Integer = p.Count - 1 To 1 Step -1
                    If p(i).SameXY(p(i - 1)) Then p.RemoveAt(i)
                Next
            Next
            m_parts.RemoveAll(Function(p) p.Count < 2)
            MyBase.Simplify()
        End Sub
        Friend Overrides Sub ReplaceWith(ByVal g As GeometryBase)
            If TypeOf g Is Polyline OrElse g Is Nothing OrElse g.IsEmpty Then MyBase.ReplaceWith(g) Else Throw New InvalidOperationException("Not a polyline")
        End Sub
    End Class

    Public Class PolylineClass
        Inherits Polyline
    End Class

    Public Class Polygon
        Inherits CurveSet
        Implements IPolygon4, IArea

        Public Overrides ReadOnly Property GeometryType As esriGeometryType
            Get
                Return esriGeometryType.esriGeometryPolygon
            End Get
        End Property
        Friend Overrides ReadOnly Property ClosedParts As Boolean
            Get
                Return True
            End Get
        End Property
        Friend Overrides Function PartGeometry(ByVal i As Integer) As IGeometry
            Dim r As New Ring(m_parts(i))
            r.SpatialReference = m_sr
            r.ZAware = m_zAware
            Return r
        End Function
        Friend Overrides Function ToNts() As NTS.Geometry
            Return GeometryConvert.PolygonsToNts(m_parts)
        End Function
        Public Overrides Sub Simplify()
            ReplaceWith(GeometryConvert.FromNts(GeometryConvert.PolygonsToNts(m_parts), esriGeometryDimension.esriGeometry2Dimension, m_zAware))
            MyBase.Simplify()
        End Sub
        Friend Overrides Sub ReplaceWith(ByVal g As GeometryBase)
            If TypeOf g Is Polygon OrElse g Is Nothing OrElse g.IsEmpty Then MyBase.ReplaceWith(g) Else Throw New InvalidOperationException("Not a polygon")
        End Sub

        Public ReadOnly Property ExteriorRingCount As Integer Implements IPolygon.ExteriorRingCount
            Get
                Return m_parts.Where(Function(p) p.Count > 2 AndAlso GeometryConvert.SignedArea(p) >= 0).Count()
            End Get
        End Property
        Public Sub Close() Implements IPolygon.Close
            For Each p In m_parts
                GeometryConvert.ClosePart(p)
            Next
        End Sub

        ''' <summary>Each exterior ring with its own holes; the first fills outPolygons, all are counted.</summary>
        Public Sub GetConnectedComponents(ByRef outPolygonCount As Integer, ByRef outPolygons As IPolygon) Implements IPolygon2.GetConnectedComponents
            ' Only the first component is written to outPolygons, although every component is
            ' counted; in ArcObjects outPolygons is the start of an array that receives every
            ' component.
            Dim g = GeometryConvert.PolygonsToNts(m_parts)
            outPolygonCount = g.NumGeometries
            If g.NumGeometries > 0 Then outPolygons = DirectCast(Finish(GeometryConvert.FromNts(g.GetGeometryN(0), esriGeometryDimension.esriGeometry2Dimension, m_zAware)), IPolygon)
        End Sub

        ''' <summary>
        ''' All three flags are ignored, and the call does just what Simplify does; ArcObjects
        ''' honours each of them.
        ''' </summary>
        Public Sub SimplifyEx(ByVal splitAtEqualPoints As Boolean, ByVal orientRingsEvenOdd As Boolean, ByVal addEdgePoints As Boolean) Implements IPolygon4.SimplifyEx
            Simplify()
        End Sub

        ''' <summary>Exterior rings (clockwise) count positive, holes negative.</summary>
        Public ReadOnly Property Area As Double Implements IArea.Area
            Get
                Return m_parts.Sum(Function(p) GeometryConvert.SignedArea(p))
            End Get
        End Property
        Public ReadOnly Property Centroid As IPoint Implements IArea.Centroid
            Get
                Dim p As New Point()
                QueryCentroid(p)
                Return p
            End Get
        End Property
        Public Sub QueryCentroid(ByVal Center As IPoint) Implements IArea.QueryCentroid
            Dim c = ToNts().Centroid
            If c.IsEmpty Then Center.SetEmpty() Else Center.PutCoords(c.X, c.Y)
            Center.SpatialReference = m_sr
        End Sub
    End Class

    Public Class PolygonClass
        Inherits Polygon
    End Class

    '====================================================================== Multipoint, TriangleStrip, MultiPatch

    Public Class Multipoint
        Inherits PointSet
        Implements IMultipoint

        Public Overrides ReadOnly Property GeometryType As esriGeometryType
            Get
                Return esriGeometryType.esriGeometryMultipoint
            End Get
        End Property
        Friend Overrides Function PartGeometry(ByVal i As Integer) As IGeometry
            Return Me.Point(i)
        End Function
        Friend Overrides Function ToNts() As NTS.Geometry
            Return Factory.CreateMultiPoint(AllVertices().Select(Function(v) Factory.CreatePoint(New NTS.CoordinateZ(v.X, v.Y, v.Z))).ToArray())
        End Function
        ''' <summary>
        ''' A point is appended with AddPoint, so before and after are ignored for points here,
        ''' whereas ArcObjects places the point at the asked position.
        ''' </summary>
        Public Overrides Sub AddGeometry(ByVal inGeometry As IGeometry, Optional ByRef before As Object = Nothing, Optional ByRef after As Object = Nothing)
            If TypeOf inGeometry Is IPoint Then AddPoint(DirectCast(inGeometry, IPoint)) Else MyBase.AddGeometry(inGeometry, before, after)
        End Sub
    End Class


    ''' <summary>Triangles as a strip of vertices: 0-1-2, 1-2-3, ...</summary>
    Public Class TriangleStrip
        Inherits PointSet
        Implements ITriangleStrip

        Public Overrides ReadOnly Property GeometryType As esriGeometryType
            Get
                Return esriGeometryType.esriGeometryTriangleStrip
            End Get
        End Property
        Friend Overrides Function PartGeometry(ByVal i As Integer) As IGeometry
            Return Me
        End Function
        Friend Overrides Function ToNts() As NTS.Geometry
            Return GeometryConvert.StripsToNts(m_parts)
        End Function
    End Class


    ''' <summary>A multipatch of triangle strips (and rings, taken as flat patches).</summary>
    Public Class MultiPatch
        Inherits PointSet
        Implements IMultiPatch

        Private ReadOnly m_kinds As New List(Of esriGeometryType)

        Public Overrides ReadOnly Property GeometryType As esriGeometryType
            Get
                Return esriGeometryType.esriGeometryMultiPatch
            End Get
        End Property
        Friend Overrides Function PartGeometry(ByVal i As Integer) As IGeometry
            Dim g As PointSet
            If m_kinds.Count > i AndAlso m_kinds(i) = esriGeometryType.esriGeometryRing Then g = New Ring(m_parts(i)) Else g = New TriangleStrip() : g.m_parts.Add(m_parts(i))
            g.SpatialReference = m_sr
            g.ZAware = True
            Return g
        End Function
        Public Overrides Sub AddGeometry(ByVal inGeometry As IGeometry, Optional ByRef before As Object = Nothing, Optional ByRef after As Object = Nothing)
            Dim n As Integer = m_parts.Count
            MyBase.AddGeometry(inGeometry, before, after)
            While m_kinds.Count < n
                m_kinds.Add(esriGeometryType.esriGeometryTriangleStrip)
            End While
            For k As Integer = n To m_parts.Count - 1
                m_kinds.Add(If(TypeOf inGeometry Is Ring, esriGeometryType.esriGeometryRing, esriGeometryType.esriGeometryTriangleStrip))
            Next
            m_zAware = True
        End Sub
        Protected Overrides Function CloneCore() As GeometryBase
            Dim c As MultiPatch = DirectCast(MyBase.CloneCore(), MultiPatch)
            Return c
        End Function
        Friend Overrides Function ToNts() As NTS.Geometry
            Dim polys As New List(Of NTS.Polygon)
            For i As Integer = 0 To m_parts.Count - 1
                Dim g As NTS.Geometry
                If m_kinds.Count > i AndAlso m_kinds(i) = esriGeometryType.esriGeometryRing Then
                    g = GeometryConvert.PolygonsToNts(New List(Of List(Of Vtx)) From {m_parts(i)})
                Else
                    g = GeometryConvert.StripsToNts(New List(Of List(Of Vtx)) From {m_parts(i)})
                End If
                For k As Integer = 0 To g.NumGeometries - 1
                    If TypeOf g.GetGeometryN(k) Is NTS.Polygon Then polys.Add(DirectCast(g.GetGeometryN(k), NTS.Polygon))
                Next
            Next
            Return Factory.CreateMultiPolygon(polys.ToArray())
        End Function
    End Class


    '====================================================================== GeometryBag

    Public Class GeometryBag
        Inherits GeometryBase
        Implements IGeometryBag, IGeometryCollection

        Private m_items As New List(Of IGeometry)

        Public Overrides ReadOnly Property GeometryType As esriGeometryType
            Get
                Return esriGeometryType.esriGeometryBag
            End Get
        End Property
        Public Overrides ReadOnly Property IsEmpty As Boolean
            Get
                Return m_items.Count = 0
            End Get
        End Property
        Public Overrides Sub SetEmpty()
            m_items.Clear()
        End Sub
        Friend Overrides Function ToNts() As NTS.Geometry
            Return Factory.BuildGeometry(m_items.Select(Function(g) GeometryConvert.ToNts(g)).ToList())
        End Function
        Friend Overrides Function AllVertices() As IEnumerable(Of Vtx)
            Return m_items.OfType(Of GeometryBase)().SelectMany(Function(g) g.AllVertices())
        End Function
        Protected Overrides Function CloneCore() As GeometryBase
            Dim c As GeometryBag = DirectCast(MemberwiseClone(), GeometryBag)
            c.m_items = m_items.Select(Function(g) DirectCast(DirectCast(g, ESRI.ArcGIS.esriSystem.IClone).Clone(), IGeometry)).ToList()
            Return c
        End Function
        Public ReadOnly Property GeometryCount As Integer Implements IGeometryCollection.GeometryCount
            Get
                Return m_items.Count
            End Get
        End Property
        Public ReadOnly Property Geometry(ByVal i As Integer) As IGeometry Implements IGeometryCollection.Geometry
            Get
                Return m_items(i)
            End Get
        End Property
        Public Sub AddGeometry(ByVal inGeometry As IGeometry, Optional ByRef before As Object = Nothing, Optional ByRef after As Object = Nothing) Implements IGeometryCollection.AddGeometry
            Dim at As Integer = m_items.Count
            If before IsNot Nothing AndAlso Not TypeOf before Is Reflection.Missing Then at = CInt(before)
            If after IsNot Nothing AndAlso Not TypeOf after Is Reflection.Missing Then at = CInt(after) + 1
            m_items.Insert(at, inGeometry)
        End Sub
        Public Sub RemoveGeometries(ByVal Index As Integer, ByVal Count As Integer) Implements IGeometryCollection.RemoveGeometries
            m_items.RemoveRange(Index, Count)
        End Sub
    End Class

    Public Class GeometryBagClass
        Inherits GeometryBag
    End Class

    '====================================================================== conversions

    Friend NotInheritable Class GeometryConvert

        Public Shared Function ToNts(ByVal g As IGeometry) As NTS.Geometry
            If g Is Nothing Then Throw New ArgumentNullException("geometry")
            Dim gb As GeometryBase = TryCast(g, GeometryBase)
            If gb Is Nothing Then Throw New ArgumentException("Not a stand-in geometry: " & g.GetType().FullName)
            Return gb.ToNts()
        End Function

        Public Shared Function DimOf(ByVal g As IGeometry) As esriGeometryDimension
            Return g.Dimension
        End Function

        Public Shared Function Coords(ByVal part As List(Of Vtx), ByVal close As Boolean) As NTS.Coordinate()
            Dim cs As New List(Of NTS.Coordinate)
            For Each v In part
                If cs.Count > 0 AndAlso cs(cs.Count - 1).X = v.X AndAlso cs(cs.Count - 1).Y = v.Y Then Continue For
                cs.Add(New NTS.CoordinateZ(v.X, v.Y, v.Z))
            Next
            If close AndAlso cs.Count > 0 AndAlso Not cs(0).Equals2D(cs(cs.Count - 1)) Then cs.Add(cs(0).Copy())
            Return cs.ToArray()
        End Function

        ''' <summary>Shoelace area, positive for a clockwise ring.</summary>
        Public Shared Function SignedArea(ByVal part As List(Of Vtx)) As Double
            Dim s As Double = 0
            For i As Integer = 0 To part.Count - 1
                Dim a = part(i), b = part((i + 1) Mod part.Count)
                s += a.X * b.Y - b.X * a.Y
            Next
            Return -s / 2
        End Function

        Public Shared Sub ClosePart(ByVal part As List(Of Vtx))
            If part.Count > 1 AndAlso Not part(0).SameXY(part(part.Count - 1)) Then part.Add(part(0).Copy())
        End Sub

        ''' <summary>Rings to polygons by nesting: a ring inside an even number of others is a shell,
        ''' else a hole of the smallest shell around it (orientation is not trusted).</summary>
        Public Shared Function PolygonsToNts(ByVal parts As List(Of List(Of Vtx))) As NTS.Geometry
            Dim f = GeometryBase.Factory
            Dim rings As New List(Of NTS.LinearRing)
            For Each p In parts
                Dim cs = Coords(p, True)
                If cs.Length >= 4 Then rings.Add(f.CreateLinearRing(cs))
            Next
            Dim polys = rings.Select(Function(r) f.CreatePolygon(r)).ToList()
            Dim order = Enumerable.Range(0, rings.Count).OrderByDescending(Function(i) polys(i).Area).ToList()
            Dim depth(rings.Count - 1) As Integer, parent(rings.Count - 1) As Integer
            For Each i In order
                parent(i) = -1
                Dim probe = polys(i).InteriorPoint
                For Each j In order
                    If j = i Then Continue For
                    If polys(j).Area < polys(i).Area Then Exit For
                    If polys(j).Contains(probe) Then
                        depth(i) += 1
                        If parent(i) < 0 OrElse polys(j).Area < polys(parent(i)).Area Then parent(i) = j
                    End If
                Next
            Next
            Dim result As New List(Of NTS.Polygon)
            For Each i In order
                If depth(i) Mod 2 <> 0 Then Continue For
                Dim holes = Enumerable.Range(0, rings.Count).Where(Function(k) depth(k) Mod 2 = 1 AndAlso parent(k) = i).Select(Function(k) rings(k)).ToArray()
                result.Add(f.CreatePolygon(rings(i), holes))
            Next
            Dim mp As NTS.Geometry = f.CreateMultiPolygon(result.ToArray())
            If Not mp.IsValid Then mp = NetTopologySuite.Geometries.Utilities.GeometryFixer.Fix(mp)
            Return mp
        End Function

        Public Shared Function StripsToNts(ByVal parts As List(Of List(Of Vtx))) As NTS.Geometry
            Dim f = GeometryBase.Factory
            Dim tris As New List(Of NTS.Polygon)
            For Each p In parts
                For i As Integer = 0 To p.Count - 3
                    Dim a = p(i), b = p(i + 1), c = p(i + 2)
                    If Math.Abs((b.X - a.X) * (c.Y - a.Y) - (c.X - a.X) * (b.Y - a.Y)) = 0 Then Continue For
                    tris.Add(f.CreatePolygon(New NTS.Coordinate() {New NTS.CoordinateZ(a.X, a.Y, a.Z), New NTS.CoordinateZ(b.X, b.Y, b.Z), New NTS.CoordinateZ(c.X, c.Y, c.Z), New NTS.CoordinateZ(a.X, a.Y, a.Z)}))
                Next
            Next
            Return f.CreateMultiPolygon(tris.ToArray())
        End Function

        Private Shared Function ToVtx(ByVal c As NTS.Coordinate) As Vtx
            Return New Vtx(c.X, c.Y, c.Z, Double.NaN)
        End Function

        ''' <summary>A NetTopologySuite result as the stand-in geometry of the asked dimension.</summary>
        Public Shared Function FromNts(ByVal g As NTS.Geometry, ByVal dimension As esriGeometryDimension, ByVal zAware As Boolean) As GeometryBase
            Dim comps As New List(Of NTS.Geometry)
            Flatten(g, comps)
            Dim result As GeometryBase
            Select Case dimension
                Case esriGeometryDimension.esriGeometry0Dimension
                    ' points always come back as a multipoint (as ArcObjects' Intersect gives them)
                    Dim pts = comps.OfType(Of NTS.Point)().ToList()
                    Dim mp As New Multipoint()
                    mp.m_parts.Add(pts.Select(Function(p) ToVtx(p.Coordinate)).ToList())
                    If pts.Count = 0 Then mp.m_parts.Clear()
                    result = mp
                Case esriGeometryDimension.esriGeometry1Dimension
                    Dim pl As New Polyline()
                    For Each c In comps
                        If TypeOf c Is NTS.LineString Then pl.m_parts.Add(c.Coordinates.Select(Function(k) ToVtx(k)).ToList())
                    Next
                    result = pl
                Case Else
                    Dim pg As New Polygon()
                    For Each c In comps
                        Dim poly As NTS.Polygon = TryCast(c, NTS.Polygon)
                        If poly Is Nothing OrElse poly.IsEmpty Then Continue For
                        pg.m_parts.Add(Oriented(poly.Shell, True))
                        For Each h In poly.Holes
                            pg.m_parts.Add(Oriented(h, False))
                        Next
                    Next
                    result = pg
            End Select
            result.ZAware = zAware
            Return result
        End Function

        Private Shared Function Oriented(ByVal r As NTS.LineString, ByVal clockwise As Boolean) As List(Of Vtx)
            Dim l = r.Coordinates.Select(Function(k) ToVtx(k)).ToList()
            If SignedArea(l) >= 0 <> clockwise Then l.Reverse()
            Return l
        End Function

        Private Shared Sub Flatten(ByVal g As NTS.Geometry, ByVal list As List(Of NTS.Geometry))
            If TypeOf g Is NTS.GeometryCollection Then
                For i As Integer = 0 To g.NumGeometries - 1
                    Flatten(g.GetGeometryN(i), list)
                Next
            ElseIf Not g.IsEmpty Then
                list.Add(g)
            End If
        End Sub
    End Class

    '====================================================================== spatial references

    ''' <summary>A spatial reference as a plain object: factory code, name, domain and units, and the
    ''' well-known text of a known reference (from a .prj, or WGS 1984 by its factory code).</summary>
    Public MustInherit Class SpatialReferenceStandIn
        Implements ISpatialReference2, IESRISpatialReference, ESRI.ArcGIS.esriSystem.IClone

        Private ReadOnly m_code As Integer
        Friend ReadOnly Kind As String
        Friend Wkt As String
        Private m_xmin As Double = -1.0E+9, m_xmax As Double = 1.0E+9, m_ymin As Double = -1.0E+9, m_ymax As Double = 1.0E+9
        Private m_xyUnits As Double = 1000, m_zUnits As Double = 1000, m_mUnits As Double = 1000
        Private m_falseZ As Double = -100000, m_falseM As Double = -100000

        Protected Sub New(ByVal code As Integer, ByVal name As String, ByVal kind As String)
            m_code = code
            Me.Name = name
            Me.Kind = kind
        End Sub

        ''' <summary>A projected ("PCS"), geographic ("GCS") or unknown reference of this code and name.</summary>
        Friend Shared Function Make(ByVal code As Integer, ByVal name As String, ByVal kind As String) As SpatialReferenceStandIn
            Select Case kind
                Case "PCS" : Return New ProjectedCoordinateSystem(code, name)
                Case "GCS" : Return New GeographicCoordinateSystem(code, name)
                Case Else : Return New UnknownCoordinateSystem()
            End Select
        End Function

        Public Property Name As String Implements ISpatialReference.Name
        Public ReadOnly Property FactoryCode As Integer Implements ISpatialReference.FactoryCode
            Get
                Return m_code
            End Get
        End Property
        ''' <summary>No vertical coordinate system is carried: there is no Z unit.</summary>
        Public ReadOnly Property ZCoordinateUnit As ILinearUnit Implements ISpatialReference.ZCoordinateUnit
            Get
                Return Nothing
            End Get
        End Property
        ''' <summary>
        ''' HasXYPrecision, HasZPrecision and HasMPrecision always return True in this stub, while
        ''' ArcObjects reports whether that precision has actually been set on the reference.
        ''' </summary>
        Public Function HasXYPrecision() As Boolean Implements ISpatialReference.HasXYPrecision
            Return True
        End Function
        Public Function HasZPrecision() As Boolean Implements ISpatialReference.HasZPrecision
            Return True
        End Function
        Public Function HasMPrecision() As Boolean Implements ISpatialReference.HasMPrecision
            Return True
        End Function
        ''' <summary>
        ''' The domain is a fixed ±1e9 square for every reference, whatever its kind; ArcObjects
        ''' returns the domain set on the reference itself.
        ''' </summary>
        Public Sub GetDomain(ByRef XMin As Double, ByRef XMax As Double, ByRef YMin As Double, ByRef YMax As Double) Implements ISpatialReference.GetDomain
            XMin = m_xmin : XMax = m_xmax : YMin = m_ymin : YMax = m_ymax
        End Sub
        ''' <summary>
        ''' The false origin is simply the fixed domain corner (-1e9, -1e9), and the XY units are a
        ''' fixed 1000; ArcObjects returns the values stored on the reference.
        ''' </summary>
        Public Sub GetFalseOriginAndUnits(ByRef falseX As Double, ByRef falseY As Double, ByRef xyUnits As Double) Implements ISpatialReference.GetFalseOriginAndUnits
            falseX = m_xmin : falseY = m_ymin : xyUnits = m_xyUnits
        End Sub
        Public Sub GetZFalseOriginAndUnits(ByRef falseZ As Double, ByRef zUnits As Double) Implements ISpatialReference.GetZFalseOriginAndUnits
            falseZ = m_falseZ : zUnits = m_zUnits
        End Sub
        Public Sub GetMFalseOriginAndUnits(ByRef falseM As Double, ByRef mUnits As Double) Implements ISpatialReference.GetMFalseOriginAndUnits
            falseM = m_falseM : mUnits = m_mUnits
        End Sub

        ''' <summary>The reference written out as its well-known text (a short one naming it where none is known).</summary>
        Public Sub ExportToESRISpatialReference(ByRef str As String, ByRef cBytesWrote As Integer) Implements IESRISpatialReference.ExportToESRISpatialReference
            Select Case Kind
                Case "PCS" : str = String.Format("PROJCS[""{0}"",AUTHORITY[""EPSG"",{1}]]", Name, m_code)
                Case "GCS" : str = String.Format("GEOGCS[""{0}"",AUTHORITY[""EPSG"",{1}]]", Name, m_code)
                Case Else : str = "{B286C06B-0879-11D2-AACA-00C04FA33C20}"
            End Select
            If Wkt IsNot Nothing Then str = Wkt
            cBytesWrote = str.Length
        End Sub

        Public Function Clone() As ESRI.ArcGIS.esriSystem.IClone Implements ESRI.ArcGIS.esriSystem.IClone.Clone
            Return DirectCast(MemberwiseClone(), SpatialReferenceStandIn)
        End Function

        ''' <summary>Reads a reference back from a .prj text (name and EPSG code where given; a projected
        ''' or geographic one keeps the text).</summary>
        Friend Shared Function FromWkt(ByVal wkt As String) As ISpatialReference
            If String.IsNullOrWhiteSpace(wkt) Then Return New UnknownCoordinateSystem()
            Dim kind As String = If(wkt.TrimStart().StartsWith("PROJCS", StringComparison.OrdinalIgnoreCase), "PCS", If(wkt.TrimStart().StartsWith("GEOGCS", StringComparison.OrdinalIgnoreCase), "GCS", "UNK"))
            Dim m = Text.RegularExpressions.Regex.Match(wkt, "^\s*\w+\[[""']([^""']*)[""']")
            Dim name As String = If(m.Success, m.Groups(1).Value, "Unknown")
            Dim code As Integer = 0
            Dim a = Text.RegularExpressions.Regex.Match(wkt, "AUTHORITY\[""EPSG"",""?(\d+)""?\]\]\s*$")
            If a.Success Then code = Integer.Parse(a.Groups(1).Value)
            Dim sr = Make(code, name, kind)
            If kind <> "UNK" Then sr.Wkt = wkt.Trim()
            Return sr
        End Function

        ''' <summary>ProjNET's transform between two references known by their well-known text (single
        ''' quotes read as double), or Nothing where either is not known (a text ProjNET can't read, such as
        ''' the short one naming a factory code, is not) or both are the same.</summary>
        Friend Shared Function TransformBetween(ByVal source As ISpatialReference, ByVal target As ISpatialReference) As Global.ProjNet.CoordinateSystems.Transformations.MathTransform
            Dim a = TryCast(source, SpatialReferenceStandIn), b = TryCast(target, SpatialReferenceStandIn)
            If a Is Nothing OrElse b Is Nothing OrElse a.Wkt Is Nothing OrElse b.Wkt Is Nothing OrElse a.Wkt = b.Wkt Then Return Nothing
            Dim cs = Function(w As String) DirectCast(Global.ProjNet.IO.CoordinateSystems.CoordinateSystemWktReader.Parse(w.Replace("'"c, """"c)), Global.ProjNet.CoordinateSystems.CoordinateSystem)
            Try
                Return New Global.ProjNet.CoordinateSystems.Transformations.CoordinateTransformationFactory().CreateFromCoordinateSystems(cs(a.Wkt), cs(b.Wkt)).MathTransform
            Catch ex As Exception
                Return Nothing
            End Try
        End Function
    End Class

    Public Class ProjectedCoordinateSystem
        Inherits SpatialReferenceStandIn
        Implements IProjectedCoordinateSystem
        Friend Sub New(ByVal code As Integer, ByVal name As String)
            MyBase.New(code, name, "PCS")
        End Sub
        ''' <summary>Feet where the name says so, else metres.</summary>
        Public ReadOnly Property CoordinateUnit As ILinearUnit Implements IProjectedCoordinateSystem.CoordinateUnit
            Get
                ' The unit is chosen from the name alone. A name with "feet", "_ft" or "foot"
                ' gives Foot_US at 1200/3937 ≈ 0.3048006 m, and any other name gives metres;
                ' ArcObjects reads the unit defined in the reference.
                Return LinearUnitStandIn.ForName(Name)
            End Get
        End Property
    End Class

    Public Class GeographicCoordinateSystem
        Inherits SpatialReferenceStandIn
        Implements IGeographicCoordinateSystem
        Friend Sub New(ByVal code As Integer, ByVal name As String)
            MyBase.New(code, name, "GCS")
        End Sub
        Public ReadOnly Property CoordinateUnit As ILinearUnit Implements IGeographicCoordinateSystem.CoordinateUnit
            Get
                ' This returns a linear unit named "Degree" whose factor is π/180 × 6378137 ≈
                ' 111319.49 metres per degree; in ArcObjects this property returns an angular unit
                ' (IAngularUnit) instead.
                Return New LinearUnitStandIn("Degree", Math.PI / 180 * 6378137.0)
            End Get
        End Property
    End Class

    Public Class UnknownCoordinateSystem
        Inherits SpatialReferenceStandIn
        Implements IUnknownCoordinateSystem
        Public Sub New()
            MyBase.New(0, "Unknown", "UNK")
        End Sub
    End Class

    Friend NotInheritable Class LinearUnitStandIn
        Implements ILinearUnit
        Private ReadOnly m_name As String, m_m As Double
        Public Sub New(ByVal name As String, ByVal metersPerUnit As Double)
            m_name = name : m_m = metersPerUnit
        End Sub
        Public Shared Function ForName(ByVal srName As String) As LinearUnitStandIn
            Dim n As String = If(srName, "").ToLowerInvariant()
            If n.Contains("feet") OrElse n.Contains("_ft") OrElse n.Contains("foot") Then Return New LinearUnitStandIn("Foot_US", 1200.0 / 3937.0)
            Return New LinearUnitStandIn("Meter", 1.0)
        End Function
        Public ReadOnly Property Name As String Implements ILinearUnit.Name
            Get
                Return m_name
            End Get
        End Property
        Public ReadOnly Property ConversionFactor As Double Implements ILinearUnit.ConversionFactor
            Get
                Return m_m
            End Get
        End Property
    End Class

    ''' <summary>Makes spatial references from factory codes: the code and a name are kept, and
    ''' WGS 1984 (4326) gets ProjNET's well-known text of it.</summary>
    Public Class SpatialReferenceEnvironment
        Implements ISpatialReferenceFactory2

        ''' <summary>
        ''' Only 4326, 4269 and 4267 get real names; any other code gets a made-up name such as
        ''' "PCS_32633", while ArcObjects uses the name from its own definition.
        ''' </summary>
        Private Shared Function NameFor(ByVal code As Integer, ByVal kind As String) As String
            Select Case code
                Case 4326 : Return "GCS_WGS_1984"
                Case 4269 : Return "GCS_North_American_1983"
                Case 4267 : Return "GCS_North_American_1927"
            End Select
            Return If(kind = "GCS", "GCS_", "PCS_") & code.ToString(Globalization.CultureInfo.InvariantCulture)
        End Function

        Private Shared Function Make(ByVal code As Integer, ByVal name As String, ByVal kind As String) As ISpatialReference
            Dim sr = SpatialReferenceStandIn.Make(code, name, kind)
            If kind = "GCS" AndAlso code = 4326 Then sr.Wkt = Global.ProjNet.CoordinateSystems.GeographicCoordinateSystem.WGS84.WKT
            Return sr
        End Function

        Public Function CreateProjectedCoordinateSystem(ByVal pcsType As Integer) As IProjectedCoordinateSystem Implements ISpatialReferenceFactory.CreateProjectedCoordinateSystem
            ' Any integer is accepted and only recorded with a name, with no definition behind it;
            ' ArcObjects fails on a factory code it does not know.
            Return New ProjectedCoordinateSystem(pcsType, NameFor(pcsType, "PCS"))
        End Function
        Public Function CreateGeographicCoordinateSystem(ByVal gcsType As Integer) As IGeographicCoordinateSystem Implements ISpatialReferenceFactory.CreateGeographicCoordinateSystem
            Return CType(Make(gcsType, NameFor(gcsType, "GCS"), "GCS"), IGeographicCoordinateSystem)
        End Function
        Public Function CreateSpatialReference(ByVal spatialReferenceImpl As Integer) As ISpatialReference Implements ISpatialReferenceFactory2.CreateSpatialReference
            ' The kind is guessed from the code range alone, so 4326 gives a geographic reference
            ' and 32633 a projected one; ArcObjects looks the code up instead.
            Dim kind As String = If(spatialReferenceImpl >= 4000 AndAlso spatialReferenceImpl < 5000, "GCS", "PCS")
            Return Make(spatialReferenceImpl, NameFor(spatialReferenceImpl, kind), kind)
        End Function
    End Class

    Public Class SpatialReferenceEnvironmentClass
        Inherits SpatialReferenceEnvironment
    End Class



End Namespace
