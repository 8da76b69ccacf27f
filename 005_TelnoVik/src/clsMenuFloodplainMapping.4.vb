' Defines the top-level "RAS Mapping" ArcMap menu with nine entries addressed by ProgID. One of
' them, position 2, is the "Inundation Mapping" menu defined in this document, so it cascades as a
' submenu. Reg and Unreg place the class in or remove it from the MxCommandBars category and keep
' a same-named subkey under the current user's ArcCatalog PremierToolbars key in step. The host
' reads ItemCount and then GetItemInfo for each position, so both must list the same entries.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.SystemUI
Imports System.IO.Path
Imports Microsoft.Win32

<ComClass("83521796-2C8E-4D83-87B7-3BFC40F79BF9", "0F1EE3D3-3ABF-4006-B59D-F3C5A95F7945", "95DB0731-90BB-4379-B123-69925A5288D4")> _
Public Class clsMenuFloodplainMapping
    Implements ESRI.ArcGIS.SystemUI.IMenuDef

#Region "COM Registration Function(s)"
    <ComRegisterFunction()> Public Shared Sub Reg(ByVal regKey As String)
        ESRI.ArcGIS.Utility.CATIDs.MxCommandBars.Register(regKey)
        ' For a key ending "\CLSID\{83521796-2C8E-4D83-87B7-3BFC40F79BF9}", the subkey name
        ' becomes "{83521796-2C8E-4D83-87B7-3BFC40F79BF9}".
        Dim toolbarName As String = regKey.Substring(regKey.LastIndexOf("\") + 1)
        Dim subkey As String = "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"
        'NOTE: only works for HKEY_CURRENT_USER, not the HKEY_LOCAL_MACHINE
        Dim regKey3 As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(subkey, True)

        ' If PremierToolbars is missing, OpenSubKey gives Nothing and no per-user entry is made;
        ' the category registration above has already run.
        If Not (regKey3 Is Nothing) Then
            ' The handle returned by CreateSubKey is closed straight away; an existing subkey is
            ' reused rather than duplicated.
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
            ' False suppresses the exception a missing subkey would otherwise raise.
            regKey3.DeleteSubKey(toolbarName, False)
            regKey3.Close()
        End If
    End Sub
#End Region

    Public ReadOnly Property Caption() As String Implements ESRI.ArcGIS.SystemUI.IMenuDef.Caption
        Get
            Return "RAS Mapping"
        End Get
    End Property

    ''' <summary>
    ''' Every item sets Group True, so each begins its own group and a separator appears between all
    ''' nine; positions beyond 8 leave itemDef unchanged.
    ''' </summary>
    Public Sub GetItemInfo(ByVal pos As Integer, ByVal itemDef As ESRI.ArcGIS.SystemUI.IItemDef) Implements ESRI.ArcGIS.SystemUI.IMenuDef.GetItemInfo
        Select Case pos
            Case 0
                itemDef.ID = "TelnoVik.clsMFloodLayerSetup"
                itemDef.Group = True
            Case 1
                itemDef.ID = "TelnoVik.clsMFloodReadRAS"
                itemDef.Group = True
            Case 2
                ' This ProgID is the clsMFloodInundationMapping menu, so its three items appear as
                ' a submenu at this position.
                itemDef.ID = "TelnoVik.clsMFloodInundationMapping"
                itemDef.Group = True
            Case 3
                itemDef.ID = "TelnoVik.clsMFloodVelInterp"
                itemDef.Group = True
            Case 4
                itemDef.ID = "TelnoVik.clsMFloodIceInterp"
                itemDef.Group = True
            Case 5
                itemDef.ID = "TelnoVik.clsMFloodStressInterp"
                itemDef.Group = True
            Case 6
                itemDef.ID = "TelnoVik.clsMFloodPowerInterp"
                itemDef.Group = True
            Case 7
                itemDef.ID = "TelnoVik.clsMFloodVisualization"
                itemDef.Group = True
            Case 8
                itemDef.ID = "TelnoVik.clsMFloodUtilities"
                itemDef.Group = True
        End Select
    End Sub

    Public ReadOnly Property ItemCount() As Integer Implements ESRI.ArcGIS.SystemUI.IMenuDef.ItemCount
        Get
            ' Equals the Case branches 0 through 8 in GetItemInfo; the two must change together.
            Return 9
        End Get
    End Property

    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.SystemUI.IMenuDef.Name
        Get
            ' Name returns the same text as Caption.
            Return "RAS Mapping"
        End Get
    End Property

End Class
