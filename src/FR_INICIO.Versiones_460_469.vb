' Nine database upgrade steps for the partial FR_INICIO form, each moving the stored version
' number up by one, from 460 to 469. Every step runs the same frame: it derives the next version
' from MiVersion, stores an 'X'-prefixed marker in VERSION, logs and shows progress on Abriendo,
' runs its own statements through Datos.Sql, then sets MiVersion and writes the new version
' without the marker. The steps share MiVersion, SqlServer, Iniciando7 and Glo_Catalogo, and they
' must run in ascending order. Each step takes its target from the current MiVersion, and later
' steps use what earlier ones built; for example, 463_464 fills the OPEC table that 462_463
' creates.
Imports System.Security.Cryptography
Imports System.Data.SqlClient
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports System.Math
Imports System.Management

Partial Public Class FR_INICIO
    Inherits System.Windows.Forms.Form

    Sub Version_468_469()
        Dim VersionNueva As String
        Dim I As Integer
        ' Characters 3 to 5 of MiVersion are the step number and characters 1 and 2 are kept as a
        ' prefix. For example, "04468" gives Val("468") + 1 = 469 and VersionNueva "04469". Format
        ' pads to three digits, so 999 would give "1000" and a six-character version.
        I = Val(Mid$(MiVersion, 3, 3)) + 1
        VersionNueva = Mid$(MiVersion, 1, 2) & Format(I, "000")
        ' The marker stays in VERSION until the final UPDATE, so a run that stops partway leaves a
        ' value that matches no finished version.
        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & VersionNueva & " " & Datos.Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & VersionNueva & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        ' DoEvents lets the form repaint the label and cursor before the statements below block
        ' the UI thread.
        Application.DoEvents()
        ' Errors are suppressed only while Iniciando7 is set, and only from here on. In that mode
        ' a failing statement, such as adding a column that already exists, is skipped and the
        ' version still advances; otherwise the error reaches the caller before the new version is
        ' written.
        If Iniciando7 Then On Error Resume Next

        If SqlServer Then
            Dim M As String
            M = "FN_HORA_DEC_CGS"
            ' The function is dropped if present so that CREATE does not fail when this step runs
            ' again.
            Datos.Sql("IF EXISTS (SELECT NAME FROM SYSOBJECTS WHERE NAME = '" & M & "' AND TYPE = 'FN') DROP FUNCTION " & M, "", False, True)
            ' Converts decimal hours to hours.minutes: 7.50 gives 7 + 0.50 × 0.6 = 7.30.
            Datos.Sql("CREATE FUNCTION " & M & " (@HORA DECIMAL(16,2)) RETURNS DECIMAL(16,2) WITH ENCRYPTION AS " & _
                "BEGIN " & _
                " RETURN ROUND(CAST(@HORA AS INT)+(@HORA - CAST(@HORA AS INT))*0.6,2) " & _
                " END ", "", False, True)
            M = "FN_HORA_CGS_DEC"
            Datos.Sql("IF EXISTS (SELECT NAME FROM SYSOBJECTS WHERE NAME = '" & M & "' AND TYPE = 'FN') DROP FUNCTION " & M, "", False, True)
            ' This is the inverse of the previous function: 7.30 gives 7 + 0.30 / 0.6 = 7.50, and
            ' ROUND keeps two decimals, so 7.20 gives 7.33.
            Datos.Sql("CREATE FUNCTION " & M & " (@HORA DECIMAL(16,2)) RETURNS DECIMAL(16,2) WITH ENCRYPTION AS " & _
                "BEGIN " & _
                " RETURN ROUND(CAST(@HORA AS INT)+(@HORA - CAST(@HORA AS INT))/0.6,2) " & _
                " END ", "", False, True)
        End If

        ' MiVersion is updated before the version is written, so the next step in the chain
        ' computes its target from this value.
        MiVersion = VersionNueva
        Datos.Sql("UPDATE VERSION SET VER = '" & VersionNueva & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & VersionNueva & " actualizada"
        Application.DoEvents()

    End Sub

    Sub Version_467_468()
        Dim VersionNueva As String
        Dim I As Integer
        I = Val(Mid$(MiVersion, 3, 3)) + 1
        VersionNueva = Mid$(MiVersion, 1, 2) & Format(I, "000")
        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & VersionNueva & " " & Datos.Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & VersionNueva & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next

        ' Column additions go through Arregla_Sql, while the plain DROP and UPDATE statements in
        ' these steps are sent unchanged.
        Datos.Sql(Arregla_Sql("ALTER TABLE DHO ADD ARRDHO CHAR(25)"), "", False, True)

        MiVersion = VersionNueva
        Datos.Sql("UPDATE VERSION SET VER = '" & VersionNueva & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & VersionNueva & " actualizada"
        Application.DoEvents()

    End Sub

    Sub Version_466_467()
        Dim VersionNueva As String
        Dim I As Integer
        I = Val(Mid$(MiVersion, 3, 3)) + 1
        VersionNueva = Mid$(MiVersion, 1, 2) & Format(I, "000")
        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & VersionNueva & " " & Datos.Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & VersionNueva & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next

        ' SQL Server gets a TINYINT NOT NULL column with default 2; other engines get a nullable
        ' INT. Both are then overwritten by the next UPDATE.
        If SqlServer Then
            Datos.Sql(Arregla_Sql("ALTER TABLE ART ADD REDART TINYINT NOT NULL DEFAULT 2"), "", False, True)
        Else
            Datos.Sql(Arregla_Sql("ALTER TABLE ART ADD REDART INT"), "", False, True)
        End If
        ' Par("DEC") is concatenated without quotes, so it must yield a numeric literal; every ART
        ' row receives the same value.
        Datos.Sql("UPDATE ART SET REDART = " & Par("DEC"), "", False, True)

        MiVersion = VersionNueva
        Datos.Sql("UPDATE VERSION SET VER = '" & VersionNueva & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & VersionNueva & " actualizada"
        Application.DoEvents()

    End Sub
    Sub Version_465_466()
        Dim VersionNueva As String
        Dim I As Integer
        I = Val(Mid$(MiVersion, 3, 3)) + 1
        VersionNueva = Mid$(MiVersion, 1, 2) & Format(I, "000")
        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & VersionNueva & " " & Datos.Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & VersionNueva & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next

        ' CLADPA is two characters wide, the same width as the concept codes stored in CPTH.
        Datos.Sql(Arregla_Sql("ALTER TABLE DPA ADD CLADPA CHAR(2)"), "", False, True)

        MiVersion = VersionNueva
        Datos.Sql("UPDATE VERSION SET VER = '" & VersionNueva & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & VersionNueva & " actualizada"
        Application.DoEvents()

    End Sub

    Sub Version_464_465()
        Dim VersionNueva As String
        Dim I As Integer
        I = Val(Mid$(MiVersion, 3, 3)) + 1
        VersionNueva = Mid$(MiVersion, 1, 2) & Format(I, "000")
        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & VersionNueva & " " & Datos.Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & VersionNueva & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next

        ' These two columns were added as DECIMAL by 463_464, so this step must follow that one.
        Datos.Sql("ALTER TABLE OPE DROP COLUMN HITROPE", "", False, True)
        Datos.Sql("ALTER TABLE OPE DROP COLUMN HFTROPE", "", False, True)
        ' DPAR gets the same two-character column as DHO and DPA.
        Datos.Sql(Arregla_Sql("ALTER TABLE DPAR ADD CLADPAR CHAR(2)"), "", False, True)

        MiVersion = VersionNueva
        Datos.Sql("UPDATE VERSION SET VER = '" & VersionNueva & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & VersionNueva & " actualizada"
        Application.DoEvents()

    End Sub

    Sub Version_463_464()
        Dim VersionNueva As String
        Dim I As Integer
        I = Val(Mid$(MiVersion, 3, 3)) + 1
        VersionNueva = Mid$(MiVersion, 1, 2) & Format(I, "000")
        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & VersionNueva & " " & Datos.Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & VersionNueva & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next

        ' NULL prices are zeroed first because PREOPEC is NOT NULL, and copying a NULL into it
        ' would fail.
        Datos.Sql("UPDATE OPE SET PV1OPE = 0 WHERE PV1OPE IS NULL", "", False, True)
        Datos.Sql("UPDATE OPE SET PV2OPE = 0 WHERE PV2OPE IS NULL", "", False, True)
        Datos.Sql("UPDATE OPE SET PV3OPE = 0 WHERE PV3OPE IS NULL", "", False, True)
        Datos.Sql("UPDATE OPE SET PV4OPE = 0 WHERE PV4OPE IS NULL", "", False, True)
        ' Each operator's four price columns are copied into the OPEC rows for matching concepts:
        ' PV1 goes to H, PV2 to HE, PV3 to HS and PV4 to HD. Rows for K and D keep the 0 they were
        ' created with. Only OPEC rows that already exist are updated.
        Datos.Sql("UPDATE OPEC, OPE SET PREOPEC = PV1OPE WHERE CODOPE = OPEOPEC AND CLVOPEC = 'H'", "", False, True)
        Datos.Sql("UPDATE OPEC, OPE SET PREOPEC = PV2OPE WHERE CODOPE = OPEOPEC AND CLVOPEC = 'HE'", "", False, True)
        Datos.Sql("UPDATE OPEC, OPE SET PREOPEC = PV3OPE WHERE CODOPE = OPEOPEC AND CLVOPEC = 'HS'", "", False, True)
        Datos.Sql("UPDATE OPEC, OPE SET PREOPEC = PV4OPE WHERE CODOPE = OPEOPEC AND CLVOPEC = 'HD'", "", False, True)
        ' ARTOPE is copied into every concept row of the operator, not only the four hour
        ' concepts.
        Datos.Sql("UPDATE OPEC, OPE SET ARTOPEC = ARTOPE WHERE CODOPE = OPEOPEC", "", False, True)
        ' The source columns are dropped only after all copies above, since dropping them first
        ' would lose the prices.
        Datos.Sql("ALTER TABLE OPE DROP COLUMN PV1OPE", "", False, True)
        Datos.Sql("ALTER TABLE OPE DROP COLUMN PV2OPE", "", False, True)
        Datos.Sql("ALTER TABLE OPE DROP COLUMN PV3OPE", "", False, True)
        Datos.Sql("ALTER TABLE OPE DROP COLUMN PV4OPE", "", False, True)
        Datos.Sql("ALTER TABLE OPE DROP COLUMN ARTOPE", "", False, True)

        ' DHO gets the two-character concept column that DPA and DPAR receive in later steps.
        Datos.Sql(Arregla_Sql("ALTER TABLE DHO ADD CLADHO CHAR(2)"), "", False, True)
        Datos.Sql(Arregla_Sql("ALTER TABLE OPE ADD HITROPE DECIMAL"), "", False, True)
        Datos.Sql(Arregla_Sql("ALTER TABLE OPE ADD HFTROPE DECIMAL"), "", False, True)
        Datos.Sql(Arregla_Sql("ALTER TABLE OPE ADD HIALOPE DECIMAL"), "", False, True)
        Datos.Sql(Arregla_Sql("ALTER TABLE OPE ADD HFALOPE DECIMAL"), "", False, True)
        Datos.Sql(Arregla_Sql("ALTER TABLE OPE ADD HICOOPE DECIMAL"), "", False, True)
        Datos.Sql(Arregla_Sql("ALTER TABLE OPE ADD HFCOOPE DECIMAL"), "", False, True)

        MiVersion = VersionNueva
        Datos.Sql("UPDATE VERSION SET VER = '" & VersionNueva & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & VersionNueva & " actualizada"
        Application.DoEvents()

    End Sub

    Sub Version_462_463()
        Dim VersionNueva As String
        Dim I As Integer
        I = Val(Mid$(MiVersion, 3, 3)) + 1
        VersionNueva = Mid$(MiVersion, 1, 2) & Format(I, "000")
        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & VersionNueva & " " & Datos.Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & VersionNueva & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next

        ' CPTH is the catalog of concept codes that OPEC rows are keyed by.
        Datos.Sql(Arregla_Sql("CREATE TABLE CPTH ( " & _
                "CLVCPTH VARCHAR(2) NOT NULL , " & _
                " NOMCPTH CHAR(25) " & _
                ")  "), "", False, True)
        ' SQL Server gets a clustered primary key and other engines a unique index. In both cases
        ' inserting the same codes twice fails, and that failure is skipped only under Iniciando7.
        If SqlServer Then
            Datos.Sql("ALTER TABLE [CPTH] WITH NOCHECK ADD CONSTRAINT [I_CPTH] PRIMARY KEY CLUSTERED ([CLVCPTH]) ON [PRIMARY]", "", False, True)
        Else
            Datos.Sql("CREATE UNIQUE INDEX [I_CPTH] ON [CPTH]([CLVCPTH])", "", False, True)
        End If
        ' Six codes are seeded, and 463_464 relies on H, HE, HS and HD being present.
        Datos.Sql("INSERT INTO CPTH VALUES ('H','HORAS NORMALES')", "", False, True)
        Datos.Sql("INSERT INTO CPTH VALUES ('HE','HORAS EXTRA')", "", False, True)
        Datos.Sql("INSERT INTO CPTH VALUES ('HS','HORAS SABADO')", "", False, True)
        Datos.Sql("INSERT INTO CPTH VALUES ('HD','HORAS DOMINGOS Y FESTIVOS')", "", False, True)
        Datos.Sql("INSERT INTO CPTH VALUES ('K','KILOMETROS')", "", False, True)
        Datos.Sql("INSERT INTO CPTH VALUES ('D','DIETAS')", "", False, True)

        ' OPEC holds one price and article per pair of operator (OPEOPEC) and concept (CLVOPEC),
        ' enforced by the key below.
        Datos.Sql(Arregla_Sql("CREATE TABLE OPEC ( " & _
                "OPEOPEC INTEGER NOT NULL , " & _
                " CLVOPEC CHAR(2) NOT NULL , " & _
                " PREOPEC DECIMAL NOT NULL , " & _
                " ARTOPEC CHAR(15) " & _
                ")  "), "", False, True)
        ' SQL Server gets a clustered primary key on both columns; other engines get a unique
        ' index on the same pair.
        If SqlServer Then
            Datos.Sql("ALTER TABLE [OPEC] WITH NOCHECK ADD CONSTRAINT [I_OPEC] PRIMARY KEY CLUSTERED ([OPEOPEC],[CLVOPEC]) ON [PRIMARY]", "", False, True)
        Else
            Datos.Sql("CREATE UNIQUE INDEX [I_OPEC] ON [OPEC]([OPEOPEC],[CLVOPEC])", "", False, True)
        End If
        If SqlServer Then
            ' The join ON 1=1 pairs every OPE row with every concept, and the anti-join on OPEC
            ' keeps only missing pairs. For example, 3 operators and 6 concepts give 18
            ' candidates, minus any that already exist, each inserted with price 0. Only SQL
            ' Server runs this fill and the triggers.
            Datos.Sql("INSERT INTO OPEC (OPEOPEC,CLVOPEC,PREOPEC,ARTOPEC) SELECT CODOPE, CLVCPTH, 0, '' FROM OPE LEFT OUTER JOIN CPTH ON 1=1 LEFT OUTER JOIN OPEC N ON N.OPEOPEC = CODOPE AND N.CLVOPEC = CLVCPTH WHERE N.OPEOPEC IS NULL", "", False, True)
            Datos.Sql("IF EXISTS (SELECT NAME FROM SYSOBJECTS WHERE NAME = 'TR_OPE_INS' AND TYPE = 'TR') DROP TRIGGER TR_OPE_INS ", "", False, True)
            ' The trigger runs the same full fill after any insert into OPE. Because it scans all
            ' of OPE rather than only the inserted rows, it also fills gaps left by earlier data.
            Datos.Sql("CREATE TRIGGER TR_OPE_INS ON OPE FOR INSERT AS " & _
                    "    SET NOCOUNT ON " & _
                    " INSERT INTO OPEC (OPEOPEC,CLVOPEC,PREOPEC,ARTOPEC) " & _
                    " SELECT CODOPE, CLVCPTH, 0, '' FROM OPE LEFT OUTER JOIN CPTH ON 1=1 " & _
                    "LEFT OUTER JOIN OPEC N ON N.OPEOPEC = CODOPE AND N.CLVOPEC = CLVCPTH WHERE N.OPEOPEC IS NULL ", "", False, True)
            Datos.Sql("IF EXISTS (SELECT NAME FROM SYSOBJECTS WHERE NAME = 'TR_CPTH_INS' AND TYPE = 'TR') DROP TRIGGER TR_CPTH_INS ", "", False, True)
            ' Adding a concept to CPTH fills the new column of prices for every existing operator
            ' in the same way.
            Datos.Sql("CREATE TRIGGER TR_CPTH_INS ON CPTH FOR INSERT AS " & _
                    "    SET NOCOUNT ON " & _
                    " INSERT INTO OPEC (OPEOPEC,CLVOPEC,PREOPEC,ARTOPEC) " & _
                    "SELECT CODOPE, CLVCPTH, 0, '' FROM OPE LEFT OUTER JOIN CPTH ON 1=1 " & _
                    "LEFT OUTER JOIN OPEC N ON N.OPEOPEC = CODOPE AND N.CLVOPEC = CLVCPTH WHERE N.OPEOPEC IS NULL ", "", False, True)
        End If
        ' The version is written only after the table, key and triggers are in place.
        MiVersion = VersionNueva
        Datos.Sql("UPDATE VERSION SET VER = '" & VersionNueva & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & VersionNueva & " actualizada"
        Application.DoEvents()

    End Sub

    Sub Version_461_462()
        Dim VersionNueva As String
        Dim I As Integer
        I = Val(Mid$(MiVersion, 3, 3)) + 1
        VersionNueva = Mid$(MiVersion, 1, 2) & Format(I, "000")
        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & VersionNueva & " " & Datos.Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & VersionNueva & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next

        If SqlServer Then
            Dim M As String
            M = "VI_CAS_DAS"
            ' The view is dropped first so that this step can be repeated without CREATE failing.
            Datos.Sql("IF EXISTS (SELECT NAME FROM SYSOBJECTS WHERE NAME = '" & M & "' AND TYPE = 'V') DROP VIEW " & M & " ", "", False, True)
            ' CAS and DAS rows are matched on both type and number, so a DAS row with the same
            ' number but a different type does not join.
            Datos.Sql("CREATE VIEW " & M & " AS SELECT * FROM CAS INNER JOIN DAS ON CAS.TIPCAS = DAS.TIPDAS AND CAS.ASICAS = DAS.ASIDAS ", "", False, True)
        End If

        MiVersion = VersionNueva
        Datos.Sql("UPDATE VERSION SET VER = '" & VersionNueva & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & VersionNueva & " actualizada"
        Application.DoEvents()

    End Sub

    Sub Version_460_461()
        Dim VersionNueva As String
        Dim I As Integer
        I = Val(Mid$(MiVersion, 3, 3)) + 1
        VersionNueva = Mid$(MiVersion, 1, 2) & Format(I, "000")
        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & VersionNueva & " " & Datos.Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & VersionNueva & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next

        If SqlServer Then
            Dim M As String
            M = "VI_CHO_DHO"
            ' Each view is dropped and recreated so that its definition always matches the current
            ' statement.
            Datos.Sql("IF EXISTS (SELECT NAME FROM SYSOBJECTS WHERE NAME = '" & M & "' AND TYPE = 'V') DROP VIEW " & M & " ", "", False, True)
            ' Only CHO rows that have at least one DHO row appear, because the join is INNER.
            Datos.Sql("CREATE VIEW " & M & " AS SELECT * FROM CHO INNER JOIN DHO ON CHO.NUMCHO = DHO.CHODHO ", "", False, True)
            M = "VI_CES_DES"
            Datos.Sql("IF EXISTS (SELECT NAME FROM SYSOBJECTS WHERE NAME = '" & M & "' AND TYPE = 'V') DROP VIEW " & M & " ", "", False, True)
            ' CES and DES are matched only on the article column, so one CES row can join several
            ' DES rows for the same article.
            Datos.Sql("CREATE VIEW " & M & " AS SELECT * FROM CES INNER JOIN DES ON CES.ARTCES = DES.ARTDES ", "", False, True)
        End If

        MiVersion = VersionNueva
        Datos.Sql("UPDATE VERSION SET VER = '" & VersionNueva & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & VersionNueva & " actualizada"
        Application.DoEvents()

    End Sub
End Class
