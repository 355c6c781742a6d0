' Each public method moves the database schema forward by one version step, and all of them follow
' the same sequence. Each derives the target version from the shared MiVersion string and stores
' the current version with an X prefix in the VERSION table. It then logs the step through Depura,
' shows progress in Abriendo, and runs that step's DDL and parameter inserts through Sql, most of
' them first passed through Arregla_Sql. Finally it updates MiVersion and writes the clean target
' version back. Because every method only adds one to whatever MiVersion holds, regardless of its
' own name, the caller must run them in ascending order starting from the stored version.
Imports Meltavia.Comun_Publico
Partial Public Class FR_INICIO
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Step that adds SII columns to CAS, widens LOCART and LOCARA, creates the AGRU table with its
    ''' key, adds TC1, CLI and CFC columns, and seeds company registry parameters in PAR.
    ''' </summary>
    Public Sub Version_1032_1033()
        Dim miversion_dest As String

        ' Characters 3 to 6 of MiVersion are read as the numeric part and incremented, while the
        ' first two characters are kept as a prefix. For example, "AB1032" gives 1033 and a target
        ' of "AB1033". If those characters are not numeric, Val returns 0 and the target becomes
        ' prefix plus "0001".
        Dim nueva_versio As Integer = Val(Mid(MiVersion, 3, 4)) + 1
        miversion_dest = Mid(MiVersion, 1, 2) + Format(nueva_versio, "0000")

        ' Storing the version with an X prefix marks the upgrade as in progress. If the step stops
        ' before the final update, VERSION keeps the X-prefixed value instead of a plain version
        ' string.
        Sql("UPDATE VERSION SET VER = 'X" + MiVersion + "'", "", False, True)

        Depura("Actualizando versión " + MiVersion + " a " + miversion_dest + " " + Datos_Catalogo_Usuario(), False)

        Abriendo.Text = "(" + Comun_Publico.Glo_Catalogo + ") Actualizando versión " + MiVersion + " a " + miversion_dest + ". Espere..."

        ' The wait cursor and DoEvents let the label text repaint before the statements below
        ' block the UI thread.
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        ' On Error Resume Next is enabled only when Iniciando7 is true. While it is active, a
        ' runtime error in any later statement continues at the next line. Otherwise errors
        ' propagate to the caller and the final version update is not reached.
        If Iniciando7 Then
            On Error Resume Next
        End If

        Dim sqlF As String

        sqlF = "ALTER TABLE CAS ADD SIISNCAS CHAR(1)"
        ' Statements that go through Arregla_Sql are rewritten before Sql runs them. The bracketed
        ' constraint and index statements further down are sent unchanged.
        Sql(Arregla_Sql(sqlF), "", False, True)
        sqlF = "ALTER TABLE CAS ADD SIIFECCAS DATE"
        Sql(Arregla_Sql(sqlF), "", False, True)

        sqlF = "ALTER TABLE ART ALTER COLUMN LOCART VARCHAR(40)"
        Sql(Arregla_Sql(sqlF), "", False, True)

        sqlF = "ALTER TABLE ARA ALTER COLUMN LOCARA VARCHAR(40)"
        Sql(Arregla_Sql(sqlF), "", False, True)

        ' AGRUART is added here only on SQL Server, and only when Se_Sustituye_Tabla reports that
        ' ART is not being replaced. On other engines this step does not add the column.
        If SqlServer And Not Se_Sustituye_Tabla("ART") Then
            sqlF = "ALTER TABLE ART ADD AGRUART VARCHAR(10)"
            Sql(Arregla_Sql(sqlF), "", False, True)
        End If
        ' AGRU is created with both columns NOT NULL, which the primary key below requires for
        ' CODAGRU.
        sqlF = "CREATE TABLE AGRU ( CODAGRU VARCHAR(10) NOT NULL ,  NOMAGRU VARCHAR(65) NOT NULL )"
        Sql(Arregla_Sql(sqlF), "", False, True)
        ' The uniqueness of CODAGRU is enforced under the same name I_AGRU in both branches. SQL
        ' Server gets a clustered primary key, and other engines get a unique index.
        If SqlServer Then
            sqlF = "ALTER TABLE [AGRU] WITH NOCHECK ADD CONSTRAINT [I_AGRU] PRIMARY KEY CLUSTERED ([CODAGRU]) ON [PRIMARY]"
            Sql(sqlF, "", False, True)
        Else
            sqlF = "CREATE UNIQUE INDEX [I_AGRU] ON [AGRU]([CODAGRU])"
            Sql(sqlF, "", False, True)
        End If



        ' Adding a NOT NULL column to a table that already has rows needs a DEFAULT to fill those
        ' rows. Here existing TC1 rows receive an empty string in DMARTC1 and 'ZZZZZ' in HMARTC1.
        sqlF = "ALTER TABLE TC1 ADD DMARTC1 CHAR(5) NOT NULL DEFAULT ''"
        Sql(Arregla_Sql(sqlF), "", False, True)

        sqlF = "ALTER TABLE TC1 ADD HMARTC1 CHAR(5) NOT NULL DEFAULT 'ZZZZZ'"
        Sql(Arregla_Sql(sqlF), "", False, True)

        sqlF = "ALTER TABLE CLI ADD EFACTUCLI CHAR(1)"
        Sql(Arregla_Sql(sqlF), "", False, True)
        sqlF = "ALTER TABLE CFC ADD EFACTUCFC CHAR(1)"
        Sql(Arregla_Sql(sqlF), "", False, True)

        ' These inserts run without an existence check. Each one adds a parameter row in category
        ' EMPRE, with USUPAR 'XTODOS' and the initial VALPAR shown.
        Sql("INSERT INTO PAR (CODPAR,VALPAR,NOMPAR,USUPAR,CATPAR) VALUES ('EMPLIB', 'X', 'Inscripción en Registro Mercantil: Libro', 'XTODOS', 'EMPRE')", "", False, True)
        Sql("INSERT INTO PAR (CODPAR,VALPAR,NOMPAR,USUPAR,CATPAR) VALUES ('EMPREG', 'XXXXXXXXXX', 'Inscripción en Registro Mercantil: Registro de', 'XTODOS', 'EMPRE')", "", False, True)
        Sql("INSERT INTO PAR (CODPAR,VALPAR,NOMPAR,USUPAR,CATPAR) VALUES ('EMPHOJ', 'X', 'Inscripción en Registro Mercantil: Hoja', 'XTODOS', 'EMPRE')", "", False, True)
        Sql("INSERT INTO PAR (CODPAR,VALPAR,NOMPAR,USUPAR,CATPAR) VALUES ('EMPFOL', 'X', 'Inscripción en Registro Mercantil: Folio', 'XTODOS', 'EMPRE')", "", False, True)
        Sql("INSERT INTO PAR (CODPAR,VALPAR,NOMPAR,USUPAR,CATPAR) VALUES ('EMPSEC', 'X', 'Inscripción en Registro Mercantil: Sección', 'XTODOS', 'EMPRE')", "", False, True)
        Sql("INSERT INTO PAR (CODPAR,VALPAR,NOMPAR,USUPAR,CATPAR) VALUES ('EMPVOL', 'X', 'Inscripción en Registro Mercantil: Volumen', 'XTODOS', 'EMPRE')", "", False, True)

        Sql("INSERT INTO PAR (CODPAR,VALPAR,NOMPAR,USUPAR,CATPAR) VALUES ('EMPCNOCNAE', '00000', 'CNO/CNAE Asignado por el INE', 'XTODOS', 'EMPRE')", "", False, True)
        Sql("INSERT INTO PAR (CODPAR,VALPAR,NOMPAR,USUPAR,CATPAR) VALUES ('EMPCPOBINE', 'XXXXX', 'Código de Población asignado por el INE', 'XTODOS', 'EMPRE')", "", False, True)


        ' Existing CLI rows get 'J' in the new NOT NULL PTCCLI column through its default.
        sqlF = "ALTER TABLE CLI ADD PTCCLI CHAR(1) NOT NULL DEFAULT 'J'"
        Sql(Arregla_Sql(sqlF), "", False, True)

        ' MiVersion is updated before the VERSION row is written, so the next step method computes
        ' its target from this new value.
        MiVersion = miversion_dest
        ' Overwrites the X-prefixed marker, so the stored version is clean again only when the
        ' whole step has run.
        Sql("UPDATE VERSION SET VER = '" + miversion_dest + "'", "", False, True)
        Abriendo.Text = "Nueva versión " + miversion_dest + " actualizada"
        Application.DoEvents()

    End Sub
    ''' <summary>
    ''' Step that adds two date columns to CRC and three document-reference columns to CLA.
    ''' </summary>
    Public Sub Version_1031_1032()
        Dim miversion_dest As String

        Dim nueva_versio As Integer = Val(Mid(MiVersion, 3, 4)) + 1
        miversion_dest = Mid(MiVersion, 1, 2) + Format(nueva_versio, "0000")

        Sql("UPDATE VERSION SET VER = 'X" + MiVersion + "'", "", False, True)

        Depura("Actualizando versión " + MiVersion + " a " + miversion_dest + " " + Datos_Catalogo_Usuario(), False)

        Abriendo.Text = "(" + Comun_Publico.Glo_Catalogo + ") Actualizando versión " + MiVersion + " a " + miversion_dest + ". Espere..."

        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then
            On Error Resume Next
        End If


        Dim sqlF As String
        sqlF = "ALTER TABLE CRC ADD FEICLACRC DATE"
        Sql(Arregla_Sql(sqlF), "", False, True)
        sqlF = "ALTER TABLE CRC ADD FEFCLACRC DATE"
        Sql(Arregla_Sql(sqlF), "", False, True)

        sqlF = "ALTER TABLE CLA ADD DOCCRCCLA CHAR(3)"
        Sql(Arregla_Sql(sqlF), "", False, True)
        sqlF = "ALTER TABLE CLA ADD TIPCRCCLA CHAR(1)"
        Sql(Arregla_Sql(sqlF), "", False, True)
        sqlF = "ALTER TABLE CLA ADD NUMCRCCLA INT"
        Sql(Arregla_Sql(sqlF), "", False, True)


        MiVersion = miversion_dest
        Sql("UPDATE VERSION SET VER = '" + miversion_dest + "'", "", False, True)
        Abriendo.Text = "Nueva versión " + miversion_dest + " actualizada"
        Application.DoEvents()

    End Sub
    ''' <summary>
    ''' Step that adds DEBDAS and HABDAS to DAS.
    ''' </summary>
    Public Sub Version_1030_1031()
        Dim miversion_dest As String

        Dim nueva_versio As Integer = Val(Mid(MiVersion, 3, 4)) + 1
        miversion_dest = Mid(MiVersion, 1, 2) + Format(nueva_versio, "0000")

        Sql("UPDATE VERSION SET VER = 'X" + MiVersion + "'", "", False, True)

        Depura("Actualizando versión " + MiVersion + " a " + miversion_dest + " " + Datos_Catalogo_Usuario(), False)

        Abriendo.Text = "(" + Comun_Publico.Glo_Catalogo + ") Actualizando versión " + MiVersion + " a " + miversion_dest + ". Espere..."

        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then
            On Error Resume Next
        End If


        Dim sqlF As String
        ' DECIMAL is declared without precision or scale, so the engine's default applies; on SQL
        ' Server that is DECIMAL(18,0), which holds no fractional part.
        sqlF = "ALTER TABLE DAS ADD DEBDAS DECIMAL"
        Sql(Arregla_Sql(sqlF), "", False, True)

        sqlF = "ALTER TABLE DAS ADD HABDAS DECIMAL"
        Sql(Arregla_Sql(sqlF), "", False, True)


        MiVersion = miversion_dest
        Sql("UPDATE VERSION SET VER = '" + miversion_dest + "'", "", False, True)
        Abriendo.Text = "Nueva versión " + miversion_dest + " actualizada"
        Application.DoEvents()

    End Sub
    ''' <summary>
    ''' Step that widens four POB text columns to 200 characters, adds BLQCLIARA, and changes
    ''' several quantity and weight columns in DPP, DPC, DCO and DPL to DECIMAL(19,6).
    ''' </summary>
    Public Sub Version_1029_1030()
        Dim miversion_dest As String


        Dim nueva_versio As Integer = Val(Mid(MiVersion, 3, 4)) + 1
        miversion_dest = Mid(MiVersion, 1, 2) + Format(nueva_versio, "0000")

        Sql("UPDATE VERSION SET VER = 'X" + MiVersion + "'", "", False, True)

        Depura("Actualizando versión " + MiVersion + " a " + miversion_dest + " " + Datos_Catalogo_Usuario(), False)

        Abriendo.Text = "(" + Comun_Publico.Glo_Catalogo + ") Actualizando versión " + MiVersion + " a " + miversion_dest + ". Espere..."

        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then
            On Error Resume Next
        End If


        Dim sqlF As String

        sqlF = "ALTER TABLE POB ALTER COLUMN CPTPOB VARCHAR(200)"
        Sql(Arregla_Sql(sqlF), "", False, True)
        sqlF = "ALTER TABLE POB ALTER COLUMN TE1POB VARCHAR(200)"
        Sql(Arregla_Sql(sqlF), "", False, True)
        sqlF = "ALTER TABLE POB ALTER COLUMN TE2POB VARCHAR(200)"
        Sql(Arregla_Sql(sqlF), "", False, True)
        sqlF = "ALTER TABLE POB ALTER COLUMN TE3POB VARCHAR(200)"
        Sql(Arregla_Sql(sqlF), "", False, True)

        ' BLQCLIARA is added only when Se_Sustituye_Tabla reports that ARA is not being replaced.
        If Not Se_Sustituye_Tabla("ARA") Then
            sqlF = "ALTER TABLE ARA ADD BLQCLIARA CHAR(1)"
            Sql(Arregla_Sql(sqlF), "", False, True)
        End If

        Dim RecF As System.Data.DataRow

        ' New_row supplies a DataRow whose Table exposes DPP's columns. IndexOf returns -1 when
        ' A_CANRDPP is absent, in which case the whole group is skipped. Only that one column is
        ' checked before all eight ALTERs run.
        RecF = New_row("DPP")
        If RecF.Table.Columns.IndexOf("A_CANRDPP") <> -1 Then

            sqlF = "ALTER TABLE DPP ALTER COLUMN A_CANRDPP DECIMAL(19,6)"
            Sql(Arregla_Sql(sqlF), "", False, True)
            sqlF = "ALTER TABLE DPP ALTER COLUMN A_PCAJDPP DECIMAL(19,6)"
            Sql(Arregla_Sql(sqlF), "", False, True)

            sqlF = "ALTER TABLE DPP ALTER COLUMN A_PENVDPP DECIMAL(19,6)"
            Sql(Arregla_Sql(sqlF), "", False, True)
            sqlF = "ALTER TABLE DPP ALTER COLUMN A_PESRDPP DECIMAL(19,6)"
            Sql(Arregla_Sql(sqlF), "", False, True)

            sqlF = "ALTER TABLE DPP ALTER COLUMN A_PESVDPP DECIMAL(19,6)"
            Sql(Arregla_Sql(sqlF), "", False, True)
            sqlF = "ALTER TABLE DPP ALTER COLUMN A_PVORIDPP DECIMAL(19,6)"
            Sql(Arregla_Sql(sqlF), "", False, True)

            sqlF = "ALTER TABLE DPP ALTER COLUMN A_TARADPP DECIMAL(19,6)"
            Sql(Arregla_Sql(sqlF), "", False, True)
            sqlF = "ALTER TABLE DPP ALTER COLUMN F_PESBDPP DECIMAL(19,6)"
            Sql(Arregla_Sql(sqlF), "", False, True)

        End If

        ' The same probe is applied to DPC. A_PESNDPC decides whether its three columns are
        ' altered.
        RecF = New_row("DPC")
        If RecF.Table.Columns.IndexOf("A_PESNDPC") <> -1 Then

            sqlF = "ALTER TABLE DPC ALTER COLUMN A_PESNDPC DECIMAL(19,6)"
            Sql(Arregla_Sql(sqlF), "", False, True)

            sqlF = "ALTER TABLE DPC ALTER COLUMN A_TARADPC DECIMAL(19,6)"
            Sql(Arregla_Sql(sqlF), "", False, True)

            sqlF = "ALTER TABLE DPC ALTER COLUMN F_PESBDPC DECIMAL(19,6)"
            Sql(Arregla_Sql(sqlF), "", False, True)
        End If


        ' DCO and DPL are altered without any column probe.
        sqlF = "ALTER TABLE DCO ALTER COLUMN LC1DCO DECIMAL(19,6)"
        Sql(Arregla_Sql(sqlF), "", False, True)

        sqlF = "ALTER TABLE DPL ALTER COLUMN MT2DPL DECIMAL(19,6)"
        Sql(Arregla_Sql(sqlF), "", False, True)
        sqlF = "ALTER TABLE DPL ALTER COLUMN PESDPL DECIMAL(19,6)"
        Sql(Arregla_Sql(sqlF), "", False, True)

        MiVersion = miversion_dest
        Sql("UPDATE VERSION SET VER = '" + miversion_dest + "'", "", False, True)
        Abriendo.Text = "Nueva versión " + miversion_dest + " actualizada"
        Application.DoEvents()

    End Sub
    ''' <summary>
    ''' Step that adds DIEAGV to AGV, turns the HTLV and TLV unique indexes into clustered primary
    ''' keys, and widens four CFA columns.
    ''' </summary>
    Public Sub Version_1028_1029()
        Dim miversion_dest As String


        Dim nueva_versio As Integer = Val(Mid(MiVersion, 3, 4)) + 1
        miversion_dest = Mid(MiVersion, 1, 2) + Format(nueva_versio, "0000")

        Sql("UPDATE VERSION SET VER = 'X" + MiVersion + "'", "", False, True)

        Depura("Actualizando versión " + MiVersion + " a " + miversion_dest + " " + Datos_Catalogo_Usuario(), False)

        Abriendo.Text = "(" + Comun_Publico.Glo_Catalogo + ") Actualizando versión " + MiVersion + " a " + miversion_dest + ". Espere..."

        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then
            On Error Resume Next
        End If

        Dim sqlF As String


        ' NOVEDADES EN ESTA VERSIÓN
        sqlF = "ALTER TABLE AGV ADD DIEAGV INTEGER NOT NULL DEFAULT '1'"
        Sql(sqlF, "", False, True)

        ' The preceding steps created I_HTLV and I_TLV as unique indexes that include the DIE
        ' column. This step drops each index and re-adds it as a clustered primary key over the
        ' same columns. The drop must come first because the constraint reuses the index name.
        sqlF = "DROP INDEX HTLV.I_HTLV"
        Sql(Arregla_Sql(sqlF), "", False, True)
        sqlF = "ALTER TABLE [HTLV] WITH NOCHECK ADD CONSTRAINT [I_HTLV] PRIMARY KEY CLUSTERED ([CLIHTLV],[DIEHTLV],[LINHTLV]) ON [PRIMARY]"
        Sql(sqlF, "", False, True)
        sqlF = "DROP INDEX TLV.I_TLV"
        Sql(Arregla_Sql(sqlF), "", False, True)
        sqlF = "ALTER TABLE [TLV] WITH NOCHECK ADD CONSTRAINT [I_TLV] PRIMARY KEY CLUSTERED ([CLITLV],[DIETLV]) ON [PRIMARY]"
        Sql(sqlF, "", False, True)

        ' The CFA columns are widened to VARCHAR(40), sent directly without Arregla_Sql.
        sqlF = "ALTER TABLE CFA ALTER COLUMN CERTDOCFA VARCHAR(40)"
        Sql(sqlF, "", False, True)
        sqlF = "ALTER TABLE CFA ALTER COLUMN ACTADOCFA VARCHAR(40)"
        Sql(sqlF, "", False, True)
        sqlF = "ALTER TABLE CFA ALTER COLUMN CERTCFA VARCHAR(40)"
        Sql(sqlF, "", False, True)
        sqlF = "ALTER TABLE CFA ALTER COLUMN PARMATCFA VARCHAR(40)"
        Sql(sqlF, "", False, True)


        MiVersion = miversion_dest
        Sql("UPDATE VERSION SET VER = '" + miversion_dest + "'", "", False, True)
        Abriendo.Text = "Nueva versión " + miversion_dest + " actualizada"
        Application.DoEvents()

    End Sub
    ''' <summary>
    ''' Step that adds DIEHTLV to HTLV and rebuilds the I_HTLV key to include it.
    ''' </summary>
    Public Sub Version_1027_1028()
        Dim miversion_dest As String


        Dim nueva_versio As Integer = Val(Mid(MiVersion, 3, 4)) + 1
        miversion_dest = Mid(MiVersion, 1, 2) + Format(nueva_versio, "0000")

        Sql("UPDATE VERSION SET VER = 'X" + MiVersion + "'", "", False, True)

        Depura("Actualizando versión " + MiVersion + " a " + miversion_dest + " " + Datos_Catalogo_Usuario(), False)

        Abriendo.Text = "(" + Comun_Publico.Glo_Catalogo + ") Actualizando versión " + MiVersion + " a " + miversion_dest + ". Espere..."

        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then
            On Error Resume Next
        End If


        ' NOVEDADES EN ESTA VERSIÓN
        Sql("ALTER TABLE HTLV ADD DIEHTLV INTEGER NOT NULL DEFAULT '1'", "", False, True)
        ' Runs after DIEHTLV is added, so the rebuilt unique index can include it. Rows for the
        ' same CLIHTLV and LINHTLV can then differ by DIEHTLV, and existing rows all start at 1.
        Sql("ALTER TABLE [HTLV] DROP CONSTRAINT [I_HTLV]", "", False, True)
        Sql("CREATE UNIQUE INDEX [I_HTLV] ON [HTLV]([CLIHTLV],[DIEHTLV],[LINHTLV])", "", False, True)


        MiVersion = miversion_dest
        Sql("UPDATE VERSION SET VER = '" + miversion_dest + "'", "", False, True)
        Abriendo.Text = "Nueva versión " + miversion_dest + " actualizada"
        Application.DoEvents()

    End Sub
    ''' <summary>
    ''' Step that adds SII columns to CFC and CFP, adds DIETLV to TLV with a rebuilt key, and adds
    ''' two integer columns to ALM.
    ''' </summary>
    Public Sub Version_1026_1027()
        Dim miversion_dest As String


        Dim nueva_versio As Integer = Val(Mid(MiVersion, 3, 4)) + 1
        miversion_dest = Mid(MiVersion, 1, 2) + Format(nueva_versio, "0000")

        Sql("UPDATE VERSION SET VER = 'X" + MiVersion + "'", "", False, True)

        Depura("Actualizando versión " + MiVersion + " a " + miversion_dest + " " + Datos_Catalogo_Usuario(), False)

        Abriendo.Text = "(" + Comun_Publico.Glo_Catalogo + ") Actualizando versión " + MiVersion + " a " + miversion_dest + ". Espere..."

        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then
            On Error Resume Next
        End If

        Dim sqlF As String


        ' NOVEDADES EN ESTA VERSIÓN
        sqlF = "ALTER TABLE CFC ADD SIISNCFC CHAR(1)"
        Sql(Arregla_Sql(sqlF), "", False, True)

        sqlF = "ALTER TABLE CFC ADD SIIFECCFC DATE"
        Sql(Arregla_Sql(sqlF), "", False, True)

        sqlF = "ALTER TABLE CFP ADD SIISNCFP CHAR(1)"
        Sql(Arregla_Sql(sqlF), "", False, True)

        sqlF = "ALTER TABLE CFP ADD SIIFECCFP DATE"
        Sql(Arregla_Sql(sqlF), "", False, True)

        ' DIETLV is added before I_TLV is dropped and recreated over CLITLV and DIETLV. Existing
        ' rows default to 1, so they stay unique as long as CLITLV alone was unique before.
        sqlF = "ALTER TABLE TLV ADD DIETLV INTEGER NOT NULL DEFAULT '1'"
        Sql(Arregla_Sql(sqlF), "", False, True)
        Sql("ALTER TABLE [TLV] DROP CONSTRAINT [I_TLV]", "", False, True)
        Sql("CREATE UNIQUE INDEX [I_TLV] ON [TLV]([CLITLV],[DIETLV])", "", False, True)

        ' These two nullable ALM columns are sent directly without Arregla_Sql.
        Sql("ALTER TABLE ALM ADD CLIDIEALM INTEGER", "", False, True)
        Sql("ALTER TABLE ALM ADD CODDIEALM INTEGER", "", False, True)


        MiVersion = miversion_dest
        Sql("UPDATE VERSION SET VER = '" + miversion_dest + "'", "", False, True)
        Abriendo.Text = "Nueva versión " + miversion_dest + " actualizada"
        Application.DoEvents()

    End Sub
    ''' <summary>
    ''' Step that adds the integer column EMBCRP to CRP.
    ''' </summary>
    Public Sub Version_1025_1026()
        Dim miversion_dest As String


        Dim nueva_versio As Integer = Val(Mid(MiVersion, 3, 4)) + 1
        miversion_dest = Mid(MiVersion, 1, 2) + Format(nueva_versio, "0000")

        Sql("UPDATE VERSION SET VER = 'X" + MiVersion + "'", "", False, True)

        Depura("Actualizando versión " + MiVersion + " a " + miversion_dest + " " + Datos_Catalogo_Usuario(), False)

        Abriendo.Text = "(" + Comun_Publico.Glo_Catalogo + ") Actualizando versión " + MiVersion + " a " + miversion_dest + ". Espere..."

        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then
            On Error Resume Next
        End If

        Dim sqlF As String


        ' NOVEDADES EN ESTA VERSIÓN

        sqlF = "ALTER TABLE CRP ADD EMBCRP INTEGER"
        ' EMBCRP is nullable and has no default, so existing CRP rows hold NULL in it.
        Sql(Arregla_Sql(sqlF), "", False, True)

        MiVersion = miversion_dest
        Sql("UPDATE VERSION SET VER = '" + miversion_dest + "'", "", False, True)
        Abriendo.Text = "Nueva versión " + miversion_dest + " actualizada"
        Application.DoEvents()

    End Sub
End Class
