' Builds the tab-separated export files that feed an external send program, and, separately, opens
' the pending-records screen for the current user. Envia_Datos_Capturador asks for a line limit
' and whether to include stock, then writes CAP-CLI.TXT. It next writes CAP-ART.TXT in three row
' passes whose order depends on the company, then appends AEA lines, closes the file and launches
' ptcomm3.exe with a batch file. Both text files share file number 1, so each must be closed
' before the next is opened. Muestra_Mensajes queries POB for pending rows and, only if some
' exist, hands an action script to Procesa_Acciones.
Partial Public Class FR_MANT
    Inherits Form

    Private Sub Envia_Datos_Capturador()
        Dim Sql As String
        Dim Res, Reg, RG As DataSet
        Dim Li As String
        Dim Rw As DataRow
        Dim cierto As Boolean
        Dim i, j As Short
        Dim CodArt, NomClr As String
        Dim Cont_Art As Integer
        Dim Tope As Integer
        Dim Err_Clr As Boolean
        Dim STK_ART As Boolean
        Dim c_Masivos, c_Stocks, c_Norma As Integer

        Tope = 400000
        ' The default of 400000 is offered in the prompt, and the user's answer, converted by
        ' Valor, replaces it.
        Tope = Valor(InputBox("Límite de referencias", "LÍMITE", CStr(Tope)))

        ' Rarena is paired with Rnormal at the end; an exception in between skips the Rnormal
        ' call.
        Rarena()

        'Creación del fichero CAP-CLI
        Sql = "SELECT CODCLI,NOMCLI FROM CLI WHERE CODCLI = 9999"
        Res = Sel(Sql)
        ' File number 1 is reused for CAP-ART.TXT later, so this file has to be closed before that
        ' FileOpen.
        FileOpen(1, AppDrive & "\WSOFYS-7\CAP-CLI.TXT", OpenMode.Output)
        For Each Rw In Res.Tables(0).Rows
            Li = Rw("CODCLI") & Chr(9) & Rw("NOMCLI")
            PrintLine(1, Li)
        Next
        FileClose(1)

        'Creación fichero CAP-ART.TXT

        Cont_Art = 0
        Dim Dep As Boolean = Depura_Fic
        Depura_Fic = False
        Depura_Fic = Dep

        If MsgBoxResult.Yes = MsgBox("¿Desea añadir información de existencias?", MsgBoxStyle.YesNo Or MsgBoxStyle.DefaultButton2) Then
            STK_ART = True
        End If

        ' Each pass runs when its number equals the middle loop counter i, which runs from 1 to 3.
        ' By default the order is EANART, then trimmed CODART, then CO1ART; for CALVALIA it
        ' becomes CO1ART, EANART, CODART.
        c_Norma = 1
        c_Stocks = 2
        c_Masivos = 3

        ' For CALVALIA the CO1ART pass comes first, so those codes are written before the limit can
        ' cut the file.
        If Empresa("CALVALIA") Then
            c_Masivos = 1
            c_Norma = 2
            c_Stocks = 3
        End If

        FileOpen(1, AppDrive & "\WSOFYS-7\CAP-ART.TXT", OpenMode.Output)
        ' Detalle de Artículos
        If Not Glo_Tallas Then
            Dim Prove, FecI, FecF As String
            Dim Ses As String
            Prove = InputBox("INDIQUE PROVEEDOR", "INDIQUE PROVEEDOR", "0")
            FecI = InputBox("DESDE FECHA DE ALTA DEL ARTÍCULO", "DESDE FECHA DE ALTA DEL ARTÍCULO")
            If Not Nada(FecI) Then FecI = mk_fec(FecI)
            FecF = InputBox("HASTA FECHA DE ALTA DEL ARTÍCULO", "HASTA FECHA DE ALTA DEL ARTÍCULO")
            If Not Nada(FecF) Then FecF = mk_fec(FecF)
            Ses = ""
            If Not Nada(Prove, True) Then
                Ses = " AND PROART = " & Trim(Str(Valor(Prove)))
            End If
            If Not Nada(FecI) And Not Nada(FecF) Then
                Ses &= Construct(FecI & ":" & FecF, "FEAART")
            End If
            If Empresa("MELLENIA") Then Ses &= " AND BLQART <> 'S' "
            ' Para cada tipo de artículo+Talla
            Sql = "SELECT CODART,DESART,EANART,CO1ART,SALARA,ENTARA,LOTARA,BLQART FROM ART LEFT JOIN ARA ON ART.CODART = ARA.ARTARA WHERE INVART = 'S' AND ARA.ALMARA = " & Par("WAL") & Ses & " ORDER BY UFVART DESC, SALARA DESC"
            Res = Sel(Sql)
            ' Busqueda de Existencias
            For j = 1 To 2
                For i = 1 To 3
                    For Each Rw In Res.Tables(0).Rows
                        ' Mira si es artículo de salds positivo
                        cierto = True
                        If Empresa("CALVALIA") Then
                            ' For CALVALIA, rows with no entries and no sales are left out of every
                            ' pass.
                            If Rw("SALARA") = 0 And Rw("ENTARA") = 0 Then cierto = False
                        End If

                        If i = c_Norma Then
                            If (j = 1 And Not (Valor(Rw("SALARA")) = 0)) Or (j = 2 And Valor(Rw("SALARA")) = 0) Then
                                ' Sólo para barras masivos/Stocks cuando son pares
                                If cierto And Not Nada(Rw("EANART")) Then
                                    Li = Cadena(Rw("DESART"))
                                    If STK_ART Then
                                        ' The stock prefix is ENTARA minus SALARA; for example, 10
                                        ' entries and 3 sales gives 7, formatted by mk_edit and
                                        ' placed before the description.
                                        Li = mk_edit("1", Valor(Rw("ENTARA")) - Valor(Rw("SALARA"))) & " " & Li
                                    End If
                                    Li = Rw("EANART") & Chr(9) & Li
                                    PrintLine(1, Li)
                                    Cont_Art += 1
                                End If
                            End If
                        End If
                        ' Ahora las barras por cada artículo/talla
                        If i = c_Stocks Then
                            ' For CALVALIA this pass writes nothing.
                            If Empresa("CALVALIA") Then cierto = False
                            If (j = 1 And Not (Valor(Rw("SALARA")) = 0)) Or (j = 2 And Valor(Rw("SALARA")) = 0) Then
                                ' Sólo para barras masivos/Stocks cuando son pares
                                If cierto And Not Empresa("GALMEBEX") And Not Empresa("SYNOVO") Then
                                    Li = Cadena(Rw("DESART"))
                                    If STK_ART Then
                                        Li = mk_edit("1", Valor(Rw("ENTARA")) - Valor(Rw("SALARA"))) & " " & Li
                                    End If
                                    ' A lot, when present, is appended after a dot; for example,
                                    ' code "A100" with lot "7" is written as "A100.7".
                                    CodArt = Trim(Rw("CODART"))
                                    If Not Nada(Rw("LOTARA")) Then
                                        CodArt &= "." & Rw("LOTARA")
                                    End If
                                    Li = CodArt & Chr(9) & Li
                                    PrintLine(1, Li)
                                    Cont_Art += 1
                                End If
                            End If
                        End If
                        If i = c_Masivos Then
                            If (j = 1 And Not (Valor(Rw("SALARA")) = 0)) Or (j = 2 And Valor(Rw("SALARA")) = 0) Then
                                ' Sólo para barras masivos/Stocks cuando son pares
                                If cierto And Not Nada(Rw("CO1ART")) Then
                                    Li = Trim(Rw("DESART"))
                                    If STK_ART Then
                                        Li = mk_edit("1", Valor(Rw("ENTARA")) - Valor(Rw("SALARA"))) & " " & Li
                                    End If
                                    Li = Rw("CO1ART") & Chr(9) & Li
                                    PrintLine(1, Li)
                                    Cont_Art += 1
                                End If
                            End If
                        End If

                        ' The test is strictly greater than, so the passes stop after line Tope +
                        ' 1 (400001 with the default). Each Exit For leaves only one loop level,
                        ' which is why the check repeats after each loop.
                        If Cont_Art > Tope Then Exit For
                    Next
                    If Cont_Art > Tope Then Exit For
                Next
                If Cont_Art > Tope Then Exit For
            Next
        Else
            ' This size/colour branch writes one line for every filled colour slot and every size
            ' flagged 1. Its lines do not increase Cont_Art, are not checked against Tope and
            ' never carry the stock prefix.
            Sql = "SELECT * FROM MODE"
            Res = Sel(Sql)
            For Each Rw In Res.Tables(0).Rows
                For j = 1 To Max_Colores
                    If Not Nada(Rw("C" & Format(j, "00") & "MODE")) Then
                        For i = 1 To Max_Tallas
                            If Valor(Rw("T" & Format(i, "00") & "MODE")) = 1 Then
                                ' Lee las descripciones de tallas/colores
                                RG = Get_Tal(Err_Clr, Rw("TALMODE"), "*")
                                Reg = Get_Clr(Err_Clr, Rw("C" & Format(j, "00") & "MODE"), "*")
                                ' Err_Clr is tested after Get_Clr has run, so it reflects the
                                ' colour lookup; on error the colour name is left empty.
                                If Not Err_Clr Then
                                    NomClr = Reg.Tables(0).Rows(0).Item("NOMCLR")
                                Else
                                    NomClr = ""
                                End If
                                ' Each line is the code from Version7.Modelo_Color_Talla_Ean, a
                                ' tab, then the model description with the colour name after "C:"
                                ' and the size description after "T:".
                                Li = Version7.Modelo_Color_Talla_Ean(Rw("CODMODE"), Rw("C" & Format(j, "00") & "MODE"), i) & Chr(9) &
                                    Trim(Rw("DESMODE")) & " C:" & Trim(NomClr) & " T:" &
                                    Trim(RG.Tables(0).Rows(0).Item("T" & Format(i, "00") & "TAL"))

                                PrintLine(1, Li)
                            End If
                        Next
                    End If
                Next
            Next
        End If

        ' Carga clientes anónimos
        Sql = "SELECT AEA.*, DESART FROM AEA INNER JOIN ART ON AEA.ARTAEA = ART.CODART"
        ' The AEA lines continue the same Cont_Art count, so they share the limit with the earlier
        ' passes. After the size/colour branch the count is still 0 here.
        Res = Sel(Sql)
        For Each Rw In Res.Tables(0).Rows
            cierto = True
            ' For CALVALIA no AEA lines are written.
            If Empresa("CALVALIA") Then
                cierto = False
            End If
            If cierto Then
                Li = Cadena(Rw("DESART"))
                Li = Rw("EANAEA") & Chr(9) & Li
                PrintLine(1, Li)
                Cont_Art += 1
            End If

            If Cont_Art > Tope Then Exit For
        Next

        FileClose(1)
        ' Generar puerto
        Dim pt As String
        pt = Par("CAPCOM")
        ' When CAPCOM is empty, "2" is used as the port value.
        If Nada(pt) Then pt = "2"

        If Not Empresa("MELLENIA") Then
            ' Shell is called with Wait set to True, so this method blocks until ptcomm3 exits.
            ' The batch file passed is PT600ENV.TXT, not the files written above.
            If Existe_fic(AppDrive & "\jgplus5\ptcomm3.exe", True) Then
                Shell(AppDrive & "\jgplus5\ptcomm3 /comport:" & pt & " /ptaddr:A /batch:" & AppDrive & "\wsofys-7\PT600ENV.TXT", AppWinStyle.NormalFocus, True)
            ElseIf Existe_fic(AppDrive & "\jgplus5\ptcomm.exe", False) Then
                ' When only ptcomm.exe exists, it is copied to ptcomm3.exe and nothing is sent on
                ' this call; the user has to run the export again.
                FileCopy(AppDrive & "\jgplus5\ptcomm.exe", AppDrive & "\jgplus5\ptcomm3.exe")
                MsgBox("Ha sido configurado ptcomm.exe. Inténtelo de nuevo.")
            End If
        End If

        Rnormal()
    End Sub

    ''' <summary>
    ''' Only rows with ESTPOB 'P' for Glo_Usu are looked up, further limited to FEEPOB = Fecha when
    ''' Fecha is not empty. Single quotes are doubled so that the values stay inside the SQL
    ''' literals.
    ''' </summary>
    Private Sub Muestra_Mensajes(Fecha As String)
        Dim Sql, FecSes As String
        Dim Res As DataSet
        FecSes = ""
        If Fecha <> "" Then FecSes = " AND FEEPOB = '" & Replace(Fecha, "'", "''") & "'"
        Sql = "SELECT * FROM POB WHERE USUPOB ='" & Replace(Glo_Usu, "'", "''") & "' AND ESTPOB = 'P'" & FecSes
        Res = Sel(Sql)
        If Res.Tables(0).Rows.Count = 0 Then Exit Sub
        ' The action string opens M-POB, runs a search with the same user, status and date values,
        ' accepts it and activates tab 1. Fecha goes into this string unescaped, and when it is
        ' empty the date assignment gets an empty value.
        Procesa_Acciones("(FUN-ABRE-PANTA=M-POB|" &
                         "(BOT-HER-BUS)" &
                         "(FUN-ASIGNACION=USUPOB|!USUARIO)" &
                         "(FUN-ASIGNACION=ESTPOB|P)" &
                         "(FUN-ASIGNACION=FEEPOB|" & Fecha & ")" &
                         "(BOT-HER-ACE)" &
                         "(FUN-ACTIVA-TAB=1))")
    End Sub

End Class
