' Stand-in for SQL Server's engine: the catalogs (one SQLite file each) and their objects. The objects are
' kept where SQL Server keeps them, in SYSOBJECTS, SYSCOLUMNS, SYSINDEXES, SYSINDEXKEYS, SYSFOREIGNKEYS and
' SYSCOMMENTS inside each file, so the program's catalog queries read them directly.
Imports Microsoft.SqlServer.TransactSql.ScriptDom

Partial Public Class Motor

    Friend Class Catalogo
        Public Nombre As String
        Public Archivo As String
        Public Objetos As Dictionary(Of String, Objeto)
        Public PorId As Dictionary(Of Integer, Objeto)
        ''' <summary>
        ''' Ids here are handed out one after another, starting at 1000 for a new catalog and at one
        ''' past the highest id read for a loaded one, whereas SQL Server's object ids are not
        ''' numbered in sequence.
        ''' </summary>
        Public SigId As Integer = 1000

        Public Function Busca(nombre As String, ParamArray tipos() As String) As Objeto
            Dim o As Objeto = Nothing
            If Objetos Is Nothing OrElse nombre Is Nothing Then Return Nothing
            If Not Objetos.TryGetValue(nombre, o) Then Return Nothing
            If tipos.Length = 0 OrElse tipos.Contains(o.Tipo) Then Return o
            Return Nothing
        End Function
    End Class

    ''' <summary>An object of a catalog: table (U), view (V), procedure (P), function (FN), trigger (TR),
    ''' default (D), check (C), foreign key (F), primary key (PK), unique key (UQ); system tables are S.</summary>
    Friend Class Objeto
        Public Id As Integer
        Public Nombre As String
        Public Tipo As String
        Public Padre As Objeto
        Public Catalogo As Catalogo
        Public Definicion As String
        Public Cifrado As Boolean
        Public Fecha As DateTime = DateTime.Now
        Public Habilitado As Boolean = True
        Public Columnas As List(Of Columna)
        Public Indices As List(Of Indice)
        Public ColsRestr As New List(Of String)
        Public RefTabla As Objeto
        Public RefCols As New List(Of String)
        Public Ast As TSqlFragment
        Public Cache As Object
        Public VersionCache As Integer
        ''' <summary>For system tables and views: the name SQLite knows them by.</summary>
        Public Fisico As String

        Public Function Columna(nombre As String) As Columna
            If Columnas Is Nothing Then Return Nothing
            For Each c In Columnas
                If String.Equals(c.Nombre, nombre, StringComparison.OrdinalIgnoreCase) Then Return c
            Next
            Return Nothing
        End Function

        Public Function Triggers() As IEnumerable(Of Objeto)
            Return Catalogo.Objetos.Values.Where(Function(o) o.Tipo = "TR" AndAlso o.Padre Is Me)
        End Function

        Public Function Restricciones() As IEnumerable(Of Objeto)
            Return Catalogo.Objetos.Values.Where(Function(o) o.Padre Is Me AndAlso o.Tipo <> "TR")
        End Function
    End Class

    Friend Class Columna
        Public Nombre As String
        Public Tipo As TipoT
        Public Nulo As Boolean = True
        Public Defecto As Objeto
        Public Colid As Integer
    End Class

    Friend Class Indice
        Public Nombre As String
        Public Unico As Boolean
        Public Agrupado As Boolean
        Public Columnas As New List(Of String)
        Public Incluidas As New List(Of String)
        Public Restriccion As Objeto
        Public IndId As Integer
    End Class

