' Supplies ArcMap with a two-entry menu captioned Manning's n Values. regasm runs Reg and Unreg,
' which add or remove the class in the ArcMap command bar category and create or delete a per-user
' subkey, named after the class ID, under the PremierToolbars settings key. ArcMap sizes the menu
' from ItemCount and fills each slot through GetItemInfo.
Option Strict Off
Option Explicit On
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.SystemUI
Imports Microsoft.Win32
<ComClass("0068A850-A0E7-4EE6-8020-D2E18FE9772D", "5A241454-7720-4199-9679-2638B9941AAD", "1EB1422C-F26F-4A8E-8B69-26217A490DAC")> _
Public Class clsMGeomAttManning
    Implements IMenuDef

    ' Called when the class is registered with regasm.exe
    <ComRegisterFunction()> _
    Public Shared Sub Reg(ByVal regKey As String)
        ESRI.ArcGIS.ADF.CATIDs.MxCommandBars.Register(regKey)

        Dim tmpStr As String = regKey.Substring(regKey.LastIndexOf("\") + 1)
        Dim Keyy As String = "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"
        Dim oKey As RegistryKey = Registry.CurrentUser.OpenSubKey(Keyy, True)
        If Not oKey Is Nothing Then
            ' CreateSubKey also opens a subkey that already exists, so registering again does not
            ' fail; the handle it returns is closed right away.
            oKey.CreateSubKey(tmpStr).Close()
            oKey.Close()
        End If
    End Sub

    ' Called when the class is unregistered with regasm.exe
    <ComUnregisterFunction()> _
    Public Shared Sub Unreg(ByVal regKey As String)
        ESRI.ArcGIS.ADF.CATIDs.MxCommandBars.Unregister(regKey)

        Dim tmpStr As String = regKey.Substring(regKey.LastIndexOf("\") + 1)
        Dim Keyy As String = "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"
        Dim oKey As RegistryKey = Registry.CurrentUser.OpenSubKey(Keyy, True)
        If Not oKey Is Nothing Then
            ' Passing False means a subkey that is already gone raises no exception.
            oKey.DeleteSubKey(tmpStr, False)
            oKey.Close()
        End If
    End Sub

#Region "Properties to display the menu in ArcMap"
    Public ReadOnly Property Caption() As String Implements ESRI.ArcGIS.SystemUI.IMenuDef.Caption
        Get
            Caption = "Manning's n Values"
        End Get
    End Property

    Public Sub GetItemInfo(ByVal pos As Integer, ByVal itemDef As ESRI.ArcGIS.SystemUI.IItemDef) Implements ESRI.ArcGIS.SystemUI.IMenuDef.GetItemInfo
        ' Only position 1 starts a new group, so a single separator splits the two entries; for a
        ' pos of 2 or more nothing is set.
        Select Case pos
            Case 0
                itemDef.ID = "TelnoVik.clsMGeomMannLUTable"
                itemDef.Group = False
            Case 1
                itemDef.ID = "TelnoVik.clsMGeomMannExtractn"
                itemDef.Group = True
        End Select
    End Sub

    Public ReadOnly Property ItemCount() As Integer Implements ESRI.ArcGIS.SystemUI.IMenuDef.ItemCount
        Get
            ItemCount = 2
        End Get
    End Property

    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.SystemUI.IMenuDef.Name
        Get
            Name = "Manning's n Values"
        End Get
    End Property
#End Region
 
End Class
