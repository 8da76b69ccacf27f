Imports System.Drawing
Imports System.Reflection
Imports System.Windows.Forms
Imports WeldaNo
Imports Xunit

Public Class GPlotTests

    ''' <summary>
    ''' Runs one of Control's protected mouse handlers (OnMouseDown, OnMouseMove or OnMouseUp)
    ''' through reflection, passing a single left-button click at pt. This lets the plot's mouse
    ''' logic run without a real pointer. If handler names no non-public instance method of Control,
    ''' GetMethod returns Nothing and the Invoke call fails.
    ''' </summary>
    Private Shared Sub Mouse(ByVal pic As PictureBox, ByVal handler As String, ByVal pt As Point)
        GetType(Control).GetMethod(handler, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(pic, {New MouseEventArgs(MouseButtons.Left, 1, pt.X, pt.Y, 0)})
    End Sub

    <Fact>
    Public Sub PlotDrawsLayersAndTheMouseSelectsPansZoomsAndMeasures()
        Using form As New Form With {.ClientSize = New Size(640, 420)}
            Dim panel As New Panel With {.Dock = DockStyle.Fill}
            form.Controls.Add(panel)
            Dim plot As New GPlot(panel, True)
            Dim grid As New GGrid(plot, "grid", "grid.flt", 10, 10, 0, 0, 10, -9999, New Single(9, 9) {})
            Dim line As New GPolyline
            ' The line runs horizontally at y = 50 from x = 10 to 90, so the click at (50, 50)
            ' hits it and the pixel at (30, 50) lies on it.
            line.Add(GFactory.CreatePoint(10, 50, 1))
            line.Add(GFactory.CreatePoint(90, 50, 2))
            Dim lines As New GPolylineLayer(plot, "lines", "", New GPen(Color.Blue, 1))
            lines.DataTable.Columns.Add("River")
            lines.DataTable.NewShapeRow(line)("River") = "Creek"
            plot.AddLayer(lines, True)
            plot.AddLayer(grid, True)
            form.Show()
            Dim split As SplitContainer = panel.Controls.OfType(Of SplitContainer)().Single()
            Dim pic As PictureBox = split.Panel2.Controls.OfType(Of PictureBox)().Single()
            ' Later steps pick modes by index in the order the Controls collection holds them: 0
            ' select, 1 zoom in, 3 pan and 4 measure.
            Dim modes() As RadioButton = split.Panel2.Controls.OfType(Of RadioButton)().ToArray()
            ' Painting and pending layout must finish first, so the picture box has its docked
            ' size before any pixel conversion or width check.
            pic.Refresh()
            Application.DoEvents()
            Assert.True(pic.Width > 400)
            Assert.Equal(pic.ClientSize.Width, plot.GetPixelWidth())
            Dim full As GExtent = plot.ExtentUsed
            Assert.True(full.Contains(grid.Extent))

            ' Select: a click on the line draws it in the selection colour.
            modes(0).Checked = True
            Mouse(pic, "OnMouseDown", plot.CreatePixelPoint(50, 50))
            pic.Refresh()
            Using bm As New Bitmap(pic.Width, pic.Height)
                ' The plot is checked by its rendered pixels, so the selection test depends on
                ' what is actually drawn.
                pic.DrawToBitmap(bm, New Rectangle(0, 0, bm.Width, bm.Height))
                Dim p As Point = plot.CreatePixelPoint(30, 50)
                Assert.Equal(Color.Magenta.ToArgb(), bm.GetPixel(p.X, p.Y).ToArgb())
            End Using

            ' Data table: the layer's menu opens the view, and a row selected there is selected in the plot.
            lines.ContextMenu.Items(1).PerformClick()
            Dim view As GDataTableView = Application.OpenForms.OfType(Of GDataTableView)().Single()
            Assert.Equal("Creek", view.DataGridView.Rows(0).Cells(0).Value)
            view.DataGridView.Rows(0).Selected = True
            ' Selecting a grid row is expected to set Selected on the layer's shape row, which
            ' links the view to the plot.
            Assert.True(DirectCast(lines.DataTable.Rows(0), GDataRowShape(Of GPolyline)).Selected)
            Using sel As New frmPlotSelection
                sel.ShowSelection(view.DataGridView.Rows(0))
                ' The selection form shows the attribute value in the second column.
                Assert.Equal("Creek", sel.Controls.OfType(Of DataGridView)().Single().Rows(0).Cells(1).Value)
            End Using
            view.Close()
            ' Closed, the view opens again from the same menu.
            lines.ContextMenu.Items(1).PerformClick()
            Application.OpenForms.OfType(Of GDataTableView)().Single().Close()

            ' Pan: a drag of 40 pixels to the right moves the view left by 40 / scale.
            modes(3).Checked = True
            Mouse(pic, "OnMouseDown", New Point(100, 100))
            Mouse(pic, "OnMouseMove", New Point(140, 100))
            Mouse(pic, "OnMouseUp", New Point(140, 100))
            ' Worked example: at a scale of 4 pixels per map unit, a 40 pixel drag moves MinX down
            ' by 10 units. The check uses 6 decimal places.
            Assert.Equal(full.MinX - 40 / plot.GetPixelScaleX(), plot.ExtentUsed.MinX, 6)

            ' Zoom in: a dragged window becomes the view.
            modes(1).Checked = True
            Mouse(pic, "OnMouseDown", New Point(100, 100))
            ' The window is 100 by 100 pixels, and the picture box is over 400 pixels wide, so the
            ' new view covers well under half the old width.
            Mouse(pic, "OnMouseUp", New Point(200, 200))
            pic.Refresh()
            Assert.True(plot.ExtentUsed.DeltaX < full.DeltaX / 2)

            ' Measure: the distance from the click to the mouse is shown.
            modes(4).Checked = True
            Dim a As Point = plot.CreatePixelPoint(20, 20)
            Mouse(pic, "OnMouseDown", a)
            ' A move of 30 right and 40 up is a 3-4-5 triangle, so the mouse is 50 pixels from the
            ' click. Dividing by the X scale assumes both axes share one scale.
            Mouse(pic, "OnMouseMove", New Point(a.X + 30, a.Y - 40))
            Dim d As Double = 50 / plot.GetPixelScaleX()
            Assert.EndsWith("distance = " & Format(d, "0.00"), plot.MousePositionText)
        End Using
    End Sub

End Class
