' Moves file contents between disk and SQL Server BLOB columns. One pair of routines stores a
' local file in table IMA and writes it back to a fixed report path. Descargar_Ficheros_CONFIGCLI
' pulls every FICH row matching a name pattern from the CONFIGCLI catalog into local folders.
' Downloads stream each BLOB in 100-byte chunks through a sequential-access reader, so columns
' must be read left to right. The IMA routines open and close the shared ConexionSQL themselves,
' so it must be closed when they are called.
Imports System.Data.SqlClient
Imports System.IO


Partial Module Datos

    Public Sub Upload_Fichero_SQL(ByVal MiFichero As String)

        Dim Cabecera As Byte()
        Cabecera = GetFicheroParaUpload(MiFichero)

        Dim SQLComm As SqlCommand = New SqlCommand("INSERT INTO IMA(CODIMA, FICIMA, CLVIMA, FECIMA, IMAIMA) VALUES (1, 'FIC', 'FICHERO', '23-11-2021', @BLOBData) ", ConexionSQL)
        SQLComm.Parameters.Add("@BLOBData", SqlDbType.Image, Cabecera.Length).Value = Cabecera

        ConexionSQL.Open()
        Try
            SQLComm.ExecuteNonQuery()
        Finally
            ConexionSQL.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Streams each matching FICH row's DATFICH bytes into a file. When Ubicacion is given, every
    ''' row is written to that one path, and each row recreates it, so the last row's bytes remain.
    ''' Otherwise the target path is built from Glo_Unidad, CARFICH and NOMFICH. An IdPanta other
    ''' than -1 selects a form whose Msg1 label shows progress.
    ''' </summary>
    Public Sub Descargar_Ficheros_CONFIGCLI(ByVal Patron_Nomfich As String, ByVal CliFich As String, ByVal Carpeta As String, ByVal Ubicacion As String, ByVal IdPanta As Short)

        Dim Dfs As FileStream = Nothing
        Dim DBwrite As BinaryWriter

        Dim BufferSize As Integer = 100
        Dim Img(BufferSize - 1) As Byte
        Dim RetBytes As Long
        Dim StartPos As Long = 0
        Dim Nofi As String = ""
        Dim Carp As String = ""
        Dim Obse As String = ""
        Dim Ruta_Valida As Boolean = False

        Dim SentCarpeta As String = ""
        If Carpeta <> "" Then
            SentCarpeta = " AND CARFICH = @Carpeta"
        End If

        Dim Co As SqlClient.SqlConnection
        ' Reuses the configured connection but points it at CONFIGCLI, so "Initial
        ' Catalog=CONFIG;" becomes "Initial Catalog=CONFIGCLI;". When that marker is absent, a
        ' fixed CONFIGCLI connection string is used.
        If InStr(Comun_Publico.Config_ConnSql, "=CONFIG;") > 0 Then
            Co = New SqlConnection(Replace(Comun_Publico.Config_ConnSql, "=CONFIG;", "=CONFIGCLI;"))
        Else
            Co = New SqlConnection("Data Source=sqlconfig.example,1433;Initial Catalog=CONFIGCLI;" &
                                             "User ID=userconfigcli;Password=<password>;persist security info=True;" &
                                             "packet size=4096;Connect Timeout=300;" &
                                             "APP=Jalmera_ADMIN;WSID=CONFIGCLISTD|CONFIGCLI")
        End If
        Dim sqlread As SqlDataReader = Nothing
        Co.Open()
        Try
        ' Patron_Nomfich is a LIKE pattern, so the caller supplies wildcards such as "%". Nothing
        ' becomes an empty pattern, which matches only empty names. The folder filter is appended
        ' only when Carpeta is non-empty, and both values stay parameterized.
        Dim c As SqlCommand = New SqlClient.SqlCommand("SELECT '' AS A, NOMFICH, CARFICH, OBSFICH, DATFICH FROM FICH WHERE NOMFICH LIKE @Patron" & SentCarpeta & " ORDER BY NOMFICH", Co)
        c.Parameters.AddWithValue("@Patron", If(Patron_Nomfich, ""))
        If Carpeta <> "" Then
            c.Parameters.AddWithValue("@Carpeta", Carpeta)
        End If

        ' SequentialAccess lets DATFICH be read in pieces rather than loaded whole. In exchange,
        ' columns must be read in increasing order: the names in columns 1 to 3 first, then the
        ' bytes in column 4.
        sqlread = c.ExecuteReader(CommandBehavior.SequentialAccess)

        Do While sqlread.Read
            Nofi = sqlread.GetString(1).ToString
            Carp = sqlread.GetString(2).ToString
            Obse = sqlread.GetString(3).ToString

            ' Table values become parts of local paths, so NOMFICH must be a bare file name and
            ' CARFICH a relative folder. Rows failing this check are skipped only when no explicit
            ' Ubicacion is given.
            Ruta_Valida = Nombre_Relativo_Valido(Nofi, False) AndAlso (Carp = "" OrElse Nombre_Relativo_Valido(Carp, True))
            If Ubicacion = "" AndAlso Not Ruta_Valida Then
                Continue Do
            End If

            If Ubicacion <> "" Then
                Dfs = New FileStream(Ubicacion, FileMode.Create, FileAccess.Write)
            ElseIf Carp = "ZACT7" Then
                ' A ZACT7 file whose upper-cased name contains EXE goes to WsofysPath with EXE
                ' replaced, so "setup.exe" is saved as "SETUP.EXEOK". Other ZACT7 files go to
                ' WSOFYS-7 under Glo_Unidad.
                If InStr(UCase(Nofi), "EXE") > 0 Then
                    Dfs = New FileStream(Comun_Publico.WsofysPath & "\" & Replace(UCase(Nofi), "EXE", "EXEOK"), FileMode.Create, FileAccess.Write)
                Else
                    Dfs = New FileStream(Comun_Publico.Glo_Unidad & "\WSOFYS-7\" & Nofi, FileMode.Create, FileAccess.Write)
                End If
            Else
                Dfs = New FileStream(Comun_Publico.Glo_Unidad & "\" & Carp & "\" & Nofi, FileMode.Create, FileAccess.Write)
            End If
            DBwrite = New BinaryWriter(Dfs)

            ' Reset the starting byte for the new file.
            StartPos = 0

            ' Read the bytes from the database into the byte array,
            ' and write the contents of the array to the file.
            RetBytes = sqlread.GetBytes(4, StartPos, Img, 0, BufferSize)
            ' A full 100-byte read means more bytes may follow, and a short read ends the loop.
            ' For a 250-byte BLOB the reads return 100, 100 and 50, and the last 50 bytes are
            ' written after the loop.
            Do While RetBytes = BufferSize
                DBwrite.Write(Img)
                DBwrite.Flush()

                StartPos += BufferSize
                RetBytes = sqlread.GetBytes(4, StartPos, Img, 0, BufferSize)
                If IdPanta <> -1 Then
                    ' The running count appears only once StartPos reaches 1,100,000, where
                    ' Int(StartPos / 100000) first exceeds 10. At 1,234,500, for example, the
                    ' label shows 12.
                    If Int(StartPos / 100000) > 10 Then
                        Comun_Publico.Forms(IdPanta).Panta.Msg1.Text = "Descargando " & Nofi & " " & Int(StartPos / 100000)
                    Else
                        Comun_Publico.Forms(IdPanta).Panta.Msg1.Text = "Descargando " & Nofi
                    End If
                    ' DoEvents lets the label repaint during a long download, and the wait cursor
                    ' is set again afterwards.
                    System.Windows.Forms.Application.DoEvents()
                    System.Windows.Forms.Cursor.Current = Cursors.WaitCursor
                End If
            Loop
            ' Write the remaining buffer.
            DBwrite.Write(Img, 0, CInt(RetBytes))
            DBwrite.Flush()

            ' Close the output file.
            DBwrite.Close()
            Dfs.Close()

        Loop
        Finally
            ' Close the output file, the reader and the connection.
            If Dfs IsNot Nothing Then Dfs.Close()
            ' This cleanup also runs when a read or write throws, so the reader and the CONFIGCLI
            ' connection are released on failure.
            If sqlread IsNot Nothing Then sqlread.Close()
            Co.Close()
        End Try

        ' Runs once after all rows, using the name, folder and OBSFICH of the last row read.
        ' OBSFICH is taken as digits in yyyyMMddHHmmss form, which Mid splits into year, month,
        ' day, hour, minute and second. The result becomes the modified time of the file at the
        ' same path chosen in the loop.
        If Ubicacion = "" AndAlso Obse <> "" AndAlso Ruta_Valida Then
            If Carp = "ZACT7" AndAlso InStr(UCase(Nofi), "EXE") > 0 Then
                My.Computer.FileSystem.GetFileInfo(Comun_Publico.WsofysPath & "\" & Replace(UCase(Nofi), "EXE", "EXEOK")).LastWriteTime = New DateTime(CInt(Mid(Obse, 1, 4)), CInt(Mid(Obse, 5, 2)), CInt(Mid(Obse, 7, 2)), CInt(Mid(Obse, 9, 2)), CInt(Mid(Obse, 11, 2)), CInt(Mid(Obse, 13, 2)))
            ElseIf Carp = "ZACT7" Then
                My.Computer.FileSystem.GetFileInfo(Comun_Publico.Glo_Unidad & "\WSOFYS-7\" & Nofi).LastWriteTime = New DateTime(CInt(Mid(Obse, 1, 4)), CInt(Mid(Obse, 5, 2)), CInt(Mid(Obse, 7, 2)), CInt(Mid(Obse, 9, 2)), CInt(Mid(Obse, 11, 2)), CInt(Mid(Obse, 13, 2)))
            Else
                My.Computer.FileSystem.GetFileInfo(Comun_Publico.Glo_Unidad & "\" & Carp & "\" & Nofi).LastWriteTime = New DateTime(CInt(Mid(Obse, 1, 4)), CInt(Mid(Obse, 5, 2)), CInt(Mid(Obse, 7, 2)), CInt(Mid(Obse, 9, 2)), CInt(Mid(Obse, 11, 2)), CInt(Mid(Obse, 13, 2)))
            End If
        End If
    End Sub


    ''' <summary>
    ''' Accepts only relative names. It rejects empty text, invalid path characters, any colon,
    ''' rooted paths, separators when PermiteCarpetas is False, and any segment made only of dots
    ''' and spaces, such as ".." in "A\..\B". Empty segments, as in "A\\B", pass.
    ''' </summary>
    Private Function Nombre_Relativo_Valido(ByVal Nombre As String, ByVal PermiteCarpetas As Boolean) As Boolean
        If String.IsNullOrEmpty(Nombre) Then Return False
        If Nombre.IndexOfAny(Path.GetInvalidPathChars()) >= 0 OrElse Nombre.Contains(":") Then Return False
        If Path.IsPathRooted(Nombre) Then Return False
        If Not PermiteCarpetas AndAlso (Nombre.Contains("\") OrElse Nombre.Contains("/")) Then Return False
        For Each Parte As String In Nombre.Split("\"c, "/"c)
            If Parte <> "" AndAlso Parte.Trim(" "c, "."c) = "" Then Return False
        Next
        Return True
    End Function

    ''' <summary>
    ''' Reads the whole file into memory in one call, closing the reader and the stream before the
    ''' array is returned.
    ''' </summary>
    Public Function GetFicheroParaUpload(ByVal filePath As String) As Byte()

        Dim fs As New FileStream(filePath, FileMode.Open, FileAccess.Read)
        Dim br As New System.IO.BinaryReader(fs)
        Dim Cabecera As Byte() = br.ReadBytes(fs.Length)

        br.Close()
        fs.Close()
        Return (Cabecera)

    End Function

    ''' <summary>
    ''' Writes the BLOB of IMA row 1 to art_000.rpt under AppDrive\BRALETRO-S7, using the same
    ''' 100-byte chunk loop as the CONFIGCLI download. If several rows match, each one recreates the
    ''' file.
    ''' </summary>
    Public Sub Download_Fichero_SQL()
        Dim Rpt2 As SqlCommand = New SqlClient.SqlCommand("SELECT CODIMA, IMAIMA FROM IMA WHERE CODIMA = 1 ", ConexionSQL)

        Dim Dfs As FileStream = Nothing
        Dim DBwrite As BinaryWriter

        Dim BufferSize As Integer = 100
        Dim Img(BufferSize - 1) As Byte
        Dim RetBytes As Long
        Dim StartPos As Long = 0

        Dim sqlread As SqlDataReader = Nothing
        ConexionSQL.Open()
        Try
        sqlread = Rpt2.ExecuteReader(CommandBehavior.SequentialAccess)

        Do While sqlread.Read
            sqlread.GetInt32(0).ToString()
            ' Create a file to hold the output.
            Dfs = New FileStream(AppDrive & "\BRALETRO-S7\art_000.rpt", FileMode.Create, FileAccess.Write)
            DBwrite = New BinaryWriter(Dfs)

            ' Reset the starting byte for the new file.
            StartPos = 0

            ' Read the bytes from the database into the byte array,
            ' and write the contents of the array to the file.
            RetBytes = sqlread.GetBytes(1, StartPos, Img, 0, BufferSize)
            Do While RetBytes = BufferSize
                DBwrite.Write(Img)
                DBwrite.Flush()

                StartPos += BufferSize
                RetBytes = sqlread.GetBytes(1, StartPos, Img, 0, BufferSize)
            Loop

            ' Write the remaining buffer.
            DBwrite.Write(Img, 0, CInt(RetBytes))
            DBwrite.Flush()

            ' Close the output file.
            DBwrite.Close()
            Dfs.Close()
        Loop
        Finally
            If Dfs IsNot Nothing Then Dfs.Close()
            If sqlread IsNot Nothing Then sqlread.Close()
            ConexionSQL.Close()
        End Try

    End Sub

    ''' <summary>
    ''' Builds a label such as "(CAT - login - name)" from Glo_Catalogo, Glo_SqlUser and Glo_Usu.
    ''' The SQL login is left out when it equals "SA", which gives "(CAT - name)".
    ''' </summary>
    Public Function Datos_Catalogo_Usuario() As String
        Dim Salida As String = ""
        Salida = Salida & "(" & Comun_Publico.Glo_Catalogo
        If Glo_SqlUser <> "SA" Then
            Salida = Salida & " - " & Glo_SqlUser
        End If
        Salida = Salida & " - " & Glo_Usu
        Salida = Salida & ")"
        Return (Salida)
    End Function

End Module
