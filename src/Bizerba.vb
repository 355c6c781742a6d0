''' <summary>
''' Exchanges article master data and sales tickets with weighing scales through files that an
''' external connector reads and writes in a fixed folder under AppDrive. Each public routine walks
''' the active BAL rows in a CODBAL range. For each scale it builds a per-scale XML configuration
''' from a template (Bizerba_CambiaXML and Recorre_Nodos_Bizerba), writes data plus an empty trigger
''' file, starts the launcher batch with that configuration, and polls until the connector deletes
''' the trigger. The routines share VB file number 1, which every open must release before the next.
''' They also share the common BIZERBA.XML, which is reset to neutral values after use. Each scale's
''' outcome is written back to its BAL row.
''' </summary>
Module Bizerba
#Region "Bizerba"
    ''' <summary>
    ''' For each selected scale, writes one pipe-separated line per eligible article to
    ''' Product_enviar.txt and creates an empty enviar.txt as the trigger. It then runs the
    ''' connector and treats the send as done only when both files have disappeared. EstArt narrows
    ''' the articles by ESTART, BalIni and BalFin bound CODBAL, and BorraEstados "S" clears ESTART
    ''' on the sent articles at the end.
    ''' </summary>
    Public Sub Bizerba_Enviar_Datos(IdPantalla As Short, EstArt As String, BorraEstados As String, BalIni As String, BalFin As String)

        Dim I As Short
        Dim Rs As DataSet, Rs2 As DataSet, Rs3 As DataSet, Lista As String
        Dim RegArt As DataRow, Reg As DataRow, Br As System.Diagnostics.Process
        Dim SI As String

        Dim DirWin2 As String = AppDrive & "\BIZERBA\BALANZAS\"       'EL DE COMUNICACIONES

        Dim PV As Double, D1 As Double, D2 As Double, D3 As Double, D4 As Double, MostrarDto As Boolean
        Dim Kilos As Double, ok3 As Boolean

        Dim Dat As String

        ' Condicion_Pipes and Construct turn EstArt into an extra ESTART condition that is
        ' appended to the article query. An empty EstArt leaves SI empty, so every article passing
        ' the other filters is sent.
        If Not Nada(EstArt, False) Then
            SI = Construct(Condicion_Pipes(EstArt), "ESTART", "A", False)
        Else
            SI = ""
        End If

        ' Rs starts as an empty ART result. It therefore always holds a DataSet, and when no scale
        ' matches, the ESTART reset at the end finds no rows and updates nothing.
        Rs = Sel("SELECT * FROM ART WHERE 1=0", "", "", False, False, "", "", False) 'SOLO PARA VALDEFECTO

        ' Construct turns "BalIni:BalFin" into a CODBAL range condition. Only active rows of the
        ' model tested here are processed, in whatever order the query returns them.
        Rs2 = Sel("SELECT * FROM BAL WHERE MODBAL = 'BIZERBA' AND ACTBAL = 'S' " & Construct(BalIni & ":" & BalFin, "CODBAL", "A", False), "", "", False, False, "", "", False)
        For Each Reg In Rs2.Tables(0).Rows
            ' Lista collects the result text for the current scale only. It is reset on each pass,
            ' so DUEBAL receives just this scale's outcome.
            Lista = ""
            Forms(IdPantalla).Panta.Msg1.Text = "Balanza ..." & Reg.Item("CODBAL") & "-" & Reg.Item("DESBAL")
            Forms(IdPantalla).Panta.Msg2.Text = "Enviando artículos a " & Reg.Item("DESBAL")
            ' DoEvents lets the form repaint the progress messages during this long blocking
            ' routine. The wait cursor is set again because repainting can reset it.
            Application.DoEvents()
            Cursor.Current = Cursors.WaitCursor

            'SI NO EXISTE EL XML ASOCIADO

            If Not Existe_fic(DirWin2 & "BIZERBA" & Reg.Item("CODBAL") & ".XML", False) Then
                ' The per-scale configuration is built only once. The template is filled with this
                ' scale's code, address and port into the common BIZERBA.XML, copied to
                ' BIZERBA<CODBAL>.XML, and the common file is rewritten with neutral values. An
                ' existing per-scale file is reused as it is, so later changes to DNSBAL or PUEBAL
                ' reach it only after that file is removed.
                Bizerba_CambiaXML(Reg.Item("CODBAL"), Reg.Item("DNSBAL"), Reg.Item("PUEBAL"))
                If Existe_fic(DirWin2 & "BIZERBA.XML", False) Then FileCopy(DirWin2 & "BIZERBA.XML", DirWin2 & "BIZERBA" & Reg.Item("CODBAL") & ".XML")
                Bizerba_CambiaXML("00", "0.0.0.0", "0")

            End If

            ' Eligible articles have a CO1ART that, with "PLU" removed, is numeric and at most six
            ' characters. For example, "PLU001234" becomes "001234" and passes, while "PLU1234567"
            ' leaves seven characters and is excluded. CODART "-" is always left out. Rows are
            ' sorted by description and re-read for each scale.
            Rs = Sel("SELECT * FROM ART WHERE ISNULL(CO1ART,'') <> '' AND LEN(REPLACE(CO1ART,'PLU','')) <= 6 AND ISNUMERIC(REPLACE(CO1ART,'PLU','')) = 1 AND CODART NOT IN ('-') " & SI & " ORDER BY DESART", "", "", False, False, "", "", False)
            ' Every file in this module uses VB file number 1. Each open therefore has to be
            ' matched by FileClose before the number is reused, which is why the product file is
            ' closed before the trigger file is opened.
            FileOpen(1, DirWin2 & "TO BIZERBA\Product_enviar.txt", OpenMode.Output)

            For Each RegArt In Rs.Tables(0).Rows
                QuitarNulos(RegArt, True, False, "")

                ' Field 1 carries the PLU twice, once for each of two positions. The trailing
                ' comments give each field's index and its 1-based position in the line.
                Dat = ""
                Dat += "0" & "|"                                                        '0-(1)
                Dat += Replace(RegArt.Item("CO1ART"), "PLU", "") & "|" & Replace(RegArt.Item("CO1ART"), "PLU", "") & "|"    '1-(2)
                Dat += "1" & "|"                                                        '2-(3)
                Dat = Dat & RegArt.Item("FAMART") & "|"                                 '3-(4)
                Dat += "0" & "|"                                                        '4-(5)
                ' When the scale has no client, PVPBAL picks one of the six price columns by name.
                ' For example, PVPBAL "3" reads PV3ART.
                If Nada(Reg.Item("CLIBAL"), True) Then
                    PV = RegArt.Item("PV" & Reg.Item("PVPBAL") & "ART")
                Else
                    ' The client row is read only when ok3 is False, so False marks a found
                    ' client. When the lookup fails, the same column price as in the no-client
                    ' case is used.
                    Rs3 = Get_Cli(ok3, Reg.Item("CLIBAL"), "*", False)
                    If Not ok3 Then
                        ' Precios returns the client-specific price through PV, passed by
                        ' reference. The discount outputs D1 to D4 and MostrarDto are filled but
                        ' not used in this routine.
                        Precios("E", RegArt.Item("CODART"), Kilos, Rs3.Tables(0).Rows(0)("CODCLI"), CStr(Today), "", "ALB", 0, RegArt.Item("PROART"),
                                RegArt.Item("FAMART"), RegArt.Item("PV1ART"),
                                RegArt.Item("PV2ART"), RegArt.Item("PV3ART"), RegArt.Item("PV4ART"), RegArt.Item("PV5ART"), RegArt.Item("PV6ART"), RegArt.Item("IVAART"),
                                RegArt.Item("UNCART"), RegArt.Item("DT1ART"), Rs3.Tables(0).Rows(0)("TARCLI"), Rs3.Tables(0).Rows(0)("TTACLI"), PV, D1, D2, D3, D4,
                                MostrarDto, "", Cadena(RegArt.Item("IOFART")), Cadena(RegArt.Item("FOFART")), 1, -1, False, 0, "", "")
                    Else
                        PV = RegArt.Item("PV" & Reg.Item("PVPBAL") & "ART")

                    End If
                End If

                ' When the IVAPREC parameter is not "I", tax is added to the price using the rate
                ' parameter chosen by IVAART. For example, PV 10 with IVAART "1" and IV1 = 21
                ' gives 10 × 1.21 = 12.1. Any IVAART outside 1 to 5 leaves PV untouched.
                If Par("IVAPREC") <> "I" Then
                    Select Case RegArt.Item("IVAART")
                        Case "1" : PV = PV * (1 + Par("IV1") / 100)
                        Case "2" : PV = PV * (1 + Par("IV2") / 100)
                        Case "3" : PV = PV * (1 + Par("IV3") / 100)
                        Case "4" : PV = PV * (1 + Par("IV4") / 100)
                        Case "5" : PV = PV * (1 + Par("IV5") / 100)
                    End Select

                    ' The rounding step is 1/10^REDART, so REDART 2 rounds to 0.01 and REDART 0
                    ' rounds to whole units. This step runs only on the branch that added tax.
                    PV = Valor_00(F_Redon(PV, 1 / 10 ^ RegArt.Item("REDART"), False))
                End If

                Dat = Dat & Formato_Cobol(PV, 5, 2, "") & "|"                           '5-(6)

                Dat += "0" & "|"        '6-(7)
                Dat += "0" & "|"        '7-(8)
                Dat += "0" & "|"        '8-(9)
                Dat += "0" & "|"        '9-(10)
                Dat += "0" & "|"        '10-(11)
                ' Field 11 becomes 1 when TE1ART contains "NO COBRADO", when the MANOS company
                ' flag is set, or for the RALVAVIA company with a PLU from "999000" to "999999".
                ' The PLU bounds are compared as strings, character by character, not as numbers.
                If InStr(RegArt.Item("TE1ART"), "NO COBRADO") > 0 Or Empresa("MANOS") Or (Empresa("RALVAVIA") And Replace(RegArt.Item("CO1ART"), "PLU", "") >= "999000" And Replace(RegArt.Item("CO1ART"), "PLU", "") <= "999999") Then
                    Dat += "1" & "|"                '11-(12)
                Else
                    Dat += "0" & "|"                '11-(12)
                End If
                Dat += "1" & "|"        '12-(13)  PARA PODER RECIBIR TICKETS
                ' Only KOUART "U" sends 1 in field 13. "K" or any other value sends 0.
                If RegArt.Item("KOUART") = "U" Then           '13-(14)
                    Dat += "1" & "|"
                Else
                    Dat += "0" & "|"
                End If
                ' Under the PRILAREN company flag, tax type 5 is sent as 4. The change is made
                ' only to the in-memory row, because this routine never saves ART rows.
                If Empresa("PRILAREN") Then
                    If RegArt.Item("IVAART") = "5" Then
                        RegArt.Item("IVAART") = "4"

                    End If
                End If

                Dat = Dat & RegArt.Item("IVAART") & "|"                 '14-(15) ¿TIPO GRASA?
                'Creo que el motivo ha sido que para Carnicería compra en la que lo mismo se sirve en cajas preenvasadas (IVA 8%) que a granel (IVA 0%)
                'Pero el resto de empresas utiliza siempre los tipos originales
                Dat = Dat & RegArt.Item("TE1ART") & "|"                               '15-Texto 1-(axx)
                ' PrintLine appends a line break, so the output has one line per article with no
                ' header.
                PrintLine(1, Dat)

                Forms(IdPantalla).Panta.Msg1.Text = "Balanza " & Reg.Item("CODBAL") & "-" & Reg.Item("DESBAL")
                Forms(IdPantalla).Panta.Msg2.Text = "Enviando artículo " & RegArt.Item("DESART")
                Application.DoEvents()
                Cursor.Current = Cursors.WaitCursor
            Next
            ' The product file must be complete and closed before the empty enviar.txt exists,
            ' because that trigger is what the polling loop below waits to see deleted.
            FileClose(1)

            FileOpen(1, DirWin2 & "TO BIZERBA\enviar.txt", OpenMode.Output)
            FileClose(1)

            ' The launcher batch is created on first use. It runs the connector with "-config %1",
            ' where %1 is the per-scale XML path passed as the process argument below.
            If Not Existe_fic(AppDrive & "\BIZERBA\BALANZAS\BIZERBASOFYS.BAT", False) Then
                FileOpen(1, AppDrive & "\BIZERBA\BALANZAS\BIZERBASOFYS.BAT", OpenMode.Output)
                PrintLine(1, AppDrive & "\BIZERBA\BALANZAS\bizerba.exe -config %1")
                FileClose(1)

            End If
            ' Start does not wait for the connector to finish. Completion is inferred only from
            ' the trigger file disappearing.
            Br = New System.Diagnostics.Process()
            Br.StartInfo.FileName = AppDrive & "\BIZERBA\BALANZAS\BIZERBASOFYS.BAT"
            Br.StartInfo.Arguments = AppDrive & "\BIZERBA\BALANZAS\BIZERBA" & Reg.Item("CODBAL") & ".XML"
            Br.StartInfo.WindowStyle = ProcessWindowStyle.Normal
            Br.Start()
            I = 1
            ' The loop polls up to 100 times and calls Retardo(10) between checks. The loop ends
            ' early as soon as the connector deletes enviar.txt.
            Do While Existe_fic(DirWin2 & "TO BIZERBA\enviar.txt", False) And I <= 100
                Forms(IdPantalla).Panta.Msg2.Text = "Conectando con balanza " & Reg.Item("CODBAL") & "-" & Reg.Item("DESBAL") & "... Intento- " & I
                Application.DoEvents()
                Cursor.Current = Cursors.WaitCursor
                I = I + 1
                Retardo(10, False)

            Loop
            ' The send counts as successful only when both the trigger and the product file are
            ' gone. On success, the connector window is asked to close and the number of articles
            ' sent is recorded. Otherwise the failure is logged together with the scale's address.
            If Existe_fic(DirWin2 & "TO BIZERBA\enviar.txt", False) Or Existe_fic(DirWin2 & "TO BIZERBA\Product_enviar.txt", False) Then
                Depura("No pudo enviar el fichero de Productos. " & DirWin2 & "TO BIZERBA\Product_enviar.txt" & "   IP:" & Reg.Item("DNSBAL"), False)
                Lista += "No pudo enviar el fichero de Productos."
            Else
                Br.CloseMainWindow()
                Lista += "Enviados " & Rs.Tables(0).Rows.Count & " artículos" & vbCrLf
            End If
            ' The date and time of the last send, plus the result text, are written back to the
            ' scale's BAL row by Graba.
            Reg.Item("FUEBAL") = Dato_Especial("!HOY", "", "", True, "", "", "", "", 0)
            Reg.Item("HUEBAL") = Hora()

            Reg.Item("DUEBAL") = Lista
            Graba("BAL", Reg, "S", "", False, "", "", "", "", "")

        Next

        ' Rs holds the article set from the last scale processed, so the ESTART reset covers those
        ' rows. The code is doubled with "''" before concatenation so that quotes in it do not
        ' break the UPDATE.
        If BorraEstados = "S" Then
            For Each RegArt In Rs.Tables(0).Rows
                Sql("UPDATE ART SET ESTART = '' WHERE CODART = '" & Replace(RegArt.Item("CODART"), "'", "''") & "'", "", False, True)
            Next
        End If

        ' Glo_No_Hagas_El_1 is set only when the routine is not running as a scheduled task
        ' (Ejecutando_Tarea).
        If Not Ejecutando_Tarea Then
            Glo_No_Hagas_El_1 = True
        End If

    End Sub

    ''' <summary>
    ''' For each selected scale, asks the connector for its product list and reads Product_.txt.
    ''' Each line is matched to ART by PLU; missing articles are created and existing ones updated.
    ''' Missing families are created on the way, and each received file is archived in a per-scale
    ''' folder. The count of created articles goes to the report, which is opened in Notepad when
    ''' not running as a task.
    ''' </summary>
    Public Sub Bizerba_Recoger_Productos(IdPantalla As Short, BalIni As String, BalFin As String)

        Dim I As Short, DirWin2 As String                       'EL DE COMUNICACIONES
        Dim Conta As Integer = 0, NumArt As Double
        Dim Dato() As String, Dat As String, Servicio As Double
        Dim Rs2 As DataSet, Rs3 As DataSet, Rs4 As DataSet
        Dim Reg As DataRow, RegArt As DataRow, RegFam As DataRow, Br As System.Diagnostics.Process

        DirWin2 = AppDrive & "\BIZERBA\BALANZAS\"

        Rs2 = Sel("SELECT * FROM BAL WHERE MODBAL = 'BIZERBA' AND ACTBAL = 'S' " & Construct(BalIni & ":" & BalFin, "CODBAL", "A", False), "", "", False, False, "", "", False)
        For Each Reg In Rs2.Tables(0).Rows

            Forms(IdPantalla).Panta.Msg1.Text = "Balanza ..." & Reg.Item("CODBAL") & "-" & Reg.Item("DESBAL")
            Forms(IdPantalla).Panta.Msg2.Text = "Recogiendo datos maestros de " & Reg.Item("DESBAL")
            Application.DoEvents()
            Cursor.Current = Cursors.WaitCursor
            ' Old output files are deleted first. Because of this, finding Product_.txt after the
            ' exchange proves the connector wrote it during this run.
            If Existe_fic(DirWin2 & "TO HOST\Department_.txt", False) Then Kill(DirWin2 & "TO HOST\Department_.txt")
            If Existe_fic(DirWin2 & "TO HOST\Product_.txt", False) Then Kill(DirWin2 & "TO HOST\Product_.txt")
            If Existe_fic(DirWin2 & "TO HOST\Text_.txt", False) Then Kill(DirWin2 & "TO HOST\Text_.txt")
            ' The common XML is rewritten with this scale's data before the per-scale file is
            ' checked. When the per-scale file is missing, it is created exactly as in the send
            ' routine.
            Bizerba_CambiaXML(Reg.Item("CODBAL"), Reg.Item("DNSBAL"), Reg.Item("PUEBAL"))
            If Not Existe_fic(DirWin2 & "BIZERBA" & Reg.Item("CODBAL") & ".XML", False) Then
                Bizerba_CambiaXML(Reg.Item("CODBAL"), Reg.Item("DNSBAL"), Reg.Item("PUEBAL"))
                If Existe_fic(DirWin2 & "BIZERBA.XML", False) Then FileCopy(DirWin2 & "BIZERBA.XML", DirWin2 & "BIZERBA" & Reg.Item("CODBAL") & ".XML")
                Bizerba_CambiaXML("00", "0.0.0.0", "0")

            End If

            'SI EXISTE EL XML ASOCIADO

            If Existe_fic(DirWin2 & "BIZERBA" & Reg.Item("CODBAL") & ".XML", False) Then

                ' recuperardatos.txt is the trigger for a product download. If it cannot be
                ' created, the code waits once with an empty counting loop and retries. A second
                ' failure is logged and the scale is skipped.
                Try
                    FileOpen(1, DirWin2 & "TO HOST\recuperardatos.txt", OpenMode.Output)
                Catch ex As Exception
                    ' The nested empty loops run 10000 × 10000 × 10 = 1,000,000,000 iterations as
                    ' a delay. Their duration therefore depends on the machine.
                    For i1 = 1 To 10000
                        For i2 = 1 To 10000
                            For i3 = 1 To 10
                            Next i3
                        Next i2
                    Next i1
                    Try
                        FileOpen(1, DirWin2 & "TO HOST\recuperardatos.txt", OpenMode.Output)
                    Catch ex2 As Exception
                        Depura("No pudo crear el fichero " & DirWin2 & "TO HOST\recuperardatos.txt" & "   IP:" & Reg.Item("DNSBAL") & " " & ex2.Message, False)
                        Continue For
                    End Try
                End Try

                FileClose(1)

                Br = New System.Diagnostics.Process()
                Br.StartInfo.FileName = AppDrive & "\BIZERBA\BALANZAS\BIZERBASOFYS.BAT"
                Br.StartInfo.Arguments = AppDrive & "\BIZERBA\BALANZAS\BIZERBA" & Reg.Item("CODBAL") & ".XML"
                Br.StartInfo.WindowStyle = ProcessWindowStyle.Normal
                Br.Start()

                I = 1
                ' The code polls until the connector removes the trigger, for at most 100
                ' Retardo(10) intervals. Success is then judged only by whether Product_.txt now
                ' exists.
                Do While Existe_fic(DirWin2 & "TO HOST\recuperardatos.txt", False) And I <= 100
                    Forms(IdPantalla).Panta.Msg2.Text = "Conectando con balanza " & Reg.Item("CODBAL") & "-" & Reg.Item("DESBAL") & "... Intento- " & I
                    Application.DoEvents()
                    Cursor.Current = Cursors.WaitCursor
                    I = I + 1
                    Retardo(10, False)
                Loop
                If Not Existe_fic(DirWin2 & "TO HOST\Product_.txt", False) Then
                    Br.CloseMainWindow()
                    Depura("No pudo recibir el fichero de Productos. " & DirWin2 & "TO HOST\Product_.txt" & "   IP:" & Reg.Item("DNSBAL"), False)
                    Continue For
                Else
                    Br.CloseMainWindow()

                End If

            End If

            ' This open also runs when no per-scale XML exists and no exchange took place. The old
            ' Product_.txt was deleted at the start of the pass, so in that case both attempts
            ' fail and the scale is skipped.
            Try
                FileOpen(1, DirWin2 & "TO HOST\Product_.txt", OpenMode.Input)
            Catch ex As Exception
                For i1 = 1 To 10000
                    For i2 = 1 To 10000
                        For i3 = 1 To 10
                        Next i3
                    Next i2
                Next i1
                Try
                    FileOpen(1, DirWin2 & "TO HOST\Product_.txt", OpenMode.Input)
                Catch ex2 As Exception
                    Depura("No pudo abrir el fichero de Productos. " & DirWin2 & "TO HOST\Product_.txt" & "   IP:" & Reg.Item("DNSBAL") & " " & ex2.Message, False)
                    Continue For
                End Try
            End Try

            Informe("*** RECOGER ARTÍCULOS", True, True)
            Do While Not EOF(1)
                ' Fields used from each product line are: 3 is the PLU, 5 the family, 7 the price
                ' in hundredths, 15 the unit type and 17 the text.
                Dato = Get_Campos(LineInput(1))
                ' The match removes "PLU" from CO1ART, so stored codes "PLU123" and "123" both
                ' match a scale PLU of 123.
                Rs3 = Sel("SELECT CODART,CO1ART,FAMART,PV1ART,KOUART,IVAART,DESART,TE1ART FROM ART WHERE REPLACE(CO1ART,'PLU','') = '" & Replace(Dato(3), "'", "''") & "'", "", "", False, False, "", "", False)
                If Rs3.Tables(0).Rows.Count = 0 Then
                    RegArt = New_row("ART")
                    RegArt = Valores_Defecto_Fic(RegArt)
                    ' New codes follow the CODARTAUTO pattern. Each "n" becomes a LIKE wildcard,
                    ' only numeric codes of the pattern's length are considered, and the highest
                    ' one plus 1 is zero-padded to that length. For example, with a five-character
                    ' pattern whose highest matching code is 91234, the new code is 91235.
                    Servicio = Len(Par("CODARTAUTO"))
                    Dat = Replace(Par("CODARTAUTO"), "n", "_")

                    Rs4 = Sel("SELECT MAX(CODART) FROM ART WHERE LEN(CODART) = " & Servicio & " AND CODART LIKE '" & Dat & "' AND ISNUMERIC(CODART) = 1", "", "", False, False, "", "", False)
                    NumArt = Valor(Cadena(Rs4.Tables(0).Rows(0).Item(0)))
                    NumArt = NumArt + 1
                    RegArt.Item("CODART") = formato(NumArt, Replace(Space(Len(Par("CODARTAUTO"))), " ", "0"), 0)
                    ' The RALVAVIA company stores the PLU with a "PLU" prefix. Other companies
                    ' store the bare PLU.
                    If Empresa("RALVAVIA") Then
                        RegArt.Item("CO1ART") = "PLU" & Dato(3)
                    Else
                        RegArt.Item("CO1ART") = Dato(3)
                    End If
                    ' The description is cleaned by Quitar_Caracteres_Bizerba and cut to the
                    ' DESART field length taken from Lon_Campo.
                    RegArt.Item("DESART") = Mid(Quitar_Caracteres_Bizerba(Dato(17)), 1, Lon_Campo("DESART"))
                    Conta += 1
                Else
                    ' Existing articles are read with only the columns this loop updates. Graba
                    ' then saves this partial row.
                    RegArt = Rs3.Tables(0).Rows(0)
                End If
                Forms(IdPantalla).Panta.Msg2.Text = "Cargando artículo " & Reg.Item("CODBAL") & "-" & Reg.Item("DESBAL") & "... " & Dato(3)
                Application.DoEvents()
                Cursor.Current = Cursors.WaitCursor

                ' The family code is taken from the scale. A family that does not exist yet is
                ' created with a fixed placeholder name, so the article never points at a missing
                ' family.
                RegArt.Item("FAMART") = Dato(5)
                If Not Existe_Fam(RegArt.Item("FAMART")) Then
                    RegFam = New_row("FAM")
                    RegFam.Item("CODFAM") = RegArt.Item("FAMART")
                    RegFam.Item("NOMFAM") = "CREADO AUTOMATICAMENTE"
                    QuitarNulos(RegFam, True, False, "")
                    Graba("FAM", RegFam, "", "", False, "", "", "", "", "")
                End If

                ' Prices arrive in hundredths. For example, "1250" becomes 12.5.
                RegArt.Item("PV1ART") = Valor(Dato(7)) / 100
                ' Unit type "2" from the scale marks a unit-priced article. Every other value
                ' makes it weighed ("K").
                If Dato(15) = "2" Then
                    RegArt.Item("KOUART") = "U"
                Else
                    RegArt.Item("KOUART") = "K"
                End If
                ' TE1ART takes the raw text without cleaning. It is cut to the DESART length, not
                ' to its own field length.
                RegArt.Item("TE1ART") = Mid(Dato(17), 1, Lon_Campo("DESART"))

                QuitarNulos(RegArt, True, False, "")
                Graba("ART", RegArt, "", "", False, "", "", "", "", "")
            Loop
            FileClose(1)

            ' Each received product file is kept with a timestamped name in a per-scale folder.
            ' The live Product_.txt is left in place until the next scale's pass deletes it.
            If Not Existe_dir(DirWin2 & "TO HOST\BALANZA" & Reg.Item("CODBAL"), False) Then MkDir(DirWin2 & "TO HOST\BALANZA" & Reg.Item("CODBAL"))
            FileCopy(DirWin2 & "TO HOST\Product_.txt", DirWin2 & "TO HOST\BALANZA" & Reg.Item("CODBAL") & "\Product_" & Format(Now, "yyyyMMddHHmmss") & ".txt")

        Next
        Informe("ARTÍCULOS CREADOS: " & Conta, False, True)

        ' The common XML is reset to neutral values once, after all scales have been processed.
        Bizerba_CambiaXML("00", "0.0.0.0", "0")                   'VOLVEMOS A DEJAR EL XML A 0.0

        If Not Ejecutando_Tarea Then
            Glo_No_Hagas_El_1 = True
            Shell("NOTEPAD " & WsofysPath & "\INFORME.TXT", AppWinStyle.MaximizedFocus)

        End If
    End Sub

    ''' <summary>
    ''' For each selected scale, fetches ticket files through the connector unless Comprueba is "S",
    ''' then backs up and parses every ticket file in the scale's folder. Each file creates ticket
    ''' headers (CAC), lines (DAC), adjustment lines and payments. Processed files are renamed to
    ''' .bak. The date range across all scales then drives Genera_Cfa_Ces, and Crea_Empleados_Cajas
    ''' runs at the end.
    ''' </summary>
    Public Sub Bizerba_Recoger_Tickets(IdPantalla As Short, BalIni As String, BalFin As String, Comprueba As String)

        Dim Dato() As String, RegCab As DataRow, Fic As String = ""
        Dim RegDac As DataRow, Linea As Integer, RegArt As DataRow
        Dim Art As String = "", Campos As String, RegCli As DataRow, PestArt As Double, Servicio As Double, Dat2 As String
        Dim DetallesArt As DataRow(), HoraFin As Double
        Dim I2 As Short, I3 As Integer, DirWin2 As String
        Dim SH As String = ""
        Dim Primer_Dia As String = "", Ultimo_Dia As String = ""
        Dim PrimerDia As String = "", UltimoDia As String = ""
        Dim ArtEspecial As Boolean
        Dim Duplicado As Boolean
        Dim PVP As Double, DtoEngen As Double, DtoEspe As Double, D3 As Double, D4 As Double, MostrarDto As Boolean, CantArt As Double
        Dim Rs2 As DataSet, NCliente As String, Rs3 As DataSet, Rs As DataSet, Reg2 As DataRow
        Dim RsCli As DataSet, Rs4 As DataSet, Rs5 As DataSet, RsCaj As DataSet, Reg3 As DataSet
        Dim ok As Boolean, ok2 As Boolean, NumCob As Short, Cta_Cje As String
        Dim Reg4 As DataRow, Br As System.Diagnostics.Process

        DirWin2 = AppDrive & "\BIZERBA\BALANZAS\"                       'EL DE COMUNICACIONES

        Call Informe("*** RECOGER TICKETS ***", True, True)
        ' The article-to-material map from VI_CES_DES is loaded once for all scales. It is used
        ' later only to choose lots for lot-tracked lines.
        Rs = Sel("SELECT ARTCES, MATDES, CFACES FROM VI_CES_DES", "", "", False, False, "", "", False)

        Rs2 = Sel("SELECT * FROM BAL WHERE MODBAL = 'BIZERBA' AND ACTBAL = 'S' " & Construct(BalIni & ":" & BalFin, "CODBAL", "A", False), "", "", False, False, "", "", False)
        For Each Reg2 In Rs2.Tables(0).Rows

            Call Informe("Balanza ..." & Reg2.Item("CODBAL") & "-" & Reg2.Item("DESBAL"), False, True)
            ' Linea counts accepted ticket headers, and SH collects messages. Both are per-scale
            ' and are written to the BAL row after that scale's files are processed.
            Linea = 0
            SH = ""
            Forms(IdPantalla).Panta.Msg1.Text = "Balanza ..." & Reg2.Item("CODBAL") & "-" & Reg2.Item("DESBAL")
            Forms(IdPantalla).Panta.Msg2.Text = "Recogiendo tickets de " & Reg2.Item("CODBAL") & "-" & Reg2.Item("DESBAL")
            Application.DoEvents()
            Cursor.Current = Cursors.WaitCursor

            If Not Existe_dir(DirWin2 & "TICKETS\BALANZA" & Reg2.Item("CODBAL"), False) Then MkDir(DirWin2 & "TICKETS\BALANZA" & Reg2.Item("CODBAL"))

            ' With Comprueba "S", no connection is made. Only ticket files already in the scale's
            ' folder are processed.
            If Comprueba <> "S" Then

                Fic = Format(Now, "yyyyMMddHHmmss")

                Bizerba_CambiaXML(Reg2.Item("CODBAL"), Reg2.Item("DNSBAL"), Reg2.Item("PUEBAL"))
                If Not Existe_fic(DirWin2 & "BIZERBA" & Reg2.Item("CODBAL") & ".XML", False) Then
                    Bizerba_CambiaXML(Reg2.Item("CODBAL"), Reg2.Item("DNSBAL"), Reg2.Item("PUEBAL"))
                    If Existe_fic(DirWin2 & "BIZERBA.XML", False) Then FileCopy(DirWin2 & "BIZERBA.XML", DirWin2 & "BIZERBA" & Reg2.Item("CODBAL") & ".XML")
                    Bizerba_CambiaXML("00", "0.0.0.0", "0")

                End If

                'SI EXISTE EL XML ASOCIADO

                If Existe_fic(DirWin2 & "BIZERBA" & Reg2.Item("CODBAL") & ".XML", False) Then

                    'Revisami que no haya llamado a la carga de tickets hecha desde el proceso de cierre en CESCAJ

                    If Existe_fic(DirWin2 & "TICKETS\BALANZA" & Reg2.Item("CODBAL") & "\recuperartickets.txt", False) Then
                        ' An existing recuperartickets.txt is treated as a retrieval still in
                        ' progress. The scale is not contacted; the reason is recorded in its BAL
                        ' row and the next scale is taken.
                        Reg2.Item("FURBAL") = Dato_Especial("!HOY", "", "", True, "", "", "", "", 0)
                        Reg2.Item("HURBAL") = Hora()
                        Reg2.Item("DURBAL") = "Existe el fichero recuperartickets.txt, NO SE INTENTA CONECTAR"
                        Graba("BAL", Reg2, "S", "", False, "", "", "", "", "")
                        Call Informe("         EXISTE recuperartickets.txt, NO SE INTENTA CONECTAR ", False, True)
                        Continue For
                    End If

                    I2 = 1
                    Try
                        ' recuperartickets.txt is created inside the scale's own ticket folder as
                        ' the trigger. Its creation uses the same single delayed retry as the
                        ' product routine.
                        FileOpen(1, DirWin2 & "TICKETS\BALANZA" & Reg2.Item("CODBAL") & "\recuperartickets.txt", OpenMode.Output)
                    Catch ex As Exception
                        For Espera1 = 1 To 10000
                            For Espera2 = 1 To 10000
                                For Espera3 = 1 To 10
                                Next Espera3
                            Next Espera2
                        Next Espera1
                        Try
                            FileOpen(1, DirWin2 & "TICKETS\BALANZA" & Reg2.Item("CODBAL") & "\recuperartickets.txt", OpenMode.Output)
                        Catch ex2 As Exception
                            Depura("No pudo crear el fichero " & DirWin2 & "TICKETS\BALANZA" & Reg2.Item("CODBAL") & "\recuperartickets.txt" & "   IP:" & Reg2.Item("DNSBAL") & " " & ex2.Message, False)
                            Continue For
                        End Try
                    End Try
                    FileClose(1)
                    Depura("Llamada a recuperación de tickets", False)
                    If Not Existe_fic(AppDrive & "\BIZERBA\BALANZAS\BIZERBASOFYS.BAT", False) Then

                        FileOpen(1, AppDrive & "\BIZERBA\BALANZAS\BIZERBASOFYS.BAT", OpenMode.Output)
                        PrintLine(1, AppDrive & "\BIZERBA\BALANZAS\bizerba.exe -config %1")
                        FileClose(1)

                    End If

                    Br = New System.Diagnostics.Process()
                    Br.StartInfo.FileName = AppDrive & "\BIZERBA\BALANZAS\BIZERBASOFYS.BAT"
                    Br.StartInfo.Arguments = AppDrive & "\BIZERBA\BALANZAS\BIZERBA" & Reg2.Item("CODBAL") & ".XML"
                    Br.StartInfo.WindowStyle = ProcessWindowStyle.Normal
                    Br.Start()

                    I2 = 1
                    ' The code polls for the trigger's removal for at most 100 Retardo(10)
                    ' intervals, then adds a further Retardo(3) before checking.
                    Do While Existe_fic(DirWin2 & "TICKETS\BALANZA" & Reg2.Item("CODBAL") & "\recuperartickets.txt", False) And I2 <= 100
                        Forms(IdPantalla).Panta.Msg2.Text = "Conectando con balanza " & Reg2.Item("CODBAL") & "-" & Reg2.Item("DESBAL") & "... Intento- " & I2
                        Application.DoEvents()
                        Cursor.Current = Cursors.WaitCursor
                        I2 = I2 + 1
                        Call Retardo(10, False)

                    Loop
                    Call Retardo(3, False)
                    ' If the trigger is still present, the failure is reported through
                    ' Controla_Braletro and the trigger is deleted so that the next run is not
                    ' blocked. "NO SE PUDO CONECTAR" is then stored on the scale, and the
                    ' remaining steps for this scale are skipped.
                    If Existe_fic(DirWin2 & "TICKETS\BALANZA" & Reg2.Item("CODBAL") & "\recuperartickets.txt", False) Then
                        Controla_Braletro(Glo_Usu & " ERROR EN RECOGER TICKETS BALANZA " & Reg2.Item("CODBAL"), "ERROR BALANZA")
                        Kill(DirWin2 & "TICKETS\BALANZA" & Reg2.Item("CODBAL") & "\recuperartickets.txt")
                        Reg2.Item("FURBAL") = Dato_Especial("!HOY", "", "", True, "", "", "", "", 0)
                        Reg2.Item("HURBAL") = Hora()
                        Reg2.Item("DURBAL") = "NO SE PUDO CONECTAR"
                        Graba("BAL", Reg2, "S", "", False, "", "", "", "", "")
                        Informe("         NO SE PUDO CONECTAR ", False, True)
                        Br.CloseMainWindow()
                        Continue For
                    Else
                        Br.CloseMainWindow()

                    End If
                End If

            End If
            Depura("Finaliza llamada a recuperación de tickets", False)

            'BUSCO EN QUE DIRECTORIOS HAY QUE HACER LO SIGUIENTE:
            Dim ListaFics(0) As String
            ' The "*." pattern lists only files with no extension. Because processed files are
            ' renamed with a .bak suffix, they are never picked up again. The loops below read the
            ' result from index 1 to UBound.
            ListaFics = Lista_Ficheros(DirWin2 & "TICKETS\BALANZA" & Reg2.Item("CODBAL") & "\*.")

            Fic = Format(Now, "yyyyMMddHHmmss")

            ' A backup subfolder named after the current timestamp is created only when there is
            ' at least one ticket file.
            If UBound(ListaFics) > 0 Then
                Depura("Tickets para procesar : " & UBound(ListaFics), False)
                MkDir(DirWin2 & "TICKETS\BALANZA" & Reg2.Item("CODBAL") & "\" & Fic)
            End If
            For I2 = 1 To UBound(ListaFics)
                FileCopy(DirWin2 & "TICKETS\BALANZA" & Reg2.Item("CODBAL") & "\" & ListaFics(I2), DirWin2 & "TICKETS\BALANZA" & Reg2.Item("CODBAL") & "\" & Fic & "\" & ListaFics(I2))
                Forms(IdPantalla).Panta.Msg1.Text = "Balanza ..." & Reg2.Item("CODBAL") & "-" & Reg2.Item("DESBAL")
                Forms(IdPantalla).Panta.Msg2.Text = "Haciendo copia del ticket " & ListaFics(I2)
                Application.DoEvents()
                Cursor.Current = Cursors.WaitCursor
            Next

            'COMPRUEBO ANTES DE PASAR QUE ESTAN LAS COPIAS

            Dim LasCopias As Boolean = True

            ' Every file must have a backup copy before any parsing starts. A missing copy ends
            ' the whole routine, including the remaining scales, the XML reset and the final
            ' steps.
            For I2 = 1 To UBound(ListaFics)
                If Not Existe_fic(DirWin2 & "TICKETS\BALANZA" & Reg2.Item("CODBAL") & "\" & Fic & "\" & ListaFics(I2), False) Then LasCopias = False
            Next


            If Not LasCopias Then
                MsgBox("AVISO: No se pudo hacer copia de los tickets" & vbCrLf & "Se interrumpirá la recepción")
                Exit Sub

            End If

            'AQUI ES DONDE RECIBO LOS TICKETS

            For I2 = 1 To UBound(ListaFics)
                Try
                    FileOpen(1, DirWin2 + "TICKETS\BALANZA" & Reg2.Item("CODBAL") & "\" & ListaFics(I2), OpenMode.Input)
                Catch ex As Exception
                    For Espera1 = 1 To 10000
                        For Espera2 = 1 To 10000
                            For Espera3 = 1 To 10
                            Next Espera3
                        Next Espera2
                    Next Espera1
                    Try
                        FileOpen(1, DirWin2 + "TICKETS\BALANZA" & Reg2.Item("CODBAL") & "\" & ListaFics(I2), OpenMode.Input)
                    Catch ex2 As Exception
                        Depura("No pudo abrir el fichero de tickets " & ListaFics(I2) & " " & ex2.Message, False)
                        Continue For
                    End Try
                End Try
                ' Both flags belong to one ticket. They are cleared here for the file and again at
                ' every header record.
                ArtEspecial = False
                Duplicado = False
                Do While Not EOF(1)
                    ' Dato(1) is the record type: "1" is a ticket header, "2" a sold line, "10000"
                    ' the ticket footer, and "8" is ignored. Any other type raises a message box
                    ' and parsing continues.
                    Dato = Get_Campos(LineInput(1))
                    ' While a duplicate header is active, every record up to the next header is
                    ' skipped. This keeps lines from attaching to a ticket that was not created.
                    If Duplicado And Dato(1) <> "1" Then Continue Do
                    Select Case Dato(1)

                        Case "1" 'PONER CABECERAS

                            ArtEspecial = False
                            Duplicado = False
                            RegCab = New_row("CAC")
                            RegCab.Item("DOCCAC") = "TIC"
                            RegCab.Item("TIPCAC") = "0"
                            RegCab.Item("SERCAC") = Cadena(Reg2.Item("SERBAL"))
                            RegCab.Item("ESTCAC") = "P"
                            ' A numeric Dato(6) is padded to three digits after the scale code,
                            ' and anything else is joined with a dash. For example, scale "02"
                            ' with "7" gives "02007", and with "AB" gives "02-AB".
                            If IsNumeric(Dato(6)) Then
                                RegCab.Item("EMPCAC") = Reg2.Item("CODBAL") & Format(Val(Dato(6)), "000")
                            Else
                                RegCab.Item("EMPCAC") = Reg2.Item("CODBAL") & "-" & Dato(6)
                            End If
                            ' Client 0 from the scale is replaced by 9998.
                            RegCab.Item("CLICAC") = Dato(7)
                            If RegCab.Item("CLICAC") = 0 Then
                                RegCab.Item("CLICAC") = 9998
                            End If
                            ' A True ok2 means the client was not found. A minimal client with
                            ' payment method 11 is then created and read back, so RsCli always has
                            ' a row for the fields below.
                            RsCli = Get_Cli(ok2, RegCab.Item("CLICAC"), "CODCLI,NOMCLI,IVACLI,REQCLI,AGECLI,DIXCLI,FPACLI,TARCLI,TTACLI", False)
                            If ok2 Then
                                RegCli = Valores_Defecto_Fic(New_row("CLI"))
                                RegCli.Item("CODCLI") = RegCab.Item("CLICAC")
                                RegCli.Item("NOMCLI") = "CLIENTE DE BALANZA"
                                RegCli.Item("CIFCLI") = "....."
                                RegCli.Item("IVACLI") = "I"
                                RegCli.Item("FPACLI") = 11
                                Call Crea_Cli(RegCli)
                                RsCli = Get_Cli(ok2, RegCab.Item("CLICAC"), "*", False)
                            End If
                            ' When the IVAPREC parameter is "I", the header's IVACAC is forced to
                            ' "I". Otherwise it follows the client's IVACLI.
                            If Par("IVAPREC") = "I" Then RegCab.Item("IVACAC") = "I" Else RegCab.Item("IVACAC") = RsCli.Tables(0).Rows(0)("IVACLI")
                            RegCab.Item("REQCAC") = RsCli.Tables(0).Rows(0)("REQCLI")
                            RegCab.Item("AGECAC") = RsCli.Tables(0).Rows(0)("AGECLI")
                            RegCab.Item("DIECAC") = RsCli.Tables(0).Rows(0)("DIXCLI")
                            RegCab.Item("FPACAC") = RsCli.Tables(0).Rows(0)("FPACLI")
                            ' Fecha_Bizerba reads characters 1 to 8 of Dato(17) as year, month and
                            ' day. Hora_Bizerba reads characters 9 to 12 as hours and minutes.
                            RegCab.Item("FECCAC") = Fecha_Bizerba(Dato(17))     'AXXE = REFERENCIA DEL TICKET (FECHA Y HORA) AAAAMMDD Y HHMM
                            RegCab.Item("NRECAC") = ""
                            RegCab.Item("HORCAC") = Hora_Bizerba(Dato(17))
                            RegCab.Item("HOECAC") = Hora_Bizerba(Dato(17))
                            RegCab.Item("HOFCAC") = Hora_Bizerba(Dato(18))
                            RegCab.Item("SRECAC") = Dato(4)                     'AXXE = NUMERO DE TICKET
                            ' HoraFin holds Dato(12)/100, the amount the scale reports for the
                            ' ticket. For example, "2540" gives 25.4. The footer record compares
                            ' it with the stored TOTCAC.
                            HoraFin = Valor(Dato(12)) / 100
                            RegCab.Item("CAJCAC") = Reg2.Item("CAJBAL")
                            ' A ticket is a duplicate when date, time, cash register, scale ticket
                            ' number and an empty NRECAC all match. Its remaining lines are
                            ' skipped until the next header, and the file is still renamed to
                            ' .bak below.
                            Rs5 = Sel("SELECT NUMCAC FROM CAC WHERE FECCAC = '" & Replace(RegCab.Item("FECCAC"), "'", "''") & "' " &
                                      "AND HORCAC = " & Valor_Update(RegCab.Item("HORCAC")) & " " &
                                      "AND CAJCAC = " & RegCab.Item("CAJCAC") & " " &
                                      "AND SRECAC = '" & Replace(RegCab.Item("SRECAC"), "'", "''") & "' " &
                                      "AND NRECAC = '" & Replace(RegCab.Item("NRECAC"), "'", "''") & "'", "", "", False, False, "", "", False)
                            If Rs5.Tables(0).Rows.Count > 0 Then
                                Forms(IdPantalla).Panta.Msg2.Text = "Rechazando duplicado ..." & RegCab.Item("SRECAC")
                                Application.DoEvents()
                                Cursor.Current = Cursors.WaitCursor
                                Duplicado = True
                                Continue Do
                            End If

                            ' Primer_Dia and Ultimo_Dia track the earliest and latest accepted
                            ' ticket dates across all scales. They are empty until the first
                            ' accepted header and are used only at the end.
                            If Not IsDate(Primer_Dia) Then Primer_Dia = RegCab.Item("FECCAC")
                            If CDate(RegCab.Item("FECCAC")) < CDate(Primer_Dia) Then Primer_Dia = RegCab.Item("FECCAC")
                            If Not IsDate(Ultimo_Dia) Then Ultimo_Dia = RegCab.Item("FECCAC")
                            If CDate(RegCab.Item("FECCAC")) > CDate(Ultimo_Dia) Then Ultimo_Dia = CDate(RegCab.Item("FECCAC"))
                            ' The number comes from the shared counter. It is then increased one
                            ' by one until no TIC document with that number exists, so a counter
                            ' behind the stored data cannot cause a collision.
                            RegCab.Item("NUMCAC") = Numero_Ticket_Bizerba()

                            Do While Existe_Cab(RegCab.Item("DOCCAC"), RegCab.Item("TIPCAC"), RegCab.Item("NUMCAC"), "E")
                                RegCab.Item("NUMCAC") = RegCab.Item("NUMCAC") + 1
                                Forms(IdPantalla).Panta.Msg2.Text = "Buscando hueco..." & RegCab.Item("NUMCAC")
                                Application.DoEvents()
                                Cursor.Current = Cursors.WaitCursor

                            Loop
                            Forms(IdPantalla).Panta.Msg2.Text = "Creando ticket ..." & RegCab.Item("NUMCAC") & " " & I2 & "/" & UBound(ListaFics)
                            Application.DoEvents()
                            Cursor.Current = Cursors.WaitCursor
                            QuitarNulos(RegCab, True, False, "")
                            ' The header is saved before its lines are read. This lets a
                            ' "CLIENTE:" article rewrite it and lets the footer recompute its
                            ' totals.
                            Graba("CAC", RegCab, "A", "", False, "", "", "", "", "")
                            I3 = 0
                            Linea = Linea + 1

                        ' Each line gets LINDAC 10, 20, 30 and so on within its ticket, because I3
                        ' is reset to 0 at each header.
                        Case "2"

                            RegDac = New_row("DAC")
                            RegDac.Item("DOCDAC") = RegCab.Item("DOCCAC")
                            RegDac.Item("TIPDAC") = RegCab.Item("TIPCAC")
                            RegDac.Item("CDCDAC") = RegCab.Item("NUMCAC")
                            I3 = I3 + 10
                            RegDac.Item("LINDAC") = I3

                            Campos = "CODART,TE1ART,GLOART,UPCART,MEDART,EANART,DESART,ENVART,PROART,FAMART,PV1ART,PV2ART,PV3ART,PV4ART,PV5ART,PV6ART,IVAART,UNCART,ISNULL(DT1ART,0) AS DT1ART,IOFART,FOFART,SUBART"

                            'AHORA ME TIENEN QUE DB3AR EN EL CAMPO TEXTO 1 del ART EL PLU DE LA BALANZA DE BIZERBA, NO SIRVE EL EAN13 SALVO SI ES PARA LOS QUE SI QUE UTILIZAMOS EL EAN13

                            If Par("BALCO1ART") = "S" Then
                                ' When the BALCO1ART parameter is "S", Dato(7) is matched against
                                ' CO1ART with "PLU" removed. Otherwise Dato(7) is taken as the
                                ' article code itself.
                                Rs4 = Sel("SELECT " & Campos & " FROM ART WHERE REPLACE(CO1ART,'PLU','') = '" & Replace(Dato(7), "'", "''") & "'", "", "", False, False, "", "", False)
                                If Rs4.Tables(0).Rows.Count <> 0 Then
                                    Art = Rs4.Tables(0).Rows(0)("CODART")
                                End If
                            Else

                                Art = Dato(7)
                                Rs4 = Sel("SELECT " & Campos & " FROM ART WHERE CODART = '" & Replace(Art, "'", "''") & "'", "", "", False, False, "", "", False)

                            End If
                            ' The EAN13 lookup is tried only when the first lookup found nothing
                            ' and Dato(7) is a valid EAN13. A False ok2 marks a found code;
                            ' otherwise Rs4 is reset to an empty result so that the article is
                            ' created below.
                            If Rs4.Tables(0).Rows.Count = 0 Then
                                If Es_Ean13(Dato(7)) Then
                                    'RECUPERO EL CODART DEL EAN13 AQUI, PARA NO DESVIRTUAR LO DE ARRIBA QUE ESTA MONTADO SOBRE EL PLU
                                    Rs4 = Get_Art_Codigos(ok2, Dato(7), 1, Campos, False, 0)

                                    If Not ok2 Then
                                        If Rs4.Tables(0).Rows.Count <> 0 Then Art = Rs4.Tables(0).Rows(0)("CODART")
                                    Else
                                        Rs4 = Sel("SELECT " & Campos & " FROM ART WHERE 1=0", "", "", False, False, "", "", False)

                                    End If

                                End If
                            End If

                            'SI EXISTE EL PLU EN BRALETRO EL PRECIO VALDRA EL DEL LA TDV Y EL IVA CORRESPONDIENTE AL DEL ARTICULO, YA QUE NO SE LE INTORUCIRAN UNOS PRECIOS
                            'PERO NO TIENE QUE VENIR ASI DESDE LA BALANZA SI NO SABE EL PRECIO

                            If Rs4.Tables(0).Rows.Count = 0 Then
                                ' Unknown articles are created with the same CODARTAUTO numbering
                                ' as the product routine. The line is still stored, its
                                ' description marks the article as missing, and the message goes
                                ' to SH and the report.
                                RegArt = New_row("ART")
                                RegArt = Valores_Defecto_Fic(RegArt)
                                Servicio = Len(Par("CODARTAUTO"))
                                Dat2 = Replace(Par("CODARTAUTO"), "n", "_")

                                PestArt = Valor(Cadena((Sel("SELECT MAX(CODART) FROM ART WHERE LEN(CODART) = " & Servicio & " AND CODART LIKE '" & Dat2 & "' AND ISNUMERIC(CODART) = 1", "", "", False, False, "", "", False)).Tables(0).Rows(0)(0)))
                                PestArt = PestArt + 1
                                RegArt.Item("CODART") = formato(PestArt, Replace(Space(Len(Par("CODARTAUTO"))), " ", "0"), 0)
                                Art = RegArt.Item("CODART")
                                RegArt.Item("DESART") = "CREADO AUTOMATICAMENTE"
                                ' A non-zero weight in Dato(10) makes the new article weighed
                                ' ("K"). Otherwise it is sold by units.
                                If Dato(10) <> 0 Then RegArt.Item("KOUART") = "K" Else RegArt.Item("KOUART") = "U"
                                RegArt.Item("PV1ART") = Dato(11) / 100
                                ' CO1ART is filled only when the BALCO1ART parameter is "S" and
                                ' the code is not an EAN13, with the company's "PLU" prefix rule
                                ' applied. An EAN13 code goes to EANART instead.
                                If Par("BALCO1ART") = "S" Then If Not Es_Ean13(Dato(7)) Then If Empresa("RALVAVIA") Then RegArt.Item("CO1ART") = "PLU" & Dato(7) Else RegArt.Item("CO1ART") = Dato(7)
                                If Es_Ean13(Dato(7)) Then RegArt.Item("EANART") = Dato(7)
                                QuitarNulos(RegArt, True, False, "")
                                Graba("ART", RegArt, "A", "", False, "", "", "", "", "")

                                SH = SH & "Artículo " & Art & " no existe" + vbCrLf
                                Call Informe("         Artículo " & Art & " NO EXISTE", False, True)
                                RegDac.Item("DESDAC") = "ARTÍCULO " & Art & " NO EXISTE"
                                Rs4 = Sel("SELECT " & Campos & " FROM ART WHERE CODART = '" & Replace(Art, "'", "''") & "'", "", "", False, False, "", "", False)

                                ' If the new article still cannot be read back, the line falls
                                ' back to article "-". This keeps Rs4 non-empty for the code that
                                ' follows.
                                If Rs4.Tables(0).Rows.Count = 0 Then
                                    Art = "-"
                                    Rs4 = Sel("SELECT " & Campos & " FROM ART WHERE CODART = '" & Replace(Art, "'", "''") & "'", "", "", False, False, "", "", False)
                                End If

                            Else
                                RegDac.Item("DESDAC") = Rs4.Tables(0).Rows(0)("DESART")

                                ' The flag is reset at each ticket header. Once a "NO COBRADO"
                                ' article shows up, no payment is created for that ticket.
                                If Mid(Cadena(Rs4.Tables(0).Rows(0)("TE1ART")), 1, 10) = "NO COBRADO" Then ArtEspecial = True

                                ' An article whose TE1ART starts with "CLIENTE:" assigns the
                                ' ticket to the client number that follows. For example,
                                ' "CLIENTE:123" gives 123. A missing client is created from the
                                ' article's description, and the saved header is updated with that
                                ' client's data.
                                If Mid(Cadena(Rs4.Tables(0).Rows(0)("TE1ART")), 1, 8) = "CLIENTE:" Then

                                    NCliente = Valor(Replace(Cadena(Rs4.Tables(0).Rows(0)("TE1ART")), "CLIENTE:", ""))
                                    If Not Nada(NCliente, True) Then
                                        If Not Existe_Cli(NCliente) Then
                                            Reg4 = Valores_Defecto_Fic(New_row("CLI"))
                                            Reg4.Item("CODCLI") = NCliente
                                            Reg4.Item("NOMCLI") = Rs4.Tables(0).Rows(0)("DESART")
                                            Reg4.Item("RZSCLI") = Rs4.Tables(0).Rows(0)("DESART")
                                            Reg4.Item("CIFCLI") = "BALANZA"

                                            Crea_Cli(Reg4)

                                        End If

                                        If Existe_Cli(NCliente) Then
                                            RegCab.Item("CLICAC") = NCliente
                                            RsCli = Get_Cli(ok2, RegCab.Item("CLICAC"), "*", False)
                                            RegCab.Item("AGECAC") = RsCli.Tables(0).Rows(0)("AGECLI")
                                            RegCab.Item("DIECAC") = RsCli.Tables(0).Rows(0)("DIXCLI")
                                            RegCab.Item("FPACAC") = RsCli.Tables(0).Rows(0)("FPACLI")
                                            Graba("CAC", RegCab, "S", "", False, "", "", "", "", "")

                                        End If

                                    End If

                                End If

                            End If


                            ' The unit price from the scale is in hundredths and is kept as sent.
                            ' The Precios call below only fills the list-price and discount
                            ' columns.
                            RegDac.Item("CODDAC") = Rs4.Tables(0).Rows(0)("CODART")
                            RegDac.Item("PREDAC") = Dato(11) / 100

                            Nada(Dato(20), True)

                            ' Weight arrives in grams. For example, 1250 gives PESDAC 1.25 with
                            ' CANDAC 0. A zero weight makes the line a unit line that uses the
                            ' quantity in Dato(9).
                            If Dato(10) <> 0 Then
                                RegDac.Item("KOUDAC") = "K"
                                RegDac.Item("PESDAC") = Dato(10) / 1000
                                RegDac.Item("CANDAC") = 0

                            Else

                                RegDac.Item("KOUDAC") = "U"
                                RegDac.Item("CANDAC") = Dato(9)
                                RegDac.Item("PESDAC") = 0
                            End If

                            RegDac.Item("ALMDAC") = Reg2.Item("ALMBAL")
                            ' When the OBLDCODOCU parameter is "S", the cost-centre fields are
                            ' copied from the warehouse. If either one is empty, both become
                            ' "00000" so they always stay a pair.
                            If Par("OBLDCODOCU") = "S" Then
                                Reg3 = Sel("SELECT CCOALM, FASALM" & " FROM ALM" & " WHERE CODALM = " & RegDac.Item("ALMDAC"), "", "", False, False, "", "", False)
                                If Reg3.Tables(0).Rows.Count > 0 Then
                                    RegDac.Item("CCODAC") = Cadena(Reg3.Tables(0).Rows(0)("CCOALM"))
                                    RegDac.Item("FASDAC") = Cadena(Reg3.Tables(0).Rows(0)("FASALM"))
                                    If Nada(RegDac.Item("CCODAC"), False) Or Nada(RegDac.Item("FASDAC"), False) Then
                                        RegDac.Item("CCODAC") = "00000"
                                        RegDac.Item("FASDAC") = "00000"
                                    End If
                                End If
                            End If


                            ' Get_Ara signals a found row with a False ok. The UPCARA value from
                            ' that row is used only in that case.
                            Rs3 = Get_Ara(ok, RegDac.Item("CODDAC"), RegDac.Item("ALMDAC"), RegDac.Item("LOTDAC"), "UPCARA", False)
                            ' A weighed line for an article whose MEDART is "U" gets CANDAC 1
                            ' alongside its weight.
                            If RegDac.Item("KOUDAC") = "K" And Cadena(Rs4.Tables(0).Rows(0)("MEDART")) = "U" Then
                                RegDac.Item("CANDAC") = 1
                            End If

                            ' When the USAUPCARA parameter is "S", the cost comes from ARA when
                            ' that row exists. Otherwise it comes from the article's UPCART.
                            If Par("USAUPCARA") = "S" Then
                                If Not ok Then RegDac.Item("UPCDAC") = Rs3.Tables(0).Rows(0)("UPCARA")  'Traigo el último precio de compra del fichero  de aprovisionamientos

                            Else
                                RegDac.Item("UPCDAC") = Rs4.Tables(0).Rows(0)("UPCART")

                            End If

                            'NO SE PORQUE PONGO AQUI QUE NO EXISTA DEBERIA DE IR SIEMPRE ANTES DE QUE
                            If Not Existe_Ara(RegDac.Item("CODDAC"), RegDac.Item("ALMDAC"), RegDac.Item("LOTDAC")) Then
                                ' The ARA row is created when missing, which happens after the
                                ' cost was read above.
                                Call Crea_Ara(RegDac.Item("CODDAC"), RegDac.Item("ALMDAC"), RegDac.Item("LOTDAC"))
                            End If
                            'PARA QUE CALCULE BIEN EL PVP TIENE QUE LLEVAR EL CLICAC EN EL REGCAB

                            Precios("E", Rs4.Tables(0).Rows(0)("CODART"), CantArt, RsCli.Tables(0).Rows(0)("CODCLI"), CStr(Today), "", "ALB", 0,
                                    Rs4.Tables(0).Rows(0)("PROART"), Rs4.Tables(0).Rows(0)("FAMART"), Rs4.Tables(0).Rows(0)("PV1ART"),
                                    Rs4.Tables(0).Rows(0)("PV2ART"), Rs4.Tables(0).Rows(0)("PV3ART"), Rs4.Tables(0).Rows(0)("PV4ART"), Rs4.Tables(0).Rows(0)("PV5ART"), Rs4.Tables(0).Rows(0)("PV6ART"), Rs4.Tables(0).Rows(0)("IVAART"),
                                    Rs4.Tables(0).Rows(0)("UNCART"), Rs4.Tables(0).Rows(0)("DT1ART"), RsCli.Tables(0).Rows(0)("TARCLI"), RsCli.Tables(0).Rows(0)("TTACLI"), PVP, DtoEngen, DtoEspe, D3, D4,
                                    MostrarDto, "", Cadena(Rs4.Tables(0).Rows(0)("IOFART")), Cadena(Rs4.Tables(0).Rows(0)("FOFART")), 1, -1, False, 0, "", "")

                            ' PVPBAL and the discounts returned by Precios use the ticket's
                            ' current client. That is why the header must carry CLICAC before this
                            ' call.
                            RegDac.Item("PVPARTDAC") = PVP
                            RegDac.Item("DT1ARTDAC") = DtoEngen
                            RegDac.Item("DT2ARTDAC") = DtoEspe
                            RegDac.Item("DT3ARTDAC") = D3

                            QuitarNulos(RegDac, True, False, "")
                            ' TOTDAC comes from Total_Linea. When the scale amount in Dato(12) is
                            ' negative but the computed total is positive, quantity and weight are
                            ' made negative and the total is recomputed, so the line carries the
                            ' scale's sign.
                            RegDac.Item("TOTDAC") = Total_Linea(RegDac, "DAC", 2)
                            If Valor(Dato(12)) < 0 _
                                    And RegDac.Item("TOTDAC") > 0 Then
                                RegDac.Item("CANDAC") = -Math.Abs(RegDac.Item("CANDAC"))
                                RegDac.Item("PESDAC") = -Math.Abs(RegDac.Item("PESDAC"))
                                RegDac.Item("TOTDAC") = Total_Linea(RegDac, "DAC", 2)

                            End If

                            ' Lines whose TE1ART Plu_Especial accepts are not saved. A discount
                            ' line may still be added for them below.
                            If Not Plu_Especial(Cadena(Rs4.Tables(0).Rows(0)("TE1ART"))) Then
                                'aqui va el proceso para asignar lotes

                                If Par("LOT") = "S" And RegDac.Item("LOTDAC") = "" And Rs4.Tables(0).Rows(0)("GLOART") = "S" Then
                                    ' For lot-tracked articles with no lot yet, when the LOT
                                    ' parameter is "S", the material map is checked. An article
                                    ' with no mapping goes to Linea_Segun_Lotes_Disponibles. A
                                    ' mapped article takes the first available lot of its
                                    ' material, found as of the ticket's date and time.
                                    DetallesArt = Rs.Tables(0).Select("ARTCES = '" & RegDac.Item("CODDAC") & "'")
                                    If UBound(DetallesArt) = -1 Then
                                        Call Linea_Segun_Lotes_Disponibles("DAC", RegDac, RegCab.Item("FECCAC"))
                                    Else

                                        'AQUI FALLA EN CASO DE QUE PRIMERO SE CREEN LOS TICKETS Y LUEGO LAS PRODUCCIONES

                                        Call Busca_Lotes_Disponibles(DetallesArt(0).Item("MATDES"), RegDac.Item("ALMDAC"), 0, 0, "", Rs5, "", RegCab.Item("FECCAC"), RegCab.Item("HORCAC"), "", "N", "")
                                        ' Rs5 is reused here as the lot result. If no lot is
                                        ' available, the line is saved with its lot still empty.
                                        If Rs5.Tables(0).Rows.Count > 0 Then RegDac.Item("LOTDAC") = Rs5.Tables(0).Rows(0).Item("LOTARA")
                                        Graba("DAC", RegDac, "A", "", False, "", "", "", "", "")

                                    End If
                                Else
                                    Graba("DAC", RegDac, "A", "", False, "", "", "", "", "")

                                End If

                            End If

                            ' A negative Dato(13) adds a separate discount line on article "-"
                            ' with a price of 1, so the quantity is the amount. For example, -150
                            ' gives quantity -1.5.
                            If Valor(Dato(13)) < 0 Then
                                RegDac = New_row("DAC")
                                RegDac.Item("DOCDAC") = RegCab.Item("DOCCAC")
                                RegDac.Item("TIPDAC") = RegCab.Item("TIPCAC")
                                RegDac.Item("CDCDAC") = RegCab.Item("NUMCAC")
                                I3 = I3 + 10
                                RegDac.Item("LINDAC") = I3
                                RegDac.Item("CODDAC") = "-"
                                RegDac.Item("DESDAC") = "DESCUENTO"
                                RegDac.Item("CANDAC") = Dato(13) / 100
                                RegDac.Item("PREDAC") = 1
                                RegDac.Item("KOUDAC") = "U"
                                RegDac.Item("ALMDAC") = Reg2.Item("ALMBAL")


                                If Par("OBLDCODOCU") = "S" Then
                                    Reg3 = Sel("SELECT CCOALM, FASALM" & " FROM ALM" & " WHERE CODALM = " & RegDac.Item("ALMDAC"), "", "", False, False, "", "", False)
                                    If Reg3.Tables(0).Rows.Count > 0 Then
                                        RegDac.Item("CCODAC") = Cadena(Reg3.Tables(0).Rows(0)("CCOALM"))
                                        RegDac.Item("FASDAC") = Cadena(Reg3.Tables(0).Rows(0)("FASALM"))
                                        If Nada(RegDac.Item("CCODAC"), False) Or Nada(RegDac.Item("FASDAC"), False) Then
                                            RegDac.Item("CCODAC") = "00000"
                                            RegDac.Item("FASDAC") = "00000"
                                        End If
                                    End If
                                End If


                                RegDac.Item("TOTDAC") = Total_Linea(RegDac, "DAC", 2)
                                QuitarNulos(RegDac, True, False, "")
                                Graba("DAC", RegDac, "A", "", False, "", "", "", "", "")

                            End If
                        Case "10000"

                            ' The ticket totals are recomputed from the saved lines before the
                            ' stored TOTCAC is compared with HoraFin.
                            Actualiza_Totales_Doc("E", RegCab.Item("DOCCAC"), RegCab.Item("TIPCAC"), RegCab.Item("NUMCAC"), -1, False, True)
                            'Vemos si el total del ticket corresponde con la suma de lineas

                            Rs5 = Sel("SELECT TOTCAC, IVACAC FROM CAC WHERE DOCCAC = '" & RegCab.Item("DOCCAC") &
                                      "' AND TIPCAC = '" & RegCab.Item("TIPCAC") &
                                      "' AND NUMCAC = " & RegCab.Item("NUMCAC"), "", "", False, False, "", "", False)


                            If Rs5.Tables(0).Rows.Count > 0 Then
                                ' When the recomputed total differs from the scale's amount and
                                ' the ticket's IVACAC is "I", a "CUADRE TICKET" line carries the
                                ' difference. For example, a scale amount of 25.40 against a
                                ' stored 25.38 gives a price of 0.02, and the totals are then
                                ' recomputed.
                                If Rs5.Tables(0).Rows(0)("TOTCAC") <> HoraFin AndAlso Rs5.Tables(0).Rows(0)("IVACAC") = "I" Then
                                    RegDac = New_row("DAC")
                                    RegDac.Item("DOCDAC") = RegCab.Item("DOCCAC")
                                    RegDac.Item("TIPDAC") = RegCab.Item("TIPCAC")
                                    RegDac.Item("CDCDAC") = RegCab.Item("NUMCAC")

                                    ' The adjustment line takes the next LINDAC after the highest
                                    ' one already saved. It does not use I3.
                                    RegDac.Item("LINDAC") = Valor(Sel("SELECT 10+ISNULL(MAX(LINDAC),0) FROM DAC WHERE DOCDAC = '" & RegCab.Item("DOCCAC") & "' AND TIPDAC = '" & RegCab.Item("TIPCAC") & "' AND CDCDAC = " & RegCab.Item("NUMCAC"), "", "", False, False, "", "", False).Tables(0).Rows(0)(0))
                                    RegDac.Item("CODDAC") = "-"
                                    RegDac.Item("DESDAC") = "CUADRE TICKET"
                                    RegDac.Item("CANDAC") = 1
                                    RegDac.Item("PREDAC") = HoraFin - Rs5.Tables(0).Rows(0)("TOTCAC")
                                    RegDac.Item("KOUDAC") = "U"
                                    RegDac.Item("ALMDAC") = Reg2.Item("ALMBAL")

                                    If Par("OBLDCODOCU") = "S" Then
                                        Reg3 = Sel("SELECT CCOALM, FASALM" & " FROM ALM" & " WHERE CODALM = " & RegDac.Item("ALMDAC"), "", "", False, False, "", "", False)
                                        If Reg3.Tables(0).Rows.Count > 0 Then
                                            RegDac.Item("CCODAC") = Cadena(Reg3.Tables(0).Rows(0)("CCOALM"))
                                            RegDac.Item("FASDAC") = Cadena(Reg3.Tables(0).Rows(0)("FASALM"))
                                            If Nada(RegDac.Item("CCODAC"), False) Or Nada(RegDac.Item("FASDAC"), False) Then
                                                RegDac.Item("CCODAC") = "00000"
                                                RegDac.Item("FASDAC") = "00000"
                                            End If
                                        End If
                                    End If

                                    QuitarNulos(RegDac, True, False, "")
                                    RegDac.Item("TOTDAC") = Total_Linea(RegDac, "DAC", 2)
                                    Graba("DAC", RegDac, "A", "", False, "", "", "", "", "")
                                    Actualiza_Totales_Doc("E", RegCab.Item("DOCCAC"), RegCab.Item("TIPCAC"), RegCab.Item("NUMCAC"), -1, False, True)

                                End If

                            End If

                            'PAGOS
                            If RegCab.Item("FPACAC") <> 11 Then Continue Do
                            ' Payments are made only for tickets with payment method 11, and only
                            ' when no COB exists yet for this document. Processing the same file
                            ' again therefore does not pay a ticket twice.
                            Rs5 = Sel("SELECT CDCCOB FROM COB WHERE DOCCOB = '" &
                                      RegCab.Item("DOCCAC") & "' AND TIPCOB = '" &
                                      RegCab.Item("TIPCAC") & "' AND CDCCOB = " &
                                      RegCab.Item("NUMCAC"), "", "", False, False, "", "", False)
                            If Rs5.Tables(0).Rows.Count <> 0 Then Continue Do

                            Rs3 = Sel("SELECT FECCAR,CLICAR,IMPCAR,AGECAR,JUSCAR,FEVCAR FROM CAR" _
                                      & " WHERE DOCCAR = '" & RegCab.Item("DOCCAC") _
                                      & "' AND TIPCAR = '" & RegCab.Item("TIPCAC") _
                                      & "' AND CDCCAR = " & RegCab.Item("NUMCAC"), "", "", False, False, "", "", False)
                            ' The payment account defaults to "C". It becomes the cash register's
                            ' BCOCAJM when that value is set.
                            Cta_Cje = "C"
                            RsCaj = Sel("SELECT BCOCAJM FROM CAJM WHERE CODCAJM = " & RegCab.Item("CAJCAC"), "", "", False, False, "", "", False)
                            If RsCaj.Tables(0).Rows.Count > 0 Then
                                If Not Nada(RsCaj.Tables(0).Rows(0)("BCOCAJM"), False) Then Cta_Cje = RsCaj.Tables(0).Rows(0)("BCOCAJM")
                            End If

                            ' A payment is created from the ticket's CAR row. This happens only
                            ' when such a row exists and no "NO COBRADO" article appeared in the
                            ' ticket.
                            If Rs3.Tables(0).Rows.Count > 0 And Not ArtEspecial Then
                                Call Nuevo_Cob_Pag("COB", RegCab.Item("DOCCAC"), RegCab.Item("TIPCAC"), RegCab.Item("NUMCAC"), 1, Rs3.Tables(0).Rows(0)("CLICAR"),
                                    Rs3.Tables(0).Rows(0)("FECCAR"), Rs3.Tables(0).Rows(0)("IMPCAR"), Cta_Cje, Rs3.Tables(0).Rows(0)("AGECAR"),
                                    Cadena(Rs3.Tables(0).Rows(0)("JUSCAR")), "", 0, Cadena(Rs3.Tables(0).Rows(0)("FEVCAR")), 1, "", NumCob, PrimerDia, UltimoDia, 0, 0, 0, RegCab.Item("CAJCAC"), RegCab.Item("HORCAC"))
                            End If
                        Case "8"

                        Case Else
                            MsgBox("AVISO: Tipo de dato en fichero de tickets:" & Dato(1) & ": no contemplado")
                    End Select
                Loop
                FileClose(1)

                ' A processed file is renamed to .bak, or to the first free name from .bak1 to
                ' .bak100 when .bak already exists. If all of these are taken, the file is not
                ' renamed and is listed again on the next run.
                If Existe_fic(DirWin2 + "TICKETS\BALANZA" & Reg2.Item("CODBAL") & "\" & ListaFics(I2) & ".bak", False) Then
                    For I4 As Integer = 1 To 100
                        If Not Existe_fic(DirWin2 + "TICKETS\BALANZA" & Reg2.Item("CODBAL") & "\" & ListaFics(I2) & ".bak" & I4, False) Then
                            Rename(DirWin2 + "TICKETS\BALANZA" & Reg2.Item("CODBAL") & "\" & ListaFics(I2), DirWin2 + "TICKETS\BALANZA" & Reg2.Item("CODBAL") & "\" & ListaFics(I2) & ".bak" & I4)
                            Exit For
                        End If
                    Next
                Else
                    Rename(DirWin2 + "TICKETS\BALANZA" & Reg2.Item("CODBAL") & "\" & ListaFics(I2), DirWin2 + "TICKETS\BALANZA" & Reg2.Item("CODBAL") & "\" & ListaFics(I2) & ".bak")

                End If

            Next

            ' The count and messages for this scale are stored on its BAL row, together with the
            ' date and time of the retrieval.
            SH = SH & "Recibidos " & Linea & " tickets / operaciones" & vbCrLf
            Reg2.Item("FURBAL") = Dato_Especial("!HOY", "", "", True, "", "", "", "", 0)
            Reg2.Item("HURBAL") = Hora()
            Reg2.Item("DURBAL") = SH
            Graba("BAL", Reg2, "S", "", False, "", "", "", "", "")
            Call Informe("      Tickets Creados: " & Linea, False, True)

        Next

        Bizerba_CambiaXML("00", "0.0.0.0", "0")                   'VOLVEMOS A DEJAR EL XML A 0.0

        Forms(IdPantalla).Panta.Msg1.Text = "Generando partes fabricación....Espere"
        Forms(IdPantalla).Panta.Msg2.Text = "Generando partes fabricación....Espere"
        Application.DoEvents()
        Cursor.Current = Cursors.Arrow
        ' The parts run once for the full span of accepted ticket dates across all scales. They
        ' are skipped when no header was accepted.
        If Primer_Dia <> "" And Ultimo_Dia <> "" Then Genera_Cfa_Ces(formato(Primer_Dia, "dd/mm/yyyy", 0), formato(Ultimo_Dia, "dd/mm/yyyy", 0), IdPantalla)
        Crea_Empleados_Cajas()
        Cursor.Current = Cursors.Arrow

        If Not Ejecutando_Tarea Then
            Shell("NOTEPAD " & WsofysPath & "\INFORME.TXT", AppWinStyle.MaximizedFocus)
        End If

        Forms(IdPantalla).Panta.Msg1.Text = "Proceso finalizado"
        Forms(IdPantalla).Panta.Msg2.Text = "Proceso finalizado"
        Application.DoEvents()
        Cursor.Current = Cursors.Arrow

    End Sub

    ''' <summary>
    ''' Removes every "^5" and every literal two-character "\n" sequence, since VB strings have no
    ''' escapes, then drops one leading semicolon. For example, ";ABC^5" becomes "ABC".
    ''' </summary>
    Public Function Quitar_Caracteres_Bizerba(Txt As String) As String

        Txt = Replace(Txt, "^5", "")
        Txt = Replace(Txt, "\n", "")

        If Mid(Txt, 1, 1) = ";" Then Txt = Mid(Txt, 2, Len(Txt) - 1)

        Return Txt
    End Function

    ''' <summary>
    ''' Rearranges characters 1 to 8, read as year, month and day, into a day/month/year string. No
    ''' check is made that the result is a valid date.
    ''' </summary>
    Public Function Fecha_Bizerba(Tira As String) As String
        Return (Mid(Tira, 7, 2) & "/" & Mid(Tira, 5, 2) & "/" & Mid(Tira, 1, 4))
    End Function

    ''' <summary>
    ''' Hours come from characters 9 and 10, and minutes from characters 11 and 12 as hundredths.
    ''' For example, "1430" in those positions gives 14 + 0.30 = 14.3.
    ''' </summary>
    Public Function Hora_Bizerba(Tira As String) As Double
        Return Val(Mid(Tira, 9, 2)) + Val(Mid(Tira, 11, 2) / 100)
    End Function

    ''' <summary>
    ''' Takes the next ticket number from Contador_Acu. The flag it returns is ignored, and the
    ''' caller skips numbers that are already used.
    ''' </summary>
    Public Function Numero_Ticket_Bizerba() As Integer
        Dim OK As Boolean
        Return Contador_Acu(OK, "", "G", 2, "", "", "", "", "", "", "")
    End Function

#End Region


    Public Sub Bizerba_CambiaXML(Balanza As String, DireccionIP As String, Puerto As String)

        Dim reader As System.IO.StreamReader

        Dim nuevafichero = AppDrive & "\BIZERBA\BALANZAS\BIZERBA_BRALETRO.XML"

        Dim ficherofinal = AppDrive & "\BIZERBA\BALANZAS\BIZERBA.XML"

        ' Without the template, a message is shown and nothing is written. Any existing
        ' BIZERBA.XML stays as it was.
        If Not Existe_fic(nuevafichero, False) Then
            MsgBox("AVISO: Es necesario el fichero " & nuevafichero & vbCrLf & "Póngase en contacto con el servicio técnico de Braletro Informática")
            Exit Sub
        End If

        reader = New System.IO.StreamReader(nuevafichero)

        Dim texto = reader.ReadToEnd
        reader.Close()

        Dim xmlDoc As New System.Xml.XmlDocument()
        ' With both resolvers set to Nothing, the document loads without fetching any external
        ' resources it references.
        xmlDoc.XmlResolver = Nothing
        Dim lector As New System.Xml.XmlTextReader(New System.IO.StringReader(texto))
        lector.XmlResolver = Nothing
        xmlDoc.Load(lector)

        Dim nodo As System.Xml.XmlNode
        ' Replacement starts at each top-level node and descends through the whole tree before the
        ' single save.
        For Each nodo In xmlDoc.ChildNodes
            Recorre_Nodos_Bizerba(nodo.Name, nodo, Balanza, DireccionIP, Puerto)
        Next

        xmlDoc.Save(ficherofinal)

    End Sub

    ''' <summary>
    ''' Walks the tree depth first and replaces node values that exactly match, ignoring case: the
    ''' base tickets folder becomes that scale's subfolder, "BALANZAXX" becomes the address, and
    ''' "PUERTOXX" becomes the port. Only nodes reached through ChildNodes are visited, so attribute
    ''' values are not changed.
    ''' </summary>
    Private Sub Recorre_Nodos_Bizerba(ByVal WPath As String, ByRef XCh As System.Xml.XmlNode, Balanza As String, DireccionIP As String, Puerto As String)

        Dim hijo As System.Xml.XmlNode
        Dim WPathH As String
        WPathH = WPath
        If XCh.ChildNodes.Count > 0 Then
            For Each hijo In XCh.ChildNodes
                ' For example, for Balanza "02" the base tickets folder becomes
                ' ...\TICKETS\BALANZA02\. This is the folder the ticket routine then scans.
                If UCase(hijo.Value) = UCase(AppDrive & "\BIZERBA\BALANZAS\TICKETS\") Then hijo.Value = AppDrive & "\BIZERBA\BALANZAS\TICKETS\BALANZA" & Balanza & "\"

                If UCase(hijo.Value) = "BALANZAXX" Then hijo.Value = DireccionIP
                If UCase(hijo.Value) = "PUERTOXX" Then hijo.Value = Puerto

                ' Each child is visited after its own value is checked. A replaced value is
                ' therefore never matched again further down the tree.
                Recorre_Nodos_Bizerba(WPathH & "/" & hijo.Name, hijo, Balanza, DireccionIP, Puerto)
            Next

        End If


    End Sub

End Module
