''' <summary>
''' Spatial queries between shapes, such as intersection, containment, touching and minimum
''' distance, plus each shape's center and area.
''' </summary>
Public Interface IGShape
    Function Intersects(ByVal s As IGShape) As Boolean
    Function Contains(ByVal s As IGShape) As Boolean
    Function Touches(ByVal s As IGShape) As Boolean
    Function Center() As IGPoint
    Function Area() As Double
    Function MinimumDistance(ByVal s As IGShape) As Double
End Interface
