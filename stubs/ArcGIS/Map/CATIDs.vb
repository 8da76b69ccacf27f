' Stand-in for ArcObjects (ESRI.ArcGIS.ADF.CATIDs and the older ESRI.ArcGIS.Utility.CATIDs): the
' component categories a class registers in. Registering records the class's CLSID (the last
' part of the registry key) in the category, where the ArcMap stand-in host reads it back.
Namespace ESRI.ArcGIS.ADF.CATIDs

    ''' <summary>The CLSIDs registered in one component category.</summary>
    Public Class ComponentCategory
        Private ReadOnly m_clsids As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        ''' <summary>The CLSID named at the end of a registry key such as "HKEY_CLASSES_ROOT\CLSID\{guid}".</summary>
        Private Shared Function ClsidOf(ByVal regKey As String) As String
            Dim s As String = regKey.Substring(regKey.LastIndexOf("\"c) + 1)
            Return s.Trim("{"c, "}"c)
        End Function

        Public Sub Add(ByVal regKey As String)
            SyncLock m_clsids
                m_clsids.Add(ClsidOf(regKey))
            End SyncLock
        End Sub

        Public Sub Remove(ByVal regKey As String)
            SyncLock m_clsids
                m_clsids.Remove(ClsidOf(regKey))
            End SyncLock
        End Sub

        ''' <summary>Whether the class of this CLSID (with or without braces) is registered here.</summary>
        Public Function Contains(ByVal clsid As String) As Boolean
            SyncLock m_clsids
                Return m_clsids.Contains(clsid.Trim("{"c, "}"c))
            End SyncLock
        End Function
    End Class

    ''' <summary>ArcMap commands and tools.</summary>
    Public NotInheritable Class MxCommands
        Public Shared ReadOnly Category As New ComponentCategory()
        Public Shared Sub Register(ByVal regKey As String)
            Category.Add(regKey)
        End Sub
        Public Shared Sub Unregister(ByVal regKey As String)
            Category.Remove(regKey)
        End Sub
    End Class

    ''' <summary>ArcMap menus and toolbars.</summary>
    Public NotInheritable Class MxCommandBars
        Public Shared ReadOnly Category As New ComponentCategory()
        Public Shared Sub Register(ByVal regKey As String)
            Category.Add(regKey)
        End Sub
        Public Shared Sub Unregister(ByVal regKey As String)
            Category.Remove(regKey)
        End Sub
    End Class

    ''' <summary>ArcGlobe commands.</summary>
    Public NotInheritable Class GMxCommands
        Public Shared ReadOnly Category As New ComponentCategory()
        Public Shared Sub Register(ByVal regKey As String)
            Category.Add(regKey)
        End Sub
        Public Shared Sub Unregister(ByVal regKey As String)
            Category.Remove(regKey)
        End Sub
    End Class

    ''' <summary>Commands of the map and page layout controls.</summary>
    Public NotInheritable Class ControlsCommands
        Public Shared ReadOnly Category As New ComponentCategory()
        Public Shared Sub Register(ByVal regKey As String)
            Category.Add(regKey)
        End Sub
        Public Shared Sub Unregister(ByVal regKey As String)
            Category.Remove(regKey)
        End Sub
    End Class

End Namespace

Namespace ESRI.ArcGIS.Utility.CATIDs

    ''' <summary>The older spelling of ADF.CATIDs.MxCommands: the same category.</summary>
    Public NotInheritable Class MxCommands
        Public Shared Sub Register(ByVal regKey As String)
            ESRI.ArcGIS.ADF.CATIDs.MxCommands.Register(regKey)
        End Sub
        Public Shared Sub Unregister(ByVal regKey As String)
            ESRI.ArcGIS.ADF.CATIDs.MxCommands.Unregister(regKey)
        End Sub
    End Class

    ''' <summary>The older spelling of ADF.CATIDs.MxCommandBars: the same category.</summary>
    Public NotInheritable Class MxCommandBars
        Public Shared Sub Register(ByVal regKey As String)
            ESRI.ArcGIS.ADF.CATIDs.MxCommandBars.Register(regKey)
        End Sub
        Public Shared Sub Unregister(ByVal regKey As String)
            ESRI.ArcGIS.ADF.CATIDs.MxCommandBars.Unregister(regKey)
        End Sub
    End Class

End Namespace
