Partial Public Class FR_MANT
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Builds and runs the query that picks the header documents (table Cdc_ini) to link into
    ''' Cdc_fin. The SQL is written against the placeholder names CDC and CLI and renamed near the
    ''' end. Each filter is added twice: as SQL to Query and as a {CDC.field} condition to the ByRef
    ''' Wsel_Imp. The result comes back in the ByRef DsIni, which gains a SEL selection column and a
    ''' DATOS info column per row. Rows that fail the per-row checks are removed from it.
    ''' </summary>
    Private Sub Enlace_Doc_Sel(ByVal Cdc_ini As String, ByVal Doc_ini As String, ByVal Tip_ini As String,
                               ByVal Cdc_fin As String, ByVal Doc_fin As String, ByVal Tip_fin As String,
                               ByVal Num_ini As String, ByVal Num_fin As String, ByVal Cli_ini As String,
                               ByVal Cli_fin As String, ByVal Die_ini As String, ByVal Die_fin As String,
                               ByVal Fec_ini As String, ByVal Fec_fin As String, ByVal Fpa_ini As String,
                               ByVal Fpa_fin As String, ByVal Age_ini As String, ByVal Age_fin As String,
                               ByVal Nre_ini As String, ByVal Nre_fin As String, ByVal Sre_ini As String,
                               ByVal Sre_fin As String, ByVal Estados_fpa As String, ByVal Tipo_Enlace As String,
                               ByVal Forma_Enlace As String, ByVal Man_Aut As String, ByRef DsIni As DataSet, ByRef Wsel_Imp As String, ByVal Estado As String, ByVal Serie As String, ByVal ClaCli As String, ByVal ImpIni As String, ByVal ImpFin As String, ByVal Clave_Fac As String, ByVal Check_Blq As Boolean, ByVal ArtIni As String, ByVal ArtFin As String, ByVal FamIni As String, ByVal FamFin As String, ByVal Clientes As String, ByVal Env_Ini As String, ByVal Env_Fin As String)
        Dim Query, Er, Cadena_Imp, DirAviso, Articulos, Seleccion_Ini, TextoFepre, TextoFefin, TextoOpeini, TextoOpefin, Art_Fam As String
        Dim Dr, DC As DataRow
        Dim Ds, DsNue As DataSet
        Dim Fic, Fic_det As String
        Dim Doc As String
        Dim dc_adp As New DataColumn
        Dim En_Pantalla As Boolean
        Dim Cam_Ped_Fpa, Muestra_Mensaje, Mensaje As Boolean
        Dim I, F As Short
        ' Holds the starting number typed for the summary invoice series; it is written to ACU
        ' only once a free range has been found.
        Dim Contador As Double
        Dim Peso As String
        Dim Pen As Boolean
        Dim Cond_Adicional As String
        Dim Buscar_Fpa As Boolean

        ' Configured pre-selection actions run first. If one of them sets Cancela_Accion, the
        ' whole selection is abandoned, and the flag is cleared so the next call is not blocked by
        ' it.
        Procesa_Acciones(Acc_CfgPre("ACC-ENLDOC-CLI-ANTSEL"))
        If Cancela_Accion Then
            Cancela_Accion = False
            Exit Sub
        End If

        ' Runs only for ticket headers linked from CAC when VF is P or S and no summary series is
        ' recorded in VFTIC yet. Once the series code is saved to VFTIC, this block is skipped on
        ' later calls.
        If Cdc_ini = "CAC" And Doc_ini = "TIC" And (Par("VF") = "P" Or Par("VF") = "S") And Par("VFTIC") = "" Then
            Procesa_Funcion("(FUN-ABRE-PANTA=TPV-TAC-ME|(FUN-ASIGNACION=TITULO|AVISO IMPORTANTE : )(FUN-ASIGNACION=MENSAJE|**** Se va a crear una serie de facturas resumen de tickets (facturas simplificadas) para VeriFactu.)|SI|MODAL)")
            Procesa_Funcion("(FUN-ABRE-PANTA=TPV-TAC-ME|(FUN-ASIGNACION=TITULO|Notificación)(FUN-ASIGNACION=MENSAJE|Esta serie de facturación no se enviará a VeriFactu, ya que, se envían las facturas simplificadas (tickets) inmediatamente. )|SI|MODAL)")

            Query = "SELECT CODSERCFC FROM SERCFC WHERE CODSERCFC = 'FAT' "
            Ds = Sel(Query)
            If Ds.Tables(0).Rows.Count = 0 Then
                Par_Tab.Columns("VFTIC").Caption = "FAT"
            Else
                Query = "SELECT CODSERCFC FROM SERCFC WHERE CODSERCFC = 'FAI' "
                Ds = Sel(Query)
                If Ds.Tables(0).Rows.Count = 0 Then
                    Par_Tab.Columns("VFTIC").Caption = "FAI"
                End If
            End If

            ' Stops before any insert when no series code could be chosen, so no half-created
            ' series is left behind.
            If Nada(Par("VFTIC")) Then
                Procesa_Funcion("(FUN-ABRE-PANTA=TPV-TAC-ME|(FUN-ASIGNACION=TITULO|AVISO IMPORTANTE : )(FUN-ASIGNACION=MENSAJE|**** NO HA SIDO POSIBLE CREAR UNA SERIE DE FACTURACIÓN. Póngase en contacto con BRALETRO INFORMÁTICA.|SI|MODAL)")
                Exit Sub
            End If

            ' Keeps asking until the counter fits the number width and the 10000-number block
            ' starting at it holds no invoices. For example, the default 9900000 checks NUMCFC
            ' from 9900000 to 9910000; any existing invoice in that block asks again, and anything
            ' above 9999999 is rejected.
            Do While True
                Contador = Valor(Procesa_Funcion("(FUN-PIDE-DATOS=U-PIDE-TXT|(FUN-TEXTOLABEL=DATO|CONTADOR INICIAL FACTURAS RESUMEN)(FUN-ASIGNACION=TEXTO2|Valor del contador inicial (por defecto))(FUN-ASIGNACION=TEXTO1|)(FUN-ASIGNACION=DATO|9900000|)||)"))
                If Contador > 9999999 Then
                    Procesa_Funcion("(FUN-ABRE-PANTA=TPV-TAC-ME|(FUN-ASIGNACION=TITULO|Notificación)(FUN-ASIGNACION=MENSAJE|Valor del contador demasiado alto. )|SI|MODAL)")
                    Continue Do
                Else
                    Query = "SELECT COUNT(*) FROM CFC WHERE NUMCFC >= " & Contador & " AND NUMCFC <= " & 10000 + Contador
                    Ds = Sel(Query)
                    If Ds.Tables(0).Rows(0).Item(0) > 0 Then    'se han encontrado facturas dentro del rango que queremos
                        Procesa_Funcion("(FUN-ABRE-PANTA=TPV-TAC-ME|(FUN-ASIGNACION=TITULO|Notificación)(FUN-ASIGNACION=MENSAJE|Existen facturas dentro del rango del contador. Elija otro rango. )|SI|MODAL)")
                        Continue Do
                    Else
                        Exit Do
                    End If
                End If
            Loop

            ' Creates the series, lets Crea_Series refresh the series data, and persists the
            ' chosen code in parameter VFTIC. The ACU counter key uses the third letter of the
            ' code, so FAT updates 'SERIE-CFC-T' and FAI updates 'SERIE-CFC-I'.
            Query = "INSERT INTO SERCFC (CODSERCFC, NOMSERCFC) VALUES ('" & Par("VFTIC") & "', 'FACTURAS RESUMEN FAC.SIMPLIF. (TICKETS) VERIFACTU ')"
            Sql(Query)
            Crea_Series()
            Query = "UPDATE PAR SET VALPAR = '" & Par("VFTIC") & "' WHERE CODPAR = 'VFTIC'"
            Sql(Query, , False)
            '2021-10-14: Cambio la clave del contador para poder tener varias series asociadas (FAT, FAI, FAZ, FAB)
            Query = "UPDATE ACU SET NUMACU = " & Contador & " WHERE DESACU = 'SERIE-CFC-" & Mid(Par("VFTIC"), 3, 1) & "'"
            Sql(Query, , False)
        End If


        Buscar_Fpa = False
        ' A third letter C (CAC, CFC, CPC) selects the sales side: Fic "E", detail prefix CDC and
        ' the ORDENENL ordering. Any other letter selects the purchase side: Fic "R", prefix CDP
        ' and ORDENENLP. A trailing comma is added so Articulos can sit in front of further ORDER
        ' BY columns; the branches that use it alone strip that comma again.
        If Mid(Cdc_ini, 3, 1) = "C" Then 'Cdc_ini = "CAC" or CDC_INI="CFC" or cdc_ini="CPC"
            Fic = "E"
            Articulos = Par("ORDENENL")
            Fic_det = "CDC"
            If Articulos <> "" Then Articulos = Articulos & ","
        Else
            Fic = "R"
            Articulos = Par("ORDENENLP")
            Fic_det = "CDP"
            If Articulos <> "" Then Articulos = Articulos & ","
        End If

        ' Detail table name for Cdc_ini, used only in the article and family subqueries added
        ' after the placeholder renaming.
        Seleccion_Ini = Set_Fic_Det(Cdc_ini, Fic)

        ' Ranges typed on screen for the FEE date and the operator. They are applied only when
        ' both ends are filled.
        TextoFepre = TextoText("FEEINI")
        TextoFefin = TextoText("FEEFIN")
        TextoOpeini = TextoText("OPEINI")
        TextoOpefin = TextoText("OPEFIN")

        ' For this company profile, CAC headers with a zero total are marked X first, so the
        ' ESTCDC <> 'X' filter below leaves them out.
        If Empresa("OLIVATEN") And Cdc_ini = "CAC" Then
            Query = "UPDATE CAC SET ESTCAC = 'X' WHERE ESTCAC <> 'X' AND TOTCAC = 0"
            Sql(Query)
        End If

        'Control de líneas del documento histórico que no han podico borrarse (CPCs)


        If Empresa("CELDA") Or Empresa("PROFESA") Then
            ' For these profiles, when linking a CPC order, it looks for DPCM rows with zero
            ' ordered quantity whose DPC lines still exist for the starting order. If any are
            ' found, the user must type exactly SEGUIR; the loop has no other way out.
            If Cdc_ini = "CPC" Then
                Query = "SELECT EMPCPC, * FROM DPCM INNER JOIN CPC ON DOCDPCM = DOCCPC AND TIPDPCM = TIPCPC AND CDCDPCM = NUMCPC " & _
                        "INNER JOIN DPC ON DOCDPCM = DOCDPC AND TIPDPCM = TIPDPC AND CDCDPCM = CDCDPC AND LINPEDDPCM = LINDPC AND CANPEDDPCM = 0 " & _
                        "WHERE DOCDPC = '" & Replace(Doc_ini, "'", "''") & "' AND TIPDPC = '" & Replace(Tip_ini, "'", "''") & "' AND CDCDPC = " & Valor(Num_ini)

                DsNue = Sel(Query)
                If DsNue.Tables(0).Rows.Count > 0 Then
                    Er = ""
                    Do While Er <> "SEGUIR"
                        Er = InputBox("AVISO IMPORTANTE: Hay líneas en DPC que no se han borrado correctamente" & vbCrLf & vbCrLf & "Teclee SEGUIR para continuar", "Pestaña CAMBIOS")
                    Loop
                End If
            End If
        End If

        'AGROAZI - Si vende lo mismo que le han vendido, borra el pedido de compra
        If Empresa("AGROAZI") Or Glo_FrutasVerduras Then
            ' Purchase side only: each open CAP order in range is closed (ESTCAP = X) when it has
            ' no DAP line whose A_COFDAP differs from 'C'. The customer and date ranges are used
            ' only when all four bounds are given; otherwise only the number range filters CAP.
            If Fic = "R" Then
                If Not Nada(Cli_ini, True) And Not Nada(Cli_fin, True) And Not Nada(Fec_ini) And Not Nada(Fec_fin) Then
                    Query = "SELECT DOCCAP, TIPCAP, NUMCAP, ESTCAP FROM CAP WHERE ESTCAP < 'X' " & _
                             Construct(Cli_ini & ":" & Cli_fin, "PROCAP", "N", False) & Construct(Num_ini & ":" & Num_fin, "NUMCAP", "N", False) & Construct(Fec_ini & ":" & Fec_fin, "FECCAP", "F", False)
                    Ds = Sel(Query)
                Else
                    Query = "SELECT DOCCAP, TIPCAP, NUMCAP, ESTCAP FROM CAP WHERE ESTCAP < 'X' " & _
                             Construct(Num_ini & ":" & Num_fin, "NUMCAP", "N", False)
                    Ds = Sel(Query)
                End If
                For Each Dr In Ds.Tables(0).Rows
                    Query = "SELECT TOP 1 CODDAP FROM DAP WHERE DOCDAP = '" & Dr("DOCCAP") & "' AND TIPDAP = '" & Dr("TIPCAP") & "' AND CDPDAP = " & Dr("NUMCAP") & " AND A_COFDAP <> 'C'"
                    DsNue = Sel(Query)
                    If DsNue.Tables(0).Rows.Count = 0 Then
                        Dr("ESTCAP") = "X"
                        Graba("CAP", Dr, "S", "", True, "", "ESTCAP", "", "", "")
                    End If
                Next
            End If
        End If

        ' On databases other than SQL Server, null SRE and NRE values are set to a space before
        ' those ranges are used. A NULL never satisfies a range comparison, so the rows would
        ' otherwise be dropped.
        If Not SqlServer Then
            If Not Nada(Sre_ini) Or Not Nada(Sre_fin) Or Not Nada(Nre_ini) Or Not Nada(Nre_fin) Then
                Query = "UPDATE " & Cdc_ini & " SET SRE" & Cdc_ini & " = ' ' WHERE ( SRE" & Cdc_ini & " IS NULL )"
                Sql(Query)
                Query = "UPDATE " & Cdc_ini & " SET NRE" & Cdc_ini & " = ' ' WHERE ( NRE" & Cdc_ini & " IS NULL )"
                Sql(Query)
            End If
        End If


        ' Documents in state X are always excluded. A given Estado adds its own Construct
        ' condition in front of that exclusion, both in SQL and in the report syntax that starts
        ' Cadena_Imp.
        If Nada(Estado) Then
            Cond_Adicional = "AND ESTCDC <> 'X'"
            Cadena_Imp = Quita_and(Construct("<>X", "{CDC.ESTCDC}", "A", True))
        Else
            Cond_Adicional = Construct(Estado, "ESTCDC", "A", False) & " AND ESTCDC <> 'X'"
            Cadena_Imp = Quita_and(Construct(Estado, "{CDC.ESTCDC}", "A", True)) & Construct("<>X", "{CDC.ESTCDC}", "A", True)
        End If

        If Fic = "R" Then Peso = ", PROFACPRO" Else Peso = ""

        If Fic = "E" Then
            Query = "SELECT CDC.*, CODCLI AS COPORI, TOTCDC AS TOT, CLI.NOMCLI, CLI.CIFCLI, CLIFACCDC" & Peso & " FROM CDC,CLI WHERE CLICDC = CODCLI " & Cond_Adicional
        Else
            Query = "SELECT CDC.*, CODPRO AS COPORI, TOTCDC AS TOT, CLI.NOMCLI, CLI.CIFCLI, CLI.CLIFACPRO" & Peso & " FROM CDC,CLI WHERE CLICDC = CODCLI " & Cond_Adicional
        End If
        If Fic = "E" And Cdc_ini = "CPC" And Empresa("ALABAU") Then
            If Num_ini <> Num_fin Then
                If vbYes = MsgBox("¿Desea buscar SÓLO PEDIDOS SIN FALTAS?", MsgBoxStyle.YesNo) Then
                    Cond_Adicional = Cond_Adicional & " AND NUMCDC NOT IN (SELECT NUMCPC FROM VI_CPC_DPC WHERE ESTCPC <> 'X' AND A_PESOKDPC = 'F' ) "
                    Query = Query & " AND NUMCDC NOT IN (SELECT NUMCPC FROM VI_CPC_DPC WHERE ESTCPC <> 'X' AND A_PESOKDPC = 'F' ) "
                End If
            End If
        End If

        If Empresa("MAEZTU") And Cdc_ini = "CAC" Then
            Query = Replace(Query, "CDC,CLI", "CDC INNER JOIN CLI ON CLICAC = CODCLI LEFT OUTER JOIN AFC ON DOCCAC = DOCAFC AND TIPCAC = TIPAFC AND NUMCAC = NUMAFC ")
        End If

        If Fic = "E" And (Empresa("AGROAZI") Or Glo_FrutasVerduras) And Cdc_ini = "CAC" And Cdc_fin = "CFC" And Par("CTRPESPRE") = "S" Then
            'no aparecen los pesados
            Query = "SELECT CDC.*,TOTCDC AS TOT, CLI.NOMCLI, CLI.CIFCLI, CLIFACCDC FROM CDC INNER JOIN CLI ON CLICDC = CLI.CODCLI " &
                "LEFT OUTER JOIN VI_A_NOPESADOS X ON CAC.DOCCAC = X.DOC_NOPESADOS AND CAC.TIPCAC = X.TIP_NOPESADOS AND CAC.NUMCAC = X.NUM_NOPESADOS " &
                "WHERE X.DOC_NOPESADOS IS NULL " & Cond_Adicional
        End If

        ' Same rebuild for CPC orders, using the CPC version of the not-weighed view.
        If Fic = "E" And (Empresa("AGROAZI") Or Glo_FrutasVerduras) And Cdc_ini = "CPC" And Par("CTRPESPRE") = "S" Then
            'no aparecen los pesados
            Query = "SELECT CDC.*,TOTCDC AS TOT, CLI.NOMCLI, CLI.CIFCLI, CLIFACCDC FROM CDC INNER JOIN CLI ON CDC.CLICDC = CLI.CODCLI " &
                "LEFT OUTER JOIN VI_A_NOPESADOS_CPC X ON CPC.DOCCPC = X.DOC_NOPESADOS AND CPC.TIPCPC = X.TIP_NOPESADOS AND CPC.NUMCPC = X.NUM_NOPESADOS " &
                "WHERE X.DOC_NOPESADOS IS NULL " & Cond_Adicional
        End If

        ' dentista. buscara por direccion enviar a
        If Empresa("ALABAU") And Cdc_ini = "CPC" Then
            ' Shows the delivery address description after the customer name. Only one of the two
            ' join rewrites matches, depending on whether the query uses an INNER JOIN or the
            ' comma list. The comma form gets its join conditions through the WHERE replacement.
            Query = Replace(Query, "CLI.NOMCLI", "RTRIM(CLI.NOMCLI) + ' ' + RTRIM(DIE.DESDIE) AS NOMCLI")
            Query = Replace(Query, "INNER JOIN CLI", "INNER JOIN DIE ON CLICDC = CLIDIE AND DIECDC = CODDIE INNER JOIN CLI")
            Query = Replace(Query, "CDC,CLI", "CDC,CLI,DIE")
            Query = Replace(Query, " WHERE ", " WHERE CDC.CLICDC = DIE.CLIDIE AND CDC.DIECDC = DIE.CODDIE AND ")
        End If

        ' From here, every filter is appended to both Query and Wsel_Imp so the printed selection
        ' matches the SQL. Only ClaCli and Clave_Fac change Query alone.
        Wsel_Imp = Cadena_Imp
        'sacan un rango
        En_Pantalla = True
        If Cdc_ini = "CAC" And Par("SERIEUNCAC") = "S" Then En_Pantalla = False
        If Empresa("CABANENC") Or Par("SERIEDOC") = "S" And En_Pantalla Then
            If TextoText("SERIEDOC") <> "" Then
                ' The comma list typed in SERIEDOC becomes pipe-separated alternatives for the SQL
                ' condition, while the report condition keeps the text as typed. Because this
                ' filter replaces the Doc_ini one, En_Pantalla is turned off.
                Query = Query & Construct(Replace(TextoText("SERIEDOC"), ",", "|"), "DOCCDC", "A", False)
                Wsel_Imp = Wsel_Imp & Construct(TextoText("SERIEDOC"), "{CDC.DOCCDC}", "A", True)
                En_Pantalla = False
            End If
        End If
        If Empresa("PIZZA") Then
            En_Pantalla = False
        End If
        'numeros
        If Not Nada(Num_ini) And Not Nada(Num_fin) Then
            ' Applied only when both ends are given. Equal ends give an "=" condition, and
            ' different ends give an "ini:fin" range.
            If Num_ini = Num_fin Then
                Query = Query & Construct("=" & Num_ini, "NUMCDC", "N", False)
                Wsel_Imp = Wsel_Imp & Construct("=" & Num_ini, "{CDC.NUMCDC}", "N", True)
            Else
                Query = Query & Construct(Num_ini & ":" & Num_fin, "NUMCDC", "N", False)
                Wsel_Imp = Wsel_Imp & Construct(Num_ini & ":" & Num_fin, "{CDC.NUMCDC}", "N", True)
            End If
        End If
        If En_Pantalla = True Then
            If Doc_ini = "TIC" Then
                ' Tickets use the two-letter prefix with a wildcard, "TI*", so every document code
                ' starting with TI is selected.
                Query = Query & Construct(Mid(Doc_ini, 1, 2) & "*", "DOCCDC", "A", False)
                Wsel_Imp = Wsel_Imp & Construct(Mid(Doc_ini, 1, 2) & "*", "{CDC.DOCCDC}", "A", True)
            Else
                If Doc_ini = "PED" Then
                    ' PED widens to several order codes. The profile lines reassign the whole
                    ' list, so the last matching profile wins. Doc_ini keeps the widened value for
                    ' the rest of the method.
                    Doc_ini = "PED|PEW|PEA"
                    If Empresa("FRGARCIA") Then Doc_ini = "PED|PEW|PEV"     'Pedidos Vacaciones
                    If Empresa("CELDA") Or Empresa("PROFESA") Then Doc_ini = "PED|PEW|PEX|PEH" 'se añade el canal web
                End If
                Query = Query & Construct(Doc_ini, "DOCCDC", "A", False)
                Wsel_Imp = Wsel_Imp & Construct(Doc_ini, "{CDC.DOCCDC}", "A", True)
            End If
            ' Delivery notes on the sales side also exclude tickets, so TIC documents stay out of
            ' the ALB selection.
            If Doc_ini = "ALB" And Fic = "E" Then
                Query = Query & Construct("<>TIC", "DOCCDC", "A", False)
                Wsel_Imp = Wsel_Imp & Construct("<>TIC", "{CDC.DOCCDC}", "A", True)
            End If
        End If
        If Cadena(TextoText("TXTINI")) <> "" Then
            Query = Query & Construct(TextoText("TXTINI"), "TXTCDC", "A", False)
            Wsel_Imp = Wsel_Imp & Construct(TextoText("TXTINI"), "{CDC.TXTCDC}", "A", True)
        End If
        'copias de pedidos
        If Not Nada(Tip_ini) Then
            Query = Query & Construct(Tip_ini, "TIPCDC", "A", False)
            Wsel_Imp = Wsel_Imp & Construct(Tip_ini, "{CDC.TIPCDC}", "A", True)
        End If
        If Not Nada(Cli_ini) And Not Nada(Cli_fin) Then
            Query = Query & Construct(Cli_ini & ":" & Cli_fin, "CLICDC", "N", False)
            Wsel_Imp = Wsel_Imp & Construct(Cli_ini & ":" & Cli_fin, "{CDC.CLICDC}", "N", True)
        End If
        ' Clientes is a comma list of customer codes turned into pipe alternatives, and it is
        ' applied on top of the Cli_ini to Cli_fin range.
        If Not Nada(Clientes) Then
            Query = Query & Construct(Replace(Clientes, ",", "|"), "CLICDC", "N", False)
            Wsel_Imp = Wsel_Imp & Construct(Replace(Clientes, ",", "|"), "{CDC.CLICDC}", "N", True)
        End If
        If Not Nada(Env_Ini) And Not Nada(Env_Fin) Then
            Query = Query & Construct(Env_Ini & ":" & Env_Fin, "ENVCDC", "A", False)
            Wsel_Imp = Wsel_Imp & Construct(Env_Ini & ":" & Env_Fin, "{CDC.ENVCDC}", "A", True)
        End If
        If Not Nada(Die_ini) And Not Nada(Die_fin) Then
            Query = Query & Construct(Die_ini & ":" & Die_fin, "DIECDC", "N", False)
            Wsel_Imp = Wsel_Imp & Construct(Die_ini & ":" & Die_fin, "{CDC.DIECDC}", "N", True)
        End If
        If Not Nada(Fec_ini) And Not Nada(Fec_fin) Then
            Query = Query & Construct(Fec_ini & ":" & Fec_fin, "FECCDC", "F", False)
            Wsel_Imp = Wsel_Imp & Construct(Fec_ini & ":" & Fec_fin, "{CDC.FECCDC}", "F", True)
        End If

        If Not Nada(TextoFepre) And Not Nada(TextoFefin) Then
            ' Before filtering on FEE, every non-X row of the real table with no FEE value gets
            ' FEE set to its FEC date, one UPDATE per row. Without this, those rows would fall
            ' outside the date range.
            Ds = Sel(Replace("SELECT DOCCDC,TIPCDC,NUMCDC FROM CDC WHERE FEECDC IS NULL AND ESTCDC <> 'X'", "CDC", Cdc_ini))
            For Each Dr In Ds.Tables(0).Rows
                Sql(Replace("UPDATE CDC SET FEECDC = FECCDC WHERE DOCCDC = '" & Dr.Item("DOC" & Cdc_ini) & "' AND TIPCDC = '" & Dr.Item("TIP" & Cdc_ini) &
                                "' AND NUMCDC = " & Dr.Item("NUM" & Cdc_ini), "CDC", Cdc_ini))
            Next
            Query = Query & Construct(TextoFepre & ":" & TextoFefin, "FEECDC", "F", False)
            Wsel_Imp = Wsel_Imp & Construct(TextoFepre & ":" & TextoFefin, "{CDC.FEECDC}", "F", True)
        End If
        ' Unlike the other numeric ranges, the amount range applies when either end is given; both
        ' ends pass through Valor_00 first.
        If Not Nada(ImpIni, True) Or Not Nada(ImpFin, True) Then
            Query = Query & Construct(Valor_00(ImpIni) & ":" & Valor_00(ImpFin), "TOTCDC", "N", False)
            Wsel_Imp = Wsel_Imp & Construct(Valor_00(ImpIni) & ":" & Valor_00(ImpFin), "{CDC.TOTCDC}", "N", True)
        End If
        If Not Nada(Fpa_ini) And Not Nada(Fpa_fin) Then
            Query = Query & Construct(Fpa_ini & ":" & Fpa_fin, "FPACDC", "N", False)
            Wsel_Imp = Wsel_Imp & Construct(Fpa_ini & ":" & Fpa_fin, "{CDC.FPACDC}", "N", True)
        End If
        If Not Nada(TextoOpeini) And Not Nada(TextoOpefin) Then
            Query = Query & Construct(TextoOpeini & ":" & TextoOpefin, "OPECDC", "N", False)
            Wsel_Imp = Wsel_Imp & Construct(TextoOpeini & ":" & TextoOpefin, "{CDC.OPECDC}", "N", True)
        End If
        If Not Nada(Age_ini) And Not Nada(Age_fin) Then
            Query = Query & Construct(Age_ini & ":" & Age_fin, "AGECDC", "N", False)
            Wsel_Imp = Wsel_Imp & Construct(Age_ini & ":" & Age_fin, "{CDC.AGECDC}", "N", True)
        End If
        'si alguno de los 2 campos tiene informacion
        If Not Nada(Nre_ini) Or Not Nada(Nre_fin) Then
            Query = Query & Construct(Nre_ini & ":" & Nre_fin, "NRECDC", "A", False)
            Wsel_Imp = Wsel_Imp & Construct(Nre_ini & ":" & Nre_fin, "{CDC.NRECDC}", "A", True)
        End If
        If Not Nada(Sre_ini) Or Not Nada(Sre_fin) Then
            Query = Query & Construct(Sre_ini & ":" & Sre_fin, "SRECDC", "A", False)
            Wsel_Imp = Wsel_Imp & Construct(Sre_ini & ":" & Sre_fin, "{CDC.SRECDC}", "A", True)
        End If
        If Not Nada(Serie) Then
            ' "b" selects documents with an empty series. Any other value is turned into a
            ' condition by Condicion_Pipes.
            If Serie = "b" Then
                Query = Query & " AND SERCDC = ''"
                Wsel_Imp = Wsel_Imp & " and {CDC.SERCDC} = ''"
            Else
                Query = Query & Construct(Condicion_Pipes(Serie), "SERCDC", "A", False)
                Wsel_Imp = Wsel_Imp & Construct(Condicion_Pipes(Serie), "{CDC.SERCDC}", "A", True)
            End If
        End If
        ' The customer class filters the SQL only and does not appear in the printed selection. It
        ' is skipped for this profile.
        If Not Nada(ClaCli) AndAlso (Not Empresa("OLIVER")) Then
            Query = Query & Construct(ClaCli, "CLACLI", "A", False)
        End If

        If Not Nada(Estados_fpa) Then
            ' Each character of Estados_fpa is one allowed ESTFPA value. For example, "AB" adds
            ' EXISTS (... AND (ESTFPA = 'A' OR ESTFPA = 'B')) and a matching OR group in Wsel_Imp.
            Query = Query & " AND EXISTS (SELECT * FROM FPA WHERE CODFPA = FPACDC AND (ESTFPA = '" & Replace(Mid(Estados_fpa, 1, 1), "'", "''") & "'"
            Wsel_Imp = Wsel_Imp & " AND (" & Quita_and(Construct("'" + Mid(Estados_fpa, 1, 1) + "'", "{CDC.ESTFPA}", "A", True))
            For I = 2 To Len(Estados_fpa)
                Query = Query & " OR ESTFPA = '" & Replace(Mid(Estados_fpa, I, 1), "'", "''") & "'"
                Wsel_Imp = Wsel_Imp & " OR " & Quita_and(Construct("'" + Mid(Estados_fpa, I, 1) + "'", "{CDC.ESTFPA}", "A", True))
            Next
            Query = Query & ")) "
            Wsel_Imp = Wsel_Imp & ")"
        End If

        ' Invoice keys are given as a comma list and become pipe alternatives on FACCLI. Like
        ' ClaCli, they are not printed.
        If Not Nada(Clave_Fac) Then
            Query = Query & Construct(Replace(Clave_Fac, ",", "|"), "FACCLI", "A", False)
        End If

        ' For linking mode U, the ORDER BY decides how documents group into target documents.
        ' Articulos, when configured, puts the parameter-defined columns in front.
        If Tipo_Enlace = "U" Then
            ' Parsed as (profile Or (ticket And TICRUPDIA = S)) AndAlso an empty ORDENENL. This
            ' branch gives date-based grouping and ignores Articulos.
            If (Empresa("PIZZA") Or Doc_ini = "TIC" And Par("TICRUPDIA") = "S") AndAlso Par("ORDENENL") = "" Then
                Query = Query & " ORDER BY TIPCDC, SERCDC, FECCDC, AGECDC, FPACDC, CLICDC, DIECDC, NUMCDC"
                If Empresa("MAEZTU") And Cdc_ini = "CAC" Then
                    Query = Replace(Query, "DIECDC,", "DIECDC, RZSAFC, CIFAFC,")
                End If
            ElseIf Forma_Enlace = "SRE" Then
                ' SRE grouping puts the SRE field right after the type, ahead of the customer.
                Query = Query & " ORDER BY TIPCDC, SRECDC, CLICDC, " & Articulos & "AGECDC, FPACDC, DCOCDC, DPPCDC, DESCDC"
            ElseIf Forma_Enlace = "DIR" Then
                ' DIR grouping starts with customer and delivery address. ENLCLIORD F adds the
                ' date before the number.
                If Fic = "E" And Par("ENLCLIORD") = "F" Then
                    Query = Query & " ORDER BY CLICDC, DIECDC, TIPCDC, SERCDC, " & Articulos & "AGECDC, FPACDC, DCOCDC, DPPCDC, DESCDC, FECCDC, NUMCDC"
                Else
                    Query = Query & " ORDER BY CLICDC, DIECDC, TIPCDC, SERCDC, " & Articulos & "AGECDC, FPACDC, DCOCDC, DPPCDC, DESCDC, NUMCDC"
                End If
            Else
                If Fic = "E" And Par("ENLCLIORD") = "F" Then
                    Query = Query & " ORDER BY " & Articulos & "CLICDC, TIPCDC, SERCDC, FPACDC, AGECDC, DCOCDC, DPPCDC, DESCDC, FECCDC, DIECDC, NUMCDC"
                Else
                    ' Purchase side with ORDENENLP set: the configured columns alone form the
                    ' ORDER BY. For example, "CLICDC,FECCDC," becomes "CLICDC,FECCDC".
                    If Fic = "R" Then
                        If Articulos <> "" Then
                            Articulos = Mid(Articulos, 1, Len(Articulos) - 1)
                            Query = Query & " ORDER BY " & Articulos
                        Else
                            Query = Query & " ORDER BY " & Articulos & "CLICDC, TIPCDC, SERCDC, FPACDC, AGECDC, DCOCDC, DPPCDC, DESCDC, DIECDC, FECCDC, NUMCDC"
                        End If
                    Else
                        If Articulos <> "" Then
                            ' When linking into CFC, customer, type and series are put in front
                            ' unless the configuration already names the customer column, either
                            ' as CLICDC or under the real table name.
                            If Cdc_fin = "CFC" And InStr(Articulos, "CLICDC") = 0 And InStr(Articulos, "CLI" & Cdc_ini) = 0 Then Articulos = "CLICDC,TIPCDC,SERCDC," & Articulos
                            Articulos = Mid(Articulos, 1, Len(Articulos) - 1)
                            Query = Query & " ORDER BY " & Articulos
                        Else
                            Query = Query & " ORDER BY CLICDC, TIPCDC, SERCDC, FPACDC, AGECDC, DCOCDC, DPPCDC, DESCDC, DIECDC, NUMCDC"
                        End If
                        'vamos juntándolo tol, porque te, si hay varios del mismo cliente y serie y letra de diferentes tiendas
                        If SqlServer And Cdc_fin = "CFC" And Not Empresa("AGROAZI") And Not (Glo_FrutasVerduras And Not Empresa("HERBASAN") And Not Empresa("FRGARCIA")) And Not Empresa("SUALFONT") _
                       And Not Empresa("DIGITEC") And Not Empresa("OLIVAS") And Not Empresa("MAEZTU") And Not Empresa("RIEGOS01") And Not Empresa("MORAMART") Then
                            ' Replaces every CLICDC in the query, including the join and the
                            ' customer filters. Documents then group and compare by the invoice-to
                            ' customer when one is set. The prompt defaults to No, and any answer
                            ' other than Yes applies the replacement.
                            If Cdc_fin = "CFC" And Empresa("IVRE") Then
                                If vbYes <> MsgBox("¿Desea buscar y filtrar documentos por cliente final?", MsgBoxStyle.DefaultButton2 Or MsgBoxStyle.YesNo) Then
                                    Query = Replace(Query, "CLICDC", "CASE ISNULL(CLIFACCDC,0) WHEN 0 THEN CLICDC ELSE CLIFACCDC END")
                                End If
                            Else
                                Query = Replace(Query, "CLICDC", "CASE ISNULL(CLIFACCDC,0) WHEN 0 THEN CLICDC ELSE CLIFACCDC END")
                            End If
                        End If
                    End If

                End If

                ' In the other SQL Server sales cases, only an ORDER BY that starts with CLICDC is
                ' rewritten, so the filters keep using CLICDC. These two profiles add CLICDC as a
                ' second key so their ordering still separates the original customers.
                If SqlServer And Fic = "E" AndAlso Not (SqlServer And Cdc_fin = "CFC" And Not Empresa("AGROAZI") And Not Glo_FrutasVerduras And Not Empresa("SUALFONT") _
                       And Not Empresa("DIGITEC") And Not Empresa("OLIVAS") And Not Empresa("MAEZTU")) Then
                    If Empresa("MAEZTU") Or Empresa("IVRE") Then
                        Query = Replace(Query, "BY CLICDC", "BY CASE ISNULL(CLIFACCDC,0) WHEN 0 THEN CLICDC ELSE CLIFACCDC END, CLICDC")
                    Else
                        Query = Replace(Query, "BY CLICDC", "BY CASE ISNULL(CLIFACCDC,0) WHEN 0 THEN CLICDC ELSE CLIFACCDC END")
                    End If
                End If
            End If
        Else
            ' Outside mode U, an ORDER BY is added only for a range of several numbers. It uses
            ' type, series, then the configured columns, and adds FECCDC,NUMCDC or NUMCDC when
            ' those names are not already in the query text.
            If Num_ini <> Num_fin Then
                If (Fic = "E" And Par("ENLCLIORD") = "F") Or (Fic = "R" And Par("ENLPROORD") = "F") Then
                    Query = Query & " ORDER BY TIPCDC, SERCDC, " & Articulos
                    If InStr(Query, "FECCDC") = 0 And InStr(Query, "NUMCDC") = 0 Then Query = Query & "FECCDC,NUMCDC"
                Else
                    Query = Query & " ORDER BY TIPCDC, SERCDC," & Articulos
                    If InStr(Query, "NUMCDC") = 0 Then Query = Query & "NUMCDC"
                End If
                Query = Cadena(Query)
                ' Removes the comma left by Articulos when nothing followed it. For example,
                ' "ORDER BY TIPCDC, SERCDC,CLICDC," ends as "...,CLICDC".
                If Mid(Query, Len(Query), 1) = "," Then
                    Query = Mid(Query, 1, Len(Query) - 1)
                End If
            End If
        End If

        ' For example, with Cdc_ini CPC, NUMCDC becomes NUMCPC and FROM CDC becomes FROM CPC. The
        ' article and family subqueries are added only after this, so the Fic_det prefix "CDC"
        ' inside them is not renamed.
        Query = Replace(Query, "CDC", Cdc_ini)
        Wsel_Imp = Replace(Wsel_Imp, "CDC", Cdc_ini)
        If Fic = "R" Then
            Query = Replace(Query, "CLI", "PRO")
            Wsel_Imp = Replace(Wsel_Imp, "CLI", "PRO")
        End If

        'articulos y familias
        If (ArtIni <> "" Or ArtFin <> "" Or FamIni <> "" Or FamFin <> "") And InStr(Query, "ORDER BY") = 0 Then Query = Query & " ORDER BY NUM" & Cdc_ini
        If ArtIni <> "" Or ArtFin <> "" Then
            Query = Replace(Query, "ORDER BY", " AND NUM" & Cdc_ini & " IN (SELECT DISTINCT " & Fic_det & Seleccion_Ini & " FROM " & Seleccion_Ini & " WHERE " & Quita_and(Construct(ArtIni & ":" & ArtFin, "COD" & Seleccion_Ini, "A", False)) & ") ORDER BY ")
        End If
        If FamIni <> "" Or FamFin <> "" Then
            ' Family filtering goes through ART: it selects detail lines whose article code
            ' belongs to a family in the FAMART range.
            Query = Replace(Query, "ORDER BY", " AND NUM" & Cdc_ini & " IN (SELECT DISTINCT " & Fic_det & Seleccion_Ini & " FROM " & Seleccion_Ini & " WHERE COD" & Seleccion_Ini & " IN (SELECT CODART FROM ART WHERE " & Quita_and(Construct(FamIni & ":" & FamFin, "FAMART", "N", False)) & ") ) ORDER BY ")
        End If

        DsIni = Sel(Query)

        ' An empty CPC result under the weight-control setups means the order is not ready. On the
        ' label screens, the button is cancelled through Cancela_Bot and Cancelando_Boton.
        ' Elsewhere, a message box is shown unless the method is running as a task.
        If Fic = "E" And (Empresa("AGROAZI") Or Glo_FrutasVerduras) And Cdc_ini = "CPC" And Not Empresa("XEMO137") AndAlso DsIni.Tables(0).Rows.Count = 0 Then
            '2021-01-18-10:50H Este control está en comprobar cuenta albaran, ya que si vuelve vacio es que no pesado, no confirmado bultos o precios 0
            '                  este control no debe ejecutarlo si enlaza un pedido desde una etiqueta ya que no comprueba si la etiqueta es buena o no.
            If Pantalla = "U-ETI-CPC" Or Pantalla = "U-ETI-CPC2" Then
                Abre_Pantalla("U-MENSTAC", "(FUN-ASIGNACION=TITULO|NO SE GENERARÁ EL DOCUMENTO)" & _
                                           "(FUN-ASIGNACION=MENSAJE|PEDIDO INCORRECTO o NO PESADO o BULTOS POR CONFIRMAR)", True, True)
                Cancela_Bot = True
                Cancelando_Boton = True
            Else
                If Not Ejecutando_Tarea Then
                    MsgBox("AVISO: PEDIDO INCORRECTO o NO PESADO o BULTOS POR CONFIRMAR")
                End If
            End If
        End If
        '29-09-2020
        'vamos a sacar mensaje de si no se genera la etiqueta porque no se ha acabado de mover la cinta
        If Fic = "E" And Empresa("FRGARCIA") And Cdc_ini = "CPC" AndAlso DsIni.Tables(0).Rows.Count <> 0 Then
            ' Only the first selected order is checked for boxes still open on the conveyor. When
            ' there are any, the query is rerun with "1=0", which keeps the columns but returns no
            ' rows, and the button is cancelled.
            Ds = Sel("SELECT CODCINCAJ FROM CINCAJ WHERE PEDCINCAJ = " & DsIni.Tables(0).Rows(0)("NUMCPC") & " AND ESTCINCAJ <> 'X'")
            If Ds.Tables(0).Rows.Count > 0 Then
                DsIni = Sel(Replace(Query, " WHERE ", " WHERE 1=0 AND "))
                Abre_Pantalla("U-MENSTAC", "(FUN-ASIGNACION=TITULO|NO SE GENERARÁ EL DOCUMENTO)" & _
                                           "(FUN-ASIGNACION=MENSAJE|Hay cajas en la cinta que no han salido todavía. No se puede hacer el albarán)", True, True)
                Cancela_Bot = True
                Cancelando_Boton = True
            End If
        End If
        If DsIni.Tables.Count = 0 Then Exit Sub
        ' When several documents are selected, the text between FROM and ORDER BY is reused to
        ' count distinct delivery addresses. For example, "SELECT ... FROM CPC ... WHERE ... ORDER
        ' BY ..." becomes "SELECT DISTINCT (DIECPC) FROM CPC ... WHERE ...". The check is skipped
        ' when there is no ORDER BY after FROM.
        If Fic = "E" And Par("ENLAVIDIE") = "S" Then
            If DsIni.Tables(0).Rows.Count > 1 Then
                'max se recoge el comando from
                I = InStr(Query, "FROM")
                If I > 0 Then
                    F = InStr(Query, "ORDER BY")
                    If F > I Then
                        Query = "SELECT DISTINCT (DIE" & Cdc_ini & ") " & Mid(Query, I, F - I)
                        Ds = Sel(Query)
                        If Ds.Tables(0).Rows.Count > 1 Then MsgBox("*** AVISO *** Existen " & Ds.Tables(0).Rows.Count & " diferentes direcciones de envío en los documentos seleccionados", MsgBoxStyle.Information)
                    End If
                End If
            End If
        End If

        ' Messages are shown only on screens that have this text field and both buttons.
        ' Check_Bloqueados_Enlace may remove rows from DsIni, and the method stops when none are
        ' left.
        If Existe_Texto("GENDOC1") And Existe_Boton("ACEPTAR") And Existe_Boton("HER-SAL") Then Muestra_Mensaje = True Else Muestra_Mensaje = False
        If Check_Blq = True Then
            Check_Bloqueados_Enlace(Cdc_ini, Tip_ini, Muestra_Mensaje, DsIni)
            If DsIni.Tables(0).Rows.Count = 0 Then Exit Sub ' no hay docs para generar
        End If

        ' In manual mode (M), every row starts unselected (N) so the user picks them. In any other
        ' mode, every row starts selected (S).
        dc_adp = New DataColumn
        dc_adp.DataType = System.Type.GetType("System.String")
        dc_adp.ColumnName = "SEL"
        If Man_Aut = "M" Then
            dc_adp.DefaultValue = "N"
        Else
            dc_adp.DefaultValue = "S"
        End If

        DsIni.Tables(0).Columns.Add(dc_adp)

        Cam_Ped_Fpa = False
        ' DATOS collects a per-row info text from the checks below. It starts empty so each piece
        ' can be appended.
        dc_adp = New DataColumn
        dc_adp.DataType = System.Type.GetType("System.String")
        dc_adp.ColumnName = "DATOS"
        dc_adp.DefaultValue = ""
        DsIni.Tables(0).Columns.Add(dc_adp)
        ' The loop runs over the array returned by Select(), so removing the current row from the
        ' table does not break the enumeration.
        For Each Dr In DsIni.Tables(0).Select()
            If Fic = "E" Then
                If Cdc_ini = "CPC" Then
                    If Glo_FrutasVerduras Then
                        ' With CTRPESPRE S, an order is blocked when a weighable line lacks a
                        ' weight, price or total. Packaging, lines flagged not-weighable, 100%
                        ' discount and store 3 are excluded. Customers 200000 to 299999 of this
                        ' profile skip this first check.
                        If Par("CTRPESPRE") = "S" Then
                            Peso = ""
                            If Not (Empresa("HERBASAN") AndAlso (dr("CLICPC") >= 200000 And dr("CLICPC") <= 299999)) Then
                                Query = "SELECT LINDPC, CODDPC, DESDPC, PREDPC, DT1DPC, TOTDPC FROM DPC LEFT OUTER JOIN ENVA ON CODDPC = CODENVA WHERE CODENVA IS NULL AND ISNULL(A_PESOKDPC,'S') = 'S' " & _
                                    "AND ISNULL(TEXDPC,'') <> 'ENVASE' AND DT1DPC <> 100 AND ALMDPC <> 3 AND " & _
                                    "                        (    (KOUDPC = 'K' AND ((ISNULL(PESDPC,0) = 0 OR ISNULL(A_PESNDPC,0) = 0) OR (PREDPC = 0 OR TOTDPC = 0))) OR " & _
                                    "                             (KOUDPC = 'U' AND CANDPC <> 0 AND (PREDPC = 0 OR TOTDPC = 0)) ) AND DOCDPC = '" & dr("DOCCPC") & "' AND TIPDPC = '" & dr("TIPCPC") & "' AND CDCDPC = " & dr("NUMCPC")
                                DsNue = Sel(Query)
                                If DsNue.Tables(0).Rows.Count > 0 Then
                                    For Each DC In DsNue.Tables(0).Rows
                                        Mensaje = True
                                        ' A line that has a price and is not fully discounted is
                                        ' let through when a DPCPREP preparation record exists for
                                        ' it.
                                        If DC.Item("PREDPC") <> 0 And DC.Item("DT1DPC") <> 100 Then
                                            Query = "SELECT TOP 1 LLLDPCPREP FROM DPCPREP WHERE DOCDPCPREP = '" & dr("DOCCPC") & "' AND TIPDPCPREP = '" & dr("TIPCPC") & "' AND NUMDPCPREP = " & dr("NUMCPC") & " AND LLLDPCPREP = " & DC("LINDPC")
                                            Ds = Sel(Query)
                                            If Ds.Tables(0).Rows.Count > 0 Then
                                                Mensaje = False 'tiene preparación
                                            End If
                                        End If
                                        If Mensaje = True Then
                                            If Peso = "" Then
                                                Peso = "# " & dr("NUMCPC") & " Artículos que no tienen correcto su peso o precio #" & vbCrLf & vbCrLf
                                            End If
                                            Peso += DC("CODDPC") & "-" & DC("DESDPC") & vbCrLf
                                        End If
                                    Next
                                    ' Any reported line makes Peso longer than one character. The
                                    ' order is then removed from the selection and the loop moves
                                    ' to the next row.
                                    If Len(Peso) > 1 Then
                                        Peso += vbCrLf & "***** NO SE PERMITE EL ENLACE *****"
                                        MsgBox(Peso)
                                        DsIni.Tables(0).Rows.Remove(dr)
                                        Continue For
                                    End If
                                End If
                            End If
                            ' Second check under CTRPESPRE S: any line whose preparation records
                            ' carry a negative weight blocks the order, with no exemption.
                            Query = "SELECT LINDPC, CODDPC, DESDPC, PREDPC, DT1DPC, TOTDPC FROM DPC INNER JOIN DPCPREP ON DOCDPC = DOCDPCPREP AND TIPDPC = TIPDPCPREP AND CDCDPC = NUMDPCPREP AND LINDPC = LLLDPCPREP AND PESDPCPREP < 0  " & _
                                    "AND DOCDPC = '" & dr("DOCCPC") & "' AND TIPDPC = '" & dr("TIPCPC") & "' AND CDCDPC = " & dr("NUMCPC")
                            DsNue = Sel(Query)
                            If DsNue.Tables(0).Rows.Count > 0 Then
                                For Each DC In DsNue.Tables(0).Rows
                                    Mensaje = True
                                    'ya no tiene preparación
                                    If Mensaje = True Then
                                        If Peso = "" Then
                                            Peso = "# Artículos que no tienen correcto su peso o precio #" & vbCrLf & vbCrLf
                                        End If
                                        Peso = Peso & DC("CODDPC") & "-" & DC("DESDPC") & vbCrLf
                                    End If
                                Next
                                If Len(Peso) > 1 Then
                                    Peso += vbCrLf & "***** NO SE PERMITE EL ENLACE *****"
                                    MsgBox(Peso)
                                    DsIni.Tables(0).Rows.Remove(dr)
                                    Continue For
                                End If
                            End If

                        End If
                        ' With CTRPESPRE A, the same weight and price test runs but only warns;
                        ' the order stays selected. Here, K lines are tested on PESDPC alone.
                        If Par("CTRPESPRE") = "A" Then
                            Peso = ""
                            Query = "SELECT LINDPC, CODDPC, DESDPC, PREDPC, DT1DPC, TOTDPC FROM DPC LEFT OUTER JOIN ENVA ON CODDPC = CODENVA WHERE CODENVA IS NULL AND ISNULL(A_PESOKDPC,'S') = 'S' " & _
                                    "AND ISNULL(TEXDPC,'') <> 'ENVASE' AND DT1DPC <> 100 AND ALMDPC <> 3 AND " & _
                                    "                        (    (KOUDPC = 'K' AND ( (ISNULL(PESDPC,0) = 0) OR (PREDPC = 0 OR TOTDPC = 0))) OR " & _
                                    "                             (KOUDPC = 'U' AND CANDPC <> 0 AND (PREDPC = 0 OR TOTDPC = 0)) ) AND DOCDPC = '" & dr("DOCCPC") & "' AND TIPDPC = '" & dr("TIPCPC") & "' AND CDCDPC = " & dr("NUMCPC")
                            DsNue = Sel(Query)
                            If DsNue.Tables(0).Rows.Count > 0 Then
                                For Each DC In DsNue.Tables(0).Rows
                                    Mensaje = True
                                    If DC.Item("PREDPC") <> 0 And DC.Item("DT1DPC") <> 100 Then
                                        Query = "SELECT TOP 1 LLLDPCPREP FROM DPCPREP WHERE DOCDPCPREP = '" & dr("DOCCPC") & "' AND TIPDPCPREP = '" & dr("TIPCPC") & "' AND NUMDPCPREP = " & dr("NUMCPC") & " AND LLLDPCPREP = " & DC("LINDPC")
                                        Ds = Sel(Query)
                                        If Ds.Tables(0).Rows.Count > 0 Then
                                            Mensaje = False 'tiene preparación
                                        End If
                                    End If
                                    If Mensaje = True Then
                                        If Peso = "" Then
                                            Peso = "# " & dr("NUMCPC") & " Artículos que no tienen correcto su peso o precio #" & vbCrLf & vbCrLf
                                        End If
                                        Peso += DC("CODDPC") & "-" & DC("DESDPC") & vbCrLf
                                    End If
                                Next
                                If Len(Peso) > 1 Then
                                    Peso += vbCrLf & "***** AVISO IMPORTANTE *****"
                                    MsgBox(Peso)
                                End If
                            End If
                        End If
                    End If
                    ' An order with a location cannot be linked when a CAC delivery note of the
                    ' same date already uses that location. The conveyor screen U-CINTA is exempt
                    ' from this check.
                    If Pantalla <> "U-CINTA" AndAlso Not Nada(dr("UBICPC"), True) Then
                        Query = "SELECT FECCAC, NUMCAC, UBICAC FROM CAC WHERE FECCAC = '" & dr("FECCPC") & "' AND UBICAC = " & dr("UBICPC")
                        DsNue = Sel(Query)
                        If DsNue.Tables(0).Rows.Count > 0 Then
                            MsgBox("AVISO: No puede enlazar el pedido porque existe el albarán " & vbCrLf &
                                    DsNue.Tables(0).Rows(0).Item("NUMCAC") & " de fecha " & DsNue.Tables(0).Rows(0).Item("FECCAC") & " en la ubicación " & DsNue.Tables(0).Rows(0).Item("UBICAC") & vbCrLf &
                                    "Debe borrar el albarán para poder servir el pedido" & vbCrLf &
                                    "Compruebe pesos del pedido después de borrar el albarán de ubicación " & dr("UBICPC"))
                            DsIni.Tables(0).Rows.Remove(dr)
                            Continue For
                        End If
                    End If
                End If
                If SqlServer Then
                    ' The invoice-to customer is shown only on SQL Server, where the query also
                    ' orders by it.
                    If Not Nada(dr("CLIFAC" & Cdc_ini), True) Then dr("DATOS") = dr("DATOS") & " Facturar a " & dr("CLIFAC" & Cdc_ini)
                End If
                If Par("PABCLI") = "S" Or Par("PABENVIS") = "S" Then
                    ' The percentage PAB field is formatted with mk_edit "2" and followed by a
                    ' percent sign and spaces.
                    dr("DATOS") = dr("DATOS") & mk_edit("2", Valor_00(dr("PAB" & Cdc_ini)), True) & "%" & "   "
                End If

                '14-04-2016
                'te ha indicado que saque las avisos de los pedidos también en el travletVi a los grupos CELDA, PROFESA y CHC
                If Empresa("CELDA") Or Empresa("PROFESA") Or Empresa("CCH") Then
                    ' Only the first 10 characters of the notice are added, after "A:".
                    If Not Nada(dr("AVI" & Cdc_ini), False) Then
                        dr("DATOS") = dr("DATOS") & "A:" & Mid(dr("AVI" & Cdc_ini), 1, 10)
                    End If

                End If

                ' Documents for generic customers (tax id VARIOS) show the business name stored in
                ' AFC for that document.
                If Cadena(dr("CIFCLI")) = "VARIOS" Then
                    Cam_Ped_Fpa = True
                    Query = "SELECT RZSAFC FROM AFC WHERE DOCAFC = '" & dr("DOC" & Cdc_ini) & "' AND TIPAFC = '" & dr("TIP" & Cdc_ini) & "' AND NUMAFC = " & dr("NUM" & Cdc_ini)
                    Ds = Sel(Query)
                    If Ds.Tables(0).Rows.Count > 0 Then
                        dr("DATOS") = dr("DATOS") & Ds.Tables(0).Rows(0).Item("RZSAFC") & "   "
                    End If
                End If
                dr("DATOS") = dr("DATOS") & " Est.: " & dr("EST" & Cdc_ini)
            End If
            ' For tickets on the sales side, the amounts still unpaid in CAR (summed through
            ' FN_FAL) are added to DATOS when the sum is not zero.
            If Mid(dr("DOC" & Cdc_ini), 1, 2) = "TI" And Fic = "E" And Not Empresa("AZATIEN") Then
                '04/05/2016
                'vamos úndicar lo que le falta por cobrar 
                '62 euros primero vamos a probar a sacar los cobros, luego si queremos sacar todo el fpa
                Query = "SELECT SUM(DBO.FN_FAL(IMPCAR,PAGCAR,SGACAR,GASCAR)) FROM CAR WHERE DOCCAR = '" & dr("DOC" & Cdc_ini) & "' AND TIPCAR = '" & dr("TIP" & Cdc_ini) & "' AND CDCCAR = " & dr("NUM" & Cdc_ini)


                Ds = Sel(Query)
                If Valor(Ds.Tables(0).Rows(0).Item(0)) <> 0 Then
                    dr("DATOS") = dr("DATOS") & "### Pendiente " & mk_edit("1", Ds.Tables(0).Rows(0).Item(0), False) & "€ ###"
                End If
            End If
            If Fic = "R" Then
                ' Purchase rows show the BAI field of the header formatted with mk_edit "1".
                dr("DATOS") = dr("DATOS") & " BI: " & mk_edit("1", dr("BAI" & Cdc_ini), False)
            End If
        Next
    End Sub

End Class
