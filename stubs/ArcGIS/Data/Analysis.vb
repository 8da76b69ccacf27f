' Stand-in for ArcObjects Spatial Analyst / GeoAnalyst raster operations (ESRI.ArcGIS.GeoAnalyst,
' ESRI.ArcGIS.SpatialAnalyst) and the raster surface (ESRI.ArcGIS.Analyst3D.RasterSurface): cell by cell
' on GridFloat grids, in an analysis environment (extent, cell size, mask, output workspace).
Imports System.IO
Imports System.Globalization
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.SpatialAnalyst
Imports NTS = NetTopologySuite.Geometries

Namespace ESRI.ArcGIS.Geodatabase

    ''' <summary>Grid arithmetic shared by the analysis operations and the geoprocessing tools.</summary>
    Friend NotInheritable Class GridOps

        ''' <summary>The grid behind a raster-like input (raster, dataset, band, layer of one), or Nothing.</summary>
        Public Shared Function GridOf(ByVal o As Object) As FloatGrid
            If o Is Nothing Then Return Nothing
            If TypeOf o Is GridHolder Then Return DirectCast(o, GridHolder).Grid()
            If TypeOf o Is RasterBand Then Return DirectCast(o, RasterBand).Grid()
            If TypeOf o Is String Then Return FloatGrid.Load(RasterPath(CStr(o)))
            Return Nothing
        End Function

        ''' <summary>A grid's base path (no extension) from a catalog path to a .flt, .hdr or name.</summary>
        Public Shared Function RasterPath(ByVal p As String) As String
            Dim s = p.Trim().Trim(""""c)
            For Each ext In {".flt", ".hdr", ".FLT", ".HDR"}
                If s.EndsWith(ext, StringComparison.OrdinalIgnoreCase) Then Return s.Substring(0, s.Length - 4)
            Next
            Return s
        End Function

        ''' <summary>Mosaics grids on the first grid's lattice (or the given cell size): later grids fill NoData only.</summary>
        Public Shared Function Mosaic(ByVal grids As List(Of FloatGrid), ByVal cellSize As Double) As FloatGrid
            If grids.Count = 0 Then Throw New ArgumentException("No rasters to mosaic")
            Dim x0 = grids.Min(Function(g) g.XLL), y0 = grids.Min(Function(g) g.YLL)
            Dim x1 = grids.Max(Function(g) g.XMax), y1 = grids.Max(Function(g) g.YMax)
            Dim cell = If(cellSize > 0, cellSize, grids(0).Cell)
            Dim outG As New FloatGrid(Math.Max(1, CInt(Math.Ceiling((x1 - x0) / cell - 0.000001))), Math.Max(1, CInt(Math.Ceiling((y1 - y0) / cell - 0.000001))), x0, y0, cell) With {.NoData = grids(0).NoData, .SpatialReference = grids(0).SpatialReference, .PixelType = grids(0).PixelType}
            outG.YLL = y1 - outG.NRows * cell
            For r As Integer = 0 To outG.NRows - 1
                For c As Integer = 0 To outG.NCols - 1
                    Dim x As Double, y As Double
                    outG.CellCenter(r, c, x, y)
                    For Each g In grids
                        Dim v = g.ValueAt(x, y)
                        If Not Double.IsNaN(v) Then outG.Data(r, c) = CSng(v) : Exit For
                    Next
                Next
            Next
            Return outG
        End Function

        ''' <summary>Cell centres of a grid that fall inside polygons (through NetTopologySuite).</summary>
        Public Shared Function InsideMask(ByVal g As FloatGrid, ByVal area As NTS.Geometry) As Boolean(,)
            Dim m(g.NRows - 1, g.NCols - 1) As Boolean
            Dim prep = NTS.Prepared.PreparedGeometryFactory.Prepare(area)
            Dim f = GeometryBase.Factory
            For r As Integer = 0 To g.NRows - 1
                For c As Integer = 0 To g.NCols - 1
                    Dim x As Double, y As Double
                    g.CellCenter(r, c, x, y)
                    m(r, c) = prep.Covers(f.CreatePoint(New NTS.Coordinate(x, y)))
                Next
            Next
            Return m
        End Function

        ''' <summary>Polygons of equal (integer) cell values: one feature per connected region.</summary>
        Public Shared Function ToPolygons(ByVal g As FloatGrid) As List(Of Tuple(Of Integer, NTS.Geometry))
            Dim f = GeometryBase.Factory
            Dim byValue As New SortedDictionary(Of Integer, List(Of NTS.Geometry))
            For r As Integer = 0 To g.NRows - 1
                ' runs of equal value along the row make fewer squares to union
                Dim c As Integer = 0
                While c < g.NCols
                    If g.IsNoData(r, c) Then c += 1 : Continue While
                    Dim v = CInt(Math.Round(g.Data(r, c)))
                    Dim c2 = c
                    While c2 + 1 < g.NCols AndAlso Not g.IsNoData(r, c2 + 1) AndAlso CInt(Math.Round(g.Data(r, c2 + 1))) = v
                        c2 += 1
                    End While
                    Dim xa = g.XLL + c * g.Cell, xb = g.XLL + (c2 + 1) * g.Cell
                    Dim yb = g.YMax - r * g.Cell, ya = yb - g.Cell
                    Dim sq = f.ToGeometry(New NTS.Envelope(xa, xb, ya, yb))
                    If Not byValue.ContainsKey(v) Then byValue(v) = New List(Of NTS.Geometry)
                    byValue(v).Add(sq)
                    c = c2 + 1
                End While
            Next
            Dim result As New List(Of Tuple(Of Integer, NTS.Geometry))
            For Each kv In byValue
                Dim u = NetTopologySuite.Operation.Union.CascadedPolygonUnion.Union(kv.Value)
                For i As Integer = 0 To u.NumGeometries - 1
                    result.Add(Tuple.Create(kv.Key, u.GetGeometryN(i)))
                Next
            Next
            Return result
        End Function

        ''' <summary>Cells take the value of the feature they fall in (polygons) or touch (lines, points).</summary>
        Public Shared Function Rasterize(ByVal fc As FeatureClass, ByVal filter As IQueryFilter, ByVal fieldName As String, ByVal template As FloatGrid) As FloatGrid
            Dim g = template.Blank()
            Dim fi = If(String.IsNullOrEmpty(fieldName), fc.FieldList.OidIndex, fc.FindField(fieldName))
            If fi < 0 Then Throw New ArgumentException("No field " & fieldName & " in " & fc.Name)
            Dim si = fc.FieldList.ShapeIndex
            Dim f = GeometryBase.Factory
            Dim intField = fc.FieldList.Field(fi).Type <> esriFieldType.esriFieldTypeDouble AndAlso fc.FieldList.Field(fi).Type <> esriFieldType.esriFieldTypeSingle
            g.PixelType = If(intField, rstPixelType.PT_LONG, rstPixelType.PT_FLOAT)
            For Each id In fc.Query(filter)
                Dim row = fc.RowStore(id)
                Dim shape = TryCast(row(si), IGeometry)
                If shape Is Nothing OrElse shape.IsEmpty OrElse row(fi) Is Nothing OrElse IsDBNull(row(fi)) Then Continue For
                Dim val = Convert.ToSingle(row(fi), CultureInfo.InvariantCulture)
                Dim n = GeometryConvert.ToNts(shape)
                Dim env = n.EnvelopeInternal
                Dim r0 As Integer, c0 As Integer, r1 As Integer, c1 As Integer
                g.CellAt(Math.Max(env.MinX, g.XLL), Math.Min(env.MaxY, g.YMax), r0, c0)
                g.CellAt(Math.Min(env.MaxX, g.XMax), Math.Max(env.MinY, g.YLL), r1, c1)
                Dim prep = NTS.Prepared.PreparedGeometryFactory.Prepare(n)
                For r As Integer = Math.Max(0, r0) To Math.Min(g.NRows - 1, r1)
                    For c As Integer = Math.Max(0, c0) To Math.Min(g.NCols - 1, c1)
                        Dim x As Double, y As Double
                        g.CellCenter(r, c, x, y)
                        Dim hit As Boolean
                        If TypeOf n Is NTS.IPolygonal Then
                            hit = prep.Covers(f.CreatePoint(New NTS.Coordinate(x, y)))
                        Else
                            Dim h = g.Cell / 2
                            hit = prep.Intersects(f.ToGeometry(New NTS.Envelope(x - h, x + h, y - h, y + h)))
                        End If
                        If hit Then g.Data(r, c) = val
                    Next
                Next
            Next
            Return g
        End Function
    End Class

    ''' <summary>A constant value as an analysis input: it takes the extent and cell of the others.</summary>
    Friend NotInheritable Class ConstantRaster
        Implements IGeoDataset
        Public ReadOnly Value As Double
        Public ReadOnly Template As FloatGrid
        Public Sub New(ByVal v As Double, ByVal template As FloatGrid)
            Value = v : Me.Template = template
        End Sub
        Public ReadOnly Property Extent As IEnvelope Implements IGeoDataset.Extent
            Get
                Return If(Template Is Nothing, New Envelope(), Template.Envelope())
            End Get
        End Property
        Public ReadOnly Property SpatialReference As ISpatialReference Implements IGeoDataset.SpatialReference
            Get
                Return If(Template Is Nothing, Nothing, Template.SpatialReference)
            End Get
        End Property
    End Class

