' Copies the contents of user tables between the local SQL Server database and another server
' whose connection fields come from Get_Campos, in either direction, and does nothing unless
' SqlServer is set. Loc_Dest registers the other server as a linked server under its DNS name,
' empties each chosen destination table and refills it with one INSERT ... SELECT over the columns
' both sides share. Dest_Loc does the same when Glo_SqlUser is "sa"; otherwise it reads each table
' over a direct connection and writes its rows one at a time with Graba. When a linked server is
' used, it is dropped and re-added before copying and dropped again afterwards.
Partial Module Datos

    Public Sub Trasvase_Sql_Sql_Automatico_Loc_Dest(ByVal IdPanta As Short, ByVal Servidor_Destino As String, ByVal Ficheros As String)

        If SqlServer Then

            ' Obtenemos Server,User,Password
            Dim Campos() As String = Get_Campos(Servidor_Destino)
            ' Desencriptamos el password si va cifrado (Versiones nuevas)
            If Mid(Campos(5), 1, 2) = "##" Then Campos(5) = Version7.Des_Catalogo_Usuario_Password(Campos(3), Campos(5))
            ' Fields 2 to 5 of Campos are read as DNS, catalogue, user and password, after the
            ' password may have been replaced above.
            Dim Dns As String = Campos(2)
            Dim Catalogo As String = Campos(3)
            Dim User As String = Campos(4)
            Dim Password As String = Campos(5)

            ' Depura_Fic and Depura_Men are saved and cleared only while the three linked-server
            ' statements run, then restored, so those statements run with both flags off.
            Dim Dep_Fic As Boolean = Depura_Fic
            Dim Dep_Men As Boolean = Depura_Men
            Depura_Fic = False
            Depura_Men = False

            ' Any linked server with the same name is dropped together with its logins first,
            ' since sp_addlinkedserver fails when the name is already registered; quotes are
            ' doubled in every literal.
            Sql("IF EXISTS (SELECT * FROM MASTER..SYSSERVERS WHERE SRVNAME = '" & Replace(Dns, "'", "''") & "') BEGIN EXEC sp_dropserver '" & Replace(Dns, "'", "''") & "', 'droplogins' END", "", False, True)
            Sql("EXEC sp_addlinkedserver '" & Replace(Dns, "'", "''") & "', 'SQL Server'", "", False, True)
            ' With useself false and a NULL local login, every local login reaches the linked
            ' server as the given user and password.
            Sql("EXEC sp_addlinkedsrvlogin '" & Replace(Dns, "'", "''") & "', false, NULL, '" & Replace(User, "'", "''") & "', '" & Replace(Password, "'", "''") & "'", "", False, True)
            Depura_Fic = Dep_Fic
            Depura_Men = Dep_Men

            ' Triggers and Restricciones get False on the destination connection before any table
            ' is touched and True after the last table, so the whole load runs between these
            ' calls.
            Version7.Triggers(False, Datos.Genera_Cnn(Servidor_Destino))
            Version7.Restricciones(False, True, Datos.Genera_Cnn(Servidor_Destino))

            Dim Ds_Tab As DataSet
            Dim Rw_Tab As DataRow
            ' Only user tables (xtype U) are listed, minus COP_ORICOP, VERSION and dtproperties,
            ' in name order.
            Ds_Tab = Sel("SELECT NAME FROM SYSOBJECTS WHERE XTYPE = 'U' AND NAME <> 'COP_ORICOP' AND NAME <> 'VERSION' AND NAME <> 'dtproperties'   ORDER BY NAME ", False)

            For Each Rw_Tab In Ds_Tab.Tables(0).Rows

                Dim Si As Boolean = True
                ' An empty Ficheros selects every table; otherwise a table is copied when its name
                ' occurs anywhere in Ficheros by substring search, so "CLI" is taken when Ficheros
                ' holds "CLIENTES".
                If Not Nada(Ficheros) Then
                    If InStr(Ficheros, Rw_Tab.Item("NAME")) = 0 Then Si = False
                End If

                If Si Then
                    ' WHERE 1=0 fetches only the column layout; a DataSet with no table from Sel
                    ' is taken to mean the table is absent on the linked server, and that table is
                    ' skipped with a message.
                    Dim Ds_Des As DataSet = Sel("SELECT * FROM [" & Dns & "]." & Catalogo & ".dbo." & Rw_Tab.Item("NAME") & " WHERE 1=0")
                    If Ds_Des.Tables.Count = 0 Then
                        MsgBox("Tabla " & Rw_Tab.Item("NAME") & " no encontrada en " & Dns)
                    Else
                        Dim Ds_Ori As DataSet = Sel("SELECT * FROM " & Rw_Tab.Item("NAME") & " WHERE 1=0")

                        Dim Buf As String = "INSERT INTO [" & Dns & "]." & Catalogo & ".dbo." & Rw_Tab.Item("NAME") & " "

                        Dim I As Short
                        Dim Columnas As String = ""
                        ' Columnas keeps only local columns that also exist on the destination, in
                        ' local order; local A,B,C against destination A,C gives "A,C," before the
                        ' trailing comma is cut.
                        For I = 0 To Ds_Ori.Tables(0).Columns.Count - 1
                            If Ds_Des.Tables(0).Columns.IndexOf(Ds_Ori.Tables(0).Columns(I).ColumnName) <> -1 Then
                                Columnas = Columnas & Ds_Ori.Tables(0).Columns(I).ColumnName & ","
                            End If
                        Next

                        ' The destination table is emptied over its own connection before the
                        ' insert, so its rows are replaced, not merged.
                        Sql("DELETE FROM " & Rw_Tab.Item("NAME"), Genera_Cnn(Servidor_Destino), False, True)

                        ' Drops the trailing comma; this needs at least one shared column.
                        Columnas = Mid(Columnas, 1, Len(Columnas) - 1)
                        Forms.Item(IdPanta).Panta.Msg1.Text = "Cargando..." & Rw_Tab.Item("NAME") & " " & Datos_Catalogo_Usuario() & " en " & Get_Campos(Servidor_Destino)(2)
                        Forms.Item(IdPanta).Panta.Msg2.Text = ""
                        ' DoEvents lets the form repaint the progress text before the long INSERT
                        ' blocks the thread.
                        Application.DoEvents()

                        Cursor.Current = Cursors.WaitCursor

                        Buf = Buf & "(" & Columnas & ") SELECT " & Columnas & " FROM " & Rw_Tab.Item("NAME")

                        ' The whole table moves in one statement run locally, pushing rows through
                        ' the linked server name.
                        Sql(Buf)

                    End If

                End If

            Next

            ' The linked server is removed once all tables are done.
            Sql("IF EXISTS (SELECT * FROM MASTER..SYSSERVERS WHERE SRVNAME = '" & Replace(Dns, "'", "''") & "') BEGIN EXEC sp_dropserver '" & Replace(Dns, "'", "''") & "', 'droplogins' END")
            Version7.Triggers(True, Datos.Genera_Cnn(Servidor_Destino))
            Version7.Restricciones(True, True, Datos.Genera_Cnn(Servidor_Destino))

        End If

    End Sub

    Public Sub Trasvase_Sql_Sql_Automatico_Dest_Loc(ByVal IdPanta As Short, ByVal Servidor_Origen As String, ByVal Ficheros As String)

        If SqlServer Then

            Dim Grabar As DataRow = Nothing

            Dim Campos() As String = Get_Campos(Servidor_Origen)
            ' Desencriptamos el password si va cifrado (Versiones nuevas)
            If Mid(Campos(5), 1, 2) = "##" Then Campos(5) = Version7.Des_Catalogo_Usuario_Password(Campos(3), Campos(5))
            Dim Dns As String = Campos(2)
            Dim Catalogo As String = Campos(3)
            Dim User As String = Campos(4)
            Dim Password As String = Campos(5)

            Dim Dep_Fic As Boolean = Depura_Fic
            Dim Dep_Men As Boolean = Depura_Men
            Depura_Fic = False
            Depura_Men = False
            ' Only the "sa" login creates the linked server; other logins never get one and take
            ' the row-by-row branch below.
            If Glo_SqlUser = "sa" Then
                Sql("IF EXISTS (SELECT * FROM MASTER..SYSSERVERS WHERE SRVNAME = '" & Replace(Dns, "'", "''") & "') BEGIN EXEC sp_dropserver '" & Replace(Dns, "'", "''") & "', 'droplogins' END", "", False, True)
                Sql("EXEC sp_addlinkedserver '" & Replace(Dns, "'", "''") & "', 'SQL Server'", "", False, True)
                Sql("EXEC sp_addlinkedsrvlogin '" & Replace(Dns, "'", "''") & "', false, NULL, '" & Replace(User, "'", "''") & "', '" & Replace(Password, "'", "''") & "'", "", False, True)
            End If
            Depura_Fic = Dep_Fic
            Depura_Men = Dep_Men

            ' Here Triggers and Restricciones are called with False on the default connection, the
            ' local side that receives the data.
            Version7.Triggers(False)
            Version7.Restricciones(False, True)

            Dim Ds_Tab As DataSet
            Dim Rw_Tab As DataRow

            Ds_Tab = Sel("SELECT NAME FROM SYSOBJECTS WHERE XTYPE = 'U' AND NAME <> 'COP_ORICOP' AND NAME <> 'VERSION' AND NAME <> 'dtproperties'  ORDER BY NAME ", False)

            For Each Rw_Tab In Ds_Tab.Tables(0).Rows

                Dim Si As Boolean = True
                If Not Nada(Ficheros) Then
                    If InStr(Ficheros, Rw_Tab.Item("NAME")) = 0 Then Si = False
                End If

                If Si Then

                    ' In the sa branch the roles reverse: the local table is emptied and filled by
                    ' one INSERT ... SELECT reading from the linked server.
                    If Glo_SqlUser = "sa" Then
                        Dim Ds_Des As DataSet = Sel("SELECT * FROM [" & Dns & "]." & Catalogo & ".dbo." & Rw_Tab.Item("NAME") & " WHERE 1=0")
                        If Ds_Des.Tables.Count = 0 Then
                            MsgBox("Tabla " & Rw_Tab.Item("NAME") & " no encontrada en " & Dns)
                        Else
                            Dim Ds_Ori As DataSet = Sel("SELECT * FROM " & Rw_Tab.Item("NAME") & " WHERE 1=0")

                            Dim Buf As String = "INSERT INTO " & Rw_Tab.Item("NAME") & " "

                            Dim I As Short
                            Dim Columnas As String = ""
                            For I = 0 To Ds_Ori.Tables(0).Columns.Count - 1
                                If Ds_Des.Tables(0).Columns.IndexOf(Ds_Ori.Tables(0).Columns(I).ColumnName) <> -1 Then
                                    Columnas = Columnas & Ds_Ori.Tables(0).Columns(I).ColumnName & ","
                                End If
                            Next

                            Sql("DELETE FROM " & Rw_Tab.Item("NAME"))

                            Columnas = Mid(Columnas, 1, Len(Columnas) - 1)
                            Forms.Item(IdPanta).Panta.Msg1.Text = "Cargando..." & Rw_Tab.Item("NAME") & " " & Datos_Catalogo_Usuario() & " en " & Glo_Dns
                            Application.DoEvents()

                            Cursor.Current = Cursors.WaitCursor

                            Buf = Buf & "(" & Columnas & ") SELECT " & Columnas & " FROM [" & Dns & "]." & Catalogo & ".dbo." & Rw_Tab.Item("NAME")

                            Sql(Buf, "", False, True)
                        End If
                    Else

                        ' Without the linked server, BLQ and any table whose name starts with
                        ' COP_ORICOP are skipped, and only tables for which Clv holds a DataTable
                        ' are copied.
                        Dim Contador As Long = 0
                        If Rw_Tab.Item("NAME") = "BLQ" Or Mid(Rw_Tab.Item("NAME"), 1, 10) = "COP_ORICOP" Then

                        Else
                            If Not Clv.Tables.IndexOf(Rw_Tab("NAME")) = -1 Then

                                ' The whole origin table is loaded into memory over a direct
                                ' connection built from Servidor_Origen, qualified by its
                                ' catalogue.
                                Dim Ds_Ori As DataSet = Sel("SELECT * FROM " & Catalogo & ".dbo." & Rw_Tab.Item("NAME"), "", Genera_Cnn(Servidor_Origen))

                                If Ds_Ori.Tables.Count = 0 Then
                                    MsgBox("Tabla " & Rw_Tab.Item("NAME") & " no encontrada en " & Dns)
                                Else
                                    ' Local rows are deleted only after the origin read returned a
                                    ' table, so a missing origin table leaves local data
                                    ' untouched.
                                    Sql("DELETE FROM " & Rw_Tab.Item("NAME"), "", False, True)

                                    For Each Grabar In Ds_Ori.Tables(0).Rows

                                        ' Each origin row goes through Copy_Row with the table
                                        ' name as both arguments and is saved with Graba using
                                        ' mode "A".
                                        Dim Grabar_Nuevo As DataRow = Copy_Row(Grabar, Rw_Tab.Item("NAME"), Rw_Tab.Item("NAME"))

                                        Graba(Rw_Tab.Item("NAME"), Grabar_Nuevo, "A")

                                        Contador = Contador + 1

                                        ' Progress reads rows done over total, e.g. "5/120" after
                                        ' the fifth of 120 rows.
                                        Forms.Item(IdPanta).Panta.Msg1.Text = "Cargando..." & Rw_Tab.Item("NAME") & " " & Datos_Catalogo_Usuario() & " en " & Glo_Dns & " " & Contador & "/" & Ds_Ori.Tables(0).Rows.Count

                                        Application.DoEvents()

                                        Cursor.Current = Cursors.WaitCursor

                                    Next

                                End If
                            End If
                        End If
                    End If

                End If

            Next

            ' The linked server is dropped only on the sa path that created it; Reduce_Log_Mdf and
            ' Comprobacion then run on every path.
            If Glo_SqlUser = "sa" Then
                Sql("IF EXISTS (SELECT * FROM MASTER..SYSSERVERS WHERE SRVNAME = '" & Replace(Dns, "'", "''") & "') BEGIN EXEC sp_dropserver '" & Replace(Dns, "'", "''") & "', 'droplogins' END")
            End If
            Version7.Reduce_Log_Mdf(True)
            Version7.Comprobacion("S", "N", "S", "N", "N")

        End If

    End Sub

End Module
