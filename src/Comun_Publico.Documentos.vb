' Module Comun_Publico: the business helpers of documents, stock and production that the
' document links, imports, scale loads and production routines call: counters, line and
' document totals, lots, stock regularisation, collections, production orders, series.
Partial Module Comun_Publico

    ' Flags of the company's line of business (sizes and colours, fruit trade), the till of this
    ' workstation, the training and demonstration modes and the user's own-documents-only
    ' permission. No part of the program sets them, so the plain business runs: no sizes and
    ' colours, no fruit trade, till 0.
    Public Glo_FrutasVerduras As Boolean
    Public Glo_Tallas As Boolean
    Public Glo_TallasTPV As Boolean
    Public Glo_Caja As String = "0"
    Public Glo_Alumno_Practicas As String = ""
    Public Glo_ModoDemostracion As Boolean
    ' Name of a long process running; while it is set no screen closes and no button acts.
    Public Glo_Proceso As String = ""
    ' The user sees only the documents he made himself.
    Public Permiso_Solo_Mis_Documentos As Boolean

    ' --- Counters ------------------------------------------------------------------------

    ' Counter Drn of ACU (or the counter of series Serie): Operacion "G" gives the next number,
    ' "R" gives a number back (the counter goes down when Ult_Numero is its last one) and "L"
    ' reads the last number given. Error_Contador turns True when no number could be had (0).
    ' On SQL Server the procedure PA_CONTADOR_ACU does it under its own lock.
    Public Function Contador_Acu(ByRef Error_Contador As Boolean, Optional ByVal Cnn As String = "", Optional ByVal Operacion As String = "G",
                                 Optional ByVal Drn As Integer = 2, Optional ByVal Ult_Numero As Object = "", Optional ByVal Eor As Object = "",
                                 Optional ByVal Doc As Object = "", Optional ByVal Tip As Object = "", Optional ByVal Num As Object = "",
                                 Optional ByVal Serie As Object = "", Optional ByVal Caja As Object = "") As Long
        Dim Numero As Long
        If SqlServer Then
            Numero = Datos.PA_Contador_Acu(Operacion, Drn, Cadena(Ult_Numero), Cadena(Eor), Cadena(Doc), Cadena(Tip), Cadena(Num), Cadena(Serie), Cadena(Caja))
        Else
            Numero = Contador_Acu_Tabla(Operacion, Drn, Valor(Ult_Numero), Cadena(Serie))
        End If
        Error_Contador = (Numero = 0 And Operacion = "G")
        Return Numero
    End Function

    ' The same work on the ACU table itself, for an Access company.
    Private Function Contador_Acu_Tabla(Operacion As String, Drn As Integer, Ult_Numero As Double, Serie As String) As Long
        Dim Columna As String, Clave As Object
        If Serie <> "" Then
            Columna = "DESACU" : Clave = Serie
        Else
            Columna = "DRNACU" : Clave = CDbl(Drn)
        End If
        Dim Ds As DataSet = Datos.Sel_Parametros("SELECT NUMACU FROM ACU WHERE " & Columna & " = @P0", Clave)
        If Ds.Tables(0).Rows.Count = 0 Then Return 0
        Dim Actual As Long = CLng(Valor(Ds.Tables(0).Rows(0)(0)))
        Select Case Operacion
            Case "G"
                Actual += 1
                If Datos.Sql_Parametros("UPDATE ACU SET NUMACU = @P0 WHERE " & Columna & " = @P1 AND NUMACU = @P2", Actual, Clave, Actual - 1) <> 1 Then Return 0
                Return Actual
            Case "R"
                If Ult_Numero = Actual Then
                    Datos.Sql_Parametros("UPDATE ACU SET NUMACU = @P0 WHERE " & Columna & " = @P1 AND NUMACU = @P2", Actual - 1, Clave, Actual)
                    Return Actual - 1
                End If
                Return Actual
            Case Else
                Return Actual
        End Select
    End Function

    ' --- Values --------------------------------------------------------------------------

    ' A number as an SQL literal, with the decimal point.
    Public Function Valor_Update(ByVal Dato As Object) As String
        Return Valor(Dato).ToString(Globalization.CultureInfo.InvariantCulture)
    End Function

    ' Rounds Numero to a multiple of Unidad: to the nearest one, or up to the next one when
    ' Arriba is True (e.g. 2.1 with unit 1 gives 3). A unit of 0 leaves the number as it is.
    Public Function F_Redon(ByVal Numero As Object, ByVal Unidad As Object, ByVal Arriba As Boolean) As Double
        Dim N As Double = Valor(Numero)
        Dim U As Double = Math.Abs(Valor(Unidad))
        If U = 0 Then Return N
        Dim Veces As Double = Math.Round(N / U, 9)
        If Arriba Then
            Veces = Math.Ceiling(Veces)
        Else
            Veces = Math.Round(Veces, MidpointRounding.AwayFromZero)
        End If
        Dim Decimales As Integer = 0
        Do While Decimales < 10 AndAlso Math.Abs(U * 10 ^ Decimales - Math.Round(U * 10 ^ Decimales)) > 0.0000001
            Decimales += 1
        Loop
        Return Math.Round(Veces * U, Decimales, MidpointRounding.AwayFromZero)
    End Function

    ' A number in fixed digits with no decimal point, as the scale files take it: Enteros and
    ' Decimales digits, zeros in front, e.g. 12.5 with 5 and 2 gives "0001250". Signo "" writes
    ' no sign; any other text writes "-" before a negative number and itself before another.
    Public Function Formato_Cobol(ByVal Numero As Object, ByVal Enteros As Integer, ByVal Decimales As Integer, ByVal Signo As String) As String
        Dim N As Double = Valor(Numero)
        Dim Cifras As String = Format(Math.Round(Math.Abs(N) * 10 ^ Decimales, MidpointRounding.AwayFromZero), New String("0"c, Enteros + Decimales))
        If Len(Cifras) > Enteros + Decimales Then Cifras = Right(Cifras, Enteros + Decimales)
        If Signo = "" Then Return Cifras
        If N < 0 Then Return "-" & Cifras
        Return Signo & Cifras
    End Function

    ' Sales (E) or purchases (R) side of a table or document code: supplier tables end in P
    ' (CAP, DFP, CDPTC ...) or are the payables (CPR, PAG, CRR/DRR); the rest are sales.
    Public Function Set_Eor(ByVal Fic As Object) As String
        Dim F As String = UCase(Cadena(Fic))
        Select Case F
            Case "CAR", "COB" : Return "E"
            Case "CPR", "PAG", "CRR", "DRR" : Return "R"
        End Select
        If Mid(F, 3, 1) = "P" Then Return "R"
        Return "E"
    End Function

    ' Column prefix of the document number in the lines: CDC for sales, CDP for purchases.
    Public Function Set_Cdc_Cdp(ByVal Eor As String) As String
        If Eor = "R" Then Return "CDP"
        Return "CDC"
    End Function

    ' A document date is allowed when the blocked period (a date up to which documents are
    ' closed, e.g. the FECHDOCCLI parameter) is empty or the date falls after it.
    Public Function Fecha_Permitida(ByVal Fecha As Object, ByVal Bloqueada_Hasta As Object) As Boolean
        If Not IsDate(Bloqueada_Hasta) Then Return True
        If Not IsDate(Fecha) Then Return False
        Return CDate(Fecha).Date > CDate(Bloqueada_Hasta).Date
    End Function

    ' The actions of a company preset (CFGPRE key Clave), "" when there is none.
    Public Function Acc_CfgPre(ByVal Clave As String) As String
        If DsCFGPRE Is Nothing OrElse DsCFGPRE.Tables.Count = 0 Then Return ""
        Dim Filas() As DataRow = DsCFGPRE.Tables(0).Select("CLACFGPRE = '" & Replace(Clave, "'", "''") & "'")
        If Filas.Length = 0 Then Return ""
        Return Cadena(Filas(0)("VALCFGPRE"))
    End Function

    ' --- Lines and totals ----------------------------------------------------------------

    Friend Function Col(Fila As DataRow, Columna As String) As Double
        If Fila.Table.Columns.Contains(Columna) Then Return Valor(Fila(Columna))
        Return 0
    End Function

    ' Amount of a line of table Fic: quantity (the weight when it is sold by kilo, KOU "K") by
    ' price, less the three discounts in cascade, rounded to Decimales.
    Public Function Total_Linea(ByVal Fila As DataRow, ByVal Fic As String, Optional ByVal Decimales As Integer = 2) As Double
        Dim Cantidad As Double = Col(Fila, "CAN" & Fic)
        If Fila.Table.Columns.Contains("KOU" & Fic) AndAlso Cadena(Fila("KOU" & Fic)) = "K" AndAlso Fila.Table.Columns.Contains("PES" & Fic) Then
            Cantidad = Col(Fila, "PES" & Fic)
        End If
        Dim Total As Double = Cantidad * Col(Fila, "PRE" & Fic)
        Total = Total * (1 - Col(Fila, "DT1" & Fic) / 100) * (1 - Col(Fila, "DT2" & Fic) / 100) * (1 - Col(Fila, "DT3" & Fic) / 100)
        Return Math.Round(Total, Decimales, MidpointRounding.AwayFromZero)
    End Function

    ' Units of a sizes-and-colours line: the sum of its size quantities C01 ... C20.
    Public Function Cantidad_Linea_Tyc(ByVal Fila As DataRow, ByVal Fic As String) As Double
        Dim Suma As Double = 0
        For I As Integer = 1 To Max_Tallas
            Suma += Col(Fila, "C" & Format(I, "00") & Fic)
        Next
        Return Suma
    End Function

    ' Amount of a sizes-and-colours line: each size by its own price Pnn where the line has
    ' them (purchases), otherwise all units by PRE; less the line discount DT1.
    Public Function Total_Linea_Tyc(ByVal Fila As DataRow, ByVal Fic As String) As Double
        Dim Total As Double = 0
        Dim Por_Talla As Boolean = False
        For I As Integer = 1 To Max_Tallas
            Dim Precio As Double = Col(Fila, "P" & Format(I, "00") & Fic)
            If Precio <> 0 Then Por_Talla = True
            Total += Col(Fila, "C" & Format(I, "00") & Fic) * Precio
        Next
        If Not Por_Talla Then Total = Cantidad_Linea_Tyc(Fila, Fic) * Col(Fila, "PRE" & Fic)
        Total = Total * (1 - Col(Fila, "DT1" & Fic) / 100)
        Return Math.Round(Total, 2, MidpointRounding.AwayFromZero)
    End Function

    ' Recalculates the header of a sizes-and-colours document from its lines, adds the carriage
    ' Portes to it, and returns the header row as stored.
    Public Function Actualiza_Totales_Doc_Tyc(ByVal Eor As String, ByVal Doc As Object, ByVal Tip As Object, ByVal Ser As Object, ByVal Num As Object,
                                              Optional ByVal Vd3 As Double = 0, Optional ByVal Portes As Double = 0, Optional ByVal Avisa As Boolean = False) As DataRow
        Dim Cab As String = IIf(Eor = "R", "CDPTC", "CDCTC")
        Dim Det As String = IIf(Eor = "R", "DDPTC", "DDCTC")
        Dim No_Hay As Boolean
        Dim Ds As DataSet = Datos.Get_Cab_Tyc(No_Hay, Doc, Tip, Ser, Num, Eor, "*", False)
        If No_Hay Then
            If Avisa Then MsgBox("AVISO: No existe el documento " & Cadena(Doc) & "-" & Cadena(Tip) & "-" & Cadena(Ser) & "-" & Cadena(Num))
            Return Nothing
        End If
        Dim Lineas As DataSet = Datos.Sel_Parametros("SELECT " & Det & ".*, IVAMODE FROM " & Det & " LEFT OUTER JOIN MODE ON MOD" & Det & " = CODMODE WHERE DOC" & Det & " = @P0 AND TIP" & Det & " = @P1 AND SER" & Det & " = @P2 AND NUM" & Det & " = @P3",
                                                     Cadena(Doc), Cadena(Tip), Cadena(Ds.Tables(0).Rows(0)("SER" & Cab)), Valor(Num))
        Dim Fila As DataRow = Ds.Tables(0).Rows(0)
        If Vd3 > 0 AndAlso Fila.Table.Columns.Contains("VD3" & Cab) Then Fila("VD3" & Cab) = Vd3
        If Fila.Table.Columns.Contains("IMPPOR" & Cab) Then Fila("IMPPOR" & Cab) = Portes
        Calcula_Cabecera(Fila, Cab, Det, Lineas.Tables(0), "IVAMODE", Portes)
        Datos.Graba(Cab, Fila, "S", "")
        Return Datos.Get_Cab_Tyc(No_Hay, Doc, Tip, Ser, Num, Eor, "*", False).Tables(0).Rows(0)
    End Function

    ' Works out the header amounts of a document from its lines: gross BRU, the commercial,
    ' prompt-payment and special discounts DCO/DPP/DES (% of the header) as IDC/IDP/IDE, the
    ' bases BA1-BA6 per VAT class of the lines' articles, VAT IIV at the header rates IV1-IV6
    ' (the company parameters IV1-IV6 when the header has none), the surcharge IRE at RQ1-RQ6
    ' when REQ is "S", the taxable base BAI and the total TOT. With IVA "I" the line prices
    ' carry the VAT and the total is the discounted gross; "E" and "X" are VAT-exempt.
    Private Sub Calcula_Cabecera(Fila As DataRow, Cab As String, Det As String, Lineas As DataTable, Columna_Iva As String, Otros As Double)
        Dim Bases(6) As Double
        Dim Bruto As Double = 0
        For Each Lin As DataRow In Lineas.Rows
            Dim Importe As Double = Valor(Lin("TOT" & Det))
            Dim Clase As Integer = CInt(Valor(If(Lineas.Columns.Contains(Columna_Iva), Lin(Columna_Iva), 1)))
            If Clase < 1 Or Clase > 6 Then Clase = 1
            Bases(Clase) += Importe
            Bruto += Importe
        Next
        Dim Dco As Double = Col(Fila, "DCO" & Cab), Dpp As Double = Col(Fila, "DPP" & Cab), Des As Double = Col(Fila, "DES" & Cab)
        Dim Factor As Double = (1 - Dco / 100) * (1 - Dpp / 100) * (1 - Des / 100)
        Dim Idc As Double = Math.Round(Bruto * Dco / 100, 2, MidpointRounding.AwayFromZero)
        Dim Idp As Double = Math.Round((Bruto - Idc) * Dpp / 100, 2, MidpointRounding.AwayFromZero)
        Dim Ide As Double = Math.Round((Bruto - Idc - Idp) * Des / 100, 2, MidpointRounding.AwayFromZero)
        Dim Modo As String = UCase(Cadena(If(Fila.Table.Columns.Contains("IVA" & Cab), Fila("IVA" & Cab), "")))
        Dim Recargo As Boolean = Fila.Table.Columns.Contains("REQ" & Cab) AndAlso Cadena(Fila("REQ" & Cab)) = "S"
        Dim Base_Total As Double = 0, Iva As Double = 0, Req As Double = 0
        For I As Integer = 1 To 6
            Dim Tipo_Iva As Double = Col(Fila, "IV" & I & Cab)
            Dim Tipo_Req As Double = Col(Fila, "RQ" & I & Cab)
            If Tipo_Iva = 0 AndAlso Fila.Table.Columns.Contains("IV" & I & Cab) Then
                Tipo_Iva = Valor(Par("IV" & I))
                Fila("IV" & I & Cab) = Tipo_Iva
            End If
            If Tipo_Req = 0 AndAlso Fila.Table.Columns.Contains("RQ" & I & Cab) Then
                Tipo_Req = Valor(Par("RQ" & I))
                Fila("RQ" & I & Cab) = Tipo_Req
            End If
            If Modo = "E" Or Modo = "X" Then Tipo_Iva = 0 : Tipo_Req = 0
            If Not Recargo Then Tipo_Req = 0
            Dim Base As Double = Bases(I) * Factor
            If Modo = "I" Then Base = Base / (1 + Tipo_Iva / 100 + Tipo_Req / 100)
            Base = Math.Round(Base, 2, MidpointRounding.AwayFromZero)
            If Fila.Table.Columns.Contains("BA" & I & Cab) Then Fila("BA" & I & Cab) = Base
            Base_Total += Base
            Iva += Math.Round(Base * Tipo_Iva / 100, 2, MidpointRounding.AwayFromZero)
            Req += Math.Round(Base * Tipo_Req / 100, 2, MidpointRounding.AwayFromZero)
        Next
        Dim Total As Double = Base_Total + Iva + Req
        If Modo = "I" Then
            Total = Math.Round(Bruto - Idc - Idp - Ide, 2, MidpointRounding.AwayFromZero)
            Iva = Math.Round(Total - Base_Total - Req, 2, MidpointRounding.AwayFromZero)
        End If
        Pon(Fila, "BRU" & Cab, Bruto)
        Pon(Fila, "IDC" & Cab, Idc)
        Pon(Fila, "IDP" & Cab, Idp)
        Pon(Fila, "IDE" & Cab, Ide)
        Pon(Fila, "BAI" & Cab, Base_Total)
        Pon(Fila, "IIV" & Cab, Iva)
        Pon(Fila, "IRE" & Cab, Req)
        Pon(Fila, "TOT" & Cab, Math.Round(Total + Otros, 2, MidpointRounding.AwayFromZero))
    End Sub

    ' Sets a column of a row when the row's table has it.
    Friend Sub Pon(Fila As DataRow, Columna As String, Dato As Object)
        If Fila.Table.Columns.Contains(Columna) Then Fila(Columna) = Dato
    End Sub

    ' Called with the header columns Calcula_Cabecera needs, for Version7.Actualiza_Totales_Doc.
    Friend Sub Calcula_Cabecera_Doc(Fila As DataRow, Cab As String, Det As String, Lineas As DataTable)
        Calcula_Cabecera(Fila, Cab, Det, Lineas, "IVAART", 0)
    End Sub

    ' Saves a document after its lines changed: recalculates its totals and, for an order (CPC,
    ' CPP), closes it (state X) once every line is served (CA1 up to CAN and PE1 up to PES) and
    ' opens it again (P) while one is not.
    Public Sub Graba_Docu(ByVal Doc As Object, ByVal Tip As Object, ByVal Num As Object, ByVal Fic As String)
        Dim Eor As String = Set_Eor(Fic)
        Dim Det As String = "D" & Mid(Fic, 2)
        Dim Cdc As String = Set_Cdc_Cdp(Eor)
        Version7.Actualiza_Totales_Doc(Eor, Doc, Tip, Num, -1, False, True)
        If Fic = "CPC" Or Fic = "CPP" Then
            Dim Ds As DataSet = Datos.Sel_Parametros("SELECT COUNT(*) FROM " & Det & " WHERE DOC" & Det & " = @P0 AND TIP" & Det & " = @P1 AND " & Cdc & Det & " = @P2 AND (CAN" & Det & " > CA1" & Det & " OR PES" & Det & " > PE1" & Det & ")",
                                                    Cadena(Doc), Cadena(Tip), Valor(Num))
            If Ds.Tables(0).Rows.Count = 0 Then Exit Sub
            If Valor(Ds.Tables(0).Rows(0)(0)) = 0 Then
                Datos.Sql_Parametros("UPDATE " & Fic & " SET EST" & Fic & " = 'X' WHERE DOC" & Fic & " = @P0 AND TIP" & Fic & " = @P1 AND NUM" & Fic & " = @P2 AND EST" & Fic & " <> 'X'", Cadena(Doc), Cadena(Tip), Valor(Num))
            Else
                Datos.Sql_Parametros("UPDATE " & Fic & " SET EST" & Fic & " = 'P' WHERE DOC" & Fic & " = @P0 AND TIP" & Fic & " = @P1 AND NUM" & Fic & " = @P2 AND EST" & Fic & " = 'X'", Cadena(Doc), Cadena(Tip), Valor(Num))
            End If
        End If
    End Sub

    ' Adds Fila to table Fic; Error_Alta turns True when it could not be saved.
    Public Sub Inserta(ByVal Fic As String, ByVal Fila As DataRow, ByRef Error_Alta As Boolean)
        Dim Grabado As Boolean = False
        QuitarNulos(Fila, True, False, "")
        Datos.Graba(Fic, Fila, "A", "", Grabado)
        Error_Alta = Not Grabado
    End Sub

    ' Frees the edit lock (BLQ) that user Usuario holds on a document; with Todos, whoever
    ' holds it. An empty series frees it in any series.
    Public Sub DesBloquea_Doc(ByVal Fic As String, ByVal Doc As Object, ByVal Tip As Object, ByVal Num As Object, ByVal Usuario As String,
                              Optional ByVal Todos As Boolean = False, Optional ByVal Ser As Object = "")
        Dim Sentencia As String = "DELETE FROM BLQ WHERE FICBLQ = @P0 AND DOCBLQ = @P1 AND TIPBLQ = @P2 AND NUMBLQ = @P3"
        Dim Valores As New List(Of Object) From {Fic, Cadena(Doc), Cadena(Tip), Valor(Num)}
        If Not Todos Then
            Sentencia &= " AND USUBLQ = @P" & Valores.Count
            Valores.Add(Usuario)
        End If
        If Cadena(Ser) <> "" Then
            Sentencia &= " AND SERBLQ = @P" & Valores.Count
            Valores.Add(Cadena(Ser))
        End If
        Datos.Sql_Parametros(Sentencia, Valores.ToArray)
    End Sub

    ' Moves a sizes-and-colours document to series Nueva_Serie with the next number of that
    ' series (counter SERIE-FAC<tip>-<series> for invoices, SERIE-<doc><tip>-<series> otherwise):
    ' the header is copied under the new key, its lines follow it and the old header goes.
    Public Sub Cambia_Serie_Tyc(ByVal Eor As String, ByVal Doc As Object, ByVal Tip As Object, ByVal Ser As Object, ByVal Num As Object,
                                ByVal Nueva_Serie As String, Optional ByVal Num_Ini As Double = 0, Optional ByVal Num_Fin As Double = 0)
        Dim Cab As String = IIf(Eor = "R", "CDPTC", "CDCTC")
        Dim Det As String = IIf(Eor = "R", "DDPTC", "DDCTC")
        Dim No_Hay As Boolean, Sin_Numero As Boolean
        Dim Ds As DataSet = Datos.Get_Cab_Tyc(No_Hay, Doc, Tip, Ser, Num, Eor, "*", False)
        If No_Hay Then Exit Sub
        Dim Serie_Contador As String = "SERIE-" & IIf(Cadena(Doc) = "FAC", IIf(Eor = "R", "FAR", "FAC"), Cadena(Doc)) & Cadena(Tip) & "-" & Nueva_Serie
        Dim Nuevo As Long
        Do
            Nuevo = Contador_Acu(Sin_Numero, "", "G", 0, "", Eor, Doc, Tip, "", Serie_Contador, "")
            If Sin_Numero Then
                MsgBox("El contador " & Serie_Contador & " está a cero. Indique una numeración", MsgBoxStyle.OkOnly)
                Exit Sub
            End If
        Loop While Datos.Existe_Cab_Tyc(Doc, Tip, Nueva_Serie, Nuevo, Eor)
        Dim Fila As DataRow = Ds.Tables(0).Rows(0)
        Dim Serie_Vieja As String = Cadena(Fila("SER" & Cab))
        Fila("SER" & Cab) = Nueva_Serie
        Fila("NUM" & Cab) = Nuevo
        Datos.Graba(Cab, Fila, "A", "")
        Datos.Sql_Parametros("UPDATE " & Det & " SET SER" & Det & " = @P0, NUM" & Det & " = @P1 WHERE DOC" & Det & " = @P2 AND TIP" & Det & " = @P3 AND SER" & Det & " = @P4 AND NUM" & Det & " = @P5",
                             Nueva_Serie, Nuevo, Cadena(Doc), Cadena(Tip), Serie_Vieja, Valor(Num))
        Datos.Sql_Parametros("DELETE FROM " & Cab & " WHERE DOC" & Cab & " = @P0 AND TIP" & Cab & " = @P1 AND SER" & Cab & " = @P2 AND NUM" & Cab & " = @P3",
                             Cadena(Doc), Cadena(Tip), Serie_Vieja, Valor(Num))
    End Sub

    ' --- Sizes and colours: references and EAN codes ---------------------------------------

    ' Where a line comes from, as the VDL column keeps it: document (3), type (1), series (3),
    ' number (7), line (4) and the customer or supplier (7). Cli_Pro is "CLI" or "PRO".
    Public Function Viene_De_Linea_TyC(ByVal Linea As DataRow, ByVal Cli_Pro As String) As String
        Dim Det As String = ""
        For Each C As DataColumn In Linea.Table.Columns
            If C.ColumnName.StartsWith("DOC") AndAlso (C.ColumnName.EndsWith("DDCTC") Or C.ColumnName.EndsWith("DDPTC")) Then Det = Mid(C.ColumnName, 4) : Exit For
        Next
        If Det = "" Then Det = IIf(Cli_Pro = "PRO", "DDPTC", "DDCTC")
        Return Referencia_Tyc(Linea("DOC" & Det), Linea("TIP" & Det), Linea("SER" & Det), Linea("NUM" & Det), Linea("LIN" & Det), Cli_Pro)
    End Function

    ' The same reference for a whole document (line 0000).
    Public Function Viene_De_Documento_Tyc(ByVal Doc As Object, ByVal Tip As Object, ByVal Ser As Object, ByVal Num As Object, ByVal Cli_Pro As String) As String
        Return Referencia_Tyc(Doc, Tip, Ser, Num, 0, Cli_Pro)
    End Function

    Private Function Referencia_Tyc(Doc As Object, Tip As Object, Ser As Object, Num As Object, Lin As Object, Cli_Pro As String) As String
        Dim Eor As String = IIf(Cli_Pro = "PRO", "R", "E")
        Dim Cab As String = IIf(Eor = "R", "CDPTC", "CDCTC")
        Dim No_Hay As Boolean
        Dim Titular As Double = 0
        Dim Ds As DataSet = Datos.Get_Cab_Tyc(No_Hay, Doc, Tip, Ser, Num, Eor, Cli_Pro & Cab, False)
        If Not No_Hay Then Titular = Valor(Ds.Tables(0).Rows(0)(0))
        Return Left(Cadena(Doc) & "   ", 3) & Left(Cadena(Tip) & " ", 1) & Left(Cadena(Ser) & "   ", 3) &
               Format(Valor(Num), "0000000") & Format(Valor(Lin), "0000") & Format(Titular, "0000000")
    End Function

    ' EAN-13 of a model, colour and size: the model's EAN part (7 digits), the colour (3), the
    ' size (2) and the check digit.
    Public Function Genera_Ean13_TYC(ByVal Modelo As Object, ByVal Color As Object, ByVal Talla As Object) As String
        Dim Base As String = Right("0000000" & Solo_Digitos(Cadena(Modelo)), 7) & Right("000" & Solo_Digitos(Cadena(Color)), 3) & Format(Valor(Talla), "00")
        Return Base & Version7.Digito_Control_Ean(Base)
    End Function

    Private Function Solo_Digitos(Texto As String) As String
        Return System.Text.RegularExpressions.Regex.Replace(Texto, "[^0-9]", "")
    End Function

    ' Finds the model, colour and size position of an article code read from a delivery: an EAN
    ' kept on the model for a size (EAN01MODE ... EAN20MODE), then the code Genera_Ean13_TYC
    ' makes, then a model code followed by the colour and the size. No_Encontrado turns True when
    ' none fits.
    Public Sub Ean_Modelo_Color_Talla(ByVal Codigo As Object, ByRef Modelo As String, ByRef Color As String, ByRef Posicion As Integer, ByRef No_Encontrado As Boolean)
        Dim Cod As String = Cadena(Codigo)
        Modelo = "" : Color = "" : Posicion = 0 : No_Encontrado = True
        For I As Integer = 1 To Max_Tallas
            Dim Ds As DataSet = Datos.Sel_Parametros("SELECT CODMODE FROM MODE WHERE EAN" & Format(I, "00") & "MODE = @P0", Cod)
            If Ds.Tables(0).Rows.Count > 0 Then
                Modelo = Cadena(Ds.Tables(0).Rows(0)(0))
                Color = Cadena(Datos.Sel_Parametros("SELECT C01MODE FROM MODE WHERE CODMODE = @P0", Modelo).Tables(0).Rows(0)(0))
                Posicion = I : No_Encontrado = False
                Exit Sub
            End If
        Next
        If Len(Cod) = 13 AndAlso IsNumeric(Cod) Then
            Dim Ds As DataSet = Datos.Sel_Parametros("SELECT CODMODE FROM MODE WHERE MODEANMODE = @P0 OR MODEANMODE = @P1", Mid(Cod, 1, 7), CStr(CLng(Mid(Cod, 1, 7))))
            If Ds.Tables(0).Rows.Count > 0 Then
                Modelo = Cadena(Ds.Tables(0).Rows(0)(0))
                Color = Mid(Cod, 8, 3)
                Posicion = CInt(Mid(Cod, 11, 2))
                No_Encontrado = Posicion < 1 Or Posicion > Max_Tallas
                Exit Sub
            End If
        End If
        ' Model code, then colour (up to 4) and a two-digit size at the end.
        If Len(Cod) > 2 AndAlso IsNumeric(Right(Cod, 2)) Then
            Dim Resto As String = Left(Cod, Len(Cod) - 2)
            For Largo As Integer = 1 To 4
                If Len(Resto) <= Largo Then Exit For
                Dim Ds As DataSet = Datos.Sel_Parametros("SELECT CODMODE FROM MODE WHERE CODMODE = @P0", Left(Resto, Len(Resto) - Largo))
                If Ds.Tables(0).Rows.Count > 0 Then
                    Modelo = Cadena(Ds.Tables(0).Rows(0)(0))
                    Color = Right(Resto, Largo)
                    Posicion = CInt(Right(Cod, 2))
                    No_Encontrado = Posicion < 1 Or Posicion > Max_Tallas
                    Exit Sub
                End If
            Next
        End If
    End Sub

    ' --- Article codes read by the collectors ----------------------------------------------

    ' A GS1-128 code: it carries the symbology mark "]C1", a group separator, application
    ' identifiers in brackets, or begins with the item number (01/02) and goes on past it.
    Public Function Es_Ean128(ByVal Codigo As Object) As Boolean
        Dim C As String = Cadena(Codigo)
        If C.StartsWith("]C1") OrElse InStr(C, Chr(29)) > 0 OrElse C.StartsWith("(01)") OrElse C.StartsWith("(02)") Then Return True
        Return Len(C) > 16 AndAlso (C.StartsWith("01") Or C.StartsWith("02")) AndAlso IsNumeric(Mid(C, 1, 16))
    End Function

    ' Translates a code read by a collector: a GS1-128 code gives the article (its item number
    ' as EAN-13), the lot (10) as Lote, the purchase order (400) as Albaran, the weight (310n)
    ' as Cantidad and the units (37) as Unidades; Bultos counts the reads of the code. Other
    ' codes are left as they are.
    Public Sub Traduce_Codigo_Articulo(ByRef Codigo As String, ByRef Lote_Anterior As String, ByRef Lote As String, ByRef Albaran As String,
                                       ByRef Cantidad As Double, ByRef Unidades As Double, ByVal Modo As Integer, ByRef Bultos As Short)
        If Not Es_Ean128(Codigo) Then Exit Sub
        Dim Datos_Ai As Dictionary(Of String, String) = Lee_Gs1(Codigo)
        Dim Articulo As String = ""
        If Datos_Ai.TryGetValue("01", Articulo) OrElse Datos_Ai.TryGetValue("02", Articulo) Then
            If Len(Articulo) = 14 AndAlso Articulo.StartsWith("0") Then Articulo = Mid(Articulo, 2)
            Codigo = Articulo
        End If
        Dim Dato As String = ""
        If Datos_Ai.TryGetValue("10", Dato) Then Lote_Anterior = Lote : Lote = Dato
        If Datos_Ai.TryGetValue("400", Dato) Then Albaran = Dato
        For D As Integer = 0 To 5
            If Datos_Ai.TryGetValue("310" & D, Dato) Then Cantidad = Valor(Dato) / 10 ^ D
        Next
        If Datos_Ai.TryGetValue("37", Dato) Then Unidades = Valor(Dato)
        Bultos = CShort(Bultos + 1)
    End Sub

    ' Splits a GS1-128 text into its application identifiers and values.
    Private Function Lee_Gs1(Codigo As String) As Dictionary(Of String, String)
        Dim R As New Dictionary(Of String, String)
        Dim C As String = Codigo
        If C.StartsWith("]C1") Then C = Mid(C, 4)
        If C.StartsWith("(") Then
            For Each M As System.Text.RegularExpressions.Match In System.Text.RegularExpressions.Regex.Matches(C, "\((\d{2,4})\)([^(]*)")
                R(M.Groups(1).Value) = M.Groups(2).Value.Trim(Chr(29))
            Next
            Return R
        End If
        ' Fixed lengths of the identifiers with a fixed length; the rest end at a group separator.
        Dim Fijos As New Dictionary(Of String, Integer) From {{"00", 18}, {"01", 14}, {"02", 14}, {"11", 6}, {"12", 6}, {"13", 6}, {"15", 6}, {"16", 6}, {"17", 6}, {"20", 2}}
        Dim P As Integer = 1
        Do While P <= Len(C)
            If Mid(C, P, 1) = Chr(29) Then P += 1 : Continue Do
            Dim Ai As String = Mid(C, P, 2)
            If Ai = "31" Or Ai = "32" Or Ai = "33" Then Ai = Mid(C, P, 4)
            If Ai = "40" Or Ai = "41" Then Ai = Mid(C, P, 3)
            P += Len(Ai)
            Dim Largo As Integer
            If Fijos.ContainsKey(Ai) Then
                Largo = Fijos(Ai)
            ElseIf Len(Ai) = 4 Then
                Largo = 6
            Else
                Dim Fin As Integer = InStr(P, C, Chr(29))
                If Fin = 0 Then Fin = Len(C) + 1
                Largo = Fin - P
            End If
            R(Ai) = Mid(C, P, Largo)
            P += Largo
        Loop
        Return R
    End Function

    ' A scale PLU that stands for something other than a sale: a customer ("CLIENTE:n").
    Public Function Plu_Especial(ByVal Texto As Object) As Boolean
        Return UCase(Mid(Cadena(Texto), 1, 8)) = "CLIENTE:"
    End Function

    ' --- Lots and stock -------------------------------------------------------------------

    ' Lot for what production order Doc-Tip-Num makes of Articulo: with LOTAUTOFOR "1" the
    ' formulated-lot counter 35 (year and month in front), otherwise the date of the order and
    ' its number (yyMMdd-number).
    Public Function Calcula_Lote(ByVal Cab As String, ByVal Det As String, ByVal Doc As Object, ByVal Tip As Object, ByVal Num As Object,
                                 ByVal Articulo As Object, Optional ByVal Proveedor As Object = 0, Optional ByVal Lote_Base As String = "",
                                 Optional ByVal Fecha As Object = "", Optional ByVal P10 As String = "", Optional ByVal P11 As String = "",
                                 Optional ByVal P12 As String = "", Optional ByVal P13 As String = "", Optional ByVal P14 As String = "",
                                 Optional ByVal P15 As String = "", Optional ByVal P16 As Integer = -1) As String
        If Lote_Base <> "" Then Return Lote_Base
        If Par("LOTAUTOFOR") = "1" Then
            Dim Sin_Numero As Boolean
            Dim N As Long = Contador_Acu(Sin_Numero, "", "G", 35)
            If Not Sin_Numero Then Return CStr(N)
        End If
        Dim F As Date = If(IsDate(Fecha), CDate(Fecha), Today)
        Return Format(F, "yyMMdd") & "-" & Cadena(Num)
    End Function

    ' Lots of Articulo in warehouse Almacen with stock, as LOTARA, EXIS (units) and PESO (weight),
    ' the oldest lot first; with Por_Caducidad "S" the one that expires first.
    Public Sub Busca_Lotes_Disponibles(ByVal Articulo As Object, ByVal Almacen As Object, ByVal Cantidad As Double, ByVal Peso As Double,
                                       Optional ByVal P5 As String = "", Optional ByRef Ds As DataSet = Nothing, Optional ByVal P7 As String = "", Optional ByVal Fecha As Object = "",
                                       Optional ByVal Hora As Object = "", Optional ByVal P10 As String = "", Optional ByVal Por_Caducidad As String = "N",
                                       Optional ByVal P12 As String = "")
        Dim Orden As String = " ORDER BY LOTARA"
        If Por_Caducidad = "S" Then Orden = " ORDER BY CADARA, LOTARA"
        Ds = Datos.Sel_Parametros("SELECT LOTARA, ENTARA - SALARA AS EXIS, PESARA AS PESO FROM ARA WHERE ARTARA = @P0 AND ALMARA = @P1 AND ENTARA - SALARA > 0 AND LOTARA <> ''" & Orden,
                                  Cadena(Articulo), Datos.Almacen_Clave(Almacen))
    End Sub

    ' Saves a line of table Fic taking its units from the lots with stock, the oldest first: one
    ' line per lot until the quantity (the weight when sold by kilo) is covered; what no lot
    ' covers stays on a line without lot.
    Public Sub Linea_Segun_Lotes_Disponibles(ByVal Fic As String, ByVal Fila As DataRow, ByVal Fecha As Object)
        Dim Por_Peso As Boolean = Fila.Table.Columns.Contains("KOU" & Fic) AndAlso Cadena(Fila("KOU" & Fic)) = "K"
        Dim Columna As String = IIf(Por_Peso, "PES" & Fic, "CAN" & Fic)
        Dim Falta As Double = Valor(Fila(Columna))
        Dim Lotes As DataSet = Nothing
        Busca_Lotes_Disponibles(Fila("COD" & Fic), Fila("ALM" & Fic), 0, 0, "", Lotes, "", Fecha)
        Dim Linea As Double = Valor(Fila("LIN" & Fic))
        Dim Original As DataRow = Fila.Table.NewRow
        Original.ItemArray = Fila.ItemArray
        For Each Lote As DataRow In Lotes.Tables(0).Rows
            If Falta <= 0 Then Exit For
            Dim Hay As Double = Valor(Lote(IIf(Por_Peso, "PESO", "EXIS")))
            If Hay <= 0 Then Continue For
            Dim Toma As Double = Math.Min(Hay, Falta)
            Dim Parte As DataRow = Fila.Table.NewRow
            Parte.ItemArray = Original.ItemArray
            Parte("LIN" & Fic) = Linea
            Parte("LOT" & Fic) = Lote("LOTARA")
            Reparte(Parte, Original, Fic, Toma / Valor(Original(Columna)))
            Parte("TOT" & Fic) = Total_Linea(Parte, Fic, 2)
            QuitarNulos(Parte, True, False, "")
            Datos.Graba(Fic, Parte, "A", "")
            Falta -= Toma
            Linea += 1
        Next
        If Falta > 0 Or Lotes.Tables(0).Rows.Count = 0 Then
            Dim Resto As DataRow = Fila.Table.NewRow
            Resto.ItemArray = Original.ItemArray
            Resto("LIN" & Fic) = Linea
            If Valor(Original(Columna)) <> 0 Then Reparte(Resto, Original, Fic, Falta / Valor(Original(Columna)))
            Resto("TOT" & Fic) = Total_Linea(Resto, Fic, 2)
            QuitarNulos(Resto, True, False, "")
            Datos.Graba(Fic, Resto, "A", "")
        End If
    End Sub

    ' Units and weight of a part of a line, in proportion.
    Private Sub Reparte(Parte As DataRow, Original As DataRow, Fic As String, Proporcion As Double)
        For Each Columna As String In {"CAN" & Fic, "PES" & Fic}
            If Parte.Table.Columns.Contains(Columna) Then Parte(Columna) = Math.Round(Valor(Original(Columna)) * Proporcion, 3, MidpointRounding.AwayFromZero)
        Next
    End Sub

    ' Sets the stock of Articulo in Almacen and lot Lote to Cantidad (and its weight to Peso when
    ' Peso is not negative), by entering the difference as an entry or an exit of the lot. The
    ' lot is made when missing. Concepto names the reason in the log.
    Public Sub Regulariza_Stock(ByVal Articulo As Object, ByVal Almacen As Object, ByVal Lote As Object, ByVal Concepto As String, ByVal Cantidad As Double,
                                Optional ByVal Peso As Double = -1, Optional ByVal P7 As String = "", Optional ByVal P8 As Double = 0,
                                Optional ByVal P9 As Double = -1, Optional ByVal P10 As Double = 0, Optional ByVal Avisa As Boolean = True)
        If Not Datos.Existe_Ara(Articulo, Almacen, Lote) Then Datos.Crea_Ara(Articulo, Almacen, Lote)
        Dim No_Hay As Boolean
        Dim Ds As DataSet = Datos.Get_Ara(No_Hay, Articulo, Almacen, Lote, "ENTARA, SALARA", False)
        If No_Hay Then
            If Avisa Then MsgBox("AVISO: No se pudo regularizar el artículo " & Cadena(Articulo) & " lote " & Cadena(Lote))
            Exit Sub
        End If
        Dim Diferencia As Double = Cantidad - (Valor(Ds.Tables(0).Rows(0)("ENTARA")) - Valor(Ds.Tables(0).Rows(0)("SALARA")))
        Dim Sentencia As String
        If Diferencia >= 0 Then
            Sentencia = "UPDATE ARA SET ENTARA = ENTARA + @P0"
        Else
            Sentencia = "UPDATE ARA SET SALARA = SALARA + @P0"
        End If
        Dim Valores As New List(Of Object) From {Math.Abs(Diferencia)}
        If Peso >= 0 Then
            Sentencia &= ", PESARA = @P1"
            Valores.Add(Peso)
        End If
        Sentencia &= " WHERE ARTARA = @P" & Valores.Count & " AND ALMARA = @P" & (Valores.Count + 1) & " AND LOTARA = @P" & (Valores.Count + 2)
        Valores.AddRange({Cadena(Articulo), Datos.Almacen_Clave(Almacen), Cadena(Lote)})
        Datos.Sql_Parametros(Sentencia, Valores.ToArray)
        Depura("Regulariza stock " & Concepto & ": " & Cadena(Articulo) & " alm " & Cadena(Almacen) & " lote " & Cadena(Lote) & " diferencia " & Valor_Update(Diferencia), False)
    End Sub

    ' --- Collections and accounting --------------------------------------------------------

    ' Enters a collection (COB) or payment (PAG) against instalment Nrc of Doc-Tip-Num in the
    ' next order number, which Orden returns; Primer_Dia and Ultimo_Dia widen to its date.
    Public Sub Nuevo_Cob_Pag(ByVal Tipo As String, ByVal Doc As Object, ByVal Tip As Object, ByVal Num As Object, ByVal Nrc As Object, ByVal Titular As Object,
                             ByVal Fecha As Object, ByVal Importe As Object, ByVal Cuenta As Object, ByVal Agente As Object, ByVal Justificante As String,
                             ByVal Observaciones As String, ByVal Forma_Pago As Object, ByVal Vencimiento As String, ByVal Operacion As Object, ByVal P16 As String,
                             ByRef Orden As Short, ByRef Primer_Dia As String, ByRef Ultimo_Dia As String,
                             Optional ByVal Importe_V As Double = 0, Optional ByVal Pagado_V As Double = 0, Optional ByVal Gastos_V As Double = 0,
                             Optional ByVal Caja As Object = 0, Optional ByVal Hora As Object = 0)
        Dim Fic As String = IIf(Tipo = "PAG", "PAG", "COB")
        Dim Cdc As String = IIf(Fic = "PAG", "CDP", "CDC")
        Dim Rw As DataRow = Datos.New_row(Fic)
        If Rw Is Nothing Then Exit Sub
        Dim Ds As DataSet = Datos.Sel_Parametros("SELECT MAX(ORD" & Fic & ") FROM " & Fic & " WHERE DOC" & Fic & " = @P0 AND TIP" & Fic & " = @P1 AND " & Cdc & Fic & " = @P2 AND NRC" & Fic & " = @P3",
                                                Cadena(Doc), Cadena(Tip), Valor(Num), Valor(Nrc))
        Orden = CShort(1 + If(Ds.Tables(0).Rows.Count > 0, Valor(Ds.Tables(0).Rows(0)(0)), 0))
        Rw("DOC" & Fic) = Cadena(Doc)
        Rw("TIP" & Fic) = Cadena(Tip)
        Rw(Cdc & Fic) = Valor(Num)
        Rw("NRC" & Fic) = Valor(Nrc)
        Rw("ORD" & Fic) = Orden
        Pon(Rw, IIf(Fic = "PAG", "PROPAG", "CLICOB"), Valor(Titular))
        If IsDate(Fecha) Then Pon(Rw, "FEC" & Fic, CDate(Fecha))
        Pon(Rw, "HOY" & Fic, Today)
        Pon(Rw, "IMP" & Fic, Valor_00(Importe))
        Pon(Rw, "BDE" & Fic, Cadena(Cuenta))
        Pon(Rw, "AGE" & Fic, Valor(Agente))
        Pon(Rw, "JUS" & Fic, Justificante)
        Pon(Rw, "OBS" & Fic, Observaciones)
        Pon(Rw, "FPA" & Fic, Valor(Forma_Pago))
        If IsDate(Vencimiento) Then Pon(Rw, "FEV" & Fic, CDate(Vencimiento))
        Pon(Rw, "OPE" & Fic, Format(Valor(Operacion), "00"))
        Pon(Rw, "VIMP" & Fic, Importe_V)
        Pon(Rw, "VPAG" & Fic, Pagado_V)
        Pon(Rw, "VGAS" & Fic, Gastos_V)
        Pon(Rw, "CAJ" & Fic, Valor(Caja))
        Pon(Rw, "HOR" & Fic, Valor(Hora))
        Pon(Rw, "USU" & Fic, Glo_Usu)
        QuitarNulos(Rw, True, False, "")
        Datos.Graba(Fic, Rw, "A", "")
        If IsDate(Fecha) Then
            If Not IsDate(Primer_Dia) OrElse CDate(Fecha) < CDate(Primer_Dia) Then Primer_Dia = CStr(CDate(Fecha).Date)
            If Not IsDate(Ultimo_Dia) OrElse CDate(Fecha) > CDate(Ultimo_Dia) Then Ultimo_Dia = CStr(CDate(Fecha).Date)
        End If
    End Sub

    ' Rebuilds the cost-centre lines (DASC) of journal entry Tip-Asi with the company's
    ' procedure PA_GENERA_DASC.
    Public Sub Genera_Dasc(ByVal Tip As Object, ByVal Asi As Object)
        Datos.Sql_Parametros("EXEC PA_GENERA_DASC @P0, @P1", Cadena(Tip), Cadena(Asi))
    End Sub

    ' --- Production orders -----------------------------------------------------------------

    ' Loads the materials (DF2) of every product line (DF1) of production order Doc-Tip-Num from
    ' the products' bills of materials (DES; the customer's own bill first, then the general
    ' one), taking them from warehouse Almacen. Lines already loaded are replaced.
    Public Sub Df1_Df2_Carga_Escandallo(ByVal Doc As Object, ByVal Tip As Object, ByVal Num As Object, ByVal Almacen As Object,
                                        Optional ByVal Cliente As Object = 0, Optional ByVal P6 As String = "", Optional ByVal P7 As Integer = 0)
        Dim Productos As DataSet = Datos.Sel_Parametros("SELECT * FROM DF1 WHERE DOCDF1 = @P0 AND TIPDF1 = @P1 AND CFADF1 = @P2 ORDER BY LINDF1", Cadena(Doc), Cadena(Tip), Valor(Num))
        Datos.Sql_Parametros("DELETE FROM DF2 WHERE DOCDF2 = @P0 AND TIPDF2 = @P1 AND CFADF2 = @P2", Cadena(Doc), Cadena(Tip), Valor(Num))
        Dim Linea As Integer = 0
        For Each Producto As DataRow In Productos.Tables(0).Rows
            Dim No_Hay As Boolean
            Dim Bill As DataSet = Datos.Get_Des_All(No_Hay, Producto("CODDF1"), Valor(Cliente), "0", "", "*", False)
            If No_Hay And Valor(Cliente) <> 0 Then Bill = Datos.Get_Des_All(No_Hay, Producto("CODDF1"), 0, "0", "", "*", False)
            For Each Componente As DataRow In Bill.Tables(0).Rows
                Dim Rw As DataRow = Datos.New_row("DF2")
                If Rw Is Nothing Then Exit Sub
                Linea += 10
                Rw("DOCDF2") = Cadena(Doc)
                Rw("TIPDF2") = Cadena(Tip)
                Rw("CFADF2") = Valor(Num)
                Rw("LINDF2") = Linea
                Rw("DF1DF2") = Producto("CODDF1")
                Rw("CODDF2") = Componente("MATDES")
                Dim Art As DataSet = Datos.Get_Art(No_Hay, Componente("MATDES"), "DESART, UPCART", False)
                If Not No_Hay Then
                    Pon(Rw, "DESDF2", Art.Tables(0).Rows(0)("DESART"))
                    Pon(Rw, "PREDF2", Valor(Art.Tables(0).Rows(0)("UPCART")))
                End If
                Pon(Rw, "ALMDF2", Datos.Almacen_Clave(Almacen))
                Pon(Rw, "FECDF2", If(IsDate(Producto("FECDF1")), Producto("FECDF1"), Today))
                Pon(Rw, "CANDF2", Valor(Producto("CANDF1")) * Col(Componente, "CANDES"))
                Pon(Rw, "PESDF2", Valor(Producto("PESDF1")) * Col(Componente, "PESDES"))
                QuitarNulos(Rw, True, False, "")
                Datos.Graba("DF2", Rw, "A", "")
            Next
        Next
    End Sub

    ' Costs of production order Doc-Tip-Num: each material line keeps its price (PREDF2; the
    ' article's last cost UPCART when it has none); each product's unit cost (PVPDF1) is the sum
    ' of its materials' quantity by price, by unit. IMPDF1 and IMPDF2 are flags and stay as they are.
    Public Sub Actualiza_Cfa(ByVal Doc As Object, ByVal Tip As Object, ByVal Num As Object, Optional ByVal P4 As Integer = 0)
        Dim Materiales As DataSet = Datos.Sel_Parametros("SELECT DF2.*, UPCART FROM DF2 LEFT OUTER JOIN ART ON CODDF2 = CODART WHERE DOCDF2 = @P0 AND TIPDF2 = @P1 AND CFADF2 = @P2",
                                                         Cadena(Doc), Cadena(Tip), Valor(Num))
        Dim Por_Producto As New Dictionary(Of String, Double)
        For Each M As DataRow In Materiales.Tables(0).Rows
            Dim Precio As Double = Col(M, "PREDF2")
            If Precio = 0 Then Precio = Col(M, "UPCART")
            Dim Importe As Double = Math.Round(Col(M, "CANDF2") * Precio, 2, MidpointRounding.AwayFromZero)
            Datos.Sql_Parametros("UPDATE DF2 SET PREDF2 = @P0 WHERE DOCDF2 = @P1 AND TIPDF2 = @P2 AND CFADF2 = @P3 AND LINDF2 = @P4",
                                 Precio, Cadena(Doc), Cadena(Tip), Valor(Num), Valor(M("LINDF2")))
            Dim Producto As String = Cadena(M("DF1DF2"))
            If Not Por_Producto.ContainsKey(Producto) Then Por_Producto(Producto) = 0
            Por_Producto(Producto) += Importe
        Next
        Dim Productos As DataSet = Datos.Sel_Parametros("SELECT LINDF1, CODDF1, CANDF1 FROM DF1 WHERE DOCDF1 = @P0 AND TIPDF1 = @P1 AND CFADF1 = @P2", Cadena(Doc), Cadena(Tip), Valor(Num))
        For Each P As DataRow In Productos.Tables(0).Rows
            Dim Importe As Double = 0
            Por_Producto.TryGetValue(Cadena(P("CODDF1")), Importe)
            Dim Unitario As Double = If(Valor(P("CANDF1")) <> 0, Math.Round(Importe / Valor(P("CANDF1")), 4, MidpointRounding.AwayFromZero), 0)
            Datos.Sql_Parametros("UPDATE DF1 SET PVPDF1 = @P0 WHERE DOCDF1 = @P1 AND TIPDF1 = @P2 AND CFADF1 = @P3 AND LINDF1 = @P4",
                                 Unitario, Cadena(Doc), Cadena(Tip), Valor(Num), Valor(P("LINDF1")))
        Next
    End Sub

    ' Splits production order Doc-Tip-Num so that each order makes Unidades of its product: every
    ' product line (DF1) above that keeps Unidades, and the rest goes, Unidades at a time, to new
    ' orders of the same kind (numbered by the production orders' counter), copies of its header that name it as
    ' the order they come from (DO2-TI2-CD2-LI2), the weight shared in proportion. Each order
    ' touched loads its materials again (unless Par DF1DF2 is "X") and is costed.
    Public Sub Desdobla_Cfa(ByVal Doc As String, ByVal Tip As String, ByVal Num As Double, ByVal Unidades As Double)
        Dim Cabecera As DataSet = Datos.Sel_Parametros("SELECT * FROM CFA WHERE DOCCFA = @P0 AND TIPCFA = @P1 AND NUMCFA = @P2", Doc, Tip, Num)
        If Unidades <= 0 OrElse Cabecera.Tables(0).Rows.Count = 0 Then Exit Sub
        Dim Cfa As DataRow = Cabecera.Tables(0).Rows(0)
        Dim Ordenes As New List(Of Double) From {Num}
        Dim Productos As DataSet = Datos.Sel_Parametros("SELECT * FROM DF1 WHERE DOCDF1 = @P0 AND TIPDF1 = @P1 AND CFADF1 = @P2 ORDER BY LINDF1", Doc, Tip, Num)
        For Each Producto As DataRow In Productos.Tables(0).Rows
            Dim Cantidad As Double = Col(Producto, "CANDF1")
            If Cantidad <= Unidades Then Continue For
            Dim Peso_Unidad As Double = Col(Producto, "PESDF1") / Cantidad
            Datos.Sql_Parametros("UPDATE DF1 SET CANDF1 = @P0, PESDF1 = @P1 WHERE DOCDF1 = @P2 AND TIPDF1 = @P3 AND CFADF1 = @P4 AND LINDF1 = @P5",
                                 Unidades, Math.Round(Peso_Unidad * Unidades, 3), Doc, Tip, Num, Producto("LINDF1"))
            Cantidad -= Unidades
            Do While Cantidad > 0
                Dim Parte As Double = Math.Min(Unidades, Cantidad)
                Dim Nueva As DataRow = Datos.Copy_Row(Cfa, "CFA", "CFA")
                Nueva("NUMCFA") = Numero_Cfa(Doc, Tip)
                If Nueva("NUMCFA") = 0 Then Exit Sub
                Pon(Nueva, "DO2CFA", Doc)
                Pon(Nueva, "TI2CFA", Tip)
                Pon(Nueva, "CD2CFA", Num)
                Pon(Nueva, "LI2CFA", Producto("LINDF1"))
                Datos.Graba("CFA", Nueva, "A", "")
                Dim Linea As DataRow = Datos.Copy_Row(Producto, "DF1", "DF1")
                Linea("CFADF1") = Nueva("NUMCFA")
                Linea("CANDF1") = Parte
                Linea("PESDF1") = Math.Round(Peso_Unidad * Parte, 3)
                Datos.Graba("DF1", Linea, "A", "")
                Ordenes.Add(Valor(Nueva("NUMCFA")))
                Cantidad -= Parte
            Loop
        Next
        For Each Orden As Double In Ordenes
            If Par("DF1DF2") <> "X" Then Df1_Df2_Carga_Escandallo(Doc, Tip, Orden, Cfa("ORICFA"), Cfa("CLICFA"))
            Actualiza_Cfa(Doc, Tip, Orden, 0)
        Next
    End Sub

    ' The hour lines (DF2 whose material is a work article of the reports) of the production
    ' orders dated in the period take the average rate the work reports (DPAR) of the period
    ' give that work, and the orders are costed again.
    Public Sub Actualiza_Cfa_Segun_Dpar_Periodo(ByVal Fecha_Inicial As Object, ByVal Fecha_Final As Object)
        If Not IsDate(Fecha_Inicial) Or Not IsDate(Fecha_Final) Then Exit Sub
        Dim Desde As Date = CDate(Fecha_Inicial).Date, Hasta As Date = CDate(Fecha_Final).Date
        Dim Tarifas As DataSet = Datos.Sel_Parametros("SELECT ARTDPAR, SUM(CANDPAR) AS HORAS, SUM(CANDPAR*PREDPAR) AS IMPORTE FROM CPAR INNER JOIN DPAR ON NUMCPAR = NUMDPAR WHERE FECCPAR >= @P0 AND FECCPAR <= @P1 GROUP BY ARTDPAR",
                                                      Desde, Hasta)
        Dim Ordenes As DataSet = Datos.Sel_Parametros("SELECT DOCCFA, TIPCFA, NUMCFA FROM CFA WHERE FECCFA >= @P0 AND FECCFA <= @P1", Desde, Hasta)
        For Each O As DataRow In Ordenes.Tables(0).Rows
            For Each T As DataRow In Tarifas.Tables(0).Rows
                If Valor(T("HORAS")) = 0 Then Continue For
                Datos.Sql_Parametros("UPDATE DF2 SET PREDF2 = @P0 WHERE DOCDF2 = @P1 AND TIPDF2 = @P2 AND CFADF2 = @P3 AND CODDF2 = @P4",
                                     Math.Round(Valor(T("IMPORTE")) / Valor(T("HORAS")), 4, MidpointRounding.AwayFromZero), O("DOCCFA"), O("TIPCFA"), O("NUMCFA"), Cadena(T("ARTDPAR")))
            Next
            Actualiza_Cfa(O("DOCCFA"), O("TIPCFA"), O("NUMCFA"), 0)
        Next
    End Sub

    ' The next number of the production orders' counter (96) that no order Doc-Tip has; 0 when
    ' the counter gives none.
    Private Function Numero_Cfa(ByVal Doc As Object, ByVal Tip As Object) As Long
        Dim Sin_Numero As Boolean
        Dim Numero As Long
        Do
            Numero = Contador_Acu(Sin_Numero, "", "G", 96)
        Loop While Not Sin_Numero AndAlso Datos.Existe_Cfa(Doc, Tip, Numero)
        Return Numero
    End Function

    ' One production order (type FABTIPORD) for what was sold between the two dates of the
    ' articles that have a production bill (CES): a product line per article with the units and
    ' weight sold, its materials loaded and costed.
    Public Sub Genera_Cfa_Ces(ByVal Fecha_Inicial As Object, ByVal Fecha_Final As Object, ByVal IdPanta As Short)
        If Not IsDate(Fecha_Inicial) Or Not IsDate(Fecha_Final) Then Exit Sub
        Dim Vendido As DataSet = Datos.Sel_Parametros("SELECT CODDAC, MAX(DESDAC) AS DESDAC, SUM(CANDAC) AS CANDAC, SUM(PESDAC) AS PESDAC FROM DAC INNER JOIN CAC ON DOCCAC = DOCDAC AND TIPCAC = TIPDAC AND NUMCAC = CDCDAC " &
                                                      "WHERE FECCAC >= @P0 AND FECCAC <= @P1 AND ESTCAC <> 'X' AND CODDAC IN (SELECT ARTCES FROM CES) GROUP BY CODDAC",
                                                      CDate(Fecha_Inicial).Date, CDate(Fecha_Final).Date)
        If Vendido.Tables(0).Rows.Count = 0 Then Exit Sub
        Dim Cfa As DataRow = Datos.New_row("CFA")
        If Cfa Is Nothing Then Exit Sub
        Cfa("DOCCFA") = Par("FABTIPORD")
        Cfa("TIPCFA") = "0"
        Cfa("NUMCFA") = Numero_Cfa(Cfa("DOCCFA"), Cfa("TIPCFA"))
        If Cfa("NUMCFA") = 0 Then Exit Sub
        Cfa("ESTCFA") = "P"
        Cfa("FECCFA") = CDate(Fecha_Final).Date
        Pon(Cfa, "HORCFA", Valor_00(Version7.Dato_Especial("!HORA", "", "", True)))
        Pon(Cfa, "ORICFA", If(Par("CFAALMORI") = "!P-WAL" Or Par("CFAALMORI") = "", Par("WAL"), Par("CFAALMORI")))
        Pon(Cfa, "DESCFA", Par("WAL"))
        Pon(Cfa, "EMPCFA", Glo_Usu)
        Pon(Cfa, "TXTCFA", "FABRICACIÓN SEGÚN VENTAS " & Format(CDate(Fecha_Inicial), "dd/MM/yyyy") & " - " & Format(CDate(Fecha_Final), "dd/MM/yyyy"))
        Pon(Cfa, "PROCFA", 999999)
        QuitarNulos(Cfa, True, False, "")
        Datos.Graba("CFA", Cfa, "A", "")
        Dim Linea As Integer = 0
        For Each V As DataRow In Vendido.Tables(0).Rows
            Dim Rw As DataRow = Datos.New_row("DF1")
            Linea += 10
            Rw("DOCDF1") = Cfa("DOCCFA")
            Rw("TIPDF1") = Cfa("TIPCFA")
            Rw("CFADF1") = Cfa("NUMCFA")
            Rw("LINDF1") = Linea
            Pon(Rw, "FECDF1", CDate(Fecha_Final).Date)
            Rw("CODDF1") = V("CODDAC")
            Pon(Rw, "DESDF1", V("DESDAC"))
            Pon(Rw, "ALMDF1", Par("WAL"))
            Pon(Rw, "CANDF1", Valor(V("CANDAC")))
            Pon(Rw, "PESDF1", Valor(V("PESDAC")))
            QuitarNulos(Rw, True, False, "")
            Datos.Graba("DF1", Rw, "A", "")
        Next
        If Par("DF1DF2") <> "X" Then Df1_Df2_Carga_Escandallo(Cfa("DOCCFA"), Cfa("TIPCFA"), Cfa("NUMCFA"), Cfa("ORICFA"), 0, "", 0)
        Actualiza_Cfa(Cfa("DOCCFA"), Cfa("TIPCFA"), Cfa("NUMCFA"), 0)
        Informe("      Orden de fabricación " & Cadena(Cfa("DOCCFA")) & "-" & Cadena(Cfa("NUMCFA")) & " creada", False, True)
    End Sub

End Module
