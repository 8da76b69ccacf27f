' Stand-in for ArcObjects (ESRI.ArcGIS.Geometry): Point, Envelope, Line, Path, Ring, Polyline, Polygon,
' Multipoint, MultiPatch, TriangleStrip and GeometryBag. Vertices are kept with X, Y, Z, M and ID; the
' topological, relational and proximity work is handed on to NetTopologySuite, projections to ProjNET.
Imports NTS = NetTopologySuite.Geometries

Namespace ESRI.ArcGIS.Geometry

    ''' <summary>One vertex.</summary>
    Friend NotInheritable Class Vtx
        Public X As Double, Y As Double, Z As Double = Double.NaN, M As Double = Double.NaN, ID As Integer
        Public Sub New()
        End Sub
        Public Sub New(ByVal x As Double, ByVal y As Double, ByVal z As Double, ByVal m As Double)
            Me.X = x : Me.Y = y : Me.Z = z : Me.M = m
        End Sub
        Public Function Copy() As Vtx
            Return DirectCast(MemberwiseClone(), Vtx)
        End Function
        Public Shared Function FromPoint(ByVal p As IPoint) As Vtx
            Return New Vtx(p.X, p.Y, p.Z, p.M) With {.ID = p.ID}
        End Function
        Public Function ToPoint() As Point
            Dim p As New Point()
            p.SetFrom(Me)
            Return p
        End Function
        Public Function SameXY(ByVal o As Vtx) As Boolean
            Return X = o.X AndAlso Y = o.Y
        End Function
        Public Shared Function Lerp(ByVal a As Vtx, ByVal b As Vtx, ByVal t As Double) As Vtx
            Return New Vtx(a.X + (b.X - a.X) * t, a.Y + (b.Y - a.Y) * t, a.Z + (b.Z - a.Z) * t, a.M + (b.M - a.M) * t)
        End Function
    End Class

    ''' <summary>What every geometry shares: spatial reference, Z/M awareness, cloning, and the
    ''' topological, relational and proximity operators (through NetTopologySuite).</summary>
    Public MustInherit Class GeometryBase
        Implements IGeometry5, ESRI.ArcGIS.esriSystem.IClone, IZAware,
            ITopologicalOperator4, IRelationalOperator, IProximityOperator

        Friend Shared ReadOnly Factory As New NTS.GeometryFactory()
        Protected m_sr As ISpatialReference
        Protected m_zAware As Boolean
        Protected m_mAware As Boolean
        Protected m_idAware As Boolean
        Protected m_knownSimple As Boolean

        Public MustOverride ReadOnly Property GeometryType As esriGeometryType Implements IGeometry.GeometryType
        Public MustOverride ReadOnly Property IsEmpty As Boolean Implements IGeometry.IsEmpty
        Public MustOverride Sub SetEmpty() Implements IGeometry.SetEmpty
        ''' <summary>The geometry as a NetTopologySuite geometry (XY and Z).</summary>
        Friend MustOverride Function ToNts() As NTS.Geometry
        ''' <summary>All vertices (for envelopes and Z ranges).</summary>
        Friend MustOverride Function AllVertices() As IEnumerable(Of Vtx)
        Protected MustOverride Function CloneCore() As GeometryBase

        Public Overridable ReadOnly Property Dimension As esriGeometryDimension Implements IGeometry.Dimension
            Get
                Select Case GeometryType
                    Case esriGeometryType.esriGeometryPoint, esriGeometryType.esriGeometryMultipoint : Return esriGeometryDimension.esriGeometry0Dimension
                    Case esriGeometryType.esriGeometryPolygon, esriGeometryType.esriGeometryEnvelope, esriGeometryType.esriGeometryRing : Return esriGeometryDimension.esriGeometry2Dimension
                    Case esriGeometryType.esriGeometryMultiPatch, esriGeometryType.esriGeometryTriangleStrip : Return esriGeometryDimension.esriGeometry3Dimension
                    Case esriGeometryType.esriGeometryBag : Return esriGeometryDimension.esriGeometryNoDimension
                    Case Else : Return esriGeometryDimension.esriGeometry1Dimension
                End Select
            End Get
        End Property

        Public Overridable ReadOnly Property Envelope As IEnvelope Implements IGeometry.Envelope
            Get
                Dim e As New Envelope()
                QueryEnvelope(e)
                Return e
            End Get
        End Property

        Friend Overridable Sub QueryEnvelope(ByVal outEnvelope As IEnvelope)
            Dim e As Envelope = DirectCast(outEnvelope, Envelope)
            e.SetEmpty()
            For Each v In AllVertices()
                e.ExpandToInclude(v.X, v.Y, v.Z)
            Next
            e.SpatialReference = m_sr
            e.ZAware = m_zAware
        End Sub

        Public Overridable Property SpatialReference As ISpatialReference Implements IGeometry.SpatialReference
            Get
                Return m_sr
            End Get
            Set(ByVal value As ISpatialReference)
                m_sr = value
            End Set
        End Property

        Public Sub SnapToSpatialReference() Implements IGeometry.SnapToSpatialReference
            ' No resolution grid is kept: coordinates stay as they are.
        End Sub

        Public Sub Project(ByVal newReferenceSystem As ISpatialReference) Implements IGeometry.Project
            ' Where both references are known by their well-known text the vertices go through ProjNET;
            ' else the geometry takes the new reference and keeps its coordinates.
            Dim t = SpatialReferenceStandIn.TransformBetween(m_sr, newReferenceSystem)
            If t IsNot Nothing Then ProjectVertices(t)
            m_sr = newReferenceSystem
        End Sub

        ''' <summary>Moves every vertex (X, Y) through the transform.</summary>
        Friend Overridable Sub ProjectVertices(ByVal t As Global.ProjNet.CoordinateSystems.Transformations.MathTransform)
            For Each v In AllVertices()
                Dim xy = t.Transform(New Double() {v.X, v.Y})
                v.X = xy(0) : v.Y = xy(1)
            Next
        End Sub

        '---- IClone
        Public Function Clone() As ESRI.ArcGIS.esriSystem.IClone Implements ESRI.ArcGIS.esriSystem.IClone.Clone
            Dim c As GeometryBase = CloneCore()
            c.m_sr = m_sr : c.m_zAware = m_zAware : c.m_mAware = m_mAware : c.m_idAware = m_idAware : c.m_knownSimple = m_knownSimple
            Return c
        End Function


        '---- awareness
        Public Property ZAware As Boolean Implements IZAware.ZAware
            Get
                Return m_zAware
            End Get
            Set(ByVal value As Boolean)
                m_zAware = value
            End Set
        End Property

        Public ReadOnly Property ZSimple As Boolean Implements IZAware.ZSimple
            Get
                If Not m_zAware Then Return True
                Return AllVertices().All(Function(v) Not Double.IsNaN(v.Z))
            End Get
        End Property

        '---- ITopologicalOperator
        Public Property IsKnownSimple As Boolean Implements ITopologicalOperator.IsKnownSimple
            Get
                Return m_knownSimple
            End Get
            Set(ByVal value As Boolean)
                m_knownSimple = value
            End Set
        End Property

        Public Overridable ReadOnly Property Boundary As IGeometry Implements ITopologicalOperator.Boundary
            Get
                Dim b = ToNts().Boundary
                Dim d As esriGeometryDimension = If(Dimension = esriGeometryDimension.esriGeometry2Dimension, esriGeometryDimension.esriGeometry1Dimension, esriGeometryDimension.esriGeometry0Dimension)
                Return Finish(GeometryConvert.FromNts(b, d, m_zAware))
            End Get
        End Property

        Public Function Buffer(ByVal distance As Double) As IGeometry Implements ITopologicalOperator.Buffer
            Return Finish(GeometryConvert.FromNts(ToNts().Buffer(distance), esriGeometryDimension.esriGeometry2Dimension, False))
        End Function

        Public Function Intersect(ByVal other As IGeometry, ByVal resultDimension As esriGeometryDimension) As IGeometry Implements ITopologicalOperator.Intersect
            Dim a = ToNts(), b = GeometryConvert.ToNts(other)
            Dim dims = {Dimension, GeometryConvert.DimOf(other)}
            Dim bLinePoly = resultDimension = esriGeometryDimension.esriGeometry0Dimension AndAlso
                dims.Contains(esriGeometryDimension.esriGeometry1Dimension) AndAlso dims.Contains(esriGeometryDimension.esriGeometry2Dimension)
            ' a line and a polygon meet in points where the line crosses or runs along the polygon's boundary
            If bLinePoly Then
                If Dimension = esriGeometryDimension.esriGeometry2Dimension Then a = a.Boundary Else b = b.Boundary
            End If
            Dim r = NetTopologySuite.Operation.OverlayNG.OverlayNGRobust.Overlay(a, b, NetTopologySuite.Operation.Overlay.SpatialFunction.Intersection)
            If resultDimension = esriGeometryDimension.esriGeometry0Dimension AndAlso (bLinePoly OrElse Dimension = esriGeometryDimension.esriGeometry1Dimension AndAlso GeometryConvert.DimOf(other) >= esriGeometryDimension.esriGeometry1Dimension) Then
                ' points where lines cross: the line intersection's own points plus the ends of shared stretches
                Dim pts As New List(Of NTS.Geometry)
                For i As Integer = 0 To r.NumGeometries - 1
                    Dim gi = r.GetGeometryN(i)
                    If TypeOf gi Is NTS.Point Then pts.Add(gi) Else If TypeOf gi Is NTS.LineString Then pts.Add(DirectCast(gi, NTS.LineString).StartPoint) : pts.Add(DirectCast(gi, NTS.LineString).EndPoint)
                Next
                r = Factory.BuildGeometry(pts)
            End If
            Return Finish(GeometryConvert.FromNts(r, resultDimension, m_zAware))
        End Function

        Public Function Union(ByVal other As IGeometry) As IGeometry Implements ITopologicalOperator.Union
            Dim r = NetTopologySuite.Operation.OverlayNG.OverlayNGRobust.Overlay(ToNts(), GeometryConvert.ToNts(other), NetTopologySuite.Operation.Overlay.SpatialFunction.Union)
            Return Finish(GeometryConvert.FromNts(r, Dimension, m_zAware))
        End Function

        Public Function Difference(ByVal other As IGeometry) As IGeometry Implements ITopologicalOperator.Difference
            Dim r = NetTopologySuite.Operation.OverlayNG.OverlayNGRobust.Overlay(ToNts(), GeometryConvert.ToNts(other), NetTopologySuite.Operation.Overlay.SpatialFunction.Difference)
            Return Finish(GeometryConvert.FromNts(r, Dimension, m_zAware))
        End Function

        Public Overridable Sub Clip(ByVal clipperEnvelope As IEnvelope) Implements ITopologicalOperator.Clip
            Dim r = NetTopologySuite.Operation.OverlayNG.OverlayNGRobust.Overlay(ToNts(), GeometryConvert.ToNts(clipperEnvelope), NetTopologySuite.Operation.Overlay.SpatialFunction.Intersection)
            ReplaceWith(GeometryConvert.FromNts(r, Dimension, m_zAware))
        End Sub

        Public Overridable Sub Cut(ByVal cutter As IPolyline, ByRef leftGeom As IGeometry, ByRef rightGeom As IGeometry) Implements ITopologicalOperator.Cut
            Dim pieces As New List(Of NTS.Geometry)
            Dim me2 = ToNts(), cut = GeometryConvert.ToNts(cutter)
            If Dimension = esriGeometryDimension.esriGeometry2Dimension Then
                Dim noded = me2.Boundary.Union(cut)
                Dim pz As New NetTopologySuite.Operation.Polygonize.Polygonizer()
                pz.Add(noded)
                For Each p As NTS.Geometry In pz.GetPolygons()
                    If me2.Contains(p.InteriorPoint) Then pieces.Add(p)
                Next
            ElseIf Dimension = esriGeometryDimension.esriGeometry1Dimension Then
                Dim d = me2.Difference(cut)
                For i As Integer = 0 To d.NumGeometries - 1
                    pieces.Add(d.GetGeometryN(i))
                Next
            Else
                Throw New InvalidOperationException("Cut needs a polyline or polygon")
            End If
            If pieces.Count < 2 Then Throw New InvalidOperationException("The cutter does not cut the geometry")
            Dim cutCurve As CurveSet = DirectCast(cutter, CurveSet)
            Dim lefts As New List(Of NTS.Geometry), rights As New List(Of NTS.Geometry)
            For Each p In pieces
                Dim ip As NTS.Point = If(TypeOf p Is NTS.LineString, DirectCast(p, NTS.LineString).GetPointN(DirectCast(p, NTS.LineString).NumPoints \ 2), p.InteriorPoint)
                If TypeOf p Is NTS.LineString AndAlso DirectCast(p, NTS.LineString).NumPoints = 2 Then ip = Factory.CreatePoint(DirectCast(p, NTS.LineString).Centroid.Coordinate)
                Dim along As Double, dist As Double, right As Boolean
                cutCurve.Project(ip.X, ip.Y, along, dist, right, Nothing)
                If right Then rights.Add(p) Else lefts.Add(p)
            Next
            leftGeom = Finish(GeometryConvert.FromNts(Factory.BuildGeometry(lefts), Dimension, m_zAware))
            rightGeom = Finish(GeometryConvert.FromNts(Factory.BuildGeometry(rights), Dimension, m_zAware))
        End Sub

        ''' <summary>
        ''' ArcObjects Simplify rewrites the geometry into a topologically correct form, for example
        ''' by removing duplicate vertices and reorienting rings. In this stub it only marks the
        ''' geometry as known to be simple and leaves every vertex as it is.
        ''' </summary>
        Public Overridable Sub Simplify() Implements ITopologicalOperator.Simplify
            m_knownSimple = True
        End Sub

        ''' <summary>Takes the vertices of another geometry of the same kind (Clip, Simplify).</summary>
        Friend Overridable Sub ReplaceWith(ByVal g As GeometryBase)
            Throw New NotSupportedException("This geometry can't be changed in place")
        End Sub

        Protected Function Finish(ByVal g As GeometryBase) As GeometryBase
            g.m_sr = m_sr
            g.m_zAware = g.m_zAware OrElse m_zAware
            g.m_mAware = m_mAware
            Return g
        End Function

        '---- IRelationalOperator
        Public Function Contains(ByVal other As IGeometry) As Boolean Implements IRelationalOperator.Contains
            Return ToNts().Covers(GeometryConvert.ToNts(other))
        End Function
        Public Function EqualsGeometry(ByVal other As IGeometry) As Boolean Implements IRelationalOperator.Equals
            Return ToNts().EqualsTopologically(GeometryConvert.ToNts(other))
        End Function
        Public Function Within(ByVal other As IGeometry) As Boolean Implements IRelationalOperator.Within
            Return GeometryConvert.ToNts(other).Covers(ToNts())
        End Function

        '---- IProximityOperator
        Public Function ReturnNearestPoint(ByVal p As IPoint, ByVal extension As esriSegmentExtension) As IPoint Implements IProximityOperator.ReturnNearestPoint
            Dim r As New Point()
            QueryNearestPoint(p, extension, r)
            Return r
        End Function

        Friend Overridable Sub QueryNearestPoint(ByVal p As IPoint, ByVal extension As esriSegmentExtension, ByVal nearest As IPoint)
            ' The extension argument is ignored here. ArcObjects can extend a line past its ends
            ' when an extension is requested, but this stub never does. It always returns the
            ' nearest point on the geometry as it stands.
            Dim c = NetTopologySuite.Operation.Distance.DistanceOp.NearestPoints(ToNts(), GeometryConvert.ToNts(p))(0)
            nearest.PutCoords(c.X, c.Y)
            nearest.Z = c.Z
            nearest.SpatialReference = m_sr
        End Sub
    End Class

    '====================================================================== Point

    Public Class Point
        Inherits GeometryBase
        Implements IPoint

        Private m_x As Double = Double.NaN, m_y As Double = Double.NaN, m_z As Double = Double.NaN, m_m As Double = Double.NaN
        Private m_id As Integer

        Friend Sub SetFrom(ByVal v As Vtx)
            m_x = v.X : m_y = v.Y : m_z = v.Z : m_m = v.M : m_id = v.ID
        End Sub

        Public Overrides ReadOnly Property GeometryType As esriGeometryType
            Get
                Return esriGeometryType.esriGeometryPoint
            End Get
        End Property
        Public Overrides ReadOnly Property IsEmpty As Boolean
            Get
                Return Double.IsNaN(m_x) OrElse Double.IsNaN(m_y)
            End Get
        End Property
        Public Overrides Sub SetEmpty()
            m_x = Double.NaN : m_y = Double.NaN : m_z = Double.NaN : m_m = Double.NaN
        End Sub
        Friend Overrides Function ToNts() As NTS.Geometry
            If IsEmpty Then Return Factory.CreatePoint()
            Return Factory.CreatePoint(New NTS.CoordinateZ(m_x, m_y, m_z))
        End Function
        Friend Overrides Function AllVertices() As IEnumerable(Of Vtx)
            If IsEmpty Then Return New Vtx() {}
            Return New Vtx() {New Vtx(m_x, m_y, m_z, m_m)}
        End Function
        Friend Overrides Sub ProjectVertices(ByVal t As Global.ProjNet.CoordinateSystems.Transformations.MathTransform)
            If IsEmpty Then Return
            Dim xy = t.Transform(New Double() {m_x, m_y})
            m_x = xy(0) : m_y = xy(1)
        End Sub
        Protected Overrides Function CloneCore() As GeometryBase
            Return DirectCast(MemberwiseClone(), Point)
        End Function
        Friend Overrides Sub ReplaceWith(ByVal g As GeometryBase)
            Dim p As Point = TryCast(g, Point)
            If p Is Nothing Then SetEmpty() Else m_x = p.m_x : m_y = p.m_y : m_z = p.m_z : m_m = p.m_m
        End Sub

        Public Property X As Double Implements IPoint.X
            Get
                Return m_x
            End Get
            Set(ByVal value As Double)
                m_x = value
            End Set
        End Property
        Public Property Y As Double Implements IPoint.Y
            Get
                Return m_y
            End Get
            Set(ByVal value As Double)
                m_y = value
            End Set
        End Property
        Public Property Z As Double Implements IPoint.Z
            Get
                Return m_z
            End Get
            Set(ByVal value As Double)
                m_z = value
            End Set
        End Property
        Public Property M As Double Implements IPoint.M
            Get
                Return m_m
            End Get
            Set(ByVal value As Double)
                m_m = value
            End Set
        End Property
        Public Property ID As Integer Implements IPoint.ID
            Get
                Return m_id
            End Get
            Set(ByVal value As Integer)
                m_id = value
            End Set
        End Property
        Public Sub PutCoords(ByVal X As Double, ByVal Y As Double) Implements IPoint.PutCoords
            m_x = X : m_y = Y
        End Sub
        Public Function Compare(ByVal otherPoint As IPoint) As Integer Implements IPoint.Compare
            Dim c As Integer = m_x.CompareTo(otherPoint.X)
            If c = 0 Then c = m_y.CompareTo(otherPoint.Y)
            Return c
        End Function
    End Class

    Public Class PointClass
        Inherits Point
    End Class

    '====================================================================== Envelope

    Public Class Envelope
        Inherits GeometryBase
        Implements IEnvelope, IArea

        Private m_xmin As Double = Double.NaN, m_ymin As Double = Double.NaN, m_xmax As Double = Double.NaN, m_ymax As Double = Double.NaN
        Private m_zmin As Double = Double.NaN, m_zmax As Double = Double.NaN

        Friend Sub ExpandToInclude(ByVal x As Double, ByVal y As Double, ByVal z As Double)
            If Double.IsNaN(x) OrElse Double.IsNaN(y) Then Return
            If IsEmpty Then
                m_xmin = x : m_xmax = x : m_ymin = y : m_ymax = y
            Else
                m_xmin = Math.Min(m_xmin, x) : m_xmax = Math.Max(m_xmax, x)
                m_ymin = Math.Min(m_ymin, y) : m_ymax = Math.Max(m_ymax, y)
            End If
            If Not Double.IsNaN(z) Then
                m_zmin = If(Double.IsNaN(m_zmin), z, Math.Min(m_zmin, z))
                m_zmax = If(Double.IsNaN(m_zmax), z, Math.Max(m_zmax, z))
            End If
        End Sub

        Public Overrides ReadOnly Property GeometryType As esriGeometryType
            Get
                Return esriGeometryType.esriGeometryEnvelope
            End Get
        End Property
        Public Overrides ReadOnly Property IsEmpty As Boolean
            Get
                Return Double.IsNaN(m_xmin) OrElse Double.IsNaN(m_ymin)
            End Get
        End Property
        Public Overrides Sub SetEmpty()
            m_xmin = Double.NaN : m_ymin = Double.NaN : m_xmax = Double.NaN : m_ymax = Double.NaN : m_zmin = Double.NaN : m_zmax = Double.NaN
        End Sub
        Friend Overrides Function ToNts() As NTS.Geometry
            If IsEmpty Then Return Factory.CreatePolygon()
            Return Factory.ToGeometry(New NTS.Envelope(m_xmin, m_xmax, m_ymin, m_ymax))
        End Function
        Friend Overrides Function AllVertices() As IEnumerable(Of Vtx)
            If IsEmpty Then Return New Vtx() {}
            Return New Vtx() {New Vtx(m_xmin, m_ymin, m_zmin, Double.NaN), New Vtx(m_xmax, m_ymax, m_zmax, Double.NaN)}
        End Function
        ''' <summary>The bounds of the projected boundary (ten points a side: a side may bend out past its corners).</summary>
        Friend Overrides Sub ProjectVertices(ByVal t As Global.ProjNet.CoordinateSystems.Transformations.MathTransform)
            If IsEmpty Then Return
            Dim x0 = m_xmin, y0 = m_ymin, x1 = m_xmax, y1 = m_ymax, z0 = m_zmin, z1 = m_zmax
            SetEmpty()
            For k As Integer = 0 To 10
                Dim fx = x0 + (x1 - x0) * k / 10, fy = y0 + (y1 - y0) * k / 10
                For Each p In {New Double() {fx, y0}, New Double() {fx, y1}, New Double() {x0, fy}, New Double() {x1, fy}}
                    Dim xy = t.Transform(p)
                    ExpandToInclude(xy(0), xy(1), Double.NaN)
                Next
            Next
            m_zmin = z0 : m_zmax = z1
        End Sub
        Protected Overrides Function CloneCore() As GeometryBase
            Return DirectCast(MemberwiseClone(), Envelope)
        End Function
        Public Overrides Sub Clip(ByVal clipperEnvelope As IEnvelope)
            Intersect(clipperEnvelope)
        End Sub

        Public Property XMin As Double Implements IEnvelope.XMin
            Get
                Return m_xmin
            End Get
            Set(ByVal value As Double)
                m_xmin = value
            End Set
        End Property
        Public Property XMax As Double Implements IEnvelope.XMax
            Get
                Return m_xmax
            End Get
            Set(ByVal value As Double)
                m_xmax = value
            End Set
        End Property
        Public Property YMin As Double Implements IEnvelope.YMin
            Get
                Return m_ymin
            End Get
            Set(ByVal value As Double)
                m_ymin = value
            End Set
        End Property
        Public Property YMax As Double Implements IEnvelope.YMax
            Get
                Return m_ymax
            End Get
            Set(ByVal value As Double)
                m_ymax = value
            End Set
        End Property
        Public Property ZMin As Double Implements IEnvelope.ZMin
            Get
                Return m_zmin
            End Get
            Set(ByVal value As Double)
                m_zmin = value
            End Set
        End Property
        Public Property ZMax As Double Implements IEnvelope.ZMax
            Get
                Return m_zmax
            End Get
            Set(ByVal value As Double)
                m_zmax = value
            End Set
        End Property
        Public Property Width As Double Implements IEnvelope.Width
            Get
                Return If(IsEmpty, 0, m_xmax - m_xmin)
            End Get
            Set(ByVal value As Double)
                m_xmax = m_xmin + value
            End Set
        End Property
        Public Property Height As Double Implements IEnvelope.Height
            Get
                Return If(IsEmpty, 0, m_ymax - m_ymin)
            End Get
            Set(ByVal value As Double)
                m_ymax = m_ymin + value
            End Set
        End Property
        Private Function Corner(ByVal x As Double, ByVal y As Double) As IPoint
            Dim p As New Point()
            p.PutCoords(x, y)
            p.SpatialReference = m_sr
            Return p
        End Function
        Public Property LowerLeft As IPoint Implements IEnvelope.LowerLeft
            Get
                Return Corner(m_xmin, m_ymin)
            End Get
            Set(ByVal value As IPoint)
                Dim w = Width, h = Height
                m_xmin = value.X : m_ymin = value.Y : m_xmax = m_xmin + w : m_ymax = m_ymin + h
            End Set
        End Property
        Public Sub PutCoords(ByVal XMin As Double, ByVal YMin As Double, ByVal XMax As Double, ByVal YMax As Double) Implements IEnvelope.PutCoords
            m_xmin = Math.Min(XMin, XMax) : m_xmax = Math.Max(XMin, XMax)
            m_ymin = Math.Min(YMin, YMax) : m_ymax = Math.Max(YMin, YMax)
        End Sub
        Public Sub Expand(ByVal dx As Double, ByVal dy As Double, ByVal asRatio As Boolean) Implements IEnvelope.Expand
            If asRatio Then
                Dim cx = (m_xmin + m_xmax) / 2, cy = (m_ymin + m_ymax) / 2, hw = Width * dx / 2, hh = Height * dy / 2
                m_xmin = cx - hw : m_xmax = cx + hw : m_ymin = cy - hh : m_ymax = cy + hh
            Else
                m_xmin -= dx : m_xmax += dx : m_ymin -= dy : m_ymax += dy
            End If
        End Sub
        Public Sub Union(ByVal inEnvelope As IEnvelope) Implements IEnvelope.Union
            If inEnvelope Is Nothing OrElse inEnvelope.IsEmpty Then Return
            ExpandToInclude(inEnvelope.XMin, inEnvelope.YMin, inEnvelope.ZMin)
            ExpandToInclude(inEnvelope.XMax, inEnvelope.YMax, inEnvelope.ZMax)
        End Sub
        Public Shadows Sub Intersect(ByVal inEnvelope As IEnvelope) Implements IEnvelope.Intersect
            If IsEmpty Then Return
            If inEnvelope Is Nothing OrElse inEnvelope.IsEmpty Then SetEmpty() : Return
            Dim x0 = Math.Max(m_xmin, inEnvelope.XMin), x1 = Math.Min(m_xmax, inEnvelope.XMax)
            Dim y0 = Math.Max(m_ymin, inEnvelope.YMin), y1 = Math.Min(m_ymax, inEnvelope.YMax)
            If x0 > x1 OrElse y0 > y1 Then SetEmpty() Else m_xmin = x0 : m_xmax = x1 : m_ymin = y0 : m_ymax = y1
        End Sub
        Public Sub Offset(ByVal X As Double, ByVal Y As Double) Implements IEnvelope.Offset
            m_xmin += X : m_xmax += X : m_ymin += Y : m_ymax += Y
        End Sub

        Public ReadOnly Property Area As Double Implements IArea.Area
            Get
                Return Width * Height
            End Get
        End Property
        Public ReadOnly Property Centroid As IPoint Implements IArea.Centroid
            Get
                Return Corner((m_xmin + m_xmax) / 2, (m_ymin + m_ymax) / 2)
            End Get
        End Property
        Public Sub QueryCentroid(ByVal Center As IPoint) Implements IArea.QueryCentroid
            Center.PutCoords((m_xmin + m_xmax) / 2, (m_ymin + m_ymax) / 2)
        End Sub
    End Class

    Public Class EnvelopeClass
        Inherits Envelope
    End Class

End Namespace
