' Upgrades the database schema one version step per routine, from 570 up to 577, applying DDL and
' data changes through Sql, and often through Arregla_Sql first. Every routine follows the same
' frame. It derives the next version string from the shared MiVersion field and stamps VERSION
' with an "X" in front of the current version. It shows progress in the Abriendo label, applies
' its changes, then stores the new version in both MiVersion and VERSION. Because each step counts
' up from whatever MiVersion holds, running the routines out of ascending order would record
' version numbers that do not match the changes applied.
Partial Public Class FR_INICIO
    Inherits System.Windows.Forms.Form

    Sub Version_576_577()
        Dim Nv As String, Vv As Integer, SVV As String
        ' Characters 3 to 5 of MiVersion are read as the counter and incremented, and the first
        ' two characters are kept. For example, "AB576" gives Vv = 577 and Nv = "AB577". Format
        ' "000" pads small values, so 5 becomes "005". A non-numeric middle makes Val return 0,
        ' which gives "001".
        Vv = Val(Mid$(MiVersion, 3, 3)) + 1
        Nv = Mid$(MiVersion, 1, 2) + Format(Vv, "000")
        ' VERSION is stamped as "X" plus the old version before any change is made. If the step
        ' stops midway, the table is left holding this marked value instead of either clean
        ' version.
        Sql("UPDATE VERSION SET VER = 'X" + MiVersion + "'", "", False, True)
        Depura("Actualizando versión " + MiVersion + " a " + Nv + " " + Datos.Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") " & "Actualizando versión " + MiVersion + " a " + Nv + ". Espere..."
        ' The wait cursor and DoEvents let the label repaint before the long run of blocking SQL
        ' calls.
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        ' Errors are skipped only while Iniciando7 is true. Otherwise an exception leaves the
        ' routine before the final VERSION update, and the "X" marker stays in place.
        If Iniciando7 Then
            On Error Resume Next
        End If

        ' Each column is added in its own statement, so under Resume Next one failing ALTER, such
        ' as a column that already exists, does not stop the rest.
        Sql(Arregla_Sql("ALTER TABLE BCO ADD LIMBCO DECIMAL"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE BCO ADD ESTBCO CHAR(1)"), "", False, True)

        Sql(Arregla_Sql("ALTER TABLE BCO ADD CARBCO INTEGER"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE BCO ADD VTOBCO DATE"), "", False, True)

        Sql(Arregla_Sql("ALTER TABLE BCO ADD INIBCO DATE"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE BCO ADD REFBCO CHAR(10)"), "", False, True)

        Sql(Arregla_Sql("ALTER TABLE BCO ADD DIFBCO DECIMAL"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE BCO ADD DIABCO INTEGER"), "", False, True)

        Sql(Arregla_Sql("ALTER TABLE BCO ADD PERBCO INTEGER"), "", False, True)

        ' PTES holds dated debit/credit lines per bank code; its key is set below to (BCOPTES,
        ' LINPTES).
        SVV = "CREATE TABLE PTES ( " & _
            "BCOPTES VARCHAR(12) NOT NULL , " & _
             " LINPTES INTEGER NOT NULL , " & _
             " FECPTES DATE NOT NULL ," & _
             " DOHPTES CHAR(1) NOT NULL ," & _
             " IMPPTES DECIMAL NOT NULL ," & _
             " CPTPTES CHAR(50) )"
        Sql(Arregla_Sql(SVV), "", False, True)
        ' SQL Server gets a clustered primary key constraint. Other engines get a unique index
        ' with the same name and columns, so both enforce one row per bank and line.
        If SqlServer Then
            Sql("ALTER TABLE [PTES] WITH NOCHECK ADD CONSTRAINT [I_PTES] PRIMARY KEY CLUSTERED ([BCOPTES],[LINPTES]) ON [PRIMARY]", "", False, True)
        Else
            Sql("CREATE UNIQUE INDEX [I_PTES] ON [PTES]([BCOPTES],[LINPTES])", "", False, True)
        End If

        SVV = "CREATE TABLE FSER ( " & _
            "CODFSER CHAR(1) NOT NULL , " & _
             " NOMFSER CHAR(50) )"
        Sql(Arregla_Sql(SVV), "", False, True)
        If SqlServer Then
            Sql("ALTER TABLE [FSER] WITH NOCHECK ADD CONSTRAINT [I_FSER] PRIMARY KEY CLUSTERED ([CODFSER]) ON [PRIMARY]", "", False, True)
        Else
            Sql("CREATE UNIQUE INDEX [I_FSER] ON [FSER]([CODFSER])", "", False, True)
        End If

        SVV = "CREATE TABLE FSUB ( " & _
           "CODFSUB CHAR(2) NOT NULL , " & _
            " NOMFSUB CHAR(50) )"
        Sql(Arregla_Sql(SVV), "", False, True)
        If SqlServer Then
            Sql("ALTER TABLE [FSUB] WITH NOCHECK ADD CONSTRAINT [I_FSUB] PRIMARY KEY CLUSTERED ([CODFSUB]) ON [PRIMARY]", "", False, True)
        Else
            Sql("CREATE UNIQUE INDEX [I_FSUB] ON [FSUB]([CODFSUB])", "", False, True)
        End If

        If SqlServer Then
            Dim FUN As String
            FUN = "FN_SALDO_PREV"
            ' The function is dropped if present before it is created, so a rerun replaces it
            ' rather than failing on a duplicate name.
            Sql("IF EXISTS (SELECT NAME FROM SYSOBJECTS WHERE NAME = '" & FUN & "' AND TYPE = 'FN') DROP FUNCTION " & FUN, "", False, True)
            ' The function sums PTES amounts for every bank row whose CUEBCO equals @CUE, in year
            ' @ANO and months @MESI to @MESF inclusive. 'D' amounts count as positive and 'H' as
            ' negative. Other DOHPTES values yield NULL in the CASE and are ignored by SUM, and
            ' ISNULL turns "no rows" into 0. For example, with D 100 and H 30 in March, and months
            ' 1 to 3, @DOH '' returns 70 and @DOH 'H' returns -30.
            Sql("CREATE FUNCTION " & FUN & " (@CUE VARCHAR(10), @ANO INT, @MESI INT, @MESF INT, @DOH CHAR(1)) RETURNS DECIMAL(16,2) WITH ENCRYPTION AS " _
                & "BEGIN " _
                & " DECLARE @SALDO DECIMAL(16,2) " _
                & "SET @SALDO = 0 " _
                & "IF @DOH <> '' " _
                & "    SELECT @SALDO = ISNULL(SUM(CASE DOHPTES WHEN 'D' THEN IMPPTES WHEN 'H' THEN -IMPPTES END),0) FROM BCO INNER JOIN PTES ON CODBCO = BCOPTES " _
                & "    WHERE CUEBCO = @CUE AND YEAR(FECPTES) = @ANO AND MONTH(FECPTES) >= @MESI AND MONTH(FECPTES) <= @MESF AND DOHPTES = @DOH " _
                & "IF @DOH = '' " _
                & "    SELECT @SALDO = ISNULL(SUM(CASE DOHPTES WHEN 'D' THEN IMPPTES WHEN 'H' THEN -IMPPTES END),0) FROM BCO INNER JOIN PTES ON CODBCO = BCOPTES" _
                & "    WHERE CUEBCO = @CUE AND YEAR(FECPTES) = @ANO AND MONTH(FECPTES) >= @MESI AND MONTH(FECPTES) <= @MESF " _
                & "RETURN @SALDO " _
                & "END ", "", False, True)
        End If

        ' termina
        MiVersion = Nv
        ' MiVersion is updated first, so the next routine in the chain computes its step from Nv.
        Sql("UPDATE VERSION SET VER = '" & Nv & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & Nv & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Only SQL Server gets changes in this step; other engines just advance the version.
    ''' </summary>
    Sub Version_575_576()
        Dim Nv As String, Vv As Integer, SVV As String
        Vv = Val(Mid$(MiVersion, 3, 3)) + 1
        Nv = Mid$(MiVersion, 1, 2) + Format(Vv, "000")
        Sql("UPDATE VERSION SET VER = 'X" + MiVersion + "'", "", False, True)
        Depura("Actualizando versión " + MiVersion + " a " + Nv + " " + Datos.Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") " & "Actualizando versión " + MiVersion + " a " + Nv + ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then
            On Error Resume Next
        End If


        If SqlServer Then
            Dim SP As String
            SP = "PA_GENERA_DASC"

            ' As with the other objects, the procedure is dropped before it is recreated so the
            ' step can be rerun.
            Sql("IF EXISTS (SELECT NAME FROM SYSOBJECTS WHERE NAME = '" & SP & "' AND TYPE = 'P') DROP PROC PA_GENERA_DASC ", "", False, True)
            Sql("CREATE PROCEDURE " & SP & "(@TIP CHAR(1), @ASI INTEGER) AS " _
                & "SET NOCOUNT ON " _
                & "DECLARE @CCO CHAR(6), @FAS CHAR(6), @IMP DECIMAL(16,9), @CUE CHAR(10), @NOM CHAR(50), @AMP CHAR(50) " _
                & "DELETE FROM DASC WHERE TIPDASC = @TIP AND ASIDASC = @ASI " _
                & "DECLARE CR CURSOR FOR SELECT TIPDAS, ASIDAS, CCOMAECCO, FASMAECCO, IMPDAS*PORMAECCO/100, CUEDAS, NOMDAS, AMPDAS FROM DAS INNER JOIN MAECCO ON CUEDAS = CLVMAECCO WHERE TIPDAS = @TIP AND ASIDAS = @ASI " _
                & "OPEN CR    FETCH NEXT FROM CR INTO @TIP, @ASI, @CCO, @FAS, @IMP, @CUE, @NOM, @AMP    WHILE  @@FETCH_STATUS=0    BEGIN       INSERT INTO DASC (TIPDASC, ASIDASC, LINDASC, CCODASC, FASDASC, IMPDASC, CUEDASC, NOMDASC, AMPDASC)          SELECT @TIP, @ASI, (SELECT ISNULL(MAX(LINDASC),0)+10 FROM DASC WHERE TIPDASC = @TIP AND ASIDASC = @ASI), @CCO, @FAS, @IMP, @CUE, @NOM, @AMP       FETCH NEXT FROM CR INTO @TIP, @ASI, @CCO, @FAS, @IMP, @CUE, @NOM, @AMP    END CLOSE CR DEALLOCATE CR ", "", False, True)
        End If

        ' termina
        MiVersion = Nv
        Sql("UPDATE VERSION SET VER = '" & Nv & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & Nv & " actualizada"
        Application.DoEvents()
    End Sub

    Sub Version_574_575()
        Dim Nv As String, Vv As Integer, SVV As String
        Vv = Val(Mid$(MiVersion, 3, 3)) + 1
        Nv = Mid$(MiVersion, 1, 2) + Format(Vv, "000")
        Sql("UPDATE VERSION SET VER = 'X" + MiVersion + "'", "", False, True)
        Depura("Actualizando versión " + MiVersion + " a " + Nv + " " + Datos.Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") " & "Actualizando versión " + MiVersion + " a " + Nv + ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then
            On Error Resume Next
        End If


        If SqlServer Then
            Dim FUN As String
            FUN = "FN_SEL_NOMMAE"
            Sql("IF EXISTS (SELECT NAME FROM SYSOBJECTS WHERE NAME = '" & FUN & "' AND TYPE = 'FN') DROP FUNCTION " & FUN, "", False, True)
            ' A found row with a null NOMMAE yields ''. When no MAE row matches, @RESULT is never
            ' assigned and the function returns NULL.
            Sql("CREATE FUNCTION " & FUN & " (@CLVMAE CHAR(10)) RETURNS VARCHAR(50) WITH ENCRYPTION AS BEGIN " _
                & "    DECLARE @RESULT VARCHAR(50)" _
                & "    SELECT @RESULT = ISNULL(NOMMAE,'') FROM MAE WHERE CLVMAE = @CLVMAE" _
                & "    RETURN @RESULT END ", "", False, True)

            ' This creates any missing 3-character MAE keys that appear as the prefix of a
            ' 10-character key starting with 1 to 9. Each new key is named after the 2-character
            ' key it starts with. For example, "4300000001" with no "430" row inserts "430" using
            ' the name of "43", or NULL if "43" does not exist.
            Sql("INSERT INTO MAE (CLVMAE,NOMMAE)  SELECT W.CUE3, Z.NOM2 FROM " _
                & " (SELECT X.CUE3 AS CUE3 FROM " _
                & " (SELECT DISTINCT SUBSTRING(CLVMAE,1,3) AS CUE3 FROM MAE WHERE LEN(CLVMAE) = 10) X" _
                & " LEFT OUTER JOIN (SELECT CLVMAE AS CLVMAE FROM MAE WHERE LEN(CLVMAE) = 3) Y ON X.CUE3 = Y.CLVMAE WHERE Y.CLVMAE IS NULL) W" _
                & " LEFT OUTER JOIN (SELECT CLVMAE AS CUE2, NOMMAE AS NOM2 FROM MAE WHERE LEN(CLVMAE) = 2) Z ON SUBSTRING(W.CUE3,1,2) = Z.CUE2" _
                & " WHERE SUBSTRING(W.CUE3,1,1) >= '1' AND SUBSTRING(W.CUE3,1,1) <= '9' " _
                & " ", "", False, True)
            ' This repeats the previous insert one level down for 4-character prefixes. It must
            ' run after the 3-character insert, so that keys created there can supply the names
            ' here.
            Sql("INSERT INTO MAE (CLVMAE,NOMMAE) SELECT W.CUE4, Z.NOM3 FROM " _
                & " (SELECT X.CUE4 AS CUE4 FROM " _
                & " (SELECT DISTINCT SUBSTRING(CLVMAE,1,4) AS CUE4 FROM MAE WHERE LEN(CLVMAE) = 10) X" _
                & " LEFT OUTER JOIN (SELECT CLVMAE AS CLVMAE FROM MAE WHERE LEN(CLVMAE) = 4) Y ON X.CUE4 = Y.CLVMAE WHERE Y.CLVMAE IS NULL) W" _
                & " LEFT OUTER JOIN (SELECT CLVMAE AS CUE3, NOMMAE AS NOM3 FROM MAE WHERE LEN(CLVMAE) = 3) Z ON SUBSTRING(W.CUE4,1,3) = Z.CUE3 " _
                & " WHERE SUBSTRING(W.CUE4,1,1) >= '1' AND SUBSTRING(W.CUE4,1,1) <= '9' " _
                & " ", "", False, True)
        End If

        ' termina
        MiVersion = Nv
        Sql("UPDATE VERSION SET VER = '" & Nv & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & Nv & " actualizada"
        Application.DoEvents()
    End Sub

    Sub Version_573_574()
        Dim Nv As String, Vv As Integer, SVV As String
        Vv = Val(Mid$(MiVersion, 3, 3)) + 1
        Nv = Mid$(MiVersion, 1, 2) + Format(Vv, "000")
        Sql("UPDATE VERSION SET VER = 'X" + MiVersion + "'", "", False, True)
        Depura("Actualizando versión " + MiVersion + " a " + Nv + " " + Datos.Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") " & "Actualizando versión " + MiVersion + " a " + Nv + ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then
            On Error Resume Next
        End If


        If SqlServer Then
            Dim V As String
            V = "VI_TESORERIA"
            Sql("IF EXISTS (SELECT NAME FROM SYSOBJECTS WHERE NAME = '" & V & "' AND TYPE = 'V') DROP VIEW " & V, "", False, True)
            ' The view gives DAST amounts a sign, positive for 'D' and negative for 'H', and
            ' attaches FECTESCAS from the CAS header matched on type and entry number.
            Sql("CREATE VIEW " & V & " AS SELECT TIPDAST, ASIDAST, LINDAST, CUEDAST, NOMDAST, COADAST, CASE COADAST WHEN 'D' THEN IMPDAST WHEN 'H' THEN -IMPDAST END AS IMPDAST, FECTESCAS FROM DAST INNER JOIN CAS ON DAST.TIPDAST = CAS.TIPCAS AND DAST.ASIDAST = CAS.ASICAS ", "", False, True)
        End If
        ' This runs on every engine. It empties DAST entirely and clears every FECTESCAS date, so
        ' both start blank after this step.
        Sql("DELETE FROM DAST", "", False, True)
        Sql("UPDATE CAS SET FECTESCAS = NULL WHERE FECTESCAS IS NOT NULL", "", False, True)


        ' termina
        MiVersion = Nv
        Sql("UPDATE VERSION SET VER = '" & Nv & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & Nv & " actualizada"
        Application.DoEvents()
    End Sub

    Sub Version_572_573()
        Dim Nv As String, Vv As Integer, SVV As String
        Vv = Val(Mid$(MiVersion, 3, 3)) + 1
        Nv = Mid$(MiVersion, 1, 2) + Format(Vv, "000")
        Sql("UPDATE VERSION SET VER = 'X" + MiVersion + "'", "", False, True)
        Depura("Actualizando versión " + MiVersion + " a " + Nv + " " + Datos.Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") " & "Actualizando versión " + MiVersion + " a " + Nv + ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then
            On Error Resume Next
        End If

        ' This statement is passed to Sql as written, without going through Arregla_Sql like its
        ' neighbours.
        Sql("ALTER TABLE CMED ALTER COLUMN CCOCMED CHAR(6) NOT NULL", "", False, True)
        ' Only the exact value '30' is raised to '60', so any other value already set for
        ' AVIRECSYS is left alone.
        Sql("UPDATE PAR SET VALPAR = '60' WHERE CODPAR = 'AVIRECSYS' AND VALPAR = '30'", "", False, True)
        Sql(Arregla_Sql("ALTER TABLE CLI ALTER COLUMN CUECLI CHAR(10)"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE PRO ALTER COLUMN CUEPRO CHAR(10)"), "", False, True)

        ' Blank and NULL accounts are filled before the columns become NOT NULL below; otherwise
        ' those ALTERs would fail on existing null rows.
        Sql("UPDATE CAR SET CUECAR = '430' WHERE CUECAR = '' OR CUECAR IS NULL", "", False, True)
        Sql("UPDATE CPR SET CUECPR = '400' WHERE CUECPR = '' OR CUECPR IS NULL", "", False, True)
        Sql(Arregla_Sql("ALTER TABLE CAR ALTER COLUMN CUECAR CHAR(10) NOT NULL"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE CPR ALTER COLUMN CUECPR CHAR(10) NOT NULL"), "", False, True)
        ' On SQL Server, adding a NOT NULL column to a table that has rows needs a DEFAULT, so
        ' existing CCO rows get 1. The other engine adds the column as nullable with no default.
        If SqlServer Then
            Sql(Arregla_Sql("ALTER TABLE CCO ADD CANCCO DECIMAL NOT NULL DEFAULT 1"), "", False, True)
        Else
            Sql(Arregla_Sql("ALTER TABLE CCO ADD CANCCO DECIMAL"), "", False, True)
        End If
        ' termina
        MiVersion = Nv
        Sql("UPDATE VERSION SET VER = '" & Nv & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & Nv & " actualizada"
        Application.DoEvents()
    End Sub

    Sub Version_571_572()
        Dim Nv As String, Vv As Integer, SVV As String
        Vv = Val(Mid$(MiVersion, 3, 3)) + 1
        Nv = Mid$(MiVersion, 1, 2) + Format(Vv, "000")
        Sql("UPDATE VERSION SET VER = 'X" + MiVersion + "'", "", False, True)
        Depura("Actualizando versión " + MiVersion + " a " + Nv + " " + Datos.Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") " & "Actualizando versión " + MiVersion + " a " + Nv + ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then
            On Error Resume Next
        End If
        ' This step only adds the CVECLI column before advancing the version.
        Sql(Arregla_Sql("ALTER TABLE CLI ADD CVECLI CHAR(10)"), "", False, True)
        ' termina
        MiVersion = Nv
        Sql("UPDATE VERSION SET VER = '" & Nv & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & Nv & " actualizada"
        Application.DoEvents()
    End Sub

    Sub Version_570_571()
        Dim Nv As String, Vv As Integer, SVV As String
        Vv = Val(Mid$(MiVersion, 3, 3)) + 1
        Nv = Mid$(MiVersion, 1, 2) + Format(Vv, "000")
        Sql("UPDATE VERSION SET VER = 'X" + MiVersion + "'", "", False, True)
        Depura("Actualizando versión " + MiVersion + " a " + Nv + " " + Datos.Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") " & "Actualizando versión " + MiVersion + " a " + Nv + ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then
            On Error Resume Next
        End If
        ' DTECART is added and ETIART is resized in separate statements, so a failure in one does
        ' not block the other under Resume Next.
        Sql(Arregla_Sql("ALTER TABLE ART ADD DTECART MEMO"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE ART ALTER COLUMN ETIART CHAR(5)"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE WEBN ADD TITWEBN VARCHAR(50)"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE WEBN ADD ISNWEBN CHAR(1)"), "", False, True)
        ' The binary image column uses IMAGE on SQL Server and OLEOBJECT on the other engine.
        If SqlServer Then
            Sql(Arregla_Sql("ALTER TABLE WEBN ADD IMAWEBN IMAGE"), "", False, True)
        Else
            Sql(Arregla_Sql("ALTER TABLE WEBN ADD IMAWEBN OLEOBJECT"), "", False, True)
        End If
        ' This adds the ETIQDES parameter for the XTODOS user with the value 'N'. The insert runs
        ' without first checking whether the row already exists.
        Sql("INSERT INTO PAR ( USUPAR,CODPAR, NOMPAR, VALPAR ) VALUES ( 'XTODOS','ETIQDES','Desdobla etiquetas en cantidad 1 siempre (S/N)','N')", "", False, True)

        Sql(Arregla_Sql("ALTER TABLE INM ALTER COLUMN NOMINM VARCHAR(50)"), "", False, True)


        ' termina
        MiVersion = Nv
        ' As in every step, VERSION loses its "X" marker only here, after all of this step's
        ' statements have been issued.
        Sql("UPDATE VERSION SET VER = '" & Nv & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & Nv & " actualizada"
        Application.DoEvents()
    End Sub

End Class
