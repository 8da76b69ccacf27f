' Stand-in for ArcObjects (ESRI.ArcGIS.SystemUI): the command, tool and menu interfaces
' that the ArcMap application stand-in reads from an extension's classes.
Namespace ESRI.ArcGIS.SystemUI

    ''' <summary>One entry of a menu: the ProgID of a command or sub-menu, and whether it starts a group.</summary>
    Public Interface IItemDef
        Property ID As String
        Property Group As Boolean
    End Interface

    ''' <summary>A menu definition: caption, name and its items by position.</summary>
    Public Interface IMenuDef
        ReadOnly Property Caption As String
        ReadOnly Property Name As String
        ReadOnly Property ItemCount As Integer
        Sub GetItemInfo(ByVal pos As Integer, ByVal itemDef As IItemDef)
    End Interface

    ''' <summary>A command as the host shows and runs it.</summary>
    Public Interface ICommand
        ReadOnly Property Bitmap As System.Drawing.Bitmap
        ReadOnly Property Caption As String
        ReadOnly Property Category As String
        ReadOnly Property Checked As Boolean
        ReadOnly Property Enabled As Boolean
        ReadOnly Property HelpContextID As Integer
        ReadOnly Property HelpFile As String
        ReadOnly Property Message As String
        ReadOnly Property Name As String
        ReadOnly Property Tooltip As String
        Sub OnClick()
        Sub OnCreate(ByVal hook As Object)
    End Interface

    ''' <summary>A tool: a command that takes the map view's mouse and key events while it is current.</summary>
    Public Interface ITool
        ReadOnly Property Cursor As Integer
        Function Deactivate() As Boolean
        Function OnContextMenu(ByVal x As Integer, ByVal y As Integer) As Boolean
        Sub OnDblClick()
        Sub OnKeyDown(ByVal keyCode As Integer, ByVal shift As Integer)
        Sub OnKeyUp(ByVal keyCode As Integer, ByVal shift As Integer)
        Sub OnMouseDown(ByVal button As Integer, ByVal shift As Integer, ByVal x As Integer, ByVal y As Integer)
        Sub OnMouseMove(ByVal button As Integer, ByVal shift As Integer, ByVal x As Integer, ByVal y As Integer)
        Sub OnMouseUp(ByVal button As Integer, ByVal shift As Integer, ByVal x As Integer, ByVal y As Integer)
    End Interface

End Namespace
