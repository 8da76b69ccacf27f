' Builds points and extents from coordinates, XML attributes, comma-separated text, and other
' points or extents. Every point-building path ends in the four-value CreatePoint, which chooses
' GPoint, GPointZ, GPointW or GPointZW by which of Z and W are NaN. Extent builders take a
' per-axis bounding box of their inputs through GTools.GetMaxValue and GetMinValue. Given null
' input, they return Nothing or the non-null input instead.
Imports System.Xml.XPath
''' <summary>
''' Factory for constructing Generalized Graphics Library shared objects.
''' </summary>
Public MustInherit Class GFactory

  Public Shared Function CreatePoint(ByVal x As Double, ByVal y As Double) As IGPoint
    Return New GPoint(x, y)
  End Function

  Public Shared Function CreatePoint(ByVal x As Double, ByVal y As Double, ByVal z As Double) As IGPoint
    Return CreatePoint(x, y, z, Double.NaN)
  End Function

  ''' <summary>
  ''' NaN marks an absent coordinate: z = NaN with w = 2 yields a GPointW, and both NaN yields a
  ''' plain GPoint.
  ''' </summary>
  Public Shared Function CreatePoint(ByVal x As Double, ByVal y As Double, ByVal z As Double, ByVal w As Double) As IGPoint
    If Not Double.IsNaN(w) Then
      If Not Double.IsNaN(z) Then
        Return New GPointZW(x, y, z, w)
      Else
        Return New GPointW(x, y, w)
      End If
    Else
      If Not Double.IsNaN(z) Then
        Return New GPointZ(x, y, z)
      Else
        Return New GPoint(x, y)
      End If
    End If
  End Function

  Public Shared Function CreatePoint(ByVal xmlPoint As System.Xml.XPath.IXPathNavigable) As IGPoint
    Dim X As Double = GTools.DoubleAttribute(xmlPoint, "X")
    Dim Y As Double = GTools.DoubleAttribute(xmlPoint, "Y")
    Dim Z As Double = GTools.DoubleAttribute(xmlPoint, "Z")
    Dim W As Double = GTools.DoubleAttribute(xmlPoint, "W")
    Return CreatePoint(X, Y, Z, W)
  End Function

  ''' <summary>
  ''' Values are split on commas and read in X, Y, Z, W order; any missing trailing value becomes
  ''' NaN, so "1,2,3" gives a GPointZ. Text that Double.Parse rejects makes this throw.
  ''' </summary>
  Public Shared Function CreatePoint(ByVal xyzw As String) As IGPoint
    Dim vals() As String = xyzw.Split(New Char() {","c})
    Dim X As Double, Y As Double
    Dim Z As Double, W As Double
    If vals.Length > 0 Then
      X = Double.Parse(vals(0))
    Else
      X = Double.NaN
    End If
    If vals.Length > 1 Then
      Y = Double.Parse(vals(1))
    Else
      Y = Double.NaN
    End If
    If vals.Length > 2 Then
      Z = Double.Parse(vals(2))
    Else
      Z = Double.NaN
    End If
    If vals.Length > 3 Then
      W = Double.Parse(vals(3))
    Else
      W = Double.NaN
    End If
    Return CreatePoint(X, Y, Z, W)
  End Function

  ''' <summary>
  ''' Gives a zero-size extent whose max and min are both the point's coordinate on each axis.
  ''' </summary>
  Public Shared Function CreateExtent(ByVal point As IGPoint) As GExtent
    If point Is Nothing Then Return Nothing
    Return New GExtent(point.X, point.X, point.Y, point.Y, point.Z, point.Z, point.W, point.W)
  End Function


  Public Shared Function CreateExtent(ByVal firstPoint As IGPoint, ByVal secondPoint As IGPoint) As GExtent
    ' When both points are null this chain ends in CreateExtent(Nothing), which returns Nothing.
    If firstPoint Is Nothing Then Return CreateExtent(secondPoint)
    If secondPoint Is Nothing Then Return CreateExtent(firstPoint)
    Dim MaxX As Double = GTools.GetMaxValue(firstPoint.X, secondPoint.X)
    Dim MinX As Double = GTools.GetMinValue(firstPoint.X, secondPoint.X)
    Dim MaxY As Double = GTools.GetMaxValue(firstPoint.Y, secondPoint.Y)
    Dim MinY As Double = GTools.GetMinValue(firstPoint.Y, secondPoint.Y)
    Dim MaxZ As Double = GTools.GetMaxValue(firstPoint.Z, secondPoint.Z)
    Dim MinZ As Double = GTools.GetMinValue(firstPoint.Z, secondPoint.Z)
    Dim MaxW As Double = GTools.GetMaxValue(firstPoint.W, secondPoint.W)
    Dim MinW As Double = GTools.GetMinValue(firstPoint.W, secondPoint.W)
    Return New GExtent(MaxX, MinX, MaxY, MinY, MaxZ, MinZ, MaxW, MinW)
  End Function

  Public Shared Function CreateExtent(ByVal firstExtent As GExtent, ByVal secondExtent As GExtent) As GExtent
    ' The non-null argument itself is returned, not a new extent.
    If firstExtent Is Nothing Then Return secondExtent
    If secondExtent Is Nothing Then Return firstExtent
    Dim MaxX As Double = GTools.GetMaxValue(firstExtent.MaxX, secondExtent.MaxX)
    Dim MinX As Double = GTools.GetMinValue(firstExtent.MinX, secondExtent.MinX)
    Dim MaxY As Double = GTools.GetMaxValue(firstExtent.MaxY, secondExtent.MaxY)
    Dim MinY As Double = GTools.GetMinValue(firstExtent.MinY, secondExtent.MinY)
    Dim MaxZ As Double = GTools.GetMaxValue(firstExtent.MaxZ, secondExtent.MaxZ)
    Dim MinZ As Double = GTools.GetMinValue(firstExtent.MinZ, secondExtent.MinZ)
    Dim MaxW As Double = GTools.GetMaxValue(firstExtent.MaxW, secondExtent.MaxW)
    Dim MinW As Double = GTools.GetMinValue(firstExtent.MinW, secondExtent.MinW)
    Return New GExtent(MaxX, MinX, MaxY, MinY, MaxZ, MinZ, MaxW, MinW)
  End Function

  ''' <summary>
  ''' Each bound starts at NaN and is updated once per point in the list.
  ''' </summary>
  Public Shared Function CreateExtent(ByVal Points As IList(Of IGPoint)) As GExtent
    Dim MaxX As Double = Double.NaN
    Dim MinX As Double = Double.NaN
    Dim MaxY As Double = Double.NaN
    Dim MinY As Double = Double.NaN
    Dim MaxZ As Double = Double.NaN
    Dim MinZ As Double = Double.NaN
    Dim MaxW As Double = Double.NaN
    Dim MinW As Double = Double.NaN
    If Points Is Nothing Then Return Nothing
    For Each pt As IGPoint In Points
      MaxX = GTools.GetMaxValue(MaxX, pt.X)
      MinX = GTools.GetMinValue(MinX, pt.X)
      MaxY = GTools.GetMaxValue(MaxY, pt.Y)
      MinY = GTools.GetMinValue(MinY, pt.Y)
      MaxZ = GTools.GetMaxValue(MaxZ, pt.Z)
      MinZ = GTools.GetMinValue(MinZ, pt.Z)
      MaxW = GTools.GetMaxValue(MaxW, pt.W)
      MinW = GTools.GetMinValue(MinW, pt.W)
    Next
    ' An empty list never enters the loop, so MaxX is still NaN and the result is Nothing.
    If Double.IsNaN(MaxX) Then Return Nothing
    Return New GExtent(MaxX, MinX, MaxY, MinY, MaxZ, MinZ, MaxW, MinW)
  End Function

End Class
