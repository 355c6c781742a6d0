' Sizes the form's per-grid arrays from the list rows defined for the current screen, then creates
' a MiDataGrid, DataSet and field table for each row, in order.
Partial Public Class FR_MANT
    Inherits System.Windows.Forms.Form

#Disable Warning BC41003 ' "Función" tiene varios parámetros llamados "Stat" y ninguno de ellos es opcional.

    Private Sub AddGrids_Previo()
        Dim J As Short
        ' Rows are sorted by TABLIS, then ORDLIS, and that order decides which grid number each
        ' list row gets.
        Dim D() As DataRow = DsLIS.Tables(0).Select("FRMLIS = '" & Pantalla & "'", "TABLIS,ORDLIS")
        Tot_Grids = UBound(D) + 1
        ' Arrays run from 0 to Tot_Grids but only 1 upward is used; with 3 rows, grids 1 to 3 come
        ' from D(0) to D(2). With no matching rows, Tot_Grids is 0 and both loops are skipped.
        ReDim Campos_Grid(Tot_Grids)
        ReDim GridDs(Tot_Grids)
        ReDim Ultima_Row_Grid(Tot_Grids)
        ReDim Posicion_Row_Grid(Tot_Grids)
        For J = 1 To Tot_Grids
            Posicion_Row_Grid(J) = 0
        Next J
        ReDim Grid_Modif(Tot_Grids)
        ReDim Grid_Insert(Tot_Grids)
        ReDim Grid_Editable(Tot_Grids)
        ReDim Grid_Borrable(Tot_Grids)
        ReDim Grid_Busqueda(Tot_Grids)
        ReDim Ultimo_Campo_Clave_Grid(Tot_Grids)
        ReDim Grid(Tot_Grids)
        For J = 1 To Tot_Grids
            Campos_Grid(J) = New DataTable("CAMPOS")
            Gi.Add(J, CStr(D(J - 1)("NOMLIS")))
            GridDs(J) = New DataSet()
            ' The starting value of -1 lies below any valid row index.
            Ultima_Row_Grid(J) = -1
            Grid(J) = New MiDataGrid
            Grid(J).Nombre = CStr(D(J - 1)("NOMLIS"))
            Grid(J).Fic = Cadena(D(J - 1)("FICLIS"))
        Next J
    End Sub

End Class
