' Defines the nine-entry "RAS Mapping" menu. Two of its entries, clsMFloodInundationMapping and
' clsMFloodUtilities, name menu classes in this document, so those menus nest inside it. The host
' reads ItemCount and then asks GetItemInfo for each position from 0 to 8. Reg and Unreg run
' during COM registration and unregistration. They list the class in the MxCommandBars category
' and keep a per-user subkey named after the class ID under the PremierToolbars settings key,
' touching that key only if it already exists.
Imports ESRI.ArcGIS.SystemUI
Imports System.Runtime.InteropServices
Imports Microsoft.Win32

<ComClass("83521796-2C8E-4D83-87B7-3BFC40F79BF9", "0F1EE3D3-3ABF-4006-B59D-F3C5A95F7945", "95DB0731-90BB-4379-B123-69925A5288D4")> _
Public Class clsMenuFloodplainMapping
    Implements IMenuDef

    <ComRegisterFunction()> Public Shared Sub Reg(ByVal regKey As String)
        ESRI.ArcGIS.ADF.CATIDs.MxCommandBars.Register(regKey)
        ' For a registration key such as
        ' "HKEY_CLASSES_ROOT\CLSID\{83521796-2C8E-4D83-87B7-3BFC40F79BF9}", this yields
        ' "{83521796-2C8E-4D83-87B7-3BFC40F79BF9}".
        Dim mxtbCurrent As String = regKey.Substring(regKey.LastIndexOf("\") + 1)
        Const sRegPathToolbars As String = "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"
        Dim regToolbarsKey As RegistryKey = Registry.CurrentUser.OpenSubKey(sRegPathToolbars, True)
        If (Not regToolbarsKey Is Nothing) Then
            ' CreateSubKey either creates the subkey or opens the existing one, so repeated
            ' registration leaves a single key.
            Dim regMenuKey As RegistryKey = regToolbarsKey.CreateSubKey(mxtbCurrent)
            ' The Nothing check means Close is called only on a key that was actually returned.
            ' Nothing is written to the key, so it is closed straight away.
            If (Not regMenuKey Is Nothing) Then regMenuKey.Close()
            regToolbarsKey.Close()
        End If
    End Sub

    ''' <summary>
    ''' Undoes Reg. A subkey that Reg did not create is skipped.
    ''' </summary>
    <ComUnregisterFunction()> Public Shared Sub Unreg(ByVal regKey As String)
        ESRI.ArcGIS.ADF.CATIDs.MxCommandBars.Unregister(regKey)
        Dim mxtbCurrent As String = regKey.Substring(regKey.LastIndexOf("\") + 1)
        Const sRegPathToolbars As String = "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"
        Dim regToolbarsKey As RegistryKey = Registry.CurrentUser.OpenSubKey(sRegPathToolbars, True)
        If (Not regToolbarsKey Is Nothing) Then
            ' The category entry is removed before the subkey, the reverse of the order in Reg.
            regToolbarsKey.DeleteSubKey(mxtbCurrent, False)
            regToolbarsKey.Close()
        End If
    End Sub

    ''' <summary>
    ''' Every position sets Group = True, so each of the nine entries starts its own group and is
    ''' separated from its neighbours. Any pos outside 0–8 leaves itemDef unchanged.
    ''' </summary>
    Public Sub GetItemInfo(ByVal pos As Integer, ByVal itemDef As IItemDef) Implements IMenuDef.GetItemInfo

        Select Case (pos)
            Case 0
                itemDef.ID = "TelnoVik.clsMFloodLayerSetup"
                itemDef.Group = True
            Case 1
                itemDef.ID = "TelnoVik.clsMFloodReadRAS"
                itemDef.Group = True
            Case 2
                ' This ID names the "Inundation Mapping" menu class, which lists its own two
                ' commands when the host asks for them.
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
                ' This names the "Postprocessing Utilities" menu class, placing its three commands
                ' under the last entry.
                itemDef.ID = "TelnoVik.clsMFloodUtilities"
                itemDef.Group = True
        End Select
    End Sub

    ''' <summary>
    ''' This must equal the nine Case branches. Appending an entry means adding a Case 9 and raising
    ''' this to 10 together.
    ''' </summary>
    Public ReadOnly Property ItemCount() As Integer Implements IMenuDef.ItemCount
        Get
            Return 9
        End Get
    End Property

    Public ReadOnly Property Caption() As String Implements IMenuDef.Caption
        Get
            Return "RAS Mapping"
        End Get
    End Property

    Public ReadOnly Property Name() As String Implements IMenuDef.Name
        Get
            Return "RAS Mapping"
        End Get
    End Property

End Class
