' Holds a raster of single-precision cell values as a map layer. It loads and saves the grid as a
' text header beside a raw float file, draws it as grey cells, and edits cells by point, line,
' polygon fill and smooth interpolation. Cells are addressed as _Matrix(col, row) with row 0 at
' the top edge, and Col/Row/CellLeft/CellTop convert between map coordinates and those indices.
' Most edits go through SetCell, so the DrawNoDataMode and DrawBiasMode settings govern what may
' be overwritten. Polygon work is done in two steps: FillPolygon_RowData builds per-row column
' lists, which are then expanded into 0/1 rows for plain filling or for building a sparse linear
' system.
Imports System.IO
Imports System.Drawing
Imports System.Windows.Forms

Partial Public Class GGrid
    Inherits GLayer

    ' v1.2.0.0
    Private _ncols As Integer   ' number of columns
    Private _nrows As Integer   ' number of rows
    Private _xllCorner As Double    ' utm x coordinate at left side of grid  (to lower left corner of lower left cell)
    Private _yllCorner As Double    ' utm y coordinate of bottom side of grid
    Private _CellSize As Double ' length of side of cell in meters (spacing in x and y between cell centers)
    ''' <summary>
    ''' Cells equal to this marker count as empty. The statistics skip them, the bitmap leaves them
    ''' white, Plot does not fill them, and SetCell protects them under PreserveNoData.
    ''' </summary>
    Private _NoDataValue As Single
    ''' <summary>
    ''' Indexed (column, row). Row 0 is the top row, the one with the largest y, which matches
    ''' CellTop, Row and the row order of the data file.
    ''' </summary>
    Private _Matrix(,) As Single
    ''' <summary>
    ''' Set whenever cell values may have changed since ComputeParameters last ran. Readers of the
    ''' statistics check it and recompute first.
    ''' </summary>
    Private _ResetParameters As Boolean
    Private _Minimum As Single  ' minimum value found in grid
    Private _Maximum As Single  ' maximum value found in grid
    Private _Range As Single    ' range of cell values found
    Private _nDataCells As Integer  ' number of cells that are not _NoDataValue
    ''' <summary>
    ''' Grey image of the whole grid built by CreateBitmap. SaveImage builds it only while it is
    ''' still Nothing.
    ''' </summary>
    Private _Bitmap As Bitmap
    ''' <summary>
    ''' Both modes are read by SetCell on every edit. Their zero defaults are PreserveNoData and
    ''' OverWriteExisting.
    ''' </summary>
    Private _DrawNoDataMode As enumDrawNoDataMode
    Private _DrawBiasMode As enumDrawBiasMode
    Private _CellBuffer(,) As enumCellBuffer ' Buffer type for each cell, used for drawing edges during edit
    ''' <summary>
    ''' Column and row picked by SelectShapes, or -1/-1 when the last pick missed the grid. Plot
    ''' outlines and labels this cell.
    ''' </summary>
    Private _SelectedCell As GridPoint
    ''' <summary>
    ''' When set, Plot outlines every cell crossed by this polygon's segments on top of the cell
    ''' fill.
    ''' </summary>
    Private _BoundaryPolygon As GPolygon

    ''' <summary>
    ''' Marker offered for new grids. A loaded grid uses whatever NODATA_value its header gives.
    ''' </summary>
    Public Shared ReadOnly Property DefaultNoDataValue() As Single
        Get
            Return -9999.0!
        End Get
    End Property

    ''' <summary>
    ''' Marks the statistics stale so that the first Minimum, Maximum or Range read scans the
    ''' matrix. It also registers the two context menu entries; each label is stored as the item's
    ''' Tag, which ContextMenuHandlerMethod matches by exact text.
    ''' </summary>
    Private Sub CompleteInitialize()
        _ResetParameters = True
        AddMenuItem("Zoom to Layer")
        AddMenuItem("Properties")

    End Sub

    ''' <summary>
    ''' PreserveNoData makes SetCell refuse to change any cell that holds the no-data marker.
    ''' OverwriteNoData lets edits fill such cells.
    ''' </summary>
    Public Enum enumDrawNoDataMode
        PreserveNoData = 0
        OverwriteNoData = 1
    End Enum
    ''' <summary>
    ''' Decides how SetCell treats a cell that already has data: replace it, keep the larger of old
    ''' and new, or keep the smaller. FillPolygon_RowData applies the same choice when two segments
    ''' give a value for one perimeter cell.
    ''' </summary>
    Public Enum enumDrawBiasMode
        OverWriteExisting = 0
        BiasHigher = 1
        BiasLower = 2
    End Enum

    ''' <summary>
    ''' Per-cell tag kept in _CellBuffer. SetCell marks a changed cell as Edge when that buffer has
    ''' been allocated.
    ''' </summary>
    Private Enum enumCellBuffer
        Undefined = 0
        Edge = 1
        Outside = 2
    End Enum

    Public Property DrawNoDataMode() As enumDrawNoDataMode
        Get
            Return _DrawNoDataMode
        End Get
        Set(ByVal value As enumDrawNoDataMode)
            _DrawNoDataMode = value
        End Set
    End Property

    Public Property DrawBiasMode() As enumDrawBiasMode
        Get
            Return _DrawBiasMode
        End Get
        Set(ByVal value As enumDrawBiasMode)
            _DrawBiasMode = value
        End Set
    End Property

    ''' <summary>
    ''' Changing the marker does not rewrite any cells or mark the statistics stale, so cells that
    ''' hold the old marker become ordinary data.
    ''' </summary>
    Public Property NoDataValue() As Single
        Get
            Return _NoDataValue
        End Get
        Set(ByVal value As Single)
            _NoDataValue = value
        End Set
    End Property

    ''' <summary>
    ''' Parses the .hdr file beside Source line by line. Each key is matched by substring, and its
    ''' value is everything after the first 14 characters, the label width WriteHeader pads to; for
    ''' example 'ncols         250' gives 250. Lines with other keys, such as byteorder, are
    ''' ignored, and a missing header leaves all fields unchanged. ReadMatrix sizes its array from
    ''' _ncols and _nrows, so this must run first.
    ''' </summary>
    Private Sub ReadHeader()
        ' Try to  read the  header file
        Dim str As String
        Dim hdrfile As String = System.IO.Path.ChangeExtension(Source, "hdr")

        If File.Exists(hdrfile) Then
            Dim sr As StreamReader = New StreamReader(hdrfile)
            Do
                str = sr.ReadLine()
                ' ReadLine returns Nothing at end of file. The empty branch lets the loop
                ' condition end the read.
                If str Is Nothing Then
                Else
                    If str.Contains("ncols") Then
                        _ncols = Integer.Parse(Right(str, str.Length - 14))
                    ElseIf str.Contains("nrows") Then
                        _nrows = Integer.Parse(Right(str, str.Length - 14))
                    ElseIf str.Contains("xllcorner") Then
                        _xllCorner = Double.Parse(Right(str, str.Length - 14))
                    ElseIf str.Contains("yllcorner") Then
                        _yllCorner = Double.Parse(Right(str, str.Length - 14))
                    ElseIf str.Contains("cellsize") Then
                        _CellSize = Double.Parse(Right(str, str.Length - 14))
                    ElseIf str.Contains("NODATA_value") Then
                        _NoDataValue = Single.Parse(Right(str, str.Length - 14))
                    End If
                End If
            Loop Until str Is Nothing
            sr.Close()

        End If
    End Sub

    ''' <summary>
    ''' Writes the six geometry keys with labels padded to 14 characters, so ReadHeader's fixed
    ''' offset finds each value, then a byte-order line. The header file is replaced on every call.
    ''' </summary>
    Private Sub WriteHeader()
        Dim hdrfile As String = System.IO.Path.ChangeExtension(Source, "hdr")
        Dim sw As StreamWriter = New StreamWriter(hdrfile)

        sw.WriteLine("ncols         " & Format(_ncols, ""))
        sw.WriteLine("nrows         " & Format(_nrows, ""))
        sw.WriteLine("xllcorner     " & Format(_xllCorner, ""))
        sw.WriteLine("yllcorner     " & Format(_yllCorner, ""))
        sw.WriteLine("cellsize      " & Format(_CellSize, ""))
        sw.WriteLine("NODATA_value  " & Format(_NoDataValue, ""))
        sw.WriteLine("byteorder     LSBFIRST")
        sw.Close()
    End Sub

    ''' <summary>
    ''' Reads the whole data file at once, nrows*ncols*4 bytes, and unpacks it row by row with the
    ''' top row first. Each 4-byte group is converted by BitConverter in the machine's byte order.
    ''' The header must already be read so the array can be sized. A missing file leaves _Matrix
    ''' untouched.
    ''' </summary>
    Private Sub ReadMatrix()
        If File.Exists(Source) Then
            Dim file As FileStream = New FileStream(Source, FileMode.Open)
            Dim r As BinaryReader = New BinaryReader(file)
            Dim bytes() As Byte = r.ReadBytes(_nrows * _ncols * 4)
            r.Close()
            file.Close()

            ' Columns are the first array index, so the inner loop over i walks along one file
            ' row.
            ReDim _Matrix(_ncols - 1, _nrows - 1)

            Dim index As Integer = 0
            For j As Integer = 0 To _nrows - 1
                For i As Integer = 0 To _ncols - 1
                    _Matrix(i, j) = BitConverter.ToSingle(bytes, index)
                    index += 4
                Next
            Next

            Erase bytes
        End If

    End Sub

    ''' <summary>
    ''' Scans every cell once, skipping the no-data marker, to refresh the minimum, maximum, range
    ''' and data-cell count, then clears the stale flag. For values 3, -9999 and 7 with marker
    ''' -9999, the result is min 3, max 7, range 4 and 2 data cells. If every cell is no data, the
    ''' minimum stays Single.MaxValue and the maximum Single.MinValue, and the range is their
    ''' difference.
    ''' </summary>
    Private Sub ComputeParameters()
        _Minimum = Single.MaxValue
        _Maximum = Single.MinValue
        _nDataCells = 0

        Dim V As Single
        For j As Integer = 0 To _nrows - 1
            For i As Integer = 0 To _ncols - 1
                V = _Matrix(i, j)
                If V <> _NoDataValue Then
                    _nDataCells += 1
                    If V > _Maximum Then _Maximum = V
                    If V < _Minimum Then _Minimum = V
                End If
            Next
        Next

        _Range = _Maximum - _Minimum

        _ResetParameters = False
    End Sub

    ''' <summary>
    ''' Adds a labelled item to the layer's context menu, so _ctxMenu must already exist, and routes
    ''' its Click to ContextMenuHandlerMethod.
    ''' </summary>
    Private Function AddMenuItem(ByVal MenuLabel As String) As ToolStripItem
        Dim tsi As ToolStripItem = _ctxMenu.Items.Add(MenuLabel)
        tsi.Tag = MenuLabel

        AddHandler tsi.Click, AddressOf ContextMenuHandlerMethod

        Return tsi
    End Function

    ''' <summary>
    ''' Dispatches on the item's Tag text: zooming sets the plot's used extent to this grid's full
    ''' extent, and Properties shows a summary box.
    ''' </summary>
    Private Sub ContextMenuHandlerMethod(ByVal sender As Object, ByVal e As EventArgs)
        Dim tsi As ToolStripItem = CType(sender, ToolStripItem)
        If CType(tsi.Tag, String) = "Zoom to Layer" Then
            _Plot.ExtentUsed = Me.Extent
        ElseIf CType(tsi.Tag, String) = "Properties" Then


            Dim msg As String = "Properties for Grid:  " & Me.Name & vbCr
            msg &= vbCr
            msg &= "Source file = " & Me.Source & vbCr
            msg &= vbCr
            msg &= "Left = " & Extent.MinX & vbCr
            msg &= "Right = " & Extent.MaxX & vbCr
            msg &= "Top = " & Extent.MaxY & vbCr
            msg &= "Bottom = " & Extent.MinY & vbCr
            msg &= vbCr
            ' Reading Maximum first recomputes the statistics when they are stale, so _nDataCells
            ' is current by the time the message reaches it below.
            msg &= "Maximum Cell Value = " & Maximum & vbCr
            msg &= "Minimum Cell Value = " & Minimum & vbCr
            msg &= "Cell Values Range = " & Range & vbCr
            msg &= "Cell No Data Value = " & _NoDataValue & vbCr
            msg &= "Cells with Data Values = " & _nDataCells & vbCr
            ' Uses floating division, so 40 data cells in a 10 by 8 grid show 0.5.
            msg &= "Fraction of Grid with Data Values = " & _nDataCells / (_ncols * _nrows) & vbCr
            MessageBox.Show(msg)
        End If
    End Sub

    ''' <summary>
    ''' Returns the default False, since a grid has no editable symbol.
    ''' </summary>
    Public Overrides Function EditSymbol() As Boolean
        ' do nothing
    End Function

    ''' <summary>
    ''' Built once from the lower-left corner plus cell size times the column and row counts, then
    ''' cached in _Extent. For xll 1000, yll 2000, cell size 10, 5 columns and 3 rows, it spans x
    ''' 1000 to 1050 and y 2000 to 2030.
    ''' </summary>
    Public Overrides ReadOnly Property Extent() As GExtent
        Get
            If _Extent Is Nothing Then _
                _Extent = New GExtent(_xllCorner + _CellSize * _ncols, _xllCorner, _yllCorner + _CellSize * _nrows, _yllCorner)

            Return _Extent
        End Get
    End Property

    ''' <summary>
    ''' Minimum, Maximum and Range each run ComputeParameters first when _ResetParameters is set, so
    ''' a read after an edit through SetCell reflects the change.
    ''' </summary>
    Public ReadOnly Property Maximum() As Double
        Get
            If _ResetParameters Then ComputeParameters()
            Return _Maximum
        End Get
    End Property

    Public ReadOnly Property Minimum() As Double
        Get
            If _ResetParameters Then ComputeParameters()
            Return _Minimum
        End Get
    End Property

    Public ReadOnly Property Range() As Double
        Get
            If _ResetParameters Then ComputeParameters()
            Return _Range
        End Get
    End Property

    ''' <summary>
    ''' Builds a grey image of the grid. GDI+ writes a white 32-bit BMP into memory, the pixel bytes
    ''' are patched directly, and the stream is reloaded. The pixel data fill the last ncols*nrows*4
    ''' bytes of the stream, so offset is the length of the BMP headers. No-data cells keep the
    ''' white fill.
    ''' </summary>
    Private Sub CreateBitmap()
        Dim k1, k2 As Integer

        If _ResetParameters Then ComputeParameters()

        Dim bm As New Bitmap(_ncols, _nrows, Imaging.PixelFormat.Format32bppArgb)
        Dim g As Graphics = Graphics.FromImage(bm)
        g.FillRectangle(Brushes.White, 0, 0, bm.Width, bm.Height)

        Dim bmmemstream As MemoryStream = New MemoryStream
        bm.Save(bmmemstream, Imaging.ImageFormat.Bmp)

        Dim offset As Integer = bmmemstream.Length - _ncols * _nrows * 4
        ' GetBuffer returns the stream's backing array, which can be longer than the data written.
        ' Trimming it to Length makes the reloaded stream exactly the BMP.
        Dim buffer() As Byte = bmmemstream.GetBuffer
        ReDim Preserve buffer(bmmemstream.Length - 1)

        Dim scale As Single
        Dim bias As Single
        Dim V As Byte

        ' Data cells map to grey (value - min) * 200 / range, so the minimum is black (0) and the
        ' maximum is 200; with min 10 and max 50 the scale is 5, and a cell of 30 becomes 100. A
        ' flat grid has no range, so every data cell gets 200.
        If _Range = 0.0! Then
            scale = 0.0!
            bias = 200
        Else
            scale = 200.0! / _Range
            bias = 0.0!
        End If
        ' BMP rows are stored bottom-up, so writing matrix row 0 first puts it at the bottom of
        ' the image, and the flip after reloading moves it back to the top. Each pixel is written
        ' as blue, green, red, alpha, with the three colours equal and alpha opaque.
        For j As Integer = 0 To _nrows - 1
            k1 = j * _ncols * 4 + offset
            For i As Integer = 0 To _ncols - 1
                If _Matrix(i, j) <> _NoDataValue Then
                    ' Translate matrix value to new grayscale
                    V = CInt((_Matrix(i, j) - _Minimum) * scale + bias)
                    k2 = k1 + i * 4
                    buffer(k2) = V
                    buffer(k2 + 1) = V
                    buffer(k2 + 2) = V
                    buffer(k2 + 3) = 255
                End If
            Next
        Next

        ' Convert buffer to bmImage
        bmmemstream = New MemoryStream(buffer)
        _Bitmap = New Bitmap(bmmemstream, False)
        _Bitmap.RotateFlip(RotateFlipType.Rotate180FlipX)

    End Sub

    ''' <summary>
    ''' Draws only when the view overlaps the grid. Cells are filled one rectangle each only when a
    ''' cell is more than 3 pixels wide; below that, only the selected-cell marker is drawn. Pixel
    ''' edges are computed once per visible column and row, with the outermost edges clamped to the
    ''' view, so neighbouring cells share edges exactly and partly visible cells are cut at the view
    ''' border.
    ''' </summary>
    Public Overrides Sub Plot(ByVal plot As GPlot, ByVal g As Graphics)
        ' Only draw the cells when each cell is more than 3 pixels wide.
        Dim cellsize As Integer

        If plot.ExtentUsed.Intersects(Extent) Then
            If _ResetParameters Then ComputeParameters()
            ' Width of one cell in pixels, converted to a whole number when stored in the Integer.
            cellsize = _CellSize * _Plot.GetPixelScaleX

            ' Draw the Cells at the cellsize
            If cellsize > 3 Then


                Dim PixelX() As Integer
                Dim PixelY() As Integer

                Dim c1, c2, r1, r2 As Integer
                RowColExtents(_Plot.ExtentUsed, c1, c2, r1, r2)

                ' Sized ncols+1 so that PixelX(c+1) exists as the right edge of the last column.
                ' Only entries c1 to c2+1 are filled.
                ReDim PixelX(_ncols)
                PixelX(c1) = _Plot.GetPixelPointX(Math.Max(CellLeft(c1), _Plot.ExtentUsed.MinX))
                For c As Integer = (c1 + 1) To c2
                    PixelX(c) = _Plot.GetPixelPointX(CellLeft(c))
                Next
                PixelX(c2 + 1) = _Plot.GetPixelPointX(Math.Min(CellRight(c2), _Plot.ExtentUsed.MaxX))

                ReDim PixelY(_nrows)
                ' Rows grow downward, so the top edge of r1 is clamped to the view's MaxY and the
                ' bottom edge of r2 to its MinY.
                PixelY(r1) = _Plot.GetPixelPointY(Math.Min(CellTop(r1), _Plot.ExtentUsed.MaxY))
                For r As Integer = (r1 + 1) To r2
                    PixelY(r) = _Plot.GetPixelPointY(CellTop(r))
                Next
                PixelY(r2 + 1) = _Plot.GetPixelPointY(Math.Max(CellBottom(r2), _Plot.ExtentUsed.MinY))

                Dim scale As Single
                Dim bias As Single
                Dim V As Byte

                If _Range = 0.0! Then
                    scale = 0.0!
                    bias = 200
                Else
                    scale = 200.0! / _Range
                    bias = 0.0!
                End If

                Dim b As SolidBrush = Nothing
                ' A new brush is made only when a cell's value differs from the last one drawn, so
                ' runs of equal values reuse one brush. The previous brush is disposed before it
                ' is replaced.
                Dim lastValue As Single = Single.MaxValue
                For r As Integer = r1 To r2
                    For c As Integer = c1 To c2
                        If _Matrix(c, r) <> _NoDataValue Then
                            If _Matrix(c, r) <> lastValue Then
                                lastValue = _Matrix(c, r)
                                ' Translate matrix value to new grayscale
                                V = CInt((lastValue - _Minimum) * scale + bias)
                                If b IsNot Nothing Then b.Dispose()
                                b = New SolidBrush(Color.FromArgb(255, V, V, V))
                            End If
                            ' Width and height are differences of neighbouring edges, so adjacent
                            ' rectangles meet without gaps or overlaps.
                            g.FillRectangle(b, PixelX(c), PixelY(r), PixelX(c + 1) - PixelX(c), PixelY(r + 1) - PixelY(r))
                        End If
                    Next
                Next
                If b IsNot Nothing Then b.Dispose()

                ' Draw the polygon boundaries after the grid is finished    
                If Not _BoundaryPolygon Is Nothing Then
                    For Each prt As GPolygonPart In _BoundaryPolygon.Parts
                        For Each sgt As GSegment In prt.Segments
                            ' Segments outside the view are skipped. Visible ones are rasterised
                            ' with the same DrawLine that DrawLines uses, so the outline shows the
                            ' cells an edit along that boundary would touch.
                            If _Plot.ExtentUsed.Intersects(sgt.Extent) Then
                                Dim Cell As List(Of GridPoint) = DrawLine(sgt)
                                For Each gp As GridPoint In Cell
                                    ' Boundary cells are outlined 2 pixels inside the cell, so the
                                    ' outline sits within the cell fill. Only the visible cells
                                    ' have pixel edges.
                                    If gp.Col >= c1 And gp.Col <= c2 And gp.Row >= r1 And gp.Row <= r2 Then
                                        g.DrawRectangle(Pens.Purple, PixelX(gp.Col) + 2, PixelY(gp.Row) + 2, PixelX(gp.Col + 1) - PixelX(gp.Col) - 4, PixelY(gp.Row + 1) - PixelY(gp.Row) - 4)
                                    End If
                                Next
                            End If
                        Next
                    Next prt

                End If
            End If

            ' Draw a box and the cell value around the selected cell if it is within the current limits of the drawing screen
            If _SelectedCell.Col > 0 And _SelectedCell.Row > 0 Then
                ' Shown only for a positive column and row; SelectShapes stores -1 for a miss. The
                ' box is sized from the full cell size times the scale, not from the clamped edge
                ' arrays. The label reads like c12r7 followed by the value to three decimals.
                Dim xPixel As Integer = _Plot.GetPixelPointX(CellLeft(_SelectedCell.Col))
                Dim yPixel As Integer = _Plot.GetPixelPointY(CellTop(_SelectedCell.Row))

                Dim w As Integer = _CellSize * _Plot.GetPixelScaleX
                Dim h As Integer = _CellSize * _Plot.GetPixelScaleY
                g.DrawRectangle(Pens.Aqua, xPixel, yPixel, w, h)
                ' write cell value
                Dim myfont As New Font("Arial", 12, FontStyle.Regular, GraphicsUnit.Point)
                Dim msg As String = ""
                msg &= "c" & _SelectedCell.Col.ToString & "r" & _SelectedCell.Row.ToString & " "
                msg &= Format(_Matrix(_SelectedCell.Col, _SelectedCell.Row), "0.000")
                g.DrawString(msg, myfont, Brushes.Violet, xPixel, yPixel)
                myfont.Dispose()
            End If
        End If
    End Sub

    Public Overrides Sub PlotSymbol(ByVal g As System.Drawing.Graphics, ByVal rectangle As System.Drawing.Rectangle)

    End Sub


    ''' <summary>
    ''' Hit-tests a map point against the grid. A point inside selects its cell and returns 1. Any
    ''' other point sets the selection to -1/-1 and returns 0.
    ''' </summary>
    Public Overrides Function SelectShapes(ByVal g As Graphics, ByVal point As IGPoint) As Integer
        Dim c As Integer = Col(point.X)
        Dim r As Integer = Row(point.Y)

        If RowColInRange(c, r) Then
            _SelectedCell.Row = r
            _SelectedCell.Col = c
            Return 1
        Else
            _SelectedCell.Row = -1
            _SelectedCell.Col = -1
            Return 0
        End If

    End Function

    ''' <summary>
    ''' Floors the distance from the left edge in cells: x 1025 with left edge 1000 and cell size 10
    ''' gives column 2. Points left of the grid give negative indices and points right of it give
    ''' ncols or more, so callers range-check.
    ''' </summary>
    Private Function Col(ByVal x As Double) As Integer
        Return Int((x - Extent.MinX) / _CellSize)
    End Function

    ''' <summary>
    ''' Counts rows downward from the top edge: with top 2030 and cell size 10, y 2027 is row 0 and
    ''' y 2005 is row 2. A point exactly on a row boundary belongs to the row below it, so y 2020 is
    ''' row 1.
    ''' </summary>
    Private Function Row(ByVal y As Double) As Integer
        Return Int((Extent.MaxY - y) / _CellSize)
    End Function

    ''' <summary>
    ''' The centre lies half a cell right of the left edge and half a cell below the top edge. It is
    ''' the point at which segment Z values are sampled.
    ''' </summary>
    Public Function CellCenter(ByVal c As Integer, ByVal r As Integer) As IGPoint
        Return GFactory.CreatePoint(CellLeft(c) + _CellSize * 0.5, CellTop(r) - _CellSize * 0.5)
    End Function

    ''' <summary>
    ''' CellLeft, CellRight, CellTop and CellBottom invert Col and Row. They accept indices outside
    ''' the grid and simply extrapolate.
    ''' </summary>
    Public Function CellLeft(ByVal c As Integer) As Double
        Return _xllCorner + _CellSize * c
    End Function

    Public Function CellRight(ByVal c As Integer) As Double
        Return _xllCorner + _CellSize * (c + 1)
    End Function

    ''' <summary>
    ''' Rows count from the top, so the top of row r lies nrows - r cells above the lower-left
    ''' corner. With 3 rows, cell size 10 and yll 2000, row 0 spans 2020 to 2030 and CellBottom(2)
    ''' is 2000.
    ''' </summary>
    Public Function CellTop(ByVal r As Integer) As Double
        Return _yllCorner + _CellSize * (_nrows - r)
    End Function

    Public Function CellBottom(ByVal r As Integer) As Double
        Return _yllCorner + _CellSize * (_nrows - r - 1)
    End Function

    ''' <summary>
    ''' Converts the map point to a column and row and passes them to the index overload, which
    ''' ignores cells off the grid.
    ''' </summary>
    Public Sub SetCell(ByVal Point As IGPoint, ByVal value As Single)
        Dim c As Integer = Col(Point.X)
        Dim r As Integer = Row(Point.Y)
        SetCell(c, r, value)
    End Sub

    ''' <summary>
    ''' True for 0 to nrows-1. Negative rows return False explicitly, and rows at or beyond nrows
    ''' fall through to the function's default False.
    ''' </summary>
    Public Function RowInRange(ByVal r As Integer) As Boolean
        If r < 0 Then Return False
        If r < _nrows Then Return True
    End Function

    Public Function RowColInRange(ByVal c As Integer, ByVal r As Integer) As Boolean
        If c < 0 Then Return False
        If c >= _ncols Then Return False
        If r < 0 Then Return False
        If r >= _nrows Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Central edit rule for the drawing and fill methods. Off-grid cells are ignored, and under
    ''' PreserveNoData a no-data cell is not changed. Otherwise OverWriteExisting always writes,
    ''' BiasHigher writes only a larger value and BiasLower only a smaller one; for an existing 5,
    ''' BiasHigher ignores 3 but takes 8. Under OverWriteExisting a write of an equal value still
    ''' counts. Returns True only when the cell was written, and callers add these up as their
    ''' change counts.
    ''' </summary>
    Public Function SetCell(ByVal c As Integer, ByVal r As Integer, ByVal value As Single) As Boolean
        Dim v As Single
        Dim Answer As Boolean = False

        If RowColInRange(c, r) Then
            v = _Matrix(c, r)
            If _DrawNoDataMode = enumDrawNoDataMode.PreserveNoData AndAlso v = _NoDataValue Then
                Answer = False
            ElseIf _DrawBiasMode = enumDrawBiasMode.OverWriteExisting Then
                _Matrix(c, r) = value
                Answer = True
            ElseIf _DrawBiasMode = enumDrawBiasMode.BiasHigher Then
                If value > v Then
                    _Matrix(c, r) = value
                    Answer = True
                End If
            Else
                If value < v Then
                    _Matrix(c, r) = value
                    Answer = True
                End If
            End If
        Else
            Answer = False
        End If

        ' A successful write marks the cell in the edit buffer, when one exists, and flags the
        ' statistics for recomputation.
        If Answer Then
            If Not (_CellBuffer Is Nothing) Then _CellBuffer(c, r) = enumCellBuffer.Edge
            _ResetParameters = True
        End If
        Return Answer
    End Function

    ''' <summary>
    ''' Sets every cell to one value without consulting the bias mode. With PreserveNoData only data
    ''' cells change, and the return is the data-cell count taken before the write. Otherwise every
    ''' cell is written, no-data cells included, and the return is the full cell count.
    ''' </summary>
    Public Function SetAllCells(ByVal value As Single, ByVal mode As enumDrawNoDataMode) As Integer
        If mode = enumDrawNoDataMode.PreserveNoData Then
            If _ResetParameters Then ComputeParameters()
            For r As Integer = 0 To _nrows - 1
                For c As Integer = 0 To _ncols - 1
                    If _Matrix(c, r) <> _NoDataValue Then _Matrix(c, r) = value
                Next
            Next
            _ResetParameters = True
            Return _nDataCells
        Else
            For r As Integer = 0 To _nrows - 1
                For c As Integer = 0 To _ncols - 1
                    _Matrix(c, r) = value
                Next
            Next
            _ResetParameters = True
            Return _nrows * _ncols
        End If

    End Function

    ''' <summary>
    ''' Turns a map extent into the inclusive column and row ranges it covers, clamped only on the
    ''' side that can overflow. The extent's top gives the first row because rows count downward.
    ''' For an extent wholly outside the grid, the start can end up past the end, and loops over
    ''' that range then run zero times.
    ''' </summary>
    Public Sub RowColExtents(ByVal extent As GExtent, ByRef startCol As Integer, _
                 ByRef endCol As Integer, ByRef startRow As Integer, ByRef endRow As Integer)
        startCol = Col(extent.MinX)
        If startCol < 0 Then startCol = 0
        endCol = Col(extent.MaxX)
        If endCol > _ncols - 1 Then endCol = _ncols - 1
        startRow = Row(extent.MaxY)
        If startRow < 0 Then startRow = 0
        endRow = Row(extent.MinY)
        If endRow > _nrows - 1 Then endRow = _nrows - 1
    End Sub

    ''' <summary>
    ''' One 0/1 flag per grid column; 1 means the cell is inside the current fill.
    ''' </summary>
    Private Function FillPolygon_CreateExpandedRow() As Integer()
        Dim expandedRow(_ncols - 1) As Integer
        Return expandedRow
    End Function

    ''' <summary>
    ''' Scratch flag rows for the row above, the current row and the row below. Together they let a
    ''' 3x3 stencil be evaluated while sweeping down the grid.
    ''' </summary>
    Private Structure PrevCurNextRows
        Dim prev_row() As Integer
        Dim cur_row() As Integer
        Dim next_row() As Integer
    End Structure


    Private Function FillPolygon_CreateExpandedRowPCN() As PrevCurNextRows
        Dim rows As New PrevCurNextRows
        rows.prev_row = FillPolygon_CreateExpandedRow()
        rows.cur_row = FillPolygon_CreateExpandedRow()
        rows.next_row = FillPolygon_CreateExpandedRow()
        Return rows
    End Function

    Private Function FillPolygon_CreateExpandedRowValues() As Single()
        Dim expandedRow(_ncols - 1) As Single
        Return expandedRow
    End Function

    ''' <summary>
    ''' The same three-row window holding fixed cell values. Single.MinValue means the cell has no
    ''' fixed value.
    ''' </summary>
    Private Structure PrevCurNextRowValues
        Dim prev_row() As Single
        Dim cur_row() As Single
        Dim next_row() As Single
    End Structure

    Private Function FillPolygon_CreateExpandedRowValuesPCN() As PrevCurNextRowValues
        Dim rows As New PrevCurNextRowValues
        rows.prev_row = FillPolygon_CreateExpandedRowValues()
        rows.cur_row = FillPolygon_CreateExpandedRowValues()
        rows.next_row = FillPolygon_CreateExpandedRowValues()
        Return rows
    End Function

    ''' <summary>
    ''' Resets flags to 0 only between startCol and endcol; entries outside that span keep what they
    ''' held.
    ''' </summary>
    Private Sub FillPolygon_ClearRow(ByVal ExpandedRow() As Integer, ByVal startCol As Integer, ByVal endcol As Integer)
        For c As Integer = startCol To endcol
            ExpandedRow(c) = 0
        Next
    End Sub

    ''' <summary>
    ''' Expands a row's fill list, read as consecutive (first column, last column) pairs, so the
    ''' list needs an even number of entries. Spans are clipped to the grid width, and spans wholly
    ''' outside it are dropped; only startCol to endcol is cleared first, so flags outside that
    ''' window can be set. Only cells switching from 0 to 1 are counted, so overlaps count once:
    ''' pairs (2,4) and (3,6) set columns 2 to 6 and return 5. A row with no list gives 0.
    ''' </summary>
    Private Function FillPolygon_ExpandRow(ByVal ExpandedRow() As Integer, ByVal RowFillData As List(Of Integer), ByVal startCol As Integer, ByVal endcol As Integer) As Integer
        Dim ExpandedFirstFillCell As Integer
        Dim ExpandedLastFillCell As Integer
        Dim Cells As Integer = 0
        Dim Count As Integer

        ' Set the output ExpandedRow to all zeroes (the true no data value for integers).
        For c As Integer = startCol To endcol
            ExpandedRow(c) = 0
        Next

        If RowFillData Is Nothing Then Return 0 ' No cells to expand so just return 0

        For Index As Integer = 0 To RowFillData.Count - 1 Step 2
            ExpandedFirstFillCell = RowFillData(Index)
            ExpandedLastFillCell = RowFillData(Index + 1)

            If ExpandedFirstFillCell < _ncols AndAlso ExpandedLastFillCell > -1 Then
                If ExpandedFirstFillCell < 0 Then ExpandedFirstFillCell = 0
                If ExpandedLastFillCell > _ncols - 1 Then ExpandedLastFillCell = _ncols - 1

                For Count = ExpandedFirstFillCell To ExpandedLastFillCell
                    If ExpandedRow(Count) = 0 Then
                        ExpandedRow(Count) = 1
                        Cells += 1
                    End If

                Next Count
            End If
        Next Index
        Return Cells

    End Function

    ''' <summary>
    ''' Intersects two row-span masks. For each row, both masks are expanded to flags, columns
    ''' flagged in both are collected, and runs of adjacent columns are written back as (first,
    ''' last) pairs. A row that is empty in either mask stays Nothing in the output.
    ''' </summary>
    Public Function FillPolygon_IntersectFillData(ByVal m1 As GridPoylgonFillData, ByVal m2 As GridPoylgonFillData) As GridPoylgonFillData
        Dim Output As New GridPoylgonFillData(_nrows)
        ' Create expanded rows for both masks.
        Dim ExpandedRow1() As Integer = FillPolygon_CreateExpandedRow()
        Dim ExpandedRow2() As Integer = FillPolygon_CreateExpandedRow()

        Dim inCellCount1 As Integer
        Dim inCellCount2 As Integer

        For r As Integer = 0 To _nrows - 1
            ' Step 1: Set each expanded row to all zeros (cell not in output grid mask) 
            '         or to ones (cell in mask).
            inCellCount1 = FillPolygon_ExpandRow(ExpandedRow1, m1.row_Fill(r), 0, _ncols - 1)
            inCellCount2 = FillPolygon_ExpandRow(ExpandedRow2, m2.row_Fill(r), 0, _ncols - 1)

            ' Step 2: If both rows are not empty then go through each row cell by cell, comparing both
            '         expanded rows. If a cell is not in the output grid mask for EITHER of the rows
            '         then it does not get set to the mask in the output. At the end the ExpandedRow
            '         only contains ones for cells that are flagged as ones in BOTH input rows.
            If inCellCount1 > 0 And inCellCount2 > 0 Then
                For c As Integer = 0 To _ncols - 1
                    If ExpandedRow1(c) = 1 And ExpandedRow2(c) = 1 Then
                        ' Intersection of grid masks, so this cell is turned on in the intersection output.
                        If Output.row_Fill(r) Is Nothing Then Output.row_Fill(r) = New List(Of Integer)
                        With Output.row_Fill(r)
                            ' Extends the last pair when this column directly follows it, and
                            ' otherwise opens a new pair; columns 3, 4, 5 and 8 give (3,5) and
                            ' (8,8).
                            If .Count > 0 AndAlso .Item(.Count - 1) = c - 1 Then
                                .Item(.Count - 1) = c
                            Else
                                .Add(c)
                                .Add(c)
                            End If
                        End With
                    End If
                Next
            End If
        Next

        Return Output
    End Function


    ''' <summary>
    ''' Sets the span to Single.MinValue, the marker for no fixed value.
    ''' </summary>
    Private Sub FillPolygon_ClearRowValues(ByVal ExpandedRowValues() As Single, ByVal startCol As Integer, ByVal endcol As Integer)
        For c As Integer = startCol To endcol
            ExpandedRowValues(c) = Single.MinValue
        Next
    End Sub


    ''' <summary>
    ''' Expands a row's perimeter cells into a per-column value array. The two lists are parallel,
    ''' with the column and the value at the same index. Every column in the span is reset to
    ''' Single.MinValue first, and perimeter columns outside the span are skipped. Returns how many
    ''' perimeter cells landed in the span.
    ''' </summary>
    Private Function Fillpolygon_ExpandRowPerimeter(ByVal ExpandedRowValues() As Single, _
                    ByVal row_PerimeterCol As List(Of Integer), ByVal row_PerimeterValue As List(Of Single), _
                    ByVal startCol As Integer, ByVal endcol As Integer) As Integer

        For c As Integer = startCol To endcol
            ExpandedRowValues(c) = Single.MinValue
        Next

        If row_PerimeterCol Is Nothing Then Return 0 ' No cells to expand so just return 0

        Dim Count As Integer = 0
        Dim column As Integer
        For Index As Integer = 0 To row_PerimeterCol.Count - 1
            column = row_PerimeterCol(Index)
            If column >= startCol AndAlso column <= endcol Then
                ExpandedRowValues(column) = row_PerimeterValue(Index)
                Count += 1
            End If
        Next
        Return Count
    End Function

    ''' <summary>
    ''' Loads the fixed-value window for row r and its two neighbours. With UseMatrixSetValues the
    ''' grid's current values are the fixed values, with no-data becoming Single.MinValue. Otherwise
    ''' the perimeter values that FillPolygon_RowData recorded in rowData are used. Rows beyond the
    ''' top or bottom edge are cleared, so they supply no fixed values.
    ''' </summary>
    Private Sub FillPolygon_SetFixedRowValues(ByVal r As Integer, ByVal UseMatrixSetValues As Boolean, ByVal fixed As PrevCurNextRowValues, _
                        ByVal rowData As GridPoylgonFillData, ByVal startCol As Integer, ByVal endCol As Integer)
        ' Get the ValueFixed for the previous, current, and next rows.
        ' ValueFixed of earlier rows will have already been computed
        ' at the time of execution.

        If UseMatrixSetValues Then
            For c As Integer = startCol To endCol
                ' Get the previous grid rows
                If r > 0 AndAlso _Matrix(c, r - 1) <> _NoDataValue Then
                    fixed.prev_row(c) = _Matrix(c, r - 1)
                Else
                    fixed.prev_row(c) = Single.MinValue
                End If

                ' Get the current grid row.
                If _Matrix(c, r) <> _NoDataValue Then
                    fixed.cur_row(c) = _Matrix(c, r)
                Else
                    fixed.cur_row(c) = Single.MinValue
                End If

                ' Get the next grid cell.
                If r < _nrows - 1 AndAlso _Matrix(c, r + 1) <> _NoDataValue Then
                    fixed.next_row(c) = _Matrix(c, r + 1)
                Else
                    fixed.next_row(c) = Single.MinValue
                End If
            Next

        Else
            If r > 0 Then
                Fillpolygon_ExpandRowPerimeter(fixed.prev_row, rowData.row_PerimeterCol(r - 1), rowData.row_PerimeterValue(r - 1), startCol, endCol)
            Else
                FillPolygon_ClearRowValues(fixed.prev_row, startCol, endCol)
            End If

            Fillpolygon_ExpandRowPerimeter(fixed.cur_row, rowData.row_PerimeterCol(r), rowData.row_PerimeterValue(r), startCol, endCol)

            If r < _nrows - 1 Then
                Fillpolygon_ExpandRowPerimeter(fixed.next_row, rowData.row_PerimeterCol(r + 1), rowData.row_PerimeterValue(r + 1), startCol, endCol)
            Else
                FillPolygon_ClearRowValues(fixed.next_row, startCol, endCol)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Fills without a mask.
    ''' </summary>
    Public Function FillPolygon(ByVal polygon As GPolygon, ByVal fillValue As Single) As Integer
        Return FillPolygon(polygon, fillValue, Nothing)
    End Function

    ''' <summary>
    ''' Sets each cell inside the polygon to fillValue through SetCell, within the polygon's row and
    ''' column ranges and, when a mask is given, only where the mask also covers the cell. Rows with
    ''' no fill cells are skipped before the mask is expanded. Returns how many cells SetCell
    ''' reported as written.
    ''' </summary>
    Public Function FillPolygon(ByVal polygon As GPolygon, ByVal fillValue As Single, ByVal MaskRowData As GridPoylgonFillData) As Integer
        Dim c1, c2, r1, r2 As Integer
        Dim FillCells As Integer
        Dim Cells As Integer = 0 ' This is the total number of filled cells that are changed from their original value
        Dim ExpandedRow() As Integer
        Dim RowData As GridPoylgonFillData
        Dim c As Integer

        RowColExtents(polygon.Extent, c1, c2, r1, r2)
        RowData = FillPolygon_RowData(polygon)

        ' Set the values for the grid matrix for each row at a time
        ExpandedRow = FillPolygon_CreateExpandedRow()
        Dim UsingMask As Boolean = Not (MaskRowData Is Nothing)

        Dim ExpandedRowMask() As Integer = FillPolygon_CreateExpandedRow()
        For r As Integer = r1 To r2
            FillCells = FillPolygon_ExpandRow(ExpandedRow, RowData.row_Fill(r), c1, c2)

            ' Add the row of data to the grid if it contains some fill cells
            If FillCells > 0 Then
                If UsingMask Then FillPolygon_ExpandRow(ExpandedRowMask, MaskRowData.row_Fill(r), c1, c2)

                For c = c1 To c2
                    ' Mask flags are expanded only for rows that have fill cells, which is the
                    ' only place they are read.
                    If UsingMask And ExpandedRowMask(c) = 0 Then
                        ' cannot fill cells not contained in the mask
                        GoTo SkipCellFill
                    End If
                    If ExpandedRow(c) = 1 Then
                        ' Full cell value with the fillvalue if not already set to the same fill value.
                        If SetCell(c, r, fillValue) Then Cells += 1

                    End If
SkipCellFill:
                Next
            End If
        Next

        Return Cells
    End Function

    ''' <summary>
    ''' Builds the scan-line description of a polygon for the fill routines. For each part it walks
    ''' the boundary as grid cells and records a column in a row's list wherever the boundary moves
    ''' into that row, adding an extra entry at local peaks and troughs. It then adds each boundary
    ''' cell as its own (c,c) pair unless the column is already listed, records a perimeter value
    ''' for each boundary cell from the segment's Z at the cell centre, and finally sorts each row.
    ''' </summary>
    Public Function FillPolygon_RowData(ByVal polygon As GPolygon) As GridPoylgonFillData
        Dim output As New GridPoylgonFillData(_nrows)
        Dim PrevIndexC, curIndexC As Integer

        For Each prt As GPolygonPart In polygon.Parts
            Dim Perimeter As New List(Of GridPoint)

            For Each sgt As GSegment In prt.Segments


                Dim Cell As List(Of GridPoint) = DrawLine(sgt)

                ' Remove any cells created from zero length lines
                ' that are created for invalid lines and segments

                If Cell.Count = 1 Then
                    ' Do not add this cell to the perimeter list
                Else
                    ' Skip segments whose start and end cells are on the same row.
                    Dim StartCell As GridPoint = Cell(0)
                    Dim EndCell As GridPoint = Cell(Cell.Count - 1)

                    If StartCell.Row <> EndCell.Row Then
                        ' Add the cells after the start cell to the perimeter
                        For t As Integer = 1 To Cell.Count - 1
                            ' The first cell is left out, since a segment's start cell repeats the
                            ' end cell of a segment that ends at the same point.
                            Perimeter.Add(Cell(t))
                        Next
                    End If
                End If
            Next sgt

            ' Determine the row fill data from the perimeter data
            For Index2 As Integer = 0 To Perimeter.Count - 1
                ' Treats the perimeter as a closed loop, so the pair (last cell, first cell) is
                ' checked too by wrapping curIndexC to 0.
                PrevIndexC = Index2  ' Index of previous perimeter cell
                curIndexC = Index2 + 1  ' Index of current perimeter cell
                If curIndexC > Perimeter.Count - 1 Then curIndexC = 0
                If Perimeter(curIndexC).Row = Perimeter(PrevIndexC).Row Then
                    'do nothing
                Else
                    ' A row change between consecutive boundary cells records the column of the
                    ' cell entered as a crossing for that row. Rows outside the grid are dropped.
                    Dim fillr As Integer = Perimeter(curIndexC).Row
                    Dim fillc As Integer = Perimeter(curIndexC).Col
                    If RowInRange(fillr) Then
                        If output.row_Fill(fillr) Is Nothing Then output.row_Fill(fillr) = New List(Of Integer)
                        output.row_Fill(fillr).Add(fillc)
                    End If

                    ' Walks backward from the previous cell, wrapping around the loop, past cells
                    ' in the same row, to find the last cell on a different row. That cell shows
                    ' whether the boundary reached the row from above or from below.
                    Dim PrevEndPoint As Integer = PrevIndexC - 1
                    For Index1 As Integer = 0 To Perimeter.Count - 1


                        If PrevEndPoint < 0 Then PrevEndPoint = Perimeter.Count - 1
                        If Perimeter(PrevIndexC).Row <> Perimeter(PrevEndPoint).Row Then
                            Exit For
                        End If
                        PrevEndPoint -= 1
                    Next

                    ' Check for a bump or dip at the boundary perimeter 
                    ' If so, then add another point to fill this line.
                    If (Math.Sign(Perimeter(PrevIndexC).Row - Perimeter(PrevEndPoint).Row) = Math.Sign(Perimeter(PrevIndexC).Row - Perimeter(curIndexC).Row)) Then
                        ' Fill the line at the perimeter to complete the bump or dip
                        fillr = Perimeter(PrevIndexC).Row
                        ' When the boundary arrives from and leaves toward the same side, the row
                        ' is a local peak or trough, so the previous cell's column is added as a
                        ' second entry. For a V whose tip sits in row 5, row 5 receives the tip
                        ' column twice, forming a one-cell span instead of a lone entry.
                        fillc = Perimeter(PrevIndexC).Col
                        If RowInRange(fillr) Then
                            If output.row_Fill(fillr) Is Nothing Then output.row_Fill(fillr) = New List(Of Integer)
                            output.row_Fill(fillr).Add(fillc)
                        End If
                    End If
                End If

            Next Index2

            ' Make a List for the Perimiter of the Polygon the contains the col, row, and value on the perimitre cells
            For Each sgt As GSegment In prt.Segments
                ' Second pass over the segments. It keeps every rasterised cell, including the
                ' single-cell and same-row segments skipped above, so boundary cells enter the
                ' fill lists and get a perimeter value.
                Dim Cell As List(Of GridPoint) = DrawLine(sgt)
                For Each gp As GridPoint In Cell
                    Dim r As Integer = gp.Row
                    Dim c As Integer = gp.Col
                    If RowColInRange(c, r) Then
                        If output.row_Fill(r) Is Nothing Then output.row_Fill(r) = New List(Of Integer)
                        ' A boundary cell is added as a one-cell span (c,c) only when its column
                        ' is not in the row's list yet.
                        If Not (output.row_Fill(r).Contains(gp.Col)) Then
                            output.row_Fill(r).Add(gp.Col)
                            output.row_Fill(r).Add(gp.Col)
                        End If

                        ' Add unique points that correspond to the perimeter of the polygon
                        Dim i As Integer
                        If output.row_PerimeterCol(r) Is Nothing Then
                            output.row_PerimeterCol(r) = New List(Of Integer)
                            output.row_PerimeterValue(r) = New List(Of Single)
                        End If
                        ' Each cell keeps one perimeter value. When several segments cross it,
                        ' DrawBiasMode combines their values: keep the larger, keep the smaller,
                        ' or take the latest.
                        i = output.row_PerimeterCol(r).IndexOf(c)
                        If i = -1 Then
                            output.row_PerimeterCol(r).Add(c)
                            Dim t As Single = sgt.Z(CellCenter(c, r), True)
                            output.row_PerimeterValue(r).Add(t)
                        Else
                            Dim t As Single = sgt.Z(CellCenter(c, r), True)
                            If _DrawBiasMode = enumDrawBiasMode.BiasHigher Then
                                If t > output.row_PerimeterValue(r).Item(i) Then output.row_PerimeterValue(r).Item(i) = t
                            ElseIf _DrawBiasMode = enumDrawBiasMode.BiasLower Then
                                If t < output.row_PerimeterValue(r).Item(i) Then output.row_PerimeterValue(r).Item(i) = t
                            ElseIf _DrawBiasMode = enumDrawBiasMode.OverWriteExisting Then
                                output.row_PerimeterValue(r).Item(i) = t
                            End If

                        End If
                    End If

                Next
            Next sgt
        Next prt

        ' Sorting puts crossings and one-cell pairs into ascending order, which
        ' FillPolygon_ExpandRow then reads as consecutive (first, last) pairs.
        For r As Integer = 0 To _nrows - 1
            If output.row_Fill(r) IsNot Nothing Then
                output.row_Fill(r).Sort()
            End If
        Next

        Return output
    End Function

    ''' <summary>
    ''' Subtracts another float grid of the same size and row order from this one, reading it one
    ''' row at a time. Its cells are compared with this grid's no-data marker, and no data in either
    ''' grid gives no data. A strictly larger cell keeps the difference, and any cell not larger
    ''' than the other becomes no data: 12 minus 5 gives 7, while 5 minus 5 and 5 minus 8 both give
    ''' no data.
    ''' </summary>
    Public Sub SubtractGrid(ByVal fltFilename As String)
        If File.Exists(fltFilename) Then
            Dim fs As FileStream = New FileStream(fltFilename, FileMode.Open)
            Dim reader As BinaryReader = New BinaryReader(fs)
            Dim values(_ncols - 1) As Single

            For r As Integer = 0 To _nrows - 1
                Dim bytes() As Byte = reader.ReadBytes(_ncols * 4)
                Dim index As Integer = 0
                For c As Integer = 0 To _ncols - 1
                    values(c) = BitConverter.ToSingle(bytes, index)
                    index += 4
                    If values(c) = _NoDataValue Then
                        _Matrix(c, r) = _NoDataValue
                    ElseIf _Matrix(c, r) = _NoDataValue Then
                        ' no data cells stay no data
                    ElseIf _Matrix(c, r) > values(c) Then
                        _Matrix(c, r) = _Matrix(c, r) - values(c)
                    Else
                        _Matrix(c, r) = _NoDataValue
                    End If
                Next
            Next

            reader.Close()
            fs.Close()
            _ResetParameters = True
        End If
    End Sub

    ''' <summary>
    ''' Rasterises a segment from its start point to its end point.
    ''' </summary>
    Private Function DrawLine(ByVal segment As GSegment) As List(Of GridPoint)
        Return DrawLine(segment.StartPoint, segment.EndPoint)
    End Function

    ''' <summary>
    ''' Lists the cells a straight line passes through, in order, from the start cell to the end
    ''' cell inclusive. Purely vertical or horizontal cell runs are stepped directly. Otherwise it
    ''' moves one cell at a time: tRow and tCol are the fractions of the line at which it reaches
    ''' the next horizontal and next vertical cell edge, and it crosses whichever comes first; once
    ''' one index reaches its end, only the other moves. Each step changes a single index, so
    ''' consecutive cells share a side. Cells may lie off the grid, so callers range-check.
    ''' </summary>
    Private Function DrawLine(ByVal StartPoint As IGPoint, ByVal EndPoint As IGPoint) As List(Of GridPoint)
        Dim cells As New List(Of GridPoint)
        Dim startRow As Integer = Row(StartPoint.Y)
        Dim startCol As Integer = Col(StartPoint.X)
        Dim endRow As Integer = Row(EndPoint.Y)
        Dim endCol As Integer = Col(EndPoint.X)
        Dim dCol As Integer = endCol - startCol
        Dim dRow As Integer = endRow - startRow
        Dim dx As Double = EndPoint.X - StartPoint.X
        Dim dy As Double = EndPoint.Y - StartPoint.Y

        If dCol = 0 And dRow = 0 Then
            cells.Add(New GridPoint(startCol, startRow))
        ElseIf dCol = 0 Then
            For r As Integer = startRow To endRow Step Math.Sign(dRow)
                cells.Add(New GridPoint(startCol, r))
            Next
        ElseIf dRow = 0 Then
            For c As Integer = startCol To endCol Step Math.Sign(dCol)
                cells.Add(New GridPoint(c, startRow))
            Next
        Else
            ' Step from cell to cell, crossing whichever cell edge the segment reaches first
            Dim tRow, tCol As Double
            Dim c As Integer = startCol
            Dim r As Integer = startRow
            cells.Add(New GridPoint(c, r))
            If dCol > 0 Then
                If dRow > 0 Then
                    ' Example: cell size 10 and grid top 100, with a line from (5,95) to (25,75).
                    ' It runs from cell (0,0) to (2,2). At the first corner tRow and tCol are both
                    ' 0.25 and the tie goes to the column, giving (0,0), (1,0), (1,1), (2,1) and
                    ' (2,2).
                    Do Until c = endCol And r = endRow
                        ' Row numbers grow downward, so moving to a larger row crosses the cell's
                        ' bottom edge. Here dy is negative, so the ratio stays positive.
                        tRow = (CellBottom(r) - StartPoint.Y) / dy
                        tCol = (CellRight(c) - StartPoint.X) / dx
                        If tRow < tCol And r < endRow Or c = endCol Then
                            r += 1
                        Else
                            c += 1
                        End If
                        cells.Add(New GridPoint(c, r))
                    Loop
                Else
                    Do Until c = endCol And r = endRow
                        ' Moving up a row crosses the cell's top edge.
                        tRow = (CellTop(r) - StartPoint.Y) / dy
                        tCol = (CellRight(c) - StartPoint.X) / dx
                        If tRow < tCol And r > endRow Or c = endCol Then
                            r -= 1
                        Else
                            c += 1
                        End If
                        cells.Add(New GridPoint(c, r))
                    Loop
                End If
            Else
                If dRow > 0 Then
                    Do Until c = endCol And r = endRow
                        tRow = (CellBottom(r) - StartPoint.Y) / dy
                        ' Moving left crosses the cell's left edge. Here dx is negative, so the
                        ' ratio stays positive.
                        tCol = (CellLeft(c) - StartPoint.X) / dx
                        If tRow < tCol And r < endRow Or c = endCol Then
                            r += 1
                        Else
                            c -= 1
                        End If
                        cells.Add(New GridPoint(c, r))
                    Loop
                Else
                    Do Until c = endCol And r = endRow
                        tRow = (CellTop(r) - StartPoint.Y) / dy
                        tCol = (CellLeft(c) - StartPoint.X) / dx
                        If tRow < tCol And r > endRow Or c = endCol Then
                            r -= 1
                        Else
                            c -= 1
                        End If
                        cells.Add(New GridPoint(c, r))
                    Loop
                End If
            End If
        End If
        Return cells
    End Function

    ''' <summary>
    ''' Alternative rasteriser using integer stepping: one step per cell along the longer axis, with
    ''' a diagonal step whenever the error term drops below zero, so consecutive cells may touch
    ''' only at a corner. For a run of 5 columns and 2 rows the steps are straight, diagonal,
    ''' straight, diagonal, straight, listing 6 cells.
    ''' </summary>
    Private Function DrawLine_VectorToRasterImageStyle(ByVal StartPoint As IGPoint, ByVal EndPoint As IGPoint) As List(Of GridPoint)
        Dim cells As New List(Of GridPoint)
        Dim startRow As Integer = Row(StartPoint.Y)
        Dim startCol As Integer = Col(StartPoint.X)
        Dim endRow As Integer = Row(EndPoint.Y)
        Dim endCol As Integer = Col(EndPoint.X)
        Dim dCol As Integer = endCol - startCol
        Dim dRow As Integer = endRow - startRow

        If dCol = 0 And dRow = 0 Then
            cells.Add(New GridPoint(startCol, startRow))
        Else
            Dim absCol As Integer = Math.Abs(dCol)
            Dim absRow As Integer = Math.Abs(dRow)
            Dim signCol As Integer = Math.Sign(dCol)
            Dim signRow As Integer = Math.Sign(dRow)
            Dim straightCol, straightRow, diagonalCol, diagonalRow As Integer
            Dim shortLength, longLength As Integer

            If absCol > absRow Then
                straightCol = signCol
                straightRow = 0
                diagonalCol = signCol
                diagonalRow = signRow
                shortLength = absRow
                longLength = absCol
            Else
                straightCol = 0
                straightRow = signRow
                diagonalCol = signCol
                diagonalRow = signRow
                shortLength = absCol
                longLength = absRow
            End If

            Dim c As Integer = startCol
            Dim r As Integer = startRow
            cells.Add(New GridPoint(c, r))
            Dim errorTerm As Integer = longLength \ 2
            For stepIndex As Integer = 1 To longLength
                errorTerm -= shortLength
                If errorTerm < 0 Then
                    errorTerm += longLength
                    c += diagonalCol
                    r += diagonalRow
                Else
                    c += straightCol
                    r += straightRow
                End If
                cells.Add(New GridPoint(c, r))
            Next
        End If
        Return cells
    End Function

    ''' <summary>
    ''' Burns the boundary of each polygon in the layer into the grid and totals the cells changed.
    ''' </summary>
    Public Function DrawLines(ByVal layer As GPolygonLayer) As Integer
        Dim count As Integer = 0
        For Each shapeRow As GDataRowShape(Of GPolygon) In layer.DataTable.Rows
            count += DrawLines(shapeRow.Shape)
        Next
        Return count
    End Function

    ''' <summary>
    ''' Each rasterised cell gets the Z the segment gives at the cell centre, written through
    ''' SetCell so the no-data and bias modes apply. A cell shared by two segments is written twice
    ''' and can count twice.
    ''' </summary>
    Public Function DrawLines(ByVal polygon As GPolygon) As Integer
        Dim count As Integer = 0
        For Each prt As GPolygonPart In polygon.Parts
            For Each sgt As GSegment In prt.Segments
                Dim Cell As List(Of GridPoint) = DrawLine(sgt)
                For Each gp As GridPoint In Cell
                    Dim value As Single = sgt.Z(CellCenter(gp.Col, gp.Row), True)
                    If SetCell(gp.Col, gp.Row, value) Then count += 1
                Next
            Next sgt
        Next prt
        Return count
    End Function

    ''' <summary>
    ''' Burns each polyline in the layer into the grid and totals the cells changed.
    ''' </summary>
    Public Function DrawLines(ByVal layer As GPolylineLayer) As Integer
        Dim count As Integer = 0
        For Each shapeRow As GDataRowShape(Of GPolyline) In layer.DataTable.Rows
            count += DrawLines(shapeRow.Shape)
        Next
        Return count
    End Function

    ''' <summary>
    ''' Burns open polylines segment by segment, with the same per-cell Z sampling used for polygon
    ''' boundaries.
    ''' </summary>
    Public Function DrawLines(ByVal polyline As GPolyline) As Integer
        Dim count As Integer = 0
        For Each sgt As GSegment In polyline.Segments
            Dim Cell As List(Of GridPoint) = DrawLine(sgt)
            For Each gp As GridPoint In Cell
                Dim value As Single = sgt.Z(CellCenter(gp.Col, gp.Row), True)
                If SetCell(gp.Col, gp.Row, value) Then count += 1
            Next
        Next sgt
        Return count
    End Function

    ''' <summary>
    ''' Sets each data cell that has a no-data neighbour above, below, left or right to
    ''' perimeterValue; the grid's outer edge does not count as no data. Cells change during the
    ''' scan, so if perimeterValue equals the no-data marker, later cells see the new gaps.
    ''' </summary>
    Public Sub SetPerimeterCells(ByVal perimeterValue As Single)
        Dim isPerimeter As Boolean
        For r As Integer = 0 To _nrows - 1
            For c As Integer = 0 To _ncols - 1
                If _Matrix(c, r) <> _NoDataValue Then
                    ' A data cell next to a no data cell is on the perimeter
                    If r > 0 AndAlso _Matrix(c, r - 1) = _NoDataValue Then
                        isPerimeter = True
                    ElseIf c > 0 AndAlso _Matrix(c - 1, r) = _NoDataValue Then
                        isPerimeter = True
                    ElseIf c < _ncols - 1 AndAlso _Matrix(c + 1, r) = _NoDataValue Then
                        isPerimeter = True
                    ElseIf r < _nrows - 1 AndAlso _Matrix(c, r + 1) = _NoDataValue Then
                        isPerimeter = True
                    Else
                        isPerimeter = False
                    End If
                    If isPerimeter Then _Matrix(c, r) = perimeterValue
                End If
            Next
        Next
        _ResetParameters = True
    End Sub

    ''' <summary>
    ''' Role of a cell in the smoothing stencil: isFixed supplies a known value, isUnknown is solved
    ''' for, and isOutOfBounds is ignored.
    ''' </summary>
    Private Enum enumCellSmoothFillMode
        isUnknown = 0
        isFixed = 1
        isOutOfBounds = 2
    End Enum

    ''' <summary>
    ''' Checks in order: outside the column range, then a fixed value (anything other than
    ''' Single.MinValue), then a 1 in the fill flags. A cell with a fixed value counts as fixed even
    ''' when it is inside the fill.
    ''' </summary>
    Private Function SmoothFillCellMode(ByVal c As Integer, ByVal fill() As Integer, ByVal fixed() As Single) As enumCellSmoothFillMode
        If c < 0 Then
            Return enumCellSmoothFillMode.isOutOfBounds
        ElseIf c > _ncols - 1 Then
            Return enumCellSmoothFillMode.isOutOfBounds
        ElseIf fixed(c) <> Single.MinValue Then
            Return enumCellSmoothFillMode.isFixed
        ElseIf fill(c) = 1 Then
            Return enumCellSmoothFillMode.isUnknown
        Else
            Return enumCellSmoothFillMode.isOutOfBounds
        End If
    End Function

    ''' <summary>
    ''' A cell address plus a value; SameAs compares only the column and row.
    ''' </summary>
    Private Structure GridPoint
        Public Col As Integer
        Public Row As Integer
        Public Value As Single

        Public Sub New(ByVal c As Integer, ByVal r As Integer)
            Row = r
            Col = c
        End Sub

        Public Function SameAs(ByVal gp As GridPoint) As Boolean
            If Me.Col <> gp.Col Then Return False
            If Me.Row <> gp.Row Then Return False
            Return True
        End Function

    End Structure


    ''' <remarks>UseMatrixSetValues = True then the matrix values are used for the known values on the boundary
    ''' of the unknown cells and the polygon's Z values are ignored.</remarks>
    Public Function SmoothFillIn(ByVal polygon As GPolygon, ByVal Tolerance As Double, ByVal frmProgress As frmProgress, ByVal UseVirtualZeroBoundary As Boolean, ByVal UseMatrixSetValues As Boolean, ByVal maskRowData As GridPoylgonFillData) As Integer
        ' Fills each polygon part with a smooth surface. Boundary cells keep fixed values, which
        ' are the polygon's perimeter Z values or, with UseMatrixSetValues, the grid's current
        ' values. Each inside cell is solved to balance against its eight neighbours. For each
        ' part, one sweep counts unknowns, writes fixed cells and finds their range. Then it skips
        ' the part (no fixed cells), sets every unknown to the lowest fixed value (range below
        ' Tolerance), or builds and solves a sparse system. Returns the number of cells SetCell
        ' changed.
        Dim vector() As Double
        Dim xi() As Integer
        Dim bi() As Double
        Dim SparseSolver As MatrixSolutions.SparseSolver
        Dim UnknownCells As Integer
        Dim UnknownNeighbours As Integer
        Dim FixedCells As Integer
        Dim solution As MatrixSolutions.SparseSolverSolution
        Dim Cells As Integer = 0
        Dim c1, c2, r1, r2 As Integer
        Dim c, r As Integer
        Dim UsingMask As Boolean
        Dim UnknownCellList() As GridPoint
        Dim FillCellMode As enumCellSmoothFillMode
        Dim fill As PrevCurNextRows
        Dim maskU As PrevCurNextRows
        Dim row_UnknownUpDown As PrevCurNextRows
        Dim row_UnknownCellCountBefore() As Integer
        Dim fixed As PrevCurNextRowValues
        Dim UsableNeighbours As Integer
        Dim CellFillModePrev As enumCellSmoothFillMode
        Dim CellFillModeNext As enumCellSmoothFillMode
        Dim CellFillModePrevLeft As enumCellSmoothFillMode
        Dim CellFillModePrevRight As enumCellSmoothFillMode
        Dim CellFillModeCurrentLeft As enumCellSmoothFillMode
        Dim CellFillModeCurrentRight As enumCellSmoothFillMode
        Dim CellFillModeNextLeft As enumCellSmoothFillMode
        Dim CellFillModeNextRight As enumCellSmoothFillMode

        Dim NextEntryIndex As Integer
        Dim unknownOffset_prev As Integer
        Dim unknownOffset_current As Integer
        Dim unknownOffset_next As Integer

        ' With a mask, cells outside it are cleared from both the fill and the fixed rows, so they
        ' drop out of the system entirely.
        UsingMask = Not (maskRowData Is Nothing)

        ' Create rows that will flag the cells in a polygon within the grid that are at the polygon bounds
        ' and that must be filled to have the correct boundary condition.
        maskU = FillPolygon_CreateExpandedRowPCN()
        fill = FillPolygon_CreateExpandedRowPCN()
        fixed = FillPolygon_CreateExpandedRowValuesPCN()
        row_UnknownUpDown = FillPolygon_CreateExpandedRowPCN()
        ' For each row, how many unknowns come before it in the part's numbering. The matrix pass
        ' uses it so that each unknown gets the same index in all three rows of the window.
        row_UnknownCellCountBefore = New Integer(_nrows - 1) {}
        UnknownCellList = Nothing
        vector = Nothing
        xi = Nothing
        bi = Nothing
        SparseSolver = New MatrixSolutions.SparseSolver
        ' Each part is wrapped in a polygon of its own, so every part gets its own fill data and
        ' its own system.
        Dim polygon_part As New GPolygon

        Dim part As GPolygonPart
        Dim urd As GridPoylgonFillData

        Dim maxFixed As Single
        Dim minFixed As Single
        For PartIndex As Integer = 0 To polygon.Parts.Count - 1
            part = polygon.Parts(PartIndex)
            polygon_part.ClearParts()
            polygon_part.Add(part)
            RowColExtents(part.Extent, c1, c2, r1, r2)

            ' Ensure the cell search range covers all fills AND the boundary conditions necessary
            ' to properly fill the polygon.
            If UseMatrixSetValues Then
                ' When matrix values form the boundary, the search window grows by one cell on
                ' each side that is inside the grid, so the ring of existing cells around the
                ' polygon is read as fixed values.
                If c1 > 0 Then
                    c1 -= 1
                End If
                If c2 < _ncols - 1 Then
                    c2 += 1
                End If
                If r1 > 0 Then
                    r1 -= 1
                End If
                If r2 < _nrows - 1 Then
                    r2 += 1
                End If
            End If

            urd = FillPolygon_RowData(polygon_part)

            ' In order to properly execute the unknown fill routine,
            ' one must first construct a list of fixed value cells for the 
            ' current, previous, and next rows.  Then the rows can be
            ' processed, one at a time until the maximum row limit is
            ' reached.

            ' Initialize min and max
            maxFixed = Single.MinValue
            minFixed = Single.MaxValue

            ' Count the unknown cells before each row, the unknown stencil neighbours and the fixed cells.
            UnknownCells = 0
            UnknownNeighbours = 0
            FixedCells = 0
            For r = r1 To r2
                ' First sweep: records the number of unknowns before row r, then counts this row's
                ' unknowns.
                row_UnknownCellCountBefore(r) = UnknownCells

                ' Expand row r-1, row r and row r+1

                If r > 0 Then
                    FillPolygon_ExpandRow(fill.prev_row, urd.row_Fill(r - 1), c1, c2)
                Else
                    FillPolygon_ClearRow(fill.prev_row, c1, c2)
                End If
                FillPolygon_ExpandRow(fill.cur_row, urd.row_Fill(r), c1, c2)
                If r < _nrows - 1 Then
                    FillPolygon_ExpandRow(fill.next_row, urd.row_Fill(r + 1), c1, c2)
                Else
                    FillPolygon_ClearRow(fill.next_row, c1, c2)
                End If

                FillPolygon_SetFixedRowValues(r, UseMatrixSetValues, fixed, urd, c1, c2)

                If UsingMask Then
                    If r > 0 Then
                        FillPolygon_ExpandRow(maskU.prev_row, maskRowData.row_Fill(r - 1), c1, c2)
                    Else
                        FillPolygon_ClearRow(maskU.prev_row, c1, c2)
                    End If
                    FillPolygon_ExpandRow(maskU.cur_row, maskRowData.row_Fill(r), c1, c2)
                    If r < _nrows - 1 Then
                        FillPolygon_ExpandRow(maskU.next_row, maskRowData.row_Fill(r + 1), c1, c2)
                    Else
                        FillPolygon_ClearRow(maskU.next_row, c1, c2)
                    End If
                    ' Remove any masked unknown cells from the list of cells on the
                    ' edge of the polygon filling array
                    For c = c1 To c2
                        If maskU.prev_row(c) = 0 Then
                            fill.prev_row(c) = 0
                            fixed.prev_row(c) = Single.MinValue
                        End If
                        If maskU.cur_row(c) = 0 Then
                            fill.cur_row(c) = 0
                            fixed.cur_row(c) = Single.MinValue
                        End If
                        If maskU.next_row(c) = 0 Then
                            fill.next_row(c) = 0
                            fixed.next_row(c) = Single.MinValue
                        End If
                    Next
                End If

                ' Find the minimum and maximum fixed value within the polygon
                ' near the boundary of this problem.
                For c = c1 To c2
                    ' Fixed cells are written to the grid right away. Unknown cells are counted
                    ' together with how many of their eight neighbours are unknown, which sizes
                    ' the off-diagonal storage.
                    FillCellMode = SmoothFillCellMode(c, fill.cur_row, fixed.cur_row)
                    If FillCellMode = enumCellSmoothFillMode.isOutOfBounds Then
                        ' do nothing, but needed to avoid Else condition for structure
                    ElseIf FillCellMode = enumCellSmoothFillMode.isFixed Then
                        FixedCells += 1
                        If SetCell(c, r, fixed.cur_row(c)) Then Cells += 1
                        maxFixed = Math.Max(maxFixed, fixed.cur_row(c))
                        minFixed = Math.Min(minFixed, fixed.cur_row(c))
                    ElseIf FillCellMode = enumCellSmoothFillMode.isUnknown Then
                        UnknownCells += 1
                        CellFillModePrevLeft = SmoothFillCellMode(c - 1, fill.prev_row, fixed.prev_row)
                        CellFillModePrev = SmoothFillCellMode(c, fill.prev_row, fixed.prev_row)
                        CellFillModePrevRight = SmoothFillCellMode(c + 1, fill.prev_row, fixed.prev_row)
                        CellFillModeCurrentLeft = SmoothFillCellMode(c - 1, fill.cur_row, fixed.cur_row)
                        CellFillModeCurrentRight = SmoothFillCellMode(c + 1, fill.cur_row, fixed.cur_row)
                        CellFillModeNextLeft = SmoothFillCellMode(c - 1, fill.next_row, fixed.next_row)
                        CellFillModeNext = SmoothFillCellMode(c, fill.next_row, fixed.next_row)
                        CellFillModeNextRight = SmoothFillCellMode(c + 1, fill.next_row, fixed.next_row)

                        If CellFillModePrevLeft = enumCellSmoothFillMode.isUnknown Then
                            UnknownNeighbours += 1
                        End If
                        If CellFillModePrev = enumCellSmoothFillMode.isUnknown Then
                            UnknownNeighbours += 1
                        End If
                        If CellFillModePrevRight = enumCellSmoothFillMode.isUnknown Then
                            UnknownNeighbours += 1
                        End If
                        If CellFillModeCurrentLeft = enumCellSmoothFillMode.isUnknown Then
                            UnknownNeighbours += 1
                        End If
                        If CellFillModeCurrentRight = enumCellSmoothFillMode.isUnknown Then
                            UnknownNeighbours += 1
                        End If
                        If CellFillModeNextLeft = enumCellSmoothFillMode.isUnknown Then
                            UnknownNeighbours += 1
                        End If
                        If CellFillModeNext = enumCellSmoothFillMode.isUnknown Then
                            UnknownNeighbours += 1
                        End If
                        If CellFillModeNextRight = enumCellSmoothFillMode.isUnknown Then
                            UnknownNeighbours += 1
                        End If
                    End If
                Next c

            Next r

            ' With no fixed cells there is no boundary to solve against, so the part is left as it
            ' is.
            If FixedCells = 0 Then
                ' do nothing
            ElseIf maxFixed - minFixed < Tolerance Then
                ' The fixed values are all within the tolerance, so set the unknown cells to the lowest fixed value.
                For r = r1 To r2
                    ' Only the current row is loaded, since no neighbour relations are built in
                    ' this branch.
                    FillPolygon_ExpandRow(fill.cur_row, urd.row_Fill(r), c1, c2)
                    FillPolygon_SetFixedRowValues(r, UseMatrixSetValues, fixed, urd, c1, c2)

                    If UsingMask Then
                        FillPolygon_ExpandRow(maskU.cur_row, maskRowData.row_Fill(r), c1, c2)
                        ' Remove any masked unknown cells from the list of cells on the
                        ' edge of the polygon filling array
                        For c = c1 To c2
                            If maskU.cur_row(c) = 0 Then
                                fill.cur_row(c) = 0
                                ' don't need to set fixed row to min value
                            End If
                        Next
                    End If

                    For c = c1 To c2
                        FillCellMode = SmoothFillCellMode(c, fill.cur_row, fixed.cur_row)

                        If FillCellMode = enumCellSmoothFillMode.isUnknown Then
                            If SetCell(c, r, minFixed) Then
                                Cells += 1
                            End If
                        End If
                    Next c
                Next r

            ElseIf UnknownCells > 0 Then
                ' Construct a sparse matrix of unknowns and an array of connections compatible with the sparse solver.

                ' check to see if arrays are dimensionized enough and if not, dimension them to handle the current solution
                If UnknownCellList Is Nothing OrElse UnknownCellList.Length < UnknownCells Then
                    ReDim UnknownCellList(UnknownCells - 1)
                    ReDim vector(UnknownCells - 1)
                End If

                If xi Is Nothing OrElse xi.Length < UnknownCells + UnknownNeighbours + 1 Then
                    ReDim xi(UnknownCells + UnknownNeighbours)
                    ReDim bi(UnknownCells + UnknownNeighbours)
                End If

                ' Row-indexed sparse layout. Entries 0 to n-1 of bi hold each unknown's diagonal,
                ' and xi(0) = n+1 is where off-diagonal storage starts. Each off-diagonal keeps
                ' its column in xi and its value in bi, and xi(k+1) marks where unknown k's
                ' entries end. With 3 unknowns, the first off-diagonal goes at index 4.
                xi(0) = UnknownCells + 1
                NextEntryIndex = UnknownCells + 1

                ' Counting restarts at zero, so UnknownCells becomes the index of the unknown
                ' being written.
                UnknownCells = 0
                For r = r1 To r2
                    If r > 0 Then
                        FillPolygon_ExpandRow(fill.prev_row, urd.row_Fill(r - 1), c1, c2)
                    Else
                        FillPolygon_ClearRow(fill.prev_row, c1, c2)
                    End If
                    FillPolygon_ExpandRow(fill.cur_row, urd.row_Fill(r), c1, c2)
                    If r < _nrows - 1 Then
                        FillPolygon_ExpandRow(fill.next_row, urd.row_Fill(r + 1), c1, c2)
                    Else
                        FillPolygon_ClearRow(fill.next_row, c1, c2)
                    End If

                    FillPolygon_SetFixedRowValues(r, UseMatrixSetValues, fixed, urd, c1, c2)

                    If UsingMask Then
                        If r > 0 Then
                            FillPolygon_ExpandRow(maskU.prev_row, maskRowData.row_Fill(r - 1), c1, c2)
                        Else
                            FillPolygon_ClearRow(maskU.prev_row, c1, c2)
                        End If
                        FillPolygon_ExpandRow(maskU.cur_row, maskRowData.row_Fill(r), c1, c2)
                        If r < _nrows - 1 Then
                            FillPolygon_ExpandRow(maskU.next_row, maskRowData.row_Fill(r + 1), c1, c2)
                        Else
                            FillPolygon_ClearRow(maskU.next_row, c1, c2)
                        End If
                        ' Remove any masked unknown cells from the list of cells on the
                        ' edge of the polygon filling array
                        For c = c1 To c2
                            If maskU.prev_row(c) = 0 Then
                                fill.prev_row(c) = 0
                                fixed.prev_row(c) = Single.MinValue
                            End If
                            If maskU.cur_row(c) = 0 Then
                                fill.cur_row(c) = 0
                                fixed.cur_row(c) = Single.MinValue
                            End If
                            If maskU.next_row(c) = 0 Then
                                fill.next_row(c) = 0
                                fixed.next_row(c) = Single.MinValue
                            End If
                        Next
                    End If

                    ' Initialize the unknown cell numbers of the three rows
                    FillPolygon_ClearRow(row_UnknownUpDown.prev_row, c1, c2)
                    FillPolygon_ClearRow(row_UnknownUpDown.cur_row, c1, c2)
                    FillPolygon_ClearRow(row_UnknownUpDown.next_row, c1, c2)

                    ' Unknown numbers for each window row start from that row's count of preceding
                    ' unknowns, so a neighbour above or below gets the same number it has as a
                    ' centre cell. Rows past the grid's top or bottom start at 0, and their
                    ' cleared fill rows hold no unknowns.
                    If r > 0 Then
                        unknownOffset_prev = row_UnknownCellCountBefore(r - 1)
                    Else
                        unknownOffset_prev = 0
                    End If
                    unknownOffset_current = row_UnknownCellCountBefore(r)
                    If r < _nrows - 1 Then
                        unknownOffset_next = row_UnknownCellCountBefore(r + 1)
                    Else
                        unknownOffset_next = 0
                    End If

                    ' Number the unknown cells in the previous, current and next rows
                    For c = c1 To c2
                        If SmoothFillCellMode(c, fill.prev_row, fixed.prev_row) = enumCellSmoothFillMode.isUnknown Then
                            row_UnknownUpDown.prev_row(c) = unknownOffset_prev
                            unknownOffset_prev += 1
                        End If
                        If SmoothFillCellMode(c, fill.cur_row, fixed.cur_row) = enumCellSmoothFillMode.isUnknown Then
                            row_UnknownUpDown.cur_row(c) = unknownOffset_current
                            unknownOffset_current += 1
                        End If
                        If SmoothFillCellMode(c, fill.next_row, fixed.next_row) = enumCellSmoothFillMode.isUnknown Then
                            row_UnknownUpDown.next_row(c) = unknownOffset_next
                            unknownOffset_next += 1
                        End If

                    Next c

                    For c = c1 To c2
                        FillCellMode = SmoothFillCellMode(c, fill.cur_row, fixed.cur_row)

                        If FillCellMode = enumCellSmoothFillMode.isUnknown Then
                            UnknownCellList(UnknownCells).Row = r
                            UnknownCellList(UnknownCells).Col = c

                            ' Set whether the stencil cells to the lo, low, right, up, and down, are unknown or fixed.
                            ' Set all 9 values within the stencil: 8 plus center.

                            CellFillModePrevLeft = SmoothFillCellMode(c - 1, fill.prev_row, fixed.prev_row)
                            CellFillModePrev = SmoothFillCellMode(c, fill.prev_row, fixed.prev_row)
                            CellFillModePrevRight = SmoothFillCellMode(c + 1, fill.prev_row, fixed.prev_row)
                            CellFillModeCurrentLeft = SmoothFillCellMode(c - 1, fill.cur_row, fixed.cur_row)
                            CellFillModeCurrentRight = SmoothFillCellMode(c + 1, fill.cur_row, fixed.cur_row)
                            CellFillModeNextLeft = SmoothFillCellMode(c - 1, fill.next_row, fixed.next_row)
                            CellFillModeNext = SmoothFillCellMode(c, fill.next_row, fixed.next_row)
                            CellFillModeNextRight = SmoothFillCellMode(c + 1, fill.next_row, fixed.next_row)

                            ' Set the diagonal cell value
                            If UseVirtualZeroBoundary Then
                                ' With a virtual zero boundary the diagonal is 8 regardless of the
                                ' neighbours, so missing neighbours act as zeros. Otherwise the
                                ' diagonal counts only usable neighbours, which makes each solved
                                ' cell the mean of those neighbours.
                                bi(UnknownCells) = 8
                            Else
                                ' Count the stencil cells that are unknown or fixed.
                                UsableNeighbours = 0

                                If CellFillModePrevLeft = enumCellSmoothFillMode.isUnknown Or CellFillModePrevLeft = enumCellSmoothFillMode.isFixed Then
                                    UsableNeighbours += 1
                                End If
                                If CellFillModePrev = enumCellSmoothFillMode.isUnknown Or CellFillModePrev = enumCellSmoothFillMode.isFixed Then
                                    UsableNeighbours += 1
                                End If
                                If CellFillModePrevRight = enumCellSmoothFillMode.isUnknown Or CellFillModePrevRight = enumCellSmoothFillMode.isFixed Then
                                    UsableNeighbours += 1
                                End If
                                If CellFillModeCurrentLeft = enumCellSmoothFillMode.isUnknown Or CellFillModeCurrentLeft = enumCellSmoothFillMode.isFixed Then
                                    UsableNeighbours += 1
                                End If
                                If CellFillModeCurrentRight = enumCellSmoothFillMode.isUnknown Or CellFillModeCurrentRight = enumCellSmoothFillMode.isFixed Then
                                    UsableNeighbours += 1
                                End If
                                If CellFillModeNextLeft = enumCellSmoothFillMode.isUnknown Or CellFillModeNextLeft = enumCellSmoothFillMode.isFixed Then
                                    UsableNeighbours += 1
                                End If
                                If CellFillModeNext = enumCellSmoothFillMode.isUnknown Or CellFillModeNext = enumCellSmoothFillMode.isFixed Then
                                    UsableNeighbours += 1
                                End If
                                If CellFillModeNextRight = enumCellSmoothFillMode.isUnknown Or CellFillModeNextRight = enumCellSmoothFillMode.isFixed Then
                                    UsableNeighbours += 1
                                End If
                                bi(UnknownCells) = UsableNeighbours
                            End If
                            ' Set the unknown cells adjacent to the unknown cell of interest

                            If CellFillModePrevLeft = enumCellSmoothFillMode.isUnknown Then
                                ' Unknown neighbours go into off-diagonal storage with coefficient
                                ' -1, in a fixed stencil order.
                                xi(NextEntryIndex) = row_UnknownUpDown.prev_row(c - 1)
                                bi(NextEntryIndex) = -1.0#
                                NextEntryIndex += 1
                            End If
                            If CellFillModePrev = enumCellSmoothFillMode.isUnknown Then
                                xi(NextEntryIndex) = row_UnknownUpDown.prev_row(c)
                                bi(NextEntryIndex) = -1.0#
                                NextEntryIndex += 1
                            End If
                            If CellFillModePrevRight = enumCellSmoothFillMode.isUnknown Then
                                xi(NextEntryIndex) = row_UnknownUpDown.prev_row(c + 1)
                                bi(NextEntryIndex) = -1.0#
                                NextEntryIndex += 1
                            End If
                            If CellFillModeCurrentLeft = enumCellSmoothFillMode.isUnknown Then
                                xi(NextEntryIndex) = row_UnknownUpDown.cur_row(c - 1)
                                bi(NextEntryIndex) = -1.0#
                                NextEntryIndex += 1
                            End If
                            If CellFillModeCurrentRight = enumCellSmoothFillMode.isUnknown Then
                                xi(NextEntryIndex) = row_UnknownUpDown.cur_row(c + 1)
                                bi(NextEntryIndex) = -1.0#
                                NextEntryIndex += 1
                            End If
                            If CellFillModeNextLeft = enumCellSmoothFillMode.isUnknown Then
                                xi(NextEntryIndex) = row_UnknownUpDown.next_row(c - 1)
                                bi(NextEntryIndex) = -1.0#
                                NextEntryIndex += 1
                            End If
                            If CellFillModeNext = enumCellSmoothFillMode.isUnknown Then
                                xi(NextEntryIndex) = row_UnknownUpDown.next_row(c)
                                bi(NextEntryIndex) = -1.0#
                                NextEntryIndex += 1
                            End If
                            If CellFillModeNextRight = enumCellSmoothFillMode.isUnknown Then
                                xi(NextEntryIndex) = row_UnknownUpDown.next_row(c + 1)
                                bi(NextEntryIndex) = -1.0#
                                NextEntryIndex += 1
                            End If

                            ' Closes this unknown's run of off-diagonal entries.
                            xi(UnknownCells + 1) = NextEntryIndex

                            ' Clear the vector array
                            vector(UnknownCells) = 0.0#

                            ' Set the fixed cells adjacent to the unknown cell of interest.

                            If CellFillModePrevLeft = enumCellSmoothFillMode.isFixed Then
                                ' Known neighbour values move to the right-hand side. For an
                                ' unknown with fixed neighbours 10, 12 and 14 and two unknown
                                ' neighbours, the diagonal is 5 and the right-hand side is 36, so
                                ' 5x minus the two unknowns equals 36.
                                vector(UnknownCells) += fixed.prev_row(c - 1)
                            End If
                            If CellFillModePrev = enumCellSmoothFillMode.isFixed Then
                                vector(UnknownCells) += fixed.prev_row(c)
                            End If
                            If CellFillModePrevRight = enumCellSmoothFillMode.isFixed Then
                                vector(UnknownCells) += fixed.prev_row(c + 1)
                            End If
                            If CellFillModeCurrentLeft = enumCellSmoothFillMode.isFixed Then
                                vector(UnknownCells) += fixed.cur_row(c - 1)
                            End If
                            If CellFillModeCurrentRight = enumCellSmoothFillMode.isFixed Then
                                vector(UnknownCells) += fixed.cur_row(c + 1)
                            End If
                            If CellFillModeNextLeft = enumCellSmoothFillMode.isFixed Then
                                vector(UnknownCells) += fixed.next_row(c - 1)
                            End If
                            If CellFillModeNext = enumCellSmoothFillMode.isFixed Then
                                vector(UnknownCells) += fixed.next_row(c)
                            End If
                            If CellFillModeNextRight = enumCellSmoothFillMode.isFixed Then
                                vector(UnknownCells) += fixed.next_row(c + 1)
                            End If

                            UnknownCells += 1
                        End If                              ' unknown cell in row and column
                    Next c                                      ' columns in row for building matrix
                Next r    ' rows from r1 to r2


                ' The matrix is handed to the solver only after every row has been written.
                SparseSolver.SetSparseMatrix(UnknownCells, xi, bi)

                ' Start all unknowns at the average of the lowest and highest fixed values
                Dim vectorGuess() As Double
                Dim vectorGuess_ave As Double
                ReDim vectorGuess(UnknownCells - 1)
                ' For fixed values from 10 to 30, every unknown starts at 20.
                vectorGuess_ave = (maxFixed + minFixed) * 0.5
                For Index As Integer = 0 To UnknownCells - 1
                    vectorGuess(Index) = vectorGuess_ave
                Next

                ' Solve for the unknown cell values.
                solution = SparseSolver.SolveMatrix(vector, Tolerance, vectorGuess, 0)
                ' Results are written only when the solver reports convergence; otherwise the
                ' unknowns keep their old values, while the fixed cells were already written in
                ' the first sweep. Negative results are raised to 0 before SetCell.
                If solution.ConvergenceResult = MatrixSolutions.SparseSolverSolution.enumConvergenceResult.ConvergedWithSolution Then
                    Dim s() As Double = solution.X
                    For Index As Integer = 0 To UnknownCells - 1
                        If s(Index) < 0.0# Then
                            s(Index) = 0.0#
                        End If
                        If SetCell(UnknownCellList(Index).Col, UnknownCellList(Index).Row, CSng(s(Index))) Then Cells += 1
                    Next
                End If
            End If
            ' Reports PartIndex over the part count, so after the last of four parts it shows
            ' 0.75.
            frmProgress.Progress = PartIndex / polygon.Parts.Count
        Next

        ' SetCell already set the flag for each change it made; this sets it again when any cell
        ' changed.
        If Cells > 0 Then
            _ResetParameters = True
        End If
        Return Cells
    End Function


    ''' <summary>
    ''' Counts side neighbours inside the grid that are not no data; cells holding the unknown
    ''' marker count too.
    ''' </summary>
    Private Function SmoothFillIn_nCellStencil(ByVal nc As Integer, ByVal nr As Integer, ByVal M(,) As Single) As Integer
        Dim Count As Integer = 0
        Dim NoData As Single = _NoDataValue
        If nr > 0 AndAlso M(nc, nr - 1) <> NoData Then Count += 1
        If nc > 0 AndAlso M(nc - 1, nr) <> NoData Then Count += 1
        If nc < _ncols - 1 AndAlso M(nc + 1, nr) <> NoData Then Count += 1
        If nr < _nrows - 1 AndAlso M(nc, nr + 1) <> NoData Then Count += 1
        Return Count
    End Function

    ''' <summary>
    ''' Fills every cell holding UnknownValue across the whole grid with a 4-neighbour system. Each
    ''' unknown equals the mean of its non-empty neighbours, or, with UseVirtualZeroBoundary, the
    ''' diagonal is 4 so missing neighbours act as zero. Known cells stay fixed and no-data cells
    ''' are ignored. M is the same array as _Matrix, so edits to M change the grid directly. Returns
    ''' True when there is nothing to solve or the solver converges, and False when there are no
    ''' known cells or the solve fails.
    ''' </summary>
    Public Function SmoothFillIn_Full(ByVal UnknownValue As Single, ByVal UseVirtualZeroBoundary As Boolean, ByVal Tolerance As Double, ByVal frmProgress As frmProgress) As Boolean
        Dim NewValue As Single = UnknownValue
        Dim TrueNoDataValue As Single = _NoDataValue
        Dim M(,) As Single = _Matrix
        Dim UnknownNumber_M(,) As Integer = New Integer(_ncols - 1, _nrows - 1) {}
        If _ResetParameters Then ComputeParameters()

        Dim S_U As Integer = 0 ' number of unknown cells
        Dim S_B As Integer = 0 ' number of links between neighbouring unknown cells
        Dim S_F As Integer = 0 ' number of known cells
        Dim S As Integer


        For r As Integer = 0 To _nrows - 1
            For c As Integer = 0 To _ncols - 1
                ' First pass classifies each cell and counts unknowns, unknown-to-unknown links
                ' and known cells.
                If M(c, r) = TrueNoDataValue Then
                    ' Do nothing
                ElseIf M(c, r) = NewValue Then
                    ' Unknown cell
                    S = SmoothFillIn_nCellStencil(c, r, M)
                    ' An unknown whose four sides are all no data or grid edge has nothing to
                    ' solve against, so it is set to 0 at once. Unless UnknownValue is 0, it then
                    ' no longer matches the marker and stays out of the system.
                    If S = 0 Then
                        M(c, r) = 0.0!
                    Else

                        S_U += 1
                        If r > 0 AndAlso M(c, r - 1) = NewValue Then S_B += 1
                        If c > 0 AndAlso M(c - 1, r) = NewValue Then S_B += 1
                        If c < _ncols - 1 AndAlso M(c + 1, r) = NewValue Then S_B += 1
                        If r < _nrows - 1 AndAlso M(c, r + 1) = NewValue Then S_B += 1
                    End If

                Else
                    ' Known cell
                    S_F += 1
                End If
            Next
        Next

        ' Returns before solving; isolated cells zeroed in the first pass stay zero.
        If S_U = 0 Then
            frmProgress.AddMessage("There are no unknowns for smooth fill")
            Return True
        ElseIf S_F = 0 Then
            frmProgress.AddMessage("There are no fixed cell values to set boundaries for smooth fill")
            Return False
        End If

        ' Create a smallest matrix of unknowns required for the sparse solver
        Dim NewC(S_U - 1) As Integer
        Dim NewR(S_U - 1) As Integer
        ' Numbers the unknowns in row-major order, and UnknownNumber_M maps each unknown cell to its
        ' number for the neighbour entries below.
        S_U = 0
        For r As Integer = 0 To _nrows - 1
            For c As Integer = 0 To _ncols - 1
                If M(c, r) = NewValue Then
                    NewR(S_U) = r
                    NewC(S_U) = c
                    UnknownNumber_M(c, r) = S_U
                    S_U += 1
                End If
            Next
        Next

        ' Set up the sparse solver problem and solve for the S_U unknowns.
        Dim XI(S_U + S_B) As Integer
        Dim vector(S_U + S_B) As Double
        Dim loc As Integer
        ' Same sparse layout as SmoothFillIn: diagonals in vector(0 to S_U-1), off-diagonals from
        ' S_U+1, and XI(u+1) marks where unknown u's entries end. S_B counted each link once from
        ' each side, which equals the number of off-diagonal entries.
        XI(0) = S_U + 1
        loc = S_U + 1
        For u As Integer = 0 To S_U - 1
            ' Set the Diagonal (Centered) Cell
            Dim r As Integer = NewR(u)
            Dim c As Integer = NewC(u)

            If UseVirtualZeroBoundary Then
                vector(u) = 4.0
            Else
                ' The diagonal is the number of non-empty sides, so a cell with three known or
                ' unknown sides and one no-data side gets 3.
                vector(u) = SmoothFillIn_nCellStencil(c, r, M)
            End If
            If r > 0 AndAlso M(c, r - 1) = NewValue Then
                XI(loc) = UnknownNumber_M(c, r - 1)
                vector(loc) = -1.0
                loc += 1
            End If
            If c > 0 AndAlso M(c - 1, r) = NewValue Then
                XI(loc) = UnknownNumber_M(c - 1, r)
                vector(loc) = -1.0
                loc += 1
            End If
            If c < _ncols - 1 AndAlso M(c + 1, r) = NewValue Then
                XI(loc) = UnknownNumber_M(c + 1, r)
                vector(loc) = -1.0
                loc += 1
            End If
            If r < _nrows - 1 AndAlso M(c, r + 1) = NewValue Then
                XI(loc) = UnknownNumber_M(c, r + 1)
                vector(loc) = -1.0
                loc += 1
            End If

            XI(u + 1) = loc
        Next

        ' Sum the known neighbour values of each unknown cell.
        Dim bj(S_U - 1) As Double
        ' Known neighbour values form the right-hand side, while unknown and no-data neighbours
        ' add nothing. For known sides 4 and 6 plus one unknown side, bj is 10.
        For u As Integer = 0 To S_U - 1
            Dim r As Integer = NewR(u)
            Dim c As Integer = NewC(u)
            bj(u) = 0.0
            If c > 0 AndAlso M(c - 1, r) <> TrueNoDataValue AndAlso M(c - 1, r) <> NewValue Then bj(u) += M(c - 1, r)
            If r > 0 AndAlso M(c, r - 1) <> TrueNoDataValue AndAlso M(c, r - 1) <> NewValue Then bj(u) += M(c, r - 1)
            If c < _ncols - 1 AndAlso M(c + 1, r) <> TrueNoDataValue AndAlso M(c + 1, r) <> NewValue Then bj(u) += M(c + 1, r)
            If r < _nrows - 1 AndAlso M(c, r + 1) <> TrueNoDataValue AndAlso M(c, r + 1) <> NewValue Then bj(u) += M(c, r + 1)
        Next

        ' Solve the Sparse Matrix Problem
        Dim sparse_solver As New MatrixSolutions.SparseSolver
        sparse_solver.SetSparseMatrix(S_U, XI, vector)


        frmProgress.AddMessage("Solving for " & S_U & " unknowns")
        ' The initial guess is all zeros.
        Dim S_Guess(S_U - 1) As Double

        Dim sol As MatrixSolutions.SparseSolverSolution
        sol = sparse_solver.SolveMatrix(bj, Tolerance, S_Guess, 0)
        frmProgress.AddMessage(sol.ConvergenceResultMessage)
        If sol.ConvergenceResult = MatrixSolutions.SparseSolverSolution.enumConvergenceResult.ConvergedWithSolution Then
            Dim s_sol() As Double = sol.X
            For u As Integer = 0 To S_U - 1
                ' Negative results are raised to 0, and _Matrix is written directly, bypassing
                ' SetCell and its modes.
                If s_sol(u) < 0.0# Then s_sol(u) = 0.0#
                _Matrix(NewC(u), NewR(u)) = s_sol(u)
            Next
            _ResetParameters = True
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Returns the live array, so changes made through it alter the grid without marking the
    ''' statistics stale.
    ''' </summary>
    Public ReadOnly Property Matrix() As Single(,)
        Get
            Return _Matrix
        End Get
    End Property

    ''' <summary>
    ''' Saves the grey image with a world file beside it. The world file holds the x pixel size, two
    ''' zero rotation terms, a negative y pixel size because image rows run downward, and the centre
    ''' of the upper-left pixel. The image is built only when none exists yet; an image built
    ''' earlier is reused as it is.
    ''' </summary>
    Public Sub SaveImage(ByVal filename As String, ByVal format As System.Drawing.Imaging.ImageFormat)
        ' Creates a Bitmap of the Grid for drawing in a PlotControl and saves it to a file
        If _Bitmap Is Nothing Then CreateBitmap()

        _Bitmap.Save(filename, format)

        Dim wrldFilename As String = GTools.CreateWorldFilename(filename)

        ' Create the world file for this image file.
        Dim sw As New IO.StreamWriter(wrldFilename)
        sw.WriteLine(_CellSize)
        sw.WriteLine(0.0#)  ' no rotations
        sw.WriteLine(0.0#)  ' no rotations        

        sw.WriteLine(-_CellSize) ' pixel size y
        sw.WriteLine(Extent.MinX + _CellSize * 0.5) ' ULcorner X
        sw.WriteLine(Extent.MaxY - _CellSize * 0.5)  ' ULcorner Y

        sw.Close()

    End Sub

    ''' <summary>
    ''' Writes the header, then the matrix as 4-byte floats row by row, top row first, in
    ''' BitConverter's machine byte order. Bytes collect in a 100-row buffer that is flushed
    ''' whenever it fills, and at the last row a partial buffer is trimmed and written. With 50
    ''' columns the buffer is 20,000 bytes, so 250 rows go out as two full blocks and one of 10,000
    ''' bytes. The data file is recreated each time.
    ''' </summary>
    Public Sub Save()
        WriteHeader()

        ' Open a file stream and write in the Matrix values to the file
        Dim file As FileStream = New FileStream(Source, FileMode.Create)
        Dim w As BinaryWriter = New BinaryWriter(file)

        Dim bnum As Integer = 100 * _ncols * 4
        Dim bytes(bnum - 1) As Byte
        Dim vals() As Byte
        Dim index As Integer = 0
        For j As Integer = 0 To _nrows - 1
            For i As Integer = 0 To _ncols - 1
                vals = BitConverter.GetBytes(_Matrix(i, j))
                bytes(index) = vals(0)
                index += 1
                bytes(index) = vals(1)
                index += 1
                bytes(index) = vals(2)
                index += 1
                bytes(index) = vals(3)
                index += 1
            Next

            ' When nrows is a multiple of 100, the last row fills the buffer exactly and this
            ' first branch writes it.
            If index = bnum Then
                w.Write(bytes)
                index = 0
            ElseIf j = _nrows - 1 Then
                ReDim Preserve bytes(index - 1)
                w.Write(bytes)
            End If
        Next

        w.Close()
        file.Close()

    End Sub

    ''' <summary>
    ''' Replaces matching values across the whole grid.
    ''' </summary>
    Public Function ReplaceValues(ByVal currentValue As Single, ByVal NewValue As Single) As Integer
        Return ReplaceValues(currentValue, NewValue, 0, _ncols - 1, 0, _nrows - 1)
    End Function

    ''' <summary>
    ''' Replaces each cell exactly equal to currentValue inside the inclusive window, bypassing
    ''' SetCell's modes. Statistics are marked stale only when something matched. The window is not
    ''' range-checked, so callers must pass indices inside the grid.
    ''' </summary>
    Public Function ReplaceValues(ByVal currentValue As Single, ByVal newValue As Single, ByVal startCol As Integer, ByVal endCol As Integer, ByVal startRow As Integer, ByVal endRow As Integer) As Integer
        Dim count As Integer = 0
        For r As Integer = startRow To endRow
            For c As Integer = startCol To endCol
                If _Matrix(c, r) = currentValue Then
                    _Matrix(c, r) = newValue
                    _ResetParameters = True
                    count += 1
                End If
            Next
        Next
        Return count
    End Function

    ''' <summary>
    ''' Copies cells from another grid at the same column and row indices, skipping that grid's
    ''' no-data cells. Writes go through SetCell, so this grid's modes decide what changes. The
    ''' other grid must cover the window. Returns the number of cells written.
    ''' </summary>
    Public Function CopyGridValues(ByVal copyGrid As GGrid, ByVal startCol As Integer, ByVal endCol As Integer, ByVal startRow As Integer, ByVal endRow As Integer) As Integer
        Dim cnt As Integer = 0

        Dim copyMatrix(,) As Single = copyGrid.Matrix
        Dim copyMatrixNodata As Single = copyGrid.NoDataValue

        For r As Integer = startRow To endRow
            For c As Integer = startCol To endCol
                If copyMatrix(c, r) <> copyMatrixNodata Then
                    If SetCell(c, r, copyMatrix(c, r)) Then cnt += 1
                End If
            Next
        Next
        Return cnt
    End Function

    ''' <summary>
    ''' Creates a new layer with the same geometry and no-data marker, given this grid's matrix
    ''' array plus the new name and file path.
    ''' </summary>
    Public Function Copy(ByVal layername As String, ByVal Filename As String) As GGrid
        Return New GGrid(_Plot, layername, Filename, _ncols, _nrows, _xllCorner, _yllCorner, _CellSize, _NoDataValue, _Matrix)
    End Function

End Class
