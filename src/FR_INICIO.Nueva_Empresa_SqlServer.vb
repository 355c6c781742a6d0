' Creates a new company on SQL Server from a connection line whose fields are separated by "|",
' and has the user pick the company folder. It validates the folder name and checks that the
' required files and data paths exist. It builds a server-level connection, rejects the request if
' a database of that name already exists, then turns the CREATE7.SQL template into WCREA.SQL. That
' script restores an empty backup under the company name and runs through osql. Afterwards it
' writes the encrypted connection to SOFYSSQL.TXT and registers the folder in CONFIG.TXT. Several
' shared globals are set along the way (Glo_Unidad, SqlServer, SqlExpress, the Glo_Emp_*
' defaults).
Imports System.Data.SqlClient
Imports System.Drawing
Imports System.IO
Imports System.Data.OleDb
Imports Meltavia.Comun_Publico
Imports Meltavia.Datos
Imports System.Net.Mail
Imports System.Management

Partial Public Class FR_INICIO
    Inherits System.Windows.Forms.Form

#Region "CREACION CUENTA EMPRESA.MDF"

    Public Sub Nueva_Empresa_SqlServer(ByVal DatosConexion As String)
        Dim Empresa As String
        Dim DatosConexProv As String
        Dim Empresa_Alta As String
        Dim Campos() As String
        Dim Servidor As String
        Dim Directorio As String
        Dim FicheroVacia As String
        Dim BDVacia As String
        Dim Publi2 As String
        Campos = Get_Campos(DatosConexion)
        ' When the line has a non-empty third field, a fifth field marked with "##" is decrypted
        ' and the third field is blanked. The line is rebuilt from fields 1, 2, 4 and 5, so
        ' everything after this works with an empty third field.
        If UBound(Campos) >= 5 AndAlso Campos(3) <> "" Then
            'Demasiadas malas conexiones. Se fuerza a password cifrado en todas las conexiones
            If InStr(Campos(5), "##") > 0 Then
                Campos(5) = Des_Catalogo_Usuario_Password(Campos(3), Campos(5))
            End If
            Campos(3) = ""
            DatosConexion = Campos(1) & "|" & Campos(2) & "||" & Campos(4) & "|" & Campos(5)
        End If
        If UBound(Campos) < 5 Then
            MsgBox("Datos de Conexión incorrectos")
            Exit Sub
        End If
        Servidor = AppDrive
        Directorio = InputBox("Nueva empresa en el servidor " & Campos(2), "CREAR EMPRESA", Servidor & "\SOFYSDAT\DEMO")
        ' A bare name typed without a path is placed under the default tree, e.g. "ACME" becomes
        ' AppDrive & "\SOFYSDAT\ACME"; a full path is kept as typed.
        If InStr(Directorio, "SOFYSDAT") = 0 And Directorio = Nombre_Fichero(Directorio) Then
            Directorio = Servidor & "\SOFYSDAT\" & Directorio
        End If
        If Nada(Directorio) Then Exit Sub
        If Arj_Compatible(Directorio) = False Then Exit Sub
        Empresa = Nombre_Fichero(Directorio)
        If Nada(Empresa) Then Exit Sub

        ' The data files go on the company folder's drive, as Glo_Unidad is set below.
        Dim Unidad_Datos As String = Servidor
        ' A drive-letter path such as "d:\SOFYSDAT\ACME" gives "D:". Any other form keeps the
        ' program drive, which only affects the paths shown in the help text below.
        If Mid(Directorio, 2, 2) = ":\" Then Unidad_Datos = UCase(Mid(Directorio, 1, 2))
        Dim Msg As String
        Msg = "Si está intentando crear una empresa que ya existía con anterioridad siga estos pasos:" & vbCrLf & vbCrLf
        Msg = Msg & "1.- Renombre la carpeta " & vbCrLf
        Msg = Msg & "    " & Directorio & vbCrLf
        Msg = Msg & "             con el nombre " & vbCrLf
        Msg = Msg & "    " & Replace(Directorio, Empresa, Empresa & "_ANT") & vbCrLf
        Msg = Msg & vbCrLf
        Msg = Msg & "2.- Renombre el archivo " & vbCrLf
        Msg = Msg & "    " & Unidad_Datos & "\SQLDATOS\" & Empresa & "_LOG.ldf" & vbCrLf
        Msg = Msg & "             con el nombre " & vbCrLf
        Msg = Msg & "    " & Unidad_Datos & "\SQLDATOS\" & Empresa & "_LOG.ldf_ANT" & vbCrLf
        Msg = Msg & vbCrLf
        Msg = Msg & "3.- Renombre el archivo " & vbCrLf
        Msg = Msg & "    " & Unidad_Datos & "\SQLDATOS\" & Empresa & "_DATA.mdf" & vbCrLf
        Msg = Msg & "             con el nombre " & vbCrLf
        Msg = Msg & "    " & Unidad_Datos & "\SQLDATOS\" & Empresa & "_DATA.mdf_ANT" & vbCrLf
        Msg = Msg & vbCrLf
        Msg = Msg & "3.- Cree la empresa como si fuera una empresa nueva (con el mismo nombre que tenía antes)" & vbCrLf
        Msg = Msg & vbCrLf
        Msg = Msg & "4.- Copie todos los archivos que hay en la carpeta " & vbCrLf
        Msg = Msg & "     " & Directorio & "_ANT" & vbCrLf
        Msg = Msg & "             a la carpeta " & vbCrLf
        Msg = Msg & "     " & Directorio & vbCrLf
        Msg = Msg & "   *** SIN REEMPLAZAR EL ARCHIVO SOFYSSQL.TXT cuando se le pregunte ***" & vbCrLf
        Msg = Msg & vbCrLf
        Msg = Msg & "6.- Entre en la empresa creada y use la opción de restaurar copia de seguridad (de la última copia generada, archivo .bak)"

        ' In development mode the existing folder can be renamed with a "0" prefix, e.g.
        ' "C:\SOFYSDAT\ACME" to "C:\SOFYSDAT\0ACME", and the loop tests the original path again.
        ' Otherwise an existing folder always aborts with the recovery steps.
        While Existe_dir(Directorio)
            If Glo_Desarrollo Then
                If vbYes = MsgBox("¿Deseas renombrar " & vbCrLf & Directorio & " a " & vbCrLf & Replace(Directorio, "\SOFYSDAT\", "\SOFYSDAT\0") & vbCrLf & " y crear la nueva?", vbYesNo + vbDefaultButton2) Then
                    Rename(Directorio, Replace(Directorio, "\SOFYSDAT\", "\SOFYSDAT\0"))
                Else
                    MsgBox("AVISO: EMPRESA YA EXISTENTE. CARPETA " & Directorio & vbCrLf & vbCrLf & Msg)
                    Exit Sub
                End If
            Else
                MsgBox("AVISO: EMPRESA YA EXISTENTE. CARPETA " & Directorio & vbCrLf & vbCrLf & Msg)
                Exit Sub
            End If
        End While
        If Len(Nombre_Fichero(Directorio)) <= 3 Then
            MsgBox("La empresa tiene que tener al menos 3 carácteres")
            Exit Sub
        End If
        If IsNumeric(Mid(Nombre_Fichero(Directorio), 1, 1)) Then
            MsgBox("El nombre debe empezar por una letra.")
            Exit Sub
        End If
        If Not Existe_fic(AppDrive & "\WSOFYS-7\CREATE7.SQL") Then
            MsgBox("Necesita el fichero " & AppDrive & "\WSOFYS-7\CREATE7.SQL para poder crear la empresa")
            Exit Sub
        End If
        ' Both version checks use the same connection; only Sql2017 true with Sql2008 false
        ' selects the VACIA12 backup. The logical file prefix chosen here is reused by the MOVE
        ' and MODIFY FILE statements in the script.
        If Sql2017(Genera_Cnn(DatosConexion)) And Not Sql2008(Genera_Cnn(DatosConexion)) Then
            BDVacia = "VACIA12.bak"
            FicheroVacia = "VACIA12"
        Else
            BDVacia = "VACIASQL.bak"
            FicheroVacia = "VACIASQL"
        End If
        If Not Existe_fic(AppDrive & "\WSOFYS-7\" & BDVacia) Then
            MsgBox("Necesita el fichero " & AppDrive & "\WSOFYS-7\" & BDVacia & " para poder crear la empresa")
            Exit Sub
        End If
        ' The SQLDATOS folder goes on the same drive as the company folder, e.g.
        ' "c:\SOFYSDAT\ACME" gives "C:"; a folder under the program's drive AppDrive gives AppDrive.
        ' Any other path aborts.
        If Mid(Directorio, 2, 2) = ":\" Then
            Glo_Unidad = UCase(Mid(Directorio, 1, 2))
        ElseIf InStr(Directorio, AppDrive & "\") = 1 Then
            Glo_Unidad = AppDrive
        Else
            Glo_Unidad = ""
        End If
        If Glo_Unidad = "" Then
            MsgBox("No se pudo establecer la ubicación de la carpeta SQLDATOS" & vbCrLf & "La empresa a crear debe tener un formato similar a: " & vbCrLf & vbCrLf & Servidor & "\SOFYSDAT\XXXXXXXX" & vbCrLf & vbCrLf & "donde XXXXXXXX es el código de la empresa")
            Exit Sub
        End If
        ' The folder's existence is checked again after MkDir, so the script never points its data
        ' files at a missing SQLDATOS folder.
        If Not Existe_dir(Glo_Unidad & "\SQLDATOS") Then MkDir(Glo_Unidad & "\SQLDATOS")
        If Not Existe_dir(Glo_Unidad & "\SQLDATOS") Then
            MsgBox("No se pudo crear la carpeta " & Glo_Unidad & "\SQLDATOS")
            Exit Sub
        End If
        ' The test is whether the company name appears inside the word SQLEXPRESS, so a name such
        ' as "EXPRESS" is rejected.
        If InStr("SQLEXPRESS", UCase(Empresa)) > 0 Then
            MsgBox("Nombre " & Empresa & " incorrecto")
            Exit Sub
        End If
        Empresa_Alta = DatosConexion
        Campos = Get_Campos(Empresa_Alta)
        ' A server written as "(local)" becomes the machine name without parentheses, e.g.
        ' "(local)\SQLEXPRESS" gives "MYPC\SQLEXPRESS". osql and the machine-name swaps further
        ' down need it in that form.
        Campos(2) = Replace(Campos(2), "local", Environment.MachineName)
        Campos(2) = Replace(Campos(2), "(", "")
        Campos(2) = Replace(Campos(2), ")", "")
        Empresa_Alta = Campos(1) & "|" & Campos(2) & "|" & Campos(3) & "|" & Campos(4) & "|" & Campos(5)
        ' An empty third field followed by an sa user is filled with the company name, and "SA" is
        ' normalised to "sa". This per-company line is what osql and SOFYSSQL.TXT use.
        Empresa_Alta = Replace(Empresa_Alta, "||sa", "|" & Empresa & "|sa")
        Empresa_Alta = Replace(Empresa_Alta, "||SA", "|" & Empresa & "|sa")
        ' The password is decrypted again if the rebuilt line still carries the "##" marker,
        ' because osql needs it in plain form.
        If InStr(Empresa_Alta, "##") > 0 Then
            Campos = Comun_Publico.Get_Campos(Empresa_Alta)
            Campos(5) = Version7.Des_Catalogo_Usuario_Password(Campos(3), Campos(5))
            Empresa_Alta = Campos(1) & "|" & Campos(2) & "|" & Campos(3) & "|" & Campos(4) & "|" & Campos(5)
        End If
        If Existe_fic(Glo_Unidad & "\SQLDATOS\" & Empresa & "_DATA.mdf") Then
            MsgBox("AVISO: El archivo " & Glo_Unidad & "\SQLDATOS\" & Empresa & "_DATA.mdf ya existe" & vbCrLf & vbCrLf & Msg)
            Exit Sub
        End If
        If Existe_fic(Glo_Unidad & "\SQLDATOS\" & Empresa & "_LOG.ldf") Then
            MsgBox("AVISO: El archivo " & Glo_Unidad & "\SQLDATOS\" & Empresa & "_LOG.ldf ya existe" & vbCrLf & vbCrLf & Msg)
            Exit Sub
        End If
        SqlServer = True
        If InStr(UCase(Empresa_Alta), "SQLEXPRESS") > 0 Then SqlExpress = True
        DatosConexProv = Empresa_Alta
        ' The company name is stripped out to get a server-level connection for querying master.
        ' The machine name is parked behind a placeholder first, so a company "ACME" on machine
        ' "ACMEPC" leaves "ACMEPC" intact.
        DatosConexProv = Replace(DatosConexProv, Environment.MachineName, "_maquina_")
        DatosConexProv = Replace(DatosConexProv, Empresa, "")
        DatosConexProv = Replace(DatosConexProv, "_maquina_", Environment.MachineName)
#Region "Prueba de conexión"
        Dim Orden As String
        Dim ConexProv As String
        Orden = "SELECT * FROM MASTER..SYSDATABASES"
        ConexProv = Genera_Cnn(DatosConexProv)
        Dim DSP As DataSet
        DSP = Sel(Orden, "", ConexProv)

        ' A DataSet with no tables means the query failed. The message offers three SQLEXPRESS
        ' spellings of the same connection for the user to try.
        If DSP.Tables.Count = 0 Then
            MsgBox("Conexión incorrecta. Pruebe a cambiar mayúsculas y minúsculas en el nombre del servidor y password. Pruebe también las siguientes conexiones : " + vbCr + LCase(Replace(DatosConexProv, Environment.MachineName, Environment.MachineName & "\SQLEXPRESS,1433")) + vbCr + Replace(DatosConexProv, Environment.MachineName, Environment.MachineName & "\SQLEXPRESS") + vbCr + UCase(Replace(DatosConexProv, Environment.MachineName, Environment.MachineName & "\SQLEXPRESS")))
            Exit Sub
        End If
        ' Single quotes in the name are doubled so the lookup stays a valid literal. Any matching
        ' row means the database exists, and its filename is reported.
        Orden = "SELECT * FROM MASTER..SYSDATABASES WHERE NAME = '" & Replace(Empresa, "'", "''") & "'"
        ConexProv = Genera_Cnn(DatosConexProv)
        DSP = Sel(Orden, "", ConexProv)
        If (DSP.Tables(0).Rows.Count > 0) Then
            MsgBox("Base de datos " & Empresa & " ya existente en " & DSP.Tables(0).Rows(0).Item("filename"))
            Exit Sub
        End If
#End Region


#Region "Ver Idioma SQL"
        ' Only lines that contain "SQLSERVER" get this step. Each of the three Spanish language
        ' names is tried, and sa's default language is set to whichever exists on the server.
        If InStr(UCase(DatosConexProv), "SQLSERVER") Then 'ES INSTALACION NUEVA
            Orden = "if (select count(*) from master..syslanguages where name = 'Spanish') > 0 exec sp_defaultlanguage sa, 'Spanish'"
            Sql(Orden, Genera_Cnn(DatosConexProv))
            Orden = "if (select count(*) from master..syslanguages where name = 'español') > 0 exec sp_defaultlanguage sa, 'español'"
            Sql(Orden, Genera_Cnn(DatosConexProv))
            Orden = "if (select count(*) from master..syslanguages where name = 'Español') > 0 exec sp_defaultlanguage sa, 'Español'"
            Sql(Orden, Genera_Cnn(DatosConexProv))
        End If
#End Region
        FileOpen(1, WsofysPath & "\CREATE7.SQL", OpenMode.Input)
        FileOpen(2, WsofysPath & "\WCREA.SQL", OpenMode.Output)
        ' Each template line is copied with ##PATH## and ##EMPRESA## filled in. A template that
        ' still contains CREATE TABLE or INSERT INTO is treated as outdated, and both files are
        ' closed before leaving.
        While Not EOF(1)
            Publi2 = LineInput(1)
            If InStr(Publi2, "CREATE TABLE") > 0 Or InStr(Publi2, "INSERT INTO") > 0 Then
                FileClose(1)
                FileClose(2)
                MsgBox("AVISO: Fichero CREATE7.sql no está actualizado. Descárguelo de www.proveedor.example")
                Exit Sub
            End If
            Publi2 = Replace(Publi2, "##PATH##", Glo_Unidad & "\SQLDATOS\")
            Publi2 = Replace(Publi2, "##EMPRESA##", Empresa)
            PrintLine(2, Publi2)
        End While
        PrintLine(2, "GO")

        ' The empty backup is restored as the new database, and its logical data and log files are
        ' moved to Empresa_DATA.mdf and Empresa_LOG.ldf in SQLDATOS. These are the same names
        ' checked earlier to refuse an existing company.
        PrintLine(2, "RESTORE DATABASE " & Empresa & " FROM DISK='" & AppDrive & "\WSOFYS-7\" & BDVacia & "' WITH REPLACE, MOVE '" & FicheroVacia & "_DATA' TO N'" & Glo_Unidad & "\SQLDATOS\" & Empresa & "_DATA.mdf', MOVE '" & FicheroVacia & "_LOG' TO N'" & Glo_Unidad & "\SQLDATOS\" & Empresa & "_LOG.ldf'")
        PrintLine(2, "GO")
        ' The logical file names are renamed from the backup's prefix to the company name, so the
        ' files match the new database.
        PrintLine(2, "ALTER DATABASE " & Empresa & " MODIFY FILE (NAME = '" & FicheroVacia & "_Data', NEWNAME = '" & Empresa & "_Data')")
        PrintLine(2, "ALTER DATABASE " & Empresa & " MODIFY FILE (NAME = '" & FicheroVacia & "_Log', NEWNAME = '" & Empresa & "_Log')")
        PrintLine(2, "GO")

        ' A marker row is inserted and then selected with NOCOUNT, so the report written by osql
        ' shows the success text when the whole script ran.
        PrintLine(2, "INSERT INTO " & Empresa & "..PAR (USUPAR,CODPAR,NOMPAR,VALPAR) VALUES ('XTODOS','NUEVAEMP','*** EMPRESA CREADA CORRECTAMENTE ***','NUEVAEMP')")
        PrintLine(2, "GO")
        PrintLine(2, "SET NOCOUNT ON SELECT NOMPAR FROM " & Empresa & "..PAR WHERE CODPAR = 'NUEVAEMP'")

        FileClose(1)
        FileClose(2)
        ' EMPRESA : Creación de la carpeta EMPRESA
        MkDir(Directorio)
        If Not Existe_dir(Directorio) Then
            MsgBox("AVISO: NO SE PUDO CREAR LA CARPETA " & Directorio)
            Exit Sub
        End If
        Glo_Empresa = "NOMBRE DE SU EMPRESA, S.L."
        Glo_Emp_sub = "SUBNOMBRE DE SU EMPRESA"
        Glo_Emp_cif = "C.I.F."
        Glo_Emp_dir = "DIRECCION"
        Glo_Emp_cpo = "CODIGO POSTAL"
        Glo_Emp_pob = "POBLACION"
        Glo_Emp_prv = "PROVINCIA"
        Glo_Emp_tel = "TELEFONO"
        Glo_Emp_fax = "FAX"
        Glo_Emp_ema = "E-MAIL"
        Glo_Emp_web = "PAGINA WEB"
        Glo_Emp_re1 = ""
        Glo_Emp_re2 = ""
        Campos = Get_Campos(Empresa_Alta)
        ' Shell waits for osql to finish. Empty user and password switch to Windows authentication
        ' (-E); otherwise the plain password from the per-company line is passed. Error 53 means
        ' osql could not be started, so the new folder is removed and the program ends.
        On Error Resume Next
        Err.Clear()
        If Campos(4) = "" And Campos(5) = "" Then
            Shell("osql -S" & Servidor_Ok(Campos(2)) & " -E -i " & WsofysPath & "\WCREA.SQL -o " & WsofysPath & "\INFORME.TXT", AppWinStyle.MaximizedFocus, True)
        Else
            Shell("osql -S" & Servidor_Ok(Campos(2)) & " -U" & Campos(4) & " -P" & Campos(5) & " -i " & WsofysPath & "\WCREA.SQL -o " & WsofysPath & "\INFORME.TXT", AppWinStyle.MaximizedFocus, True)
        End If
        If Err.Number = 53 Then
            MsgBox("ERROR EN LA LLAMADA A SQLSERVER" & vbCrLf & vbCrLf & "Falta el archivo OSQL o no está instalado SQLSERVER" & vbCrLf & vbCrLf & Err.Description)
            RmDir(Directorio)
            End
        End If
        On Error GoTo 0
        ' Usuario y Password cifrado
        Campos(5) = Version7.Mod_Catalogo_Usuario_Password(Campos(3), Campos(5))

        Empresa_Alta = "SQLSERVER|" & Campos(2) & "|" & Campos(3) & "|" & Campos(4) & "|" & Campos(5)
        ' SOFYSSQL.TXT y WSOFYS\CONFIG.TXT - Se crean los archivos
        FileOpen(1, Directorio & "\SOFYSSQL.TXT", OpenMode.Output)
        PrintLine(1, Empresa_Alta)
        FileClose(1)
        If Nada(Config(UCase(Directorio))) Then
            FileOpen(1, WsofysPath & "\CONFIG.TXT", OpenMode.Append)
            PrintLine(1, "")
            PrintLine(1, Nombre_Fichero(Directorio) & "|" & Directorio)
            FileClose(1)
        End If
        Glo_No_Hagas_El_1 = True
        ' Notepad opens the osql report without waiting, so the user can read the result while the
        ' final check runs.
        Shell("NOTEPAD " & WsofysPath & "\INFORME.TXT", AppWinStyle.MaximizedFocus)
        ' COMPROBACION FINAL INDENTIFICAIÓN EMPRESA CREADA
        Orden = "SELECT * FROM MASTER..SYSDATABASES WHERE NAME = '" & Replace(Empresa, "'", "''") & "'"
        ' The final lookup uses the original connection with its third field blanked. If the new
        ' database is missing from master, the program ends instead of returning.
        ConexProv = Genera_Cnn(DatosConexion)
        DSP = Sel(Orden, "", ConexProv)
        If (DSP.Tables(0).Rows.Count = 0) Then
            MsgBox("ERROR en la creación de la empresa " & Empresa)
            End
        End If
        MsgBox("Empresa creada. Cierre esta ventana y vuelva a entrar a la aplicación." & vbCr & vbCr & "Pulse F1 en la pantalla principal para ver los pasos de configuración")
    End Sub
#End Region

End Class
