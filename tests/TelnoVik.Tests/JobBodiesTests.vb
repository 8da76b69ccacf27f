Imports System.IO
Imports Path = System.IO.Path
Imports System.Reflection
Imports Xunit
Imports ESRI.APWR.ApFramework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports TelnoVik

''' <summary>
''' The jobs that run without a window: a TIN turned into a raster, the temporary
''' rasters deleted and the XS profiles updated from bathymetry points.
''' </summary>
Public Class JobBodiesTests

    Private Shared Function NewDir() As String
        Dim sDir As String = Path.Combine(Path.GetTempPath(), "telnovik-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(sDir)
        Return sDir
    End Function

    Private Shared Function Pt(ByVal x As Double, ByVal y As Double, Optional ByVal z As Double = 0) As IPoint
        Dim p As IPoint = New Point
        CType(p, IZAware).ZAware = True
        p.X = x : p.Y = y : p.Z = z
        Return p
    End Function

    ''' <summary>A TIN of mass points (x, y, z triples).</summary>
    Private Shared Function MakeTin(ByVal ParamArray xyz() As Double) As Tin
        Dim env As IEnvelope = New Envelope
        env.PutCoords(-100, -100, 100, 100)
        Dim tin As New Tin
        tin.InitNew(env)
        Dim pts As IPointCollection = New Multipoint
        CType(pts, IZAware).ZAware = True
        For i As Integer = 0 To xyz.Length - 1 Step 3
            pts.AddPoint(Pt(xyz(i), xyz(i + 1), xyz(i + 2)))
        Next
        tin.AddShapeZ(pts, esriTinSurfaceType.esriTinMassPoint, 0)
        Return tin
    End Function

    Private Shared Function Ring(ByVal ParamArray xy() As Double) As IPolygon
        Dim pts As IPointCollection = New Polygon
        For i As Integer = 0 To xy.Length - 1 Step 2
            pts.AddPoint(Pt(xy(i), xy(i + 1)))
        Next
        CType(pts, IPolygon).Close()
        Return pts
    End Function

    <Fact>
    Public Sub TinToRasterWritesTheSurfaceOnTheCellCentres()
        ' The plane z = x over 0..10; 1-unit cells centred on whole coordinates.
        Dim tin As Tin = MakeTin(0, 0, 0, 10, 0, 10, 10, 10, 10, 0, 10, 0)
        Dim sDir As String = NewDir()
        Dim pExtent As IEnvelope = New Envelope
        pExtent.PutCoords(0, 0, 10, 10)
        Dim ds As IRasterDataset = New clsMFloodReadRAS().TinToRaster(tin, ESRI.ArcGIS.Geodatabase.esriRasterizationType.esriElevationAsRaster, sDir, "dtm",
                                                                      ESRI.ArcGIS.Geodatabase.rstPixelType.PT_FLOAT, 1.0, pExtent, True)
        Assert.NotNull(ds)

        Dim hdr As String = File.ReadAllText(Path.Combine(sDir, "dtm.hdr")).ToLowerInvariant()
        Assert.Matches("ncols\s+11", hdr)
        Dim cells() As Byte = File.ReadAllBytes(Path.Combine(sDir, "dtm.flt"))
        ' Row 5 (y = 5), columns 0, 3 and 10 (x = 0, 3, 10).
        Assert.Equal(0.0F, BitConverter.ToSingle(cells, (5 * 11 + 0) * 4), 3)
        Assert.Equal(3.0F, BitConverter.ToSingle(cells, (5 * 11 + 3) * 4), 3)
        Assert.Equal(10.0F, BitConverter.ToSingle(cells, (5 * 11 + 10) * 4), 3)
    End Sub

    ''' <summary>
    ''' The job deletes the rasters named with the prefix in the process's temp folder (Mono reads
    ''' TMPDIR once, so that folder cannot be moved for one test): the test names its rasters with a
    ''' prefix of its own, so that the rasters of anyone else in that folder stay.
    ''' </summary>
    <Fact>
    Public Sub DeleteTempRastersRemovesTheRastersNamedForPublishing()
        Dim sTemp As String = Path.GetTempPath()
        Dim sPrefix As String = MiscUtil.g_sRasterPrefix
        Dim sOwn As String = "raster" & Guid.NewGuid().ToString("N")
        MiscUtil.g_sRasterPrefix = sOwn
        Dim sDoomed As String = sOwn & "1"
        Dim sKept As String = "kept" & sOwn
        Try
            For Each sName As String In {sDoomed, sKept}
                File.WriteAllText(Path.Combine(sTemp, sName & ".hdr"), "ncols 1" & vbLf & "nrows 1" & vbLf & "xllcorner 0" & vbLf & "yllcorner 0" & vbLf &
                                  "cellsize 1" & vbLf & "NODATA_value -9999" & vbLf & "byteorder LSBFIRST" & vbLf)
                File.WriteAllBytes(Path.Combine(sTemp, sName & ".flt"), BitConverter.GetBytes(1.0F))
            Next

            MiscUtil.DeleteTempRasters()

            Assert.False(File.Exists(Path.Combine(sTemp, sDoomed & ".flt")))
            Assert.True(File.Exists(Path.Combine(sTemp, sKept & ".flt")))
        Finally
            MiscUtil.g_sRasterPrefix = sPrefix
            For Each sFile As String In Directory.GetFiles(sTemp, "*" & sOwn & "*")
                File.Delete(sFile)
            Next
        End Try
    End Sub

    ''' <summary>A shapefile feature class with an optional Double field.</summary>
    Private Shared Function NewFC(ByVal ws As IFeatureWorkspace, ByVal sName As String, ByVal geomType As esriGeometryType, ByVal bZ As Boolean,
                                  Optional ByVal sDoubleField As String = "") As IFeatureClass
        Dim flds As IFieldsEdit = New Fields
        Dim f As IFieldEdit = New Field
        f.Name = "FID" : f.Type = esriFieldType.esriFieldTypeOID
        flds.AddField(f)
        Dim gd As IGeometryDefEdit = New GeometryDef
        gd.GeometryType = geomType : gd.HasZ = bZ
        f = New Field
        f.Name = "Shape" : f.Type = esriFieldType.esriFieldTypeGeometry : f.GeometryDef = gd
        flds.AddField(f)
        If sDoubleField <> "" Then
            f = New Field
            f.Name = sDoubleField : f.Type = esriFieldType.esriFieldTypeDouble
            flds.AddField(f)
        End If
        Return ws.CreateFeatureClass(sName, flds, Nothing, Nothing, esriFeatureType.esriFTSimple, "Shape", "")
    End Function

    Private Shared Function Line(ByVal ParamArray xyz() As Double) As IPolyline
        Dim pts As IPointCollection = New Polyline
        CType(pts, IZAware).ZAware = True
        For i As Integer = 0 To xyz.Length - 1 Step 3
            pts.AddPoint(Pt(xyz(i), xyz(i + 1), xyz(i + 2)))
        Next
        Return pts
    End Function

    Private Shared Sub AddFeature(ByVal fc As IFeatureClass, ByVal shape As IGeometry, Optional ByVal sField As String = "", Optional ByVal v As Double = 0)
        Dim feat As IFeature = fc.CreateFeature()
        feat.Shape = shape
        If sField <> "" Then feat.Value(fc.FindField(sField)) = v
        feat.Store()
    End Sub

    Private Shared Sub AddLayer(ByVal layers As ApLayers, ByVal sTag As String, ByVal fc As IFeatureClass)
        Dim def As ApLayer = layers.Create(sTag, True, ApLayer.ApLayerType.apLayerTypeFeature, ApLayer.ApLayerCreation.apLCreateNone, Nothing,
                                           fc.ShapeType, esriFeatureType.esriFTSimple, False)
        Dim fl As IFeatureLayer = New FeatureLayer
        fl.FeatureClass = fc
        def.pLayer = fl
        layers.Add(def, sTag)
    End Sub

    ''' <summary>The vertices of the first feature, as "x,y,z".</summary>
    Private Shared Function Vertices(ByVal fc As IFeatureClass) As String()
        Dim pts As IPointCollection = fc.Search(Nothing, False).NextFeature().Shape
        Dim got As New List(Of String)
        For i As Integer = 0 To pts.PointCount - 1
            got.Add(String.Format(Globalization.CultureInfo.InvariantCulture, "{0:0.##},{1:0.##},{2:0.##}", pts.Point(i).X, pts.Point(i).Y, pts.Point(i).Z))
        Next
        Return got.ToArray()
    End Function
    <Fact>
    Public Sub UpdateXSElevWkTakesTheBathymetryOfTheXSExtentsInsideTheBathymetryExtents()
        Dim ws As IFeatureWorkspace = New ShapefileWorkspaceFactory().OpenFromFile(NewDir(), 0)
        Dim profiles As IFeatureClass = NewFC(ws, "Profiles", esriGeometryType.esriGeometryPolyline, True)
        AddFeature(profiles, Line(0, 0, 10, 100, 0, 10))
        Dim bathyExt As IFeatureClass = NewFC(ws, "BathyExt", esriGeometryType.esriGeometryPolygon, False)
        AddFeature(bathyExt, Ring(20, -5, 20, 5, 50, 5, 50, -5))
        Dim xsExt As IFeatureClass = NewFC(ws, "XSExt", esriGeometryType.esriGeometryPolygon, False)
        AddFeature(xsExt, Ring(-1, -3, -1, 3, 101, 3, 101, -3))
        ' In the XS extent: two points inside the bathymetry extent, one beyond it; one point outside the XS extent.
        Dim bathy As IFeatureClass = NewFC(ws, "Bathy", esriGeometryType.esriGeometryPoint, False, "Elevation")
        AddFeature(bathy, Pt(30, 0), "Elevation", 3)
        AddFeature(bathy, Pt(45, 2), "Elevation", 1)
        AddFeature(bathy, Pt(70, 0), "Elevation", 9)
        AddFeature(bathy, Pt(40, 4), "Elevation", -5)
        Dim updated As IFeatureClass = NewFC(ws, "ProfilesUpdated", esriGeometryType.esriGeometryPolyline, True)
        Dim layers As New ApLayers
        AddLayer(layers, "XSCutLines3D", profiles)
        AddLayer(layers, "BathymetryPoints", bathy)
        AddLayer(layers, "BathymetryExtents", bathyExt)
        AddLayer(layers, "XSExtents", xsExt)
        AddLayer(layers, "XSCutLines3DUpdated", updated)

        Assert.Equal(0, New clsMGeomXSUpdateElev().UpdateXSElevWk(New ApProgworkMgr(), layers, "Update XS Profiles", "Elevation", False, False, "", 0, False))

        Assert.Equal({"0,0,10", "20,0,10", "30,0,3", "45,0,1", "50,0,10", "100,0,10"}, Vertices(updated))
    End Sub

    <Fact>
    Public Sub ClipGRIDWpClipsTheFloodplainGridToThePolygon()
        Dim sDir As String = NewDir()
        File.WriteAllText(Path.Combine(sDir, "GARNEMEX-GeoRAS.xml"), "<FrameworkConfig><GeoRAS></GeoRAS></FrameworkConfig>")
        ApConfig.AppPath = sDir & "\"
        GeoRasNetConfig.g_bXmlLoaded = False
        Dim app As IApplication = New AppRef()
        Dim cmd As New clsMFloodUtilClipGRID()
        cmd.OnCreate(app)
        GeoRasNetConfig.g_sOutDirFullName = sDir

        ' A 10 x 10 grid of ones from (0, 0) and the floodplain square (2, 2)-(6, 6).
        File.WriteAllText(Path.Combine(sDir, "fpgrid.hdr"), "ncols 10" & vbLf & "nrows 10" & vbLf & "xllcorner 0" & vbLf & "yllcorner 0" & vbLf &
                          "cellsize 1" & vbLf & "NODATA_value -9999" & vbLf & "byteorder LSBFIRST" & vbLf)
        Dim ones(399) As Byte
        For i As Integer = 0 To 99
            BitConverter.GetBytes(1.0F).CopyTo(ones, i * 4)
        Next
        File.WriteAllBytes(Path.Combine(sDir, "fpgrid.flt"), ones)
        Dim ws As IFeatureWorkspace = New ShapefileWorkspaceFactory().OpenFromFile(sDir, 0)
        Dim fp As IFeatureClass = NewFC(ws, "FloodPolygon", esriGeometryType.esriGeometryPolygon, False)
        AddFeature(fp, Ring(2, 2, 2, 6, 6, 6, 6, 2))
        Dim map As IMap = CType(app.Document, IMxDocument).FocusMap
        Dim fl As IFeatureLayer = New FeatureLayer
        fl.FeatureClass = fp
        fl.Name = "FloodPolygon"
        map.AddLayer(fl)
        Dim rl As IRasterLayer = New RasterLayer
        rl.CreateFromFilePath(Path.Combine(sDir, "fpgrid"))
        rl.Name = "FloodplainGRID"
        map.AddLayer(rl)

        ' Run at a debug level: the job first lists its three layers in one box, then clips as at level 0.
        Dim iLevel As Integer = ApConfigBasic.ProgDebugLevel
        ApConfigBasic.ProgDebugLevel = 1
        Using boxes As New Dialogs()
            Try
                Assert.Equal(0, cmd.ClipGRIDWp(1, app))
            Finally
                ApConfigBasic.ProgDebugLevel = iLevel
            End Try
            Assert.Matches("Layer1=FloodPolygon\s[\s\S]*Layer2=FloodplainGRID\s[\s\S]*Layer3=ClippedGRID\s", Assert.Single(boxes.Texts))
        End Using

        ' The clipped GRID is saved in the output folder under the name given in the dialog.
        Dim clipped() As String = Directory.GetFiles(sDir, "*.flt").Where(Function(f) Path.GetFileName(f) <> "fpgrid.flt").ToArray()
        Assert.Single(clipped)
        Dim cells() As Byte = File.ReadAllBytes(clipped(0))
        Dim nInside As Integer = 0
        For i As Integer = 0 To cells.Length - 1 Step 4
            If BitConverter.ToSingle(cells, i) = 1.0F Then nInside += 1
        Next
        Assert.Equal(16, nInside)
    End Sub

    ''' <summary>The KML (XML) or image entry of a KMZ, read through System.IO.Compression (late bound: the test project does not reference it).</summary>
    Private Shared Function KmzEntry(Of T)(ByVal sKmz As String, ByVal sEntry As String, ByVal read As Func(Of Stream, T)) As T
        Using zip As IDisposable = Type.GetType("System.IO.Compression.ZipFile, System.IO.Compression.FileSystem, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b77a5c561934e089") _
                .GetMethod("OpenRead").Invoke(Nothing, New Object() {sKmz})
            Using s As Stream = CObj(zip).GetEntry(sEntry).Open()
                Return read(s)
            End Using
        End Using
    End Function

    <Fact>
    Public Sub PublishLayersWritesAKmzOfEachLayerWithItsFeaturesCoordinates()
        Dim sDir As String = ExampleHost.CopyExample(NewDir())
        ' The layers, the terrain and its TIN in UTM zone 17N (WGS 1984); a KML client places them by longitude and latitude.
        Dim sUtm17N As String = "PROJCS[""WGS_1984_UTM_Zone_17N"",GEOGCS[""GCS_WGS_1984"",DATUM[""D_WGS_1984"",SPHEROID[""WGS_1984"",6378137.0,298.257223563]]," &
            "PRIMEM[""Greenwich"",0.0],UNIT[""Degree"",0.0174532925199433]],PROJECTION[""Transverse_Mercator""],PARAMETER[""False_Easting"",500000.0]," &
            "PARAMETER[""False_Northing"",0.0],PARAMETER[""Central_Meridian"",-81.0],PARAMETER[""Scale_Factor"",0.9996],PARAMETER[""Latitude_Of_Origin"",0.0],UNIT[""Meter"",1.0]]"
        For Each sPrj As String In Directory.GetFiles(sDir, "*.prj", SearchOption.AllDirectories)
            File.WriteAllText(sPrj, sUtm17N)
        Next
        Dim sTin As String = Path.Combine(sDir, "TerrainTIN", "tin.txt")
        File.WriteAllLines(sTin, File.ReadAllLines(sTin).Select(Function(l) If(l.StartsWith("S "), "S " & sUtm17N, l)).ToArray())
        Dim host As ArcMapHost.ExtensionHost = ExampleHost.StartHost(sDir)
        Dim map As IMap = host.Document.FocusMap
        Dim layers As New Dictionary(Of String, ILayer)
        For i As Integer = 0 To map.LayerCount - 1
            layers(map.Layer(i).Name) = map.Layer(i)
        Next
        ' Land use drawn in two classes of Manning's n (black outlines), as the symbology commands draw layers.
        Dim classes As IClassBreaksRenderer = New ClassBreaksRenderer
        classes.Field = "N_Value" : classes.BreakCount = 2 : classes.MinimumBreak = 0.035 : classes.Break(0) = 0.05 : classes.Break(1) = 0.1
        For k As Integer = 0 To 1
            classes.Symbol(k) = New ESRI.ArcGIS.Display.SimpleFillSymbol()
            classes.Label(k) = "n" & k
        Next
        CType(layers("LandUse"), IGeoFeatureLayer).Renderer = classes
        ' A layer of the terrain's raster as the jobs add their grids (from the raster, not a path).
        MiscUtil.AddRasterLayer(host.Application, CType(layers("Terrain"), IRasterLayer).Raster, "dTerrain")
        ' A multipoint layer, which has no KML writer, handed in ahead of the example's layers (the last key comes first).
        map.AddLayer(New FeatureLayer With {.Name = "Soundings", .FeatureClass = NewFC(New ShapefileWorkspaceFactory().OpenFromFile(NewDir(), 0), "Soundings", esriGeometryType.esriGeometryMultipoint, False)})
        ' Two point layers of no known reference (their coordinates stay as they are): one named with an ampersand, its gauge
        ' given to more digits than a Single holds, and one whose only well has no shape yet, so that its writer fails; both go first.
        Dim wsPts As IFeatureWorkspace = New ShapefileWorkspaceFactory().OpenFromFile(NewDir(), 0)
        Dim gauges As IFeatureClass = NewFC(wsPts, "Gauges", esriGeometryType.esriGeometryPoint, False)
        AddFeature(gauges, Pt(1234.56789012, 2345.67890123))
        map.AddLayer(New FeatureLayer With {.Name = "Gauges & Wells", .FeatureClass = gauges})
        Dim wells As IFeatureClass = NewFC(wsPts, "Wells", esriGeometryType.esriGeometryPoint, False)
        map.AddLayer(New FeatureLayer With {.Name = "Wells", .FeatureClass = wells})

        ' What the form hands in: the checked layer names and the folder.
        Dim cmd As Object = host.CreateItem("TelnoVik.PublishLayers")
        Dim sOut As String = Path.Combine(sDir, "kmz")
        Directory.CreateDirectory(sOut)
        Using boxes As New Dialogs(), form As New frmLayers()
            Const flags As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Instance
            CType(GetType(frmLayers).GetProperty("txtLocation", flags).GetValue(form), System.Windows.Forms.TextBox).Text = sOut
            cmd.GetType().GetProperty("m_pForm", flags).SetValue(cmd, form)
            ' Run where numbers are written with a decimal comma.
            Dim culture As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
            Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
            Try
                AddFeature(wells, Nothing)
                cmd.GetType().GetMethod("m_pForm_SelectedLayers", flags).Invoke(cmd, New Object() {New Hashtable From {{0, "BathymetryPoints"}, {1, "River"}, {2, "StorArea"}, {3, "LandUse"}, {4, "Terrain"}, {5, "dTerrain"}, {6, "TerrainTIN"}, {7, "Soundings"}, {8, "Gauges & Wells"}, {9, "Wells"}}})
            Finally
                Threading.Thread.CurrentThread.CurrentCulture = culture
                ' The stand-in's shapefiles can hold no feature without a shape, so the wells go before anything writes them out.
                CType(wells, IDataset).Delete()
            End Try
            Assert.Empty(boxes.Texts)
            ' The layer whose writer failed is not listed as exported.
            Assert.DoesNotContain("Wells.kmz", CType(GetType(frmLayers).GetProperty("lbKMZFiles", flags).GetValue(form), System.Windows.Forms.ListBox).Items.Cast(Of String)().Select(Function(s) Path.GetFileName(s)))
        End Using

        ' Each layer's KML has one "lon,lat,alt" tuple per vertex, in degrees: within the example's extent (X 1000-1600,
        ' Y 2000-2400) inverted, and its first vertex where UTM 17N puts it (worked out apart from the program).
        Dim first As New Dictionary(Of String, Double()) From {{"BathymetryPoints", {-85.47938195, 0.02014053}}, {"River", {-85.4797851, 0.01988797}},
            {"StorArea", {-85.47584312, 0.02119591}}, {"LandUse", {-85.47978509, 0.01963542}}}
        For Each sLayer As String In first.Keys
            Dim nWant As Integer = 0
            Dim cur As IFeatureCursor = CType(layers(sLayer), IFeatureLayer).FeatureClass.Search(Nothing, False)
            Dim feat As IFeature = cur.NextFeature()
            While feat IsNot Nothing
                nWant += If(TypeOf feat.Shape Is IPoint, 1, CType(feat.Shape, IPointCollection).PointCount)
                Assert.InRange(feat.Shape.Envelope.XMin, 1000, 1600) ' the features themselves keep their map coordinates
                feat = cur.NextFeature()
            End While
            Dim kml As XDocument = KmzEntry(Path.Combine(sOut, sLayer & ".kmz"), sLayer & ".kml", Function(st) XDocument.Load(st))
            Dim got As List(Of Double()) = kml.Descendants().Where(Function(e) e.Name.LocalName = "coordinates") _
                .SelectMany(Function(e) e.Value.Split({" "c, vbLf(0), vbCr(0), vbTab(0)}, StringSplitOptions.RemoveEmptyEntries)) _
                .Select(Function(t) t.Split(","c)) _
                .Select(Function(v) {Double.Parse(v(0), Globalization.CultureInfo.InvariantCulture), Double.Parse(v(1), Globalization.CultureInfo.InvariantCulture)}).ToList()
            Assert.Equal(nWant, got.Count)
            Assert.All(got, Sub(c) Assert.True(c(0) > -85.47981 AndAlso c(0) < -85.47439 AndAlso c(1) > 0.01802 AndAlso c(1) < 0.02167, c(0) & "," & c(1)))
            Assert.Contains(got, Function(c) Math.Abs(c(0) - first(sLayer)(0)) < 0.00002 AndAlso Math.Abs(c(1) - first(sLayer)(1)) < 0.00002)
            If sLayer = "LandUse" Then
                ' One placemark per class, outlined in opaque black (aabbggrr).
                Assert.Equal({"n0", "n1"}, kml.Descendants().Where(Function(e) e.Name.LocalName = "Placemark").Select(Function(e) e.Elements().First().Value))
                Assert.All(kml.Descendants().Where(Function(e) e.Name.LocalName = "LineStyle"), Sub(e) Assert.Equal("FF000000", e.Elements().First().Value))
            End If
        Next

        ' The ampersand is written as XML text, and the gauge to every digit given.
        Dim kmlG As XDocument = KmzEntry(Path.Combine(sOut, "Gauges&Wells.kmz"), "Gauges&Wells.kml", Function(st) XDocument.Load(st))
        Assert.Equal("Gauges&Wells", kmlG.Descendants().First(Function(e) e.Name.LocalName = "name").Value)
        Assert.Equal("1234.56789012,2345.67890123,0", kmlG.Descendants().Single(Function(e) e.Name.LocalName = "coordinates").Value.Trim())

        ' The rasters and the TIN: an image of each laid over its extent in degrees (north, south, east,
        ' west of the terrain's projected edges, to within a cell).
        For Each sRaster As String In {"Terrain", "dTerrain", "TerrainTIN"}
            Dim kmlT As XDocument = KmzEntry(Path.Combine(sOut, sRaster & ".kmz"), sRaster & ".kml", Function(st) XDocument.Load(st))
            Dim box As Double() = kmlT.Descendants().Where(Function(e) e.Name.LocalName = "LatLonBox").Elements().Select(Function(e) CDbl(e.Value)).ToArray()
            Dim want As Double() = {0.02164693, 0.01803897, -85.47440957, -85.47978515}
            For k As Integer = 0 To 3
                Assert.InRange(box(k), want(k) - 0.0001, want(k) + 0.0001)
            Next
            Dim opaque As Integer = KmzEntry(Path.Combine(sOut, sRaster & ".kmz"), sRaster & ".bmp",
                Function(st)
                    Using bmp As New System.Drawing.Bitmap(st)
                        Return Enumerable.Range(0, bmp.Width).Count(Function(x) bmp.GetPixel(x, bmp.Height \ 2).A = 255)
                    End Using
                End Function)
            Assert.True(opaque > 0, "the raster is drawn in the image")
        Next
    End Sub

    <Fact>
    Public Sub AddRasterCatalogByNameReturnsTheLayerItAddsToTheMap()
        Dim sGdb As String = Path.Combine(NewDir(), "tiles.gdb")
        Call New ESRI.ArcGIS.Geoprocessor.Geoprocessor().Execute(New ESRI.ArcGIS.DataManagementTools.CreateRasterCatalog With {.out_path = sGdb, .out_name = "DepthTiles"}, Nothing)
        Dim ws As IFeatureWorkspace = New ESRI.ArcGIS.DataSourcesGDB.FileGDBWorkspaceFactory().OpenFromFile(sGdb, 0)
        Dim doc As IMxDocument = New MxDocument()

        Dim lyr As ILayer = MiscUtil.AddRasterCatalogByName(doc, ws, "DepthTiles", True)

        Assert.NotNull(lyr)
        Assert.Same(lyr, doc.FocusMap.Layer(0))
    End Sub

    <Fact>
    Public Sub PolygonToMultiPatchLeavesTheTinOutOfEditModeWhenThePolygonMissesIt()
        ' The plane z = x over 0..10, not in edit mode.
        Dim tin As Tin = MakeTin(0, 0, 0, 10, 0, 10, 10, 10, 10, 0, 10, 0)
        tin.StopEditing(True)

        Assert.Null(tinUtil.PolygonToMultiPatch(Ring(50, 50, 50, 60, 60, 60, 60, 50), tin))

        Assert.False(tin.IsInEditMode)
        Assert.NotNull(tinUtil.PolygonToMultiPatch(Ring(2, 2, 2, 6, 6, 6, 6, 2), tin))
    End Sub

    <Fact>
    Public Sub CheckTinLegendZRangeRelabelsTheClassItWidens()
        Dim ramp As New TinElevationRenderer
        Dim fmt As ESRI.ArcGIS.esriSystem.INumberFormat = CType(ramp, IClassBreaksUIProperties).NumberFormat
        Dim range As Func(Of Double, Double, String) = Function(a, b) fmt.ValueToString(a) & " - " & fmt.ValueToString(b)
        ramp.BreakCount = 3
        For i As Integer = 0 To 2
            ramp.LowBreak(i) = 10 * i : ramp.Break(i) = 10 * (i + 1) : ramp.Label(i) = range(10 * i, 10 * (i + 1))
        Next
        Dim layer As ITinLayer = New TinLayer
        layer.AddRenderer(ramp)

        Assert.True(tinUtil.CheckTinLegendZRange(layer, -5))
        Assert.Equal({range(-5, 10), range(10, 20), range(20, 30)}, {ramp.Label(0), ramp.Label(1), ramp.Label(2)})
        Assert.True(tinUtil.CheckTinLegendZRange(layer, 40))
        Assert.Equal({range(-5, 10), range(10, 20), range(20, 40)}, {ramp.Label(0), ramp.Label(1), ramp.Label(2)})
    End Sub
End Class
