''' <summary>
''' Label of a screen, named after its LBL row (or the header labels of Version11 screens).
''' </summary>
Public Class MiLabel
    Inherits System.Windows.Forms.Label

    Public Nombre As String = ""
    Public Caption As String = ""

End Class
