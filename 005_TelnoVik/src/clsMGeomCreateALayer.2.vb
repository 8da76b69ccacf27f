' Provides ArcMap with the Create RAS Layers menu, eighteen commands referenced by ProgID.
' Installation through regasm runs Reg, which registers the class in the ArcMap command bar
' category and creates an empty subkey, named after the class ID, under the current user's
' PremierToolbars settings; Unreg removes both. ArcMap reads ItemCount, then calls GetItemInfo for
' each position from 0 to 17 to learn each entry's ProgID and whether it starts a new group. Name
' and Caption return the same text.
Option Strict Off
Option Explicit On
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.SystemUI
Imports Microsoft.Win32
<ComClass("1AE008B4-FEFF-4B2A-BC23-4937FEC727AC", "E9E0B20D-9D96-4CC3-9BA6-99ECC2A087BC", "E25C3AF3-A5F9-4B1A-AB61-A13D66769816")> _
Public Class clsMGeomCreateALayer
    Implements IMenuDef

    ' Called when the class is registered with regasm.exe
    <ComRegisterFunction()> _
    Public Shared Sub Reg(ByVal regKey As String)
        ' Runs before the PremierToolbars step, so the category entry is made even when that key
        ' is absent.
        ESRI.ArcGIS.ADF.CATIDs.MxCommandBars.Register(regKey)

        ' For HKEY_CLASSES_ROOT\CLSID\{guid}, the text after the last backslash is {guid}; a key
        ' without any backslash is kept whole because LastIndexOf returns -1.
        Dim tmpStr As String = regKey.Substring(regKey.LastIndexOf("\") + 1)
        Dim Keyy As String = "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"
        Dim oKey As RegistryKey = Registry.CurrentUser.OpenSubKey(Keyy, True)
        ' The subkey is written only when PremierToolbars already exists for the current user;
        ' nothing here creates that parent key.
        If Not oKey Is Nothing Then
            oKey.CreateSubKey(tmpStr).Close()
            oKey.Close()
        End If
    End Sub

    ' Called when the class is unregistered with regasm.exe
    <ComUnregisterFunction()> _
    Public Shared Sub Unreg(ByVal regKey As String)
        ' Removes the category entry before the per-user subkey, mirroring the order in Reg.
        ESRI.ArcGIS.ADF.CATIDs.MxCommandBars.Unregister(regKey)

        Dim tmpStr As String = regKey.Substring(regKey.LastIndexOf("\") + 1)
        Dim Keyy As String = "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"
        Dim oKey As RegistryKey = Registry.CurrentUser.OpenSubKey(Keyy, True)
        If Not oKey Is Nothing Then
            ' DeleteSubKey does not throw when the subkey does not exist, as happens when Reg found no
            ' PremierToolbars key.
            oKey.DeleteSubKey(tmpStr, False)
            oKey.Close()
        End If
    End Sub

#Region "Properties to display the menu in ArcMap"
    Public ReadOnly Property Caption() As String Implements ESRI.ArcGIS.SystemUI.IMenuDef.Caption
        Get
            Caption = "Create RAS Layers"
        End Get
    End Property

    Public Sub GetItemInfo(ByVal pos As Integer, ByVal itemDef As ESRI.ArcGIS.SystemUI.IItemDef) Implements ESRI.ArcGIS.SystemUI.IMenuDef.GetItemInfo
        ' Every position from 0 to 16 has Group = False, so those entries form one block; only
        ' position 17 starts a new group and gets a separator above it. Inserting an entry means
        ' renumbering the later cases and raising ItemCount.
        Select Case pos
            Case 0
                itemDef.ID = "TelnoVik.clsMGeomCreateStream"
                itemDef.Group = False
            Case 1
                itemDef.ID = "TelnoVik.clsMGeomCreateBanklines"
                itemDef.Group = False
            Case 2
                itemDef.ID = "TelnoVik.clsMGeomCreateBankPts"
                itemDef.Group = False
            Case 3
                itemDef.ID = "TelnoVik.clsMGeomCreateFlowpaths"
                itemDef.Group = False
            Case 4
                itemDef.ID = "TelnoVik.clsMGeomCreateXScutlines"
                itemDef.Group = False
            Case 5
                itemDef.ID = "TelnoVik.clsMGeomCreateBridge"
                itemDef.Group = False
            Case 6
                itemDef.ID = "TelnoVik.clsMGeomCreateIneff"
                itemDef.Group = False
            Case 7
                itemDef.ID = "TelnoVik.clsMGeomCreateBlocked"
                itemDef.Group = False
            Case 8
                itemDef.ID = "TelnoVik.clsMGeomCreateLanduse"
                itemDef.Group = False
            Case 9
                itemDef.ID = "TelnoVik.clsMGeomCreateLevees"
                itemDef.Group = False
            Case 10
                itemDef.ID = "TelnoVik.clsMGeomCreateLeveePoints"
                itemDef.Group = False
            Case 11
                itemDef.ID = "TelnoVik.clsMGeomCreateInWeir"
                itemDef.Group = False
            Case 12
                itemDef.ID = "TelnoVik.clsMGeomCreateLatWeir"
                itemDef.Group = False
            Case 13
                itemDef.ID = "TelnoVik.clsMGeomCreateStoreArea"
                itemDef.Group = False
            Case 14
                itemDef.ID = "TelnoVik.clsMGeomCreateStoreConn"
                itemDef.Group = False
            Case 15
                itemDef.ID = "TelnoVik.clsMGeomCreateTerrainTile"
                itemDef.Group = False
            Case 16
                itemDef.ID = "TelnoVik.clsMGeomCreateTerrainLines"
                itemDef.Group = False
            Case 17
                itemDef.ID = "TelnoVik.clsMGeomCreateAll"
                itemDef.Group = True
        End Select
    End Sub

    Public ReadOnly Property ItemCount() As Integer Implements ESRI.ArcGIS.SystemUI.IMenuDef.ItemCount
        Get
            ' Equals the eighteen Case branches, positions 0 through 17.
            ItemCount = 18
        End Get
    End Property

    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.SystemUI.IMenuDef.Name
        Get
            Name = "Create RAS Layers"
        End Get
    End Property
#End Region

End Class
