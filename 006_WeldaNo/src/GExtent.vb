''' <summary>
''' A rectangular extent defined by the coordinates of the upper left and lower right corners.
''' </summary>
Public Class GExtent
  ''' <summary>
  ''' Each axis is stored as a max/min pair; an axis whose bounds are NaN counts as absent, and the
  ''' operations below skip it and leave it NaN in their results.
  ''' </summary>
  Private _MaxX As Double
  Private _MinX As Double
  Private _MaxY As Double
  Private _MinY As Double
  Private _MaxZ As Double
  Private _MinZ As Double
  Private _MaxW As Double
  Private _MinW As Double

  ''' <summary>
  ''' Builds a two-dimensional extent; Z and W are set to NaN so later operations ignore them.
  ''' Arguments come max first, then min, for each axis.
  ''' </summary>
  Public Sub New(ByVal maxX As Double, ByVal minX As Double, ByVal maxY As Double, ByVal minY As Double)
    _MaxX = maxX
    _MinX = minX
    _MaxY = maxY
    _MinY = minY
    _MaxZ = Double.NaN
    _MinZ = Double.NaN
    _MaxW = Double.NaN
    _MinW = Double.NaN
  End Sub

  ''' <summary>
  ''' Takes every axis in max, min order; pass NaN for an axis that should be absent.
  ''' </summary>
  Public Sub New(ByVal maxX As Double, ByVal minX As Double, ByVal maxY As Double, ByVal minY As Double, _
    ByVal maxZ As Double, ByVal minZ As Double, ByVal maxW As Double, ByVal minW As Double)
    _MaxX = maxX
    _MinX = minX
    _MaxY = maxY
    _MinY = minY
    _MaxZ = maxZ
    _MinZ = minZ
    _MaxW = maxW
    _MinW = minW
  End Sub

  ''' <summary>
  ''' Since NextDouble lies in [0, 1), X falls in [MinX, MaxX) when DeltaX is positive, and likewise
  ''' for Y. Only X and Y are carried into the returned point.
  ''' </summary>
  Public Function RandomPoint(ByVal rand As System.Random) As IGPoint
    Dim X As Double = _MinX + DeltaX() * rand.NextDouble
    Dim Y As Double = _MinY + DeltaY() * rand.NextDouble
    Return GFactory.CreatePoint(X, Y)
  End Function

  ''' <summary>
  ''' Keeps the size of each axis but moves its middle to the point: X 0..10 centred at X = 20
  ''' becomes 15..25. An axis stays NaN if either the extent or the point lacks it.
  ''' </summary>
  Public Function CenterAtPoint(ByVal point As IGPoint) As GExtent
    If (point Is Nothing) Then Throw New ArgumentNullException("point")
    Dim MaxX As Double = Double.NaN
    Dim MinX As Double = Double.NaN
    Dim MaxY As Double = Double.NaN
    Dim MinY As Double = Double.NaN
    Dim MaxZ As Double = Double.NaN
    Dim MinZ As Double = Double.NaN
    Dim MaxW As Double = Double.NaN
    Dim MinW As Double = Double.NaN
    If Not Double.IsNaN(_MaxX) And Not Double.IsNaN(point.X) Then
      MaxX = point.X + DeltaX() * 0.5
      MinX = point.X - DeltaX() * 0.5
    End If
    If Not Double.IsNaN(_MaxY) And Not Double.IsNaN(point.Y) Then
      MaxY = point.Y + DeltaY() * 0.5
      MinY = point.Y - DeltaY() * 0.5
    End If
    If Not Double.IsNaN(_MaxZ) And Not Double.IsNaN(point.Z) Then
      MaxZ = point.Z + DeltaZ() * 0.5
      MinZ = point.Z - DeltaZ() * 0.5
    End If
    If Not Double.IsNaN(_MaxW) And Not Double.IsNaN(point.W) Then
      MaxW = point.W + DeltaW() * 0.5
      MinW = point.W - DeltaW() * 0.5
    End If
    Return New GExtent(MaxX, MinX, MaxY, MinY, MaxZ, MinZ, MaxW, MinW)
  End Function

  ''' <summary>
  ''' Averages each axis's max and min, so X 2..8 gives 5; GFactory.CreatePoint then picks the point
  ''' type by which of Z and W are NaN.
  ''' </summary>
  Public Function CenterPoint() As IGPoint
    Dim X As Double = Double.NaN
    Dim Y As Double = Double.NaN
    Dim Z As Double = Double.NaN
    Dim W As Double = Double.NaN
    If Not Double.IsNaN(_MaxX) Then X = (_MaxX + _MinX) * 0.5
    If Not Double.IsNaN(_MaxY) Then Y = (_MaxY + _MinY) * 0.5
    If Not Double.IsNaN(_MaxZ) Then Z = (_MaxZ + _MinZ) * 0.5
    If Not Double.IsNaN(_MaxW) Then W = (_MaxW + _MinW) * 0.5
    Return GFactory.CreatePoint(X, Y, Z, W)
  End Function

  Public Function Offset(ByVal offsetX As Double, ByVal offsetY As Double) As GExtent
    Return Offset(offsetX, offsetY, 0.0, 0.0)
  End Function

  Public Function Offset(ByVal offsetX As Double, ByVal offsetY As Double, ByVal offsetZ As Double) As GExtent
    Return Offset(offsetX, offsetY, offsetZ, 0.0)
  End Function

  ''' <summary>
  ''' Grows each present axis by the offset on both sides rather than shifting it: X 0..10 with
  ''' offsetX 2 becomes -2..12, and a negative offset shrinks it. The shorter overloads pass 0 for
  ''' the axes they omit, leaving those unchanged.
  ''' </summary>
  Public Function Offset(ByVal offsetX As Double, ByVal offsetY As Double, ByVal offsetZ As Double, ByVal offsetM As Double) As GExtent
    Dim MaxX As Double = Double.NaN
    Dim MinX As Double = Double.NaN
    Dim MaxY As Double = Double.NaN
    Dim MinY As Double = Double.NaN
    Dim MaxZ As Double = Double.NaN
    Dim MinZ As Double = Double.NaN
    Dim MaxW As Double = Double.NaN
    Dim MinW As Double = Double.NaN
    If Not Double.IsNaN(_MaxX) Then
      MaxX = _MaxX + offsetX
      MinX = _MinX - offsetX
    End If
    If Not Double.IsNaN(_MaxY) Then
      MaxY = _MaxY + offsetY
      MinY = _MinY - offsetY
    End If
    If Not Double.IsNaN(_MaxZ) Then
      MaxZ = _MaxZ + offsetZ
      MinZ = _MinZ - offsetZ
    End If
    If Not Double.IsNaN(_MaxW) Then
      MaxW = _MaxW + offsetM
      MinW = _MinW - offsetM
    End If
    Return New GExtent(MaxX, MinX, MaxY, MinY, MaxZ, MinZ, MaxW, MinW)
  End Function

  ''' <summary>
  ''' Scales each axis about the extent's centre: X 0..10 with a fraction of 0.5 has centre 5 and
  ''' width 5, giving 2.5..7.5. A fraction above 1 enlarges the extent.
  ''' </summary>
  Public Function Ratio(ByVal fractionOfOriginal As Double) As GExtent
    Dim centPoint As IGPoint = Me.CenterPoint()
    Dim MaxX As Double = Double.NaN
    Dim MinX As Double = Double.NaN
    Dim MaxY As Double = Double.NaN
    Dim MinY As Double = Double.NaN
    Dim MaxZ As Double = Double.NaN
    Dim MinZ As Double = Double.NaN
    Dim MaxW As Double = Double.NaN
    Dim MinW As Double = Double.NaN
    Dim DX As Double
    Dim DY As Double
    Dim DZ As Double
    Dim DW As Double
    If Not Double.IsNaN(_MaxX) Then
      DX = DeltaX() * fractionOfOriginal
      MaxX = centPoint.X + DX * 0.5
      MinX = centPoint.X - DX * 0.5
    End If
    If Not Double.IsNaN(_MaxY) Then
      DY = DeltaY() * fractionOfOriginal
      MaxY = centPoint.Y + DY * 0.5
      MinY = centPoint.Y - DY * 0.5
    End If
    If Not Double.IsNaN(_MaxZ) Then
      DZ = DeltaZ() * fractionOfOriginal
      MaxZ = centPoint.Z + DZ * 0.5
      MinZ = centPoint.Z - DZ * 0.5
    End If
    If Not Double.IsNaN(_MaxW) Then
      DW = DeltaW() * fractionOfOriginal
      MaxW = centPoint.W + DW * 0.5
      MinW = centPoint.W - DW * 0.5
    End If
    Return New GExtent(MaxX, MinX, MaxY, MinY, MaxZ, MinZ, MaxW, MinW)
  End Function

  ''' <summary>
  ''' Unlike CenterAtPoint, a null point makes this return Nothing instead of throwing.
  ''' </summary>
  Public Function RatioAboutPoint(ByVal fractionOfOriginal As Double, ByVal point As IGPoint) As GExtent
    If (point Is Nothing) Then Return Nothing
    Dim MaxX As Double = Double.NaN
    Dim MinX As Double = Double.NaN
    Dim MaxY As Double = Double.NaN
    Dim MinY As Double = Double.NaN
    Dim MaxZ As Double = Double.NaN
    Dim MinZ As Double = Double.NaN
    Dim MaxW As Double = Double.NaN
    Dim MinW As Double = Double.NaN
    Dim DX As Double
    Dim DY As Double
    Dim DZ As Double
    Dim DW As Double
    ' Scales the distance from the point to each bound, so the point keeps its relative place: X
    ' 0..10 about X = 2 with 0.5 gives 2 + 8 × 0.5 = 6 and 2 − 2 × 0.5 = 1, so 1..6.
    If Not Double.IsNaN(_MaxX) And Not Double.IsNaN(point.X) Then
      MaxX = point.X + (_MaxX - point.X()) * fractionOfOriginal
      MinX = point.X - (point.X() - _MinX) * fractionOfOriginal
    End If
    If Not Double.IsNaN(_MaxY) And Not Double.IsNaN(point.Y) Then
      MaxY = point.Y + (_MaxY - point.Y()) * fractionOfOriginal
      MinY = point.Y - (point.Y() - _MinY) * fractionOfOriginal
    End If
    If Not Double.IsNaN(_MaxZ) And Not Double.IsNaN(point.Z) Then
      MaxZ = point.Z + (_MaxZ - point.Z()) * fractionOfOriginal
      MinZ = point.Z - (point.Z() - _MinZ) * fractionOfOriginal
    End If
    If Not Double.IsNaN(_MaxW) And Not Double.IsNaN(point.W) Then
      MaxW = point.W + (_MaxW - point.W()) * fractionOfOriginal
      MinW = point.W - (point.W() - _MinW) * fractionOfOriginal
    End If
    Return New GExtent(MaxX, MinX, MaxY, MinY, MaxZ, MinZ, MaxW, MinW)
  End Function

  ''' <summary>
  ''' Shifts X and Y by the offsets while keeping their widths: X 0..10 with offsetX 3 becomes
  ''' 3..13. Z and W are copied unchanged.
  ''' </summary>
  Public Function Translate(ByVal offsetX As Double, ByVal offsetY As Double) As GExtent
    Dim MaxX As Double = Double.NaN
    Dim MinX As Double = Double.NaN
    Dim MaxY As Double = Double.NaN
    Dim MinY As Double = Double.NaN
    If Not Double.IsNaN(_MaxX) Then
      MaxX = _MaxX + offsetX
      MinX = _MinX + offsetX
    End If
    If Not Double.IsNaN(_MaxY) Then
      MaxY = _MaxY + offsetY
      MinY = _MinY + offsetY
    End If
    Return New GExtent(MaxX, MinX, MaxY, MinY, _MaxZ, _MinZ, _MaxW, _MinW)
  End Function

  ''' <summary>
  ''' Widens one axis about the centre so that the extent's height-to-width ratio matches the plot
  ''' rectangle's, keeping the other axis as it is. The result has only X and Y; Z and W are
  ''' dropped.
  ''' </summary>
  Public Function IsotropicExtent(ByVal plotRectangle As System.Drawing.Rectangle) As GExtent
    ' VB's / operator on two Integers yields a Double, so the ratio is not truncated.
    Dim screenRatio As Double = plotRectangle.Height / plotRectangle.Width ' Screen ratio
    Dim adjustedDeltaX As Double
    Dim adjustedDeltaY As Double
    Dim MaxX As Double = Me._MaxX
    Dim MinX As Double = Me._MinX
    Dim MaxY As Double = Me._MaxY
    Dim MinY As Double = Me._MinY
    ' With a zero width the extent ratio cannot be formed, and X and Y are returned as they are.
    If Me.DeltaX <> 0.0 Then
      Dim extentRatio As Double = Me.DeltaY / Me.DeltaX ' Extent ratio
      Dim centPoint As IGPoint = Me.CenterPoint
      ' Example: a 200 × 100 rectangle gives screenRatio 0.5; for X 0..10, Y 0..10 the extent
      ' ratio is 1, so X is widened to 10 / 0.5 = 20, giving −5..15.
      If screenRatio < extentRatio Then ' expand delta x
        adjustedDeltaX = Me.DeltaY / screenRatio
        MaxX = centPoint.X + adjustedDeltaX * 0.5
        MinX = centPoint.X - adjustedDeltaX * 0.5
        MaxY = Me._MaxY
        MinY = Me._MinY
      Else ' expand delta y
        MaxX = Me._MaxX
        MinX = Me._MinX
        ' Example: with the same rectangle, X 0..10, Y 0..2 has ratio 0.2, so Y becomes 10 × 0.5 =
        ' 5 tall about its centre 1, giving −1.5..3.5.
        adjustedDeltaY = Me.DeltaX * screenRatio
        MaxY = centPoint.Y + adjustedDeltaY * 0.5
        MinY = centPoint.Y - adjustedDeltaY * 0.5
      End If
    End If
    Return New GExtent(MaxX, MinX, MaxY, MinY)
  End Function

  ''' <summary>
  ''' Y grows upward here: both upper corners use MaxY and both lower corners use MinY.
  ''' </summary>
  Public Function UpperLeftPoint() As IGPoint
    Return GFactory.CreatePoint(_MinX, _MaxY)
  End Function

  Public Function UpperRightPoint() As IGPoint
    Return GFactory.CreatePoint(_MaxX, _MaxY)
  End Function

  Public Function LowerLeftPoint() As IGPoint
    Return GFactory.CreatePoint(_MinX, _MinY)
  End Function

  Public Function LowerRightPoint() As IGPoint
    Return GFactory.CreatePoint(_MaxX, _MinY)
  End Function

  ''' <summary>
  ''' Comparisons are strict, so extents that only share an edge count as intersecting. Only X and Y
  ''' are tested.
  ''' </summary>
  Public Function Intersects(ByVal extent As GExtent) As Boolean
    If (extent Is Nothing) Then Return False
    If Double.IsNaN(extent.MinX) Then Return False
    If Double.IsNaN(extent.MinY) Then Return False
    If _MaxX < extent.MinX Then Return False
    If _MinX > extent.MaxX Then Return False
    If _MinY > extent.MaxY Then Return False
    If _MaxY < extent.MinY Then Return False
    Return True
  End Function

  ''' <summary>
  ''' Bounds are inclusive, so a point lying on an edge is contained. Only X and Y are tested.
  ''' </summary>
  Public Function Contains(ByVal x As Double, ByVal y As Double) As Boolean
    If (x < _MinX) Then Return False
    If (x > _MaxX) Then Return False
    If (y < _MinY) Then Return False
    If (y > _MaxY) Then Return False
    Return True
  End Function

  Public Function Contains(ByVal point As IGPoint) As Boolean
    If (point Is Nothing) Then Return False
    If (point.X() < _MinX) Then Return False
    If (point.X() > _MaxX) Then Return False
    If (point.Y() < _MinY) Then Return False
    If (point.Y() > _MaxY) Then Return False
    Return True
  End Function

  ''' <summary>
  ''' True when the given extent lies wholly inside this one in X and Y, shared edges included.
  ''' </summary>
  Public Function Contains(ByVal extent As GExtent) As Boolean
    If (extent Is Nothing) Then Return False
    If (extent.MinX() < _MinX) Then Return False
    If (extent.MaxX() > _MaxX) Then Return False
    If (extent.MinY() < _MinY) Then Return False
    If (extent.MaxY() > _MaxY) Then Return False
    Return True
  End Function

  Public ReadOnly Property MaxX() As Double
    Get
      Return _MaxX
    End Get
  End Property
  Public ReadOnly Property MinX() As Double
    Get
      Return _MinX
    End Get
  End Property

  ''' <summary>
  ''' Returns 0 rather than NaN for an absent axis, which lets CenterAtPoint, Ratio and
  ''' IsotropicExtent use it in arithmetic; a min above the max gives a negative width.
  ''' </summary>
  Public Function DeltaX() As Double
    If Double.IsNaN(_MaxX) OrElse Double.IsNaN(_MinX) Then Return 0.0
    Return MaxX - MinX
  End Function
  Public ReadOnly Property MaxY() As Double
    Get
      Return _MaxY
    End Get
  End Property
  Public ReadOnly Property MinY() As Double
    Get
      Return _MinY
    End Get
  End Property
  Public Function DeltaY() As Double
    If Double.IsNaN(_MaxY) OrElse Double.IsNaN(_MinY) Then Return 0.0
    Return _MaxY - _MinY
  End Function
  Public ReadOnly Property MaxZ() As Double
    Get
      Return _MaxZ
    End Get
  End Property
  Public ReadOnly Property MinZ() As Double
    Get
      Return _MinZ
    End Get
  End Property
  Public Function DeltaZ() As Double
    If Double.IsNaN(_MaxZ) OrElse Double.IsNaN(_MinZ) Then Return 0.0
    Return _MaxZ - _MinZ
  End Function
  Public ReadOnly Property MaxW() As Double
    Get
      Return _MaxW
    End Get
  End Property
  Public ReadOnly Property MinW() As Double
    Get
      Return _MinW
    End Get
  End Property
  Public Function DeltaW() As Double
    If Double.IsNaN(_MaxW) OrElse Double.IsNaN(_MinW) Then Return 0.0
    Return _MaxW - _MinW
  End Function

End Class
