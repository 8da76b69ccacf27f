' Defines the "Floodplain Delineation" menu, which holds two commands, and registers it with the
' host. During COM registration Reg adds the class to MxCommandBars and a subkey named after the
' class to the current user's PremierToolbars settings; Unreg reverses this. ItemCount reports 2,
' matching the two positions GetItemInfo answers.
Imports System.Runtime.InteropServices

<ComClass("3B97B6AC-F399-48A0-A776-4597EAC5F0F6", "2D5BDC5E-6536-4AF6-A9A2-9B9D8092895C", "AFCD676E-F3EF-4D49-998E-DA701ADCA256")> _
Public Class clsMFloodplainDelineation
    Implements ESRI.ArcGIS.SystemUI.IMenuDef

#Region "COM Registration Function(s)"
    ''' <summary>
    ''' Runs when the assembly is registered for COM, receiving the class's registry key path as
    ''' regKey.
    ''' </summary>
    <ComRegisterFunction()> Public Shared Sub Reg(ByVal regKey As String)
        ESRI.ArcGIS.ADF.CATIDs.MxCommandBars.Register(regKey)

        Dim sToolBarKey As String

        Dim sToolbarName As String = regKey.Substring(regKey.LastIndexOf("\") + 1)
        sToolBarKey = "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"
        ' The True argument opens the key writable, which CreateSubKey needs; if the key is
        ' missing the result is Nothing.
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
            regTmp.DeleteSubKey(sToolbarName, False)
            regTmp.Close()
        End If
    End Sub

#End Region

    Public ReadOnly Property Caption() As String Implements ESRI.ArcGIS.SystemUI.IMenuDef.Caption
        Get
            Return "Floodplain Delineation"
        End Get
    End Property

    Public Sub GetItemInfo(ByVal pos As Integer, ByVal itemDef As ESRI.ArcGIS.SystemUI.IItemDef) Implements ESRI.ArcGIS.SystemUI.IMenuDef.GetItemInfo
        Select Case pos
            Case 0 : itemDef.ID = "TelnoVik.clsMFloodGRIDIntersection" : itemDef.Group = False
            ' Both items set Group to False, so they appear together with no separator between
            ' them.
            Case 1 : itemDef.ID = "TelnoVik.clsMFloodTINIntersection" : itemDef.Group = False
        End Select
    End Sub

    ''' <summary>
    ''' Must equal the number of Case branches in GetItemInfo.
    ''' </summary>
    Public ReadOnly Property ItemCount() As Integer Implements ESRI.ArcGIS.SystemUI.IMenuDef.ItemCount
        Get
            Return 2
        End Get
    End Property

    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.SystemUI.IMenuDef.Name
        Get
            Return "Floodplain Delineation"
        End Get
    End Property

End Class
