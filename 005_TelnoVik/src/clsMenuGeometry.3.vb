' Defines the top-level RAS Geometry menu and registers it with COM for the ArcGIS desktop
' framework. Reg puts the class into the ArcMap command-bar category and, when present, under the
' current user's ArcCatalog toolbar key, named by the class ID. Unreg removes both. The framework
' reads ItemCount, 16, and calls GetItemInfo for positions 0 to 15. Some returned ProgIDs, for
' example clsMGeomAttBlocked and clsMGeomAttBridge, are submenus that supply their own items the
' same way.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Catalog

''' <summary>
''' Top-level menu for the geometry tools. Its class ID is the first ComClass ID.
''' </summary>
<ComClass("CA685FB6-35A0-4A30-B1AB-E3CDD48F5A89", "20161B9B-1E18-4DE2-8E6B-B01B95C63928", "47BDFDAC-95BD-4991-B31B-E28E82C9B266")> _
Public Class clsMenuGeometry
    Implements IMenuDef
    '
    ' Menu registration
    '
    <ComRegisterFunction()> _
    Public Shared Sub Reg(ByVal regKey As String)
        MxCommandBars.Register(regKey)

        Dim resources As String = regKey.Substring(regKey.LastIndexOf("\") + 1)
        Dim subKey As String = "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"

        Dim RegKeyAU As Microsoft.Win32.RegistryKey
        ' When the ArcCatalog settings key does not exist for this user, the writable open returns
        ' Nothing. In that case only the ArcMap registration is done.
        RegKeyAU = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(subKey, True)
        If Not RegKeyAU Is Nothing Then
            Call RegKeyAU.CreateSubKey(resources).Close()
            RegKeyAU.Close()
        End If
    End Sub
    <ComUnregisterFunction()> _
    Public Shared Sub Unreg(ByVal regKey As String)
        MxCommandBars.Unregister(regKey)

        Dim resources As String = regKey.Substring(regKey.LastIndexOf("\") + 1)
        Dim subKey As String = "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"
        Dim RegKeyAU As Microsoft.Win32.RegistryKey
        RegKeyAU = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(subKey, True)
        If Not RegKeyAU Is Nothing Then
            Call RegKeyAU.DeleteSubKey(resources, False)
            RegKeyAU.Close()
        End If
    End Sub

    Public Sub New()
        MyBase.New()
    End Sub

    Public ReadOnly Property Caption() As String Implements ESRI.ArcGIS.SystemUI.IMenuDef.Caption
        Get
            Caption = "RAS Geometry"
        End Get
    End Property

    ''' <summary>
    ''' Position order is menu order. Inserting an entry means renumbering every later Case and
    ''' raising ItemCount by one.
    ''' </summary>
    Public Sub GetItemInfo(ByVal pos As Integer, ByVal itemDef As ESRI.ArcGIS.SystemUI.IItemDef) Implements ESRI.ArcGIS.SystemUI.IMenuDef.GetItemInfo
        Select Case pos
            Case 0
                itemDef.ID = "TelnoVik.clsMGeomCreateALayer"
                itemDef.Group = True
            Case 1
                itemDef.ID = "TelnoVik.clsMGeomLayerSetup"
                itemDef.Group = True
            Case 2
                itemDef.ID = "TelnoVik.clsMGeomAttStream"
                itemDef.Group = True
            Case 3
                itemDef.ID = "TelnoVik.clsMGeomAttXSCutlines"
                itemDef.Group = True
            Case 4
                itemDef.ID = "TelnoVik.clsMGeomAttManning"
                itemDef.Group = True
            Case 5
                itemDef.ID = "TelnoVik.clsMGeomAttLevees"
                ' Positions 5, 6 and 7 do not start groups, so they sit under position 4 with no
                ' separators between them.
                itemDef.Group = False
            Case 6
                itemDef.ID = "TelnoVik.clsMGeomAttIneff"
                itemDef.Group = False
            Case 7
                ' The IDs at positions 7 and 8 name menu classes, so they open as submenus of this
                ' menu.
                itemDef.ID = "TelnoVik.clsMGeomAttBlocked"
                itemDef.Group = False
            Case 8
                itemDef.ID = "TelnoVik.clsMGeomAttBridge"
                itemDef.Group = True
            Case 9
                ' Positions 9 to 12 run on without separators, and position 13 starts the next
                ' group.
                itemDef.ID = "TelnoVik.clsMGeomAttInWeir"
                itemDef.Group = False
            Case 10
                itemDef.ID = "TelnoVik.clsMGeomAttLatWeir"
                itemDef.Group = False
            Case 11
                itemDef.ID = "TelnoVik.clsMGeomAttStoreArea"
                itemDef.Group = False
            Case 12
                itemDef.ID = "TelnoVik.clsMGeomAttStoreAreaConn"
                itemDef.Group = False
            Case 13
                itemDef.ID = "TelnoVik.clsMGeomExtract"
                itemDef.Group = True
            Case 14
                itemDef.ID = "TelnoVik.clsMGeomTerrainTiles"
                itemDef.Group = True
            Case 15
                itemDef.ID = "TelnoVik.clsMGeomPreProUtils"
                itemDef.Group = True

        End Select
    End Sub

    Public ReadOnly Property ItemCount() As Integer Implements ESRI.ArcGIS.SystemUI.IMenuDef.ItemCount
        Get
            ' Sixteen matches the Case blocks numbered 0 to 15. Changing one without the other
            ' leaves entries unset or hidden.
            ItemCount = 16  ' Use number of tools on menu
        End Get
    End Property

    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.SystemUI.IMenuDef.Name
        Get
            Name = "RAS Geometry"
        End Get
    End Property
End Class
