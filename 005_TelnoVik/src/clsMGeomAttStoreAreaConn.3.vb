Option Strict Off
Option Explicit On

Imports ESRI.ArcGIS.ADF.CATIDs
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Framework

''' <summary>
''' The class, interface and event IDs for COM. The class ID is written as the PremierToolbars
''' subkey name, so it has to stay the same across installs.
''' </summary>
<ComClass("6A5C8A3D-7387-478F-BEFB-45F6C4BB89D4", "3E753DBA-5DA8-4519-90C8-E1E173D3933A", "0D97F037-63A9-4506-8EEF-ABAF9F39F770")> _
Public Class clsMGeomAttStoreAreaConn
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

        ' Keeps the text after the last backslash, e.g. "{6A5C8A3D-...}" from the full CLSID key
        ' path. If there is no backslash, the index is -1 + 1 = 0 and the whole string is used.
        sName = regKey.Substring(regKey.LastIndexOf("\") + 1)
        keyBar = "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"
        ' Opens under the current user's hive with write access, which CreateSubKey below
        ' requires.
        key = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(keyBar, True)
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
            Caption = "Storage Area Connections"
        End Get
    End Property

    ''' <summary>
    ''' Positions 0 to 2 in display order. Each ID must match the ProgID of its command class
    ''' exactly.
    ''' </summary>
    Public Sub GetItemInfo(ByVal pos As Integer, ByVal itemDef As ESRI.ArcGIS.SystemUI.IItemDef) Implements ESRI.ArcGIS.SystemUI.IMenuDef.GetItemInfo
        Select Case pos
            Case 0
                itemDef.ID = "TelnoVik.clsMGeomSAConnNearest"
                itemDef.Group = False
            Case 1
                itemDef.ID = "TelnoVik.clsMGeomSAConnElev"
                itemDef.Group = False
            Case 2
                itemDef.ID = "TelnoVik.clsMGeomSAConnAll"
                ' Group = True draws a separator above the run-all command, setting it apart from
                ' the nearest and elevation items.
                itemDef.Group = True
        End Select
    End Sub

    Public ReadOnly Property ItemCount() As Integer Implements ESRI.ArcGIS.SystemUI.IMenuDef.ItemCount
        Get
            ' Three positions. Keep in step with the cases in GetItemInfo.
            ItemCount = 3
        End Get
    End Property

    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.SystemUI.IMenuDef.Name
        Get
            Name = "Storage Area Connections"
        End Get
    End Property

End Class
