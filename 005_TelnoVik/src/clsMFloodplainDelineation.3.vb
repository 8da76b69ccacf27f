' Defines a two-command menu and registers it with COM for the ArcGIS desktop framework. Reg
' places the class in the ArcMap command-bar category. When the ArcCatalog toolbar key exists
' under the current user, Reg also adds a subkey named by the class ID, and Unreg reverses both
' steps. The framework sizes the menu with ItemCount and fills it by calling GetItemInfo for each
' position.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Catalog

''' <summary>
''' Floodplain delineation menu. Its class ID is the first ComClass ID.
''' </summary>
<ComClass("3B97B6AC-F399-48A0-A776-4597EAC5F0F6", "2D5BDC5E-6536-4AF6-A9A2-9B9D8092895C", "AFCD676E-F3EF-4D49-998E-DA701ADCA256")> _
Public Class clsMFloodplainDelineation
    Implements IMenuDef
    '
    ' Menu registration
    '
    <ComRegisterFunction()> _
    Public Shared Sub Reg(ByVal regKey As String)
        MxCommandBars.Register(regKey)

        Dim resources As String = regKey.Substring(regKey.LastIndexOf("\") + 1)
        ' The path is relative to HKEY_CURRENT_USER, so the ArcCatalog entry is made only for the
        ' user running the registration.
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

    ''' <summary>
    ''' COM creates the class through this public parameterless constructor.
    ''' </summary>
    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Caption is the text shown on the menu; Name below is the identifier the framework uses. Both
    ''' carry the same string here.
    ''' </summary>
    Public ReadOnly Property Caption() As String Implements ESRI.ArcGIS.SystemUI.IMenuDef.Caption
        Get
            Caption = "Floodplain Delineation"
        End Get
    End Property

    Public Sub GetItemInfo(ByVal pos As Integer, ByVal itemDef As ESRI.ArcGIS.SystemUI.IItemDef) Implements ESRI.ArcGIS.SystemUI.IMenuDef.GetItemInfo
        ' Neither item starts a group, so the two commands appear with no separator between them.
        Select Case pos
            Case 0
                itemDef.ID = "TelnoVik.clsMFloodGRIDIntersection"
                itemDef.Group = False
            Case 1
                itemDef.ID = "TelnoVik.clsMFloodTINIntersection"
                itemDef.Group = False
        End Select
    End Sub

    Public ReadOnly Property ItemCount() As Integer Implements ESRI.ArcGIS.SystemUI.IMenuDef.ItemCount
        Get
            ItemCount = 2  ' Use number of tools on menu
        End Get
    End Property

    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.SystemUI.IMenuDef.Name
        Get
            Name = "Floodplain Delineation"
        End Get
    End Property
End Class
