' Turns the current user's selected sales-order lines, held in the WCFADPC work table, into
' manufacturing orders: CFA headers, DF1 lines and, for grouping articles, DF2 component rows.
' Comprueba_WCFADPC_WCFAMAT rebuilds WCFAMAT from the same selection, adding up each stock-tracked
' material's need next to its stock, so it can be checked before generating.
' Genera_Ordenes_Segun_WCfaDpc writes each order, links the sales line back to its DF1 row, then
' empties both work tables for the user. It shows the range of new order numbers and prints it.
' Every query is built by string concatenation, with text values passed through Literal_Sql.
Partial Public Class FR_MANT
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' Doubles each single quote so the value can sit inside a quoted SQL literal, e.g. O'Neil
    ''' becomes O''Neil. Nothing and DBNull both give an empty string, so the caller's quotes still
    ''' close.
    ''' </summary>
    Private Shared Function Literal_Sql(ByVal Valor As Object) As String
        If Valor Is Nothing OrElse IsDBNull(Valor) Then Return ""
        Return Convert.ToString(Valor).Replace("'", "''")
    End Function


    ''' <summary>
    ''' Rebuilds the user's WCFAMAT rows from scratch. Each row is one material: EXIWCFAMAT holds
    ''' entries minus exits, and NECWCFAMAT holds the summed need over every selected line that uses
    ''' it.
    ''' </summary>
    Sub Comprueba_WCFADPC_WCFAMAT()
        Dim tbl_Stk As New DataTable
        Dim tbl_Art_Stk As DataSet
        Dim tbl_Cab_Art As DataSet
        Dim reg_wcfamat As DataRow
        Dim sql As String
        Dim Faltan_Stocks As Boolean
        ' Clearing first makes sure needs from an earlier run are not added to again.
        sql = "DELETE FROM WCFAMAT WHERE USUWCFAMAT = '" & Literal_Sql(Glo_Usu) & "'"
        Datos.Sql(sql, "", False, True)

        sql = "SELECT * FROM WCFADPC WHERE USUWCFADPC = '" & Literal_Sql(Glo_Usu) & "' AND SELWCFADPC = 'S' "
        tbl_Cab_Art = Datos.Sel(sql, "", "", False, False, "", "", False)
        For Each x As DataRow In tbl_Cab_Art.Tables(0).Rows

            ' Primero miramos si es un artículo normal
            sql = "SELECT CODART, DESART, ISNULL(AGRSNART,'') AS AGRSNART, INVART, ENTART, SALART FROM ART WHERE CODART = '" & Literal_Sql(x("CODWCFADPC")) & "'"
            ' The article must exist in ART, because Rows(0) on an empty result throws. Any value
            ' other than "S", including the empty text ISNULL gives, takes the non-grouping path.
            If Datos.Sel(sql, "", "", False, False, "", "", False).Tables(0).Rows(0).Item("AGRSNART") <> "S" Then

                Dim ds_matdes1 As DataSet
                ' The rows of Get_Des_All give each material code (MATDES), its description
                ' (DESDES) and quantity per unit (CANDES).
                ds_matdes1 = Datos.Get_Des_All(Faltan_Stocks, x("CODWCFADPC"), "0", "0", "", "*", False)
                For Each dx1 As DataRow In ds_matdes1.Tables(0).Rows
                    Dim ds_art2 As DataSet
                    ds_art2 = Datos.Get_Art(Faltan_Stocks, dx1("MATDES"), "INVART,ENTART,SALART", False)
                    ' Only materials marked INVART = "S" get a WCFAMAT row; the rest are skipped.
                    If ds_art2.Tables(0).Rows(0).Item("INVART") = "S" Then

                        sql = "SELECT * FROM WCFAMAT WHERE USUWCFAMAT = '" & Literal_Sql(Glo_Usu) & "' AND CODWCFAMAT = '" & Literal_Sql(dx1("MATDES")) & "'"
                        tbl_Art_Stk = Datos.Sel(sql, "", "", False, False, "", "", False)

                        ' Find-or-create per user and material. Stock is set only when the row is
                        ' first made; later lines for the same material only add need.
                        If tbl_Art_Stk.Tables(0).Rows.Count() = 0 Then
                            reg_wcfamat = Datos.New_row("WCFAMAT")
                            reg_wcfamat("USUWCFAMAT") = Glo_Usu
                            reg_wcfamat("CODWCFAMAT") = dx1("MATDES")
                            reg_wcfamat("DESWCFAMAT") = dx1("DESDES")
                            reg_wcfamat("EXIWCFAMAT") = ds_art2.Tables(0).Rows(0).Item("ENTART") - ds_art2.Tables(0).Rows(0).Item("SALART")

                            QuitarNulos(reg_wcfamat, True, False, "")
                        Else
                            reg_wcfamat = tbl_Art_Stk.Tables(0).Rows(0)
                        End If
                        Dim Necesidad As Double
                        ' Need is the line quantity times the per-unit quantity, e.g. CANDPC 5 ×
                        ' CANDES 2 adds 10 to NECWCFAMAT.
                        Necesidad = x("CANDPC") * dx1("CANDES")
                        reg_wcfamat("NECWCFAMAT") += Necesidad
                        Datos.Graba("WCFAMAT", reg_wcfamat, "", "", False, "", "", "", "", "")
                    End If
                Next
            Else
                ' For a grouping article, the components are the DPC rows tied to this line
                ' through LINRELDPC and tagged TEXDPC = 'CODGRUPO=' plus the article code. Only
                ' INVART = 'S' components are kept.
                sql = "SELECT CODDPC, DESDPC, CANDPC, ENTART, SALART FROM DPC INNER JOIN ART ON CODDPC = CODART " &
              "INNER JOIN WCFADPC ON DOCDPC = DOCWCFADPC AND TIPDPC = TIPWCFADPC AND CDCDPC = CDCWCFADPC AND LINRELDPC = LINWCFADPC AND TEXDPC = 'CODGRUPO='+CODWCFADPC " &
              "WHERE USUWCFADPC = '" & Literal_Sql(Glo_Usu) & "' AND DOCWCFADPC = '" & Literal_Sql(x("DOCWCFADPC")) & "' AND TIPWCFADPC = '" & Literal_Sql(x("TIPWCFADPC")) & "' " &
              "AND CDCWCFADPC = " & x("CDCWCFADPC") & " AND LINWCFADPC = " & x("LINWCFADPC") & " AND INVART = 'S'"
                tbl_Cab_Art = Datos.Sel(sql, "", "", False, False, "", "", False)

                For Each y As DataRow In tbl_Cab_Art.Tables(0).Rows

                    sql = "SELECT * FROM WCFAMAT WHERE USUWCFAMAT = '" & Literal_Sql(Glo_Usu) & "' AND CODWCFAMAT = '" & Literal_Sql(y("CODDPC")) & "'"
                    tbl_Art_Stk = Datos.Sel(sql, "", "", False, False, "", "", False)
                    If tbl_Art_Stk.Tables(0).Rows.Count() = 0 Then
                        reg_wcfamat = Datos.New_row("WCFAMAT")
                        reg_wcfamat("USUWCFAMAT") = Glo_Usu
                        reg_wcfamat("CODWCFAMAT") = y("CODDPC")
                        reg_wcfamat("DESWCFAMAT") = y("DESDPC")
                        reg_wcfamat("EXIWCFAMAT") = y("ENTART") - y("SALART")
                        QuitarNulos(reg_wcfamat, True, False, "")
                    Else
                        reg_wcfamat = tbl_Art_Stk.Tables(0).Rows(0)
                    End If
                    Dim Necesidad As Double
                    ' Here the component's own CANDPC is the need, with no multiplication.
                    Necesidad = y("CANDPC")
                    reg_wcfamat("NECWCFAMAT") += Necesidad

                    Datos.Graba("WCFAMAT", reg_wcfamat, "", "", False, "", "", "", "", "")
                Next
            End If

        Next

    End Sub

    ''' <summary>
    ''' Creates the orders for selected lines not yet linked to a DF1 row. Reg_CFA and Linea survive
    ''' from one line to the next, so with grouping on, later lines are added to the header already
    ''' held instead of opening new ones.
    ''' </summary>
    Sub Genera_Ordenes_Segun_WCfaDpc()
        Rarena()
        Dim cfa_Cab_Art As DataSet
        Dim Regs_wcfadpc As DataSet
        Dim Reg_CFA As DataRow
        Dim Reg_DF1 As DataRow
        Dim Reg_wcfadpc As DataRow
        Dim Reg_DPC As DataRow
        Dim Reg_DF2 As DataRow
        Dim NUMCFA As Integer = 0
        Dim NUMCFA_Hasta As Integer = 0
        Dim Linea As Integer
        Dim Faltan_Stocks As Boolean

        Reg_CFA = Nothing

        ' Accesos_Varios keeps the AGRSNART=S or AGRSNART=N marker for the session, so the ART
        ' lookup runs only when neither marker is there yet.
        If InStr(Accesos_Varios, "AGRSNART") = False Then
            ' Buscamos si existe algún artículo que agrupa y si existe
            ' metemos un acceso para saberlo sin tener que acceder a la tabla
            Dim sql_Agrupa As String
            Dim Art_agrupa As DataSet
            sql_Agrupa = "SELECT TOP 1 CODART FROM ART WHERE AGRSNART = 'S'"
            Art_agrupa = Datos.Sel(sql_Agrupa, "", "", False, False, "", "", False)
            If Art_agrupa.Tables(0).Rows.Count = 0 Then
                Accesos_Varios &= "|AGRSNART=N"
            Else
                Accesos_Varios &= "|AGRSNART=S"
            End If
        End If

        ' ISNULL(DF1CDPC,0) = 0 keeps only lines whose DPC row has no DF1 order number yet.
        ' Writing that number further down is what keeps a line from being generated twice.
        Dim sql_Art As String = "SELECT WCFADPC.*, DIXDPC, DIYDPC, DIZDPC FROM WCFADPC " &
       "INNER JOIN DPC ON DOCWCFADPC = DOCDPC AND TIPWCFADPC = TIPDPC AND CDCWCFADPC = CDCDPC AND LINWCFADPC = LINDPC " &
       "WHERE USUWCFADPC = '" &
         Literal_Sql(Glo_Usu) & "' AND SELWCFADPC = 'S' AND ISNULL(DF1CDPC,0) = 0"
        Regs_wcfadpc = Datos.Sel(sql_Art, "", "", False, False, "", "", False)
        For Each Reg_wcfadpc1 As DataRow In Regs_wcfadpc.Tables(0).Rows
            Reg_wcfadpc = Reg_wcfadpc1
            Dim Reg_Cab As DataSet
            ' Reg_Cab supplies the customer (CLICPC) when the header is tied to a single sales
            ' line.
            Reg_Cab = Datos.Get_Cab(Faltan_Stocks, Reg_wcfadpc("DOCWCFADPC"), Reg_wcfadpc("TIPWCFADPC"), Reg_wcfadpc("CDCWCFADPC"), "E", "*", False)
            ' With GARDANO, an existing non-cancelled order with the same article is reused if it
            ' has no DF3 or DF5 rows. The new line then follows its highest LINDF1.
            If Empresa("GARDANO") Then
                Dim ds As DataSet
                sql_Art = "SELECT CFA.* FROM CFA INNER JOIN DF1 ON DOCCFA = DOCDF1 AND TIPCFA = TIPDF1 AND NUMCFA = CFADF1 WHERE ESTCFA <> 'X' AND CODDF1 = '" & Literal_Sql(Reg_wcfadpc("CODWCFADPC")) & "'"
                ds = Datos.Sel(sql_Art, "", "", False, False, "", "", False)
                If ds.Tables(0).Rows.Count > 0 Then
                    ' Ya hay uno que enlaza con el pedido de venta, no creamos entrada
                    sql_Art = "SELECT COUNT(*) FROM DF3 WHERE DOCDF3 = '" & Literal_Sql(ds.Tables(0).Rows(0)("DOCCFA")) &
                        "' AND TIPDF3 = '" & Literal_Sql(ds.Tables(0).Rows(0)("TIPCFA")) & "' AND CFADF3 = '" & Literal_Sql(ds.Tables(0).Rows(0)("NUMCFA")) & "'"
                    If Datos.Sel(sql_Art, "", "", False, False, "", "", False).Tables(0).Rows(0).Item(0) = 0 Then
                        sql_Art = "SELECT COUNT(*) FROM DF5 WHERE DOCDF5 = '" & Literal_Sql(ds.Tables(0).Rows(0)("DOCCFA")) &
                           "' AND TIPDF5 = '" & Literal_Sql(ds.Tables(0).Rows(0)("TIPCFA")) & "' AND CFADF5 = '" & Literal_Sql(ds.Tables(0).Rows(0)("NUMCFA")) & "'"
                        If Datos.Sel(sql_Art, "", "", False, False, "", "", False).Tables(0).Rows(0).Item(0) = 0 Then
                            Reg_CFA = ds.Tables(0).Rows(0)
                            ' Linea becomes the order's highest LINDF1, e.g. 30, so the line added
                            ' below gets 40. Jumping to Siguiente skips making a header.
                            Linea = Datos.Max_Campo("DF1", "LINDF1", "DOCDF1 = '" & Literal_Sql(Reg_CFA("DOCCFA")) & "' AND TIPDF1 = '" & Literal_Sql(Reg_CFA("TIPCFA")) & "' AND CFADF1 = " & Reg_CFA("NUMCFA"), "")
                            GoTo Siguiente
                        End If
                    End If
                End If
            End If
            ' A new header is made when none is held yet, or whenever grouping is off, so each
            ' line gets its own order.
            If Reg_CFA Is Nothing Or InStr(Accesos_Varios, "AGRSNART=S") = 0 Then
                Reg_CFA = Datos.New_row("CFA")
                Reg_CFA("DOCCFA") = Par("FABTIPORD")
                Reg_CFA("TIPCFA") = "0"
                ' The order number comes from Contador_Acu with "G" and 96.
                Reg_CFA("NUMCFA") = Contador_Acu(Faltan_Stocks, "", "G", 96, "", "", "", "", "", "", "")
                Reg_CFA("ESTCFA") = "P"
                Reg_CFA("FECCFA") = Date.Today
                Reg_CFA("HORCFA") = Valor_00(Dato_Especial("!HORA", "", "", True, "", "", "", "", 0))
                ' The setting value "!P-WAL" means the origin is the WAL warehouse itself; any
                ' other value is used as given.
                If Par("CFAALMORI") = "!P-WAL" Then
                    Reg_CFA("ORICFA") = Par("WAL")
                Else
                    Reg_CFA("ORICFA") = Par("CFAALMORI")
                End If
                Reg_CFA("DESCFA") = Par("WAL")
                Reg_CFA("EMPCFA") = Glo_Usu
                Reg_CFA("TXTCFA") = ""
                Reg_CFA("PROCFA") = 999999
                ' Only without grouping is the header tied to one sales line and its customer; a
                ' grouped header may serve several lines.
                If InStr(Accesos_Varios, "AGRSNART=S") = 0 Then
                    Reg_CFA("CLICFA") = Reg_Cab.Tables(0).Rows(0)("CLICPC")
                    Reg_CFA("DO1CFA") = Reg_wcfadpc("DOCWCFADPC")
                    Reg_CFA("TI1CFA") = Reg_wcfadpc("TIPWCFADPC")
                    Reg_CFA("CD1CFA") = Reg_wcfadpc("CDCWCFADPC")
                    Reg_CFA("LI1CFA") = Reg_wcfadpc("LINWCFADPC")
                End If

                QuitarNulos(Reg_CFA, True, False, "")
                Datos.Graba("CFA", Reg_CFA, "A", "", False, "", "", "", "", "")
                ' Linea 0 marks a header just made, which is what the range check below tests.
                Linea = 0
            End If
Siguiente:
            ' NUMCFA keeps the first order number made here and NUMCFA_Hasta the latest one (Linea
            ' is 0 only on a header just made). Together they give the range shown and printed; an
            ' older order reused for a line stays out of it.
            If Linea = 0 Then
                If NUMCFA = 0 Then
                    NUMCFA = Reg_CFA("NUMCFA")
                End If
                NUMCFA_Hasta = Reg_CFA("NUMCFA")
            End If
            ' Lines step by 10: a new header's first line is 10, and a held grouping header goes
            ' on to 20, 30 and so on.
            Linea += 10
            Reg_DF1 = Datos.New_row("DF1")
            Reg_DF1("DOCDF1") = Reg_CFA("DOCCFA")
            Reg_DF1("TIPDF1") = Reg_CFA("TIPCFA")
            Reg_DF1("CFADF1") = Reg_CFA("NUMCFA")
            Reg_DF1("LINDF1") = Linea
            Reg_DF1("FECDF1") = Dato_Especial("!HOY", "", "", True, "", "", "", "", 0)
            Reg_DF1("CODDF1") = Reg_wcfadpc("CODWCFADPC")
            Reg_DF1("DESDF1") = Reg_wcfadpc("DESWCFADPC")
            Reg_DF1("ALMDF1") = Par("WAL")
            ' The DIX, DIY and DIZ values come from the joined DPC line, not from the work table.
            Reg_DF1("CANDF1") = Reg_wcfadpc("CANWCFADPC")
            Reg_DF1("DIXDF1") = Reg_wcfadpc("DIXDPC")
            Reg_DF1("DIYDF1") = Reg_wcfadpc("DIYDPC")
            Reg_DF1("DIZDF1") = Reg_wcfadpc("DIZDPC")
            QuitarNulos(Reg_DF1, True, False, "")
            Datos.Graba("DF1", Reg_DF1, "A", "", False, "", "", "", "", "")
            Dim Reg_DPC_Ds As DataSet
            Reg_DPC_Ds = Datos.Get_Det(Faltan_Stocks, Reg_wcfadpc("DOCWCFADPC"), Reg_wcfadpc("TIPWCFADPC"), Reg_wcfadpc("CDCWCFADPC"), Reg_wcfadpc("LINWCFADPC"), "E", "*", False)
            ' Este cursor solo habrá una línea, hacerlo con rows(0)
            Reg_DPC = Reg_DPC_Ds.Tables(0).Rows(0)
            ' Writing the DF1 key onto the sales line links it to its order. Once saved with a
            ' nonzero number, the selection query leaves this line out.
            Reg_DPC("DF1DDPC") = Reg_DF1("DOCDF1")
            Reg_DPC("DF1TDPC") = Reg_DF1("TIPDF1")
            Reg_DPC("DF1CDPC") = Reg_DF1("CFADF1")
            Reg_DPC("DF1LDPC") = Reg_DF1("LINDF1")
            QuitarNulos(Reg_DPC, True, False, "")
            Datos.Graba("DPC", Reg_DPC, "S", "", False, "", "DF1DDPC,DF1TDPC,DF1CDPC,DF1LDPC", "", "", "")

            If InStr(Accesos_Varios, "AGRSNART=S") = 0 Then
                ' Reg_DPC is put in Fila_Comun before Df1_Df2_Carga_Escandallo and Actualiza_Cfa
                ' run for this order.
                Fila_Comun = Reg_DPC
                Df1_Df2_Carga_Escandallo(Reg_CFA("DOCCFA"), Reg_CFA("TIPCFA"), Reg_CFA("NUMCFA"), Par("WAL"), "", IdPantalla, 0)
                Actualiza_Cfa(Reg_CFA("DOCCFA"), Reg_CFA("TIPCFA"), Reg_CFA("NUMCFA"), 0)
            Else
                ' Each DPC row whose LINRELDPC points at this line becomes a DF2 row of the order.
                sql_Art = "SELECT * FROM DPC WHERE DOCDPC = '" & Literal_Sql(Reg_wcfadpc("DOCWCFADPC")) &
                "' AND TIPDPC = '" & Literal_Sql(Reg_wcfadpc("TIPWCFADPC")) & "' AND CDCDPC = '" & Literal_Sql(Reg_wcfadpc("CDCWCFADPC")) &
                "' AND LINRELDPC = " & Reg_wcfadpc("LINWCFADPC")
                cfa_Cab_Art = Datos.Sel(sql_Art, "", "", False, False, "", "", False)
                For Each Reg_DPc1 As DataRow In cfa_Cab_Art.Tables(0).Rows

                    Reg_DF2 = Datos.New_row("DF2")
                    Reg_DF2("DOCDF2") = Reg_CFA("DOCCFA")
                    Reg_DF2("TIPDF2") = Reg_CFA("TIPCFA")
                    Reg_DF2("CFADF2") = Reg_CFA("NUMCFA")
                    ' The line number is read again from DF2 for each row, so rows follow whatever
                    ' is already stored, e.g. a maximum of 20 gives 30.
                    Reg_DF2("LINDF2") = 10 + Datos.Max_Campo("DF2", "LINDF2", "DOCDF2='" & Literal_Sql(Reg_DF2("DOCDF2")) & "' AND TIPDF2 ='" & Literal_Sql(Reg_DF2("TIPDF2")) & "' AND CFADF2 = " & Reg_DF2("CFADF2"), "")
                    Reg_DF2("CODDF2") = Reg_DPc1("CODDPC")
                    Reg_DF2("CANDF2") = Reg_DPc1("CANDPC")
                    Reg_DF2("PESDF2") = Reg_DPc1("PESDPC")
                    Reg_DF2("ALMDF2") = Par("WAL")
                    Reg_DF2("FECDF2") = Glo_Hoy
                    Reg_DF2("HORDF2") = Hora()
                    Reg_DF2("PREDF2") = Reg_DPc1("UPCDPC")
                    Reg_DF2("DESDF2") = Reg_DPc1("DESDPC")

                    ' DF1DF2 takes the grouping article's code, tying each DF2 row to the DF1 line
                    ' it belongs to.
                    Reg_DF2("DF1DF2") = Reg_wcfadpc("CODWCFADPC")
                    QuitarNulos(Reg_DF2, True, False, "")
                    Datos.Graba("DF2", Reg_DF2, "A", "", False, "", "", "", "", "")

                Next
                Actualiza_Cfa(Reg_CFA("DOCCFA"), Reg_CFA("TIPCFA"), Reg_CFA("NUMCFA"), 0)
            End If
        Next
        ' Both work tables are emptied for this user whether or not any order was made.
        Dim sql As String = "DELETE FROM WCFADPC WHERE USUWCFADPC = '" & Literal_Sql(Glo_Usu) & "'"
        Datos.Sql(sql, "", False, True)
        sql = "DELETE FROM WCFAMAT WHERE USUWCFAMAT = '" & Literal_Sql(Glo_Usu) & "'"
        Datos.Sql(sql, "", False, True)
        ' Both values still 0 means the loop created no order.
        If NUMCFA = 0 And NUMCFA_Hasta = 0 Then
            MsgBox("No se generó ninguna orden de fabricación")
        Else
            MsgBox("Se ha generado desde la orden de fabricación número :" & NUMCFA & " hasta la " & NUMCFA_Hasta)
            ' The print filter is the range "first:last" on CFA.NUMCFA, e.g. 120:123, built with
            ' Construct and passed through Quita_and.
            Imprime("CFA*.RPT", Quita_and(Construct(NUMCFA & ":" & NUMCFA_Hasta, "{CFA.NUMCFA}", "N", True)), "", "", "", "", TextoText("COPIAS"), False, "", "", "", False, -1)
        End If
        ' Rnormal closes the run that Rarena opened at the start.
        Rnormal()
    End Sub

End Class
