Class FractionAlong
    Private _Values As New List(Of Double)
    Private _Fraction As New List(Of Double)


    Sub New(ByVal xmlList As Xml.XmlNodeList)
        Dim af As Double
        Dim v As Double

        ' Points keep the XML order; Insert and interpolation assume it is ascending.
        For Each XN As Xml.XmlNode In xmlList
            af = WeldaNo.GTools.DoubleAttribute(XN, "AlongF")
            v = WeldaNo.GTools.DoubleAttribute(XN, "Value")
            _Values.Add(v)
            _Fraction.Add(af)
        Next

    End Sub

    Sub New(ByVal value As Double)

        _Values.Add(value)
        _Fraction.Add(0.0#)

        _Values.Add(value)
        _Fraction.Add(1.0#)

    End Sub

    Sub Insert(ByVal frac As Double, ByVal value As Double)
        Dim i As Integer

        ' Needs at least one point; an empty XML list leaves none.
        If frac < _Fraction(0) Then
            i = 0
        ElseIf frac >= _Fraction(_Fraction.Count - 1) Then
            i = _Fraction.Count
        Else
            For j As Integer = 0 To _Fraction.Count - 1
                ' Strict > puts a new point after any with an equal fraction.
                If _Fraction(j) > frac Then
                    i = j
                    Exit For
                End If
            Next
        End If

        _Fraction.Insert(i, frac)
        _Values.Insert(i, value)

    End Sub


    Function Values() As IList(Of Double)
        Return _Values.AsReadOnly
    End Function
    Function Fraction() As IList(Of Double)
        Return _Fraction.AsReadOnly
    End Function

    Function InterpolateValue(ByVal fraction As Double) As Double
        Dim i As Integer
        Dim a As Double

        If _Fraction.Count = 0 Then Return Double.NaN

        ' Outside the stored range the end value is held, not extrapolated.
        If fraction <= _Fraction(0) Then
            Return _Values(0)
        ElseIf fraction >= _Fraction(_Fraction.Count - 1) Then
            Return _Values(_Fraction.Count - 1)
        Else
            For i = 1 To _Fraction.Count - 1
                If _Fraction(i) >= fraction Then
                    ' Ascending order makes _Fraction(i-1) < fraction here, so the divisor is
                    ' positive. E.g. points 0.2→10 and 0.6→30 at 0.3 give a = 0.25 and value 15.
                    a = (fraction - _Fraction(i - 1)) / (_Fraction(i) - _Fraction(i - 1))
                    Return Values(i) * a + Values(i - 1) * (1.0# - a)
                End If
            Next
        End If

        Return Double.NaN
    End Function
End Class
