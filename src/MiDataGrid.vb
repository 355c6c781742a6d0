''' <summary>
''' Grid of a screen: the main list (Nombre "LISTA") or a detail grid built from a LIS row, which
''' carries the row's settings (table, columns, link to the header, insert rule, actions ...).
''' </summary>
Public Class MiDataGrid
    Inherits System.Windows.Forms.DataGrid

    Public Nombre As String = ""
    Public Fic As String = ""
    Public Fse As String = ""
    Public Sel As String = ""
    Public Con As String = ""
    Public Cor As String = ""
    Public Bda As String = ""
    Public Ins As String = ""
    Public Bor As String = ""
    Public Foa As String = ""
    Public Ult As String = ""
    Public Acc As String = ""
    Public Acm As String = ""
    Public Aac As String = ""
    Public Aag As String = ""
    Public Aan As String = ""
    Public Ado As String = ""
    Public Pa1 As String = ""
    Public Pa2 As String = ""
    ' Tab page (1-based) that holds the grid; 0 is the form itself.
    Public Tab As Short
    Public TabOrd As Integer

End Class
