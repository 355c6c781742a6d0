' Fills a text label template with the rows of the first table in Ds_Comun and sends the result to
' a print command or an editor. The template is read line by line, every "!D-" marker is replaced
' with a value from the current row, and each line is written to file number 2; the whole template
' is repeated once per row. Operacion picks the mode: "F" only empties FicheroUnico, "I" prints
' FicheroUnico as it stands, "" rebuilds an output file named after the template, and "N" appends
' to FicheroUnico without printing. The loop sets the shared Fila_Comun and Edita_Numeros_Ds_Comun
' for Traduce_Campos, and both are reset after the loop.
Partial Public Class FR_MANT
    Inherits Form

    ''' <summary>
    ''' NomFic is the template path and may be changed below. FicheroUnico is the output file for
    ''' "F", "I" and "N". Formato_Fijo "FIJO" stops the row data from picking another template.
    ''' </summary>
    Private Sub Etiquetadora(ByVal NomFic As String, ByVal FicheroUnico As String, ByVal Operacion As String, ByVal Formato_Fijo As String)
        'Formato Fijo. SOLO disponible con la operación "N" (Continuar en el mismo fichero)
        Dim Linea As String
        Dim FicheroUnicoOK As String
        Dim Fecha As String
        Dim i As Double
        Dim Nuevo_Fichero As String
        ' Opening for Output and closing at once leaves FicheroUnico empty. Nothing is filled or
        ' printed.
        If Operacion = "F" Then
            'La impresión de etiquetas ha de ser finalizada por esta pantalla.
            FileOpen(2, FicheroUnico, OpenMode.Output)
            FileClose(2)
            Exit Sub
        End If
        If Operacion = "I" Then 'Impresión normal
            ' No template is filled, so the existing FicheroUnico goes straight to the print step
            ' at the end.
            FicheroUnicoOK = FicheroUnico
        Else
            ' The template is overridden only when there is exactly one row and a FORETIART
            ' column. With several rows the template passed in is kept.
            If Ds_Comun.Tables.Count > 0 AndAlso Ds_Comun.Tables(0).Rows.Count = 1 AndAlso Not Ds_Comun.Tables(0).Columns.IndexOf("FORETIART") = -1 And Not Formato_Fijo = "FIJO" Then
                If Not Nada(Ds_Comun.Tables(0).Rows(0).Item("FORETIART"), False) Then
                    ' The part of the path returned by Nombre_Fichero is swapped for FORETIART, so
                    ' the folder stays the same.
                    NomFic = Replace(NomFic, Nombre_Fichero(NomFic), CStr(Ds_Comun.Tables(0).Rows(0).Item("FORETIART")))
                End If
                ' A TXT1 that starts with "FORMATOETI=" names the template in the same way. It is
                ' checked after FORETIART, so it wins when both are set; for example,
                ' "FORMATOETI=PALET.TXT" gives PALET.TXT.
                If Mid(Cadena(Ds_Comun.Tables(0).Rows(0).Item("TXT1")), 1, 11) = "FORMATOETI=" Then
                    NomFic = Replace(NomFic, Nombre_Fichero(NomFic), Replace(Ds_Comun.Tables(0).Rows(0).Item("TXT1"), "FORMATOETI=", ""))
                End If
            End If
            ' A template missing locally is copied from the shared WSOFYS-7 folder on AppDrive
            ' into Glo_Path. If it is not there either, the user is warned and nothing is written
            ' or printed.
            If Not Existe_fic(NomFic, False) Then
                If Not Existe_fic(AppDrive & "\WSOFYS-7\" & Nombre_Fichero(NomFic), True) Then
                    MsgBox("AVISO: No puede imprimir con este formato de etiqueta")
                    Exit Sub
                End If
                FileCopy(AppDrive & "\WSOFYS-7\" & Nombre_Fichero(NomFic), Glo_Path & Nombre_Fichero(NomFic))
            End If

            If Operacion = "N" Then 'Continuar en el mismo fichero
                FicheroUnicoOK = FicheroUnico
            Else
                ' Every occurrence of "TXT" in the template path is replaced, so ETIQ.TXT becomes
                ' ETIQ.OK. This OK file is what gets printed.
                FicheroUnicoOK = Replace(NomFic, "TXT", "OK")
            End If

            ' Mode "" starts a fresh file by deleting the old output. If it still exists the user
            ' is told to check permissions, and the Output open then truncates it anyway.
            If Operacion = "" Then
                If Existe_fic(FicheroUnicoOK, False) Then Kill(FicheroUnicoOK)
                If Existe_fic(FicheroUnicoOK, False) Then
                    MsgBox("AVISO: No pudo borrar el fichero " & FicheroUnicoOK & vbCrLf & "Revise los permisos de las carpetas y archivos")
                End If
                FileOpen(2, FicheroUnicoOK, OpenMode.Output)
            ElseIf Operacion = "N" Then
                ' Mode "N" appends, so successive calls collect labels in one file. The print step
                ' is skipped for "N", so a later call has to print the file.
                FileOpen(2, FicheroUnico, OpenMode.Append)
            End If

            ' Keeps the template chosen so far, so a language or client variant picked for one row
            ' does not carry over to the next.
            Dim NomFicBase As String = NomFic
            ' The Finally block closes file numbers 1 and 2 even when a row or a template line
            ' raises an error.
            Try
            For Each Fila_Comun In Ds_Comun.Tables(0).Rows
                NomFic = NomFicBase
                ' This switches to a language template when that file exists; for example,
                ' ETIQ.TXT with IDIOMA "EN" becomes ETIQEN.TXT. Each row starts its lookup from
                ' the template chosen before the loop.
                If Not Nada(Fila_Comun.Item("IDIOMA"), False) AndAlso Existe_fic(Replace(NomFic, ".TXT", Fila_Comun.Item("IDIOMA") & ".TXT")) Then
                    NomFic = Replace(NomFic, ".TXT", Fila_Comun.Item("IDIOMA") & ".TXT")
                End If
                If Empresa("LORDATEC") AndAlso Not Nada(Ds_Comun.Tables(0).Rows(0).Item("CLIETI"), True) Then 'SI EXISTE UN ARCHIVO ESPECIFICO DEL CLIENTE, SE COGE ESE
                    ' For example, CLIETI 123 gives C-123ETIQ.TXT in the same folder. CLIETI is
                    ' always read from the first row, so the same client prefix is tried for every row.
                    Nuevo_Fichero = Path_Fichero(NomFic) & "C-" & Ds_Comun.Tables(0).Rows(0).Item("CLIETI") & Nombre_Fichero(NomFic)
                    If Existe_fic(Nuevo_Fichero) Then NomFic = Nuevo_Fichero
                End If
                Depura("Sub Etiquetadora: NomFic=" & NomFic & "   FicheroUnico=" & FicheroUnico & "  Formato_Fijo=" & Formato_Fijo)
                ' The template is reopened for each row, so N rows give N consecutive copies of
                ' the label in the output.
                FileOpen(1, NomFic, OpenMode.Input)
                Do While Not EOF(1)
                    Linea = LineInput(1)
                    ' A line that is only "!D-TXT" is replaced whole by the row's TXT value. Any
                    ' markers inside that text are then handled by the steps below.
                    If Cadena(Linea) = "!D-TXT" Then Linea = Fila_Comun.Item("TXT")
                    ' InStr returns a position, and Or on the two positions is non-zero when
                    ' either marker appears. This turns the shared edit flag off for lines holding
                    ' !D-CANART or !D-NUM and on for all others.
                    If InStr(Linea, "!D-CANART") Or InStr(Linea, "!D-NUM") Then Edita_Numeros_Ds_Comun = False Else Edita_Numeros_Ds_Comun = True
                    'CONTROL
                    If Empresa("TALTELIO") AndAlso InStr(Linea, "!D-FECHA") > 0 Then Linea = Replace(Linea, "!D-FECHA", Glo_Hoy)
                    ' Int drops the fraction of LC5ART.
                    If Empresa("LORDATEC") AndAlso InStr(Linea, "!D-LC5ART") > 0 Then Linea = Replace(Linea, "!D-LC5ART", Int(Fila_Comun.Item("LC5ART")))
                    'Control para que si no existen los campos PESDF5,PESOBDF5,LOTDF5,TARADF5 funcione, utiliza los nuevos DS_FACDETALLE
                    If InStr(Linea, "!D-PESDF5") > 0 AndAlso Fila_Comun.Table.Columns.IndexOf("PESDF5") = -1 Then Linea = Replace(Linea, "PESDF5", "PESETX")
                    If InStr(Linea, "!D-PESOBDF5") > 0 AndAlso Fila_Comun.Table.Columns.IndexOf("PESOBDF5") = -1 Then Linea = Replace(Linea, "PESOBDF5", "PESETX")
                    If InStr(Linea, "!D-LOTDF5") > 0 AndAlso Fila_Comun.Table.Columns.IndexOf("LOTDF5") = -1 Then Linea = Replace(Linea, "LOTDF5", "LOT")
                    ' With no TARADF5 column, the tare prints as 0.
                    If InStr(Linea, "!D-TARADF5") > 0 AndAlso Fila_Comun.Table.Columns.IndexOf("TARADF5") = -1 Then Linea = Replace(Linea, "!D-TARADF5", "0")
                    If InStr(Linea, "!D-TARADF5") > 0 AndAlso Fila_Comun.Table.Columns.IndexOf("TARADF5") = -1 Then Linea = Replace(Linea, "!D-TARADF5", "0")
                    ' When FECDF1 is missing, the marker is left for Traduce_Campos.
                    If InStr(Linea, "!D-FECDF1") > 0 AndAlso Fila_Comun.Table.Columns.IndexOf("FECDF1") <> -1 Then Linea = Replace(Linea, "!D-FECDF1", mk_fec(Fila_Comun.Item("FECDF1")))
                    ' Priority: a FORCADART format applied to CAD, then a date computed from
                    ' CADART, and today when CADART is empty.
                    If InStr(Linea, "!D-CADUCIDAD") > 0 Then
                        If Not Nada(Fila_Comun.Item("FORCADART"), False) Then
                            Linea = Replace(Linea, "!D-CADUCIDAD", formato(mk_fec(Fila_Comun.Item("CAD")), "FECHA-" & Fila_Comun.Item("FORCADART")))
                        ElseIf Not Nada(Fila_Comun.Item("CADART"), True) Then
                            ' With CADUCIDAD "M" or "N", CADART counts months from today. For "M",
                            ' the day becomes Ultimo_dia for that month and year. For example,
                            ' CADART 6 gives today plus six months, moved to that day in "M" mode.
                            If Par("CADUCIDAD") = "M" Or Par("CADUCIDAD") = "N" Then
                                Fecha = CDate(Glo_Hoy).AddMonths(Fila_Comun.Item("CADART"))
                                If Par("CADUCIDAD") = "M" Then Fecha = Ultimo_dia(Month(Fecha), Year(Fecha)) & "/" & Month(Fecha) & "/" & Year(Fecha)
                                Fecha = mk_fec(Fecha)
                                Linea = Replace(Linea, "!D-CADUCIDAD", Fecha)
                            ElseIf Empresa("LORDATEC") And IsDate(Fila_Comun.Item("CAD")) Then
                                Linea = Replace(Linea, "!D-CADUCIDAD", Fila_Comun.Item("CAD"))
                            Else
                                ' Otherwise CADART counts days, so 30 gives today plus 30. The
                                ' Date is inserted with its default string form, not through
                                ' mk_fec.
                                Linea = Replace(Linea, "!D-CADUCIDAD", CDate(Glo_Hoy).AddDays(Fila_Comun.Item("CADART")))
                            End If
                        Else
                            Linea = Replace(Linea, "!D-CADUCIDAD", Glo_Hoy)
                        End If
                    End If
                    ' Works like !D-CADUCIDAD, but the base date is the elaboration date FECCFA.
                    ' When FECCFA is not a valid date, it falls back to CAD or to today and shows
                    ' a warning for each affected line.
                    If InStr(Linea, "!D-CADUCICFA") > 0 Then
                        If Not Nada(Fila_Comun.Item("CADART"), True) Then
                            ' Month mode is used only when FECCFA is valid or CAD is not. So with
                            ' FECCFA missing but CAD valid, the code reaches the CAD branch and
                            ' prints CAD unchanged.
                            If (Par("CADUCIDAD") = "M" Or Par("CADUCIDAD") = "N") AndAlso (IsDate(Fila_Comun.Item("FECCFA")) Or Not IsDate(Fila_Comun.Item("CAD"))) Then
                                If Not IsDate(Fila_Comun.Item("FECCFA")) Then MsgBox("AVISO: No se encontró el CFA (parte de elaboración) correspondiente" & vbCrLf & "Se usará la fecha de hoy como elaboración", MsgBoxStyle.Critical)
                                Fecha = CDate(If(IsDate(Fila_Comun.Item("FECCFA")), Fila_Comun.Item("FECCFA"), Glo_Hoy)).AddMonths(Fila_Comun.Item("CADART"))
                                If Par("CADUCIDAD") = "M" Then Fecha = Ultimo_dia(Month(Fecha), Year(Fecha)) & "/" & Month(Fecha) & "/" & Year(Fecha)
                                Fecha = mk_fec(Fecha)
                                Linea = Replace(Linea, "!D-CADUCICFA", Fecha)
                            ElseIf IsDate(Fila_Comun.Item("FECCFA")) Then
                                Linea = Replace(Linea, "!D-CADUCICFA", CDate(Fila_Comun.Item("FECCFA")).AddDays(Fila_Comun.Item("CADART")))
                            ElseIf IsDate(Fila_Comun.Item("CAD")) Then
                                Linea = Replace(Linea, "!D-CADUCICFA", Fila_Comun.Item("CAD"))
                            Else
                                MsgBox("AVISO: No se encontró el CFA (parte de elaboración) correspondiente" & vbCrLf & "Se usará la fecha de hoy como elaboración", MsgBoxStyle.Critical)
                                Linea = Replace(Linea, "!D-CADUCICFA", CDate(Glo_Hoy).AddDays(Fila_Comun.Item("CADART")))
                            End If
                        Else
                            ' With no CADART, the marker becomes FECCFA itself, or today after a
                            ' warning.
                            If IsDate(Fila_Comun.Item("FECCFA")) Then
                                Linea = Replace(Linea, "!D-CADUCICFA", Fila_Comun.Item("FECCFA"))
                            Else
                                MsgBox("AVISO: No se encontró el CFA (parte de elaboración) correspondiente" & vbCrLf & "Se usará la fecha de hoy como elaboración", MsgBoxStyle.Critical)
                                Linea = Replace(Linea, "!D-CADUCICFA", CDate(Glo_Hoy))
                            End If
                        End If
                    End If
                    ' Gives 45 days before the expiry date computed as for !D-CADUCIDAD, with no
                    ' last-day adjustment. For example, CADART 100 in day mode gives today plus
                    ' 55.
                    If InStr(Linea, "!D-CAD45") > 0 Then
                        If Not Nada(Fila_Comun.Item("CADART"), True) Then
                            If Par("CADUCIDAD") = "M" Or Par("CADUCIDAD") = "N" Then
                                Fecha = CDate(Glo_Hoy).AddMonths(Fila_Comun.Item("CADART"))
                                Fecha = CDate(Fecha).AddDays(-45)
                                Fecha = mk_fec(Fecha)
                                Linea = Replace(Linea, "!D-CAD45", Fecha)
                            Else
                                Linea = Replace(Linea, "!D-CAD45", CDate(Glo_Hoy).AddDays(Fila_Comun.Item("CADART") - 45))
                            End If
                        Else
                            Linea = Replace(Linea, "!D-CAD45", Glo_Hoy)
                        End If
                    End If
                    ' CANLOTETX is truncated with Int and formatted with "0000" and length 4.
                    If InStr(Linea, "!D-CANLOTETX4") > 0 Then Linea = Replace(Linea, "!D-CANLOTETX4", formato(Int(Valor(Cadena(Fila_Comun.Item("CANLOTETX")))), "0000", 4))
                    If InStr(Linea, "!D-CANART4") > 0 Then Linea = Replace(Linea, "!D-CANART4", formato(Int(Valor(Cadena(Fila_Comun.Item("CANART")))), "0000", 4))
                    If InStr(Linea, "!D-EANART12") > 0 Then Linea = Replace(Linea, "!D-EANART12", Mid(Cadena(Fila_Comun.Item("EANART")), 1, 12))
                    If InStr(Linea, "!D-EANART12") > 0 Then Linea = Replace(Linea, "!D-EANART12", Mid(Cadena(Fila_Comun.Item("EANART")), 1, 12))
                    ' Mid takes characters 10 and 11 of LOT. A LOT shorter than 10 characters
                    ' gives an empty string.
                    If InStr(Linea, "!D-LOTE1011") > 0 Then Linea = Replace(Linea, "!D-LOTE1011", Mid(Cadena(Fila_Comun.Item("LOT")), 10, 2))
                    If InStr(Linea, "!D-DESART50") > 0 Then Linea = Replace(Linea, "!D-DESART50", Mid(Cadena(Fila_Comun.Item("DESART")), 1, 50))
                    ' Characters 51 to 100 of DESART, so a long description can run across two
                    ' template fields together with !D-DESART50.
                    If InStr(Linea, "!D-DESART51") > 0 Then Linea = Replace(Linea, "!D-DESART51", Mid(Cadena(Fila_Comun.Item("DESART")), 51, 50))
                    If InStr(Linea, "!D-PROART") > 0 Then Linea = Replace(Linea, "!D-PROART", "P" + Cadena(Fila_Comun.Item("PROART")))
                    ' The same PESETX weight is written through mk_edit mode "N" instead of the
                    ' "8" used by !D-PESETX.
                    If InStr(Linea, "!D-PESOSIN") > 0 Then Linea = Replace(Linea, "!D-PESOSIN", mk_edit("N", Valor(Fila_Comun.Item("PESETX"))))
                    If InStr(Linea, "!D-PESETX") > 0 Then Linea = Replace(Linea, "!D-PESETX", mk_edit("8", Valor(Fila_Comun.Item("PESETX"))))
                    ' The check on "!D-PESOBDF5" is needed because "!D-PESOB" is a prefix of it.
                    ' Without it, that marker would be cut into a weight followed by "DF5".
                    If InStr(Linea, "!D-PESOB") > 0 And InStr(Linea, "!D-PESOBDF5") = 0 Then Linea = Replace(Linea, "!D-PESOB", mk_edit("8", Valor(Fila_Comun.Item("PESOB"))))
                    If InStr(Linea, "!D-VOLUMEN") > 0 Then Linea = Replace(Linea, "!D-VOLUMEN", mk_edit("8", Valor(Fila_Comun.Item("VOLUMEN"))))
                    If InStr(Linea, "!D-CANLOTETXN") > 0 Then Linea = Replace(Linea, "!D-CANLOTETXN", Int(Valor(Cadena(Fila_Comun.Item("CANLOTETX")))))  'NO QUITAR ESTA LINEA. NO SE SI SE USA
                    If InStr(Linea, "!D-BULTO") > 0 Then Linea = Replace(Linea, "!D-BULTO", Int(Valor(Cadena(Fila_Comun.Item("BULTO")))))
                    If InStr(Linea, "!D-NBUETI") > 0 Then Linea = Replace(Linea, "!D-NBUETI", Int(Valor(Cadena(Fila_Comun.Item("NBUETI")))))
                    If InStr(Linea, "!D-DIXARA") > 0 Then Linea = Replace(Linea, "!D-DIXARA", mk_edit("8", Valor(Fila_Comun.Item("DIXARA"))))
                    If InStr(Linea, "!D-DIYARA") > 0 Then Linea = Replace(Linea, "!D-DIYARA", mk_edit("8", Valor(Fila_Comun.Item("DIYARA"))))
                    If InStr(Linea, "!D-DIZARA") > 0 Then Linea = Replace(Linea, "!D-DIZARA", mk_edit("8", Valor(Fila_Comun.Item("DIZARA"))))
                    ' When the column is missing, a message is shown and the marker stays in the
                    ' line. This happens once per affected line per row.
                    If InStr(Linea, "!D-A_BULIARA") > 0 Then
                        If Ds_Comun.Tables(0).Columns.IndexOf("A_BULIARA") = -1 Then
                            MsgBox("Error al procesar " & vbNewLine & Linea & vbNewLine & " No existe el dato")
                        Else
                            Linea = Replace(Linea, "!D-A_BULIARA", Int(Valor(Fila_Comun.Item("A_BULIARA"))))
                        End If
                    End If
                    If InStr(Linea, "!D-A_PESIARA") > 0 Then
                        If Ds_Comun.Tables(0).Columns.IndexOf("A_PESIARA") = -1 Then
                            MsgBox("Error al procesar " & vbNewLine & Linea & vbNewLine & " No existe el dato")
                        Else
                            Linea = Replace(Linea, "!D-A_PESIARA", mk_edit("8", Valor(Fila_Comun.Item("A_PESIARA"))))
                        End If
                    End If
                    ' Kilos per package is A_PESIARA divided by A_BULIARA, and 0 when either is
                    ' zero. For example, 120 and 8 give 15.
                    If InStr(Linea, "!D-KGBULIARA") > 0 Then
                        If Ds_Comun.Tables(0).Columns.IndexOf("A_BULIARA") = -1 Or Ds_Comun.Tables(0).Columns.IndexOf("A_PESIARA") = -1 Then
                            MsgBox("Error al procesar " & vbNewLine & Linea & vbNewLine & " No existe el dato")
                        Else
                            If Valor(Fila_Comun.Item("A_PESIARA")) <> 0 And Valor(Fila_Comun.Item("A_BULIARA")) <> 0 Then
                                i = Valor(Fila_Comun.Item("A_PESIARA")) / Valor(Fila_Comun.Item("A_BULIARA"))
                            Else
                                i = 0
                            End If
                            Linea = Replace(Linea, "!D-KGBULIARA", mk_edit("8", Valor(i)))
                        End If
                    End If
                    ' Units per package is F_CANIARA divided by A_BULIARA, and 0 when either is
                    ' zero. For example, 48 and 4 give 12.
                    If InStr(Linea, "!D-UDBULIARA") > 0 Then
                        If Ds_Comun.Tables(0).Columns.IndexOf("A_BULIARA") = -1 Or Ds_Comun.Tables(0).Columns.IndexOf("F_CANIARA") = -1 Then
                            MsgBox("Error al procesar " & vbNewLine & Linea & vbNewLine & " No existe el dato")
                        Else
                            If Fila_Comun.Item("F_CANIARA") <> 0 And Fila_Comun.Item("A_BULIARA") <> 0 Then
                                i = Valor(Fila_Comun.Item("F_CANIARA")) / Valor(Fila_Comun.Item("A_BULIARA"))
                            Else
                                i = 0
                            End If
                            Linea = Replace(Linea, "!D-UDBULIARA", mk_edit("8", Valor(i)))
                        End If
                    End If
                    If InStr(Linea, "!D-VD2") > 0 Then Linea = Replace(Linea, "!D-VD2", Int(Valor(Cadena(Fila_Comun.Item("VD2")))))
                    If InStr(Linea, "!D-PESCANLOT") > 0 Then
                        ' A whole value such as 12 prints as "12". A value such as 12.5 goes
                        ' through mk_edit mode "8".
                        If Int(Valor(Cadena(Fila_Comun.Item("PESCANLOT")))) = Valor(Cadena(Fila_Comun.Item("PESCANLOT"))) Then
                            Linea = Replace(Linea, "!D-PESCANLOT", Int(Valor(Cadena(Fila_Comun.Item("PESCANLOT")))))
                        Else
                            Linea = Replace(Linea, "!D-PESCANLOT", mk_edit("8", Valor(Cadena(Fila_Comun.Item("PESCANLOT"))), False))
                        End If
                    End If
                    If InStr(Linea, "!D-UBI") > 0 Then Linea = Replace(Linea, "!D-UBI", Int(Valor(Cadena(Fila_Comun.Item("UBI")))))
                    ' Today in ddmmyy form, followed directly by LOT.
                    If InStr(Linea, "!D-HOYLOT") > 0 Then Linea = Replace(Linea, "!D-HOYLOT", formato(Glo_Hoy, "ddmmyy") & Cadena(Fila_Comun.Item("LOT")))
                    If InStr(Linea, "!D-FECHA") > 0 Then Linea = Replace(Linea, "!D-FECHA", mk_fec(Fila_Comun.Item("FECHA")))
                    ' "!D-CAD" is a prefix of !D-CADUCIDAD, !D-CADUCICFA and !D-CAD45, so this
                    ' step must stay after theirs. Otherwise those markers would become a CAD date
                    ' with their suffix left attached.
                    If InStr(Linea, "!D-CAD") > 0 Then Linea = Replace(Linea, "!D-CAD", mk_fec(Fila_Comun.Item("CAD")))
                    ' !D-LOTPROARA goes to Traduce_Campos before the next step. Otherwise, when
                    ' the LOTPRO column is missing, its "!D-LOTPRO" prefix would be blanked and
                    ' "ARA" would be left behind.
                    If InStr(Linea, "!D-LOTPROARA") > 0 Then Linea = Traduce_Campos(Linea)
                    If InStr(Linea, "!D-LOTPRO") > 0 AndAlso Ds_Comun.Tables(0).Columns.IndexOf("LOTPRO") = -1 Then Linea = Replace(Linea, "!D-LOTPRO", "")
                    ' Every line passes through Traduce_Campos after the specific substitutions,
                    ' while Fila_Comun and the edit flag still describe this row and line.
                    Linea = Traduce_Campos(Linea)
                    ' Lines with <b> or </b> tags are rewritten by Version7.Separa_Negrita_Godex
                    ' before output.
                    If InStr(Linea, "<b>") > 0 Or InStr(Linea, "</b>") > 0 Then Linea = Version7.Separa_Negrita_Godex(Linea)
                    PrintLine(2, Linea)
                Loop
                ' Closing here lets the next row reopen the template from its first line.
                FileClose(1)
            Next
            Finally
                FileClose(1)
                FileClose(2)
            End Try
        End If

        ' Clears the shared row and flag so code that runs later does not see the last row's
        ' values.
        Edita_Numeros_Ds_Comun = False
        Fila_Comun = Nothing

        ' "N" never prints, and an empty table prints nothing. For "I" and "", FicheroUnicoOK is
        ' the file handed to the command.
        If Not Operacion = "N" AndAlso Ds_Comun.Tables(0).Rows.Count > 0 Then
            ' In development mode (except TELLATEC), the file opens in Notepad instead of going to
            ' the printer.
            If Glo_Desarrollo And Not Empresa("TELLATEC") Then   'Lo veo de interés que el auto procese al Godex
                ' Shell returns without waiting, so the method continues while the editor is open.
                Shell("NOTEPAD " & FicheroUnicoOK, AppWinStyle.MaximizedFocus) 'LO IMPRIME
            Else
                Dim Fichero As String

                ' IMPETIBAT, expanded by Traduce_Parametros, names the print command. A command
                ' containing NOTEPAD is shown maximized. Any other command must exist as a file
                ' and runs hidden, with the output path as its argument.
                If Not Par("IMPETIBAT") = "" Then
                    Fichero = Traduce_Parametros(Par("IMPETIBAT"))
                    If InStr(Fichero, "NOTEPAD") > 0 Then
                        Shell(Fichero & " " & FicheroUnicoOK, AppWinStyle.MaximizedFocus)
                    Else
                        If Not Existe_fic(Fichero) Then
                            MsgBox("AVISO: No existe el fichero " & Fichero)
                        Else
                            Depura("IMPRESIÓN ETIQUETAS:" & Fichero & " " & FicheroUnicoOK)

                            Shell(Fichero & " " & FicheroUnicoOK, AppWinStyle.Hide)
                        End If
                    End If
                Else
                    ' Without IMPETIBAT, the fallback order is IMPRIME.BAT in Glo_Path, then the
                    ' shared IMPRIME2.BAT for output names containing ETIQE, then the shared
                    ' IMPRIME.BAT.
                    Fichero = Glo_Path & "IMPRIME.BAT"
                    If Existe_fic(Fichero) Then
                        If InStr(Fichero, "NOTEPAD") > 0 Then
                            Shell(Fichero & " " & FicheroUnicoOK, AppWinStyle.MaximizedFocus)
                        Else
                            Depura("IMPRESIÓN ETIQUETAS:" & Fichero & " " & FicheroUnicoOK)
                            Shell(Fichero & " " & FicheroUnicoOK, AppWinStyle.Hide)
                        End If
                    Else
                        'SI ES ETIQE, SE ENVIA AL IMPRIME2
                        If InStr(FicheroUnicoOK, "ETIQE") > 0 Then
                            ' Output names containing ETIQE go to the separate IMPRIME2.BAT in the
                            ' shared folder.
                            Fichero = AppDrive & "\WSOFYS-7\IMPRIME2.BAT"
                            If Not Existe_fic(Fichero) Then
                                MsgBox("AVISO: No existe el fichero " & Fichero)
                            Else
                                Depura("IMPRESIÓN ETIQUETAS:" & Fichero & " " & FicheroUnicoOK)
                                Shell(Fichero & " " & FicheroUnicoOK, AppWinStyle.Hide)
                            End If
                        Else
                            ' If the shared IMPRIME.BAT is missing, the user gets only a warning
                            ' and the labels stay unprinted in FicheroUnicoOK.
                            Fichero = AppDrive & "\WSOFYS-7\IMPRIME.BAT"
                            If Not Existe_fic(Fichero) Then
                                MsgBox("AVISO: No existe el fichero " & Fichero)
                            Else
                                Depura("IMPRESIÓN ETIQUETAS:" & Fichero & " " & FicheroUnicoOK)
                                Shell(Fichero & " " & FicheroUnicoOK, AppWinStyle.Hide)
                            End If
                        End If
                    End If
                End If
            End If
        End If

        ' FileLen raises an exception when FicheroUnicoOK does not exist, so a missing output file
        ' ends the call with an error.
        FileLen(FicheroUnicoOK)
    End Sub

End Class
