' Defines a four-command submenu and registers it with COM for the ArcGIS desktop framework. Reg
' puts the class in the ArcMap command-bar category and, when present, under the current user's
' ArcCatalog toolbar settings, keyed by the class ID taken from the registration path. Unreg
' removes both. The RAS Geometry menu lists this class's ProgID, and the framework then reads
' ItemCount and calls GetItemInfo per position.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Catalog

''' <summary>
''' Submenu at position 8 of the RAS Geometry menu. Its class ID is the first ComClass ID.
''' </summary>
<ComClass("FBD53828-B16D-4AE5-8D8B-CED880063A54", "B6E1EBE6-B36A-4D7A-AB02-052210E6C85D", "EB038F2E-E479-4600-B6A2-43D97510D211")> _
Public Class clsMGeomAttBridge
    Implements IMenuDef
    '
    ' Menu registration
    '
    <ComRegisterFunction()> _
    Public Shared Sub Reg(ByVal regKey As String)
        MxCommandBars.Register(regKey)

        ' The text after the last backslash is the class ID. For example,
        ' "HKEY_CLASSES_ROOT\CLSID\{FBD53828-B16D-4AE5-8D8B-CED880063A54}" gives
        ' "{FBD53828-B16D-4AE5-8D8B-CED880063A54}".
        Dim resources As String = regKey.Substring(regKey.LastIndexOf("\") + 1)
        Dim subKey As String = "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"

        Dim RegKeyAU As Microsoft.Win32.RegistryKey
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
            Caption = "Bridges/Culverts"
        End Get
    End Property

    ''' <summary>
    ''' The order of the Case blocks is the order shown on the menu. Positions 0 and 1 form one
    ''' block.
    ''' </summary>
    Public Sub GetItemInfo(ByVal pos As Integer, ByVal itemDef As ESRI.ArcGIS.SystemUI.IItemDef) Implements ESRI.ArcGIS.SystemUI.IMenuDef.GetItemInfo
        Select Case pos
            Case 0
                itemDef.ID = "TelnoVik.clsMGeomBridgeRiverNames"
                itemDef.Group = False
            Case 1
                itemDef.ID = "TelnoVik.clsMGeomBridgeStations"
                itemDef.Group = False
            Case 2
                itemDef.ID = "TelnoVik.clsMGeomBridgeElev"
                ' Positions 2 and 3 each start a group, so separators appear above both of them.
                itemDef.Group = True
            Case 3
                itemDef.ID = "TelnoVik.clsMGeomBridgeAll"
                itemDef.Group = True
        End Select
    End Sub

    Public ReadOnly Property ItemCount() As Integer Implements ESRI.ArcGIS.SystemUI.IMenuDef.ItemCount
        Get
            ItemCount = 4  ' Use number of tools on menu
        End Get
    End Property

    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.SystemUI.IMenuDef.Name
        Get
            Name = "Bridges/Culverts"
        End Get
    End Property
End Class
