' Stand-in for SQL Server's engine: the DDL the program sends (tables, columns, constraints, indexes, views,
' triggers, functions, procedures, bound defaults) and the databases (CREATE/RESTORE DATABASE).
' Tables live in SQLite; NOT NULL, CHECK, FOREIGN KEY and column lengths are enforced by SQLite triggers the
' engine writes from its own catalog, so their errors carry SQL Server's numbers and texts.
Imports Microsoft.SqlServer.TransactSql.ScriptDom

Partial Public Class Motor

    Friend Sub Ddl(E As EstadoSesion, ctx As Contexto, st As TSqlStatement)
        Select Case True
            Case TypeOf st Is CreateTableStatement : CreaTabla(E, ctx, CType(st, CreateTableStatement))
            Case TypeOf st Is AlterTableAddTableElementStatement : AnadeElementos(E, ctx, CType(st, AlterTableAddTableElementStatement))
            Case TypeOf st Is AlterTableAlterColumnStatement : CambiaColumna(E, ctx, CType(st, AlterTableAlterColumnStatement))
            Case TypeOf st Is AlterTableDropTableElementStatement : QuitaElementos(E, ctx, CType(st, AlterTableDropTableElementStatement))
            Case TypeOf st Is AlterTableConstraintModificationStatement : ComprobacionRestricciones(E, ctx, CType(st, AlterTableConstraintModificationStatement))
            Case TypeOf st Is AlterTableTriggerModificationStatement
                Dim a = CType(st, AlterTableTriggerModificationStatement)
                Dim t = TablaDe(E, ctx, a.SchemaObjectName)
                HabilitaTriggers(E, t, a.All, a.TriggerNames.Select(Function(i) i.Value).ToList(), a.TriggerEnforcement = TriggerEnforcement.Enable)
            Case TypeOf st Is DropTableStatement : QuitaObjetos(E, ctx, CType(st, DropObjectsStatement), "U", "la tabla")
            Case TypeOf st Is DropViewStatement : QuitaObjetos(E, ctx, CType(st, DropObjectsStatement), "V", "la vista")
            Case TypeOf st Is DropProcedureStatement : QuitaObjetos(E, ctx, CType(st, DropObjectsStatement), "P", "el procedimiento")
            Case TypeOf st Is DropFunctionStatement : QuitaObjetos(E, ctx, CType(st, DropObjectsStatement), "FN|TF", "la función")
            Case TypeOf st Is DropTriggerStatement : QuitaObjetos(E, ctx, CType(st, DropObjectsStatement), "TR", "el desencadenador")
            Case TypeOf st Is DropDefaultStatement : QuitaObjetos(E, ctx, CType(st, DropObjectsStatement), "D", "el valor predeterminado")
            Case TypeOf st Is CreateIndexStatement : CreaIndice(E, ctx, CType(st, CreateIndexStatement))
            Case TypeOf st Is DropIndexStatement : QuitaIndices(E, ctx, CType(st, DropIndexStatement))
            Case TypeOf st Is CreateViewStatement
                Dim v = CType(st, ViewStatementBody)
                CreaModulo(E, ctx, v.SchemaObjectName, "V", st, v.ViewOptions.Any(Function(o) o.OptionKind = ViewOptionKind.Encryption), Nothing)
            Case TypeOf st Is CreateTriggerStatement
                Dim tr = CType(st, TriggerStatementBody)
                ' INSTEAD OF triggers are refused here, whereas SQL Server creates them on tables
                ' and views.
                If tr.TriggerType = TriggerType.InsteadOf Then Throw New ErrorTsql(102, "Los desencadenadores INSTEAD OF no están disponibles.", True)
                Dim t = TablaDe(E, ctx, tr.TriggerObject.Name)
                ValidaModulo(E, ctx, tr.StatementList, Nothing, t)
                CreaModulo(E, ctx, tr.Name, "TR", st, tr.Options.Any(Function(o) o.OptionKind = TriggerOptionKind.Encryption), t)
            Case TypeOf st Is CreateFunctionStatement
                Dim f = CType(st, FunctionStatementBody)
                Dim tipoF = "FN"
                If TypeOf f.ReturnType Is ScalarFunctionReturnType Then
                    Tipo(CType(f.ReturnType, ScalarFunctionReturnType).DataType)
                ElseIf TypeOf f.ReturnType Is TableValuedFunctionReturnType Then
                    tipoF = "TF"
                Else
                    ' Inline table-valued functions (RETURNS TABLE AS RETURN) are refused here,
                    ' whereas SQL Server creates them.
                    Throw New ErrorTsql(102, "Las funciones con valores de tabla en línea no están disponibles.", True)
                End If
                ValidaModulo(E, ctx, f.StatementList, f, Nothing)
                CreaModulo(E, ctx, f.Name, tipoF, st, f.Options.Any(Function(o) o.OptionKind = FunctionOptionKind.Encryption), Nothing)
            Case TypeOf st Is CreateProcedureStatement
                Dim p = CType(st, ProcedureStatementBody)
                ValidaModulo(E, ctx, p.StatementList, p, Nothing)
                CreaModulo(E, ctx, p.ProcedureReference.Name, "P", st, p.Options.Any(Function(o) o.OptionKind = ProcedureOptionKind.Encryption), Nothing)
            Case TypeOf st Is CreateDefaultStatement
                Dim d = CType(st, CreateDefaultStatement)
                Dim tr As New Traductor(Me, E, ctx, ctx.Cat)
                Dim c = tr.CatalogoDe(d.Name)
                Dim n = d.Name.BaseIdentifier.Value
                If c.Objetos.ContainsKey(n) Then Throw New ErrorTsql(2714, "Ya hay un objeto con el nombre '" & n & "' en la base de datos.")
                Dim textoDef = Texto(d.Expression)
                Atomico(E, Sub()
                               CambioEsquema(E, c)
                               Dim o = NuevoObjeto(E, c, n, "D", Nothing)
                               o.Definicion = textoDef
                               GuardaObjeto(E, o)
                           End Sub)
            Case TypeOf st Is RestoreStatement : Restaura(E, ctx, CType(st, RestoreStatement))
            Case TypeOf st Is CreateDatabaseStatement
                Dim cd = CType(st, CreateDatabaseStatement)
                Dim n = cd.DatabaseName.Value
                If E.TranCount > 0 Then Throw New ErrorTsql(226, "No se permite la instrucción CREATE DATABASE en una transacción con varias instrucciones.", True)
                If Catalogos.ContainsKey(n) Then Throw New ErrorTsql(1801, "La base de datos '" & n & "' ya existe. Elija otro nombre de base de datos.", True)
                ' Only the first FILENAME among the data file groups is used. Sizes, growth, the
                ' log file and further files are ignored, whereas SQL Server creates and sizes
                ' every file declared.
                Dim archivo = cd.FileGroups.SelectMany(Function(g) g.FileDeclarations).SelectMany(Function(f) f.Options).OfType(Of FileNameFileDeclarationOption)().FirstOrDefault()
                CreaCatalogo(n, If(archivo Is Nothing, Nothing, archivo.OSFileName.Value))
            ' Every ALTER DATABASE form is accepted and has no effect here, whereas SQL Server
            ' applies the file, option or state change it names.
            Case TypeOf st Is AlterDatabaseStatement
                ' ALTER DATABASE ... MODIFY FILE (Crear Empresa): the SQLite files need nothing of it.
            Case Else
                Throw New ErrorTsql(102, "Instrucción no admitida por el servidor: " & st.GetType().Name & ".", True)
        End Select
    End Sub

    ''' <summary>The T-SQL text of a fragment as written.</summary>
    Friend Shared Function Texto(f As TSqlFragment) As String
        Dim sb As New Text.StringBuilder
        For i = f.FirstTokenIndex To f.LastTokenIndex
            sb.Append(f.ScriptTokenStream(i).Text)
        Next
        Return sb.ToString()
    End Function

    Private Function TablaDe(E As EstadoSesion, ctx As Contexto, n As SchemaObjectName) As Objeto
        Dim tr As New Traductor(Me, E, ctx, ctx.Cat)
        Dim c = tr.CatalogoDe(n)
        Dim t = c.Busca(n.BaseIdentifier.Value, "U")
        If t Is Nothing Then
            Throw New ErrorTsql(4902, "No se encuentra el objeto """ & Traductor.TextoNombre(n) & """ porque no existe o no tiene permisos.")
        End If
        Return t
    End Function

    Private Shared Function NombreAuto(prefijo As String, t As Objeto, col As String) As String
        Dim h = Guid.NewGuid().ToString("N").ToUpperInvariant()
        Dim tn = If(t.Nombre.Length > 8, t.Nombre.Substring(0, 8), t.Nombre)
        If col Is Nothing Then Return prefijo & "__" & tn & "__" & h.Substring(0, 16)
        Dim cn = If(col.Length > 5, col.Substring(0, 5), col)
        Return prefijo & "__" & tn & "__" & cn & "__" & h.Substring(0, 8)
    End Function

#Region "Tablas"
    Private Sub CreaTabla(E As EstadoSesion, ctx As Contexto, st As CreateTableStatement)
        If st.Definition Is Nothing Then Throw New ErrorTsql(102, "CREATE TABLE sin columnas.", True)
        Dim tr As New Traductor(Me, E, ctx, ctx.Cat)
        Dim c = tr.CatalogoDe(st.SchemaObjectName)
        Dim n = st.SchemaObjectName.BaseIdentifier.Value
        ' Local and global temporary tables (names starting with #) are refused here, whereas SQL
        ' Server creates them in tempdb.
        If n.StartsWith("#") Then Throw New ErrorTsql(102, "Las tablas temporales no están disponibles.", True)
        If c.Objetos.ContainsKey(n) Then Throw New ErrorTsql(2714, "Ya hay un objeto con el nombre '" & n & "' en la base de datos.")
        Atomico(E, Sub()
                       CambioEsquema(E, c)
                       Dim t = NuevoObjeto(E, c, n, "U", Nothing)
                       t.Columnas = New List(Of Columna)
                       t.Indices = New List(Of Indice)
                       Dim pendientes As New List(Of Action)
                       Dim vacia = False
                       For Each cd In st.Definition.ColumnDefinitions
                           If cd.ColumnIdentifier.Value = ColumnaVacia Then vacia = True : Continue For
                           AnadeColumnaDef(E, ctx, t, cd, pendientes)
                       Next
                       For Each r In st.Definition.TableConstraints
                           Dim r0 = r
                           pendientes.Add(Sub() AnadeRestriccion(E, ctx, t, r0, Nothing, True))
                       Next
                       Sqlite(E, "CREATE TABLE " & Q(c.Nombre) & "." & Q(n) & " (" & ColumnasFisicas(t) & ")")
                       For Each p In pendientes : p() : Next
                       If st.Definition.Indexes IsNot Nothing Then
                           For Each ix In st.Definition.Indexes
                               ' An index declared inline in CREATE TABLE is always recorded as
                               ' nonclustered, since no clustered flag is set, whereas SQL Server
                               ' honours an inline CLUSTERED index.
                               CreaIndiceFisico(E, t, New Indice With {.Nombre = ix.Name.Value, .Unico = ix.Unique, .Columnas = ix.Columns.Select(Function(x) NombreColumna(t, x.Column)).ToList()}, False)
                           Next
                       End If
                       GuardaTabla(E, t)
                       GuardaRestricciones(E, t)
                       RehaceComprobaciones(E, t)
                   End Sub)
    End Sub

    ''' <summary>A table's columns as SQLite declares them (a table with none yet keeps a hidden one: SQLite needs one).</summary>
    Private Shared Function ColumnasFisicas(t As Objeto) As String
        If t.Columnas.Count = 0 Then Return Q(ColumnaVacia) & " INTEGER"
        Return String.Join(", ", t.Columnas.Select(Function(x) Q(x.Nombre) & " " & x.Tipo.TipoSqlite()))
    End Function

    Private Shared Function NombreColumna(t As Objeto, cr As ColumnReferenceExpression) As String
        Dim n = cr.MultiPartIdentifier.Identifiers.Last().Value
        Dim c = t.Columna(n)
        If c Is Nothing Then Throw New ErrorTsql(1911, "El nombre de columna '" & n & "' no existe en la tabla o vista de destino.")
        Return c.Nombre
    End Function

    ''' <summary>Adds a column definition to table t's catalog entry; constraints written beside it are left for later.</summary>
    Private Function AnadeColumnaDef(E As EstadoSesion, ctx As Contexto, t As Objeto, cd As ColumnDefinition, pendientes As List(Of Action)) As Columna
        Dim n = cd.ColumnIdentifier.Value
        If t.Columna(n) IsNot Nothing Then
            Throw New ErrorTsql(2705, "Los nombres de columna de cada tabla deben ser únicos. El nombre de columna '" & n & "' de la tabla '" & t.Nombre & "' se especificó más de una vez.")
        End If
        ' Computed columns are refused here, whereas SQL Server accepts them in CREATE TABLE and
        ' ALTER TABLE ADD.
        If cd.ComputedColumnExpression IsNot Nothing Then Throw New ErrorTsql(102, "Las columnas calculadas no están disponibles.", True)
        ' IDENTITY columns are refused here, whereas SQL Server generates their values.
        If cd.IdentityOptions IsNot Nothing Then Throw New ErrorTsql(102, "Las columnas IDENTITY no están disponibles.", True)
        Dim col As New Columna With {.Nombre = n, .Tipo = Tipo(cd.DataType), .Nulo = True}
        For Each r In cd.Constraints
            If TypeOf r Is NullableConstraintDefinition Then
                col.Nulo = CType(r, NullableConstraintDefinition).Nullable
            Else
                Dim r0 = r
                If TypeOf r Is UniqueConstraintDefinition AndAlso CType(r, UniqueConstraintDefinition).IsPrimaryKey Then col.Nulo = False
                pendientes.Add(Sub() AnadeRestriccion(E, ctx, t, r0, col.Nombre, True))
            End If
        Next
        col.Colid = If(t.Columnas.Count = 0, 0, t.Columnas.Max(Function(x) x.Colid)) + 1
        t.Columnas.Add(col)
        If cd.DefaultConstraint IsNot Nothing Then
            Dim d = cd.DefaultConstraint
            Dim nd = If(d.ConstraintIdentifier IsNot Nothing, d.ConstraintIdentifier.Value, NombreAuto("DF", t, n))
            If t.Catalogo.Objetos.ContainsKey(nd) Then Throw New ErrorTsql(2714, "Ya hay un objeto con el nombre '" & nd & "' en la base de datos.")
            Dim o = NuevoObjeto(E, t.Catalogo, nd, "D", t)
            o.Definicion = Texto(d.Expression)
            o.ColsRestr = New List(Of String) From {n}
            col.Defecto = o
        End If
        Return col
    End Function

    ''' <summary>A PRIMARY KEY, UNIQUE, CHECK, FOREIGN KEY or DEFAULT constraint on table t (col: the column it is written beside).</summary>
    Private Sub AnadeRestriccion(E As EstadoSesion, ctx As Contexto, t As Objeto, r As ConstraintDefinition, col As String, comprobar As Boolean)
        Dim c = t.Catalogo
        Dim nombre = r.ConstraintIdentifier?.Value
        If nombre IsNot Nothing AndAlso c.Objetos.ContainsKey(nombre) Then
            Throw New ErrorTsql(2714, "Ya hay un objeto con el nombre '" & nombre & "' en la base de datos.")
        End If
        Select Case True
            Case TypeOf r Is UniqueConstraintDefinition
                Dim u = CType(r, UniqueConstraintDefinition)
                Dim cols = If(u.Columns.Count > 0, u.Columns.Select(Function(x) NombreColumna(t, x.Column)).ToList(), New List(Of String) From {col})
                If u.IsPrimaryKey AndAlso t.Indices.Any(Function(i) i.Restriccion IsNot Nothing AndAlso i.Restriccion.Tipo = "PK") Then
                    Throw New ErrorTsql(1779, "La tabla '" & t.Nombre & "' ya tiene una clave principal definida.")
                End If
                If u.IsPrimaryKey Then
                    For Each cn In cols
                        If t.Columna(cn).Nulo Then
                            Throw New ErrorTsql(8111, "No se puede definir una restricción PRIMARY KEY en la columna que admite valores NULL de la tabla '" & t.Nombre & "'.")
                        End If
                    Next
                End If
                If nombre Is Nothing Then nombre = NombreAuto(If(u.IsPrimaryKey, "PK", "UQ"), t, Nothing)
                Dim agrupado = If(u.Clustered.HasValue, u.Clustered.Value, u.IsPrimaryKey)
                ' Suppose a PRIMARY KEY or UNIQUE constraint asks explicitly for CLUSTERED on a
                ' table that already has a clustered index. Here it is quietly made nonclustered,
                ' whereas SQL Server refuses to create a second clustered index.
                If agrupado AndAlso t.Indices.Any(Function(i) i.Agrupado) Then agrupado = False
                Dim o = NuevoObjeto(E, c, nombre, If(u.IsPrimaryKey, "PK", "UQ"), t)
                o.ColsRestr = cols
                CreaIndiceFisico(E, t, New Indice With {.Nombre = nombre, .Unico = True, .Agrupado = agrupado, .Columnas = cols, .Restriccion = o}, True)
            Case TypeOf r Is CheckConstraintDefinition
                Dim ck = CType(r, CheckConstraintDefinition)
                If nombre Is Nothing Then nombre = NombreAuto("CK", t, col)
                Dim o = NuevoObjeto(E, c, nombre, "C", t)
                o.Definicion = Texto(ck.CheckCondition)
                o.ColsRestr = If(col Is Nothing, New List(Of String), New List(Of String) From {col})
                Dim cond = CondicionFila(E, ctx, t, o.Definicion, Q(c.Nombre) & "." & Q(t.Nombre))
                If comprobar Then
                    If SqliteFilas(E, "SELECT 1 FROM " & Q(c.Nombre) & "." & Q(t.Nombre) & " WHERE NOT (" & cond & ") LIMIT 1").Count > 0 Then
                        Throw New ErrorTsql(547, "Instrucción ALTER TABLE en conflicto con la restricción CHECK """ & nombre & """. El conflicto ha aparecido en la base de datos """ & c.Nombre & """, tabla ""dbo." & t.Nombre & """" & If(col Is Nothing, "", ", column '" & col & "'") & ".")
                    End If
                End If
            Case TypeOf r Is ForeignKeyConstraintDefinition
                Dim fk = CType(r, ForeignKeyConstraintDefinition)
                Dim cols = If(fk.Columns.Count > 0, fk.Columns.Select(Function(x) x.Value).ToList(), New List(Of String) From {col})
                For i = 0 To cols.Count - 1
                    Dim cc = t.Columna(cols(i))
                    If cc Is Nothing Then Throw New ErrorTsql(1769, "La clave externa '" & If(nombre, "") & "' hace referencia a la columna '" & cols(i) & "' no válida de la tabla de referencia '" & t.Nombre & "'.")
                    cols(i) = cc.Nombre
                Next
                Dim tr As New Traductor(Me, E, ctx, c)
                Dim rc = tr.CatalogoDe(fk.ReferenceTableName)
                Dim rt = rc.Busca(fk.ReferenceTableName.BaseIdentifier.Value, "U")
                If nombre Is Nothing Then nombre = NombreAuto("FK", t, cols(0))
                If rt Is Nothing OrElse rc IsNot c Then
                    Throw New ErrorTsql(1767, "La clave externa '" & nombre & "' hace referencia a la tabla '" & fk.ReferenceTableName.BaseIdentifier.Value & "' no válida.")
                End If
                Dim rcols As List(Of String)
                If fk.ReferencedTableColumns.Count > 0 Then
                    rcols = New List(Of String)
                    For Each x In fk.ReferencedTableColumns
                        Dim cc = rt.Columna(x.Value)
                        If cc Is Nothing Then Throw New ErrorTsql(1770, "La clave externa '" & nombre & "' hace referencia a la columna '" & x.Value & "' no válida de la tabla de referencia '" & rt.Nombre & "'.")
                        rcols.Add(cc.Nombre)
                    Next
                Else
                    Dim pk = rt.Indices.FirstOrDefault(Function(i) i.Restriccion IsNot Nothing AndAlso i.Restriccion.Tipo = "PK")
                    rcols = If(pk Is Nothing, New List(Of String), pk.Columnas.ToList())
                End If
                Dim clave = rt.Indices.FirstOrDefault(Function(i) i.Unico AndAlso i.Columnas.Count = rcols.Count AndAlso i.Columnas.All(Function(x) rcols.Contains(x, StringComparer.OrdinalIgnoreCase)))
                If clave Is Nothing OrElse rcols.Count <> cols.Count Then
                    Throw New ErrorTsql(1776, "No hay claves principales ni candidatas en la tabla a la que se hace referencia '" & rt.Nombre & "' que coincidan con la lista de columnas de referencia de la clave externa '" & nombre & "'.")
                End If
                Dim o = NuevoObjeto(E, c, nombre, "F", t)
                o.ColsRestr = cols
                o.RefTabla = rt
                o.RefCols = rcols
                If comprobar Then
                    Dim hijo = Q(c.Nombre) & "." & Q(t.Nombre)
                    Dim condNull = String.Join(" AND ", cols.Select(Function(x) "h." & Q(x) & " IS NOT NULL"))
                    Dim enlace = String.Join(" AND ", cols.Select(Function(x, i) "p." & Q(rcols(i)) & " = h." & Q(x)))
                    If SqliteFilas(E, "SELECT 1 FROM " & hijo & " AS h WHERE " & condNull & " AND NOT EXISTS (SELECT 1 FROM " & Q(c.Nombre) & "." & Q(rt.Nombre) & " AS p WHERE " & enlace & ") LIMIT 1").Count > 0 Then
                        Throw New ErrorTsql(547, "Instrucción ALTER TABLE en conflicto con la restricción FOREIGN KEY """ & nombre & """. El conflicto ha aparecido en la base de datos """ & c.Nombre & """, tabla ""dbo." & rt.Nombre & """, column '" & rcols(0) & "'.")
                    End If
                End If
            Case TypeOf r Is DefaultConstraintDefinition
                Dim d = CType(r, DefaultConstraintDefinition)
                Dim cn = If(d.Column?.Value, col)
                Dim cc = t.Columna(cn)
                If cc Is Nothing Then Throw New ErrorTsql(1752, "La columna '" & cn & "' de la tabla '" & t.Nombre & "' no es válida para crear una restricción predeterminada.")
                If cc.Defecto IsNot Nothing Then
                    Throw New ErrorTsql(1781, "La columna ya tiene un enlace DEFAULT.")
                End If
                If nombre Is Nothing Then nombre = NombreAuto("DF", t, cc.Nombre)
                Dim o = NuevoObjeto(E, c, nombre, "D", t)
                o.Definicion = Texto(d.Expression)
                o.ColsRestr = New List(Of String) From {cc.Nombre}
                cc.Defecto = o
            Case Else
                Throw New ErrorTsql(102, "Restricción no admitida.", True)
        End Select
    End Sub

    ''' <summary>A T-SQL condition over one row of t, as SQLite SQL with the row named refFila.</summary>
    Private Function CondicionFila(E As EstadoSesion, ctx As Contexto, t As Objeto, texto As String, refFila As String) As String
        Dim b = CondicionDeTexto(texto)
        Dim c2 As New Contexto With {.Cat = t.Catalogo, .Resultados = New List(Of ResultadoSql), .Sesion = ctx.Sesion}
        Dim tr = New Traductor(Me, E, c2, t.Catalogo).SobreFila(t, refFila)
        Dim s = tr.Bool(b)
        If tr.Vars.Count > 0 Then Throw New ErrorTsql(128, "No se permiten variables en este contexto.", True)
        Return s
    End Function

    Private Sub GuardaRestricciones(E As EstadoSesion, t As Objeto)
        For Each o In t.Restricciones().ToList()
            GuardaObjeto(E, o)
        Next
    End Sub

    Private Sub CreaIndiceFisico(E As EstadoSesion, t As Objeto, ix As Indice, esRestriccion As Boolean)
        If ix.Agrupado Then
            ix.IndId = 1
        Else
            ix.IndId = Math.Max(2, If(t.Indices.Count = 0, 2, t.Indices.Max(Function(i) i.IndId) + 1))
        End If
        Dim nf = Q(t.Catalogo.Nombre) & "." & Q(t.Nombre & "$" & ix.Nombre)
        Try
            Sqlite(E, "CREATE " & If(ix.Unico, "UNIQUE ", "") & "INDEX " & nf & " ON " & Q(t.Nombre) & " (" & String.Join(", ", ix.Columnas.Select(Function(x) Q(x))) & ")")
        Catch ex As ErrorTsql When ex.Numero = 2601 OrElse ex.Numero = 2627
            Throw New ErrorTsql(1505, "La instrucción CREATE UNIQUE INDEX terminó porque se encontró una clave duplicada para el nombre de objeto 'dbo." & t.Nombre & "' y el nombre de índice '" & ix.Nombre & "'.")
        End Try
        t.Indices.Add(ix)
    End Sub

    Private Sub AnadeElementos(E As EstadoSesion, ctx As Contexto, st As AlterTableAddTableElementStatement)
        Dim t = TablaDe(E, ctx, st.SchemaObjectName)
        Dim comprobar = st.ExistingRowsCheckEnforcement <> ConstraintEnforcement.NoCheck
        Atomico(E, Sub()
                       CambioEsquema(E, t.Catalogo)
                       Dim c = t.Catalogo
                       Dim tabla = Q(c.Nombre) & "." & Q(t.Nombre)
                       Dim tieneFilas As Boolean? = Nothing
                       Dim pendientes As New List(Of Action)
                       Dim antes = New HashSet(Of Objeto)(t.Restricciones())
                       Dim nuevas As New List(Of Columna)
                       For Each cd In st.Definition.ColumnDefinitions
                           Dim col = AnadeColumnaDef(E, ctx, t, cd, pendientes)
                           nuevas.Add(col)
                           Dim conValores = cd.DefaultConstraint IsNot Nothing AndAlso (cd.DefaultConstraint.WithValues OrElse Not col.Nulo)
                           If Not col.Nulo AndAlso col.Defecto Is Nothing Then
                               If Not tieneFilas.HasValue Then tieneFilas = SqliteFilas(E, "SELECT 1 FROM " & tabla & " LIMIT 1").Count > 0
                               If tieneFilas.Value Then
                                   Throw New ErrorTsql(4901, "ALTER TABLE sólo permite agregar columnas que puedan contener valores NULL, tengan una definición DEFAULT especificada, sean columnas de identidad o de tipo timestamp, o bien, si no se cumple ninguna de las condiciones anteriores, la tabla debe estar vacía para permitir la adición de esta columna. No se puede agregar la columna '" & col.Nombre & "' a la tabla '" & t.Nombre & "' porque no cumple estas condiciones.")
                               End If
                           End If
                           Dim def = ""
                           If conValores Then
                               Dim v = Evalua(E, New Contexto With {.Cat = c, .Resultados = New List(Of ResultadoSql), .Sesion = ctx.Sesion}, ExpresionDeTexto(col.Defecto.Definicion), Nothing)
                               def = " DEFAULT " & LiteralSqlite(AlmacenT(Convierte(v, col.Tipo), Nothing))
                           End If
                           Sqlite(E, "ALTER TABLE " & tabla & " ADD COLUMN " & Q(col.Nombre) & " " & col.Tipo.TipoSqlite() & def)
                       Next
                       For Each p In pendientes : p() : Next
                       For Each r In st.Definition.TableConstraints
                           AnadeRestriccion(E, ctx, t, r, Nothing, comprobar)
                       Next
                       For Each col In nuevas : GuardaColumna(E, t, col, False) : Next
                       Dim creadas = t.Restricciones().Where(Function(o) Not antes.Contains(o)).ToList()
                       For Each o In creadas : GuardaObjeto(E, o) : Next
                       If creadas.Any(Function(o) o.Tipo = "PK" OrElse o.Tipo = "UQ") Then GuardaIndices(E, t)
                       If creadas.Any(Function(o) o.Tipo = "F") Then GuardaClaves(E, t)
                       For Each o In creadas.Where(Function(x) x.Tipo = "D" AndAlso x.ColsRestr IsNot Nothing)
                           Dim cc = t.Columna(o.ColsRestr(0))
                           If cc IsNot Nothing AndAlso Not nuevas.Contains(cc) Then GuardaDefecto(E, t, cc)
                       Next
                       If nuevas.Count > 0 OrElse creadas.Any(Function(o) o.Tipo = "C" OrElse o.Tipo = "F") Then RehaceComprobaciones(E, t)
                   End Sub)
    End Sub

    Friend Shared Function LiteralSqlite(v As Object) As String
        If v Is Nothing OrElse v Is DBNull.Value Then Return "NULL"
        If TypeOf v Is String Then Return L(CStr(v))
        If TypeOf v Is Double Then Return CDbl(v).ToString("R", Inv)
        If TypeOf v Is Byte() Then Return "X'" & BitConverter.ToString(CType(v, Byte())).Replace("-", "") & "'"
        Return Convert.ToString(v, Inv)
    End Function

    ''' <summary>The objects that read column col of table t (they stop ALTER/DROP COLUMN).</summary>
    Private Function Dependientes(t As Objeto, col As String, nuevo As TipoT) As List(Of String)
        Dim r As New List(Of String)
        Dim viejo = t.Columna(col).Tipo
        Dim soloLongitud = nuevo IsNot Nothing AndAlso nuevo.Nombre = viejo.Nombre AndAlso (nuevo.Nombre = "varchar" OrElse nuevo.Nombre = "nvarchar" OrElse nuevo.Nombre = "varbinary") AndAlso
                           (nuevo.Longitud < 0 OrElse (viejo.Longitud >= 0 AndAlso nuevo.Longitud >= viejo.Longitud))
        For Each ix In t.Indices
            If ix.Columnas.Concat(ix.Incluidas).Contains(col, StringComparer.OrdinalIgnoreCase) Then
                If soloLongitud AndAlso (ix.Restriccion Is Nothing OrElse ix.Restriccion.Tipo = "UQ") Then Continue For
                r.Add(ix.Nombre)
            End If
        Next
        For Each o In t.Restricciones()
            Select Case o.Tipo
                Case "C"
                    If soloLongitud Then Continue For
                    If o.ColsRestr.Contains(col, StringComparer.OrdinalIgnoreCase) OrElse Text.RegularExpressions.Regex.IsMatch(o.Definicion, "(^|[^\w])\[?" & Text.RegularExpressions.Regex.Escape(col) & "\]?($|[^\w])", Text.RegularExpressions.RegexOptions.IgnoreCase) Then r.Add(o.Nombre)
                Case "F"
                    If o.ColsRestr.Contains(col, StringComparer.OrdinalIgnoreCase) Then r.Add(o.Nombre)
                Case "D"
                    If o.ColsRestr IsNot Nothing AndAlso o.ColsRestr.Contains(col, StringComparer.OrdinalIgnoreCase) AndAlso (nuevo Is Nothing OrElse nuevo.Nombre <> viejo.Nombre) Then r.Add(o.Nombre)
            End Select
        Next
        For Each o In t.Catalogo.Objetos.Values.Where(Function(x) x.Tipo = "F" AndAlso x.RefTabla Is t)
            If o.RefCols.Contains(col, StringComparer.OrdinalIgnoreCase) Then r.Add(o.Nombre)
        Next
        Dim cc = t.Columna(col)
        If nuevo IsNot Nothing AndAlso cc.Defecto IsNot Nothing AndAlso cc.Defecto.Padre Is Nothing AndAlso nuevo.Nombre <> viejo.Nombre Then r.Add(cc.Defecto.Nombre)
        Return r.Distinct().ToList()
    End Function

    Private Sub CambiaColumna(E As EstadoSesion, ctx As Contexto, st As AlterTableAlterColumnStatement)
        Dim t = TablaDe(E, ctx, st.SchemaObjectName)
        Dim col = t.Columna(st.ColumnIdentifier.Value)
        If col Is Nothing Then Throw New ErrorTsql(4924, "ALTER TABLE ALTER COLUMN ha fallado porque la columna '" & st.ColumnIdentifier.Value & "' no existe en la tabla '" & t.Nombre & "'.")
        ' ALTER COLUMN forms that carry no data type, such as ADD or DROP ROWGUIDCOL, NOT FOR
        ' REPLICATION or PERSISTED, return without doing anything here. SQL Server applies them.
        If st.DataType Is Nothing Then Return
        Dim nuevo = Tipo(st.DataType)
        Dim nulo = st.AlterTableAlterColumnOption <> AlterTableAlterColumnOption.NotNull
        Dim deps = Dependientes(t, col.Nombre, nuevo)
        If deps.Count > 0 AndAlso Not (nuevo.ToString() = col.Tipo.ToString() AndAlso nulo = col.Nulo) Then
            For Each d In deps
                ctx.Resultados.Add(Mensaje(New ErrorTsql(5074, "El objeto '" & d & "' depende de la columna '" & col.Nombre & "'.")))
            Next
            Throw New ErrorTsql(4922, "ALTER TABLE ALTER COLUMN " & col.Nombre & " ha fallado porque uno o más objetos tienen acceso a esta columna.")
        End If
        Atomico(E, Sub()
                       CambioEsquema(E, t.Catalogo)
                       Dim c = t.Catalogo
                       Dim tabla = Q(c.Nombre) & "." & Q(t.Nombre)
                       Dim viejo = col.Tipo
                       If nuevo.EsTexto AndAlso nuevo.Longitud > 0 AndAlso (Not viejo.EsTexto OrElse viejo.Longitud < 0 OrElse viejo.Longitud > nuevo.Longitud) Then
                           If SqliteFilas(E, "SELECT 1 FROM " & tabla & " WHERE length(rtrim(" & Q(col.Nombre) & ", ' ')) > " & nuevo.Longitud & " LIMIT 1").Count > 0 Then
                               Throw New ErrorTsql(2628, "Los datos de cadena o binarios se truncarían en la tabla '" & c.Nombre & ".dbo." & t.Nombre & "', columna '" & col.Nombre & "'.")
                           End If
                       End If
                       If Not nulo Then
                           If SqliteFilas(E, "SELECT 1 FROM " & tabla & " WHERE " & Q(col.Nombre) & " IS NULL LIMIT 1").Count > 0 Then
                               Throw New ErrorTsql(515, "No se puede insertar el valor NULL en la columna '" & col.Nombre & "', tabla '" & c.Nombre & ".dbo." & t.Nombre & "'. La columna no admite valores NULL. Error de UPDATE.")
                           End If
                       End If
                       Dim conv = "tsql_conv(" & Q(col.Nombre) & ", '" & nuevo.Nombre & "', " & nuevo.Longitud & ", " & nuevo.Escala & ", 0, '" & viejo.Nombre & "', " & viejo.Escala & ")"
                       col.Tipo = nuevo
                       col.Nulo = nulo
                       If nuevo.TipoSqlite() = viejo.TipoSqlite() Then
                           If nuevo.ToString() <> viejo.ToString() AndAlso (nuevo.EsDecimal OrElse nuevo.EsFecha OrElse nuevo.EsEntero OrElse (nuevo.Nombre = "char" AndAlso viejo.Nombre <> "char")) Then
                               QuitaComprobaciones(E, t)
                               Sqlite(E, "UPDATE " & tabla & " SET " & Q(col.Nombre) & " = " & conv & " WHERE " & Q(col.Nombre) & " IS NOT NULL")
                           End If
                       Else
                           RehaceTabla(E, t, New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {{col.Nombre, conv}})
                       End If
                       GuardaColumna(E, t, col, True)
                       RehaceComprobaciones(E, t)
                   End Sub)
    End Sub

    ''' <summary>Builds table t again in SQLite from its catalog entry, copying its rows (conversiones: column = SQL over the old row).</summary>
    Private Sub RehaceTabla(E As EstadoSesion, t As Objeto, conversiones As Dictionary(Of String, String))
        Dim c = t.Catalogo
        Dim tmp = "__nueva_" & t.Nombre
        QuitaComprobaciones(E, t)
        Dim viejas = SqliteFilas(E, "SELECT name FROM " & Q(c.Nombre) & ".pragma_table_info(@t)", "@t", t.Nombre).Select(Function(f) CStr(f(0))).ToList()
        Sqlite(E, "DROP TABLE IF EXISTS " & Q(c.Nombre) & "." & Q(tmp))
        Sqlite(E, "CREATE TABLE " & Q(c.Nombre) & "." & Q(tmp) & " (" & ColumnasFisicas(t) & ")")
        Dim cols = t.Columnas.Where(Function(x) viejas.Contains(x.Nombre, StringComparer.OrdinalIgnoreCase)).ToList()
        Dim exprs = cols.Select(Function(x) If(conversiones IsNot Nothing AndAlso conversiones.ContainsKey(x.Nombre), conversiones(x.Nombre), Q(x.Nombre)))
        Sqlite(E, "INSERT INTO " & Q(c.Nombre) & "." & Q(tmp) & " (" & String.Join(", ", cols.Select(Function(x) Q(x.Nombre))) & ") SELECT " & String.Join(", ", exprs) & " FROM " & Q(c.Nombre) & "." & Q(t.Nombre))
        Sqlite(E, "DROP TABLE " & Q(c.Nombre) & "." & Q(t.Nombre))
        Sqlite(E, "ALTER TABLE " & Q(c.Nombre) & "." & Q(tmp) & " RENAME TO " & Q(t.Nombre))
        For Each ix In t.Indices
            Sqlite(E, "CREATE " & If(ix.Unico, "UNIQUE ", "") & "INDEX " & Q(c.Nombre) & "." & Q(t.Nombre & "$" & ix.Nombre) & " ON " & Q(t.Nombre) & " (" & String.Join(", ", ix.Columnas.Select(Function(x) Q(x))) & ")")
        Next
        E.FirmasRegistro.Remove(Clave(t))
    End Sub

    Private Sub QuitaElementos(E As EstadoSesion, ctx As Contexto, st As AlterTableDropTableElementStatement)
        Dim t = TablaDe(E, ctx, st.SchemaObjectName)
        Atomico(E, Sub()
                       CambioEsquema(E, t.Catalogo)
                       Dim c = t.Catalogo
                       Dim relacionadas As New List(Of Objeto)
                       Dim indices = False, comprobaciones = False
                       For Each el In st.AlterTableDropTableElements
                           Dim n = el.Name.Value
                           If el.TableElementType = TableElementType.Column Then
                               Dim col = t.Columna(n)
                               If col Is Nothing Then
                                   If el.IsIfExists Then Continue For
                                   Throw New ErrorTsql(4924, "ALTER TABLE DROP COLUMN ha fallado porque la columna '" & n & "' no existe en la tabla '" & t.Nombre & "'.")
                               End If
                               Dim deps = Dependientes(t, col.Nombre, Nothing)
                               If deps.Count > 0 Then
                                   For Each d In deps
                                       ctx.Resultados.Add(Mensaje(New ErrorTsql(5074, "El objeto '" & d & "' depende de la columna '" & col.Nombre & "'.")))
                                   Next
                                   Throw New ErrorTsql(4922, "ALTER TABLE DROP COLUMN " & col.Nombre & " ha fallado porque uno o más objetos tienen acceso a esta columna.")
                               End If
                               QuitaComprobaciones(E, t)
                               Sqlite(E, "ALTER TABLE " & Q(c.Nombre) & "." & Q(t.Nombre) & " DROP COLUMN " & Q(col.Nombre))
                               QuitaColumna(E, t, col)
                               t.Columnas.Remove(col)
                               E.FirmasRegistro.Remove(Clave(t))
                               comprobaciones = True
                           ElseIf el.TableElementType = TableElementType.Index Then
                               QuitaIndice(E, t, n)
                               indices = True
                           Else
                               Dim o = c.Busca(n)
                               If o Is Nothing OrElse o.Padre IsNot t OrElse o.Tipo = "TR" Then
                                   If el.IsIfExists Then Continue For
                                   ctx.Resultados.Add(Mensaje(New ErrorTsql(3728, "'" & n & "' no es una restricción.")))
                                   Throw New ErrorTsql(3727, "No se pudo quitar la restricción. Vea los errores anteriores.")
                               End If
                               If o.Tipo = "PK" OrElse o.Tipo = "UQ" Then
                                   Dim usa = c.Objetos.Values.FirstOrDefault(Function(x) x.Tipo = "F" AndAlso x.RefTabla Is t AndAlso x.RefCols.Count = o.ColsRestr.Count AndAlso x.RefCols.All(Function(k) o.ColsRestr.Contains(k, StringComparer.OrdinalIgnoreCase)))
                                   If usa IsNot Nothing Then
                                       ctx.Resultados.Add(Mensaje(New ErrorTsql(3725, "La restricción '" & o.Nombre & "' está siendo utilizada por la restricción FOREIGN KEY '" & usa.Nombre & "' de la tabla '" & usa.Padre.Nombre & "', columna '" & usa.ColsRestr(0) & "'.")))
                                       Throw New ErrorTsql(3727, "No se pudo quitar la restricción. Vea los errores anteriores.")
                                   End If
                                   Dim ix = t.Indices.First(Function(i) i.Restriccion Is o)
                                   Sqlite(E, "DROP INDEX IF EXISTS " & Q(c.Nombre) & "." & Q(t.Nombre & "$" & ix.Nombre))
                                   t.Indices.Remove(ix)
                                   indices = True
                               ElseIf o.Tipo = "D" Then
                                   For Each col In t.Columnas
                                       If col.Defecto Is o Then col.Defecto = Nothing : GuardaDefecto(E, t, col)
                                   Next
                               ElseIf o.Tipo = "F" Then
                                   relacionadas.Add(o.RefTabla)
                                   comprobaciones = True
                               ElseIf o.Tipo = "C" Then
                                   comprobaciones = True
                               End If
                               BorraObjeto(E, o)
                           End If
                       Next
                       If indices Then GuardaIndices(E, t)
                       If comprobaciones Then RehaceComprobaciones(E, t)
                       For Each r In relacionadas.Distinct()
                           If r IsNot t Then RehaceComprobaciones(E, r)
                       Next
                   End Sub)
    End Sub

    Private Sub ComprobacionRestricciones(E As EstadoSesion, ctx As Contexto, st As AlterTableConstraintModificationStatement)
        Dim t = TablaDe(E, ctx, st.SchemaObjectName)
        Dim activa = st.ConstraintEnforcement = ConstraintEnforcement.Check
        Atomico(E, Sub()
                       CambioEsquema(E, t.Catalogo)
                       Dim afectadas As New List(Of Objeto)
                       If st.All Then
                           afectadas.AddRange(t.Restricciones().Where(Function(o) o.Tipo = "C" OrElse o.Tipo = "F"))
                       Else
                           For Each i In st.ConstraintNames
                               Dim o = t.Catalogo.Busca(i.Value, "C", "F")
                               If o Is Nothing OrElse o.Padre IsNot t Then
                                   Throw New ErrorTsql(4917, "La restricción '" & i.Value & "' no existe.")
                               End If
                               afectadas.Add(o)
                           Next
                       End If
                       For Each o In afectadas
                           o.Habilitado = activa
                           GuardaObjeto(E, o)
                       Next
                       RehaceComprobaciones(E, t)
                       For Each r In afectadas.Where(Function(o) o.Tipo = "F").Select(Function(o) o.RefTabla).Distinct()
                           If r IsNot t Then RehaceComprobaciones(E, r)
                       Next
                   End Sub)
    End Sub

    Private Sub HabilitaTriggers(E As EstadoSesion, t As Objeto, todos As Boolean, nombres As List(Of String), activa As Boolean)
        Atomico(E, Sub()
                       CambioEsquema(E, t.Catalogo)
                       Dim lista As List(Of Objeto)
                       If todos Then
                           lista = t.Triggers().ToList()
                       Else
                           lista = New List(Of Objeto)
                           For Each n In nombres
                               Dim o = t.Catalogo.Busca(n, "TR")
                               If o Is Nothing OrElse o.Padre IsNot t Then Throw New ErrorTsql(3701, "No se puede encontrar el desencadenador '" & n & "' porque no existe o no tiene permiso.")
                               lista.Add(o)
                           Next
                       End If
                       For Each o In lista
                           o.Habilitado = activa
                           GuardaObjeto(E, o)
                       Next
                   End Sub)
    End Sub

    Private Sub QuitaObjetos(E As EstadoSesion, ctx As Contexto, st As DropObjectsStatement, tipo As String, que As String)
        For Each n In st.Objects
            Dim tr As New Traductor(Me, E, ctx, ctx.Cat)
            Dim c = tr.CatalogoDe(n)
            Dim o = c.Busca(n.BaseIdentifier.Value, tipo.Split("|"c))
            If o Is Nothing Then
                If st.IsIfExists Then Continue For
                Throw New ErrorTsql(3701, "No se puede quitar " & que & " '" & Traductor.TextoNombre(n) & "' porque no existe o no tiene permiso.")
            End If
            Atomico(E, Sub()
                           CambioEsquema(E, c)
                           Select Case tipo
                               Case "U" : QuitaTabla(E, o)
                               Case "D"
                                   If c.Objetos.Values.Any(Function(x) x.Tipo = "U" AndAlso x.Columnas.Any(Function(col) col.Defecto Is o)) Then
                                       Throw New ErrorTsql(3716, "No se puede quitar el valor predeterminado '" & o.Nombre & "' porque está enlazado a una o más columnas.")
                                   End If
                                   If o.Padre IsNot Nothing Then Throw New ErrorTsql(3716, "No se puede quitar el valor predeterminado '" & o.Nombre & "' porque está enlazado a una o más columnas.")
                                   BorraObjeto(E, o)
                               Case Else
                                   BorraObjeto(E, o)
                           End Select
                       End Sub)
        Next
    End Sub

    Private Sub QuitaTabla(E As EstadoSesion, t As Objeto)
        Dim c = t.Catalogo
        Dim fk = c.Objetos.Values.FirstOrDefault(Function(x) x.Tipo = "F" AndAlso x.RefTabla Is t AndAlso x.Padre IsNot t)
        If fk IsNot Nothing Then
            Throw New ErrorTsql(3726, "No se puede quitar el objeto '" & t.Nombre & "' porque una restricción FOREIGN KEY hace referencia a él.")
        End If
        Dim padres = t.Restricciones().Where(Function(o) o.Tipo = "F").Select(Function(o) o.RefTabla).Where(Function(x) x IsNot t).Distinct().ToList()
        QuitaComprobaciones(E, t)
        Sqlite(E, "DROP TABLE " & Q(c.Nombre) & "." & Q(t.Nombre))
        For Each o In c.Objetos.Values.Where(Function(x) x.Padre Is t).ToList()
            BorraObjeto(E, o)
        Next
        BorraObjeto(E, t)
        E.FirmasRegistro.Remove(Clave(t))
        For Each p In padres : RehaceComprobaciones(E, p) : Next
    End Sub

    Private Sub CreaIndice(E As EstadoSesion, ctx As Contexto, st As CreateIndexStatement)
        Dim t = TablaDe(E, ctx, st.OnName)
        Dim n = st.Name.Value
        If t.Indices.Any(Function(i) String.Equals(i.Nombre, n, StringComparison.OrdinalIgnoreCase)) Then
            Throw New ErrorTsql(1913, "La operación ha fallado porque ya existe un índice o una estadística con el nombre '" & n & "' en la tabla '" & t.Nombre & "'.")
        End If
        Dim agrupado = st.Clustered.HasValue AndAlso st.Clustered.Value
        If agrupado Then
            Dim otro = t.Indices.FirstOrDefault(Function(i) i.Agrupado)
            If otro IsNot Nothing Then Throw New ErrorTsql(1902, "No se pueden crear varios índices clúster en la tabla 'dbo." & t.Nombre & "'. Quite el índice clúster '" & otro.Nombre & "' existente antes de crear otro.")
        End If
        ' The index's WHERE filter and its options are not read. A filtered UNIQUE index is
        ' therefore enforced over every row here, whereas SQL Server checks only the rows the
        ' filter selects. Included columns go into the catalog but not into the SQLite index.
        Dim ix As New Indice With {.Nombre = n, .Unico = st.Unique, .Agrupado = agrupado,
            .Columnas = st.Columns.Select(Function(x) NombreColumna(t, x.Column)).ToList(),
            .Incluidas = If(st.IncludeColumns Is Nothing, New List(Of String), st.IncludeColumns.Select(Function(x) NombreColumna(t, x)).ToList())}
        Atomico(E, Sub()
                       CambioEsquema(E, t.Catalogo)
                       CreaIndiceFisico(E, t, ix, False)
                       GuardaIndices(E, t)
                   End Sub)
    End Sub

    Private Sub QuitaIndices(E As EstadoSesion, ctx As Contexto, st As DropIndexStatement)
        For Each cl In st.DropIndexClauses
            Dim tn As SchemaObjectName, n As String
            If TypeOf cl Is DropIndexClause Then
                Dim d = CType(cl, DropIndexClause)
                tn = d.Object : n = d.Index.Value
            Else
                Dim b = CType(cl, BackwardsCompatibleDropIndexClause)
                n = b.Index.ChildIdentifier.Value
                tn = New SchemaObjectName()
                If b.Index.DatabaseIdentifier IsNot Nothing Then tn.Identifiers.Add(b.Index.DatabaseIdentifier)
                If b.Index.SchemaIdentifier IsNot Nothing OrElse b.Index.DatabaseIdentifier IsNot Nothing Then tn.Identifiers.Add(If(b.Index.SchemaIdentifier, New Identifier With {.Value = ""}))
                tn.Identifiers.Add(b.Index.BaseIdentifier)
            End If
            Dim tr As New Traductor(Me, E, ctx, ctx.Cat)
            Dim c = tr.CatalogoDe(tn)
            Dim t = c.Busca(tn.BaseIdentifier.Value, "U")
            If t Is Nothing OrElse Not t.Indices.Any(Function(i) String.Equals(i.Nombre, n, StringComparison.OrdinalIgnoreCase)) Then
                If st.IsIfExists Then Continue For
                Throw New ErrorTsql(3703, "No se puede quitar el índice '" & tn.BaseIdentifier.Value & "." & n & "' porque no existe o no tiene permiso.")
            End If
            Atomico(E, Sub()
                           CambioEsquema(E, t.Catalogo)
                           QuitaIndice(E, t, n)
                           GuardaIndices(E, t)
                       End Sub)
        Next
    End Sub

    Private Sub QuitaIndice(E As EstadoSesion, t As Objeto, n As String)
        Dim ix = t.Indices.FirstOrDefault(Function(i) String.Equals(i.Nombre, n, StringComparison.OrdinalIgnoreCase))
        If ix Is Nothing Then Throw New ErrorTsql(3703, "No se puede quitar el índice '" & t.Nombre & "." & n & "' porque no existe o no tiene permiso.")
        If ix.Restriccion IsNot Nothing Then
            Throw New ErrorTsql(3723, "No se permite un DROP INDEX explícito en el índice '" & t.Nombre & "." & ix.Nombre & "'. Se está utilizando para exigir la restricción " & If(ix.Restriccion.Tipo = "PK", "PRIMARY KEY", "UNIQUE KEY") & ".")
        End If
        Sqlite(E, "DROP INDEX IF EXISTS " & Q(t.Catalogo.Nombre) & "." & Q(t.Nombre & "$" & ix.Nombre))
        t.Indices.Remove(ix)
    End Sub
#End Region

#Region "Comprobaciones en SQLite"
    Private Sub QuitaComprobaciones(E As EstadoSesion, t As Objeto)
        Dim s = Q(t.Catalogo.Nombre) & "."
        For Each ev In {"i", "u", "d"}
            Sqlite(E, "DROP TRIGGER IF EXISTS " & s & Q(t.Nombre & "$e" & ev))
        Next
    End Sub

    ''' <summary>Writes table t's SQLite triggers that check NOT NULL, lengths, CHECK and FOREIGN KEY constraints
    ''' (both as child and as parent), raising SQL Server's errors.</summary>
    Friend Sub RehaceComprobaciones(E As EstadoSesion, t As Objeto)
        QuitaComprobaciones(E, t)
        Dim c = t.Catalogo
        Dim ctx As New Contexto With {.Cat = c, .Resultados = New List(Of ResultadoSql), .Sesion = E.Sesion}
        For Each ev In {"INSERT", "UPDATE", "DELETE"}
            Dim casos As New List(Of String)
            Dim previas As New List(Of String)
            If ev <> "DELETE" Then
                ' NOT NULL and lengths: the row's values go to tsql_comprueba, which knows the columns (kept short:
                ' SQLite reads every trigger's text again on each change of the catalog's tables).
                If t.Columnas.Any(Function(x) Not x.Nulo OrElse (x.Tipo.EsTexto AndAlso x.Tipo.Longitud > 0)) Then
                    For desde = 0 To t.Columnas.Count - 1 Step 100
                        Dim parte = t.Columnas.Skip(desde).Take(100)
                        previas.Add("SELECT tsql_comprueba(" & L(c.Nombre) & ", " & L(t.Nombre) & ", '" & ev & "', " & desde & ", " & t.Columnas.Count & ", " &
                                    String.Join(", ", parte.Select(Function(x) "NEW." & Q(x.Nombre))) & ");")
                    Next
                End If
                For Each o In t.Restricciones().Where(Function(x) x.Tipo = "C" AndAlso x.Habilitado)
                    Dim cond = CondicionFila(E, ctx, t, o.Definicion, "NEW")
                    casos.Add("WHEN NOT (" & cond & ") THEN RAISE(ABORT, " & L("TSQL|547|Instrucción " & ev & " en conflicto con la restricción CHECK """ & o.Nombre & """. El conflicto ha aparecido en la base de datos """ & c.Nombre & """, tabla ""dbo." & t.Nombre & """" & If(o.ColsRestr.Count = 1, ", column '" & o.ColsRestr(0) & "'", "") & ".") & ")")
                Next
                For Each o In t.Restricciones().Where(Function(x) x.Tipo = "F" AndAlso x.Habilitado AndAlso x.RefTabla IsNot Nothing)
                    Dim noNulo = String.Join(" AND ", o.ColsRestr.Select(Function(x) "NEW." & Q(x) & " IS NOT NULL"))
                    Dim enlace = String.Join(" AND ", o.ColsRestr.Select(Function(x, i) Q(o.RefCols(i)) & " = NEW." & Q(x)))
                    Dim cambio = If(ev = "UPDATE", " AND (" & String.Join(" OR ", o.ColsRestr.Select(Function(x) "NEW." & Q(x) & " IS NOT OLD." & Q(x))) & ")", "")
                    casos.Add("WHEN " & noNulo & cambio & " AND NOT EXISTS (SELECT 1 FROM " & Q(o.RefTabla.Nombre) & " WHERE " & enlace & ") THEN RAISE(ABORT, " &
                              L("TSQL|547|Instrucción " & ev & " en conflicto con la restricción FOREIGN KEY """ & o.Nombre & """. El conflicto ha aparecido en la base de datos """ & c.Nombre & """, tabla ""dbo." & o.RefTabla.Nombre & """, column '" & o.RefCols(0) & "'.") & ")")
                Next
            End If
            If ev <> "INSERT" Then
                For Each o In c.Objetos.Values.Where(Function(x) x.Tipo = "F" AndAlso x.Habilitado AndAlso x.RefTabla Is t AndAlso x.Padre IsNot Nothing)
                    Dim hijo = o.Padre
                    Dim enlace = String.Join(" AND ", o.ColsRestr.Select(Function(x, i) Q(x) & " = OLD." & Q(o.RefCols(i))))
                    Dim cambio = If(ev = "UPDATE", "(" & String.Join(" OR ", o.RefCols.Select(Function(x) "NEW." & Q(x) & " IS NOT OLD." & Q(x))) & ") AND ", "")
                    casos.Add("WHEN " & cambio & "EXISTS (SELECT 1 FROM " & Q(hijo.Nombre) & " WHERE " & enlace & ") THEN RAISE(ABORT, " &
                              L("TSQL|547|Instrucción " & ev & " en conflicto con la restricción REFERENCE """ & o.Nombre & """. El conflicto ha aparecido en la base de datos """ & c.Nombre & """, tabla ""dbo." & hijo.Nombre & """, column '" & o.ColsRestr(0) & "'.") & ")")
                Next
            End If
            If casos.Count = 0 AndAlso previas.Count = 0 Then Continue For
            Sqlite(E, "CREATE TRIGGER " & Q(c.Nombre) & "." & Q(t.Nombre & "$e" & ev.Substring(0, 1).ToLowerInvariant()) & " AFTER " & ev & " ON " & Q(t.Nombre) &
                   " BEGIN " & String.Join(" ", previas) & If(casos.Count > 0, " SELECT CASE " & String.Join(" ", casos) & " END;", "") & " END")
        Next
    End Sub
#End Region

#Region "Vistas, desencadenadores, funciones y procedimientos"
    Private Sub CreaModulo(E As EstadoSesion, ctx As Contexto, n As SchemaObjectName, tipo As String, st As TSqlStatement, cifrado As Boolean, padre As Objeto)
        Dim tr As New Traductor(Me, E, ctx, ctx.Cat)
        Dim c = If(padre IsNot Nothing, padre.Catalogo, tr.CatalogoDe(n))
        Dim nombre = n.BaseIdentifier.Value
        If c.Busca(nombre) IsNot Nothing Then Throw New ErrorTsql(2714, "Ya hay un objeto con el nombre '" & nombre & "' en la base de datos.")
        Dim definicion = Texto(st)
        Atomico(E, Sub()
                       CambioEsquema(E, c)
                       Dim o = NuevoObjeto(E, c, nombre, tipo, padre)
                       o.Definicion = definicion
                       o.Cifrado = cifrado
                       o.Ast = Nothing
                       o.Cache = Nothing
                       GuardaObjeto(E, o)
                       If tipo = "V" Then
                           Dim v As VistaT
                           Try
                               v = Vista(E, ctx, o)
                           Catch ex As ErrorTsql
                               Throw New ErrorTsql(ex.Numero, ex.Message)
                           End Try
                           Dim vistos As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                           For i = 0 To v.Columnas.Count - 1
                               Dim cn = v.Columnas(i).Nombre
                               If String.IsNullOrEmpty(cn) Then
                                   Throw New ErrorTsql(4511, "Crear una vista o función produjo un error porque no se especificó ningún nombre de columna para la columna " & (i + 1) & ".")
                               End If
                               If Not vistos.Add(cn) Then
                                   Throw New ErrorTsql(4506, "Los nombres de columna de cada vista deben ser únicos. El nombre de columna '" & cn & "' de la vista '" & nombre & "' se especificó más de una vez.")
                               End If
                           Next
                       End If
                   End Sub)
    End Sub

    ''' <summary>Checks a module's statements as SQL Server does when it is created: a column that doesn't exist in a
    ''' table that does is an error now; a table that doesn't exist yet waits until the module runs.</summary>
    Private Sub ValidaModulo(E As EstadoSesion, ctx As Contexto, cuerpo As StatementList, cabecera As ProcedureStatementBodyBase, tabla As Objeto)
        If cuerpo Is Nothing OrElse E.Restaurando Then Return
        Dim c2 As New Contexto With {.Cat = ctx.Cat, .Resultados = New List(Of ResultadoSql), .Sesion = ctx.Sesion}
        If tabla IsNot Nothing Then
            c2.Cat = tabla.Catalogo
            c2.Trigger = New InfoTrigger With {.Tabla = tabla, .Ins = "__I_" & Id(tabla), .Del = "__D_" & Id(tabla), .Columnas = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)}
        End If
        If cabecera IsNot Nothing Then
            For Each p In cabecera.Parameters
                Try
                    c2.Vars(p.VariableName.Value) = New Variable With {.Tipo = Tipo(p.DataType)}
                Catch ex As ErrorTsql
                End Try
            Next
            Dim f = TryCast(cabecera, FunctionStatementBody)
            If f IsNot Nothing AndAlso TypeOf f.ReturnType Is TableValuedFunctionReturnType Then
                Dim b = CType(f.ReturnType, TableValuedFunctionReturnType).DeclareTableVariableBody
                ' The returned table as the check of the body sees it: its columns, no rows.
                c2.Tablas(b.VariableName.Value) = New Objeto With {.Nombre = "__valida", .Tipo = "S", .Fisico = "__valida", .Indices = New List(Of Indice), .Catalogo = c2.Cat,
                    .Columnas = b.Definition.ColumnDefinitions.Select(Function(cd) New Columna With {.Nombre = cd.ColumnIdentifier.Value, .Tipo = Tipo(cd.DataType)}).ToList()}
            End If
        End If
        ValidaLista(E, c2, cuerpo.Statements)
    End Sub

    Private Sub ValidaLista(E As EstadoSesion, c2 As Contexto, sentencias As IEnumerable(Of TSqlStatement))
        For Each st In sentencias
            Try
                Dim t As New Traductor(Me, E, c2, c2.Cat)
                Select Case True
                    Case TypeOf st Is DeclareVariableStatement
                        For Each d In CType(st, DeclareVariableStatement).Declarations
                            c2.Vars(d.VariableName.Value) = New Variable With {.Tipo = Tipo(d.DataType)}
                        Next
                    Case TypeOf st Is SelectStatement : t.Consulta(CType(st, SelectStatement).QueryExpression)
                    Case TypeOf st Is InsertStatement : t.Insercion(CType(st, InsertStatement).InsertSpecification)
                    Case TypeOf st Is UpdateStatement : t.Actualizacion(CType(st, UpdateStatement).UpdateSpecification)
                    Case TypeOf st Is DeleteStatement : t.Borrado(CType(st, DeleteStatement).DeleteSpecification)
                    Case TypeOf st Is DeclareCursorStatement : t.Consulta(CType(st, DeclareCursorStatement).CursorDefinition.Select.QueryExpression)
                    Case TypeOf st Is SetVariableStatement
                        Dim sv = CType(st, SetVariableStatement)
                        If sv.Expression IsNot Nothing Then t.Suelta(sv.Expression)
                    Case TypeOf st Is IfStatement
                        Dim i = CType(st, IfStatement)
                        t.Bool(i.Predicate)
                        ValidaLista(E, c2, {i.ThenStatement})
                        If i.ElseStatement IsNot Nothing Then ValidaLista(E, c2, {i.ElseStatement})
                    Case TypeOf st Is WhileStatement
                        Dim w = CType(st, WhileStatement)
                        t.Bool(w.Predicate)
                        ValidaLista(E, c2, {w.Statement})
                    Case TypeOf st Is BeginEndBlockStatement
                        ValidaLista(E, c2, CType(st, BeginEndBlockStatement).StatementList.Statements)
                End Select
            Catch ex As ErrorTsql When ex.Numero = 207 OrElse ex.Numero = 4104 OrElse ex.Numero = 209
                Throw New ErrorTsql(ex.Numero, ex.Message)
            Catch ex As ErrorTsql
                ' Anything else (a table not made yet, a variable set up at run time) is found when the module runs.
            End Try
        Next
    End Sub

    ''' <summary>sp_bindefault / sp_unbindefault: a CREATE DEFAULT object bound to (or freed from) a column.</summary>
    Friend Sub EnlazaDefecto(E As EstadoSesion, ctx As Contexto, defecto As String, objeto As String, enlazar As Boolean)
        Dim partes = objeto.Split("."c).Select(Function(x) x.Trim("["c, "]"c)).ToList()
        If partes.Count < 2 Then Throw New ErrorTsql(15148, "El nombre de columna '" & objeto & "' no es válido; debe tener la forma tabla.columna.")
        Dim t = ctx.Cat.Busca(partes(partes.Count - 2), "U")
        If t Is Nothing Then Throw New ErrorTsql(15135, "El objeto '" & partes(partes.Count - 2) & "' no es válido para esta operación.")
        Dim col = t.Columna(partes.Last())
        If col Is Nothing Then Throw New ErrorTsql(15148, "La columna '" & objeto & "' no existe.")
        Dim d As Objeto = Nothing
        If enlazar Then
            d = ctx.Cat.Busca(defecto, "D")
            If d Is Nothing OrElse d.Padre IsNot Nothing Then Throw New ErrorTsql(15016, "No se puede encontrar el valor predeterminado '" & defecto & "'.")
            If col.Defecto IsNot Nothing AndAlso col.Defecto.Padre IsNot Nothing Then
                Throw New ErrorTsql(1787, "No se puede enlazar un valor predeterminado a una columna creada o modificada para que tenga un valor predeterminado.")
            End If
        ElseIf col.Defecto IsNot Nothing AndAlso col.Defecto.Padre IsNot Nothing Then
            Throw New ErrorTsql(15049, "No se puede desenlazar de '" & objeto & "'. Use ALTER TABLE DROP CONSTRAINT.")
        ElseIf col.Defecto Is Nothing Then
            Return
        End If
        Atomico(E, Sub()
                       CambioEsquema(E, t.Catalogo)
                       col.Defecto = d
                       GuardaDefecto(E, t, col)
                   End Sub)
    End Sub
#End Region

#Region "Bases de datos"
    ''' <summary>RESTORE DATABASE X FROM DISK='file': the file is a T-SQL script that builds the catalog.</summary>
    Private Sub Restaura(E As EstadoSesion, ctx As Contexto, st As RestoreStatement)
        ' RESTORE LOG, FILELISTONLY, HEADERONLY, VERIFYONLY and the other non-database kinds
        ' return silently with no result set. SQL Server runs them, and the ONLY forms return rows
        ' describing the backup.
        If st.Kind <> RestoreStatementKind.Database AndAlso st.Kind <> RestoreStatementKind.None Then Return
        If E.TranCount > 0 Then Throw New ErrorTsql(3021, "No se puede realizar una operación de copia de seguridad o restauración dentro de una transacción.", True)
        Dim nombre = ATexto(Evalua(E, ctx, If(st.DatabaseName.ValueExpression, New StringLiteral With {.Value = st.DatabaseName.Value}), Nothing))
        If st.DatabaseName.Identifier IsNot Nothing Then nombre = st.DatabaseName.Identifier.Value
        If st.Devices.Count = 0 Then Throw New ErrorTsql(3201, "No se puede abrir el dispositivo de copia de seguridad.", True)
        Dim ruta = ATexto(Evalua(E, ctx, st.Devices(0).PhysicalDevice, Nothing))
        Dim archivo = RutaLocal(ruta)
        If archivo Is Nothing Then
            Throw New ErrorTsql(3201, "No se puede abrir el dispositivo de copia de seguridad '" & ruta & "'. Error del sistema operativo 2(El sistema no puede encontrar el archivo especificado.).", True)
        End If
        Dim reemplaza = st.Options.Any(Function(o) o.OptionKind = RestoreOptionKind.Replace)
        If Catalogos.ContainsKey(nombre) AndAlso Not reemplaza Then
            Throw New ErrorTsql(3154, "El conjunto de copia de seguridad contiene una copia de seguridad de una base de datos distinta de la base de datos '" & nombre & "' existente.", True)
        End If
        Dim datos As String = Nothing
        For Each o In st.Options.OfType(Of MoveRestoreOption)()
            Dim destino = ATexto(Evalua(E, ctx, o.OSFileName, Nothing))
            ' Only the first MOVE target ending in .mdf is used, as the data file. Log and other
            ' MOVE targets are ignored, whereas SQL Server places each logical file where its MOVE
            ' says.
            If datos Is Nothing AndAlso destino.EndsWith(".mdf", StringComparison.OrdinalIgnoreCase) Then datos = destino
        Next
        If Catalogos.ContainsKey(nombre) Then QuitaCatalogo(E, nombre)
        Dim cat = CreaCatalogo(nombre, datos)
        Dim guion = File.ReadAllText(archivo)
        Dim s2 As New Sesion With {.Catalogo = cat.Nombre, .Usuario = "sa"}
        Dim E2 = Estado(s2)
        E2.Restaurando = True
        Dim res As New List(Of ResultadoSql)
        Try
            Dim c2 As New Contexto With {.Cat = cat, .Resultados = res, .Sesion = s2}
            EjecutaTexto(E2, guion, c2)
        Catch ex As ErrorTsql
            res.Add(Mensaje(ex))
        Finally
            Cierra(s2)
        End Try
        Dim errores = res.Where(Function(r) r.Mensaje IsNot Nothing AndAlso r.Mensaje.Severidad > 10).ToList()
        For Each r In errores : ctx.Resultados.Add(r) : Next
        If errores.Count > 0 Then
            Throw New ErrorTsql(3013, "RESTORE DATABASE finaliza de forma anómala.", True)
        End If
        ' The page count is the SQLite file's length divided by 8192. The messages then report a
        ' fixed 0.100 seconds and 1.000 MB/s, whereas SQL Server reports the pages it read and the
        ' measured time and rate.
        Dim paginas = CInt(New FileInfo(cat.Archivo).Length \ 8192)
        ctx.Resultados.Add(New ResultadoSql With {.Mensaje = New ErrorSql With {.Numero = 4035, .Severidad = 0, .Texto = "Se procesaron " & paginas & " páginas para la base de datos '" & cat.Nombre & "', archivo '" & cat.Nombre & "_Data' en el archivo 1."}})
        ctx.Resultados.Add(New ResultadoSql With {.Mensaje = New ErrorSql With {.Numero = 3014, .Severidad = 0, .Texto = "RESTORE DATABASE procesó correctamente " & paginas & " páginas en 0.100 segundos (1.000 MB/s)."}})
    End Sub

    ''' <summary>A client's path (backslashes, maybe a drive letter) as a file of this machine, found without regard to case.</summary>
    Friend Shared Function RutaLocal(ruta As String) As String
        Dim p = ruta.Replace("\"c, "/"c)
        If p.Length >= 2 AndAlso p(1) = ":"c Then p = p.Substring(2)
        If File.Exists(p) Then Return p
        Dim partes = p.Split({"/"c}, StringSplitOptions.RemoveEmptyEntries)
        Dim actual = If(p.StartsWith("/"), "/", Directory.GetCurrentDirectory())
        For Each parte In partes
            Dim siguiente = Path.Combine(actual, parte)
            If Directory.Exists(siguiente) OrElse File.Exists(siguiente) Then actual = siguiente : Continue For
            If Not Directory.Exists(actual) Then Return Nothing
            Dim hallado = Directory.GetFileSystemEntries(actual).FirstOrDefault(Function(x) String.Equals(Path.GetFileName(x), parte, StringComparison.OrdinalIgnoreCase))
            If hallado Is Nothing Then Return Nothing
            actual = hallado
        Next
        Return If(File.Exists(actual), actual, Nothing)
    End Function

    ''' <summary>Removes a catalog: every session lets go of its file, then the file goes.</summary>
    Private Sub QuitaCatalogo(E As EstadoSesion, nombre As String)
        Dim c = Catalogos(nombre)
        If c.Nombre.Equals("master", StringComparison.OrdinalIgnoreCase) Then Throw New ErrorTsql(3708, "No se puede quitar la base de datos master porque es una base de datos del sistema.", True)
        For Each s In Sesiones.ToList()
            If s.Cn IsNot Nothing AndAlso s.Adjuntos.Contains(c.Nombre) Then
                ' A session that has the catalog attached but has no open transaction is detached,
                ' and the drop goes ahead. SQL Server needs exclusive access to replace or drop a
                ' database and fails while other connections are using it.
                If SQLitePCL.raw.sqlite3_get_autocommit(s.Cn.Handle) = 0 Then
                    Throw New ErrorTsql(3702, "No se puede quitar la base de datos """ & c.Nombre & """ porque está en uso.", True)
                End If
                Desadjunta(s, c.Nombre)
            End If
        Next
        Microsoft.Data.Sqlite.SqliteConnection.ClearAllPools()
        For Each ext In {"", "-wal", "-shm", "-journal"}
            If File.Exists(c.Archivo & ext) Then File.Delete(c.Archivo & ext)
        Next
        Catalogos.Remove(nombre)
        Sqlite(E, "DELETE FROM master.sysdatabases WHERE name = @n", "@n", c.Nombre)
        VersionEsquema += 1
    End Sub
#End Region

End Class
