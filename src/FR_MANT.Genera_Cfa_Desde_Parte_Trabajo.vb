' Builds one fabrication document, a CFA header with DF1 lines, from the finished work-part lines
' (CPAR/DPAR) in a date range. It stops early if a document with the range's reference already
' exists or if any part line in the range is unfinished. Finished lines are summed per produced
' article into DF1 lines. DF2 is then filled by Df1_Df2_Carga_Escandallo and overwritten with
' summed hours and averaged prices. The header is saved with state "P" first and rewritten as "X"
' afterwards, before Actualiza_Cfa_Segun_Dpar_Periodo runs on the same range.
Imports System.Data.SqlClient
Imports CrystalDecisions.CrystalReports.Engine

Partial Public Class FR_MANT
    Inherits System.Windows.Forms.Form

    Private Sub Genera_Cfa_Desde_Parte_Trabajo(ByVal FecIni As String, ByVal FecFin As String)
        Dim Anou As Integer = 0
        Dim Rs As DataSet
        Dim DR1 As DataRow
        Dim Rsa As DataSet
        Dim DrA As DataRow
        Dim Dr As DataRow
        Dim Wart As String
        Dim WLin As Integer
        Dim Av As Boolean
        Dim Wnacfa As Integer = 0
        ' The reference is "DPA" plus both dates in yyyymmdd form joined by a hyphen, so the same
        ' range always gives the same reference and the duplicate check below can detect a rerun.
        Dim WNreCFA As String = "DPA" & Comun_Publico.formato(FecIni, "yyyymmdd", 0) & "-" & Comun_Publico.formato(FecFin, "yyyymmdd", 0)
        Rs = Datos.Sel("SELECT * FROM CFA WHERE NRECFA = '" & Texto_Sql(WNreCFA) & "'", "", "", False, False, "", "", False)
        If Rs.Tables(0).Rows.Count > 0 Then
            MsgBox("AVISO: Parte de fabricación referencia " & WNreCFA & " ya había sido generado")
            Exit Sub
        End If
        ' A part line counts as unfinished when HFIRDPAR is null or zero.
        Rs = Datos.Sel("SELECT * FROM DPAR WHERE ISNULL(HFIRDPAR,0) = 0 " & Comun_Publico.Construct(FecIni & ":" & FecFin, "FECDPAR", "F", False), "", "", False, False, "", "", False)
        If Rs.Tables(0).Rows.Count > 0 Then
            MsgBox("AVISO: Hat partes de trabajo sin finalizar en ese periodo. Finalice los trabajos antes de generar los partes")
            Exit Sub
        End If

        Rarena()

        ' Only finished lines not yet linked to a document (NUMCFADPAR null or zero) and not
        ' belonging to blocked clients are grouped, giving one row per produced article.
        Rs = Datos.Sel("SELECT ARTCESDPAR, SUM(CANCESDPAR) AS CANTIDAD FROM CPAR INNER JOIN CLI ON CLICPAR = CODCLI INNER JOIN DPAR ON NUMCPAR = NUMDPAR  " & _
                        " WHERE ISNULL(BLQCLI,'') <> 'S' AND ISNULL(NUMCFADPAR,0) = 0 " & Comun_Publico.Construct(FecIni & ":" & FecFin, "FECCPAR", "F", False) & " AND ISNULL(HFIRDPAR,0) <> 0 " & _
                        " GROUP BY ARTCESDPAR", "", "", False, False, "", "", False)
        If Rs.Tables(0).Rows.Count = 0 Then
            MsgBox("No hay datos para generar partes de fabricación")
            Exit Sub
        End If

        DR1 = Datos.New_row("CFA")
        DR1("DOCCFA") = Comun_Publico.Par("FABTIPORD")
        DR1("TIPCFA") = "0"
        DR1("NUMCFA") = Comun_Publico.Contador_Acu(Av, "", "G", 96, "", "", "", "", "", "", "")
        ' Anou is still zero here, so it always takes the new number and the closing message shows
        ' the same number twice.
        If Anou = 0 Then Anou = DR1("NUMCFA")

        Wnacfa = DR1("NUMCFA")
        DR1("ESTCFA") = "P"
        DR1("FECCFA") = FecFin
        DR1("HORCFA") = Comun_Publico.Valor_00(Dato_Especial("!HORA", "", "", True, "", "", "", "", 0))

        DR1("NRECFA") = WNreCFA
        ' The parameter value "!P-WAL" redirects the origin warehouse to the WAL parameter.
        If Comun_Publico.Par("CFAALMORI") = "!P-WAL" Then
            DR1("ORICFA") = Comun_Publico.Par("WAL")
        Else
            DR1("ORICFA") = Comun_Publico.Par("CFAALMORI")
        End If
        DR1("DESCFA") = Comun_Publico.Par("WAL")
        DR1("EMPCFA") = Comun_Publico.Glo_Usu
        DR1("PROCFA") = 999999
        QuitarNulos(DR1, True, False, "")
        Datos.Graba("CFA", DR1, "A", "", False, "", "", "", "", "")

        WLin = 0
        For Each Dr In Rs.Tables(0).Rows
            ' Line numbers step by ten: 10, 20, 30 and so on.
            WLin = WLin + 10
            DrA = Datos.New_row("DF1")
            DrA("DOCDF1") = DR1("DOCCFA")
            DrA("TIPDF1") = DR1("TIPCFA")
            DrA("CFADF1") = DR1("NUMCFA")
            DrA("LINDF1") = WLin

            DrA("CODDF1") = Dr("ARTCESDPAR")
            DrA("CANDF1") = Dr("CANTIDAD")
            DrA("ALMDF1") = Comun_Publico.Par("WAL")
            DrA("FECDF1") = DR1("FECCFA")
            Wart = Comun_Publico.Cadena(Dr("ARTCESDPAR"))
            ' An empty article code becomes "-" so the lookup and description still get a value.
            If Wart = "" Then Wart = "-"
            DrA("DESDF1") = Wart
            Rsa = Datos.Get_Art(Av, Wart, "*", False)
            ' When the lookup leaves Av False, the article's description is appended after the
            ' code, and the result is cut to 65 characters.
            If Av = False Then DrA("DESDF1") = Mid(DrA("DESDF1") + " " & Rsa.Tables(0).Rows(0)("DESART"), 1, 65)
            QuitarNulos(DrA, True, False, "")

            Datos.Graba("DF1", DrA, "A", "", False, "", "", "", "", "")
        Next

        ' The DF2 rows filled here are the ones the update loop below matches by document, type,
        ' number, parent article and component.
        Comun_Publico.Df1_Df2_Carga_Escandallo(DR1("DOCCFA"), DR1("TIPCFA"), DR1("NUMCFA"), Comun_Publico.Par("WAL"), DR1("CLICFA"), "", 0)

        Rs = Datos.Sel("SELECT ARTCESDPAR, ARTDPAR, SUM(CANCESDPAR) AS CANTIDADFABRICADA, SUM(CANDPAR) AS CANTIDADHORAS, SUM(CANDPAR*PREDPAR) AS IMPORTE FROM CPAR INNER JOIN DPAR ON NUMCPAR = NUMDPAR  " & _
                        " WHERE ISNULL(NUMCFADPAR,0) = 0 " & Comun_Publico.Construct(FecIni & ":" & FecFin, "FECCPAR", "F", False) & " AND ISNULL(HFIRDPAR,0) <> 0 " & _
                        " GROUP BY ARTCESDPAR, ARTDPAR", "", "", False, False, "", "", False)
        Dim WPRE As Double
        For Each Dr In Rs.Tables(0).Rows
            ' The price is the hour-weighted average, for example an amount of 45 over 3 hours
            ' gives 15. With zero hours the price is zero and only the quantity is written,
            ' leaving the loaded price in place.
            If Dr("CANTIDADHORAS") = 0 Then
                WPRE = 0
            Else
                WPRE = Dr("IMPORTE") / Dr("CANTIDADHORAS")
            End If
            If WPRE = 0 Then
                Datos.Sql("UPDATE DF2 SET CANDF2 = " & Comun_Publico.Valor_Update(Dr("CANTIDADHORAS")) & _
                          " WHERE DOCDF2 = '" & Texto_Sql(DR1("DOCCFA")) & "' AND TIPDF2 = '" & Texto_Sql(DR1("TIPCFA")) & _
                          "' AND CFADF2 = " & DR1("NUMCFA") & " AND DF1DF2 = '" & Texto_Sql(Dr("ARTCESDPAR")) & _
                          "' AND CODDF2 = '" & Texto_Sql(Dr("ARTDPAR")) & "'", "", False, True)
            Else
                Datos.Sql("UPDATE DF2 SET CANDF2 = " & Comun_Publico.Valor_Update(Dr("CANTIDADHORAS")) & ", PREDF2 = " & Comun_Publico.Valor_Update(WPRE) & _
                          " WHERE DOCDF2 = '" & Texto_Sql(DR1("DOCCFA")) & "' AND TIPDF2 = '" & Texto_Sql(DR1("TIPCFA")) & _
                          "' AND CFADF2 = " & DR1("NUMCFA") & " AND DF1DF2 = '" & Texto_Sql(Dr("ARTCESDPAR")) & _
                          "' AND CODDF2 = '" & Texto_Sql(Dr("ARTDPAR")) & "'", "", False, True)
            End If
        Next

        ' This runs after the DF2 updates, so it sees the adjusted quantities and prices.
        Actualiza_Cfa(DR1("DOCCFA"), DR1("TIPCFA"), DR1("NUMCFA"), 0)

        DR1("ESTCFA") = "X"
        QuitarNulos(DR1, True, False, "")
        ' Mode "S" with ESTCFA rewrites the saved header, moving it from "P" to "X".
        Datos.Graba("CFA", DR1, "S", "", True, "", "ESTCFA", "", "", "")

        Actualiza_Cfa_Segun_Dpar_Periodo(FecIni, FecFin)

        Rnormal()

        MsgBox("Parte de fabricación generado " & Anou & " al " & Wnacfa)
        MsgBox("Puede usar ahora la opción 'Actualiza Costes según Contab. y Horas Trabajadores' para actualizar los tiempos en los escandallos estándar.")
    End Sub

End Class
