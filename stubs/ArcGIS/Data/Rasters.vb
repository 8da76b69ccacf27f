' Stand-in for ArcObjects rasters (ESRI.ArcGIS.Geodatabase raster interfaces, DataSourcesRaster): raster
' datasets stored as GridFloat (.flt with a .hdr, the format XSTransitionEXE and WeldaNo write), rasters
' held in memory, bands, raw pixels, pixel blocks and cursors, statistics, and raster catalogs as folders.
Imports System.IO
Imports System.Globalization
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Geodatabase

Namespace ESRI.ArcGIS.Geodatabase

    ''' <summary>A single-band float grid. Row 0 is the top row; NoData cells hold NoData.</summary>
    Friend NotInheritable Class FloatGrid
        Implements stdole.IUnknown ' what IRawPixels.AcquireCache hands out as the pixel cache
        ''' <summary>
        ''' Rasters are single-band float grids with row 0 at the top, read from and written to
        ''' GridFloat .hdr/.flt pairs, with optional .prj and .pixeltype files beside them.
        ''' RasterDataset caches its grid and reads it again when the .flt write time changes, and
        ''' SaveGrid clears that cache so the next read comes from disk. Raster and RasterBand reach
        ''' the cells through GridHolder.Grid, so a band over a dataset saves to disk on
        ''' IRawPixels.Write. A Raster's Extent, Height or Width setter resamples nearest-cell into
        ''' a new in-memory grid and drops its dataset. A raster catalog is a folder holding a
        ''' marker file and a catalog table whose rows hold grid base paths; PutRow saves grids into
        ''' that folder and Persist deletes grids no row names.
        ''' </summary>
        Public ReadOnly NCols As Integer, NRows As Integer
        Public XLL As Double, YLL As Double, Cell As Double
        Public NoData As Single = -9999.0F
        Public Data As Single(,)
        Public PixelType As rstPixelType = rstPixelType.PT_FLOAT
        Public SpatialReference As ISpatialReference

        Public Sub New(ByVal ncols As Integer, ByVal nrows As Integer, ByVal xll As Double, ByVal yll As Double, ByVal cell As Double)
            Me.NCols = ncols : Me.NRows = nrows : Me.XLL = xll : Me.YLL = yll : Me.Cell = cell
            ReDim Data(nrows - 1, ncols - 1)
            For r As Integer = 0 To nrows - 1
                For c As Integer = 0 To ncols - 1
                    Data(r, c) = NoData
                Next
            Next
        End Sub

        Public Function Copy() As FloatGrid
            Dim g As New FloatGrid(NCols, NRows, XLL, YLL, Cell) With {.NoData = NoData, .PixelType = PixelType, .SpatialReference = SpatialReference}
            g.Data = CType(Data.Clone(), Single(,))
            Return g
        End Function

        ''' <summary>A grid of the same shape and place, all NoData.</summary>
        Public Function Blank() As FloatGrid
            Return New FloatGrid(NCols, NRows, XLL, YLL, Cell) With {.NoData = NoData, .SpatialReference = SpatialReference}
        End Function

        ''' <summary>The grid projected to another reference (both known by their well-known text): its
        ''' cells resampled, nearest cell, onto a lattice of square cells over its projected extent, no
        ''' coarser than the grid across or down.</summary>
        Public Function Projected(ByVal sr As ISpatialReference) As FloatGrid
            Dim e As IEnvelope = Envelope()
            e.Project(sr)
            Dim cellSize = Math.Min(e.Width / NCols, e.Height / NRows)
            Dim g As New FloatGrid(CInt(Math.Ceiling(e.Width / cellSize - 0.000001)), CInt(Math.Ceiling(e.Height / cellSize - 0.000001)), e.XMin, e.YMin, cellSize) With {.NoData = NoData, .PixelType = PixelType, .SpatialReference = sr}
            Dim back = SpatialReferenceStandIn.TransformBetween(sr, SpatialReference)
            For r As Integer = 0 To g.NRows - 1
                For c As Integer = 0 To g.NCols - 1
                    Dim x As Double, y As Double
                    g.CellCenter(r, c, x, y)
                    Dim xy = back.Transform(New Double() {x, y})
                    Dim v = ValueAt(xy(0), xy(1))
                    g.Data(r, c) = If(Double.IsNaN(v), NoData, CSng(v))
                Next
            Next
            Return g
        End Function

        ''' <summary>Sets every data cell to one value (NoData stays).</summary>
        Public Function WithAll(ByVal v As Single) As FloatGrid
            For r As Integer = 0 To NRows - 1
                For c As Integer = 0 To NCols - 1
                    If Not IsNoData(r, c) Then Data(r, c) = v
                Next
            Next
            Return Me
        End Function

        Public ReadOnly Property XMax As Double
            Get
                Return XLL + NCols * Cell
            End Get
        End Property
        Public ReadOnly Property YMax As Double
            Get
                Return YLL + NRows * Cell
            End Get
        End Property

        Public Function IsNoData(ByVal r As Integer, ByVal c As Integer) As Boolean
            Dim v = Data(r, c)
            Return Single.IsNaN(v) OrElse v = NoData
        End Function

        ''' <summary>The cell holding (x, y), or False outside the grid.</summary>
        Public Function CellAt(ByVal x As Double, ByVal y As Double, ByRef r As Integer, ByRef c As Integer) As Boolean
            c = CInt(Math.Floor((x - XLL) / Cell))
            r = CInt(Math.Floor((YMax - y) / Cell))
            If c = NCols AndAlso x = XMax Then c -= 1
            If r = NRows AndAlso y = YLL Then r -= 1
            Return c >= 0 AndAlso c < NCols AndAlso r >= 0 AndAlso r < NRows
        End Function

        Public Sub CellCenter(ByVal r As Integer, ByVal c As Integer, ByRef x As Double, ByRef y As Double)
            x = XLL + (c + 0.5) * Cell
            y = YMax - (r + 0.5) * Cell
        End Sub

        ''' <summary>The value at a place (NaN for NoData or outside).</summary>
        Public Function ValueAt(ByVal x As Double, ByVal y As Double) As Double
            Dim r As Integer, c As Integer
            If Not CellAt(x, y, r, c) OrElse IsNoData(r, c) Then Return Double.NaN
            Return Data(r, c)
        End Function

        ''' <summary>Bilinear value between cell centres (NaN where a neighbour is NoData).</summary>
        Public Function Interpolate(ByVal x As Double, ByVal y As Double) As Double
            Dim fc = (x - XLL) / Cell - 0.5, fr = (YMax - y) / Cell - 0.5
            Dim c0 = CInt(Math.Floor(fc)), r0 = CInt(Math.Floor(fr))
            Dim tc = fc - c0, tr = fr - r0
            Dim sum As Double = 0, wsum As Double = 0
            For dr As Integer = 0 To 1
                For dc As Integer = 0 To 1
                    Dim r = Math.Min(NRows - 1, Math.Max(0, r0 + dr)), c = Math.Min(NCols - 1, Math.Max(0, c0 + dc))
                    Dim w = If(dr = 0, 1 - tr, tr) * If(dc = 0, 1 - tc, tc)
                    If w = 0 Then Continue For
                    If IsNoData(r, c) Then Return ValueAt(x, y)
                    sum += w * Data(r, c) : wsum += w
                Next
            Next
            If wsum = 0 Then Return ValueAt(x, y)
            Return sum / wsum
        End Function

        Public Function Envelope() As IEnvelope
            Dim e As New Envelope()
            e.PutCoords(XLL, YLL, XMax, YMax)
            e.SpatialReference = SpatialReference
            Return e
        End Function

        '---- GridFloat files
        Public Shared Function Load(ByVal base As String) As FloatGrid
            Dim hdr = base & ".hdr"
            If Not File.Exists(hdr) Then Throw New FileNotFoundException("No grid header " & hdr)
            Dim vals As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            For Each line In File.ReadAllLines(hdr)
                Dim parts = line.Split(New Char() {" "c, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries)
                If parts.Length >= 2 Then vals(parts(0)) = parts(1)
            Next
            Dim inv = CultureInfo.InvariantCulture
            Dim ncols = Integer.Parse(vals("ncols"), inv), nrows = Integer.Parse(vals("nrows"), inv)
            Dim cell = Double.Parse(vals("cellsize"), inv)
            Dim xll As Double, yll As Double
            If vals.ContainsKey("xllcorner") Then xll = Double.Parse(vals("xllcorner"), inv) Else xll = Double.Parse(vals("xllcenter"), inv) - cell / 2
            If vals.ContainsKey("yllcorner") Then yll = Double.Parse(vals("yllcorner"), inv) Else yll = Double.Parse(vals("yllcenter"), inv) - cell / 2
            Dim g As New FloatGrid(ncols, nrows, xll, yll, cell)
            If vals.ContainsKey("NODATA_value") Then g.NoData = Single.Parse(vals("NODATA_value"), inv)
            Dim msb = vals.ContainsKey("byteorder") AndAlso vals("byteorder").StartsWith("MSB", StringComparison.OrdinalIgnoreCase)
            Dim bytes = File.ReadAllBytes(base & ".flt")
            Dim k As Integer = 0
            For r As Integer = 0 To nrows - 1
                For c As Integer = 0 To ncols - 1
                    If k + 4 > bytes.Length Then g.Data(r, c) = g.NoData : Continue For
                    If msb Then System.Array.Reverse(bytes, k, 4)
                    g.Data(r, c) = BitConverter.ToSingle(bytes, k)
                    k += 4
                Next
            Next
            If File.Exists(base & ".prj") Then g.SpatialReference = SpatialReferenceStandIn.FromWkt(File.ReadAllText(base & ".prj"))
            Dim ptFile = base & ".pixeltype"
            If File.Exists(ptFile) Then [Enum].TryParse(File.ReadAllText(ptFile).Trim(), g.PixelType)
            Return g
        End Function

        Public Sub Save(ByVal base As String)
            Directory.CreateDirectory(IO.Path.GetDirectoryName(base))
            Dim inv = CultureInfo.InvariantCulture
            Dim sb As New Text.StringBuilder()
            sb.AppendLine("ncols         " & NCols.ToString(inv))
            sb.AppendLine("nrows         " & NRows.ToString(inv))
            sb.AppendLine("xllcorner     " & XLL.ToString("R", inv))
            sb.AppendLine("yllcorner     " & YLL.ToString("R", inv))
            sb.AppendLine("cellsize      " & Cell.ToString("R", inv))
            sb.AppendLine("NODATA_value  " & NoData.ToString("R", inv))
            sb.AppendLine("byteorder     LSBFIRST")
            File.WriteAllText(base & ".hdr", sb.ToString())
            Dim bytes(NCols * NRows * 4 - 1) As Byte
            Dim k As Integer = 0
            For r As Integer = 0 To NRows - 1
                For c As Integer = 0 To NCols - 1
                    Dim v = Data(r, c)
                    If Single.IsNaN(v) Then v = NoData
                    Dim b = BitConverter.GetBytes(v)
                    If Not BitConverter.IsLittleEndian Then System.Array.Reverse(b)
                    Buffer.BlockCopy(b, 0, bytes, k, 4)
                    k += 4
                Next
            Next
            File.WriteAllBytes(base & ".flt", bytes)
            If SpatialReference IsNot Nothing AndAlso TypeOf SpatialReference Is IESRISpatialReference Then
                Dim wkt As String = Nothing, n As Integer
                DirectCast(SpatialReference, IESRISpatialReference).ExportToESRISpatialReference(wkt, n)
                File.WriteAllText(base & ".prj", wkt)
            End If
            If PixelType <> rstPixelType.PT_FLOAT Then File.WriteAllText(base & ".pixeltype", PixelType.ToString()) Else If File.Exists(base & ".pixeltype") Then File.Delete(base & ".pixeltype")
        End Sub

        Public Shared Sub DeleteFiles(ByVal base As String)
            For Each ext In {".flt", ".hdr", ".prj", ".pixeltype", ".aux.xml"}
                If File.Exists(base & ext) Then File.Delete(base & ext)
            Next
            If Directory.Exists(base) AndAlso Not Directory.EnumerateFileSystemEntries(base).Any() Then Directory.Delete(base)
        End Sub
    End Class

    ''' <summary>What rasters, raster datasets and bands share: a grid, read from disk or held in memory.</summary>
    Public MustInherit Class GridHolder
        Friend MustOverride Function Grid() As FloatGrid
    End Class

    '====================================================================== raster dataset (on disk)

    Public Class RasterDataset
        Inherits GridHolder
        Implements IRasterDataset, IDataset, IGeoDataset, IRasterBandCollection, ISaveAs, IGeoDatasetSchemaEdit

        Friend ReadOnly Owner As Workspace
        Friend ReadOnly BasePath As String
        Private m_grid As FloatGrid
        Private m_stamp As DateTime

        Friend Sub New(ByVal ws As Workspace, ByVal base As String)
            Owner = ws
            BasePath = base
        End Sub

        Friend Shared Function StripRasterName(ByVal name As String) As String
            Dim n = ESRI.ArcGIS.Geodatabase.Workspace.StripName(name)
            For Each ext In {".flt", ".hdr", ".img", ".tif"}
                If n.EndsWith(ext, StringComparison.OrdinalIgnoreCase) Then n = n.Substring(0, n.Length - ext.Length)
            Next
            Return n
        End Function

        ''' <summary>The grid as on disk (read again when the file has changed).</summary>
        Friend Overrides Function Grid() As FloatGrid
            Dim f = BasePath & ".flt"
            If Not File.Exists(f) Then Throw New FileNotFoundException("Raster dataset not found: " & f)
            Dim s = File.GetLastWriteTimeUtc(f)
            If m_grid Is Nothing OrElse s <> m_stamp Then
                m_grid = FloatGrid.Load(BasePath)
                m_stamp = s
            End If
            Return m_grid
        End Function

        Friend Sub SaveGrid(ByVal g As FloatGrid)
            g.Save(BasePath)
            m_grid = Nothing
        End Sub

        Public ReadOnly Property CompleteName As String Implements IRasterDataset.CompleteName
            Get
                Return BasePath
            End Get
        End Property
        Public ReadOnly Property Format As String Implements IRasterDataset.Format
            Get
                ' The format is fixed at "GRID" although the files are GridFloat; ArcObjects
                ' reports the dataset's actual format.
                Return "GRID"
            End Get
        End Property
        Public Function CreateDefaultRaster() As IRaster Implements IRasterDataset.CreateDefaultRaster
            Return New Raster(Me)
        End Function

        Public ReadOnly Property Extent As IEnvelope Implements IGeoDataset.Extent
            Get
                Return Grid().Envelope()
            End Get
        End Property
        Public ReadOnly Property SpatialReference As ISpatialReference Implements IGeoDataset.SpatialReference
            Get
                Return Grid().SpatialReference
            End Get
        End Property

        Public ReadOnly Property CanAlterSpatialReference As Boolean Implements IGeoDatasetSchemaEdit.CanAlterSpatialReference
            Get
                Return True
            End Get
        End Property
        ''' <summary>The grid takes the reference (its .prj is written); cells stay as they are.</summary>
        Public Sub AlterSpatialReference(ByVal spatialReference As ISpatialReference) Implements IGeoDatasetSchemaEdit.AlterSpatialReference
            Dim g = Grid()
            g.SpatialReference = spatialReference
            SaveGrid(g)
        End Sub

        Public ReadOnly Property Count As Integer Implements IRasterBandCollection.Count
            Get
                ' Every dataset here has exactly one band; ArcObjects raster datasets can hold
                ' several bands.
                Return 1
            End Get
        End Property
        Public ReadOnly Property Item(ByVal Index As Integer) As IRasterBand Implements IRasterBandCollection.Item
            Get
                If Index <> 0 Then Throw New ArgumentOutOfRangeException(NameOf(Index), "The grid has one band")
                Return New RasterBand(Me, Me)
            End Get
        End Property
        Public Sub AppendBands(ByVal bands As IRasterBandCollection) Implements IRasterBandCollection.AppendBands
            Throw New NotSupportedException("A grid dataset has one band")
        End Sub

        Public Function CanSaveAs(ByVal fileFormat As String) As Boolean Implements ISaveAs.CanSaveAs
            Return RasterFormats.CanWrite(fileFormat)
        End Function
        Public Function SaveAs(ByVal newName As String, ByVal outWorkspace As IWorkspace, ByVal Format As String) As IDataset Implements ISaveAs.SaveAs
            Return RasterFormats.SaveGrid(Grid(), newName, outWorkspace, Format)
        End Function

        '---- IDataset
        Public ReadOnly Property Name As String Implements IDataset.Name
            Get
                Return IO.Path.GetFileName(BasePath)
            End Get
        End Property
        ''' <summary>
        ''' The setter ignores its value, so BrowseName always equals Name; in ArcObjects the browse
        ''' name can be set.
        ''' </summary>
        Public Property BrowseName As String Implements IDataset.BrowseName
            Get
                Return Name
            End Get
            Set(ByVal value As String)
            End Set
        End Property
        Public ReadOnly Property Category As String Implements IDataset.Category
            Get
                Return "Raster Dataset"
            End Get
        End Property
        Public ReadOnly Property FullName As IName Implements IDataset.FullName
            Get
                Return New RasterDatasetName() With {.Name = Name, .WorkspaceName = Owner.MakeName()}
            End Get
        End Property
        Public ReadOnly Property Type As esriDatasetType Implements IDataset.Type
            Get
                Return esriDatasetType.esriDTRasterDataset
            End Get
        End Property
        Public ReadOnly Property Workspace As IWorkspace Implements IDataset.Workspace
            Get
                Return Owner
            End Get
        End Property
        Public ReadOnly Property Subsets As IEnumDataset Implements IDataset.Subsets
            Get
                Return New EnumDataset(New List(Of IDataset))
            End Get
        End Property
        Public Function CanDelete() As Boolean Implements IDataset.CanDelete
            Return True
        End Function
        Public Sub Delete() Implements IDataset.Delete
            FloatGrid.DeleteFiles(BasePath)
        End Sub
    End Class

    Public Class RasterDatasetName
        Inherits DatasetName
        Public Overrides Function Open() As Object
            Return FolderWorkspace.OpenRasterDataset(Name)
        End Function
    End Class

    Friend NotInheritable Class RasterFormats
        ''' <summary>
        ''' Only GRID, FLT, GRIDFLOAT, MEM and an empty or null name are accepted, in any case.
        ''' ArcObjects also accepts formats such as TIFF and IMAGINE Image.
        ''' </summary>
        Public Shared Function CanWrite(ByVal format As String) As Boolean
            Dim f = If(format, "").ToUpperInvariant()
            Return f = "GRID" OrElse f = "FLT" OrElse f = "GRIDFLOAT" OrElse f = "MEM" OrElse f = ""
        End Function

        ''' <summary>Writes a grid as a GridFloat dataset of the workspace (any asked format is written as GridFloat);
        ''' in the GRID format the folder an ESRI GRID is stands beside it (empty), where code looks for the GRID.</summary>
        Public Shared Function SaveGrid(ByVal g As FloatGrid, ByVal newName As String, ByVal outWorkspace As IWorkspace, ByVal format As String) As RasterDataset
            If outWorkspace Is Nothing Then Throw New ArgumentNullException(NameOf(outWorkspace))
            Dim ws = DirectCast(outWorkspace, Workspace)
            Dim base = IO.Path.Combine(ws.Root, RasterDataset.StripRasterName(newName))
            If File.Exists(base & ".flt") Then Throw New IOException("The raster already exists: " & base)
            g.Save(base)
            If String.Equals(format, "GRID", StringComparison.OrdinalIgnoreCase) Then Directory.CreateDirectory(base)
            Return New RasterDataset(ws, base)
        End Function
    End Class

    '====================================================================== raster (in memory or over a dataset)

    Public Class RasterBand
        Implements IRasterBand, IRawPixels, IRasterProps, IRasterBandCollection, IDataset, IGeoDataset

        Private ReadOnly m_holder As GridHolder
        Private ReadOnly m_dataset As RasterDataset

        Friend Sub New(ByVal holder As GridHolder, ByVal dataset As RasterDataset)
            m_holder = holder
            m_dataset = dataset
        End Sub

        Friend Function Grid() As FloatGrid
            Return m_holder.Grid()
        End Function

        Friend ReadOnly Property Holder As GridHolder
            Get
                Return m_holder
            End Get
        End Property

        Public ReadOnly Property RasterDataset As IRasterDataset Implements IRasterBand.RasterDataset
            Get
                Return m_dataset
            End Get
        End Property
        Public ReadOnly Property Statistics As IRasterStatistics Implements IRasterBand.Statistics
            Get
                Return New RasterStatistics(Grid())
            End Get
        End Property
        ''' <summary>Value attribute table of an integer grid: VALUE and COUNT.</summary>
        Public ReadOnly Property AttributeTable As ITable Implements IRasterBand.AttributeTable
            Get
                Dim g = Grid()
                If g.PixelType = rstPixelType.PT_FLOAT OrElse g.PixelType = rstPixelType.PT_DOUBLE Then Return Nothing
                Dim fs As New Fields()
                fs.AddField(New Field() With {.Name = "OID", .Type = esriFieldType.esriFieldTypeOID})
                fs.AddField(New Field() With {.Name = "VALUE", .Type = esriFieldType.esriFieldTypeInteger})
                fs.AddField(New Field() With {.Name = "COUNT", .Type = esriFieldType.esriFieldTypeInteger})
                Dim t As New Table()
                t.Init(Nothing, If(m_dataset Is Nothing, "vat", m_dataset.BasePath & ".vat"), fs, esriFeatureType.esriFTSimple)
                Dim counts As New SortedDictionary(Of Integer, Integer)
                For r As Integer = 0 To g.NRows - 1
                    For c As Integer = 0 To g.NCols - 1
                        If g.IsNoData(r, c) Then Continue For
                        Dim v = CInt(Math.Round(g.Data(r, c)))
                        Dim n As Integer
                        counts.TryGetValue(v, n)
                        counts(v) = n + 1
                    Next
                Next
                For Each kv In counts
                    t.PutRow(t.NewOID(), New Object() {Nothing, kv.Key, kv.Value})
                Next
                Return t
            End Get
        End Property
        Public Sub HasTable(ByRef HasTable As Boolean) Implements IRasterBand.HasTable
            Dim g = Grid()
            HasTable = Not (g.PixelType = rstPixelType.PT_FLOAT OrElse g.PixelType = rstPixelType.PT_DOUBLE)
        End Sub

        '---- IRawPixels
        Public Function AcquireCache() As Object Implements IRawPixels.AcquireCache
            Return Grid()
        End Function
        ''' <summary>
        ''' Empty body in this stub: nothing is put back. In ArcObjects, ReturnCache restores the
        ''' pixel cache handed out by AcquireCache.
        ''' </summary>
        Public Sub ReturnCache(ByVal cache As Object) Implements IRawPixels.ReturnCache
        End Sub
        Public Function CreatePixelBlock(ByVal Size As IPnt) As IPixelBlock Implements IRawPixels.CreatePixelBlock
            Dim g = Grid()
            Return New PixelBlock(CInt(Size.X), CInt(Size.Y), g.NoData)
        End Function
        Public Sub Read(ByVal tlc As IPnt, ByVal block As IPixelBlock) Implements IRawPixels.Read
            DirectCast(block, PixelBlock).ReadFrom(Grid(), CInt(tlc.X), CInt(tlc.Y))
        End Sub
        Public Sub Write(ByVal tlc As IPnt, ByVal block As IPixelBlock) Implements IRawPixels.Write
            Dim g = Grid()
            DirectCast(block, PixelBlock).WriteTo(g, CInt(tlc.X), CInt(tlc.Y))
            If m_dataset IsNot Nothing Then m_dataset.SaveGrid(g)
        End Sub

        '---- IRasterProps (of the band's grid)
        Public Property Extent As IEnvelope Implements IRasterProps.Extent, IGeoDataset.Extent
            Get
                Return Grid().Envelope()
            End Get
            Set(ByVal value As IEnvelope)
                Throw New NotSupportedException("A band's extent is its dataset's")
            End Set
        End Property
        Public Property Height As Integer Implements IRasterProps.Height
            Get
                Return Grid().NRows
            End Get
            Set(ByVal value As Integer)
                Throw New NotSupportedException("A band's size is its dataset's")
            End Set
        End Property
        Public Property Width As Integer Implements IRasterProps.Width
            Get
                Return Grid().NCols
            End Get
            Set(ByVal value As Integer)
                Throw New NotSupportedException("A band's size is its dataset's")
            End Set
        End Property
        Public ReadOnly Property MeanCellSize As IPnt Implements IRasterProps.MeanCellSize
            Get
                Dim c = Grid().Cell
                Return New DblPnt() With {.X = c, .Y = c}
            End Get
        End Property
        Public Property NoDataValue As Object Implements IRasterProps.NoDataValue
            Get
                Return New Single() {Grid().NoData}
            End Get
            Set(ByVal value As Object)
                Grid().NoData = RasterProps.FirstSingle(value)
            End Set
        End Property
        Public Property PixelType As rstPixelType Implements IRasterProps.PixelType
            Get
                Return Grid().PixelType
            End Get
            Set(ByVal value As rstPixelType)
                Grid().PixelType = value
            End Set
        End Property
        Public Property SpatialReference As ISpatialReference Implements IRasterProps.SpatialReference, IGeoDataset.SpatialReference
            Get
                Return Grid().SpatialReference
            End Get
            Set(ByVal value As ISpatialReference)
                Grid().SpatialReference = value
            End Set
        End Property

        '---- IDataset: the band as "Band_1" of its dataset
        Public ReadOnly Property Name As String Implements IDataset.Name
            Get
                Return "Band_1"
            End Get
        End Property
        ''' <summary>
        ''' As with the dataset, the setter ignores its value, unlike ArcObjects, where the browse
        ''' name can be changed.
        ''' </summary>
        Public Property BrowseName As String Implements IDataset.BrowseName
            Get
                Return Name
            End Get
            Set(ByVal value As String)
            End Set
        End Property
        Public ReadOnly Property Category As String Implements IDataset.Category
            Get
                Return "Raster Band"
            End Get
        End Property
        Public ReadOnly Property FullName As IName Implements IDataset.FullName
            Get
                Return If(m_dataset Is Nothing, Nothing, m_dataset.FullName)
            End Get
        End Property
        Public ReadOnly Property Type As esriDatasetType Implements IDataset.Type
            Get
                Return esriDatasetType.esriDTRasterBand
            End Get
        End Property
        Public ReadOnly Property Workspace As IWorkspace Implements IDataset.Workspace
            Get
                Return If(m_dataset Is Nothing, Nothing, m_dataset.Owner)
            End Get
        End Property
        Public ReadOnly Property Subsets As IEnumDataset Implements IDataset.Subsets
            Get
                Return New EnumDataset(New List(Of IDataset))
            End Get
        End Property
        Public Function CanDelete() As Boolean Implements IDataset.CanDelete
            Return False
        End Function
        Public Sub Delete() Implements IDataset.Delete
            Throw New NotSupportedException("A band is deleted with its dataset")
        End Sub

        Public ReadOnly Property Count As Integer Implements IRasterBandCollection.Count
            Get
                Return 1
            End Get
        End Property
        Public ReadOnly Property Item(ByVal Index As Integer) As IRasterBand Implements IRasterBandCollection.Item
            Get
                Return Me
            End Get
        End Property
        Public Sub AppendBands(ByVal bands As IRasterBandCollection) Implements IRasterBandCollection.AppendBands
            Throw New NotSupportedException("A band can't take more bands")
        End Sub
    End Class

    Friend NotInheritable Class RasterProps
        Public Shared Function FirstSingle(ByVal v As Object) As Single
            If v Is Nothing Then Return -9999.0F
            If TypeOf v Is System.Array Then
                Dim a = DirectCast(v, System.Array)
                If a.Length = 0 Then Return -9999.0F
                Return Convert.ToSingle(a.GetValue(0), CultureInfo.InvariantCulture)
            End If
            Return Convert.ToSingle(v, CultureInfo.InvariantCulture)
        End Function
    End Class

    Public Class RasterStatistics
        Implements IRasterStatistics
        Private ReadOnly m_min As Double = Double.NaN, m_max As Double = Double.NaN, m_mean As Double = Double.NaN, m_sd As Double = Double.NaN
        Friend Sub New(ByVal g As FloatGrid)
            Dim n As Long = 0, s As Double = 0, s2 As Double = 0
            For r As Integer = 0 To g.NRows - 1
                For c As Integer = 0 To g.NCols - 1
                    If g.IsNoData(r, c) Then Continue For
                    Dim v As Double = g.Data(r, c)
                    If n = 0 Then m_min = v : m_max = v
                    m_min = Math.Min(m_min, v) : m_max = Math.Max(m_max, v)
                    s += v : s2 += v * v : n += 1
                Next
            Next
            If n > 0 Then
                m_mean = s / n
                m_sd = Math.Sqrt(Math.Max(0, s2 / n - m_mean * m_mean))
            End If
        End Sub
        Public ReadOnly Property Maximum As Double Implements IRasterStatistics.Maximum
            Get
                Return m_max
            End Get
        End Property
        Public ReadOnly Property Minimum As Double Implements IRasterStatistics.Minimum
            Get
                Return m_min
            End Get
        End Property
        Public ReadOnly Property Mean As Double Implements IRasterStatistics.Mean
            Get
                Return m_mean
            End Get
        End Property
        Public ReadOnly Property StandardDeviation As Double Implements IRasterStatistics.StandardDeviation
            Get
                Return m_sd
            End Get
        End Property
    End Class

    Public Class DblPnt
        Implements IPnt
        Public Property X As Double Implements IPnt.X
        Public Property Y As Double Implements IPnt.Y
        Public Sub SetCoords(ByVal dx As Double, ByVal dy As Double) Implements IPnt.SetCoords
            X = dx : Y = dy
        End Sub
    End Class


    ''' <summary>A block of pixels, indexed (x, y) from its top-left cell.</summary>
    Public Class PixelBlock
        Implements IPixelBlock3

        Private ReadOnly m_w As Integer, m_h As Integer
        Private m_data As Single(,)
        Private m_mask As Byte(,)
        Private ReadOnly m_nodata As Single

        Friend Sub New(ByVal w As Integer, ByVal h As Integer, ByVal nodata As Single)
            m_w = w : m_h = h : m_nodata = nodata
            ReDim m_data(w - 1, h - 1)
            ReDim m_mask(w - 1, h - 1)
        End Sub

        Friend Sub ReadFrom(ByVal g As FloatGrid, ByVal x0 As Integer, ByVal y0 As Integer)
            For x As Integer = 0 To m_w - 1
                For y As Integer = 0 To m_h - 1
                    Dim c = x0 + x, r = y0 + y
                    If c < g.NCols AndAlso r < g.NRows AndAlso c >= 0 AndAlso r >= 0 AndAlso Not g.IsNoData(r, c) Then
                        m_data(x, y) = g.Data(r, c) : m_mask(x, y) = 1
                    Else
                        m_data(x, y) = g.NoData : m_mask(x, y) = 0
                    End If
                Next
            Next
        End Sub

        Friend Sub WriteTo(ByVal g As FloatGrid, ByVal x0 As Integer, ByVal y0 As Integer)
            For x As Integer = 0 To m_w - 1
                For y As Integer = 0 To m_h - 1
                    Dim c = x0 + x, r = y0 + y
                    If c < g.NCols AndAlso r < g.NRows AndAlso c >= 0 AndAlso r >= 0 Then
                        g.Data(r, c) = If(m_mask(x, y) = 0 AndAlso m_data(x, y) = m_nodata, g.NoData, m_data(x, y))
                    End If
                Next
            Next
        End Sub

        Public ReadOnly Property Width As Integer Implements IPixelBlock.Width
            Get
                Return m_w
            End Get
        End Property
        Public ReadOnly Property Height As Integer Implements IPixelBlock.Height
            Get
                Return m_h
            End Get
        End Property
        Friend Sub SetNoData(ByVal x As Integer, ByVal y As Integer)
            m_data(x, y) = m_nodata
            m_mask(x, y) = 0
        End Sub
        ''' <summary>
        ''' The plane argument is ignored because the block holds a single plane; ArcObjects reads
        ''' the value from the given band plane.
        ''' </summary>
        Public Function GetVal(ByVal plane As Integer, ByVal X As Integer, ByVal Y As Integer) As Object Implements IPixelBlock.GetVal
            Return m_data(X, Y)
        End Function
        Friend Sub SetVal(ByVal plane As Integer, ByVal X As Integer, ByVal Y As Integer, ByVal Value As Object)
            m_data(X, Y) = Convert.ToSingle(Value, CultureInfo.InvariantCulture)
            m_mask(X, Y) = 1
        End Sub
        ''' <summary>1 where the pixel holds data, 0 for NoData.</summary>
        Public Function GetNoDataMaskVal(ByVal plane As Integer, ByVal X As Integer, ByVal Y As Integer) As Object Implements IPixelBlock3.GetNoDataMaskVal
            Return m_mask(X, Y)
        End Function
        Public Function PixelDataByRef(ByVal plane As Integer) As Object Implements IPixelBlock3.PixelDataByRef
            Return m_data
        End Function
    End Class


    ''' <summary>A raster: a grid view of a dataset, or a grid made in memory by an operation.</summary>
    Public Class Raster
        Inherits GridHolder
        Implements IRaster, IRasterProps, IRasterBandCollection, IGeoDataset, ISaveAs, IRasterDataset

        Private m_dataset As RasterDataset
        Private m_grid As FloatGrid
        Private ReadOnly m_bands As New List(Of IRasterBand)

        Public Sub New()
        End Sub
        Friend Sub New(ByVal ds As RasterDataset)
            m_dataset = ds
        End Sub
        Friend Sub New(ByVal g As FloatGrid)
            m_grid = g
        End Sub

        Friend Overrides Function Grid() As FloatGrid
            If m_grid IsNot Nothing Then Return m_grid
            If m_dataset IsNot Nothing Then Return m_dataset.Grid()
            If m_bands.Count > 0 Then Return DirectCast(m_bands(0), RasterBand).Grid()
            Throw New InvalidOperationException("The raster has no bands")
        End Function

        Friend ReadOnly Property Dataset As RasterDataset
            Get
                Return m_dataset
            End Get
        End Property

        Public Property Extent As IEnvelope Implements IRasterProps.Extent, IGeoDataset.Extent
            Get
                Return Grid().Envelope()
            End Get
            Set(ByVal value As IEnvelope)
                ' a new extent resamples the raster onto a grid of that extent (nearest cell)
                Dim g = Grid()
                Dim cell = Math.Min(value.Width, value.Height) / Math.Max(1, Math.Max(g.NCols, g.NRows))
                cell = g.Cell
                Dim n As New FloatGrid(Math.Max(1, CInt(Math.Round(value.Width / cell))), Math.Max(1, CInt(Math.Round(value.Height / cell))), value.XMin, value.YMin, cell) With {.NoData = g.NoData, .SpatialReference = g.SpatialReference, .PixelType = g.PixelType}
                Resample(g, n)
                m_grid = n : m_dataset = Nothing
            End Set
        End Property
        Public Property Height As Integer Implements IRasterProps.Height
            Get
                Return Grid().NRows
            End Get
            Set(ByVal value As Integer)
                Dim g = Grid()
                Dim cell = g.NRows * g.Cell / value
                Dim n As New FloatGrid(Math.Max(1, CInt(Math.Round(g.NCols * g.Cell / cell))), value, g.XLL, g.YLL, cell) With {.NoData = g.NoData, .SpatialReference = g.SpatialReference, .PixelType = g.PixelType}
                Resample(g, n)
                m_grid = n : m_dataset = Nothing
            End Set
        End Property
        Public Property Width As Integer Implements IRasterProps.Width
            Get
                Return Grid().NCols
            End Get
            Set(ByVal value As Integer)
                Dim g = Grid()
                Dim cell = g.NCols * g.Cell / value
                Dim n As New FloatGrid(value, Math.Max(1, CInt(Math.Round(g.NRows * g.Cell / cell))), g.XLL, g.YLL, cell) With {.NoData = g.NoData, .SpatialReference = g.SpatialReference, .PixelType = g.PixelType}
                Resample(g, n)
                m_grid = n : m_dataset = Nothing
            End Set
        End Property
        Friend Shared Sub Resample(ByVal src As FloatGrid, ByVal dst As FloatGrid)
            For r As Integer = 0 To dst.NRows - 1
                For c As Integer = 0 To dst.NCols - 1
                    Dim x As Double, y As Double
                    dst.CellCenter(r, c, x, y)
                    Dim v = src.ValueAt(x, y)
                    dst.Data(r, c) = If(Double.IsNaN(v), dst.NoData, CSng(v))
                Next
            Next
        End Sub
        Public ReadOnly Property MeanCellSize As IPnt Implements IRasterProps.MeanCellSize
            Get
                Dim c = Grid().Cell
                Return New DblPnt() With {.X = c, .Y = c}
            End Get
        End Property
        Public Property NoDataValue As Object Implements IRasterProps.NoDataValue
            Get
                Return New Single() {Grid().NoData}
            End Get
            Set(ByVal value As Object)
                Dim g = Grid()
                Dim nd = RasterProps.FirstSingle(value)
                For r As Integer = 0 To g.NRows - 1
                    For c As Integer = 0 To g.NCols - 1
                        If g.IsNoData(r, c) Then g.Data(r, c) = nd
                    Next
                Next
                g.NoData = nd
            End Set
        End Property
        Public Property PixelType As rstPixelType Implements IRasterProps.PixelType
            Get
                Return Grid().PixelType
            End Get
            Set(ByVal value As rstPixelType)
                Grid().PixelType = value
            End Set
        End Property
        Public Property SpatialReference As ISpatialReference Implements IRasterProps.SpatialReference, IGeoDataset.SpatialReference
            Get
                Return Grid().SpatialReference
            End Get
            Set(ByVal value As ISpatialReference)
                Grid().SpatialReference = value
            End Set
        End Property

        Public ReadOnly Property Count As Integer Implements IRasterBandCollection.Count
            Get
                Return If(m_bands.Count > 0, m_bands.Count, If(m_grid IsNot Nothing OrElse m_dataset IsNot Nothing, 1, 0))
            End Get
        End Property
        Public ReadOnly Property Item(ByVal Index As Integer) As IRasterBand Implements IRasterBandCollection.Item
            Get
                If m_bands.Count > 0 Then Return m_bands(Index)
                If Index <> 0 Then Throw New ArgumentOutOfRangeException(NameOf(Index), "The raster has one band")
                Return New RasterBand(Me, m_dataset)
            End Get
        End Property
        Public Sub AppendBands(ByVal bands As IRasterBandCollection) Implements IRasterBandCollection.AppendBands
            For i As Integer = 0 To bands.Count - 1
                m_bands.Add(bands.Item(i))
            Next
            If m_dataset Is Nothing AndAlso m_grid Is Nothing AndAlso m_bands.Count > 0 Then m_dataset = TryCast(m_bands(0).RasterDataset, RasterDataset)
        End Sub

        Public Function CanSaveAs(ByVal fileFormat As String) As Boolean Implements ISaveAs.CanSaveAs
            Return RasterFormats.CanWrite(fileFormat)
        End Function
        Public Function SaveAs(ByVal newName As String, ByVal outWorkspace As IWorkspace, ByVal Format As String) As IDataset Implements ISaveAs.SaveAs
            Return RasterFormats.SaveGrid(Grid(), newName, outWorkspace, Format)
        End Function

        '---- IRasterDataset: a raster made by an operation is also taken as its own dataset
        Public ReadOnly Property CompleteName As String Implements IRasterDataset.CompleteName
            Get
                Return If(m_dataset Is Nothing, "", m_dataset.BasePath)
            End Get
        End Property
        Public ReadOnly Property Format As String Implements IRasterDataset.Format
            Get
                Return If(m_dataset Is Nothing, "MEM", "GRID")
            End Get
        End Property
        Public Function CreateDefaultRaster() As IRaster Implements IRasterDataset.CreateDefaultRaster
            Return If(m_dataset Is Nothing, CType(Me, IRaster), New Raster(m_dataset))
        End Function
    End Class

    Public Class RasterClass
        Inherits Raster
    End Class

    ''' <summary>Carries a raster as a value (for raster fields).</summary>
    Public Class RasterValue
        Public Property Raster As IRaster
        Public Property RasterDataset As IRasterDataset
    End Class


    '====================================================================== raster catalogs

    ''' <summary>A raster catalog: a feature class of footprints ("catalog" in a folder marked
    ''' rastercatalog.txt) with NAME and RASTER fields; each item's grid is kept in the folder and
    ''' its RASTER value is the grid's path.</summary>
    Public Class RasterCatalog
        Inherits FeatureClass
        Implements IRasterCatalog

        Private Const Marker As String = "rastercatalog.txt"
        Friend Const TableFile As String = "catalog"

        Friend ReadOnly Property Folder As String
            Get
                Return IO.Path.GetDirectoryName(BasePath)
            End Get
        End Property
        Friend Shared Function IsCatalogFolder(ByVal d As String) As Boolean
            Return File.Exists(IO.Path.Combine(d, Marker))
        End Function
        Friend Shared Function IsCatalogTable(ByVal basePath As String) As Boolean
            Return IO.Path.GetFileName(basePath) = TableFile AndAlso IsCatalogFolder(IO.Path.GetDirectoryName(basePath))
        End Function

        Friend Shared Function Create(ByVal ws As Workspace, ByVal d As String, ByVal sr As ISpatialReference) As RasterCatalog
            Directory.CreateDirectory(d)
            File.WriteAllText(IO.Path.Combine(d, Marker), "raster catalog")
            Dim fs As New Fields()
            fs.AddField(New Field() With {.Name = "OBJECTID", .Type = esriFieldType.esriFieldTypeOID, .IsNullable = False})
            fs.AddField(New Field() With {.Name = "Shape", .Type = esriFieldType.esriFieldTypeGeometry, .GeometryDef = New GeometryDef() With {.GeometryType = esriGeometryType.esriGeometryPolygon, .SpatialReference = sr}})
            fs.AddField(New Field() With {.Name = "NAME", .Type = esriFieldType.esriFieldTypeString, .Length = 100})
            fs.AddField(New Field() With {.Name = "RASTER", .Type = esriFieldType.esriFieldTypeRaster, .Length = 254})
            Dim c As New RasterCatalog()
            c.Init(ws, IO.Path.Combine(d, TableFile), fs, esriFeatureType.esriFTRasterCatalogItem)
            TableStore.Create(c)
            Return c
        End Function

        Friend Shared Function Open(ByVal ws As Workspace, ByVal d As String) As RasterCatalog
            Return DirectCast(TableStore.Open(ws, IO.Path.Combine(d, TableFile)), RasterCatalog)
        End Function

        ''' <summary>The items' grids (base paths), in OID order.</summary>
        Friend Function Items() As List(Of String)
            Dim ri = RasterFieldIndex
            Return RowStore.Values.Select(Function(v) TryCast(v(ri), String)).Where(Function(s) Not String.IsNullOrEmpty(s)).ToList()
        End Function

        Public ReadOnly Property NameFieldIndex As Integer Implements IRasterCatalog.NameFieldIndex
            Get
                Return FindField("NAME")
            End Get
        End Property
        Public ReadOnly Property RasterFieldIndex As Integer Implements IRasterCatalog.RasterFieldIndex
            Get
                Return FindField("RASTER")
            End Get
        End Property

        ''' <summary>A raster put in the RASTER field is written as a grid of the folder (named by
        ''' NAME); a missing footprint becomes the grid's extent.</summary>
        Friend Overrides Sub PutRow(ByVal oid As Integer, ByVal values As Object())
            Dim ri = RasterFieldIndex
            Dim v = values(ri)
            Dim g As FloatGrid = Nothing
            If TypeOf v Is RasterValue Then
                Dim rv = DirectCast(v, RasterValue)
                g = GridOps.GridOf(If(CObj(rv.Raster), rv.RasterDataset))
            ElseIf TypeOf v Is GridHolder Then
                g = GridOps.GridOf(v)
            End If
            If g IsNot Nothing Then
                Dim ni = NameFieldIndex
                Dim nm = If(values(ni) Is Nothing OrElse IsDBNull(values(ni)) OrElse CStr(values(ni)) = "", "item" & oid.ToString(CultureInfo.InvariantCulture), CStr(values(ni)))
                Dim base = IO.Path.Combine(Folder, RasterDataset.StripRasterName(nm))
                g.Save(base)
                values(ri) = base
                If values(ni) Is Nothing OrElse IsDBNull(values(ni)) Then values(ni) = nm
                Dim si = FieldList.ShapeIndex
                If values(si) Is Nothing OrElse IsDBNull(values(si)) OrElse DirectCast(values(si), IGeometry).IsEmpty Then
                    Dim pg As New Polygon()
                    pg.SetRectangle(g.Envelope())
                    values(si) = pg
                End If
            End If
            MyBase.PutRow(oid, values)
        End Sub

        ''' <summary>After the rows are written, grids no row names any more are removed.</summary>
        Friend Overrides Sub Persist()
            MyBase.Persist()
            Dim keep = New HashSet(Of String)(Items().Select(Function(s) IO.Path.GetFullPath(s)), StringComparer.OrdinalIgnoreCase)
            For Each f In Directory.GetFiles(Folder, "*.flt")
                Dim b = IO.Path.Combine(Folder, IO.Path.GetFileNameWithoutExtension(f))
                If Not keep.Contains(IO.Path.GetFullPath(b)) Then FloatGrid.DeleteFiles(b)
            Next
        End Sub

        Friend Overrides ReadOnly Property TableName As String
            Get
                Return IO.Path.GetFileName(Folder)
            End Get
        End Property
        Public Overrides ReadOnly Property Type As esriDatasetType
            Get
                Return esriDatasetType.esriDTRasterCatalog
            End Get
        End Property
        Public Overrides Sub Delete()
            TableStore.Forget(BasePath)
            RowStore.Clear()
            If Directory.Exists(Folder) Then Directory.Delete(Folder, True)
        End Sub
    End Class

    Public Class RasterCatalogHelper
        Implements IRasterCatalogHelper
        ''' <summary>Footprints are the items' extents, computed when asked: nothing is kept to update.</summary>
        Public Sub UpdateFootprint(ByVal rasterCatalog As IRasterCatalog) Implements IRasterCatalogHelper.UpdateFootprint
            If Not TypeOf rasterCatalog Is RasterCatalog Then Throw New ArgumentException("Not a raster catalog")
        End Sub
        Public Sub UpdateFootprintSpatialReference(ByVal rasterCatalog As IRasterCatalog) Implements IRasterCatalogHelper.UpdateFootprintSpatialReference
            If Not TypeOf rasterCatalog Is RasterCatalog Then Throw New ArgumentException("Not a raster catalog")
        End Sub
    End Class

