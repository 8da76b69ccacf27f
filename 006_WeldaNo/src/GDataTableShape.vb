' Keeps a table whose rows each carry a shape object and a selection flag alongside their column
' values. Overriding NewRowFromBuilder and GetRowType makes every NewRow call return the custom
' row type, so NewShapeRow can cast it, attach the shape and add it. ShowTableView opens a grid
' bound to the table and hooks its selection event. The handler copies the grid's selection into
' the rows' Selected flags and asks the stored plot to redraw. ShowTableView must run before that
' handler can fire, since the handler relies on the view and plot it stores.
Imports System.Data

Public Class GDataRowShape(Of ShapeType)
    Inherits DataRow

    Private _Selected As Boolean

    Private _Shape As ShapeType


    Friend Sub New(rb As DataRowBuilder)
        MyBase.New(rb)
    End Sub


    Public Property Shape() As ShapeType
        Get
            Return _Shape
        End Get
        Set(ByVal value As ShapeType)
            _Shape = value
        End Set


    End Property
    Public Property Selected() As Boolean
        Get
            Return _Selected
        End Get
        Set(ByVal value As Boolean)
            _Selected = value
        End Set
    End Property


End Class

Public Class GDataTableShape(Of ShapeType)
    Inherits DataTable
    Implements IEnumerable

    Private _GDataTableView As GDataTableView
    Private _Plot As GPlot

    Friend Sub New(ByVal tablename As String)
        MyBase.New(tablename)
    End Sub

    Public Function NewShapeRow(Shape As ShapeType) As GDataRowShape(Of ShapeType)
        Dim dr As GDataRowShape(Of ShapeType)
        ' The cast cannot fail here because the NewRowFromBuilder override builds every row of
        ' this table as the shape row type.
        dr = DirectCast(NewRow(), GDataRowShape(Of ShapeType))
        dr.Shape = Shape
        ' The row is added to the table at once, so callers must not add it again.
        Rows.Add(dr)
        Return dr
    End Function


    Protected Overrides Function NewRowFromBuilder(builder As System.Data.DataRowBuilder) As System.Data.DataRow
        Return New GDataRowShape(Of ShapeType)(builder)
    End Function

    Protected Overrides Function GetRowType() As System.Type
        Return GetType(GDataRowShape(Of ShapeType))
    End Function

    ''' <summary>
    ''' Enumeration yields the rows as plain DataRow objects, so callers cast each one to reach
    ''' Shape and Selected.
    ''' </summary>
    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return Rows.GetEnumerator()
    End Function

    Public Sub ShowTableView(ByVal plot As GPlot)
        ' The view and the plot are captured on the first call and again after the view has been
        ' closed. Other calls just reshow the view and ignore the plot argument.
        If _GDataTableView Is Nothing OrElse _GDataTableView.IsDisposed Then
            _GDataTableView = New GDataTableView()
            _Plot = plot
            _GDataTableView.ShowDataTable(Me)
            AddHandler _GDataTableView.DataGridView.SelectionChanged, AddressOf TableSelectionChanged
        Else
            _GDataTableView.Show()
        End If
    End Sub

    Sub TableSelectionChanged(sender As Object, e As EventArgs)
        Dim i As Integer
        ' Selection is copied through each grid row's bound item, so the grid order does not matter.
        For i = 0 To _GDataTableView.DataGridView.Rows.Count - 1
            Dim drv As DataRowView = TryCast(_GDataTableView.DataGridView.Rows(i).DataBoundItem, DataRowView)
            If drv IsNot Nothing Then
                DirectCast(drv.Row, GDataRowShape(Of ShapeType)).Selected = _GDataTableView.DataGridView.Rows(i).Selected
            End If
        Next
        ' The plot redraws only after every row's flag has been updated, so it never shows a
        ' half-copied selection.
        _Plot.RefreshPlot()
    End Sub

End Class
