Imports Xunit
Imports ArcMapHost
Imports ESRI.ArcGIS.SystemUI

''' <summary>
''' The host program starts the application with the extension registered, and makes every menu
''' that no other menu lists, and every menu and command the menus list, by its ProgID, calling
''' OnCreate(application) on each command.
''' </summary>
<Collection("TelnoVik shared state")>
Public Class HostTests

    <Fact>
    Public Sub EveryMenuAndEveryCommandTheMenusListIsCreatedByItsProgID()
        Dim host As ExtensionHost = Program.StartHost("")
        Dim topMenus As List(Of String) = host.TopMenus()
        Assert.Subset(New HashSet(Of String)(topMenus), New HashSet(Of String)(MainForm.MenuBar))

        Dim made As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Dim pending As New Queue(Of String)(topMenus)
        While pending.Count > 0
            Dim id As String = pending.Dequeue()
            If Not made.Add(id) Then Continue While
            Dim item As Object = host.CreateItem(id)
            Dim def As IMenuDef = TryCast(item, IMenuDef)
            If def Is Nothing Then
                Assert.False(String.IsNullOrEmpty(CType(item, ICommand).Caption), id)
            Else
                For Each d As ItemDef In ExtensionHost.Items(def)
                    pending.Enqueue(d.ID)
                Next
            End If
        End While

        Assert.Contains("TelnoVik.clsMGeomStreamAll", made)
        Assert.Contains("TelnoVik.clsMFloodCreateBanks", made)
    End Sub
End Class
