' Supplies the three-entry "Postprocessing Utilities" menu. The host first reads ItemCount and
' then asks GetItemInfo about positions 0, 1 and 2 in turn. The shared Reg and Unreg subs are
' invoked when the assembly is registered or unregistered for COM. They list the class in the
' MxCommandBars category and keep a matching per-user subkey, named by the class ID, under the
' PremierToolbars settings path. The menu itself is nested as the last entry of the "RAS Mapping"
' menu.
Imports ESRI.ArcGIS.SystemUI
Imports System.Runtime.InteropServices
Imports Microsoft.Win32

<ComClass("50A4F0D3-8B2E-4362-B2B0-7A4C16B8F853", "4C6854E0-3BFE-4C06-88FE-C6104CA4A79C", "98E19218-3FCD-4127-9A34-823D462D6754")> _
Public Class clsMFloodUtilities
    Implements IMenuDef

    <ComRegisterFunction()> Public Shared Sub Reg(ByVal regKey As String)
        ESRI.ArcGIS.ADF.CATIDs.MxCommandBars.Register(regKey)
        ' For a key such as "HKEY_CLASSES_ROOT\CLSID\{50A4F0D3-8B2E-4362-B2B0-7A4C16B8F853}",
        ' LastIndexOf finds the final backslash and Substring keeps the braced GUID after it.
        Dim mxtbCurrent As String = regKey.Substring(regKey.LastIndexOf("\") + 1)
        Const sRegPathToolbars As String = "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"
        ' Passing True opens the key for writing, which CreateSubKey needs. A Nothing result means
        ' the settings key does not exist, and the subkey step is skipped.
        Dim regToolbarsKey As RegistryKey = Registry.CurrentUser.OpenSubKey(sRegPathToolbars, True)
        If (Not regToolbarsKey Is Nothing) Then
            regToolbarsKey.CreateSubKey(mxtbCurrent).Close()
            regToolbarsKey.Close()
        End If
    End Sub

    ''' <summary>
    ''' Mirror of Reg. A missing subkey is skipped.
    ''' </summary>
    <ComUnregisterFunction()> Public Shared Sub Unreg(ByVal regKey As String)
        ESRI.ArcGIS.ADF.CATIDs.MxCommandBars.Unregister(regKey)
        Dim mxtbCurrent As String = regKey.Substring(regKey.LastIndexOf("\") + 1)
        Const sRegPathToolbars As String = "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"
        Dim regToolbarsKey As RegistryKey = Registry.CurrentUser.OpenSubKey(sRegPathToolbars, True)
        If (Not regToolbarsKey Is Nothing) Then
            ' Passing False suppresses the exception that DeleteSubKey would otherwise raise for a
            ' missing subkey.
            regToolbarsKey.DeleteSubKey(mxtbCurrent, False)
            regToolbarsKey.Close()
        End If
    End Sub

    ''' <summary>
    ''' Group decides the separators. Item 0 keeps the current group, while items 1 and 2 each set
    ''' Group = True and start a new group, giving three separate blocks. A pos above 2 leaves
    ''' itemDef untouched.
    ''' </summary>
    Public Sub GetItemInfo(ByVal pos As Integer, ByVal itemDef As IItemDef) Implements IMenuDef.GetItemInfo

        Select Case (pos)
            Case 0
                itemDef.ID = "TelnoVik.clsMFloodCopyAnalysis"
                itemDef.Group = False
            Case 1
                itemDef.ID = "TelnoVik.clsMFlooddUtilRemoveAnalysis"
                itemDef.Group = True
            Case 2
                itemDef.ID = "TelnoVik.ApplyRasterSymbology"
                itemDef.Group = True
        End Select
    End Sub

    ''' <summary>
    ''' This has to equal the number of Case branches, 3, so that the host only asks for positions
    ''' that GetItemInfo fills.
    ''' </summary>
    Public ReadOnly Property ItemCount() As Integer Implements IMenuDef.ItemCount
        Get
            Return 3
        End Get
    End Property

    Public ReadOnly Property Caption() As String Implements IMenuDef.Caption
        Get
            Return "Postprocessing Utilities"
        End Get
    End Property

    Public ReadOnly Property Name() As String Implements IMenuDef.Name
        Get
            Return "Postprocessing Utilities"
        End Get
    End Property

End Class
