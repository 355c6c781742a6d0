' Moves the database schema up one version: it drops PABBCO from CLI, adds PABCLI to CLI and
' DIECEN to CEN, and then stores the new version number.
Partial Public Class FR_INICIO
    Inherits System.Windows.Forms.Form

    Sub Version_147_148()

        '(XTPABBCO)>>
        Dim miversionnueva As String = Format(CInt(Val(Mid(MiVersion, 3, 3)) + 1), "000")
        Dim mv As String = Mid(MiVersion, 1, 2) & miversionnueva
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & mv & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") " & "Actualizando versión " & MiVersion & " a " & mv & ". Espere..."
        Cursor.Current = Cursors.WaitCursor : Application.DoEvents()
        ' When Iniciando7 is set, a failing ALTER is skipped and the upgrade still finishes.
        If Iniciando7 Then On Error Resume Next
        Dim MiSql As String = "ALTER TABLE CLI DROP COLUMN PABBCO" : MiSql = Arregla_Sql(MiSql)
        Sql(MiSql, "", False, True)
        MiSql = "ALTER TABLE CLI ADD PABCLI DECIMAL" : MiSql = Arregla_Sql(MiSql)
        Sql(MiSql, "", False, True)
        MiSql = "ALTER TABLE CEN ADD DIECEN INT" : MiSql = Arregla_Sql(MiSql)
        Sql(MiSql, "", False, True)
        ' Updated before saving, so any following upgrade step starts from mv.
        MiVersion = mv
        MiSql = "UPDATE VERSION SET VER = '" & mv & "'"
        Sql(MiSql, "", False, True)
        Abriendo.Text = "Nueva versión " & mv & " actualizada"
        Application.DoEvents()
        '(XTPABBCO)<<

    End Sub

End Class
