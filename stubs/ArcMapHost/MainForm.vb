' Stand-in for ArcMap: the application window. The menu bar holds the extension's menus (built
' from its menu definitions), the Layers tab lists the focus map's layers with Add Data, the
' Commands tab lists every command and tool of the extension's category and its other menus as
' ArcMap's Customize dialog does (double-click runs one or opens the menu), and the map view
' takes the current tool's mouse events.
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.SystemUI

Public Class MainForm
    Inherits Form

    Public Const Category As String = "GeoRasNet"
    ''' <summary>The menus a user puts on ArcMap's menu bar from the Customize dialog; the extension's other menus stay in the Commands list.</summary>
    Public Shared ReadOnly MenuBar As String() = {"TelnoVik.clsMenuGeometry", "TelnoVik.clsMenuFloodplainMapping", "TelnoVik.clsMenuHelp"}

    Private ReadOnly m_host As ExtensionHost
    Private ReadOnly m_menu As New MenuStrip()
    Private ReadOnly m_layers As New CheckedListBox() With {.Dock = DockStyle.Fill, .CheckOnClick = True}
    Private ReadOnly m_commands As New ListView() With {.Dock = DockStyle.Fill, .View = View.Details, .FullRowSelect = True, .MultiSelect = False}
    Private ReadOnly m_view As New MapView() With {.Dock = DockStyle.Fill}
    Private ReadOnly m_split As New SplitContainer() With {.Dock = DockStyle.Fill}
    Private ReadOnly m_status As New StatusStrip()
    Private ReadOnly m_message As New ToolStripStatusLabel() With {.Spring = True, .TextAlign = ContentAlignment.MiddleLeft}
    Private ReadOnly m_progress As New ToolStripProgressBar()
    Private ReadOnly m_coords As New ToolStripStatusLabel()
    Private ReadOnly m_timer As New Timer() With {.Interval = 300}
    Private m_shownMap As IMap
    Private m_refreshSeen As Integer = -1
    Private m_fillingLayers As Boolean

    Public Sub New(ByVal host As ExtensionHost)
        m_host = host
        Text = host.Application.Caption
        Size = New Size(1100, 750)

        Dim split As SplitContainer = m_split
        Dim tabs As New TabControl() With {.Dock = DockStyle.Fill}
        Dim layersPage As New TabPage("Layers")
        Dim addData As New Button() With {.Text = "Add Data...", .Dock = DockStyle.Top}
        AddHandler addData.Click, AddressOf AddData_Click
        layersPage.Controls.Add(m_layers)
        layersPage.Controls.Add(addData)
        AddHandler m_layers.ItemCheck, AddressOf Layers_ItemCheck
        Dim commandsPage As New TabPage("Commands (" & Category & ")")
        m_commands.Columns.Add("Caption", 170)
        m_commands.Columns.Add("Kind", 60)
        m_commands.Columns.Add("ProgID", 220)
        AddHandler m_commands.ItemActivate, AddressOf Commands_ItemActivate
        commandsPage.Controls.Add(m_commands)
        tabs.TabPages.Add(layersPage)
        tabs.TabPages.Add(commandsPage)
        split.Panel1.Controls.Add(tabs)
        split.Panel2.Controls.Add(m_view)
        AddHandler m_view.MapPointChanged, Sub(x, y) m_coords.Text = String.Format("{0:0.###}, {1:0.###}", x, y)

        m_status.Items.AddRange(New ToolStripItem() {m_message, m_progress, m_coords})
        Controls.Add(split)
        Controls.Add(m_menu)
        Controls.Add(m_status)
        MainMenuStrip = m_menu

        AddHandler m_timer.Tick, AddressOf Timer_Tick
        ' The timer ends with the window (it would go on following the application's document).
        AddHandler Disposed, Sub() m_timer.Dispose()
    End Sub

    Protected Overrides Sub OnLoad(ByVal e As EventArgs)
        MyBase.OnLoad(e)
        m_host.Application.hWnd = Handle.ToInt32()
        m_split.SplitterDistance = 320
        For Each id As String In m_host.TopMenus()
            Dim mi As ToolStripMenuItem = MenuItem(id)
            If MenuBar.Contains(id) Then m_menu.Items.Add(mi) Else m_commands.Items.Add(New ListViewItem(New String() {mi.Text, "Menu", id}) With {.Tag = mi})
        Next
        For Each c As ICommand In m_host.Commands(Category)
            m_commands.Items.Add(New ListViewItem(New String() {c.Caption, If(TypeOf c Is ITool, "Tool", "Command"), ExtensionHost.ProgIdOf(c.GetType())}) With {.Tag = c})
        Next
        ShowFocusMap()
        m_view.ZoomToFull()
        m_timer.Start()
    End Sub

    ''' <summary>A menu item for a menu definition (with its items, a separator before each group) or a command.</summary>
    Private Function MenuItem(ByVal progId As String) As ToolStripMenuItem
        Dim item As Object
        Try
            item = m_host.CreateItem(progId)
        Catch ex As Exception
            Return New ToolStripMenuItem("(" & progId & ": " & ex.Message & ")") With {.Enabled = False}
        End Try
        Dim def As IMenuDef = TryCast(item, IMenuDef)
        If def IsNot Nothing Then
            Dim m As New ToolStripMenuItem(def.Caption.Replace("&", "&&"))
            Dim first As Boolean = True
            For Each d As ItemDef In ExtensionHost.Items(def)
                If d.Group AndAlso Not first Then m.DropDownItems.Add(New ToolStripSeparator())
                m.DropDownItems.Add(MenuItem(d.ID))
                first = False
            Next
            AddHandler m.DropDownOpening, AddressOf Menu_DropDownOpening
            Return m
        End If
        Dim cmd As ICommand = CType(item, ICommand)
        Dim mi As New ToolStripMenuItem(cmd.Caption) With {.Tag = cmd, .ToolTipText = cmd.Tooltip}
        If cmd.Bitmap IsNot Nothing Then mi.Image = cmd.Bitmap
        AddHandler mi.Click, Sub() Run(cmd)
        Return mi
    End Function

    ''' <summary>Before a menu opens, each command's Enabled and Checked are read, as ArcMap polls them.</summary>
    Private Sub Menu_DropDownOpening(ByVal sender As Object, ByVal e As EventArgs)
        For Each it As ToolStripItem In CType(sender, ToolStripMenuItem).DropDownItems
            Dim cmd As ICommand = TryCast(it.Tag, ICommand)
            If cmd Is Nothing Then Continue For
            Try
                it.Enabled = cmd.Enabled
                CType(it, ToolStripMenuItem).Checked = cmd.Checked OrElse (TypeOf cmd Is ITool AndAlso m_view.CurrentTool Is cmd)
            Catch ex As Exception
                it.Enabled = False
            End Try
        Next
    End Sub

    ''' <summary>Runs a command; a tool becomes the map view's current tool (the previous one must allow it).</summary>
    Private Sub Run(ByVal cmd As ICommand)
        m_message.Text = cmd.Message
        Try
            If Not cmd.Enabled Then Return
            Dim tool As ITool = TryCast(cmd, ITool)
            If tool IsNot Nothing Then
                If m_view.CurrentTool IsNot Nothing AndAlso m_view.CurrentTool IsNot tool AndAlso Not m_view.CurrentTool.Deactivate() Then Return
                m_view.CurrentTool = tool
            End If
            cmd.OnClick()
        Catch ex As Exception
            MessageBox.Show(Me, ex.ToString(), cmd.Caption)
        End Try
        ShowFocusMap()
        m_view.Invalidate()
    End Sub

    Private Sub Commands_ItemActivate(ByVal sender As Object, ByVal e As EventArgs)
        If m_commands.SelectedItems.Count <> 1 Then Return
        Dim menu As ToolStripMenuItem = TryCast(m_commands.SelectedItems(0).Tag, ToolStripMenuItem)
        If menu Is Nothing Then Run(CType(m_commands.SelectedItems(0).Tag, ICommand)) : Return
        Dim strip As New ContextMenuStrip()
        strip.Items.Add(menu)
        strip.Show(Cursor.Position)
    End Sub

    ''' <summary>Shows the document's focus map (it changes when the code activates another map).</summary>
    Private Sub ShowFocusMap()
        Dim map As IMap = m_host.Document.FocusMap
        If map IsNot m_shownMap Then
            m_shownMap = map
            m_view.Map = map
            If CType(map, IActiveView).FullExtent IsNot Nothing Then m_view.ZoomToFull()
        End If
        FillLayers()
    End Sub

    Private Sub FillLayers()
        m_fillingLayers = True
        m_layers.Items.Clear()
        Dim map As IMap = m_host.Document.FocusMap
        For i As Integer = 0 To map.LayerCount - 1
            m_layers.Items.Add(New LayerItem(map.Layer(i)))
        Next
        For i As Integer = 0 To map.LayerCount - 1
            m_layers.SetItemChecked(i, map.Layer(i).Visible)
        Next
        m_fillingLayers = False
    End Sub

    Private Class LayerItem
        Public ReadOnly Layer As ILayer
        Public Sub New(ByVal layer As ILayer)
            Me.Layer = layer
        End Sub
        Public Overrides Function ToString() As String
            Return Layer.Name
        End Function
    End Class

    Private Sub Layers_ItemCheck(ByVal sender As Object, ByVal e As ItemCheckEventArgs)
        If m_fillingLayers Then Return
        CType(m_layers.Items(e.Index), LayerItem).Layer.Visible = (e.NewValue = CheckState.Checked)
        m_view.Invalidate()
    End Sub

    ''' <summary>Adds the datasets of a workspace folder (a folder, *.gdb or *.mdb) to the focus map.</summary>
    Private Sub AddData_Click(ByVal sender As Object, ByVal e As EventArgs)
        Using d As New FolderBrowserDialog() With {.Description = "Add Data: a workspace folder"}
            If d.ShowDialog(Me) <> DialogResult.OK Then Return
            Try
                m_host.AddData(d.SelectedPath)
            Catch ex As Exception
                MessageBox.Show(Me, ex.Message, "Add Data")
            End Try
        End Using
        ShowFocusMap()
        m_view.ZoomToFull()
    End Sub

    ''' <summary>
    ''' Shows the status bar's message and progress, and follows the document's contents and focus map.
    ''' Once no dialog is shown every window of the program answers again, as after each dialog in ArcMap
    ''' (under Mono a dialog that ends by hiding itself leaves the windows it disabled disabled: this
    ''' one, the extension's own, such as the profile window, and hidden dialogs).
    ''' </summary>
    Private Sub Timer_Tick(ByVal sender As Object, ByVal e As EventArgs)
        Dim forms As Form() = Application.OpenForms.Cast(Of Form)().ToArray()
        If Not forms.Any(Function(f) f.Visible AndAlso f.Modal) Then System.Array.ForEach(forms, Sub(f) f.Enabled = True)
        Dim sb As IStatusBar = m_host.Application.StatusBar
        Dim msg As String = sb.Message(0)
        If Not String.IsNullOrEmpty(msg) Then m_message.Text = msg
        Dim bar As IStepProgressor = sb.ProgressBar
        If bar.MaxRange > bar.MinRange Then
            m_progress.Minimum = 0
            m_progress.Maximum = bar.MaxRange - bar.MinRange
            m_progress.Value = Math.Max(0, Math.Min(m_progress.Maximum, bar.Position - bar.MinRange))
        End If
        Dim toc As ContentsView = TryCast(m_host.Document.CurrentContentsView, ContentsView)
        If m_host.Document.FocusMap IsNot m_shownMap OrElse (toc IsNot Nothing AndAlso toc.RefreshCount <> m_refreshSeen) Then
            If toc IsNot Nothing Then m_refreshSeen = toc.RefreshCount
            ShowFocusMap()
            m_view.Invalidate()
        End If
    End Sub

End Class
