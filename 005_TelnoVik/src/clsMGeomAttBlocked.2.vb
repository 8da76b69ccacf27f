' Defines the single-command "Blocked Obstructions" menu and the registry work done when the
' assembly is registered or unregistered for COM. Reg enrols the class in the MxCommandBars
' category and adds a subkey named after it under the user's PremierToolbars settings; Unreg
' removes both. GetItemInfo answers only position 0, which matches ItemCount.
Imports System.Runtime.InteropServices

<ComClass("8115630A-C7BE-4C0D-8E98-941B534515CD", "35788282-EE30-4D93-9641-0A9202E94339", "59B9979F-D4F2-4A5C-97DE-6BA5B0359594")> _
Public Class clsMGeomAttBlocked
    Implements ESRI.ArcGIS.SystemUI.IMenuDef


#Region "COM Registration Function(s)"
    <ComRegisterFunction()> Public Shared Sub Reg(ByVal regKey As String)
        ESRI.ArcGIS.ADF.CATIDs.MxCommandBars.Register(regKey)

        Dim sToolBarKey As String

        ' For a regKey of "HKEY_CLASSES_ROOT\CLSID\{guid}" this yields "{guid}", the name of the
        ' subkey created below.
        Dim sToolbarName As String = regKey.Substring(regKey.LastIndexOf("\") + 1)
        sToolBarKey = "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"
        Dim regTmp As Microsoft.Win32.RegistryKey = _
            Microsoft.Win32.Registry.CurrentUser.OpenSubKey(sToolBarKey, True)

        If Not regTmp Is Nothing Then
            regTmp.CreateSubKey(sToolbarName).Close()              'Add key to toolbar
            regTmp.Close()
        End If
    End Sub

    ''' <summary>
    ''' Mirrors Reg: removes the category entry first, then the toolbar subkey.
    ''' </summary>
    <ComUnregisterFunction()> Public Shared Sub Unreg(ByVal regKey As String)
        ESRI.ArcGIS.ADF.CATIDs.MxCommandBars.Unregister(regKey)

        Dim sToolBarKey As String

        Dim sToolbarName As String = regKey.Substring(regKey.LastIndexOf("\") + 1)
        sToolBarKey = "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"
        Dim regTmp As Microsoft.Win32.RegistryKey = _
            Microsoft.Win32.Registry.CurrentUser.OpenSubKey(sToolBarKey, True)

        If Not regTmp Is Nothing Then
            ' False keeps the call from throwing when the subkey was never created.
            regTmp.DeleteSubKey(sToolbarName, False)
            regTmp.Close()
        End If
    End Sub

#End Region
    Public ReadOnly Property Caption() As String Implements ESRI.ArcGIS.SystemUI.IMenuDef.Caption
        Get
            Return "Blocked Obstructions"
        End Get
    End Property

    Public Sub GetItemInfo(ByVal pos As Integer, ByVal itemDef As ESRI.ArcGIS.SystemUI.IItemDef) Implements ESRI.ArcGIS.SystemUI.IMenuDef.GetItemInfo
        Select Case pos
            ' The ID names the command placed at this slot by its ProgID.
            Case 0 : itemDef.ID = "TelnoVik.clsMGeomBlockedPositions" : itemDef.Group = False
        End Select
    End Sub

    Public ReadOnly Property ItemCount() As Integer Implements ESRI.ArcGIS.SystemUI.IMenuDef.ItemCount
        Get
            Return 1
        End Get
    End Property

    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.SystemUI.IMenuDef.Name
        Get
            Return "Blocked Obstructions"
        End Get
    End Property
End Class
