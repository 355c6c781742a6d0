Partial Public Class FR_MANT
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' FUN-FICHAR-CLU: the clock-in of the employee whose code is typed in EMPLEADO (the clock-in
    ''' screens U-TAC-CLU and U-PIST-CLU call it on every tick and when the code is read). It goes
    ''' to the clock-in log CTS as the login's own clock-in does (kind FICHAJE, the employee, the
    ''' time "dd/mm/yyyy hh:mm:ss", ENTRADA or SALIDA): an ENTRADA when his last clock-in of that day
    ''' is a SALIDA or there is none, a SALIDA otherwise. The time is the screen's FECHA and HORA
    ''' where it has them, now otherwise. ULTIMO shows what was recorded and EMPLEADO is emptied for
    ''' the next one; an unknown employee is only shown.
    ''' </summary>
    Private Sub Fichar_Empleado()
        If Not Existe_Texto("EMPLEADO") Then Exit Sub
        Dim Empleado As String = UCase(Trim(TextoText("EMPLEADO")))
        If Empleado = "" Then Exit Sub
        Texto("EMPLEADO").Text = ""

        Dim Ds As DataSet = Datos.Sel_Parametros("SELECT COUNT(*) FROM USU WHERE CODUSU = @P0", Empleado)
        If Ds.Tables.Count = 0 OrElse Valor(Ds.Tables(0).Rows(0)(0)) = 0 Then
            If Existe_Texto("ULTIMO") Then Texto("ULTIMO").Text = "Empleado " & Empleado & " desconocido"
            Exit Sub
        End If

        Dim Momento As Date = Now
        If Existe_Texto("FECHA") AndAlso IsDate(TextoText("FECHA")) Then Momento = CDate(TextoText("FECHA")).Date + Momento.TimeOfDay
        If Existe_Texto("HORA") AndAlso IsDate(TextoText("HORA")) Then Momento = Momento.Date + CDate(TextoText("HORA")).TimeOfDay
        Dim Dia As String = Format(Momento, "dd/MM/yyyy")

        Dim Tipo As String = "ENTRADA"
        Ds = Datos.Sel_Parametros("SELECT TOP 1 TXTCTS FROM CTS WHERE ACCCTS = 'FICHAJE' AND USUCTS = @P0 AND HORCTS LIKE @P1 ORDER BY CODCTS DESC", Strings.Left(Empleado, 8), Dia & "%")
        If Ds.Tables.Count > 0 AndAlso Ds.Tables(0).Rows.Count > 0 AndAlso Cadena(Ds.Tables(0).Rows(0)(0)).StartsWith("ENTRADA") Then Tipo = "SALIDA"

        Datos.Sql_Parametros("INSERT INTO CTS (CODCTS, ACCCTS, USUCTS, HORCTS, TXTCTS) SELECT ISNULL(MAX(CODCTS), 0) + 1, 'FICHAJE', @P0, @P1, @P2 FROM CTS",
                             Strings.Left(Empleado, 8), Format(Momento, "dd/MM/yyyy HH:mm:ss"), Tipo & " " & Empleado & " " & Pantalla)
        If Existe_Texto("ULTIMO") Then Texto("ULTIMO").Text = Tipo & " " & Empleado & " " & Format(Momento, "dd/MM/yyyy HH:mm")
    End Sub

    ''' <summary>
    ''' FUN-TARMARCHAS: the task monitor U-M_TAREAS, on every tick of its clock: its lists of tasks
    ''' read again, and in TAREA, PROXIMA and ULTIMA the task started last, the next one and the
    ''' minutes it waits, and the last one done with its day, hour and the count of tasks done (what
    ''' a task user's title shows).
    ''' </summary>
    Private Sub Tareas_En_Marcha()
        Actualiza_Grids(False, True)
        If Existe_Texto("TAREA") Then Texto("TAREA").Text = Tarea_Actual
        If Existe_Texto("PROXIMA") Then
            Texto("PROXIMA").Text = If(Proxima_Tarea = "", "", Proxima_Tarea & "  en  " & Replace(formato(Minutos_Faltan_Tarea, "00.00", 0), ",", ":"))
        End If
        If Existe_Texto("ULTIMA") Then
            Texto("ULTIMA").Text = If(Ultima_Tarea = "", "", Ultima_Tarea & "   " & Format(Ultima_Fecha_Tarea, "dd/MM/yyyy") & " - " & Replace(formato(Ultima_Hora_Tarea, "00.00", 0), ",", ":") & "   (" & Format(Num_Tareas, "000") & ")")
        End If
    End Sub

End Class
