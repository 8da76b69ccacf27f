' Defines the top-level RAS Mapping menu and registers it with COM for the ArcGIS desktop
' framework. Reg adds the class to the ArcMap command-bar category and, when the key exists, under
' the current user's ArcCatalog toolbar settings. Unreg removes both. GetItemInfo hands the
' framework nine ProgIDs in order. Some of them, such as clsMFloodInundationMapping and
' clsMFloodUtilities, are themselves menus, and the framework opens them as submenus.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Catalog

''' <summary>
''' Top-level menu for the flood mapping tools. Its class ID is the first ComClass ID.
''' </summary>
<ComClass("83521796-2C8E-4D83-87B7-3BFC40F79BF9", "0F1EE3D3-3ABF-4006-B59D-F3C5A95F7945", "95DB0731-90BB-4379-B123-69925A5288D4")> _
Public Class clsMenuFloodplainMapping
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
        RegKeyAU = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(subKey, True)
        If Not RegKeyAU Is Nothing Then
            ' CreateSubKey can return Nothing, so the handle is checked before Close. Registration
            ' then finishes without the entry instead of failing.
            Dim createdKey As Microsoft.Win32.RegistryKey = RegKeyAU.CreateSubKey(resources)
            If Not createdKey Is Nothing Then createdKey.Close()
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
            ' The entry may be missing, for example when the catalog key was absent at
            ' registration; DeleteSubKey is told not to throw in that case.
            Call RegKeyAU.DeleteSubKey(resources, False)
            RegKeyAU.Close()
        End If
    End Sub

    Public Sub New()
        MyBase.New()
    End Sub

    Public ReadOnly Property Caption() As String Implements ESRI.ArcGIS.SystemUI.IMenuDef.Caption
        Get
            Caption = "RAS Mapping"
        End Get
    End Property

    ''' <summary>
    ''' Each position maps to one ProgID, and the framework asks for positions 0 to 8 as set by
    ''' ItemCount.
    ''' </summary>
    Public Sub GetItemInfo(ByVal pos As Integer, ByVal itemDef As ESRI.ArcGIS.SystemUI.IItemDef) Implements ESRI.ArcGIS.SystemUI.IMenuDef.GetItemInfo
        Select Case pos
            Case 0
                itemDef.ID = "TelnoVik.clsMFloodLayerSetup"
                ' Every item here starts its own group, so a separator is drawn between each pair
                ' of entries.
                itemDef.Group = True
            Case 1
                itemDef.ID = "TelnoVik.clsMFloodReadRAS"
                itemDef.Group = True
            Case 2
                ' This ProgID names a menu class, so this entry appears as a cascading submenu
                ' rather than a command.
                itemDef.ID = "TelnoVik.clsMFloodInundationMapping"
                itemDef.Group = True
            Case 3
                itemDef.ID = "TelnoVik.clsMFloodVelInterp"
                itemDef.Group = True
            Case 4
                itemDef.ID = "TelnoVik.clsMFloodIceInterp"
                itemDef.Group = True
            Case 5
                itemDef.ID = "TelnoVik.clsMFloodStressInterp"
                itemDef.Group = True
            Case 6
                itemDef.ID = "TelnoVik.clsMFloodPowerInterp"
                itemDef.Group = True
            Case 7
                itemDef.ID = "TelnoVik.clsMFloodVisualization"
                itemDef.Group = True
            Case 8
                ' The last entry points to the utilities submenu, which supplies its own three
                ' items through its own GetItemInfo.
                itemDef.ID = "TelnoVik.clsMFloodUtilities"
                itemDef.Group = True
        End Select
    End Sub

    Public ReadOnly Property ItemCount() As Integer Implements ESRI.ArcGIS.SystemUI.IMenuDef.ItemCount
        Get
            ' This must equal the number of Case blocks above. A larger value would ask for
            ' positions that set nothing.
            ItemCount = 9  ' Use number of tools on menu
        End Get
    End Property

    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.SystemUI.IMenuDef.Name
        Get
            Name = "RAS Mapping"
        End Get
    End Property
End Class
