' Stand-in for ArcMap: the map view. It shows the focus map's layers as plain lines and points
' (no symbology; rasters and TINs as their extent), the selected features and the map's graphics,
' and hands mouse and key events to the current tool with the pixel position, which the map's
' display transformation turns into map coordinates.
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.SystemUI

Public Class MapView
    Inherits Control

    Private m_map As IMap

    ''' <summary>The tool that takes the mouse and key events (Nothing: none).</summary>
    Public Property CurrentTool As ITool

    ''' <summary>Raised on mouse moves with the map point under the mouse.</summary>
    Public Event MapPointChanged(ByVal x As Double, ByVal y As Double)

    Public Sub New()
        DoubleBuffered = True
        BackColor = Color.White
        SetStyle(ControlStyles.Selectable, True)
    End Sub

    ''' <summary>The map shown; its display gets this control's size and window.</summary>
    Public Property Map As IMap
        Get
            Return m_map
        End Get
        Set(ByVal value As IMap)
            m_map = value
            UpdateFrame()
            Invalidate()
        End Set
    End Property

    Private ReadOnly Property Transformation As IDisplayTransformation
        Get
            Return CType(m_map, IActiveView).ScreenDisplay.DisplayTransformation
        End Get
    End Property

    Private Sub UpdateFrame()
        If m_map Is Nothing Then Return
        Transformation.DeviceFrame = New tagRECT With {.left = 0, .top = 0, .right = Math.Max(1, ClientSize.Width), .bottom = Math.Max(1, ClientSize.Height)}
        Dim screen As ScreenDisplay = TryCast(CType(m_map, IActiveView).ScreenDisplay, ScreenDisplay)
        If screen IsNot Nothing AndAlso IsHandleCreated Then screen.hWnd = Handle.ToInt32()
    End Sub

    ''' <summary>Shows the whole of the map's layers.</summary>
    Public Sub ZoomToFull()
        If m_map Is Nothing Then Return
        Dim full As IEnvelope = CType(m_map, IActiveView).FullExtent
        If full IsNot Nothing Then CType(m_map, IActiveView).Extent = full
        Invalidate()
    End Sub

    Protected Overrides Sub OnResize(ByVal e As EventArgs)
        MyBase.OnResize(e)
        UpdateFrame()
        Invalidate()
    End Sub

    Protected Overrides Sub OnHandleCreated(ByVal e As EventArgs)
        MyBase.OnHandleCreated(e)
        UpdateFrame()
    End Sub

    Private Function ToScreen(ByVal x As Double, ByVal y As Double) As PointF
        Dim p As IPoint = New ESRI.ArcGIS.Geometry.Point()
        p.PutCoords(x, y)
        Dim sx, sy As Integer
        Transformation.FromMapPoint(p, sx, sy)
        Return New PointF(sx, sy)
    End Function

    Private Function Points(ByVal pc As IPointCollection) As PointF()
        Dim result(pc.PointCount - 1) As PointF
        For i As Integer = 0 To pc.PointCount - 1
            Dim p As IPoint = pc.Point(i)
            result(i) = ToScreen(p.X, p.Y)
        Next
        Return result
    End Function

    ''' <summary>Draws a geometry: points as crosses, paths and rings as lines, envelopes as rectangles.</summary>
    Private Sub DrawGeometry(ByVal g As Graphics, ByVal pen As Pen, ByVal geom As IGeometry)
        If geom Is Nothing OrElse geom.IsEmpty Then Return
        If TypeOf geom Is IPoint Then
            Dim p As PointF = ToScreen(CType(geom, IPoint).X, CType(geom, IPoint).Y)
            g.DrawLine(pen, p.X - 3, p.Y, p.X + 3, p.Y)
            g.DrawLine(pen, p.X, p.Y - 3, p.X, p.Y + 3)
        ElseIf TypeOf geom Is IEnvelope Then
            Dim e As IEnvelope = CType(geom, IEnvelope)
            Dim a As PointF = ToScreen(e.XMin, e.YMax), b As PointF = ToScreen(e.XMax, e.YMin)
            g.DrawRectangle(pen, Math.Min(a.X, b.X), Math.Min(a.Y, b.Y), Math.Abs(b.X - a.X), Math.Abs(b.Y - a.Y))
        ElseIf TypeOf geom Is IGeometryCollection AndAlso (TypeOf geom Is IPolyline OrElse TypeOf geom Is IPolygon) Then
            Dim parts As IGeometryCollection = CType(geom, IGeometryCollection)
            For i As Integer = 0 To parts.GeometryCount - 1
                Dim pts As PointF() = Points(CType(parts.Geometry(i), IPointCollection))
                If pts.Length < 2 Then Continue For
                If TypeOf geom Is IPolygon Then g.DrawPolygon(pen, pts) Else g.DrawLines(pen, pts)
            Next
        ElseIf TypeOf geom Is IPointCollection Then
            For Each p As PointF In Points(CType(geom, IPointCollection))
                g.DrawLine(pen, p.X - 3, p.Y, p.X + 3, p.Y)
                g.DrawLine(pen, p.X, p.Y - 3, p.X, p.Y + 3)
            Next
        End If
    End Sub

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        MyBase.OnPaint(e)
        If m_map Is Nothing Then Return
        Dim av As IActiveView = CType(m_map, IActiveView)
        If av.Extent Is Nothing OrElse av.Extent.IsEmpty Then Return
        Dim g As Graphics = e.Graphics
        Using pen As New Pen(Color.Black), selPen As New Pen(Color.Cyan, 2), extPen As New Pen(Color.Gray) With {.DashStyle = Drawing2D.DashStyle.Dash}
            For i As Integer = m_map.LayerCount - 1 To 0 Step -1
                Dim layer As ILayer = m_map.Layer(i)
                If Not layer.Visible OrElse Not layer.Valid Then Continue For
                Try
                    Dim fl As FeatureLayer = TryCast(layer, FeatureLayer)
                    If fl IsNot Nothing Then
                        ' Every feature of the class is searched and drawn, with no filter. ArcMap
                        ' draws only the features that match a layer's definition query, and hides
                        ' a layer outside its visible scale range. This view ignores both.
                        Dim cur As IFeatureCursor = fl.FeatureClass.Search(Nothing, False)
                        Dim f As IFeature = cur.NextFeature()
                        While f IsNot Nothing
                            DrawGeometry(g, If(fl.SelectedOIDs.Contains(f.OID), selPen, pen), f.ShapeCopy)
                            f = cur.NextFeature()
                        End While
                    Else
                        DrawGeometry(g, extPen, layer.AreaOfInterest)
                    End If
                Catch ex As Exception
                    ' A layer whose data cannot be read is left undrawn.
                End Try
            Next
            Dim gc As IGraphicsContainer = av.GraphicsContainer
            gc.Reset()
            Dim el As IElement = gc.Next()
            While el IsNot Nothing
                DrawGeometry(g, Pens.Red, el.Geometry)
                el = gc.Next()
            End While
        End Using
    End Sub

    Private Shared Function ButtonOf(ByVal b As MouseButtons) As Integer
        Return If((b And MouseButtons.Left) <> 0, 1, 0) Or If((b And MouseButtons.Right) <> 0, 2, 0) Or If((b And MouseButtons.Middle) <> 0, 4, 0)
    End Function

    Private Shared Function ShiftOf() As Integer
        Dim k As Keys = Control.ModifierKeys
        Return If((k And Keys.Shift) <> 0, 1, 0) Or If((k And Keys.Control) <> 0, 2, 0) Or If((k And Keys.Alt) <> 0, 4, 0)
    End Function

    Private Sub RunTool(ByVal action As Action)
        Try
            action()
        Catch ex As Exception
            MessageBox.Show(Me, ex.ToString(), "Tool error")
        End Try
    End Sub

    Protected Overrides Sub OnMouseDown(ByVal e As MouseEventArgs)
        MyBase.OnMouseDown(e)
        Focus()
        If CurrentTool Is Nothing Then Return
        If e.Button = MouseButtons.Right AndAlso CurrentTool.OnContextMenu(e.X, e.Y) Then Return
        RunTool(Sub() CurrentTool.OnMouseDown(ButtonOf(e.Button), ShiftOf(), e.X, e.Y))
        Invalidate()
    End Sub

    Protected Overrides Sub OnMouseMove(ByVal e As MouseEventArgs)
        MyBase.OnMouseMove(e)
        If m_map IsNot Nothing Then
            Dim p As IPoint = Transformation.ToMapPoint(e.X, e.Y)
            RaiseEvent MapPointChanged(p.X, p.Y)
        End If
        If CurrentTool IsNot Nothing Then RunTool(Sub() CurrentTool.OnMouseMove(ButtonOf(e.Button), ShiftOf(), e.X, e.Y))
    End Sub

    Protected Overrides Sub OnMouseUp(ByVal e As MouseEventArgs)
        MyBase.OnMouseUp(e)
        If CurrentTool Is Nothing Then Return
        RunTool(Sub() CurrentTool.OnMouseUp(ButtonOf(e.Button), ShiftOf(), e.X, e.Y))
        Invalidate()
    End Sub

    Protected Overrides Sub OnDoubleClick(ByVal e As EventArgs)
        MyBase.OnDoubleClick(e)
        If CurrentTool IsNot Nothing Then RunTool(Sub() CurrentTool.OnDblClick())
    End Sub

    Protected Overrides Sub OnKeyDown(ByVal e As KeyEventArgs)
        MyBase.OnKeyDown(e)
        If CurrentTool IsNot Nothing Then RunTool(Sub() CurrentTool.OnKeyDown(CInt(e.KeyCode), ShiftOf()))
    End Sub

    Protected Overrides Sub OnKeyUp(ByVal e As KeyEventArgs)
        MyBase.OnKeyUp(e)
        If CurrentTool IsNot Nothing Then RunTool(Sub() CurrentTool.OnKeyUp(CInt(e.KeyCode), ShiftOf()))
    End Sub

    ''' <summary>The wheel zooms in or out about the mouse position.</summary>
    Protected Overrides Sub OnMouseWheel(ByVal e As MouseEventArgs)
        MyBase.OnMouseWheel(e)
        If m_map Is Nothing Then Return
        Dim av As IActiveView = CType(m_map, IActiveView)
        Dim ext As IEnvelope = av.Extent
        If ext Is Nothing OrElse ext.IsEmpty Then Return
        Dim f As Double = If(e.Delta > 0, 0.8, 1.25)
        Dim c As IPoint = Transformation.ToMapPoint(e.X, e.Y)
        Dim n As IEnvelope = New Envelope()
        n.PutCoords(c.X - (c.X - ext.XMin) * f, c.Y - (c.Y - ext.YMin) * f, c.X + (ext.XMax - c.X) * f, c.Y + (ext.YMax - c.Y) * f)
        av.Extent = n
        Invalidate()
    End Sub

End Class
