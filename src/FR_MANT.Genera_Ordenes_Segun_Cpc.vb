' For each article that has pending order lines, this builds a manufacturing order line and sets
' its quantity and weight to what the order lines ask for, less what available lots already cover.
' The first query picks the articles, and Lineas_DPC_Fabricacion returns each article's order
' lines in Ds. After the user confirms, a CFA header is created, or for GARDANO an open one is
' reused, and a DF1 line is added. Under lot control, order lines are given lots or split, and
' every order line is linked to the DF1 line. Headers created in the run are post-processed
' together at the end, between the Rarena and Rnormal calls.
Partial Public Class FR_MANT
    Inherits System.Windows.Forms.Form

    Public Sub Genera_Ordenes_Segun_Cpc(ByVal FecIni As String, ByVal FecFin As String, ByVal CliIni As String, ByVal CliFin As String,
                                          ByVal DieIni As String, ByVal DieFin As String, ByVal ArtIni As String, ByVal ArtFin As String, ByVal PriCli As String,
                                          ByVal FamIni As String, ByVal FamFin As String, ByVal FeeIni As String, ByVal FeeFin As String,
                                          ByVal AgeIni As String, ByVal AgeFin As String, ByVal TipCliIni As String, ByVal TipCliFin As String,
                                          ByVal NumIni As String, ByVal NumFin As String)

        ' Cual is the last DF1 line number used in the current header. It is 0 for a new header or
        ' the highest existing line for a reused one, and each new line adds 10 to it, so a new
        ' header's first line is 10.
        Dim Cual As Integer
        Dim Existe_Fab As Boolean = False
        ' Nuto is only passed to Contador_Acu and is not read anywhere in this method.
        Dim Nuto As Boolean
        Dim Cuantas_Fab As Integer = 0
        Dim Primera_Fab As Integer = 0

        Dim Crea_Fab As Boolean = False
        ' Only headers created in this run are added here, never reused GARDANO ones, so the final
        ' loop post-processes new orders only.
        Dim Fabs_Creadas As New System.Collections.Generic.List(Of System.Data.DataRow)

        Dim Ds, DsCli, Ds_Allotment_Dist, Ds_Allotment_Posición As System.Data.DataSet
        Dim Row_Cab_Fab, Row_Linea_Fab, Row_Alm_F, Row_Dpc As System.Data.DataRow

        Dim Sql, Campo_Art As String
        ' Cuanto and Peso_Dpc start as the article's totals and shrink by whatever lots cover;
        ' what remains becomes the DF1 quantity and weight.
        Dim Existencia, Peso_Existencia, Cuanto, Peso_Dpc As Double

        Dim RowDist As System.Data.DataRow
        Dim I, Ffff, Lin_Dpc As Integer

        ' The same Marca is passed when a number is taken ("G") and when it is given back ("R").
        Const Marca As Integer = 96


        Rarena()
        Cuantas_Fab = 0
        Primera_Fab = 0
        Cual = 0
        Crea_Fab = False

        Campo_Art = ""
        ' Campo_Art is a chain of conditions built by Construct, and Quita_and is applied before
        ' it follows WHERE. The article range is always added, while the family range is added
        ' only when at least one bound is given.
        Campo_Art = Campo_Art & Construct(ArtIni & ":" & ArtFin, "CODART", "A")
        If Not Nada(FamIni) Or Not Nada(FamFin) Then
            Campo_Art = Campo_Art & Construct(FamIni & ":" & FamFin, "FAMART", "N")
        End If
        ' Only articles with PED order lines in the date and number ranges qualify, from headers
        ' not in state X and clients not blocked (a null BLQCLI counts as not blocked). Client,
        ' delegation and other ranges are applied later per article, so an article can pass here
        ' and still return no lines.
        Campo_Art = Campo_Art & " AND CODART IN (SELECT DISTINCT CODDPC FROM VI_CPC_DPC INNER JOIN CLI ON CLICPC = CODCLI WHERE ISNULL(BLQCLI,'') <> 'S' AND " & Quita_and(Construct(FecIni & ":" & FecFin, "FECCPC", "F")) & Construct(NumIni & ":" & NumFin, "NUMCPC", "N") & " AND DOCDPC = 'PED' AND ESTCPC <> 'X') "
        ' GLOART is read for the DRARETO lot step near the end.
        Sql = "SELECT CODART, DESART, GLOART FROM ART WHERE " & Quita_and(Campo_Art)
        DsCli = Sel(Sql)

        For Each Row_Alm_F In DsCli.Tables(0).Rows

            ' The article code is passed as both bounds, so Ds holds only this article's order
            ' lines. Its first row later supplies the new header's client and source reference.
            Ds = Lineas_DPC_Fabricacion(FecIni, FecFin, CliIni, CliFin, DieIni, DieFin,
                                Row_Alm_F("CODART"), Row_Alm_F("CODART"), PriCli, FamIni, FamFin, FeeIni, FeeFin, "", AgeIni, AgeFin,
                                TipCliIni, TipCliFin, NumIni, NumFin)

            ' Articles with no matching lines are skipped without a prompt.
            If Ds.Tables(0).Rows.Count > 0 Then

                Dim Jj As Short
                ' 6 is the Yes answer of MsgBox. GALLATIA generates without asking.
                If Empresa("GALLATIA") Then
                    Jj = 6
                Else
                    Jj = MsgBox("¿Generar orden de fabricación del Artículo " & Trim(Row_Alm_F("CODART")) & vbCrLf & Trim(Row_Alm_F("DESART")) & " ?", MsgBoxStyle.DefaultButton2 + MsgBoxStyle.YesNo)
                End If
                ' Any answer other than Yes skips the article entirely.
                If Jj = 6 Then
                    Existe_Fab = False
                    ' GARDANO reuses an open order that already has this article, but only while
                    ' it has no DF3 or DF5 rows. New lines then continue from its highest line
                    ' number.
                    If Empresa("GARDANO") Then
                        Dim CFA As Data.DataSet = Sel("SELECT CFA.* FROM CFA" _
                                                           & " INNER JOIN DF1 ON DOCCFA = DOCDF1 AND TIPCFA = TIPDF1 AND NUMCFA = CFADF1" _
                                                           & " WHERE ESTCFA <> 'X' AND CODDF1 = '" & Replace(Row_Alm_F("CODART").ToString(), "'", "''") & "'")
                        If CFA.Tables(0).Rows.Count > 0 Then
                            If Sel("SELECT COUNT(*) FROM DF3 WHERE DOCDF3 = '" & Replace(CFA.Tables(0).Rows(0)("DOCCFA").ToString(), "'", "''") & "'" _
                                      & " AND TIPDF3 = '" & Replace(CFA.Tables(0).Rows(0)("TIPCFA").ToString(), "'", "''") & "'" _
                                      & " AND CFADF3 = '" & Replace(CFA.Tables(0).Rows(0)("NUMCFA").ToString(), "'", "''") & "'").Tables(0).Rows(0)(0) = 0 Then

                                If Sel("SELECT COUNT(*) FROM DF5 WHERE DOCDF5 = '" & Replace(CFA.Tables(0).Rows(0)("DOCCFA").ToString(), "'", "''") & "'" _
                                          & " AND TIPDF5 = '" & Replace(CFA.Tables(0).Rows(0)("TIPCFA").ToString(), "'", "''") & "'" _
                                          & " AND CFADF5 = '" & Replace(CFA.Tables(0).Rows(0)("NUMCFA").ToString(), "'", "''") & "'").Tables(0).Rows(0)(0) = 0 Then

                                    Existe_Fab = True
                                    Row_Cab_Fab = CFA.Tables(0).Rows(0)
                                    Cual = Max_Campo("DF1", "LINDF1", "DOCDF1 = '" & Replace(Row_Cab_Fab("DOCCFA").ToString(), "'", "''") & "' AND TIPDF1 = '" _
                                                                                  & Replace(Row_Cab_Fab("TIPCFA").ToString(), "'", "''") & "' AND CFADF1 = " & Row_Cab_Fab("NUMCFA"), "")
                                End If
                            End If
                        End If
                    End If

                    If Not Existe_Fab Then
                        ' A new header is built only when no reusable one was found.
                        Row_Cab_Fab = New_row("CFA")
                        Row_Cab_Fab("DOCCFA") = Par("FABTIPORD")  'Documento Orden de Fabricación
                        Row_Cab_Fab("TIPCFA") = "0"
                        ' The number comes from Contador_Acu and is checked for collisions before
                        ' saving.
                        Row_Cab_Fab("NUMCFA") = Contador_Acu(Nuto, "", "G", Marca, "", "", "", "", "", "", "")
                        Row_Cab_Fab("ESTCFA") = "P"
                        ' The client and the DO1/TI1/CD1/LI1 reference come only from the first
                        ' row of Ds, even when its lines belong to several clients.
                        Row_Cab_Fab("CLICFA") = Ds.Tables(0).Rows(0)("CLICPC")
                        Row_Cab_Fab("FECCFA") = Today
                        Row_Cab_Fab("HORCFA") = Valor_00(Dato_Especial("!HORA", "", "", True))
                        If Empresa("DRARETO") Then    'FABRICACION INTERNO
                            Row_Cab_Fab("HINCFA") = 99
                        End If
                        ' The parameter value "!P-WAL" means the origin store is taken from the
                        ' WAL parameter. DESCFA is always WAL, and it becomes the DF1 store and so
                        ' the store where lots are searched.
                        If Par("CFAALMORI") = "!P-WAL" Then
                            Row_Cab_Fab("ORICFA") = Par("WAL")
                        Else
                            Row_Cab_Fab("ORICFA") = Par("CFAALMORI")
                        End If
                        Row_Cab_Fab("DESCFA") = Par("WAL")
                        Row_Cab_Fab("EMPCFA") = Glo_Usu
                        Row_Cab_Fab("TXTCFA") = "Desde " & FecIni & " hasta " & FecFin
                        ' PROCFA is fixed at 999999 and is later passed to Calcula_Lote.
                        Row_Cab_Fab("PROCFA") = 999999
                        Row_Cab_Fab("DO1CFA") = Ds.Tables(0).Rows(0)("DOCDPC")
                        Row_Cab_Fab("TI1CFA") = Ds.Tables(0).Rows(0)("TIPDPC")
                        Row_Cab_Fab("CD1CFA") = Ds.Tables(0).Rows(0)("CDCDPC")
                        Row_Cab_Fab("LI1CFA") = Ds.Tables(0).Rows(0)("LINDPC")
                        QuitarNulos(Row_Cab_Fab)

                        If Empresa("DRARETO") Then
                            ' DRARETO cannot go on without a fabrication line. An empty answer,
                            ' including Cancel, asks again.
                            Do While Nada(Row_Cab_Fab("SECCFA"))
                                Row_Cab_Fab("SECCFA") = InputBox("INDIQUE LÍNEA DE FABRICACIÓN" & vbCrLf & Trim(Row_Alm_F("CODART")) & vbCrLf & Trim(Row_Alm_F("DESART")), "LÍNEA DE FABRICACIÓN", "")
                            Loop
                        End If

                        ' Numbers keep being drawn until Existe_Cfa finds no header with that
                        ' document, type and number.
                        Do While Existe_Cfa(Row_Cab_Fab("DOCCFA"), Row_Cab_Fab("TIPCFA"), Row_Cab_Fab("NUMCFA"))
                            Row_Cab_Fab("NUMCFA") = Contador_Acu(Nuto, "", "G", Marca, "", "", "", "", "", "", "")
                        Loop

                        ' The header is saved before any line exists, which is why the DRARETO
                        ' branch below must delete it when no line is needed.
                        Graba("CFA", Row_Cab_Fab)

                        Cual = 0
                        ' The summary message shows the range from Primera_Fab to Cuantas_Fab, so
                        ' Cuantas_Fab holds the last order number created, not a count.
                        If Primera_Fab = 0 Then
                            Primera_Fab = Row_Cab_Fab("NUMCFA")
                        End If
                        Cuantas_Fab = Row_Cab_Fab("NUMCFA")
                        Crea_Fab = True
                        Fabs_Creadas.Add(Row_Cab_Fab)

                        Existe_Fab = True
                    End If

                    ' Totals are taken over every order line in Ds. For example, lines of 40 and
                    ' 60 units give Cuanto 100.
                    Cuanto = Total_Ds(Ds, "CANDPC")
                    Peso_Dpc = Total_Ds(Ds, "PESDPC")

                    If Cuanto > 0 Or Peso_Dpc > 0 Then

                        Cual = Cual + 10

                        Row_Linea_Fab = New_row("DF1")
                        Row_Linea_Fab("DOCDF1") = Row_Cab_Fab("DOCCFA")
                        Row_Linea_Fab("TIPDF1") = Row_Cab_Fab("TIPCFA")
                        Row_Linea_Fab("CFADF1") = Row_Cab_Fab("NUMCFA")
                        Row_Linea_Fab("LINDF1") = Cual
                        Row_Linea_Fab("FECDF1") = Today
                        Row_Linea_Fab("CODDF1") = Row_Alm_F("CODART")
                        Row_Linea_Fab("DESDF1") = Row_Alm_F("DESART")
                        Row_Linea_Fab("ALMDF1") = Row_Cab_Fab("DESCFA")
                        Row_Linea_Fab("CANDF1") = Cuanto
                        Row_Linea_Fab("PESDF1") = Peso_Dpc

                        ' A lot search happens only when the line has no lot yet. Lin_Dpc indexes
                        ' the order line in Ds that is currently being matched.
                        If Par("LOT") = "S" And Nada(Row_Linea_Fab("LOTDF1")) Then
                            Lin_Dpc = 0

