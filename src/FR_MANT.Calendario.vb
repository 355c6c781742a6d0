Imports System.ComponentModel
Imports CrystalDecisions.CrystalReports.Engine
Partial Public Class FR_MANT
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Reacts to a new calendar selection according to the current screen. On M-CLI-OFTA it reloads
    ''' the CAL list for the selected month (days with TOTVIS &gt; 0), reloads VCLITOT for that
    ''' exact date, and arms a new-VCLI condition that presets FECVCLI and focuses HORVCLI. On U-CAL
    ''' it copies the date into the FECHA text box. On any other screen it clicks the button named
    ''' after the calendar plus "CAM", if one exists.
    ''' </summary>
    Private Sub Calendario_FechaCambiada(sender As Object, e As DateRangeEventArgs)
        If Pantalla = "M-CLI-OFTA" Then
            ' Year and month come from SelectionStart's text converted back with CDate; a
            ' selection in March gives MONTH(FECCAL) = 3.
            Procesa_Acciones("(FUN-ACTU-LIS-C=CAL|YEAR(FECCAL)=" & CStr(Year(CDate(Cal.SelectionStart.ToString))) & " AND MONTH(FECCAL) = " & CStr(Month(CDate(Cal.SelectionStart.ToString))) & " AND TOTVIS > 0 )")
            Procesa_Acciones("(FUN-ACTU-LIS-C=VCLITOT|FECVCLI='" & Cal.SelectionStart.ToString & "')")
            Procesa_Acciones("(FUN-COND-NUEVA=VCLI|(FUN-ASIGNACION=FECVCLI|" & Cal.SelectionStart.ToString & ")(FUN-ENFOCA-TXT=HORVCLI)|)")
        Else
            If Pantalla = "U-CAL" Then
                ' Keeps only the first ten characters of SelectionStart's text, which drops the
                ' time part that ToString adds after the date.
                Texto("FECHA").Text = Mid(Cal.SelectionStart.ToString, 1, 10)
            Else
                ' sender is late-bound, so any control with a NAME property works; the "<name>CAM"
                ' button carries the per-screen reaction.
                If Existe_Boton(sender.NAME & "CAM") Then
                    Boton(sender.NAME & "CAM").PerformClick()
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Treats two presses as a double click when they are less than 2,000,000 ticks (0.2 seconds,
    ''' at 100 ns per tick) apart. On a double click it clicks HER-ENV on U-CAL, otherwise the
    ''' calendar's "&lt;name&gt;DCL" button if present. Last_Calendar_Click is one form field shared
    ''' by every calendar.
    ''' </summary>
    Private Sub Calendario_MouseDown(sender As Object, e As MouseEventArgs)
        If Now.Ticks - Last_Calendar_Click < 2000000 Then
            If Pantalla = "U-CAL" Then
                Boton("HER-ENV").PerformClick()
            Else
                If Existe_Boton(sender.NAME & "DCL") Then
                    Boton(sender.NAME & "DCL").PerformClick()
                End If
            End If
        End If
        ' Stored on every press, so each interval is measured from the immediately preceding
        ' press, and a third quick press fires again.
        Last_Calendar_Click = Now.Ticks
    End Sub

    ''' <summary>
    ''' Imports data from a remote database reached through Conexion. After confirmation it first
    ''' transfers families (ORTO-FAM) and then articles (ORTO-ART). Unless the catalog is D_ORTOXX
    ''' (compared case-insensitively), it can also turn the remote delivery-note headers CAC and
    ''' lines DAC for Cliente into local supplier notes CAP/DAP. Cliente is used both as the remote
    ''' customer code and as the local supplier code.
    ''' </summary>
    Private Sub Franquicia_Orto(Cliente As String, Conexion As String)
        Conexion = Traduce_Simbolos(Conexion, True)
        If MsgBoxResult.Yes = MsgBox("¿Desea actualizar ahora los precios y los artículos?", vbYesNo) Then
            Cursor.Current = Cursors.WaitCursor
            Procesa_Traspaso("ORTO-FAM", "", Conexion, "", "", "", "", "", "", "", "")
            Procesa_Traspaso("ORTO-ART", "", Conexion, "", "", "", "", "", "", "", "")
        End If
        If UCase(Glo_Catalogo) <> "D_ORTOXX" Then
            If MsgBoxResult.Yes = MsgBox("¿Desea recibir albaranes de proveedor?", vbYesNo) Then
                Cursor.Current = Cursors.WaitCursor
                Dim SQL As String
                Dim Dts_Cab As DataSet
                Dim Dr_Cab As DataRow
                Dim Dts_Pro As DataSet
                Dim Dts_Lin As DataSet
                Dim Dr_Lin As DataRow
                Dim Dr_Alb As DataRow
                Dim Dr_Dac As DataRow
                Dim _Error As Boolean
                Dim Lin As Integer
                Dim Cont As Integer
                ' Cliente is concatenated unquoted, so it must be numeric. The extra FECCAC
                ' condition is built by Construct from "<" and today's date.
                SQL = "SELECT * FROM CAC WHERE CLICAC = " & Cliente & Construct("<" & CStr(DateTime.Today), "FECCAC", "F", False)
                ' Headers are read through the remote connection; the duplicate check on the next
                ' lines uses the default local connection.
                Dts_Cab = Sel(SQL, "", Genera_Cnn(Conexion, ""), False, False, "", "", False)
                For Each Dr_Cab In Dts_Cab.Tables(0).Rows
                    SQL = "SELECT * FROM CAP WHERE SRECAP = '" & Replace(Dr_Cab("NUMCAC").ToString, "'", "''") & "' AND PROCAP = " & Cliente
                    ' A remote note already imported (a CAP whose SRECAP holds its NUMCAC for this
                    ' supplier) is skipped, so repeating the import does not duplicate notes.
                    If Sel(SQL, "", "", False, False, "", "", False).Tables(0).Rows.Count = 0 Then
                        Dr_Alb = New_row("CAP")
                        ' Supplier data is read again for each header. When the supplier is
                        ' missing the whole method exits: notes already written stay, and the
                        ' count message is not shown.
                        Dts_Pro = Get_Pro(_Error, Cliente, "*", False)
                        If Not _Error Then
                            Dr_Alb("FPACAP") = Dts_Pro.Tables(0).Rows(0).Item("FPAPRO")
                            Dr_Alb("AGECAP") = Dts_Pro.Tables(0).Rows(0).Item("AGEPRO")
                            Dr_Alb("DIECAP") = Dts_Pro.Tables(0).Rows(0).Item("DIXPRO")
                            Dr_Alb("IVACAP") = Dts_Pro.Tables(0).Rows(0).Item("IVAPRO")
                            Dr_Alb("REQCAP") = Dts_Pro.Tables(0).Rows(0).Item("REQPRO")
                        Else
                            MsgBox("Debe dar de alta el proveedor " & Cliente)
                            Exit Sub
                        End If
                        Dr_Alb("DOCCAP") = "ALB"
                        Dr_Alb("TIPCAP") = "0"
                        Dr_Alb("NUMCAP") = Contador_Acu(False, "", "G", 8, "", "", "", "", "", "", "")
                        Dr_Alb("PROCAP") = Cliente
                        Dr_Alb("ESTCAP") = "P"
                        Dr_Alb("FECCAP") = Dr_Cab("FECCAC")
                        Dr_Alb("SRECAP") = Dr_Cab("NUMCAC")
                        Dr_Alb("NRECAP") = "AUTOMÁTICO"
                        Dr_Alb("EMPCAP") = Glo_Usu
                        Dr_Alb("DCOCAP") = Dr_Cab("DCOCAC")
                        Dr_Alb("DPPCAP") = Dr_Cab("DPPCAC")
                        Dr_Alb("DESCAP") = Dr_Cab("DESCAC")
                        QuitarNulos(Dr_Alb, True, False, "")
                        Graba("CAP", Dr_Alb, "A", "", False, "", "", "", "", "")
                        ' Lin restarts for each note. Cont counts imported notes, not lines, and
                        ' starts at 0 by default.
                        Lin = 0
                        Cont = Cont + 1
                        ' Remote lines belong to the header through DOCDAC/TIPDAC and CDCDAC =
                        ' NUMCAC.
                        SQL = "SELECT * FROM DAC WHERE DOCDAC = '" & Replace(Dr_Cab("DOCCAC").ToString, "'", "''") & "' AND TIPDAC = '" & Replace(Dr_Cab("TIPCAC").ToString, "'", "''") & "' AND CDCDAC = " & Dr_Cab("NUMCAC")
                        Dts_Lin = Sel(SQL, "", Genera_Cnn(Conexion, ""), False, False, "", "", False)
                        For Each Dr_Lin In Dts_Lin.Tables(0).Rows
                            ' Local line numbers go 10, 20, 30… in the order the remote lines are
                            ' returned.
                            Lin = Lin + 10
                            Dr_Dac = New_row("DAP")
                            Dr_Dac("DOCDAP") = Dr_Alb("DOCCAP")
                            Dr_Dac("TIPDAP") = Dr_Alb("TIPCAP")
                            Dr_Dac("CDPDAP") = Dr_Alb("NUMCAP")
                            Dr_Dac("LINDAP") = Lin
                            Dr_Dac("CODDAP") = Dr_Lin("CODDAC")
                            ' The warehouse comes from the local WAL parameter, not from the
                            ' remote line.
                            Dr_Dac("ALMDAP") = Par("WAL")
                            Dr_Dac("LOTDAP") = Dr_Lin("LOTDAC")
                            Dr_Dac("CANDAP") = Dr_Lin("CANDAC")
                            Dr_Dac("DESDAP") = Dr_Lin("DESDAC")
                            Dr_Dac("PREDAP") = Dr_Lin("PREDAC")
                            Dr_Dac("TOTDAP") = Dr_Lin("TOTDAC")
                            QuitarNulos(Dr_Dac, True, False, "")
                            Graba("DAP", Dr_Dac, "A", "", False, "", "", "", "", "")
                        Next
                        ' Runs after all lines are written, so the header totals reflect the
                        ' copied lines.
                        Actualiza_Totales_Doc("R", Dr_Alb("DOCCAP"), Dr_Alb("TIPCAP"), Dr_Alb("NUMCAP"), 0, True, True)
                    End If
                Next
                MsgBox("Se ha recibido " & Cont & " albaranes de la central.")
            End If
            Cursor.Current = Cursors.Arrow
        End If
    End Sub

    ''' <summary>
    ''' Finds entries (TIP, ASI) of the year in Par("ANO") whose VI_SALDO_COSTE total differs from
    ''' the DASC sum while that sum is zero or has no rows. In effect these are entries with a
    ''' non-zero cost and no distribution. Each distinct entry is passed to Genera_Dasc. Entries
    ''' with a non-zero but mismatched DASC sum are not selected.
    ''' </summary>
    Private Sub Arregla_Descuadres_Dasc()
        Dim Dts_Lin As DataSet
        Dim Del_Lin As DataRow
        Dts_Lin = Sel("SELECT DISTINCT X.TIP AS TIPCAS, X.ASI AS ASICAS FROM (SELECT TIPDAS AS TIP, ASIDAS AS ASI, TOTALCOSTE AS TOTALCOSTE FROM VI_SALDO_COSTE) X LEFT OUTER JOIN (SELECT TIPDASC AS TIP, ASIDASC AS ASI, ISNULL(SUM(IMPDASC),0) AS TOTALDASC FROM DASC GROUP BY TIPDASC, ASIDASC) Y ON X.TIP = Y.TIP AND X.ASI = Y.ASI INNER JOIN CAS ON X.TIP = TIPCAS AND X.ASI = ASICAS  WHERE YEAR(FECCAS) = " & Par("ANO") & " AND X.TOTALCOSTE <> ISNULL(Y.TOTALDASC,0) AND ISNULL(Y.TOTALDASC,0) = 0", "", "", False, False, "", "", False)
        For Each Del_Lin In Dts_Lin.Tables(0).Rows
            Genera_Dasc(Del_Lin.Item("TIPCAS"), Del_Lin.Item("ASICAS"))
        Next
    End Sub

