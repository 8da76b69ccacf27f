' Defines a three-command submenu and registers it with COM for the ArcGIS desktop framework.
' During registration the class joins the ArcMap command-bar category and gets an entry, named by
' its class ID, under the current user's ArcCatalog toolbar settings. Unregistration removes both.
' At runtime the framework asks ItemCount for the size, then calls GetItemInfo once per position
' to get each command's ProgID and grouping.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Catalog

''' <summary>
''' Submenu placed last in the RAS Mapping menu. Its class ID is the first ComClass ID.
''' </summary>
<ComClass("50A4F0D3-8B2E-4362-B2B0-7A4C16B8F853", "4C6854E0-3BFE-4C06-88FE-C6104CA4A79C", "98E19218-3FCD-4127-9A34-823D462D6754")> _
Public Class clsMFloodUtilities
    Implements IMenuDef
    '
    ' Menu registration
    '
    <ComRegisterFunction()> _
    Public Shared Sub Reg(ByVal regKey As String)
        ' Adding the class to the ArcMap command-bars component category is what lets ArcMap find
        ' this menu. Unreg reverses it with MxCommandBars.Unregister.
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
            Call RegKeyAU.DeleteSubKey(resources, False)
            RegKeyAU.Close()
        End If
    End Sub

    Public Sub New()
        MyBase.New()
    End Sub

    Public ReadOnly Property Caption() As String Implements ESRI.ArcGIS.SystemUI.IMenuDef.Caption
        Get
            Caption = "Postprocessing Utilities"
        End Get
    End Property

    ''' <summary>
    ''' pos runs from 0 to ItemCount minus 1. A position with no Case leaves itemDef unset, so a new
    ''' entry needs both a Case here and a higher ItemCount. For example, a fourth command would
    ''' need Case 3 and ItemCount 4.
    ''' </summary>
    Public Sub GetItemInfo(ByVal pos As Integer, ByVal itemDef As ESRI.ArcGIS.SystemUI.IItemDef) Implements ESRI.ArcGIS.SystemUI.IMenuDef.GetItemInfo
        Select Case pos
            Case 0
                itemDef.ID = "TelnoVik.clsMFloodCopyAnalysis"
                itemDef.Group = False
            Case 1
                itemDef.ID = "TelnoVik.clsMFlooddUtilRemoveAnalysis"
                ' Items at positions 1 and 2 both start groups, so a separator sits above each of
                ' them.
                itemDef.Group = True
            Case 2
                itemDef.ID = "TelnoVik.ApplyRasterSymbology"
                itemDef.Group = True
        End Select
    End Sub

    Public ReadOnly Property ItemCount() As Integer Implements ESRI.ArcGIS.SystemUI.IMenuDef.ItemCount
        Get
            ItemCount = 3  ' Use number of tools on menu
        End Get
    End Property

    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.SystemUI.IMenuDef.Name
        Get
            Name = "Postprocessing Utilities"
        End Get
    End Property
End Class
