' Defines a two-item ArcGIS menu for Manning's n values as a COM-visible IMenuDef class. It
' registers with the ArcMap command bar category and, when the key exists, under the current
' user's ArcCatalog PremierToolbars settings. The host lists its commands by ProgID through
' ItemCount and GetItemInfo.
Imports System
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.SystemUI

<ComClass("0068A850-A0E7-4EE6-8020-D2E18FE9772D", "5A241454-7720-4199-9679-2638B9941AAD", "1EB1422C-F26F-4A8E-8B69-26217A490DAC")> _
Public Class clsMGeomAttManning
  Implements ESRI.ArcGIS.SystemUI.IMenuDef

#Region "COM Registration Function(s)"
  <ComRegisterFunction()> _
  Public Shared Sub Reg(ByVal regKey As [String])
    'Register the class with the Control Category ID
    ESRI.ArcGIS.ADF.CATIDs.MxCommandBars.Register(regKey)

    'Register for Catalog Palette Category
    Dim mCatPal As String = "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"
    ' Takes the braced CLSID after the last backslash of regKey to name the PremierToolbars
    ' subkey.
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
  ''' The lookup table command comes first. The extraction command sets Group True, so a separator
  ''' divides the two.
  ''' </summary>
  Public Sub GetItemInfo(ByVal pos As Integer, ByVal itemDef As IItemDef) Implements _
     ESRI.ArcGIS.SystemUI.IMenuDef.GetItemInfo
    Select Case pos
      Case 0
        itemDef.ID = "TelnoVik.clsMGeomMannLUTable"
        itemDef.Group = False   'first in this group
      Case 1
        itemDef.ID = "TelnoVik.clsMGeomMannExtractn"
        itemDef.Group = True
    End Select
  End Sub

  ''' <summary>
  ''' Two, matching Cases 0 and 1. Adding a command requires a new Case and a higher count.
  ''' </summary>
  Public ReadOnly Property ItemCount() As Integer Implements _
                                           ESRI.ArcGIS.SystemUI.IMenuDef.ItemCount
    Get
      ItemCount = 2
    End Get
  End Property

  Public ReadOnly Property Name() As String Implements _
                                      ESRI.ArcGIS.SystemUI.IMenuDef.Name
    Get
      ' Name and Caption hold the same text, and the apostrophe is ordinary text inside the string
      ' literal.
      Name = "Manning's n Values"
    End Get
  End Property

  Public ReadOnly Property Caption() As String Implements _
                                         ESRI.ArcGIS.SystemUI.IMenuDef.Caption
    Get
      Caption = "Manning's n Values"
    End Get
  End Property

#End Region
End Class
