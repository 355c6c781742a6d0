' Three Excel import routines, each of which asks the user for a workbook, reads sheets into
' DataSets through Excel_Ds and writes the results to database tables. One routine fills existing
' CPC records from fixed cells on up to 100 numbered sheets and adds DPC lines. Another turns each
' web-sales row into a new CFC invoice with one DFC line, creating the customer and article on the
' fly when they are missing. The third adjusts stock per lot in warehouse 2 from a stock sheet,
' stamps each lot with Glo_Hoy, and then deletes the workbook.
Imports System.IO
Imports System.Data.SqlClient
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Partial Public Class FR_MANT
    Inherits System.Windows.Forms.Form
    ''' <summary>
    ''' The sheet layout is fixed by position: the reference is in row 24, column 12 or 13; the
    ''' invoice number is in row 4, column 49; the note is in row 37, column 3; detail lines are in
    ''' rows 40 to 58, with the description in column 10 and the amount in column 45.
    ''' </summary>
    Public Sub Recoge_Ipartner_Dorvarix()
        Dim d_cpc As DataSet
        Dim h As Short
        Dim a As Short = 0
        Dim ts As String
        Dim d_mae As DataSet = Nothing
        Dim i As Short
        Dim hay As Boolean
        Dim dr_cpc As DataRow
        Dim r_dpc As DataRow
        Dim paso As Boolean
        Dim tst As String
        Dim path As String
        path = Version7.Buscar_Fic("EXCEL", "*.XLS;*.XLSX", Glo_Path, "FICHERO EXCEL IPARTNER")
        ' Existe_fic stops the routine when the dialog returns no usable path, for example when
        ' the user cancels.
        If Existe_fic(path) Then
            ' Sheet1 to Sheet100 are tried, and Excel_Ds sets hay to False for any sheet it cannot
            ' read, so gaps in the numbering are skipped.
            For i = 1 To 100
                d_mae = Excel_Ds(path, "Sheet" & i, hay)
                If Not hay Then Continue For
                For h = 24 To 63
                    For a = 1 To 58
                        Nada(Cadena(d_mae.Tables(0).Rows(h)(a)))
                    Next
                Next
                ' Column 12 is tried first and column 13 is the fallback; if both are empty the
                ' sheet is skipped after a warning.
                tst = Cadena(d_mae.Tables(0).Rows(24).Item(12))
                If tst = "" Then tst = Cadena(d_mae.Tables(0).Rows(24).Item(13))
                If tst = "" Then
                    MsgBox("AVISO: Hoja " & i & " Referencia vacía en factura : " & Cadena(d_mae.Tables(0).Rows(4).Item(49)))
                    Continue For
                End If
                ' Quotes are doubled so a reference containing an apostrophe still forms valid
                ' SQL.
                d_cpc = Sel("SELECT * FROM CPC WHERE NRECPC = '" & Replace(tst, "'", "''") & "'")
                If d_cpc.Tables(0).Rows.Count = 0 Then
                    MsgBox("AVISO: Hoja " & i & " Aviso no encontrado Referencia " & tst & " factura : " & Cadena(d_mae.Tables(0).Rows(4).Item(49)))
                    Continue For
                End If
                dr_cpc = d_cpc.Tables(0).Rows(0)
                ' A non-empty C_ENGRCPC means this invoice was already loaded, so re-running the
                ' same file skips those sheets instead of adding duplicate lines.
                If Not Nada(dr_cpc.Item("C_ENGRCPC")) Then
                    MsgBox("AVISO: Hoja " & i & " Aviso factura ya cargada Referencia " & tst & vbCrLf & "Factura : " & Cadena(d_mae.Tables(0).Rows(4).Item(49)))
                    Continue For
                End If
                ' The original status is kept in ts, the record is switched to P while lines and
                ' totals are written, and the saved status is put back at the end.
                ts = dr_cpc.Item("ESTCPC")
                dr_cpc.Item("C_ENGRCPC") = Cadena(d_mae.Tables(0).Rows(4).Item(49))
                ' The sheet note is appended after a line break, so existing AVICPC text is kept.
                dr_cpc.Item("AVICPC") = dr_cpc.Item("AVICPC") & vbCrLf & Cadena(d_mae.Tables(0).Rows(37).Item(3))
                dr_cpc.Item("ESTCPC") = "P"
                Graba("CPC", dr_cpc, "", "", paso, "C_ENGRCPC,AVICPC,ESTCPC")
                ' Detail rows 40 to 58 are read in order, and the first row with an empty
                ' description ends the list.
                For h = 40 To 58
                    If Nada(Cadena(d_mae.Tables(0).Rows(h).Item(10))) Then
                        Exit For
                    End If
                    r_dpc = New_row("DPC")
                    r_dpc.Item("DOCDPC") = dr_cpc.Item("DOCCPC")
                    r_dpc.Item("TIPDPC") = dr_cpc.Item("TIPCPC")
                    r_dpc.Item("CDCDPC") = dr_cpc.Item("NUMCPC")
                    ' The new line number is 10 above the highest existing number for the same
                    ' document, type and number; for example, a maximum of 20 gives 30.
                    r_dpc.Item("LINDPC") = 10 + Max_Campo("DPC", "LINDPC", "DOCDPC = '" & r_dpc.Item("DOCDPC") & "' AND TIPDPC = '" & r_dpc.Item("TIPDPC") & "' AND CDCDPC = " & r_dpc.Item("CDCDPC"))
                    r_dpc.Item("CODDPC") = "-"
                    ' The description is cut to 65 characters; quantity is 1, and both price and
                    ' total take the column 45 amount.
                    r_dpc.Item("DESDPC") = Mid(Cadena(d_mae.Tables(0).Rows(h).Item(10)), 1, 65)
                    r_dpc.Item("ALMDPC") = Par("WAL")
                    r_dpc.Item("CANDPC") = 1
                    r_dpc.Item("PREDPC") = Valor(d_mae.Tables(0).Rows(h).Item(45))
                    r_dpc.Item("TOTDPC") = Valor(d_mae.Tables(0).Rows(h).Item(45))
                    QuitarNulos(r_dpc)
                    Graba("DPC", r_dpc, "A")
                Next
                ' Totals are recalculated only after all lines of this sheet are saved.
                Actualiza_Totales_Doc("E", dr_cpc("DOCCPC"), dr_cpc("TIPCPC"), dr_cpc("NUMCPC"), , No_Hagas_Activated)
                dr_cpc.Item("ESTCPC") = ts
                Graba("CPC", dr_cpc, "", "", paso, "ESTCPC")
            Next
            MsgBox("Carga de fichero " & path & " finalizada.")

        End If
    End Sub
    Public Sub Recoge_VentasWeb_Dorvarix()
        Dim paso As Boolean
        Dim dAre As DataSet
        Dim rExc As DataRow
        Dim r_cfc As DataRow
        Dim dis As DataSet
        Dim rCli As DataRow
        Dim rArt As DataRow
        Dim rDfc As DataRow
        Dim hay As Boolean
        Dim path As String
        path = Version7.Buscar_Fic("EXCEL", "*.XLS;*.XLSX", Glo_Path, "FICHERO VENTAS WEB")
        If Existe_fic(path) Then
            dAre = Excel_Ds(path, "Sheet1", hay)
            If hay Then
                For Each rExc In dAre.Tables(0).Rows
                    ' Rows without NumeroPedido, such as blank trailing rows, produce nothing.
                    If Nada(rExc.Item("NumeroPedido"), True) Then
                        Continue For
                    End If
                    r_cfc = New_row("CFC")
                    r_cfc.Item("DOCCFC") = "FAC"
                    r_cfc.Item("TIPCFC") = "0"
                    ' The invoice number is the next free one in 9000000 to 9099999: with no
                    ' invoices in that range ISNULL yields 9000000 and the result is 9000001; with
                    ' a maximum of 9000005 it is 9000006.
                    r_cfc.Item("NUMCFC") = Sel("SELECT ISNULL(MAX(NUMCFC),9000000)+1 FROM CFC WHERE NUMCFC BETWEEN 9000000 AND 9099999", "").Tables(0).Rows(0).Item(0)
                    r_cfc.Item("NRECFC") = rExc.Item("ReferenciaCyC")
                    r_cfc.Item("SRECFC") = rExc.Item("NumeroPedido")
                    ' An order number already present in SRECFC skips the row, so re-importing a
                    ' file does not create a second invoice.
                    dis = Sel("SELECT * FROM CFC WHERE SRECFC = '" & Replace(r_cfc.Item("SRECFC") & "", "'", "''") & "'")
                    If dis.Tables(0).Rows.Count > 0 Then
                        MsgBox("AVISO: Pedido " & rExc.Item("NumeroPedido") & " ya existe en factura " & dis.Tables(0).Rows(0).Item("NUMCFC"))
                        Continue For
                    End If
                    r_cfc.Item("SIISNCFC") = "N"
                    r_cfc.Item("FECCFC") = mk_fec(rExc.Item("Fecha"))
                    r_cfc.Item("IVACFC") = "I"
                    r_cfc.Item("REQCFC") = "N"
                    r_cfc.Item("TXTCFC") = rExc.Item("Tienda")
                    ' The customer is matched by CIFCLI against the DNI column; when there is no
                    ' match a new customer gets its code from Contador_Acu and its account from
                    ' "43." plus that code.
                    dis = Sel("SELECT * FROM CLI WHERE CIFCLI = '" & Replace(rExc.Item("DNI") & "", "'", "''") & "'")
                    If dis.Tables(0).Rows.Count = 0 Then
                        rCli = New_row("CLI")
                        rCli = Valores_Defecto_Fic(rCli)
                        rCli.Item("CODCLI") = Contador_Acu(paso, "", "G", 50)
                        rCli.Item("CUECLI") = Puntet("43." & rCli.Item("CODCLI"))
                        rCli.Item("NOMCLI") = rExc.Item("Cliente")
                        rCli.Item("CIFCLI") = rExc.Item("DNI")
                        rCli.Item("EMACLI") = rExc.Item("Email")
                        rCli.Item("TELCLI") = rExc.Item("Teléfono")
                        rCli.Item("DIRCLI") = rExc.Item("Direccion")
                        rCli.Item("CPOCLI") = rExc.Item("CodigoPostal")
                        rCli.Item("POBCLI") = rExc.Item("Ciudad")
                        rCli.Item("FCFCCLI") = "CFC_020"
                        Crea_Cli(rCli)
                    Else
                        rCli = dis.Tables(0).Rows(0)
                    End If
                    r_cfc.Item("CLICFC") = rCli.Item("CODCLI")
                    r_cfc.Item("FPACFC") = 1
                    r_cfc.Item("AGECFC") = 1
                    r_cfc.Item("DIECFC") = 1
                    r_cfc.Item("ESTCFC") = "P"
                    r_cfc.Item("HORCFC") = Hora()
                    r_cfc.Item("EMPCFC") = Glo_Usu
                    QuitarNulos(r_cfc)
                    ' The header is saved before the line because the line takes its key from the
                    ' header's document, type and number.
                    Graba("CFC", r_cfc)
                    rDfc = New_row("DFC")
                    rDfc.Item("DOCDFC") = r_cfc.Item("DOCCFC")
                    rDfc.Item("TIPDFC") = r_cfc.Item("TIPCFC")
                    rDfc.Item("CDCDFC") = r_cfc.Item("NUMCFC")
                    rDfc.Item("LINDFC") = 10 + Max_Campo("DFC", "LINDFC", "DOCDFC = '" & rDfc.Item("DOCDFC") & "' AND TIPDFC = '" & rDfc.Item("TIPDFC") & "' AND CDCDFC = " & rDfc.Item("CDCDFC"))
                    rDfc.Item("CODDFC") = rExc.Item("ReferenciaLG")
                    ' A missing article is created with family 3 and brand LG, so the line never
                    ' points to an unknown code.
                    If Not Existe_Art(rDfc.Item("CODDFC")) Then
                        rArt = New_row("ART")
                        rArt = Valores_Defecto_Fic(rArt)
                        rArt.Item("CODART") = rDfc.Item("CODDFC")
                        rArt.Item("DESART") = rExc.Item("DescripcionServicio")
                        rArt.Item("FAMART") = 3
                        rArt.Item("MARART") = "LG"
                        rArt.Item("GLOART") = "N"
                        QuitarNulos(rArt, True)
                        Graba("ART", rArt, "A")
                    End If
                    rDfc.Item("DESDFC") = rExc.Item("DescripcionServicio")
                    rDfc.Item("ALMDFC") = Par("WAL")
                    rDfc.Item("CANDFC") = rExc.Item("Cantidad")
                    ' The price is the VAT-inclusive amount from the sheet, and the line total is
                    ' worked out from the row by Total_Linea.
                    rDfc.Item("PREDFC") = rExc.Item("ImporteConIVA")
                    rDfc.Item("TOTDFC") = Total_Linea(rDfc, "DFC", 2)
                    QuitarNulos(rDfc, True)
                    Graba("DFC", rDfc, "A")
                    ' Each sheet row is its own invoice, so totals are recalculated once per row.
                    Actualiza_Totales_Doc("E", r_cfc("DOCCFC"), r_cfc("TIPCFC"), r_cfc("NUMCFC"), , No_Hagas_Activated)
                Next
            End If
            MsgBox("Carga de fichero " & path & " finalizada.")
        End If
    End Sub

    Public Sub Dorvarix_Regulariza_Almacen()
        Dim d_mae As DataSet
        Dim d_art As DataSet
        Dim d_ara As DataSet
        Dim i As Boolean
        Dim rMae As DataRow
        Dim path As String
        Dim CA As Double
        Dim punto As String = " "
        Dim tst As String
        ' The answer picks the separator in the header "Cód?Repuesto": 1 gives a space, 2 a dot
        ' and 3 "#"; any other answer, including cancel, keeps the space.
        tst = InputBox("Indique version fichero (1,2,3) ", "Versión fichero", "1")
        If tst = "1" Then punto = " "
        If tst = "2" Then punto = "."
        If tst = "3" Then punto = "#"
        d_mae = Nothing
        path = Version7.Buscar_Fic("EXCEL", "*.XLS;*.XLSX", Glo_Path, "FICHERO EXCEL STOCK LG")
        If Existe_fic(path) Then
            ' Only the sheet named "Aplicar a la lista1" is read, and the routine ends if no
            ' DataSet comes back.
            d_mae = Excel_Ds(path, "Aplicar a la lista1", i)
            If d_mae Is Nothing Then Exit Sub
            For Each rMae In d_mae.Tables(0).Rows
                ' Spare parts are matched on CO1ART, and an unmatched part is reported and
                ' skipped.
                d_art = Sel("SELECT CODART FROM ART WHERE CO1ART = '" & Replace(rMae.Item("Cód" & punto & "Repuesto") & "", "'", "''") & "'")
                If d_art.Tables(0).Rows.Count = 0 Then
                    MsgBox("AVISO: Repuesto " & rMae.Item("Cód" & punto & "Repuesto") & " no existe")
                    Continue For
                End If
                CA = 0
                ' The lot key is the invoice number in warehouse 2; PSCARA of an existing lot
                ' becomes the starting quantity, while a new lot starts from 0.
                d_ara = Sel("SELECT ENTARA-SALARA AS EXIS,PSCARA FROM ARA WHERE ARTARA = '" & d_art.Tables(0).Rows(0).Item("CODART") & "' AND LOTARA = '" & Replace(rMae.Item("Nº Factura") & "", "'", "''") & "' AND ALMARA = 2")
                If d_ara.Tables(0).Rows.Count = 0 Then
                    If Not Existe_Ara(d_art.Tables(0).Rows(0).Item("CODART"), 2, rMae.Item("Nº Factura")) Then
                        Crea_Ara(d_art.Tables(0).Rows(0).Item("CODART"), 2, rMae.Item("Nº Factura"))
                    End If
                Else
                    CA = d_ara.Tables(0).Rows(0).Item("PSCARA")
                End If
                ' The target quantity is the starting quantity plus the available quantity; for
                ' example, PSCARA 4 plus 3 available gives 7 passed to Regulariza_Stock.
                CA = CA + rMae.Item("Cantid Disponible")
                Regulariza_Stock(d_art.Tables(0).Rows(0).Item("CODART"), 2, rMae.Item("Nº Factura"), "EXCEL LG", CA)
                ' DENARA is stamped with Glo_Hoy for the lot just adjusted.
                Sql("UPDATE ARA SET DENARA = '" & Glo_Hoy & "' WHERE ARTARA = '" & d_art.Tables(0).Rows(0).Item("CODART") & "' AND LOTARA = '" & Replace(rMae.Item("Nº Factura") & "", "'", "''") & "' AND ALMARA = 2")
            Next
            MsgBox("Carga de fichero " & path & " finalizada.")
            ' The workbook is deleted only after every row has been processed; an error earlier in
            ' the loop leaves the file in place.
            Kill(path)
        End If
    End Sub
End Class
