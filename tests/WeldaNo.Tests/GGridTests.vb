Imports System.IO
Imports WeldaNo
Imports Xunit

Public Class GGridTests

    Friend Shared Function Ring(ParamArray xyz() As Double) As GPolygonPart
        Dim part As New GPolygonPart
        For i As Integer = 0 To xyz.Length - 1 Step 3
            part.Add(GFactory.CreatePoint(xyz(i), xyz(i + 1), xyz(i + 2)))
        Next
        Return part
    End Function

    Friend Shared Function TempFlt() As String
        Return Path.Combine(Path.GetTempPath(), "welda_" & Guid.NewGuid().ToString("N") & ".flt")
    End Function

    ' A 3 x 2 GridFloat written by hand: header keys in another order, an extra byteorder line,
    ' no NODATA_value (so the default -9999 holds), cells top row first.
    Friend Shared Function WriteSmallFlt(ParamArray cells() As Single) As String
        Dim file As String = TempFlt()
        System.IO.File.WriteAllLines(Path.ChangeExtension(file, "hdr"), {
            "nrows         2", "ncols         3", "byteorder     LSBFIRST",
            "cellsize      10", "xllcorner     500", "yllcorner     100"})
        Using w As New BinaryWriter(System.IO.File.Create(file))
            For Each v As Single In cells
                w.Write(v)
            Next
        End Using
        Return file
    End Function

    <Fact>
    Public Sub OpensFltAndReadsCellsAndStatisticsSkippingNoData()
        Dim g As New GGrid(Nothing, "small", WriteSmallFlt(1, 2, -9999, 4, 5, 6))
        Assert.Equal(-9999.0F, g.NoDataValue)
        Assert.Equal(-9999.0F, g.Matrix(2, 0))
        Assert.Equal(4.0F, g.Matrix(0, 1))
        Assert.Equal(1.0, g.Minimum)
        Assert.Equal(6.0, g.Maximum)
        Assert.Equal(5.0, g.Range)
        Assert.Equal(530.0, g.Extent.MaxX)
        Assert.Equal(120.0, g.Extent.MaxY)
        ' Row 0 is the top row.
        Assert.Equal(115.0, g.CellCenter(0, 0).Y)
        ' Changes after the statistics were read show in them.
        g.SubtractGrid(WriteSmallFlt(0.5, 1, 1, 1, 1, 1))
        Assert.Equal(0.5, g.Minimum)
        Assert.Equal(5.0, g.Maximum)
        g.SetPerimeterCells(9)
        Assert.Equal(9.0, g.Maximum)
    End Sub

    <Fact>
    Public Sub FillPolygonLeavesHolesAndPreservesNoData()
        Dim g As New GGrid(Nothing, "fill", TempFlt(), 10, 10, 0, 0, 1, GGrid.DefaultNoDataValue)
        Dim p As New GPolygon
        p.Add(Ring(0, 0, 0, 10, 0, 0, 10, 10, 0, 0, 10, 0))
        p.Add(Ring(3, 3, 0, 7, 3, 0, 7, 7, 0, 3, 7, 0))
        ' PreserveNoData (the default) writes nothing into an all-NoData grid.
        Assert.Equal(0, g.FillPolygon(p, 1))
        g.DrawNoDataMode = GGrid.enumDrawNoDataMode.OverwriteNoData
        ' The hole's own perimeter cells are filled; its 3 x 3 interior stays NoData.
        Assert.Equal(100 - 9, g.FillPolygon(p, 1))
        Assert.Equal(g.NoDataValue, g.Matrix(5, 5))
        Assert.Equal(1.0F, g.Matrix(1, 1))
        ' The row data serves as a mask: a larger polygon fills only the cells of p.
        Dim big As New GPolygon
        big.Add(Ring(-5, -5, 0, 15, -5, 0, 15, 15, 0, -5, 15, 0))
        Assert.Equal(91, g.FillPolygon(big, 2, g.FillPolygon_RowData(p)))
        Assert.Equal(g.NoDataValue, g.Matrix(5, 5))
        Assert.Equal(9, g.ReplaceValues(g.NoDataValue, 0))
    End Sub

    <Fact>
    Public Sub SmoothFillInInterpolatesFromPerimeterZThroughSolver()
        Dim g As New GGrid(Nothing, "smooth", TempFlt(), 12, 12, 0, 0, 1, GGrid.DefaultNoDataValue)
        g.DrawNoDataMode = GGrid.enumDrawNoDataMode.OverwriteNoData
        Dim p As New GPolygon
        ' Z runs from 0 on the left side to 10 on the right side.
        p.Add(Ring(1, 1, 0, 11, 1, 10, 11, 11, 10, 1, 11, 0))
        Dim masked As GGrid = g.Copy("masked", TempFlt())
        masked.DrawNoDataMode = GGrid.enumDrawNoDataMode.OverwriteNoData
        Dim left As New GPolygon
        left.Add(Ring(0, 0, 0, 6, 0, 0, 6, 12, 0, 0, 12, 0))
        Using prog As New frmProgress
            Assert.True(g.SmoothFillIn(p, 0.000001, prog, False, False, Nothing) > 0)
            ' With a mask, cells outside it are neither fixed nor solved.
            Assert.True(masked.SmoothFillIn(p, 0.000001, prog, False, False, masked.FillPolygon_RowData(left)) > 0)
        End Using
        Assert.Equal(masked.NoDataValue, masked.Matrix(8, 6))
        Assert.Equal(masked.NoDataValue, masked.Matrix(11, 6))
        Assert.NotEqual(masked.NoDataValue, masked.Matrix(3, 6))
        ' Row 6, from the left side (Z 0) to the right side (Z 10): rising all the way.
        For c As Integer = 1 To 10
            Assert.True(g.Matrix(c + 1, 6) > g.Matrix(c, 6))
        Next
        Assert.Equal(0.0F, g.Matrix(1, 6))
        Assert.Equal(10.0F, g.Matrix(11, 6))
        Assert.InRange(g.Matrix(6, 6), 4.5F, 6.0F)
        Assert.Equal(g.NoDataValue, g.Matrix(0, 0))
    End Sub

    <Fact>
    Public Sub SmoothFillInFullSolvesUnknownsAndReportsMissingBoundary()
        Dim g As New GGrid(Nothing, "full", TempFlt(), 5, 1, 0, 0, 1, -1, New Single(,) {{2}, {-5}, {-5}, {-5}, {6}})
        Using prog As New frmProgress
            Assert.True(g.SmoothFillIn_Full(-5, False, 0.000001, prog))
            Assert.Equal(4.0F, g.Matrix(2, 0), 3)
            Assert.Equal(2.0, g.Minimum)
            ' No fixed cell: nothing to solve against.
            Dim all As New GGrid(Nothing, "none", TempFlt(), 2, 1, 0, 0, 1, -1, New Single(,) {{-5}, {-5}})
            Assert.False(all.SmoothFillIn_Full(-5, False, 0.000001, prog))
        End Using
    End Sub

    <Fact>
    Public Sub SavesFltHdrAndImageThatReopen()
        Dim src As New GGrid(Nothing, "small", WriteSmallFlt(1, 2, -9999, 4, 5, 6))
        Dim file As String = TempFlt()
        Dim copy As GGrid = src.Copy("copy", file)
        copy.SetCell(0, 0, 7)
        Assert.Equal(1.0F, src.Matrix(0, 0))
        copy.Save()
        Assert.Equal(24, New FileInfo(file).Length)
        Dim back As New GGrid(Nothing, "back", file)
        Assert.Equal(7.0F, back.Matrix(0, 0))
        Assert.Equal(-9999.0F, back.Matrix(2, 0))

        Dim png As String = Path.ChangeExtension(file, "png")
        back.SaveImage(png, System.Drawing.Imaging.ImageFormat.Png)
        Assert.Equal(copy.Extent.MinX, back.Extent.MinX)
        Using bm As New System.Drawing.Bitmap(png)
            Assert.Equal(3, bm.Width)
            Assert.Equal(2, bm.Height)
            ' Highest value draws at grey 200, NoData stays white.
            Assert.Equal(200, bm.GetPixel(0, 0).R)
            Assert.Equal(255, bm.GetPixel(2, 0).R)
        End Using
        Dim world() As String = System.IO.File.ReadAllLines(GTools.CreateWorldFilename(png))
        Assert.Equal(505.0, Double.Parse(world(4)))
        Assert.Equal(115.0, Double.Parse(world(5)))
    End Sub

    <Fact>
    Public Sub RenameFileKeepsTheExistingTargetWhenTheSourceIsMissing()
        Dim target As String = Path.GetTempFileName()
        System.IO.File.WriteAllText(target, "grid")
        Assert.NotEqual("", GTools.RenameFile(target & ".missing", target))
        Assert.Equal("grid", System.IO.File.ReadAllText(target))
    End Sub

End Class