' Sigue_Lote is re-entered after a split to reload the lot list. Lin_Dpc keeps its value, so the
' same, now smaller, order line is tried against the refreshed lots.
Sigue_Lote:
                            If Par("FABTIPORD") = "FAB" Then
                                ' Ds_Allotment_Dist is filled by this call. The last argument is
                                ' "S" when FABTIPORD is FAB and "N" otherwise.
                                Busca_Lotes_Disponibles(Row_Linea_Fab("CODDF1"), Row_Linea_Fab("ALMDF1"), 0, 0, , Ds_Allotment_Dist, , , , , "S")
                            Else
                                Busca_Lotes_Disponibles(Row_Linea_Fab("CODDF1"), Row_Linea_Fab("ALMDF1"), 0, 0, , Ds_Allotment_Dist, , , , , "N")
                            End If

                            ' Each lot is compared with the current order line alone, not with the
                            ' article total.
                            For Each RowDist In Ds_Allotment_Dist.Tables(0).Rows
                                ' The current order line fits in this lot, so it only takes the lot
                                ' code, and its quantity and weight come off the shortfall.
                                If RowDist("EXIS") >= Ds.Tables(0).Rows(Lin_Dpc)("CANDPC") And RowDist("PESO") >= Ds.Tables(0).Rows(Lin_Dpc)("PESDPC") Then
                                    Existencia = Ds.Tables(0).Rows(Lin_Dpc)("CANDPC")
                                    Peso_Existencia = Ds.Tables(0).Rows(Lin_Dpc)("PESDPC")
                                    Cuanto = Cuanto - Existencia
                                    Peso_Dpc = Peso_Dpc - Peso_Existencia
                                    Ds.Tables(0).Rows(Lin_Dpc)("LOTDPC") = RowDist("LOTARA")
                                    ' Graba is called with "S" for rows read from the database and
                                    ' without it for rows from New_row.
                                    Graba("DPC", Ds.Tables(0).Rows(Lin_Dpc), "S")
                                    ' The next order line is compared with the next lot row, so in
                                    ' this branch a lot serves one order line.
                                    Lin_Dpc = Lin_Dpc + 1
                                Else
                                    ' The order line is bigger than this lot. The stored line is
                                    ' read again and copied into a new line that takes the lot's
                                    ' stock and weight, no more than the line asks for. The original line keeps the rest.
                                    ' For example, 100 units against a lot of 30 gives a new line
                                    ' of 30 and leaves 70 on the original.
                                    Sql = "SELECT * FROM DPC" _
                                               & " WHERE DOCDPC = '" & Replace(Ds.Tables(0).Rows(Lin_Dpc)("DOCDPC").ToString(), "'", "''") & "'" _
                                                 & " AND TIPDPC = '" & Replace(Ds.Tables(0).Rows(Lin_Dpc)("TIPDPC").ToString(), "'", "''") & "'" _
                                                 & " AND CDCDPC = " & Ds.Tables(0).Rows(Lin_Dpc)("CDCDPC") _
                                                 & " AND LINDPC = " & Ds.Tables(0).Rows(Lin_Dpc)("LINDPC")
                                    ' The stored row is read again so the copy carries every
                                    ' column, not only those in Ds.
                                    Ds_Allotment_Posición = Sel(Sql)

                                    Row_Dpc = New_row("DPC")
                                    ' The copy goes by column position, so the columns of
                                    ' New_row("DPC") must be in the same order as those of SELECT
                                    ' * FROM DPC.
                                    For I = 0 To Ds_Allotment_Posición.Tables(0).Columns.Count - 1
                                        Row_Dpc(I) = Ds_Allotment_Posición.Tables(0).Rows(0)(I)
                                    Next
                                    Row_Dpc("LOTDPC") = RowDist("LOTARA")
                                    Do While Existe_Det(Row_Dpc("DOCDPC"), Row_Dpc("TIPDPC"), Row_Dpc("CDCDPC"), Row_Dpc("LINDPC"), "E")
                                        Row_Dpc("LINDPC") = Row_Dpc("LINDPC") + 10
                                    Loop
                                    ' Quantity and weight are capped separately. For example, a
                                    ' lot with 30 units and 500 weight against a line of 100 units
                                    ' and 400 weight gives a new line of 30 units and 400 weight,
                                    ' and the original keeps 70 units and 0 weight.
                                    Existencia = Math.Min(CDbl(RowDist("EXIS")), CDbl(Ds.Tables(0).Rows(Lin_Dpc)("CANDPC")))
                                    Peso_Existencia = Math.Min(CDbl(RowDist("PESO")), CDbl(Ds.Tables(0).Rows(Lin_Dpc)("PESDPC")))
                                    Row_Dpc("CANDPC") = Existencia
                                    Row_Dpc("PESDPC") = Peso_Existencia
                                    ' Boxes are recalculated from units per box. For example, 30
                                    ' units at 6 per box give 5.
                                    Row_Dpc("CAJDPC") = Row_Dpc("CANDPC") / Row_Dpc("UNICAJDPC")
                                    Cuanto = Cuanto - Existencia
                                    Peso_Dpc = Peso_Dpc - Peso_Existencia
                                    Row_Dpc("TOTDPC") = Total_Linea(Row_Dpc, "DPC")
                                    QuitarNulos(Row_Dpc)
                                    Graba("DPC", Row_Dpc)

                                    ' The stored original line loses exactly what the new line
                                    ' took, so the two together still add up to the first request.
                                    Ds_Allotment_Posición.Tables(0).Rows(0)("CANDPC") = Ds_Allotment_Posición.Tables(0).Rows(0)("CANDPC") - Existencia
                                    Ds_Allotment_Posición.Tables(0).Rows(0)("PESDPC") = Ds_Allotment_Posición.Tables(0).Rows(0)("PESDPC") - Peso_Existencia
                                    Ds_Allotment_Posición.Tables(0).Rows(0)("CAJDPC") = Ds_Allotment_Posición.Tables(0).Rows(0)("CANDPC") / Ds_Allotment_Posición.Tables(0).Rows(0)("UNICAJDPC")
                                    Ds_Allotment_Posición.Tables(0).Rows(0)("TOTDPC") = Total_Linea(Ds_Allotment_Posición.Tables(0).Rows(0), "DPC")

                                    ' The reduced amounts are copied back into Ds so that later
                                    ' lot comparisons and the link update below work with the
                                    ' remainder.
                                    Ds.Tables(0).Rows(Lin_Dpc)("CANDPC") = Ds_Allotment_Posición.Tables(0).Rows(0)("CANDPC")
                                    Ds.Tables(0).Rows(Lin_Dpc)("PESDPC") = Ds_Allotment_Posición.Tables(0).Rows(0)("PESDPC")
                                    Ds.Tables(0).Rows(Lin_Dpc)("CAJDPC") = Ds_Allotment_Posición.Tables(0).Rows(0)("CAJDPC")
                                    Ds.Tables(0).Rows(Lin_Dpc)("TOTDPC") = Ds_Allotment_Posición.Tables(0).Rows(0)("TOTDPC")
                                    Graba("DPC", Ds_Allotment_Posición.Tables(0).Rows(0), "S")

                                    ' With more than one lot row, the lots are reloaded and
                                    ' matching starts again for the same order line. With a single
                                    ' lot, the loop simply ends.
                                    If Ds_Allotment_Dist.Tables(0).Rows.Count > 1 Then GoTo Sigue_Lote

                                End If

                                ' The lot search stops when both quantity and weight reach exactly
                                ' zero, or when every order line has its lot.
                                If (Cuanto = 0 And Peso_Dpc = 0) Or Lin_Dpc >= Ds.Tables(0).Rows.Count Then Exit For
                            Next
                        End If

                            ' What the lots did not cover becomes the DF1 quantity. For example,
                            ' 100 ordered with 30 covered by a lot gives a DF1 line of 70.
                            If Cuanto > 0 Or Peso_Dpc > 0 Then
                                Row_Linea_Fab("CANDF1") = Cuanto
                                Row_Linea_Fab("PESDF1") = Peso_Dpc
                                QuitarNulos(Row_Linea_Fab)
                                Graba("DF1", Row_Linea_Fab)

                                'Actualiza en la DPC la referencia a la línea DF1
                                For Each Row_Dpc In Ds.Tables(0).Rows
                                    ' Every line in Ds gets the link, including lines that a lot
                                    ' covered completely.
                                    Row_Dpc("DF1DDPC") = Row_Linea_Fab("DOCDF1")
                                    Row_Dpc("DF1TDPC") = Row_Linea_Fab("TIPDF1")
                                    Row_Dpc("DF1CDPC") = Row_Linea_Fab("CFADF1")
                                    Row_Dpc("DF1LDPC") = Row_Linea_Fab("LINDF1")
                                    QuitarNulos(Row_Dpc)
                                    ' The four link column names are passed as the last argument,
                                    ' together with the update flag "S".
                                    Graba("DPC", Row_Dpc, "S", , , , "DF1DDPC,DF1TDPC,DF1CDPC,DF1LDPC")
                                Next

                            Else
                                ' No manufacturing line is needed. DRARETO also deletes the header
                                ' and gives its number back to the counter.
                                MsgBox("Hay suficiente stock y no generará línea de fabricación")
                                If Empresa("DRARETO") Then
                                    MsgBox("Se eliminará el parte " & Row_Cab_Fab("NUMCFA"))
                                    Sql = "DELETE FROM CFA" _
                                                   & " WHERE DOCCFA = '" & Replace(Row_Cab_Fab("DOCCFA").ToString(), "'", "''") & "'" _
                                                   & " AND TIPCFA = '" & Replace(Row_Cab_Fab("TIPCFA").ToString(), "'", "''") & "'" _
                                                   & " AND NUMCFA = " & Row_Cab_Fab("NUMCFA")
                                    ' The header row was saved at the start of this article, so it
                                    ' is removed directly in the database by its key.
                                    Datos.Sql(Sql, , , True)
                                    ' The "R" call passes the same Marca and the freed number to
                                    ' Contador_Acu.
                                    Contador_Acu(Nuto, "", "R", Marca, Row_Cab_Fab("NUMCFA"), "", Row_Cab_Fab("DOCCFA"), Row_Cab_Fab("TIPCFA"), Row_Cab_Fab("NUMCFA"), "", "")
                                    ' Taking the header out of Fabs_Creadas keeps the final loop
                                    ' from processing a deleted order. Crea_Fab is recalculated,
                                    ' so the summary can report that nothing was generated.
                                    Fabs_Creadas.Remove(Row_Cab_Fab)
                                    Crea_Fab = Fabs_Creadas.Count > 0
                                End If
                            End If

                            ' For DRARETO articles with a bill of materials, the manufacturing
                            ' line gets a calculated lot. The first order line receives the same
                            ' lot and the link, under lot control.
                            If Cuanto > 0 And Empresa("DRARETO") And Par("LOT") = "S" Then
                                ' Articles with GLOART equal to "N" get no calculated lot.
                                If Cadena(Row_Alm_F("GLOART")) <> "N" Then
                                    If Tiene_Escandallo(Row_Alm_F("CODART")) Then
                                        ' The lot is calculated from the new header's key, the
                                        ' article, PROCFA and the header date, and the DF2 table
                                        ' name is also passed.
                                        Row_Linea_Fab("LOTDF1") = Calcula_Lote("CFA", "DF2", Row_Cab_Fab("DOCCFA"), Row_Cab_Fab("TIPCFA"), Row_Cab_Fab("NUMCFA"),
                                                                                Row_Alm_F("CODART"), Row_Cab_Fab("PROCFA"), , Row_Cab_Fab("FECCFA"))
                                        ' Only LOTDF1 is named, so the line saved earlier gets
                                        ' only its lot column updated.
                                        Graba("DF1", Row_Linea_Fab, "S", , , , "LOTDF1")
                                        ' Only the first order line of Ds gets the calculated lot.
                                        ' The others keep their previous lot and only have the
                                        ' link set earlier.
                                        Sql = "UPDATE DPC SET" _
                                              & " LOTDPC = '" & Replace(Row_Linea_Fab("LOTDF1").ToString(), "'", "''") & "'" _
                                              & ", DF1DDPC = '" & Replace(Row_Linea_Fab("DOCDF1").ToString(), "'", "''") & "'" _
                                              & ", DF1TDPC = '" & Replace(Row_Linea_Fab("TIPDF1").ToString(), "'", "''") & "'" _
                                              & ", DF1CDPC = " & Row_Linea_Fab("CFADF1") _
                                              & ", DF1LDPC = " & Row_Linea_Fab("LINDF1") _
                                          & " WHERE DOCDPC = '" & Replace(Ds.Tables(0).Rows(0)("DOCDPC").ToString(), "'", "''") & "'" _
                                            & " AND TIPDPC = '" & Replace(Ds.Tables(0).Rows(0)("TIPDPC").ToString(), "'", "''") & "'" _
                                            & " AND CDCDPC = " & Ds.Tables(0).Rows(0)("CDCDPC") _
                                            & " AND LINDPC = " & Ds.Tables(0).Rows(0)("LINDPC")
                                        Datos.Sql(Sql, , , True)
                                    End If
                                End If
                            End If
                    End If
                End If
            End If

        Next
        ' Each order created in this run gets its bill of materials loaded, unless DF1DF2 is "X",
        ' and is then updated. Document and type come from its own header.
        If Crea_Fab Then
            For Each Row_Cab_Fab In Fabs_Creadas
                ' Ffff holds the header number that is passed to the three calls below.
                Ffff = Row_Cab_Fab("NUMCFA")
                If Par("DF1DF2") <> "X" Then
                    Df1_Df2_Carga_Escandallo(Row_Cab_Fab("DOCCFA"), Row_Cab_Fab("TIPCFA"), Ffff, Row_Cab_Fab("ORICFA"),
                                             Row_Cab_Fab("CLICFA"))
                End If
                ' Actualiza_Cfa runs for every created header, whatever the value of DF1DF2.
                Actualiza_Cfa(Row_Cab_Fab("DOCCFA"), Row_Cab_Fab("TIPCFA"), Ffff, 0)

                'SE GENERAN LSC Y LSF SI SE DESDOBLA LA LFB.
                'ESTO DEBERÍA GENERALIZARSE SI ALGUIEN QUISIERA, PERO EN PRINCIPIO
                'NO ES UNA OPERATORIA HABITUAL.
                If Empresa("DRARETO") Then
                    ' The function string has the form (FUN-DESDOB-CFA=document|type|number|1) and
                    ' is passed to Procesa_Funcion on Forms(1).Panta.
                    Forms(1).Panta.Procesa_Funcion("(FUN-DESDOB-CFA=" & Row_Cab_Fab("DOCCFA") & "|" & Row_Cab_Fab("TIPCFA") & "|" & Ffff & "|1)")
                End If

            Next
        End If

        ' GALLATIA gets no summary message.
        If Not Empresa("GALLATIA") Then
            If Not Crea_Fab Then
                ' The message quotes the order number range from the input, even when it was left
                ' empty.
                MsgBox("Pedidos del " & NumIni & " al " & NumFin & " : No se generó ninguna orden de fabricación")
            Else
                MsgBox("Se ha generado desde la orden de fabricación número :" & Primera_Fab & " hasta la " & Cuantas_Fab)
            End If
        End If
        ' Rnormal is the closing call that pairs with Rarena at the start.
        Rnormal()

    End Sub


End Class
