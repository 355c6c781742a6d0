' Stand-in for SQL Server's engine: the T-SQL built-in functions as SQLite functions, the collation, and the
' system procedures the program calls (sp_bindefault, sp_defaultlanguage, linked servers ...).

Partial Public Class Motor

    Private Shared ReadOnly Es As New CultureInfo("es-ES")

#Region "Funciones en SQLite"
    ''' <summary>Wraps a function so that a T-SQL error inside reaches the statement that called it.</summary>
    Private Shared Function Seguro(E As EstadoSesion, f As Func(Of Object(), Object)) As Func(Of Object(), Object)
        Return Function(a As Object())
                   Try
                       For i = 0 To a.Length - 1
                           If a(i) Is Nothing Then a(i) = DBNull.Value
                       Next
                       Return If(f(a), DBNull.Value)
                   Catch ex As Exception
                       E.ErrorFuncion = ex
                       Throw
                   End Try
               End Function
    End Function

    Private Shared Function Nulo(a As Object()) As Boolean
        For Each x In a
            If x Is Nothing OrElse x Is DBNull.Value Then Return True
        Next
        Return False
    End Function

    Private Sub Fn(cn As SqliteConnection, E As EstadoSesion, nombre As String, f As Func(Of Object(), Object), Optional determinista As Boolean = True)
        cn.CreateFunction(Of Object)(nombre, Seguro(E, f), determinista)
    End Sub

    Friend Sub RegistraFunciones(cn As SqliteConnection, E As EstadoSesion)
        cn.CreateCollation("TSQL", AddressOf ComparaT)
        cn.CreateFunction(Of Object, Object, Object)("like", Function(p, v)
                                                                 If Nulo({p, v}) Then Return DBNull.Value
                                                                 Return If(ComoT(ATexto(v), ATexto(p)), 1L, 0L)
                                                             End Function, True)
        Fn(cn, E, "tsql_getdate", Function(a) FechaTexto(DateTime.Now), False)
        Fn(cn, E, "tsql_registra", Function(a) If(E.Registrando.Contains(CStr(a(0))), 1L, 0L), False)
        Fn(cn, E, "tsql_len", Function(a) If(Nulo(a), DBNull.Value, CObj(CLng(ATexto(a(0)).TrimEnd(" "c).Length))))
        Fn(cn, E, "tsql_right", Function(a)
                                     If Nulo(a) Then Return DBNull.Value
                                     Dim s = ATexto(a(0)), n = CInt(AEntero(a(1)))
                                     If n < 0 Then Throw New ErrorTsql(536, "Se pasó un parámetro de longitud no válido a la función right.")
                                     Return If(n >= s.Length, s, s.Substring(s.Length - n))
                                 End Function)
        Fn(cn, E, "tsql_pad", Function(a) If(Nulo(a), DBNull.Value, CObj(ATexto(a(0)).PadRight(CInt(AEntero(a(1)))))))
        Fn(cn, E, "tsql_upper", Function(a) If(Nulo(a), DBNull.Value, CObj(ATexto(a(0)).ToUpper(Es))))
        Fn(cn, E, "tsql_replace", Function(a) If(Nulo(a), DBNull.Value, CObj(Reemplaza(ATexto(a(0)), ATexto(a(1)), ATexto(a(2))))))
        Fn(cn, E, "tsql_charindex", Function(a)
                                         If Nulo(a) Then Return DBNull.Value
                                         Return CLng(Busca(ATexto(a(1)), ATexto(a(0)), 0) + 1)
                                     End Function)
        Fn(cn, E, "tsql_round", Function(a)
                                     If Nulo(a) Then Return DBNull.Value
                                     Dim n = CInt(AEntero(a(1)))
                                     Dim f = CDec(Math.Pow(10, Math.Max(-n, 0)))
                                     Dim r = Math.Round(ADecimal(a(0)) / f, Math.Min(Math.Max(n, 0), 28), MidpointRounding.AwayFromZero) * f
                                     If TypeOf a(0) Is Long Then Return CLng(r)
                                     Return CDbl(r)
                                 End Function)
        Fn(cn, E, "tsql_isnumeric", Function(a) If(EsNumerico(a(0)), 1L, 0L))
        Fn(cn, E, "tsql_isdate", Function(a)
                                      If Nulo(a) Then Return 0L
                                      Dim d As DateTime
                                      Try
                                          Return If(TypeOf a(0) Is String AndAlso CStr(a(0)).Trim() <> "" AndAlso LeeFecha(CStr(a(0)), d), 1L, 0L)
                                      Catch ex As ErrorTsql
                                          Return 0L
                                      End Try
                                  End Function)
        Fn(cn, E, "tsql_datediff", Function(a) If(a(1) Is DBNull.Value OrElse a(2) Is DBNull.Value, DBNull.Value, CObj(DiferenciaFechas(CStr(a(0)), AFecha(a(1)), AFecha(a(2))))))
        Fn(cn, E, "tsql_datepart", Function(a) If(a(1) Is DBNull.Value, DBNull.Value, CObj(CLng(ParteFecha(CStr(a(0)), AFecha(a(1)))))))
        Fn(cn, E, "tsql_format", Function(a)
                                      If a(0) Is DBNull.Value OrElse a(1) Is DBNull.Value Then Return DBNull.Value
                                      Dim t = If(a(2) Is DBNull.Value, Nothing, New TipoT(CStr(a(2)), 0, 38, CInt(AEntero(a(3)))))
                                      Dim v = Convierte(a(0), t)
                                      If TypeOf v Is DateTime Then Return CDate(v).ToString(CStr(a(1)), Es)
                                      If TypeOf v Is String Then Return v
                                      Return ADecimal(v).ToString(CStr(a(1)), Es)
                                  End Function, False)
        Fn(cn, E, "tsql_conv", Function(a)
                                    If a(0) Is DBNull.Value Then Return DBNull.Value
                                    Dim hacia = New TipoT(CStr(a(1)), CInt(AEntero(a(2))), 38, CInt(AEntero(a(3))))
                                    Dim desde = If(a(5) Is DBNull.Value, Nothing, New TipoT(CStr(a(5)), 0, 38, CInt(AEntero(a(6)))))
                                    Dim v = If(desde Is Nothing, a(0), Convierte(a(0), desde))
                                    Return AlmacenT(ConvierteT(v, desde, hacia, CInt(AEntero(a(4)))), Nothing)
                                End Function)
        Fn(cn, E, "tsql_fecha", Function(a)
                                     If Nulo(a) Then Return DBNull.Value
                                     Dim s = TryCast(a(0), String)
                                     If s IsNot Nothing AndAlso s.Length = 23 AndAlso s(4) = "-"c AndAlso s(10) = " "c AndAlso s(19) = "."c Then Return s
                                     Return FechaTexto(AFecha(a(0)))
                                 End Function)
        Fn(cn, E, "tsql_num", Function(a)
                                   If Nulo(a) Then Return DBNull.Value
                                   If TypeOf a(0) Is Long OrElse TypeOf a(0) Is Double Then Return a(0)
                                   Dim s = ATexto(a(0)).Trim()
                                   Dim l As Long, d As Double
                                   If s = "" Then Return 0L
                                   If Long.TryParse(s, NumberStyles.AllowLeadingSign, Inv, l) Then Return l
                                   If Double.TryParse(s, NumberStyles.Float, Inv, d) Then Return d
                                   Throw New ErrorTsql(245, "Error de conversión al convertir el valor varchar '" & s & "' al tipo de datos int.")
                               End Function)
        Fn(cn, E, "tsql_numl", Function(a)
                                    If Nulo(a) Then Return DBNull.Value
                                    If Not (TypeOf a(0) Is String) Then Return a(0)
                                    Dim s = CStr(a(0)).Trim()
                                    Dim l As Long, d As Double
                                    If Long.TryParse(s, NumberStyles.AllowLeadingSign, Inv, l) Then Return l
                                    If Double.TryParse(s, NumberStyles.Float, Inv, d) Then Return d
                                    Return a(0)
                                End Function)
        Fn(cn, E, "tsql_suma", Function(a)
                                    If Nulo(a) Then Return DBNull.Value
                                    If TypeOf a(0) Is String AndAlso TypeOf a(1) Is String Then Return CStr(a(0)) & CStr(a(1))
                                    If TypeOf a(0) Is Long AndAlso TypeOf a(1) Is Long Then Return CLng(a(0)) + CLng(a(1))
                                    Return ADoble(a(0)) + ADoble(a(1))
                                End Function)
        Fn(cn, E, "tsql_fsuma", Function(a) If(Nulo(a), DBNull.Value, CObj(FechaTexto(AFecha(a(0)).AddMilliseconds(Math.Round(ADoble(a(1)) * 86400000.0))))))
        Fn(cn, E, "tsql_fresta", Function(a) If(Nulo(a), DBNull.Value, CObj(FechaTexto(Base1900.Add(AFecha(a(0)) - AFecha(a(1)))))))
        Fn(cn, E, "tsql_div", Function(a)
                                   If Nulo(a) Then Return DBNull.Value
                                   If TypeOf a(1) Is Long AndAlso CLng(a(1)) = 0 OrElse TypeOf a(1) Is Double AndAlso CDbl(a(1)) = 0 Then
                                       Throw New ErrorTsql(8134, "Se encontró un error de división entre cero.")
                                   End If
                                   If TypeOf a(0) Is Long AndAlso TypeOf a(1) Is Long Then Return CLng(a(0)) \ CLng(a(1))
                                   Return ADoble(a(0)) / ADoble(a(1))
                               End Function)
        Fn(cn, E, "tsql_object_id", Function(a)
                                         If a(1) Is DBNull.Value Then Return DBNull.Value
                                         Dim o = ObjetoPorNombre(CStr(a(0)), ATexto(a(1)))
                                         If o Is Nothing Then Return DBNull.Value
                                         If a(2) IsNot DBNull.Value AndAlso Not String.Equals(ATexto(a(2)).Trim(), o.Tipo, StringComparison.OrdinalIgnoreCase) Then Return DBNull.Value
                                         Return CLng(o.Id)
                                     End Function, False)
        Fn(cn, E, "tsql_object_name", Function(a)
                                           If Nulo(a) Then Return DBNull.Value
                                           Dim c As Catalogo = Nothing
                                           Dim o As Objeto = Nothing
                                           If Catalogos.TryGetValue(CStr(a(0)), c) AndAlso c.PorId IsNot Nothing AndAlso c.PorId.TryGetValue(CInt(AEntero(a(1))), o) Then Return o.Nombre
                                           Return DBNull.Value
                                       End Function, False)
        Fn(cn, E, "tsql_type_name", Function(a) If(Nulo(a), DBNull.Value, CObj(If(TipoT.DesdeXType(CInt(AEntero(a(0)))), DBNull.Value))))
        Fn(cn, E, "tsql_comprueba", Function(a) Comprueba(a), False)
        Fn(cn, E, "tsql_udf", Function(a) LlamaFuncion(E, CStr(a(0)), CStr(a(1)), a.Skip(2).ToArray()), False)
    End Sub

    ''' <summary>NOT NULL and column lengths of a row written to a table (called by the table's SQLite triggers):
    ''' (catalog, table, INSERT|UPDATE, first column, column count, values...).</summary>
    Private Function Comprueba(a As Object()) As Object
        Dim c As Catalogo = Nothing
        If Not Catalogos.TryGetValue(CStr(a(0)), c) OrElse c.Objetos Is Nothing Then Return Nothing
        Dim t = c.Busca(CStr(a(1)), "U")
        If t Is Nothing OrElse t.Columnas.Count <> CInt(AEntero(a(4))) Then Return Nothing
        Dim desde = CInt(AEntero(a(3)))
        For i = 5 To a.Length - 1
            Dim col = t.Columnas(desde + i - 5)
            Dim v = a(i)
            If v Is DBNull.Value Then
                If Not col.Nulo Then
                    Throw New ErrorTsql(515, "No se puede insertar el valor NULL en la columna '" & col.Nombre & "', tabla '" & c.Nombre & ".dbo." & t.Nombre & "'. La columna no admite valores NULL. Error de " & CStr(a(2)) & ".")
                End If
            ElseIf col.Tipo.EsTexto AndAlso col.Tipo.Longitud > 0 Then
                Dim s = TryCast(v, String)
                If s IsNot Nothing AndAlso s.Length > col.Tipo.Longitud AndAlso s.TrimEnd(" "c).Length > col.Tipo.Longitud Then
                    Throw New ErrorTsql(2628, "Los datos de cadena o binarios se truncarían en la tabla '" & c.Nombre & ".dbo." & t.Nombre & "', columna '" & col.Nombre & "'. Valor truncado: '" & s.Substring(0, col.Tipo.Longitud) & "'.")
                End If
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>An object named as OBJECT_ID reads it: 'X', 'dbo.X', '[dbo].[X]', 'CAT..X', 'CAT.dbo.X'.</summary>
    Private Function ObjetoPorNombre(catActual As String, nombre As String) As Objeto
        Dim partes = nombre.Split("."c).Select(Function(x) x.Trim().Trim("["c, "]"c)).ToList()
        Dim c As Catalogo = Nothing
        Dim cn = If(partes.Count >= 3 AndAlso partes(partes.Count - 3) <> "", partes(partes.Count - 3), catActual)
        If Not Catalogos.TryGetValue(cn, c) Then Return Nothing
        AseguraCargado(c)
        If c.Objetos Is Nothing Then Return Nothing
        Return c.Busca(partes.Last())
    End Function

    Private Shared Function Reemplaza(s As String, buscar As String, por As String) As String
        If buscar = "" Then Return s
        Dim sb As New StringBuilder
        Dim i = 0
        While i < s.Length
            Dim p = Busca(s, buscar, i)
            If p < 0 Then sb.Append(s, i, s.Length - i) : Exit While
            sb.Append(s, i, p - i).Append(por)
            i = p + buscar.Length
        End While
        Return sb.ToString()
    End Function

    ''' <summary>Position of 'buscar' in s from 'desde' under the engine's collation; -1 when absent.</summary>
    Private Shared Function Busca(s As String, buscar As String, desde As Integer) As Integer
        If buscar = "" Then Return -1
        For i = desde To s.Length - buscar.Length
            Dim ok = True
            For j = 0 To buscar.Length - 1
                If Clave(s(i + j)) <> Clave(buscar(j)) Then ok = False : Exit For
            Next
            If ok Then Return i
        Next
        Return -1
    End Function

    Private Shared Function NoEsParte(p As String) As ErrorTsql
        Return New ErrorTsql(155, "'" & p & "' no es una opción de DATEPART reconocida.")
    End Function

    Private Shared Function DiferenciaFechas(parte As String, a As DateTime, b As DateTime) As Long
        ' Only the day part is accepted in this stub and any other part raises error 155, whereas
        ' SQL Server's DATEDIFF also counts year, quarter, month, week, hour, minute, second and
        ' smaller boundaries.
        If parte <> "day" Then Throw NoEsParte(parte)
        Return CLng((b.Date - a.Date).TotalDays)
    End Function

    Private Shared Function ParteFecha(parte As String, d As DateTime) As Integer
        ' Only year, month, hour and minute are read here, whereas SQL Server's DATEPART also
        ' gives day, quarter, dayofyear, week, weekday, second and millisecond, which this stub
        ' turns into error 155.
        Select Case parte
            Case "year" : Return d.Year
            Case "month" : Return d.Month
            Case "hour" : Return d.Hour
            Case "minute" : Return d.Minute
        End Select
        Throw NoEsParte(parte)
    End Function
#End Region

#Region "Servidores vinculados"
    ''' <summary>Whether a server name (or linked server) is this same server.</summary>
    Friend Function ServidorLocal(nombre As String) As Boolean
        Dim n = nombre.Trim("["c, "]"c).Trim()
        If EsLocal(n) Then Return True
        Try
            Using cn = AbreArchivo(Catalogos("master").Archivo)
                Using cmd = cn.CreateCommand()
                    cmd.CommandText = "SELECT datasource, srvproduct FROM sysservers WHERE srvname = @n COLLATE TSQL"
                    cmd.Parameters.AddWithValue("@n", n)
                    Using rd = cmd.ExecuteReader()
                        If rd.Read() Then
                            Dim ds = If(rd.IsDBNull(0), n, rd.GetString(0))
                            Return EsLocal(ds)
                        End If
                    End Using
                End Using
            End Using
        Catch
        End Try
        Return False
    End Function

    Private Shared Function EsLocal(n As String) As Boolean
        Dim x = n.ToLowerInvariant()
        Dim coma = x.IndexOf(","c)
        If coma >= 0 Then x = x.Substring(0, coma)
        Dim barra = x.IndexOf("\"c)
        If barra >= 0 Then x = x.Substring(0, barra)
        Return x = "" OrElse x = "." OrElse x = "(local)" OrElse x = "localhost" OrElse x = "127.0.0.1" OrElse x = Environment.MachineName.ToLowerInvariant()
    End Function
#End Region

#Region "Procedimientos del sistema"
    Private Shared Function Arg(args As List(Of Argumento), i As Integer, nombre As String) As Object
        Dim a = args.FirstOrDefault(Function(x) String.Equals(x.Nombre, nombre, StringComparison.OrdinalIgnoreCase))
        If a Is Nothing AndAlso i < args.Count AndAlso args(i).Nombre Is Nothing Then a = args(i)
        If a Is Nothing OrElse a.Valor Is DBNull.Value Then Return Nothing
        Return a.Valor
    End Function

    Private Shared Function ArgTexto(args As List(Of Argumento), i As Integer, nombre As String) As String
        Dim v = Arg(args, i, nombre)
        Return If(v Is Nothing, Nothing, ATexto(v))
    End Function

    Private Function ProcedimientoSistema(E As EstadoSesion, ctx As Contexto, nombre As String, args As List(Of Argumento)) As Integer
        Select Case nombre.ToLowerInvariant()
            Case "sp_bindefault"
                EnlazaDefecto(E, ctx, ArgTexto(args, 0, "@defname"), ArgTexto(args, 1, "@objname"), True)
            Case "sp_unbindefault"
                EnlazaDefecto(E, ctx, Nothing, ArgTexto(args, 0, "@objname"), False)
            Case "sp_defaultlanguage"
                Dim login = ArgTexto(args, 0, "@loginame")
                Dim idioma = ArgTexto(args, 1, "@language")
                If idioma Is Nothing Then idioma = "us_english"
                Dim f = SqliteFilas(E, "SELECT name FROM master.syslanguages WHERE name = @n COLLATE TSQL OR alias = @n COLLATE TSQL", "@n", idioma)
                If f.Count = 0 Then Throw New ErrorTsql(15033, "'" & idioma & "' no es un idioma oficial.")
                If Sqlite(E, "UPDATE master.syslogins SET language = @l WHERE name = @n COLLATE TSQL", "@l", f(0)(0), "@n", login) = 0 Then
                    Throw New ErrorTsql(15007, "'" & login & "' no es un inicio de sesión válido o no tiene permiso.")
                End If
                ctx.Resultados.Add(New ResultadoSql With {.Mensaje = New ErrorSql With {.Numero = 15419, .Severidad = 0, .Texto = "Se ha cambiado el idioma predeterminado de inicio de sesión a " & CStr(f(0)(0)) & "."}})
            Case "sp_addlinkedserver"
                Dim srv = ArgTexto(args, 0, "@server")
                If SqliteFilas(E, "SELECT 1 FROM master.sysservers WHERE srvname = @n COLLATE TSQL", "@n", srv).Count > 0 Then
                    Throw New ErrorTsql(15028, "El servidor '" & srv & "' ya existe.")
                End If
                Dim producto = If(ArgTexto(args, 1, "@srvproduct"), "")
                Dim origen = If(ArgTexto(args, 3, "@datasrc"), If(producto.Equals("SQL Server", StringComparison.OrdinalIgnoreCase), srv, Nothing))
                Sqlite(E, "INSERT INTO master.sysservers (srvid, srvstatus, srvname, srvproduct, providername, datasource, location, providerstring, catalog, isremote, rpc, rpcout, dataaccess, system) " &
                       "VALUES ((SELECT ifnull(max(srvid), 0) + 1 FROM master.sysservers), 1249, @n, @p, @pv, @d, @l, @ps, @c, 0, 0, 0, 1, 0)",
                       "@n", srv, "@p", producto, "@pv", If(ArgTexto(args, 2, "@provider"), "SQLNCLI"), "@d", origen, "@l", ArgTexto(args, 4, "@location"), "@ps", ArgTexto(args, 5, "@provstr"), "@c", ArgTexto(args, 6, "@catalog"))
            Case "sp_dropserver"
                Dim srv = ArgTexto(args, 0, "@server")
                If Sqlite(E, "DELETE FROM master.sysservers WHERE srvname = @n COLLATE TSQL AND srvid <> 0", "@n", srv) = 0 Then
                    Throw New ErrorTsql(15015, "El servidor '" & srv & "' no existe. Use sp_helpserver para mostrar los servidores disponibles.")
                End If
                ' The server's remote logins are always deleted along with it, unlike SQL Server's
                ' sp_dropserver, which refuses with an error while such logins exist unless
                ' @droplogins = 'droplogins' is passed.
                Sqlite(E, "DELETE FROM master.sysremotelogins_ WHERE srvname = @n COLLATE TSQL", "@n", srv)
            Case "sp_addlinkedsrvlogin"
                Dim srv = ArgTexto(args, 0, "@rmtsrvname")
                If SqliteFilas(E, "SELECT 1 FROM master.sysservers WHERE srvname = @n COLLATE TSQL", "@n", srv).Count = 0 Then
                    Throw New ErrorTsql(15015, "El servidor '" & srv & "' no existe. Use sp_helpserver para mostrar los servidores disponibles.")
                End If
                ' @useself at position 1 is never read, so the mapping is stored with whatever
                ' @rmtuser and @rmtpassword say; in SQL Server @useself defaults to TRUE, which
                ' makes the login connect as itself and ignores @rmtuser and @rmtpassword.
                Sqlite(E, "INSERT INTO master.sysremotelogins_ (srvname, locallogin, rmtuser, rmtpassword) VALUES (@s, @l, @u, @p)",
                       "@s", srv, "@l", ArgTexto(args, 2, "@locallogin"), "@u", ArgTexto(args, 3, "@rmtuser"), "@p", ArgTexto(args, 4, "@rmtpassword"))
            Case "sp_droplinkedsrvlogin"
                ' @locallogin is not read, so every login mapping of the server is removed,
                ' whereas SQL Server's sp_droplinkedsrvlogin removes only the mapping of the given
                ' local login, with NULL meaning the default mapping.
                Sqlite(E, "DELETE FROM master.sysremotelogins_ WHERE srvname = @s COLLATE TSQL", "@s", ArgTexto(args, 0, "@rmtsrvname"))
            Case Else
                Throw New ErrorTsql(2812, "No se encuentra el procedimiento almacenado '" & nombre & "'.", True)
        End Select
        Return 0
    End Function
#End Region

End Class
