' Stand-in for SQL Server's engine: runs the T-SQL the program sends on SQLite (Microsoft.Data.Sqlite),
' one file per catalog (<CATALOG>.db) in the data folder. This file holds the engine's entry points used by
' the network side (Tds*.vb) through the contract in Contrato.vb, the sessions and the errors.
Imports Microsoft.SqlServer.TransactSql.ScriptDom

Partial Public Class Motor

    Private ReadOnly Carpeta As String
    Private ReadOnly Cerrojo As New Object
    Friend ReadOnly Catalogos As New Dictionary(Of String, Catalogo)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>Goes up on every change of any catalog's objects; translations made before are stale.</summary>
    Friend VersionEsquema As Integer = 1
    ''' <summary>Numbers the temporary tables of the table-valued functions, unique across sessions.</summary>
    Friend TablasTemporales As Integer
    Friend ReadOnly Sesiones As New List(Of EstadoSesion)

    Public Sub New(carpetaDatos As String)
        Carpeta = Path.GetFullPath(carpetaDatos)
        Directory.CreateDirectory(Carpeta)
        SQLitePCL.Batteries_V2.Init()
        For Each f In Directory.GetFiles(Carpeta, "*.db")
            Dim n = Path.GetFileNameWithoutExtension(f)
            ' Catalogs found on disk get their names upper-cased here, except master. A database
            ' name therefore comes back in capitals, whereas SQL Server keeps a name as it was
            ' created.
            Catalogos(n) = New Catalogo With {.Nombre = n.ToUpperInvariant(), .Archivo = f}
        Next
        If Not Catalogos.ContainsKey("master") Then CreaCatalogo("master", Nothing)
        Catalogos("master").Nombre = "master"
    End Sub

#Region "Entradas"
    ''' <summary>A batch of T-SQL (or the text of sp_executesql with its parameters).</summary>
    Public Function Ejecuta(s As Sesion, lote As String, parametros As IList(Of ParametroSql)) As List(Of ResultadoSql)
        ' All sessions share this one lock, so requests from different connections run one at a
        ' time. SQL Server runs sessions concurrently and blocks only on conflicting locks.
        SyncLock Cerrojo
            Dim E = Estado(s)
            Dim res As New List(Of ResultadoSql)
            Dim ctx As Contexto = Nothing
            Try
                ctx = New Contexto With {.Cat = CatalogoSesion(s), .Resultados = res, .Sesion = s}
                AseguraCargado(ctx.Cat)
                If parametros IsNot Nothing Then
                    For Each p In parametros
                        Dim t = TipoDeParametro(p)
                        ctx.Vars(NombreParametro(p)) = New Variable With {.Tipo = t, .Valor = Convierte(p.Valor, t)}
                    Next
                End If
                EjecutaTexto(E, lote, ctx)
            Catch ex As ErrorTsql
                res.Add(Mensaje(ex))
            Catch ex As Exception
                Console.Error.WriteLine("Motor: " & ex.ToString())
                ' An unexpected .NET exception reaches the client as error 50000 with the
                ' exception's message. SQL Server itself has no such error.
                res.Add(Mensaje(New ErrorTsql(50000, "Error interno del motor: " & ex.Message)))
            End Try
            If parametros IsNot Nothing AndAlso ctx IsNot Nothing Then
                For Each p In parametros
                    Dim nom = NombreParametro(p)
                    If p.Salida AndAlso ctx.Vars.ContainsKey(nom) Then p.Valor = ValorCliente(ctx.Vars(nom).Valor)
                Next
            End If
            s.EnTransaccion = E.TranCount > 0
            Return res
        End SyncLock
    End Function

    ''' <summary>A parameter's name as T-SQL writes it, with its @.</summary>
    Private Function NombreParametro(p As ParametroSql) As String
        Return If(p.Nombre.StartsWith("@"), p.Nombre, "@" & p.Nombre)
    End Function

    ''' <summary>An RPC call of a stored procedure by name; OUTPUT values are left in the parameters.</summary>
    Public Function Procedimiento(s As Sesion, nombre As String, parametros As IList(Of ParametroSql), ByRef retorno As Integer) As List(Of ResultadoSql)
        SyncLock Cerrojo
            Dim E = Estado(s)
            Dim res As New List(Of ResultadoSql)
            Try
                Dim ctx = New Contexto With {.Cat = CatalogoSesion(s), .Resultados = res, .Sesion = s}
                AseguraCargado(ctx.Cat)
                Dim args As New List(Of Argumento)
                For Each p In parametros
                    Dim t = TipoDeParametro(p)
                    args.Add(New Argumento With {.Nombre = If(String.IsNullOrEmpty(p.Nombre), Nothing, NombreParametro(p)),
                             .Valor = Convierte(p.Valor, t), .Tipo = t, .Salida = p.Salida})
                Next
                retorno = LlamaProcedimiento(E, ctx, nombre, args)
                For i = 0 To parametros.Count - 1
                    If parametros(i).Salida Then parametros(i).Valor = ValorCliente(args(i).Valor)
                Next
            Catch ex As ErrorTsql
                res.Add(Mensaje(ex))
            Catch ex As Exception
                Console.Error.WriteLine("Motor: " & ex.ToString())
                res.Add(Mensaje(New ErrorTsql(50000, "Error interno del motor: " & ex.Message)))
            End Try
            s.EnTransaccion = E.TranCount > 0
            Return res
        End SyncLock
    End Function

    ''' <summary>The client's transaction: "BEGIN", "COMMIT" or "ROLLBACK".</summary>
    Public Sub Transaccion(s As Sesion, orden As String)
        SyncLock Cerrojo
            Dim E = Estado(s)
            Try
                Select Case orden.ToUpperInvariant()
                    Case "BEGIN" : IniciaTransaccion(E)
                    Case "COMMIT" : If E.TranCount > 0 Then ConfirmaTransaccion(E)
                    Case "ROLLBACK" : AnulaTransaccion(E)
                End Select
            Catch ex As ErrorTsql
                ' The contract has no way back for these; a transaction a trigger already ended has nothing left to end.
            End Try
            s.EnTransaccion = E.TranCount > 0
        End SyncLock
    End Sub

    ''' <summary>sp_reset_connection: a pooled connection starts over.</summary>
    Public Sub Reinicia(s As Sesion)
        ' Only the transaction, cursors, NOCOUNT, the row limit, @@ROWCOUNT and the database are
        ' reset. SQL Server's sp_reset_connection also drops the session's temporary tables and
        ' returns every SET option to its default.
        SyncLock Cerrojo
            Dim E = Estado(s)
            If E.TranCount > 0 Then AnulaTransaccion(E)
            E.Cursores.Clear()
            E.NoCount = False
            E.LimiteFilas = 0
            E.RowCount = 0
            s.EnTransaccion = False
            If E.CatalogoInicial IsNot Nothing Then s.Catalogo = E.CatalogoInicial
        End SyncLock
    End Sub

    Public Sub Cierra(s As Sesion)
        SyncLock Cerrojo
            Dim E = TryCast(s.Estado, EstadoSesion)
            If E Is Nothing Then Return
            Try
                If E.TranCount > 0 Then AnulaTransaccion(E)
                For Each c In E.Comandos.Values : c.Dispose() : Next
                E.Comandos.Clear()
                If E.Cn IsNot Nothing Then E.Cn.Dispose()
            Catch
            End Try
            E.Cn = Nothing
            s.Estado = Nothing
            Sesiones.Remove(E)
        End SyncLock
    End Sub
