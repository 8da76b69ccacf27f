''' <summary>
''' Draws a layer of polylines kept as rows of a GDataTableShape, picks the polyline nearest a
''' clicked point, and caches the layer extent. SelectShapes stores the picked polyline and its
''' closest point in shared fields, and the next call to Plot reads them to draw that polyline with
''' the selected pen and a label. Both Plot and the Extent property walk every row of the table. The
''' extent is built only when the cached value is Nothing.
''' </summary>
Public Class GPolylineLayer
  Inherits GLayer

  Private _Pen As GPen
  Private _DataTable As GDataTableShape(Of GPolyline)
  Private _SelectedPolyline As GPolyline
  Private _SelectedPolylineNearPoint As GSegmentPoint

  Sub New(plot As GPlot, name As String, source As String, pen As GPen)
    MyBase.New(plot, name, source)
    _Pen = pen
    _DataTable = New GDataTableShape(Of GPolyline)(name)

    AddMenuItem("Zoom to Layer")
    AddMenuItem("Data Table ...")

  End Sub

  ''' <summary>
  ''' The label is also stored in Tag, and ContextMenuHandlerMethod chooses its action by comparing
  ''' Tag with the same literal strings, so a label must be changed in both places.
  ''' </summary>
  Private Function AddMenuItem(MenuLabel As String) As System.Windows.Forms.ToolStripItem
    Dim item As System.Windows.Forms.ToolStripItem
    item = _ctxMenu.Items.Add(MenuLabel)
    item.Tag = MenuLabel
    AddHandler item.Click, New System.EventHandler(AddressOf Me.ContextMenuHandlerMethod)
    Return item
  End Function

  Private Sub ContextMenuHandlerMethod(sender As Object, e As System.EventArgs)
    Dim item As System.Windows.Forms.ToolStripItem
    item = CType(sender, System.Windows.Forms.ToolStripItem)
    If CStr(item.Tag) = "Zoom to Layer" Then
      _Plot.ExtentUsed = Extent
    ElseIf CStr(item.Tag) = "Data Table ..." Then
      _DataTable.ShowTableView(_Plot)
    End If
  End Sub

  ReadOnly Property DataTable() As GDataTableShape(Of GPolyline)
    Get
      Return _DataTable
    End Get
  End Property

  ''' <summary>
  ''' Setting the cached extent to Nothing makes the Extent property rebuild it from every row on
  ''' its next read.
  ''' </summary>
  Private Sub PolylinesChanged()
    _Extent = Nothing
  End Sub

  Overrides Sub Plot(plot As GPlot, g As System.Drawing.Graphics)
    Dim pen As System.Drawing.Pen
    Dim segmentClip As GSegmentClip
    Dim polyline As GPolyline
    Dim dataRow As GDataRowShape(Of GPolyline)
    Dim pnts As IList(Of IGPoint)
    Dim font As System.Drawing.Font
    Dim ii As Integer
    Dim node As System.Drawing.Point()
    Dim Segment As GSegment
    Dim pixelX As Integer
    Dim pixelY As Integer
    Dim Label As String
    Dim ki As Integer

    ' The layer extent is tested first so a layer wholly outside the view is skipped at once; each
    ' polyline's own extent is then tested before it is drawn.
    If plot.ExtentUsed.Intersects(Extent) Then
      segmentClip = New GSegmentClip

      For Each dataRow In _DataTable 'Every polyline in layer table
        polyline = dataRow.Shape
        If plot.ExtentUsed.Intersects(polyline.Extent) Then
          If dataRow.Selected Then
            pen = _Plot.SelectedPen.Pen
          Else
            pen = _Pen.Pen
          End If
          ' The labelled polyline is the one kept from SelectShapes, and its label joins all
          ' column values of its row plus the Z of the nearest point. This reads
          ' _SelectedPolylineNearPoint, which SelectShapes sets together with _SelectedPolyline.
          If _SelectedPolyline Is polyline Then
            pen = _Plot.SelectedPen.Pen
            font = New System.Drawing.Font("Arial", 12, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point)
            Label = ""
            For ki = 0 To _DataTable.Columns.Count - 1
              Label &= dataRow(ki).ToString & " "
            Next
            Label &= " z=" & CStr(_SelectedPolylineNearPoint.Point.Z)
            pixelX = _Plot.GetPixelPointX(_SelectedPolylineNearPoint.Point.X)
            pixelY = _Plot.GetPixelPointY(_SelectedPolylineNearPoint.Point.Y)
            g.DrawString(Label, font, System.Drawing.Brushes.Violet, pixelX, pixelY)
            font.Dispose()
          End If
          pnts = polyline.Points
          ' A polyline wholly inside the view is converted to pixels once and drawn as one
          ' connected line, which needs at least two points. Otherwise each segment is clipped to
          ' the view and drawn only if some of it remains.
          If plot.ExtentUsed.Contains(polyline.Extent) Then
            ReDim node(pnts.Count - 1)
            For ii = 0 To pnts.Count - 1
              node(ii) = plot.CreatePixelPoint(pnts(ii))
            Next
            If pnts.Count > 1 Then g.DrawLines(pen, node)
          Else
            For Each Segment In polyline.Segments
              Segment.SetClipValues(segmentClip)
              If plot.ClipSegmentToExtentUsed(segmentClip) Then
                g.DrawLine(pen, plot.GetPixelPointX(segmentClip.X1), plot.GetPixelPointY(segmentClip.Y1),
                                    plot.GetPixelPointX(segmentClip.X2), plot.GetPixelPointY(segmentClip.Y2))
              End If
            Next
          End If
        End If
      Next
    End If
  End Sub

  Overrides Sub PlotSymbol(g As System.Drawing.Graphics, rectangle As System.Drawing.Rectangle)
    Dim yy As Integer
    Dim xx As Integer
    yy = CInt(rectangle.Top + rectangle.Height * 0.5)
    xx = CInt(rectangle.Left + rectangle.Width * 0.5)
    g.DrawLine(_Pen.Pen, rectangle.Left, yy, rectangle.Right, yy)
    GTools.DrawSymbol(g, xx, yy, 3)
  End Sub

  Overrides Function SelectShapes(g As System.Drawing.Graphics, point As IGPoint) As Integer
    Dim pickTolerance As Double
    Dim distance As Double
    Dim segmentPoint As GSegmentPoint
    Dim polyline As GPolyline
    Dim selectedDataRow As GDataRowShape(Of GPolyline)
    Dim dataRow As GDataRowShape(Of GPolyline)

    ' The pick tolerance is two pixels expressed in map units, for example 0.5 when the pixel
    ' scale is 4.
    pickTolerance = 2 / _Plot.GetPixelScaleX
    distance = Double.MaxValue
    selectedDataRow = Nothing
    _SelectedPolyline = Nothing
    _SelectedPolylineNearPoint = Nothing
    For Each dataRow In _DataTable
      polyline = dataRow.Shape
      segmentPoint = polyline.ClosestPoint(point)
      ' The distance keeps the nearest polyline seen so far even when it lies beyond tolerance. A
      ' later polyline replaces the selection only if it is nearer still, so the end result is the
      ' nearest polyline, and only when that one is within tolerance.
      If segmentPoint.DistanceToSegment < distance Then
        distance = segmentPoint.DistanceToSegment
        If distance < pickTolerance Then
          selectedDataRow = dataRow
          _SelectedPolyline = polyline
          _SelectedPolylineNearPoint = segmentPoint
        End If
      End If
    Next
    If selectedDataRow Is Nothing Then
      Return 0
    Else
      Return 1
    End If
  End Function

  Overrides ReadOnly Property Extent() As GExtent
    Get
      Dim dataRow As GDataRowShape(Of GPolyline)
      Dim polyline As GPolyline
      ' The extent is merged row by row starting from Nothing. With an empty table it stays
      ' Nothing, so the loop runs again on every read.
      If _Extent Is Nothing Then
        For Each dataRow In _DataTable
          polyline = dataRow.Shape
          _Extent = GFactory.CreateExtent(_Extent, polyline.Extent)
        Next
      End If
      Return _Extent
    End Get
  End Property

  Overrides Function EditSymbol() As Boolean
    Return False
  End Function

End Class
