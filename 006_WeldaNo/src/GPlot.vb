' Builds and drives an interactive plot canvas inside a host panel: a split container holds a
' layer tree on the left and, on the right, a picture box under a toolbar of hand-drawn icon
' buttons and a status label. Each layer sits in a tree node whose Tag holds its GLayer, and each
' paint walks the checked nodes and passes this object to each checked layer so it can draw
' itself. Zooming works with three extents: the cached full extent of the top-level layers, the
' desired extent set by buttons, mouse actions or callers, and the used extent worked out during
' paint. The paint also sets the scale and bound fields that the pixel/data conversions and the
' segment clipper read, so those methods give meaningful results only after at least one paint.
Imports System.Drawing
Imports System.Drawing.Drawing2D

Partial Public Class GPlot

    ''' <summary>
    ''' Cached result built by the ExtentFull getter from the top-level layers; Nothing means it
    ''' must be rebuilt, which AddLayer and ClearLayers force.
    ''' </summary>
    Private _ExtentFull As GExtent
    ''' <summary>
    ''' Extent requested by zoom buttons, mouse actions or the ExtentUsed setter; Nothing makes the
    ''' next paint fall back to ExtentFull.
    ''' </summary>
    Private _ExtentDesired As GExtent
    ''' <summary>
    ''' Extent actually painted last time, either the desired extent or its isotropic adjustment;
    ''' button, click and wheel zooms build their new requests from it.
    ''' </summary>
    Private _ExtentUsed As GExtent

    ''' <summary>
    ''' When True, painting fits the desired extent to the plot's pixel proportions and rectangle
    ''' zooms are widened or heightened to the plot aspect.
    ''' </summary>
    Private _IsotropicView As Boolean
    ''' <summary>
    ''' Pixel area that data is mapped onto; every conversion offsets from its Left and Top.
    ''' </summary>
    Private _PlotRectangle As Rectangle
    ''' <summary>
    ''' Pixels per data unit, set on each paint from the plot rectangle and the used extent; 400
    ''' pixels over 100 units gives 4.
    ''' </summary>
    Private _ScaleX As Double
    Private _ScaleY As Double
    ''' <summary>
    ''' Copies of the used extent's bounds taken during paint, read by the pixel conversions and by
    ''' the clipper.
    ''' </summary>
    Private _MaxX As Double
    Private _MinX As Double
    Private _MaxY As Double
    Private _MinY As Double
    Public SelectedColor As Color = Color.Magenta
    ''' <summary>
    ''' Field initializers run in declaration order, so the pen is built with Magenta; Color is a
    ''' value type, so later changes to SelectedColor leave this pen as it was built.
    ''' </summary>
    Public SelectedPen As New GPen(SelectedColor, 3)
    Public PicControlDown As Boolean = False 'Used to copy mouse point to clipboard when ctrl + click.

    'Form related
    Private _Form As Form
    Private _Panel As Panel
    ''' <summary>
    ''' WithEvents lets Handles clauses bind to the events of these controls.
    ''' </summary>
    Private WithEvents _splitContainer As New SplitContainer
    Private WithEvents _pic As New PictureBox
    Private WithEvents _tvw As New TreeView
    ''' <summary>
    ''' Radio buttons choose the mouse mode and all sit in Panel2, so Windows Forms keeps just one
    ''' of them checked; plain buttons act at once through Button_Click.
    ''' </summary>
    Private _cmdSelect As New RadioButton
    Private _cmdZoomIn As New RadioButton
    Private _cmdZoomOut As New RadioButton
    Private _cmdZoomHalve As New Button
    Private _cmdZoomDouble As New Button
    Private _cmdZoomPan As New RadioButton
    Private _cmdZoomFull As New Button
    Private _cmdZoomPrevious As New Button
    Private _cmdZoomNext As New Button
    Private _cmdZoomMeasure As New RadioButton
    Private _lblMousePosition As New Label
    Private _tooltip As New ToolTip

    Public Enum ZoomMode
        SelectMode
        ZoomingIn
        ZoomingOut
        Pan
        Measure
    End Enum

    ''' <summary>
    ''' Starting in Pan is why the pan button is the one left checked when the constructor finishes.
    ''' </summary>
    Private _ZoomMode As ZoomMode = ZoomMode.Pan
    ''' <summary>
    ''' Pixel corners of a zoom rectangle drag. Comparing a Point with Nothing means comparing with
    ''' Point.Empty, so (0,0) stands for no drag in progress.
    ''' </summary>
    Private _ZoomStart As Point
    Private _ZoomEnd As Point


    ''' <summary>
    ''' The panel must already be inside a Form, because the search below otherwise leaves _Form as
    ''' Nothing and the KeyPreview line fails. Controls come from field initializers, are placed and
    ''' given icons here, and are sized last by Panel_Resize.
    ''' </summary>
    Public Sub New(ByVal panel As Panel, ByVal IsotropicView As Boolean)
        'Find the parent form of the plot canvas.
        Dim ctrl As Control = panel
        ' Climbs the parent chain and stops at the first Form ancestor.
        Do While Not ctrl.Parent Is Nothing
            If TypeOf ctrl.Parent Is Form Then
                _Form = ctrl.Parent
                Exit Do
            Else
                ctrl = ctrl.Parent
            End If
        Loop
        _Form.KeyPreview = True 'So we can intercept alt-key memonic for buttons.

        _Panel = panel
        ' AddHandler is needed because the panel comes in as an argument and is not a WithEvents
        ' field.
        AddHandler _Panel.Resize, AddressOf Panel_Resize

        _IsotropicView = IsotropicView

        Dim bw As Integer = 16
        Dim bh As Integer = 16
        ' With 16 pixel icons this gives 28, so the tree and picture box start below the 24 pixel
        ' high buttons.
        Dim toolbarHeight As Integer = bh + 8 + 4 'toolbar height + top and bottom borders + extra pixels above plot window
        Dim xpos As Integer = 0

        'The two widgets that comprise the plot canvas are a splitContainer, containing the treeview, 
        'and a picturebox inside the second panel of the splitTainer. On top of the picturebox will be the tool bar.
        _splitContainer.Location = New Point(0, 0)
        ' Initial size only; Panel_Resize at the end replaces it with the panel's client size.
        _splitContainer.Size = _Panel.Size
        _Panel.Controls.Add(_splitContainer)

        _splitContainer.SplitterDistance = 150
        _splitContainer.Panel1.Controls.Add(_tvw)
        _tvw.Location = New Point(0, toolbarHeight)
        _tvw.BorderStyle = BorderStyle.Fixed3D
        _tvw.CheckBoxes = True
        ' OwnerDrawText sends each node through _tvw_DrawNode, which paints the layer's symbol
        ' next to the text.
        _tvw.DrawMode = TreeViewDrawMode.OwnerDrawText

        _splitContainer.Panel2.Controls.Add(_pic)
        _pic.Location = New Point(xpos, toolbarHeight)
        _pic.BorderStyle = BorderStyle.Fixed3D
        _pic.BackColor = Color.White

        Dim btnorder As Integer 'The buttons will be added from left to right one at a time. This variable gives the x position of the next button.

        ' Icon plus 8 pixels of padding, so each button is 24 by 24.
        Dim _toolbarButtonSize As New Size(bw + 8, bh + 8)

        btnorder = xpos

        Dim g As Graphics
        Dim gp As GraphicsPath
        Dim _bitmap As Bitmap


        ' One path serves several icons and is reset between them; the zoom out icon draws it
        ' without a reset, so it shares the zoom in lens outline.
        gp = New GraphicsPath()

        '***** Draw Select Mode Button Icon *****
        With _cmdSelect
            _bitmap = New Bitmap(bw, bh)
            g = Graphics.FromImage(_bitmap)
            ' Consecutive AddLine calls are joined into one figure, so these four segments outline
            ' the pointer that is filled below.
            gp.AddLine(3, 0, 3, 12)
            gp.AddLine(6, 10, 8, 14)
            gp.AddLine(10, 13, 8, 9)
            gp.AddLine(11, 8, 3, 0)
            g.SmoothingMode = SmoothingMode.AntiAlias
            g.FillPath(Brushes.Black, gp)

            g.Dispose()
            ' SetButtonProperties places the button and returns the next free x position, so the
            ' order of these calls sets the left-to-right toolbar order.
            btnorder = SetButtonProperties(_cmdSelect, _toolbarButtonSize, btnorder, True, "Set mouse mode to select mode")

            ' The handler is attached before Checked is assigned, so the assignment for the
            ' default mode's button passes through RadioButton_CheckedChanged and sets the same
            ' mode again.
            AddHandler .CheckedChanged, AddressOf RadioButton_CheckedChanged
            .Appearance = Appearance.Button
            .FlatStyle = FlatStyle.Flat
            .FlatAppearance.BorderSize = 0
            .Image = _bitmap
            .Checked = (_ZoomMode = ZoomMode.SelectMode)
        End With

        '***** Draw Zoom In Button Icon *****
        With _cmdZoomIn
            _bitmap = New Bitmap(bw, bh)
            g = Graphics.FromImage(_bitmap)
            gp.Reset()
            gp.AddLine(3, 0, 10, 0)
            gp.AddLine(13, 3, 13, 8)
            gp.AddLine(10, 11, 3, 11)
            gp.AddLine(0, 8, 0, 3)
            ' CloseFigure joins the octagon back to its start so FillPath and DrawPath treat it as
            ' a closed lens.
            gp.CloseFigure()
            g.FillPath(Brushes.LightGray, gp)
            g.DrawPath(Pens.Black, gp)
            g.DrawLine(Pens.Black, 6, 3, 6, 8)
            g.DrawLine(Pens.Black, 7, 3, 7, 8)
            g.DrawLine(Pens.Black, 4, 5, 9, 5)
            g.DrawLine(Pens.Black, 4, 6, 9, 6)
            g.SmoothingMode = SmoothingMode.AntiAlias
            g.DrawLine(Pens.Orange, 12, 11, 15, 14)
            g.DrawLine(Pens.Orange, 12, 10, 15, 13)
            g.DrawLine(Pens.DarkOrange, 11, 12, 14, 15)
            g.DrawLine(Pens.DarkOrange, 11, 11, 15, 15)
            g.DrawArc(Pens.White, 1, 1, 12, 9, 180, 90)
            g.DrawArc(Pens.White, 2, 2, 9, 7, 0, 90)

            g.Dispose()
            btnorder = SetButtonProperties(_cmdZoomIn, _toolbarButtonSize, btnorder, True, "Set mouse mode to draw zoom in window")

            AddHandler .CheckedChanged, AddressOf RadioButton_CheckedChanged
            .Appearance = Appearance.Button
            .FlatStyle = FlatStyle.Flat
            .FlatAppearance.BorderSize = 0
            .Image = _bitmap
            .Checked = (_ZoomMode = ZoomMode.ZoomingIn)
        End With

        '***** Draw Zoom Out Button Icon *****
        With _cmdZoomOut
            _bitmap = New Bitmap(bw, bh)
            g = Graphics.FromImage(_bitmap)
            ' Reuses the lens path left by the zoom in icon; just the horizontal bar is drawn,
            ' giving a minus sign where zoom in had a plus.
            g.FillPath(Brushes.LightGray, gp)
            g.DrawPath(Pens.Black, gp)
            g.DrawLine(Pens.Black, 4, 5, 9, 5)
            g.DrawLine(Pens.Black, 4, 6, 9, 6)
            g.SmoothingMode = SmoothingMode.AntiAlias
            g.DrawLine(Pens.Orange, 12, 11, 15, 14)
            g.DrawLine(Pens.Orange, 12, 10, 15, 13)
            g.DrawLine(Pens.DarkOrange, 11, 12, 14, 15)
            g.DrawLine(Pens.DarkOrange, 11, 11, 15, 15)
            g.DrawArc(Pens.White, 1, 1, 12, 9, 180, 90)
            g.DrawArc(Pens.White, 2, 2, 9, 7, 0, 90)

            g.Dispose()
            btnorder = SetButtonProperties(_cmdZoomOut, _toolbarButtonSize, btnorder, True, "Set mouse mode to zoom out at click point")

            AddHandler .CheckedChanged, AddressOf RadioButton_CheckedChanged
            .Appearance = Appearance.Button
            .FlatStyle = FlatStyle.Flat
            .FlatAppearance.BorderSize = 0
            .Image = _bitmap
            .Checked = (_ZoomMode = ZoomMode.ZoomingOut)
        End With

        '***** Draw Zoom Halve Button Icon *****
        With _cmdZoomHalve
            _bitmap = New Bitmap(bw, bh)
            g = Graphics.FromImage(_bitmap)
            _bitmap.SetPixel(1, 1, Color.DarkGray)
            _bitmap.SetPixel(14, 1, Color.DarkGray)
            _bitmap.SetPixel(1, 14, Color.DarkGray)
            _bitmap.SetPixel(14, 14, Color.DarkGray)
            ' Each corner gets a diagonal with its arrowhead at the inner end, for example the
            ' three lines meeting at (5,5), so the arrows point toward the centre; the zoom double
            ' icon mirrors this with heads at the outer corners.
            g.DrawLine(Pens.Black, 5, 2, 5, 5)
            g.DrawLine(Pens.Black, 2, 5, 5, 5)
            g.DrawLine(Pens.Black, 2, 2, 5, 5)
            g.DrawLine(Pens.Black, 3, 4, 4, 3)
            g.DrawLine(Pens.Black, 10, 2, 10, 5)
            g.DrawLine(Pens.Black, 13, 5, 10, 5)
            g.DrawLine(Pens.Black, 13, 2, 10, 5)
            g.DrawLine(Pens.Black, 11, 3, 12, 4)
            g.DrawLine(Pens.Black, 2, 10, 5, 10)
            g.DrawLine(Pens.Black, 5, 13, 5, 10)
            g.DrawLine(Pens.Black, 2, 13, 5, 10)
            g.DrawLine(Pens.Black, 3, 11, 4, 12)
            g.DrawLine(Pens.Black, 13, 10, 10, 10)
            g.DrawLine(Pens.Black, 10, 13, 10, 10)
            g.DrawLine(Pens.Black, 13, 13, 10, 10)
            g.DrawLine(Pens.Black, 11, 12, 12, 11)

            g.Dispose()
            btnorder = SetButtonProperties(_cmdZoomHalve, _toolbarButtonSize, btnorder, True, "Zoom in to half of the current extents")

            ' Plain buttons act right away through Button_Click rather than changing the mouse
            ' mode.
            AddHandler .Click, AddressOf Button_Click
            .Image = _bitmap
            .FlatStyle = FlatStyle.Flat
            .FlatAppearance.BorderSize = 0
        End With

        '***** Draw Zoom Double Button Icon *****
        With _cmdZoomDouble
            _bitmap = New Bitmap(bw, bh)
            g = Graphics.FromImage(_bitmap)
            _bitmap.SetPixel(6, 6, Color.DarkGray)
            _bitmap.SetPixel(9, 6, Color.DarkGray)
            _bitmap.SetPixel(6, 9, Color.DarkGray)
            _bitmap.SetPixel(9, 9, Color.DarkGray)
            ' Arrowheads sit at the outer corners, such as (2,2), so these arrows point away from
            ' the centre.
            g.DrawLine(Pens.Black, 5, 2, 2, 2)
            g.DrawLine(Pens.Black, 2, 5, 2, 2)
            g.DrawLine(Pens.Black, 5, 5, 2, 2)
            g.DrawLine(Pens.Black, 3, 4, 4, 3)
            g.DrawLine(Pens.Black, 10, 2, 13, 2)
            g.DrawLine(Pens.Black, 13, 5, 13, 2)
            g.DrawLine(Pens.Black, 10, 5, 13, 2)
            g.DrawLine(Pens.Black, 11, 3, 12, 4)
            g.DrawLine(Pens.Black, 2, 10, 2, 13)
            g.DrawLine(Pens.Black, 5, 13, 2, 13)
            g.DrawLine(Pens.Black, 5, 10, 2, 13)
            g.DrawLine(Pens.Black, 3, 11, 4, 12)
            g.DrawLine(Pens.Black, 13, 10, 13, 13)
            g.DrawLine(Pens.Black, 10, 13, 13, 13)
            g.DrawLine(Pens.Black, 10, 10, 13, 13)
            g.DrawLine(Pens.Black, 11, 12, 12, 11)

            g.Dispose()
            btnorder = SetButtonProperties(_cmdZoomDouble, _toolbarButtonSize, btnorder, True, "Zoom out to double current extents")

            AddHandler .Click, AddressOf Button_Click
            .Image = _bitmap
            .FlatStyle = FlatStyle.Flat
            .FlatAppearance.BorderSize = 0
        End With

        '***** Draw Zoom Pan Button Icon *****
        With _cmdZoomPan
            _bitmap = New Bitmap(bw, bh)
            g = Graphics.FromImage(_bitmap)
            g.SmoothingMode = SmoothingMode.AntiAlias

            gp.Reset()
            gp.AddLine(4, 14, 0, 8)
            gp.AddLine(0, 7, 1, 6)
            gp.AddLine(2, 6, 4, 8)
            gp.AddLine(4, 6, 2, 3)
            gp.AddLine(2, 2, 3, 1)
            gp.AddLine(4, 1, 6, 5)
            gp.AddLine(6, 1, 7, 0)
            gp.AddLine(8, 0, 9, 1)
            gp.AddLine(11, 1, 12, 2)
            gp.AddLine(12, 4, 13, 4)
            gp.AddLine(14, 3, 15, 4)
            gp.AddLine(15, 7, 12, 14)
            gp.CloseFigure()
            g.FillPath(Brushes.White, gp)
            g.DrawPath(Pens.Black, gp)
            g.DrawLine(Pens.Black, 9, 2, 9, 5)
            g.DrawLine(Pens.Black, 12, 5, 12, 6)

            g.Dispose()
            btnorder = SetButtonProperties(_cmdZoomPan, _toolbarButtonSize, btnorder, True, "Set mouse to pan mode")

            AddHandler .CheckedChanged, AddressOf RadioButton_CheckedChanged
            .Appearance = Appearance.Button
            .FlatStyle = FlatStyle.Flat
            .FlatAppearance.BorderSize = 0
            .Image = _bitmap
            .Checked = (_ZoomMode = ZoomMode.Pan)
        End With

        '***** Draw Zoom Full Button Icon *****
        With _cmdZoomFull
            _bitmap = New Bitmap(bw, bh)
            g = Graphics.FromImage(_bitmap)
            g.SmoothingMode = SmoothingMode.AntiAlias
            g.FillEllipse(Brushes.Blue, 0, 0, 15, 15)
            g.DrawEllipse(Pens.Black, 0, 0, 15, 15)

            gp.Reset()
            gp.AddLine(3, 3, 4, 5)
            gp.AddLine(4, 7, 6, 9)
            gp.AddLine(6, 8, 6, 6)
            gp.AddLine(7, 6, 8, 7)
            gp.AddLine(8, 2, 5, 2)
            g.FillPath(Brushes.Green, gp)

            gp.Reset()
            gp.AddLine(6, 8, 7, 14)
            gp.AddLine(9, 11, 9, 9)
            g.FillPath(Brushes.Green, gp)

            gp.Reset()
            gp.AddLine(13, 9, 12, 7)
            gp.AddLine(13, 6, 14, 6)
            gp.AddLine(14, 7, 14, 9)
            g.FillPath(Brushes.Green, gp)

            g.Dispose()
            btnorder = SetButtonProperties(_cmdZoomFull, _toolbarButtonSize, btnorder, True, "Reset view to full data extent")

            AddHandler .Click, AddressOf Button_Click
            .Image = _bitmap
            .FlatStyle = FlatStyle.Flat
            .FlatAppearance.BorderSize = 0
        End With

        '***** Draw Zoom Previous Button Icon *****
        With _cmdZoomPrevious
            _bitmap = New Bitmap(bw, bh)
            g = Graphics.FromImage(_bitmap)
            g.SmoothingMode = SmoothingMode.AntiAlias
            g.FillEllipse(Brushes.Green, 0, 0, 15, 15)
            g.DrawEllipse(Pens.DarkGreen, 0, 0, 15, 15)
            g.DrawLine(Pens.White, 12, 7, 3, 7)
            g.DrawLine(Pens.White, 12, 8, 3, 8)
            g.DrawLine(Pens.White, 7, 3, 4, 6)
            g.DrawLine(Pens.White, 8, 3, 5, 6)
            g.DrawLine(Pens.White, 8, 4, 6, 6)
            g.DrawLine(Pens.White, 7, 12, 4, 9)
            g.DrawLine(Pens.White, 8, 12, 5, 9)
            g.DrawLine(Pens.White, 8, 11, 6, 9)

            g.Dispose()
            ' Previous and next are created disabled, through the False enabled argument.
            btnorder = SetButtonProperties(_cmdZoomPrevious, _toolbarButtonSize, btnorder, False, "Zoom to previous extent")

            AddHandler .Click, AddressOf Button_Click
            .Image = _bitmap
            .FlatStyle = FlatStyle.Flat
            .FlatAppearance.BorderSize = 0
        End With

        '***** Draw Zoom Next Button Icon *****
        With _cmdZoomNext
            _bitmap = New Bitmap(bw, bh)
            g = Graphics.FromImage(_bitmap)
            g.SmoothingMode = SmoothingMode.AntiAlias
            g.FillEllipse(Brushes.Green, 0, 0, 15, 15)
            g.DrawEllipse(Pens.DarkGreen, 0, 0, 15, 15)
            g.DrawLine(Pens.White, 12, 7, 3, 7)
            g.DrawLine(Pens.White, 12, 8, 3, 8)
            g.DrawLine(Pens.White, 8, 3, 11, 6)
            g.DrawLine(Pens.White, 7, 3, 10, 6)
            g.DrawLine(Pens.White, 7, 4, 9, 6)
            g.DrawLine(Pens.White, 8, 12, 11, 9)
            g.DrawLine(Pens.White, 7, 12, 10, 9)
            g.DrawLine(Pens.White, 7, 11, 9, 9)

            g.Dispose()
            btnorder = SetButtonProperties(_cmdZoomNext, _toolbarButtonSize, btnorder, False, "Zoom to next extent")

            AddHandler .Click, AddressOf Button_Click
            .Image = _bitmap
            .FlatStyle = FlatStyle.Flat
            .FlatAppearance.BorderSize = 0
        End With

        '***** Draw Zoom Measure Button Icon *****
        With _cmdZoomMeasure
            _bitmap = New Bitmap(bw, bh)
            g = Graphics.FromImage(_bitmap)
            g.DrawLine(Pens.Black, 1, 1, 1, 3)
            g.DrawLine(Pens.Black, 0, 2, 2, 2)
            g.DrawLine(Pens.Black, 5, 10, 5, 12)
            g.DrawLine(Pens.Black, 4, 11, 6, 11)

            gp.Reset()
            gp.AddLine(7, 3, 8, 2)
            gp.AddLine(10, 2, 11, 3)
            gp.AddLine(11, 4, 9, 6)
            g.DrawPath(Pens.Black, gp)
            _bitmap.SetPixel(9, 7, Color.Black)
            _bitmap.SetPixel(9, 9, Color.Black)

            g.DrawLine(Pens.Gray, 12, 11, 12, 15)
            g.DrawLine(Pens.Gray, 13, 12, 13, 14)

            g.SmoothingMode = SmoothingMode.AntiAlias
            g.DrawLine(Pens.Gray, 1, 4, 4, 10)
            g.DrawLine(Pens.Gray, 6, 12, 14, 13)

            g.Dispose()
            ' The shared path is disposed after its last use in the measure icon.
            gp.Dispose()
            btnorder = SetButtonProperties(_cmdZoomMeasure, _toolbarButtonSize, btnorder, True, "Set mouse to measure mode")

            AddHandler .CheckedChanged, AddressOf RadioButton_CheckedChanged
            .Appearance = Appearance.Button
            .Image = _bitmap
            .FlatStyle = FlatStyle.Flat
            .FlatAppearance.BorderSize = 0
            .Checked = (_ZoomMode = ZoomMode.Measure)
        End With

        '***** Add a status window in the toolbar *****
        With _lblMousePosition
            ' Fills the rest of Panel2's width after the ten buttons; at 26 pixels per button the
            ' label starts at x = 260. The width is worked out once, here.
            .Size = New Size(_splitContainer.Panel2.Size.Width - btnorder, bh + 4)
            .Location = New Point(btnorder, 4)
            .Text = "   "
            .BorderStyle = BorderStyle.Fixed3D
            _splitContainer.Panel2.Controls.Add(_lblMousePosition)
        End With

        'Sets up the lay out of the splitContainer
        Panel_Resize(Nothing, Nothing)

    End Sub
    'Configures the comomon properties of the toolbar buttons
    Private Function SetButtonProperties(ByVal button As Control, ByVal size As Size, ByVal XPosition As Integer, ByVal defalaultEnabled As Boolean, ByVal TootTipText As String) As Integer
        ' Sets the shared size, top offset, enabled state, hover handlers and tooltip, and adds
        ' the control to Panel2.
        With button
            .Size = size
            .Location = New Point(XPosition, 2)
            .Enabled = defalaultEnabled
            _splitContainer.Panel2.Controls.Add(button)
            AddHandler .MouseEnter, AddressOf Button_MouseEnter
            AddHandler .MouseLeave, AddressOf Button_MouseLeave
        End With
        _tooltip.SetToolTip(button, TootTipText)
        ' Adds a 2 pixel gap: starting at 0 with width 24 returns 26.
        Return XPosition + size.Width + 2
    End Function

    ''' <summary>
    ''' Lets outside code put text in the toolbar status label; node clicks overwrite it and
    ''' Pic_MouseLeave clears it.
    ''' </summary>
    Public Property MousePositionText() As String
        Get
            Return _lblMousePosition.Text
        End Get
        Set(ByVal value As String)
            _lblMousePosition.Text = value
        End Set
    End Property

    'Makes it behave a command bar style button
    Private Sub Button_MouseEnter(ByVal sender As Object, ByVal e As System.EventArgs)
        ' A RadioButton is not a Button, so mode buttons stay flat and show their state through
        ' the Button appearance, while plain buttons pop up on hover.
        If TypeOf sender Is Button Then
            CType(sender, Button).FlatStyle = FlatStyle.Popup
        End If
    End Sub

    Private Sub Button_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs)
        If TypeOf sender Is Button Then
            CType(sender, Button).FlatStyle = FlatStyle.Flat
        End If
    End Sub

    Private Sub Button_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Before the first paint with data there is no used extent to scale from.
        If _ExtentUsed Is Nothing Then Exit Sub
        ' The halve branch passes 0.75 and the double branch its reciprocal, 1 / 0.75 ≈ 1.333, so
        ' the two step by the same factor in opposite directions. Invalidate defers the work to
        ' Pic_Paint, which turns the request into the used extent.
        Dim zoomRatio As Double = 0.75
        If sender Is _cmdZoomHalve Then
            _ExtentDesired = _ExtentUsed.Ratio(zoomRatio)
            _pic.Invalidate()
        ElseIf sender Is _cmdZoomDouble Then
            _ExtentDesired = _ExtentUsed.Ratio(1 / zoomRatio)
            _pic.Invalidate()
        ElseIf sender Is _cmdZoomDouble Then
            _ExtentDesired = _ExtentUsed.Ratio(1 / zoomRatio)
            _pic.Invalidate()
        ElseIf sender Is _cmdZoomFull Then
            ' Clearing the request makes Pic_Paint fall back to ExtentFull.
            _ExtentDesired = Nothing
            _pic.Invalidate()
        End If
    End Sub

    ''' <summary>
    ''' Checking one radio button raises CheckedChanged on both the one being unchecked and the one
    ''' being checked, so just the checked sender changes the mode.
    ''' </summary>
    Private Sub RadioButton_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs)
        If TypeOf sender Is RadioButton Then
            With CType(sender, RadioButton)
                If .Checked Then
                    If sender Is _cmdSelect Then
                        _ZoomMode = ZoomMode.SelectMode
                    ElseIf sender Is _cmdZoomIn Then
                        _ZoomMode = ZoomMode.ZoomingIn
                    ElseIf sender Is _cmdZoomOut Then
                        _ZoomMode = ZoomMode.ZoomingOut
                    ElseIf sender Is _cmdZoomPan Then
                        _ZoomMode = ZoomMode.Pan
                    ElseIf sender Is _cmdZoomMeasure Then
                        _ZoomMode = ZoomMode.Measure
                    End If
                End If
            End With
        End If
    End Sub

    'Sets up the layout of the splitContainer
    Private Sub Panel_Resize(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' ClientSize leaves out the host panel's borders; the splitter-moved handler is then
        ' called with Nothing arguments as though the splitter had moved.
        _splitContainer.Location = New Point(0, 0)
        _splitContainer.Size = _Panel.ClientSize
        _splitContainer_SplitterMoved(Nothing, Nothing)
    End Sub

    Private Sub _tvw_AfterCheck(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles _tvw.AfterCheck
        ' Toggling a node just repaints; the cached full extent is kept, since ExtentFull counts
        ' top-level layers whether they are checked or not.
        Refresh()
    End Sub

    Private Sub _tvw_DrawNode(ByVal sender As Object, ByVal e As System.Windows.Forms.DrawTreeNodeEventArgs) Handles _tvw.DrawNode
        With e.Node
            Dim gh As Integer
            If .Bounds.Height <= 0 Then
                'There is no room to draw the symbol. Treeview must be collapsing.
            Else
                ' Example: a 16 pixel row in a 150 pixel wide tree gives gh 14, fill 145 and a
                ' symbol 32 pixels wide starting at x 113, ending 5 pixels from the tree's edge.
                gh = .Bounds.Height - 2
                'Draw background
                Dim fill As Integer = _tvw.Size.Width - 5
                ' Whitens from the node's left edge to fill so the symbol is drawn on a clean
                ' background.
                Dim fillRect As New Rectangle(.Bounds.Left, .Bounds.Y + 1, fill - .Bounds.Left, gh)
                e.Graphics.FillRectangle(Brushes.White, fillRect)
                'Draw Symbol
                Dim sw As Integer = .Bounds.Height * 2
                Dim symbolRectangle As New Rectangle(fill - sw, .Bounds.Y + 1, sw, gh)
                ' The Tag must hold a GLayer; AddLayer sets it on the nodes it creates.
                With CType(.Tag, GLayer)
                    .PlotSymbol(e.Graphics, symbolRectangle)
                End With
            End If
        End With
        e.DrawDefault = True 'Needed to draw the text and check box.
    End Sub

    ''' <summary>
    ''' Shows the clicked node's text in the toolbar status label.
    ''' </summary>
    Private Sub _tvw_NodeMouseClick(ByVal sender As System.Object, ByVal e As System.Windows.Forms.TreeNodeMouseClickEventArgs) Handles _tvw.NodeMouseClick
        'Set the selected node as a global variable in anticipation of calling functions to execute on the node.
        _lblMousePosition.Text = e.Node.Text
    End Sub

    Private Sub _tvw_NodeMouseDoubleClick(ByVal sender As System.Object, ByVal e As System.Windows.Forms.TreeNodeMouseClickEventArgs) Handles _tvw.NodeMouseDoubleClick
    End Sub

    Private Sub Pic_MouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles _pic.MouseClick
        ' Converts the click to data coordinates with the last painted scale, so it needs a paint
        ' with data first, because _ExtentUsed is read.
        Dim wpt As IGPoint = CreateDataPoint(e.X, e.Y)

        For i As Integer = _tvw.Nodes.Count - 1 To 0 Step -1
            Dim node As TreeNode = _tvw.Nodes(i)
            If node.Checked Then
            End If
        Next

        ' Needs both the flag set in PreviewKeyDown and Ctrl still held at click time. The
        ' clipboard gets a tab-separated header and one value row, split by a carriage return,
        ' with values formatted by ToString in the current culture.
        If PicControlDown AndAlso (Control.ModifierKeys And Keys.Control) = Keys.Control Then
            Dim header As String = "X" & vbTab & "Y" & vbCr
            Clipboard.SetText(header & wpt.X.ToString() & vbTab & wpt.Y.ToString())
        End If
    End Sub

    Private Sub _pic_PreviewKeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PreviewKeyDownEventArgs) Handles _pic.PreviewKeyDown
        ' Records whether Ctrl was down at the last key reaching the picture box, for
        ' Pic_MouseClick.
        PicControlDown = e.Control
    End Sub

    ''' <summary>
    ''' Same walk as PlotTreeNodes: checked nodes from last to first, each layer before its
    ''' children, and an unchecked parent skips its whole subtree.
    ''' </summary>
    Private Sub SelectShapes(ByVal nodes As TreeNodeCollection, ByVal g As Graphics, ByVal wPoint As IGPoint)
        For i As Integer = nodes.Count - 1 To 0 Step -1
            Dim node As TreeNode = nodes(i)
            If node.Checked Then
                Dim gl As GLayer = CType(node.Tag, GLayer)
                gl.SelectShapes(g, wPoint)
                If node.Nodes.Count > 0 Then
                    SelectShapes(node.Nodes, g, wPoint)
                End If
            End If
        Next
    End Sub

    Private Sub Pic_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles _pic.MouseUp

        ' Just a left-button release in zoom in mode with a recorded drag start ends a zoom. VB's
        ' And evaluates both sides, which does no harm here.
        If _ZoomMode = ZoomMode.ZoomingIn And _ZoomStart <> Nothing Then
            If e.Button = Windows.Forms.MouseButtons.Left Then
                _ZoomEnd.X = e.X
                _ZoomEnd.Y = e.Y
                ' Normalizes the drag so dragging up or left works, and in isotropic mode grows
                ' one side to the plot aspect.
                Dim zoomRect As Rectangle = PositiveRectangle(_IsotropicView, _ZoomStart.X, _ZoomStart.Y, _ZoomEnd.X - _ZoomStart.X, _ZoomEnd.Y - _ZoomStart.Y)
                ' Storing the normalized corners makes zp1 the top-left pixel and zp2 the
                ' bottom-right, that is minimum X with maximum Y and maximum X with minimum Y in
                ' data terms.
                _ZoomStart.X = zoomRect.Left
                _ZoomStart.Y = zoomRect.Top
                _ZoomEnd.X = zoomRect.Right
                _ZoomEnd.Y = zoomRect.Bottom
                Dim zp1 As IGPoint = CreateDataPoint(_ZoomStart)
                Dim zp2 As IGPoint = CreateDataPoint(_ZoomEnd)

                ' Under 3 pixels of movement on both axes counts as a click: ratio 0.75 is applied
                ' about the point at fraction 0.25 along the segment from the current view centre
                ' to the click.
                If Math.Abs(_ZoomStart.X - _ZoomEnd.X) < 3 And Math.Abs(_ZoomStart.Y - _ZoomEnd.Y) < 3 Then
                    'This was a click with slight little movement. assume they wanted a zoom in.
                    Dim seg As New GSegment(_ExtentUsed.CenterPoint, zp1)
                    Dim pointEnd As IGPoint = seg.PointAtFraction(0.25)
                    _ExtentDesired = _ExtentDesired.RatioAboutPoint(0.75, pointEnd)
                Else
                    ' A real drag turns the two data corners straight into the requested extent.
                    _ExtentDesired = GFactory.CreateExtent(zp1, zp2)
                End If
                ' Ending the drag lets Pic_MouseLeave clear the status label again.
                _ZoomStart = Nothing
                _ZoomEnd = Nothing
                _pic.Invalidate()
            End If
        ElseIf _ZoomMode = ZoomMode.Pan And _ZoomStart <> Nothing Then
            'This was just a click. Reinitialize.
            _ZoomStart = Nothing

        End If
    End Sub

    ''' <summary>
    ''' Example: a drag from (100,50) to (40,80) arrives as left 100, width -60, and becomes left
    ''' 40, width 60; a negative height is flipped the same way around top.
    ''' </summary>
    Private Function PositiveRectangle(ByVal MaintainDeviceAspect As Boolean, ByVal left As Integer, ByVal top As Integer, ByVal width As Integer, ByVal height As Integer) As Rectangle
        'Reorient the rectangle if there are negative values for width or height
        If width < 0 Then
            width = -width
            left = left - width
        End If
        If height < 0 Then
            height = -height
            top = top - height
        End If
        If MaintainDeviceAspect Then
            ' Plot height over width; a 400 by 200 plot gives 0.5.
            Dim deviceAspectRatio As Double = _PlotRectangle.Height / _PlotRectangle.Width
            ' A zero width skips the aspect step, which avoids dividing by zero, and the rectangle
            ' is returned as it is.
            If width > 0 Then
                Dim rectAspectRatio As Double = height / width
                ' With plot aspect 0.5, a 60 by 60 drag has aspect 1, so width becomes 60 / 0.5 =
                ' 120; a 60 by 20 drag has aspect 0.33, so height becomes 60 * 0.5 = 30. A side
                ' only ever grows, and the Double results are rounded when stored in the Integer
                ' parameters.
                If deviceAspectRatio < rectAspectRatio Then
                    ' clicked height greater than device proportionate height. increase width
                    width = height / deviceAspectRatio
                Else
                    ' increase the height
                    height = width * deviceAspectRatio
                End If
            End If
        End If
        Return New Rectangle(left, top, width, height)
    End Function

    Private Sub Pic_MouseWheel(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles _pic.MouseWheel
        If ExtentFull Is Nothing Then Exit Sub
        Dim center As IGPoint = CreateDataPoint(New Point(e.X, e.Y))
        ' Each wheel notch reports a Delta of 120, so +120 gives 0.9, -120 gives 1 / 0.9 ≈ 1.111
        ' and +240 gives 0.81; a notch one way and then back returns to the same factor product of
        ' 1.
        Dim zoomFactor As Double = (0.9 ^ (e.Delta / 120))
        ' Zooms about the data point under the cursor, worked out from the last painted extent.
        _ExtentDesired = _ExtentUsed.RatioAboutPoint(zoomFactor, center)
        _pic.Invalidate()
    End Sub

    Private Sub Pic_MouseEnter(ByVal sender As Object, ByVal e As System.EventArgs) Handles _pic.MouseEnter
    End Sub

    Private Sub Pic_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles _pic.MouseLeave
        ' While a zoom drag is in progress the status text is kept; otherwise leaving the plot
        ' clears it.
        If _ZoomMode = ZoomMode.ZoomingIn And _ZoomStart <> Nothing Then
            ' Don't erase the MousePosition while zooming.
        Else
            _lblMousePosition.Text = ""
        End If
    End Sub

    Private Sub Pic_MouseHover(ByVal sender As Object, ByVal e As System.EventArgs) Handles _pic.MouseHover
    End Sub

    Private Sub Pic_SizeChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles _pic.SizeChanged
        ' The used extent and scales are worked out again in paint, so a size change just needs a
        ' repaint.
        _pic.Invalidate()
    End Sub

    ''' <summary>
    ''' Clears, settles the desired extent, works out the used extent, scales and bounds, then
    ''' plots. Those fields must be set before PlotTreeNodes, since each layer gets Me and may call
    ''' its conversion and clipping methods. With no layers ExtentFull is Nothing and just the white
    ''' background shows.
    ''' </summary>
    Private Sub Pic_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles _pic.Paint
        Dim g As Graphics = e.Graphics
        g.Clear(Color.White)
        If _ExtentDesired Is Nothing Then _ExtentDesired = ExtentFull
        If _ExtentDesired IsNot Nothing Then
            If _IsotropicView Then
                ' The plot rectangle goes to IsotropicExtent so the used extent can match its
                ' proportions; _ExtentDesired keeps the request, so later repaints start from it
                ' again.
                _ExtentUsed = _ExtentDesired.IsotropicExtent(_PlotRectangle)
            Else
                _ExtentUsed = _ExtentDesired
            End If
            ' Pixels per data unit along each axis; 400 pixels over a DeltaX of 100 gives 4.
            _ScaleX = _PlotRectangle.Width / _ExtentUsed.DeltaX
            _ScaleY = _PlotRectangle.Height / _ExtentUsed.DeltaY
            _MaxX = _ExtentUsed.MaxX
            _MinX = _ExtentUsed.MinX
            _MaxY = _ExtentUsed.MaxY
            _MinY = _ExtentUsed.MinY
            PlotTreeNodes(_tvw.Nodes, g)
        End If
    End Sub

    ''' <summary>
    ''' Going from the last node to the first draws the first node last, on top; children are drawn
    ''' after their parent, above it.
    ''' </summary>
    Private Sub PlotTreeNodes(ByVal nodes As TreeNodeCollection, ByVal g As Graphics)
        For i As Integer = nodes.Count - 1 To 0 Step -1
            Dim node As TreeNode = nodes(i)
            If node.Checked Then
                Dim gl As GLayer = CType(node.Tag, GLayer)
                gl.Plot(Me, g)

                If node.Nodes.Count > 0 Then
                    PlotTreeNodes(node.Nodes, g)
                End If
            End If
        Next
    End Sub

#Region "Public Methods"

    ''' <summary>
    ''' Refresh and RefreshPlot both just invalidate; drawing happens in Pic_Paint on the next paint
    ''' message.
    ''' </summary>
    Public Sub Refresh()
        _pic.Invalidate()
    End Sub

    Public Sub ClearLayers()
        ' The desired extent is kept, so the view stays where it was until a full zoom or a new
        ' request.
        _tvw.Nodes.Clear()
        _ExtentFull = Nothing
    End Sub

    Public Overloads Sub AddLayer(ByVal layer As GLayer, ByVal Checked As Boolean)
        AddLayer(layer, Checked, Nothing)
    End Sub

    ''' <summary>
    ''' Adds the layer as a tree node under the node holding parentLayer, or at the top level.
    ''' </summary>
    Public Overloads Sub AddLayer(ByVal layer As GLayer, ByVal Checked As Boolean, ByVal parentLayer As GLayer)
        Dim parentNode As TreeNode = Nothing
        ' Just top-level nodes are searched, so a parent must be top-level itself; if several
        ' match, the last wins. With parentLayer Nothing, or a parent not found, the layer becomes
        ' a top-level node.
        For Each tvwNode As TreeNode In _tvw.Nodes
            If tvwNode.Tag Is parentLayer Then
                parentNode = tvwNode
            End If
        Next
        Dim n As TreeNode
        If parentNode Is Nothing Then
            n = _tvw.Nodes.Add(layer.Name)
        Else
            n = parentNode.Nodes.Add(layer.Name)
            parentNode.Expand()
        End If
        n.Checked = Checked
        n.ContextMenuStrip = layer.ContextMenu
        ' Painting and node drawing cast this Tag to GLayer.
        n.Tag = layer
        ' Forces ExtentFull to be rebuilt on its next read; just top-level nodes feed it.
        _ExtentFull = Nothing
    End Sub

    ''' <summary>
    ''' Built lazily: the running result, starting at Nothing, and each top-level layer's Extent go
    ''' through GFactory.CreateExtent, and Ratio(1.1) is applied at the end.
    ''' </summary>
    Public ReadOnly Property ExtentFull() As GExtent
        Get
            If _ExtentFull Is Nothing Then
                For Each node As TreeNode In _tvw.Nodes
                    With CType(node.Tag, GLayer)
                        _ExtentFull = GFactory.CreateExtent(_ExtentFull, .Extent)
                    End With
                Next
                ' With no top-level layers the result stays Nothing, and the next read tries
                ' again.
                If _ExtentFull IsNot Nothing Then _ExtentFull = _ExtentFull.Ratio(1.1)
            End If
            Return _ExtentFull
        End Get
    End Property

    ''' <summary>
    ''' The getter returns the last painted extent, while the setter stores a request; reading right
    ''' after setting still gives the old extent until a paint has run.
    ''' </summary>
    Public Property ExtentUsed() As GExtent
        Get
            Return _ExtentUsed
        End Get
        Set(ByVal value As GExtent)
            _ExtentDesired = value
            _pic.Invalidate()
        End Set
    End Property

    Public Sub RefreshPlot()
        _pic.Invalidate()
    End Sub

    ''' <summary>
    ''' Example: plot left 0, ScaleX 4, MinX 0 maps x = 25 to pixel 100. Y is flipped, so MaxY lands
    ''' on the plot's top row and smaller y values go further down.
    ''' </summary>
    Public Function CreatePixelPoint(ByVal Point As IGPoint) As Point
        Dim left As Integer = _PlotRectangle.Left + (Point.X - _MinX) * _ScaleX
        Dim top As Integer = _PlotRectangle.Top + (_MaxY - Point.Y) * _ScaleY
        Return New Point(left, top)
    End Function

    ''' <summary>
    ''' Same mapping as the IGPoint overload, taking raw coordinates.
    ''' </summary>
    Public Function CreatePixelPoint(ByVal x As Double, ByVal y As Double) As Point
        Dim left As Integer = _PlotRectangle.Left + (x - _MinX) * _ScaleX
        Dim top As Integer = _PlotRectangle.Top + (_MaxY - y) * _ScaleY
        Return New Point(left, top)
    End Function

    ''' <summary>
    ''' X half of the CreatePixelPoint mapping, with the Double result rounded into an Integer.
    ''' </summary>
    Public Function GetPixelPointX(ByVal x As Double) As Integer
        Dim left As Integer = _PlotRectangle.Left + (x - _MinX) * _ScaleX
        Return left
    End Function

    ''' <summary>
    ''' Y half of the CreatePixelPoint mapping, flipped so larger y gives a smaller pixel row.
    ''' </summary>
    Public Function GetPixelPointY(ByVal y As Double) As Integer
        Dim top As Integer = _PlotRectangle.Top + (_MaxY - y) * _ScaleY
        Return top
    End Function

    ''' <summary>
    ''' Lets layers turn data lengths into pixel lengths; valid only after a paint.
    ''' </summary>
    Public Function GetPixelScaleX() As Double
        Return _ScaleX
    End Function

    Public Function GetPixelScaleY() As Double
        Return _ScaleY
    End Function

    Public Function GetPixelWidth() As Integer
        Return _PlotRectangle.Width
    End Function

    Public Function GetPixelHeight() As Integer
        Return _PlotRectangle.Height
    End Function

    ''' <summary>
    ''' Inverse of CreatePixelPoint; needs a prior paint, because _ExtentUsed is read directly.
    ''' </summary>
    Public Function CreateDataPoint(ByVal pPoint As Point) As IGPoint
        Return CreateDataPoint(pPoint.X, pPoint.Y)
    End Function

    ''' <summary>
    ''' Example: plot at (0,0), scales 4, MinX 0, MaxY 100: pixel (100,50) gives data (25, 87.5).
    ''' </summary>
    Public Function CreateDataPoint(ByVal pX As Integer, ByVal pY As Integer) As IGPoint
        Dim left As Double = _ExtentUsed.MinX + ((pX - _PlotRectangle.Left) / _ScaleX)
        Dim top As Double = _ExtentUsed.MaxY - ((pY - _PlotRectangle.Top) / _ScaleY)
        Return GFactory.CreatePoint(left, top)
    End Function

    ''' <summary>
    ''' Liang–Barsky style parametric clipping against the bounds painted last. The segment runs
    ''' from t = 0 at (X1,Y1) to t = 1 at (X2,Y2); each boundary raises t0 or lowers t1, and the
    ''' ends are moved to those parameters. Returns False, with the ends unchanged, when no part
    ''' lies inside.
    ''' </summary>
    Public Function ClipSegmentToExtentUsed(ByVal segClip As GSegmentClip) As Boolean
        If segClip Is Nothing Then Return False
        segClip.t0 = 0
        segClip.t1 = 1

        Dim dX As Double = segClip.X2 - segClip.X1
        ' Tests left, right, bottom and top in turn, each as a direction p and a distance q from
        ' the boundary, stopping at the first rejection.
        If ClipToExtentT(-dX, segClip.X1 - _MinX, segClip) Then
            If ClipToExtentT(dX, _MaxX - segClip.X1, segClip) Then
                Dim dY As Double = segClip.Y2 - segClip.Y1
                If ClipToExtentT(-dY, segClip.Y1 - _MinY, segClip) Then
                    If ClipToExtentT(dY, _MaxY - segClip.Y1, segClip) Then
                        ' X2 is moved before X1 because both moves use the original X1. Example:
                        ' (-10,5) to (10,5) in a 0..100 extent: the left test sets t0 = -10 / -20
                        ' = 0.5, so X1 becomes -10 + 0.5 * 20 = 0.
                        With segClip
                            'Ends should be updated with the intersection with the clip region.
                            If .t1 < 1 Then
                                .X2 = .X1 + (.t1 * dX)
                                .Y2 = .Y1 + (.t1 * dY)
                            End If
                            If .t0 > 0 Then
                                .X1 = .X1 + (.t0 * dX)
                                .Y1 = .Y1 + (.t0 * dY)
                            End If
                            Return True
                        End With
                    End If
                End If
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' One boundary step: r = q / p is where the segment crosses the boundary. A negative p means
    ''' entering, which may raise t0; a positive p means leaving, which may lower t1; crossing
    ''' outside the current t0..t1 range means no part is inside.
    ''' </summary>
    Private Function ClipToExtentT(ByVal p As Double, ByVal Q As Double, ByVal segClip As GSegmentClip) As Boolean
        If p < 0 Then ' potentially entering
            Dim r As Double = Q / p
            If r > segClip.t1 Then Return False 'lass than clipping region
            If r > segClip.t0 Then segClip.t0 = r

        ElseIf p > 0 Then ' potentially exiting
            Dim r As Double = Q / p
            If r < segClip.t0 Then Return False 'segment outside of clipping region
            If r < segClip.t1 Then segClip.t1 = r

        ElseIf Q < 0 Then
            ' p = 0 means the segment runs parallel to this boundary, and a negative q puts it on
            ' the outside.
            Return False '         Parallel segment is outside clipping region
        End If
        Return True
    End Function

#End Region

End Class
