Option Strict Off
Option Explicit On

Imports ESRI.ArcGIS.ADF.CATIDs
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Framework

''' <summary>
''' COM class, interface and event IDs. Reg and Unreg both use the class ID as the toolbar entry
''' name, so changing it orphans existing entries.
''' </summary>
<ComClass("CEB295C3-88BF-47BE-8EE6-2069E06E6D81", "EDFCE743-2232-4B26-9384-4E302CEFE972", "71451B2C-414B-4CDF-A2D4-CF6B6B40D7D9")> _
Public Class clsMGeomAttStoreArea
    Implements ESRI.ArcGIS.SystemUI.IMenuDef

#Region "COM Registration Function(s)"
    <ComRegisterFunction()> _
    Public Shared Sub Reg(ByVal regKey As String)
        ''Register the specific category ID for SystemUI Controls
        ''Register CurrentUser or LocalMachine
        '' When registering for toolbar or menu ID, it should be based on the hive you are registering under
        MxCommandBars.Register(regKey)

        Dim keyBar As String
        Dim sName As String

        Dim key As Microsoft.Win32.RegistryKey

        ' The last segment of the registration key path is the braced class ID. It is the same
        ' value in Reg and Unreg, which lets Unreg find the entry.
        sName = regKey.Substring(regKey.LastIndexOf("\") + 1)
        keyBar = "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"
        key = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(keyBar, True)
        ' Skips the toolbar step when the catalog settings key is missing for the current user.
        If (Not key Is Nothing) Then
            key.CreateSubKey(sName).Close()
            key.Close()
        End If
    End Sub

    <ComUnregisterFunction()> _
    Public Shared Sub Unreg(ByVal regKey As String)
        ''Unregister the specific category ID for SystemUI Controls
        ''Unregister CurrentUser or LocalMachine
        '' When unregistering for toolbar or menu ID, it should be based on the hive you are registering under
        MxCommandBars.Unregister(regKey)

        Dim keyBar As String
        Dim sName As String

        Dim key As Microsoft.Win32.RegistryKey

        sName = regKey.Substring(regKey.LastIndexOf("\") + 1)
        keyBar = "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"
        key = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(keyBar, True)
        ' Removes the subkey named after this class and leaves sibling entries alone.
        If (Not key Is Nothing) Then
            key.DeleteSubKey(sName, False)
            key.Close()
        End If
    End Sub
#End Region

    Public Sub New()
    End Sub

    Public ReadOnly Property Caption() As String Implements ESRI.ArcGIS.SystemUI.IMenuDef.Caption
        Get
            Caption = "Storage Areas"
        End Get
    End Property

    ''' <summary>
    ''' Positions 0 to ItemCount - 1 map to command ProgIDs in display order. A mistyped ID does not
    ''' match any command class.
    ''' </summary>
    Public Sub GetItemInfo(ByVal pos As Integer, ByVal itemDef As ESRI.ArcGIS.SystemUI.IItemDef) Implements ESRI.ArcGIS.SystemUI.IMenuDef.GetItemInfo
        Select Case pos
            Case 0
                itemDef.ID = "TelnoVik.clsMGeomSAElevRange"
                itemDef.Group = False
            Case 1
                itemDef.ID = "TelnoVik.clsMGeomSAElevVolume"
                itemDef.Group = False
            Case 2
                itemDef.ID = "TelnoVik.clsMGeomSATINPts"
                ' Group = True inserts a separator above this item. Case 3 also sets it, so the
                ' TIN points and run-all commands each stand in their own group.
                itemDef.Group = True
            Case 3
                itemDef.ID = "TelnoVik.clsMGeomSAAll"
                itemDef.Group = True
        End Select
    End Sub

    Public ReadOnly Property ItemCount() As Integer Implements ESRI.ArcGIS.SystemUI.IMenuDef.ItemCount
        Get
            ' Keep equal to the number of positions answered above.
            ItemCount = 4
        End Get
    End Property

    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.SystemUI.IMenuDef.Name
        Get
            Name = "Storage Areas"
        End Get
    End Property

End Class
