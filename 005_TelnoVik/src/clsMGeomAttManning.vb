' Supplies the two-entry "Manning's n Values" submenu to the ArcGIS desktop host through IMenuDef.
' COM registration calls Reg, which puts the class in the ArcMap command-bar category and adds a
' subkey for it under the user's ArcCatalog PremierToolbars settings; Unreg removes both. The host
' learns the menu's shape from ItemCount and fills each entry with GetItemInfo.
Imports System.Windows.Forms
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.SystemUI

<ComClass(clsMGeomAttManning.ClassId, clsMGeomAttManning.InterfaceId, clsMGeomAttManning.EventsId)> _
Public Class clsMGeomAttManning
    Implements IMenuDef

#Region "COM Registration Function(s)"
    <ComRegisterFunction()> _
    Public Shared Sub Reg(ByVal regKey As String)
ESRI.ArcGIS.ADF.CATIDs.MxCommandBars.Register(regKey)
' For a key path such as HKEY_CLASSES_ROOT\CLSID\{id}, LastIndexOf finds the final backslash and
' Substring keeps only {id}.
Dim name As String = regKey.Substring(regKey.LastIndexOf("\") + 1)
Dim toolbarsKeySuffix As String = "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"
Dim key As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(toolbarsKeySuffix, True)
If Not key Is Nothing Then
    key.CreateSubKey(name).Close()
    key.Close()
End If
    End Sub

    <ComUnregisterFunction()> _
    Public Shared Sub Unreg(ByVal regKey As String)
ESRI.ArcGIS.ADF.CATIDs.MxCommandBars.Unregister(regKey)
Dim name As String = regKey.Substring(regKey.LastIndexOf("\") + 1)
Dim toolbarsKeySuffix As String = "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"
Dim key As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(toolbarsKeySuffix, True)
If Not key Is Nothing Then
    key.DeleteSubKey(name, False)
    key.Close()
End If
    End Sub
#End Region

#Region "COM GUIDs"
Public Const ClassId As String = "0068A850-A0E7-4EE6-8020-D2E18FE9772D"
Public Const InterfaceId As String = "5A241454-7720-4199-9679-2638B9941AAD"
Public Const EventsId As String = "1EB1422C-F26F-4A8E-8B69-26217A490DAC"
#End Region


    'Constructor
    Public Sub New()
        MyBase.New()
    End Sub

    Public ReadOnly Property Caption() As String Implements IMenuDef.Caption
        Get
            ' Caption is the text shown on the menu. Name returns the same string and serves as
            ' the menu's internal name.
            Return "Manning's n Values"
        End Get
    End Property

    ''' <summary>
    ''' Position 0 takes clsMGeomMannLUTable. Position 1 sets Group True, so a separator is drawn
    ''' between the two entries.
    ''' </summary>
    Public Sub GetItemInfo(ByVal pos As Integer, ByVal itemDef As IItemDef) Implements IMenuDef.GetItemInfo
        Select Case pos
            Case 0
                itemDef.ID = "TelnoVik.clsMGeomMannLUTable"
                itemDef.Group = False
            Case 1
                itemDef.ID = "TelnoVik.clsMGeomMannExtractn"
                itemDef.Group = True
        End Select
    End Sub

    Public ReadOnly Property ItemCount() As Integer Implements IMenuDef.ItemCount
        Get
            Return 2
        End Get
    End Property

    Public ReadOnly Property Name() As String Implements IMenuDef.Name
        Get
            Return "Manning's n Values"
        End Get
    End Property

End Class
