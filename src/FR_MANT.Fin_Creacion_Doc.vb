Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports System.Data.SqlClient
Imports System.Data.OleDb

Imports System.Drawing.Printing
Imports WinSCP
Imports Gma.QrCodeNet.Encoding
Imports Gma.QrCodeNet.Encoding.Windows.Render
Imports System.Security.Cryptography
Imports MailKit.Security
Imports MailKit.Net.Smtp
Imports MimeKit
Imports MimeKit.Utils
Imports System.Windows.Forms


Partial Public Class FR_MANT
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Finishes a document that has just been created and returns its header row after the totals
    ''' are recalculated. It returns Nothing at once when Paso_Previo is set, and also when
    ''' Actualiza_Totales_Doc gives no row; callers must handle Nothing. Otro_Dnum_I and Otro_Dnum_F
    ''' are passed on by reference only to Cambia_Serie. Fecha_Doc_Origen is used only for the rate
    ''' update near the end.
    ''' </summary>
    Public Function Fin_Creacion_Doc(Eor_Fac As String, Doc As String, Tip As String, Num As String, Vd2 As Double, DsCop As DataSet, ByRef Otro_Dnum_I As Integer, ByRef Otro_Dnum_F As Integer, Paso_Previo As Boolean, Fecha_Doc_Origen As String) As DataRow
        Dim Ficp As String
        Dim Ficd As String
        Dim Dt1 As DataSet
        Dim Dt2 As DataSet
        Dim Dc As DataRow
        Dim Rs1 As DataRow
        Dim Serie As String
        Dim Bloqueo As Boolean
        Dim Bloqueos As Boolean
        Dim Nueva_Vd0 As String
        Dim Nueva_Vd1 As String
        Dim Total_Cobro As Double
        Dim Bloq As Boolean
        Dim I As Short
        Dim Cli_Pro As String
        Dim EnIfs As Boolean

        ' Returning here happens before anything is written or unlocked, so a previous-step call
        ' leaves the document untouched.
        If Paso_Previo Then
            Fin_Creacion_Doc = Nothing
            Exit Function
        End If

        ' "E" selects the customer columns of DsCop (suffix CLI, e.g. "IM1FPA" + "CLI"); any other
        ' value selects the PRO columns.
        If Eor_Fac = "E" Then
            Cli_Pro = "CLI"
        Else
            Cli_Pro = "PRO"
        End If

        ' EnIfs is passed only to Actualiza_Totales_Doc. It is False for just one installation
        ' tested through Comun_Publico.Empresa.
        If Comun_Publico.Empresa("MATRIC") Then
            EnIfs = False
        Else
            EnIfs = True
        End If
        ' Later code builds most column names by appending these table names, e.g. "TOT" + "CFC"
        ' gives TOTCFC, so Ficp and Ficd must match the real tables.
        Ficp = Comun_Publico.Set_Fic_Cab(Doc, Eor_Fac)
        Ficd = Comun_Publico.Set_Fic_Det(Doc, Eor_Fac)
        Dt2 = Nothing

        If Comun_Publico.SqlServer And Eor_Fac = "R" And Ficp = "CFP" Then
            Datos.Sql("DELETE FROM DGEX WHERE DOCDGEX = '" & Doc & "' AND TIPDGEX = '" & Tip & "' AND NUMDGEX = " & Num)
            Datos.Sql("INSERT INTO DGEX SELECT DOCCFP, TIPCFP, NUMCFP, (NUMCAP * 100) + X.LINDGEX, X.CODDGEX, X.DESDGEX, X.FECDGEX, X.IMPDGEX " &
                        "FROM CFP INNER JOIN CAP ON VA0CAP = DOCCFP AND VA1CAP = TIPCFP AND VA2CAP = NUMCFP " &
                        "INNER JOIN DGEX X ON DOCCAP = DOCDGEX AND TIPCAP = TIPDGEX AND NUMCAP = NUMDGEX " &
                        "WHERE DOCCFP = '" & Doc & "' AND TIPCFP = '" & Tip & "' AND NUMCFP = " & Num)
        End If

        ' Replace swaps every "DDC" in the statement for Ficd, column names included. With Ficd
        ' "DAC" the statement becomes DELETE FROM DAC WHERE DOCDAC ... AND CODDAC = 'PORTES'. This
        ' runs before totals are recalculated.
        If (Comun_Publico.Empresa("ZENDARO") Or Comun_Publico.Empresa("SAMOA")) AndAlso Ficp = "CAC" Then
            Datos.Sql(Replace("DELETE FROM DDC WHERE DOCDDC = '" & Doc & "' AND TIPDDC = '" & Tip & "' AND CDCDDC = " & Num & " AND CODDDC = 'PORTES'", "DDC", Ficd, 1, -1))
        End If

        ' Recalculates the totals and reloads the header. When no row comes back, the function
        ' stops here with a message and skips every later step, DesBloquea_Doc included.
        Rs1 = Version7.Actualiza_Totales_Doc(Eor_Fac, Doc, Tip, Num, Vd2, No_Hagas_Activated, EnIfs)
        If Rs1 Is Nothing Then
            MsgBox("AVISO: No se creó el documento " + Doc + "-" + Tip + "-" + Num)
            Return Nothing
        End If

        ' For an issued CFC, picks a payment method from the thresholds in DsCop. IM1FPA is the
        ' lower bound for CODFP1, and IM2FPA is its upper bound (0 means none). Example with IM1
        ' 100 and IM2 500: a total of 300 gets CODFP1, and 600 fails this test but gets CODFP2
        ' below.
        If Eor_Fac = "E" And Ficp = "CFC" Then
            If Rs1.Item("TOT" + Ficp) > 0 And Not Comun_Publico.Nada(DsCop.Tables(0).Rows(0).Item("IM1FPA" + Cli_Pro), True) And Not Comun_Publico.Nada(DsCop.Tables(0).Rows(0).Item("CODFP1" + Cli_Pro), True) Then
                If Rs1.Item("TOT" + Ficp) >= Valor_00(DsCop.Tables(0).Rows(0).Item("IM1FPA" + Cli_Pro)) And (Rs1.Item("TOT" + Ficp) <= Valor_00(DsCop.Tables(0).Rows(0).Item("IM2FPA" + Cli_Pro)) Or Valor_00(DsCop.Tables(0).Rows(0).Item("IM2FPA" + Cli_Pro)) = 0) Then
                    Rs1.Item("FPA" + Ficp) = DsCop.Tables(0).Rows(0).Item("CODFP1" + Cli_Pro)
                    Datos.Sql("UPDATE CFC SET FPACFC = " & Rs1.Item("FPA" + Ficp) & " WHERE DOCCFC = '" & Doc & "' AND TIPCFC = '" & Tip & "' AND NUMCFC = " & Num)
                    ' The header is reloaded after each update so that the next comparison reads
                    ' the recomputed TOT.
                    Rs1 = Version7.Actualiza_Totales_Doc(Eor_Fac, Doc, Tip, Num, Vd2, No_Hagas_Activated, EnIfs)
                End If
                ' Takes effect after the first rule, so a total equal to IM2FPA first gets CODFP1
                ' and is then overwritten with CODFP2 (500 >= 500).
                If Not Comun_Publico.Nada(DsCop.Tables(0).Rows(0).Item("IM2FPA" + Cli_Pro), True) And Not Comun_Publico.Nada(DsCop.Tables(0).Rows(0).Item("CODFP2" + Cli_Pro), True) Then
                    If Rs1.Item("TOT" + Ficp) >= Valor_00(DsCop.Tables(0).Rows(0).Item("IM2FPA" + Cli_Pro)) Then
                        Rs1.Item("FPA" + Ficp) = DsCop.Tables(0).Rows(0).Item("CODFP2" + Cli_Pro)
                        Datos.Sql("UPDATE CFC SET FPACFC = " & Rs1.Item("FPA" + Ficp) & " WHERE DOCCFC = '" & Doc & "' AND TIPCFC = '" & Tip & "' AND NUMCFC = " & Num)
                        Rs1 = Version7.Actualiza_Totales_Doc(Eor_Fac, Doc, Tip, Num, Vd2, No_Hagas_Activated, EnIfs)
                    End If
                End If
            End If
        End If


        ' For one installation, a received FAC is linked through Procesa_Funcion to every CAP of
        ' the same supplier whose ESTCAP is 'P', one call per CAP number.
        If Comun_Publico.Empresa("VELLEZA") And Eor_Fac = "R" And Doc = "FAC" Then
            Dt1 = Datos.Get_Cab(Bloq, Doc, Tip, Num, Eor_Fac)
            Dt2 = Datos.Sel("SELECT NUMCAP FROM CAP WHERE ESTCAP = 'P' AND PROCAP = " & Dt1.Tables(0).Rows(0).Item("PROCFP"))
            For Each Dc In Dt2.Tables(0).Rows
                Procesa_Funcion("(FUN-ENLACE-C-A=CAP|ALB|" & Dt1.Tables(0).Rows(0).Item("TIPCFP") & "|CFP|FAC|" & Dt1.Tables(0).Rows(0).Item("TIPCFP") & "|" & Dc.Item("NUMCAP") & "|" & Dc.Item("NUMCAP") & "||||||||||||||E||||N||!HOY|0|0|" & Dt1.Tables(0).Rows(0).Item("NUMCFP") & "|A|0||)")
            Next
        End If

        ' For one installation, an issued FAC goes through two steps: a weight summary line for
        ' customers with FACCLI "2", then a text summary written to AVICFC.
        If Comun_Publico.Empresa("LAVAN") And Eor_Fac = "E" And Doc = "FAC" Then
            Dt1 = Datos.Get_Cab(Bloq, Doc, Tip, Num, Eor_Fac)
            ' When Get_Cab reports the header as locked, the customer lookup and the summary line
            ' are skipped. The second test also catches a lock reported by Get_Cli.
            If Not Bloq Then
                Dt2 = Datos.Get_Cli(Bloq, Dt1.Tables(0).Rows(0).Item("CLICFC"))
            End If
            If Not Bloq Then
                If Dt2.Tables(0).Rows(0).Item("FACCLI") = "2" Then
                    ' Zeroes every line total so that only the summary line added below carries
                    ' the base amount.
                    Datos.Sql("UPDATE DFC SET TOTDFC = 0 WHERE DOCDFC = '" & Doc & "' AND TIPDFC = '" & Tip & "' AND CDCDFC = " & Num)
                    Dt2 = Datos.Sel("SELECT SUM(CANDFC * PESART) FROM DFC, ART WHERE CODDFC <> '-' AND CODDFC = CODART AND DOCDFC = '" & Doc & "' AND TIPDFC = '" & Tip & "' AND CDCDFC = " & Num)
                    Dc = Datos.New_row("DFC")
                    Dc.Item("DOCDFC") = Doc
                    Dc.Item("TIPDFC") = Tip
                    Dc.Item("CDCDFC") = Num
                    ' Numbering one past the current maximum puts the summary line last.
                    Dc.Item("LINDFC") = 1 + Datos.Max_Campo("DFC", "LINDFC", "DOCDFC = '" & Doc & "' AND TIPDFC = '" & Tip & "' AND CDCDFC = " & Num)
                    Dc.Item("CODDFC") = "-"
                    Dc.Item("DESDFC") = "**** TOTAL KILOS ****"
                    ' Quantity is the sum of CAN * PES over the article lines, divided by 100.
                    ' Example: a sum of 25000 gives 250, and with BAICFC 500 the price is 2. A
                    ' zero quantity gives price 0 instead of a division by zero.
                    Dc.Item("CANDFC") = If(IsDBNull(Dt2.Tables(0).Rows(0).Item(0)), 0, Dt2.Tables(0).Rows(0).Item(0)) / 100
                    Dc.Item("PREDFC") = If(CDbl(Dc.Item("CANDFC")) = 0, 0, Dt1.Tables(0).Rows(0).Item("BAICFC") / Dc.Item("CANDFC"))
                    Dc.Item("TOTDFC") = Dt1.Tables(0).Rows(0).Item("BAICFC")
                    Dc.Item("ALMDFC") = Par("WAL")
                    QuitarNulos(Dc)
                    Datos.Graba("DFC", Dc, "A")
                End If
            End If

            ' Every detail line whose description contains "****** N" adds the trimmed 7
            ' characters from position 20, in parentheses and followed by a space. Two such lines
            ' give "(a) (b) ". This runs even when the summary line above was skipped.
            Serie = ""
            Dt2 = Datos.Get_Det_All(Bloq, Doc, Tip, Num, Eor_Fac)
            For Each Dc In Dt2.Tables(0).Rows
                If InStr(Dc.Item("DESDFC"), "****** N") > 0 Then
                    Serie = Serie & "(" & Trim(Mid(Dc.Item("DESDFC"), 20, 7)) & ") "
                End If
            Next
            Dt1.Tables(0).Rows(0).Item("AVICFC") = Serie
            Datos.Graba("CFC", Dt1.Tables(0).Rows(0), "")
        End If

        ' Only warns when the article lines (excluding '-' and PORTES) belong to more than one
        ' family. The document is still finished.
        If (Comun_Publico.Empresa("ZENDARO") Or Comun_Publico.Empresa("SAMOA")) And Eor_Fac = "E" Then
            Dt2 = Datos.Sel("SELECT DISTINCT FAMART FROM DFC, ART, FAM WHERE (CODDFC <> '-' AND CODDFC <> 'PORTES') AND FAMART = CODFAM AND CODDFC = CODART AND DOCDFC = '" & Doc & "' AND TIPDFC = '" & Tip & "' AND CDCDFC = " & Num)
            If Dt2.Tables(0).Rows.Count > 1 Then
                MsgBox("AVISO: El documento " + Num + " tiene más de una familia", MsgBoxStyle.Critical)
            End If
        End If

        ' Bloqueo marks issued FA documents with a negative total. For one installation it also
        ' marks a zero total that has negative quantities on family 1101 articles.
        Bloqueo = False
        If Mid(Doc, 1, 2) = "FA" And Eor_Fac = "E" Then
            If Rs1.Item("TOT" + Ficp) < 0 Then Bloqueo = True
            If Comun_Publico.Empresa("CASTILLO") Then
                'En esta cooperativa serian bloqueadas notas de credito sin importe pero si clases con kilos
                If Rs1.Item("TOT" + Ficp) = 0 Then
                    Dt2 = Datos.Sel("SELECT COUNT(*) FROM DFC INNER JOIN ART ON CODDFC = CODART WHERE DOCDFC = '" & Doc & "' AND TIPDFC = '" & Tip & "' AND CDCDFC = " & Num & " AND CANDFC < 0 AND FAMART = 1101")
                    If Dt2.Tables(0).Rows(0).Item(0) > 0 Then
                        Bloqueo = True
                    End If
                End If
            End If
        End If
        ' FAT documents are never moved. FAC-RECTIF "S" always moves, "N" never does, and "X" asks
        ' with No as the default. Any other value acts like "N". A document already in series R is
        ' left as it is.
        If Bloqueo And Rs1.Item("DOC" + Ficp) <> "FAT" Then
            Bloqueos = False
            If Par("FAC-RECTIF") = "S" Then
                Bloqueos = True
            ElseIf Par("FAC-RECTIF") = "N" Then
                Bloqueos = False
            ElseIf Par("FAC-RECTIF") = "X" Then
                If MsgBoxResult.Yes = MsgBox("AVISO : El documento " & Rs1.Item("DOC" + Ficp) & "-" & Rs1.Item("TIP" + Ficp) & "-" & Rs1.Item("NUM" + Ficp) & " es negativo. ¿Desea pasarlo a la serie de facturas rectificativas?" & vbCr & _
                                             "Modifique el parámetro FAC-RECTIF para que no salga esta pregunta", MsgBoxStyle.YesNo + MsgBoxStyle.DefaultButton2) Then Bloqueos = True
            End If
            If Bloqueos And Rs1.Item("SER" + Ficp) <> "R" Then
                Version7.Cambia_Serie(Eor_Fac, Rs1.Item("DOC" + Ficp), Rs1.Item("TIP" + Ficp), Rs1.Item("NUM" + Ficp), "R", Otro_Dnum_I, Otro_Dnum_F, Me.IdPantalla)
            End If
        End If

        ' For a SQL Server TIC with Vd2 set, VD0CAC/VD1CAC and Vd2 identify another document. The
        ' amount already collected on that document is compensated against this one.
        If Comun_Publico.SqlServer And Doc = "TIC" And Vd2 <> 0 Then

            Dt2 = Datos.Sel("SELECT VD0CAC, VD1CAC FROM CAC WHERE DOCCAC = '" & Doc & "' AND TIPCAC = '" & Tip & "' AND NUMCAC = " & Num)
            Nueva_Vd0 = Dt2.Tables(0).Rows(0).Item("VD0CAC")
            Nueva_Vd1 = Dt2.Tables(0).Rows(0).Item("VD1CAC")

            Dt2 = Datos.Sel("SELECT ISNULL(SUM(IMPCOB),0) FROM COB WHERE DOCCOB = '" & Nueva_Vd0 & "' AND TIPCOB = '" & Nueva_Vd1 & "' AND CDCCOB = " & Vd2)

            ' The compensated amount is the smaller of this total and the collected sum. Example:
            ' a total of 80 with 100 collected gives 80, and nothing is written when the sum is
            ' zero.
            If Dt2.Tables(0).Rows(0).Item(0) <> 0 Then
                If Rs1.Item("TOT" + Ficp) > Dt2.Tables(0).Rows(0).Item(0) Then
                    Total_Cobro = Dt2.Tables(0).Rows(0).Item(0)
                Else
                    Total_Cobro = Rs1.Item("TOT" + Ficp)
                End If
                ' Three COB rows are written: a negative '02' entry on the other document, a '77'
                ' entry there with IMPCOB 0 and the negative amount in VIMPCOB, and a positive
                ' '02' entry on this document. Each ORDCOB is the next value for NRCCOB 1.
                Datos.Sql("INSERT INTO COB (DOCCOB,TIPCOB,CDCCOB,NRCCOB,ORDCOB,CLICOB,FPACOB,FECCOB,HOYCOB,CAJCOB,HORCOB, OPECOB,IMPCOB,BDECOB,AGECOB,USUCOB,ESTCCOB,CTRCOB,JUSCOB,OBSCOB) " &
                            "VALUES (  '" & Nueva_Vd0 & "','" & Nueva_Vd1 & "'," & Vd2 & ", 1, (SELECT ISNULL(MAX(ORDCOB),0)+1 FROM COB WHERE DOCCOB = '" & Nueva_Vd0 & "' AND TIPCOB = '" & Nueva_Vd1 & "' AND CDCCOB = " & Vd2 & " AND NRCCOB = 1), " _
                                & Rs1.Item("CLICAC") & ", " & Rs1.Item("FPACAC") & ", DBO.FN_FECHA(GETDATE()), DBO.FN_FECHA(GETDATE()), 0, DBO.FN_HORA(),  " _
                                & "'02', " & Comun_Publico.Valor_Str(-Total_Cobro) & ", '', " & Rs1.Item("AGECAC") & ", '" & Glo_Usu & "', 'X', 0, '', 'COMPENSACIÓN DOC:" & Doc & "-" & Tip & "-" & Num & "')" & _
                                "")
                Datos.Sql("INSERT INTO COB (DOCCOB,TIPCOB,CDCCOB,NRCCOB,ORDCOB,CLICOB,FPACOB,FECCOB,HOYCOB,CAJCOB,HORCOB, OPECOB,IMPCOB,VIMPCOB,BDECOB,AGECOB,USUCOB,ESTCCOB,CTRCOB,JUSCOB,OBSCOB) " &
                            "VALUES (  '" & Nueva_Vd0 & "','" & Nueva_Vd1 & "'," & Vd2 & ", 1, (SELECT ISNULL(MAX(ORDCOB),0)+1 FROM COB WHERE DOCCOB = '" & Nueva_Vd0 & "' AND TIPCOB = '" & Nueva_Vd1 & "' AND CDCCOB = " & Vd2 & " AND NRCCOB = 1), " _
                                & Rs1.Item("CLICAC") & ", " & Rs1.Item("FPACAC") & ", DBO.FN_FECHA(GETDATE()), DBO.FN_FECHA(GETDATE()), 0, DBO.FN_HORA(),  " _
                                & "'77', 0, " & Comun_Publico.Valor_Str(-Total_Cobro) & ", '', " & Rs1.Item("AGECAC") & ", '" & Glo_Usu & "', 'X', 0, '', 'COMPENSACIÓN DOC:" & Doc & "-" & Tip & "-" & Num & "')" & _
                                "")
                Datos.Sql("INSERT INTO COB (DOCCOB,TIPCOB,CDCCOB,NRCCOB,ORDCOB,CLICOB,FPACOB,FECCOB,HOYCOB,CAJCOB,HORCOB, OPECOB,IMPCOB,BDECOB,AGECOB,USUCOB,ESTCCOB,CTRCOB,JUSCOB,OBSCOB) " &
                            "VALUES (  '" & Doc & "','" & Tip & "'," & Num & ", 1, (SELECT ISNULL(MAX(ORDCOB),0)+1 FROM COB WHERE DOCCOB = '" & Doc & "' AND TIPCOB = '" & Tip & "' AND CDCCOB = " & Num & " AND NRCCOB = 1), " _
                                & Rs1.Item("CLICAC") & ", " & Rs1.Item("FPACAC") & ", DBO.FN_FECHA(GETDATE()), DBO.FN_FECHA(GETDATE()), 0, DBO.FN_HORA(),  " _
                                & "'02', " & Comun_Publico.Valor_Str(Total_Cobro) & ", '', " & Rs1.Item("AGECAC") & ", '" & Glo_Usu & "', 'X', 0, '', 'COMPENSACIÓN DOC:" & Nueva_Vd0 & "-" & Nueva_Vd1 & "-" & Vd2 & "')" & _
                                "")
            End If
        End If

        ' Releases the document for the current user, using the keys held in Rs1.
        DesBloquea_Doc(Ficp, Rs1.Item("DOC" + Ficp), Rs1.Item("TIP" + Ficp), Rs1.Item("NUM" + Ficp), Glo_Usu, False, "")

        ' Generates the expense invoice for received CFP documents, either for one installation or
        ' when Glo_FrutasVerduras is set.
        If (Comun_Publico.Empresa("IXBERIX") Or Glo_FrutasVerduras) And Eor_Fac = "R" And Ficp = "CFP" Then

            Genera_Factura_Gastos_FrutasVerduras(Rs1.Item("DOC" + Ficp), Rs1.Item("TIP" + Ficp), Rs1.Item("NUM" + Ficp), Rs1.Item("PRO" + Ficp))

        End If

        ' Runs only when Fecha_Doc_Origen is a date, IVAPOR is "V", the origin is before the
        ' cutoff in the code and the document date is on or after it.
        If IsDate(Fecha_Doc_Origen) Then
            If Par("IVAPOR") = "V" And CDate(Fecha_Doc_Origen) < CDate("01/09/2012") And CDate(Rs1.Item("FEC" + Ficp)) >= CDate("01/09/2012") Then
                Dim Poner18 As Boolean
                ' Checks rate slots 1, 2, 3 and 5, skipping 4. Rates 18 or 16 become 21 with RQ
                ' 5.2, and 8 becomes 10.
                For I = 1 To 5
                    If I <> 4 Then
                        If Rs1.Item("IV" + CStr(I) + Ficp) = 18 Or Rs1.Item("IV" + CStr(I) + Ficp) = 16 Then
                            Rs1.Item("IV" + CStr(I) + Ficp) = 21
                            Rs1.Item("RQ" + CStr(I) + Ficp) = 5.2
                            Poner18 = True
                        End If
                        If Rs1.Item("IV" + CStr(I) + Ficp) = 8 Then
                            Rs1.Item("IV" + CStr(I) + Ficp) = 10
                            Poner18 = True
                        End If
                    End If
                Next
                If Poner18 Then
                    ' Only the eight IV and RQ fields are saved, and the totals are then
                    ' recomputed from them.
                    Datos.Graba(Ficp, Rs1, "S", "", True, , "IV1" + Ficp + "," + "IV2" + Ficp + "," + "IV3" + Ficp + "," + "IV5" + Ficp + "," + "RQ1" + Ficp + "," + "RQ2" + Ficp + "," + "RQ3" + Ficp + "," + "RQ5" + Ficp)
                    Rs1 = Version7.Actualiza_Totales_Doc(Eor_Fac, Doc, Tip, Num, Vd2, No_Hagas_Activated, EnIfs)
                End If
            End If
        End If

        ' For one installation, a CAC with a zero total and no lines that have a nonzero quantity
        ' or price on an article whose INVART is 'S' is deleted. Details go before the header, and
        ' the counter is then adjusted with Contador_Acu.
        If Comun_Publico.Empresa("IXNERIO") Then
            'revisamos que albaranes despues de crear puedan estar sin líneas y será mejor 
            'borralos y desbloquear su pedido.
            '(las notas de credito pueden estar sin lineas).
            If Ficp = "CAC" Then
                If Rs1 IsNot Nothing Then
                    If Rs1.Item("TOT" + Ficp) = 0 Then
                        Dt2 = Datos.Sel("SELECT COUNT(*) FROM " + Ficd + " INNER JOIN ART ON COD" + Ficd + " = CODART WHERE DOC" + Ficd + " = '" & Doc & "' AND TIP" + Ficd + " = '" & Tip & "' AND CDC" + Ficd + " = " & Num & " AND (CAN" + Ficd + " <> 0 OR PRE" + Ficd + " <> 0) AND INVART = 'S'")
                        If Dt2.Tables(0).Rows(0).Item(0) = 0 Then
                            ' The warning is not shown for users whose name starts with TAREAS, so
                            ' unattended runs do not stop at a message box.
                            If Mid(Comun_Publico.Glo_Usu, 1, 6) <> "TAREAS" Then
                                MsgBox("AVISO: Se va a borrar el albarán " + Num + " porque no tiene líneas serviddas con cantidad")
                            End If
                            Datos.Sql("DELETE FROM " + Ficd + " WHERE DOC" + Ficd + " = '" & Doc & "' AND TIP" + Ficd + " = '" & Tip & "' AND CDC" + Ficd + " = " & Num)
                            Datos.Sql("DELETE FROM " + Ficp + " WHERE DOC" + Ficp + " = '" & Doc & "' AND TIP" + Ficp + " = '" & Tip & "' AND NUM" + Ficp + " = " & Num)

                            Contador_Acu(False, Cnn, "R", 2, Num, Eor_Fac, Doc, Tip, Num, "", "")
                        End If
                    End If
                End If
            End If
        End If

        ' After the deletion above, this row still describes a header that no longer exists.
        Fin_Creacion_Doc = Rs1

    End Function

End Class
