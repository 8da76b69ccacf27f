' Defines the four-command "Inline Structures" menu and its COM registration hooks. Reg lists the
' class under MxCommandBars and creates a subkey named after the class ID under the user's
' PremierToolbars settings; Unreg removes the category entry and that subkey. The host asks
' ItemCount for the number of slots and GetItemInfo for each one, so both must change together.
Imports System.Runtime.InteropServices

<ComClass("B8A41DCE-6537-4C63-8CC2-2868067DBED5", "E4EB904A-9FB5-4368-B7CD-130177A57CD8", "F0A64517-E367-4358-BD52-6900FAC74543")> _
Public Class clsMGeomAttInWeir
    Implements ESRI.ArcGIS.SystemUI.IMenuDef


#Region "COM Registration Function(s)"
    <ComRegisterFunction()> Public Shared Sub Reg(ByVal regKey As String)
        ESRI.ArcGIS.ADF.CATIDs.MxCommandBars.Register(regKey)

        Dim sToolBarKey As String

        ' Takes the text after the last backslash: "HKEY_CLASSES_ROOT\CLSID\{guid}" becomes
        ' "{guid}".
        Dim sToolbarName As String = regKey.Substring(regKey.LastIndexOf("\") + 1)
        sToolBarKey = "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"
        Dim regTmp As Microsoft.Win32.RegistryKey = _
            Microsoft.Win32.Registry.CurrentUser.OpenSubKey(sToolBarKey, True)

        If Not regTmp Is Nothing Then
            ' CreateSubKey returns the existing key if present, so repeated registration adds
            ' nothing new; the handle is closed immediately.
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
            Return "Inline Structures"
        End Get
    End Property

    Public Sub GetItemInfo(ByVal pos As Integer, ByVal itemDef As ESRI.ArcGIS.SystemUI.IItemDef) Implements ESRI.ArcGIS.SystemUI.IMenuDef.GetItemInfo
        Select Case pos
            Case 0 : itemDef.ID = "TelnoVik.clsMGeomInWeirRiverNames" : itemDef.Group = False
            Case 1 : itemDef.ID = "TelnoVik.clsMGeomInWeirStations" : itemDef.Group = False
            ' Group = True here and at position 3 puts a separator before each, after the first
            ' two items.
            Case 2 : itemDef.ID = "TelnoVik.clsMGeomInWeirElev" : itemDef.Group = True
            Case 3 : itemDef.ID = "TelnoVik.clsMGeomInWeirAll" : itemDef.Group = True
        End Select
    End Sub

    ''' <summary>
    ''' Matches the four Case branches; a larger count would leave the extra slots unset.
    ''' </summary>
    Public ReadOnly Property ItemCount() As Integer Implements ESRI.ArcGIS.SystemUI.IMenuDef.ItemCount
        Get
            Return 4
        End Get
    End Property

    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.SystemUI.IMenuDef.Name
        Get
            Return "Inline Structures"
        End Get
    End Property

End Class
