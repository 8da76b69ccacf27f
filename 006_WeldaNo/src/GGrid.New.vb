Partial Public Class GGrid

    ''' <summary>
    ''' Opens the GridFloat source: the header from the .hdr beside it, then the cells from the
    ''' .flt. Header fields the file lacks keep their defaults (NoData -9999).
    ''' </summary>
    Public Sub New(ByVal plot As GPlot, ByVal name As String, ByVal source As String)
        MyBase.New(plot, name, source)
        _NoDataValue = DefaultNoDataValue
        ReadHeader()
        ReadMatrix()
        CompleteInitialize()
    End Sub

    ''' <summary>
    ''' A new grid of the given dimensions with every cell NoData. Nothing is written until Save.
    ''' </summary>
    Public Sub New(ByVal plot As GPlot, ByVal name As String, ByVal source As String, _
                   ByVal ncols As Integer, ByVal nrows As Integer, ByVal xllCorner As Double, ByVal yllCorner As Double, _
                   ByVal cellSize As Double, ByVal noDataValue As Single)
        MyBase.New(plot, name, source)
        _ncols = ncols
        _nrows = nrows
        _xllCorner = xllCorner
        _yllCorner = yllCorner
        _CellSize = cellSize
        _NoDataValue = noDataValue
        ReDim _Matrix(_ncols - 1, _nrows - 1)
        SetAllCells(_NoDataValue, enumDrawNoDataMode.OverwriteNoData)
        CompleteInitialize()
    End Sub

    ''' <summary>
    ''' A new grid holding a copy of matrix, indexed (column, row) with row 0 at the top.
    ''' </summary>
    Public Sub New(ByVal plot As GPlot, ByVal name As String, ByVal source As String, _
                   ByVal ncols As Integer, ByVal nrows As Integer, ByVal xllCorner As Double, ByVal yllCorner As Double, _
                   ByVal cellSize As Double, ByVal noDataValue As Single, ByVal matrix(,) As Single)
        Me.New(plot, name, source, ncols, nrows, xllCorner, yllCorner, cellSize, noDataValue)
        _Matrix = CType(matrix.Clone(), Single(,))
    End Sub

End Class
