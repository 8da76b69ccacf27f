' Registers and describes the Storage Area Connections menu, which holds three ArcMap commands
' referred to by ProgID. regasm invokes Reg and Unreg, which keep two registrations in step: the
' ArcMap command bar category and an empty subkey, named after the class ID, under the current
' user's PremierToolbars key. GetItemInfo answers for positions zero to two, matching ItemCount.
Option Strict Off
Option Explicit On
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.SystemUI
Imports Microsoft.Win32
<ComClass("6A5C8A3D-7387-478F-BEFB-45F6C4BB89D4", "3E753DBA-5DA8-4519-90C8-E1E173D3933A", "0D97F037-63A9-4506-8EEF-ABAF9F39F770")> _
Public Class clsMGeomAttStoreAreaConn
    Implements IMenuDef

    ' Called when the class is registered with regasm.exe
    <ComRegisterFunction()> _
    Public Shared Sub Reg(ByVal regKey As String)
        ESRI.ArcGIS.ADF.CATIDs.MxCommandBars.Register(regKey)

        Dim tmpStr As String = regKey.Substring(regKey.LastIndexOf("\") + 1)
        Dim Keyy As String = "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"
        Dim oKey As RegistryKey = Registry.CurrentUser.OpenSubKey(Keyy, True)
        If Not oKey Is Nothing Then
            ' Only the subkey's presence is written, with no values stored in it; closing the new
            ' key and then its parent releases both handles.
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
        ' When the PremierToolbars key is missing, only the category entry is removed.
        If Not oKey Is Nothing Then
            oKey.DeleteSubKey(tmpStr, False)
            oKey.Close()
        End If
    End Sub

#Region "Properties to display the menu in ArcMap"
    Public ReadOnly Property Caption() As String Implements ESRI.ArcGIS.SystemUI.IMenuDef.Caption
        Get
            Caption = "Storage Area Connections"
        End Get
    End Property

    Public Sub GetItemInfo(ByVal pos As Integer, ByVal itemDef As ESRI.ArcGIS.SystemUI.IItemDef) Implements ESRI.ArcGIS.SystemUI.IMenuDef.GetItemInfo
        ' The first two entries form one group and position 2 starts another, so one separator
        ' appears above the last entry.
        Select Case pos
            Case 0
                itemDef.ID = "TelnoVik.clsMGeomSAConnNearest"
                itemDef.Group = False
            Case 1
                itemDef.ID = "TelnoVik.clsMGeomSAConnElev"
                itemDef.Group = False
            Case 2
                itemDef.ID = "TelnoVik.clsMGeomSAConnAll"
                itemDef.Group = True
        End Select
    End Sub

    Public ReadOnly Property ItemCount() As Integer Implements ESRI.ArcGIS.SystemUI.IMenuDef.ItemCount
        Get
            ' Matches the three Case branches in GetItemInfo, so a new entry needs both changed.
            ItemCount = 3
        End Get
    End Property

    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.SystemUI.IMenuDef.Name
        Get
            Name = "Storage Area Connections"
        End Get
    End Property
#End Region

End Class
