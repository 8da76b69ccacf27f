Imports System.IO
Imports Path = System.IO.Path
Imports System.Reflection
Imports System.Xml
Imports Xunit
Imports ESRI.APWR.ApFramework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports TelnoVik

''' <summary>
''' The jobs of the "RAS Mapping" menu, each through its command's own work method, on the mapping
''' example shipped with the host (the RAS export of 003's example over the terrain of the host's
''' example), in a copy made for each test.
''' </summary>
<Collection("TelnoVik shared state")>
Public Class MappingJobsTests

    ''' <summary>A copy of the example in a new folder.</summary>
    Private Shared Function CopyExample() As String
        ' Each call gets a folder with a new GUID in its name, so no two tests share example
        ' files, and edits one test makes to a copy never reach another.
        Return ExampleHost.CopyExample(Path.Combine(Path.GetTempPath(), "telnovik-map-" & Guid.NewGuid().ToString("N")))
    End Function

    ''' <summary>
    ''' Finds a public or non-public instance method by name and calls it with the given arguments
    ''' in order. If no method has that name, GetMethod returns Nothing and the call fails with a
    ''' NullReferenceException. An exception thrown inside the target arrives wrapped in a
    ''' TargetInvocationException.
    ''' </summary>
    Private Shared Function Invoke(ByVal target As Object, ByVal sMethod As String, ParamArray args() As Object) As Object
        Return target.GetType().GetMethod(sMethod, BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance).Invoke(target, args)
    End Function

    ''' <summary>A member the project keeps Friend or Private (field or WithEvents property).</summary>
    Private Shared Function Member(Of T)(ByVal target As Object, ByVal sName As String) As T
        ' The property lookup runs before the field lookup, so a member that exists as both is
        ' read as the property. If neither exists, GetField returns Nothing and the read throws.
        ' The value must convert to T.
        Const flags As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance
        Dim p As PropertyInfo = target.GetType().GetProperty(sName, flags)
        If p IsNot Nothing Then Return CType(p.GetValue(target), T)
        Return CType(target.GetType().GetField(sName, flags).GetValue(target), T)
    End Function

    ''' <summary>
    ''' Layer Setup's work for a new analysis "Run1" over the example terrain grid, its TIN, or (given
    ''' the host whose TerrainTiles hold the tiles) the terrain tiles.
    ''' </summary>
    Private Shared Function SetUp(ByVal sDir As String, Optional ByVal bTin As Boolean = False, Optional ByVal tiled As ArcMapHost.ExtensionHost = Nothing) As ArcMapHost.ExtensionHost
        ' Passing the host that Tiled already started on this folder reuses it. Without it, a new
        ' host is started on sDir.
        Dim host As ArcMapHost.ExtensionHost = If(tiled, ExampleHost.StartHost(sDir))
        ' The TerrainTiles path is given only on tiled terrain. On a grid or TIN it stays empty,
        ' and the terrain path below carries the surface instead.
        Dim sTiles As String = If(tiled Is Nothing, "", Path.Combine(sDir, "example.gdb", "Layers", "TerrainTiles"))
        ' The command is made through the host rather than with New, so it is built as the menu
        ' would build it.
        Dim cmd As Object = host.CreateItem("TelnoVik.clsMFloodLayerSetup")
        Dim form As New frmPostSetup()
        ' The form is never shown. Its cell size box is filled in code because the handler reads
        ' the form through m_pFrmPostSetup as well as through its arguments.
        Member(Of System.Windows.Forms.Control)(form, "txtCellSize").Text = "10"
        cmd.GetType().GetProperty("m_pFrmPostSetup", BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(cmd, form)
        ' Calls the form's event handler directly with the values a filled-in form would hand
        ' over. The analysis is "Run1", with geodatabase "Run1.gdb", feature dataset "RasResults",
        ' output folder sDir\Run1 and cell size 10. The terrain path is empty when tiled, and the
        ' tiles path is empty otherwise.
        Invoke(cmd, "m_pFrmPostSetup_UpdatePSetupVars", False, True, "Run1", Path.Combine(sDir, "Creek.RASexport.xml"), bTin,
               If(tiled Is Nothing, Path.Combine(sDir, If(bTin, "TerrainTIN", "Terrain")), ""), "Run1.gdb", "RasResults", Path.Combine(sDir, "Run1"), 10.0, sTiles, tiled IsNot Nothing)
        Return host
    End Function

    <Fact>
    Public Sub LayerSetupTakesTheCellSizeOfATypedGridWhenGridIsChosen()
        Dim sDir As String = CopyExample()
        ' The host's return value is not needed. Starting it makes the example's layers available
        ' before the form opens.
        ExampleHost.StartHost(sDir)
        Using form As New frmPostSetup()
            ' The form is shown so that its controls are created. PerformClick raises Click only
            ' on a control that can be selected, and a control on a form that was never shown
            ' cannot be.
            form.Show()
            ' TIN is chosen first, then the grid path is typed. Switching back to the grid option
            ' is the step under test: it must read the cell size from the typed path rather than
            ' keep the box's earlier text.
            Member(Of System.Windows.Forms.RadioButton)(form, "optTIN").Checked = True
            Member(Of System.Windows.Forms.Control)(form, "txtTINName").Text = Path.Combine(sDir, "Terrain")
            Member(Of System.Windows.Forms.RadioButton)(form, "optDEM").PerformClick()
            Assert.Equal("10", Member(Of System.Windows.Forms.Control)(form, "txtCellSize").Text)
        End Using
    End Sub

    <Fact>
    Public Sub LayerSetupRecordsANewAnalysisAndCopiesTheResultSettings()
        Dim sDir As String = CopyExample()
        ' Message boxes raised inside the block are collected in Texts instead of waiting for a
        ' click. The texts are joined into the failure message so that an unexpected box is shown.
        Using boxes As New Dialogs(closeWindows:=True)
            SetUp(sDir)
            Assert.True(boxes.Texts.Count = 0, String.Join(vbLf, boxes.Texts))
        End Using
        ' The recorded output folder ends in a backslash, so the expected value adds one to the
        ' path handed in.
        Assert.Equal(Path.Combine(sDir, "Run1") & "\", GeoRasNetConfig.g_sOutDirFullName)
        Assert.Equal("Run1", GeoRasNetConfig.g_sAnalysisName)
        Assert.Equal(10.0, GeoRasNetConfig.g_cellSize)
        Dim rasOut As New XmlDocument()
        ' Layer Setup writes RasOutParms.xml into the new output folder. Its FeatureDataset Name
        ' must be the "RasResults" passed to the handler.
        rasOut.Load(Path.Combine(sDir, "Run1", "RasOutParms.xml"))
        Assert.Equal("RasResults", rasOut.SelectSingleNode("//FeatureDataset/@Name").Value)
        ' The analysis is recorded in the program configuration under RASPostProcessSetup/Analyses
        ' and found here by its Name attribute.
        Dim analysis As XmlNode = ApConfigWork.pApProgMgr.GetFunctionParamNode(ApConfig.ConfigNodeName(""), "RASPostProcessSetup", "Analyses", "", "") _
            .SelectSingleNode("Analysis[@Name='Run1']")
        Assert.NotNull(analysis)
        Assert.Equal("Run1.gdb", analysis.SelectSingleNode("MDBFileName").InnerText)
    End Sub

    ''' <summary>Import RAS Data's work (the XML import unless classic) after Layer Setup, on the focus map.</summary>
    Private Shared Function Import(ByVal host As ArcMapHost.ExtensionHost, Optional ByVal bClassic As Boolean = False) As Object
        ' The XML form chooses between the classic and the XML import by its radClassic button.
        ' m_form is set as a property but m_pMap as a field, because the two members are declared
        ' differently.
        Dim cmd As Object = host.CreateItem("TelnoVik.clsMFloodReadRAS")
        Dim form As New frmXMLImport()
        Member(Of System.Windows.Forms.RadioButton)(form, "radClassic").Checked = bClassic
        cmd.GetType().GetProperty("m_form", BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(cmd, form)
        cmd.GetType().GetField("m_pMap", BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(cmd, host.Document.FocusMap)
        ' The import handler takes no arguments and reads everything from the form, the map and
        ' the globals set by Layer Setup. The command is returned so that callers can inspect its
        ' form afterwards.
        Invoke(cmd, "m_form_ImportRASData_Event")
        Return cmd
    End Function

    Private Shared Function Gdb() As IFeatureWorkspace
        ' The geodatabase is reopened on every call from the current globals. After Copy Analysis
        ' it therefore opens the new analysis's geodatabase, not Run1's.
        Return MiscUtil.GetGeodatabase(GeoRasNetConfig.g_sGDBShortName, False, GeoRasNetConfig.g_sOutDirFullName)
    End Function

    <Fact>
    Public Sub ImportRasDataBringsTheExportIntoRasResultsWithValueAndBankPoints()
        Dim sDir As String = CopyExample()
        Dim host As ArcMapHost.ExtensionHost
        Using boxes As New Dialogs(closeWindows:=True)
            host = SetUp(sDir)
            Import(host)
            ' The XML import ends with exactly one message box, its success report.
            Assert.True(boxes.Texts.Count = 1 AndAlso boxes.Texts(0).Contains("successfully"), String.Join(vbLf, boxes.Texts))
        End Using
        ' The result tables are in the analysis map, the stream power table among them.
        Dim tables As IStandaloneTableCollection = CType(ApConfigWork.pApProgMgr.pUtils.GetMapByName(host.Document, "Run1"), IStandaloneTableCollection)
        Dim names As New List(Of String)
        For i As Integer = 0 To tables.StandaloneTableCount - 1
            names.Add(tables.StandaloneTable(i).Name)
        Next
        Assert.Contains("StreamPowerData", names)
        Assert.Equal("StreamPowerData", CType(GeoRasNetConfig.g_pPowerTable, IDataset).Name)
        Dim xs As IFeatureClass = Gdb().OpenFeatureClass("XSCutlines")
        Assert.Equal(6, xs.FeatureCount(Nothing))
        Dim f As IFeature = xs.GetFeature(1)
        ' On feature 1, the P2 water surface lies more than 0.5 above P1.
        Assert.True(CDbl(f.Value(xs.FindField("P2"))) > CDbl(f.Value(xs.FindField("P1"))) + 0.5)
        Dim vel As IFeatureClass = Gdb().OpenFeatureClass("Velocities")
        ' The count is 6 cross sections × 7 points × 2 profiles = 84 velocity points.
        Assert.Equal(6 * 7 * 2, vel.FeatureCount(Nothing))
        Dim qf As IQueryFilter = New QueryFilter With {.WhereClause = "Profile = 'P1' AND ProfileM = 900 AND AlongF = 0.5"}
        ' The query picks profile P1, station 900 and fraction 0.5 along the section. The velocity
        ' there must be 1.6, compared to 6 decimals.
        Assert.Equal(1.6, CDbl(vel.Search(qf, False).NextFeature().Value(vel.FindField("Velocity"))), 6)
        For Each sPoints As String In {"IceThickness", "Stress", "Power"}
            ' Ice, stress and power each hold 6 cross sections × 3 points × 2 profiles = 36
            ' points.
            Assert.Equal(6 * 3 * 2, Gdb().OpenFeatureClass(sPoints).FeatureCount(Nothing))
        Next
        ' The 12 bank points are two per cross section for the 6 cross sections.
        Assert.Equal(12, Gdb().OpenFeatureClass("BankPoints").FeatureCount(Nothing))
    End Sub

    <Fact>
    Public Sub ImportRasDataUnderACommaCultureReadsTheExtentAndPlacesThePointsOfAFractionalStation()
        Dim sDir As String = CopyExample()
        Dim sXml As String = Path.Combine(sDir, "Creek.RASexport.xml")
        ' The edit gives the extent and one station fractional values. Under a comma culture, a
        ' text-to-number conversion that follows the thread culture would misread them.
        File.WriteAllText(sXml, File.ReadAllText(sXml).Replace("XMin=""1000""", "XMin=""999.5""").Replace("Station=""900""", "Station=""900.5"""))
        Dim culture As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        Dim form As frmXMLImport
        Using New Dialogs(closeWindows:=True)
            Dim host As ArcMapHost.ExtensionHost = SetUp(sDir)
            Try
                Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
                ' Only the import runs under de-DE, and the Finally block restores the culture
                ' even if the import throws. The form is kept so that its message grid can be read
                ' once the dialogs are gone.
                form = Member(Of frmXMLImport)(Import(host), "m_form")
            Finally
                Threading.Thread.CurrentThread.CurrentCulture = culture
            End Try
        End Using
        ' Every row's third cell is searched for "outside". A station misread under the comma
        ' culture would put its points outside the extent and add such a row.
        Assert.DoesNotContain(form.GxDEMsgsDGV.Rows.Cast(Of System.Windows.Forms.DataGridViewRow)(), Function(r) InStr(CStr(r.Cells(2).Value), "outside") > 0)
        Assert.Equal(6 * 7 * 2, Gdb().OpenFeatureClass("Velocities").FeatureCount(Nothing))
    End Sub

    <Fact>
    Public Sub ReadRasDataOnANewCommandImportsThroughTheApplicationGiven()
        Dim sDir As String = CopyExample()
        Using boxes As New Dialogs(closeWindows:=True)
            Dim host As ArcMapHost.ExtensionHost = SetUp(sDir)
            ' This command is made with New and never receives OnCreate, so ReadRASData must work
            ' from the application passed to it. It should raise no message box.
            Call New clsMFloodReadRAS().ReadRASData(host.Application)
            Assert.True(boxes.Texts.Count = 0, String.Join(vbLf, boxes.Texts))
        End Using
        Assert.Equal(6 * 7 * 2, Gdb().OpenFeatureClass("Velocities").FeatureCount(Nothing))
    End Sub

    ''' <summary>The command of this ProgID clicked (its work asks for the profiles), message boxes answered.</summary>
    Private Shared Function Click(ByVal host As ArcMapHost.ExtensionHost, ByVal sProgId As String,
                                  Optional ByVal dialog As Type = Nothing, Optional ByVal answer As Action(Of System.Windows.Forms.Form) = Nothing) As List(Of String)
        ' The answer, if given, is registered under the form's type name before the click, so the
        ' modal dialog the command opens is filled in and confirmed. Texts holds every message box
        ' raised by the click.
        Using boxes As New Dialogs(closeWindows:=True)
            If dialog IsNot Nothing Then boxes.Answer(dialog.Name, answer)
            CType(host.CreateItem(sProgId), ESRI.ArcGIS.SystemUI.ICommand).OnClick()
            Return boxes.Texts
        End Using
    End Function

    ''' <summary>
    ''' The host on a copy of the example, its terrain cut by Extract Terrain Tiles into two GRID
    ''' tiles (HydroIDs 1 and 2, west and east of x 1300) in the folder "tiles".
    ''' </summary>
    Private Shared Function Tiled(ByVal sDir As String) As ArcMapHost.ExtensionHost
        ' The TerrainTiles layer of the example starts empty here. The two tiles are drawn before
        ' the extraction runs.
        Dim host As ArcMapHost.ExtensionHost = ExampleHost.StartHost(sDir)
        Dim tiles As IFeatureClass = CType(LayerNamed(host.Document.FocusMap, "TerrainTiles"), IFeatureLayer).FeatureClass
        ' The loop runs twice. It builds rectangles x 1000–1300 and 1300–1600 over y 2000–2400,
        ' and gives the western one HydroID 1.
        For Each x As Double() In {New Double() {1000, 1300}, New Double() {1300, 1600}}
            Dim ring As IPointCollection = New Polygon
            For Each xy As Double() In {New Double() {x(0), 2000}, New Double() {x(0), 2400}, New Double() {x(1), 2400}, New Double() {x(1), 2000}}
                Dim p As IPoint = New Point
                p.PutCoords(xy(0), xy(1))
                ring.AddPoint(p)
            Next
            CType(ring, IPolygon).Close()
            Dim f As IFeature = tiles.CreateFeature()
            f.Shape = CType(ring, IGeometry)
            f.Value(tiles.FindField("HydroID")) = If(x(0) = 1000, 1, 2)
            f.Store()
        Next
        ' Extract Terrain Tiles is clicked, and its dialog is answered with the tile layer, the
        ' terrain grid and the folder sDir\tiles.
        Click(host, "TelnoVik.clsMGeomExtractGridTin", GetType(frmGridTiles),
            Sub(f)
                Member(Of System.Windows.Forms.ComboBox)(f, "cboLocTiles").SelectedItem = "TerrainTiles"
                Member(Of System.Windows.Forms.ComboBox)(f, "cboTerrain").SelectedItem = "Terrain"
                Member(Of System.Windows.Forms.Control)(f, "txtLocation").Text = sDir
                Member(Of System.Windows.Forms.Control)(f, "txtDirName").Text = "tiles"
                Member(Of System.Windows.Forms.Button)(f, "cmdOK").PerformClick()
            End Sub)
        Return host
    End Function

    ''' <summary>Layer Setup and Import RAS Data on a copy of the example (on its terrain tiles if tiled).</summary>
    Private Shared Function Imported(Optional ByVal bTin As Boolean = False, Optional ByVal bTiled As Boolean = False) As ArcMapHost.ExtensionHost
        ' The dialogs cover both setup and import, so the success box of the XML import is
        ' answered. Tiled runs before SetUp because it is an argument.
        Using boxes As New Dialogs(closeWindows:=True)
            Dim sDir As String = CopyExample()
            Dim host As ArcMapHost.ExtensionHost = SetUp(sDir, bTin, If(bTiled, Tiled(sDir), Nothing))
            Import(host)
            Return host
        End Using
    End Function

    <Fact>
    Public Sub WaterSurfaceMakesATinPerProfileAndMarksItProcessed()
        Dim host As ArcMapHost.ExtensionHost = Imported()
        ' As in a new session, the tool reads the analysis geodatabase itself; the import made no StorageAreas class.
        GeoRasNetConfig.g_bImported = False
        Dim msgs As List(Of String)
        Try
            msgs = Click(host, "TelnoVik.clsMFloodWaterSurface")
        Finally
            GeoRasNetConfig.g_bImported = True
        End Try
        Assert.True(msgs.Count = 0, String.Join(vbLf, msgs))
        For Each sProfile As String In {"P1", "P2"}
            Dim tin As ITinAdvanced = New Tin
            ' One TIN per profile is written in the output folder, named "t" followed by the
            ' profile, for example tP1.
            tin.Init(Path.Combine(GeoRasNetConfig.g_sOutDirFullName, "t" & sProfile))
            Assert.True(tin.TriangleCount > 0)
        Next
        Dim profiles As ITable = Gdb().OpenTable("ProfileDefinition")
        ' The water surface step marks each of the 2 profiles with Processed = 1.
        Assert.Equal(2, profiles.RowCount(New QueryFilter With {.WhereClause = "Processed = 1"}))
    End Sub

    <Fact>
    Public Sub WaterSurfaceLeavesTheUsersEditSessionOpen()
        Dim host As ArcMapHost.ExtensionHost = Imported()
        Dim editor As ESRI.ArcGIS.Editor.IEditor = ApConfigWork.Editor
        ' An edit session on the analysis geodatabase is opened only if none is open, since the
        ' editor may be shared with an earlier test.
        If editor.EditState = ESRI.ArcGIS.Editor.esriEditState.esriStateNotEditing Then editor.StartEditing(CType(Gdb(), IWorkspace))
        Click(host, "TelnoVik.clsMFloodWaterSurface")
        Assert.Equal(ESRI.ArcGIS.Editor.esriEditState.esriStateEditing, editor.EditState)
        ' The edits are discarded so that later tests start without an open session.
        editor.StopEditing(False)
    End Sub

    <Theory>
    <InlineData(False)>
    <InlineData(True)>
    Public Sub FloodplainWithGridsGivesDepthGridsAndBoundaries(ByVal bTiled As Boolean)
        Dim host As ArcMapHost.ExtensionHost = Imported(bTiled:=bTiled)
        Click(host, "TelnoVik.clsMFloodWaterSurface")
        Dim msgs As List(Of String) = Click(host, "TelnoVik.clsMFloodGRIDIntersection")
        Assert.True(msgs.Count = 1 AndAlso msgs(0).Contains("completed successfully"), String.Join(vbLf, msgs))
        For Each sProfile As String In {"P1", "P2"}
            ' x 1145 lies in the west tile and x 1445 in the east tile, so on tiled terrain both
            ' tiles are checked.
            Assert.True(Gridded("d" & sProfile, 1145, 2205) > 0.5, "deep in the channel (west tile)")
            Assert.True(Gridded("d" & sProfile, 1445, 2205) > 0.5, "deep in the channel (east tile)")
            ' The point (1145, 2330) lies beyond the floodplain, so its cell must be NoData.
            Assert.Equal(-9999.0F, Gridded("d" & sProfile, 1145, 2330))
            Assert.True(Gdb().OpenFeatureClass("b" & sProfile).FeatureCount(Nothing) > 0)
        Next
    End Sub

    ''' <summary>
    ''' The value at a point of the grid of this name (d&lt;profile&gt;, v&lt;profile&gt;...), or on tiled
    ''' terrain of the items of the raster catalog of this name (one grid a tile), NoData where none holds it.
    ''' </summary>
    Private Shared Function Gridded(ByVal sGrid As String, ByVal x As Double, ByVal y As Double) As Single
        ' A folder named after the grid inside the geodatabase folder means the results were
        ' written as a raster catalog. Its absence means a single grid in the output folder.
        Dim sCatalog As String = Path.Combine(GeoRasNetConfig.g_sOutDirFullName, GeoRasNetConfig.g_sGDBShortName, sGrid)
        If Not Directory.Exists(sCatalog) Then Return Cell(Path.Combine(GeoRasNetConfig.g_sOutDirFullName, sGrid & ".flt"), x, y)
        Dim sItems() As String = Directory.GetFiles(sCatalog, "*.flt")
        Assert.Equal(2, sItems.Length)
        ' A tile that does not hold the point returns NoData (-9999), so Max picks the tile that
        ' does. For x 1145, the east tile's column comes out negative, it gives -9999, and the
        ' west tile's value wins. If neither tile holds the point, the result is -9999.
        Return sItems.Select(Function(sFlt) Cell(sFlt, x, y)).Max()
    End Function

    ''' <summary>The value of a GridFloat grid's cell holding the point (NoData outside the grid).</summary>
    Private Shared Function Cell(ByVal sFlt As String, ByVal x As Double, ByVal y As Double) As Single
        Dim hdr As New Dictionary(Of String, Double)(StringComparer.OrdinalIgnoreCase)
        For Each sLine As String In File.ReadAllLines(Path.ChangeExtension(sFlt, ".hdr"))
            Dim parts() As String = sLine.Split(New Char() {" "c, ChrW(9)}, StringSplitOptions.RemoveEmptyEntries)
            Dim v As Double
            ' Only lines of a key and a number are kept. A line like "byteorder LSBFIRST" has two
            ' parts but does not parse, so it is skipped.
            If parts.Length = 2 AndAlso Double.TryParse(parts(1), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, v) Then hdr(parts(0)) = v
        Next
        ' Columns count from the west edge.
        Dim col As Integer = CInt(Math.Floor((x - hdr("xllcorner")) / hdr("cellsize")))
        ' Rows count from the north, because a GridFloat file stores its top row first. For a 10 ×
        ' 10 grid of unit cells from (0, 0), the point (3.5, 2.5) gives column 3 and row 9 − 2 =
        ' 7.
        Dim row As Integer = CInt(hdr("nrows")) - 1 - CInt(Math.Floor((y - hdr("yllcorner")) / hdr("cellsize")))
        ' A point on or beyond the east or north edge gives an index equal to ncols or nrows and
        ' is treated as outside.
        If col < 0 OrElse col >= hdr("ncols") OrElse row < 0 OrElse row >= hdr("nrows") Then Return CSng(hdr("NODATA_value"))
        ' Each cell is a 4-byte float. The point (3.5, 2.5) in the 10 × 10 grid reads at byte (7 ×
        ' 10 + 3) × 4 = 292.
        Return BitConverter.ToSingle(File.ReadAllBytes(sFlt), (row * CInt(hdr("ncols")) + col) * 4)
    End Function

    ''' <summary>Imported, water surfaces made and floodplains delineated with grids (on terrain tiles if tiled).</summary>
    Private Shared Function Delineated(Optional ByVal bTiled As Boolean = False) As ArcMapHost.ExtensionHost
        ' The messages of these clicks are dropped. Tests that depend on these steps check their
        ' own outputs.
        Dim host As ArcMapHost.ExtensionHost = Imported(bTiled:=bTiled)
        Click(host, "TelnoVik.clsMFloodWaterSurface")
        Click(host, "TelnoVik.clsMFloodGRIDIntersection")
        Return host
    End Function

    <Theory>
    <InlineData(False)>
    <InlineData(True)>
    Public Sub VelocityMappingRunsTheInterpolatorAndAddsTheGrids(ByVal bTiled As Boolean)
        Dim host As ArcMapHost.ExtensionHost = Delineated(bTiled)
        Dim msgs As List(Of String) = Click(host, "TelnoVik.clsMFloodVelInterp")
        Assert.True(msgs.Count = 1 AndAlso msgs(0).Contains("completed successfully"), String.Join(vbLf, msgs))
        ' Cross section 900 of profile P1 (x = 1045): 1.6 at mid-section (y = 2205), dry beyond the floodplain;
        ' on tiled terrain the items of the catalog vP1 (one a tile) hold them, and the east tile is wet too.
        Assert.Equal(1.6, Gridded("vP1", 1045, 2205), 1)
        Assert.Equal(-9999.0F, Gridded("vP1", 1045, 2335))
        ' Profile P2 runs faster than P1 at the same point.
        Assert.True(Gridded("vP2", 1045, 2205) > Gridded("vP1", 1045, 2205))
        Assert.True(Gridded("vP1", 1445, 2205) > 0)
        Dim names As New List(Of String)
        For i As Integer = 0 To host.Document.FocusMap.LayerCount - 1
            names.Add(host.Document.FocusMap.Layer(i).Name)
        Next
        ' The velocity job adds its grids to the focus map. This layer is looked up by the name it
        ' is given there.
        Assert.Contains("v 10 yr", names)
    End Sub

    <Theory>
    <InlineData("TelnoVik.clsMFloodIceInterp", "iP1", 0.3, False)>
    <InlineData("TelnoVik.clsMFloodStressInterp", "sP1", 5.12, False)>
    <InlineData("TelnoVik.clsMFloodPowerInterp", "pP1", 8.192, False)>
    <InlineData("TelnoVik.clsMFloodIceInterp", "iP1", 0.3, True)>
    <InlineData("TelnoVik.clsMFloodStressInterp", "sP1", 5.12, True)>
    <InlineData("TelnoVik.clsMFloodPowerInterp", "pP1", 8.192, True)>
    Public Sub IceShearAndPowerMappingRunTheInterpolator(ByVal sProgId As String, ByVal sGrid As String, ByVal dMidSection900 As Double, ByVal bTiled As Boolean)
        Dim host As ArcMapHost.ExtensionHost = Delineated(bTiled)
        Dim msgs As List(Of String) = Click(host, sProgId)
        Assert.True(msgs.Count = 1 AndAlso msgs(0).Contains("successfully"), String.Join(vbLf, msgs))
        ' The expected mid-section value comes from the theory row and is compared to 1 decimal.
        ' The same dry and east-tile checks apply as for velocity.
        Assert.Equal(dMidSection900, Gridded(sGrid, 1045, 2205), 1)
        Assert.Equal(-9999.0F, Gridded(sGrid, 1045, 2335))
        Assert.True(Gridded(sGrid, 1445, 2205) > 0)
    End Sub

    <Fact>
    Public Sub FloodplainWithTinsGivesBoundaries()
        Dim host As ArcMapHost.ExtensionHost
        Using boxes As New Dialogs(closeWindows:=True)
            host = SetUp(CopyExample(), True)
            Import(host)
            ' The import over a TIN analysis raises exactly one message box.
            Assert.True(boxes.Texts.Count = 1, String.Join(vbLf, boxes.Texts))
        End Using
        Click(host, "TelnoVik.clsMFloodWaterSurface")
        Dim msgs As List(Of String) = Click(host, "TelnoVik.clsMFloodTINIntersection")
        Assert.True(msgs.Count = 1 AndAlso msgs(0).Contains("successfully"), String.Join(vbLf, msgs))
        For Each sProfile As String In {"P1", "P2"}
            Dim fc As IFeatureClass = Gdb().OpenFeatureClass("b" & sProfile)
            Assert.True(fc.FeatureCount(Nothing) > 0)
            ' Every boundary feature carries CODE 1.
            Assert.Equal(0, fc.FeatureCount(New QueryFilter With {.WhereClause = "CODE <> 1"}))
        Next
        ' The TIN intersection leaves both profiles at Processed = 2, where the water surface step
        ' left them at 1.
        Assert.Equal(2, Gdb().OpenTable("ProfileDefinition").RowCount(New QueryFilter With {.WhereClause = "Processed = 2"}))
    End Sub

    Private Shared Sub SetField(ByVal target As Object, ByVal sName As String, ByVal value As Object)
        ' Only instance fields are found, not properties. Setting m_pMap and m_pMXDoc this way
        ' stands in for what the command would otherwise take from the application.
        target.GetType().GetField(sName, BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(target, value)
    End Sub

    Private Shared Function LayerNamed(ByVal map As IMap, ByVal sName As String) As ILayer
        For i As Integer = 0 To map.LayerCount - 1
            ' The first top-level layer with this exact name is returned, or Nothing if there is
            ' none.
            If map.Layer(i).Name = sName Then Return map.Layer(i)
        Next
        Return Nothing
    End Function

    <Fact>
    Public Sub RasterSymbologyGivesEveryChosenGridTheSourceLayersRenderer()
        Dim host As ArcMapHost.ExtensionHost = Delineated()
        Click(host, "TelnoVik.clsMFloodVelInterp")
        Dim map As IMap = host.Document.FocusMap
        ' The target gets a renderer of its own first, so the assertions can tell it was replaced
        ' rather than left alone.
        CType(LayerNamed(map, "v 100 yr"), IRasterLayer).Renderer = New RasterStretchColorRampRenderer()
        Dim cmd As Object = host.CreateItem("TelnoVik.ApplyRasterSymbology")
        SetField(cmd, "m_pMap", map)
        SetField(cmd, "m_pMXDoc", host.Document)
        ' The form is built in code and never shown. It asks for the existing renderer of "v 10
        ' yr" to be applied to the one grid listed, "v 100 yr".
        Dim form As New frmRenderRaster() With {.NewRasterClassification = False, .SourceRasterLayer = "v 10 yr", .NumOfClasses = 5,
                                                .GridCollection = New Hashtable From {{0, "v 100 yr"}}}
        Using boxes As New Dialogs(closeWindows:=True)
            Assert.True(CBool(Invoke(cmd, "ApplyExistingSymbology", form)), String.Join(vbLf, boxes.Texts))
        End Using
        ' The grid gets a copy of the source layer's renderer, not the source layer's own.
        Dim source As IRasterStretchColorRampRenderer = CType(CType(LayerNamed(map, "v 10 yr"), IRasterLayer).Renderer, IRasterStretchColorRampRenderer)
        Dim target As IRasterStretchColorRampRenderer = CType(CType(LayerNamed(map, "v 100 yr"), IRasterLayer).Renderer, IRasterStretchColorRampRenderer)
        ' A shared renderer object would tie the two layers' symbology together, which is why the
        ' renderers must be different objects.
        Assert.NotSame(source, target)
        ' The copied ramp's first colour must still equal the source's.
        Assert.Equal(source.ColorRamp.Color(0).RGB, target.ColorRamp.Color(0).RGB)
    End Sub

    <Fact>
    Public Sub BankPointsAreTheCutLinesBankFractions()
        Dim host As ArcMapHost.ExtensionHost = Imported()
        Dim banks As IFeatureClass = Gdb().OpenFeatureClass("BankPoints")
        ' All bank points are deleted first, so the 12 found afterwards can only come from Create
        ' Banks.
        CType(banks, ITable).DeleteSearchedRows(Nothing)
        Dim msgs As List(Of String) = Click(host, "TelnoVik.clsMFloodCreateBanks")
        Assert.True(msgs.Count = 0, String.Join(vbLf, msgs))
        Assert.Equal(12, banks.FeatureCount(Nothing))
        ' Cross section 900 runs from (1045, 2345) to (1045, 2065): banks at 0.4 and 0.6 of it.
        Dim qf As IQueryFilter = New QueryFilter With {.WhereClause = "BankPosition = 0.4"}
        Dim ys As New List(Of Double)
        Dim cur As IFeatureCursor = banks.Search(qf, False)
        Dim f As IFeature = cur.NextFeature()
        While f IsNot Nothing
            ys.Add(Math.Round(CType(f.Shape, IPoint).Y, 3))
            f = cur.NextFeature()
        End While
        ' The section is 2345 − 2065 = 280 long. A bank at 0.4 lies 112 from its start, at y 2345
        ' − 112 = 2233.
        Assert.Contains(2233.0, ys)
    End Sub

    <Fact>
    Public Sub BankPointsStayWhenTheCutLinesAreEmpty()
        Dim host As ArcMapHost.ExtensionHost = Imported()
        Dim banks As IFeatureClass = Gdb().OpenFeatureClass("BankPoints")
        ' The cut lines are emptied while the bank points are left in place.
        CType(Gdb().OpenFeatureClass("XSCutlines"), ITable).DeleteSearchedRows(Nothing)
        Dim msgs As List(Of String) = Click(host, "TelnoVik.clsMFloodCreateBanks")
        Assert.True(msgs(0).Contains("No features found"), String.Join(vbLf, msgs))
        Assert.Equal(12, banks.FeatureCount(Nothing))
        ' Even on this early return, no edit session is left open.
        Assert.Equal(ESRI.ArcGIS.Editor.esriEditState.esriStateNotEditing, ApConfigWork.Editor.EditState)
    End Sub

    <Fact>
    Public Sub SedimentMappingAndAnimationTellTheyAreNotThere()
        ' Neither job needs an analysis, so the host runs on a plain copy of the example.
        Dim host As ArcMapHost.ExtensionHost = ExampleHost.StartHost(CopyExample())
        Dim msgs As List(Of String) = Click(host, "TelnoVik.clsMFloodSedimentMapping")
        Assert.True(msgs.Count = 1 AndAlso msgs(0).Contains("Sediment Mapping"), String.Join(vbLf, msgs))
        msgs = Click(host, "TelnoVik.CleanTempDirectory")
        Assert.True(msgs.Count = 1 AndAlso msgs(0).Contains("deprecated"), String.Join(vbLf, msgs))
    End Sub

    Private Shared Function AnalysisNames() As List(Of String)
        Dim names As New List(Of String)
        For Each n As XmlNode In ApConfigWork.pApProgMgr.GetFunctionParamNode(ApConfig.ConfigNodeName(""), "RASPostProcessSetup", "Analyses", "", "").ChildNodes
            ' A child node without a Name attribute would make this read throw.
            names.Add(n.Attributes.GetNamedItem("Name").Value)
        Next
        Return names
    End Function

    <Fact>
    Public Sub CopyAnalysisCopiesTheGeodatabaseUnderANewAnalysis()
        Dim host As ArcMapHost.ExtensionHost = Imported()
        ' The trailing backslash is trimmed first, so the parent is the example copy, not Run1.
        ' For example, "C:\t\x\Run1\" becomes "C:\t\x\Run1", whose parent is "C:\t\x", and the new
        ' folder is "C:\t\x\Run2".
        Dim sNewDir As String = Path.Combine(Path.GetDirectoryName(GeoRasNetConfig.g_sOutDirFullName.TrimEnd("\"c)), "Run2")
        Dim msgs As List(Of String) = Click(host, "TelnoVik.clsMFloodCopyAnalysis", GetType(frmCopyAnalysis),
            Sub(f)
                Member(Of System.Windows.Forms.ComboBox)(f, "comboAnalysis").SelectedItem = "Run1"
                Member(Of System.Windows.Forms.Control)(f, "txtNewAnalysisDesc").Text = "Run2"
                Member(Of System.Windows.Forms.Control)(f, "txtOutDirName").Text = sNewDir
                Member(Of System.Windows.Forms.Control)(f, "txtGDBName").Text = "Run2.gdb"
                Member(Of System.Windows.Forms.Button)(f, "cmdOK").PerformClick()
            End Sub)
        Assert.True(msgs.Count = 1 AndAlso msgs(0).Contains("Analysis files copied"), String.Join(vbLf, msgs))
        Assert.Contains("Run2", AnalysisNames())
        ' The copy becomes the selected analysis in the configuration and in the globals. Gdb()
        ' then opens Run2's geodatabase, which must hold the 6 copied cut lines.
        Assert.Equal("Run2", ApConfigWork.pApProgMgr.GetFunctionParam(ApConfig.ConfigNodeName(""), "RASPostProcessSetup", "SelectedAnalysis"))
        Assert.Equal("Run2", GeoRasNetConfig.g_sAnalysisName)
        Assert.Equal(6, Gdb().OpenFeatureClass("XSCutlines").FeatureCount(Nothing))
        Assert.StartsWith(sNewDir, GeoRasNetConfig.g_sOutDirFullName)
    End Sub

    <Fact>
    Public Sub RemoveAnalysisDropsTheAnalysisAndItsMap()
        Dim host As ArcMapHost.ExtensionHost = Imported()
        Dim msgs As List(Of String) = Click(host, "TelnoVik.clsMFlooddUtilRemoveAnalysis", GetType(frmRemoveAnalysis),
            Sub(f)
                Dim lst As System.Windows.Forms.CheckedListBox = Member(Of System.Windows.Forms.CheckedListBox)(f, "lstAnalysis")
                ' Run1 is found by its text among the listed analyses and checked before OK.
                lst.SetItemChecked(lst.Items.IndexOf("Run1"), True)
                Member(Of System.Windows.Forms.Button)(f, "cmdOK").PerformClick()
            End Sub)
        Assert.True(msgs.Count = 0, String.Join(vbLf, msgs))
        Assert.DoesNotContain("Run1", AnalysisNames())
        For i As Integer = 0 To host.Document.Maps.Count - 1
            ' The analysis's map must be removed from the document along with its configuration
            ' entry.
            Assert.NotEqual("Run1", host.Document.Maps.Item(i).Name)
        Next
    End Sub

    <Fact>
    Public Sub ClassicImportBringsTheExportIntoTheAnalysis()
        Dim host As ArcMapHost.ExtensionHost
        Using boxes As New Dialogs(closeWindows:=True)
            host = SetUp(CopyExample())
            Import(host, True)
            ' The classic import raises no message box, unlike the XML import's one success
            ' message.
            Assert.True(boxes.Texts.Count = 0, String.Join(vbLf, boxes.Texts))
        End Using
        Dim xs As IFeatureClass = Gdb().OpenFeatureClass("XSCutlines")
        Assert.Equal(6, xs.FeatureCount(Nothing))
        Dim f As IFeature = xs.GetFeature(1)
        Assert.True(CDbl(f.Value(xs.FindField("P2"))) > CDbl(f.Value(xs.FindField("P1"))) + 0.5)
        Assert.Equal(12, Gdb().OpenFeatureClass("BankPoints").FeatureCount(Nothing))
        ' The water surface step runs on the classic import's results without any message.
        Dim msgs As List(Of String) = Click(host, "TelnoVik.clsMFloodWaterSurface")
        Assert.True(msgs.Count = 0, String.Join(vbLf, msgs))
    End Sub

    <Fact>
    Public Sub FloodplainWithGridsRunAgainGivesTheDepthGridANewName()
        Dim host As ArcMapHost.ExtensionHost = Delineated()
        Dim msgs As List(Of String) = Click(host, "TelnoVik.clsMFloodGRIDIntersection")
        Assert.True(msgs.Count = 1 AndAlso msgs(0).Contains("completed successfully"), String.Join(vbLf, msgs))
        ' The second run keeps the first depth grid dP1 and writes the new one as dP11.
        Assert.True(Gridded("dP11", 1145, 2205) > 0.5)
        Dim n As Integer = 0
        For i As Integer = 0 To host.Document.FocusMap.LayerCount - 1
            If host.Document.FocusMap.Layer(i).Name = "d 10 yr" Then n += 1
        Next
        ' The map still shows a single "d 10 yr" layer rather than a second copy.
        Assert.Equal(1, n)
    End Sub

    <Fact>
    Public Sub RasterSymbologyNewClassificationTakesItsBreaksFromTheGrids()
        Dim host As ArcMapHost.ExtensionHost = Delineated()
        Dim msgs As List(Of String) = Click(host, "TelnoVik.ApplyRasterSymbology", GetType(frmRenderRaster),
            Sub(f)
                Member(Of System.Windows.Forms.RadioButton)(f, "radNewSymbology").Checked = True
                Member(Of System.Windows.Forms.Control)(f, "txtNumClasses").Text = "4"
                Member(Of System.Windows.Forms.Button)(f, "cmdOK").PerformClick()
            End Sub)
        Assert.True(msgs.Count = 0, String.Join(vbLf, msgs))
        ' Each grid gets its own copy of the renderer, which takes its breaks from that grid.
        Dim map As IMap = host.Document.FocusMap
        Dim depth As IRasterLayer = CType(LayerNamed(map, "d 10 yr"), IRasterLayer)
        Dim ren As IRasterClassifyColorRampRenderer = CType(depth.Renderer, IRasterClassifyColorRampRenderer)
        Dim stats As IRasterStatistics = CType(depth.Raster, ESRI.ArcGIS.DataSourcesRaster.IRasterBandCollection).Item(0).Statistics
        ' ClassCount 4 means five breaks, Break(0) to Break(4). The outer breaks must match the
        ' grid's minimum and maximum to 3 decimals.
        Assert.Equal(4, ren.ClassCount)
        Assert.Equal(stats.Minimum, ren.Break(0), 3)
        Assert.Equal(stats.Maximum, ren.Break(4), 3)
        Assert.True(ren.Break(1) > ren.Break(0) AndAlso ren.Break(3) > ren.Break(1) AndAlso ren.Break(4) > ren.Break(3))
    End Sub

    <Fact>
    Public Sub StorageAreaJobsRemoveTheTemporaryRasters()
        ' Floodplain delineation leaves its unnamed results (sa_out<n>) in the analysis folder; the example's layers are added for the storage area jobs.
        Dim host As ArcMapHost.ExtensionHost = Delineated()
        Dim sOut As String = GeoRasNetConfig.g_sOutDirFullName
        ' The example geodatabase sits one level above the analysis folder.
        host.AddData(Path.Combine(sOut, "..", "example.gdb"))
        ' The temporary results must exist before the jobs run, or the final checks would pass
        ' without anything being removed.
        Assert.NotEmpty(Directory.GetFiles(sOut, "sa_out*.flt"))
        ' Elevation-Volume on the terrain grid extracts each storage area's cells to a grid sa<n> in the temporary folder.
        Dim msgs As New List(Of String)
        For Each sJob As String In {"TelnoVik.clsMGeomSAElevRange", "TelnoVik.clsMGeomSAElevVolume"}
            msgs.AddRange(Click(host, sJob, GetType(ApForm),
                Sub(f)
                    ' Each job's form is answered with the terrain grid in its second input box.
                    ' OK is found by a search through all nested controls.
                    CType(f, ApForm).CboInputs(1).SelectedItem = "Terrain"
                    CType(f.Controls.Find("cmdOK", True).First(), System.Windows.Forms.Button).PerformClick()
                End Sub))
        Next
        Assert.True(msgs.Count = 2 AndAlso msgs.All(Function(t) t.Contains("successfully")), String.Join(vbLf, msgs))
        ' No sa<n> grid may remain in the process's temporary folder.
        Assert.Empty(Directory.GetFiles(Path.GetTempPath(), "sa*.flt"))
        Assert.Empty(Directory.GetFiles(sOut, "sa_out*"))
        ' The named depth grid of the analysis must survive the clean-up.
        Assert.True(File.Exists(Path.Combine(sOut, "dP1.flt")))
    End Sub
End Class
