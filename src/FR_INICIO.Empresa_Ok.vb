' Opens the company chosen on the login form. It derives the global folder paths from the given
' parent path and folder name. It then either builds a SQL Server connection string from the
' company's SOFYSSQL.TXT or, without that file, checks the Access BRALETRO.MDB and validates the
' user. In SQL mode the connection file may be rewritten with an encoded password. In development
' mode a chain of checks on server name, password and catalog asks for confirmation before a live
' company is entered. Once the company exists, Inicia, Carga_Cfg and Get_Par run before any Par
' value is read, then the scale, linked catalogs, version, language and cached screens are loaded
' and the form closes, while several failures end the whole program with End instead of returning
' False.
Imports System.IO

Partial Public Class FR_INICIO
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' Wemp is the company folder name and Path its parent folder; both are expected to end with a
    ''' backslash, because the globals are built from them by plain concatenation. The function
    ''' returns True only after the company is opened and the form is closed. It returns False when
    ''' the folder name fails the format check, when the company is not found, or when Carga_Cfg
    ''' refuses it.
    ''' </summary>
    Private Function Empresa_Ok(ByVal Wemp As String, ByVal Path As String) As Boolean

        ' Development server name. A SOFYSSQL.TXT line containing it is rewritten to point at
        ' Servidor_Interhp, and finding it in Glo_Dns in development mode is one of the conditions
        ' that trigger that rewrite.
        Dim Servidor_InterNoumobil As String
        ' Replacement server placed into the rewritten line; the part after the comma is the port
        ' of the SQL Server data source.
        Dim Servidor_Interhp As String
        ' Holds the exact SOFYSSQL.TXT line whose password was in plain form, so the rewrite loop
        ' can find and replace just that line.
        Dim Servidor_Original As String
        'Determina los servidores que utiliza nuestro sistema
        Dim Ok As Boolean
        ' True when the last connection line parsed had a password without the "##" marker,
        ' meaning it must be written back in encoded form.
        Dim Cambiar_Servidor As Boolean
        Dim Cambia_Base_Sql As Boolean = False
        ' Decides between opening the company and the not-found branch at the end; only the Access
        ' checks and Carga_Cfg can turn it False.
        Dim Existe_Emp As Boolean

        ' When Nada holds for both login boxes, or both contain ADMIN, and the program runs in
        ' development mode with FALLA in the folder name, the development login is filled in. The
        ' rest of the method then reads the credentials from the boxes as usual.
        If (Nada(USUARIO.Text, False) And Nada(PASSWORD.Text, False)) Or (USUARIO.Text = "ADMIN" And PASSWORD.Text = "ADMIN") Then
            If Glo_Desarrollo And InStr(Wemp, "FALLA") > 0 Then
                USUARIO.Text = "USUDEV"
                PASSWORD.Text = "<PASSWORD_DESARROLLO>"
            End If
        End If

        Servidor_Original = CStr(0)

        Servidor_InterNoumobil = "SERVIDOR1.EXAMPLE\SQL2005"
        Servidor_Interhp = "SERVIDOR2.EXAMPLE\SQL2019,1488"

        ' Only local folders are checked: UNC paths and folders under SOFYSDATCLI skip the name
        ' test. The message drops the last character of Wemp, the trailing backslash, so
        ' "EMPRESA1\" is shown as EMPRESA1. Returning here happens before the login boxes are
        ' disabled, so the user can correct the folder and retry.
        If InStr(Path, "\\") = 0 And InStr(Path, "SOFYSDATCLI") = 0 Then
            If Not Arj_Compatible(Path & Wemp) Then
                MsgBox("Renombre la carpeta " & Mid(Wemp, 1, Len(Wemp) - 1) & " y ponga una abreviatura o código de empresa de 8 carácteres máximo y sin espacios ni signos de puntuación")
                Return False
            End If
        End If

        ' From here the login boxes stay disabled until the company opens or one of the failure
        ' branches enables them again.
        USUARIO.Enabled = False
        PASSWORD.Enabled = False

        Cursor.Current = Cursors.WaitCursor

        ' Default result; the not-found branch at the end returns without changing it.
        Empresa_Ok = False

        ' Everything after this works on upper-case names, so the folder, path and catalog
        ' comparisons further down are written in upper case.
        Path = UCase(Path)
        Wemp = UCase(Wemp)

        ' Worked example: Path "c:\datos\" and Wemp "emp1\" give Glo_EmpDir "EMP1", Glo_PathSinEmp
        ' "C:\DATOS\", Glo_Path "C:\DATOS\EMP1\", Glo_PathSin "C:\DATOS\EMP1" and
        ' Glo_Path_Braletro "C:\DATOS\EMP1\BRALETRO.MDB".
        Glo_EmpDir = Replace(Wemp, "\", "")
        Glo_PathSinEmp = Path
        Glo_Path = Path & Glo_EmpDir & "\"

        Glo_PathSin = Mid(Glo_Path, 1, Len(Glo_Path) - 1)

        Glo_Path_Braletro = Path & Glo_EmpDir & "\BRALETRO.MDB"

        ' The user code is stored upper-case but the password exactly as typed; Glo_Usu also
        ' becomes the Workstation ID of the SQL connection string.
        Glo_Usu = UCase(USUARIO.Text)
        Glo_Pass = PASSWORD.Text

        ' Cleared because every qualifying SOFYSSQL.TXT line appends its own keywords to it.
        SqlDatos = ""
        ' A path like "X:\..." sets its drive letter, a folder under the program's drive AppDrive
        ' sets AppDrive. UNC paths leave Glo_Unidad empty, and the not-found message then names no
        ' drive.
        If Mid(Glo_Path, 2, 2) = ":\" Then
            Glo_Unidad = UCase(Mid(Glo_Path, 1, 2))
        ElseIf InStr(Glo_Path, UCase(AppDrive) & "\") = 1 Then
            Glo_Unidad = AppDrive
        Else
            Glo_Unidad = ""
        End If

        Existe_Emp = True
        ' A restore batch file left for this company in the program drive's SOFYSDAT folder is
        ' deleted before the company is opened.
        If Existe_fic(AppDrive + "\SOFYSDAT\RESTAURA_" & Glo_EmpDir & ".BAT", False) Then
            Kill(AppDrive + "\SOFYSDAT\RESTAURA_" & Glo_EmpDir & ".BAT")
        End If

        Dim Linea As String
        ' The presence of SOFYSSQL.TXT in the company folder selects SQL Server mode; without it
        ' the company is treated as an Access database.
        If Existe_fic(Glo_Path & "SOFYSSQL.TXT", False) Then

            Existe_Emp = True

            ' File number 1 is opened shared and read-only. The rewrite further down reuses number
            ' 1, so this file must be closed first, which happens right after the loop.
            FileOpen(1, Glo_Path & "SOFYSSQL.TXT", OpenMode.Input, OpenAccess.Read, OpenShare.Shared)
            Do While Not EOF(1)
                Linea = LineInput(1)

                ' The flag checks below run on every line, including lines starting with "-" that
                ' the connection parser skips.
                If InStr(UCase(Linea), "SIN-INTERNET") > 0 Then
                    Glo_Sin_Internet = True
                End If

                If InStr(UCase(Linea), "CONFIGCLI") > 0 Then
                    Version7.Usa_CONFIGCLI_ServidorVirtual()
                End If

                ' A line where the token is written with a leading minus contains both strings, so
                ' it leaves Glo_Usa_MS365 unchanged.
                If InStr(UCase(Linea), "MS365") > 0 And InStr(UCase(Linea), "-MS365") = 0 Then
                    Glo_Usa_MS365 = True
                End If


                ' Blank lines and lines starting with "-" carry no connection; the inner test also
                ' skips CONFIGCLI lines even when they have no leading minus.
                If Not Nada(Linea, False) And Mid(Linea, 1, 1) <> "-" Then
                    'para que no lea las lineas de configuración de la pantalla de configuración dependiente de win7 o win10 ( Empieza por "-CONFIGCLI---WIN10" )
                    If InStr(UCase(Linea), "CONFIGCLI") = 0 Then

                        ' Only a warning: the line is still parsed and used below.
                        If InStr(UCase(Linea), "SQLSERVER") > 0 And ((InStr(Linea, "(") > 0 Or InStr(Linea, ")") > 0)) Then
                            MsgBox("Posible conexión incorrecta " & Linea & vbCr & " Elimine los signos ( y )")
                        End If

                        Dim Campos_SQLTXT() As String
                        ' Fields are read from index 1, as the line written back further down
                        ' shows: SQLSERVER is field 1, then server, catalog, user and password in
                        ' fields 2 to 5. Lines with fewer fields are ignored, and when several
                        ' lines qualify each one overwrites the Glo_ connection values.
                        Campos_SQLTXT = Get_Campos(Linea)

                        If UBound(Campos_SQLTXT) >= 5 Then

                            Campos_SQLTXT(2) = Servidor_Ok(Campos_SQLTXT(2)) 'Cambia dns si se ha cambiado la dirección en dns
                            Glo_Dns = Campos_SQLTXT(2)
                            Glo_Catalogo = UCase(Campos_SQLTXT(3))
                            ' A catalog of three characters or fewer stops the whole program:
                            ' "ABC" is refused, "ABCD" is accepted.
                            If Len(Glo_Catalogo) <= 3 Then
                                MsgBox(Glo_Catalogo & " Nombre incorrecto. La longitud de la empresa debe ser mayor de 3 carácteres.")
                                End
                            End If
                            Glo_SqlUser = Campos_SQLTXT(4)
                            Glo_SqlPass = Campos_SQLTXT(5)

                            ' A password containing "##" is stored encoded and is decoded with the
                            ' catalog as input. Any other password is taken as plain text, and the
                            ' whole line is remembered so the rewrite after the loop can store it
                            ' encoded through Mod_Catalogo_Usuario_Password.
                            If InStr(Glo_SqlPass, "##") > 0 Then
                                Glo_SqlPass = Des_Catalogo_Usuario_Password(Glo_Catalogo, Glo_SqlPass)
                                Cambiar_Servidor = False
                            Else
                                Cambiar_Servidor = True
                                Servidor_Original = Linea
                            End If

                            ' Example: server SRV\INST,1433, catalog EMP1, user u and password p
                            ' give "Data Source=SRV\INST,1433;Initial Catalog=EMP1;User
                            ' ID=u;Password=p;Workstation ID=" followed by the user code. An empty
                            ' user or password leaves its keyword out entirely.
                            SqlDatos = SqlDatos & "Data Source=" & Glo_Dns & ";"
                            SqlDatos = SqlDatos & "Initial Catalog=" & Glo_Catalogo & ";"
                            If Glo_SqlUser <> "" Then SqlDatos = SqlDatos & "User ID=" & Glo_SqlUser & ";"
                            If Glo_SqlPass <> "" Then SqlDatos = SqlDatos & "Password=" & Glo_SqlPass & ";"
                            SqlDatos = SqlDatos & "Workstation ID=" & Glo_Usu
                            SqlServer = True

                            ' The test covers the whole string, so SQLEXPRESS anywhere, such as in
                            ' the instance name, sets the flag; this method never clears it.
                            If InStr(UCase(SqlDatos), "SQLEXPRESS") > 0 Then SqlExpress = True
                            ' Size limits and the BRALETRO.MDB password and protection values are
                            ' reset for every SQL company.
                            Max_Tallas = 20
                            Max_Colores = 60

                            Password_Braletro = ""
                            Protegida = False


                            ' Clearing the error flag here is what lets the connection step after
                            ' the loop run. If no line qualifies, the flag keeps whatever value it
                            ' had before this call.
                            Conexión_erronea = False
                            Glo_Gru = ""

                        End If
                    End If  '--------------------------------------------------------------------

                End If
            Loop '-----------------------------------------------------------------------------
            FileClose(1)

            ' Connects with the connection built from the globals and then calls Graba_Odbc. When
            ' Config_Sql is False, a second connection to CONFIG.MDB is opened and
            ' Conexion_Siempre_Config records that this extra connection is in use.
            If Not Conexión_erronea Then
                Conecta(Genera_Cnn("", ""))

                Siempre_Abierta = False

                Graba_Odbc("", "")

                If Not Config_Sql Then
                    Conexion_Siempre_Config = True
                    Conecta(Genera_Cnn("CONFIG.MDB", ""))
                Else
                    Conexion_Siempre_Config = False
                End If

            End If

            '-----------------------------
            If SqlServer Then

                ' VB gives And a higher precedence than Or, so this reads as: a plain password was
                ' found, or Glo_Dns holds one of the three development server names while in
                ' development mode. An empty password never triggers the rewrite.
                If Not Nada(Glo_SqlPass, False) Then
                    If Cambiar_Servidor Or InStr(Glo_Dns, Servidor_InterNoumobil) > 0 And Glo_Desarrollo Or InStr(Glo_Dns, "SERVIDORXP") > 0 And Glo_Desarrollo Or InStr(Glo_Dns, "SERVIDORHP\SQLEXPRESS2012") > 0 And Glo_Desarrollo Then
                        ' The file is copied to SOFYSSQL.SEG, read back from the copy and
                        ' rewritten in place line by line. The copy is deleted only after both
                        ' files are closed, so an interrupted rewrite leaves it behind.
                        FileCopy(Glo_Path & "SOFYSSQL.TXT", Glo_Path & "SOFYSSQL.SEG")

                        FileOpen(1, Glo_Path & "SOFYSSQL.SEG", OpenMode.Input, OpenAccess.Default, OpenShare.Default)

                        FileOpen(2, Glo_Path & "SOFYSSQL.TXT", OpenMode.Output, OpenAccess.Default, OpenShare.Default)

                        Do While Not EOF(1)
                            Linea = LineInput(1)
                            ' Only the remembered plain-password line is replaced, and it is
                            ' written back with the encoded password. Every other line is copied
                            ' unchanged unless a development rule below matches it.
                            If Linea = Servidor_Original Then
                                If Cambiar_Servidor Then
                                    Linea = "SQLSERVER|" & Glo_Dns & "|" & Glo_Catalogo & "|" & Glo_SqlUser & "|" & Mod_Catalogo_Usuario_Password(Glo_Catalogo, Glo_SqlPass)
                                End If
                            End If

                            ' In development mode, a line pointing at the first development server
                            ' is replaced by one using Servidor_Interhp. Ok records that the file
                            ' changed, and the development checks further down then end the
                            ' program so the user logs in again with the new file.
                            If InStr(Linea, Servidor_InterNoumobil) > 0 And Glo_Desarrollo Then
                                Linea = "SQLSERVER|" & Replace(Glo_Dns, Servidor_InterNoumobil, Servidor_Interhp) & "|" & Glo_Catalogo & "|" & Glo_SqlUser & "|" & "<PASSWORD_SQL_DESARROLLO_1>"
                                Ok = True
                            End If

                            If InStr(Linea, "SERVIDORXP") > 0 And Glo_Desarrollo Then
                                Linea = "SQLSERVER|" & Replace(Glo_Dns, "SERVIDORXP", "192.168.9.250\SQLEXPRESS2012") & "|" & Glo_Catalogo & "|" & Glo_SqlUser & "|" & "<PASSWORD_SQL_DESARROLLO_2>"
                                ' If Glo_Dns already carried an instance name, the substitution
                                ' above produces two instance names in a row; this collapses them
                                ' into one.
                                Linea = Replace(Linea, "\SQLEXPRESS2012\SQLEXPRESS", "\SQLEXPRESS2012")
                                Ok = True
                            End If


                            ' Each line, changed or not, is written to file 2, so the rewritten
                            ' file keeps every line of the original in the same order.
                            PrintLine(2, Linea)
                        Loop
                        FileClose(1)
                        FileClose(2)
                        Kill(Glo_Path & "SOFYSSQL.SEG")

                        ' The local BRALETRO.MDB is removed every time the connection file is
                        ' rewritten.
                        If Existe_fic(Glo_Path & "BRALETRO.MDB", False) Then
                            Kill(Glo_Path & "BRALETRO.MDB")
                        End If
                    End If

                End If
            End If

        Else
            'FIN SQLSERVER
            If Not Existe_fic(Glo_Path_Braletro, False) Then
                Existe_Emp = False
            End If

            If Existe_Emp Then
                'Comprobacion del usuario
                If Not Valida_Usuario_Access() Then
                    Existe_Emp = False
                End If

            End If

        End If

        ' Es_EmpresaOK marks that a confirmation was already asked, so the checks that test it
        ' stop asking after the first match. Every question defaults to No, and any answer but Yes
        ' ends the program.
        Es_EmpresaOK = False
        If Glo_Desarrollo Or Glo_DesarrolloBraletro Then
            If Ok Then
                ' Reached when the development rewrite changed SOFYSSQL.TXT. The current
                ' connection was built from the old values, so the program stops and must be
                ' started again.
                MsgBox("SE HAN HECHO CAMBIOS EN LA CONFIGURACIÓN DE ACCESO AL SERVIDOR EN SOFYSSQL.TXT. VUELVA A ENTRAR")

                End
            End If

            ' InStr finds each pattern anywhere in Glo_Dns, not only at its start; some checks
            ' upper-case the name first and others compare the raw string.
            If Not Es_EmpresaOK And (InStr(UCase(Glo_Dns), "185.157.") > 0 Or InStr(UCase(Glo_Dns), "185.90.") > 0 Or InStr(UCase(Glo_Dns), "2.136.") > 0) Then
                If vbYes <> MsgBox("***AVISO*** Vas a entrar en " & Glo_Catalogo & " buena en tiempo real. Entra sólo para consultas y para cambiar preferencias o parámetros. ¿Deseas continuar?", vbYesNo + vbDefaultButton2, "OFICINA BRALETRO") Then
                    End
                End If
                Es_EmpresaOK = True
            End If

            If Not Es_EmpresaOK And InStr(UCase(Glo_Dns), "203.0.113.21") > 0 Then
                If vbYes <> MsgBox("***AVISO*** Vas a entrar en " & Glo_Catalogo & " buena en tiempo real. Entra sólo para consultas y para cambiar preferencias o parámetros. ¿Deseas continuar?", vbYesNo + vbDefaultButton2, "OFICINA BRALETRO") Then
                    End
                End If
                Es_EmpresaOK = True
            End If

            If Not Es_EmpresaOK And InStr(UCase(Glo_Dns), "51.210.") > 0 Then
                If vbYes <> MsgBox("***AVISO*** Vas a entrar en " & Glo_Catalogo & " buena en tiempo real. Entra sólo para consultas y para cambiar preferencias o parámetros. ¿Deseas continuar?", vbYesNo + vbDefaultButton2, "OFICINA BRALETRO") Then
                    End
                End If
                Es_EmpresaOK = True
            End If

            If Not Es_EmpresaOK And InStr(UCase(Glo_Dns), "51.91.80") > 0 Then
                If vbYes <> MsgBox("***AVISO*** Vas a entrar en " & Glo_Catalogo & " buena en tiempo real. Entra sólo para consultas y para cambiar preferencias o parámetros. ¿Deseas continuar?", vbYesNo + vbDefaultButton2, "OFICINA BRALETRO") Then
                    End
                End If
                Es_EmpresaOK = True
            End If

            If Not Es_EmpresaOK And InStr(UCase(Glo_Dns), "203.0.113.22") > 0 Then
                If vbYes <> MsgBox("***AVISO*** Vas a entrar en " & Glo_Catalogo & " buena en tiempo real. Entra sólo para consultas y para cambiar preferencias o parámetros. ¿Deseas continuar?", vbYesNo + vbDefaultButton2, "OFICINA BRALETRO") Then
                    End
                End If
                Es_EmpresaOK = True
            End If

            If Not Es_EmpresaOK And InStr(UCase(Glo_Dns), "203.0.113.23") > 0 Then
                If vbYes <> MsgBox("***AVISO*** Vas a entrar en " & Glo_Catalogo & " buena en tiempo real. Entra sólo para consultas y para cambiar preferencias o parámetros. ¿Deseas continuar?", vbYesNo + vbDefaultButton2, "OFICINA BRALETRO") Then
                    End
                End If
                Es_EmpresaOK = True
            End If

            If Not Es_EmpresaOK And InStr(Glo_Dns, "203.0.113.24") > 0 Then
                ' Some prompts show a fixed customer label instead of the catalog name.
                If vbYes <> MsgBox("***AVISO*** Vas a entrar en CLIENTE 1 buena en tiempo real. Entra sólo para consultas y para cambiar preferencias o parámetros. ¿Deseas continuar?", vbYesNo + vbDefaultButton2, "OFICINA BRALETRO") Then
                    End
                End If
                Es_EmpresaOK = True
            End If

            ' Host names in the style of dynamic DNS services count as live. The three listed host
            ' names and one catalog are passed over by this check.
            If Not Es_EmpresaOK And (InStr(UCase(Glo_Dns), ".es") > 0 Or InStr(UCase(Glo_Dns), "FROM-MI") > 0 Or InStr(UCase(Glo_Dns), "DYNDNS") > 0 Or InStr(UCase(Glo_Dns), "DDNS") > 0 Or InStr(UCase(Glo_Dns), "SERVEFTP") > 0 Or InStr(UCase(Glo_Dns), "DYNALIAS") > 0 Or InStr(UCase(Glo_Dns), "BLOGDNS") > 0 Or InStr(UCase(Glo_Dns), "NO-IP") > 0 Or InStr(UCase(Glo_Dns), "DNS") > 0) Then
                If InStr(UCase(Glo_Dns), UCase("servidor-virtual2.example")) = 0 And InStr(UCase(Glo_Dns), UCase("servidor-virtual.example")) = 0 And InStr(UCase(Glo_Dns), UCase("servidor-remoto.example")) = 0 And Glo_Catalogo <> "ALABAU2" Then
                    If vbYes <> MsgBox("***AVISO*** Vas a entrar en " & Glo_Catalogo & " buena en tiempo real. Entra sólo para consultas y para cambiar preferencias o parámetros. ¿Deseas continuar?", vbYesNo + vbDefaultButton2, "OFICINA BRALETRO") Then
                        End
                    End If
                    Es_EmpresaOK = True
                End If
            End If

            ' Password-based checks: a connection using this password is asked about unless
            ' Empresa reports one of the demo or test catalogs.
            If Not Es_EmpresaOK And (Glo_SqlPass = "<PASSWORD_SQL_CLIENTE_1>" And Not Empresa("DEMO") And Not Empresa("PRUEBAS")) Then
                If vbYes <> MsgBox("***AVISO*** Vas a entrar en CLIENTE 2 buena en tiempo real. Entra sólo para consultas y para cambiar preferencias o parámetros. ¿Deseas continuar?", vbYesNo + vbDefaultButton2, "OFICINA BRALETRO") Then
                    End
                End If
                Es_EmpresaOK = True
            End If

            If Not Es_EmpresaOK And Glo_SqlPass = "<PASSWORD_SQL_CLIENTE_2>" Then
                If vbYes <> MsgBox("***AVISO*** Vas a entrar en CLIENTE 3 buena en tiempo real. Entra sólo para consultas y para cambiar preferencias o parámetros. ¿Deseas continuar?", vbYesNo + vbDefaultButton2, "OFICINA BRALETRO") Then
                    End
                End If
                Es_EmpresaOK = True
            End If
            If Not Es_EmpresaOK And InStr(Glo_Dns, "203.0.113.25") > 0 Then
                If vbYes <> MsgBox("***AVISO*** Vas a entrar en CLIENTE 4 buena en tiempo real. Entra sólo para consultas y para cambiar preferencias o parámetros. ¿Deseas continuar?", vbYesNo + vbDefaultButton2, "OFICINA BRALETRO") Then
                    End
                End If
                Es_EmpresaOK = True
            End If

            ' These comparisons need Glo_Dns to equal the whole string, port included, unlike the
            ' InStr checks around them.
            If Not Es_EmpresaOK And Glo_Dns = "203.0.113.26,1433" Then
                If vbYes <> MsgBox("***AVISO*** Vas a entrar en CLIENTE 5 buena en tiempo real. Entra sólo para consultas y para cambiar preferencias o parámetros. ¿Deseas continuar?", vbYesNo + vbDefaultButton2, "OFICINA BRALETRO") Then
                    End
                End If
                Es_EmpresaOK = True
            End If

            If Not Es_EmpresaOK And InStr(Glo_Dns, "203.0.113.27") > 0 Then
                If vbYes <> MsgBox("***AVISO*** Vas a entrar en CLIENTE 6 / CLIENTE 7 / ETC. buena en tiempo real. Entra sólo para consultas y para cambiar preferencias o parámetros. ¿Deseas continuar?", vbYesNo + vbDefaultButton2, "OFICINA BRALETRO") Then
                    End
                End If
                Es_EmpresaOK = True
            End If

            If Not Es_EmpresaOK And Glo_Dns = "203.0.113.28,1433" Then
                If vbYes <> MsgBox("***AVISO*** Vas a entrar en CLIENTE 8 buena en tiempo real. Entra sólo para consultas y para cambiar preferencias o parámetros. ¿Deseas continuar?", vbYesNo + vbDefaultButton2, "OFICINA BRALETRO") Then
                    End
                End If
                Es_EmpresaOK = True
            End If

            If Not Es_EmpresaOK And Glo_Dns = "203.0.113.29,1433" Then
                If vbYes <> MsgBox("***AVISO*** Vas a entrar en CLIENTE 9 buena en tiempo real. Entra sólo para consultas y para cambiar preferencias o parámetros. ¿Deseas continuar?", vbYesNo + vbDefaultButton2, "OFICINA BRALETRO") Then
                    End
                End If
                Es_EmpresaOK = True
            End If

            If Glo_Dns = "203.0.113.30,1433" Then
                If vbYes <> MsgBox("***AVISO*** Vas a entrar en CLIENTE 10 buena en tiempo real. Entra sólo para consultas y para cambiar preferencias o parámetros. ¿Deseas continuar?", vbYesNo + vbDefaultButton2, "OFICINA BRALETRO") Then
                    End
                End If
                Es_EmpresaOK = True
            End If

            If Glo_Dns = "203.0.113.31,1444" Then
                If vbYes <> MsgBox("***AVISO*** Vas a entrar en CLIENTE 11 buena en tiempo real. Entra sólo para consultas y para cambiar preferencias o parámetros. ¿Deseas continuar?", vbYesNo + vbDefaultButton2, "OFICINA BRALETRO") Then
                    End
                End If
                Es_EmpresaOK = True
            End If

            If Not Es_EmpresaOK And InStr(UCase(Glo_Dns), "PORTATIL1.EXAMPLE") > 0 Then
                If vbYes <> MsgBox("***AVISO*** Vas a entrar en CLIENTE 12 buena en tiempo real. Entra sólo para consultas y para cambiar preferencias o parámetros. ¿Deseas continuar?", vbYesNo + vbDefaultButton2, "OFICINA BRALETRO") Then
                    End
                End If
                Es_EmpresaOK = True
            End If

            If Not Es_EmpresaOK And InStr(UCase(Glo_Dns), "203.0.113.32") > 0 Then
                If vbYes <> MsgBox("***AVISO*** Vas a entrar en " & Glo_Catalogo & " buena en tiempo real. Entra sólo para consultas y para cambiar preferencias o parámetros. ¿Deseas continuar?", vbYesNo + vbDefaultButton2, "OFICINA BRALETRO") Then
                    End
                End If
                Es_EmpresaOK = True
            End If

            If Not Es_EmpresaOK And InStr(UCase(Glo_Dns), "203.0.113.33") > 0 Then
                If vbYes <> MsgBox("***AVISO*** Vas a entrar en CLIENTE 13 buena en tiempo real. Entra sólo para consultas y para cambiar preferencias o parámetros. ¿Deseas continuar?", vbYesNo + vbDefaultButton2, "OFICINA BRALETRO") Then
                    End
                End If
                Es_EmpresaOK = True
            End If

            If Not Es_EmpresaOK And InStr(UCase(Glo_Dns), "203.0.113.34") > 0 Then
                If vbYes <> MsgBox("***AVISO*** Vas a entrar en " & Glo_Catalogo & " buena en tiempo real. Entra sólo para consultas y para cambiar preferencias o parámetros. ¿Deseas continuar?", vbYesNo + vbDefaultButton2, "OFICINA BRALETRO") Then
                    End
                End If
                Es_EmpresaOK = True
            End If

            If Not Es_EmpresaOK And InStr(UCase(Glo_Dns), "193.") > 0 Then
                If vbYes <> MsgBox("***AVISO*** Vas a entrar en " & Glo_Catalogo & " buena en tiempo real. Entra sólo para consultas y para cambiar preferencias o parámetros. ¿Deseas continuar?", vbYesNo + vbDefaultButton2, "OFICINA BRALETRO") Then
                    End
                End If
                Es_EmpresaOK = True
            End If

            If Not Es_EmpresaOK And InStr(UCase(Glo_Dns), "194.") > 0 Then
                If vbYes <> MsgBox("***AVISO*** Vas a entrar en " & Glo_Catalogo & " buena en tiempo real. Entra sólo para consultas y para cambiar preferencias o parámetros. ¿Deseas continuar?", vbYesNo + vbDefaultButton2, "OFICINA BRALETRO") Then
                    End
                End If
                Es_EmpresaOK = True
            End If

            If Not Es_EmpresaOK And InStr(UCase(Glo_Dns), "88.") > 0 Then
                If vbYes <> MsgBox("***AVISO*** Vas a entrar en " & Glo_Catalogo & " buena en tiempo real. Entra sólo para consultas y para cambiar preferencias o parámetros. ¿Deseas continuar?", vbYesNo + vbDefaultButton2, "OFICINA BRALETRO") Then
                    End
                End If
                Es_EmpresaOK = True
            End If

            If Not Es_EmpresaOK And InStr(UCase(Glo_Dns), "46.") > 0 Then
                If vbYes <> MsgBox("***AVISO*** Vas a entrar en " & Glo_Catalogo & " buena en tiempo real. Entra sólo para consultas y para cambiar preferencias o parámetros. ¿Deseas continuar?", vbYesNo + vbDefaultButton2, "OFICINA BRALETRO") Then
                    End
                End If
                Es_EmpresaOK = True
            End If

            If Not Es_EmpresaOK And InStr(UCase(Glo_Dns), "95.") > 0 Then
                If vbYes <> MsgBox("***AVISO*** Vas a entrar en " & Glo_Catalogo & " buena en tiempo real. Entra sólo para consultas y para cambiar preferencias o parámetros. ¿Deseas continuar?", vbYesNo + vbDefaultButton2, "OFICINA BRALETRO") Then
                    End
                End If
                Es_EmpresaOK = True
            End If

            If Not Es_EmpresaOK And (InStr(UCase(Glo_Dns), "81.") > 0 Or InStr(UCase(Glo_Dns), "82.") > 0 Or InStr(UCase(Glo_Dns), "83.") > 0 Or InStr(UCase(Glo_Dns), "84.") > 0 Or InStr(UCase(Glo_Dns), "85.") > 0) Then
                If vbYes <> MsgBox("***AVISO*** Vas a entrar en " & Glo_Catalogo & " buena en tiempo real. Entra sólo para consultas y para cambiar preferencias o parámetros. ¿Deseas continuar?", vbYesNo + vbDefaultButton2, "OFICINA BRALETRO") Then
                    End
                End If
                Es_EmpresaOK = True
            End If

            If Not Es_EmpresaOK And InStr(UCase(Glo_Dns), "5.56") > 0 Then
                If vbYes <> MsgBox("***AVISO*** Vas a entrar en " & Glo_Catalogo & " buena en tiempo real. Entra sólo para consultas y para cambiar preferencias o parámetros. ¿Deseas continuar?", vbYesNo + vbDefaultButton2, "OFICINA BRALETRO") Then
                    End
                End If
                Es_EmpresaOK = True
            End If

            If Not Es_EmpresaOK And InStr(UCase(Glo_Dns), ".ES") > 0 Then
                If vbYes <> MsgBox("***AVISO*** Vas a entrar en " & Glo_Catalogo & " buena en tiempo real. Entra sólo para consultas y para cambiar preferencias o parámetros. ¿Deseas continuar?", vbYesNo + vbDefaultButton2, "OFICINA BRALETRO") Then
                    End
                End If
                Es_EmpresaOK = True
            End If

            If Not Es_EmpresaOK And InStr(Glo_Dns, "192.168.1.202") > 0 Then
                If vbYes <> MsgBox("***AVISO*** Vas a entrar en " & Glo_Catalogo & " buena en tiempo real. Entra sólo para consultas y para cambiar preferencias o parámetros. ¿Deseas continuar?", vbYesNo + vbDefaultButton2, "OFICINA BRALETRO") Then
                    End
                End If
                Es_EmpresaOK = True
            End If

            If Not Es_EmpresaOK And InStr(Glo_Dns, "192.168.6.91") > 0 Then
                If vbYes <> MsgBox("***AVISO*** Vas a entrar en " & Glo_Catalogo & " buena en tiempo real. Entra sólo para consultas y para cambiar preferencias o parámetros. ¿Deseas continuar?", vbYesNo + vbDefaultButton2, "OFICINA BRALETRO") Then
                    End
                End If
                Es_EmpresaOK = True
            End If

            ' AndAlso evaluates the catalog list only when the host matches; the prompt then names
            ' the catalog as a company.
            If Not Es_EmpresaOK And InStr(UCase(Glo_Dns), "SERVIDOR-VIRTUAL.EXAMPLE") > 0 AndAlso (Empresa("JC88") Or Empresa("CC88") Or Empresa("PR88") Or Empresa("CPUCHE")) Then
                If vbYes <> MsgBox("***AVISO*** Vas a entrar en la empresa " & Glo_Catalogo & " buena en tiempo real. Entra sólo para consultas y para cambiar preferencias o parámetros. ¿Deseas continuar?", vbYesNo + vbDefaultButton2, "OFICINA BRALETRO") Then
                    End
                End If
                Es_EmpresaOK = True
            End If

            ' For the listed hosts, only the catalogs named below are asked about. The two test
            ' catalogs in the final AndAlso are excluded even when an earlier Empresa call
            ' matched.
            If Not Es_EmpresaOK AndAlso (InStr(UCase(Glo_Dns), "SERVIDOR-VIRTUAL2.EXAMPLE") > 0 Or InStr(UCase(Glo_Dns), "NS1.EXAMPLE") > 0 Or InStr(UCase(Glo_Dns), "203.0.113.35") > 0 Or InStr(UCase(Glo_Dns), "NS2.EXAMPLE") > 0) Then
                If (Empresa("MARTISQL") Or Empresa("NEWCOL") Or Empresa("RUBENSAN") Or Empresa("VMONREAL") Or Empresa("MAPARICI") Or Empresa("CRESPOH") Or Empresa("CREYSI") Or Empresa("INMOB") Or Empresa("FALLA") _
                   Or Empresa("ROMERO") Or Empresa("SHENGHF") Or Empresa("SOURCING") Or Empresa("TPV001") Or Empresa("TPV002") Or Empresa("TPV003") Or Empresa("TPV004") Or Empresa("TPV005") Or Empresa("TPV006") _
                   Or Empresa("TPV007") Or Empresa("TPV008") Or Empresa("TPV009") Or Empresa("TPV010") Or Empresa("TPV011") Or Empresa("TPV012") Or Empresa("TPV013") Or Empresa("TPV014") _
                   Or Empresa("TPV015") Or Empresa("TPV016") Or Empresa("TPV017") Or Empresa("TPV018") Or Empresa("TPV019") Or Empresa("TPV020") Or Empresa("CPUCHE") _
                  Or Empresa("NAVATRAN") Or Empresa("CABANENC") Or Empresa("ARANDIGA") Or Empresa("ARANDIAL") Or Empresa("ARANDICB") Or Empresa("MARTOSE") Or Empresa("ESCRICHE") Or Empresa("INOXRICO") Or Empresa("PEATONAL") _
                  Or Empresa("MERCATAP") Or Empresa("ANGULOS") Or Empresa("CCH0") Or Empresa("CELDA") Or Empresa("PROFESA") Or Empresa("BCALPE") Or Empresa("COERA")) _
                  AndAlso (Not Empresa("ARANDPRU") And Not Empresa("PRUESCRICH")) Then
                    If vbYes <> MsgBox("***AVISO*** Vas a entrar en la empresa " & Glo_Catalogo & " buena en tiempo real. Entra sólo para consultas y para cambiar preferencias o parámetros. ¿Deseas continuar?", vbYesNo + vbDefaultButton2, "OFICINA BRALETRO") Then
                        End
                    End If
                    Es_EmpresaOK = True
                End If

                If Not Es_EmpresaOK Then
                    ' The list starts and ends with a comma, and the catalog is wrapped in commas,
                    ' so only whole names match. A catalog equal to one entry is found, but one
                    ' made of just the first letters of an entry is not, because that shorter name
                    ' between commas does not appear in the list.
                    If InStr(",JMASOC,DISTEST,EDELWEIS,INVERMAS,INVLEDE,REFWORKS,JESUS,COPE2,PRCHEL2,IBOMON,ALQUILER,", "," & UCase(Glo_Catalogo) & ",") > 0 Then
                        If vbYes <> MsgBox("***AVISO*** Vas a entrar en la empresa " & Glo_Catalogo & " buena en tiempo real. Entra sólo para consultas y para cambiar preferencias o parámetros. ¿Deseas continuar?", vbYesNo + vbDefaultButton2, "OFICINA BRALETRO") Then
                            End
                        End If
                        Es_EmpresaOK = True
                    End If
                End If

            End If

        End If

        ' In SQL mode Existe_Emp is still True here; in Access mode it is False when the database
        ' or user check failed.
        If Existe_Emp Then

            ' Glo_ConnStr is not built in this method; a connection string containing usuconsulta
            ' sets the query-only permission flag.
            If InStr(Glo_ConnStr, "usuconsulta") > 0 Then Permiso_Solo_Consultas = True

            ' The progress label takes the place of the search and new-company controls while the
            ' company loads; they are restored only if Carga_Cfg refuses the company.
            Abriendo.Visible = True

            Buscar_Empresa.Enabled = False
            Buscar_Empresa.Visible = False
            Nueva.Enabled = False
            CreaConn.Enabled = False

            ' The result is set before loading continues; later failures either end the program or
            ' set it back to False.
            Empresa_Ok = True
            If Cadena(Glo_Path) = "" Then
                End
            End If

            If SqlServer Then

                Abriendo.Text = "Abriendo Empresa " & Glo_Catalogo & "     Servidor: " & Glo_Dns

            Else
                Abriendo.Text = "Abriendo Empresa " & Glo_EmpDir & "     Datos Access"
            End If
            ' DoEvents lets the label repaint before the long steps below. The wait cursor is set
            ' again because processing messages resets Cursor.Current.
            Application.DoEvents()
            Cursor.Current = Cursors.WaitCursor

            ' Development warning when the data source has no explicit port. "SRV\INST,1433"
            ' contains ",14" and passes; "SRV\INST" triggers the message.
            If (Glo_Desarrollo Or Glo_DesarrolloBraletro) And Not Nada(Glo_Dns, False) Then
                If InStr(Glo_Dns, ",15") = 0 And InStr(Glo_Dns, ",14") = 0 And InStr(Glo_Dns, "s,1") = 0 And InStr(Glo_Dns, "S,1") = 0 Then
                    MsgBox("*******************************************************" & vbCrLf & "AVISO. CONEXIÓN " & Glo_Dns & " FALTA ,1433" & vbCrLf & "*******************************************************")
                End If
            End If

            ' The offer to add the company to the start list appears only outside
            ' DesarrolloBraletro mode, for paths without PRUEBA or RANDOR, when Config finds no
            ' entry for the path and the user is not a TAREAS account. The appended line has the
            ' form "EMP1|C:\DATOS\EMP1" and is preceded by a separator line.
            If Not Glo_DesarrolloBraletro And InStr(Glo_PathSin, "PRUEBA") = 0 And InStr(Glo_PathSin, "RANDOR") = 0 Then
                If Nada(Config(UCase(Glo_PathSin)), False) And Mid(Glo_Usu, 1, 6) <> "TAREAS" Then
                    If vbYes = MsgBox("¿Desea añadir esta empresa a la lista de empresas de inicio?", vbYesNo + vbDefaultButton2) Then
                        FileOpen(1, WsofysPath & "\CONFIG.TXT", OpenMode.Append, OpenAccess.Default, OpenShare.Default)

                        PrintLine(1, vbCr)
                        PrintLine(1, UCase(Glo_EmpDir) & "|" & UCase(Glo_PathSin))

                        FileClose(1)
                    End If
                End If
            End If

            ' Inicia receives the parent folder and the folder name separately; Carga_Cfg follows
            ' it and is given Existe_Emp.
            Inicia(Glo_Usu, Glo_PathSinEmp, Glo_EmpDir)

            ' A leftover SERVACT7.BAT in the program folder is removed on every successful open.
            If Existe_fic(WsofysPath & "\SERVACT7.BAT", False) Then
                Kill(WsofysPath & "\SERVACT7.BAT")
            End If

            ' Existe_Emp is True when this call starts, so the refusal branch below can only run
            ' if Carga_Cfg changes the variable through its parameter.
            Carga_Cfg(True, Existe_Emp)

            If Not Existe_Emp Then
                ' The login was refused, so closing the form now ends the program again.
                Conexión_erronea = True
                Glo_Usu = ""
                USUARIO.Enabled = True
                PASSWORD.Enabled = True
                Iniciando = False

                USUARIO.Focus()
                ' The caret is placed after the last character so the user can keep typing the
                ' user code.
                USUARIO.SelectionStart = USUARIO.TextLength + 1
                USUARIO.SelectionLength = 0

                Abriendo.Visible = False

                Buscar_Empresa.Visible = True
                Buscar_Empresa.Enabled = True
                Nueva.Enabled = True
                CreaConn.Enabled = True

                ' The progress label and the search, new and connection controls are all restored
                ' so another company can be chosen.
                Empresa_Ok = False
                Exit Function
            End If

            Glo_Pda = False
            Glo_Tpv = False

            ' PDA mode accepts any initial screen starting with PRIN-PDA, while TPV mode needs
            ' exactly PRIN-TPV.
            If Mid(Pantalla_Inicial, 1, 8) = "PRIN-PDA" Then
                Glo_Pda = True
            End If

            If Pantalla_Inicial = "PRIN-TPV" Then
                Glo_Tpv = True
            End If

            ' For one catalog, a missing logo file in the company folder is only reported; opening
            ' continues.
            If Empresa("C0000000") Then
                If Not Existe_fic(Glo_Path & "SUALFONT 03.jpg", False) Then
                    MsgBox("Falta el logotipo en " & Glo_Path & "\SUALFONT 03.jpg")
                    MsgBox("Descargar de  : /public_html/jalmera/archivos/SUALFONT/varios/SUALFONT03.jpg")
                End If
            End If

            ' Loads the parameters; every Par lookup below depends on this call having run first.
            Get_Par(True)

            ' Glo_VeriFactu is switched off for three catalogs when SIISN is S, which also
            ' suppresses the warnings about it that follow.
            If Glo_VeriFactu And Par("SIISN") = "S" Then
                If Empresa("CELDA") Or Empresa("PROFESA") Or Empresa("CCH0") Then
                    Glo_VeriFactu = False
                End If
            End If

            ' On a 32-bit system the marker file is created before the e-mail is sent, so the
            ' notice goes out once per program folder even if sending fails.
            If Not Environment.Is64BitOperatingSystem Then
                If Not Existe_fic(WsofysPath & "\AVISADO_32BITS.TXT", False) Then
                    FileOpen(1, WsofysPath & "\AVISADO_32BITS.TXT", OpenMode.Output, OpenAccess.Default, OpenShare.Default)

                    PrintLine(1, "")
                    FileClose(1)
                    ' The subject and body carry the catalog, user and machine name so the notice
                    ' identifies the installation.
                    Enviar_Email("pruebas@soporte.example", "AVISO No es 64bits " & Glo_Catalogo & " " & Glo_Usu & " Pc=" & Environment.MachineName, "No es 64bit " & Glo_Catalogo & " " & Glo_Usu & " PC=" & Environment.MachineName, "tecnico@soporte.example", "mail.soporte.example", "", "N", "Mensaje Jalmera", "", "")
                End If
            End If

            ' Warns when this build supports the VF mode but the parameter is neither P nor S,
            ' unless SIISN is S or the user is a TAREAS account.
            If Glo_VeriFactu And Par("VF") <> "P" And Par("VF") <> "S" And Par("SIISN") <> "S" And Mid(Glo_Usu, 1, 6) <> "TAREAS" Then
                MsgBox("*** AVISO VERIFACTU ***" & vbCrLf & vbCrLf &
                   "   Esta versión de software ya está adaptada a VeriFactu" & vbCrLf & vbCrLf &
                   "   Pero en " & Glo_Catalogo & " no ha activado la conexión con la AEAT" & vbCrLf & vbCrLf &
                   "   Contacte con Braletro Informática para hacer los cambios necesarios en " & Glo_Catalogo & " lo antes posible" & vbCrLf & vbCrLf &
                   "   IMPORTANTE: Antes del 01/11/2025 ", vbCritical, "Jalmera VeriFactu")
            End If
            ' SEGPASUSU set to S makes Cambia_Password run during every open.
            If Par("SEGPASUSU") = "S" Then
                Cambia_Password()
            End If

            'Fichaje automatico
            If Par("FICHAUT") = "S" Then
                Fichaje_Automatico()
            End If

            'VERIFACTU
            If Par("VF") = "P" Or Par("VF") = "S" Then
                If Not Glo_VeriFactu Then
                    FileOpen(1, WsofysPath & "\CONFIG.TXT", OpenMode.Append, OpenAccess.Default, OpenShare.Default)

                    PrintLine(1, "")
                    PrintLine(1, "VERSION VERIFACTU INSTALADA " & Format(Date.Now, "dd/MM/yyyy"))
                    FileClose(1)
                End If
            ElseIf Par("SIISN") <> "S" And Not Glo_VeriFactu And Mid(Glo_Usu, 1, 6) <> "TAREAS" And Par("PORTA") <> "S" Then
                ' The current date is compared with a fixed calendar date.
                If Date.Now > New Date(2025, 3, 21) Then
                    MsgBox("*** AVISO: Nueva Versión VERIFACTU ***" & vbCrLf & vbCrLf &
                     "   Existe una nueva versión que está desarrollando Braletro Informática VERIFACTU para cumplir con los requisitos de la nueva ley Antifraude 2025 " &
                     vbCrLf & vbCrLf & "   La versión actual VERIFACTU está en fase de pruebas. " &
                     vbCrLf & vbCrLf & "   Solicite información por email a info@soporte.example sobre su instalación y coste de soporte. ", vbCritical, "Jalmera VeriFactu")
                End If
            End If

            ' PANTA2 switches on the alternative screen drawing and empties the cached-screen
            ' list, which the per-catalog rules near the end may extend again.
            If Par("PANTA2") = "S" Then
                Glo_Sistema_Paint2 = True
                Pantallas_Ram = ""
            End If

            Graba_Lee_Maw("L")

            Abriendo.Text = "Abriendo Empresa " & Glo_Catalogo & ". Cargando Parámetros."
            Application.DoEvents()
            Cursor.Current = Cursors.WaitCursor

            Depura("Va a cargar las tareas", False)

            ' The company's own icon wins over the program's default icon. If neither exists,
            ' Existe_Icono is False and i_icono keeps whatever it held before.
            If Existe_fic(Glo_Path & "ICONO.ICO", False) Then
                Existe_Icono = True
                i_icono = New Icon(Glo_Path & "ICONO.ICO")
            ElseIf Existe_fic(AppDrive & "\WSOFYS-7\BRALETRO.ICO", False) Then
                Existe_Icono = True
                i_icono = New Icon(AppDrive & "\WSOFYS-7\BRALETRO.ICO")
            Else
                Existe_Icono = False
            End If

            ' Search order: LOGO.GIF, then LOGO.JPG in the company folder, then LOGO.JPG in the
            ' program folder. Only the last load is guarded. Replacing with DirectorySeparatorChar
            ' leaves the path unchanged on Windows, where the separator is a backslash.
            If Existe_fic(Glo_Path & "LOGO.GIF", False) Then
                i_logo = Image.FromFile(Replace(Glo_Path & "LOGO.GIF", "\", IO.Path.DirectorySeparatorChar))
                Existe_Logo = True
            ElseIf Existe_fic(Glo_Path & "LOGO.JPG", False) Then
                i_logo = Image.FromFile(Replace(Glo_Path & "LOGO.JPG", "\", IO.Path.DirectorySeparatorChar))
                Existe_Logo = True
            Else
                If Existe_fic(WsofysPath & "\LOGO.JPG", False) Then
                    Try
                        i_logo = Image.FromFile(Replace(WsofysPath & "\LOGO.JPG", "\", IO.Path.DirectorySeparatorChar))
                        Existe_Logo = True
                    Catch ex As Exception
                        ' If the program-folder logo cannot be loaded, the user is told and
                        ' opening continues without a logo.
                        MsgBox("Aviso El archivo " & WsofysPath & "\LOGO.JPG no existe o es incorrecto")
                        Existe_Logo = False
                    End Try

                Else
                    Existe_Logo = False
                End If
            End If

            ' Carga_Tareas, and the whole final loading block further down, are skipped when
            ' Iniciando7 is set.
            If Not Iniciando7 Then Carga_Tareas()

            If Glo_Diseño Then
                Depura("Va a cargar las funciones", False)
                Carga_Funciones()
            End If

            ' The check runs in production and in DesarrolloBraletro mode, and is skipped only in
            ' plain development mode. With the DIBAL scale, the program must be started from the
            ' DibalTestAjuste folder or it stops.
            If Not Glo_Desarrollo Or Glo_DesarrolloBraletro Then
                If Par("BALPC") = "DIBAL" And InStr(UCase(WsofysPathOriginal), "DIBALTESTAJUSTE") = 0 Then
                    MsgBox("AVISO: Debe ejecutar Cynonia.exe desde la carpeta C: \SW1100\DibalTestAjuste")
                    End
                End If
            End If

            CTSTiempos = 0
            ' A zero BRALETRO-TIE leaves CTSTiempos at 0. A value outside 1000 to 30000 only warns
            ' and also leaves 0, so 500 gives 0 while 5000 gives 5000.
            If Valor(Par("BRALETRO-TIE")) = 0 Then
            ElseIf Valor(Par("BRALETRO-TIE")) < 1000 Or Valor(Par("BRALETRO-TIE")) > 30000 Then
                MsgBox("AVISO Valor de parámetro BRALETRO-TIE erróneo")
            Else
                CTSTiempos = Par("BRALETRO-TIE")
            End If

            ParPesajeLecturas = Cadena(Par("PESAJELEC"))

            ParPesaje = Cadena(Par("PESAJE"))

            ' A serial scale is set up when PESAJE is neither empty nor T and PESAJEPAR is filled.
            ' Its comma-separated fields 1 to 4 give baud rate, parity, data bits and stop bits,
            ' and PESAJECOM 3 becomes COM3.
            If ParPesaje <> "" And ParPesaje <> "T" And Par("PESAJEPAR") <> "" Then
                ParPesajecom = "COM" & Par("PESAJECOM")
                ParBaudrate = Get_Campos_Coma(Par("PESAJEPAR"))(1)
                ParParity = Get_Campos_Coma(Par("PESAJEPAR"))(2)
                ParDataBits = Get_Campos_Coma(Par("PESAJEPAR"))(3)
                ParStopBits = Get_Campos_Coma(Par("PESAJEPAR"))(4)
                ' With no serial port at all, or when the configured port is not among them, the
                ' scale is switched off for this session so later code sees ParPesaje empty.
                ' TAREAS accounts get no message and skip the port-name check.
                If My.Computer.Ports.SerialPortNames.Count = 0 Then
                    If Mid(Glo_Usu, 1, 6) <> "TAREAS" Then
                        If Glo_Desarrollo Or Glo_DesarrolloBraletro Then
                            Depura("############## No se detectaron puertos RS232 ##############", False)
                        Else
                            MsgBox("No se detectaron puertos RS232")
                        End If
                    End If
                    ParPesaje = ""
                    ParPesajecom = ""
                Else
                    If Mid(Glo_Usu, 1, 6) <> "TAREAS" Then
                        If My.Computer.Ports.SerialPortNames.IndexOf(ParPesajecom) = -1 Then
                            If Not Empresa("DATOS10") Then
                                MsgBox("El puerto RS232 " & ParPesajecom & " no existe")
                            End If
                            Depura("El puerto RS232 " & ParPesajecom & " no existe", False)
                            ParPesaje = ""
                            ParPesajecom = ""
                        End If
                    End If

                End If
            End If

            ' A PESAJEPAR containing a dot is taken as a network scale: the value becomes the host
            ' and PESAJECOM the port. This also applies when a serial setup above was switched off
            ' for a missing port.
            If (ParPesaje = "" Or ParPesaje = "T") And InStr(Par("PESAJEPAR"), ".") > 0 Then 'BASCULAS TCP-IP PESAJE
                ParPesajeTcpIp = Par("PESAJEPAR")
                ParPesajePuerto = Par("PESAJECOM")
            End If
            'Recogida del Timeout de la báscula

            ParPesajeComTimeout = "100"

            ' The timeout defaults to 100. PESAJE 7 raises it to 200 for one catalog or 1000 for
            ' the rest, and any PESAJETIME that Nada does not reject replaces the result.
            If ParPesaje = "7" Then  '---Rinteli
                If Empresa("ALABAU") Then
                    ParPesajeComTimeout = "200"
                Else
                    ParPesajeComTimeout = "1000"
                End If
            End If

            Dim TimeoutAux As String
            TimeoutAux = Cadena(Par("PESAJETIME"))
            If Not Nada(TimeoutAux, True) Then
                ParPesajeComTimeout = TimeoutAux
            End If

            ' Linked catalogs share tables. Glo_linkadas lists the group separated by "|".
            ' Susti_Tablas holds pairs starting at index 1: an odd entry is a local table name and
            ' the next one the three-part name in the owning catalog, such as CLI and OWNER..CLI,
            ' where the empty middle part selects the default schema. Index 0 is never filled, and
            ' when several rules match, the last one to run wins.
            If SqlServer And Par("PORTA") <> "S" Then
                Empresa("SUALFONT")
                If Empresa("SUALGE") Then
                    Glo_linkadas = "BRALETRO|SUALGE"
                    Susti_Tablas = New String(0 To 6) {}
                    Haz_Susti_Tablas = True
                    Susti_Tablas(1) = "CLI"
                    Susti_Tablas(2) = "BRALETRO..CLI"
                    Susti_Tablas(3) = "DIE"
                    Susti_Tablas(4) = "BRALETRO..DIE"
                    Susti_Tablas(5) = "PCL"
                    Susti_Tablas(6) = "BRALETRO..PCL"
                End If

                If Cambia_Base_Sql And Empresa("CENEFAS") Then
                    Glo_linkadas = "CENEFAS|DECORPLA"
                End If

                If Empresa("DECORPLA") Then
                    Glo_linkadas = "CENEFAS|DECORPLA"
                    Susti_Tablas = New String(0 To 22) {}
                    Haz_Susti_Tablas = True
                    Susti_Tablas(1) = "ALM"
                    Susti_Tablas(2) = "CENEFAS..ALM"
                    Susti_Tablas(3) = "ART"
                    Susti_Tablas(4) = "CENEFAS..ART"
                    Susti_Tablas(5) = "ARA"
                    Susti_Tablas(6) = "CENEFAS..ARA"
                    Susti_Tablas(7) = "CAJ"
                    Susti_Tablas(8) = "CENEFAS..CAJ"
                    Susti_Tablas(9) = "CAJM"
                    Susti_Tablas(10) = "CENEFAS..CAJM"
                    Susti_Tablas(11) = "FAM"
                    Susti_Tablas(12) = "CENEFAS..FAM"
                    Susti_Tablas(13) = "SUB"
                    Susti_Tablas(14) = "CENEFAS..SUB"
                    Susti_Tablas(15) = "MAR"
                    Susti_Tablas(16) = "CENEFAS..MAR"
                    Susti_Tablas(17) = "FPA"
                    Susti_Tablas(18) = "CENEFAS..FPA"
                    Susti_Tablas(19) = "ENV"
                    Susti_Tablas(20) = "CENEFAS..ENV"
                    Susti_Tablas(21) = "PAL"
                    Susti_Tablas(22) = "CENEFAS..PAL"
                End If

                If Empresa("PISCINAS") And Not Empresa("BLAUBIS") Then
                    Glo_linkadas = "PISCINAS|BLAUBIS|ANDRES"
                End If

                ' These groups fill a 101-slot array through Sust, which advances by 2 per pair,
                ' and then trim it with ReDim Preserve. After 19 pairs Sust is 39, so the array
                ' keeps indexes 0 to 38.
                If (Glo_EmpDir = "ANDRES" Or Empresa("BLAUBIS")) And Not Empresa("PISCINAS") Then
                    Glo_linkadas = "PISCINAS|BLAUBIS|ANDRES"
                    Susti_Tablas = New String(0 To 100) {}
                    Haz_Susti_Tablas = True
                    Dim Sust As Short

                    Sust = 1
                    Susti_Tablas(Sust) = "ALM"
                    Susti_Tablas(Sust + 1) = "PISCINAS..ALM"
                    Sust += 2
                    Susti_Tablas(Sust) = "ART"
                    Susti_Tablas(Sust + 1) = "PISCINAS..ART"
                    Sust += 2
                    Susti_Tablas(Sust) = "ARA"
                    Susti_Tablas(Sust + 1) = "PISCINAS..ARA"
                    Sust += 2
                    Susti_Tablas(Sust) = "FAM"
                    Susti_Tablas(Sust + 1) = "PISCINAS..FAM"
                    Sust += 2
                    Susti_Tablas(Sust) = "SUB"
                    Susti_Tablas(Sust + 1) = "PISCINAS..SUB"
                    Sust += 2
                    Susti_Tablas(Sust) = "MAR"
                    Susti_Tablas(Sust + 1) = "PISCINAS..MAR"
                    Sust += 2
                    Susti_Tablas(Sust) = "PAL"
                    Susti_Tablas(Sust + 1) = "PISCINAS..PAL"
                    Sust += 2
                    Susti_Tablas(Sust) = "PRM"
                    Susti_Tablas(Sust + 1) = "PISCINAS..PRM"
                    Sust += 2
                    Susti_Tablas(Sust) = "PRO"
                    Susti_Tablas(Sust + 1) = "PISCINAS..PRO"
                    Sust += 2
                    Susti_Tablas(Sust) = "PPL"
                    Susti_Tablas(Sust + 1) = "PISCINAS..PPL"
                    Sust += 2
                    Susti_Tablas(Sust) = "DIP"
                    Susti_Tablas(Sust + 1) = "PISCINAS..DIP"
                    Sust += 2
                    Susti_Tablas(Sust) = "PRP"
                    Susti_Tablas(Sust + 1) = "PISCINAS..PRP"
                    Sust += 2
                    Susti_Tablas(Sust) = "CLI"
                    Susti_Tablas(Sust + 1) = "PISCINAS..CLI"
                    Sust += 2
                    Susti_Tablas(Sust) = "PCL"
                    Susti_Tablas(Sust + 1) = "PISCINAS..PCL"
                    Sust += 2
                    Susti_Tablas(Sust) = "DIE"
                    Susti_Tablas(Sust + 1) = "PISCINAS..DIE"
                    Sust += 2
                    Susti_Tablas(Sust) = "CLP"
                    Susti_Tablas(Sust + 1) = "PISCINAS..CLP"
                    Sust += 2
                    Susti_Tablas(Sust) = "CLN"
                    Susti_Tablas(Sust + 1) = "PISCINAS..CLN"
                    Sust += 2
                    Susti_Tablas(Sust) = "CLA"
                    Susti_Tablas(Sust + 1) = "PISCINAS..CLA"
                    Sust += 2
                    Susti_Tablas(Sust) = "MAE"
                    Susti_Tablas(Sust + 1) = "PISCINAS..MAE"
                    Sust += 2
                    ReDim Preserve Susti_Tablas(0 To Sust - 1)

                End If

                ' Here three pairs leave Sust at 7, so the array is trimmed to indexes 0 to 6.
                If Glo_EmpDir = "MDIRANZO" And Not Empresa("PISCINAS") Then
                    Glo_linkadas = "PISCINAS|MDIRANZO"
                    Susti_Tablas = New String(0 To 100) {}
                    Haz_Susti_Tablas = True
                    Dim Sust As Short

                    Sust = 1
                    Susti_Tablas(Sust) = "CLI"
                    Susti_Tablas(Sust + 1) = "PISCINAS..CLI"
                    Sust += 2
                    Susti_Tablas(Sust) = "PCL"
                    Susti_Tablas(Sust + 1) = "PISCINAS..PCL"
                    Sust += 2
                    Susti_Tablas(Sust) = "DIE"
                    Susti_Tablas(Sust + 1) = "PISCINAS..DIE"
                    Sust += 2
                    ReDim Preserve Susti_Tablas(0 To Sust - 1)
                End If

                ' In each pair of rules, the first catalog only sets the group list, while the
                ' second also redirects its tables to the first.
                If Empresa("ARNALSQL") And Not Empresa("JVGASSO") Then
                    Glo_linkadas = "ARNALSQL|JVGASSO"
                End If

                If Empresa("JVGASSO") And Not Empresa("ARNALSQL") Then
                    Glo_linkadas = "ARNALSQL|JVGASSO"
                    Haz_Susti_Tablas = True
                    Susti_Tablas = New String(0 To 100) {}
                    Dim Sust As Short
                    Sust = 1
                    Susti_Tablas(Sust) = "ALM"
                    Susti_Tablas(Sust + 1) = "ARNALSQL..ALM"
                    Sust += 2
                    Susti_Tablas(Sust) = "ARA"
                    Susti_Tablas(Sust + 1) = "ARNALSQL..ARA"
                    Sust += 2
                    Susti_Tablas(Sust) = "ART"
                    Susti_Tablas(Sust + 1) = "ARNALSQL..ART"
                    Sust += 2
                    Susti_Tablas(Sust) = "PAL"
                    Susti_Tablas(Sust + 1) = "ARNALSQL..PAL"
                    Sust += 2
                    Susti_Tablas(Sust) = "FAM"
                    Susti_Tablas(Sust + 1) = "ARNALSQL..FAM"
                    Sust += 2
                    Susti_Tablas(Sust) = "MAR"
                    Susti_Tablas(Sust + 1) = "ARNALSQL..MAR"
                    Sust += 2
                    Susti_Tablas(Sust) = "CES"
                    Susti_Tablas(Sust + 1) = "ARNALSQL..CES"
                    Sust += 2
                    Susti_Tablas(Sust) = "DES"
                    Susti_Tablas(Sust + 1) = "ARNALSQL..DES"
                    Sust += 2
                    Susti_Tablas(Sust) = "CLI"
                    Susti_Tablas(Sust + 1) = "ARNALSQL..CLI"
                    Sust += 2
                    Susti_Tablas(Sust) = "PCL"
                    Susti_Tablas(Sust + 1) = "ARNALSQL..PCL"
                    Sust += 2
                    Susti_Tablas(Sust) = "DIE"
                    Susti_Tablas(Sust + 1) = "ARNALSQL..DIE"
                    Sust += 2
                    Susti_Tablas(Sust) = "CLN"
                    Susti_Tablas(Sust + 1) = "ARNALSQL..CLN"
                    Sust += 2
                    Susti_Tablas(Sust) = "PRO"
                    Susti_Tablas(Sust + 1) = "ARNALSQL..PRO"
                    Sust += 2
                    Susti_Tablas(Sust) = "PPL"
                    Susti_Tablas(Sust + 1) = "ARNALSQL..PPL"
                    Sust += 2
                    Susti_Tablas(Sust) = "DIP"
                    Susti_Tablas(Sust + 1) = "ARNALSQL..DIP"
                    Sust += 2
                    Susti_Tablas(Sust) = "PRM"
                    Susti_Tablas(Sust + 1) = "ARNALSQL..PRM"
                    Sust += 2
                    Susti_Tablas(Sust) = "FPA"
                    Susti_Tablas(Sust + 1) = "ARNALSQL..FPA"
                    Sust += 2
                    Susti_Tablas(Sust) = "CLA"
                    Susti_Tablas(Sust + 1) = "ARNALSQL..CLA"
                    Sust += 2
                    Susti_Tablas(Sust) = "AGE"
                    Susti_Tablas(Sust + 1) = "ARNALSQL..AGE"
                    Sust += 2
                    ReDim Preserve Susti_Tablas(0 To Sust - 1)
                End If

                If Empresa("TRGSL") And Not Empresa("ARAIH") Then
                    Glo_linkadas = "TRGSL|ARAIH"
                End If
                If Empresa("ARAIH") And Not Empresa("TRGSL") Then
                    Glo_linkadas = "TRGSL|ARAIH"
                    Haz_Susti_Tablas = True
                    Susti_Tablas = New String(0 To 100) {}
                    Dim Sust As Short
                    Sust = 1
                    Susti_Tablas(Sust) = "ART"
                    Susti_Tablas(Sust + 1) = "TRGSL..ART"
                    Sust += 2
                    Susti_Tablas(Sust) = "FAM"
                    Susti_Tablas(Sust + 1) = "TRGSL..FAM"
                    Sust += 2
                    Susti_Tablas(Sust) = "MAR"
                    Susti_Tablas(Sust + 1) = "TRGSL..MAR"
                    Sust += 2
                    Susti_Tablas(Sust) = "SUB"
                    Susti_Tablas(Sust + 1) = "TRGSL..SUB"
                    Sust += 2
                    Susti_Tablas(Sust) = "ALM"
                    Susti_Tablas(Sust + 1) = "TRGSL..ALM"
                    Sust += 2
                    Susti_Tablas(Sust) = "ARA"
                    Susti_Tablas(Sust + 1) = "TRGSL..ARA"
                    Sust += 2
                    Susti_Tablas(Sust) = "PAL"
                    Susti_Tablas(Sust + 1) = "TRGSL..PAL"
                    Sust += 2
                    Susti_Tablas(Sust) = "CES"
                    Susti_Tablas(Sust + 1) = "TRGSL..CES"
                    Sust += 2
                    Susti_Tablas(Sust) = "DES"
                    Susti_Tablas(Sust + 1) = "TRGSL..DES"
                    Sust += 2
                    Susti_Tablas(Sust) = "CLI"
                    Susti_Tablas(Sust + 1) = "TRGSL..CLI"
                    Sust += 2
                    Susti_Tablas(Sust) = "PCL"
                    Susti_Tablas(Sust + 1) = "TRGSL..PCL"
                    Sust += 2
                    Susti_Tablas(Sust) = "DIE"
                    Susti_Tablas(Sust + 1) = "TRGSL..DIE"
                    Sust += 2
                    Susti_Tablas(Sust) = "CLN"
                    Susti_Tablas(Sust + 1) = "TRGSL..CLN"
                    Sust += 2
                    Susti_Tablas(Sust) = "CLA"
                    Susti_Tablas(Sust + 1) = "TRGSL..CLA"
                    Sust += 2
                    Susti_Tablas(Sust) = "CLP"
                    Susti_Tablas(Sust + 1) = "TRGSL..CLP"
                    Sust += 2
                    Susti_Tablas(Sust) = "HCLI"
                    Susti_Tablas(Sust + 1) = "TRGSL..HCLI"
                    Sust += 2
                    Susti_Tablas(Sust) = "FPA"
                    Susti_Tablas(Sust + 1) = "TRGSL..FPA"
                    Sust += 2
                    Susti_Tablas(Sust) = "AGE"
                    Susti_Tablas(Sust + 1) = "TRGSL..AGE"
                    Sust += 2
                    Susti_Tablas(Sust) = "ENV"
                    Susti_Tablas(Sust + 1) = "TRGSL..ENV"
                    Sust += 2
                    Susti_Tablas(Sust) = "PRO"
                    Susti_Tablas(Sust + 1) = "TRGSL..PRO"
                    Sust += 2
                    Susti_Tablas(Sust) = "PPL"
                    Susti_Tablas(Sust + 1) = "TRGSL..PPL"
                    Sust += 2
                    Susti_Tablas(Sust) = "DIP"
                    Susti_Tablas(Sust + 1) = "TRGSL..DIP"
                    Sust += 2
                    Susti_Tablas(Sust) = "PRM"
                    Susti_Tablas(Sust + 1) = "TRGSL..PRM"
                    Sust += 2
                    Susti_Tablas(Sust) = "PRP"
                    Susti_Tablas(Sust + 1) = "TRGSL..PRP"
                    Sust += 2

                    ReDim Preserve Susti_Tablas(0 To Sust - 1)
                End If

                If Empresa("XULMONT") Then
                    Glo_linkadas = "DULMONT|XEVAMONT"
                End If

                If Empresa("XEVAMONT") Then
                    Glo_linkadas = "DULMONT|XEVAMONT"
                    ' The fixed-size variants size the array exactly: 22 pairs fill indexes 1 to
                    ' 44 of an array running from 0 to 44.
                    Susti_Tablas = New String(0 To 44) {}
                    Haz_Susti_Tablas = True
                    Susti_Tablas(1) = "ALM"
                    Susti_Tablas(2) = "DULMONT..ALM"
                    Susti_Tablas(3) = "ART"
                    Susti_Tablas(4) = "DULMONT..ART"
                    Susti_Tablas(5) = "ARA"
                    Susti_Tablas(6) = "DULMONT..ARA"
                    Susti_Tablas(7) = "BCO"
                    Susti_Tablas(8) = "DULMONT..BCO"
                    Susti_Tablas(9) = "CAJ"
                    Susti_Tablas(10) = "DULMONT..CAJ"
                    Susti_Tablas(11) = "CAJM"
                    Susti_Tablas(12) = "DULMONT..CAJM"
                    Susti_Tablas(13) = "DIP"
                    Susti_Tablas(14) = "DULMONT..DIP"
                    Susti_Tablas(15) = "FAM"
                    Susti_Tablas(16) = "DULMONT..FAM"
                    Susti_Tablas(17) = "PRM"
                    Susti_Tablas(18) = "DULMONT..PRM"
                    Susti_Tablas(19) = "PRO"
                    Susti_Tablas(20) = "DULMONT..PRO"
                    Susti_Tablas(21) = "PPL"
                    Susti_Tablas(22) = "DULMONT..PPL"
                    Susti_Tablas(23) = "PAL"
                    Susti_Tablas(24) = "DULMONT..PAL"
                    Susti_Tablas(25) = "MCA"
                    Susti_Tablas(26) = "DULMONT..MCA"
                    Susti_Tablas(27) = "SUB"
                    Susti_Tablas(28) = "DULMONT..SUB"
                    Susti_Tablas(29) = "MAR"
                    Susti_Tablas(30) = "DULMONT..MAR"
                    Susti_Tablas(31) = "CES"
                    Susti_Tablas(32) = "DULMONT..CES"
                    Susti_Tablas(33) = "DES"
                    Susti_Tablas(34) = "DULMONT..DES"
                    Susti_Tablas(35) = "CLI"
                    Susti_Tablas(36) = "DULMONT..CLI"
                    Susti_Tablas(37) = "FPA"
                    Susti_Tablas(38) = "DULMONT..FPA"
                    Susti_Tablas(39) = "PCL"
                    Susti_Tablas(40) = "DULMONT..PCL"
                    Susti_Tablas(41) = "AGE"
                    Susti_Tablas(42) = "DULMONT..AGE"
                    Susti_Tablas(43) = "ENV"
                    Susti_Tablas(44) = "DULMONT..ENV"
                End If

                ' Both rules here are skipped when Empresa also reports either of the two excluded
                ' catalogs.
                If Empresa("CCH0") And Not Empresa("CRESPOH") And Not Empresa("CREYSI") Then
                    Glo_linkadas = "CCH0|CELDA|PROFESA"
                End If
                If (Empresa("CELDA") Or Empresa("PROFESA")) And Not Empresa("CRESPOH") And Not Empresa("CREYSI") Then
                    Glo_linkadas = "CCH0|CELDA|PROFESA"
                    Susti_Tablas = New String(0 To 38) {}
                    Haz_Susti_Tablas = True
                    Susti_Tablas(1) = "ALM"
                    Susti_Tablas(2) = "CCH0..ALM"
                    Susti_Tablas(3) = "ART"
                    Susti_Tablas(4) = "CCH0..ART"
                    Susti_Tablas(5) = "ARA"
                    Susti_Tablas(6) = "CCH0..ARA"
                    Susti_Tablas(7) = "BCO"
                    Susti_Tablas(8) = "CCH0..BCO"
                    Susti_Tablas(9) = "CAJ"
                    Susti_Tablas(10) = "CCH0..CAJ"
                    Susti_Tablas(11) = "CAJM"
                    Susti_Tablas(12) = "CCH0..CAJM"
                    Susti_Tablas(13) = "DIP"
                    Susti_Tablas(14) = "CCH0..DIP"
                    Susti_Tablas(15) = "FAM"
                    Susti_Tablas(16) = "CCH0..FAM"
                    Susti_Tablas(17) = "PRM"
                    Susti_Tablas(18) = "CCH0..PRM"
                    Susti_Tablas(19) = "PRO"
                    Susti_Tablas(20) = "CCH0..PRO"
                    Susti_Tablas(21) = "PPL"
                    Susti_Tablas(22) = "CCH0..PPL"
                    Susti_Tablas(23) = "PAL"
                    Susti_Tablas(24) = "CCH0..PAL"
                    Susti_Tablas(25) = "MCA"
                    Susti_Tablas(26) = "CCH0..MCA"
                    Susti_Tablas(27) = "SUB"
                    Susti_Tablas(28) = "CCH0..SUB"
                    Susti_Tablas(29) = "MAR"
                    Susti_Tablas(30) = "CCH0..MAR"
                    Susti_Tablas(31) = "CES"
                    Susti_Tablas(32) = "CCH0..CES"
                    Susti_Tablas(33) = "DES"
                    Susti_Tablas(34) = "CCH0..DES"
                    Susti_Tablas(35) = "CATART"
                    Susti_Tablas(36) = "CCH0..CATART"
                    Susti_Tablas(37) = "CATFAM"
                    Susti_Tablas(38) = "CCH0..CATFAM"
                End If

                If Empresa("ALREDES") Then
                    Glo_linkadas = "ALREDES|SEDALTOR"
                End If

                If Empresa("SEDALTOR") Then
                    Glo_linkadas = "ALREDES|SEDALTOR"
                    Susti_Tablas = New String(0 To 100) {}
                    Haz_Susti_Tablas = True
                    Dim Sust As Short
                    Sust = 1
                    Susti_Tablas(Sust) = "ALM"
                    Susti_Tablas(Sust + 1) = "ALREDES..ALM"
                    Sust += 2
                    Susti_Tablas(Sust) = "ART"
                    Susti_Tablas(Sust + 1) = "ALREDES..ART"
                    Sust += 2
                    Susti_Tablas(Sust) = "ARA"
                    Susti_Tablas(Sust + 1) = "ALREDES..ARA"
                    Sust += 2
                    Susti_Tablas(Sust) = "BCO"
                    Susti_Tablas(Sust + 1) = "ALREDES..BCO"
                    Sust += 2
                    Susti_Tablas(Sust) = "CAJ"
                    Susti_Tablas(Sust + 1) = "ALREDES..CAJ"
                    Sust += 2
                    Susti_Tablas(Sust) = "CAJM"
                    Susti_Tablas(Sust + 1) = "ALREDES..CAJM"
                    Sust += 2
                    Susti_Tablas(Sust) = "DIP"
                    Susti_Tablas(Sust + 1) = "ALREDES..DIP"
                    Sust += 2
                    Susti_Tablas(Sust) = "FAM"
                    Susti_Tablas(Sust + 1) = "ALREDES..FAM"
                    Sust += 2
                    Susti_Tablas(Sust) = "PRM"
                    Susti_Tablas(Sust + 1) = "ALREDES..PRM"
                    Sust += 2
                    Susti_Tablas(Sust) = "PRO"
                    Susti_Tablas(Sust + 1) = "ALREDES..PRO"
                    Sust += 2
                    Susti_Tablas(Sust) = "PPL"
                    Susti_Tablas(Sust + 1) = "ALREDES..PPL"
                    Sust += 2
                    Susti_Tablas(Sust) = "PAL"
                    Susti_Tablas(Sust + 1) = "ALREDES..PAL"
                    Sust += 2
                    Susti_Tablas(Sust) = "MCA"
                    Susti_Tablas(Sust + 1) = "ALREDES..MCA"
                    Sust += 2
                    Susti_Tablas(Sust) = "SUB"
                    Susti_Tablas(Sust + 1) = "ALREDES..SUB"
                    Sust += 2
                    Susti_Tablas(Sust) = "MAR"
                    Susti_Tablas(Sust + 1) = "ALREDES..MAR"
                    Sust += 2
                    Susti_Tablas(Sust) = "CES"
                    Susti_Tablas(Sust + 1) = "ALREDES..CES"
                    Sust += 2
                    Susti_Tablas(Sust) = "DES"
                    Susti_Tablas(Sust + 1) = "ALREDES..DES"
                    Sust += 2
                    Susti_Tablas(Sust) = "CATART"
                    Susti_Tablas(Sust + 1) = "ALREDES..CATART"
                    Sust += 2
                    Susti_Tablas(Sust) = "CATFAM"
                    Susti_Tablas(Sust + 1) = "ALREDES..CATFAM"
                    Sust += 2

                    Susti_Tablas(Sust) = "ENV"
                    Susti_Tablas(Sust + 1) = "ALREDES..ENV"
                    Sust += 2
                    Susti_Tablas(Sust) = "COND"
                    Susti_Tablas(Sust + 1) = "ALREDES..COND"
                    Sust += 2
                    Susti_Tablas(Sust) = "CLI"
                    Susti_Tablas(Sust + 1) = "ALREDES..CLI"
                    Sust += 2
                    Susti_Tablas(Sust) = "PCL"
                    Susti_Tablas(Sust + 1) = "ALREDES..PCL"
                    Sust += 2
                    Susti_Tablas(Sust) = "DIE"
                    Susti_Tablas(Sust + 1) = "ALREDES..DIE"
                    Sust += 2
                    Susti_Tablas(Sust) = "CLN"
                    Susti_Tablas(Sust + 1) = "ALREDES..CLN"
                    Sust += 2
                    Susti_Tablas(Sust) = "CLP"
                    Susti_Tablas(Sust + 1) = "ALREDES..CLP"
                    Sust += 2
                    Susti_Tablas(Sust) = "PRP"
                    Susti_Tablas(Sust + 1) = "ALREDES..PRP"
                    Sust += 2
                    Susti_Tablas(Sust) = "CLA"
                    Susti_Tablas(Sust + 1) = "ALREDES..CLA"
                    Sust += 2
                    ReDim Preserve Susti_Tablas(0 To Sust - 1)
                End If

                If Empresa("ETYGRAF") Then
                    Glo_linkadas = "ETYGRAF|FLEXOLAB"
                End If

                If Empresa("FLEXOLAB") Then
                    Glo_linkadas = "ETYGRAF|FLEXOLAB"
                    Susti_Tablas = New String(0 To 18) {}
                    Haz_Susti_Tablas = True
                    Susti_Tablas(1) = "ALM"
                    Susti_Tablas(2) = "ETYGRAF..ALM"
                    Susti_Tablas(3) = "ART"
                    Susti_Tablas(4) = "ETYGRAF..ART"
                    Susti_Tablas(5) = "ARA"
                    Susti_Tablas(6) = "ETYGRAF..ARA"
                    Susti_Tablas(7) = "FAM"
                    Susti_Tablas(8) = "ETYGRAF..FAM"
                    Susti_Tablas(9) = "PAL"
                    Susti_Tablas(10) = "ETYGRAF..PAL"
                    Susti_Tablas(11) = "TRO"
                    Susti_Tablas(12) = "ETYGRAF..TRO"

                    Susti_Tablas(13) = "CES"
                    Susti_Tablas(14) = "ETYGRAF..CES"
                    Susti_Tablas(15) = "DES"
                    Susti_Tablas(16) = "ETYGRAF..DES"
                    Susti_Tablas(17) = "SUB"
                    Susti_Tablas(18) = "ETYGRAF..SUB"

                End If

                If Empresa("NAVALON") Then
                    Glo_linkadas = "NAVALON|ENGUERA"
                End If

                ' Table sharing for this catalog can be turned off with a NOLINKADAS configuration
                ' entry, which also leaves Glo_linkadas unchanged.
                If Empresa("ENVASES ENGU") Then
                    Haz_Susti_Tablas = True
                    If Config("NOLINKADAS") = "NOLINKADAS" Then Haz_Susti_Tablas = False

                    If Haz_Susti_Tablas Then
                        Glo_linkadas = "NAVALON|ENGUERA"
                        Susti_Tablas = New String(0 To 100) {}
                        Dim Sust As Short
                        Sust = 1
                        Susti_Tablas(Sust) = "ARA"
                        Susti_Tablas(Sust + 1) = "NAVALON..ARA"
                        Sust += 2
                        Susti_Tablas(Sust) = "ALM"
                        Susti_Tablas(Sust + 1) = "NAVALON..ALM"
                        Sust += 2
                        Susti_Tablas(Sust) = "PAL"
                        Susti_Tablas(Sust + 1) = "NAVALON..PAL"
                        Sust += 2
                        Susti_Tablas(Sust) = "ART"
                        Susti_Tablas(Sust + 1) = "NAVALON..ART"
                        Sust += 2
                        Susti_Tablas(Sust) = "FAM"
                        Susti_Tablas(Sust + 1) = "NAVALON..FAM"
                        Sust += 2
                        Susti_Tablas(Sust) = "CES"
                        Susti_Tablas(Sust + 1) = "NAVALON..CES"
                        Sust += 2
                        Susti_Tablas(Sust) = "DES"
                        Susti_Tablas(Sust + 1) = "NAVALON..DES"
                        Sust += 2
                        Susti_Tablas(Sust) = "CLI"
                        Susti_Tablas(Sust + 1) = "NAVALON..CLI"
                        Sust += 2
                        Susti_Tablas(Sust) = "PCL"
                        Susti_Tablas(Sust + 1) = "NAVALON..PCL"
                        Sust += 2
                        Susti_Tablas(Sust) = "DIE"
                        Susti_Tablas(Sust + 1) = "NAVALON..DIE"
                        Sust += 2
                        Susti_Tablas(Sust) = "CLN"
                        Susti_Tablas(Sust + 1) = "NAVALON..CLN"
                        Sust += 2
                        Susti_Tablas(Sust) = "PRO"
                        Susti_Tablas(Sust + 1) = "NAVALON..PRO"
                        Sust += 2
                        Susti_Tablas(Sust) = "PPL"
                        Susti_Tablas(Sust + 1) = "NAVALON..PPL"
                        Sust += 2
                        Susti_Tablas(Sust) = "DIP"
                        Susti_Tablas(Sust + 1) = "NAVALON..DIP"
                        Sust += 2
                        Susti_Tablas(Sust) = "PRM"
                        Susti_Tablas(Sust + 1) = "NAVALON..PRM"
                        Sust += 2
                        Susti_Tablas(Sust) = "FPA"
                        Susti_Tablas(Sust + 1) = "NAVALON..FPA"
                        Sust += 2
                        Susti_Tablas(Sust) = "BCO"
                        Susti_Tablas(Sust + 1) = "NAVALON..BCO"
                        Sust += 2
                        Susti_Tablas(Sust) = "CLA"
                        Susti_Tablas(Sust + 1) = "NAVALON..CLA"
                        Sust += 2
                        ReDim Preserve Susti_Tablas(0 To Sust - 1)

                    End If
                End If

                If Empresa("MAFER") Then
                    Glo_linkadas = "MAFER|SOLMED"
                End If

                If Empresa("SOLMED") Then
                    Glo_linkadas = "MAFER|SOLMED"
                    Susti_Tablas = New String(0 To 10) {}
                    Haz_Susti_Tablas = True
                    Susti_Tablas(1) = "ALM"
                    Susti_Tablas(2) = "MAFER..ALM"
                    Susti_Tablas(3) = "ART"
                    Susti_Tablas(4) = "MAFER..ART"
                    Susti_Tablas(5) = "ARA"
                    Susti_Tablas(6) = "MAFER..ARA"
                    Susti_Tablas(7) = "FAM"
                    Susti_Tablas(8) = "MAFER..FAM"
                    Susti_Tablas(9) = "PAL"
                    Susti_Tablas(10) = "MAFER..PAL"
                End If

                If Empresa("ORTOPY") Then
                    Glo_linkadas = "ORTOPY|ORTOSC"
                End If

                If Empresa("ORTOSC") Then
                    Glo_linkadas = "ORTOPY|ORTOSC"
                    Susti_Tablas = New String(0 To 20) {}
                    Haz_Susti_Tablas = True
                    Susti_Tablas(1) = "ALM"
                    Susti_Tablas(2) = "ORTOPY..ALM"
                    Susti_Tablas(3) = "ART"
                    Susti_Tablas(4) = "ORTOPY..ART"
                    Susti_Tablas(5) = "ARA"
                    Susti_Tablas(6) = "ORTOPY..ARA"
                    Susti_Tablas(7) = "FAM"
                    Susti_Tablas(8) = "ORTOPY..FAM"
                    Susti_Tablas(9) = "PAL"
                    Susti_Tablas(10) = "ORTOPY..PAL"
                    Susti_Tablas(11) = "PRO"
                    Susti_Tablas(12) = "ORTOPY..PRO"
                    Susti_Tablas(13) = "PPL"
                    Susti_Tablas(14) = "ORTOPY..PPL"
                    Susti_Tablas(15) = "DIP"
                    Susti_Tablas(16) = "ORTOPY..DIP"
                    Susti_Tablas(17) = "PRM"
                    Susti_Tablas(18) = "ORTOPY..PRM"
                    Susti_Tablas(19) = "AEA"
                    Susti_Tablas(20) = "ORTOPY..AEA"
                End If

            End If

            Dim Campos_Global() As String
            ' Puts the current catalog first: with Glo_linkadas "A|B|C" and catalog B the result
            ' is "B|A|C", and a catalog D outside the group gives "D|A|B|C". When the catalog is
            ' already first, the list is copied as is, and when Glo_linkadas is empty,
            ' Glo_linkadas_ordenadas keeps its earlier value.
            If Glo_linkadas <> "" Then 'AL EMPEZAR LA PRIMERA SERÁ LA DEL PARAMETRO
                Campos_Global = Get_Campos(Glo_linkadas)
                'DEBIDO A QUE CUALQUIER CATALOGO PUEDE EMPEZAR LA CONEXIÓN POR ELLA REALIZA EL PROCESO QUE PASAREMOS A EXPLICAR
                'SE PRETENDE PONER EN PRIMER LUGAR LA LINKADA CON EL CATALOGO DE INICIO
                If Glo_Catalogo <> Campos_Global(1) Then
                    Glo_linkadas_ordenadas = Glo_Catalogo '--->Con el de inicio iniciar se cargan todas linkadas
                    Dim VueltasGlobal As Short
                    For VueltasGlobal = 1 To UBound(Campos_Global)
                        '---------- no se debe añadir otra vez el catálogo de inicio porque conduce a conflicto de empresas
                        If Campos_Global(VueltasGlobal) <> Glo_Catalogo Then
                            Glo_linkadas_ordenadas = Glo_linkadas_ordenadas & "|" & Campos_Global(VueltasGlobal)  '--->Con  acceso inicial se cargan aquellas linkadas por las que haya entrado
                        End If
                    Next
                Else
                    Glo_linkadas_ordenadas = Glo_linkadas
                End If
            End If

            BloqueoSegundos = CInt(Valor(Par("BLQAUT")))

            EstaBloqueado = False

            Abriendo.Text = "Abriendo Empresa " & Glo_Catalogo & ". Comprobando versión. Espere..."
            Application.DoEvents()
            Cursor.Current = Cursors.WaitCursor

            ' Any value of BRALETRO-ACT other than N, including empty, runs the version check.
            If Par("BRALETRO-ACT") <> "N" Then
                Check_Version()
            End If

            ' Development sessions never stamp the user. Otherwise, when BRALETRO-USU is S or X or
            ' the user is a TAREAS account, the current time as a 14-digit yyyyMMddHHmmss value is
            ' written to ULTUSU for this user. Quotes in the user code are doubled so the SQL
            ' literal stays intact.
            If Glo_Desarrollo Or Glo_DesarrolloBraletro Then
                Glo_UltUsu = ""
            ElseIf Par("BRALETRO-USU") = "S" Or Par("BRALETRO-USU") = "X" Or Mid(Glo_Usu, 1, 6) = "TAREAS" Then
                Glo_UltUsu = Date.Now.ToString("yyyyMMddHHmmss")
                Dim SC As String
                SC = "UPDATE USU SET ULTUSU = '" & Glo_UltUsu & "' WHERE CODUSU = '" & Replace(Glo_Usu, "'", "''") & "'"
                Sql(SC, "", False, True)
            Else
                Glo_UltUsu = ""
            End If

            Abriendo.Text = "Abriendo Empresa " & Glo_Catalogo & ". Comprobando licencia. Espere..."
            Application.DoEvents()
            Cursor.Current = Cursors.WaitCursor

            ' Runs before Comprobaciones; each step is preceded by a label update and DoEvents so
            ' the progress stays visible.
            Actualiza_Pto("") 'MANPREVEN CARGA_PAR

            Abriendo.Text = "Abriendo Empresa " & Glo_Catalogo & ". Verificando datos. Espere..."
            Application.DoEvents()
            Cursor.Current = Cursors.WaitCursor

            Comprobaciones()


            ' With IDIOMA set, its translation rows are loaded in ORDIDITRA order and Glo_Idioma
            ' is True. Otherwise the WHERE 1=0 query returns IDITRA's columns with no rows, so
            ' DsIDITRA holds a result of the same shape in both cases.
            If Par("IDIOMA") <> "" Then
                Glo_Idioma = True
                DsIDITRA = Sel("SELECT * FROM IDITRA WHERE CODIDITRA = '" & Replace(Par("IDIOMA"), "'", "''") & "' ORDER BY ORDIDITRA", "", "", False, False, "", "", False)
            Else
                DsIDITRA = Sel("SELECT * FROM IDITRA WHERE 1=0", "", "", False, False, "", "", False)
                Glo_Idioma = False
            End If


            If Not Iniciando7 Then

                ' CTR set to S turns on Control and records this login through Controla.
                If Par("CTR") = "S" Then
                    Control = True
                    Controla("Acceso a Jalmera")
                End If

                Carga_Conf_Braletro()

                Abriendo.Text = "Abriendo Empresa " & Glo_Catalogo & ". Cargando Ficheros Ram."
                Application.DoEvents()
                Cursor.Current = Cursors.WaitCursor

                Carga_Ram("", "*")

                Abriendo.Text = "Abriendo Empresa " & Glo_Catalogo & ". Cargando Nombres Listados."
                Application.DoEvents()

                Carga_Lis()

                Abriendo.Text = "Abriendo Empresa " & Glo_Catalogo & ". Abriendo pantalla Principal."
                Application.DoEvents()
                Cursor.Current = Cursors.WaitCursor

                Depura("Inicio. Después de cargar el CFG", False)

                Check_Ame(False)


                Depura("Inicio. Después de procesar Amedidas", False)

                Carga_Teclado()

                Depura("Inicio. Después de Cargar Teclado", False)

                ' Per-catalog adjustments to the cached-screen list and the screen format, applied
                ' after the keyboard is loaded.
                If Empresa("CHISPA") Then
                    Pantallas_Ram = Pantallas_Ram & ",M-CFC" & ",M-CFP" & ",M-CAC"
                End If

                If Empresa("FEGRAN") Then
                    Pantallas_Ram = Replace(Pantallas_Ram, ",U-ETI-CPC2", "")
                End If

                If Empresa("METALICAS") Or Empresa("CLISER") Or Empresa("GALLEGO") Or Empresa("FERAYORA") Or Empresa("NAVATRAN") Then
                    Glo_FormatoPantallas = 1
                End If


                If Mid(Glo_Emp_dir, 1, 4) = "TPV0" Then
                    UsaSELECTS = True
                End If

            End If

            ' Closing the login form is the last step of a successful open; the failure branches
            ' leave it open for another attempt.
            Me.Close()

        Else  'empresa no encontrada
            ' Reached in Access mode when BRALETRO.MDB is missing or the user is rejected. The
            ' controls are restored and the function returns the False set at the start.
            ' Buscar_Empresa stays visible because this path never hid it.
            MsgBox("*** AVISO: Empresa no encontrada en " & Glo_Path & " ***" & vbCr & vbCr & "Si su empresa está en otro ordenador vaya a " & vbCr & "     Inicio --> Equipo ó Inicio --> MiPc y haga dobleclick en " & Glo_Unidad & vbCr & vbCr & "Compruebe que el servidor está conectado" & vbCr & vbCr & "Verifique que hay archivos en " & Glo_Unidad)
            USUARIO.Enabled = True
            PASSWORD.Enabled = True
            Iniciando = False
            Glo_Usu = ""

            Abriendo.Visible = False

            Buscar_Empresa.Enabled = True
            Nueva.Enabled = True
            CreaConn.Enabled = True

            USUARIO.Focus()
        End If
    End Function


End Class
