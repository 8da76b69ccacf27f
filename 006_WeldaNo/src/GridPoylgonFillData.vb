''' <summary>
''' Holds one fill list, one perimeter column list and one perimeter value list per row; the
''' constructor sizes the arrays but leaves every list Nothing.
''' </summary>
Public Class GridPoylgonFillData


    Public row_Fill() As List(Of Integer)
    Public row_PerimeterCol() As List(Of Integer)
    Public row_PerimeterValue() As List(Of Single)


    Public Sub New(_nrows As Integer)

        ReDim row_Fill(_nrows - 1)
        ReDim row_PerimeterValue(_nrows - 1)
        ReDim row_PerimeterCol(_nrows - 1)


    End Sub
End Class
