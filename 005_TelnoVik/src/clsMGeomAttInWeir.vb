' Supplies the "Inline Structures" submenu to the ArcGIS desktop host through IMenuDef, and
' registers it when the assembly is registered for COM. Reg and Unreg run only at registration
' time. Later the host reads ItemCount and then calls GetItemInfo for positions 0 through
' ItemCount - 1, so the count and the Select Case branches must stay in step.
Imports System.Windows.Forms
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.SystemUI

<ComClass(clsMGeomAttInWeir.ClassId, clsMGeomAttInWeir.InterfaceId, clsMGeomAttInWeir.EventsId)> _
Public Class clsMGeomAttInWeir
    Implements IMenuDef

#Region "COM Registration Function(s)"
    ''' <summary>
    ''' regKey is the class registry path, and the text after its last backslash is the braced class
    ''' id, which names the per-user toolbar subkey. If there is no backslash, LastIndexOf gives -1,
    ''' so the whole string is used.
    ''' </summary>
    <ComRegisterFunction()> _
    Public Shared Sub Reg(ByVal regKey As String)
ESRI.ArcGIS.ADF.CATIDs.MxCommandBars.Register(regKey)
Dim name As String = regKey.Substring(regKey.LastIndexOf("\") + 1)
Dim toolbarsKeySuffix As String = "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"
Dim key As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(toolbarsKeySuffix, True)
' The PremierToolbars key may not exist for this user. In that case OpenSubKey returns Nothing and
' only the command-bar category entry is written.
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
Public Const ClassId As String = "B8A41DCE-6537-4C63-8CC2-2868067DBED5"
Public Const InterfaceId As String = "E4EB904A-9FB5-4368-B7CD-130177A57CD8"
Public Const EventsId As String = "F0A64517-E367-4358-BD52-6900FAC74543"
#End Region


    'Constructor
    Public Sub New()
        MyBase.New()
    End Sub

    Public ReadOnly Property Caption() As String Implements IMenuDef.Caption
        Get
            Return "Inline Structures"
        End Get
    End Property

    ''' <summary>
    ''' Setting Group to True on positions 2 and 3 makes the host place a separator before each of
    ''' them. Any position other than 0 to 3 leaves itemDef unchanged.
    ''' </summary>
    Public Sub GetItemInfo(ByVal pos As Integer, ByVal itemDef As IItemDef) Implements IMenuDef.GetItemInfo
        Select Case pos
            Case 0
                itemDef.ID = "TelnoVik.clsMGeomInWeirRiverNames"
                itemDef.Group = False
            Case 1
                itemDef.ID = "TelnoVik.clsMGeomInWeirStations"
                itemDef.Group = False
            Case 2
                itemDef.ID = "TelnoVik.clsMGeomInWeirElev"
                itemDef.Group = True
            Case 3
                itemDef.ID = "TelnoVik.clsMGeomInWeirAll"
                itemDef.Group = True
        End Select
    End Sub

    Public ReadOnly Property ItemCount() As Integer Implements IMenuDef.ItemCount
        Get
            Return 4
        End Get
    End Property

    Public ReadOnly Property Name() As String Implements IMenuDef.Name
        Get
            Return "Inline Structures"
        End Get
    End Property

End Class