#End Region

#Region "Sesiones"
    Friend Class EstadoSesion
        Public Cn As SqliteConnection
        Public Adjuntos As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Public RowCount As Long
        Public FetchStatus As Integer = -1
        Public UltimoError As Integer
        Public LimiteFilas As Integer
        Public NoCount As Boolean
        Public TranCount As Integer
        Public Cursores As New Dictionary(Of String, Cursor)(StringComparer.OrdinalIgnoreCase)
        Public Comandos As New Dictionary(Of String, SqliteCommand)
        Public Registrando As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Public TriggersEnCurso As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Public ErrorFuncion As Exception
        Public CatalogosDdl As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Public AnuladaEnTrigger As Boolean
        Public Profundidad As Integer
        Public Sesion As Sesion
        Public CatalogoInicial As String
        Public Puntos As Integer
        Public ContadorDdl As Integer
        Public EnUso As New HashSet(Of SqliteCommand)
        Public FirmasRegistro As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        ''' <summary>Running a RESTORE's script: the objects come back as a backup holds them, without checking them again.</summary>
        Public Restaurando As Boolean
    End Class

    Friend Class Variable
        Public Tipo As TipoT
        Public Valor As Object = DBNull.Value
    End Class

    Friend Class Argumento
        Public Nombre As String
        Public Valor As Object
        Public Tipo As TipoT
        Public Salida As Boolean
    End Class

    Friend Class InfoTrigger
        Public Tabla As Objeto
        Public Ins As String
        Public Del As String
        Public Columnas As HashSet(Of String)
        Public Todas As Boolean
    End Class

    ''' <summary>One frame of execution: a batch, a procedure, a function or a trigger.</summary>
    Friend Class Contexto
        Public Vars As New Dictionary(Of String, Variable)(StringComparer.OrdinalIgnoreCase)
        Public Cat As Catalogo
        Public Resultados As List(Of ResultadoSql)
        Public Trigger As InfoTrigger
        Public EnProcedimiento As Boolean
        Public EnFuncion As Boolean
        Public Sesion As Sesion
        ''' <summary>Table variables (a table-valued function's result), kept as SQLite temporary tables.</summary>
        Public Tablas As New Dictionary(Of String, Objeto)(StringComparer.OrdinalIgnoreCase)
    End Class

    Friend Class Cursor
        Public Nombre As String
        Public Definicion As SelectStatement
        Public Filas As List(Of Object())
        Public Tipos As List(Of TipoT)
        Public Posicion As Integer
        Public Abierto As Boolean
    End Class

    Private Function Estado(s As Sesion) As EstadoSesion
        Dim E = TryCast(s.Estado, EstadoSesion)
        If E Is Nothing Then
            E = New EstadoSesion With {.Sesion = s, .CatalogoInicial = s.Catalogo}
            s.Estado = E
            Sesiones.Add(E)
        End If
        E.Sesion = s
        Return E
    End Function

    Private Function CatalogoSesion(s As Sesion) As Catalogo
        Dim n = If(String.IsNullOrEmpty(s.Catalogo), "master", s.Catalogo)
        Dim c As Catalogo = Nothing
        If Not Catalogos.TryGetValue(n, c) Then
            Throw New ErrorTsql(4060, "No se puede abrir la base de datos """ & n & """ solicitada por el inicio de sesión. Error de inicio de sesión.") With {.Severidad = 11}
        End If
        Return c
    End Function

    Friend Function TipoDeParametro(p As ParametroSql) As TipoT
        Dim n = If(p.TipoSql, "").ToLowerInvariant()
        Dim t = TipoDeNombre(n, Nothing)
        If t Is Nothing Then t = New TipoT("nvarchar", 4000)
        If t.EsTexto OrElse t.EsBinario Then t.Longitud = If(p.Longitud <> 0, p.Longitud, If(t.EsTexto, 4000, -1))
        If t.Nombre = "nvarchar" OrElse t.Nombre = "nchar" Then
            If t.Longitud > 4000 Then t.Longitud = -1
        End If
        If t.EsDecimal AndAlso t.Nombre <> "money" Then
            t.Precision = If(p.Precision = 0, 38, p.Precision) : t.Escala = p.Escala
            If p.Precision = 0 AndAlso TypeOf p.Valor Is Decimal Then
                t.Escala = (Decimal.GetBits(CDec(p.Valor))(3) >> 16) And &HFF
            End If
        End If
        If t.EsTexto AndAlso p.Valor IsNot Nothing AndAlso Not (TypeOf p.Valor Is String) AndAlso p.Valor IsNot DBNull.Value Then
            p.Valor = ATexto(p.Valor)
        End If
        Return t
    End Function

    ''' <summary>A value as the client gets it back: the engine's values are already in their .NET form; Nothing becomes DBNull.Value.</summary>
    Private Shared Function ValorCliente(v As Object) As Object
        If v Is Nothing Then Return DBNull.Value
        Return v
    End Function
