' Defines the Help menu with three commands and registers it with COM for the ArcGIS desktop
' framework. Reg adds the class to the ArcMap command-bar category and, when the key is found,
' writes the class ID under the current user's ArcCatalog toolbar settings. Unreg reverses both
' steps. At runtime the framework takes ItemCount for the size and asks GetItemInfo for each
' position's ProgID.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Catalog

''' <summary>
''' Help menu. Its class ID is the first ComClass ID.
''' </summary>
<ComClass("0BAFA16F-13A8-47AF-BF75-C444DE4510A8", "8C1A758D-FD61-49CA-8152-57A20FB71563", "C9B4F7B4-DCF3-41BB-8D24-59C7E2B1AFC9")> _
Public Class clsMenuHelp
    Implements IMenuDef
    '
    ' Menu registration
    '
    <ComRegisterFunction()> _
    Public Shared Sub Reg(ByVal regKey As String)
        MxCommandBars.Register(regKey)

        Dim resources As String = regKey.Substring(regKey.LastIndexOf("\") + 1)
        Dim subKey As String = "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"

        Dim RegKeyAU As Microsoft.Win32.RegistryKey
        RegKeyAU = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(subKey, True)
        If Not RegKeyAU Is Nothing Then
            Call RegKeyAU.CreateSubKey(resources).Close()
            RegKeyAU.Close()
        End If
    End Sub
    <ComUnregisterFunction()> _
    Public Shared Sub Unreg(ByVal regKey As String)
        MxCommandBars.Unregister(regKey)

        Dim resources As String = regKey.Substring(regKey.LastIndexOf("\") + 1)
        Dim subKey As String = "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"
        Dim RegKeyAU As Microsoft.Win32.RegistryKey
        RegKeyAU = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(subKey, True)
        If Not RegKeyAU Is Nothing Then
            ' False suppresses the error when the subkey is already gone, so repeated
            ' unregistration is harmless.
            Call RegKeyAU.DeleteSubKey(resources, False)
            RegKeyAU.Close()
        End If
    End Sub

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Caption is the visible text; Name below gives the framework its identifier. Both read
    ''' "Help".
    ''' </summary>
    Public ReadOnly Property Caption() As String Implements ESRI.ArcGIS.SystemUI.IMenuDef.Caption
        Get
            Caption = "Help"
        End Get
    End Property

    ''' <summary>
    ''' All three positions set Group to False, so the commands form one block with no separators.
    ''' </summary>
    Public Sub GetItemInfo(ByVal pos As Integer, ByVal itemDef As ESRI.ArcGIS.SystemUI.IItemDef) Implements ESRI.ArcGIS.SystemUI.IMenuDef.GetItemInfo
        Select Case pos
            Case 0
                itemDef.ID = "TelnoVik.clsHelpGeoRASDoc"
                itemDef.Group = False
            Case 1
                itemDef.ID = "TelnoVik.clsHelpGeoRASOnWeb"
                itemDef.Group = False
            Case 2
                itemDef.ID = "TelnoVik.clsHelpAboutGeoRAS"
                itemDef.Group = False
        End Select
    End Sub

    Public ReadOnly Property ItemCount() As Integer Implements ESRI.ArcGIS.SystemUI.IMenuDef.ItemCount
        Get
            ItemCount = 3  ' Use number of tools on menu
        End Get
    End Property

    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.SystemUI.IMenuDef.Name
        Get
            Name = "Help"
        End Get
    End Property
End Class
