' Returns a new bitmap holding the source redrawn at a percentage of its size.
Partial Public Class FR_MANT
    Inherits System.Windows.Forms.Form

    Private Function Escala_Imagen(ByVal bm_source As Bitmap, ByVal resolucion As Integer) As Bitmap
        Dim escala As Single
        ' The percentage becomes a factor, so 50 gives 0.5 and halves a 200×100 image to 100×50.
        escala = CSng(resolucion / 100)
        Dim bm_dest As New Bitmap(CInt(bm_source.Width * escala), CInt(bm_source.Height * escala))

        Dim gr_dest As Graphics = Graphics.FromImage(bm_dest)

        ' The target rectangle is one pixel larger than the bitmap on each axis, and the excess is
        ' clipped.
        gr_dest.DrawImage(bm_source, 0, 0, bm_dest.Width + 1, bm_dest.Height + 1)
        gr_dest.Dispose()
        Return bm_dest

    End Function
End Class
