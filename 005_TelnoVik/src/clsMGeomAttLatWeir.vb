' Supplies the four-entry "Lateral Structures" submenu to the ArcGIS desktop host through
' IMenuDef. Reg and Unreg are invoked by COM registration, not by the host. They add or remove the
' class in the ArcMap command-bar category and create or delete a matching subkey under the
' current user's ArcCatalog PremierToolbars settings. Caption and Name return the same text.
Imports System.Windows.Forms
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.SystemUI

''' <summary>
''' ComClass exposes the class to COM with the three GUID constants below. ClassId is also the id
''' that appears at the end of the regKey passed to Reg and Unreg.
''' </summary>
<ComClass(clsMGeomAttLatWeir.ClassId, clsMGeomAttLatWeir.InterfaceId, clsMGeomAttLatWeir.EventsId)> _
Public Class clsMGeomAttLatWeir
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
' Category removal happens before the registry lookup, so it still runs when the PremierToolbars
' key is missing.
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
Public Const ClassId As String = "8155E0F5-908C-4500-A0F3-25A19387A467"
Public Const InterfaceId As String = "1ECCD636-8DAB-424D-A473-CE1B0EF99488"
Public Const EventsId As String = "7CA73D4E-434E-4052-B8C2-03758B91F9F3"
#End Region


    'Constructor
    Public Sub New()
        MyBase.New()
    End Sub

    Public ReadOnly Property Caption() As String Implements IMenuDef.Caption
        Get
            Return "Lateral Structures"
        End Get
    End Property

    ''' <summary>
    ''' For example, pos 1 sets clsMGeomLatWeirStations with no separator, while pos 2 sets
    ''' clsMGeomLatWeirElev with Group True so a separator precedes it. A pos of 4 or above matches
    ''' no case.
    ''' </summary>
    Public Sub GetItemInfo(ByVal pos As Integer, ByVal itemDef As IItemDef) Implements IMenuDef.GetItemInfo
        Select Case pos
            Case 0
                itemDef.ID = "TelnoVik.clsMGeomLatWeirRiverNames"
                itemDef.Group = False
            Case 1
                itemDef.ID = "TelnoVik.clsMGeomLatWeirStations"
                itemDef.Group = False
            Case 2
                itemDef.ID = "TelnoVik.clsMGeomLatWeirElev"
                itemDef.Group = True
            Case 3
                itemDef.ID = "TelnoVik.clsMGeomLatWeirAll"
                itemDef.Group = True
        End Select
    End Sub

    Public ReadOnly Property ItemCount() As Integer Implements IMenuDef.ItemCount
        Get
            Return 4
        End Get
    End Property

    Public ReadOnly Property Name() As String Implements IMenuDef.Name
        Get
            Return "Lateral Structures"
        End Get
    End Property

End Class
