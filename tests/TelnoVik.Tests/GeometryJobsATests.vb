Imports System.IO
Imports Path = System.IO.Path
Imports System.Reflection
Imports Xunit
Imports ESRI.APWR.ApFramework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports TelnoVik

''' <summary>
''' The jobs of the "RAS Geometry" menu's first half (layer setup, creating the RAS layers, stream
''' centerline, XS cut line and Manning's n attributes, export), each through its command's own
''' work method on a copy of the example data shipped with the host.
''' </summary>
<Collection("TelnoVik shared state")>
Public Class GeometryJobsATests

    ''' <summary>A copy of the host's example data in a new folder named "example".</summary>
    Private Shared Function CopyExample() As String
        ' Each host gets its own copy under a unique temporary folder, so a job that writes to the
        ' data cannot affect another test; the copy's own folder is named "example".
        Return ExampleHost.CopyExample(Path.Combine(Path.GetTempPath(), "telnovik-geo-" & Guid.NewGuid().ToString("N"), "example"))
    End Function

    ''' <summary>The folder of the example copy the host was last started on.</summary>
    Private Shared m_sDir As String

    ''' <summary>The host started on a copy of the example (without its layers if asked), the extension's configuration loaded afresh.</summary>
    Private Shared Function StartHost(Optional ByVal bNoLayers As Boolean = False) As ArcMapHost.ExtensionHost
        Dim sDir As String = CopyExample()
        ' AddTile, and the copies of tile and layer files, take this shared folder, so they must
        ' follow the StartHost of the same test.
        m_sDir = sDir
        ' Without example.gdb the host starts with none of the RAS layers, so a create command has
        ' to make each one.
        If bNoLayers Then Directory.Delete(Path.Combine(sDir, "example.gdb"), True)
        Return ExampleHost.StartHost(sDir)
    End Function

    Private Shared Function Invoke(ByVal target As Object, ByVal sMethod As String, ParamArray args() As Object) As Object
        ' Finds an instance method by name, public or not, and calls it with the arguments given;
        ' a name with several overloads makes GetMethod throw, and a missing name makes the call
        ' fail on Nothing.
        Return target.GetType().GetMethod(sMethod, BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance).Invoke(target, args)
    End Function

    ''' <summary>The focus map's feature class of this name.</summary>
    Private Shared Function FC(ByVal host As ArcMapHost.ExtensionHost, ByVal sName As String) As IFeatureClass
        ' Layers are matched by their dataset name, not the layer's display name; Nothing is
        ' returned when no feature layer has the name, which lets tests check that a layer exists.
        Dim map As IMap = host.Document.FocusMap
        For i As Integer = 0 To map.LayerCount - 1
            If TypeOf map.Layer(i) Is IFeatureLayer AndAlso CType(CType(map.Layer(i), IFeatureLayer).FeatureClass, IDataset).Name = sName Then
                Return CType(map.Layer(i), IFeatureLayer).FeatureClass
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>Each row's value of the field, in OBJECTID order.</summary>
    Private Shared Function Values(ByVal fc As IFeatureClass, ByVal sField As String) As List(Of Object)
        Dim list As New List(Of Object)
        Dim idx As Integer = fc.FindField(sField)
        ' A Nothing filter returns every row, and a non-recycling cursor gives each feature its
        ' own object.
        Dim cur As IFeatureCursor = fc.Search(Nothing, False)
        Dim f As IFeature = cur.NextFeature()
        While f IsNot Nothing
            list.Add(f.Value(idx))
            f = cur.NextFeature()
        End While
        Return list
    End Function

    <Fact>
    Public Sub LayerSetupRecordsTheTerrainOptions()
        Dim host As ArcMapHost.ExtensionHost = StartHost()
        ' Creating the command loads the configuration, so the program manager's
        ' RASPreProcessSetup node exists before it is overwritten below.
        Dim cmd As Object = host.CreateItem("TelnoVik.clsMGeomLayerSetup")
        ApConfigWork.pApProgMgr.GetFunctionNode(ApConfig.ConfigNodeName(""), "RASPreProcessSetup").InnerXml = "<IsTerrainTiled>False</IsTerrainTiled><IsTIN>True</IsTIN>"

        Using boxes As New Dialogs()
            ' The work method is run silently (isilent 1) and returns 0 on success.
            Assert.Equal(0, cmd.LayerSetupWp(1, host.Application))
        End Using

        ' Cleared first, so only reading the options again can set it from what layer setup left
        ' in the configuration.
        GeoRasNetConfig.g_bIsTINPrePro = False
        MiscUtil.GetPreProTerrainOptions()
        Assert.True(GeoRasNetConfig.g_bIsTINPrePro)
        Assert.False(GeoRasNetConfig.g_bIsTiledPrePro)
    End Sub

    <Fact>
    Public Sub CreateRasLayersMakesEachLayerWithItsFields()
        Dim host As ArcMapHost.ExtensionHost = StartHost(True)
        Dim cmd As Object = host.CreateItem("TelnoVik.clsMGeomCreateAll")

        ' Create Flow Paths asks whether to copy the (empty) stream centerline: No.
        Using boxes As New Dialogs(System.Windows.Forms.DialogResult.No)
            cmd.OnClick()
            ' One success message for each of the 17 layers checked below.
            Assert.Equal(17, boxes.Texts.Where(Function(t) t.Contains("successfully")).Count())
        End Using

        For Each sName As String In {"River", "Banks", "BankPoints", "Flowpaths", "XSCutLines", "Bridges", "InEffAreas", "BlockedObs", "LandUse", "Levees",
                                     "LeveePoints", "InlineStructures", "LateralStructures", "StorArea", "SAConnections", "TerrainTiles", "TerrainLine"}
            Assert.True(FC(host, sName) IsNot Nothing, sName)
        Next
        ' FindField gives -1 for a missing field, so a positive index shows that the new cut line
        ' layer has RightBank.
        Assert.True(FC(host, "XSCutLines").FindField("RightBank") > 0)
        Assert.Equal(esriFieldType.esriFieldTypeString, FC(host, "Flowpaths").Fields.Field(FC(host, "Flowpaths").FindField("LineType")).Type)
    End Sub

    <Fact>
    Public Sub CreateFlowPathsCopiesTheStreamCenterlineOnceItIsSetUp()
        Dim host As ArcMapHost.ExtensionHost = StartHost()
        Using boxes As New Dialogs()
            ' The stream topology is generated first, so Create Flow Paths finds the centerline
            ' set up.
            Assert.Equal(0, host.CreateItem("TelnoVik.clsMGeomStreamTopology").GenerateFNodeTNodeWp(1, host.Application))
        End Using
        ' Counted before the command runs, so the assert counts only the features it adds.
        Dim nBefore As Integer = FC(host, "Flowpaths").FeatureCount(Nothing)

        ' Yes answers the question whether to copy the existing stream.
        Using boxes As New Dialogs(System.Windows.Forms.DialogResult.Yes)
            host.CreateItem("TelnoVik.clsMGeomCreateFlowpaths").OnClick()
            Assert.Contains(boxes.Texts, Function(t) t.Contains("copy the existing stream"))
        End Using

        Dim lineTypes As List(Of Object) = Values(FC(host, "Flowpaths"), "LineType")
        Assert.Equal(nBefore + FC(host, "River").FeatureCount(Nothing), lineTypes.Count)
        ' Rows come in OBJECTID order, so skipping the earlier count leaves only the copies, each
        ' of which must have LineType "Channel".
        Assert.All(lineTypes.Skip(nBefore), Sub(v) Assert.Equal("Channel", CStr(v)))
    End Sub

    <Fact>
    Public Sub CreateFlowPathsSavesTheCopiesInTheFlowpathsOwnFolder()
        Dim host As ArcMapHost.ExtensionHost = StartHost()
        Using boxes As New Dialogs()
            Assert.Equal(0, host.CreateItem("TelnoVik.clsMGeomStreamTopology").GenerateFNodeTNodeWp(1, host.Application))
        End Using
        ' The Flowpaths layer's data moved to a shapefile folder of its own, away from the stream's geodatabase.
        Dim sDir As String = Directory.CreateDirectory(Path.Combine(m_sDir, "flowpaths")).FullName
        ' The Flowpaths.* files of example.gdb's Layers folder are copied into the new folder so
        ' that a shapefile workspace there can open them.
        For Each f As String In Directory.GetFiles(Path.Combine(m_sDir, "example.gdb", "Layers"), "Flowpaths.*")
            File.Copy(f, Path.Combine(sDir, Path.GetFileName(f)))
        Next
        Dim map As IMap = host.Document.FocusMap
        Dim layer As IFeatureLayer = Enumerable.Range(0, map.LayerCount).Select(Function(i) TryCast(map.Layer(i), IFeatureLayer)).First(Function(l) l IsNot Nothing AndAlso l.Name = "Flowpaths")
        ' The map's layer is pointed at the shapefile copy, so any save the command makes must
        ' land in that folder.
        layer.FeatureClass = CType(New ESRI.ArcGIS.DataSourcesFile.ShapefileWorkspaceFactory().OpenFromFile(sDir, 0), IFeatureWorkspace).OpenFeatureClass("Flowpaths")
        Dim nBefore As Integer = layer.FeatureClass.FeatureCount(Nothing)

        Using boxes As New Dialogs(System.Windows.Forms.DialogResult.Yes)
            host.CreateItem("TelnoVik.clsMGeomCreateFlowpaths").OnClick()
            Assert.Contains(boxes.Texts, Function(t) t.EndsWith("Flow Path layer created successfully!"))
        End Using

        ' Every copy is in the layer's files once the command ends (a shape index holds 8 bytes a record after its 100-byte header).
        Dim nSaved As Integer = CInt((New FileInfo(Path.Combine(sDir, "Flowpaths.shx")).Length - 100) \ 8)
        Assert.Equal(nBefore + FC(host, "River").FeatureCount(Nothing), nSaved)
    End Sub

    <Fact>
    Public Sub CreateFlowPathsReportsTheErrorOfALayerNotDrawnWithOneSymbol()
        Dim host As ArcMapHost.ExtensionHost = StartHost()
        Dim map As IMap = host.Document.FocusMap
        ' A class breaks renderer replaces the layer's single-symbol drawing, which the command is
        ' expected to reject with one error box that mentions a cast.
        CType(Enumerable.Range(0, map.LayerCount).Select(Function(i) map.Layer(i)).First(Function(l) l.Name = "Flowpaths"), IGeoFeatureLayer).Renderer = New ClassBreaksRenderer()

        Using boxes As New Dialogs(System.Windows.Forms.DialogResult.No)
            host.CreateItem("TelnoVik.clsMGeomCreateFlowpaths").OnClick()
            ' The message joins every box text, so a failure shows what came up.
            Assert.True(boxes.Texts.Count = 1 AndAlso boxes.Texts(0).Contains("Error occurred") AndAlso boxes.Texts(0).Contains("cast"), String.Join(vbLf, boxes.Texts))
        End Using
    End Sub

    ''' <summary>The preprocessing terrain options in the configuration: a TIN or grid, single or tiled.</summary>
    Private Shared Sub SetTerrain(ByVal host As ArcMapHost.ExtensionHost, ByVal bTIN As Boolean, Optional ByVal bTiled As Boolean = False)
        ' Creating any command loads the configuration, which puts the RASPreProcessSetup node in
        ' place before its InnerXml is replaced.
        host.CreateItem("TelnoVik.clsMGeomLayerSetup")
        ApConfigWork.pApProgMgr.GetFunctionNode(ApConfig.ConfigNodeName(""), "RASPreProcessSetup").InnerXml =
            "<IsTerrainTiled>" & bTiled & "</IsTerrainTiled><IsTIN>" & bTIN & "</IsTIN>"
    End Sub

    <Fact>
    Public Sub StreamTopologyJoinsTheReachesAtOneNode()
        Dim host As ArcMapHost.ExtensionHost = StartHost()
        Dim cmd As Object = host.CreateItem("TelnoVik.clsMGeomStreamTopology")
        Using boxes As New Dialogs()
            Assert.Equal(0, cmd.GenerateFNodeTNodeWp(1, host.Application))
            ' Running silently, the topology job must show no message box at all.
            Assert.Empty(boxes.Texts)
        End Using
        Dim fromNodes As List(Of Object) = Values(FC(host, "River"), "FromNode"), toNodes As List(Of Object) = Values(FC(host, "River"), "ToNode")
        ' Rows are in OBJECTID order: Upper's ToNode is the junction that Lower starts from.
        Assert.Equal(toNodes(0), fromNodes(1))
        ' Two reaches share one node, so there are three nodes in all: Upper's head, the junction
        ' and the outlet.
        Assert.Equal(3, fromNodes.Concat(toNodes).Distinct().Count())
    End Sub

    <Fact>
    Public Sub StreamLengthsAndStationsRiseUpstream()
        Dim host As ArcMapHost.ExtensionHost = StartHost()
        Dim cmd As Object = host.CreateItem("TelnoVik.clsMGeomStreamLengths")
        Using boxes As New Dialogs()
            Assert.Equal(0, cmd.CalcLengthStationsWp(1, host.Application))
            Assert.Empty(boxes.Texts)
        End Using
        Dim river As IFeatureClass = FC(host, "River")
        ' Feature 1 is Upper and feature 2 is Lower, each 300 long.
        Assert.Equal({300.0, 300.0}, Values(river, "ArcLength").Select(Function(v) CDbl(v)).ToArray())
        ' Stations from the outlet (the downstream end of reach Lower) upstream.
        Assert.Equal({300.0, 0.0}, Values(river, "FromSta").Select(Function(v) CDbl(v)).ToArray())
        ' Lower runs from 0 to 300 and Upper continues from 300 to 600.
        Assert.Equal({600.0, 300.0}, Values(river, "ToSta").Select(Function(v) CDbl(v)).ToArray())
    End Sub

    <Fact>
    Public Sub StreamElevationsMakeTheProfilesFromTheGrid()
        Dim host As ArcMapHost.ExtensionHost = StartHost()
        Dim cmd As Object = host.CreateItem("TelnoVik.clsMGeomStreamElev")
        ' A single grid, not a TIN and not tiled.
        SetTerrain(host, False)
        Using boxes As New Dialogs()
            Assert.Equal(0, cmd.CalcRiverElevationsWp(1, host.Application))
            Assert.Empty(boxes.Texts)
        End Using
        Dim river3d As IFeatureClass = FC(host, "River3D")
        Assert.Equal(2, river3d.FeatureCount(Nothing))
        ' The second reach's profile.
        Dim pts As IPointCollection = river3d.GetFeature(1).Shape
        ' The channel bed: 99 + 0.003 (1600 - x).
        For i As Integer = 0 To pts.PointCount - 1
            ' Each Z must lie within 0.3 of the bed plane; at X 1300, for example, the bed is 99 +
            ' 0.003 * 300 = 99.9, so Z must fall between 99.6 and 100.2.
            Assert.InRange(pts.Point(i).Z, 99 + 0.003 * (1600 - pts.Point(i).X) - 0.3, 99 + 0.003 * (1600 - pts.Point(i).X) + 0.3)
        Next
    End Sub

    <Fact>
    Public Sub StreamAllToolsRunOnTheTin()
        Dim host As ArcMapHost.ExtensionHost = StartHost()
        Dim cmd As Object = host.CreateItem("TelnoVik.clsMGeomStreamAll")
        ' A single TIN.
        SetTerrain(host, True)
        Using boxes As New Dialogs()
            cmd.StreamAllWp(1, host.Application)
            ' Only the batch's own summary appears, with no box from any of its tools.
            Assert.Equal({"All Stream Tools: Batch process on stream centerline tools completed successfully!"}, boxes.Texts)
        End Using
        ' The stations show that the lengths tool ran, and the two River3D features show that the
        ' elevations tool ran.
        Assert.Equal({600.0, 300.0}, Values(FC(host, "River"), "ToSta").Select(Function(v) CDbl(v)).ToArray())
        Assert.Equal(2, FC(host, "River3D").FeatureCount(Nothing))
    End Sub

    ''' <summary>Runs a job's Wp silently (isilent 1) and returns its result; no message box may come up.</summary>
    Private Shared Function RunSilent(ByVal host As ArcMapHost.ExtensionHost, ByVal sProgId As String, ByVal sWp As String, Optional ByVal bAppArg As Boolean = True) As Object
        Dim cmd As Object = host.CreateItem(sProgId)
        Using boxes As New Dialogs()
            ' Some work methods take the application after isilent and others take isilent only;
            ' bAppArg picks which call is made.
            Dim r As Object = If(bAppArg, Invoke(cmd, sWp, 1, host.Application), Invoke(cmd, sWp, 1))
            ' The joined texts serve as the failure message, naming any box that came up.
            Assert.True(boxes.Texts.Count = 0, String.Join(vbLf, boxes.Texts))
            Return r
        End Using
    End Function

    Private Shared Function Doubles(ByVal fc As IFeatureClass, ByVal sField As String) As Double()
        ' Rounded to two decimals, so floating-point noise in the computed lengths and stations
        ' cannot break equality.
        Return Values(fc, sField).Select(Function(v) Math.Round(CDbl(v), 2)).ToArray()
    End Function

    <Fact>
    Public Sub XSRiverAndReachNamesComeFromTheStreamCrossed()
        Dim host As ArcMapHost.ExtensionHost = StartHost()
        Assert.Equal(0, RunSilent(host, "TelnoVik.clsMGeomXSRiverNames", "CalcXSRiverReachIDWp"))
        ' All six cut lines cross the Creek stream: the first three cross reach Upper and the last
        ' three cross reach Lower.
        Assert.Equal({"Creek", "Creek", "Creek", "Creek", "Creek", "Creek"}, Values(FC(host, "XSCutLines"), "RiverCode").Select(Function(v) CStr(v)).ToArray())
        Assert.Equal({"Upper", "Upper", "Upper", "Lower", "Lower", "Lower"}, Values(FC(host, "XSCutLines"), "ReachCode").Select(Function(v) CStr(v)).ToArray())
    End Sub

    <Fact>
    Public Sub XSStationsAreTheRiverStationsAtTheCrossings()
        Dim host As ArcMapHost.ExtensionHost = StartHost()
        ' The river's stations must exist before the cut lines can take their stations from them.
        RunSilent(host, "TelnoVik.clsMGeomStreamLengths", "CalcLengthStationsWp")
        Assert.Equal(0, RunSilent(host, "TelnoVik.clsMGeomXSStations", "CalcXSStationsWp"))
        ' Each station equals 1600 minus the cut line's X, measured from the outlet; the cut line
        ' at X 1045, for example, gets 555.
        Assert.Equal({555.0, 455.0, 355.0, 245.0, 145.0, 45.0}, Doubles(FC(host, "XSCutLines"), "ProfileM"))
    End Sub

    <Fact>
    Public Sub XSBankStationsAreTheFractionsAtTheBankLines()
        Dim host As ArcMapHost.ExtensionHost = StartHost()
        Assert.Equal(0, RunSilent(host, "TelnoVik.clsMGeomXSBanks", "CalcXSBankStationsWp"))
        ' Each left bank lies at 0.4 of its cut line's length and each right bank at 0.6.
        Assert.Equal({0.4, 0.4, 0.4, 0.4, 0.4, 0.4}, Doubles(FC(host, "XSCutLines"), "LeftBank"))
        Assert.Equal({0.6, 0.6, 0.6, 0.6, 0.6, 0.6}, Doubles(FC(host, "XSCutLines"), "RightBank"))
    End Sub

    <Fact>
    Public Sub XSReachLengthsFollowTheFlowPathsDownstream()
        Dim host As ArcMapHost.ExtensionHost = StartHost()
        ' Reach names, river stations and cut line stations are all computed first, because reach
        ' lengths are read from them.
        RunSilent(host, "TelnoVik.clsMGeomXSRiverNames", "CalcXSRiverReachIDWp")
        RunSilent(host, "TelnoVik.clsMGeomStreamLengths", "CalcLengthStationsWp")
        RunSilent(host, "TelnoVik.clsMGeomXSStations", "CalcXSStationsWp")
        Assert.Equal(0, RunSilent(host, "TelnoVik.clsMGeomXSReachLengths", "CalcXSReachLengthsWp"))
        Dim xs As IFeatureClass = FC(host, "XSCutLines")
        ' To the next cut line downstream (across the junction too); the last one to the flow path's end.
        Assert.Equal({100.0, 100.0, 110.0, 100.0, 100.0, 45.0}, Doubles(xs, "ChLength"))
        ' The left flow path (Y 2265) meets the skewed cut lines 8.57 m upstream of the channel's crossing.
        Assert.Equal({91.43, 108.57, 110.0, 91.43, 108.57, 45.0}, Doubles(xs, "LLength"))
    End Sub

    <Fact>
    Public Sub XSElevationsOnAnEmptyCutLineLayerSayWhy()
        Dim host As ArcMapHost.ExtensionHost = StartHost()
        SetTerrain(host, False)
        Dim xs As IFeatureClass = FC(host, "XSCutLines")
        ' The example has six cut lines with OBJECTIDs 1 to 6; deleting them all leaves the layer
        ' empty.
        For oid As Integer = 1 To 6
            xs.GetFeature(oid).Delete()
        Next
        Using boxes As New Dialogs()
            ' isilent 0, so the command shows why it stopped.
            host.CreateItem("TelnoVik.clsMGeomXSElev").CalcXSElevationsWp(0, host.Application)
            ' Trailing whitespace is trimmed before the message is compared.
            Assert.Equal({"XS Cutline Profiles: No features found in cross-section layer."}, boxes.Texts.Select(Function(t) t.TrimEnd()))
        End Using
    End Sub

    <Fact>
    Public Sub XSElevationsOnATileShownInTheMapStopAndEndTheEditSession()
        Dim host As ArcMapHost.ExtensionHost = StartHost()
        ' A tiled grid terrain.
        SetTerrain(host, False, True)
        ' One grid tile over the example, named like the grid layer the map shows.
        AddTile(FC(host, "TerrainTiles"), 1000, 1600, 0, "Terrain")

        Using boxes As New Dialogs()
            ' -99 is the command's result for a tile layer that the map already shows.
            Assert.Equal(-99, host.CreateItem("TelnoVik.clsMGeomXSElev").CalcXSElevationsWp(0, host.Application))
            Assert.Single(boxes.Texts, Function(t) t.StartsWith("XS Cutline Profiles: Tile layer Terrain found in map."))
        End Using
        ' Even after stopping, the command must leave no edit session open and no progress bar
        ' showing.
        Assert.Equal(ESRI.ArcGIS.Editor.esriEditState.esriStateNotEditing, ApConfigWork.Editor.EditState)
        Assert.False(CObj(host.Application.StatusBar.ProgressBar).Visible)
    End Sub

    <Fact>
    Public Sub XSElevationsOnOverlappingTilesConvertEachCutLineOnce()
        Dim host As ArcMapHost.ExtensionHost = StartHost()
        SetTerrain(host, False, True)
        ' Two tiles of a copy of the grid that the map does not show, overlapping from x 1200 to 1400.
        For Each sExt As String In {".flt", ".hdr", ".prj"}
            ' The grid's files are copied under the name GridTile, overwriting any earlier copy.
            File.Copy(Path.Combine(m_sDir, "Terrain" & sExt), Path.Combine(m_sDir, "GridTile" & sExt), True)
        Next
        AddTile(FC(host, "TerrainTiles"), 1000, 1400, 0, "GridTile")
        ' A cut line inside the 1200 to 1400 overlap lies in both tiles, but the result must still
        ' be six 3D cut lines, one for each cut line.
        AddTile(FC(host, "TerrainTiles"), 1200, 1600, 0, "GridTile")

        Assert.Equal(0, RunSilent(host, "TelnoVik.clsMGeomXSElev", "CalcXSElevationsWp"))
        Assert.Equal(6, FC(host, "XSCutLines3D").FeatureCount(Nothing))
    End Sub

    <Fact>
    Public Sub XSElevationsMakeTheProfilesAndUpdateElevationsTakesTheBathymetry()
        Dim host As ArcMapHost.ExtensionHost = StartHost()
        SetTerrain(host, False)
        ' The single grid.
        Assert.Equal(0, RunSilent(host, "TelnoVik.clsMGeomXSElev", "CalcXSElevationsWp"))
        Dim xs3d As IFeatureClass = FC(host, "XSCutLines3D")
        Assert.Equal(6, xs3d.FeatureCount(Nothing))
        Dim pts As IPointCollection = xs3d.GetFeature(1).Shape
        ' Cut line X 1045: the valley wall at its north end, the channel bed (99 + 0.003 * 555) at the stream.
        Assert.Equal(107.305, pts.Point(0).Z, 1)
        Dim bed As IPoint = Enumerable.Range(0, pts.PointCount).Select(Function(i) pts.Point(i)).First(Function(p) Math.Abs(p.Y - 2205) < 0.01)
        ' 99 + 0.003 * 555 = 100.665.
        Assert.Equal(100.665, bed.Z, 1)

        ' Updating the elevations writes XSCutLines3DUpdated from the 3D cut lines.
        Assert.Equal(0, RunSilent(host, "TelnoVik.clsMGeomXSUpdateElev", "UpdateXSElevWp"))
        Dim upd As IFeatureClass = FC(host, "XSCutLines3DUpdated")
        Assert.Equal(6, upd.FeatureCount(Nothing))
        ' Between the bank lines the bathymetry (0.5 m below the terrain); outside them the terrain.
        pts = upd.GetFeature(1).Shape
        bed = Enumerable.Range(0, pts.PointCount).Select(Function(i) pts.Point(i)).First(Function(p) Math.Abs(p.Y - 2205) < 0.01)
        ' 100.665 - 0.5 = 100.165.
        Assert.Equal(100.165, bed.Z, 1)
        Assert.Equal(107.305, pts.Point(0).Z, 1)
        ' Cut line 2 takes its own points only (its neighbours' lie 80-100 m away, within the tolerance): its bed falls to the stream and rises again.
        pts = upd.GetFeature(2).Shape
        ' Only points within 27 of the stream's Y of 2205 are kept.
        Dim bedZ As Double() = Enumerable.Range(0, pts.PointCount).Select(Function(i) pts.Point(i)).Where(Function(p) p.Y > 2178 And p.Y < 2232).Select(Function(p) p.Z).ToArray()
        Dim iLow As Integer = Array.IndexOf(bedZ, bedZ.Min())
        ' Up to the first lowest point the elevations must not rise, and from that point on they
        ' must not fall.
        Assert.Equal(bedZ.Take(iLow + 1).OrderByDescending(Function(z) z), bedZ.Take(iLow + 1))
        Assert.Equal(bedZ.Skip(iLow).OrderBy(Function(z) z), bedZ.Skip(iLow))
    End Sub

    <Fact>
    Public Sub XSAllToolsRunOnTheTin()
        Dim host As ArcMapHost.ExtensionHost = StartHost()
        SetTerrain(host, True)
        ' River stations first, because the batch's cut line stations are read from them.
        RunSilent(host, "TelnoVik.clsMGeomStreamLengths", "CalcLengthStationsWp")
        Dim cmd As Object = host.CreateItem("TelnoVik.clsMGeomXSAll")
        Using boxes As New Dialogs()
            cmd.XSAllWp(1, host.Application)
            Assert.Equal({"All XS Cut Line Tools: Batch process on XS cut line tools completed successfully!"}, boxes.Texts)
        End Using
        Dim xs As IFeatureClass = FC(host, "XSCutLines")
        ' The same stations as the XS stations tool gives alone.
        Assert.Equal({555.0, 455.0, 355.0, 245.0, 145.0, 45.0}, Doubles(xs, "ProfileM"))
        Assert.Equal(6, FC(host, "XSCutLines3D").FeatureCount(Nothing))
    End Sub

    ''' <summary>A standalone table of the focus map by name.</summary>
    Private Shared Function Table(ByVal host As ArcMapHost.ExtensionHost, ByVal sName As String) As ITable
        ' The focus map is used as its standalone table collection.
        Dim tables As IStandaloneTableCollection = host.Document.FocusMap
        For i As Integer = 0 To tables.StandaloneTableCount - 1
            ' Matched by dataset name; Nothing is returned when no table has the name.
            If CType(tables.StandaloneTable(i).Table, IDataset).Name = sName Then Return tables.StandaloneTable(i).Table
        Next
        Return Nothing
    End Function

    ''' <summary>Runs a command whose work method needs the state its OnClick sets; returns the message boxes it showed.</summary>
    Private Shared Function Click(ByVal host As ArcMapHost.ExtensionHost, ByVal sProgId As String) As List(Of String)
        Dim cmd As Object = host.CreateItem(sProgId)
        Using boxes As New Dialogs()
            cmd.OnClick()
            ' The list stays readable after the Using block ends, because disposing only stops the
            ' answering.
            Return boxes.Texts
        End Using
    End Function

    <Fact>
    Public Sub ManningsNLandUseTableAndExtractedValues()
        Dim host As ArcMapHost.ExtensionHost = StartHost()
        Assert.Equal({"Create LU-Manning Table: LU-Manning table created successfully!"}, Click(host, "TelnoVik.clsMGeomMannLUTable"))
        Dim lu As ITable = Table(host, "LUManning")
        ' Four land use rows.
        Assert.Equal(4, lu.RowCount(Nothing))

        Assert.Equal({"Extract N Values: N values extracted successfully!"}, Click(host, "TelnoVik.clsMGeomMannExtractn"))
        ' Cut line 101 runs north to south: pasture, channel from 0.4, forest from 0.6.
        Dim mann As ITable = Table(host, "Manning")
        Dim filter As IQueryFilter = New QueryFilter With {.WhereClause = "XS2DID = 101"}
        Dim rows As New List(Of Double())
        Dim cur As ICursor = mann.Search(filter, False)
        Dim row As IRow = cur.NextRow()
        While row IsNot Nothing
            rows.Add({Math.Round(CDbl(row.Value(mann.FindField("Fraction"))), 3), Math.Round(CDbl(row.Value(mann.FindField("N_Value"))), 3)})
            row = cur.NextRow()
        End While
        ' The fractions sorted: 0, 0.4 and 0.6.
        Assert.Equal({0.0, 0.4, 0.6}, rows.Select(Function(r) r(0)).OrderBy(Function(f) f).ToArray())
        ' In fraction order: pasture 0.045, channel 0.035, forest 0.1.
        Assert.Equal({0.045, 0.035, 0.1}, rows.OrderBy(Function(r) r(0)).Select(Function(r) r(1)).ToArray())
    End Sub

    <Fact>
    Public Sub ExportRasDataWritesEveryLayerTheGeometryJobsPrepare()
        Dim host As ArcMapHost.ExtensionHost = StartHost()
        SetTerrain(host, False)
        Using boxes As New Dialogs()
            ' Layer Setup as it comes: its optional tables find none of their names, so stay unset.
            Assert.Equal(0, host.CreateItem("TelnoVik.clsMGeomLayerSetup").LayerSetupWp(1, host.Application))
            For Each sForm As String In {"frmStreamAll", "frmXSAll", "frmLandUseFields", "frmXSManning", "frmAllLeveeTools", "frmIneffPositions", "frmBlockedObs", "frmBridgesAll", "frmInlineStrAll", "frmLateralStrAll", "frmAllStorArea", "frmSAConAll"}
                ' Each batch job's form is answered by pressing its OK with its defaults.
                boxes.Answer(sForm, Sub(f) CType(f.Controls.Find("cmdOK", True)(0), Windows.Forms.Button).PerformClick())
            Next
            For Each sJob As String In {"StreamAll", "XSAll", "MannLUTable", "MannExtractn", "LeveeAll", "IneffPositions", "BlockedPositions", "BridgeAll", "InWeirAll", "LatWeirAll", "SAAll", "SAConnAll"}
                ' Twelve jobs, one success message each, as counted below.
                host.CreateItem("TelnoVik.clsMGeom" & sJob).OnClick()
            Next
            Assert.Equal(12, boxes.Texts.Where(Function(t) t.Contains("successfully")).Count())
        End Using
        ' A user's elevation of the blocked obstruction stands before the terrain's.
        Dim blocked As IRow = Table(host, "BlockedPositions").Search(Nothing, False).NextRow()
        blocked.Value(blocked.Fields.FindField("UserElev")) = 105.5
        blocked.Store()

        Dim sOut As String = Path.Combine(Path.GetTempPath(), "telnovik-geo-" & Guid.NewGuid().ToString("N") & ".RASimport.xml")
        ' Both exports share one base name and differ only in extension.
        Dim sSdf As String = Path.ChangeExtension(sOut, ".sdf")
        ' radNew writes the XML to sOut and radClassic writes the sdf.
        For Each sOption As String In {"radNew", "radClassic"}
            Using boxes As New Dialogs()
                boxes.Answer("frmXMLExport", Sub(f)
                                                 ' The form's OK reads the file name and the option,
                                                 ' so both are set before it is pressed; the form is
                                                 ' then closed.
                                                 f.Controls.Find("txtFileName", True)(0).Text = If(sOption = "radNew", sOut, sSdf)
                                                 CType(f.Controls.Find(sOption, True)(0), Windows.Forms.RadioButton).Checked = True
                                                 CType(f.Controls.Find("cmdOK", True)(0), Windows.Forms.Button).PerformClick()
                                                 f.Close()
                                             End Sub)
                host.CreateItem("TelnoVik.clsMGeomExtract").OnClick()
                ' Neither export may show a message box.
                Assert.Empty(boxes.Texts)
            End Using
        Next

        Dim doc As New Xml.XmlDocument()
        doc.Load(sOut)
        ' The endpoint node IDs run 1, 2, 3.
        Assert.Equal({"1", "2", "3"}, doc.SelectNodes("/GIS2RAS/StreamNetwork/EndPoint").Cast(Of Xml.XmlElement)().Select(Function(e) e.GetAttribute("NodeID")))
        ' FindField gives -1, so the 3D cut line layer gains no NodeID field from the export.
        Assert.Equal(-1, FC(host, "XSCutLines3D").FindField("NodeID"))
        Assert.Equal(2, doc.SelectNodes("/GIS2RAS/StreamNetwork/Reach").Count)
        Dim xs As Xml.XmlNodeList = doc.SelectNodes("/GIS2RAS/CrossSections/CrossSection")
        ' The cross sections are written in the order of their stations, the same as ProfileM.
        Assert.Equal({"555", "455", "355", "245", "145", "45"}, xs.Cast(Of Xml.XmlElement)().Select(Function(e) e.GetAttribute("Station")).ToArray())
        ' The cut line's points carry the terrain's elevations (the channel bed at the stream).
        Dim bed As Xml.XmlElement = xs(0).SelectSingleNode("CutLine/Point[@Y='2205']")
        ' Terrain elevation, not bathymetry, because no elevation update was run: 99 + 0.003 * 555
        ' = 100.665.
        Assert.Equal(100.665, CDbl(bed.GetAttribute("Z")), 1)
        ' Along the cut lines: n values, the levee at 245 and 145, the ineffective area's higher end at 245, the obstruction at 355.
        Assert.Equal({"0", "0.4", "0.6"}, xs(0).SelectNodes("NValues/NValue/@Fraction").Cast(Of Xml.XmlNode)().Select(Function(n) n.Value))
        Assert.Equal(2, doc.SelectNodes("//LeveePositions/LeveePosition").Count)
        Dim ineff As Xml.XmlElement = xs(3).SelectSingleNode("IneffectivePositions/IneffectivePosition")
        ' The ineffective position's elevation equals its EndElev.
        Assert.Equal(ineff.GetAttribute("EndElev"), ineff.GetAttribute("Elevation"))
        ' The user's 105.5 is exported instead of the terrain's elevation.
        Assert.Equal("105.5", xs(2).SelectSingleNode("BlockedPositions/BlockedPosition/@Elevation").Value)
        ' Bank lines, flow paths, the levee with its profile, structures and the connection with theirs, storage areas with elevation-volume data.
        Assert.Equal(2, doc.SelectNodes("/GIS2RAS/BankLines/BankLine").Count)
        Assert.Equal(3, doc.SelectNodes("/GIS2RAS/FlowPaths/FlowPath").Count)
        For Each sPath As String In {"Levees/Levee/Line", "Bridges/Bridge/CutLine", "InlineStructures/InlineStructure/CutLine", "LateralStructures/LateralStructure/CutLine", "SAConnections/SAConnection/CutLine"}
            Assert.NotNull(doc.SelectSingleNode("/GIS2RAS/" & sPath & "/Point/@Z"))
        Next
        ' Both storage areas have elevation-volume values.
        Assert.Equal(2, doc.SelectNodes("/GIS2RAS/StorageAreas/StorageArea[ElevationVolume/Value]").Count)
        Assert.NotNull(FC(host, "StoragePts"))

        ' The Classic option writes the same as the RAS GIS import text: the reaches' end points first.
        Dim sdf As String = File.ReadAllText(sSdf)
        Assert.Contains("UNITS: METRIC", sdf)
        Assert.Contains("NUMBER OF CROSS-SECTIONS: 6", sdf)
        ' Each ENDPOINT line ends with its node ID.
        Assert.Equal({"1", "2", "3"}, Text.RegularExpressions.Regex.Matches(sdf, "ENDPOINT: .*, (\d*)\r?\n").Cast(Of Text.RegularExpressions.Match)().Select(Function(m) m.Groups(1).Value))
        Assert.True(sdf.IndexOf("ENDPOINT:") < sdf.IndexOf("REACH:"))
        Assert.Matches("BLOCKED POSITIONS:\r?\n +401, [0-9.]+, [0-9.]+, 105.5\r?\n", sdf)
        For Each sRecord As String In {"NVALUES:", "LEVEE POSITIONS:", "INEFFECTIVE POSITIONS:", "BEGIN BRIDGE/CULVERTS:", "BEGIN INLINE STRUCTURES:", "BEGIN LATERAL STRUCTURES:", "ELEVATION-VOLUME:", "BEGIN SA CONNECTIONS:"}
            Assert.Contains(sRecord, sdf)
        Next
        ' Splitting on the record gives one more piece than the number of times it occurs, so 11
        ' pieces mean 10 surface lines.
        Assert.Equal(10, sdf.Split({"SURFACE LINE:"}, StringSplitOptions.None).Length - 1)
        ' The classic export leaves no "_RAS" side files next to the sdf.
        Assert.Empty(Directory.GetFiles(Path.GetDirectoryName(sSdf), Path.GetFileNameWithoutExtension(sSdf) & "_RAS*"))
    End Sub

    ''' <summary>A terrain tile of the example folder (the last started here, unless given) over X x0 to x1, the example's full Y range.</summary>
    Friend Shared Sub AddTile(ByVal tiles As IFeatureClass, ByVal x0 As Double, ByVal x1 As Double, ByVal iType As Integer, ByVal sName As String, Optional ByVal sDir As String = Nothing)
        ' The corners are added clockwise, the orientation ArcObjects uses for an exterior ring,
        ' from Y 2000 to 2400.
        Dim ring As IPointCollection = New Polygon
        For Each xy As Double() In {({x0, 2000.0}), ({x0, 2400.0}), ({x1, 2400.0}), ({x1, 2000.0})}
            Dim p As IPoint = New Point
            p.PutCoords(xy(0), xy(1))
            ring.AddPoint(p)
        Next
        CType(ring, IPolygon).Close()
        Dim f As IFeature = tiles.CreateFeature()
        f.Shape = ring
        ' TerrainType 0 is a grid tile and 1 is a TIN tile, as the tiled profile test uses them.
        f.Value(tiles.FindField("TerrainType")) = iType
        f.Value(tiles.FindField("TileName")) = sName
        ' Without a folder given, the tile reads from m_sDir, the copy the host was last started
        ' on.
        f.Value(tiles.FindField("TileDirectory")) = If(sDir, m_sDir)
        f.Store()
    End Sub

    ''' <summary>Adds a two-point line to the feature class.</summary>
    Private Shared Sub AddLine(ByVal fc As IFeatureClass, ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double, ByVal sField As String, ByVal value As Object)
        Dim pc As IPointCollection = New Polyline
        Dim p1 As IPoint = New Point, p2 As IPoint = New Point
        p1.PutCoords(x1, y1) : p2.PutCoords(x2, y2)
        pc.AddPoint(p1) : pc.AddPoint(p2)
        Dim f As IFeature = fc.CreateFeature()
        f.Shape = pc
        ' Only the one field given is set; every other field keeps its default.
        f.Value(fc.FindField(sField)) = value
        f.Store()
    End Sub

    <Fact>
    Public Sub XSRiverNamesTakeOnlyTheSelectedCutLinesAndLeaveOneCrossingNoStream()
        Dim host As ArcMapHost.ExtensionHost = StartHost()
        Dim map As IMap = host.Document.FocusMap
        Dim xsLayer As IFeatureLayer = Enumerable.Range(0, map.LayerCount).Select(Function(i) map.Layer(i)).OfType(Of IFeatureLayer)().First(Function(l) l.Name = "XSCutLines")
        Dim xs As IFeatureClass = xsLayer.FeatureClass
        ' With cut line 4 selected, only it is named.
        Dim sel As IFeatureSelection = xsLayer
        ' OBJECTID 4 is added to the layer's selection.
        sel.SelectionSet.Add(4)
        RunSilent(host, "TelnoVik.clsMGeomXSRiverNames", "CalcXSRiverReachIDWp")
        ' Convert.ToString turns a null value into "", so the five unselected cut lines show as
        ' empty.
        Assert.Equal({"", "", "", "Lower", "", ""}, Values(xs, "ReachCode").Select(Function(v) Convert.ToString(v)).ToArray())

        ' A cut line crossing no stream is left as it is; the others are named.
        sel.Clear()
        ' A seventh cut line at Y 2390 that crosses no stream.
        AddLine(xs, 1100, 2390, 1200, 2390, "HydroID", 107)
        Assert.Equal(0, RunSilent(host, "TelnoVik.clsMGeomXSRiverNames", "CalcXSRiverReachIDWp"))
        ' Without a selection every cut line is named, and the seventh is left empty.
        Assert.Equal({"Upper", "Upper", "Upper", "Lower", "Lower", "Lower", ""}, Values(xs, "ReachCode").Select(Function(v) Convert.ToString(v)).ToArray())
    End Sub

    <Fact>
    Public Sub XSRiverNamesGoToTheCutLinesOwnFieldsWhenTheirNamesDifferFromTheStreams()
        Dim host As ArcMapHost.ExtensionHost = StartHost()
        Dim xs As IFeatureClass = FC(host, "XSCutLines")
        For Each sName As String In {"XSRiver", "XSReach"}
            ' Two new 16-character fields for the names.
            xs.AddField(New Field With {.Name = sName, .Length = 16})
        Next
        ' The cut lines' RiverCode and ReachCode are mapped to XSRiver and XSReach.
        Dim layers As New ApLayers
        ' Two layer definitions: Stream2d on the River layer with its own field names, and
        ' XSCutLines with the RiverCode and ReachCode tags mapped to XSRiver and XSReach.
        For Each t As String() In {({"Stream2d", "River", "RiverCode", "ReachCode"}), ({"XSCutLines", "XSCutLines", "XSRiver", "XSReach"})}
            Dim flds As New ApFields
            flds.Add(New ApField With {.TagName = "HydroID", .Name = "HydroID"}, "HydroID")
            flds.Add(New ApField With {.TagName = "RiverCode", .Name = t(2)}, "RiverCode")
            flds.Add(New ApField With {.TagName = "ReachCode", .Name = t(3)}, "ReachCode")
            Dim def As ApLayer = layers.Create(t(0), True, ApLayer.ApLayerType.apLayerTypeFeature, ApLayer.ApLayerCreation.apLCreateNone, flds,
                                               esriGeometryType.esriGeometryPolyline, esriFeatureType.esriFTSimple, False)
            ' Each definition's layer wraps the feature class that the map shows.
            def.pLayer = New FeatureLayer With {.FeatureClass = FC(host, t(1))}
            layers.Add(def, t(0))
        Next
        ' The work method is called with these definitions instead of those from the
        ' configuration.
        Assert.Equal(0, host.CreateItem("TelnoVik.clsMGeomXSRiverNames").CalcXSRiverReachIDWk(ApConfigWork.pApProgMgr, layers, "River Names"))
        Assert.Equal({"Upper", "Upper", "Upper", "Lower", "Lower", "Lower"}, Values(xs, "XSReach").Select(Function(v) Convert.ToString(v)).ToArray())
        Assert.All(Values(xs, "XSRiver"), Sub(v) Assert.Equal("Creek", Convert.ToString(v)))
        ' The cut lines' own RiverCode fields stay empty.
        Assert.All(Values(xs, "RiverCode"), Sub(v) Assert.Equal("", Convert.ToString(v)))
    End Sub

    <Fact>
    Public Sub ATributaryJoinsTheJunctionNodeAndIsStationedFromItsOwnMouth()
        Dim host As ArcMapHost.ExtensionHost = StartHost()
        Dim river As IFeatureClass = FC(host, "River")
        ' A tributary flowing south into the junction of Upper and Lower.
        AddLine(river, 1300, 2390, 1300, 2205, "HydroID", 3)
        Dim trib As IFeature = river.GetFeature(3)
        trib.Value(river.FindField("RiverCode")) = "Trib"
        trib.Value(river.FindField("ReachCode")) = "T1"
        trib.Store()

        RunSilent(host, "TelnoVik.clsMGeomStreamTopology", "GenerateFNodeTNodeWp")
        RunSilent(host, "TelnoVik.clsMGeomStreamLengths", "CalcLengthStationsWp")

        Dim toNodes As List(Of Object) = Values(river, "ToNode"), fromNodes As List(Of Object) = Values(river, "FromNode")
        ' The tributary ends at the same junction node where Upper ends and Lower begins.
        Assert.Equal(toNodes(0), toNodes(2))
        Assert.Equal(toNodes(0), fromNodes(1))
        Assert.Equal({300.0, 0.0, 0.0}, Doubles(river, "FromSta"))
        ' The tributary is stationed from its own mouth, 0 to 185, not from the outlet.
        Assert.Equal({600.0, 300.0, 185.0}, Doubles(river, "ToSta"))
    End Sub

    <Fact>
    Public Sub StreamProfilesOnTerrainTilesTakeEachTilesSurface()
        Dim host As ArcMapHost.ExtensionHost = StartHost()
        SetTerrain(host, False, True)
        ' West half the grid (type 0), east half the TIN (type 1), both of the example folder.
        AddTile(FC(host, "TerrainTiles"), 1000, 1300, 0, "Terrain")
        ' TerrainType 1 is a TIN tile.
        AddTile(FC(host, "TerrainTiles"), 1300, 1600, 1, "TerrainTIN")

        ' The Elevations command refuses tiled terrain; the all-tools command takes it.
        Assert.Equal(-1, RunSilent(host, "TelnoVik.clsMGeomStreamElev", "CalcRiverElevationsWp"))
        Using boxes As New Dialogs()
            host.CreateItem("TelnoVik.clsMGeomStreamAll").StreamAllWp(1, host.Application)
            Assert.Equal({"All Stream Tools: Batch process on stream centerline tools completed successfully!"}, boxes.Texts)
        End Using

        Dim river3d As IFeatureClass = FC(host, "River3D")
        Assert.Equal(2, river3d.FeatureCount(Nothing))
        For Each oid As Integer In {1, 2}
            Dim pts As IPointCollection = river3d.GetFeature(oid).Shape
            For i As Integer = 0 To pts.PointCount - 1
                ' The same band around the bed plane holds on both tiles' surfaces.
                Assert.InRange(pts.Point(i).Z, 99 + 0.003 * (1600 - pts.Point(i).X) - 0.3, 99 + 0.003 * (1600 - pts.Point(i).X) + 0.3)
            Next
        Next
    End Sub

    <Fact>
    Public Sub StreamProfilesOnOverlappingTilesTakeEachReachOnceAndFailOnOneInNoTile()
        Dim host As ArcMapHost.ExtensionHost = StartHost()
        SetTerrain(host, False, True)
        ' Upper (x 1000 to 1300) crosses the first two tiles' edges; Lower (x 1300 to 1600) lies in the last two.
        For Each t As Double() In {({1000.0, 1250.0}), ({1240.0, 1600.0}), ({1290.0, 1600.0})}
            AddTile(FC(host, "TerrainTiles"), t(0), t(1), 0, "Terrain")
        Next
        Using boxes As New Dialogs()
            host.CreateItem("TelnoVik.clsMGeomStreamAll").StreamAllWp(1, host.Application)
            Assert.Equal({"All Stream Tools: Error occurred in Elevations tool!"}, boxes.Texts)
        End Using
        ' Only one reach's profile was written before the error.
        Assert.Equal(1, FC(host, "River3D").FeatureCount(Nothing))
    End Sub

    <Fact>
    Public Sub AtADebugLevelEachCommandListsItsLayersOnceAndGoesOn()
        ' The debug level is shared, so the Finally block restores it whatever happens.
        Dim iLevel As Integer = ApConfigBasic.ProgDebugLevel
        Try
            ' Above alerts, so every command's listing shows.
            ApConfigBasic.ProgDebugLevel = ESRI.APWR.GISXDE.XDEProgressLevel.XDEProgressAll
            Dim host As ArcMapHost.ExtensionHost = StartHost()
            SetTerrain(host, True)
            Dim texts As New List(Of String)
            Using boxes As New Dialogs()
                host.CreateItem("TelnoVik.clsMGeomStreamTopology").GenerateFNodeTNodeWp(0, host.Application)
                host.CreateItem("TelnoVik.clsMGeomStreamLengths").CalcLengthStationsWp(0, host.Application)
                host.CreateItem("TelnoVik.clsMGeomXSElev").CalcXSElevationsWp(0, host.Application)
                texts.AddRange(boxes.Texts)
            End Using
            texts.AddRange(Click(host, "TelnoVik.clsMGeomMannLUTable"))
            texts.AddRange(Click(host, "TelnoVik.clsMGeomCreateIneff"))

            ' One listing per command, its layers numbered from 1, then the command's own success.
            Assert.Equal({"Create River Topology: 1=Stream2d 2=TerrainTin", "Calculate Length for Stations: 1=Stream2d",
                          "XS Cutline Profiles: 1=XSCutLines 2=TerrainTin 3=XSCutLines3D", "Create LU-Manning Table: 1=LandUse 2=LUManning", "Create Ineffective Flow Areas: 1=InEffAreas"},
                         texts.Where(Function(t) ExampleHost.ListedLayers(t).Length > 0).Select(Function(t) t.Substring(0, t.IndexOf(": ") + 2) & String.Join(" ", ExampleHost.ListedLayers(t))))
            ' The boxes with no layer listing are the commands' own messages, in the order the
            ' commands ran.
            Assert.Equal({"Create River Topology: River topology successfully created!", "Calculate Length for Stations: River length and station distance successfully calculated!",
                          "XS Cutline Profiles: XS CutLine converted to 3D layer successfully!",
                          "Create LU-Manning Table: LU-Manning table created successfully!",
                          "Create Ineffective Flow Areas: Ineffective Flow Area layer created successfully!" & vbLf & "Complete layer by digitizing features."},
                         texts.Where(Function(t) ExampleHost.ListedLayers(t).Length = 0))
        Finally
            ApConfigBasic.ProgDebugLevel = iLevel
        End Try
    End Sub
End Class
