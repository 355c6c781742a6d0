Partial Class FR_INICIO
    Inherits System.Windows.Forms.Form

End Class
