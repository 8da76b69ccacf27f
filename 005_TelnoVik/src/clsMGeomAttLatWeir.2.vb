' Defines the "Lateral Structures" menu with four commands and registers it with the host. On COM
' registration Reg adds the class to MxCommandBars and a per-class subkey to the user's
' PremierToolbars settings; on unregistration Unreg deletes both. The host fills the menu by
' calling GetItemInfo for each position below ItemCount.
Imports System.Runtime.InteropServices

<ComClass("8155E0F5-908C-4500-A0F3-25A19387A467", "1ECCD636-8DAB-424D-A473-CE1B0EF99488", "7CA73D4E-434E-4052-B8C2-03758B91F9F3")> _
Public Class clsMGeomAttLatWeir
    Implements ESRI.ArcGIS.SystemUI.IMenuDef


#Region "COM Registration Function(s)"
    <ComRegisterFunction()> Public Shared Sub Reg(ByVal regKey As String)
        ESRI.ArcGIS.ADF.CATIDs.MxCommandBars.Register(regKey)

        Dim sToolBarKey As String

        ' For "HKEY_CLASSES_ROOT\CLSID\{guid}" this gives "{guid}"; without any backslash, -1 + 1
        ' = 0 and the full string is kept.
        Dim sToolbarName As String = regKey.Substring(regKey.LastIndexOf("\") + 1)
        sToolBarKey = "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"
        ' Opened for writing; a missing key gives Nothing and the subkey step is skipped.
        Dim regTmp As Microsoft.Win32.RegistryKey = _
            Microsoft.Win32.Registry.CurrentUser.OpenSubKey(sToolBarKey, True)

        If Not regTmp Is Nothing Then
            regTmp.CreateSubKey(sToolbarName).Close()              'Add key to toolbar
            regTmp.Close()
        End If
    End Sub

    <ComUnregisterFunction()> Public Shared Sub Unreg(ByVal regKey As String)
        ESRI.ArcGIS.ADF.CATIDs.MxCommandBars.Unregister(regKey)

        Dim sToolBarKey As String

        Dim sToolbarName As String = regKey.Substring(regKey.LastIndexOf("\") + 1)
        sToolBarKey = "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"
        Dim regTmp As Microsoft.Win32.RegistryKey = _
            Microsoft.Win32.Registry.CurrentUser.OpenSubKey(sToolBarKey, True)

        If Not regTmp Is Nothing Then
            ' False suppresses the exception for a subkey that does not exist.
            regTmp.DeleteSubKey(sToolbarName, False)
            regTmp.Close()
        End If
    End Sub

#End Region
    Public ReadOnly Property Caption() As String Implements ESRI.ArcGIS.SystemUI.IMenuDef.Caption
        Get
            Return "Lateral Structures"
        End Get
    End Property

    Public Sub GetItemInfo(ByVal pos As Integer, ByVal itemDef As ESRI.ArcGIS.SystemUI.IItemDef) Implements ESRI.ArcGIS.SystemUI.IMenuDef.GetItemInfo
        Select Case pos
            Case 0 : itemDef.ID = "TelnoVik.clsMGeomLatWeirRiverNames" : itemDef.Group = False
            Case 1 : itemDef.ID = "TelnoVik.clsMGeomLatWeirStations" : itemDef.Group = False
            ' Items 2 and 3 set Group to True, so each is preceded by a separator, while items 0
            ' and 1 share the first group.
            Case 2 : itemDef.ID = "TelnoVik.clsMGeomLatWeirElev" : itemDef.Group = True
            Case 3 : itemDef.ID = "TelnoVik.clsMGeomLatWeirAll" : itemDef.Group = True
        End Select
    End Sub

    Public ReadOnly Property ItemCount() As Integer Implements ESRI.ArcGIS.SystemUI.IMenuDef.ItemCount
        Get
            Return 4
        End Get
    End Property

    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.SystemUI.IMenuDef.Name
        Get
            Return "Lateral Structures"
        End Get
    End Property

End Class
