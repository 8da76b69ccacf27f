' Defines planar points that may also carry a Z and a W value, with NaN marking a value that is
' absent. GPoint holds X and Y and reports NaN for Z and W, while GPointZ, GPointW and GPointZW
' override those methods to return stored values. Every transform reads Z and W through the
' overridable methods and builds its result through GFactory.CreatePoint, so no method changes the
' point it is called on. XMLExport writes a Point element as invariant-culture text, optionally
' shaped by a GPointFormat.
Imports System.Xml
Imports System.Globalization
Public Interface IGPoint
    Function X() As Double
    Function Y() As Double
    Function Z() As Double
    Function W() As Double
    Function DistanceTo(ByVal point As IGPoint) As Double
    Function Translate(ByVal deltaX As Double, ByVal deltaY As Double) As IGPoint
    Function Translate(ByVal deltaX As Double, ByVal deltaY As Double, ByVal deltaZ As Double, ByVal deltaM As Double) As IGPoint
    Function AffineTransform(ByVal initialRotationPoint As IGPoint, ByVal translatedRotationPoint As IGPoint, ByVal sinRotationAngle As Double, ByVal cosRotationAngle As Double, ByVal scale As Double) As IGPoint
    Function SetZ(ByVal newZ As Double) As IGPoint
    Function SetW(ByVal newW As Double) As IGPoint

    Function XMLExport(ByVal doc As System.Xml.XmlDocument) As XmlElement
    Function XMLExport(ByVal doc As XmlDocument, ByVal ptFormat As GPointFormat) As XmlElement
    Function EqualXY(ByVal point As IGPoint) As Boolean
End Interface

