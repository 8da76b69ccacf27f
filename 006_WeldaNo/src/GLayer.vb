' Defines a base for drawable layers that hold their plot, a name, a source string and a context
' menu, and requires each subclass to report an extent, draw a symbol into a rectangle, edit that
' symbol and draw itself onto a Graphics. Both selection methods return 0 unless a subclass
' overrides them. GGroupLayer meets those requirements with no-ops: it draws nothing, reports no
' extent and reports no edit.
Imports System.Drawing
Imports System.Windows.Forms
Imports System.Xml.XPath
''' <summary>
''' A rendered layer.
''' </summary>
Public Class GGroupLayer
  Inherits GLayer

  Public Sub New(ByVal plot As GPlot, ByVal name As String, ByVal source As String)
    MyBase.New(plot, name, source)
  End Sub

  Public Overrides Function EditSymbol() As Boolean
    Dim changed As Boolean
    ' Returns False, the default of an unassigned Boolean, so callers are told nothing changed.
    Return changed
  End Function

  Public Overrides ReadOnly Property Extent() As GExtent
    Get
      ' Returning Nothing means CreateExtent(GExtent, GExtent) simply hands back the other extent
      ' when this layer is merged in.
      Return Nothing
    End Get
  End Property

  Public Overrides Sub PlotSymbol(ByVal g As System.Drawing.Graphics, ByVal rectangle As System.Drawing.Rectangle)
  End Sub

  Public Overrides Sub Plot(ByVal plot As GPlot, ByVal g As System.Drawing.Graphics)
  End Sub
End Class
''' <summary>
''' A rendered layer.
''' </summary>
Public MustInherit Class GLayer
  Protected _Plot As GPlot
  Private _Name As String
  Private _Source As String
  Protected _Extent As GExtent
  ''' <summary>
  ''' Each layer creates its own menu when constructed and exposes it through ContextMenu.
  ''' </summary>
  Protected _ctxMenu As New ContextMenuStrip()

  Public Sub New(ByVal plot As GPlot, ByVal name As String, ByVal source As String)
    _Plot = plot
    _Name = name
    _Source = source
  End Sub

  Public Property Name() As String
    Get
      Return _Name
    End Get
    Set(ByVal Value As String)
      _Name = Value
    End Set
  End Property

  Public Property Source() As String
    Get
      Return _Source
    End Get
    Set(ByVal Value As String)
      _Source = Value
    End Set
  End Property

  Public MustOverride ReadOnly Property Extent() As GExtent

  Public MustOverride Sub PlotSymbol(ByVal g As System.Drawing.Graphics, ByVal rectangle As System.Drawing.Rectangle)

  Public MustOverride Function EditSymbol() As Boolean

  Public ReadOnly Property ContextMenu() As ContextMenuStrip
    Get
      Return _ctxMenu
    End Get
  End Property

  Public MustOverride Sub Plot(ByVal plot As GPlot, ByVal g As System.Drawing.Graphics)

  Public Overridable Function SelectShapes(ByVal g As System.Drawing.Graphics, ByVal point As IGPoint) As Integer
    Return 0
  End Function
  Public Overridable Function SelectShapes(ByVal g As System.Drawing.Graphics, ByVal extent As GExtent) As Integer
    Return 0
  End Function

End Class
