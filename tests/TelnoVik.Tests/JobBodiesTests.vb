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
''' The jobs of issue 12 that run without a window: TIN triangles selected in a storage area, a TIN
''' turned into a raster, the temporary rasters deleted, the classic RAS import and the XS
''' profiles updated from bathymetry points.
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
        CType(tin, ITinEdit).InitNew(env)
        Dim pts As IPointCollection = New Multipoint
        CType(pts, IZAware).ZAware = True
        For i As Integer = 0 To xyz.Length - 1 Step 3
            pts.AddPoint(Pt(xyz(i), xyz(i + 1), xyz(i + 2)))
        Next
        CType(tin, ITinEdit).AddShapeZ(pts, esriTinSurfaceType.esriTinMassPoint, 0)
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
    Public Sub SelectTrianglesInPolySelectsTheTrianglesWithinTheStorageArea()
        ' A square split at its centre into four triangles; the area covers the bottom one.
        Dim tin As Tin = MakeTin(0, 0, 0, 10, 0, 0, 10, 10, 10, 0, 10, 10, 5, 5, 5)
        Dim area As IPolygon = Ring(-1, -1, 11, -1, 5, 5.5)
        GetType(clsMGeomSAElevVolume).GetMethod("SelectTrianglesInPoly", BindingFlags.NonPublic Or BindingFlags.Instance) _
            .Invoke(New clsMGeomSAElevVolume(), New Object() {tin, area})

        Dim sel As ITinSelection = tin
        Assert.Equal(1, sel.SelectedElementCount(esriTinElementType.esriTinTriangle))
        Dim tri As ITinTriangle = New TinTriangle
        For i As Integer = 0 To tin.TriangleCount - 1
            If sel.IsSelected(i, esriTinElementType.esriTinTriangle) Then
                tin.QueryTriangle(i, tri)
                Dim c As IPoint = New Point
                tri.QueryCentroid(c)
                Assert.True(c.Y < 2.5, "the selected triangle is the bottom one")
            End If
        Next
    End Sub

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

    <Fact>
    Public Sub DeleteTempRastersRemovesTheRastersNamedForPublishing()
        Dim sTemp As String = Path.GetTempPath()
        Dim sDoomed As String = MiscUtil.g_sRasterPrefix & Guid.NewGuid().ToString("N")
        Dim sKept As String = "kept" & Guid.NewGuid().ToString("N")
        For Each sName As String In {sDoomed, sKept}
            File.WriteAllText(Path.Combine(sTemp, sName & ".hdr"), "ncols 1" & vbLf & "nrows 1" & vbLf & "xllcorner 0" & vbLf & "yllcorner 0" & vbLf &
                              "cellsize 1" & vbLf & "NODATA_value -9999" & vbLf & "byteorder LSBFIRST" & vbLf)
            File.WriteAllBytes(Path.Combine(sTemp, sName & ".flt"), BitConverter.GetBytes(1.0F))
        Next

        MiscUtil.DeleteTempRasters()

        Assert.False(File.Exists(Path.Combine(sTemp, sDoomed & ".flt")))
        Assert.True(File.Exists(Path.Combine(sTemp, sKept & ".flt")))
        File.Delete(Path.Combine(sTemp, sKept & ".flt"))
        File.Delete(Path.Combine(sTemp, sKept & ".hdr"))
    End Sub

    <Fact>
    Public Sub DoGenericImportReadsTheRasExportIntoTheAnalysisGeodatabase()
        Dim sDir As String = NewDir()
        Dim sXml As String = Path.Combine(sDir, "run.RASexport.xml")
        File.WriteAllText(sXml,
            "<RAS2GIS><Header><Units>METRIC</Units><SpatialExtent XMin=""0"" YMin=""0"" XMax=""100"" YMax=""100"" />" &
            "<Profiles><Profile ProfileID=""P1"" Alias=""10 yr"" /></Profiles></Header>" &
            "<StreamNetwork><Reach StreamID=""Creek"" ReachID=""Upper""><CenterLine><Point X=""50"" Y=""0"" /><Point X=""50"" Y=""100"" /></CenterLine></Reach></StreamNetwork>" &
            "<CrossSections>" &
            "<CrossSection StreamID=""Creek"" ReachID=""Upper"" Station=""900""><CutLine><Point X=""0"" Y=""80"" /><Point X=""100"" Y=""80"" /></CutLine>" &
            "<WaterElevations><WaterElevation ProfileID=""P1"" Value=""101.5"" /></WaterElevations></CrossSection>" &
            "<CrossSection StreamID=""Creek"" ReachID=""Upper"" Station=""800""><CutLine><Point X=""0"" Y=""20"" /><Point X=""100"" Y=""20"" /></CutLine>" &
            "<WaterElevations><WaterElevation ProfileID=""P1"" Value=""100.5"" /></WaterElevations></CrossSection>" &
            "</CrossSections></RAS2GIS>")
        GeoRasNetConfig.g_sOutDirFullName = sDir & Path.DirectorySeparatorChar
        GeoRasNetConfig.g_sGDBShortName = "Run1.gdb"
        GeoRasNetConfig.g_sRASOFileFullName = sXml

        MiscUtil.DoGenericImport()

        Dim fws As IFeatureWorkspace = MiscUtil.GetGeodatabase(GeoRasNetConfig.g_sGDBShortName, False, GeoRasNetConfig.g_sOutDirFullName)
        Assert.NotNull(fws)
        Dim xs As IFeatureClass = fws.OpenFeatureClass("XSCutlines")
        Assert.Equal(2, xs.FeatureCount(Nothing))
        Assert.Equal("RasResults", xs.FeatureDataset.Name)
        Assert.Equal(2, fws.OpenTable("WaterElevationsByXSection").RowCount(Nothing))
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

    <Fact>
    Public Sub UpdateXSElevWkPutsTheBathymetryInTheChannelBetweenTheBankLines()
        Dim ws As IFeatureWorkspace = New ShapefileWorkspaceFactory().OpenFromFile(NewDir(), 0)
        ' A flat profile at 10 along y = 0 from x = 0 to 100, banks crossing at x = 35 and 65.
        Dim profiles As IFeatureClass = NewFC(ws, "Profiles", esriGeometryType.esriGeometryPolyline, True)
        AddFeature(profiles, Line(0, 0, 10, 100, 0, 10))
        Dim banks As IFeatureClass = NewFC(ws, "Banks", esriGeometryType.esriGeometryPolyline, False)
        AddFeature(banks, Line(35, -10, 0, 35, 10, 0))
        AddFeature(banks, Line(65, -10, 0, 65, 10, 0))
        ' Bathymetry: two soundings in the channel near the line, one outside the channel, one beyond the tolerance.
        Dim bathy As IFeatureClass = NewFC(ws, "Bathy", esriGeometryType.esriGeometryPoint, False, "Elevation")
        AddFeature(bathy, Pt(45, 1), "Elevation", 2)
        AddFeature(bathy, Pt(55, -1), "Elevation", 4)
        AddFeature(bathy, Pt(20, 0.5), "Elevation", 1)
        AddFeature(bathy, Pt(50, 30), "Elevation", -5)
        Dim updated As IFeatureClass = NewFC(ws, "ProfilesUpdated", esriGeometryType.esriGeometryPolyline, True)

        Dim layers As New ApLayers
        AddLayer(layers, "XSCutLines3D", profiles)
        AddLayer(layers, "BathymetryPoints", bathy)
        AddLayer(layers, "BankLines", banks)
        AddLayer(layers, "XSCutLines3DUpdated", updated)

        Dim iRet As Integer = New clsMGeomXSUpdateElev().UpdateXSElevWk(New ApProgworkMgr(), layers, "Update XS Profiles", "Elevation",
                                                                        True, True, "Channel", 5, False)

        Assert.Equal(0, iRet)
        Assert.Equal(1, updated.FeatureCount(Nothing))
        Assert.Equal({"0,0,10", "35,0,10", "45,0,2", "55,0,4", "65,0,10", "100,0,10"}, Vertices(updated))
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

        Using boxes As New Dialogs()
            Assert.Equal(0, cmd.ClipGRIDWp(1, app))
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

    Private Shared Function XY(ByVal x As Double, ByVal y As Double) As String
        Return String.Format(Globalization.CultureInfo.InvariantCulture, "{0:0.00},{1:0.00}", x, y)
    End Function

    <Fact>
    Public Sub PublishLayersWritesAKmzOfEachLayerWithItsFeaturesCoordinates()
        Dim sDir As String = ExampleHost.CopyExample(NewDir())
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

        ' What the form hands in: the checked layer names and the folder.
        Dim cmd As Object = host.CreateItem("TelnoVik.PublishLayers")
        Dim sOut As String = Path.Combine(sDir, "kmz")
        Directory.CreateDirectory(sOut)
        Using form As New frmLayers()
            Const flags As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Instance
            CType(GetType(frmLayers).GetProperty("txtLocation", flags).GetValue(form), System.Windows.Forms.TextBox).Text = sOut
            cmd.GetType().GetProperty("m_pForm", flags).SetValue(cmd, form)
            cmd.GetType().GetMethod("m_pForm_SelectedLayers", flags).Invoke(cmd, New Object() {New Hashtable From {{0, "BathymetryPoints"}, {1, "River"}, {2, "StorArea"}, {3, "LandUse"}, {4, "Terrain"}}})
        End Using

        ' The coordinates of each layer's KML are its features' vertices (the example has no projection).
        For Each sLayer As String In {"BathymetryPoints", "River", "StorArea", "LandUse"}
            Dim want As New List(Of String)
            Dim cur As IFeatureCursor = CType(layers(sLayer), IFeatureLayer).FeatureClass.Search(Nothing, False)
            Dim feat As IFeature = cur.NextFeature()
            While feat IsNot Nothing
                Dim pts As IPointCollection = If(TypeOf feat.Shape Is IPoint, Nothing, CType(feat.Shape, IPointCollection))
                If pts Is Nothing Then want.Add(XY(CType(feat.Shape, IPoint).X, CType(feat.Shape, IPoint).Y))
                For k As Integer = 0 To If(pts Is Nothing, -1, pts.PointCount - 1)
                    want.Add(XY(pts.Point(k).X, pts.Point(k).Y))
                Next
                feat = cur.NextFeature()
            End While
            Dim kml As XDocument = KmzEntry(Path.Combine(sOut, sLayer & ".kmz"), sLayer & ".kml", Function(st) XDocument.Load(st))
            Dim got As List(Of String) = kml.Descendants().Where(Function(e) e.Name.LocalName = "coordinates") _
                .SelectMany(Function(e) e.Value.Split({" "c, vbLf(0), vbCr(0), vbTab(0)}, StringSplitOptions.RemoveEmptyEntries)) _
                .Select(Function(t) t.Split({","c}, StringSplitOptions.RemoveEmptyEntries)) _
                .Select(Function(v) XY(Double.Parse(v(0), Globalization.CultureInfo.InvariantCulture), Double.Parse(v(1), Globalization.CultureInfo.InvariantCulture))).ToList()
            Assert.NotEmpty(want)
            Assert.Equal(want.OrderBy(Function(t) t), got.OrderBy(Function(t) t))
            If sLayer = "LandUse" Then
                ' One placemark per class, outlined in opaque black (aabbggrr).
                Assert.Equal({"n0", "n1"}, kml.Descendants().Where(Function(e) e.Name.LocalName = "Placemark").Select(Function(e) e.Elements().First().Value))
                Assert.All(kml.Descendants().Where(Function(e) e.Name.LocalName = "LineStyle"), Sub(e) Assert.Equal("FF000000", e.Elements().First().Value))
            End If
        Next

        ' The raster: an image of it laid over its extent.
        Dim kmlT As XDocument = KmzEntry(Path.Combine(sOut, "Terrain.kmz"), "Terrain.kml", Function(st) XDocument.Load(st))
        Dim ext As IEnvelope = CType(layers("Terrain"), IGeoDataset).Extent
        Assert.Equal({ext.YMax, ext.YMin, ext.XMax, ext.XMin}, kmlT.Descendants().Where(Function(e) e.Name.LocalName = "LatLonBox").Elements().Select(Function(e) CDbl(e.Value)))
        Dim opaque As Integer = KmzEntry(Path.Combine(sOut, "Terrain.kmz"), "Terrain.bmp",
            Function(st)
                Using bmp As New System.Drawing.Bitmap(st)
                    Return Enumerable.Range(0, bmp.Width).Count(Function(x) bmp.GetPixel(x, bmp.Height \ 2).A = 255)
                End Using
            End Function)
        Assert.True(opaque > 0, "the terrain is drawn in the image")
    End Sub
End Class