''' <summary>
''' 2D Point
''' </summary>
Public Class GPoint : Implements IGPoint
    ''' <summary>
    ''' These fields are set only in the constructor, so a GPoint keeps its coordinates for its
    ''' whole life.
    ''' </summary>
    Private _X As Double, _Y As Double 'user (world) coordinates
    Public Sub New(ByVal X As Double, ByVal Y As Double)
        MyBase.New()
        _X = X
        _Y = Y
    End Sub
    Public Function X() As Double Implements IGPoint.X
        Return _X
    End Function
    Public Function Y() As Double Implements IGPoint.Y
        Return _Y
    End Function
    ''' <summary>
    ''' NaN stands for "no Z". GPointZ overrides this, and the other methods call Me.Z so that the
    ''' override is used.
    ''' </summary>
    Public Overridable Function Z() As Double Implements IGPoint.Z
        Return Double.NaN
    End Function
    Public Overridable Function W() As Double Implements IGPoint.W
        Return Double.NaN
    End Function
    Public Function XMLExport(ByVal doc As System.Xml.XmlDocument) As XmlElement Implements IGPoint.XMLExport
        ' A Nothing format selects the general numeric format for every coordinate.
        Return XMLExport(doc, Nothing)
    End Function
    Public Function XMLExport(ByVal doc As System.Xml.XmlDocument, ByVal ptFormat As GPointFormat) As XmlElement Implements IGPoint.XMLExport
        Dim el As XmlElement
        el = doc.CreateElement("Point")
        ' The invariant culture keeps the decimal separator a period whatever the machine's
        ' locale, so the exported text reads the same everywhere.
        Dim ci As CultureInfo = CultureInfo.InvariantCulture
        If ptFormat Is Nothing Then
            el.SetAttribute("X", _X.ToString("", ci))
            el.SetAttribute("Y", _Y.ToString("", ci))
            ' Z and W attributes are left out when the value is NaN, so a plain 2D point exports
            ' only X and Y.
            If Not Double.IsNaN(Me.Z) Then el.SetAttribute("Z", Me.Z.ToString("", ci))
            If Not Double.IsNaN(Me.W) Then el.SetAttribute("W", Me.W.ToString("", ci))
        Else
            el.SetAttribute("X", _X.ToString(ptFormat.XFormat, ci))
            el.SetAttribute("Y", _Y.ToString(ptFormat.YFormat, ci))
            If Not Double.IsNaN(Me.Z) Then el.SetAttribute("Z", Me.Z.ToString(ptFormat.ZFormat, ci))
            ' The W value is written with the MFormat pattern.
            If Not Double.IsNaN(Me.W) Then el.SetAttribute("W", Me.W.ToString(ptFormat.MFormat, ci))
        End If
        Return el
    End Function
    Public Function DistanceTo(ByVal point As IGPoint) As Double Implements IGPoint.DistanceTo
        ' This is planar distance only, with Z and W ignored. A Nothing argument gives NaN rather
        ' than an exception. For example, (0,0) to (3,4) gives 5.
        If point Is Nothing Then Return Double.NaN
        Return Math.Sqrt(Math.Pow(point.X - _X, 2) + Math.Pow(point.Y - _Y, 2))
    End Function
    Public Function Translate(ByVal deltaX As Double, ByVal deltaY As Double) As IGPoint Implements IGPoint.Translate
        Dim nX As Double = _X
        Dim nY As Double = _Y
        ' A NaN coordinate stays NaN, and Z and W pass through unchanged.
        If Not Double.IsNaN(_X) Then nX = _X + deltaX
        If Not Double.IsNaN(_Y) Then nY = _Y + deltaY
        Return GFactory.CreatePoint(nX, nY, Me.Z, Me.W)
    End Function
    ''' <summary>
    ''' Shifts all four coordinates, with deltaM applied to W. Any coordinate that is NaN stays NaN,
    ''' so an absent Z or W is never made present.
    ''' </summary>
    Public Function Translate(ByVal deltaX As Double, ByVal deltaY As Double, ByVal deltaZ As Double, ByVal deltaM As Double) As IGPoint Implements IGPoint.Translate
        Dim nW As Double
        Dim nX As Double
        If Double.IsNaN(_X) Then
            nX = Double.NaN
        Else
            nX = _X + deltaX
        End If
        Dim nY As Double
        If Double.IsNaN(_Y) Then
            nY = Double.NaN
        Else
            nY = _Y + deltaY
        End If
        Dim nZ As Double
        If Double.IsNaN(Me.Z) Then
            nZ = Double.NaN
        Else
            nZ = Me.Z + deltaZ
        End If
        If Double.IsNaN(Me.W) Then
            nW = Double.NaN
        Else
            nW = Me.W + deltaM
        End If
        Return GFactory.CreatePoint(nX, nY, nZ, nW)
    End Function
    ''' <summary>
    ''' Rotates the offset from initialRotationPoint by the angle whose sine and cosine are given,
    ''' scales it, and adds it to translatedRotationPoint. For example, point (2,1), initial (1,1),
    ''' translated (10,10), sin 1, cos 0 and scale 2 give offset (1,0), rotated (0,1), scaled (0,2),
    ''' and result (10,12). Z and W are copied unchanged.
    ''' </summary>
    Public Function AffineTransform(ByVal initialRotationPoint As IGPoint, ByVal translatedRotationPoint As IGPoint, ByVal sinRotationAngle As Double, ByVal cosRotationAngle As Double, ByVal scale As Double) As IGPoint Implements IGPoint.AffineTransform
        ' If either reference point is missing, the result is Nothing, so callers must check it.
        If initialRotationPoint Is Nothing Then Return Nothing
        If translatedRotationPoint Is Nothing Then Return Nothing
        Dim nX As Double, nY As Double
        Dim delX As Double = _X - initialRotationPoint.X
        Dim delY As Double = _Y - initialRotationPoint.Y
        nX = translatedRotationPoint.X + (delX * cosRotationAngle - delY * sinRotationAngle) * scale
        nY = translatedRotationPoint.Y + (delX * sinRotationAngle + delY * cosRotationAngle) * scale
        Return GFactory.CreatePoint(nX, nY, Me.Z, Me.W)
    End Function

    ''' <summary>
    ''' This is an exact comparison with no tolerance, and Z and W are ignored. A NaN X or Y never
    ''' matches, because NaN is unequal to itself.
    ''' </summary>
    Public Function EqualXY(ByVal point As IGPoint) As Boolean Implements IGPoint.EqualXY
        If point Is Nothing Then
            Return False
        ElseIf point.X <> _X Then
            Return False
        ElseIf point.Y <> _Y Then
            Return False
        Else
            Return True
        End If
    End Function
    ''' <summary>
    ''' Returns a new point, and this point keeps its old Z.
    ''' </summary>
    Public Function SetZ(ByVal newZ As Double) As IGPoint Implements IGPoint.SetZ
        Return GFactory.CreatePoint(_X, _Y, newZ, Me.W)
    End Function
    Public Function SetW(ByVal newW As Double) As IGPoint Implements IGPoint.SetW
        Return GFactory.CreatePoint(_X, _Y, Me.Z, newW)
    End Function

    ''' <summary>
    ''' Sets both values in one step. It is not part of IGPoint, so it can be reached only through a
    ''' GPoint reference.
    ''' </summary>
    Public Function SetZW(ByVal newZ As Double, ByVal newW As Double) As IGPoint
        Return GFactory.CreatePoint(_X, _Y, newZ, newW)
    End Function
