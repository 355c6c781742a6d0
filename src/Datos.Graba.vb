Imports System.Data.SqlClient

Partial Module Datos

    ''' <summary>
    ''' Writes one row of table Fic from the DataRow Campos. It takes the columns whose names belong
    ''' to Fic, puts key columns (those listed in Clv.Tables(Fic)) into the WHERE clause and the
    ''' other columns into SET and INSERT lists, then runs the SQL. Alta_Modif_Solomodif picks the
    ''' mode: "O" upserts in one batch, "M" does the same but skips when nothing would change, "S"
    ''' only updates, "A" only inserts, and any other value is treated as "O". Ha_grabado reports
    ''' whether the write succeeded.
    ''' </summary>
    Public Sub Graba(Fic As String, ByVal Campos As DataRow, Optional Alta_Modif_Solomodif As String = "O", Optional Cnn_Str As String = "", Optional ByRef Ha_grabado As Boolean = False, Optional ByRef Datos_Ant As Object = "", Optional Modificados As String = "", Optional Fic_Logicos As String = "", Optional Campos_A_Eliminar As String = "", Optional Nombre_Empresa As String = "")

        ' Both objects are created up front so that the Dispose calls at the end always have an
        ' instance, even when no statement is built or a different command replaces this one.
        Dim da As New SqlCommand
        Dim ds As New DataSet

        ' And binds tighter than OrElse here. The write goes ahead if the user is not limited to
        ' queries, if Pantallas_Mod contains "M-" plus Fic, if Fic is CRC or DRC and the config
        ' row exists, or if Fic is CLI and Modificados mentions RIACLI. When none of these holds,
        ' the method returns without touching Ha_grabado.
        If Permiso_Solo_Consultas = False OrElse InStr(Pantallas_Mod, "M-" & Fic) > 0 OrElse (Fic = "CRC" Or Fic = "DRC") And UBound(DsCFGPRE.Tables(0).Select("VALCFGPRE='(FUN-PERMITEALT=M-CRC)'")) <> -1 OrElse Fic = "CLI" And InStr(Modificados, "RIACLI") > 0 Then

            ' dc is declared outside the loops because later code still reads the last column it
            ' held and reuses it as the loop variable twice more.
            Dim dc As DataColumn = Nothing
            ' The SQL Server path needs the global SqlServer flag and a connection string without
            ' ".MDB". Every other case goes to Access_Graba at the bottom.
            If SqlServer = True And InStr(Cnn_Str, ".MDB") = 0 Then

                'Datos con Tablas de Sqlserver
                Dim Alta As Boolean
                ' access is handed to Dato_Col when formatting values. In the update-only branch
                ' further down, the same variable is reused to mean "Fic appears in Susti_Tablas".
                Dim access As Boolean = False
                ' RasContador is a Short and starts at 0. It counts failed attempts so that the
                ' retry loops below can stop.
                Dim RasContador As Short
                Dim campos_origen As String
                Dim Campos_destino As String
                Dim Where As String
                Dim sentencia_final As String
                Dim sentencia_insert As String
                Dim Campos_aux As String
                Dim Campos0 As String
                Dim ComillaSimp As String = "'"

                ' And is evaluated before Or. The result is: (a non-empty connection string
                ' containing CONFIG) or Fic is one of the four CFG tables.
                If Cnn_Str <> "" And InStr(Cnn_Str, "CONFIG") > 0 Or Fic = "CFGTRI" Or Fic = "CFGTRA" Or Fic = "CFGPRE" Or Fic = "CFGSQL" Then
                    access = True
                End If

                ' Ha_grabado starts False. Each execution attempt sets it True and its Catch block
                ' sets it back to False, so the last attempt decides the result.
                Ha_grabado = False

                ' "*" means every column. Turning it into an empty string disables the column
                ' filter applied inside the loop.
                If Modificados = "*" Then
                    Modificados = ""
                End If

                Campos_destino = ""
                campos_origen = ""
                Where = ""
                sentencia_final = ""
                Dim bc2 As Boolean

                Dim bc As Boolean
                Dim Len1 As Short
                Dim Val0 As Short
                ' Len1 is the suffix length used to decide whether a column belongs to Fic. With
                ' Fic="CLI", column NOMCLI (6 > 3, last three letters "CLI") is taken. A column
                ' named exactly CLI is not, because its length is not greater than 3.
                Len1 = Len(Fic)
                If Not Campos Is Nothing Then
                    For Each dc In Campos.Table.Columns
                        bc = False
                        If Len(dc.ColumnName) > Len1 Then
                            If UCase(Mid(dc.ColumnName, Len(dc.ColumnName) - Len1 + 1, Len1)) = Fic Then
                                bc = True
                            End If
                        End If
                        ' For these two tables every column of the row is considered, whatever its
                        ' name.
                        If Fic = "ETIEAN" Or Fic = "CPDIAR" Then bc = True
                        'que si los campos de la tabla PRE son QTDPRELCO1MVI solo entre con FIC='PRE' (no debe entrar si Fic="TDPRELCO1MVI") pero que si son PREPRPLS1 para Fic="HINM" si entre
                        'PREPRPLS1 para Fic="INM" si entre
                        If Fic = "PRE" Or Fic = "INM" Or Fic = "HINM" Then If InStr(UCase(dc.ColumnName), Fic) > 0 Then bc = True
                        'Hubo un día que un campo llamado FAULIQIVADTOS5 se encontrab errónea (por Len1 que era 3)
                        If bc = False Then If Mid(Fic, 1, 3) = "FAU" Then If InStr(UCase(dc.ColumnName), Mid(Fic, 4, 3)) > 0 Then bc = True

                        ' A DBNull value leaves the column out of the WHERE, SET and INSERT lists
                        ' entirely. Columns that do not belong to Fic are ignored the same way.
                        If Not Campos(dc) Is DBNull.Value And bc Then

                            bc2 = True

                            ' This step normalises values before they are used, and writes the
                            ' changes back into the caller's row. Empty strings become a single
                            ' space. Dates for which Nada returns True are kept out of the SET and
                            ' INSERT lists. Byte arrays are never written. Any other type becomes
                            ' 0 when Nada returns True.
                            Select Case dc.DataType.ToString
                                Case "System.String"
                                    If Cadena(Campos(dc)) = "" Then Campos(dc) = " "
                                Case "System.DateTime"
                                    If Nada(Campos(dc), False) Then bc2 = False
                                Case "System.Byte[]"
                                    bc2 = False
                                Case Else
                                    If Nada(Campos(dc), False) Then Campos(dc) = 0
                            End Select
                            ' Modificados is matched case-insensitively, with names separated by
                            ' commas or pipes. With "NOMCLI|DIRCLI", column DIRCLI is found as
                            ' "|DIRCLI|" and stays in. An unlisted column is dropped from SET and
                            ' INSERT, but it can still go into WHERE, because the key test below
                            ' ignores bc2.
                            If Modificados <> "" Then
                                If InStr("," & UCase(Modificados) & ",", "," & UCase(dc.ColumnName) & ",") = 0 And
                                    InStr("|" & UCase(Modificados) & "|", "|" & UCase(dc.ColumnName) & "|") = 0 Then bc2 = False
                            End If

                            If bc2 Then
                                campos_origen = campos_origen + Dato_Col(dc, Campos, True, access) + ","
                                Campos_destino = Campos_destino + dc.ColumnName + ","
                            End If

                            ' Clv must contain a table named Fic listing the key columns. Without
                            ' it the method shows a warning and exits, having written nothing.
                            If Clv.Tables.IndexOf(Fic) = -1 Then MsgBox("AVISO: El fichero " & Fic & " no está definido en la tabla FIC del CONFIG", MsgBoxStyle.Critical, Nothing) : Ha_grabado = False : Exit Sub

                            ' A key column goes into WHERE even when bc2 is False. A non-key
                            ' column goes into SET only when bc2 allows it. Each piece in Where is
                            ' prefixed with " AND ".
                            If Clv.Tables(Fic).Columns.IndexOf(dc.ColumnName) <> -1 Then
                                If dc.DataType.ToString = "System.String" Then
                                    Where = Where + " AND " + dc.ColumnName + " = " + Dato_Col(dc, Campos, False, access)
                                Else
                                    Where = Where + " AND " + dc.ColumnName + " = " + Dato_Col(dc, Campos, False, access)
                                End If
                            Else
                                If bc2 Then sentencia_final = sentencia_final + dc.ColumnName + " = " + Dato_Col(dc, Campos, False, access) + ","
                            End If
                        End If

                    Next

                    ' Each list was built with a trailing comma, which is cut here before the
                    ' lists are placed in SQL.
                    If Len(Campos_destino) > 0 Then Campos_destino = Mid(Campos_destino, 1, Len(Campos_destino) - 1)
                    If Len(campos_origen) > 0 Then campos_origen = Mid(campos_origen, 1, Len(campos_origen) - 1)
                    If Len(sentencia_final) > 0 Then sentencia_final = Mid(sentencia_final, 1, Len(sentencia_final) - 1)

                    ' Where begins with " AND " from the first key column. Whatever Quita_and
                    ' returns is placed straight after WHERE in every statement below.
                    Where = Quita_and(Where)

                    ' An empty Where means no key column had a value, so no statement can target a
                    ' row. Table "XXX" reports success without writing anything. Every other table
                    ' reports failure, and the second message names dc, the last column the loop
                    ' visited.
                    If Nada(Where, False) Then

                        If Fic = "XXX" Then

                            Ha_grabado = True
                            Exit Sub

                        End If

                        Ha_grabado = False

                        If Campos.Table.Columns.Count = 0 Then
                            MsgBox("AVISO: No puede grabar datos en la tabla " & Fic & ". No hay campos para grabar.", MsgBoxStyle.Critical, Nothing)
                        ElseIf Clv.Tables(Fic).Columns.IndexOf(dc.ColumnName) = -1 Then
                            MsgBox("AVISO: El fichero " & Fic & " ** ESTÁ MAL DEFINIDO ** en la tabla FIC del CONFIG o La grabación de datos no tiene los campos del fichero" + vbCrLf + "El campo " & dc.ColumnName & " no está en el fichero " & Fic, MsgBoxStyle.Critical, Nothing)
                        End If

                        Exit Sub

                    End If

                    ' Get_Campos returns name pairs starting at index 1: Cam(1) is replaced by
                    ' Cam(2), Cam(3) by Cam(4), and so on. Fic is renamed only after the columns
                    ' and keys were matched against the original name, so the statement targets
                    ' the new name. Replace works on substrings.
                    If Fic_Logicos <> "" Then
                        Dim Cam() As String = Get_Campos(Fic_Logicos)
                        For Val0 = 1 To UBound(Cam) Step 2
                            Fic = Replace(Fic, Cam(Val0), Cam(Val0 + 1))
                        Next
                    End If

                    ' With "M" or "S" and no non-key column to set, there is nothing to update, so
                    ' the call counts as saved without touching the database.
                    If (Alta_Modif_Solomodif = "M" Or Alta_Modif_Solomodif = "S") And Nada(sentencia_final, False) Then Ha_grabado = True : Exit Sub

                    ' After this line, only "O", "S" and "A" remain, and only "S" and "A" reach
                    ' the Else branch below.
                    If Alta_Modif_Solomodif = "M" Then Alta_Modif_Solomodif = "O" Else If Alta_Modif_Solomodif <> "S" And Alta_Modif_Solomodif <> "A" Then Alta_Modif_Solomodif = "O"

                    If Alta_Modif_Solomodif = "O" Then

                        ' When there are no non-key columns, an existing row is left untouched and
                        ' the row is inserted only when missing. Otherwise the batch sends UPDATE,
                        ' then INSERT when @@ROWCOUNT is 0. For example: UPDATE CLI SET NOMCLI=…
                        ' WHERE CODCLI=…, and if no row changed, INSERT INTO CLI (CODCLI,NOMCLI)
                        ' VALUES(…). Key columns are part of the insert lists whenever bc2 kept
                        ' them.
                        If sentencia_final = "" Then
                            sentencia_insert = "INSERT INTO " & Fic & " (" & Campos_destino & ") SELECT " & campos_origen & " WHERE NOT EXISTS (SELECT 1 FROM " & Fic & " WHERE " & Where & ")"
                        Else
                            sentencia_insert = "UPDATE " & Fic & " SET " & sentencia_final & " WHERE " & Where & vbCr &
                               " IF @@ROWCOUNT = 0 " & vbCr &
                               "    INSERT INTO " & Fic & " (" & Campos_destino & ") VALUES(" & campos_origen & ")"
                        End If

                        ' Only the exact text "INSERT INTO " or "UPDATE " followed by Fic is
                        ' replaced by what Sustituye_Tablas returns for it. The rest of the batch
                        ' stays as built.
                        If Haz_Susti_Tablas = True Then
                            sentencia_insert = Replace(sentencia_insert, "INSERT INTO " & Fic, Sustituye_Tablas("INSERT INTO " & Fic))
                            sentencia_insert = Replace(sentencia_insert, "UPDATE " & Fic, Sustituye_Tablas("UPDATE " & Fic))
                        End If

                        ' The whole batch, both UPDATE and INSERT, passes through
                        ' Quita_CamposProhibidos_UPDATE whenever the prohibited-field list is set.
                        If Campos_Prohibidos_UPDATE <> "" Then sentencia_insert = Quita_CamposProhibidos_UPDATE(sentencia_insert)

                        Depura("AccesoDatos: " & sentencia_insert, False)

                        Ha_grabado = True
                        ' The Do runs once and leaves at Exit Do unless Continue Do restarts it.
                        ' Only the two message fragments below trigger a retry, and only while
                        ' fewer than 5 failures have occurred, so there are at most 5 attempts.
                        Do
                            Try
                                Ha_grabado = True

                                ' With an explicit connection string, a new connection is opened
                                ' and disposed for this statement alone. Otherwise the shared
                                ' ConexionSQL is used; it is opened and closed here only when
                                ' Siempre_Abierta is False, and is expected to be open already
                                ' when it is True.
                                If Cnn_Str <> "" Then
                                    Using cn As New SqlConnection(Cnn_Str)
                                        da = New SqlCommand(sentencia_insert, cn) With {.CommandTimeout = 0}
                                        cn.Open()
                                        da.ExecuteNonQuery()
                                        cn.Close()
                                    End Using
                                Else
                                    da = New SqlCommand(sentencia_insert, ConexionSQL) With {.CommandTimeout = 0}
                                    If Siempre_Abierta = False Then
                                        If ConexionSQL.State = ConnectionState.Closed Then ConexionSQL.Open()
                                    End If

                                    da.ExecuteNonQuery()
                                    If Siempre_Abierta = False Then ConexionSQL.Close()

                                End If
                            Catch ex As Exception

                                ' The tests below search ex.ToString, which includes the message
                                ' text and the stack trace, for fragments of the server's
                                ' messages.
                                Ha_grabado = False
                                RasContador = RasContador + 1

                                'Para que trate de grabar nuevamente, por si ha tenido algún error pasajero.
                                If (InStr(ex.ToString, "de nuevo la transacc") > 0 Or InStr(ex.ToString, "nivel de transporte") > 0) AndAlso RasContador < 5 Then
                                    Continue Do
                                End If

                                ' While Ejecutando_Tarea is set, the error and the statement are
                                ' logged through Depura and no dialog is shown.
                                If Ejecutando_Tarea Then

                                    Depura(ex.ToString & "  " & sentencia_insert, False)

                                ElseIf InStr(ex.ToString, "Jalmera:") Or InStr(ex.ToString, "COLUMN REFERENCE") Or InStr(ex.ToString, "_RESTRICCIONES") Or InStr(ex.ToString, "COLUMN CHECK") Or InStr(ex.ToString, "FOREIGN KEY") Then

                                    ' InStr returns Integers, and Or on them is bitwise. Because
                                    ' the results are never negative, the test is true when any of
                                    ' the fragments is found.
                                    Mensaje_Jalmera_Sql(ex.ToString, sentencia_insert)

                                Else

                                    ' This case is reported neither by dialog nor by log, yet
                                    ' Ha_grabado stays False.
                                    If InStr(sentencia_insert, "@@ROWCOUNT") > 0 And (InStr(ex.ToString, "Cannot insert the value NULL") > 0 Or InStr(ex.ToString, "La columna no admite valores NULL") > 0) Then

                                        ''No hace nada, es un caso especial, en que No se puede borrar el registro con la llave NULL

                                    Else

                                        ' In development mode, answering Yes to the second
                                        ' question assigns _DepuraParada, which gives a place to
                                        ' stop in the debugger.
                                        MsgBox(Datos_Catalogo_Usuario() & " AVISO: La instrucción no se ejecutó correctamente " & vbCr _
                                   & ex.ToString & vbCr _
                                   & "Error en la instrucción " & vbCr _
                                   & sentencia_insert, MsgBoxStyle.Critical, "Error en la instrucción " & Glo_Catalogo & ")")

                                        If Glo_Desarrollo = True Then
                                            If MsgBoxResult.Yes = MsgBox("¿*** PARADA PARA DEPURAR ***?", MsgBoxStyle.DefaultButton2 + MsgBoxStyle.YesNo, Nothing) Then _DepuraParada = ""
                                        End If
                                    End If

                                End If

                                ' The shared connection is closed after a failure unless it is
                                ' meant to stay open. The Using block already closed the
                                ' explicit-connection case.
                                If Siempre_Abierta = False Then ConexionSQL.Close()

                            End Try
                            Exit Do
                        Loop

                    Else

                        ' "S" always takes the update path and "A" always takes the insert path,
                        ' without querying the table first.
                        If Alta_Modif_Solomodif = "S" Then
                            Alta = False
                        ElseIf Alta_Modif_Solomodif = "A" Then
                            Alta = True
                        Else
                            ' The existing row is read by key. Datos_Ant receives a copy of the
                            ' result, and finding no rows turns the operation into an insert.
                            ds = Sel("SELECT " & Campos_destino & " FROM " & Fic & " WHERE " & Where, False, Cnn_Str, False, False, "", "", False)
                            Datos_Ant = ds.Copy
                            If ds.Tables.Count = 0 Then
                                MsgBox("Acceso datos erróneo")
                            Else
                                If ds.Tables(0).Rows.Count = 0 Then Alta = True
                            End If
                        End If

                        ' The insert is built from the full table schema. Columns that the row
                        ' lacks, or that Modificados filtered out, are added with default values,
                        ' so the INSERT supplies every column.
                        If Alta Then

                            If Alta_Modif_Solomodif = "A" Or Alta_Modif_Solomodif = "" Then

                                ds = New DataSet

                                If Ds_Fic.Tables.IndexOf(Fic) = -1 Then

                                    ' Carga_Row_Vacia is expected to add table Fic to Ds_Fic,
                                    ' because the next line reads that table by name.
                                    Carga_Row_Vacia(Fic)

                                End If

                                ' Clone copies only the schema of the cached table. It is used
                                ' here just to enumerate the columns and their types.
                                ds.Tables.Add(Ds_Fic.Tables(Fic).Clone)

                                For Each dc In ds.Tables(0).Columns
                                    ' Campos_A_Eliminar must carry commas around every name, in
                                    ' upper case: with ",OBSCLI," the column OBSCLI is skipped.
                                    ' ROWGUID and any column whose name starts with UPSIZE are
                                    ' never added.
                                    If InStr(Campos_A_Eliminar, "," & UCase(dc.ColumnName) & ",") = 0 And
                                        UCase(dc.ColumnName) <> "ROWGUID" And
                                        UCase(Mid(dc.ColumnName, 1, 6)) <> "UPSIZE" Then
                                        ' Columns present in the row but holding DBNull do not
                                        ' match here when Modificados is empty, so they stay out
                                        ' of the INSERT. The Campos_destino test is a plain
                                        ' substring search: a name found inside another listed
                                        ' name counts as already present.
                                        If Campos.Table.Columns.IndexOf(dc.ColumnName) = -1 Or (Modificados <> "" And InStr(Campos_destino, dc.ColumnName) = 0) Then
                                            Campos_aux = ComillaSimp & " " & ComillaSimp
                                            Campos0 = "0"
                                            Select Case dc.DataType.ToString
                                                ' String columns get the cached column's
                                                ' DefaultValue in quotes, or a quoted single space
                                                ' when there is no default.
                                                Case "System.String"

                                                    Campos_destino = Campos_destino + "," + dc.ColumnName
                                                    If Ds_Fic.Tables(Fic).Columns(dc.ColumnName).DefaultValue Is DBNull.Value Then
                                                        campos_origen = campos_origen + "," + Campos_aux
                                                    Else
                                                        campos_origen = campos_origen & "," & ComillaSimp & Ds_Fic.Tables(Fic).Columns(dc.ColumnName).DefaultValue & ComillaSimp
                                                    End If

                                                Case "System.DateTime"
                                                    If Nada(Campos_aux, False) Or (Campos_aux = ComillaSimp & " " & ComillaSimp) Then
                                                        ' Fecha vacía: no se incluye
                                                    Else
                                                        Campos_destino = Campos_destino + "," + dc.ColumnName
                                                        campos_origen = campos_origen + "," + Campos_aux
                                                    End If

                                                Case "System.Byte[]"
                                                    ' Las columnas binarias no se incluyen en el alta

                                                Case Else

                                                    ' Numeric and other columns get 0, or the quoted
                                                    ' DefaultValue converted by Valor_Str.
                                                    Campos_destino = Campos_destino + "," + dc.ColumnName
                                                    If Ds_Fic.Tables(Fic).Columns(dc.ColumnName).DefaultValue Is DBNull.Value Then
                                                        campos_origen = campos_origen + "," + Campos0
                                                    Else
                                                        campos_origen = campos_origen + "," + ComillaSimp + Valor_Str(Ds_Fic.Tables(Fic).Columns(dc.ColumnName).DefaultValue) + ComillaSimp
                                                    End If

                                            End Select
                                        End If
                                    End If
                                Next

                                ' The company name is used as a database prefix in SQL Server's
                                ' database..table form. With Nombre_Empresa="EMP1" and Fic="CLI",
                                ' the statement becomes INSERT INTO EMP1..CLI (…).
                                If Nombre_Empresa <> "" Then

                                    sentencia_insert = "INSERT INTO " & Nombre_Empresa & ".." & Fic & " (" & Campos_destino & ") VALUES(" & campos_origen & ")"
                                Else

                                    ' This applies only on the shared connection, when
                                    ' Config_ConnSql contains Glo_Dns and not SOFYSVIRTUAL. Then
                                    ' the five listed tables are written to the CONFIGCLI database
                                    ' instead of the current one.
                                    If Cnn_Str = "" And InStr(Config_ConnSql, Glo_Dns) > 0 And InStr(UCase(Config_ConnSql), "SOFYSVIRTUAL") = 0 Then
                                        If Fic = "FRM" Or
                                            Fic = "BOT" Or
                                            Fic = "LBL" Or
                                            Fic = "LIS" Or
                                            Fic = "TXT" Then
                                            Fic = " CONFIGCLI.." & Fic
                                        End If
                                    End If
                                    sentencia_insert = "INSERT INTO " & Fic & " (" & Campos_destino & ") VALUES(" & campos_origen & ")"

                                End If

                                ' The statement is rebuilt with Sustituye_Tablas applied only to
                                ' its prefix up to the column list. This is skipped when Fic
                                ' occurs inside the text "DAS" or is one of DRC, DPC, DAC and DFC.
                                If Haz_Susti_Tablas = True Then
                                    If InStr("DAS", Fic) = 0 And InStr(",DRC,DPC,DAC,DFC,", "," & Fic & ",") = 0 Then
                                        If Nombre_Empresa <> "" Then
                                            sentencia_insert = Sustituye_Tablas("INSERT INTO " & Nombre_Empresa & ".." & Fic & " (" & Campos_destino) + ") VALUES(" & campos_origen & ")"
                                        Else
                                            sentencia_insert = Sustituye_Tablas("INSERT INTO " & Fic & " (" & Campos_destino) + ") VALUES(" & campos_origen & ")"
                                        End If
                                    End If
                                End If

                                Depura("AccesoDatos: " & sentencia_insert, False)

                                ' The outer Do holds two execution paths. An explicit connection
                                ' string uses the Try block below and leaves at Exit Do. Otherwise
                                ' the inner retry loop uses the shared connection. Continue Do
                                ' here restarts the outer loop, so a new connection is created for
                                ' the retry.
                                Do

                                    If Cnn_Str <> "" Then
                                        Try
                                            Using cn As New SqlConnection(Cnn_Str)
                                                da = New SqlCommand(sentencia_insert, cn) With {.CommandTimeout = 0}
                                                cn.Open()
                                                da.ExecuteNonQuery()
                                                cn.Close()
                                            End Using
                                            Ha_grabado = True
                                        Catch ex As Exception
                                            Ha_grabado = False

                                            ' On the explicit-connection path, a truncation error
                                            ' always shows a dialog, even while Ejecutando_Tarea
                                            ' is set.
                                            If InStr(ex.ToString, "se truncarían") > 0 Then
                                                MsgBox("AVISO IMPORTANTE : ERROR en la instrucción " & Datos_Catalogo_Usuario() & " : " & vbCr & sentencia_insert & vbCr & ex.ToString)

                                            ElseIf InStr(ex.ToString, "Jalmera:") Or InStr(ex.ToString, "COLUMN REFERENCE") Or InStr(ex.ToString, "_RESTRICCIONES") Or InStr(ex.ToString, "COLUMN CHECK") Or InStr(ex.ToString, "FOREIGN KEY") Then
                                                Mensaje_Jalmera_Sql(ex.ToString, sentencia_insert)
                                            Else
                                                ' When Avisa_Error is False, only a log entry is
                                                ' written. When it is True but neither development
                                                ' flag is set, nothing is shown or logged and
                                                ' Ha_grabado is simply False.
                                                If Avisa_Error = False Then
                                                    Depura("### Error sub Graba ### " & sentencia_insert, False)
                                                End If
                                                If Avisa_Error = True And (Glo_Desarrollo = True Or Glo_DesarrolloBraletro = True) Then
                                                    MsgBox("DESARROLLO AVISO : ERROR en la instrucción " & Datos_Catalogo_Usuario() & " : " & vbCr & sentencia_insert & vbCr & ex.ToString & vbCr _
                                                   & "Posible duplicado, datos erróneos, nombres de campo equivocados, etc.", MsgBoxStyle.OkOnly, Nothing)

                                                    If Avisa_Error = True And Ejecutando_Tarea = False Then

                                                        ' Answering Yes repeats the INSERT through the outer
                                                        ' Do. Answering No leaves it unsaved, with the
                                                        ' optional debugger stop in development mode.
                                                        If MsgBoxResult.Yes = MsgBox(Datos_Catalogo_Usuario() & " ¿Desea reintentar?" + vbCrLf + vbCrLf + sentencia_insert, MsgBoxStyle.YesNo + MsgBoxStyle.DefaultButton2, Nothing) Then
                                                            Continue Do

                                                        Else
                                                            If Glo_Desarrollo = True Then
                                                                If MsgBoxResult.Yes = MsgBox("¿*** PARADA PARA DEPURAR ***?", MsgBoxStyle.DefaultButton2 + MsgBoxStyle.YesNo, Nothing) Then _DepuraParada = ""
                                                            End If

                                                        End If

                                                    End If

                                                End If

                                            End If

                                        End Try
                                        Exit Do
                                    End If

                                    ' The command is built once and reused by every retry. The
                                    ' shared connection may be closed after a failure, so each
                                    ' attempt reopens it when needed.
                                    da = New SqlCommand(sentencia_insert, ConexionSQL) With {.CommandTimeout = 0}
                                    If Siempre_Abierta = False Then
                                        If ConexionSQL.State = ConnectionState.Closed Then ConexionSQL.Open()
                                    End If

                                    ' The counter is reset so the limits below count only failures
                                    ' of this INSERT.
                                    RasContador = 0
                                    Do
                                        Try
                                            Ha_grabado = True
                                            If Siempre_Abierta = False AndAlso ConexionSQL.State = ConnectionState.Closed Then ConexionSQL.Open()
                                            da.ExecuteNonQuery()
                                        Catch ex As Exception
                                            Ha_grabado = False
                                            RasContador = RasContador + 1

                                            'Para que trate de grabar nuevamente, por si ha tenido algún error pasajero.
                                            If (InStr(ex.ToString, "tiempo de espera") > 0) AndAlso RasContador < 5 Then
                                                Continue Do
                                            End If

                                            If InStr(ex.ToString, "en el nivel del transporte") > 0 AndAlso RasContador < 5 Then
                                                Continue Do
                                            End If

                                            If InStr(ex.ToString, "relacionado con la red") > 0 AndAlso RasContador < 5 Then
                                                Continue Do
                                            End If

                                            If InStr(ex.ToString, "interbloqueo") > 0 AndAlso RasContador < 15 Then
                                                Retardo(5, False)
                                                Continue Do

                                            End If

                                            ' The shared connection is closed before the error is
                                            ' reported. When the user asks to retry, the attempt
                                            ' loop reopens it.
                                            If Siempre_Abierta = False Then ConexionSQL.Close()

                                            ' A truncation error is logged during tasks and shown
                                            ' in a dialog otherwise. Unlike the
                                            ' explicit-connection path above, this one respects
                                            ' Ejecutando_Tarea.
                                            If InStr(ex.ToString, "se truncarían") > 0 Then
                                                If Ejecutando_Tarea Then
                                                    Depura("AVISO IMPORTANTE : ERROR en la instrucción " & Datos_Catalogo_Usuario() & " : " & vbCr & sentencia_insert & vbCr & ex.ToString, False)
                                                Else
                                                    MsgBox("AVISO IMPORTANTE : ERROR en la instrucción " & Datos_Catalogo_Usuario() & " : " & vbCr & sentencia_insert & vbCr & ex.ToString)
                                                End If

                                            ElseIf InStr(ex.ToString, "Jalmera:") Or InStr(ex.ToString, "COLUMN REFERENCE") Or InStr(ex.ToString, "_RESTRICCIONES") Or InStr(ex.ToString, "COLUMN CHECK") Or InStr(ex.ToString, "FOREIGN KEY") Then
                                                Mensaje_Jalmera_Sql(ex.ToString, sentencia_insert)
                                            Else
                                                If Avisa_Error = False Then
                                                    Depura("### Error sub Graba ### " & sentencia_insert, False)

                                                End If
                                                If Avisa_Error = True And (Glo_Desarrollo = True Or Glo_DesarrolloBraletro = True) Then
                                                    MsgBox("DESARROLLO AVISO : ERROR en la instrucción " & Datos_Catalogo_Usuario() & " : " & vbCr & sentencia_insert & vbCr & ex.ToString & vbCr _
                                             & "Posible duplicado, datos erróneos, nombres de campo equivocados, etc.", MsgBoxStyle.OkOnly, Nothing)

                                                    If Avisa_Error = True And Ejecutando_Tarea = False Then

                                                        If MsgBoxResult.Yes = MsgBox(Datos_Catalogo_Usuario() & " ¿Desea reintentar?" + vbCrLf + vbCrLf + sentencia_insert, MsgBoxStyle.YesNo + MsgBoxStyle.DefaultButton2, Nothing) Then
                                                            ' Continue Do here restarts only the inner loop,
                                                            ' reusing the same command. RasContador keeps its
                                                            ' count, so the automatic retry limits include the
                                                            ' earlier failures.
                                                            Continue Do

                                                        Else

                                                            If Glo_Desarrollo = True Then
                                                                If MsgBoxResult.Yes = MsgBox("¿*** PARADA PARA DEPURAR ***?", MsgBoxStyle.DefaultButton2 + MsgBoxStyle.YesNo, Nothing) Then _DepuraParada = ""
                                                            End If

                                                        End If

                                                    End If

                                                End If

                                            End If

                                        End Try
                                        Exit Do
                                    Loop
                                    ' After the attempts, the shared connection is closed unless
                                    ' it is meant to stay open. Exit Do then leaves the outer
                                    ' loop.
                                    If Siempre_Abierta = False Then ConexionSQL.Close()

                                    Exit Do
                                Loop

                            End If

                        Else

                            ' In insert-only mode an existing row counts as not saved and is left
                            ' unchanged. In update-only mode the earlier check guarantees that
                            ' sentencia_final is not empty.
                            If Alta_Modif_Solomodif = "A" Then
                                Ha_grabado = False
                            ElseIf Not Nada(sentencia_final, False) Then
                                ' The plain UPDATE has no INSERT fallback, so a missing row simply
                                ' changes nothing.
                                sentencia_insert = "UPDATE " & Fic & " SET " & sentencia_final & " WHERE " & Where
                                If Haz_Susti_Tablas = True Then
                                    access = False
                                    ' Susti_Tablas holds pairs starting at index 1. Only odd
                                    ' indices are compared with Fic, and the prefix is passed to
                                    ' Sustituye_Tablas only when Fic is found among them.
                                    For Val0 = 1 To UBound(Susti_Tablas) - 1 Step 2
                                        If Susti_Tablas(Val0) = Fic Then
                                            access = True
                                            Exit For
                                        End If
                                    Next
                                    If access = True Then
                                        sentencia_insert = Sustituye_Tablas("UPDATE " & Fic & " SET ") + sentencia_final + " WHERE " + Where
                                    End If
                                End If

                                If Campos_Prohibidos_UPDATE <> "" Then sentencia_insert = Quita_CamposProhibidos_UPDATE(sentencia_insert)

                                Depura("AccesoDatos: " & sentencia_insert, False)

                                Ha_grabado = True

                                ' The structure matches the upsert loop above, except that only
                                ' the "de nuevo la transacc" fragment is retried, while fewer than
                                ' 5 failures have occurred.
                                Do

                                    Try
                                        Ha_grabado = True

                                        If Cnn_Str <> "" Then
                                            Using cn As New SqlConnection(Cnn_Str)
                                                da = New SqlCommand(sentencia_insert, cn) With {.CommandTimeout = 0}
                                                cn.Open()
                                                da.ExecuteNonQuery()
                                                cn.Close()
                                            End Using
                                        Else
                                            da = New SqlCommand(sentencia_insert, ConexionSQL) With {.CommandTimeout = 0}
                                            If Siempre_Abierta = False Then
                                                If ConexionSQL.State = ConnectionState.Closed Then ConexionSQL.Open()
                                            End If

                                            da.ExecuteNonQuery()
                                            If Siempre_Abierta = False Then ConexionSQL.Close()

                                        End If
                                    Catch ex As Exception
                                        Ha_grabado = False
                                        RasContador = RasContador + 1

                                        'Para que trate de grabar nuevamente, por si ha tenido algún error pasajero.
                                        If InStr(ex.ToString, "de nuevo la transacc") > 0 AndAlso RasContador < 5 Then
                                            Continue Do
                                        Else

                                            If Ejecutando_Tarea = True Then
                                                Depura(ex.ToString & "  " & sentencia_insert, False)

                                            ElseIf InStr(ex.ToString, "Jalmera:") Or InStr(ex.ToString, "COLUMN REFERENCE") Or InStr(ex.ToString, "_RESTRICCIONES") Or InStr(ex.ToString, "COLUMN CHECK") Or InStr(ex.ToString, "FOREIGN KEY") Then

                                                Mensaje_Jalmera_Sql(ex.ToString, sentencia_insert)
                                            Else
                                                MsgBox(Datos_Catalogo_Usuario() & " AVISO: La instrucción no se ejecutó correctamente " & vbCr _
                                                    & ex.ToString & vbCr _
                                                    & "Error en la instrucción " & vbCr _
                                                    & sentencia_insert, MsgBoxStyle.Critical, "Error en la instrucción " & Datos_Catalogo_Usuario())

                                                ' On truncation, each string column is checked
                                                ' against Lon_Campo using the same ownership rules
                                                ' as the main loop, but without the FAU rule. Fic
                                                ' may already carry its Fic_Logicos name at this
                                                ' point. A trimmed value of 11 characters in a
                                                ' column whose Lon_Campo is 10 produces a warning.
                                                If InStr(ex.ToString, "truncar") > 0 Then
                                                    For Each dc In Campos.Table.Columns
                                                        Select Case dc.DataType.ToString
                                                            Case "System.String"
                                                                bc = False
                                                                If Len(dc.ColumnName) > Len1 Then
                                                                    If UCase(Mid(dc.ColumnName, Len(dc.ColumnName) - Len1 + 1, Len1)) = Fic Then
                                                                        bc = True
                                                                    End If
                                                                End If
                                                                If Fic = "ETIEAN" Or Fic = "CPDIAR" Then bc = True
                                                                'que si los campos de la tabla PRE son QTDPRELCO1MVI solo entre con FIC='PRE' (no debe entrar si Fic="TDPRELCO1MVI") pero que si son PREPRPLS1 para Fic="HINM" si entre
                                                                'PREPRPLS1 para Fic="INM" si entre
                                                                If Fic = "PRE" Or Fic = "INM" Or Fic = "HINM" Then If InStr(UCase(dc.ColumnName), Fic) > 0 Then bc = True
                                                                If bc = True Then If Len(Campos(dc.ColumnName).ToString.Trim) > Lon_Campo(dc.ColumnName) Then MsgBox("Posiblemente demasiado largo [" & dc.ColumnName & "] = " & Campos(dc.ColumnName).ToString.Trim & vbCrLf & vbCrLf & "Long.dato:" & Len(Campos(dc.ColumnName).ToString.Trim) & "   Long.campo:" & Lon_Campo(dc.ColumnName))
                                                        End Select
                                                    Next
                                                End If

                                                If Glo_Desarrollo = True Then
                                                    If MsgBoxResult.Yes = MsgBox("¿*** PARADA PARA DEPURAR ***?", MsgBoxStyle.DefaultButton2 + MsgBoxStyle.YesNo, Nothing) Then _DepuraParada = ""
                                                End If
                                            End If
                                        End If
                                        ' The shared connection is closed after a failed UPDATE
                                        ' unless it is meant to stay open.
                                        If Siempre_Abierta = False Then ConexionSQL.Close()

                                    End Try
                                    Exit Do
                                Loop
                            End If

                        End If
                    End If

                    ' Every path that reaches this line reloads Fic with Carga_Ram whenever its
                    ' name appears in Fics_Ram, whether or not the write succeeded. The test is a
                    ' substring search.
                    If InStr(Fics_Ram, Fic) > 0 Then Carga_Ram(Fic, "*")

                    da.Dispose()
                    ds.Dispose()
                End If
            Else
                'Datos con Tablas de Access
                If Alta_Modif_Solomodif = "O" Then Alta_Modif_Solomodif = ""
                ' Before delegating to Access_Graba, mode "O" is passed as an empty string.
                ' Campos_A_Eliminar and Nombre_Empresa are not passed on.
                Access_Graba(Fic, Campos, Alta_Modif_Solomodif, Cnn_Str, Ha_grabado, Datos_Ant, Modificados, Fic_Logicos)
                Exit Sub
            End If
        End If
    End Sub

End Module
