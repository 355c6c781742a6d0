''' <summary>
''' The company template and the upgrade at login: a catalog restored from the template
''' (VERSION 7.1112) reaches the last version through Check_Version, one step after another; a version
''' left marked X by an interrupted step is offered again; a login that finds the database up to date
''' runs no step; the base before the first step (Datos/VACIA7000.sql) goes through the whole chain in
''' the program's unattended mode; Arregla_Sql adapts the steps' DDL to the engine in use. The SQL
''' Server stand-in listens on 127.0.0.1, port MELTAVIA_SQL_PORT (1433 when unset).
''' </summary>
Public Class VersionTests

    ' The steps the program lacks: the chain passes from n to n + 1 without them.
    Private Shared ReadOnly Sin_Paso As Integer() = {408, 409, 410, 411, 412, 413, 414, 440, 642, 643, 644, 645, 646, 647, 648, 649, 650, 651, 652, 653, 1149}

    Public Sub New()
        ' The program runs with the Spanish settings (dd/MM/yyyy dates).
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("es-ES")
        ' The installed program's screen catalog, which some steps add list columns to.
        Prepara_Config()
    End Sub

    Private Shared Function Plantilla() As String
        Return Ruta_Fuente("src", "WSOFYS-7", "VACIA12.bak")
    End Function

    ''' <summary>A file of the sources, found from the tests' folder upwards.</summary>
    Private Shared Function Ruta_Fuente(ByVal ParamArray Partes() As String) As String
        Dim Carpeta As New IO.DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
        While Not IO.File.Exists(IO.Path.Combine(Carpeta.FullName, IO.Path.Combine(Partes)))
            Carpeta = Carpeta.Parent
        End While
        Return IO.Path.Combine(Carpeta.FullName, IO.Path.Combine(Partes))
    End Function

    ''' <summary>A new company from the template (or another base), opened by the program as the login opens one.</summary>
    Private Shared Sub Empresa_Nueva(ByVal Catalogo As String, Optional ByVal Base As String = Nothing)
        Ejecuta("master", "RESTORE DATABASE " & Catalogo & " FROM DISK = '" & If(Base, Plantilla()) & "' WITH REPLACE")
        SqlServer = True
        Glo_Catalogo = Catalogo
        SqlDatos = Conexion(Catalogo)
        Iniciando7 = False
        Datos.Conecta(SqlDatos)
    End Sub

    ''' <summary>The step the Abriendo label of the form shows (n + 1 while step n_n+1 runs), and the
    ''' steps that failed statements asked to be tried again at.</summary>
    Private Paso As Integer
    Private ReadOnly Errores As New List(Of Integer)

    ''' <summary>
    ''' The user of the upgrade: the question about repeating an interrupted step and Crear
    ''' Empresa's questions get Yes, any other No; an input box gets the text given.
    ''' </summary>
    Private Function Usuario(ByVal ParamArray Textos() As Object) As Contestador
        Return New Contestador(Textos) With {.Decide = Function(Texto)
                                                            If Texto.Contains("¿Desea reintentar?") Then Errores.Add(Paso)
                                                            Return If(Texto.Contains("versión anterior") Or Texto.StartsWith("¿Desea c"), DialogResult.Yes, DialogResult.No)
                                                        End Function}
    End Function

    Private Sub Sigue_Pasos(ByVal Inicio As FR_INICIO, Optional ByVal Nuevas As List(Of Integer) = Nothing)
        Dim Abriendo As Label = CType(GetType(FR_INICIO).GetProperty("Abriendo", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).GetValue(Inicio), Label)
        AddHandler Abriendo.TextChanged, Sub()
                                             If Abriendo.Text Like "(*) Actualizando versión 7.* a 7.*" Then Paso = CInt(Val(Mid(Abriendo.Text, InStrRev(Abriendo.Text, " a 7.") + 5)))
                                             If Nuevas IsNot Nothing AndAlso Abriendo.Text Like "Nueva versión 7.* actualizada*" Then Nuevas.Add(CInt(Val(Mid(Abriendo.Text, 17))))
                                         End Sub
    End Sub

    ''' <summary>
    ''' A company restored from the template whose first upgrade step was interrupted (VERSION
    ''' X7.1112) is offered the step again; accepted, every step runs once, in order, passing over
    ''' the step the program lacks, with its progress in the Abriendo label, and VERSION ends at
    ''' 7.1181 with no failed statement. The next login finds nothing to do.
    ''' </summary>
    <Fact>
    Public Sub La_Plantilla_Llega_A_La_Ultima_Version_Paso_A_Paso()
        Empresa_Nueva("VERSIONPASOS")
        Ejecuta("VERSIONPASOS", "UPDATE VERSION SET VER = 'X7.1112'")
        Dim Inicio As New FR_INICIO
        Dim Nuevas As New List(Of Integer)
        Using Dialogos As Contestador = Usuario()
            Sigue_Pasos(Inicio, Nuevas)
            Inicio.Check_Version()
            Assert.Equal("7.1181", Trim(CStr(Ejecuta("VERSIONPASOS", "SELECT VER FROM VERSION"))))
            Dim Esperadas = Enumerable.Range(1112, 1181 - 1112).Where(Function(n) Not Sin_Paso.Contains(n)).Select(Function(n) n + 1).ToList()
            Assert.Equal(Esperadas, Nuevas)
            Assert.Empty(Errores)

            Nuevas.Clear()
            Inicio.Check_Version()
            Assert.Empty(Nuevas)
            Assert.Equal("7.1181", Trim(CStr(Ejecuta("VERSIONPASOS", "SELECT VER FROM VERSION"))))
        End Using
        Inicio.Dispose()
    End Sub

    ''' <summary>
    ''' The base before the first step goes through the whole chain, 7.000 to 7.1181, in the program's
    ''' unattended mode (Ejecutando_Tarea): a failing statement asks nothing.
    ''' </summary>
    <Fact>
    Public Sub La_Base_Llega_A_La_Ultima_Version_Sin_Preguntar()
        Empresa_Nueva("VERSIONBASE", Ruta_Fuente("tests", "Meltavia.Tests", "Datos", "VACIA7000.sql"))
        Dim Inicio As New FR_INICIO
        Ejecutando_Tarea = True
        Try
            Using Dialogos As Contestador = Usuario()
                Inicio.Check_Version()
                Assert.Empty(Errores)
            End Using
        Finally
            Ejecutando_Tarea = False
            Inicio.Dispose()
        End Try
        Assert.Equal("7.1181", Trim(CStr(Ejecuta("VERSIONBASE", "SELECT VER FROM VERSION"))))
    End Sub

    ''' <summary>
    ''' A step left marked X is offered again (Open_Version, as Check_Version calls it) and, run
    ''' over columns already there, shows no dialog: its ALTER TABLE ... ADD lines go through Sql with
    ''' "-N" (the company's connection, a failure not reported), and the step records its version.
    ''' </summary>
    <Fact>
    Public Sub Un_Paso_Repetido_Sobre_Columnas_Que_Ya_Estan_No_Pregunta()
        Empresa_Nueva("VERSIONN")
        Ejecuta("VERSIONN", "UPDATE VERSION SET VER = 'X7.204'")
        Dim Inicio As New FR_INICIO
        Using Dialogos As Contestador = Usuario()
            Open_Version(False)
            Inicio.Version_204_205()
            Assert.Empty(Errores)
        End Using
        Inicio.Dispose()
        Assert.Equal("7.205", Trim(CStr(Ejecuta("VERSIONN", "SELECT VER FROM VERSION"))))
    End Sub

    ''' <summary>Step 272 to 273 leaves a send-receive server already set (PAR SERVIDOR) as it is.</summary>
    <Fact>
    Public Sub El_Paso_272_273_Conserva_El_Servidor_Puesto()
        Empresa_Nueva("VERSIONSER")
        Ejecuta("VERSIONSER", "UPDATE PAR SET VALPAR = 'SQLSERVER|127.0.0.1|CENTRAL|envios|clave' WHERE CODPAR = 'SERVIDOR'")
        Ejecuta("VERSIONSER", "UPDATE VERSION SET VER = '7.272'")
        Dim Inicio As New FR_INICIO
        Using Dialogos As Contestador = Usuario()
            Open_Version(False)
            Inicio.Version_272_273()
        End Using
        Inicio.Dispose()
        Assert.Equal("7.273", Trim(CStr(Ejecuta("VERSIONSER", "SELECT VER FROM VERSION"))))
        Assert.Equal("SQLSERVER|127.0.0.1|CENTRAL|envios|clave", Trim(CStr(Ejecuta("VERSIONSER", "SELECT VALPAR FROM PAR WHERE CODPAR = 'SERVIDOR'"))))
    End Sub

    ''' <summary>
    ''' Version_618_619 gives the rows of warehouse 1 without a location their article's
    ''' location; a location a row has stays, also where its article has none.
    ''' </summary>
    <Fact>
    Public Sub La_Ubicacion_Del_Almacen_1_Se_Completa_Sin_Pisar_La_Que_Hay()
        Empresa_Nueva("VERSIONLOC")
        For Each Sentencia As String In {"INSERT INTO ART (CODART, DESART, FAMART, LOCART) VALUES ('A1', 'UNO', 1, 'P1')",
                                         "INSERT INTO ART (CODART, DESART, FAMART) VALUES ('A2', 'DOS', 1)",
                                         "INSERT INTO ART (CODART, DESART, FAMART, LOCART) VALUES ('A3', 'TRES', 1, 'P3')",
                                         "INSERT INTO ARA (ARTARA, ALMARA, LOTARA, LOCARA) VALUES ('A1', 1, '', 'X1')",
                                         "INSERT INTO ARA (ARTARA, ALMARA, LOTARA, LOCARA) VALUES ('A2', 1, '', 'X2')",
                                         "INSERT INTO ARA (ARTARA, ALMARA, LOTARA, LOCARA) VALUES ('A3', 1, '', '')"}
            Ejecuta("VERSIONLOC", Sentencia)
        Next
        Dim Inicio As New FR_INICIO
        Using Dialogos As Contestador = Usuario()
            MiVersion = "7.618"
            Inicio.Version_618_619()
        End Using
        Inicio.Dispose()
        Assert.Equal("X1 X2 P3", CStr(Ejecuta("VERSIONLOC", "SELECT RTRIM(ISNULL((SELECT LOCARA FROM ARA WHERE ARTARA = 'A1'), '-')) + ' ' + RTRIM(ISNULL((SELECT LOCARA FROM ARA WHERE ARTARA = 'A2'), '-')) + ' ' + RTRIM(ISNULL((SELECT LOCARA FROM ARA WHERE ARTARA = 'A3'), '-'))")))
    End Sub

    ''' <summary>
    ''' The steps that write the login into their functions' OPENROWSET (331 to 332, 336 to 337)
    ''' create them with a password that holds a quote.
    ''' </summary>
    <Fact>
    Public Sub Las_Funciones_Se_Crean_Con_Una_Comilla_En_La_Clave()
        Empresa_Nueva("VERSIONFUN")
        Dim Antes As String = Glo_SqlPass
        Dim Inicio As New FR_INICIO
        Try
            Glo_SqlPass = "cla've"
            Using Dialogos As Contestador = Usuario()
                MiVersion = "7.331"
                Inicio.Version_331_332()
                MiVersion = "7.336"
                Inicio.Version_336_337()
                Assert.Empty(Errores)
            End Using
        Finally
            Glo_SqlPass = Antes
            Inicio.Dispose()
        End Try
        Assert.Equal(5, CInt(Ejecuta("VERSIONFUN", "SELECT COUNT(*) FROM SYSOBJECTS WHERE TYPE = 'FN' AND NAME IN ('FN_RIESGO_DEV', 'FN_PTE_PERIODO', 'FN_PTE1_PERIODO', 'FN_VEN12', 'FN_VEN1_12')")))
    End Sub

    ''' <summary>
    ''' Version_554_555 moves the per-operation values of OPE (the columns Version_525_526 added)
    ''' into OPECC, as line 1 of the operator, before it drops them.
    ''' </summary>
    <Fact>
    Public Sub El_Paso_554_555_Pasa_Los_Valores_De_OPE_A_OPECC()
        Empresa_Nueva("VERSIONOPE")
        Dim Inicio As New FR_INICIO
        Using Dialogos As Contestador = Usuario()
            MiVersion = "7.525"
            Inicio.Version_525_526()
            Ejecuta("VERSIONOPE", "INSERT INTO OPE (CODOPE, TRLOPE, T1IOPE, CCOOPE) VALUES (7, 'S', 8.5, 'C1')")
            MiVersion = "7.554"
            Inicio.Version_554_555()
        End Using
        Inicio.Dispose()
        Assert.Equal("1 S 8.50 C1", CStr(Ejecuta("VERSIONOPE", "SELECT CAST(LINOPECC AS VARCHAR(5)) + ' ' + TRLOPECC + ' ' + CAST(CAST(T1IOPECC AS DECIMAL(9,2)) AS VARCHAR(10)) + ' ' + RTRIM(CCOOPECC) FROM OPECC WHERE OPEOPECC = 7")))
    End Sub

    ''' <summary>
    ''' A step that stops before its end ends the upgrade: Version_306_307 stops when it can't add
    ''' CO1.ORDCO1, which a company at the template's version already has, so it leaves VERSION marked
    ''' X7.306 and no later step runs.
    ''' </summary>
    <Fact>
    Public Sub Un_Paso_Que_No_Termina_Detiene_La_Subida()
        Empresa_Nueva("VERSIONPARA")
        Ejecuta("VERSIONPARA", "UPDATE VERSION SET VER = '7.306'")
        Dim Inicio As New FR_INICIO
        Using Dialogos As Contestador = Usuario()
            Inicio.Check_Version()
        End Using
        Inicio.Dispose()
        Assert.Equal("X7.306", Trim(CStr(Ejecuta("VERSIONPARA", "SELECT VER FROM VERSION"))))
        Assert.Equal("7.306", MiVersion)
    End Sub

    ''' <summary>
    ''' Crear Empresa offers the server of a company (its SOFYSSQL.TXT as start.sh writes it before
    ''' any login, plain password and a line break); accepted, it restores the template (through osql)
    ''' into a new catalog named after the folder asked for, marks it in its PAR (osql's report shows the mark),
    ''' makes the folder with its SOFYSSQL.TXT, the server's password encoded for the new catalog, and
    ''' lists it in CONFIG.TXT.
    ''' </summary>
    <Fact>
    Public Sub Crear_Empresa_Deja_La_Empresa_Lista()
        Dim Nombre As String = "VCE" & (Environment.TickCount Mod 10000).ToString("0000")
        Dim Antes = New With {AppDrive, WsofysPath, .Ruta = Environment.GetEnvironmentVariable("PATH")}
        Dim Raiz As String = IO.Path.Combine(IO.Path.GetTempPath(), "VERSIONCE" & Nombre)
        Try
            AppDrive = Raiz
            WsofysPath = AppDrive & "\WSOFYS-7"
            IO.Directory.CreateDirectory(IO.Path.Combine(Raiz, "WSOFYS-7"))
            For Each Fichero In New String() {"CREATE7.SQL", "VACIA12.bak"}
                IO.File.Copy(IO.Path.Combine(IO.Path.GetDirectoryName(Plantilla()), Fichero), IO.Path.Combine(Raiz, "WSOFYS-7", Fichero))
            Next
            IO.File.WriteAllText(IO.Path.Combine(Raiz, "WSOFYS-7", "CONFIG.TXT"), "")
            ' osql is the stand-in beside the sources; the report viewer only has to be there.
            IO.File.WriteAllText(IO.Path.Combine(Raiz, "NOTEPAD"), "#!/bin/sh" & vbLf)
            Process.Start("chmod", "+x " & IO.Path.Combine(Raiz, "NOTEPAD")).WaitForExit()
            Dim Osql As String = IO.Path.Combine(IO.Path.GetDirectoryName(IO.Path.GetDirectoryName(IO.Path.GetDirectoryName(Plantilla()))), "stubs", "osql")
            Environment.SetEnvironmentVariable("PATH", Osql & ":" & Raiz & ":" & Antes.Ruta)

            IO.Directory.CreateDirectory(IO.Path.Combine(Raiz, "SOFYSDAT", "OTRA"))
            IO.File.WriteAllText(IO.Path.Combine(Raiz, "SOFYSDAT", "OTRA", "SOFYSSQL.TXT"), "SQLSERVER|" & Split(Split(Conexion(""), "=")(1), ";")(0) & "|OTRA|sa|sa" & vbLf)

            Dim Inicio As New FR_INICIO
            Using Dialogos As Contestador = Usuario(AppDrive & "\SOFYSDAT\" & Nombre)
                GetType(FR_INICIO).GetMethod("Nueva_Click", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(Inicio, {Inicio, EventArgs.Empty})
            End Using
            Inicio.Dispose()

            Dim Linea As String = IO.File.ReadAllText(IO.Path.Combine(Raiz, "SOFYSDAT", Nombre, "SOFYSSQL.TXT")).Trim()
            Assert.StartsWith("SQLSERVER|127.0.0.1,", Linea)
            Assert.Equal(Nombre, Get_Campos(Linea)(3))
            Assert.Equal("sa", Des_Catalogo_Usuario_Password(Nombre, Get_Campos(Linea)(5)))
            Assert.Contains(Nombre & "|" & AppDrive & "\SOFYSDAT\" & Nombre, IO.File.ReadAllText(IO.Path.Combine(Raiz, "WSOFYS-7", "CONFIG.TXT")))
            Assert.Equal("7.1112", Trim(CStr(Ejecuta(Nombre, "SELECT VER FROM VERSION"))))
            Assert.Contains("*** EMPRESA CREADA CORRECTAMENTE ***", IO.File.ReadAllText(IO.Path.Combine(Raiz, "WSOFYS-7", "INFORME.TXT")))
        Finally
            AppDrive = Antes.AppDrive
            WsofysPath = Antes.WsofysPath
            Environment.SetEnvironmentVariable("PATH", Antes.Ruta)
            IO.Directory.Delete(Raiz, True)
        End Try
    End Sub

    ''' <summary>
    ''' Arregla_Sql: on SQL Server the Access types of the steps become T-SQL ones (a DECIMAL without
    ''' precision keeps decimals), precise types, names and literals stay; on Access the T-SQL only
    ''' types and clauses go back to Jet.
    ''' </summary>
    <Fact>
    Public Sub Arregla_Sql_Adapta_El_DDL_Al_Motor()
        Dim Antes As Boolean = SqlServer
        Try
            SqlServer = True
            Assert.Equal("ALTER TABLE DMO ADD TOTDMO DECIMAL(19,6) NOT NULL DEFAULT 0", Arregla_Sql("ALTER TABLE DMO ADD TOTDMO DECIMAL NOT NULL DEFAULT 0"))
            Assert.Equal("CREATE TABLE X ( A TEXT, B DATETIME, C IMAGE, D DECIMAL(16,9), E [decimal](18, 0), F SMALLDATETIME )", Arregla_Sql("CREATE TABLE X ( A MEMO, B DATE, C OLEOBJECT, D DECIMAL(16,9), E [decimal](18, 0), F SMALLDATETIME )"))
            Assert.Equal("UPDATE PAR SET NOMPAR = 'DATE MEMO DECIMAL' WHERE CODPAR = 'X'", Arregla_Sql("UPDATE PAR SET NOMPAR = 'DATE MEMO DECIMAL' WHERE CODPAR = 'X'"))
            SqlServer = False
            Assert.Equal("ALTER TABLE [PAI] ADD CONSTRAINT [I_PAI] PRIMARY KEY ([CODPAI])", Arregla_Sql("ALTER TABLE [PAI] WITH NOCHECK ADD CONSTRAINT [I_PAI] PRIMARY KEY CLUSTERED ([CODPAI]) ON [PRIMARY]"))
            Assert.Equal("ALTER TABLE CAS ADD OBSCAS MEMO, FECCAS DATETIME, IMPCAS DOUBLE", Arregla_Sql("ALTER TABLE CAS ADD OBSCAS TEXT, FECCAS SMALLDATETIME, IMPCAS DECIMAL"))
        Finally
            SqlServer = Antes
        End Try
    End Sub

End Class
