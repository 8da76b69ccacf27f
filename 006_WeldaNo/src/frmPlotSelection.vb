''' <summary>
''' Form that lists each column of the given grid row as a name and value pair, clearing its own
''' grid first so each call replaces the previous listing.
''' </summary>
Public Class frmPlotSelection

    Private Sub frmPlotSelection_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

    End Sub

    Public Sub ShowSelection(selectedRow As DataGridViewRow)
        dgv.Rows.Clear()
        dgv.Columns.Clear()
        dgv.Columns.Add("Field", "Field")
        dgv.Columns.Add("value", "Value")

        For Each col As DataGridViewColumn In selectedRow.DataGridView.Columns
            dgv.Rows.Add(col.Name, selectedRow.Cells(col.Index).Value)
        Next col


    End Sub
End Class
