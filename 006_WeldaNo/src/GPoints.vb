Imports System.IO
Imports System.Xml

''' <summary>
''' Represents a collection of <see cref="IGPoint"></see>s.
''' </summary>
''' <remarks>
''' This class is the superclass of <see cref="GPolyline"></see>
''' </remarks>
Public Class GPoints
    ''' <summary>
    ''' Every change to _Points must go through a method that calls PointsChanged, or the cached
    ''' _Extent goes stale.
    ''' </summary>
    Private _Points As List(Of IGPoint)
    Private _roPoints As IList(Of IGPoint) ' a read-only wrapper for _Points
    Private _Extent As GExtent

    ''' <summary>
    ''' Initializes a new instance of the GPoints class that is empty.
    ''' </summary>
    Public Sub New()
        _Points = New List(Of IGPoint)
        ' AsReadOnly returns a live wrapper, so _roPoints shows later additions without being
        ' rebuilt.
        _roPoints = _Points.AsReadOnly
    End Sub

    ''' <summary>
    ''' Reads the file one line per point, and each line is parsed by GFactory.CreatePoint.
    ''' </summary>
    Public Sub New(ByVal filenameCSV As String)
        Me.New()
        Using sr As StreamReader = New StreamReader(filenameCSV)
        Dim x As String

        ' Blank lines are passed to GFactory.CreatePoint like any other line.
        Do While sr.EndOfStream = False
            x = sr.ReadLine
            Me.Add(GFactory.CreatePoint(x))
        Loop
        sr.Close()
        End Using
    End Sub

    ''' <summary>
    ''' Adds the specified <see cref="IGPoint"></see> to the collection of points.
    ''' </summary>
    Public Sub Add(ByVal point As IGPoint)
        _Points.Add(point)
        PointsChanged()
    End Sub
    Public Sub Add(ByVal points As IList(Of IGPoint))
        Dim pt As IGPoint
        For Each pt In points
            _Points.Add(pt)
        Next

        ' The extent is invalidated once after the whole batch, not once per point.
        PointsChanged()
    End Sub
    Public Sub Add(ByVal points As GPoints)
        Dim pt As IGPoint
        For Each pt In points.Points
            _Points.Add(pt)
        Next

        PointsChanged()
    End Sub
    Public Sub Add(ByVal segment As GSegment)
        _Points.Add(segment.StartPoint)
        _Points.Add(segment.EndPoint)
        PointsChanged()
    End Sub
    ''' <summary>
    ''' Adds vertexes from an XmlNodeList to the GPoints collection
    ''' </summary>
    ''' <param name="xmlPoints">An XmlNodeList that represents points.</param>
    ''' <remarks>The XmlNodeList is a collection of Xml <see cref="Xml.XmlElement">XmlElements</see>
    ''' The implementation for this function is
    ''' based on
    ''' <see cref="Xml.XmlNode.SelectNodes(String)">XmlNode.SelectNodes(String)</see>.</remarks>
    Public Sub Add(ByVal xmlPoints As XmlNodeList)
        Dim pt As XmlElement
        ' A null list returns before PointsChanged, so the cached extent is kept.
        If xmlPoints Is Nothing Then Return


        ' The loop variable is typed XmlElement, so any node in the list that is not an
        ' element raises InvalidCastException.
        For Each pt In xmlPoints
            _Points.Add(GFactory.CreatePoint(pt))
        Next
        PointsChanged()
    End Sub

    ''' <summary>
    ''' Removes all <see cref="IGPoint"></see>s from the collection of points.
    ''' </summary>
    Public Sub Clear()
        _Points.Clear()
        PointsChanged()
    End Sub
    Public Sub RemoveFirst()
        ' Removing from an empty collection does nothing and keeps the cached extent.
        If _Points.Count > 0 Then
            _Points.RemoveAt(0)
            PointsChanged()
        End If
    End Sub
    Public Sub RemoveLast()
        If _Points.Count > 0 Then
            _Points.RemoveAt(_Points.Count - 1)
            PointsChanged()
        End If
    End Sub
    Public Overridable Sub PointsChanged()
        'Subclasses can override this function.
        'Subclasses should call base.PointsChanged after their code is executed.
        If _Extent IsNot Nothing Then
            _Extent = Nothing
        End If
    End Sub
    ''' <summary>
    ''' The <see cref="GExtent">spatial extent</see> for this GPoints collection.
    ''' </summary>
    Public ReadOnly Property Extent() As GExtent
        Get
            ' The extent is rebuilt lazily on the first read after a change. The builder is
            ' given the read-only view of the points.
            If _Extent Is Nothing Then
                _Extent = GFactory.CreateExtent(_roPoints)
            End If
            Return _Extent
        End Get
    End Property
    Public Function Translate(ByVal deltaX As Double, ByVal deltaY As Double) As GPoints
        ' The two- and three-argument overloads pass NaN for the omitted Z and M deltas.
        Return Translate(deltaX, deltaY, Double.NaN, Double.NaN)
    End Function
    Public Function Translate(ByVal deltaX As Double, ByVal deltaY As Double, ByVal deltaZ As Double) As GPoints
        Return Translate(deltaX, deltaY, deltaZ, Double.NaN)
    End Function
    Public Function Translate(ByVal deltaX As Double, ByVal deltaY As Double, ByVal deltaZ As Double, ByVal deltaM As Double) As GPoints
        ' Returns a new collection, and this collection's list is left unchanged.
        Dim translatedPoints As New GPoints
        Dim pt As IGPoint
        For Each pt In _Points
            translatedPoints.Add(pt.Translate(deltaX, deltaY, deltaZ, deltaM))
        Next
        Return translatedPoints
    End Function
    Public Function AffineTransform(ByVal initialRotationPoint As IGPoint, ByVal translatedRotationPoint As IGPoint, ByVal sinRotationAngle As Double, ByVal cosRotationAngle As Double, ByVal scale As Double) As GPoints
        Dim transformedPoints As New GPoints
        Dim pt As IGPoint
        For Each pt In _Points
            transformedPoints.Add(pt.AffineTransform(initialRotationPoint, translatedRotationPoint, sinRotationAngle, cosRotationAngle, scale))
        Next
        Return transformedPoints
    End Function

    ''' <summary>
    ''' Callers get the read-only view, and adding or removing through it throws
    ''' NotSupportedException. Changes must go through Add, Clear, RemoveFirst or RemoveLast.
    ''' </summary>
    Public ReadOnly Property Points() As IList(Of IGPoint)
        Get
            Return _roPoints
        End Get
    End Property
    ''' <summary>
    ''' Returns an XmlElement representing this GPoints collection.
    ''' </summary>
    ''' <param name="doc">The <see cref="XmlDocument"></see> that the XmlElement will be appended to.</param>
    ''' <param name="ptFormat">The <see cref="GPointFormat"></see> that specifies what goes into the XmlElement.</param>
    ''' <returns>An XmlElement that represents this GPoints collection.</returns>
    Public Function XMLExport(ByVal doc As XmlDocument, ByVal ptFormat As GPointFormat) As XmlElement
        Dim partElement As XmlElement
        ' The Part element is created by doc but not appended to it, so the caller must attach
        ' it. Child point elements keep the collection's order.
        partElement = doc.CreateElement("Part")

        Dim xmlPoint As XmlElement
        Dim pt As IGPoint
        For Each pt In _Points
            xmlPoint = pt.XMLExport(doc, ptFormat)
            partElement.AppendChild(xmlPoint)
        Next
        Return partElement
    End Function
End Class
