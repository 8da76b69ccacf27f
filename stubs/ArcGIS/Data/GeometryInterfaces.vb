' Stand-in for ArcObjects (ESRI.ArcGIS.Geometry): the interfaces and enums TelnoVik calls.
' The classes that implement them (GeometryClasses.vb) hand the geometry work on to NetTopologySuite.

Namespace ESRI.ArcGIS.Geometry

    Public Enum esriGeometryType
        esriGeometryNull = 0
        esriGeometryPoint = 1
        esriGeometryMultipoint = 2
        esriGeometryPolyline = 3
        esriGeometryPolygon = 4
        esriGeometryEnvelope = 5
        esriGeometryPath = 6
        esriGeometryAny = 7
        esriGeometryMultiPatch = 9
        esriGeometryRing = 11
        esriGeometryLine = 13
        esriGeometryCircularArc = 14
        esriGeometryBezier3Curve = 15
        esriGeometryEllipticArc = 16
        esriGeometryBag = 17
        esriGeometryTriangleStrip = 18
        esriGeometryTriangleFan = 19
        esriGeometryRay = 20
        esriGeometrySphere = 21
        esriGeometryTriangles = 22
    End Enum

    Public Enum esriGeometryDimension
        esriGeometry0Dimension = 1
        esriGeometry1Dimension = 2
        esriGeometry2Dimension = 4
        esriGeometry25Dimension = 5
        esriGeometry3Dimension = 6
        esriGeometryNoDimension = -1
    End Enum

    Public Enum esriSegmentExtension
        esriNoExtension = 0
        esriExtendTangentAtFrom = 1
        esriExtendEmbeddedAtFrom = 2
        esriExtendTangentAtTo = 4
        esriExtendEmbeddedAtTo = 8
        esriExtendTangents = 5
        esriExtendEmbedded = 10
    End Enum

    Public Enum esriGeometryHitPartType
        esriGeometryPartNone = 0
        esriGeometryPartVertex = 1
        esriGeometryPartBoundary = 4
        esriGeometryPartMidpoint = 8
        esriGeometryPartEndpoint = 16
        esriGeometryPartCentroid = 32
    End Enum

    '---------------- spatial references (plain objects carrying a factory code, a name and, where known, their well-known text)

    Public Interface ISpatialReference
        Property Name As String
        ReadOnly Property FactoryCode As Integer
        ReadOnly Property ZCoordinateUnit As ILinearUnit
        Function HasXYPrecision() As Boolean
        Function HasZPrecision() As Boolean
        Function HasMPrecision() As Boolean
        Sub GetDomain(ByRef XMin As Double, ByRef XMax As Double, ByRef YMin As Double, ByRef YMax As Double)
        Sub GetFalseOriginAndUnits(ByRef falseX As Double, ByRef falseY As Double, ByRef xyUnits As Double)
        Sub GetZFalseOriginAndUnits(ByRef falseZ As Double, ByRef zUnits As Double)
        Sub GetMFalseOriginAndUnits(ByRef falseM As Double, ByRef mUnits As Double)
    End Interface

    ''' <summary>
    ''' ISpatialReference2 adds no members here, whereas the ArcObjects interface adds members such
    ''' as the precision comparisons (IsXYPrecisionEqual and the like).
    ''' </summary>
    Public Interface ISpatialReference2
        Inherits ISpatialReference
    End Interface

    Public Interface ILinearUnit
        ReadOnly Property Name As String
        ReadOnly Property ConversionFactor As Double
    End Interface

    Public Interface IProjectedCoordinateSystem
        Inherits ISpatialReference2
        ReadOnly Property CoordinateUnit As ILinearUnit
    End Interface

    Public Interface IGeographicCoordinateSystem
        Inherits ISpatialReference2
        ReadOnly Property CoordinateUnit As ILinearUnit
    End Interface

    Public Interface IUnknownCoordinateSystem
        Inherits ISpatialReference2
    End Interface

    Public Interface IESRISpatialReference
        Sub ExportToESRISpatialReference(ByRef str As String, ByRef cBytesWrote As Integer)
    End Interface

    Public Interface ISpatialReferenceFactory
        Function CreateProjectedCoordinateSystem(ByVal pcsType As Integer) As IProjectedCoordinateSystem
        Function CreateGeographicCoordinateSystem(ByVal gcsType As Integer) As IGeographicCoordinateSystem
    End Interface

    Public Interface ISpatialReferenceFactory2
        Inherits ISpatialReferenceFactory
        Function CreateSpatialReference(ByVal spatialReferenceImpl As Integer) As ISpatialReference
    End Interface

    ''' <summary>
    ''' ITransformation declares nothing here, so no transformation can be applied through it,
    ''' unlike the ArcObjects interface, which carries its own members.
    ''' </summary>
    Public Interface ITransformation
    End Interface

    '---------------- geometries

    Public Interface IGeometry
        ReadOnly Property GeometryType As esriGeometryType
        ReadOnly Property Dimension As esriGeometryDimension
        ReadOnly Property Envelope As IEnvelope
        ReadOnly Property IsEmpty As Boolean
        Property SpatialReference As ISpatialReference
        Sub SetEmpty()
        Sub SnapToSpatialReference()
        Sub Project(ByVal newReferenceSystem As ISpatialReference)
    End Interface

    ''' <summary>
    ''' IGeometry2 to IGeometry5 only chain inheritance here; in ArcObjects IGeometry2 adds
    ''' ProjectEx and the later interfaces add further members, none of which can be called on
    ''' these.
    ''' </summary>
    Public Interface IGeometry2
        Inherits IGeometry
    End Interface
    Public Interface IGeometry3
        Inherits IGeometry2
    End Interface
    Public Interface IGeometry4
        Inherits IGeometry3
    End Interface
    Public Interface IGeometry5
        Inherits IGeometry4
    End Interface

    Public Interface IZAware
        Property ZAware As Boolean
        ReadOnly Property ZSimple As Boolean
    End Interface




    ''' <summary>
    ''' IPoint holds only a subset of the ArcObjects members; QueryCoords, for one, is not declared,
    ''' so code calling it will not compile against this stub.
    ''' </summary>
    Public Interface IPoint
        Inherits IGeometry
        Property X As Double
        Property Y As Double
        Property Z As Double
        Property M As Double
        Property ID As Integer
        Sub PutCoords(ByVal X As Double, ByVal Y As Double)
        Function Compare(ByVal otherPoint As IPoint) As Integer
    End Interface

    Public Interface IEnvelope
        Inherits IGeometry
        Property XMin As Double
        Property XMax As Double
        Property YMin As Double
        Property YMax As Double
        Property ZMin As Double
        Property ZMax As Double
        Property Width As Double
        Property Height As Double
        Property LowerLeft As IPoint
        Sub PutCoords(ByVal XMin As Double, ByVal YMin As Double, ByVal XMax As Double, ByVal YMax As Double)
        Sub Expand(ByVal dx As Double, ByVal dy As Double, ByVal asRatio As Boolean)
        Sub Union(ByVal inEnvelope As IEnvelope)
        Sub Intersect(ByVal inEnvelope As IEnvelope)
        Sub Offset(ByVal X As Double, ByVal Y As Double)
    End Interface

    Public Interface ICurve
        Inherits IGeometry
        ReadOnly Property Length As Double
        Property FromPoint As IPoint
        Property ToPoint As IPoint
        Sub QueryFromPoint(ByVal from As IPoint)
        Sub QueryToPoint(ByVal [to] As IPoint)
        Sub QueryPoint(ByVal extension As esriSegmentExtension, ByVal DistanceAlongCurve As Double, ByVal asRatio As Boolean, ByVal outPoint As IPoint)
        Sub QueryPointAndDistance(ByVal extension As esriSegmentExtension, ByVal inPoint As IPoint, ByVal asRatio As Boolean, ByVal outPoint As IPoint, ByRef DistanceAlongCurve As Double, ByRef distanceFromCurve As Double, ByRef bRightSide As Boolean)
        Sub QueryTangent(ByVal extension As esriSegmentExtension, ByVal DistanceAlongCurve As Double, ByVal asRatio As Boolean, ByVal Length As Double, ByVal tangent As ILine)
        Sub QueryNormal(ByVal extension As esriSegmentExtension, ByVal DistanceAlongCurve As Double, ByVal asRatio As Boolean, ByVal Length As Double, ByVal normal As ILine)
        Sub ReverseOrientation()
    End Interface

    Public Interface ICurve2
        Inherits ICurve
    End Interface

    Public Interface ISegment
        Inherits ICurve
    End Interface

    Public Interface ILine
        Inherits ISegment
        ReadOnly Property Angle As Double
        Sub PutCoords(ByVal from As IPoint, ByVal [to] As IPoint)
    End Interface

    Public Interface IPath
        Inherits ICurve
    End Interface

    Public Interface IRing
        Inherits ICurve
        ReadOnly Property IsExterior As Boolean
        Sub Close()
    End Interface

    Public Interface IPolycurve
        Inherits ICurve
        Sub Generalize(ByVal maxAllowableOffset As Double)
    End Interface

    Public Interface IPolyline
        Inherits IPolycurve
    End Interface

    Public Interface IPolygon
        Inherits IPolycurve
        ReadOnly Property ExteriorRingCount As Integer
        Sub Close()
    End Interface

    Public Interface IPolygon2
        Inherits IPolygon
        Sub GetConnectedComponents(ByRef outPolygonCount As Integer, ByRef outPolygons As IPolygon)
    End Interface

    Public Interface IPolygon3
        Inherits IPolygon2
    End Interface

    Public Interface IPolygon4
        Inherits IPolygon3
        Sub SimplifyEx(ByVal splitAtEqualPoints As Boolean, ByVal orientRingsEvenOdd As Boolean, ByVal addEdgePoints As Boolean)
    End Interface

    Public Interface IMultipoint
        Inherits IGeometry
    End Interface

    Public Interface IMultiPatch
        Inherits IGeometry
    End Interface

    Public Interface ITriangleStrip
        Inherits IGeometry
    End Interface

    Public Interface IGeometryBag
        Inherits IGeometry
    End Interface

    Public Interface IArea
        ReadOnly Property Area As Double
        ReadOnly Property Centroid As IPoint
        Sub QueryCentroid(ByVal Center As IPoint)
    End Interface

    '---------------- collections

    Public Interface IPointCollection
        ReadOnly Property PointCount As Integer
        ReadOnly Property Point(ByVal i As Integer) As IPoint
        Sub AddPoint(ByVal inPoint As IPoint, Optional ByRef before As Object = Nothing, Optional ByRef after As Object = Nothing)
        Sub AddPointCollection(ByVal newPoints As IPointCollection)
        Sub QueryPoint(ByVal i As Integer, ByVal outPoint As IPoint)
        Sub ReplacePoints(ByVal Index As Integer, ByVal goingAway As Integer, ByVal goingIn As Integer, ByRef newPoints As IPoint)
    End Interface

    Public Interface IEnumSegment
        Sub [Next](ByRef outSegment As ISegment, ByRef partIndex As Integer, ByRef segmentIndex As Integer)
        Sub Reset()
    End Interface

    Public Interface ISegmentCollection
        ReadOnly Property SegmentCount As Integer
        ReadOnly Property Segment(ByVal i As Integer) As ISegment
        ReadOnly Property EnumSegments As IEnumSegment
        Sub SetRectangle(ByVal inEnvelope As IEnvelope)
    End Interface

    Public Interface IGeometryCollection
        ReadOnly Property GeometryCount As Integer
        ReadOnly Property Geometry(ByVal i As Integer) As IGeometry
        Sub AddGeometry(ByVal inGeometry As IGeometry, Optional ByRef before As Object = Nothing, Optional ByRef after As Object = Nothing)
        Sub RemoveGeometries(ByVal Index As Integer, ByVal Count As Integer)
    End Interface

    '---------------- operators

    Public Interface ITopologicalOperator
        Property IsKnownSimple As Boolean
        ReadOnly Property Boundary As IGeometry
        Function Buffer(ByVal distance As Double) As IGeometry
        Function Intersect(ByVal other As IGeometry, ByVal resultDimension As esriGeometryDimension) As IGeometry
        Function Union(ByVal other As IGeometry) As IGeometry
        Function Difference(ByVal other As IGeometry) As IGeometry
        Sub Clip(ByVal clipperEnvelope As IEnvelope)
        Sub Cut(ByVal cutter As IPolyline, ByRef leftGeom As IGeometry, ByRef rightGeom As IGeometry)
        Sub Simplify()
    End Interface

    ''' <summary>
    ''' ITopologicalOperator2 to 4 add nothing here, while the ArcObjects versions add members of
    ''' their own.
    ''' </summary>
    Public Interface ITopologicalOperator2
        Inherits ITopologicalOperator
    End Interface

    Public Interface ITopologicalOperator3
        Inherits ITopologicalOperator2
    End Interface

    Public Interface ITopologicalOperator4
        Inherits ITopologicalOperator3
    End Interface

    ''' <summary>
    ''' Only three tests are declared here; the ArcObjects interface also has Disjoint, Touches,
    ''' Overlaps, Crosses and Relation.
    ''' </summary>
    Public Interface IRelationalOperator
        Function Contains(ByVal other As IGeometry) As Boolean
        Shadows Function Equals(ByVal other As IGeometry) As Boolean
        Function Within(ByVal other As IGeometry) As Boolean
    End Interface

    Public Interface IProximityOperator
        Function ReturnNearestPoint(ByVal p As IPoint, ByVal extension As esriSegmentExtension) As IPoint
    End Interface

End Namespace
