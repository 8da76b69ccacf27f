Imports System.Xml
Imports WeldaNo
Imports Xunit
Imports XSTransition

Public Class FractionAlongTests

    Private Shared Function Points(ByVal xml As String) As XmlElement
        Dim doc As New XmlDocument
        doc.LoadXml(xml)
        Return doc.DocumentElement
    End Function

    <Fact>
    Public Sub InterpolatesBetweenPointsAndHoldsTheEnds()
        Dim fa As New FractionAlong(Points("<V><P AlongF='0.2' Value='10'/><P AlongF='0.6' Value='30'/></V>").ChildNodes)
        ' 0.3 is a quarter of the way from 0.2 to 0.6, so the value is 10 + 0.25 * 20 = 15.
        ' Fractions outside 0.2..0.6 keep the nearest end value.
        Assert.Equal(15.0, fa.InterpolateValue(0.3), 9)
        Assert.Equal(10.0, fa.InterpolateValue(0.05))
        Assert.Equal(30.0, fa.InterpolateValue(0.9))
        ' With no points, the interpolated value is NaN.
        Assert.True(Double.IsNaN(New FractionAlong(Points("<V/>").ChildNodes).InterpolateValue(0.5)))
        Dim constant As New FractionAlong(4.5)
        Assert.Equal(4.5, constant.InterpolateValue(0.7))
    End Sub

    <Fact>
    Public Sub InsertKeepsFractionsAscending()
        Dim fa As New FractionAlong(Points("<V><P AlongF='0.2' Value='10'/><P AlongF='0.6' Value='30'/></V>").ChildNodes)
        ' Each insert keeps Fraction ascending and moves Values in step with it. The second 0.4
        ' lands after the first (values 1 then 4), and 0 and 1 go to the ends.
        fa.Insert(0.4, 1)
        fa.Insert(0.0, 2)
        fa.Insert(1.0, 3)
        fa.Insert(0.4, 4)
        Assert.Equal(New Double() {0.0, 0.2, 0.4, 0.4, 0.6, 1.0}, fa.Fraction.ToArray())
        Assert.Equal(New Double() {2, 10, 1, 4, 30, 3}, fa.Values.ToArray())
    End Sub

    <Fact>
    Public Sub ValuePointsAreSortedAndASingleValueIsHeld()
        ' ReadValues sorts points by AlongF. 0.45 is halfway between 0.1 and 0.8, so the value is
        ' halfway between 1 and 2.
        Dim fa As FractionAlong = frmXSTransitions.ReadValues(Points("<VelocityValues><Point AlongF='0.8' Value='2'/><Point AlongF='0.1' Value='1'/></VelocityValues>"))
        Assert.Equal(New Double() {0.1, 0.8}, fa.Fraction.ToArray())
        Assert.Equal(1.5, fa.InterpolateValue(0.45), 9)
        ' A Value attribute on the element itself gives a constant, while an element with no
        ' points and no Value gives Nothing.
        Assert.Equal(0.3, frmXSTransitions.ReadValues(Points("<IceThicknessValues Value='0.3'/>")).InterpolateValue(0.5))
        Assert.Null(frmXSTransitions.ReadValues(Points("<VelocityValues/>")))
    End Sub

    <Fact>
    Public Sub CutLineVerticesGetInterpolatedValues()
        Dim cutLine As New GPolyline
        cutLine.Add(GFactory.CreatePoint(0, 0))
        cutLine.Add(GFactory.CreatePoint(30, 0))
        cutLine.Add(GFactory.CreatePoint(30, 40))
        Dim fa As FractionAlong = frmXSTransitions.ReadValues(Points("<V><P AlongF='0' Value='1'/><P AlongF='1' Value='8'/></V>"))
        ' The middle vertex is 30 of 70 along, a fraction of 3/7, so its Z is 1 + 7 * 3/7 = 4. Z
        ' carries the interpolated value, and the end vertex takes 8.
        Dim line As GPolyline = frmXSTransitions.ValueLine(cutLine, fa)
        Assert.Equal(3, line.Points.Count)
        Assert.Equal(30.0, line.Points(1).X, 9)
        Assert.Equal(0.0, line.Points(1).Y, 9)
        Assert.Equal(4.0, line.Points(1).Z, 9)
        Assert.Equal(8.0, line.Points(2).Z, 9)
    End Sub

End Class
