''' <summary>
''' Wraps a <see cref="Drawing.Pen">System.Drawing.Pen</see>, 
''' so that the plot's selected shape(s) can be drawn differently than
''' the original item.
''' </summary>
''' <remarks>Pens are immutable; therefore, they have no Width or Color properties.
''' If the selected shape were drawn as a copy of the original object, the
''' original Pen's width and color would not be available.</remarks>
Public Class GPen
    ''' <summary>
    ''' Holds a reference to the given Pen, not a copy, and the GPen never disposes it.
    ''' </summary>
    Private _Pen As System.Drawing.Pen
    ''' <summary>
    ''' Creates a GPen from a System.Drawing.Pen.
    ''' </summary>
    Public Sub New(ByVal Pen As System.Drawing.Pen)
        _Pen = Pen
    End Sub
    ''' <summary>
    ''' Creates a new GPen whose <see cref="Pen">inner Pen</see> has the specified color and width.
    ''' </summary>
    ''' <param name="color">The <see cref="System.Drawing.Pen.Color"></see> of the GPen's inner Pen object.</param>
    ''' <param name="width">The <see cref="System.Drawing.Pen.Width"></see> of the GPen's inner Pen object.</param>
    Public Sub New(ByVal color As System.Drawing.Color, ByVal width As Single)
        _Pen = New System.Drawing.Pen(color, width)
    End Sub
    ''' <summary>
    ''' Setting this swaps the reference only; the previous Pen is not disposed here.
    ''' </summary>
    Public Property Pen() As System.Drawing.Pen
        Get
            Return _Pen
        End Get
        Set(ByVal value As System.Drawing.Pen)
            _Pen = value
        End Set
    End Property
    ''' <summary>
    ''' Always True; nothing in this class varies it.
    ''' </summary>
    Public ReadOnly Property isSimple() As Boolean
        Get
            Return True
        End Get
    End Property
End Class
