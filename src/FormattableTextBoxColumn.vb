''' <summary>
''' Text column of a screen's list or grid. NombreGrid names the grid ("LISTA" or NOMLIS). Before
''' each cell is painted it raises SetCellFormat, whose handler (FR_MANT.FormatGridRow) may change
''' the cell's background brush.
''' </summary>
Public Class FormattableTextBoxColumn
    Inherits System.Windows.Forms.DataGridTextBoxColumn

    Public NombreGrid As String = ""

    Public Event SetCellFormat(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridFormatCellEventArgs)

    Protected Overloads Overrides Sub Paint(ByVal g As Graphics, ByVal bounds As Rectangle, ByVal source As CurrencyManager, ByVal rowNum As Integer, ByVal backBrush As Brush, ByVal foreBrush As Brush, ByVal alignToRight As Boolean)
        Dim e As New System.Windows.Forms.DataGridFormatCellEventArgs(rowNum, DataGridTableStyle.GridColumnStyles.IndexOf(Me), backBrush)
        RaiseEvent SetCellFormat(Me, e)
        MyBase.Paint(g, bounds, source, rowNum, e.BackBrush, foreBrush, alignToRight)
    End Sub

End Class