End Namespace

Namespace ESRI.ArcGIS.DataSourcesRaster

    ''' <summary>Walks a band's pixels block by block, left to right, top to bottom.</summary>
    Public Class PixelBlockCursor
        Implements IPixelBlockCursor
        Private m_raw As IRawPixels
        Private m_bw As Integer, m_bh As Integer
        Private m_x As Integer, m_y As Integer
        Public Sub InitByRawPixels(ByVal pRawPixels As IRawPixels, Optional ByVal blockWidth As Integer = 128, Optional ByVal blockHeight As Integer = 128) Implements IPixelBlockCursor.InitByRawPixels
            m_raw = pRawPixels
            m_bw = Math.Max(1, blockWidth) : m_bh = Math.Max(1, blockHeight)
            m_x = 0 : m_y = 0
        End Sub
        Public Function NextBlock(ByRef pTopLeftX As Integer, ByRef pTopLeftY As Integer, ByRef pWidth As Integer, ByRef pHeight As Integer) As IPixelBlock Implements IPixelBlockCursor.NextBlock
            Dim props = DirectCast(m_raw, IRasterProps)
            Dim w = props.Width, h = props.Height
            If m_y >= h Then Return Nothing
            pTopLeftX = m_x : pTopLeftY = m_y
            pWidth = Math.Min(m_bw, w - m_x) : pHeight = Math.Min(m_bh, h - m_y)
            Dim size As New ESRI.ArcGIS.Geodatabase.DblPnt()
            size.SetCoords(pWidth, pHeight)
            Dim pb = m_raw.CreatePixelBlock(size)
            Dim tlc As New ESRI.ArcGIS.Geodatabase.DblPnt()
            tlc.SetCoords(m_x, m_y)
            m_raw.Read(tlc, pb)
            m_x += m_bw
            If m_x >= w Then m_x = 0 : m_y += m_bh
            Return pb
        End Function
    End Class


    ''' <summary>Mosaics a raster's bands into a new grid dataset.</summary>
    Public Class RasterGeometryProc
        Implements IRasterGeometryProc
        ''' <summary>
        ''' The snapRaster argument is ignored, so output cells are not aligned to it as they are in
        ''' ArcObjects. Every band must be a RasterBand of this stub, or the cast throws.
        ''' </summary>
        Public Function Mosaic(ByVal outputName As String, ByVal outWorkspace As IWorkspace, ByVal Format As String, ByVal cellSize As Double, ByVal snapRaster As Object, ByVal Raster As IRaster) As IRasterDataset Implements IRasterGeometryProc.Mosaic
            Dim bands = DirectCast(Raster, IRasterBandCollection)
            Dim grids As New List(Of FloatGrid)
            For i As Integer = 0 To bands.Count - 1
                grids.Add(DirectCast(bands.Item(i), RasterBand).Grid())
            Next
            Return RasterFormats.SaveGrid(GridOps.Mosaic(grids, cellSize), outputName, outWorkspace, Format)
        End Function
    End Class


End Namespace
