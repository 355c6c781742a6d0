' Module Comun_Publico: the program's globals and flags, read and written by FR_INICIO, FR_MANT,
' Datos and the upgrade steps. The helpers of the module stand in the Comun_Publico.<Theme>.vb
' files beside this one.
Partial Module Comun_Publico

    '--- Version and modes
    ''' <summary>Version of the open company's database, "7.nnn" (VERSION.VER).</summary>
    Public MiVersion As String = ""
    ''' <summary>Set while a database at 7.001 or lower runs the rest of the upgrade chain: the
    ''' steps then skip failing statements and the login skips its final loaders.</summary>
    Public Iniciando7 As Boolean
    Public Glo_Desarrollo As Boolean
    Public Glo_DesarrolloBraletro As Boolean
    ''' <summary>Screen design mode (the designer's function catalogue, Carga_Funciones).</summary>
    Public Glo_Diseño As Boolean
    ''' <summary>This build carries VeriFactu (the banner on FR_INICIO and the notices at login).</summary>
    Public Glo_VeriFactu As Boolean = True
    Public Depuracion As Boolean

    '--- Connection
    Public SqlServer As Boolean
    Public SqlExpress As Boolean
    ''' <summary>Connection string of the open SQL Server company, built from SOFYSSQL.TXT.</summary>
    Public SqlDatos As String = ""
    Public Glo_Dns As String = ""
    Public Glo_Catalogo As String = ""
    Public Glo_SqlUser As String = ""
    Public Glo_SqlPass As String = ""
    ''' <summary>The last SQL Server connection string handed to Datos.Conecta.</summary>
    Public Glo_ConnStr As String = ""
    ''' <summary>The screen metadata (CONFIG) is kept in a SQL Server catalog, reached through
    ''' Config_ConnSql, and not in the Access file CONFIG.MDB.</summary>
    Public Config_Sql As Boolean = True
    Public Conexion_Siempre_Config As Boolean
    Public Siempre_Abierta As Boolean
    Public Usa_Conexion As Boolean
    Public Permiso_Solo_Consultas As Boolean
    ''' <summary>Password of a protected Access company (PROTECC.TXT).</summary>
    Public Password_Braletro As String = ""
    Public Protegida As Boolean
    Public Avisa_Error As Boolean = True
    ''' <summary>Comma list of column names that an UPDATE built by Graba must not set.</summary>
    Public Campos_Prohibidos_UPDATE As String = ""
    Public Tablas_Prohibidas_SELECT As String = ""

    '--- User
    Public Glo_Usu As String = ""
    Public Glo_Pass As String = ""
    Public Glo_Gru As String = ""
    Public Glo_EsAdmin As Boolean
    ''' <summary>Stamp written to USU.ULTUSU at login (yyyyMMddHHmmss); Check_UltUsu compares it.</summary>
    Public Glo_UltUsu As String = ""
    ''' <summary>The user's start screen (USU.FRMUSU, PRINCIPAL when empty).</summary>
    Public Pantalla_Inicial As String = "PRINCIPAL"
    Public Glo_MainEmpresa As String = ""
    Public Glo_MainUsuario As String = ""
    Public Glo_MainPassword As String = ""

    '--- Folders: AppDrive is the program's drive (company folders under AppDrive\SOFYSDAT\),
    '--- WsofysPath the program folder AppDrive\WSOFYS-7 (CONFIG.TXT, CREATE7.SQL, LOGO.JPG ...).
    Public AppDrive As String = My.Settings.AppDrive
    Public WsofysPath As String = AppDrive & "\WSOFYS-7"
    ''' <summary>The folder the program was started from.</summary>
    Public WsofysPathOriginal As String = System.AppDomain.CurrentDomain.BaseDirectory
    Public Glo_Path As String = ""
    Public Glo_PathSin As String = ""
    Public Glo_PathSinEmp As String = ""
    Public Glo_EmpDir As String = ""
    Public Glo_Path_Braletro As String = ""
    Public Glo_Unidad As String = ""

    ''' <summary>The folder that holds CONFIG.MDB (with its last backslash).</summary>
    Public ReadOnly Property Config_Path As String
        Get
            Return WsofysPath & "\"
        End Get
    End Property

    '--- Linked catalogs: Susti_Tablas holds pairs from index 1 (local table, CATALOG..TABLE).
    Public Glo_linkadas As String = ""
    Public Glo_linkadas_ordenadas As String = ""
    Public Susti_Tablas() As String = {""}
    Public Haz_Susti_Tablas As Boolean

    '--- Company data (PAR EMP01..EMP13) and the day in use
    Public Glo_Empresa As String = ""
    Public Glo_Emp_sub As String = ""
    Public Glo_Emp_cif As String = ""
    Public Glo_Emp_dir As String = ""
    Public Glo_Emp_cpo As String = ""
    Public Glo_Emp_pob As String = ""
    Public Glo_Emp_prv As String = ""
    Public Glo_Emp_tel As String = ""
    Public Glo_Emp_fax As String = ""
    Public Glo_Emp_ema As String = ""
    Public Glo_Emp_web As String = ""
    Public Glo_Emp_re1 As String = ""
    Public Glo_Emp_re2 As String = ""
    Public Glo_Resumen As Boolean
    Private Hoy As String = ""
    ''' <summary>The working date, dd/MM/yyyy. Empty (as the till sets it) follows the clock.</summary>
    Public Property Glo_Hoy As String
        Get
            If Hoy = "" Then Return Format(Date.Today, "dd/MM/yyyy")
            Return Hoy
        End Get
        Set(value As String)
            Hoy = value
        End Set
    End Property

    '--- Screens and interface
    ''' <summary>Width of the screen in pixels.</summary>
    Public ReadOnly Property Ancho_Pantalla As Integer
        Get
            Return Screen.PrimaryScreen.Bounds.Width
        End Get
    End Property
    ''' <summary>Height of the screen in pixels.</summary>
    Public ReadOnly Property Alto_Pantalla As Integer
        Get
            Return Screen.PrimaryScreen.Bounds.Height
        End Get
    End Property
    Public Max_Tallas As Integer = 20
    Public Max_Colores As Integer = 60
    Public Glo_Pda As Boolean
    Public Glo_Tpv As Boolean
    Public Glo_Sistema_Paint2 As Boolean
    ''' <summary>Comma list of screens kept in memory once opened.</summary>
    Public Pantallas_Ram As String = ""
    Public Glo_FormatoPantallas As Integer
    Public UsaSELECTS As Boolean
    Public Existe_Icono As Boolean
    Public i_icono As Icon
    Public Existe_Logo As Boolean
    Public i_logo As Image
    ''' <summary>Translations of the language in Par IDIOMA (table IDITRA).</summary>
    Public DsIDITRA As DataSet
    ''' <summary>The designer's catalogue of action functions (Carga_Funciones).</summary>
    Public Funciones As DataTable
    ''' <summary>The keyboard map of the company (table TEC), loaded by Carga_Teclado.</summary>
    Public Teclado As New DataTable("TECLAS")
    ''' <summary>Licence category of the program, shown in the screen title. It is no key: it
    ''' names no category that the licence check lets through.</summary>
    Public Cat_Prg As String = ""

    '--- Scales and timing
    Public ParPesaje As String = ""
    Public ParPesajecom As String = ""
    Public ParBaudrate As String = ""
    Public ParParity As String = ""
    Public ParDataBits As String = ""
    Public ParStopBits As String = ""
    Public ParPesajeLecturas As String = ""
    Public ParPesajeTcpIp As String = ""
    Public ParPesajePuerto As String = ""
    Public ParPesajeComTimeout As String = "100"
    ''' <summary>Milliseconds past which a query is logged in CTS (Par BRALETRO-TIE); 0 logs none.</summary>
    Public CTSTiempos As Integer
    Public BloqueoSegundos As Integer
    Public EstaBloqueado As Boolean

    '--- Other flags
    ''' <summary>Par CTR=S: user operations are logged in table CTR by Controla.</summary>
    Public Control As Boolean
    Public Glo_Sin_Internet As Boolean
    Public Glo_Usa_MS365 As Boolean
    Public Glo_No_Hagas_El_1 As Boolean
    Public Ejecutando_Tarea As Boolean
    Public Glo_Automatico As Boolean
    ''' <summary>Comma list of settings of the company (ALMACENALFA=1, USATIPO1=S ...).</summary>
    Public Accesos_Varios As String = ""
    ''' <summary>Tables answered from memory by Sel with Coge_Ram (Carga_Ram loads them).</summary>
    Public Fics_Ram As String = ""
    Public No_Carga_Ram As Boolean

    '--- Logging
    Public Depura_Fic As Boolean
    Public Depura_Men As Boolean
    Public DepuraTxt As String = ""
    ''' <summary>Target of the debugger stops ("PARADA PARA DEPURAR").</summary>
    Public _DepuraParada As String = ""

End Module
