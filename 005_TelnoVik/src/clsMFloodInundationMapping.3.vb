' Defines a two-entry submenu and handles its COM registration. Reg and Unreg mirror each other.
' Both put the class into, or take it out of, the ArcMap command-bar category and the current
' user's ArcCatalog toolbar key, keyed by the class ID cut from the registration path. The
' top-level RAS Mapping menu lists this class's ProgID. The framework then queries ItemCount and
' GetItemInfo here to fill the submenu.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Catalog

''' <summary>
''' Submenu placed in the RAS Mapping menu. Its class ID is the first ComClass ID.
''' </summary>
<ComClass("1739AA5F-8ACA-4706-94EB-05099D6F1E16", "22A84C1D-9E52-40A9-A7A2-031B7E13A511", "CA72BEF9-01A9-4DD0-A51D-BBFCC6F9802B")> _
Public Class clsMFloodInundationMapping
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
            ' CreateSubKey opens the entry if it already exists, so registering twice still leaves
            ' one key. The returned handle is closed at once because only the key's presence
            ' matters.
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
            ' Passing False keeps a missing entry from raising an error, so unregistering still
            ' succeeds when the entry was never made.
            Call RegKeyAU.DeleteSubKey(resources, False)
            RegKeyAU.Close()
        End If
    End Sub

    Public Sub New()
        MyBase.New()
    End Sub

    Public ReadOnly Property Caption() As String Implements ESRI.ArcGIS.SystemUI.IMenuDef.Caption
        Get
            Caption = "Inundation Mapping"
        End Get
    End Property

    Public Sub GetItemInfo(ByVal pos As Integer, ByVal itemDef As ESRI.ArcGIS.SystemUI.IItemDef) Implements ESRI.ArcGIS.SystemUI.IMenuDef.GetItemInfo
        Select Case pos
            Case 0
                itemDef.ID = "TelnoVik.clsMFloodWaterSurface"
                itemDef.Group = False
            Case 1
                itemDef.ID = "TelnoVik.clsMFloodGRIDIntersection"
                ' Group set to True starts a new group, so a separator is drawn above this second
                ' item.
                itemDef.Group = True
        End Select
    End Sub

    Public ReadOnly Property ItemCount() As Integer Implements ESRI.ArcGIS.SystemUI.IMenuDef.ItemCount
        Get
            ItemCount = 2  ' Use number of tools on menu
        End Get
    End Property

    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.SystemUI.IMenuDef.Name
        Get
            Name = "Inundation Mapping"
        End Get
    End Property
End Class
