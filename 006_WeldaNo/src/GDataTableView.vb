' Form that binds a table to its grid, shows the table name and row count, and exposes the grid so
' owners can hook its events.
Imports System.Data

Public Class GDataTableView
    Private _DataTable As DataTable

    Public Sub ShowDataTable(dataTable As DataTable)
        _DataTable = dataTable
        dgv.DataSource = _DataTable
        Me.Text = _DataTable.TableName
        ' The count is taken once when the table is shown and is not updated if rows change later.
        lblnRows.Text = "Number of rows in table = " & dataTable.Rows.Count.ToString
        Me.Show()

    End Sub

    Public ReadOnly Property DataGridView() As DataGridView
        Get
            Return dgv
        End Get
    End Property

    Private Sub dgv_SelectionChanged(sender As Object, e As EventArgs) Handles dgv.SelectionChanged
        If dgv.SelectedRows.Count = 1 Then
            Dim row As Integer
            ' The index is the row's position in the grid, not in the underlying table.
            row = dgv.Rows.IndexOf(dgv.SelectedRows.Item(0))
            lblCurrentRow.Text = "Selected Row = " & Format(row, "")
        Else
            If lblCurrentRow.Text <> "" Then
                lblCurrentRow.Text = ""
            End If
        End If
    End Sub
End Class
