' Builds a one-entry menu for the ArcGIS host and registers it there. Reg adds the class to the
' MxCommandBars component category and creates a subkey named after the class under the current
' user's PremierToolbars settings, and Unreg removes both. The host reads ItemCount and then calls
' GetItemInfo for each position, so the two must agree.
Imports System.Runtime.InteropServices

<ComClass("22A4C6AC-8816-4221-87BE-F52BB8A802D1", "A779AE98-684F-48A6-9779-2F636C81B46E", "7105597F-3F17-4AEC-9BFF-C353157F2ED9")> _
Public Class clsMFloodCreateOptLyr
    Implements ESRI.ArcGIS.SystemUI.IMenuDef

#Region "COM Registration Function(s)"
    <ComRegisterFunction()> Public Shared Sub Reg(ByVal regKey As String)
        ESRI.ArcGIS.ADF.CATIDs.MxCommandBars.Register(regKey)

        Dim sToolBarKey As String

        ' Keeps only the text after the last backslash, so a key like
        ' "HKEY_CLASSES_ROOT\CLSID\{guid}" gives "{guid}"; with no backslash LastIndexOf returns
        ' -1 and the whole string is used.
        Dim sToolbarName As String = regKey.Substring(regKey.LastIndexOf("\") + 1)
        sToolBarKey = "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"
        Dim regTmp As Microsoft.Win32.RegistryKey = _
            Microsoft.Win32.Registry.CurrentUser.OpenSubKey(sToolBarKey, True)

        ' OpenSubKey returns Nothing when the settings key does not exist, and then the toolbar
        ' entry is silently skipped.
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
            regTmp.DeleteSubKey(sToolbarName, False)
            regTmp.Close()
        End If
    End Sub

#End Region

    Public ReadOnly Property Caption() As String Implements ESRI.ArcGIS.SystemUI.IMenuDef.Caption
        Get
            Return "Create Optional Layers"
        End Get
    End Property

    ''' <summary>
    ''' Only position 0 is filled; any other position leaves itemDef as the caller passed it.
    ''' </summary>
    Public Sub GetItemInfo(ByVal pos As Integer, ByVal itemDef As ESRI.ArcGIS.SystemUI.IItemDef) Implements ESRI.ArcGIS.SystemUI.IMenuDef.GetItemInfo
        Select Case pos
            Case 0
                itemDef.ID = "TelnoVik.clsMFloodCreateBanks"
                itemDef.Group = False
        End Select
    End Sub

    Public ReadOnly Property ItemCount() As Integer Implements ESRI.ArcGIS.SystemUI.IMenuDef.ItemCount
        Get
            Return 1
        End Get
    End Property

    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.SystemUI.IMenuDef.Name
        Get
            Return "Create Optional Layers"
        End Get
    End Property

End Class
