' Defines the "RAS Geometry" ArcMap menu with sixteen entries addressed by ProgID, from layer
' creation through attribute tools, extraction, terrain tiles and utilities. Its Group flags bunch
' related attribute commands behind a single separator. Reg and Unreg add and remove the class in
' the MxCommandBars category and a same-named subkey under the current user's PremierToolbars key.
' ItemCount must match the positions handled by GetItemInfo.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.SystemUI
Imports System.IO.Path
Imports Microsoft.Win32

<ComClass("CA685FB6-35A0-4A30-B1AB-E3CDD48F5A89", "20161B9B-1E18-4DE2-8E6B-B01B95C63928", "47BDFDAC-95BD-4991-B31B-E28E82C9B266")> _
Public Class clsMenuGeometry
    Implements ESRI.ArcGIS.SystemUI.IMenuDef
#Region "COM Registration Function(s)"
    <ComRegisterFunction()> Public Shared Sub Reg(ByVal regKey As String)
        ESRI.ArcGIS.Utility.CATIDs.MxCommandBars.Register(regKey)
        ' The subkey name is the last path segment, e.g. "{CA685FB6-35A0-4A30-B1AB-E3CDD48F5A89}"
        ' from a key ending in that CLSID.
        Dim toolbarName As String = regKey.Substring(regKey.LastIndexOf("\") + 1)
        Dim subkey As String = "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"
        'NOTE: only works for HKEY_CURRENT_USER, not the HKEY_LOCAL_MACHINE
        Dim regKey3 As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(subkey, True)

        ' A missing PremierToolbars key yields Nothing, and the per-user entry is then skipped
        ' without error.
        If Not (regKey3 Is Nothing) Then
            ' CreateSubKey reuses an existing subkey, and its handle is closed immediately to
            ' avoid leaving it open.
            regKey3.CreateSubKey(toolbarName).Close()
            regKey3.Close()
        End If
    End Sub
    <ComUnregisterFunction()> Public Shared Sub Unreg(ByVal regKey As String)
        ESRI.ArcGIS.Utility.CATIDs.MxCommandBars.Unregister(regKey)
        Dim toolbarName As String = regKey.Substring(regKey.LastIndexOf("\") + 1)
        Dim subkey As String = "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"
        'NOTE: only works for HKEY_CURRENT_USER, not the HKEY_LOCAL_MACHINE
        Dim regKey3 As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(subkey, True)

        If Not (regKey3 Is Nothing) Then
            ' With False, a subkey that was never created does not raise an exception.
            regKey3.DeleteSubKey(toolbarName, False)
            regKey3.Close()
        End If
    End Sub
#End Region

    Public ReadOnly Property Caption() As String Implements ESRI.ArcGIS.SystemUI.IMenuDef.Caption
        Get
            Return "RAS Geometry"
        End Get
    End Property

    ''' <summary>
    ''' Group True begins a new group and False keeps the item with the one above. The resulting
    ''' groups are {0}, {1}, {2}, {3}, {4-7}, {8-12}, {13}, {14} and {15}. Positions outside 0 to 15
    ''' leave itemDef unchanged.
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
            ' Manning starts a group that levees, ineffective and blocked (positions 5 to 7, all
            ' Group False) join.
            Case 4
                itemDef.ID = "TelnoVik.clsMGeomAttManning"
                itemDef.Group = True
            Case 5
                itemDef.ID = "TelnoVik.clsMGeomAttLevees"
                itemDef.Group = False
            Case 6
                itemDef.ID = "TelnoVik.clsMGeomAttIneff"
                itemDef.Group = False
            Case 7
                itemDef.ID = "TelnoVik.clsMGeomAttBlocked"
                itemDef.Group = False
            Case 8
                ' Bridge starts the next group, which the weir and storage-area items at positions
                ' 9 to 12 join.
                itemDef.ID = "TelnoVik.clsMGeomAttBridge"
                itemDef.Group = True
            Case 9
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
                ' Group returns to True here, so extraction, terrain tiles and utilities each get
                ' their own separator.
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
            ' Counts positions 0 through 15 in GetItemInfo; adding or removing an item means
            ' changing both.
            Return 16
        End Get
    End Property

    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.SystemUI.IMenuDef.Name
        Get
            ' Name returns the same text as Caption.
            Return "RAS Geometry"
        End Get
    End Property
End Class
