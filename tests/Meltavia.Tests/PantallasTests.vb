Imports System.Data.SqlClient
Imports System.Reflection

''' <summary>
''' Screens built from the CONFIG catalog's rows (J20): the opener, the screen registry, the loaders
''' with the user's presets and permissions, the licence check, and a field's link to another
''' table. CONFIG.SQL is loaded into catalog CONFIG of the SQL Server stand-in (127.0.0.1, port
''' MELTAVIA_SQL_PORT, 1433 when unset); company PANTALLAS comes from the company template.
''' </summary>
Public Class PantallasTests
    Implements IDisposable

    Private Const Miembro As BindingFlags = BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public
    Private Shared Preparado As Boolean
    Private ReadOnly Abiertas As New List(Of Form)

    Private Shared Function Conexion(ByVal Catalogo As String) As String
        Dim Puerto As String = Environment.GetEnvironmentVariable("MELTAVIA_SQL_PORT")
        If String.IsNullOrEmpty(Puerto) Then Puerto = "1433"
        Return "Data Source=127.0.0.1," & Puerto & ";Initial Catalog=" & Catalogo & ";User ID=sa;Password=sa;Workstation ID=ADMIN"
    End Function

    Friend Shared Sub Ejecuta(ByVal Catalogo As String, ByVal Sentencia As String)
        Using Cn As New SqlConnection(Conexion(Catalogo)), Cmd As New SqlCommand(Sentencia, Cn)
            Cn.Open()
            Cmd.ExecuteNonQuery()
        End Using
    End Sub

    Private Shared Function Guion(ByVal Fichero As String) As String
        Dim Carpeta As New IO.DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
        While Not IO.File.Exists(IO.Path.Combine(Carpeta.FullName, "src", "WSOFYS-7", Fichero))
            Carpeta = Carpeta.Parent
        End While
        Return IO.Path.Combine(Carpeta.FullName, "src", "WSOFYS-7", Fichero)
    End Function

    ''' <summary>
    ''' Catalog CONFIG from CONFIG.SQL, and company PANTALLAS from the company template with a
    ''' customer; then the state a login into PANTALLAS as ADMIN leaves.
    ''' </summary>
    Friend Shared Sub Prepara()
        If Not Preparado Then
            Ejecuta("master", "IF DB_ID('CONFIG') IS NOT NULL DROP DATABASE CONFIG")
            Ejecuta("master", "CREATE DATABASE CONFIG")
            Dim Lote As New Text.StringBuilder
            For Each Linea As String In IO.File.ReadAllLines(Guion("CONFIG.SQL"))
                If Trim(Linea).ToUpper = "GO" Then
                    If Trim(Lote.ToString) <> "" Then Ejecuta("CONFIG", Lote.ToString)
                    Lote.Clear()
                Else
                    Lote.AppendLine(Linea)
                End If
            Next
            Ejecuta("master", "RESTORE DATABASE PANTALLAS FROM DISK = '" & Guion("VACIA12.bak") & "' WITH REPLACE")
            Ejecuta("PANTALLAS", "INSERT INTO CLI (CODCLI, NOMCLI, POBCLI, TELCLI) VALUES (1, 'CLIENTE UNO', 'LUGO', '900')")
            Preparado = True
        End If
        SqlServer = True
        Config_Sql = True
        Glo_Catalogo = "PANTALLAS"
        Glo_Usu = "ADMIN"
        SqlDatos = Conexion("PANTALLAS")
        Datos.Conecta(SqlDatos)
        Config_ConnSql = ""
        Ejecuta("PANTALLAS", "DELETE FROM CFGPRE")
        Get_Par(True)
        Carga_Tareas()
        Check_Ame(False)
        Carga_Teclado()
    End Sub

    Public Sub New()
        Prepara()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each Ventana As Form In Abiertas
            If Not Ventana.IsDisposed Then Ventana.Dispose()
        Next
    End Sub

    ''' <summary>Opens a screen as the program does and lets its first paint run.</summary>
    Private Function Abre(ByVal Pantalla As String) As FR_MANT
        Dim Panta As FR_MANT = Abre_Form(Pantalla, False, False)
        Abiertas.Add(Panta)
        Application.DoEvents()
        Return Panta
    End Function

    Private Shared Function Campo(Of T)(ByVal Panta As FR_MANT, ByVal Nombre As String) As T
        Return CType(GetType(FR_MANT).GetField(Nombre, Miembro).GetValue(Panta), T)
    End Function

    Private Shared Function Filas(ByVal Sentencia As String) As DataTable
        Dim Tabla As New DataTable
        Using Ad As New SqlDataAdapter(Sentencia, Conexion("CONFIG"))
            Ad.Fill(Tabla)
        End Using
        Return Tabla
    End Function

    ''' <summary>
    ''' J20: the start screen opens through Abre_Form from its CONFIG rows: its title, a button per
    ''' BOT row with its caption, its labels; it takes a slot of the registry; and, the licence
    ''' server refusing, every button but exit and about is disabled, as the screen's load says.
    ''' </summary>
    <Fact>
    Public Sub La_Pantalla_Principal_Se_Abre_Desde_Sus_Filas()
        Dim Panta As FR_MANT = Abre("PRINCIPAL")

        Assert.StartsWith("Menú principal", Panta.Text)
        Dim Botones As DataTable = Filas("SELECT NOMBOT, TXTBOT FROM BOT WHERE FRMBOT = 'PRINCIPAL'")
        For Each Fila As DataRow In Botones.Rows
            Assert.Equal(CStr(Fila("TXTBOT")), Panta.Boton(CStr(Fila("NOMBOT"))).Text)
        Next
        Assert.Equal("Meltavia", Panta.LabelText("TITULO"))

        Dim Id As Short = IForm("PRINCIPAL")
        Assert.NotEqual(-1, CInt(Id))
        Assert.Same(Panta, Forms(Id).Panta)

        Assert.False(Panta.Boton("CLIENTES").Enabled)
        Assert.True(Panta.Boton("ACERCADE").Enabled)
        Assert.True(Panta.Boton("HER-SAL").Enabled)
    End Sub

    ''' <summary>
    ''' The maintenance screen: the list's columns from SELFRM/NSEFRM, a text per TXT row (type,
    ''' length, grid), the lines grid from its LIS row, the lookup button; all disabled by the
    ''' licence check, and no search made.
    ''' </summary>
    <Fact>
    Public Sub La_Pantalla_De_Mantenimiento_Se_Monta_Con_Lista_Textos_Y_Lineas()
        Dim Panta As FR_MANT = Abre("M-CPC")

        Dim Lista As MiDataGrid = Campo(Of MiDataGrid)(Panta, "Lista")
        Dim Cabeceras = Lista.TableStyles(0).GridColumnStyles.Cast(Of DataGridColumnStyle).Select(Function(C) C.HeaderText).ToArray()
        Assert.Equal(New String() {"Doc", "Tipo", "Número", "Fecha", "Cliente"}, Cabeceras)

        For Each Fila As DataRow In Filas("SELECT NOMTXT, TIPTXT, MAXTXT, LISTXT FROM TXT WHERE FRMTXT = 'M-CPC'").Rows
            Dim Texto As MiTextbox = Panta.Texto(CStr(Fila("NOMTXT")))
            Assert.Equal(CStr(Fila("TIPTXT")), Texto.Tip)
            Assert.Equal(CInt(Fila("MAXTXT")), Texto.Max)
            Assert.Equal(CStr(Fila("LISTXT")), Texto.Lis)
            Assert.False(Texto.Enabled)
        Next

        Dim Lineas As MiDataGrid = Campo(Of MiDataGrid())(Panta, "Grid")(1)
        Assert.Equal("DPC", Lineas.Nombre)
        Assert.Equal("DPC", Lineas.Fic)
        Assert.False(Panta.Boton("ABRCLICPC").Enabled)
        Assert.True(Campo(Of Boolean)(Panta, "Sin_Licencia"))
        Assert.Equal(0, Campo(Of DataSet)(Panta, "ListaDs").Tables.Count)
    End Sub

    ''' <summary>
    ''' The user's presets (CFGPRE "TXT.screen.field.COLUMN") change the rows a screen is built
    ''' from; another user's presets don't.
    ''' </summary>
    <Fact>
    Public Sub Las_Preferencias_Del_Usuario_Cambian_La_Pantalla()
        Ejecuta("PANTALLAS", "INSERT INTO CFGPRE (USUCFGPRE, CLACFGPRE, VALCFGPRE) VALUES ('USU3', 'TXT.M-CLI.TELCLI.VISTXT', 'N')")
        Ejecuta("PANTALLAS", "INSERT INTO CFGPRE (USUCFGPRE, CLACFGPRE, VALCFGPRE) VALUES ('OTRO', 'TXT.M-CLI.POBCLI.VISTXT', 'N')")
        Glo_Usu = "USU3"
        Dim Panta As FR_MANT = Abre("M-CLI")

        Assert.False(Panta.Texto("TELCLI").VisSN)
        Assert.True(Panta.Texto("POBCLI").VisSN)
        Assert.True(Panta.Texto("NOMCLI").VisSN)
    End Sub

    ''' <summary>
    ''' A user's forbidden screens (preset PANTALLAS_NO): the start screen's button that opens one
    ''' is disabled for good (its Act becomes N), while the others keep theirs.
    ''' </summary>
    <Fact>
    Public Sub Los_Botones_De_Pantallas_Prohibidas_Quedan_Desactivados()
        Ejecuta("PANTALLAS", "INSERT INTO CFGPRE (USUCFGPRE, CLACFGPRE, VALCFGPRE) VALUES ('USU4', 'PANTALLAS_NO', 'M-ART,M-CPP')")
        Glo_Usu = "USU4"
        Dim Panta As FR_MANT = Abre("PRINCIPAL")

        Assert.Equal("N", Panta.Boton("ARTICULOS").Act)
        Assert.Equal("", Panta.Boton("CLIENTES").Act)
    End Sub

    ''' <summary>
    ''' A field linked to another table: a code that exists fills the linked field and marks the
    ''' link found; one that doesn't empties it and marks the link missing, which saving refuses.
    ''' </summary>
    <Fact>
    Public Sub El_Enlace_De_Un_Campo_Rellena_Y_Marca()
        Dim Panta As FR_MANT = Abre("M-CPC")
        Dim Haz_Enlazas As MethodInfo = GetType(FR_MANT).GetMethod("Haz_Enlazas", Miembro)

        Panta.Texto("CLICPC").Text = "1"
        Haz_Enlazas.Invoke(Panta, New Object() {Panta.Texto("CLICPC"), True, False})
        Assert.Equal("CLIENTE UNO", Panta.Texto("NOMCLI").Text)
        Assert.Equal("1", Panta.Texto("ENL_1CLI_CLICPC").Text)

        Panta.Texto("CLICPC").Text = "77"
        Haz_Enlazas.Invoke(Panta, New Object() {Panta.Texto("CLICPC"), True, False})
        Assert.Equal("", Panta.Texto("NOMCLI").Text)
        Assert.Equal("0", Panta.Texto("ENL_1CLI_CLICPC").Text)
    End Sub

    ''' <summary>A screen closed leaves the registry: its slot is free and IForm no longer finds it.</summary>
    <Fact>
    Public Sub Una_Pantalla_Cerrada_Deja_El_Registro()
        Dim Panta As FR_MANT = Abre("U-ACERCADE")
        Dim Id As Short = IForm("U-ACERCADE")
        Assert.NotEqual(-1, CInt(Id))

        Panta.Dispose()
        Assert.Equal(-1, CInt(IForm("U-ACERCADE")))
        Assert.Equal("X", Forms(Id).Estado)
    End Sub

End Class
