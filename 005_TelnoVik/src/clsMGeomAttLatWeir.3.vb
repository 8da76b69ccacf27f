Option Strict Off
Option Explicit On

Imports ESRI.ArcGIS.ADF.CATIDs
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Framework

''' <summary>
''' Changing these GUIDs breaks the link to the category and PremierToolbars entries written by an
''' earlier Reg.
''' </summary>
<ComClass("8155E0F5-908C-4500-A0F3-25A19387A467", "1ECCD636-8DAB-424D-A473-CE1B0EF99488", "7CA73D4E-434E-4052-B8C2-03758B91F9F3")> _
Public Class clsMGeomAttLatWeir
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

        ' Yields the braced class ID, e.g. "{8155E0F5-...}" from the full CLSID key path. Unreg
        ' must derive the same name.
        sName = regKey.Substring(regKey.LastIndexOf("\") + 1)
        keyBar = "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"
        ' The second argument opens the key for writing. CreateSubKey below needs that access on
        ' this handle.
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

        ' Same derivation as in Reg, so the entry deleted is the one Reg created.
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
            Caption = "Lateral Structures"
        End Get
    End Property

    ''' <summary>
    ''' The case order is the menu order. Moving a case also moves the command on screen.
    ''' </summary>
    Public Sub GetItemInfo(ByVal pos As Integer, ByVal itemDef As ESRI.ArcGIS.SystemUI.IItemDef) Implements ESRI.ArcGIS.SystemUI.IMenuDef.GetItemInfo
        Select Case pos
            Case 0
                itemDef.ID = "TelnoVik.clsMGeomLatWeirRiverNames"
                itemDef.Group = False
            Case 1
                itemDef.ID = "TelnoVik.clsMGeomLatWeirStations"
                itemDef.Group = False
            Case 2
                itemDef.ID = "TelnoVik.clsMGeomLatWeirElev"
                ' Starts a new group with a separator above it. Case 3 does the same, so
                ' elevations and the run-all command are split apart.
                itemDef.Group = True
            Case 3
                itemDef.ID = "TelnoVik.clsMGeomLatWeirAll"
                itemDef.Group = True
        End Select
    End Sub

    Public ReadOnly Property ItemCount() As Integer Implements ESRI.ArcGIS.SystemUI.IMenuDef.ItemCount
        Get
            ' Four positions, 0 to 3. Keep this in step with the cases above.
            ItemCount = 4
        End Get
    End Property

    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.SystemUI.IMenuDef.Name
        Get
            Name = "Lateral Structures"
        End Get
    End Property

End Class