End Namespace

Namespace ESRI.ArcGIS.GeoAnalyst

    ''' <summary>The analysis environment and every raster operation the code asks for: each class of
    ''' operations (math, conditional, maker, extraction, conversion) is one of these.</summary>
    Public Class RasterAnalysis
        Implements IRasterAnalysisEnvironment, IConditionalOp, IMathOp, ILogicalOp, IRasterMakerOp,
            IExtractionOp2, IConversionOp, IRasterImportOp

        Private Shared s_default As RasterAnalysis
        ''' <summary>The unnamed results written to disk (base paths): temporary, as in ArcGIS: deleted by
        ''' DeleteTemporaryRasters or at the end of the process.</summary>
        Private Shared ReadOnly s_temporary As New List(Of String)
        Private m_cellType As esriRasterEnvSettingEnum = esriRasterEnvSettingEnum.esriRasterEnvMaxOf
        Private m_cell As Double
        Private m_extType As esriRasterEnvSettingEnum = esriRasterEnvSettingEnum.esriRasterEnvIntersectionOf
        Private m_extent As IEnvelope
        Private m_snap As FloatGrid

        Public Sub New()
            Dim d = s_default
            If d IsNot Nothing Then
                m_cellType = d.m_cellType : m_cell = d.m_cell : m_extType = d.m_extType : m_extent = d.m_extent : m_snap = d.m_snap
                Mask = d.Mask : OutSpatialReference = d.OutSpatialReference : OutWorkspace = d.OutWorkspace
            End If
        End Sub

        '---- environment
        Public Property Mask As IGeoDataset Implements IRasterAnalysisEnvironment.Mask
        Public Property OutSpatialReference As ISpatialReference Implements IRasterAnalysisEnvironment.OutSpatialReference
        Public Property OutWorkspace As IWorkspace Implements IRasterAnalysisEnvironment.OutWorkspace

        Public Sub GetCellSize(ByRef envType As esriRasterEnvSettingEnum, ByRef cellSize As Object) Implements IRasterAnalysisEnvironment.GetCellSize
            envType = m_cellType
            cellSize = m_cell
        End Sub
        Public Sub GetExtent(ByRef envType As esriRasterEnvSettingEnum, ByRef Extent As Object) Implements IRasterAnalysisEnvironment.GetExtent
            envType = m_extType
            Extent = m_extent
        End Sub
        Public Sub SetCellSize(ByVal envType As esriRasterEnvSettingEnum, Optional ByRef cellSizeProvider As Object = Nothing) Implements IRasterAnalysisEnvironment.SetCellSize
            m_cellType = envType
            If envType = esriRasterEnvSettingEnum.esriRasterEnvValue Then
                If cellSizeProvider Is Nothing Then Throw New ArgumentException("A cell size value is needed")
                If TypeOf cellSizeProvider Is IGeoDataset AndAlso Not TypeOf cellSizeProvider Is ConstantRaster Then
                    m_cell = GridOps.GridOf(cellSizeProvider).Cell
                Else
                    m_cell = Convert.ToDouble(cellSizeProvider, CultureInfo.InvariantCulture)
                End If
                If m_cell <= 0 Then Throw New ArgumentException("The cell size must be positive")
            End If
        End Sub
        Public Sub SetExtent(ByVal envType As esriRasterEnvSettingEnum, Optional ByRef extentProvider As Object = Nothing, Optional ByRef snapRasterData As Object = Nothing) Implements IRasterAnalysisEnvironment.SetExtent
            m_extType = envType
            If envType = esriRasterEnvSettingEnum.esriRasterEnvValue Then
                If TypeOf extentProvider Is IEnvelope Then
                    m_extent = DirectCast(DirectCast(extentProvider, IClone).Clone(), IEnvelope)
                ElseIf TypeOf extentProvider Is IGeoDataset Then
                    m_extent = DirectCast(extentProvider, IGeoDataset).Extent
                Else
                    Throw New ArgumentException("An extent (envelope or dataset) is needed")
                End If
            End If
            m_snap = If(snapRasterData Is Nothing, Nothing, GridOps.GridOf(snapRasterData))
        End Sub
        Public Sub Reset() Implements IRasterAnalysisEnvironment.Reset
            m_cellType = esriRasterEnvSettingEnum.esriRasterEnvMaxOf : m_cell = 0
            m_extType = esriRasterEnvSettingEnum.esriRasterEnvIntersectionOf : m_extent = Nothing : m_snap = Nothing
            Mask = Nothing : OutSpatialReference = Nothing : OutWorkspace = Nothing
        End Sub
        Public Sub SetAsNewDefaultEnvironment() Implements IRasterAnalysisEnvironment.SetAsNewDefaultEnvironment
            s_default = DirectCast(MemberwiseClone(), RasterAnalysis)
        End Sub

        '---- the output lattice
        ''' <summary>The output grid for inputs: extent and cell size from the environment, snapped to
        ''' the snap raster or the first input.</summary>
        Private Function Lattice(ByVal inputs As IEnumerable(Of FloatGrid)) As FloatGrid
            Dim gs = inputs.Where(Function(g) g IsNot Nothing).ToList()
            Dim cell As Double
            Select Case m_cellType
                Case esriRasterEnvSettingEnum.esriRasterEnvValue : cell = m_cell
                Case esriRasterEnvSettingEnum.esriRasterEnvMinOf : cell = If(gs.Count > 0, gs.Min(Function(g) g.Cell), m_cell)
                Case Else : cell = If(gs.Count > 0, gs.Max(Function(g) g.Cell), m_cell)
            End Select
            If cell <= 0 Then Throw New InvalidOperationException("No cell size: set one in the analysis environment")
            Dim x0 As Double, y0 As Double, x1 As Double, y1 As Double
            If m_extType = esriRasterEnvSettingEnum.esriRasterEnvValue AndAlso m_extent IsNot Nothing Then
                x0 = m_extent.XMin : y0 = m_extent.YMin : x1 = m_extent.XMax : y1 = m_extent.YMax
            ElseIf gs.Count = 0 Then
                Throw New InvalidOperationException("No extent: set one in the analysis environment")
            ElseIf m_extType = esriRasterEnvSettingEnum.esriRasterEnvMaxOf OrElse m_extType = esriRasterEnvSettingEnum.esriRasterEnvUnionOf Then
                x0 = gs.Min(Function(g) g.XLL) : y0 = gs.Min(Function(g) g.YLL) : x1 = gs.Max(Function(g) g.XMax) : y1 = gs.Max(Function(g) g.YMax)
            Else
                x0 = gs.Max(Function(g) g.XLL) : y0 = gs.Max(Function(g) g.YLL) : x1 = gs.Min(Function(g) g.XMax) : y1 = gs.Min(Function(g) g.YMax)
            End If
            If x1 <= x0 OrElse y1 <= y0 Then Throw New InvalidOperationException("The inputs do not overlap")
            Dim snap = If(m_snap, If(gs.Count > 0, gs(0), Nothing))
            If snap IsNot Nothing AndAlso Math.Abs(snap.Cell - cell) < 0.000001 * cell Then
                x0 = snap.XLL + Math.Round((x0 - snap.XLL) / cell) * cell
                y1 = snap.YMax - Math.Round((snap.YMax - y1) / cell) * cell
            End If
            Dim nc = Math.Max(1, CInt(Math.Round((x1 - x0) / cell)))
            Dim nr = Math.Max(1, CInt(Math.Round((y1 - y0) / cell)))
            Dim outG As New FloatGrid(nc, nr, x0, y1 - nr * cell, cell)
            outG.SpatialReference = If(OutSpatialReference, If(gs.Count > 0, gs(0).SpatialReference, Nothing))
            Return outG
        End Function

        ''' <summary>Cells of the mask: True where the environment's mask lets a cell through.</summary>
        Private Function MaskOf(ByVal g As FloatGrid) As Func(Of Integer, Integer, Boolean)
            If Mask Is Nothing Then Return Function(r, c) True
            If TypeOf Mask Is FeatureClass Then
                Dim fc = DirectCast(Mask, FeatureClass)
                Dim si = fc.FieldList.ShapeIndex
                Dim geoms = fc.RowStore.Values.Select(Function(v) TryCast(v(si), IGeometry)).Where(Function(x) x IsNot Nothing AndAlso Not x.IsEmpty).Select(Function(x) GeometryConvert.ToNts(x)).ToList()
                Dim inside = GridOps.InsideMask(g, GeometryBase.Factory.BuildGeometry(geoms).Union())
                Return Function(r, c) inside(r, c)
            End If
            Dim m = GridOps.GridOf(Mask)
            If m Is Nothing Then Throw New ArgumentException("The mask is neither a raster nor a feature class")
            Return Function(r, c)
                       Dim x As Double, y As Double
                       g.CellCenter(r, c, x, y)
                       Return Not Double.IsNaN(m.ValueAt(x, y))
                   End Function
        End Function

        ''' <summary>Runs a cell function over the inputs (NaN stands for NoData both ways).</summary>
        Friend Function CellByCell(ByVal inputs As Object(), ByVal fn As Func(Of Double(), Double), Optional ByVal integerOut As Boolean = False) As Raster
            Dim grids = inputs.Select(Function(i) If(TypeOf i Is ConstantRaster, DirectCast(i, ConstantRaster).Template, GridOps.GridOf(i))).ToList()
            For k As Integer = 0 To inputs.Length - 1
                If grids(k) Is Nothing AndAlso Not TypeOf inputs(k) Is ConstantRaster Then Throw New ArgumentException("Input " & (k + 1) & " is not a raster")
            Next
            Dim outG = Lattice(grids.Where(Function(g, k) Not TypeOf inputs(k) Is ConstantRaster OrElse g IsNot Nothing))
            outG.PixelType = If(integerOut, rstPixelType.PT_LONG, rstPixelType.PT_FLOAT)
            Dim pass = MaskOf(outG)
            Dim vals(inputs.Length - 1) As Double
            For r As Integer = 0 To outG.NRows - 1
                For c As Integer = 0 To outG.NCols - 1
                    If Not pass(r, c) Then Continue For
                    Dim x As Double, y As Double
                    outG.CellCenter(r, c, x, y)
                    For k As Integer = 0 To inputs.Length - 1
                        vals(k) = If(TypeOf inputs(k) Is ConstantRaster, DirectCast(inputs(k), ConstantRaster).Value, grids(k).ValueAt(x, y))
                    Next
                    Dim v = fn(vals)
                    If Not Double.IsNaN(v) Then outG.Data(r, c) = CSng(v)
                Next
            Next
            Dim result As New Raster(outG)
            If OutWorkspace IsNot Nothing Then
                ' the environment's workspace receives the result as a temporary grid under a new name
                Dim ws = DirectCast(OutWorkspace, Workspace)
                Dim k As Integer = 0
                Dim base As String
                Do
                    base = IO.Path.Combine(ws.Root, "sa_out" & k.ToString(CultureInfo.InvariantCulture))
                    k += 1
                Loop While File.Exists(base & ".flt")
                outG.Save(base)
                SyncLock s_temporary
                    s_temporary.Add(base)
                End SyncLock
                Return New Raster(New RasterDataset(ws, base))
            End If
            Return result
        End Function

        Shared Sub New()
            AddHandler AppDomain.CurrentDomain.ProcessExit, Sub(s, e) DeleteTemporaryRasters()
        End Sub

        ''' <summary>Deletes the temporary results written so far (a job keeps a result by saving it under
        ''' a name, which writes a copy); False when one could not be deleted.</summary>
        Public Shared Function DeleteTemporaryRasters() As Boolean
            SyncLock s_temporary
                s_temporary.RemoveAll(Function(base)
                                          Try
                                              FloatGrid.DeleteFiles(base)
                                              Return True
                                          Catch ex As IOException
                                              Return False
                                          End Try
                                      End Function)
                Return s_temporary.Count = 0
            End SyncLock
        End Function

        Private Shared Function B(ByVal v As Boolean) As Double
            Return If(v, 1.0, 0.0)
        End Function

        '---- math, logical, conditional
        Public Function Minus(ByVal geoDataset1 As IGeoDataset, ByVal geoDataset2 As IGeoDataset) As IGeoDataset Implements IMathOp.Minus
            Return CellByCell({geoDataset1, geoDataset2}, Function(v) v(0) - v(1))
        End Function
        Public Function BooleanAnd(ByVal geoDataset1 As IGeoDataset, ByVal geoDataset2 As IGeoDataset) As IGeoDataset Implements ILogicalOp.BooleanAnd
            Return CellByCell({geoDataset1, geoDataset2}, Function(v) If(Double.IsNaN(v(0)) OrElse Double.IsNaN(v(1)), Double.NaN, B(v(0) <> 0 AndAlso v(1) <> 0)), True)
        End Function
        Public Function IsNull(ByVal geoDataset As IGeoDataset) As IGeoDataset Implements ILogicalOp.IsNull
            Return CellByCell({geoDataset}, Function(v) B(Double.IsNaN(v(0))), True)
        End Function
        Public Function LessThan(ByVal geoDataset1 As IGeoDataset, ByVal geoDataset2 As IGeoDataset) As IGeoDataset Implements ILogicalOp.LessThan
            Return CellByCell({geoDataset1, geoDataset2}, Function(v) If(Double.IsNaN(v(0)) OrElse Double.IsNaN(v(1)), Double.NaN, B(v(0) < v(1))), True)
        End Function
        Public Function LessThanEqual(ByVal geoDataset1 As IGeoDataset, ByVal geoDataset2 As IGeoDataset) As IGeoDataset Implements ILogicalOp.LessThanEqual
            Return CellByCell({geoDataset1, geoDataset2}, Function(v) If(Double.IsNaN(v(0)) OrElse Double.IsNaN(v(1)), Double.NaN, B(v(0) <= v(1))), True)
        End Function
        ''' <summary>Where the condition is true (non-zero) the true raster, else the false one (or NoData).</summary>
        Public Function Con(ByVal conditionalRaster As IGeoDataset, ByVal trueRaster As IGeoDataset, Optional ByVal falseRaster As Object = Nothing) As IGeoDataset Implements IConditionalOp.Con
            If falseRaster Is Nothing OrElse TypeOf falseRaster Is Reflection.Missing Then
                Return CellByCell({conditionalRaster, trueRaster}, Function(v) If(Double.IsNaN(v(0)) OrElse v(0) = 0, Double.NaN, v(1)))
            End If
            Dim f As Object = falseRaster
            If Not TypeOf f Is IGeoDataset Then f = New ConstantRaster(Convert.ToDouble(f, CultureInfo.InvariantCulture), Nothing)
            Return CellByCell({conditionalRaster, trueRaster, f}, Function(v) If(Double.IsNaN(v(0)), Double.NaN, If(v(0) <> 0, v(1), v(2))))
        End Function
        ''' <summary>NoData where the condition is true, else the false raster.</summary>
        Public Function SetNull(ByVal conditionalRaster As IGeoDataset, ByVal falseRaster As IGeoDataset) As IGeoDataset Implements IConditionalOp.SetNull
            Return CellByCell({conditionalRaster, falseRaster}, Function(v) If(Double.IsNaN(v(0)) OrElse v(0) <> 0, Double.NaN, v(1)))
        End Function

        '---- maker
        Public Function MakeConstant(ByVal constantValue As Double, ByVal isInteger As Boolean) As IGeoDataset Implements IRasterMakerOp.MakeConstant
            If m_extType = esriRasterEnvSettingEnum.esriRasterEnvValue AndAlso m_extent IsNot Nothing AndAlso m_cell > 0 Then
                Dim v = If(isInteger, Math.Truncate(constantValue), constantValue)
                Dim g = Lattice(New FloatGrid() {})
                Return CellByCell({New ConstantRaster(v, g)}, Function(x) x(0), isInteger)
            End If
            Return New ConstantRaster(If(isInteger, Math.Truncate(constantValue), constantValue), Nothing)
        End Function

        '---- extraction
        Public Function Polygon(ByVal geoDataset As IGeoDataset, ByVal pPolygon As IPolygon, ByVal selectInside As Boolean) As IGeoDataset Implements IExtractionOp2.Polygon
            ' This extraction works on a copy of the input's own lattice. It ignores the
            ' environment's mask, extent, cell size and snap raster, unlike the operations here
            ' that go through CellByCell. In ArcGIS, extraction by polygon honours the analysis
            ' environment.
            Dim src = GridOps.GridOf(geoDataset)
            If src Is Nothing Then Throw New ArgumentException("The input is not a raster")
            Dim outG = src.Copy()
            Dim inside = GridOps.InsideMask(outG, GeometryConvert.ToNts(pPolygon))
            For r As Integer = 0 To outG.NRows - 1
                For c As Integer = 0 To outG.NCols - 1
                    If inside(r, c) <> selectInside Then outG.Data(r, c) = outG.NoData
                Next
            Next
            Return New Raster(outG)
        End Function

        '---- conversion
        Public Function RasterDataToPolygonFeatureData(ByVal geoDataset As IGeoDataset, ByVal outWorkspace As IWorkspace, ByVal outName As String, ByVal weedOutput As Boolean) As IGeoDataset Implements IConversionOp.RasterDataToPolygonFeatureData
            ' weedOutput is never read here, so True and False give the same polygons. In ArcGIS,
            ' True generalizes (weeds) the output polygon boundaries.
            Dim g = GridOps.GridOf(geoDataset)
            If g Is Nothing Then Throw New ArgumentException("The input is not a raster")
            If outWorkspace Is Nothing Then Throw New ArgumentNullException(NameOf(outWorkspace))
            Dim ws = DirectCast(outWorkspace, Workspace)
            Dim fs As New Fields()
            Dim gd As New GeometryDef() With {.GeometryType = esriGeometryType.esriGeometryPolygon, .SpatialReference = g.SpatialReference}
            fs.AddField(New Field() With {.Name = "Shape", .Type = esriFieldType.esriFieldTypeGeometry, .GeometryDef = gd})
            fs.AddField(New Field() With {.Name = "ID", .Type = esriFieldType.esriFieldTypeInteger})
            fs.AddField(New Field() With {.Name = "GRIDCODE", .Type = esriFieldType.esriFieldTypeInteger})
            Dim fc = DirectCast(ws.CreateClassIn(ws.Root, outName, fs, esriFeatureType.esriFTSimple, True), FeatureClass)
            Dim idIdx = fc.FindField("ID"), codeIdx = fc.FindField("GRIDCODE"), si = fc.FieldList.ShapeIndex
            Dim n As Integer = 1
            ' Cell values are rounded to whole codes before regions are grouped. Math.Round rounds
            ' halves to even, so 2.5 and 1.5 both become 2, and 2.4 and 2.6 fall into different
            ' regions. ArcGIS instead accepts only an integer raster for conversion to polygons.
            For Each p In GridOps.ToPolygons(g)
                Dim vals = fc.NewValues()
                vals(si) = GeometryConvert.FromNts(p.Item2, esriGeometryDimension.esriGeometry2Dimension, False)
                vals(idIdx) = n : vals(codeIdx) = p.Item1
                fc.PutRow(fc.NewOID(), vals)
                n += 1
            Next
            fc.Persist()
            Return fc
        End Function

        Public Function ToRasterDataset(ByVal geoDataset As IGeoDataset, ByVal outFormat As String, ByVal outWorkspace As IWorkspace, ByVal outName As String) As IRasterDataset Implements IConversionOp.ToRasterDataset
            Dim g As FloatGrid
            If TypeOf geoDataset Is FeatureClassDescriptor Then
                Dim d = DirectCast(geoDataset, FeatureClassDescriptor)
                Dim template = Lattice(New FloatGrid() {})
                g = GridOps.Rasterize(d.FeatureClass, d.Filter, d.FieldName, template)
                Dim pass = MaskOf(g)
                For r As Integer = 0 To g.NRows - 1
                    For c As Integer = 0 To g.NCols - 1
                        If Not pass(r, c) Then g.Data(r, c) = g.NoData
                    Next
                Next
            Else
                g = GridOps.GridOf(geoDataset)
                If g Is Nothing Then Throw New ArgumentException("The input is neither a raster nor a feature class descriptor")
            End If
            Return RasterFormats.SaveGrid(g, outName, outWorkspace, outFormat)
        End Function

        Public Function ImportFromFLOAT(ByVal inFile As String, ByVal outWorkspace As IWorkspace, ByVal outName As String, Optional ByVal outFormat As String = "GRID") As IGeoDataset Implements IRasterImportOp.ImportFromFLOAT
            Dim g = FloatGrid.Load(GridOps.RasterPath(inFile))
            Return New Raster(RasterFormats.SaveGrid(g, outName, outWorkspace, outFormat))
        End Function
    End Class

    Public Class RasterAnalysisClass
        Inherits RasterAnalysis
    End Class

    Public Class RasterConversionOp
        Inherits RasterAnalysis
    End Class

    Public Class RasterConversionOpClass
        Inherits RasterAnalysis
    End Class

    Public Class RasterMakerOp
        Inherits RasterAnalysis
    End Class

    ''' <summary>Features of a class (through a filter) with the field whose values a raster takes.</summary>
    Public Class FeatureClassDescriptor
        Implements IFeatureClassDescriptor, IGeoDataset
        Friend FeatureClass As FeatureClass
        Friend Filter As IQueryFilter
        Friend FieldName As String
        Public Sub Create(ByVal featureClass As IFeatureClass, ByVal QueryFilter As IQueryFilter, ByVal fieldName As String) Implements IFeatureClassDescriptor.Create
            Me.FeatureClass = DirectCast(featureClass, FeatureClass)
            Me.Filter = QueryFilter
            Me.FieldName = fieldName
            If Not String.IsNullOrEmpty(fieldName) AndAlso Me.FeatureClass.FindField(fieldName) < 0 Then Throw New ArgumentException("No field " & fieldName)
        End Sub
        Public ReadOnly Property Extent As IEnvelope Implements IGeoDataset.Extent
            Get
                Return FeatureClass.Extent
            End Get
        End Property
        Public ReadOnly Property SpatialReference As ISpatialReference Implements IGeoDataset.SpatialReference
            Get
                Return FeatureClass.SpatialReference
            End Get
        End Property
    End Class

    Public Class FeatureClassDescriptorClass
        Inherits FeatureClassDescriptor
    End Class

End Namespace

Namespace ESRI.ArcGIS.SpatialAnalyst

    Public Class RasterConditionalOp
        Inherits ESRI.ArcGIS.GeoAnalyst.RasterAnalysis
    End Class

    Public Class RasterConditionalOpClass
        Inherits ESRI.ArcGIS.GeoAnalyst.RasterAnalysis
    End Class

    Public Class RasterExtractionOp
        Inherits ESRI.ArcGIS.GeoAnalyst.RasterAnalysis
    End Class


    Public Class RasterMathOps
        Inherits ESRI.ArcGIS.GeoAnalyst.RasterAnalysis
    End Class

    Public Class RasterMathOpsClass
        Inherits ESRI.ArcGIS.GeoAnalyst.RasterAnalysis
    End Class

    Public Class RasterMakerOpClass
        Inherits ESRI.ArcGIS.GeoAnalyst.RasterAnalysis
    End Class

End Namespace

Namespace ESRI.ArcGIS.Analyst3D

    ''' <summary>A surface over a raster band: bilinear elevations between cell centres.</summary>
    Public Class RasterSurface
        Inherits SurfaceBase
        Implements IRasterSurface

        Private m_band As IRasterBand

        Public Property RasterBand As IRasterBand Implements IRasterSurface.RasterBand
            Get
                Return m_band
            End Get
            Set(ByVal value As IRasterBand)
                m_band = value
            End Set
        End Property

        Private Function Grid() As FloatGrid
            If m_band Is Nothing Then Throw New InvalidOperationException("The raster surface has no band")
            Return DirectCast(m_band, RasterBand).Grid()
        End Function

        Friend Overrides Function ZAt(ByVal x As Double, ByVal y As Double) As Double
            Return Grid().Interpolate(x, y)
        End Function
        Friend Overrides ReadOnly Property StepSize As Double
            Get
                Return Grid().Cell
            End Get
        End Property
        Friend Overrides Function DomainGeometry() As NTS.Geometry
            Dim g = Grid()
            Dim polys = GridOps.ToPolygons(g.Copy().WithAll(1.0F))
            Return GeometryBase.Factory.BuildGeometry(polys.Select(Function(p) p.Item2).ToList()).Union()
        End Function
    End Class

    Public Class RasterSurfaceClass
        Inherits RasterSurface
    End Class

End Namespace
