''' <summary>
''' A polyline defines a part of a polygon. In the notation used in GPolygon, it is the outer ring, or an interior ring.
''' All segments, including the closing segment, must be specified. A polygon part must have an Area greater than zero.
''' </summary>
''' <remarks>
''' Not verified to work: PointInPolygonPart
''' </remarks>
Public Class GPolygonPart
  Inherits GPolyline

  ''' <summary>If the polygon part is not closed, one more segment is returned to make the part closed.</summary>
  ''' <value>All segments of the polyline.</value>
  ''' <returns>List of segments. The index property of each segment is aligned with the index of the starting point in the points list.</returns>
  ''' <remarks>This override method reads the base class segments list and appends the closing segment if necessary.</remarks>
  Overrides ReadOnly Property Segments() As System.Collections.Generic.IList(Of GSegment)
    Get
      ' Segments are rebuilt lazily after PointsChanged empties the shared list. The ring may be
      ' given open or closed; either way the result has exactly one closing segment.
      If _Segments.Count = 0 Then
        With Points
          Dim ii As Integer
          For ii = 0 To .Count - 2
            _Segments.Add(New GSegment(.Item(ii), .Item(ii + 1), ii))
          Next
          ' A ring whose last point repeats the first in XY gets no extra zero-length segment. The
          ' closing segment's index is Count - 1, so it still matches its start point.
          If Not .Item(0).EqualXY(.Item(.Count - 1)) Then
            _Segments.Add(New GSegment(.Item(.Count - 1), .Item(0), .Count - 1))
          End If
        End With
        ' The read-only wrapper is made once over the same list, so later rebuilds show through
        ' it.
        If _roSegments Is Nothing Then _roSegments = _Segments.AsReadOnly
      End If
      Return _roSegments
    End Get
  End Property

  '''<summary>Calculate the area of a polygon.</summary>
  '''<returns>Area</returns>
  '''<remarks><para>Area above X axis is positive; below X axis is negative. Therefore, if the polygon
  ''' is counterclockwise, the area is positive; if the polygon is clockwise, the area is negative.
  ''' de Berg et al page 312.</para>
  ''' <para>The units of area depend on the projection.</para>
  ''' <para>A polygon part must have an Area greater than zero.</para></remarks>
  Public Function Area() As Double
    Dim total As Double = 0
    Dim startHeight As Double
    Dim endHeight As Double
    Dim deltaX As Double
    Dim seg As GSegment
    ' Trapezoid sum over every segment, including the closing one. Without the closing segment the
    ' ring would be open and the sum would not give an area.
    For Each seg In Segments
      deltaX = seg.DeltaX
      ' Heights are measured from Extent.MinY so they are never negative. For a closed ring the
      ' shift cancels, since the deltaX values sum to zero.
      startHeight = seg.StartPoint.Y - Extent.MinY
      endHeight = seg.EndPoint.Y - Extent.MinY
      total += 0.5 * (startHeight + endHeight) * deltaX
    Next
    Return total
  End Function

  '''<summary>
  ''' Create a polygon part identical to this one, but with a specific Z value. The Z values
  ''' are not used in any of the calculations, but this is a service. Therefore, the new polyline may not
  ''' have 3D capability if line length is not needed.
  ''' </summary>
  ''' <param name="value">Z value for Z throughout polygon part.</param>
  ''' <returns>New polyline with consistent Z values.</returns>
  ''' <remarks>Used for Z clamping, for example, over a TIN, the area could be an attribute of the polygon part.</remarks>
  Public Function SetZ(value As Double) As GPolygonPart
    Dim part As New GPolygonPart
    Dim pnt As IGPoint
    For Each pnt In Points
      ' Only Z changes. Area and the point test read X and Y alone.
      part.Add(pnt.SetZ(value))
    Next
    Return part
  End Function

  '''<summary>Determine if a point is within a polygon.</summary>
  '''<param name="pt">Test point</param>
  '''<returns>True it the point is within the polygon.</returns>
  '''<remarks><para>An east ray from the test point intersects the polygon
  ''' in a segment. However, the ray passes through a vertex in two segments,
  ''' so to prevent those two segments from being counted twice, only the northern
  ''' one is considered. Now a segment must have a vertex above the test point,
  ''' but not a vertex below to be considered. Seidel, R. 1994. "Linear Programming and
  ''' Convex Hulls Made Easy," Algorithms in Combinatorial Geometry, pages 199-200. Berlin: Springer-Verlag.</para>
  ''' <para>Not verified to work</para></remarks>
  Function PointInPolygonPart(pt As IGPoint) As Boolean
    Dim crossings As Integer
    Dim sw As IGPoint
    Dim ne As IGPoint
    Dim seg As GSegment
    Dim lambda As Double
    Dim ysegest As Double
    ' Points outside the extent are rejected without walking the segments.
    If Extent.Contains(pt) Then
      crossings = 0
      For Each seg In Segments
        If seg.StartPoint.X < seg.EndPoint.X Then
          sw = seg.StartPoint
          ne = seg.EndPoint
        Else
          sw = seg.EndPoint
          ne = seg.StartPoint
        End If
        ' The half-open X interval counts a vertex shared by two segments only once. Vertical
        ' segments never count.
        If sw.X < pt.X AndAlso pt.X <= ne.X Then
          lambda = (ne.X - pt.X) / (ne.X - sw.X)
          ' Y of the segment at pt.X. Lambda is 1 at the western end and 0 at the eastern end.
          ysegest = sw.Y * lambda + ne.Y * (1 - lambda)
          If pt.Y > ysegest Then
            crossings += 1
          End If
        End If
      Next
      ' Only segments passing below the point are counted; an odd count means inside.
      Return crossings Mod 2 > 0
    Else
      Return False
    End If
  End Function

End Class
