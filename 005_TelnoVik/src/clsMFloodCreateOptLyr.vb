' Defines a one-entry menu captioned "Create Optional Layers" for the ArcGIS command-bar host. The
' host reads ItemCount, then calls GetItemInfo once for each position from 0 to ItemCount-1 to
' learn which command sits at each position. Reg and Unreg run during COM registration and
' unregistration. They add the class to the MxCommandBars component category and create or delete
' a per-user subkey named after the class ID.
Imports ESRI.ArcGIS.SystemUI
Imports System.Runtime.InteropServices
Imports Microsoft.Win32

<ComClass("22A4C6AC-8816-4221-87BE-F52BB8A802D1", "A779AE98-684F-48A6-9779-2F636C81B46E", "7105597F-3F17-4AEC-9BFF-C353157F2ED9")> _
Public Class clsMFloodCreateOptLyr
    Implements IMenuDef

    ''' <summary>
    ''' The category entry is added first. The per-user subkey is written only if the
    ''' PremierToolbars key already exists, because OpenSubKey returns Nothing for a missing key and
    ''' nothing new is created.
    ''' </summary>
    <ComRegisterFunction()> Public Shared Sub Reg(ByVal regKey As String)
        ESRI.ArcGIS.ADF.CATIDs.MxCommandBars.Register(regKey)
        ' COM passes a key path that ends in the class ID. For example,
        ' "HKEY_CLASSES_ROOT\CLSID\{22A4C6AC-8816-4221-87BE-F52BB8A802D1}" gives
        ' "{22A4C6AC-8816-4221-87BE-F52BB8A802D1}", the text after the last backslash.
        Dim mxtbCurrent As String = regKey.Substring(regKey.LastIndexOf("\") + 1)
        Const sRegPathToolbars As String = "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"
        Dim regToolbarsKey As RegistryKey = Registry.CurrentUser.OpenSubKey(sRegPathToolbars, True)
        If (Not regToolbarsKey Is Nothing) Then
            ' CreateSubKey opens the subkey if it already exists, so registering twice still
            ' leaves a single empty key. The key is closed at once because no values are written
            ' to it.
            regToolbarsKey.CreateSubKey(mxtbCurrent).Close()
            regToolbarsKey.Close()
        End If
    End Sub

    ''' <summary>
    ''' Reverse of Reg. A missing CLSID subkey is skipped.
    ''' </summary>
    <ComUnregisterFunction()> Public Shared Sub Unreg(ByVal regKey As String)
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
    ''' Only position 0 is filled, and any other pos leaves itemDef unchanged, so ItemCount has to
    ''' stay equal to the number of Case branches. With Group = False, the lone item does not start
    ''' a new group.
    ''' </summary>
    Public Sub GetItemInfo(ByVal pos As Integer, ByVal itemDef As IItemDef) Implements IMenuDef.GetItemInfo

        Select Case (pos)
            Case 0
                itemDef.ID = "TelnoVik.clsMFloodCreateBanks"
                itemDef.Group = False
        End Select
    End Sub

    Public ReadOnly Property ItemCount() As Integer Implements IMenuDef.ItemCount
        Get
            Return 1
        End Get
    End Property

    Public ReadOnly Property Caption() As String Implements IMenuDef.Caption
        Get
            Return "Create Optional Layers"
        End Get
    End Property

    Public ReadOnly Property Name() As String Implements IMenuDef.Name
        Get
            Return "Create Optional Layers"
        End Get
    End Property

End Class
