<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class GDataTableView
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.dgv = New System.Windows.Forms.DataGridView()
        Me.lblnRows = New System.Windows.Forms.Label()
        Me.lblCurrentRow = New System.Windows.Forms.Label()
        CType(Me.dgv, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'dgv
        '
        Me.dgv.AllowUserToAddRows = False
        Me.dgv.AllowUserToDeleteRows = False
        Me.dgv.AllowUserToOrderColumns = True
        Me.dgv.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.dgv.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgv.Location = New System.Drawing.Point(12, 12)
        Me.dgv.Name = "dgv"
        Me.dgv.ReadOnly = True
        Me.dgv.Size = New System.Drawing.Size(610, 434)
        Me.dgv.TabIndex = 0
        '
        'lblnRows
        '
        Me.lblnRows.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lblnRows.AutoSize = True
        Me.lblnRows.Location = New System.Drawing.Point(12, 449)
        Me.lblnRows.Name = "lblnRows"
        Me.lblnRows.Size = New System.Drawing.Size(130, 13)
        Me.lblnRows.TabIndex = 1
        Me.lblnRows.Text = "Number of Rows in Table:"
        '
        'lblCurrentRow
        '
        Me.lblCurrentRow.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lblCurrentRow.AutoSize = True
        Me.lblCurrentRow.Location = New System.Drawing.Point(171, 449)
        Me.lblCurrentRow.Name = "lblCurrentRow"
        Me.lblCurrentRow.Size = New System.Drawing.Size(0, 13)
        Me.lblCurrentRow.TabIndex = 2
        '
        'GDataTableView
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(634, 471)
        Me.Controls.Add(Me.lblCurrentRow)
        Me.Controls.Add(Me.lblnRows)
        Me.Controls.Add(Me.dgv)
        Me.Name = "GDataTableView"
        Me.Text = "frmDataTable"
        CType(Me.dgv, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents dgv As System.Windows.Forms.DataGridView
    Friend WithEvents lblnRows As System.Windows.Forms.Label
    Friend WithEvents lblCurrentRow As System.Windows.Forms.Label
End Class
