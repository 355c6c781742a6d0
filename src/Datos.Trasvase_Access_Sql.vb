' Copies a company's data from Access into SQL Server, in two directions of setup.
' Trasvase_Access_Sql runs inside a SQL Server company and pulls from a chosen .MDB file. It
' attaches that file as the linked server SOFYSMDB, empties each SQL user table and fills it with
' one server-side INSERT...SELECT over the columns both sides share. Trasvase_Access_Sql2 runs
' inside an Access company and pushes row by row through Graba to a destination built by
' Genera_Cnn. Both routines read the global SqlServer flag, and both end with the same fix-up
' updates on DFC, DFP, DAC, DAP and PAR.
Option Strict Off
Option Explicit On

Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System
Imports System.Security.Cryptography
Imports System.Text.Encoding
Imports System.Net.Mail
Imports CrystalDecisions
Imports System.Drawing.Printing
Imports System.Math
Partial Module Datos

    '***********************
    ' TRASVASE DE DATOS ACCESS A SQL
    '***********************

    Public Sub Trasvase_Access_Sql(ByVal IdPanta As Short)
        Dim Mdf_Acce As String
        Dim Field As Short
        ' Guard: the routine works only when the global SqlServer flag is set. The unqualified
        ' statements below write to the current company.
        If SqlServer = False Then
            MsgBox("Debe estar en una empresa de SqlServer nueva", MsgBoxStyle.OkOnly)
            Exit Sub
        End If
        ' This message is only a warning and cannot cancel anything. Meeting these conditions is
        ' left to the user.
        MsgBox("AVISO: El archivo debe estar ubicado en el disco duro del servidor SqlServer" & Chr(13) & "La empresa de Access debe estar convertida a la versión 7" & Chr(13) & "Debe haber hecho una comprobación de base de datos en la empresa Access" & Chr(13) & "No debe haber ningún usuario utilizando la aplicación.", MsgBoxStyle.OkOnly)
        ' DefaultButton2 makes No the default, so pressing Enter cancels. Two separate Yes
        ' confirmations are needed before anything is deleted.
        If MsgBoxResult.Yes = MsgBox("¿Aviso se borrarán los datos de " & Glo_Dns & "-" & Glo_Catalogo & " ¿Desea continuar?", MsgBoxStyle.YesNo + MsgBoxStyle.DefaultButton2) Then
            ' Any other answer, including Cancel, ends the routine with no message.
            If InputBox("CLAVE", "CLAVE") = "EVALCSQL" Then
                Mdf_Acce = Buscar_Fic("Bases de datos", "*.MDB", AppDrive & "\", "")
                If Existe_fic(Mdf_Acce, True) = True Then
                    If MsgBoxResult.Yes = MsgBox("¿ESTÁ SEGURO QUE DESEA BORRAR TODOS LOS DATOS DE " & Glo_Dns & "-" & Glo_Catalogo & " ¿Desea continuar?", MsgBoxStyle.YesNo + MsgBoxStyle.DefaultButton2) Then
                        ' Drops any leftover SOFYSMDB registration first, so sp_addlinkedserver
                        ' does not fail on a duplicate name. The login mapping must be removed
                        ' before the server itself.
                        Sql("IF EXISTS (SELECT * FROM MASTER..SYSSERVERS WHERE SRVNAME = 'SOFYSMDB') BEGIN EXEC sp_droplinkedsrvlogin 'SOFYSMDB', 'sa' EXEC sp_dropserver 'SOFYSMDB' END", "", False, True)
                        ' Single quotes in the path are doubled so it stays one T-SQL literal; for
                        ' example, C:\O'Neil\E.MDB becomes C:\O''Neil\E.MDB.
                        Sql("EXEC sp_addlinkedserver 'SOFYSMDB', 'OLE DB Provider for Jet', 'Microsoft.Jet.OLEDB.12.0', '" & Replace(Mdf_Acce, "'", "''") & "'", "", False, True)
                        ' Maps the sa login to the Access user Admin with a NULL password, so
                        ' four-part SOFYSMDB... queries can open the file.
                        Sql("EXEC sp_addlinkedsrvlogin 'SOFYSMDB', false, 'sa', 'Admin', NULL", "", False, True)
                        ' Triggers and Restricciones are both called with False before any table
                        ' is emptied or loaded. Comprobacion runs only at the very end.
                        Triggers(False, "")
                        Restricciones(False, False, "")
                        Dim borrar_tabla As Boolean
                        ' Nothing here sets this to False, so every copied table is emptied before
                        ' its insert.
                        borrar_tabla = True
                        ' Makes sure COP_ORICOP exists with its two rows. It is excluded from the
                        ' table list below, so its contents are never deleted.
                        Sql("IF NOT EXISTS ( SELECT NAME FROM SYSOBJECTS WHERE XTYPE = 'U' AND NAME = 'COP_ORICOP') BEGIN CREATE TABLE COP_ORICOP (COD SMALLINT, DES CHAR(20)) INSERT INTO COP_ORICOP VALUES (1, 'ORIGINAL') INSERT INTO COP_ORICOP VALUES (2, 'COPIA') END ", "", False, True)
                        ' The table list comes from the SQL side. An Access table with no SQL
                        ' table of the same name is never read.
                        Dim Ds1 As Data.DataSet = Sel("SELECT NAME FROM SYSOBJECTS WHERE XTYPE = 'U' AND NAME <> 'COP_ORICOP' AND NAME <> 'VERSION'  ORDER BY NAME ", False, "", False, False, "", "", False)
                        For Each Reg1 As DataRow In Ds1.Tables(0).Rows
                            Dim Trasva As Boolean
                            Trasva = True
                            Select Case UCase(Reg1.Item("NAME"))
                                Case "DTPROPERTIES"
                                    Trasva = False
                            End Select
                            If Trasva = True Then
                                ' DoEvents lets the status text repaint during the long per-table
                                ' work.
                                Forms(IdPanta).Panta.Msg1.Text = "Cargando..." & Reg1.Item("NAME") & " " & Datos_Catalogo_Usuario() & " en " & Glo_Dns
                                Application.DoEvents()
                                Cursor.Current = Windows.Forms.Cursors.WaitCursor
                                ' WHERE 1=0 returns only the column schema of the Access table,
                                ' read through the linked server.
                                Dim Ds2 As Data.DataSet = Sel("SELECT * FROM SOFYSMDB..." & Reg1.Item("NAME") & " WHERE 1=0", "", "", False, False, "", "", False)
                                If Ds2.Tables.Count > 0 Then
                                    For Field = 0 To Ds2.Tables(0).Columns.Count - 1
                                        ' Date columns are cleaned in the Access file itself
                                        ' through Genera_Cnn(Mdf_Acce), so the source .MDB is
                                        ' modified. A bare #0:00:00# value becomes NULL.
                                        If Ds2.Tables(0).Columns(Field).DataType.ToString = "System.DateTime" Then
                                            Sql("UPDATE " & Reg1.Item("NAME") & " SET " & Ds2.Tables(0).Columns(Field).ColumnName & " = NULL WHERE " & Ds2.Tables(0).Columns(Field).ColumnName & " = #0:00:00#", Genera_Cnn(Mdf_Acce, ""), False, True)
                                            '--- Miramos si tenemos año fuera del rango entero
                                            If Valor(Sel("SELECT COUNT(*) FROM " & Reg1.Item("NAME") & " WHERE YEAR(" & Ds2.Tables(0).Columns(Field).ColumnName & ") > 2050 AND MONTH(" & Ds2.Tables(0).Columns(Field).ColumnName & ") > 1", "", Genera_Cnn(Mdf_Acce, ""), False, False, "", "", False).Tables(0).Rows(0)(0)) > 0 Then
                                                MsgBox("AVISO: Valores de año incorrectos en " & Ds2.Tables(0).Columns(Field).ColumnName)
                                            End If
                                            ' Also a warning only. Rows with years before 1900 are
                                            ' still sent to the INSERT below.
                                            If Valor(Sel("SELECT COUNT(*) FROM " & Reg1.Item("NAME") & " WHERE YEAR(" & Ds2.Tables(0).Columns(Field).ColumnName & ") < 1900", "", Genera_Cnn(Mdf_Acce, ""), False, False, "", "", False).Tables(0).Rows(0)(0)) > 0 Then
                                                MsgBox("AVISO: Valores de año incorrectos en " & Ds2.Tables(0).Columns(Field).ColumnName)
                                            End If
                                        End If
                                    Next
                                    ' Destination schema, also fetched empty, used to compare and
                                    ' build the column list.
                                    Dim Ds3 As Data.DataSet = Sel("SELECT * FROM " & Reg1.Item("NAME") & " WHERE 1=0", "", "", False, False, "", "", False)
                                    ' The comparison runs only when the column counts differ.
                                    ' Equal counts with different names are not reported here.
                                    If Ds2.Tables(0).Columns.Count <> Ds3.Tables(0).Columns.Count Then
                                        Dim DevDif As String = ""
                                        For Field = 0 To Ds2.Tables(0).Columns.Count - 1
                                            ' InStr does a substring test, so a column named AGE
                                            ' would also be hidden because it appears inside
                                            ' LT1AGE. Only Access columns missing from SQL are
                                            ' listed.
                                            If Ds3.Tables(0).Columns.IndexOf(Ds2.Tables(0).Columns(Field).ColumnName) = -1 And InStr("LT1AGE,LT2AGE,LT3AGE,LT4AGE,LT5AGE,AR1ARA,ACEART,VA2BCO,VA1BCO,CL2CLF,XXXX,CL2CLN,NUM1DES,NUM2DES,NUM3DES,DPOMAE,HPOMAE,DPPMAE,HPPMAE,DAOMAE,HAOMAE,DAPMAE,HAPMAE,DUOMAE,HUOMAE,DUPMAE,HUPMAE,HJOMAE,HJPMAE,SUOMAE,SUPMAE,PR2PRF,PR2PRM,VA1RAP,IMPUSU,ELEUSU,TICUSU,RECUSU,FPAUSU,ARTUSU,FAMUSU,AGEUSU,CLIUSU,DIEUSU,PROUSU,DIPUSU,DOCCLIUSU,TIPCLIUSU,NUMCLIUSU,NRCCLIUSU,DOCPROUSU,TIPPROUSU,NUMPROUSU,NRCPROUSU,VA1USU,CFGLISUSU,VA1Z03,VA2Z03,VA3Z03,VA1Z09,VA2Z09,VA3Z09", UCase(Ds2.Tables(0).Columns(Field).ColumnName)) = 0 Then
                                                DevDif = DevDif & Ds2.Tables(0).Columns(Field).ColumnName & ","
                                            End If
                                        Next
                                        ' Drops the trailing comma. For example, "A,B," becomes
                                        ' "A,B".
                                        If Len(DevDif) > 1 Then
                                            DevDif = Mid(DevDif, 1, Len(DevDif) - 1)
                                            MsgBox("AVISO IMPORTANTE: La tabla " & Reg1.Item("NAME") & " NO tiene los mismos campos en Access que en Sql." & vbCrLf & vbCrLf & "       ***** NO SE TRASVASARÁN TODOS LOS DATOS *****" & vbCrLf & vbCrLf & "Campos origen que no se trasvasarán:" & DevDif, MsgBoxStyle.Critical)
                                        End If
                                    End If
                                    Dim Sentencia As String = "INSERT INTO " & Reg1.Item("NAME") & " "
                                    Dim cam_destino As String
                                    cam_destino = ""
                                    ' Columns are taken in destination order and kept only if the
                                    ' Access table has them too. SQL-only columns are left to
                                    ' their defaults.
                                    For Field = 0 To Ds3.Tables(0).Columns.Count - 1
                                        If Ds2.Tables(0).Columns.IndexOf(Ds3.Tables(0).Columns(Field).ColumnName) <> -1 Then
                                            ' Same substring match against the exclusion list. The
                                            ' trailing comma in the list does not stop
                                            ' partial-name matches.
                                            If InStr("UFCART,UFVART,FEICLA,FEFCLA,CARDOMCLI,CARCLI,CYCDECLI,IMPFACCLI,KMDCLI,REFECDAC,CODIMADRC,CARDOMPRO,", UCase(Ds3.Tables(0).Columns(Field).ColumnName)) = 0 Then
                                                cam_destino = cam_destino & Ds3.Tables(0).Columns(Field).ColumnName & ","
                                            End If
                                        End If
                                    Next
                                    ' The delete runs even when the column list ends up empty, so
                                    ' such a table is left empty.
                                    If borrar_tabla Then
                                        '--- Borramos la tabla a trasvasar
                                        Sql("DELETE FROM " & Reg1.Item("NAME"), "", False, True)
                                    End If
                                    ' Requires at least four characters. A single column "AB,"
                                    ' (length 3) is skipped, while "ABC," passes.
                                    If Len(cam_destino) > 3 Then
                                        cam_destino = Mid(cam_destino, 1, Len(cam_destino) - 1)
                                        ' The same list is used on both sides, so values are
                                        ' matched by column name, and the copy runs entirely on
                                        ' the server.
                                        Sentencia = Sentencia & "(" & cam_destino & ") SELECT " & cam_destino & " FROM SOFYSMDB..." & Reg1.Item("NAME")
                                        Sql(Sentencia, "", False, True)
                                    End If
                                End If
                            End If
                        Next
                        ' Removes the linked server after the loop so the .MDB is no longer
                        ' attached.
                        Sql("IF EXISTS (SELECT * FROM MASTER..SYSSERVERS WHERE SRVNAME = 'SOFYSMDB') BEGIN EXEC sp_droplinkedsrvlogin 'SOFYSMDB', 'sa' EXEC sp_dropserver 'SOFYSMDB' END", "", False, True)

                        ' Detail lines take 'ALB' from their header when their own value is NULL,
                        ' blank or '0'. The join is on document, type and number.
                        Sql("UPDATE DFC SET VDLDFC = 'ALB' FROM DFC INNER JOIN CFC ON DOCCFC = DOCDFC AND TIPCFC = TIPDFC AND NUMCFC = CDCDFC WHERE VD0CFC = 'ALB' AND (ISNULL(VDLDFC,'') = '' OR VDLDFC = '0')", "", False, True)
                        Sql("UPDATE DFP SET VDLDFP = 'ALB' FROM DFP INNER JOIN CFP ON DOCCFP = DOCDFP AND TIPCFP = TIPDFP AND NUMCFP = CDPDFP WHERE VD0CFP = 'ALB' AND (ISNULL(VDLDFP,'') = '' OR VDLDFP = '0')", "", False, True)

                        ' Any DAC/DAP value starting with ALB is blanked. 'ALBxyz' becomes ''.
                        Sql("UPDATE DAC SET VDLDAC = '' WHERE SUBSTRING(VDLDAC,1,3) = 'ALB'", "", False, True)
                        Sql("UPDATE DAP SET VDLDAP = '' WHERE SUBSTRING(VDLDAP,1,3) = 'ALB'", "", False, True)

                        ' Fixed parameter values written after the load, replacing whatever came
                        ' from Access.
                        Sql("UPDATE PAR SET VALPAR = '5' WHERE CODPAR = 'COP1'", "", False, True)
                        Sql("UPDATE PAR SET VALPAR = ' ' WHERE CODPAR = 'BRALETRO-COP3'", "", False, True)
                        ' Reduce_Log_Mdf runs after the bulk deletes and inserts, and before
                        ' Comprobacion.
                        Reduce_Log_Mdf(True)

                        Comprobacion("S", "N", "S", "N", "N", "", 0)
                        Sql("UPDATE PAR SET VALPAR = 'S' WHERE CODPAR = 'COLORES'", "", False, True)
                        MsgBox("Trasvase de datos finalizado.")
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Reverse setup: the current company is Access, and the destination is given as a connection
    ''' descriptor.
    ''' </summary>
    Sub Trasvase_Access_Sql2(ByVal IdPanta As Short)
        Dim Ds1 As Data.DataSet
        Dim Reg1 As DataRow
        Dim Ds2 As Data.DataSet
        Dim Reg2 As DataRow
        Dim Reg3 As DataRow
        Dim Ds3 As Data.DataSet
        Dim Field As Short
        Dim Prue As Integer
        Dim Mdf_Acce As String
        Dim Actualizar As Boolean
        Dim ContaCon As String

        If SqlServer = True Then
            MsgBox("Debe estar en la empresa en Access que quieras trasvasar", MsgBoxStyle.OkOnly)
            Exit Sub
        End If

        If InputBox("CLAVE", "CLAVE") = "EVALCSQL" Then
            ' Pipe-separated default shown in the input box. The user may edit it before
            ' Genera_Cnn turns it into ContaCon.
            Mdf_Acce = "SQLSERVER|servidor.example\SQL2019,1488|EMPRESA2019|sa|CLAVE_PLACEHOLDER"
            Mdf_Acce = InputBox("DATOS DESTINO", "DATOS DESTINO", Mdf_Acce)

            ContaCon = Genera_Cnn(Mdf_Acce, "")

            ' Reminder only; nothing checks that the step was done.
            MsgBox("Tienes que haber hecho un (FUN-DESACTIVAR=) en " + vbCrLf + vbCrLf + ContaCon)

            If MsgBoxResult.Yes = MsgBox("¿ESTÁ SEGURO QUE DESEA BORRAR TODOS LOS DATOS DE " + vbCrLf + vbCrLf + ContaCon + vbCrLf + vbCrLf + " ¿Desea continuar?", MsgBoxStyle.YesNo + MsgBoxStyle.DefaultButton2) Then
                ' Set to True and not reset in this routine.
                No_Carga_Ram = True
                ' Tables are listed from the destination, so only tables that exist there are
                ' copied. dtproperties is excluded both here and in the Select Case.
                Ds1 = Sel("SELECT NAME FROM SYSOBJECTS WHERE XTYPE = 'U' AND NAME <> 'COP_ORICOP' AND NAME <> 'VERSION' AND NAME <> 'dtproperties'  ORDER BY NAME ", False, ContaCon, False, False, "", "", False)
                For Each Reg1 In Ds1.Tables(0).Rows
                    Actualizar = True
                    Select Case UCase(Reg1.Item("NAME"))
                        Case "DTPROPERTIES"
                            Actualizar = False
                    End Select
                    If Actualizar = True Then
                        ' The full destination table is loaded, but it is used only as a template
                        ' for NewRow with the destination schema.
                        Ds2 = Sel("SELECT * FROM " & Reg1.Item("NAME"), "", ContaCon, False, False, "", "", False)
                        Ds3 = Sel("SELECT * FROM " + Reg1.Item("NAME"), "", "", False, False, "", "", False)
                        If Ds3.Tables.Count > 0 Then
                            Prue = 0
                            For Each Reg3 In Ds3.Tables(0).Rows
                                Prue += 1
                                Forms(IdPanta).Panta.Msg1.Text = "Cargando..." & Reg1.Item("NAME") & " (" & Prue & "/" & Ds3.Tables(0).Rows.Count & ")"
                                Application.DoEvents()
                                Cursor.Current = Windows.Forms.Cursors.WaitCursor
                                Reg2 = Ds2.Tables(0).NewRow
                                For Field = 0 To Ds3.Tables(0).Columns.Count - 1
                                    ' Only columns present in the destination are copied. The
                                    ' others keep the NewRow defaults.
                                    If Reg2.Table.Columns.IndexOf(Ds3.Tables(0).Columns(Field).ColumnName) <> -1 Then
                                        Reg2.Item(Ds3.Tables(0).Columns(Field).ColumnName) = Reg3.Item(Ds3.Tables(0).Columns(Field).ColumnName)
                                    End If
                                Next

                                ' MESES rows are never written. VERSION is already excluded by the
                                ' query above.
                                If Reg1.Item("NAME") <> "MESES" And Reg1.Item("NAME") <> "VERSION" Then
                                    ' SqlServer is forced to True only for the Graba call, so it
                                    ' writes in SQL Server mode to ContaCon. It is set back to
                                    ' False before the next row.
                                    SqlServer = True
                                    Graba(Reg1.Item("NAME"), Reg2, "", ContaCon, False, "", "", "", "", "")
                                    SqlServer = False
                                End If
                            Next
                        End If
                    End If
                Next
                ' Same fix-ups as in the first routine, but sent to ContaCon instead of the
                ' current company.
                Sql("UPDATE DFC SET VDLDFC = 'ALB' FROM DFC INNER JOIN CFC ON DOCCFC = DOCDFC AND TIPCFC = TIPDFC AND NUMCFC = CDCDFC WHERE VD0CFC = 'ALB' AND (ISNULL(VDLDFC,'') = '' OR VDLDFC = '0')", ContaCon, False, True)
                Sql("UPDATE DFP SET VDLDFP = 'ALB' FROM DFP INNER JOIN CFP ON DOCCFP = DOCDFP AND TIPCFP = TIPDFP AND NUMCFP = CDPDFP WHERE VD0CFP = 'ALB' AND (ISNULL(VDLDFP,'') = '' OR VDLDFP = '0')", ContaCon, False, True)

                Sql("UPDATE DAC SET VDLDAC = '' WHERE SUBSTRING(VDLDAC,1,3) = 'ALB'", ContaCon, False, True)
                Sql("UPDATE DAP SET VDLDAP = '' WHERE SUBSTRING(VDLDAP,1,3) = 'ALB'", ContaCon, False, True)

                Sql("UPDATE PAR SET VALPAR = '5' WHERE CODPAR = 'COP1'", ContaCon, False, True)
                Sql("UPDATE PAR SET VALPAR = ' ' WHERE CODPAR = 'BRALETRO-COP3'", ContaCon, False, True)
                Sql("UPDATE PAR SET VALPAR = 'S' WHERE CODPAR = 'COLORES'", ContaCon, False, True)

                ' No Comprobacion is run here; the message leaves that check to the user on the
                ' SQL Server side.
                MsgBox("Trasvase de datos finalizado. Hacer ahora comprob de bda en la bda de sqlserver.")
            End If
        End If
    End Sub


End Module
