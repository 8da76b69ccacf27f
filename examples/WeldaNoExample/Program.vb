Imports WeldaNo

''' <summary>
''' Opens a GridFloat grid and a polygon (CSV of x,y per line) and shows them in a GPlot.
''' Usage: WeldaNoExample [grid.flt [polygon.csv]]; the defaults are the files in data\.
''' </summary>
Module Program

    <STAThread>
    Sub Main(ByVal args() As String)
        Dim data As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data")
        Dim gridFile As String = If(args.Length > 0, args(0), Path.Combine(data, "demo.flt"))
        Dim polygonFile As String = If(args.Length > 1, args(1), Path.Combine(data, "floodplain.csv"))

        Dim form As New Form With {.Text = "WeldaNo example", .ClientSize = New Size(900, 560)}
        Dim panel As New Panel With {.Dock = DockStyle.Fill}
        form.Controls.Add(panel)
        Dim plot As New GPlot(panel, True)

        Dim grid As New GGrid(plot, Path.GetFileNameWithoutExtension(gridFile), gridFile)
        Dim polygon As New GPolygon
        polygon.Add(New GPolyline(polygonFile))
        Dim polygons As New GPolygonLayer(plot, "floodplain", polygonFile, New GPen(Color.Blue, 2), New SolidBrush(Color.FromArgb(60, Color.Blue)))
        polygons.DataTable.NewShapeRow(polygon)

        ' The first layer in the tree draws on top.
        plot.AddLayer(polygons, True)
        plot.AddLayer(grid, True)
        Application.Run(form)
    End Sub

End Module
