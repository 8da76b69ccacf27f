Imports System.IO
Imports Path = System.IO.Path
Imports System.Reflection
Imports Xunit
Imports ESRI.APWR.ApFramework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.SystemUI
Imports System.Windows.Forms
Imports Point = ESRI.ArcGIS.Geometry.Point
Imports Timer = System.Windows.Forms.Timer
Imports TelnoVik

''' <summary>
''' The "RAS Geometry" jobs of levees, ineffective areas, blocked obstructions, structures, storage
''' areas and their connections, terrain tiles and utilities, and the editing tools, each run as the
''' host runs it (a command's OnClick, a tool's mouse events in pixels of the map view) on a copy of
''' the host's example.
''' </summary>
<Collection("TelnoVik shared state")>
Public Class GeometryJobsBTests

    ''' <summary>Calls a form's own handler, as its button would.</summary>
    Private Shared Sub Press(ByVal f As Form, ByVal sHandler As String)
        ' The handler is looked up by name among public and non-public instance methods and is
        ' called with the form as sender and empty event arguments, so it must take exactly those
        ' two parameters. A misspelt name makes GetMethod return Nothing, and the Invoke call then
        ' fails with a NullReferenceException. An exception thrown inside the handler reaches the
        ' test wrapped in a TargetInvocationException.
        f.GetType().GetMethod(sHandler, BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance).Invoke(f, New Object() {f, EventArgs.Empty})
    End Sub

    Private Shared Function Ctl(ByVal f As Form, ByVal sName As String) As Control
        ' Find searches nested containers too, because searchAllChildren is True. First throws
        ' when no control has that name, so a renamed control fails the test at this call.
        Return f.Controls.Find(sName, True).First()
    End Function

    ''' <summary>The folder of the example copy the host was last started on.</summary>
    Private Shared m_sDir As String

    ''' <summary>The host started on a copy of the example (configuration loaded afresh), the terrain the grid or the TIN.</summary>
    Private Shared Function StartHost(Optional ByVal bTin As Boolean = False, Optional ByVal bTiled As Boolean = False) As ArcMapHost.ExtensionHost
        ' Each start copies the example into a new temporary folder named by a GUID in "N" form
        ' (32 hex digits, no hyphens), so no test edits another test's data or the example itself.
        Dim sDir As String = ExampleHost.CopyExample(Path.Combine(Path.GetTempPath(), "telnovik-geo-" & Guid.NewGuid().ToString("N"), "example"))
        ' Held in a shared field for AddTilesOverlappingAt, so that helper is only meaningful
        ' after a StartHost call in the same test.
        m_sDir = sDir
        Dim host As ArcMapHost.ExtensionHost = ExampleHost.StartHost(sDir)
        host.CreateItem("TelnoVik.clsMGeomLeveePositions")
        ' The terrain options as Layer Setup records them.
        Dim setup As Xml.XmlNode = ApConfigWork.pApProgMgr.GetFunctionNode(ApConfig.ConfigNodeName(""), "RASPreProcessSetup")
        ' Both options are written on every start, whether or not the record already had them.
        ' StartHost(bTiled:=True), for example, writes IsTerrainTiled = "True" and IsTIN =
        ' "False".
        For Each sParam As String In {"IsTerrainTiled", "IsTIN"}
            Dim n As Xml.XmlNode = setup.SelectSingleNode(sParam)
            ' The element is created by the setup node's own document, because an XmlNode can only
            ' be appended into the document that created it.
            If n Is Nothing Then n = setup.AppendChild(setup.OwnerDocument.CreateElement(sParam))
            ' The inner If picks the flag for this parameter: bTin for "IsTIN" and bTiled for the
            ' other one. The outer If turns that flag into the text "True" or "False".
            n.InnerText = If(If(sParam = "IsTIN", bTin, bTiled), "True", "False")
        Next
        Return host
    End Function

    ''' <summary>Runs a command of the extension as its menu item does.</summary>
    Private Shared Sub Click(ByVal host As ArcMapHost.ExtensionHost, ByVal sClass As String)
        ' The class name gets the "TelnoVik." prefix, and the item is cast to ICommand. OnClick
        ' runs the whole job before it returns, so the messages it raised can be checked right
        ' after.
        CType(host.CreateItem("TelnoVik." & sClass), ICommand).OnClick()
    End Sub

    ''' <summary>The table of the focus map's layer or stand-alone table of that name.</summary>
    Private Shared Function Table(ByVal host As ArcMapHost.ExtensionHost, ByVal sName As String) As ITable
        ' Top-level layers are searched first, then stand-alone tables, and names are compared
        ' without regard to case. A layer with that name that is not a feature layer fails the
        ' IFeatureLayer cast instead of falling through to the tables.
        Dim map As IMap = host.Document.FocusMap
        For i As Integer = 0 To map.LayerCount - 1
            If String.Equals(map.Layer(i).Name, sName, StringComparison.OrdinalIgnoreCase) Then Return CType(CType(map.Layer(i), IFeatureLayer).FeatureClass, ITable)
        Next
        ' The same map object is read through its stand-alone table collection interface.
        Dim tables As IStandaloneTableCollection = map
        For i As Integer = 0 To tables.StandaloneTableCount - 1
            If String.Equals(tables.StandaloneTable(i).Name, sName, StringComparison.OrdinalIgnoreCase) Then Return tables.StandaloneTable(i).Table
        Next
        Throw New ArgumentException(sName & " is not in the map")
    End Function

    ''' <summary>The rows of a layer or table of the map.</summary>
    Private Shared Function Rows(ByVal host As ArcMapHost.ExtensionHost, ByVal sName As String) As List(Of IRow)
        Dim result As New List(Of IRow)
        ' A Nothing filter returns every row. Recycling is False, so each IRow is its own object
        ' and stays valid after the cursor moves on. The list keeps the cursor's order, and
        ' several tests index rows by position.
        Dim cur As ICursor = Table(host, sName).Search(Nothing, False)
        Dim r As IRow = cur.NextRow()
        While r IsNot Nothing
            result.Add(r)
            r = cur.NextRow()
        End While
        Return result
    End Function

    Private Shared Function V(ByVal r As IRow, ByVal sField As String) As Object
        ' FindField gives -1 for a missing field. The assert then fails with the field's name as
        ' its message, before any read by index.
        Dim i As Integer = r.Fields.FindField(sField)
        Assert.True(i >= 0, sField)
        Return r.Value(i)
    End Function

    ''' <summary>Stores a new feature of this shape in a layer of the map.</summary>
    Private Shared Sub AddFeature(ByVal host As ArcMapHost.ExtensionHost, ByVal sLayer As String, ByVal shape As IGeometry)
        ' Only the shape is set, so every other field, HydroID included, stays at its default. The
        ' HydroID tests rely on that to get a feature without a HydroID.
        Dim f As IFeature = CType(Table(host, sLayer), IFeatureClass).CreateFeature()
        f.Shape = shape
        f.Store()
    End Sub

    Private Shared Function Line(ByVal ParamArray xy() As Double) As IPolyline
        Dim pts As IPointCollection = New Polyline
        ' The arguments are read as x, y pairs. Line(1300, 1990, 1300, 2410), for example, is a
        ' two-vertex north-south line. An odd count of arguments runs past the array on its last
        ' pair.
        For i As Integer = 0 To xy.Length - 1 Step 2
            Dim p As IPoint = New Point
            p.PutCoords(xy(i), xy(i + 1))
            pts.AddPoint(p)
        Next
        Return CType(pts, IPolyline)
    End Function

    Private Shared Function Box(ByVal x0 As Double, ByVal y0 As Double, ByVal x1 As Double, ByVal y1 As Double) As IPolygon
        ' The ring goes through (x0, y0), (x0, y1), (x1, y1) and (x1, y0) and back to the start.
        ' Box(1500, 2300, 1550, 2350), for example, is a 50 by 50 square of area 2500.
        Dim pts As IPointCollection = CType(Line(x0, y0, x0, y1, x1, y1, x1, y0, x0, y0), IPointCollection)
        Dim poly As IPointCollection = New Polygon
        poly.AddPointCollection(pts)
        ' Close makes sure the ring ends on its first point.
        CType(poly, IPolygon).Close()
        Return CType(poly, IPolygon)
    End Function

    ''' <summary>All Z values of a layer's shapes, which must be set.</summary>
    Private Shared Function Zs(ByVal host As ArcMapHost.ExtensionHost, ByVal sLayer As String) As List(Of Double)
        Dim result As New List(Of Double)
        For Each r As IRow In Rows(host, sLayer)
            ' Every vertex of every feature is collected. A layer of single points would fail this
            ' cast, because a point is not a point collection.
            Dim pts As IPointCollection = CType(CType(r, IFeature).Shape, IPointCollection)
            For i As Integer = 0 To pts.PointCount - 1
                result.Add(pts.Point(i).Z)
            Next
        Next
        Return result
    End Function

    ''' <summary>Each message told of success.</summary>
    Private Shared Sub AllSucceeded(ByVal d As Dialogs, ByVal n As Integer)
        ' The message count must match exactly, so an extra warning box fails the test just as a
        ' missing one does. The check for "successfully" is case-sensitive.
        Assert.Equal(n, d.Texts.Count)
        Assert.All(d.Texts, Sub(t) Assert.Contains("successfully", t))
    End Sub

    ' Terrain of the example: 99.0 to 112.3.
    Private Const ZMin As Double = 99, ZMax As Double = 112.3

    <Fact>
    Public Sub LeveeProfileCompletionAndPositionsGiveTheLeveeAtTheCrossSections()
        Dim host As ArcMapHost.ExtensionHost = StartHost()
        Using d As New Dialogs()
            ' The profile command comes first, because the positions are computed from the
            ' Levees3D features the profile writes.
            Click(host, "clsMGeomLeveeProfile")
            Click(host, "clsMGeomLeveePositions")
            AllSucceeded(d, 2)
        End Using
        Assert.Single(Rows(host, "Levees3D"))
        Assert.All(Zs(host, "Levees3D"), Sub(z) Assert.InRange(z, ZMin, ZMax))
        ' The levee (x 1320 to 1520 along y 2290) crosses the cut lines at x 1355 and near x 1440.
        Dim pos As List(Of IRow) = Rows(host, "LeveePositions")
        ' The positions are sorted by cross-section ID, so the check does not depend on the order
        ' in which rows are stored.
        Assert.Equal({104, 105}, pos.Select(Function(r) CInt(V(r, "XS2DID"))).OrderBy(Function(i) i))
        Assert.All(pos, Sub(r)
                            ' The fraction is measured from the cut line's start at y 2345. A
                            ' levee at y 2290 therefore sits 55 along the 280-long line: 55 / 280
                            ' ≈ 0.196, checked to 2 decimals.
                            Assert.Equal(55 / 280, CDbl(V(r, "Fraction")), 2)
                            Assert.InRange(CDbl(V(r, "Elevation")), ZMin, ZMax)
                        End Sub)
    End Sub

    <Fact>
    Public Sub AllLeveeToolsCompleteTheProfileAndThePositions()
        Dim host As ArcMapHost.ExtensionHost = StartHost()
        Using d As New Dialogs()
            ' The combined command raises a single message for both of its steps.
            Click(host, "clsMGeomLeveeAll")
            AllSucceeded(d, 1)
        End Using
        ' Two positions are expected, one for each cut line the levee crosses.
        Assert.Equal(2, Rows(host, "LeveePositions").Count)
    End Sub

    <Fact>
    Public Sub IneffectivePositionsAreTheCutLineStretchInsideTheArea()
        Dim host As ArcMapHost.ExtensionHost = StartHost()
        Using d As New Dialogs()
            Click(host, "clsMGeomIneffPositions")
            AllSucceeded(d, 1)
        End Using
        ' Area y 2090..2170 on the cut line x 1355 from y 2345 down to 2065 (280 long).
        Dim r As IRow = Assert.Single(Rows(host, "IneffectivePositions"))
        ' Fractions run from the cut line's north end. The area's north edge gives 2345 − 2170 =
        ' 175, or 0.625, and its south edge gives 2345 − 2090 = 255, or about 0.9107.
        Assert.Equal(104, CInt(V(r, "XS2DID")))
        Assert.Equal(301, CInt(V(r, "IA2DID")))
        Assert.Equal(175 / 280, CDbl(V(r, "BegFrac")), 4)
        Assert.Equal(255 / 280, CDbl(V(r, "EndFrac")), 4)
        Assert.InRange(CDbl(V(r, "BegElev")), ZMin, ZMax)
    End Sub

    <Fact>
    Public Sub BlockedObstructionPositionsAreTheCutLineStretchInsideTheObstruction()
        Dim host As ArcMapHost.ExtensionHost = StartHost()
        Using d As New Dialogs()
            Click(host, "clsMGeomBlockedPositions")
            AllSucceeded(d, 1)
        End Using
        ' Obstruction y 2300..2320 on the cut line x 1245 from y 2345 down.
        Dim r As IRow = Assert.Single(Rows(host, "BlockedPositions"))
        ' For the obstruction, 2345 − 2320 = 25 gives the start fraction and 2345 − 2300 = 45
        ' gives the end fraction, about 0.0893 and 0.1607 of the 280-long line.
        Assert.Equal(103, CInt(V(r, "XS2DID")))
        Assert.Equal(401, CInt(V(r, "BO2DID")))
        Assert.Equal(25 / 280, CDbl(V(r, "BegFrac")), 4)
        Assert.Equal(45 / 280, CDbl(V(r, "EndFrac")), 4)
    End Sub

    <Fact>
    Public Sub BlockedObstructionPositionsStayWhenARunStopsOffTheTerrain()
        ' A TIN terrain is used, so the new cut line at x 1700 can fall outside the surface.
        Dim host As ArcMapHost.ExtensionHost = StartHost(bTin:=True)
        Using d As New Dialogs()
            Click(host, "clsMGeomBlockedPositions")
            AllSucceeded(d, 1)
        End Using
        ' A cut line east of the TIN, with an obstruction on it, stops the next run.
        Dim xs As IFeature = CType(Table(host, "XSCutLines"), IFeatureClass).CreateFeature()
        xs.Shape = Line(1700, 2300, 1700, 2100)
        ' The HydroID is set so the new cut line is not stopped by a missing ID. The run then
        ' fails only because the line lies off the terrain.
        xs.Value(xs.Fields.FindField("HydroID")) = 999
        xs.Store()
        Dim bo As IFeature = CType(Table(host, "BlockedObs"), IFeatureClass).CreateFeature()
        ' The box, x 1690 to 1710, straddles the new cut line at x 1700, so the obstruction has a
        ' stretch on it to position.
        bo.Shape = Box(1690, 2150, 1710, 2200)
        bo.Value(bo.Fields.FindField("HydroID")) = 499
        bo.Store()
        Using d As New Dialogs()
            Click(host, "clsMGeomBlockedPositions")
            ' The failing run raises exactly one message, which names the off-terrain cause.
            Assert.Contains("not located on terrain surface", Assert.Single(d.Texts))
        End Using
        ' The positions of the run before are kept.
        Assert.Equal(401, CInt(V(Assert.Single(Rows(host, "BlockedPositions")), "BO2DID")))
    End Sub

    ''' <summary>Two grid tiles of the example, west and east, overlapping over x - 110 to x + 110.</summary>
    Private Shared Sub AddTilesOverlappingAt(ByVal host As ArcMapHost.ExtensionHost, ByVal x As Double)
        ' The west tile spans x 1000 to x + 110, and the east tile spans x − 110 to 1600. For x =
        ' 1245 that gives 1000 to 1355 and 1135 to 1600, overlapping over 1135 to 1355.
        GeometryJobsATests.AddTile(CType(Table(host, "TerrainTiles"), IFeatureClass), 1000, x + 110, 0, "Terrain", m_sDir)
        GeometryJobsATests.AddTile(CType(Table(host, "TerrainTiles"), IFeatureClass), x - 110, 1600, 0, "Terrain", m_sDir)
    End Sub

    ''' <summary>On tiles overlapping at the example's area or line (at x), it lies in both and gets its positions or profile
    ''' once; a new one crossing their edges is told of.</summary>
    <Theory>
    <InlineData("BlockedPositions", "BlockedObs", "BlockedPositions", "BO2DID", 1245)>
    <InlineData("IneffPositions", "InEffAreas", "IneffectivePositions", "IA2DID", 1380)>
    <InlineData("SAConnElev", "SAConnections", "SAConnections3D", "SAC2DID", 1510)>
    <InlineData("BridgeElev", "Bridges", "Bridges3D", "BC2DID", 1400)>
    <InlineData("InWeirElev", "InlineStructures", "InlineStructures3D", "IS2DID", 1200)>
    <InlineData("LatWeirElev", "LateralStructures", "LateralStructures3D", "LS2DID", 1500)>
    <InlineData("LeveeProfile", "Levees", "Levees3D", "Lev2DID", 1420)>
    Public Sub OnTilesEachFeatureIsDoneOnceAndOneInNoTileIsToldOf(ByVal sClass As String, ByVal sLayer As String, ByVal sResult As String, ByVal s2DID As String, ByVal x As Double)
        Dim host As ArcMapHost.ExtensionHost = StartHost(bTiled:=True)
        AddTilesOverlappingAt(host, x)
        ' The HydroID is read before the new feature is stored, so First() returns an example
        ' feature.
        Dim oHydroID As Object = V(Rows(host, sLayer).First(), "HydroID")
        Dim fc As IFeatureClass = CType(Table(host, sLayer), IFeatureClass)
        Dim f As IFeature = fc.CreateFeature()
        ' The new feature spans x − 125 to x + 125. That runs past the west tile's east edge (x +
        ' 110) and the east tile's west edge (x − 110), so it lies wholly in neither tile. Polygon
        ' layers get a 20-high box; the other layers get a line.
        f.Shape = If(fc.ShapeType = esriGeometryType.esriGeometryPolygon, CType(Box(x - 125, 2370, x + 125, 2390), IGeometry), Line(x - 125, 2370, x + 125, 2370))
        f.Value(f.Fields.FindField("HydroID")) = 999
        f.Store()
        Using d As New Dialogs()
            Click(host, "clsMGeom" & sClass)
            ' Exactly one message is expected for the whole run, and it reports the one feature
            ' that could not be converted.
            Assert.Contains(": Failed to convert 1 ", Assert.Single(d.Texts))
        End Using
        ' A single result row linked to the example feature shows that it was done once, although
        ' it lies in both tiles, and that the new feature got nothing.
        Assert.Equal(oHydroID, V(Assert.Single(Rows(host, sResult)), s2DID))
    End Sub

    <Fact>
    Public Sub LeveePositionsOnTilesTakeEachLeveeOnceAndTellOfOneInNoTile()
        Dim host As ArcMapHost.ExtensionHost = StartHost(bTiled:=True)
        ' The levee (x 1320 to 1520) lies in both tiles; a new profile crosses both tiles' edges.
        AddTilesOverlappingAt(host, 1420)
        Using d As New Dialogs()
            Click(host, "clsMGeomLeveeProfile")
            AllSucceeded(d, 1)
        End Using
        ' The new profile goes straight into Levees3D, because the positions command reads
        ' profiles rather than levees.
        Dim f As IFeature = CType(Table(host, "Levees3D"), IFeatureClass).CreateFeature()
        ' The profile runs from 1295 to 1545, which is 1420 ± 125, so it crosses both inner tile
        ' edges at 1310 and 1530.
        f.Shape = Line(1295, 2370, 1545, 2370)
        f.Value(f.Fields.FindField("HydroID")) = 999
        f.Store()
        Using d As New Dialogs()
            Click(host, "clsMGeomLeveePositions")
            Assert.Contains(": Failed to convert 1 ", Assert.Single(d.Texts))
        End Using
        ' Only the example levee's two crossings remain, each written once.
        Assert.Equal({104, 105}, Rows(host, "LeveePositions").Select(Function(r) CInt(V(r, "XS2DID"))).OrderBy(Function(i) i))
    End Sub

    ''' <summary>River and reach names, stations and 3D profiles of a kind of structure, one command each, after the stream stations.</summary>
    <Theory>
    <InlineData("Bridge", "Bridges", "BC2DID", "Lower", 200)>
    <InlineData("InWeir", "InlineStructures", "IS2DID", "Upper", 400)>
    <InlineData("LatWeir", "LateralStructures", "LS2DID", "Lower", 140)>
    Public Sub StructureNamesStationsAndElevations(ByVal sKind As String, ByVal sLayer As String, ByVal s2DID As String, ByVal sReach As String, ByVal dStation As Double)
        Dim host As ArcMapHost.ExtensionHost = StartHost()
        Using d As New Dialogs()
            ' Stream lengths come first, because the structure stations are measured along the
            ' stream.
            Click(host, "clsMGeomStreamLengths")
            Click(host, "clsMGeom" & sKind & "RiverNames")
            Click(host, "clsMGeom" & sKind & "Stations")
            Click(host, "clsMGeom" & sKind & "Elev")
            ' The four commands must raise exactly four messages, one each, all reporting success.
            AllSucceeded(d, 4)
        End Using
        Dim r As IRow = Assert.Single(Rows(host, sLayer))
        Assert.Equal("Creek", V(r, "RiverCode"))
        Assert.Equal(sReach, V(r, "ReachCode"))
        ' The station is compared to 3 decimals. Each InlineData row gives the expected value: 200
        ' for the bridge, 400 for the inline weir and 140 for the lateral weir.
        Assert.Equal(dStation, CDbl(V(r, "ProfileM")), 3)
        Dim r3 As IRow = Assert.Single(Rows(host, sLayer & "3D"))
        ' The 3D profile is linked to its structure through the 2DID field, which holds the
        ' structure's HydroID.
        Assert.Equal(V(r, "HydroID"), V(r3, s2DID))
        Assert.All(Zs(host, sLayer & "3D"), Sub(z) Assert.InRange(z, ZMin, ZMax))
    End Sub

    ''' <summary>A structure that crosses no stream is left as it is; the others still get their names.</summary>
    <Theory>
    <InlineData("Bridge", "Bridges")>
    <InlineData("InWeir", "InlineStructures")>
    Public Sub StructureNamesPassOverAStructureAwayFromTheStream(ByVal sKind As String, ByVal sLayer As String)
        Dim host As ArcMapHost.ExtensionHost = StartHost()
        Dim f As IFeature = CType(Table(host, sLayer), IFeatureClass).CreateFeature()
        ' The short line at y 2395, from x 1005 to 1015, is the structure that crosses no stream.
        f.Shape = Line(1005, 2395, 1015, 2395)
        f.Value(f.Fields.FindField("HydroID")) = 999
        f.Store()
        Using d As New Dialogs()
            Click(host, "clsMGeom" & sKind & "RiverNames")
            AllSucceeded(d, 1)
        End Using
        ' The literal's Equals is called with the field value, so a null field compares False
        ' without an exception. Exactly one row named "Creek" means the new structure kept its
        ' empty river code.
        Assert.Equal(1, Rows(host, sLayer).Where(Function(r) "Creek".Equals(V(r, "RiverCode"))).Count())
    End Sub

    <Theory>
    <InlineData("Bridge", "Bridges")>
    <InlineData("InWeir", "InlineStructures")>
    <InlineData("LatWeir", "LateralStructures")>
    Public Sub AllStructureToolsFillNamesStationsAndProfiles(ByVal sKind As String, ByVal sLayer As String)
        Dim host As ArcMapHost.ExtensionHost = StartHost()
        Using d As New Dialogs()
            Click(host, "clsMGeomStreamLengths")
            Click(host, "clsMGeom" & sKind & "All")
            ' Two messages are expected: one from stream lengths and one from the combined
            ' command.
            AllSucceeded(d, 2)
        End Using
        Dim r As IRow = Assert.Single(Rows(host, sLayer))
        Assert.Equal("Creek", V(r, "RiverCode"))
        ' Only a station within 0 to 600 is required here. The exact stations are checked in the
        ' one-command-each test.
        Assert.InRange(CDbl(V(r, "ProfileM")), 0, 600)
        Assert.Single(Rows(host, sLayer & "3D"))
    End Sub

    <Fact>
    Public Sub StorageAreaElevationRangeIsTheTerrainRangeInside()
        Dim host As ArcMapHost.ExtensionHost = StartHost()
        Using d As New Dialogs()
            Click(host, "clsMGeomSAElevRange")
            AllSucceeded(d, 1)
        End Using
        Assert.All(Rows(host, "StorArea"), Sub(r)
                                                 Assert.InRange(CDbl(V(r, "MinElev")), ZMin, ZMax)
                                                 ' The maximum must be at least 1 above the minimum,
                                                 ' so a range that collapsed to a single value fails.
                                                 Assert.InRange(CDbl(V(r, "MaxElev")), CDbl(V(r, "MinElev")) + 1, ZMax)
                                             End Sub)
    End Sub

    <Fact>
    Public Sub StorageAreaElevationRangeStopsAtAnAreaWithoutHydroID()
        Dim host As ArcMapHost.ExtensionHost = StartHost()
        ' The new area has no HydroID, because AddFeature sets only the shape.
        AddFeature(host, "StorArea", Box(1500, 2300, 1550, 2350))
        Using d As New Dialogs()
            ' Any form named ApForm shown during the run is answered by clicking its cmdOK button.
            d.Answer("ApForm", Sub(f) CType(Ctl(f, "cmdOK"), Button).PerformClick())
            Click(host, "clsMGeomSAElevRange")
            ' The message names the new feature by object ID 3, and it is the only message the run
            ' raises.
            Assert.Contains("HydroID for storage area feature OID 3 is null.", Assert.Single(d.Texts))
        End Using
    End Sub

    <Fact>
    Public Sub StorageAreaToolsOnTilesTellOfAnAreaInNoTile()
        Dim host As ArcMapHost.ExtensionHost = StartHost(bTiled:=True)
        ' Both areas (x 1440 to 1580) lie in both tiles; a new one crosses both tiles' edges.
        AddTilesOverlappingAt(host, 1510)
        Dim f As IFeature = CType(Table(host, "StorArea"), IFeatureClass).CreateFeature()
        ' The new area runs from 1385 to 1635, which is 1510 ± 125, so it reaches past both inner
        ' tile edges.
        f.Shape = Box(1385, 2300, 1635, 2340)
        f.Value(f.Fields.FindField("HydroID")) = 999
        f.Store()
        Using d As New Dialogs()
            Click(host, "clsMGeomSAElevRange")
            Click(host, "clsMGeomSAElevVolume")
            Click(host, "clsMGeomSATINPts")
            ' Each of the three commands must report the same single failed conversion. Other
            ' messages are allowed here, because only the failures are counted.
            Assert.Equal(3, d.Texts.Where(Function(t) t.Contains(": Failed to convert 1 ")).Count())
        End Using
        ' Each of the two areas has one elevation-volume curve.
        Dim ev As List(Of IRow) = Rows(host, "ElevVol")
        ' Distinct IDs 801 and 802 show that both example areas got a curve, and that the new area
        ' (999) got none.
        Assert.Equal({801, 802}, ev.Select(Function(r) CInt(V(r, "SAID"))).Distinct().OrderBy(Function(i) i))
        ' Each row is keyed as "SAID Elevation", for example "801 100". If any key repeated, an
        ' area lying in both tiles would have been written twice.
        Assert.Equal(ev.Count, ev.Select(Function(r) V(r, "SAID") & " " & V(r, "Elevation")).Distinct().Count())
    End Sub

    <Fact>
    Public Sub StorageAreaElevationVolumeGrowsWithElevation()
        Dim host As ArcMapHost.ExtensionHost = StartHost(bTin:=True)
        Using d As New Dialogs()
            Click(host, "clsMGeomSAElevRange")
            Click(host, "clsMGeomSAElevVolume")
            AllSucceeded(d, 2)
        End Using
        Dim ev As List(Of IRow) = Rows(host, "ElevVol")
        Dim sa As IRow = Rows(host, "StorArea").First()
        ' The curve is taken in the cursor's order, and the loop below expects that order to be by
        ' rising elevation.
        Dim curve As List(Of IRow) = ev.Where(Function(r) V(r, "SAID").Equals(V(sa, "HydroID"))).ToList()
        Assert.True(curve.Count > 2)
        For i As Integer = 1 To curve.Count - 1
            Assert.True(CDbl(V(curve(i), "Elevation")) > CDbl(V(curve(i - 1), "Elevation")))
            ' Volume may stay the same between two levels but must never drop, while elevation
            ' must rise strictly.
            Assert.True(CDbl(V(curve(i), "Volume")) >= CDbl(V(curve(i - 1), "Volume")))
        Next
    End Sub

    <Fact>
    Public Sub StorageAreaTinPointsAreTheBoundaryAndTheNodesInside()
        Dim host As ArcMapHost.ExtensionHost = StartHost(bTin:=True)
        Using d As New Dialogs()
            Click(host, "clsMGeomSATINPts")
            ' Only one of the messages must report the extraction, so other boxes may appear.
            Assert.Contains(d.Texts, Function(t) t.Contains("Terrain points successfully extracted"))
        End Using
        Dim pts As List(Of IRow) = Rows(host, "StoragePts")
        ' More than 10 points rules out a result made of the boundary vertices alone. A box has
        ' only 5 of those.
        Assert.True(pts.Count > 10)
        Assert.All(pts, Sub(r) Assert.InRange(CDbl(V(r, "Elevation")), ZMin, ZMax))
    End Sub

    <Fact>
    Public Sub AllStorageAreaToolsGiveRangeAndVolumes()
        Dim host As ArcMapHost.ExtensionHost = StartHost(bTin:=True)
        Using d As New Dialogs()
            Click(host, "clsMGeomSAAll")
            Assert.Contains(d.Texts, Function(t) t.Contains("completed successfully"))
        End Using
        ' After the combined command, every storage area has its range filled.
        Assert.All(Rows(host, "StorArea"), Sub(r) Assert.InRange(CDbl(V(r, "MinElev")), ZMin, ZMax))
        Assert.NotEmpty(Rows(host, "EV"))
    End Sub

    ''' <summary>The connection laid as a weir line between the two storage areas (north 801, south 802), west to east.</summary>
    Private Shared Sub LayConnectionBetweenTheAreas(ByVal host As ArcMapHost.ExtensionHost)
        Dim f As IFeature = CType(Rows(host, "SAConnections").First(), IFeature)
        ' The line at y 2200, running from x 1450 to 1570, is laid so that each of its sides faces
        ' one area.
        f.Shape = Line(1450, 2200, 1570, 2200)
        f.Store()
    End Sub

    <Fact>
    Public Sub NearestStorageAreasAreThoseOnEitherSideOfTheConnection()
        Dim host As ArcMapHost.ExtensionHost = StartHost()
        LayConnectionBetweenTheAreas(host)
        Using d As New Dialogs()
            Click(host, "clsMGeomSAConnNearest")
            AllSucceeded(d, 1)
        End Using
        Dim r As IRow = Assert.Single(Rows(host, "SAConnections"))
        ' Upstream is the south area (802) and downstream is the north one (801).
        Assert.Equal(802, CInt(V(r, "USSA")))
        Assert.Equal(801, CInt(V(r, "DSSA")))
    End Sub

    <Fact>
    Public Sub StorageAreaConnectionProfileFollowsTheTerrain()
        Dim host As ArcMapHost.ExtensionHost = StartHost()
        Using d As New Dialogs()
            ' The example connection is used as stored, without LayConnectionBetweenTheAreas.
            Click(host, "clsMGeomSAConnElev")
            AllSucceeded(d, 1)
        End Using
        ' The single 3D row is linked by SAC2DID to the example connection's HydroID, 901.
        Assert.Equal(901, CInt(V(Assert.Single(Rows(host, "SAConnections3D")), "SAC2DID")))
        Assert.All(Zs(host, "SAConnections3D"), Sub(z) Assert.InRange(z, ZMin, ZMax))
    End Sub

    <Fact>
    Public Sub AllStorageAreaConnectionToolsGiveAreasAndProfile()
        Dim host As ArcMapHost.ExtensionHost = StartHost()
        LayConnectionBetweenTheAreas(host)
        Using d As New Dialogs()
            Click(host, "clsMGeomSAConnAll")
            AllSucceeded(d, 1)
        End Using
        ' Only the downstream area is checked here. The nearest-areas test checks both.
        Assert.Equal(801, CInt(V(Assert.Single(Rows(host, "SAConnections")), "DSSA")))
        Assert.Single(Rows(host, "SAConnections3D"))
    End Sub

    <Fact>
    Public Sub TilePolygonsSplitTheTerrainAtTheSplitLine()
        Dim host As ArcMapHost.ExtensionHost = StartHost()
        ' A north-south split line at x 1300, running from y 1990 to 2410, is the line the tool
        ' splits along.
        AddFeature(host, "TerrainLine", Line(1300, 1990, 1300, 2410))
        Using d As New Dialogs()
            ' The answer picks the split line, the tile layer and the terrain by their list items,
            ' then calls the OK handler directly.
            d.Answer("frmTilePolygons", Sub(f)
                                            CType(Ctl(f, "cboSplitLine"), ComboBox).SelectedItem = "TerrainLine"
                                            CType(Ctl(f, "cboTerrainTile"), ComboBox).SelectedItem = "TerrainTiles"
                                            CType(Ctl(f, "cboTerrain"), ComboBox).SelectedItem = "TerrainTIN"
                                            Press(f, "cmdOK_Click")
                                        End Sub)
            Click(host, "clsMGeomTilePolygons")
            AllSucceeded(d, 1)
        End Using
        ' Two tiles, west and east of x 1300, each a little wider than its half for the buffer.
        Dim tiles As List(Of IRow) = Rows(host, "TerrainTiles")
        Assert.Equal(2, tiles.Count)
        ' Each tile's area must lie between 300 × 400 = 120000 and 400 × 400 = 160000.
        Assert.All(tiles, Sub(r) Assert.InRange(CType(CType(r, IFeature).Shape, IArea).Area, 300 * 400, 400 * 400))
    End Sub

    <Fact>
    Public Sub ExtractTerrainTilesCutsATinPerTile()
        Dim host As ArcMapHost.ExtensionHost = StartHost()
        ' The two tiles overlap over x 1290 to 1310.
        AddFeature(host, "TerrainTiles", Box(1000, 2000, 1310, 2400))
        AddFeature(host, "TerrainTiles", Box(1290, 2000, 1600, 2400))
        ' The target folder is new and empty. The "tiles" subfolder inside it is left for the
        ' command to create.
        Dim sLocation As String = Path.Combine(Path.GetTempPath(), "telnovik-geo-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(sLocation)
        Using d As New Dialogs()
            d.Answer("frmGridTiles", Sub(f)
                                         CType(Ctl(f, "cboLocTiles"), ComboBox).SelectedItem = "TerrainTiles"
                                         CType(Ctl(f, "cboTerrain"), ComboBox).SelectedItem = "TerrainTIN"
                                         Ctl(f, "txtLocation").Text = sLocation
                                         Ctl(f, "txtDirName").Text = "tiles"
                                         Press(f, "cmdOK_Click")
                                     End Sub)
            Click(host, "clsMGeomExtractGridTin")
            AllSucceeded(d, 1)
        End Using
        Assert.All(Rows(host, "TerrainTiles"), Sub(r)
                                                     Assert.Equal(Path.Combine(sLocation, "tiles"), V(r, "TileDirectory"))
                                                     ' The tool writes one folder per tile under
                                                     ' location\tiles, named by the tile's TileName and
                                                     ' holding a tin.txt.
                                                     Assert.True(File.Exists(Path.Combine(sLocation, "tiles", CStr(V(r, "TileName")), "tin.txt")))
                                                     Assert.Equal(1, CInt(V(r, "TerrainType")))
                                                 End Sub)
    End Sub

    <Fact>
    Public Sub ExtractTerrainTilesClosedAfterAnInvalidOKExtractsNothing()
        Dim host As ArcMapHost.ExtensionHost = StartHost()
        AddFeature(host, "TerrainTiles", Box(1000, 2000, 1600, 2400))
        Dim sLocation As String = Path.Combine(Path.GetTempPath(), "telnovik-geo-" & Guid.NewGuid().ToString("N"))
        ' Creating the "tiles" folder beforehand is what makes the OK refusal happen.
        Directory.CreateDirectory(Path.Combine(sLocation, "tiles"))
        Using d As New Dialogs()
            ' The folder exists, so OK is refused; the dialog is then closed from its title bar.
            d.Answer("frmGridTiles", Sub(f)
                                         CType(Ctl(f, "cboLocTiles"), ComboBox).SelectedItem = "TerrainTiles"
                                         CType(Ctl(f, "cboTerrain"), ComboBox).SelectedItem = "TerrainTIN"
                                         Ctl(f, "txtLocation").Text = sLocation
                                         Ctl(f, "txtDirName").Text = "tiles"
                                         Press(f, "cmdOK_Click")
                                         ' Close runs after the refused OK, so the command goes on
                                         ' from a dialog that never accepted its input.
                                         f.Close()
                                     End Sub)
            Click(host, "clsMGeomExtractGridTin")
            ' The refusal is the only message, and nothing is extracted after the close.
            Assert.Contains("Directory already exists", Assert.Single(d.Texts))
        End Using
        Assert.Empty(Directory.GetFileSystemEntries(Path.Combine(sLocation, "tiles")))
    End Sub

    <Fact>
    Public Sub FlipReversesTheSelectedCutLines()
        Dim host As ArcMapHost.ExtensionHost = StartHost()
        Dim map As IMap = host.Document.FocusMap
        ' The layer is found by exact, case-sensitive name, unlike Table, which ignores case.
        Dim xs As ILayer = Enumerable.Range(0, map.LayerCount).Select(Function(i) map.Layer(i)).First(Function(l) l.Name = "XSCutLines")
        ' Object ID 1 is added to the layer's selection, so only that cut line is flipped.
        CType(xs, IFeatureSelection).SelectionSet.Add(1)
        Using d As New Dialogs()
            Click(host, "clsToolFlipXSCutlines")
            ' Joining the texts makes the assert show every unexpected message at once. An empty
            ' string means none appeared.
            Assert.Equal("", String.Join("|", d.Texts))
        End Using
        Dim cutLines As List(Of IRow) = Rows(host, "XSCutLines")
        ' The first row returned now starts at its south end, 2065. The second still starts at
        ' 2345, so a flip of every line would fail here.
        Assert.Equal(2065, CType(CType(cutLines(0), IFeature).Shape, IPolyline).FromPoint.Y, 3)
        Assert.Equal(2345, CType(CType(cutLines(1), IFeature).Shape, IPolyline).FromPoint.Y, 3)
    End Sub

    ''' <summary>
    ''' A tool made current as the host's map view does: the view (600 by 400 pixels) shows the
    ''' whole map; the tool gets its OnClick, then a left click at the pixel of this map point.
    ''' </summary>
    Private Shared Function ClickTool(ByVal host As ArcMapHost.ExtensionHost, ByVal sClass As String, ByVal x As Double, ByVal y As Double) As Object
        Dim view As IActiveView = CType(host.Document.FocusMap, IActiveView)
        Dim t As IDisplayTransformation = view.ScreenDisplay.DisplayTransformation
        ' The device frame is fixed at 600 by 400 and the extent set to the full extent, so a map
        ' point converts to the same pixel on every run.
        t.DeviceFrame = New ESRI.ArcGIS.esriSystem.tagRECT With {.left = 0, .top = 0, .right = 600, .bottom = 400}
        view.Extent = view.FullExtent
        Dim p As IPoint = New Point
        p.PutCoords(x, y)
        Dim px, py As Integer
        ' FromMapPoint returns the pixel through its two ByRef integers.
        t.FromMapPoint(p, px, py)
        ' The tool is created as a command, activated by OnClick, and then given a move, a press
        ' and a release at the same pixel. Button 1 is the left button and no shift keys are held.
        Dim tool As Object = host.CreateItem("TelnoVik." & sClass)
        CType(tool, ICommand).OnClick()
        CType(tool, ITool).OnMouseMove(0, 0, px, py)
        CType(tool, ITool).OnMouseDown(1, 0, px, py)
        CType(tool, ITool).OnMouseUp(1, 0, px, py)
        ' The tool is returned so a test can send it further events or read its fields.
        Return tool
    End Function

    ''' <summary>The Draw XS tool clicked on the stream, its dialog (an ApForm) answered with cut lines every 100, 200 wide, then Escape.</summary>
    Private Shared Sub DrawCutLines(ByVal host As ArcMapHost.ExtensionHost, ByVal d As Dialogs)
        d.Answer("frmCreateCross", Sub(f)
                                       ' The answer sets a spacing of 100 and a width of 200, then
                                       ' calls the OK handler.
                                       Ctl(f, "txtInter").Text = "100"
                                       Ctl(f, "txtWidth").Text = "200"
                                       Press(f, "cmdOK_Click")
                                   End Sub)
        ' Escape goes to the same tool after the click at (1100, 2205), a point on the stream.
        CType(ClickTool(host, "clsToolDrawXS", 1100, 2205), ITool).OnKeyDown(Keys.Escape, 0)
    End Sub

    <Fact>
    Public Sub DrawXSToolLaysCutLinesAcrossTheStream()
        Dim host As ArcMapHost.ExtensionHost = StartHost()
        ' The layer's cut lines are to be deleted first: Yes.
        Using d As New Dialogs(DialogResult.Yes)
            DrawCutLines(host, d)
            ' The delete question is the only box raised, and it is answered Yes.
            Assert.Contains("delete all XS cutline", Assert.Single(d.Texts))
        End Using
        Dim lines As List(Of IRow) = Rows(host, "XSCutLines")
        Assert.True(lines.Count > 2)
        ' Only the new cut lines, 200 long (the example's are 280 long).
        Assert.All(lines, Sub(r) Assert.Equal(200, CType(CType(r, IFeature).Shape, IPolyline).Length, 1))
        ' Each cut line reaches across the stream (y 2205) on both sides.
        Assert.All(lines, Sub(r) Assert.InRange(2205.0, CType(r, IFeature).Shape.Envelope.YMin + 1, CType(r, IFeature).Shape.Envelope.YMax - 1))
    End Sub

    <Fact>
    Public Sub DrawXSToolAtADebugLevelStillLaysTheCutLines()
        Dim host As ArcMapHost.ExtensionHost = StartHost()
        ' The debug level is shared state, so its old value is saved and then restored in Finally,
        ' even when the run throws.
        Dim iLevel As Integer = ApConfigBasic.ProgDebugLevel
        ApConfigBasic.ProgDebugLevel = 1
        Try
            Using d As New Dialogs(DialogResult.Yes)
                DrawCutLines(host, d)
            End Using
        Finally
            ApConfigBasic.ProgDebugLevel = iLevel
        End Try
        ' The example's cut lines (280 long) are replaced by the new ones, 200 long.
        Dim lines As List(Of IRow) = Rows(host, "XSCutLines")
        Assert.True(lines.Count > 2)
        ' As in the test above, every remaining line is 200 long, so the example's lines were all
        ' replaced.
        Assert.All(lines, Sub(r) Assert.Equal(200, CType(CType(r, IFeature).Shape, IPolyline).Length, 1))
    End Sub

    <Fact>
    Public Sub FlowpathToolSetsTheLineTypeOfTheClickedPath()
        Dim host As ArcMapHost.ExtensionHost = StartHost()
        Using d As New Dialogs()
            d.Answer("frmFlowpath", Sub(f)
                                        ' The line type is set through the combo box's Text rather
                                        ' than SelectedItem.
                                        CType(Ctl(f, "cboLineType"), ComboBox).Text = "Right"
                                        Press(f, "cmdOK_Click")
                                    End Sub)
            ' The click at (1200, 2265) picks the flowpath whose type changes.
            ClickTool(host, "clsToolFlowpath", 1200, 2265)
            Assert.Empty(d.Texts)
        End Using
        ' Only the first and third rows, in cursor order, must read "Right"; the middle one stays
        ' "Channel".
        Assert.Equal({"Right", "Channel", "Right"}, Rows(host, "Flowpaths").Select(Function(r) CStr(V(r, "LineType"))))
    End Sub

    <Fact>
    Public Sub RiverReachIDToolRenamesTheClickedReach()
        Dim host As ArcMapHost.ExtensionHost = StartHost()
        Using d As New Dialogs()
            d.Answer("frmRiverReachCode", Sub(f)
                                              Ctl(f, "txtReachCode").Text = "Middle"
                                              Press(f, "cmdOK_Click")
                                          End Sub)
            ' The click at y 2205.5 picks the second river row, the only one renamed.
            ClickTool(host, "clsToolRiverReachID", 1450, 2205.5)
            Assert.Empty(d.Texts)
        End Using
        Assert.Equal({"Upper", "Middle"}, Rows(host, "River").Select(Function(r) CStr(V(r, "ReachCode"))))
    End Sub

    <Fact>
    Public Sub RiverReachIDToolTellsOfAClickAwayAfterACancel()
        Dim host As ArcMapHost.ExtensionHost = StartHost()
        Using d As New Dialogs()
            ' Cancel leaves the reach code unchanged and raises no message of its own.
            d.Answer("frmRiverReachCode", Sub(f) Press(f, "cmdCancel_Click"))
            Dim tool As ITool = CType(ClickTool(host, "clsToolRiverReachID", 1450, 2205.5), ITool)
            ' The same tool, clicked away from the river after the cancel.
            Dim p As IPoint = New Point
            p.PutCoords(1300, 2380)
            Dim px, py As Integer
            ' The display transformation set by ClickTool is still in place, so this pixel is
            ' computed the same way as the first click.
            CType(host.Document.FocusMap, IActiveView).ScreenDisplay.DisplayTransformation.FromMapPoint(p, px, py)
            ' Only a press is sent, with no move or release.
            tool.OnMouseDown(1, 0, px, py)
            ' The single message comes from the click away from the river; the cancel added none.
            Assert.Contains("No river feature found", Assert.Single(d.Texts))
        End Using
    End Sub

    <Fact>
    Public Sub ProfileWindowAddsBothBankPointsAndAnswersAfterEachDialog()
        Dim host As ArcMapHost.ExtensionHost = StartHost()
        ' The main form is shown so the host's timer can tick. The Dialogs helper is created with
        ' closeWindows True.
        Using main As New ArcMapHost.MainForm(host), d As New Dialogs(closeWindows:=True)
            main.Show()
            ' The tool's profile window is read from its m_frmProfileWin member after the click at
            ' (1045, 2205).
            Dim win As frmProfileWin = CType(ClickTool(host, "clsToolXSProfile", 1045, 2205), clsToolXSProfile).m_frmProfileWin
            For Each x As Integer In {110, 170}
                ' Add Bank Point at this distance, its dialog answered OK; the window answers again after the host's tick.
                win.GetType().GetField("m_X", BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(win, x)
                Press(win, "HelloToolStripMenuItem_Click")
                ' Messages are pumped for one second, so the window can finish its reply after the
                ' host's tick.
                Dim t As Date = Date.Now.AddSeconds(1)
                While Date.Now < t
                    Application.DoEvents()
                End While
                ' Enabled is checked after the tick, once for each bank point.
                Assert.True(win.Enabled)
            Next
        End Using
        ' From the cut line's start at y 2345, distances 110 and 170 give y 2235 and 2175, in the
        ' order they were added.
        Assert.Equal({2235.0, 2175.0}, Rows(host, "BankPoints").Select(Function(r) CType(CType(r, IFeature).Shape, IPoint).Y))
    End Sub

    <Fact>
    Public Sub LeveeToolAddsALeveePointWithTheGivenElevation()
        Dim host As ArcMapHost.ExtensionHost = StartHost()
        Using d As New Dialogs()
            d.Answer("frmLevee", Sub(f)
                                     ' The dialog already shows a terrain elevation within the
                                     ' example's range.
                                     Assert.InRange(CDbl(Ctl(f, "txtTerrainElev").Text), ZMin, ZMax)
                                     Ctl(f, "txtElevation").Text = "111.5"
                                     Press(f, "cmdOK_Click")
                                 End Sub)
            ' The click at (1420, 2290) lands on the levee, which runs from x 1320 along y 2290.
            ClickTool(host, "clsToolLevee", 1420, 2290)
            Assert.Empty(d.Texts)
        End Using
        Dim r As IRow = Assert.Single(Rows(host, "LeveePoints"))
        Assert.Equal(501, CInt(V(r, "LeveeID")))
        Assert.Equal(111.5, CDbl(V(r, "Elevation")), 3)
        ' The point's station is 1420 − 1320 = 100 from the levee's start, checked to 0 decimals.
        Assert.Equal(100, CDbl(V(r, "ProfileM")), 0)
    End Sub

    <Fact>
    Public Sub XSProfileToolPlotsTheClickedCutLine()
        Dim host As ArcMapHost.ExtensionHost = StartHost()
        Dim tool As Object
        Using d As New Dialogs()
            ' The click at (1245, 2200) lands on the cut line at x 1245.
            tool = ClickTool(host, "clsToolXSProfile", 1245, 2200)
            Assert.Empty(d.Texts)
        End Using
        ' The window is a public property of the tool. The series and its XValues and YValues
        ' lists are private, so they are read through reflection.
        Dim win As Form = CType(tool.GetType().GetProperty("m_frmProfileWin").GetValue(tool), Form)
        Dim line As Object = win.GetType().GetProperty("FastLine1", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(win)
        Dim xs As List(Of Double) = CType(line.GetType().GetField("XValues", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(line), List(Of Double))
        Dim zs As List(Of Double) = CType(line.GetType().GetField("YValues", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(line), List(Of Double))
        Assert.True(win.Visible)
        ' The station runs along the 280-long cut line; elevations come from the terrain.
        Assert.True(xs.Count > 2)
        ' The highest station must fall within 270 to 281, near the cut line's full length of 280.
        Assert.InRange(xs.Max(), 270, 281)
        Assert.All(zs, Sub(z) Assert.InRange(z, ZMin, ZMax))
        ' The window is closed so it does not stay open after the test.
        win.Close()
    End Sub

    <Fact>
    Public Sub XSProfileToolTellsOfAClickAwayFromTheCutLines()
        Dim host As ArcMapHost.ExtensionHost = StartHost()
        Using d As New Dialogs()
            d.Answer("ApForm", Sub(f) CType(Ctl(f, "cmdOK"), Button).PerformClick())
            ' The click at (1300, 2380) is away from every cut line, so nothing lies within
            ' snapping tolerance.
            ClickTool(host, "clsToolXSProfile", 1300, 2380)
            ' The message must match in full and be the only one. The ApForm answer above clicks
            ' OK if the box appears as that form.
            Assert.Equal("Plot Cross Section: No XS Cut Line found within snapping tolerance!", Assert.Single(d.Texts))
        End Using
    End Sub

    <Fact>
    Public Sub UpdateElevationsAsksToSaveAnUnsavedDocumentFirst()
        ' The host is started with an empty path rather than through StartHost, so the document
        ' has never been saved.
        Dim host As ArcMapHost.ExtensionHost = ExampleHost.StartHost("")
        Using d As New Dialogs()
            ' Cancel answers the update dialog if it shows, so the run cannot go on past it.
            d.Answer("frmXSUpdateElev", Sub(f) Press(f, "cmdCancel_Click"))
            Click(host, "clsMGeomXSUpdateElev")
            Assert.Contains("Please save the ArcMap document", Assert.Single(d.Texts))
        End Using
    End Sub

    <Fact>
    Public Sub IneffectivePositionsStopAtAnAreaWithoutHydroID()
        Dim host As ArcMapHost.ExtensionHost = StartHost()
        ' The new area has no HydroID, because AddFeature sets only the shape.
        AddFeature(host, "InEffAreas", Box(1230, 2250, 1260, 2280))
        Using d As New Dialogs()
            Click(host, "clsMGeomIneffPositions")
            Assert.Contains("HydroID for ineffective area feature OID 2 is null.", Assert.Single(d.Texts))
        End Using
        ' No positions are written at all, even for the example area, which does have a HydroID.
        Assert.Empty(Rows(host, "IneffectivePositions"))
    End Sub

    <Fact>
    Public Sub ProfilesAndPositionsOnTinTilesTakeTheTilesSurfaces()
        Dim host As ArcMapHost.ExtensionHost = StartHost(bTin:=True)
        AddFeature(host, "TerrainTiles", Box(1000, 2000, 1310, 2400))
        AddFeature(host, "TerrainTiles", Box(1290, 2000, 1600, 2400))
        Dim sLocation As String = Path.Combine(Path.GetTempPath(), "telnovik-geo-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(sLocation)
        Using d As New Dialogs()
            d.Answer("frmGridTiles", Sub(f)
                                         CType(Ctl(f, "cboLocTiles"), ComboBox).SelectedItem = "TerrainTiles"
                                         CType(Ctl(f, "cboTerrain"), ComboBox).SelectedItem = "TerrainTIN"
                                         Ctl(f, "txtLocation").Text = sLocation
                                         Ctl(f, "txtDirName").Text = "tiles"
                                         Press(f, "cmdOK_Click")
                                     End Sub)
            Click(host, "clsMGeomExtractGridTin")
            ' Tiling is switched on only after the extraction, so the four commands that follow
            ' read the tiles just cut.
            ApConfigWork.pApProgMgr.GetFunctionParamNode(ApConfig.ConfigNodeName(""), "RASPreProcessSetup", "IsTerrainTiled").InnerText = "True"
            Click(host, "clsMGeomSAConnElev")
            Click(host, "clsMGeomIneffPositions")
            Click(host, "clsMGeomSAElevRange")
            Click(host, "clsMGeomSAElevVolume")
            ' Five messages are expected: one from the extraction and one from each of the four
            ' jobs.
            AllSucceeded(d, 5)
        End Using
        ' The storage areas hold water over the TIN triangles inside them.
        Assert.All(Rows(host, "StorArea"), Sub(sa) Assert.True(Rows(host, "ElevVol").Where(Function(ev) V(ev, "SAID").Equals(V(sa, "HydroID"))).Max(Function(ev) CDbl(V(ev, "Volume"))) > 0))
        ' The connection (x 1510) lies in the east tile.
        Assert.Single(Rows(host, "SAConnections3D"))
        Assert.All(Zs(host, "SAConnections3D"), Sub(z) Assert.InRange(z, ZMin, ZMax))
        Dim r As IRow = Assert.Single(Rows(host, "IneffectivePositions"))
        ' The fraction matches the untiled run, 175 / 280 = 0.625, so the tile surface gives the
        ' same position.
        Assert.Equal(175 / 280, CDbl(V(r, "BegFrac")), 4)
        Assert.InRange(CDbl(V(r, "EndElev")), ZMin, ZMax)
    End Sub

    ''' <summary>At a debug level above none, each command first lists its input layers by tag, numbered from 1, then does its work.</summary>
    <Fact>
    Public Sub DebugLevelListsEachInputLayerAndTheJobsStillRun()
        Dim host As ArcMapHost.ExtensionHost = StartHost()
        Using d As New Dialogs()
            ' Stream lengths run before the debug level is raised, so their message is not among
            ' those counted below.
            Click(host, "clsMGeomStreamLengths")
        End Using
        Dim iLevel As Integer = ApConfigBasic.ProgDebugLevel
        ApConfigBasic.ProgDebugLevel = 1
        Try
            Using d As New Dialogs()
                ' Six jobs and the flip run in this order. Their boxes are then split into
                ' listings and the rest.
                For Each sClass As String In {"clsMGeomXSRiverNames", "clsMGeomXSBanks", "clsMGeomLatWeirRiverNames", "clsMGeomLatWeirStations", "clsMGeomLatWeirElev", "clsMGeomInWeirElev"}
                    Click(host, sClass)
                Next
                Dim map As IMap = host.Document.FocusMap
                CType(Enumerable.Range(0, map.LayerCount).Select(Function(i) map.Layer(i)).First(Function(l) l.Name = "XSCutLines"), IFeatureSelection).SelectionSet.Add(1)
                Click(host, "clsToolFlipXSCutlines")
                ' Each listing box (its title, then its "LayerN=tag" lines); every other box told of success.
                Dim listings As String() = d.Texts.Where(Function(t) ExampleHost.ListedLayers(t).Length > 0).Select(Function(t) t.Substring(0, t.IndexOf(": ") + 2) &
                    String.Join(" ", ExampleHost.ListedLayers(t))).ToArray()
                ' Six listings are expected, in run order. None of them comes from the
                ' lateral-structure river names command.
                Assert.Equal({"Assign RiverID and ReachID to XS Cut Lines: 1=XSCutLines 2=Stream2d",
                              "Bank Stations: 1=XSCutLines 2=BankLines 3=BankPoints",
                              "Stationing for Lateral Structures: 1=LateralStructures 2=Stream2d",
                              "Lateral Structures Profiles: 1=LateralStructures 2=TerrainDEM 3=LateralStructures3D",
                              "Inline Structures Profiles: 1=InlineStructures 2=TerrainDEM 3=InlineStructures3D",
                              "Flip Cross Sections: 1=XSCutLines"}, listings)
                Dim others As List(Of String) = d.Texts.Where(Function(t) ExampleHost.ListedLayers(t).Length = 0).ToList()
                ' Six boxes are not listings, and each must report success.
                Assert.Equal(6, others.Count)
                Assert.All(others, Sub(t) Assert.Contains("successfully", t))
            End Using
        Finally
            ApConfigBasic.ProgDebugLevel = iLevel
        End Try
        ' The jobs did their work: bank stations, the structure's station and profile, the selected cut line flipped.
        Assert.All(Rows(host, "XSCutLines"), Sub(r) Assert.Equal(0.4, CDbl(V(r, "LeftBank")), 2))
        Assert.Equal(140, CDbl(V(Assert.Single(Rows(host, "LateralStructures")), "ProfileM")), 3)
        Assert.Single(Rows(host, "LateralStructures3D"))
        ' The second row returned still starts at 2345, matching the flip test, where only the
        ' first row was flipped.
        Assert.Equal(2345, CType(CType(Rows(host, "XSCutLines")(1), IFeature).Shape, IPolyline).FromPoint.Y, 3)
    End Sub
End Class