#Region "Tablas del sistema"
    Private Shared ReadOnly DefSistema As String() = {
        "sysobjects|name sysname,id int,xtype char(2),uid smallint,info smallint,status int,parent_obj int,crdate datetime,type char(2),userstat smallint,sysstat smallint,refdate datetime,deltrig int,instrig int,updtrig int,category int",
        "syscolumns|name sysname,id int,xtype tinyint,xusertype smallint,length smallint,xprec tinyint,xscale tinyint,colid smallint,colstat smallint,cdefault int,domain int,number smallint,colorder smallint,offset smallint,status tinyint,type tinyint,usertype smallint,prec smallint,scale int,iscomputed int,isoutparam int,isnullable int,collation sysname",
        "sysindexes|id int,status int,indid smallint,name sysname,keycnt smallint,groupid smallint,rows int,rowcnt bigint,origfillfactor tinyint",
        "sysindexkeys|id int,indid smallint,colid smallint,keyno smallint,incluida int",
        "sysforeignkeys|constid int,fkeyid int,rkeyid int,fkey smallint,rkey smallint,keyno smallint",
        "syscomments|id int,number smallint,colid smallint,status smallint,texttype smallint,language smallint,encrypted bit,compressed bit,text nvarchar(4000),definicion ntext"}

    Private Shared ReadOnly DefMaster As String() = {
        "sysdatabases|name sysname,dbid smallint,sid varbinary(85),mode smallint,status int,status2 int,crdate datetime,reserved datetime,category int,cmptlevel tinyint,filename nvarchar(260),version smallint",
        "sysservers|srvid smallint,srvstatus smallint,srvname sysname,srvproduct sysname,providername nvarchar(128),datasource nvarchar(4000),location nvarchar(4000),providerstring nvarchar(4000),schemadate datetime,catalog sysname,srvcollation sysname,connecttimeout int,querytimeout int,srvnetname char(30),isremote bit,rpc bit,pub bit,sub bit,dist bit,dpub bit,rpcout bit,dataaccess bit,collationcompatible bit,system bit,useremotecollation bit,lazyschemavalidation bit,collation sysname",
        "syslanguages|langid smallint,dateformat nchar(3),datefirst tinyint,upgrade int,name sysname,alias sysname,months nvarchar(372),shortmonths nvarchar(132),days nvarchar(217),lcid int,msglangid smallint",
        "syslogins|sid varbinary(85),status smallint,createdate datetime,updatedate datetime,accdate datetime,dbname sysname,password sysname,language sysname,name sysname,loginname sysname",
        "sysremotelogins_|srvname sysname,locallogin sysname,rmtuser sysname,rmtpassword sysname"}

    ''' <summary>The sys.* views, as SQLite views over the tables above.</summary>
    Private Shared ReadOnly DefVistas As String()() = {
        New String() {"sys.objects", "name sysname,object_id int,principal_id int,schema_id int,parent_object_id int,type char(2),type_desc nvarchar(60),create_date datetime,modify_date datetime,is_ms_shipped bit",
            "SELECT name, id, NULL, 1, parent_obj, rtrim(xtype), CASE rtrim(xtype) WHEN 'U' THEN 'USER_TABLE' WHEN 'V' THEN 'VIEW' WHEN 'P' THEN 'SQL_STORED_PROCEDURE' WHEN 'FN' THEN 'SQL_SCALAR_FUNCTION' WHEN 'TR' THEN 'SQL_TRIGGER' WHEN 'D' THEN 'DEFAULT_CONSTRAINT' WHEN 'C' THEN 'CHECK_CONSTRAINT' WHEN 'F' THEN 'FOREIGN_KEY_CONSTRAINT' WHEN 'PK' THEN 'PRIMARY_KEY_CONSTRAINT' WHEN 'UQ' THEN 'UNIQUE_CONSTRAINT' END, crdate, refdate, 0 FROM sysobjects"},
        New String() {"sys.tables", "name sysname,object_id int,principal_id int,schema_id int,parent_object_id int,type char(2),type_desc nvarchar(60),create_date datetime,modify_date datetime,is_ms_shipped bit",
            "SELECT name, id, NULL, 1, 0, 'U', 'USER_TABLE', crdate, refdate, 0 FROM sysobjects WHERE xtype = 'U'"},
        New String() {"sys.columns", "object_id int,name sysname,column_id int,system_type_id tinyint,user_type_id int,max_length smallint,precision tinyint,scale tinyint,is_nullable bit,is_identity bit,is_computed bit,default_object_id int",
            "SELECT id, name, colid, xtype, xtype, length, xprec, xscale, isnullable, 0, 0, cdefault FROM syscolumns"},
        New String() {"sys.indexes", "object_id int,name sysname,index_id int,type tinyint,type_desc nvarchar(60),is_unique bit,is_primary_key bit,is_unique_constraint bit,is_disabled bit",
            "SELECT id, name, indid, CASE WHEN indid = 1 THEN 1 ELSE 2 END, CASE WHEN indid = 1 THEN 'CLUSTERED' ELSE 'NONCLUSTERED' END, CASE WHEN status & 2 <> 0 THEN 1 ELSE 0 END, CASE WHEN status & 2048 <> 0 THEN 1 ELSE 0 END, CASE WHEN status & 4096 <> 0 THEN 1 ELSE 0 END, 0 FROM sysindexes"},
        New String() {"sys.index_columns", "object_id int,index_id int,index_column_id int,column_id int,key_ordinal tinyint,partition_ordinal tinyint,is_descending_key bit,is_included_column bit",
            "SELECT id, indid, keyno, colid, CASE WHEN incluida = 1 THEN 0 ELSE keyno END, 0, 0, incluida FROM sysindexkeys"}}

    Private Shared ReadOnly SistemaCache As New Dictionary(Of String, List(Of Columna))(StringComparer.OrdinalIgnoreCase)

    Private Shared Function ColumnasDef(def As String) As List(Of Columna)
        Dim r As New List(Of Columna)
        Dim i = 0
        For Each parte In def.Split(","c)
            Dim sp = parte.Trim().Split(" "c)
            Dim tn = sp(1)
            Dim args As List(Of String) = Nothing
            Dim p = tn.IndexOf("("c)
            If p > 0 Then args = tn.Substring(p + 1).TrimEnd(")"c).Split(","c).ToList() : tn = tn.Substring(0, p)
            i += 1
            r.Add(New Columna With {.Nombre = sp(0), .Tipo = TipoDeNombre(tn, args), .Colid = i})
        Next
        Return r
    End Function

    ''' <summary>A system table or sys.* view of catalog c, as the translator sees it; Nothing if the name is none.</summary>
    Friend Function ObjetoSistema(c As Catalogo, esquema As String, nombre As String) As Objeto
        Dim clave As String
        Dim fisico As String
        Dim catFisico = c
        If String.Equals(esquema, "sys", StringComparison.OrdinalIgnoreCase) Then
            clave = "sys." & nombre.ToLowerInvariant()
            fisico = clave
            If Not DefVistas.Any(Function(v) v(0) = clave) Then
                If nombre.ToLowerInvariant() = "sysdatabases" OrElse nombre.ToLowerInvariant() = "sysservers" OrElse nombre.ToLowerInvariant() = "syslanguages" Then
                    clave = nombre.ToLowerInvariant() : fisico = clave
                Else
                    Return Nothing
                End If
            End If
        Else
            clave = nombre.ToLowerInvariant()
            fisico = clave
        End If
        Dim def As String = Nothing
        For Each d In DefSistema
            If d.StartsWith(clave & "|") Then def = d.Substring(d.IndexOf("|"c) + 1)
        Next
        For Each d In DefMaster
            If d.StartsWith(clave & "|") AndAlso Not clave.EndsWith("_") Then def = d.Substring(d.IndexOf("|"c) + 1) : catFisico = Catalogos("master")
        Next
        For Each v In DefVistas
            If v(0) = clave Then def = v(1)
        Next
        If def Is Nothing Then Return Nothing
        Dim cols As List(Of Columna) = Nothing
        If Not SistemaCache.TryGetValue(clave, cols) Then cols = ColumnasDef(def) : SistemaCache(clave) = cols
        Return New Objeto With {.Nombre = nombre, .Tipo = "S", .Catalogo = catFisico, .Columnas = cols, .Fisico = fisico, .Indices = New List(Of Indice)}
    End Function

    Private Shared Function CreaTablaSistema(def As String) As String
        Dim p = def.IndexOf("|"c)
        Dim nombre = def.Substring(0, p)
        Dim cols = ColumnasDef(def.Substring(p + 1))
        ' Kept in the order SQL Server's clustered keys give when no ORDER BY is written.
        Dim clave = If(nombre = "sysobjects", ", PRIMARY KEY (id)) WITHOUT ROWID", If(nombre = "syscolumns", ", PRIMARY KEY (id, colid)) WITHOUT ROWID", ")"))
        Return "CREATE TABLE IF NOT EXISTS " & Q(nombre) & " (" & String.Join(", ", cols.Select(Function(x) Q(x.Nombre) & " " & x.Tipo.TipoSqlite())) & clave
    End Function
