''' <summary>
''' Holds the result of GSegment.Intersection, giving the crossing's position as a fraction along
''' each of the two segments, set once by the constructor and then read-only.
''' </summary>
Public Class GSegmentIntersection
    Private _FractionAlongSegmentA As Double
    Private _FractionAlongSegmentB As Double

    Public Sub New(ByVal FractionAlongSegmentA As Double, ByVal FractionAlongSegmentB As Double)
        _FractionAlongSegmentA = FractionAlongSegmentA
        _FractionAlongSegmentB = FractionAlongSegmentB
    End Sub

    Public ReadOnly Property FractionAlongSegmentA() As Double
        Get
            Return _FractionAlongSegmentA
        End Get
    End Property
    Public ReadOnly Property FractionAlongSegmentB() As Double
        Get
            Return _FractionAlongSegmentB
        End Get
    End Property
End Class
