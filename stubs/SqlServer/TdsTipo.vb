' Stand-in for Microsoft SQL Server: the TDS data types, as the client sends them in RPC parameters and as the
' stand-in writes them in COLMETADATA, ROW and RETURNVALUE tokens, with the encoding of their values.

Friend Class TdsTipo
    ''' <summary>
    ''' Maps TDS TYPE_INFO codes to a type object. Lee and LeeValor decode RPC parameter types and
    ''' values from a TdsLector, and NombreSql and LongitudSql describe them. DeColumna, ParaSalida,
    ''' EscribeInfo and EscribeValor choose a wire type for results and OUTPUT parameters and encode
    ''' values into a TdsRespuesta. Values are first converted through Convierte, which yields
    ''' DBNull.Value for NULL or unconvertible values.
    ''' </summary>
    Public Const INTN As Byte = &H26, BITN As Byte = &H68, DECIMALN As Byte = &H6A, NUMERICN As Byte = &H6C
    Public Const FLTN As Byte = &H6D, MONEYN As Byte = &H6E, DATETIMN As Byte = &H6F, GUIDN As Byte = &H24
    Public Const DATEN As Byte = &H28, TIMEN As Byte = &H29, DATETIME2N As Byte = &H2A, DATETIMEOFFSETN As Byte = &H2B
    Public Const BIGVARBIN As Byte = &HA5, BIGVARCHR As Byte = &HA7, BIGBINARY As Byte = &HAD, BIGCHAR As Byte = &HAF
    Public Const NVARCHAR As Byte = &HE7, NCHAR As Byte = &HEF, IMAGEN As Byte = &H22, TEXTN As Byte = &H23, NTEXTN As Byte = &H63
    ''' <summary>Longitud of a (max) type, whose values go as PLP chunks.</summary>
    Public Const MAXIMO As Integer = &HFFFF

    Public Codigo As Byte
    ''' <summary>Bytes: the value size of the fixed and nullable-fixed types, the largest size of the others.</summary>
    Public Longitud As Integer
    Public Precision As Byte
    Public Escala As Byte
    ''' <summary>A fixed-length type (INT4, DATETIME ...): its value has no length before it.</summary>
    Public Fijo As Boolean

    Private Shared ReadOnly Base1900 As New DateTime(1900, 1, 1)
    ''' <summary>Modern_Spanish_CI_AS: LCID 0x0C0A, ignoring case, kana and width; code page 1252.</summary>
    Public Shared ReadOnly Intercalacion As Byte() = {&HA, &HC, &HD0, 0, 0}

    Public Shared Function Ansi() As Encoding
        Return Encoding.GetEncoding(1252)
    End Function

    Public Sub New(codigo As Byte, longitud As Integer, Optional precision As Byte = 0, Optional escala As Byte = 0)
        Me.Codigo = codigo
        Me.Longitud = longitud
        Me.Precision = precision
        Me.Escala = escala
    End Sub

#Region "Reading (RPC parameters)"

    ''' <summary>Reads a TYPE_INFO. The fixed-length types become their nullable kin with Fijo set.</summary>
    Public Shared Function Lee(l As TdsLector) As TdsTipo
        Dim c = l.Byte1()
        Select Case c
            Case &H30 : Return Fija(INTN, 1)
            Case &H34 : Return Fija(INTN, 2)
            Case &H38 : Return Fija(INTN, 4)
            Case &H7F : Return Fija(INTN, 8)
            Case &H32 : Return Fija(BITN, 1)
            Case &H3B : Return Fija(FLTN, 4)
            Case &H3E : Return Fija(FLTN, 8)
            Case &H7A : Return Fija(MONEYN, 4)
            Case &H3C : Return Fija(MONEYN, 8)
            Case &H3A : Return Fija(DATETIMN, 4)
            Case &H3D : Return Fija(DATETIMN, 8)
            Case &H1F : Return Fija(INTN, 0)
            Case INTN, BITN, FLTN, MONEYN, DATETIMN, GUIDN
                Return New TdsTipo(c, l.Byte1())
            Case DECIMALN, NUMERICN
                Dim largo = l.Byte1()
                Dim p = l.Byte1()
                Return New TdsTipo(c, largo, p, l.Byte1())
            Case DATEN
                Return New TdsTipo(c, 3)
            Case TIMEN, DATETIME2N, DATETIMEOFFSETN
                Return New TdsTipo(c, 0, 0, l.Byte1())
            Case BIGVARBIN, BIGBINARY
                Return New TdsTipo(c, l.U16())
            Case BIGVARCHR, BIGCHAR, NVARCHAR, NCHAR
                Dim t As New TdsTipo(c, l.U16())
                l.Pos += 5
                Return t
            Case IMAGEN, TEXTN, NTEXTN
                Dim t As New TdsTipo(c, l.Int4())
                If c <> IMAGEN Then l.Pos += 5
                Return t
        End Select
        ' Any code not listed above, such as xml, sql_variant or table-valued parameters, throws
        ' here, whereas SQL Server accepts those types in RPC parameters.
        Throw New NotSupportedException("Tipo de datos TDS 0x" & Hex(c) & " no admitido.")
    End Function

    Private Shared Function Fija(codigo As Byte, largo As Integer) As TdsTipo
        Dim t As New TdsTipo(codigo, largo)
        t.Fijo = True
        Return t
    End Function

    ''' <summary>Reads a value of this type: DBNull.Value for NULL.</summary>
    Public Function LeeValor(l As TdsLector) As Object
        Dim b As Byte()
        If Fijo Then
            b = l.Bytes(Longitud)
            If Longitud = 0 Then Return DBNull.Value
        ElseIf Codigo = IMAGEN OrElse Codigo = TEXTN OrElse Codigo = NTEXTN Then
            Dim n = l.Int4()
            If n = -1 Then Return DBNull.Value
            b = l.Bytes(n)
        ElseIf Longitud = MAXIMO AndAlso Codigo >= &H80 Then
            Dim total = l.Int8()
            If total = -1 Then Return DBNull.Value
            Dim m As New MemoryStream
            Do
                Dim trozo = l.Int4()
                If trozo = 0 Then Exit Do
                m.Write(l.Datos, l.Pos, trozo)
                l.Pos += trozo
            Loop
            b = m.ToArray()
        ElseIf Codigo >= &H80 Then
            Dim n = l.U16()
            If n = &HFFFF Then Return DBNull.Value
            b = l.Bytes(n)
        Else
            Dim n = l.Byte1()
            If n = 0 Then Return DBNull.Value
            b = l.Bytes(n)
        End If
        Select Case Codigo
            Case INTN
                Select Case b.Length
                    Case 1 : Return b(0)
                    Case 2 : Return BitConverter.ToInt16(b, 0)
                    Case 4 : Return BitConverter.ToInt32(b, 0)
                    Case Else : Return BitConverter.ToInt64(b, 0)
                End Select
            Case BITN : Return b(0) <> 0
            Case FLTN : Return If(b.Length = 4, CObj(BitConverter.ToSingle(b, 0)), BitConverter.ToDouble(b, 0))
            Case MONEYN
                If b.Length = 4 Then Return BitConverter.ToInt32(b, 0) / 10000D
                Return ((CLng(BitConverter.ToInt32(b, 0)) << 32) Or BitConverter.ToUInt32(b, 4)) / 10000D
            Case DATETIMN
                If b.Length = 4 Then Return Base1900.AddDays(BitConverter.ToUInt16(b, 0)).AddMinutes(BitConverter.ToUInt16(b, 2))
                Dim ms = Math.Floor(BitConverter.ToUInt32(b, 4) / 0.3 + 0.5)
                Return Base1900.AddDays(BitConverter.ToInt32(b, 0)).AddMilliseconds(ms)
            Case DECIMALN, NUMERICN
                Dim m(15) As Byte
                Array.Copy(b, 1, m, 0, b.Length - 1)
                If BitConverter.ToInt32(m, 12) = 0 AndAlso Escala <= 28 Then
                    Return New Decimal(BitConverter.ToInt32(m, 0), BitConverter.ToInt32(m, 4), BitConverter.ToInt32(m, 8), b(0) = 0, Escala)
                End If
                Dim d = CDbl(New BigInteger(m.Concat({CByte(0)}).ToArray())) / Math.Pow(10, Escala)
                Return If(b(0) = 0, -d, d)
            Case DATEN : Return Fecha(b, 0)
            Case TIMEN, DATETIME2N, DATETIMEOFFSETN
                Dim h = LargoHora()
                Dim hora = New DateTime(CLng(Math.Round(CDbl(Entero(b, 0, h)) * Math.Pow(10, 7 - Escala))))
                If Codigo = TIMEN Then Return hora
                Dim f = Fecha(b, h).Add(hora.TimeOfDay)
                If Codigo = DATETIMEOFFSETN Then f = f.AddMinutes(BitConverter.ToInt16(b, h + 3))
                Return f
            Case GUIDN : Return New Guid(b).ToString().ToUpper()
            Case NVARCHAR, NCHAR, NTEXTN : Return Encoding.Unicode.GetString(b)
            Case BIGVARCHR, BIGCHAR, TEXTN : Return Ansi().GetString(b)
        End Select
        Return b
    End Function

    Private Function LargoHora() As Integer
        Return If(Escala <= 2, 3, If(Escala <= 4, 4, 5))
    End Function

    Private Shared Function Entero(b As Byte(), desde As Integer, largo As Integer) As Long
        Dim v As Long
        For i = largo - 1 To 0 Step -1
            v = (v << 8) Or b(desde + i)
        Next
        Return v
    End Function

    Private Shared Function Fecha(b As Byte(), desde As Integer) As DateTime
        Return DateTime.MinValue.AddDays(Entero(b, desde, 3))
    End Function

    ''' <summary>The SQL Server type name that ParametroSql.TipoSql carries.</summary>
    Public Function NombreSql() As String
        Select Case Codigo
            Case INTN : Return If(Longitud = 1, "tinyint", If(Longitud = 2, "smallint", If(Longitud = 8, "bigint", "int")))
            Case BITN : Return "bit"
            Case DECIMALN : Return "decimal"
            Case NUMERICN : Return "numeric"
            Case FLTN : Return If(Longitud = 4, "real", "float")
            Case MONEYN : Return If(Longitud = 4, "smallmoney", "money")
            Case DATETIMN : Return If(Longitud = 4, "smalldatetime", "datetime")
            Case DATEN : Return "date"
            Case TIMEN : Return "time"
            Case DATETIME2N : Return "datetime2"
            Case DATETIMEOFFSETN : Return "datetimeoffset"
            Case GUIDN : Return "uniqueidentifier"
            Case BIGVARBIN : Return "varbinary"
            Case BIGBINARY : Return "binary"
            Case BIGVARCHR : Return "varchar"
            Case BIGCHAR : Return "char"
            Case NVARCHAR : Return "nvarchar"
            Case NCHAR : Return "nchar"
            Case IMAGEN : Return "image"
            Case TEXTN : Return "text"
            Case Else : Return "ntext"
        End Select
    End Function

    ''' <summary>The length that ParametroSql.Longitud carries: characters for text types, bytes for binary, -1 for (max).</summary>
    Public Function LongitudSql() As Integer
        If Codigo < &H80 AndAlso Codigo <> IMAGEN AndAlso Codigo <> TEXTN AndAlso Codigo <> NTEXTN Then Return Longitud
        If Longitud = MAXIMO OrElse Codigo = IMAGEN OrElse Codigo = TEXTN OrElse Codigo = NTEXTN Then Return -1
        Return If(Codigo = NVARCHAR OrElse Codigo = NCHAR, Longitud \ 2, Longitud)
    End Function

#End Region

#Region "Writing (results and OUTPUT parameters)"

    ''' <summary>The type to send an OUTPUT parameter back with: the one the client sent, in the form the stand-in writes.</summary>
    Public Function ParaSalida() As TdsTipo
        ' OUTPUT parameters can come back in another type than declared: nchar, ntext, char, text,
        ' binary and image as their variable-length kin, time and datetimeoffset as datetime2(7),
        ' and uniqueidentifier as nvarchar(36). SQL Server returns each OUTPUT parameter in its
        ' declared type.
        Select Case Codigo
            Case NCHAR, NTEXTN : Return New TdsTipo(NVARCHAR, If(Codigo = NTEXTN, MAXIMO, Longitud))
            Case BIGCHAR, TEXTN : Return New TdsTipo(BIGVARCHR, If(Codigo = TEXTN, MAXIMO, Longitud))
            Case BIGBINARY, IMAGEN : Return New TdsTipo(BIGVARBIN, If(Codigo = IMAGEN, MAXIMO, Longitud))
            Case TIMEN, DATETIMEOFFSETN : Return New TdsTipo(DATETIME2N, 0, 0, 7)
            Case GUIDN : Return New TdsTipo(NVARCHAR, 72)
            Case INTN : Return New TdsTipo(INTN, If(Longitud = 0, 4, Longitud))
        End Select
        Return New TdsTipo(Codigo, Longitud, Precision, Escala)
    End Function

    ''' <summary>The type of a result column, from the contract's column and its values.</summary>
    Public Shared Function DeColumna(c As ColumnaSql, filas As List(Of Object()), i As Integer) As TdsTipo
        ' Result column types are guessed from the .NET type of the contract column or of the
        ' first non-null value, falling back to int. When they are not given, decimal precision
        ' and scale and string lengths are derived from the values. SQL Server reports the
        ' columns' declared types instead.
        Dim tipo = c.Tipo
        If tipo Is Nothing OrElse tipo Is GetType(Object) OrElse tipo Is GetType(DBNull) Then
            tipo = GetType(Integer)
            For Each f In filas
                If f(i) IsNot Nothing AndAlso Not TypeOf f(i) Is DBNull Then tipo = f(i).GetType() : Exit For
            Next
        End If
        Select Case tipo
            Case GetType(Integer) : Return New TdsTipo(INTN, 4)
            Case GetType(Long) : Return New TdsTipo(INTN, 8)
            Case GetType(Short) : Return New TdsTipo(INTN, 2)
            Case GetType(Byte) : Return New TdsTipo(INTN, 1)
            Case GetType(Boolean) : Return New TdsTipo(BITN, 1)
            Case GetType(Double) : Return New TdsTipo(FLTN, 8)
            Case GetType(Single) : Return New TdsTipo(FLTN, 4)
            Case GetType(DateTime) : Return New TdsTipo(DATETIMN, 8)
            Case GetType(Decimal)
                Dim p = If(c.Precision > 0, CInt(c.Precision), 18)
                Dim s = If(c.Precision > 0, CInt(c.Escala), 0)
                If c.Precision = 0 Then
                    For Each f In filas
                        Dim v = Convierte(f(i), GetType(Decimal))
                        If Not TypeOf v Is DBNull Then s = Math.Max(s, (Decimal.GetBits(CDec(v))(3) >> 16) And &HFF)
                    Next
                    s = Math.Min(s, 12)
                End If
                For Each f In filas
                    Dim v = Convierte(f(i), GetType(Decimal))
                    If Not TypeOf v Is DBNull Then p = Math.Max(p, BigInteger.Abs(Escalado(CDec(v), s)).ToString().Length)
                Next
                p = Math.Min(Math.Max(p, s), 38)
                Return New TdsTipo(DECIMALN, If(p <= 9, 5, If(p <= 19, 9, If(p <= 28, 13, 17))), CByte(p), CByte(s))
            Case GetType(Byte())
                Dim mayor = 0
                For Each f In filas
                    If TypeOf f(i) Is Byte() Then mayor = Math.Max(mayor, CType(f(i), Byte()).Length)
                Next
                If c.Longitud > 0 AndAlso c.Longitud <= 8000 AndAlso mayor <= c.Longitud Then Return New TdsTipo(BIGVARBIN, c.Longitud)
                Return New TdsTipo(BIGVARBIN, MAXIMO)
            Case Else
                Dim mayor = 0
                For Each f In filas
                    If f(i) IsNot Nothing AndAlso Not TypeOf f(i) Is DBNull Then mayor = Math.Max(mayor, CStr(Convierte(f(i), GetType(String))).Length)
                Next
                If c.Longitud > 0 AndAlso c.Longitud <= 4000 AndAlso mayor <= c.Longitud Then Return New TdsTipo(NVARCHAR, c.Longitud * 2)
                If c.Longitud <= 0 AndAlso mayor <= 4000 Then Return New TdsTipo(NVARCHAR, 8000)
                Return New TdsTipo(NVARCHAR, MAXIMO)
        End Select
    End Function

    ''' <summary>Writes TYPE_INFO.</summary>
    Public Sub EscribeInfo(r As TdsRespuesta)
        r.B(Codigo)
        Select Case Codigo
            Case DECIMALN, NUMERICN
                r.B(CByte(Longitud)) : r.B(Precision) : r.B(Escala)
            Case DATEN
            Case DATETIME2N
                r.B(Escala)
            Case NVARCHAR, BIGVARCHR
                r.U16(Longitud)
                ' Every character column carries the same fixed collation bytes, while SQL Server
                ' sends each column's own collation.
                r.Bytes(Intercalacion)
            Case BIGVARBIN
                r.U16(Longitud)
            Case Else
                r.B(CByte(Longitud))
        End Select
    End Sub

    ''' <summary>The .NET type a value is turned into before it is written.</summary>
    Private Function TipoNet() As Type
        Select Case Codigo
            Case INTN : Return If(Longitud = 1, GetType(Byte), If(Longitud = 2, GetType(Short), If(Longitud = 8, GetType(Long), GetType(Integer))))
            Case BITN : Return GetType(Boolean)
            Case FLTN : Return If(Longitud = 4, GetType(Single), GetType(Double))
            Case MONEYN, DECIMALN, NUMERICN : Return GetType(Decimal)
            Case DATETIMN, DATEN, DATETIME2N : Return GetType(DateTime)
            Case BIGVARBIN : Return GetType(Byte())
            Case Else : Return GetType(String)
        End Select
    End Function

    ''' <summary>Writes one value (converted to this type; NULL when it can't be).</summary>
    Public Sub EscribeValor(r As TdsRespuesta, valor As Object)
        Dim v = Convierte(valor, TipoNet())
        Dim nulo = TypeOf v Is DBNull
        Select Case Codigo
            Case NVARCHAR, BIGVARCHR, BIGVARBIN
                Dim b As Byte() = Nothing
                If Not nulo Then b = If(Codigo = BIGVARBIN, CType(v, Byte()), If(Codigo = NVARCHAR, Encoding.Unicode, Ansi()).GetBytes(CStr(v)))
                If Longitud = MAXIMO Then
                    If nulo Then r.I64(-1) : Return
                    r.I64(b.Length)
                    If b.Length > 0 Then r.I32(b.Length) : r.Bytes(b)
                    r.I32(0)
                Else
                    If nulo Then r.U16(&HFFFF) : Return
                    r.U16(b.Length) : r.Bytes(b)
                End If
                Return
        End Select
        If nulo Then r.B(0) : Return
        Select Case Codigo
            Case INTN
                r.B(CByte(Longitud))
                Select Case Longitud
                    Case 1 : r.B(CByte(v))
                    Case 2 : r.Bytes(BitConverter.GetBytes(CShort(v)))
                    Case 4 : r.I32(CInt(v))
                    Case Else : r.I64(CLng(v))
                End Select
            Case BITN
                r.B(1) : r.B(If(CBool(v), 1, 0))
            Case FLTN
                r.B(CByte(Longitud))
                r.Bytes(If(Longitud = 4, BitConverter.GetBytes(CSng(v)), BitConverter.GetBytes(CDbl(v))))
            Case MONEYN
                Dim m = CLng(Decimal.Round(CDec(v) * 10000D))
                r.B(CByte(Longitud))
                If Longitud = 4 Then
                    r.I32(CInt(m))
                Else
                    r.I32(CInt(m >> 32)) : r.Bytes(BitConverter.GetBytes(CUInt(m And &HFFFFFFFFL)))
                End If
            Case DATETIMN
                Dim f = CDate(v)
                Dim dias = (f.Date - Base1900).Days
                r.B(CByte(Longitud))
                If Longitud = 4 Then
                    r.U16(dias) : r.U16(CInt(Math.Round(f.TimeOfDay.TotalMinutes)))
                Else
                    Dim tics = CLng(f.TimeOfDay.Ticks / TimeSpan.TicksPerMillisecond * 0.3 + 0.5)
                    If tics > 25919999 Then dias += 1 : tics = 0
                    r.I32(dias) : r.I32(CInt(tics))
                End If
            Case DECIMALN, NUMERICN
                Dim x = Escalado(CDec(v), Escala)
                Dim b = BigInteger.Abs(x).ToByteArray()
                r.B(CByte(Longitud))
                r.B(If(x.Sign < 0, 0, 1))
                For k = 0 To Longitud - 2
                    r.B(If(k < b.Length, b(k), CByte(0)))
                Next
            Case DATEN
                r.B(3)
                EscribeEntero(r, (CDate(v).Date - DateTime.MinValue).Days, 3)
            Case DATETIME2N
                Dim f = CDate(v)
                r.B(CByte(LargoHora() + 3))
                EscribeEntero(r, f.TimeOfDay.Ticks \ CLng(Math.Pow(10, 7 - Escala)), LargoHora())
                EscribeEntero(r, (f.Date - DateTime.MinValue).Days, 3)
        End Select
    End Sub

    Private Shared Sub EscribeEntero(r As TdsRespuesta, v As Long, largo As Integer)
        For i = 0 To largo - 1
            r.B(CByte((v >> (8 * i)) And &HFF))
        Next
    End Sub

    ''' <summary>The decimal as an integer of scale s (value times 10^s, rounded).</summary>
    Private Shared Function Escalado(v As Decimal, s As Integer) As BigInteger
        Dim partes = Decimal.GetBits(Decimal.Round(v, Math.Min(s, 28)))
        Dim m(12) As Byte
        For i = 0 To 2
            BitConverter.GetBytes(partes(i)).CopyTo(m, 4 * i)
        Next
        Dim escalaPropia = (partes(3) >> 16) And &HFF
        Dim x = New BigInteger(m) * BigInteger.Pow(10, s - escalaPropia)
        Return If(partes(3) < 0, -x, x)
    End Function

    ''' <summary>Turns a value from the engine into the given .NET type; DBNull.Value when it is NULL or can't be.</summary>
    Public Shared Function Convierte(v As Object, destino As Type) As Object
        If v Is Nothing OrElse TypeOf v Is DBNull Then Return DBNull.Value
        If v.GetType() Is destino Then Return v
        Try
            If destino Is GetType(String) Then
                If TypeOf v Is DateTime Then Return CDate(v).ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture)
                If TypeOf v Is Byte() Then Return Encoding.Unicode.GetString(CType(v, Byte()))
                Return Convert.ToString(v, CultureInfo.InvariantCulture)
            End If
            If destino Is GetType(Byte()) Then
                If TypeOf v Is String Then Return Encoding.Unicode.GetBytes(CStr(v))
                Return DBNull.Value
            End If
            If destino Is GetType(DateTime) Then
                If TypeOf v Is String Then Return DateTime.Parse(CStr(v), CultureInfo.InvariantCulture)
                If TypeOf v Is Double OrElse TypeOf v Is Decimal Then Return Base1900.AddDays(Convert.ToDouble(v))
            End If
            If TypeOf v Is String Then v = Decimal.Parse(CStr(v).Trim(), NumberStyles.Float, CultureInfo.InvariantCulture)
            If destino Is GetType(Decimal) AndAlso (TypeOf v Is Double OrElse TypeOf v Is Single) Then Return CDec(CDbl(v))
            Return Convert.ChangeType(v, destino, CultureInfo.InvariantCulture)
        Catch ex As Exception When TypeOf ex Is FormatException OrElse TypeOf ex Is InvalidCastException OrElse TypeOf ex Is OverflowException
            Return DBNull.Value
        End Try
    End Function

#End Region
End Class
