''' <summary>
''' Represents a <see cref="GPoint">GPoint</see> along a line segment.
''' </summary>
''' <remarks>You can find the GSegmentPoint by using the 
''' <see cref="GSegment.ClosestPoint"></see> function on a particular GSegment.</remarks>
Public Class GSegmentPoint
    Implements IComparable(Of GSegmentPoint)
    ''' <summary>
    ''' Ordered by segment index, then by distance along the segment, so sorting gives the order
    ''' of points along consecutive segments.
    ''' </summary>
    Private _SegmentIndex As Integer
    ''' <summary>
    ''' Holds whatever distance the creator supplies; GSegment.ClosestPoint supplies a distance,
    ''' not a fraction.
    ''' </summary>
    Private _DistanceAlongSegment As Double
    Private _Point As IGPoint
    Private _DistanceToSegment As Double
    ''' <summary>
    ''' <para>Initializes a new instance of the GSegmentPoint class, given 
    ''' the index of the found GPoint, the distance from the start GPoint, 
    ''' and the found GPoint.</para> 
    ''' </summary>
    ''' <param name="segmentIndex">The index of the GPolylineSegment where the found GPoint lies.</param>
    ''' <param name="distanceAlongSegment">The distance down the GPolylineSegment to the found GPoint.</param>
    ''' <param name="point">The <see cref="GPoint"/> along the GPolylineSegment.</param>
    Public Sub New(ByVal segmentIndex As Integer, ByVal distanceAlongSegment As Double, ByVal point As IGPoint)
        ' With this overload, DistanceToSegment is NaN.
        Me.New(segmentIndex, distanceAlongSegment, point, Double.NaN)
    End Sub
    Public Sub New(ByVal segmentIndex As Integer, ByVal distanceAlongSegment As Double, ByVal point As IGPoint, ByVal distanceToSegment As Double)
        _SegmentIndex = segmentIndex
        _DistanceAlongSegment = distanceAlongSegment
        _Point = point
        _DistanceToSegment = distanceToSegment
    End Sub

    ''' <summary>
    ''' Returns the index of the GPolylineSegment 
    ''' where the found GPoint was found.
    ''' </summary>
    Public ReadOnly Property SegmentIndex() As Integer
        Get
            Return _SegmentIndex
        End Get
    End Property
    ''' <summary>
    ''' Returns the distance down the GPolyline to the found GPoint.
    ''' </summary>
    Public ReadOnly Property DistanceAlongSegment() As Double
        Get
            Return _DistanceAlongSegment
        End Get
    End Property
    ''' <summary>
    ''' Returns the <see cref="GPoint">GPoint</see> along the GPolyline.
    ''' </summary>
    Public ReadOnly Property Point() As IGPoint
        Get
            Return _Point
        End Get
    End Property

    Public ReadOnly Property DistanceToSegment() As Double
        Get
            Return _DistanceToSegment
        End Get
    End Property
    Public Function CompareTo(ByVal other As GSegmentPoint) As Integer Implements System.IComparable(Of GSegmentPoint).CompareTo
        ' Point and DistanceToSegment are ignored, so different points at the same index and
        ' distance compare equal. A NaN distance along fails both tests and also compares as
        ' 0.
        If Me.SegmentIndex < other.SegmentIndex Then Return -1
        If Me.SegmentIndex > other.SegmentIndex Then Return 1
        If Me.DistanceAlongSegment < other.DistanceAlongSegment Then Return -1
        If Me.DistanceAlongSegment > other.DistanceAlongSegment Then Return 1
        Return 0
    End Function
End Class
