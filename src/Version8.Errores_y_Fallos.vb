' Runs a count query on table PAI and calls Paises only when that table has no rows.
Partial Module Version8

    Private Sub Errores_y_Fallos()
        Dim sentencia As String = "SELECT COUNT(*) FROM PAI", columna As String = "", valor As String = ""
        Dim visible As Boolean = False, encontrado As Boolean = False, id As Object = ""
        ' The COUNT(*) result is read from the first cell of the first returned table.
        If Sel(sentencia, columna, valor, visible, encontrado, id, "", False).Tables(0).Rows(0)(0) = 0 Then
            Paises()
        End If
    End Sub

End Module
