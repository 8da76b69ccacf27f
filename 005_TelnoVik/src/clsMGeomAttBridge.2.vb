' Defines the "Bridges/Culverts" menu of four commands and registers it with the host.
' Registration adds the class to MxCommandBars and creates a per-class subkey under the user's
' PremierToolbars settings, and unregistration deletes both. The host takes the count from
' ItemCount and then asks GetItemInfo for each slot from 0 to 3.
Imports System.Runtime.InteropServices

''' <summary>
''' The first GUID is the class ID; it reaches Reg and Unreg as the final segment of regKey and so
''' names the registry subkey.
''' </summary>
<ComClass("FBD53828-B16D-4AE5-8D8B-CED880063A54", "B6E1EBE6-B36A-4D7A-AB02-052210E6C85D", "EB038F2E-E479-4600-B6A2-43D97510D211")> _
Public Class clsMGeomAttBridge
    Implements ESRI.ArcGIS.SystemUI.IMenuDef


#Region "COM Registration Function(s)"
    <ComRegisterFunction()> Public Shared Sub Reg(ByVal regKey As String)
        ESRI.ArcGIS.ADF.CATIDs.MxCommandBars.Register(regKey)

        Dim sToolBarKey As String

        Dim sToolbarName As String = regKey.Substring(regKey.LastIndexOf("\") + 1)
        sToolBarKey = "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"
        ' Opened writable with True; when the key is absent the result is Nothing and registration
        ' ends after the category step.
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
            Return "Bridges/Culverts"
        End Get
    End Property

    Public Sub GetItemInfo(ByVal pos As Integer, ByVal itemDef As ESRI.ArcGIS.SystemUI.IItemDef) Implements ESRI.ArcGIS.SystemUI.IMenuDef.GetItemInfo
        Select Case pos
            Case 0 : itemDef.ID = "TelnoVik.clsMGeomBridgeRiverNames" : itemDef.Group = False
            Case 1 : itemDef.ID = "TelnoVik.clsMGeomBridgeStations" : itemDef.Group = False
            ' Positions 0 and 1 form one group; positions 2 and 3 each set Group to True, so a
            ' separator precedes each of them.
            Case 2 : itemDef.ID = "TelnoVik.clsMGeomBridgeElev" : itemDef.Group = True
            Case 3 : itemDef.ID = "TelnoVik.clsMGeomBridgeAll" : itemDef.Group = True
        End Select
    End Sub

    Public ReadOnly Property ItemCount() As Integer Implements ESRI.ArcGIS.SystemUI.IMenuDef.ItemCount
        Get
            Return 4
        End Get
    End Property

    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.SystemUI.IMenuDef.Name
        Get
            Return "Bridges/Culverts"
        End Get
    End Property
End Class
