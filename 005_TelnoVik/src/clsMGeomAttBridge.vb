' Defines the four-entry "Bridges/Culverts" menu, which the "RAS Geometry" menu lists at position
' 8. The host reads ItemCount and then calls GetItemInfo for positions 0 to 3, taking each entry's
' command ID and whether it opens a new group. COM registration calls Reg, which adds the class to
' the MxCommandBars category and creates a per-user subkey named by the class ID. Unreg removes
' both, and the subkey step is skipped whenever the PremierToolbars settings key is absent.
Imports ESRI.ArcGIS.SystemUI
Imports System.Runtime.InteropServices
Imports Microsoft.Win32

<ComClass("FBD53828-B16D-4AE5-8D8B-CED880063A54", "B6E1EBE6-B36A-4D7A-AB02-052210E6C85D", "EB038F2E-E479-4600-B6A2-43D97510D211")> _
Public Class clsMGeomAttBridge
    Implements IMenuDef

    <ComRegisterFunction()> Public Shared Sub Reg(ByVal regKey As String)
        ESRI.ArcGIS.ADF.CATIDs.MxCommandBars.Register(regKey)
        ' Everything after the last backslash of the registration path is kept. That text is the
        ' class ID in braces, and it names the toolbar subkey.
        Dim mxtbCurrent As String = regKey.Substring(regKey.LastIndexOf("\") + 1)
        Const sRegPathToolbars As String = "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"
        Dim regToolbarsKey As RegistryKey = Registry.CurrentUser.OpenSubKey(sRegPathToolbars, True)
        If (Not regToolbarsKey Is Nothing) Then
            ' The created or reopened key is closed immediately, since only its existence is
            ' recorded and no values are set.
            regToolbarsKey.CreateSubKey(mxtbCurrent).Close()
            regToolbarsKey.Close()
        End If
    End Sub

    ''' <summary>
    ''' Inverse of Reg. A missing subkey is skipped.
    ''' </summary>
    <ComUnregisterFunction()> Public Shared Sub Unreg(ByVal regKey As String)
        ESRI.ArcGIS.ADF.CATIDs.MxCommandBars.Unregister(regKey)
        Dim mxtbCurrent As String = regKey.Substring(regKey.LastIndexOf("\") + 1)
        Const sRegPathToolbars As String = "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"
        Dim regToolbarsKey As RegistryKey = Registry.CurrentUser.OpenSubKey(sRegPathToolbars, True)
        If (Not regToolbarsKey Is Nothing) Then
            ' With False as the second argument, a missing subkey is left alone instead of raising
            ' an error.
            regToolbarsKey.DeleteSubKey(mxtbCurrent, False)
            regToolbarsKey.Close()
        End If
    End Sub

    ''' <summary>
    ''' Positions 0 and 1 form one group. Position 2 sets Group = True and starts a second group,
    ''' and position 3 does the same, so the menu shows three blocks: items 0–1, item 2 and item 3.
    ''' Positions above 3 are ignored.
    ''' </summary>
    Public Sub GetItemInfo(ByVal pos As Integer, ByVal itemDef As IItemDef) Implements IMenuDef.GetItemInfo

        Select Case (pos)
            Case 0
                itemDef.ID = "TelnoVik.clsMGeomBridgeRiverNames"
                itemDef.Group = False
            Case 1
                itemDef.ID = "TelnoVik.clsMGeomBridgeStations"
                itemDef.Group = False
            Case 2
                itemDef.ID = "TelnoVik.clsMGeomBridgeElev"
                itemDef.Group = True
            Case 3
                itemDef.ID = "TelnoVik.clsMGeomBridgeAll"
                itemDef.Group = True
        End Select
    End Sub

    ''' <summary>
    ''' This must equal the four Case branches, or the host would ask for positions that GetItemInfo
    ''' never fills.
    ''' </summary>
    Public ReadOnly Property ItemCount() As Integer Implements IMenuDef.ItemCount
        Get
            Return 4
        End Get
    End Property

    Public ReadOnly Property Caption() As String Implements IMenuDef.Caption
        Get
            Return "Bridges/Culverts"
        End Get
    End Property

    Public ReadOnly Property Name() As String Implements IMenuDef.Name
        Get
            Return "Bridges/Culverts"
        End Get
    End Property

End Class
