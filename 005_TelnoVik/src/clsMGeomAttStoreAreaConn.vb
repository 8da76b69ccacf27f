' Supplies the three-entry "Storage Area Connections" submenu to the ArcGIS desktop host through
' IMenuDef. Registering the assembly for COM calls Reg, which adds the class to the ArcMap
' command-bar category and ensures a per-user ArcCatalog PremierToolbars subkey named after the
' class id; Unreg deletes both. ItemCount and GetItemInfo then describe the entries when the host
' builds the menu.
Imports System.Windows.Forms
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.SystemUI

<ComClass(clsMGeomAttStoreAreaConn.ClassId, clsMGeomAttStoreAreaConn.InterfaceId, clsMGeomAttStoreAreaConn.EventsId)> _
Public Class clsMGeomAttStoreAreaConn
    Implements IMenuDef

#Region "COM Registration Function(s)"
    ''' <summary>
    ''' CreateSubKey opens the subkey if it already exists, so registering again does not fail.
    ''' </summary>
    <ComRegisterFunction()> _
    Public Shared Sub Reg(ByVal regKey As String)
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
''' <summary>
''' ClassId is the CLSID whose braced form Reg and Unreg take from the end of regKey, so it also
''' names the per-user subkey.
''' </summary>
Public Const ClassId As String = "6A5C8A3D-7387-478F-BEFB-45F6C4BB89D4"
Public Const InterfaceId As String = "3E753DBA-5DA8-4519-90C8-E1E173D3933A"
Public Const EventsId As String = "0D97F037-63A9-4506-8EEF-ABAF9F39F770"
#End Region


    'Constructor
    Public Sub New()
        MyBase.New()
    End Sub

    Public ReadOnly Property Caption() As String Implements IMenuDef.Caption
        Get
            Return "Storage Area Connections"
        End Get
    End Property

    ''' <summary>
    ''' Only position 2 sets Group True, so a single separator falls between clsMGeomSAConnElev and
    ''' clsMGeomSAConnAll.
    ''' </summary>
    Public Sub GetItemInfo(ByVal pos As Integer, ByVal itemDef As IItemDef) Implements IMenuDef.GetItemInfo
        Select Case pos
            Case 0
                itemDef.ID = "TelnoVik.clsMGeomSAConnNearest"
                itemDef.Group = False
            Case 1
                itemDef.ID = "TelnoVik.clsMGeomSAConnElev"
                itemDef.Group = False
            Case 2
                itemDef.ID = "TelnoVik.clsMGeomSAConnAll"
                itemDef.Group = True
        End Select
    End Sub

    Public ReadOnly Property ItemCount() As Integer Implements IMenuDef.ItemCount
        Get
            Return 3
        End Get
    End Property

    Public ReadOnly Property Name() As String Implements IMenuDef.Name
        Get
            Return "Storage Area Connections"
        End Get
    End Property

End Class
