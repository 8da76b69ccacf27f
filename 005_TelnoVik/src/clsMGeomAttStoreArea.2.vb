' Defines the Storage Areas menu for ArcMap, listing four commands by ProgID. The shared Reg and
' Unreg methods run during regasm registration and unregistration. They pair the ArcMap command
' bar category entry with a per-user subkey under PremierToolbars that is named after the class
' ID. The ItemCount of four sets which positions ArcMap asks GetItemInfo about.
Option Strict Off
Option Explicit On
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.SystemUI
Imports Microsoft.Win32
<ComClass("CEB295C3-88BF-47BE-8EE6-2069E06E6D81", "EDFCE743-2232-4B26-9384-4E302CEFE972", "71451B2C-414B-4CDF-A2D4-CF6B6B40D7D9")> _
Public Class clsMGeomAttStoreArea
    Implements IMenuDef

    ' Called when the class is registered with regasm.exe
    <ComRegisterFunction()> _
    Public Shared Sub Reg(ByVal regKey As String)
        ESRI.ArcGIS.ADF.CATIDs.MxCommandBars.Register(regKey)

        ' regKey ends with the class ID after its last backslash, and that segment becomes the
        ' subkey name; Unreg derives the same name, so it deletes what Reg created.
        Dim tmpStr As String = regKey.Substring(regKey.LastIndexOf("\") + 1)
        Dim Keyy As String = "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"
        ' Opened writable so a subkey can be added; a missing key yields Nothing.
        Dim oKey As RegistryKey = Registry.CurrentUser.OpenSubKey(Keyy, True)
        If Not oKey Is Nothing Then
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
            oKey.DeleteSubKey(tmpStr, False)
            oKey.Close()
        End If
    End Sub

#Region "Properties to display the menu in ArcMap"
    Public ReadOnly Property Caption() As String Implements ESRI.ArcGIS.SystemUI.IMenuDef.Caption
        Get
            Caption = "Storage Areas"
        End Get
    End Property

    Public Sub GetItemInfo(ByVal pos As Integer, ByVal itemDef As ESRI.ArcGIS.SystemUI.IItemDef) Implements ESRI.ArcGIS.SystemUI.IMenuDef.GetItemInfo
        ' Positions 0 and 1 share the first group; Group = True at 2 and 3 puts a separator before
        ' each, giving three visual groups.
        Select Case pos
            Case 0
                itemDef.ID = "TelnoVik.clsMGeomSAElevRange"
                itemDef.Group = False
            Case 1
                itemDef.ID = "TelnoVik.clsMGeomSAElevVolume"
                itemDef.Group = False
            Case 2
                itemDef.ID = "TelnoVik.clsMGeomSATINPts"
                itemDef.Group = True
            Case 3
                itemDef.ID = "TelnoVik.clsMGeomSAAll"
                itemDef.Group = True
        End Select
    End Sub

    Public ReadOnly Property ItemCount() As Integer Implements ESRI.ArcGIS.SystemUI.IMenuDef.ItemCount
        Get
            ItemCount = 4
        End Get
    End Property

    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.SystemUI.IMenuDef.Name
        Get
            Name = "Storage Areas"
        End Get
    End Property
#End Region

End Class
