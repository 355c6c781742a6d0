' Stand-in for Microsoft SQL Server: one client connection speaking TDS 7.x as the client's SqlClient uses it:
' PRELOGIN (no encryption), LOGIN7 (SQL login), SQL batches, RPC (sp_executesql and stored procedures), transaction
' manager requests, attention and the reset of pooled connections. The work itself is the engine's (Motor).

Public Class TdsConexion
    Private Const PAQ_LOTE As Byte = 1, PAQ_RPC As Byte = 3, PAQ_ATENCION As Byte = 6, PAQ_TRANSACCION As Byte = 14
    Private Const PAQ_LOGIN As Byte = 16, PAQ_PRELOGIN As Byte = 18
    ''' <summary>The current command of a DONE token: SELECT (its count is not a row count of ExecuteNonQuery) or a write.</summary>
    Private Const CMD_SELECT As Integer = &HC1, CMD_ESCRITURA As Integer = &HC3

    Private ReadOnly cliente As TcpClient
    Private ReadOnly red As NetworkStream
    Private ReadOnly motor As Motor
    Private ReadOnly sesion As New Sesion
    Private tamPaquete As Integer = 4096
    Private catalogoLogin As String = "master"
    ''' <summary>The descriptor of the transaction the client was told of; 0 when none.</summary>
    Private descriptor As Long
    Private Shared ultimoDescriptor As Long

    Public Sub New(cliente As TcpClient, motor As Motor)
        Me.cliente = cliente
        Me.motor = motor
        cliente.NoDelay = True
        red = cliente.GetStream()
    End Sub

    Public Sub Atiende()
        Try
            Do
                Dim tipo As Byte, estado As Byte
                Dim datos = LeeMensaje(tipo, estado)
                If datos Is Nothing Then Exit Do
                Dim r As New TdsRespuesta
                Dim nuevoPaquete = tamPaquete
                Select Case tipo
                    Case PAQ_PRELOGIN : Prelogin(r)
                    Case PAQ_LOGIN : nuevoPaquete = Login(datos, r)
                    Case PAQ_ATENCION : r.Done(TdsRespuesta.TOKEN_DONE, TdsRespuesta.DONE_ATTN, 0, 0)
                    Case Else : Peticion(tipo, datos, estado, r)
                End Select
                r.Envia(red, tamPaquete)
                tamPaquete = nuevoPaquete
            Loop
        Catch ex As IOException
        Catch ex As Exception
            Console.Error.WriteLine("SqlServer: " & ex.ToString())
        Finally
            Try
                motor.Cierra(sesion)
            Catch ex As Exception
                Console.Error.WriteLine("SqlServer: " & ex.Message)
            End Try
            cliente.Close()
        End Try
    End Sub

    ''' <summary>Reads the packets of one message up to the one marked end of message. Nothing when the client has gone.</summary>
    Private Function LeeMensaje(ByRef tipo As Byte, ByRef estado As Byte) As Byte()
        Dim cuerpo As New MemoryStream
        Dim cabecera(7) As Byte
        Dim primero = True
        Do
            If Not LeeTodo(cabecera, 8) Then Return Nothing
            Dim largo = ((CInt(cabecera(2)) << 8) Or cabecera(3)) - 8
            Dim datos(Math.Max(largo, 0)) As Byte
            If largo > 0 AndAlso Not LeeTodo(datos, largo) Then Return Nothing
            If cabecera(0) = PAQ_ATENCION Then
                tipo = PAQ_ATENCION
                Return {}
            End If
            If primero Then
                tipo = cabecera(0)
                estado = cabecera(1)
                primero = False
            End If
            cuerpo.Write(datos, 0, Math.Max(largo, 0))
            If (cabecera(1) And 2) <> 0 Then
                ' The client dropped this message while sending it: wait for the next one.
                cuerpo.SetLength(0)
                primero = True
            ElseIf (cabecera(1) And 1) <> 0 Then
                Return cuerpo.ToArray()
            End If
        Loop
    End Function

    Private Function LeeTodo(b As Byte(), n As Integer) As Boolean
        Dim leidos = 0
        Do While leidos < n
            Dim k = red.Read(b, leidos, n - leidos)
            If k <= 0 Then Return False
            leidos += k
        Loop
        Return True
    End Function

    Private Sub Prelogin(r As TdsRespuesta)
        ' VERSION 14.0.1000, ENCRYPTION 2 (not supported), INSTOPT 0, THREADID, MARS 0; offsets are big-endian.
        Dim opciones = {New Byte() {14, 0, 3, &HE8, 0, 0}, New Byte() {2}, New Byte() {0}, New Byte() {0, 0, 0, 0}, New Byte() {0}}
        Dim desde = opciones.Length * 5 + 1
        For i = 0 To opciones.Length - 1
            r.B(CByte(i))
            r.B(CByte(desde >> 8)) : r.B(CByte(desde And &HFF))
            r.B(0) : r.B(CByte(opciones(i).Length))
            desde += opciones(i).Length
        Next
        r.B(&HFF)
        For Each o In opciones
            r.Bytes(o)
        Next
    End Sub

    ''' <summary>LOGIN7: any user and password are accepted. Returns the packet size the client asked for.</summary>
    Private Function Login(d As Byte(), r As TdsRespuesta) As Integer
        Dim version = BitConverter.ToUInt32(d, 4)
        Dim paquete = BitConverter.ToInt32(d, 8)
        sesion.Estacion = Campo(d, 36)
        sesion.Usuario = Campo(d, 40)
        sesion.Idioma = Campo(d, 64)
        Dim catalogo = Campo(d, 68)
        If catalogo <> "" Then sesion.Catalogo = catalogo
        catalogoLogin = sesion.Catalogo
        If paquete < 512 OrElse paquete > 32767 Then paquete = 4096
        ' A catalog that doesn't exist refuses the login (the engine answers any batch with error 4060 then).
        For Each x In motor.Ejecuta(sesion, "", New List(Of ParametroSql))
            If x.Mensaje IsNot Nothing AndAlso x.Mensaje.Numero = 4060 Then
                r.Mensaje(x.Mensaje)
                r.Done(TdsRespuesta.TOKEN_DONE, TdsRespuesta.DONE_ERROR, 0, 0)
                Return paquete
            End If
        Next
        r.Entorno(TdsRespuesta.ENV_BASE, sesion.Catalogo, "master")
        r.Entorno(TdsRespuesta.ENV_INTERCALACION, TdsTipo.Intercalacion, {})
        r.Entorno(TdsRespuesta.ENV_IDIOMA, If(sesion.Idioma <> "", sesion.Idioma, "Español"), "")
        r.Entorno(TdsRespuesta.ENV_PAQUETE, CStr(paquete), "4096")
        ' The server version is fixed at 14.0.1000, and the TDS version sent back is the one the
        ' client asked for. A real server answers with the version it supports.
        r.LoginAck(version, "Microsoft SQL Server", 14, 0, 1000)
        r.Done(TdsRespuesta.TOKEN_DONE, TdsRespuesta.DONE_FINAL, 0, 0)
        Return paquete
    End Function

    Private Shared Function Campo(d As Byte(), posicion As Integer) As String
        Dim desde = BitConverter.ToUInt16(d, posicion)
        Dim largo = BitConverter.ToUInt16(d, posicion + 2)
        Return Encoding.Unicode.GetString(d, desde, largo * 2)
    End Function

    ''' <summary>A SQL batch, an RPC or a transaction manager request.</summary>
    Private Sub Peticion(tipo As Byte, datos As Byte(), estado As Byte, r As TdsRespuesta)
        Dim l As New TdsLector(datos)
        Dim catalogo = sesion.Catalogo
        Try
            ' The descriptor the client sends is that of the session's one transaction.
            l.Cabeceras()
            If (estado And &H18) <> 0 Then
                ' RESETCONNECTION (8) or RESETCONNECTIONSKIPTRAN (&H10): a pooled connection taken again.
                motor.Reinicia(sesion)
                sesion.Catalogo = catalogoLogin
                r.Entorno(TdsRespuesta.ENV_RESET, {}, {})
                If descriptor <> 0 AndAlso Not sesion.EnTransaccion Then
                    r.Entorno(TdsRespuesta.ENV_ROLLBACK, {}, BitConverter.GetBytes(descriptor))
                    descriptor = 0
                End If
            End If
            Select Case tipo
                Case PAQ_LOTE
                    Escribe(r, motor.Ejecuta(sesion, l.Unicode(l.Quedan \ 2), New List(Of ParametroSql)), TdsRespuesta.TOKEN_DONE)
                Case PAQ_RPC
                    Rpc(l, r, catalogo)
                    Return
                Case PAQ_TRANSACCION
                    Transaccion(l, r)
                Case Else
                    Throw New NotSupportedException("Tipo de paquete TDS " & tipo & " no admitido.")
            End Select
        Catch ex As Exception
            r.Mensaje(ErrorDe(ex))
        End Try
        Cambios(r, catalogo)
        r.Done(TdsRespuesta.TOKEN_DONE, If(r.HayError, TdsRespuesta.DONE_ERROR, 0) Or If(sesion.EnTransaccion, TdsRespuesta.DONE_INXACT, 0), 0, 0)
    End Sub

    Private Shared Function ErrorDe(ex As Exception) As ErrorSql
        Console.Error.WriteLine("SqlServer: " & ex.GetType().Name & ": " & ex.Message)
        Return New ErrorSql With {.Numero = 50000, .Texto = ex.Message}
    End Function

    ''' <summary>Tells the client of a change of database and of a transaction begun or ended inside the request.</summary>
    Private Sub Cambios(r As TdsRespuesta, catalogo As String)
        If Not String.Equals(sesion.Catalogo, catalogo, StringComparison.OrdinalIgnoreCase) Then
            r.Entorno(TdsRespuesta.ENV_BASE, sesion.Catalogo, catalogo)
        End If
        If descriptor = 0 AndAlso sesion.EnTransaccion Then
            Empieza(r)
        ElseIf descriptor <> 0 AndAlso Not sesion.EnTransaccion Then
            r.Entorno(If(r.HayError, TdsRespuesta.ENV_ROLLBACK, TdsRespuesta.ENV_COMMIT), {}, BitConverter.GetBytes(descriptor))
            descriptor = 0
        End If
    End Sub

    ''' <summary>Writes the engine's answer: result sets, messages and the DONE of each statement.</summary>
    Private Sub Escribe(r As TdsRespuesta, resultados As List(Of ResultadoSql), tokenDone As Byte)
        For Each x In If(resultados, New List(Of ResultadoSql))
            If x.Mensaje IsNot Nothing Then r.Mensaje(x.Mensaje)
            Dim errorSentencia = If(x.Mensaje IsNot Nothing AndAlso x.Mensaje.Severidad > 10, TdsRespuesta.DONE_ERROR, 0)
            Dim cuenta = If(x.FilasAfectadas >= 0, TdsRespuesta.DONE_COUNT, 0)
            If x.Columnas IsNot Nothing AndAlso x.Columnas.Count > 0 Then
                Dim filas = If(x.Filas, New List(Of Object()))
                Dim tipos As New List(Of TdsTipo)
                For i = 0 To x.Columnas.Count - 1
                    tipos.Add(TdsTipo.DeColumna(x.Columnas(i), filas, i))
                Next
                r.Columnas(tipos, x.Columnas.Select(Function(c) c.Nombre).ToList())
                For Each f In filas
                    r.Fila(tipos, f)
                Next
                r.Done(tokenDone, TdsRespuesta.DONE_MORE Or cuenta Or errorSentencia, CMD_SELECT, If(cuenta <> 0, x.FilasAfectadas, filas.Count))
            ElseIf cuenta <> 0 OrElse errorSentencia <> 0 Then
                r.Done(tokenDone, TdsRespuesta.DONE_MORE Or cuenta Or errorSentencia, CMD_ESCRITURA, Math.Max(x.FilasAfectadas, 0))
            End If
        Next
    End Sub

    ''' <summary>One or more remote procedure calls: sp_executesql (by name or ProcID 10) or a stored procedure by name.</summary>
    Private Sub Rpc(l As TdsLector, r As TdsRespuesta, catalogo As String)
        Do
            Dim largoNombre = l.U16()
            Dim nombre As String
            If largoNombre = &HFFFF Then
                Dim id = l.U16()
                ' Only ProcID 10 is known. SQL Server also accepts the other well-known IDs, such
                ' as sp_prepare, sp_execute and the cursor procedures, which fail here with error
                ' 50000.
                nombre = If(id = 10, "sp_executesql", "ProcID " & id)
            Else
                nombre = l.Unicode(largoNombre)
            End If
            ' The option flags, such as WITH RECOMPILE or no-metadata, are read and ignored.
            l.U16() ' option flags
            Dim parametros As New List(Of ParametroSql)
            Dim tipos As New List(Of TdsTipo)
            Do While l.Quedan > 0 AndAlso l.Datos(l.Pos) < &H80
                Dim p As New ParametroSql
                p.Nombre = l.BVarchar()
                p.Salida = (l.Byte1() And 1) <> 0
                Dim t = TdsTipo.Lee(l)
                p.Valor = t.LeeValor(l)
                p.TipoSql = t.NombreSql()
                p.Longitud = t.LongitudSql()
                p.Precision = t.Precision
                p.Escala = t.Escala
                parametros.Add(p)
                tipos.Add(t)
            Loop
            Dim ultima = l.Quedan <= 1
            If l.Quedan > 0 Then l.Pos += 1 ' the batch flag before the next call
            Dim hayErrorAntes = r.HayError
            r.HayError = False
            Try
                Dim retorno As Integer
                Dim primero = 0
                If nombre.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase) Then
                    primero = Math.Min(2, parametros.Count)
                    Escribe(r, motor.Ejecuta(sesion, CStr(parametros(0).Valor), parametros.Skip(primero).ToList()), TdsRespuesta.TOKEN_DONEINPROC)
                ElseIf nombre.StartsWith("ProcID ") Then
                    Throw New NotSupportedException("Procedimiento del sistema " & nombre & " no admitido.")
                Else
                    Escribe(r, motor.Procedimiento(sesion, nombre, parametros, retorno), TdsRespuesta.TOKEN_DONEINPROC)
                End If
                r.EstadoRetorno(retorno)
                For i = primero To parametros.Count - 1
                    If parametros(i).Salida Then r.ValorRetorno(i, parametros(i), tipos(i))
                Next
            Catch ex As Exception
                r.Mensaje(ErrorDe(ex))
            End Try
            Dim estado = If(r.HayError, TdsRespuesta.DONE_ERROR, 0)
            r.HayError = r.HayError Or hayErrorAntes
            If ultima Then
                Cambios(r, catalogo)
                r.Done(TdsRespuesta.TOKEN_DONEPROC, estado Or If(sesion.EnTransaccion, TdsRespuesta.DONE_INXACT, 0), 0, 0)
                Exit Do
            End If
            r.Done(TdsRespuesta.TOKEN_DONEPROC, estado Or TdsRespuesta.DONE_MORE, 0, 0)
        Loop
    End Sub

    ''' <summary>Transaction manager request: begin, commit or rollback of the session's transaction.</summary>
    Private Sub Transaccion(l As TdsLector, r As TdsRespuesta)
        Dim orden = l.U16()
        ' Only begin, commit and rollback are handled. Other requests, such as TM_SAVE_XACT, do
        ' nothing and get just the final DONE.
        Select Case orden
            ' The isolation level and transaction name that follow in the request are not read and
            ' have no effect.
            Case 5 ' TM_BEGIN_XACT
                motor.Transaccion(sesion, "BEGIN")
                Empieza(r)
            Case 7, 8 ' TM_COMMIT_XACT, TM_ROLLBACK_XACT
                ' The transaction name is skipped without being checked against the open
                ' transaction.
                l.BVarchar()
                Dim otra = l.Quedan > 0 AndAlso (l.Byte1() And 1) <> 0
                motor.Transaccion(sesion, If(orden = 7, "COMMIT", "ROLLBACK"))
                sesion.EnTransaccion = False
                r.Entorno(If(orden = 7, TdsRespuesta.ENV_COMMIT, TdsRespuesta.ENV_ROLLBACK), {}, BitConverter.GetBytes(descriptor))
                descriptor = 0
                If otra Then
                    motor.Transaccion(sesion, "BEGIN")
                    Empieza(r)
                End If
        End Select
    End Sub

    Private Sub Empieza(r As TdsRespuesta)
        sesion.EnTransaccion = True
        descriptor = Interlocked.Increment(ultimoDescriptor)
        r.Entorno(TdsRespuesta.ENV_BEGIN, BitConverter.GetBytes(descriptor), {})
    End Sub
End Class
