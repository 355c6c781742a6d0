' Two form routines that build new documents from stored rows. Genera_Albaran_Desde_Parte_Trabajo
' goes through the unblocked clients in a code range. For each one it sums work-order detail
' quantities per article within a date range, then writes one CAC header, numbered DAC lines and
' recalculated totals. Genera_Cfa_Fani takes a lot code and reads the ARA stock rows that match
' sales (DAC) and purchase (DAP) lines. It writes a CFA header, negated DF1 lines and unchanged
' DF2 lines, then refreshes the CFA and clears FICFANI for that lot. Both fill each row from
' New_row, pass it to QuitarNulos and store it with Graba before moving on.
Imports CrystalDecisions.Shared

Partial Public Class FR_MANT
    Inherits System.Windows.Forms.Form
#Disable Warning BC42105 ' La función no devuelve un valor en todas las vías de acceso del código
#Disable Warning BC42105 ' La función no devuelve un valor en todas las vías de acceso del código
#Disable Warning BC42105 ' La función no devuelve un valor en todas las vías de acceso del código


    Private Sub Genera_Albaran_Desde_Parte_Trabajo(FecIni As String, FecFin As String, CliIni As String, CliFin As String)
        Dim Alb As System.Data.DataSet
        Dim Clis As System.Data.DataSet
        Dim Art As System.Data.DataSet
        Dim Dm1 As System.Data.DataRow
        Dim Dd1 As System.Data.DataRow
        Dim Dp1 As System.Data.DataRow
        Dim Cli As System.Data.DataRow
        Dim Where As String
        Dim Codart As String
        Dim Nrecam As String
        Dim Ord As Integer
        Dim No_hay_datos As Boolean
        Dim DesdeNum As Integer = 0
        Dim HastaNum As Integer = 0

        ' Clients marked BLQCLI = 'S' are left out; the code range goes to Construct as one
        ' "start:end" text with type "N".
        Where = "SELECT * FROM CLI " &
                "WHERE ISNULL(BLQCLI,'') <> 'S' AND " & CStr(Quita_and(Construct(CliIni & ":" & CliFin, "CODCLI", "N")))
        Clis = Sel(Where)

        For Each Cli In Clis.Tables(0).Rows
            ' The reference is "DPA", the formatted start date, ":" and the formatted end date. It
            ' is stored in NRECAC, so the same client and date range is detected on a second run.
            Nrecam = "DPA" + formato(FecIni, "yyyymmdd") & ":" & formato(FecFin, "yyyymmdd")

            ' CODCLI is joined into the SQL without quotes, so it is treated as a number.
            If Sel("SELECT * FROM CAC " &
                "WHERE CLICAC = " & Cli("CODCLI") & " AND NRECAC = '" & Nrecam & "'").Tables(0).Rows.Count > 0 Then
                Call MsgBox("AVISO: Albarán del cliente " & Cli("NOMCLI") & " referencia " & Nrecam & " ya había sido generado")
            Else
                Call Rarena()

                ' Grouping by client, article and PV1ART gives one summed quantity per article and
                ' price, which becomes one delivery-note line.
                Where = "SELECT CLICPAR, ARTDPAR, PV1ART, SUM(CANDPAR) AS CANTIDAD FROM CPAR" &
                    " INNER JOIN DPAR ON NUMCPAR = NUMDPAR INNER JOIN ART ON CODART = ARTDPAR " &
                    Construct(FecIni & ":" & FecFin, "FECCPAR", "F") &
                    Construct(Cli("CODCLI"), "CLICPAR", "N") &
                    " GROUP BY CLICPAR, ARTDPAR, PV1ART"


                Alb = Sel(Where)

                ' A client with no work orders in the range gets no header, and no counter number
                ' is taken for it.
                If Alb.Tables(0).Rows.Count = 0 Then
                Else
                    Dm1 = New_row("CAC")
                    Dm1.Item("DOCCAC") = "ALB"
                    Dm1.Item("TIPCAC") = "0"
                    ' DesdeNum keeps the first number taken and HastaNum the latest; the final
                    ' message reports both.
                    Dm1.Item("NUMCAC") = Contador_Acu(No_hay_datos, , , 2)
                    If DesdeNum = 0 Then DesdeNum = Dm1.Item("NUMCAC")
                    HastaNum = Dm1.Item("NUMCAC")
                    ' Every grouped row belongs to the same client, so the first row's CLICPAR is
                    ' enough.
                    Dm1.Item("CLICAC") = Alb.Tables(0).Rows(0)("CLICPAR")
                    Dm1.Item("FPACAC") = Cli("FPACLI")
                    Dm1.Item("AGECAC") = Cli("AGECLI")
                    Dm1.Item("DCOCAC") = Cli("DCOCLI")
                    Dm1.Item("DPPCAC") = Cli("DPPCLI")
                    Dm1.Item("DESCAC") = Cli("DESCLI")
                    Dm1.Item("IVACAC") = Cli("IVACLI")
                    Dm1.Item("REQCAC") = Cli("REQCLI")
                    Dm1.Item("DIECAC") = Cli("DIXCLI")
                    Dm1.Item("ESTCAC") = "P"
                    ' The note is dated with the end of the range, not the run date.
                    Dm1.Item("FECCAC") = FecFin
                    Dm1.Item("HORCAC") = Hora()
                    Dm1.Item("NRECAC") = Nrecam
                    Dm1.Item("EMPCAC") = Glo_Usu

                    Call QuitarNulos(Dm1)
                    Call Graba("CAC", Dm1)

                    ' Line numbers go up in steps of 10: 10, 20, 30 and so on.
                    Ord = 0

                    For Each Dp1 In Alb.Tables(0).Rows
                        Ord = Ord + 10

                        Dd1 = New_row("DAC")

                        Dd1.Item("DOCDAC") = Dm1.Item("DOCCAC")
                        Dd1.Item("TIPDAC") = Dm1.Item("TIPCAC")
                        Dd1.Item("CDCDAC") = Dm1.Item("NUMCAC")
                        Dd1.Item("LINDAC") = Ord
                        Dd1.Item("CODDAC") = "-"
                        Dd1.Item("CANDAC") = Dp1("CANTIDAD")
                        Dd1.Item("ALMDAC") = Par("WAL")

                        Codart = Cadena(Dp1("ARTDPAR"))
                        ' An empty article code is stored as "-", the same value written to
                        ' CODDAC.
                        If Codart = "" Then Codart = "-"

                        Dd1.Item("DESDAC") = Codart

                        Art = Get_Art(No_hay_datos, Codart)
                        If No_hay_datos = False Then
                            ' The description is the code, a space and the article description,
                            ' cut to 65 characters. For code "A12", only the first 61 characters
                            ' of the article description fit.
                            Dd1.Item("DESDAC") = Mid(CStr(Dd1.Item("DESDAC") + " " & Art.Tables(0).Rows(0)("DESART")), 1, 65)
                        End If

                        Dd1.Item("PREDAC") = Dp1("PV1ART")
                        ' For example, PV1ART 2.5 and CANTIDAD 4 give 10, which is passed through
                        ' Valor_00 before it is stored.
                        Dd1.Item("TOTDAC") = Valor_00(Dd1.Item("PREDAC") * Dd1.Item("CANDAC"))

                        Call QuitarNulos(Dd1)
                        Call Graba("DAC", Dd1)
                    Next

                    ' Totals are recalculated only after all lines have been written for this
                    ' header.
                    Call Actualiza_Totales_Doc("E", CStr(Dm1.Item("DOCCAC")), CStr(Dm1.Item("TIPCAC")), CStr(Dm1.Item("NUMCAC")), -1, No_Hagas_Activated, True)
                End If
            End If
        Next

        Call Rnormal()

        ' Both counters stay at zero only when no header was created for any client.
        If DesdeNum = 0 And HastaNum = 0 Then
            Call MsgBox("No generó ningún albarán")
            Exit Sub
        End If

        Call MsgBox("Albaranes generados " & DesdeNum & " al " & HastaNum)

    End Sub

    Private Sub Genera_Cfa_Fani(CroFani As String)
        Dim Fani As System.Data.DataSet
        Dim Wal As System.Data.DataSet
        Dim Cfa As System.Data.DataRow
        Dim Df1 As System.Data.DataRow
        Dim Dxx As System.Data.DataRow
        Dim Sql As String
        Dim i As Integer
        Dim No_hay_datos As Boolean
        Dim Art As String
        Dim Art_Wt As System.Data.DataSet

        ' The parameter is joined into a column name, so "UPC" reads UPCART and "PMC" reads
        ' PMCART; any other value would name a different column.
        If Par("COSTE-ESC") <> "UPC" And Par("COSTE-ESC") <> "PMC" Then
            Call MsgBox("Parámetro COSTE-ESC inválido")
            Exit Sub
        End If

        ' Stock rows of the lot that also appear in sales lines, with non-zero weight or non-zero
        ' net quantity. DISTINCT removes the repeats caused by several matching DAC lines.
        Sql = "SELECT DISTINCT ARA.*," & Par("COSTE-ESC") & "ART FROM ARA INNER JOIN FANI ON LOTARA = CROFANI INNER JOIN DAC ON ARTARA = CODDAC AND LOTARA = LOTDAC INNER JOIN ART ON ARTARA = CODART WHERE LOTARA = '" & Replace(CroFani, "'", "''") & "' AND (PESARA <> 0 OR ENTARA-SALARA <> 0)"
        Fani = Sel(Sql)

        If Fani.Tables(0).Rows.Count = 0 Then
            Call MsgBox("No existen existencias de venta de la pieza " + CroFani)
            Exit Sub
        End If

        ' The same selection, matched against purchase lines (DAP) instead of sales lines.
        Sql = "SELECT DISTINCT ARA.*," & Par("COSTE-ESC") & "ART FROM ARA INNER JOIN FANI ON LOTARA = CROFANI INNER JOIN DAP ON ARTARA = CODDAP AND LOTARA = LOTDAP INNER JOIN ART ON ARTARA = CODART WHERE LOTARA = '" & Replace(CroFani, "'", "''") & "' AND (PESARA <> 0 OR ENTARA-SALARA <> 0)"
        Wal = Sel(Sql)

        ' Both sets must be non-empty; otherwise nothing is written and no counter number is
        ' taken.
        If Wal.Tables(0).Rows.Count = 0 Then
            Call MsgBox("No existen existencias de compra de la pieza " + CroFani)
            Exit Sub
        End If

        Cfa = New_row("CFA")

        Cfa.Item("DOCCFA") = Par("FABTIPORD")
        Cfa.Item("TIPCFA") = "0"
        Cfa.Item("NUMCFA") = Contador_Acu(No_hay_datos, , , 96)
        Cfa.Item("ESTCFA") = "P"
        Cfa.Item("FECCFA") = Dato_Especial("!HOY")
        Cfa.Item("HORCFA") = Valor_00(Dato_Especial("!HORA"))
        Cfa.Item("NRECFA") = "CROTAL " & CroFani
        ' The value "!P-WAL" makes the origin warehouse the same as the WAL parameter used for the
        ' destination.
        If Par("CFAALMORI") = "!P-WAL" Then
            Cfa.Item("ORICFA") = Par("WAL")
        Else
            Cfa.Item("ORICFA") = Par("CFAALMORI")
        End If
        Cfa.Item("DESCFA") = Par("WAL")
        Cfa.Item("EMPCFA") = Glo_Usu
        Cfa.Item("PROCFA") = 999999

        Call QuitarNulos(Cfa)
        Call Graba("CFA", Cfa)

        i = 0

        For Each Dxx In Fani.Tables(0).Rows
            i = i + 10
            Df1 = New_row("DF1")

            Df1.Item("DOCDF1") = Cfa.Item("DOCCFA")
            Df1.Item("TIPDF1") = Cfa.Item("TIPCFA")
            Df1.Item("CFADF1") = Cfa.Item("NUMCFA")
            Df1.Item("LINDF1") = i
            Df1.Item("CODDF1") = Dxx("ARTARA")
            ' Net quantity is negated. For example, ENTARA 5 and SALARA 2 give CANDF1 -3; weight
            ' is negated the same way.
            Df1.Item("CANDF1") = -(Dxx("ENTARA") - Dxx("SALARA"))
            Df1.Item("PESDF1") = -Dxx("PESARA")
            Df1.Item("ALMDF1") = Dxx("ALMARA")
            Df1.Item("LOTDF1") = Dxx("LOTARA")
            Df1.Item("FECDF1") = Cfa.Item("FECCFA")
            ' The price comes from the cost column chosen by COSTE-ESC at the top of the method.
            Df1.Item("PREDF1") = Dxx(Par("COSTE-ESC") & "ART")
            Art = Cadena(Df1.Item("CODDF1"))
            Art_Wt = Get_Art(No_hay_datos, Art)
            If No_hay_datos = False Then
                Df1.Item("DESDF1") = Art_Wt.Tables(0).Rows(0)("DESART")
            End If

            Call QuitarNulos(Df1)
            Call Graba("DF1", Df1)
        Next

        i = 0

        ' DF2 lines keep the original signs, and their numbering starts again at 10.
        For Each Dxx In Wal.Tables(0).Rows
            i = i + 10
            Df1 = New_row("DF2")

            Df1.Item("DOCDF2") = Cfa.Item("DOCCFA")
            Df1.Item("TIPDF2") = Cfa.Item("TIPCFA")
            Df1.Item("CFADF2") = Cfa.Item("NUMCFA")
            Df1.Item("LINDF2") = i
            Df1.Item("CODDF2") = Dxx("ARTARA")
            Df1.Item("CANDF2") = Dxx("ENTARA") - Dxx("SALARA")
            Df1.Item("PESDF2") = Dxx("PESARA")
            Df1.Item("ALMDF2") = Dxx("ALMARA")
            Df1.Item("LOTDF2") = Dxx("LOTARA")
            Df1.Item("FECDF2") = Cfa.Item("FECCFA")
            Df1.Item("PREDF2") = Dxx(Par("COSTE-ESC") & "ART")
            Art = Cadena(Df1.Item("CODDF2"))
            Art_Wt = Get_Art(No_hay_datos, Art)
            If No_hay_datos = False Then
                Df1.Item("DESDF2") = Art_Wt.Tables(0).Rows(0)("DESART")
            End If

            Call QuitarNulos(Df1)
            Call Graba("DF2", Df1)
        Next

        ' The header is refreshed only after both line sets are stored.
        Call Actualiza_Cfa(CStr(Cfa.Item("DOCCFA")), CStr(Cfa.Item("TIPCFA")), CStr(Cfa.Item("NUMCFA")))

        ' The lot code's quotes are doubled here, as in the two selects above.
        Sql = "UPDATE FANI SET FICFANI = 0 WHERE CROFANI = '" & Replace(CroFani, "'", "''") & "'"
        Call Datos.Sql(Sql)

        Call MsgBox("Parte de despiece generado del crotal " & CroFani)
    End Sub

End Class
