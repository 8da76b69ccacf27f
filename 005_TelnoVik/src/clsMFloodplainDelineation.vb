' Declares the "Floodplain Delineation" menu with two commands. The host reads ItemCount and then
' calls GetItemInfo for each position to fill in the command ID and grouping. Reg and Unreg are
' called by COM registration. Each registers or unregisters the class in the MxCommandBars
' category and then adds or removes an empty subkey, named by the class ID, under the current
' user's PremierToolbars settings key when that key exists.
Imports ESRI.ArcGIS.SystemUI
Imports System.Runtime.InteropServices
Imports Microsoft.Win32

<ComClass("3B97B6AC-F399-48A0-A776-4597EAC5F0F6", "2D5BDC5E-6536-4AF6-A9A2-9B9D8092895C", "AFCD676E-F3EF-4D49-998E-DA701ADCA256")> _
Public Class clsMFloodplainDelineation
    Implements IMenuDef

    <ComRegisterFunction()> Public Shared Sub Reg(ByVal regKey As String)
        ESRI.ArcGIS.ADF.CATIDs.MxCommandBars.Register(regKey)
        ' The class ID is whatever follows the last backslash of the registration key, and it
        ' becomes the name of the subkey created below.
        Dim mxtbCurrent As String = regKey.Substring(regKey.LastIndexOf("\") + 1)
        Const sRegPathToolbars As String = "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"
        Dim regToolbarsKey As RegistryKey = Registry.CurrentUser.OpenSubKey(sRegPathToolbars, True)
        If (Not regToolbarsKey Is Nothing) Then
            ' The subkey carries no values, only its name, so it is closed as soon as it is
            ' created or reopened. Repeated registration reuses the existing key.
            regToolbarsKey.CreateSubKey(mxtbCurrent).Close()
            regToolbarsKey.Close()
        End If
    End Sub

    ''' <summary>
    ''' Inverse of Reg. A missing CLSID subkey is skipped.
    ''' </summary>
    <ComUnregisterFunction()> Public Shared Sub Unreg(ByVal regKey As String)
        ESRI.ArcGIS.ADF.CATIDs.MxCommandBars.Unregister(regKey)
        Dim mxtbCurrent As String = regKey.Substring(regKey.LastIndexOf("\") + 1)
        Const sRegPathToolbars As String = "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"
        Dim regToolbarsKey As RegistryKey = Registry.CurrentUser.OpenSubKey(sRegPathToolbars, True)
        If (Not regToolbarsKey Is Nothing) Then
            ' Removing a subkey that is already gone does nothing, because throwOnMissingSubKey is
            ' False.
            regToolbarsKey.DeleteSubKey(mxtbCurrent, False)
            regToolbarsKey.Close()
        End If
    End Sub

    ''' <summary>
    ''' Both items set Group = False, so the two commands stay together with no separator between
    ''' them. Positions other than 0 and 1 leave itemDef as the host passed it in.
    ''' </summary>
    Public Sub GetItemInfo(ByVal pos As Integer, ByVal itemDef As IItemDef) Implements IMenuDef.GetItemInfo

        Select Case (pos)
            Case 0
                ' This ID is also entry 1 of the "Inundation Mapping" menu, so the same command is
                ' reachable from two menus.
                itemDef.ID = "TelnoVik.clsMFloodGRIDIntersection"
                itemDef.Group = False
            Case 1
                itemDef.ID = "TelnoVik.clsMFloodTINIntersection"
                itemDef.Group = False
        End Select
    End Sub

    ''' <summary>
    ''' It must stay equal to the count of Case branches. Adding a command means adding a Case and
    ''' raising this value together.
    ''' </summary>
    Public ReadOnly Property ItemCount() As Integer Implements IMenuDef.ItemCount
        Get
            Return 2
        End Get
    End Property

    Public ReadOnly Property Caption() As String Implements IMenuDef.Caption
        Get
            Return "Floodplain Delineation"
        End Get
    End Property

    Public ReadOnly Property Name() As String Implements IMenuDef.Name
        Get
            Return "Floodplain Delineation"
        End Get
    End Property

End Class
