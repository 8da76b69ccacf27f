''' <summary>
''' <para>Represents a two-dimensional line segment in the coordinate system.</para>
''' </summary>
''' <remarks>GSegment is similar to a section of <see cref="GPolyline"></see> 
''' between two adjacent vertexes. Unlike GPolyline, a GSegment can have
''' an index. This is used to track the particular GPolylineSegment where a point is found.</remarks>
Public Class GSegment
    ''' <summary>
    ''' _Index is 0 unless set through the three-argument constructor. Reverse, Translate,
    ''' AffineTransform, Offset and SetZ all build their result with index 0.
    ''' </summary>
    Private _StartPoint As IGPoint
    Private _EndPoint As IGPoint
    Private _Index As Integer
    ''' <summary>
    ''' <para>Creates a GSegment, given the Start GPoint and End GPoint.</para>
    ''' </summary>
    ''' <param name="startPoint">The start GPoint of the GSegment.</param>
    ''' <param name="endPoint">The end GPoint of the GSegment.</param>
    Public Sub New(ByVal startPoint As IGPoint, ByVal endPoint As IGPoint)
        Me.New(startPoint, endPoint, 0)
    End Sub
    Public Sub New(ByVal startPoint As IGPoint, ByVal endPoint As IGPoint, ByVal index As Integer)
        _StartPoint = startPoint
        _EndPoint = endPoint
        _Index = index
    End Sub
    ''' <summary>
    ''' <para>Returns the length of this GSegment.</para>
    ''' </summary>
    ''' <returns>The length of this GSegment.</returns>
    ''' <remarks>The length is the same as the simple distance between the
    ''' Start GPoint and End GPoint of this GSegment.</remarks>
    Public Function Length() As Double
        Length = _StartPoint.DistanceTo(_EndPoint)
    End Function
    Public Function PointAtSpecifiedW(ByVal wValue As Double) As IGPoint
        Dim fraction As Double
        ' Inverse interpolation on W. Example: start W 100, end W 200 and wValue 150 give a
        ' fraction of 0.5. Equal end W values make DeltaW zero, so the fraction is an
        ' infinity, which PointAtFraction maps to an end point. If wValue also equals them,
        ' the fraction is NaN.
        fraction = (wValue - _StartPoint.W()) / DeltaW()
        Return PointAtFraction(fraction)
    End Function
    ''' <summary>
    ''' <para>Returns the Z-coordinate for a given point on this GSegment.</para>
    ''' </summary>
    ''' <param name="point">The source GPoint.</param>
    ''' <param name="constrainToStartEndValues">If True, the return value will be 
    ''' in the closed range [Start Z-value, End Z-value].</param>
    ''' <returns>The Z-coordinate for the given point on this GSegment.</returns>
    ''' <remarks>If the Z-coordinates at the Start and End GPoints of this GSegment differ, the
    ''' function linearly interpolates the Z-value for <paramref> point </paramref> by 
    ''' using the <see cref="FractionAlongSegment">FractionAlongSegment</see> 
    ''' function.</remarks>
    Public Function Z(ByVal point As IGPoint, ByVal constrainToStartEndValues As Boolean) As Double
        Dim fraction As Double
        ' Example: start Z 10, end Z 20 and a point a quarter of the way along give 12.5. With
        ' constrainToStartEndValues False, a point past the end extrapolates beyond 20.
        fraction = FractionAlongSegment(point)
        If constrainToStartEndValues Then fraction = GTools.GetInRange(fraction, 0.0, 1.0)
        Return StartPoint.Z * (1.0 - fraction) + EndPoint.Z * fraction
    End Function
    ''' <summary>
    ''' <para>Returns the GPoint found at a specified fraction along this GSegment.</para>
    ''' </summary>
    ''' <param name="fraction">The fraction along this GSegment.</param>
    ''' <returns>The GPoint found at the given fraction along this GSegment.</returns>
    Public Function PointAtFraction(ByVal fraction As Double) As IGPoint
        Return PointAtFraction(fraction, Double.NaN)
    End Function
    Public Function PointAtFraction(ByVal fraction As Double, ByVal aW As Double) As IGPoint
        ' A fraction at or beyond either end returns that end point object itself, not a newly
        ' created point.
        If fraction <= 0.0 Then Return _StartPoint
        If fraction >= 1.0 Then Return _EndPoint
        Dim x As Double
        Dim y As Double
        Dim z As Double
        Dim w As Double

        x = _StartPoint.X + Me.DeltaX * fraction
        y = _StartPoint.Y + Me.DeltaY * fraction
        z = System.Double.NaN
        ' Z is interpolated only when both ends have a Z; otherwise the new point's Z is NaN.
        If Double.IsNaN(_StartPoint.Z) = False AndAlso Double.IsNaN(_EndPoint.Z) = False Then
            z = _StartPoint.Z + Me.DeltaZ * fraction
        End If
        'Pass in a Double.NaN value to interpolate the measured value from the end points.
        w = Double.NaN
        If Double.IsNaN(aW) Then
            If Double.IsNaN(_StartPoint.W) = False AndAlso Double.IsNaN(_EndPoint.W) = False Then
                w = _StartPoint.W + Me.DeltaW * fraction
            End If
        Else
            w = aW
        End If
        Return GFactory.CreatePoint(x, y, z, w)
    End Function
    ''' <summary>
    ''' <para>Returns the fraction along this GSegment, given the location of an arbitrary GPoint.</para>
    ''' </summary>
    ''' <param name="point">The source GPoint.</param>
    ''' <returns>The fraction along this GSegment.</returns>
    ''' <remarks>The value is not constrained to the range [ 0.0, 1.0 ]
    ''' This function is equivalent to the DistanceAlongSegment() function 
    ''' divided by the Length of this GSegment.</remarks>
    Public Function FractionAlongSegment(ByVal point As IGPoint) As Double
        Dim x As Double
        Dim y As Double
        Dim Len As Double
        Dim u As Double
        ' Projects the point onto the segment's direction and divides by the squared length.
        ' Example: segment (0,0)-(4,0) and point (1,3) give 4 / 16 = 0.25. A zero-length
        ' segment divides 0 by 0 and returns NaN.
        x = point.X - _StartPoint.X
        y = point.Y - _StartPoint.Y
        Len = Length()
        u = (DeltaX * x + DeltaY * y) / (Len ^ 2)
        Return u
    End Function
    ''' <summary>
    ''' <para>Returns the distance of the closest perpendicular line from the start GPoint to the source GPoint.</para>
    ''' </summary>
    ''' <param name="point">The source GPoint.</param>
    ''' <returns>The distance of the closest perpendicular line from the start GPoint 
    ''' to the source GPoint.</returns>
    ''' <remarks>This function simply moves along the GSegment and doesn't check
    ''' whether the source GPoint is off the end of the GSegment.</remarks>
    Public Function DistanceAlongSegment(ByVal point As IGPoint) As Double
        Dim dist As Double
        Dim x As Double
        Dim y As Double
        Dim Len As Double
        Len = Length()
        ' The same projection divided once by the length gives a distance rather than a
        ' fraction; for the example above it is 1. A negative result means the point projects
        ' before the start.
        x = point.X - _StartPoint.X
        y = point.Y - _StartPoint.Y
        dist = (DeltaX * x + DeltaY * y) / Len
        Return dist
    End Function
    ''' <summary>
    ''' Deprecated; please use <see cref="DistanceToPoint">DistanceToPoint()</see>
    ''' </summary>
    ''' <param name="point">The source GPoint.</param>
    ''' <remarks>LineDistanceToPoint() was replaced by DistanceToPoint()
    ''' because the function name accurately describes what the function does.</remarks>
    Public Function LineDistanceToPoint(ByVal point As IGPoint) As Double
        Dim u As Double
        Dim x As Double
        Dim y As Double
        Dim Len As Double
        Len = Me.Length
        ' A zero-length segment falls back to the distance to its single point.
        If Len = 0 Then Return _StartPoint.DistanceTo(point)
        x = point.X - _StartPoint.X
        y = point.Y - _StartPoint.Y
        u = (DeltaX * x + DeltaY * y) / Len
        ' Uses Pythagoras on the infinite line: the squared distance to the start minus the
        ' squared projection leaves the squared perpendicular. Example: segment (0,0)-(4,0)
        ' and point (6,3) give sqrt(45 - 36) = 3, even though the point lies past the end.
        Return Math.Sqrt(Math.Pow(_StartPoint.DistanceTo(point), 2) - Math.Pow(u, 2))
    End Function
    ''' <summary>
    ''' Returns the distance from this GSegment to a specified point.
    ''' </summary>
    ''' <param name="point">The source point.</param>
    ''' <returns>The distance between the source point and the closest point on this GSegment.</returns>
    ''' <remarks>If the source point is beyond one of the GSegment's ends, the result is
    ''' the distance to the nearest end point.</remarks>
    Public Overloads Function DistanceToPoint(ByVal point As IGPoint) As Double
        Dim u As Double
        Dim x As Double
        Dim y As Double
        Dim Len As Double
        Len = Me.Length
        ' A zero-length segment falls back to the distance to its single point.
        If Len = 0 Then Return _StartPoint.DistanceTo(point)
        x = point.X - _StartPoint.X
        y = point.Y - _StartPoint.Y
        u = (DeltaX * x + DeltaY * y) / Len
        ' If u is < 0, vertex OP is perpendicular to GSegment PQ, 
        'anywhere from 90 degrees to 180 degrees off the starting end of the vector.
        If u < 0 Then Return _StartPoint.DistanceTo(point)
        ' If u is > length of PQ, vertex OP can be at most 
        'perpendicular to the other end of the vector.
        If u > Len Then Return _EndPoint.DistanceTo(point)
        ' Example: for segment (0,0)-(4,0), point (1,3) gives sqrt(10 - 1) = 3. Point (6,3)
        ' has u = 6, beyond the length 4, and returns the distance to (4,0), about 3.61.
        Return Math.Sqrt(Math.Pow(_StartPoint.DistanceTo(point), 2) - Math.Pow(u, 2))
    End Function
    ''' <summary>
    ''' Here u is a distance along the segment, clamped to [0, Length], and that distance, not a
    ''' fraction, is stored in the GSegmentPoint.
    ''' </summary>
    Public Function ClosestPoint(ByVal point As IGPoint, ByVal maxDistance As Double) As GSegmentPoint
        Dim u As Double
        Dim d As Double
        Dim pt As IGPoint
        Dim x As Double
        Dim y As Double
        Dim Len As Double
        Len = Me.Length
        If Len = 0 Then
            pt = _StartPoint
            u = 0
        Else
            x = point.X - _StartPoint.X
            y = point.Y - _StartPoint.Y
            u = (DeltaX * x + DeltaY * y) / Len
            If u < 0 Then
                pt = _StartPoint
                u = 0
            ElseIf u > Len Then
                pt = _EndPoint
                u = Len
            Else
                Dim fraction As Double = u / Len
                pt = PointAtFraction(fraction)
            End If
        End If
        d = pt.DistanceTo(point)
        ' The test is strict, so a point exactly maxDistance away gives Nothing. Example:
        ' segment (0,0)-(4,0) and point (1,3) give (1,0) at distance 3, which is returned for
        ' maxDistance 5 but not for 3.
        If d < maxDistance Then Return New GSegmentPoint(_Index, u, pt, d)
        Return Nothing
    End Function
    Public Function PointWithinExtents(ByVal point As IGPoint) As Boolean
        ' Tests against the bounding box of the two end points, and points on its edges count
        ' as within.
        If point Is Nothing Then Throw New ArgumentNullException("point")
        If point.X < MinX Then Return False
        If point.X > MaxX Then Return False
        If point.Y < MinY Then Return False
        If point.Y > MaxY Then Return False
        Return True
    End Function

    ''' <summary>
    ''' <para>Returns information about the intersection between this segment and another segment.</para>
    ''' </summary>
    ''' <param name="argSegment">The segment to evaluate for intersection with this segment.</param>
    ''' <returns>A <see cref="GSegmentIntersection">GSegmentIntersection</see> object in the case
    ''' of an intersection; otherwise, Nothing is returned.</returns>
    Public Function Intersection(ByVal argSegment As GSegment) As GSegmentIntersection

        Dim fractionAlongSegmentA As Double
        Dim fractionAlongSegmentB As Double

        Dim deltaAX As Double
        Dim deltaAY As Double
        Dim deltaBX As Double
        Dim deltaBY As Double

        Dim cX As Double
        Dim cY As Double
        Dim dX As Double
        Dim dY As Double
        Dim originalCrossProduct As Double
        Dim reverseCrossProduct As Double
        Dim relativeCrossProduct As Double


        ' Segments whose bounding boxes do not overlap cannot meet, so the cross-product tests
        ' are skipped.
        If Me.MaxX < argSegment.MinX Then Return Nothing
        If Me.MinX > argSegment.MaxX Then Return Nothing
        If Me.MaxY < argSegment.MinY Then Return Nothing
        If Me.MinY > argSegment.MaxY Then Return Nothing

        deltaAX = Me.DeltaX
        deltaAY = Me.DeltaY

        'Calculate cross product for the tested argSegment's start and end points against this GSegment.
        'a cross product of 0 means that a point is on the same line
        cX = argSegment.StartPoint.X - Me._StartPoint.X
        cY = argSegment.StartPoint.Y - Me._StartPoint.Y
        originalCrossProduct = cX * deltaAY - cY * deltaAX

        dX = argSegment.EndPoint.X - Me._StartPoint.X
        dY = argSegment.EndPoint.Y - Me._StartPoint.Y
        reverseCrossProduct = dX * deltaAY - dY * deltaAX

        ' If the signs of the cross products are different and the product of 
        ' the cross products is negative, then the tested argSegment crosses 
        ' over this GSegment.
        relativeCrossProduct = (Math.Sign(originalCrossProduct) * Math.Sign(reverseCrossProduct))
        ' A product of zero means one of argSegment's end points lies on this segment's line,
        ' so touching end points count as an intersection.
        If relativeCrossProduct <= 0 Then

            Dim aX As Double
            Dim aY As Double
            Dim bX As Double
            Dim bY As Double
            Dim startCrossProduct As Double
            Dim endCrossProduct As Double

            deltaBX = argSegment.DeltaX
            deltaBY = argSegment.DeltaY

            bX = Me.EndPoint.X - argSegment.StartPoint.X
            bY = Me.EndPoint.Y - argSegment.StartPoint.Y

            aX = -cX
            aY = -cY

            'Calculate cross product for this segments's start and end points against the tested segment
            endCrossProduct = bX * deltaBY - bY * deltaBX
            startCrossProduct = aX * deltaBY - aY * deltaBX

            'If the signs of the cross products are different and the product of 
            'the cross products is negative, then this GSegment crosses
            'the tested segment. This check should be evaluated after the 
            'first cross product test
            relativeCrossProduct = (Math.Sign(endCrossProduct) * Math.Sign(startCrossProduct))
            If relativeCrossProduct <= 0 Then
                Dim denominator As Double
                denominator = deltaBY * deltaAX - deltaBX * deltaAY
                ' Parallel and collinear segments give a zero denominator and return Nothing,
                ' including collinear segments that overlap.
                If denominator = 0 Then Return Nothing
                ' fractionAlongSegmentA is measured along this segment and
                ' fractionAlongSegmentB along argSegment, and both lie in [0, 1] up to
                ' rounding. Example: (0,0)-(4,0) against (1,-1)-(1,1) gives a denominator of
                ' 8, fraction A 0.25 and fraction B 0.5.
                fractionAlongSegmentA = (deltaBY * cX - deltaBX * cY) / denominator
                fractionAlongSegmentB = (deltaAY * cX - deltaAX * cY) / denominator

                Return New GSegmentIntersection(fractionAlongSegmentA, fractionAlongSegmentB)
            End If
        End If
        Return Nothing
    End Function
    Public Sub SetClipValues(ByVal segClip As GSegmentClip)
        Dim pt As IGPoint

        ' Copies the start and end coordinates into the clip record, leaving t0 and t1 as they
        ' are.
        pt = Me._StartPoint
        segClip.X1 = pt.X
        segClip.Y1 = pt.Y
        segClip.Z1 = pt.Z
        pt = Nothing

        pt = Me._EndPoint
        segClip.X2 = pt.X
        segClip.Y2 = pt.Y
        segClip.Z2 = pt.Z
        pt = Nothing
    End Sub
    Public Function Reverse() As GSegment
        Return New GSegment(_EndPoint, _StartPoint)
    End Function
    Public Function Translate(ByVal deltaX As Double, ByVal deltaY As Double) As GSegment
        Return New GSegment(_StartPoint.Translate(deltaX, deltaY), _
            _EndPoint.Translate(deltaX, deltaY))
    End Function
    Public Function Translate(ByVal deltaX As Double, ByVal deltaY As Double, _
                              ByVal deltaZ As Double, ByVal deltaM As Double) As GSegment
        Return New GSegment(_StartPoint.Translate(deltaX, deltaY, deltaZ, deltaM), _
            _EndPoint.Translate(deltaX, deltaY, deltaZ, deltaM))
    End Function

    Public Function AffineTransform(ByVal initialRotationPoint As IGPoint, ByVal translatedRotationPoint As IGPoint, ByVal sinRotationAngle As Double, ByVal cosRotationAngle As Double, ByVal scale As Double) As GSegment
        Return New GSegment(_StartPoint.AffineTransform(initialRotationPoint, translatedRotationPoint, sinRotationAngle, cosRotationAngle, scale), _
             _EndPoint.AffineTransform(initialRotationPoint, translatedRotationPoint, sinRotationAngle, cosRotationAngle, scale))
    End Function
    Public Function Offset(ByVal startOffset As Double, ByVal endOffset As Double) As GSegment
        Dim startFactor As Double
        Dim endFactor As Double
        ' Moves each end along the normal (DeltaY, -DeltaX), scaled to the given distance. A
        ' positive offset moves to the side that PointIsToTheRight reports as right. Example:
        ' segment (0,0)-(4,0) with both offsets 2 becomes (0,-2)-(4,-2). Unequal offsets give
        ' a segment that is not parallel to this one.
        startFactor = startOffset / Length()
        endFactor = endOffset / Length()
        Return New GSegment(_StartPoint.Translate(Me.DeltaY * startFactor, -Me.DeltaX * startFactor), _
           _EndPoint.Translate(Me.DeltaY * endFactor, -Me.DeltaX * endFactor))
    End Function
    ''' <summary>
    ''' Sets the Z-coordinate for this segment's start and end points 
    ''' to the two given Z-coordinates.
    ''' </summary>
    ''' <param name="startZ">The Z-coordinate for the start point.</param>
    ''' <param name="endZ">The Z-coordinate for the end point.</param>
    ''' <returns>a new GSegment with the new Z-coordinates.</returns>
    Public Function SetZ(ByVal startZ As Double, ByVal endZ As Double) As GSegment
        Return New GSegment(_StartPoint.SetZ(startZ), _EndPoint.SetZ(endZ))
    End Function
    Public Function AngleBetween(ByVal point As IGPoint) As Double
        Dim dp As Double
        Dim cp As Double
        ' Compares this segment's direction with the vector from its end point to the given
        ' point, giving radians in [0, pi]. Example: (0,0)-(1,0) with point (1,1) gives pi/2,
        ' and point (2,0) straight ahead gives 0. The turn direction is not reported.
        Dim tempSegment As New GSegment(_EndPoint, point)


        dp = Me.DeltaX * tempSegment.DeltaX + Me.DeltaY * tempSegment.DeltaY
        cp = Me.Length * tempSegment.Length
        ' If either vector has zero length, 0 is returned instead of dividing by zero.
        If cp = 0 Then Return 0
        Return Math.Acos(dp / cp)
    End Function

    ''' <summary>
    ''' Returns True if the given point is to the right of this GSegment
    ''' </summary>
    ''' <param name="point">The point to evaluate.</param>
    ''' <returns>True if the given point is to the right of this GSegment.</returns>
    Public Function PointIsToTheRight(ByVal point As IGPoint) As Boolean
        If point Is Nothing Then Throw New ArgumentNullException("point")

        Dim dist As Double
        ' This is the cross product of the segment direction with the vector to the point,
        ' positive on the right when Y increases upward. Example: (0,0)-(1,0) with point
        ' (0,-1) gives 1. A point on the line gives 0 and returns False.
        dist = (point.X - _StartPoint.X) * DeltaY - (point.Y - _StartPoint.Y) * DeltaX
        Return dist > 0
    End Function

    ''' <summary>
    ''' <para>Returns the bearing between this line segment and the positive X axis, in radians.</para>
    ''' </summary>
    ''' <returns>The bearing.</returns>
    ''' <remarks>The bearing is computed with horizontal to the right as
    ''' the positive X axis, looking down the positive Z axis. The world is assumed to be projected,
    ''' so the difference in the X and Y values does not need to be 
    ''' <see cref="SphericalDensification">Densified</see>.</remarks>
    Public Function Bearing() As Double
        Dim angle As Double
        ' Atan2 returns a value in (-pi, pi], and negative angles are shifted so the result
        ' lies in [0, 2*pi), counterclockwise from +X. Example: DeltaX 0 and DeltaY -1 give
        ' 3*pi/2.
        angle = Math.Atan2(DeltaY, DeltaX)
        If angle < 0.0 Then angle += 2 * System.Math.PI
        Return angle
    End Function

    ''' <summary>
    ''' Returns the start GPoint of this GSegment.
    ''' </summary>
    Public ReadOnly Property StartPoint() As IGPoint
        Get
            Return _StartPoint
        End Get
    End Property

    ''' <summary>
    ''' Returns the end GPoint of this GSegment.
    ''' </summary>
    Public ReadOnly Property EndPoint() As IGPoint
        Get
            Return _EndPoint
        End Get
    End Property
    Public ReadOnly Property Index() As Integer
        Get
            Return _Index
        End Get
    End Property
    ''' <summary>
    ''' Returns the maximum X-value found on this GSegment.
    ''' </summary>
    ''' <returns>The maximum X-value.</returns>
    Public Function MaxX() As Double
        If _StartPoint.X > _EndPoint.X Then Return _StartPoint.X
        Return _EndPoint.X
    End Function
    ''' <summary>
    ''' Returns the minimum X-value found on this GSegment.
    ''' </summary>
    ''' <returns>The minimum X-value.</returns>
    Public Function MinX() As Double
        If _StartPoint.X < _EndPoint.X Then Return _StartPoint.X
        Return _EndPoint.X
    End Function
    ''' <summary>
    ''' Returns the maximum Y-value found on this GSegment.
    ''' </summary>
    ''' <returns>The maximum Y-value.</returns>
    Public Function MaxY() As Double
        If _StartPoint.Y > _EndPoint.Y Then Return _StartPoint.Y
        Return _EndPoint.Y
    End Function
    ''' <summary>
    ''' Returns the minimum Y value found on this GSegment.
    ''' </summary>
    ''' <returns>The minimum Y value.</returns>
    Public Function MinY() As Double
        If _StartPoint.Y < _EndPoint.Y Then Return _StartPoint.Y
        Return _EndPoint.Y
    End Function
    ''' <summary>
    ''' Returns the X-component of the vector between the start and end points
    ''' of this GSegment.
    ''' </summary>
    ''' <returns>The X-component of the vector between the start and end points
    ''' of this GSegment.</returns>
    ''' <remarks>The X-component is the same as the simple difference between
    ''' the End GPoint's X-value and the Start GPoint's X-value.</remarks>
    Public Function DeltaX() As Double
        Return _EndPoint.X - _StartPoint.X
    End Function
    ''' <summary>
    ''' Returns the Y-component of the vector between the start and end points
    ''' of this GSegment.
    ''' </summary>
    ''' <returns>The Y-component of the vector between the start and end points
    ''' of this GSegment.</returns>
    ''' <remarks>The Y-component is the same as the simple difference between
    ''' the End GPoint's Y-value and the Start GPoint's Y-value.</remarks>
    Public Function DeltaY() As Double
        Return _EndPoint.Y - _StartPoint.Y
    End Function
    Public Function DeltaZ() As Double
        ' A NaN at either end makes the delta NaN.
        Return _EndPoint.Z - _StartPoint.Z
    End Function
    Public Function DeltaW() As Double
        Return _EndPoint.W - _StartPoint.W
    End Function
    ''' <summary>
    ''' The <see cref="GExtent">spatial extent</see> for this GSegment.
    ''' </summary>
    Public Function Extent() As GExtent
        ' Builds a new extent on each call, with no caching.
        Return GFactory.CreateExtent(Me.StartPoint, Me.EndPoint)
    End Function
End Class
