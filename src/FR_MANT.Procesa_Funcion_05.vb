Partial Public Class FR_MANT
    Inherits System.Windows.Forms.Form

    ''' <summary>Family whose article pages the touch till shows (7 digits, as in the button data).</summary>
    Dim Tpv_Familia_Activa As String = ""

    ''' <summary>
    ''' Action-language handler 05: documents, collections and payments, transfers and requests,
    ''' printing, files, programs and web addresses, and the pages of the touch till. Same protocol
    ''' as Procesa_Funcion_01.
    ''' </summary>
    Private Function Procesa_Funcion_05(ByVal LParametros_Llamada As String, ByVal Parametros As String, ByVal Funcion As String, ByRef Funcion_Procesada As Boolean) As String
        Funcion_Procesada = True
        Dim Funcion_05 As String = ""
        Dim SCampos() As String
        Dim Nombre As String

        Select Case Funcion
            Case "PROXIMODOC="
                ' The document a document becomes: budget to order, order to delivery note,
                ' delivery note to invoice. Given as a kind (PED) or as a header table (CPC).
                Nombre = UCase(Trim(Traduce_Campos(Parametros, False)))
                If Len(Nombre) = 3 AndAlso Mid(Nombre, 1, 1) = "C" AndAlso InStr("CP", Mid(Nombre, 3, 1)) > 0 AndAlso InStr("RPAF", Mid(Nombre, 2, 1)) > 0 Then
                    Nombre = Mid(Nombre, 2, 1)
                End If
                Select Case Nombre
                    Case "R", "PRE" : Funcion_05 = "PED"
                    Case "P", "PED" : Funcion_05 = "ALB"
                    Case "A", "ALB", "TIC" : Funcion_05 = "FAC"
                End Select

            Case "DESBLOQDOC="
                ' TABLE|DOC|TIP|NUM: the document freed from this user's lock.
                SCampos = Get_Campos(Traduce_Campos(Parametros, False))
                ReDim Preserve SCampos(4)
                DesBloquea_Doc(Trim(Cadena(SCampos(1))), Cadena(SCampos(2)), Cadena(SCampos(3)), Cadena(SCampos(4)), Glo_Usu)

            Case "ENLACE-C-A="
                ' The link of documents: an order becomes a delivery note, a delivery note an
                ' invoice ... (the fields: Enlace_C_A).
                SCampos = Get_Campos(Parametros)
                ReDim Preserve SCampos(35)
                For I As Integer = 1 To 35
                    SCampos(I) = Trim(Traduce_Campos(Cadena(SCampos(I)), False))
                Next
                Enlace_C_A(SCampos)

            Case "COPIAR-DOC="
                ' E|ALB|0|11111|E|FAC|0|22222: the lines of the first document copied into the
                ' second; returns how many.
                SCampos = Get_Campos(Traduce_Campos(Parametros, False))
                ReDim Preserve SCampos(8)
                For I As Integer = 1 To 8
                    SCampos(I) = Trim(Cadena(SCampos(I)))
                Next
                Funcion_05 = CStr(Copia_Detalle(SCampos(1), SCampos(2), SCampos(3), SCampos(4), SCampos(5), SCampos(6), SCampos(7), SCampos(8)))

            Case "DESDOB-CFA="
                ' DOC|TIP|NUM|units: the production order split into orders of that many units.
                SCampos = Get_Campos(Traduce_Campos(Parametros, False))
                ReDim Preserve SCampos(4)
                Desdobla_Cfa(Trim(Cadena(SCampos(1))), Trim(Cadena(SCampos(2))), Valor(SCampos(3)), Valor(SCampos(4)))

            Case "HAZ-COBROS=", "HAZ-PAGOS-="
                ' conditions|special search|supervised|route|sending date: the pending
                ' collections (CO1) or payments (PA1) loaded for their confirmation.
                SCampos = Get_Campos(Parametros)
                ReDim Preserve SCampos(5)
                Nombre = Traduce_Campos(Cadena(SCampos(1)), False)
                If Nada(Nombre, False) Then Nombre = "1 = 1"
                Carga_Co1_Pa1(IIf(Funcion = "HAZ-COBROS=", "E", "R"), Nombre, Cadena(SCampos(2)), Cadena(SCampos(3)),
                              Traduce_Campos(Cadena(SCampos(4)), False), Traduce_Campos(Cadena(SCampos(5)), False))

            Case "REC-SALDOS="
                ' The ledger (PRE) worked out again from the whole journal.
                Version7.Recalcula_Saldos("", "")

            Case "RECALC-PRE="
                ' from|to|S: with S the ledger's months of those dates worked out again from the
                ' journal.
                SCampos = Get_Campos(Parametros)
                ReDim Preserve SCampos(3)
                If Trim(Traduce_Campos(Cadena(SCampos(3)), False)) = "S" Then
                    Version7.Recalcula_Saldos(Procesa_Funcion(Cadena(SCampos(1))), Procesa_Funcion(Cadena(SCampos(2))))
                End If

            Case "PROCESATRA="
                ' CODE|condition: the CFGTRA transfer of that code; returns what it returned.
                SCampos = Get_Campos(Parametros)
                ReDim Preserve SCampos(2)
                Funcion_05 = Procesa_Traspaso(Trim(Traduce_Campos(Cadena(SCampos(1)), False)), Traduce_Campos(Cadena(SCampos(2)), False), "", "", "", "", "", "", "", "", "")

            Case "DESACTIVAR="
                ' Before a transfer into this company: its triggers and integrity rules off.
                Version7.Deshabilita_Tri_Res("DESACTIVAR", True)

            Case "COMPROBAR-="
                ' After a transfer: the triggers and integrity rules on again, as the transfers
                ' leave the company.
                Version7.Comprobacion("S", "N", "S", "N", "N", "", 0)

            Case "PROCESATAR="
                ' The pending requests of TAR (state P), oldest first: each one's actions run and
                ' it is marked done (R).
                Dim Ds As DataSet = Datos.Sel_Parametros("SELECT CODTAR, ACCTAR FROM TAR WHERE ESTTAR = @P0 ORDER BY CODTAR", "P")
                For Each Fila As DataRow In Ds.Tables(0).Rows
                    Procesa_Acciones(Cadena(Fila("ACCTAR")))
                    Datos.Sql_Parametros("UPDATE TAR SET ESTTAR = @P0 WHERE CODTAR = @P1", "R", Fila("CODTAR"))
                    Cancela_Bot = False
                    Cancela_Accion = False
                Next

            Case "IMPRIMELIS="
                ' report|REGACT or condition|printer|(formula|value...): the report printed with
                ' the current record, or the condition given, as its selection. A report pattern
                ' with * lets the user choose.
                SCampos = Get_Campos(Parametros)
                ReDim Preserve SCampos(4)
                Imprime_Accion(Trim(Traduce_Campos(Cadena(SCampos(1)), False)), Cadena(SCampos(2)), Traduce_Campos(Cadena(SCampos(3)), False), Cadena(SCampos(4)))

            Case "IMPRIMIR--="
                ' REGACT (or nothing): the current record on the screen's report; otherwise the
                ' condition given.
                If Trim(Parametros) = "" Then Parametros = "REGACT"
                Imprime_Accion(Fic & "_010.RPT", Parametros, "", "")

            Case "IMPRIMEREG="
                ' On a document screen the document on screen is printed, and SI tells HER-IMP it
                ' is done; with no document the button goes on to its search.
                If Fic <> "" AndAlso Existe_Texto("NUM" & Fic) AndAlso Not Nada(TextoText("NUM" & Fic), True) Then
                    Imprime_Documento(TextoText("DOC" & Fic), TextoText("TIP" & Fic), TextoText("NUM" & Fic), IIf(Mid(Fic, 3, 1) = "C", "E", "R"))
                    Funcion_05 = "SI"
                End If

            Case "IMPRIMEEAN="
                ' The labels the user has in ETX, printed with that label format: each with its
                ' article's data and the language (IDIOMA) of its customer, which the label reads.
                Dim Ds As DataSet = Datos.Sel_Parametros("SELECT ETX.*, ART.*, IDICLI AS IDIOMA FROM ETX LEFT OUTER JOIN ART ON CODART = ARTETX LEFT OUTER JOIN CLI ON CODCLI = CLIETX WHERE USUETX = @P0 ORDER BY CODETX", Glo_Usu)
                If Ds.Tables(0).Rows.Count > 0 Then
                    Ds_Comun = Ds
                    Etiquetadora(Trim(Traduce_Campos(Parametros, False)), "", "", "")
                End If

            Case "EJECUTAPRG="
                ' program|arguments.
                SCampos = Get_Campos(Traduce_Campos(Parametros, False))
                ReDim Preserve SCampos(2)
                Try
                    Process.Start(Trim(Cadena(SCampos(1))), Cadena(SCampos(2)))
                Catch ex As Exception
                    Aviso_Accion("No se puede ejecutar " & SCampos(1) & vbCrLf & ex.Message)
                End Try

            Case "COPIARFICH="
                ' from|to; the copy replaces the file it finds.
                SCampos = Get_Campos(Traduce_Campos(Parametros, False))
                ReDim Preserve SCampos(2)
                Try
                    IO.File.Copy(Trim(Cadena(SCampos(1))), Trim(Cadena(SCampos(2))), True)
                    Funcion_05 = "SI"
                Catch ex As Exception
                    Aviso_Accion("No se puede copiar " & SCampos(1) & " en " & SCampos(2) & vbCrLf & ex.Message)
                    Funcion_05 = "NO"
                End Try

            Case "ENVIAR-EMA="
                ' to|subject|body|from|server|attachments|HTML (S)|sender's name|user|password, as
                ' Enviar_Email takes them (the mail settings are the parameters !P-EMA...): SI
                ' when the server took the mail, NO when not.
                SCampos = Get_Campos(Traduce_Campos(Parametros, False))
                ReDim Preserve SCampos(10)
                Funcion_05 = IIf(Enviar_Email(Cadena(SCampos(1)), Cadena(SCampos(2)), Cadena(SCampos(3)), Cadena(SCampos(4)), Cadena(SCampos(5)), Cadena(SCampos(6)),
                                              Cadena(SCampos(7)), Cadena(SCampos(8)), Cadena(SCampos(9)), Cadena(SCampos(10))), "SI", "NO")

            Case "ABRE-EXPLO="
                Nombre = Direccion_Web(Traduce_Campos(Parametros, False))
                Try
                    Process.Start(Nombre)
                Catch ex As Exception
                    Aviso_Accion("No se puede abrir " & Nombre & vbCrLf & ex.Message)
                End Try

            Case "POSTMANPOS="
                ' address|header;value;header;value...|body: an HTTP POST; returns the answer.
                SCampos = Get_Campos(Traduce_Campos(Parametros, False))
                ReDim Preserve SCampos(3)
                Funcion_05 = Post_Http(Direccion_Web(Cadena(SCampos(1))), Cadena(SCampos(2)), Cadena(SCampos(3)))

            Case "TPV-TACFUN="
                ' The pages of the touch till: FAMACT|family and ARTPAGnn show a family's articles,
                ' ARTGRUPO|article the articles grouped under it, FAMPAGnn and USUPAGnn a page of
                ' families or users.
                SCampos = Get_Campos(Parametros)
                ReDim Preserve SCampos(2)
                Nombre = Trim(Cadena(SCampos(1)))
                Select Case Mid(Nombre, 1, 6)
                    Case "FAMACT"
                        Tpv_Familia_Activa = Format(Valor(SCampos(2)), "0000000")
                        Muestra_Pagina_Tpv("ARTPAG", "ARTPAG" & Tpv_Familia_Activa & "01", "")
                    Case "ARTPAG"
                        Muestra_Pagina_Tpv("ARTPAG", "ARTPAG" & Tpv_Familia_Activa & Mid(Nombre, 7, 2), "")
                    Case "ARTGRU"
                        Muestra_Pagina_Tpv("ARTPAG", "", "|ARTPADRE=" & Trim(Cadena(SCampos(2))) & "|")
                    Case "FAMPAG", "USUPAG"
                        Muestra_Pagina_Tpv(Mid(Nombre, 1, 6), Mid(Nombre, 1, 8), "")
                End Select

            Case "TPV-FR-PRE="
                ' The article's price for the till's customer (PREDAC).
                Funcion_05 = Precio_Tpv(Trim(Traduce_Campos(Parametros, False)))

            Case "TAC-LINDAC="
                ' The article the till shows becomes a line of its ticket.
                Funcion_05 = IIf(Linea_Tpv(), "SI", "NO")

            Case "TAC-BORCOL="
                ' The buttons of articles, families or users back to their colours, before the one
                ' pressed is marked (CCOLOR-BOT).
                Nombre = Trim(Parametros)
                For Each Bot As MiButton In MBot
                    If Bot IsNot Nothing AndAlso Nombre <> "" AndAlso Mid(Bot.Nombre, 1, Len(Nombre)) = Nombre Then
                        If Nombre <> "ART" AndAlso IsNumeric(Mid(Bot.Nombre, Len(Nombre) + 1)) Then
                            Bot.BackColor = MiColor("561", "", "")
                        Else
                            Bot.BackColor = MiColor("512", "", "")
                        End If
                        Bot.ForeColor = MiColor("501", "", "")
                    End If
                Next

            Case "FICHAR-CLU="
                ' The clock-in of the employee typed in EMPLEADO, if any (clock-in screens).
                Fichar_Empleado()

            Case "FICHAR-VER="
                ' The clock-ins the screen's lists show, read again.
                Actualiza_Grids(False, True)

            Case "TARMARCHAS="
                ' The task monitor: the tasks read again and what the clock is doing.
                Tareas_En_Marcha()

            Case Else
                Funcion_Procesada = False
        End Select

        Return Funcion_05
    End Function

    ''' <summary>
    ''' Prints a report from an action: Seleccion "REGACT" is the record on screen (its key, as
    ''' HER-IM1 prints it), anything else a condition (or a function giving one, e.g. CONSTRUYE-);
    ''' Formulas "(NAME|value|...)" go to the report as they are.
    ''' </summary>
    Private Sub Imprime_Accion(ByVal Listado As String, ByVal Seleccion As String, ByVal Impresora As String, ByVal Formulas As String)
        Dim Cond As String = ""
        Dim Cond_Sql As String = ""
        If Listado = "" Then Exit Sub
        If Trim(Seleccion) = "REGACT" Then
            ' The record on screen is the main list's current one; without a list there is none.
            If Not Hay_Lista OrElse ListaDs.Tables.Count = 0 Then Exit Sub
            Condicion_Clave(True, Cond, Cond_Sql, "", False)
            If Nada(Cond_Sql, False) Then Exit Sub
        Else
            Cond = Procesa_Funcion(Seleccion)
        End If
        Imprime(Listado, Cond, Cond_Sql, Impresora, Formulas, "", TextoText("COPIAS"), InStr(Listado, "*") > 0, "", "", "", False, -1)
    End Sub

    ''' <summary>
    ''' Shows one page of the touch till's buttons of a kind (ARTPAG, FAMPAG, USUPAG: the start of
    ''' their data): those whose data starts with Prefijo (or holds Contiene) are shown, the others
    ''' of the kind hidden. A button drawn by a picture (|IMAnnn in its data) shows or hides the
    ''' picture; articles grouped under another show only with their group.
    ''' </summary>
    Private Sub Muestra_Pagina_Tpv(ByVal Clase As String, ByVal Prefijo As String, ByVal Contiene As String)
        Dim Visible As Boolean
        Dim Pos As Integer
        For Each Bot As MiButton In MBot
            If Bot Is Nothing OrElse Mid(Bot.Datos, 1, 6) <> Clase Then Continue For
            If Contiene <> "" Then
                Visible = InStr(Bot.Datos & "|", Contiene) > 0
            Else
                Visible = Mid(Bot.Datos, 1, Len(Prefijo)) = Prefijo AndAlso InStr(Bot.Datos, "|AGRSNMAT=T") = 0
            End If
            Pos = InStr(Bot.Datos, "|IMA")
            If Pos > 0 AndAlso IsNumeric(Mid(Bot.Datos, Pos + 4, 3)) AndAlso CInt(Mid(Bot.Datos, Pos + 4, 3)) <= UBound(MIma) AndAlso MIma(CInt(Mid(Bot.Datos, Pos + 4, 3))) IsNot Nothing Then
                MIma(CInt(Mid(Bot.Datos, Pos + 4, 3))).Visible = Visible
            Else
                Bot.Visible = Visible
            End If
        Next
    End Sub

    ''' <summary>
    ''' The price of an article at the till, as Precios finds it for the ticket's customer (CLICAC,
    ''' with its tariff) or, with none, at the till's tariff (TARMESA): it goes to PREDAC, its
    ''' discount to DT1DAC when the screen has it, and is returned ("" for an unknown article).
    ''' </summary>
    Private Function Precio_Tpv(ByVal Articulo As String) As String
        Dim No_Hay, Especial As Boolean
        Dim Precio, Dto1, Dto2, Dto3, Dto4 As Double
        Dim Tarifa As Object = TextoText("TARMESA"), Grupo As Object = 0
        Dim Ds As DataSet = Datos.Get_Art(No_Hay, Articulo, "*", False)
        If No_Hay Then Return ""
        Dim A As DataRow = Ds.Tables(0).Rows(0)
        Dim Cliente As DataSet = Datos.Get_Cli(No_Hay, Valor(TextoText("CLICAC")), "*", False)
        If Not No_Hay Then
            Tarifa = Cliente.Tables(0).Rows(0)("TARCLI")
            Grupo = Cliente.Tables(0).Rows(0)("TTACLI")
        End If
        Version7.Precios("E", A("CODART"), 1, Valor(TextoText("CLICAC")), Today, "", "TIC", "0", A("PROART"), A("FAMART"), A("PV1ART"), A("PV2ART"), A("PV3ART"),
                         A("PV4ART"), A("PV5ART"), A("PV6ART"), A("IVAART"), A("UNCART"), A("DT1ART"), Tarifa, Grupo, Precio, Dto1, Dto2, Dto3, Dto4, Especial, "",
                         Cadena(A("IOFART")), Cadena(A("FOFART")))
        Pon_Numero("PREDAC", Precio)
        Pon_Numero("DT1DAC", Dto1)
        Return CStr(Precio)
    End Function

    ''' <summary>
    ''' The article the till shows (CODDAC, DESDAC, PREDAC, KOUDAC; CANDAC and PESDAC when the
    ''' screen has them, else one unit) added as the next line of the ticket on screen (DOCCAC,
    ''' TIPCAC, NUMCAC). With no ticket yet, one is opened: a TIC of the till's employee (EMPCAC),
    ''' till and customer (with the customer's agent and payment method), open (state O). The
    ''' ticket's totals are worked out again and the screen's DAC list read again. False when there
    ''' is no article or the line was not saved.
    ''' </summary>
    Private Function Linea_Tpv() As Boolean
        Dim Grabado, Error_Alta As Boolean
        Dim Doc As String = TextoText("DOCCAC"), Tip As String = TextoText("TIPCAC")
        Dim Num As Double = Valor(TextoText("NUMCAC"))
        If Nada(TextoText("CODDAC"), False) Then Return False
        If Doc = "" Then Doc = "TIC"
        If Tip = "" Then Tip = "0"
        If Num = 0 OrElse Not Datos.Existe_Cab(Doc, Tip, Num, "E") Then
            Num = 1 + Valor(Datos.Sel_Parametros("SELECT MAX(NUMCAC) FROM CAC WHERE DOCCAC = @P0 AND TIPCAC = @P1", Doc, Tip).Tables(0).Rows(0)(0))
            Dim Ticket As DataRow = Datos.New_row("CAC")
            Ticket("DOCCAC") = Doc
            Ticket("TIPCAC") = Tip
            Ticket("NUMCAC") = Num
            Ticket("FECCAC") = Today
            Ticket("ESTCAC") = "O"
            Ticket("HORCAC") = Hora()
            Ticket("EMPCAC") = Mid(TextoText("EMPCAC"), 1, 8)
            Ticket("CAJCAC") = Valor(Glo_Caja)
            Dim No_Hay As Boolean
            Dim Cliente As DataSet = Datos.Get_Cli(No_Hay, Valor(TextoText("CLICAC")), "*", False)
            If Not No_Hay Then
                Ticket("CLICAC") = Cliente.Tables(0).Rows(0)("CODCLI")
                Ticket("AGECAC") = Cliente.Tables(0).Rows(0)("AGECLI")
                Ticket("FPACAC") = Cliente.Tables(0).Rows(0)("FPACLI")
            End If
            QuitarNulos(Ticket, True, False, "CLICAC,AGECAC,FPACAC,DIECAC,TEMBCAC")
            Datos.Graba("CAC", Ticket, "A", "", Grabado)
            If Not Grabado Then Return False
            For Each Campo In {({"DOCCAC", Doc}), ({"TIPCAC", Tip}), ({"NUMCAC", CStr(Num)})}
                If Existe_Texto(Campo(0)) Then Texto(Campo(0)).Text = Campo(1)
            Next
        End If
        Dim Linea As DataRow = Datos.New_row("DAC")
        Linea("DOCDAC") = Doc
        Linea("TIPDAC") = Tip
        Linea("CDCDAC") = Num
        Linea("LINDAC") = 10 + Ultima_Linea("DAC", "CDC", Doc, Tip, Num)
        Linea("CODDAC") = TextoText("CODDAC")
        Linea("DESDAC") = Mid(TextoText("DESDAC"), 1, 65)
        Linea("CANDAC") = IIf(Existe_Texto("CANDAC") AndAlso Valor(TextoText("CANDAC")) <> 0, Valor(TextoText("CANDAC")), 1)
        Linea("PESDAC") = Valor(TextoText("PESDAC"))
        Linea("PREDAC") = Valor(TextoText("PREDAC"))
        Linea("DT1DAC") = Valor(TextoText("DT1DAC"))
        Linea("KOUDAC") = IIf(TextoText("KOUDAC") = "K", "K", "U")
        Linea("UNIDAC") = 1
        Linea("ALMDAC") = Datos.Almacen_Clave(Par("WAL"))
        Linea("TOTDAC") = Total_Linea(Linea, "DAC")
        Inserta("DAC", Linea, Error_Alta)
        If Error_Alta Then Return False
        Version7.Actualiza_Totales_Doc("E", Doc, Tip, Num)
        If Gi.Contains("DAC") Then Actualiza_Grid(CShort(Gi.Item("DAC")), True, "", True)
        Return True
    End Function

    ''' <summary>A number into field Nombre, edited as the field shows numbers, when the screen has it.</summary>
    Private Sub Pon_Numero(ByVal Nombre As String, ByVal Numero As Double)
        If Existe_Texto(Nombre) Then Texto(Nombre).Text = mk_edit(Texto(Nombre).Formato, CStr(Numero), False)
    End Sub

    ''' <summary>An address written without its scheme gets http://.</summary>
    Private Function Direccion_Web(ByVal Direccion As String) As String
        Direccion = Trim(Direccion)
        If Direccion <> "" AndAlso InStr(Direccion, "://") = 0 Then Direccion = "http://" & Direccion
        Return Direccion
    End Function

    ''' <summary>POSTs Cuerpo to Direccion with the headers "name;value;name;value..." and returns
    ''' the answer, or "" (logged) when it fails.</summary>
    Private Function Post_Http(ByVal Direccion As String, ByVal Cabeceras As String, ByVal Cuerpo As String) As String
        Try
            Dim Peticion As Net.HttpWebRequest = CType(Net.WebRequest.Create(Direccion), Net.HttpWebRequest)
            Peticion.Method = "POST"
            Peticion.Timeout = 15000
            Peticion.ContentType = "application/json"
            Dim Partes() As String = Get_Campos_PuntiComa(Cabeceras)
            For I As Integer = 1 To UBound(Partes) - 1 Step 2
                If Trim(Partes(I)) <> "" Then Peticion.Headers(Trim(Partes(I))) = Trim(Partes(I + 1))
            Next
            Dim Bytes() As Byte = System.Text.Encoding.UTF8.GetBytes(Cadena(Cuerpo))
            Peticion.ContentLength = Bytes.Length
            Using Flujo As IO.Stream = Peticion.GetRequestStream()
                Flujo.Write(Bytes, 0, Bytes.Length)
            End Using
            Using Respuesta As Net.WebResponse = Peticion.GetResponse(), Lector As New IO.StreamReader(Respuesta.GetResponseStream())
                Return Lector.ReadToEnd()
            End Using
        Catch ex As Exception
            Depura("POSTMANPOS " & Direccion & ": " & ex.Message, False)
            Return ""
        End Try
    End Function

End Class
