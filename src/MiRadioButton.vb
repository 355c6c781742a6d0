''' <summary>
''' Option of a radio group; Act holds the actions run when it is checked, Des those run when it is
''' unchecked.
''' </summary>
Public Class MiRadioButton
    Inherits System.Windows.Forms.RadioButton

    Public Nombre As String = ""
    Public Act As String = ""
    Public Des As String = ""

End Class
