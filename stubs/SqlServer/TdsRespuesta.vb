' Stand-in for Microsoft SQL Server: the answer to one request, written as TDS tokens and sent as packets of
' type 4 (tabular result).

Friend Class TdsRespuesta
    ''' <summary>
    ''' Collects one response as TDS tokens in a memory buffer, patching each length-prefixed
    ''' token's USHORT length once its body is written. Envia then splits the buffer into packets on
    ''' the network stream. HayError records whether Mensaje wrote an error-severity token.
    ''' </summary>
    Public Const DONE_FINAL As Integer = 0, DONE_MORE As Integer = 1, DONE_ERROR As Integer = 2, DONE_INXACT As Integer = 4
    Public Const DONE_COUNT As Integer = &H10, DONE_ATTN As Integer = &H20
    Public Const TOKEN_DONE As Byte = &HFD, TOKEN_DONEPROC As Byte = &HFE, TOKEN_DONEINPROC As Byte = &HFF
    Public Const ENV_BASE As Byte = 1, ENV_IDIOMA As Byte = 2, ENV_PAQUETE As Byte = 4, ENV_INTERCALACION As Byte = 7
    Public Const ENV_BEGIN As Byte = 8, ENV_COMMIT As Byte = 9, ENV_ROLLBACK As Byte = 10, ENV_RESET As Byte = 18

    Private ReadOnly m As New MemoryStream
    ''' <summary>An error (severity above 10) has been written.</summary>
    Public HayError As Boolean

    Public Sub B(v As Byte)
        m.WriteByte(v)
    End Sub

    Public Sub U16(v As Integer)
        m.WriteByte(CByte(v And &HFF))
        m.WriteByte(CByte((v >> 8) And &HFF))
    End Sub

    Public Sub I32(v As Integer)
        m.Write(BitConverter.GetBytes(v), 0, 4)
    End Sub

    Public Sub I64(v As Long)
        m.Write(BitConverter.GetBytes(v), 0, 8)
    End Sub

    Public Sub Bytes(b As Byte())
        m.Write(b, 0, b.Length)
    End Sub

    Public Sub BVarchar(s As String)
        If s.Length > 255 Then s = s.Substring(0, 255)
        B(CByte(s.Length))
        Bytes(Encoding.Unicode.GetBytes(s))
    End Sub

    Public Sub UsVarchar(s As String)
        If s.Length > 65535 Then s = s.Substring(0, 65535)
        U16(s.Length)
        Bytes(Encoding.Unicode.GetBytes(s))
    End Sub

    ''' <summary>Starts a token whose body is preceded by its USHORT length; CierraLargo writes that length.</summary>
    Private Function AbreLargo(token As Byte) As Long
        B(token)
        U16(0)
        Return m.Position
    End Function

    Private Sub CierraLargo(inicio As Long)
        Dim fin = m.Position
        m.Position = inicio - 2
        U16(CInt(fin - inicio))
        m.Position = fin
    End Sub

    ''' <summary>ENVCHANGE with text values (database, language, packet size).</summary>
    Public Sub Entorno(tipo As Byte, nuevo As String, anterior As String)
        Dim p = AbreLargo(&HE3)
        B(tipo)
        BVarchar(nuevo)
        BVarchar(anterior)
        CierraLargo(p)
    End Sub

    ''' <summary>ENVCHANGE with binary values (collation, transaction descriptor, reset acknowledgement).</summary>
    Public Sub Entorno(tipo As Byte, nuevo As Byte(), anterior As Byte())
        Dim p = AbreLargo(&HE3)
        B(tipo)
        B(CByte(nuevo.Length)) : Bytes(nuevo)
        B(CByte(anterior.Length)) : Bytes(anterior)
        CierraLargo(p)
    End Sub

    Public Sub LoginAck(version As UInteger, programa As String, v1 As Byte, v2 As Byte, compilacion As Integer)
        Dim p = AbreLargo(&HAD)
        B(1)
        B(CByte(version >> 24)) : B(CByte((version >> 16) And &HFF)) : B(CByte((version >> 8) And &HFF)) : B(CByte(version And &HFF))
        BVarchar(programa)
        B(v1) : B(v2) : B(CByte(compilacion >> 8)) : B(CByte(compilacion And &HFF))
        CierraLargo(p)
    End Sub

    ''' <summary>ERROR (severity above 10) or INFO token.</summary>
    Public Sub Mensaje(e As ErrorSql)
        Dim esError = e.Severidad > 10
        If esError Then HayError = True
        Dim p = AbreLargo(If(esError, CByte(&HAA), CByte(&HAB)))
        I32(e.Numero)
        B(e.Estado)
        B(e.Severidad)
        UsVarchar(If(e.Texto, ""))
        BVarchar(Environment.MachineName)
        BVarchar(If(e.Procedimiento, ""))
        I32(e.Linea)
        CierraLargo(p)
    End Sub

    Public Sub Done(token As Byte, estado As Integer, comando As Integer, filas As Long)
        B(token)
        U16(estado)
        U16(comando)
        I64(filas)
    End Sub

    Public Sub Columnas(tipos As List(Of TdsTipo), nombres As List(Of String))
        ' Every column goes out with user type 0 and flags 1 (nullable only), whatever the data,
        ' whereas SQL Server sends each column's real nullability and other flags.
        B(&H81)
        U16(tipos.Count)
        For i = 0 To tipos.Count - 1
            I32(0)          ' user type
            U16(1)          ' nullable
            tipos(i).EscribeInfo(Me)
            BVarchar(If(nombres(i), ""))
        Next
    End Sub

    Public Sub Fila(tipos As List(Of TdsTipo), valores As Object())
        B(&HD1)
        For i = 0 To tipos.Count - 1
            tipos(i).EscribeValor(Me, If(i < valores.Length, valores(i), Nothing))
        Next
    End Sub

    Public Sub EstadoRetorno(valor As Integer)
        B(&H79)
        I32(valor)
    End Sub

    Public Sub ValorRetorno(ordinal As Integer, p As ParametroSql, tipo As TdsTipo)
        B(&HAC)
        U16(ordinal)
        BVarchar(If(p.Nombre, ""))
        B(1)
        I32(0)
        U16(1)
        Dim t = tipo.ParaSalida()
        t.EscribeInfo(Me)
        t.EscribeValor(Me, p.Valor)
    End Sub

    ''' <summary>Sends what was written as packets of at most tamPaquete bytes, the last one marked end of message.</summary>
    Public Sub Envia(red As Stream, tamPaquete As Integer, Optional tipoPaquete As Byte = 4)
        Dim datos = m.ToArray()
        Dim cuerpo = tamPaquete - 8
        Dim salida As New MemoryStream
        Dim desde = 0
        Dim numero = 1
        Do
            Dim n = Math.Min(cuerpo, datos.Length - desde)
            Dim ultimo = desde + n >= datos.Length
            salida.WriteByte(tipoPaquete)
            salida.WriteByte(If(ultimo, CByte(1), CByte(0)))
            salida.WriteByte(CByte((n + 8) >> 8)) : salida.WriteByte(CByte((n + 8) And &HFF))
            ' The SPID field is always 0 here, while SQL Server puts the session's process ID in
            ' this header field.
            salida.WriteByte(0) : salida.WriteByte(0)
            salida.WriteByte(CByte(numero And &HFF)) : salida.WriteByte(0)
            salida.Write(datos, desde, n)
            desde += n
            numero += 1
            If ultimo Then Exit Do
        Loop
        salida.Position = 0
        salida.CopyTo(red)
        red.Flush()
    End Sub
End Class
