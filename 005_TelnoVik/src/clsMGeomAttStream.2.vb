' Gives ArcMap a menu captioned Stream Centerline Attributes with four commands named by ProgID.
' regasm calls Reg on registration and Unreg on removal. Each adds or removes the class in the
' ArcMap command bar category and a per-user subkey, named after the class ID, under
' PremierToolbars. ArcMap queries ItemCount and then GetItemInfo for each position in order.
Option Strict Off
Option Explicit On
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.SystemUI
Imports Microsoft.Win32
<ComClass("76D08BE1-A1B9-41E1-99BA-DC36F44B15FE", "C40C2D9E-DDB3-4B97-A504-DEBB102353F1", "A80577FA-E9B1-492C-AC7B-C85D75043627")> _
Public Class clsMGeomAttStream
    Implements IMenuDef

    ' Called when the class is registered with regasm.exe
    <ComRegisterFunction()> _
    Public Shared Sub Reg(ByVal regKey As String)
        ESRI.ArcGIS.ADF.CATIDs.MxCommandBars.Register(regKey)

        ' For a regKey such as HKEY_CLASSES_ROOT\CLSID\{guid}, LastIndexOf finds the final
        ' backslash and Substring keeps {guid}.
        Dim tmpStr As String = regKey.Substring(regKey.LastIndexOf("\") + 1)
        Dim Keyy As String = "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"
        Dim oKey As RegistryKey = Registry.CurrentUser.OpenSubKey(Keyy, True)
        If Not oKey Is Nothing Then
            ' CreateSubKey succeeds whether or not the subkey exists, and its handle is closed
            ' immediately.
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
        ' Without a PremierToolbars key, only the command bar category entry is removed.
        If Not oKey Is Nothing Then
            ' A subkey that does not exist is ignored.
            oKey.DeleteSubKey(tmpStr, False)
            oKey.Close()
        End If
    End Sub

#Region "Properties to display the menu in ArcMap"
    Public ReadOnly Property Caption() As String Implements ESRI.ArcGIS.SystemUI.IMenuDef.Caption
        Get
            Caption = "Stream Centerline Attributes"
        End Get
    End Property

    Public Sub GetItemInfo(ByVal pos As Integer, ByVal itemDef As ESRI.ArcGIS.SystemUI.IItemDef) Implements ESRI.ArcGIS.SystemUI.IMenuDef.GetItemInfo
        ' Positions 0 and 1 form the first group; Group = True at 2 and 3 places a separator
        ' before each.
        Select Case pos
            Case 0
                itemDef.ID = "TelnoVik.clsMGeomStreamTopology"
                itemDef.Group = False
            Case 1
                itemDef.ID = "TelnoVik.clsMGeomStreamLengths"
                itemDef.Group = False
            Case 2
                itemDef.ID = "TelnoVik.clsMGeomStreamElev"
                itemDef.Group = True
            Case 3
                itemDef.ID = "TelnoVik.clsMGeomStreamAll"
                itemDef.Group = True
        End Select
    End Sub

    ''' <summary>
    ''' Equals the four Case branches in GetItemInfo.
    ''' </summary>
    Public ReadOnly Property ItemCount() As Integer Implements ESRI.ArcGIS.SystemUI.IMenuDef.ItemCount
        Get
            ItemCount = 4
        End Get
    End Property

    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.SystemUI.IMenuDef.Name
        Get
            Name = "Stream Centerline Attributes"
        End Get
    End Property
#End Region

End Class
