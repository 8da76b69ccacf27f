' Defines an ArcGIS menu of seven cross-section cut line commands. Registering the COM class adds
' it to the ArcMap command bar category and creates a matching entry under the ArcCatalog premier
' toolbars key in the current user's registry, and unregistering removes both. The host reads
' ItemCount, then calls GetItemInfo once for each position from 0 upward to fill in the menu.
Option Strict Off
Option Explicit On

Imports ESRI.ArcGIS.ADF.CATIDs
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Framework

<ComClass("9C5B8E32-5592-4629-8B79-B61DEB5144E5", "994528F5-F983-4AD6-BB61-D3F593A4EB9A", "8D6291F1-675B-42D2-B4AB-F2657846BCF1")> _
Public Class clsMGeomAttXSCutlines
    Implements ESRI.ArcGIS.SystemUI.IMenuDef

#Region "COM Registration Function(s)"
    <ComRegisterFunction()> _
    Public Shared Sub Reg(ByVal regKey As String)
        ''Register the specific category ID for SystemUI Controls
        ''Register CurrentUser or LocalMachine
        '' When registering for toolbar or menu ID, it should be based on the hive you are registering under
        MxCommandBars.Register(regKey)

        Dim keyBar As String
        Dim sName As String

        Dim key As Microsoft.Win32.RegistryKey

        ' Takes the text after the last backslash, for example "{guid}" from
        ' "HKEY_CLASSES_ROOT\CLSID\{guid}"; with no backslash, LastIndexOf gives -1 and the whole
        ' string is used.
        sName = regKey.Substring(regKey.LastIndexOf("\") + 1)
        keyBar = "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"
        ' OpenSubKey returns Nothing when the key does not exist, so nothing is written on
        ' machines without ArcCatalog settings.
        key = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(keyBar, True)
        If (Not key Is Nothing) Then
            ' CreateSubKey also opens an existing key, so registering twice does no harm; the
            ' returned handle is closed at once.
            key.CreateSubKey(sName).Close()
            key.Close()
        End If
    End Sub

    <ComUnregisterFunction()> _
    Public Shared Sub Unreg(ByVal regKey As String)
        ''Unregister the specific category ID for SystemUI Controls
        ''Unregister CurrentUser or LocalMachine
        '' When unregistering for toolbar or menu ID, it should be based on the hive you are registering under
        MxCommandBars.Unregister(regKey)

        Dim keyBar As String
        Dim sName As String

        Dim key As Microsoft.Win32.RegistryKey

        sName = regKey.Substring(regKey.LastIndexOf("\") + 1)
        keyBar = "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"
        key = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(keyBar, True)
        If (Not key Is Nothing) Then
            ' Passing False means a missing subkey raises no exception.
            key.DeleteSubKey(sName, False)
            key.Close()
        End If
    End Sub
#End Region

    Public Sub New()
    End Sub

    Public ReadOnly Property Caption() As String Implements ESRI.ArcGIS.SystemUI.IMenuDef.Caption
        Get
            Caption = "XS Cut Line Attributes"
        End Get
    End Property

    Public Sub GetItemInfo(ByVal pos As Integer, ByVal itemDef As ESRI.ArcGIS.SystemUI.IItemDef) Implements ESRI.ArcGIS.SystemUI.IMenuDef.GetItemInfo
        ' A position outside 0 to 6 leaves itemDef untouched.
        Select Case pos
            Case 0
                itemDef.ID = "TelnoVik.clsMGeomXSRiverNames"
                itemDef.Group = False
            Case 1
                itemDef.ID = "TelnoVik.clsMGeomXSStations"
                itemDef.Group = False
            Case 2
                itemDef.ID = "TelnoVik.clsMGeomXSBanks"
                itemDef.Group = False
            Case 3
                itemDef.ID = "TelnoVik.clsMGeomXSReachLengths"
                itemDef.Group = False
            Case 4
                itemDef.ID = "TelnoVik.clsMGeomXSElev"
                ' Because positions 4, 5 and 6 all set Group, each of these three sits in its own
                ' group below the first four.
                itemDef.Group = True
            Case 5
                itemDef.ID = "TelnoVik.clsMGeomXSAll"
                itemDef.Group = True
            Case 6
                itemDef.ID = "TelnoVik.clsMGeomXSUpdateElev"
                itemDef.Group = True

        End Select
    End Sub

    Public ReadOnly Property ItemCount() As Integer Implements ESRI.ArcGIS.SystemUI.IMenuDef.ItemCount
        Get
            ' Must equal the number of cases handled in GetItemInfo.
            ItemCount = 7
        End Get
    End Property

    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.SystemUI.IMenuDef.Name
        Get
            Name = "XS Cut Line Attributes"
        End Get
    End Property

End Class
