Option Strict Off
Option Explicit On

Imports ESRI.ArcGIS.ADF.CATIDs
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Framework

''' <summary>
''' The three GUIDs are the class, interface and event IDs. The class ID doubles as the
''' PremierToolbars subkey name, so keep it fixed.
''' </summary>
<ComClass("0068A850-A0E7-4EE6-8020-D2E18FE9772D", "5A241454-7720-4199-9679-2638B9941AAD", "1EB1422C-F26F-4A8E-8B69-26217A490DAC")> _
Public Class clsMGeomAttManning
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

        ' Takes what follows the last backslash, e.g. "{0068A850-...}" from the CLSID key path.
        sName = regKey.Substring(regKey.LastIndexOf("\") + 1)
        keyBar = "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"
        key = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(keyBar, True)
        ' Nothing here means the catalog settings path does not exist for this user. The toolbar
        ' entry is then skipped without error.
        If (Not key Is Nothing) Then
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
            key.DeleteSubKey(sName, False)
            key.Close()
        End If
    End Sub
#End Region

    Public Sub New()
    End Sub

    Public ReadOnly Property Caption() As String Implements ESRI.ArcGIS.SystemUI.IMenuDef.Caption
        Get
            Caption = "Manning's n Values"
        End Get
    End Property

    ''' <summary>
    ''' Positions 0 and 1 only. Each ID is a command ProgID that must match its class exactly.
    ''' </summary>
    Public Sub GetItemInfo(ByVal pos As Integer, ByVal itemDef As ESRI.ArcGIS.SystemUI.IItemDef) Implements ESRI.ArcGIS.SystemUI.IMenuDef.GetItemInfo
        Select Case pos
            Case 0
                itemDef.ID = "TelnoVik.clsMGeomMannLUTable"
                itemDef.Group = False
            Case 1
                itemDef.ID = "TelnoVik.clsMGeomMannExtractn"
                ' A separator is drawn above this item, so the extraction command sits apart from
                ' the lookup-table command.
                itemDef.Group = True
        End Select
    End Sub

    Public ReadOnly Property ItemCount() As Integer Implements ESRI.ArcGIS.SystemUI.IMenuDef.ItemCount
        Get
            ' Must equal the number of cases handled in GetItemInfo.
            ItemCount = 2
        End Get
    End Property

    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.SystemUI.IMenuDef.Name
        Get
            Name = "Manning's n Values"
        End Get
    End Property

End Class
