Option Strict Off
Option Explicit On

Imports ESRI.ArcGIS.ADF.CATIDs
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Framework

''' <summary>
''' COM class, interface and event IDs. Reg uses the class ID as the PremierToolbars entry name, so
''' changing it leaves earlier entries behind.
''' </summary>
<ComClass("76D08BE1-A1B9-41E1-99BA-DC36F44B15FE", "C40C2D9E-DDB3-4B97-A504-DEBB102353F1", "A80577FA-E9B1-492C-AC7B-C85D75043627")> _
Public Class clsMGeomAttStream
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

        ' The registration key path ends in the braced class ID, and only that segment becomes the
        ' toolbar entry name.
        sName = regKey.Substring(regKey.LastIndexOf("\") + 1)
        keyBar = "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"
        key = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(keyBar, True)
        ' Nothing here means this user has no catalog settings key yet. The premier toolbar entry
        ' is then skipped without raising an error.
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

        ' Derived the same way as in Reg, so the deleted subkey is the one Reg created.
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

    ''' <summary>
    ''' Caption is the text shown on the submenu. Name below identifies it to the framework. They
    ''' are kept identical here.
    ''' </summary>
    Public ReadOnly Property Caption() As String Implements ESRI.ArcGIS.SystemUI.IMenuDef.Caption
        Get
            Caption = "Stream Centerline Attributes"
        End Get
    End Property

    Public Sub GetItemInfo(ByVal pos As Integer, ByVal itemDef As ESRI.ArcGIS.SystemUI.IItemDef) Implements ESRI.ArcGIS.SystemUI.IMenuDef.GetItemInfo
        Select Case pos
            Case 0
                itemDef.ID = "TelnoVik.clsMGeomStreamTopology"
                itemDef.Group = False
            Case 1
                itemDef.ID = "TelnoVik.clsMGeomStreamLengths"
                itemDef.Group = False
            Case 2
                itemDef.ID = "TelnoVik.clsMGeomStreamElev"
                ' Group = True places a separator above this item. Case 3 sets it too, so
                ' elevations and the run-all command sit in separate groups.
                itemDef.Group = True
            Case 3
                itemDef.ID = "TelnoVik.clsMGeomStreamAll"
                itemDef.Group = True
        End Select
    End Sub

    Public ReadOnly Property ItemCount() As Integer Implements ESRI.ArcGIS.SystemUI.IMenuDef.ItemCount
        Get
            ItemCount = 4
        End Get
    End Property

    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.SystemUI.IMenuDef.Name
        Get
            Name = "Stream Centerline Attributes"
        End Get
    End Property

End Class
