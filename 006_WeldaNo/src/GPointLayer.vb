''' <summary>
''' Draws a layer of points held in a shape data table, where each row's shape is an IGPoint and the
''' same table feeds the extent, the on-screen drawing and the table view. The constructor adds two
''' context-menu entries whose labels are also stored in Tag, and the click handler matches those
''' strings to either zoom the plot to the layer's extent or show the table. Extent is worked out
''' lazily from every row into the inherited _Extent field. Plot uses that extent to skip the whole
''' layer when it does not intersect the plot's visible extent, and otherwise stamps one small
''' pre-drawn circle per visible point.
''' </summary>
Public Class GPointLayer
    Inherits GLayer

    Private _DataTable As GDataTableShape(Of IGPoint)

    Public Sub New(ByVal plot As GPlot, ByVal name As String, ByVal source As String)
        MyBase.New(plot, name, source)
        _DataTable = New GDataTableShape(Of IGPoint)(name)

        AddMenuItem("Zoom to Layer")
        AddMenuItem("Data Table ...")
    End Sub
    ''' <summary>
    ''' The label text becomes the item's Tag and is the only key ContextMenuHandlerMethod matches
    ''' on, so renaming a label here needs the same change in the handler.
    ''' </summary>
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

    Public ReadOnly Property DataTable() As GDataTableShape(Of IGPoint)
        Get
            Return _DataTable
        End Get
    End Property
    ''' <summary>
    ''' The value is built only while the inherited _Extent is Nothing; an empty table or a result
    ''' whose maxX stays NaN leaves it Nothing, so the rows are scanned again on the next read.
    ''' </summary>
    Public Overrides ReadOnly Property Extent() As GExtent
        Get
            If _Extent Is Nothing Then
                ' Every bound starts as NaN and each point's X, Y, Z and W are folded in through
                ' GTools.GetMaxValue and GetMinValue.
                Dim maxX As Double = System.Double.NaN
                Dim minX As Double = System.Double.NaN
                Dim maxY As Double = System.Double.NaN
                Dim minY As Double = System.Double.NaN
                Dim maxZ As Double = System.Double.NaN
                Dim minZ As Double = System.Double.NaN
                Dim maxW As Double = System.Double.NaN
                Dim minW As Double = System.Double.NaN
                Dim pt As IGPoint
                Dim dataRowPoint As GDataRowShape(Of IGPoint)

                If _DataTable.Rows.Count = 0 Then
                    _Extent = Nothing
                Else
                    For Each dataRowPoint In _DataTable
                        pt = dataRowPoint.Shape
                        maxX = GTools.GetMaxValue(maxX, pt.X)
                        minX = GTools.GetMinValue(minX, pt.X)
                        maxY = GTools.GetMaxValue(maxY, pt.Y)
                        minY = GTools.GetMinValue(minY, pt.Y)
                        maxZ = GTools.GetMaxValue(maxZ, pt.Z)
                        minZ = GTools.GetMinValue(minZ, pt.Z)
                        maxW = GTools.GetMaxValue(maxW, pt.W)
                        minW = GTools.GetMinValue(minW, pt.W)
                    Next
                    If Double.IsNaN(maxX) Then
                        _Extent = Nothing
                    Else
                        _Extent = New GExtent(maxX, minX, maxY, minY, maxZ, minZ, maxW, minW)
                    End If
                End If
            End If
            Return _Extent
        End Get
    End Property

    ''' <summary>
    ''' The circle is drawn once into a small bitmap and then copied unscaled for each visible
    ''' point, instead of drawing an ellipse per point.
    ''' </summary>
    Public Overrides Sub Plot(ByVal plot As GPlot, ByVal g As System.Drawing.Graphics)
        If plot.ExtentUsed.Intersects(Extent) Then
            Dim diameter As Integer = 4
            Dim r As Integer = diameter \ 2
            Const penWidth As Integer = 1
            Dim penBorder As New System.Drawing.Pen(System.Drawing.Color.Purple, penWidth)
            ' With diameter 4 and pen width 1 the bitmap is 6 by 6 pixels, leaving room for the
            ' anti-aliased border; passing g gives it g's resolution.
            Dim bm As New System.Drawing.Bitmap(diameter + penWidth + 1, diameter + penWidth + 1, g)

            Dim gBitmap As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(bm)
            gBitmap.SmoothingMode = System.Drawing.Drawing2D.SmoothingMode.AntiAlias
            gBitmap.DrawEllipse(penBorder, penWidth \ 2, penWidth \ 2, diameter, diameter)
            gBitmap.Dispose()
            penBorder.Dispose()
            ' penWidth \ 2 is 0 for a width of 1, so r stays 2 and each bitmap's top-left corner
            ' sits 2 pixels left of and above the point's pixel position, centring the 4-pixel
            ' circle on it.
            r += penWidth \ 2

            Dim pt As IGPoint
            Dim dataRowPoint As GDataRowShape(Of IGPoint)
            Dim left As Integer
            Dim top As Integer

            For Each dataRowPoint In _DataTable
                pt = dataRowPoint.Shape
                ' Points outside the plot's visible extent are not drawn even when the layer as a
                ' whole intersects it.
                If plot.ExtentUsed.Contains(pt) Then
                    left = plot.GetPixelPointX(pt.X) - r
                    top = plot.GetPixelPointY(pt.Y) - r
                    g.DrawImageUnscaled(bm, left, top)
                End If
            Next
            bm.Dispose()
        End If
    End Sub

    ''' <summary>
    ''' The 5-pixel circle is centred in the rectangle: for Left 0 and Width 20 the centre is 10, so
    ''' left = 10 - 2 = 8.
    ''' </summary>
    Public Overrides Sub PlotSymbol(ByVal g As System.Drawing.Graphics, ByVal rectangle As System.Drawing.Rectangle)
        Dim diameter As Integer = 5
        Dim r As Integer = diameter \ 2
        Dim top As Integer = CInt(rectangle.Top + rectangle.Height * 0.5) - r
        Dim left As Integer = CInt(rectangle.Left + rectangle.Width * 0.5) - r
        Dim penBorder As New System.Drawing.Pen(System.Drawing.Color.Purple, 3)
        g.DrawEllipse(penBorder, left, top, diameter, diameter)
        penBorder.Dispose()
    End Sub
    Public Overrides Function EditSymbol() As Boolean
        Return False
    End Function
End Class
