' Stand-in for SQL Server's engine: runs T-SQL statements one by one (control flow, variables, cursors,
' queries, changes with their triggers, procedures and functions) over the session's SQLite connection.
Imports Microsoft.SqlServer.TransactSql.ScriptDom

Partial Public Class Motor

    Private ReadOnly Traducciones As New System.Runtime.CompilerServices.ConditionalWeakTable(Of TSqlFragment, Traduccion)
    Private ReadOnly Parser As New TSql160Parser(True)

#Region "Análisis"
    Friend Function Analiza(texto As String) As TSqlScript
        Dim errores As IList(Of ParseError) = Nothing
        Dim f = Parser.Parse(New StringReader(texto), errores)
        If errores IsNot Nothing AndAlso errores.Count > 0 Then
            ' The first upgrade steps were written for Access: a table made with no columns (the next ALTERs
            ' add them) and DOUBLE as a column type. Read as T-SQL, they parse.
            Dim jet = TextoJet(texto)
            If jet IsNot Nothing Then
                Dim e2 As IList(Of ParseError) = Nothing
                Dim f2 = Parser.Parse(New StringReader(jet), e2)
                If e2 Is Nothing OrElse e2.Count = 0 Then Return CType(f2, TSqlScript)
            End If
            Dim pe = errores(0)
            If pe.Message.IndexOf("quotation", StringComparison.OrdinalIgnoreCase) >= 0 OrElse pe.Message.IndexOf("comilla", StringComparison.OrdinalIgnoreCase) >= 0 Then
                Dim resto = If(pe.Offset < texto.Length, texto.Substring(pe.Offset).TrimStart("'"c, "N"c), "")
                Throw New ErrorTsql(105, "Falta la comilla de cierre después de la cadena de caracteres '" & resto & "'.", True) With {.Severidad = 15, .Linea = pe.Line}
            End If
            Dim cerca = ""
            If pe.Offset >= 0 AndAlso pe.Offset < texto.Length Then
                cerca = Text.RegularExpressions.Regex.Match(texto.Substring(pe.Offset), "^(\w+|\S)").Value
            End If
            If cerca = "" Then cerca = Text.RegularExpressions.Regex.Match(texto.TrimEnd(), "(\w+|\S)$").Value
            Throw New ErrorTsql(102, "Sintaxis incorrecta cerca de '" & cerca & "'.", True) With {.Severidad = 15, .Linea = pe.Line}
        End If
        Return CType(f, TSqlScript)
    End Function

    Friend Const ColumnaVacia As String = "__vacia"

    Private Shared Function TextoJet(texto As String) As String
        Dim m = Text.RegularExpressions.Regex.Match(texto, "^\s*CREATE\s+TABLE\s+(\[?[\w#]+\]?(\.\[?\w+\]?)*)\s*;?\s*$", Text.RegularExpressions.RegexOptions.IgnoreCase)
        If m.Success Then Return "CREATE TABLE " & m.Groups(1).Value & " (" & ColumnaVacia & " INT NULL)"
        If Not Text.RegularExpressions.Regex.IsMatch(texto, "^\s*(CREATE|ALTER)\s+TABLE\b", Text.RegularExpressions.RegexOptions.IgnoreCase) Then Return Nothing
        ' DOUBLE outside quoted text, not followed by PRECISION.
        Dim partes = texto.Split("'"c)
        Dim cambio = False
        For i = 0 To partes.Length - 1 Step 2
            Dim n = Text.RegularExpressions.Regex.Replace(partes(i), "\bDOUBLE\b(?!\s+PRECISION)", "FLOAT", Text.RegularExpressions.RegexOptions.IgnoreCase)
            If n <> partes(i) Then partes(i) = n : cambio = True
        Next
        Return If(cambio, String.Join("'", partes), Nothing)
    End Function

    Friend Function ExpresionDeTexto(texto As String) As ScalarExpression
        Dim errores As IList(Of ParseError) = Nothing
        Dim x = Parser.ParseExpression(New StringReader(texto), errores)
        If errores IsNot Nothing AndAlso errores.Count > 0 Then Throw New ErrorTsql(102, "Sintaxis incorrecta cerca de '" & texto & "'.", True)
        Return x
    End Function

    Friend Function CondicionDeTexto(texto As String) As BooleanExpression
        Dim st = Analiza("IF " & texto & " PRINT 1").Batches(0).Statements(0)
        Return CType(st, IfStatement).Predicate
    End Function

    ''' <summary>The T-SQL type a declaration names.</summary>
    Friend Function Tipo(d As DataTypeReference) As TipoT
        If d Is Nothing Then Return Nothing
        Dim nombre = d.Name.BaseIdentifier.Value
        Dim args As New List(Of String)
        Dim pd = TryCast(d, ParameterizedDataTypeReference)
        If pd IsNot Nothing Then
            For Each p In pd.Parameters
                args.Add(If(TypeOf p Is MaxLiteral, "max", p.Value))
            Next
        End If
        Dim t = TipoDeNombre(nombre, args)
        If t Is Nothing Then
            Throw New ErrorTsql(2715, "Columna, parámetro o variable: no se encuentra el tipo de datos " & nombre & ".", True)
        End If
        Return t
    End Function
#End Region

#Region "Lotes"
    Friend Sub EjecutaTexto(E As EstadoSesion, texto As String, ctx As Contexto)
        Dim script = Analiza(texto)
        For Each lote In script.Batches
            Try
                EjecutaLista(E, lote.Statements, ctx)
            Catch r As Retorno
            Catch ex As ErrorTsql When script.Batches.Count > 1
                ctx.Resultados.Add(Mensaje(ex))
                E.UltimoError = ex.Numero
            End Try
        Next
    End Sub

    ''' <summary>Runs statements in order; an error that ends only its statement lets the next one run.</summary>
    Friend Sub EjecutaLista(E As EstadoSesion, sentencias As IEnumerable(Of TSqlStatement), ctx As Contexto)
        For Each st In sentencias
            Try
                Sentencia(E, st, ctx)
            Catch ex As ErrorTsql
                E.UltimoError = ex.Numero
                If ex.AbortaLote OrElse ctx.EnFuncion OrElse ctx.Trigger IsNot Nothing Then
                    If ctx.Trigger IsNot Nothing Then ex.AbortaLote = True
                    Throw
                End If
                ctx.Resultados.Add(Mensaje(ex))
                ' As SQL Server, the statement it ends is reported after the error (the program cuts its messages there).
                If TypeOf st Is DataModificationStatement Then ctx.Resultados.Add(New ResultadoSql With {.Mensaje = New ErrorSql With {.Numero = 3621, .Severidad = 0, .Estado = 1, .Texto = "Se terminó la instrucción."}})
            End Try
        Next
    End Sub

    Friend Sub Sentencia(E As EstadoSesion, st As TSqlStatement, ctx As Contexto)
        Select Case True
            Case TypeOf st Is SelectStatement : Seleccion(E, ctx, CType(st, SelectStatement))
            Case TypeOf st Is InsertStatement, TypeOf st Is UpdateStatement, TypeOf st Is DeleteStatement
                Dml(E, ctx, CType(st, DataModificationStatement))
            Case TypeOf st Is IfStatement
                Dim i = CType(st, IfStatement)
                If Condicion(E, ctx, i.Predicate) Then
                    Sentencia(E, i.ThenStatement, ctx)
                ElseIf i.ElseStatement IsNot Nothing Then
                    Sentencia(E, i.ElseStatement, ctx)
                End If
            Case TypeOf st Is BeginEndBlockStatement
                EjecutaLista(E, CType(st, BeginEndBlockStatement).StatementList.Statements, ctx)
            Case TypeOf st Is WhileStatement
                Dim w = CType(st, WhileStatement)
                While Condicion(E, ctx, w.Predicate)
                    Sentencia(E, w.Statement, ctx)
                End While
            Case TypeOf st Is DeclareVariableStatement
                For Each d In CType(st, DeclareVariableStatement).Declarations
                    Dim t = Tipo(d.DataType)
                    Dim v As Variable = Nothing
                    ' A second DECLARE of a name already held keeps the variable and its value and
                    ' only sets it again when the DECLARE has a value. SQL Server keeps the value
                    ' in the same way when a loop passes the same DECLARE again, but it rejects
                    ' two DECLAREs of one name in a batch with error 134.
                    If Not ctx.Vars.TryGetValue(d.VariableName.Value, v) Then
                        v = New Variable With {.Tipo = t}
                        ctx.Vars(d.VariableName.Value) = v
                    End If
                    If d.Value IsNot Nothing Then v.Valor = Convierte(Evalua(E, ctx, d.Value, Nothing), t)
                Next
            Case TypeOf st Is SetVariableStatement : AsignaVariable(E, ctx, CType(st, SetVariableStatement))
            Case TypeOf st Is ReturnStatement
                Dim r = CType(st, ReturnStatement)
                Throw New Retorno With {.Valor = If(r.Expression Is Nothing, Nothing, Evalua(E, ctx, r.Expression, Nothing))}
            Case TypeOf st Is RaiseErrorStatement : Raiserror(E, ctx, CType(st, RaiseErrorStatement))
            Case TypeOf st Is RollbackTransactionStatement
                If ctx.Trigger IsNot Nothing Then
                    AnulaTransaccion(E)
                    E.AnuladaEnTrigger = True
                ElseIf E.TranCount = 0 Then
                    Throw New ErrorTsql(3903, "La solicitud ROLLBACK TRANSACTION no tiene la correspondiente BEGIN TRANSACTION.")
                Else
                    AnulaTransaccion(E)
                End If
            Case TypeOf st Is PredicateSetStatement
                Dim ps = CType(st, PredicateSetStatement)
                ' Only NOCOUNT is honoured among these SET options. Others, such as ANSI_NULLS or
                ' XACT_ABORT, are accepted and ignored here, whereas SQL Server applies them to
                ' the session.
                If (ps.Options And SetOptions.NoCount) <> 0 Then E.NoCount = ps.IsOn
            Case TypeOf st Is SetRowCountStatement
                E.LimiteFilas = CInt(AEntero(Evalua(E, ctx, CType(st, SetRowCountStatement).NumberRows, Nothing)))
            Case TypeOf st Is DbccStatement
                ' DBCC SHRINKFILE: the SQLite files need nothing of it.
            Case TypeOf st Is ExecuteStatement : Exec(E, ctx, CType(st, ExecuteStatement))
            Case TypeOf st Is DeclareCursorStatement : DeclaraCursor(E, ctx, CType(st, DeclareCursorStatement))
            Case TypeOf st Is OpenCursorStatement : AbreCursor(E, ctx, CType(st, OpenCursorStatement).Cursor)
            Case TypeOf st Is FetchCursorStatement : LeeCursor(E, ctx, CType(st, FetchCursorStatement))
            Case TypeOf st Is CloseCursorStatement
                ' Closing a cursor that is not open simply leaves it closed here. SQL Server
                ' raises error 16917 instead.
                BuscaCursor(E, CType(st, CloseCursorStatement).Cursor).Abierto = False
                E.RowCount = 0
            Case TypeOf st Is DeallocateCursorStatement
                Dim c = BuscaCursor(E, CType(st, DeallocateCursorStatement).Cursor)
                E.Cursores.Remove(c.Nombre)
                E.RowCount = 0
            Case Else
                Ddl(E, ctx, st)
        End Select
        ' As SQL Server, @@ERROR tells of the last statement only: one that ran clears it.
        If TypeOf st Is SelectStatement OrElse TypeOf st Is DataModificationStatement OrElse TypeOf st Is SetVariableStatement Then E.UltimoError = 0
    End Sub
#End Region

#Region "Traducción y ejecución"
    ''' <summary>The translation of a fragment, reused while no object changed.</summary>
    Friend Function Traduce(E As EstadoSesion, ctx As Contexto, f As TSqlFragment, hacer As Func(Of Traductor, Traduccion)) As Traduccion
        Dim tr As Traduccion = Nothing
        If Traducciones.TryGetValue(f, tr) AndAlso tr.Version = VersionEsquema AndAlso tr.Limite = E.LimiteFilas AndAlso tr.Cat Is ctx.Cat Then
            For Each c In tr.Catalogos : Adjunta(E, c) : Next
            If TiposIguales(tr, ctx) Then Return tr
        End If
        Dim t As New Traductor(Me, E, ctx, ctx.Cat) With {.Parametriza = True}
        tr = hacer(t)
        tr.Limite = E.LimiteFilas
        tr.Cat = ctx.Cat
        tr.TiposVars = tr.Vars.Select(Function(v) TipoVar(E, ctx, v)).ToList()
        If tr.Cacheable Then
            Traducciones.Remove(f)
            Traducciones.Add(f, tr)
        End If
        Return tr
    End Function

    Private Function TiposIguales(tr As Traduccion, ctx As Contexto) As Boolean
        For i = 0 To tr.Vars.Count - 1
            Dim v As Variable = Nothing
            If tr.Vars(i).StartsWith("@@") Then Continue For
            If Not ctx.Vars.TryGetValue(tr.Vars(i), v) Then Return False
            If v.Tipo IsNot tr.TiposVars(i) AndAlso (v.Tipo Is Nothing OrElse tr.TiposVars(i) Is Nothing OrElse v.Tipo.ToString() <> tr.TiposVars(i).ToString()) Then Return False
        Next
        Return True
    End Function

    Private Function TipoVar(E As EstadoSesion, ctx As Contexto, nombre As String) As TipoT
        Dim v As Variable = Nothing
        If ctx.Vars.TryGetValue(nombre, v) Then Return v.Tipo
        Return Nothing
    End Function

    Private Function ValorVar(E As EstadoSesion, ctx As Contexto, nombre As String) As Object
        If nombre.StartsWith("@@") Then
            Select Case nombre.ToUpperInvariant()
                Case "@@ROWCOUNT" : Return E.RowCount
                Case "@@FETCH_STATUS" : Return E.FetchStatus
                Case "@@ERROR" : Return E.UltimoError
            End Select
            ' Any other @@ name, such as @@TRANCOUNT, @@IDENTITY or @@SPID, reads as NULL here.
            ' SQL Server returns its real value.
            Return DBNull.Value
        End If
        Return ctx.Vars(nombre).Valor
    End Function

    ''' <summary>A prepared command for a SQL text; one not in use by a statement still running.</summary>
    Private Function Comando(E As EstadoSesion, sql As String, nVars As Integer, nConst As Integer) As SqliteCommand
        Dim cmd As SqliteCommand = Nothing
        If E.Comandos.TryGetValue(sql, cmd) AndAlso Not E.EnUso.Contains(cmd) Then
            E.EnUso.Add(cmd)
            Return cmd
        End If
        cmd = Conexion(E).CreateCommand()
        cmd.CommandText = sql
        cmd.CommandTimeout = 0
        For i = 0 To nVars - 1
            cmd.Parameters.Add(New SqliteParameter("@v" & i, DBNull.Value))
        Next
        For i = 0 To nConst - 1
            cmd.Parameters.Add(New SqliteParameter("@k" & i, DBNull.Value))
        Next
        If Not E.Comandos.ContainsKey(sql) Then
            If E.Comandos.Count > 500 Then
                For Each c In E.Comandos.Values.Where(Function(x) Not E.EnUso.Contains(x)).ToList() : c.Dispose() : Next
                E.Comandos = E.Comandos.Where(Function(kv) E.EnUso.Contains(kv.Value)).ToDictionary(Function(kv) kv.Key, Function(kv) kv.Value)
            End If
            E.Comandos(sql) = cmd
        End If
        E.EnUso.Add(cmd)
        Return cmd
    End Function

    Private Sub Vincula(E As EstadoSesion, ctx As Contexto, cmd As SqliteCommand, tr As Traduccion)
        For i = 0 To tr.Vars.Count - 1
            cmd.Parameters(i).Value = AlmacenT(ValorVar(E, ctx, tr.Vars(i)), Nothing)
        Next
        If tr.Constantes IsNot Nothing Then
            For i = 0 To tr.Constantes.Count - 1
                cmd.Parameters(tr.Vars.Count + i).Value = tr.Constantes(i)
            Next
        End If
    End Sub

    ''' <summary>A SQLite temporary table standing for a table-valued function's result.</summary>
    Friend Function TablaTemporal(E As EstadoSesion, nombre As String, cols As List(Of Columna)) As Objeto
        Sqlite(E, "DROP TABLE IF EXISTS temp." & Q(nombre))
        Sqlite(E, "CREATE TEMP TABLE " & Q(nombre) & " (" & String.Join(", ", cols.Select(Function(c) Q(c.Nombre) & " " & c.Tipo.TipoSqlite())) & ")")
        Return New Objeto With {.Nombre = nombre, .Tipo = "S", .Fisico = nombre, .Columnas = cols, .Indices = New List(Of Indice), .Catalogo = Catalogos("master")}
    End Function

    ''' <summary>Runs the table-valued functions a statement reads, leaving their rows in their temporary tables.</summary>
    Private Sub EjecutaPrevios(E As EstadoSesion, ctx As Contexto, tr As Traduccion)
        If tr.Previos Is Nothing OrElse tr.Previos.Count = 0 Then Return
        For Each p In tr.Previos
            Dim args As New List(Of Object)
            If p.Args.Count > 0 Then
                Dim t2 As New Traduccion With {.Sql = "SELECT " & String.Join(", ", p.Args), .Vars = tr.Vars, .Constantes = tr.Constantes}
                Dim f = EjecutaConsulta(E, ctx, t2)
                args.AddRange(f(0))
            End If
            LlamaFuncionTabla(E, p.Funcion, args.ToArray(), p.Tabla)
        Next
    End Sub

    Friend Function EjecutaNoConsulta(E As EstadoSesion, ctx As Contexto, tr As Traduccion) As Integer
        EjecutaPrevios(E, ctx, tr)
        Dim cmd = Comando(E, tr.Sql, tr.Vars.Count, If(tr.Constantes Is Nothing, 0, tr.Constantes.Count))
        Try
            Vincula(E, ctx, cmd, tr)
            E.ErrorFuncion = Nothing
            Return cmd.ExecuteNonQuery()
        Catch ex As SqliteException
            Throw TraduceError(E, ex, tr.Tabla, tr.Operacion)
        Finally
            E.EnUso.Remove(cmd)
        End Try
    End Function

    Friend Function EjecutaConsulta(E As EstadoSesion, ctx As Contexto, tr As Traduccion) As List(Of Object())
        EjecutaPrevios(E, ctx, tr)
        Dim cmd = Comando(E, tr.Sql, tr.Vars.Count, If(tr.Constantes Is Nothing, 0, tr.Constantes.Count))
        Dim filas As New List(Of Object())
        Try
            Vincula(E, ctx, cmd, tr)
            E.ErrorFuncion = Nothing
            Using rd = cmd.ExecuteReader()
                While rd.Read()
                    Dim f(rd.FieldCount - 1) As Object
                    rd.GetValues(f)
                    filas.Add(f)
                End While
            End Using
        Catch ex As SqliteException
            Throw TraduceError(E, ex, tr.Tabla, "")
        Finally
            E.EnUso.Remove(cmd)
        End Try
        Return filas
    End Function

    ''' <summary>The value of an expression with no FROM.</summary>
    Friend Function Evalua(E As EstadoSesion, ctx As Contexto, x As ScalarExpression, ByRef tipo As TipoT) As Object
        If TypeOf x Is VariableReference Then
            Dim v As Variable = Nothing
            If ctx.Vars.TryGetValue(CType(x, VariableReference).Name, v) Then tipo = v.Tipo : Return v.Valor
        End If
        If TypeOf x Is StringLiteral Then tipo = TipoT.Cadena : Return CType(x, StringLiteral).Value
        If TypeOf x Is IntegerLiteral Then
            tipo = TipoT.Entero
            Dim l As Long
            If Long.TryParse(CType(x, IntegerLiteral).Value, l) Then Return If(l <= Integer.MaxValue, CInt(l), CObj(l))
        End If
        If TypeOf x Is NullLiteral Then tipo = Nothing : Return DBNull.Value
        Dim tr = Traduce(E, ctx, x, Function(tt)
                                        Dim ex = tt.Suelta(x)
                                        Dim r = tt.Resultado("SELECT " & ex.Sql)
                                        r.Columnas = New List(Of ColSalida) From {New ColSalida With {.Tipo = ex.Tipo}}
                                        Return r
                                    End Function)
        tipo = tr.Columnas(0).Tipo
        Dim filas = EjecutaConsulta(E, ctx, tr)
        If filas.Count = 0 Then Return DBNull.Value
        Return Convierte(filas(0)(0), tipo)
    End Function

    Friend Function Condicion(E As EstadoSesion, ctx As Contexto, b As BooleanExpression) As Boolean
        Dim tr = Traduce(E, ctx, b, Function(tt) tt.Resultado("SELECT CASE WHEN " & tt.Bool(b) & " THEN 1 ELSE 0 END"))
        Dim filas = EjecutaConsulta(E, ctx, tr)
        Return filas.Count > 0 AndAlso AEntero(filas(0)(0)) = 1
    End Function
#End Region

#Region "Consultas y variables"
    Private Sub Seleccion(E As EstadoSesion, ctx As Contexto, st As SelectStatement)
        ' SQL Server runs SELECT INTO by creating a new table from the query. This stub rejects it
        ' with error 102.
        If st.Into IsNot Nothing Then Throw New ErrorTsql(102, "SELECT INTO no está disponible.", True)
        Dim tr = Traduce(E, ctx, st, Function(tt)
                                         Dim c = tt.Consulta(st.QueryExpression, E.LimiteFilas)
                                         Dim r = tt.Resultado(c.Sql)
                                         r.Columnas = c.Columnas
                                         r.Asignaciones = c.Asignaciones
                                         Return r
                                     End Function)
        Dim filas = EjecutaConsulta(E, ctx, tr)
        E.RowCount = filas.Count
        If tr.Asignaciones IsNot Nothing Then
            For Each f In filas
                For i = 0 To tr.Asignaciones.Count - 1
                    Dim v = ctx.Vars(tr.Asignaciones(i))
                    v.Valor = Convierte(Convierte(f(i), tr.Columnas(i).Tipo), v.Tipo)
                Next
            Next
            Return
        End If
        Dim rs = Resultado(tr.Columnas, filas)
        If E.NoCount Then rs.FilasAfectadas = -1
        ctx.Resultados.Add(rs)
    End Sub

    ''' <summary>A result set in the client's types.</summary>
    Friend Shared Function Resultado(cols As List(Of ColSalida), filas As List(Of Object())) As ResultadoSql
        Dim r As New ResultadoSql With {.Columnas = New List(Of ColumnaSql), .Filas = New List(Of Object()), .FilasAfectadas = filas.Count}
        Dim tipos As New List(Of TipoT)
        For i = 0 To cols.Count - 1
            Dim t = cols(i).Tipo
            If t Is Nothing Then t = TipoDeValores(filas, i)
            tipos.Add(t)
            Dim c As New ColumnaSql With {.Nombre = If(cols(i).Nombre, ""), .Tipo = t.TipoNet()}
            If t.EsTexto Then
                c.Longitud = If(t.Longitud > 0, t.Longitud, If(t.Nombre = "text" OrElse t.Nombre = "ntext" OrElse t.Longitud < 0, -1, 8000))
            ElseIf t.EsBinario Then
                c.Longitud = If(t.Longitud > 0, t.Longitud, -1)
            ElseIf t.EsDecimal Then
                c.Precision = CByte(Math.Min(Math.Max(t.Precision, 1), 38)) : c.Escala = CByte(Math.Min(Math.Max(t.Escala, 0), c.Precision))
            End If
            r.Columnas.Add(c)
        Next
        For Each f In filas
            Dim o(cols.Count - 1) As Object
            For i = 0 To cols.Count - 1
                o(i) = Convierte(f(i), tipos(i))
            Next
            r.Filas.Add(o)
        Next
        Return r
    End Function

    Private Shared Function TipoDeValores(filas As List(Of Object()), i As Integer) As TipoT
        Dim t As TipoT = Nothing
        For Each f In filas
            Dim v = f(i)
            If v Is Nothing OrElse v Is DBNull.Value Then Continue For
            Dim x As TipoT
            If TypeOf v Is Long Then
                x = If(CLng(v) > Integer.MaxValue OrElse CLng(v) < Integer.MinValue, New TipoT("bigint"), TipoT.Entero)
            ElseIf TypeOf v Is Double Then
                x = TipoT.Flotante
            ElseIf TypeOf v Is Byte() Then
                x = New TipoT("varbinary", -1)
            Else
                x = New TipoT("varchar", 8000)
            End If
            t = TipoT.Mayor(t, x)
        Next
        Return If(t, New TipoT("varchar", 8000))
    End Function

    Private Sub AsignaVariable(E As EstadoSesion, ctx As Contexto, st As SetVariableStatement)
        Dim nom = st.Variable.Name
        Dim v As Variable = Nothing
        If Not ctx.Vars.TryGetValue(nom, v) Then Throw New ErrorTsql(137, "Debe declarar la variable escalar """ & nom & """.", True)
        ' SQL Server accepts SET @variable = CURSOR FOR ... for a cursor variable. This stub
        ' refuses it with error 102.
        If st.CursorDefinition IsNot Nothing Then Throw New ErrorTsql(102, "Las variables de cursor no están disponibles.", True)
        v.Valor = Convierte(Evalua(E, ctx, st.Expression, Nothing), v.Tipo)
        E.RowCount = 1
    End Sub

    ''' <summary>RAISERROR (message, severity, state): the program's triggers pass a message text and no arguments.</summary>
    Private Sub Raiserror(E As EstadoSesion, ctx As Contexto, st As RaiseErrorStatement)
        ' The message is used only as text here. A numeric first argument is not looked up as a
        ' message number, and printf-style placeholders are not filled with arguments as SQL
        ' Server does. The number is always 50000. Severity 20 or more only yields a message here,
        ' whereas SQL Server ends the connection.
        Dim msg = Evalua(E, ctx, st.FirstParameter, Nothing)
        Dim sev = CInt(AEntero(Evalua(E, ctx, st.SecondParameter, Nothing)))
        Dim est = CInt(AEntero(Evalua(E, ctx, st.ThirdParameter, Nothing)))
        E.UltimoError = 50000
        ctx.Resultados.Add(New ResultadoSql With {.Mensaje = New ErrorSql With {.Numero = 50000, .Severidad = CByte(Math.Max(0, Math.Min(sev, 25))), .Estado = CByte(Math.Max(0, Math.Min(est, 255))), .Texto = If(msg Is DBNull.Value, "", ATexto(msg))}})
    End Sub
#End Region

#Region "Cursores"
    Private Sub DeclaraCursor(E As EstadoSesion, ctx As Contexto, st As DeclareCursorStatement)
        Dim n = st.Name.Value
        If E.Cursores.ContainsKey(n) Then Throw New ErrorTsql(16915, "Ya existe un cursor con el nombre '" & n & "'.")
        ' Only the SELECT of the definition is kept. Cursor options such as SCROLL, STATIC, KEYSET
        ' or DYNAMIC are ignored here, while SQL Server honours them.
        E.Cursores(n) = New Cursor With {.Nombre = n, .Definicion = st.CursorDefinition.Select}
    End Sub

    Private Function BuscaCursor(E As EstadoSesion, id As CursorId) As Cursor
        Dim n = id.Name.Value
        Dim c As Cursor = Nothing
        If E.Cursores.TryGetValue(n, c) Then Return c
        Throw New ErrorTsql(16916, "No existe ningún cursor con el nombre '" & n & "'.")
    End Function

    Private Sub AbreCursor(E As EstadoSesion, ctx As Contexto, id As CursorId)
        Dim c = BuscaCursor(E, id)
        If c.Abierto Then Throw New ErrorTsql(16905, "El cursor ya está abierto.")
        Dim st = c.Definicion
        Dim tr = Traduce(E, ctx, st, Function(tt)
                                         Dim q = tt.Consulta(st.QueryExpression)
                                         Dim r = tt.Resultado(q.Sql)
                                         r.Columnas = q.Columnas
                                         Return r
                                     End Function)
        c.Filas = EjecutaConsulta(E, ctx, tr)
        c.Tipos = tr.Columnas.Select(Function(x) x.Tipo).ToList()
        ' All rows are read at OPEN, as a STATIC cursor does in SQL Server. Later changes to the
        ' tables never show through this cursor, unlike a dynamic or keyset cursor there.
        c.Posicion = -1
        c.Abierto = True
        E.RowCount = 0
    End Sub

    Private Sub LeeCursor(E As EstadoSesion, ctx As Contexto, st As FetchCursorStatement)
        Dim c = BuscaCursor(E, st.Cursor)
        If Not c.Abierto Then Throw New ErrorTsql(16917, "El cursor no está abierto.")
        ' Each FETCH moves one row forward whatever its orientation. SQL Server honours PRIOR,
        ' FIRST, LAST, ABSOLUTE and RELATIVE on a scrollable cursor. Once past the end, the
        ' position stays at the row count and every later FETCH gives -1.
        c.Posicion = Math.Min(c.Posicion + 1, c.Filas.Count)
        If c.Posicion >= c.Filas.Count Then
            E.FetchStatus = -1
            E.RowCount = 0
            Return
        End If
        Dim fila = c.Filas(c.Posicion)
        If st.IntoVariables.Count <> fila.Length Then
            Throw New ErrorTsql(16924, "Operación de cursor: el número de variables declaradas en la lista INTO debe coincidir con el de las columnas seleccionadas.")
        End If
        For i = 0 To fila.Length - 1
            Dim nom = st.IntoVariables(i).Name
            Dim v As Variable = Nothing
            If Not ctx.Vars.TryGetValue(nom, v) Then Throw New ErrorTsql(137, "Debe declarar la variable escalar """ & nom & """.", True)
            v.Valor = Convierte(Convierte(fila(i), c.Tipos(i)), v.Tipo)
        Next
        E.FetchStatus = 0
        E.RowCount = 1
    End Sub
#End Region

#Region "Cambios y desencadenadores"
    Private Sub Dml(E As EstadoSesion, ctx As Contexto, st As DataModificationStatement)
        Dim tr = Traduce(E, ctx, st, Function(tt)
                                         If TypeOf st Is InsertStatement Then Return tt.Insercion(CType(st, InsertStatement).InsertSpecification)
                                         If TypeOf st Is UpdateStatement Then Return tt.Actualizacion(CType(st, UpdateStatement).UpdateSpecification)
                                         Return tt.Borrado(CType(st, DeleteStatement).DeleteSpecification)
                                     End Function)
        Dim tabla = tr.Tabla
        Dim ev = tr.Operacion.Substring(0, 1)
        Dim trigs As New List(Of Objeto)
        If tabla.Tipo = "U" AndAlso Not E.TriggersEnCurso.Contains(Clave(tabla)) Then
            For Each t In tabla.Triggers()
                If t.Habilitado AndAlso EventosTrigger(t).Contains(ev) Then trigs.Add(t)
            Next
        End If
        Dim n = 0
        If trigs.Count > 0 Then PreparaRegistro(E, tabla)
        Atomico(E, Sub()
                       Dim k = Clave(tabla)
                       If trigs.Count > 0 Then
                           Sqlite(E, "DELETE FROM temp." & Q("__I_" & Id(tabla)) & "; DELETE FROM temp." & Q("__D_" & Id(tabla)))
                           E.Registrando.Add(k)
                       End If
                       Try
                           n = EjecutaNoConsulta(E, ctx, tr)
                       Finally
                           E.Registrando.Remove(k)
                       End Try
                       E.RowCount = n
                       For Each t In trigs
                           Dispara(E, ctx, t, tabla, tr)
                           If E.AnuladaEnTrigger Then Exit For
                       Next
                       E.RowCount = n
                       If E.AnuladaEnTrigger Then
                           E.AnuladaEnTrigger = False
                           Throw New ErrorTsql(3609, "La transacción terminó en el desencadenador. Se anuló el lote.", True)
                       End If
                   End Sub)
        ' No rows-affected count is reported for a change made inside a trigger. SQL Server does
        ' report one there unless NOCOUNT is on.
        If Not E.NoCount AndAlso ctx.Trigger Is Nothing AndAlso Not ctx.EnFuncion Then ctx.Resultados.Add(New ResultadoSql With {.FilasAfectadas = n})
    End Sub

    Private Shared Function Clave(t As Objeto) As String
        Return t.Catalogo.Nombre & "." & t.Nombre
    End Function

    Private Shared Function Id(t As Objeto) As String
        Return t.Catalogo.Nombre & "_" & t.Id
    End Function

    ''' <summary>Makes temporary tables and row triggers that gather the rows a statement changes (INSERTED and DELETED).</summary>
    Private Sub PreparaRegistro(E As EstadoSesion, t As Objeto)
        Dim firma = String.Join(",", t.Columnas.Select(Function(c) c.Nombre & " " & c.Tipo.ToString()))
        Dim k = Clave(t)
        Dim i = Id(t)
        Dim previa As String = Nothing
        If E.FirmasRegistro.TryGetValue(k, previa) AndAlso previa = firma AndAlso
           SqliteFilas(E, "SELECT 1 FROM temp.sqlite_master WHERE type = 'trigger' AND name = @n", "@n", "__ti_" & i).Count > 0 Then Return
        Dim ins = Q("__I_" & i), del = Q("__D_" & i)
        Dim defs = String.Join(", ", t.Columnas.Select(Function(c) Q(c.Nombre) & " " & c.Tipo.TipoSqlite()))
        Dim nuevos = String.Join(", ", t.Columnas.Select(Function(c) "NEW." & Q(c.Nombre)))
        Dim viejos = String.Join(", ", t.Columnas.Select(Function(c) "OLD." & Q(c.Nombre)))
        Dim tabla = Q(t.Catalogo.Nombre) & "." & Q(t.Nombre)
        Dim cond = " WHEN tsql_registra(" & L(k) & ")"
        Dim sql = "DROP TRIGGER IF EXISTS temp." & Q("__ti_" & i) & "; DROP TRIGGER IF EXISTS temp." & Q("__tu_" & i) & "; DROP TRIGGER IF EXISTS temp." & Q("__td_" & i) & "; " &
                  "DROP TABLE IF EXISTS temp." & ins & "; DROP TABLE IF EXISTS temp." & del & "; " &
                  "CREATE TEMP TABLE " & Q("__I_" & i) & " (" & defs & "); CREATE TEMP TABLE " & Q("__D_" & i) & " (" & defs & "); " &
                  "CREATE TEMP TRIGGER " & Q("__ti_" & i) & " AFTER INSERT ON " & tabla & cond & " BEGIN INSERT INTO " & ins & " VALUES (" & nuevos & "); END; " &
                  "CREATE TEMP TRIGGER " & Q("__tu_" & i) & " AFTER UPDATE ON " & tabla & cond & " BEGIN INSERT INTO " & ins & " VALUES (" & nuevos & "); INSERT INTO " & del & " VALUES (" & viejos & "); END; " &
                  "CREATE TEMP TRIGGER " & Q("__td_" & i) & " AFTER DELETE ON " & tabla & cond & " BEGIN INSERT INTO " & del & " VALUES (" & viejos & "); END;"
        Sqlite(E, sql)
        E.FirmasRegistro(k) = firma
    End Sub

    Private Sub Dispara(E As EstadoSesion, ctx As Contexto, trg As Objeto, tabla As Objeto, tr As Traduccion)
        Dim def = DefinicionTrigger(trg)
        Dim k = Clave(tabla)
        If E.Profundidad >= 32 Then Throw New ErrorTsql(217, "Se superó el nivel máximo de anidamiento de procedimientos almacenados, funciones, desencadenadores o vistas (límite 32).", True)
        Dim c2 As New Contexto With {.Cat = trg.Catalogo, .Resultados = ctx.Resultados, .Sesion = ctx.Sesion,
            .Trigger = New InfoTrigger With {.Tabla = tabla, .Ins = "__I_" & Id(tabla), .Del = "__D_" & Id(tabla),
                .Columnas = New HashSet(Of String)(If(tr.ColumnasSet, New List(Of String)), StringComparer.OrdinalIgnoreCase), .Todas = tr.Operacion = "INSERT"}}
        Dim nocount = E.NoCount
        E.TriggersEnCurso.Add(k)
        E.Profundidad += 1
        Try
            EjecutaLista(E, def.StatementList.Statements, c2)
        Catch r As Retorno
        Finally
            E.Profundidad -= 1
            E.TriggersEnCurso.Remove(k)
            E.NoCount = nocount
        End Try
    End Sub

    Friend Function EventosTrigger(t As Objeto) As String
        Dim def = DefinicionTrigger(t)
        Dim s = ""
        For Each a In def.TriggerActions
            Select Case a.TriggerActionType
                Case TriggerActionType.Insert : s &= "I"
                Case TriggerActionType.Update : s &= "U"
                Case TriggerActionType.Delete : s &= "D"
            End Select
        Next
        Return s
    End Function

    Friend Function DefinicionTrigger(t As Objeto) As TriggerStatementBody
        If t.Ast Is Nothing Then t.Ast = Analiza(t.Definicion).Batches(0).Statements(0)
        Return CType(t.Ast, TriggerStatementBody)
    End Function

    Friend Function DefinicionFuncion(o As Objeto) As FunctionStatementBody
        If o.Ast Is Nothing Then o.Ast = Analiza(o.Definicion).Batches(0).Statements(0)
        Return CType(o.Ast, FunctionStatementBody)
    End Function

    Friend Function DefinicionProcedimiento(o As Objeto) As ProcedureStatementBody
        If o.Ast Is Nothing Then o.Ast = Analiza(o.Definicion).Batches(0).Statements(0)
        Return CType(o.Ast, ProcedureStatementBody)
    End Function

    Friend Class VistaT
        Public Sql As String
        Public Columnas As List(Of ColSalida)
        Public Catalogos As List(Of Catalogo)
    End Class

    ''' <summary>A view's query as SQLite SQL, read in the view's own catalog.</summary>
    Friend Function Vista(E As EstadoSesion, ctx As Contexto, o As Objeto) As VistaT
        Dim v = TryCast(o.Cache, VistaT)
        If v IsNot Nothing AndAlso o.VersionCache = VersionEsquema Then Return v
        If o.Ast Is Nothing Then o.Ast = Analiza(o.Definicion).Batches(0).Statements(0)
        Dim def = CType(o.Ast, ViewStatementBody)
        If E.Profundidad >= 32 Then Throw New ErrorTsql(217, "Se superó el nivel máximo de anidamiento de vistas (límite 32).", True)
        E.Profundidad += 1
        Try
            Dim c2 As New Contexto With {.Cat = o.Catalogo, .Resultados = New List(Of ResultadoSql), .Sesion = ctx.Sesion}
            Dim t As New Traductor(Me, E, c2, o.Catalogo)
            Dim cq = t.Consulta(def.SelectStatement.QueryExpression)
            Dim cols = cq.Columnas
            Dim sql = cq.Sql
            If def.Columns IsNot Nothing AndAlso def.Columns.Count > 0 Then
                Dim partes As New List(Of String)
                Dim nc As New List(Of ColSalida)
                For i = 0 To cols.Count - 1
                    Dim n = If(i < def.Columns.Count, def.Columns(i).Value, cols(i).Apodo)
                    partes.Add(Q(cols(i).Apodo) & " AS " & Q(n))
                    nc.Add(New ColSalida With {.Nombre = n, .Apodo = n, .Tipo = cols(i).Tipo})
                Next
                sql = "SELECT " & String.Join(", ", partes) & " FROM (" & sql & ")"
                cols = nc
            End If
            v = New VistaT With {.Sql = sql, .Columnas = cols, .Catalogos = t.Catalogos}
            o.Cache = v
            o.VersionCache = VersionEsquema
            Return v
        Finally
            E.Profundidad -= 1
        End Try
    End Function
#End Region

#Region "Procedimientos y funciones"
    ''' <summary>Runs a scalar function written in T-SQL (called from SQLite through tsql_udf).</summary>
    Friend Function LlamaFuncion(E As EstadoSesion, cat As String, nombre As String, args As Object()) As Object
        Dim c = Catalogos(cat)
        Dim o = c.Busca(nombre, "FN")
        Dim def = DefinicionFuncion(o)
        Dim rt = Tipo(CType(def.ReturnType, ScalarFunctionReturnType).DataType)
        If E.Profundidad >= 32 Then Throw New ErrorTsql(217, "Se superó el nivel máximo de anidamiento de procedimientos almacenados, funciones, desencadenadores o vistas (límite 32).", True)
        Dim ctx As New Contexto With {.Cat = c, .Resultados = New List(Of ResultadoSql), .EnFuncion = True, .Sesion = E.Sesion}
        For i = 0 To def.Parameters.Count - 1
            Dim p = def.Parameters(i)
            Dim t = Tipo(p.DataType)
            Dim v As Object
            ' A trailing argument left out takes the parameter's default here. SQL Server requires
            ' every argument of a function and needs the DEFAULT keyword written for one that
            ' should take its default; it raises error 313 otherwise.
            If i < args.Length Then
                v = Convierte(args(i), t)
            ElseIf p.Value IsNot Nothing Then
                v = Convierte(Evalua(E, ctx, p.Value, Nothing), t)
            Else
                Throw New ErrorTsql(313, "Se ha proporcionado un número insuficiente de argumentos para el procedimiento o la función " & nombre & ".", True)
            End If
            ctx.Vars(p.VariableName.Value) = New Variable With {.Tipo = t, .Valor = v}
        Next
        Dim resultado As Object = DBNull.Value
        Dim rc = E.RowCount
        E.Profundidad += 1
        Try
            EjecutaLista(E, def.StatementList.Statements, ctx)
        Catch r As Retorno
            resultado = If(r.Valor, DBNull.Value)
        Finally
            E.Profundidad -= 1
            E.RowCount = rc
        End Try
        Return AlmacenT(Convierte(resultado, rt), Nothing)
    End Function

    ''' <summary>Runs a table-valued function written in T-SQL into the temporary table 'tabla'.</summary>
    Friend Sub LlamaFuncionTabla(E As EstadoSesion, o As Objeto, args As Object(), tabla As String)
        Dim def = DefinicionFuncion(o)
        Dim cuerpo = CType(def.ReturnType, TableValuedFunctionReturnType).DeclareTableVariableBody
        Dim ctx As New Contexto With {.Cat = o.Catalogo, .Resultados = New List(Of ResultadoSql), .EnFuncion = True, .Sesion = E.Sesion}
        For i = 0 To def.Parameters.Count - 1
            Dim p = def.Parameters(i)
            Dim t = Tipo(p.DataType)
            Dim v As Object = DBNull.Value
            ' A parameter with neither an argument nor a default becomes NULL here. SQL Server
            ' refuses such a call to a table-valued function with error 313.
            If i < args.Length Then
                v = Convierte(args(i), t)
            ElseIf p.Value IsNot Nothing Then
                v = Convierte(Evalua(E, ctx, p.Value, Nothing), t)
            End If
            ctx.Vars(p.VariableName.Value) = New Variable With {.Tipo = t, .Valor = v}
        Next
        Dim cols = cuerpo.Definition.ColumnDefinitions.Select(Function(cd) New Columna With {.Nombre = cd.ColumnIdentifier.Value, .Tipo = Tipo(cd.DataType)}).ToList()
        ' Made in the session that runs the function: a cached translation may come from another session.
        ctx.Tablas(cuerpo.VariableName.Value) = TablaTemporal(E, tabla, cols)
        Dim rc = E.RowCount
        E.Profundidad += 1
        Try
            EjecutaLista(E, def.StatementList.Statements, ctx)
        Catch r As Retorno
        Finally
            E.Profundidad -= 1
            E.RowCount = rc
        End Try
    End Sub

    ''' <summary>Runs a stored procedure (the program's own, or one of SQL Server's sp_ procedures that it calls).</summary>
    Friend Function LlamaProcedimiento(E As EstadoSesion, ctx As Contexto, nombre As String, args As List(Of Argumento)) As Integer
        Dim partes = nombre.Split("."c).Select(Function(x) x.Trim("["c, "]"c)).ToList()
        Dim base = partes.Last()
        Dim c = ctx.Cat
        If partes.Count >= 3 AndAlso partes(partes.Count - 3) <> "" Then
            If Not Catalogos.TryGetValue(partes(partes.Count - 3), c) Then Throw New ErrorTsql(911, "La base de datos '" & partes(partes.Count - 3) & "' no existe. Asegúrese de que el nombre se ha escrito correctamente.", True)
            Adjunta(E, c)
        End If
        Dim o = c.Busca(base, "P")
        If o Is Nothing AndAlso base.StartsWith("sp_", StringComparison.OrdinalIgnoreCase) Then Return ProcedimientoSistema(E, ctx, base, args)
        If o Is Nothing Then Throw New ErrorTsql(2812, "No se encuentra el procedimiento almacenado '" & nombre & "'.", True)
        Dim def = DefinicionProcedimiento(o)
        If E.Profundidad >= 32 Then Throw New ErrorTsql(217, "Se superó el nivel máximo de anidamiento de procedimientos almacenados, funciones, desencadenadores o vistas (límite 32).", True)
        Dim c2 As New Contexto With {.Cat = o.Catalogo, .Resultados = ctx.Resultados, .EnProcedimiento = True, .Sesion = ctx.Sesion}
        Dim enlace(def.Parameters.Count - 1) As Argumento
        Dim pos = 0
        For Each a In args
            If a.Nombre Is Nothing Then
                If pos >= def.Parameters.Count Then Throw New ErrorTsql(8144, "El procedimiento o la función " & o.Nombre & " tiene demasiados argumentos especificados.", True)
                enlace(pos) = a : pos += 1
            Else
                Dim i = def.Parameters.ToList().FindIndex(Function(p) String.Equals(p.VariableName.Value, a.Nombre, StringComparison.OrdinalIgnoreCase))
                If i < 0 Then Throw New ErrorTsql(8145, a.Nombre & " no es un parámetro del procedimiento " & o.Nombre & ".", True)
                enlace(i) = a
            End If
        Next
        For i = 0 To def.Parameters.Count - 1
            Dim p = def.Parameters(i)
            Dim t = Tipo(p.DataType)
            Dim v As Object
            If enlace(i) IsNot Nothing Then
                v = Convierte(enlace(i).Valor, t)
            ElseIf p.Value IsNot Nothing Then
                v = Convierte(Evalua(E, c2, p.Value, Nothing), t)
            ElseIf p.Modifier = ParameterModifier.Output AndAlso enlace(i) IsNot Nothing Then
                v = DBNull.Value
            Else
                Throw New ErrorTsql(201, "El procedimiento o la función '" & o.Nombre & "' espera el parámetro '" & p.VariableName.Value & "', que no se ha especificado.", True)
            End If
            c2.Vars(p.VariableName.Value) = New Variable With {.Tipo = t, .Valor = v}
        Next
        Dim estado = 0
        E.Profundidad += 1
        Dim nocount = E.NoCount
        Try
            EjecutaLista(E, def.StatementList.Statements, c2)
        Catch r As Retorno
            If r.Valor IsNot Nothing AndAlso r.Valor IsNot DBNull.Value Then estado = CInt(AEntero(r.Valor))
        Finally
            E.Profundidad -= 1
            E.NoCount = nocount
        End Try
        For i = 0 To def.Parameters.Count - 1
            If enlace(i) IsNot Nothing AndAlso enlace(i).Salida Then enlace(i).Valor = c2.Vars(def.Parameters(i).VariableName.Value).Valor
        Next
        Return estado
    End Function

    Private Function ValorParametro(E As EstadoSesion, ctx As Contexto, x As ScalarExpression) As Object
        If TypeOf x Is ColumnReferenceExpression Then
            Dim cr = CType(x, ColumnReferenceExpression)
            If cr.MultiPartIdentifier IsNot Nothing Then Return String.Join(".", cr.MultiPartIdentifier.Identifiers.Select(Function(i) i.Value))
        End If
        If TypeOf x Is IdentifierLiteral Then Return CType(x, IdentifierLiteral).Value
        Return Evalua(E, ctx, x, Nothing)
    End Function

    Private Sub Exec(E As EstadoSesion, ctx As Contexto, st As ExecuteStatement)
        ' Only EXEC of a named procedure is handled. An EXEC of a string, which SQL Server runs as
        ' dynamic SQL, fails this cast.
        Dim pr = CType(st.ExecuteSpecification.ExecutableEntity, ExecutableProcedureReference)
        Dim n = pr.ProcedureReference.ProcedureReference.Name
        Dim nombre = String.Join(".", {n.DatabaseIdentifier, n.SchemaIdentifier, n.BaseIdentifier}.Select(Function(i) If(i Is Nothing, "", i.Value)))
        Dim args As New List(Of Argumento)
        For Each p In pr.Parameters
            Dim a As New Argumento With {.Nombre = p.Variable?.Name}
            a.Valor = ValorParametro(E, ctx, p.ParameterValue)
            If a.Valor Is Nothing Then a.Valor = DBNull.Value
            args.Add(a)
        Next
        ' The procedure's return status is dropped here. With EXEC @variable = procedure, SQL
        ' Server stores that status in the variable.
        LlamaProcedimiento(E, ctx, nombre, args)
    End Sub
#End Region

End Class
