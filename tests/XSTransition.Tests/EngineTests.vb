Imports System.IO
Imports System.Xml
Imports Xunit

' The engine is a Form with a GPlot; one test at a time keeps the forms on one thread.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class EngineTests

    Private Const NoData As Single = -9999.0!

    ''' <summary>A fresh copy of the shipped example in a temporary folder.</summary>
    Friend Shared Function CopyExample() As String
        Dim dir As String = Path.Combine(Path.GetTempPath(), "xst-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Dim source As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "example")
        For Each f As String In Directory.GetFiles(source, "*.xml")
            File.Copy(f, Path.Combine(dir, Path.GetFileName(f)))
        Next
        Return dir
    End Function

    Friend Shared Sub Compute(ByVal dir As String)
        Using engine As New XSTransition.frmXSTransitions()
            engine.ComputeXSTransitions(Path.Combine(dir, "Parameters.xml"))
        End Using
    End Sub

    ''' <summary>Reads a GridFloat file as (column, row), row 0 at the top.</summary>
    Friend Shared Function ReadGrid(ByVal flt As String, ByVal ncols As Integer, ByVal nrows As Integer) As Single(,)
        Dim bytes() As Byte = File.ReadAllBytes(flt)
        Assert.Equal(ncols * nrows * 4, bytes.Length)
        Dim m(ncols - 1, nrows - 1) As Single
        For r As Integer = 0 To nrows - 1
            For c As Integer = 0 To ncols - 1
                m(c, r) = BitConverter.ToSingle(bytes, (r * ncols + c) * 4)
            Next
        Next
        Return m
    End Function

    ''' <summary>The profile's value points of one cross section of the example export.</summary>
    Private Shared Function Values(ByVal dir As String, ByVal station As String, ByVal profile As String) As XSTransition.FractionAlong
        Dim doc As New XmlDocument
        doc.Load(Path.Combine(dir, "Creek.RASexport.xml"))
        Return New XSTransition.FractionAlong(doc.SelectNodes("//CrossSection[@Station='" & station & "']/Velocities/VelocityValues[@ProfileID='" & profile & "']/Point"))
    End Function

    <Fact>
    Public Sub ExampleGridFollowsCrossSectionsAndStaysInFloodplain()
        Dim dir As String = CopyExample()
        Compute(dir)
        Dim p1 = ReadGrid(Path.Combine(dir, "velP1.flt"), 60, 40)
        Dim p2 = ReadGrid(Path.Combine(dir, "velP2.flt"), 60, 40)
        Assert.Contains("NODATA_value  -9999", File.ReadAllText(Path.Combine(dir, "velP1.hdr")))

        ' The straight cut lines (x = 1045, 1245, 1355, 1555) run from y 2345 down to 2065. Where a
        ' value point is a cell centre (AlongF 0.25 and 0.5) the cell holds the point's value; every
        ' other floodplain cell on the line holds a value the section takes within that cell.
        Dim straight As New Dictionary(Of String, Integer) From {{"900", 4}, {"700", 24}, {"600", 35}, {"400", 55}}
        For Each xs In straight
            Dim fa = Values(dir, xs.Key, "P2")
            Assert.Equal(fa.Values(1), p2(xs.Value, 12), 5)
            Assert.Equal(fa.Values(3), p2(xs.Value, 19), 5)
            Dim checkedCells As Integer = 0
            For r As Integer = 0 To 39
                If p2(xs.Value, r) = NoData Then Continue For
                Dim fTop As Double = (2345 - (2400 - 10 * r)) / 280
                Dim fBottom As Double = fTop + 10 / 280
                Dim inCell As New List(Of Double) From {fa.InterpolateValue(fTop), fa.InterpolateValue(fBottom)}
                For i As Integer = 0 To fa.Fraction.Count - 1
                    If fa.Fraction(i) > fTop AndAlso fa.Fraction(i) < fBottom Then inCell.Add(fa.Values(i))
                Next
                Assert.InRange(p2(xs.Value, r), inCell.Min - 0.00001, inCell.Max + 0.00001)
                checkedCells += 1
            Next
            Assert.True(checkedCells >= 14)
        Next

        ' Between stations 900 and 800 the values lie within those of the two sections.
        Dim lo As Double = Math.Min(Values(dir, "900", "P1").Values.Min, Values(dir, "800", "P1").Values.Min)
        Dim hi As Double = Math.Max(Values(dir, "900", "P1").Values.Max, Values(dir, "800", "P1").Values.Max)
        For c As Integer = 5 To 11
            For r As Integer = 0 To 39
                If p1(c, r) <> NoData Then Assert.InRange(p1(c, r), lo - 0.00001, hi + 0.00001)
            Next
        Next

        ' Outside the floodplain (above y 2290 for P1) and in the island of P2 the cells are NoData.
        For c As Integer = 0 To 59
            For r As Integer = 0 To 10
                Assert.Equal(NoData, p1(c, r))
            Next
        Next
        Assert.Equal(NoData, p2(20, 14))
        Assert.NotEqual(NoData, p2(20, 10))
    End Sub

    <Fact>
    Public Sub TilesAreWrittenUnderTheProfileAndAgreeWithTheWholeGrid()
        Dim whole As String = CopyExample()
        Compute(whole)
        Dim dir As String = CopyExample()
        Dim parameters As String = Path.Combine(dir, "Parameters.xml")
        Dim doc As New XmlDocument
        doc.Load(parameters)
        Dim rasters As XmlNode = doc.SelectSingleNode("/Parameters/Rasters")
        rasters.InnerXml = "<Raster Name=""7"" LowerLeftX=""1000"" LowerLeftY=""2000"" NumberRows=""40"" NumberColumns=""15"" CellSize=""10"" NoDataValue=""-9999"" />" &
                           "<Raster Name=""8"" LowerLeftX=""1150"" LowerLeftY=""2000"" NumberRows=""40"" NumberColumns=""45"" CellSize=""10"" NoDataValue=""-9999"" />"
        doc.Save(parameters)
        Compute(dir)

        Assert.False(File.Exists(Path.Combine(dir, "velP1.flt")))
        Assert.True(File.Exists(Path.Combine(dir, "P2", "velP2_8.hdr")))
        Dim tile7 = ReadGrid(Path.Combine(dir, "P1", "velP1_7.flt"), 15, 40)
        Dim tile8 = ReadGrid(Path.Combine(dir, "P1", "velP1_8.flt"), 45, 40)
        Dim p1 = ReadGrid(Path.Combine(whole, "velP1.flt"), 60, 40)
        ' The tile edge (x = 1150) cuts the transitions of the upper reach; within the transitions
        ' both tiles hold the same values as the whole grid.
        For r As Integer = 0 To 39
            For c As Integer = 4 To 14
                Assert.Equal(p1(c, r), tile7(c, r), 4)
            Next
            For c As Integer = 15 To 24
                Assert.Equal(p1(c, r), tile8(c - 15, r), 4)
            Next
        Next
    End Sub

    <Fact>
    Public Sub LoneCrossSectionStillGivesItsValues()
        Dim dir As String = CopyExample()
        Dim export As String = Path.Combine(dir, "Creek.RASexport.xml")
        Dim doc As New XmlDocument
        doc.Load(export)
        For Each station As String In New String() {"500", "400"}
            Dim xs As XmlNode = doc.SelectSingleNode("//CrossSection[@Station='" & station & "']")
            xs.ParentNode.RemoveChild(xs)
        Next
        doc.Save(export)

        Compute(dir)

        ' Station 600 (x = 1355, column 35) is the only section left in its reach.
        Dim p2 = ReadGrid(Path.Combine(dir, "velP2.flt"), 60, 40)
        Dim fa = Values(dir, "600", "P2")
        Assert.Equal(fa.Values(1), p2(35, 12), 5)
        Assert.Equal(fa.Values(3), p2(35, 19), 5)
    End Sub

    <Fact>
    Public Sub CutLineDrawnTheOtherWayGivesTheSameGrid()
        Dim whole As String = CopyExample()
        Compute(whole)
        Dim dir As String = CopyExample()
        Dim export As String = Path.Combine(dir, "Creek.RASexport.xml")
        Dim doc As New XmlDocument
        doc.Load(export)
        ' Station 800: vertices in reverse order, AlongF measured from the other end.
        Dim xs As XmlNode = doc.SelectSingleNode("//CrossSection[@Station='800']")
        Dim cutLine As XmlNode = xs.SelectSingleNode("CutLine")
        For Each pt As XmlNode In cutLine.SelectNodes("Point")
            cutLine.PrependChild(pt)
        Next
        For Each pt As XmlElement In xs.SelectNodes("Velocities/VelocityValues/Point")
            pt.SetAttribute("AlongF", (1 - Double.Parse(pt.GetAttribute("AlongF"), Globalization.CultureInfo.InvariantCulture)).ToString(Globalization.CultureInfo.InvariantCulture))
        Next
        doc.Save(export)

        Compute(dir)

        Dim expected = ReadGrid(Path.Combine(whole, "velP1.flt"), 60, 40)
        Dim actual = ReadGrid(Path.Combine(dir, "velP1.flt"), 60, 40)
        ' A cut line cell holding a value point takes the value of the segment drawn last, so drawn
        ' the other way it may differ by what the section changes within one cell, and the cells
        ' beside it follow (here under 0.1); a transition joined the wrong way round is off by ~1.
        For r As Integer = 0 To 39
            For c As Integer = 0 To 59
                Assert.InRange(actual(c, r), expected(c, r) - 0.1, expected(c, r) + 0.1)
            Next
        Next
    End Sub

    <Fact>
    Public Sub ProfileWithoutFloodplainGetsNoGridAndOldOneIsRemoved()
        Dim dir As String = CopyExample()
        Dim floodplains As String = Path.Combine(dir, "Floodplains.xml")
        Dim doc As New XmlDocument
        doc.Load(floodplains)
        Dim p2 As XmlNode = doc.SelectSingleNode("//FloodplainBoundary[@ProfileID='P2']")
        p2.ParentNode.RemoveChild(p2)
        doc.Save(floodplains)
        File.WriteAllText(Path.Combine(dir, "velP2.flt"), "stale")

        Compute(dir)

        Assert.True(File.Exists(Path.Combine(dir, "velP1.flt")))
        Assert.False(File.Exists(Path.Combine(dir, "velP2.flt")))
        Assert.Contains("no floodplain boundary for profile P2", File.ReadAllText(Path.Combine(dir, XSTransition.frmXSTransitions.LogFileName)))
    End Sub

    <Fact>
    Public Sub RasterWithoutFloodplainGetsAnAllNoDataGrid()
        Dim dir As String = CopyExample()
        Dim parameters As String = Path.Combine(dir, "Parameters.xml")
        Dim doc As New XmlDocument
        doc.Load(parameters)
        doc.SelectSingleNode("/Parameters/Rasters").InnerXml =
            "<Raster Name=""3"" LowerLeftX=""5000"" LowerLeftY=""5000"" NumberRows=""8"" NumberColumns=""10"" CellSize=""10"" NoDataValue=""-9999"" />"
        doc.Save(parameters)

        Compute(dir)

        Dim g = ReadGrid(Path.Combine(dir, "P1", "velP1_3.flt"), 10, 8)
        For Each v As Single In g
            Assert.Equal(NoData, v)
        Next
        Assert.Contains("ncols         10", File.ReadAllText(Path.Combine(dir, "P1", "velP1_3.hdr")))
    End Sub

End Class
