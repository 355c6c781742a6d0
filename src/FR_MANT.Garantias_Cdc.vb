' Collects a customer's warranties that are still running into one text and, after asking the
' user, shows it in a message screen. Four passes append to the same Textogarantias string: CAC
' documents (labelled Albarán) with a warranty on the document, CFC documents (labelled Factura)
' with one, and then CAC and CFC documents whose ART articles carry their own warranty. A row is
' kept only while its age in 30-day months is below its warranty months. Each kept row adds a
' heading, any linked order or CAC document, vehicle data from VEI, and its detail lines.
Partial Public Class FR_MANT
    Inherits System.Windows.Forms.Form

    Private Sub Garantias_Cdc(ByVal Cliente As String, ByVal Avisa_No_Hay As Boolean)

        Dim Ds, Ds1, Ds2, Ds3 As DataSet, Dr, Dr1 As DataRow
        Dim Textogarantias As String
        Dim NomCli As String
        Dim valor As Object, Active As Boolean
        Dim Sentencia As String
        Dim DocAnt As String

        ' The method does nothing unless par("GAR") is "S" and empresa("MAQUINA4") is false.
        If par("GAR") <> "S" Or empresa("MAQUINA4") Then
            Exit Sub
        End If

        If Nada(Cliente, True) Then Exit Sub
        ' Cliente is appended to every query below without quotes, so only numeric text may
        ' continue.
        If Not IsNumeric(Cliente) Then Exit Sub
        Sentencia = "SELECT DOCCAC,TIPCAC,NUMCAC,SRECAC,FECCAC,GARCAC,VD0CAC,VD1CAC,VD2CAC FROM CAC WHERE GARCAC > 0 AND CLICAC = " + Cliente
        valor = ""

        Textogarantias = ""
        Ds = Sel(Sentencia, "", "", False, False, valor, "", False)
        For Each Dr In Ds.Tables(0).Rows
            ' "/" is floating-point division here, so the age is fractional. With GARCAC = 3, a
            ' document 80 days old gives 2.67 and is listed, while one 100 days old gives 3.33 and
            ' is skipped.
            If DateDiff(DateInterval.Day, CDate(Dr("FECCAC")), Today) / 30 < Dr("GARCAC") Then
                Textogarantias &= vbCrLf & "Albarán " & Dr("NUMCAC") & " Fecha " & Dr("FECCAC") & " Garantía " & Dr("GARCAC") & " meses"

                ' VD0CAC, VD1CAC and VD2CAC together are matched against DOCCPC, TIPCPC and
                ' NUMCPC. Only the first matching row is printed.
                If Not Nada(Dr("VD0CAC"), False) Then
                    ' leemos el pedido para recuperar el NUMCPC
                    Sentencia = "SELECT NUMCPC,FECCPC,FEECPC FROM CPC WHERE DOCCPC = '" & Replace(Convert.ToString(Dr("VD0CAC")), "'", "''") & "' AND TIPCPC = '" & Replace(Convert.ToString(Dr("VD1CAC")), "'", "''") & "' AND NUMCPC = " & Dr("VD2CAC")
                    Ds2 = Sel(Sentencia, "", "", False, False, "", "", False)
                    If Ds2.Tables(0).Rows.Count > 0 Then
                        Textogarantias &= vbCrLf & " (pedido : " & Ds2.Tables(0).Rows(0).Item("NUMCPC") & " - " & Ds2.Tables(0).Rows(0).Item("FECCPC") & " )"
                    End If
                End If

                ' When SRECAC is filled, it is matched against MATVEI, and the model, plate and
                ' KPRVEI of the first match are added.
                If Not Nada(Dr("SRECAC"), False) Then 'hay vehículo
                    ' leemos el vehículo para recuperar los datos principales
                    Sentencia = "SELECT * FROM VEI WHERE MATVEI= '" & Replace(Convert.ToString(Dr("SRECAC")), "'", "''") & "'"
                    Ds3 = Sel(Sentencia, "", "", False, False, "", "", False)
                    If Ds3.Tables(0).Rows.Count > 0 Then
                        Textogarantias &= vbCrLf & "Vehículo: " & Cadena(Ds3.Tables(0).Rows(0).Item("MODVEI")) & " Matrícula: " & Ds3.Tables(0).Rows(0).Item("MATVEI") & " Próx.Rev.: " & Ds3.Tables(0).Rows(0).Item("KPRVEI")
                    End If
                End If

                ' Fetches the detail lines of this same document, keyed by DOCCAC, TIPCAC and
                ' NUMCAC. Every line is listed, not just lines with warranted articles.
                Ds1 = Get_Det_All(Active, Dr("DOCCAC"), Dr("TIPCAC"), Dr("NUMCAC"), "E", "*", False)
                For Each Dr1 In Ds1.Tables(0).Rows
                    QuitarNulos(Dr1, True, False, "")
                    ' InStr returns 0 when "****" is absent, so any line whose description
                    ' contains "****" is left out of the text.
                    If (InStr(Dr1("DESDAC"), "****") = 0) Then
                        Textogarantias &= vbCrLf & "     " & Dr1("CODDAC") & " - " & Dr1("DESDAC")
                    End If
                Next
                ' Adds a blank line after each document so that documents are visually separated
                ' in the message.
                Textogarantias &= vbCrLf
            End If
        Next

        ' Invoices whose VD0CFC is 'ALB' or 'TIC' are excluded. The IS NULL branch is needed
        ' because a NULL VD0CFC makes both <> tests unknown rather than true, which would drop
        ' those rows.
        Sentencia = "SELECT DOCCFC,TIPCFC,NUMCFC,SRECFC,FECCFC,GARCFC,VD0CFC,VD1CFC,VD2CFC FROM CFC WHERE ((VD0CFC <> 'ALB' AND VD0CFC <> 'TIC') OR VD0CFC IS NULL) AND GARCFC > 0 AND CLICFC = " + Cliente
        valor = ""
        Ds = Sel(Sentencia, "", "", False, False, valor, "", False)
        For Each Dr In Ds.Tables(0).Rows
            If DateDiff(DateInterval.Day, CDate(Dr("FECCFC")), Today) / 30 < Dr("GARCFC") Then
                Textogarantias &= vbCrLf & "Factura " & Dr("NUMCFC") & " Fecha " & Dr("FECCFC") & " Garantía " & Dr("GARCFC") & " meses"

                ' When VD2CFC is filled, the same VD0CFC, VD1CFC and VD2CFC triple is looked up
                ' both in CAC and in CPC. Each lookup that finds a row adds its own bracketed
                ' line.
                If Not Nada(Dr("VD2CFC"), False) Then
                ' leemos el pedido para recuperar el NUMCAC
                Sentencia = "SELECT NUMCAC,FECCAC FROM CAC WHERE DOCCAC = '" & Replace(Convert.ToString(Dr("VD0CFC")), "'", "''") & "' AND TIPCAC = '" & Replace(Convert.ToString(Dr("VD1CFC")), "'", "''") & "' AND NUMCAC = " & Dr("VD2CFC")
                Ds2 = Sel(Sentencia, "", "", False, False, "", "", False)
                If Ds2.Tables(0).Rows.Count > 0 Then
                    Textogarantias &= vbCrLf & " (albarán : " & Ds2.Tables(0).Rows(0).Item("NUMCAC") & " - " & Ds2.Tables(0).Rows(0).Item("FECCAC") & " )"
                End If

                ' leemos el pedido para recuperar el NUMCPC
                Sentencia = "SELECT NUMCPC,FECCPC FROM CPC WHERE DOCCPC = '" & Replace(Convert.ToString(Dr("VD0CFC")), "'", "''") & "' AND TIPCPC = '" & Replace(Convert.ToString(Dr("VD1CFC")), "'", "''") & "' AND NUMCPC = " & Dr("VD2CFC")
                Ds2 = Sel(Sentencia, "", "", False, False, "", "", False)
                If Ds2.Tables(0).Rows.Count > 0 Then
                    Textogarantias &= vbCrLf & " (pedido : " & Ds2.Tables(0).Rows(0).Item("NUMCPC") & " - " & Ds2.Tables(0).Rows(0).Item("FECCPC") & " )"
                End If
                End If

                ' The vehicle block is the same as in the first pass, keyed here by SRECFC.
                If Not Nada(Dr("SRECFC"), False) Then 'hay vehículo
                    ' leemos el vehículo para recuperar los datos principales
                    Sentencia = "SELECT * FROM VEI WHERE MATVEI= '" & Replace(Convert.ToString(Dr("SRECFC")), "'", "''") & "'"
                    Ds3 = Sel(Sentencia, "", "", False, False, "", "", False)
                    If Ds3.Tables(0).Rows.Count > 0 Then
                        Textogarantias &= vbCrLf & "Vehículo: " & Cadena(Ds3.Tables(0).Rows(0).Item("MODVEI")) & " Matrícula: " & Ds3.Tables(0).Rows(0).Item("MATVEI") & " Próx.Rev.: " & Ds3.Tables(0).Rows(0).Item("KPRVEI")
                    End If
                End If

                ' Unlike the article passes below, this loop lists every detail line except those
                ' marked with "****".
                Ds1 = Get_Det_All(Active, Dr("DOCCFC"), Dr("TIPCFC"), Dr("NUMCFC"), "E", "*", False)
                For Each Dr1 In Ds1.Tables(0).Rows
                    QuitarNulos(Dr1, True, False, "")
                    If (InStr(Dr1("DESDFC"), "****") = 0) Then
                        Textogarantias &= vbCrLf & "     " & Dr1("CODDFC") & " - " & Dr1("DESDFC")
                    End If
                Next
                Textogarantias &= vbCrLf
            End If
        Next

        ' DISTINCT keeps one row per warranted article code. The document heading is written once,
        ' and each row adds only the lines of its own article with that row's GARART.
        Sentencia = "SELECT DISTINCT DOCCAC,TIPCAC,NUMCAC,SRECAC,FECCAC,GARART,CODDAC,VD0CAC,VD1CAC,VD2CAC FROM CAC,DAC,ART WHERE DOCCAC = DOCDAC AND TIPCAC = TIPDAC AND NUMCAC = CDCDAC AND CODDAC = CODART AND GARART > 0 AND CLICAC = " + Cliente
        ' The ordering makes all rows of one document adjacent, which the DocAnt comparison below
        ' relies on to write each heading only once.
        Sentencia &= " ORDER BY DOCCAC, TIPCAC, NUMCAC"
        DocAnt = ""
        Ds = Sel(Sentencia, "", "", False, False, "", "", False)
        For Each Dr In Ds.Tables(0).Rows
            ' Rows whose FECCAC is not a date are skipped here, before CDate could fail on them.
            If IsDate(Dr("FECCAC")) Then
                If DateDiff(DateInterval.Day, CDate(Dr("FECCAC")), Today) / 30 < Dr("GARART") Then
                    ' The key joins document, type and number with "|". For example, CAC document
                    ' 15 with articles A and B yields two rows: the first writes the heading,
                    ' vehicle and order, and the second adds only B's line.
                    If DocAnt <> Dr("DOCCAC") & "|" & Dr("TIPCAC") & "|" & Dr("NUMCAC") Then
                    DocAnt = Dr("DOCCAC") & "|" & Dr("TIPCAC") & "|" & Dr("NUMCAC")
                    Textogarantias &= vbCrLf & "Albarán " & Dr("NUMCAC") & " Fecha " & Dr("FECCAC")
                    If Not Nada(Dr("SRECAC"), False) Then 'hay vehículo
                        ' leemos el vehículo para recuperar los datos principales
                        Sentencia = "SELECT * FROM VEI WHERE MATVEI= '" & Replace(Convert.ToString(Dr("SRECAC")), "'", "''") & "'"
                        Ds3 = Sel(Sentencia, "", "", False, False, "", "", False)
                        If Ds3.Tables(0).Rows.Count > 0 Then
                            Textogarantias &= vbCrLf & "Vehículo: " & Cadena(Ds3.Tables(0).Rows(0).Item("MODVEI")) & " Matrícula: " & Ds3.Tables(0).Rows(0).Item("MATVEI") & " Próx.Rev.: " & Ds3.Tables(0).Rows(0).Item("KPRVEI")
                        End If
                    End If

                    ' leemos el pedido para recuperar el NUMCPC
                    If Not Nada(Dr("VD0CAC"), False) Then
                        Sentencia = "SELECT NUMCPC,FECCPC,FEECPC FROM CPC WHERE DOCCPC = '" & Replace(Convert.ToString(Dr("VD0CAC")), "'", "''") & "' AND TIPCPC = '" & Replace(Convert.ToString(Dr("VD1CAC")), "'", "''") & "' AND NUMCPC = " & Dr("VD2CAC")
                        Ds2 = Sel(Sentencia, "", "", False, False, "", "", False)
                        If Ds2.Tables(0).Rows.Count > 0 Then
                            Textogarantias &= vbCrLf & " (pedido : " & Ds2.Tables(0).Rows(0).Item("NUMCPC") & " - " & Ds2.Tables(0).Rows(0).Item("FECCPC") & " )"
                            ' The delivery date is appended only when Empresa("TALLER") is true
                            ' and FEECPC is filled.
                            If Empresa("TALLER") And Not Nada(Ds2.Tables(0).Rows(0).Item("FEECPC"), False) Then
                                Textogarantias &= " Entrega:" & Ds2.Tables(0).Rows(0).Item("FEECPC")
                            End If
                        End If
                    End If

                    End If
                    ' This call sits outside the heading block, so it runs once for every article
                    ' row, even when several rows belong to the same document.
                    Ds1 = Get_Det_All(Active, Dr("DOCCAC"), Dr("TIPCAC"), Dr("NUMCAC"), "E", "*", False)
                    For Each Dr1 In Ds1.Tables(0).Rows
                        QuitarNulos(Dr1, True, False, "")
                        ' Both codes are trimmed before comparison, so padding differences between
                        ' DAC and the selected CODDAC do not hide a line.
                        If (InStr(Dr1("DESDAC"), "****") = 0) And Trim(Convert.ToString(Dr1("CODDAC"))) = Trim(Convert.ToString(Dr("CODDAC"))) Then
                            Textogarantias &= vbCrLf & "     " & Dr1("CODDAC") & " - " & Dr1("DESDAC") & " Garantía " & Dr("GARART") & " meses"
                        End If
                    Next
                    Textogarantias &= vbCrLf
                End If
            End If
        Next

        ' This query selects no VD columns, so invoice rows in this pass get no order or
        ' CAC-document lookup.
        Sentencia = "SELECT DISTINCT DOCCFC,TIPCFC,NUMCFC,SRECFC,FECCFC,GARART,CODDFC FROM CFC,DFC,ART WHERE ((VD0CFC <> 'ALB' AND VD0CFC <> 'TIC') OR VD0CFC IS NULL) AND DOCCFC = DOCDFC AND TIPCFC = TIPDFC AND NUMCFC = CDCDFC AND CODDFC = CODART AND GARART > 0 AND CLICFC = " + Cliente
        Sentencia &= " ORDER BY DOCCFC, TIPCFC, NUMCFC"
        DocAnt = ""
        Ds = Sel(Sentencia, "", "", False, False, "", "", False)
        For Each Dr In Ds.Tables(0).Rows
            If DateDiff(DateInterval.Day, CDate(Dr("FECCFC")), Today) / 30 < Dr("GARART") Then
                ' Uses the same grouping key as the CAC article pass. The block closes before the
                ' detail fetch, so the detail lines are still added for every row.
                If DocAnt <> Dr("DOCCFC") & "|" & Dr("TIPCFC") & "|" & Dr("NUMCFC") Then
                DocAnt = Dr("DOCCFC") & "|" & Dr("TIPCFC") & "|" & Dr("NUMCFC")
                Textogarantias &= vbCrLf & "Factura " & Dr("NUMCFC") & " Fecha " & Dr("FECCFC")
                If Not Nada(Dr("SRECFC"), False) Then 'hay vehículo
                    ' leemos el vehículo para recuperar los datos principales
                    Sentencia = "SELECT * FROM VEI WHERE MATVEI= '" & Replace(Convert.ToString(Dr("SRECFC")), "'", "''") & "'"
                    Ds3 = Sel(Sentencia, "", "", False, False, "", "", False)
                    If Ds3.Tables(0).Rows.Count > 0 Then
                        Textogarantias &= vbCrLf & "Vehículo: " & Cadena(Ds3.Tables(0).Rows(0).Item("MODVEI")) & " Matrícula: " & Ds3.Tables(0).Rows(0).Item("MATVEI") & " Próx.Rev.: " & Ds3.Tables(0).Rows(0).Item("KPRVEI")
                    End If
                End If
                End If

                Ds1 = Get_Det_All(Active, Dr("DOCCFC"), Dr("TIPCFC"), Dr("NUMCFC"), "E", "*", False)
                For Each Dr1 In Ds1.Tables(0).Rows
                    QuitarNulos(Dr1, True, False, "")
                    ' Keeps only the lines for this row's article, each tagged with that article's
                    ' GARART months.
                    If (InStr(Dr1("DESDFC"), "****") = 0) And Trim(Convert.ToString(Dr1("CODDFC"))) = Trim(Convert.ToString(Dr("CODDFC"))) Then
                        Textogarantias &= vbCrLf & "     " & Dr1("CODDFC") & " - " & Dr1("DESDFC") & " Garantía " & Dr("GARART") & " meses"
                    End If
                Next
                Textogarantias &= vbCrLf
            End If
        Next

        ' Any running warranty found in any of the four passes leaves Textogarantias non-empty.
        If Textogarantias <> "" Then
            'hay garantía
            NomCli = ""
            Ds = Get_Cli(Active, Cliente, "NOMCLI", False)
            ' The name is read from the first returned row only when Get_Cli leaves Active False.
            ' Otherwise the title is built with an empty name.
            If Not Active Then
                NomCli = Ds.Tables(0).Rows(0).Item("NOMCLI")
            End If
            If MsgBoxResult.Yes = MsgBox("Existen garantías del cliente pendientes. ¿Desea visualizarlas?", MsgBoxStyle.YesNo) Then
                ' Title and body are passed as two "(FUN-ASIGNACION=...|...)" groups in a single
                ' argument string for the U-MENSAJE screen.
                Abre_Pantalla("U-MENSAJE", "(FUN-ASIGNACION=TITULO|" & "G A R A N T Í A S  DE " & NomCli & ")" & "(FUN-ASIGNACION=MENSAJE|" & Textogarantias & ")", False, True)
                ' No_Enfoque1 is set only when the screen has been opened. If the user answers No,
                ' the method ends without any other effect.
                No_Enfoque1 = True
                Exit Sub
            End If
        ElseIf Avisa_No_Hay Then
            ' This message appears only when no warranty was found and the caller passed
            ' Avisa_No_Hay as True.
            MsgBox("No existen garantías pendientes de este cliente")
        End If

    End Sub

End Class
