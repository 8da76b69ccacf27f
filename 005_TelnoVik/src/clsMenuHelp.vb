' Defines the three-entry "Help" menu. The host reads ItemCount and then calls GetItemInfo for
' positions 0, 1 and 2 to get the command IDs. Reg and Unreg are invoked by COM registration. They
' list the class in the MxCommandBars category and maintain an empty per-user subkey, named after
' the class ID, under the PremierToolbars settings key, but only when that key already exists.
Imports ESRI.ArcGIS.SystemUI
Imports System.Runtime.InteropServices
Imports Microsoft.Win32

<ComClass("0BAFA16F-13A8-47AF-BF75-C444DE4510A8", "8C1A758D-FD61-49CA-8152-57A20FB71563", "C9B4F7B4-DCF3-41BB-8D24-59C7E2B1AFC9")> _
Public Class clsMenuHelp
    Implements IMenuDef

    <ComRegisterFunction()> Public Shared Sub Reg(ByVal regKey As String)
        ESRI.ArcGIS.ADF.CATIDs.MxCommandBars.Register(regKey)
        ' For "HKEY_CLASSES_ROOT\CLSID\{0BAFA16F-13A8-47AF-BF75-C444DE4510A8}", LastIndexOf finds
        ' the backslash before the brace and Substring returns
        ' "{0BAFA16F-13A8-47AF-BF75-C444DE4510A8}".
        Dim mxtbCurrent As String = regKey.Substring(regKey.LastIndexOf("\") + 1)
        Const sRegPathToolbars As String = "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"
        ' Opening with write access is needed for CreateSubKey. If the settings key is missing,
        ' OpenSubKey gives Nothing and the subkey step is skipped.
        Dim regToolbarsKey As RegistryKey = Registry.CurrentUser.OpenSubKey(sRegPathToolbars, True)
        If (Not regToolbarsKey Is Nothing) Then
            ' An existing subkey is simply reopened, so re-registration leaves one key, which is
            ' closed immediately because nothing is stored in it.
            regToolbarsKey.CreateSubKey(mxtbCurrent).Close()
            regToolbarsKey.Close()
        End If
    End Sub

    ''' <summary>
    ''' Removes what Reg added. A subkey that was never created is skipped without error.
    ''' </summary>
    <ComUnregisterFunction()> Public Shared Sub Unreg(ByVal regKey As String)
        ' The class leaves the category first, and its per-user subkey is removed afterwards.
        ESRI.ArcGIS.ADF.CATIDs.MxCommandBars.Unregister(regKey)
        Dim mxtbCurrent As String = regKey.Substring(regKey.LastIndexOf("\") + 1)
        Const sRegPathToolbars As String = "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"
        Dim regToolbarsKey As RegistryKey = Registry.CurrentUser.OpenSubKey(sRegPathToolbars, True)
        If (Not regToolbarsKey Is Nothing) Then
            regToolbarsKey.DeleteSubKey(mxtbCurrent, False)
            regToolbarsKey.Close()
        End If
    End Sub

    ''' <summary>
    ''' All three entries set Group = False, so they form one block with no separators between them.
    ''' Any pos other than 0, 1 or 2 leaves itemDef unchanged.
    ''' </summary>
    Public Sub GetItemInfo(ByVal pos As Integer, ByVal itemDef As IItemDef) Implements IMenuDef.GetItemInfo

        Select Case (pos)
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

    ''' <summary>
    ''' This must match the three Case branches in GetItemInfo, so the host never asks for a
    ''' position that is not filled.
    ''' </summary>
    Public ReadOnly Property ItemCount() As Integer Implements IMenuDef.ItemCount
        Get
            Return 3
        End Get
    End Property

    Public ReadOnly Property Caption() As String Implements IMenuDef.Caption
        Get
            Return "Help"
        End Get
    End Property

    Public ReadOnly Property Name() As String Implements IMenuDef.Name
        Get
            Return "Help"
        End Get
    End Property

End Class
