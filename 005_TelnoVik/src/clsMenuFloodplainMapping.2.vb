' Defines the "RAS Mapping" ArcMap menu as a fixed list of nine commands, each referenced by
' ProgID. ArcMap reads ItemCount for the size, then calls GetItemInfo once per position to fill
' each item. Registration lists the menu under the MxCommandBars category. It also adds a subkey
' named after the class GUID under the current user's ArcCatalog PremierToolbars settings, and
' Unreg removes both.
Option Strict Off
Option Explicit On

Imports ESRI.ArcGIS.SystemUI
Imports System.Runtime.InteropServices
Imports Microsoft.Win32

<ComClass("83521796-2C8E-4D83-87B7-3BFC40F79BF9", "0F1EE3D3-3ABF-4006-B59D-F3C5A95F7945", "95DB0731-90BB-4379-B123-69925A5288D4")> Public Class clsMenuFloodplainMapping

	Implements ESRI.ArcGIS.SystemUI.IMenuDef

	Public ReadOnly Property Caption() As String Implements ESRI.ArcGIS.SystemUI.IMenuDef.Caption
		Get
			Caption = "RAS Mapping"
		End Get
	End Property

    Public Sub GetItemInfo(ByVal pos As Integer, ByVal itemDef As ESRI.ArcGIS.SystemUI.IItemDef) Implements ESRI.ArcGIS.SystemUI.IMenuDef.GetItemInfo
        ' Each position maps to one command ProgID. Positions 0 through 8 must stay in step with
        ' ItemCount, because a position outside them leaves itemDef unset. Every item sets Group
        ' to True, so each one starts its own group.
        Select Case pos
            Case 0
                itemDef.ID = "TelnoVik.clsMFloodLayerSetup"
                itemDef.Group = True
            Case 1
                itemDef.ID = "TelnoVik.clsMFloodReadRAS"
                itemDef.Group = True
            Case 2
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
			' Must equal the number of cases handled in GetItemInfo.
			ItemCount = 9
		End Get
	End Property
	
	Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.SystemUI.IMenuDef.Name
		Get
			Name = "RAS Mapping"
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
		
		' Opened writable so a subkey can be added. If this user has no PremierToolbars key,
		' nothing is written and registration still completes.
		baseKey = Registry.CurrentUser.OpenSubKey(regList, True)
		
		If Not baseKey Is Nothing Then
			'Create a new subKey under "PremierToolbars"
			subKey = baseKey.CreateSubKey(keyString)
			' Closing both keys releases their registry handles.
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
