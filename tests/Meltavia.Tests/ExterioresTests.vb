Imports System.Net.Http
Imports System.Threading

''' <summary>
''' The outside libraries as the program's own routines reach them: FTP against pyftpdlib on
''' 127.0.0.1:2121 (user tv/tv, which ConectaFtp itself sends to port 2121; root /tmp/meltavia-ftp),
''' SFTP against sshd on 127.0.0.1:2222 (meltavia/meltavia), the QR and Excel stand-ins, the files
''' a transfer exchanges and the Graph mailer's request. .ci/test starts both servers; the SQL
''' Server stand-in listens on 127.0.0.1, port MELTAVIA_SQL_PORT (1433 when unset).
''' </summary>
Public Class ExterioresTests
    Implements IDisposable

    Private Const RAIZ_FTP As String = "/tmp/meltavia-ftp"
    Private Const RAIZ_SFTP As String = "/tmp/meltavia-sftp"
    Private Const SERVIDOR As String = "127.0.0.1"

    Private ReadOnly Local As String = Path.Combine(Path.GetTempPath(), "exteriores-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly Carpeta As String = "/t" & Guid.NewGuid().ToString("N").Substring(0, 8)
    ' Bytes a text-mode transfer would change: line ends, a lone LF, a NUL and the top half.
    Private ReadOnly Contenido As Byte() = Enumerable.Range(0, 256).Select(Function(i) CByte(i)).Concat(New Byte() {13, 10, 10, 13}).ToArray()

    Private ReadOnly AppDrive_Antes As String = AppDrive
    Private ReadOnly Glo_Path_Antes As String = Glo_Path
    Private ReadOnly Par_Antes As DataTable = Par_Tab

    Public Sub New()
        Directory.CreateDirectory(Local)
        Directory.CreateDirectory(RAIZ_FTP & Carpeta)
        ' Errors go to the log, not to a message box that would wait for a click.
        Comun_Publico.Ejecutando_Tarea = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        FtpBraletro.Desconecta()
        Comun_Publico.Ejecutando_Tarea = False
        AppDrive = AppDrive_Antes
        Glo_Path = Glo_Path_Antes
        Par_Tab = Par_Antes
        Directory.Delete(Local, True)
        Directory.Delete(RAIZ_FTP & Carpeta, True)
    End Sub

    ''' <summary>Company EXTERIORES, new from the template, opened as the login opens one.</summary>
    Private Shared Sub Empresa_Nueva()
        Ejecuta("master", "RESTORE DATABASE EXTERIORES FROM DISK = '" & Fichero_Programa("VACIA12.bak") & "' WITH REPLACE")
        SqlServer = True
        Glo_Catalogo = "EXTERIORES"
        SqlDatos = Conexion("EXTERIORES")
        Datos.Conecta(SqlDatos)
    End Sub

    Private Function Fichero_Local(Nombre As String) As String
        File.WriteAllBytes(Path.Combine(Local, Nombre), Contenido)
        Return Local & "\" & Nombre
    End Function

    <Fact>
    Public Sub Ftp_envia_y_recibe_un_fichero_sin_cambiar_un_byte()
        Dim FtpError As Boolean = True
        FtpBraletro.Envia_1_Fichero_ftp(Fichero_Local("ENVIO.TXT"), SERVIDOR, "tv", "tv", Carpeta, FtpError)

        Assert.False(FtpError)
        ' Put_Fic writes the remote name in lower case.
        Assert.Equal(Contenido, File.ReadAllBytes(RAIZ_FTP & Carpeta & "/envio.txt"))

        Directory.CreateDirectory(Path.Combine(Local, "vuelta"))
        FtpBraletro.Recibe_1_Fichero_ftp(Local & "\vuelta\envio.txt", SERVIDOR, "tv", "tv", Carpeta)
        Assert.Equal(Contenido, File.ReadAllBytes(Path.Combine(Local, "vuelta", "envio.txt")))
    End Sub

    <Fact>
    Public Sub Ftp_lista_renombra_borra_y_crea_carpetas()
        Dim FtpError As Boolean
        FtpBraletro.Envia_1_Fichero_ftp(Fichero_Local("a.txt"), SERVIDOR, "tv", "tv", Carpeta, FtpError)
        FtpBraletro.Envia_1_Fichero_ftp(Fichero_Local("b.txt"), SERVIDOR, "tv", "tv", Carpeta, FtpError)
        Dim Abierta As Boolean
        Assert.True(FtpBraletro.Abre_Internet(False))
        FtpBraletro.ConectaFtp(SERVIDOR, "tv", "tv", Abierta, False)
        Assert.True(Abierta)

        Assert.Equal({"a.txt", "b.txt"}, FtpBraletro.ftp_dir(True, Carpeta, SERVIDOR, False, FtpError).Cast(Of String)().OrderBy(Function(n) n))
        FtpBraletro.ftp_renombra(Carpeta, "a.txt", "c.txt", SERVIDOR, True)
        FtpBraletro.ftp_borra(Carpeta, "b.txt", SERVIDOR)
        Assert.Equal({"c.txt"}, FtpBraletro.ftp_dir(True, Carpeta, SERVIDOR, True, FtpError).Cast(Of String)())
        Assert.Equal(Contenido, File.ReadAllBytes(RAIZ_FTP & Carpeta & "/c.txt"))

        FtpBraletro.ftp_mkdir(SERVIDOR & ":2121", "tv", "tv", Carpeta & "/nueva")
        Assert.True(Directory.Exists(RAIZ_FTP & Carpeta & "/nueva"))
    End Sub

    <Fact>
    Public Sub Ftp_sin_carpeta_o_sin_clave_no_deja_nada()
        Dim FtpError As Boolean
        FtpBraletro.Envia_1_Fichero_ftp(Fichero_Local("x.txt"), SERVIDOR, "tv", "tv", Carpeta & "/no-existe", FtpError)
        Assert.True(FtpError)
        Assert.False(File.Exists(RAIZ_FTP & Carpeta & "/x.txt"))

        ' An empty folder lists as Nothing, not as an error.
        Dim Abierta As Boolean
        FtpBraletro.Abre_Internet(False)
        FtpBraletro.ConectaFtp(SERVIDOR, "tv", "tv", Abierta, False)
        Assert.Null(FtpBraletro.ftp_dir(True, Carpeta, SERVIDOR, True, FtpError))

        ' A file that isn't there leaves no empty local one behind.
        FtpBraletro.Recibe_1_Fichero_ftp(Local & "\falta.txt", SERVIDOR, "tv", "tv", Carpeta)
        Assert.False(File.Exists(Path.Combine(Local, "falta.txt")))

        FtpBraletro.Abre_Internet(False)
        FtpBraletro.ConectaFtp(SERVIDOR, "tv", "mala", Abierta, False)
        Assert.False(Abierta)

        ' An upload whose connection failed reports the error.
        FtpError = False
        FtpBraletro.Envia_1_Fichero_ftp(Fichero_Local("y.txt"), SERVIDOR, "tv", "mala", Carpeta, FtpError)
        Assert.True(FtpError)
    End Sub

    <Fact>
    Public Sub Sftp_sube_el_fichero_a_la_carpeta()
        Dim Nombre As String = "S" & Guid.NewGuid().ToString("N").Substring(0, 8) & ".TXT"
        Dim SftpError As Boolean
        FtpBraletro.Envia_1_Fichero_SFTP(Fichero_Local(Nombre), SERVIDOR & ":2222", "meltavia", "meltavia", RAIZ_SFTP, SftpError)
        Try
            Assert.Equal(Contenido, File.ReadAllBytes(RAIZ_SFTP & "/" & Nombre))
        Finally
            File.Delete(RAIZ_SFTP & "/" & Nombre)
        End Try

        ' An upload whose connection failed reports the error.
        Using Dialogos As New Contestador
            FtpBraletro.Envia_1_Fichero_SFTP(Fichero_Local(Nombre), SERVIDOR & ":2222", "meltavia", "mala", RAIZ_SFTP, SftpError)
        End Using
        Assert.True(SftpError)
    End Sub

    ''' <summary>
    ''' The VeriFactu QR of an invoice: Guarda_VFQRCFC stores in VFQRCFC (the column the login's patch
    ''' adds) a JPEG whose code reads back as the tax agency's check address.
    ''' </summary>
    <Fact>
    Public Sub Qr_Verifactu_guardado_se_lee_con_su_direccion()
        Empresa_Nueva()
        Ejecuta("EXTERIORES", "ALTER TABLE CFC ADD VFQRCFC IMAGE")
        Ejecuta("EXTERIORES", "ALTER TABLE CFC NOCHECK CONSTRAINT ALL")
        Ejecuta("EXTERIORES", "INSERT INTO CFC (DOCCFC, TIPCFC, NUMCFC, FECCFC) VALUES ('FAC', 'A', 123, '05/03/2025')")
        Glo_Emp_cif = "B-12.345.678"

        Datos.Guarda_VFQRCFC("FAC", "A", "123", "2025-03-05", "121")

        Using Imagen As New Drawing.Bitmap(New MemoryStream(CType(Ejecuta("EXTERIORES", "SELECT VFQRCFC FROM CFC WHERE NUMCFC = 123"), Byte())))
            Assert.Equal("https://prewww2.aeat.es/wlpl/TIKE-CONT/ValidarQR?nif=B12345678&numserie=FACA123&fecha=05-03-2025&importe=121",
                         New ZXing.BarcodeReader().Decode(Imagen).Text)
        End Using
    End Sub

    ''' <summary>
    ''' The data collector's readings (CAP-STO.TXT, code and quantity split by a tab; a record cut
    ''' before its tab goes on in the next line) become the rows of Glo_Path\CAPTURADOR.XLS under the
    ''' CODIGO and VALOR heading, and the readings file is gone for the next run.
    ''' </summary>
    <Fact>
    Public Sub Capturador_Excel_escribe_las_lecturas_en_el_libro()
        AppDrive = Local
        Glo_Path = Local & "\"
        Directory.CreateDirectory(Path.Combine(Local, "WSOFYS-7"))
        File.WriteAllText(Path.Combine(Local, "WSOFYS-7", "CAP-STO.TXT"), "A100" & vbTab & "3" & vbCrLf & "B200" & vbCrLf & vbTab & "7" & vbCrLf)
        Par_Tab = New DataTable("PAR")
        Par_Tab.Columns.Add("CAPTIP").Caption = "PRUEBAS"

        Using Panta As New FR_MANT
            GetType(FR_MANT).GetMethod("Capturador_Excel", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(Panta, Nothing)
        End Using

        Using Libro As New ClosedXML.Excel.XLWorkbook(New MemoryStream(File.ReadAllBytes(Path.Combine(Local, "CAPTURADOR.XLS"))))
            Assert.Equal({"CODIGO|VALOR", "A100|3", "B200|7"}, Libro.Worksheet(1).RowsUsed().Select(Function(r) r.Cell(1).GetString() & "|" & r.Cell(2).GetString()))
        End Using
        Assert.False(File.Exists(Path.Combine(Local, "WSOFYS-7", "CAP-STO.TXT")))
    End Sub

    ''' <summary>
    ''' A transfer's text file: Envia_1_Fichero writes the chosen fields of the rows that meet the
    ''' condition, and Recibe_1_Fic_Asc records them back, through Graba, by the names in its first
    ''' line. Company PANTALLAS and catalog CONFIG (which tells Graba the tables' keys) as
    ''' PantallasTests prepares them.
    ''' </summary>
    <Fact>
    Public Sub Traspaso_por_fichero_devuelve_las_filas_enviadas()
        PantallasTests.Prepara()
        Dim Fam As Func(Of String, Object) = Function(Sentencia) Ejecuta("PANTALLAS", Sentencia)
        Fam("DELETE FROM FAM WHERE CODFAM > 90")
        Fam("INSERT INTO FAM (CODFAM, NOMFAM, COMFAM) VALUES (91, 'FRUTA', 'X')")
        Fam("INSERT INTO FAM (CODFAM, NOMFAM, COMFAM) VALUES (92, 'VERDURA', 'X')")
        Fam("INSERT INTO FAM (CODFAM, NOMFAM, COMFAM) VALUES (93, 'CARNE', 'X')")

        FtpBraletro.Envia_1_Fichero("FAM", "CODFAM,NOMFAM", "WHERE CODFAM > 90 AND CODFAM < 93", Local & "\FAM.TXT", -1)
        Fam("DELETE FROM FAM WHERE CODFAM > 90")
        FtpBraletro.Recibe_1_Fic_Asc("FAM", 0, False, "S", Local & "\FAM.TXT", "N", -1)

        Assert.Equal(2, Fam("SELECT COUNT(*) FROM FAM WHERE CODFAM > 90"))
        Assert.Equal("FRUTA", Trim(Fam("SELECT NOMFAM FROM FAM WHERE CODFAM = 91")))
        Assert.Equal("VERDURA", Trim(Fam("SELECT NOMFAM FROM FAM WHERE CODFAM = 92")))
        ' Only the fields sent come back: the others are left as Graba leaves a new row.
        Assert.NotEqual("X", Trim(Cadena(Fam("SELECT COMFAM FROM FAM WHERE CODFAM = 91"))))
        Fam("DELETE FROM FAM WHERE CODFAM > 90")
    End Sub

    ' Keeps the request the Graph client sends and answers it as the service does (202).
    Private Class Grabador
        Inherits HttpMessageHandler
        Public Peticion As HttpRequestMessage
        Public Cuerpo As String

        Protected Overrides Function SendAsync(request As HttpRequestMessage, cancellationToken As CancellationToken) As Tasks.Task(Of HttpResponseMessage)
            Peticion = request
            Cuerpo = request.Content.ReadAsStringAsync().Result
            Return Tasks.Task.FromResult(New HttpResponseMessage(Net.HttpStatusCode.Accepted))
        End Function
    End Class

    ''' <summary>
    ''' The service can't be reached here: the mailer is built with its credentials, then its client
    ''' is swapped for one on the same Graph library whose HTTP handler keeps the request.
    ''' </summary>
    <Fact>
    Public Sub Graph_arma_el_envio_del_correo()
        Dim Mailer As New Email_DobleFactor.M365GraphMailer("tenant", "cliente", "secreto")
        Dim Http As New Grabador
        GetType(Email_DobleFactor.M365GraphMailer).GetField("_graphClient", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).SetValue(Mailer,
            New Microsoft.Graph.GraphServiceClient(New HttpClient(Http), New Microsoft.Kiota.Abstractions.Authentication.AnonymousAuthenticationProvider()))

        Mailer.SendMailAsync("envios@empresa.example", {"a@cliente.example", "b@cliente.example"}, "Factura", "<p>Adjunta</p>",
                             Nothing, {Tuple.Create("F1.PDF", New Byte() {37, 80, 68, 70})}, False).Wait()

        Assert.Equal("POST https://graph.microsoft.com/v1.0/users/envios%40empresa.example/sendMail", Http.Peticion.Method.ToString() & " " & Http.Peticion.RequestUri.AbsoluteUri)
        Dim Mensaje = Text.Json.JsonDocument.Parse(Http.Cuerpo).RootElement.GetProperty("Message")
        Assert.Equal("Factura", Mensaje.GetProperty("subject").GetString())
        Assert.Equal("html", Mensaje.GetProperty("body").GetProperty("contentType").GetString())
        Assert.Equal({"a@cliente.example", "b@cliente.example"}, Mensaje.GetProperty("toRecipients").EnumerateArray().Select(Function(r) r.GetProperty("emailAddress").GetProperty("address").GetString()))
        ' Nothing for the copies leaves them out rather than sending an empty list.
        Dim Copias As Text.Json.JsonElement
        Assert.False(Mensaje.TryGetProperty("ccRecipients", Copias))
        Dim Adjunto = Mensaje.GetProperty("attachments")(0)
        Assert.Equal("#microsoft.graph.fileAttachment", Adjunto.GetProperty("@odata.type").GetString())
        Assert.Equal("F1.PDF", Adjunto.GetProperty("name").GetString())
        Assert.Equal("JVBERg==", Adjunto.GetProperty("contentBytes").GetString())
        Assert.False(Text.Json.JsonDocument.Parse(Http.Cuerpo).RootElement.GetProperty("SaveToSentItems").GetBoolean())
    End Sub

End Class
