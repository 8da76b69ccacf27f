' Stand-in for ArcObjects (ESRI.ArcGIS.Carto): graphic elements and the graphics containers that
' hold them (a map's basic graphics layer, the page layout). Elements keep their geometry,
' symbol and name; nothing is drawn.
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Geometry

Namespace ESRI.ArcGIS.Carto

    Public Interface IElement
        Property Geometry As IGeometry
    End Interface

    Public Interface IElementProperties
        Property Name As String
    End Interface

    Public Interface IEnumElement
        Function [Next]() As IElement
        Sub Reset()
    End Interface

    Public Interface ILineElement
        Property Symbol As ILineSymbol
    End Interface

    Public Interface IMarkerElement
        Property Symbol As IMarkerSymbol
    End Interface

    Public Interface IFillShapeElement
        Property Symbol As IFillSymbol
    End Interface

    Public Interface IPolygonElement
    End Interface

    Public Interface IGroupElement
        ReadOnly Property Element(ByVal index As Integer) As IElement
        Sub AddElement(ByVal element As IElement)
    End Interface

    Public Interface IFrameElement
        ReadOnly Property [Object] As Object
    End Interface

    Public Interface IMapFrame
        Inherits IFrameElement
        Property Map As IMap
    End Interface

    Public Interface IGraphicsLayer
    End Interface

    Public Interface IGraphicsContainer
        Sub AddElement(ByVal element As IElement, ByVal zorder As Integer)
        Sub DeleteElement(ByVal element As IElement)
        Sub DeleteAllElements()
        Function FindFrame(ByVal frameObject As Object) As IFrameElement
        Sub MoveElementToGroup(ByVal element As IElement, ByVal group As IGroupElement)
        Function [Next]() As IElement
        Sub Reset()
    End Interface

    Public Interface IGraphicsContainerSelect
        ReadOnly Property SelectedElements As IEnumElement
        Sub SelectElement(ByVal element As IElement)
        Sub UnselectAllElements()
    End Interface

    Public Interface IGraphicsSelection
        Sub SelectElement(ByVal element As IElement)
        Sub UnselectAllElements()
    End Interface

    Friend Class EnumElement
        Implements IEnumElement
        Private ReadOnly m_items As List(Of IElement)
        Private m_pos As Integer
        Friend Sub New(ByVal items As IEnumerable(Of IElement))
            m_items = New List(Of IElement)(items)
        End Sub
        Public Function [Next]() As IElement Implements IEnumElement.Next
            If m_pos >= m_items.Count Then Return Nothing
            m_pos += 1
            Return m_items(m_pos - 1)
        End Function
        Public Sub Reset() Implements IEnumElement.Reset
            m_pos = 0
        End Sub
    End Class

    ''' <summary>An element: geometry, name and lock, with the symbol of its kind.</summary>
    Public MustInherit Class ElementBase
        Implements IElement, IElementProperties

        Public Overridable Property Geometry As IGeometry Implements IElement.Geometry
        Public Property Name As String = "" Implements IElementProperties.Name
    End Class

    Public Class LineElement
        Inherits ElementBase
        Implements ILineElement
        Public Property Symbol As ILineSymbol = New SimpleLineSymbol() Implements ILineElement.Symbol
    End Class


    Public Class MarkerElement
        Inherits ElementBase
        Implements IMarkerElement
        Public Property Symbol As IMarkerSymbol = New SimpleMarkerSymbol() Implements IMarkerElement.Symbol
    End Class


    Public Class PolygonElement
        Inherits ElementBase
        Implements IPolygonElement, IFillShapeElement
        Public Property Symbol As IFillSymbol = New SimpleFillSymbol() Implements IFillShapeElement.Symbol
    End Class


    ''' <summary>A group of elements; its geometry is the envelope of theirs.</summary>
    Public Class GroupElement
        Inherits ElementBase
        Implements IGroupElement

        Private ReadOnly m_elements As New List(Of IElement)

        Public ReadOnly Property Element(ByVal index As Integer) As IElement Implements IGroupElement.Element
            Get
                Return m_elements(index)
            End Get
        End Property

        Public Sub AddElement(ByVal element As IElement) Implements IGroupElement.AddElement
            m_elements.Add(element)
        End Sub

        Public Overrides Property Geometry As IGeometry
            Get
                Dim env As IEnvelope = Nothing
                For Each e As IElement In m_elements
                    If e.Geometry Is Nothing OrElse e.Geometry.IsEmpty Then Continue For
                    Dim g As IEnvelope = e.Geometry.Envelope
                    If env Is Nothing Then
                        env = New Envelope()
                        env.PutCoords(g.XMin, g.YMin, g.XMax, g.YMax)
                    Else
                        env.Union(g)
                    End If
                Next
                Return env
            End Get
            Set(ByVal value As IGeometry)
                Throw New NotSupportedException("A group element's geometry is that of its elements.")
            End Set
        End Property
    End Class

    ''' <summary>A map frame on the page layout: the map it shows and its place on the page.</summary>
    Public Class MapFrame
        Inherits ElementBase
        Implements IMapFrame

        Public Property Map As IMap Implements IMapFrame.Map

        Public ReadOnly Property [Object] As Object Implements IFrameElement.Object
            Get
                Return Map
            End Get
        End Property
    End Class

    ''' <summary>
    ''' A graphics layer: its elements in drawing order (the last added is drawn on top) and the
    ''' selected ones; Next and Reset step through the elements.
    ''' </summary>
    Public Class CompositeGraphicsLayer
        Implements IGraphicsLayer, IGraphicsContainer, IGraphicsContainerSelect, IGraphicsSelection

        Private ReadOnly m_elements As New List(Of IElement)
        Private ReadOnly m_selected As New List(Of IElement)
        Private m_pos As Integer

        Public Sub AddElement(ByVal element As IElement, ByVal zorder As Integer) Implements IGraphicsContainer.AddElement
            If element Is Nothing Then Throw New ArgumentNullException(NameOf(element))
            m_elements.Add(element)
        End Sub

        Public Sub DeleteElement(ByVal element As IElement) Implements IGraphicsContainer.DeleteElement
            Dim i As Integer = m_elements.IndexOf(element)
            If i < 0 Then Throw New ArgumentException("The element is not in this container.", NameOf(element))
            m_elements.RemoveAt(i)
            m_selected.Remove(element)
            If i < m_pos Then m_pos -= 1
        End Sub

        Public Sub DeleteAllElements() Implements IGraphicsContainer.DeleteAllElements
            m_elements.Clear()
            m_selected.Clear()
            m_pos = 0
        End Sub

        ''' <summary>The frame element showing this object (a map), or Nothing.</summary>
        Public Function FindFrame(ByVal frameObject As Object) As IFrameElement Implements IGraphicsContainer.FindFrame
            For Each e As IElement In m_elements
                Dim f As IFrameElement = TryCast(e, IFrameElement)
                If f IsNot Nothing AndAlso f.Object Is frameObject Then Return f
            Next
            Return Nothing
        End Function

        ''' <summary>Moves the element from this container into the group.</summary>
        Public Sub MoveElementToGroup(ByVal element As IElement, ByVal group As IGroupElement) Implements IGraphicsContainer.MoveElementToGroup
            If m_elements.Contains(element) Then DeleteElement(element)
            group.AddElement(element)
        End Sub

        Public Function [Next]() As IElement Implements IGraphicsContainer.Next
            If m_pos >= m_elements.Count Then Return Nothing
            m_pos += 1
            Return m_elements(m_pos - 1)
        End Function

        Public Sub Reset() Implements IGraphicsContainer.Reset
            m_pos = 0
        End Sub

        Public ReadOnly Property SelectedElements As IEnumElement Implements IGraphicsContainerSelect.SelectedElements
            Get
                Return New EnumElement(m_selected)
            End Get
        End Property

        Public Sub SelectElement(ByVal element As IElement) Implements IGraphicsContainerSelect.SelectElement, IGraphicsSelection.SelectElement
            If Not m_elements.Contains(element) Then Throw New ArgumentException("The element is not in this container.", NameOf(element))
            If Not m_selected.Contains(element) Then m_selected.Add(element)
        End Sub

        Public Sub UnselectAllElements() Implements IGraphicsContainerSelect.UnselectAllElements, IGraphicsSelection.UnselectAllElements
            m_selected.Clear()
        End Sub
    End Class

End Namespace
