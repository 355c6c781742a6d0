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
            Filas_Pintadas = Filas_Enlazadas()
            ' Mono's grid edits its current cell on Enter even with no row to edit, when the bound
            ' view allows new rows, and fails there (IndexOutOfRangeException); the screens' grids
            ' are read-only and never add rows through the grid, as the framework's read-only grid.
            Dim Gestor As CurrencyManager = If(BindingContext Is Nothing OrElse Fuente Is Nothing, Nothing, TryCast(BindingContext(Fuente, Valor), CurrencyManager))
            If Gestor IsNot Nothing AndAlso TypeOf Gestor.List Is DataView Then CType(Gestor.List, DataView).AllowNew = Not Me.ReadOnly
        End Set
    End Property

    ' Mono's DataGrid doesn't add or drop its rows when rows are added to or removed from the bound
    ' table, as the framework's grid does; the grid then binds the table again, on its current row.
    Private Filas_Pintadas As Integer

    Private Sub Sigue_La_Tabla()
        If MyBase.DataSource Is Nothing OrElse Filas_Enlazadas() = Filas_Pintadas Then Exit Sub
        Dim Fila As Integer = MyBase.CurrentRowIndex
        Dim Origen As Object = MyBase.DataSource
        Dim Miembro As String = MyBase.DataMember
        MyBase.SetDataBinding(Nothing, Nothing)
        MyBase.SetDataBinding(Origen, Miembro)
        Filas_Pintadas = Filas_Enlazadas()
        Libera_Celda()
        If Fila > 0 And Filas_Pintadas > 0 Then Pon_Fila(Math.Min(Fila, Filas_Pintadas - 1))
    End Sub

    Protected Overrides Sub OnHandleCreated(ByVal e As EventArgs)
        MyBase.OnHandleCreated(e)
        Dim Fila As Integer = Math.Min(Fila_Pendiente, Filas_Enlazadas() - 1)
        Fila_Pendiente = -1
        If Fila >= 0 Then Pon_Fila(Fila)
    End Sub

    Public Overrides Sub Refresh()
        Sigue_La_Tabla()
        MyBase.Refresh()
    End Sub

    ' Mono's DataGrid leaves its current row where it was when rows of the bound table are
    ' removed; a current row past the last one is taken, as the framework's grid does, as the last.
    ' A grid not yet shown (on a tab page never selected) has no handle, and Mono's grid refuses a
    ' current row then ("CurrentCell cannot be set at this time"); the framework's grid keeps it:
    ' the row is kept here and set when the handle is created.
    Private Fila_Pendiente As Integer = -1

    Public Shadows Property CurrentRowIndex As Integer
        Get
            If Fila_Pendiente >= 0 Then Return Math.Min(Fila_Pendiente, Filas_Enlazadas() - 1)
            Return Math.Min(MyBase.CurrentRowIndex, Filas_Enlazadas() - 1)
        End Get
        Set(ByVal Valor As Integer)
            Sigue_La_Tabla()
            Libera_Celda()
            Pon_Fila(Valor)
        End Set
    End Property

    ' Row -1 is no row (a grid whose table has none, as the getter gives): Mono's grid would
    ' scroll to it and fail (IndexOutOfRangeException); the framework's grid keeps no current row.
    Private Sub Pon_Fila(ByVal Valor As Integer)
        If Not IsHandleCreated Then
            Fila_Pendiente = Valor
            Exit Sub
        End If
        Fila_Pendiente = -1
        If Valor >= 0 Then MyBase.CurrentRowIndex = Valor
    End Sub

    ' Mono's DataGrid opens its cell editor on every change of row, also one its bound table makes
    ' (a row added, the table's AcceptChanges), and the editor takes the focus, so a row chosen from
    ' code raised the grid's Enter and the screen saved again, or cancelled, the line being edited
    ' in its texts. The framework's grid leaves the focus where it is: the editors are kept disabled
    ' while the focus is outside the grid, and take it once the grid has it.
    Protected Overrides Sub OnControlAdded(ByVal e As ControlEventArgs)
        MyBase.OnControlAdded(e)
        If TypeOf e.Control Is DataGridTextBox AndAlso Not ContainsFocus Then e.Control.Enabled = False
    End Sub

    Protected Overrides Sub OnEnter(ByVal e As EventArgs)
        Editores(True)
        MyBase.OnEnter(e)
    End Sub

    Protected Overrides Sub OnLeave(ByVal e As EventArgs)
        MyBase.OnLeave(e)
        Editores(False)
    End Sub

    Private Sub Editores(ByVal Activos As Boolean)
        For Each Hijo As Control In Controls
            If TypeOf Hijo Is DataGridTextBox Then Hijo.Enabled = Activos
        Next
    End Sub

    ' Mono's DataGrid can leave on its internal mark "setting the current cell" when a read-only
    ' grid without rows gets a current cell; it then ignores every later change of row. The mark is
    ' cleared before a change of row made outside a CurrentCellChanged handler.
    Private Shared ReadOnly Marca_Mono As Reflection.FieldInfo = GetType(DataGrid).GetField("setting_current_cell", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)
    Private En_Cambio_Celda As Integer

    Protected Overrides Sub OnCurrentCellChanged(ByVal e As EventArgs)
        En_Cambio_Celda += 1
        Try
            MyBase.OnCurrentCellChanged(e)
        Finally
            En_Cambio_Celda -= 1
        End Try
    End Sub

    Private Sub Libera_Celda()
        If Marca_Mono IsNot Nothing AndAlso En_Cambio_Celda = 0 AndAlso CBool(Marca_Mono.GetValue(Me)) Then Marca_Mono.SetValue(Me, False)
    End Sub

    Public Shadows Sub [Select](ByVal Fila As Integer)
        Sigue_La_Tabla()
        Fila = Math.Min(Fila, Filas_Enlazadas() - 1)
        If Fila >= 0 Then MyBase.Select(Fila)
    End Sub

    Private Function Filas_Enlazadas() As Integer
        If MyBase.DataSource Is Nothing OrElse BindingContext Is Nothing Then Return 0
        Return BindingContext(MyBase.DataSource, MyBase.DataMember).Count
    End Function

End Class
