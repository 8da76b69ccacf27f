Imports WeldaNo
Imports Xunit

Public Class GeometryTests

    ''' <summary>
    ''' Reads the arguments as x, y pairs. An odd count would index past the end of the array.
    ''' </summary>
    Private Shared Function Line(ParamArray xy() As Double) As GPolyline
        Dim pl As New GPolyline
        For i As Integer = 0 To xy.Length - 1 Step 2
            pl.Add(GFactory.CreatePoint(xy(i), xy(i + 1)))
        Next
        Return pl
    End Function

    <Fact>
    Public Sub PolylineLengthPointAtFractionAndIntersections()
        ' Segments of 30 and 40.
        Dim pl As GPolyline = Line(0, 0, 30, 0, 30, 40)
        Assert.Equal(70.0, pl.Length)
        ' 50 of the 70 units is 30 along the first segment and then 20 up the second, giving (30,
        ' 20) on segment index 1.
        Dim p As GSegmentPoint = pl.PointAtFraction(50 / 70)
        Assert.Equal(1, p.SegmentIndex)
        Assert.Equal(30.0, p.Point.X, 9)
        Assert.Equal(20.0, p.Point.Y, 9)
        ' Fractions outside 0..1 hold the ends.
        Assert.Equal(40.0, pl.PointAtFraction(1.5).Point.Y)
        ' (35, 10) projects onto the second segment at (30, 10), which is 30 + 10 = 40 along the
        ' line, so the fraction is 40 / 70.
        Assert.Equal(40 / 70, pl.ClosestPointFractionAlong(GFactory.CreatePoint(35, 10)), 9)

        ' The first segment (x = 10, y from -5 to 5) crosses the polyline at (10, 0). The second
        ' crosses x = 30 at 20/30 of its run, so y = 5 + 20/30 * 5.
        Dim cut As GPolyline = Line(10, -5, 10, 5, 40, 10)
        Dim hits As List(Of GPolylineIntersection) = pl.Intersections(cut)
        Assert.Equal(2, hits.Count)
        Assert.Equal(10.0, hits(0).ASegment.Point.X, 9)
        Assert.Equal(0.0, hits(0).ASegment.Point.Y, 9)
        Assert.Equal(30.0, hits(1).ASegment.Point.X, 9)
        Assert.Equal(5 + 20 / 30 * 5, hits(1).ASegment.Point.Y, 9)
        Assert.Empty(pl.SelfIntersections())
        ' The first and third segments of this bow-tie cross at (5, 5), which gives exactly one
        ' self-intersection.
        Assert.Single(Line(0, 0, 10, 10, 10, 0, 0, 10).SelfIntersections())
    End Sub

    <Fact>
    Public Sub PointInPolygonIsEvenOddOverParts()
        Dim poly As New GPolygon
        poly.Add(Line(0, 0, 10, 0, 10, 10, 0, 10))
        ' Under even-odd counting, the inner square added as a second part is a hole: (5, 5) lies
        ' inside both parts, so it counts as outside.
        poly.Add(Line(3, 3, 7, 3, 7, 7, 3, 7))
        Assert.True(poly.PointInPolygon(GFactory.CreatePoint(1, 5)))
        Assert.False(poly.PointInPolygon(GFactory.CreatePoint(5, 5)))
        Assert.False(poly.PointInPolygon(GFactory.CreatePoint(11, 5)))
    End Sub

    <Fact>
    Public Sub PointXmlReadsBackWithOrWithoutAFormat()
        Dim doc As New System.Xml.XmlDocument
        ' The point has a NaN Z and a W of 7.25. The checks show W survives the export both with
        ' the default format and with an explicit "0.00" format.
        Dim pt As IGPoint = GFactory.CreatePoint(1, 2, Double.NaN, 7.25)
        Assert.Equal(7.25, GFactory.CreatePoint(pt.XMLExport(doc)).W)
        Assert.Equal(7.25, GFactory.CreatePoint(pt.XMLExport(doc, New GPointFormat("0", "0", "0", "0.00"))).W)
    End Sub

End Class
