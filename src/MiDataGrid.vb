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

    ' The screens bind a grid by setting DataSource and then DataMember. Mono's DataGrid, given a
    ' new DataSource before its DataMember, drops the column styles of the grid's table style; so
    ' DataSource is kept until DataMember arrives and both are bound in one step.
    Private Fuente As Object

    Public Shadows Property DataSource As Object
        Get
            Return MyBase.DataSource
        End Get
        Set(ByVal Valor As Object)
            Fuente = Valor
        End Set
    End Property

    Public Shadows Property DataMember As String
        Get
            Return MyBase.DataMember
        End Get
        Set(ByVal Valor As String)
            MyBase.SetDataBinding(Fuente, Valor)
        End Set
    End Property

End Class
