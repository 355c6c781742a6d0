Imports System.Data.SqlClient
Imports System.Reflection

''' <summary>
''' Screens built from the CONFIG catalog's rows: the opener, the screen registry, the loaders
''' with the user's presets and permissions, the licence check, and a field's link to another
''' table. CONFIG.SQL is loaded into catalog CONFIG of the SQL Server stand-in (127.0.0.1, port
''' MELTAVIA_SQL_PORT, 1433 when unset); company PANTALLAS comes from the company template.
''' </summary>
Public Class PantallasTests
    Implements IDisposable

    Private Const Miembro As BindingFlags = BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public
    Private Shared Preparado As Boolean
    Private ReadOnly Abiertas As New List(Of Form)

    ''' <summary>
    ''' Catalog CONFIG from CONFIG.SQL, and company PANTALLAS from the company template with a
    ''' customer; then the state a login into PANTALLAS as ADMIN leaves.
    ''' </summary>
    Friend Shared Sub Prepara()
        If Not Preparado Then
            Prepara_Config()
            Ejecuta("master", "RESTORE DATABASE PANTALLAS FROM DISK = '" & Fichero_Programa("VACIA12.bak") & "' WITH REPLACE")
            Ejecuta("PANTALLAS", "INSERT INTO CLI (CODCLI, NOMCLI, POBCLI, TELCLI, AGECLI, FPACLI) VALUES (1, 'CLIENTE UNO', 'LUGO', '900', 1, 1)")
            Preparado = True
        End If
        SqlServer = True
        Config_Sql = True
        Glo_Catalogo = "PANTALLAS"
        Glo_Usu = "ADMIN"
        SqlDatos = Conexion("PANTALLAS")
        Datos.Conecta(SqlDatos)
        Config_ConnSql = ""
        Avisa_Error = True
        Ejecutando_Tarea = False
        Ejecuta("PANTALLAS", "DELETE FROM CFGPRE")
        Get_Par(True)
        Carga_Tareas()
        Check_Ame(False)
        Carga_Teclado()
        ' The screens' configuration as the login loads it, afresh: other tests put their own keys in Clv.
        GetType(FR_INICIO).Assembly.GetType("Meltavia.Comun_Publico").GetField("Cargado_Para", BindingFlags.Static Or BindingFlags.NonPublic).SetValue(Nothing, "")
        Carga_Config_Pantallas()
    End Sub

    ''' <summary>The user: the next question of the program gets Respuesta; the messages it showed.</summary>
    Private ReadOnly Dialogos As New Contestador With {.Respuesta = DialogResult.No}

    Public Sub New()
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("es-ES")
        Prepara()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dialogos.Dispose()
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

    Private Shared Function Filas(ByVal Sentencia As String, Optional ByVal Catalogo As String = "CONFIG") As DataTable
        Dim Tabla As New DataTable
        Using Ad As New SqlDataAdapter(Sentencia, Conexion(Catalogo))
            Ad.Fill(Tabla)
        End Using
        Return Tabla
    End Function

    ''' <summary>
    ''' The start screen opens through Abre_Form from its CONFIG rows: its title, a button per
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

    ''' <summary>
    ''' A screen copied under a new name gets the source's rows; copied onto itself, even when the
    ''' user agrees to overwrite it, it is refused and keeps its rows.
    ''' </summary>
    <Fact>
    Public Sub Una_Pantalla_Copiada_Sobre_Si_Misma_Se_Conserva()
        Dim Panta As FR_MANT = Abre("U-ACERCADE")
        Dim Filas_De As Func(Of String, String) = Function(Nombre) String.Join(",", {"FRM", "LBL", "TXT", "BOT"}.Select(Function(T) Filas("SELECT COUNT(*) FROM " & T & " WHERE " & If(T = "FRM", "NOMFRM", "FRM" & T) & " = '" & Nombre & "'").Rows(0)(0).ToString()))
        Llama(Panta, "Copiar_Pantalla", "U-ACERCADE", "", "U-PRU-COP", "", False, False, True, "", "", "", "", "", "")
        Assert.Equal(Filas_De("U-ACERCADE"), Filas_De("U-PRU-COP"))

        Dialogos.Respuesta = DialogResult.Yes
        Llama(Panta, "Copiar_Pantalla", "U-PRU-COP", "", "U-PRU-COP", "", False, False, False, "", "", "", "", "", "")
        Assert.Equal(Filas_De("U-ACERCADE"), Filas_De("U-PRU-COP"))
        Assert.Contains("La pantalla final debe ser distinta de la inicial", Dialogos.Avisos)
    End Sub

    '--- Records. The licence server refuses every screen, so a screen opens with its
    '--- work stopped at the licence check; these tests begin behind it: they run what the screen's
    '--- load runs after the check, then press the buttons through the screen's own Boton_Click.

    Private Sub Llama(ByVal Panta As FR_MANT, ByVal Metodo As String, ByVal ParamArray Argumentos() As Object)
        GetType(FR_MANT).GetMethod(Metodo, Miembro).Invoke(Panta, Argumentos)
    End Sub

    Private Function Tras_La_Licencia(ByVal Pantalla As String) As FR_MANT
        Return Tras_La_Licencia(Abre(Pantalla), "")
    End Function

    ''' <summary>
    ''' Goes on past the check on a screen already open; Envio is the request to send a row back
    ''' that the screen was opened with, which the check discarded and the first paint would have
    ''' kept (FR_MANT.Dibujo.vb, Loc_Envio).
    ''' </summary>
    Private Function Tras_La_Licencia(ByVal Panta As FR_MANT, ByVal Envio As String) As FR_MANT
        If Envio <> "" Then
            GetType(FR_MANT).GetField("Loc_Envio", Miembro).SetValue(Panta, Envio)
            GetType(FR_MANT).GetField("Enviable", Miembro).SetValue(Panta, True)
        End If
        Llama(Panta, "Mk_Normal")
        Llama(Panta, "Mk_Enabled", False)
        Llama(Panta, "Tb_Consulta")
        Llama(Panta, "Busqueda_Defecto")
        Llama(Panta, "Selecciona", False, "", "", "", "")
        If Campo(Of DataSet)(Panta, "ListaDs").Tables(0).Rows.Count > 0 Then Llama(Panta, "Copy_Dt_Mk", True, False)
        GetType(FR_MANT).GetField("Cargando", Miembro).SetValue(Panta, False)
        Application.DoEvents()
        Return Panta
    End Function

    Private Sub Pulsa(ByVal Panta As FR_MANT, ByVal Boton As String)
        Llama(Panta, "Boton_Click", Panta.Boton(Boton), EventArgs.Empty)
        Application.DoEvents()
    End Sub

    Private Shared Function Clientes() As String
        Return String.Join(",", Filas("SELECT CODCLI, NOMCLI, POBCLI FROM CLI ORDER BY CODCLI", "PANTALLAS").Rows.Cast(Of DataRow).Select(Function(F) F(0) & "=" & RTrim(CStr(If(IsDBNull(F(1)), "", F(1)))) & "/" & RTrim(CStr(If(IsDBNull(F(2)), "", F(2))))))
    End Function

    Private Function Lista_Codigos(ByVal Panta As FR_MANT) As String
        Return String.Join(",", Campo(Of DataSet)(Panta, "ListaDs").Tables(0).Rows.Cast(Of DataRow).Select(Function(F) CStr(F(0))))
    End Function

    Private Sub Busca(ByVal Panta As FR_MANT, ByVal Texto As String, ByVal Valor As String)
        Pulsa(Panta, "HER-BUS")
        Panta.Texto(Texto).Text = Valor
        Pulsa(Panta, "HER-ACE")
    End Sub

    ''' <summary>
    ''' Searching with the > : * | conditions fills the list with the rows that meet them and
    ''' shows the first; the buttons and the + key move through them; a search that finds nothing
    ''' says so.
    ''' </summary>
    <Fact>
    Public Sub Buscar_Y_Recorrer_La_Lista()
        Ejecuta("PANTALLAS", "DELETE FROM CLI WHERE CODCLI <> 1")
        For Each Cliente In {"20, 'VEINTE', 'LUGO'", "21, 'VEINTIUNO', 'VIGO'", "30, 'TREINTA', 'LUGO'"}
            Ejecuta("PANTALLAS", "INSERT INTO CLI (CODCLI, NOMCLI, POBCLI) VALUES (" & Cliente & ")")
        Next
        Dim Panta As FR_MANT = Tras_La_Licencia("M-CLI")
        Assert.Equal("1,20,21,30", Lista_Codigos(Panta))
        Assert.Equal("1", Panta.Texto("CODCLI").Text)

        Busca(Panta, "CODCLI", ">20")
        Assert.Equal("21,30", Lista_Codigos(Panta))
        Assert.Equal("VEINTIUNO", RTrim(Panta.Texto("NOMCLI").Text))
        Pulsa(Panta, "HER-SIG")
        Assert.Equal("30", Panta.Texto("CODCLI").Text)
        Pulsa(Panta, "HER-PRI")
        Assert.Equal("21", Panta.Texto("CODCLI").Text)
        Llama(Panta, "FR_MANT_KeyDown", Panta, New KeyEventArgs(Keys.Add))
        Assert.Equal("30", Panta.Texto("CODCLI").Text)

        Busca(Panta, "CODCLI", "20:21")
        Assert.Equal("20,21", Lista_Codigos(Panta))
        Busca(Panta, "POBCLI", "LUGO")
        Assert.Equal("1,20,30", Lista_Codigos(Panta))
        Busca(Panta, "CODCLI", "1|30")
        Assert.Equal("1,30", Lista_Codigos(Panta))

        Busca(Panta, "CODCLI", ">999")
        Assert.Equal("", Lista_Codigos(Panta))
        Assert.Contains("NO HAY REGISTROS", Panta.Msg2.Text)
    End Sub

    ''' <summary>
    ''' New records are saved, with the agent and way of payment the template gives them (the
    ''' screen's hidden fields; FK_CLI_AGE, FK_CLI_FPA); one with the same key, or with no code, is
    ''' refused with the screen's message (and the company rule's, CLI_RESTRICCIONES); a change saves
    ''' the field changed; cancelling a change keeps the record; a delete asks first and does nothing
    ''' on No.
    ''' </summary>
    <Fact>
    Public Sub Altas_Cambios_Y_Bajas_De_Un_Registro()
        Ejecuta("PANTALLAS", "DELETE FROM CLI WHERE CODCLI <> 1")
        Dim Panta As FR_MANT = Tras_La_Licencia("M-CLI")

        Pulsa(Panta, "HER-ALT")
        Panta.Texto("CODCLI").Text = "40" : Panta.Texto("NOMCLI").Text = "CUARENTA" : Panta.Texto("POBCLI").Text = "LUGO"
        Pulsa(Panta, "HER-GRA")
        Panta.Texto("CODCLI").Text = "41" : Panta.Texto("NOMCLI").Text = "CUARENTA Y UNO"
        Pulsa(Panta, "HER-GRA")
        Assert.Equal("1=CLIENTE UNO/LUGO,40=CUARENTA/LUGO,41=CUARENTA Y UNO/", Clientes())
        Assert.Equal("1/1,1/1", String.Join(",", Filas("SELECT AGECLI, CAST(FPACLI AS INT) FROM CLI WHERE CODCLI > 1 ORDER BY CODCLI", "PANTALLAS").Rows.Cast(Of DataRow).Select(Function(F) F(0).ToString() & "/" & F(1).ToString())))

        Panta.Texto("CODCLI").Text = "40" : Panta.Texto("NOMCLI").Text = "OTRO"
        Pulsa(Panta, "HER-GRA")
        Assert.Contains("Cliente 40 ya existente", Panta.Msg2.Text)
        Panta.Texto("CODCLI").Text = ""
        Pulsa(Panta, "HER-GRA")
        Assert.Contains("Cliente  no se pudo grabar", Panta.Msg2.Text)
        Assert.Contains("CLI_RESTRICCIONES", String.Join(" ", Dialogos.Avisos))
        Assert.Equal("1=CLIENTE UNO/LUGO,40=CUARENTA/LUGO,41=CUARENTA Y UNO/", Clientes())
        Pulsa(Panta, "HER-CAN")

        Busca(Panta, "CODCLI", "40")
        Pulsa(Panta, "HER-MOD")
        Panta.Texto("POBCLI").Text = "TUI"
        Pulsa(Panta, "HER-GRA")
        Assert.Equal("1=CLIENTE UNO/LUGO,40=CUARENTA/TUI,41=CUARENTA Y UNO/", Clientes())
        Pulsa(Panta, "HER-MOD")
        Panta.Texto("POBCLI").Text = "VIGO"
        Pulsa(Panta, "HER-CAN")
        Assert.Equal("1=CLIENTE UNO/LUGO,40=CUARENTA/TUI,41=CUARENTA Y UNO/", Clientes())
        Assert.Equal("TUI", RTrim(Panta.Texto("POBCLI").Text))

        Dialogos.Respuesta = DialogResult.No
        Pulsa(Panta, "HER-BAJ")
        Assert.Contains("¿Desea eliminar Cliente 40 ?", Dialogos.Avisos)
        Assert.Equal("1=CLIENTE UNO/LUGO,40=CUARENTA/TUI,41=CUARENTA Y UNO/", Clientes())
        Dialogos.Respuesta = DialogResult.Yes
        Pulsa(Panta, "HER-BAJ")
        Busca(Panta, "CODCLI", "41")
        Pulsa(Panta, "HER-BAJ")
        Assert.Equal("1=CLIENTE UNO/LUGO", Clientes())
    End Sub

    Private Shared Function Numero(ByVal Valor As Object) As String
        Return If(IsDBNull(Valor), "NULL", CDbl(Valor).ToString())
    End Function

    ''' <summary>The order's lines in the database: line:article x quantity @ price /warehouse/units.</summary>
    Private Shared Function Lineas(Optional ByVal Pedido As Integer = 500) As String
        Return String.Join(",", Filas("SELECT LINDPC, CODDPC, CANDPC, PREDPC, ALMDPC, UNIDPC FROM DPC WHERE DOCDPC = 'PED' AND TIPDPC = '0' AND CDCDPC = " & Pedido & " ORDER BY LINDPC", "PANTALLAS").Rows.Cast(Of DataRow).Select(Function(F) F(0).ToString() & ":" & RTrim(F(1).ToString()) & "x" & Numero(F(2)) & "@" & Numero(F(3)) & "/" & F(4).ToString() & "/" & Numero(F(5))))
    End Function

    ''' <summary>The rows the lines grid holds: line:article.</summary>
    Private Function Lineas_Grid(ByVal Panta As FR_MANT) As String
        Return String.Join(",", Campo(Of DataSet())(Panta, "GridDs")(1).Tables(0).Rows.Cast(Of DataRow).Select(Function(F) F("LINDPC").ToString() & ":" & RTrim(F("CODDPC").ToString())))
    End Function

    ''' <summary>A key pressed in a line's field (GridText_KeyDown) or in the grid's own control (Text_KeyDown).</summary>
    Private Sub Tecla(ByVal Panta As FR_MANT, ByVal Texto As String, ByVal Clave As Keys)
        Llama(Panta, If(Texto.StartsWith("LISCTR_"), "Text_KeyDown", "GridText_KeyDown"), Panta.Texto(Texto), New KeyEventArgs(Clave))
        Application.DoEvents()
    End Sub

    ''' <summary>Types a line into the line being added, the article's field left as the focus leaves
    ''' it (its link runs), and Enter on the line's last field.</summary>
    Private Sub Escribe_Linea(ByVal Panta As FR_MANT, ByVal Linea As String, ByVal Articulo As String, ByVal Cantidad As String)
        Panta.Texto("LINDPC").Text = Linea
        Panta.Texto("CODDPC").Text = Articulo
        Llama(Panta, "GridText_LostFocus", Panta.Texto("CODDPC"), EventArgs.Empty)
        Panta.Texto("CANDPC").Text = Cantidad
        Tecla(Panta, "PREDPC", Keys.Enter)
    End Sub

    ''' <summary>Articles added on M-ART ("code|description|price").</summary>
    Private Sub Alta_Articulos(ByVal ParamArray Articulos() As String)
        Dim Panta As FR_MANT = Tras_La_Licencia("M-ART")
        For Each Articulo In Articulos
            Dim Partes = Articulo.Split("|"c)
            Pulsa(Panta, "HER-ALT")
            Panta.Texto("CODART").Text = Partes(0) : Panta.Texto("DESART").Text = Partes(1) : Panta.Texto("PV1ART").Text = Partes(2)
            Pulsa(Panta, "HER-GRA")
            Pulsa(Panta, "HER-CAN")
        Next
        Panta.Dispose()
    End Sub

    ''' <summary>
    ''' On a company as the template leaves it: two articles added on M-ART (the template's
    ''' family 1) and one's price changed; an order added on M-CPC (the template's agent and way of
    ''' payment, the customer's first address) and then, changing it, two lines typed as the user
    ''' does, each saved by Enter on its last field, which opens the next line: the grid keeps the
    ''' saved lines; a line taken from the grid is changed and keeps its warehouse and units; the
    ''' arrows move between lines; a line is deleted after asking (No keeps it); Grabar; then the
    ''' order with its lines, and the articles, are deleted.
    ''' </summary>
    <Fact>
    Public Sub Un_Pedido_Con_Sus_Lineas()
        Ejecuta("PANTALLAS", "DELETE FROM DPC")
        Ejecuta("PANTALLAS", "DELETE FROM CPC")
        Ejecuta("PANTALLAS", "DELETE FROM ART")
        Alta_Articulos("A1|ARTICULO UNO|3", "A2|ARTICULO DOS|10")
        Dim Articulos As FR_MANT = Tras_La_Licencia("M-ART")
        Busca(Articulos, "CODART", "A1")
        Pulsa(Articulos, "HER-MOD")
        Articulos.Texto("PV1ART").Text = "3,5"
        Pulsa(Articulos, "HER-GRA")
        Assert.Equal("A1/3,5/1,A2/10/1", String.Join(",", Filas("SELECT CODART, PV1ART, FAMART FROM ART ORDER BY CODART", "PANTALLAS").Rows.Cast(Of DataRow).Select(Function(F) RTrim(F(0).ToString()) & "/" & Numero(F(1)) & "/" & F(2).ToString())))

        Dim Panta As FR_MANT = Tras_La_Licencia("M-CPC")
        Pulsa(Panta, "HER-ALT")
        Panta.Texto("NUMCPC").Text = "500" : Panta.Texto("FECCPC").Text = "15/12/2026" : Panta.Texto("CLICPC").Text = "1"
        Llama(Panta, "Haz_Enlazas", Panta.Texto("CLICPC"), True, False)
        Pulsa(Panta, "HER-GRA")
        Assert.Equal("PED/0/500/1/1/1/1/P", String.Join("/", Filas("SELECT DOCCPC, TIPCPC, NUMCPC, CLICPC, DIECPC, CAST(FPACPC AS INT), AGECPC, ESTCPC FROM CPC", "PANTALLAS").Rows(0).ItemArray.Select(Function(V) Trim(V.ToString()))))
        Pulsa(Panta, "HER-CAN")

        Busca(Panta, "NUMCPC", "500")
        Pulsa(Panta, "HER-MOD")
        Llama(Panta, "Inserta_Linea", CShort(1))
        Escribe_Linea(Panta, "1", "A1", "2")
        Assert.Equal("1:A1x2@3,5/1/1", Lineas())
        Assert.Equal("1:A1,0:", Lineas_Grid(Panta))
        Escribe_Linea(Panta, "2", "A2", "1")
        Assert.Equal("1:A1x2@3,5/1/1,2:A2x1@10/1/1", Lineas())
        Assert.Equal("1:A1,2:A2,0:", Lineas_Grid(Panta))

        ' Up in the empty new line drops it and takes the last line, to be changed.
        Tecla(Panta, "LINDPC", Keys.Up)
        Assert.Equal("1:A1,2:A2", Lineas_Grid(Panta))
        Assert.Equal("2", Panta.Texto("LINDPC").Text)
        Panta.Texto("CANDPC").Text = "4"
        Tecla(Panta, "PREDPC", Keys.Enter)
        Assert.Equal("1:A1x2@3,5/1/1,2:A2x4@10/1/1", Lineas())
        Tecla(Panta, "LINDPC", Keys.Up)
        Tecla(Panta, "LISCTR_DPC", Keys.Up)
        Assert.Equal("1", Panta.Texto("LINDPC").Text)
        Tecla(Panta, "LISCTR_DPC", Keys.Down)
        Assert.Equal("2", Panta.Texto("LINDPC").Text)

        Dialogos.Respuesta = DialogResult.No
        Tecla(Panta, "LISCTR_DPC", Keys.B)
        Assert.Contains("¿Desea eliminar línea DPC: PED 0 500 2 ?", String.Join(" ", Dialogos.Avisos))
        Assert.Equal("1:A1x2@3,5/1/1,2:A2x4@10/1/1", Lineas())
        Dialogos.Respuesta = DialogResult.Yes
        Tecla(Panta, "LISCTR_DPC", Keys.B)
        Assert.Equal("1:A1x2@3,5/1/1", Lineas())
        Assert.Equal("1:A1", Lineas_Grid(Panta))
        Pulsa(Panta, "HER-GRA")
        Assert.Equal("PED/500/1/P", String.Join("/", Filas("SELECT DOCCPC, NUMCPC, CLICPC, ESTCPC FROM CPC", "PANTALLAS").Rows(0).ItemArray.Select(Function(V) Trim(V.ToString()))))
        Assert.Equal("1:A1x2@3,5/1/1", Lineas())

        Busca(Panta, "CODDPC", "A1")
        Assert.Equal("PED", Lista_Codigos(Panta))
        Pulsa(Panta, "HER-BAJ")
        Assert.Equal(0, Filas("SELECT * FROM CPC", "PANTALLAS").Rows.Count)
        Assert.Equal("", Lineas())

        For Each Articulo In {"A1", "A2"}
            Busca(Articulos, "CODART", Articulo)
            Pulsa(Articulos, "HER-BAJ")
        Next
        Assert.Equal(0, Filas("SELECT * FROM ART", "PANTALLAS").Rows.Count)
    End Sub

    ''' <summary>
    ''' A line the database refuses (its order was deleted meanwhile by another user, FK_DPC_CPC)
    ''' gets the code's message; the line is dropped from the grid, which goes on with a new line
    ''' for the user, and nothing is written.
    ''' </summary>
    <Fact>
    Public Sub Una_Linea_Rechazada_Se_Cancela()
        Ejecuta("PANTALLAS", "DELETE FROM DPC")
        Ejecuta("PANTALLAS", "DELETE FROM CPC")
        Ejecuta("PANTALLAS", "DELETE FROM ART")
        Ejecuta("PANTALLAS", "INSERT INTO ART (CODART, DESART, PV1ART) VALUES ('A1', 'ARTICULO UNO', 3)")
        Ejecuta("PANTALLAS", "INSERT INTO CPC (DOCCPC, TIPCPC, NUMCPC, FECCPC, CLICPC, DIECPC, FPACPC, AGECPC, ESTCPC) VALUES ('PED', '0', 501, '16/12/2026', 1, 1, 1, 1, 'P')")
        Dim Panta As FR_MANT = Tras_La_Licencia("M-CPC")
        Pulsa(Panta, "HER-MOD")
        Ejecuta("PANTALLAS", "DELETE FROM CPC")
        Llama(Panta, "Inserta_Linea", CShort(1))
        Escribe_Linea(Panta, "1", "A1", "2")
        Assert.Contains("SE INTENTA INSERTAR UNA LÍNEA DE UN PEDIDO QUE NO EXISTE", String.Join(" ", Dialogos.Avisos))
        Assert.Equal("", Lineas(501))
        Assert.Equal("0:", Lineas_Grid(Panta))
        Assert.Equal("", Panta.Texto("CODDPC").Text)
        Pulsa(Panta, "HER-CAN")
    End Sub

    ''' <summary>
    ''' + in a field of the lines grid moves to the next order once, however often the lines
    ''' were read before (going to an order reads them again).
    ''' </summary>
    <Fact>
    Public Sub El_Mas_En_Las_Lineas_Pasa_Un_Solo_Pedido()
        Ejecuta("PANTALLAS", "DELETE FROM DPC")
        Ejecuta("PANTALLAS", "DELETE FROM CPC")
        For Pedido = 511 To 514
            Ejecuta("PANTALLAS", "INSERT INTO CPC (DOCCPC, TIPCPC, NUMCPC, FECCPC, CLICPC, DIECPC, FPACPC, AGECPC, ESTCPC) VALUES ('PED', '0', " & Pedido & ", '16/12/2026', 1, 1, 1, 1, 'P')")
        Next
        Dim Panta As FR_MANT = Tras_La_Licencia("M-CPC")
        Pulsa(Panta, "HER-SIG")
        Pulsa(Panta, "HER-PRI")
        Assert.Equal("511", Panta.Texto("NUMCPC").Text)
        Dim Caja As Control = CType(Campo(Of MiDataGrid())(Panta, "Grid")(1).TableStyles(0).GridColumnStyles(0), FormattableTextBoxColumn).TextBox
        GetType(Control).GetMethod("OnKeyDown", Miembro).Invoke(Caja, {New KeyEventArgs(Keys.Add)})
        Application.DoEvents()
        Assert.Equal("512", Panta.Texto("NUMCPC").Text)
    End Sub

    ''' <summary>
    ''' A lookup. In a new order the customer's button opens the customers' screen with the
    ''' request to send the code back; there a customer is chosen and sent (HER-ENV); the screen
    ''' closes and the order's screen, activated again, takes the code into CLICPC and its link
    ''' fills the name. F4 in CLICPC presses the same button.
    ''' </summary>
    <Fact>
    Public Sub Una_Consulta_Devuelve_El_Cliente_Elegido()
        Ejecuta("PANTALLAS", "DELETE FROM CLI WHERE CODCLI <> 1")
        Ejecuta("PANTALLAS", "INSERT INTO CLI (CODCLI, NOMCLI, POBCLI) VALUES (20, 'VEINTE', 'LUGO')")
        Dim Pedidos As FR_MANT = Tras_La_Licencia("M-CPC")
        Pulsa(Pedidos, "HER-ALT")

        Pulsa(Pedidos, "ABRCLICPC")
        Dim Id As Short = IForm("M-CLI")
        Assert.NotEqual(-1, CInt(Id))
        Dim Clientes As FR_MANT = Forms(Id).Panta
        Abiertas.Add(Clientes)
        ' The button's request, as ENLBOT and CAMBOT make it: this screen, the one opened, 0 (a
        ' request), then the field to fill here and the field to take there.
        Tras_La_Licencia(Clientes, "M-CPC|M-CLI|0|CLICPC|CODCLI")
        Assert.True(Clientes.Boton("HER-ENV").Enabled)

        Busca(Clientes, "CODCLI", "20")
        Assert.Equal("20", Clientes.Texto("CODCLI").Text)
        Pulsa(Clientes, "HER-ENV")
        Assert.True(Clientes.IsDisposed)
        Assert.Equal(-1, CInt(IForm("M-CLI")))
        Espera_Activa(Pedidos)
        Assert.Equal("", Comm_Envio)
        Assert.Equal("20", Pedidos.Texto("CLICPC").Text)
        Llama(Pedidos, "Haz_Enlazas", Pedidos.Texto("CLICPC"), True, False)
        Assert.Equal("VEINTE", RTrim(Pedidos.Texto("NOMCLI").Text))

        ' F4 acts on the field the focus is in (Text_GotFocus records it; the test's window gets no
        ' focus of its own under the X server it runs on).
        Llama(Pedidos, "Text_GotFocus", Pedidos.Texto("CLICPC"), EventArgs.Empty)
        Llama(Pedidos, "FR_MANT_KeyDown", Pedidos, New KeyEventArgs(Keys.F4))
        Application.DoEvents()
        Id = IForm("M-CLI")
        Assert.NotEqual(-1, CInt(Id))
        Abiertas.Add(Forms(Id).Panta)
        Pulsa(Pedidos, "HER-CAN")
    End Sub

End Class
