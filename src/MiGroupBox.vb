''' <summary>
''' Radio group of a screen, built from a CUA row; Act is its enable rule (N, M, S).
''' </summary>
Public Class MiGroupBox
    Inherits System.Windows.Forms.GroupBox

    Public Nombre As String = ""
    Public Act As String = ""

End Class
