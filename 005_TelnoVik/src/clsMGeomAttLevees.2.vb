' Supplies ArcMap with a menu captioned Levees that holds three commands, each named by ProgID. On
' regasm registration, Reg adds the class to the ArcMap command bar category and creates an empty
' subkey, named after the class ID, under the current user's PremierToolbars settings; Unreg
' removes both. ArcMap reads ItemCount and then calls GetItemInfo for positions zero through
' ItemCount minus one.
Option Strict Off
Option Explicit On
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.SystemUI
Imports Microsoft.Win32
<ComClass("7097B5CA-33F2-45E0-9906-A08F30E02005", "C5F60656-2C3D-41DD-AF63-6F3FAB03CB38", "4D3DF77F-3631-4336-9E87-97946140BFBA")> _
Public Class clsMGeomAttLevees
    Implements IMenuDef

    ' Called when the class is registered with regasm.exe
    <ComRegisterFunction()> _
    Public Shared Sub Reg(ByVal regKey As String)
        ESRI.ArcGIS.ADF.CATIDs.MxCommandBars.Register(regKey)

        ' Keeps the text after the last backslash; for a key such as
        ' HKEY_CLASSES_ROOT\CLSID\{guid} that is the braced class ID. With no backslash,
        ' LastIndexOf yields -1, so the whole string is kept.
        Dim tmpStr As String = regKey.Substring(regKey.LastIndexOf("\") + 1)
        Dim Keyy As String = "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"
        Dim oKey As RegistryKey = Registry.CurrentUser.OpenSubKey(Keyy, True)
        ' OpenSubKey returns Nothing when PremierToolbars does not exist, and the step is then
        ' skipped without error.
        If Not oKey Is Nothing Then
            oKey.CreateSubKey(tmpStr).Close()
            oKey.Close()
        End If
    End Sub

    ' Called when the class is unregistered with regasm.exe
    <ComUnregisterFunction()> _
    Public Shared Sub Unreg(ByVal regKey As String)
        ESRI.ArcGIS.ADF.CATIDs.MxCommandBars.Unregister(regKey)

        Dim tmpStr As String = regKey.Substring(regKey.LastIndexOf("\") + 1)
        Dim Keyy As String = "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"
        Dim oKey As RegistryKey = Registry.CurrentUser.OpenSubKey(Keyy, True)
        If Not oKey Is Nothing Then
            oKey.DeleteSubKey(tmpStr, False)
            oKey.Close()
        End If
    End Sub

#Region "Properties to display the menu in ArcMap"
    Public ReadOnly Property Caption() As String Implements ESRI.ArcGIS.SystemUI.IMenuDef.Caption
        Get
            Caption = "Levees"
        End Get
    End Property

    Public Sub GetItemInfo(ByVal pos As Integer, ByVal itemDef As ESRI.ArcGIS.SystemUI.IItemDef) Implements ESRI.ArcGIS.SystemUI.IMenuDef.GetItemInfo
        ' Group = True starts a new group, so separators fall before positions 1 and 2 and each
        ' entry stands alone. Any other pos leaves itemDef unchanged.
        Select Case pos
            Case 0
                itemDef.ID = "TelnoVik.clsMGeomLeveeProfile"
                itemDef.Group = False
            Case 1
                itemDef.ID = "TelnoVik.clsMGeomLeveePositions"
                itemDef.Group = True
            Case 2
                itemDef.ID = "TelnoVik.clsMGeomLeveeAll"
                itemDef.Group = True
        End Select
    End Sub

    Public ReadOnly Property ItemCount() As Integer Implements ESRI.ArcGIS.SystemUI.IMenuDef.ItemCount
        Get
            ItemCount = 3
        End Get
    End Property

    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.SystemUI.IMenuDef.Name
        Get
            Name = "Levees"
        End Get
    End Property

#End Region

End Class
