Imports System.IO
Imports Path = System.IO.Path
Imports ESRI.APWR.ApFramework
Imports TelnoVik

''' <summary>The host's example data copied for a test, the host started on a folder, and the layers a command's debug listing names, as the job tests share them.</summary>
Friend NotInheritable Class ExampleHost

    ''' <summary>A copy of the host's example (found above the test's own folder) in sDir; returns sDir.</summary>
    Friend Shared Function CopyExample(ByVal sDir As String) As String
        Dim d As String = AppDomain.CurrentDomain.BaseDirectory
        While Not File.Exists(Path.Combine(d, "Hydraulics.sln"))
            d = Path.GetDirectoryName(d.TrimEnd(Path.DirectorySeparatorChar))
        End While
        Dim src As String = Path.Combine(d, "stubs", "ArcMapHost", "example")
        For Each f As String In Directory.GetFiles(src, "*", SearchOption.AllDirectories)
            Dim dst As String = Path.Combine(sDir, f.Substring(src.Length + 1))
            Directory.CreateDirectory(Path.GetDirectoryName(dst))
            File.Copy(f, dst)
        Next
        Return sDir
    End Function

    ''' <summary>The host started on a folder, the extension's configuration loaded afresh.</summary>
    Friend Shared Function StartHost(ByVal sDir As String) As ArcMapHost.ExtensionHost
        ApConfig.AppPath = AppDomain.CurrentDomain.BaseDirectory
        GeoRasNetConfig.g_bXmlLoaded = False
        Return ArcMapHost.Program.StartHost(sDir)
    End Function

    ''' <summary>The "LayerN=tag" lines of a command's layer listing box, in order.</summary>
    Friend Shared Function ListedLayers(ByVal sText As String) As String()
        Return Text.RegularExpressions.Regex.Matches(sText, "\bLayer(\d+)=(.*?)\r?$", Text.RegularExpressions.RegexOptions.Multiline).Cast(Of Text.RegularExpressions.Match)().Select(Function(m) m.Groups(1).Value & "=" & m.Groups(2).Value).ToArray()
    End Function
End Class
