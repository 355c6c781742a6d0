' Turns SQL Server error text into user-facing message boxes, and adds a few SQL and upload
' helpers that share the Datos module. Mensaje_Jalmera_Sql decides whether and how an error is
' shown. It translates known foreign-key constraint names into Spanish explanations and hands the
' remaining cases to Mensaje_Foreign_Key. Quita_CamposProhibidos_UPDATE strips configured
' forbidden columns from an UPDATE's SET list and relies on Patron to tidy the leftover syntax.
' Paiani_cod resolves a text to a PAIANI code by trying three columns in turn, and
' Subir_Ficheros_ConfigCLI stores files as blobs in the FICH table of the CONFIGCLI database.
Imports System.Data.SqlClient

Partial Module Datos
    ''' <summary>
    ''' Mensaje is the raw error text and Instruccion is appended as context in some branches. The
    ''' screen activation on the next line runs before any exit, so it happens even when the message
    ''' is later suppressed.
    ''' </summary>
    Private Sub Mensaje_Jalmera_Sql(ByVal Mensaje As String, ByVal Instruccion As String)
        If Par("BALPC") <> "" Then Activa_Pantalla_Tpv_Tac()
        If Empresa("FLOR") And Ejecutando_Tarea Then Exit Sub 'Son las pantallas del punto de venta.No daban error pero bloqueaban. No contestan y hay q forzar cerrarlas
        ' #NL# markers become real line breaks before any searching, so every later InStr check
        ' sees the final text.
        Mensaje = Replace(Mensaje, "#NL#", vbNewLine)

        ' Nothing is shown when the text contains NO_ERROR or when Avisa_Error is False.
        If InStr(Mensaje, "NO_ERROR") = 0 And Avisa_Error Then
            ' For two company flags, CFA or document-header errors skip all the formatting below
            ' and show the statement and the text together.
            If (InStr(Mensaje, "(CFA)") > 0 Or InStr(Mensaje, "Cabecera de documento") > 0) And (Empresa("OBMETOR") Or Empresa("OLMEDOTI")) Then
                MsgBox("HAGA FOTO A ESTE MENSAJE Y ENVIAR A RAMIRO" & vbNewLine & Instruccion & vbNewLine & Mensaje) : Exit Sub
            End If
            ' Two shapes are handled here: text carrying the marker "Jalmera:" keeps only the
            ' marked part, and any other text is treated as a raw server error.
            Dim Inicio As Short = InStr(Mensaje, "Jalmera:")
            Dim i As Short
            If Inicio > 0 Then
                ' Keeps the text from "Jalmera:" on, without the last character, e.g. Len 50 and
                ' Inicio 11 copy positions 11 to 49.
                Mensaje = Mid(Mensaje, Inicio, Len(Mensaje) - Inicio)
                If Glo_Desarrollo Or Glo_DesarrolloBraletro Then
                    Mensaje = Mensaje & vbNewLine & vbNewLine & Instruccion
                Else 'PARA QUE NO TE SALGA LO DE INSTRUCCIÓN
                    ' Outside development the trailing sentence starting "La transacción terminó"
                    ' is cut off, leaving only the marked message.
                    i = InStr(Mensaje, "La transacción terminó")
                    If i > 0 Then Mensaje = Mid(Mensaje, 1, i - 1)
                End If
                ' While a task is running no box is shown, so the message is dropped silently.
                If Not Ejecutando_Tarea Then 'Se LO PROPORCIONABA AL SOFYSTAREAS Y NO SE LO MOSTRABA
                    MsgBox(Mensaje, vbCritical + vbOKOnly, "Mensaje Jalmera")
                    ' In development a Yes/No prompt follows, defaulting to No; answering Yes
                    ' clears _DepuraParada.
                    If Glo_Desarrollo AndAlso MsgBoxResult.Yes = MsgBox("¿*** PARADA PARA DEPURAR ***?", vbDefaultButton2 + vbYesNo) Then
                        _DepuraParada = ""
                    End If
                End If
            Else 'Si no detecta mensaje Jalmera añadimos las instrucción
                ' Raw server errors are cut before "Se terminó la instrucción" so that the
                ' server's closing sentence is not shown. Text without that sentence goes to the
                ' final Else and is shown whole.
                Inicio = InStr(Mensaje, "Se terminó la instrucción")
                Dim J As Short
                If Inicio > 0 Then
                    Mensaje = Mid(Mensaje, 1, Inicio - 1)
                    Dim ErrorFK As Boolean = False
                    ' Each known constraint name prepends a Spanish explanation. Checks run
                    ' against the already extended text, so several matches stack their prefixes,
                    ' and ErrorFK skips the generic lookup below.
                    If InStr(Mensaje, "FK_CRC_CLI") > 0 Then Mensaje = "SE INTENTA INSERTAR UN PRESUPUESTO DE UN CLIENTE QUE NO EXISTE" & vbNewLine & vbNewLine & Mensaje : ErrorFK = True
                    If InStr(Mensaje, "FK_CPC_CLI") > 0 Then Mensaje = "SE INTENTA INSERTAR UN PEDIDO DE UN CLIENTE QUE NO EXISTE" & vbNewLine & vbNewLine & Mensaje : ErrorFK = True
                    If InStr(Mensaje, "FK_CAC_CLI") > 0 Then Mensaje = "SE INTENTA INSERTAR UN ALBARÁN DE UN CLIENTE QUE NO EXISTE" & vbNewLine & vbNewLine & Mensaje : ErrorFK = True
                    If InStr(Mensaje, "FK_CFC_CLI") > 0 Then Mensaje = "SE INTENTA INSERTAR UNA FACTURA DE UN CLIENTE QUE NO EXISTE" & vbNewLine & vbNewLine & Mensaje : ErrorFK = True
                    If InStr(Mensaje, "FK_DRC_ART") > 0 Then Mensaje = "SE INTENTA INSERTAR UNA LÍNEA DE PRESUPUESTO DE UN ARTÍCULO QUE NO EXISTE" & vbNewLine & vbNewLine & Mensaje : ErrorFK = True
                    If InStr(Mensaje, "FK_DPC_ART") > 0 Then Mensaje = "SE INTENTA INSERTAR UNA LÍNEA DE PEDIDO DE UN ARTÍCULO QUE NO EXISTE" & vbNewLine & vbNewLine & Mensaje : ErrorFK = True
                    If InStr(Mensaje, "FK_DAC_ART") > 0 Then Mensaje = "SE INTENTA INSERTAR UNA LÍNEA DE ALBARÁN DE UN ARTÍCULO QUE NO EXISTE" & vbNewLine & vbNewLine & Mensaje : ErrorFK = True
                    If InStr(Mensaje, "FK_DFC_ART") > 0 Then Mensaje = "SE INTENTA INSERTAR UNA LÍNEA DE FACTURA DE UN ARTÍCULO QUE NO EXISTE" & vbNewLine & vbNewLine & Mensaje : ErrorFK = True
                    If InStr(Mensaje, "FK_DRC_CRC") > 0 Then Mensaje = "SE INTENTA INSERTAR UNA LÍNEA DE UN PRESUPUESTO QUE NO EXISTE" & vbNewLine & vbNewLine & Mensaje : ErrorFK = True
                    If InStr(Mensaje, "FK_DPC_CPC") > 0 Then Mensaje = "SE INTENTA INSERTAR UNA LÍNEA DE UN PEDIDO QUE NO EXISTE" & vbNewLine & vbNewLine & Mensaje : ErrorFK = True
                    If InStr(Mensaje, "FK_DAC_CAC") > 0 Then Mensaje = "SE INTENTA INSERTAR UNA LÍNEA DE UN ALBARÁN QUE NO EXISTE" & vbNewLine & vbNewLine & Mensaje : ErrorFK = True
                    If InStr(Mensaje, "FK_DFC_CFC") > 0 Then Mensaje = "SE INTENTA INSERTAR UNA LÍNEA DE UNA FACTURA QUE NO EXISTE" & vbNewLine & vbNewLine & Mensaje : ErrorFK = True
                    If InStr(Mensaje, "FK_CLI_AGE") > 0 Then Mensaje = "SE INTENTA INSERTAR UN CLIENTE CON UN AGENTE QUE NO EXISTE" & vbNewLine & vbNewLine & Mensaje : ErrorFK = True
                    If Not ErrorFK Then
                        ' Generic case for names shaped FK_xxx_yyy: with FK_ at position 10 in
                        ' "...FK_CAC_AGE...", positions 13-15 give CAC, position 16 must be "_",
                        ' and 17-19 give AGE. Both codes must resolve through Nombre_Tabla to
                        ' non-empty names before the prefix is added.
                        J = InStr(Mensaje, "FK_") 'Generico
                        If J > 0 AndAlso Mid(Mensaje, J + 6, 1) = "_" Then
                            DepuraTxt = Mid(Mensaje, J + 3, 3) 'De la tabla
                            DepuraTxt = Mid(Mensaje, J + 7, 3) 'Debería existir
                            If Nombre_Tabla(Mid(Mensaje, J + 3, 3)) <> "" And Nombre_Tabla(Mid(Mensaje, J + 7, 3)) <> "" Then
                                Mensaje = "SE INTENTA INSERTAR UN REGISTRO EN " & Nombre_Tabla(Mid(Mensaje, J + 3, 3)) & " CON UN DATO QUE NO EXISTE EN " & Nombre_Tabla(Mid(Mensaje, J + 7, 3)) & vbNewLine & vbNewLine & Mensaje
                            End If
                        End If
                    End If
                    ' Any text still mentioning FOREIGN gets three fixed help lines, and then the
                    ' failing statement is appended at the end.
                    If InStr(Mensaje, "FOREIGN") > 0 Then
                        Mensaje = Mensaje & vbNewLine & "Un mensaje FOREIGN indica que alguna información o referencia es necesaria para grabar los datos"
                        Mensaje = Mensaje & vbNewLine & "P.e. FOREIGN FK_CAC_AGE significa que no puede introducir un albarán de un agente que no existe"
                        Mensaje = Mensaje & vbNewLine & "P.e. FOREIGN FK_ART_FAM significa que no puede introducir un artículo de una familia inexistente"
                    End If

                    Mensaje = Mensaje & vbNewLine & vbNewLine & Instruccion

                    ' No box is shown in four cases: PORTA set to S together with one of four
                    ' order-related names, FK_COB_CAR, the TABLET user under one company flag, or
                    ' any missing-client explanation added above.
                    If Par("PORTA") = "S" And (InStr(Mensaje, "ART_UPC_RESTRICCIONES") > 0 Or InStr(Mensaje, "FK_CPC_CLI") > 0 Or InStr(Mensaje, "FK_DPC_CPC") > 0 Or InStr(Mensaje, "FK_CPC_DIE") > 0) Then
                    ElseIf InStr(Mensaje, "FK_COB_CAR") > 0 Then 'No sacar mensaje. Si tiene uno seleccionado lo machaca en cuanto da OK
                    Else
                        If Glo_Usu = "TABLET" And Empresa("TELBETRA") Then
                        ElseIf InStr(Mensaje, "CLIENTE QUE NO EXISTE") > 0 Then 'No se avisa de cliente equivocado
                        Else
                            ' Mensaje_Foreign_Key shows its own detailed box and returns True when
                            ' it does, so the plain box only appears when it returns False.
                            If Not Mensaje_Foreign_Key(Mensaje) Then
                                MsgBox(Mensaje, vbCritical + vbOKOnly, "Mensaje Jalmera")
                            End If
                        End If
                    End If
                Else
                    ' The statement is added only in development.
                    If Glo_Desarrollo Or Glo_DesarrolloBraletro Then Mensaje = Mensaje & vbNewLine & vbNewLine & Instruccion
                    MsgBox(Mensaje, vbCritical + vbOKOnly, "Mensaje Jalmera")
                End If
                ' This debug prompt covers only the raw-error branch, because the marker branch
                ' has its own. It is skipped when PORTA is S.
                If Glo_Desarrollo And Par("PORTA") <> "S" Then
                    If MsgBoxResult.Yes = MsgBox("¿*** PARADA PARA DEPURAR ***?", vbDefaultButton2 + vbYesNo) Then
                        _DepuraParada = ""
                    End If
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Parses SQL Server text such as '...FOREIGN KEY constraint "FK_CAC_AGE". The conflict...'.
    ''' With FK_ starting at p, the first "_" searched from p+4 is at p+6, giving CAC. The second
    ''' code runs from p+7 to the next space, minus the two characters before that space (closing
    ''' quote and period), giving AGE. Both codes are shown with their Nombre_Tabla names and the
    ''' full text; returns True only when that box was shown.
    ''' </summary>
    Public Function Mensaje_Foreign_Key(ByVal Mensaje As String) As Boolean
        If InStr(Mensaje, "FOREIGN KEY") > 0 And InStr(Mensaje, "FK_") > 0 Then
            Dim Inicio As Short = InStr(Mensaje, "FK_")
            Dim i As Short = InStr(Inicio + 4, Mensaje, "_")
            Dim TablaConError As String = Mid(Mensaje, Inicio + 3, i - (Inicio + 3))
            Inicio = i + 1
            i = InStr(Inicio, Mensaje, " ") - 1
            Dim TablaTeorica As String = Mid(Mensaje, Inicio, i - Inicio - 1)
            MsgBox("Se intenta crear un registro" & vbNewLine & vbNewLine & _
                TablaConError & " : " & Nombre_Tabla(TablaConError) & vbNewLine & vbNewLine & _
                "     Con" & vbNewLine & vbNewLine & _
                TablaTeorica & " : " & Nombre_Tabla(TablaTeorica) & " *** NO EXISTENTE ***" & vbNewLine & vbNewLine & _
                Mensaje, vbCritical + vbOKOnly, "Mensaje Jalmera")
            Return True
        End If
        Return False
    End Function
    ''' <summary>
    ''' Returns 5 when Nada returns True for the input and when no row matches; otherwise it returns
    ''' the CODPAIANI of the first row found.
    ''' </summary>
    Public Function Paiani_cod(ByVal DatoPaiAni As String) As Integer
        Paiani_cod = 5
        If Nada(DatoPaiAni, False) Then Exit Function
        Dim Paiani As DataSet
        Paiani_cod = 0

        ' Lookups run in the order ABRPAIANI, NOMPAIANI, ID2PAIANI, each only while no code has
        ' been found, so an abbreviation match wins over a name match. Single quotes are doubled
        ' inside the SQL literal.
        If Paiani_cod = 0 Then
            Paiani = Sel("SELECT CODPAIANI FROM PAIANI WHERE ABRPAIANI = '" & Replace(DatoPaiAni, "'", "''") & "'", "", "", False, False, "", "", False)
            If Paiani.Tables(0).Rows.Count <> 0 Then
                Paiani_cod = Paiani.Tables(0).Rows(0)("CODPAIANI")
            End If
        End If

        If Paiani_cod = 0 Then
            Paiani = Sel("SELECT CODPAIANI FROM PAIANI WHERE NOMPAIANI = '" & Replace(DatoPaiAni, "'", "''") & "'", "", "", False, False, "", "", False)
            If Paiani.Tables(0).Rows.Count <> 0 Then
                Paiani_cod = Paiani.Tables(0).Rows(0)("CODPAIANI")
            End If
        End If

        If Paiani_cod = 0 Then
            Paiani = Sel("SELECT CODPAIANI FROM PAIANI WHERE ID2PAIANI = '" & Replace(DatoPaiAni, "'", "''") & "'", "", "", False, False, "", "", False)
            If Paiani.Tables(0).Rows.Count <> 0 Then
                Paiani_cod = Paiani.Tables(0).Rows(0)("CODPAIANI")
            End If
        End If
        ' A stored CODPAIANI of 0 counts as no match and also becomes 5.
        If Paiani_cod = 0 Then Paiani_cod = 5
    End Function
    ''' <summary>
    ''' Removes each configured forbidden column assignment from an UPDATE statement's SET list.
    ''' Returns the edited statement, or an empty string when no assignment is left.
    ''' </summary>
    Public Function Quita_CamposProhibidos_UPDATE(ByVal Sentencia As String) As String
        ' Field names are read from index 1 on, so element 0 is never used; each name is
        ' normalized with Comun_Publico.Cadena before searching.
        Dim Campos() As String = Comun_Publico.Get_Campos_Coma(Comun_Publico.Campos_Prohibidos_UPDATE)
        Dim I As Short
        Dim J As Short
        Dim IniPos As Short
        Dim FinPos As Short

        For I = 1 To UBound(Campos)
            Campos(I) = Comun_Publico.Cadena(Campos(I))
        Next

        UCase(Sentencia)
        ' For each field the search starts at the first " SET " and removes only the first match,
        ' because Exit For ends the inner loop after one removal. When the field is absent, the
        ' inner loop repeats the same failing search.
        For J = 1 To UBound(Campos)
            For I = 1 To Len(Sentencia)
                FinPos = InStr(Sentencia, " SET ")
                If FinPos > 0 Then
                    FinPos = InStr(FinPos, Sentencia, Campos(J))
                    If FinPos > 0 Then 'Encontrado el campo
                        IniPos = FinPos 'Primera posicion del campo
                        FinPos = FinPos + Len(Campos(J))
                        ' From the field name the scan skips spaces, then walks forward to a
                        ' quote, a comma, the character before WHERE, or the end. In "SET PRE = 5,
                        ' NOM = 1 WHERE", removing PRE stops at the comma and drops "PRE = 5,"
                        ' including the comma.
                        Do While Mid(Sentencia, FinPos, 1) = " "
                            FinPos = FinPos + 1
                        Loop
                        Do While Mid(Sentencia, FinPos, 1) <> "'" And Mid(Sentencia, FinPos, 1) <> "," And Mid(Sentencia, FinPos + 1, 5) <> "WHERE" And FinPos < Len(Sentencia)
                            FinPos = FinPos + 1
                        Loop
                        ' A quoted value is skipped up to its closing quote so that commas inside
                        ' it are not taken as separators; the scan then continues to the next
                        ' comma or to the space before WHERE. For a last assignment NOM = 'X' the
                        ' removed text ends with the following space, leaving the comma in front
                        ' of it for the cleanup below.
                        If Mid(Sentencia, FinPos, 1) = "'" Then
                            Do
                                FinPos = FinPos + 1
                            Loop Until Mid(Sentencia, FinPos, 1) = "'"
                            Do While Mid(Sentencia, FinPos, 1) <> "," And Mid(Sentencia, FinPos + 1, 5) <> "WHERE" And FinPos < Len(Sentencia)
                                FinPos = FinPos + 1
                            Loop
                            Dim Final As Short = FinPos
                            ' Replace removes every occurrence of the exact removed text, not only
                            ' the one at IniPos.
                            Sentencia = Replace(Sentencia, Mid(Sentencia, IniPos, Final - IniPos + 1), "")
                        Else
                            Dim Final As Short = FinPos
                            Sentencia = Replace(Sentencia, Mid(Sentencia, IniPos, Final - IniPos + 1), "")
                        End If
                        Exit For
                    End If
                End If
            Next
        Next

        Dim posContiene As Integer
        Dim FinPosContiene As Integer
        ' SET followed only by spaces and WHERE means every assignment was removed, so the whole
        ' statement becomes empty. A comma left before WHERE is replaced with " WHERE".
        Patron(Sentencia, "SETespaciosWHERE", posContiene, FinPosContiene) 'Si se queda sólo
        If posContiene > 0 Then Sentencia = ""
        Patron(Sentencia, ",espaciosWHERE", posContiene, FinPosContiene)
        If posContiene > 0 Then
            Sentencia = Replace(Sentencia, Mid(Sentencia, posContiene, FinPosContiene - posContiene + 1), " WHERE")
        End If

        Return Sentencia
    End Function

    ''' <summary>
    ''' Finds Busca in Txt and returns its 1-based first and last positions through the ByRef
    ''' arguments, with both set to 0 when it is absent. The word "espacios" inside Busca stands for
    ''' zero or more spaces: ",espaciosWHERE" in "A,  WHERE" gives PosContiene 2 and FinPosContiene
    ''' 9.
    ''' </summary>
    Public Sub Patron(ByVal Txt As String, ByVal Busca As String, ByRef PosContiene As Integer, ByRef FinPosContiene As Integer)
        Dim mipaso As String
        Dim MismoPaso As String = ""
        Dim I1 As Short

        PosContiene = 0
        FinPosContiene = 0

        If InStr(Busca, "espacios") > 0 Then
            mipaso = Mid$(Busca, 1, InStr(Busca, "espacios") - 1)   ' Pasa quitando los espacios
            MismoPaso = Mid$(Busca, InStr(Busca, "espacios") + Len("espacios"), Len(Busca))
            I1 = 1
            ' After a failed candidate both results are reset and the search resumes one past the
            ' skipped spaces, so a later occurrence can still match.
            Do While I1 < Len(Txt)
                I1 = InStr(I1, Txt, mipaso)
                If I1 > 0 Then
                    PosContiene = I1
                    I1 = I1 + Len(mipaso)
                    Do While Mid$(Txt, I1, 1) = " " And I1 < Len(Txt)
                        I1 = I1 + 1
                    Loop
                    If Mid$(Txt, I1, Len(MismoPaso)) = MismoPaso Then
                        FinPosContiene = I1 + Len(MismoPaso) - 1
                        Exit Do
                    Else
                        PosContiene = 0
                        FinPosContiene = 0
                    End If
                Else
                    Exit Do
                End If
                I1 = I1 + 1
            Loop
        Else
            ' Without the placeholder it is a plain substring search.
            If InStr(Txt, Busca) > 0 Then
                PosContiene = InStr(Txt, Busca)
                FinPosContiene = PosContiene + Len(Busca) - 1
            End If
        End If

    End Sub
    ''' <summary>
    ''' Uploads every file matching MiFiltro under MiPath\Carpeta into FICH, one row per file name
    ''' with CLIFICH XTODOS, and shows progress on the screen identified by IdPanta.
    ''' </summary>
    Public Sub Subir_Ficheros_ConfigCLI(ByVal MiPath As String, ByVal Carpeta As String, ByVal MiFiltro As String, ByVal GuardaEnCARFICH As String, ByVal IdPanta As Short)
        Dim RegistrosOrigen As DataSet
        Dim Reg As DataRow
        Dim Exes As Short = 0
        Dim MasAntiguo As Short = 9999
        Dim Dias As Short = 0

        ' Outside development it refuses to run unless the configuration connection string
        ' contains one specific name, and it shows the current string.
        If InStr(UCase(Config_ConnSql), "SOFYSVIRTUAL") = 0 And Not Glo_Desarrollo Then
            MsgBox("Sólo se pueden subir ficheros al CONFIGCLI de SOFYSVIRTUAL" & vbNewLine & vbNewLine & "Conexión actual:" & vbNewLine & Config_ConnSql)
            Exit Sub
        End If

        ' The target database is chosen by swapping "=CONFIG;" for "=CONFIGCLI;" in the
        ' configuration connection string. If that exact text is absent, the connection stays on
        ' the original database.
        Dim Conn_CONFIG As New SqlConnection(Replace(Config_ConnSql, "=CONFIG;", "=CONFIGCLI;")) 'Para coger ficheros. Si vamos a hacer MERGE para cargar artículos y usais otra conexion de ERP hay que ajustarlo
        Dim Ficheros() As String = Comun_Publico.Lista_Ficheros(MiPath & "\" & Carpeta & "\" & MiFiltro)

        Dim FicheroBLOB() As Byte
        Dim Paso As Integer

        ' The connection is opened before the Try, so the Finally only ever closes an opened
        ' connection.
        Conn_CONFIG.Open()
        Try

        Dim FechaUpload As String

        ' File names are read from index 1 on.
        For Paso = 1 To UBound(Ficheros)
            ' DoEvents lets the status text repaint inside this blocking loop.
            Forms.Item(IdPanta).Panta.Text = "Subiendo fichero " & MiPath & "\" & Carpeta & "\" & Ficheros(Paso)
            Application.DoEvents()
            Cursor.Current = Cursors.WaitCursor

            FicheroBLOB = GetFicheroParaUpload(MiPath & "\" & Carpeta & "\" & Ficheros(Paso))
            FechaUpload = My.Computer.FileSystem.GetFileInfo(MiPath & "\" & Carpeta & "\" & Ficheros(Paso)).LastWriteTime.ToString("yyyyMMddHHmmss") 'Si no me creo la fecha, ésta la da en horario de verano
            ' CARFICH defaults to Carpeta, then to ZACT7 when Carpeta is empty, and
            ' GuardaEnCARFICH overrides both when given.
            Dim CarFich As String = Carpeta
            If CarFich = "" Then CarFich = "ZACT7"
            If GuardaEnCARFICH <> "" Then CarFich = GuardaEnCARFICH
            If MiFiltro = "CYNONIA.EXE" Then
                ' For the executable filter, existing numbered copies are listed oldest first by
                ' OBSFICH. OBSFICH holds yyyyMMddHHmmss, so its first eight characters are
                ' rearranged to day/month/year to get the age in days against Glo_Hoy. After the
                ' loop, Dias holds the age of the last listed copy.
                RegistrosOrigen = Sel("SELECT NOMFICH, OBSFICH FROM FICH WHERE NOMFICH LIKE 'Cynonia.exe-%' ORDER BY OBSFICH, NOMFICH", "", Conn_CONFIG.ConnectionString, False, False, "", "", False)
                For Each Reg In RegistrosOrigen.Tables(0).Rows
                    Dias = DateDiff(DateInterval.Day, CDate(Mid(Reg("OBSFICH"), 7, 2) & "/" & Mid(Reg("OBSFICH"), 5, 2) & "/" & Mid(Reg("OBSFICH"), 1, 4)), CDate(Glo_Hoy))
                    If Dias < MasAntiguo Then MasAntiguo = Dias
                    ' In development, copies older than 90 days are deleted but still counted;
                    ' Exes is the count plus one, the number given to the next copy.
                    If Glo_Desarrollo AndAlso Dias > 90 Then
                        Dim CmdBorra As New SqlCommand("DELETE FROM FICH WHERE NOMFICH = @NOMFICH", Conn_CONFIG)
                        CmdBorra.Parameters.AddWithValue("@NOMFICH", Reg("NOMFICH"))
                        CmdBorra.ExecuteNonQuery()
                    End If
                Next
                Exes = RegistrosOrigen.Tables(0).Rows.Count + 1
            End If
            If Glo_Desarrollo And ((Exes > 10)) Then MsgBox("AVISO MÁS DE " & Exes & " EXES GUARDADOS. HAY QUE APROVECHAR LOS HUECOS")

            ' Upsert in one batch: the UPDATE by NOMFICH and XTODOS runs first, and the INSERT
            ' runs only when it touched no rows. CARFICH is written only on insert, so an existing
            ' row keeps its folder.
            Dim Cmd As New SqlCommand("UPDATE FICH SET DATFICH = @BLOBData, OBSFICH = @OBSFICH WHERE NOMFICH = @NOMFICH AND CLIFICH = 'XTODOS' " & _
                "IF @@ROWCOUNT = 0 INSERT INTO FICH(NOMFICH, CLIFICH, CARFICH, DATFICH, OBSFICH) VALUES (@NOMFICH, 'XTODOS', @CARFICH, @BLOBData, @OBSFICH) ", Conn_CONFIG)
            Cmd.Parameters.Add("@BLOBData", SqlDbType.Image, FicheroBLOB.Length).Value = FicheroBLOB
            Cmd.Parameters.AddWithValue("@OBSFICH", FechaUpload)
            Cmd.Parameters.AddWithValue("@NOMFICH", Ficheros(Paso))
            Cmd.Parameters.AddWithValue("@CARFICH", CarFich)

            Cmd.ExecuteNonQuery()

            ' When the last listed copy is more than 10 days old, the same bytes are also saved
            ' under a numbered name. For example, three existing copies give Exes 4 and the suffix
            ' -04. With no copies, Dias stays 0 and no extra copy is made.
            If MiFiltro = "CYNONIA.EXE" And Dias > 10 Then
                MsgBox("ÚLTIMO EXE MÁS DE 10 DÍAS. HAY QUE SUBIR UNA COPIA")
                Dim Cmd2 As New SqlCommand("UPDATE FICH SET DATFICH = @BLOBData, OBSFICH = @OBSFICH WHERE NOMFICH = @NOMFICH AND CLIFICH = 'XTODOS' " & _
                    "IF @@ROWCOUNT = 0 INSERT INTO FICH(NOMFICH, CLIFICH, CARFICH, DATFICH, OBSFICH) VALUES (@NOMFICH, 'XTODOS', @CARFICH, @BLOBData, @OBSFICH) ", Conn_CONFIG)
                Cmd2.Parameters.Add("@BLOBData", SqlDbType.Image, FicheroBLOB.Length).Value = FicheroBLOB
                Cmd2.Parameters.AddWithValue("@OBSFICH", FechaUpload)
                Cmd2.Parameters.AddWithValue("@NOMFICH", Ficheros(Paso) & "-" & Format(Exes, "00"))
                Cmd2.Parameters.AddWithValue("@CARFICH", CarFich)
                Cmd2.ExecuteNonQuery()
            End If
        Next

        Finally
            ' Closing in Finally releases the connection even when a read or a command fails
            ' partway through the loop.
            Conn_CONFIG.Close()
        End Try
    End Sub
End Module
