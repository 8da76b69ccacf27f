Option Strict Off
Option Explicit On

Imports ESRI.ArcGIS.ADF.CATIDs
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Framework

''' <summary>
''' COM class, interface and event IDs. Reg keys the PremierToolbars entry on the class ID, so that
''' ID must not change between installs.
''' </summary>
<ComClass("7097B5CA-33F2-45E0-9906-A08F30E02005", "C5F60656-2C3D-41DD-AF63-6F3FAB03CB38", "4D3DF77F-3631-4336-9E87-97946140BFBA")> _
Public Class clsMGeomAttLevees
    Implements ESRI.ArcGIS.SystemUI.IMenuDef

#Region "COM Registration Function(s)"
    <ComRegisterFunction()> _
    Public Shared Sub Reg(ByVal regKey As String)
        ''Register the specific category ID for SystemUI Controls
        ''Register CurrentUser or LocalMachine
        '' When registering for toolbar or menu ID, it should be based on the hive you are registering under
        MxCommandBars.Register(regKey)

        Dim keyBar As String
        Dim sName As String

        Dim key As Microsoft.Win32.RegistryKey

        ' The registration key path ends in the braced class ID, and only that last segment is
        ' used as the subkey name.
        sName = regKey.Substring(regKey.LastIndexOf("\") + 1)
        keyBar = "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"
        key = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(keyBar, True)
        If (Not key Is Nothing) Then
            ' Writes under the current user's hive only. Other accounts on the machine do not get
            ' the premier toolbar entry.
            key.CreateSubKey(sName).Close()
            key.Close()
        End If
    End Sub

    <ComUnregisterFunction()> _
    Public Shared Sub Unreg(ByVal regKey As String)
        ''Unregister the specific category ID for SystemUI Controls
        ''Unregister CurrentUser or LocalMachine
        '' When unregistering for toolbar or menu ID, it should be based on the hive you are registering under
        MxCommandBars.Unregister(regKey)

        Dim keyBar As String
        Dim sName As String

        Dim key As Microsoft.Win32.RegistryKey

        sName = regKey.Substring(regKey.LastIndexOf("\") + 1)
        keyBar = "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"
        key = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(keyBar, True)
        If (Not key Is Nothing) Then
            ' Removes only the subkey named after this class. Entries that other menus of the
            ' extension add under the same parent remain.
            key.DeleteSubKey(sName, False)
            key.Close()
        End If
    End Sub
#End Region

    Public Sub New()
    End Sub

    Public ReadOnly Property Caption() As String Implements ESRI.ArcGIS.SystemUI.IMenuDef.Caption
        Get
            Caption = "Levees"
        End Get
    End Property

    ''' <summary>
    ''' Each ID must be the exact ProgID of a command class, answered for positions 0 to ItemCount -
    ''' 1.
    ''' </summary>
    Public Sub GetItemInfo(ByVal pos As Integer, ByVal itemDef As ESRI.ArcGIS.SystemUI.IItemDef) Implements ESRI.ArcGIS.SystemUI.IMenuDef.GetItemInfo
        Select Case pos
            Case 0
                itemDef.ID = "TelnoVik.clsMGeomLeveeProfile"
                itemDef.Group = False
            Case 1
                itemDef.ID = "TelnoVik.clsMGeomLeveePositions"
                ' Group = True draws a separator above this item. The next item sets it too, so
                ' each gets its own group.
                itemDef.Group = True
            Case 2
                itemDef.ID = "TelnoVik.clsMGeomLeveeAll"
                itemDef.Group = True
        End Select
    End Sub

    Public ReadOnly Property ItemCount() As Integer Implements ESRI.ArcGIS.SystemUI.IMenuDef.ItemCount
        Get
            ' Must match the three positions handled in GetItemInfo.
            ItemCount = 3
        End Get
    End Property

    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.SystemUI.IMenuDef.Name
        Get
            Name = "Levees"
        End Get
    End Property

End Class
