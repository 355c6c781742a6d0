' Timer handler for the maintenance form that runs periodic work chosen by the current screen code
' in Pantalla, then checks the scheduled-task table DsTAR. It first flags idle edit forms, then
' runs Acciones_Temporizador, then the per-screen blocks (scale reads, counters, race clock and
' speaker, conveyor check), then one-shot startup actions, and finally each configured task whose
' date, weekday, time window and cadence allow it. Ejecutando_Tarea is the shared guard: it is
' raised around long or modal work, so ticks delivered through Application.DoEvents return at once
' instead of re-entering. Some screens end the tick early with Exit Sub, which also skips the
' scheduled tasks.
Imports CrystalDecisions.ReportSource
Imports CrystalDecisions.Shared
Imports CrystalDecisions.CrystalReports.Engine
Imports MailKit.Net.Smtp
Imports MimeKit
Imports System.IO.Ports
Imports System.Windows.Forms
Imports System.Drawing
Imports System.Drawing.Printing
Imports Meltavia.Mantenimiento
Imports Meltavia.Version7
Imports Meltavia.TIpys
Imports MimeKit.Text

Partial Public Class FR_MANT
    Inherits System.Windows.Forms.Form

#Region " Codigo generado por el Diseñador de Windows Forms "

    ''' <summary>
    ''' Returns immediately while a task or modal message holds Ejecutando_Tarea. The DoEvents calls
    ''' below can deliver further ticks, and this guard stops them from nesting.
    ''' </summary>
    Private Sub Reloj_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs)
        If Ejecutando_Tarea Then Exit Sub


        ' The idle-reminder logic below runs only when Version11(EstFrm) is true.
        If Version11(EstFrm) Then
            If False And Mensaje_Ayuda <> "" And iMensaje_Ayuda > 0 Then
                Dim iLen, iPas As Short
                iLen = 80
                iPas = 3
                If Len(Mensaje_Ayuda) > iLen Then
                    iMensaje_Ayuda = iMensaje_Ayuda + iPas
                    If iMensaje_Ayuda > Len(Mensaje_Ayuda) - iPas Then iMensaje_Ayuda = 1

                    Dim sTexto, sEspacios As String
                    sTexto = Mid(Mensaje_Ayuda, iMensaje_Ayuda, iLen)
                    sEspacios = ""
                    If Len(sTexto) < iLen - 10 Then
                        sEspacios = "   " & Mid(Mensaje_Ayuda, 1, iLen - Len(sTexto))
                    End If
                    Msg1.Text = "                         " & sTexto & sEspacios
                End If
            End If


            ' bCorrecto stays True only when the HER-GRA button exists and is enabled and the
            ' HER-MOD button exists and is disabled. A missing button on either side cancels the
            ' reminder.
            Dim bCorrecto As Boolean = True
            If Not Existe_Boton("HER-GRA") Then
                bCorrecto = False
            ElseIf Not Boton("HER-GRA").Enabled Then
                bCorrecto = False
            End If
            If Not Existe_Boton("HER-MOD") Then
                bCorrecto = False
            ElseIf Boton("HER-MOD").Enabled Then
                bCorrecto = False
            End If
            If bCorrecto Then
                ' The check uses the Minutes component of the span, not TotalMinutes. A 30-minute
                ' gap since Last_Hora_Actividad fires it.
                Dim ts1 As TimeSpan = DateTime.Now.Subtract(Last_Hora_Actividad)
                If ts1.Minutes >= 30 Then
                    ' Resetting the activity time here keeps the animation from repeating on every
                    ' tick once the threshold is passed.
                    Last_Hora_Actividad = DateTime.Now
                    Dim sTxt As String
                    ' Prefers the last focused text field and falls back to the last one typed
                    ' into.
                    sTxt = Ultimo_Txt
                    If sTxt = "" Then
                        sTxt = Last_Texto_Tecleado
                    End If
                    If Existe_Texto(sTxt) Then
                        ' Read-only fields are not animated, and the label is animated only if one
                        ' with the same key exists.
                        If Not Texto(sTxt).ReadOnly Then
                            If Existe_Label(sTxt) Then Animacion_Label(sTxt)
                            If Existe_Texto(sTxt) Then Animacion_Texto(sTxt)
                        End If
                    End If
                    ' Each of the cancel and save buttons is animated only if it exists and is
                    ' enabled.
                    If Existe_Boton("HER-CAN") Then
                        If Boton("HER-CAN").Enabled Then Animacion_Boton("HER-CAN")
                    End If
                    If Existe_Boton("HER-GRA") Then
                        If Boton("HER-GRA").Enabled Then Animacion_Boton("HER-GRA")
                    End If
                End If
            End If

        End If


        ' These actions run on every tick, whatever the screen.
        If Acciones_Temporizador <> "" Then
            Procesa_Acciones(Acciones_Temporizador)
        End If

        ' The guard is raised around the task-list function so nested ticks skip it. Exit Sub then
        ' ends the tick, so no other screen block or scheduled task runs on this screen.
        If Pantalla = "U-M_TAREAS" And Not Ejecutando_Tarea Then
            Ejecutando_Tarea = True
            Procesa_Funcion("(FUN-TARMARCHAS=)")
            Ejecutando_Tarea = False
            Exit Sub
        End If

        ' CONTADOR drives a cycle. When it is 1, the list is refreshed and the cursor jumps to the
        ' first line. Otherwise the cursor advances one line and wraps to the first line after the
        ' last.
        If Pantalla = "U-CPC-EST" Then
            If TextoText("CONTADOR") = 1 Then
                Boton("ACTUALIZ").PerformClick()
                Procesa_Funcion("(FUN-PRIMER-LIN=CPC)")
            Else
                ' The cursor is on the last row when CurrentRowIndex equals Rows.Count - 1.
                If Grid(Gi("CPC")).CurrentRowIndex = GridDs(Gi("CPC")).Tables(0).Rows.Count - 1 Then
                    Procesa_Funcion("(FUN-PRIMER-LIN=CPC)")
                Else
                    Procesa_Funcion("(FUN-PROXIM-LIN=CPC)")
                End If
            End If
            ' The text is incremented through VB's implicit string-to-number conversion. With
            ' MAXCONTA 10, the counter runs 1 to 9 and resets to 1 on reaching 10, so a refresh
            ' happens every 9 ticks.
            Texto("CONTADOR").Text = Texto("CONTADOR").Text + 1
            If TextoText("CONTADOR") = TextoText("MAXCONTA") Then Texto("CONTADOR").Text = 1
        End If

        If Pantalla = "U-PED-PREF" Then
            Procesa_Funcion("(FUN-ENFOCA-TXT=CODDPC)")
        End If
        If Pantalla = "U-CON-DOMI" Then
            Procesa_Funcion("(BOT-ACTUALIZA)")
        End If


        If Pantalla = "U-PRI-CPC" Then
            Procesa_Funcion("(FUN-ACTULISTAS=)")
        End If

        ' On the label-printing screens, the scale is read into PESOBRU.
        If Pantalla = "U-ETI-CPC" Or
            Pantalla = "U-ETI-CPC2" Or
            Pantalla = "U-ETI-CPC3" Or
            Pantalla = "U-ETI-CPC4" Or
            Pantalla = "U-ETI-DPC" Or Pantalla = "U-ETI-PESC" Then

            If Pantalla = "U-ETI-CPC4" AndAlso Traduce_Campos("@L-DPC-SPEART") = "P" AndAlso
            Valor(TextoText("PESOBRU")) <> 0 Then 'Para que la tarea de leer peso no actualice el peso en pesaje posterior
                ' Exit Sub here ends the whole tick, so the scheduled tasks are also skipped on
                ' this screen while a gross weight is present.
                Exit Sub
            End If

            ' The scale is read only on the first tab and only while LEERPESO is S. On a failed
            ' read, PESOBRU keeps its previous value.
            If Tab_Act() = 0 And Texto("LEERPESO").Text = "S" Then
                Dim dPeso As Double
                Dim bOk As Boolean
                Dim sMens_Error As String = ""

                Get_Peso(dPeso, bOk, sMens_Error, "N", Me.IdPantalla)
                If bOk Then
                    Texto("PESOBRU").Text = dPeso
                End If

                If Pantalla = "U-ETI-DPC" And (Glo_Usu = "101" Or Glo_Usu = "102" Or Glo_Usu = "103") Then 'Pesaje pesos grandes
                    Dim ts1 As TimeSpan = DateTime.Now.Subtract(Last_Hora_Actividad)
                    ' Seconds is the 0–59 component of the idle span. The label shows a running
                    ' count after 5 seconds, and at 20 seconds or more ACEPTAR is pressed
                    ' automatically, but only while the DPC grid has no table or no rows.
                    If ts1.Seconds < 5 Then
                        Procesa_Acciones("(FUN-TEXTOLABEL=TEXTO|PESAJE PESOS GRANDES)")
                    Else
                        Procesa_Acciones("(FUN-TEXTOLABEL=TEXTO|PESAJE PESOS GRANDES " & ts1.Seconds & ")")
                    End If
                    If ts1.Seconds >= 20 Then
                        If GridDs(Gi("DPC")).Tables.Count = 0 Then
                            Procesa_Acciones("(FUN-EJECUTABOT=ACEPTAR)")
                        ElseIf GridDs(Gi("DPC")).Tables(0).Rows.Count = 0 Then
                            Procesa_Acciones("(FUN-EJECUTABOT=ACEPTAR)")
                        End If
                    End If
                End If
            End If
        End If


        ' Automatic weighing uses two flags kept across ticks. DebePasarPorCero blocks a new
        ' weighing until the scale reads zero or less. PesoEstable allows the net weight to be
        ' written and the actions to run.
        If Pantalla = "U-PED-PES" Then
            Dim bOk As Boolean
            If TextoText("AUTOMATICO") = "S" Then
                Dim dPeso As Double = 0
                ' The weight is read only when this setting is K. Otherwise bOk keeps its default
                ' False, and the tick stops at the next check with "Leyendo peso...".
                If Traduce_Campos("@L-DPCPEN-KOUDPC") = "K" Then
                    ' Chooses the alternative reader only when ParPesaje is not "1", the company
                    ' flag is set, and neither development flag is on. All other cases use
                    ' Get_Peso.
                    If ParPesaje <> "1" And Empresa("LORDATEC") And Not Glo_Desarrollo And Not Glo_DesarrolloBraletro Then
                        Get_Peso_Lordatec(dPeso, bOk, "", "N", Me.IdPantalla)
                    Else
                        Dim sMens_Error As String = ""
                        Get_Peso(dPeso, bOk, sMens_Error, "N", Me.IdPantalla)
                    End If
                End If
                ' A reading of zero or less clears the latch. For example, after 12.5 kg is
                ' weighed, later readings of 12.5 show the must-pass-through-zero message, a
                ' reading of 0 unlocks, and the next reading of 8 is accepted.
                If Not bOk Then
                    Msg1.Text = "Leyendo peso... " & Now.Second
                    Exit Sub
                ElseIf DebePasarPorCero AndAlso dPeso <= 0 Then
                    DebePasarPorCero = False
                End If
                If DebePasarPorCero Then
                    PesoEstable = False
                    Msg1.Text = "*** DEBE PASAR POR PESO 0 *** " & Now.Second
                ElseIf dPeso <> 0 Then
                    Msg1.Text = "Peso:" & dPeso & " *** PESO ESTABLE ***"
                Else
                    Msg1.Text = "Peso cero"
                End If
                ' PesoEstable is cleared only in the latched branch above. A later zero reading
                ' does not reset it.
                If dPeso > 0 And Not DebePasarPorCero Then PesoEstable = True
                If PesoEstable Then 'Realiza Pesaje automatico
                    ' The net weight subtracts TARA when it is filled in. For example, 25.4 with a
                    ' tare of 0.4 gives 25.
                    If Not Nada(TextoText("TARA"), True) Then
                        Texto("PESDPC").Text = dPeso - Valor(TextoText("TARA"))
                    Else
                        Texto("PESDPC").Text = dPeso
                    End If
                End If
                ' In fixed-lot mode, the lot code is copied into EANAUT and EANAUT's Acm actions
                ' run as if the code had been scanned. Setting DebePasarPorCero first stops the
                ' same load from being weighed again on the next tick.
                If PesoEstable And TextoText("EANAUT") = "" And TextoText("LOTEFIJO") <> "" And Valor(TextoText("PESDPC")) > 0 Then
                    'Verificar si esta correctora esta trabajando con lote fijo y ejecutar acciones de alta de albaran
                    DebePasarPorCero = True
                    Texto("PESOULT").Text = TextoText("PESDPC")
                    Texto("EANAUT").Text = Texto("LOTEFIJO").Text
                    Procesa_Acciones(Texto("EANAUT").Acm)
                    Texto("EANAUT").Focus()
                End If

                ' With a scanned code and no fixed lot, the actions run once the time since the
                ' last activity passes the check below. The latch is set again before they run.
                If PesoEstable And TextoText("EANAUT") <> "" And TextoText("LOTEFIJO") = "" And Valor(TextoText("PESDPC")) > 0 Then
                    'Hay que ejecutar las acciones de manera automatica
                    Dim ts1 As TimeSpan = DateTime.Now.Subtract(Last_Hora_Actividad)
                    ' The check tests the Seconds and Milliseconds components separately. A gap of
                    ' 0.6 s passes through Milliseconds 600, and a gap of 0.3 s does not.
                    If ts1.Seconds >= 1 Or ts1.Milliseconds >= 500 Then
                        DebePasarPorCero = True
                        Texto("PESOULT").Text = TextoText("PESDPC")
                        Procesa_Acciones(Texto("EANAUT").Acm)
                    End If
                End If
            ElseIf ParPesaje <> "" And TextoText("KOUART") = "K" Then 'terminado texto para leer peso para peso por kg
                ' The same company-flag choice of reader applies here, without the
                ' development-flag check. Each read result is written to the debug log through
                ' Depura.
                If ParPesaje <> "1" And Empresa("LORDATEC") Then
                    Dim dPeso As Double
                    Dim sMens_Error As String = ""
                    If Not Glo_PesoManual Then
                        Get_Peso_Lordatec(dPeso, bOk, "", "N", Me.IdPantalla)
                        If bOk Then
                            Depura("Peso = " & dPeso)
                        Else
                            Depura("Peso = error")
                        End If
                        If bOk Then
                            If Not Nada(TextoText("TARA"), True) Then
                                Texto("PESDPC").Text = dPeso - Valor(TextoText("TARA"))
                            Else
                                Texto("PESDPC").Text = dPeso
                            End If
                        End If
                    End If
                Else
                    Dim dPeso As Double
                    Dim sMens_Error As String = ""
                    If Not Glo_PesoManual Then
                        Get_Peso(dPeso, bOk, sMens_Error, "N", Me.IdPantalla)
                        If bOk Then
                            If Not Nada(TextoText("TARA"), True) Then
                                Texto("PESDPC").Text = dPeso - Valor(TextoText("TARA"))
                            Else
                                Texto("PESDPC").Text = dPeso
                            End If
                        End If
                    End If
                End If
            End If
        End If 'Fin Pantalla = U-PED-PES

        ' The pallet screen reads the scale into PESO, net of TARA, unless manual weight entry is
        ' on. The reader choice matches the per-kg branch above.
        If Pantalla = "U-JAM-PAL" AndAlso ParPesaje <> "" Then 'Hay que leer el peso
            Dim bOk As Boolean
            If Not Glo_PesoManual Then
                Dim dPeso As Double
                Dim sMens_Error As String = ""
                If ParPesaje <> "1" And Empresa("LORDATEC") Then
                    Get_Peso_Lordatec(dPeso, bOk, "", "N", Me.IdPantalla)
                Else
                    Get_Peso(dPeso, bOk, sMens_Error, "N", Me.IdPantalla)
                End If

                If bOk Then
                    If Not Nada(TextoText("TARA"), True) Then
                        Texto("PESO").Text = dPeso - Valor(TextoText("TARA"))
                    Else
                        Texto("PESO").Text = dPeso
                    End If
                End If
            End If
        End If

        ' While LEERPESO is S, each successful read goes into PESBAL on screen.
        If Pantalla = "U-PESBAL" Then 'Hay que leer el peso
            Dim bOk As Boolean
            If Texto("LEERPESO").Text = "S" Then
                Dim dPeso As Double
                Dim sMens_Error As String = ""
                Get_Peso(dPeso, bOk, sMens_Error, "N", Me.IdPantalla)
                If bOk Then
                    Texto("PESBAL").Text = dPeso
                    ' When Par("PESAJEBAL") names a record, the weight is also stored in BAL for
                    ' that code. Single quotes in the code are doubled for the SQL literal, and
                    ' Valor_Str formats the number.
                    If Par("PESAJEBAL") <> "" Then
                        Datos.Sql("UPDATE BAL SET PESBAL = " & Valor_Str(dPeso) & " WHERE CODBAL = '" & Replace(Par("PESAJEBAL"), "'", "''") & "'")
                    End If
                End If
            End If
        End If

        ' The PESAR button is hidden because the weight is read automatically on every tick while
        ' LEERPESO is S. The reader is chosen by a company flag.
        If Pantalla = "U-PES-TAC" Then 'Hay que leer el peso
            Dim bOk As Boolean
            If Texto("LEERPESO").Text = "S" Then
                Dim dPeso As Double
                Dim sMens_Error As String = ""
                Boton("PESAR").Visible = False
                If Empresa("CYDAREL") Then
                    Get_Peso_Cydarel(dPeso, bOk, sMens_Error, "N")
                Else
                    Get_Peso(dPeso, bOk, sMens_Error, "N", Me.IdPantalla)
                End If
                If bOk Then
                    Texto("PESOACT").Text = dPeso
                End If
            End If
        End If

        '*********************************************************************************************************
        'Si pantalla es U-IMPETI y LEEPESO = S leemos el PESO
        '*********************************************************************************************************
        If Pantalla = "U-IMPETI" Then
            ' After BOT-LEEPESO runs, PESOOK follows PESO: it turns N when the weight is zero and
            ' S when it is not.
            If TextoText("LEEPESO") = "S" Then
                Procesa_Funcion("(BOT-LEEPESO)")
                If TextoText("PESOOK") = "S" And Valor(TextoText("PESO")) = 0 Then
                    Texto("PESOOK").Text = "N"
                End If
                If TextoText("PESOOK") = "N" And Valor(TextoText("PESO")) <> 0 Then Texto("PESOOK").Text = "S"
            End If
        End If


        ' On every tick, the clock-in screen reloads the time from Dato_Especial("!HORAPUN") and
        ' today's date. It locks both fields, hides the time-adjust buttons, and runs the clock-in
        ' check.
        If Pantalla = "U-PIST-CLU" Then
            Texto("HORA").Text = Dato_Especial("!HORAPUN")
            Texto("FECHA").Text = Today()
            Texto("HORA").ReadOnly = True
            Texto("FECHA").ReadOnly = True
            Boton("HORAMEN").Visible = False
            Boton("HORAMAS").Visible = False
            Procesa_Acciones("(FUN-FICHAR-VER=)")
            Application.DoEvents()
        End If
        If Pantalla = "PRIN-TPV" And Empresa("ALVADEX") Then
            Dim ds1 As DataSet = Datos.Sel("SELECT CODART FROM ART WHERE CODART = '-'", "", "", False)
        End If

        ' CONTADOR counts ticks down. Starting from 3, the check runs at 2 and 1, and at 0 HER-SAL
        ' is clicked to leave the screen.
        If Pantalla = "U-TAC-CLU" Then
            Texto("CONTADOR").Text = Valor(Texto("CONTADOR").Text) - 1
            If Valor(Texto("CONTADOR").Text) <= 0 Then
                Boton("HER-SAL").PerformClick()
            Else
                Procesa_Funcion("(FUN-FICHAR-CLU=)")
            End If
        End If

        If Pantalla = "U-M_CRONO" AndAlso Par("0INICIO") <> "0" Then
            ' Par("0INICIO") is read as hh:mm:ss from character positions 1, 4 and 7 and placed on
            ' today's date. For example, "09:30:00" becomes today at 09:30:00.
            Dim dHora As Date = New Date(Date.Now.Year, Date.Now.Month, Date.Now.Day, CInt(Mid(Par("0INICIO"), 1, 2)), CInt(Mid(Par("0INICIO"), 4, 2)), CInt(Mid(Par("0INICIO"), 7, 2)))
            Dim ts As TimeSpan = Now.Subtract(dHora)
            Dim iDias, iHoras, iMinutos, iSegundos As Integer
            iDias = ts.Days
            iHoras = ts.Hours
            iMinutos = ts.Minutes
            iSegundos = ts.Seconds
            ' Days are left out. At 10:45:15 with a start of 09:30:00, the span is 1:15:15, which
            ' gives 4515 seconds.
            Dim iSegundos_Total As Integer = iHoras * 3600 + iMinutos * 60 + iSegundos
            ' On ticks whose seconds component is a multiple of 5, the classification for the
            ' MARCHA on screen is queried. Only rows with POSM_CLA of zero or more count.
            If (iSegundos Mod 5) = 0 Then
                Dim ds1 As DataSet = Datos.Sel("SELECT MAX(POSM_CLA) AS PUESTO, COUNT(*) AS TOTAL FROM M_CLA WHERE MARM_CLA = '" & Replace(TextoText("MARCHA"), "'", "''") & "' AND POSM_CLA >= 0")
                If ds1.Tables(0).Rows.Count > 0 Then
                    Texto("PUESTO").Text = Valor(ds1.Tables(0).Rows(0)("PUESTO"))
                    ' FALTAN is the row count minus the highest position. With 120 rows and a top
                    ' position of 45, it shows 75.
                    Texto("FALTAN").Text = Valor(ds1.Tables(0).Rows(0)("TOTAL")) - Valor(ds1.Tables(0).Rows(0)("PUESTO"))

                    ' Any 0SPEAKER value other than N queues announcements into the SPEAKER grid.
                    If Par("0SPEAKER") <> "N" Then
                        Dim sCadena As String = ""
                        If (iSegundos_Total Mod 60) = 0 And Valor(Texto("PUESTO").Text) <> 0 Then
                            Dim bSpeaker_Hay_Animales As Boolean = False
                            For s As Short = 1 To GridDs(Gi("SPEAKER")).Tables(0).Rows.Count - 1
                                If GridDs(Gi("SPEAKER")).Tables(0).Rows(s)(0) <> "" Then
                                    bSpeaker_Hay_Animales = True
                                End If
                            Next
                        End If
                        If sCadena <> "" Then
                            Inserta_Linea(Gi("SPEAKER"))
                            GridDs(Gi("SPEAKER")).Tables(0).Rows(GridDs(Gi("SPEAKER")).Tables(0).Rows.Count - 1)(0) = sCadena
                        End If
                        ' Selects the classified runners of both marchas named by the SQL function
                        ' FN_PAR. Only rows with a positive position and not yet announced
                        ' (SPEM_CLA other than S) are taken, in position order.
                        ds1 = Datos.Sel("SELECT CORM_CLA, NOMM_COR, CLUXM_COR, POBM_COR, POSM_CLA, CATM_CLA, DORM_CLA, MARM_CLA FROM M_CLA INNER JOIN M_COR ON CORM_CLA = CODM_COR " &
                                  "WHERE MARM_CLA IN (DBO.FN_PAR('0MARCHA'),DBO.FN_PAR('0MARCHA2')) AND POSM_CLA > 0 AND SPEM_CLA <> 'S' ORDER BY POSM_CLA")
                        Dim dr As DataRow
                        For Each dr In ds1.Tables(0).Rows
                            ' While the M_CLA grid has fewer than 3×NUMCAT rows (12 when NUMCAT is
                            ' 4) and the mode is not P, an age-category place of 1 to 3 queues a
                            ' "0at_N_" phrase. The category is appended without spaces, ahead of
                            ' the runner's entry.
                            If Par("0SPEAKER") <> "P" AndAlso GridDs(Gi("M_CLA")).Tables(0).Rows.Count < 3 * Valor(TextoText("NUMCAT")) Then
                                Dim ds2 As DataSet = Datos.Sel("SELECT DBO.FN_POSICION_EDAD(" & dr("CORM_CLA") & ",'" & dr("MARM_CLA") & "')")
                                If ds2.Tables(0).Rows(0)(0) >= 1 And ds2.Tables(0).Rows(0)(0) <= 3 Then
                                    sCadena = ""
                                    If ds2.Tables(0).Rows(0)(0) = 1 Then
                                        sCadena = "0at_1_" & Replace(Cadena(dr("CATM_CLA")), " ", "")
                                    End If
                                    If ds2.Tables(0).Rows(0)(0) = 2 Then
                                        sCadena = "0at_2_" & Replace(Cadena(dr("CATM_CLA")), " ", "")
                                    End If
                                    If ds2.Tables(0).Rows(0)(0) = 3 Then
                                        sCadena = "0at_3_" & Replace(Cadena(dr("CATM_CLA")), " ", "")
                                    End If
                                    Inserta_Linea(Gi("SPEAKER"))
                                    GridDs(Gi("SPEAKER")).Tables(0).Rows(GridDs(Gi("SPEAKER")).Tables(0).Rows.Count - 1)(0) = sCadena
                                End If
                            End If
                            If Par("0SPEAKER") = "P" Then
                                sCadena = ""
                            Else
                                sCadena = "/*" & Cadena(dr("NOMM_COR")) & "*/"
                            End If
                            ' Positions above 99 are split into hundreds and remainder. For
                            ' example, 245 gives " 0pos 0_x200 0_45", 300 gives " 0pos 0_x300",
                            ' and 45 gives " 0pos 0_45".
                            Dim iPos_Grande As Integer
                            If dr("POSM_CLA") > 99 Then
                                iPos_Grande = Int(dr("POSM_CLA") / 100) * 100
                                If dr("POSM_CLA") Mod 100 = 0 Then
                                    sCadena = sCadena & " 0pos 0_x" & iPos_Grande
                                Else
                                    sCadena = sCadena & " 0pos 0_x" & iPos_Grande & " 0_" & dr("POSM_CLA") Mod 100
                                End If
                            Else
                                sCadena = sCadena & " 0pos 0_" & Cadena(dr("POSM_CLA"))
                            End If
                            Inserta_Linea(Gi("SPEAKER"))
                            GridDs(Gi("SPEAKER")).Tables(0).Rows(GridDs(Gi("SPEAKER")).Tables(0).Rows.Count - 1)(0) = sCadena
                            ' Marking the row with SPEM_CLA S keeps the next 5-second query from
                            ' announcing the same runner again.
                            Datos.Sql("UPDATE M_CLA SET SPEM_CLA = 'S' WHERE DORM_CLA = " & dr("DORM_CLA") & " AND MARM_CLA = '" & dr("MARM_CLA") & "'")
                        Next

                        Dim rows() As DataRow = GridDs(Gi("SPEAKER")).Tables(0).Select("TEXTO=''")
                        For i As Short = 1 To UBound(rows)
                            GridDs(Gi("SPEAKER")).Tables(0).Rows.Remove(rows(i))
                        Next
                    End If

                    ' Queued phrases from row 1 onward are lowercased and passed through
                    ' Traduce_Campos, then played. Each one is blanked afterwards so it is not
                    ' played again.
                    If Par("0SPEAKER") <> "N" Then 'Reproducimos
                        Dim sCadena As String
                        For i As Short = 1 To GridDs(Gi("SPEAKER")).Tables(0).Rows.Count - 1
                            sCadena = Traduce_Campos(LCase(GridDs(Gi("SPEAKER")).Tables(0).Rows(i)(0)))
                            Reproducir_Palabras_Marchas(sCadena)
                            GridDs(Gi("SPEAKER")).Tables(0).Rows(i)(0) = ""
                        Next
                    End If
                End If
            End If

            ' Once a minute, at seconds component 0, the classification grid is refreshed, but
            ' only while it holds fewer than 3×NUMCAT rows and a position exists.
            If (iSegundos Mod 60) = 0 AndAlso GridDs(Gi("M_CLA")).Tables(0).Rows.Count < 3 * Valor(TextoText("NUMCAT")) AndAlso Valor(Texto("PUESTO").Text) <> 0 Then
                Actualiza_Grid(Gi("M_CLA"))
            End If
            ' In display mode A, the info fields are shown at seconds that are multiples of 10 and
            ' the grid at multiples of 20. At 0, 20 and 40 both blocks run and the grid block
            ' comes second, so it wins. For example, second 10 shows the info, 20 the grid, and 30
            ' the info again.
            If (iSegundos Mod 10) = 0 And TextoText("SELEC") = "A" Then
                Texto("TIEMPO").Visible = True
                Texto("PUESTO").Visible = True
                Texto("FALTAN").Visible = True
                Texto("MARCHA").Visible = True
                Texto("INICIO").Visible = True
                Texto("HORA").Visible = True
                Label("PUESTO").Visible = True
                Label("FALTAN").Visible = True
                Label("INICIO").Visible = True
                Label("HORA").Visible = True
                Label("PUBLI").Visible = True
                Label("PUBLI1").Visible = True
                Grid(Gi("M_CLA")).Visible = False
                Texto("HORA").Focus()
            End If
            If (iSegundos Mod 20) = 0 And TextoText("SELEC") = "A" Then
                Texto("TIEMPO").Visible = False
                Texto("PUESTO").Visible = False
                Texto("FALTAN").Visible = False
                Texto("MARCHA").Visible = False
                Texto("INICIO").Visible = False
                Texto("HORA").Visible = False
                Label("PUESTO").Visible = False
                Label("FALTAN").Visible = False
                Label("INICIO").Visible = False
                Label("HORA").Visible = False
                Label("PUBLI").Visible = False
                Label("PUBLI1").Visible = False
                Grid(Gi("M_CLA")).Visible = True
                Grid(Gi("M_CLA")).Focus()
            End If
            ' Hours are not zero-padded and days are dropped, so a 1:05:07 span shows as
            ' "1:05:07".
            Texto("TIEMPO").Text = iHoras & ":" & Format(iMinutos, "00") & ":" & Format(iSegundos, "00")
            Texto("HORA").Text = Now.ToLongTimeString
            ' A one-digit hour such as "9:05:07" is padded to "09:05:07".
            If Len(Texto("HORA").Text) < 8 Then Texto("HORA").Text = "0" & Texto("HORA").Text
            Texto("INICIO").Text = Par("0INICIO")
            ' The race-clock screen ends every tick here, so the startup actions and scheduled
            ' tasks never run on it.
            Exit Sub
        End If

        ' Ejecutando_Acciones_Reloj keeps a tick delivered during this work from starting the box
        ' check again. The list is then refreshed through the ACTUALIZAR button.
        If Pantalla = "U-CINTA" And Not Ejecutando_Acciones_Reloj Then 'Revisa si sacaron cajas y las pasamos a albaran
            Ejecutando_Acciones_Reloj = True
            RevisaSalidasCajas_CINCAJ_AlbaranaPedidos(Me.IdPantalla)
            Procesa_Funcion("(FUN-EJECUTABOT=ACTUALIZAR)")
            Ejecutando_Acciones_Reloj = False
        End If

        ' This applies to every screen whose code starts with U-BALPC.
        If Mid(Pantalla, 1, 7) = "U-BALPC" Then 'Publicidad general de la balanza
            Muestra_Publi_BalanzaPc_General()

        End If

        ' These global actions run once on the main screen while focus management is on. Unlike
        ' the startup actions below, they are cleared after running.
        If Pantalla = "PRINCIPAL" And Glo_GestionFoco AndAlso Glo_AccionesTemporizador <> "" Then
            Procesa_Acciones(Glo_AccionesTemporizador)
            Glo_AccionesTemporizador = ""
        End If

        If Glo_Primeras_Tareas <> "" Then
            ' The title is painted before the startup actions run. Those actions are cleared before
            ' they run, so they run only once.
            Dim sPrimeras_Tareas As String = Glo_Primeras_Tareas
            Glo_Primeras_Tareas = ""
            Me.Text = "(" & Glo_Catalogo & " - " & Glo_Usu & ")" & " > " & "Ejecutando Tareas " & sPrimeras_Tareas & "   Iniciada: " & (Today & " " & Replace(formato(MiHora(), "00.00"), ",", ":")) & "   " & "Meltavia"
            Application.DoEvents()
            ' The actions run through Forms(1).Panta rather than through this form.
            Forms(1).Panta.Procesa_Acciones(sPrimeras_Tareas)
        End If
        ' Each CFGTAR row is checked in turn. bSale starts True and each failed check (date range,
        ' weekday, time window, once-a-day repeat, cadence, day of month) sets it False. Only a
        ' row still True at the end runs.
        If DsTAR.Tables(0).Rows.Count > 0 Then
            Dim dr As DataRow, sFeHoy As String, dFehoy As Date
            sFeHoy = Today
            ' Today goes through a string and back to a Date. If that conversion fails, the tick
            ' ends without checking any task.
            If IsDate(sFeHoy) Then dFehoy = CDate(sFeHoy) Else Exit Sub
            For Each dr In DsTAR.Tables(0).Rows
                QuitarNulos(dr)
                Dim bSale, bNOEjecutar As Boolean
                bNOEjecutar = False
                ' A row with an invalid start or end date shows a warning and is skipped. The
                ' guard is held during the modal box so ticks pumped meanwhile return at once.
                If Not IsDate(dr("FEICFGTAR")) Or Not IsDate(dr("FEFCFGTAR")) Then
                    Ejecutando_Tarea = True
                    MsgBox("AVISO: Tarea " & Trim(dr("NOMCFGTAR")) & " fecha inicial y final incorrectas")
                    Ejecutando_Tarea = False
                    bNOEjecutar = True
                End If

                If bNOEjecutar = False Then

                    bSale = True
                    ' Both sides are formatted as yyyymmdd, so string comparison matches date
                    ' order.
                    If formato(Mk_Fec(dFehoy), "yyyymmdd") < formato(Mk_Fec(dr("FEICFGTAR")), "yyyymmdd") Or
                    formato(Mk_Fec(dFehoy), "yyyymmdd") > formato(Mk_Fec(dr("FEFCFGTAR")), "yyyymmdd") Then
                        bSale = False
                    End If

                    If bSale Then
                        ' SEMCFGTAR of "0" or "T" allows any weekday. Any other value must match
                        ' Dia_Semana_Letra for today.
                        If dr("SEMCFGTAR") <> "0" And dr("SEMCFGTAR") <> "T" Then
                            If dr("SEMCFGTAR") <> Dia_Semana_Letra(Today) Then
                                bSale = False
                            End If
                        End If
                    End If

                    ' The clock is encoded as hours plus minutes/100 plus seconds/10000, so
                    ' 14:35:20 becomes 14.352. HULCFGTAR is stored in the same encoding when a run
                    ' is recorded.
                    Dim dAhora As Double = Now.Hour + Now.Minute / 100 + Now.Second / 10000
                    Dim dSeg_Ahora As Double = Segundos(dAhora)
                    Dim dSeg_Ultima_Ejecucion As Double = Segundos(dr("HULCFGTAR"))
                    ' CADCFGTAR is divided by 100 before Segundos, so it is read in the same
                    ' encoding as the clock values.
                    Dim dSeg_Cadencia As Double = Segundos(dr("CADCFGTAR") / 100) 'En segundos

                    If bSale Then
                        ' DEJAR PARA NO EJECUTAR FUERA DE LA FRANJA HORARIA
                        If MiHora() < dr("HINCFGTAR") Or MiHora() > dr("HFICFGTAR") Then
                            bSale = False
                        End If
                        'PARA EJECUTAR UNA VEZ AL DIA HAY QUE INDICAR CADENCIA CERO Y HORA DE INICIO Y FIN IGUALES
                        If bSale And dr("CADCFGTAR") = 0 Then
                            ' A once-a-day task already run today is skipped for 60 seconds after
                            ' its recorded time. This stops it from repeating while the clock
                            ' stays inside its equal start and end hour.
                            If IsDate(dr("FULCFGTAR")) AndAlso (dr("FULCFGTAR") = dFehoy And (Segundos(dAhora) - dSeg_Ultima_Ejecucion <= 60)) Then
                                bSale = False
                            End If
                        End If
                    End If

                    If bSale Then
                        'CUANTOS MINUTOS FALTAN PARA SU SIGUIENTE EJECUCION
                        Dim dMins_Faltan As Double
                        ' Minutes left equal the cadence minus the elapsed time, in seconds,
                        ' divided by 60. The fraction is then turned into seconds/100, so 7.5
                        ' minutes becomes 7.30 and is shown as 07:30.
                        dMins_Faltan = (dSeg_Cadencia - (dSeg_Ahora - dSeg_Ultima_Ejecucion)) / 60
                        dMins_Faltan = Int(dMins_Faltan) + 60 * (dMins_Faltan - Int(dMins_Faltan)) / 100
                        ' The soonest pending task is kept in Proxima_Tarea, and the title is
                        ' repainted with the guard raised.
                        If dMins_Faltan < Minutos_Faltan_Tarea Or Minutos_Faltan_Tarea = 0 Then
                            Minutos_Faltan_Tarea = dMins_Faltan
                            Proxima_Tarea = dr("NOMCFGTAR")
                            Ejecutando_Tarea = True
                            Titulo_Pantalla()
                            Application.DoEvents()
                            Ejecutando_Tarea = False
                        End If
                        ' A task is not due while its cadence has not elapsed since the last run.
                        ' If the last-run date is not today, it becomes due again, so the first
                        ' eligible tick of a new day runs it regardless of cadence.
                        If (dSeg_Ahora - dSeg_Ultima_Ejecucion) < dSeg_Cadencia Then bSale = False
                        'VER SI HAY QUE EJECUARLA HOY
                        If IsDate(dr("FULCFGTAR")) AndAlso dr("FULCFGTAR") <> Today Then
                            bSale = True
                        End If
                    End If

                    If bSale Then
                        ' A nonzero DIACFGTAR limits the task to that day of the month.
                        If dr("DIACFGTAR") <> 0 And dr("DIACFGTAR") <> Today().Day Then
                            bSale = False
                        End If
                    End If

                    If bSale Then
                        ' Only one task runs at a time. If another task already holds the guard,
                        ' the attempt is only logged through Controla_Braletro.
                        If Not Ejecutando_Tarea Then
                            Check_UltUsu()

                            Ejecutando_Tarea = True
                            Tarea_Actual = dr("NOMCFGTAR")
                            ' Running the task that was shown as next clears the countdown.
                            If Tarea_Actual = Proxima_Tarea Then
                                Minutos_Faltan_Tarea = 0
                                Proxima_Tarea = ""
                            End If

                            Me.Text = "(" & Glo_Catalogo & " - " & Glo_Usu & ")" & " > " & "Ejecutando Tarea " & Tarea_Actual & "   Iniciada: " & (Today & " " & Replace(formato(MiHora(), "00.00"), ",", ":")) & "   " & "Meltavia"

                            Msg2.Text = "  Próxima Tarea   " & Proxima_Tarea & "  en  " & Replace(formato(Minutos_Faltan_Tarea, "00.00"), ",", ":") & "  " & Format(Now.Second, "00") & "(act)"

                            Application.DoEvents()

                            ' Start and finish are logged only for once-a-day tasks and for
                            ' cadences above 10, so frequent tasks do not flood the log.
                            If dr("CADCFGTAR") = 0 Or dr("CADCFGTAR") > 10 Then Controla_Braletro("Tareas. Inicia tarea " & Tarea_Actual)
                            Dim sAcciones As String
                            sAcciones = dr("ACCCFGTAR")
                            ' The text FULCFGTAR inside the action string is replaced by the
                            ' last-run date, unless the actions contain their own SELECT of that
                            ' column. A task with no previous run gets this moment minus one day.
                            If IsDate(dr("FULCFGTAR")) Then
                                If InStr(sAcciones, "SELECT FULCFGTAR FROM") = 0 Then
                                    sAcciones = Replace(sAcciones, "FULCFGTAR", dr("FULCFGTAR"))
                                End If
                            Else
                                sAcciones = Replace(sAcciones, "FULCFGTAR", Now.AddDays(-1))
                            End If
                            Procesa_Acciones(sAcciones)
                            ' Unless the actions leave Comm_Par5 set to "TAREA NO REALIZADA", the
                            ' run is recorded with today's date, the encoded time and an
                            ' incremented counter. Only those three columns are written.
                            If Comm_Par5 <> "TAREA NO REALIZADA" Then
                                dr("FULCFGTAR") = Today
                                dr("HULCFGTAR") = (Now.Hour + Now.Minute / 100 + Now.Second / 10000)
                                dr("CONCFGTAR") = dr("CONCFGTAR") + 1
                                Datos.Graba("CFGTAR", dr, "S", "",,, "FULCFGTAR,HULCFGTAR,CONCFGTAR")
                            End If
                            'OBTENEMOS DATOS PARA DAR MEJOR ASISTENCIA TÉCNICA EN CASO DE BLOQUEO POR REGISTROS
                            If Tarea_Actual <> "BRALETRO-TAR" Then
                                ' The named task in the condition is left out of these statistics
                                ' and does not clear the next-task countdown.
                                Ultima_Hora_Tarea = MiHora()
                                Ultima_Fecha_Tarea = Today()
                                Ultima_Tarea = Tarea_Actual
                                Num_Tareas = Num_Tareas + 1
                                Minutos_Faltan_Tarea = 0
                                Proxima_Tarea = ""
                            End If
                            Titulo_Pantalla()
                            Application.DoEvents()
                            Ejecutando_Tarea = False
                            If dr("CADCFGTAR") = 0 Or dr("CADCFGTAR") > 10 Then Controla_Braletro("Tareas. Finaliza tarea " & Tarea_Actual)

                        Else
                            Controla_Braletro("Tareas. Intenta ejecutar tarea " & dr("NOMCFGTAR") & " mientras hacía " & Tarea_Actual)
                        End If
                    Else
                        ' For rows that are not due, only the two seconds digits before "(act)"
                        ' are rewritten and the rest of Msg2 is kept. If the marker is absent or
                        ' too near the start, the waiting text is written instead.
                        Dim iPasa As Short
                        iPasa = InStr(Msg2.Text, "(act)")
                        If iPasa > 4 Then
                            Msg2.Text = Mid(Msg2.Text, 1, iPasa - 3) & Format(Now.Second, "00") & "(act)"
                        Else
                            Msg2.Text = "  En espera.... " & Format(Now.Second, "00") & "(act)"
                        End If
                        Application.DoEvents()
                    End If
                End If
            Next
        End If
    End Sub

#End Region

End Class
