' Module Version7: prices, document totals, journal entries, pending amounts, EAN codes, field
' information and the line updates of the Access companies, as the document and import routines
' call them.
Partial Module Version7

    ' --- Prices ------------------------------------------------------------------------------

    ' Price and discounts of Articulo for customer (Eor "E") or supplier (Eor "R") Titular on
    ' Fecha for Cantidad units. Sales, the first that applies: an agreement (CLA) whose ranges of
    ' customer (or the customer's tariff customer Tta), article, family, supplier, postal code,
    ' date and quantity hold it, with its net price (Origen "NETCLA") or discounts; the
    ' customer's own price for the article (CLN, Origen "NETCLN"); the article's offer when Fecha
    ' lies in IOF-FOF (offer price OF1ART when the article has one); else the article's price of
    ' tariff Tarifa (PV1-PV6) with its discount DT1ART (Origen "ART"). Especial turns True for
    ' any price other than the tariff. Purchases take the supplier's price for the article (PRM).
    Public Sub Precios(ByVal Eor As String, ByVal Articulo As Object, ByVal Cantidad As Object, ByVal Titular As Object, ByVal Fecha As Object,
                       ByVal Codigo_Postal As Object, ByVal Documento As String, ByVal Tipo As Object, ByVal Pro_Art As Object, ByVal Fam_Art As Object,
                       ByVal Pv1 As Object, ByVal Pv2 As Object, ByVal Pv3 As Object, ByVal Pv4 As Object, ByVal Pv5 As Object, ByVal Pv6 As Object,
                       ByVal Iva_Art As Object, ByVal Unc_Art As Object, ByVal Dt1_Art As Object, ByVal Tarifa As Object, ByVal Tta As Object,
                       ByRef Precio As Double, ByRef Dto1 As Double, ByRef Dto2 As Double, ByRef Dto3 As Double, ByRef Dto4 As Double,
                       ByRef Especial As Boolean, ByVal P28 As String, ByVal Inicio_Oferta As Object, ByVal Fin_Oferta As Object,
                       Optional ByVal Direccion As Object = 0, Optional ByVal IdPanta As Object = 0, Optional ByVal P33 As Boolean = False,
                       Optional ByVal P34 As Object = 0, Optional ByRef Origen As String = "", Optional ByVal Almacen As Object = 0)
        Dim Art As String = Cadena(Articulo)
        Dim F As Date = If(IsDate(Fecha), CDate(Fecha).Date, Today)
        Dto4 = 0 : Especial = False
        If Eor = "R" Then
            Dim Prm As DataSet = Datos.Sel_Parametros("SELECT * FROM PRM WHERE PROPRM = @P0 AND ARTPRM = @P1", Valor(Titular), Art)
            Precio = 0 : Dto1 = 0 : Dto2 = 0 : Dto3 = 0 : Origen = ""
            If Prm.Tables(0).Rows.Count > 0 Then
                Dim R As DataRow = Prm.Tables(0).Rows(0)
                Precio = Col(R, "PREPRM") : Dto1 = Col(R, "DT1PRM") : Dto2 = Col(R, "DT2PRM") : Dto3 = Col(R, "DT3PRM")
                If Col(R, "NETPRM") <> 0 Then Precio = Col(R, "NETPRM") : Dto1 = 0 : Dto2 = 0 : Dto3 = 0
                Origen = "PRM" : Especial = True
            End If
            Exit Sub
        End If

        ' Agreements.
        Dim Cli As Double = Valor(Titular), Grupo As Double = Valor(Tta)
        Dim Cla As DataSet = Datos.Sel_Parametros("SELECT * FROM CLA WHERE ((CLICLA <= @P0 AND CLFCLA >= @P1) OR (CLICLA <= @P2 AND CLFCLA >= @P3)) AND ARICLA <= @P4 AND ARFCLA >= @P5 AND FEICLA <= @P6 AND FEFCLA >= @P7 ORDER BY CLICLA DESC, ARICLA DESC",
                                                  Cli, Cli, If(Grupo <> 0, Grupo, Cli), If(Grupo <> 0, Grupo, Cli), Art, Art, F, F)
        Dim Can As Double = Valor(Cantidad)
        For Each R As DataRow In Cla.Tables(0).Rows
            If Not Dentro(R, "FAICLA", "FAFCLA", Valor(Fam_Art)) Then Continue For
            If Not Dentro(R, "PRICLA", "PRFCLA", Valor(Pro_Art)) Then Continue For
            If Can <> 0 AndAlso Not Dentro(R, "CAICLA", "CAFCLA", Can) Then Continue For
            If Not Nada(Codigo_Postal, False) AndAlso Not Dentro_Texto(R, "CPICLA", "CPFCLA", Cadena(Codigo_Postal)) Then Continue For
            Dto1 = Col(R, "DT1CLA") : Dto2 = Col(R, "DT2CLA") : Dto3 = Col(R, "DT3CLA")
            If Col(R, "NETCLA") <> 0 Then
                Precio = Col(R, "NETCLA")
                Origen = "NETCLA"
            Else
                Precio = Precio_Tarifa(Tarifa, Pv1, Pv2, Pv3, Pv4, Pv5, Pv6)
                Origen = "CLA"
            End If
            Especial = True
            Exit Sub
        Next

        ' The customer's own prices.
        Dim Cln As DataSet = Datos.Sel_Parametros("SELECT * FROM CLN WHERE CLICLN = @P0 AND ARTCLN = @P1", Cli, Art)
        For Each R As DataRow In Cln.Tables(0).Rows
            If R.Table.Columns.Contains("FEICLN") AndAlso IsDate(R("FEICLN")) AndAlso CDate(R("FEICLN")).Date > F Then Continue For
            If R.Table.Columns.Contains("FEFCLN") AndAlso IsDate(R("FEFCLN")) AndAlso CDate(R("FEFCLN")).Date < F Then Continue For
            If Col(R, "NETCLN") <> 0 Then
                Precio = Col(R, "NETCLN") : Dto1 = 0 : Dto2 = 0 : Dto3 = 0
            Else
                Precio = If(Col(R, "PRECLN") <> 0, Col(R, "PRECLN"), Precio_Tarifa(Tarifa, Pv1, Pv2, Pv3, Pv4, Pv5, Pv6))
                Dto1 = Col(R, "DT1CLN") : Dto2 = Col(R, "DT2CLN") : Dto3 = Col(R, "DT3CLN")
            End If
            Origen = "NETCLN" : Especial = True
            Exit Sub
        Next

        ' Offer, then tariff.
        Precio = Precio_Tarifa(Tarifa, Pv1, Pv2, Pv3, Pv4, Pv5, Pv6)
        Dto1 = Valor(Dt1_Art) : Dto2 = 0 : Dto3 = 0 : Origen = "ART"
        If IsDate(Inicio_Oferta) AndAlso IsDate(Fin_Oferta) AndAlso CDate(Inicio_Oferta).Date <= F AndAlso CDate(Fin_Oferta).Date >= F Then
            Dim No_Hay As Boolean
            Dim Ds As DataSet = Datos.Get_Art(No_Hay, Art, "*", False)
            If Not No_Hay AndAlso Col(Ds.Tables(0).Rows(0), "OF1ART") <> 0 Then Precio = Col(Ds.Tables(0).Rows(0), "OF1ART")
            Origen = "OFE" : Especial = True
        End If
    End Sub

    Private Function Precio_Tarifa(Tarifa As Object, ParamArray Pvs() As Object) As Double
        Dim T As Integer = CInt(Valor(Tarifa))
        If T < 1 Or T > 6 Then T = 1
        Return Valor(Pvs(T - 1))
    End Function

    ' A value lies in a range of the row; a range whose both ends are empty or zero is open.
    Private Function Dentro(R As DataRow, Desde As String, Hasta As String, Dato As Double) As Boolean
        If Not R.Table.Columns.Contains(Desde) Or Not R.Table.Columns.Contains(Hasta) Then Return True
        If Nada(R(Desde), True) And Nada(R(Hasta), True) Then Return True
        Return Dato >= Valor(R(Desde)) And Dato <= Valor(R(Hasta))
    End Function

    Private Function Dentro_Texto(R As DataRow, Desde As String, Hasta As String, Dato As String) As Boolean
        If Not R.Table.Columns.Contains(Desde) Or Not R.Table.Columns.Contains(Hasta) Then Return True
        If Nada(R(Desde), False) And Nada(R(Hasta), False) Then Return True
        Return String.Compare(Dato, Cadena(R(Desde)), StringComparison.Ordinal) >= 0 And String.Compare(Dato, Cadena(R(Hasta)), StringComparison.Ordinal) <= 0
    End Function

    ' --- Document totals ---------------------------------------------------------------------

    ' Recalculates the header of document Doc-Tip-Num from its lines (see Calcula_Cabecera_Doc),
    ' keeps the document it comes from (VD2) when Vd2 is a number, saves it and returns the
    ' header row as stored; Nothing when the document does not exist. The last two arguments
    ' are the caller's screen state and are kept for it.
    Public Function Actualiza_Totales_Doc(ByVal Eor As String, ByVal Doc As Object, ByVal Tip As Object, ByVal Num As Object,
                                          Optional ByVal Vd2 As Double = -1, Optional ByVal No_Hagas_Activated As Boolean = False,
                                          Optional ByVal EnIfs As Boolean = True) As DataRow
        Dim Cab As String = Comun_Publico.Set_Fic_Cab(Cadena(Doc), Eor)
        Dim Det As String = Comun_Publico.Set_Fic_Det(Cadena(Doc), Eor)
        Dim Cdc As String = Comun_Publico.Set_Cdc_Cdp(Eor)
        Dim No_Hay As Boolean
        Dim Ds As DataSet = Datos.Get_Cab(No_Hay, Doc, Tip, Num, Eor, "*", False)
        If No_Hay Then Return Nothing
        Dim Lineas As DataSet = Datos.Sel_Parametros("SELECT " & Det & ".*, IVAART FROM " & Det & " LEFT OUTER JOIN ART ON COD" & Det & " = CODART WHERE DOC" & Det & " = @P0 AND TIP" & Det & " = @P1 AND " & Cdc & Det & " = @P2",
                                                     Cadena(Doc), Cadena(Tip), Valor(Num))
        Dim Fila As DataRow = Ds.Tables(0).Rows(0)
        If Vd2 > 0 AndAlso Fila.Table.Columns.Contains("VD2" & Cab) Then Fila("VD2" & Cab) = Vd2
        Comun_Publico.Calcula_Cabecera_Doc(Fila, Cab, Det, Lineas.Tables(0))
        Datos.Graba(Cab, Fila, "S", "")
        Return Datos.Get_Cab(No_Hay, Doc, Tip, Num, Eor, "*", False).Tables(0).Rows(0)
    End Function

    ' Moves document Doc-Tip-Num to series Nueva_Serie with the next number of its counter
    ' SERIE-<header table>-<series>: the header is copied under the new number, its lines and
    ' its receivables or payables follow it, and the old header goes. Num_Ini and Num_Fin give
    ' the number taken.
    Public Sub Cambia_Serie(ByVal Eor As String, ByVal Doc As Object, ByVal Tip As Object, ByVal Num As Object, ByVal Nueva_Serie As String,
                            ByRef Num_Ini As Integer, ByRef Num_Fin As Integer, Optional ByVal IdPanta As Short = 0)
        Dim Cab As String = Comun_Publico.Set_Fic_Cab(Cadena(Doc), Eor)
        Dim Det As String = Comun_Publico.Set_Fic_Det(Cadena(Doc), Eor)
        Dim Cdc As String = Comun_Publico.Set_Cdc_Cdp(Eor)
        Dim No_Hay As Boolean, Sin_Numero As Boolean
        Dim Ds As DataSet = Datos.Get_Cab(No_Hay, Doc, Tip, Num, Eor, "*", False)
        If No_Hay Then Exit Sub
        Dim Contador As String = "SERIE-" & Cab & "-" & Nueva_Serie
        Dim Nuevo As Long
        Do
            Nuevo = Comun_Publico.Contador_Acu(Sin_Numero, "", "G", 0, "", Eor, Doc, Tip, "", Contador, "")
            If Sin_Numero Then
                MsgBox("El contador " & Contador & " está a cero. Indique una numeración", MsgBoxStyle.OkOnly)
                Exit Sub
            End If
        Loop While Datos.Existe_Cab(Doc, Tip, Nuevo, Eor)
        Dim Fila As DataRow = Ds.Tables(0).Rows(0)
        If Fila.Table.Columns.Contains("SER" & Cab) Then Fila("SER" & Cab) = Nueva_Serie
        Fila("NUM" & Cab) = Nuevo
        Datos.Graba(Cab, Fila, "A", "")
        Datos.Sql_Parametros("UPDATE " & Det & " SET " & Cdc & Det & " = @P0 WHERE DOC" & Det & " = @P1 AND TIP" & Det & " = @P2 AND " & Cdc & Det & " = @P3",
                             Nuevo, Cadena(Doc), Cadena(Tip), Valor(Num))
        Dim Cartera As String = IIf(Eor = "R", "CPR", "CAR")
        Datos.Sql_Parametros("UPDATE " & Cartera & " SET " & Cdc & Cartera & " = @P0 WHERE DOC" & Cartera & " = @P1 AND TIP" & Cartera & " = @P2 AND " & Cdc & Cartera & " = @P3",
                             Nuevo, Cadena(Doc), Cadena(Tip), Valor(Num))
        Datos.Sql_Parametros("DELETE FROM " & Cab & " WHERE DOC" & Cab & " = @P0 AND TIP" & Cab & " = @P1 AND NUM" & Cab & " = @P2", Cadena(Doc), Cadena(Tip), Valor(Num))
        If Num_Ini = 0 Or Nuevo < Num_Ini Then Num_Ini = CInt(Nuevo)
        If Nuevo > Num_Fin Then Num_Fin = CInt(Nuevo)
    End Sub

    ' Supplier reference of an invoice received and entered automatically: AUT, its date and the
    ' order of the supplier's invoices of that date, e.g. AUT-250314-2.
    Public Function Factura_Recibida_Automatica(ByVal Proveedor As Object, ByVal Fecha As Object) As String
        Dim F As Date = If(IsDate(Fecha), CDate(Fecha).Date, Today)
        Dim Ds As DataSet = Datos.Sel_Parametros("SELECT COUNT(*) FROM CFP WHERE PROCFP = @P0 AND FECCFP = @P1", Valor(Proveedor), F)
        Dim N As Double = 0
        If Ds.Tables(0).Rows.Count > 0 Then N = Valor(Ds.Tables(0).Rows(0)(0))
        Return "AUT-" & Format(F, "yyMMdd") & "-" & CStr(N + 1)
    End Function

    ' Pending part of a receivable (CAR) or payable (CPR): amount less what was paid, plus the
    ' charges (GAS) when its SGA flag is S, the charges going to the customer or supplier, as the
    ' database's FN_FAL works it out.
    Public Function Fal_Car(ByVal Fila As DataRow) As Double
        Return Falta(Fila, "CAR")
    End Function

    Public Function Fal_Cpr(ByVal Fila As DataRow) As Double
        Return Falta(Fila, "CPR")
    End Function

    Private Function Falta(Fila As DataRow, Fic As String) As Double
        Dim Gastos As Double = 0
        If Fila.Table.Columns.Contains("SGA" & Fic) AndAlso UCase(Cadena(Fila("SGA" & Fic))) = "S" Then Gastos = Col(Fila, "GAS" & Fic)
        Return Math.Round(Col(Fila, "IMP" & Fic) - Col(Fila, "PAG" & Fic) + Gastos, 2, MidpointRounding.AwayFromZero)
    End Function

    ' Cost of goods ordered and not yet served: PSCART (customer orders) and PSPART (supplier
    ' orders) of every article from the open orders' pending units.
    Public Sub Recalcula_PSC_PSP()
        Datos.Sql_Parametros("UPDATE ART SET PSCART = ISNULL((SELECT SUM(CANDPC - CA1DPC) FROM DPC INNER JOIN CPC ON DOCCPC = DOCDPC AND TIPCPC = TIPDPC AND NUMCPC = CDCDPC WHERE CODDPC = CODART AND ESTCPC < 'X' AND CANDPC > CA1DPC), 0)")
        Datos.Sql_Parametros("UPDATE ART SET PSPART = ISNULL((SELECT SUM(CANDPP - CA1DPP) FROM DPP INNER JOIN CPP ON DOCCPP = DOCDPP AND TIPCPP = TIPDPP AND NUMCPP = CDPDPP WHERE CODDPP = CODART AND ESTCPP < 'X' AND CANDPP > CA1DPP), 0)")
    End Sub

    ' --- Journal entries -----------------------------------------------------------------------

    ' Tipo "C" starts entry Cas: the next entry number of its journal type, the date of entry and
    ' the user; "D" adds line Das to entry Cas with the next line number and the entry's date.
    ' Error_Apunte turns True when the row could not be saved.
    Public Sub Crea_Apunte(ByRef Error_Apunte As Boolean, ByVal Tipo As String, ByVal Cas As DataRow, ByVal Das As DataRow,
                           Optional ByVal P5 As String = "", Optional ByVal Graba_Ya As Boolean = True, Optional ByVal P7 As Boolean = False)
        Dim Grabado As Boolean
        If Tipo = "C" Then
            Dim Ds As DataSet = Datos.Sel_Parametros("SELECT MAX(ASICAS) FROM CAS WHERE TIPCAS = @P0", Cadena(Cas("TIPCAS")))
            Cas("ASICAS") = 1 + If(Ds.Tables(0).Rows.Count > 0, Valor(Ds.Tables(0).Rows(0)(0)), 0)
            If Cas.Table.Columns.Contains("HOYCAS") Then Cas("HOYCAS") = Today
            If Cas.Table.Columns.Contains("USUCAS") Then Cas("USUCAS") = Glo_Usu
            If Not IsDate(Cas("FECCAS")) Then Cas("FECCAS") = Today
            QuitarNulos(Cas, True, False, "")
            If Graba_Ya Then Datos.Graba("CAS", Cas, "A", "", Grabado) Else Grabado = True
        Else
            Das("TIPDAS") = Cas("TIPCAS")
            Das("ASIDAS") = Cas("ASICAS")
            Dim Ds As DataSet = Datos.Sel_Parametros("SELECT MAX(LINDAS) FROM DAS WHERE TIPDAS = @P0 AND ASIDAS = @P1", Cadena(Cas("TIPCAS")), Valor(Cas("ASICAS")))
            Das("LINDAS") = 1 + If(Ds.Tables(0).Rows.Count > 0, Valor(Ds.Tables(0).Rows(0)(0)), 0)
            If Das.Table.Columns.Contains("FECDAS") AndAlso Not IsDate(Das("FECDAS")) Then Das("FECDAS") = Cas("FECCAS")
            QuitarNulos(Das, True, False, "")
            If Graba_Ya Then Datos.Graba("DAS", Das, "A", "", Grabado) Else Grabado = True
        End If
        Error_Apunte = Not Grabado
    End Sub

    ' --- Codes -------------------------------------------------------------------------------

    ' Check digit of a 12-digit EAN-13 body.
    Friend Function Digito_Control_Ean(ByVal Cuerpo As String) As String
        Dim Suma As Integer = 0
        For I As Integer = 1 To 12
            Dim D As Integer = Asc(Mid(Cuerpo, I, 1)) - 48
            Suma += If(I Mod 2 = 0, D * 3, D)
        Next
        Return CStr((10 - Suma Mod 10) Mod 10)
    End Function

    ' An EAN-13 with a good check digit; a 12-digit code counts as one with a 0 in front.
    Public Function Es_Ean13(ByVal Codigo As Object) As Boolean
        Dim C As String = Trim(Cadena(Codigo))
        If Len(C) = 12 Then C = "0" & C
        If Len(C) <> 13 OrElse Not System.Text.RegularExpressions.Regex.IsMatch(C, "^[0-9]{13}$") Then Return False
        Return Digito_Control_Ean(Mid(C, 1, 12)) = Mid(C, 13, 1)
    End Function

    ' Reads an in-store EAN-13 (first digit 2): an article whose EANART gives the first seven
    ' digits and ends in ppppp (weight in grams follows) or iiiii (amount in cents follows, the
    ' weight is the amount by the price PV1ART); or a scale label (23, 25, 26) with the article
    ' by its alternative code in digits 3-7 and the amount in 8-12. Es_Interno says it was an
    ' in-store code.
    Public Sub Articulo_Ean13_Campos(ByVal Ean As String, ByRef Articulo As String, ByRef Lote As String, ByRef Peso As Double, ByRef Es_Interno As Boolean)
        Articulo = "" : Peso = 0
        Es_Interno = Len(Ean) = 13 AndAlso Mid(Ean, 1, 1) = "2"
        If Not Es_Interno Then Exit Sub
        Dim Ds As DataSet = Datos.Sel_Parametros("SELECT CODART, EANART, PV1ART FROM ART WHERE EANART LIKE @P0", Mid(Ean, 1, 7) & "%")
        For Each R As DataRow In Ds.Tables(0).Rows
            Dim Plantilla As String = Cadena(R("EANART"))
            If Mid(Plantilla, 8, 5) = "ppppp" Then
                Articulo = Cadena(R("CODART")) : Peso = Valor(Mid(Ean, 8, 5)) / 1000
                Exit Sub
            ElseIf Mid(Plantilla, 8, 5) = "iiiii" Then
                Articulo = Cadena(R("CODART"))
                If Valor(R("PV1ART")) > 0 Then Peso = Math.Round(Valor(Mid(Ean, 8, 5)) / 100 / Valor(R("PV1ART")), 3, MidpointRounding.AwayFromZero)
                Exit Sub
            End If
        Next
        If {"23", "25", "26"}.Contains(Mid(Ean, 1, 2)) Then
            Ds = Datos.Sel_Parametros("SELECT CODART, PV1ART, KOUART FROM ART WHERE CO1ART = @P0 OR CO1ART = @P1", "0" & Mid(Ean, 3, 5), CStr(CLng(Mid(Ean, 3, 5))))
            If Ds.Tables(0).Rows.Count > 0 Then
                Articulo = Cadena(Ds.Tables(0).Rows(0)("CODART"))
                If Valor(Ds.Tables(0).Rows(0)("PV1ART")) > 0 Then Peso = Math.Round(Valor(Mid(Ean, 8, 5)) / 100 / Valor(Ds.Tables(0).Rows(0)("PV1ART")), 3, MidpointRounding.AwayFromZero)
            End If
        End If
    End Sub

    ' EAN-13 of a model in a colour and size: the one kept on the model for that size, else the
    ' one Genera_Ean13_TYC makes from the model's EAN part (MODEANMODE, or its code).
    Public Function Modelo_Color_Talla_Ean(ByVal Modelo As Object, ByVal Color As Object, ByVal Talla As Object) As String
        Dim No_Hay As Boolean
        Dim Ds As DataSet = Datos.Get_Mode(No_Hay, Modelo, "*", False)
        Dim Base As Object = Modelo
        If Not No_Hay Then
            Dim R As DataRow = Ds.Tables(0).Rows(0)
            Dim Columna As String = "EAN" & Format(Valor(Talla), "00") & "MODE"
            If R.Table.Columns.Contains(Columna) AndAlso Es_Ean13(R(Columna)) Then Return Cadena(R(Columna))
            If R.Table.Columns.Contains("MODEANMODE") AndAlso Not Nada(R("MODEANMODE"), False) Then Base = R("MODEANMODE")
        End If
        Return Comun_Publico.Genera_Ean13_TYC(Base, Color, Talla)
    End Function

    ' A Godex (EZPL) text command whose text marks bold parts with <b> </b>: the command with the
    ' whole text, then the same command one dot to the right with only the bold parts, so they
    ' print twice and stand out. A line that is no text command only loses the marks.
    Public Function Separa_Negrita_Godex(ByVal Linea As String) As String
        Dim Limpia As String = Replace(Replace(Linea, "<b>", ""), "</b>", "")
        Dim Partes() As String = Split(Linea, ",", 8)
        If UBound(Partes) < 7 OrElse Not Partes(0).StartsWith("A") OrElse Not IsNumeric(Partes(1)) Then Return Limpia
        Dim Texto As String = Partes(7)
        Dim Negrita As New System.Text.StringBuilder
        Dim Dentro As Boolean = False
        Dim I As Integer = 1
        Do While I <= Len(Texto)
            If Mid(Texto, I, 3) = "<b>" Then
                Dentro = True : I += 3
            ElseIf Mid(Texto, I, 4) = "</b>" Then
                Dentro = False : I += 4
            Else
                Negrita.Append(If(Dentro, Mid(Texto, I, 1), " "))
                I += 1
            End If
        Loop
        Partes(1) = CStr(CInt(Partes(1)) + 1)
        Partes(7) = Negrita.ToString
        Return Limpia & vbCrLf & String.Join(",", Partes)
    End Function

    ' --- Special data ------------------------------------------------------------------------

    ' The value of a special datum of the action language: !HOY (today), !HORA (the time as
    ' hours and hundredths of the clock, e.g. 9.05), !HORAPUN (hh:mm:ss), !AHORA, !ANO, !MES,
    ' !DIA, !USUARIO, !EMPRESA, !CATALOGO, !CAJA, !PANTALLA, !IDPANTALLA, !TITULO, !FI1, !FI2,
    ' !TECLA (last text typed) and !ULTTXT (last field). Es_Especial says whether Campo was one.
    Public Function Dato_Especial(ByVal Campo As String, Optional ByVal Tecleado As String = "", Optional ByVal Ultimo_Txt As String = "",
                                  Optional ByRef Es_Especial As Boolean = False, Optional ByVal Pantalla As String = "",
                                  Optional ByVal Fi1 As String = "", Optional ByVal Fi2 As String = "", Optional ByVal Titulo As String = "",
                                  Optional ByVal IdPanta As Object = 0) As String
        Es_Especial = True
        Dim Ahora As Date = Now
        Select Case UCase(Trim(Campo))
            Case "!HOY" : Return If(Glo_Hoy <> "", Glo_Hoy, Format(Today, "dd/MM/yyyy"))
            Case "!HORA" : Return CStr(Math.Round(Ahora.Hour + Ahora.Minute / 100, 2))
            Case "!HORAPUN" : Return Format(Ahora, "HH:mm:ss")
            Case "!AHORA" : Return Format(Ahora, "dd/MM/yyyy HH:mm:ss")
            Case "!ANO" : Return CStr(Ahora.Year)
            Case "!MES" : Return Format(Ahora.Month, "00")
            Case "!DIA" : Return Format(Ahora.Day, "00")
            Case "!USUARIO" : Return Glo_Usu
            Case "!EMPRESA" : Return Glo_Empresa
            Case "!CATALOGO" : Return Glo_Catalogo
            Case "!CAJA" : Return Glo_Caja
            Case "!PANTALLA" : Return Pantalla
            Case "!IDPANTALLA" : Return Cadena(IdPanta)
            Case "!TITULO" : Return Titulo
            Case "!FI1" : Return Fi1
            Case "!FI2" : Return Fi2
            Case "!TECLA" : Return Tecleado
            Case "!ULTTXT" : Return Ultimo_Txt
        End Select
        Es_Especial = False
        Return Campo
    End Function

    ' --- Fields of the company's tables ---------------------------------------------------------

    Private ReadOnly Info_Campos As New Dictionary(Of String, DataColumn)(StringComparer.OrdinalIgnoreCase)

    ' The column of a company table by its name (the name ends in the table code): from the
    ' empty rows already loaded, else from the table the name's ending names.
    Private Function Columna_De(Campo As String) As DataColumn
        Dim Col As DataColumn = Nothing
        If Info_Campos.TryGetValue(Campo, Col) Then Return Col
        For Each T As DataTable In Ds_Fic.Tables
            If T.Columns.Contains(Campo) Then Col = T.Columns(Campo) : Exit For
        Next
        If Col Is Nothing AndAlso SqlServer Then
            For Largo As Integer = 3 To Len(Campo) - 2
                Dim Tabla As String = Right(Campo, Largo)
                Dim Ds As DataSet = Datos.Sel_Parametros("SELECT C.NAME FROM SYSCOLUMNS C INNER JOIN SYSOBJECTS O ON C.ID = O.ID WHERE O.NAME = @P0 AND C.NAME = @P1", Tabla, Campo)
                If Ds.Tables(0).Rows.Count > 0 Then
                    Dim Fila As DataRow = Datos.New_row(Tabla)
                    If Fila IsNot Nothing AndAlso Fila.Table.Columns.Contains(Campo) Then Col = Fila.Table.Columns(Campo)
                    Exit For
                End If
            Next
        ElseIf Col Is Nothing AndAlso Len(Campo) > 3 Then
            Dim Fila As DataRow = Datos.New_row(Right(Campo, 3))
            If Fila IsNot Nothing AndAlso Fila.Table.Columns.Contains(Campo) Then Col = Fila.Table.Columns(Campo)
        End If
        Info_Campos(Campo) = Col
        Return Col
    End Function

    Private ReadOnly Largos As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)

    ' Length of a text field, -1 when the field is unknown or not text: the width the row schema
    ' gives, else the one SQL Server keeps for the column (in characters).
    Public Function Lon_Campo(ByVal Campo As String) As Integer
        Dim Largo As Integer
        If Largos.TryGetValue(Campo, Largo) Then Return Largo
        Largo = -1
        Dim C As DataColumn = Columna_De(Campo)
        If C IsNot Nothing AndAlso C.DataType Is GetType(String) Then
            If C.MaxLength > 0 Then
                Largo = C.MaxLength
            ElseIf SqlServer AndAlso C.Table IsNot Nothing Then
                Dim Ds As DataSet = Datos.Sel_Parametros("SELECT C.LENGTH, C.XTYPE FROM SYSCOLUMNS C INNER JOIN SYSOBJECTS O ON C.ID = O.ID WHERE O.NAME = @P0 AND C.NAME = @P1", C.Table.TableName, Campo)
                If Ds.Tables(0).Rows.Count > 0 Then
                    Largo = CInt(Valor(Ds.Tables(0).Rows(0)(0)))
                    If {231, 239}.Contains(CInt(Valor(Ds.Tables(0).Rows(0)(1)))) Then Largo \= 2
                    If Largo <= 0 Then Largo = -1
                End If
            End If
        End If
        Largos(Campo) = Largo
        Return Largo
    End Function

    ' Kind of a field: "N" number, "F" date, "A" text (or unknown).
    Public Function Tipo_Dato_Campo(ByVal Campo As String) As String
        Dim C As DataColumn = Columna_De(Campo)
        If C Is Nothing Then Return "A"
        If C.DataType Is GetType(Date) Then Return "F"
        If C.DataType Is GetType(String) OrElse C.DataType Is GetType(Byte()) Then Return "A"
        Return "N"
    End Function

    ' A new row with the defaults of its table: empty text, zero numbers, today in the dates of
    ' the row's own table (FEC...), the company's warehouse (WAL) in its warehouse field.
    Public Function Valores_Defecto_Fic(ByVal Fila As DataRow) As DataRow
        If Fila Is Nothing Then Return Fila
        For Each C As DataColumn In Fila.Table.Columns
            If Not IsDBNull(Fila(C)) Then Continue For
            If C.DefaultValue IsNot Nothing AndAlso Not IsDBNull(C.DefaultValue) Then
                Fila(C) = C.DefaultValue
            ElseIf C.DataType Is GetType(String) Then
                Fila(C) = ""
            ElseIf C.DataType Is GetType(Date) Then
                If C.ColumnName.StartsWith("FEC") Then Fila(C) = Today
            ElseIf C.DataType IsNot GetType(Byte()) AndAlso C.DataType IsNot GetType(Boolean) Then
                Fila(C) = 0
            End If
            If C.ColumnName.StartsWith("ALM") AndAlso Len(C.ColumnName) <= 6 AndAlso Par("WAL") <> "" Then
                Try
                    Fila(C) = Par("WAL")
                Catch ex As Exception
                End Try
            End If
        Next
        Return Fila
    End Function

    ' --- Line updates of the Access companies --------------------------------------------------
    ' On SQL Server the triggers of the company's tables do this work; an Access company does it
    ' here after a grid line is saved or deleted. Ant holds the line before, Nue after (either
    ' may be empty).

    Private Function Tabla_De(T As DataTable, Prefijo As String) As String
        For Each C As DataColumn In T.Columns
            If C.ColumnName.StartsWith(Prefijo) Then Return Mid(C.ColumnName, Len(Prefijo) + 1)
        Next
        Return ""
    End Function

    Private Iterator Function Con_Signo(Ant As DataTable, Nue As DataTable) As IEnumerable(Of KeyValuePair(Of DataRow, Integer))
        If Ant IsNot Nothing Then
            For Each R As DataRow In Ant.Rows
                Yield New KeyValuePair(Of DataRow, Integer)(R, -1)
            Next
        End If
        If Nue IsNot Nothing Then
            For Each R As DataRow In Nue.Rows
                Yield New KeyValuePair(Of DataRow, Integer)(R, 1)
            Next
        End If
    End Function

    ' Adds Cantidad (which may be negative) to the entries (Entrada) or exits of an article in a
    ' warehouse and lot, and to the article's totals ENTART/SALART.
    Private Sub Mueve_Stock(Articulo As Object, Almacen As Object, Lote As Object, Cantidad As Double, Entrada As Boolean)
        If Nada(Articulo, False) OrElse Cadena(Articulo) = "-" OrElse Cantidad = 0 Then Exit Sub
        If Not Datos.Existe_Ara(Articulo, Almacen, Lote) Then Datos.Crea_Ara(Articulo, Almacen, Lote)
        Dim Cara As String = IIf(Entrada, "ENT", "SAL")
        Datos.Sql_Parametros("UPDATE ARA SET " & Cara & "ARA = " & Cara & "ARA + @P0 WHERE ARTARA = @P1 AND ALMARA = @P2 AND LOTARA = @P3",
                             Cantidad, Cadena(Articulo), Datos.Almacen_Clave(Almacen), Cadena(Lote))
        Datos.Sql_Parametros("UPDATE ART SET " & Cara & "ART = " & Cara & "ART + @P0 WHERE CODART = @P1", Cantidad, Cadena(Articulo))
    End Sub

    ' Journal lines (DAS) add their amount to the debit (D) or credit of their account's year
    ' and month in PRE.
    Public Sub ActLin_Pre(ByVal Ant As DataTable, ByVal Nue As DataTable)
        For Each P In Con_Signo(Ant, Nue)
            Dim R As DataRow = P.Key
            If Nada(R("CUEDAS"), False) OrElse Not IsDate(R("FECDAS")) Then Continue For
            Dim Fecha As Date = CDate(R("FECDAS"))
            Dim Columna As String = IIf(Cadena(R("COADAS")) = "D", "DEOPRE_", "HEOPRE_") & Format(Fecha.Month, "00")
            Dim Cambia As Integer = Datos.Sql_Parametros("UPDATE PRE SET " & Columna & " = " & Columna & " + @P0 WHERE ANOPRE = @P1 AND CUEPRE = @P2",
                                                         P.Value * Valor(R("IMPDAS")), Fecha.Year, Cadena(R("CUEDAS")))
            If Cambia = 0 Then
                Datos.Sql_Parametros("INSERT INTO PRE (ANOPRE, CUEPRE, " & Columna & ") VALUES (@P0, @P1, @P2)", Fecha.Year, Cadena(R("CUEDAS")), P.Value * Valor(R("IMPDAS")))
            End If
        Next
    End Sub

    ' The ledger (PRE) worked out again from the journal (DAS): the debit and credit of each account
    ' in every month the dates Desde to Hasta touch (the whole journal when they are none) are
    ' the sums of its lines of that month, as ActLin_Pre keeps them. The run is logged (CTS,
    ' RECALC-SALDOS) for the reminder at login.
    Public Sub Recalcula_Saldos(ByVal Desde As Object, ByVal Hasta As Object)
        Dim Inicio, Fin As Date
        If IsDate(Desde) And IsDate(Hasta) Then
            Inicio = CDate(Desde).Date : Fin = CDate(Hasta).Date
        Else
            Dim Ds As DataSet = Datos.Sel_Parametros("SELECT MIN(FECDAS), MAX(FECDAS) FROM DAS")
            If Ds.Tables(0).Rows.Count = 0 OrElse Not IsDate(Ds.Tables(0).Rows(0)(0)) Then Exit Sub
            Inicio = CDate(Ds.Tables(0).Rows(0)(0)).Date : Fin = CDate(Ds.Tables(0).Rows(0)(1)).Date
        End If
        Dim Mes As New Date(Inicio.Year, Inicio.Month, 1)
        Do While Mes <= Fin
            Dim Sufijo As String = Format(Mes.Month, "00")
            Datos.Sql_Parametros("UPDATE PRE SET DEOPRE_" & Sufijo & " = 0, HEOPRE_" & Sufijo & " = 0 WHERE ANOPRE = @P0", Mes.Year)
            Dim Sumas As DataSet = Datos.Sel_Parametros("SELECT CUEDAS, COADAS, SUM(IMPDAS) FROM DAS WHERE FECDAS >= @P0 AND FECDAS < @P1 AND ISNULL(CUEDAS,'') <> '' GROUP BY CUEDAS, COADAS",
                                                        Mes, Mes.AddMonths(1))
            For Each R As DataRow In Sumas.Tables(0).Rows
                Dim Columna As String = IIf(Cadena(R("COADAS")) = "D", "DEOPRE_", "HEOPRE_") & Sufijo
                If Datos.Sql_Parametros("UPDATE PRE SET " & Columna & " = @P0 WHERE ANOPRE = @P1 AND CUEPRE = @P2", Valor(R(2)), Mes.Year, Cadena(R("CUEDAS"))) = 0 Then
                    Datos.Sql_Parametros("INSERT INTO PRE (ANOPRE, CUEPRE, " & Columna & ") VALUES (@P0, @P1, @P2)", Mes.Year, Cadena(R("CUEDAS")), Valor(R(2)))
                End If
            Next
            Mes = Mes.AddMonths(1)
        Loop
        Controla_Braletro("Desde " & Format(Inicio, "dd/MM/yyyy") & " hasta " & Format(Fin, "dd/MM/yyyy"), "RECALC-SALDOS")
    End Sub

    ' Lines of a customer or supplier document: delivery notes, tickets and invoices made without
    ' a delivery note move the stock (exits for customers, entries for suppliers); order lines
    ' change the article's units pending to serve (PSCART/PSPART). The header's totals follow.
    Public Sub ActLin_Ddc_Ddp_Access(ByVal Ant As DataTable, ByVal Nue As DataTable, ByVal A3 As Boolean, ByVal A4 As Boolean, ByVal A5 As Boolean,
                                     ByVal A6 As Boolean, ByVal A7 As Boolean, ByVal A8 As Boolean, ByVal A9 As Boolean, ByVal Numero_Regimen As String,
                                     ByVal Serie As String, ByVal Vd0 As String, ByVal Fecha_Documento As String, ByVal Titular As Double,
                                     ByVal Moneda As Double, ByVal Dcto_Pie As Double, ByVal Dpp As Double, ByVal Dcto_Linea As Double,
                                     ByVal Gto_Aduana As Double, ByVal Facturar_Sobre_Pedido As String)
        Dim Det As String = Tabla_De(If(Nue IsNot Nothing AndAlso Nue.Columns.Count > 0, Nue, Ant), "DOC")
        If Det = "" Then Exit Sub
        Dim Eor As String = Comun_Publico.Set_Eor(Det)
        Dim Cdc As String = Comun_Publico.Set_Cdc_Cdp(Eor)
        Dim Clase As String = Mid(Det, 2, 1)
        Dim Doc As Object = Nothing, Tip As Object = Nothing, Num As Object = Nothing
        For Each P In Con_Signo(Ant, Nue)
            Dim R As DataRow = P.Key
            Doc = R("DOC" & Det) : Tip = R("TIP" & Det) : Num = R(Cdc & Det)
            Dim Cantidad As Double = Valor(R("CAN" & Det)) * P.Value
            If Clase = "A" Or (Clase = "F" And Vd0 <> "ALB" And Nada(If(R.Table.Columns.Contains("VDL" & Det), R("VDL" & Det), ""), False)) Then
                Mueve_Stock(R("COD" & Det), R("ALM" & Det), If(R.Table.Columns.Contains("LOT" & Det), R("LOT" & Det), ""), Cantidad, Eor = "R")
            ElseIf Clase = "P" AndAlso Not Nada(R("COD" & Det), False) Then
                Dim Pendiente As Double = (Valor(R("CAN" & Det)) - Col(R, "CA1" & Det)) * P.Value
                Datos.Sql_Parametros("UPDATE ART SET " & IIf(Eor = "R", "PSPART", "PSCART") & " = " & IIf(Eor = "R", "PSPART", "PSCART") & " + @P0 WHERE CODART = @P1", Pendiente, Cadena(R("COD" & Det)))
            End If
        Next
        If Doc IsNot Nothing Then Actualiza_Totales_Doc(Eor, Doc, Tip, Num, -1, False, True)
    End Sub

    ' Lines of a sizes-and-colours document: the line they come from (VDL) gets its served units
    ' S01-S20 changed by the line's units C01-C20; an order line's units change the units to cut
    ' (O01-O20) of the cutting-order lines that point at it, unless Opcion is NO-TOCAR-DORTC.
    Public Sub ActLin_Ddctc_Ddptc(ByVal Ant As DataTable, ByVal Nue As DataTable, ByVal Eor As String, Optional ByVal Opcion As String = "")
        Dim Det As String = IIf(Eor = "R", "DDPTC", "DDCTC")
        For Each P In Con_Signo(Ant, Nue)
            Dim R As DataRow = P.Key
            Dim Vdl As String = If(R.Table.Columns.Contains("VDL" & Det), Cadena(R("VDL" & Det)), "")
            If Len(Vdl) >= 18 AndAlso IsNumeric(Mid(Vdl, 8, 7)) AndAlso IsNumeric(Mid(Vdl, 15, 4)) AndAlso Valor(Mid(Vdl, 15, 4)) <> 0 Then
                Suma_Tallas(Det, "S", R, "C", Det, P.Value, {"DOC" & Det, "TIP" & Det, "SER" & Det, "NUM" & Det, "LIN" & Det},
                            {Trim(Mid(Vdl, 1, 3)), Trim(Mid(Vdl, 4, 1)), Trim(Mid(Vdl, 5, 3)), Valor(Mid(Vdl, 8, 7)), Valor(Mid(Vdl, 15, 4))})
            End If
            If Opcion <> "NO-TOCAR-DORTC" AndAlso Cadena(R("DOC" & Det)) = "PED" AndAlso Eor = "E" Then
                Suma_Tallas("DORTC", "O", R, "C", Det, P.Value, {"DOCPDORTC", "TIPPDORTC", "SERPDORTC", "NUMPDORTC", "LINPDORTC"},
                            {Cadena(R("DOC" & Det)), Cadena(R("TIP" & Det)), Cadena(R("SER" & Det)), Valor(R("NUM" & Det)), Valor(R("LIN" & Det))})
            End If
        Next
    End Sub

    ' Stock moves between warehouses (DMO): the units leave the origin AORDMO and enter the
    ' destination ADEDMO.
    Public Sub ActLin_Dmo(ByVal Ant As DataTable, ByVal Nue As DataTable)
        For Each P In Con_Signo(Ant, Nue)
            Dim R As DataRow = P.Key
            Dim Lote As Object = If(R.Table.Columns.Contains("LOTDMO"), R("LOTDMO"), "")
            Mueve_Stock(R("CODDMO"), R("AORDMO"), Lote, Valor(R("CANDMO")) * P.Value, False)
            Mueve_Stock(R("CODDMO"), R("ADEDMO"), Lote, Valor(R("CANDMO")) * P.Value, True)
        Next
    End Sub

    ' Cutting-order lines (DORTC): their units to cut O01-O20 count on the order line they point
    ' at (its O01-O20).
    Public Sub ActLin_Dortc(ByVal Ant As DataTable, ByVal Nue As DataTable)
        For Each P In Con_Signo(Ant, Nue)
            Dim R As DataRow = P.Key
            Suma_Tallas("DDCTC", "O", R, "O", "DORTC", P.Value,
                        {"DOCDDCTC", "TIPDDCTC", "SERDDCTC", "NUMDDCTC", "LINDDCTC"},
                        {Cadena(R("DOCPDORTC")), Cadena(R("TIPPDORTC")), Cadena(R("SERPDORTC")), Valor(R("NUMPDORTC")), Valor(R("LINPDORTC"))})
        Next
    End Sub

    ' Entries of cut garments (DORTE): their units C01-C20 are the made units F01-F20 of the
    ' cutting order's line of the same model and colour.
    Public Sub ActLin_Dorte(ByVal Ant As DataTable, ByVal Nue As DataTable)
        For Each P In Con_Signo(Ant, Nue)
            Dim R As DataRow = P.Key
            Suma_Tallas("DORTC", "F", R, "C", "DORTE", P.Value,
                        {"SERDORTC", "NUMDORTC", "MODDORTC", "COLDORTC"},
                        {Cadena(R("SERDORTE")), Valor(R("NUMDORTE")), Cadena(R("MODDORTE")), Cadena(R("COLDORTE"))})
        Next
    End Sub

    ' Materials of a cutting order (DORTM) leave the stock of the company's warehouse.
    Public Sub ActLin_Dortm(ByVal Ant As DataTable, ByVal Nue As DataTable)
        For Each P In Con_Signo(Ant, Nue)
            Dim R As DataRow = P.Key
            Mueve_Stock(R("ARTDORTM"), Par("WAL"), "", Valor(R("CANDORTM")) * P.Value, False)
        Next
    End Sub

    ' Adds the size units of row R (columns Letra_Origen01-20 + Fic_Origen) to the size columns
    ' Letra01-20 + Tabla of the rows with the given keys.
    Private Sub Suma_Tallas(Tabla As String, Letra As String, R As DataRow, Letra_Origen As String, Fic_Origen As String, Signo As Integer,
                            Claves() As String, Valores_Clave() As Object)
        Dim Sentencia As New System.Text.StringBuilder("UPDATE " & Tabla & " SET ")
        Dim Valores As New List(Of Object)
        For I As Integer = 1 To Max_Tallas
            Dim Destino As String = Letra & Format(I, "00") & Tabla
            If I > 1 Then Sentencia.Append(", ")
            Sentencia.Append(Destino & " = ISNULL(" & Destino & ", 0) + @P" & Valores.Count)
            Valores.Add(Col(R, Letra_Origen & Format(I, "00") & Fic_Origen) * Signo)
        Next
        Sentencia.Append(" WHERE ")
        For K As Integer = 0 To UBound(Claves)
            If K > 0 Then Sentencia.Append(" AND ")
            Sentencia.Append(Claves(K) & " = @P" & Valores.Count)
            Valores.Add(Valores_Clave(K))
        Next
        Datos.Sql_Parametros(Sentencia.ToString, Valores.ToArray)
    End Sub

End Module
