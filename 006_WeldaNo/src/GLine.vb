''' <summary>
''' Represents a GLine.
''' </summary>
Public Class GLine
    ''' <summary>
    ''' _A, _B and _C are the coefficients of the line A*x + B*y = C; a constructor given a missing
    ''' point or segment sets all three to NaN.
    ''' </summary>
    Private _A As Double
    Private _B As Double
    Private _C As Double

    Public Sub New(ByVal a As Double, ByVal b As Double, ByVal c As Double)
        _A = a
        _B = b
        _C = c
    End Sub
    ''' <summary>
    ''' A = y1 - y2 and B = x2 - x1, and C is chosen so both points satisfy A*x + B*y = C; for (0,0)
    ''' and (2,2) this gives A = -2, B = 2, C = 0.
    ''' </summary>
    Public Sub New(ByVal pointA As IGPoint, ByVal pointB As IGPoint)
        If pointA Is Nothing Then
            _A = Double.NaN
            _B = Double.NaN
            _C = Double.NaN
        ElseIf pointB Is Nothing Then
            _A = Double.NaN
            _B = Double.NaN
            _C = Double.NaN
        Else
            _A = pointA.Y - pointB.Y
            _B = pointB.X - pointA.X
            _C = _B * pointA.Y + _A * pointA.X
        End If
    End Sub
    Public Sub New(ByVal segment As GSegment)
        If segment Is Nothing Then
            _A = Double.NaN
            _B = Double.NaN
            _C = Double.NaN
        Else
            _A = segment.StartPoint.Y - segment.EndPoint.Y
            _B = segment.EndPoint.X - segment.StartPoint.X
            _C = _B * segment.StartPoint.Y + _A * segment.StartPoint.X
        End If
    End Sub

    Public Function Intersection(ByVal line As GLine) As IGPoint
        If line Is Nothing Then
            Return Nothing
        End If
        Dim den As Double
        Dim num As Double

        Dim x As Double
        Dim y As Double
        ' Cramer's rule on the two line equations; den is 0 for parallel or coincident lines,
        ' which return Nothing. For -2x + 2y = 0 and 2x + 2y = 4, den = -8 and both numerators are
        ' -8, giving (1,1).
        den = _A * line.B - _B * line.A
        If den <> 0 Then
            num = _C * line.B - _B * line.C
            x = num / den
            num = _A * line.C - _C * line.A
            y = num / den
            Return New GPoint(x, y)
        End If
        Return Nothing
    End Function
    Public ReadOnly Property A() As Double
        Get
            Return _A
        End Get
    End Property
    Public ReadOnly Property B() As Double
        Get
            Return _B
        End Get
    End Property
    Public ReadOnly Property C() As Double
        Get
            Return _C
        End Get
    End Property
End Class