#End Region

#Region "Errores"
    ''' <summary>An error of SQL Server: its number and text; AbortaLote ends the batch.</summary>
    Friend Class ErrorTsql
        Inherits Exception
        Public Numero As Integer
        Public Severidad As Byte = 16
        Public EstadoError As Byte = 1
        Public AbortaLote As Boolean
        Public Procedimiento As String = ""
        Public Linea As Integer = 1
        Public Sub New(numero As Integer, texto As String, Optional abortaLote As Boolean = False)
            MyBase.New(texto)
            Me.Numero = numero
            Me.AbortaLote = abortaLote
        End Sub
    End Class

    ''' <summary>RETURN inside a procedure or function.</summary>
    Friend Class Retorno
        Inherits Exception
        Public Valor As Object
    End Class

    Friend Shared Function Mensaje(e As ErrorTsql) As ResultadoSql
        Return New ResultadoSql With {.Mensaje = New ErrorSql With {.Numero = e.Numero, .Severidad = e.Severidad, .Estado = e.EstadoError,
                                    .Texto = e.Message, .Procedimiento = e.Procedimiento, .Linea = e.Linea}}
    End Function

    Friend Shared Function NoValido(nombre As String) As ErrorTsql
        Return New ErrorTsql(208, "El nombre de objeto '" & nombre & "' no es válido.", True)
    End Function
