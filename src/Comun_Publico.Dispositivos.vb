' Module Comun_Publico: scales, labels, sound and the till's screens.
'
' STAND-IN for the scale drivers: a scale is a device. Get_Peso and its vendor variants read the
' weight the way the scale settings of the login give it (PESAJEPAR/PESAJECOM: a serial port, or
' a network address and port) and take the first number of what the scale sends; with no scale
' configured or reachable they answer that no weight was read, and the screens go on without
' one. No vendor protocol is spoken.
Partial Module Comun_Publico

    ' The weight is typed by hand on the weighing screens, so the scale is not read.
    Public Glo_PesoManual As Boolean
    ' True while a scale or labeller read is running.
    Public Leyendo_Peso As Boolean
    ' Set by the label printing when it runs for the serial labeller.
    Public From_Etiquetadora As Boolean

    Private Puerto_Bascula As IO.Ports.SerialPort

    ' --- Scales ------------------------------------------------------------------------------

    ' Reads the scale's weight into Peso; Ok tells whether a weight was read and Mensaje why not.
    ' Tipo "N" reads quietly; any other value shows the failure.
    Public Sub Get_Peso(ByRef Peso As Double, ByRef Ok As Boolean, ByRef Mensaje As String, Optional ByVal Tipo As String = "N", Optional ByVal IdPanta As Object = 0)
        Lee_Bascula(Peso, Ok, Mensaje)
        If Not Ok And Tipo <> "N" And Not Ejecutando_Tarea Then MsgBox(Mensaje)
    End Sub

    ' The scales of those two makers are read the same way.
    Public Sub Get_Peso_Lordatec(ByRef Peso As Double, ByRef Ok As Boolean, ByVal Mensaje As String, Optional ByVal Tipo As String = "N", Optional ByVal IdPanta As Object = 0)
        Get_Peso(Peso, Ok, Mensaje, Tipo, IdPanta)
    End Sub

    Public Sub Get_Peso_Cydarel(ByRef Peso As Double, ByRef Ok As Boolean, ByRef Mensaje As String, Optional ByVal Tipo As String = "N")
        Get_Peso(Peso, Ok, Mensaje, Tipo, 0)
    End Sub

    Private Sub Lee_Bascula(ByRef Peso As Double, ByRef Ok As Boolean, ByRef Mensaje As String)
        Ok = False : Peso = 0 : Mensaje = ""
        Dim Espera As Integer = CInt(Valor(ParPesajeComTimeout))
        If Espera <= 0 Then Espera = 100
        Dim Texto As String = ""
        Leyendo_Peso = True
        Try
            If ParPesajeTcpIp <> "" Then
                Using Cliente As New Net.Sockets.TcpClient
                    Dim Conexion = Cliente.BeginConnect(ParPesajeTcpIp, CInt(Valor(ParPesajePuerto)), Nothing, Nothing)
                    If Not Conexion.AsyncWaitHandle.WaitOne(Math.Max(Espera, 500)) Then
                        Mensaje = "La báscula " & ParPesajeTcpIp & " no responde"
                        Exit Sub
                    End If
                    Cliente.EndConnect(Conexion)
                    Cliente.ReceiveTimeout = Math.Max(Espera, 500)
                    Dim Buffer(255) As Byte
                    Dim Leidos As Integer = Cliente.GetStream.Read(Buffer, 0, Buffer.Length)
                    Texto = Text.Encoding.ASCII.GetString(Buffer, 0, Leidos)
                End Using
            ElseIf ParPesajecom <> "" Then
                If Puerto_Bascula Is Nothing OrElse Not Puerto_Bascula.IsOpen Then
                    Puerto_Bascula = New IO.Ports.SerialPort(ParPesajecom)
                    If Valor(ParBaudrate) > 0 Then Puerto_Bascula.BaudRate = CInt(Valor(ParBaudrate))
                    If ParParity = "E" Then Puerto_Bascula.Parity = IO.Ports.Parity.Even
                    If ParParity = "O" Then Puerto_Bascula.Parity = IO.Ports.Parity.Odd
                    If ParParity = "N" Then Puerto_Bascula.Parity = IO.Ports.Parity.None
                    If Valor(ParDataBits) > 0 Then Puerto_Bascula.DataBits = CInt(Valor(ParDataBits))
                    If Valor(ParStopBits) > 0 Then Puerto_Bascula.StopBits = CType(CInt(Valor(ParStopBits)), IO.Ports.StopBits)
                    Puerto_Bascula.ReadTimeout = Espera
                    Puerto_Bascula.Open()
                End If
                Texto = Puerto_Bascula.ReadLine()
            Else
                Mensaje = "No hay báscula configurada"
                Exit Sub
            End If
            Dim M = Text.RegularExpressions.Regex.Match(Texto, "[-+]?\s*\d+([.,]\d+)?")
            If Not M.Success Then
                Mensaje = "Lectura de báscula no válida: " & Texto
                Exit Sub
            End If
            Peso = Double.Parse(Replace(Replace(M.Value, " ", ""), ",", "."), Globalization.CultureInfo.InvariantCulture)
            Ok = True
        Catch ex As Exception
            Mensaje = "Error leyendo la báscula: " & ex.Message
        Finally
            Leyendo_Peso = False
        End Try
    End Sub

    ' Closes the scale connection the readings keep open (the PC scale of DIBAL closes its
    ' devices when the screen closes).
    Public Sub Dibal_Cierra_Dispositivos()
        If Puerto_Bascula IsNot Nothing Then
            Try
                If Puerto_Bascula.IsOpen Then Puerto_Bascula.Close()
                Puerto_Bascula.Dispose()
            Catch ex As Exception
                Depura("Dibal_Cierra_Dispositivos: " & ex.Message, False)
            End Try
            Puerto_Bascula = Nothing
        End If
    End Sub

    ' --- Labels ------------------------------------------------------------------------------

    ' Queues in ETX, for the current user, one label per line of the documents Doc-Tip from
    ' number Num_Ini to Num_Fin (articles from Art_Ini to Art_Fin when given): article, name,
    ' units, weight, lot, warehouse and where it comes from. The last argument names the lines'
    ' table (DAP, DAC ...); the ones between are the callers' options for the label layout.
    Public Sub Genera_Etiquetas_Etx(ByVal Art_Ini As String, ByVal Art_Fin As String, ByVal Doc As String, ByVal Tip As String,
                                    ByVal Num_Ini As Object, ByVal Num_Fin As Object, ByVal Modo As String, ByVal ParamArray Opciones() As Object)
        Dim Det As String = Cadena(Opciones(UBound(Opciones)))
        If Det = "" Then Exit Sub
        Dim Eor As String = Set_Eor(Det)
        Dim Cdc As String = Set_Cdc_Cdp(Eor)
        Dim Cond As String = "DOC" & Det & " = @P0 AND TIP" & Det & " = @P1 AND " & Cdc & Det & " >= @P2 AND " & Cdc & Det & " <= @P3"
        Dim Valores As New List(Of Object) From {Doc, Tip, Valor(Num_Ini), Valor(If(Nada(Num_Fin, False), Num_Ini, Num_Fin))}
        If Art_Ini <> "" Then Cond &= " AND COD" & Det & " >= @P" & Valores.Count : Valores.Add(Art_Ini)
        If Art_Fin <> "" Then Cond &= " AND COD" & Det & " <= @P" & Valores.Count : Valores.Add(Art_Fin)
        Dim Lineas As DataSet = Datos.Sel_Parametros("SELECT * FROM " & Det & " WHERE " & Cond & " AND COD" & Det & " <> '-' ORDER BY " & Cdc & Det & ", LIN" & Det, Valores.ToArray)
        Dim Ultimo As DataSet = Datos.Sel_Parametros("SELECT MAX(CODETX) FROM ETX WHERE USUETX = @P0", Glo_Usu)
        Dim Codigo As Double = If(Ultimo.Tables(0).Rows.Count > 0, Valor(Ultimo.Tables(0).Rows(0)(0)), 0)
        For Each L As DataRow In Lineas.Tables(0).Rows
            Dim Rw As DataRow = Datos.New_row("ETX")
            If Rw Is Nothing Then Exit Sub
            Codigo += 1
            Rw("CODETX") = Codigo
            Pon(Rw, "USUETX", Glo_Usu)
            Rw("ARTETX") = L("COD" & Det)
            Pon(Rw, "DESETX", L("DES" & Det))
            Rw("CANETX") = Valor(L("CAN" & Det))
            If L.Table.Columns.Contains("PES" & Det) Then Pon(Rw, "PESETX", Valor(L("PES" & Det)))
            If L.Table.Columns.Contains("LOT" & Det) Then Pon(Rw, "LOTETX", L("LOT" & Det))
            If L.Table.Columns.Contains("ALM" & Det) Then Pon(Rw, "ALMETX", L("ALM" & Det))
            If L.Table.Columns.Contains("PRE" & Det) Then Pon(Rw, "PREETX", Valor(L("PRE" & Det)))
            Pon(Rw, "DOCETX", Doc)
            Pon(Rw, "TIPETX", Tip)
            Pon(Rw, "NUMETX", Valor(L(Cdc & Det)))
            Pon(Rw, "LINETX", Valor(L("LIN" & Det)))
            Pon(Rw, "EORETX", Eor)
            Pon(Rw, "FECETX", Today)
            QuitarNulos(Rw, True, False, "")
            Datos.Graba("ETX", Rw, "A", "")
        Next
    End Sub

    ' --- Sound --------------------------------------------------------------------------------

    ' Says the words of Texto (the race positions) by playing, one after another, the sound file
    ' of each word in the company's SONIDOS folder (<word>.WAV); a word with no file is skipped.
    Public Sub Reproducir_Palabras_Marchas(ByVal Texto As String)
        For Each Palabra As String In Split(UCase(Trim(Cadena(Texto))), " ")
            If Palabra = "" Then Continue For
            Dim Fichero As String = Glo_Path & "SONIDOS\" & Palabra & ".WAV"
            If Not System.IO.File.Exists(Fichero) Then Continue For
            Try
                Using Sonido As New Media.SoundPlayer(Fichero)
                    Sonido.PlaySync()
                End Using
            Catch ex As Exception
                Depura("Reproducir_Palabras_Marchas " & Fichero & ": " & ex.Message, False)
            End Try
        Next
    End Sub

    ' --- Till and conveyor -------------------------------------------------------------------

    ' Brings the touch till's screen to the front (a PC scale shows it after a message).
    Public Sub Activa_Pantalla_Tpv_Tac()
        For I As Integer = 1 To UBound(Forms)
            Dim F As Formulario = Forms(I)
            If F.Panta IsNot Nothing AndAlso F.Estado <> "X" AndAlso UCase(Mid(Cadena(F.Nombre), 1, 7)) = "TPV-TAC" Then
                Try
                    F.Panta.Activate()
                Catch ex As Exception
                    Depura("Activa_Pantalla_Tpv_Tac: " & ex.Message, False)
                End Try
                Exit Sub
            End If
        Next
    End Sub

    ' The conveyor: an open customer order whose boxes (CINCAJ) have all left the belt (state X)
    ' becomes a delivery note through the screen's document link.
    Public Sub RevisaSalidasCajas_CINCAJ_AlbaranaPedidos(ByVal IdPanta As Short)
        Dim Pedidos As DataSet = Datos.Sel_Parametros("SELECT DOCCPC, TIPCPC, NUMCPC FROM CPC WHERE ESTCPC < 'X' AND NUMCPC IN (SELECT PEDCINCAJ FROM CINCAJ) " &
                                                      "AND NOT EXISTS (SELECT PEDCINCAJ FROM CINCAJ WHERE PEDCINCAJ = NUMCPC AND ESTCINCAJ <> 'X')")
        For Each P As DataRow In Pedidos.Tables(0).Rows
            Dim Num As String = Cadena(P("NUMCPC"))
            Forms(IdPanta).Panta.Procesa_Funcion("(FUN-ENLACE-C-A=CPC|" & Cadena(P("DOCCPC")) & "|" & Cadena(P("TIPCPC")) & "|CAC|ALB|0|" & Num & "|" & Num &
                                                 "||||||||||||||E||||N||!HOY|0|0||A|0||)")
        Next
    End Sub

    ' The user clocked in today: the clock-in log (CTS, kind FICHAJE) holds his entry of today.
    Public Function Fichado_Inicio() As Boolean
        Dim Ds As DataSet = Datos.Sel_Parametros("SELECT COUNT(*) FROM CTS WHERE ACCCTS = 'FICHAJE' AND USUCTS = @P0 AND HORCTS LIKE @P1 AND TXTCTS LIKE 'ENTRADA%'",
                                                 Left(Glo_Usu, 8), Format(Today, "dd/MM/yyyy") & "%")
        Return Ds.Tables(0).Rows.Count > 0 AndAlso Valor(Ds.Tables(0).Rows(0)(0)) > 0
    End Function

    ' --- Web shop ----------------------------------------------------------------------------

    ' Sets the state of order Pedido of the WooCommerce shop through its REST interface: the
    ' shop's address (parameter WOOURL) and its key and secret (WOOCK, WOOCS). Without an address
    ' nothing is sent.
    Public Function Cambia_Estado_Pedido_Woocommerce(ByVal Pedido As String, ByVal Estado As String) As Boolean
        Dim Url As String = Par("WOOURL")
        If Url = "" Or Cadena(Pedido) = "" Then
            Depura("Cambia_Estado_Pedido_Woocommerce: sin WOOURL, pedido " & Pedido & " sin cambiar", False)
            Return False
        End If
        Try
            Dim Peticion As Net.HttpWebRequest = CType(Net.WebRequest.Create(Url.TrimEnd("/"c) & "/wp-json/wc/v3/orders/" & Uri.EscapeDataString(Trim(Pedido))), Net.HttpWebRequest)
            Peticion.Method = "PUT"
            Peticion.ContentType = "application/json"
            Peticion.Headers("Authorization") = "Basic " & Convert.ToBase64String(Text.Encoding.UTF8.GetBytes(Par("WOOCK") & ":" & Par("WOOCS")))
            Dim Cuerpo() As Byte = Text.Encoding.UTF8.GetBytes("{""status"":""" & Replace(Estado, """", "") & """}")
            Peticion.ContentLength = Cuerpo.Length
            Using S = Peticion.GetRequestStream()
                S.Write(Cuerpo, 0, Cuerpo.Length)
            End Using
            Using Respuesta = CType(Peticion.GetResponse(), Net.HttpWebResponse)
                Return CInt(Respuesta.StatusCode) < 300
            End Using
        Catch ex As Exception
            Depura("Cambia_Estado_Pedido_Woocommerce " & Pedido & ": " & ex.Message, False)
            Return False
        End Try
    End Function

    ' --- Other helpers -------------------------------------------------------------------------

    ' A tax id with only its letters and digits, e.g. "B-12 345" gives "B12345" (at most 50).
    Public Function Arr_Nif(ByVal Nif As Object) As String
        Return Text.RegularExpressions.Regex.Replace(Left(Cadena(Nif), 50), "[^0-9A-Za-z]", "")
    End Function

    ' Runs a data transfer of kind "S" (SQL instructions): its start instructions INICFGTRA and
    ' then EN1CFGTRA, EN2CFGTRA and EN3CFGTRA, with @COND replaced by the screen's condition
    ' (1=1 when there is none).
    Public Sub Procesa_Traspaso_SqlInstruc(ByVal Definicion As DataRow, ByVal Cond As String)
        Dim Condicion As String = If(Trim(Quita_and(Cadena(Cond))) = "", "1=1", Quita_and(Cadena(Cond)))
        For Each Columna As String In {"INICFGTRA", "EN1CFGTRA", "EN2CFGTRA", "EN3CFGTRA"}
            If Not Definicion.Table.Columns.Contains(Columna) Then Continue For
            Dim Instrucciones As String = Cadena(Definicion(Columna))
            If Trim(Instrucciones) = "" Then Continue For
            Datos.Ejecuta_Instrucciones_Sql(Replace(Instrucciones, "@COND", Condicion), "")
        Next
    End Sub

End Module
