' Each Version_ sub moves the database schema one step forward and follows the same pattern. It
' derives the next version string from MiVersion and stamps the VERSION row with an 'X' prefix
' while work runs. It then applies its DDL or data changes and finally writes the new version and
' copies it into MiVersion. Because the target number is computed from MiVersion rather than taken
' from the sub's name, each step stamps the right number only when it runs right after the step
' before it. Progress is shown in the Abriendo label, with DoEvents letting the form repaint
' between blocking SQL calls.
Imports Gma.QrCodeNet.Encoding
Imports Microsoft.PointOfService
Imports Newtonsoft.Json

Partial Public Class FR_INICIO
    Inherits System.Windows.Forms.Form

    '!!!!!! DEJAR AQUI LOS 2 PUNTITOS DESPUES DEL ESPACIO COMENTADO PARA SABER DONDE INSERTAR NUEVAS FUNCIONES !!!!!

    Public Sub Version_1078_1079()
        ' Holds the version this step will stamp once its changes are applied.
        Dim Siguiente As String
        ' Keeps the first two characters and adds one to the numeric value of the next four,
        ' padded back to four digits. For example, "011078" becomes "01" & "1079". Characters past
        ' the sixth are dropped, a non-numeric middle part gives Val = 0 and so "0001", and "9999"
        ' becomes "10000" because the "0000" format pads but never truncates.
        Siguiente = CStr(Mid(MiVersion, 1, 2) & Format(CInt(Val(Mid(MiVersion, 3, 4)) + 1), "0000"))
        ' The 'X' prefix stays in VERSION until the final update below, so an aborted step leaves
        ' the row marked as half-applied instead of showing either version.
        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")
        Depura("Actualizando versión " & MiVersion & " a " & Siguiente & " " & Datos.Datos_Catalogo_Usuario, False)

        ' Glo_Catalogo is shown so the user can tell which catalogue is being upgraded.
        Me.Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Siguiente & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        ' The SQL runs on the UI thread, so DoEvents is needed here for the new label text and
        ' cursor to appear before the long statements start.
        System.Windows.Forms.Application.DoEvents()

        ' Error suppression is turned on only when Iniciando7 is set, and then lets a failing
        ' ALTER (for example, a column that already exists) be skipped. Otherwise the error leaves
        ' the sub, MiVersion is not advanced and VERSION keeps the 'X' mark.
        If Iniciando7 Then
            On Error Resume Next
        End If

        If SqlServer Then
            ' On SQL Server the NOT NULL DEFAULT clause fills every existing HOPE row with '' or
            ' 0, so readers of these six columns never see NULL there.
            Datos.Sql(Arregla_Sql("ALTER TABLE HOPE ADD DOCEHOPE CHAR(3) NOT NULL DEFAULT ''"))
            Datos.Sql(Arregla_Sql("ALTER TABLE HOPE ADD TIPEHOPE CHAR(1) NOT NULL DEFAULT ''"))
            Datos.Sql(Arregla_Sql("ALTER TABLE HOPE ADD NUMEHOPE INT NOT NULL DEFAULT 0"))
            Datos.Sql(Arregla_Sql("ALTER TABLE HOPE ADD DOCRHOPE CHAR(3) NOT NULL DEFAULT ''"))
            Datos.Sql(Arregla_Sql("ALTER TABLE HOPE ADD TIPRHOPE CHAR(1) NOT NULL DEFAULT ''"))
            Datos.Sql(Arregla_Sql("ALTER TABLE HOPE ADD NUMRHOPE INT NOT NULL DEFAULT 0"))
        Else
            ' On this engine the columns are nullable with no default, so existing rows hold NULL.
            Datos.Sql(Arregla_Sql("ALTER TABLE HOPE ADD DOCEHOPE CHAR(3)"))
            Datos.Sql(Arregla_Sql("ALTER TABLE HOPE ADD TIPEHOPE CHAR(1)"))
            Datos.Sql(Arregla_Sql("ALTER TABLE HOPE ADD NUMEHOPE INT"))
            Datos.Sql(Arregla_Sql("ALTER TABLE HOPE ADD DOCRHOPE CHAR(3)"))
            Datos.Sql(Arregla_Sql("ALTER TABLE HOPE ADD TIPRHOPE CHAR(1)"))
            Datos.Sql(Arregla_Sql("ALTER TABLE HOPE ADD NUMRHOPE INT"))
        End If

        ' The in-memory version is advanced before the database copy, and the plain value written
        ' next replaces the 'X'-marked one.
        MiVersion = Siguiente
        Datos.Sql("UPDATE VERSION SET VER = '" & Siguiente & "'")
        Me.Abriendo.Text = "Nueva versión " & Siguiente & " actualizada"
        System.Windows.Forms.Application.DoEvents()
    End Sub

    '// 09/12/21 
    Public Sub Version_1077_1078()
        Dim Siguiente As String
        Siguiente = CStr(Mid(MiVersion, 1, 2) & Format(CInt(Val(Mid(MiVersion, 3, 4)) + 1), "0000"))
        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")
        Depura("Actualizando versión " & MiVersion & " a " & Siguiente & " " & Datos.Datos_Catalogo_Usuario, False)

        Me.Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Siguiente & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        System.Windows.Forms.Application.DoEvents()

        ' This step applies no schema change; it only moves the stored version on by one, so later
        ' steps still see a continuous sequence.
        If Iniciando7 Then
            On Error Resume Next
        End If

        MiVersion = Siguiente
        Datos.Sql("UPDATE VERSION SET VER = '" & Siguiente & "'")
        Me.Abriendo.Text = "Nueva versión " & Siguiente & " actualizada"
        System.Windows.Forms.Application.DoEvents()
    End Sub

    '// 18/11/21 
    Public Sub Version_1076_1077()
        Dim Siguiente As String
        Siguiente = CStr(Mid(MiVersion, 1, 2) & Format(CInt(Val(Mid(MiVersion, 3, 4)) + 1), "0000"))
        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")
        Depura("Actualizando versión " & MiVersion & " a " & Siguiente & " " & Datos.Datos_Catalogo_Usuario, False)

        Me.Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Siguiente & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        System.Windows.Forms.Application.DoEvents()

        If Iniciando7 Then
            On Error Resume Next
        End If

        ' Only SQL Server keeps a named DEFAULT constraint that has to be dropped before the
        ' default value can be changed.
        If SqlServer Then
            Dim Consulta As String
            Dim Resultado As DataSet
            ' Looks up the real name of the default constraint on PRO whose name contains
            ' A_COFPRO, since a generated constraint name can differ from one database to another.
            Consulta = "SELECT OBJECT_NAME(OBJECT_ID) AS NameofConstraint FROM sys.objects WHERE OBJECT_NAME(parent_object_id) = 'PRO' AND type_desc = 'DEFAULT_CONSTRAINT' AND OBJECT_NAME(OBJECT_ID) LIKE '%A_COFPRO%'"
            Resultado = Datos.Sel(Consulta)
            ' When no matching constraint is found, nothing is dropped and no new default is
            ' created, so PRO keeps whatever state it had.
            If Resultado.Tables.Count > 0 Then
                If Resultado.Tables(0).Rows.Count > 0 Then
                    ' Only the first row returned is dropped. The constraint is then recreated
                    ' under the fixed name DEFAULT_A_COFPRO with default 'F', so later steps can
                    ' refer to it by that name.
                    Datos.Sql("ALTER TABLE PRO DROP " & Resultado.Tables(0).Rows(0).Item(0))
                    Datos.Sql("ALTER TABLE PRO ADD CONSTRAINT DEFAULT_A_COFPRO DEFAULT 'F' FOR A_COFPRO")
                End If
            End If
        End If

        ' Runs on every engine and is not passed through Arregla_Sql. It removes the column that
        ' Version_1073_1074 added.
        Datos.Sql("ALTER TABLE DAP DROP COLUMN PESREADAP")

        MiVersion = Siguiente
        Datos.Sql("UPDATE VERSION SET VER = '" & Siguiente & "'")
        Me.Abriendo.Text = "Nueva versión " & Siguiente & " actualizada"
        System.Windows.Forms.Application.DoEvents()
    End Sub

    '// 16/11/21 
    Public Sub Version_1075_1076()
        Dim Siguiente As String
        Siguiente = CStr(Mid(MiVersion, 1, 2) & Format(CInt(Val(Mid(MiVersion, 3, 4)) + 1), "0000"))
        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")
        Depura("Actualizando versión " & MiVersion & " a " & Siguiente & " " & Datos.Datos_Catalogo_Usuario, False)

        Me.Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Siguiente & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        System.Windows.Forms.Application.DoEvents()

        If Iniciando7 Then
            On Error Resume Next
        End If

        ' Both columns are added nullable with no default, so existing CLA rows hold NULL in them.
        Datos.Sql(Arregla_Sql("ALTER TABLE CLA ADD TTACLICLA INT"))
        Datos.Sql(Arregla_Sql("ALTER TABLE CLA ADD ORDCLICLA INT"))

        MiVersion = Siguiente
        Datos.Sql("UPDATE VERSION SET VER = '" & Siguiente & "'")
        Me.Abriendo.Text = "Nueva versión " & Siguiente & " actualizada"
        System.Windows.Forms.Application.DoEvents()
    End Sub

    '// 11/11/21
    Public Sub Version_1074_1075()
        Dim Siguiente As String
        Siguiente = CStr(Mid(MiVersion, 1, 2) & Format(CInt(Val(Mid(MiVersion, 3, 4)) + 1), "0000"))
        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")
        Depura("Actualizando versión " & MiVersion & " a " & Siguiente & " " & Datos.Datos_Catalogo_Usuario, False)

        Me.Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Siguiente & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        System.Windows.Forms.Application.DoEvents()

        If Iniciando7 Then
            On Error Resume Next
        End If


        ' Another version-only step with no database changes.
        MiVersion = Siguiente
        Datos.Sql("UPDATE VERSION SET VER = '" & Siguiente & "'")
        Me.Abriendo.Text = "Nueva versión " & Siguiente & " actualizada"
        System.Windows.Forms.Application.DoEvents()
    End Sub

    '// 03/11/2021
    Public Sub Version_1073_1074()
        Dim Siguiente As String
        Siguiente = CStr(Mid(MiVersion, 1, 2) & Format(CInt(Val(Mid(MiVersion, 3, 4)) + 1), "0000"))
        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")
        Depura("Actualizando versión " & MiVersion & " a " & Siguiente & " " & Datos.Datos_Catalogo_Usuario, False)

        Me.Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Siguiente & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        System.Windows.Forms.Application.DoEvents()

        If Iniciando7 Then
            On Error Resume Next
        End If

        ' Sent without Arregla_Sql, unlike the neighbouring ALTERs. This column is dropped again
        ' by Version_1076_1077.
        Datos.Sql("ALTER TABLE DAP ADD PESREADAP DECIMAL(19,6)")

        MiVersion = Siguiente
        Datos.Sql("UPDATE VERSION SET VER = '" & Siguiente & "'")
        Me.Abriendo.Text = "Nueva versión " & Siguiente & " actualizada"
        System.Windows.Forms.Application.DoEvents()
    End Sub

    '// 27/10/21
    Public Sub Version_1072_1073()
        Dim Siguiente As String
        Siguiente = CStr(Mid(MiVersion, 1, 2) & Format(CInt(Val(Mid(MiVersion, 3, 4)) + 1), "0000"))
        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")
        Depura("Actualizando versión " & MiVersion & " a " & Siguiente & " " & Datos.Datos_Catalogo_Usuario, False)

        Me.Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Siguiente & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        System.Windows.Forms.Application.DoEvents()

        If Iniciando7 Then
            On Error Resume Next
        End If

        ' Nullable with no default, so existing DPCPREP rows get NULL here.
        Datos.Sql(Arregla_Sql("ALTER TABLE DPCPREP ADD OBSDPCPREP VARCHAR(10)"))

        MiVersion = Siguiente
        Datos.Sql("UPDATE VERSION SET VER = '" & Siguiente & "'")
        Me.Abriendo.Text = "Nueva versión " & Siguiente & " actualizada"
        System.Windows.Forms.Application.DoEvents()
    End Sub

    '// 26/10/21
    Public Sub Version_1071_1072()
        Dim Siguiente As String
        Siguiente = CStr(Mid(MiVersion, 1, 2) & Format(CInt(Val(Mid(MiVersion, 3, 4)) + 1), "0000"))
        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")
        Depura("Actualizando versión " & MiVersion & " a " & Siguiente & " " & Datos.Datos_Catalogo_Usuario, False)

        Me.Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Siguiente & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        System.Windows.Forms.Application.DoEvents()

        If Iniciando7 Then
            On Error Resume Next
        End If

        ' NOT NULL DEFAULT 0 fills every existing DPCPREP row with 0. The same statement is used
        ' for every engine after Arregla_Sql.
        Datos.Sql(Arregla_Sql("ALTER TABLE DPCPREP ADD LLLDPCPREP INTEGER NOT NULL DEFAULT 0"))

        MiVersion = Siguiente
        Datos.Sql("UPDATE VERSION SET VER = '" & Siguiente & "'")
        Me.Abriendo.Text = "Nueva versión " & Siguiente & " actualizada"
        System.Windows.Forms.Application.DoEvents()
    End Sub

    '// 07/10/21
    Public Sub Version_1070_1071()
        Dim Siguiente As String
        Siguiente = CStr(Mid(MiVersion, 1, 2) & Format(CInt(Val(Mid(MiVersion, 3, 4)) + 1), "0000"))
        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")
        Depura("Actualizando versión " & MiVersion & " a " & Siguiente & " " & Datos.Datos_Catalogo_Usuario, False)

        Me.Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Siguiente & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        System.Windows.Forms.Application.DoEvents()

        If Iniciando7 Then
            On Error Resume Next
        End If

        ' A single nullable CHAR(1) column, so existing clients hold NULL here until something
        ' writes it.
        Datos.Sql(Arregla_Sql("ALTER TABLE CLI ADD FAVCLNCLI CHAR(1)"))

        MiVersion = Siguiente
        Datos.Sql("UPDATE VERSION SET VER = '" & Siguiente & "'")
        Me.Abriendo.Text = "Nueva versión " & Siguiente & " actualizada"
        System.Windows.Forms.Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Changes SQL Server databases only: it rebuilds the update trigger on CLI and realigns DIE
    ''' data. On other engines only the version moves on.
    ''' </summary>
    Public Sub Version_1069_1070()
        Dim Siguiente As String
        Siguiente = CStr(Mid(MiVersion, 1, 2) & Format(CInt(Val(Mid(MiVersion, 3, 4)) + 1), "0000"))
        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")
        Depura("Actualizando versión " & MiVersion & " a " & Siguiente & " " & Datos.Datos_Catalogo_Usuario, False)

        Me.Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Siguiente & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        System.Windows.Forms.Application.DoEvents()

        If Iniciando7 Then
            On Error Resume Next
        End If

        If SqlServer Then
            'Anulablidad Paga
            Dim LP_NO_Susti As Boolean
            ' The trigger is rebuilt unless table substitution is enabled and CLI is one of the
            ' substituted tables; both checks must be true to skip it.
            LP_NO_Susti = True
            If Haz_Susti_Tablas Then
                If Se_Sustituye_Tabla("CLI") Then
                    LP_NO_Susti = False
                End If
            End If

            If LP_NO_Susti Then
                Dim JJX, JJP As String
                JJX = "TR_CLI_UPD"
                ' Default cursor text is the name, RZS and phone of each updated client. ISNULL
                ' stops one NULL column from turning the whole concatenation NULL.
                JJP = "   DECLARE IR CURSOR FOR SELECT INSERTED.CODCLI, ISNULL(INSERTED.NOMCLI,'')+' '+ISNULL(INSERTED.RZSCLI,'')+' '+ISNULL(INSERTED.TELCLI,'') FROM INSERTED "
                ' For ECONOMAT the CIF is added to the indexed text.
                If Empresa("ECONOMAT") Then
                    JJP = "   DECLARE IR CURSOR FOR SELECT INSERTED.CODCLI, ISNULL(INSERTED.NOMCLI,'')+' '+ISNULL(INSERTED.RZSCLI,'')+' '+ISNULL(INSERTED.TELCLI,'')+' '+ISNULL(INSERTED.CIFCLI,'') FROM INSERTED "
                End If
                ' Checked after ECONOMAT, so this text wins when both match. It reads the whole
                ' CLI table plus every DIE row other than CODDIE 1 under the client code, not just
                ' the updated rows.
                If Empresa("ALABAU") Then
                    JJP = "   DECLARE IR CURSOR FOR SELECT CODCLI AS CODCLI, ISNULL(NOMCLI,'')+' '+ISNULL(RZSCLI,'')+' '+ISNULL(TELCLI,'')+' '+ISNULL(CIFCLI,'') AS TEXTO FROM CLI UNION ALL SELECT CLIDIE AS CODCLI, ISNULL(DESDIE,'') AS TEXTO FROM DIE WHERE CODDIE <> 1 "
                End If
                ' CREATE TRIGGER fails if a trigger with that name exists, so any previous
                ' TR_CLI_UPD is dropped first.
                Datos.Sql("IF EXISTS (SELECT NAME FROM SYSOBJECTS WHERE NAME = '" & JJX & "' AND TYPE = 'TR') DROP TRIGGER " & JJX & " ")
                ' When code, name, RZS or phone change, the trigger deletes PCL rows for the old
                ' codes (taken from DELETED). It then walks the cursor and adds each distinct word
                ' from FN_PALABRAS that the code does not already have. Next it inserts a CODDIE 1
                ' DIE row copied from the client where none exists. Finally, if any
                ' address-related column is in the UPDATE list and at least one row differs from
                ' its old value, it copies those CLI fields into the CODDIE 1 DIE row.
                Datos.Sql("CREATE TRIGGER " & JJX & " ON CLI WITH ENCRYPTION FOR UPDATE AS " & _
                 "   SET NOCOUNT ON IF UPDATE(CODCLI) OR UPDATE(NOMCLI) OR UPDATE(RZSCLI) OR UPDATE(TELCLI) BEGIN " & _
                 "    DECLARE @CODIGO INT, @TEXTO VARCHAR(500), @PALABRA VARCHAR(500), @I SMALLINT, @PUESTAS VARCHAR(500) " & _
                 "    DELETE P FROM PCL P INNER JOIN DELETED ON P.CLIPCL = DELETED.CODCLI " & JJP & _
                 "   OPEN IR   " & _
                 "    FETCH NEXT FROM IR INTO @CODIGO, @TEXTO   " & _
                 "    WHILE  @@FETCH_STATUS=0    " & _
                 "     BEGIN  " & _
                 " " & vbTab & "    INSERT INTO PCL SELECT DISTINCT CADENA, @CODIGO FROM FN_PALABRAS(@TEXTO) LEFT OUTER JOIN PCL ON CADENA = PCLPCL AND @CODIGO = CLIPCL WHERE PCLPCL IS NULL     " & _
                 "     FETCH NEXT FROM IR INTO @CODIGO, @TEXTO  " & _
                 "      END" & _
                 "    CLOSE IR " & _
                 "   DEALLOCATE IR " & _
                 "END" & _
                    " INSERT INTO DIE (CLIDIE,CODDIE,POEDIE,PREDIE,DIEDIE,CPEDIE,TELDIE,TE1DIE,TEXDIE,DESDIE,PAIDIE,PERDIE,CGODIE,EMADIE,AGEDIE,AG2DIE,AG3DIE,AG4DIE,AG5DIE,AG6DIE,FPADIE,ENVDIE,CPEXDIE,BCENDIE,EA1DIE,EA2DIE,EA3DIE,EA4DIE,DPTODIE,CENTDIE,ESTDIE,KMDDIE) " & _
                    "    SELECT DISTINCT CODCLI,1,POBCLI,PROCLI,DIRCLI,CPOCLI,TELCLI,TE1CLI,TEXCLI,NOMCLI,PAICLI,PERCLI,CGOCLI,EMACLI,AGECLI,AG2CLI,AG3CLI,AG4CLI,AG5CLI,AG6CLI,FPACLI,ENVCLI,CPECLI,BCENCLI,EA1CLI,EA2CLI,EA3CLI,EA4CLI,DPTOCLI,CENTCLI,'',KMDCLI FROM INSERTED  " & _
                    "  WHERE NOT EXISTS (SELECT DIE.CLIDIE FROM DIE WHERE INSERTED.CODCLI = DIE.CLIDIE AND 1 = DIE.CODDIE) " & _
                    "IF UPDATE(POBCLI) OR UPDATE(PROCLI) OR UPDATE(DIRCLI) OR UPDATE(CPOCLI) OR UPDATE(TELCLI) OR UPDATE(TE1CLI) OR UPDATE(TEXCLI) OR UPDATE(NOMCLI) OR UPDATE(PAICLI) OR UPDATE(PERCLI) OR UPDATE(CGOCLI) OR UPDATE(EMACLI) OR UPDATE(AGECLI) OR UPDATE(AG2CLI) OR UPDATE(AG3CLI) OR UPDATE(AG4CLI) OR UPDATE(AG5CLI) OR UPDATE(AG6CLI) OR UPDATE(FPACLI) OR UPDATE(ENVCLI) OR UPDATE(CPECLI) OR UPDATE(BCENCLI) OR UPDATE(EA1CLI) OR UPDATE(EA2CLI) OR UPDATE(EA3CLI) OR UPDATE(EA4CLI) OR UPDATE(DPTOCLI) OR UPDATE(CENTCLI) OR UPDATE(KMDCLI)  " & _
                    "  IF (SELECT COUNT(*) FROM INSERTED I INNER JOIN DELETED D ON I.CODCLI = D.CODCLI WHERE ( I.POBCLI <> D.POBCLI OR I.PROCLI <> D.PROCLI OR I.DIRCLI <> D.DIRCLI OR I.CPOCLI <> D.CPOCLI OR I.TELCLI <> D.TELCLI OR I.TE1CLI <> D.TE1CLI OR I.TEXCLI <> D.TEXCLI OR I.NOMCLI <> D.NOMCLI OR I.PAICLI <> D.PAICLI OR I.PERCLI <> D.PERCLI OR I.CGOCLI <> D.CGOCLI OR I.EMACLI <> D.EMACLI OR I.AGECLI <> D.AGECLI OR I.AG2CLI <> D.AG2CLI OR I.AG3CLI <> D.AG3CLI OR I.AG4CLI <> D.AG4CLI OR I.AG5CLI <> D.AG5CLI OR I.AG6CLI <> D.AG6CLI OR I.FPACLI <> D.FPACLI OR I.ENVCLI <> D.ENVCLI OR I.CPECLI <> D.CPECLI OR I.BCENCLI <> D.BCENCLI OR I.EA1CLI <> D.EA1CLI OR I.EA2CLI <> D.EA2CLI OR I.EA3CLI <> D.EA3CLI OR I.EA4CLI <> D.EA4CLI OR I.DPTOCLI <> D.DPTOCLI OR I.CENTCLI <> D.CENTCLI OR I.KMDCLI <> D.KMDCLI )) > 0 " & _
                    "      UPDATE DIE SET POEDIE=POBCLI,PREDIE=PROCLI,DIEDIE=DIRCLI,CPEDIE=CPOCLI,TELDIE=TELCLI,TE1DIE=TE1CLI,TEXDIE=TEXCLI,DESDIE=NOMCLI,PAIDIE=PAICLI,PERDIE=PERCLI,CGODIE=CGOCLI,EMADIE=EMACLI,AGEDIE=AGECLI,AG2DIE=AG2CLI,AG3DIE=AG3CLI,AG4DIE=AG4CLI,AG5DIE=AG5CLI,AG6DIE=AG6CLI,FPADIE=FPACLI,ENVDIE=ENVCLI,CPEXDIE=CPECLI,BCENDIE=BCENCLI,EA1DIE=EA1CLI,EA2DIE=EA2CLI,EA3DIE=EA3CLI,EA4DIE=EA4CLI,DPTODIE=DPTOCLI,CENTDIE=CENTCLI,KMDDIE=KMDCLI  " & _
                    "     FROM DIE INNER JOIN INSERTED ON INSERTED.CODCLI = DIE.CLIDIE AND 1 = DIE.CODDIE  ")

            End If

            ' Runs whether or not the trigger was rebuilt. It brings agent and payment method in
            ' each client's CODDIE 1 DIE row into line with CLI, touching only rows where either
            ' value differs.
            Datos.Sql("UPDATE DIE SET AGEDIE = AGECLI, FPADIE = FPACLI FROM CLI INNER JOIN DIE ON CODCLI = CLIDIE WHERE CODDIE = 1 AND (FPACLI <> FPADIE OR AGECLI <> AGEDIE)")

        End If

        ' Reached on every engine, so non-SQL Server databases also move on to the next version.
        MiVersion = Siguiente
        Datos.Sql("UPDATE VERSION SET VER = '" & Siguiente & "'")
        Me.Abriendo.Text = "Nueva versión " & Siguiente & " actualizada"
        System.Windows.Forms.Application.DoEvents()
    End Sub


    '!!!!!! DEJAR AQUI LOS 2 PUNTITOS DESPUES DEL ESPACIO COMENTADO PARA SABER DONDE INSERTAR NUEVAS FUNCIONES !!!!!

End Class
