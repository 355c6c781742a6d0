' Turns a supplier delivery's expense lines into a customer expense invoice, and builds the
' selection filters used to print or link sales and purchase documents.
' Genera_Factura_Gastos_FrutasVerduras reads DFP lines whose FN_A_GASTOS value is nonzero and
' writes one CFC header, one AFC address row and one DFC line per expense. Imprime_doc_Enlace
' builds a selection condition either in SQL field form or in Crystal {table.field} form,
' depending on parameters, and hands it to the printing routines. Enlace_Doc_Sel_Tyc builds a SQL
' query and a matching Crystal formula side by side, runs the query and returns the rows with an
' added SEL column. Accesos_Varios is shared state that keeps the CAMPOVALCLI flag between calls.
Imports Meltavia.Comun_Publico
Imports Meltavia.Impresion
Imports Meltavia.OperacionesImportList.ImportList
Imports CrystalDecisions.Shared
Imports CrystalDecisions.ReportSource
Imports System.Management
Imports System.Drawing.Printing
Imports System.Data.OleDb
Imports System.ServiceProcess
Imports System.Security.Permissions
Imports Meltavia.Datos
Imports Meltavia.Version7
Imports CrystalDecisions.CrystalReports.Engine

Partial Public Class FR_MANT
    Inherits System.Windows.Forms.Form

    Private Sub Genera_Factura_Gastos_FrutasVerduras(Doc As String, Tip As String, Num As String, Proveedor As String)
        Dim Dr_Cfc As DataRow = Nothing
        Dim Ds1 As DataSet
        Dim Ds2 As DataSet
        Dim Ds As DataSet
        Dim Dr As DataRow
        Dim Dr_Dfp As DataRow
        Dim B As Boolean
        Dim Ejer As Boolean
        Dim Lin As Short
        Dim Haycli As Boolean
        ' An expense invoice is identified by NRECFC = "FGAS-" & Num, so a second call for the
        ' same Num only shows the existing number. Quotes are doubled so Num cannot break the
        ' literal.
        Ds = Sel("SELECT NUMCFC FROM CFC WHERE NRECFC = 'FGAS-" & Replace(Num, "'", "''") & "'", "", "", False, False, "", "", False)
        If Ds.Tables(0).Rows.Count = 0 Then
            ' Num goes in as a number formatted with the invariant culture, so "123" becomes 123
            ' with no locale separators. FN_A_GASTOS is evaluated in both the column list and the
            ' filter, so only lines with nonzero expenses come back.
            Ds1 = Sel("SELECT CODDFP, LOTDFP, DESDFP, FECEARA, A_BULIARA, DBO.FN_A_GASTOS(CODDFP, LOTDFP) AS GASTOS FROM DFP INNER JOIN ARA ON CODDFP = ARTARA AND LOTDFP = LOTARA WHERE DOCDFP = '" & Replace(Doc, "'", "''") & "' AND TIPDFP = '" & Replace(Tip, "'", "''") & "' AND CDPDFP = " & Val(Num).ToString(System.Globalization.CultureInfo.InvariantCulture) & " AND DBO.FN_A_GASTOS(CODDFP, LOTDFP) <> 0 ", "", "", False, False, "", "", False)
            If Ds1.Tables(0).Rows.Count > 0 Then
                ' Nothing is written unless Glo_Desarrollo is set; otherwise the method leaves
                ' quietly with no message.
                If Not Glo_Desarrollo Then Exit Sub

                'Genero cabecera CFC
                Dr_Cfc = New_row("CFC")
                Dr_Cfc("DOCCFC") = "FAC"
                Dr_Cfc("TIPCFC") = "0"

                ' The invoice number comes from the "G" counter of Contador_Acu, and the customer
                ' is fixed at 8888.
                Dr_Cfc("NUMCFC") = Contador_Acu(False, "", "G", 3, "", "", "", "", "", "", "")
                Dr_Cfc("CLICFC") = 8888

                Ds2 = Get_Cli(Haycli, Dr_Cfc("CLICFC"), "*", False)

                If Not Haycli Then
                    Dr_Cfc("FPACFC") = Ds2.Tables(0).Rows(0).Item("FPACLI")
                    Dr_Cfc("AGECFC") = Ds2.Tables(0).Rows(0).Item("AGECLI")
                    Dr_Cfc("DIECFC") = Ds2.Tables(0).Rows(0).Item("DIXCLI")
                    Dr_Cfc("IVACFC") = Ds2.Tables(0).Rows(0).Item("IVACLI")
                    Dr_Cfc("REQCFC") = Ds2.Tables(0).Rows(0).Item("REQCLI")
                Else
                    Dr_Cfc("FPACFC") = 1
                    Dr_Cfc("AGECFC") = 1
                    Dr_Cfc("DIECFC") = 1
                    Dr_Cfc("IVACFC") = "S"
                    Dr_Cfc("REQCFC") = "N"
                End If

                Dr_Cfc("ESTCFC") = "P"
                Dr_Cfc("FECCFC") = Date.Today
                Dr_Cfc("HORCFC") = Hora()
                Dr_Cfc("NRECFC") = "FGAS-" & Num
                Dr_Cfc("EMPCFC") = Glo_Usu
                Dr_Cfc("TXTCFC") = "GASTOS FRA." & Num
                Dr_Cfc("SIISNCFC") = "N"
                QuitarNulos(Dr_Cfc, True, False, "")

                ' B records that a header was written. Later steps rely on it to recalculate
                ' totals and report the number.
                Graba("CFC", Dr_Cfc, "A", "", False, "", "", "", "", "")
                B = True

                ' The AFC row takes the supplier's name, CIF and address from the first row
                ' Get_Pro returns, so the supplier code must exist.
                Ds2 = Get_Pro(Ejer, Proveedor, "*", False)

                Dr = New_row("AFC")
                Dr("DOCAFC") = Dr_Cfc("DOCCFC")
                Dr("TIPAFC") = Dr_Cfc("TIPCFC")
                Dr("NUMAFC") = Dr_Cfc("NUMCFC")
                Dr("RZSAFC") = Cadena(Ds2.Tables(0).Rows(0).Item("RZSPRO"))
                Dr("CIFAFC") = Cadena(Ds2.Tables(0).Rows(0).Item("CIFPRO"))
                Dr("DIRAFC") = Cadena(Ds2.Tables(0).Rows(0).Item("DIRPRO"))
                Dr("POBAFC") = Cadena(Ds2.Tables(0).Rows(0).Item("POBPRO"))
                Dr("CPOAFC") = Cadena(Ds2.Tables(0).Rows(0).Item("CPOPRO"))
                Dr("OBSAFC") = "GASTOS FRA." & Num
                QuitarNulos(Dr, True, False, "")

                Graba("AFC", Dr, "", "", False, "", "", "", "", "")
                ' Line numbers start at 10 and step by 10, so three expense lines get 10, 20 and
                ' 30.
                Lin = 10
            End If

            ' This loop sits outside the header block. When Ds1 is empty it does not run, B stays
            ' False and no total or message follows.
            For Each Dr_Dfp In Ds1.Tables(0).Rows
                Dr = New_row("DFC")
                Dr("DOCDFC") = Dr_Cfc("DOCCFC")
                Dr("TIPDFC") = Dr_Cfc("TIPCFC")
                Dr("CDCDFC") = Dr_Cfc("NUMCFC")
                Dr("LINDFC") = Lin
                Lin += 10

                ' The ZGAS check runs once per line. If the article is missing, the user sees one
                ' message per expense line and the line is written with code "-".
                If Not Existe_Art("ZGAS") Then
                    MsgBox("DEBE DAR DE ALTA EL ARTÍCULO ZGAS")
                    Dr("CODDFC") = "-"
                Else
                    Dr("CODDFC") = "ZGAS"
                End If

                Dr("ALMDFC") = Par("WAL")

                Dr("DESDFC") = Cadena(Dr_Dfp("DESDFP")) & " " & Dr_Dfp("FECEARA") & " Bultos " & formato(Dr_Dfp("A_BULIARA"), "000", 0)

                ' With quantity 1 and the expense amount as price, Total_Linea derives the line
                ' total from these two values.
                Dr("CANDFC") = 1
                Dr("PREDFC") = Dr_Dfp("GASTOS")
                Dr("TOTDFC") = Total_Linea(Dr, "DFC", 2)

                QuitarNulos(Dr, True, False, "")
                Graba("DFC", Dr, "A", "", False, "", "", "", "", "")
            Next

            If B Then
                ' Totals are recalculated only after every DFC line is written, so the header
                ' reflects all expense lines.
                Actualiza_Totales_Doc("E", Dr_Cfc("DOCCFC"), Dr_Cfc("TIPCFC"), Dr_Cfc("NUMCFC"), 0, True, True)
                MsgBox("AVISO: Se ha generado la factura de gastos de cliente número " & Dr_Cfc("NUMCFC"))
            End If
        Else
            MsgBox("AVISO: Ya existe la factura de gastos (en clientes) " & Ds.Tables(0).Rows(0).Item("NUMCFC"))
        End If
    End Sub
    Private Sub Imprime_doc_Enlace(cdc As String, Num_ini As Double, Num_fin As Double, tipo As String, Copias As String, Modal As Boolean, Hora_ini As Double, Hora_fin As Double, Cond_Fecha As String, cond_adic As String)

        ' Es_Entrada decides which condition style is built below. Only "E" can use the one-by-one
        ' SQL path.
        Dim Es_Entrada As String = Set_Eor(cdc)

        Dim Condicion As String
        Dim Cond_Crystal As String
        Dim Listado As String

        Dim texto As String = TextoText("CRYSTALFOR")
        ' When no CRYSTALFOR text is configured, a default text string is passed to the report.
        If Nada(texto, False) Then texto = "(TEXTOS|N)"

        ' For CAC documents the CAMPOVALCLI flag is computed once and appended to Accesos_Varios.
        ' Later calls find "CAMPOVALCLI" already present and reuse it. The flag is S only when one
        ' of the listed company or development flags holds and CLI has more than one distinct
        ' VALCLI.
        If cdc = "CAC" And InStr(texto, "VALORA") = 0 Then
            If InStr(Accesos_Varios, "CAMPOVALCLI") = 0 Then
                If (Glo_DesarrolloBraletro Or Glo_Desarrollo Or Empresa("JALVIVO") Or Empresa("RALVAVIA")) And Sel("SELECT DISTINCT VALCLI FROM CLI", "", "", False, False, "", "", False).Tables(0).Rows.Count > 1 Then
                    Accesos_Varios += "|CAMPOVALCLI=S"
                Else
                    Accesos_Varios += "|CAMPOVALCLI=N"
                End If
            End If

            If InStr(Accesos_Varios, "CAMPOVALCLI=S") > 0 Then
                ' When the flag is S, VALORA is added as an extra entry inside the report text's
                ' parentheses.
                texto = "(" & Quita_Parentesis(texto) & "|VALORA|)"
            End If
        End If

        Listado = ""
        ' tipo "1" reads the parameter with a trailing 1. For example, cdc "CAC" reads LISCAC1
        ' instead of LISCAC.
        If tipo = "1" Then
            Condicion = Par("LIS" & cdc & "1")
        Else
            Condicion = Par("LIS" & cdc)
        End If
        ' This branch builds plain field names (last Construct argument False) for
        ' Imprime_Docs_Uno_A_Uno. The other branch builds Crystal {table.field} names for Imprime
        ' and Imprimir.
        If Es_Entrada = "E" And Mid(Par("ENLIMPRIND"), 1, 1) = "S" Then
            Cond_Crystal = _
            Quita_and(Construct(tipo, "TIP" & cdc, "A", False)) & Construct(Str(Num_ini) & ":" & Str(Num_fin), "NUM" & cdc, "N", False) & _
             Condicion_Crystal_Sql(cond_adic)

            ' The hour range is added only when both bounds are nonzero. A single zero bound drops
            ' the hour filter entirely.
            If Hora_ini <> 0 And Hora_fin <> 0 Then
                Cond_Crystal = Cond_Crystal & Construct(Str(Hora_ini) & ":" & Str(Hora_fin), "HOR" & cdc, "N", False)
            End If

            If Cond_Fecha <> "" Then
                Cond_Crystal = Cond_Crystal & Construct(Cond_Fecha, "FEC" & cdc, "F", False)
            End If

            ' With ENLIMPRIND exactly "S*" and no background task running, the report name keeps
            ' its first three characters followed by "*".
            If Par("ENLIMPRIND") = "S*" And Not Ejecutando_Tarea Then Condicion = Mid(Condicion, 1, 3) & "*"

            Imprime_Docs_Uno_A_Uno(Condicion, Copias, Cond_Crystal, cdc, "", "")
        Else
            Cond_Crystal = Quita_and(Construct(tipo, "{" & cdc & ".TIP" & cdc & "}", "A", True)) & Construct(Str(Num_ini) & ":" & Str(Num_fin), "{" & cdc & ".NUM" & cdc & "}", "N", True) & cond_adic

            ' In the Crystal path the hour filter also needs a real number range. When Num_ini
            ' equals Num_fin, only the number condition applies.
            If Cadena(Num_ini) <> Cadena(Num_fin) AndAlso (Hora_ini <> 0 And Hora_fin <> 0) Then
                Cond_Crystal = Cond_Crystal & Construct(Str(Hora_ini) & ":" & Str(Hora_fin), "{" & cdc & ".HOR" & cdc & "}", "N", True)
            End If

            If Cond_Fecha <> "" Then
                Cond_Crystal = Cond_Crystal & Construct(Cond_Fecha, "{" & cdc & ".FEC" & cdc & "}", "F", True)
            End If

            ' Under automatic printing, the caller's Modal is discarded. It becomes True only when
            ' the configured report parameter contains "*".
            If Par("ENLIMPRAUT") = "S" Then
                Modal = False

                If tipo = "1" Then
                    Condicion = Par("LIS" & cdc & "1")
                    If InStr(Condicion, "*") > 0 Then Modal = True
                    Imprime(Condicion, Cond_Crystal, Listado, "", texto, "", Copias, Modal, "", "", "", False, -1)
                Else
                    Condicion = Par("LIS" & cdc)
                    If InStr(Condicion, "*") > 0 Then Modal = True
                    Imprime(Condicion, Cond_Crystal, Listado, "", texto, "", Copias, Modal, "", "", "", False, -1)
                End If
            Else
                ' Background tasks print with Condicion from the LIS parameter. Interactive runs
                ' pass a report name pattern built from cdc, or LISCFC for the TELLATEC case.
                If Ejecutando_Tarea Then
                    Imprime(Condicion, Cond_Crystal, Listado, "", texto, "", Copias, Modal, "", "", "", False, -1)
                ElseIf tipo = "1" Then
                    Imprimir(cdc & "_1*", Cond_Crystal, Listado, "", texto, Copias, Modal)
                ElseIf Comm_Par5 = "DESDE M-CAC" And Empresa("TELLATEC") Then
                    Imprimir(Par("LISCFC"), Cond_Crystal, Listado, "", texto, Copias, Modal)
                Else
                    Imprimir(cdc & "*", Cond_Crystal, Listado, "", texto, Copias, Modal)
                End If
            End If
        End If
    End Sub
    Private Sub Enlace_Doc_Sel_Tyc(Cdc_ini As String, Doc_ini As String, Tip_ini As String, Cdc_fin As String, Doc_fin As String, Tip_fin As String, Num_ini As String, Num_fin As String, Cli_ini As String, Cli_fin As String, Die_ini As String, Die_fin As String, Fec_ini As String, Fec_fin As String, Fpa_ini As String, Fpa_fin As String, Age_ini As String, Age_fin As String, Sre_ini As String, Sre_fin As String, Estados_fpa As String, Tipo_enlace As String, Forma_enlace As String, Man_Aut As String, ByRef DsIni As DataSet, ByRef Wsel_Imp As String, Estado As String, Clave_Fac As String)

        Dim Sql As String
        Dim Eor As String
        Dim j As Short
        Dim Lon As Short
        Dim de As DataColumn
        Dim Cdc_ord As String
        Dim cos As DataSet
        Dim posd As Short
        Dim poso As Short


        de = New DataColumn

        ' The third character of Cdc_ini picks the side. "C" means customer documents in CDCTC;
        ' any other character means purchase documents in CDPTC.
        If Mid(Cdc_ini, 3, 1) = "C" Then
            Eor = "E"
            Cdc_ord = "CDCTC"
        Else
            Eor = "R"
            Cdc_ord = "CDPTC"
        End If

        If Not Nada(Sre_ini, False) Or Not Nada(Sre_fin, False) Then
            ' These updates change stored data. Before a series filter is applied, NULL series and
            ' series-number fields become ' ' so the range comparison can match them.
            Datos.Sql("UPDATE " & Cdc_ord & " SET SRE" & Cdc_ord & " = ' ' WHERE ( SRE" & Cdc_ord & " IS NULL )", "", False, True)
            Datos.Sql("UPDATE " & Cdc_ord & " SET NRE" & Cdc_ord & " = ' ' WHERE ( NRE" & Cdc_ord & " IS NULL )", "", False, True)
        End If

        If Nada(Estado, False) Then
            ' With no Estado given, every document except state 'X' is selected.
            Sql = "AND ESTCDCTC <> 'X'"
        Else
            Sql = Construct(Condicion_Pipes(Estado), "ESTCDCTC", "A", False)
        End If

        ' The query is written against CDCTC and CLI and renamed at the end. Every filter added
        ' before the renaming must use those placeholder names.
        Sql = "SELECT CDCTC.*,TOTCDCTC AS TOT, CLI.NOMCLI FROM CDCTC,CLI WHERE CLICDCTC = CODCLI " & Sql
        ' Wsel_Imp is the Crystal selection formula kept in step with Sql, so the printout matches
        ' the selected rows.
        Wsel_Imp = Quita_and(Construct("<X", "{CDCTC.ESTCDCTC}", "A", True))

        Sql = Sql & Construct(Doc_ini, "DOCCDCTC", "A", False)
        ' Each range filter applies only when both bounds are present, although only the start
        ' value is used for the type. The series filter further down applies when either bound is
        ' present.
        If Not Nada(Tip_ini, False) And Not Nada(Tip_fin, False) Then
            Sql = Sql & Construct(Tip_ini, "TIPCDCTC", "A", False)
            Wsel_Imp = Wsel_Imp & Construct(Tip_ini, "{CDCTC.TIPCDCTC}", "A", True)
        End If

        If Not Nada(Num_ini, False) And Not Nada(Num_fin, False) Then
            ' Equal bounds produce an "=" condition; otherwise an "ini:fin" range is passed to
            ' Construct.
            If Num_ini = Num_fin Then
                Sql = Sql & Construct("=" & Num_ini, "NUMCDCTC", "N", False)
                Wsel_Imp = Wsel_Imp & Construct("=" & Num_ini, "{CDCTC.NUMCDCTC}", "N", True)
            Else
                Sql = Sql & Construct(Num_ini & ":" & Num_fin, "NUMCDCTC", "N", False)
                Wsel_Imp = Wsel_Imp & Construct(Num_ini & ":" & Num_fin, "{CDCTC.NUMCDCTC}", "N", True)
            End If
        End If

        If Not Nada(Cli_ini, False) And Not Nada(Cli_fin, False) Then
            Sql = Sql & Construct(Cli_ini & ":" & Cli_fin, "CLICDCTC", "N", False)
            Wsel_Imp = Wsel_Imp & Construct(Cli_ini & ":" & Cli_fin, "{CDCTC.CLICDCTC}", "N", True)
        End If

        If Not Nada(Die_ini, False) And Not Nada(Die_fin, False) Then
            Sql = Sql & Construct(Die_ini & ":" & Die_fin, "DIECDCTC", "N", False)
            Wsel_Imp = Wsel_Imp & Construct(Die_ini & ":" & Die_fin, "{CDCTC.DIECDCTC}", "N", True)
        End If

        If Not Nada(Fec_ini, False) And Not Nada(Fec_fin, False) Then
            Sql = Sql & Construct(Fec_ini & ":" & Fec_fin, "FECCDCTC", "F", False)
            Wsel_Imp = Wsel_Imp & Construct(Fec_ini & ":" & Fec_fin, "{CDCTC.FECCDCTC}", "F", True)
        End If

        If Not Nada(Fpa_ini, False) And Not Nada(Fpa_fin, False) Then
            Sql = Sql & Construct(Fpa_ini & ":" & Fpa_fin, "FPACDCTC", "N", False)
            Wsel_Imp = Wsel_Imp & Construct(Fpa_ini & ":" & Fpa_fin, "{CDCTC.FPACDCTC}", "N", True)
        End If

        If Not Nada(Age_ini, False) And Not Nada(Age_fin, False) Then
            Sql = Sql & Construct(Age_ini & ":" & Age_fin, "AGECDCTC", "N", False)
            Wsel_Imp = Wsel_Imp & Construct(Age_ini & ":" & Age_fin, "{CDCTC.AGECDCTC}", "N", True)
        End If

        If Not Nada(Sre_ini, False) Or Not Nada(Sre_fin, False) Then
            Sql = Sql & Construct(Sre_ini & ":" & Sre_fin, "SRECDCTC", "A", False)
            Wsel_Imp = Wsel_Imp & Construct(Sre_ini & ":" & Sre_fin, "{CDCTC.SRECDCTC}", "A", True)
        End If

        If Not Nada(Clave_Fac, False) Then
            ' Commas in Clave_Fac become pipes for Construct. This filter goes into Sql only, not
            ' into Wsel_Imp.
            Sql = Sql & Construct(Replace(Clave_Fac, ",", "|"), "FACCLI", "A", False)
        End If

        If Not Nada(Estados_fpa, False) Then
            ' Each character of Estados_fpa is one state. For example, "AB" yields EXISTS (... AND
            ' (ESTFPA = 'A' OR ESTFPA = 'B')).
            Sql = Sql & " AND EXISTS (SELECT * FROM FPA WHERE CODFPA = FPACDCTC AND (ESTFPA = '" & Replace(Mid(Estados_fpa, 1, 1), "'", "''") & "'"
            Wsel_Imp = Wsel_Imp & " AND (" & Quita_and(Construct("'" & Mid(Estados_fpa, 1, 1) & "'", "{CDCTC.ESTFPA}", "A", True))
            Lon = Len(Estados_fpa)

            For j = 2 To Lon
                Sql = Sql & " OR ESTFPA = '" & Replace(Mid(Estados_fpa, j, 1), "'", "''") & "'"
                Wsel_Imp = Wsel_Imp & " OR " & Quita_and(Construct("'" & Mid(Estados_fpa, j, 1) & "'", "{CDCTC.ESTFPA}", "A", True))
            Next

            Sql = Sql & ")) "
            Wsel_Imp = Wsel_Imp & ")"
        End If

        ' Only "U" links sort by grouping fields. Otherwise rows are sorted by number only when a
        ' number range was given.
        If Tipo_enlace = "U" Then
            If Empresa("PIZZA") Then
                Sql = Sql & " ORDER BY CLICDCTC, DIECDCTC, FECCDCTC, AGECDCTC, FPACDCTC, NUMCDCTC"
            Else
                If Forma_enlace = "SRE" Then
                    Sql = Sql & " ORDER BY SRECDCTC, CLICDCTC"
                Else
                    If Forma_enlace = "DIR" Then
                        Sql = Sql & " ORDER BY CLICDCTC, DIECDCTC, NUMCDCTC"
                    Else
                        Sql = Sql & " ORDER BY CLICDCTC, FPACDCTC, AGECDCTC, FECCDCTC, NUMCDCTC"
                    End If
                End If
            End If
        Else
            If Num_ini <> Num_fin Then Sql = Sql & " ORDER BY NUMCDCTC"
        End If

        ' CDCTC is replaced before CLI. On the purchase side, CLICDCTC first becomes CLICDPTC and
        ' then PROCDPTC, while CODCLI, NOMCLI and FACCLI become CODPRO, NOMPRO and FACPRO.
        Sql = Replace(Sql, "CDCTC", Cdc_ord)
        Wsel_Imp = Replace(Wsel_Imp, "CDCTC", Cdc_ord)

        If Eor = "R" Then
            Sql = Replace(Sql, "CLI", "PRO")
            Wsel_Imp = Replace(Wsel_Imp, "CLI", "PRO")
        End If

        DsIni = Sel(Sql, "", "", False, False, "", "", False)

        If DsIni.Tables(0).Rows.Count > 1 Then
            ' The FROM-to-ORDER BY part of the final query is reused to count distinct delivery
            ' addresses. When there is no ORDER BY, it runs to the end of the string.
            posd = InStr(Sql, "FROM")
            If posd > 0 Then
                poso = InStr(Sql, "ORDER BY")
                If poso = 0 Then poso = Len(Sql) + 1
                cos = Sel(Replace("SELECT DISTINCT (DIECDCTC) " & Mid(Sql, posd, poso - posd), "CDCTC", Cdc_ord), "", "", False, False, "", "", False)
                If cos.Tables(0).Rows.Count > 1 Then
                    MsgBox("*** AVISO *** Existen " & cos.Tables(0).Rows.Count & " diferentes direcciones de envío en los documentos seleccionados", MsgBoxStyle.Information)
                End If
            End If
        End If

        Dim c1 As New DataColumn
        c1.DataType = System.Type.GetType("System.String")
        c1.ColumnName = "SEL"

        ' Manual mode starts every row unselected ("N"); any other mode preselects every row
        ' ("S").
        If Man_Aut = "M" Then
            c1.DefaultValue = "N"
        Else
            c1.DefaultValue = "S"
        End If

        DsIni.Tables(0).Columns.Add(c1)

    End Sub
End Class
