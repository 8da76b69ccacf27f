' Stand-in for ArcObjects (ESRI.ArcGIS.ADF.BaseClasses): the base classes of an extension's
' commands, tools and menus. They hold what the derived class sets and answer the host through
' ICommand, ITool and IMenuDef.
Imports System.Drawing
Imports ESRI.ArcGIS.SystemUI

Namespace ESRI.ArcGIS.ADF.BaseClasses

    ''' <summary>A command: caption, category, bitmap and the rest set by the derived class.</summary>
    Public MustInherit Class BaseCommand
        Implements ICommand

        Protected m_bitmap As Bitmap
        Protected m_caption As String = ""
        Protected m_category As String = ""
        Protected m_checked As Boolean
        Protected m_enabled As Boolean = True
        Protected m_helpFile As String = ""
        Protected m_helpID As Integer
        Protected m_message As String = ""
        Protected m_name As String = ""
        Protected m_toolTip As String = ""

        Protected Sub New()
        End Sub

        Protected Sub New(ByVal bitmap As Bitmap, ByVal caption As String, ByVal category As String,
                          ByVal helpContextId As Integer, ByVal helpFile As String, ByVal message As String,
                          ByVal name As String, ByVal toolTip As String)
            m_bitmap = bitmap : m_caption = caption : m_category = category : m_helpID = helpContextId
            m_helpFile = helpFile : m_message = message : m_name = name : m_toolTip = toolTip
        End Sub

        ''' <summary>The command's image as set by the derived class (Nothing where none is set).</summary>
        Public Overridable ReadOnly Property Bitmap As Bitmap Implements ICommand.Bitmap
            Get
                Return m_bitmap
            End Get
        End Property

        Public Overridable ReadOnly Property Caption As String Implements ICommand.Caption
            Get
                Return m_caption
            End Get
        End Property

        Public Overridable ReadOnly Property Category As String Implements ICommand.Category
            Get
                Return m_category
            End Get
        End Property

        Public Overridable ReadOnly Property Checked As Boolean Implements ICommand.Checked
            Get
                Return m_checked
            End Get
        End Property

        Public Overridable ReadOnly Property Enabled As Boolean Implements ICommand.Enabled
            Get
                Return m_enabled
            End Get
        End Property

        Public Overridable ReadOnly Property HelpContextID As Integer Implements ICommand.HelpContextID
            Get
                Return m_helpID
            End Get
        End Property

        Public Overridable ReadOnly Property HelpFile As String Implements ICommand.HelpFile
            Get
                Return m_helpFile
            End Get
        End Property

        Public Overridable ReadOnly Property Message As String Implements ICommand.Message
            Get
                Return m_message
            End Get
        End Property

        Public Overridable ReadOnly Property Name As String Implements ICommand.Name
            Get
                Return m_name
            End Get
        End Property

        Public Overridable ReadOnly Property Tooltip As String Implements ICommand.Tooltip
            Get
                Return m_toolTip
            End Get
        End Property

        Public MustOverride Sub OnClick() Implements ICommand.OnClick
        Public MustOverride Sub OnCreate(ByVal hook As Object) Implements ICommand.OnCreate
    End Class

    ''' <summary>A tool: a command that takes the map view's mouse and key events while it is current.</summary>
    Public MustInherit Class BaseTool
        Inherits BaseCommand
        Implements ITool

        Protected m_deactivate As Boolean = True

        Protected Sub New()
        End Sub

        ''' <summary>The cursor while the tool is current: 0, the host's own, as no cursor is set here.</summary>
        Public Overridable ReadOnly Property Cursor As Integer Implements ITool.Cursor
            Get
                Return 0
            End Get
        End Property

        Public Overrides Sub OnClick()
        End Sub

        ''' <summary>Whether the tool may be left for another; m_deactivate as the derived class sets it.</summary>
        Public Overridable Function Deactivate() As Boolean Implements ITool.Deactivate
            Return m_deactivate
        End Function

        ''' <summary>False: the tool shows no context menu of its own, so the host shows its own.</summary>
        Public Overridable Function OnContextMenu(ByVal X As Integer, ByVal Y As Integer) As Boolean Implements ITool.OnContextMenu
            Return False
        End Function

        Public Overridable Sub OnDblClick() Implements ITool.OnDblClick
        End Sub

        Public Overridable Sub OnKeyDown(ByVal keyCode As Integer, ByVal Shift As Integer) Implements ITool.OnKeyDown
        End Sub

        Public Overridable Sub OnKeyUp(ByVal keyCode As Integer, ByVal Shift As Integer) Implements ITool.OnKeyUp
        End Sub

        Public Overridable Sub OnMouseDown(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer) Implements ITool.OnMouseDown
        End Sub

        Public Overridable Sub OnMouseMove(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer) Implements ITool.OnMouseMove
        End Sub

        Public Overridable Sub OnMouseUp(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer) Implements ITool.OnMouseUp
        End Sub
    End Class

    ''' <summary>A menu whose items are the ProgIDs added in the derived class's constructor.</summary>
    Public MustInherit Class BaseMenu
        Implements IMenuDef

        Private ReadOnly m_items As New List(Of String)

        Protected m_caption As String = ""
        Protected m_name As String = ""

        Protected Sub New()
        End Sub

        ''' <summary>Appends the command or sub-menu of this ProgID.</summary>
        Protected Sub AddItem(ByVal progID As String)
            m_items.Add(progID)
        End Sub

        Public Overridable ReadOnly Property Caption As String Implements IMenuDef.Caption
            Get
                Return m_caption
            End Get
        End Property

        Public Overridable ReadOnly Property Name As String Implements IMenuDef.Name
            Get
                Return m_name
            End Get
        End Property

        Public ReadOnly Property ItemCount As Integer Implements IMenuDef.ItemCount
            Get
                Return m_items.Count
            End Get
        End Property

        Public Sub GetItemInfo(ByVal pos As Integer, ByVal itemDef As IItemDef) Implements IMenuDef.GetItemInfo
            itemDef.ID = m_items(pos)
            itemDef.Group = False
        End Sub
    End Class

End Namespace

Namespace ESRI.ArcGIS.Utility.BaseClasses

    ''' <summary>The older spelling of the command base class; it is the same class.</summary>
    Public MustInherit Class BaseCommand
        Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand
    End Class

End Namespace
