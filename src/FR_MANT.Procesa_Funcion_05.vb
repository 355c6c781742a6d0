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

            Case "HAZ-COBROS=", "HAZ-PAGOS-="
                ' conditions|special search|supervised|route|sending date: the pending
                ' collections (CO1) or payments (PA1) loaded for their confirmation.
                SCampos = Get_Campos(Parametros)
                ReDim Preserve SCampos(5)
                Nombre = Traduce_Campos(Cadena(SCampos(1)), False)
                If Nada(Nombre, False) Then Nombre = "1 = 1"
                Carga_Co1_Pa1(IIf(Funcion = "HAZ-COBROS=", "E", "R"), Nombre, Cadena(SCampos(2)), Cadena(SCampos(3)),
                              Traduce_Campos(Cadena(SCampos(4)), False), Traduce_Campos(Cadena(SCampos(5)), False))

            Case "PROCESATRA="
                ' CODE|condition: the CFGTRA transfer of that code; returns what it returned.
                SCampos = Get_Campos(Parametros)
                ReDim Preserve SCampos(2)
                Funcion_05 = Procesa_Traspaso(Trim(Traduce_Campos(Cadena(SCampos(1)), False)), Traduce_Campos(Cadena(SCampos(2)), False), "", "", "", "", "", "", "", "", "")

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
