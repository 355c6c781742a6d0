Partial Public Class FR_MANT
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Builds a pipe-separated list of client codes from the order summary, asking the user about
    ''' each client unless Seleccion is "M" or "P". It then sends pending order lines through two
    ''' passes. The first pass covers models whose lines have DORTC rows, and the second covers
    ''' models with INVMODE = 'N' using DDCTC alone. Each accepted line is passed to
    ''' Enlace_Parcial_Tyc and Graba_Docu_Tyc, and at the end the range of ALB numbers created is
    ''' printed.
    ''' </summary>
    Private Sub Genera_Albaranes_Tyc(CliIni As String, CliFin As String, DieIni As String, DieFin As String, FeeIni As String, FeeFin As String, ModIni As String, ModFin As String, Series As String, Agentes As String, Ruptura As String, Seleccion As String)
        Dim Ds As DataSet, Ds1 As DataSet, Cadena As String, Cadena1 As String, Cadena4 As String, Linea As DataRow, Linea1 As DataRow
        ' Tallas_Linea is indexed 1 to 20 to match the twenty size arguments of
        ' Enlace_Parcial_Tyc, and index 0 is unused. Every loop runs only to Max_Tallas, so
        ' positions above Max_Tallas are never written and stay 0 in every call.
        Dim Total As Integer, Tallas As Integer, Tallas_Linea(20) As Integer, Tyc As Boolean, PrimerMos As Boolean, Creado As Boolean
        ' Numero counts the lines handed to Enlace_Parcial_Tyc across both passes, and it alone
        ' decides whether anything is printed at the end.
        Dim Numero As Integer = 0
        Dim Numero2 As Integer
        Dim Numero3 As Integer

        Cadena = ""
        ' The shared Ds_Comun receives a summary of "PED" documents filtered by the caller's date,
        ' client, DIE, model, series and agent ranges; each row gives a client in CLIL55 and a
        ' total in TOTL55.
        Ds_Comun = Resumen_Documentos_Tallas_Colores_Cli("PED", "", "", "", "ZZZ", "0", "9999999", "01/01/1900", "31/12/2075", FeeIni, FeeFin, CliIni, CliFin, DieIni, DieFin, ModIni, ModFin, "", "ZZZZ", 0, 99999, 0, 99999, 0, 9999, "S", "2", "", "", "", "ZZZZZZ", "C", Series, Agentes, "", "", "", "", "", "", "", "", "", "", "", "", "", 1)
        For Each Linea In Ds_Comun.Tables(0).Rows
            Ds = Sel("SELECT BLQCLI, NOMCLI, AVICLI FROM CLI WHERE CODCLI = " & Linea("CLIL55"))
            ' A blocked client gets a message and is skipped even when TOTL55 is positive, so none
            ' of its lines are processed later.
            If Ds.Tables(0).Rows(0)("BLQCLI") = "S" Then
                MsgBox("Cliente " & Linea("CLIL55") & " " & Ds.Tables(0).Rows(0)("NOMCLI") & " bloqueado " & Chr(13) & Ds.Tables(0).Rows(0)("AVICLI"))
            ElseIf Linea("TOTL55") > 0 Then
                ' Only non-blocked clients with a positive TOTL55 reach this point.
                Ds = Get_Cli(PrimerMos, Linea("CLIL55"), "*", False)
                ' The AVICLI warning is shown only in interactive mode, so runs with "M" or "P"
                ' show no dialogs here.
                If Not Nada(Ds.Tables(0).Rows(0)("AVICLI")) And (Seleccion <> "M" And Seleccion <> "P") Then
                    MsgBox("AVISO: Cliente " & Linea("CLIL55") & ":" & Trim(Ds.Tables(0).Rows(0)("NOMCLI")) & vbCrLf & Ds.Tables(0).Rows(0)("AVICLI"))
                End If
                Creado = False
                ' In "M" and "P" modes every non-blocked client with a positive total is included
                ' without asking.
                If Seleccion = "M" Or Seleccion = "P" Then
                    Creado = True
                End If
                ' AndAlso keeps the Yes/No question from appearing when the client is already
                ' accepted.
                If Creado = False AndAlso MsgBox("Cliente " & Linea("CLIL55") & ":" & Trim(Ds.Tables(0).Rows(0)("NOMCLI")) & "  tiene " & Linea("TOTL55") & " prendas para servir. ¿Desea servirlos?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                    Creado = True
                End If
                If Creado = True Then
                    ' Cadena grows as, for example, "12|45|", and the trim below turns it into
                    ' "12|45".
                    Cadena = Cadena & Linea("CLIL55") & "|"
                End If
            End If
        Next
        If Len(Cadena) > 1 Then
            Cadena = Mid(Cadena, 1, Len(Cadena) - 1)
        End If

        ' When no client was accepted, the method returns without any message and without printing
        ' anything.
        If Len(Cadena) = 0 Then
            Exit Sub
        End If

        Rarena()
        Cadena1 = ""
        ' Cadena1 gathers the filters for the model list. Construct receives either the pipe list
        ' or an "ini:fin" pair, together with a column name and a type letter.
        Cadena1 = Cadena1 & Construct(Cadena, "CLICDCTC", "N")
        Cadena1 = Cadena1 & Construct(DieIni & ":" & DieFin, "DIECDCTC", "N")
        Cadena1 = Cadena1 & Construct(FeeIni & ":" & FeeFin, "FEECDCTC", "F")
        Cadena1 = Cadena1 & Construct(ModIni & ":" & ModFin, "CODMODE", "A")
        If Nada(Series) = False Then
            ' Series and Agentes arrive comma-separated and are turned into the same pipe form
            ' used for the client list.
            Cadena1 = Cadena1 & Construct(Replace(Series, ",", "|"), "CSEMODE", "A")
        End If
        If Nada(Agentes) = False Then
            Cadena1 = Cadena1 & Construct(Replace(Agentes, ",", "|"), "AGECDCTC", "N")
        End If

        ' First pass model list: distinct models of non-cancelled (ESTCDCTC < 'X') PED lines that
        ' have a matching DORTC row by document, type, number and line.
        Ds1 = Sel("SELECT DISTINCT CODMODE, DESMODE FROM CDCTC, DDCTC, DORTC, MODE WHERE ESTCDCTC < 'X' AND DOCCDCTC = 'PED' AND DOCCDCTC = DOCDDCTC AND TIPCDCTC = TIPDDCTC AND SERCDCTC = SERDDCTC AND NUMCDCTC = NUMDDCTC AND DOCPDORTC = DOCDDCTC AND TIPPDORTC = TIPDDCTC AND NUMPDORTC = NUMDDCTC AND LINPDORTC = LINDDCTC AND MODDDCTC = CODMODE " & Cadena1)
        Rnormal()

        ' Numero2 is the next ALB number in the current series, taken before anything is
        ' generated. It becomes the start of the printed range.
        Numero2 = Max_Campo("CDCTC", "NUMCDCTC", "DOCCDCTC = 'ALB' AND SERCDCTC = '" & Par("SER") & "'") + 1
        Numero = 0

        For Each Linea1 In Ds1.Tables(0).Rows

            Rarena()
            Cadena4 = ""
            Cadena4 = Cadena4 & Construct(Cadena, "CLICDCTC", "N")
            Cadena4 = Cadena4 & Construct(DieIni & ":" & DieFin, "DIECDCTC", "N")
            Cadena4 = Cadena4 & Construct(FeeIni & ":" & FeeFin, "FEECDCTC", "F")
            ' The per-model filter uses the client list, DIE, date and model only. Series and
            ' agent filters were applied only when choosing the models.
            Cadena4 = Cadena4 & Construct(Linea1("CODMODE"), "MODDDCTC", "A")
            Ds = Sel("SELECT CLICDCTC,DIECDCTC,FPACDCTC,AGECDCTC,COMCDCTC,FEVCDCTC,FEECDCTC,MARMODE,INVMODE,DDCTC.*,DORTC.* FROM CDCTC, DDCTC, DORTC, MODE WHERE ESTCDCTC < 'X' AND DOCCDCTC = DOCDDCTC AND TIPCDCTC = TIPDDCTC AND SERCDCTC = SERDDCTC AND NUMCDCTC = NUMDDCTC AND DOCPDORTC = DOCDDCTC AND TIPPDORTC = TIPDDCTC AND NUMPDORTC = NUMDDCTC AND LINPDORTC = LINDDCTC AND MODDDCTC = CODMODE" & Cadena4)

            For Each Linea In Ds.Tables(0).Rows
                ' Nulls are cleared first so the size arithmetic below does not meet DBNull
                ' values.
                QuitarNulos(Linea, True, False, "")
                Total = 0
                ' Pending quantity comes from C minus S per size when DOCPDORTC is empty and
                ' INVMODE is "N", and from F minus S otherwise. For example, C01 = 5 and S01 = 2
                ' give 3, while F01 = 4 and S01 = 2 give 2.
                If Nada(Linea("DOCPDORTC")) = True And Linea("INVMODE") = "N" Then
                    For Tallas = 1 To Max_Tallas
                        Total = Total + Linea("C" & Format(Tallas, "00") & "DDCTC") - Linea("S" & Format(Tallas, "00") & "DDCTC")
                    Next
                Else
                    For Tallas = 1 To Max_Tallas
                        Total = Total + Linea("F" & Format(Tallas, "00") & "DORTC") - Linea("S" & Format(Tallas, "00") & "DDCTC")
                    Next
                End If
                If Total > 0 Then
                    ' Tyc starts true for every line with a positive pending total, and each
                    ' following check can only clear it.
                    Tyc = True
                    ' In mode "P", the line is dropped if any line of the same document has a size
                    ' where F is below C - S while C - S is positive. For example, C03 = 10, S03 =
                    ' 4 and F03 = 5 give 5 < 6, so one short size anywhere holds back the whole
                    ' document.
                    If Seleccion = "P" Then
                        If Sel("SELECT COUNT(*) FROM DDCTC INNER JOIN DORTC ON DOCPDORTC = DOCDDCTC AND TIPPDORTC = TIPDDCTC AND NUMPDORTC = NUMDDCTC AND LINPDORTC = LINDDCTC WHERE DOCDDCTC = '" & Linea("DOCDDCTC") & "' AND TIPDDCTC = '" & Linea("TIPDDCTC") & "' AND SERDDCTC = '" & Linea("SERDDCTC") & "' AND NUMDDCTC = " & Linea("NUMDDCTC") & " AND (F01DORTC < (C01DDCTC - S01DDCTC) AND (C01DDCTC - S01DDCTC) > 0 OR F02DORTC < (C02DDCTC - S02DDCTC) AND (C02DDCTC - S02DDCTC) > 0 OR F03DORTC < (C03DDCTC - S03DDCTC) AND (C03DDCTC - S03DDCTC) > 0 OR F04DORTC < (C04DDCTC - S04DDCTC) AND (C04DDCTC - S04DDCTC) > 0 OR F05DORTC < (C05DDCTC - S05DDCTC) AND (C05DDCTC - S05DDCTC) > 0 OR F06DORTC < (C06DDCTC - S06DDCTC) AND (C06DDCTC - S06DDCTC) > 0 OR F07DORTC < (C07DDCTC - S07DDCTC) AND (C07DDCTC - S07DDCTC) > 0 OR F08DORTC < (C08DDCTC - S08DDCTC) AND (C08DDCTC - S08DDCTC) > 0 OR F09DORTC < (C09DDCTC - S09DDCTC) AND (C09DDCTC - S09DDCTC) > 0 OR F10DORTC < (C10DDCTC - S10DDCTC) AND (C10DDCTC - S10DDCTC) > 0 OR F11DORTC < (C11DDCTC - S11DDCTC) AND (C11DDCTC - S11DDCTC) > 0 OR F12DORTC < (C12DDCTC - S12DDCTC) AND (C12DDCTC - S12DDCTC) > 0 OR F13DORTC < (C13DDCTC - S13DDCTC) AND (C13DDCTC - S13DDCTC) > 0 OR F14DORTC < (C14DDCTC - S14DDCTC) AND (C14DDCTC - S14DDCTC) > 0 OR F15DORTC < (C15DDCTC - S15DDCTC) AND (C15DDCTC - S15DDCTC) > 0 OR F16DORTC < (C16DDCTC - S16DDCTC) AND (C16DDCTC - S16DDCTC) > 0 OR F17DORTC < (C17DDCTC - S17DDCTC) AND (C17DDCTC - S17DDCTC) > 0 OR F18DORTC < (C18DDCTC - S18DDCTC) AND (C18DDCTC - S18DDCTC) > 0 OR F19DORTC < (C19DDCTC - S19DDCTC) AND (C19DDCTC - S19DDCTC) > 0 OR F20DORTC < (C20DDCTC - S20DDCTC) AND (C20DDCTC - S20DDCTC) > 0)").Tables(0).Rows(0)(0) > 0 Then
                            Tyc = False
                        End If
                    End If
                    ' Mode "M" applies the same shortfall test, limited to lines of the same
                    ' document whose model has the same MARMODE, and read through VI_CDCTC_DDCTC
                    ' for PED documents with ESTCDCTC other than 'X'. Lines with an empty MARMODE
                    ' are always dropped in this mode.
                    If Seleccion = "M" Then
                        If Nada(Linea("MARMODE")) = False Then
                            If Sel("SELECT COUNT(*) FROM VI_CDCTC_DDCTC INNER JOIN DORTC ON DOCPDORTC = DOCDDCTC AND TIPPDORTC = TIPDDCTC AND NUMPDORTC = NUMDDCTC AND LINPDORTC = LINDDCTC INNER JOIN MODE ON MODDDCTC = CODMODE WHERE DOCDDCTC = '" & Linea("DOCDDCTC") & "' AND TIPDDCTC = '" & Linea("TIPDDCTC") & "' AND SERDDCTC = '" & Linea("SERDDCTC") & "' AND NUMDDCTC = " & Linea("NUMDDCTC") & " AND MARMODE = '" & Linea("MARMODE") & "' AND DOCCDCTC = 'PED' AND ESTCDCTC <> 'X' AND (F01DORTC < (C01DDCTC - S01DDCTC) AND (C01DDCTC - S01DDCTC) > 0 OR F02DORTC < (C02DDCTC - S02DDCTC) AND (C02DDCTC - S02DDCTC) > 0 OR F03DORTC < (C03DDCTC - S03DDCTC) AND (C03DDCTC - S03DDCTC) > 0 OR F04DORTC < (C04DDCTC - S04DDCTC) AND (C04DDCTC - S04DDCTC) > 0 OR F05DORTC < (C05DDCTC - S05DDCTC) AND (C05DDCTC - S05DDCTC) > 0 OR F06DORTC < (C06DDCTC - S06DDCTC) AND (C06DDCTC - S06DDCTC) > 0 OR F07DORTC < (C07DDCTC - S07DDCTC) AND (C07DDCTC - S07DDCTC) > 0 OR F08DORTC < (C08DDCTC - S08DDCTC) AND (C08DDCTC - S08DDCTC) > 0 OR F09DORTC < (C09DDCTC - S09DDCTC) AND (C09DDCTC - S09DDCTC) > 0 OR F10DORTC < (C10DDCTC - S10DDCTC) AND (C10DDCTC - S10DDCTC) > 0 OR F11DORTC < (C11DDCTC - S11DDCTC) AND (C11DDCTC - S11DDCTC) > 0 OR F12DORTC < (C12DDCTC - S12DDCTC) AND (C12DDCTC - S12DDCTC) > 0 OR F13DORTC < (C13DDCTC - S13DDCTC) AND (C13DDCTC - S13DDCTC) > 0 OR F14DORTC < (C14DDCTC - S14DDCTC) AND (C14DDCTC - S14DDCTC) > 0 OR F15DORTC < (C15DDCTC - S15DDCTC) AND (C15DDCTC - S15DDCTC) > 0 OR F16DORTC < (C16DDCTC - S16DDCTC) AND (C16DDCTC - S16DDCTC) > 0 OR F17DORTC < (C17DDCTC - S17DDCTC) AND (C17DDCTC - S17DDCTC) > 0 OR F18DORTC < (C18DDCTC - S18DDCTC) AND (C18DDCTC - S18DDCTC) > 0 OR F19DORTC < (C19DDCTC - S19DDCTC) AND (C19DDCTC - S19DDCTC) > 0 OR F20DORTC < (C20DDCTC - S20DDCTC) AND (C20DDCTC - S20DDCTC) > 0)").Tables(0).Rows(0)(0) > 0 Then
                                Tyc = False
                            End If
                        Else
                            Tyc = False
                        End If
                    End If
                    If Tyc = True Then
                        ' In every mode, a line taking quantities from DORTC must have C = F - S
                        ' for each size. For example, C01 = 6, F01 = 8 and S01 = 2 passes, and a
                        ' single mismatch drops the line.
                        If Not (Nada(Linea("DOCPDORTC")) = True And Linea("INVMODE") = "N") Then
                            For Tallas = 1 To Max_Tallas
                                If Linea("C" & Format(Tallas, "00") & "DDCTC") <> Linea("F" & Format(Tallas, "00") & "DORTC") - Linea("S" & Format(Tallas, "00") & "DDCTC") Then
                                    Tyc = False
                                End If
                            Next
                        End If
                    End If
                    If Tyc = True Then
                        ' The quantities sent use the same source, C or F, that produced Total
                        ' above.
                        If Nada(Linea("DOCPDORTC")) = True And Linea("INVMODE") = "N" Then
                            For Tallas = 1 To Max_Tallas
                                Tallas_Linea(Tallas) = Linea("C" & Format(Tallas, "00") & "DDCTC") - Linea("S" & Format(Tallas, "00") & "DDCTC")
                            Next
                        Else
                            For Tallas = 1 To Max_Tallas
                                Tallas_Linea(Tallas) = Linea("F" & Format(Tallas, "00") & "DORTC") - Linea("S" & Format(Tallas, "00") & "DDCTC")
                            Next
                        End If
                        Numero = Numero + 1

                        ' The order line key, the client header fields, the twenty size
                        ' quantities, FEVCDCTC converted with Comun_Publico.Cadena, Ruptura and
                        ' "E" are passed along. Graba_Docu_Tyc then receives the document key and
                        ' runs once for each line sent, so a document with several lines is passed
                        ' to it several times.
                        Enlace_Parcial_Tyc(Linea("DOCDDCTC"), Linea("TIPDDCTC"), Linea("SERDDCTC"), Linea("NUMDDCTC"), Linea("LINDDCTC"), Linea("CLICDCTC"), Linea("DIECDCTC"), Linea("FPACDCTC"), Linea("AGECDCTC"), Linea("COMCDCTC"), Tallas_Linea(1), Tallas_Linea(2), Tallas_Linea(3), Tallas_Linea(4), Tallas_Linea(5), Tallas_Linea(6), Tallas_Linea(7), Tallas_Linea(8), Tallas_Linea(9), Tallas_Linea(10), Tallas_Linea(11), Tallas_Linea(12), Tallas_Linea(13), Tallas_Linea(14), Tallas_Linea(15), Tallas_Linea(16), Tallas_Linea(17), Tallas_Linea(18), Tallas_Linea(19), Tallas_Linea(20), False, True, Comun_Publico.Cadena(Linea("FEVCDCTC")), Ruptura, "E", Linea("TIPDDCTC"), True)
                        Graba_Docu_Tyc(Linea("DOCDDCTC"), Linea("TIPDDCTC"), Linea("SERDDCTC"), Linea("NUMDDCTC"), "E")
                    End If
                End If
            Next
            ' Each model's query is bracketed by Rarena before it and Rnormal after it, and the
            ' second pass below repeats this pattern.
            Rnormal()

        Next

        ' Second pass model list: models with INVMODE = 'N', taken from CDCTC and DDCTC without
        ' the DORTC join, so lines that have no DORTC row are included.
        Ds1 = Sel("SELECT DISTINCT CODMODE, DESMODE FROM CDCTC, DDCTC ,MODE WHERE ESTCDCTC < 'X' AND DOCCDCTC = 'PED' AND DOCCDCTC = DOCDDCTC AND TIPCDCTC = TIPDDCTC AND SERCDCTC = SERDDCTC AND NUMCDCTC = NUMDDCTC AND INVMODE = 'N' AND MODDDCTC = CODMODE " & Cadena1)
        Rnormal()

        For Each Linea1 In Ds1.Tables(0).Rows

            Rarena()
            Cadena4 = ""
            Cadena4 = Cadena4 & Construct(Cadena, "CLICDCTC", "N")
            Cadena4 = Cadena4 & Construct(DieIni & ":" & DieFin, "DIECDCTC", "N")
            Cadena4 = Cadena4 & Construct(FeeIni & ":" & FeeFin, "FEECDCTC", "F")
            Cadena4 = Cadena4 & Construct(Linea1("CODMODE"), "MODDDCTC", "A")
            ' Quantities here always come from C minus S, since DORTC is not read in this pass.
            Ds = Sel("SELECT CLICDCTC,DIECDCTC,FPACDCTC,AGECDCTC,COMCDCTC,FEVCDCTC,FEECDCTC,MARMODE,INVMODE,DDCTC.* FROM CDCTC, DDCTC, MODE WHERE ESTCDCTC < 'X' AND DOCCDCTC = DOCDDCTC AND TIPCDCTC = TIPDDCTC AND SERCDCTC = SERDDCTC AND NUMCDCTC = NUMDDCTC AND INVMODE = 'N' AND MODDDCTC = CODMODE" & Cadena4)

            For Each Linea In Ds.Tables(0).Rows
                QuitarNulos(Linea, True, False, "")
                Total = 0
                For Tallas = 1 To Max_Tallas
                    Total = Total + Linea("C" & Format(Tallas, "00") & "DDCTC") - Linea("S" & Format(Tallas, "00") & "DDCTC")
                Next
                ' This pass applies no "P" or "M" check and no C = F - S test. Tyc is set and
                ' tested at once, so every line with a positive total is sent.
                If Total > 0 Then
                    Tyc = True
                    If Tyc = True Then
                        For Tallas = 1 To Max_Tallas
                            Tallas_Linea(Tallas) = Linea("C" & Format(Tallas, "00") & "DDCTC") - Linea("S" & Format(Tallas, "00") & "DDCTC")
                        Next
                        Numero = Numero + 1

                        Enlace_Parcial_Tyc(Linea("DOCDDCTC"), Linea("TIPDDCTC"), Linea("SERDDCTC"), Linea("NUMDDCTC"), Linea("LINDDCTC"), Linea("CLICDCTC"), Linea("DIECDCTC"), Linea("FPACDCTC"), Linea("AGECDCTC"), Linea("COMCDCTC"), Tallas_Linea(1), Tallas_Linea(2), Tallas_Linea(3), Tallas_Linea(4), Tallas_Linea(5), Tallas_Linea(6), Tallas_Linea(7), Tallas_Linea(8), Tallas_Linea(9), Tallas_Linea(10), Tallas_Linea(11), Tallas_Linea(12), Tallas_Linea(13), Tallas_Linea(14), Tallas_Linea(15), Tallas_Linea(16), Tallas_Linea(17), Tallas_Linea(18), Tallas_Linea(19), Tallas_Linea(20), False, True, Comun_Publico.Cadena(Linea("FEVCDCTC")), Ruptura, "E", Linea("TIPDDCTC"), True)
                        Graba_Docu_Tyc(Linea("DOCDDCTC"), Linea("TIPDDCTC"), Linea("SERDDCTC"), Linea("NUMDDCTC"), "E")
                    End If
                End If
            Next
            Rnormal()

        Next
        If Numero > 0 Then
            ' Numero3 is the highest ALB number after both passes. For example, a previous maximum
            ' of 100 gives Numero2 = 101, and if three notes are created, Numero3 = 103 and the
            ' range 101:103 is printed with the "CDCA*.RPT" report pattern.
            Numero3 = Max_Campo("CDCTC", "NUMCDCTC", "DOCCDCTC = 'ALB' AND SERCDCTC = '" & Par("SER") & "'")
            Imprime("CDCA*.RPT", Quita_and(Construct(Numero2 & ":" & Numero3, "{CDCTC.NUMCDCTC}", "N", True) & Construct("ALB", "{CDCTC.DOCCDCTC}", "A", True)), "", "", "", "", "", True, "", "", "", False, -1)
            ' The message reports Numero, which counts order lines and not delivery notes.
            MsgBox("Se ha generado " & Numero & " líneas de albarán")
        Else
            MsgBox("No se ha generado ninguna linea de albarán")
        End If

    End Sub

End Class
