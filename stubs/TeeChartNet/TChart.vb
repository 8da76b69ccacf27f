' Stand-in for the Steema TeeChart .NET chart control (Steema.TeeChart): only the members the
' project calls. TChart is a Control that draws its series (lines and points) with GDI+ over two
' linear axes scaled to the data.
Imports System.Drawing
Imports System.Windows.Forms

Namespace Steema.TeeChart

    ''' <summary>The chart control: a header, a legend, two axes and the series drawn inside the panel margins.</summary>
    Public Class TChart
        Inherits Control

        Private ReadOnly m_aspect As New Aspect()
        Private ReadOnly m_axes As New Axes()
        Private ReadOnly m_header As New Title()
        Private ReadOnly m_legend As New Legend()
        Private ReadOnly m_panel As New Panel()
        Private ReadOnly m_zoom As New Zoom()
        Private ReadOnly m_series As SeriesCollection
        Private ReadOnly m_chart As Chart

        Public Sub New()
            m_series = New SeriesCollection(Me)
            m_chart = New Chart(Me)
            SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw Or ControlStyles.UserPaint Or ControlStyles.SupportsTransparentBackColor, True)
        End Sub

        Public ReadOnly Property Aspect As Aspect
            Get
                Return m_aspect
            End Get
        End Property

        Public ReadOnly Property Axes As Axes
            Get
                Return m_axes
            End Get
        End Property

        Public ReadOnly Property Header As Title
            Get
                Return m_header
            End Get
        End Property

        Public ReadOnly Property Legend As Legend
            Get
                Return m_legend
            End Get
        End Property

        Public ReadOnly Property Panel As Panel
            Get
                Return m_panel
            End Get
        End Property

        Public ReadOnly Property Zoom As Zoom
            Get
                Return m_zoom
            End Get
        End Property

        Public ReadOnly Property Series As SeriesCollection
            Get
                Return m_series
            End Get
        End Property

        ''' <summary>The chart drawing: its size is the control's client size.</summary>
        Public ReadOnly Property Chart As Chart
            Get
                Return m_chart
            End Get
        End Property

        ''' <summary>The rectangle the axes span, inside the panel margins (percent of the size) and the room for titles and labels.</summary>
        Friend Function PlotRectangle() As Rectangle
            Dim w As Integer = Math.Max(ClientSize.Width, 1)
            Dim h As Integer = Math.Max(ClientSize.Height, 1)
            Dim left As Integer = CInt(w * m_panel.MarginLeft / 100.0R) + 60
            Dim right As Integer = CInt(w * m_panel.MarginRight / 100.0R) + 15
            Dim top As Integer = CInt(h * m_panel.MarginTop / 100.0R) + If(m_header.Visible, 30, 12)
            Dim bottom As Integer = CInt(h * m_panel.MarginBottom / 100.0R) + 45
            Return New Rectangle(left, top, Math.Max(w - left - right, 1), Math.Max(h - top - bottom, 1))
        End Function

        ''' <summary>The data range over the visible series (all series when none is visible); a flat range is widened by one.</summary>
        Friend Sub DataRange(ByRef xMin As Double, ByRef xMax As Double, ByRef yMin As Double, ByRef yMax As Double)
            xMin = Double.MaxValue : xMax = Double.MinValue : yMin = Double.MaxValue : yMax = Double.MinValue
            For pass As Integer = 0 To 1
                For Each s As Styles.Series In m_series
                    If pass = 0 AndAlso Not s.Visible Then Continue For
                    For i As Integer = 0 To s.Count - 1
                        xMin = Math.Min(xMin, s.XValues(i)) : xMax = Math.Max(xMax, s.XValues(i))
                        yMin = Math.Min(yMin, s.YValues(i)) : yMax = Math.Max(yMax, s.YValues(i))
                    Next
                Next
                If xMin <= xMax Then Exit For
            Next
            If xMin > xMax Then xMin = 0 : xMax = 1 : yMin = 0 : yMax = 1
            If xMax = xMin Then xMin -= 0.5 : xMax += 0.5
            If yMax = yMin Then yMin -= 0.5 : yMax += 0.5
        End Sub

        Friend Function ValueToScreenX(ByVal x As Double) As Single
            Dim r As Rectangle = PlotRectangle()
            Dim x0, x1, y0, y1 As Double
            DataRange(x0, x1, y0, y1)
            Return CSng(r.Left + (x - x0) / (x1 - x0) * r.Width)
        End Function

        Friend Function ValueToScreenY(ByVal y As Double) As Single
            Dim r As Rectangle = PlotRectangle()
            Dim x0, x1, y0, y1 As Double
            DataRange(x0, x1, y0, y1)
            Return CSng(r.Bottom - (y - y0) / (y1 - y0) * r.Height)
        End Function

        Friend Function ScreenToValueX(ByVal px As Integer) As Double
            Dim r As Rectangle = PlotRectangle()
            Dim x0, x1, y0, y1 As Double
            DataRange(x0, x1, y0, y1)
            Return x0 + (px - r.Left) / r.Width * (x1 - x0)
        End Function

        Friend Function ScreenToValueY(ByVal py As Integer) As Double
            Dim r As Rectangle = PlotRectangle()
            Dim x0, x1, y0, y1 As Double
            DataRange(x0, x1, y0, y1)
            Return y0 + (r.Bottom - py) / r.Height * (y1 - y0)
        End Function

        Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
            MyBase.OnPaint(e)
            Dim g As Graphics = e.Graphics
            g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
            Dim back As Color = m_panel.Brush.Color
            If back.A = 0 Then back = SystemColors.Window
            ' The background is drawn opaque in the brush colour only. The panel's bevels, border
            ' pen and gradient transparency are never drawn. TeeChart draws the bevel and border,
            ' and honours transparency.
            Using b As New SolidBrush(Color.FromArgb(255, back))
                g.FillRectangle(b, ClientRectangle)
            End Using
            Dim r As Rectangle = PlotRectangle()
            Dim x0, x1, y0, y1 As Double
            DataRange(x0, x1, y0, y1)

            Using f As New Font("Arial", 8.0F), axisPen As New Pen(Color.Black, 1)
                If m_header.Visible Then
                    ' The header lines are joined with spaces onto one row. TeeChart puts each
                    ' entry of Lines on its own row.
                    g.DrawString(String.Join(" ", m_header.Lines), f, Brushes.Black, ClientSize.Width / 2.0F - g.MeasureString(String.Join(" ", m_header.Lines), f).Width / 2, 8)
                End If
                g.DrawRectangle(axisPen, r)
                DrawAxis(g, f, axisPen, m_axes.Bottom, r, x0, x1, True)
                DrawAxis(g, f, axisPen, m_axes.Left, r, y0, y1, False)

                g.SetClip(r)
                For Each s As Styles.Series In m_series
                    If s.Visible Then s.Draw(g, Me)
                Next
                g.ResetClip()

                ' The legend is drawn as colour swatches inside the top-right corner of the plot.
                ' The legend's own Lines are not used. TeeChart places its legend outside the
                ' plot, to the right by default.
                If m_legend.Visible Then
                    Dim ly As Single = r.Top + 4
                    For Each s As Styles.Series In m_series
                        If Not s.Visible Then Continue For
                        Using sb As New SolidBrush(s.Color)
                            g.FillRectangle(sb, r.Right - 90, ly + 3, 10, 6)
                        End Using
                        g.DrawString(s.Title, f, Brushes.Black, r.Right - 76, ly)
                        ly += 14
                    Next
                End If
            End Using
        End Sub

        ''' <summary>Draws one axis: about five labelled major ticks at round steps, MinorTickCount minor ticks between them, and its title.</summary>
        Private Sub DrawAxis(ByVal g As Graphics, ByVal f As Font, ByVal p As Pen, ByVal ax As Axis, ByVal r As Rectangle, ByVal v0 As Double, ByVal v1 As Double, ByVal horizontal As Boolean)
            If Not ax.Visible Then Return
            Dim rawStep As Double = (v1 - v0) / 5
            Dim mag As Double = Math.Pow(10, Math.Floor(Math.Log10(rawStep)))
            Dim stepV As Double = mag
            For Each m As Double In New Double() {1, 2, 5, 10}
                If m * mag >= rawStep Then stepV = m * mag : Exit For
            Next
            Dim tickOut As Integer = If(ax.TicksInner.Visible, -4, 4)
            Dim first As Double = Math.Ceiling(v0 / stepV) * stepV
            Dim v As Double = first - stepV
            While v <= v1 + stepV * 0.000001
                For k As Integer = 1 To ax.MinorTickCount
                    Dim mv As Double = v + stepV * k / (ax.MinorTickCount + 1)
                    If mv < v0 OrElse mv > v1 Then Continue For
                    Dim mp As Single = AxisPos(mv, v0, v1, r, horizontal)
                    If horizontal Then g.DrawLine(p, mp, r.Bottom, mp, r.Bottom + tickOut \ 2) Else g.DrawLine(p, r.Left, mp, r.Left - tickOut \ 2, mp)
                Next
                If v >= v0 - stepV * 0.000001 Then
                    Dim pos As Single = AxisPos(v, v0, v1, r, horizontal)
                    Dim label As String = Math.Round(v, 10).ToString("G6")
                    Dim sz As SizeF = g.MeasureString(label, f)
                    If horizontal Then
                        g.DrawLine(p, pos, r.Bottom, pos, r.Bottom + tickOut)
                        g.DrawString(label, f, Brushes.Black, pos - sz.Width / 2, r.Bottom + 6)
                    Else
                        g.DrawLine(p, r.Left, pos, r.Left - tickOut, pos)
                        g.DrawString(label, f, Brushes.Black, r.Left - 6 - sz.Width, pos - sz.Height / 2)
                    End If
                End If
                v += stepV
            End While
            Dim t As String = ax.Title.Caption
            If String.IsNullOrEmpty(t) Then t = String.Join(" ", ax.Title.Lines)
            If Not String.IsNullOrEmpty(t) Then
                Dim tsz As SizeF = g.MeasureString(t, f)
                If horizontal Then
                    g.DrawString(t, f, Brushes.Black, r.Left + r.Width / 2.0F - tsz.Width / 2, r.Bottom + 24)
                Else
                    Dim state As Drawing2D.GraphicsState = g.Save()
                    g.TranslateTransform(8, r.Top + r.Height / 2.0F + tsz.Width / 2)
                    g.RotateTransform(-90)
                    g.DrawString(t, f, Brushes.Black, 0, 0)
                    g.Restore(state)
                End If
            End If
        End Sub

        Private Shared Function AxisPos(ByVal v As Double, ByVal v0 As Double, ByVal v1 As Double, ByVal r As Rectangle, ByVal horizontal As Boolean) As Single
            If horizontal Then Return CSng(r.Left + (v - v0) / (v1 - v0) * r.Width)
            Return CSng(r.Bottom - (v - v0) / (v1 - v0) * r.Height)
        End Function
    End Class

    ''' <summary>The chart drawing's size.</summary>
    Public Class Chart
        Private ReadOnly m_owner As TChart
        Friend Sub New(ByVal owner As TChart)
            m_owner = owner
        End Sub
        Public ReadOnly Property Width As Integer
            Get
                Return Math.Max(m_owner.ClientSize.Width, 1)
            End Get
        End Property
        Public ReadOnly Property Height As Integer
            Get
                Return Math.Max(m_owner.ClientSize.Height, 1)
            End Get
        End Property
    End Class

    ''' <summary>The series held by a chart; adding one ties it to the chart and redraws.</summary>
    Public Class SeriesCollection
        Inherits System.Collections.ObjectModel.Collection(Of Styles.Series)
        Private ReadOnly m_owner As TChart
        Friend Sub New(ByVal owner As TChart)
            m_owner = owner
        End Sub
        Protected Overrides Sub InsertItem(ByVal index As Integer, ByVal item As Styles.Series)
            MyBase.InsertItem(index, item)
            item.Chart = m_owner
            m_owner.Invalidate()
        End Sub
    End Class

    Public Class Aspect
        ''' <summary>
        ''' View3D is kept but never read, so the chart is always drawn flat. TeeChart draws a 3D
        ''' view when this is True.
        ''' </summary>
        Public Property View3D As Boolean = True
    End Class

    Public Class Axes
        Public ReadOnly Property Bottom As New Axis()
        Public ReadOnly Property Left As New Axis()
    End Class

    Public Class Axis
        Friend Property Visible As Boolean = True
        Public ReadOnly Property Title As New AxisTitle()
        Public ReadOnly Property TicksInner As New Ticks()
        Public Property MinorTickCount As Integer = 3
    End Class

    Public Class AxisTitle
        Inherits Drawing.TextShape
        Public Property Caption As String = ""
    End Class

    Public Class Ticks
        Public Property Visible As Boolean
    End Class

    ''' <summary>The chart header (and footer) text.</summary>
    Public Class Title
        Inherits Drawing.TextShape
        ''' <summary>
        ''' AdjustFrame is stored and ignored.
        ''' </summary>
        Public Property AdjustFrame As Boolean = True
    End Class

    Public Class Legend
        Inherits Drawing.TextShape
    End Class

    ''' <summary>The chart background: its colour, border pen, bevels and margins (percent of the size).</summary>
    Public Class Panel
        Public ReadOnly Property Bevel As New Drawing.Bevel()
        Public ReadOnly Property Brush As New Drawing.ChartBrush()
        Public ReadOnly Property Pen As New Drawing.ChartPen()
        Public Property MarginBottom As Double = 4
        Public Property MarginLeft As Double = 3
        Friend Property MarginRight As Double = 3
        Friend Property MarginTop As Double = 4
    End Class

    Public Class Zoom
        ''' <summary>
        ''' These members only hold values. No mouse zoom is done here. TeeChart lets the user drag
        ''' a rectangle to zoom by default, using MinPixels and this pen.
        ''' </summary>
        Public Property MinPixels As Integer = 16
        Public ReadOnly Property Pen As New Drawing.ChartPen()
    End Class

