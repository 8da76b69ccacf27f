' Defines a one-item menu for the ArcGIS desktop framework and handles its COM registration. Reg
' adds the class to the ArcMap command-bar category. When the current user's ArcCatalog toolbar
' settings key exists, Reg also writes the class ID there, and Unreg undoes both steps. The
' framework reads ItemCount and then calls GetItemInfo for each position to learn which command to
' show.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ADF.CATIDs

''' <summary>
''' Menu with a single item. Its class ID is the first ComClass ID.
''' </summary>
<ComClass("22A4C6AC-8816-4221-87BE-F52BB8A802D1", "A779AE98-684F-48A6-9779-2F636C81B46E", "7105597F-3F17-4AEC-9BFF-C353157F2ED9")> _
Public Class clsMFloodCreateOptLyr
    Implements ESRI.ArcGIS.SystemUI.IMenuDef

    '
    ' Menu registration
    '
    <ComRegisterFunction()> _
    Public Shared Sub Reg(ByVal regKey As String)
        MxCommandBars.Register(regKey)

        ' The key passed in ends with the class ID. For example,
        ' "HKEY_CLASSES_ROOT\CLSID\{22A4C6AC-8816-4221-87BE-F52BB8A802D1}" yields
        ' "{22A4C6AC-8816-4221-87BE-F52BB8A802D1}". With no backslash, LastIndexOf gives -1, so
        ' the whole string is kept.
        Dim resources As String = regKey.Substring(regKey.LastIndexOf("\") + 1)
        Dim subKey As String = "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"

        Dim RegKeyAU As Microsoft.Win32.RegistryKey
        ' Opened writable. It returns Nothing when the key is absent, and then nothing is written
        ' for ArcCatalog.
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
            Caption = "Create Optional Layers"
        End Get
    End Property

    ''' <summary>
    ''' Position 0 is the only one answered, matching ItemCount of 1. The ID is the ProgID of the
    ''' command placed on the menu.
    ''' </summary>
    Public Sub GetItemInfo(ByVal pos As Integer, ByVal ItemDef As ESRI.ArcGIS.SystemUI.IItemDef) Implements ESRI.ArcGIS.SystemUI.IMenuDef.GetItemInfo
        Select Case pos
            Case 0
                ItemDef.ID = "TelnoVik.clsMFloodCreateBanks"
                ItemDef.Group = False
        End Select
    End Sub

    Public ReadOnly Property ItemCount() As Integer Implements ESRI.ArcGIS.SystemUI.IMenuDef.ItemCount
        Get
            ItemCount = 1
        End Get
    End Property

    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.SystemUI.IMenuDef.Name
        Get
            Name = "Create Optional Layers"
        End Get
    End Property
End Class
