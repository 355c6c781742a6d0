''' <summary>
''' Tab control of Version11 screens. The screen sets DrawMode OwnerDrawFixed and hooks no DrawItem
''' handler for it, so it draws its own tabs: the page's colour behind the page's caption.
''' </summary>
Public Class MiTabControl
    Inherits System.Windows.Forms.TabControl

    Protected Overrides Sub OnDrawItem(ByVal e As System.Windows.Forms.DrawItemEventArgs)
        If e.Index >= 0 And e.Index < TabPages.Count Then
            Dim Pagina As TabPage = TabPages(e.Index)
            Using Fondo As New SolidBrush(Pagina.BackColor), Letra As New SolidBrush(ForeColor)
                e.Graphics.FillRectangle(Fondo, e.Bounds)
                Dim Formato As New StringFormat
                Formato.Alignment = StringAlignment.Center
                Formato.LineAlignment = StringAlignment.Center
                e.Graphics.DrawString(Pagina.Text, Font, Letra, e.Bounds, Formato)
            End Using
        End If
        MyBase.OnDrawItem(e)
    End Sub

End Class
