' Defines a COM-registered menu that the host application queries for its caption, its name, an
' item count and, for each position, the ProgID of the command to show there. The host reads
' ItemCount and then asks GetItemInfo about each position from 0 up to that count minus one, so
' both members must describe the same list. Registering adds the class to the MxCommandBars
' component category and creates a matching subkey under the current user's PremierToolbars
' settings, and unregistering removes both.
Option Explicit On

Imports System.Runtime.InteropServices

''' <summary>
''' None of the three IDs should change, or
''' existing registrations and toolbar entries will no longer find this menu.
''' </summary>
<ComClass("1AE008B4-FEFF-4B2A-BC23-4937FEC727AC", "E9E0B20D-9D96-4CC3-9BA6-99ECC2A087BC", "E25C3AF3-A5F9-4B1A-AB61-A13D66769816")> _
Public Class clsMGeomCreateALayer
    Implements ESRI.ArcGIS.SystemUI.IMenuDef

#Region "COM Registration Function(s)"
    <ComRegisterFunction()> _
    Public Shared Sub Reg(ByVal regKey As String)
        ' Puts the class in the ArcMap command bars component category so the host can list this
        ' menu.
        ESRI.ArcGIS.ADF.CATIDs.MxCommandBars.Register(regKey)
        ' Keeps the text after the last backslash: a regKey ending in "\CLSID\{guid}" gives
        ' "{guid}", and a string with no backslash gives the whole string, since -1 + 1 is 0.
        Dim xKey As String = regKey.Substring(regKey.LastIndexOf("\") + 1)
        Dim xSubKey As String = "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"
        ' Opening with write access returns Nothing when the settings key does not exist, and in
        ' that case nothing is written.
        Dim rk As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(xSubKey, True)
        If Not (rk Is Nothing) Then
            ' CreateSubKey opens the subkey if it already exists, so registering twice does not
            ' fail; the handle is closed at once because no values are stored under it.
            rk.CreateSubKey(xKey).Close()
            rk.Close()
        End If
    End Sub

    <ComUnregisterFunction()> _
    Public Shared Sub Unreg(ByVal regKey As String)
        ' Takes the class out of the same component category that Reg added it to.
        ESRI.ArcGIS.ADF.CATIDs.MxCommandBars.Unregister(regKey)
        Dim xKey As String = regKey.Substring(regKey.LastIndexOf("\") + 1)
        Dim xSubKey As String = "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"
        Dim rk As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(xSubKey, True)
        If Not (rk Is Nothing) Then
            ' Passing False means no exception is raised when the subkey was never created.
            rk.DeleteSubKey(xKey, False)
            rk.Close()
        End If
    End Sub
#End Region

    ''' <summary>
    ''' COM needs a public parameterless constructor to create the menu.
    ''' </summary>
    Public Sub New()
    End Sub

    Public ReadOnly Property Caption() As String Implements ESRI.ArcGIS.SystemUI.IMenuDef.Caption
        Get
            Caption = "Create RAS Layers"
        End Get
    End Property

    ''' <summary>
    ''' Each position sets the ID of the command placed there; a position outside 0 to 17 leaves
    ''' itemDef unchanged.
    ''' </summary>
    Public Sub GetItemInfo(ByVal pos As Integer, ByVal itemDef As ESRI.ArcGIS.SystemUI.IItemDef) Implements ESRI.ArcGIS.SystemUI.IMenuDef.GetItemInfo
        Select Case pos
            Case 0
                ' StreamCenterlines
                itemDef.ID = "TelnoVik.clsMGeomCreateStream"
                itemDef.Group = False
            Case 1
                ' Banklines
                itemDef.ID = "TelnoVik.clsMGeomCreateBanklines"
                itemDef.Group = False
            Case 2
                ' Bank Points
                itemDef.ID = "TelnoVik.clsMGeomCreateBankPts"
                itemDef.Group = False
            Case 3
                'Flow Paths
                itemDef.ID = "TelnoVik.clsMGeomCreateFlowpaths"
                itemDef.Group = False
            Case 4
                ' XS Cut Lines
                itemDef.ID = "TelnoVik.clsMGeomCreateXScutlines"
                itemDef.Group = False
            Case 5
                ' Bridge/Culverts
                itemDef.ID = "TelnoVik.clsMGeomCreateBridge"
                itemDef.Group = False
            Case 6
                ' Ineffective Flow Areas
                itemDef.ID = "TelnoVik.clsMGeomCreateIneff"
                itemDef.Group = False
            Case 7
                ' Blocked Obstructions
                itemDef.ID = "TelnoVik.clsMGeomCreateBlocked"
                itemDef.Group = False
            Case 8
                ' Landuse (Manning's n)
                itemDef.ID = "TelnoVik.clsMGeomCreateLanduse"
                itemDef.Group = False
            Case 9
                ' Levees
                itemDef.ID = "TelnoVik.clsMGeomCreateLevees"
                itemDef.Group = False
            Case 10
                ' Levee Points
                itemDef.ID = "TelnoVik.clsMGeomCreateLeveePoints"
                itemDef.Group = False
            Case 11
                ' Inline Weirs
                itemDef.ID = "TelnoVik.clsMGeomCreateInWeir"
                itemDef.Group = False
            Case 12
                ' Lateral Weirs
                itemDef.ID = "TelnoVik.clsMGeomCreateLatWeir"
                itemDef.Group = False
            Case 13
                ' SA/2D Area
                itemDef.ID = "TelnoVik.clsMGeomCreateStoreArea"
                itemDef.Group = False
            Case 14
                'SA/2D Area Conn
                itemDef.ID = "TelnoVik.clsMGeomCreateStoreConn"
                itemDef.Group = False
            Case 15
                'Terrain Tiles
                itemDef.ID = "TelnoVik.clsMGeomCreateTerrainTile"
                itemDef.Group = False
            Case 16
                'Terrain Lines
                itemDef.ID = "TelnoVik.clsMGeomCreateTerrainLines"
                itemDef.Group = False
            Case 17
                'Create All
                itemDef.ID = "TelnoVik.clsMGeomCreateAll"
                ' Group True makes this last item begin a new group, so the host separates it from
                ' the single-layer commands above it.
                itemDef.Group = True
        End Select
    End Sub

    Public ReadOnly Property ItemCount() As Integer Implements ESRI.ArcGIS.SystemUI.IMenuDef.ItemCount
        Get
            ' Must match the Select Case in GetItemInfo: positions 0 through 17 make 18 items, and
            ' a larger count would show entries with no ID.
            ItemCount = 18
        End Get
    End Property

    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.SystemUI.IMenuDef.Name
        Get
            ' Matches Caption, so the menu's name and its displayed text are the same.
            Name = "Create RAS Layers"
        End Get
    End Property
End Class