End Class

''' <summary>
''' Holds one numeric format string per coordinate for Double.ToString. The shorter constructors
''' leave Z and M as the empty string, which gives the general format.
''' </summary>
Public Class GPointFormat
    'class used with IGPoint.XMLExport to control the export of point coordinates
    Private _XFormat, _YFormat, _ZFormat, _MFormat As String
    Public Sub New(ByVal xFormat As String, ByVal yFormat As String)
        _XFormat = xFormat
        _YFormat = yFormat
        _ZFormat = ""
        _MFormat = ""
    End Sub
    Public Sub New(ByVal xFormat As String, ByVal yFormat As String, ByVal zFormat As String)
        _XFormat = xFormat
        _YFormat = yFormat
        _ZFormat = zFormat
        _MFormat = ""
    End Sub
    Public Sub New(ByVal xFormat As String, ByVal yFormat As String, ByVal zFormat As String, ByVal mFormat As String)
        _XFormat = xFormat
        _YFormat = yFormat
        _ZFormat = zFormat
        _MFormat = mFormat
    End Sub
    Public ReadOnly Property XFormat() As String
        Get
            Return _XFormat
        End Get
    End Property
    Public ReadOnly Property YFormat() As String
        Get
            Return _YFormat
        End Get
    End Property
    Public ReadOnly Property ZFormat() As String
        Get
            Return _ZFormat
        End Get
    End Property
    Public ReadOnly Property MFormat() As String
        Get
            Return _MFormat
        End Get
    End Property

End Class

''' <summary>
''' 2D Point with W
''' </summary>
Public Class GPointW : Inherits GPoint
    ''' <summary>
    ''' This value is returned by W, while Z stays NaN as inherited from GPoint.
    ''' </summary>
    Private _W As Double 'user (world) coordinate
    Public Sub New(ByVal x As Double, ByVal y As Double, ByVal w As Double)
        MyBase.New(x, y)
        _W = w
    End Sub
    Public Overrides Function W() As Double
        Return _W
    End Function
End Class

''' <summary>
''' 3D point
''' </summary>
Public Class GPointZ : Inherits GPoint
    ''' <summary>
    ''' This value is returned by Z, while W stays NaN unless a subclass overrides it.
    ''' </summary>
    Private _Z As Double 'user (world) coordinate
    Public Sub New(ByVal x As Double, ByVal y As Double, ByVal z As Double)
        MyBase.New(x, y)
        _Z = z
    End Sub
    Public Overrides Function Z() As Double
        Return _Z
    End Function
End Class

''' <summary>
''' 3D Point with W
''' </summary>
Public Class GPointZW : Inherits GPointZ
    ''' <summary>
    ''' Holds the W value returned by the W override, while Z comes from GPointZ.
    ''' </summary>
    Private _M As Double 'user (world) coordinate
    Public Sub New(ByVal x As Double, ByVal y As Double, ByVal z As Double, ByVal m As Double)
        MyBase.New(x, y, z)
        _M = m
    End Sub
    Public Overrides Function W() As Double
        Return _M
    End Function

End Class
