Imports System.Data.SqlClient
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports SAT.Version
Imports Meltavia.Version7
Imports System.Windows.Forms.VisualStyles.VisualStyleElement
Imports System.Runtime.InteropServices.Marshal
Imports Microsoft.VisualBasic.Logging
Imports System.Math
Imports WinSCP
Imports System.Data.Common

Partial Public Class FR_MANT
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Matches the lines of receipt NUMCRR against pending order lines of supplier PROCRR and
    ''' DIECRR. Matched amounts are linked through FUN-ENLACE-C-A into document VA2CPP. Leftover
    ''' amounts become new DAP lines of an "ALB"/"0" document, with a CAP header created if needed.
    ''' All of this is skipped when Glo_Tallas is set; only the label step can still run.
    ''' </summary>
    Private Sub Procesa_Recepcion()
        Dim Hay_Sigue As Boolean
        Dim Ds_PP, Ds_RR, DS_PRO, Ds_PRO_O As DataSet
        Dim Dr, Dr_RR, kk, Dr_PRO, krr, kFANI As DataRow
        Dim Acu_Can, Acu_Pes As Double
        Dim Dia As Integer
        Dim A1 As Boolean
        Dim Temp As Boolean = True
        Dim X_Precios As Boolean
        Dim Debug As String
        Dim Ds_ART As DataSet = Nothing
        X_Precios = False 'no saca precios temporal quitar

        Comm_Par4 = ""
        Comm_Par5 = ""
        ' The ST0 caption is saved in Debug and forced to "N" for the whole run, then restored at
        ' the end next to Rnormal.
        Debug = Par("ST0")
        Par_Tab.Columns("ST0").Caption = "N"
        X_Precios = False
        Rarena()
        If Not Glo_Tallas Then
            ' Repeats full passes until one pass assigns nothing. Each pass queries both tables
            ' again, so it sees the amounts saved by the previous pass.
            Do
                Hay_Sigue = False
                ' Pending order lines are those with state below 'X' and quantity or weight not
                ' yet reached. They are taken in order of date, number and line.
                Ds_PP = Datos.Sel("SELECT * FROM CPP, DPP WHERE ESTCPP < 'X' AND (CANDPP > CA1DPP OR PESDPP > PE1DPP)" & " AND DOCCPP = DOCDPP AND TIPCPP = TIPDPP AND NUMCPP = CDPDPP AND PROCPP = " & Valor(Texto("PROCRR").Text) & " AND DIECPP = " & Valor(Texto("DIECRR").Text) & " ORDER BY FECCPP,NUMCPP,LINDPP")
                For Each Dr In Ds_PP.Tables(0).Rows
                    ' For each order line, only the first receipt line (lowest LINDRR) of the same
                    ' article that still has unassigned quantity or weight is used.
                    Ds_RR = Datos.Sel("SELECT * FROM DRR WHERE NUMDRR = " & Valor(Texto("NUMCRR").Text) & " AND (ISNULL(ASIDRR,0) < ISNULL(CANDRR,0) OR ISNULL(ASIPESDRR,0) < ISNULL(PESDRR,0))" & " AND ARTDRR = '" & Replace(Dr("CODDPP"), "'", "''") & "' ORDER BY LINDRR")
                    If Ds_RR.Tables(0).Rows.Count > 0 Then
                        Dr_RR = Ds_RR.Tables(0).Rows(0)
                        QuitarNulos(Dr_RR)

                        ' Takes the order's pending amount, capped by the receipt's pending
                        ' amount. For example, an order of 10 with 4 served gives 6, and a receipt
                        ' of 5 with 1 assigned gives 4, so Acu_Can is 4. Under NORDEDEX or
                        ' RENRARIX, the receipt's pending amount is taken in full instead.
                        Acu_Can = Dr("CANDPP") - Dr("CA1DPP")
                        If Acu_Can > Ds_RR.Tables(0).Rows(0)("CANDRR") - Ds_RR.Tables(0).Rows(0)("ASIDRR") Then Acu_Can = Ds_RR.Tables(0).Rows(0)("CANDRR") - Ds_RR.Tables(0).Rows(0)("ASIDRR")
                        If Empresa("NORDEDEX") Or Empresa("RENRARIX") Then Acu_Can = Ds_RR.Tables(0).Rows(0)("CANDRR") - Ds_RR.Tables(0).Rows(0)("ASIDRR")
                        Acu_Pes = Dr("PESDPP") - Dr("PE1DPP")
                        ' Weight follows the same cap. In addition, an order line with no weight
                        ' but a positive quantity takes the receipt's whole pending weight.
                        If (Dr("PESDPP") = 0 And Acu_Can > 0) Or Acu_Pes > Ds_RR.Tables(0).Rows(0)("PESDRR") - Ds_RR.Tables(0).Rows(0)("ASIPESDRR") Then Acu_Pes = Ds_RR.Tables(0).Rows(0)("PESDRR") - Ds_RR.Tables(0).Rows(0)("ASIPESDRR")
                        If Acu_Can > 0 Or Acu_Pes > 0 Then
                            ' Lot, CA2 and LOTPRO of the receipt line are placed in the shared
                            ' Comm_Par fields just before the linking call.
                            Comm_Par4 = Ds_RR.Tables(0).Rows(0)("LOTDRR")
                            Comm_Par5 = Ds_RR.Tables(0).Rows(0)("CA2DRR")
                            Comm_Par6 = Ds_RR.Tables(0).Rows(0)("LOTPRODRR")
                            Procesa_Funcion("(FUN-ENLACE-C-A=CPP|" & Dr("DOCCPP") & "|" & Dr("TIPCPP") & "|CAP|ALB|0|" & Dr("NUMCPP") & "|" & Dr("NUMCPP") & "||||||||||||||E||||N||" & Date.Today & "|" & Dr("LINDPP") & "|" & Valor_00(Acu_Can) & "|" & Texto("VA2CPP").Text & "|A|0||" & Valor_00(Acu_Pes) & ")")
                            ' The receipt's assigned counters grow by the same amounts and are
                            ' saved. That is what removes the line from later DRR queries once it
                            ' is fully assigned.
                            Ds_RR.Tables(0).Rows(0)("ASIDRR") = Ds_RR.Tables(0).Rows(0)("ASIDRR") + Acu_Can
                            Ds_RR.Tables(0).Rows(0)("ASIPESDRR") = Ds_RR.Tables(0).Rows(0)("ASIPESDRR") + Acu_Pes
                            Datos.Graba("DRR", Ds_RR.Tables(0).Rows(0), "S")
                            Hay_Sigue = True
                            ' When LOT is "S" and the lot is present, the receipt dimensions are
                            ' copied onto the DAP lines of the target document that have the same
                            ' article and lot.
                            If Par("LOT") = "S" And Ds_RR.Tables(0).Rows(0)("LOTDRR") <> "" Then
                                Datos.Sql("UPDATE DAP SET DIXDAP = " & Valor_Str(Ds_RR.Tables(0).Rows(0)("DIXDRR")) & ", DIYDAP = " & Valor_Str(Ds_RR.Tables(0).Rows(0)("DIYDRR")) & ", DIZDAP = " & Valor_Str(Ds_RR.Tables(0).Rows(0)("DIZDRR")) & " WHERE DOCDAP = 'ALB' AND TIPDAP = '0' AND CDPDAP = " & Valor(Texto("VA2CPP").Text) & " AND CODDAP = '" & Replace(Ds_RR.Tables(0).Rows(0)("ARTDRR"), "'", "''") & "' AND LOTDAP = '" & Replace(Ds_RR.Tables(0).Rows(0)("LOTDRR"), "'", "''") & "'")
                            End If
                        End If
                        ' This block sits outside the amount check. It runs whenever a receipt
                        ' line was found for the order line, on each pass, as long as PNA, PSA or
                        ' PCR has a value.
                        If Not Nada(Ds_RR.Tables(0).Rows(0)("PNADRR"), True) Or Not Nada(Ds_RR.Tables(0).Rows(0)("PSADRR"), True) Or Not Nada(Ds_RR.Tables(0).Rows(0)("PCRDRR"), True) Then
                            kFANI = Datos.New_row("FANI")
                            kFANI("CROFANI") = Ds_RR.Tables(0).Rows(0)("LOTDRR")
                            kFANI("DENVENFANI") = Ds_RR.Tables(0).Rows(0)("DENVENDRR")
                            kFANI("ET1FANI") = Ds_RR.Tables(0).Rows(0)("ET1DRR")
                            kFANI("ET2FANI") = Ds_RR.Tables(0).Rows(0)("ET2DRR")
                            kFANI("ET3FANI") = Ds_RR.Tables(0).Rows(0)("ET3DRR")
                            kFANI("ET4FANI") = Ds_RR.Tables(0).Rows(0)("ET4DRR")
                            kFANI("PNAFANI") = Ds_RR.Tables(0).Rows(0)("PNADRR")
                            kFANI("PCRFANI") = Ds_RR.Tables(0).Rows(0)("PCRDRR")
                            kFANI("PSAFANI") = Ds_RR.Tables(0).Rows(0)("PSADRR")
                            kFANI("PDEFANI") = Ds_RR.Tables(0).Rows(0)("PDEDRR")
                            kFANI("PESFANI") = Ds_RR.Tables(0).Rows(0)("PESDRR")
                            kFANI("RSISFANI") = Ds_RR.Tables(0).Rows(0)("RSISDRR")
                            kFANI("RSIDFANI") = Ds_RR.Tables(0).Rows(0)("RSIDDRR")
                            ' The lot is taken from ET1 minus the marker, so "MILOTE=A12" gives
                            ' "A12". The DISCARVA rule (PNA plus today as yyyymmdd) overrides
                            ' this, because Temp is always True here. Otherwise the receipt lot is
                            ' used.
                            If InStr(kFANI("ET1FANI"), "MILOTE=") > 0 Then
                                kFANI("LOTFANI") = Replace(kFANI("ET1FANI"), "MILOTE=", "")
                            End If
                            If Empresa("DISCARVA") And Temp Then
                                kFANI("LOTFANI") = Ds_RR.Tables(0).Rows(0)("PNADRR") & formato(Glo_Hoy, "yyyymmdd")
                            End If
                            ' Under DISCARV, fixed values are filled in; the RSID value is set
                            ' only when RSIS is empty.
                            If Empresa("DISCARV") Then
                                If Nada(kFANI("RSISFANI")) Then
                                    kFANI("RSIDFANI") = "1011555/V"
                                End If
                                kFANI("FDEFANI") = Date.Today
                                kFANI("PDEFANI") = 724
                            End If

                            If Nada(kFANI("LOTFANI")) Then
                                kFANI("LOTFANI") = Ds_RR.Tables(0).Rows(0)("LOTDRR")
                            End If

                            QuitarNulos(kFANI)
                            Datos.Graba("FANI", kFANI)
                        End If

                        ' Graba_Docu runs on the order document after each order line that had a
                        ' receipt match.
                        Graba_Docu(Dr("DOCDPP"), Dr("TIPDPP"), Dr("CDPDPP"), "CPP")
                    End If
                Next
            Loop Until Not Hay_Sigue
            ' After the loop, every receipt line still not fully assigned goes to the receipt
            ' document.
            Ds_RR = Datos.Sel("SELECT * FROM DRR WHERE NUMDRR = '" & Replace(Texto("NUMCRR").Text, "'", "''") & "' AND (ISNULL(ASIDRR,0) < ISNULL(CANDRR,0) OR ISNULL(ASIPESDRR,0) < ISNULL(PESDRR,0))" & " ORDER BY LINDRR")
            If Ds_RR.Tables(0).Rows.Count > 0 Then
                Dr_RR = Ds_RR.Tables(0).Rows(0)
                QuitarNulos(Dr_RR)

                DS_PRO = Datos.Get_Pro(A1, TextoText("PROCRR"))
                ' A CAP header is created only when VA2CPP is empty. It gets a number from
                ' Contador_Acu, terms copied from the supplier record, state "P", today's date and
                ' the user. Its number is written back to VA2CPP, which the lines and updates
                ' below rely on.
                If Nada(Texto("VA2CPP").Text, True) Then
                    krr = Datos.New_row("CAP")
                    krr("DOCCAP") = "ALB"
                    krr("TIPCAP") = "0"
                    krr("NUMCAP") = Contador_Acu(A1)
                    krr("PROCAP") = DS_PRO.Tables(0).Rows(0)("CODPRO")
                    krr("FPACAP") = DS_PRO.Tables(0).Rows(0)("FPAPRO")
                    krr("AGECAP") = DS_PRO.Tables(0).Rows(0)("AGEPRO")
                    krr("DCOCAP") = DS_PRO.Tables(0).Rows(0)("DCOPRO")
                    krr("DPPCAP") = DS_PRO.Tables(0).Rows(0)("DPPPRO")
                    krr("DESCAP") = DS_PRO.Tables(0).Rows(0)("DESPRO")
                    krr("IVACAP") = DS_PRO.Tables(0).Rows(0)("IVAPRO")
                    krr("REQCAP") = DS_PRO.Tables(0).Rows(0)("REQPRO")
                    krr("DIECAP") = DS_PRO.Tables(0).Rows(0)("DIXPRO")
                    krr("ESTCAP") = "P"
                    krr("FECCAP") = Date.Today
                    krr("HORCAP") = Hora()
                    krr("EMPCAP") = Glo_Usu
                    QuitarNulos(krr)
                    Datos.Graba("CAP", krr, "A")
                    Texto("VA2CPP").Text = krr("NUMCAP")
                End If

                For Each DR In Ds_RR.Tables(0).Rows
                    QuitarNulos(DR)
                    kk = Datos.New_row("DAP")
                    ' Line numbers are read again for every row, so lines follow the current
                    ' maximum in steps of 10. If Max_Campo gives 0, the first line is 10.
                    Dia = 10 + Datos.Max_Campo("DAP", "LINDAP", "DOCDAP = 'ALB' AND TIPDAP = '0' AND CDPDAP = " & Valor(Texto("VA2CPP").Text), "")
                    kk("DOCDAP") = "ALB"
                    kk("TIPDAP") = "0"
                    kk("CDPDAP") = Texto("VA2CPP").Text
                    kk("LINDAP") = Dia

                    kk("CODDAP") = DR("ARTDRR")
                    If Not X_Precios Then
                        ' The whole pending amount is placed on the line, with no order cap.
                        kk("CANDAP") = DR("CANDRR") - DR("ASIDRR")
                        kk("PESDAP") = DR("PESDRR") - DR("ASIPESDRR")
                    End If
                    ' LOTPRO falls back to the lot when the receipt has none.
                    If Not Nada(DR("LOTPRODRR"), False) Then
                        kk("LOTPRODAP") = DR("LOTPRODRR")
                    Else
                        kk("LOTPRODAP") = DR("LOTDRR")
                    End If
                    kk("LOTDAP") = DR("LOTDRR")

                    If Empresa("DISCARVA") And Temp Then
                        kk("LOTDAP") = DR("PNADRR") & formato(Glo_Hoy, "yyyymmdd")
                    End If

                    kk("CA2DAP") = DR("CA2DRR")
                    kk("ALMDAP") = DR("ALMDRR")
                    kk("DESDAP") = DR("DESDRR")
                    If Not X_Precios Then
                        Ds_ART = Datos.Get_Art(A1, DR("ARTDRR"))
                        Precios("R", Ds_ART.Tables(0).Rows(0)("CODART"), kk("CANDAP"), TextoText("PROCRR"), Date.Today, "", "CAP", "0", Ds_ART.Tables(0).Rows(0)("PROART"), Ds_ART.Tables(0).Rows(0)("FAMART"), Ds_ART.Tables(0).Rows(0)("PV1ART"), Ds_ART.Tables(0).Rows(0)("PV2ART"), Ds_ART.Tables(0).Rows(0)("PV3ART"), Ds_ART.Tables(0).Rows(0)("PV4ART"), Ds_ART.Tables(0).Rows(0)("PV5ART"), Ds_ART.Tables(0).Rows(0)("PV6ART"), Ds_ART.Tables(0).Rows(0)("IVAART"), Ds_ART.Tables(0).Rows(0)("UNCART"), Ds_ART.Tables(0).Rows(0)("DT1ART"), DS_PRO.Tables(0).Rows(0)("TARPRO"), DS_PRO.Tables(0).Rows(0)("TTAPRO"), kk("PREDAP"), kk("DT1DAP"), kk("DT2DAP"), kk("DT3DAP"), 0, False, "", Comun_Publico.Cadena(Ds_ART.Tables(0).Rows(0)("IOFART")), Comun_Publico.Cadena(Ds_ART.Tables(0).Rows(0)("FOFART")), TextoText("DIECRR"), IdPantalla, , , , kk("ALMDAP"))
                    End If

                    ' When the line still has a price of 0 after Precios, the PRM price and
                    ' discounts for the article and its supplier PROART are used.
                    If kk("PREDAP") = 0 And Not X_Precios Then
                        Ds_PRO_O = Datos.Sel("SELECT PREPRM, DT1PRM, DT2PRM, DT3PRM FROM PRM WHERE PROPRM = " & Ds_ART.Tables(0).Rows(0)("PROART") & " AND ARTPRM = '" & Replace(Ds_ART.Tables(0).Rows(0)("CODART"), "'", "''") & "'")
                        If Ds_PRO_O.Tables(0).Rows.Count > 0 Then
                            Dr_PRO = Ds_PRO_O.Tables(0).Rows(0)
                            QuitarNulos(Dr_PRO)
                            kk("PREDAP") = Ds_PRO_O.Tables(0).Rows(0)("PREPRM")
                            kk("DT1DAP") = Ds_PRO_O.Tables(0).Rows(0)("DT1PRM")
                            kk("DT2DAP") = Ds_PRO_O.Tables(0).Rows(0)("DT2PRM")
                            kk("DT3DAP") = Ds_PRO_O.Tables(0).Rows(0)("DT3PRM")
                        End If
                    End If
                    kk("KOUDAP") = DR("KOUDRR")
                    kk("DIXDAP") = DR("DIXDRR")
                    kk("DIYDAP") = DR("DIYDRR")
                    kk("DIZDAP") = DR("DIZDRR")
                    ' The total is computed after price, discounts and dimensions are set, and
                    ' before nulls are cleared and the row is saved.
                    kk("TOTDAP") = Total_Linea(kk, "DAP")
                    QuitarNulos(kk)
                    Datos.Graba("DAP", kk, "A")
                    ' Leftover lines write the same FANI row under the same lot rules as in the
                    ' loop.
                    If Not Nada(DR("PNADRR"), True) Or Not Nada(DR("PSADRR"), True) Or Not Nada(DR("PCRDRR"), True) Then
                        kFANI = Datos.New_row("FANI")
                        kFANI("CROFANI") = DR("LOTDRR")
                        kFANI("DENVENFANI") = DR("DENVENDRR")
                        kFANI("ET1FANI") = DR("ET1DRR")
                        kFANI("ET2FANI") = DR("ET2DRR")
                        kFANI("ET3FANI") = DR("ET3DRR")
                        kFANI("ET4FANI") = DR("ET4DRR")
                        kFANI("PNAFANI") = DR("PNADRR")
                        kFANI("PCRFANI") = DR("PCRDRR")
                        kFANI("PSAFANI") = DR("PSADRR")
                        kFANI("PDEFANI") = DR("PDEDRR")
                        kFANI("PESFANI") = DR("PESDRR")
                        kFANI("RSISFANI") = DR("RSISDRR")
                        kFANI("RSIDFANI") = DR("RSIDDRR")
                        If InStr(kFANI("ET1FANI"), "MILOTE=") > 0 Then
                            kFANI("LOTFANI") = Replace(kFANI("ET1FANI"), "MILOTE=", "")
                        End If
                        If Empresa("DISCARVA") And Temp Then
                            kFANI("LOTFANI") = DR("PNADRR") & formato(Glo_Hoy, "yyyymmdd")
                        End If
                        If Empresa("DISCARV") Then
                            If Nada(kFANI("RSISFANI")) Then
                                kFANI("RSIDFANI") = "1011555/V"
                            End If
                            kFANI("FDEFANI") = Date.Today
                            kFANI("PDEFANI") = 724
                        End If
                        If Nada(kFANI("LOTFANI")) Then
                            kFANI("LOTFANI") = DR("LOTDRR")
                        End If
                        QuitarNulos(kFANI)
                        Datos.Graba("FANI", kFANI)
                    End If
                Next
                ' Shown whenever any leftover receipt line existed, meaning more was received than
                ' was pending on orders.
                MsgBox("AVISO: Se recibieron más artículos de los pendientes de recibir en pedidos de proveedor")
            End If
            ' Saves the receipt document, then links the CRR receipt to it both on screen and in
            ' the table. SRE is copied to CAP with quotes removed, totals are recalculated and the
            ' document is unlocked.
            Graba_Docu("ALB", "0", TextoText("VA2CPP"), "CAP")
            Texto("VA0CRR").Text = "ALB"
            Texto("VA1CRR").Text = "0"
            Texto("VA3CRR").Text = Texto("VA2CPP").Text
            Datos.Sql("UPDATE CRR SET VA0CRR = 'ALB', VA1CRR = '0', VA3CRR = " & Valor(Texto("VA2CPP").Text) & " WHERE NUMCRR = '" & Replace(Texto("NUMCRR").Text, "'", "''") & "'")

            Datos.Sql("UPDATE CAP SET SRECAP = '" & Replace(TextoText("SRECRR"), "'", "") & "' WHERE DOCCAP = 'ALB' AND TIPCAP = '0' AND NUMCAP = " & Valor(Texto("VA2CPP").Text))
            Actualiza_Totales_Doc("R", Texto("VA0CRR").Text, Texto("VA1CRR").Text, Texto("VA3CRR").Text, -1, No_Hagas_Activated, True)
            DesBloquea_Doc("CAP", Texto("VA0CRR").Text, Texto("VA1CRR").Text, Texto("VA3CRR").Text, Glo_Usu)
        End If

        ' When ETIQCRR is "S" and a document is linked, the user's ETX rows are cleared first.
        ' Labels are then generated from the DAP lines and printed through FUN-IMPRIMEEAN with the
        ' FORETXPES format.
        If Par("ETIQCRR") = "S" And Not Nada(Texto("VA3CRR").Text, True) Then
            Datos.Sql("DELETE FROM ETX WHERE USUETX = '" & Glo_Usu & "'")
            Genera_Etiquetas_Etx("", "", Texto("VA0CRR").Text, Texto("VA1CRR").Text, Texto("VA3CRR").Text, Texto("VA3CRR").Text, "P", "", "", "", "", "", "", "", "", "", "", 0, 0, "", "", "", "", "", "", "", "", "", 0, 0, "", "", Texto("VA0CRR").Text, Texto("VA1CRR").Text, Texto("VA3CRR").Text, "", "", "", "", "", "", "", "", "", "DAP")
            Forms(IdPantalla).Panta.Procesa_Funcion("(FUN-IMPRIMEEAN=" & Par("FORETXPES") & ")")
        End If

        ' Restores the ST0 caption saved at the start, then calls Rnormal to close the bracket
        ' opened by Rarena.
        Par_Tab.Columns("ST0").Caption = Debug
        Rnormal()
    End Sub

End Class
