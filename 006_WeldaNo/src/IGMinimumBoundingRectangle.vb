''' <summary>
''' Read-only lower and upper bounds of a box, one Min and Max pair for each of the X, Y, Z and W
''' axes.
''' </summary>
Public Interface IGMinimumBoundingRectangle
    ReadOnly Property MinX() As Double
    ReadOnly Property MaxX() As Double
    ReadOnly Property MinY() As Double
    ReadOnly Property MaxY() As Double

    ReadOnly Property MinZ() As Double
    ReadOnly Property MaxZ() As Double

    ReadOnly Property MinW() As Double
    ReadOnly Property MaxW() As Double

End Interface
