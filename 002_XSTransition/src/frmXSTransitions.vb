Imports System.IO
Imports System.Xml
Imports System.Globalization
Imports WeldaNo

''' <summary>
''' Interpolates the values given along the cross sections of a RAS export over the floodplain of
''' each profile and writes them as GridFloat grids. ComputeXSTransitions does the work without
''' any dialog; the form itself shows the results in a GPlot when the caller shows it (debug mode).
''' </summary>
Public Class frmXSTransitions

#Region "Names in the RAS export"
    ' No file of the project shows the inside of a RAS export CrossSection. These names are
    ' settled in the README; the shipped example and the GIS data exchange stand-in use them too.
    Public Const CrossSectionsXPath As String = "/RAS2GIS/CrossSections/CrossSection"
    Public Const StreamIDName As String = "StreamID"
    Public Const ReachIDName As String = "ReachID"
    Public Const StationName As String = "Station"
    Public Const CutLineName As String = "CutLine"
    Public Const PointName As String = "Point"
    Public Const ProfileIDName As String = "ProfileID"
    Public Const AlongFName As String = "AlongF"
    Public Const ValueName As String = "Value"
    Public Const FloodplainBoundaryXPath As String = "/RAS2GIS/FloodplainBoundaries/FloodplainBoundary"
    Public Const FloodplainPartXPath As String = "Polygons/Polygon/Part"
#End Region

    ''' <summary>
    ''' Marks floodplain cells not yet solved. It must differ from any NoData value.
    ''' </summary>
    Private Const UnknownValue As Single = -8888.0!
    Private Const Tolerance As Double = 0.0001
    Public Const LogFileName As String = "XSTransitions.log"

    Private _Plot As GPlot
    Private _Progress As frmProgress
    Private _LogFile As String
    Private _FirstGridLayers As Boolean

    ''' <summary>
    ''' One Raster element of the parameters file.
    ''' </summary>
    Private Class RasterDefinition
        Public Name As String
        Public LowerLeftX As Double
        Public LowerLeftY As Double
        Public NumberRows As Integer
        Public NumberColumns As Integer
        Public CellSize As Double
        Public NoDataValue As Single
    End Class

    ''' <summary>
    ''' A cross section with data for the profile: its cut line, and the same line through every
    ''' vertex and value point with the value as Z.
    ''' </summary>
    Private Class CrossSection
        Public Stream As String
        Public Reach As String
        Public Station As Double
        Public StationText As String
        Public CutLine As GPolyline
        Public Values As FractionAlong
        Public ValueLine As GPolyline
    End Class

    Public Sub New()
        InitializeComponent()
        _Plot = New GPlot(pnlPlot, True)
        _Progress = New frmProgress()
    End Sub

    ''' <summary>
    ''' Reads the parameters file and writes one grid per Transition and Raster beside it. Problems
    ''' are written to XSTransitions.log there; the callers only look for the grids.
    ''' </summary>
    Public Sub ComputeXSTransitions(ByVal parametersFilename As String)
        parametersFilename = Path.GetFullPath(parametersFilename)
        Dim dir As String = Path.GetDirectoryName(parametersFilename)
        _LogFile = Path.Combine(dir, LogFileName)
        _FirstGridLayers = True
        Log("Parameters file: " & parametersFilename)
        Try
            Dim parameters As XmlDocument = LoadXml(parametersFilename)
            Dim rasters As New List(Of RasterDefinition)
            For Each node As XmlElement In parameters.SelectNodes("/Parameters/Rasters/Raster")
                rasters.Add(ReadRaster(node))
            Next
            Dim transitions As New List(Of XmlElement)
            Dim profiles As New List(Of String)
            For Each node As XmlElement In parameters.SelectNodes("/Parameters/Transitions/Transition")
                transitions.Add(node)
                profiles.Add(node.GetAttribute("ProfileID").Trim)
            Next

            ' Old grids go first, so that a failed run leaves no file the caller would take.
            For Each transition As XmlElement In transitions
                For Each raster As RasterDefinition In rasters
                    Dim filename As String = GridFilename(dir, transition, raster, profiles)
                    If filename IsNot Nothing Then
                        File.Delete(filename)
                        File.Delete(Path.ChangeExtension(filename, "hdr"))
                    End If
                Next
            Next

            Dim export As XmlDocument = LoadXml(FileOfType(parameters, dir, "RASExports"))
            Dim floodplains As XmlDocument = LoadXml(FileOfType(parameters, dir, "Floodplains"))

            _Progress.ShowProgress("XS Transitions")
            For Each transition As XmlElement In transitions
                Try
                    ComputeTransition(transition, rasters, profiles, export, floodplains, dir)
                Catch ex As Exception
                    Log("Error for profile " & transition.GetAttribute("ProfileID") & ": " & ex.ToString)
                End Try
            Next
        Catch ex As Exception
            Log("Error: " & ex.ToString)
        Finally
            _Progress.Hide()
        End Try
        Log("Done.")
    End Sub

    Private Sub ComputeTransition(ByVal transition As XmlElement, ByVal rasters As List(Of RasterDefinition), ByVal profiles As List(Of String), _
                                  ByVal export As XmlDocument, ByVal floodplains As XmlDocument, ByVal dir As String)
        Dim profile As String = transition.GetAttribute("ProfileID").Trim
        Dim parameter As String = transition.GetAttribute("Parameter")

        Dim sections As List(Of CrossSection) = ReadCrossSections(export, parameter, transition.GetAttribute("Values"), profile)
        Log("Profile " & profile & ": " & sections.Count & " cross sections with " & parameter)
        Dim floodplain As GPolygon = ReadFloodplain(floodplains, profile)
        If floodplain Is Nothing Then
            Log("Error: no floodplain boundary for profile " & profile & "; no grid written for it.")
            Return
        End If
        Dim parts As New List(Of GPolygonPart)
        Dim transitions As GPolygon = CreateTransitions(sections, parts)

        ' Layers for the debug view, top first: cross sections, transitions, floodplain, grids.
        Dim xsLayer As New GPolylineLayer(_Plot, "Cross sections " & profile, "", New GPen(Color.Red, 2))
        GTools.AddDataColumns(xsLayer.DataTable, New DataColumn("River"), New DataColumn("Reach"), New DataColumn("Station"), New DataColumn("ProfileID"))
        For Each xs As CrossSection In sections
            Dim row As GDataRowShape(Of GPolyline) = xsLayer.DataTable.NewShapeRow(xs.ValueLine)
            row("River") = xs.Stream
            row("Reach") = xs.Reach
            row("Station") = xs.StationText
            row("ProfileID") = profile
        Next
        Dim transitionLayer As New GPolygonLayer(_Plot, "Transitions " & profile, "", New GPen(Color.Orange, 1), Brushes.Transparent)
        For Each part As GPolygonPart In parts
            Dim polygon As New GPolygon
            polygon.Add(part)
            transitionLayer.DataTable.NewShapeRow(polygon)
        Next
        Dim floodplainLayer As New GPolygonLayer(_Plot, "Floodplain " & profile, "", New GPen(Color.Blue, 1), Brushes.Transparent)
        floodplainLayer.DataTable.NewShapeRow(floodplain)
        _Plot.AddLayer(xsLayer, True)
        If parts.Count > 0 Then _Plot.AddLayer(transitionLayer, True)
        _Plot.AddLayer(floodplainLayer, True)

        For Each raster As RasterDefinition In rasters
            Dim filename As String = GridFilename(dir, transition, raster, profiles)
            If filename Is Nothing Then Continue For
            Dim grid As GGrid = ComputeGrid(raster, floodplain, transitions, sections.Select(Function(xs) xs.ValueLine).ToList(), _
                                              Path.GetFileNameWithoutExtension(filename), filename)
            SaveGrid(grid)
            Log("Wrote " & filename)
            _Plot.AddLayer(grid, _FirstGridLayers)
        Next
        _FirstGridLayers = False
    End Sub

    ''' <summary>
    ''' Fills the floodplain cells of one raster. The work grid is the raster widened to every
    ''' transition that reaches into it, so each transition is solved whole and tiles agree there.
    ''' </summary>
    Private Function ComputeGrid(ByVal raster As RasterDefinition, ByVal floodplain As GPolygon, ByVal transitions As GPolygon, _
                                 ByVal valueLines As List(Of GPolyline), ByVal layerName As String, ByVal filename As String) As GGrid
        Dim cell As Double = raster.CellSize
        Dim rasterExtent As New GExtent(raster.LowerLeftX + cell * raster.NumberColumns, raster.LowerLeftX, _
                                        raster.LowerLeftY + cell * raster.NumberRows, raster.LowerLeftY)
        Dim workExtent As GExtent = rasterExtent
        For Each part As GPolygonPart In transitions.Parts
            If part.Extent.Intersects(rasterExtent) Then workExtent = GFactory.CreateExtent(workExtent, part.Extent)
        Next
        ' Whole cells added on each side keep the work grid aligned with the raster.
        Dim addLeft As Integer = CInt(Math.Ceiling((rasterExtent.MinX - workExtent.MinX) / cell))
        Dim addRight As Integer = CInt(Math.Ceiling((workExtent.MaxX - rasterExtent.MaxX) / cell))
        Dim addTop As Integer = CInt(Math.Ceiling((workExtent.MaxY - rasterExtent.MaxY) / cell))
        Dim addBottom As Integer = CInt(Math.Ceiling((rasterExtent.MinY - workExtent.MinY) / cell))
        Dim work As New GGrid(Nothing, layerName, filename, raster.NumberColumns + addLeft + addRight, raster.NumberRows + addTop + addBottom, _
                              raster.LowerLeftX - addLeft * cell, raster.LowerLeftY - addBottom * cell, cell, raster.NoDataValue)

        ' Only transitions lying wholly in the work grid are solved; a cut one would get wrong edges.
        Dim inside As New GPolygon
        For Each part As GPolygonPart In transitions.Parts
            If work.Extent.Contains(part.Extent) Then inside.Add(part)
        Next

        work.DrawNoDataMode = GGrid.enumDrawNoDataMode.OverwriteNoData
        work.DrawBiasMode = GGrid.enumDrawBiasMode.OverWriteExisting
        If floodplain.Parts.Count > 0 AndAlso work.FillPolygon(floodplain, UnknownValue) > 0 Then
            Dim mask As GridPoylgonFillData = work.FillPolygon_RowData(floodplain)
            ' From here on cells outside the floodplain stay NoData.
            work.DrawNoDataMode = GGrid.enumDrawNoDataMode.PreserveNoData
            If inside.Parts.Count > 0 Then work.SmoothFillIn(inside, Tolerance, _Progress, False, False, mask)
            ' Every section's values are fixed cells for the rest, also a section with no neighbour.
            For Each line As GPolyline In valueLines
                work.DrawLines(line)
            Next
            ' The rest of the floodplain (beyond end sections, at junctions, past cut line ends).
            If Not work.SmoothFillIn_Full(UnknownValue, False, Tolerance, _Progress) Then
                Log("Grid " & layerName & ": floodplain cells without any value to fill from are left NoData.")
            End If
            work.ReplaceValues(UnknownValue, raster.NoDataValue)
        End If

        Dim m(raster.NumberColumns - 1, raster.NumberRows - 1) As Single
        Dim w(,) As Single = work.Matrix
        For r As Integer = 0 To raster.NumberRows - 1
            For c As Integer = 0 To raster.NumberColumns - 1
                m(c, r) = w(c + addLeft, r + addTop)
            Next
        Next
        Return New GGrid(_Plot, layerName, filename, raster.NumberColumns, raster.NumberRows, raster.LowerLeftX, raster.LowerLeftY, _
                         cell, raster.NoDataValue, m)
    End Function

    ''' <summary>
    ''' Saves under a temporary name and renames, header first: the callers take an existing .flt
    ''' as success. The header is written with the invariant culture for the GIS reader.
    ''' </summary>
    Private Sub SaveGrid(ByVal grid As GGrid)
        Dim filename As String = grid.Source
        Dim tempname As String = Path.ChangeExtension(filename, ".tmp.flt")
        Dim culture As CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        Try
            Threading.Thread.CurrentThread.CurrentCulture = CultureInfo.InvariantCulture
            grid.Source = tempname
            grid.Save()
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = culture
            grid.Source = filename
        End Try
        Dim msg As String = GTools.RenameFile(Path.ChangeExtension(tempname, "hdr"), Path.ChangeExtension(filename, "hdr"))
        If msg = "" Then msg = GTools.RenameFile(tempname, filename)
        If msg <> "" Then Throw New IOException(msg)
    End Sub

    ''' <summary>
    ''' The raster named after the profile gives the plain name; a raster named after another
    ''' transition's profile is not this one's (Nothing); any other is a tile of the profile.
    ''' </summary>
    Private Shared Function GridFilename(ByVal dir As String, ByVal transition As XmlElement, ByVal raster As RasterDefinition, ByVal profiles As List(Of String)) As String
        Dim profile As String = transition.GetAttribute("ProfileID").Trim
        Dim abr As String = transition.GetAttribute("GridAbr")
        If SameName(raster.Name, profile) Then Return Path.Combine(dir, abr & profile & ".flt")
        For Each other As String In profiles
            If SameName(raster.Name, other) Then Return Nothing
        Next
        Dim tileDir As String = Path.Combine(dir, profile)
        Directory.CreateDirectory(tileDir)
        Return Path.Combine(tileDir, abr & profile & "_" & raster.Name & ".flt")
    End Function

    Private Shared Function SameName(ByVal a As String, ByVal b As String) As Boolean
        Return String.Equals(a.Trim, b.Trim, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' The cross sections that carry values of the parameter for the profile, in the order of the
    ''' export.
    ''' </summary>
    Private Function ReadCrossSections(ByVal export As XmlDocument, ByVal parameter As String, ByVal valuesName As String, ByVal profile As String) As List(Of CrossSection)
        Dim sections As New List(Of CrossSection)
        For Each node As XmlElement In export.SelectNodes(CrossSectionsXPath)
            Dim group As XmlElement = ValueGroup(node, parameter, valuesName, profile)
            If group Is Nothing Then Continue For

            Dim xs As New CrossSection
            xs.Stream = node.GetAttribute(StreamIDName).Trim
            xs.Reach = node.GetAttribute(ReachIDName).Trim
            xs.StationText = node.GetAttribute(StationName).Trim
            xs.Station = ParseNumber(xs.StationText.TrimEnd("*"c))
            xs.CutLine = New GPolyline
            xs.CutLine.Add(node.SelectNodes(CutLineName & "/" & PointName))
            If xs.CutLine.Points.Count < 2 OrElse xs.CutLine.Length = 0 Then
                Log("Cross section " & xs.Stream & " " & xs.Reach & " " & xs.StationText & " has no cut line; left out.")
                Continue For
            End If

            xs.Values = ReadValues(group)
            If xs.Values Is Nothing Then
                Log("Cross section " & xs.Stream & " " & xs.Reach & " " & xs.StationText & " has no values for " & profile & "; left out.")
                Continue For
            End If
            xs.ValueLine = ValueLine(xs.CutLine, xs.Values)
            sections.Add(xs)
        Next
        Return sections
    End Function

    ''' <summary>
    ''' Under the Parameter element, the group (named by Values, or the element itself) whose
    ''' ProfileID, Profile or Name is the profile.
    ''' </summary>
    Private Shared Function ValueGroup(ByVal xs As XmlElement, ByVal parameter As String, ByVal valuesName As String, ByVal profile As String) As XmlElement
        Dim parameterNode As XmlElement = TryCast(xs.SelectSingleNode(parameter), XmlElement)
        If parameterNode Is Nothing Then Return Nothing
        Dim candidates As New List(Of XmlElement)
        If valuesName <> "" Then
            For Each n As XmlElement In parameterNode.SelectNodes(valuesName)
                candidates.Add(n)
            Next
        End If
        candidates.Add(parameterNode)
        For Each n As XmlElement In candidates
            For Each attribute As String In New String() {ProfileIDName, "Profile", "Name"}
                If n.HasAttribute(attribute) AndAlso SameName(n.GetAttribute(attribute), profile) Then Return n
            Next
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' The value points in ascending AlongF (FractionAlong keeps the XML order), or a single Value
    ''' held across the section. Nothing when there is no value.
    ''' </summary>
    Friend Shared Function ReadValues(ByVal group As XmlElement) As FractionAlong
        Dim points As New List(Of XmlElement)
        For Each n As XmlElement In group.SelectNodes(".//*[@" & AlongFName & "]")
            If Not Double.IsNaN(GTools.DoubleAttribute(n, AlongFName)) AndAlso Not Double.IsNaN(GTools.DoubleAttribute(n, ValueName)) Then points.Add(n)
        Next
        If points.Count = 0 Then
            Dim v As Double = GTools.DoubleAttribute(group, ValueName)
            If Double.IsNaN(v) Then Return Nothing
            Return New FractionAlong(v)
        End If
        Dim sorted As List(Of XmlElement) = points.OrderBy(Function(n) GTools.DoubleAttribute(n, AlongFName)).ToList()
        Dim holder As New XmlDocument
        Dim root As XmlElement = holder.CreateElement("Values")
        holder.AppendChild(root)
        For Each n As XmlElement In sorted
            root.AppendChild(holder.ImportNode(n, False))
        Next
        Return New FractionAlong(root.ChildNodes)
    End Function

    ''' <summary>
    ''' Adds every cut line vertex to the values, then returns the cut line through all vertices and
    ''' value points in order, each point with its value as Z.
    ''' </summary>
    Friend Shared Function ValueLine(ByVal cutLine As GPolyline, ByVal values As FractionAlong) As GPolyline
        Dim length As Double = cutLine.Length
        Dim along As Double = 0
        For i As Integer = 0 To cutLine.Points.Count - 1
            If i > 0 Then along += cutLine.Segments(i - 1).Length
            Dim f As Double = along / length
            If Not values.Fraction.Contains(f) Then values.Insert(f, values.InterpolateValue(f))
        Next
        Dim line As New GPolyline
        For i As Integer = 0 To values.Fraction.Count - 1
            Dim f As Double = values.Fraction(i)
            Dim p As IGPoint = cutLine.PointAtFraction(f).Point
            line.Add(GFactory.CreatePoint(p.X, p.Y, values.Values(i)))
        Next
        Return line
    End Function

    ''' <summary>
    ''' Joins consecutive cross sections of each reach (stations falling downstream) into polygon
    ''' parts: one section's value line, then the next one's back. A pair whose cut lines run
    ''' opposite ways has crossing sides, so the next one is taken forwards instead.
    ''' </summary>
    Private Shared Function CreateTransitions(ByVal sections As List(Of CrossSection), ByVal parts As List(Of GPolygonPart)) As GPolygon
        Dim transitions As New GPolygon
        Dim reaches = sections.GroupBy(Function(s) s.Stream.ToUpperInvariant & vbTab & s.Reach.ToUpperInvariant)
        For Each reach In reaches
            Dim ordered As List(Of CrossSection) = reach.OrderByDescending(Function(s) s.Station).ToList()
            For i As Integer = 0 To ordered.Count - 2
                Dim a As GPolyline = ordered(i).ValueLine
                Dim b As GPolyline = ordered(i + 1).ValueLine
                Dim sideEnd As New GSegment(a.EndPoint, b.EndPoint)
                Dim sideStart As New GSegment(b.StartPoint, a.StartPoint)
                If sideEnd.Intersection(sideStart) IsNot Nothing Then b = b.ReverseDirection()
                Dim part As New GPolygonPart
                part.Add(a.Points)
                part.Add(b.ReverseDirection().Points)
                transitions.Add(part)
                parts.Add(part)
            Next
        Next
        Return transitions
    End Function

    ''' <summary>
    ''' Every ring of every polygon of the profile's floodplain boundary as one polygon (even-odd,
    ''' so holes stay out). Nothing when the profile has no boundary.
    ''' </summary>
    Private Shared Function ReadFloodplain(ByVal floodplains As XmlDocument, ByVal profile As String) As GPolygon
        For Each boundary As XmlElement In floodplains.SelectNodes(FloodplainBoundaryXPath)
            If SameName(boundary.GetAttribute(ProfileIDName), profile) Then
                Dim polygon As New GPolygon
                For Each partNode As XmlElement In boundary.SelectNodes(FloodplainPartXPath)
                    Dim part As New GPolygonPart
                    part.Add(partNode.SelectNodes(PointName))
                    If part.Points.Count > 2 Then polygon.Add(part)
                Next
                Return polygon
            End If
        Next
        Return Nothing
    End Function

    Private Shared Function ReadRaster(ByVal node As XmlElement) As RasterDefinition
        Dim raster As New RasterDefinition
        raster.Name = node.GetAttribute("Name").Trim
        raster.LowerLeftX = ParseNumber(node.GetAttribute("LowerLeftX"))
        raster.LowerLeftY = ParseNumber(node.GetAttribute("LowerLeftY"))
        raster.NumberRows = CInt(ParseNumber(node.GetAttribute("NumberRows")))
        raster.NumberColumns = CInt(ParseNumber(node.GetAttribute("NumberColumns")))
        raster.CellSize = ParseNumber(node.GetAttribute("CellSize"))
        raster.NoDataValue = GGrid.DefaultNoDataValue
        If node.HasAttribute("NoDataValue") Then raster.NoDataValue = CSng(ParseNumber(node.GetAttribute("NoDataValue")))
        If raster.NumberRows < 1 OrElse raster.NumberColumns < 1 OrElse Not raster.CellSize > 0 Then
            Throw New FormatException("Raster " & raster.Name & " has no usable size.")
        End If
        Return raster
    End Function

    ''' <summary>
    ''' The writers format numbers in the current culture; an invariant number is taken as well.
    ''' </summary>
    Friend Shared Function ParseNumber(ByVal text As String) As Double
        Dim value As Double
        If Double.TryParse(text, NumberStyles.Float, CultureInfo.CurrentCulture, value) Then Return value
        If Double.TryParse(text, NumberStyles.Float, CultureInfo.InvariantCulture, value) Then Return value
        Return Double.NaN
    End Function

    Private Shared Function FileOfType(ByVal parameters As XmlDocument, ByVal dir As String, ByVal fileType As String) As String
        For Each node As XmlElement In parameters.SelectNodes("/Parameters/Files/File")
            If SameName(node.GetAttribute("Type"), fileType) Then Return Path.Combine(dir, node.GetAttribute("Name"))
        Next
        Throw New FileNotFoundException("The parameters name no " & fileType & " file.")
    End Function

    Private Shared Function LoadXml(ByVal filename As String) As XmlDocument
        Dim doc As New XmlDocument
        doc.XmlResolver = Nothing
        doc.Load(filename)
        Return doc
    End Function

    Private Sub Log(ByVal message As String)
        _Progress.AddMessage(message)
        Try
            File.AppendAllText(_LogFile, Date.Now.ToString("s") & " " & message & Environment.NewLine)
        Catch ex As Exception
            ' The log is a help only; the grids are the result.
        End Try
    End Sub

End Class