#End Region

#Region "Conexión SQLite"
    Friend Function Conexion(E As EstadoSesion) As SqliteConnection
        If E.Cn IsNot Nothing Then Return E.Cn
        Dim cn As New SqliteConnection("Data Source=:memory:;Pooling=False")
        cn.Open()
        RegistraFunciones(cn, E)
        Using c = cn.CreateCommand()
            c.CommandText = "PRAGMA legacy_alter_table=ON; PRAGMA recursive_triggers=OFF; PRAGMA foreign_keys=OFF; PRAGMA temp_store=MEMORY"
            c.ExecuteNonQuery()
        End Using
        E.Cn = cn
        E.Adjuntos.Clear()
        E.FirmasRegistro.Clear()
        Adjunta(E, Catalogos("master"))
        Return cn
    End Function

    ''' <summary>Makes a catalog's file reachable in the session's SQLite connection under the catalog's name.</summary>
    Friend Sub Adjunta(E As EstadoSesion, c As Catalogo)
        If E.Cn Is Nothing Then Conexion(E)
        If E.Adjuntos.Contains(c.Nombre) Then Return
        Dim enTx = SQLitePCL.raw.sqlite3_get_autocommit(E.Cn.Handle) = 0
        If enTx Then
            ' SQL Server lets one transaction reach any database. Here, a catalog that was not
            ' attached before the transaction began raises error 7202 and ends the batch.
            Throw New ErrorTsql(7202, "No se puede usar la base de datos '" & c.Nombre & "' dentro de esta transacción: ábrala antes de la transacción.", True)
        End If
        ' The number of catalogs reachable at once in a session is capped here. SQL Server has no
        ' such cap on the databases one session can use.
        If E.Adjuntos.Count >= 9 Then
            ' Leaves out a catalog no statement of this session needs now.
            Dim fuera = E.Adjuntos.FirstOrDefault(Function(x) Not x.Equals("master", StringComparison.OrdinalIgnoreCase))
            If fuera IsNot Nothing Then Desadjunta(E, fuera)
        End If
        Using cmd = E.Cn.CreateCommand()
            cmd.CommandText = "ATTACH DATABASE @f AS " & Q(c.Nombre)
            cmd.Parameters.AddWithValue("@f", c.Archivo)
            cmd.ExecuteNonQuery()
            cmd.Parameters.Clear()
            ' busy_timeout makes a session wait up to 10 seconds for another connection's lock
            ' before failing with error 1222. SQL Server by default waits without limit unless SET
            ' LOCK_TIMEOUT is used.
            cmd.CommandText = "PRAGMA " & Q(c.Nombre) & ".synchronous=NORMAL; PRAGMA " & Q(c.Nombre) & ".busy_timeout=10000"
            cmd.ExecuteNonQuery()
        End Using
        E.Adjuntos.Add(c.Nombre)
        If c.Objetos Is Nothing Then CargaCatalogo(c, E.Cn)
    End Sub

    Private Sub Desadjunta(E As EstadoSesion, nombre As String)
        For Each c In E.Comandos.Values : c.Dispose() : Next
        E.Comandos.Clear()
        For Each k In E.FirmasRegistro.Keys.ToList()
            If k.StartsWith(nombre & ".", StringComparison.OrdinalIgnoreCase) Then E.FirmasRegistro.Remove(k)
        Next
        ' The temporary triggers that gather INSERTED/DELETED rows on that catalog's tables go first.
        Dim sufijo = "_" & nombre.ToUpperInvariant() & "_"
        For Each f In SqliteFilas(E, "SELECT name FROM temp.sqlite_master WHERE type = 'trigger'")
            Dim n = CStr(f(0))
            If n.StartsWith("__t") AndAlso n.Substring(4).StartsWith(sufijo, StringComparison.OrdinalIgnoreCase) Then Sqlite(E, "DROP TRIGGER temp." & Q(n))
        Next
        Using cmd = E.Cn.CreateCommand()
            cmd.CommandText = "DETACH DATABASE " & Q(nombre)
            cmd.ExecuteNonQuery()
        End Using
        E.Adjuntos.Remove(nombre)
    End Sub

    ''' <summary>An identifier quoted for SQLite.</summary>
    Friend Shared Function Q(n As String) As String
        Return """" & n.Replace("""", """""") & """"
    End Function

    ''' <summary>A string literal for SQLite.</summary>
    Friend Shared Function L(s As String) As String
        Return "'" & s.Replace("'", "''") & "'"
    End Function

    ''' <summary>Runs SQL with no result; parameters as name/value pairs.</summary>
    Friend Function Sqlite(E As EstadoSesion, sql As String, ParamArray pares() As Object) As Integer
        Dim cmd = ComandoAux(E, sql, pares)
        Try
            Return cmd.ExecuteNonQuery()
        Catch ex As SqliteException
            Throw TraduceError(E, ex, Nothing, "")
        Finally
            SueltaAux(E, cmd, pares)
        End Try
    End Function

    Friend Function SqliteFilas(E As EstadoSesion, sql As String, ParamArray pares() As Object) As List(Of Object())
        Dim r As New List(Of Object())
        Dim cmd = ComandoAux(E, sql, pares)
        Try
            Using rd = cmd.ExecuteReader()
                While rd.Read()
                    Dim f(rd.FieldCount - 1) As Object
                    rd.GetValues(f)
                    r.Add(f)
                End While
            End Using
        Catch ex As SqliteException
            Throw TraduceError(E, ex, Nothing, "")
        Finally
            SueltaAux(E, cmd, pares)
        End Try
        Return r
    End Function

    ''' <summary>A command for the engine's own SQL; those with parameters are prepared once and kept.</summary>
    Private Function ComandoAux(E As EstadoSesion, sql As String, pares() As Object) As SqliteCommand
        Dim cmd As SqliteCommand = Nothing
        If pares.Length = 0 OrElse Not E.Comandos.TryGetValue(sql, cmd) OrElse E.EnUso.Contains(cmd) Then
            cmd = Conexion(E).CreateCommand()
            cmd.CommandText = sql
            cmd.CommandTimeout = 30
            For i = 0 To pares.Length - 2 Step 2
                cmd.Parameters.Add(New SqliteParameter(CStr(pares(i)), DBNull.Value))
            Next
            If pares.Length > 0 AndAlso Not E.Comandos.ContainsKey(sql) Then E.Comandos(sql) = cmd
        End If
        For i = 0 To pares.Length - 2 Step 2
            cmd.Parameters(i \ 2).Value = If(pares(i + 1), DBNull.Value)
        Next
        E.EnUso.Add(cmd)
        Return cmd
    End Function

    Private Shared Sub SueltaAux(E As EstadoSesion, cmd As SqliteCommand, pares() As Object)
        E.EnUso.Remove(cmd)
        If pares.Length = 0 Then cmd.Dispose()
    End Sub

    ''' <summary>A SQLite failure as the SQL Server error the client expects.</summary>
    Friend Function TraduceError(E As EstadoSesion, ex As SqliteException, tabla As Objeto, operacion As String) As ErrorTsql
        If E.ErrorFuncion IsNot Nothing Then
            Dim f = E.ErrorFuncion
            E.ErrorFuncion = Nothing
            If TypeOf f Is ErrorTsql Then Return CType(f, ErrorTsql)
            Return New ErrorTsql(50000, f.Message)
        End If
        Dim m = ex.Message
        Dim p = m.IndexOf("TSQL|", StringComparison.Ordinal)
        If p >= 0 Then
            Dim resto = m.Substring(p + 5)
            Dim b = resto.IndexOf("|"c)
            Dim num = CInt(resto.Substring(0, b))
            Dim texto = resto.Substring(b + 1)
            If texto.EndsWith("'.") Then texto = texto.Substring(0, texto.Length - 2)
            Return New ErrorTsql(num, texto)
        End If
        If m.Contains("UNIQUE constraint failed") Then Return ErrorUnico(m, tabla)
        If m.Contains("NOT NULL constraint failed") Then
            Dim cols = m.Substring(m.IndexOf("failed:") + 7).Trim().TrimEnd("'"c, "."c)
            Dim tn = cols.Split("."c)(0), cn = cols.Substring(cols.IndexOf("."c) + 1)
            Dim cat = If(tabla IsNot Nothing, tabla.Catalogo.Nombre, "")
            ' The schema is always written as dbo, whereas SQL Server names the table's own
            ' schema.
            Return New ErrorTsql(515, "No se puede insertar el valor NULL en la columna '" & cn & "', tabla '" & cat & ".dbo." & tn & "'. La columna no admite valores NULL. Error de " & If(operacion = "", "INSERT", operacion) & ".")
        End If
        If ex.SqliteErrorCode = SQLitePCL.raw.SQLITE_BUSY OrElse ex.SqliteErrorCode = SQLitePCL.raw.SQLITE_LOCKED Then
            Return New ErrorTsql(1222, "Se superó el tiempo de espera de la solicitud de bloqueo.")
        End If
        If m.Contains("no such table") Then
            Dim n = m.Substring(m.IndexOf("no such table:") + 14).Trim().TrimEnd("'"c, "."c)
            Return NoValido(n)
        End If
        If m.Contains("no such column") Then
            Dim n = m.Substring(m.IndexOf("no such column:") + 15).Trim().TrimEnd("'"c, "."c)
            Return New ErrorTsql(207, "El nombre de columna '" & n & "' no es válido.", True)
        End If
        ' Any SQLite failure not recognised above comes out as error 50000 with SQLite's own text
        ' and ends the batch. SQL Server keeps that number for errors raised by user code.
        Return New ErrorTsql(50000, "Error del motor: " & m, True)
    End Function

    Private Function ErrorUnico(m As String, tabla As Objeto) As ErrorTsql
        Dim cols = m.Substring(m.IndexOf("failed:") + 7).Trim().TrimEnd("'"c, "."c)
        Dim partes = cols.Split(","c).Select(Function(x) x.Trim()).ToList()
        Dim tn = partes(0).Split("."c)(0)
        Dim nombres = partes.Select(Function(x) x.Substring(x.IndexOf("."c) + 1)).ToList()
        Dim t = tabla
        If t Is Nothing OrElse Not t.Nombre.Equals(tn, StringComparison.OrdinalIgnoreCase) Then
            t = Nothing
            For Each c In Catalogos.Values
                If c.Objetos IsNot Nothing AndAlso c.Objetos.ContainsKey(tn) AndAlso c.Objetos(tn).Tipo = "U" Then t = c.Objetos(tn) : Exit For
            Next
        End If
        If t IsNot Nothing Then
            For Each ix In t.Indices
                If ix.Unico AndAlso ix.Columnas.Count = nombres.Count AndAlso ix.Columnas.All(Function(c) nombres.Contains(c, StringComparer.OrdinalIgnoreCase)) Then
                    If ix.Restriccion IsNot Nothing Then
                        ' These messages end at the object and index names. SQL Server's 2627 and
                        ' 2601 texts also give the duplicate key value.
                        Return New ErrorTsql(2627, "Infracción de la restricción " & If(ix.Restriccion.Tipo = "PK", "PRIMARY KEY", "UNIQUE KEY") & " '" & ix.Nombre & "'. No se puede insertar una clave duplicada en el objeto 'dbo." & t.Nombre & "'.")
                    End If
                    Return New ErrorTsql(2601, "No se puede insertar una fila de clave duplicada en el objeto 'dbo." & t.Nombre & "' con índice único '" & ix.Nombre & "'.")
                End If
            Next
        End If
        Return New ErrorTsql(2601, "No se puede insertar una fila de clave duplicada en el objeto 'dbo." & tn & "'.")
    End Function
