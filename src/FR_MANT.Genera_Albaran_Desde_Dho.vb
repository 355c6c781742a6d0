' Turns DHO rows that no CAC document has claimed yet (NUMCACDHO = 0) and that fall inside the
' given filter ranges into ALB documents. It builds one CAC header for each distinct pair of
' client and DIEDHO value. Each header gets DAC lines made from grouped DHO rows. Afterwards the
' source DHO rows are stamped with the header's number so later runs skip them. The order matters:
' the header is saved first, then the lines, then the DHO stamping and the totals update. The
' first and last numbers issued are kept across the loop for the closing message.
Partial Public Class FR_MANT
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Each start/end pair is joined as "ini:fin" and handed to Construct along with the column it
    ''' filters and a type letter (F, A or N).
    ''' </summary>
    Private Sub Genera_Albaran_Desde_Dho(FecIni As String, FecFin As String, CliIni As String, CliFin As String, CcoIni As String, CcoFin As String, FasIni As String, FasFin As String, DieIni As String, DieFin As String, PerIni As String, PerFin As String)
        Dim Ds_DHO As DataSet
        Dim Dr_CAC As DataRow
        Dim Dr_DAC As DataRow
        Dim Sql As String
        Dim Sql_Dho As String
        Dim Desde_Dho As String
        Dim Nul As Boolean
        Dim Mas As String
        Dim Ds_Ccobase As DataSet
        Dim Ds_DhoFacturado As DataSet
        Dim Dr_Dhofac As DataRow
        Dim Primer_Albaran As Integer
        Dim Ultimo_Albaran As Integer
        ' Both counters stay 0 until a header is numbered, so the final check treats 0/0 as
        ' "nothing generated".
        Primer_Albaran = 0 : Ultimo_Albaran = 0
        Dim Condicion_Dho As String
        Dim RecogidasCondicion_Dho As String
        Dim NumLin As Integer
        Dim Art As String
        Dim Ds_DhoAlbaran As DataSet
        Dim Dr_Die As DataRow
        Dim Precio_Tr, Dto1_Tr, Dto2_Tr, Dto3_Tr, Aux_Tr As Double
        Dim Aux_Bool As Boolean

        ' Desde_Dho is shared by three queries: the client grouping, the per-client line query and
        ' the query that re-reads the rows to stamp. Besides the ranges, it drops cost centres
        ' whose AOPCCO is 'P'.
        Desde_Dho = " FROM CHO INNER JOIN DHO ON NUMCHO = CHODHO " &
                    "INNER JOIN ART ON CODART = ARTDHO " &
                    "INNER JOIN CLI ON CLIDHO = CODCLI " &
                    "INNER JOIN CCO ON CCODHO = CODCCO " &
                    "WHERE " & Quita_and(Construct(FecIni & ":" & FecFin, "FECDHO", "F")) & Construct(CcoIni & ":" & CcoFin, "CCODHO", "A") & Construct(FasIni & ":" & FasFin, "FASDHO", "A") & Construct(CliIni & ":" & CliFin, "CLIDHO", "N") & Construct(DieIni & ":" & DieFin, "DIEDHO", "N") & Construct(PerIni & ":" & PerFin, "PERCHO", "A") & " AND ISNULL(AOPCCO,'') <> 'P' " &
                    "AND NUMCACDHO = 0 "
        ' Gives one row per client and DIEDHO pair, with a null DIEDHO turned into 0, and joins
        ' CLI so the client defaults arrive in the same row. For example, client 500 with rows at
        ' DIEDHO null and DIEDHO 3 gets two rows, and so two separate documents.
        Condicion_Dho = "SELECT CLI.*, DIEDHO FROM CLI INNER JOIN " &
                        "(SELECT DISTINCT CLIDHO AS CLIDHO, ISNULL(DIEDHO,0) AS DIEDHO " &
                        Desde_Dho &
                        ") X ON CLI.CODCLI = X.CLIDHO"

        Ds_DHO = Sel(Condicion_Dho)

        For Each Dr_Clientes As DataRow In Ds_DHO.Tables(0).Rows
            ' The reference stored in NRECAC is "DHO" plus both dates as yymmdd, with ",DIEDHO"
            ' appended only when it is nonzero.
            RecogidasCondicion_Dho = "DHO" & formato(FecIni, "yymmdd", 0) & ":" & formato(FecFin, "yymmdd", 0)
            If Dr_Clientes("DIEDHO") <> 0 Then
                RecogidasCondicion_Dho = RecogidasCondicion_Dho & "," & Dr_Clientes("DIEDHO")
            End If
            Rarena()

            ' The ISNULL comparison matches the 0 substituted in the grouping query, so rows with
            ' a null DIEDHO land in this client's DIEDHO = 0 document.
            Sql = Desde_Dho &
                  Construct(Dr_Clientes("CODCLI"), "CLIDHO", "N") &
                  " AND ISNULL(DIEDHO,0) = " & Dr_Clientes("DIEDHO")
            Sql_Dho = "SELECT DHO.* " & Sql
            ' Rows that share article, description, cost centre, phase and the manual price and
            ' discount fields become one group, with CANDHO summed. The MAX calls only let the
            ' per-article and per-client columns pass through the GROUP BY. Two rows of the same
            ' article at PREVDHO 10 become one group. If one is at PREVDHO 10 and the other at 12,
            ' they stay two groups.
            Dim Mas_Sql As String = "SELECT CLIDHO, DIEDHO, CCODHO, FASDHO, CPOCCO, ARTDHO, ISNULL(DESARTDHO,'') AS DESARTDHO, PREVDHO, DT1DHO, DT2DHO, DT3DHO, SUM(ISNULL(CANDHO,0)) AS CANTIDAD, MAX(FAMART) AS FAMART, MAX(PHORCCO) AS PHORCCO, MAX(PREDHO) AS PREDHO, MAX(PV1ART) AS PV1ART, MAX(PV2ART) AS PV2ART, MAX(PV3ART) AS PV3ART, MAX(PV4ART) AS PV4ART, MAX(PV5ART) AS PV5ART, MAX(PV6ART) AS PV6ART, MAX(IVAART) AS IVAART, MAX(UNCART) AS UNCART, MAX(DT1ART) AS DT1ART, MAX(IOFART) AS IOFART, MAX(FOFART) AS FOFART, MAX(TARCLI) AS TARCLI, MAX(TTACLI) AS TTACLI " & Sql & " GROUP BY CLIDHO, DIEDHO, CCODHO, FASDHO, CPOCCO, ARTDHO, ISNULL(DESARTDHO,''), PREVDHO, DT1DHO, DT2DHO, DT3DHO"
            Ds_DhoFacturado = Sel(Mas_Sql)
            If Ds_DhoFacturado.Tables(0).Rows.Count <> 0 Then

                Dr_CAC = New_row("CAC")
                Dr_CAC("DOCCAC") = "ALB"
                Mas = "0"
                ' For VERBENA, clients below 10001 get TIPCAC "1". The counter id and the series
                ' letter depend on both the company and the type.
                If Empresa("VERBENA") AndAlso Ds_DhoFacturado.Tables(0).Rows(0)("CLIDHO") < 10001 Then Mas = "1"
                If Mas = "0" Then
                    Dr_CAC("TIPCAC") = "0"
                    If Empresa("VERBENA") Then
                        Dr_CAC("NUMCAC") = Contador_Acu(Nul, "", "G", 1402)
                        Dr_CAC("SERCAC") = "B"
                    Else
                        Dr_CAC("NUMCAC") = Contador_Acu(Nul, "", "G", 2)
                    End If
                Else
                    Dr_CAC("TIPCAC") = "1"
                    If Empresa("VERBENA") Then
                        Dr_CAC("NUMCAC") = Contador_Acu(Nul, "", "G", 1404)
                        Dr_CAC("SERCAC") = "D"
                    Else
                        Dr_CAC("NUMCAC") = Contador_Acu(Nul, "", "G", 12)
                    End If
                End If
                If Primer_Albaran = 0 Then Primer_Albaran = Dr_CAC("NUMCAC")
                Ultimo_Albaran = Dr_CAC("NUMCAC")

                ' Every grouped row belongs to this client because of the filter built above, so
                ' row 0 is representative.
                Dr_CAC("CLICAC") = Ds_DhoFacturado.Tables(0).Rows(0)("CLIDHO")
                Dr_CAC("FPACAC") = Dr_Clientes("FPACLI")
                Dr_CAC("AGECAC") = Dr_Clientes("AGECLI")
                Dr_CAC("DCOCAC") = Dr_Clientes("DCOCLI")
                Dr_CAC("DPPCAC") = Dr_Clientes("DPPCLI")
                Dr_CAC("DESCAC") = Dr_Clientes("DESCLI")
                ' Type "1" documents are forced to no IVA and no REQ, whatever the client has.
                If Dr_CAC("TIPCAC") = "1" Then
                    Dr_CAC("IVACAC") = "N"
                    Dr_CAC("REQCAC") = "N"
                Else
                    Dr_CAC("IVACAC") = Dr_Clientes("IVACLI")
                    Dr_CAC("REQCAC") = Dr_Clientes("REQCLI")
                End If

                ' With CCODIR set to "S" and a nonzero numeric cost centre from the first grouped
                ' row, the address is DIEDHO or else the cost-centre code itself. A missing DIE
                ' row is created for the client and filled from CCO only when Get_Cco clears Nul.
                If Par("CCODIR") = "S" And IsNumeric(Ds_DhoFacturado.Tables(0).Rows(0)("CCODHO")) And Val(Ds_DhoFacturado.Tables(0).Rows(0)("CCODHO")) <> 0 Then
                    If Not (Nada(Ds_DhoFacturado.Tables(0).Rows(0)("DIEDHO"), True)) Then
                        Dr_CAC("DIECAC") = Ds_DhoFacturado.Tables(0).Rows(0)("DIEDHO")
                    Else
                        Dr_CAC("DIECAC") = Ds_DhoFacturado.Tables(0).Rows(0)("CCODHO")
                    End If
                    If Not Existe_Die(Dr_CAC("CLICAC"), Dr_CAC("DIECAC")) Then
                        Dr_Die = New_row("DIE")
                        Dr_Die("CLIDIE") = Dr_CAC("CLICAC")
                        Dr_Die("CODDIE") = Dr_CAC("DIECAC")
                        Ds_Ccobase = Get_Cco(Nul, Ds_DhoFacturado.Tables(0).Rows(0)("CCODHO"), "*")
                        If Not Nul Then
                            Dr_Die("CPEDIE") = Ds_Ccobase.Tables(0).Rows(0)("CPOCCO")
                            Dr_Die("POEDIE") = Ds_Ccobase.Tables(0).Rows(0)("POBCCO")
                            Dr_Die("PREDIE") = Ds_Ccobase.Tables(0).Rows(0)("PROCCO")
                            Dr_Die("DIEDIE") = Ds_Ccobase.Tables(0).Rows(0)("DIRCCO")
                            Dr_Die("TELDIE") = Ds_Ccobase.Tables(0).Rows(0)("TELCCO")
                            Dr_Die("TE1DIE") = Ds_Ccobase.Tables(0).Rows(0)("TE1CCO")
                            Dr_Die("TEXDIE") = Ds_Ccobase.Tables(0).Rows(0)("TEXCCO")
                            Dr_Die("EMADIE") = Ds_Ccobase.Tables(0).Rows(0)("EMACCO")
                            Dr_Die("PERDIE") = Ds_Ccobase.Tables(0).Rows(0)("PERCCO")
                        End If
                        QuitarNulos(Dr_Die, True, False)
                        Graba("DIE", Dr_Die)
                    End If
                Else
                    ' Without that cost-centre rule, the address is DIEDHO or else the client's
                    ' DIXCLI.
                    If Not Nada(Ds_DhoFacturado.Tables(0).Rows(0)("DIEDHO"), True) Then
                        Dr_CAC("DIECAC") = Ds_DhoFacturado.Tables(0).Rows(0)("DIEDHO")
                    Else
                        Dr_CAC("DIECAC") = Dr_Clientes("DIXCLI")
                    End If
                End If

                Dr_CAC("ESTCAC") = "P"
                ' The document is dated with the end of the range, not with the individual DHO
                ' dates.
                Dr_CAC("FECCAC") = FecFin
                Dr_CAC("HORCAC") = Hora()
                Dr_CAC("NRECAC") = RecogidasCondicion_Dho
                Dr_CAC("EMPCAC") = Glo_Usu
                QuitarNulos(Dr_CAC, True, False)
                ' The header is saved before the lines, whose CDCDAC points at NUMCAC.
                Graba("CAC", Dr_CAC)

                NumLin = 0
                Condicion_Dho = ""
                For Each Dr_dho As DataRow In Ds_DhoFacturado.Tables(0).Rows
                    QuitarNulos(Dr_dho, True, False)
                    ' Lines are numbered 10, 20, 30 and so on.
                    NumLin += 10
                    Dr_DAC = New_row("DAC")
                    Dr_DAC("DOCDAC") = Dr_CAC("DOCCAC")
                    Dr_DAC("TIPDAC") = Dr_CAC("TIPCAC")
                    Dr_DAC("CDCDAC") = Dr_CAC("NUMCAC")
                    Dr_DAC("LINDAC") = NumLin
                    ' An empty article code is stored as "-".
                    Art = Cadena(Dr_dho("ARTDHO")) : If Art = "" Then Art = "-"
                    Dr_DAC("CODDAC") = Art
                    ' A group whose summed quantity is 0 writes no DAC row but still uses up a
                    ' line number. Its DHO rows are still stamped further down.
                    If Dr_dho("CANTIDAD") <> 0 Then
                        Dr_DAC("CANDAC") = Dr_dho("CANTIDAD")
                        Dr_DAC("CCODAC") = Dr_dho("CCODHO")
                        Dr_DAC("FASDAC") = Dr_dho("FASDHO")
                        Dr_DAC("ALMDAC") = Par("WAL")
                        Dr_DAC("DESDAC") = Dr_dho("DESARTDHO")
                        ' Only the Nul flag from this lookup is used below.
                        Get_Art(Nul, Art, "*")
                        ' The first rule is a nonzero PHORCCO, which marks up PREDHO by that
                        ' percentage: PREDHO 20 with PHORCCO 15 gives 20 × 1.15 = 23. In this
                        ' branch no discounts are set.
                        If Dr_dho("PHORCCO") <> 0 Then
                            Dr_DAC("PREDAC") = Valor_00(Dr_dho("PREDHO") * (1 + (Dr_dho("PHORCCO") / 100)))
                        Else
                            ' With the article found and no manual price (PREVDHO 0), Precios
                            ' fills Precio_Tr and the three discount variables. Otherwise the
                            ' group's own PREVDHO and DT fields are copied.
                            If Not Nul And Dr_dho("PREVDHO") = 0 Then
                                Precios("E", Art, Dr_DAC("CANDAC"), Dr_CAC("CLICAC"), Dr_CAC("FECCAC"), Dr_dho("CPOCCO"), "CAC", 0, 0, Dr_dho("FAMART"), Dr_dho("PV1ART"), Dr_dho("PV2ART"), Dr_dho("PV3ART"), Dr_dho("PV4ART"), Dr_dho("PV5ART"), Dr_dho("PV6ART"), Dr_dho("IVAART"), Dr_dho("UNCART"), Dr_dho("DT1ART"), Dr_dho("TARCLI"), Dr_dho("TTACLI"), Precio_Tr, Dto1_Tr, Dto2_Tr, Dto3_Tr, Aux_Tr, Aux_Bool, "", Cadena(Dr_dho("IOFART")), Cadena(Dr_dho("FOFART")), 1, IdPantalla, False, 0, "", Par("WAL"))
                                Dr_DAC("PREDAC") = Precio_Tr
                                Dr_DAC("DT1DAC") = Dto1_Tr
                                Dr_DAC("DT2DAC") = Dto2_Tr
                                Dr_DAC("DT3DAC") = Dto3_Tr
                            Else
                                Dr_DAC("PREDAC") = Dr_dho("PREVDHO")
                                Dr_DAC("DT1DAC") = Dr_dho("DT1DHO")
                                Dr_DAC("DT2DAC") = Dr_dho("DT2DHO")
                                Dr_DAC("DT3DAC") = Dr_dho("DT3DHO")
                            End If
                        End If
                        ' The total is computed only after the price and discounts are in the row.
                        Dr_DAC("TOTDAC") = Total_Linea(Dr_DAC, "DAC", 2)
                        QuitarNulos(Dr_DAC, True, False)
                        Graba("DAC", Dr_DAC)
                    End If

                Next

                ' Sql_Dho re-reads the ungrouped DHO rows with the same filter. Setting NUMCACDHO
                ' moves them out of the NUMCACDHO = 0 condition, and Graba writes only the three
                ' listed columns.
                Ds_DhoAlbaran = Sel(Sql_Dho)
                For Each Dr_Dhofac In Ds_DhoAlbaran.Tables(0).Rows
                    Dr_Dhofac("DOCCACDHO") = Dr_CAC("DOCCAC")
                    Dr_Dhofac("TIPCACDHO") = Dr_CAC("TIPCAC")
                    Dr_Dhofac("NUMCACDHO") = Dr_CAC("NUMCAC")
                    Graba("DHO", Dr_Dhofac, "S", "", True, "", "DOCCACDHO,TIPCACDHO,NUMCACDHO")
                Next

                ' Totals are recalculated once all lines are saved.
                Actualiza_Totales_Doc("E", Dr_CAC("DOCCAC"), Dr_CAC("TIPCAC"), Dr_CAC("NUMCAC"), -1, No_Hagas_Activated, True)

                ' If the client has AVICLI text, it is shown together with the client code and
                ' name.
                Sql = Sql_Sel_Dr("SELECT AVICLI FROM CLI WHERE CODCLI = " & Dr_CAC("CLICAC"), Cnn)
                If Not Nada(Sql) Then
                    Sql = Cadena("Cliente " & Dr_Clientes("CODCLI") & " - " & Dr_Clientes("NOMCLI") & vbCrLf & Sql)
                    MsgBox(Sql, MsgBoxStyle.Information)
                End If
            End If
        Next Dr_Clientes

        Rnormal()
        ' Both counters can only still be 0 if no client group produced a header.
        If Primer_Albaran = 0 And Ultimo_Albaran = 0 Then
            MsgBox("No generó ningún albarán. Revise los parámetros de Fechas, Clientes, Centro de Coste y Fases para ver si incluyen todos los datos necesarios")
        Else
            MsgBox("Albaranes generados " & Primer_Albaran & " al " & Ultimo_Albaran)
        End If

    End Sub

End Class
