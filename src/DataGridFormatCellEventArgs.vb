Namespace Global.System.Windows.Forms

    ''' <summary>
    ''' Arguments of FormattableTextBoxColumn.SetCellFormat, raised for each cell the column paints:
    ''' the cell's row and column (the column's index in its table style), and the brush its
    ''' background is painted with, which a handler may replace.
    ''' </summary>
    Public Class DataGridFormatCellEventArgs
        Inherits System.EventArgs

        Public Row As Integer
        Public Column As Integer
        Public BackBrush As System.Drawing.Brush

        Public Sub New(ByVal Row As Integer, ByVal Column As Integer, ByVal BackBrush As System.Drawing.Brush)
            Me.Row = Row
            Me.Column = Column
            Me.BackBrush = BackBrush
        End Sub

    End Class

End Namespace
