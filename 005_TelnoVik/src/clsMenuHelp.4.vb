' Defines the "Help" ArcMap menu of three ungrouped entries, addressed by ProgID, for
' documentation, a web page and an about item. Reg and Unreg add and remove the class in the
' MxCommandBars category and a subkey named after the class key under the current user's
' ArcCatalog PremierToolbars key. ItemCount and GetItemInfo must agree on the three positions.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.SystemUI
Imports System.IO.Path
Imports Microsoft.Win32

<ComClass("0BAFA16F-13A8-47AF-BF75-C444DE4510A8", "8C1A758D-FD61-49CA-8152-57A20FB71563", "C9B4F7B4-DCF3-41BB-8D24-59C7E2B1AFC9")> _
Public Class clsMenuHelp
    Implements ESRI.ArcGIS.SystemUI.IMenuDef
#Region "COM Registration Function(s)"
    <ComRegisterFunction()> Public Shared Sub Reg(ByVal regKey As String)
        ESRI.ArcGIS.Utility.CATIDs.MxCommandBars.Register(regKey)
        ' Everything after the last backslash becomes the subkey name, e.g.
        ' "{0BAFA16F-13A8-47AF-BF75-C444DE4510A8}" from a key ending in that CLSID.
        Dim toolbarName As String = regKey.Substring(regKey.LastIndexOf("\") + 1)
        Dim subkey As String = "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"
        'NOTE: only works for HKEY_CURRENT_USER, not the HKEY_LOCAL_MACHINE
        Dim regKey3 As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(subkey, True)

        ' When PremierToolbars does not exist, OpenSubKey returns Nothing and only the category
        ' registration takes effect.
        If Not (regKey3 Is Nothing) Then
            ' An existing subkey is opened instead of duplicated, and the handle is closed at
            ' once.
            regKey3.CreateSubKey(toolbarName).Close()
            regKey3.Close()
        End If
    End Sub
    ''' <summary>
    ''' Reverses Reg. When the toolbar subkey is absent, nothing is deleted and the key is still closed.
    ''' </summary>
    <ComUnregisterFunction()> Public Shared Sub Unreg(ByVal regKey As String)
        ESRI.ArcGIS.Utility.CATIDs.MxCommandBars.Unregister(regKey)
        Dim toolbarName As String = regKey.Substring(regKey.LastIndexOf("\") + 1)
        Dim subkey As String = "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"
        'NOTE: only works for HKEY_CURRENT_USER, not the HKEY_LOCAL_MACHINE
        Dim regKey3 As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(subkey, True)

        If Not (regKey3 Is Nothing) Then
            regKey3.DeleteSubKey(toolbarName, False)
            regKey3.Close()
        End If
    End Sub
#End Region

    Public ReadOnly Property Caption() As String Implements ESRI.ArcGIS.SystemUI.IMenuDef.Caption
        Get
            Return "Help"
        End Get
    End Property

    ''' <summary>
    ''' All three items use Group False, so no separator is drawn between them; any other position
    ''' leaves itemDef unchanged.
    ''' </summary>
    Public Sub GetItemInfo(ByVal pos As Integer, ByVal itemDef As ESRI.ArcGIS.SystemUI.IItemDef) Implements ESRI.ArcGIS.SystemUI.IMenuDef.GetItemInfo
        Select Case pos
            Case 0
                itemDef.ID = "TelnoVik.clsHelpGeoRASDoc"
                itemDef.Group = False
            Case 1
                itemDef.ID = "TelnoVik.clsHelpGeoRASOnWeb"
                itemDef.Group = False
            Case 2
                itemDef.ID = "TelnoVik.clsHelpAboutGeoRAS"
                itemDef.Group = False
        End Select
    End Sub

    Public ReadOnly Property ItemCount() As Integer Implements ESRI.ArcGIS.SystemUI.IMenuDef.ItemCount
        Get
            ' Matches Case branches 0, 1 and 2 in GetItemInfo.
            Return 3
        End Get
    End Property

    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.SystemUI.IMenuDef.Name
        Get
            ' Name returns the same text as Caption.
            Return "Help"
        End Get
    End Property

End Class
