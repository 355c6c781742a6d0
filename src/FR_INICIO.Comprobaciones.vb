' Runs a series of start-up checks for the company being opened and reports what it finds through
' message boxes. When SII sending is enabled, it looks for issued and received invoices still
' unsent eight or more days later and lists them, or gives a short warning above 100. It then
' resets blank SII flags on received invoices and counts the ones left in an error state. Outside
' development runs, it compares the modification stamps of the installed executable and a
' downloaded copy, and on consent launches an update batch and ends the process. For interactive
' users it then reminds about overdue recalculations logged in CTS and about a high share of
' negative stock rows.
Option Strict Off
Option Explicit On

Partial Public Class FR_INICIO
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Returns nothing. Its only effects are dialogs, one UPDATE on CAS and, on an accepted update,
    ''' a launched batch followed by End.
    ''' </summary>
    Private Sub Comprobaciones()

        ' While Iniciando7 is set, no query or dialog in this method runs.
        If Iniciando7 Then Exit Sub

        ' Aviso is only built in the stock-recalculation block, which the negative-stock message
        ' below reuses. If that block is skipped, the negative-stock message shows just its first
        ' sentence.
        Dim Aviso As String = ""
        Dim LA_SII_ERRORES As String = ""
        ' VB's And does not short-circuit, so all four parameter and user tests are evaluated. All
        ' of them must hold for any SII check to run: SIISN is "S", the company is not SOFYSQL,
        ' the user does not start with TAREAS, and SIIMSG is not "N".
        If Par("SIISN") = "S" And Not Empresa("SOFYSQL") And Mid(Glo_Usu, 1, 6) <> "TAREAS" And Par("SIIMSG") <> "N" Then
            ' Selects issued invoices (TIPCFC '0') on or after a fixed cutoff that are at least 8
            ' days old against FN_FECHA(GETDATE()). Their SII flag must be 'E', 'N' or '1', and
            ' ISNULL turns a null flag into 'N' so unflagged rows are included.
            Dim SQL As String = "SELECT NUMCFC FROM CFC WHERE TIPCFC = '0' AND FECCFC >= '01-07-2017' AND DATEDIFF(DAY,FECCFC,DBO.FN_FECHA(GETDATE())) >= 8 AND ISNULL(SIISNCFC,'N') IN ('E', 'N','1') ORDER BY NUMCFC"
            Dim Ds_SII As DataSet = Datos.Sel(SQL, "", "", False, False, "", "", False)
            ' Above 100 rows only a one-line warning is shown, without the list. For example, 101
            ' pending rows give the short warning, while 3 rows give the full list and the second
            ' dialog.
            If Ds_SII.Tables(0).Rows.Count > 100 Then
                MsgBox("AVISO IMPORTANTE: Tiene más de 100 facturas Emitidas pendientes de enviar al SII.")
            ElseIf Ds_SII.Tables(0).Rows.Count > 0 Then
                LA_SII_ERRORES = "Facturas: "
                For Each Dr As DataRow In Ds_SII.Tables(0).Rows
                    LA_SII_ERRORES = LA_SII_ERRORES & Dr("NUMCFC") & ", "
                Next
                ' Strips the trailing ", " left by the loop. For example, "Facturas: 12, 15, "
                ' becomes "Facturas: 12, 15". At least one row is guaranteed in this branch, so
                ' the length never goes below two.
                LA_SII_ERRORES = Mid(LA_SII_ERRORES, 1, Len(LA_SII_ERRORES) - 2)
                MsgBox("SII: AVISO IMPORTANTE" & vbCrLf & vbCrLf &
                       "Tiene " & Ds_SII.Tables(0).Rows.Count & " facturas emitidas pendientes de enviar al SII" & vbCrLf & vbCrLf &
                       "DEBE ENVIARLAS CUANTO ANTES" & vbCrLf & vbCrLf & LA_SII_ERRORES _
                       , MsgBoxStyle.Critical, "Jalmera SII")
                ' The deadline dialog always follows the list dialog, and only in this branch.
                MsgBox("**********************************************" & vbCrLf & vbCrLf &
                "EL PLAZO DE PRESENTACIÓN EXPIRA HOY" & vbCrLf & vbCrLf &
                "**********************************************" _
                       , MsgBoxStyle.Critical, "Jalmera SII")
            End If
            ' The received-invoice checks, the flag reset and the error count all run only when
            ' ",CAS," is absent from Tablas_Prohibidas_SELECT. The match includes the commas, so
            ' CAS is detected only when the list wraps each name in commas.
            If InStr(Tablas_Prohibidas_SELECT, ",CAS,") = 0 Then
                ' Received invoices (TIPCAS '0', EORCAS 'R') are aged by HOYCAS rather than
                ' FECCAS. Any NUMCAS with a VI_CAS_DAS line on an account starting 479 and QUEDAS
                ' 'T' is excluded.
                Dim SQLRECI As String = "SELECT NUMCAS FROM CAS WHERE TIPCAS = '0' AND EORCAS = 'R' AND FECCAS >= '01-07-2017' AND HOYCAS >= '01-07-2017' AND DATEDIFF(DAY,HOYCAS,DBO.FN_FECHA(GETDATE())) >= 8 AND ISNULL(SIISNCAS,'N') IN ('E', 'N','1') AND NUMCAS NOT IN (SELECT NUMCAS FROM VI_CAS_DAS WHERE CUEDAS LIKE '479%' AND QUEDAS = 'T') ORDER BY NUMCAS"
                ' Reuses Ds_SII, which replaces the issued-invoice result already reported.
                Ds_SII = Datos.Sel(SQLRECI, "", "", False, False, "", "", False)
                If Ds_SII.Tables(0).Rows.Count > 100 Then
                    MsgBox("AVISO IMPORTANTE: Tiene más de 100 facturas Recibidas pendientes de enviar al SII.")
                ElseIf Ds_SII.Tables(0).Rows.Count > 0 Then
                    ' Restarting the text keeps the issued-invoice list out of this message.
                    LA_SII_ERRORES = "Facturas: "
                    For Each Dr As DataRow In Ds_SII.Tables(0).Rows
                        LA_SII_ERRORES = LA_SII_ERRORES & Dr("NUMCAS") & ", "
                    Next
                    LA_SII_ERRORES = Mid(LA_SII_ERRORES, 1, Len(LA_SII_ERRORES) - 2)
                    MsgBox("SII: AVISO IMPORTANTE" & vbCrLf & vbCrLf &
                       "Tiene " & Ds_SII.Tables(0).Rows.Count & " facturas recibidas pendientes de enviar al SII" & vbCrLf & vbCrLf &
                       "DEBE ENVIARLAS CUANTO ANTES" & vbCrLf & vbCrLf & LA_SII_ERRORES _
                       , MsgBoxStyle.Critical, "Jalmera SII")
                    MsgBox("**********************************************" & vbCrLf & vbCrLf &
                    "EL PLAZO DE PRESENTACIÓN EXPIRA HOY" & vbCrLf & vbCrLf &
                    "**********************************************" _
                           , MsgBoxStyle.Critical, "Jalmera SII")
                End If
                ' Sets SIISNCAS to 'N' on type-0 rows whose flag is null or empty, but only when
                ' their ASICAS also has an FA document from the last 370 days with a flag outside
                ' S, N and M. In SQL a null flag never satisfies NOT IN, so the subquery only
                ' picks rows with a non-null flag.
                Dim sql_acs As String = "UPDATE CAS SET SIISNCAS = 'N' WHERE TIPCAS = '0' AND ISNULL(SIISNCAS,'') = '' AND ASICAS IN (SELECT ASICAS FROM CAS WHERE TIPCAS = '0' AND SUBSTRING(DOCCAS,1,2) = 'FA' AND SIISNCAS NOT IN ('S','N','M') AND FecCas >= GETDATE() - 370)"
                Datos.Sql(sql_acs, "", False, True)
                Dim Ds_Err As DataSet
                ' Runs after the UPDATE, so it counts the remaining FA documents from the last 370
                ' days whose flag is non-null and not S, N or M, for example 'E' or '1'.
                sql_acs = "SELECT COUNT(*) FROM CAS WHERE SUBSTRING(DOCCAS,1,2) = 'FA' AND SIISNCAS NOT IN ('S','N','M') AND FecCas >= GETDATE() - 370 "
                Ds_Err = Datos.Sel(sql_acs, "", "", False, False, "", "", False)
                ' COUNT(*) always returns exactly one row, so Rows(0) exists. Comparing it with 0
                ' relies on the late conversion that Option Strict Off allows.
                If Ds_Err.Tables.Item(0).Rows(0).Item(0) > 0 Then
                    MsgBox("###########################################" & vbCrLf &
                       "IMPORTANTE: Tiene " & Ds_Err.Tables.Item(0).Rows(0).Item(0) & " facturas con error en el SII" & vbCrLf _
                       & "###########################################", MsgBoxStyle.Critical)
                End If
            End If
        End If

        ' All four reminder blocks below share this variable, and each assigns it before use.
        Dim Fec_Res As Date
        ' The download check runs only when neither development flag is set and the user is not
        ' TAREAS. When only Glo_Desarrollo is set, no update check runs at all.
        If Not (Glo_Desarrollo Or Glo_DesarrolloBraletro) And Mid(Glo_Usu, 1, 6) <> "TAREAS" Then
            ' Both the ZACT7 folder and its ULTDESC.TXT must exist under Glo_PathSinEmp before any
            ' stamp is read.
            If Existe_dir(Glo_PathSinEmp & "ZACT7", False) Then
                If Existe_fic(Glo_PathSinEmp & "ZACT7\ULTDESC.TXT", False) Then
                    ' The stamp of the installed executable is compared with that of the copy
                    ' under ZACT7.
                    Dim FechaExe As String = Ultima_Modif(AppDrive & "\WSOFYS-7\cynonia.exe")
                    Dim FechaExeESP As String = Ultima_Modif(Glo_PathSinEmp & "ZACT7\WSOFYS-7\cynonia.EXE")
                    Dim FechaESP As String = Ultima_Modif(Glo_PathSinEmp & "ZACT7\ULTDESC.TXT")
                    If Len(FechaESP) > 1 Then
                        FechaESP = Mid(FechaESP, 1, Len(FechaESP) - 1)
                    End If
                    Dim FechaMAIN As String = Ultima_Modif(AppDrive & "\WSOFYS-7\ULTDESC.TXT")
                    If Len(FechaMAIN) > 1 Then
                        FechaMAIN = Mid(FechaMAIN, 1, Len(FechaMAIN) - 1)
                    End If
                    Dim HayNueva As Boolean = False
                    ' An update is offered only when the stamps differ, Glo_MainEmpresa is empty,
                    ' both stamps look like dates and the downloaded one is strictly newer. A
                    ' downloaded copy that is older but different gives no prompt.
                    If FechaExe <> FechaExeESP And Glo_MainEmpresa = "" Then
                        If IsDate(Mid(FechaExe, 1, 10)) And IsDate(Mid(FechaExeESP, 1, 10)) Then
                            If CDate(FechaExeESP) > CDate(FechaExe) Then
                                HayNueva = True
                            End If
                        End If
                    End If
                    If HayNueva Then
                        ' The CONFIG.MDB stamps are only shown in the prompt; they play no part in
                        ' the decision.
                        Dim FechaCFG As String = Ultima_Modif(AppDrive & "\WSOFYS-7\CONFIG.MDB")
                        Dim FechaCFGESP As String = Ultima_Modif(Glo_PathSinEmp & "ZACT7\WSOFYS-7\CONFIG.MDB")
                        If vbYes = MsgBox("**************************************************************************  " & vbCrLf & "            HA SIDO DESCARGADA UNA ACTUALIZACIÓN DESDE INTERNET" & vbCr & vbCr &
                                          "La fecha actual de su programa es de :  " & FechaExe & vbCr &
                                          "La fecha de la  nueva actualización es : " & FechaExeESP & vbCr & vbCr & vbCr &
                                          "La fecha actual del CONFIG es de : " & FechaCFG & vbCr &
                                          "La fecha del nuevo CONFIG es de : " & FechaCFGESP & vbCr & vbCr & vbCr & vbCr &
                                          "**************************************************************************                     ¿DESEA ACTUALIZAR AHORA SU APLICACIÓN?" & vbCr & " " & vbCr & "      **** IMPORTANTE **** No deberá tener ninguna pantalla de Meltavia abierta" & vbCr & " " & vbCr &
                               "***************************************************************************  ", MsgBoxStyle.Critical + MsgBoxStyle.YesNo, Nothing) Then

                            ' Shell starts the batch asynchronously and passes the ZACT7 folder as
                            ' its argument. End then stops the process at once, so the remaining
                            ' checks and normal form closing do not run.
                            Shell(Glo_PathSinEmp & "ZACT7\servact7.bat " & Glo_PathSinEmp & "ZACT7\", AppWinStyle.MaximizedFocus)
                            End
                        End If
                    End If
                End If
            End If
        ElseIf Glo_DesarrolloBraletro Then
            ' In this development branch the comparison is against a copy on a network share. Any
            ' difference prompts, not only a newer one, as long as Nada does not treat the shared
            ' stamp as empty.
            Dim FechaExe As String = Ultima_Modif(AppDrive & "\WSOFYS-7\cynonia.exe")
            Dim FechaExeESP As String = Ultima_Modif("\\fileserver.example\COMPARTIDO\ZACT7\cynonia.EXE")
            If FechaExe <> FechaExeESP And Mid(Glo_Usu, 1, 6) <> "TAREAS" And Not Nada(FechaExeESP, False) Then
                If vbYes = MsgBox("DESARROLLO AVISO : Hay una versión actualizada del CYNONIA.EXE" & vbCr & vbCr &
                                  "La fecha actual de tu programa es de : " & FechaExe & vbCr &
                                  "La fecha de la nueva versión es de      : " & FechaExeESP & vbCr & vbCr & "*** ¿DESEAS ACTUALIZARTE EL PROGRAMA AHORA? ***", MsgBoxStyle.YesNo) Then

                    ' As in the branch above, the batch is started and End terminates the process
                    ' immediately.
                    Shell("\\fileserver.example\COMPARTIDO\Mis documentos\UTIL\0ACT7BRALETRO.BAT", AppWinStyle.MaximizedFocus)
                    End
                End If
            End If
        End If

        ' Holds the parameter text of the newest stock recalculation, or a default sentence when
        ' none is logged.
        Dim Fec_Sel As String
        ' None of the recalculation or stock reminders below run for users starting with TAREAS.
        If Mid(Glo_Usu, 1, 6) <> "TAREAS" Then
            ' Each reminder is enabled by a day count above 0 and below 300. The newest CTS row
            ' for the action (highest CODCTS) gives the last run. If HORCTS starts with date D and
            ' the count is 30, the due date is D+30, and the reminder appears from D+31 onward.
            If Valor(Par("AVIRECEXI")) > 0 And Val(Par("AVIRECEXI")) < "300" Then
                Dim Sql As String = "SELECT TXTCTS,HORCTS FROM CTS WHERE ACCCTS = 'RECALC-EXIS' ORDER BY CODCTS DESC"
                Fec_Sel = "No se ha hecho ningún recálculo"
                Dim Ds_C As DataSet = Datos.Sel(Sql, "", "", False, False, "", "", False)
                If Ds_C.Tables.Item(0).Rows.Count > 0 Then
                    ' TXTCTS of the newest row is the parameter text that gets embedded in Aviso.
                    Fec_Sel = Ds_C.Tables.Item(0).Rows(0)("TXTCTS")
                End If
                Aviso = "El recálculo de existencias revisa todas las modificaciones manuales de los estados" & vbCr &
                    "de documentos, los cambios manuales en los pendientes de servir, los borrados de " & vbCr &
                    "albaranes y/o facturas, la incorporación de pedidos automáticos a través de ficheros" & vbCr &
                    "externos, así como posibles fallos de actualización de tablas en tiempo real." & vbCr &
                    "Si después de realizar el recálculo quiere regularizar su stock use Utilidades / Introd. y variación de existencias." & vbCr & vbCr &
                    "Los parámetros del último recálculo fueron : " & vbCr &
                    "             " & Fec_Sel & vbCr & vbCr & "*** Es ACONSEJABLE realizar un recálculo nuevamente desde Utilidades / Recálculo existencias ***"
                ' With no logged recalculation there is no stock reminder, although the default
                ' Fec_Sel text still ends up in Aviso.
                If Ds_C.Tables.Item(0).Rows.Count > 0 Then
                    If IsDate(Mid(Ds_C.Tables.Item(0).Rows(0)("HORCTS"), 1, 10)) Then
                        Fec_Res = CDate(Mid(Ds_C.Tables.Item(0).Rows(0)("HORCTS"), 1, 10))
                        Fec_Res = Fec_Res.Add(TimeSpan.FromDays(Par("AVIRECEXI")))
                        If Fec_Res < Today Then
                            MsgBox("Hace más de " & Par("AVIRECEXI") & " días que no hace un recálculo de existencias." & vbCr & vbCr &
                                   Aviso, MsgBoxStyle.OkOnly, "Jalmera Recomendación")
                        End If
                    End If
                End If
            End If
            If Valor(Par("AVIEXINEG")) <> 100 Then 'Si es 100 en la ficha de tercero no se controla
                ' The label text, DoEvents and the wait cursor give visible feedback before the
                ' two count queries run.
                Abriendo.Text = "Abriendo Empresa " & Glo_Catalogo & ". Comprobando stock."
                Application.DoEvents()
                Cursor.Current = Cursors.WaitCursor
                ' Both counts are limited to the warehouse in parameter WAL. The second count
                ' takes rows with negative PSCARA or PSPARA, or with ENTARA below SALARA.
                Dim sqltotal As String = "SELECT COUNT(*) FROM ARA WHERE ALMARA = " & Par("WAL")
                Dim ds_Total As DataSet = Datos.Sel(sqltotal, "", "", False, False, "", "", False)
                Dim sql As String = "SELECT COUNT(*) FROM ARA WHERE (PSCARA < 0 OR PSPARA < 0 OR ENTARA < SALARA) AND ALMARA = " & Par("WAL")
                Dim ds_Avi As DataSet = Datos.Sel(sql, "", "", False, False, "", "", False)
                If ds_Total.Tables.Count > 0 Then
                    ' Requiring both counts to be positive avoids dividing by zero and skips the
                    ' percentage when nothing is negative. For example, 60 of 1000 rows gives 6%,
                    ' which warns when AVIEXINEG is 5.
                    If Valor(ds_Total.Tables(0).Rows(0)(0)) > 0 And Valor(ds_Avi.Tables(0).Rows(0)(0)) > 0 Then
                        If CDbl(100 * (ds_Avi.Tables(0).Rows(0)(0) / ds_Total.Tables(0).Rows(0)(0))) > CDbl(Par("AVIEXINEG")) Then
                            MsgBox("Tiene más del " & Par("AVIEXINEG") & "% de sus artículos con valores negativos en pendientes de servir y existencias" & vbCr & vbCr &
                                   Aviso, MsgBoxStyle.OkOnly)
                        End If
                    End If
                End If
            End If
            ' Balance reminder, using the RECALC-SALDOS log and the same day-count rule as the
            ' stock reminder. The message quotes TXTCTS of the newest run.
            If Valor(Par("AVIRECSYS")) > 0 And Val(Par("AVIRECSYS")) < "300" Then
                Dim Sql As String = "SELECT TXTCTS,HORCTS FROM CTS WHERE ACCCTS = 'RECALC-SALDOS' ORDER BY CODCTS DESC"
                Dim Ds_C As DataSet = Datos.Sel(Sql, "", "", False, False, "", "", False)
                If Ds_C.Tables.Item(0).Rows.Count > 0 Then
                    If IsDate(Mid(Ds_C.Tables.Item(0).Rows(0)("HORCTS"), 1, 10)) Then
                        Fec_Res = CDate(Mid(Ds_C.Tables.Item(0).Rows(0)("HORCTS"), 1, 10))
                        Fec_Res = Fec_Res.Add(TimeSpan.FromDays(Par("AVIRECSYS")))
                        If Fec_Res < Today Then
                            MsgBox("Hace más de " & Par("AVIRECSYS") & " días que no hace un recálculo de saldos." & vbCr & vbCr &
                                   "El recálculo de saldos revisa todo el diario contable y reconstruye los mayores" & vbCr &
                                   "Los parámetros del último recálculo fueron : " & vbCr &
                                   "             " & Ds_C.Tables.Item(0).Rows(0)("TXTCTS") & vbCr &
                                   "*** Es ACONSEJABLE realizar un recálculo activando la S de Recalcula Saldos desde cualquier listado de balance ***", MsgBoxStyle.OkOnly, "Jalmera Recomendación")
                        End If
                    End If
                End If
            End If
            ' Economic-data reminder, using the RECALC-ECO log and the same rule.
            If Valor(Par("AVIRECECO")) > 0 And Val(Par("AVIRECECO")) < "300" Then
                Dim Sql As String = "SELECT TXTCTS,HORCTS FROM CTS WHERE ACCCTS = 'RECALC-ECO' ORDER BY CODCTS DESC"
                Dim Ds_C As DataSet = Datos.Sel(Sql, "", "", False, False, "", "", False)
                If Ds_C.Tables.Item(0).Rows.Count > 0 Then
                    If IsDate(Mid(Ds_C.Tables.Item(0).Rows(0)("HORCTS"), 1, 10)) Then
                        Fec_Res = CDate(Mid(Ds_C.Tables.Item(0).Rows(0)("HORCTS"), 1, 10))
                        Fec_Res = Fec_Res.Add(TimeSpan.FromDays(Par("AVIRECECO")))
                        If Fec_Res < Today Then
                            MsgBox("Hace más de " & Par("AVIRECECO") & " días que no hace un recálculo de datos económicos." & vbCr & vbCr &
                                   "El recálculo de datos económicos suma todos los documentos para llenar las pestañas de compras y ventas por meses" & vbCr &
                                   "y algunos campos acumulativos de las pantallade de artículos, clientes y proveedores. Los datos del último recálculo fueron : " & vbCr &
                                   "             " & Ds_C.Tables.Item(0).Rows(0)("TXTCTS") & vbCr & "*** Es ACONSEJABLE realizar un recálculo desde el menú Utilidades / Recalcula datos económicos ***", MsgBoxStyle.OkOnly, "Jalmera Recomendación")
                        End If
                    End If
                End If
            End If
            ' Database-check reminder, using the COMPROBACION log. Unlike the others, its message
            ' does not include the logged TXTCTS.
            If Valor(Par("AVICOMPRO")) > 0 And Val(Par("AVICOMPRO")) < "300" Then
                Dim Sql As String = "SELECT TXTCTS,HORCTS FROM CTS WHERE ACCCTS = 'COMPROBACION' ORDER BY CODCTS DESC"
                Dim Ds_C As DataSet = Datos.Sel(Sql, "", "", False, False, "", "", False)
                If Ds_C.Tables.Item(0).Rows.Count > 0 Then
                    If IsDate(Mid(Ds_C.Tables.Item(0).Rows(0)("HORCTS"), 1, 10)) Then
                        Fec_Res = CDate(Mid(Ds_C.Tables.Item(0).Rows(0)("HORCTS"), 1, 10))
                        Fec_Res = Fec_Res.Add(TimeSpan.FromDays(Par("AVICOMPRO")))
                        If Fec_Res < Today Then
                            MsgBox("Hace más de " & Par("AVICOMPRO") & " días que no hace una comprobación de base de datos." & vbCr & vbCr &
                                   "Esta comprobación hace una revisión general de sus datos y obtiene un informe con las incidencias encontradas." & vbCr & vbCr &
                                   "*** Es ACONSEJABLE realizar una comprobación de base de datos desde la pestaña Administrador ***", MsgBoxStyle.OkOnly, "Jalmera Recomendación")
                        End If
                    End If
                End If
            End If
        End If

    End Sub

End Class
