' Describes the "Inundation Mapping" menu. The host gets its two entries by asking for ItemCount
' and then calling GetItemInfo for positions 0 and 1. Reg and Unreg are the COM registration
' hooks. Each adds or removes the class in the MxCommandBars category and then creates or deletes
' a subkey named after the class ID under the current user's PremierToolbars settings key. That
' subkey step is skipped when the settings key is absent.
Imports ESRI.ArcGIS.SystemUI
Imports System.Runtime.InteropServices
Imports Microsoft.Win32

<ComClass("1739AA5F-8ACA-4706-94EB-05099D6F1E16", "22A84C1D-9E52-40A9-A7A2-031B7E13A511", "CA72BEF9-01A9-4DD0-A51D-BBFCC6F9802B")> _
Public Class clsMFloodInundationMapping
    Implements IMenuDef

    <ComRegisterFunction()> Public Shared Sub Reg(ByVal regKey As String)
        ESRI.ArcGIS.ADF.CATIDs.MxCommandBars.Register(regKey)
        ' This keeps only the final path segment, the braced class ID, so the toolbar subkey has
        ' the same name as the CLSID key being registered.
        Dim mxtbCurrent As String = regKey.Substring(regKey.LastIndexOf("\") + 1)
        Const sRegPathToolbars As String = "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"
        Dim regToolbarsKey As RegistryKey = Registry.CurrentUser.OpenSubKey(sRegPathToolbars, True)
        If (Not regToolbarsKey Is Nothing) Then
            ' The Using block disposes the newly created or reopened key straight away. It is an
            ' empty key whose presence is all that gets recorded, and disposing it has the same
            ' effect as calling Close.
            Using regSubKey As RegistryKey = regToolbarsKey.CreateSubKey(mxtbCurrent)
            End Using
            regToolbarsKey.Close()
        End If
    End Sub

    ''' <summary>
    ''' Undoes Reg. An absent CLSID subkey is ignored.
    ''' </summary>
    <ComUnregisterFunction()> Public Shared Sub Unreg(ByVal regKey As String)
        ' Unregistering from the category comes before the subkey removal, which is the reverse of
        ' the order used in Reg.
        ESRI.ArcGIS.ADF.CATIDs.MxCommandBars.Unregister(regKey)
        Dim mxtbCurrent As String = regKey.Substring(regKey.LastIndexOf("\") + 1)
        Const sRegPathToolbars As String = "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"
        Dim regToolbarsKey As RegistryKey = Registry.CurrentUser.OpenSubKey(sRegPathToolbars, True)
        If (Not regToolbarsKey Is Nothing) Then
            regToolbarsKey.DeleteSubKey(mxtbCurrent, False)
            regToolbarsKey.Close()
        End If
    End Sub

    ''' <summary>
    ''' Position 0 continues the current group. Position 1 sets Group = True, so it starts a new
    ''' group and the host separates the two commands. Positions other than 0 and 1 are ignored.
    ''' </summary>
    Public Sub GetItemInfo(ByVal pos As Integer, ByVal itemDef As IItemDef) Implements IMenuDef.GetItemInfo

        Select Case (pos)
            Case 0
                itemDef.ID = "TelnoVik.clsMFloodWaterSurface"
                itemDef.Group = False
            Case 1
                ' The same command ID is also listed first in the "Floodplain Delineation" menu,
                ' so one command can appear in more than one menu.
                itemDef.ID = "TelnoVik.clsMFloodGRIDIntersection"
                itemDef.Group = True
        End Select
    End Sub

    ''' <summary>
    ''' This must match the Case branches in GetItemInfo. Returning more than 2 would make the host
    ''' ask for positions that leave itemDef unset.
    ''' </summary>
    Public ReadOnly Property ItemCount() As Integer Implements IMenuDef.ItemCount
        Get
            Return 2
        End Get
    End Property

    Public ReadOnly Property Caption() As String Implements IMenuDef.Caption
        Get
            Return "Inundation Mapping"
        End Get
    End Property

    Public ReadOnly Property Name() As String Implements IMenuDef.Name
        Get
            Return "Inundation Mapping"
        End Get
    End Property

End Class
