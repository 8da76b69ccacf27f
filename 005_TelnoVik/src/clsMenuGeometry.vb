' Describes the sixteen-entry "RAS Geometry" menu. The host reads ItemCount and then calls
' GetItemInfo for positions 0 to 15 to learn each command ID and where new groups begin. Entries 7
' and 8 name the "Blocked Obstructions" and "Bridges/Culverts" menu classes in this document, so
' those appear nested here. Reg and Unreg are the COM registration hooks. Each adds or removes the
' class in the MxCommandBars category and then creates or deletes a subkey, named by the class ID,
' under the current user's PremierToolbars settings key when that key exists.
Imports ESRI.ArcGIS.SystemUI
Imports System.Runtime.InteropServices
Imports Microsoft.Win32

<ComClass("CA685FB6-35A0-4A30-B1AB-E3CDD48F5A89", "20161B9B-1E18-4DE2-8E6B-B01B95C63928", "47BDFDAC-95BD-4991-B31B-E28E82C9B266")> _
Public Class clsMenuGeometry
    Implements IMenuDef

    <ComRegisterFunction()> Public Shared Sub Reg(ByVal regKey As String)
        ESRI.ArcGIS.ADF.CATIDs.MxCommandBars.Register(regKey)
        ' The subkey name is the last path segment of the registration key, meaning the braced
        ' class ID that follows the final backslash.
        Dim mxtbCurrent As String = regKey.Substring(regKey.LastIndexOf("\") + 1)
        Const sRegPathToolbars As String = "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"
        Dim regToolbarsKey As RegistryKey = Registry.CurrentUser.OpenSubKey(sRegPathToolbars, True)
        If (Not regToolbarsKey Is Nothing) Then
            ' CreateSubKey reopens an existing key instead of failing, so registering twice is
            ' harmless. The key is closed at once because no values go into it.
            regToolbarsKey.CreateSubKey(mxtbCurrent).Close()
            regToolbarsKey.Close()
        End If
    End Sub

    ''' <summary>
    ''' Mirrors Reg. A missing subkey is skipped.
    ''' </summary>
    <ComUnregisterFunction()> Public Shared Sub Unreg(ByVal regKey As String)
        ESRI.ArcGIS.ADF.CATIDs.MxCommandBars.Unregister(regKey)
        Dim mxtbCurrent As String = regKey.Substring(regKey.LastIndexOf("\") + 1)
        Const sRegPathToolbars As String = "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"
        Dim regToolbarsKey As RegistryKey = Registry.CurrentUser.OpenSubKey(sRegPathToolbars, True)
        If (Not regToolbarsKey Is Nothing) Then
            ' Passing False makes a missing subkey a no-op rather than an error.
            regToolbarsKey.DeleteSubKey(mxtbCurrent, False)
            regToolbarsKey.Close()
        End If
    End Sub

    ''' <summary>
    ''' Group = True starts a new group. The blocks are therefore 0, 1, 2, 3, then 4 to 7, then 8 to
    ''' 12, followed by 13, 14 and 15 on their own. Positions 5, 6 and 7 set False and join the
    ''' group opened at 4, and positions 9 to 12 join the one opened at 8. Any pos outside 0–15
    ''' leaves itemDef unchanged.
    ''' </summary>
    Public Sub GetItemInfo(ByVal pos As Integer, ByVal itemDef As IItemDef) Implements IMenuDef.GetItemInfo

        Select Case (pos)
            Case 0
                itemDef.ID = "TelnoVik.clsMGeomCreateALayer"
                itemDef.Group = True
            Case 1
                itemDef.ID = "TelnoVik.clsMGeomLayerSetup"
                itemDef.Group = True
            Case 2
                itemDef.ID = "TelnoVik.clsMGeomAttStream"
                itemDef.Group = True
            Case 3
                itemDef.ID = "TelnoVik.clsMGeomAttXSCutlines"
                itemDef.Group = True
            Case 4
                itemDef.ID = "TelnoVik.clsMGeomAttManning"
                itemDef.Group = True
            Case 5
                itemDef.ID = "TelnoVik.clsMGeomAttLevees"
                itemDef.Group = False
            Case 6
                itemDef.ID = "TelnoVik.clsMGeomAttIneff"
                itemDef.Group = False
            Case 7
                ' This refers to the "Blocked Obstructions" menu class, whose single command is
                ' shown under this entry. With Group = False, it stays in the block that begins at
                ' position 4.
                itemDef.ID = "TelnoVik.clsMGeomAttBlocked"
                itemDef.Group = False
            Case 8
                ' This refers to the "Bridges/Culverts" menu class. With Group = True, it opens
                ' the block that the weir and storage-area entries at positions 9 to 12 then join.
                itemDef.ID = "TelnoVik.clsMGeomAttBridge"
                itemDef.Group = True
            Case 9
                itemDef.ID = "TelnoVik.clsMGeomAttInWeir"
                itemDef.Group = False
            Case 10
                itemDef.ID = "TelnoVik.clsMGeomAttLatWeir"
                itemDef.Group = False
            Case 11
                itemDef.ID = "TelnoVik.clsMGeomAttStoreArea"
                itemDef.Group = False
            Case 12
                itemDef.ID = "TelnoVik.clsMGeomAttStoreAreaConn"
                itemDef.Group = False
            Case 13
                itemDef.ID = "TelnoVik.clsMGeomExtract"
                itemDef.Group = True
            Case 14
                itemDef.ID = "TelnoVik.clsMGeomTerrainTiles"
                itemDef.Group = True
            Case 15
                itemDef.ID = "TelnoVik.clsMGeomPreProUtils"
                itemDef.Group = True
        End Select
    End Sub

    ''' <summary>
    ''' This must stay equal to the sixteen Case branches. When inserting an entry, the later
    ''' positions have to be renumbered and this value raised with them.
    ''' </summary>
    Public ReadOnly Property ItemCount() As Integer Implements IMenuDef.ItemCount
        Get
            Return 16
        End Get
    End Property

    Public ReadOnly Property Caption() As String Implements IMenuDef.Caption
        Get
            Return "RAS Geometry"
        End Get
    End Property

    Public ReadOnly Property Name() As String Implements IMenuDef.Name
        Get
            Return "RAS Geometry"
        End Get
    End Property

End Class
