' Defines the "RAS Geometry" ArcMap menu of sixteen commands, each identified by ProgID. ArcMap
' reads ItemCount, then calls GetItemInfo for positions 0 to 15 to fill each item. Registration
' adds the menu to the MxCommandBars category. It also creates a subkey named after the class GUID
' under the current user's ArcCatalog PremierToolbars settings, and Unreg deletes both.
Option Strict Off
Option Explicit On

Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.SystemUI
Imports System.Runtime.InteropServices
Imports Microsoft.Win32
<ComClass("CA685FB6-35A0-4A30-B1AB-E3CDD48F5A89", "20161B9B-1E18-4DE2-8E6B-B01B95C63928", "47BDFDAC-95BD-4991-B31B-E28E82C9B266")> Public Class clsMenuGeometry
	Implements IMenuDef

	Public ReadOnly Property Caption() As String Implements ESRI.ArcGIS.SystemUI.IMenuDef.Caption
		Get
			Caption = "RAS Geometry"
		End Get
	End Property

	''' <summary>
	''' Group True starts a new group and False keeps the item in the group of the item before it.
	''' Positions 5 to 7 therefore sit in the group begun at 4, and positions 9 to 12 sit in the
	''' group begun at 8. Every other position starts a group of its own.
	''' </summary>
	Public Sub GetItemInfo(ByVal pos As Integer, ByVal itemDef As ESRI.ArcGIS.SystemUI.IItemDef) Implements ESRI.ArcGIS.SystemUI.IMenuDef.GetItemInfo
        Select Case pos
            Case 0 '1st menu item
                itemDef.ID = "TelnoVik.clsMGeomCreateALayer"
                itemDef.Group = True
            Case 1 '2nd item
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
                ' This is the first item with Group False, so it shares the group opened at
                ' position 4.
                itemDef.Group = False
            Case 6
                itemDef.ID = "TelnoVik.clsMGeomAttIneff"
                itemDef.Group = False
            Case 7
                itemDef.ID = "TelnoVik.clsMGeomAttBlocked"
                itemDef.Group = False
            Case 8
                itemDef.ID = "TelnoVik.clsMGeomAttBridge"
                ' Starts a new group that positions 9 to 12 then join.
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
                ' Positions 13 to 15 each start their own group.
                itemDef.Group = True
            Case 14
                itemDef.ID = "TelnoVik.clsMGeomTerrainTiles"
                itemDef.Group = True
            Case 15
                itemDef.ID = "TelnoVik.clsMGeomPreProUtils"
                itemDef.Group = True
        End Select
    End Sub

    Public ReadOnly Property ItemCount() As Integer Implements ESRI.ArcGIS.SystemUI.IMenuDef.ItemCount
        Get
            ' Must match the sixteen cases, 0 to 15, in GetItemInfo. A larger count would ask for
            ' positions that leave itemDef unset.
            ItemCount = 16
        End Get
    End Property

    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.SystemUI.IMenuDef.Name
        Get
            Name = "RAS Geometry"
        End Get
    End Property

    <ComRegisterFunction()> _
   Public Shared Sub Reg(ByVal regKey As String)
        ' Registering in the MxCommandBars category is what lets ArcMap offer this class as a
        ' menu.
        ESRI.ArcGIS.ADF.CATIDs.MxCommandBars.Register(regKey)

        'Add a subKey under 'PremierToolbars'
        Dim keyString As String 'subKey name
        Dim regList As String
        Dim subKey As RegistryKey
        Dim baseKey As RegistryKey

        regList = "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"
        'Find the position of the last "\"
        Dim i As Integer = regKey.LastIndexOf("\")
        'Get the full subKey name (i.e. {A36D6ABA-1EB8-4bfa-84EF-0B4BC5C73FD9})
        keyString = regKey.Substring(i + 1)

        ' Opened writable so the subkey can be created. If this user has no PremierToolbars key,
        ' nothing is created.
        baseKey = Registry.CurrentUser.OpenSubKey(regList, True)

        If Not baseKey Is Nothing Then
            'Create a new subKey under "PremierToolbars"
            subKey = baseKey.CreateSubKey(keyString)
            If Not subKey Is Nothing Then subKey.Close()
            baseKey.Close()
        End If

    End Sub

    ''' <summary>
    ''' Mirrors Reg. A missing subkey is skipped.
    ''' </summary>
    <ComUnregisterFunction()> _
   Public Shared Sub Unreg(ByVal regKey As String)
        ESRI.ArcGIS.ADF.CATIDs.MxCommandBars.Unregister(regKey)

        'Delete a subKey under "PremierToolbars"
        Dim keyString As String 'subKey name
        Dim regList As String
        Dim baseKey As RegistryKey

        regList = "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"
        'Find the position of the last "\"
        Dim i As Integer = regKey.LastIndexOf("\")
        'Get the full subKey name (i.e. {A36D6ABA-1EB8-4bfa-84EF-0B4BC5C73FD9})
        keyString = regKey.Substring(i + 1)

        ' Opens the same key Reg wrote to. When that key is absent, nothing is deleted and
        ' unregistration still completes.
        baseKey = Registry.CurrentUser.OpenSubKey(regList, True)

        If Not baseKey Is Nothing Then
            'Delete the newly added subKey under "PremierToolbars"
            baseKey.DeleteSubKey(keyString, False)
            baseKey.Close()
        End If
    End Sub

    Public Sub New()
        MyBase.New()

    End Sub
End Class
