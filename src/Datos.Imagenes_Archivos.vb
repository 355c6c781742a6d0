Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.IO
Imports Gma.QrCodeNet.Encoding.Windows.Forms

Partial Module Datos

    ''' <summary>
    ''' On SQL Server the statement runs in batches of at most 10000 rows: it runs once, then
    ''' repeats while the last run affected any row. For example, 25000 matching rows take runs of
    ''' 10000, 10000, 5000 and 0. Other engines run the statement once, unchanged.
    ''' </summary>
    Public Sub Gran_Sql(Instruc As String)
        If SqlServer Then
            Dim Instrucc As String = "SET ROWCOUNT 10000 " + Instruc + " WHILE @@ROWCOUNT!=0 " + Instruc
            Sql(Instrucc, "", False, True)
        Else
            Sql(Instruc, "", False, True)
        End If
    End Sub

    ''' <summary>
    ''' Reads the version string into MiVersion. On SQL Server it creates and seeds the VERSION
    ''' table when reading it fails, and sets No_existia in that case. Access goes through
    ''' Open_Version_Access. Afterwards it normalises, repairs or rejects the version, and may end
    ''' the program.
    ''' </summary>
    Public Sub Open_Version(ByRef No_existia As Boolean)
        Dim cn As New SqlConnection
        Dim Da As New SqlDataAdapter
        Dim Cm As New SqlCommand
        Dim Ds As New DataSet

        No_existia = False

        MiVersion = ""

        ' Err is cleared first so the Err.Number checks below only see errors raised during this
        ' read.
        Err.Clear()
        If SqlServer Then
            cn.ConnectionString = Genera_Cnn("")
            Da.SelectCommand = New SqlCommand("SELECT * FROM VERSION", cn)
            cn.Open()
            Try
                ' A failed SELECT is taken as a missing VERSION table. The table gets a unique
                ' index and one row holding 7.000.
                Da.Fill(Ds)
                If Err.Number <> 0 Then
                    No_existia = True
                    Cm = New SqlCommand("CREATE TABLE VERSION ( VER CHAR(10) )", cn)
                    Cm.ExecuteNonQuery()
                    Cm = New SqlCommand("CREATE UNIQUE INDEX I_VERSION ON VERSION ([VER])", cn)
                    Cm.ExecuteNonQuery()
                    MiVersion = "7.000"
                    Cm = New SqlCommand("INSERT INTO VERSION ( VER ) VALUES ( '" + Trim(MiVersion) + "')", cn)
                    Cm.ExecuteNonQuery()
                Else
                    ' Once the table can be read, any VERSION7.DAT in Glo_Path is deleted. An
                    ' empty table leaves MiVersion as "".
                    If Existe_fic(Glo_Path + "VERSION7.DAT") Then FileSystem.Kill(Glo_Path + "VERSION7.DAT")
                    If Ds.Tables(0).Rows.Count > 0 Then MiVersion = Trim(Ds.Tables(0).Rows(0).Item(0))
                End If
            Catch ex As Exception
                ' Reaching the Catch with Err set repeats the creation path above: table, unique
                ' index and a 7.000 row.
                If Err.Number <> 0 Then
                    No_existia = True
                    Cm = New SqlCommand("CREATE TABLE VERSION ( VER CHAR(10) )", cn)
                    Cm.ExecuteNonQuery()
                    Cm = New SqlCommand("CREATE UNIQUE INDEX I_VERSION ON VERSION ([VER])", cn)
                    Cm.ExecuteNonQuery()
                    MiVersion = "7.000"
                    Cm = New SqlCommand("INSERT INTO VERSION ( VER ) VALUES ( '" + Trim(MiVersion) + "')", cn)
                    Cm.ExecuteNonQuery()
                Else
                    If Existe_fic(Glo_Path + "VERSION7.DAT") Then FileSystem.Kill(Glo_Path + "VERSION7.DAT")
                    MiVersion = Trim(Ds.Tables(0).Rows(0).Item(0))
                End If
            End Try
            cn.Close()
        Else
            Open_Version_Access(No_existia)
        End If
        MiVersion = Trim(MiVersion)

        ' An empty version only warns here. The "7." check below then ends the program.
        If Nada(MiVersion) Then MsgBox("**************************************************************************" + vbCr + "AVISO IMPORTANTE: No se pudo detectar la versión. Tabla VERSION. Contacte con el servicio técnico." + vbCr + "**************************************************************************")
        ' Short versions get a padding zero after the dot, e.g. "7.95" (length 4) becomes "7." +
        ' "0" + "95" = "7.095". The next line does the same for "X7.95", giving "X7.095".
        If Mid(MiVersion, 1, 2) = "7." And Len(Trim(MiVersion)) = 4 Then MiVersion = Mid(MiVersion, 1, 2) + "0" + Mid(MiVersion, 3, 2)
        If Mid(MiVersion, 1, 3) = "X7." And Len(Trim(MiVersion)) = 5 Then MiVersion = Mid(MiVersion, 1, 3) + "0" + Mid(MiVersion, 4, 2)

        ' For a leading X, the values X7.095 and X7.690 lose the X and are written back without
        ' asking. Any other value asks the user: Yes strips the X and saves it, No ends the
        ' program.
        If Mid(MiVersion, 1, 1) = "X" Then
            If MiVersion = "X7.095" Or MiVersion = "X7.690" Then
                MiVersion = Replace(MiVersion, "X", "")
                Sql("UPDATE VERSION SET VER = '" + MiVersion + "'", "", , True)
            Else
                MsgBox("AVISO: Error en la actualización de la versión " + MiVersion)
                If vbYes = MsgBox("¿Deseas intentar con una versión anterior?", MsgBoxStyle.YesNo + MsgBoxStyle.DefaultButton2) Then
                    MiVersion = Replace(MiVersion, "X", "")
                    Sql("UPDATE VERSION SET VER = '" + MiVersion + "'", "", True)
                Else
                    End
                End If
            End If
        End If

        ' Only 7.x databases are accepted. Anything else shows the version found and stops the
        ' application with End.
        If Mid(MiVersion, 1, 2) <> "7." Then
            MsgBox("Esta aplicación necesita trabajar con una base de datos de la versión 7.x" + vbCr + "Contacte con el servicio técnico para convertir su base de datos de versión " + MiVersion)
            End
        End If


        cn.Dispose()
        cn = Nothing
        Da.Dispose()
        Da = Nothing
        Cm.Dispose()
        Cm = Nothing
        Ds.Dispose()
        Ds = Nothing
    End Sub

    ''' <summary>
    ''' Decodes the given bytes as an image and re-encodes them as JPEG before storing them. Any
    ''' format Image.FromStream can read is therefore saved as JPEG in CampoImagen.
    ''' </summary>
    Public Sub Guarda_Imagen_Campo(ByRef Werr As Boolean, Tabla As String, CamposClave As String, CampoImagen As String, Condicion As String, DatoCampoImagen As Byte())
        Dim PB As New PictureBox
        Dim Data() As Byte

        Dim StreamLogo As New MemoryStream(DatoCampoImagen, 0, DatoCampoImagen.Length)
        StreamLogo.Write(DatoCampoImagen, 0, DatoCampoImagen.Length)
        ' The stream is rewound so Image.FromStream reads from the first byte.
        StreamLogo.Position = 0
        PB.Image = Image.FromStream(StreamLogo)

        ' Table, field and condition are concatenated into the SQL text. Only the image bytes
        ' travel as a parameter.
        Dim Cm As New SqlCommand("UPDATE " + Tabla + " SET " + CampoImagen + " = @BLOBData WHERE " + Condicion, ConexionSQL)

        Dim Archivo As New MemoryStream
        PB.Image.Save(Archivo, System.Drawing.Imaging.ImageFormat.Jpeg)
        ' ReDim takes an upper bound, so Length - 1 gives exactly Length bytes.
        ReDim Data(Archivo.Length - 1)
        Archivo.Position = 0
        Archivo.Read(Data, 0, Archivo.Length)

        Dim Param As New SqlParameter("@BLOBData", SqlDbType.VarBinary, Data.Length, ParameterDirection.Input, False, 0, 0, Nothing, DataRowVersion.Current, Data)
        Cm.Parameters.Add(Param)
        ' ConexionSQL is shared. It must be closed on entry because Open throws on an open
        ' connection, and Finally closes it again even if the UPDATE fails.
        ConexionSQL.Open()
        Try
            Cm.ExecuteNonQuery()
        Finally
            ConexionSQL.Close()
        End Try
    End Sub

    ''' <summary>
    ''' With an empty Fichero and a bitmap on the clipboard, the clipboard image is stored: PNG for
    ''' company IXNERIO, JPEG for the rest. Otherwise, on SQL Server the file's raw bytes are stored
    ''' without re-encoding, and Access is delegated to Guarda_Imagen_Access.
    ''' </summary>
    Public Sub Guarda_Imagen(ByRef Werr As Boolean, Tabla As String, CamposClave As String, CampoImagen As String, Condicion As String, Fichero As String)
        Dim PB As PictureBox
        If Fichero = "" AndAlso Clipboard.GetDataObject().GetDataPresent(DataFormats.Bitmap) Then
            PB = New PictureBox
            PB.Image = Clipboard.GetDataObject().GetData(DataFormats.Bitmap)
            Dim Cm As New SqlCommand("UPDATE " + Tabla + " SET " + CampoImagen + " = @BLOBData WHERE " + Condicion, ConexionSQL)
            Dim Data() As Byte
            Dim mStream As New MemoryStream
            If Empresa("IXNERIO") Then
                PB.Image.Save(mStream, System.Drawing.Imaging.ImageFormat.Png)
            Else
                PB.Image.Save(mStream, System.Drawing.Imaging.ImageFormat.Jpeg)
            End If
            ReDim Data(mStream.Length - 1)
            mStream.Position = 0
            ' The stream is rewound before reading so Data receives the whole encoded image.
            mStream.Read(Data, 0, mStream.Length)
            Dim Param As New SqlParameter("@BLOBData", SqlDbType.VarBinary, Data.Length, ParameterDirection.Input, False, 0, 0, Nothing, DataRowVersion.Current, Data)
            Cm.Parameters.Add(Param)
            ConexionSQL.Open()
            Try
                Cm.ExecuteNonQuery()
            Finally
                ConexionSQL.Close()
            End Try
        Else
            If Cadena(Fichero) <> "" Then
                If SqlServer Then
                    Dim Cm As New SqlCommand("UPDATE " + Tabla + " SET " + CampoImagen + " = @BLOBData WHERE " + Condicion, ConexionSQL)
                    Dim FilePath As String = Fichero
                    Dim FS As New FileStream(FilePath, FileMode.Open, FileAccess.Read)
                    ' The array is sized to the file length and filled with a single Read call.
                    Dim Data(FS.Length - 1) As Byte
                    Dim Result As Integer = FS.Read(Data, 0, Data.Length)
                    FS.Close()
                    Dim Param As New SqlParameter("@BLOBData", SqlDbType.VarBinary, Data.Length, ParameterDirection.Input, False, 0, 0, Nothing, DataRowVersion.Current, Data)
                    Cm.Parameters.Add(Param)
                    ConexionSQL.Open()
                    Try
                        Cm.ExecuteNonQuery()
                    Finally
                        ConexionSQL.Close()
                    End Try
                Else
                    Guarda_Imagen_Access(Werr, Tabla, CamposClave, CampoImagen, Condicion, Fichero)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Loads the image from CampoImagen of the row matched by Condicion into Imagen. Werr is True
    ''' on a query error, a null field or undecodable bytes. No matching row leaves Werr False and
    ''' Imagen unchanged.
    ''' </summary>
    Public Sub Carga_Imagen(ByRef Werr As Boolean, Tabla As String, CamposClave As String, CampoImagen As String, Condicion As String, ByRef Imagen As Image)
        ' For companies CELDA and PROFESA, table IMA is read through the three-part name
        ' CCH0..IMA, which refers to another database on the same server.
        If (Empresa("CELDA") Or Empresa("PROFESA")) And Tabla = "IMA" Then
            Tabla = "CCH0..IMA"
        End If
        Werr = False
        If SqlServer Then
            Dim Cm As New SqlCommand("SELECT " + CamposClave + "," + CampoImagen + " FROM " + Tabla + " WHERE " + Condicion, ConexionSQL)
            Dim Da As New SqlDataAdapter(Cm)
            Dim Ds As New DataSet
            Dim Data() As Byte
            Dim m As Integer
            Dim mStream As MemoryStream
            Try
                Da.Fill(Ds, "BLOB")
            Catch ex As Exception
                ' The message box is shown only in interactive use, never while Glo_Automatico or
                ' Ejecutando_Tarea is set.
                If Glo_Automatico = False And Ejecutando_Tarea = False Then
                    MsgBox("Error al cargar imagen en " + Tabla + " -> " + Condicion)
                End If
                Werr = True
                Imagen = Nothing
                Exit Sub
            End Try
            ' When several rows match, the last one is used.
            m = Ds.Tables("BLOB").Rows.Count
            If m > 0 Then
                ' A null image sets Werr but leaves Imagen with whatever the caller passed in.
                If Ds.Tables("BLOB").Rows(m - 1)(CampoImagen) Is DBNull.Value Then Werr = True : Exit Sub
                Data = Ds.Tables("BLOB").Rows(m - 1).Item(CampoImagen)
                mStream = New MemoryStream(Data)
                Try
                    Imagen = Image.FromStream(mStream)
                Catch ex As Exception
                    Err.Clear()
                    Werr = True
                    Exit Sub
                End Try
                ' The stream is not disposed because an Image created by Image.FromStream needs
                ' its stream for as long as the image lives.
                mStream = Nothing
            End If
            Ds.Clear()
        Else
            Carga_Imagen_Access(Werr, Tabla, CamposClave, CampoImagen, Condicion, Imagen)
        End If
    End Sub

    ''' <summary>
    ''' Same lookup as Carga_Imagen, but always on SQL Server through ConexionSQLServidor, with no
    ''' Access path.
    ''' </summary>
    Public Sub Carga_Imagen_Portatil(ByRef Werr As Boolean, Tabla As String, CamposClave As String, CampoImagen As String, Condicion As String, ByRef Imagen As Image)
        If (Empresa("CELDA") Or Empresa("PROFESA")) And Tabla = "IMA" Then
            Tabla = "CCH0..IMA"
        End If
        Werr = False
        ' The server connection is built from parameter SERVIDOR on first use and kept for later
        ' calls. Fill opens and closes it as needed.
        If ConexionSQLServidor Is Nothing Then ConexionSQLServidor = New SqlConnection(Genera_Cnn(Par("SERVIDOR"), ""))
        Dim Cm As New SqlCommand("SELECT " + CamposClave + "," + CampoImagen + " FROM " + Tabla + " WHERE " + Condicion, ConexionSQLServidor)
        Dim Da As New SqlDataAdapter(Cm)
        Dim Ds As New DataSet
        Dim Data() As Byte
        Dim m As Integer
        Dim mStream As MemoryStream
        Try
            Da.Fill(Ds, "BLOB")
        Catch ex As Exception
            If Glo_Automatico = False And Ejecutando_Tarea = False Then
                MsgBox("Error al cargar imagen en " + Tabla + " -> " + Condicion)
            End If
            Werr = True
            Imagen = Nothing
            Exit Sub
        End Try
        m = Ds.Tables("BLOB").Rows.Count
        If m > 0 Then
            If Ds.Tables("BLOB").Rows(m - 1)(CampoImagen) Is DBNull.Value Then Werr = True : Exit Sub
            Data = Ds.Tables("BLOB").Rows(m - 1).Item(CampoImagen)
            mStream = New MemoryStream(Data)
            Try
                Imagen = Image.FromStream(mStream)
            Catch ex As Exception
                Err.Clear()
                Werr = True
                Exit Sub
            End Try
            mStream = Nothing
        End If
        Ds.Clear()
    End Sub

    ''' <summary>
    ''' Turns a blob field of an already loaded row into an Image. A null field gives Nothing
    ''' silently. Undecodable bytes show a message and also give Nothing.
    ''' </summary>
    Public Function Convierte_Dato_Imagen(Fila As DataRow, Campo As String) As Image
        Dim Data() As Byte
        Dim mStream As MemoryStream
        Dim Imagen As Image
        Dim Cadena As String

        If Fila(Campo) Is DBNull.Value Then Return Nothing
        Data = Fila.Item(Campo)
        mStream = New MemoryStream(Data)
        Try
            Imagen = Image.FromStream(mStream)
        Catch ex As Exception
            Cadena = "Error en imagen"
            ' For the IMAART field, the message adds the row's CODART so the faulty item can be
            ' found.
            If Campo = "IMAART" Then
                Cadena = Cadena + " Artículo: " & Fila("CODART")
            End If
            MsgBox(Cadena)
            Imagen = Nothing
        End Try
        Return Imagen
    End Function

    ''' <summary>
    ''' Stores a file in table ARC. When CodARC is 0, a new ARC row is created first, coded one
    ''' above the current maximum. The name, extension, content and date are then written in one
    ''' transaction. A missing file makes it return without changes.
    ''' </summary>
    Public Sub Guarda_Archivo(ByRef Werr As Boolean, CodARC As Integer, Tabla As String, Codigo As String, Fichero As String)
        If Not Existe_fic(Fichero, True) Then Exit Sub

        Dim fi As FileInfo = New FileInfo(Fichero)
        Dim lengthInBytes As Long = fi.Length
        Dim Sql As String
        Dim Cmdupdate As SqlCommand
        Dim Mifila As DataRow
        Dim Cad As String = ""
        Dim J As Int16

        Dim fs As New FileStream(Fichero, FileMode.Open, FileAccess.Read)
        Dim binaryReader As New BinaryReader(fs)
        Dim bytes() As Byte = binaryReader.ReadBytes(lengthInBytes)
        binaryReader.Close()
        fs.Close()

        ' Walks back from the end collecting characters until a dot. For example,
        ' "C:\doc\plan.pdf" gives "pdf". A name with no dot yields the whole path.
        For J = Len(Fichero) To 1 Step -1
            If Mid(Fichero, J, 1) = "." Then Exit For
            Cad = Mid(Fichero, J, 1) + Cad
        Next

        If CodARC = 0 Then
            Mifila = New_row("ARC")
            ' The new code is assigned to the local CodARC only. CodARC is ByVal, so the caller
            ' does not receive it.
            Mifila("CODARC") = 1 + Max_Campo("ARC", "CODARC", "", "")
            CodARC = Mifila("CODARC")
            Mifila("FICARC") = Tabla
            Mifila("CLVARC") = Codigo
            Mifila("FECARC") = Glo_Hoy
            Call QuitarNulos(Mifila, True, False, "")
            Call Graba("ARC", Mifila, "A", "", False, "", "", "", "", "")
        End If

        ' NOMARCARC receives the full path as given, not just the file name.
        Sql = "UPDATE ARC SET NOMARCARC = @Filename, EXTARCARC = @Extension, ARCARC = @Content, FECARC = '" + Glo_Hoy + "' WHERE CODARC = " & CodARC

        Cmdupdate = New SqlCommand()
        With Cmdupdate
            .Connection = ConexionSQL
            .CommandType = CommandType.Text
            .CommandText = Sql
            .Parameters.Add(New SqlParameter("@FileName", Fichero))
            .Parameters.Add(New SqlParameter("@Extension", Cad))
            .Parameters.Add(New SqlParameter("@Content", bytes))
            ConexionSQL.Open()
            Dim myTran As SqlTransaction
            myTran = Cmdupdate.Connection.BeginTransaction()
            ' Assign transaction object for a pending local transaction.
            Cmdupdate.Transaction = myTran
            Try
                .ExecuteNonQuery()
                myTran.Commit()
            Catch ex As SqlException
                ' An SqlException rolls back the update, leaving the earlier row content in place.
                myTran.Rollback()
            Finally
                myTran = Nothing
            End Try
            ConexionSQL.Close()
        End With
    End Sub

    ''' <summary>
    ''' Writes the stored content of ARC row CodARC to Fichero and then starts that file as a
    ''' process. Missing rows, an existing target and any exception each end with a message box.
    ''' </summary>
    Public Sub Recupera_Archivo(CodARC As Integer, Fichero As String)
        Try
            Dim Dt As DataSet = Sel("SELECT ARCARC, NOMARCARC, EXTARCARC FROM ARC WHERE CODARC = " & CodARC, "", "", False, False, "", "", False)
            If Dt.Tables(0).Rows.Count = 0 Then
                MsgBox("Código de archivo " & CodARC & " no encontrado")
                Exit Sub
            End If
            Dim Ext As String = "." & Dt.Tables(0).Rows(0)("EXTARCARC")
            ' The stored extension is appended only when Fichero contains no dot. For example,
            ' "C:\tmp\plan" with EXTARCARC "pdf" becomes "C:\tmp\plan.pdf".
            If InStr(Fichero, ".") = 0 Then Fichero += Ext

            ' An existing file is never overwritten. The user must choose another location.
            If Existe_fic(Fichero, False) Then
                MsgBox("El fichero ya existe. Elija otra ubicación")
                Exit Sub
            End If

            Dim bytes() As Byte = Dt.Tables(0).Rows(0)("ARCARC")

            Dim str As String = Fichero
            System.IO.File.WriteAllBytes(str, bytes)

            Using proc As New Process()
                proc.StartInfo = New ProcessStartInfo(str)
                proc.Start()
            End Using


        Catch ex As Exception
            MsgBox("Error en la recuperación del archivo - " + ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Stores in CFC.VFQRCFC a JPEG QR code encoding a verification URL, for SQL Server databases
    ''' only. It returns early when Num is empty or Fec is not a valid date.
    ''' </summary>
    Public Sub Guarda_VFQRCFC(Doc As String, Tip As String, Num As String, Fec As String, Tot As String)
        Dim txtQrCode As QrCodeImgControl = New QrCodeImgControl()
        Dim Texto As String

        If Nada(Num, True) Or Not IsDate(Fec) Then Exit Sub

        If SqlServer Then
            Depura("Generando VFQRCFC QR Verifactu " + Doc + "-" + Tip + "-" + Num + " " + Fec + " " + Tot, False)
            ' The series is Doc+Tip+Num and the date uses dd-MM-yyyy. Any comma in the amount text
            ' becomes a dot, e.g. 12,50 becomes 12.50.
            Texto = "https://prewww2.aeat.es/wlpl/TIKE-CONT/ValidarQR?nif=" + Arr_Nif(Glo_Emp_cif) + "&numserie=" + Doc + Tip + Num + "&fecha=" + Format(CDate(Fec), "dd-MM-yyyy") + "&importe=" + Replace(Valor(Tot), ",", ".")
            txtQrCode.Text = Texto
            ' The QR image is cloned so it stays usable after the control is disposed in the
            ' Finally block.
            Dim qrImage As Image = CType(txtQrCode.Image.Clone(), Image)

            Dim Cm As New SqlCommand("UPDATE CFC SET VFQRCFC = @BLOBData WHERE DOCCFC = @Doc AND TIPCFC = @Tip AND NUMCFC = @Num", ConexionSQL)
            Dim Data() As Byte
            Dim mStream As New MemoryStream
            qrImage.Save(mStream, System.Drawing.Imaging.ImageFormat.Jpeg)
            ReDim Data(mStream.Length - 1)
            mStream.Position = 0
            mStream.Read(Data, 0, mStream.Length)
            Dim Param As New SqlParameter("@BLOBData", SqlDbType.VarBinary, Data.Length, ParameterDirection.Input, False, 0, 0, Nothing, DataRowVersion.Current, Data)
            Cm.Parameters.Add(Param)
            Cm.Parameters.AddWithValue("@Doc", Doc)
            Cm.Parameters.AddWithValue("@Tip", Tip)
            ' Num is trimmed for the row match but used untrimmed inside the URL.
            Cm.Parameters.AddWithValue("@Num", Trim(Num))
            ConexionSQL.Open()
            Try
                Cm.ExecuteNonQuery()
            Finally
                ConexionSQL.Close()
                mStream.Dispose()
                qrImage.Dispose()
                txtQrCode.Dispose()
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Same as Guarda_VFQRCFC, but writes the QR code into CAC.VFQRCAC, matching on DOCCAC, TIPCAC
    ''' and NUMCAC.
    ''' </summary>
    Public Sub Guarda_VFQRCAC(Doc As String, Tip As String, Num As String, Fec As String, Tot As String)
        Dim txtQrCode As QrCodeImgControl = New QrCodeImgControl()
        Dim Texto As String

        If Nada(Num, True) Or Not IsDate(Fec) Then Exit Sub

        If SqlServer Then
            Depura("Generando VFQRCAC QR Verifactu " + Doc + "-" + Tip + "-" + Num + " " + Fec + " " + Tot, False)
            Texto = "https://prewww2.aeat.es/wlpl/TIKE-CONT/ValidarQR?nif=" + Arr_Nif(Glo_Emp_cif) + "&numserie=" + Doc + Tip + Num + "&fecha=" + Format(CDate(Fec), "dd-MM-yyyy") + "&importe=" + Replace(Valor(Tot), ",", ".")
            txtQrCode.Text = Texto
            ' The image is cloned for the same reason as in Guarda_VFQRCFC: it must survive the
            ' control's disposal in Finally.
            Dim qrImage As Image = CType(txtQrCode.Image.Clone(), Image)

            Dim Cm As New SqlCommand("UPDATE CAC SET VFQRCAC = @BLOBData WHERE DOCCAC = @Doc AND TIPCAC = @Tip AND NUMCAC = @Num", ConexionSQL)
            Dim Data() As Byte
            Dim mStream As New MemoryStream
            qrImage.Save(mStream, System.Drawing.Imaging.ImageFormat.Jpeg)
            ReDim Data(mStream.Length - 1)
            mStream.Position = 0
            mStream.Read(Data, 0, mStream.Length)
            Dim Param As New SqlParameter("@BLOBData", SqlDbType.VarBinary, Data.Length, ParameterDirection.Input, False, 0, 0, Nothing, DataRowVersion.Current, Data)
            Cm.Parameters.Add(Param)
            Cm.Parameters.AddWithValue("@Doc", Doc)
            Cm.Parameters.AddWithValue("@Tip", Tip)
            Cm.Parameters.AddWithValue("@Num", Trim(Num))
            ConexionSQL.Open()
            Try
                Cm.ExecuteNonQuery()
            Finally
                ConexionSQL.Close()
                mStream.Dispose()
                qrImage.Dispose()
                txtQrCode.Dispose()
            End Try
        End If
    End Sub

End Module