End Namespace

Namespace Steema.TeeChart.Drawing

    Public Class Shape
        Public Property Visible As Boolean = True
    End Class

    Public Class TextShape
        Inherits Shape
        Public Property Lines As String() = New String() {}
    End Class

    Public Enum BevelStyles
        None
        Lowered
        Raised
    End Enum

    Public Class Bevel
        Public Property ColorTwo As Color = Color.Gray
        Public Property Inner As BevelStyles = BevelStyles.None
        Public Property Outer As BevelStyles = BevelStyles.Raised
    End Class

    Public Class ChartPen
        Public Property Color As Color = Color.Black
        Public Property Width As Integer = 1
        Friend Property Visible As Boolean = True
    End Class

    Public Class Gradient
        Public Property Transparency As Integer
    End Class

    Public Class ChartBrush
        Public Property Color As Color = Color.White
        Public ReadOnly Property Gradient As New Gradient()
    End Class

End Namespace

Namespace Steema.TeeChart.Styles

    ''' <summary>A series of (x, y) values with a colour per point; drawn by the chart over its axes.</summary>
    Public MustInherit Class Series
        Friend ReadOnly XValues As New List(Of Double)
        Friend ReadOnly YValues As New List(Of Double)
        Friend ReadOnly Colors As New List(Of Color)
        Private m_visible As Boolean = True
        Private m_color As Color = Color.Red
        Friend Chart As TChart

        Public Property Title As String = ""

        Public Property Visible As Boolean
            Get
                Return m_visible
            End Get
            Set(ByVal value As Boolean)
                m_visible = value
                Refresh()
            End Set
        End Property

        Public Overridable Property Color As Color
            Get
                Return m_color
            End Get
            Set(ByVal value As Color)
                m_color = value
                Refresh()
            End Set
        End Property

        Friend ReadOnly Property Count As Integer
            Get
                Return XValues.Count
            End Get
        End Property

        ''' <summary>Adds one point and returns its index.</summary>
        Public Function Add(ByVal x As Double, ByVal y As Double, ByVal color As Color) As Integer
            XValues.Add(x) : YValues.Add(y) : Colors.Add(color)
            Refresh()
            Return XValues.Count - 1
        End Function

        Public Sub Clear()
            XValues.Clear() : YValues.Clear() : Colors.Clear()
            Refresh()
        End Sub

        ''' <summary>The x value under a horizontal pixel of the chart.</summary>
        Public Function XScreenToValue(ByVal screenX As Integer) As Double
            If Chart Is Nothing Then Return screenX
            Return Chart.ScreenToValueX(screenX)
        End Function

        ''' <summary>The y value under a vertical pixel of the chart.</summary>
        Public Function YScreenToValue(ByVal screenY As Integer) As Double
            If Chart Is Nothing Then Return screenY
            Return Chart.ScreenToValueY(screenY)
        End Function

        Protected Sub Refresh()
            If Chart IsNot Nothing Then Chart.Invalidate()
        End Sub

        Protected Function PointColor(ByVal i As Integer) As Color
            If Colors(i).IsEmpty Then Return m_color
            Return Colors(i)
        End Function

        Friend MustOverride Sub Draw(ByVal g As Graphics, ByVal chart As TChart)
    End Class

    ''' <summary>A polyline through the points in the order added.</summary>
    Public Class FastLine
        Inherits Series

        Public ReadOnly Property LinePen As New Drawing.ChartPen()

        Public Overrides Property Color As Color
            Get
                Return LinePen.Color
            End Get
            Set(ByVal value As Color)
                LinePen.Color = value
                Refresh()
            End Set
        End Property

        Friend Overrides Sub Draw(ByVal g As Graphics, ByVal chart As TChart)
            If Count < 2 OrElse Not LinePen.Visible Then Return
            Using p As New Pen(LinePen.Color, LinePen.Width)
                For i As Integer = 1 To Count - 1
                    g.DrawLine(p, chart.ValueToScreenX(XValues(i - 1)), chart.ValueToScreenY(YValues(i - 1)),
                               chart.ValueToScreenX(XValues(i)), chart.ValueToScreenY(YValues(i)))
                Next
            End Using
        End Sub
    End Class

    Public Enum PointerStyles
        Rectangle
        Circle
        Triangle
    End Enum

    Public Enum MarksStyles
        Value
        Label
        XY
    End Enum

    Public Class SeriesMarks
        Public Property Style As MarksStyles = MarksStyles.Value
        Friend Property Visible As Boolean
    End Class

    Public Class SeriesPointer
        Public ReadOnly Property Brush As New Drawing.ChartBrush()
        ''' <summary>
        ''' Draw3D is stored but pointers are always filled flat.
        ''' </summary>
        Public Property Draw3D As Boolean = True
        Public Property HorizSize As Integer = 4
        Public Property VertSize As Integer = 4
        Public Property Style As PointerStyles = PointerStyles.Rectangle
        Friend Property Visible As Boolean = True
    End Class

    ''' <summary>A marker at each point, in the pointer's style and size.</summary>
    Public Class Points
        Inherits Series

        Public ReadOnly Property Marks As New SeriesMarks()
        Public ReadOnly Property Pointer As New SeriesPointer()

        Friend Overrides Sub Draw(ByVal g As Graphics, ByVal chart As TChart)
            If Not Pointer.Visible Then Return
            For i As Integer = 0 To Count - 1
                Dim px As Single = chart.ValueToScreenX(XValues(i))
                Dim py As Single = chart.ValueToScreenY(YValues(i))
                Dim c As Color = If(Colors(i).IsEmpty, Pointer.Brush.Color, Colors(i))
                Dim rc As New RectangleF(px - Pointer.HorizSize, py - Pointer.VertSize, 2 * Pointer.HorizSize, 2 * Pointer.VertSize)
                Using b As New SolidBrush(Color.FromArgb(255, c))
                    Select Case Pointer.Style
                        Case PointerStyles.Circle : g.FillEllipse(b, rc)
                        Case PointerStyles.Triangle : g.FillPolygon(b, New PointF() {New PointF(px, rc.Top), New PointF(rc.Right, rc.Bottom), New PointF(rc.Left, rc.Bottom)})
                        Case Else : g.FillRectangle(b, rc)
                    End Select
                End Using
                If Marks.Visible Then
                    Using f As New Font("Arial", 7.0F)
                        ' Any style other than XY shows the y value. So Label gives the same text
                        ' as Value, whereas TeeChart shows the point's label text.
                        Dim label As String = If(Marks.Style = MarksStyles.XY, XValues(i).ToString("G5") & " " & YValues(i).ToString("G5"), YValues(i).ToString("G5"))
                        g.DrawString(label, f, Brushes.Black, px + 3, py - 14)
                    End Using
                End If
            Next
        End Sub
    End Class

End Namespace
