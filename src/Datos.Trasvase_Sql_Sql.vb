' Copies the data of a SQL Server source database into the current company database, one user
' table at a time, clearing each destination table first. Trasvase_Sql_Sql collects the source
' server, database, user and password through input boxes and registers the source as a linked
' server. It then calls Triggers and Restricciones with False and builds an INSERT ... SELECT for
' each table over the columns both sides share. A table list, an exclusion list and an optional
' from-date narrow what is copied. Afterwards the linked server is dropped, two PAR entries are
' cleared, the log is reduced and Comprobacion runs.
Partial Module Datos

    ''' <summary>
    ''' IdPanta indexes Forms to choose the screen whose label shows which table is loading.
    ''' </summary>
    Sub Trasvase_Sql_Sql(ByVal IdPanta As Short)
        Dim Ds As DataSet
        Dim Dsd As DataSet
        Dim Ds_Tab As DataSet
        Dim Dsp As DataSet = Nothing
        Dim dr As DataRow
        Dim Des As String
        Dim Des_Cnn As String
        Dim Usu As String
        Dim Srv As String
        Dim Bda As String
        Dim Cnn As String
        Dim Fic As String
        Dim Res As String
        Dim x As Short
        Dim Ins_Tip As String
        Dim Fec As String
        Dim drv As DataRow()
        Dim Fecha_Desde As String = Nothing
        Dim Valores As String()
        Dim Condicion As String
        Dim Des_Eor As String
        Dim Des_Fic_Cab As String
        Dim Des_Cdc_Cdp As String
        Dim tope As Integer = 0

        Dim Dat_Ori As String
        Dim Aux_Sql As String
        Dim Ant_Depura_Fic As Boolean
        Dim Ant_Depura_Men As Boolean
        Dim Z1 As Double
        Dim Z2 As Double

        ' The copy relies on linked-server T-SQL, so it stops at once when the current company is
        ' not on SQL Server.
        If SqlServer = False Then
            MsgBox("Debe estar en una empresa de SqlServer nueva")
            Exit Sub
        End If

        If MsgBoxResult.Yes <> MsgBox("¿Aviso se borrarán los datos de " & Glo_Dns & "-" & Glo_Catalogo &
                                      " ¿Desea continuar?", MsgBoxStyle.YesNo + MsgBoxStyle.DefaultButton2) Then
            Exit Sub
        End If

        Cnn = ""
        Usu = "sa"
        Srv = "nombrepc\sqlexpress"
        If InStr(UCase(ConexionSQL.ConnectionString), "OURCE=DEVSQL.EXAMPLE\SQL2019,1488") > 0 Or
           InStr(UCase(ConexionSQL.ConnectionString), "OURCE=DEVSQL.EXAMPLE\SQL2019,1488") > 0 Or
           Glo_DesarrolloBraletro Then
            Srv = "SERVIDORHP\SQLEXPRESS2012,1433"
        End If
        Des = InputBox("Servidor (ORIGEN DE DATOS):", , Srv)
        ' A "|"-separated connection string can be pasted into the server box. Its fields 2 to 5
        ' then supply the server, database, user and password, replacing the defaults offered in
        ' the later prompts.
        If InStr(Des, "|") > 0 Then
            Cnn = Des
            Des = Get_Campos((Cnn))(2)
            Usu = Get_Campos((Cnn))(4)
        End If
        Bda = "xxxxx"
        If InStr(UCase(ConexionSQL.ConnectionString), "OURCE=DEVSQL.EXAMPLE\SQL2019,1488") > 0 Or
             InStr(UCase(ConexionSQL.ConnectionString), "OURCE=DEVSQL.EXAMPLE\SQL2019,1488") > 0 Or
             Glo_DesarrolloBraletro Then
            Bda = Glo_Catalogo
        End If
        If Cnn <> "" Then
            Bda = Get_Campos((Cnn))(3)
        End If
        Bda = InputBox("Base de Datos (ORIGEN DE DATOS):", , Bda)
        Res = "<password>"
        If InStr(UCase(ConexionSQL.ConnectionString), "OURCE=DEVSQL.EXAMPLE\SQL2019,1488") > 0 Or
             InStr(UCase(ConexionSQL.ConnectionString), "OURCE=DEVSQL.EXAMPLE\SQL2019,1488") > 0 Or
             Glo_DesarrolloBraletro Then
            Res = "<dev-password>"
        End If
        If Cnn <> "" Then
            Res = Get_Campos((Cnn))(5)
        End If

        Res = InputBox("Password (ORIGEN DE DATOS):", , Res)
        ' A password beginning with "##" is not used literally but resolved through
        ' Des_Catalogo_Usuario_Password with the source database name.
        If Mid(Res, 1, 2) = "##" Then Res = Des_Catalogo_Usuario_Password(Bda, Res)

        If Glo_Desarrollo = True Or Glo_DesarrolloBraletro Then
            Fic = InputBox("Indique la tabla inicial o tablas separadas por comas (por si se interrumpió una conexión anterior). " &
                           "Pulse intro para cargar todas las tablas. Para cargar una sola tabla p.e. FPA teclee FPA,FPA" & vbNewLine & vbNewLine &
                           "MINIMO (parámetros, cfgpre, etc)" & vbNewLine &
                           "RECEXIFECI (Desde última fecha stock)" & vbNewLine &
                           "FECHA (Indique una fecha)")
        Else
            Fic = InputBox("Indique la tabla inicial o tablas separadas por comas (por si se interrumpió una conexión anterior). " &
                           "Pulse intro para cargar todas las tablas. Para cargar una sola tabla p.e. FPA teclee FPA,FPA")
        End If

        ' A date typed into the table prompt becomes the cutoff for a partial copy and leaves the
        ' table list empty, meaning all tables.
        If IsDate(Fic) Then
            Fecha_Desde = Fic
            Fic = ""
        End If

        ' The shortcut words expand to a fixed list of ten configuration tables, which is shown
        ' again so it can be edited.
        If Fic = "MINIMO" Or Fic = "MIN" Or Fic = "RAPIDO" Then
            Fic = "ACU,ALM,CFGPRE,CFGTAR,CFGTRI,CFGSQL,CFGTRA,PAR,OPE,USU"
            Fic = InputBox("Indique la tabla inicial o tablas separadas por comas (por si se interrumpió una conexión anterior). " &
                           "Pulse intro para cargar todas las tablas. Para cargar una sola tabla p.e. FPA teclee FPA,FPA",
                           , Fic)
        End If

        ' RECEXIFECI takes the cutoff from the source database's PAR row with that code. If the
        ' value is not a date, Fecha_Desde stays Nothing and the copy is a full one.
        If Fic = "RECEXIFECI" Then
            Fic = ""
            Ds = Sel("SELECT VALPAR FROM " & Bda & "..PAR WHERE CODPAR = 'RECEXIFECI'", "", Genera_Cnn(Cnn, ""), False, False, "", "", False)
            If Ds.Tables(0).Rows.Count > 0 Then
                If IsDate(Ds.Tables(0).Rows(0)("VALPAR")) Then
                    Fecha_Desde = CStr(Ds.Tables(0).Rows(0)("VALPAR"))
                End If
            End If
        End If

        ' Any cutoff re-asks for the tables and shows two warnings. Declining the second ends the
        ' routine before anything is changed.
        If Fecha_Desde IsNot Nothing Then
            Fic = InputBox("Indique la tabla inicial o tablas separadas por comas (por si se interrumpió una conexión anterior). " &
                           "Pulse intro para cargar todas las tablas. Para cargar una sola tabla p.e. FPA teclee FPA,FPA", , Fic)

            MsgBox("AVISO: Sólo se trasvasan datos desde " & Fecha_Desde)
            If MsgBoxResult.Yes <> MsgBox("¿AVISO TRASVASE PARCIAL SÓLO DATOS DESDE " & Fecha_Desde &
                                          " ¿Desea continuar?", MsgBoxStyle.Critical + MsgBoxStyle.YesNo + MsgBoxStyle.DefaultButton2) Then
                Exit Sub
            End If
        End If

        Condicion = InputBox("Indique TABLAS a EXCLUIR separadas por comas")
        ' Wrapping the list in commas lets the exclusion test match whole names. "ART,FPA" becomes
        ' ",ART,FPA,", so searching for ",FPA," cannot hit a table such as FPAX.
        If Condicion <> "" Then Condicion = "," & Condicion & ","
        If MsgBoxResult.Yes = MsgBox("ÚLTIMO AVISO **** Se BORRARÁN los datos de " & vbNewLine & vbNewLine & Glo_Dns & "-" & Glo_Catalogo &
                                     " ¿DESEA CONTINUAR?", MsgBoxStyle.YesNo + MsgBoxStyle.DefaultButton2) Then

            ' Applies when the first three characters of Glo_EmpDir match the source database and
            ' Glo_EmpDir ends in "000", e.g. "ABC000" with source "ABC001". Dsp then lists each
            ' user table that has a one-character column named TIP plus the table name.
            If Mid(Glo_EmpDir, 1, 3) = Mid(Bda, 1, 3) And Mid(Glo_EmpDir, Len(Glo_EmpDir) - 2, 3) = "000" Then
                MsgBox("TRASVASE ESPECIAL " & Bda & " ---> " & Glo_EmpDir)

                Dsp = Sel("SELECT SYSOBJECTS.NAME AS FIC, SYSCOLUMNS.NAME AS CAMPO " &
                          "FROM SYSOBJECTS INNER JOIN SYSCOLUMNS ON SYSOBJECTS.[ID] = SYSCOLUMNS.[ID] " &
                          "WHERE SYSOBJECTS.[TYPE] = 'U' AND SYSCOLUMNS.NAME LIKE '%TIP%' AND LENGTH = 1 " &
                          "AND SYSCOLUMNS.NAME = 'TIP'+SYSOBJECTS.NAME " &
                          "ORDER BY SYSOBJECTS.NAME, SYSCOLUMNS.NAME", "", "", False, False, "", "", False)

            End If

            ' Nothing is copied unless the typed key matches. Any other answer ends the routine
            ' without a message.
            If InputBox("INDIQUE CLAVE", "CARGAR DATOS EN " & Glo_Dns) = "EVALC" Then
                ' Depura_Fic and Depura_Men are saved, switched off while the linked server is
                ' dropped and re-created, and restored right after.
                Ant_Depura_Fic = Depura_Fic
                Ant_Depura_Men = Depura_Men
                Depura_Fic = False
                Depura_Men = False
                Z1 = Hora()

                ' Only for the remote host are the linked-server statements sent through a
                ' connection built from the source details. Otherwise Des_Cnn is empty and is
                ' passed to Sql as is.
                If InStr(Des, "203.0.113.10") > 0 Or InStr(UCase(Des), UCase("remotesql3")) > 0 Then
                    Des_Cnn = Genera_Cnn("SQLSERVER|remotesql3.example\sql2019,1484|" & Bda & "|" & Usu & "|" & Res, "")
                Else
                    Des_Cnn = ""
                End If

                ' An existing linked server with the same name is dropped together with its
                ' logins, so the following sp_addlinkedserver does not meet a duplicate name.
                ' Quotes in the name are doubled.
                Sql("IF EXISTS (SELECT * FROM MASTER..SYSSERVERS WHERE SRVNAME = '" & Replace(Des, "'", "''") & "') BEGIN EXEC sp_dropserver '" & Replace(Des, "'", "''") & "', 'droplogins' END", Des_Cnn, False, True)
                Sql("EXEC sp_addlinkedserver '" & Replace(Des, "'", "''") & "', 'SQL Server'", Des_Cnn, False, True)
                ' With useself false and a NULL local login, every local login is mapped to the
                ' remote user and password that were typed.
                Sql("EXEC sp_addlinkedsrvlogin '" & Replace(Des, "'", "''") & "', false, NULL, '" & Replace(Usu, "'", "''") & "', '" & Replace(Res, "'", "''") & "'", Des_Cnn, False, True)

                Depura_Fic = Ant_Depura_Fic
                Depura_Men = Ant_Depura_Men

                ' Called with False before any destination table is emptied.
                Triggers(False, "")

                Restricciones(False, False, "")

                ' Builds the table filter. Empty means all tables. A comma list becomes an IN
                ' list, e.g. "FPA,FPA" gives IN ('FPA','FPA'). A single name means that table and
                ' all tables after it alphabetically, to resume an interrupted run.
                If Fic = "" Then
                    Dat_Ori = ""
                Else
                    If InStr(Fic, ",") > 0 Then
                        Valores = Get_Campos_Coma(Fic)
                        Fic = ""
                        For x = 1 To UBound(Valores)
                            Fic = Fic & "'" & Replace(Valores(x), "'", "''") & "',"
                        Next
                        ' Drops the trailing comma left by the loop.
                        Fic = Mid(Fic, 1, Len(Fic) - 1)
                        Dat_Ori = " AND UPPER(NAME) IN (" & Fic & ")"
                    Else
                        Dat_Ori = " AND UPPER(NAME) >= '" & Replace(Fic, "'", "''") & "'"
                    End If
                End If
                ' Destination user tables in name order, minus three fixed names. The ordering is
                ' what makes the single-name resume filter continue from the right place.
                Ds_Tab = Sel("SELECT NAME FROM SYSOBJECTS WHERE XTYPE = 'U' AND (NAME NOT IN('COP_ORICOP','dtproperties','VERSION')) " & Dat_Ori & " ORDER BY NAME ", False, "", False, False, "", "", False)
                For Each dr In Ds_Tab.Tables(0).Rows
                    Fec = ""
                    ' Excluded tables fall into the empty branch and are skipped.
                    If InStr(Condicion, "," & dr("NAME") & ",") > 0 Then
                    Else
                        If Version11(Forms(IdPanta).Panta.EstFrm) Then
                            Forms(IdPanta).Panta.LblMenBraletro1.Text = "Cargando..." & dr("NAME") & " " & Datos_Catalogo_Usuario() & " en " & Glo_Dns
                        Else
                            Forms(IdPanta).Panta.Msg1.Text = "Cargando..." & dr("NAME") & " " & Datos_Catalogo_Usuario() & " en " & Glo_Dns
                        End If

                        ' DoEvents lets the progress label repaint inside this long loop.
                        Application.DoEvents()
                        Cursor.Current = Cursors.WaitCursor
                        ' WHERE 1=0 returns only the source table's columns through the four-part
                        ' linked name. When no table comes back, the table is reported and skipped
                        ' before its destination rows are deleted.
                        Ds = Sel("SELECT * FROM [" & Des & "]." & Bda & ".dbo." & dr("NAME") & " WHERE 1=0", "", Des_Cnn, False, False, "", "", False)
                        If Ds.Tables.Count = 0 Then
                            MsgBox("Tabla " & dr("NAME") & " no encontrada en " & Des)
                            Continue For
                        Else
                            Dsd = Sel("SELECT * FROM " & dr("NAME") & " WHERE 1=0", "", "", False, False, "", "", False)

                            Aux_Sql = "INSERT INTO " & dr("NAME") & " "
                            Ins_Tip = ""

                            ' Only destination columns that also exist in the source are listed,
                            ' so extra columns on either side are ignored. IMAART of ART is left
                            ' out under the development and company test.
                            For x = 0 To Dsd.Tables(0).Columns.Count - 1
                                If Ds.Tables(0).Columns.IndexOf((Dsd.Tables(0).Columns(x).ColumnName)) <> -1 Then
                                    If Not (Glo_Desarrollo And (Empresa("NORBEFEN") Or Empresa("GARDEBEX")) And dr("NAME") = "ART" And UCase(Dsd.Tables(0).Columns(x).ColumnName) = "IMAART") Then
                                        Ins_Tip = Ins_Tip & Dsd.Tables(0).Columns(x).ColumnName & ","
                                    End If
                                End If
                            Next

                            ' The destination table is emptied in full, even when the copy below
                            ' is limited by date.
                            Sql("DELETE FROM " & dr("NAME"), "", False, True)

                            Ins_Tip = Mid(Ins_Tip, 1, Len(Ins_Tip) - 1)

                            ' In the special transfer, rows are copied only where the table's TIP
                            ' column is '0'. The listed column names are kept unfiltered.
                            If Not Dsp Is Nothing Then
                                drv = Dsp.Tables(0).Select("FIC='" & dr("NAME") & "'")
                                If UBound(drv) <> -1 Then
                                    If UCase(drv(0)("CAMPO")) <> "TIPDEFCLI" And UCase(drv(0)("CAMPO")) <> "TIPORIALM" And UCase(drv(0)("CAMPO")) <> "TIPCES" And
                                        UCase(drv(0)("CAMPO")) <> "TIPICLI" And UCase(drv(0)("CAMPO")) <> "TIPIPRO" And UCase(drv(0)("CAMPO")) <> "TIPCRCCLA" And
                                        UCase(drv(0)("CAMPO")) <> "TIP1CFP" Then
                                        Fec = " WHERE " & drv(0)("CAMPO") & " = '0' "
                                    End If
                                End If
                            End If

                            ' The date cutoff replaces any TIP filter, except for the listed
                            ' tables, which keep it or are copied whole. A table with its own FEC
                            ' column is filtered directly. A table with a CDC or CDP column is
                            ' filtered through its header table.
                            If Not Fecha_Desde Is Nothing And
                                dr("NAME") <> "PAG" And dr("NAME") <> "CPR" And dr("NAME") <> "COB" And dr("NAME") <> "CAR" And dr("NAME") <> "DOP" And
                                dr("NAME") <> "DPCL" And dr("NAME") <> "DTC" And dr("NAME") <> "DTP" And dr("NAME") <> "RE1" And dr("NAME") <> "OPE" And
                                dr("NAME") <> "INM" And dr("NAME") <> "HVEI" And dr("NAME") <> "IMA" And dr("NAME") <> "BCO" And dr("NAME") <> "ARA" Then
                                If Ds.Tables(0).Columns.IndexOf("FEC" & dr("NAME")) <> -1 Then
                                    ' For a table ABC with a FECABC column this gives " WHERE
                                    ' FECABC >= '<date>'". The date goes in as ISO 8601 text, so SQL
                                    ' Server reads it the same under any session date format.
                                    Fec = " WHERE FEC" & dr("NAME") & " >= '" & Format(CDate(Fecha_Desde), "yyyy-MM-dd'T'HH:mm:ss") & "'"
                                    ' CLN also keeps rows with a non-empty SRECLN or a non-zero
                                    ' NETCLN, whatever their date. PRM does the same below with
                                    ' its columns.
                                    If dr("NAME") = "CLN" Then Fec = Fec & " OR ISNULL(SRECLN,'') <> '' OR ISNULL(NETCLN,0) <> 0 "
                                    If dr("NAME") = "PRM" Then Fec = Fec & " OR ISNULL(SREPRM,'') <> '' OR ISNULL(NETPRM,0) <> 0 "
                                Else
                                    ' For a table XYZ this gives " WHERE <prefix>XYZ IN (SELECT
                                    ' NUMH FROM H WHERE FECH >= '<date>')". The prefix comes from
                                    ' Set_Cdc_Cdp and H is the header from Set_Fic_Cab. H is
                                    ' unqualified, so the subquery resolves in the destination
                                    ' database.
                                    If Ds.Tables(0).Columns.IndexOf("CDC" & dr("NAME")) <> -1 Or Ds.Tables(0).Columns.IndexOf("CDP" & dr("NAME")) <> -1 Then
                                        Des_Eor = Set_Eor(dr("NAME"))
                                        Des_Fic_Cab = Set_Fic_Cab(dr("NAME"), Des_Eor)
                                        Des_Cdc_Cdp = Set_Cdc_Cdp(Des_Eor)
                                        Fec = " WHERE " & Des_Cdc_Cdp & dr("NAME") & " IN (SELECT NUM" & Des_Fic_Cab & " FROM " & Des_Fic_Cab & " WHERE FEC" & Des_Fic_Cab & " >= '" & Format(CDate(Fecha_Desde), "yyyy-MM-dd'T'HH:mm:ss") & "') "

                                    End If

                                End If

                            End If

                            ' Produces, e.g., "INSERT INTO FPA (A,B) SELECT A,B FROM
                            ' [server].db.dbo.FPA" plus any WHERE built above.
                            Aux_Sql = Aux_Sql & "(" & Ins_Tip & ") SELECT " & Ins_Tip & " FROM [" & Des & "]." & Bda & ".dbo." & dr("NAME") & Fec
                            If dr("NAME") = "XXX" And tope <> 0 Then
                                Aux_Sql = Replace(Aux_Sql, "SELECT ", "SELECT TOP " & tope)
                                Aux_Sql = Aux_Sql & " ORDER BY XXXXX DESC"
                            End If
                            Sql(Aux_Sql, "", False, True)
                        End If
                    End If

                Next


                ' The linked server is removed once every table has been processed.
                Sql("IF EXISTS (SELECT * FROM MASTER..SYSSERVERS WHERE SRVNAME = '" & Replace(Des, "'", "''") & "') BEGIN EXEC sp_dropserver '" & Replace(Des, "'", "''") & "', 'droplogins' END",
                    Des_Cnn, False, True)

                ' Clears the two PAR entries in the destination after the reload.
                Sql("UPDATE PAR SET VALPAR = '' WHERE CODPAR = 'BRALETRO-COP2' OR CODPAR = 'BRALETRO-COP3'", "", False, True)
                Reduce_Log_Mdf(True)

                Comprobacion("S", "N", "S", "N", "N", "", 0)

                Z2 = Hora()
                ' The start and end readings of Hora are formatted with "00.00", and the decimal
                ' comma is shown as a colon.
                MsgBox("Trasvase de datos finalizado (" & Replace(formato(Z1, "00.00", 0), ",", ":") & " a " & Replace(formato(Z2, "00.00", 0), ",", ":") & ") en " & Glo_Dns & " " & Datos_Catalogo_Usuario())
            End If
        End If


    End Sub


End Module
