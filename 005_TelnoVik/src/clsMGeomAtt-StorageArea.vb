' Defines two ArcGIS menus, for storage areas and for storage area connections, as COM-visible
' IMenuDef classes. On COM registration each class adds itself to the ArcMap command bar category
' and, if the ArcCatalog PremierToolbars key exists for the current user, creates a subkey named
' by its CLSID; unregistration removes both. The host reads ItemCount and then asks GetItemInfo
' for each position's command ProgID and grouping.
Imports System
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.SystemUI

''' <summary>
''' Storage area menu with four commands; its GUIDs give it a COM identity separate from the
''' connections menu below.
''' </summary>
<ComClass("CEB295C3-88BF-47BE-8EE6-2069E06E6D81", "EDFCE743-2232-4B26-9384-4E302CEFE972", "71451B2C-414B-4CDF-A2D4-CF6B6B40D7D9")> _
Public Class clsMGeomAttStoreArea
  Implements ESRI.ArcGIS.SystemUI.IMenuDef

#Region "COM Registration Function(s)"
  ''' <summary>
  ''' Called during COM registration with the class's registry path as regKey, for example
  ''' HKEY_CLASSES_ROOT\CLSID\{guid}.
  ''' </summary>
  <ComRegisterFunction()> _
  Public Shared Sub Reg(ByVal regKey As [String])
    'Register the class with the Control Category ID
    ESRI.ArcGIS.ADF.CATIDs.MxCommandBars.Register(regKey)

    'Register for Catalog Palette Category
    Dim mCatPal As String = "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"
    ' The text after the last backslash is the braced CLSID. With no backslash, -1 + 1 gives index
    ' 0 and the whole string is used.
    Dim RegKey2 As String = regKey.Substring(regKey.LastIndexOf("\") + 1)
    ' Returns Nothing if the settings key does not exist, in which case only the command bar
    ' registration takes effect.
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
      ' Passing False means an absent subkey is ignored rather than raising an error.
      regCatalog.DeleteSubKey(RegKey2, False)
      regCatalog.Close()
    End If
  End Sub
#End Region

#Region "Implementation of a PopupMenu"
  ''' <summary>
  ''' Elevation range and elevation-volume share the first group. The TIN points command and the
  ''' combined command each set Group True, so a separator appears above each.
  ''' </summary>
  Public Sub GetItemInfo(ByVal pos As Integer, ByVal itemDef As IItemDef) Implements _
     ESRI.ArcGIS.SystemUI.IMenuDef.GetItemInfo
    Select Case pos
      Case 0
        itemDef.ID = "TelnoVik.clsMGeomSAElevRange"
        itemDef.Group = False   'first in this group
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

  ''' <summary>
  ''' Four, matching Cases 0 to 3. A mismatch either hides commands or leaves a requested position
  ''' unset.
  ''' </summary>
  Public ReadOnly Property ItemCount() As Integer Implements _
                                           ESRI.ArcGIS.SystemUI.IMenuDef.ItemCount
    Get
      ItemCount = 4
    End Get
  End Property

  ''' <summary>
  ''' Name identifies the menu to the host; Caption below is the visible label, and both hold the
  ''' same text.
  ''' </summary>
  Public ReadOnly Property Name() As String Implements _
                                      ESRI.ArcGIS.SystemUI.IMenuDef.Name
    Get
      Name = "Storage Areas"
    End Get
  End Property

  Public ReadOnly Property Caption() As String Implements _
                                         ESRI.ArcGIS.SystemUI.IMenuDef.Caption
    Get
      Caption = "Storage Areas"
    End Get
  End Property

#End Region
End Class

''' <summary>
''' Storage area connection menu with three commands and its own three COM GUIDs.
''' </summary>
<ComClass("6A5C8A3D-7387-478F-BEFB-45F6C4BB89D4", "3E753DBA-5DA8-4519-90C8-E1E173D3933A", "0D97F037-63A9-4506-8EEF-ABAF9F39F770")> _
Public Class clsMGeomAttStoreAreaConn
  Implements ESRI.ArcGIS.SystemUI.IMenuDef

#Region "COM Registration Function(s)"
  <ComRegisterFunction()> _
  Public Shared Sub Reg(ByVal regKey As [String])
    'Register the class with the Control Category ID
    ESRI.ArcGIS.ADF.CATIDs.MxCommandBars.Register(regKey)

    'Register for Catalog Palette Category
    Dim mCatPal As String = "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"
    ' Same derivation as in the storage area menu, yielding this class's own CLSID.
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
  ''' Nearest-connection and elevation commands form one group, and the combined command at position
  ''' 2 starts a new group below a separator.
  ''' </summary>
  Public Sub GetItemInfo(ByVal pos As Integer, ByVal itemDef As IItemDef) Implements _
     ESRI.ArcGIS.SystemUI.IMenuDef.GetItemInfo
    Select Case pos
      Case 0
        itemDef.ID = "TelnoVik.clsMGeomSAConnNearest"
        itemDef.Group = False   'first in this group
      Case 1
        itemDef.ID = "TelnoVik.clsMGeomSAConnElev"
        itemDef.Group = False
      Case 2
        itemDef.ID = "TelnoVik.clsMGeomSAConnAll"
        itemDef.Group = True
    End Select
  End Sub

  ''' <summary>
  ''' Three, matching Cases 0 to 2.
  ''' </summary>
  Public ReadOnly Property ItemCount() As Integer Implements _
                                           ESRI.ArcGIS.SystemUI.IMenuDef.ItemCount
    Get
      ItemCount = 3
    End Get
  End Property

  Public ReadOnly Property Name() As String Implements _
                                      ESRI.ArcGIS.SystemUI.IMenuDef.Name
    Get
      Name = "Storage Area Connections"
    End Get
  End Property

  Public ReadOnly Property Caption() As String Implements _
                                         ESRI.ArcGIS.SystemUI.IMenuDef.Caption
    Get
      Caption = "Storage Area Connections"
    End Get
  End Property

#End Region
End Class
