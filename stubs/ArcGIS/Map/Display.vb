' Stand-in for ArcObjects (ESRI.ArcGIS.Display): colours, colour ramps, symbols as the values set
' on them, the screen display with its display transformation (screen points to map
' coordinates). Nothing is drawn. (The cancel tracker of this namespace is in Data/System.vb.)
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry

Namespace ESRI.ArcGIS.Display

    Public Enum esriColorRampAlgorithm
        esriHSVAlgorithm = 0
        esriCIELabAlgorithm = 1
        esriLabLChAlgorithm = 2
    End Enum

    Public Enum esriSimpleFillStyle
        esriSFSSolid = 0
        esriSFSNull = 1
        esriSFSHollow = 1
        esriSFSHorizontal = 2
        esriSFSVertical = 3
        esriSFSForwardDiagonal = 4
        esriSFSBackwardDiagonal = 5
        esriSFSCross = 6
        esriSFSDiagonalCross = 7
    End Enum

    Public Enum esriSimpleLineStyle
        esriSLSSolid = 0
        esriSLSDash = 1
        esriSLSDot = 2
        esriSLSDashDot = 3
        esriSLSDashDotDot = 4
        esriSLSNull = 5
        esriSLSInsideFrame = 6
    End Enum

    Public Enum esriSimpleMarkerStyle
        esriSMSCircle = 0
        esriSMSSquare = 1
        esriSMSCross = 2
        esriSMSX = 3
        esriSMSDiamond = 4
    End Enum

    '---------------- colours

    Public Interface IColor
        ''' <summary>The colour as a Windows COLORREF: red + 256 * green + 65536 * blue.</summary>
        Property RGB As Integer
    End Interface

    Public Interface IRgbColor
        Inherits IColor
        Property Red As Integer
        Property Green As Integer
        Property Blue As Integer
    End Interface

    Public Interface IHsvColor
        Inherits IColor
        Property Hue As Integer
        Property Saturation As Integer
        Property Value As Integer
    End Interface

    ''' <summary>A colour held as red, green and blue (0 to 255), readable also as HSV.</summary>
    Public Class RgbColor
        Implements IRgbColor, IHsvColor

        ''' <summary>
        ''' RgbColor here also implements IHsvColor, and HsvColor inherits IRgbColor from it, so
        ''' casts between the two interfaces succeed; in ArcObjects RgbColor has no IHsvColor and
        ''' HsvColor has no IRgbColor, so such casts fail.
        ''' </summary>
        Protected m_r, m_g, m_b As Integer

        Public Property RGB As Integer Implements IColor.RGB
            Get
                Return m_r + (m_g << 8) + (m_b << 16)
            End Get
            Set(ByVal value As Integer)
                m_r = value And &HFF : m_g = (value >> 8) And &HFF : m_b = (value >> 16) And &HFF
            End Set
        End Property

        Public Property Red As Integer Implements IRgbColor.Red
            Get
                Return m_r
            End Get
            Set(ByVal value As Integer)
                m_r = Clamp(value)
            End Set
        End Property

        Public Property Green As Integer Implements IRgbColor.Green
            Get
                Return m_g
            End Get
            Set(ByVal value As Integer)
                m_g = Clamp(value)
            End Set
        End Property

        Public Property Blue As Integer Implements IRgbColor.Blue
            Get
                Return m_b
            End Get
            Set(ByVal value As Integer)
                m_b = Clamp(value)
            End Set
        End Property

        ''' <summary>Hue in degrees (0 to 359).</summary>
        Public Property Hue As Integer Implements IHsvColor.Hue
            Get
                Return CInt(Math.Round(ToHsv()(0))) Mod 360
            End Get
            Set(ByVal value As Integer)
                Dim hsv = ToHsv()
                FromHsv(value, hsv(1), hsv(2))
            End Set
        End Property

        ''' <summary>Saturation in percent (0 to 100).</summary>
        Public Property Saturation As Integer Implements IHsvColor.Saturation
            Get
                Return CInt(Math.Round(ToHsv()(1)))
            End Get
            Set(ByVal value As Integer)
                Dim hsv = ToHsv()
                FromHsv(hsv(0), value, hsv(2))
            End Set
        End Property

        ''' <summary>Value (brightness) in percent (0 to 100).</summary>
        Public Property Value As Integer Implements IHsvColor.Value
            Get
                Return CInt(Math.Round(ToHsv()(2)))
            End Get
            Set(ByVal v As Integer)
                Dim hsv = ToHsv()
                FromHsv(hsv(0), hsv(1), v)
            End Set
        End Property

        Private Shared Function Clamp(ByVal v As Integer) As Integer
            Return Math.Max(0, Math.Min(255, v))
        End Function

        ''' <summary>Hue (degrees), saturation and value (percent).</summary>
        Friend Function ToHsv() As Double()
            Dim r As Double = m_r / 255.0, g As Double = m_g / 255.0, b As Double = m_b / 255.0
            Dim mx As Double = Math.Max(r, Math.Max(g, b)), mn As Double = Math.Min(r, Math.Min(g, b))
            Dim d As Double = mx - mn
            Dim h As Double = 0
            If d > 0 Then
                If mx = r Then
                    h = 60 * (((g - b) / d) Mod 6)
                ElseIf mx = g Then
                    h = 60 * ((b - r) / d + 2)
                Else
                    h = 60 * ((r - g) / d + 4)
                End If
            End If
            If h < 0 Then h += 360
            Return New Double() {h, If(mx = 0, 0, d / mx * 100), mx * 100}
        End Function

        Friend Sub FromHsv(ByVal h As Double, ByVal s As Double, ByVal v As Double)
            h = ((h Mod 360) + 360) Mod 360 : s = Math.Max(0, Math.Min(100, s)) / 100 : v = Math.Max(0, Math.Min(100, v)) / 100
            Dim c As Double = v * s, x As Double = c * (1 - Math.Abs((h / 60) Mod 2 - 1)), m As Double = v - c
            Dim r, g, b As Double
            Select Case CInt(Math.Floor(h / 60))
                Case 0 : r = c : g = x : b = 0
                Case 1 : r = x : g = c : b = 0
                Case 2 : r = 0 : g = c : b = x
                Case 3 : r = 0 : g = x : b = c
                Case 4 : r = x : g = 0 : b = c
                Case Else : r = c : g = 0 : b = x
            End Select
            m_r = CInt(Math.Round((r + m) * 255)) : m_g = CInt(Math.Round((g + m) * 255)) : m_b = CInt(Math.Round((b + m) * 255))
        End Sub
    End Class


    ''' <summary>A colour set by hue, saturation and value.</summary>
    Public Class HsvColor
        Inherits RgbColor
    End Class

    '---------------- colour ramps

    Public Interface IEnumColors
        Function [Next]() As IColor
        Sub Reset()
    End Interface

    Public Interface IColorRamp
        ReadOnly Property Colors As IEnumColors
        Property Size As Integer
        ReadOnly Property Color(ByVal index As Integer) As IColor
        Sub CreateRamp(ByRef ok As Boolean)
    End Interface

    Public Interface IAlgorithmicColorRamp
        Inherits IColorRamp
        Property Algorithm As esriColorRampAlgorithm
        Property FromColor As IColor
        Property ToColor As IColor
    End Interface

    Public Interface IRandomColorRamp
        Inherits IColorRamp
    End Interface

    Friend Class EnumColors
        Implements IEnumColors
        Private ReadOnly m_colors As List(Of IColor)
        Private m_pos As Integer
        Friend Sub New(ByVal colors As List(Of IColor))
            m_colors = New List(Of IColor)(colors)
        End Sub
        Public Function [Next]() As IColor Implements IEnumColors.Next
            If m_pos >= m_colors.Count Then Return Nothing
            m_pos += 1
            Return m_colors(m_pos - 1)
        End Function
        Public Sub Reset() Implements IEnumColors.Reset
            m_pos = 0
        End Sub
    End Class

    ''' <summary>Size colours made by CreateRamp; Color and Colors read them.</summary>
    Public MustInherit Class ColorRampBase
        Implements IColorRamp

        Protected ReadOnly m_colors As New List(Of IColor)

        Public Property Size As Integer Implements IColorRamp.Size

        Public ReadOnly Property Colors As IEnumColors Implements IColorRamp.Colors
            Get
                Return New EnumColors(m_colors)
            End Get
        End Property

        Public ReadOnly Property Color(ByVal index As Integer) As IColor Implements IColorRamp.Color
            Get
                Return m_colors(index)
            End Get
        End Property

        Public MustOverride Sub CreateRamp(ByRef ok As Boolean) Implements IColorRamp.CreateRamp
    End Class

    ''' <summary>Size colours evenly spaced from FromColor to ToColor in HSV or CIE Lab.</summary>
    Public Class AlgorithmicColorRamp
        Inherits ColorRampBase
        Implements IAlgorithmicColorRamp

        Public Property Algorithm As esriColorRampAlgorithm Implements IAlgorithmicColorRamp.Algorithm
        Public Property FromColor As IColor Implements IAlgorithmicColorRamp.FromColor
        Public Property ToColor As IColor Implements IAlgorithmicColorRamp.ToColor

        Public Overrides Sub CreateRamp(ByRef ok As Boolean)
            m_colors.Clear()
            ok = FromColor IsNot Nothing AndAlso ToColor IsNot Nothing AndAlso Size > 0
            If Not ok Then Return
            Dim c1 As New RgbColor() With {.RGB = FromColor.RGB}, c2 As New RgbColor() With {.RGB = ToColor.RGB}
            For i As Integer = 0 To Size - 1
                Dim t As Double = If(Size = 1, 0, i / (Size - 1))
                Dim c As New RgbColor()
                ' Any algorithm other than HSV, esriLabLChAlgorithm included, is blended here in
                ' CIE Lab, whereas ArcObjects blends esriLabLChAlgorithm through lightness, chroma
                ' and hue.
                If Algorithm = esriColorRampAlgorithm.esriHSVAlgorithm Then
                    Dim a = c1.ToHsv(), b = c2.ToHsv()
                    Dim dh As Double = b(0) - a(0)
                    If dh > 180 Then dh -= 360
                    If dh < -180 Then dh += 360
                    c.FromHsv(a(0) + dh * t, a(1) + (b(1) - a(1)) * t, a(2) + (b(2) - a(2)) * t)
                Else
                    Dim a = ToLab(c1), b = ToLab(c2)
                    FromLab(c, a(0) + (b(0) - a(0)) * t, a(1) + (b(1) - a(1)) * t, a(2) + (b(2) - a(2)) * t)
                End If
                m_colors.Add(c)
            Next
        End Sub

        Private Shared Function Lin(ByVal v As Integer) As Double
            Dim c As Double = v / 255.0
            Return If(c <= 0.04045, c / 12.92, Math.Pow((c + 0.055) / 1.055, 2.4))
        End Function

        Private Shared Function Gam(ByVal c As Double) As Integer
            Dim v As Double = If(c <= 0.0031308, 12.92 * c, 1.055 * Math.Pow(c, 1 / 2.4) - 0.055)
            Return CInt(Math.Round(Math.Max(0, Math.Min(1, v)) * 255))
        End Function

        Private Shared Function F(ByVal t As Double) As Double
            Return If(t > 216.0 / 24389, Math.Pow(t, 1 / 3.0), (24389.0 / 27 * t + 16) / 116)
        End Function

        Private Shared Function FInv(ByVal t As Double) As Double
            Return If(t * t * t > 216.0 / 24389, t * t * t, (116 * t - 16) * 27 / 24389.0)
        End Function

        ''' <summary>CIE L*a*b* (D65) of an sRGB colour.</summary>
        Private Shared Function ToLab(ByVal c As RgbColor) As Double()
            Dim r = Lin(c.Red), g = Lin(c.Green), b = Lin(c.Blue)
            Dim x = (0.4124 * r + 0.3576 * g + 0.1805 * b) / 0.95047
            Dim y = 0.2126 * r + 0.7152 * g + 0.0722 * b
            Dim z = (0.0193 * r + 0.1192 * g + 0.9505 * b) / 1.08883
            Return New Double() {116 * F(y) - 16, 500 * (F(x) - F(y)), 200 * (F(y) - F(z))}
        End Function

        Private Shared Sub FromLab(ByVal c As RgbColor, ByVal l As Double, ByVal a As Double, ByVal bb As Double)
            Dim fy = (l + 16) / 116, fx = fy + a / 500, fz = fy - bb / 200
            Dim x = FInv(fx) * 0.95047, y = FInv(fy), z = FInv(fz) * 1.08883
            c.Red = Gam(3.2406 * x - 1.5372 * y - 0.4986 * z)
            c.Green = Gam(-0.9689 * x + 1.8758 * y + 0.0415 * z)
            c.Blue = Gam(0.0557 * x - 0.204 * y + 1.057 * z)
        End Sub
    End Class


    ''' <summary>Size colours of random hue, saturation 50-100 % and value 60-100 %.</summary>
    Public Class RandomColorRamp
        Inherits ColorRampBase
        Implements IRandomColorRamp

        Public Overrides Sub CreateRamp(ByRef ok As Boolean)
            m_colors.Clear()
            ok = Size > 0
            Dim rnd As New Random()
            For i As Integer = 1 To Size
                Dim c As New RgbColor()
                c.FromHsv(rnd.Next(0, 360), rnd.Next(50, 101), rnd.Next(60, 101))
                m_colors.Add(c)
            Next
        End Sub
    End Class


    '---------------- symbols

    Public Interface ISymbol
        Sub SetupDC(ByVal hDC As Integer, ByVal transformation As ITransformation)
        Sub Draw(ByVal geometry As IGeometry)
        Sub ResetDC()
    End Interface

    Public Interface ILineSymbol
        Property Color As IColor
        Property Width As Double
    End Interface

    Public Interface ISimpleLineSymbol
        Inherits ILineSymbol
        Property Style As esriSimpleLineStyle
    End Interface

    Public Interface IFillSymbol
        Property Color As IColor
        Property Outline As ILineSymbol
    End Interface

    Public Interface ISimpleFillSymbol
        Inherits IFillSymbol
        Property Style As esriSimpleFillStyle
    End Interface

    Public Interface IMarkerSymbol
        Property Color As IColor
        Property Size As Double
        Property Angle As Double
        Property XOffset As Double
        Property YOffset As Double
    End Interface

    Public Interface ISimpleMarkerSymbol
        Inherits IMarkerSymbol
        Property Style As esriSimpleMarkerStyle
    End Interface

    Public Interface ICharacterMarkerSymbol
        Inherits IMarkerSymbol
        Property CharacterIndex As Integer
        Property Font As stdole.IFontDisp
    End Interface

    ''' <summary>
    ''' The values a symbol holds. Draw paints nothing; it asks only that SetupDC was called first.
    ''' </summary>
    Public MustInherit Class SymbolBase
        Implements ISymbol

        Private m_dc As Integer

        ''' <summary>
        ''' The transformation is ignored and only the handle kept, and a handle of 0 counts as not
        ''' set up, so Draw then throws; in ArcObjects the symbol uses the transformation to place
        ''' geometry on the device.
        ''' </summary>
        Public Sub SetupDC(ByVal hDC As Integer, ByVal transformation As ITransformation) Implements ISymbol.SetupDC
            m_dc = hDC
        End Sub

        Public Sub Draw(ByVal geometry As IGeometry) Implements ISymbol.Draw
            If m_dc = 0 Then Throw New InvalidOperationException("SetupDC was not called before Draw.")
        End Sub

        Public Sub ResetDC() Implements ISymbol.ResetDC
            m_dc = 0
        End Sub
    End Class

    Public Class SimpleLineSymbol
        Inherits SymbolBase
        Implements ISimpleLineSymbol
        Public Property Color As IColor = New RgbColor() Implements ILineSymbol.Color
        Public Property Width As Double = 1 Implements ILineSymbol.Width
        Public Property Style As esriSimpleLineStyle Implements ISimpleLineSymbol.Style
    End Class

    Public Class SimpleLineSymbolClass
        Inherits SimpleLineSymbol
    End Class

    Public Class SimpleFillSymbol
        Inherits SymbolBase
        Implements ISimpleFillSymbol
        Public Property Color As IColor = New RgbColor() With {.RGB = &HC0C0C0} Implements IFillSymbol.Color
        Public Property Outline As ILineSymbol = New SimpleLineSymbol() Implements IFillSymbol.Outline
        Public Property Style As esriSimpleFillStyle Implements ISimpleFillSymbol.Style
    End Class

    Public Class SimpleFillSymbolClass
        Inherits SimpleFillSymbol
    End Class

    Public Class SimpleMarkerSymbol
        Inherits SymbolBase
        Implements ISimpleMarkerSymbol
        Public Property Color As IColor = New RgbColor() Implements IMarkerSymbol.Color
        Public Property Size As Double = 8 Implements IMarkerSymbol.Size
        Public Property Angle As Double Implements IMarkerSymbol.Angle
        Public Property XOffset As Double Implements IMarkerSymbol.XOffset
        Public Property YOffset As Double Implements IMarkerSymbol.YOffset
        Public Property Style As esriSimpleMarkerStyle Implements ISimpleMarkerSymbol.Style
    End Class


    Public Class CharacterMarkerSymbol
        Inherits SymbolBase
        Implements ICharacterMarkerSymbol
        Public Property Color As IColor = New RgbColor() Implements IMarkerSymbol.Color
        Public Property Size As Double = 8 Implements IMarkerSymbol.Size
        Public Property Angle As Double Implements IMarkerSymbol.Angle
        Public Property XOffset As Double Implements IMarkerSymbol.XOffset
        Public Property YOffset As Double Implements IMarkerSymbol.YOffset
        Public Property CharacterIndex As Integer Implements ICharacterMarkerSymbol.CharacterIndex
        Public Property Font As stdole.IFontDisp Implements ICharacterMarkerSymbol.Font
    End Class

    Public Class CharacterMarkerSymbolClass
        Inherits CharacterMarkerSymbol
    End Class

    '---------------- display and display transformation

    Public Interface IDisplayTransformation
        Inherits ITransformation
        ''' <summary>The full extent of the data.</summary>
        Property Bounds As IEnvelope
        ''' <summary>The extent shown in the device frame.</summary>
        Property VisibleBounds As IEnvelope
        ''' <summary>The device's pixels in screen coordinates.</summary>
        Property DeviceFrame As tagRECT
        ''' <summary>Dots per inch of the device.</summary>
        Property Resolution As Double
        Function ToMapPoint(ByVal x As Integer, ByVal y As Integer) As IPoint
        Sub FromMapPoint(ByVal mapPoint As IPoint, ByRef x As Integer, ByRef y As Integer)
        Function FromPoints(ByVal points As Double) As Double
    End Interface

    Public Interface IDisplay
        ReadOnly Property DisplayTransformation As IDisplayTransformation
        ReadOnly Property hDC As Integer
    End Interface

    Public Interface IScreenDisplay
        Inherits IDisplay
        ReadOnly Property hWnd As Integer
    End Interface

    Public Interface IAppDisplay
        Inherits IScreenDisplay
        ReadOnly Property FocusScreen As IScreenDisplay
    End Interface

    ''' <summary>
    ''' The visible extent shown in a device frame of pixels: screen points to map points and back.
    ''' Setting VisibleBounds keeps the frame's aspect: the extent is widened to fit it.
    ''' </summary>
    Public Class DisplayTransformation
        Implements IDisplayTransformation

        Private m_visible As IEnvelope
        Private m_frame As tagRECT = New tagRECT With {.left = 0, .top = 0, .right = 800, .bottom = 600}

        Public Property Bounds As IEnvelope Implements IDisplayTransformation.Bounds
        Public Property Resolution As Double = 96 Implements IDisplayTransformation.Resolution

        Public Property DeviceFrame As tagRECT Implements IDisplayTransformation.DeviceFrame
            Get
                Return m_frame
            End Get
            Set(ByVal value As tagRECT)
                m_frame = value
                If m_visible IsNot Nothing Then VisibleBounds = m_visible
            End Set
        End Property

        Public Property VisibleBounds As IEnvelope Implements IDisplayTransformation.VisibleBounds
            Get
                If m_visible Is Nothing AndAlso Bounds IsNot Nothing Then VisibleBounds = Bounds
                Return m_visible
            End Get
            Set(ByVal value As IEnvelope)
                If value Is Nothing OrElse value.IsEmpty Then m_visible = value : Return
                Dim w As Double = Math.Max(value.Width, 0.000000001), h As Double = Math.Max(value.Height, 0.000000001)
                Dim fw As Double = Math.Max(1, m_frame.right - m_frame.left), fh As Double = Math.Max(1, m_frame.bottom - m_frame.top)
                Dim scale As Double = Math.Max(w / fw, h / fh)
                Dim cx As Double = (value.XMin + value.XMax) / 2, cy As Double = (value.YMin + value.YMax) / 2
                Dim e As IEnvelope = New Envelope()
                e.PutCoords(cx - scale * fw / 2, cy - scale * fh / 2, cx + scale * fw / 2, cy + scale * fh / 2)
                e.SpatialReference = value.SpatialReference
                m_visible = e
            End Set
        End Property

        ''' <summary>Map units per pixel (1 where no extent is shown yet).</summary>
        Private ReadOnly Property UnitsPerPixel As Double
            Get
                Dim v As IEnvelope = VisibleBounds
                If v Is Nothing OrElse v.IsEmpty Then Return 1
                Return v.Width / Math.Max(1, m_frame.right - m_frame.left)
            End Get
        End Property

        Public Function ToMapPoint(ByVal x As Integer, ByVal y As Integer) As IPoint Implements IDisplayTransformation.ToMapPoint
            Dim v As IEnvelope = VisibleBounds
            Dim u As Double = UnitsPerPixel
            Dim p As IPoint = New Point()
            If v Is Nothing OrElse v.IsEmpty Then
                p.PutCoords(x - m_frame.left, m_frame.bottom - y)
            Else
                p.PutCoords(v.XMin + (x - m_frame.left) * u, v.YMax - (y - m_frame.top) * u)
                p.SpatialReference = v.SpatialReference
            End If
            Return p
        End Function

        Public Sub FromMapPoint(ByVal mapPoint As IPoint, ByRef x As Integer, ByRef y As Integer) Implements IDisplayTransformation.FromMapPoint
            Dim v As IEnvelope = VisibleBounds
            Dim u As Double = UnitsPerPixel
            If v Is Nothing OrElse v.IsEmpty Then
                x = CInt(Math.Round(mapPoint.X)) + m_frame.left : y = m_frame.bottom - CInt(Math.Round(mapPoint.Y))
            Else
                x = m_frame.left + CInt(Math.Round((mapPoint.X - v.XMin) / u))
                y = m_frame.top + CInt(Math.Round((v.YMax - mapPoint.Y) / u))
            End If
        End Sub

        ''' <summary>A distance in points (1/72 inch) as map units at the current scale.</summary>
        Public Function FromPoints(ByVal points As Double) As Double Implements IDisplayTransformation.FromPoints
            Return points / 72.0 * Resolution * UnitsPerPixel
        End Function
    End Class

    Public Class DisplayTransformationClass
        Inherits DisplayTransformation
    End Class

    ''' <summary>A window's display: its transformation, and the window and device context a host gives it.</summary>
    Public Class ScreenDisplay
        Implements IScreenDisplay

        Public ReadOnly Property DisplayTransformation As IDisplayTransformation = New DisplayTransformation() Implements IDisplay.DisplayTransformation
        Public Property hDC As Integer Implements IDisplay.hDC
        Public Property hWnd As Integer Implements IScreenDisplay.hWnd
    End Class

    ''' <summary>The application's display: the screen display of the document's active view.</summary>
    Public Class AppDisplay
        Implements IAppDisplay

        ''' <summary>The view whose display this is (an IActiveView).</summary>
        Public Property View As Object

        Private ReadOnly Property Screen As IScreenDisplay
            Get
                Return CType(CType(View, ESRI.ArcGIS.Carto.IActiveView).ScreenDisplay, IScreenDisplay)
            End Get
        End Property

        Public ReadOnly Property DisplayTransformation As IDisplayTransformation Implements IDisplay.DisplayTransformation
            Get
                Return Screen.DisplayTransformation
            End Get
        End Property

        Public ReadOnly Property hDC As Integer Implements IDisplay.hDC
            Get
                Return Screen.hDC
            End Get
        End Property

        Public ReadOnly Property hWnd As Integer Implements IScreenDisplay.hWnd
            Get
                Return Screen.hWnd
            End Get
        End Property

        ''' <summary>The screen display of the view that has the focus.</summary>
        Public ReadOnly Property FocusScreen As IScreenDisplay Implements IAppDisplay.FocusScreen
            Get
                Return Screen
            End Get
        End Property
    End Class

End Namespace

Namespace stdole

    ''' <summary>Any object, as COM's base interface.</summary>
    Public Interface IUnknown
    End Interface

    Public Interface IFontDisp
        Property Name As String
        Property Size As Decimal
    End Interface

    ''' <summary>A font as its name and size.</summary>
    Public Class StdFont
        Implements IFontDisp
        Public Property Name As String = "Arial" Implements IFontDisp.Name
        Public Property Size As Decimal = 8 Implements IFontDisp.Size
    End Class

End Namespace
