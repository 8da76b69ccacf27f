' Supplies the four-entry "Stream Centerline Attributes" submenu to the ArcGIS desktop host
' through IMenuDef. Reg and Unreg are COM registration hooks. They add or remove the class in the
' ArcMap command-bar category and a matching subkey under the user's ArcCatalog PremierToolbars
' settings. The host calls GetItemInfo with zero-based positions up to ItemCount - 1.
Imports System.Windows.Forms
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.SystemUI

<ComClass(clsMGeomAttStream.ClassId, clsMGeomAttStream.InterfaceId, clsMGeomAttStream.EventsId)> _
Public Class clsMGeomAttStream
    Implements IMenuDef

#Region "COM Registration Function(s)"
    <ComRegisterFunction()> _
    Public Shared Sub Reg(ByVal regKey As String)
' Category registration comes first and does not depend on the PremierToolbars key below, which
' may be missing.
ESRI.ArcGIS.ADF.CATIDs.MxCommandBars.Register(regKey)
Dim name As String = regKey.Substring(regKey.LastIndexOf("\") + 1)
Dim toolbarsKeySuffix As String = "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"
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
Public Const ClassId As String = "76D08BE1-A1B9-41E1-99BA-DC36F44B15FE"
Public Const InterfaceId As String = "C40C2D9E-DDB3-4B97-A504-DEBB102353F1"
Public Const EventsId As String = "A80577FA-E9B1-492C-AC7B-C85D75043627"
#End Region


    'Constructor
    Public Sub New()
        MyBase.New()
    End Sub

    Public ReadOnly Property Caption() As String Implements IMenuDef.Caption
        Get
            Return "Stream Centerline Attributes"
        End Get
    End Property

    Public Sub GetItemInfo(ByVal pos As Integer, ByVal itemDef As IItemDef) Implements IMenuDef.GetItemInfo
        ' The cases are one-based even though pos is zero-based. For example, pos 0 becomes 1 and
        ' selects clsMGeomStreamTopology, and pos 3 becomes 4 and selects clsMGeomStreamAll. Cases
        ' 3 and 4 set Group True, so a separator precedes each. Adding an entry means adding Case
        ' ItemCount + 1 and raising ItemCount.
        Select Case pos + 1
            Case 1
                itemDef.ID = "TelnoVik.clsMGeomStreamTopology"
                itemDef.Group = False
            Case 2
                itemDef.ID = "TelnoVik.clsMGeomStreamLengths"
                itemDef.Group = False
            Case 3
                itemDef.ID = "TelnoVik.clsMGeomStreamElev"
                itemDef.Group = True
            Case 4
                itemDef.ID = "TelnoVik.clsMGeomStreamAll"
                itemDef.Group = True
        End Select
    End Sub

    Public ReadOnly Property ItemCount() As Integer Implements IMenuDef.ItemCount
        Get
            ' Four matches Cases 1 to 4 after the +1 shift.
            Return 4
        End Get
    End Property

    Public ReadOnly Property Name() As String Implements IMenuDef.Name
        Get
            Return "Stream Centerline Attributes"
        End Get
    End Property

End Class
