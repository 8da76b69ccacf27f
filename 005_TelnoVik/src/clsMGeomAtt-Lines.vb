' Defines six ArcGIS menus as COM-visible classes that implement IMenuDef, one each for levees,
' cross-section cut lines, stream centerlines, ineffective flow areas, inline structures and
' lateral structures. When the assembly is registered for COM, Reg adds the class to the ArcMap
' command bar category. Where the ArcCatalog PremierToolbars key exists for the current user, Reg
' also adds a subkey named after the class ID, and Unreg reverses both steps. At run time the host
' reads ItemCount, then calls GetItemInfo once per position to get each item's command ProgID and
' whether it starts a new group. For that reason the count and the Select Case branches must
' change together.
Imports System
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.SystemUI

''' <summary>
''' The three GUIDs are the class, interface and events IDs that ComClass exposes to COM. The first
''' is the CLSID the host stores for this menu, so changing it after deployment means unregistering
''' and re-registering the assembly.
''' </summary>
<ComClass("7097B5CA-33F2-45E0-9906-A08F30E02005", "C5F60656-2C3D-41DD-AF63-6F3FAB03CB38", "4D3DF77F-3631-4336-9E87-97946140BFBA")> _
Public Class clsMGeomAttLevees
  Implements ESRI.ArcGIS.SystemUI.IMenuDef

#Region "COM Registration Function(s)"
  ''' <summary>
  ''' Invoked during COM registration with regKey set to the class's registry path, for example
  ''' HKEY_CLASSES_ROOT\CLSID\{guid}. The category registration is what lists the menu among
  ''' ArcMap's command bars.
  ''' </summary>
  <ComRegisterFunction()> _
  Public Shared Sub Reg(ByVal regKey As [String])
    'Register the class with the Control Category ID
    ESRI.ArcGIS.ADF.CATIDs.MxCommandBars.Register(regKey)

    'Register for Catalog Palette Category
    Dim mCatPal As String = "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"
    ' Keeps only the text after the last backslash, which is the braced CLSID. If there were no
    ' backslash, LastIndexOf would return -1, the +1 would make it 0, and the whole string would
    ' be used.
    Dim RegKey2 As String = regKey.Substring(regKey.LastIndexOf("\") + 1)
    ' The key is opened writable because a subkey is created beneath it. OpenSubKey returns
    ' Nothing when the key is absent, and the Catalog step is then skipped without error.
    Dim regCatalog As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(mCatPal, True)
    If Not regCatalog Is Nothing Then
      ' CreateSubKey opens the subkey if it already exists, so registering twice leaves one entry.
      ' No values are written, so only the key's existence is recorded, and the returned handle is
      ' closed at once.
      regCatalog.CreateSubKey(RegKey2).Close()
      regCatalog.Close()
    End If
  End Sub

  ''' <summary>
  ''' Mirrors Reg and runs when the assembly is unregistered. It derives the subkey name the same
  ''' way, so it targets exactly the entry Reg created.
  ''' </summary>
  <ComUnregisterFunction()> _
  Public Shared Sub Unreg(ByVal regKey As [String])
    'Unregister the class with the Control Category ID
    ESRI.ArcGIS.ADF.CATIDs.MxCommandBars.Unregister(regKey)

    'Remove the control from the Catalog Palette Category
    Dim mCatPal As String = "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"
    ' This must match the name derivation in Reg. If it differed, the subkey under PremierToolbars
    ' would not be found, and because the delete below ignores absent keys it would silently
    ' remain.
    Dim RegKey2 As String = regKey.Substring(regKey.LastIndexOf("\") + 1)
    Dim regCatalog As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(mCatPal, True)
    If Not regCatalog Is Nothing Then
      ' A missing subkey, e.g. when the settings key was absent at registration, is ignored;
      ' DeleteSubKey still throws if the subkey has children.
      regCatalog.DeleteSubKey(RegKey2, False)
      regCatalog.Close()
    End If
  End Sub
#End Region

#Region "Implementation of a PopupMenu"
  ''' <summary>
  ''' The host passes pos from 0 to ItemCount - 1. Each branch sets the command's ProgID and Group,
  ''' where True starts a new group with a separator above that item. A pos with no branch leaves
  ''' itemDef as it was. Here items 1 and 2 both start groups, so the three commands appear in three
  ''' separate groups.
  ''' </summary>
  Public Sub GetItemInfo(ByVal pos As Integer, ByVal itemDef As IItemDef) Implements _
     ESRI.ArcGIS.SystemUI.IMenuDef.GetItemInfo
    Select Case pos
      Case 0
        itemDef.ID = "TelnoVik.clsMGeomLeveeProfile"
        itemDef.Group = False   'first in this group
      Case 1
        itemDef.ID = "TelnoVik.clsMGeomLeveePositions"
        itemDef.Group = True
      Case 2
        itemDef.ID = "TelnoVik.clsMGeomLeveeAll"
        itemDef.Group = True
    End Select
  End Sub

  ''' <summary>
  ''' Must equal the number of Case branches in GetItemInfo, here 0 to 2. A larger value would make
  ''' the host ask for a position that sets nothing, and a smaller one would hide the last commands.
  ''' </summary>
  Public ReadOnly Property ItemCount() As Integer Implements _
                                           ESRI.ArcGIS.SystemUI.IMenuDef.ItemCount
    Get
      ItemCount = 3
    End Get
  End Property

  ''' <summary>
  ''' Name identifies the menu definition to the host, while Caption is the text shown on the menu;
  ''' the two are kept identical here.
  ''' </summary>
  Public ReadOnly Property Name() As String Implements _
                                      ESRI.ArcGIS.SystemUI.IMenuDef.Name
    Get
      Name = "Levees"
    End Get
  End Property

  Public ReadOnly Property Caption() As String Implements _
                                         ESRI.ArcGIS.SystemUI.IMenuDef.Caption
    Get
      Caption = "Levees"
    End Get
  End Property

#End Region
End Class

''' <summary>
''' Menu of seven commands for cross-section cut line attributes. It follows the same registration
''' and item pattern as the levee menu but has its own three GUIDs.
''' </summary>
<ComClass("9C5B8E32-5592-4629-8B79-B61DEB5144E5", "994528F5-F983-4AD6-BB61-D3F593A4EB9A", "8D6291F1-675B-42D2-B4AB-F2657846BCF1")> _
Public Class clsMGeomAttXSCutlines
  Implements ESRI.ArcGIS.SystemUI.IMenuDef

#Region "COM Registration Function(s)"
  ''' <summary>
  ''' Runs with this class's own regKey, so the PremierToolbars subkey it creates carries this
  ''' class's CLSID rather than the levee menu's.
  ''' </summary>
  <ComRegisterFunction()> _
  Public Shared Sub Reg(ByVal regKey As [String])
    'Register the class with the Control Category ID
    ESRI.ArcGIS.ADF.CATIDs.MxCommandBars.Register(regKey)

    'Register for Catalog Palette Category
    Dim mCatPal As String = "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"
    Dim RegKey2 As String = regKey.Substring(regKey.LastIndexOf("\") + 1)
    Dim regCatalog As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(mCatPal, True)
    If Not regCatalog Is Nothing Then
      regCatalog.CreateSubKey(RegKey2).Close()
      regCatalog.Close()
    End If
  End Sub

  <ComUnregisterFunction()> _
  Public Shared Sub Unreg(ByVal regKey As [String])
    'Unregister the class with the Control Category ID
    ESRI.ArcGIS.ADF.CATIDs.MxCommandBars.Unregister(regKey)

    'Remove the control from the Catalog Palette Category
    Dim mCatPal As String = "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"
    Dim RegKey2 As String = regKey.Substring(regKey.LastIndexOf("\") + 1)
    Dim regCatalog As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(mCatPal, True)
    If Not regCatalog Is Nothing Then
      ' As in the levee menu's Unreg, passing False makes a missing subkey a no-op instead of an
      ' exception.
      regCatalog.DeleteSubKey(RegKey2, False)
      regCatalog.Close()
    End If
  End Sub
#End Region

#Region "Implementation of a PopupMenu"
  ''' <summary>
  ''' Positions 0 to 3 all set Group False, so they form one block with no separators. Positions 4,
  ''' 5 and 6 each set Group True, giving four groups: the first four commands, then the elevation,
  ''' combined and elevation-update commands each set apart.
  ''' </summary>
  Public Sub GetItemInfo(ByVal pos As Integer, ByVal itemDef As IItemDef) Implements _
     ESRI.ArcGIS.SystemUI.IMenuDef.GetItemInfo
    Select Case pos
      Case 0
        itemDef.ID = "TelnoVik.clsMGeomXSRiverNames"
        itemDef.Group = False   'first in this group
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

  ''' <summary>
  ''' Seven, matching Cases 0 to 6. Adding a command means adding both a Case and one to this count.
  ''' </summary>
  Public ReadOnly Property ItemCount() As Integer Implements _
                                           ESRI.ArcGIS.SystemUI.IMenuDef.ItemCount
    Get
      ItemCount = 7
    End Get
  End Property

  ''' <summary>
  ''' The same string serves as both the identifier and the caption, so renaming the displayed text
  ''' also changes the Name the host knows the menu by.
  ''' </summary>
  Public ReadOnly Property Name() As String Implements _
                                      ESRI.ArcGIS.SystemUI.IMenuDef.Name
    Get
      Name = "XS Cut Line Attributes"
    End Get
  End Property

  Public ReadOnly Property Caption() As String Implements _
                                         ESRI.ArcGIS.SystemUI.IMenuDef.Caption
    Get
      Caption = "XS Cut Line Attributes"
    End Get
  End Property

#End Region
End Class

''' <summary>
''' Menu of four stream centerline attribute commands, with its own COM identity and a copy of the
''' shared registration code.
''' </summary>
<ComClass("76D08BE1-A1B9-41E1-99BA-DC36F44B15FE", "C40C2D9E-DDB3-4B97-A504-DEBB102353F1", "A80577FA-E9B1-492C-AC7B-C85D75043627")> _
Public Class clsMGeomAttStream
  Implements ESRI.ArcGIS.SystemUI.IMenuDef

#Region "COM Registration Function(s)"
  <ComRegisterFunction()> _
  Public Shared Sub Reg(ByVal regKey As [String])
    'Register the class with the Control Category ID
    ESRI.ArcGIS.ADF.CATIDs.MxCommandBars.Register(regKey)

    'Register for Catalog Palette Category
    Dim mCatPal As String = "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"
    ' Yields the braced CLSID of this class, e.g. {guid} from HKEY_CLASSES_ROOT\CLSID\{guid}.
    Dim RegKey2 As String = regKey.Substring(regKey.LastIndexOf("\") + 1)
    Dim regCatalog As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(mCatPal, True)
    If Not regCatalog Is Nothing Then
      regCatalog.CreateSubKey(RegKey2).Close()
      regCatalog.Close()
    End If
  End Sub

  <ComUnregisterFunction()> _
  Public Shared Sub Unreg(ByVal regKey As [String])
    'Unregister the class with the Control Category ID
    ESRI.ArcGIS.ADF.CATIDs.MxCommandBars.Unregister(regKey)

    'Remove the control from the Catalog Palette Category
    Dim mCatPal As String = "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"
    Dim RegKey2 As String = regKey.Substring(regKey.LastIndexOf("\") + 1)
    Dim regCatalog As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(mCatPal, True)
    If Not regCatalog Is Nothing Then
      regCatalog.DeleteSubKey(RegKey2, False)
      regCatalog.Close()
    End If
  End Sub
#End Region

#Region "Implementation of a PopupMenu"
  ''' <summary>
  ''' Items 0 and 1 share the first group. Items 2 and 3 each set Group True, so the menu shows
  ''' topology and lengths together, then a separator before elevation and another before the
  ''' combined command.
  ''' </summary>
  Public Sub GetItemInfo(ByVal pos As Integer, ByVal itemDef As IItemDef) Implements _
     ESRI.ArcGIS.SystemUI.IMenuDef.GetItemInfo
    Select Case pos
      Case 0
        itemDef.ID = "TelnoVik.clsMGeomStreamTopology"
        itemDef.Group = False   'first in this group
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
  ''' Four, matching Cases 0 to 3.
  ''' </summary>
  Public ReadOnly Property ItemCount() As Integer Implements _
                                           ESRI.ArcGIS.SystemUI.IMenuDef.ItemCount
    Get
      ItemCount = 4
    End Get
  End Property

  Public ReadOnly Property Name() As String Implements _
                                      ESRI.ArcGIS.SystemUI.IMenuDef.Name
    Get
      Name = "Stream Centerline Attributes"
    End Get
  End Property

  Public ReadOnly Property Caption() As String Implements _
                                         ESRI.ArcGIS.SystemUI.IMenuDef.Caption
    Get
      Caption = "Stream Centerline Attributes"
    End Get
  End Property

#End Region
End Class

''' <summary>
''' Single-item menu for ineffective flow areas. Its registration code is identical to the other
''' menus apart from the class it runs for.
''' </summary>
<ComClass("C7AC5C55-7084-434B-A437-00053C3E148A", "BAC8F1B2-F871-4463-84D7-06A1E7739848", "72BFB4A8-E3B4-4082-B830-5B748C4473E8")> _
Public Class clsMGeomAttIneff
  Implements ESRI.ArcGIS.SystemUI.IMenuDef

#Region "COM Registration Function(s)"
  <ComRegisterFunction()> _
  Public Shared Sub Reg(ByVal regKey As [String])
    'Register the class with the Control Category ID
    ESRI.ArcGIS.ADF.CATIDs.MxCommandBars.Register(regKey)

    'Register for Catalog Palette Category
    Dim mCatPal As String = "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"
    Dim RegKey2 As String = regKey.Substring(regKey.LastIndexOf("\") + 1)
    Dim regCatalog As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(mCatPal, True)
    If Not regCatalog Is Nothing Then
      regCatalog.CreateSubKey(RegKey2).Close()
      regCatalog.Close()
    End If
  End Sub

  <ComUnregisterFunction()> _
  Public Shared Sub Unreg(ByVal regKey As [String])
    'Unregister the class with the Control Category ID
    ESRI.ArcGIS.ADF.CATIDs.MxCommandBars.Unregister(regKey)

    'Remove the control from the Catalog Palette Category
    Dim mCatPal As String = "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"
    Dim RegKey2 As String = regKey.Substring(regKey.LastIndexOf("\") + 1)
    Dim regCatalog As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(mCatPal, True)
    If Not regCatalog Is Nothing Then
      regCatalog.DeleteSubKey(RegKey2, False)
      regCatalog.Close()
    End If
  End Sub
#End Region

#Region "Implementation of a PopupMenu"
  ''' <summary>
  ''' Only position 0 has a branch, consistent with ItemCount 1. Its Group False just means nothing
  ''' is separated from it.
  ''' </summary>
  Public Sub GetItemInfo(ByVal pos As Integer, ByVal itemDef As IItemDef) Implements _
     ESRI.ArcGIS.SystemUI.IMenuDef.GetItemInfo
    Select Case pos
      Case 0
        itemDef.ID = "TelnoVik.clsMGeomIneffPositions"
        itemDef.Group = False   'first in this group
    End Select
  End Sub

  ''' <summary>
  ''' One item, so the host calls GetItemInfo only with pos 0.
  ''' </summary>
  Public ReadOnly Property ItemCount() As Integer Implements _
                                           ESRI.ArcGIS.SystemUI.IMenuDef.ItemCount
    Get
      ItemCount = 1
    End Get
  End Property

  Public ReadOnly Property Name() As String Implements _
                                      ESRI.ArcGIS.SystemUI.IMenuDef.Name
    Get
      Name = "Ineffective Flow Areas"
    End Get
  End Property

  Public ReadOnly Property Caption() As String Implements _
                                         ESRI.ArcGIS.SystemUI.IMenuDef.Caption
    Get
      Caption = "Ineffective Flow Areas"
    End Get
  End Property

#End Region
End Class

''' <summary>
''' Menu of four commands for inline structures, laid out like the lateral structure menu below.
''' </summary>
<ComClass("B8A41DCE-6537-4C63-8CC2-2868067DBED5", "E4EB904A-9FB5-4368-B7CD-130177A57CD8", "F0A64517-E367-4358-BD52-6900FAC74543")> _
Public Class clsMGeomAttInWeir
  Implements ESRI.ArcGIS.SystemUI.IMenuDef

#Region "COM Registration Function(s)"
  <ComRegisterFunction()> _
  Public Shared Sub Reg(ByVal regKey As [String])
    'Register the class with the Control Category ID
    ESRI.ArcGIS.ADF.CATIDs.MxCommandBars.Register(regKey)

    'Register for Catalog Palette Category
    Dim mCatPal As String = "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"
    ' Same derivation as in Reg further up this file; the subkey name is this class's CLSID.
    Dim RegKey2 As String = regKey.Substring(regKey.LastIndexOf("\") + 1)
    Dim regCatalog As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(mCatPal, True)
    If Not regCatalog Is Nothing Then
      regCatalog.CreateSubKey(RegKey2).Close()
      regCatalog.Close()
    End If
  End Sub

  <ComUnregisterFunction()> _
  Public Shared Sub Unreg(ByVal regKey As [String])
    'Unregister the class with the Control Category ID
    ESRI.ArcGIS.ADF.CATIDs.MxCommandBars.Unregister(regKey)

    'Remove the control from the Catalog Palette Category
    Dim mCatPal As String = "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"
    Dim RegKey2 As String = regKey.Substring(regKey.LastIndexOf("\") + 1)
    Dim regCatalog As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(mCatPal, True)
    If Not regCatalog Is Nothing Then
      regCatalog.DeleteSubKey(RegKey2, False)
      regCatalog.Close()
    End If
  End Sub
#End Region

#Region "Implementation of a PopupMenu"
  ''' <summary>
  ''' River names and stations share the first group. Elevation and the combined command each start
  ''' a new group, so two separators appear.
  ''' </summary>
  Public Sub GetItemInfo(ByVal pos As Integer, ByVal itemDef As IItemDef) Implements _
     ESRI.ArcGIS.SystemUI.IMenuDef.GetItemInfo
    Select Case pos
      Case 0
        itemDef.ID = "TelnoVik.clsMGeomInWeirRiverNames"
        itemDef.Group = False   'first in this group
      Case 1
        itemDef.ID = "TelnoVik.clsMGeomInWeirStations"
        itemDef.Group = False
      Case 2
        itemDef.ID = "TelnoVik.clsMGeomInWeirElev"
        itemDef.Group = True
      Case 3
        itemDef.ID = "TelnoVik.clsMGeomInWeirAll"
        itemDef.Group = True
    End Select

  End Sub

  ''' <summary>
  ''' Four, matching Cases 0 to 3 above.
  ''' </summary>
  Public ReadOnly Property ItemCount() As Integer Implements _
                                           ESRI.ArcGIS.SystemUI.IMenuDef.ItemCount
    Get
      ItemCount = 4
    End Get
  End Property

  Public ReadOnly Property Name() As String Implements _
                                      ESRI.ArcGIS.SystemUI.IMenuDef.Name
    Get
      Name = "Inline Structures"
    End Get
  End Property

  Public ReadOnly Property Caption() As String Implements _
                                         ESRI.ArcGIS.SystemUI.IMenuDef.Caption
    Get
      Caption = "Inline Structures"
    End Get
  End Property

#End Region
End Class

''' <summary>
''' Menu of four lateral structure commands. It has the same group layout as the inline structure
''' menu but points at the LatWeir command ProgIDs.
''' </summary>
<ComClass("8155E0F5-908C-4500-A0F3-25A19387A467", "1ECCD636-8DAB-424D-A473-CE1B0EF99488", "7CA73D4E-434E-4052-B8C2-03758B91F9F3")> _
Public Class clsMGeomAttLatWeir
  Implements ESRI.ArcGIS.SystemUI.IMenuDef

#Region "COM Registration Function(s)"
  <ComRegisterFunction()> _
  Public Shared Sub Reg(ByVal regKey As [String])
    'Register the class with the Control Category ID
    ESRI.ArcGIS.ADF.CATIDs.MxCommandBars.Register(regKey)

    'Register for Catalog Palette Category
    Dim mCatPal As String = "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"
    Dim RegKey2 As String = regKey.Substring(regKey.LastIndexOf("\") + 1)
    Dim regCatalog As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(mCatPal, True)
    If Not regCatalog Is Nothing Then
      regCatalog.CreateSubKey(RegKey2).Close()
      regCatalog.Close()
    End If
  End Sub

  <ComUnregisterFunction()> _
  Public Shared Sub Unreg(ByVal regKey As [String])
    'Unregister the class with the Control Category ID
    ESRI.ArcGIS.ADF.CATIDs.MxCommandBars.Unregister(regKey)

    'Remove the control from the Catalog Palette Category
    Dim mCatPal As String = "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"
    Dim RegKey2 As String = regKey.Substring(regKey.LastIndexOf("\") + 1)
    Dim regCatalog As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(mCatPal, True)
    If Not regCatalog Is Nothing Then
      regCatalog.DeleteSubKey(RegKey2, False)
      regCatalog.Close()
    End If
  End Sub
#End Region

#Region "Implementation of a PopupMenu"
  ''' <summary>
  ''' Positions 0 and 1 form one group. Positions 2 and 3 set Group True, so separators precede the
  ''' elevation and combined commands.
  ''' </summary>
  Public Sub GetItemInfo(ByVal pos As Integer, ByVal itemDef As IItemDef) Implements _
     ESRI.ArcGIS.SystemUI.IMenuDef.GetItemInfo
    Select Case pos
      Case 0
        itemDef.ID = "TelnoVik.clsMGeomLatWeirRiverNames"
        itemDef.Group = False   'first in this group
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

  ''' <summary>
  ''' Four, matching Cases 0 to 3. The count and the branches must be edited together.
  ''' </summary>
  Public ReadOnly Property ItemCount() As Integer Implements _
                                           ESRI.ArcGIS.SystemUI.IMenuDef.ItemCount
    Get
      ItemCount = 4
    End Get
  End Property

  ''' <summary>
  ''' Name and Caption return the same text; only Caption is what the user reads on the menu.
  ''' </summary>
  Public ReadOnly Property Name() As String Implements _
                                      ESRI.ArcGIS.SystemUI.IMenuDef.Name
    Get
      Name = "Lateral Structures"
    End Get
  End Property

  Public ReadOnly Property Caption() As String Implements _
                                         ESRI.ArcGIS.SystemUI.IMenuDef.Caption
    Get
      Caption = "Lateral Structures"
    End Get
  End Property

#End Region
End Class
