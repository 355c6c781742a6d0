''' <summary>
''' Drop-down list whose chosen item is written into the text named by TextoAsoc.
''' </summary>
Public Class MiCombo
    Inherits System.Windows.Forms.ComboBox

    Public TextoAsoc As String = ""

End Class
