' Supplies a one-item "Ineffective Flow Areas" submenu to the ArcGIS desktop host via IMenuDef.
' Registering the assembly for COM calls Reg, which adds the class to the ArcMap command-bar
' category and makes a per-user ArcCatalog toolbar subkey; unregistering calls Unreg to remove
' both. The host then reads ItemCount and queries GetItemInfo for each position.
Imports System.Windows.Forms
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.SystemUI

<ComClass(clsMGeomAttIneff.ClassId, clsMGeomAttIneff.InterfaceId, clsMGeomAttIneff.EventsId)> _
Public Class clsMGeomAttIneff
    Implements IMenuDef

#Region "COM Registration Function(s)"
    <ComRegisterFunction()> _
    Public Shared Sub Reg(ByVal regKey As String)
ESRI.ArcGIS.ADF.CATIDs.MxCommandBars.Register(regKey)
Dim name As String = regKey.Substring(regKey.LastIndexOf("\") + 1)
Dim toolbarsKeySuffix As String = "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"
Dim key As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(toolbarsKeySuffix, True)
If Not key Is Nothing Then
    key.CreateSubKey(name).Close()
    key.Close()
End If
    End Sub

    <ComUnregisterFunction()> _
    Public Shared Sub Unreg(ByVal regKey As String)
' DeleteSubKey is passed False, so a subkey that was never created, or is already gone, does not
' raise an error during unregistration.
ESRI.ArcGIS.ADF.CATIDs.MxCommandBars.Unregister(regKey)
Dim name As String = regKey.Substring(regKey.LastIndexOf("\") + 1)
Dim toolbarsKeySuffix As String = "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"
Dim key As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(toolbarsKeySuffix, True)
If Not key Is Nothing Then
    key.DeleteSubKey(name, False)
    key.Close()
End If
    End Sub
#End Region

#Region "COM GUIDs"
Public Const ClassId As String = "C7AC5C55-7084-434B-A437-00053C3E148A"
Public Const InterfaceId As String = "BAC8F1B2-F871-4463-84D7-06A1E7739848"
Public Const EventsId As String = "72BFB4A8-E3B4-4082-B830-5B748C4473E8"
#End Region


    'Constructor
    Public Sub New()
        MyBase.New()
    End Sub

    Public ReadOnly Property Caption() As String Implements IMenuDef.Caption
        Get
            Return "Ineffective Flow Areas"
        End Get
    End Property

    ''' <summary>
    ''' Only position 0 is handled, matching the ItemCount of 1. With Group False, no separator is
    ''' drawn before this sole entry.
    ''' </summary>
    Public Sub GetItemInfo(ByVal pos As Integer, ByVal itemDef As IItemDef) Implements IMenuDef.GetItemInfo
        Select Case pos
            Case 0
                itemDef.ID = "TelnoVik.clsMGeomIneffPositions"
                itemDef.Group = False
        End Select
    End Sub

    Public ReadOnly Property ItemCount() As Integer Implements IMenuDef.ItemCount
        Get
            Return 1
        End Get
    End Property

    Public ReadOnly Property Name() As String Implements IMenuDef.Name
        Get
            Return "Ineffective Flow Areas"
        End Get
    End Property

End Class
