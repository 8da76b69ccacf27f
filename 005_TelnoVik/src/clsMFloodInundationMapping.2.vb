' Defines the two-command menu captioned "Inundation Mapping" and its COM registration hooks. When
' the assembly is registered, Reg lists the class under MxCommandBars and adds a per-class subkey
' to the user's PremierToolbars settings; Unreg undoes both steps. The host builds the menu by
' asking ItemCount and then GetItemInfo for positions 0 and 1.
Imports System.Runtime.InteropServices

''' <summary>
''' ComClass takes the class, interface and event GUIDs; the class GUID is what Reg and Unreg see as
''' the last segment of regKey.
''' </summary>
<ComClass("1739AA5F-8ACA-4706-94EB-05099D6F1E16", "22A84C1D-9E52-40A9-A7A2-031B7E13A511", "CA72BEF9-01A9-4DD0-A51D-BBFCC6F9802B")> _
Public Class clsMFloodInundationMapping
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
            ' CreateSubKey opens the subkey if it already exists, so registering twice adds no
            ' duplicate; the returned handle is closed at once.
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
            Return "Inundation Mapping"
        End Get
    End Property

    Public Sub GetItemInfo(ByVal pos As Integer, ByVal itemDef As ESRI.ArcGIS.SystemUI.IItemDef) Implements ESRI.ArcGIS.SystemUI.IMenuDef.GetItemInfo
        Select Case pos
            Case 0 : itemDef.ID = "TelnoVik.clsMFloodWaterSurface" : itemDef.Group = False
            ' Group = True starts a new group, so the host draws a separator between the two
            ' commands.
            Case 1 : itemDef.ID = "TelnoVik.clsMFloodGRIDIntersection" : itemDef.Group = True
        End Select
    End Sub

    Public ReadOnly Property ItemCount() As Integer Implements ESRI.ArcGIS.SystemUI.IMenuDef.ItemCount
        Get
            Return 2
        End Get
    End Property

    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.SystemUI.IMenuDef.Name
        Get
            Return "Inundation Mapping"
        End Get
    End Property

End Class
