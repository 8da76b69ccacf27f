' Defines the three-command "Help" menu and the hooks that run when the assembly is registered or
' unregistered for COM. Reg enrols the class in the MxCommandBars category and creates a subkey
' named after the class ID under the user's PremierToolbars settings; Unreg removes both. The host
' reads ItemCount, then GetItemInfo fills one slot per position.
Imports System.Runtime.InteropServices

<ComClass("0BAFA16F-13A8-47AF-BF75-C444DE4510A8", "8C1A758D-FD61-49CA-8152-57A20FB71563", "C9B4F7B4-DCF3-41BB-8D24-59C7E2B1AFC9")> _
Public Class clsMenuHelp
    Implements ESRI.ArcGIS.SystemUI.IMenuDef


#Region "COM Registration Function(s)"
    <ComRegisterFunction()> Public Shared Sub Reg(ByVal regKey As String)
        ESRI.ArcGIS.ADF.CATIDs.MxCommandBars.Register(regKey)

        Dim sToolBarKey As String

        ' Keeps the segment after the last backslash, so "HKEY_CLASSES_ROOT\CLSID\{guid}" gives
        ' "{guid}".
        Dim sToolbarName As String = regKey.Substring(regKey.LastIndexOf("\") + 1)
        sToolBarKey = "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"
        Dim regTmp As Microsoft.Win32.RegistryKey = _
            Microsoft.Win32.Registry.CurrentUser.OpenSubKey(sToolBarKey, True)

        If Not regTmp Is Nothing Then
            ' CreateSubKey opens an existing subkey instead of failing, so running registration
            ' twice leaves one entry; its handle is closed at once.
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
            ' A missing subkey is ignored, so DeleteSubKey raises no exception for it.
            regTmp.DeleteSubKey(sToolbarName, False)
            regTmp.Close()
        End If

    End Sub

#End Region
    Public ReadOnly Property Caption() As String Implements ESRI.ArcGIS.SystemUI.IMenuDef.Caption
        Get
            Return "Help"
        End Get
    End Property

    Public Sub GetItemInfo(ByVal pos As Integer, ByVal itemDef As ESRI.ArcGIS.SystemUI.IItemDef) Implements ESRI.ArcGIS.SystemUI.IMenuDef.GetItemInfo
        Select Case pos
            Case 0 : itemDef.ID = "TelnoVik.clsHelpGeoRASDoc" : itemDef.Group = False
            Case 1 : itemDef.ID = "TelnoVik.clsHelpGeoRASOnWeb" : itemDef.Group = False
            ' All three items set Group to False, so the menu shows them in one group without
            ' separators.
            Case 2 : itemDef.ID = "TelnoVik.clsHelpAboutGeoRAS" : itemDef.Group = False
        End Select
    End Sub

    Public ReadOnly Property ItemCount() As Integer Implements ESRI.ArcGIS.SystemUI.IMenuDef.ItemCount
        Get
            ' Must equal the number of Case branches above.
            Return 3
        End Get
    End Property

    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.SystemUI.IMenuDef.Name
        Get
            Return "Help"
        End Get
    End Property
End Class
