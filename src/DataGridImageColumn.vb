''' <summary>
''' Read-only list column that paints the cell's image (an Image, or its bytes as read from the
''' database). With CenterImage the image keeps its size, centred in the cell; without it, it fills
''' the cell.
''' </summary>
Public Class DataGridImageColumn
    Inherits System.Windows.Forms.DataGridColumnStyle

    Public CenterImage As Boolean

    ''' <summary>
    ''' When True, an image larger than the cell is cut at the cell edges instead of spilling into
    ''' neighbouring cells.
    ''' </summary>
    Protected Overrides Sub Abort(ByVal rowNum As Integer)
    End Sub

    ''' <summary>
    ''' The column has no editor, so Commit just reports success and stores nothing.
    ''' </summary>
    Protected Overrides Function Commit(ByVal dataSource As CurrencyManager, ByVal rowNum As Integer) As Boolean
        Return True
    End Function

    Protected Overloads Overrides Sub Edit(ByVal source As CurrencyManager, ByVal rowNum As Integer, ByVal bounds As Rectangle, ByVal [readOnly] As Boolean, ByVal displayText As String, ByVal cellIsVisible As Boolean)
    End Sub

    ''' <summary>
    ''' A row sized from this column gets one text line of height, and images are fitted or clipped
    ''' to that.
    ''' </summary>
    Protected Overrides Function GetMinimumHeight() As Integer
        Return FontHeight
    End Function

    Protected Overrides Function GetPreferredHeight(ByVal g As Graphics, ByVal value As Object) As Integer
        Return FontHeight
    End Function

    Protected Overrides Function GetPreferredSize(ByVal g As Graphics, ByVal value As Object) As Size
        Return New Size(Width, FontHeight)
    End Function

    Protected Overloads Overrides Sub Paint(ByVal g As Graphics, ByVal bounds As Rectangle, ByVal source As CurrencyManager, ByVal rowNum As Integer)
        Paint(g, bounds, source, rowNum, False)
    End Sub

    ''' <summary>
    ''' This overload passes white and black brushes, and the foreground brush is never used.
    ''' </summary>
    Protected Overloads Overrides Sub Paint(ByVal g As Graphics, ByVal bounds As Rectangle, ByVal source As CurrencyManager, ByVal rowNum As Integer, ByVal alignToRight As Boolean)
        Paint(g, bounds, source, rowNum, Brushes.White, Brushes.Black, alignToRight)
    End Sub

    Protected Overloads Overrides Sub Paint(ByVal g As Graphics, ByVal bounds As Rectangle, ByVal source As CurrencyManager, ByVal rowNum As Integer, ByVal backBrush As Brush, ByVal foreBrush As Brush, ByVal alignToRight As Boolean)
        ' The background is filled first, so a missing or unreadable value leaves a blank cell.
        g.FillRectangle(backBrush, bounds)
        Dim Valor As Object = GetColumnValueAtRow(source, rowNum)
        Dim Imagen As Image = Nothing
        If TypeOf Valor Is Image Then
            Imagen = Valor
        ElseIf TypeOf Valor Is Byte() AndAlso CType(Valor, Byte()).Length > 0 Then
            Try
                ' Bytes that are not a readable image raise ArgumentException, and the cell stays
                ' blank.
                Imagen = Image.FromStream(New System.IO.MemoryStream(CType(Valor, Byte())))
            Catch ex As ArgumentException
                Imagen = Nothing
            End Try
        End If
        If Imagen Is Nothing Then Exit Sub
        If CenterImage Then
            Dim Estado As Drawing2D.GraphicsState = g.Save()
            g.SetClip(bounds)
            ' Integer division centres the image, and it may go negative. For example, a 100x20
            ' cell at (10,5) with a 60x40 image gives x=30 and y=-5, so the clip trims 10 pixels
            ' from the top and bottom.
            g.DrawImage(Imagen, bounds.X + (bounds.Width - Imagen.Width) \ 2, bounds.Y + (bounds.Height - Imagen.Height) \ 2, Imagen.Width, Imagen.Height)
            g.Restore(Estado)
        Else
            g.DrawImage(Imagen, bounds)
        End If
        ' Only images decoded here are disposed, and an Image from the data source stays usable
        ' for the next paint.
        If Not TypeOf Valor Is Image Then Imagen.Dispose()
    End Sub

End Class
