Option Strict Off
Option Explicit On

Imports ESRI.ArcGIS.ADF.CATIDs
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Framework

''' <summary>
''' COM class, interface and event IDs. The class ID is also the name Reg writes under
''' PremierToolbars, so it must stay stable for Unreg to remove that entry.
''' </summary>
<ComClass("B8A41DCE-6537-4C63-8CC2-2868067DBED5", "E4EB904A-9FB5-4368-B7CD-130177A57CD8", "F0A64517-E367-4358-BD52-6900FAC74543")> _
Public Class clsMGeomAttInWeir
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

        ' Takes the braced class ID after the last backslash of the COM key path. That name is the
        ' only link between the toolbar entry and this class.
        sName = regKey.Substring(regKey.LastIndexOf("\") + 1)
        keyBar = "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"
        key = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(keyBar, True)
        If (Not key Is Nothing) Then
            ' CreateSubKey opens the key when it already exists, so registering twice still leaves
            ' a single entry.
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
            Caption = "Inline Structures"
        End Get
    End Property

    Public Sub GetItemInfo(ByVal pos As Integer, ByVal itemDef As ESRI.ArcGIS.SystemUI.IItemDef) Implements ESRI.ArcGIS.SystemUI.IMenuDef.GetItemInfo
        ' Positions run from 0 to ItemCount - 1 in display order. Each ID is the ProgID of a
        ' command class and must match it exactly.
        Select Case pos
            Case 0
                itemDef.ID = "TelnoVik.clsMGeomInWeirRiverNames"
                itemDef.Group = False
            Case 1
                itemDef.ID = "TelnoVik.clsMGeomInWeirStations"
                itemDef.Group = False
            Case 2
                itemDef.ID = "TelnoVik.clsMGeomInWeirElev"
                ' Group = True puts a separator above the item. Because the next item also sets
                ' it, the elevation command and the run-all command each sit in their own group.
                itemDef.Group = True
            Case 3
                itemDef.ID = "TelnoVik.clsMGeomInWeirAll"
                itemDef.Group = True
        End Select
    End Sub

    Public ReadOnly Property ItemCount() As Integer Implements ESRI.ArcGIS.SystemUI.IMenuDef.ItemCount
        Get
            ' Must equal the number of positions answered in GetItemInfo.
            ItemCount = 4
        End Get
    End Property

    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.SystemUI.IMenuDef.Name
        Get
            Name = "Inline Structures"
        End Get
    End Property

End Class
