' Defines a one-item ArcMap menu captioned "Create Optional Layers". Its only entry is the command
' with ProgID "TelnoVik.clsMFloodCreateBanks". When the assembly is registered for COM, Reg adds
' the class to the MxCommandBars component category and creates a matching subkey under the
' current user's ArcCatalog PremierToolbars key. Unreg removes both. The host reads ItemCount and
' asks GetItemInfo for each position below it, so the count and the Case branches must stay in
' step.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.SystemUI
Imports System.IO.Path
Imports Microsoft.Win32

<ComClass("22A4C6AC-8816-4221-87BE-F52BB8A802D1", "A779AE98-684F-48A6-9779-2F636C81B46E", "7105597F-3F17-4AEC-9BFF-C353157F2ED9")> _
Public Class clsMFloodCreateOptLyr
    Implements ESRI.ArcGIS.SystemUI.IMenuDef
#Region "COM Registration Function(s)"

    <ComRegisterFunction()> Public Shared Sub Reg(ByVal regKey As String)
        ESRI.ArcGIS.Utility.CATIDs.MxCommandBars.Register(regKey)
        ' The name is whatever follows the last backslash, e.g.
        ' "HKEY_CLASSES_ROOT\CLSID\{22A4C6AC-8816-4221-87BE-F52BB8A802D1}" yields
        ' "{22A4C6AC-8816-4221-87BE-F52BB8A802D1}"; with no backslash LastIndexOf gives -1, so the
        ' whole string is used.
        Dim toolbarName As String = regKey.Substring(regKey.LastIndexOf("\") + 1)
        Dim subkey As String = "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"
        'NOTE: only works for HKEY_CURRENT_USER, not the HKEY_LOCAL_MACHINE
        Dim regKey3 As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(subkey, True)

        ' OpenSubKey returns Nothing when the PremierToolbars key does not exist, and then no
        ' toolbar entry is written while registration still completes.
        If Not (regKey3 Is Nothing) Then
            ' CreateSubKey opens the subkey if it already exists, so registering again adds no
            ' duplicate; the returned handle is closed at once.
            regKey3.CreateSubKey(toolbarName).Close()
            regKey3.Close()
        End If
    End Sub
    <ComUnregisterFunction()> Public Shared Sub Unreg(ByVal regKey As String)
        ESRI.ArcGIS.Utility.CATIDs.MxCommandBars.Unregister(regKey)
        Dim toolbarName As String = regKey.Substring(regKey.LastIndexOf("\") + 1)
        Dim subkey As String = "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"
        'NOTE: only works for HKEY_CURRENT_USER, not the HKEY_LOCAL_MACHINE
        Dim regKey3 As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(subkey, True)

        If Not (regKey3 Is Nothing) Then
            ' Passing False turns a missing subkey into a no-op instead of an exception, so
            ' unregistering twice is harmless.
            regKey3.DeleteSubKey(toolbarName, False)
            regKey3.Close()
        End If
    End Sub
#End Region

    Public ReadOnly Property Caption() As String Implements ESRI.ArcGIS.SystemUI.IMenuDef.Caption
        Get
            Return "Create Optional Layers"
        End Get
    End Property

    ''' <summary>
    ''' Positions other than 0 leave itemDef untouched; Group False means the single item does not
    ''' begin a separated group.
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
            ' Must equal the number of Case branches in GetItemInfo, here the single position 0.
            Return 1
        End Get
    End Property

    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.SystemUI.IMenuDef.Name
        Get
            Return "Create Optional Layers"
        End Get
    End Property
End Class
