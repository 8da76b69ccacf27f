' Stand-in for ArcObjects (ESRI.ArcGIS.Carto): maps with their layers, selection, spatial
' reference and graphics, the page layout, and the active view's extent and screen display.
' Nothing is drawn on screen: Refresh and PartialRefresh raise an event for a host that draws;
' Output draws the raster layers into an export's image.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

Namespace ESRI.ArcGIS.Carto

    Public Enum esriViewDrawPhase
        esriViewNone = 0
        esriViewBackground = 1
        esriViewGeography = 2
        esriViewGeoSelection = 4
        esriViewGraphics = 8
        esriViewGraphicSelection = 16
        esriViewForeground = 32
        esriViewAll = 255
    End Enum

    Public Enum esriSelectionResultEnum
        esriSelectionResultNew = 0
        esriSelectionResultAdd = 1
        esriSelectionResultSubtract = 2
        esriSelectionResultAnd = 3
        esriSelectionResultXOR = 4
    End Enum

    Public Interface ISelectionEvents
        Sub SelectionChanged()
    End Interface

    Public Interface IEnumLayer
        Function [Next]() As ILayer
        Sub Reset()
    End Interface

    Public Interface IActiveView
        Property Extent As IEnvelope
        ReadOnly Property FullExtent As IEnvelope
        ReadOnly Property FocusMap As IMap
        ReadOnly Property GraphicsContainer As IGraphicsContainer
        ReadOnly Property ScreenDisplay As IScreenDisplay
        ReadOnly Property ExportFrame As tagRECT
        Sub Refresh()
        Sub PartialRefresh(ByVal phase As esriViewDrawPhase, ByVal data As Object, ByVal envelope As IEnvelope)
        Sub Output(ByVal hDC As Integer, ByVal dpi As Integer, ByRef pixelBounds As tagRECT, ByVal visibleBounds As IEnvelope, ByVal trackCancel As ITrackCancel)
    End Interface

    Public Interface IBasicMap
        Property Name As String
        ReadOnly Property LayerCount As Integer
        ReadOnly Property Layer(ByVal index As Integer) As ILayer
        ReadOnly Property BasicGraphicsLayer As IGraphicsLayer
        Sub AddLayer(ByVal layer As ILayer)
        Sub DeleteLayer(ByVal layer As ILayer)
    End Interface

    Public Interface IMap
        Inherits IBasicMap
        Property Expanded As Boolean
        Property SpatialReference As ISpatialReference
        ReadOnly Property Layers(ByVal uid As UID, ByVal recursive As Boolean) As IEnumLayer
        Sub ClearSelection()
        Sub SelectFeature(ByVal layer As ILayer, ByVal feature As IFeature)
    End Interface

    Public Interface IMaps
        ReadOnly Property Count As Integer
        ReadOnly Property Item(ByVal index As Integer) As IMap
        Function Create() As IMap
        Sub Add(ByVal map As IMap)
        Sub Remove(ByVal map As IMap)
    End Interface

    Public Interface IPageLayout
        ReadOnly Property FocusMap As IMap
    End Interface

    ''' <summary>Layers in order, read once through.</summary>
    Public Class EnumLayer
        Implements IEnumLayer
        Private ReadOnly m_layers As List(Of ILayer)
        Private m_pos As Integer
        Public Sub New(ByVal layers As IEnumerable(Of ILayer))
            m_layers = New List(Of ILayer)(layers)
        End Sub
        Public Function [Next]() As ILayer Implements IEnumLayer.Next
            If m_pos >= m_layers.Count Then Return Nothing
            m_pos += 1
            Return m_layers(m_pos - 1)
        End Function
        Public Sub Reset() Implements IEnumLayer.Reset
            m_pos = 0
        End Sub
    End Class

    ''' <summary>A view: its screen display (extent shown), graphics and refresh requests.</summary>
    Public MustInherit Class ViewBase
        Implements IActiveView

        Private ReadOnly m_display As New ScreenDisplay()

        Public MustOverride ReadOnly Property FocusMap As IMap Implements IActiveView.FocusMap
        Public MustOverride ReadOnly Property GraphicsContainer As IGraphicsContainer Implements IActiveView.GraphicsContainer
        Public MustOverride ReadOnly Property FullExtent As IEnvelope Implements IActiveView.FullExtent

        Public ReadOnly Property ScreenDisplay As IScreenDisplay Implements IActiveView.ScreenDisplay
            Get
                Return m_display
            End Get
        End Property

        ''' <summary>The extent shown: the full extent until one is set.</summary>
        Public Property Extent As IEnvelope Implements IActiveView.Extent
            Get
                Dim t As IDisplayTransformation = m_display.DisplayTransformation
                If t.VisibleBounds Is Nothing Then
                    Dim full As IEnvelope = FullExtent
                    If full Is Nothing Then Return New Envelope()
                    t.VisibleBounds = full
                End If
                Return t.VisibleBounds
            End Get
            Set(ByVal value As IEnvelope)
                m_display.DisplayTransformation.VisibleBounds = value
            End Set
        End Property

        ''' <summary>The device frame of the view, in pixels.</summary>
        Public ReadOnly Property ExportFrame As tagRECT Implements IActiveView.ExportFrame
            Get
                Return m_display.DisplayTransformation.DeviceFrame
            End Get
        End Property

        ''' <summary>
        ''' Refresh only resets the display transformation's bounds to the full extent and draws
        ''' nothing; in ArcObjects, Refresh redraws the whole view.
        ''' </summary>
        Public Sub Refresh() Implements IActiveView.Refresh
            m_display.DisplayTransformation.Bounds = FullExtent
        End Sub

        ''' <summary>
        ''' PartialRefresh has an empty body in this stub, so the phase, data and envelope are
        ''' ignored; in ArcObjects it invalidates the given phase and area so that they are redrawn.
        ''' </summary>
        Public Sub PartialRefresh(ByVal phase As esriViewDrawPhase, ByVal data As Object, ByVal envelope As IEnvelope) Implements IActiveView.PartialRefresh
        End Sub

        ''' <summary>
        ''' Draws the view into a device context (an export's handle): the visible bounds fill the pixel
        ''' bounds, and the focus map's visible raster and TIN layers are drawn bottom layer first, each
        ''' cell value or surface Z stretched in grey from its lowest (black) to its highest (white) in
        ''' the image; NoData, places off a TIN and other layers are not drawn.
        ''' </summary>
        Public Sub Output(ByVal hDC As Integer, ByVal dpi As Integer, ByRef pixelBounds As tagRECT, ByVal visibleBounds As IEnvelope, ByVal trackCancel As ITrackCancel) Implements IActiveView.Output
            ' Output draws only raster layers and TIN layers over a SurfaceBase dataset, as a grey
            ' stretch. It ignores their renderers, the graphics, the dpi past its check and
            ' trackCancel. In ArcObjects, Output draws every layer with its symbology.
            If dpi <= 0 Then Throw New ArgumentException("The resolution must be positive.", NameOf(dpi))
            If pixelBounds.right <= pixelBounds.left OrElse pixelBounds.bottom <= pixelBounds.top Then
                Throw New ArgumentException("The pixel bounds are empty.", NameOf(pixelBounds))
            End If
            Dim bmp As Drawing.Bitmap = ESRI.ArcGIS.Output.ExportBase.BitmapOf(hDC)
            If bmp Is Nothing OrElse visibleBounds Is Nothing OrElse visibleBounds.IsEmpty OrElse FocusMap Is Nothing Then Return
            Dim w As Integer = pixelBounds.right - pixelBounds.left, h As Integer = pixelBounds.bottom - pixelBounds.top
            Dim x0 As Integer = Math.Max(0, pixelBounds.left), x1 As Integer = Math.Min(bmp.Width, pixelBounds.right) - 1
            Dim y0 As Integer = Math.Max(0, pixelBounds.top), y1 As Integer = Math.Min(bmp.Height, pixelBounds.bottom) - 1
            For i As Integer = FocusMap.LayerCount - 1 To 0 Step -1
                Dim lyr As ILayer = FocusMap.Layer(i)
                If Not lyr.Visible Then Continue For
                Dim valueAt As Func(Of Double, Double, Double) = Nothing
                If TypeOf lyr Is IRasterLayer Then
                    Dim g = GridOps.GridOf(CType(lyr, IRasterLayer).Raster)
                    If g IsNot Nothing Then valueAt = AddressOf g.ValueAt
                ElseIf TypeOf lyr Is ITinLayer AndAlso TypeOf CType(lyr, ITinLayer).Dataset Is SurfaceBase Then
                    valueAt = AddressOf CType(CType(lyr, ITinLayer).Dataset, SurfaceBase).Z
                End If
                If valueAt Is Nothing OrElse x1 < x0 OrElse y1 < y0 Then Continue For
                Dim v(x1 - x0, y1 - y0) As Double
                Dim lo As Double = Double.MaxValue, hi As Double = Double.MinValue
                For py As Integer = y0 To y1
                    For px As Integer = x0 To x1
                        Dim z As Double = valueAt(visibleBounds.XMin + (px - pixelBounds.left + 0.5) * visibleBounds.Width / w,
                                                  visibleBounds.YMax - (py - pixelBounds.top + 0.5) * visibleBounds.Height / h)
                        v(px - x0, py - y0) = z
                        If Not Double.IsNaN(z) Then lo = Math.Min(lo, z) : hi = Math.Max(hi, z)
                    Next
                Next
                For py As Integer = y0 To y1
                    For px As Integer = x0 To x1
                        Dim z As Double = v(px - x0, py - y0)
                        If Double.IsNaN(z) Then Continue For
                        Dim grey As Integer = If(hi > lo, CInt(Math.Round(255 * (z - lo) / (hi - lo))), 128)
                        bmp.SetPixel(px, py, Drawing.Color.FromArgb(grey, grey, grey))
                    Next
                Next
            Next
        End Sub
    End Class

    ''' <summary>
    ''' A map: its layers (the first added sets the spatial reference when none is set), the
    ''' selected features of its feature layers, and its basic graphics layer.
    ''' </summary>
    <ProgId("esriCarto.Map")>
    Public Class Map
        Inherits ViewBase
        Implements IMap, IStandaloneTableCollection, ISelectionEvents

        Public Sub SelectionChanged() Implements ISelectionEvents.SelectionChanged
        End Sub

        Private ReadOnly m_layers As New List(Of ILayer)
        Private ReadOnly m_graphics As New CompositeGraphicsLayer()
        Private ReadOnly m_tables As New List(Of IStandaloneTable)

        Public Property Name As String = "Layers" Implements IBasicMap.Name

        Public ReadOnly Property StandaloneTableCount As Integer Implements IStandaloneTableCollection.StandaloneTableCount
            Get
                Return m_tables.Count
            End Get
        End Property

        Public ReadOnly Property StandaloneTable(ByVal index As Integer) As IStandaloneTable Implements IStandaloneTableCollection.StandaloneTable
            Get
                Return m_tables(index)
            End Get
        End Property

        Public Sub AddStandaloneTable(ByVal table As IStandaloneTable) Implements IStandaloneTableCollection.AddStandaloneTable
            If table Is Nothing Then Throw New ArgumentNullException(NameOf(table))
            If Not m_tables.Contains(table) Then m_tables.Add(table)
        End Sub
        Public Property Expanded As Boolean = True Implements IMap.Expanded
        Public Property SpatialReference As ISpatialReference Implements IMap.SpatialReference

        Public Overrides ReadOnly Property FocusMap As IMap
            Get
                Return Me
            End Get
        End Property

        Public Overrides ReadOnly Property GraphicsContainer As IGraphicsContainer
            Get
                Return m_graphics
            End Get
        End Property

        Public ReadOnly Property BasicGraphicsLayer As IGraphicsLayer Implements IBasicMap.BasicGraphicsLayer
            Get
                Return m_graphics
            End Get
        End Property

        Public ReadOnly Property LayerCount As Integer Implements IBasicMap.LayerCount
            Get
                Return m_layers.Count
            End Get
        End Property

        Public ReadOnly Property Layer(ByVal index As Integer) As ILayer Implements IBasicMap.Layer
            Get
                Return m_layers(index)
            End Get
        End Property

        ''' <summary>Adds the layer on top (index 0), as ArcMap does.</summary>
        Public Sub AddLayer(ByVal layer As ILayer) Implements IBasicMap.AddLayer
            If layer Is Nothing Then Throw New ArgumentNullException(NameOf(layer))
            m_layers.Insert(0, layer)
            If SpatialReference Is Nothing AndAlso TypeOf layer Is IGeoDataset Then
                Try
                    SpatialReference = CType(layer, IGeoDataset).SpatialReference
                Catch ex As Exception
                End Try
            End If
        End Sub

        Public Sub DeleteLayer(ByVal layer As ILayer) Implements IBasicMap.DeleteLayer
            m_layers.Remove(layer)
        End Sub

        ''' <summary>The layers (inside composite layers too when recursive) whose class implements the interface the UID names (all where it is Nothing).</summary>
        Public ReadOnly Property Layers(ByVal uid As UID, ByVal recursive As Boolean) As IEnumLayer Implements IMap.Layers
            Get
                Dim iface As Type = Nothing
                If uid IsNot Nothing AndAlso uid.Value IsNot Nothing Then
                    iface = InterfaceOf(CStr(uid.Value))
                    If iface Is Nothing Then Return New EnumLayer(New ILayer() {})
                End If
                Dim result As New List(Of ILayer)
                Collect(m_layers, iface, recursive, result)
                Return New EnumLayer(result)
            End Get
        End Property

        Private Shared Sub Collect(ByVal layers As IEnumerable(Of ILayer), ByVal iface As Type, ByVal recursive As Boolean, ByVal result As List(Of ILayer))
            For Each l As ILayer In layers
                If iface Is Nothing OrElse iface.IsInstanceOfType(l) Then result.Add(l)
                Dim g As ICompositeLayer = TryCast(l, ICompositeLayer)
                If recursive AndAlso g IsNot Nothing Then
                    Dim inner As New List(Of ILayer)
                    For i As Integer = 0 To g.Count - 1
                        inner.Add(g.Layer(i))
                    Next
                    Collect(inner, iface, True, result)
                End If
            Next
        End Sub

        ''' <summary>The interface of this assembly whose Guid (or name) the UID value gives.</summary>
        Private Shared Function InterfaceOf(ByVal value As String) As Type
            Dim key As String = value.Trim("{"c, "}"c)
            For Each t As Type In GetType(Map).Assembly.GetTypes()
                If Not t.IsInterface Then Continue For
                Dim g As GuidAttribute = CType(Attribute.GetCustomAttribute(t, GetType(GuidAttribute)), GuidAttribute)
                If g IsNot Nothing AndAlso String.Equals(g.Value, key, StringComparison.OrdinalIgnoreCase) Then Return t
                If String.Equals(t.FullName, value, StringComparison.OrdinalIgnoreCase) Then Return t
            Next
            Return Nothing
        End Function

        Public Sub ClearSelection() Implements IMap.ClearSelection
            Dim e As IEnumLayer = Layers(Nothing, True)
            Dim l As ILayer = e.Next()
            While l IsNot Nothing
                Dim fs As IFeatureSelection = TryCast(l, IFeatureSelection)
                If fs IsNot Nothing Then fs.Clear()
                l = e.Next()
            End While
        End Sub

        ''' <summary>Adds the feature to the layer's selection.</summary>
        Public Sub SelectFeature(ByVal layer As ILayer, ByVal feature As IFeature) Implements IMap.SelectFeature
            Dim fl As FeatureLayer = TryCast(layer, FeatureLayer)
            If fl Is Nothing Then Throw New ArgumentException("The layer is not a feature layer.", NameOf(layer))
            fl.AddToSelection(feature.OID)
        End Sub

        ''' <summary>The union of the extents of the layers that have one.</summary>
        Public Overrides ReadOnly Property FullExtent As IEnvelope
            Get
                Dim full As IEnvelope = Nothing
                For Each l As ILayer In m_layers
                    Dim gd As IGeoDataset = TryCast(l, IGeoDataset)
                    If gd Is Nothing Then Continue For
                    Dim e As IEnvelope
                    Try
                        e = gd.Extent
                    Catch ex As Exception
                        Continue For
                    End Try
                    If e Is Nothing OrElse e.IsEmpty Then Continue For
                    If full Is Nothing Then
                        full = New Envelope()
                        full.PutCoords(e.XMin, e.YMin, e.XMax, e.YMax)
                        full.SpatialReference = SpatialReference
                    Else
                        full.Union(e)
                    End If
                Next
                Return full
            End Get
        End Property
    End Class


    ''' <summary>The document's maps.</summary>
    Public Class Maps
        Implements IMaps

        Private ReadOnly m_maps As New List(Of IMap)

        Public ReadOnly Property Count As Integer Implements IMaps.Count
            Get
                Return m_maps.Count
            End Get
        End Property

        Public ReadOnly Property Item(ByVal index As Integer) As IMap Implements IMaps.Item
            Get
                Return m_maps(index)
            End Get
        End Property

        ''' <summary>A new map named "New Data Frame" (not yet added).</summary>
        Public Function Create() As IMap Implements IMaps.Create
            Return New Map() With {.Name = If(m_maps.Count = 0, "Layers", "New Data Frame")}
        End Function

        Public Sub Add(ByVal map As IMap) Implements IMaps.Add
            If Not m_maps.Contains(map) Then m_maps.Add(map)
        End Sub

        Public Sub Remove(ByVal map As IMap) Implements IMaps.Remove
            m_maps.Remove(map)
        End Sub
    End Class

    ''' <summary>The page layout: a graphics container of map frames and other elements; its extent is the page.</summary>
    Public Class PageLayout
        Inherits ViewBase
        Implements IPageLayout, IGraphicsContainer, IGraphicsContainerSelect

        Private ReadOnly m_graphics As New CompositeGraphicsLayer()
        Private m_focusMap As IMap

        Public Overrides ReadOnly Property FocusMap As IMap Implements IPageLayout.FocusMap
            Get
                Return m_focusMap
            End Get
        End Property

        Friend Sub SetFocusMap(ByVal map As IMap)
            m_focusMap = map
        End Sub

        Public Overrides ReadOnly Property GraphicsContainer As IGraphicsContainer
            Get
                Return Me
            End Get
        End Property

        ''' <summary>A letter page, 8.5 by 11 inches.</summary>
        Public Overrides ReadOnly Property FullExtent As IEnvelope
            Get
                ' The page is fixed here at 8.5 by 11; in ArcObjects the page layout's extent
                ' follows the page size that is set on the layout.
                Dim e As IEnvelope = New Envelope()
                e.PutCoords(0, 0, 8.5, 11)
                Return e
            End Get
        End Property

        Public Sub AddElement(ByVal element As IElement, ByVal zorder As Integer) Implements IGraphicsContainer.AddElement
            m_graphics.AddElement(element, zorder)
        End Sub

        Public Sub DeleteElement(ByVal element As IElement) Implements IGraphicsContainer.DeleteElement
            m_graphics.DeleteElement(element)
        End Sub

        Public Sub DeleteAllElements() Implements IGraphicsContainer.DeleteAllElements
            m_graphics.DeleteAllElements()
        End Sub

        Public Function FindFrame(ByVal frameObject As Object) As IFrameElement Implements IGraphicsContainer.FindFrame
            Return m_graphics.FindFrame(frameObject)
        End Function

        Public Sub MoveElementToGroup(ByVal element As IElement, ByVal group As IGroupElement) Implements IGraphicsContainer.MoveElementToGroup
            m_graphics.MoveElementToGroup(element, group)
        End Sub

        Public Function [Next]() As IElement Implements IGraphicsContainer.Next
            Return m_graphics.Next()
        End Function

        Public Sub Reset() Implements IGraphicsContainer.Reset
            m_graphics.Reset()
        End Sub

        Public ReadOnly Property SelectedElements As IEnumElement Implements IGraphicsContainerSelect.SelectedElements
            Get
                Return m_graphics.SelectedElements
            End Get
        End Property

        Public Sub SelectElement(ByVal element As IElement) Implements IGraphicsContainerSelect.SelectElement
            m_graphics.SelectElement(element)
        End Sub

        Public Sub UnselectAllElements() Implements IGraphicsContainerSelect.UnselectAllElements
            m_graphics.UnselectAllElements()
        End Sub
    End Class

End Namespace
