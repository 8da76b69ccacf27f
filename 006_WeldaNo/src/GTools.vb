Imports System.Runtime.InteropServices
Imports System.Windows.Forms

Public MustInherit Class GTools

    ''' <summary>
    ''' Nothing and "" both count as empty in this comparison and give NaN, as does any text
    ''' Double.Parse rejects under the current culture.
    ''' </summary>
    Public Shared Function DoubleVal(ByVal value As String) As Double
        If (value = "") Then Return Double.NaN
        Try
            Return Double.Parse(value)
        Catch ex As Exception
            Return Double.NaN
        End Try
    End Function

    Public Shared Function SingleVal(ByVal value As String) As Single
        If (value = "") Then Return Single.NaN
        Try
            Return Single.Parse(value)
        Catch ex As Exception
            Return Single.NaN
        End Try
    End Function

    ''' <summary>
    ''' Int32.MinValue means missing or unreadable, so a genuine "-2147483648" input cannot be
    ''' told apart from a failure.
    ''' </summary>
    Public Shared Function IntegerVal(ByVal value As String) As Integer
        If (value = "") Then Return Int32.MinValue
        Try
            Return Int32.Parse(value)
        Catch ex As Exception
            Return Int32.MinValue
        End Try
    End Function

    ''' <summary>
    ''' The node must be an XmlElement or the cast throws. A missing attribute reads as "" and
    ''' so gives NaN.
    ''' </summary>
    Public Shared Function DoubleAttribute(ByVal xmlNode As System.Xml.XPath.IXPathNavigable, ByVal attributeName As String) As Double
        If xmlNode Is Nothing Then Return Double.NaN
        Return DoubleVal(CType(xmlNode, System.Xml.XmlElement).GetAttribute(attributeName))
    End Function
    Public Shared Function SingleAttribute(ByVal xmlNode As System.Xml.XPath.IXPathNavigable, ByVal attributeName As String) As Single
        If xmlNode Is Nothing Then Return Single.NaN
        Return SingleVal(CType(xmlNode, System.Xml.XmlElement).GetAttribute(attributeName))
    End Function
    Public Shared Function IntegerAttribute(ByVal xmlNode As System.Xml.XPath.IXPathNavigable, ByVal attributeName As String) As Integer
        If xmlNode Is Nothing Then Return Int32.MinValue
        Return IntegerVal(CType(xmlNode, System.Xml.XmlElement).GetAttribute(attributeName))
    End Function
    Public Shared Function StringAttribute(ByVal xmlNode As System.Xml.XPath.IXPathNavigable, ByVal attributeName As String) As String
        If xmlNode Is Nothing Then Return ""
        Return CType(xmlNode, System.Xml.XmlElement).GetAttribute(attributeName)
    End Function


    ''' <summary>
    ''' A NaN first value yields the second value, which may itself be NaN. A NaN second value
    ''' with a valid first value yields NaN.
    ''' </summary>
    Public Shared Function GetMinValue(ByVal firstValue As Double, ByVal secondValue As Double) As Double
        If Double.IsNaN(firstValue) Then
            Return secondValue
        ElseIf Double.IsNaN(secondValue) Then
            Return Double.NaN
        ElseIf firstValue < secondValue Then
            Return firstValue
        Else
            Return secondValue
        End If
    End Function
    Public Shared Function GetMaxValue(ByVal firstValue As Double, ByVal secondValue As Double) As Double
        If Double.IsNaN(firstValue) Then
            Return secondValue
        ElseIf Double.IsNaN(secondValue) Then
            Return Double.NaN
        ElseIf firstValue > secondValue Then
            Return firstValue
        Else
            Return secondValue
        End If
    End Function
    ''' <summary>
    ''' This expects min &lt;= max. A NaN value fails both comparisons and comes back as NaN.
    ''' </summary>
    Public Shared Function GetInRange(ByVal value As Double, ByVal min As Double, ByVal max As Double) As Double
        If value > max Then
            Return max
        ElseIf value < min Then
            Return min
        Else
            Return value
        End If
    End Function
    ''' <summary>
    ''' A scroll bar's Value can reach only Maximum - LargeChange + 1. For example,
    ''' desiredMaximum 100 with LargeChange 10 sets Maximum to 109, so Value can reach 100.
    ''' </summary>
    Public Shared Sub SetScrollbarMax(ByVal hsb As HScrollBar, ByVal desiredMaximum As Integer)
        hsb.Maximum = desiredMaximum + hsb.LargeChange - 1
    End Sub
    Public Shared Sub AddDataColumns(ByVal dt As DataTable, ByVal ParamArray cols As DataColumn())
        For Each dc As DataColumn In cols
            dt.Columns.Add(dc)
        Next
    End Sub

    ''' <summary>
    ''' Draws a plus sign whose arms reach size2 pixels from the centre, so it spans 2 * size2
    ''' in each direction.
    ''' </summary>
    Public Shared Sub DrawSymbol(ByVal g As Graphics, ByVal x As Integer, ByVal y As Integer, ByVal size2 As Integer)
        g.DrawLine(Pens.Black, x - size2, y, x + size2, y)
        g.DrawLine(Pens.Black, x, y - size2, x, y + size2)
    End Sub

    'This function will add or substract two angles, given in radians
    Public Shared Function AddAngles(ByVal angle1 As Double, ByVal angle2 As Double) As Double
        ' IEEERemainder keeps the sum within -PI..PI. For example, 3 + 4 = 7 gives 7 - 2*PI,
        ' about 0.717.
        Return Math.IEEERemainder(angle1 + angle2, 2 * Math.PI)
    End Function
    ''' <summary>
    ''' Fewer than three points give an empty list. Each edge runs from point index to the next
    ''' point, and the last edge closes back to point 0. Boundary points are new 2D GPoint
    ''' values, while kept vertices are the same objects as in the input.
    ''' </summary>
    Public Shared Function ClipPolygon(ByVal polygon As IList(Of IGPoint), ByVal Extent As GExtent) As List(Of IGPoint)
        'Description: Returns a new polygon that represents the polygon formed by clipping IList<IGPoint> polygon with an extents.
        ' This updated polygon is composed of the the path segments of the original polygon that are within the
        ' Extent, plus new path segments where the original polygon path segments cross the extent's boundaries.
        ' To use this to clip paths, create a an extent that is larger than the screen, but much smaller than ExactMax.
        ' (If smaller values of xmax/xmin are used, a cartesian transform, somewhere between here and the screen, will overflow.)
        ' NOTE: If the original polygon consists of two or more polygons, the function returns 
        '       a polylyne that draws all polygons in a path without lifting the pen.
        '
        '           Parameters:
        '               Extent = extent that is the clipping box.
        '               polygon = path that is the polygon to be clipped.

        Dim index As Integer
        ' a_entryX and a_entryY are edge parameters, 0 at the start vertex and 1 at the end,
        ' where the edge meets the X and Y boundaries it would enter first. a_exitX and
        ' a_exitY are the same for the boundaries it leaves through.
        Dim a_delX As Double, a_delY As Double, a_xIn As Double, a_xOut As Double, a_yOut As Double
        Dim a_yIn As Double
        Dim a_entryX As Double, a_entry1 As Double
        Dim a_entryY As Double, a_entry2 As Double
        Dim a_exitX As Double, a_exitY As Double, a_exitMin As Double

        With Extent
            'initialize result to an empty collection of points
            Dim result As New List(Of IGPoint)

            'If path is empty or no more than two points, skip over everything, else
            If (polygon.Count > 2) Then
                'for path do, for each segment of the path
                For index = 0 To polygon.Count - 1
                    'check for clockwise/counterclockwise polygon path
                    If (index < polygon.Count - 1) Then
                        a_delX = (polygon(index + 1).X - polygon(index).X)
                        a_delY = (polygon(index + 1).Y - polygon(index).Y)
                    Else
                        a_delX = (polygon(0).X - polygon(index).X)
                        a_delY = (polygon(0).Y - polygon(index).Y)
                    End If

                    ' An edge moving toward +X enters at MinX and leaves at MaxX, and
                    ' otherwise the roles swap. For an edge with no X movement, a_xOut becomes
                    ' the X side nearest to it.
                    If (a_delX > 0.0 Or (a_delX = 0.0 And polygon(index).X > .MaxX)) Then
                        a_xIn = .MinX : a_xOut = .MaxX
                    Else
                        a_xIn = .MaxX : a_xOut = .MinX
                    End If
                    If (a_delY > 0.0 Or (a_delY = 0.0 And polygon(index).Y > .MaxY)) Then
                        a_yIn = .MinY : a_yOut = .MaxY
                    Else
                        a_yIn = .MaxY : a_yOut = .MinY
                    End If
                    ' With no movement on an axis there is no crossing, and Double.MinValue
                    ' keeps that axis from being the later entry.
                    If (a_delX <> 0) Then a_entryX = (a_xIn - polygon(index).X) / a_delX Else a_entryX = Double.MinValue
                    If (a_delY <> 0) Then a_entryY = (a_yIn - polygon(index).Y) / a_delY Else a_entryY = Double.MinValue

                    ' a_entry1 is the first entry crossing and a_entry2 the second. The edge can
                    ' be inside the box only after a_entry2.
                    If (a_entryX < a_entryY) Then
                        a_entry1 = a_entryX : a_entry2 = a_entryY
                    Else
                        a_entry1 = a_entryY : a_entry2 = a_entryX
                    End If

                    ' Nothing is added when both entry crossings lie beyond the end of this
                    ' edge.
                    If (1.0 >= a_entry1) Then
                        If (0.0 < a_entry1) Then
                            'add reentry point to resulting path that is on the Extent's boundary
                            result.Add(New GPoint(a_xIn, a_yIn))
                        End If
                        If (1.0 >= a_entry2) Then
                            If (a_delX <> 0) Then
                                a_exitX = (a_xOut - polygon(index).X) / a_delX
                            Else
                                ' An axis with no movement never leaves its band if the start
                                ' lies inside it (MaxValue), and has already left if not
                                ' (MinValue).
                                If .MinX <= polygon(index).X And polygon(index).X <= .MaxX Then a_exitX = Double.MaxValue Else a_exitX = Double.MinValue
                            End If
                            If (a_delY <> 0) Then
                                a_exitY = (a_yOut - polygon(index).Y) / a_delY
                            Else
                                If .MinY <= polygon(index).Y And polygon(index).Y <= .MaxY Then a_exitY = Double.MaxValue Else a_exitY = Double.MinValue
                            End If

                            If (a_exitX < a_exitY) Then
                                a_exitMin = a_exitX
                            Else
                                a_exitMin = a_exitY
                            End If

                            ' When the second entry and the first exit both lie at or before
                            ' the start, the edge adds nothing.
                            If ((0 < a_entry2) Or (0 < a_exitMin)) Then
                                ' The edge is inside the box from a_entry2 to a_exitMin. If it
                                ' leaves before it has fully entered, it misses the box.
                                If (a_entry2 <= a_exitMin) Then
                                    ' An entry at or before 0 means the edge starts inside the
                                    ' box, so no entry point is added.
                                    If (0.0 < a_entry2) Then
                                        If (a_entryX > a_entryY) Then
                                            'add entry point to resulting path that is on the Extent's boundary
                                            result.Add(New GPoint(a_xIn, polygon(index).Y + a_entryX * a_delY))
                                        Else
                                            'add entry point to resulting path that is on the Extent's boundary
                                            result.Add(New GPoint(polygon(index).X + a_entryY * a_delX, a_yIn))
                                        End If
                                    End If
                                    ' Leaving before the end adds the boundary exit point.
                                    ' Otherwise the end vertex itself is added, keeping any Z
                                    ' and W it carries.
                                    If (1.0 > a_exitMin) Then
                                        If (a_exitX < a_exitY) Then
                                            'add exit point to resulting path that is on the Extent's boundary
                                            result.Add(New GPoint(a_xOut, polygon(index).Y + a_exitX * a_delY))
                                        Else
                                            'add exit point to resulting path that is on the Extent's boundary
                                            result.Add(New GPoint(polygon(index).X + a_exitY * a_delX, a_yOut))
                                        End If
                                    Else
                                        If (index < polygon.Count - 1) Then
                                            result.Add(polygon(index + 1))
                                        Else
                                            result.Add(polygon(0))
                                        End If
                                    End If
                                Else
                                    ' The edge passes a corner outside the box, and adding
                                    ' that corner keeps the clipped path on the boundary.
                                    If (a_entryX > a_entryY) Then
                                        'add entry & exit point to resulting path that are on the Extent's boundary
                                        result.Add(New GPoint(a_xIn, a_yOut))
                                    Else
                                        'add entry & exit point to resulting path that are on the Extent's boundary
                                        result.Add(New GPoint(a_xOut, a_yIn))
                                    End If
                                End If
                            End If
                        End If
                    End If
                Next
            End If
            Return result
        End With
    End Function
    Public Shared Function CreateWorldFilename(ByVal filename As String) As String
        Dim ext As String = System.IO.Path.GetExtension(filename)
        ' The extension's first and last letters plus "w". For example, "map.tif" becomes
        ' "map.tfw", "photo.jpeg" becomes "photo.jgw", and a name with no extension gets ".w".
        Dim wext As String = Mid(ext, 2, 1) & Right(ext, 1) & "w"
        Return System.IO.Path.ChangeExtension(filename, wext)
    End Function

    ''' <summary>
    ''' Returns "" on success and an error message otherwise.
    ''' </summary>
    Public Shared Function RenameFile(ByVal currentFilename As String, ByVal newfilename As String) As String
        ' File.Move throws when the target exists, so any existing target is moved aside first
        ' and only deleted once the rename has succeeded.
        Dim backupFilename As String = ""
        If System.IO.File.Exists(newfilename) Then
            Try
                backupFilename = newfilename & "." & Guid.NewGuid().ToString("N")
                System.IO.File.Move(newfilename, backupFilename)
            Catch ex As Exception
                Return "Error renaming file: unable to delete the existing file: " & newfilename
            End Try
        End If
        Try
            System.IO.File.Move(currentFilename, newfilename)
        Catch ex As Exception
            If backupFilename <> "" Then
                Try
                    System.IO.File.Move(backupFilename, newfilename)
                Catch restoreEx As Exception
                End Try
            End If
            Return "Error renaming file: " & currentFilename & " to: " & newfilename
        End Try
        If backupFilename <> "" Then
            Try
                System.IO.File.Delete(backupFilename)
            Catch ex As Exception
            End Try
        End If
        Return ""
    End Function

End Class
