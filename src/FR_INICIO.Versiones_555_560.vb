' Five schema upgrade steps for the catalog database, each moving the stored version number up by
' exactly one. Every step follows the same sequence: derive the next version from MiVersion, mark
' the VERSION row with an X prefix, log the step and show progress in Abriendo, apply its
' ALTER/INDEX statements through Sql, then store the new number in both MiVersion and the VERSION
' table. Each step reads MiVersion as the previous step left it, so they only chain correctly when
' run in ascending order, 555_556 first and 559_560 last.
Partial Public Class FR_INICIO
    Inherits System.Windows.Forms.Form

    Sub Version_559_560()
        Dim nuevaVersion As String
        Dim P As Integer
        Dim mas2 As String

        ' Characters 3 to 5 of MiVersion hold the minor number and the first two are kept as they
        ' are. For example, "01559" gives "559", so P is 560 and nuevaVersion is "01560". Format
        ' pads with zeros, so "01009" becomes "01010". A minor of 999 would give "1000" and a
        ' six-character version.
        P = Val(Mid(MiVersion, 3, 3)) + 1
        nuevaVersion = Mid(MiVersion, 1, 2) & Format(P, "000")
        ' The X-prefixed value stays in VERSION until the final UPDATE, so it marks a step that
        ' started but did not reach its end.
        Sql("UPDATE [VERSION] SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & nuevaVersion & " " & Datos_Catalogo_Usuario, False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & nuevaVersion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor : Application.DoEvents

        ' Errors are ignored only while Iniciando7 is True. Otherwise an error leaves the method
        ' before MiVersion and VERSION are updated, and the X marker stays.
        If Iniciando7 Then On Error Resume Next

        ' CADETX was added as DECIMAL in Version_558_559. Here it is dropped and added again as
        ' DATE, so any values already stored in it are lost.
        mas2 = "ALTER TABLE [ETX] DROP COLUMN [CADETX]"
        Sql(Arregla_Sql(mas2), "", False, True)

        mas2 = "ALTER TABLE [ETX] ADD [CADETX] DATE"
        Sql(Arregla_Sql(mas2), "", False, True)
        ' MiVersion is set before the final UPDATE so that the next step computes its target from
        ' the new number.
        MiVersion = nuevaVersion

        Sql("UPDATE [VERSION] SET VER = '" & nuevaVersion & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & nuevaVersion & " actualizada"

        Application.DoEvents()

    End Sub

    Sub Version_558_559()
        Dim nuevaVersion As String
        Dim P As Integer
        Dim mas2 As String

        P = Val(Mid(MiVersion, 3, 3)) + 1
        nuevaVersion = Mid(MiVersion, 1, 2) & Format(P, "000")
        Sql("UPDATE [VERSION] SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & nuevaVersion & " " & Datos_Catalogo_Usuario, False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & nuevaVersion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor : Application.DoEvents

        If Iniciando7 Then On Error Resume Next

        ' The LTRA column is widened only on SQL Server; other engines skip this statement.
        If SqlServer Then
            ' LANTERA
            mas2 = "ALTER TABLE [LTRA] ALTER COLUMN [TXTLTRA] VARCHAR(500)"
            Sql(Arregla_Sql(mas2), "", False, True)
        End If

        ' DOC_CONTAB + GASTOS Y RECARGOS IVA AUTOLIQUIDACION & DEVENGO

        mas2 = "ALTER TABLE [OPE] ADD [GAS01OPE] CHAR(10)"
        Sql(Arregla_Sql(mas2), "", False, True)

        mas2 = "ALTER TABLE [OPE] ADD [IMP01OPE] DECIMAL"
        Sql(Arregla_Sql(mas2), "", False, True)

        mas2 = "ALTER TABLE [OPE] ADD [GAS11OPE] CHAR(10)"
        Sql(Arregla_Sql(mas2), "", False, True)

        mas2 = "ALTER TABLE [OPE] ADD [IMP11OPE] DECIMAL"
        Sql(Arregla_Sql(mas2), "", False, True)

        mas2 = "ALTER TABLE [CFP] ADD [GASCFP] CHAR(1)"
        Sql(Arregla_Sql(mas2), "", False, True)


        ' This DECIMAL column is replaced by a DATE column of the same name in Version_559_560.
        mas2 = "ALTER TABLE [ETX] ADD [CADETX] DECIMAL"
        Sql(Arregla_Sql(mas2), "", False, True)


        MiVersion = nuevaVersion


        Sql("UPDATE [VERSION] SET VER = '" & nuevaVersion & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & nuevaVersion & " actualizada"

        Application.DoEvents()

    End Sub

Sub Version_557_558()
        Dim nuevaVersion As String
        Dim P As Integer

        P = Val(Mid(MiVersion, 3, 3)) + 1
        nuevaVersion = Mid(MiVersion, 1, 2) & Format(P, "000")
        Sql("UPDATE [VERSION] SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & nuevaVersion & " " & Datos_Catalogo_Usuario, False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & nuevaVersion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor : Application.DoEvents

        If Iniciando7 Then On Error Resume Next


        ' CCODCOMES belongs to the I_DCOMES key, and SQL Server will not alter a column that an
        ' index depends on. The key is removed first (as a constraint on SQL Server, as an index
        ' elsewhere) and rebuilt on the same three columns after the column change.
        If SqlServer Then
            Sql("ALTER TABLE [DCOMES] DROP CONSTRAINT [I_DCOMES]", "", False, True)
        Else
            Sql("DROP INDEX [I_DCOMES] ON [DCOMES]", "", False, True)
        End If
        Sql("ALTER TABLE [DCOMES] ALTER COLUMN [CCODCOMES] CHAR(6) NOT NULL", "", False, True)
        If SqlServer Then
            ' WITH NOCHECK adds the primary key without validating existing rows against it.
            Sql("ALTER TABLE [DCOMES] WITH NOCHECK ADD CONSTRAINT [I_DCOMES] PRIMARY KEY CLUSTERED ([CCODCOMES],[FASDCOMES],[ANODCOMES]) ON [PRIMARY]", "", False, True)
        Else
            Sql("CREATE UNIQUE INDEX [I_DCOMES] ON [DCOMES]([CCODCOMES],[FASDCOMES],[ANODCOMES])", "", False, True)
        End If

        MiVersion = nuevaVersion

        Sql("UPDATE [VERSION] SET VER = '" & nuevaVersion & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & nuevaVersion & " actualizada"

        Application.DoEvents()

    End Sub

    Sub Version_556_557()
        Dim nuevaVersion As String
        Dim P As Integer

        P = Val(Mid(MiVersion, 3, 3)) + 1
        nuevaVersion = Mid(MiVersion, 1, 2) & Format(P, "000")
        Sql("UPDATE [VERSION] SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & nuevaVersion & " " & Datos_Catalogo_Usuario, False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & nuevaVersion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor : Application.DoEvents

        If Iniciando7 Then On Error Resume Next


        ' MAECCO
        Sql("ALTER TABLE [MAECCO] ALTER COLUMN [CCOMAECCO] CHAR(6) NOT NULL", "", False, True)
        ' DASC
        Sql("ALTER TABLE [DASC] ALTER COLUMN [CCODASC] CHAR(6) NOT NULL", "", False, True)

        ' The column changes above go through Sql without Arregla_Sql, unlike the statements in
        ' the later steps.
        MiVersion = nuevaVersion

        Sql("UPDATE [VERSION] SET VER = '" & nuevaVersion & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & nuevaVersion & " actualizada"

        Application.DoEvents()


    End Sub

    Sub Version_555_556()
        Dim nuevaVersion As String
        Dim P As Integer

        P = Val(Mid(MiVersion, 3, 3)) + 1
        nuevaVersion = Mid(MiVersion, 1, 2) & Format(P, "000")
        Sql("UPDATE [VERSION] SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & nuevaVersion & " " & Datos_Catalogo_Usuario, False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & nuevaVersion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor : Application.DoEvents

        If Iniciando7 Then On Error Resume Next


        ' DVCCO
        Sql("ALTER TABLE [DVCCO] ALTER COLUMN [CCODVCCO] CHAR(6) NOT NULL", "", False, True)

        ' Same completion order as the other steps: update MiVersion first, then VERSION, then the
        ' status text.
        MiVersion = nuevaVersion

        Sql("UPDATE [VERSION] SET VER = '" & nuevaVersion & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & nuevaVersion & " actualizada"

        Application.DoEvents()


    End Sub
End Class
