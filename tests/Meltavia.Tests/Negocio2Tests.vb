''' <summary>
''' More business routines (measurements, collections and payments, transfers, labels, the scale,
''' mail, the FTP data copy, files and images in the database, tables from another company) through
''' the program's own routines, as its screens and actions reach them, on company NEGOCIO
''' restored from the template (the set-up of module Negocio); the program's folders in a folder of
''' the test's own.
''' </summary>
Public Class Negocio2Tests
    Implements IDisposable

    Private ReadOnly Carpeta As String = Path.Combine(Path.GetTempPath(), "negocio2-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly AppDrive_Antes As String = AppDrive
    Private ReadOnly WsofysPath_Antes As String = WsofysPath
    Private ReadOnly Glo_Path_Antes As String = Glo_Path

    Public Sub New()
        Abre_Empresa()
        AppDrive = Carpeta
        WsofysPath = Carpeta & "\WSOFYS-7"
        Glo_Path = Carpeta & "\SOFYSDAT\NEGOCIO\"
        Directory.CreateDirectory(WsofysPath)
        Directory.CreateDirectory(Glo_Path)
    End Sub

    ''' <summary>Another company, NEGOCIO2B, from the template, with customers 7 and 8 of its own
    ''' agent and way of payment and an article B1.</summary>
    Private Shared Sub Otra_Empresa()
        E("RESTORE DATABASE NEGOCIO2B FROM DISK = '" & Fichero_Programa("VACIA12.bak") & "' WITH REPLACE", "master")
        For Each Sentencia As String In {"INSERT INTO AGE (CODAGE, NOMAGE) VALUES (7, 'VENTAS')", "INSERT INTO FPA (CODFPA, DESFPA, ESTFPA) VALUES (7, 'CONTADO', 'A')",
                                         "INSERT INTO FAM (CODFAM, NOMFAM) VALUES (7, 'GENERAL')", "INSERT INTO CLI (CODCLI, NOMCLI, AGECLI, FPACLI, IVACLI) VALUES (7, 'SIETE', 7, 7, 'S')",
                                         "INSERT INTO CLI (CODCLI, NOMCLI, AGECLI, FPACLI, IVACLI) VALUES (8, 'OCHO', 7, 7, 'N')", "INSERT INTO ART (CODART, DESART, FAMART) VALUES ('B1', 'DE LA OTRA', 7)"}
            E(Sentencia, "NEGOCIO2B")
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Ejecutando_Tarea = False
        AppDrive = AppDrive_Antes
        WsofysPath = WsofysPath_Antes
        Glo_Path = Glo_Path_Antes
        Directory.Delete(Carpeta, True)
    End Sub

    ''' <summary>The measurements of a customer's works in a period become one delivery
    ''' note numbered by counter 2, one line per article and price with the summed quantity, its
    ''' reference naming the period; a second run finds that reference and makes no other.</summary>
    <Fact>
    Public Sub Albaran_Desde_Mediciones()
        Alta_Cliente(1)
        E("INSERT INTO ACU (DRNACU, NUMACU, DESACU) VALUES (2, 40, 'ALBARANES')")
        Alta_Articulo("A1", "LADRILLO")
        ' The measurements' lines name no article of their own: the company's article "-".
        Alta_Articulo("-", "VARIOS")
        E("INSERT INTO CCO (CODCCO, DESCCO, CLICCO) VALUES ('OBRA1', 'OBRA UNO', 1)")
        E("INSERT INTO CMED (NUMCMED, CCOCMED, FECCMED, ESTCMED) VALUES (1, 'OBRA1', '10/01/2025', 'P')")
        E("INSERT INTO CMED (NUMCMED, CCOCMED, FECCMED, ESTCMED) VALUES (2, 'OBRA1', '20/01/2025', 'P')")
        E("INSERT INTO CMED (NUMCMED, CCOCMED, FECCMED, ESTCMED) VALUES (3, 'OBRA1', '20/02/2025', 'P')")
        E("INSERT INTO DMED (NUMDMED, LINDMED, OPEDMED, SUBDMED, ARTDMED, DIXDMED, DIYDMED, DIZDMED, PORDMED, CANDMED, PREDMED) VALUES (1, 10, 0, '', 'A1', 0, 0, 0, 0, 3, 12.5)")
        E("INSERT INTO DMED (NUMDMED, LINDMED, OPEDMED, SUBDMED, ARTDMED, DIXDMED, DIYDMED, DIZDMED, PORDMED, CANDMED, PREDMED) VALUES (2, 10, 0, '', 'A1', 0, 0, 0, 0, 2, 12.5)")
        E("INSERT INTO DMED (NUMDMED, LINDMED, OPEDMED, SUBDMED, ARTDMED, DIXDMED, DIYDMED, DIZDMED, PORDMED, CANDMED, PREDMED) VALUES (3, 10, 0, '', 'A1', 0, 0, 0, 0, 7, 12.5)")
        Using Dialogos As New Contestador, Panta As New FR_MANT
            Llama(Panta, "Genera_Albaran_Desde_Dmed", "01/01/2025", "31/01/2025", "1", "1", "", "")
            Llama(Panta, "Genera_Albaran_Desde_Dmed", "01/01/2025", "31/01/2025", "1", "1", "", "")
            Assert.Contains(Dialogos.Avisos, Function(A) A.Contains("ya había sido generado"))
        End Using
        Assert.Equal(1, CInt(E("SELECT COUNT(*) FROM CAC")))
        Assert.Equal("DME20250101:20250131", Trim(CStr(E("SELECT NRECAC FROM CAC WHERE NUMCAC = 41"))))
        Assert.Equal(5D, CDec(E("SELECT CANDAC FROM DAC WHERE CDCDAC = 41 AND CCODAC = 'OBRA1'")))
        Assert.Equal(62.5D, CDec(E("SELECT TOTDAC FROM DAC WHERE CDCDAC = 41")))
        Assert.Equal(75.63D, CDec(E("SELECT TOTCAC FROM CAC WHERE NUMCAC = 41")))
    End Sub

    ''' <summary>The action HAZ-COBROS loads the pending collections that meet its condition
    ''' into the user's CO1 with what is still owed (amount less what was paid, plus the charges
    ''' when they go to the customer, SGA S), their notice and their invoice's exchange rate, then
    ''' the pending advances of those customers; what the user had left pending is cleared first,
    ''' and advances stay out of the first pass. HAZ-PAGOS- loads the pending payments into PA1
    ''' the same way; a paid one stays out.</summary>
    <Fact>
    Public Sub Carga_Los_Cobros_Y_Pagos_Pendientes()
        Alta_Cliente(1)
        Alta_Cliente(2)
        E("INSERT INTO MAE (CLVMAE, NOMMAE) VALUES ('4300000001', 'CLIENTES')")
        Dim Recibo = Sub(Doc As String, Num As Integer, Cli As Integer, Imp As Integer, Pag As Integer, Sga As String, Gas As String) E("INSERT INTO CAR (DOCCAR, TIPCAR, CDCCAR, NRCCAR, CLICAR, CUECAR, BDECAR, ESTCAR, FPACAR, AGECAR, AVICAR, FEVCAR, IMPCAR, PAGCAR, SGACAR, GASCAR) VALUES ('" & Doc & "', '0', " & Num & ", 1, " & Cli & ", '4300000001', 'B1', 'P', 7, 7, 'LLAMAR ANTES', '10/03/2025', " & Imp & ", " & Pag & ", '" & Sga & "', " & Gas & ")")
        Recibo("FAC", 7, 1, 100, 30, "S", "2.5")
        Recibo("FAC", 9, 1, 20, 0, "N", "4")
        Recibo("FAC", 8, 2, 50, 0, "N", "0")
        Recibo("ANT", 3, 1, 0, 40, "N", "0")
        E("INSERT INTO CFC (DOCCFC, TIPCFC, NUMCFC, CLICFC, DIECFC, FPACFC, AGECFC, FECCFC, ESTCFC, BAICFC, DCOCFC, DESCFC, DPPCFC, NRECFC, SRECFC, CAMCFC) VALUES ('FAC', '0', 7, 1, 1, 7, 7, '10/02/2025', 'P', 100, 0, 0, 0, '', '', 1.1)")
        E("INSERT INTO CO1 (USUCO1, CODCO1, DOCCO1, ESTCCO1, IMPCO1) VALUES ('ADMIN', 1, 'FAC', 'P', 5)")
        E("INSERT INTO MAE (CLVMAE, NOMMAE) VALUES ('4000000001', 'PROVEEDORES')")
        E("INSERT INTO PRO (CODPRO, NOMPRO, AGEPRO, FPAPRO) VALUES (1, 'PROVEEDOR 1', 7, 7)")
        Dim Pago = Sub(Num As Integer, Est As String) E("INSERT INTO CPR (DOCCPR, TIPCPR, CDPCPR, NRCCPR, PROCPR, CUECPR, BDECPR, ESTCPR, FPACPR, SRECPR, FEVCPR, IMPCPR, PAGCPR, SGACPR, GASCPR) VALUES ('FAC', '0', " & Num & ", 1, 1, '4000000001', 'B1', '" & Est & "', 7, 'F-" & Num & "', '15/03/2025', 60, 10, 'N', 0)")
        Pago(4, "P")
        Pago(5, "X")
        E("INSERT INTO CFP (DOCCFP, TIPCFP, NUMCFP, PROCFP, DIECFP, FPACFP, FECCFP, ESTCFP, BAICFP, DCOCFP, DESCFP, DPPCFP, NRECFP, SRECFP, CAMCFP) VALUES ('FAC', '0', 4, 1, 1, 7, '15/02/2025', 'P', 60, 0, 0, 0, '', '', 1.2)")
        Using Panta As New FR_MANT
            Panta.Procesa_Funcion("(FUN-HAZ-COBROS=ESTCAR < 'X' AND CLICAR = 1)")
            Panta.Procesa_Funcion("(FUN-HAZ-PAGOS-=ESTCPR < 'X')")
        End Using
        Assert.Equal(3, CInt(E("SELECT COUNT(*) FROM CO1")))
        Assert.Equal(72.5D, CDec(E("SELECT IRECO1 FROM CO1 WHERE DOCCO1 = 'FAC' AND CDCCO1 = 7")))
        Assert.Equal("LLAMAR ANTES|1.1", CStr(E("SELECT CAST(AVICO1 AS VARCHAR) + '|' + CAST(CAST(CAMCO1 AS FLOAT) AS VARCHAR) FROM CO1 WHERE CDCCO1 = 7")))
        Assert.Equal(20D, CDec(E("SELECT IRECO1 FROM CO1 WHERE DOCCO1 = 'FAC' AND CDCCO1 = 9")))
        Assert.Equal(7, CInt(E("SELECT CONCO1 FROM CO1 WHERE CDCCO1 = 7")))
        Assert.Equal(-40D, CDec(E("SELECT IRECO1 FROM CO1 WHERE DOCCO1 = 'ANT'")))
        Assert.Equal("4|50|1.2|F-4", CStr(E("SELECT CAST(CDPPA1 AS VARCHAR) + '|' + CAST(CAST(IREPA1 AS FLOAT) AS VARCHAR) + '|' + CAST(CAST(CAMPA1 AS FLOAT) AS VARCHAR) + '|' + RTRIM(JUSPA1) FROM PA1")))
    End Sub

    ''' <summary>The action PROCESATRA runs the company's transfer of that code (CFGTRA) for
    ''' the administrator the login marked: its start instructions on this company, then the rows
    ''' its source query reads in another company under the action's condition, saved into its
    ''' table here; a code with no transfer gets the code's notice and NO. A transfer to an
    ''' FTP file writes the rows into the file it sends, with no error box.</summary>
    <Fact>
    Public Sub Traspaso_Desde_Otra_Empresa()
        Otra_Empresa()
        Alta_Cliente(1)
        E("INSERT INTO CFGTRA (CODCFGTRA, DESCFGTRA, EN1CFGTRA, EN2CFGTRA, EN3CFGTRA, SA1CFGTRA, SA2CFGTRA, SA3CFGTRA, GRACFGTRA, TIPCFGTRA, INICFGTRA, OBSCFGTRA) VALUES ('CLI-OTRA', 'CLIENTES DE LA OTRA', " &
          "'SQLSERVER|" & Glo_Dns & "|NEGOCIO2B|sa|sa', 'CLI', 'SELECT CODCLI, NOMCLI, AGECLI, FPACLI FROM CLI', '', 'CLI', 'CODCLI,NOMCLI,AGECLI,FPACLI', '', '', 'UPDATE CLI SET NOMCLI = ''ANTES'' WHERE CODCLI = 1', '')")
        Using Dialogos As New Contestador, Panta As New FR_MANT
            Assert.Equal("SI", Panta.Procesa_Funcion("(FUN-PROCESATRA=CLI-OTRA|CODCLI > 7)"))
            Assert.Equal("NO", Panta.Procesa_Funcion("(FUN-PROCESATRA=NO-EXISTE|)"))
            Assert.Contains("Código trasvase NO-EXISTE no encontrado", Dialogos.Avisos)
            ' The file's path is upper-cased, as the program reads it; errors are shown, as in a
            ' user's session. The screen is not loaded: IdPantalla 0.
            Forms(0).Panta = Panta
            Directory.CreateDirectory("/MELTAVIA_PRUEBAS")
            Ejecutando_Tarea = False
            Avisa_Error = True
            E("INSERT INTO CFGTRA (CODCFGTRA, EN2CFGTRA, EN3CFGTRA, SA1CFGTRA, SA2CFGTRA, SA3CFGTRA) VALUES ('CLI-FTP', 'CLI', 'CODCLI', 'FTP|', '/MELTAVIA_PRUEBAS\CLI.TXT', 'CODCLI,NOMCLI')")
            Panta.Procesa_Funcion("(FUN-PROCESATRA=CLI-FTP|CODCLI = 1)")
            Assert.DoesNotContain(Dialogos.Avisos, Function(A) A.Contains("1=0"))
        End Using
        Assert.Equal({"CODCLI" & vbTab & "NOMCLI", "1" & vbTab & "ANTES"}, File.ReadAllLines("/MELTAVIA_PRUEBAS/CLI.TXT"))
        File.Delete("/MELTAVIA_PRUEBAS/CLI.TXT")
        Assert.Equal("OCHO", Trim(CStr(E("SELECT NOMCLI FROM CLI WHERE CODCLI = 8"))))
        Assert.Equal(0, CInt(E("SELECT COUNT(*) FROM CLI WHERE CODCLI = 7")))
        Assert.Equal("ANTES", Trim(CStr(E("SELECT NOMCLI FROM CLI WHERE CODCLI = 1"))))
    End Sub

    ''' <summary>The action IMPRIMEEAN fills the label format once per label the user has
    ''' queued, with its article's data, in its own customer's language where that format exists, and
    ''' hands the file to the company's print command (Par IMPETIBAT; here a script that stands
    ''' in for the printer and keeps what it is sent).</summary>
    <Fact>
    Public Sub Etiquetas_Del_Usuario_A_La_Impresora()
        Alta_Cliente(1)
        Alta_Cliente(2)
        E("UPDATE CLI SET IDICLI = 'EN' WHERE CODCLI = 2")
        Alta_Articulo("A1", "TOMATE")
        E("INSERT INTO ETX (CODETX, USUETX, ARTETX, CANETX, LOTETX, CLIETX) VALUES (1, 'ADMIN', 'A1', 2, 'L-77', 1)")
        E("INSERT INTO ETX (CODETX, USUETX, ARTETX, CANETX, LOTETX, CLIETX) VALUES (2, 'ADMIN', 'A1', 1, 'L-78', 2)")
        E("INSERT INTO ETX (CODETX, USUETX, ARTETX, CANETX, LOTETX, CLIETX) VALUES (3, 'OTRO', 'A1', 1, 'L-79', 1)")
        E("INSERT INTO ETX (CODETX, USUETX, ARTETX, CANETX, LOTETX, CLIETX) VALUES (4, 'ADMIN', 'A1', 1, 'L-80', 1)")
        File.WriteAllLines(Glo_Path & "ETIQ.TXT", {"^XA", "^FD!D-DESART^FS", "^FD!D-LOTETX^FS", "^XZ"})
        File.WriteAllLines(Glo_Path & "ETIQEN.TXT", {"^XA", "^FDLOT !D-LOTETX^FS", "^XZ"})
        Dim Impresora As String = Path.Combine(Carpeta, "impresora.prn")
        File.WriteAllText(Path.Combine(Carpeta, "imprime.sh"), "#!/bin/sh" & vbLf & "cat ""$(echo ""$1"" | tr '\\' /)"" > " & Impresora & ".tmp && mv " & Impresora & ".tmp " & Impresora & vbLf)
        Process.Start("chmod", "+x " & Path.Combine(Carpeta, "imprime.sh")).WaitForExit()
        E("INSERT INTO PAR (USUPAR, CODPAR, VALPAR) VALUES ('XTODOS', 'IMPETIBAT', '" & Path.Combine(Carpeta, "imprime.sh") & "')")
        Get_Par(False)
        Using Panta As New FR_MANT
            Panta.Procesa_Funcion("(FUN-IMPRIMEEAN=" & Glo_Path & "ETIQ.TXT)")
        End Using
        Dim Espera As Date = Now.AddSeconds(10)
        While Not File.Exists(Impresora) AndAlso Now < Espera
            Threading.Thread.Sleep(100)
        End While
        Assert.Equal({"^XA", "^FDTOMATE^FS", "^FDL-77" & Space(16) & "^FS", "^XZ", "^XA", "^FDLOT L-78" & Space(16) & "^FS", "^XZ", "^XA", "^FDTOMATE^FS", "^FDL-80" & Space(16) & "^FS", "^XZ"}, File.ReadAllLines(Impresora))
    End Sub

    ''' <summary>A shell script of the test's folder that the program runs as its print or
    ''' exchange command; the paths it is handed are Windows paths. An exchange program stays up
    ''' until the program closes it, as the scale's does.</summary>
    Private Function Guion(ByVal Nombre As String, ByVal ParamArray Lineas() As String) As String
        Dim Fichero As String = Path.Combine(Carpeta, Nombre)
        File.WriteAllText(Fichero, "#!/bin/sh" & vbLf & String.Join(vbLf, Lineas) & vbLf)
        Process.Start("chmod", "+x " & Fichero).WaitForExit()
        Return Fichero
    End Function

    ''' <summary>Sending the products to a Bizerba scale writes the exchange file, one line
    ''' per article with a scale PLU (price with its VAT, in the fixed-digit form the scale reads),
    ''' signals it and runs the exchange program (here a script in the scale's place that takes the
    ''' files), and notes on the scale's row what was sent.</summary>
    <Fact>
    Public Sub Envia_Los_Articulos_A_La_Balanza_Bizerba()
        Dim Balanzas As String = Carpeta & "/BIZERBA/BALANZAS"
        Directory.CreateDirectory(Balanzas & "/TO BIZERBA")
        Dim Recibido As String = Path.Combine(Carpeta, "balanza01.txt")
        Guion("BIZERBA/BALANZAS/BIZERBASOFYS.BAT", "cd " & Balanzas & "/'TO BIZERBA'", "mv Product_enviar.txt " & Recibido, "rm enviar.txt", "exec sleep 30")
        E("INSERT INTO BAL (CODBAL, DESBAL, MODBAL, ACTBAL, DNSBAL, PUEBAL, PVPBAL) VALUES ('01', 'MOSTRADOR', 'BIZERBA', 'S', '127.0.0.1', '1025', '1')")
        E("INSERT INTO ART (CODART, DESART, PV1ART, IVAART, FAMART, CO1ART, REDART, KOUART, TE1ART) VALUES ('A1', 'TERNERA', 10, '1', 7, 'PLU000123', 2, 'K', 'FILETE')")
        E("INSERT INTO ART (CODART, DESART, PV1ART, IVAART, FAMART, CO1ART, REDART, KOUART, TE1ART) VALUES ('A2', 'SIN PLU', 5, '1', 7, '', 2, 'U', '')")
        File.WriteAllText(Balanzas & "/BIZERBA01.XML", "<config/>")
        Using Panta As New FR_MANT
            Dim Id As Short = Forms.Nuevo("U-BIZERBA")
            Forms(Id).Panta = Panta
            Bizerba.Bizerba_Enviar_Datos(Id, "", "N", "01", "01")
            Forms(Id).Estado = "X"
        End Using
        Assert.Equal({"0|000123|000123|1|7|0|0001210|0|0|0|0|0|0|1|0|1|FILETE" & Space(9) & "|"}, File.ReadAllLines(Recibido))
        Assert.StartsWith("Enviados 1 artículos", CStr(E("SELECT DUEBAL FROM BAL WHERE CODBAL = '01'")))
    End Sub

    ''' <summary>A mail server on this machine for one session: it takes what it is sent and
    ''' keeps the envelope and the message.</summary>
    Private Class Servidor_Correo
        Private ReadOnly Escucha As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        Private ReadOnly Hilo As Threading.Thread
        Public ReadOnly Recibido As New Text.StringBuilder
        Public ReadOnly Property Puerto As Integer
            Get
                Return CType(Escucha.LocalEndpoint, Net.IPEndPoint).Port
            End Get
        End Property
        Public Sub New()
            Escucha.Start()
            Hilo = New Threading.Thread(AddressOf Atiende) With {.IsBackground = True}
            Hilo.Start()
        End Sub
        Private Sub Atiende()
            Using Cliente = Escucha.AcceptTcpClient(), Flujo = Cliente.GetStream(), Lector As New StreamReader(Flujo), Escritor As New StreamWriter(Flujo) With {.AutoFlush = True, .NewLine = vbCrLf}
                Escritor.WriteLine("220 correo")
                Dim Datos As Boolean = False
                Do
                    Dim Linea As String = Lector.ReadLine()
                    If Linea Is Nothing Then Exit Do
                    SyncLock Recibido
                        Recibido.AppendLine(Linea)
                    End SyncLock
                    If Datos Then
                        If Linea = "." Then Datos = False : Escritor.WriteLine("250 aceptado")
                    ElseIf Linea.StartsWith("DATA") Then
                        Datos = True : Escritor.WriteLine("354 adelante")
                    ElseIf Linea.StartsWith("QUIT") Then
                        Escritor.WriteLine("221 adios") : Exit Do
                    Else
                        Escritor.WriteLine("250 vale")
                    End If
                Loop
            End Using
            Escucha.Stop()
        End Sub
        Public Function Texto() As String
            Hilo.Join(5000)
            Return Recibido.ToString()
        End Function
    End Class

    ''' <summary>The action ENVIAR-EMA sends the mail through the server its parameters
    ''' name (those of the company's mail settings !P-EMA...): sender, address, subject and body,
    ''' its #NL# a line break, reach the server, and the action answers SI.</summary>
    <Fact>
    Public Sub Enviar_Email_Desde_Una_Accion()
        Dim Correo As New Servidor_Correo
        E("UPDATE PAR SET VALPAR = '127.0.0.1:" & Correo.Puerto & "' WHERE CODPAR = 'EMASMTP'")
        E("UPDATE PAR SET VALPAR = 'ventas@empresa.example' WHERE CODPAR = 'EMAEMAIL'")
        Get_Par(False)
        Dim Respuesta As String
        Using Panta As New FR_MANT
            Respuesta = Panta.Procesa_Funcion("(FUN-ENVIAR-EMA=cliente@cliente.example|Su pedido|Enviado hoy#NL#Gracias|!P-EMAEMAIL|!P-EMASMTP||N|Ventas||)")
        End Using
        Dim Texto As String = Correo.Texto()
        Assert.Equal("SI", Respuesta)
        Assert.Contains("MAIL FROM:<ventas@empresa.example>", Texto)
        Assert.Contains("RCPT TO:<cliente@cliente.example>", Texto)
        Assert.Contains("Subject: Su pedido", Texto)
        Assert.Contains("Enviado hoy" & vbLf & "Gracias", Texto)
    End Sub

    ''' <summary>Bizerba tickets left in the scale's folder (Comprueba "S": the scale is not
    ''' called): each becomes a ticket note numbered by counter 2, dated and timed from the
    ''' scale's stamp, its seller the scale and operator; unit lines take their units, weighed
    ''' lines their grams as kilos, prices come in cents; what the scale's total differs from the
    ''' lines (prices with VAT) goes into a CUADRE TICKET line. The file is kept as .bak, and the
    ''' same ticket read again is not taken twice.</summary>
    <Fact>
    Public Sub Bizerba_Tickets_De_La_Balanza_A_Albaranes()
        Dim Tickets As String = Carpeta & "/BIZERBA/BALANZAS/TICKETS/BALANZA01"
        Directory.CreateDirectory(Tickets)
        File.WriteAllText(Carpeta & "/BIZERBA/BALANZAS/BIZERBA_BRALETRO.XML", "<config><ip>BALANZAXX</ip><puerto>PUERTOXX</puerto></config>")
        Alta_Cliente(1)
        E("INSERT INTO ACU (DRNACU, NUMACU, DESACU) VALUES (2, 200, 'ALBARANES')")
        E("UPDATE PAR SET VALPAR = 'I' WHERE CODPAR = 'IVAPREC'")
        Get_Par(False)
        E("INSERT INTO BAL (CODBAL, DESBAL, MODBAL, ACTBAL, DNSBAL, PUEBAL, PVPBAL, SERBAL, CAJBAL, ALMBAL) VALUES ('01', 'MOSTRADOR', 'BIZERBA', 'S', '127.0.0.1', '1025', '1', '', 1, 1)")
        For Each A As String In {"A1|HUEVOS|7.5|U", "A2|TERNERA|2|K"}
            Dim C = Split(A, "|")
            Alta_Articulo(C(0), C(1), ", PV1ART, PV2ART, PV3ART, PV4ART, PV5ART, PV6ART, PROART, UNCART, DT1ART, UPCART, GLOART, MEDART, KOUART, TE1ART", ", " & C(2) & ", 0, 0, 0, 0, 0, 0, 0, 0, 0, 'N', '" & C(3) & "', '" & C(3) & "', ''")
        Next
        Alta_Articulo("-", "VARIOS")
        Dim Ticket As String() = {"1|||T0001||5|1|||||1751|||||202501101030|202501101031|||", "2||||||A1||2|0|750|1500|0|||||||", "2||||||A2||0|1250|200|250|0|||||||", "10000"}
        File.WriteAllLines(Tickets & "/T0001", Ticket)
        Using Dialogos As New Contestador, Panta As New FR_MANT
            Dim Id As Short = Forms.Nuevo("U-BIZERBA")
            Forms(Id).Panta = Panta
            Bizerba.Bizerba_Recoger_Tickets(Id, "01", "01", "S")
            File.WriteAllLines(Tickets & "/T0002", Ticket)
            ' Each run keeps its copy of the files in a folder named by the second it starts.
            Threading.Thread.Sleep(1100)
            Bizerba.Bizerba_Recoger_Tickets(Id, "01", "01", "S")
            Forms(Id).Estado = "X"
        End Using
        Assert.Equal(1, CInt(E("SELECT COUNT(*) FROM CAC WHERE DOCCAC = 'TIC'")))
        Assert.Equal("1|10/01/2025|10.3|T0001|01005|17.51", CStr(E("SELECT CAST(CLICAC AS VARCHAR) + '|' + CONVERT(VARCHAR, FECCAC, 103) + '|' + CAST(CAST(HORCAC AS FLOAT) AS VARCHAR) + '|' + SRECAC + '|' + EMPCAC + '|' + CAST(CAST(TOTCAC AS FLOAT) AS VARCHAR) FROM CAC WHERE NUMCAC = 201")))
        Assert.Equal(15D, CDec(E("SELECT TOTDAC FROM DAC WHERE CDCDAC = 201 AND CODDAC = 'A1' AND CANDAC = 2")))
        Assert.Equal(2.5D, CDec(E("SELECT TOTDAC FROM DAC WHERE CDCDAC = 201 AND CODDAC = 'A2' AND PESDAC = 1.25 AND KOUDAC = 'K'")))
        Assert.Equal(0.01D, CDec(E("SELECT PREDAC FROM DAC WHERE CDCDAC = 201 AND DESDAC = 'CUADRE TICKET'")))
        Assert.True(File.Exists(Tickets & "/T0001.bak"))
        Assert.True(File.Exists(Tickets & "/T0002.bak"))
        ' A file that begins with the ticket taken before still gives the new ticket after it.
        File.WriteAllLines(Tickets & "/T0003", Ticket.Concat(Ticket.Select(Function(L) Replace(L, "T0001", "T0002"))))
        Threading.Thread.Sleep(1100)
        Using Dialogos As New Contestador, Panta As New FR_MANT
            Dim Id As Short = Forms.Nuevo("U-BIZERBA")
            Forms(Id).Panta = Panta
            Bizerba.Bizerba_Recoger_Tickets(Id, "01", "01", "S")
            Forms(Id).Estado = "X"
        End Using
        Assert.Equal(1, CInt(E("SELECT COUNT(*) FROM CAC WHERE DOCCAC = 'TIC' AND SRECAC = 'T0002'")))
    End Sub

    ''' <summary>A file attached to a record is kept in ARC under the next code, with the
    ''' table and key it belongs to and its extension, and comes back byte for byte (the extension
    ''' added to a name given without one).</summary>
    <Fact>
    Public Sub Archivo_Guardado_En_La_Base_Y_Recuperado()
        Dim Contenido As Byte() = Enumerable.Range(0, 300).Select(Function(I) CByte(I Mod 256)).ToArray()
        File.WriteAllBytes(Path.Combine(Carpeta, "contrato.pdf"), Contenido)
        E("INSERT INTO ARC (CODARC, FICARC, CLVARC, FECARC) VALUES (4, 'ART', 'A1', '01/02/2025')")
        Dim Werr As Boolean
        Datos.Guarda_Archivo(Werr, 0, "CLI", "1", Carpeta & "\contrato.pdf")
        Assert.Equal("CLI|1|pdf", CStr(E("SELECT FICARC + '|' + CLVARC + '|' + EXTARCARC FROM ARC WHERE CODARC = 5")))
        Using Dialogos As New Contestador
            Datos.Recupera_Archivo(5, Carpeta & "\copia")
        End Using
        Assert.Equal(Contenido, File.ReadAllBytes(Path.Combine(Carpeta, "copia.pdf")))
    End Sub

    ''' <summary>A script file runs statement by statement, each ended by a GO line (the last one
    ''' also without it): lines that start with -- are left out, EMPRESA becomes the company's
    ''' catalog, and a statement that fails is shown and skipped while the ones after it still run.</summary>
    <Fact>
    Public Sub Ejecuta_Fichero_Sql_Sigue_Tras_Un_Error()
        Alta_Cliente(1)
        File.WriteAllLines(Path.Combine(Carpeta, "guion.sql"), {"-- nombre de la empresa", "UPDATE CLI SET NOMCLI = 'EMPRESA'", "WHERE CODCLI = 1", "GO",
                                                               "INSERT INTO NO_EXISTE VALUES (1)", "GO", "INSERT INTO FAM (CODFAM, NOMFAM) VALUES (9, 'DESPUES')", "GO"})
        Using Dialogos As New Contestador, Panta As New FR_MANT
            Dim Id As Short = Forms.Nuevo("U-GUION")
            Forms(Id).Panta = Panta
            Datos.Ejecuta_Fichero_Sql(Carpeta & "\guion.sql", Id, False, "")
            File.WriteAllLines(Path.Combine(Carpeta, "guion2.sql"), {"INSERT INTO FAM (CODFAM, NOMFAM) VALUES (10, 'SIN GO')"})
            Datos.Ejecuta_Fichero_Sql(Carpeta & "\guion2.sql", Id, False, "")
            Forms(Id).Estado = "X"
            Assert.Single(Dialogos.Avisos, Function(A) A.Contains("NO_EXISTE"))
        End Using
        Assert.Equal("NEGOCIO", Trim(CStr(E("SELECT NOMCLI FROM CLI WHERE CODCLI = 1"))))
        Assert.Equal("DESPUES", Trim(CStr(E("SELECT NOMFAM FROM FAM WHERE CODFAM = 9"))))
        Assert.Equal("SIN GO", Trim(CStr(E("SELECT NOMFAM FROM FAM WHERE CODFAM = 10"))))
    End Sub

    ''' <summary>The company's data go to the FTP channel's /datos as one ARJ archive made
    ''' by the program folder's ARJ, and come back from it into the company folder. The vendor's
    ''' FTP server can't be had: the routines use the FTP session they find open (ConectaFtp
    ''' keeps one), here one to the test FTP server (127.0.0.1:2121, tv/tv, root
    ''' /tmp/meltavia-ftp, started by .ci/test). ARJ is Debian's arj, behind a script that takes
    ''' the Windows paths the program hands it.</summary>
    <Fact>
    Public Sub Copia_De_Los_Datos_Por_El_Canal_Ftp()
        Glo_EmpDir = "NEGOCIO"
        Glo_PathSin = Carpeta & "\SOFYSDAT\NEGOCIO"
        File.WriteAllText(Glo_Path & "DATOS.TXT", "hola")
        Directory.CreateDirectory("/tmp/meltavia-ftp/datos")
        File.Delete("/tmp/meltavia-ftp/datos/negocio.arj")
        Guion("WSOFYS-7/ARJ", "op=$1; arc=$(echo ""$2"" | tr '\\' /); shift 2", "set -- $(echo ""$*"" | tr '\\' /)",
              "case $op in A) exec arj a -y ""$arc.ARJ"" ""$@"" >/dev/null ;; E) exec arj e -y ""$arc.ARJ"" ""$1/"" >/dev/null ;; esac")
        Dim Abierta As Boolean
        Using Dialogos As New Contestador
            FtpBraletro.Abre_Internet(False)
            FtpBraletro.ConectaFtp("127.0.0.1", "tv", "tv", Abierta, False)
            FtpBraletro.Envia_Datos7("")
            Assert.True(File.Exists("/tmp/meltavia-ftp/datos/negocio.arj"))
            File.Delete(Glo_Path & "DATOS.TXT")
            File.Delete(WsofysPath & "/NEGOCIO.ARJ")
            FtpBraletro.Abre_Internet(False)
            FtpBraletro.ConectaFtp("127.0.0.1", "tv", "tv", Abierta, False)
            FtpBraletro.Recibe_Datos7()
            Dim Espera As Date = Now.AddSeconds(10)
            While Not File.Exists(Glo_Path & "DATOS.TXT") AndAlso Now < Espera
                Threading.Thread.Sleep(100)
            End While
            Assert.Contains("Comunicación finalizada", Dialogos.Avisos)
        End Using
        Assert.Equal("hola", File.ReadAllText(Glo_Path & "DATOS.TXT"))
    End Sub

    ''' <summary>A picture from a file goes into the image column of the record the condition
    ''' names, and is read back from it as an image; a record without one reads as a failure.</summary>
    <Fact>
    Public Sub Imagen_Guardada_En_El_Registro_Y_Leida()
        Alta_Articulo("A1", "CON FOTO")
        Alta_Articulo("A2", "SIN FOTO")
        Using Foto As New Drawing.Bitmap(40, 30)
            Foto.Save(Path.Combine(Carpeta, "foto.png"), Drawing.Imaging.ImageFormat.Png)
        End Using
        Dim Werr As Boolean
        Datos.Guarda_Imagen(Werr, "ART", "CODART", "IMAART", "CODART = 'A1'", Carpeta & "\foto.png")
        Dim Imagen As Drawing.Image = Nothing
        Datos.Carga_Imagen(Werr, "ART", "CODART", "IMAART", "CODART = 'A1'", Imagen)
        Assert.False(Werr)
        Assert.Equal(New Drawing.Size(40, 30), Imagen.Size)
        Datos.Carga_Imagen(Werr, "ART", "CODART", "IMAART", "CODART = 'A2'", Imagen)
        Assert.True(Werr)
    End Sub

    ''' <summary>Bringing tables from another company's database (a login other than sa
    ''' copies row by row through the program's own save): the tables named are emptied and
    ''' refilled with the other company's rows; the others stay as they were. A table the other
    ''' company lacks is told and keeps its rows.</summary>
    <Fact>
    Public Sub Trasvase_De_Tablas_Desde_Otra_Empresa()
        Otra_Empresa()
        Alta_Cliente(1)
        Alta_Articulo("A1", "PROPIO")
        Glo_SqlUser = "ADMIN"
        Dim Puerto As String = Environment.GetEnvironmentVariable("MELTAVIA_SQL_PORT")
        If String.IsNullOrEmpty(Puerto) Then Puerto = "1433"
        Using Panta As New FR_MANT
            Dim Id As Short = Forms.Nuevo("U-TRASVASE")
            Forms(Id).Panta = Panta
            Datos.Trasvase_Sql_Sql_Automatico_Dest_Loc(Id, "SQLSERVER|127.0.0.1," & Puerto & "|NEGOCIO2B|sa|sa", "CLI")
            Forms(Id).Estado = "X"
        End Using
        Assert.Equal(15, CInt(E("SELECT SUM(CODCLI) FROM CLI")))
        Assert.Equal("OCHO N", CStr(E("SELECT RTRIM(NOMCLI) + ' ' + IVACLI FROM CLI WHERE CODCLI = 8")))
        Assert.Equal("PROPIO", CStr(E("SELECT DESART FROM ART")))

        E("DROP TABLE PAI", "NEGOCIO2B")
        Using Dialogos As New Contestador, Panta As New FR_MANT
            Dim Id As Short = Forms.Nuevo("U-TRASVASE")
            Forms(Id).Panta = Panta
            Datos.Trasvase_Sql_Sql_Automatico_Dest_Loc(Id, "SQLSERVER|127.0.0.1," & Puerto & "|NEGOCIO2B|sa|sa", "PAI")
            Forms(Id).Estado = "X"
            Assert.Contains("Tabla PAI no encontrada en 127.0.0.1," & Puerto, Dialogos.Avisos)
        End Using
        Assert.Equal(1, CInt(E("SELECT COUNT(*) FROM PAI WHERE CODPAI = 'ES'")))
    End Sub

End Class
