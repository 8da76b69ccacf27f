''' <summary>
''' Pairs two points of intersection between polylines, one on an A side and one on a B side, each
''' given as a GSegmentPoint with its segment index and point, plus the optional polyline and data
''' row each came from. GPolyline.Intersections fills all six values, while SelfIntersections uses
''' the same polyline for both sides and leaves the rows Nothing. Sorting a list of these orders it
''' by the A segment point alone, which TrimSelfIntersections relies on to walk the crossings in
''' order along the polyline. The B side plays no part in that ordering.
''' </summary>
Public Class GPolylineIntersection
  Implements IComparable(Of GPolylineIntersection)

  Private _ARow As GDataRowShape(Of GPolyline)
  Private _APolyline As GPolyline
  Private _ASegment As GSegmentPoint
  Private _BRow As GDataRowShape(Of GPolyline)
  Private _BPolyline As GPolyline
  Private _BSegment As GSegmentPoint

  Sub New(ASegment As GSegmentPoint, BSegment As GSegmentPoint)
    _ARow = Nothing
    _APolyline = Nothing
    _ASegment = ASegment
    _BRow = Nothing
    _BPolyline = Nothing
    _BSegment = BSegment
  End Sub

  Sub New(APolyline As GPolyline, ASegment As GSegmentPoint,
          BPolyline As GPolyline, BSegment As GSegmentPoint)
    _ARow = Nothing
    _APolyline = APolyline
    _ASegment = ASegment
    _BRow = Nothing
    _BPolyline = BPolyline
    _BSegment = BSegment
  End Sub

  Sub New(ARow As GDataRowShape(Of GPolyline), APolyline As GPolyline, ASegment As GSegmentPoint,
          BRow As GDataRowShape(Of GPolyline), BPolyline As GPolyline, BSegment As GSegmentPoint)
    _ARow = ARow
    _APolyline = APolyline
    _ASegment = ASegment
    _BRow = BRow
    _BPolyline = BPolyline
    _BSegment = BSegment
  End Sub

  Public ReadOnly Property ARow() As GDataRowShape(Of GPolyline)
    Get
      Return _ARow
    End Get
  End Property

  Public ReadOnly Property APolyline() As GPolyline
    Get
      Return _APolyline
    End Get
  End Property

  Public ReadOnly Property ASegment() As GSegmentPoint
    Get
      Return _ASegment
    End Get
  End Property

  Public ReadOnly Property BRow() As GDataRowShape(Of GPolyline)
    Get
      Return _BRow
    End Get
  End Property

  Public ReadOnly Property BPolyline() As GPolyline
    Get
      Return _BPolyline
    End Get
  End Property

  Public ReadOnly Property BSegment() As GSegmentPoint
    Get
      Return _BSegment
    End Get
  End Property

  Function CompareTo(other As GPolylineIntersection) As Integer Implements System.IComparable(Of GPolylineIntersection).CompareTo
    Return ASegment.CompareTo(other.ASegment)
  End Function

End Class
