' Stand-in for SQL Server's engine: translates T-SQL queries and expressions (parsed by ScriptDom) into
' SQLite's SQL, with the types SQL Server would give each expression.
Imports Microsoft.SqlServer.TransactSql.ScriptDom

Partial Public Class Motor

    Friend Class ExprT
        Public Sql As String
        Public Tipo As TipoT
        Public EsLiteral As Boolean
        Public Literal As Object
        Public EsNulo As Boolean
        Public EsColumna As Boolean
        Public Sub New(sql As String, tipo As TipoT)
            Me.Sql = sql : Me.Tipo = tipo
        End Sub
        Public ReadOnly Property EsTexto As Boolean
            Get
                Return Tipo IsNot Nothing AndAlso Tipo.EsTexto
            End Get
        End Property
        Public ReadOnly Property EsFecha As Boolean
            Get
                Return Tipo IsNot Nothing AndAlso Tipo.EsFecha
            End Get
        End Property
        Public ReadOnly Property EsNumero As Boolean
            Get
                Return Tipo IsNot Nothing AndAlso Tipo.EsNumero
            End Get
        End Property
    End Class

    Friend Class Fuente
        Public Apodo As String
        Public Ref As String
        Public Columnas As List(Of Columna)
        Public Tabla As Objeto
        Public Sql As String
    End Class

    Friend Class Ambito
        Public Fuentes As New List(Of Fuente)
    End Class

    Friend Class ColSalida
        Public Nombre As String
        Public Apodo As String
        Public Tipo As TipoT
        Public Sql As String
    End Class

    Friend Class Consulta
        Public Sql As String
        Public Columnas As List(Of ColSalida)
        Public Asignaciones As List(Of String)
        Public Simple As Boolean = True
    End Class

    ''' <summary>A statement ready for SQLite: its text, the variables it reads, the columns it gives back.</summary>
    Friend Class Traduccion
        Public Sql As String
        Public Vars As List(Of String)
        Public Columnas As List(Of ColSalida)
        Public Asignaciones As List(Of String)
        Public Version As Integer
        Public Cacheable As Boolean = True
        Public Tabla As Objeto
        Public Operacion As String
        Public ColumnasSet As List(Of String)
        Public Catalogos As List(Of Catalogo)
        Public Limite As Integer
        Public Cat As Catalogo
        Public TiposVars As List(Of TipoT)
        Public Previos As List(Of Previo)
        ''' <summary>The statement's literals, bound as parameters @k0, @k1 ... so that SQLite prepares each shape once.</summary>
        Public Constantes As List(Of Object)
    End Class

    ''' <summary>A table-valued function a statement reads: run first, its rows left in a temporary table.</summary>
    Friend Class Previo
        Public Funcion As Objeto
        Public Args As List(Of String)
        Public Tabla As String
    End Class

    Friend Class Traductor
        Private ReadOnly M As Motor
        Private ReadOnly Est As EstadoSesion
        Private ReadOnly Ctx As Contexto
        Public Cat As Catalogo
        Public Vars As New List(Of String)
        Public Catalogos As New List(Of Catalogo)
        Public Cacheable As Boolean = True
        Public Previos As New List(Of Previo)
        Public Parametriza As Boolean
        Public Constantes As New List(Of Object)
        Private ReadOnly Ambitos As New List(Of Ambito)
        Private NAlias As Integer
        Private Profundidad As Integer

        Public Sub New(m As Motor, e As EstadoSesion, ctx As Contexto, cat As Catalogo)
            Me.M = m : Me.Est = e : Me.Ctx = ctx : Me.Cat = cat
        End Sub

        Public Function Resultado(sql As String) As Traduccion
            Return New Traduccion With {.Sql = sql, .Vars = Vars, .Version = M.VersionEsquema, .Cacheable = Cacheable, .Catalogos = Catalogos, .Previos = Previos, .Constantes = Constantes}
        End Function

        ''' <summary>A constant of the statement: a parameter when the statement is prepared for reuse, else SQL text.</summary>
        Public Function Constante(v As Object) As String
            If v Is Nothing OrElse v Is DBNull.Value Then Return "NULL"
            If Not Parametriza Then Return LiteralSqlite(v)
            Constantes.Add(v)
            Return "@k" & (Constantes.Count - 1)
        End Function

