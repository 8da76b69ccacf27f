' Supplies the four-entry "Storage Areas" submenu to the ArcGIS desktop host through IMenuDef. Reg
' and Unreg run only when the assembly is registered or unregistered for COM. They manage the
' ArcMap command-bar category entry and a per-user ArcCatalog toolbar subkey keyed by the class
' id. At runtime the host reads ItemCount, then calls GetItemInfo for each position.
Imports System.Windows.Forms
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.SystemUI

<ComClass(clsMGeomAttStoreArea.ClassId, clsMGeomAttStoreArea.InterfaceId, clsMGeomAttStoreArea.EventsId)> _
Public Class clsMGeomAttStoreArea
    Implements IMenuDef

#Region "COM Registration Function(s)"
    <ComRegisterFunction()> _
    Public Shared Sub Reg(ByVal regKey As String)
ESRI.ArcGIS.ADF.CATIDs.MxCommandBars.Register(regKey)
Dim name As String = regKey.Substring(regKey.LastIndexOf("\") + 1)
Dim toolbarsKeySuffix As String = "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"
' This uses HKEY_CURRENT_USER, so the subkey is made only for the account running the
' registration.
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
    ' Passing False as the second argument stops DeleteSubKey from throwing when the subkey is
    ' absent, so unregistering twice does not fail.
    key.DeleteSubKey(name, False)
    key.Close()
End If
    End Sub
#End Region

#Region "COM GUIDs"
Public Const ClassId As String = "CEB295C3-88BF-47BE-8EE6-2069E06E6D81"
Public Const InterfaceId As String = "EDFCE743-2232-4B26-9384-4E302CEFE972"
Public Const EventsId As String = "71451B2C-414B-4CDF-A2D4-CF6B6B40D7D9"
#End Region


    'Constructor
    Public Sub New()
        MyBase.New()
    End Sub

    Public ReadOnly Property Caption() As String Implements IMenuDef.Caption
        Get
            Return "Storage Areas"
        End Get
    End Property

    ''' <summary>
    ''' Two ungrouped entries come first, and positions 2 and 3 set Group True, so the host draws a
    ''' separator before each. Values outside 0 to 3 leave itemDef unchanged.
    ''' </summary>
    Public Sub GetItemInfo(ByVal pos As Integer, ByVal itemDef As IItemDef) Implements IMenuDef.GetItemInfo
        Select Case pos
            Case 0
                itemDef.ID = "TelnoVik.clsMGeomSAElevRange"
                itemDef.Group = False
            Case 1
                itemDef.ID = "TelnoVik.clsMGeomSAElevVolume"
                itemDef.Group = False
            Case 2
                itemDef.ID = "TelnoVik.clsMGeomSATINPts"
                itemDef.Group = True
            Case 3
                itemDef.ID = "TelnoVik.clsMGeomSAAll"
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
            Return "Storage Areas"
        End Get
    End Property

End Class
