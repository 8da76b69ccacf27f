' Builds the single-entry "Blocked Obstructions" menu, which the "RAS Geometry" menu lists at its
' position 7. The host reads ItemCount, which is 1, and calls GetItemInfo for position 0 to get
' the command ID. During COM registration, Reg lists the class in the MxCommandBars category and
' creates a per-user subkey named after the class ID under the PremierToolbars settings key. Unreg
' removes both again.
Imports ESRI.ArcGIS.SystemUI
Imports System.Runtime.InteropServices
Imports Microsoft.Win32

<ComClass("8115630A-C7BE-4C0D-8E98-941B534515CD", "35788282-EE30-4D93-9641-0A9202E94339", "59B9979F-D4F2-4A5C-97DE-6BA5B0359594")> _
Public Class clsMGeomAttBlocked
    Implements IMenuDef

    <ComRegisterFunction()> Public Shared Sub Reg(ByVal regKey As String)
        ESRI.ArcGIS.ADF.CATIDs.MxCommandBars.Register(regKey)
        ' For a key ending in "\{8115630A-C7BE-4C0D-8E98-941B534515CD}", this yields the braced
        ' GUID, which becomes the subkey name.
        Dim mxtbCurrent As String = regKey.Substring(regKey.LastIndexOf("\") + 1)
        Const sRegPathToolbars As String = "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"
        ' The subkey is only added when this settings key already exists. When OpenSubKey returns
        ' Nothing, registration finishes after the category step.
        Dim regToolbarsKey As RegistryKey = Registry.CurrentUser.OpenSubKey(sRegPathToolbars, True)
        If (Not regToolbarsKey Is Nothing) Then
            ' CreateSubKey also opens an existing subkey, so re-registration causes no error and
            ' leaves a single key, which is closed because nothing is written to it.
            regToolbarsKey.CreateSubKey(mxtbCurrent).Close()
            regToolbarsKey.Close()
        End If
    End Sub

    ''' <summary>
    ''' Reverses Reg. A missing CLSID subkey is skipped.
    ''' </summary>
    <ComUnregisterFunction()> Public Shared Sub Unreg(ByVal regKey As String)
        ESRI.ArcGIS.ADF.CATIDs.MxCommandBars.Unregister(regKey)
        Dim mxtbCurrent As String = regKey.Substring(regKey.LastIndexOf("\") + 1)
        Const sRegPathToolbars As String = "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"
        Dim regToolbarsKey As RegistryKey = Registry.CurrentUser.OpenSubKey(sRegPathToolbars, True)
        If (Not regToolbarsKey Is Nothing) Then
            regToolbarsKey.DeleteSubKey(mxtbCurrent, False)
            regToolbarsKey.Close()
        End If
    End Sub

    ''' <summary>
    ''' Only position 0 is handled, with Group = False, so the one command opens the menu without a
    ''' separator. Any other pos leaves itemDef unchanged.
    ''' </summary>
    Public Sub GetItemInfo(ByVal pos As Integer, ByVal itemDef As IItemDef) Implements IMenuDef.GetItemInfo

        Select Case (pos)
            Case 0
                itemDef.ID = "TelnoVik.clsMGeomBlockedPositions"
                itemDef.Group = False
        End Select
    End Sub

    ''' <summary>
    ''' This must match the single Case branch in GetItemInfo.
    ''' </summary>
    Public ReadOnly Property ItemCount() As Integer Implements IMenuDef.ItemCount
        Get
            Return 1
        End Get
    End Property

    Public ReadOnly Property Caption() As String Implements IMenuDef.Caption
        Get
            Return "Blocked Obstructions"
        End Get
    End Property

    Public ReadOnly Property Name() As String Implements IMenuDef.Name
        Get
            Return "Blocked Obstructions"
        End Get
    End Property

End Class
