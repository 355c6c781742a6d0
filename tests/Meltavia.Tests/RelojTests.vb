Imports System.Data.SqlClient
Imports System.Reflection

''' <summary>
''' The rest of the screen engine: the keyboard map, the function keys and the touch
''' keyboard; printing; the clock of the screens with the scheduled tasks, the clock-in screens and
''' the task monitor; the calendar, the traffic lights and the messages between screens; the copy
''' of a screen. Screens come from CONFIG.SQL in catalog CONFIG, the company is
''' catalog RELOJ of the SQL Server stand-in (127.0.0.1, port MELTAVIA_SQL_PORT, 1433 when unset).
''' The licence server refuses every screen, so the tests begin behind the check: they drive the
''' built screen's own routines and enable what they press.
''' </summary>
Public Class RelojTests
    Implements IDisposable

    Private Const Miembro As BindingFlags = BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public
    Private Shared Preparado As Boolean
    Private Shared ReadOnly Carpeta As String = IO.Path.Combine(IO.Path.GetTempPath(), "RelojTests")
    Private ReadOnly Abiertas As New List(Of Form)
    Private ReadOnly Cultura As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture

    Private Shared Function Conexion(ByVal Catalogo As String) As String
        Dim Puerto As String = Environment.GetEnvironmentVariable("MELTAVIA_SQL_PORT")
        If String.IsNullOrEmpty(Puerto) Then Puerto = "1433"
        Return "Data Source=127.0.0.1," & Puerto & ";Initial Catalog=" & Catalogo & ";User ID=sa;Password=sa;Workstation ID=RELOJ"
    End Function

    Private Shared Sub Ejecuta(ByVal Catalogo As String, ByVal Sentencia As String)
        Using Cn As New SqlConnection(Conexion(Catalogo)), Cmd As New SqlCommand(Sentencia, Cn)
            Cn.Open()
            Cmd.ExecuteNonQuery()
        End Using
    End Sub

    Private Shared Function Lee(ByVal Catalogo As String, ByVal Sentencia As String) As DataTable
        Dim Tabla As New DataTable
        Using Ad As New SqlDataAdapter(Sentencia, Conexion(Catalogo))
            Ad.Fill(Tabla)
        End Using
        Return Tabla
    End Function

    ''' <summary>
    ''' CONFIG with these tests' screens, the company
    ''' catalog RELOJ restored from the company template with a second user, and the state a
    ''' login into it as ADMIN leaves (its keyboard map loaded).
    ''' </summary>
    Public Sub New()
        Prepara_Config()
        If Not Preparado Then
            Ejecuta("master", "RESTORE DATABASE RELOJ FROM DISK = '" & Fichero_Programa("VACIA12.bak") & "' WITH REPLACE")
            Ejecuta("RELOJ", "INSERT INTO USU (CODUSU, PASUSU, INVUSU) VALUES ('1234', '1234', 'N')")
            IO.Directory.CreateDirectory(Carpeta)
            Preparado = True
        End If
        For Each Tabla As String In {"CLI", "CFGTAR", "CTS", "POB", "VCLI"}
            Ejecuta("RELOJ", "DELETE FROM " & Tabla)
        Next
        Ejecuta("RELOJ", "DELETE FROM PAR WHERE CODPAR = 'TECTAC'")
        Ejecuta("RELOJ", "DELETE FROM CFGSEM WHERE CODCFGSEM = 'CLIENTES'")
        Ejecuta("RELOJ", "INSERT INTO CLI (CODCLI, NOMCLI, POBCLI) VALUES (1, 'CLIENTE UNO', 'LUGO')")
        Ejecuta("RELOJ", "INSERT INTO CLI (CODCLI, NOMCLI, POBCLI) VALUES (2, 'CLIENTE DOS', 'SORIA')")
        ' The program runs in Spanish (start.sh: LANG=es_ES.UTF-8): dd/MM/yyyy dates.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("es-ES")
        SqlServer = True
        Config_Sql = True
        Glo_Catalogo = "RELOJ"
        Glo_Usu = "ADMIN"
        Glo_Path = Carpeta & "/"
        SqlDatos = Conexion("RELOJ")
        Datos.Conecta(SqlDatos)
        Config_ConnSql = ""
        WsofysPath = Carpeta
        Pantalla_Inicial = "PRINCIPAL"
        Ejecutando_Tarea = False
        Comm_Envio = ""
        Comm_Par5 = ""
        Num_Tareas = 0 : Ultima_Tarea = "" : Proxima_Tarea = "" : Minutos_Faltan_Tarea = 0
        Get_Par(True)
        Carga_Tareas()
        Carga_Teclado()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Ejecutando_Tarea = False
        Carga_Iconos(False)
        ' A screen's clock stops when the screen closes; these are only disposed.
        For Each Ventana As FR_MANT In Abiertas.OfType(Of FR_MANT)
            Dim Reloj As Timer = CType(GetType(FR_MANT).GetField("Reloj", Miembro).GetValue(Ventana), Timer)
            If Reloj IsNot Nothing Then Reloj.Stop()
        Next
        For Each Ventana As Form In Abiertas
            If Not Ventana.IsDisposed Then Ventana.Dispose()
        Next
        Threading.Thread.CurrentThread.CurrentCulture = Cultura
    End Sub

    ''' <summary>Opens a screen as the program does; the licence refused it, so it is left as a
    ''' licensed load leaves it (not unlicensed, loaded) and its first paint runs.</summary>
    Private Function Abre(ByVal Pantalla As String) As FR_MANT
        Dim Panta As FR_MANT = Abre_Form(Pantalla, False, False)
        Abiertas.Add(Panta)
        GetType(FR_MANT).GetField("Sin_Licencia", Miembro).SetValue(Panta, False)
        GetType(FR_MANT).GetField("Cargando", Miembro).SetValue(Panta, False)
        Application.DoEvents()
        Return Panta
    End Function

    Private Shared Function Llama(ByVal Panta As Object, ByVal Rutina As String, ByVal ParamArray Argumentos() As Object) As Object
        Return Panta.GetType().GetMethod(Rutina, Miembro).Invoke(Panta, Argumentos)
    End Function

    Private Shared Function Campo(Of T)(ByVal Panta As FR_MANT, ByVal Nombre As String) As T
        Return CType(GetType(FR_MANT).GetField(Nombre, Miembro).GetValue(Panta), T)
    End Function

    ''' <summary>A key pressed on the screen, with its modifiers.</summary>
    Private Shared Sub Tecla(ByVal Panta As FR_MANT, ByVal Teclas As Keys)
        Llama(Panta, "FR_MANT_KeyDown", Panta, New KeyEventArgs(Teclas))
    End Sub

    ''' <summary>A tick of the screen's clock.</summary>
    Private Shared Sub Tic(ByVal Panta As FR_MANT)
        Llama(Panta, "Reloj_Tick", Panta, EventArgs.Empty)
    End Sub

    ''' <summary>Presses a button of the screen as an action list does (BOT-), behind the licence
    ''' check that left it disabled.</summary>
    Private Shared Sub Pulsa(ByVal Panta As FR_MANT, ByVal Nombre As String)
        Panta.Boton(Nombre).Enabled = True
        Panta.Procesa_Acciones("(BOT-" & Nombre & ")")
    End Sub

    ''' <summary>The screen's status lines leave every button of the screen clear to be clicked.</summary>
    Private Shared Sub Botones_Libres(ByVal Panta As FR_MANT)
        Assert.Empty(Panta.Controls.OfType(Of Button).Where(Function(B) B.Bounds.IntersectsWith(Panta.Msg1.Bounds) OrElse B.Bounds.IntersectsWith(Panta.Msg2.Bounds)).Select(Function(B) B.Text))
    End Sub

    ''' <summary>
    ''' The keyboard map. FUN-CARGATECLA gives keys actions in the screen's own copy of the
    ''' login's map (Teclado); a key pressed alone or with Ctrl runs its own, and the login's map
    ''' and the other screens keep theirs.
    ''' </summary>
    <Fact>
    Public Sub Las_Teclas_Del_Mapa_Ejecutan_Su_Accion()
        Dim Panta As FR_MANT = Abre("M-CLI")
        Panta.Procesa_Funcion("(FUN-CARGATECLA=F3|(FUN-ASIGNACION=NOMCLI|TECLA F3)|CTR+F3|(FUN-ASIGNACION=POBCLI|CONTROL F3))")

        Tecla(Panta, Keys.F3)
        Assert.Equal("TECLA F3", Panta.TextoText("NOMCLI"))
        Assert.Equal("", Panta.TextoText("POBCLI"))
        Tecla(Panta, Keys.F3 Or Keys.Control)
        Assert.Equal("CONTROL F3", Panta.TextoText("POBCLI"))

        Assert.Equal("", Teclado.Columns("F3").Caption)
        Dim Otra As FR_MANT = Abre("U-PIST-CLU")
        Assert.Equal("", Campo(Of DataTable)(Otra, "Teclas").Columns("F3").Caption)
    End Sub

    ''' <summary>
    ''' The function keys press the screen's standard buttons: F7 starts adding a customer (Altas),
    ''' F6 cancels it; a button the licence left disabled takes no key.
    ''' </summary>
    <Fact>
    Public Sub Las_Teclas_De_Funcion_Pulsan_Los_Botones()
        Dim Panta As FR_MANT = Abre("M-CLI")
        Tecla(Panta, Keys.F7)
        Assert.False(Campo(Of Boolean)(Panta, "Es_Alta"))

        Panta.Boton("HER-ALT").Enabled = True
        Tecla(Panta, Keys.F7)
        Assert.True(Campo(Of Boolean)(Panta, "Es_Alta"))
        Assert.StartsWith("Clientes - Altas", Panta.Text)
        Panta.Boton("HER-CAN").Enabled = True
        Tecla(Panta, Keys.F6)
        Assert.False(Campo(Of Boolean)(Panta, "Es_Alta"))
    End Sub

    ''' <summary>
    ''' The touch keyboard (parameter TECTAC): a double click on a field opens TAC-TEC with the
    ''' field's text; its keys write there, and Intro takes the text to the field and presses Enter
    ''' on it. The user's start screen, the barcode clock-in screen, records the employee typed.
    ''' Closed with Salir, it leaves no registration: the next field focused goes on. A customer's
    ''' name being changed opens it without the column's padding, so F10 saves what was typed.
    ''' </summary>
    <Fact>
    Public Sub El_Teclado_Tactil_Escribe_En_El_Campo_Que_Lo_Abre()
        Ejecuta("RELOJ", "INSERT INTO PAR (USUPAR, CODPAR, VALPAR) VALUES ('XTODOS', 'TECTAC', 'S')")
        Get_Par(True)
        Pantalla_Inicial = "U-PIST-CLU"
        Dim Panta As FR_MANT = Abre(Pantalla_Inicial)
        Espera_Activa(Panta)
        Panta.Texto("EMPLEADO").Text = "12"
        Llama(Panta, "Text_GotFocus", Panta.Texto("EMPLEADO"), EventArgs.Empty)
        Llama(Panta, "Text_DoubleClick", Panta.Texto("EMPLEADO"), EventArgs.Empty)
        Assert.Equal("TAC-TEC", Forms(Glo_PantaTacTec).Nombre)
        Dim Tactil As FR_MANT = Forms(Glo_PantaTacTec).Panta
        Abiertas.Add(Tactil)
        Assert.Equal("12", Tactil.TextoText("TEXTO"))

        Pulsa(Tactil, "TEC3")
        Pulsa(Tactil, "TEC4")
        Pulsa(Tactil, "TECINTRO")

        Dim Fichajes As DataTable = Lee("RELOJ", "SELECT USUCTS, TXTCTS FROM CTS")
        Assert.Equal("1234", Trim(Fichajes.Rows.Cast(Of DataRow).Single()("USUCTS")))
        Assert.StartsWith("ENTRADA 1234", Fichajes.Rows(0)("TXTCTS"))

        Pulsa(Tactil, "HER-SAL")
        Llama(Panta, "Text_GotFocus", Panta.Texto("EMPLEADO"), EventArgs.Empty)
        Dim Clientes As FR_MANT = Abre("M-CLI")
        Espera_Activa(Clientes)
        Pulsa(Clientes, "HER-BUS")
        Clientes.Texto("CODCLI").Text = "1"
        Pulsa(Clientes, "HER-ACE")
        Pulsa(Clientes, "HER-MOD")
        Llama(Clientes, "Text_GotFocus", Clientes.Texto("NOMCLI"), EventArgs.Empty)
        Llama(Clientes, "Text_DoubleClick", Clientes.Texto("NOMCLI"), EventArgs.Empty)
        Tactil = Forms(Glo_PantaTacTec).Panta
        Abiertas.Add(Tactil)
        Assert.Equal("CLIENTE UNO", Tactil.TextoText("TEXTO"))
        Pulsa(Tactil, "TEC7")
        Pulsa(Tactil, "TECINTRO")
        Clientes.Boton("HER-GRA").Enabled = True
        Tecla(Clientes, Keys.F10)
        Assert.Equal("CLIENTE UNO7", Trim(Lee("RELOJ", "SELECT NOMCLI FROM CLI WHERE CODCLI = 1").Rows(0)(0)))
    End Sub

    ''' <summary>
    ''' Printing a customer. Ctrl+I (HER-IM1) prints the record on screen with report CLI_010:
    ''' its row goes to the company's LISTADOS folder; Ctrl+P (HER-IMP) prints what a search finds,
    ''' and FUN-IMPRIMELIS a report with the condition its actions build.
    ''' </summary>
    <Fact>
    Public Sub Imprime_La_Ficha_Y_Lo_Que_Se_Busca()
        Dim Listados As String = IO.Path.Combine(Carpeta, "LISTADOS")
        If IO.Directory.Exists(Listados) Then IO.Directory.Delete(Listados, True)
        Dim Panta As FR_MANT = Abre("M-CLI")
        Pulsa(Panta, "HER-BUS")
        Pulsa(Panta, "HER-ACE")
        Panta.Procesa_Acciones("(BOT-HER-ULT)")
        Assert.Equal("2", Panta.TextoText("CODCLI"))

        Panta.Boton("HER-IM1").Enabled = True
        Tecla(Panta, Keys.I Or Keys.Control)
        Dim Ficha As String = IO.Directory.GetFiles(Listados, "CLI_010_*.CSV").Single()
        Assert.Equal({"2;CLIENTE DOS;SORIA"}, Clientes(Ficha))

        Panta.Boton("HER-IMP").Enabled = True
        Tecla(Panta, Keys.P Or Keys.Control)
        Panta.Texto("POBCLI").Text = "LUGO"
        Pulsa(Panta, "HER-ACE")
        Dim Listado As String = IO.Directory.GetFiles(Listados, "CLI_*.CSV").Single(Function(F) Not F.Contains("_010_"))
        Assert.Equal({"1;CLIENTE UNO;LUGO"}, Clientes(Listado))

        Panta.Procesa_Funcion("(FUN-IMPRIMELIS=CLI_020.RPT|(FUN-CONSTRUYE-=S|CODCLI|2:9|N)|)")
        Assert.Equal({"2;CLIENTE DOS;SORIA"}, Clientes(IO.Directory.GetFiles(Listados, "CLI_020_*.CSV").Single()))
    End Sub

    ''' <summary>The code, name and town of each customer a report wrote.</summary>
    Private Shared Function Clientes(ByVal Fichero As String) As String()
        Dim Lineas As String() = IO.File.ReadAllLines(Fichero)
        Dim Cabecera As String() = Lineas(0).Split(";"c)
        Return Lineas.Skip(1).Select(Function(L) String.Join(";", {"CODCLI", "NOMCLI", "POBCLI"}.Select(Function(C) Trim(L.Split(";"c)(Array.IndexOf(Cabecera, C)))))).ToArray()
    End Function

    ''' <summary>A task of CFGTAR for the user, active, due now: every weekday of a range that holds
    ''' today, all day, every minute, last run yesterday.</summary>
    Private Shared Sub Tarea(ByVal Usuario As String, ByVal Nombre As String, ByVal Acciones As String, Optional ByVal Cambios As String = "")
        Ejecuta("RELOJ", "INSERT INTO CFGTAR (USUCFGTAR, NOMCFGTAR, ACCCFGTAR, SEMCFGTAR, FEICFGTAR, FEFCFGTAR, CONCFGTAR, DIACFGTAR, FULCFGTAR, HULCFGTAR, HINCFGTAR, HFICFGTAR, CADCFGTAR, ACTCFGTAR) " &
                         "VALUES ('" & Usuario & "', '" & Nombre & "', '" & Replace(Acciones, "'", "''") & "', 'T', '01/01/2000', '31/12/2099', 0, 0, '" & Format(Today.AddDays(-1), "dd/MM/yyyy") & "', 10, 0, 23.59, 1, 'S')")
        If Cambios <> "" Then Ejecuta("RELOJ", "UPDATE CFGTAR SET " & Cambios & " WHERE NOMCFGTAR = '" & Nombre & "'")
    End Sub

    ''' <summary>
    ''' A task user's start screen runs his due task on its clock's tick: the actions run with
    ''' FULCFGTAR replaced by the last day it ran, the task records today, the hour and one run
    ''' more, and the title shows the tasks done.
    ''' </summary>
    <Fact>
    Public Sub El_Reloj_Ejecuta_La_Tarea_Que_Toca()
        Tarea("TAREAS1", "APUNTA", "(FUN-INSTRUCSQL=INSERT INTO CTS (CODCTS, ACCCTS, TXTCTS) VALUES (1, 'TAREA', 'FULCFGTAR'))")
        Glo_Usu = "TAREAS1"
        Carga_Tareas()
        Dim Panta As FR_MANT = Abre("PRINCIPAL")
        Tic(Panta)

        Assert.Equal(CStr(Today.AddDays(-1)), Trim(Lee("RELOJ", "SELECT TXTCTS FROM CTS WHERE ACCCTS = 'TAREA'").Rows(0)(0)))
        Dim Fila As DataRow = Lee("RELOJ", "SELECT FULCFGTAR, HULCFGTAR, CONCFGTAR FROM CFGTAR").Rows(0)
        Assert.Equal(Today, CDate(Fila("FULCFGTAR")))
        Assert.Equal(1D, CDec(Fila("CONCFGTAR")))
        Assert.InRange(Segundos(Fila("HULCFGTAR")), Segundos(Now.Hour + Now.Minute / 100) - 60, Segundos(Now.Hour + Now.Minute / 100 + Now.Second / 10000) + 1)
        Assert.StartsWith("(RELOJ - TAREAS1) > Tareas 001   Última : APUNTA", Panta.Text)
    End Sub

    ''' <summary>
    ''' The scheduler's rules: a task waits outside its weekday, its date range, its hours and its
    ''' day of the month, while its cadence has not passed since today's run, and while another task
    ''' runs; one that says it was not done is not recorded as run.
    ''' </summary>
    <Theory>
    <InlineData("SEMCFGTAR = 'X'", False)>
    <InlineData("FEFCFGTAR = '01/01/2001'", False)>
    <InlineData("HINCFGTAR = 24.10, HFICFGTAR = 24.50", False)>
    <InlineData("DIACFGTAR = 32", False)>
    <InlineData("CADCFGTAR = 30, FULCFGTAR = GETDATE()", False)>
    <InlineData("", False)>
    <InlineData("ACCCFGTAR = '(FUN-INSTRUCSQL=INSERT INTO CTS (CODCTS, ACCCTS) VALUES (1, ''TAREA''))(FUN-ASIGNACION=!O-PAR5|TAREA NO REALIZADA)'", True)>
    Public Sub La_Tarea_Espera_Si_No_Le_Toca(ByVal Cambios As String, ByVal Corre As Boolean)
        If Cambios.StartsWith("SEMCFGTAR") Then Cambios = "SEMCFGTAR = '" & Mid("LMXJVSD", Weekday(Today.AddDays(1), FirstDayOfWeek.Monday), 1) & "'"
        If Cambios.StartsWith("HINCFGTAR") Then Cambios = "HINCFGTAR = " & (Now.Hour + 1) & ".10, HFICFGTAR = " & (Now.Hour + 1) & ".50"
        If Cambios.StartsWith("DIACFGTAR") Then Cambios = "DIACFGTAR = " & Today.AddDays(1).Day
        If Cambios.StartsWith("CADCFGTAR") Then Cambios = "CADCFGTAR = 30, FULCFGTAR = '" & Format(Today, "dd/MM/yyyy") & "', HULCFGTAR = " & Str(Now.Hour + Now.Minute / 100)
        Tarea("ADMIN", "APUNTA", "(FUN-INSTRUCSQL=INSERT INTO CTS (CODCTS, ACCCTS) VALUES (1, 'TAREA'))", Cambios)
        Carga_Tareas()
        Dim Panta As FR_MANT = Abre("PRINCIPAL")
        Ejecutando_Tarea = (Cambios = "")
        Comm_Par5 = ""
        Tic(Panta)
        Ejecutando_Tarea = False

        Assert.Equal(If(Corre, 1, 0), Lee("RELOJ", "SELECT * FROM CTS WHERE ACCCTS = 'TAREA'").Rows.Count)
        Assert.Equal(0D, CDec(Lee("RELOJ", "SELECT CONCFGTAR FROM CFGTAR").Rows(0)(0)))
    End Sub

    ''' <summary>
    ''' The touch clock-in screen: each tick records the employee typed (an ENTRADA, then a
    ''' SALIDA), refuses one USU lacks, and counts down; at zero the screen leaves.
    ''' </summary>
    <Fact>
    Public Sub La_Pantalla_De_Fichar_Ficha_Y_Se_Cierra()
        Dim Panta As FR_MANT = Abre("U-TAC-CLU")
        Panta.Texto("CONTADOR").Text = "4"
        Panta.Texto("EMPLEADO").Text = "1234"
        Tic(Panta)
        Assert.Equal("", Panta.TextoText("EMPLEADO"))
        Assert.StartsWith("ENTRADA 1234", Panta.TextoText("ULTIMO"))
        Panta.Texto("EMPLEADO").Text = "1234"
        Tic(Panta)
        Assert.StartsWith("SALIDA 1234", Panta.TextoText("ULTIMO"))
        Assert.Equal({"ENTRADA", "SALIDA"}, Lee("RELOJ", "SELECT TXTCTS FROM CTS WHERE ACCCTS = 'FICHAJE' AND USUCTS = '1234' ORDER BY CODCTS").Rows.Cast(Of DataRow).Select(Function(F) Split(CStr(F(0)))(0)))

        Panta.Texto("EMPLEADO").Text = "NADIE"
        Tic(Panta)
        Assert.Equal("Empleado NADIE desconocido", Panta.TextoText("ULTIMO"))
        Assert.Equal("1", Panta.TextoText("CONTADOR"))
        Tic(Panta)
        Assert.True(Panta.IsDisposed)
        Assert.Equal(2, Lee("RELOJ", "SELECT * FROM CTS").Rows.Count)
    End Sub

    ''' <summary>
    ''' The barcode clock-in screen's clock shows the time, hides the buttons that change it, and
    ''' reads again the day's clock-ins its list shows (FUN-FICHAR-VER).
    ''' </summary>
    <Fact>
    Public Sub La_Pantalla_Del_Lector_Muestra_Los_Fichajes_Del_Dia()
        Ejecuta("RELOJ", "INSERT INTO CTS (CODCTS, ACCCTS, USUCTS, HORCTS, TXTCTS) VALUES (1, 'FICHAJE', '1234', '" & Format(Today, "dd/MM/yyyy") & " 08:00:00', 'ENTRADA')")
        Ejecuta("RELOJ", "INSERT INTO CTS (CODCTS, ACCCTS, USUCTS, HORCTS, TXTCTS) VALUES (2, 'FICHAJE', '1234', '" & Format(Today.AddDays(-1), "dd/MM/yyyy") & " 08:00:00', 'ENTRADA')")
        Ejecuta("RELOJ", "INSERT INTO CTS (CODCTS, ACCCTS, USUCTS, HORCTS, TXTCTS) VALUES (3, 'TIEMPOS', '1234', '" & Format(Today, "dd/MM/yyyy") & " 08:00:00', 'ENTRADA')")
        Dim Panta As FR_MANT = Abre("U-PIST-CLU")
        Tic(Panta)

        Assert.Equal(Format(Today, "dd/MM/yyyy"), Panta.TextoText("FECHA"))
        Assert.True(Panta.Texto("HORA").ReadOnly)
        Assert.False(Panta.Boton("HORAMAS").Visible)
        Dim Lista As DataSet = Campo(Of DataSet())(Panta, "GridDs")(CInt(Campo(Of Collection)(Panta, "Gi")("CTS")))
        Assert.Equal({Format(Today, "dd/MM/yyyy") & " 08:00:00"}, Lista.Tables(0).Rows.Cast(Of DataRow).Select(Function(F) Trim(F("HORCTS"))))
    End Sub

    ''' <summary>
    ''' The task monitor's clock shows the tasks and what the clock did last, and runs none.
    ''' </summary>
    <Fact>
    Public Sub El_Monitor_De_Tareas_Muestra_Y_No_Ejecuta()
        Tarea("ADMIN", "APUNTA", "(FUN-INSTRUCSQL=INSERT INTO CTS (CODCTS, ACCCTS) VALUES (1, 'TAREA'))")
        Carga_Tareas()
        Ultima_Tarea = "OTRA" : Ultima_Fecha_Tarea = Today : Ultima_Hora_Tarea = 9.05 : Num_Tareas = 3
        Dim Panta As FR_MANT = Abre("U-M_TAREAS")
        Botones_Libres(Panta)
        Tic(Panta)

        Assert.Equal(0, Lee("RELOJ", "SELECT * FROM CTS").Rows.Count)
        Assert.Equal("OTRA   " & Format(Today, "dd/MM/yyyy") & " - 09:05   (003)", Panta.TextoText("ULTIMA"))
        Dim Lista As DataSet = Campo(Of DataSet())(Panta, "GridDs")(CInt(Campo(Of Collection)(Panta, "Gi")("CFGTAR")))
        Assert.Equal("APUNTA", Trim(Lista.Tables(0).Rows(0)("NOMCFGTAR")))
    End Sub

    ''' <summary>
    ''' The calendar. A screen asks U-CAL for a date (FUN-PREP-ENVIO, FUN-ABRE-PANTA); the date
    ''' picked goes to FECHA, a double click sends it, and the asking screen's field receives it
    ''' when it is active again, as the calendar leaves.
    ''' </summary>
    <Fact>
    Public Sub El_Calendario_Devuelve_La_Fecha_Elegida()
        Dim Mensajes As FR_MANT = Abre("M-POB")
        Botones_Libres(Mensajes)
        Using Usuario As New Contestador
            Mensajes.Procesa_Acciones("(FUN-PREP-ENVIO=M-POB|U-CAL|0|FEEPOB|FECHA)(FUN-ABRE-PANTA=U-CAL)")
        End Using
        Dim Calendario As FR_MANT = Forms(IForm("U-CAL")).Panta
        Abiertas.Add(Calendario)
        Espera_Activa(Calendario)
        ' The licence check dropped the request when U-CAL loaded: it stands again behind it.
        Comm_Envio = "M-POB|U-CAL|0|FEEPOB|FECHA"
        GetType(FR_MANT).GetField("Sin_Licencia", Miembro).SetValue(Calendario, False)
        GetType(FR_MANT).GetField("Cargando", Miembro).SetValue(Calendario, False)
        Calendario.Refresh()
        Dim Mes As MonthCalendar = Campo(Of MonthCalendar)(Calendario, "Cal")
        Assert.Same(Calendario, Mes.Parent)

        Mes.SetDate(New Date(2024, 1, 15))
        Assert.Equal("15/01/2024", Calendario.TextoText("FECHA"))
        Calendario.Boton("HER-ENV").Enabled = True
        Llama(Calendario, "Calendario_MouseDown", Mes, New MouseEventArgs(MouseButtons.Left, 1, 10, 10, 0))
        Llama(Calendario, "Calendario_MouseDown", Mes, New MouseEventArgs(MouseButtons.Left, 1, 10, 10, 0))
        Espera_Activa(Mensajes)
        Assert.Equal("15/01/2024", Mensajes.TextoText("FEEPOB"))
        Assert.Equal("", Comm_Envio)
    End Sub

    ''' <summary>
    ''' The start screen's traffic lights: each SEMnn button whose parameter names a CFGSEM row
    ''' shows its text, tooltip and actions and the light its query's value falls in (green below
    ''' AMACFGSEM, amber up to ROJCFGSEM, red from there); one without a parameter is hidden.
    ''' </summary>
    <Theory>
    <InlineData(3, 5, "ver")>
    <InlineData(2, 5, "ama")>
    <InlineData(1, 2, "roj")>
    Public Sub Los_Semaforos_Muestran_Su_Luz(ByVal Ambar As Integer, ByVal Rojo As Integer, ByVal Luz As String)
        Ejecuta("RELOJ", "UPDATE PAR SET VALPAR = 'CLIENTES' WHERE CODPAR = 'SEM01'")
        Ejecuta("RELOJ", "UPDATE PAR SET VALPAR = '' WHERE CODPAR = 'SEM02'")
        Ejecuta("RELOJ", "INSERT INTO CFGSEM (CODCFGSEM, DESCFGSEM, CONCFGSEM, AMACFGSEM, ROJCFGSEM, ACCCFGSEM, MENCFGSEM) VALUES " &
                         "('CLIENTES', 'Clientes de alta', 'SELECT COUNT(*) FROM CLI', " & Ambar & ", " & Rojo & ", '(FUN-ABRE-PANTA=M-CLI)', 'Clientes')")
        Get_Par(True)
        Dim Panta As FR_MANT = Abre("PRINCIPAL")
        Dim Colores As New Dictionary(Of String, Drawing.Color) From {{"ver", Drawing.Color.Green}, {"ama", Drawing.Color.Orange}, {"roj", Drawing.Color.Red}}
        Llama(Panta, "Actualiza_Semaforos")

        Dim Semaforo As MiButton = Panta.Boton("SEM01")
        Assert.True(Semaforo.Visible)
        Assert.Equal("Clientes", Trim(Semaforo.Text))
        Assert.Equal("(FUN-ABRE-PANTA=M-CLI)", Semaforo.Acc)
        Assert.Equal(Colores(Luz).ToArgb, CType(Semaforo.Image, Drawing.Bitmap).GetPixel(0, 0).ToArgb)
        Assert.False(Panta.Boton("SEM02").Visible)
    End Sub

    ''' <summary>
    ''' The touch till TPV-TAC of a company restored from the template (its layout and price
    ''' settings), here OKAYCON, whose articles C03, C05, C06 and C07 take the pictures BpcBot02 to
    ''' BpcBot05 that the program ships. Its load lays a tile for each family, user (one without a
    ''' name too) and article; the
    ''' family's tile is seen on screen, and touched shows its articles on their pictures (not those
    ''' of the other family); the user's tile picks the employee, and a touch on an article makes
    ''' the first line of a new ticket of that employee at the till's price, which the ticket's list
    ''' shows. No touch names a field or button the screen lacks.
    ''' </summary>
    <Fact>
    Public Sub La_Caja_Tactil_Vende_Los_Articulos_De_La_Familia_Tocada()
        Ejecuta("master", "RESTORE DATABASE OKAYCON FROM DISK = '" & Fichero_Programa("VACIA12.bak") & "' WITH REPLACE")
        For Each Dibujo As String In IO.Directory.GetFiles(IO.Path.GetDirectoryName(Fichero_Programa("VACIA12.bak")), "BpcBot*.png")
            IO.File.Copy(Dibujo, IO.Path.Combine(Carpeta, IO.Path.GetFileName(Dibujo)), True)
        Next
        Ejecuta("OKAYCON", "INSERT INTO FAM (CODFAM, NOMFAM) VALUES (7, 'CAFETERIA')")
        For Each Articulo As String In {"A0101", "C0301", "C0501", "C0601", "C0701"}
            Ejecuta("OKAYCON", "INSERT INTO ART (CODART, DESART, FAMART, PV1ART, KOUART) VALUES ('" & Articulo & "', 'ARTICULO " & Articulo & "', 7, 1.5, 'U')")
        Next
        Ejecuta("OKAYCON", "INSERT INTO ART (CODART, DESART, FAMART, PV1ART, KOUART) VALUES ('B0101', 'BARRA', 1, 0.9, 'U')")
        Ejecuta("OKAYCON", "INSERT INTO USU (CODUSU, PASUSU, INVUSU) VALUES ('CAJA2', 'CAJA2', 'N')")
        Glo_Catalogo = "OKAYCON"
        SqlDatos = Conexion("OKAYCON")
        Datos.Conecta(SqlDatos)
        Get_Par(True)
        Dim Panta As FR_MANT = Abre("TPV-TAC")
        ' The rest of the load, which the licence check ended: the fields' defaults and the tiles.
        Llama(Panta, "Scr_Init", True, False)
        Llama(Panta, "TpvTac_Inicio")
        Espera_Activa(Panta)
        Dim Teselas = Campo(Of TabControl)(Panta, "Tab").TabPages(0).Controls.OfType(Of PictureBox)()
        Dim Familia As PictureBox = Teselas.Single(Function(P) P.Name = "FAM02")
        Dim Punto As Drawing.Point = Familia.PointToScreen(New Drawing.Point(Familia.Width - 10, Familia.Height - 10))
        Using Pantallazo As New Drawing.Bitmap(1, 1), Lienzo As Drawing.Graphics = Drawing.Graphics.FromImage(Pantallazo)
            Lienzo.CopyFromScreen(Punto, Drawing.Point.Empty, Pantallazo.Size)
            Assert.Equal(Drawing.Color.White.ToArgb, Pantallazo.GetPixel(0, 0).ToArgb)
        End Using

        Using Usuario As New Contestador()
            Llama(Panta, "Boton_Click", Panta.Boton("USU01"), EventArgs.Empty)
            Llama(Panta, "PictureBox_Click", Familia, EventArgs.Empty)
            Dim Articulos = Teselas.Where(Function(P) P.Name.StartsWith("ART0000007")).ToList()
            Assert.Equal(5, Articulos.Count)
            Assert.All(Articulos, Sub(P) Assert.True(P.Visible AndAlso P.Image IsNot Nothing))
            Assert.False(Teselas.Single(Function(P) P.Name.StartsWith("ART0000001")).Visible)
            Llama(Panta, "PictureBox_Click", Articulos(0), EventArgs.Empty)
            Assert.Empty(Usuario.Avisos)
        End Using
        Dim Ticket As DataRow = Lee("OKAYCON", "SELECT NUMCAC, EMPCAC FROM CAC WHERE DOCCAC = 'TIC'").Rows.Cast(Of DataRow).Single()
        Assert.Equal("ADMIN", Trim(Ticket("EMPCAC")))
        Dim Linea As DataRow = Lee("OKAYCON", "SELECT CODDAC, PREDAC FROM DAC WHERE CDCDAC = " & Ticket("NUMCAC")).Rows.Cast(Of DataRow).Single()
        Assert.Equal("A0101", Trim(Linea("CODDAC")))
        Assert.Equal(1.5, CDbl(Linea("PREDAC")))
        Assert.Equal(CInt(Ticket("NUMCAC")), CInt(Panta.TextoText("NUMCAC")))
        Assert.Equal(1, Campo(Of DataSet())(Panta, "GridDs")(Panta.Gi("DAC")).Tables(0).Rows.Count)
    End Sub

    ''' <summary>
    ''' A screen copied from the configuration screen U-CFG, which U-CONFIG opens in design
    ''' mode (its button runs FUN-COPIARPANT): after the warning, the source and target screens and
    ''' tables and one more change are asked for; the target gets every row of the source with the names changed, and opens with them.
    ''' Copying over a screen that exists asks first; "No" leaves it as it was.
    ''' </summary>
    <Fact>
    Public Sub Copia_Una_Pantalla_Con_Otros_Nombres()
        Ejecuta("CONFIG", "DELETE FROM FRM WHERE NOMFRM = 'U-PIST-CL2'")
        Glo_Diseño = True
        Pulsa(Abre("U-CONFIG"), "CFG")
        Glo_Diseño = False
        Dim Panta As FR_MANT = Forms(IForm("U-CFG")).Panta
        Abiertas.Add(Panta)
        Using Usuario As New Contestador("U-PIST-CLU", "EMPLEADO", "U-PIST-CL2", "OPERARIO", "Fichaje", "Marcaje")
            Pulsa(Panta, "COPIARPANT")
            Assert.Equal(2, Usuario.Avisos.Count)
        End Using

        Assert.Equal("Marcaje con lector", Lee("CONFIG", "SELECT TITFRM FROM FRM WHERE NOMFRM = 'U-PIST-CL2'").Rows(0)(0))
        Assert.Equal("(FUN-FICHAR-CLU=)(FUN-FICHAR-VER=)", Lee("CONFIG", "SELECT ACDTXT FROM TXT WHERE FRMTXT = 'U-PIST-CL2' AND NOMTXT = 'OPERARIO'").Rows(0)(0))
        For Each Tabla As String In {"TXT", "LBL", "BOT", "LIS"}
            Assert.Equal(Lee("CONFIG", "SELECT COUNT(*) FROM " & Tabla & " WHERE FRM" & Tabla & " = 'U-PIST-CLU'").Rows(0)(0), Lee("CONFIG", "SELECT COUNT(*) FROM " & Tabla & " WHERE FRM" & Tabla & " = 'U-PIST-CL2'").Rows(0)(0))
        Next
        Dim Copia As FR_MANT = Abre("U-PIST-CL2")
        Assert.True(Copia.Existe_Texto("OPERARIO"))
        Assert.False(Copia.Existe_Texto("EMPLEADO"))

        Ejecuta("CONFIG", "UPDATE FRM SET TITFRM = 'Mía' WHERE NOMFRM = 'U-PIST-CL2'")
        Using Usuario As New Contestador("U-PIST-CLU", "EMPLEADO", "U-PIST-CL2", "OPERARIO") With {.Respuesta = DialogResult.No}
            Panta.Procesa_Funcion("(FUN-COPIARPANT=)")
            Assert.Contains(Usuario.Avisos, Function(M) M.Contains("ya existe"))
        End Using
        Assert.Equal("Mía", Lee("CONFIG", "SELECT TITFRM FROM FRM WHERE NOMFRM = 'U-PIST-CL2'").Rows(0)(0))
    End Sub

    ''' <summary>
    ''' Design mode's catalogue of the action language (Carga_Funciones, loaded at login when
    ''' Glo_Diseño): a row per function, its name from the first example and its parameter count
    ''' (0 for none and for a list ending in "..."; a nested action counts as one); loading it again
    ''' starts it afresh.
    ''' </summary>
    <Fact>
    Public Sub El_Catalogo_De_Funciones_Cuenta_Sus_Parametros()
        Using Inicio As New FR_INICIO
            Llama(Inicio, "Carga_Funciones")
            Llama(Inicio, "Carga_Funciones")
        End Using
        Dim Parametros = Function(Nombre As String) CInt(Funciones.Select("FUNCION = '" & Nombre & "'").Single()("NPARAM"))

        Assert.Equal(0, Parametros("FUN-NO-SIGUIEN="))
        Assert.Equal(0, Parametros("FUN-CALCOPERAC="))
        Assert.Equal(1, Parametros("FUN-ENFOCA-TXT="))
        Assert.Equal(2, Parametros("FUN-ENABLE-TXT="))
        Assert.Equal("(FUN-IMPRIMELIS=CRC_010*|REGACT|ALBARANES)", Funciones.Select("FUNCION = 'FUN-IMPRIMELIS='").Single()("EJEM3"))
    End Sub

    ''' <summary>
    ''' The customers' visit calendar (M-CLI-OFTA): its buttons clear of the status lines and its days
    ''' drawn on screen; a day picked reads again the month's days with visits and that day's visits;
    ''' a visit line being added takes the day, Enter on its hour saves it with the next line number,
    ''' and the day then lists it; the customer's name (CHAR(50)) saves untruncated.
    ''' </summary>
    <Fact>
    Public Sub El_Calendario_De_Visitas_Muestra_El_Dia_Elegido()
        For Each Visita As String In {"1, 1, '15/01/2024', 9.3", "2, 1, '15/01/2024', 11", "1, 2, '20/01/2024', 10", "2, 2, '03/02/2024', 10"}
            Ejecuta("RELOJ", "INSERT INTO VCLI (CLIVCLI, LINVCLI, FECVCLI, HORVCLI, ASIVCLI, ARTVCLI, CANVCLI, DT1VCLI, IMPVCLI, TOTVCLI) VALUES (" & Visita & ", 'N', '', 0, 0, 0, 0)")
        Next
        Dim Panta As FR_MANT = Abre("M-CLI-OFTA")
        Botones_Libres(Panta)
        Using Usuario As New Contestador
            Pulsa(Panta, "HER-BUS")
            Pulsa(Panta, "HER-ACE")
            Pulsa(Panta, "HER-MOD")
            Pulsa(Panta, "HER-GRA")
            Assert.DoesNotContain(Usuario.Avisos, Function(A) A.Contains("truncado"))
        End Using
        Dim Mes As MonthCalendar = Campo(Of MonthCalendar)(Panta, "Cal")
        Panta.Show()
        Campo(Of TabControl)(Panta, "Tab").SelectedIndex = 12
        Espera_Activa(Panta)
        Mes.Refresh()
        Using Dias As New Drawing.Bitmap(Mes.Width, Mes.Height \ 2), G As Drawing.Graphics = Drawing.Graphics.FromImage(Dias)
            G.CopyFromScreen(Mes.PointToScreen(New Drawing.Point(0, Mes.Height \ 3)), Drawing.Point.Empty, Dias.Size)
            Assert.True(Enumerable.Range(0, Dias.Width * Dias.Height).Any(Function(I) Dias.GetPixel(I Mod Dias.Width, I \ Dias.Width).GetBrightness() < 0.3), "the calendar's days are not drawn")
        End Using
        Dim Lista = Function(Nombre As String) Campo(Of DataSet())(Panta, "GridDs")(CInt(Campo(Of Collection)(Panta, "Gi")(Nombre))).Tables(0)
        Dim Del_Dia = Function() Lista("VCLITOT").Rows.Cast(Of DataRow).Select(Function(F) Str(CDbl(F("HORVCLI"))).Trim & " " & Trim(F("NOMCLI")))

        Mes.SetDate(New Date(2024, 1, 15))
        Assert.Equal({"15/01/2024 2", "20/01/2024 1"}, Lista("CAL").Rows.Cast(Of DataRow).Select(Function(F) Format(F("FECCAL"), "dd/MM/yyyy") & " " & F("TOTVIS")))
        Assert.Equal({"9.3 CLIENTE UNO", "11 CLIENTE DOS"}, Del_Dia())

        Panta.Boton("HER-GRA").Enabled = True
        Panta.Procesa_Funcion("(FUN-AÑADELINEA=VCLI)")
        Mes.SetDate(New Date(2024, 2, 3))
        Assert.Equal("03/02/2024", Panta.TextoText("FECVCLI"))
        Assert.Equal({"10 CLIENTE DOS"}, Del_Dia())
        Panta.Texto("HORVCLI").Text = "12"
        Llama(Panta, "GridText_KeyDown", Panta.Texto("HORVCLI"), New KeyEventArgs(Keys.Enter))
        Assert.Equal("3 03/02/2024 12", String.Join(" ", Lee("RELOJ", "SELECT LINVCLI, FECVCLI, HORVCLI FROM VCLI WHERE CLIVCLI = 1 AND LINVCLI > 2").Rows(0).ItemArray.Select(Function(V) If(TypeOf V Is Date, Format(V, "dd/MM/yyyy"), CDbl(V).ToString()))))
        Mes.SetDate(New Date(2024, 2, 4))
        Mes.SetDate(New Date(2024, 2, 3))
        Assert.Equal({"10 CLIENTE DOS", "12 CLIENTE UNO"}, Del_Dia())
    End Sub

End Class