#Region "CALENDARIO"

    ''' <summary>
    ''' Lays out a 6×7 grid (42 days) of day buttons starting on the Monday on or before FechaIni,
    ''' with a month label after each Sunday. With Crear &lt;&gt; "N" it creates the controls; with
    ''' "N" it finds the existing buttons by their date names and re-applies their stored appearance
    ''' actions. Each button's Name is its date in dd/mm/yyyy, registered in IBot with its MBot
    ''' index.
    ''' </summary>
    Private Sub Dibuja_Calendario(Crear As String, FechaIni As String, Pox As Integer, Poy As Integer, Tax As Integer, Tay As Integer, AccionesBoton As String, AccionesApariencia As String)
        Dim Dia As Date
        Dia = CDate(FechaIni)
        Dim Nombre As String
        Dim NSemana As Short
        Dim Columna As Short
        Dim Fila As Short
        Dim i As Short
        Dim Dia_Sel As MiButton
        Dim Texto_Sem As MiLabel
        Dim Acciones() As String
        Dim Resultado As String
        Dim Tooltip As String
        Tooltip = ""
        ' If FechaIni falls on a Wednesday, the grid starts two days earlier.
        Do While Dia.DayOfWeek <> DayOfWeek.Monday
            Dia = Dia.AddDays(-1)
        Loop
        Fila = CShort(Poy)
        For i = 1 To 42
            ' Monday = 1 … Sunday = 7; the x position is Pox + Tax × (Columna − 1) before Resolu
            ' scaling.
            Select Case Dia.DayOfWeek
                Case DayOfWeek.Monday
                    Columna = 1
                Case DayOfWeek.Tuesday
                    Columna = 2
                Case DayOfWeek.Wednesday
                    Columna = 3
                Case DayOfWeek.Thursday
                    Columna = 4
                Case DayOfWeek.Friday
                    Columna = 5
                Case DayOfWeek.Saturday
                    Columna = 6
                Case DayOfWeek.Sunday
                    Columna = 7
            End Select
            If Crear <> "N" Then
                Dia_Sel = New MiButton
                Dia_Sel.Size = New Size(CInt(Resolu(Tax, "X", PantaOriginalX, PantaOriginalY, "BUTTONSIZE")), CInt(Resolu(Tay, "Y", PantaOriginalX, PantaOriginalY, "BUTTONSIZE")))
                Dia_Sel.Text = CStr(Dia.Day)
                Dia_Sel.Location = New Drawing.Point(CInt(Resolu(Pox + Tax * (Columna - 1), "X", PantaOriginalX, PantaOriginalY, "BUTTONLOCATION")), CInt(Resolu(CStr(Fila), "Y", PantaOriginalX, PantaOriginalY, "BUTTONLOCATION")))
                Dia_Sel.Nombre = formato(Dia, "dd/mm/yyyy", 0)
                Dia_Sel.Name = Dia_Sel.Nombre
                Dia_Sel.BackColor = MiColor("520", "BOTON " & Dia_Sel.Nombre, Pantalla)
                Dia_Sel.Font = New Drawing.Font("Microsoft Sans Serif", 12, FontStyle.Regular)
                Tooltip = ""
                Dia_Sel.Acc = AccionesBoton
                Dia_Sel.OtrasAcc = AccionesApariencia
            Else
                ' Requires a button for this date to be registered in IBot already, as
                ' Dibuja_Calendario or Cambia_Calendario leave it.
                Dia_Sel = MBot(IBot(formato(Dia, "dd/mm/yyyy", 0)))
                ' In this mode the button's own stored actions replace the AccionesApariencia
                ' argument.
                AccionesApariencia = Dia_Sel.OtrasAcc
            End If
            Acciones = Get_Partes(AccionesApariencia)
            ' Parts are processed from index 1 to UBound; NSemana is only reused here as an index.
            For NSemana = 1 To UBound(Acciones)
                ' @FECHADIA must be replaced before @FECHA, since @FECHA is its prefix; reversing
                ' the order would yield the date followed by "DIA".
                Acciones(NSemana) = Replace(Acciones(NSemana), "@FECHADIA", CStr(Dia.Day))
                Acciones(NSemana) = Replace(Acciones(NSemana), "@FECHA", formato(Dia, "dd/mm/yyyy", 0))
                Resultado = Procesa_Funcion(Acciones(NSemana))
                If Resultado <> "" Then
                    ' The three prefix checks are independent, so one result can change colour,
                    ' text and tooltip together.
                    If InStr(Resultado, "COFBOT") > 0 Then
                        Dia_Sel.BackColor = MiColor(Replace(Resultado, "COFBOT-", ""), "BOTON " & Dia_Sel.Nombre, Pantalla)
                    End If
                    If InStr(Resultado, "TXTBOT") > 0 Then
                        Dia_Sel.Text = Replace(Resultado, "TXTBOT-", "")
                    End If
                    If InStr(Resultado, "DEFBOT") > 0 Then
                        ' A tooltip result that still contains FUN- is replaced by
                        ' Traduce_Funciones' translation of the action.
                        If InStr(Resultado, "FUN-") > 0 Then
                            Resultado = Traduce_Funciones(Acciones(NSemana))
                        End If
                        Tooltip = Replace(Resultado, "DEFBOT-", "")
                    End If
                End If
            Next
            If Tooltip = "" Then
                Tooltip = formato(Dia, "dd/mm/yyyy", 0)
            End If
            If Crear <> "N" Then
                ' Tooltips and the click handler are set only on creation; in "N" mode only colour
                ' and text change.
                ToolTip1.SetToolTip(Dia_Sel, Tooltip)
                AddHandler Dia_Sel.Click, AddressOf Boton_Click
                ' The new index is stored under the date name, so later lookups by date find this
                ' button.
                ReDim Preserve MBot(UBound(MBot) + 1)
                IBot.Add(UBound(MBot), Dia_Sel.Nombre)
                MBot(UBound(MBot)) = Dia_Sel
                Controls.Add(MBot(UBound(MBot)))
            End If
            ' On Sundays i is 7, 14 … 42 because the grid starts on Monday, so the labels are
            ' named CALSEM1 to CALSEM6. Each sits one button width plus 5 to the right of the
            ' Sunday column and 15 below the row top.
            If Dia.DayOfWeek = DayOfWeek.Sunday AndAlso Crear <> "N" Then
                Texto_Sem = New MiLabel
                Texto_Sem.Size = New Size(CInt(Resolu(Tax, "X", PantaOriginalX, PantaOriginalY, "CALENDARSIZE")), CInt(Resolu(Tay, "Y", PantaOriginalX, PantaOriginalY, "CALENDARSIZE")))
                Texto_Sem.Text = CStr(Dia.Day)
                Texto_Sem.Location = New Drawing.Point(CInt(Resolu(Tax + 5 + Pox + Tax * (Columna - 1), "X", PantaOriginalX, PantaOriginalY, "CALENDARLOCATION")), CInt(Resolu(CStr(Fila + 15), "Y", PantaOriginalX, PantaOriginalY, "CALENDARLOCATION")))
                Nombre = "CALSEM" & formato(i / 7, "0", 0)
                Texto_Sem.Nombre = Nombre
                Texto_Sem.Name = Texto_Sem.Nombre
                ' Overwrites the day number set above with the lowercase first three letters of
                ' the month name.
                Texto_Sem.Text = LCase(Mid(Nombre_Mes(CStr(Month(Dia))), 1, 3))
                ReDim Preserve MLbl(UBound(MLbl) + 1)
                ILbl.Add(UBound(MLbl), Texto_Sem.Nombre)
                MLbl(UBound(MLbl)) = Texto_Sem
                Controls.Add(MLbl(UBound(MLbl)))
            End If
            Dia = Dia.AddDays(1)
            ' Fila starts at Poy and moves down by Tay after each Sunday.
            If Dia.DayOfWeek = DayOfWeek.Monday Then
                Fila = CShort(Fila + Tay)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Relabels the existing 42 buttons from the grid of FechaAnt to the grid of FechaIni (both
    ''' moved back to Monday) without moving any control, and re-keys IBot under the new date names.
    ''' Direccion is 1 for a later range and -1 for an earlier one.
    ''' </summary>
    Private Sub Cambia_Calendario(FechaAnt As String, FechaIni As String, Direccion As Integer)
        Dim Dia As Date
        Dim Fecha_Nueva As Date
        Dim Nombre As String
        Dim NSemana As Short
        Dim IBAC As Short
        Dia = CDate(FechaAnt)
        Fecha_Nueva = CDate(FechaIni)
        Do While Fecha_Nueva.DayOfWeek <> DayOfWeek.Monday
            Fecha_Nueva = Fecha_Nueva.AddDays(-1)
        Loop
        Do While Dia.DayOfWeek <> DayOfWeek.Monday
            Dia = Dia.AddDays(-1)
        Loop
        Dim Inicio, Fin As Short
        ' The order avoids key collisions in IBot when the ranges overlap. Moving a week later and
        ' starting from the last cell, cell 41 frees its old key before cell 34 takes that date;
        ' going front to back, cell 0 would try to add a date still held by cell 7.
        If Direccion = 1 Then
            Dia = Dia.AddDays(41)
            Fecha_Nueva = Fecha_Nueva.AddDays(41)
            Inicio = 42
            Fin = 1
        Else
            Inicio = 1
            Fin = 42
        End If
        ' NSemana is the cell position (1–42), so Sundays fall on multiples of 7 and map to
        ' CALSEM1…CALSEM6, as in Dibuja_Calendario.
        For NSemana = Inicio To Fin Step -Direccion
            ' The MBot index stays the same; only the date key attached to it moves.
            IBAC = CShort(IBot(formato(Dia, "dd/mm/yyyy", 0)))
            IBot.Remove(formato(Dia, "dd/mm/yyyy", 0))
            IBot.Add(IBAC, formato(Fecha_Nueva, "dd/mm/yyyy", 0))
            MBot(IBAC).Text = CStr(Fecha_Nueva.Day)
            MBot(IBAC).Nombre = formato(Fecha_Nueva, "dd/mm/yyyy", 0)
            MBot(IBAC).Name = MBot(IBAC).Nombre
            ' Colours and stored appearance actions are not re-evaluated here; Dibuja_Calendario
            ' in "N" mode does that for buttons found by their new names.
            ToolTip1.SetToolTip(MBot(IBAC), formato(Fecha_Nueva, "dd/mm/yyyy", 0))
            If Fecha_Nueva.DayOfWeek = DayOfWeek.Sunday Then
                Nombre = "CALSEM" & formato(NSemana / 7, "0", 0)
                MLbl(ILbl(Nombre)).Text = LCase(Mid(Nombre_Mes(CStr(Month(Fecha_Nueva))), 1, 3))
            End If
            Dia = Dia.AddDays(-Direccion)
            Fecha_Nueva = Fecha_Nueva.AddDays(-Direccion)
        Next
    End Sub
#End Region

End Class
