' Defines the "Inundation Mapping" ArcMap menu with three entries, given by ProgID: water surface,
' GRID intersection and TIN intersection, in that order. The same ProgID,
' "TelnoVik.clsMFloodInundationMapping", is listed as an item of the "RAS Mapping" menu, so this
' menu appears there as a submenu. Reg and Unreg add and remove the class in the MxCommandBars
' category and a same-named subkey under the current user's PremierToolbars key. ItemCount and
' GetItemInfo must describe the same positions.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.SystemUI
Imports System.IO.Path
Imports Microsoft.Win32

<ComClass("1739AA5F-8ACA-4706-94EB-05099D6F1E16", "22A84C1D-9E52-40A9-A7A2-031B7E13A511", "CA72BEF9-01A9-4DD0-A51D-BBFCC6F9802B")> _
Public Class clsMFloodInundationMapping
    Implements ESRI.ArcGIS.SystemUI.IMenuDef

#Region "COM Registration Function(s)"
    <ComRegisterFunction()> Public Shared Sub Reg(ByVal regKey As String)
        ESRI.ArcGIS.Utility.CATIDs.MxCommandBars.Register(regKey)
        ' Takes the text after the final backslash, e.g. the key ending
        ' "\CLSID\{1739AA5F-8ACA-4706-94EB-05099D6F1E16}" gives
        ' "{1739AA5F-8ACA-4706-94EB-05099D6F1E16}".
        Dim toolbarName As String = regKey.Substring(regKey.LastIndexOf("\") + 1)
        Dim subkey As String = "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"
        'NOTE: only works for HKEY_CURRENT_USER, not the HKEY_LOCAL_MACHINE
        Dim regKey3 As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(subkey, True)

        ' When the PremierToolbars key is absent, OpenSubKey returns Nothing and the per-user
        ' toolbar entry is simply skipped.
        If Not (regKey3 Is Nothing) Then
            ' Creating a subkey that already exists just opens it, and the handle is closed
            ' immediately.
            regKey3.CreateSubKey(toolbarName).Close()
            regKey3.Close()
        End If
    End Sub
    ''' <summary>
    ''' Reverses Reg. A missing toolbar subkey is ignored, and the key is still closed.
    ''' </summary>
    <ComUnregisterFunction()> Public Shared Sub Unreg(ByVal regKey As String)
        ESRI.ArcGIS.Utility.CATIDs.MxCommandBars.Unregister(regKey)
        Dim toolbarName As String = regKey.Substring(regKey.LastIndexOf("\") + 1)
        Dim subkey As String = "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"
        'NOTE: only works for HKEY_CURRENT_USER, not the HKEY_LOCAL_MACHINE
        Dim regKey3 As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(subkey, True)

        If Not (regKey3 Is Nothing) Then
            regKey3.DeleteSubKey(toolbarName, False)
            regKey3.Close()
        End If
    End Sub
#End Region

    Public ReadOnly Property Caption() As String Implements ESRI.ArcGIS.SystemUI.IMenuDef.Caption
        Get
            Return "Inundation Mapping"
        End Get
    End Property

    ''' <summary>
    ''' Positions outside 0 to 2 fall through the Select and leave itemDef unchanged.
    ''' </summary>
    Public Sub GetItemInfo(ByVal pos As Integer, ByVal itemDef As ESRI.ArcGIS.SystemUI.IItemDef) Implements ESRI.ArcGIS.SystemUI.IMenuDef.GetItemInfo
        Select Case pos
            Case 0
                itemDef.ID = "TelnoVik.clsMFloodWaterSurface"
                itemDef.Group = False
            Case 1
                itemDef.ID = "TelnoVik.clsMFloodGRIDIntersection"
                ' Group True makes the GRID item begin a new group, so a separator falls between
                ' the water surface item and the two intersection items, which stay together
                ' because the TIN item has Group False.
                itemDef.Group = True
            Case 2
                itemDef.ID = "TelnoVik.clsMFloodTINIntersection"
                itemDef.Group = False
        End Select
    End Sub

    Public ReadOnly Property ItemCount() As Integer Implements ESRI.ArcGIS.SystemUI.IMenuDef.ItemCount
        Get
            ' Matches the three Case branches 0, 1 and 2 in GetItemInfo; adding an item needs both
            ' changed.
            Return 3
        End Get
    End Property

    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.SystemUI.IMenuDef.Name
        Get
            Return "Inundation Mapping"
        End Get
    End Property
End Class
