' Upgrades the database schema one version step per method, and each method adds one to the stored
' version number after applying its changes. Every method follows the same sequence: derive the
' next version from MiVersion, write an X-prefixed copy of the current version into VERSION, show
' progress on the Abriendo label, run its statements through Datos.Sql, then store the new version
' in both MiVersion and VERSION. SqlServer picks between SQL Server statements and those for the
' other backend, and Iniciando7 decides whether failing statements are skipped. No method checks
' its starting version; each adds one to whatever MiVersion holds, so calling steps out of order
' stamps the wrong number. Version_530_531 drops the CAREST table that Version_529_530 creates.
Partial Public Class FR_INICIO
    Inherits Form

    ''' <summary>
    ''' Drops CAREST, adds UNICAJ columns to ART and eight other tables plus DIFPESART to ART, and
    ''' on SQL Server rebuilds eight header-to-detail join views.
    ''' </summary>
    Sub Version_530_531()
        Dim version As String
        Dim fun, Sql As String
        Dim NumVer As Integer
        ' Characters 3 to 5 of MiVersion are the number and the first two a fixed prefix; for
        ' MiVersion "01530", Mid gives "530", NumVer is 531 and version becomes "01531". Format
        ' "000" keeps three digits, so this layout holds only while the number stays below 1000.
        NumVer = Val(Mid(MiVersion, 3, 3)) + 1
        version = Mid(MiVersion, 1, 2) & Format(NumVer, "000")
        ' The stored version gets a leading X before any change runs, and VERSION only receives
        ' the clean new number at the end, so a run that stops partway leaves the X-prefixed value
        ' behind.
        Sql = "UPDATE VERSION SET VER = 'X" & MiVersion & "'"
        Datos.Sql(Sql, "", False, True)
        ' The returned text is only used in the Depura log line.
        fun = Datos_Catalogo_Usuario()
        Depura("Actualizando versión " & MiVersion & " a " & version & " " & fun, False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & version & ". Espere..."
        ' Setting the wait cursor and calling DoEvents lets the label and cursor repaint before
        ' the long run of statements blocks the UI thread.
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        ' On Error Resume Next is active only when this branch runs; with Iniciando7 False, an
        ' exception from any statement leaves the method at once, so MiVersion is not advanced and
        ' VERSION keeps the X-prefixed value.
        If Iniciando7 Then
            On Error Resume Next
        End If

        ' CAREST is the table Version_529_530 creates.
        Sql = "DROP TABLE CAREST"
        Sql = Arregla_Sql(Sql)
        Datos.Sql(Sql, "", False, True)

        ' On SQL Server, DEFAULT without WITH VALUES only fills rows inserted later, so existing
        ' rows get NULL.
        If SqlServer Then
            ' DECIMAL with no precision or scale is DECIMAL(18,0) on SQL Server, so these columns
            ' hold whole numbers there.
            Sql = "ALTER TABLE ART ADD UNICAJART DECIMAL DEFAULT 1"
            Sql = Arregla_Sql(Sql)
            Datos.Sql(Sql, "", False, True)

            Sql = "ALTER TABLE ART ADD DIFPESART DECIMAL DEFAULT 0"
            Sql = Arregla_Sql(Sql)
            Datos.Sql(Sql, "", False, True)

            Sql = "ALTER TABLE DRC ADD UNICAJDRC DECIMAL DEFAULT 1"
            Sql = Arregla_Sql(Sql)
            Datos.Sql(Sql, "", False, True)
            Sql = "ALTER TABLE DPC ADD UNICAJDPC DECIMAL DEFAULT 1"
            Sql = Arregla_Sql(Sql)
            Datos.Sql(Sql, "", False, True)
            Sql = "ALTER TABLE DAC ADD UNICAJDAC DECIMAL DEFAULT 1"
            Sql = Arregla_Sql(Sql)
            Datos.Sql(Sql, "", False, True)
            Sql = "ALTER TABLE DFC ADD UNICAJDFC DECIMAL DEFAULT 1"
            Sql = Arregla_Sql(Sql)
            Datos.Sql(Sql, "", False, True)
            Sql = "ALTER TABLE DRP ADD UNICAJDRP DECIMAL DEFAULT 1"
            Sql = Arregla_Sql(Sql)
            Datos.Sql(Sql, "", False, True)
            Sql = "ALTER TABLE DPP ADD UNICAJDPP DECIMAL DEFAULT 1"
            Sql = Arregla_Sql(Sql)
            Datos.Sql(Sql, "", False, True)
            Sql = "ALTER TABLE DAP ADD UNICAJDAP DECIMAL DEFAULT 1"
            Sql = Arregla_Sql(Sql)
            Datos.Sql(Sql, "", False, True)
            Sql = "ALTER TABLE DFP ADD UNICAJDFP DECIMAL DEFAULT 1"
            Sql = Arregla_Sql(Sql)
            Datos.Sql(Sql, "", False, True)
        Else
            ' Same columns as the SQL Server branch, but no DEFAULT is declared on this backend.
            Sql = "ALTER TABLE ART ADD UNICAJART DECIMAL"
            Sql = Arregla_Sql(Sql)
            Datos.Sql(Sql, "", False, True)

            Sql = "ALTER TABLE ART ADD DIFPESART DECIMAL"
            Sql = Arregla_Sql(Sql)
            Datos.Sql(Sql, "", False, True)

            Sql = "ALTER TABLE DRC ADD UNICAJDRC DECIMAL"
            Sql = Arregla_Sql(Sql)
            Datos.Sql(Sql, "", False, True)
            Sql = "ALTER TABLE DPC ADD UNICAJDPC DECIMAL"
            Sql = Arregla_Sql(Sql)
            Datos.Sql(Sql, "", False, True)
            Sql = "ALTER TABLE DAC ADD UNICAJDAC DECIMAL"
            Sql = Arregla_Sql(Sql)
            Datos.Sql(Sql, "", False, True)
            Sql = "ALTER TABLE DFC ADD UNICAJDFC DECIMAL"
            Sql = Arregla_Sql(Sql)
            Datos.Sql(Sql, "", False, True)
            Sql = "ALTER TABLE DRP ADD UNICAJDRP DECIMAL"
            Sql = Arregla_Sql(Sql)
            Datos.Sql(Sql, "", False, True)
            Sql = "ALTER TABLE DPP ADD UNICAJDPP DECIMAL"
            Sql = Arregla_Sql(Sql)
            Datos.Sql(Sql, "", False, True)
            Sql = "ALTER TABLE DAP ADD UNICAJDAP DECIMAL"
            Sql = Arregla_Sql(Sql)
            Datos.Sql(Sql, "", False, True)
            Sql = "ALTER TABLE DFP ADD UNICAJDFP DECIMAL"
            Sql = Arregla_Sql(Sql)
            Datos.Sql(Sql, "", False, True)
        End If

        ' Each view is dropped first when SYSOBJECTS lists a view of that name, so rerunning the
        ' step replaces it instead of failing on CREATE VIEW. SELECT * over the join works because
        ' every column name ends with its table's suffix, so header and detail columns never share
        ' a name.
        If SqlServer Then
            Dim NomTab As String = "VI_CRC_DRC"
            Sql = "IF EXISTS (SELECT NAME FROM SYSOBJECTS WHERE NAME = '" & NomTab & "' AND TYPE = 'V') DROP VIEW " & NomTab & " "
            Datos.Sql(Sql, "", False, True)
            ' A DRC row joins its CRC row when DOC and TIP match and CDCDRC equals NUMCRC; the
            ' next three views follow the same pattern.
            Sql = "CREATE VIEW " & NomTab & " AS SELECT * FROM CRC INNER JOIN DRC ON CRC.DOCCRC = DRC.DOCDRC AND CRC.TIPCRC = DRC.TIPDRC AND CRC.NUMCRC = DRC.CDCDRC "
            Datos.Sql(Sql, "", False, True)

            NomTab = "VI_CPC_DPC"
            Sql = "IF EXISTS (SELECT NAME FROM SYSOBJECTS WHERE NAME = '" & NomTab & "' AND TYPE = 'V') DROP VIEW " & NomTab & " "
            Datos.Sql(Sql, "", False, True)
            Sql = "CREATE VIEW " & NomTab & " AS SELECT * FROM CPC INNER JOIN DPC ON CPC.DOCCPC = DPC.DOCDPC AND CPC.TIPCPC = DPC.TIPDPC AND CPC.NUMCPC = DPC.CDCDPC "
            Datos.Sql(Sql, "", False, True)

            NomTab = "VI_CAC_DAC"
            Sql = "IF EXISTS (SELECT NAME FROM SYSOBJECTS WHERE NAME = '" & NomTab & "' AND TYPE = 'V') DROP VIEW " & NomTab & " "
            Datos.Sql(Sql, "", False, True)
            Sql = "CREATE VIEW " & NomTab & " AS SELECT * FROM CAC INNER JOIN DAC ON CAC.DOCCAC = DAC.DOCDAC AND CAC.TIPCAC = DAC.TIPDAC AND CAC.NUMCAC = DAC.CDCDAC "
            Datos.Sql(Sql, "", False, True)

            NomTab = "VI_CFC_DFC"
            Sql = "IF EXISTS (SELECT NAME FROM SYSOBJECTS WHERE NAME = '" & NomTab & "' AND TYPE = 'V') DROP VIEW " & NomTab & " "
            Datos.Sql(Sql, "", False, True)
            Sql = "CREATE VIEW " & NomTab & " AS SELECT * FROM CFC INNER JOIN DFC ON CFC.DOCCFC = DFC.DOCDFC AND CFC.TIPCFC = DFC.TIPDFC AND CFC.NUMCFC = DFC.CDCDFC "
            Datos.Sql(Sql, "", False, True)

            NomTab = "VI_CRP_DRP"
            Sql = "IF EXISTS (SELECT NAME FROM SYSOBJECTS WHERE NAME = '" & NomTab & "' AND TYPE = 'V') DROP VIEW " & NomTab & " "
            Datos.Sql(Sql, "", False, True)
            ' The views over the P tables join on the CDP column of the detail table (here CDPDRP)
            ' rather than a CDC column.
            Sql = "CREATE VIEW " & NomTab & " AS SELECT * FROM CRP INNER JOIN DRP ON CRP.DOCCRP = DRP.DOCDRP AND CRP.TIPCRP = DRP.TIPDRP AND CRP.NUMCRP = DRP.CDPDRP "
            Datos.Sql(Sql, "", False, True)

            NomTab = "VI_CPP_DPP"
            Sql = "IF EXISTS (SELECT NAME FROM SYSOBJECTS WHERE NAME = '" & NomTab & "' AND TYPE = 'V') DROP VIEW " & NomTab & " "
            Datos.Sql(Sql, "", False, True)
            Sql = "CREATE VIEW " & NomTab & " AS SELECT * FROM CPP INNER JOIN DPP ON CPP.DOCCPP = DPP.DOCDPP AND CPP.TIPCPP = DPP.TIPDPP AND CPP.NUMCPP = DPP.CDPDPP "
            Datos.Sql(Sql, "", False, True)

            NomTab = "VI_CAP_DAP"
            Sql = "IF EXISTS (SELECT NAME FROM SYSOBJECTS WHERE NAME = '" & NomTab & "' AND TYPE = 'V') DROP VIEW " & NomTab & " "
            Datos.Sql(Sql, "", False, True)
            Sql = "CREATE VIEW " & NomTab & " AS SELECT * FROM CAP INNER JOIN DAP ON CAP.DOCCAP = DAP.DOCDAP AND CAP.TIPCAP = DAP.TIPDAP AND CAP.NUMCAP = DAP.CDPDAP "
            Datos.Sql(Sql, "", False, True)

            NomTab = "VI_CFP_DFP"
            Sql = "IF EXISTS (SELECT NAME FROM SYSOBJECTS WHERE NAME = '" & NomTab & "' AND TYPE = 'V') DROP VIEW " & NomTab & " "
            Datos.Sql(Sql, "", False, True)
            Sql = "CREATE VIEW " & NomTab & " AS SELECT * FROM CFP INNER JOIN DFP ON CFP.DOCCFP = DFP.DOCDFP AND CFP.TIPCFP = DFP.TIPDFP AND CFP.NUMCFP = DFP.CDPDFP "
            Datos.Sql(Sql, "", False, True)
        End If

        ' MiVersion changes first, so the next upgrade method called starts from this version.
        MiVersion = version
        ' Overwrites the X-prefixed marker written at the start, closing the step.
        Sql = "UPDATE VERSION SET VER = '" & version & "'"
        Datos.Sql(Sql, "", False, True)
        Abriendo.Text = "Nueva versión " & version & " actualizada"
        Application.DoEvents()
    End Sub
    ''' <summary>
    ''' Creates the CAREST table keyed on CODCAREST and, on SQL Server, first drops CARTRA when
    ''' Empresa("CARGO") is False.
    ''' </summary>
    Sub Version_529_530()
        Dim version As String
        Dim fun, Sql As String
        Dim NumVer As Integer
        NumVer = Val(Mid(MiVersion, 3, 3)) + 1
        version = Mid(MiVersion, 1, 2) & Format(NumVer, "000")
        ' Same X marker as in the other steps; it is cleared by the UPDATE at the end.
        Sql = "UPDATE VERSION SET VER = 'X" & MiVersion & "'"
        Datos.Sql(Sql, "", False, True)
        fun = Datos_Catalogo_Usuario()
        Depura("Actualizando versión " & MiVersion & " a " & version & " " & fun, False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & version & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then
            On Error Resume Next
        End If

        ' OBJECT_ID with type 'U' returns NULL when no user table named CARTRA exists, so the DROP
        ' runs only when the table is there. The other backend never drops CARTRA.
        If SqlServer And (Not Empresa("CARGO")) Then
            Sql = "IF OBJECT_ID('CARTRA','U') IS NOT NULL DROP TABLE CARTRA"
            Datos.Sql(Sql, "", False, True)
        End If

        ' No existence check precedes this CREATE; if CAREST already exists the statement fails,
        ' which is skipped only when Iniciando7 is True.
        Sql = "CREATE TABLE CAREST ( CODCAREST INT NOT NULL ,  DOCCAREST CHAR(3) NOT NULL ,  TIPCAREST CHAR(1) NOT NULL ,  CDCCAREST INT NOT NULL ,  NRCCAREST INT NOT NULL ,  ESTCAREST CHAR(1) ,  FECCAREST DATE ,  HORCAREST DECIMAL ,  USUCAREST CHAR(10) )  "
        Sql = Arregla_Sql(Sql)
        Datos.Sql(Sql, "", False, True)

        If SqlServer Then
            ' WITH NOCHECK skips validating existing rows, and the new table has none; the
            ' clustered primary key makes CODCAREST unique, as the unique index does on the other
            ' backend.
            Sql = "ALTER TABLE [CAREST] WITH NOCHECK ADD CONSTRAINT [I_CAREST] PRIMARY KEY CLUSTERED ([CODCAREST]) ON [PRIMARY]"
            Datos.Sql(Sql, "", False, True)
        Else
            Sql = "CREATE UNIQUE INDEX [I_CAREST] ON [CAREST]([CODCAREST])"
            Datos.Sql(Sql, "", False, True)
        End If

        MiVersion = version
        Sql = "UPDATE VERSION SET VER = '" & version & "'"
        Datos.Sql(Sql, "", False, True)
        Abriendo.Text = "Nueva versión " & version & " actualizada"
        Application.DoEvents()
    End Sub
    ''' <summary>
    ''' Changes no tables and only advances the stored version by one.
    ''' </summary>
    Sub Version_528_529()
        Dim version As String
        Dim fun, Sql As String
        Dim NumVer As Integer
        ' Same derivation as in the other steps: from "01528" this yields "01529".
        NumVer = Val(Mid(MiVersion, 3, 3)) + 1
        version = Mid(MiVersion, 1, 2) & Format(NumVer, "000")
        Sql = "UPDATE VERSION SET VER = 'X" & MiVersion & "'"
        Datos.Sql(Sql, "", False, True)
        fun = Datos_Catalogo_Usuario()
        Depura("Actualizando versión " & MiVersion & " a " & version & " " & fun, False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & version & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then
            On Error Resume Next
        End If

        MiVersion = version
        Sql = "UPDATE VERSION SET VER = '" & version & "'"
        Datos.Sql(Sql, "", False, True)
        Abriendo.Text = "Nueva versión " & version & " actualizada"
        Application.DoEvents()
    End Sub
    ''' <summary>
    ''' Adds a VARCHAR(50) column to ETI and to FAUETI.
    ''' </summary>
    Sub Version_527_528()
        Dim version As String
        Dim fun, Sql As String
        Dim NumVer As Integer
        NumVer = Val(Mid(MiVersion, 3, 3)) + 1
        version = Mid(MiVersion, 1, 2) & Format(NumVer, "000")
        Sql = "UPDATE VERSION SET VER = 'X" & MiVersion & "'"
        Datos.Sql(Sql, "", False, True)
        fun = Datos_Catalogo_Usuario()
        Depura("Actualizando versión " & MiVersion & " a " & version & " " & fun, False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & version & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then
            On Error Resume Next
        End If

        Sql = "ALTER TABLE ETI ADD PAIETI VARCHAR(50)"
        Sql = Arregla_Sql(Sql)
        Datos.Sql(Sql, "", False, True)

        Sql = "ALTER TABLE FAUETI ADD PAIFAUETI VARCHAR(50)"
        Sql = Arregla_Sql(Sql)
        Datos.Sql(Sql, "", False, True)

        MiVersion = version
        Sql = "UPDATE VERSION SET VER = '" & version & "'"
        Datos.Sql(Sql, "", False, True)
        Abriendo.Text = "Nueva versión " & version & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Moves six pairs of columns out of MAQ into rows of the new MAQINM table, one row per pair
    ''' that holds data, then drops the old columns.
    ''' </summary>
    Sub Version_526_527()
        Dim version As String
        Dim fun, Sql As String
        Dim NumVer As Integer
        ' For MiVersion "01526", NumVer is 527 and version becomes "01527".
        NumVer = Val(Mid(MiVersion, 3, 3)) + 1
        version = Mid(MiVersion, 1, 2) & Format(NumVer, "000")
        Sql = "UPDATE VERSION SET VER = 'X" & MiVersion & "'"
        Datos.Sql(Sql, "", False, True)
        fun = Datos_Catalogo_Usuario()
        Depura("Actualizando versión " & MiVersion & " a " & version & " " & fun, False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & version & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then
            On Error Resume Next
        End If

        ' A MAQINM row is identified by the MAQ code in MAQMAQINM together with the slot number in
        ' LINMAQINM.
        Sql = "CREATE TABLE MAQINM ( MAQMAQINM INT NOT NULL ,  LINMAQINM INT NOT NULL ,  INMMAQINM CHAR(10) ,  GASMAQINM CHAR(10) )  "
        Sql = Arregla_Sql(Sql)
        Datos.Sql(Sql, "", False, True)
        If SqlServer Then
            ' The key spans both columns, so one MAQ code can have up to six rows, one per slot
            ' number.
            Sql = "ALTER TABLE [MAQINM] WITH NOCHECK ADD CONSTRAINT [I_MAQINM] PRIMARY KEY CLUSTERED ([MAQMAQINM],[LINMAQINM]) ON [PRIMARY]"
            Datos.Sql(Sql, "", False, True)
        Else
            Sql = "CREATE UNIQUE INDEX [I_MAQINM] ON [MAQINM]([MAQMAQINM],[LINMAQINM])"
            Datos.Sql(Sql, "", False, True)
        End If

        ' Both backends copy the old columns into MAQINM before the DROP COLUMN statements below,
        ' which run on both backends. The copies must come before the drops.
        If SqlServer Then
            ' Each INSERT copies one pair and tags it with a fixed slot number from 10 to 60, so
            ' rows copied from one MAQ row never clash on the key. A pair is copied when either
            ' column is non-empty; a MAQ row with INMMAQ and IN3MAQ filled and the other pairs
            ' empty gets rows with slots 10 and 30 only. ISNULL makes NULL count as empty.
            Sql = "INSERT INTO MAQINM SELECT CODMAQ, 10, INMMAQ, GASMAQ FROM MAQ WHERE ISNULL(INMMAQ,'') <> '' OR ISNULL(GASMAQ,'') <> ''"
            Datos.Sql(Sql, "", False, True)
            Sql = "INSERT INTO MAQINM SELECT CODMAQ, 20, IN2MAQ, GA2MAQ FROM MAQ WHERE ISNULL(IN2MAQ,'') <> '' OR ISNULL(GA2MAQ,'') <> ''"
            Datos.Sql(Sql, "", False, True)
            Sql = "INSERT INTO MAQINM SELECT CODMAQ, 30, IN3MAQ, GA3MAQ FROM MAQ WHERE ISNULL(IN3MAQ,'') <> '' OR ISNULL(GA3MAQ,'') <> ''"
            Datos.Sql(Sql, "", False, True)
            Sql = "INSERT INTO MAQINM SELECT CODMAQ, 40, IN4MAQ, GA4MAQ FROM MAQ WHERE ISNULL(IN4MAQ,'') <> '' OR ISNULL(GA4MAQ,'') <> ''"
            Datos.Sql(Sql, "", False, True)
            Sql = "INSERT INTO MAQINM SELECT CODMAQ, 50, IN5MAQ, GA5MAQ FROM MAQ WHERE ISNULL(IN5MAQ,'') <> '' OR ISNULL(GA5MAQ,'') <> ''"
            Datos.Sql(Sql, "", False, True)
            Sql = "INSERT INTO MAQINM SELECT CODMAQ, 60, IN6MAQ, GA6MAQ FROM MAQ WHERE ISNULL(IN6MAQ,'') <> '' OR ISNULL(GA6MAQ,'') <> ''"
            Datos.Sql(Sql, "", False, True)
        Else
            ' Without ISNULL, a NULL column makes its <> '' comparison unknown, which WHERE treats
            ' as not true, so the same rows qualify as in the SQL Server branch.
            Sql = "INSERT INTO MAQINM SELECT CODMAQ, 10, INMMAQ, GASMAQ FROM MAQ WHERE INMMAQ <> '' OR GASMAQ <> ''"
            Datos.Sql(Sql, "", False, True)
            Sql = "INSERT INTO MAQINM SELECT CODMAQ, 20, IN2MAQ, GA2MAQ FROM MAQ WHERE IN2MAQ <> '' OR GA2MAQ <> ''"
            Datos.Sql(Sql, "", False, True)
            Sql = "INSERT INTO MAQINM SELECT CODMAQ, 30, IN3MAQ, GA3MAQ FROM MAQ WHERE IN3MAQ <> '' OR GA3MAQ <> ''"
            Datos.Sql(Sql, "", False, True)
            Sql = "INSERT INTO MAQINM SELECT CODMAQ, 40, IN4MAQ, GA4MAQ FROM MAQ WHERE IN4MAQ <> '' OR GA4MAQ <> ''"
            Datos.Sql(Sql, "", False, True)
            Sql = "INSERT INTO MAQINM SELECT CODMAQ, 50, IN5MAQ, GA5MAQ FROM MAQ WHERE IN5MAQ <> '' OR GA5MAQ <> ''"
            Datos.Sql(Sql, "", False, True)
            Sql = "INSERT INTO MAQINM SELECT CODMAQ, 60, IN6MAQ, GA6MAQ FROM MAQ WHERE IN6MAQ <> '' OR GA6MAQ <> ''"
            Datos.Sql(Sql, "", False, True)
        End If

        ' After these drops the pair values exist only in MAQINM, with slot 10 holding INMMAQ and
        ' GASMAQ and slot 60 holding IN6MAQ and GA6MAQ.
        Sql = "ALTER TABLE MAQ DROP COLUMN INMMAQ"
        Datos.Sql(Sql, "", False, True)
        Sql = "ALTER TABLE MAQ DROP COLUMN GASMAQ"
        Datos.Sql(Sql, "", False, True)
        Sql = "ALTER TABLE MAQ DROP COLUMN IN2MAQ"
        Datos.Sql(Sql, "", False, True)
        Sql = "ALTER TABLE MAQ DROP COLUMN GA2MAQ"
        Datos.Sql(Sql, "", False, True)
        Sql = "ALTER TABLE MAQ DROP COLUMN IN3MAQ"
        Datos.Sql(Sql, "", False, True)
        Sql = "ALTER TABLE MAQ DROP COLUMN GA3MAQ"
        Datos.Sql(Sql, "", False, True)
        Sql = "ALTER TABLE MAQ DROP COLUMN IN4MAQ"
        Datos.Sql(Sql, "", False, True)
        Sql = "ALTER TABLE MAQ DROP COLUMN GA4MAQ"
        Datos.Sql(Sql, "", False, True)
        Sql = "ALTER TABLE MAQ DROP COLUMN IN5MAQ"
        Datos.Sql(Sql, "", False, True)
        Sql = "ALTER TABLE MAQ DROP COLUMN GA5MAQ"
        Datos.Sql(Sql, "", False, True)
        Sql = "ALTER TABLE MAQ DROP COLUMN IN6MAQ"
        Datos.Sql(Sql, "", False, True)
        Sql = "ALTER TABLE MAQ DROP COLUMN GA6MAQ"
        Datos.Sql(Sql, "", False, True)

        ' Reached after the drops, so the new version is recorded only once MAQ has lost its old
        ' columns, or once their errors were skipped under Iniciando7.
        MiVersion = version
        Sql = "UPDATE VERSION SET VER = '" & version & "'"
        Datos.Sql(Sql, "", False, True)
        Abriendo.Text = "Nueva versión " & version & " actualizada"
        Application.DoEvents()
    End Sub

End Class
