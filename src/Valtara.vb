''' <summary>
''' Each screen creates one (FR_MANT.WValtara); no code reads or sets a member of it.
''' </summary>
Public Class Valtara

End Class
