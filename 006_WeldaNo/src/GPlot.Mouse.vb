Imports System.Drawing

Partial Public Class GPlot

    ''' <summary>
    ''' Fits the tree view to Panel1 and the picture box and status label to Panel2 below the
    ''' toolbar, and takes the picture's client area as the plot rectangle.
    ''' </summary>
    Private Sub _splitContainer_SplitterMoved(ByVal sender As Object, ByVal e As System.Windows.Forms.SplitterEventArgs) Handles _splitContainer.SplitterMoved
        _tvw.Size = New Size(_splitContainer.Panel1.ClientSize.Width, Math.Max(_splitContainer.Panel1.ClientSize.Height - _tvw.Top, 1))
        _pic.Size = New Size(Math.Max(_splitContainer.Panel2.ClientSize.Width - _pic.Left, 1), Math.Max(_splitContainer.Panel2.ClientSize.Height - _pic.Top, 1))
        _lblMousePosition.Width = Math.Max(_splitContainer.Panel2.ClientSize.Width - _lblMousePosition.Left, 1)
        _PlotRectangle = _pic.ClientRectangle
        _pic.Invalidate()
    End Sub

    ''' <summary>
    ''' Select picks the shapes at the point, zoom out zooms about it; zoom in, pan and measure
    ''' start at it.
    ''' </summary>
    Private Sub Pic_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles _pic.MouseDown
        If _ExtentUsed Is Nothing OrElse e.Button <> System.Windows.Forms.MouseButtons.Left Then Exit Sub
        Dim wpt As IGPoint = CreateDataPoint(e.X, e.Y)
        If _ZoomMode = ZoomMode.SelectMode Then
            Using g As Graphics = _pic.CreateGraphics()
                SelectShapes(_tvw.Nodes, g, wpt)
            End Using
            _pic.Invalidate()
        ElseIf _ZoomMode = ZoomMode.ZoomingOut Then
            _ExtentDesired = _ExtentUsed.RatioAboutPoint(1 / 0.75, wpt)
            _pic.Invalidate()
        Else
            _ZoomStart = e.Location
        End If
    End Sub

    ''' <summary>
    ''' Shows the mouse position; drags the view in pan mode, the zoom window in zoom in mode, and
    ''' the line and distance from the last click in measure mode.
    ''' </summary>
    Private Sub Pic_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles _pic.MouseMove
        If _ExtentUsed Is Nothing Then Exit Sub
        Dim wpt As IGPoint = CreateDataPoint(e.X, e.Y)
        _lblMousePosition.Text = Format(wpt.X, "0.00") & ", " & Format(wpt.Y, "0.00")
        If _ZoomStart = Nothing Then Exit Sub
        Dim dragging As Boolean = (e.Button = System.Windows.Forms.MouseButtons.Left)
        If _ZoomMode = ZoomMode.Pan And dragging Then
            _ExtentDesired = _ExtentUsed.Translate((_ZoomStart.X - e.X) / _ScaleX, (e.Y - _ZoomStart.Y) / _ScaleY)
            _ZoomStart = e.Location
            _pic.Refresh()
        ElseIf _ZoomMode = ZoomMode.ZoomingIn And dragging Then
            _pic.Refresh()
            Using g As Graphics = _pic.CreateGraphics()
                g.DrawRectangle(Pens.Black, PositiveRectangle(_IsotropicView, _ZoomStart.X, _ZoomStart.Y, e.X - _ZoomStart.X, e.Y - _ZoomStart.Y))
            End Using
        ElseIf _ZoomMode = ZoomMode.Measure Then
            _lblMousePosition.Text &= "   distance = " & Format(New GSegment(CreateDataPoint(_ZoomStart), wpt).Length, "0.00")
            _pic.Refresh()
            Using g As Graphics = _pic.CreateGraphics()
                g.DrawLine(Pens.Red, _ZoomStart, e.Location)
            End Using
        End If
    End Sub

End Class
