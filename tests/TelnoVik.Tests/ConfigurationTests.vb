Imports System.IO
Imports Xunit
Imports ESRI.APWR.ApFramework
Imports ESRI.ArcGIS.Framework
Imports TelnoVik

''' <summary>
''' A command's OnCreate loads the extension's configuration (GeoRasNetConfig.initConfig through
''' modConst.ReadXmlFile and the framework extension) into the shared state the other commands
''' read, and the preprocessing terrain options come from its RASPreProcessSetup node.
''' </summary>
Public Class ConfigurationTests

    ''' <summary>
    ''' Writes GARNEMEX-GeoRAS.xml into a new temporary folder, holding a GeoRAS node with a help
    ''' file name and the given preprocessing fragment, and returns the folder for CreateCommand to
    ''' point ApConfig.AppPath at.
    ''' </summary>
    Private Shared Function WriteConfig(ByVal sPreProcess As String) As String
        Dim sDir As String = Path.Combine(Path.GetTempPath(), "telnovik-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(sDir)
        File.WriteAllText(Path.Combine(sDir, "GARNEMEX-GeoRAS.xml"),
            "<FrameworkConfig><GeoRAS><HelpFile>GeoRAS.chm</HelpFile>" & sPreProcess & "</GeoRAS></FrameworkConfig>")
        Return sDir
    End Function

    Private Shared Sub CreateCommand(ByVal sDir As String)
        ' The trailing separator is needed because the help file is expected as the folder joined
        ' directly to "GeoRAS.chm".
        ApConfig.AppPath = sDir & "\"
        ' Clearing the loaded flag makes OnCreate read this folder's configuration instead of
        ' keeping one loaded by an earlier test.
        GeoRasNetConfig.g_bXmlLoaded = False
        Call New clsMGeomStreamElev().OnCreate(New AppRef())
    End Sub

    <Fact>
    Public Sub CommandCreationLoadsTheConfiguration()
        ' " true " with spaces and "False" with a capital letter show that the values are read
        ' regardless of spacing and case.
        Dim sDir As String = WriteConfig("<RASPreProcessSetup><IsTerrainTiled> true </IsTerrainTiled><IsTIN>False</IsTIN></RASPreProcessSetup>")
        CreateCommand(sDir)

        Assert.True(GeoRasNetConfig.g_bXmlLoaded)
        Assert.Equal("GeoRAS", GeoRasNetConfig.g_sConfigNodeName)
        Assert.Equal(sDir & "\GeoRAS.chm", GeoRasNetConfig.g_sHelpFileName)
        MiscUtil.GetPreProTerrainOptions()
        Assert.True(GeoRasNetConfig.g_bIsTiledPrePro)
        Assert.False(GeoRasNetConfig.g_bIsTINPrePro)
    End Sub

    <Fact>
    Public Sub TerrainOptionsMissingFromTheConfigurationAreSingleGrid()
        CreateCommand(WriteConfig(""))
        ' Both flags are set first, so the asserts show that a missing RASPreProcessSetup node
        ' resets them, not that they were already false.
        GeoRasNetConfig.g_bIsTiledPrePro = True
        GeoRasNetConfig.g_bIsTINPrePro = True

        MiscUtil.GetPreProTerrainOptions()

        Assert.False(GeoRasNetConfig.g_bIsTiledPrePro)
        Assert.False(GeoRasNetConfig.g_bIsTINPrePro)
    End Sub
End Class
