' Stand-in for ArcObjects geoprocessing (ESRI.ArcGIS.Geoprocessing, ESRI.ArcGIS.Geoprocessor and the
' tool classes of AnalysisTools, DataManagementTools, ConversionTools, SpatialAnalystTools and
' Analyst3DTools): each tool does its work on the stand-in data (shapefiles, GridFloat grids, TIN
' folders) or fails with the tool's error where its input is wrong.
Imports System.IO
Imports System.Globalization
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geoprocessor
Imports NTS = NetTopologySuite.Geometries

Namespace ESRI.ArcGIS.Geodatabase

    ''' <summary>Opens and makes datasets from catalog paths ("folder\name.shp", "x.gdb\dataset\fc", grids, TINs).</summary>
    Friend NotInheritable Class CatalogPaths

        ''' <summary>The workspace holding a path's last element, and that element's name.</summary>
        Public Shared Function Split(ByVal catalogPath As String, ByRef name As String) As Workspace
            Dim p = IO.Path.GetFullPath(catalogPath.Trim().Trim(""""c))
            Dim parent = IO.Path.GetDirectoryName(p)
            name = IO.Path.GetFileName(p)
            If parent Is Nothing Then Throw New ArgumentException("Not a dataset path: " & catalogPath)
            If FeatureDataset.IsFeatureDatasetFolder(parent) Then
                Return New Workspace(IO.Path.GetDirectoryName(parent), WorkspaceKind.Geodatabase, New ESRI.ArcGIS.DataSourcesGDB.FileGDBWorkspaceFactory())
            End If
            If parent.EndsWith(".gdb", StringComparison.OrdinalIgnoreCase) Then Return New Workspace(parent, WorkspaceKind.Geodatabase, New ESRI.ArcGIS.DataSourcesGDB.FileGDBWorkspaceFactory())
            If parent.EndsWith(".mdb", StringComparison.OrdinalIgnoreCase) Then Return New Workspace(parent, WorkspaceKind.Geodatabase, New ESRI.ArcGIS.DataSourcesGDB.AccessWorkspaceFactory())
            Return New Workspace(parent, WorkspaceKind.Folder, New ESRI.ArcGIS.DataSourcesFile.ShapefileWorkspaceFactory())
        End Function

        ''' <summary>A dataset from a path, a dataset, or a layer (anything with a FeatureClass, Raster or Dataset).</summary>
        Public Shared Function Open(ByVal v As Object) As Object
            If v Is Nothing Then Throw New ArgumentNullException("input", "No input dataset")
            If (TypeOf v Is IDataset AndAlso Not TypeOf v Is ESRI.ArcGIS.Carto.IFeatureLayer) OrElse TypeOf v Is IRaster OrElse TypeOf v Is IRasterBand Then Return v
            If TypeOf v Is String Then Return OpenPath(CStr(v))
            For Each prop In {"FeatureClass", "Raster", "Dataset", "Table"}
                Dim pi = v.GetType().GetProperty(prop)
                If pi IsNot Nothing Then
                    Dim o = pi.GetValue(v, Nothing)
                    If o IsNot Nothing Then Return o
                End If
            Next
            Throw New ArgumentException("Not a dataset: " & v.GetType().Name)
        End Function

        Public Shared Function OpenPath(ByVal catalogPath As String) As Object
            Dim p = PathCase.Fix(IO.Path.GetFullPath(catalogPath.Trim().Trim(""""c)))
            If Tin.IsTinFolder(p) Then Return Tin.Load(New Workspace(IO.Path.GetDirectoryName(p), WorkspaceKind.Folder, New ESRI.ArcGIS.DataSourcesFile.TinWorkspaceFactory()), p)
            If RasterCatalog.IsCatalogFolder(p) Then Return RasterCatalog.Open(Split(p, Nothing), p)
            If FeatureDataset.IsFeatureDatasetFolder(p) Then Return New FeatureDataset(Split(p, Nothing), p)
            Dim name As String = Nothing
            Dim ws = Split(p, name)
            Dim grid = PathCase.FixBase(GridOps.RasterPath(p), ".flt")
            If File.Exists(grid & ".flt") Then Return New RasterDataset(ws, grid)
            Dim base = PathCase.FixBase(IO.Path.Combine(IO.Path.GetDirectoryName(p), ESRI.ArcGIS.Geodatabase.Workspace.StripName(name)), ".shp", ".dbf")
            If TableStore.Exists(base) Then Return ws.OpenTableAt(base, name)
            If Directory.Exists(p) Then
                If p.EndsWith(".gdb", StringComparison.OrdinalIgnoreCase) OrElse p.EndsWith(".mdb", StringComparison.OrdinalIgnoreCase) Then Return New Workspace(p, WorkspaceKind.Geodatabase, New ESRI.ArcGIS.DataSourcesGDB.FileGDBWorkspaceFactory())
                Return New Workspace(p, WorkspaceKind.Folder, New ESRI.ArcGIS.DataSourcesFile.ShapefileWorkspaceFactory())
            End If
            Throw New FileNotFoundException("Dataset " & catalogPath & " does not exist or is not supported")
        End Function

        Public Shared Function OpenFeatureClass(ByVal v As Object) As FeatureClass
            Dim o = Open(v)
            If TypeOf o Is FeatureClass Then Return DirectCast(o, FeatureClass)
            Throw New ArgumentException("Not a feature class: " & Convert.ToString(v, CultureInfo.InvariantCulture))
        End Function

        Public Shared Function GridOf(ByVal v As Object) As FloatGrid
            Dim o = Open(v)
            Dim g = GridOps.GridOf(o)
            If g Is Nothing Then Throw New ArgumentException("Not a raster: " & Convert.ToString(v, CultureInfo.InvariantCulture))
            Return g
        End Function

        ''' <summary>The catalog path of a dataset (for messages and results).</summary>
        Public Shared Function PathOf(ByVal o As Object) As String
            If TypeOf o Is RasterCatalog Then Return DirectCast(o, RasterCatalog).Folder
            If TypeOf o Is Table Then
                ' a shapefile or dBase table is named with its extension, a geodatabase one without
                Dim tb = DirectCast(o, Table)
                If tb.Workspace IsNot Nothing AndAlso tb.Workspace.Kind = WorkspaceKind.Geodatabase Then Return tb.BasePath
                Return tb.BasePath & If(TypeOf o Is FeatureClass, ".shp", ".dbf")
            End If
            If TypeOf o Is RasterDataset Then Return DirectCast(o, RasterDataset).BasePath
            If TypeOf o Is Tin Then Return DirectCast(o, Tin).Folder
            If TypeOf o Is Workspace Then Return DirectCast(o, Workspace).Root
            If TypeOf o Is FeatureDataset Then Return DirectCast(o, FeatureDataset).Folder
            Return Convert.ToString(o, CultureInfo.InvariantCulture)
        End Function

        ''' <summary>Makes an empty feature class at a path with the fields of a template.</summary>
        Public Shared Function CreateFeatureClassLike(ByVal outPath As String, ByVal template As FeatureClass, ByVal shapeType As esriGeometryType, ByVal overwrite As Boolean) As FeatureClass
            Dim name As String = Nothing
            Dim ws = Split(outPath, name)
            Dim folder = IO.Path.GetDirectoryName(IO.Path.GetFullPath(outPath.Trim().Trim(""""c)))
            Dim base = IO.Path.Combine(folder, ESRI.ArcGIS.Geodatabase.Workspace.StripName(name))
            If TableStore.Exists(base) Then
                If Not overwrite Then Throw New IOException("Output " & outPath & " already exists")
                TableStore.DeleteFiles(base)
            End If
            Dim fs As New Fields()
            For i As Integer = 0 To template.FieldList.FieldCount - 1
                Dim f = DirectCast(DirectCast(template.FieldList.Field(i), IClone).Clone(), Field)
                If f.Type = esriFieldType.esriFieldTypeOID Then Continue For
                If f.Type = esriFieldType.esriFieldTypeGeometry Then DirectCast(f.GeometryDef, GeometryDef).GeometryType = shapeType : DirectCast(f.GeometryDef, GeometryDef).SpatialReference = template.SpatialReference
                fs.AddField(f)
            Next
            Return DirectCast(ws.CreateClassIn(folder, name, fs, esriFeatureType.esriFTSimple, True), FeatureClass)
        End Function

        ''' <summary>Copies rows into a class, shapes changed by a function (Nothing drops the row).</summary>
        Public Shared Sub CopyRows(ByVal src As Table, ByVal dst As Table, ByVal shapeFn As Func(Of IGeometry, IGeometry))
            Dim map = Enumerable.Range(0, dst.FieldList.FieldCount).Select(Function(i) src.FindField(dst.FieldList.Field(i).Name)).ToArray()
            Dim dsi = dst.FieldList.ShapeIndex, ssi = src.FieldList.ShapeIndex
            For Each kv In src.RowStore
                Dim v = dst.NewValues()
                For i As Integer = 0 To v.Length - 1
                    If map(i) >= 0 AndAlso i <> dst.FieldList.OidIndex Then v(i) = kv.Value(map(i))
                Next
                If dsi >= 0 AndAlso ssi >= 0 AndAlso shapeFn IsNot Nothing Then
                    Dim g = TryCast(kv.Value(ssi), IGeometry)
                    If g Is Nothing Then Continue For
                    g = shapeFn(g)
                    If g Is Nothing OrElse g.IsEmpty Then Continue For
                    v(dsi) = g
                End If
                dst.PutRow(dst.NewOID(), v)
            Next
            dst.Persist()
        End Sub

        ''' <summary>All shapes of a class unioned (for clip and erase).</summary>
        Public Shared Function UnionOf(ByVal fc As FeatureClass) As NTS.Geometry
            Dim si = fc.FieldList.ShapeIndex
            Dim gs = fc.RowStore.Values.Select(Function(v) TryCast(v(si), IGeometry)).Where(Function(g) g IsNot Nothing AndAlso Not g.IsEmpty).Select(Function(g) GeometryConvert.ToNts(g)).ToList()
            If gs.Count = 0 Then Return GeometryBase.Factory.CreatePolygon()
            Return NetTopologySuite.Operation.Union.UnaryUnionOp.Union(gs)
        End Function

        ''' <summary>A linear distance from tool text such as "10", "10 Feet" or "2.5 Meters".</summary>
        Public Shared Function Distance(ByVal v As Object) As Double
            If TypeOf v Is Double OrElse TypeOf v Is Integer OrElse TypeOf v Is Single Then Return Convert.ToDouble(v, CultureInfo.InvariantCulture)
            Dim s = Convert.ToString(v, CultureInfo.InvariantCulture).Trim().Split(" "c)(0)
            ' Only the number before the first space is read, so a unit word such as "Feet" or
            ' "Meters" is dropped rather than converted, unlike the ArcGIS tools, which convert a
            ' linear unit into the units of the data.
            Return Double.Parse(s, CultureInfo.InvariantCulture)
        End Function

        ''' <summary>Saves a grid at a path (folder\name or name.flt); an existing one is replaced only when allowed.</summary>
        Public Shared Function SaveGrid(ByVal g As FloatGrid, ByVal outPath As String, ByVal overwrite As Boolean) As RasterDataset
            Dim base = GridOps.RasterPath(IO.Path.GetFullPath(outPath.Trim().Trim(""""c)))
            If File.Exists(base & ".flt") Then
                If Not overwrite Then Throw New IOException("Output raster " & outPath & " already exists")
                FloatGrid.DeleteFiles(base)
            End If
            g.Save(base)
            Dim name As String = Nothing
            Return New RasterDataset(Split(base, name), base)
        End Function
    End Class

End Namespace

Namespace ESRI.ArcGIS.Geoprocessor

    ''' <summary>Base of the tool classes: parameters are plain properties; Run does the tool's work.</summary>
    Public MustInherit Class GPToolBase
        Implements IGPProcess
        Friend MustOverride Function Run(ByVal gp As ESRI.ArcGIS.Geoprocessor.Geoprocessor) As Object
        Public Overridable ReadOnly Property ToolName As String
            Get
                Return Me.GetType().Name
            End Get
        End Property
    End Class

    ''' <summary>What a tool run gives back: its output.</summary>
    Public Class GeoProcessorResult
        Public Property ReturnValue As Object
    End Class

    Public Class Geoprocessor
        Implements IGeoProcessorSettings

        Private ReadOnly m_messages As New List(Of String)
        Friend ReadOnly Environment As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

        Public Property OverwriteOutput As Boolean Implements IGeoProcessorSettings.OverwriteOutput
        Public Property AddOutputsToMap As Boolean = True Implements IGeoProcessorSettings.AddOutputsToMap

        Public ReadOnly Property MessageCount As Integer
            Get
                Return m_messages.Count
            End Get
        End Property
        Public Function GetMessage(ByVal index As Integer) As String
            Return m_messages(index)
        End Function
        Public Sub SetEnvironmentValue(ByVal environmentName As String, ByVal value As Object)
            Environment(environmentName) = value
        End Sub
        Public Function GetEnvironmentValue(ByVal environmentName As String) As Object
            Dim v As Object = Nothing
            Environment.TryGetValue(environmentName, v)
            Return v
        End Function
        Public Sub ResetEnvironments()
            Environment.Clear()
        End Sub

        Friend Sub AddMessage(ByVal m As String)
            m_messages.Add(m)
        End Sub

        ''' <summary>The extent environment as an envelope ("xmin ymin xmax ymax", an envelope or a dataset), or Nothing.</summary>
        Friend Function ExtentEnv() As IEnvelope
            Dim v = GetEnvironmentValue("extent")
            If v Is Nothing Then Return Nothing
            If TypeOf v Is IEnvelope Then Return DirectCast(v, IEnvelope)
            If TypeOf v Is IGeoDataset Then Return DirectCast(v, IGeoDataset).Extent
            Dim parts = CStr(v).Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
            If parts.Length = 4 Then
                Dim e As New Envelope()
                e.PutCoords(Double.Parse(parts(0), CultureInfo.InvariantCulture), Double.Parse(parts(1), CultureInfo.InvariantCulture), Double.Parse(parts(2), CultureInfo.InvariantCulture), Double.Parse(parts(3), CultureInfo.InvariantCulture))
                Return e
            End If
            Dim o = CatalogPaths.Open(CStr(v))
            Return If(TypeOf o Is IGeoDataset, DirectCast(o, IGeoDataset).Extent, Nothing)
        End Function

        ''' <summary>Runs a tool. A tool that fails adds its error to the messages and raises it.</summary>
        Public Function Execute(ByVal process As IGPProcess, ByVal trackCancel As ITrackCancel) As Object
            ' The trackCancel argument is never consulted here, so a running tool cannot be
            ' cancelled through it as it can with the ArcGIS geoprocessor.
            Dim tool = TryCast(process, GPToolBase)
            If tool Is Nothing Then Throw New ArgumentException("Not a tool of this geoprocessor")
            m_messages.Clear()
            m_messages.Add("Executing: " & tool.ToolName)
            TableStore.FlushAll(Nothing)
            Try
                Dim r = tool.Run(Me)
                TableStore.FlushAll(Nothing)
                m_messages.Add("Succeeded")
                Return New GeoProcessorResult() With {.ReturnValue = r}
            Catch ex As Exception When Not TypeOf ex Is COMException
                ' Every failure is reported under the one code 000000, followed by the exception
                ' text, whereas ArcGIS tools report their own numbered errors.
                m_messages.Add("ERROR 000000: " & ex.Message)
                m_messages.Add("Failed to execute (" & tool.ToolName & ").")
                Throw New COMException("ERROR 000000: " & ex.Message & " Failed to execute (" & tool.ToolName & ").", ex)
            End Try
        End Function
    End Class

End Namespace

Namespace ESRI.ArcGIS.AnalysisTools

    ''' <summary>Features of the input cut to the clip features' area.</summary>
    Public Class Clip
        Inherits GPToolBase
        Public Property in_features As Object
        Public Property clip_features As Object
        Public Property out_feature_class As Object
        Friend Overrides Function Run(ByVal gp As ESRI.ArcGIS.Geoprocessor.Geoprocessor) As Object
            Dim src = CatalogPaths.OpenFeatureClass(in_features)
            Dim area = CatalogPaths.UnionOf(CatalogPaths.OpenFeatureClass(clip_features))
            Dim outFc = CatalogPaths.CreateFeatureClassLike(CStr(out_feature_class), src, src.ShapeType, gp.OverwriteOutput)
            Dim dimension = If(src.ShapeType = esriGeometryType.esriGeometryPolygon, esriGeometryDimension.esriGeometry2Dimension, If(src.ShapeType = esriGeometryType.esriGeometryPolyline, esriGeometryDimension.esriGeometry1Dimension, esriGeometryDimension.esriGeometry0Dimension))
            CatalogPaths.CopyRows(src, outFc, Function(g)
                                                  Dim r = GeometryConvert.ToNts(g).Intersection(area)
                                                  Dim o = GeometryConvert.FromNts(r, dimension, DirectCast(g, GeometryBase).ZAware)
                                                  o.SpatialReference = g.SpatialReference
                                                  If src.ShapeType = esriGeometryType.esriGeometryPoint AndAlso TypeOf o Is Multipoint Then Return If(o.IsEmpty, Nothing, DirectCast(o, Multipoint).Point(0))
                                                  Return o
                                              End Function)
            Return outFc.BasePath
        End Function
    End Class

    ''' <summary>Features of the input less the erase features' area.</summary>
    Public Class [Erase]
        Inherits GPToolBase
        Public Property in_features As Object
        Public Property erase_features As Object
        Public Property out_feature_class As Object
        Friend Overrides Function Run(ByVal gp As ESRI.ArcGIS.Geoprocessor.Geoprocessor) As Object
            Dim src = CatalogPaths.OpenFeatureClass(in_features)
            Dim area = CatalogPaths.UnionOf(CatalogPaths.OpenFeatureClass(erase_features))
            Dim outFc = CatalogPaths.CreateFeatureClassLike(CStr(out_feature_class), src, src.ShapeType, gp.OverwriteOutput)
            Dim dimension = If(src.ShapeType = esriGeometryType.esriGeometryPolygon, esriGeometryDimension.esriGeometry2Dimension, If(src.ShapeType = esriGeometryType.esriGeometryPolyline, esriGeometryDimension.esriGeometry1Dimension, esriGeometryDimension.esriGeometry0Dimension))
            CatalogPaths.CopyRows(src, outFc, Function(g)
                                                  Dim o = GeometryConvert.FromNts(GeometryConvert.ToNts(g).Difference(area), dimension, DirectCast(g, GeometryBase).ZAware)
                                                  o.SpatialReference = g.SpatialReference
                                                  If src.ShapeType = esriGeometryType.esriGeometryPoint AndAlso TypeOf o Is Multipoint Then Return If(o.IsEmpty, Nothing, DirectCast(o, Multipoint).Point(0))
                                                  Return o
                                              End Function)
            Return outFc.BasePath
        End Function
    End Class

    ''' <summary>Buffer polygons around each input feature (a distance or a distance field).</summary>
    Public Class Buffer
        Inherits GPToolBase
        Public Property in_features As Object
        Public Property out_feature_class As Object
        Public Property buffer_distance_or_field As Object
        Friend Overrides Function Run(ByVal gp As ESRI.ArcGIS.Geoprocessor.Geoprocessor) As Object
            Dim src = CatalogPaths.OpenFeatureClass(in_features)
            Dim outFc = CatalogPaths.CreateFeatureClassLike(CStr(out_feature_class), src, esriGeometryType.esriGeometryPolygon, gp.OverwriteOutput)
            Dim fieldIdx = If(TypeOf buffer_distance_or_field Is String, src.FindField(CStr(buffer_distance_or_field)), -1)
            Dim fixedDist = If(fieldIdx >= 0, 0.0, CatalogPaths.Distance(buffer_distance_or_field))
            Dim si = src.FieldList.ShapeIndex
            Dim dsi = outFc.FieldList.ShapeIndex
            Dim map = Enumerable.Range(0, outFc.FieldList.FieldCount).Select(Function(i) src.FindField(outFc.FieldList.Field(i).Name)).ToArray()
            For Each kv In src.RowStore
                Dim g = TryCast(kv.Value(si), IGeometry)
                If g Is Nothing OrElse g.IsEmpty Then Continue For
                Dim d = If(fieldIdx >= 0, Convert.ToDouble(kv.Value(fieldIdx), CultureInfo.InvariantCulture), fixedDist)
                ' Each feature gets its own round-ended buffer, and the buffers are never
                ' dissolved. The ArcGIS Buffer tool also offers flat ends, buffering on one side
                ' of a line, and dissolving, but this class has no parameters for any of these.
                Dim prm As New NetTopologySuite.Operation.Buffer.BufferParameters() With {.EndCapStyle = NetTopologySuite.Operation.Buffer.EndCapStyle.Round}
                Dim b = NetTopologySuite.Operation.Buffer.BufferOp.Buffer(GeometryConvert.ToNts(g), d, prm)
                Dim v = outFc.NewValues()
                For i As Integer = 0 To v.Length - 1
                    If map(i) >= 0 AndAlso i <> dsi AndAlso i <> outFc.FieldList.OidIndex Then v(i) = kv.Value(map(i))
                Next
                v(dsi) = GeometryConvert.FromNts(b, esriGeometryDimension.esriGeometry2Dimension, False)
                outFc.PutRow(outFc.NewOID(), v)
            Next
            outFc.Persist()
            Return outFc.BasePath
        End Function
    End Class

End Namespace

Namespace ESRI.ArcGIS.DataManagementTools

    Public Class CopyFeatures
        Inherits GPToolBase
        Public Property in_features As Object
        Public Property out_feature_class As Object
        Friend Overrides Function Run(ByVal gp As ESRI.ArcGIS.Geoprocessor.Geoprocessor) As Object
            Dim src = CatalogPaths.OpenFeatureClass(in_features)
            Dim outFc = CatalogPaths.CreateFeatureClassLike(CStr(out_feature_class), src, src.ShapeType, gp.OverwriteOutput)
            CatalogPaths.CopyRows(src, outFc, Function(g) DirectCast(DirectCast(g, IClone).Clone(), IGeometry))
            Return outFc.BasePath
        End Function
    End Class

    ''' <summary>Copies a dataset (feature class, table, grid or TIN) to a new path.</summary>
    Public Class Copy
        Inherits GPToolBase
        Public Property in_data As Object
        Public Property out_data As Object
        Public Property data_type As Object
        Friend Overrides Function Run(ByVal gp As ESRI.ArcGIS.Geoprocessor.Geoprocessor) As Object
            Dim src = CatalogPaths.Open(in_data)
            Dim outPath = IO.Path.GetFullPath(CStr(out_data).Trim().Trim(""""c))
            If TypeOf src Is FeatureClass Then
                Dim s = DirectCast(src, FeatureClass)
                Dim o = CatalogPaths.CreateFeatureClassLike(outPath, s, s.ShapeType, gp.OverwriteOutput)
                CatalogPaths.CopyRows(s, o, Function(g) DirectCast(DirectCast(g, IClone).Clone(), IGeometry))
            ElseIf TypeOf src Is Table Then
                Dim s = DirectCast(src, Table)
                Dim name As String = Nothing
                Dim ws = CatalogPaths.Split(outPath, name)
                Dim fs = DirectCast(DirectCast(s.FieldList, IClone).Clone(), Fields)
                Dim t = ws.CreateClassIn(IO.Path.GetDirectoryName(outPath), name, fs, esriFeatureType.esriFTSimple, False)
                CatalogPaths.CopyRows(s, t, Nothing)
            ElseIf TypeOf src Is RasterDataset Then
                CatalogPaths.SaveGrid(DirectCast(src, RasterDataset).Grid().Copy(), outPath, gp.OverwriteOutput)
            ElseIf TypeOf src Is Tin Then
                If Directory.Exists(outPath) Then
                    If Not gp.OverwriteOutput Then Throw New IOException("Output " & outPath & " already exists")
                    Directory.Delete(outPath, True)
                End If
                Directory.CreateDirectory(outPath)
                For Each f In Directory.GetFiles(DirectCast(src, Tin).Folder)
                    File.Copy(f, IO.Path.Combine(outPath, IO.Path.GetFileName(f)))
                Next
            Else
                Throw New ArgumentException("Can't copy " & CStr(in_data))
            End If
            Return outPath
        End Function
    End Class

    ''' <summary>An empty grid dataset of the cell size (one NoData cell until something is mosaicked in).</summary>
    Public Class CreateRasterDataset
        Inherits GPToolBase
        Public Property out_path As Object
        Public Property out_name As Object
        Public Property cellsize As Object
        Public Property pixel_type As Object
        Public Property raster_spatial_reference As Object
        Public Property number_of_bands As Object
        Friend Overrides Function Run(ByVal gp As ESRI.ArcGIS.Geoprocessor.Geoprocessor) As Object
            Dim cell = If(cellsize Is Nothing, 1.0, CatalogPaths.Distance(cellsize))
            Dim e = gp.ExtentEnv()
            Dim g As FloatGrid
            If e IsNot Nothing Then
                g = New FloatGrid(Math.Max(1, CInt(Math.Ceiling(e.Width / cell))), Math.Max(1, CInt(Math.Ceiling(e.Height / cell))), e.XMin, e.YMin, cell)
            Else
                g = New FloatGrid(1, 1, 0, 0, cell)
            End If
            g.SpatialReference = TryCast(raster_spatial_reference, ISpatialReference)
            Dim pt = Convert.ToString(pixel_type, CultureInfo.InvariantCulture).ToUpperInvariant()
            ' Any pixel type whose text has neither "FLOAT" nor "64" becomes PT_LONG, so
            ' "8_BIT_UNSIGNED" or "16_BIT_SIGNED" are stored as long integers, unlike ArcGIS,
            ' which keeps the requested depth. number_of_bands is ignored, and the grid always has
            ' a single band.
            g.PixelType = If(pt.Contains("FLOAT") OrElse pt = "", rstPixelType.PT_FLOAT, If(pt.Contains("64"), rstPixelType.PT_DOUBLE, rstPixelType.PT_LONG))
            Return CatalogPaths.SaveGrid(g, IO.Path.Combine(CStr(out_path), CStr(out_name)), gp.OverwriteOutput).BasePath
        End Function
    End Class

    ''' <summary>Mosaics grids (";"-separated paths) into a new grid.</summary>
    Public Class MosaicToNewRaster
        Inherits GPToolBase
        Public Property input_rasters As Object
        Public Property output_location As Object
        Public Property raster_dataset_name_with_extension As Object
        Public Property pixel_type As Object
        Public Property cellsize As Object
        Public Property number_of_bands As Object
        Public Property mosaic_method As Object
        Friend Overrides Function Run(ByVal gp As ESRI.ArcGIS.Geoprocessor.Geoprocessor) As Object
            Dim grids = CStr(input_rasters).Split(";"c).Select(Function(s) s.Trim().Trim("'"c)).Where(Function(s) s <> "").Select(Function(s) CatalogPaths.GridOf(s)).ToList()
            Dim m = Convert.ToString(mosaic_method, CultureInfo.InvariantCulture).ToUpperInvariant()
            ' Only "LAST" changes the result: it reverses the list. Every other method, including
            ' BLEND, MEAN, MINIMUM and MAXIMUM, which ArcGIS computes differently, falls back to
            ' the first-grid-wins order. pixel_type and number_of_bands are ignored.
            If m = "LAST" Then grids.Reverse()
            Dim g = GridOps.Mosaic(grids, If(cellsize Is Nothing, 0, CatalogPaths.Distance(cellsize)))
            Return CatalogPaths.SaveGrid(g, IO.Path.Combine(CStr(output_location), CStr(raster_dataset_name_with_extension)), gp.OverwriteOutput).BasePath
        End Function
    End Class

    Public Class CreateRasterCatalog
        Inherits GPToolBase
        Public Property out_path As Object
        Public Property out_name As Object
        Public Property raster_spatial_reference As Object
        Public Property spatial_reference As Object
        Public Property raster_management_type As Object
        Friend Overrides Function Run(ByVal gp As ESRI.ArcGIS.Geoprocessor.Geoprocessor) As Object
            Dim d = IO.Path.GetFullPath(IO.Path.Combine(CStr(out_path), CStr(out_name)))
            Dim ws = CatalogPaths.Split(d, Nothing)
            If RasterCatalog.IsCatalogFolder(d) Then
                If Not gp.OverwriteOutput Then Throw New IOException("Output " & d & " already exists")
                RasterCatalog.Open(ws, d).Delete()
            End If
            Dim sr As ISpatialReference = Nothing
            If TypeOf spatial_reference Is IGPSpatialReference Then sr = DirectCast(spatial_reference, IGPSpatialReference).SpatialReference
            If sr Is Nothing AndAlso TypeOf raster_spatial_reference Is IGPCoordinateSystem Then sr = DirectCast(raster_spatial_reference, IGPCoordinateSystem).SpatialReference
            ' raster_management_type is not read, so no distinction is made between managed and
            ' unmanaged catalogs as ArcGIS makes.
            RasterCatalog.Create(ws, d, sr)
            Return d
        End Function
    End Class

    Public Class DeleteRasterCatalogItems
        Inherits GPToolBase
        Public Property in_raster_catalog As Object
        Friend Overrides Function Run(ByVal gp As ESRI.ArcGIS.Geoprocessor.Geoprocessor) As Object
            Dim c = TryCast(CatalogPaths.Open(in_raster_catalog), RasterCatalog)
            If c Is Nothing Then Throw New ArgumentException("Not a raster catalog: " & CatalogPaths.PathOf(in_raster_catalog))
            c.DeleteSearchedRows(Nothing)
            Return c.Folder
        End Function
    End Class

    ''' <summary>Grid index sizes for a feature class or catalog: three times the mean feature size.</summary>
    Public Class CalculateDefaultGridIndex
        Inherits GPToolBase
        Public Property in_features As Object
        Friend Overrides Function Run(ByVal gp As ESRI.ArcGIS.Geoprocessor.Geoprocessor) As Object
            Dim o = CatalogPaths.Open(in_features)
            Dim sizes As New List(Of Double)
            If TypeOf o Is FeatureClass Then
                Dim fc = DirectCast(o, FeatureClass)
                Dim si = fc.FieldList.ShapeIndex
                For Each v In fc.RowStore.Values
                    Dim g = TryCast(v(si), IGeometry)
                    If g IsNot Nothing AndAlso Not g.IsEmpty Then sizes.Add(Math.Max(g.Envelope.Width, g.Envelope.Height))
                Next
            Else
                ' A raster catalog is rejected here even though the ArcGIS tool accepts one as
                ' input.
                Throw New ArgumentException("Not a feature class or raster catalog")
            End If
            Dim size = If(sizes.Count = 0, 0, 3 * sizes.Average())
            gp.AddMessage("Grid index: " & size.ToString(CultureInfo.InvariantCulture))
            ' A single size is returned, whereas the ArcGIS tool reports up to three grid index
            ' sizes.
            Return size
        End Function
    End Class

End Namespace

Namespace ESRI.ArcGIS.ConversionTools

    ''' <summary>Loads grids (";"-separated) into a geodatabase folder or raster catalog.</summary>
    Public Class RasterToGeodatabase
        Inherits GPToolBase
        Public Property Input_Rasters As Object
        Public Property Output_Geodatabase As Object
        Friend Overrides Function Run(ByVal gp As ESRI.ArcGIS.Geoprocessor.Geoprocessor) As Object
            Dim outDir = IO.Path.GetFullPath(CStr(Output_Geodatabase).Trim().Trim(""""c))
            If Not Directory.Exists(outDir) Then Throw New DirectoryNotFoundException("Output geodatabase " & outDir & " does not exist")
            Dim e = gp.ExtentEnv()
            Dim catalog = If(RasterCatalog.IsCatalogFolder(outDir), RasterCatalog.Open(CatalogPaths.Split(outDir, Nothing), outDir), Nothing)
            For Each s In CStr(Input_Rasters).Split(";"c).Select(Function(x) x.Trim().Trim("'"c)).Where(Function(x) x <> "")
                Dim g = CatalogPaths.GridOf(s).Copy()
                If e IsNot Nothing Then
                    Dim r As New Raster(g)
                    r.Extent = e
                    g = r.Grid()
                End If
                Dim name = IO.Path.GetFileName(GridOps.RasterPath(s))
                If catalog IsNot Nothing Then
                    ' a catalog takes each grid as an item named like it
                    Dim v = catalog.NewValues()
                    v(catalog.NameFieldIndex) = name
                    v(catalog.RasterFieldIndex) = New RasterValue() With {.Raster = New Raster(g)}
                    catalog.PutRow(catalog.NewOID(), v)
                Else
                    CatalogPaths.SaveGrid(g, IO.Path.Combine(outDir, name), True)
                End If
            Next
            If catalog IsNot Nothing Then catalog.Persist()
            Return outDir

        End Function
    End Class

    ''' <summary>A GridFloat file brought in as a grid dataset.</summary>
    Public Class FloatToRaster
        Inherits GPToolBase
        Public Property in_float_file As Object
        Public Property out_raster As Object
        Friend Overrides Function Run(ByVal gp As ESRI.ArcGIS.Geoprocessor.Geoprocessor) As Object
            Dim g = FloatGrid.Load(GridOps.RasterPath(CStr(in_float_file)))
            Return CatalogPaths.SaveGrid(g, CStr(out_raster), gp.OverwriteOutput).BasePath
        End Function
    End Class

End Namespace

Namespace ESRI.ArcGIS.SpatialAnalystTools

    ''' <summary>Cells of the raster inside the mask (a raster's data cells or a feature class's polygons),
    ''' over the input's cells that the mask's extent reaches.</summary>
    Public Class ExtractByMask
        Inherits GPToolBase
        Public Property in_raster As Object
        Public Property in_mask_data As Object
        Public Property out_raster As Object
        Friend Overrides Function Run(ByVal gp As ESRI.ArcGIS.Geoprocessor.Geoprocessor) As Object
            Dim src = CatalogPaths.GridOf(in_raster)
            Dim m = CatalogPaths.Open(in_mask_data)
            Dim area As NTS.Geometry = Nothing
            Dim mg As FloatGrid = Nothing
            Dim ext As IEnvelope
            If TypeOf m Is FeatureClass Then
                area = CatalogPaths.UnionOf(DirectCast(m, FeatureClass))
                Dim e = area.EnvelopeInternal
                ext = New Envelope()
                ext.PutCoords(e.MinX, e.MinY, e.MaxX, e.MaxY)
            Else
                mg = GridOps.GridOf(m)
                If mg Is Nothing Then Throw New ArgumentException("The mask is neither a raster nor a feature class")
                ext = mg.Envelope()
            End If
            ' The input's cells within the mask's extent (all of them where the two do not meet).
            Dim c0 = Math.Max(0, CInt(Math.Floor((ext.XMin - src.XLL) / src.Cell + 0.000001)))
            Dim c1 = Math.Min(src.NCols, CInt(Math.Ceiling((ext.XMax - src.XLL) / src.Cell - 0.000001)))
            Dim r0 = Math.Max(0, CInt(Math.Floor((src.YMax - ext.YMax) / src.Cell + 0.000001)))
            Dim r1 = Math.Min(src.NRows, CInt(Math.Ceiling((src.YMax - ext.YMin) / src.Cell - 0.000001)))
            If c1 <= c0 OrElse r1 <= r0 Then c0 = 0 : c1 = src.NCols : r0 = 0 : r1 = src.NRows
            Dim g As New FloatGrid(c1 - c0, r1 - r0, src.XLL + c0 * src.Cell, src.YMax - r1 * src.Cell, src.Cell) With {.NoData = src.NoData, .PixelType = src.PixelType, .SpatialReference = src.SpatialReference}
            For r As Integer = 0 To g.NRows - 1
                For c As Integer = 0 To g.NCols - 1
                    g.Data(r, c) = src.Data(r + r0, c + c0)
                Next
            Next
            Dim inside As Boolean(,)
            If area IsNot Nothing Then
                inside = GridOps.InsideMask(g, area)
            Else
                ReDim inside(g.NRows - 1, g.NCols - 1)
                For r As Integer = 0 To g.NRows - 1
                    For c As Integer = 0 To g.NCols - 1
                        Dim x As Double, y As Double
                        g.CellCenter(r, c, x, y)
                        inside(r, c) = Not Double.IsNaN(mg.ValueAt(x, y))
                    Next
                Next
            End If
            For r As Integer = 0 To g.NRows - 1
                For c As Integer = 0 To g.NCols - 1
                    If Not inside(r, c) Then g.Data(r, c) = g.NoData
                Next
            Next
            Return CatalogPaths.SaveGrid(g, CStr(out_raster), gp.OverwriteOutput).BasePath
        End Function
    End Class

End Namespace

Namespace ESRI.ArcGIS.Analyst3DTools

    Friend NotInheritable Class SurfaceTools
        ''' <summary>A grid sampled from a surface: "CELLSIZE n" or "OBSERVATIONS n" (along the longer side).</summary>
        Public Shared Function Sample(ByVal surf As SurfaceBase, ByVal extent As IEnvelope, ByVal sampleDistance As Object, ByVal zFactor As Double, ByVal integerOut As Boolean) As FloatGrid
            Dim s = Convert.ToString(sampleDistance, CultureInfo.InvariantCulture).Trim().ToUpperInvariant()
            Dim parts = s.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
            Dim cell As Double
            If parts.Length = 2 AndAlso parts(0) = "CELLSIZE" Then
                cell = Double.Parse(parts(1), CultureInfo.InvariantCulture)
            Else
                Dim n = If(parts.Length = 2, Double.Parse(parts(1), CultureInfo.InvariantCulture), 250)
                cell = Math.Max(extent.Width, extent.Height) / n
            End If
            If cell <= 0 Then Throw New ArgumentException("The sample distance must be positive")
            Dim g As New FloatGrid(Math.Max(1, CInt(Math.Ceiling(extent.Width / cell))), Math.Max(1, CInt(Math.Ceiling(extent.Height / cell))), extent.XMin, extent.YMin, cell)
            g.YLL = extent.YMax - g.NRows * cell
            g.SpatialReference = extent.SpatialReference
            g.PixelType = If(integerOut, rstPixelType.PT_LONG, rstPixelType.PT_FLOAT)
            For r As Integer = 0 To g.NRows - 1
                For c As Integer = 0 To g.NCols - 1
                    Dim x As Double, y As Double
                    g.CellCenter(r, c, x, y)
                    Dim z = surf.ZAt(x, y)
                    If Not Double.IsNaN(z) Then g.Data(r, c) = CSng(If(integerOut, Math.Round(z * zFactor), z * zFactor))
                Next
            Next
            Return g
        End Function

        Public Shared Function OpenTin(ByVal v As Object) As Tin
            Dim o = CatalogPaths.Open(v)
            If TypeOf o Is Tin Then Return DirectCast(o, Tin)
            Throw New ArgumentException("Not a TIN: " & CatalogPaths.PathOf(v))
        End Function

        ''' <summary>A feature class of one domain shape (polygon, or its outline as a line).</summary>
        Public Shared Function WriteDomain(ByVal domain As NTS.Geometry, ByVal outPath As String, ByVal geometryType As Object, ByVal sr As ISpatialReference, ByVal overwrite As Boolean) As String
            Dim asLine = Convert.ToString(geometryType, CultureInfo.InvariantCulture).ToUpperInvariant().StartsWith("LINE")
            Dim name As String = Nothing
            Dim ws = CatalogPaths.Split(outPath, name)
            Dim folder = IO.Path.GetDirectoryName(IO.Path.GetFullPath(outPath))
            Dim base = IO.Path.Combine(folder, ESRI.ArcGIS.Geodatabase.Workspace.StripName(name))
            If TableStore.Exists(base) Then
                If Not overwrite Then Throw New IOException("Output " & outPath & " already exists")
                TableStore.DeleteFiles(base)
            End If
            Dim fs As New Fields()
            fs.AddField(New Field() With {.Name = "Shape", .Type = esriFieldType.esriFieldTypeGeometry, .GeometryDef = New GeometryDef() With {.GeometryType = If(asLine, esriGeometryType.esriGeometryPolyline, esriGeometryType.esriGeometryPolygon), .SpatialReference = sr}})
            Dim fc = DirectCast(ws.CreateClassIn(folder, name, fs, esriFeatureType.esriFTSimple, True), FeatureClass)
            Dim v = fc.NewValues()
            v(fc.FieldList.ShapeIndex) = GeometryConvert.FromNts(If(asLine, domain.Boundary, domain), If(asLine, esriGeometryDimension.esriGeometry1Dimension, esriGeometryDimension.esriGeometry2Dimension), False)
            fc.PutRow(fc.NewOID(), v)
            fc.Persist()
            Return fc.BasePath
        End Function
    End Class

    ''' <summary>A TIN sampled to a grid (linear interpolation on the triangles).</summary>
    Public Class TinRaster
        Inherits GPToolBase
        Public Property in_tin As Object
        Public Property out_raster As Object
        Public Property data_type As Object
        Public Property method As Object
        Public Property sample_distance As Object
        Public Property z_factor As Object
        Friend Overrides Function Run(ByVal gp As ESRI.ArcGIS.Geoprocessor.Geoprocessor) As Object
            Dim t = SurfaceTools.OpenTin(in_tin)
            Dim ext = If(gp.ExtentEnv(), t.Extent)
            Dim zf = If(z_factor Is Nothing OrElse CStr(z_factor) = "", 1.0, Convert.ToDouble(z_factor, CultureInfo.InvariantCulture))
            ' The method parameter is ignored, so NATURAL_NEIGHBORS gives the same linear
            ' interpolation as LINEAR, unlike ArcGIS.
            Dim g = SurfaceTools.Sample(t, ext, If(sample_distance, "OBSERVATIONS 250"), zf, Convert.ToString(data_type, CultureInfo.InvariantCulture).ToUpperInvariant() = "INT")
            g.SpatialReference = t.SpatialReference
            Return CatalogPaths.SaveGrid(g, CStr(out_raster), gp.OverwriteOutput).BasePath
        End Function
    End Class

    Public Class TinDomain
        Inherits GPToolBase
        Public Property in_tin As Object
        Public Property out_feature_class As Object
        Public Property out_geometry_type As Object
        Friend Overrides Function Run(ByVal gp As ESRI.ArcGIS.Geoprocessor.Geoprocessor) As Object
            Dim t = SurfaceTools.OpenTin(in_tin)
            Return SurfaceTools.WriteDomain(t.DomainGeometry(), CStr(out_feature_class), out_geometry_type, t.SpatialReference, gp.OverwriteOutput)
        End Function
    End Class

    Public Class RasterDomain
        Inherits GPToolBase
        Public Property in_raster As Object
        Public Property out_feature_class As Object
        Public Property out_geometry_type As Object
        Friend Overrides Function Run(ByVal gp As ESRI.ArcGIS.Geoprocessor.Geoprocessor) As Object
            Dim g = CatalogPaths.GridOf(in_raster)
            Dim polys = GridOps.ToPolygons(g.Copy().WithAll(1.0F)).Select(Function(p) p.Item2).ToList()
            Dim domain = If(polys.Count = 0, CType(GeometryBase.Factory.CreatePolygon(), NTS.Geometry), NetTopologySuite.Operation.Union.CascadedPolygonUnion.Union(polys))
            Return SurfaceTools.WriteDomain(domain, CStr(out_feature_class), out_geometry_type, g.SpatialReference, gp.OverwriteOutput)
        End Function
    End Class

    ''' <summary>Polygons where the surface lies above (CODE 1), below (-1) or on (0) the reference
    ''' surface, from both sampled on the finer grid.</summary>
    Public Class SurfaceDifference
        Inherits GPToolBase
        Public Property in_surface As Object
        Public Property in_reference_surface As Object
        Public Property out_feature_class As Object
        Public Property pyramid_level_resolution As Object
        Public Property out_raster As Object
        Friend Overrides Function Run(ByVal gp As ESRI.ArcGIS.Geoprocessor.Geoprocessor) As Object
            Dim a = SurfaceOf(in_surface), b = SurfaceOf(in_reference_surface)
            Dim ext = a.Item2
            Dim e As New Envelope()
            e.PutCoords(Math.Max(ext.XMin, b.Item2.XMin), Math.Max(ext.YMin, b.Item2.YMin), Math.Min(ext.XMax, b.Item2.XMax), Math.Min(ext.YMax, b.Item2.YMax))
            If e.Width <= 0 OrElse e.Height <= 0 Then Throw New InvalidOperationException("The surfaces do not overlap")
            Dim cell = Math.Min(a.Item1.StepSize, b.Item1.StepSize)
            Dim ga = SurfaceTools.Sample(a.Item1, e, "CELLSIZE " & cell.ToString("R", CultureInfo.InvariantCulture), 1, False)
            Dim gb = SurfaceTools.Sample(b.Item1, e, "CELLSIZE " & cell.ToString("R", CultureInfo.InvariantCulture), 1, False)
            ' out_raster and pyramid_level_resolution are not used, so no difference raster is
            ' written even when out_raster is given, unlike the ArcGIS Surface Difference tool.
            Dim code = ga.Blank()
            For r As Integer = 0 To code.NRows - 1
                For c As Integer = 0 To code.NCols - 1
                    If ga.IsNoData(r, c) OrElse gb.IsNoData(r, c) Then Continue For
                    code.Data(r, c) = Math.Sign(ga.Data(r, c) - gb.Data(r, c))
                Next
            Next
            Dim name As String = Nothing
            Dim outPath = CStr(out_feature_class)
            Dim ws = CatalogPaths.Split(outPath, name)
            Dim folder = IO.Path.GetDirectoryName(IO.Path.GetFullPath(outPath))
            Dim base = IO.Path.Combine(folder, ESRI.ArcGIS.Geodatabase.Workspace.StripName(name))
            If TableStore.Exists(base) Then
                If Not gp.OverwriteOutput Then Throw New IOException("Output " & outPath & " already exists")
                TableStore.DeleteFiles(base)
            End If
            Dim fs As New Fields()
            fs.AddField(New Field() With {.Name = "Shape", .Type = esriFieldType.esriFieldTypeGeometry, .GeometryDef = New GeometryDef() With {.GeometryType = esriGeometryType.esriGeometryPolygon, .SpatialReference = ga.SpatialReference}})
            fs.AddField(New Field() With {.Name = "Code", .Type = esriFieldType.esriFieldTypeSmallInteger})
            fs.AddField(New Field() With {.Name = "Volume", .Type = esriFieldType.esriFieldTypeDouble})
            fs.AddField(New Field() With {.Name = "SArea", .Type = esriFieldType.esriFieldTypeDouble})
            Dim fc = DirectCast(ws.CreateClassIn(folder, name, fs, esriFeatureType.esriFTSimple, True), FeatureClass)
            For Each p In GridOps.ToPolygons(code)
                Dim v = fc.NewValues()
                v(fc.FieldList.ShapeIndex) = GeometryConvert.FromNts(p.Item2, esriGeometryDimension.esriGeometry2Dimension, False)
                v(fc.FindField("Code")) = CShort(p.Item1)
                Dim vol As Double = 0
                Dim prep = NTS.Prepared.PreparedGeometryFactory.Prepare(p.Item2)
                For r As Integer = 0 To code.NRows - 1
                    For c As Integer = 0 To code.NCols - 1
                        If code.IsNoData(r, c) Then Continue For
                        Dim x As Double, y As Double
                        code.CellCenter(r, c, x, y)
                        If prep.Covers(GeometryBase.Factory.CreatePoint(New NTS.Coordinate(x, y))) Then vol += Math.Abs(ga.Data(r, c) - gb.Data(r, c)) * cell * cell
                    Next
                Next
                v(fc.FindField("Volume")) = vol
                v(fc.FindField("SArea")) = p.Item2.Area
                fc.PutRow(fc.NewOID(), v)
            Next
            fc.Persist()
            Return fc.BasePath
        End Function
        Private Shared Function SurfaceOf(ByVal v As Object) As Tuple(Of SurfaceBase, IEnvelope)
            Dim o = CatalogPaths.Open(v)
            If TypeOf o Is Tin Then Return Tuple.Create(CType(o, SurfaceBase), DirectCast(o, Tin).Extent)
            Dim g = GridOps.GridOf(o)
            If g Is Nothing Then Throw New ArgumentException("Not a surface: " & CatalogPaths.PathOf(v))
            Dim rs As New ESRI.ArcGIS.Analyst3D.RasterSurface()
            rs.RasterBand = New RasterBand(New Raster(g), Nothing)
            Return Tuple.Create(CType(rs, SurfaceBase), g.Envelope())
        End Function
    End Class

    ''' <summary>Adds features to a TIN: in_features lists "path height_field tag_field SF_type use_z" entries separated by ";".</summary>
    Public Class EditTin
        Inherits GPToolBase
        Public Property in_tin As Object
        Public Property in_features As Object
        Friend Overrides Function Run(ByVal gp As ESRI.ArcGIS.Geoprocessor.Geoprocessor) As Object
            Dim t = SurfaceTools.OpenTin(in_tin)
            For Each entry In CStr(in_features).Split(";"c).Select(Function(x) x.Trim()).Where(Function(x) x <> "")
                Dim parts = SplitQuoted(entry)
                Dim fc = CatalogPaths.OpenFeatureClass(parts(0))
                Dim hName = If(parts.Count > 1, parts(1), "Shape")
                Dim tagName = If(parts.Count > 2, parts(2), "<None>")
                Dim sf = If(parts.Count > 3, parts(3).ToLowerInvariant(), "masspoints")
                Dim type As esriTinSurfaceType
                Select Case sf
                    Case "hardline", "hard_line" : type = esriTinSurfaceType.esriTinHardLine
                    Case "softline", "soft_line" : type = esriTinSurfaceType.esriTinSoftLine
                    Case "hardclip", "hard_clip" : type = esriTinSurfaceType.esriTinHardClip
                    Case "softclip", "soft_clip" : type = esriTinSurfaceType.esriTinSoftClip
                    Case "hardreplace", "hard_replace" : type = esriTinSurfaceType.esriTinHardReplace
                    Case Else : type = esriTinSurfaceType.esriTinMassPoint
                End Select
                Dim hf = If(hName.Equals("<None>", StringComparison.OrdinalIgnoreCase), Nothing, fc.FieldList.Field(Math.Max(0, fc.FindField(hName))))
                If hf IsNot Nothing AndAlso fc.FindField(hName) < 0 Then Throw New ArgumentException("No height field " & hName & " in " & fc.Name)
                Dim tf = If(tagName.Equals("<None>", StringComparison.OrdinalIgnoreCase) OrElse fc.FindField(tagName) < 0, Nothing, fc.FieldList.Field(fc.FindField(tagName)))
                Dim useZ As Object = hf IsNot Nothing AndAlso hf.Type = esriFieldType.esriFieldTypeGeometry
                t.AddFromFeatureClass(fc, Nothing, If(hf IsNot Nothing AndAlso hf.Type = esriFieldType.esriFieldTypeGeometry, Nothing, hf), tf, type, useZ)
            Next
            t.Save()
            Return t.Folder
        End Function
        Private Shared Function SplitQuoted(ByVal s As String) As List(Of String)
            Dim l As New List(Of String)
            Dim m = Text.RegularExpressions.Regex.Matches(s, "'([^']*)'|""([^""]*)""|(\S+)")
            For Each x As Text.RegularExpressions.Match In m
                l.Add(If(x.Groups(1).Success, x.Groups(1).Value, If(x.Groups(2).Success, x.Groups(2).Value, x.Groups(3).Value)))
            Next
            Return l
        End Function
    End Class

    ''' <summary>Terrain datasets are not held by this stand-in: the tool fails on its input.</summary>
    Public Class TerrainToRaster
        Inherits GPToolBase
        Public Property in_terrain As Object
        Public Property out_raster As Object
        Public Property data_type As Object
        Public Property method As Object
        Public Property sample_distance As Object
        Public Property pyramid_level_resolution As Object
        Friend Overrides Function Run(ByVal gp As ESRI.ArcGIS.Geoprocessor.Geoprocessor) As Object
            Dim o = CatalogPaths.Open(in_terrain)
            ' A TIN is accepted and sampled here, while the ArcGIS tool accepts only a terrain
            ' dataset and fails on a TIN.
            If TypeOf o Is Tin Then
                Dim t = DirectCast(o, Tin)
                Dim g = SurfaceTools.Sample(t, If(gp.ExtentEnv(), t.Extent), If(sample_distance, "OBSERVATIONS 250"), 1, Convert.ToString(data_type, CultureInfo.InvariantCulture).ToUpperInvariant() = "INT")
                Return CatalogPaths.SaveGrid(g, CStr(out_raster), gp.OverwriteOutput).BasePath
            End If
            Throw New ArgumentException("ERROR 000864 Input terrain: " & CatalogPaths.PathOf(in_terrain) & " is not a terrain dataset")
        End Function
    End Class

End Namespace

Namespace ESRI.ArcGIS.Geoprocessing

    Public Class GPValue
        Implements IGPValue
        Friend Text As String = ""
        Friend Value As Object
        Public Function GetAsText() As String Implements IGPValue.GetAsText
            Return Text
        End Function
        Public ReadOnly Property IsEmpty As Boolean Implements IGPValue.IsEmpty
            Get
                Return String.IsNullOrEmpty(Text) AndAlso Value Is Nothing
            End Get
        End Property
        Public Overrides Function ToString() As String
            Return Text
        End Function
    End Class

    Public Class GPExtent
        Inherits GPValue
        Implements IGPExtent
        Friend Envelope As IEnvelope
        Public Sub SetExtent(ByVal extentType As esriGPExtentEnum, Optional ByVal extentDataset As Object = Nothing, Optional ByVal snapDataset As Object = Nothing) Implements IGPExtent.SetExtent
            If extentType = esriGPExtentEnum.esriGPExtentUnknown OrElse extentDataset Is Nothing Then
                Envelope = Nothing : Text = "DEFAULT"
            ElseIf TypeOf extentDataset Is IEnvelope Then
                Envelope = DirectCast(extentDataset, IEnvelope)
            ElseIf TypeOf extentDataset Is IGeoDataset Then
                Envelope = DirectCast(extentDataset, IGeoDataset).Extent
            Else
                Envelope = DirectCast(CatalogPaths.Open(extentDataset), IGeoDataset).Extent
            End If
            If Envelope IsNot Nothing Then Text = String.Format(CultureInfo.InvariantCulture, "{0} {1} {2} {3}", Envelope.XMin, Envelope.YMin, Envelope.XMax, Envelope.YMax)
            Value = Envelope
        End Sub
    End Class


    Public Class GPCoordinateSystem
        Inherits GPValue
        Implements IGPCoordinateSystem, IGPSpatialReference
        Public Property SpatialReference As ISpatialReference Implements IGPCoordinateSystem.SpatialReference, IGPSpatialReference.SpatialReference
    End Class

    Public Class GPCoordinateSystemClass
        Inherits GPCoordinateSystem
    End Class

    Public Class GPSpatialReferenceClass
        Inherits GPCoordinateSystem
    End Class

    Public Class GPMessage
        Implements IGPMessage
        Public Property Description As String Implements IGPMessage.Description
        Public Property ErrorCode As Integer Implements IGPMessage.ErrorCode
    End Class

    Public Class GPMessages
        Implements IGPMessages
        Friend ReadOnly Items As New List(Of GPMessage)
        Public ReadOnly Property Count As Integer Implements IGPMessages.Count
            Get
                Return Items.Count
            End Get
        End Property
        Public Function GetMessage(ByVal Index As Integer) As IGPMessage Implements IGPMessages.GetMessage
            Return Items(Index)
        End Function
    End Class


    Public Class GPDataType
        Implements IGPDataType
        Public Property Name As String = "GPString" Implements IGPDataType.Name
        Public Function CreateValue(ByVal text As String) As IGPValue Implements IGPDataType.CreateValue
            Return New GPValue() With {.Text = text, .Value = text}
        End Function
    End Class

    Public Class GPParameter
        Implements IGPParameterEdit
        Public Property Name As String Implements IGPParameter.Name
        Public ReadOnly Property DataType As IGPDataType Implements IGPParameter.DataType
            Get
                ' Every parameter reports the same fixed "GPString" data type whatever its
                ' property holds, and CreateValue keeps the text as the value; ArcGIS parameters
                ' report their own data types.
                Return New GPDataType()
            End Get
        End Property
        Public Property Value As IGPValue Implements IGPParameter.Value, IGPParameterEdit.Value
    End Class

    Public Class GPEnvironment
        Implements IGPEnvironment
        Public Property Name As String Implements IGPEnvironment.Name
        Public Property Value As IGPValue Implements IGPEnvironment.Value
    End Class

    Public Class GPEnvironmentManager
        Implements IGPEnvironmentManager, IGeoProcessorSettings
        Public Property OverwriteOutput As Boolean Implements IGeoProcessorSettings.OverwriteOutput
        Public Property AddOutputsToMap As Boolean Implements IGeoProcessorSettings.AddOutputsToMap
        Friend ReadOnly Values As New Dictionary(Of String, GPEnvironment)(StringComparer.OrdinalIgnoreCase)
        Public Function FindEnvironment(ByVal Name As String) As IGPEnvironment Implements IGPEnvironmentManager.FindEnvironment
            If Not Values.ContainsKey(Name) Then Values(Name) = New GPEnvironment() With {.Name = Name}
            Return Values(Name)
        End Function
        Public Sub PutEnvVariant(ByVal environment As IGPEnvironment, ByVal value As Object) Implements IGPEnvironmentManager.PutEnvVariant
            Dim env = DirectCast(FindEnvironment(environment.Name), GPEnvironment)
            env.Value = If(TypeOf value Is IGPValue, DirectCast(value, IGPValue), New GPValue() With {.Text = Convert.ToString(value, CultureInfo.InvariantCulture), .Value = value})
        End Sub
        ''' <summary>The environments as a geoprocessor's settings.</summary>
        Friend Sub ApplyTo(ByVal gp As ESRI.ArcGIS.Geoprocessor.Geoprocessor)
            gp.OverwriteOutput = gp.OverwriteOutput OrElse OverwriteOutput
            For Each kv In Values
                If kv.Value.Value Is Nothing Then Continue For
                Dim gv = TryCast(kv.Value.Value, GPValue)
                If TypeOf gv Is GPExtent Then
                    If DirectCast(gv, GPExtent).Envelope IsNot Nothing Then gp.SetEnvironmentValue(kv.Key, DirectCast(gv, GPExtent).Envelope)
                Else
                    gp.SetEnvironmentValue(kv.Key, If(gv Is Nothing, kv.Value.Value.GetAsText(), If(gv.Value, gv.Text)))
                End If
            Next
        End Sub
    End Class

    ''' <summary>A system tool found by name in a toolbox: its parameters in order, as the tool class has them.</summary>
    Public Class GPTool
        Implements IGPTool
        Private ReadOnly m_name As String
        Private ReadOnly m_type As Type
        Public Sub New(ByVal name As String)
            m_name = name
            m_type = GetType(ESRI.ArcGIS.Geoprocessor.GPToolBase).Assembly.GetTypes().FirstOrDefault(Function(t) t.IsSubclassOf(GetType(ESRI.ArcGIS.Geoprocessor.GPToolBase)) AndAlso t.Name.Equals(name, StringComparison.OrdinalIgnoreCase))
            If m_type Is Nothing Then Throw New ArgumentException("No tool named " & name)
        End Sub
        Public ReadOnly Property Name As String Implements IGPTool.Name
            Get
                Return m_name
            End Get
        End Property
        Private Function ParamProps() As Reflection.PropertyInfo()
            Return m_type.GetProperties().Where(Function(p) p.DeclaringType Is m_type).ToArray()
        End Function
        Public ReadOnly Property ParameterInfo As IArray Implements IGPTool.ParameterInfo
            Get
                Dim a As New ESRI.ArcGIS.esriSystem.Array()
                For Each p In ParamProps()
                    a.Add(New GPParameter() With {.Name = p.Name})
                Next
                Return a
            End Get
        End Property
        ''' <summary>Checks that the required (first) input names an existing dataset.</summary>
        Public Function Validate(ByVal paramvalues As IArray, ByVal updateValues As Boolean, ByVal envMgr As IGPEnvironmentManager) As IGPMessages Implements IGPTool.Validate
            Dim msgs As New GPMessages()
            Dim props = ParamProps()
            For i As Integer = 0 To Math.Min(props.Length, paramvalues.Count) - 1
                Dim p = DirectCast(paramvalues.Element(i), IGPParameter)
                msgs.Items.Add(New GPMessage() With {.Description = "", .ErrorCode = 0})
                ' Only the first parameter is checked, and only by trying to open it as a dataset.
                ' The remaining parameters always get an empty message with error code 0, where
                ' ArcGIS validates every parameter.
                If i = 0 Then
                    Dim txt = If(p.Value Is Nothing, "", p.Value.GetAsText())
                    Try
                        CatalogPaths.Open(txt)
                    Catch ex As Exception
                        msgs.Items(i).Description = "ERROR 000732: " & props(i).Name & ": Dataset " & txt & " does not exist or is not supported"
                        msgs.Items(i).ErrorCode = 732
                    End Try
                End If
            Next
            Return msgs
        End Function
        Public Sub Execute(ByVal paramvalues As IArray, ByVal TrackCancel As ITrackCancel, ByVal envMgr As IGPEnvironmentManager, ByVal message As IGPMessages) Implements IGPTool.Execute
            Dim tool = DirectCast(Activator.CreateInstance(m_type), ESRI.ArcGIS.Geoprocessor.GPToolBase)
            Dim props = ParamProps()
            For i As Integer = 0 To Math.Min(props.Length, paramvalues.Count) - 1
                Dim p = DirectCast(paramvalues.Element(i), IGPParameter)
                If p.Value IsNot Nothing AndAlso Not p.Value.IsEmpty Then props(i).SetValue(tool, p.Value.GetAsText(), Nothing)
            Next
            ' The geoprocessor starts with OverwriteOutput set to True, and ApplyTo can only keep
            ' it True, so existing outputs are always replaced here regardless of the
            ' environment's setting.
            Dim gp As New ESRI.ArcGIS.Geoprocessor.Geoprocessor() With {.OverwriteOutput = True}
            If TypeOf envMgr Is GPEnvironmentManager Then DirectCast(envMgr, GPEnvironmentManager).ApplyTo(gp)
            Dim msgs = TryCast(message, GPMessages)
            Try
                gp.Execute(tool, TrackCancel)
            Catch ex As COMException
                If msgs IsNot Nothing Then msgs.Items.Add(New GPMessage() With {.Description = ex.Message, .ErrorCode = 1})
                Throw
            End Try
        End Sub
    End Class

    ''' <summary>The toolbox's tools by name, as the ArcToolbox finds them (a class per tool the code asks for).</summary>
    Friend NotInheritable Class FloatToRasterGPTool
        Inherits GPTool
        Public Sub New()
            MyBase.New("FloatToRaster")
        End Sub
    End Class

    Friend NotInheritable Class TinRasterGPTool
        Inherits GPTool
        Public Sub New()
            MyBase.New("TinRaster")
        End Sub
    End Class

    Public Class GPUtilities
        Implements IGPUtilities
        Public Function GetUnQualifiedCatalogPath(ByVal Value As IGPValue) As String Implements IGPUtilities.GetUnQualifiedCatalogPath
            Return If(Value Is Nothing, "", Value.GetAsText())
        End Function
        Public Function QualifyOutputCatalogPath(ByVal catalogPath As String) As String Implements IGPUtilities.QualifyOutputCatalogPath
            Return IO.Path.GetFullPath(catalogPath)
        End Function
        Public Function MakeDataElementFromNameObject(ByVal Name As IName) As IDataElement Implements IGPUtilities.MakeDataElementFromNameObject
            Return New DataElement() With {.CatalogPath = CatalogPaths.PathOf(Name.Open())}
        End Function
        Public Function MakeGPValueFromObject(ByVal inputObject As Object) As IGPValue Implements IGPUtilities.MakeGPValueFromObject
            Dim o = CatalogPaths.Open(inputObject)
            Return New GPValue() With {.Text = CatalogPaths.PathOf(o), .Value = o}
        End Function
        Public Function OpenDatasetFromLocation(ByVal catalogPath As String) As IDataset Implements IGPUtilities.OpenDatasetFromLocation
            Return DirectCast(CatalogPaths.OpenPath(catalogPath), IDataset)
        End Function
        Public Function OpenFeatureClassFromString(ByVal catalogPath As String) As IFeatureClass Implements IGPUtilities.OpenFeatureClassFromString
            Return CatalogPaths.OpenFeatureClass(catalogPath)
        End Function
    End Class

    Public Class GPUtilitiesClass
        Inherits GPUtilities
    End Class

    ''' <summary>The name of a dataset known by its catalog path (TINs).</summary>
    Friend NotInheritable Class CatalogPathName
        Implements IName
        Private ReadOnly m_path As String
        Public Sub New(ByVal p As String)
            m_path = p
        End Sub
        Public Function Open() As Object Implements IName.Open
            Return CatalogPaths.OpenPath(m_path)
        End Function
    End Class

    Public Class DataElement
        Implements IDataElement
        Public Property CatalogPath As String Implements IDataElement.CatalogPath
    End Class

    ''' <summary>The late-bound geoprocessor ("esriGeoprocessing.GpDispatch.1"): tools are called by
    ''' name with their parameters in order, as Tool_toolbox(...) or Tool(...) after Toolbox is set.</summary>
    <ProgId("esriGeoprocessing.GpDispatch.1")>
    Public Class GpDispatch
        Implements IGPComHelper
        Private ReadOnly m_env As New GPEnvironmentManager()
        Public Property Toolbox As String
        Public Property OverwriteOutput As Boolean = True
        Public ReadOnly Property EnvironmentManager As IGPEnvironmentManager Implements IGPComHelper.EnvironmentManager
            Get
                Return m_env
            End Get
        End Property

        Private Function RunTool(ByVal name As String, ByVal args As Object()) As Object
            Dim tool = DirectCast(Activator.CreateInstance(GetType(ESRI.ArcGIS.Geoprocessor.GPToolBase).Assembly.GetTypes().First(Function(t) t.IsSubclassOf(GetType(ESRI.ArcGIS.Geoprocessor.GPToolBase)) AndAlso t.Name = name)), ESRI.ArcGIS.Geoprocessor.GPToolBase)
            Dim props = tool.GetType().GetProperties().Where(Function(p) p.DeclaringType Is tool.GetType()).ToArray()
            For i As Integer = 0 To Math.Min(props.Length, args.Length) - 1
                If args(i) IsNot Nothing AndAlso Not (TypeOf args(i) Is String AndAlso CStr(args(i)) = "#") Then props(i).SetValue(tool, args(i), Nothing)
            Next
            Dim gp As New ESRI.ArcGIS.Geoprocessor.Geoprocessor() With {.OverwriteOutput = OverwriteOutput}
            m_env.ApplyTo(gp)
            Return gp.Execute(tool, Nothing)
        End Function

        Public Function TinRaster(ByVal in_tin As Object, ByVal out_raster As Object, Optional ByVal data_type As Object = Nothing, Optional ByVal method As Object = Nothing, Optional ByVal sample_distance As Object = Nothing, Optional ByVal z_factor As Object = Nothing) As Object
            Return RunTool("TinRaster", {in_tin, out_raster, data_type, method, sample_distance, z_factor})
        End Function

        ''' <summary>
        ''' Projects a raster to the output coordinate system (its text before any ";" domains): with the
        ''' input's reference known too, onto a lattice over the projected extent (nearest cell, through
        ''' ProjNET); else, as a geometry's Project, the cells keep their lattice and the copy takes the reference.
        ''' </summary>
        Public Function ProjectRaster(ByVal in_raster As Object, ByVal out_raster As Object, ByVal out_coor_system As Object, Optional ByVal resampling_type As Object = Nothing, Optional ByVal cell_size As Object = Nothing) As Object
            Dim g = CatalogPaths.GridOf(in_raster).Copy()
            Dim sr = SpatialReferenceStandIn.FromWkt(CStr(out_coor_system).Split(";"c)(0))
            ' resampling_type and cell_size are ignored, and cells are always taken from the
            ' nearest input cell, unlike ArcGIS, which honours BILINEAR and CUBIC and an explicit
            ' output cell size.
            If SpatialReferenceStandIn.TransformBetween(g.SpatialReference, sr) IsNot Nothing Then g = g.Projected(sr)
            g.SpatialReference = sr
            Return New ESRI.ArcGIS.Geoprocessor.GeoProcessorResult() With {.ReturnValue = CatalogPaths.PathOf(CatalogPaths.SaveGrid(g, CStr(out_raster), OverwriteOutput))}
        End Function

        ''' <summary>Dissolves features on a field: one (multipart) feature per value.</summary>
        Public Function Dissolve_management(ByVal in_features As Object, ByVal out_feature_class As Object, Optional ByVal dissolve_field As Object = Nothing, Optional ByVal statistics_fields As Object = Nothing, Optional ByVal multi_part As Object = Nothing) As Object
            Dim src = CatalogPaths.OpenFeatureClass(in_features)
            ' statistics_fields is ignored, so no statistic fields are added to the output as
            ' ArcGIS Dissolve adds them.
            Dim fieldNames = If(dissolve_field Is Nothing OrElse CStr(dissolve_field) = "#", New String() {}, CStr(dissolve_field).Split(";"c).Select(Function(s) s.Trim()).ToArray())
            Dim idx = fieldNames.Select(Function(n) src.FindField(n)).ToArray()
            If idx.Any(Function(i) i < 0) Then Throw New ArgumentException("ERROR 000800: a dissolve field is not in " & src.Name)
            Dim name As String = Nothing
            Dim outPath = IO.Path.GetFullPath(CStr(out_feature_class))
            Dim ws = CatalogPaths.Split(outPath, name)
            Dim folder = IO.Path.GetDirectoryName(outPath)
            Dim base = IO.Path.Combine(folder, ESRI.ArcGIS.Geodatabase.Workspace.StripName(name))
            If TableStore.Exists(base) Then
                If Not OverwriteOutput Then Throw New IOException("Output " & outPath & " already exists")
                TableStore.DeleteFiles(base)
            End If
            Dim fs As New Fields()
            Dim shapeField = DirectCast(DirectCast(src.FieldList.Field(src.FieldList.ShapeIndex), IClone).Clone(), Field)
            fs.AddField(shapeField)
            For Each i In idx
                fs.AddField(DirectCast(DirectCast(src.FieldList.Field(i), IClone).Clone(), IField))
            Next
            Dim fc = DirectCast(ws.CreateClassIn(folder, name, fs, esriFeatureType.esriFTSimple, True), FeatureClass)
            Dim singlePart = Convert.ToString(multi_part, CultureInfo.InvariantCulture).ToUpperInvariant() = "SINGLE_PART"
            Dim si = src.FieldList.ShapeIndex
            Dim dimension = If(src.ShapeType = esriGeometryType.esriGeometryPolygon, esriGeometryDimension.esriGeometry2Dimension, If(src.ShapeType = esriGeometryType.esriGeometryPolyline, esriGeometryDimension.esriGeometry1Dimension, esriGeometryDimension.esriGeometry0Dimension))
            Dim groups = src.RowStore.Values.Where(Function(v) TypeOf v(si) Is IGeometry).GroupBy(Function(v) String.Join(ChrW(1), idx.Select(Function(i) Convert.ToString(v(i), CultureInfo.InvariantCulture))))
            For Each grp In groups
                Dim u = NetTopologySuite.Operation.Union.UnaryUnionOp.Union(grp.Select(Function(v) GeometryConvert.ToNts(DirectCast(v(si), IGeometry))).ToList())
                If dimension = esriGeometryDimension.esriGeometry1Dimension Then
                    Dim merger As New NetTopologySuite.Operation.Linemerge.LineMerger()
                    merger.Add(u)
                    u = GeometryBase.Factory.BuildGeometry(merger.GetMergedLineStrings())
                End If
                Dim pieces = If(singlePart, Enumerable.Range(0, u.NumGeometries).Select(Function(k) u.GetGeometryN(k)).ToList(), New List(Of NTS.Geometry) From {u})
                For Each piece In pieces
                    Dim v = fc.NewValues()
                    v(fc.FieldList.ShapeIndex) = GeometryConvert.FromNts(piece, dimension, shapeField.GeometryDef IsNot Nothing AndAlso shapeField.GeometryDef.HasZ)
                    For k As Integer = 0 To idx.Length - 1
                        v(fc.FindField(fieldNames(k))) = grp.First()(idx(k))
                    Next
                    fc.PutRow(fc.NewOID(), v)
                Next
            Next
            fc.Persist()
            Return New ESRI.ArcGIS.Geoprocessor.GeoProcessorResult() With {.ReturnValue = fc.BasePath}
        End Function
        Public Function Dissolve(ByVal in_features As Object, ByVal out_feature_class As Object, Optional ByVal dissolve_field As Object = Nothing, Optional ByVal statistics_fields As Object = Nothing, Optional ByVal multi_part As Object = Nothing) As Object
            Return Dissolve_management(in_features, out_feature_class, dissolve_field, statistics_fields, multi_part)
        End Function
    End Class


End Namespace
