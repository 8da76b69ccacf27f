' Supplies the three-entry "Levees" submenu to the ArcGIS desktop host through IMenuDef, and hooks
' itself into COM registration. At registration Reg adds the class to the ArcMap command-bar
' category and creates a per-user subkey named by the class id; Unreg reverses both. The host
' reads ItemCount, which is 3, and asks GetItemInfo for positions 0 to 2.
Imports System.Windows.Forms
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.SystemUI

<ComClass(clsMGeomAttLevees.ClassId, clsMGeomAttLevees.InterfaceId, clsMGeomAttLevees.EventsId)> _
Public Class clsMGeomAttLevees
    Implements IMenuDef

#Region "COM Registration Function(s)"
    <ComRegisterFunction()> _
    Public Shared Sub Reg(ByVal regKey As String)
ESRI.ArcGIS.ADF.CATIDs.MxCommandBars.Register(regKey)
Dim name As String = regKey.Substring(regKey.LastIndexOf("\") + 1)
Dim toolbarsKeySuffix As String = "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"
' The key is opened with write access because CreateSubKey below modifies it. The returned subkey
' is closed at once, since nothing is written into it.
Dim key As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(toolbarsKeySuffix, True)
If Not key Is Nothing Then
    key.CreateSubKey(name).Close()
    key.Close()
End If
    End Sub

    <ComUnregisterFunction()> _
    Public Shared Sub Unreg(ByVal regKey As String)
ESRI.ArcGIS.ADF.CATIDs.MxCommandBars.Unregister(regKey)
Dim name As String = regKey.Substring(regKey.LastIndexOf("\") + 1)
Dim toolbarsKeySuffix As String = "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"
Dim key As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(toolbarsKeySuffix, True)
If Not key Is Nothing Then
    key.DeleteSubKey(name, False)
    key.Close()
End If
    End Sub
#End Region

#Region "COM GUIDs"
Public Const ClassId As String = "7097B5CA-33F2-45E0-9906-A08F30E02005"
Public Const InterfaceId As String = "C5F60656-2C3D-41DD-AF63-6F3FAB03CB38"
Public Const EventsId As String = "4D3DF77F-3631-4336-9E87-97946140BFBA"
#End Region


    'Constructor
    Public Sub New()
        MyBase.New()
    End Sub

    Public ReadOnly Property Caption() As String Implements IMenuDef.Caption
        Get
            Return "Levees"
        End Get
    End Property

    ''' <summary>
    ''' The profile item comes first. Positions 1 and 2 each set Group True, so a separator precedes
    ''' each of them. The IDs are ProgID strings that the host resolves to command classes.
    ''' </summary>
    Public Sub GetItemInfo(ByVal pos As Integer, ByVal itemDef As IItemDef) Implements IMenuDef.GetItemInfo
        Select Case pos
            Case 0
                itemDef.ID = "TelnoVik.clsMGeomLeveeProfile"
                itemDef.Group = False
            Case 1
                itemDef.ID = "TelnoVik.clsMGeomLeveePositions"
                itemDef.Group = True
            Case 2
                itemDef.ID = "TelnoVik.clsMGeomLeveeAll"
                itemDef.Group = True
        End Select
    End Sub

    Public ReadOnly Property ItemCount() As Integer Implements IMenuDef.ItemCount
        Get
            ' This must equal the number of handled positions; a larger value would produce a
            ' position that GetItemInfo leaves unset.
            Return 3
        End Get
    End Property

    Public ReadOnly Property Name() As String Implements IMenuDef.Name
        Get
            Return "Levees"
        End Get
    End Property

End Class
