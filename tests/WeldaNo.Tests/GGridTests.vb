Imports System.IO
Imports WeldaNo
Imports Xunit

Public Class GGridTests

    Private Shared Function Ring(ParamArray xyz() As Double) As GPolygonPart
        Dim part As New GPolygonPart
        For i As Integer = 0 To xyz.Length - 1 Step 3
            part.Add(GFactory.CreatePoint(xyz(i), xyz(i + 1), xyz(i + 2)))
        Next
        Return part
    End Function

    Private Shared Function TempFlt() As String
        Return Path.Combine(Path.GetTempPath(), "welda_" & Guid.NewGuid().ToString("N") & ".flt")
    End Function

    <Fact>
    Public Sub NewNoDataGridFillsSmoothsAndSavesWithoutPlot()
        ' The engine's sequence: an empty grid, the floodplain marked unknown, a per-part fill from
        ' the part's perimeter Z, the rest filled over the whole grid, then saved.
        Dim file As String = TempFlt()
        Dim g As New GGrid(Nothing, "velP1", file, 20, 10, 0, 0, 1, GGrid.DefaultNoDataValue)
        Assert.Equal(0, g.SetAllCells(5, GGrid.enumDrawNoDataMode.PreserveNoData))
        g.DrawNoDataMode = GGrid.enumDrawNoDataMode.OverwriteNoData
        Dim fp As New GPolygon
        fp.Add(Ring(0, 0, 0, 20, 0, 0, 20, 10, 0, 0, 10, 0))
        Assert.Equal(200, g.FillPolygon(fp, -8888))
        Dim mask As GridPoylgonFillData = g.FillPolygon_RowData(fp)
        g.DrawNoDataMode = GGrid.enumDrawNoDataMode.PreserveNoData
        Dim t As New GPolygon
        t.Add(Ring(2, 1, 1, 8, 1, 1, 8, 9, 3, 2, 9, 3))
        Using prog As New frmProgress
            Assert.True(g.SmoothFillIn(t, 0.0001, prog, False, False, mask) > 0)
            Assert.True(g.SmoothFillIn_Full(-8888, False, 0.0001, prog))
        End Using
        Assert.Equal(0, g.ReplaceValues(-8888, g.NoDataValue))
        Assert.InRange(g.Minimum, 0.99, 1.01)
        Assert.InRange(g.Maximum, 2.99, 3.01)
        g.Save()
        Assert.Equal(20 * 10 * 4, New FileInfo(file).Length)

        Dim back As New GGrid(Nothing, "back", file)
        Assert.Equal(g.Matrix(5, 5), back.Matrix(5, 5))
        Assert.Equal(g.Maximum, back.Maximum)
        Assert.Equal(g.Extent.MaxY, back.Extent.MaxY)
    End Sub

End Class
