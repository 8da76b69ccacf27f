''' <summary>
''' Represents a Polygon shape.
''' </summary>
''' <remarks>The Polygon can be simple or complex.</remarks>
Public Class GPolygon

    ''' <summary>
    ''' _Extent caches the union of the parts' extents, and every method that changes _Parts sets it
    ''' back to Nothing so the next read of Extent rebuilds it.
    ''' </summary>
    Private _Extent As GExtent
    Private _Parts As List(Of GPolygonPart)

    Public Sub New()
        _Parts = New List(Of GPolygonPart)
        _Extent = Nothing
    End Sub
    Public Sub Add(ByVal part As GPolygonPart)
        _Parts.Add(part)
        _Extent = Nothing
    End Sub
    Public Sub Add(ByVal polyline As GPolyline)
        Dim part As New GPolygonPart
        part.Add(polyline)
        _Parts.Add(part)
        _Extent = Nothing
    End Sub
    Public Sub ClearParts()
        _Parts.Clear()
        _Extent = Nothing
    End Sub

    ''' <summary>
    ''' The list is returned read-only, so callers cannot add or remove parts without going through
    ''' the methods that reset the cached extent.
    ''' </summary>
    Public ReadOnly Property Parts() As IList(Of GPolygonPart)
        Get
            Return _Parts.AsReadOnly
        End Get
    End Property
    Public ReadOnly Property Area() As Double
        Get
            Dim totalArea As Double = 0
            Dim part As GPolygonPart
            For Each part In _Parts
                totalArea += part.Area
            Next
            Return totalArea
        End Get
    End Property
    ''' <summary>
    ''' Even-odd rule over the parts: a point inside one part counts as inside, while a point inside
    ''' two parts gives n = 2, and 2 Mod 2 = 0 returns False.
    ''' </summary>
    Public Function PointInPolygon(ByVal pt As IGPoint) As Boolean
        Dim n As Integer = 0
        Dim part As GPolygonPart
        For Each part In Parts
            If part.PointInPolygonPart(pt) Then
                n += 1
            End If
        Next

        Return n Mod 2 > 0
    End Function
    ''' <summary>
    ''' Builds a new polygon from each part's SetZ result, in the same part order.
    ''' </summary>
    Public Function SetZ(ByVal value As Double) As GPolygon
        Dim newPolygon As New GPolygon
        Dim newPart As GPolygonPart
        Dim oldPart As GPolygonPart
        For Each oldPart In _Parts
            newPart = oldPart.SetZ(value)
            newPolygon.Add(newPart)
        Next

        Return newPolygon
    End Function
    ''' <summary>
    ''' Each part's extent is merged into the running value with GFactory.CreateExtent, the first
    ''' merge starting from Nothing; with no parts the extent stays Nothing.
    ''' </summary>
    Public ReadOnly Property Extent() As GExtent
        Get
            If _Extent Is Nothing Then
                Dim part As GPolygonPart
                For Each part In _Parts
                    _Extent = GFactory.CreateExtent(_Extent, part.Extent)
                Next
            End If
            Return _Extent
        End Get
    End Property
End Class
