Imports System.Data.SqlClient
Imports System.Reflection

''' <summary>
''' The action language on the test screen U-PRU-ACC (tests/Meltavia.Tests/Datos/CONFIG.ACCIONES.SQL): its
''' buttons run through Procesa_Acciones as the program presses them. The licence server refuses
''' every screen, so the tests begin behind the check: they enable the button they press. The
''' company catalog ACCIONES holds the customers CLI; the stand-in is on 127.0.0.1, port
''' MELTAVIA_SQL_PORT (1433 when unset).
''' </summary>
Public Class AccionesTests
    Implements IDisposable

    Private Const Miembro As BindingFlags = BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public
    Private Shared Preparado As Boolean
    ''' <summary>An exception a screen's event raised (Mono would show it in a dialog of its own).</summary>
    Private Shared Fallo As Exception
    Private Shared ReadOnly Carpeta As String = IO.Path.Combine(IO.Path.GetTempPath(), "AccionesTests")
    Private ReadOnly Abiertas As New List(Of Form)

    Private Shared Function Lee(ByVal Sentencia As String) As DataTable
        Dim Tabla As New DataTable
        Using Ad As New SqlDataAdapter(Sentencia, Conexion("ACCIONES"))
            Ad.Fill(Tabla)
        End Using
        Return Tabla
    End Function

    ''' <summary>
    ''' CONFIG with the test screen, the company
    ''' catalog ACCIONES with two customers, and the state a login into it as ADMIN leaves.
    ''' </summary>
    Public Sub New()
        Prepara_Config()
        If Not Preparado Then
            Ejecuta("master", "CREATE DATABASE ACCIONES")
            Ejecuta("ACCIONES", "CREATE TABLE USU (CODUSU VARCHAR(10) PRIMARY KEY, PASUSU VARCHAR(20), INVUSU CHAR(1))")
            Ejecuta("ACCIONES", "CREATE TABLE PAR (USUPAR VARCHAR(10), CODPAR VARCHAR(10), VALPAR VARCHAR(100))")
            Ejecuta("ACCIONES", "CREATE TABLE CFGPRE (USUCFGPRE CHAR(8), CLACFGPRE CHAR(35), VALCFGPRE VARCHAR(4000))")
            Ejecuta("ACCIONES", "CREATE TABLE CLI (CODCLI INT PRIMARY KEY, NOMCLI VARCHAR(40), POBCLI VARCHAR(30), TELCLI VARCHAR(15))")
            Ejecuta("ACCIONES", "INSERT INTO USU (CODUSU, PASUSU, INVUSU) VALUES ('ADMIN', 'ADMIN', 'N')")
            IO.Directory.CreateDirectory(Carpeta)
            AddHandler Application.ThreadException, Sub(s, e) Fallo = e.Exception
            Preparado = True
        End If
        Ejecuta("ACCIONES", "DELETE FROM CLI")
        Ejecuta("ACCIONES", "INSERT INTO CLI (CODCLI, NOMCLI, POBCLI) VALUES (1, 'CLIENTE UNO', 'LUGO')")
        Ejecuta("ACCIONES", "INSERT INTO CLI (CODCLI, NOMCLI, POBCLI) VALUES (2, 'CLIENTE DOS', 'SORIA')")
        SqlServer = True
        Config_Sql = True
        Glo_Catalogo = "ACCIONES"
        Glo_Usu = "ADMIN"
        SqlDatos = Conexion("ACCIONES")
        Datos.Conecta(SqlDatos)
        Config_ConnSql = ""
        WsofysPath = Carpeta
        Ejecutando_Tarea = False
        Depura_Fic = False
        Comm_Envio = ""
        If Teclado Is Nothing Then Teclado = New DataTable
        Fallo = Nothing
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Assert.Null(Fallo)
        Ejecutando_Tarea = False
        Depura_Fic = False
        For Each Ventana As Form In Abiertas
            If Not Ventana.IsDisposed Then Ventana.Dispose()
        Next
    End Sub

    Private Function Abre(ByVal Pantalla As String) As FR_MANT
        Dim Panta As FR_MANT = Abre_Form(Pantalla, False, False)
        Abiertas.Add(Panta)
        Application.DoEvents()
        Return Panta
    End Function

    ''' <summary>Presses a button of the screen as an action list does (BOT-), behind the licence
    ''' check that left it disabled.</summary>
    Private Shared Sub Pulsa(ByVal Panta As FR_MANT, ByVal Nombre As String)
        Panta.Boton(Nombre).Enabled = True
        Panta.Procesa_Acciones("(BOT-" & Nombre & ")")
    End Sub

    ''' <summary>A screen the licence check refused left as a licensed load leaves it: not marked
    ''' unlicensed, and loaded (its load ended early, while still loading).</summary>
    Private Shared Sub Tras_La_Licencia(ByVal Panta As FR_MANT)
        GetType(FR_MANT).GetField("Sin_Licencia", Miembro).SetValue(Panta, False)
        GetType(FR_MANT).GetField("Cargando", Miembro).SetValue(Panta, False)
    End Sub

    Private Shared Sub Pon(ByVal Panta As FR_MANT, ByVal ParamArray Pares() As String)
        For I As Integer = 0 To Pares.Length - 1 Step 2
            Panta.Texto(Pares(I)).Text = Pares(I + 1)
        Next
    End Sub

    ''' <summary>
    ''' Assignment and calculation: the CALCULOS button fills a blank name and a zero code
    ''' (ASIGNACIO1/2), works out 7*3+1, the NIF letter, the account with its zeros, a date plus 30
    ''' days, a replacement, and a concatenation of year, rounded 10% rise, maximum, date check and
    ''' current year.
    ''' </summary>
    <Fact>
    Public Sub El_Boton_De_Calculos_Asigna_Y_Calcula()
        Dim Panta As FR_MANT = Abre("U-PRU-ACC")
        Pon(Panta, "CODIGO", "", "NOMBRE", "", "FECHA", "15/01/2024", "NIF", "12345678", "CUENTA", "43.5")

        Pulsa(Panta, "CALCULOS")

        Assert.Equal("SIN NOMBRE", Panta.TextoText("NOMBRE"))
        Assert.Equal(7.0, Valor(Panta.TextoText("CODIGO")))
        Assert.Equal(22.0, Valor(Panta.TextoText("TOTAL")))
        Assert.Equal("12345678Z", Panta.TextoText("NIF"))
        Assert.Equal("4300000005", Panta.TextoText("CUENTA"))
        Assert.Equal("14/02/2024", Panta.TextoText("FECHA"))
        Assert.Equal("SIN_NOMBRE", Panta.TextoText("DATO"))
        Dim Partes() As String = Split(Panta.TextoText("RESULTADO"), "/")
        Assert.Equal(5, Partes.Length)
        Assert.Equal("2024", Partes(0))
        Assert.Equal(24.2, Valor(Partes(1)))
        Assert.Equal(100.0, Valor(Partes(2)))
        Assert.Equal("SI", Partes(3))
        Assert.Equal(CStr(Date.Today.Year), Partes(4))
        Assert.Equal("Cálculos hechos", Panta.LabelText("ESTADO"))
    End Sub

    ''' <summary>
    ''' Branches: CONDVALORS runs its then or its else part by the field's value; CONDVALORO takes
    ''' any of its conditions; a condition may ask a function for its value; BOT- handed to
    ''' Procesa_Funcion presses the button (EJECUTABOT); COND-ALTAS runs
    ''' its second part outside adding; CONDIC-TAB its first part on the first tab.
    ''' </summary>
    <Fact>
    Public Sub Las_Condiciones_Eligen_Su_Rama()
        Dim Panta As FR_MANT = Abre("U-PRU-ACC")

        Pon(Panta, "CODIGO", "15")
        Pulsa(Panta, "CONDICION")
        Assert.Equal("MAYOR", Panta.TextoText("RESULTADO"))
        Assert.Equal("PRIMERA", Panta.TextoText("DATO"))

        Pon(Panta, "CODIGO", "5")
        Pulsa(Panta, "CONDICION")
        Assert.Equal("MENOR", Panta.TextoText("RESULTADO"))

        Panta.Procesa_Acciones("(FUN-CONDVALORO=(@CODIGO|=|9)(@CODIGO|<|6)|(FUN-ASIGNACION=DATO|ALGUNA)|(FUN-ASIGNACION=DATO|NINGUNA))")
        Assert.Equal("ALGUNA", Panta.TextoText("DATO"))
        Panta.Procesa_Acciones("(FUN-CONDVALORS=(@CODIGO|=|5)(@NOMBRE|=|NADIE)|(FUN-ASIGNACION=DATO|LAS DOS)|(FUN-ASIGNACION=DATO|NO TODAS))")
        Assert.Equal("NO TODAS", Panta.TextoText("DATO"))

        Panta.Procesa_Acciones("(FUN-CONDVALORS=((FUN-SELECCIONA=SELECT COUNT(*) FROM CLI)|=|2)|(FUN-ASIGNACION=NOMBRE|DOS CLIENTES)|)")
        Assert.Equal("DOS CLIENTES", Panta.TextoText("NOMBRE"))

        Pon(Panta, "CODIGO", "20")
        Panta.Procesa_Funcion("BOT-CONDICION")
        Assert.Equal("MAYOR", Panta.TextoText("RESULTADO"))

        Panta.Procesa_Acciones("(FUN-COND-ALTAS=(FUN-ASIGNACION=DATO|ALTA)|(FUN-ASIGNACION=DATO|CONSULTA))")
        Assert.Equal("CONSULTA", Panta.TextoText("DATO"))
    End Sub

    ''' <summary>
    ''' MENSAJE-SN and MENSAJE-NS ask with the field put in the question and run the actions of the
    ''' answer given; a task, which nobody answers, takes the answer each proposes (No, Yes)
    ''' without asking.
    ''' </summary>
    <Fact>
    Public Sub Las_Preguntas_Siguen_La_Respuesta()
        Dim Panta As FR_MANT = Abre("U-PRU-ACC")
        Pon(Panta, "NOMBRE", "ANA")

        Using Quien As New Contestador(DialogResult.Yes, DialogResult.No)
            Pulsa(Panta, "PREGUNTA")
            Assert.Equal(2, Quien.Avisos.Count)
            Assert.Contains("¿Seguir con ANA?", Quien.Avisos(0))
        End Using
        Assert.Equal("SI", Panta.TextoText("RESULTADO"))
        Assert.Equal("NO", Panta.TextoText("DATO"))

        Ejecutando_Tarea = True
        Using Quien As New Contestador()
            Pulsa(Panta, "PREGUNTA")
            Assert.Empty(Quien.Avisos)
        End Using
        Assert.Equal("NO", Panta.TextoText("RESULTADO"))
        Assert.Equal("SI", Panta.TextoText("DATO"))
    End Sub

    ''' <summary>CANCELABOT stops the button's actions after it, with its reason in the log of a
    ''' task.</summary>
    <Fact>
    Public Sub Cancelabot_Para_Las_Acciones_Del_Boton()
        Dim Panta As FR_MANT = Abre("U-PRU-ACC")
        Ejecutando_Tarea = True
        Depura_Fic = True
        IO.File.Delete(IO.Path.Combine(Carpeta, "DEPURA.TXT"))
        Pon(Panta, "RESULTADO", "ANTES")

        Pulsa(Panta, "CANCELA")

        Assert.Equal("ANTES", Panta.TextoText("RESULTADO"))
        Assert.Contains("Cancelado por la prueba", IO.File.ReadAllText(IO.Path.Combine(Carpeta, "DEPURA.TXT")))
    End Sub

    ''' <summary>
    ''' SQL on the company catalog: INSTRUCSQL adds the customer typed, SELECCIONA counts them,
    ''' BUCLEDATOS runs its actions once per row with the row's data (!D-; an empty big integer
    ''' reads as 0), CALCULAMAX gives the highest code.
    ''' </summary>
    <Fact>
    Public Sub El_Boton_De_Datos_Escribe_Lee_Y_Recorre_El_Catalogo()
        Dim Panta As FR_MANT = Abre("U-PRU-ACC")
        Pon(Panta, "CODIGO", "3", "NOMBRE", "TRES")

        Pulsa(Panta, "DATOS")

        Assert.Equal("TRES", CStr(Lee("SELECT NOMCLI FROM CLI WHERE CODCLI = 3").Rows(0)(0)))
        Assert.Equal("3", Panta.TextoText("DATO"))
        Assert.Equal("CLIENTE UNO;CLIENTE DOS;TRES;", Panta.TextoText("RESULTADO"))
        Assert.Equal(3.0, Valor(Panta.TextoText("TOTAL")))

        Panta.Procesa_Acciones("(FUN-BUCLEDATOS=SELECT CAST(NULL AS BIGINT) AS SALDO FROM CLI WHERE CODCLI = 1|(FUN-ASIGNACION=DATO|!D-SALDO))")
        Assert.Equal("0", Panta.TextoText("DATO"))
    End Sub

    ''' <summary>
    ''' Rows: INSTRUCSQX runs its actions for a statement that ran (with a quote typed in a field
    ''' it quotes too), and the others for one that failed; ASIGNASELX fills the fields listed;
    ''' GRABA-FILA writes back the row of a loop that the actions changed (!D-); in a loop within a
    ''' loop (BUCLEDATO2) !D- reads the outer row's columns, then the inner row's.
    ''' </summary>
    <Fact>
    Public Sub Las_Filas_Se_Recorren_Y_Se_Graban()
        Dim Panta As FR_MANT = Abre("U-PRU-ACC")
        Pon(Panta, "CODIGO", "2", "DATO", "TERUEL")

        Pulsa(Panta, "FILAS")

        Assert.Equal("HECHO", Panta.TextoText("RESULTADO"))
        Assert.Equal("CLIENTE DOS", Panta.TextoText("NOMBRE"))
        Assert.Equal("TERUEL", Panta.TextoText("DATO"))
        Assert.Equal("LUGO*", CStr(Lee("SELECT POBCLI FROM CLI WHERE CODCLI = 1").Rows(0)(0)))
        Assert.Equal("2:CLIENTE UNO,2:CLIENTE DOS,", Panta.LabelText("ESTADO"))

        Ejecutando_Tarea = True
        Pon(Panta, "DATO", "O'NEILL")
        Pulsa(Panta, "FILAS")
        Assert.Equal("HECHO", Panta.TextoText("RESULTADO"))
        Assert.Equal("O'NEILL", CStr(Lee("SELECT POBCLI FROM CLI WHERE CODCLI = 2").Rows(0)(0)))
        Panta.Procesa_Acciones("(FUN-INSTRUCSQX=UPDATE NOHAY SET POBCLI = '@DATO'|(FUN-ASIGNACION=RESULTADO|)|(FUN-ASIGNACION=RESULTADO|HECHO)|(FUN-ASIGNACION=RESULTADO|FALLIDO))")
        Assert.Equal("FALLIDO", Panta.TextoText("RESULTADO"))
    End Sub

    ''' <summary>
    ''' GRAB-REGIS writes the fields into the record the condition finds (and adds it when there is
    ''' none); LEER-REGIS reads a record into fields; ASIGNASELE gives fields the columns of a
    ''' SELECT in order.
    ''' </summary>
    <Fact>
    Public Sub Los_Registros_Se_Graban_Y_Se_Leen_En_Campos()
        Dim Panta As FR_MANT = Abre("U-PRU-ACC")
        Pon(Panta, "CODIGO", "1", "NOMBRE", "NUEVO", "DATO", "VIGO")

        Pulsa(Panta, "REGISTRO")

        Dim Fila As DataRow = Lee("SELECT NOMCLI, POBCLI FROM CLI WHERE CODCLI = 1").Rows(0)
        Assert.Equal("NUEVO", CStr(Fila("NOMCLI")))
        Assert.Equal("VIGO", CStr(Fila("POBCLI")))
        Assert.Equal("NUEVO", Panta.TextoText("NOMBRE"))
        Assert.Equal("VIGO", Panta.TextoText("RESULTADO"))
        Assert.Equal(2.0, Valor(Panta.TextoText("TOTAL")))
        Assert.Equal("NUEVO", Panta.TextoText("DATO"))

        Pon(Panta, "CODIGO", "8", "NOMBRE", "OCHO", "DATO", "TUI")
        Pulsa(Panta, "REGISTRO")
        Assert.Equal("OCHO", CStr(Lee("SELECT NOMCLI FROM CLI WHERE CODCLI = 8").Rows(0)(0)))
    End Sub

    ''' <summary>
    ''' The list's lines: ACTU-LIS-C reads the list with a condition; ULTIMA-LIN, ANTERI-LIN,
    ''' PRIMER-LIN and PROXIM-LIN move its current line, which @L- reads; CALCMAXLIN is the highest
    ''' value of a column among its lines; a list the screen lacks is refused.
    ''' </summary>
    <Fact>
    Public Sub Las_Funciones_De_Lineas_Mueven_La_Lista()
        Ejecuta("ACCIONES", "INSERT INTO CLI (CODCLI, NOMCLI, POBCLI) VALUES (5, 'CLIENTE CINCO', 'OLOT')")
        Dim Panta As FR_MANT = Abre("U-PRU-ACC")

        Pulsa(Panta, "LINEAS")

        Assert.Equal("CLIENTE DOS", Panta.TextoText("DATO"))
        Assert.Equal("CLIENTE DOS", Panta.TextoText("RESULTADO"))
        Assert.Equal(5.0, Valor(Panta.TextoText("TOTAL")))

        Ejecutando_Tarea = True
        Assert.Equal("", Panta.Procesa_Funcion("(FUN-PRIMER-LIN=NOHAY)"))
    End Sub

    ''' <summary>
    ''' AÑADELINEA opens a new line, whose fields the actions fill, and GRABALINEA saves it into
    ''' the list's table; BORRALINEA deletes the current line (the first) once the user agrees.
    ''' </summary>
    <Fact>
    Public Sub Las_Lineas_Se_Anaden_Graban_Y_Borran()
        Dim Panta As FR_MANT = Abre("U-PRU-ACC")
        Tras_La_Licencia(Panta)
        Panta.Procesa_Acciones("(FUN-ACTU-LIS-C=CLI|CODCLI > 0)")
        CType(GetType(FR_MANT).GetField("Grid", Miembro).GetValue(Panta), MiDataGrid())(1).Enabled = True
        Pon(Panta, "CODIGO", "9", "NOMBRE", "NUEVE")

        Pulsa(Panta, "NUEVALIN")

        Dim Fila As DataRow = Lee("SELECT NOMCLI, POBCLI FROM CLI WHERE CODCLI = 9").Rows(0)
        Assert.Equal("NUEVE", CStr(Fila("NOMCLI")))
        Assert.Equal("LINEA", CStr(Fila("POBCLI")))

        Using Quien As New Contestador(DialogResult.Yes)
            Pulsa(Panta, "BORRALIN")
            Assert.Single(Quien.Avisos)
        End Using
        Assert.Equal(0, Lee("SELECT * FROM CLI WHERE CODCLI = 1").Rows.Count)
        Assert.Equal(2, Lee("SELECT * FROM CLI").Rows.Count)
    End Sub

    ''' <summary>
    ''' ABRE-PANTA opens a screen that runs the actions given, translated on the screen that opens
    ''' it, once it stands; PIDE-DATOS opens one modally and returns what its user types and sends
    ''' back with Enter (Envia).
    ''' </summary>
    <Fact>
    Public Sub Las_Pantallas_Se_Abren_Y_Devuelven_Un_Valor()
        Dim Panta As FR_MANT = Abre("U-PRU-ACC")
        Pon(Panta, "NOMBRE", "DESDE PRUEBA")

        Pulsa(Panta, "ABRE")
        Dim Acerca As FR_MANT = Forms(IForm("U-ACERCADE")).Panta
        Abiertas.Add(Acerca)
        Espera_Activa(Acerca)
        Assert.Equal("DESDE PRUEBA", Acerca.TextoText("MODCONFIG"))

        ' The user of the data screen types and sends once it stands. Behind the licence
        ' check, which ended its load early and dropped the request it was opened with: the screen
        ' is left as a licensed load leaves it and the request is made again.
        Dim Reloj As New Timer With {.Interval = 50}
        AddHandler Reloj.Tick,
            Sub()
                Dim Datos_Panta As FR_MANT = Application.OpenForms.OfType(Of FR_MANT).FirstOrDefault(Function(F) F.Visible AndAlso F.Existe_Texto("TEXTO1") AndAlso F.Existe_Texto("DATO"))
                If Datos_Panta Is Nothing Then Exit Sub
                Reloj.Stop()
                Tras_La_Licencia(Datos_Panta)
                Datos_Panta.Procesa_Funcion("(FUN-PREP-ENVIO=PIDE-DATOS|U-PIDE-TXT|0|DATO|DATO)")
                Datos_Panta.Refresh()
                Application.DoEvents()
                Datos_Panta.Texto("DATO").Text = "9900123"
                Datos_Panta.Boton("HER-ENV").Enabled = True
                Llama(Datos_Panta, "FR_MANT_KeyDown", Datos_Panta, New KeyEventArgs(Keys.Enter))
            End Sub
        Reloj.Start()
        Pulsa(Panta, "PIDE")
        Reloj.Dispose()

        Assert.Equal("9900123", Panta.TextoText("DATO"))
        Assert.Equal("", Comm_Envio)
    End Sub

    ''' <summary>
    ''' A name in the wrong columns and a name no handler takes both end in "Instrucción errónea"
    ''' (logged while a task runs), and the call comes back with its fields put in.
    ''' </summary>
    <Fact>
    Public Sub Una_Instruccion_Erronea_Se_Avisa()
        Dim Panta As FR_MANT = Abre("U-PRU-ACC")
        Ejecutando_Tarea = True
        Depura_Fic = True
        IO.File.Delete(IO.Path.Combine(Carpeta, "DEPURA.TXT"))
        Pon(Panta, "NOMBRE", "EVA")

        Panta.Procesa_Acciones("(FUN-MAL=1)")
        Dim Vuelta As String = Panta.Procesa_Acciones("(FUN-NOEXISTE00=@NOMBRE)")

        Dim Log As String = IO.File.ReadAllText(IO.Path.Combine(Carpeta, "DEPURA.TXT"))
        Assert.Contains("Instrucción errónea FUN-MAL=1", Log)
        Assert.Contains("Instrucción no existente: FUN-NOEXISTE00=@NOMBRE", Log)
        Assert.Equal("FUN-NOEXISTE00=EVA", Vuelta)
    End Sub

End Class
