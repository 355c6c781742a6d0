Imports System.Data.SqlClient
Imports System.Reflection

''' <summary>
''' The action names that the program's own code sends (ENLACE-C-A, DESDOB-CFA, LINDPCFRUT, TAC-LINDAC,
''' TPV-FR-PRE, RECALC-PRE, COMPROBAR-, DESACTIVAR) or that the designer's catalogue documents
''' (COPIAR-DOC, COPIAR-ESC, COPIAR-TAR, MEDIDA-DES, REC-SALDOS, GRAB-REGIS), each pressed from a
''' button of the test screen U-PRU-FUN, whose CONFIG rows the set-up writes, on company FUNCIONES
''' restored from the company template. The buttons are pressed behind the licence check, as AccionesTests does.
''' </summary>
Public Class FuncionesTests
    Implements IDisposable

    Private Const Miembro As BindingFlags = BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public
    Private Shared Preparado As Boolean
    Private ReadOnly Abiertas As New List(Of Form)
    Private ReadOnly Usuario As Contestador

    ''' <summary>The fields (name, type, length, format) and buttons (name, actions) of the screen.</summary>
    Private Shared ReadOnly Campos As String(,) = {
        {"DOCCPC", "A", "3", ""}, {"TIPCPC", "A", "1", ""}, {"NUMCPC", "N", "8", "0"}, {"VA2CPC", "N", "8", "0"}, {"ESTCPC", "A", "1", ""},
        {"NUMERO", "N", "8", "0"}, {"ARTICULO", "A", "15", ""}, {"DESTINO", "A", "15", ""}, {"CLIENTE", "N", "6", "0"},
        {"MATDES", "A", "15", ""}, {"MEDDES", "N", "10", "2"}, {"IMPDES", "N", "12", "2"},
        {"DOCCAC", "A", "3", ""}, {"TIPCAC", "A", "1", ""}, {"NUMCAC", "N", "8", "0"}, {"CLICAC", "N", "6", "0"}, {"EMPCAC", "A", "8", ""},
        {"CODDAC", "A", "15", ""}, {"DESDAC", "A", "65", ""}, {"PREDAC", "N", "12", "2"}, {"KOUDAC", "A", "1", ""}, {"TARMESA", "A", "1", ""}}

    Private Shared ReadOnly Botones As String(,) = {
        {"ENLACE", "(FUN-ENLACE-C-A=" & Enlace("CPC", "PED", "CAC", "ALB", "@NUMCPC", "0", "0", "", "") & ")"},
        {"PARCIAL", "(FUN-ENLACE-C-A=" & Enlace("CPC", "PED", "CAC", "ALB", "@NUMCPC", "20", "1", "@VA2CPC", "A") & ")"},
        {"FACTURA", "(FUN-ENLACE-C-A=" & Enlace("CAC", "ALB", "???", "FAC", "@VA2CPC", "0", "0", "", "") & ")"},
        {"COPIADOC", "(FUN-COPIAR-DOC=E|PED|0|@NUMCPC|E|PED|0|@NUMERO)"},
        {"COPIAESC", "(FUN-COPIAR-ESC=@ARTICULO|@DESTINO)"},
        {"COPIATAR", "(FUN-COPIAR-TAR=@CLIENTE|@DESTINO|@ARTICULO)"},
        {"MEDIDA", "(FUN-MEDIDA-DES=@MATDES|@MEDDES|#IMPDES)"},
        {"SALDOS", "(FUN-REC-SALDOS=)"},
        {"RECPRE", "(FUN-RECALC-PRE=(FUN-CALC-FECHA=!HOY|-|360)|!HOY|S|||)"},
        {"DESDOB", "(FUN-DESDOB-CFA=FAB|0|@NUMERO|1)"},
        {"LINFRUT", "(FUN-LINDPCFRUT=@DOCCPC|@TIPCPC|@NUMCPC)"},
        {"PRECIO", "(FUN-TPV-FR-PRE=@CODDAC)"},
        {"LINDAC", "(FUN-TAC-LINDAC=)"},
        {"DESACT", "(FUN-DESACTIVAR=)"},
        {"COMPRUEBA", "(FUN-COMPROBAR-=)"},
        {"MAL", "(FUN-ENLACE-CA=CPC|PED)"},
        {"APUNTE", "(FUN-GRAB-REGIS=DAS;TIPDAS|ASIDAS|LINDAS|CUEDAS|COADAS|IMPDAS|FECDAS;;1|1|2|7|H|25|(FUN-CALC-FECHA=!HOY|-|10))"}}

    ''' <summary>The 35 fields of an ENLACE-C-A as the program's callers write it: source, target, the
    ''' numbers, link kind E, the date of today, the partial line, its units and target, the selection.</summary>
    Private Shared Function Enlace(Cdc As String, Doc As String, Cdc_Fin As String, Doc_Fin As String, Numero As String, Linea As String, Unidades As String,
                                   Destino As String, Seleccion As String) As String
        Dim C(34) As String
        C(0) = Cdc : C(1) = Doc : C(2) = "0" : C(3) = Cdc_Fin : C(4) = Doc_Fin : C(5) = "0" : C(6) = Numero : C(7) = Numero
        C(21) = "E" : C(27) = "!HOY" : C(28) = Linea : C(29) = Unidades : C(30) = Destino : C(31) = Seleccion : C(32) = "0"
        Return String.Join("|", C.Select(Function(S) If(S, "")))
    End Function

    ''' <summary>
    ''' The screen's rows in CONFIG, company FUNCIONES from the template with what a user would have
    ''' entered (an agent, a payment method, customers, one blocked; a family, articles with their
    ''' stock rows; orders; and what each test adds), and the state a login into it as ADMIN leaves.
    ''' </summary>
    Public Sub New()
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("es-ES")
        If Not Preparado Then
            Prepara_Config()
            For Each Tabla As String In {"FRM", "TXT", "LBL", "BOT", "LIS"}
                Ejecuta("CONFIG", "DELETE FROM " & Tabla & " WHERE " & If(Tabla = "FRM", "NOMFRM", "FRM" & Tabla) & " = 'U-PRU-FUN'")
            Next
            Ejecuta("CONFIG", "INSERT INTO FRM (NOMFRM, TITFRM, POSFRM, TAXFRM, TAYFRM) VALUES ('U-PRU-FUN', 'Prueba de funciones', '1', 1000, 700)")
            For I As Integer = 0 To Campos.GetUpperBound(0)
                Ejecuta("CONFIG", String.Format("INSERT INTO LBL (FRMLBL, NOMLBL, TXTLBL, POXLBL, POYLBL, TAXLBL, TAYLBL, ORDLBL) VALUES ('U-PRU-FUN', '{0}', '{0}', {1}, {2}, 90, 20, {3})",
                                                Campos(I, 0), 10 + (I \ 11) * 300, 12 + (I Mod 11) * 28, I + 1))
                Ejecuta("CONFIG", String.Format("INSERT INTO TXT (FRMTXT, NOMTXT, TIPTXT, POXTXT, POYTXT, TAXTXT, TAYTXT, MAXTXT, ORDTXT, FORTXT) VALUES ('U-PRU-FUN', '{0}', '{1}', {2}, {3}, 180, 22, {4}, {5}, '{6}')",
                                                Campos(I, 0), Campos(I, 1), 105 + (I \ 11) * 300, 10 + (I Mod 11) * 28, Campos(I, 2), I + 1, Campos(I, 3)))
            Next
            For I As Integer = 0 To Botones.GetUpperBound(0)
                Ejecuta("CONFIG", String.Format("INSERT INTO BOT (FRMBOT, NOMBOT, TXTBOT, ACCBOT, POXBOT, POYBOT, TAXBOT, TAYBOT, ORDBOT) VALUES ('U-PRU-FUN', '{0}', '{0}', '{1}', {2}, {3}, 110, 30, {4})",
                                                Botones(I, 0), Botones(I, 1).Replace("'", "''"), 10 + (I Mod 8) * 120, 580 + (I \ 8) * 40, I + 1))
            Next
            Ejecuta("CONFIG", "INSERT INTO LIS (FRMLIS, NOMLIS, FICLIS, SELLIS, NSELIS, TSELIS, CORLIS, POXLIS, POYLIS, TAXLIS, TAYLIS, ORDLIS) VALUES ('U-PRU-FUN', 'DPC', 'DPC', " &
                              "'DOCDPC|TIPDPC|CDCDPC|LINDPC|CODDPC|CANDPC|CA1DPC', 'Doc|Tipo|Pedido|Línea|Artículo|Cantidad|Servida', '40|35|60|45|90|70|70', 'LINDPC', 610, 10, 380, 250, 1)")
            Ejecuta("CONFIG", "INSERT INTO LIS (FRMLIS, NOMLIS, FICLIS, SELLIS, NSELIS, TSELIS, CONLIS, CORLIS, POXLIS, POYLIS, TAXLIS, TAYLIS, ORDLIS) VALUES ('U-PRU-FUN', 'DAC', 'DAC', " &
                              "'DOCDAC|TIPDAC|CDCDAC|LINDAC|CODDAC|CANDAC|PREDAC', 'Doc|Tipo|Ticket|Línea|Artículo|Cantidad|Precio', '40|35|60|45|90|70|70', " &
                              "'DOCDAC|''@DOCCAC''|TIPDAC|''@TIPCAC''|CDCDAC|@NUMCAC', 'LINDAC', 610, 280, 380, 250, 2)")

            Ejecuta("master", "RESTORE DATABASE FUNCIONES FROM DISK = '" & Fichero_Programa("VACIA12.bak") & "' WITH REPLACE")
            For Each Sentencia As String In {
                "INSERT INTO AGE (CODAGE, NOMAGE) VALUES (7, 'TIENDA')",
                "INSERT INTO FPA (CODFPA, DESFPA, ESTFPA) VALUES (7, 'TRANSFERENCIA', 'A')",
                "INSERT INTO CLI (CODCLI, NOMCLI, AGECLI, FPACLI) VALUES (1, 'CLIENTE UNO', 7, 7)",
                "INSERT INTO CLI (CODCLI, NOMCLI, AGECLI, FPACLI, BLQCLI) VALUES (2, 'CLIENTE BLOQUEADO', 7, 7, 'S')",
                "INSERT INTO CLI (CODCLI, NOMCLI, AGECLI, FPACLI) VALUES (3, 'CLIENTE TRES', 7, 7)",
                "INSERT INTO CLI (CODCLI, NOMCLI, AGECLI, FPACLI, TARCLI) VALUES (5, 'CLIENTE CINCO', 7, 7, 1)",
                "INSERT INTO FAM (CODFAM, NOMFAM) VALUES (7, 'FERRETERIA')",
                "INSERT INTO ART (CODART, DESART, FAMART, PV1ART, UPCART) VALUES ('A1', 'ARTICULO UNO', 7, 2, 1)",
                "INSERT INTO ART (CODART, DESART, FAMART, PV1ART, UPCART) VALUES ('A2', 'ARTICULO DOS', 7, 10, 6)",
                "INSERT INTO ART (CODART, DESART, FAMART, PV1ART) VALUES ('A3', 'ARTICULO TRES', 7, 4)",
                "INSERT INTO ART (CODART, DESART, FAMART, UPCART, MEDART) VALUES ('M1', 'PERFIL DE 6 M', 7, 12, 6)",
                "INSERT INTO ARA (ARTARA, ALMARA, LOTARA) VALUES ('A1', 1, '')",
                "INSERT INTO ARA (ARTARA, ALMARA, LOTARA) VALUES ('A2', 1, '')"}
                Ejecuta("FUNCIONES", Sentencia)
            Next
            ' Orders: 1 (linked whole), 2 of the blocked customer, 3 (linked a line at a time), 5
            ' (copied into the empty 6), 7 (its lines shown).
            For Each Pedido As Integer In {1, 2, 3, 5, 6, 7}
                Ejecuta("FUNCIONES", "INSERT INTO CPC (DOCCPC, TIPCPC, NUMCPC, CLICPC, AGECPC, FPACPC, DIECPC, FECCPC, ESTCPC, BAICPC, DCOCPC, DESCPC, DPPCPC, NRECPC, SRECPC) " &
                                     "VALUES ('PED', '0', " & Pedido & ", " & If(Pedido = 2, 2, 1) & ", 7, 7, 1, '01/03/2024', 'P', 0, 0, 0, 0, '', '')")
                If Pedido = 6 Then Continue For
                Ejecuta("FUNCIONES", "INSERT INTO DPC (DOCDPC, TIPDPC, CDCDPC, LINDPC, CODDPC, DESDPC, CANDPC, CA1DPC, PREDPC, TOTDPC, ALMDPC, LOTDPC, DT1DPC, DT2DPC, DT3DPC, PESDPC, UNIDPC) " &
                                     "VALUES ('PED', '0', " & Pedido & ", 10, 'A1', 'ARTICULO UNO', 5, 0, 2, 10, 1, '', 0, 0, 0, 0, 1)")
                Ejecuta("FUNCIONES", "INSERT INTO DPC (DOCDPC, TIPDPC, CDCDPC, LINDPC, CODDPC, DESDPC, CANDPC, CA1DPC, PREDPC, TOTDPC, ALMDPC, LOTDPC, DT1DPC, DT2DPC, DT3DPC, PESDPC, UNIDPC) " &
                                     "VALUES ('PED', '0', " & Pedido & ", 20, 'A2', 'ARTICULO DOS', 3, 0, 10, 30, 1, '', 0, 0, 0, 0, 1)")
            Next
            Preparado = True
        End If
        SqlServer = True
        Config_Sql = True
        Glo_Catalogo = "FUNCIONES"
        Glo_Usu = "ADMIN"
        SqlDatos = Conexion("FUNCIONES")
        Datos.Conecta(SqlDatos)
        Config_ConnSql = ""
        Ejecutando_Tarea = False
        Glo_Automatico = False
        Comm_Envio = ""
        Comm_Par4 = ""
        Comm_Par5 = ""
        Get_Par(True)
        Carga_Teclado()
        Usuario = New Contestador(DialogResult.OK)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Usuario.Dispose()
        For Each Ventana As Form In Abiertas
            If Not Ventana.IsDisposed Then Ventana.Dispose()
        Next
    End Sub

    Private Function Abre() As FR_MANT
        Dim Panta As FR_MANT = Abre_Form("U-PRU-FUN", False, False)
        Abiertas.Add(Panta)
        Application.DoEvents()
        ' Behind the licence check, as a licensed load leaves the screen.
        GetType(FR_MANT).GetField("Sin_Licencia", Miembro).SetValue(Panta, False)
        GetType(FR_MANT).GetField("Cargando", Miembro).SetValue(Panta, False)
        Return Panta
    End Function

    ''' <summary>Presses a button as the program does (BOT-), with the fields given first.</summary>
    Private Shared Sub Pulsa(ByVal Panta As FR_MANT, ByVal Boton As String, ByVal ParamArray Pares() As String)
        For I As Integer = 0 To Pares.Length - 1 Step 2
            Panta.Texto(Pares(I)).Text = Pares(I + 1)
        Next
        Panta.Boton(Boton).Enabled = True
        Panta.Procesa_Acciones("(BOT-" & Boton & ")")
        Application.DoEvents()
    End Sub

    Private Shared Function Lee(ByVal Sentencia As String) As DataTable
        Dim Tabla As New DataTable
        Using Ad As New SqlDataAdapter(Sentencia, Conexion("FUNCIONES"))
            Ad.Fill(Tabla)
        End Using
        Return Tabla
    End Function

    Private Shared Function Uno(ByVal Sentencia As String) As Object
        Return Ejecuta("FUNCIONES", Sentencia)
    End Function

    ''' <summary>
    ''' ENLACE-C-A, as the callers send it: order 1 becomes a delivery note numbered by counter 2, with
    ''' the order's lines, the order served (CA1) and done (X) with the note's number in VA2, on the
    ''' screen too; a note the type change makes next takes the counter's next number. The note
    ''' becomes an invoice numbered by its series counter (none yet: told, nothing made) and is done in
    ''' turn. An order of a blocked customer is refused with the code's message and nothing is written.
    ''' </summary>
    <Fact>
    Public Sub Un_Pedido_Pasa_A_Albaran_Y_El_Albaran_A_Factura()
        Dim Panta As FR_MANT = Abre()

        Pulsa(Panta, "ENLACE", "NUMCPC", "1")

        Dim Numero As Integer = CInt(Uno("SELECT NUMCAC FROM CAC WHERE DOCCAC = 'ALB' AND VD0CAC = 'PED' AND VD2CAC = 1"))
        Assert.Contains("Generado documento ALB - " & Numero, Usuario.Avisos)
        Dim Albaran As DataRow = Lee("SELECT * FROM CAC WHERE DOCCAC = 'ALB' AND NUMCAC = " & Numero).Rows(0)
        Assert.Equal(1, CInt(Albaran("CLICAC")))
        Assert.Equal("P", CStr(Albaran("ESTCAC")))
        Assert.Equal(40.0, CDbl(Albaran("BAICAC")))
        Dim Lineas As DataTable = Lee("SELECT LINDAC, CODDAC, CANDAC, TOTDAC FROM DAC WHERE DOCDAC = 'ALB' AND CDCDAC = " & Numero & " ORDER BY LINDAC")
        Assert.Equal({"A1", "A2"}, Lineas.Rows.Cast(Of DataRow).Select(Function(F) CStr(F("CODDAC"))).ToArray())
        Assert.Equal({5.0, 3.0}, Lineas.Rows.Cast(Of DataRow).Select(Function(F) CDbl(F("CANDAC"))).ToArray())
        Dim Pedido As DataRow = Lee("SELECT ESTCPC, VA2CPC FROM CPC WHERE NUMCPC = 1").Rows(0)
        Assert.Equal("X", CStr(Pedido("ESTCPC")))
        Assert.Equal(Numero, CInt(Pedido("VA2CPC")))
        Assert.Equal(0, CInt(Uno("SELECT COUNT(*) FROM DPC WHERE CDCDPC = 1 AND CA1DPC <> CANDPC")))
        Assert.Equal(Numero, CInt(Valor(Panta.TextoText("VA2CPC"))))
        Assert.Equal(Numero, CInt(Uno("SELECT NUMACU FROM ACU WHERE DRNACU = 2")))
        Uno("INSERT INTO CAC (DOCCAC, TIPCAC, NUMCAC, CLICAC, AGECAC, FPACAC, DIECAC, FECCAC, ESTCAC, BAICAC, DCOCAC, DESCAC, DPPCAC, NRECAC, SRECAC) " &
            "VALUES ('ALB', '1', 5, 1, 7, 7, 1, '01/03/2024', 'P', 0, 0, 0, 0, '', '')")
        Llama(Panta, "Cambia_Tipo_Albaran_Cliente_10", "", "ALB", "1", "5")
        Assert.Equal(CStr(Numero + 1), Trim(CStr(Uno("SELECT NRECAC FROM CAC WHERE TIPCAC = '1' AND NUMCAC = 5"))))
        Assert.Equal(Numero + 1, CInt(Uno("SELECT NUMACU FROM ACU WHERE DRNACU = 2")))

        Pulsa(Panta, "FACTURA")
        Assert.Contains("El contador SERIE-FAC0- está a cero. Indique una numeración", Usuario.Avisos)
        Assert.Equal(0, CInt(Uno("SELECT COUNT(*) FROM CFC")))
        Uno("INSERT INTO ACU (DRNACU, NUMACU, DESACU) VALUES (30, 700, 'SERIE-FAC0-')")
        Pulsa(Panta, "FACTURA")

        Dim Factura As DataRow = Lee("SELECT * FROM CFC WHERE DOCCFC = 'FAC' AND VD0CFC = 'ALB' AND VD2CFC = " & Numero).Rows(0)
        Assert.Equal(701, CInt(Factura("NUMCFC")))
        Assert.Equal(40.0, CDbl(Factura("BAICFC")))
        Assert.Equal(2, CInt(Uno("SELECT COUNT(*) FROM DFC WHERE DOCDFC = 'FAC' AND CDCDFC = " & CInt(Factura("NUMCFC")))))
        Assert.Equal("X", CStr(Uno("SELECT ESTCAC FROM CAC WHERE DOCCAC = 'ALB' AND NUMCAC = " & Numero)))

        Dim Albaranes As Integer = CInt(Uno("SELECT COUNT(*) FROM CAC"))
        Pulsa(Panta, "ENLACE", "NUMCPC", "2")
        Assert.Contains(Usuario.Avisos, Function(A) A.Contains("CLIENTE BLOQUEADO bloqueado"))
        Assert.Equal(Albaranes, CInt(Uno("SELECT COUNT(*) FROM CAC")))
        Assert.Equal("P", CStr(Uno("SELECT ESTCPC FROM CPC WHERE NUMCPC = 2")))
    End Sub

    ''' <summary>
    ''' The partial link the delivery and reception routines send: a unit of line 20 of order 3 at a
    ''' time goes to the same delivery note (the first link leaves its number in VA2CPC, which the
    ''' second names), the line counts both and the order stays pending.
    ''' </summary>
    <Fact>
    Public Sub Una_Linea_Se_Sirve_Por_Partes_En_El_Mismo_Albaran()
        Dim Panta As FR_MANT = Abre()

        Pulsa(Panta, "PARCIAL", "NUMCPC", "3", "VA2CPC", "")
        Pulsa(Panta, "PARCIAL")

        Dim Numero As Integer = CInt(Valor(Panta.TextoText("VA2CPC")))
        Dim Lineas As DataTable = Lee("SELECT CODDAC, CANDAC FROM DAC WHERE DOCDAC = 'ALB' AND CDCDAC = " & Numero)
        Assert.Equal(2, Lineas.Rows.Count)
        Assert.All(Lineas.Rows.Cast(Of DataRow), Sub(F) Assert.Equal("A2", CStr(F("CODDAC"))))
        Assert.Equal(2.0, CDbl(Uno("SELECT CA1DPC FROM DPC WHERE CDCDPC = 3 AND LINDPC = 20")))
        Assert.Equal(0.0, CDbl(Uno("SELECT CA1DPC FROM DPC WHERE CDCDPC = 3 AND LINDPC = 10")))
        Assert.Equal("P", CStr(Uno("SELECT ESTCPC FROM CPC WHERE NUMCPC = 3")))
        Assert.Empty(Usuario.Avisos)
    End Sub

    ''' <summary>
    ''' COPIAR-DOC copies the lines of order 5 into order 6, whose totals follow; a document that
    ''' does not exist is told and nothing is copied.
    ''' </summary>
    <Fact>
    Public Sub El_Detalle_De_Un_Documento_Se_Copia_En_Otro()
        Dim Panta As FR_MANT = Abre()

        Pulsa(Panta, "COPIADOC", "NUMCPC", "5", "NUMERO", "6")

        Assert.Equal(2, CInt(Uno("SELECT COUNT(*) FROM DPC WHERE CDCDPC = 6")))
        Assert.Equal(40.0, CDbl(Uno("SELECT BAICPC FROM CPC WHERE NUMCPC = 6")))
        Assert.Equal(2, CInt(Uno("SELECT COUNT(*) FROM DPC WHERE CDCDPC = 5")))

        Pulsa(Panta, "COPIADOC", "NUMCPC", "5", "NUMERO", "99")
        Assert.Contains("AVISO: No existe el documento PED-0-99", Usuario.Avisos)
        Assert.Equal(0, CInt(Uno("SELECT COUNT(*) FROM DPC WHERE CDCDPC = 99")))
    End Sub

    ''' <summary>
    ''' COPIAR-ESC gives article A3 the bill of materials of A1, and COPIAR-TAR customer 3 the prices
    ''' of customer 1 (of one article, then of all); a destination that does not exist is told and
    ''' nothing is copied.
    ''' </summary>
    <Fact>
    Public Sub Los_Escandallos_Y_Las_Tarifas_Se_Copian()
        Uno("INSERT INTO DES (ARTDES, LINDES, MATDES, CANDES, CLIDES, TIPDES) VALUES ('A1', 10, 'A2', 2, 0, '0')")
        Uno("INSERT INTO CLN (CLICLN, ARTCLN, PRECLN) VALUES (1, 'A1', 1.5)")
        Uno("INSERT INTO CLN (CLICLN, ARTCLN, PRECLN) VALUES (1, 'A2', 9)")
        Dim Panta As FR_MANT = Abre()

        Pulsa(Panta, "COPIAESC", "ARTICULO", "A1", "DESTINO", "A3")
        Dim Escandallo As DataRow = Lee("SELECT MATDES, CANDES FROM DES WHERE ARTDES = 'A3'").Rows(0)
        Assert.Equal("A2", CStr(Escandallo("MATDES")))
        Assert.Equal(2.0, CDbl(Escandallo("CANDES")))

        Pulsa(Panta, "COPIATAR", "CLIENTE", "1", "DESTINO", "3", "ARTICULO", "A1")
        Assert.Equal(1.5, CDbl(Uno("SELECT PRECLN FROM CLN WHERE CLICLN = 3 AND ARTCLN = 'A1'")))
        Assert.Equal(1, CInt(Uno("SELECT COUNT(*) FROM CLN WHERE CLICLN = 3")))
        Pulsa(Panta, "COPIATAR", "ARTICULO", "")
        Assert.Equal(2, CInt(Uno("SELECT COUNT(*) FROM CLN WHERE CLICLN = 3")))

        Pulsa(Panta, "COPIAESC", "DESTINO", "NOEXISTE")
        Assert.Contains("Artículo NOEXISTE no existe", Usuario.Avisos)
        Assert.Equal(0, CInt(Uno("SELECT COUNT(*) FROM DES WHERE ARTDES = 'NOEXISTE'")))
        Pulsa(Panta, "COPIATAR", "DESTINO", "999")
        Assert.Contains("Cliente 999 no existe", Usuario.Avisos)
        Assert.Equal(0, CInt(Uno("SELECT COUNT(*) FROM CLN WHERE CLICLN = 999")))
    End Sub

    ''' <summary>MEDIDA-DES: a material of 6 m costing 12, used at 2 m, costs 4 in the field named;
    ''' a material that does not exist leaves the field as it was.</summary>
    <Fact>
    Public Sub La_Medida_Corrige_El_Importe_Del_Material()
        Dim Panta As FR_MANT = Abre()

        Pulsa(Panta, "MEDIDA", "MATDES", "M1", "MEDDES", "2", "IMPDES", "")
        Assert.Equal(4.0, Valor(Panta.TextoText("IMPDES")))

        Pulsa(Panta, "MEDIDA", "MATDES", "NADA", "IMPDES", "7")
        Assert.Equal(7.0, Valor(Panta.TextoText("IMPDES")))
    End Sub

    ''' <summary>
    ''' RECALC-PRE, as the BRALETRO-RECPRE task sends it, works the ledger's months of the last 360
    ''' days out again from the journal, and leaves an older month as it was (without its S it does
    ''' nothing); REC-SALDOS works out the whole journal. Both log the run for the reminder at login.
    ''' A line GRAB-REGIS writes without PUNDAS takes the template's default N.
    ''' </summary>
    <Fact>
    Public Sub Los_Saldos_Se_Rehacen_Desde_El_Diario()
        Dim Reciente As Date = Today.AddDays(-10), Antigua As Date = Today.AddDays(-400)
        Uno("INSERT INTO MAE (CLVMAE, NOMMAE) VALUES ('7', 'VENTAS')")
        Uno("INSERT INTO CAS (TIPCAS, ASICAS, FECCAS) VALUES ('1', 1, '" & Format(Reciente, "dd/MM/yyyy") & "')")
        Uno("INSERT INTO CAS (TIPCAS, ASICAS, FECCAS) VALUES ('1', 2, '" & Format(Antigua, "dd/MM/yyyy") & "')")
        Uno("INSERT INTO DAS (TIPDAS, ASIDAS, LINDAS, CUEDAS, COADAS, IMPDAS, FECDAS) VALUES ('1', 1, 1, '7', 'H', 100, '" & Format(Reciente, "dd/MM/yyyy") & "')")
        Uno("INSERT INTO DAS (TIPDAS, ASIDAS, LINDAS, CUEDAS, COADAS, IMPDAS, FECDAS) VALUES ('1', 2, 1, '7', 'D', 30, '" & Format(Antigua, "dd/MM/yyyy") & "')")
        Uno("INSERT INTO PRE (ANOPRE, CUEPRE, DEOPRE_" & Format(Antigua.Month, "00") & ") VALUES (" & Antigua.Year & ", '7', 999)")
        Dim Panta As FR_MANT = Abre()
        Dim Haber As String = "SELECT HEOPRE_" & Format(Reciente.Month, "00") & " FROM PRE WHERE CUEPRE = '7' AND ANOPRE = " & Reciente.Year
        Dim Debe As String = "SELECT DEOPRE_" & Format(Antigua.Month, "00") & " FROM PRE WHERE CUEPRE = '7' AND ANOPRE = " & Antigua.Year
        Pulsa(Panta, "APUNTE")
        Assert.Equal("N", Uno("SELECT PUNDAS FROM DAS WHERE LINDAS = 2"))

        Panta.Procesa_Acciones("(FUN-RECALC-PRE=01/01/2000|!HOY|N|||)")
        Assert.Null(Uno(Haber))

        Pulsa(Panta, "RECPRE")
        Assert.Equal(125.0, CDbl(Uno(Haber)))
        Assert.Equal(999.0, CDbl(Uno(Debe)))

        Pulsa(Panta, "SALDOS")
        Assert.Equal(30.0, CDbl(Uno(Debe)))
        Assert.Equal(125.0, CDbl(Uno(Haber)))
        Assert.Equal(2, CInt(Uno("SELECT COUNT(*) FROM CTS WHERE ACCCTS = 'RECALC-SALDOS'")))
    End Sub

    ''' <summary>
    ''' DESDOB-CFA, as the production routines send it: an order that makes 3 units of A2 keeps one
    ''' and two new orders of one unit each name it as their origin, the weight shared, each with its
    ''' materials costed (price and unit cost) and its flags (IMPDF1, IMPDF2) as they were; an order
    ''' that does not exist changes nothing.
    ''' </summary>
    <Fact>
    Public Sub La_Orden_De_Fabricacion_Se_Desdobla_En_Unidades()
        Uno("INSERT INTO DES (ARTDES, LINDES, MATDES, CANDES, CLIDES, TIPDES) VALUES ('A2', 10, 'M1', 2, 0, '0')")
        Uno("INSERT INTO CFA (DOCCFA, TIPCFA, NUMCFA, ESTCFA, FECCFA, ORICFA, CLICFA) VALUES ('FAB', '0', 1, 'P', '01/03/2024', 1, 1)")
        Uno("INSERT INTO DF1 (DOCDF1, TIPDF1, CFADF1, LINDF1, CODDF1, CANDF1, PESDF1, ALMDF1, FECDF1) VALUES ('FAB', '0', 1, 10, 'A2', 3, 6, 1, '01/03/2024')")
        Dim Panta As FR_MANT = Abre()

        Pulsa(Panta, "DESDOB", "NUMERO", "1")

        Dim Lineas As DataTable = Lee("SELECT CFADF1, CANDF1, PESDF1, CD2CFA FROM DF1 INNER JOIN CFA ON DOCCFA = DOCDF1 AND TIPCFA = TIPDF1 AND NUMCFA = CFADF1 ORDER BY CFADF1")
        Assert.Equal(3, Lineas.Rows.Count)
        Assert.All(Lineas.Rows.Cast(Of DataRow), Sub(F) Assert.Equal(1.0, CDbl(F("CANDF1"))))
        Assert.All(Lineas.Rows.Cast(Of DataRow), Sub(F) Assert.Equal(2.0, CDbl(F("PESDF1"))))
        Assert.Equal({2, 3}, Lineas.Rows.Cast(Of DataRow).Where(Function(F) CInt(F("CFADF1")) <> 1).Select(Function(F) CInt(F("CFADF1"))).ToArray())
        Assert.All(Lineas.Rows.Cast(Of DataRow).Where(Function(F) CInt(F("CFADF1")) <> 1), Sub(F) Assert.Equal(1, CInt(F("CD2CFA"))))
        Assert.Equal(3, CInt(Uno("SELECT COUNT(*) FROM DF1 WHERE PVPDF1 = 24 AND IMPDF1 = 'S'")))
        Assert.Equal(3, CInt(Uno("SELECT COUNT(*) FROM DF2 WHERE CODDF2 = 'M1' AND CANDF2 = 2 AND PREDF2 = 12 AND IMPDF2 = 'S'")))

        Pulsa(Panta, "DESDOB", "NUMERO", "99")
        Assert.Equal(3, CInt(Uno("SELECT COUNT(*) FROM CFA")))
    End Sub

    ''' <summary>LINDPCFRUT, as the preparation screen sends it, shows the lines of the order named in
    ''' the list DPC; an order with no lines shows none.</summary>
    <Fact>
    Public Sub Las_Lineas_Del_Pedido_Se_Muestran()
        Dim Panta As FR_MANT = Abre()
        Dim Lista As Func(Of DataTable) = Function() CType(GetType(FR_MANT).GetField("GridDs", Miembro).GetValue(Panta), DataSet())(CInt(Panta.Gi("DPC"))).Tables(0)

        Pulsa(Panta, "LINFRUT", "DOCCPC", "PED", "TIPCPC", "0", "NUMCPC", "7")
        Assert.Equal({10, 20}, Lista().Rows.Cast(Of DataRow).Select(Function(F) CInt(F("LINDPC"))).ToArray())
        Assert.All(Lista().Rows.Cast(Of DataRow), Sub(F) Assert.Equal(7, CInt(F("CDCDPC"))))

        Pulsa(Panta, "LINFRUT", "NUMCPC", "6")
        Assert.Equal(0, Lista().Rows.Count)
    End Sub

    ''' <summary>
    ''' The touch till: TPV-FR-PRE puts the customer's own price of the article in PREDAC; TAC-LINDAC
    ''' opens a ticket of the till's employee with that line and adds the next one to it, the list
    ''' showing them. An unknown article gets no price, and with no article no line is written.
    ''' </summary>
    <Fact>
    Public Sub La_Caja_Pone_Precio_Y_Anade_Lineas_Al_Ticket()
        Uno("INSERT INTO CLN (CLICLN, ARTCLN, PRECLN) VALUES (5, 'A1', 1.25)")
        Dim Panta As FR_MANT = Abre()

        Pulsa(Panta, "PRECIO", "CODDAC", "A1", "DESDAC", "ARTICULO UNO", "CLICAC", "5", "EMPCAC", "ANA", "NUMCAC", "")
        Assert.Equal(1.25, Valor(Panta.TextoText("PREDAC")))
        Pulsa(Panta, "LINDAC")
        Pulsa(Panta, "LINDAC")

        Dim Ticket As Integer = CInt(Valor(Panta.TextoText("NUMCAC")))
        Dim Cabecera As DataRow = Lee("SELECT ESTCAC, EMPCAC, CLICAC, BAICAC FROM CAC WHERE DOCCAC = 'TIC' AND NUMCAC = " & Ticket).Rows(0)
        Assert.Equal("O", CStr(Cabecera("ESTCAC")))
        Assert.Equal("ANA", Trim(CStr(Cabecera("EMPCAC"))))
        Assert.Equal(5, CInt(Cabecera("CLICAC")))
        Assert.Equal(2.5, CDbl(Cabecera("BAICAC")))
        Dim Lineas As DataTable = Lee("SELECT LINDAC, CODDAC, CANDAC, PREDAC FROM DAC WHERE DOCDAC = 'TIC' AND CDCDAC = " & Ticket & " ORDER BY LINDAC")
        Assert.Equal({10, 20}, Lineas.Rows.Cast(Of DataRow).Select(Function(F) CInt(F("LINDAC"))).ToArray())
        Assert.All(Lineas.Rows.Cast(Of DataRow), Sub(F) Assert.Equal(1.25, CDbl(F("PREDAC"))))
        Assert.Equal(2, CType(GetType(FR_MANT).GetField("GridDs", Miembro).GetValue(Panta), DataSet())(CInt(Panta.Gi("DAC"))).Tables(0).Rows.Count)

        Pulsa(Panta, "PRECIO", "CODDAC", "NOHAY", "PREDAC", "")
        Assert.Equal("", Panta.TextoText("PREDAC"))
        Pulsa(Panta, "LINDAC", "CODDAC", "")
        Assert.Equal(2, CInt(Uno("SELECT COUNT(*) FROM DAC WHERE DOCDAC = 'TIC' AND CDCDAC = " & Ticket)))
    End Sub

    ''' <summary>
    ''' The pair around a transfer: after DESACTIVAR a line of an article that does not exist gets
    ''' in; after COMPROBAR- the integrity rules hold again and such a line is refused.
    ''' </summary>
    <Fact>
    Public Sub Las_Reglas_Se_Desactivan_Y_Se_Comprueban()
        Dim Mala As String = "INSERT INTO DPC (DOCDPC, TIPDPC, CDCDPC, LINDPC, CODDPC, CANDPC, PREDPC, TOTDPC, ALMDPC, DT1DPC, DT2DPC, DT3DPC, PESDPC, UNIDPC) VALUES ('PED', '0', 6, {0}, 'NOEXISTE', 1, 0, 0, 1, 0, 0, 0, 0, 1)"
        Dim Panta As FR_MANT = Abre()
        Assert.ThrowsAny(Of SqlException)(Sub() Uno(String.Format(Mala, 90)))

        Pulsa(Panta, "DESACT")
        Uno(String.Format(Mala, 91))
        Assert.Equal(1, CInt(Uno("SELECT COUNT(*) FROM DPC WHERE CODDPC = 'NOEXISTE'")))

        Pulsa(Panta, "COMPRUEBA")
        Uno("DELETE FROM DPC WHERE CODDPC = 'NOEXISTE'")
        Assert.ThrowsAny(Of SqlException)(Sub() Uno(String.Format(Mala, 92)))
    End Sub

    ''' <summary>A name written wrong (ENLACE-CA) is no function: "Instrucción errónea", nothing done.</summary>
    <Fact>
    Public Sub Un_Nombre_Mal_Escrito_Es_Instruccion_Erronea()
        Dim Panta As FR_MANT = Abre()
        Dim Albaranes As Integer = CInt(Uno("SELECT COUNT(*) FROM CAC"))

        Pulsa(Panta, "MAL")

        Assert.Contains(Usuario.Avisos, Function(A) A.Contains("Instrucción errónea"))
        Assert.Equal(Albaranes, CInt(Uno("SELECT COUNT(*) FROM CAC")))
    End Sub

End Class
