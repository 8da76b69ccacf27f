''' <summary>
''' Draws a layer of polygons from a shape data table, filling each with the layer brush and
''' outlining it with the layer pen, or with the plot's selected pen for selected rows. As in the
''' point layer, the constructor adds context-menu entries whose labels are stored in Tag and
''' matched in the click handler to zoom to the layer or open the table view. Extent merges every
''' part of every polygon into the inherited _Extent cache. Plot relies on that extent to skip the
''' layer when it lies outside the visible extent.
''' </summary>
Public Class GPolygonLayer

    Inherits GLayer

    Private _Pen As GPen
    Private _Brush As System.Drawing.Brush
    Private _DataTable As GDataTableShape(Of GPolygon)

    Public Sub New(ByVal plot As GPlot, ByVal name As String, ByVal source As String, _
                   ByVal pen As GPen, ByVal brush As System.Drawing.Brush)
        MyBase.New(plot, name, source)
        _Pen = pen
        _Brush = brush
        _DataTable = New GDataTableShape(Of GPolygon)(name)

        AddMenuItem("Zoom to Layer")
        AddMenuItem("Data Table ...")

    End Sub

    Private Function AddMenuItem(ByVal MenuLabel As String) As System.Windows.Forms.ToolStripItem
        Dim item As System.Windows.Forms.ToolStripItem = _ctxMenu.Items.Add(MenuLabel)
        item.Tag = MenuLabel
        AddHandler item.Click, AddressOf ContextMenuHandlerMethod
        Return item
    End Function
    Private Sub ContextMenuHandlerMethod(ByVal sender As Object, ByVal e As EventArgs)
        Dim item As System.Windows.Forms.ToolStripItem = CType(sender, System.Windows.Forms.ToolStripItem)
        If CStr(item.Tag) = "Zoom to Layer" Then
            _Plot.ExtentUsed = Extent
        ElseIf CStr(item.Tag) = "Data Table ..." Then
            _DataTable.ShowTableView(_Plot)
        End If
    End Sub

    Public ReadOnly Property DataTable() As GDataTableShape(Of GPolygon)
        Get
            Return _DataTable
        End Get
    End Property
    ''' <summary>
    ''' Nothing converts to False for a Boolean return value, so this reports the same as returning
    ''' False.
    ''' </summary>
    Public Overrides Function EditSymbol() As Boolean
        Return Nothing
    End Function
    Public Overrides ReadOnly Property Extent() As GExtent
        Get
            If _Extent Is Nothing Then
                Dim polygon As GPolygon
                Dim dataRow As GDataRowShape(Of GPolygon)
                Dim part As GPolygonPart

                ' The parts of all rows' polygons are merged through GFactory.CreateExtent into
                ' _Extent, starting from the Nothing it held on entry; an empty table leaves it
                ' Nothing.
                For Each dataRow In _DataTable
                    polygon = dataRow.Shape
                    For Each part In polygon.Parts
                        _Extent = GFactory.CreateExtent(_Extent, part.Extent)
                    Next
                Next
            End If
            Return _Extent
        End Get
    End Property

    Public Overrides Sub Plot(ByVal plot As GPlot, ByVal g As System.Drawing.Graphics)
        If plot.ExtentUsed.Intersects(Extent) Then
            Dim pen As System.Drawing.Pen = _Pen.Pen
            Dim polygon As GPolygon
            Dim dataRow As GDataRowShape(Of GPolygon)
            Dim part As GPolygonPart
            Dim path As System.Drawing.Drawing2D.GraphicsPath
            Dim segClip As New GSegmentClip
            Dim vertexes() As System.Drawing.Point
            Dim ptCollection As IList(Of IGPoint) ' Polygon points, possibly clipped
            Dim i As Integer
            For Each dataRow In _DataTable

                polygon = dataRow.Shape
                ' One path per polygon collects every visible part as its own closed figure, so a
                ' single FillPath and DrawPath cover the whole polygon; under the path's default
                ' alternate fill mode, overlapping figures cancel out.
                path = New System.Drawing.Drawing2D.GraphicsPath
                For Each part In polygon.Parts
                    If plot.ExtentUsed.Intersects(part.Extent) Then
                        ' The pen is chosen inside the part loop, and DrawPath after the loop uses
                        ' whichever pen was assigned last.
                        If dataRow.Selected Then
                            pen = _Plot.SelectedPen.Pen
                        Else
                            pen = _Pen.Pen
                        End If

                        ptCollection = part.Points
                        ' Parts wholly inside the visible extent use their points directly, while
                        ' parts only partly inside are clipped to it with GTools.ClipPolygon
                        ' first.
                        If plot.ExtentUsed.Contains(part.Extent) = False Then
                            ptCollection = GTools.ClipPolygon(part.Points, plot.ExtentUsed)
                        End If
                        ' The vertex array is resized for each part to match the possibly clipped
                        ' point count before every world point is turned into a pixel point.
                        ReDim vertexes(0 To ptCollection.Count - 1)
                        For i = 0 To ptCollection.Count - 1
                            vertexes(i) = plot.CreatePixelPoint(ptCollection(i))
                        Next

                        path.AddLines(vertexes)
                        path.CloseFigure()
                    End If

                Next

                ' The fill is done before the outline so the border is painted over the fill's
                ' edge.
                g.FillPath(_Brush, path)
                g.DrawPath(pen, path)
                path.Dispose()
            Next
        End If
    End Sub
    Public Overrides Sub PlotSymbol(ByVal g As Drawing.Graphics, ByVal rectangle As Drawing.Rectangle)
        Return
    End Sub
End Class
