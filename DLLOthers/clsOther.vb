''' <summary>
''' Builds a DataGridView text column from one call and appends it to the grid, so the header, bound
''' field, sizing, visibility, editing, sorting, format and alignment are all set together.
''' </summary>
Public Class clsOther

    'Adds a text column bound to psName; a width of 0 keeps the grid's own width.
    Public Sub addColumn(pGrid As DataGridView, psHeader As String, psName As String, piWidth As Integer,
                         pAutoSizeMode As DataGridViewAutoSizeColumnMode, pbVisible As Boolean,
                         Optional pbReadOnly As Boolean = False, Optional pSortMode As DataGridViewColumnSortMode = DataGridViewColumnSortMode.Automatic,
                         Optional psFormat As String = "", Optional pAlignment As DataGridViewContentAlignment = DataGridViewContentAlignment.NotSet)
        Dim col As New DataGridViewTextBoxColumn With {.HeaderText = psHeader, .Name = psName, .DataPropertyName = psName,
                                                       .AutoSizeMode = pAutoSizeMode, .Visible = pbVisible, .ReadOnly = pbReadOnly, .SortMode = pSortMode}
        ' Zero or a negative width skips this, so the column keeps the width it was created with.
        If piWidth > 0 Then col.Width = piWidth
        col.DefaultCellStyle.Format = psFormat
        col.DefaultCellStyle.Alignment = pAlignment
        pGrid.Columns.Add(col)
    End Sub

End Class
