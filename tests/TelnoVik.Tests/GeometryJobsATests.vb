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
        Dim d As String = AppDomain.CurrentDomain.BaseDirectory
        While Not File.Exists(Path.Combine(d, "Hydraulics.sln"))
            d = Path.GetDirectoryName(d.TrimEnd(Path.DirectorySeparatorChar))
        End While
        Dim src As String = Path.Combine(d, "stubs", "ArcMapHost", "example")
        Dim sDir As String = Path.Combine(Path.GetTempPath(), "telnovik-geo-" & Guid.NewGuid().ToString("N"), "example")
        For Each f As String In Directory.GetFiles(src, "*", SearchOption.AllDirectories)
            Dim dst As String = Path.Combine(sDir, f.Substring(src.Length + 1))
            Directory.CreateDirectory(Path.GetDirectoryName(dst))
            File.Copy(f, dst)
        Next
        Return sDir
    End Function

    ''' <summary>Answers each message box the jobs show (no one clicks in a test) and keeps its text.</summary>
    Private Class MessageBoxes
        Implements IDisposable
        Public ReadOnly Texts As New List(Of String)
        Private WithEvents m_timer As New System.Windows.Forms.Timer With {.Interval = 100}

        Public Sub New()
            m_timer.Start()
        End Sub

        Private Sub Tick(ByVal sender As Object, ByVal e As EventArgs) Handles m_timer.Tick
            For Each f As System.Windows.Forms.Form In System.Windows.Forms.Application.OpenForms.Cast(Of System.Windows.Forms.Form)().ToList()
                If Not f.GetType().Name.Contains("MessageBox") Then Continue For
                Dim fi As FieldInfo = f.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
                Texts.Add(f.Text & ": " & If(fi IsNot Nothing, CStr(fi.GetValue(f)), ""))
                f.Close()
            Next
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            m_timer.Dispose()
        End Sub
    End Class

    ''' <summary>The host started on a copy of the example (without its layers if asked), the extension's configuration loaded afresh.</summary>
    Private Shared Function StartHost(Optional ByVal bNoLayers As Boolean = False) As ArcMapHost.ExtensionHost
        Dim sDir As String = CopyExample()
        If bNoLayers Then Directory.Delete(Path.Combine(sDir, "example.gdb"), True)
        ApConfig.AppPath = AppDomain.CurrentDomain.BaseDirectory
        GeoRasNetConfig.g_bXmlLoaded = False
        Return ArcMapHost.Program.StartHost(sDir)
    End Function

    Private Shared Function Invoke(ByVal target As Object, ByVal sMethod As String, ParamArray args() As Object) As Object
        Return target.GetType().GetMethod(sMethod, BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance).Invoke(target, args)
    End Function

    ''' <summary>The focus map's feature class of this name.</summary>
    Private Shared Function FC(ByVal host As ArcMapHost.ExtensionHost, ByVal sName As String) As IFeatureClass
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
        Dim cmd As Object = host.CreateItem("TelnoVik.clsMGeomLayerSetup")
        ApConfigWork.pApProgMgr.GetFunctionNode(ApConfig.ConfigNodeName(""), "RASPreProcessSetup").InnerXml = "<IsTerrainTiled>False</IsTerrainTiled><IsTIN>True</IsTIN>"

        Assert.Equal(0, cmd.LayerSetupWp(1, host.Application))

        GeoRasNetConfig.g_bIsTINPrePro = False
        MiscUtil.GetPreProTerrainOptions()
        Assert.True(GeoRasNetConfig.g_bIsTINPrePro)
        Assert.False(GeoRasNetConfig.g_bIsTiledPrePro)
    End Sub

    <Fact>
    Public Sub CreateRasLayersMakesEachLayerWithItsFields()
        Dim host As ArcMapHost.ExtensionHost = StartHost(True)
        Dim cmd As Object = host.CreateItem("TelnoVik.clsMGeomCreateAll")

        Using boxes As New MessageBoxes()
            cmd.OnClick()
            Assert.Equal(17, boxes.Texts.Where(Function(t) t.Contains("successfully")).Count())
        End Using

        For Each sName As String In {"River", "Banks", "BankPoints", "Flowpaths", "XSCutLines", "Bridges", "InEffAreas", "BlockedObs", "LandUse", "Levees",
                                     "LeveePoints", "InlineStructures", "LateralStructures", "StorArea", "SAConnections", "TerrainTiles", "TerrainLine"}
            Assert.True(FC(host, sName) IsNot Nothing, sName)
        Next
        Assert.True(FC(host, "XSCutLines").FindField("RightBank") > 0)
        Assert.Equal(esriFieldType.esriFieldTypeString, FC(host, "Flowpaths").Fields.Field(FC(host, "Flowpaths").FindField("LineType")).Type)
    End Sub

    ''' <summary>The preprocessing terrain options in the configuration: a single TIN or grid.</summary>
    Private Shared Sub SetTerrain(ByVal bTIN As Boolean)
        ApConfigWork.pApProgMgr.GetFunctionNode(ApConfig.ConfigNodeName(""), "RASPreProcessSetup").InnerXml =
            "<IsTerrainTiled>False</IsTerrainTiled><IsTIN>" & bTIN & "</IsTIN>"
    End Sub

    <Fact>
    Public Sub StreamTopologyJoinsTheReachesAtOneNode()
        Dim host As ArcMapHost.ExtensionHost = StartHost()
        Dim cmd As Object = host.CreateItem("TelnoVik.clsMGeomStreamTopology")
        Using boxes As New MessageBoxes()
            Assert.Equal(0, cmd.GenerateFNodeTNodeWp(1, host.Application))
            Assert.Empty(boxes.Texts)
        End Using
        Dim fromNodes As List(Of Object) = Values(FC(host, "River"), "FromNode"), toNodes As List(Of Object) = Values(FC(host, "River"), "ToNode")
        Assert.Equal(toNodes(0), fromNodes(1))
        Assert.Equal(3, fromNodes.Concat(toNodes).Distinct().Count())
    End Sub

    <Fact>
    Public Sub StreamLengthsAndStationsRiseUpstream()
        Dim host As ArcMapHost.ExtensionHost = StartHost()
        Dim cmd As Object = host.CreateItem("TelnoVik.clsMGeomStreamLengths")
        Using boxes As New MessageBoxes()
            Assert.Equal(0, cmd.CalcLengthStationsWp(1, host.Application))
            Assert.Empty(boxes.Texts)
        End Using
        Dim river As IFeatureClass = FC(host, "River")
        Assert.Equal({300.0, 300.0}, Values(river, "ArcLength").Select(Function(v) CDbl(v)).ToArray())
        ' Stations from the outlet (the downstream end of reach Lower) upstream.
        Assert.Equal({300.0, 0.0}, Values(river, "FromSta").Select(Function(v) CDbl(v)).ToArray())
        Assert.Equal({600.0, 300.0}, Values(river, "ToSta").Select(Function(v) CDbl(v)).ToArray())
    End Sub

    <Fact>
    Public Sub StreamElevationsMakeTheProfilesFromTheGrid()
        Dim host As ArcMapHost.ExtensionHost = StartHost()
        Dim cmd As Object = host.CreateItem("TelnoVik.clsMGeomStreamElev")
        SetTerrain(False)
        Using boxes As New MessageBoxes()
            Assert.Equal(0, cmd.CalcRiverElevationsWp(1, host.Application))
            Assert.Empty(boxes.Texts)
        End Using
        Dim river3d As IFeatureClass = FC(host, "River3D")
        Assert.Equal(2, river3d.FeatureCount(Nothing))
        Dim pts As IPointCollection = river3d.GetFeature(1).Shape
        ' The channel bed: 99 + 0.003 (1600 - x).
        For i As Integer = 0 To pts.PointCount - 1
            Assert.InRange(pts.Point(i).Z, 99 + 0.003 * (1600 - pts.Point(i).X) - 0.3, 99 + 0.003 * (1600 - pts.Point(i).X) + 0.3)
        Next
    End Sub

    <Fact>
    Public Sub StreamAllToolsRunOnTheTin()
        Dim host As ArcMapHost.ExtensionHost = StartHost()
        Dim cmd As Object = host.CreateItem("TelnoVik.clsMGeomStreamAll")
        SetTerrain(True)
        Using boxes As New MessageBoxes()
            cmd.StreamAllWp(1, host.Application)
            Assert.Equal({"All Stream Tools: Batch process on stream centerline tools completed successfully!"}, boxes.Texts)
        End Using
        Assert.Equal({600.0, 300.0}, Values(FC(host, "River"), "ToSta").Select(Function(v) CDbl(v)).ToArray())
        Assert.Equal(2, FC(host, "River3D").FeatureCount(Nothing))
    End Sub
End Class
