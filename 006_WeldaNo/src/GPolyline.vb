''' <summary>
''' A series of end-to-end segments creating a string in space.
''' </summary>
Public Class GPolyline
  Inherits GPoints

  ''' <summary>
  ''' NaN marks the length as stale. PointsChanged sets it, and Length recomputes on the next read.
  ''' </summary>
  Private _Length As Double

  ''' <summary>
  ''' An empty list means not built, and Segments fills it on demand. With fewer than two points it
  ''' stays empty and the rebuild loop does nothing.
  ''' </summary>
  Protected _Segments As New System.Collections.Generic.List(Of GSegment)

  ''' <summary>
  ''' Wraps _Segments itself, so clearing and refilling the list is seen by anyone still holding
  ''' this view.
  ''' </summary>
  Protected _roSegments As IList(Of GSegment)

  Sub New()
  End Sub

  Sub New(filenameCSV As String)
    MyBase.New(filenameCSV)
  End Sub

  ''' <summary>Override subroutine to clear segment lists when points are added or removed.</summary>
  ''' <remarks>Override subroutine fires when points are added or removed. This subroutine
  ''' clears the lists of segments of this polyline.</remarks>
  Overrides Sub PointsChanged()
    ' The base class is updated first, then both caches are invalidated.
    MyBase.PointsChanged()
    _Length = Double.NaN
    ' If this runs while MyBase.New is still executing, this class's field initializers have not
    ' run yet and _Segments is Nothing.
    If _Segments IsNot Nothing Then
      _Segments.Clear()
    End If
  End Sub

  ''' <summary>Get an array of segments from the association of consecutive points.</summary>
  ''' <value>All segments of the polyline.</value>
  ''' <returns>List of segments. The index property of each segment is aligned with the index of the starting point in the points list.</returns>
  ''' <remarks>When a point is added to the points list, the PointsChanged subroutine nixes the array of segments.
  ''' They are created when this property is called.</remarks>
  ReadOnly Overridable Property Segments() As IList(Of GSegment)
    Get
      ' n points give n - 1 segments; segment ii runs from point ii to point ii + 1.
      If _Segments.Count = 0 Then
        With Points
          Dim ii As Integer
          For ii = 0 To .Count - 2
            _Segments.Add(New GSegment(.Item(ii), .Item(ii + 1), ii))
          Next
        End With
        If _roSegments Is Nothing Then _roSegments = _Segments.AsReadOnly
      End If
      Return _roSegments
    End Get
  End Property

  ''' <summary>Polyline length.</summary>
  ''' <value>Linear distance of all segments.</value>
  ''' <returns>Distance in units of polyline.</returns>
  ''' <remarks><para>Calculated property made with way more code than seems necessary, but readable.</para>
  ''' <para>Length and distance in general units of a projection.</para></remarks>
  ReadOnly Property Length() As Double
    Get
      ' Sum of segment lengths, computed once per change of points.
      If Double.IsNaN(_Length) Then
        _Length = 0
        Dim seg As GSegment
        For Each seg In Segments
          _Length += seg.Length
        Next
      End If
      Return _Length
    End Get
  End Property

  ''' <summary>First point in polyline</summary>
  ''' <value>This is an alias for Points.Item(0).</value>
  ''' <returns>Point</returns>
  ReadOnly Property StartPoint() As IGPoint
    Get
      If Points.Count > 0 Then
        Return Points(0)
      Else
        Return Nothing
      End If
    End Get
  End Property

  ''' <summary>Last point in polyline.</summary>
  ''' <value>Last point is an alias for Points.Item(Points.Count - 1)</value>
  ''' <returns>End point of polyline</returns>
  ReadOnly Property EndPoint() As IGPoint
    Get
      If Points.Count > 0 Then
        Return Points(Points.Count - 1)
      Else
        Return Nothing
      End If
    End Get
  End Property

  ''' <summary>
  ''' Get the bearing of a polyline based of the first two distinct points.
  ''' </summary>
  ''' <value>May be multiple points from StartPoint.</value>
  ''' <returns>Angle in radians.</returns>
  ''' <remarks>This bearing may not represent the general direction of a polyline.</remarks>
  ReadOnly Property StartBearing() As Double
    Get
      Dim ii As Integer
      ' Points that coincide in XY with the start are skipped, so the bearing never comes from a
      ' zero-length segment. The result is NaN when every point shares the start's XY or there are
      ' fewer than two points.
      For ii = 1 To Points.Count - 1
        If Not Points(ii).EqualXY(StartPoint) Then
          Dim segment As New GSegment(StartPoint, Points(ii))
          Return segment.Bearing
        End If
      Next
      Return Double.NaN
    End Get
  End Property

  ''' <summary>Bearing based on last two distinct points.</summary>
  ''' <value>Two points</value>
  ''' <returns>Angle in radians.</returns>
  ''' <remarks>Special feature for generating a vector to the end of a polyline.</remarks>
  ReadOnly Property EndBearing() As Double
    Get
      Dim ii As Integer
      ' Scans backward from the next-to-last point, skipping points that coincide with the end.
      ' The result is NaN when no distinct point exists.
      For ii = Points.Count - 2 To 0 Step -1
        If Not Points(ii).EqualXY(EndPoint) Then
          Dim segment As New GSegment(Points(ii), EndPoint)
          Return segment.Bearing
        End If
      Next
      Return Double.NaN
    End Get
  End Property

  '''<summary>Create point at any distance along a polyline.</summary>
  '''<param name="fraction">Distance along length (polyline) as a fraction. From 0 (start point) to 1 (end point).</param>
  '''<returns>Point along polyline as a proportion of Length. If fraction less than zero, point on first segment.
  ''' If greater than 1, point on last segment.</returns>
  '''<remarks><para>There is an alias for this routine in string geometry.</para>
  ''' <para>PointAtDistance contains the real code</para></remarks>
  Function PointAtFraction(fraction As Double) As GSegmentPoint
    ' For example, 0.25 on a polyline 200 long asks for the point at distance 50.
    Return PointAtDistance(Length * fraction)
  End Function

  '''<summary>Create point at any distance along a polyline.</summary>
  '''<param name="distance">Actual distance along Length (polyline).</param>
  '''<returns>Point along polyline as a proportion of Length. If fraction less than zero, point on first segment.
  ''' If greater than 1, point on last segment.</returns>
  '''<remarks><para>There is an alias for this routine in string geometry.</para>
  ''' <para>PointAtFraction calls this subroutine</para>
  ''' <para>Calculated property made with way more code than seems necessary, but readable.</para></remarks>
  Function PointAtDistance(distance As Double) As GSegmentPoint
    If Points.Count = 0 Then
      Return Nothing
    End If
    ' Distances at or before the start clamp to the start point on segment 0.
    If distance <= 0 Then ' Bound less than zero
      Return New GSegmentPoint(0, 0, StartPoint)
    End If
    ' Distances at or past the end clamp to the end point on the last segment.
    If distance >= Length Then ' Bound greater that length
      Return New GSegmentPoint(Segments.Count - 1, Length, EndPoint)
    End If
    Dim segmentLength As Double
    Dim previousLength As Double = 0
    For Each Segment As GSegment In Segments
      segmentLength = Segment.Length
      ' The first segment whose far end reaches the distance holds the point. A zero-length
      ' segment is never chosen here, because an earlier segment would already have matched, so
      ' segmentLength is never zero in the division. Example: segments 30 and 40, distance 50
      ' gives the second segment, 20 along it, fraction 0.5 of it and 50/70 of the total.
      If previousLength + segmentLength >= distance Then
        PointAtDistance = New GSegmentPoint(Segment.Index, distance - previousLength,
                                       Segment.PointAtFraction((distance - previousLength) / segmentLength, distance / Length))
        Exit Function
      Else
        previousLength += segmentLength
      End If
    Next
    ' Fallback clamp to the end if rounding leaves the loop without a match.
    Return New GSegmentPoint(Segments.Count - 1, Length, EndPoint)
  End Function

  '''<summary>Find the closest point on this polyline of given point, "point".</summary>
  '''<param name="point">A point.</param>
  '''<returns>A structure containing the segment specifier and point. Distance, DistanceAlongSegment, DistanceAlongLength and IsEndPoint,
  ''' are not consistenly defined within the structure.</returns>
  '''<remarks>Structure contains the closest segment in Polyline corresponding to point.</remarks>
  Function ClosestPoint(point As IGPoint) As GSegmentPoint
    Return ClosestPoint(point, Double.MaxValue)
  End Function

  '''<summary>Find the closest point on this polyline of given point, "point", within tolerance, "maxDistance".</summary>
  '''<param name="point">A point.</param>
  '''<param name="maxDistance">Maximum allowed to distance from polline to point.</param>
  '''<returns>A structure containing the segment specifier and point. Distance, DistanceAlongSegment, DistanceAlongLength and IsEndPoint,
  ''' are not consistenly defined within the structure.</returns>
  '''<remarks>Structure contains the closest segment in Polyline corresponding to point. It will be Nothing
  ''' if no point within tolerance.</remarks>
  Function ClosestPoint(point As IGPoint, maxDistance As Double) As GSegmentPoint
    Dim minSegment As GSegmentPoint = Nothing
    Dim segPoint As GSegmentPoint = Nothing
    For Each segment As GSegment In Segments
      segPoint = segment.ClosestPoint(point, maxDistance)
      If segPoint IsNot Nothing Then
        minSegment = segPoint
        ' The limit shrinks to the best distance so far. A later segment replaces the result only
        ' when its own ClosestPoint finds a point within that tighter limit.
        maxDistance = minSegment.DistanceToSegment
      End If
    Next
    Return minSegment
  End Function

  '''<summary>Find the fractional distance (length) along the polyline.</summary>
  '''<param name="point">A point.</param>
  '''<returns>This routine finds the closest point on the polyline and then returns the fraction
  ''' along the polyline.</returns>
  '''<remarks><para>This routine is useful for reach mile measures. It allows possible reuse of a reach with reversed
  ''' direction. In that case: reversed reach value = (1 - fraction along reach) * reach length</para></remarks>
  Function ClosestPointFractionAlong(point As IGPoint) As Double
    Dim segmentIndex As Integer
    Dim segmentPoint As GSegmentPoint
    Dim fractionalPosition As Double
    ' Requires at least one segment.
    segmentPoint = ClosestPoint(point, Double.MaxValue)
    fractionalPosition = 0
    ' Distance to the closest point is the full length of each earlier segment plus the distance
    ' along its own segment. Example: segments 30 and 40, closest point 10 along the second: (30 +
    ' 10) / 70 is about 0.571.
    For segmentIndex = 0 To segmentPoint.SegmentIndex - 1
      fractionalPosition += Segments(segmentIndex).Length()
    Next
    fractionalPosition += segmentPoint.DistanceAlongSegment
    Return fractionalPosition / Length
  End Function

  '''<summary>Create new polyline with its points in reverse order.</summary>
  '''<returns>Copy of polyline with order reversed.</returns>
  Function ReverseDirection() As GPolyline
    Dim polyline As New GPolyline
    ' The copy's segments are built fresh, so segment indices count from the old end point.
    For index = Points.Count - 1 To 0 Step -1
      polyline.Add(Points(index))
    Next
    Return polyline
  End Function

  ''' <summary>Find the intersection points of this polyline with another polyline.</summary>
  ''' <param name="polyline">Test polyline.</param>
  ''' <returns>List of GPolylineIntersection, each containing the segment indices and
  ''' coordinates of an intersection point.</returns>
  Function Intersections(polyline As GPolyline) As List(Of GPolylineIntersection)
    Return Intersections(Nothing, Nothing, polyline)
  End Function

  ''' <summary>Find the intersection points of this polyline with another polyline.</summary>
  ''' <param name="thisRow">Row shape for this polyline</param>
  ''' <param name="argRow">Row shape for argPolyline</param>
  ''' <param name="argPolyline">Test polyline.</param>
  ''' <returns>List of GPolylineIntersection, each containing the rows, polylines, segment indices and
  ''' coordinates of an intersection point.</returns>
  Public Function Intersections(thisRow As GDataRowShape(Of GPolyline),
                                argRow As GDataRowShape(Of GPolyline), argPolyline As GPolyline) As List(Of GPolylineIntersection)
    Dim result = New List(Of GPolylineIntersection)
    Dim segB As GSegment
    Dim segA As GSegment
    Dim segmentPointA As GSegmentPoint
    Dim segmentPointB As GSegmentPoint
    Dim segmentIntersection As GSegmentIntersection
    ' Every segment pair is tested, so cost grows with the product of the two segment counts. Each
    ' hit stores the distance along each segment as fraction times that segment's length.
    For Each segA In Segments
      For Each segB In argPolyline.Segments
        segmentIntersection = segA.Intersection(segB)
        If segmentIntersection IsNot Nothing Then
          segmentPointA = New GSegmentPoint(segA.Index, segmentIntersection.FractionAlongSegmentA * segA.Length, segA.PointAtFraction(segmentIntersection.FractionAlongSegmentA))
          segmentPointB = New GSegmentPoint(segB.Index, segmentIntersection.FractionAlongSegmentB * segB.Length, segB.PointAtFraction(segmentIntersection.FractionAlongSegmentB))
          result.Add(New GPolylineIntersection(thisRow, Me, segmentPointA, argRow, argPolyline, segmentPointB))
        End If
      Next
    Next
    Return result
  End Function

  '''<summary>Find the intersection points of this polyline with itself.</summary>
  '''<returns> GPolylineIntersection is a structure
  ''' containing two fields with the segment and coordinates of the intersection point.</returns>
  '''<remarks><para>Tested in demoPolyVsPoly.</para> 
  ''' </remarks>
  Function SelfIntersections() As List(Of GPolylineIntersection)
    Dim result As New List(Of GPolylineIntersection)
    Dim argseg As GSegment
    Dim seg As GSegment
    Dim ii As Integer
    Dim jj As Integer
    Dim segmentIntersection As GSegmentIntersection
    Dim segmentPointA As GSegmentPoint
    Dim segmentPointB As GSegmentPoint
    With Segments
      For ii = 0 To .Count - 1
        seg = .Item(ii)
        ' Starting at ii + 2 skips the segment itself and its next neighbour, which always share a
        ' vertex. Each pair is visited once with ii < jj, so the A side of every result has the
        ' lower segment index.
        For jj = ii + 2 To .Count - 1
          argseg = .Item(jj)
          segmentIntersection = seg.Intersection(argseg)
          If segmentIntersection IsNot Nothing Then
            segmentPointA = New GSegmentPoint(seg.Index, segmentIntersection.FractionAlongSegmentA * seg.Length, seg.PointAtFraction(segmentIntersection.FractionAlongSegmentA))
            segmentPointB = New GSegmentPoint(argseg.Index, segmentIntersection.FractionAlongSegmentB * argseg.Length, argseg.PointAtFraction(segmentIntersection.FractionAlongSegmentB))
            result.Add(New GPolylineIntersection(Me, segmentPointA, Me, segmentPointB))
          End If
        Next jj
      Next ii
    End With
    Return result
  End Function

  '''<summary>Trim all intersecting segments</summary>
  '''<returns><para>If the polygon is not solid, for some reason, like it is formed from segments in a
  ''' spatial join or digitized different directions, the NO_SELF_INTERSECTION is not fulfilled. 
  ''' When segments intersect the region is undefined. This routine trims the intersecting segments.</para>
  ''' Not tested.
  ''' </returns>
  Function TrimSelfIntersections() As GPolyline
    Dim intersectionList As List(Of GPolylineIntersection)
    intersectionList = SelfIntersections()
    If intersectionList.Count > 0 Then
      Dim result = New GPolyline
      Dim aIndex As Integer
      Dim iIndex As Integer
      Dim jTest As Integer
      ' Sorting by the A position lets the walk below meet the loops in order along the polyline.
      intersectionList.Sort()
      result.Add(StartPoint)
      With Segments
        aIndex = 0 : iIndex = 0
        Do
          ' On reaching the segment of the next crossing, the crossing point is added and the walk
          ' jumps to the B segment. Every vertex of the loop in between is dropped.
          If iIndex <> intersectionList.Count AndAlso aIndex >= intersectionList.Item(iIndex).ASegment.SegmentIndex Then
            result.Add(intersectionList.Item(iIndex).ASegment.Point)
            aIndex = intersectionList.Item(iIndex).BSegment.SegmentIndex
            jTest = iIndex
            ' Crossings whose A position lies at or before the B position just jumped to are
            ' inside the dropped loop, and they are skipped.
            Do
              jTest += 1
            Loop While jTest <> intersectionList.Count AndAlso
              intersectionList.Item(jTest).ASegment.CompareTo(intersectionList.Item(iIndex).BSegment) <= 0
            iIndex = jTest
          Else
            ' No crossing on this segment, so its end vertex is kept and the walk moves on.
            result.Add(.Item(aIndex).EndPoint)
            aIndex += 1
          End If
        Loop While aIndex <> .Count
      End With
      TrimSelfIntersections = result
    Else
      ' With no crossings this polyline itself is returned, not a copy.
      TrimSelfIntersections = Me
    End If
  End Function

  '''<summary>Get the set of points between two segmentpoints.</summary>
  '''<param name="startPoint">Segment point at the start of the range.</param>
  '''<param name="endPoint">Segment point at the end of the range.</param>
  '''<returns>A collection of points including the points on the end segments from the points of segmentPointCollection.</returns>
  '''<remarks><para>This method is useful for trimming a polyline to the portion between two intersection points.</para>
  '''<para>Not verified to work</para></remarks>
  Function GetRange(startPoint As GSegmentPoint, endPoint As GSegmentPoint) As GPolyline
    Dim ii As Integer
    Dim jj As Integer
    Dim newPolyline As New GPolyline
    newPolyline.Add(startPoint.Point)
    ii = startPoint.SegmentIndex + 1
    ' Is compares references. The vertex is skipped only when startPoint.Point is that same point
    ' object, not merely equal in coordinates.
    If startPoint.Point Is Points(ii) Then
      ii += 1
    End If
    jj = endPoint.SegmentIndex
    ' Likewise, the end segment's start vertex is dropped only when it is the same object as
    ' endPoint.Point.
    If endPoint.Point Is Points(jj) Then
      jj -= 1
    End If
    For ii = ii To jj
      newPolyline.Add(Points(ii))
    Next
    newPolyline.Add(endPoint.Point)
    Return newPolyline
  End Function

  '''<summary>Get the set of points from the start of a polyline through a segment point [, point.]</summary>
  '''<param name="segmentPoint">A structure containing the segment specifier and point.</param>
  '''<returns>A collection of points including the points on the end segments from the points of segmentPointCollection.</returns>
  '''<remarks><para>This method is useful for creating a section of a polyline for offset. The offset may extend past the end of the polyline 
  ''' and the offset perpendicular distance would be different at both ends.
  ''' It could be used to trim to a segment point.</para>
  '''<para>Not verified to work</para></remarks>
  Function GetPointsBefore(segmentPoint As GSegmentPoint) As GPolyline
    Dim newPolyline As New GPolyline
    Dim ii As Integer
    ii = segmentPoint.SegmentIndex
    ' Same reference test; the segment's start vertex is not repeated when it is the segment point
    ' itself.
    If segmentPoint.Point Is Points(ii) Then
      ii -= 1
    End If
    For index = 0 To ii
      newPolyline.Add(Points(index))
    Next
    newPolyline.Add(segmentPoint.Point)
    Return newPolyline
  End Function

  '''<summary>Get the set of points within the bounds two points [, segmentPoint.Point and point.]</summary>
  '''<param name="segmentPoint">A point.</param>
  '''<returns>A collection of points including the points on the end segments from the points of segmentPointCollection.</returns>
  '''<remarks><para>This method is useful for creating a section of a polyline for offset.</para>
  '''<para>The offset may extend past the end of the polyline.</para>
  '''<para>Not verified to work</para></remarks>
  Function GetPointsAfter(segmentPoint As GSegmentPoint) As GPolyline
    Dim newPolyline As New GPolyline
    Dim ii As Integer
    ii = segmentPoint.SegmentIndex + 1
    ' The bound check keeps the last segment from indexing past the end of Points.
    If ii < Points.Count AndAlso segmentPoint.Point Is Points(ii) Then
      ii += 1
    End If
    newPolyline.Add(segmentPoint.Point)
    For index = ii To Points.Count - 1
      newPolyline.Add(Points(index))
    Next
    Return newPolyline
  End Function

  ''' <summary>Offset keeping only end points.</summary>
  ''' <param name="StartingOffsetPoint">Offset point at beginning of line.</param>
  ''' <param name="endingOffsetPoint">Offset point at end of line.</param>
  ''' <returns>Offset polyline</returns>
  ''' <remarks>Offset keeping only end points. This feature offsets a polyline a distance. Then it extends one polyline
  ''' to where it intersects the other polyline. Likewise, it trims one or both polylines so that they intersect
  ''' at each offset end. It is the most orthogonal intersection of polylines possible with a given 
  ''' perpendicular offset.</remarks>
  Function OffsetSimple(ByVal StartingOffsetPoint As IGPoint, ByVal endingOffsetPoint As IGPoint) As GPolyline
    Dim ii As Integer
    Dim newPolyline As New GPolyline
    Dim plineSegment As New GSegment(StartPoint, EndPoint)
    Dim offsetSegment As New GSegment(StartingOffsetPoint, endingOffsetPoint)
    Dim angle As Double
    Dim sinTheta As Double
    Dim cosTheta As Double
    Dim scaleFactor As Double
    ' Rotation and scale map the start-to-end chord onto the chord between the offset points, and
    ' every vertex gets the same transform about StartPoint. Example: chord 100 long, offset chord
    ' 50 long at the same bearing gives scaleFactor 0.5 and angle 0. A zero-length chord, as on a
    ' closed polyline, yields just the two offset points.
    If plineSegment.Length > 0 And offsetSegment.Length > 0 Then
      angle = offsetSegment.Bearing - plineSegment.Bearing
      sinTheta = Math.Sin(angle)
      cosTheta = Math.Cos(angle)
      scaleFactor = offsetSegment.Length / plineSegment.Length
      For ii = 0 To Me.Points.Count - 1
        newPolyline.Add(Me.Points(ii).AffineTransform(StartPoint, StartingOffsetPoint, sinTheta, cosTheta, scaleFactor))
      Next
    Else
      newPolyline.Add(StartingOffsetPoint)
      newPolyline.Add(endingOffsetPoint)
    End If
    Return newPolyline
  End Function

  ''' <summary>Offset a polyline based on start and end offset distances and offset points.</summary>
  ''' <param name="StartingOffsetPoint">Offset point at beginning of line in direction of positive offset. Must be an octant (eight compass directions).</param>
  ''' <param name="startingOffsetDistance">Distance from beginning point to beginning offset polyline.</param>
  ''' <param name="endingOffsetPoint">Offset point at end of line in direction of positive offset.</param>
  ''' <param name="endingOffsetDistance">Distance from end point to end offset polyline.</param>
  ''' <returns>Offset polyline</returns>
  ''' <remarks><para>Parallel line connects both offset points. If the line is offset left, it is moved to the left. If it
  ''' is offset to the right, the right side of the original line is the offset side.</para>
  ''' <para>This procedure starts by rotating every polyline segment into the line connecting the offset points.
  ''' Then if the angle between segments increases, an arc is used to connect segments. If the angle decreases,
  ''' the segment corners are connected, trimmed and extended. If the offset is to the right, the angle
  ''' should get larger. If the offset is to the left, the angle should get smaller.</para>
  ''' <para>An arc is used when the end of a segment is to the interior of the offset polyline. Then the arc
  ''' is ended when it intersects the next segment.</para>
  ''' <para>When the end of a segment is to the exterior of the offset polyline, the segments are trimmed and
  ''' extended to their intersection point.</para>
  ''' <para>The returned polyline has a highly irregular number of intersections with the original polyline
  ''' and the segments are joined at corners much more randomly than in other offset routines.</para>
  ''' <para>When looping, A 0.5 degree angle results in a 71.6 meter radius arc with a 1 meter end point spacing and
  ''' a 1790 meter radius arc with a 1 meter end point spacing. The first is 2.5 meters from the endpoints, 
  ''' and the second is 447.5 meters from the end points.</para></remarks>
  Function Offset(ByVal StartingOffsetPoint As IGPoint, ByVal startingOffsetDistance As Double,
                  ByVal endingOffsetPoint As IGPoint, ByVal endingOffsetDistance As Double) As GPolyline
    Dim result As New GPolyline
    Dim offsetLine As GPolyline
    ' Arcs at corners get one vertex every 5 degrees.
    Dim theta As Double = 5 * Math.PI / 180 'Arc delta angle.
    Dim dTheta As Double
    Dim dOffset As Double
    Dim distance As Double
    Dim dDistance As Double
    Dim offsetSegment As GSegment = Nothing
    Dim previousTheta As Double = Double.NaN
    Dim previousOffsetSegment As GSegment = Nothing
    Dim ii As Integer
    Dim isegOffset As Integer
    Dim jsegOffset As Integer
    Dim segmentIntersection As GSegmentIntersection
    Dim oldSegment As GSegment
    Dim segmentLength As Double
    Dim segmentStartOffset As Double
    Dim segmentEndOffset As Double
    Dim arcTheta As Double
    Dim startingSegment As GSegment
    Dim startingIndex As Integer
    Dim endingSegment As GSegment
    Dim endingIndex As Integer

    ' The offset varies linearly with distance along the line. Example: start 2, end 4, Length
    ' 100: a vertex 50 along is offset 3.
    dDistance = endingOffsetDistance - startingOffsetDistance
    distance = 0
    For ii = 0 To Segments.Count - 1
      oldSegment = Segments(ii)
      segmentLength = oldSegment.Length
      ' Zero-length segments are skipped and do not advance the distance.
      If segmentLength > 0 Then
        segmentStartOffset = startingOffsetDistance + dDistance * distance / Length
        distance += segmentLength
        segmentEndOffset = startingOffsetDistance + dDistance * distance / Length
        If segmentStartOffset > segmentEndOffset Then
          dOffset = segmentStartOffset - segmentEndOffset
          dTheta = Math.Acos(dOffset / segmentLength)
        ElseIf segmentStartOffset < segmentEndOffset Then
          dOffset = segmentEndOffset - segmentStartOffset
          dTheta = Math.PI - Math.Acos(dOffset / segmentLength)
        Else
          ' Equal offsets at both ends use a right angle to the segment's bearing.
          dTheta = Math.PI / 2
        End If
        ' NaN comes from Acos when the change in offset across a segment exceeds its length. That
        ' segment is left out of the offset line.
        If Not Double.IsNaN(dTheta) Then
          dTheta += oldSegment.Bearing
          offsetSegment = New GSegment(oldSegment.StartPoint.Translate(Math.Cos(dTheta) * segmentStartOffset,
                                                                 Math.Sin(dTheta) * segmentStartOffset),
                                         oldSegment.EndPoint.Translate(Math.Cos(dTheta) * segmentEndOffset,
                                                                 Math.Sin(dTheta) * segmentEndOffset))
          If previousOffsetSegment IsNot Nothing Then
            segmentIntersection = previousOffsetSegment.Intersection(offsetSegment)
            ' Consecutive offset segments that cross are joined at the crossing point.
            If segmentIntersection IsNot Nothing Then
              result.Add(previousOffsetSegment.PointAtFraction(segmentIntersection.FractionAlongSegmentA))
            Else
              result.Add(previousOffsetSegment.EndPoint)
              ' A gap, where the next offset segment starts beyond the end of the previous one, is
              ' filled with an arc around the original vertex. The last segment gets no arc.
              If ii < Segments.Count - 1 And previousOffsetSegment.FractionAlongSegment(offsetSegment.StartPoint) > 1 Then
                arcTheta = previousTheta
                If segmentStartOffset > 0 And segmentEndOffset > 0 Then  'Offset to the left of polyline.
                  ' Adding 2 pi keeps the start angle above dTheta, so the loop steps down by
                  ' theta until it passes dTheta.
                  If arcTheta < dTheta Then arcTheta += Math.PI * 2
                  While arcTheta >= dTheta
                    result.Add(oldSegment.StartPoint.Translate(Math.Cos(arcTheta) * segmentStartOffset,
                                                                 Math.Sin(arcTheta) * segmentStartOffset))
                    arcTheta -= theta
                  End While
                ElseIf segmentStartOffset < 0 And segmentEndOffset < 0 Then
                  ' Mirror case for negative offsets: the angle steps upward to dTheta.
                  If arcTheta > dTheta Then arcTheta -= Math.PI * 2
                  While arcTheta <= dTheta
                    result.Add(oldSegment.StartPoint.Translate(Math.Cos(arcTheta) * segmentStartOffset,
                                                                 Math.Sin(arcTheta) * segmentStartOffset))
                    arcTheta += theta
                  End While
                End If
                ' The arc ends on the start of the current offset segment.
                result.Add(oldSegment.StartPoint.Translate(Math.Cos(dTheta) * segmentStartOffset,
                                                                 Math.Sin(dTheta) * segmentStartOffset))

              End If
            End If
          End If
          ' Kept so the next corner's arc starts from this direction.
          previousTheta = dTheta
          previousOffsetSegment = offsetSegment
        End If
      End If
    Next

    ' The kept range starts at the first result point on the offset side of the line from
    ' StartPoint to StartingOffsetPoint. Which side counts flips with the sign of the starting
    ' offset.
    startingSegment = New GSegment(StartPoint, StartingOffsetPoint) : startingIndex = -1
    For isegOffset = 0 To result.Points.Count - 1
      If startingOffsetDistance > 0.0 Then
        If startingSegment.PointIsToTheRight(result.Points(isegOffset)) Then
          startingIndex = isegOffset
          Exit For
        End If
      Else
        If Not startingSegment.PointIsToTheRight(result.Points(isegOffset)) Then
          startingIndex = isegOffset
          Exit For
        End If
      End If
    Next
    endingSegment = New GSegment(EndPoint, endingOffsetPoint) : endingIndex = -1
    ' Searching backward, the last point on the inner side of the line from EndPoint to
    ' endingOffsetPoint ends the kept range.
    For jsegOffset = result.Points.Count - 1 To 0 Step -1
      If endingOffsetDistance > 0.0 Then
        If Not endingSegment.PointIsToTheRight(result.Points(jsegOffset)) Then
          endingIndex = jsegOffset
          Exit For
        End If
      Else
        If endingSegment.PointIsToTheRight(result.Points(jsegOffset)) Then
          endingIndex = jsegOffset
          Exit For
        End If
      End If
    Next

    offsetLine = New GPolyline
    offsetLine.Add(StartingOffsetPoint)
    ' If either bound is not found, the result is just the two offset points.
    If startingIndex <> -1 And endingIndex <> -1 Then  'Resulting polyline is trimmed
      For ii = startingIndex To endingIndex
        offsetLine.Add(result.Points(ii))
      Next
    End If
    offsetLine.Add(endingOffsetPoint)

    ' The joins and trims above can leave loops, so they are cut out last.
    result = offsetLine.TrimSelfIntersections
    Return result
  End Function

  '''<summary>Filter out points that plot in a straight line with the previous two points within a smart tolerance.</summary>
  '''<param name="Tolerance">Perpendicular distance from point to line.</param>
  Function FilterColinear(Tolerance As Double) As GPolyline
    Dim result As New GPolyline
    Dim ii As Integer
    Dim segment As GSegment

    ' The first two points and the last point are always kept.
    result.Add(StartPoint)
    If Points.Count > 1 Then
      result.Add(Points(1))
      segment = New GSegment(StartPoint, Points(1))
      For ii = 2 To Points.Count - 2
        ' Each middle point is tested against the line through the last two kept points. A kept
        ' point starts a new test line.
        If segment.LineDistanceToPoint(Points(ii)) > Tolerance Then
          segment = New GSegment(result.EndPoint, Points(ii))
          result.Add(Points(ii))
        End If
      Next
      If Points.Count > 2 Then result.Add(EndPoint)
    End If
    Return result
  End Function

  ''' <summary>Create an identical polyline with a constant Z value for all points.</summary>
  ''' <param name="value">Value of Z for all values.</param>
  '''<remarks><para>Use this routine to create Z levels to shift a 2D polyline or to clamp it to the water
  ''' surface.</para>
  ''' <para>No attempt is made to use Z values in polyline geometry. Therefore, a polyline
  ''' only using x and y values is not truly 3D.</para>
  ''' <para>Useful in Z clamping.</para></remarks>
  Function SetZ(value As Double) As GPolyline
    Dim newPolyline As New GPolyline
    Dim pnt As IGPoint
    For Each pnt In Points
      newPolyline.Add(pnt.SetZ(value))
    Next
    Return newPolyline
  End Function

  ''' <summary>Set Z values for all points on polyline.</summary>
  ''' <param name="startZ">Z value at start point, value used in estimation of intermediate points.</param>
  ''' <param name="endZ">Z value at end point, value used in estimation of intermediate points.</param>
  ''' <remarks>
  ''' Z values used in calculation and assigned to new string.
  ''' This function creates an identical polyline with Z values assigned to all points. Intermediate
  ''' values are linearly estimated along line from start point to end point.
  ''' </remarks>
  Function SetZ(startZ As Double, endZ As Double) As GPolyline
    Dim zz As GPolyline
    Dim slopeZ As Double
    Dim previousLength As Double
    ' This local hides the property; Me.Length reads the property.
    Dim Length As Double
    Dim fraction As Double
    Dim pnt As IGPoint

    zz = New GPolyline
    ' Z follows distance along the polyline, not point index. Example: vertices at distances 0, 30
    ' and 100 with startZ 10 and endZ 20 get Z 10, 13 and 20.
    slopeZ = endZ - startZ
    previousLength = 0                  'Length from start point.
    Length = Me.Length                 'Total length.
    ' A zero-length polyline would divide by zero, so every point gets startZ.
    If Length = 0 Then
      For Each pnt In Points
        zz.Add(pnt.SetZ(startZ))        'Set default value.
      Next
    Else
      For ii = 0 To Points.Count - 1
        pnt = Points(ii)    'Point.
        fraction = previousLength / Length  'Proportion of length polyline.
        zz.Add(pnt.SetZ(startZ + slopeZ * fraction))
        ' The last point has no outgoing segment.
        If ii <= Segments.Count - 1 Then
          previousLength += Segments(ii).Length     'Length from start point to end of this segment.
        End If
      Next
    End If
    Return zz
  End Function

End Class
