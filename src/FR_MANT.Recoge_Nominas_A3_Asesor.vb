' Loads a monthly payroll spreadsheet into per-worker fields of OPE, then writes one NOM row per
' qualifying worker for the current year and the given month. The first sheet row with a value in
' column 3 becomes the header, naming one worker per column from index 3 on, and each later row
' whose label in column 0 or 2 matches a known concept stores that column's amount on the worker.
' OPE holds the running figures between sheets of one month and is zeroed only when the user
' confirms a first sheet. The last pass copies OPE into NOM and opens the report in Notepad.
Partial Public Class FR_MANT
    Sub Recoge_Nominas_A3_Asesor(Fichero As String, Mes As String)
        Rarena()
        ' The whole workbook is read into a DataSet, but only Tables(0) is processed below.
        Dim Ds As DataSet = Excel_Ds(Fichero, "", True)
        Dim Ds_Ope As DataSet
        Dim Grabado As Boolean
        ' An empty DataSet marks an unreadable file, so the method stops before touching NOM or
        ' OPE.
        If Ds.Tables.Count = 0 Then
            MsgBox("Error en fichero excel : " & Fichero)
            Exit Sub
        End If
        ' The flag stays True for the whole import and is reset to False just before the report is
        ' shown.
        No_Carga_Ram = True
        Informe("ABSORCIÓN DE FICHERO DE NÓMINAS DE LOGIC CONTROL", True, True)
        ' No is the default button. Answering No keeps earlier NOM rows and OPE values, so this
        ' sheet's figures build on them, and IN4OPE is added to rather than replaced.
        If vbYes = MsgBox("¿Es la primera hoja de cálculo del mes de " & Mes & " que carga?", vbDefaultButton2 + vbYesNo) Then
            ' Mes goes through Val here, so "03" deletes month 3. Later it is stored in MESNOM as
            ' the string it was given.
            Sql("DELETE FROM NOM WHERE ANONOM = " & Par("ANO") & " AND MESNOM = " & Val(Mes), "", False, True)
            ' This resets every worker in OPE, not only those in this sheet. IN6OPE is zeroed but
            ' never filled by this method, so it reaches NOM as 0 unless set elsewhere.
            Sql("UPDATE OPE SET IN1OPE = 0, IN2OPE = 0, IN3OPE = 0, IN4OPE = 0, IN5OPE = 0, IN6OPE = 0, IN7OPE = 0, PTSOPE = 0", "", False, True)
        End If

        Dim Fila As DataRow
        Dim Fila1, Fila_Paso As DataRow

        ' Rows before the header are skipped entirely. Each row after it is tested against every
        ' label below, so one row can feed several fields.
        For Each Fila In Ds.Tables(0).Rows
            QuitarNulos(Fila, True, False, "")
            ' The row that sets Fila1 is not itself treated as data, because the Else branch is
            ' not taken for it.
            If Fila1 Is Nothing Then
                If Not Nada(Fila(3), True) Then Fila1 = Fila
            Else
                ' Amounts are read from the same column index s as the worker in the header, so
                ' sheet columns must stay aligned with header columns.
                If Fila(0) = "TOTAL BRUTO" Then
                    For s As Int16 = 3 To Fila1.Table.Columns.Count - 1
                        ' With GARBEBEX, workers are matched on FAXOPE as text with quotes
                        ' doubled. Otherwise the header cell goes through Val to match CODOPE, so
                        ' a non-numeric cell becomes code 0.
                        If Empresa("GARBEBEX") Then Ds_Ope = Sel("SELECT * FROM OPE WHERE FAXOPE = '" & Replace(CStr(Valor(Fila1(s))), "'", "''") & "'", "", "", False, False, "", "", False) Else Ds_Ope = Sel("SELECT * FROM OPE WHERE CODOPE = " & Val(Fila1(s).ToString()), "", "", False, False, "", "", False)
                        ' A worker missing from OPE is only reported and its column is skipped,
                        ' and the loop goes on with the next column.
                        If Ds_Ope.Tables(0).Rows.Count = 0 Then
                            Informe("El Trabajador : " & Fila1(s) & " no existe en el fichero de Operarios", False, True)
                        Else
                            ' If several OPE rows match, only the first is updated. Fila_Paso is
                            ' the same DataRow object as Rows(0), so the null cleanup applies to
                            ' the row written below.
                            Fila_Paso = Ds_Ope.Tables(0).Rows(0)
                            QuitarNulos(Fila_Paso, True, False, "")
                            Ds_Ope.Tables(0).Rows(0).Item("IN1OPE") = Valor(Fila(s))
                            Graba("OPE", Ds_Ope.Tables(0).Rows(0), "S", "", Grabado, Nothing, "IN1OPE,IN4OPE", "", "", "")
                        End If
                    Next
                End If
                ' Company social security is stored as its own figure in IN2OPE. The block further
                ' down also adds it into IN4OPE.
                If Fila(0) = "SEGURIDAD SOCIAL EMPRESA" Then
                    For s As Int16 = 3 To Fila1.Table.Columns.Count - 1
                        If Empresa("GARBEBEX") Then Ds_Ope = Sel("SELECT * FROM OPE WHERE FAXOPE = '" & Replace(CStr(Valor(Fila1(s))), "'", "''") & "'", "", "", False, False, "", "", False) Else Ds_Ope = Sel("SELECT * FROM OPE WHERE CODOPE = " & Val(Fila1(s).ToString()), "", "", False, False, "", "", False)
                        If Ds_Ope.Tables(0).Rows.Count = 0 Then
                            Informe("El Trabajador : " & Fila1(s) & " no existe en el fichero de Operarios", False, True)
                        Else
                            Fila_Paso = Ds_Ope.Tables(0).Rows(0)
                            QuitarNulos(Fila_Paso, True, False, "")
                            Ds_Ope.Tables(0).Rows(0).Item("IN2OPE") = Valor(Fila(s))
                            Graba("OPE", Ds_Ope.Tables(0).Rows(0), "S", "", Grabado, Nothing, "IN2OPE", "", "", "")
                        End If
                    Next
                End If
                ' IRPF and the contribution rows below are matched on column 2, while the gross,
                ' company and net rows are matched on column 0.
                If Fila(2) = "TRIBUTACION I.R.P.F." Then
                    For s As Int16 = 3 To Fila1.Table.Columns.Count - 1
                        If Empresa("GARBEBEX") Then Ds_Ope = Sel("SELECT * FROM OPE WHERE FAXOPE = '" & Replace(CStr(Valor(Fila1(s))), "'", "''") & "'", "", "", False, False, "", "", False) Else Ds_Ope = Sel("SELECT * FROM OPE WHERE CODOPE = " & Val(Fila1(s).ToString()), "", "", False, False, "", "", False)
                        If Ds_Ope.Tables(0).Rows.Count = 0 Then
                            Informe("El Trabajador : " & Fila1(s) & " no existe en el fichero de Operarios", False, True)
                        Else
                            Fila_Paso = Ds_Ope.Tables(0).Rows(0)
                            QuitarNulos(Fila_Paso, True, False, "")
                            Ds_Ope.Tables(0).Rows(0).Item("IN3OPE") = Valor(Fila(s))
                            Graba("OPE", Ds_Ope.Tables(0).Rows(0), "S", "", Grabado, Nothing, "IN3OPE", "", "", "")
                        End If
                    Next
                End If
                ' The common-contingency, vocational-training and unemployment rows, plus the
                ' second company social security block, all add into IN4OPE. For example, with
                ' IN4OPE at 0 and amounts 100, 20, 15 and 300, the field ends at 435.
                If Fila(2) = "COTIZACION CONT.COMUNES" Then
                    For s As Int16 = 3 To Fila1.Table.Columns.Count - 1
                        If Empresa("GARBEBEX") Then Ds_Ope = Sel("SELECT * FROM OPE WHERE FAXOPE = '" & Replace(CStr(Valor(Fila1(s))), "'", "''") & "'", "", "", False, False, "", "", False) Else Ds_Ope = Sel("SELECT * FROM OPE WHERE CODOPE = " & Val(Fila1(s).ToString()), "", "", False, False, "", "", False)
                        If Ds_Ope.Tables(0).Rows.Count = 0 Then
                            Informe("El Trabajador : " & Fila1(s) & " no existe en el fichero de Operarios", False, True)
                        Else
                            Fila_Paso = Ds_Ope.Tables(0).Rows(0)
                            QuitarNulos(Fila_Paso, True, False, "")
                            ' QuitarNulos runs on the row just before this read of IN4OPE, ahead
                            ' of the sum.
                            Ds_Ope.Tables(0).Rows(0).Item("IN4OPE") = Ds_Ope.Tables(0).Rows(0).Item("IN4OPE") + Valor(Fila(s))
                            Graba("OPE", Ds_Ope.Tables(0).Rows(0), "S", "", Grabado, Nothing, "IN4OPE", "", "", "")
                        End If
                    Next
                End If
                If Fila(2) = "COTIZACION FORMACION PRO" Then
                    For s As Int16 = 3 To Fila1.Table.Columns.Count - 1
                        If Empresa("GARBEBEX") Then Ds_Ope = Sel("SELECT * FROM OPE WHERE FAXOPE = '" & Replace(CStr(Valor(Fila1(s))), "'", "''") & "'", "", "", False, False, "", "", False) Else Ds_Ope = Sel("SELECT * FROM OPE WHERE CODOPE = " & Val(Fila1(s).ToString()), "", "", False, False, "", "", False)
                        If Ds_Ope.Tables(0).Rows.Count = 0 Then
                            Informe("El Trabajador : " & Fila1(s) & " no existe en el fichero de Operarios", False, True)
                        Else
                            Fila_Paso = Ds_Ope.Tables(0).Rows(0)
                            QuitarNulos(Fila_Paso, True, False, "")
                            Ds_Ope.Tables(0).Rows(0).Item("IN4OPE") = Ds_Ope.Tables(0).Rows(0).Item("IN4OPE") + Valor(Fila(s))
                            Graba("OPE", Ds_Ope.Tables(0).Rows(0), "S", "", Grabado, Nothing, "IN4OPE", "", "", "")
                        End If
                    Next
                End If
                If Fila(2) = "COTIZACION DESEMPLEO" Then
                    For s As Int16 = 3 To Fila1.Table.Columns.Count - 1
                        If Empresa("GARBEBEX") Then Ds_Ope = Sel("SELECT * FROM OPE WHERE FAXOPE = '" & Replace(CStr(Valor(Fila1(s))), "'", "''") & "'", "", "", False, False, "", "", False) Else Ds_Ope = Sel("SELECT * FROM OPE WHERE CODOPE = " & Val(Fila1(s).ToString()), "", "", False, False, "", "", False)
                        If Ds_Ope.Tables(0).Rows.Count = 0 Then
                            Informe("El Trabajador : " & Fila1(s) & " no existe en el fichero de Operarios", False, True)
                        Else
                            Fila_Paso = Ds_Ope.Tables(0).Rows(0)
                            QuitarNulos(Fila_Paso, True, False, "")
                            Ds_Ope.Tables(0).Rows(0).Item("IN4OPE") = Ds_Ope.Tables(0).Rows(0).Item("IN4OPE") + Valor(Fila(s))
                            Graba("OPE", Ds_Ope.Tables(0).Rows(0), "S", "", Grabado, Nothing, "IN4OPE", "", "", "")
                        End If
                    Next
                End If
                ' Here the company social security amount is added into IN4OPE on top of the
                ' contributions, while IN2OPE keeps it separately.
                If Fila(0) = "SEGURIDAD SOCIAL EMPRESA" Then
                    For s As Int16 = 3 To Fila1.Table.Columns.Count - 1
                        If Empresa("GARBEBEX") Then Ds_Ope = Sel("SELECT * FROM OPE WHERE FAXOPE = '" & Replace(CStr(Valor(Fila1(s))), "'", "''") & "'", "", "", False, False, "", "", False) Else Ds_Ope = Sel("SELECT * FROM OPE WHERE CODOPE = " & Val(Fila1(s).ToString()), "", "", False, False, "", "", False)
                        If Ds_Ope.Tables(0).Rows.Count = 0 Then
                            Informe("El Trabajador : " & Fila1(s) & " no existe en el fichero de Operarios", False, True)
                        Else
                            Fila_Paso = Ds_Ope.Tables(0).Rows(0)
                            QuitarNulos(Fila_Paso, True, False, "")
                            Ds_Ope.Tables(0).Rows(0).Item("IN4OPE") = Ds_Ope.Tables(0).Rows(0).Item("IN4OPE") + Valor(Fila(s))
                            Graba("OPE", Ds_Ope.Tables(0).Rows(0), "S", "", Grabado, Nothing, "IN4OPE", "", "", "")
                        End If
                    Next
                End If

                ' Net pay goes to PTSOPE, which together with IMP01OPE and IMP11OPE decides below
                ' who receives a NOM row.
                If Fila(0) = "TOTAL LIQUIDO" Then
                    For s As Int16 = 3 To Fila1.Table.Columns.Count - 1
                        If Empresa("GARBEBEX") Then Ds_Ope = Sel("SELECT * FROM OPE WHERE FAXOPE = '" & Replace(CStr(Valor(Fila1(s))), "'", "''") & "'", "", "", False, False, "", "", False) Else Ds_Ope = Sel("SELECT * FROM OPE WHERE CODOPE = " & Val(Fila1(s).ToString()), "", "", False, False, "", "", False)
                        If Ds_Ope.Tables(0).Rows.Count = 0 Then
                            Informe("El Trabajador : " & Fila1(s) & " no existe en el fichero de Operarios", False, True)
                        Else
                            Fila_Paso = Ds_Ope.Tables(0).Rows(0)
                            QuitarNulos(Fila_Paso, True, False, "")
                            Ds_Ope.Tables(0).Rows(0).Item("PTSOPE") = Valor(Fila(s))
                            Graba("OPE", Ds_Ope.Tables(0).Rows(0), "S", "", Grabado, Nothing, "PTSOPE", "", "", "")
                        End If
                    Next
                End If
                ' Advances overwrite IN5OPE, so only the last matching row in the sheet counts for
                ' each worker.
                If Fila(2) = "ANTICIPOS" Then
                    For s As Int16 = 3 To Fila1.Table.Columns.Count - 1
                        If Empresa("GARBEBEX") Then Ds_Ope = Sel("SELECT * FROM OPE WHERE FAXOPE = '" & Replace(CStr(Valor(Fila1(s))), "'", "''") & "'", "", "", False, False, "", "", False) Else Ds_Ope = Sel("SELECT * FROM OPE WHERE CODOPE = " & Val(Fila1(s).ToString()), "", "", False, False, "", "", False)
                        If Ds_Ope.Tables(0).Rows.Count = 0 Then
                            Informe("El Trabajador : " & Fila1(s) & " no existe en el fichero de Operarios", False, True)
                        Else
                            Fila_Paso = Ds_Ope.Tables(0).Rows(0)
                            QuitarNulos(Fila_Paso, True, False, "")
                            Ds_Ope.Tables(0).Rows(0).Item("IN5OPE") = Valor(Fila(s))
                            Graba("OPE", Ds_Ope.Tables(0).Rows(0), "S", "", Grabado, Nothing, "IN5OPE", "", "", "")
                        End If
                    Next
                End If
                ' The label must match this exact text in column 2 for the absenteeism discount to
                ' be stored in IN7OPE.
                If Fila(2) = "Descuento por Absentismo" Then
                    For s As Int16 = 3 To Fila1.Table.Columns.Count - 1
                        If Empresa("GARBEBEX") Then Ds_Ope = Sel("SELECT * FROM OPE WHERE FAXOPE = '" & Replace(CStr(Valor(Fila1(s))), "'", "''") & "'", "", "", False, False, "", "", False) Else Ds_Ope = Sel("SELECT * FROM OPE WHERE CODOPE = " & Val(Fila1(s).ToString()), "", "", False, False, "", "", False)
                        If Ds_Ope.Tables(0).Rows.Count = 0 Then
                            Informe("El Trabajador : " & Fila1(s) & " no existe en el fichero de Operarios", False, True)
                        Else
                            Fila_Paso = Ds_Ope.Tables(0).Rows(0)
                            QuitarNulos(Fila_Paso, True, False, "")
                            Ds_Ope.Tables(0).Rows(0).Item("IN7OPE") = Valor(Fila(s))
                            Graba("OPE", Ds_Ope.Tables(0).Rows(0), "S", "", Grabado, Nothing, "IN7OPE", "", "", "")
                        End If
                    Next
                End If
            End If
        Next
        'Grabamos la tabla de liquidacion
        Ds = Sel("SELECT * FROM OPE WHERE ESTOPE <> 'X' AND (PTSOPE > 0 OR IMP01OPE > 0 OR IMP11OPE > 0)", "", "", False, False, "", "", False)
        ' Workers with status 'X' are left out, and so is anyone whose PTSOPE, IMP01OPE and
        ' IMP11OPE are all 0 or less, even if this sheet gave them other amounts.
        For Each Fila In Ds.Tables(0).Rows
            QuitarNulos(Fila, True, False, "")
            ' Each NOM row is built from scratch, keyed by year, month and worker code, and takes
            ' the OPE fields as they stand after every sheet loaded so far this month.
            Fila_Paso = New_row("NOM")
            Fila_Paso("ANONOM") = Par("ANO")
            Fila_Paso("MESNOM") = Mes
            Fila_Paso("OPENOM") = Fila("CODOPE")
            Fila_Paso("IN1NOM") = Fila("IN1OPE")
            Fila_Paso("IN2NOM") = Fila("IN2OPE")
            Fila_Paso("IN3NOM") = Fila("IN3OPE")
            Fila_Paso("IN4NOM") = Fila("IN4OPE")
            Fila_Paso("PTSNOM") = Fila("PTSOPE")
            Fila_Paso("IN6NOM") = Fila("IN6OPE")
            Fila_Paso("IN5NOM") = Fila("IN5OPE")
            Fila_Paso("IN7NOM") = Fila("IN7OPE")
            ' The row is cleaned of nulls before saving, since any OPE field copied above may have
            ' been null.
            QuitarNulos(Fila_Paso, True, False, "")
            Graba("NOM", Fila_Paso, "", "", False, "", "", "", "", "")
        Next
        No_Carga_Ram = False
        Ds = Nothing
        ' Shell is called with Wait set to False, so the message below appears while Notepad is
        ' still open.
        Shell("NOTEPAD " & WsofysPath & "\INFORME.TXT", AppWinStyle.MaximizedFocus, False, -1)
        Rnormal()
        MsgBox("Procesao finalizado")
    End Sub
End Class
