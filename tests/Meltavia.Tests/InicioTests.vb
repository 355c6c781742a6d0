Imports System.Data.SqlClient
Imports System.Reflection
Imports System.Runtime.InteropServices

''' <summary>
''' The start form FR_INICIO and its login, driven through the form's own handlers. The
''' program's folder is /MELTAVIA_PRUEBAS (the program writes its paths in upper
''' case, so the folder is an upper-case one at the root); company INICIO is a catalog of the SQL
''' Server stand-in (127.0.0.1, port MELTAVIA_SQL_PORT, 1433 when unset) with the tables the login
''' reads, at the last version, so no upgrade step runs. The program's dialogs are answered by
''' Contestador, which also keeps what they said.
''' </summary>
Public Class InicioTests
    Implements IDisposable

    Private Const Unidad As String = "/MELTAVIA_PRUEBAS"
    Private Const Miembro As BindingFlags = BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public
    Private ReadOnly Abiertos As New List(Of Form)
    Private ReadOnly AppDrive_Antes As String = AppDrive
    Private ReadOnly WsofysPath_Antes As String = WsofysPath

    Private Shared Function Puerto() As String
        Dim P As String = Environment.GetEnvironmentVariable("MELTAVIA_SQL_PORT")
        Return If(String.IsNullOrEmpty(P), "1433", P)
    End Function

    Private Shared Function Ejecuta(ByVal Catalogo As String, ByVal Sentencia As String) As Object
        Using Cn As New SqlConnection("Data Source=127.0.0.1," & Puerto() & ";Initial Catalog=" & Catalogo & ";User ID=sa;Password=sa"), Cmd As New SqlCommand(Sentencia, Cn)
            Cn.Open()
            Return Cmd.ExecuteScalar()
        End Using
    End Function

    ''' <summary>Company INICIO as the upgrade leaves it, for the tables the login reads; its
    ''' folder with SOFYSSQL.TXT (plain password) and CONFIG.TXT listing it.</summary>
    Public Sub New()
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("es-ES")
        ' The installed program's screen catalog, which the login loads.
        Prepara_Config()
        Ejecuta("master", "RESTORE DATABASE INICIO FROM DISK = '" & IO.Path.GetTempFileName() & "' WITH REPLACE")
        For Each Sentencia As String In {
            "CREATE TABLE VERSION (VER CHAR(10))", "INSERT INTO VERSION (VER) VALUES ('7.1181')",
            "CREATE TABLE PAR (USUPAR CHAR(10), CODPAR VARCHAR(20), NOMPAR VARCHAR(150), VALPAR CHAR(150), CATPAR VARCHAR(20))",
            "CREATE TABLE USU (CODUSU CHAR(10), NOMUSU CHAR(35), PASUSU CHAR(50), GRUUSU CHAR(10), FRMUSU CHAR(15), CAMPASUSU INT, FULPASUSU DATETIME, ULTUSU CHAR(14))",
            "INSERT INTO USU (CODUSU, NOMUSU, PASUSU, GRUUSU, FRMUSU, CAMPASUSU) VALUES ('ADMIN', 'ADMINISTRADOR', 'ADMIN', 'ADMIN', '', 0)",
            "INSERT INTO USU (CODUSU, NOMUSU, PASUSU, GRUUSU, FRMUSU, CAMPASUSU) VALUES ('ANA', 'ANA', 'CLAVE1', 'VENTAS', 'M-CLI', 30)",
            "CREATE TABLE CFGTAR (USUCFGTAR CHAR(10), NOMCFGTAR CHAR(20), ACTCFGTAR CHAR(1), CADCFGTAR DECIMAL(10,2))",
            "CREATE TABLE CFGLIS (NOMCFGLIS CHAR(30), DESCFGLIS CHAR(50))",
            "CREATE TABLE IDITRA (CODIDITRA CHAR(5), ORDIDITRA INT, TXTIDITRA CHAR(100))",
            "CREATE TABLE CTS (CODCTS DECIMAL, ACCCTS CHAR(15), USUCTS CHAR(8), HORCTS CHAR(25), TXTCTS CHAR(250))",
            "CREATE TABLE CTR (CODCTR DECIMAL, USUCTR CHAR(8), HORCTR CHAR(25), TXTCTR CHAR(250))"}
            Ejecuta("INICIO", Sentencia)
        Next
        For Each Par As String In {"VF=S", "SIISN=N", "AVIRECEXI=0", "AVIRECSYS=0", "AVIRECECO=0", "AVICOMPRO=0", "AVIEXINEG=100", "SEGPASUSU=N", "FICHAUT=N", "BRALETRO-USU=N", "CTR=N", "BLQAUT=0"}
            Pon_Par(Par.Split("="c)(0), Par.Split("="c)(1))
        Next
        If IO.Directory.Exists(Unidad) Then IO.Directory.Delete(Unidad, True)
        IO.Directory.CreateDirectory(Unidad & "/WSOFYS-7")
        IO.Directory.CreateDirectory(Unidad & "/SOFYSDAT/INICIO")
        IO.File.WriteAllText(Unidad & "/SOFYSDAT/INICIO/SOFYSSQL.TXT", "SQLSERVER|127.0.0.1," & Puerto() & "|INICIO|sa|sa" & vbCrLf)
        IO.File.WriteAllText(Unidad & "/WSOFYS-7/CONFIG.TXT", "INICIO|" & Unidad & "\SOFYSDAT\INICIO" & vbCrLf)
        AppDrive = Unidad
        WsofysPath = Unidad & "\WSOFYS-7"
        SqlServer = False
        SqlDatos = ""
        Glo_Usu = ""
        Glo_MainEmpresa = ""
        Iniciando7 = False
        Config_Sql = True
        Config_ConnSql = ""
        Haz_Susti_Tablas = False
        Control = False
        Avisa_Error = True
        Ejecutando_Tarea = False
        Glo_Desarrollo = False
        Glo_DesarrolloBraletro = False
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each F As Form In Abiertos
            If Not F.IsDisposed Then
                Campo(F, "Conexión_erronea", False)
                F.Dispose()
            End If
        Next
        AppDrive = AppDrive_Antes
        WsofysPath = WsofysPath_Antes
    End Sub

    Private Shared Sub Pon_Par(ByVal Codigo As String, ByVal Valor As String)
        Ejecuta("INICIO", "DELETE FROM PAR WHERE CODPAR = '" & Codigo & "'")
        Ejecuta("INICIO", "INSERT INTO PAR (USUPAR, CODPAR, NOMPAR, VALPAR) VALUES ('XTODOS', '" & Codigo & "', '', '" & Valor & "')")
    End Sub

    '--- The form and its private members
    Private Function Abre_Inicio() As FR_INICIO
        Dim F As New FR_INICIO
        Abiertos.Add(F)
        F.Show()
        For I As Integer = 1 To 50
            Application.DoEvents()
            If F.Controls.OfType(Of MiButton).Any() Then Exit For
            Threading.Thread.Sleep(20)
        Next
        Return F
    End Function

    Private Shared Function Campo(ByVal F As Form, ByVal Nombre As String, Optional ByVal Nuevo As Object = Nothing) As Object
        Dim Info As FieldInfo = GetType(FR_INICIO).GetField(Nombre, Miembro)
        If Nuevo IsNot Nothing Then Info.SetValue(F, Nuevo)
        Return Info.GetValue(F)
    End Function

    Private Shared Function Caja(ByVal F As Form, ByVal Nombre As String) As Control
        Return CType(GetType(FR_INICIO).GetProperty(Nombre, Miembro).GetValue(F), Control)
    End Function

    Private Shared Sub Llama(ByVal F As Form, ByVal Metodo As String, ParamArray Argumentos() As Object)
        GetType(FR_INICIO).GetMethod(Metodo, Miembro).Invoke(F, Argumentos)
    End Sub

    Private Shared Function Password_Guardado() As String
        Return Split(Trim(IO.File.ReadAllLines(Unidad & "/SOFYSDAT/INICIO/SOFYSSQL.TXT")(0)), "|")(4)
    End Function

    ''' <summary>
    ''' The company button opens the company with the user and password typed: the user is
    ''' checked, the form closes with the user's start screen, and SOFYSSQL.TXT keeps the password
    ''' encoded. Next time Enter in the password opens the first company with the encoded line.
    ''' </summary>
    <Fact>
    Public Sub Abre_La_Empresa_Por_Boton_Y_Por_Intro()
        Dim F As FR_INICIO = Abre_Inicio()
        Dim Boton As MiButton = F.Controls.OfType(Of MiButton).Single()
        Assert.Equal("INICIO", Boton.Text)
        Caja(F, "USUARIO").Text = "ana"
        Caja(F, "PASSWORD").Text = "CLAVE1"
        Using Dialogos As New Contestador
            Boton.PerformClick()
            Assert.Empty(Dialogos.Avisos)
        End Using
        Assert.False(F.Visible)
        Assert.Equal("ANA", Glo_Usu)
        Assert.Equal("VENTAS", Glo_Gru)
        Assert.Equal("M-CLI", Pantalla_Inicial)
        Assert.False(CBool(Campo(F, "Conexión_erronea")))
        Assert.StartsWith("##", Password_Guardado())
        Assert.Equal("sa", Des_Catalogo_Usuario_Password("INICIO", Password_Guardado()))

        Dim Otra As FR_INICIO = Abre_Inicio()
        Caja(Otra, "USUARIO").Text = "ADMIN"
        Caja(Otra, "PASSWORD").Text = "ADMIN"
        Using Dialogos As New Contestador
            Llama(Otra, "PASSWORD_KeyDown", Caja(Otra, "PASSWORD"), New KeyEventArgs(Keys.Enter))
            Assert.Empty(Dialogos.Avisos)
        End Using
        Assert.False(Otra.Visible)
        Assert.Equal("ADMIN", Glo_Usu)
        Assert.Equal("PRINCIPAL", Pantalla_Inicial)
        Assert.StartsWith("##", Password_Guardado())
    End Sub

    ''' <summary>
    ''' A wrong password gets the login's message and leaves the form usable: the fields enabled,
    ''' a new click accepted, and closing the form still ends the program. An unknown company gets
    ''' its "Empresa no encontrada" message.
    ''' </summary>
    <Fact>
    Public Sub Password_Erroneo_Y_Empresa_Desconocida_Dejan_El_Formulario_Usable()
        Dim F As FR_INICIO = Abre_Inicio()
        Caja(F, "USUARIO").Text = "ADMIN"
        Caja(F, "PASSWORD").Text = "MALA"
        Using Dialogos As New Contestador
            F.Controls.OfType(Of MiButton).Single().PerformClick()
            Assert.Equal({"Conexión errónea. Usuario o password incorrecto."}, Dialogos.Avisos)
        End Using
        Assert.True(F.Visible)
        Assert.True(Caja(F, "USUARIO").Enabled)
        Assert.False(CBool(Campo(F, "Iniciando")))
        Assert.True(CBool(Campo(F, "Conexión_erronea")))
        Assert.Equal("", Glo_Usu)

        Using Dialogos As New Contestador
            Llama(F, "Path_Completo_Ok", Unidad & "\SOFYSDAT\NOESTA")
            Assert.Single(Dialogos.Avisos)
            Assert.StartsWith("*** AVISO: Empresa no encontrada en " & UCase(Unidad) & "\SOFYSDAT\NOESTA\ ***", Dialogos.Avisos(0))
        End Using
        Assert.True(Caja(F, "PASSWORD").Enabled)
        Assert.True(F.Visible)
    End Sub

    ''' <summary>
    ''' The login loads what the upgrade steps and the screens need before Check_Version: the
    ''' table keys of CONFIG's FIC (New_row and Graba read them), the company's logo from its
    ''' backslash path, and the program's drive as the company folder's drive.
    ''' </summary>
    <Fact>
    Public Sub La_Entrada_Carga_La_Configuracion_Y_El_Logo()
        PantallasTests.Prepara()
        Clv = New DataSet
        GetType(FR_INICIO).Assembly.GetType("Meltavia.Comun_Publico").GetField("Cargado_Para", BindingFlags.Static Or BindingFlags.NonPublic).SetValue(Nothing, "")
        Existe_Logo = False
        Using Logo As New Drawing.Bitmap(4, 4)
            Logo.Save(Unidad & "/SOFYSDAT/INICIO/LOGO.GIF", Drawing.Imaging.ImageFormat.Gif)
        End Using
        Dim F As FR_INICIO = Abre_Inicio()
        Using Dialogos As New Contestador
            F.Controls.OfType(Of MiButton).Single().PerformClick()
            Assert.Empty(Dialogos.Avisos)
        End Using
        Assert.False(F.Visible)
        Assert.True(Clv.Tables.Contains("CFGTAR"))
        Assert.Equal({"USUCFGTAR", "NOMCFGTAR"}, Clv.Tables("CFGTAR").Columns.Cast(Of DataColumn).Select(Function(C) C.ColumnName).ToArray())
        Assert.True(Existe_Logo)
        Assert.Equal(4, i_logo.Width)
        Assert.Equal(Unidad, Glo_Unidad)
    End Sub

    ''' <summary>
    ''' With Par SEGPASUSU=S and the password older than its days (CAMPASUSU), the login asks
    ''' for a new one twice (4 to 8 characters, not the current one) and stores it with today's date.
    ''' </summary>
    <Fact>
    Public Sub Cambia_El_Password_Caducado()
        Pon_Par("SEGPASUSU", "S")
        Ejecuta("INICIO", "UPDATE USU SET FULPASUSU = '01/01/2020' WHERE CODUSU = 'ANA'")
        Dim F As FR_INICIO = Abre_Inicio()
        Caja(F, "USUARIO").Text = "ANA"
        Caja(F, "PASSWORD").Text = "CLAVE1"
        Using Dialogos As New Contestador(DialogResult.OK, "123", DialogResult.OK, "CLAVE1", DialogResult.OK, "NUEVA1", "NUEVA1", DialogResult.OK)
            F.Controls.OfType(Of MiButton).Single().PerformClick()
            Assert.Equal({"AVISO: Su password actual ha caducado. Debe usar un password nuevo diferente al actual.",
                          "Password demasiado corto. Mínimo 4 carácteres",
                          "El password nuevo debe ser diferente al actual",
                          "Password cambiado. Utilice el nuevo password para acceder la próxima vez"}, Dialogos.Avisos)
        End Using
        Assert.Equal("NUEVA1", Trim(CStr(Ejecuta("INICIO", "SELECT PASUSU FROM USU WHERE CODUSU = 'ANA'"))))
        Assert.Equal(Date.Today, CDate(Ejecuta("INICIO", "SELECT FULPASUSU FROM USU WHERE CODUSU = 'ANA'")).Date)
    End Sub

    ''' <summary>
    ''' An Access company (its folder holds BRALETRO.MDB) whose file can't be read (here Mono has
    ''' no OLE DB provider) gets the data layer's message for each query of the user check, then the
    ''' login's "Empresa no encontrada"; the form stays usable and the program goes on.
    ''' </summary>
    <Fact>
    Public Sub Una_Empresa_Access_Que_No_Abre_Deja_El_Formulario_Usable()
        IO.Directory.CreateDirectory(Unidad & "/SOFYSDAT/ACCESO")
        IO.File.WriteAllText(Unidad & "/SOFYSDAT/ACCESO/BRALETRO.MDB", "")
        IO.File.AppendAllText(Unidad & "/WSOFYS-7/CONFIG.TXT", "ACCESO|" & Unidad & "\SOFYSDAT\ACCESO" & vbCrLf)
        Dim F As FR_INICIO = Abre_Inicio()
        Using Dialogos As New Contestador
            F.Controls.OfType(Of MiButton).Single(Function(B) B.Text = "ACCESO").PerformClick()
            Assert.Equal(3, Dialogos.Avisos.Count)
            Assert.EndsWith(" en " & vbCr & "SELECT * FROM USU", Dialogos.Avisos(1))
            Assert.StartsWith("*** AVISO: Empresa no encontrada en " & UCase(Unidad) & "\SOFYSDAT\ACCESO\ ***", Dialogos.Avisos(2))
        End Using
        GC.Collect()
        GC.WaitForPendingFinalizers()
        Assert.True(F.Visible)
        Assert.True(Caja(F, "USUARIO").Enabled)
        Assert.False(CBool(Campo(F, "Iniciando")))
    End Sub

    ''' <summary>
    ''' Buscar Empresa logs in as ADMIN when nothing is typed and looks in AppDrive\SOFYSDAT; the
    ''' BRALETRO*.TXT picked (the dialog gives it with "/") opens its folder's company, named on the
    ''' program's drive as CONFIG.TXT names it.
    ''' </summary>
    <Fact>
    Public Sub Buscar_Empresa_Abre_La_Carpeta_Del_Fichero_Elegido()
        IO.File.WriteAllText(Unidad & "/SOFYSDAT/INICIO/BRALETRO.TXT", "")
        Dim F As FR_INICIO = Abre_Inicio()
        Dim Dialogo As OpenFileDialog = CType(GetType(FR_INICIO).GetProperty("BuscaEmpresa", Miembro).GetValue(F), OpenFileDialog)
        Using Dialogos As New Contestador
            Llama(F, "Buscar_Empresa_Click", F, EventArgs.Empty)
        End Using
        Assert.Equal("ADMIN", Caja(F, "USUARIO").Text)
        Assert.Equal("ADMIN", Caja(F, "PASSWORD").Text)
        Assert.Equal(Unidad & "\SOFYSDAT", Dialogo.InitialDirectory)

        Dialogo.FileName = Unidad & "/SOFYSDAT/INICIO/BRALETRO.TXT"
        Using Dialogos As New Contestador
            Llama(F, "Empresa_FileOk", Dialogo, New ComponentModel.CancelEventArgs)
            Assert.Empty(Dialogos.Avisos)
        End Using
        Assert.False(F.Visible)
        Assert.Equal("INICIO", Glo_EmpDir)
        Assert.Equal("INICIO", Glo_Catalogo)
        Assert.Equal(Unidad & "\SOFYSDAT\INICIO", Glo_PathSin)
    End Sub

    ''' <summary>
    ''' Crear Conexión SQL writes the new folder's SOFYSSQL.TXT with the line given and lists the
    ''' folder in CONFIG.TXT; the next start shows its button.
    ''' </summary>
    <Fact>
    Public Sub Crear_Conexion_Sql_Deja_La_Empresa_En_La_Lista()
        Dim F As FR_INICIO = Abre_Inicio()
        Dim Linea As String = "SQLSERVER|127.0.0.1," & Puerto() & "|INICIO|sa|sa"
        Using Dialogos As New Contestador(Unidad & "\SOFYSDAT\CONEXION", Linea, DialogResult.OK)
            Llama(F, "CreaConn_Click", F, EventArgs.Empty)
            Assert.Equal({"Conexión creada. Cierre esta ventana y vuelva a entrar a la aplicación." & vbCr & vbCr}, Dialogos.Avisos)
        End Using
        Assert.Equal({Linea}, IO.File.ReadAllLines(Unidad & "/SOFYSDAT/CONEXION/SOFYSSQL.TXT"))
        Dim Otra As FR_INICIO = Abre_Inicio()
        Assert.Equal({"INICIO", "CONEXION"}, Otra.Controls.OfType(Of MiButton).Select(Function(B) B.Text).ToArray())
    End Sub

    ''' <summary>
    ''' The keypad types into the last box that had focus: digits, A-Z up and down from the
    ''' character before the caret, repeat, delete, clear; Ver shows the password.
    ''' </summary>
    <Fact>
    Public Sub El_Teclado_Escribe_En_La_Ultima_Caja()
        Dim F As FR_INICIO = Abre_Inicio()
        Dim Password As TextBox = CType(Caja(F, "PASSWORD"), TextBox)
        Llama(F, "PASSWORD_GotFocus", Password, EventArgs.Empty)
        Llama(F, "DIGITOS_Click", Caja(F, "DIG7"), EventArgs.Empty)
        Llama(F, "DIGITOS_Click", Caja(F, "DIG0"), EventArgs.Empty)
        Assert.Equal("70", Password.Text)
        Password.SelectionStart = 0
        Llama(F, "AZArriba_Click", F, EventArgs.Empty)
        Assert.Equal("71", Password.Text)
        Llama(F, "AZAbajo_Click", F, EventArgs.Empty)
        Llama(F, "AZAbajo_Click", F, EventArgs.Empty)
        Assert.Equal("7Z", Password.Text)
        Llama(F, "AZDerecha_Click", F, EventArgs.Empty)
        Assert.Equal("7ZZ", Password.Text)
        Llama(F, "AZBorra_Click", F, EventArgs.Empty)
        Assert.Equal("7Z", Password.Text)
        Password.Text = "A123456789012" : Password.SelectionStart = 1
        Llama(F, "AZArriba_Click", F, EventArgs.Empty)
        Assert.Equal("B123456789012", Password.Text)
        Assert.Equal("", Caja(F, "USUARIO").Text)
        CType(Caja(F, "VerPassword"), CheckBox).Checked = True
        Assert.Equal(ChrW(0), Password.PasswordChar)
        CType(Caja(F, "VerPassword"), CheckBox).Checked = False
        Assert.Equal("*"c, Password.PasswordChar)
        Llama(F, "BORDIG_Click", F, EventArgs.Empty)
        Assert.Equal("", Password.Text)
    End Sub

    ''' <summary>
    ''' Activar Config SQLServer takes the screens' configuration from the shared CONFIGCLI
    ''' catalog only after its key; a wrong key leaves it as it was.
    ''' </summary>
    <Fact>
    Public Sub Activar_Config_Pide_Su_Clave()
        Dim F As FR_INICIO = Abre_Inicio()
        Config_ConnSql = ""
        Using Dialogos As New Contestador("OTRA")
            Llama(F, "Button1_Click", F, EventArgs.Empty)
        End Using
        Assert.Equal("", Config_ConnSql)
        Using Dialogos As New Contestador("<CONFIGCLI_ACCESS_KEY>")
            Llama(F, "Button1_Click", F, EventArgs.Empty)
        End Using
        Assert.Contains("Initial Catalog=CONFIGCLI;", Config_ConnSql)
        Assert.True(Config_Sql)
    End Sub

    ''' <summary>
    ''' At login the checks remind of a stock recalculation older than Par AVIRECEXI
    ''' days (from the program's log CTS) and offer the update downloaded to ZACT7 when its program
    ''' is newer; answered No, the login goes on.
    ''' </summary>
    <Fact>
    Public Sub Las_Comprobaciones_Avisan_Al_Entrar()
        Pon_Par("AVIRECEXI", "5")
        Ejecuta("INICIO", "INSERT INTO CTS (CODCTS, ACCCTS, USUCTS, HORCTS, TXTCTS) VALUES (1, 'RECALC-EXIS', 'ADMIN', '" & Format(Date.Today.AddDays(-10), "dd/MM/yyyy") & " 10:00:00', 'TODOS LOS ALMACENES')")
        IO.Directory.CreateDirectory(Unidad & "/SOFYSDAT/ZACT7/WSOFYS-7")
        IO.File.WriteAllText(Unidad & "/SOFYSDAT/ZACT7/ULTDESC.TXT", "")
        IO.File.WriteAllText(Unidad & "/WSOFYS-7/cynonia.exe", "")
        IO.File.SetLastWriteTime(Unidad & "/WSOFYS-7/cynonia.exe", Date.Today.AddDays(-30))
        IO.File.WriteAllText(Unidad & "/SOFYSDAT/ZACT7/WSOFYS-7/cynonia.EXE", "")
        Dim F As FR_INICIO = Abre_Inicio()
        Using Dialogos As New Contestador(DialogResult.No, DialogResult.OK)
            F.Controls.OfType(Of MiButton).Single().PerformClick()
            Assert.Equal(2, Dialogos.Avisos.Count)
            Assert.Contains("HA SIDO DESCARGADA UNA ACTUALIZACIÓN DESDE INTERNET", Dialogos.Avisos(0))
            Assert.StartsWith("Hace más de 5 días que no hace un recálculo de existencias.", Dialogos.Avisos(1))
            Assert.Contains("TODOS LOS ALMACENES", Dialogos.Avisos(1))
        End Using
        Assert.False(F.Visible)
    End Sub

    '--- X11: the window manager's "close" of a window, for the program run as its own process.
    <StructLayout(LayoutKind.Explicit, Size:=192)>
    Private Structure Mensaje_X
        <FieldOffset(0)> Public Tipo As Integer
        <FieldOffset(32)> Public Ventana As IntPtr
        <FieldOffset(40)> Public Clase As IntPtr
        <FieldOffset(48)> Public Formato As Integer
        <FieldOffset(56)> Public Dato As IntPtr
    End Structure
    <DllImport("libX11")> Private Shared Function XOpenDisplay(ByVal Nombre As IntPtr) As IntPtr
    End Function
    <DllImport("libX11")> Private Shared Function XDefaultRootWindow(ByVal Pantalla As IntPtr) As IntPtr
    End Function
    <DllImport("libX11")> Private Shared Function XQueryTree(ByVal Pantalla As IntPtr, ByVal Ventana As IntPtr, ByRef Raiz As IntPtr, ByRef Padre As IntPtr, ByRef Hijas As IntPtr, ByRef Cuantas As Integer) As Integer
    End Function
    <DllImport("libX11")> Private Shared Function XFetchName(ByVal Pantalla As IntPtr, ByVal Ventana As IntPtr, ByRef Nombre As IntPtr) As Integer
    End Function
    <DllImport("libX11")> Private Shared Function XInternAtom(ByVal Pantalla As IntPtr, ByVal Nombre As String, ByVal Existente As Boolean) As IntPtr
    End Function
    <DllImport("libX11")> Private Shared Function XSendEvent(ByVal Pantalla As IntPtr, ByVal Ventana As IntPtr, ByVal Propaga As Boolean, ByVal Mascara As IntPtr, ByRef Evento As Mensaje_X) As Integer
    End Function
    <DllImport("libX11")> Private Shared Function XFlush(ByVal Pantalla As IntPtr) As Integer
    End Function
    <DllImport("libX11")> Private Shared Function XCloseDisplay(ByVal Pantalla As IntPtr) As Integer
    End Function

    ' The top-level windows whose name starts with Nombre (in a window manager's frame too).
    Private Shared Function Ventanas(ByVal Pantalla As IntPtr, ByVal Nombre As String, Optional ByVal Marco As IntPtr = Nothing) As List(Of IntPtr)
        Dim Res As New List(Of IntPtr)
        Dim Raiz, Padre, Hijas As IntPtr, Cuantas As Integer
        XQueryTree(Pantalla, If(Marco = IntPtr.Zero, XDefaultRootWindow(Pantalla), Marco), Raiz, Padre, Hijas, Cuantas)
        For I As Integer = 0 To Cuantas - 1
            Dim V As IntPtr = Marshal.ReadIntPtr(Hijas, I * IntPtr.Size)
            Dim Texto As IntPtr
            If XFetchName(Pantalla, V, Texto) <> 0 AndAlso Texto <> IntPtr.Zero AndAlso Marshal.PtrToStringAnsi(Texto).StartsWith(Nombre) Then
                Res.Add(V)
            ElseIf Marco = IntPtr.Zero Then
                ' The window manager's frame holds the program's window.
                Res.AddRange(Ventanas(Pantalla, Nombre, V))
            End If
        Next
        Return Res
    End Function

    ''' <summary>
    ''' Closing the start form before a login ends the program (the program runs as its own
    ''' process here, since it ends its process).
    ''' </summary>
    <Fact>
    Public Sub Cerrar_Antes_De_Entrar_Termina_El_Programa()
        Dim Programa As New ProcessStartInfo("mono", """" & GetType(FR_INICIO).Assembly.Location & """") With {.UseShellExecute = False}
        Dim Pantalla As IntPtr = XOpenDisplay(IntPtr.Zero)
        Dim Previas As List(Of IntPtr) = Ventanas(Pantalla, "Elecci")
        Using Proceso As Process = Process.Start(Programa)
            Try
                Dim Encontradas As New List(Of IntPtr)
                For I As Integer = 1 To 300
                    Encontradas = Ventanas(Pantalla, "Elecci").Except(Previas).ToList()
                    If Encontradas.Count > 0 Or Proceso.HasExited Then Exit For
                    Threading.Thread.Sleep(100)
                Next
                Assert.NotEmpty(Encontradas)
                Dim Cerrar As New Mensaje_X With {.Tipo = 33, .Ventana = Encontradas(0), .Clase = XInternAtom(Pantalla, "WM_PROTOCOLS", False), .Formato = 32, .Dato = XInternAtom(Pantalla, "WM_DELETE_WINDOW", False)}
                XSendEvent(Pantalla, Encontradas(0), False, IntPtr.Zero, Cerrar)
                XFlush(Pantalla)
                Assert.True(Proceso.WaitForExit(20000))
                Assert.Equal(0, Proceso.ExitCode)
            Finally
                XCloseDisplay(Pantalla)
                If Not Proceso.HasExited Then Proceso.Kill()
            End Try
        End Using
    End Sub

End Class
