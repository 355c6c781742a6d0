' Upgrades the database schema one version step at a time, each public Version_ method moving the
' stored version number up by one. Every step follows the same sequence: derive the next number
' from MiVersion, mark the VERSION row with an X prefix, log and show progress on the Abriendo
' label, run its schema or data changes, then store the new number in both MiVersion and the
' VERSION row. Each step reads MiVersion and leaves it advanced, so calling the steps in ascending
' order chains each one onto the result of the previous one. SQL Server-specific work such as
' triggers, SYSOBJECTS lookups and clustered keys runs only when SqlServer is set, and
' Sql_Y_Reactiva pairs a statement with a follow-up statement that runs even when the first one
' throws.
Partial Public Class FR_INICIO
    Inherits System.Windows.Forms.Form

    Public Sub Version_742_743()
        Dim ver, nuever As String
        Dim xver As Integer
        ' Characters 3 to 5 of MiVersion hold the step counter: if they are "742", Val gives 742
        ' and xver becomes 743; if they are not numeric, Val returns 0 and xver becomes 1.
        xver = Val(Mid(MiVersion, 3, 3)) + 1
        ' The first two characters are kept and the counter is padded to three digits, so 743
        ' gives "743" and 5 gives "005"; a counter of 1000 would print as four digits and lengthen
        ' the version string.
        nuever = Mid(MiVersion, 1, 2) & Format(xver, "000")
        ' Until the final UPDATE at the end of the method, the VERSION row holds "X" followed by
        ' the old version, so a run that stops partway leaves that marked value in the table
        ' instead of either version number.
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & nuever & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & nuever & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        ' DoEvents lets the form repaint the Abriendo label and the wait cursor before the SQL
        ' statements below keep the UI thread busy.
        Application.DoEvents()

        ' With Iniciando7 set, an error in any remaining statement is skipped and execution
        ' carries on to the version update; otherwise an exception reaching this method ends it
        ' before the new version is stored, leaving the X-marked value.
        If Iniciando7 Then On Error Resume Next
        If SqlServer Then
            ' Disabling TR_COB_UPD lets the backfill below change COB rows without that update
            ' trigger firing for them.
            Sql("ALTER TABLE COB DISABLE TRIGGER TR_COB_UPD", "", False, True)
            ' Copies FECCOB into HOYCOB only for rows where HOYCOB is still null, FECCOB has a
            ' value and a CAR row matches on all four key columns; Sql_Y_Reactiva re-enables the
            ' trigger even if this UPDATE throws.
            Sql_Y_Reactiva("UPDATE COB SET HOYCOB = FECCOB FROM COB INNER JOIN CAR ON DOCCOB = DOCCAR AND TIPCOB = TIPCAR AND CDCCOB = CDCCAR AND NRCCOB = NRCCAR WHERE HOYCOB IS NULL AND NOT FECCOB IS NULL", _
                "ALTER TABLE COB ENABLE TRIGGER TR_COB_UPD")
            ' Same disable, backfill and re-enable sequence for PAG joined to CPR, filling HOYPAG
            ' from FECPAG.
            Sql("ALTER TABLE PAG DISABLE TRIGGER TR_PAG_UPD", "", False, True)
            Sql_Y_Reactiva("UPDATE PAG SET HOYPAG = FECPAG FROM PAG INNER JOIN CPR ON DOCPAG = DOCCPR AND TIPPAG = TIPCPR AND CDPPAG = CDPCPR AND NRCPAG = NRCCPR WHERE HOYPAG IS NULL AND NOT FECPAG IS NULL", _
                "ALTER TABLE PAG ENABLE TRIGGER TR_PAG_UPD")
        End If

        ' MiVersion is advanced before the row is written, so the next Version_ step called reads
        ' the new number as its starting point.
        MiVersion = nuever
        Sql("UPDATE VERSION SET VER = '" & nuever & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & nuever & " actualizada"
        Application.DoEvents()
    End Sub

    Public Sub Version_741_742()
        Dim ver, nuever As String
        Dim xver As Integer
        Dim nomtri As String
        xver = Val(Mid(MiVersion, 3, 3)) + 1
        nuever = Mid(MiVersion, 1, 2) & Format(xver, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & nuever & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & nuever & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next
        ' FANI is dropped before being recreated because CREATE TABLE fails on an existing table;
        ' any rows already in FANI are discarded.
        Sql(Arregla_Sql("DROP TABLE FANI"), "", False, True)
        Sql(Arregla_Sql("CREATE TABLE FANI ( " & _
                "CROFANI VARCHAR(20) NOT NULL , " & _
                " FICFANI INTEGER , " & _
                " PNAFANI INTEGER , " & _
                " PCRFANI INTEGER , " & _
                " PSAFANI INTEGER , " & _
                " PDEFANI INTEGER , " & _
                " PPRFANI INTEGER , " & _
                " RSISFANI VARCHAR(20) , " & _
                " RSIDFANI VARCHAR(20) , " & _
                " CATFANI INTEGER , " & _
                " RAZFANI INTEGER , " & _
                " FSAFANI DATE , " & _
                " EDAFANI INTEGER , " & _
                " SEXFANI CHAR(1) , " & _
                " OBSFANI VARCHAR(25) , " & _
                " FNAFANI DATE , " & _
                " FDEFANI DATE , " & _
                " LOTFANI VARCHAR(20) , " & _
                " PESFANI DECIMAL )"), "", False, True)

        If SqlServer Then
            ' On SQL Server CROFANI becomes the clustered primary key, and WITH NOCHECK skips
            ' validating existing rows, of which there are none yet; other engines get a unique
            ' index on the same column instead.
            Sql("ALTER TABLE [FANI] WITH NOCHECK ADD CONSTRAINT [I_FANI] PRIMARY KEY CLUSTERED ([CROFANI]) ON [PRIMARY]", "", False, True)
        Else
            Sql("CREATE UNIQUE INDEX [I_FANI] ON [FANI]([CROFANI])", "", False, True)
        End If

        If SqlServer Then
            nomtri = "TR_FANI"
            ' Removes any TR_FANI trigger left in the database; the SYSOBJECTS lookup keeps DROP
            ' TRIGGER from running when none exists, and this step creates no replacement.
            Sql("IF EXISTS (SELECT NAME FROM SYSOBJECTS WHERE NAME = '" & nomtri & "' AND TYPE = 'TR') DROP TRIGGER " & nomtri, "", False, True)
        End If

        MiVersion = nuever
        Sql("UPDATE VERSION SET VER = '" & nuever & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & nuever & " actualizada"
        Application.DoEvents()
    End Sub

    Public Sub Version_740_741()
        Dim ver, nuever As String
        Dim xver As Integer
        Dim nomtri As String
        xver = Val(Mid(MiVersion, 3, 3)) + 1
        nuever = Mid(MiVersion, 1, 2) & Format(xver, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & nuever & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & nuever & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next

        If SqlServer Then
            ' When Haz_Susti_Tablas is set and Se_Sustituye_Tabla returns True for PRM, the
            ' trigger rebuild is skipped and control jumps to loopfin, which still advances the
            ' version.
            If Haz_Susti_Tablas Then
                If Se_Sustituye_Tabla("PRM") Then GoTo loopfin
            End If
            nomtri = "TR_PRM_UPD"
            ' The existing trigger is dropped first because CREATE TRIGGER fails when a trigger
            ' with that name is already present.
            Sql("IF EXISTS (SELECT NAME FROM SYSOBJECTS WHERE NAME = '" & nomtri & "' AND TYPE = 'TR') DROP TRIGGER " & nomtri & " ", "", False, True)
            ' Only when parameter CALCPVP is 'S' and PREPRM was among the updated columns, the
            ' trigger recalculates PV1ART to PV6ART through FN_MARGEN for each ART row whose
            ' CODART and PROART match ARTPRM and PROPRM of an updated PRM row. Tier n is
            ' recalculated when either MGnART or the MGn parameter lies strictly between 0 and
            ' 999.99, and a null PREPRM is passed as 0.
            Sql("CREATE TRIGGER " & nomtri & " ON PRM FOR UPDATE AS " & _
                " SET NOCOUNT ON " & _
                " IF DBO.FN_PAR('CALCPVP') = 'S' AND (UPDATE(PREPRM))   " & _
                " UPDATE ART SET PV1ART = DBO.FN_MARGEN ('1', MG1ART, UPCART, ISNULL(INSERTED.PREPRM,0), IVAART, PV1ART, PROART, CODART, REDART, PV1ART)       " & _
                " FROM ART INNER JOIN INSERTED ON INSERTED.ARTPRM = ART.CODART AND INSERTED.PROPRM = ART.PROART      " & _
                " WHERE (MG1ART > 0 AND MG1ART < 999.99) OR (CAST(DBO.FN_PAR('MG1') AS DECIMAL) > 0 AND CAST(DBO.FN_PAR('MG1') AS DECIMAL) < 999.99)" & _
                " IF DBO.FN_PAR('CALCPVP') = 'S' AND (UPDATE(PREPRM))   " & _
                " UPDATE ART SET PV2ART = DBO.FN_MARGEN ('2', MG2ART, UPCART, ISNULL(INSERTED.PREPRM,0), IVAART, PV2ART, PROART, CODART, REDART, PV2ART)       " & _
                " FROM ART INNER JOIN INSERTED ON INSERTED.ARTPRM = ART.CODART AND INSERTED.PROPRM = ART.PROART      " & _
                " WHERE (MG2ART > 0 AND MG2ART < 999.99) OR (CAST(DBO.FN_PAR('MG2') AS DECIMAL) > 0 AND CAST(DBO.FN_PAR('MG2') AS DECIMAL) < 999.99)" & _
                " IF DBO.FN_PAR('CALCPVP') = 'S' AND (UPDATE(PREPRM))   " & _
                " UPDATE ART SET PV3ART = DBO.FN_MARGEN ('3', MG3ART, UPCART, ISNULL(INSERTED.PREPRM,0), IVAART, PV3ART, PROART, CODART, REDART, PV3ART)       " & _
                " FROM ART INNER JOIN INSERTED ON INSERTED.ARTPRM = ART.CODART AND INSERTED.PROPRM = ART.PROART      " & _
                " WHERE (MG3ART > 0 AND MG3ART < 999.99) OR (CAST(DBO.FN_PAR('MG3') AS DECIMAL) > 0 AND CAST(DBO.FN_PAR('MG3') AS DECIMAL) < 999.99)" & _
                " IF DBO.FN_PAR('CALCPVP') = 'S' AND (UPDATE(PREPRM))   " & _
                " UPDATE ART SET PV4ART = DBO.FN_MARGEN ('4', MG4ART, UPCART, ISNULL(INSERTED.PREPRM,0), IVAART, PV4ART, PROART, CODART, REDART, PV4ART)       " & _
                " FROM ART INNER JOIN INSERTED ON INSERTED.ARTPRM = ART.CODART AND INSERTED.PROPRM = ART.PROART      " & _
                " WHERE (MG4ART > 0 AND MG4ART < 999.99) OR (CAST(DBO.FN_PAR('MG4') AS DECIMAL) > 0 AND CAST(DBO.FN_PAR('MG4') AS DECIMAL) < 999.99)" & _
                " IF DBO.FN_PAR('CALCPVP') = 'S' AND (UPDATE(PREPRM))   " & _
                " UPDATE ART SET PV5ART = DBO.FN_MARGEN ('5', MG5ART, UPCART, ISNULL(INSERTED.PREPRM,0), IVAART, PV5ART, PROART, CODART, REDART, PV5ART)       " & _
                " FROM ART INNER JOIN INSERTED ON INSERTED.ARTPRM = ART.CODART AND INSERTED.PROPRM = ART.PROART      " & _
                " WHERE (MG5ART > 0 AND MG5ART < 999.99) OR (CAST(DBO.FN_PAR('MG5') AS DECIMAL) > 0 AND CAST(DBO.FN_PAR('MG5') AS DECIMAL) < 999.99)" & _
                " IF DBO.FN_PAR('CALCPVP') = 'S' AND (UPDATE(PREPRM))   " & _
                " UPDATE ART SET PV6ART = DBO.FN_MARGEN ('6', MG6ART, UPCART, ISNULL(INSERTED.PREPRM,0), IVAART, PV6ART, PROART, CODART, REDART, PV6ART)       " & _
                " FROM ART INNER JOIN INSERTED ON INSERTED.ARTPRM = ART.CODART AND INSERTED.PROPRM = ART.PROART      " & _
                " WHERE (MG6ART > 0 AND MG6ART < 999.99) OR (CAST(DBO.FN_PAR('MG6') AS DECIMAL) > 0 AND CAST(DBO.FN_PAR('MG6') AS DECIMAL) < 999.99)   " & _
                "", "", False, True)
        End If
' Reached both after the trigger is rebuilt and from the GoTo above, and also directly when
' SqlServer is off, so each of these paths stores the new version.
loopfin:
        MiVersion = nuever
        Sql("UPDATE VERSION SET VER = '" & nuever & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & nuever & " actualizada"
        Application.DoEvents()
    End Sub

    Public Sub Version_739_740()
        Dim ver, nuever As String
        Dim xver As Integer
        Dim nomvis As String
        xver = Val(Mid(MiVersion, 3, 3)) + 1
        nuever = Mid(MiVersion, 1, 2) & Format(xver, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & nuever & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & nuever & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next
        ' FEIDPC is added before the view is rebuilt, because a SQL Server view defined with
        ' SELECT * keeps the column list it had when created and would not expose the new column
        ' otherwise.
        Sql(Arregla_Sql(("ALTER TABLE DPC ADD FEIDPC DATE")), "", False, True)

        If SqlServer Then
            nomvis = "VI_CPC_DPC"
            ' Dropping the view when it exists lets the CREATE VIEW below succeed on databases
            ' that already have it.
            Sql("IF EXISTS (SELECT NAME FROM SYSOBJECTS WHERE NAME = '" & nomvis & "' AND TYPE = 'V') DROP VIEW " & nomvis & " ", "", False, True)
            ' Each CPC row is paired with the DPC rows whose DOCDPC, TIPDPC and CDCDPC equal its
            ' DOCCPC, TIPCPC and NUMCPC.
            Sql("CREATE VIEW " & nomvis & " AS SELECT * FROM CPC INNER JOIN DPC ON CPC.DOCCPC = DPC.DOCDPC AND CPC.TIPCPC = DPC.TIPDPC AND CPC.NUMCPC = DPC.CDCDPC ", "", False, True)
        End If

        MiVersion = nuever
        Sql("UPDATE VERSION SET VER = '" & nuever & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & nuever & " actualizada"
        Application.DoEvents()
    End Sub

    Public Sub Version_738_739()
        Dim ver, nuever As String
        Dim xver As Integer
        xver = Val(Mid(MiVersion, 3, 3)) + 1
        nuever = Mid(MiVersion, 1, 2) & Format(xver, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & nuever & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & nuever & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next
        ' Removes the PROCO1 column that Version_737_738 added to PA1 and adds PROPA1 in its
        ' place; values held in PROCO1 are not copied across and go with the dropped column.
        Sql(Arregla_Sql("ALTER TABLE PA1 DROP COLUMN PROCO1"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE PA1 ADD PROPA1 INTEGER"), "", False, True)

        MiVersion = nuever
        Sql("UPDATE VERSION SET VER = '" & nuever & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & nuever & " actualizada"
        Application.DoEvents()
    End Sub

    Public Sub Version_737_738()
        Dim ver, nuever As String
        Dim xver As Integer
        xver = Val(Mid(MiVersion, 3, 3)) + 1
        nuever = Mid(MiVersion, 1, 2) & Format(xver, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & nuever & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & nuever & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next
        ' Both columns are added without NOT NULL or a default, so existing CO1 and PA1 rows hold
        ' null in them.
        Sql(Arregla_Sql("ALTER TABLE CO1 ADD CLICO1 INTEGER"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE PA1 ADD PROCO1 INTEGER"), "", False, True)

        MiVersion = nuever
        Sql("UPDATE VERSION SET VER = '" & nuever & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & nuever & " actualizada"
        Application.DoEvents()
    End Sub

    Public Sub Version_736_737()
        Dim ver, nuever As String
        Dim xver As Integer
        xver = Val(Mid(MiVersion, 3, 3)) + 1
        nuever = Mid(MiVersion, 1, 2) & Format(xver, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & nuever & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & nuever & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next
        ' These three statements pass through Arregla_Sql before execution, unlike the
        ' SqlServer-only statements in other steps, which are sent as written.
        Sql(Arregla_Sql("ALTER TABLE ART ADD MERART DECIMAL"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE PRO ADD LOTPRO VARCHAR(10)"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE DES ALTER COLUMN FMUDES MEMO"), "", False, True)

        MiVersion = nuever
        Sql("UPDATE VERSION SET VER = '" & nuever & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & nuever & " actualizada"
        Application.DoEvents()
    End Sub

    Public Sub Version_735_736()
        Dim ver, nuever As String
        Dim xver As Integer
        xver = Val(Mid(MiVersion, 3, 3)) + 1
        nuever = Mid(MiVersion, 1, 2) & Format(xver, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & nuever & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & nuever & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next
        ' XCODFANI must exist before the UPDATE below, which has no WHERE clause and so copies
        ' CODFANI into it on every FANI row.
        Sql("ALTER TABLE FANI ADD XCODFANI VARCHAR(20)", "", False, True)
        Sql("UPDATE FANI SET XCODFANI = CODFANI", "", False, True)
        MiVersion = nuever
        Sql("UPDATE VERSION SET VER = '" & nuever & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & nuever & " actualizada"
        Application.DoEvents()
    End Sub

    Public Sub Version_734_735()
        Dim ver, nuever As String
        Dim xver As Integer
        xver = Val(Mid(MiVersion, 3, 3)) + 1
        nuever = Mid(MiVersion, 1, 2) & Format(xver, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & nuever & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & nuever & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next
        If SqlServer Then
            ' The old I_DES constraint is dropped first because the unique index created below
            ' reuses the name I_DES and widens the key to four columns.
            Sql("ALTER TABLE DES DROP CONSTRAINT I_DES", "", False, True)
            ' NOT NULL with DEFAULT 0 lets the column be added to a table that already has rows,
            ' filling each existing row with 0; TIPDES gets the same treatment on the next line.
            Sql("ALTER TABLE DES ADD CLIDES INTEGER NOT NULL DEFAULT 0", "", False, True)
            Sql("ALTER TABLE DES ADD TIPDES CHAR(1) NOT NULL DEFAULT 0", "", False, True)
            ' Existing rows now all carry CLIDES 0 and TIPDES 0, so this index builds only if the
            ' ARTDES and LINDES pairs were already unique among them.
            Sql("CREATE UNIQUE INDEX [I_DES] ON [DES]([ARTDES],[CLIDES],[TIPDES],[LINDES])", "", False, True)
        Else
            ' Outside SQL Server the two columns are added nullable and the I_DES key keeps its
            ' earlier columns.
            Sql("ALTER TABLE DES ADD CLIDES INTEGER", "", False, True)
            Sql("ALTER TABLE DES ADD TIPDES CHAR(1)", "", False, True)
        End If
        MiVersion = nuever
        Sql("UPDATE VERSION SET VER = '" & nuever & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & nuever & " actualizada"
        Application.DoEvents()
    End Sub

    Public Sub Version_733_734()
        Dim ver, nuever As String
        Dim xver As Integer
        xver = Val(Mid(MiVersion, 3, 3)) + 1
        nuever = Mid(MiVersion, 1, 2) & Format(xver, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & nuever & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & nuever & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next
        If SqlServer Then
            ' Same sequence as the DES step: drop I_CES, add TIPCES as NOT NULL with default 0 so
            ' existing rows receive 0, then rebuild I_CES over ARTCES, CLICES and TIPCES.
            Sql("DROP INDEX [CES].[I_CES]", "", False, True)
            Sql("ALTER TABLE CES ADD TIPCES CHAR(1) NOT NULL DEFAULT 0", "", False, True)
            Sql("CREATE UNIQUE INDEX [I_CES] ON [CES]([ARTCES],[CLICES],[TIPCES])", "", False, True)
        Else
            ' Other engines only gain a nullable TIPCES; the I_CES index is left unchanged.
            Sql("ALTER TABLE CES ADD TIPCES CHAR(1)", "", False, True)
        End If
        MiVersion = nuever
        Sql("UPDATE VERSION SET VER = '" & nuever & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & nuever & " actualizada"
        Application.DoEvents()
    End Sub

    ' Runs consulta and then reactiva, which runs even if consulta raises an error.
    Private Sub Sql_Y_Reactiva(ByVal consulta As String, ByVal reactiva As String)
        ' Because reactiva sits in Finally, an exception from consulta still reaches the caller
        ' after reactiva has run; if reactiva itself throws, that exception replaces the one from
        ' consulta.
        Try
            Sql(consulta, "", False, True)
        Finally
            Sql(reactiva, "", False, True)
        End Try
    End Sub

End Class
