Partial Class FR_INICIO
    Inherits System.Windows.Forms.Form

    Friend WithEvents Nueva As System.Windows.Forms.Button
    Friend WithEvents Abriendo As System.Windows.Forms.Label
End Class