#End Region

#Region "Catálogos"
    ''' <summary>A plain connection to one catalog file, with the engine's collation.</summary>
    Private Shared Function AbreArchivo(archivo As String) As SqliteConnection
        Dim cn As New SqliteConnection("Data Source=" & archivo & ";Pooling=False")
        cn.Open()
        cn.CreateCollation("TSQL", AddressOf ComparaT)
        Return cn
    End Function

    Private Shared Sub Ejecuta1(cn As SqliteConnection, sql As String, ParamArray pares() As Object)
        Using cmd = cn.CreateCommand()
            cmd.CommandText = sql
            For i = 0 To pares.Length - 2 Step 2
                cmd.Parameters.AddWithValue(CStr(pares(i)), If(pares(i + 1), DBNull.Value))
            Next
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>Creates an empty catalog file with its system tables; master gets its own tables and rows.</summary>
    Friend Function CreaCatalogo(nombre As String, ficheroDatos As String) As Catalogo
        Dim esMaster = nombre.Equals("master", StringComparison.OrdinalIgnoreCase)
        ' Catalog names other than master are kept upper-cased in the catalog list, the file name
        ' and SYSDATABASES, whereas SQL Server keeps a database's name with the case it was
        ' created with.
        Dim n = If(esMaster, "master", nombre.ToUpperInvariant())
        Dim archivo = Path.Combine(Carpeta, n & ".db")
        For Each ext In {"", "-wal", "-shm", "-journal"}
            If File.Exists(archivo & ext) Then File.Delete(archivo & ext)
        Next
        Using cn = AbreArchivo(archivo)
            Ejecuta1(cn, "PRAGMA journal_mode=WAL")
            For Each d In DefSistema : Ejecuta1(cn, CreaTablaSistema(d)) : Next
            Ejecuta1(cn, "CREATE INDEX IF NOT EXISTS ""sysobjects$name"" ON sysobjects(name)")
            For Each v In DefVistas
                Dim cols = ColumnasDef(v(1))
                ' These sys.* views give 0 in every row for is_ms_shipped and for sys.columns'
                ' is_identity and is_computed, and they do the same for sys.indexes' is_disabled
                ' and sys.index_columns' is_descending_key; SQL Server reports the real value of
                ' each for each object, column and index.
                Ejecuta1(cn, "CREATE VIEW IF NOT EXISTS " & Q(v(0)) & " (" & String.Join(", ", cols.Select(Function(x) Q(x.Nombre))) & ") AS " & v(2))
            Next
            If esMaster Then
                For Each d In DefMaster : Ejecuta1(cn, CreaTablaSistema(d)) : Next
                ' Master lists only these two languages, us_english and Spanish, whereas SQL
                ' Server's syslanguages holds over thirty.
                Ejecuta1(cn, "INSERT INTO syslanguages (langid, dateformat, datefirst, upgrade, name, alias, months, shortmonths, days, lcid, msglangid) VALUES " &
                         "(0, 'mdy', 7, 0, 'us_english', 'English', 'January,February,March,April,May,June,July,August,September,October,November,December', 'Jan,Feb,Mar,Apr,May,Jun,Jul,Aug,Sep,Oct,Nov,Dec', 'Monday,Tuesday,Wednesday,Thursday,Friday,Saturday,Sunday', 1033, 1033), " &
                         "(5, 'dmy', 1, 0, 'Español', 'Spanish', 'Enero,Febrero,Marzo,Abril,Mayo,Junio,Julio,Agosto,Septiembre,Octubre,Noviembre,Diciembre', 'Ene,Feb,Mar,Abr,May,Jun,Jul,Ago,Sep,Oct,Nov,Dic', 'lunes,martes,miércoles,jueves,viernes,sábado,domingo', 3082, 3082)")
                ' The only login is sa, with no password or SID stored, whereas SQL Server's
                ' syslogins holds every login of the server.
                Ejecuta1(cn, "INSERT INTO syslogins (name, loginname, dbname, language, createdate, updatedate, status) VALUES ('sa', 'sa', 'master', 'us_english', @f, @f, 9)", "@f", FechaTexto(DateTime.Now))
                Ejecuta1(cn, "INSERT INTO sysservers (srvid, srvstatus, srvname, srvproduct, providername, datasource, isremote, rpc, rpcout, dataaccess, system) VALUES (0, 1089, @n, 'SQL Server', 'SQLOLEDB', @n, 1, 1, 1, 0, 0)", "@n", NombreServidor())
            End If
        End Using
        Dim c As Catalogo = Nothing
        If Not Catalogos.TryGetValue(n, c) Then
            c = New Catalogo With {.Nombre = n, .Archivo = archivo}
            Catalogos(n) = c
        End If
        c.Objetos = New Dictionary(Of String, Objeto)(StringComparer.OrdinalIgnoreCase)
        c.PorId = New Dictionary(Of Integer, Objeto)
        c.SigId = 1000
        Dim m = If(esMaster, archivo, Catalogos("master").Archivo)
        Using cn = AbreArchivo(m)
            Ejecuta1(cn, "DELETE FROM sysdatabases WHERE name = @n", "@n", n)
            Dim dbid = 1
            Using cmd = cn.CreateCommand()
                cmd.CommandText = "SELECT ifnull(max(dbid), 4) + 1 FROM sysdatabases"
                dbid = CInt(cmd.ExecuteScalar())
            End Using
            If esMaster Then dbid = 1
            ' Every catalog gets the same fixed mode, status, status2, cmptlevel and version
            ' values, whereas SQL Server fills these from each database's own settings.
            Ejecuta1(cn, "INSERT INTO sysdatabases (name, dbid, mode, status, status2, crdate, category, cmptlevel, filename, version) VALUES (@n, @i, 0, 65544, 1090520064, @f, 0, 140, @a, 869)",
                     "@n", n, "@i", dbid, "@f", FechaTexto(DateTime.Now), "@a", If(ficheroDatos, archivo))
        End Using
        VersionEsquema += 1
        Return c
    End Function

    Friend Shared Function NombreServidor() As String
        Return Environment.MachineName.ToUpperInvariant()
    End Function

    ''' <summary>Reads a catalog's objects from its system tables (through the session's connection, where it is attached).</summary>
    Friend Sub CargaCatalogo(c As Catalogo, cn As SqliteConnection, Optional adjunto As Boolean = True)
        Dim objs As New Dictionary(Of String, Objeto)(StringComparer.OrdinalIgnoreCase)
        Dim porId As New Dictionary(Of Integer, Objeto)
        Dim padres As New Dictionary(Of Objeto, Integer)
        Dim s = If(adjunto, Q(c.Nombre) & ".", "")
        Dim maxId = 999
        Using cmd = cn.CreateCommand()
            Dim colids As New Dictionary(Of Objeto, Integer)
            cmd.CommandText = "SELECT o.id, o.name, rtrim(o.xtype), o.parent_obj, o.crdate, o.status, m.definicion, m.encrypted, o.info FROM " & s & "sysobjects o LEFT JOIN " & s & "syscomments m ON m.id = o.id"
            Using rd = cmd.ExecuteReader()
                While rd.Read()
                    Dim o As New Objeto With {.Id = rd.GetInt32(0), .Nombre = rd.GetString(1), .Tipo = rd.GetString(2), .Catalogo = c}
                    If Not rd.IsDBNull(4) Then o.Fecha = AFecha(rd.GetString(4))
                    Dim st = If(rd.IsDBNull(5), 0, rd.GetInt32(5))
                    o.Habilitado = (st And 1024) = 0
                    If Not rd.IsDBNull(6) Then o.Definicion = rd.GetString(6)
                    If Not rd.IsDBNull(7) Then o.Cifrado = rd.GetInt64(7) <> 0
                    If o.Tipo = "U" Then o.Columnas = New List(Of Columna) : o.Indices = New List(Of Indice)
                    If o.Tipo = "F" OrElse o.Tipo = "PK" OrElse o.Tipo = "UQ" OrElse o.Tipo = "C" OrElse o.Tipo = "D" Then o.ColsRestr = New List(Of String) : o.RefCols = New List(Of String)
                    If Not rd.IsDBNull(8) AndAlso rd.GetInt32(8) <> 0 Then colids(o) = rd.GetInt32(8)
                    Dim padre = If(rd.IsDBNull(3), 0, rd.GetInt32(3))
                    If padre <> 0 Then padres(o) = padre
                    objs(o.Nombre) = o
                    porId(o.Id) = o
                    maxId = Math.Max(maxId, o.Id)
                End While
            End Using
            For Each kv In padres
                Dim p As Objeto = Nothing
                If porId.TryGetValue(kv.Value, p) Then kv.Key.Padre = p
            Next
            cmd.CommandText = "SELECT id, name, colid, xtype, length, xprec, xscale, isnullable, cdefault FROM " & s & "syscolumns ORDER BY id, colid"
            Using rd = cmd.ExecuteReader()
                While rd.Read()
                    Dim t As Objeto = Nothing
                    If Not porId.TryGetValue(rd.GetInt32(0), t) OrElse t.Columnas Is Nothing Then Continue While
                    Dim tn = TipoT.DesdeXType(rd.GetInt32(3))
                    Dim tipo = New TipoT(tn)
                    Dim lon = rd.GetInt32(4)
                    If tipo.Nombre = "nvarchar" OrElse tipo.Nombre = "nchar" Then tipo.Longitud = If(lon < 0, -1, lon \ 2) Else tipo.Longitud = lon
                    If Not tipo.EsTexto AndAlso Not tipo.EsBinario Then tipo.Longitud = 0
                    If tipo.Nombre = "text" OrElse tipo.Nombre = "ntext" OrElse tipo.Nombre = "image" Then tipo.Longitud = -1
                    If tipo.Nombre = "varbinary" OrElse tipo.Nombre = "binary" Then tipo.Longitud = lon
                    tipo.Precision = rd.GetInt32(5) : tipo.Escala = rd.GetInt32(6)
                    Dim col As New Columna With {.Nombre = rd.GetString(1), .Colid = rd.GetInt32(2), .Tipo = tipo, .Nulo = rd.GetInt32(7) <> 0}
                    Dim d = If(rd.IsDBNull(8), 0, rd.GetInt32(8))
                    If d <> 0 Then porId.TryGetValue(d, col.Defecto)
                    t.Columnas.Add(col)
                End While
            End Using
            For Each kv In colids
                If kv.Key.Padre Is Nothing OrElse kv.Key.Padre.Columnas Is Nothing Then Continue For
                Dim col = kv.Key.Padre.Columnas.FirstOrDefault(Function(x) x.Colid = kv.Value)
                If col IsNot Nothing Then kv.Key.ColsRestr.Add(col.Nombre)
            Next
            cmd.CommandText = "SELECT id, indid, name, status FROM " & s & "sysindexes ORDER BY id, indid"
            Dim indices As New Dictionary(Of String, Indice)
            Using rd = cmd.ExecuteReader()
                While rd.Read()
                    Dim t As Objeto = Nothing
                    If Not porId.TryGetValue(rd.GetInt32(0), t) OrElse t.Indices Is Nothing Then Continue While
                    Dim st = rd.GetInt32(3)
                    Dim ix As New Indice With {.IndId = rd.GetInt32(1), .Nombre = rd.GetString(2), .Unico = (st And 2) <> 0, .Agrupado = rd.GetInt32(1) = 1}
                    If (st And (2048 Or 4096)) <> 0 Then
                        Dim r As Objeto = Nothing
                        If objs.TryGetValue(ix.Nombre, r) AndAlso r.Padre Is t Then ix.Restriccion = r
                    End If
                    t.Indices.Add(ix)
                    indices(t.Id & "." & ix.IndId) = ix
                End While
            End Using
            cmd.CommandText = "SELECT k.id, k.indid, c.name, k.incluida FROM " & s & "sysindexkeys k JOIN " & s & "syscolumns c ON c.id = k.id AND c.colid = k.colid ORDER BY k.id, k.indid, k.keyno"
            Using rd = cmd.ExecuteReader()
                While rd.Read()
                    Dim ix As Indice = Nothing
                    If Not indices.TryGetValue(rd.GetInt32(0) & "." & rd.GetInt32(1), ix) Then Continue While
                    If Not rd.IsDBNull(3) AndAlso rd.GetInt32(3) = 1 Then ix.Incluidas.Add(rd.GetString(2)) Else ix.Columnas.Add(rd.GetString(2))
                End While
            End Using
            For Each ix In indices.Values
                If ix.Restriccion IsNot Nothing Then ix.Restriccion.ColsRestr = ix.Columnas
            Next
            cmd.CommandText = "SELECT f.constid, f.rkeyid, fc.name, rc.name FROM " & s & "sysforeignkeys f JOIN " & s & "syscolumns fc ON fc.id = f.fkeyid AND fc.colid = f.fkey JOIN " & s & "syscolumns rc ON rc.id = f.rkeyid AND rc.colid = f.rkey ORDER BY f.constid, f.keyno"
            Using rd = cmd.ExecuteReader()
                While rd.Read()
                    Dim f As Objeto = Nothing
                    If Not porId.TryGetValue(rd.GetInt32(0), f) Then Continue While
                    porId.TryGetValue(rd.GetInt32(1), f.RefTabla)
                    f.ColsRestr.Add(rd.GetString(2))
                    f.RefCols.Add(rd.GetString(3))
                End While
            End Using
        End Using
        c.Objetos = objs
        c.PorId = porId
        c.SigId = maxId + 1
        VersionEsquema += 1
    End Sub

    ''' <summary>Reads a catalog's objects if no session has reached it yet (straight from its file).</summary>
    Friend Sub AseguraCargado(c As Catalogo)
        If c Is Nothing OrElse c.Objetos IsNot Nothing OrElse Not File.Exists(c.Archivo) Then Return
        Using cn = AbreArchivo(c.Archivo)
            CargaCatalogo(c, cn, False)
        End Using
    End Sub

    ''' <summary>Marks a change of catalog c's objects made by session E.</summary>
    Friend Sub CambioEsquema(E As EstadoSesion, c As Catalogo)
        E.CatalogosDdl.Add(c.Nombre)
        E.ContadorDdl += 1
        VersionEsquema += 1
    End Sub

    Friend Function NuevoObjeto(E As EstadoSesion, c As Catalogo, nombre As String, tipo As String, padre As Objeto) As Objeto
        Dim o As New Objeto With {.Id = c.SigId, .Nombre = nombre, .Tipo = tipo, .Padre = padre, .Catalogo = c, .Fecha = DateTime.Now}
        c.SigId += 1
        c.Objetos(nombre) = o
        c.PorId(o.Id) = o
        Return o
    End Function

    ''' <summary>Writes an object's row in SYSOBJECTS and its text in SYSCOMMENTS.</summary>
    Friend Sub GuardaObjeto(E As EstadoSesion, o As Objeto)
        Dim s = Q(o.Catalogo.Nombre) & "."
        Dim st = If(o.Habilitado, 0, 1024)
        ' INFO keeps the column a column-level CHECK or DEFAULT belongs to (SQL Server keeps it in sysconstraints).
        Dim colid = 0
        If (o.Tipo = "C" OrElse o.Tipo = "D") AndAlso o.Padre IsNot Nothing AndAlso o.ColsRestr IsNot Nothing AndAlso o.ColsRestr.Count = 1 Then
            Dim col = o.Padre.Columna(o.ColsRestr(0))
            If col IsNot Nothing Then colid = col.Colid
        End If
        Sqlite(E, "INSERT OR REPLACE INTO " & s & "sysobjects (name, id, xtype, uid, info, status, parent_obj, crdate, type, userstat, sysstat, refdate, deltrig, instrig, updtrig, category) VALUES (@n, @i, @x, 1, @c, @s, @p, @f, @x, 0, 0, @f, 0, 0, 0, 0)",
               "@n", o.Nombre, "@i", o.Id, "@x", o.Tipo, "@c", colid, "@s", st, "@p", If(o.Padre Is Nothing, 0, o.Padre.Id), "@f", FechaTexto(o.Fecha))
        Sqlite(E, "DELETE FROM " & s & "syscomments WHERE id = @i", "@i", o.Id)
        If o.Definicion IsNot Nothing Then
            ' Only one SYSCOMMENTS row is written, with its text cut to the first 4000 characters
            ' and the whole definition kept in the extra DEFINICION column; SQL Server instead
            ' spreads a long definition over several rows numbered by colid and has no such
            ' column.
            Dim texto As Object = If(o.Cifrado, DBNull.Value, CObj(If(o.Definicion.Length > 4000, o.Definicion.Substring(0, 4000), o.Definicion)))
            Sqlite(E, "INSERT INTO " & s & "syscomments (id, number, colid, status, texttype, language, encrypted, compressed, text, definicion) VALUES (@i, 1, 1, 0, 2, 0, @e, 0, @t, @d)",
                   "@i", o.Id, "@e", If(o.Cifrado, 1, 0), "@t", texto, "@d", o.Definicion)
        End If
        CambioEsquema(E, o.Catalogo)
    End Sub

    ''' <summary>Writes a table's row, columns, indexes and keys in the system tables.</summary>
    Friend Sub GuardaTabla(E As EstadoSesion, t As Objeto)
        Dim s = Q(t.Catalogo.Nombre) & "."
        GuardaObjeto(E, t)
        Sqlite(E, "DELETE FROM " & s & "syscolumns WHERE id = @i", "@i", t.Id)
        For Each c In t.Columnas
            GuardaColumna(E, t, c, False)
        Next
        GuardaIndices(E, t)
        GuardaClaves(E, t)
    End Sub

    ''' <summary>Writes one column's row in SYSCOLUMNS (a new column gets the next free COLID, as SQL Server numbers them).</summary>
    Friend Sub GuardaColumna(E As EstadoSesion, t As Objeto, c As Columna, reemplaza As Boolean)
        Dim s = Q(t.Catalogo.Nombre) & "."
        If c.Colid = 0 Then c.Colid = If(t.Columnas.Count = 0, 0, t.Columnas.Max(Function(x) x.Colid)) + 1
        If reemplaza Then Sqlite(E, "DELETE FROM " & s & "syscolumns WHERE id = @i AND colid = @c", "@i", t.Id, "@c", c.Colid)
        ' Every text column reports the collation Modern_Spanish_CI_AI and every other column
        ' NULL, whatever collation the column or catalog was given, whereas SQL Server records
        ' each column's actual collation.
        Sqlite(E, "INSERT INTO " & s & "syscolumns (name, id, xtype, xusertype, length, xprec, xscale, colid, colstat, cdefault, domain, number, colorder, offset, status, type, usertype, prec, scale, iscomputed, isoutparam, isnullable, collation) " &
               "VALUES (@n, @i, @x, @x, @l, @p, @e, @c, 0, @d, 0, 0, @c, 0, @st, @x, 0, @p, @e, 0, 0, @nu, @co)",
               "@n", c.Nombre, "@i", t.Id, "@x", c.Tipo.XType(), "@l", c.Tipo.Bytes(), "@p", PrecisionDe(c.Tipo), "@e", If(c.Tipo.EsDecimal, c.Tipo.Escala, 0), "@c", c.Colid,
               "@d", If(c.Defecto Is Nothing, 0, c.Defecto.Id), "@st", If(c.Nulo, 8, 0), "@nu", If(c.Nulo, 1, 0), "@co", If(c.Tipo.EsTexto, "Modern_Spanish_CI_AI", DBNull.Value))
        CambioEsquema(E, t.Catalogo)
    End Sub

    Friend Sub QuitaColumna(E As EstadoSesion, t As Objeto, c As Columna)
        Sqlite(E, "DELETE FROM " & Q(t.Catalogo.Nombre) & ".syscolumns WHERE id = @i AND colid = @c", "@i", t.Id, "@c", c.Colid)
        CambioEsquema(E, t.Catalogo)
    End Sub

    Friend Sub GuardaDefecto(E As EstadoSesion, t As Objeto, c As Columna)
        Sqlite(E, "UPDATE " & Q(t.Catalogo.Nombre) & ".syscolumns SET cdefault = @d WHERE id = @i AND colid = @c", "@d", If(c.Defecto Is Nothing, 0, c.Defecto.Id), "@i", t.Id, "@c", c.Colid)
        CambioEsquema(E, t.Catalogo)
    End Sub

    Friend Sub GuardaIndices(E As EstadoSesion, t As Objeto)
        Dim s = Q(t.Catalogo.Nombre) & "."
        Sqlite(E, "DELETE FROM " & s & "sysindexes WHERE id = @i", "@i", t.Id)
        Sqlite(E, "DELETE FROM " & s & "sysindexkeys WHERE id = @i", "@i", t.Id)
        For Each ix In t.Indices
            Dim st = If(ix.Unico, 2, 0) Or If(ix.Agrupado, 16, 0)
            If ix.Restriccion IsNot Nothing Then st = st Or If(ix.Restriccion.Tipo = "PK", 2048, 4096)
            ' Rows and rowcnt are written as 0, whereas SQL Server's sysindexes carries the
            ' table's row count.
            Sqlite(E, "INSERT INTO " & s & "sysindexes (id, status, indid, name, keycnt, groupid, rows, rowcnt, origfillfactor) VALUES (@i, @s, @x, @n, @k, 1, 0, 0, 0)",
                   "@i", t.Id, "@s", st, "@x", ix.IndId, "@n", ix.Nombre, "@k", ix.Columnas.Count)
            Dim k = 0
            For Each cn In ix.Columnas.Concat(ix.Incluidas)
                k += 1
                Dim col = t.Columna(cn)
                If col Is Nothing Then Continue For
                Sqlite(E, "INSERT INTO " & s & "sysindexkeys (id, indid, colid, keyno, incluida) VALUES (@i, @x, @c, @k, @n)",
                       "@i", t.Id, "@x", ix.IndId, "@c", col.Colid, "@k", k, "@n", If(k > ix.Columnas.Count, 1, 0))
            Next
        Next
        CambioEsquema(E, t.Catalogo)
    End Sub

    Friend Sub GuardaClaves(E As EstadoSesion, t As Objeto)
        Dim s = Q(t.Catalogo.Nombre) & "."
        Sqlite(E, "DELETE FROM " & s & "sysforeignkeys WHERE fkeyid = @i", "@i", t.Id)
        For Each f In t.Restricciones().Where(Function(o) o.Tipo = "F").ToList()
            If f.RefTabla Is Nothing Then Continue For
            For k = 0 To f.ColsRestr.Count - 1
                Dim fc = t.Columna(f.ColsRestr(k)), rc = f.RefTabla.Columna(f.RefCols(k))
                If fc Is Nothing OrElse rc Is Nothing Then Continue For
                Sqlite(E, "INSERT INTO " & s & "sysforeignkeys (constid, fkeyid, rkeyid, fkey, rkey, keyno) VALUES (@c, @f, @r, @fk, @rk, @k)",
                       "@c", f.Id, "@f", t.Id, "@r", f.RefTabla.Id, "@fk", fc.Colid, "@rk", rc.Colid, "@k", k + 1)
            Next
        Next
        CambioEsquema(E, t.Catalogo)
    End Sub

    Private Shared Function PrecisionDe(t As TipoT) As Integer
        If t.EsDecimal Then Return t.Precision
        Select Case t.Nombre
            Case "int" : Return 10
            Case "smallint" : Return 5
            Case "tinyint" : Return 3
            Case "bigint" : Return 19
            Case "float" : Return 53
            Case "real" : Return 24
            Case "datetime" : Return 23
            Case "smalldatetime" : Return 16
            Case "bit" : Return 1
        End Select
        Return 0
    End Function

    ''' <summary>Removes an object from the catalog and its system tables (not its SQLite table).</summary>
    Friend Sub BorraObjeto(E As EstadoSesion, o As Objeto)
        Dim s = Q(o.Catalogo.Nombre) & "."
        Sqlite(E, "DELETE FROM " & s & "sysobjects WHERE id = @i", "@i", o.Id)
        Sqlite(E, "DELETE FROM " & s & "syscomments WHERE id = @i", "@i", o.Id)
        If o.Tipo = "U" Then
            Sqlite(E, "DELETE FROM " & s & "syscolumns WHERE id = @i", "@i", o.Id)
            Sqlite(E, "DELETE FROM " & s & "sysindexes WHERE id = @i", "@i", o.Id)
            Sqlite(E, "DELETE FROM " & s & "sysindexkeys WHERE id = @i", "@i", o.Id)
            Sqlite(E, "DELETE FROM " & s & "sysforeignkeys WHERE fkeyid = @i", "@i", o.Id)
        End If
        If o.Tipo = "F" Then Sqlite(E, "DELETE FROM " & s & "sysforeignkeys WHERE constid = @i", "@i", o.Id)
        o.Catalogo.Objetos.Remove(o.Nombre)
        o.Catalogo.PorId.Remove(o.Id)
        CambioEsquema(E, o.Catalogo)
    End Sub
#End Region

End Class
