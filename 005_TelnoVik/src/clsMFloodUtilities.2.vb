' Defines the four-command menu captioned "Postprocessing Utilities" plus the hooks that run
' during COM registration. Reg puts the class in the MxCommandBars category and creates a subkey
' named after its class ID under the user's PremierToolbars settings, while Unreg deletes them.
' The host reads ItemCount and fills each menu slot through GetItemInfo, so adding a command needs
' both a new Case and a larger count.
Imports System.Runtime.InteropServices

<ComClass("50A4F0D3-8B2E-4362-B2B0-7A4C16B8F853", "4C6854E0-3BFE-4C06-88FE-C6104CA4A79C", "98E19218-3FCD-4127-9A34-823D462D6754")> _
Public Class clsMFloodUtilities
    Implements ESRI.ArcGIS.SystemUI.IMenuDef

#Region "COM Registration Function(s)"
    <ComRegisterFunction()> Public Shared Sub Reg(ByVal regKey As String)
        ESRI.ArcGIS.ADF.CATIDs.MxCommandBars.Register(regKey)

        Dim sToolBarKey As String

        Dim sToolbarName As String = regKey.Substring(regKey.LastIndexOf("\") + 1)
        sToolBarKey = "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"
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

        ' Derives the same subkey name as Reg does, so unregistering removes exactly the key that
        ' registration created.
        Dim sToolbarName As String = regKey.Substring(regKey.LastIndexOf("\") + 1)
        sToolBarKey = "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"
        Dim regTmp As Microsoft.Win32.RegistryKey = _
            Microsoft.Win32.Registry.CurrentUser.OpenSubKey(sToolBarKey, True)

        If Not regTmp Is Nothing Then
            ' Passing False means a subkey that is already gone raises no exception.
            regTmp.DeleteSubKey(sToolbarName, False)
            regTmp.Close()
        End If
    End Sub

#End Region

    Public ReadOnly Property Caption() As String Implements ESRI.ArcGIS.SystemUI.IMenuDef.Caption
        Get
            Return "Postprocessing Utilities"
        End Get
    End Property

    Public Sub GetItemInfo(ByVal pos As Integer, ByVal itemDef As ESRI.ArcGIS.SystemUI.IItemDef) Implements ESRI.ArcGIS.SystemUI.IMenuDef.GetItemInfo
        Select Case pos
            Case 0 : itemDef.ID = "TelnoVik.clsMFloodCopyAnalysis" : itemDef.Group = False
            ' Positions 1, 2 and 3 each set Group to True, so each begins a new group with a
            ' separator above it; position 0 opens the menu without one.
            Case 1 : itemDef.ID = "TelnoVik.clsMFlooddUtilRemoveAnalysis" : itemDef.Group = True
            Case 2 : itemDef.ID = "TelnoVik.clsMFloodUtilClipGRID" : itemDef.Group = True
            Case 3 : itemDef.ID = "TelnoVik.ApplyRasterSymbology" : itemDef.Group = True
        End Select
    End Sub

    Public ReadOnly Property ItemCount() As Integer Implements ESRI.ArcGIS.SystemUI.IMenuDef.ItemCount
        Get
            Return 4
        End Get
    End Property

    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.SystemUI.IMenuDef.Name
        Get
            Return "Postprocessing Utilities"
        End Get
    End Property

End Class
