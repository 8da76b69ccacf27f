' Defines an ArcMap menu captioned XS Cut Line Attributes with seven commands named by ProgID. Reg
' and Unreg, called by regasm, register the class in the ArcMap command bar category. They also
' add or delete a subkey, named after the class ID, under the current user's PremierToolbars
' settings. ArcMap asks ItemCount for the size and then GetItemInfo for positions zero through
' six.
Option Strict Off
Option Explicit On
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.SystemUI
Imports Microsoft.Win32
<ComClass("9C5B8E32-5592-4629-8B79-B61DEB5144E5", "994528F5-F983-4AD6-BB61-D3F593A4EB9A", "8D6291F1-675B-42D2-B4AB-F2657846BCF1")> _
Public Class clsMGeomAttXSCutlines
    Implements IMenuDef

    ' Called when the class is registered with regasm.exe
    <ComRegisterFunction()> _
    Public Shared Sub Reg(ByVal regKey As String)
        ESRI.ArcGIS.ADF.CATIDs.MxCommandBars.Register(regKey)

        Dim tmpStr As String = regKey.Substring(regKey.LastIndexOf("\") + 1)
        Dim Keyy As String = "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"
        ' Writable access is requested so that CreateSubKey below can add the entry; OpenSubKey
        ' returns Nothing if the key is missing.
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

        ' Derives the same class-ID name as Reg, so Unreg deletes exactly the subkey Reg made.
        Dim tmpStr As String = regKey.Substring(regKey.LastIndexOf("\") + 1)
        Dim Keyy As String = "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"
        Dim oKey As RegistryKey = Registry.CurrentUser.OpenSubKey(Keyy, True)
        If Not oKey Is Nothing Then
            ' False suppresses the exception for a subkey that does not exist.
            oKey.DeleteSubKey(tmpStr, False)
            oKey.Close()
        End If
    End Sub

#Region "Properties to display the menu in ArcMap"
    Public ReadOnly Property Caption() As String Implements ESRI.ArcGIS.SystemUI.IMenuDef.Caption
        Get
            Caption = "XS Cut Line Attributes"
        End Get
    End Property

    Public Sub GetItemInfo(ByVal pos As Integer, ByVal itemDef As ESRI.ArcGIS.SystemUI.IItemDef) Implements ESRI.ArcGIS.SystemUI.IMenuDef.GetItemInfo
        ' Positions 0 to 3 share one group; Group = True on 4, 5 and 6 puts a separator before
        ' each, so the last three entries each stand alone.
        Select Case pos
            Case 0
                itemDef.ID = "TelnoVik.clsMGeomXSRiverNames"
                itemDef.Group = False
            Case 1
                itemDef.ID = "TelnoVik.clsMGeomXSStations"
                itemDef.Group = False
            Case 2
                itemDef.ID = "TelnoVik.clsMGeomXSBanks"
                itemDef.Group = False
            Case 3
                itemDef.ID = "TelnoVik.clsMGeomXSReachLengths"
                itemDef.Group = False
            Case 4
                itemDef.ID = "TelnoVik.clsMGeomXSElev"
                itemDef.Group = True
            Case 5
                itemDef.ID = "TelnoVik.clsMGeomXSAll"
                itemDef.Group = True
            Case 6
                itemDef.ID = "TelnoVik.clsMGeomXSUpdateElev"
                itemDef.Group = True
        End Select
    End Sub

    Public ReadOnly Property ItemCount() As Integer Implements ESRI.ArcGIS.SystemUI.IMenuDef.ItemCount
        Get
            ' Equals the seven Case branches; a pos of 7 or more would set nothing.
            ItemCount = 7
        End Get
    End Property

    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.SystemUI.IMenuDef.Name
        Get
            Name = "XS Cut Line Attributes"
        End Get
    End Property
#End Region

End Class
