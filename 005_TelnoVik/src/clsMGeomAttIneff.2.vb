' Defines the single-command "Ineffective Flow Areas" menu and the steps run when the assembly is
' registered or unregistered for COM. Reg enrols the class in the MxCommandBars category and adds
' a subkey named after its class ID to the user's PremierToolbars settings; Unreg removes both.
' ItemCount returns 1, matching the one position GetItemInfo answers.
Imports System.Runtime.InteropServices

<ComClass("C7AC5C55-7084-434B-A437-00053C3E148A", "BAC8F1B2-F871-4463-84D7-06A1E7739848", "72BFB4A8-E3B4-4082-B830-5B748C4473E8")> _
Public Class clsMGeomAttIneff
    Implements ESRI.ArcGIS.SystemUI.IMenuDef


#Region "COM Registration Function(s)"
    ''' <summary>
    ''' Called during COM registration with the class's registry path; the category step runs even
    ''' when the settings key is missing.
    ''' </summary>
    <ComRegisterFunction()> Public Shared Sub Reg(ByVal regKey As String)
        ESRI.ArcGIS.ADF.CATIDs.MxCommandBars.Register(regKey)

        Dim sToolBarKey As String

        Dim sToolbarName As String = regKey.Substring(regKey.LastIndexOf("\") + 1)
        sToolBarKey = "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"
        Dim regTmp As Microsoft.Win32.RegistryKey = _
            Microsoft.Win32.Registry.CurrentUser.OpenSubKey(sToolBarKey, True)

        If Not regTmp Is Nothing Then
            regTmp.CreateSubKey(sToolbarName).Close()              'Add key to toolbar
            regTmp.Close()
        End If
    End Sub

    <ComUnregisterFunction()> Public Shared Sub Unreg(ByVal regKey As String)
        ESRI.ArcGIS.ADF.CATIDs.MxCommandBars.Unregister(regKey)

        Dim sToolBarKey As String

        Dim sToolbarName As String = regKey.Substring(regKey.LastIndexOf("\") + 1)
        sToolBarKey = "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"
        Dim regTmp As Microsoft.Win32.RegistryKey = _
            Microsoft.Win32.Registry.CurrentUser.OpenSubKey(sToolBarKey, True)

        If Not regTmp Is Nothing Then
            ' With False, a subkey already removed raises no exception.
            regTmp.DeleteSubKey(sToolbarName, False)
            regTmp.Close()
        End If
    End Sub

#End Region
    ''' <summary>
    ''' Caption is the menu text shown to the user; Name below returns the same string.
    ''' </summary>
    Public ReadOnly Property Caption() As String Implements ESRI.ArcGIS.SystemUI.IMenuDef.Caption
        Get
            Return "Ineffective Flow Areas"
        End Get
    End Property

    Public Sub GetItemInfo(ByVal pos As Integer, ByVal itemDef As ESRI.ArcGIS.SystemUI.IItemDef) Implements ESRI.ArcGIS.SystemUI.IMenuDef.GetItemInfo
        Select Case pos
            ' Any pos other than 0 falls through and leaves itemDef unchanged.
            Case 0 : itemDef.ID = "TelnoVik.clsMGeomIneffPositions" : itemDef.Group = False
        End Select
    End Sub

    Public ReadOnly Property ItemCount() As Integer Implements ESRI.ArcGIS.SystemUI.IMenuDef.ItemCount
        Get
            Return 1
        End Get
    End Property

    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.SystemUI.IMenuDef.Name
        Get
            Return "Ineffective Flow Areas"
        End Get
    End Property

End Class