#Region "Nombres"
        Private Function Variable(nombre As String) As ExprT
            Dim v As Variable = Nothing
            Dim t As TipoT = Nothing
            If nombre.StartsWith("@@") Then
                Select Case nombre.ToUpperInvariant()
                    Case "@@ROWCOUNT", "@@FETCH_STATUS", "@@ERROR"
                        t = TipoT.Entero
                    Case Else
                        ' Only @@ROWCOUNT, @@FETCH_STATUS and @@ERROR are known in this stub. Any
                        ' other global variable, such as @@IDENTITY, @@TRANCOUNT or @@SPID, raises
                        ' error 137 here, whereas SQL Server defines them.
                        Throw New ErrorTsql(137, "Debe declarar la variable escalar """ & nombre & """.", True)
                End Select
            ElseIf Ctx.Vars.TryGetValue(nombre, v) Then
                t = v.Tipo
            Else
                Throw New ErrorTsql(137, "Debe declarar la variable escalar """ & nombre & """.", True)
            End If
            Dim i = Vars.FindIndex(Function(x) String.Equals(x, nombre, StringComparison.OrdinalIgnoreCase))
            If i < 0 Then Vars.Add(nombre) : i = Vars.Count - 1
            Return New ExprT("@v" & i, t)
        End Function

        Private Sub Usa(c As Catalogo)
            If Not Catalogos.Contains(c) Then Catalogos.Add(c)
            M.Adjunta(Est, c)
        End Sub

        Public Function Catalogo(nombre As String) As Catalogo
            Dim c As Catalogo = Nothing
            If Not M.Catalogos.TryGetValue(nombre, c) Then
                Throw New ErrorTsql(911, "La base de datos '" & nombre & "' no existe. Asegúrese de que el nombre se ha escrito correctamente.", True)
            End If
            Usa(c)
            Return c
        End Function

        Friend Shared Function TextoNombre(n As SchemaObjectName) As String
            Dim partes As New List(Of String)
            If n.ServerIdentifier IsNot Nothing Then partes.Add(n.ServerIdentifier.Value)
            If n.DatabaseIdentifier IsNot Nothing OrElse n.ServerIdentifier IsNot Nothing Then partes.Add(If(n.DatabaseIdentifier?.Value, ""))
            If n.SchemaIdentifier IsNot Nothing OrElse partes.Count > 0 Then partes.Add(If(n.SchemaIdentifier?.Value, ""))
            partes.Add(n.BaseIdentifier.Value)
            Return String.Join(".", partes)
        End Function

        ''' <summary>The catalog a (possibly qualified) name lives in.</summary>
        Public Function CatalogoDe(n As SchemaObjectName) As Catalogo
            ' Any server name other than the local one raises 7202 in this stub, even where SQL
            ' Server would reach a linked server registered in sys.servers.
            If n.ServerIdentifier IsNot Nothing AndAlso Not M.ServidorLocal(n.ServerIdentifier.Value) Then
                Throw New ErrorTsql(7202, "No se encontró el servidor '" & n.ServerIdentifier.Value & "' en sys.servers. Compruebe que se especificó el nombre de servidor correcto. Si es necesario, ejecute el procedimiento almacenado sp_addlinkedserver para agregar el servidor a sys.servers.", True)
            End If
            If n.DatabaseIdentifier IsNot Nothing AndAlso n.DatabaseIdentifier.Value <> "" Then Return Catalogo(n.DatabaseIdentifier.Value)
            Usa(Cat)
            Return Cat
        End Function

        ''' <summary>A table, view or system table named in a FROM or as a target.</summary>
        Public Function Tabla(n As SchemaObjectName) As Objeto
            If n.BaseIdentifier.Value.StartsWith("@") AndAlso n.Count = 1 Then Return TablaVariable(n.BaseIdentifier.Value)
            Dim c = CatalogoDe(n)
            Dim nombre = n.BaseIdentifier.Value
            If Ctx.Trigger IsNot Nothing AndAlso n.DatabaseIdentifier Is Nothing AndAlso n.SchemaIdentifier Is Nothing Then
                If nombre.Equals("INSERTED", StringComparison.OrdinalIgnoreCase) OrElse nombre.Equals("DELETED", StringComparison.OrdinalIgnoreCase) Then
                    Dim t = Ctx.Trigger.Tabla
                    Return New Objeto With {.Nombre = nombre.ToUpperInvariant(), .Tipo = "S", .Catalogo = t.Catalogo, .Columnas = t.Columnas, .Indices = New List(Of Indice),
                        .Fisico = If(nombre.Equals("INSERTED", StringComparison.OrdinalIgnoreCase), Ctx.Trigger.Ins, Ctx.Trigger.Del)}
                End If
            End If
            Dim esquema = n.SchemaIdentifier?.Value
            Dim o As Objeto = Nothing
            If Not String.Equals(esquema, "sys", StringComparison.OrdinalIgnoreCase) Then o = c.Busca(nombre, "U", "V")
            If o Is Nothing Then o = M.ObjetoSistema(c, esquema, nombre)
            If o Is Nothing Then Throw NoValido(TextoNombre(n))
            If o.Tipo = "S" AndAlso o.Catalogo IsNot c Then Usa(o.Catalogo)
            Return o
        End Function

        Public Function Fisico(o As Objeto) As String
            If o.Tipo = "S" AndAlso o.Fisico IsNot Nothing AndAlso o.Fisico.StartsWith("__") Then Return "temp." & Q(o.Fisico)
            Return Q(o.Catalogo.Nombre) & "." & Q(If(o.Fisico, o.Nombre))
        End Function
#End Region

#Region "Consultas"
        Public Function Consulta(q As QueryExpression, Optional limite As Integer = 0) As Consulta
            Profundidad += 1
            If Profundidad > 64 Then Throw New ErrorTsql(8631, "Error interno: se ha alcanzado el límite de la pila del servidor.", True)
            Try
                If TypeOf q Is QuerySpecification Then Return Especificacion(CType(q, QuerySpecification), q.OrderByClause, limite)
                If TypeOf q Is QueryParenthesisExpression Then
                    Dim qp = CType(q, QueryParenthesisExpression)
                    Dim dentro = Consulta(qp.QueryExpression)
                    If qp.OrderByClause Is Nothing AndAlso limite = 0 Then Return dentro
                    Return Envuelve(dentro, qp.OrderByClause, limite)
                End If
                If TypeOf q Is BinaryQueryExpression Then
                    Dim bq = CType(q, BinaryQueryExpression)
                    Dim a = Consulta(bq.FirstQueryExpression), b = Consulta(bq.SecondQueryExpression)
                    If a.Columnas.Count <> b.Columnas.Count Then
                        Throw New ErrorTsql(205, "Todas las consultas combinadas mediante un operador UNION, INTERSECT o EXCEPT deben tener un número igual de expresiones en sus listas de destino.", True)
                    End If
                    ' EXCEPT and INTERSECT raise error 102 in this stub, unlike SQL Server, which
                    ' runs both.
                    If bq.BinaryQueryExpressionType <> BinaryQueryExpressionType.Union Then Throw New ErrorTsql(102, "EXCEPT e INTERSECT no están disponibles.", True)
                    Dim op = If(bq.All, " UNION ALL ", " UNION ")
                    Dim cols As New List(Of ColSalida)
                    For i = 0 To a.Columnas.Count - 1
                        cols.Add(New ColSalida With {.Nombre = a.Columnas(i).Nombre, .Apodo = a.Columnas(i).Apodo, .Tipo = TipoT.Mayor(a.Columnas(i).Tipo, b.Columnas(i).Tipo)})
                    Next
                    Dim r As New Consulta With {.Sql = Miembro(a) & op & Miembro(b), .Columnas = cols, .Simple = False}
                    If bq.OrderByClause IsNot Nothing OrElse limite > 0 Then
                        r.Sql &= OrdenCompuesto(bq.OrderByClause, cols)
                        If limite > 0 Then r.Sql &= " LIMIT " & limite
                    End If
                    Return r
                End If
                Throw New ErrorTsql(102, "Sintaxis incorrecta: consulta no admitida.", True)
            Finally
                Profundidad -= 1
            End Try
        End Function

        Private Function Miembro(c As Consulta) As String
            If c.Simple Then Return c.Sql
            Return "SELECT * FROM (" & c.Sql & ")"
        End Function

        Private Function Envuelve(c As Consulta, orden As OrderByClause, limite As Integer) As Consulta
            Dim sql = "SELECT * FROM (" & c.Sql & ")" & OrdenCompuesto(orden, c.Columnas)
            If limite > 0 Then sql &= " LIMIT " & limite
            Return New Consulta With {.Sql = sql, .Columnas = c.Columnas, .Simple = False}
        End Function

        Private Function OrdenCompuesto(orden As OrderByClause, cols As List(Of ColSalida)) As String
            If orden Is Nothing Then Return ""
            Dim partes As New List(Of String)
            For Each o In orden.OrderByElements
                Dim s As String = Nothing
                If TypeOf o.Expression Is IntegerLiteral Then
                    s = CType(o.Expression, IntegerLiteral).Value
                ElseIf TypeOf o.Expression Is ColumnReferenceExpression Then
                    Dim nom = CType(o.Expression, ColumnReferenceExpression).MultiPartIdentifier.Identifiers.Last().Value
                    Dim i = cols.FindIndex(Function(c) String.Equals(c.Nombre, nom, StringComparison.OrdinalIgnoreCase))
                    If i >= 0 Then s = (i + 1).ToString()
                End If
                If s Is Nothing Then Throw New ErrorTsql(104, "Los elementos ORDER BY deben aparecer en la lista de selección si la instrucción contiene un operador UNION, INTERSECT o EXCEPT.", True)
                partes.Add(s & If(o.SortOrder = SortOrder.Descending, " DESC", ""))
            Next
            Return " ORDER BY " & String.Join(", ", partes)
        End Function

        Private Function Especificacion(qs As QuerySpecification, orden As OrderByClause, limite As Integer) As Consulta
            Ambitos.Add(New Ambito)
            Try
                Dim sb As New StringBuilder("SELECT ")
                If qs.UniqueRowFilter = UniqueRowFilter.Distinct Then sb.Append("DISTINCT ")
                Dim desde = ""
                If qs.FromClause IsNot Nothing Then
                    desde = " FROM " & String.Join(", ", qs.FromClause.TableReferences.Select(Function(t) TablaRef(t)))
                End If
                Dim cols As New List(Of ColSalida)
                Dim asign As New List(Of String)
                Dim hayAsign = False, hayOtras = False
                For Each el In qs.SelectElements
                    If TypeOf el Is SelectStarExpression Then
                        hayOtras = True
                        Dim st = CType(el, SelectStarExpression)
                        Dim calif = If(st.Qualifier Is Nothing, Nothing, st.Qualifier.Identifiers.Last().Value)
                        Dim alguna = False
                        For Each f In Ambitos.Last().Fuentes
                            If calif IsNot Nothing AndAlso Not String.Equals(f.Apodo, calif, StringComparison.OrdinalIgnoreCase) Then Continue For
                            alguna = True
                            For Each c In f.Columnas
                                cols.Add(New ColSalida With {.Nombre = c.Nombre, .Tipo = c.Tipo, .Sql = f.Ref & "." & Q(c.Nombre)})
                            Next
                        Next
                        If Not alguna Then
                            If calif Is Nothing Then Throw New ErrorTsql(263, "Debe especificar la tabla de la que se va a seleccionar.", True)
                            Throw New ErrorTsql(4104, "No se pudo enlazar el identificador formado por varias partes """ & String.Join(".", st.Qualifier.Identifiers.Select(Function(x) x.Value)) & """.", True)
                        End If
                    ElseIf TypeOf el Is SelectScalarExpression Then
                        hayOtras = True
                        Dim se = CType(el, SelectScalarExpression)
                        Dim x = Ex(se.Expression)
                        Dim nombre = ""
                        If se.ColumnName IsNot Nothing Then
                            nombre = se.ColumnName.Value
                        ElseIf TypeOf se.Expression Is ColumnReferenceExpression Then
                            Dim cr = CType(se.Expression, ColumnReferenceExpression)
                            If cr.MultiPartIdentifier IsNot Nothing Then nombre = cr.MultiPartIdentifier.Identifiers.Last().Value
                        End If
                        cols.Add(New ColSalida With {.Nombre = nombre, .Tipo = x.Tipo, .Sql = x.Sql})
                    ElseIf TypeOf el Is SelectSetVariable Then
                        hayAsign = True
                        Dim sv = CType(el, SelectSetVariable)
                        Dim x = Ex(sv.Expression)
                        Dim nom = sv.Variable.Name
                        If Not Ctx.Vars.ContainsKey(nom) Then Throw New ErrorTsql(137, "Debe declarar la variable escalar """ & nom & """.", True)
                        cols.Add(New ColSalida With {.Nombre = "", .Tipo = x.Tipo, .Sql = x.Sql})
                        asign.Add(nom)
                    End If
                Next
                If hayAsign AndAlso hayOtras Then
                    Throw New ErrorTsql(141, "Una instrucción SELECT que asigna un valor a una variable no debe combinarse con operaciones de recuperación de datos.", True)
                End If
                Dim vistos As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                For i = 0 To cols.Count - 1
                    cols(i).Apodo = If(cols(i).Nombre <> "" AndAlso Not vistos.Contains(cols(i).Nombre), cols(i).Nombre, "__c" & (i + 1))
                    vistos.Add(cols(i).Apodo)
                    If i > 0 Then sb.Append(", ")
                    sb.Append(cols(i).Sql).Append(" AS ").Append(Q(cols(i).Apodo))
                Next
                sb.Append(desde)
                If qs.WhereClause IsNot Nothing Then sb.Append(" WHERE ").Append(Bool(qs.WhereClause.SearchCondition))
                If qs.GroupByClause IsNot Nothing Then
                    Dim g As New List(Of String)
                    For Each gs In qs.GroupByClause.GroupingSpecifications
                        If TypeOf gs Is ExpressionGroupingSpecification Then
                            Dim x = Ex(CType(gs, ExpressionGroupingSpecification).Expression)
                            g.Add(If(x.EsTexto AndAlso Not x.EsColumna, "(" & x.Sql & ") COLLATE TSQL", x.Sql))
                        Else
                            ' ROLLUP, CUBE and GROUPING SETS raise error 102 in this stub, though
                            ' SQL Server accepts them in GROUP BY.
                            Throw New ErrorTsql(102, "Sintaxis incorrecta en GROUP BY.", True)
                        End If
                    Next
                    sb.Append(" GROUP BY ").Append(String.Join(", ", g))
                End If
                If qs.HavingClause IsNot Nothing Then sb.Append(" HAVING ").Append(Bool(qs.HavingClause.SearchCondition))
                If orden IsNot Nothing Then
                    Dim partes As New List(Of String)
                    For Each o In orden.OrderByElements
                        Dim s As String = Nothing
                        If TypeOf o.Expression Is IntegerLiteral Then
                            s = CType(o.Expression, IntegerLiteral).Value
                        ElseIf TypeOf o.Expression Is ColumnReferenceExpression Then
                            Dim mp = CType(o.Expression, ColumnReferenceExpression).MultiPartIdentifier
                            If mp IsNot Nothing AndAlso mp.Count = 1 Then
                                Dim nom = mp.Identifiers(0).Value
                                Dim c = cols.FirstOrDefault(Function(x) String.Equals(x.Nombre, nom, StringComparison.OrdinalIgnoreCase))
                                If c IsNot Nothing Then s = Q(c.Apodo) & If(c.Tipo IsNot Nothing AndAlso c.Tipo.EsTexto, " COLLATE TSQL", "")
                            End If
                        End If
                        If s Is Nothing Then
                            Dim x = Ex(o.Expression)
                            s = If(x.EsTexto AndAlso Not x.EsColumna, "(" & x.Sql & ") COLLATE TSQL", x.Sql)
                        End If
                        partes.Add(s & If(o.SortOrder = SortOrder.Descending, " DESC", ""))
                    Next
                    sb.Append(" ORDER BY ").Append(String.Join(", ", partes))
                End If
                If qs.TopRowFilter IsNot Nothing Then
                    ' TOP ... PERCENT raises error 102 in this stub, whereas SQL Server returns
                    ' that share of the rows.
                    If qs.TopRowFilter.Percent Then Throw New ErrorTsql(102, "TOP PERCENT no está disponible.", True)
                    Dim x = Ex(qs.TopRowFilter.Expression)
                    ' WITH TIES is not read, so the LIMIT stops at exactly the given count. In SQL
                    ' Server, TOP ... WITH TIES also returns the rows that tie with the last one
                    ' on the ORDER BY.
                    sb.Append(" LIMIT ").Append(x.Sql)
                ElseIf limite > 0 Then
                    sb.Append(" LIMIT ").Append(limite)
                End If
                Return New Consulta With {.Sql = sb.ToString(), .Columnas = cols, .Asignaciones = If(hayAsign, asign, Nothing),
                    .Simple = orden Is Nothing AndAlso qs.TopRowFilter Is Nothing AndAlso limite = 0}
            Finally
                Ambitos.RemoveAt(Ambitos.Count - 1)
            End Try
        End Function

        Private Function NuevoAlias() As String
            NAlias += 1
            Return "__t" & NAlias
        End Function

        Private Sub Registra(f As Fuente)
            If Ambitos.Count = 0 Then Ambitos.Add(New Ambito)
            Ambitos.Last().Fuentes.Add(f)
        End Sub

        Public Function TablaRef(tr As TableReference) As String
            If TypeOf tr Is NamedTableReference Then
                Dim nt = CType(tr, NamedTableReference)
                Dim o = Tabla(nt.SchemaObject)
                Dim al = If(nt.Alias IsNot Nothing, nt.Alias.Value, nt.SchemaObject.BaseIdentifier.Value)
                Dim f As New Fuente With {.Apodo = al, .Ref = Q(al.ToUpperInvariant()), .Tabla = o}
                Dim sql As String
                If o.Tipo = "V" Then
                    Dim v = M.Vista(Est, Ctx, o)
                    f.Columnas = v.Columnas.Select(Function(c) New Columna With {.Nombre = c.Nombre, .Tipo = c.Tipo}).ToList()
                    sql = "(" & v.Sql & ") AS " & f.Ref
                    For Each c In v.Catalogos : Usa(c) : Next
                Else
                    f.Columnas = o.Columnas
                    sql = Fisico(o) & " AS " & f.Ref
                End If
                Registra(f)
                Return sql
            End If
            If TypeOf tr Is QualifiedJoin Then
                Dim qj = CType(tr, QualifiedJoin)
                Dim a = TablaRef(qj.FirstTableReference), b = TablaRef(qj.SecondTableReference)
                ' RIGHT and FULL OUTER JOIN raise 102 in this stub, unlike SQL Server, which
                ' supports both.
                If qj.QualifiedJoinType <> QualifiedJoinType.Inner AndAlso qj.QualifiedJoinType <> QualifiedJoinType.LeftOuter Then Throw New ErrorTsql(102, "RIGHT y FULL JOIN no están disponibles.", True)
                Return a & If(qj.QualifiedJoinType = QualifiedJoinType.Inner, " INNER JOIN ", " LEFT OUTER JOIN ") & b & " ON " & Bool(qj.SearchCondition)
            End If
            If TypeOf tr Is QueryDerivedTable Then
                Dim qd = CType(tr, QueryDerivedTable)
                Dim c = Consulta(qd.QueryExpression)
                Return Derivada(c, qd.Alias?.Value, qd.Columns)
            End If
            If TypeOf tr Is SchemaObjectFunctionTableReference Then
                Dim ft = CType(tr, SchemaObjectFunctionTableReference)
                Dim c = CatalogoDe(ft.SchemaObject)
                Dim fo = c.Busca(ft.SchemaObject.BaseIdentifier.Value, "TF")
                If fo Is Nothing Then Throw NoValido(TextoNombre(ft.SchemaObject))
                Dim def = M.DefinicionFuncion(fo)
                Dim cuerpo = CType(def.ReturnType, TableValuedFunctionReturnType).DeclareTableVariableBody
                M.TablasTemporales += 1
                Dim nombreT = "__tf_" & M.TablasTemporales
                Dim cols = cuerpo.Definition.ColumnDefinitions.Select(Function(cd) New Columna With {.Nombre = cd.ColumnIdentifier.Value, .Tipo = M.Tipo(cd.DataType)}).ToList()
                Previos.Add(New Previo With {.Funcion = fo, .Tabla = nombreT, .Args = ft.Parameters.Select(Function(p) Ex(p).Sql).ToList()})
                Dim al = If(ft.Alias IsNot Nothing, ft.Alias.Value, fo.Nombre)
                Dim f As New Fuente With {.Apodo = al, .Ref = Q(al.ToUpperInvariant()), .Columnas = cols}
                Registra(f)
                Return "temp." & Q(nombreT) & " AS " & f.Ref
            End If
            If TypeOf tr Is OpenRowsetTableReference Then
                Dim orr = CType(tr, OpenRowsetTableReference)
                ' OPENROWSET forms without a query text, such as BULK or a named object, raise
                ' 7399 in this stub, while SQL Server reads them through the provider.
                If orr.Query Is Nothing Then Throw New ErrorTsql(7399, "El proveedor OLE DB no está disponible en este servidor.", True)
                Return Derivada(ConsultaDeTexto(orr.Query.Value), orr.Alias?.Value, orr.Columns)
            End If
            If TypeOf tr Is OpenQueryTableReference Then
                Dim oq = CType(tr, OpenQueryTableReference)
                ' This stub parses the query text and runs it against the local catalogs instead
                ' of passing it to the linked server as SQL Server does. Any server but the local
                ' one raises 7202.
                If Not M.ServidorLocal(oq.LinkedServer.Value) Then Throw New ErrorTsql(7202, "No se encontró el servidor '" & oq.LinkedServer.Value & "' en sys.servers.", True)
                Return Derivada(ConsultaDeTexto(oq.Query.Value), oq.Alias?.Value, Nothing)
            End If
            ' Other table sources raise 102 in this stub, whereas SQL Server accepts them. These
            ' include CROSS JOIN, CROSS APPLY and OUTER APPLY, which ScriptDom gives as
            ' unqualified joins, and VALUES row constructors used as a derived table.
            Throw New ErrorTsql(102, "Sintaxis incorrecta: origen de datos no admitido (" & tr.GetType().Name & ").", True)
        End Function

        Private Function ConsultaDeTexto(texto As String) As Consulta
            Dim st = M.Analiza(texto).Batches.SelectMany(Function(b) b.Statements).FirstOrDefault()
            If Not (TypeOf st Is SelectStatement) Then Throw New ErrorTsql(7357, "No se puede procesar el objeto de la consulta remota.", True)
            Dim guarda = Ambitos.ToList()
            Ambitos.Clear()
            Try
                Return Consulta(CType(st, SelectStatement).QueryExpression)
            Finally
                Ambitos.Clear() : Ambitos.AddRange(guarda)
            End Try
        End Function

        Private Function Derivada(c As Consulta, apodo As String, columnas As IList(Of Identifier)) As String
            If apodo Is Nothing Then apodo = NuevoAlias()
            Dim f As New Fuente With {.Apodo = apodo, .Ref = Q(apodo.ToUpperInvariant()), .Columnas = New List(Of Columna)}
            Dim sql = c.Sql
            If columnas IsNot Nothing AndAlso columnas.Count > 0 Then
                Dim partes As New List(Of String)
                For i = 0 To c.Columnas.Count - 1
                    Dim n = If(i < columnas.Count, columnas(i).Value, c.Columnas(i).Apodo)
                    partes.Add(Q(c.Columnas(i).Apodo) & " AS " & Q(n))
                    f.Columnas.Add(New Columna With {.Nombre = n, .Tipo = c.Columnas(i).Tipo})
                Next
                sql = "SELECT " & String.Join(", ", partes) & " FROM (" & sql & ")"
            Else
                For Each col In c.Columnas
                    f.Columnas.Add(New Columna With {.Nombre = col.Apodo, .Tipo = col.Tipo})
                Next
            End If
            Registra(f)
            Return "(" & sql & ") AS " & f.Ref
        End Function
#End Region

#Region "Expresiones"
        Private Function Columna(c As ColumnReferenceExpression) As ExprT
            If c.ColumnType <> ColumnType.Regular OrElse c.MultiPartIdentifier Is Nothing Then
                Throw New ErrorTsql(102, "Sintaxis incorrecta cerca de '*'.", True)
            End If
            Dim ids = c.MultiPartIdentifier.Identifiers
            Dim nom = ids.Last().Value
            Dim calif = If(ids.Count >= 2, ids(ids.Count - 2).Value, Nothing)
            For nivel = Ambitos.Count - 1 To 0 Step -1
                Dim hallado As ExprT = Nothing
                Dim hay = False
                Dim aliasVisto = False
                For Each f In Ambitos(nivel).Fuentes
                    If calif IsNot Nothing AndAlso Not String.Equals(f.Apodo, calif, StringComparison.OrdinalIgnoreCase) Then Continue For
                    aliasVisto = True
                    For Each col In f.Columnas
                        If String.Equals(col.Nombre, nom, StringComparison.OrdinalIgnoreCase) Then
                            If hay Then
                                Throw New ErrorTsql(209, "El nombre de columna '" & nom & "' es ambiguo.", True)
                            End If
                            hay = True
                            hallado = New ExprT(f.Ref & "." & Q(col.Nombre), col.Tipo) With {.EsColumna = True}
                            Exit For
                        End If
                    Next
                Next
                If hay Then Return hallado
                If calif IsNot Nothing AndAlso aliasVisto Then Exit For
            Next
            If calif IsNot Nothing AndAlso Not Ambitos.Any(Function(a) a.Fuentes.Any(Function(f) String.Equals(f.Apodo, calif, StringComparison.OrdinalIgnoreCase))) Then
                Throw New ErrorTsql(4104, "No se pudo enlazar el identificador formado por varias partes """ & String.Join(".", ids.Select(Function(x) x.Value)) & """.", True)
            End If
            Throw New ErrorTsql(207, "El nombre de columna '" & nom & "' no es válido.", True)
        End Function

        Public Function Ex(e As ScalarExpression) As ExprT
            Select Case True
                Case TypeOf e Is ColumnReferenceExpression
                    Return Columna(CType(e, ColumnReferenceExpression))
                Case TypeOf e Is IntegerLiteral
                    Dim v = CType(e, IntegerLiteral).Value
                    Dim l As Long
                    Long.TryParse(v, l)
                    Return New ExprT(If(l.ToString(Inv) = v, Constante(l), v), If(l > Integer.MaxValue, New TipoT("numeric", 0, v.Length, 0), TipoT.Entero)) With {.EsLiteral = True, .Literal = l}
                Case TypeOf e Is NumericLiteral
                    Dim v = CType(e, NumericLiteral).Value
                    Dim p = v.IndexOf("."c)
                    Dim esc = If(p < 0, 0, v.Length - p - 1)
                    ' The value is bound as a Double, so digits beyond a Double's precision are
                    ' lost. SQL Server keeps such a literal as an exact numeric.
                    Return New ExprT(Constante(CDbl(Decimal.Parse(v, Inv))), New TipoT("numeric", 0, Math.Max(v.Replace(".", "").Length, 1), esc)) With {.EsLiteral = True, .Literal = Decimal.Parse(v, Inv)}
                Case TypeOf e Is StringLiteral
                    Dim sl = CType(e, StringLiteral)
                    Return New ExprT(Constante(sl.Value), New TipoT(If(sl.IsNational, "nvarchar", "varchar"), Math.Max(sl.Value.Length, 1))) With {.EsLiteral = True, .Literal = sl.Value}
                Case TypeOf e Is NullLiteral
                    Return New ExprT("NULL", Nothing) With {.EsLiteral = True, .Literal = DBNull.Value, .EsNulo = True}
                Case TypeOf e Is VariableReference
                    Return Variable(CType(e, VariableReference).Name)
                Case TypeOf e Is GlobalVariableExpression
                    Return Variable(CType(e, GlobalVariableExpression).Name)
                Case TypeOf e Is ParenthesisExpression
                    Dim x = Ex(CType(e, ParenthesisExpression).Expression)
                    Return New ExprT("(" & x.Sql & ")", x.Tipo) With {.EsLiteral = x.EsLiteral, .Literal = x.Literal, .EsNulo = x.EsNulo}
                Case TypeOf e Is UnaryExpression
                    Dim u = CType(e, UnaryExpression)
                    Dim x = Ex(u.Expression)
                    Select Case u.UnaryExpressionType
                        Case UnaryExpressionType.Negative
                            Dim r = New ExprT("(-" & Num(x).Sql & ")", If(x.EsNumero, x.Tipo, TipoT.Flotante))
                            If x.EsLiteral AndAlso Not x.EsNulo AndAlso x.EsNumero Then r.EsLiteral = True : r.Literal = -CDec(x.Literal)
                            Return r
                        ' Unary plus returning x matches SQL Server. Bitwise NOT (~) also lands
                        ' here and is returned unchanged, whereas SQL Server inverts the bits.
                        Case Else : Return x
                    End Select
                Case TypeOf e Is BinaryExpression
                    Dim b = CType(e, BinaryExpression)
                    Return Aritmetica(Ex(b.FirstExpression), Ex(b.SecondExpression), b.BinaryExpressionType)
                Case TypeOf e Is FunctionCall
                    Return Funcion(CType(e, FunctionCall))
                Case TypeOf e Is RightFunctionCall
                    Dim p = CType(e, RightFunctionCall).Parameters
                    Dim x = Relleno(Ex(p(0)))
                    Return New ExprT("tsql_right(" & Txt(x) & ", " & Ex(p(1)).Sql & ")", TipoTexto(x))
                Case TypeOf e Is CastCall
                    Dim cc = CType(e, CastCall)
                    Return Cast(Ex(cc.Parameter), TipoConversion(cc.DataType), Nothing)
                Case TypeOf e Is ConvertCall
                    Dim cc = CType(e, ConvertCall)
                    Return Cast(Ex(cc.Parameter), TipoConversion(cc.DataType), If(cc.Style Is Nothing, Nothing, Ex(cc.Style)))
                Case TypeOf e Is ScalarSubquery
                    Dim c = Consulta(CType(e, ScalarSubquery).QueryExpression)
                    If c.Columnas.Count <> 1 Then Throw New ErrorTsql(116, "Sólo se puede especificar una expresión en la lista de selección cuando la subconsulta no se especifica con EXISTS.", True)
                    Return New ExprT("(" & c.Sql & ")", c.Columnas(0).Tipo)
                Case TypeOf e Is SearchedCaseExpression
                    Dim ce = CType(e, SearchedCaseExpression)
                    Dim ramas = ce.WhenClauses.Select(Function(w) Ex(w.ThenExpression)).ToList()
                    Dim otro = If(ce.ElseExpression Is Nothing, Nothing, Ex(ce.ElseExpression))
                    Dim t = TipoComun(ramas, otro)
                    Dim sb As New StringBuilder("CASE")
                    For i = 0 To ce.WhenClauses.Count - 1
                        sb.Append(" WHEN ").Append(Bool(ce.WhenClauses(i).WhenExpression)).Append(" THEN ").Append(Conv(ramas(i), t))
                    Next
                    If otro IsNot Nothing Then sb.Append(" ELSE ").Append(Conv(otro, t))
                    sb.Append(" END")
                    Return New ExprT(sb.ToString(), t)
                Case TypeOf e Is SimpleCaseExpression
                    Dim ce = CType(e, SimpleCaseExpression)
                    Dim x = Ex(ce.InputExpression)
                    Dim ramas = ce.WhenClauses.Select(Function(w) Ex(w.ThenExpression)).ToList()
                    Dim otro = If(ce.ElseExpression Is Nothing, Nothing, Ex(ce.ElseExpression))
                    Dim t = TipoComun(ramas, otro)
                    Dim sb As New StringBuilder("CASE")
                    For i = 0 To ce.WhenClauses.Count - 1
                        sb.Append(" WHEN ").Append(Compara(x, "=", Ex(ce.WhenClauses(i).WhenExpression))).Append(" THEN ").Append(Conv(ramas(i), t))
                    Next
                    If otro IsNot Nothing Then sb.Append(" ELSE ").Append(Conv(otro, t))
                    sb.Append(" END")
                    Return New ExprT(sb.ToString(), t)
                Case TypeOf e Is ParameterlessCall AndAlso CType(e, ParameterlessCall).ParameterlessCallType = ParameterlessCallType.CurrentTimestamp
                    Return New ExprT("tsql_getdate()", TipoT.Fecha)
            End Select
            ' Expression kinds not handled above raise 102 in this stub, though SQL Server
            ' evaluates them. Examples are COALESCE, NULLIF, IIF, LEFT, and parameterless calls
            ' other than CURRENT_TIMESTAMP, such as CURRENT_USER.
            Throw New ErrorTsql(102, "Sintaxis incorrecta: expresión no admitida (" & e.GetType().Name & ").", True)
        End Function

        ''' <summary>The type of CAST/CONVERT: a string type without a length has 30 there.</summary>
        Private Function TipoConversion(d As DataTypeReference) As TipoT
            Dim t = M.Tipo(d)
            Dim pd = TryCast(d, ParameterizedDataTypeReference)
            If (t.EsTexto OrElse t.Nombre = "varbinary" OrElse t.Nombre = "binary") AndAlso t.Nombre <> "text" AndAlso t.Nombre <> "ntext" AndAlso (pd Is Nothing OrElse pd.Parameters.Count = 0) Then t.Longitud = 30
            Return t
        End Function

        Private Shared Function TipoTexto(x As ExprT) As TipoT
            If x.EsTexto Then Return New TipoT(If(x.Tipo.EsUnicode, "nvarchar", "varchar"), x.Tipo.Longitud)
            Return New TipoT("varchar", 8000)
        End Function

        ''' <summary>The type CASE, COALESCE and the like give: the highest in precedence.</summary>
        Private Shared Function TipoComun(xs As List(Of ExprT), otro As ExprT) As TipoT
            Dim t As TipoT = Nothing
            For Each x In xs
                If x.Tipo IsNot Nothing Then t = If(t Is Nothing, x.Tipo, TipoT.Mayor(t, x.Tipo))
            Next
            If otro IsNot Nothing AndAlso otro.Tipo IsNot Nothing Then t = If(t Is Nothing, otro.Tipo, TipoT.Mayor(t, otro.Tipo))
            If t IsNot Nothing AndAlso t.EsTexto Then
                Dim lon = 0
                For Each x In xs.Concat(If(otro Is Nothing, {}, {otro}))
                    If x.EsTexto Then lon = If(x.Tipo.Longitud < 0 OrElse lon < 0, -1, Math.Max(lon, x.Tipo.Longitud))
                Next
                t = New TipoT(If(t.EsUnicode, "nvarchar", "varchar"), If(lon = 0, 8000, lon))
            End If
            Return t
        End Function

        ''' <summary>A CHAR(n) column as SQL Server holds it, blank-padded to n (its values are kept unpadded).</summary>
        Private Shared Function Relleno(x As ExprT) As ExprT
            If Not x.EsColumna OrElse x.Tipo Is Nothing OrElse (x.Tipo.Nombre <> "char" AndAlso x.Tipo.Nombre <> "nchar") OrElse x.Tipo.Longitud <= 0 Then Return x
            Return New ExprT("tsql_pad(" & x.Sql & ", " & x.Tipo.Longitud & ")", x.Tipo)
        End Function

        ''' <summary>The SQL of x as a text.</summary>
        Private Shared Function Txt(x As ExprT) As String
            If x.EsTexto OrElse x.EsNulo Then Return x.Sql
            If x.EsFecha Then Return "tsql_conv(" & x.Sql & ", 'varchar', 30, 0, 0, 'datetime', 0)"
            Return x.Sql
        End Function

        ''' <summary>x as a number, as SQL Server converts a string next to a number.</summary>
        Private Function Num(x As ExprT) As ExprT
            If x.EsNumero OrElse x.EsNulo Then Return x
            If x.EsLiteral AndAlso TypeOf x.Literal Is String Then
                Dim s = CStr(x.Literal).Trim()
                Dim d As Decimal
                If s = "" Then Return New ExprT(Constante(0L), TipoT.Entero)
                If Decimal.TryParse(s, Globalization.NumberStyles.Float, Inv, d) Then
                    Dim entero = d = Math.Truncate(d) AndAlso Not s.Contains(".") AndAlso Math.Abs(d) < Long.MaxValue
                    Return New ExprT(If(entero, Constante(CLng(d)), Constante(CDbl(d))), If(entero, TipoT.Entero, New TipoT("numeric", 0, 38, Math.Max(0, s.Length - s.IndexOf("."c) - 1))))
                End If
                Return New ExprT("tsql_num(" & x.Sql & ")", TipoT.Flotante)
            End If
            If x.EsFecha Then Return New ExprT("tsql_conv(" & x.Sql & ", 'float', 0, 0, 0, 'datetime', 0)", TipoT.Flotante)
            Return New ExprT("tsql_num(" & x.Sql & ")", TipoT.Flotante)
        End Function

        ''' <summary>x as a date: literals now, anything else at run time.</summary>
        Private Function Fecha(x As ExprT) As ExprT
            If x.EsFecha OrElse x.EsNulo Then Return x
            If x.EsLiteral AndAlso x.Literal IsNot Nothing Then
                Dim d = AFecha(x.Literal)
                Return New ExprT(Constante(FechaTexto(d)), TipoT.Fecha) With {.EsLiteral = True, .Literal = d}
            End If
            Return New ExprT("tsql_fecha(" & x.Sql & ")", TipoT.Fecha)
        End Function

        Friend Function Aritmetica(a As ExprT, b As ExprT, op As BinaryExpressionType) As ExprT
            Select Case op
                Case BinaryExpressionType.Add
                    If (a.EsTexto OrElse a.EsNulo) AndAlso (b.EsTexto OrElse b.EsNulo) AndAlso Not (a.EsNulo AndAlso b.EsNulo) Then
                        a = Relleno(a) : b = Relleno(b)
                        Dim la = If(a.EsTexto, a.Tipo.Longitud, 0), lb = If(b.EsTexto, b.Tipo.Longitud, 0)
                        Dim lon = If(la < 0 OrElse lb < 0, -1, Math.Min(la + lb, 8000))
                        Dim uni = (a.EsTexto AndAlso a.Tipo.EsUnicode) OrElse (b.EsTexto AndAlso b.Tipo.EsUnicode)
                        Return New ExprT("(" & a.Sql & " || " & b.Sql & ")", New TipoT(If(uni, "nvarchar", "varchar"), If(lon = 0, 1, lon)))
                    End If
                    If a.EsFecha AndAlso Not b.EsFecha Then Return New ExprT("tsql_fsuma(" & a.Sql & ", " & Num(b).Sql & ")", a.Tipo)
                    If b.EsFecha AndAlso Not a.EsFecha Then Return New ExprT("tsql_fsuma(" & b.Sql & ", " & Num(a).Sql & ")", b.Tipo)
                    If a.Tipo Is Nothing OrElse b.Tipo Is Nothing Then
                        If a.EsNulo OrElse b.EsNulo Then Return New ExprT("NULL", If(a.Tipo, b.Tipo)) With {.EsNulo = True}
                        Return New ExprT("tsql_suma(" & a.Sql & ", " & b.Sql & ")", If(a.Tipo, b.Tipo))
                    End If
                    Dim na = Num(a), nb = Num(b)
                    Return New ExprT("(" & na.Sql & " + " & nb.Sql & ")", TipoSuma(na.Tipo, nb.Tipo))
                Case BinaryExpressionType.Subtract
                    If a.EsFecha AndAlso b.EsFecha Then Return New ExprT("tsql_fresta(" & a.Sql & ", " & b.Sql & ")", a.Tipo)
                    If a.EsFecha Then Return New ExprT("tsql_fsuma(" & a.Sql & ", -(" & Num(b).Sql & "))", a.Tipo)
                    Dim na = Num(a), nb = Num(b)
                    Return New ExprT("(" & na.Sql & " - " & nb.Sql & ")", TipoSuma(na.Tipo, nb.Tipo))
                Case BinaryExpressionType.Multiply
                    Dim na = Num(a), nb = Num(b)
                    Return New ExprT("(" & na.Sql & " * " & nb.Sql & ")", TipoProducto(na.Tipo, nb.Tipo))
                Case BinaryExpressionType.Divide
                    Dim na = Num(a), nb = Num(b)
                    Dim t = TipoCociente(na.Tipo, nb.Tipo)
                    If t.EsEntero Then Return New ExprT("tsql_div(" & na.Sql & ", " & nb.Sql & ")", t)
                    Return New ExprT("tsql_div(CAST(" & na.Sql & " AS REAL), " & nb.Sql & ")", t)
            End Select
            ' The % modulo operator and the bitwise &, | and ^ operators raise 102 in this stub,
            ' whereas SQL Server computes them.
            Throw New ErrorTsql(102, "Operador no admitido.", True)
        End Function

        Private Shared Function TipoSuma(a As TipoT, b As TipoT) As TipoT
            Dim t = TipoT.Mayor(a, b)
            If t Is Nothing Then Return TipoT.Flotante
            If t.EsDecimal AndAlso a IsNot Nothing AndAlso b IsNot Nothing Then
                Dim ea = If(a.EsDecimal, a.Escala, 0), eb = If(b.EsDecimal, b.Escala, 0)
                Return New TipoT("decimal", 0, 38, Math.Max(ea, eb))
            End If
            If t.EsTexto Then Return TipoT.Flotante
            Return t
        End Function

        Private Shared Function TipoProducto(a As TipoT, b As TipoT) As TipoT
            Dim t = TipoT.Mayor(a, b)
            If t Is Nothing OrElse t.EsTexto Then Return TipoT.Flotante
            If t.EsDecimal Then
                Dim ea = If(a.EsDecimal, a.Escala, 0), eb = If(b.EsDecimal, b.Escala, 0)
                Return New TipoT("decimal", 0, 38, Math.Min(ea + eb, 12))
            End If
            Return t
        End Function

        Private Shared Function TipoCociente(a As TipoT, b As TipoT) As TipoT
            Dim t = TipoT.Mayor(a, b)
            If t Is Nothing OrElse t.EsTexto Then Return TipoT.Flotante
            If t.EsDecimal Then
                Dim ea = If(a.EsDecimal, a.Escala, 0)
                Return New TipoT("decimal", 0, 38, Math.Max(6, ea + 6))
            End If
            Return t
        End Function

        ''' <summary>SQL of x converted to type t (for assignments, CASE branches, ISNULL).</summary>
        Public Function Conv(x As ExprT, t As TipoT) As String
            If t Is Nothing OrElse x.EsNulo Then Return x.Sql
            If t.EsFecha Then
                If x.EsFecha Then
                    If t.Nombre = "date" OrElse t.Nombre = "smalldatetime" Then Return "tsql_conv(" & x.Sql & ", '" & t.Nombre & "', 0, 0, 0, 'datetime', 0)"
                    Return x.Sql
                End If
                If x.EsLiteral AndAlso x.Literal IsNot Nothing Then
                    Return Constante(FechaTexto(CDate(Convierte(x.Literal, t))))
                End If
                Return "tsql_conv(" & x.Sql & ", '" & t.Nombre & "', 0, 0, 0, " & TipoArg(x) & ")"
            End If
            If t.EsTexto Then
                If x.EsTexto Then Return x.Sql
                If x.EsLiteral AndAlso x.Literal IsNot Nothing AndAlso Not x.EsFecha Then Return Constante(ATexto(ConvierteT(x.Literal, x.Tipo, t, 0)))
                If x.Tipo IsNot Nothing AndAlso x.Tipo.EsEntero Then Return "CAST(" & x.Sql & " AS TEXT)"
                Return "tsql_conv(" & x.Sql & ", '" & t.Nombre & "', " & t.Longitud & ", 0, 0, " & TipoArg(x) & ")"
            End If
            If t.EsEntero Then
                If x.Tipo IsNot Nothing AndAlso x.Tipo.EsEntero Then Return x.Sql
                If x.EsLiteral AndAlso x.Literal IsNot Nothing Then Return Constante(AEntero(ConvierteT(x.Literal, x.Tipo, t, 0)))
                Return "tsql_conv(" & x.Sql & ", '" & t.Nombre & "', 0, 0, 0, " & TipoArg(x) & ")"
            End If
            If t.EsNumero Then
                If x.EsNumero Then
                    ' Stored as DECIMAL(p,s) keeps it: rounded to the scale, as SQL Server rounds on writing.
                    If t.EsDecimal AndAlso Not x.Tipo.EsEntero AndAlso Not (x.Tipo.EsDecimal AndAlso x.Tipo.Escala <= t.Escala) Then Return "round(" & x.Sql & ", " & t.Escala & ")"
                    Return x.Sql
                End If
                If x.EsLiteral AndAlso x.Literal IsNot Nothing Then Return Constante(ADoble(ConvierteT(x.Literal, x.Tipo, t, 0)))
                Return "tsql_conv(" & x.Sql & ", '" & t.Nombre & "', 0, " & t.Escala & ", 0, " & TipoArg(x) & ")"
            End If
            Return x.Sql
        End Function

        Private Shared Function TipoArg(x As ExprT) As String
            If x.Tipo Is Nothing Then Return "NULL, 0"
            Return "'" & x.Tipo.Nombre & "', " & x.Tipo.Escala
        End Function

        Private Function Cast(x As ExprT, t As TipoT, estilo As ExprT) As ExprT
            Dim est = If(estilo Is Nothing, "0", estilo.Sql)
            If t.EsTexto AndAlso x.EsTexto AndAlso estilo Is Nothing Then
                If t.Longitud > 0 AndAlso (x.Tipo.Longitud < 0 OrElse x.Tipo.Longitud > t.Longitud) Then
                    Return New ExprT("substr(" & x.Sql & ", 1, " & t.Longitud & ")", t)
                End If
                Return New ExprT(x.Sql, t)
            End If
            If t.EsEntero AndAlso x.Tipo IsNot Nothing AndAlso x.Tipo.EsEntero Then Return New ExprT(x.Sql, t)
            If t.EsFlotante AndAlso x.EsNumero Then Return New ExprT("CAST(" & x.Sql & " AS REAL)", t)
            Return New ExprT("tsql_conv(" & x.Sql & ", '" & t.Nombre & "', " & t.Longitud & ", " & t.Escala & ", " & est & ", " & TipoArg(x) & ")", t)
        End Function

        Private Function Parte(e As ScalarExpression) As String
            If TypeOf e Is ColumnReferenceExpression Then Return CType(e, ColumnReferenceExpression).MultiPartIdentifier.Identifiers.Last().Value.ToLowerInvariant()
            If TypeOf e Is Literal Then Return CType(e, Literal).Value.ToLowerInvariant()
            Throw New ErrorTsql(155, "'" & e.ToString() & "' no es una opción de DATEPART reconocida.", True)
        End Function

        Private Function Funcion(f As FunctionCall) As ExprT
            Dim nombre = f.FunctionName.Value.ToUpperInvariant()
            Dim ps = f.Parameters
            If f.CallTarget IsNot Nothing Then
                Dim ct = TryCast(f.CallTarget, MultiPartIdentifierCallTarget)
                If ct Is Nothing Then Throw New ErrorTsql(102, "Llamada no admitida.", True)
                Dim ids = ct.MultiPartIdentifier.Identifiers
                Dim c = Cat
                If ids.Count >= 2 AndAlso ids(ids.Count - 2).Value <> "" Then c = Catalogo(ids(ids.Count - 2).Value) Else Usa(c)
                Return Udf(c, f.FunctionName.Value, ps, String.Join(".", ids.Select(Function(i) i.Value)) & "." & f.FunctionName.Value)
            End If
            Dim a = Function(i As Integer) Ex(ps(i))
            Dim n = ps.Count
            Select Case nombre
                Case "ISNULL"
                    Dim x = a(0), y = a(1)
                    Dim t = If(x.Tipo, y.Tipo)
                    Return New ExprT("ifnull(" & x.Sql & ", " & Conv(y, If(x.Tipo, y.Tipo)) & ")", t)
                Case "GETDATE"
                    Return New ExprT("tsql_getdate()", TipoT.Fecha)
                Case "LEN"
                    Return New ExprT("tsql_len(" & Txt(a(0)) & ")", TipoT.Entero)
                Case "SUBSTRING"
                    Dim x = a(0)
                    Return New ExprT("substr(" & Txt(x) & ", " & a(1).Sql & ", " & a(2).Sql & ")", TipoTexto(x))
                Case "LTRIM"
                    Dim x = a(0)
                    Return New ExprT("ltrim(" & Txt(x) & ", ' ')", TipoTexto(x))
                Case "RTRIM"
                    Dim x = a(0)
                    Return New ExprT("rtrim(" & Txt(x) & ", ' ')", TipoTexto(x))
                Case "UPPER"
                    Dim x = a(0)
                    Return New ExprT("tsql_upper(" & Txt(x) & ")", TipoTexto(x))
                Case "REPLACE"
                    Dim x = a(0)
                    Return New ExprT("tsql_replace(" & Txt(x) & ", " & Txt(a(1)) & ", " & Txt(a(2)) & ")", New TipoT(If(x.EsTexto AndAlso x.Tipo.EsUnicode, "nvarchar", "varchar"), 8000))
                Case "CHARINDEX"
                    ' CHARINDEX's optional third argument, the start position, is not read. The
                    ' search therefore always begins at the first character, while SQL Server
                    ' starts at the position given.
                    Return New ExprT("tsql_charindex(" & Txt(a(0)) & ", " & Txt(a(1)) & ")", TipoT.Entero)
                Case "ROUND"
                    Dim x = Num(a(0))
                    ' ROUND's optional third argument is not read in this stub. In SQL Server, a
                    ' non-zero third argument makes ROUND truncate instead of round.
                    Return New ExprT("tsql_round(" & x.Sql & ", " & a(1).Sql & ")", x.Tipo)
                Case "ABS"
                    Dim x = Num(a(0))
                    Return New ExprT("abs(" & x.Sql & ")", x.Tipo)
                Case "ISNUMERIC"
                    Return New ExprT("tsql_isnumeric(" & a(0).Sql & ")", TipoT.Entero)
                Case "ISDATE"
                    Return New ExprT("tsql_isdate(" & a(0).Sql & ")", TipoT.Entero)
                Case "DATEDIFF"
                    Return New ExprT("tsql_datediff('" & Parte(ps(0)) & "', " & Fecha(a(1)).Sql & ", " & Fecha(a(2)).Sql & ")", TipoT.Entero)
                Case "DATEPART"
                    Return New ExprT("tsql_datepart('" & Parte(ps(0)) & "', " & Fecha(a(1)).Sql & ")", TipoT.Entero)
                Case "YEAR", "MONTH"
                    Return New ExprT("tsql_datepart('" & nombre.ToLowerInvariant() & "', " & Fecha(a(0)).Sql & ")", TipoT.Entero)
                Case "FORMAT"
                    Dim x = a(0)
                    Return New ExprT("tsql_format(" & x.Sql & ", " & Txt(a(1)) & ", " & TipoArg(x) & ")", New TipoT("nvarchar", 4000))
                Case "CHAR"
                    Return New ExprT("char(" & a(0).Sql & ")", New TipoT("char", 1))
                Case "OBJECT_ID"
                    Return New ExprT("tsql_object_id(" & L(Cat.Nombre) & ", " & a(0).Sql & If(n > 1, ", " & a(1).Sql, ", NULL") & ")", TipoT.Entero)
                Case "OBJECT_NAME"
                    Return New ExprT("tsql_object_name(" & L(Cat.Nombre) & ", " & a(0).Sql & ")", New TipoT("nvarchar", 128))
                Case "TYPE_NAME"
                    Return New ExprT("tsql_type_name(" & a(0).Sql & ")", New TipoT("nvarchar", 128))
                Case "HOST_NAME"
                    Return New ExprT(L(If(Est.Sesion?.Estacion, "")), New TipoT("nvarchar", 128))
                Case "COUNT"
                    Dim dist = If(f.UniqueRowFilter = UniqueRowFilter.Distinct, "DISTINCT ", "")
                    If n = 1 AndAlso TypeOf ps(0) Is ColumnReferenceExpression AndAlso CType(ps(0), ColumnReferenceExpression).ColumnType = ColumnType.Wildcard Then
                        Return New ExprT("count(*)", TipoT.Entero)
                    End If
                    Return New ExprT("count(" & dist & a(0).Sql & ")", TipoT.Entero)
                Case "SUM", "MIN", "MAX"
                    Dim dist = If(f.UniqueRowFilter = UniqueRowFilter.Distinct, "DISTINCT ", "")
                    Dim x = a(0)
                    If nombre = "MIN" OrElse nombre = "MAX" Then
                        Dim s = x.Sql
                        If x.EsTexto AndAlso Not x.EsColumna Then s = "(" & s & ") COLLATE TSQL"
                        Return New ExprT(nombre.ToLowerInvariant() & "(" & dist & s & ")", x.Tipo)
                    End If
                    Dim nx = Num(x)
                    Dim t = nx.Tipo
                    If t.EsDecimal Then t = New TipoT("decimal", 0, 38, t.Escala)
                    If t.EsEntero AndAlso t.Nombre <> "bigint" Then t = TipoT.Entero
                    Return New ExprT("sum(" & dist & nx.Sql & ")", t)
            End Select
            ' Any built-in outside the cases above, such as AVG, LOWER, DAY or DATEADD, raises 195
            ' in this stub, whereas SQL Server recognises them.
            Throw New ErrorTsql(195, "'" & f.FunctionName.Value & "' no es un nombre de función integrada reconocido.", True)
        End Function

        Private Function Udf(c As Catalogo, nombre As String, ps As IList(Of ScalarExpression), texto As String) As ExprT
            Dim o = c.Busca(nombre, "FN")
            If o Is Nothing Then
                Throw New ErrorTsql(4121, "No se encuentra la columna ""dbo"" o la función definida por el usuario o el agregado """ & texto & """, o el nombre es ambiguo.", True)
            End If
            Dim def = M.DefinicionFuncion(o)
            If ps.Count > def.Parameters.Count Then
                Throw New ErrorTsql(8144, "El procedimiento o la función " & nombre & " tiene demasiados argumentos especificados.", True)
            End If
            Dim args As New List(Of String)
            For i = 0 To ps.Count - 1
                args.Add(Ex(ps(i)).Sql)
            Next
            Dim rt = M.Tipo(CType(def.ReturnType, ScalarFunctionReturnType).DataType)
            Return New ExprT("tsql_udf(" & L(c.Nombre) & ", " & L(o.Nombre) & If(args.Count > 0, ", " & String.Join(", ", args), "") & ")", rt)
        End Function
#End Region

#Region "Condiciones"
        Public Function Compara(a As ExprT, op As String, b As ExprT) As String
            If a.EsFecha AndAlso Not b.EsFecha Then
                b = Fecha(b)
            ElseIf b.EsFecha AndAlso Not a.EsFecha Then
                a = Fecha(a)
            ElseIf a.EsNumero AndAlso (b.EsTexto OrElse (b.Tipo Is Nothing AndAlso Not b.EsNulo)) Then
                b = NumSuave(b)
            ElseIf b.EsNumero AndAlso (a.EsTexto OrElse (a.Tipo Is Nothing AndAlso Not a.EsNulo)) Then
                a = NumSuave(a)
            End If
            If a.EsTexto OrElse (b.EsTexto AndAlso Not a.EsNumero) Then
                Return If(a.EsColumna, a.Sql, "(" & a.Sql & ")") & " COLLATE TSQL " & op & " " & b.Sql
            End If
            Return a.Sql & " " & op & " " & b.Sql
        End Function

        ''' <summary>A string compared with a number: as a number when it reads as one.</summary>
        Private Function NumSuave(x As ExprT) As ExprT
            If x.EsLiteral AndAlso TypeOf x.Literal Is String Then Return Num(x)
            If x.EsColumna Then Return x
            Return New ExprT("tsql_numl(" & x.Sql & ")", Nothing)
        End Function

        Public Function Bool(b As BooleanExpression) As String
            Select Case True
                Case TypeOf b Is BooleanComparisonExpression
                    Dim c = CType(b, BooleanComparisonExpression)
                    Dim op As String
                    Select Case c.ComparisonType
                        Case BooleanComparisonType.Equals : op = "="
                        Case BooleanComparisonType.GreaterThan : op = ">"
                        Case BooleanComparisonType.LessThan : op = "<"
                        Case BooleanComparisonType.GreaterThanOrEqualTo, BooleanComparisonType.NotLessThan : op = ">="
                        Case BooleanComparisonType.LessThanOrEqualTo, BooleanComparisonType.NotGreaterThan : op = "<="
                        Case BooleanComparisonType.NotEqualToBrackets, BooleanComparisonType.NotEqualToExclamation : op = "<>"
                        Case Else : Throw New ErrorTsql(102, "Comparación no admitida.", True)
                    End Select
                    Return Compara(Ex(c.FirstExpression), op, Ex(c.SecondExpression))
                Case TypeOf b Is BooleanBinaryExpression
                    Dim bb = CType(b, BooleanBinaryExpression)
                    Return "(" & Bool(bb.FirstExpression) & If(bb.BinaryExpressionType = BooleanBinaryExpressionType.And, " AND ", " OR ") & Bool(bb.SecondExpression) & ")"
                Case TypeOf b Is BooleanNotExpression
                    Return "NOT (" & Bool(CType(b, BooleanNotExpression).Expression) & ")"
                Case TypeOf b Is BooleanParenthesisExpression
                    Return "(" & Bool(CType(b, BooleanParenthesisExpression).Expression) & ")"
                Case TypeOf b Is BooleanIsNullExpression
                    Dim n = CType(b, BooleanIsNullExpression)
                    Return Ex(n.Expression).Sql & If(n.IsNot, " IS NOT NULL", " IS NULL")
                Case TypeOf b Is InPredicate
                    Dim ip = CType(b, InPredicate)
                    Dim x = Ex(ip.Expression)
                    Dim izq = If(x.EsTexto, If(x.EsColumna, x.Sql, "(" & x.Sql & ")") & " COLLATE TSQL", x.Sql)
                    Dim lista As String
                    If ip.Subquery IsNot Nothing Then
                        Dim c = Consulta(ip.Subquery.QueryExpression)
                        lista = c.Sql
                        If x.EsFecha AndAlso c.Columnas.Count = 1 AndAlso Not (c.Columnas(0).Tipo IsNot Nothing AndAlso c.Columnas(0).Tipo.EsFecha) Then
                            lista = "SELECT tsql_fecha(" & Q(c.Columnas(0).Apodo) & ") FROM (" & c.Sql & ")"
                        End If
                    Else
                        lista = String.Join(", ", ip.Values.Select(Function(v) Unifica(x, Ex(v)).Sql))
                    End If
                    Return izq & If(ip.NotDefined, " NOT IN (", " IN (") & lista & ")"
                Case TypeOf b Is LikePredicate
                    Dim lp = CType(b, LikePredicate)
                    ' LIKE with an ESCAPE clause raises 102 in this stub; SQL Server applies the
                    ' escape character.
                    If lp.EscapeExpression IsNot Nothing Then Throw New ErrorTsql(102, "LIKE ... ESCAPE no está disponible.", True)
                    Dim s = Txt(Ex(lp.FirstExpression)) & " LIKE " & Txt(Ex(lp.SecondExpression))
                    Return If(lp.NotDefined, "NOT (" & s & ")", s)
                Case TypeOf b Is ExistsPredicate
                    Return "EXISTS (" & Consulta(CType(b, ExistsPredicate).Subquery.QueryExpression).Sql & ")"
                Case TypeOf b Is BooleanTernaryExpression
                    Dim t = CType(b, BooleanTernaryExpression)
                    Dim x = Ex(t.FirstExpression)
                    Dim lo = Unifica(x, Ex(t.SecondExpression)), hi = Unifica(x, Ex(t.ThirdExpression))
                    Dim izq = If(x.EsTexto, If(x.EsColumna, x.Sql, "(" & x.Sql & ")") & " COLLATE TSQL", x.Sql)
                    Return izq & If(t.TernaryExpressionType = BooleanTernaryExpressionType.NotBetween, " NOT BETWEEN ", " BETWEEN ") & lo.Sql & " AND " & hi.Sql
                Case TypeOf b Is UpdateCall
                    Cacheable = False
                    Dim col = CType(b, UpdateCall).Identifier.Value
                    If Ctx.Trigger Is Nothing Then Throw New ErrorTsql(1055, "UPDATE() sólo se puede usar dentro de un desencadenador.", True)
                    Return If(Ctx.Trigger.Todas OrElse Ctx.Trigger.Columnas.Contains(col), "1", "0")
            End Select
            Throw New ErrorTsql(102, "Sintaxis incorrecta: condición no admitida (" & b.GetType().Name & ").", True)
        End Function

        ''' <summary>y brought to x's kind for IN and BETWEEN.</summary>
        Private Function Unifica(x As ExprT, y As ExprT) As ExprT
            If x.EsFecha AndAlso Not y.EsFecha Then Return Fecha(y)
            If x.EsNumero AndAlso y.EsTexto Then Return NumSuave(y)
            Return y
        End Function
#End Region

#Region "Modificaciones"
        Public Function NombreDestino(tr As TableReference) As NamedTableReference
            If TypeOf tr Is VariableTableReference Then
                ' A table variable as target: named by a one-part name the resolution below knows.
                Dim vt = CType(tr, VariableTableReference)
                Dim n As New NamedTableReference With {.SchemaObject = New SchemaObjectName(), .Alias = vt.Alias}
                n.SchemaObject.Identifiers.Add(New Identifier With {.Value = vt.Variable.Name})
                Return n
            End If
            Dim nt = TryCast(tr, NamedTableReference)
            If nt Is Nothing Then Throw New ErrorTsql(102, "Destino no admitido.", True)
            Return nt
        End Function

        Private Function TablaVariable(nombre As String) As Objeto
            Dim o As Objeto = Nothing
            If Not Ctx.Tablas.TryGetValue(nombre, o) Then Throw New ErrorTsql(1087, "Debe declarar la variable de tabla """ & nombre & """.", True)
            Cacheable = False
            Return o
        End Function

        Private Function TablaDestino(nt As NamedTableReference) As Objeto
            Dim o = Tabla(nt.SchemaObject)
            If o.Tipo <> "U" AndAlso Not (o.Tipo = "S" AndAlso o.Fisico IsNot Nothing AndAlso o.Fisico.StartsWith("__")) Then
                ' A view as target always raises 4405 in this stub. SQL Server lets an INSERT,
                ' UPDATE or DELETE go through a view when the change touches a single base table.
                If o.Tipo = "V" Then Throw New ErrorTsql(4405, "La vista o función '" & o.Nombre & "' no es actualizable porque la modificación afecta a varias tablas base.", True)
                Throw New ErrorTsql(259, "No se permiten las actualizaciones ad hoc en los catálogos del sistema.", True)
            End If
            Return o
        End Function

        Private Function ColumnaDe(o As Objeto, nombre As String) As Columna
            Dim c = o.Columna(nombre)
            If c Is Nothing Then Throw New ErrorTsql(207, "El nombre de columna '" & nombre & "' no es válido.", True)
            Return c
        End Function

        ''' <summary>A column's default, as SQL for SQLite.</summary>
        Public Function Defecto(c As Columna) As String
            If c.Defecto Is Nothing OrElse c.Defecto.Definicion Is Nothing Then Return "NULL"
            If c.Defecto.Ast Is Nothing Then c.Defecto.Ast = M.ExpresionDeTexto(c.Defecto.Definicion)
            Return Conv(Ex(CType(c.Defecto.Ast, ScalarExpression)), c.Tipo)
        End Function

        Public Function Insercion(ins As InsertSpecification) As Traduccion
            Dim nt = NombreDestino(ins.Target)
            Dim o = TablaDestino(nt)
            Dim cols As New List(Of Columna)
            If ins.Columns IsNot Nothing AndAlso ins.Columns.Count > 0 Then
                For Each cr In ins.Columns
                    Dim c = ColumnaDe(o, cr.MultiPartIdentifier.Identifiers.Last().Value)
                    If cols.Contains(c) Then Throw New ErrorTsql(264, "El nombre de columna '" & c.Nombre & "' aparece más de una vez en la cláusula SET o en la lista de columnas de una instrucción INSERT.", True)
                    cols.Add(c)
                Next
            Else
                cols.AddRange(o.Columnas)
            End If
            ' Every column is named: those left out get their default (or NULL) here, as SQL Server gives them.
            Dim resto = o.Columnas.Where(Function(c) Not cols.Contains(c)).ToList()
            Dim destino = "INSERT INTO " & Fisico(o) & " (" & String.Join(", ", cols.Concat(resto).Select(Function(c) Q(c.Nombre))) & ")"
            Dim defectos = resto.Select(Function(c) Defecto(c)).ToList()
            Dim sql As String
            If TypeOf ins.InsertSource Is ValuesInsertSource Then
                Dim filas As New List(Of String)
                For Each rv In CType(ins.InsertSource, ValuesInsertSource).RowValues
                    If rv.ColumnValues.Count <> cols.Count Then
                        If rv.ColumnValues.Count > cols.Count Then Throw New ErrorTsql(110, "Hay menos columnas en la instrucción INSERT que valores especificados en la cláusula VALUES. El número de valores de la cláusula VALUES debe coincidir con el número de columnas especificadas en la instrucción INSERT.", True)
                        Throw New ErrorTsql(109, "Hay más columnas en la instrucción INSERT que valores especificados en la cláusula VALUES. El número de valores de la cláusula VALUES debe coincidir con el número de columnas especificadas en la instrucción INSERT.", True)
                    End If
                    Dim vals As New List(Of String)
                    For i = 0 To cols.Count - 1
                        vals.Add(Conv(Ex(rv.ColumnValues(i)), cols(i).Tipo))
                    Next
                    vals.AddRange(defectos)
                    filas.Add("(" & String.Join(", ", vals) & ")")
                Next
                sql = destino & " VALUES " & String.Join(", ", filas)
            ElseIf TypeOf ins.InsertSource Is SelectInsertSource Then
                Dim c = Consulta(CType(ins.InsertSource, SelectInsertSource).Select)
                If c.Columnas.Count <> cols.Count Then
                    If c.Columnas.Count > cols.Count Then Throw New ErrorTsql(121, "La lista de selección de la instrucción INSERT contiene más elementos que la lista de inserción. El número de valores de SELECT debe coincidir con el número de columnas de INSERT.", True)
                    Throw New ErrorTsql(120, "La lista de selección de la instrucción INSERT contiene menos elementos que la lista de inserción. El número de valores de SELECT debe coincidir con el número de columnas de INSERT.", True)
                End If
                Dim vals As New List(Of String)
                For i = 0 To cols.Count - 1
                    vals.Add(Conv(New ExprT("__s." & Q(c.Columnas(i).Apodo), c.Columnas(i).Tipo), cols(i).Tipo))
                Next
                vals.AddRange(defectos)
                sql = destino & " SELECT " & String.Join(", ", vals) & " FROM (" & c.Sql & ") AS __s"
            Else
                ' INSERT ... EXEC raises 102 in this stub, while SQL Server inserts the rows the
                ' procedure returns.
                Throw New ErrorTsql(102, "INSERT ... EXEC no está disponible.", True)
            End If
            Dim r = Resultado(sql)
            r.Tabla = o : r.Operacion = "INSERT"
            Return r
        End Function

        Public Function Actualizacion(up As UpdateSpecification) As Traduccion
            Dim nt = NombreDestino(up.Target)
            Dim nombreT = nt.SchemaObject.BaseIdentifier.Value
            Dim sets As New List(Of String)
            Dim setCols As New List(Of String)
            Dim o As Objeto
            Dim sql As String
            If up.FromClause Is Nothing Then
                o = TablaDestino(nt)
                Dim al = If(nt.Alias IsNot Nothing, nt.Alias.Value, nombreT)
                Ambitos.Add(New Ambito)
                Registra(New Fuente With {.Apodo = al, .Ref = Q(al.ToUpperInvariant()), .Columnas = o.Columnas, .Tabla = o})
                Try
                    For Each sc In up.SetClauses
                        Dim a = TryCast(sc, AssignmentSetClause)
                        ' SET @variable = ... inside an UPDATE raises 102 in this stub, whereas
                        ' SQL Server allows assigning variables in an UPDATE's SET list.
                        If a Is Nothing OrElse a.Column Is Nothing Then Throw New ErrorTsql(102, "SET no admitido en UPDATE.", True)
                        Dim col = ColumnaDe(o, a.Column.MultiPartIdentifier.Identifiers.Last().Value)
                        ' The assignment kind is not read, here or in the FROM branch below. A
                        ' compound SET such as col += 1 is therefore written as a plain assignment
                        ' of the right-hand value, whereas SQL Server applies the operator to the
                        ' old value.
                        sets.Add(Q(col.Nombre) & " = " & Conv(Ex(a.NewValue), col.Tipo))
                        setCols.Add(col.Nombre)
                    Next
                    sql = "UPDATE " & Fisico(o) & " AS " & Q(al.ToUpperInvariant()) & " SET " & String.Join(", ", sets)
                    sql &= FiltroDml(o, Q(al.ToUpperInvariant()), up.WhereClause)
                Finally
                    Ambitos.RemoveAt(Ambitos.Count - 1)
                End Try
            Else
                Ambitos.Add(New Ambito)
                Try
                    Dim desde As String = Nothing
                    Dim f = FuenteDestino(nt, up.FromClause, desde)
                    o = f.Tabla
                    Dim exprs As New List(Of String)
                    Dim i = 0
                    For Each sc In up.SetClauses
                        Dim a = TryCast(sc, AssignmentSetClause)
                        If a Is Nothing OrElse a.Column Is Nothing Then Throw New ErrorTsql(102, "SET no admitido en UPDATE.", True)
                        Dim col = ColumnaDe(o, a.Column.MultiPartIdentifier.Identifiers.Last().Value)
                        i += 1
                        exprs.Add(Conv(Ex(a.NewValue), col.Tipo) & " AS __v" & i)
                        sets.Add(Q(col.Nombre) & " = __u.__v" & i)
                        setCols.Add(col.Nombre)
                    Next
                    Dim interior = "SELECT " & f.Ref & ".rowid AS __rid, " & String.Join(", ", exprs) & " FROM " & desde
                    If up.WhereClause IsNot Nothing Then interior &= " WHERE " & Bool(up.WhereClause.SearchCondition)
                    interior &= LimiteDml()
                    sql = "UPDATE " & Fisico(o) & " AS __d SET " & String.Join(", ", sets) & " FROM (" & interior & ") AS __u WHERE __d.rowid = __u.__rid"
                Finally
                    Ambitos.RemoveAt(Ambitos.Count - 1)
                End Try
            End If
            Dim r = Resultado(sql)
            r.Tabla = o : r.Operacion = "UPDATE" : r.ColumnasSet = setCols
            Return r
        End Function

        ''' <summary>The rows an UPDATE or DELETE may touch under SET ROWCOUNT, as a LIMIT.</summary>
        Private Function LimiteDml() As String
            Return If(Est.LimiteFilas > 0, " LIMIT " & Est.LimiteFilas, "")
        End Function

        ''' <summary>The WHERE of an UPDATE or DELETE of one table (apodo: its reference), its ROWCOUNT limit as a rowid sub-select.</summary>
        Private Function FiltroDml(o As Objeto, apodo As String, w As WhereClause) As String
            Dim donde = If(w Is Nothing, "", " WHERE " & Bool(w.SearchCondition))
            Dim lim = LimiteDml()
            If lim = "" Then Return donde
            Return " WHERE rowid IN (SELECT " & apodo & ".rowid FROM " & Fisico(o) & " AS " & apodo & donde & lim & ")"
        End Function

        ''' <summary>The target of an UPDATE or DELETE with a FROM: the source the FROM names it by (alias or table
        ''' name), else the table joined in front of the FROM's list; desde is the FROM text to use.</summary>
        Private Function FuenteDestino(nt As NamedTableReference, de As FromClause, ByRef desde As String) As Fuente
            desde = String.Join(", ", de.TableReferences.Select(Function(t) TablaRef(t)))
            Dim n = nt.SchemaObject.BaseIdentifier.Value
            Dim fs = Ambitos.Last().Fuentes
            Dim f = fs.FirstOrDefault(Function(x) String.Equals(x.Apodo, n, StringComparison.OrdinalIgnoreCase) AndAlso x.Tabla IsNot Nothing)
            If f Is Nothing Then
                Dim t0 = TablaDestino(nt)
                f = New Fuente With {.Apodo = n, .Ref = Q(n.ToUpperInvariant()), .Columnas = t0.Columnas, .Tabla = t0}
                Registra(f)
                desde = Fisico(t0) & " AS " & f.Ref & ", " & desde
                Return f
            End If
            ' A view or function named in the FROM as the target raises 4405 here, even one whose
            ' change SQL Server could carry out on a single base table.
            If f.Tabla.Tipo <> "U" Then Throw New ErrorTsql(4405, "La vista o función '" & f.Tabla.Nombre & "' no es actualizable porque la modificación afecta a varias tablas base.", True)
            Return f
        End Function

        Public Function Borrado(de As DeleteSpecification) As Traduccion
            Dim nt = NombreDestino(de.Target)
            Dim nombreT = nt.SchemaObject.BaseIdentifier.Value
            Dim o As Objeto
            Dim sql As String
            If de.FromClause Is Nothing Then
                o = TablaDestino(nt)
                Dim al = If(nt.Alias IsNot Nothing, nt.Alias.Value, nombreT)
                Ambitos.Add(New Ambito)
                Registra(New Fuente With {.Apodo = al, .Ref = Q(al.ToUpperInvariant()), .Columnas = o.Columnas, .Tabla = o})
                Try
                    sql = "DELETE FROM " & Fisico(o) & " AS " & Q(al.ToUpperInvariant())
                    sql &= FiltroDml(o, Q(al.ToUpperInvariant()), de.WhereClause)
                Finally
                    Ambitos.RemoveAt(Ambitos.Count - 1)
                End Try
            Else
                Ambitos.Add(New Ambito)
                Try
                    Dim desde As String = Nothing
                    Dim f = FuenteDestino(nt, de.FromClause, desde)
                    o = f.Tabla
                    Dim interior = "SELECT " & f.Ref & ".rowid FROM " & desde
                    If de.WhereClause IsNot Nothing Then interior &= " WHERE " & Bool(de.WhereClause.SearchCondition)
                    interior &= LimiteDml()
                    sql = "DELETE FROM " & Fisico(o) & " WHERE rowid IN (" & interior & ")"
                Finally
                    Ambitos.RemoveAt(Ambitos.Count - 1)
                End Try
            End If
            Dim r = Resultado(sql)
            r.Tabla = o : r.Operacion = "DELETE"
            Return r
        End Function

        ''' <summary>An expression standing alone (SET, IF, RETURN, defaults), with no FROM.</summary>
        Public Function Suelta(e As ScalarExpression) As ExprT
            Return Ex(e)
        End Function

        ''' <summary>An expression over one table's row, as SQLite trigger bodies see it (NEW./OLD.).</summary>
        Public Function SobreFila(tabla As Objeto, refFila As String) As Traductor
            Ambitos.Add(New Ambito)
            Registra(New Fuente With {.Apodo = tabla.Nombre, .Ref = refFila, .Columnas = tabla.Columnas, .Tabla = tabla})
            Return Me
        End Function
#End Region

    End Class

End Class