#End Region

#Region "Transacciones"
    Friend Sub IniciaTransaccion(E As EstadoSesion)
        Conexion(E)
        If E.TranCount = 0 Then
            ' Every catalog is made reachable first: SQLite attaches no file inside a transaction.
            For Each c In Catalogos.Values.ToList()
                If E.Adjuntos.Count >= 9 Then Exit For
                If Not E.Adjuntos.Contains(c.Nombre) AndAlso File.Exists(c.Archivo) Then Adjunta(E, c)
            Next
            If SQLitePCL.raw.sqlite3_get_autocommit(E.Cn.Handle) <> 0 Then Sqlite(E, "BEGIN")
        End If
        E.TranCount += 1
    End Sub

    Friend Sub ConfirmaTransaccion(E As EstadoSesion)
        If E.TranCount = 0 Then
            Throw New ErrorTsql(3902, "La solicitud COMMIT TRANSACTION no tiene la correspondiente BEGIN TRANSACTION.")
        End If
        E.TranCount -= 1
        If E.TranCount = 0 Then
            If E.Puntos <= 0 AndAlso SQLitePCL.raw.sqlite3_get_autocommit(E.Cn.Handle) = 0 Then Sqlite(E, "COMMIT")
            E.CatalogosDdl.Clear()
        End If
    End Sub

    Friend Sub AnulaTransaccion(E As EstadoSesion)
        If E.Cn IsNot Nothing AndAlso SQLitePCL.raw.sqlite3_get_autocommit(E.Cn.Handle) = 0 Then
            Using cmd = E.Cn.CreateCommand()
                cmd.CommandText = "ROLLBACK"
                cmd.ExecuteNonQuery()
            End Using
        End If
        E.TranCount = 0
        RecargaTrasAnular(E)
        E.CatalogosDdl.Clear()
    End Sub

    ''' <summary>After a rollback, the catalogs whose objects changed are read again from their files.</summary>
    Friend Sub RecargaTrasAnular(E As EstadoSesion)
        If E.CatalogosDdl.Count = 0 Then Return
        For Each n In E.CatalogosDdl
            Dim c As Catalogo = Nothing
            If Catalogos.TryGetValue(n, c) Then
                If File.Exists(c.Archivo) Then CargaCatalogo(c, E.Cn) Else Catalogos.Remove(n)
            End If
        Next
        VersionEsquema += 1
        E.FirmasRegistro.Clear()
    End Sub

    ''' <summary>Runs an action as one statement: all of its changes stay, or none.</summary>
    Friend Sub Atomico(E As EstadoSesion, accion As Action)
        Conexion(E)
        E.Puntos += 1
        Dim nombre = "p" & E.Puntos
        Dim ddlAntes = E.ContadorDdl
        Dim abrio = SQLitePCL.raw.sqlite3_get_autocommit(E.Cn.Handle) <> 0
        Sqlite(E, "SAVEPOINT " & nombre)
        Try
            accion()
            E.Puntos -= 1
            If SQLitePCL.raw.sqlite3_get_autocommit(E.Cn.Handle) = 0 AndAlso Not E.AnuladaEnTrigger Then
                Sqlite(E, "RELEASE " & nombre)
            End If
            If abrio AndAlso E.TranCount = 0 Then E.CatalogosDdl.Clear()
        Catch ex As Exception
            E.Puntos -= 1
            If SQLitePCL.raw.sqlite3_get_autocommit(E.Cn.Handle) = 0 Then
                Try
                    Sqlite(E, "ROLLBACK TO " & nombre)
                    Sqlite(E, "RELEASE " & nombre)
                Catch
                End Try
            End If
            If E.ContadorDdl <> ddlAntes Then RecargaTrasAnular(E)
            If abrio AndAlso E.TranCount = 0 Then E.CatalogosDdl.Clear()
            Throw
        End Try
    End Sub
#End Region

End Class
