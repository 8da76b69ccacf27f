' Supplies the seven-entry "XS Cut Line Attributes" submenu to the ArcGIS desktop host through
' IMenuDef. COM registration calls Reg, which adds the class to the ArcMap command-bar category
' and creates a subkey named by its class id under the current user's ArcCatalog PremierToolbars
' settings; Unreg removes both. The host reads ItemCount and fills each menu entry through
' GetItemInfo.
Imports System.Windows.Forms
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.SystemUI

<ComClass(clsMGeomAttXSCutlines.ClassId, clsMGeomAttXSCutlines.InterfaceId, clsMGeomAttXSCutlines.EventsId)> _
Public Class clsMGeomAttXSCutlines
    Implements IMenuDef

#Region "COM Registration Function(s)"
    <ComRegisterFunction()> _
    Public Shared Sub Reg(ByVal regKey As String)
ESRI.ArcGIS.ADF.CATIDs.MxCommandBars.Register(regKey)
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
' Unregistration mirrors Reg, using the same category, the same name taken from regKey and the
' same key path, so the subkey Reg created is the one deleted.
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
Public Const ClassId As String = "9C5B8E32-5592-4629-8B79-B61DEB5144E5"
Public Const InterfaceId As String = "994528F5-F983-4AD6-BB61-D3F593A4EB9A"
Public Const EventsId As String = "8D6291F1-675B-42D2-B4AB-F2657846BCF1"
#End Region


    'Constructor
    Public Sub New()
        MyBase.New()
    End Sub

    Public ReadOnly Property Caption() As String Implements IMenuDef.Caption
        Get
            ' This is shown as the submenu's label; Name below returns identical text.
            Return "XS Cut Line Attributes"
        End Get
    End Property

    ''' <summary>
    ''' Positions 0 to 3 form one ungrouped block. Positions 4, 5 and 6 each set Group True, so the
    ''' host puts a separator before each of the last three entries. A pos of 7 or more matches no
    ''' case and leaves itemDef as passed in.
    ''' </summary>
    Public Sub GetItemInfo(ByVal pos As Integer, ByVal itemDef As IItemDef) Implements IMenuDef.GetItemInfo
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
                itemDef.Group = True
            Case 5
                itemDef.ID = "TelnoVik.clsMGeomXSAll"
                itemDef.Group = True
            Case 6
                itemDef.ID = "TelnoVik.clsMGeomXSUpdateElev"
                itemDef.Group = True

        End Select
    End Sub

    Public ReadOnly Property ItemCount() As Integer Implements IMenuDef.ItemCount
        Get
            ' This must be the highest Case plus one; here Case 6 gives 7.
            Return 7
        End Get
    End Property

    Public ReadOnly Property Name() As String Implements IMenuDef.Name
        Get
            Return "XS Cut Line Attributes"
        End Get
    End Property

End Class
