' Stand-in for ArcObjects (ESRI.ArcGIS.Carto): feature, raster and TIN renderers as the values
' set on them (symbols, breaks, labels, colour ramps). Nothing is drawn.
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase

Namespace ESRI.ArcGIS.Carto

    Public Interface IFeatureRenderer
    End Interface

    Public Interface ISimpleRenderer
        Property Symbol As ISymbol
        Property Label As String
    End Interface

    Public Interface IUniqueValueRenderer
        Property FieldCount As Integer
        Property Field(ByVal index As Integer) As String
        ReadOnly Property ValueCount As Integer
        ReadOnly Property Value(ByVal index As Integer) As String
        Property Label(ByVal key As String) As String
        Property Symbol(ByVal key As String) As ISymbol
        Sub AddValue(ByVal value As String, ByVal heading As String, ByVal symbol As ISymbol)
    End Interface

    Public Interface IClassBreaksRenderer
        Property Field As String
        Property BreakCount As Integer
        Property Break(ByVal index As Integer) As Double
        Property Label(ByVal index As Integer) As String
        Property Symbol(ByVal index As Integer) As ISymbol
        Property MinimumBreak As Double
        Property SortClassesAscending As Boolean
    End Interface

    Public Interface IClassBreaksUIProperties
        Property LowBreak(ByVal index As Integer) As Double
        Property NumberFormat As INumberFormat
    End Interface

    Public Interface IRasterRenderer
        Property Raster As IRaster
        Sub Update()
    End Interface

    Public Interface IRasterClassifyColorRampRenderer
        Property ClassCount As Integer
        Property Break(ByVal index As Integer) As Double
        Property Label(ByVal index As Integer) As String
        Property Symbol(ByVal index As Integer) As ISymbol
    End Interface

    Public Interface IRasterStretchColorRampRenderer
        Property BandIndex As Integer
        Property ColorRamp As IColorRamp
    End Interface

    Public Interface ITinRenderer
        Property Name As String
        Property Tin As ITin
        Property Visible As Boolean
    End Interface

    Public Interface ITinColorRampRenderer
        Property BreakCount As Integer
        Property Break(ByVal index As Integer) As Double
        Property Label(ByVal index As Integer) As String
        Property Symbol(ByVal index As Integer) As ISymbol
        Property MinimumBreak As Double
    End Interface

    Public Interface ITinUniqueValueRenderer
        Property DefaultSymbol As ISymbol
        Property UseDefaultSymbol As Boolean
        Property Label(ByVal key As String) As String
        Sub AddValue(ByVal value As String, ByVal heading As String, ByVal symbol As ISymbol)
        Sub RemoveAllValues()
    End Interface

    ''' <summary>One symbol for every feature.</summary>
    Public Class SimpleRenderer
        Implements IFeatureRenderer, ISimpleRenderer
        Public Property Symbol As ISymbol = New SimpleFillSymbol() Implements ISimpleRenderer.Symbol
        Public Property Label As String = "" Implements ISimpleRenderer.Label
    End Class


    ''' <summary>A symbol and label per value of the renderer's fields.</summary>

    ''' <summary>
    ''' Classes given by their upper breaks, a minimum break below the first, and per class a
    ''' label and symbol. A class's low break is the break below it unless set on its own.
    ''' </summary>
    Public MustInherit Class ClassBreaksBase
        Implements IClassBreaksUIProperties

        Protected ReadOnly m_breaks As New List(Of Double)
        Protected ReadOnly m_lowBreaks As New Dictionary(Of Integer, Double)
        Protected ReadOnly m_labels As New List(Of String)
        Protected ReadOnly m_symbols As New List(Of ISymbol)
        Protected m_minimum As Double

        Protected Sub Resize(ByVal count As Integer)
            If count < 0 Then Throw New ArgumentOutOfRangeException(NameOf(count))
            While m_breaks.Count < count
                m_breaks.Add(If(m_breaks.Count = 0, m_minimum, m_breaks(m_breaks.Count - 1)))
                m_labels.Add("")
                m_symbols.Add(Nothing)
            End While
            If m_breaks.Count > count Then
                m_breaks.RemoveRange(count, m_breaks.Count - count)
                m_labels.RemoveRange(count, m_labels.Count - count)
                m_symbols.RemoveRange(count, m_symbols.Count - count)
            End If
            For Each k As Integer In m_lowBreaks.Keys.Where(Function(i) i >= count).ToList()
                m_lowBreaks.Remove(k)
            Next
        End Sub

        Public Property LowBreak(ByVal index As Integer) As Double Implements IClassBreaksUIProperties.LowBreak
            Get
                If index < 0 OrElse index >= m_breaks.Count Then Throw New ArgumentOutOfRangeException(NameOf(index))
                Dim v As Double
                If m_lowBreaks.TryGetValue(index, v) Then Return v
                Return If(index = 0, m_minimum, m_breaks(index - 1))
            End Get
            Set(ByVal value As Double)
                If index < 0 OrElse index >= m_breaks.Count Then Throw New ArgumentOutOfRangeException(NameOf(index))
                m_lowBreaks(index) = value
                If index = 0 Then m_minimum = value
            End Set
        End Property

        Public Property NumberFormat As INumberFormat = New NumericFormat() Implements IClassBreaksUIProperties.NumberFormat
    End Class

    ''' <summary>Class breaks on a numeric field.</summary>
    Public Class ClassBreaksRenderer
        Inherits ClassBreaksBase
        Implements IFeatureRenderer, IClassBreaksRenderer

        Public Property Field As String = "" Implements IClassBreaksRenderer.Field
        Public Property SortClassesAscending As Boolean = True Implements IClassBreaksRenderer.SortClassesAscending

        Public Property BreakCount As Integer Implements IClassBreaksRenderer.BreakCount
            Get
                Return m_breaks.Count
            End Get
            Set(ByVal value As Integer)
                Resize(value)
            End Set
        End Property

        Public Property Break(ByVal index As Integer) As Double Implements IClassBreaksRenderer.Break
            Get
                Return m_breaks(index)
            End Get
            Set(ByVal value As Double)
                m_breaks(index) = value
            End Set
        End Property

        Public Property Label(ByVal index As Integer) As String Implements IClassBreaksRenderer.Label
            Get
                Return m_labels(index)
            End Get
            Set(ByVal value As String)
                m_labels(index) = value
            End Set
        End Property

        Public Property Symbol(ByVal index As Integer) As ISymbol Implements IClassBreaksRenderer.Symbol
            Get
                Return m_symbols(index)
            End Get
            Set(ByVal value As ISymbol)
                m_symbols(index) = value
            End Set
        End Property

        Public Property MinimumBreak As Double Implements IClassBreaksRenderer.MinimumBreak
            Get
                Return m_minimum
            End Get
            Set(ByVal value As Double)
                m_minimum = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' A raster renderer's raster: none for the renderers of a raster catalog layer, which draw each
    ''' item's raster; Update checks the settings (nothing is drawn here).
    ''' </summary>
    Public MustInherit Class RasterRendererBase
        Implements IRasterRenderer

        Public Property Raster As IRaster Implements IRasterRenderer.Raster

        ''' <summary>
        ''' Update has an empty body in this stub; in ArcObjects, Update applies the renderer's
        ''' changed settings to its raster.
        ''' </summary>
        Public Overridable Sub Update() Implements IRasterRenderer.Update
        End Sub
    End Class

    ''' <summary>Raster classes: ClassCount + 1 breaks (Break(0) the lowest), a label and symbol per class.</summary>
    Public Class RasterClassifyColorRampRenderer
        Inherits RasterRendererBase
        Implements IRasterClassifyColorRampRenderer

        Private ReadOnly m_breaks As New List(Of Double) From {0}
        Private ReadOnly m_labels As New List(Of String)
        Private ReadOnly m_symbols As New List(Of ISymbol)

        Public Property ClassCount As Integer Implements IRasterClassifyColorRampRenderer.ClassCount
            Get
                Return m_labels.Count
            End Get
            Set(ByVal value As Integer)
                If value < 1 Then Throw New ArgumentOutOfRangeException(NameOf(value))
                While m_labels.Count < value
                    m_labels.Add("") : m_symbols.Add(Nothing) : m_breaks.Add(m_breaks(m_breaks.Count - 1))
                End While
                If m_labels.Count > value Then
                    m_labels.RemoveRange(value, m_labels.Count - value)
                    m_symbols.RemoveRange(value, m_symbols.Count - value)
                    m_breaks.RemoveRange(value + 1, m_breaks.Count - value - 1)
                End If
            End Set
        End Property

        Public Property Break(ByVal index As Integer) As Double Implements IRasterClassifyColorRampRenderer.Break
            Get
                Return m_breaks(index)
            End Get
            Set(ByVal value As Double)
                m_breaks(index) = value
            End Set
        End Property

        Public Property Label(ByVal index As Integer) As String Implements IRasterClassifyColorRampRenderer.Label
            Get
                Return m_labels(index)
            End Get
            Set(ByVal value As String)
                m_labels(index) = value
            End Set
        End Property

        Public Property Symbol(ByVal index As Integer) As ISymbol Implements IRasterClassifyColorRampRenderer.Symbol
            Get
                Return m_symbols(index)
            End Get
            Set(ByVal value As ISymbol)
                m_symbols(index) = value
            End Set
        End Property

        ''' <summary>With a raster, the breaks become its values' natural breaks (Jenks, the renderer's
        ''' default classification) for the classes; then checks that the breaks rise.</summary>
        Public Overrides Sub Update()
            MyBase.Update()
            Dim g As FloatGrid = GridOps.GridOf(Raster)
            If g IsNot Nothing Then NaturalBreaks(g)
            For i As Integer = 1 To m_breaks.Count - 1
                If m_breaks(i) < m_breaks(i - 1) Then Throw New InvalidOperationException("The class breaks must not fall.")
            Next
        End Sub

        ''' <summary>Break(0) the least value, Break(j) the top of class j: the split of the sorted values
        ''' (at most 1000 of them, evenly taken) with the least sum of squared deviations within classes.</summary>
        Private Sub NaturalBreaks(ByVal g As FloatGrid)
            Dim all As New List(Of Double)
            For r As Integer = 0 To g.NRows - 1
                For c As Integer = 0 To g.NCols - 1
                    If Not g.IsNoData(r, c) Then all.Add(g.Data(r, c))
                Next
            Next
            If all.Count = 0 Then Return
            all.Sort()
            Dim n As Integer = Math.Min(all.Count, 1000), k As Integer = Math.Min(ClassCount, n)
            Dim v(n - 1) As Double, s1(n) As Double, s2(n) As Double
            For i As Integer = 0 To n - 1
                v(i) = all(CInt(CLng(i) * (all.Count - 1) \ Math.Max(n - 1, 1)))
                s1(i + 1) = s1(i) + v(i) : s2(i + 1) = s2(i) + v(i) * v(i)
            Next
            Dim ssd As Func(Of Integer, Integer, Double) = Function(a, b) s2(b + 1) - s2(a) - (s1(b + 1) - s1(a)) ^ 2 / (b - a + 1)
            ' cost(j, i): the least sum for v(0..i) in j + 1 classes; first(j, i): where its last class starts
            Dim cost(k - 1, n - 1) As Double, first(k - 1, n - 1) As Integer
            For i As Integer = 0 To n - 1
                cost(0, i) = ssd(0, i)
            Next
            For j As Integer = 1 To k - 1
                For i As Integer = j To n - 1
                    cost(j, i) = Double.MaxValue
                    For m As Integer = j To i
                        Dim t As Double = cost(j - 1, m - 1) + ssd(m, i)
                        If t < cost(j, i) Then cost(j, i) = t : first(j, i) = m
                    Next
                Next
            Next
            m_breaks(0) = v(0)
            Dim top As Integer = n - 1
            For j As Integer = k - 1 To 0 Step -1
                m_breaks(j + 1) = v(top)
                If j > 0 Then top = first(j, top) - 1
            Next
            For j As Integer = k + 1 To ClassCount
                m_breaks(j) = v(n - 1)
            Next
        End Sub
    End Class


    ''' <summary>A band stretched over a colour ramp.</summary>
    Public Class RasterStretchColorRampRenderer
        Inherits RasterRendererBase
        Implements IRasterStretchColorRampRenderer
        Public Property BandIndex As Integer Implements IRasterStretchColorRampRenderer.BandIndex
        Public Property ColorRamp As IColorRamp Implements IRasterStretchColorRampRenderer.ColorRamp
    End Class


    ''' <summary>TIN triangles classed by elevation.</summary>
    Public Class TinElevationRenderer
        Inherits ClassBreaksBase
        Implements ITinRenderer, ITinColorRampRenderer

        Public Property Name As String = "Elevation" Implements ITinRenderer.Name
        Public Property Tin As ITin Implements ITinRenderer.Tin
        Public Property Visible As Boolean = True Implements ITinRenderer.Visible

        Public Property BreakCount As Integer Implements ITinColorRampRenderer.BreakCount
            Get
                Return m_breaks.Count
            End Get
            Set(ByVal value As Integer)
                Resize(value)
            End Set
        End Property

        Public Property Break(ByVal index As Integer) As Double Implements ITinColorRampRenderer.Break
            Get
                Return m_breaks(index)
            End Get
            Set(ByVal value As Double)
                m_breaks(index) = value
            End Set
        End Property

        Public Property Label(ByVal index As Integer) As String Implements ITinColorRampRenderer.Label
            Get
                Return m_labels(index)
            End Get
            Set(ByVal value As String)
                m_labels(index) = value
            End Set
        End Property

        Public Property Symbol(ByVal index As Integer) As ISymbol Implements ITinColorRampRenderer.Symbol
            Get
                Return m_symbols(index)
            End Get
            Set(ByVal value As ISymbol)
                m_symbols(index) = value
            End Set
        End Property

        Public Property MinimumBreak As Double Implements ITinColorRampRenderer.MinimumBreak
            Get
                Return m_minimum
            End Get
            Set(ByVal value As Double)
                m_minimum = value
            End Set
        End Property
    End Class


    ''' <summary>TIN breaklines by edge type value, each with a label and symbol, or all with the default symbol.</summary>
    Public Class TinBreaklineRenderer
        Implements ITinRenderer, ITinUniqueValueRenderer

        Private ReadOnly m_labels As New Dictionary(Of String, String)
        Private ReadOnly m_symbols As New Dictionary(Of String, ISymbol)

        Public Property Name As String = "Breaklines" Implements ITinRenderer.Name
        Public Property Tin As ITin Implements ITinRenderer.Tin
        Public Property Visible As Boolean = True Implements ITinRenderer.Visible
        Public Property DefaultSymbol As ISymbol Implements ITinUniqueValueRenderer.DefaultSymbol
        Public Property UseDefaultSymbol As Boolean Implements ITinUniqueValueRenderer.UseDefaultSymbol

        Public Property Label(ByVal key As String) As String Implements ITinUniqueValueRenderer.Label
            Get
                Return m_labels(key)
            End Get
            Set(ByVal text As String)
                If Not m_labels.ContainsKey(key) Then Throw New ArgumentException("No such value: " & key)
                m_labels(key) = text
            End Set
        End Property

        ''' <summary>The symbol of a value: its own, or the default one for a value not added.</summary>
        Public ReadOnly Property Symbol(ByVal key As String) As ISymbol
            Get
                Dim s As ISymbol = Nothing
                If m_symbols.TryGetValue(key, s) Then Return s
                Return If(UseDefaultSymbol, DefaultSymbol, Nothing)
            End Get
        End Property

        Public Sub AddValue(ByVal value As String, ByVal heading As String, ByVal symbol As ISymbol) Implements ITinUniqueValueRenderer.AddValue
            m_labels(value) = If(String.IsNullOrEmpty(heading), value, heading)
            m_symbols(value) = symbol
        End Sub

        Public Sub RemoveAllValues() Implements ITinUniqueValueRenderer.RemoveAllValues
            m_labels.Clear()
            m_symbols.Clear()
        End Sub
    End Class


End Namespace
