' Stand-in for SQL Server's engine: the T-SQL data types, the conversions between them, the
' Modern_Spanish_CI_AI comparison and LIKE, as the engine keeps values in SQLite.

Partial Public Class Motor

    ''' <summary>A T-SQL data type: its base name in lower case, length in characters (-1 = max), precision and scale.</summary>
    Friend Class TipoT
        Public Nombre As String
        Public Longitud As Integer
        Public Precision As Integer
        Public Escala As Integer

        Public Sub New(nombre As String, Optional longitud As Integer = 0, Optional precision As Integer = 0, Optional escala As Integer = 0)
            Me.Nombre = nombre : Me.Longitud = longitud : Me.Precision = precision : Me.Escala = escala
        End Sub

        Public ReadOnly Property EsTexto As Boolean
            Get
                Select Case Nombre
                    Case "char", "varchar", "nchar", "nvarchar", "text", "ntext", "sysname", "uniqueidentifier" : Return True
                End Select
                Return False
            End Get
        End Property
        Public ReadOnly Property EsUnicode As Boolean
            Get
                Return Nombre = "nchar" OrElse Nombre = "nvarchar" OrElse Nombre = "ntext" OrElse Nombre = "sysname"
            End Get
        End Property
        Public ReadOnly Property EsEntero As Boolean
            Get
                Select Case Nombre
                    Case "int", "smallint", "tinyint", "bigint", "bit" : Return True
                End Select
                Return False
            End Get
        End Property
        Public ReadOnly Property EsDecimal As Boolean
            Get
                Return Nombre = "decimal" OrElse Nombre = "numeric" OrElse Nombre = "money" OrElse Nombre = "smallmoney"
            End Get
        End Property
        Public ReadOnly Property EsFlotante As Boolean
            Get
                Return Nombre = "float" OrElse Nombre = "real"
            End Get
        End Property
        Public ReadOnly Property EsNumero As Boolean
            Get
                Return EsEntero OrElse EsDecimal OrElse EsFlotante
            End Get
        End Property
        Public ReadOnly Property EsFecha As Boolean
            Get
                Select Case Nombre
                    Case "datetime", "smalldatetime", "date", "datetime2", "time" : Return True
                End Select
                Return False
            End Get
        End Property
        Public ReadOnly Property EsBinario As Boolean
            Get
                Return Nombre = "image" OrElse Nombre = "varbinary" OrElse Nombre = "binary" OrElse Nombre = "timestamp"
            End Get
        End Property

        ''' <summary>The type as T-SQL writes it, e.g. CHAR(10), DECIMAL(19,6).</summary>
        Public Overrides Function ToString() As String
            Select Case Nombre
                Case "char", "varchar", "nchar", "nvarchar", "varbinary", "binary"
                    Return Nombre & "(" & If(Longitud < 0, "max", Longitud.ToString()) & ")"
                Case "decimal", "numeric"
                    Return Nombre & "(" & Precision & "," & Escala & ")"
            End Select
            Return Nombre
        End Function

        ''' <summary>The type SQL Server's data type precedence gives to two operands.</summary>
        Public Shared Function Mayor(a As TipoT, b As TipoT) As TipoT
            If a Is Nothing Then Return b
            If b Is Nothing Then Return a
            Return If(Precedencia(b) > Precedencia(a), b, a)
        End Function

        Public Shared Function Precedencia(t As TipoT) As Integer
            ' timestamp has no case here and so ranks 0, below binary, whereas SQL Server's
            ' precedence puts it below image and above uniqueidentifier; sql_variant, xml and
            ' datetimeoffset, which SQL Server ranks above datetime2, are missing too.
            Select Case t.Nombre
                Case "datetime2" : Return 30
                Case "datetime" : Return 29
                Case "smalldatetime" : Return 28
                Case "date" : Return 27
                Case "time" : Return 26
                Case "float" : Return 25
                Case "real" : Return 24
                Case "decimal", "numeric" : Return 23
                Case "money" : Return 22
                Case "smallmoney" : Return 21
                Case "bigint" : Return 20
                Case "int" : Return 19
                Case "smallint" : Return 18
                Case "tinyint" : Return 17
                Case "bit" : Return 16
                Case "ntext" : Return 15
                Case "text" : Return 14
                Case "image" : Return 13
                Case "uniqueidentifier" : Return 11
                Case "nvarchar", "sysname" : Return 10
                Case "nchar" : Return 9
                Case "varchar" : Return 8
                Case "char" : Return 7
                Case "varbinary" : Return 6
                Case "binary" : Return 5
            End Select
            Return 0
        End Function

        ''' <summary>The storage class in SQLite: TEXT (with the engine's collation), INTEGER, REAL or BLOB.</summary>
        Public Function TipoSqlite() As String
            If EsTexto Then Return "TEXT COLLATE TSQL"
            If EsEntero Then Return "INTEGER"
            If EsNumero Then Return "REAL"
            If EsFecha Then Return "TEXT"
            If EsBinario Then Return "BLOB"
            Return ""
        End Function

        ''' <summary>The .NET type a client reads for this type.</summary>
        Public Function TipoNet() As Type
            Select Case Nombre
                Case "int" : Return GetType(Integer)
                Case "smallint" : Return GetType(Short)
                Case "tinyint" : Return GetType(Byte)
                Case "bigint" : Return GetType(Long)
                Case "bit" : Return GetType(Boolean)
                Case "decimal", "numeric", "money", "smallmoney" : Return GetType(Decimal)
                Case "float", "real" : Return GetType(Double)
                Case "datetime", "smalldatetime", "date", "datetime2", "time" : Return GetType(DateTime)
                Case "image", "varbinary", "binary", "timestamp" : Return GetType(Byte())
            End Select
            Return GetType(String)
        End Function

        ''' <summary>The type's id in SYSCOLUMNS.XTYPE / TYPE_NAME.</summary>
        Public Function XType() As Integer
            Select Case Nombre
                Case "image" : Return 34
                Case "text" : Return 35
                Case "uniqueidentifier" : Return 36
                Case "date" : Return 40
                Case "time" : Return 41
                Case "datetime2" : Return 42
                Case "tinyint" : Return 48
                Case "smallint" : Return 52
                Case "int" : Return 56
                Case "smalldatetime" : Return 58
                Case "real" : Return 59
                Case "money" : Return 60
                Case "datetime" : Return 61
                Case "float" : Return 62
                Case "ntext" : Return 99
                Case "bit" : Return 104
                Case "decimal" : Return 106
                Case "numeric" : Return 108
                Case "smallmoney" : Return 122
                Case "bigint" : Return 127
                Case "varbinary" : Return 165
                Case "varchar" : Return 167
                Case "binary" : Return 173
                Case "char" : Return 175
                Case "timestamp" : Return 189
                Case "nvarchar" : Return 231
                Case "nchar" : Return 239
                Case "sysname" : Return 231
            End Select
            Return 0
        End Function

        ''' <summary>Bytes the type takes, as SYSCOLUMNS.LENGTH gives it.</summary>
        Public Function Bytes() As Integer
            Select Case Nombre
                Case "char", "varchar", "binary", "varbinary" : Return If(Longitud < 0, -1, Longitud)
                Case "nchar", "nvarchar" : Return If(Longitud < 0, -1, Longitud * 2)
                Case "sysname" : Return 256
                Case "image", "text", "ntext" : Return 16
                Case "int", "real", "smalldatetime", "smallmoney" : Return 4
                Case "smallint" : Return 2
                Case "tinyint", "bit" : Return 1
                Case "bigint", "float", "datetime", "money", "timestamp" : Return 8
                Case "date" : Return 3
                Case "time" : Return 5
                Case "datetime2" : Return 8
                Case "uniqueidentifier" : Return 16
                Case "decimal", "numeric"
                    If Precision <= 9 Then Return 5
                    If Precision <= 19 Then Return 9
                    If Precision <= 28 Then Return 13
                    Return 17
            End Select
            Return 0
        End Function

        Public Shared Function DesdeXType(x As Integer) As String
            ' sysname is not in the list, so TYPE_NAME(256) gives NULL in this stub, whereas SQL
            ' Server gives sysname; 231 comes back as nvarchar, as in SQL Server.
            For Each n In {"image", "text", "uniqueidentifier", "date", "time", "datetime2", "tinyint", "smallint", "int", "smalldatetime", "real", "money", "datetime", "float", "ntext", "bit", "decimal", "numeric", "smallmoney", "bigint", "varbinary", "varchar", "binary", "char", "timestamp", "nvarchar", "nchar"}
                If New TipoT(n).XType() = x Then Return n
            Next
            Return Nothing
        End Function

        Public Shared ReadOnly Entero As New TipoT("int")
        Public Shared ReadOnly Flotante As New TipoT("float")
        Public Shared ReadOnly Fecha As New TipoT("datetime")
        Public Shared ReadOnly Cadena As New TipoT("varchar", 8000)
    End Class

    ''' <summary>The type named by a T-SQL name and its arguments; Nothing when the name is no type of SQL Server.</summary>
    Friend Shared Function TipoDeNombre(nombre As String, args As IList(Of String)) As TipoT
        Dim n = nombre.ToLowerInvariant()
        Dim a0 As Integer = -2, a1 As Integer = 0
        If args IsNot Nothing AndAlso args.Count > 0 Then
            If String.Equals(args(0), "max", StringComparison.OrdinalIgnoreCase) Then a0 = -1 Else Integer.TryParse(args(0), a0)
            If args.Count > 1 Then Integer.TryParse(args(1), a1)
        End If
        Select Case n
            Case "char", "varchar", "nchar", "nvarchar", "binary", "varbinary"
                Return New TipoT(n, If(a0 = -2, 1, a0))
            Case "decimal", "numeric"
                Return New TipoT(n, 0, If(a0 = -2, 18, a0), a1)
            Case "money" : Return New TipoT("money", 0, 19, 4)
            Case "smallmoney" : Return New TipoT("smallmoney", 0, 10, 4)
            Case "integer" : Return New TipoT("int")
            ' Arguments are dropped for these names, so FLOAT(24) stays float here, whereas SQL
            ' Server makes float(1) to float(24) a real.
            Case "int", "smallint", "tinyint", "bigint", "bit", "float", "real", "datetime", "smalldatetime", "date", "time",
                 "datetime2", "image", "text", "ntext", "uniqueidentifier", "timestamp"
                Return New TipoT(n)
            ' The Jet type names of the first upgrade steps, sent as they were written for Access.
            Case "double" : Return New TipoT("float")
            Case "long" : Return New TipoT("int")
            Case "memo" : Return New TipoT("text")
            Case "oleobject" : Return New TipoT("image")
            Case "sysname" : Return New TipoT("nvarchar", 128)
        End Select
        ' datetimeoffset, xml, sql_variant, hierarchyid, geometry and geography are SQL Server
        ' types but give Nothing here.
        Return Nothing
    End Function

    Friend Shared ReadOnly Inv As CultureInfo = CultureInfo.InvariantCulture

#Region "Fechas"
    ''' <summary>How a date is kept in SQLite: sortable text.</summary>
    Friend Shared Function FechaTexto(d As DateTime) As String
        Return d.ToString("yyyy-MM-dd HH:mm:ss.fff", Inv)
    End Function

    Friend Shared ReadOnly Base1900 As New DateTime(1900, 1, 1)

    Private Shared ReadOnly Meses As String() = {"ene", "feb", "mar", "abr", "may", "jun", "jul", "ago", "sep", "oct", "nov", "dic"}
    Private Shared ReadOnly MesesEn As String() = {"jan", "feb", "mar", "apr", "may", "jun", "jul", "aug", "sep", "oct", "nov", "dec"}

    ''' <summary>Reads a date written as SQL Server reads it with the Spanish language (day, month, year).</summary>
    Friend Shared Function LeeFecha(s As String, ByRef d As DateTime) As Boolean
        Dim t = s.Trim()
        If t = "" Then d = Base1900 : Return True
        ' The engine's own form.
        If t.Length >= 10 AndAlso t(4) = "-"c AndAlso t(7) = "-"c AndAlso Char.IsDigit(t(0)) Then
            Dim fmts = {"yyyy-MM-dd HH:mm:ss.fff", "yyyy-MM-dd HH:mm:ss", "yyyy-MM-dd", "yyyy-MM-ddTHH:mm:ss", "yyyy-MM-ddTHH:mm:ss.fff", "yyyy-MM-dd HH:mm", "yyyy-MM-dd HH:mm:ss.FFFFFFF", "yyyy-MM-ddTHH:mm:ss.FFFFFFF"}
            If DateTime.TryParseExact(t, fmts, Inv, DateTimeStyles.None, d) Then Return True
        End If
        Dim fecha As String = t, hora As String = ""
        Dim sp = t.IndexOf(" "c)
        If sp > 0 Then fecha = t.Substring(0, sp) : hora = t.Substring(sp + 1).Trim()
        If fecha.Contains(":") Then hora = t : fecha = ""
        Dim dia = 1, mes = 1, anio = 1900
        If fecha <> "" Then
            Dim partes = fecha.Split("/"c, "-"c, "."c)
            If partes.Length = 3 Then
                Dim a, b, c As Integer
                If Not Integer.TryParse(partes(0), a) OrElse Not Integer.TryParse(partes(1), b) OrElse Not Integer.TryParse(partes(2), c) Then
                    Return LeeFechaTexto(t, d)
                End If
                If partes(0).Length = 4 Then
                    anio = a : mes = b : dia = c
                Else
                    dia = a : mes = b : anio = c
                    If partes(2).Length <= 2 Then anio = If(c < 50, 2000 + c, 1900 + c)
                End If
            ElseIf partes.Length = 1 AndAlso fecha.Length = 8 AndAlso fecha.All(AddressOf Char.IsDigit) Then
                anio = CInt(fecha.Substring(0, 4)) : mes = CInt(fecha.Substring(4, 2)) : dia = CInt(fecha.Substring(6, 2))
            ElseIf partes.Length = 1 AndAlso fecha.Length = 6 AndAlso fecha.All(AddressOf Char.IsDigit) Then
                ' A six-digit yymmdd always lands in 2000 to 2099 here, so '990101' reads as
                ' 2099-01-01, whereas SQL Server applies its two-digit year cutoff (2049 by
                ' default) and reads 1999-01-01.
                anio = 2000 + CInt(fecha.Substring(0, 2)) : mes = CInt(fecha.Substring(2, 2)) : dia = CInt(fecha.Substring(4, 2))
            Else
                Return LeeFechaTexto(t, d)
            End If
        End If
        Dim h = 0, mi = 0, se = 0, ms = 0
        If hora <> "" Then
            Dim pm = False, am = False
            Dim hu = hora.ToUpperInvariant()
            If hu.EndsWith("PM") OrElse hu.EndsWith("P.M.") Then pm = True
            If hu.EndsWith("AM") OrElse hu.EndsWith("A.M.") Then am = True
            hora = hu.Replace("P.M.", "").Replace("A.M.", "").Replace("PM", "").Replace("AM", "").Trim()
            Dim hp = hora.Split(":"c)
            If hp.Length < 2 OrElse hp.Length > 3 Then Return False
            If Not Integer.TryParse(hp(0), h) OrElse Not Integer.TryParse(hp(1), mi) Then Return False
            If hp.Length = 3 Then
                Dim sx = hp(2), frac = ""
                Dim pp = sx.IndexOfAny({"."c, ","c})
                If pp >= 0 Then frac = sx.Substring(pp + 1) : sx = sx.Substring(0, pp)
                If Not Integer.TryParse(sx, se) Then Return False
                If frac <> "" Then ms = CInt(Math.Round(Double.Parse("0." & frac, Inv) * 1000))
                If ms >= 1000 Then ms = 999
            End If
            If pm AndAlso h < 12 Then h += 12
            If am AndAlso h = 12 Then h = 0
        End If
        Try
            d = New DateTime(anio, mes, dia, h, mi, se, ms)
            Return True
        Catch ex As ArgumentOutOfRangeException
            Throw New ErrorTsql(242, "La conversión del tipo de datos varchar en datetime produjo un valor fuera de intervalo.")
        End Try
    End Function

    Private Shared Function LeeFechaTexto(t As String, ByRef d As DateTime) As Boolean
        ' "ene  1 2020 12:00AM" and "1 ene 2020": the forms CONVERT gives back.
        Dim p = t.ToLowerInvariant().Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
        If p.Length < 3 Then Return False
        Dim mes = -1, dia = 0, anio = 0
        For i = 0 To 11
            If p(0).StartsWith(Meses(i)) OrElse p(0).StartsWith(MesesEn(i)) Then mes = i + 1 : Integer.TryParse(p(1), dia) : Integer.TryParse(p(2), anio)
            If mes < 0 AndAlso (p(1).StartsWith(Meses(i)) OrElse p(1).StartsWith(MesesEn(i))) Then mes = i + 1 : Integer.TryParse(p(0), dia) : Integer.TryParse(p(2), anio)
        Next
        If mes < 0 OrElse dia = 0 OrElse anio = 0 Then Return False
        Dim resto = If(p.Length > 3, String.Join(" ", p.Skip(3)), "")
        Dim h As DateTime
        If resto <> "" Then
            If Not LeeFecha(resto, h) Then Return False
        Else
            h = Base1900
        End If
        d = New DateTime(anio, mes, dia).Add(h.TimeOfDay)
        Return True
    End Function
#End Region

#Region "Conversiones"
    ''' <summary>A value read from SQLite or given by a client, as a .NET value of the T-SQL type t (DBNull for NULL).</summary>
    Friend Shared Function Convierte(v As Object, t As TipoT) As Object
        If v Is Nothing OrElse v Is DBNull.Value Then Return DBNull.Value
        If t Is Nothing Then
            If TypeOf v Is Boolean Then Return If(CBool(v), 1, 0)
            Return v
        End If
        Select Case t.Nombre
            Case "char", "varchar", "nchar", "nvarchar", "text", "ntext", "sysname", "uniqueidentifier"
                Dim s = ATexto(v)
                If (t.Nombre = "char" OrElse t.Nombre = "nchar") AndAlso t.Longitud > 0 Then
                    If s.Length < t.Longitud Then s = s.PadRight(t.Longitud)
                End If
                Return s
            Case "int"
                Dim l = AEntero(v, t)
                If l < Integer.MinValue OrElse l > Integer.MaxValue Then Throw Desborda(t)
                Return CInt(l)
            Case "smallint"
                Dim l = AEntero(v, t)
                If l < Short.MinValue OrElse l > Short.MaxValue Then Throw Desborda(t)
                Return CShort(l)
            Case "tinyint"
                Dim l = AEntero(v, t)
                If l < Byte.MinValue OrElse l > Byte.MaxValue Then Throw Desborda(t)
                Return CByte(l)
            Case "bigint" : Return AEntero(v, t)
            Case "bit" : Return AEntero(v, t) <> 0
            Case "decimal", "numeric", "money", "smallmoney"
                Return Math.Round(ADecimal(v, t), Math.Min(Math.Max(t.Escala, 0), 28), MidpointRounding.AwayFromZero)
            Case "float", "real" : Return ADoble(v, t)
            Case "datetime", "smalldatetime", "date", "datetime2", "time"
                ' Milliseconds are kept as given, whereas SQL Server's datetime rounds them to
                ' .000, .003 or .007; so 10:00:00.001 stays .001 here but becomes .000 there.
                Dim d = AFecha(v)
                If t.Nombre = "date" Then d = d.Date
                If t.Nombre = "smalldatetime" Then d = New DateTime(d.Year, d.Month, d.Day, d.Hour, d.Minute, 0).AddMinutes(If(d.Second >= 30, 1, 0))
                Return d
            Case "image", "varbinary", "binary", "timestamp"
                If TypeOf v Is Byte() Then Return v
                ' Every string is encoded in code page 1252, nvarchar included, whereas SQL Server
                ' turns an nvarchar value into its UTF-16 little-endian bytes.
                If TypeOf v Is String Then Return Encoding.GetEncoding(1252).GetBytes(CStr(v))
                If TypeOf v Is Long OrElse TypeOf v Is Integer Then
                    ' A Long is first narrowed to Integer, so a bigint gives four bytes here, and
                    ' one outside the Int32 range throws, whereas SQL Server gives eight bytes for
                    ' a bigint, e.g. 0x0000000000000001 for 1.
                    Dim b = BitConverter.GetBytes(CInt(v)) : Array.Reverse(b) : Return b
                End If
                Return v
        End Select
        Return v
    End Function

    Private Shared Function Desborda(t As TipoT) As ErrorTsql
        Return New ErrorTsql(8115, "Error de desbordamiento aritmético al convertir expression al tipo de datos " & t.Nombre & ".")
    End Function

    ''' <summary>A .NET value in the form SQLite keeps it for type t (t may be Nothing: keep the value's own kind).</summary>
    Friend Shared Function AlmacenT(v As Object, t As TipoT) As Object
        If v Is Nothing OrElse v Is DBNull.Value Then Return DBNull.Value
        If t IsNot Nothing Then v = Convierte(v, t)
        If TypeOf v Is DateTime Then Return FechaTexto(CDate(v))
        If TypeOf v Is Decimal Then Return CDbl(v)
        If TypeOf v Is Boolean Then Return If(CBool(v), 1L, 0L)
        If TypeOf v Is Integer OrElse TypeOf v Is Short OrElse TypeOf v Is Byte Then Return CLng(v)
        If TypeOf v Is Single Then Return CDbl(v)
        Return v
    End Function

    Friend Shared Function ATexto(v As Object) As String
        If TypeOf v Is String Then Return CStr(v)
        If TypeOf v Is Double OrElse TypeOf v Is Single Then
            Dim d = CDbl(v)
            If d = Math.Floor(d) AndAlso Math.Abs(d) < 1.0E+15 Then Return d.ToString("0", Inv)
            Return d.ToString("0.###############", Inv)
        End If
        If TypeOf v Is Decimal Then Return CDec(v).ToString(Inv)
        If TypeOf v Is DateTime Then Return FechaEstilo(CDate(v), 0)
        If TypeOf v Is Byte() Then Return Encoding.GetEncoding(1252).GetString(CType(v, Byte()))
        If TypeOf v Is Boolean Then Return If(CBool(v), "1", "0")
        Return Convert.ToString(v, Inv)
    End Function

    Private Shared Function TextoNumero(s As String) As String
        Return s.Trim().Replace(" ", "")
    End Function

    Friend Shared Function AEntero(v As Object, Optional t As TipoT = Nothing) As Long
        If TypeOf v Is Long OrElse TypeOf v Is Integer OrElse TypeOf v Is Short OrElse TypeOf v Is Byte Then Return CLng(v)
        If TypeOf v Is Boolean Then Return If(CBool(v), 1, 0)
        If TypeOf v Is Double OrElse TypeOf v Is Single Then Return CLng(Math.Truncate(CDbl(v)))
        If TypeOf v Is Decimal Then Return CLng(Math.Truncate(CDec(v)))
        If TypeOf v Is DateTime Then Return CLng(Math.Floor((CDate(v) - Base1900).TotalDays + 0.5 / 86400000))
        If TypeOf v Is String Then
            Dim s = TextoNumero(CStr(v))
            If s = "" Then Return 0
            Dim r As Long
            If Long.TryParse(s, NumberStyles.AllowLeadingSign, Inv, r) Then Return r
            Dim d As Double
            If t IsNot Nothing AndAlso Not t.EsEntero AndAlso Double.TryParse(s, NumberStyles.Float, Inv, d) Then Return CLng(Math.Truncate(d))
            Throw New ErrorTsql(245, "Error de conversión al convertir el valor varchar '" & CStr(v) & "' al tipo de datos " & If(t Is Nothing, "int", t.Nombre) & ".")
        End If
        If TypeOf v Is Byte() Then
            Dim b = CType(v, Byte()), r As Long = 0
            For Each x In b : r = r * 256 + x : Next
            Return r
        End If
        Return CLng(v)
    End Function

    Friend Shared Function ADecimal(v As Object, Optional t As TipoT = Nothing) As Decimal
        If TypeOf v Is Decimal Then Return CDec(v)
        If TypeOf v Is Double OrElse TypeOf v Is Single Then
            Dim d = CDbl(v)
            If Double.IsNaN(d) OrElse Double.IsInfinity(d) Then Return 0D
            Return CDec(d)
        End If
        If TypeOf v Is Long OrElse TypeOf v Is Integer OrElse TypeOf v Is Short OrElse TypeOf v Is Byte Then Return CDec(v)
        If TypeOf v Is Boolean Then Return If(CBool(v), 1D, 0D)
        If TypeOf v Is String Then
            Dim s = TextoNumero(CStr(v))
            Dim r As Decimal
            If Decimal.TryParse(s, NumberStyles.Float, Inv, r) Then Return r
            If s = "" AndAlso t IsNot Nothing AndAlso (t.Nombre = "money" OrElse t.Nombre = "smallmoney") Then Return 0D
            Throw New ErrorTsql(8114, "Error al convertir el tipo de datos varchar a numeric.")
        End If
        If TypeOf v Is DateTime Then Return CDec((CDate(v) - Base1900).TotalDays)
        Return CDec(v)
    End Function

    Friend Shared Function ADoble(v As Object, Optional t As TipoT = Nothing) As Double
        If TypeOf v Is Double Then Return CDbl(v)
        If TypeOf v Is String Then
            Dim s = TextoNumero(CStr(v))
            Dim r As Double
            If s = "" Then Return 0
            If Double.TryParse(s, NumberStyles.Float, Inv, r) Then Return r
            Throw New ErrorTsql(8114, "Error al convertir el tipo de datos varchar a float.")
        End If
        If TypeOf v Is DateTime Then Return (CDate(v) - Base1900).TotalDays
        If TypeOf v Is Boolean Then Return If(CBool(v), 1, 0)
        Return Convert.ToDouble(v, Inv)
    End Function

    Friend Shared Function AFecha(v As Object) As DateTime
        If TypeOf v Is DateTime Then Return CDate(v)
        If TypeOf v Is String Then
            Dim d As DateTime
            If LeeFecha(CStr(v), d) Then Return d
            Throw New ErrorTsql(241, "Error de conversión al convertir la fecha y/u hora a partir de una cadena de caracteres.")
        End If
        If TypeOf v Is Long OrElse TypeOf v Is Integer OrElse TypeOf v Is Short OrElse TypeOf v Is Byte Then Return Base1900.AddDays(CLng(v))
        If TypeOf v Is Double OrElse TypeOf v Is Decimal OrElse TypeOf v Is Single Then Return Base1900.AddMilliseconds(Math.Round(CDbl(v) * 86400000.0))
        Throw New ErrorTsql(529, "No se permite la conversión explícita del tipo de datos a datetime.")
    End Function

    ''' <summary>A date as CONVERT(VARCHAR, d, style) writes it: style 103, else the default (Spanish language).</summary>
    Friend Shared Function FechaEstilo(d As DateTime, estilo As Integer) As String
        ' Only style 103 is honoured, and every other style (112 and 120 among them) falls to the
        ' default month-name form, whereas SQL Server writes each style in its own layout.
        If estilo = 103 Then Return d.ToString("dd/MM/yyyy", Inv)
        Dim h = d.ToString("h:mmtt", Inv)
        Return Meses(d.Month - 1) & " " & d.Day.ToString(Inv).PadLeft(2) & " " & d.Year & " " & h.PadLeft(7)
    End Function

    ''' <summary>CAST/CONVERT of a value (already in .NET form) from type 'desde' (may be Nothing) to 'hacia'.</summary>
    Friend Shared Function ConvierteT(v As Object, desde As TipoT, hacia As TipoT, estilo As Integer) As Object
        If v Is Nothing OrElse v Is DBNull.Value Then Return DBNull.Value
        If desde IsNot Nothing AndAlso desde.EsFecha AndAlso Not (TypeOf v Is DateTime) AndAlso TypeOf v Is String Then
            Dim d As DateTime
            If LeeFecha(CStr(v), d) Then v = d
        End If
        If hacia.EsTexto Then
            Dim s As String
            If TypeOf v Is DateTime Then
                s = FechaEstilo(CDate(v), estilo)
            ElseIf desde IsNot Nothing AndAlso desde.EsDecimal AndAlso Not (TypeOf v Is String) Then
                s = ADecimal(v).ToString("F" & Math.Max(desde.Escala, 0), Inv)
            ElseIf desde IsNot Nothing AndAlso desde.EsEntero AndAlso Not (TypeOf v Is String) Then
                s = AEntero(v).ToString(Inv)
            Else
                s = ATexto(v)
            End If
            If hacia.Longitud > 0 AndAlso s.Length > hacia.Longitud Then
                If TypeOf v Is String OrElse TypeOf v Is DateTime Then
                    s = s.Substring(0, hacia.Longitud)
                Else
                    ' '*' is returned for any non-text value too long for the target; SQL Server
                    ' does this for int, smallint and tinyint, but for decimal and numeric it
                    ' raises arithmetic overflow error 8115 instead.
                    Return "*"
                End If
            End If
            If (hacia.Nombre = "char" OrElse hacia.Nombre = "nchar") AndAlso hacia.Longitud > 0 Then s = s.PadRight(hacia.Longitud)
            Return s
        End If
        If hacia.EsEntero AndAlso (TypeOf v Is Double OrElse TypeOf v Is Decimal) AndAlso desde IsNot Nothing AndAlso Not desde.EsFlotante Then
            Return Convierte(Math.Truncate(ADecimal(v)), hacia)
        End If
        If hacia.EsFecha AndAlso TypeOf v Is String AndAlso estilo <> 0 Then
            Dim s = CStr(v).Trim()
            Dim d As DateTime
            Select Case estilo
                Case 101, 1
                    If DateTime.TryParseExact(s, {"MM/dd/yyyy", "MM/dd/yy", "M/d/yyyy"}, Inv, DateTimeStyles.None, d) Then Return Convierte(d, hacia)
                Case 112, 12
                    If DateTime.TryParseExact(s, {"yyyyMMdd", "yyMMdd"}, Inv, DateTimeStyles.None, d) Then Return Convierte(d, hacia)
            End Select
        End If
        Return Convierte(v, hacia)
    End Function

    ''' <summary>Whether ISNUMERIC gives 1.</summary>
    Friend Shared Function EsNumerico(v As Object) As Boolean
        If v Is Nothing OrElse v Is DBNull.Value Then Return False
        If Not (TypeOf v Is String) Then Return Not (TypeOf v Is Byte()) AndAlso Not (TypeOf v Is DateTime)
        Dim s = CStr(v).Trim()
        If s = "" Then Return False
        If s = "+" OrElse s = "-" OrElse s = "." OrElse s = "$" Then Return True
        Dim d As Double
        Return Double.TryParse(s.TrimStart("$"c), NumberStyles.Float Or NumberStyles.AllowThousands, Inv, d)
    End Function
#End Region

#Region "Comparación Modern_Spanish_CI_AI"
    Private Shared ReadOnly ClaveLetra As Integer() = CreaClaves()

    Private Shared Function CreaClaves() As Integer()
        Dim r(&H2FF) As Integer
        For i = 0 To &H2FF
            Dim c = ChrW(i)
            Dim k As Integer
            If i < 128 Then
                k = i
            Else
                k = &H10000 + i
            End If
            Dim baseC = c
            If i >= 128 Then
                Dim dsc = c.ToString().Normalize(NormalizationForm.FormD)
                If dsc.Length > 0 AndAlso AscW(dsc(0)) < 128 Then baseC = dsc(0)
            End If
            Dim u = Char.ToUpperInvariant(baseC)
            If u >= "A"c AndAlso u <= "Z"c Then
                k = 1000 + (AscW(u) - 65) * 2
            ElseIf u >= "0"c AndAlso u <= "9"c Then
                k = 500 + AscW(u) - 48
            End If
            If c = "ñ"c OrElse c = "Ñ"c Then k = 1000 + (AscW("N"c) - 65) * 2 + 1
            If i = &HAA Then k = 1000
            If i = &HBA Then k = 1000 + 14 * 2
            r(i) = k
        Next
        Return r
    End Function

    Friend Shared Function Clave(c As Char) As Integer
        Dim i = AscW(c)
        If i <= &H2FF Then Return ClaveLetra(i)
        Return &H10000 + AscW(Char.ToUpperInvariant(c))
    End Function

    ''' <summary>Compares as Modern_Spanish_CI_AI does: no case, no accents, trailing spaces ignored.</summary>
    Friend Shared Function ComparaT(a As String, b As String) As Integer
        If a Is Nothing Then Return If(b Is Nothing, 0, -1)
        If b Is Nothing Then Return 1
        Dim la = a.Length, lb = b.Length
        While la > 0 AndAlso a(la - 1) = " "c : la -= 1 : End While
        While lb > 0 AndAlso b(lb - 1) = " "c : lb -= 1 : End While
        Dim n = Math.Min(la, lb)
        For i = 0 To n - 1
            Dim ca = a(i), cb = b(i)
            If ca <> cb Then
                Dim ka = Clave(ca), kb = Clave(cb)
                If ka <> kb Then Return If(ka < kb, -1, 1)
            End If
        Next
        Return la.CompareTo(lb)
    End Function

    ''' <summary>T-SQL LIKE under the same collation: % _ [abc] [a-z] [^x], optional escape character.</summary>
    Friend Shared Function ComoT(valor As String, patron As String) As Boolean
        ' Trailing blanks of the value don't count; those of the pattern do.
        If Casa(valor, 0, patron, 0) Then Return True
        Dim v = valor.TrimEnd(" "c)
        Return v.Length < valor.Length AndAlso Casa(v, 0, patron, 0)
    End Function

    ''' <summary>
    ''' Casa has no escape handling, so no character can quote %, _ or [, whereas SQL Server's LIKE
    ''' accepts an ESCAPE clause for that.
    ''' </summary>
    Private Shared Function Casa(v As String, i As Integer, p As String, j As Integer) As Boolean
        While j < p.Length
            Dim c = p(j)
            If c = "%"c Then
                While j < p.Length AndAlso p(j) = "%"c : j += 1 : End While
                If j = p.Length Then Return True
                For k = i To v.Length
                    If Casa(v, k, p, j) Then Return True
                Next
                Return False
            ElseIf c = "_"c Then
                If i >= v.Length Then Return False
                i += 1 : j += 1
            ElseIf c = "["c AndAlso p.IndexOf("]"c, j + 1) > j + 1 Then
                Dim fin = p.IndexOf("]"c, j + 1)
                Dim cl = p.Substring(j + 1, fin - j - 1)
                If i >= v.Length Then Return False
                Dim neg = cl.StartsWith("^")
                If neg Then cl = cl.Substring(1)
                Dim kv = Clave(v(i)), ok = False
                Dim k = 0
                While k < cl.Length
                    If k + 2 < cl.Length AndAlso cl(k + 1) = "-"c Then
                        If kv >= Clave(cl(k)) AndAlso kv <= Clave(cl(k + 2)) Then ok = True
                        k += 3
                    Else
                        If kv = Clave(cl(k)) Then ok = True
                        k += 1
                    End If
                End While
                If ok = neg Then Return False
                i += 1 : j = fin + 1
            Else
                If i >= v.Length OrElse Clave(v(i)) <> Clave(c) Then Return False
                i += 1 : j += 1
            End If
        End While
        Return i = v.Length
    End Function
#End Region

End Class
