' Upgrades the database schema one version at a time, with one method per step from 504→505 up to
' 507→508. Every method follows the same sequence. It derives the next version from MiVersion and
' writes the current version to VERSION with an "X" prefix. It then reports progress through
' Depura and the Abriendo label, and on SQL Server or any engine runs the step's DDL through
' Datos.Sql. Finally it stores the new version in both MiVersion and the VERSION table. Each step
' computes its target from the MiVersion left by the previous one, so the steps chain correctly
' only when run in ascending order.
Partial Public Class FR_INICIO
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Only drops and recreates the eight header/detail join views, and only on SQL Server; on
    ''' other engines the method just advances the version number.
    ''' </summary>
    Public Sub Version_507_508()
        Dim Version_Nueva As String
        Dim i As Integer
        ' Val reads the numeric prefix of characters 3–5 of MiVersion; for example, "AB507" gives
        ' 507, so i = 508. Non-numeric text there makes Val return 0, which gives i = 1.
        i = Val(Mid(MiVersion, 3, 3)) + 1
        ' Keeps the first two characters and pads the new number to three digits, so "AB507"
        ' becomes "AB508" and i = 8 would give "008".
        Version_Nueva = Mid(MiVersion, 1, 2) + Format(i, "000")
        ' Marks an upgrade in progress by storing the old version with an "X" prefix. If an error
        ' stops the method before the final UPDATE, the table keeps this marked value instead of
        ' the new version. Apostrophes are doubled so the value stays a valid SQL literal.
        Datos.Sql("UPDATE VERSION SET VER = 'X" & Replace(MiVersion, "'", "''") & "'", "", False, True)

        ' Logs the step along with the catalog/user details returned by
        ' Datos.Datos_Catalogo_Usuario.
        Depura("Actualizando versión " + MiVersion + " a " + Version_Nueva + " " + Datos.Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" + Glo_Catalogo + ") Actualizando versión " + MiVersion + " a " + Version_Nueva + ". Espere..."
        ' Sets the wait cursor and pumps messages so the label text repaints before the blocking
        ' DDL calls start.
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        ' Once executed, On Error Resume Next stays active for the rest of the procedure, so a
        ' failing statement is skipped and the version still advances. When Iniciando7 is False,
        ' the first error leaves the Sub and the version stays unchanged.
        If Iniciando7 Then
            On Error Resume Next
        End If

        '---------------------------------
        ' Crea vistas Autorrelleno de facturas y albaranes
        '----------------------------------
        If SqlServer Then
            Dim NOM_VIEW As String
            NOM_VIEW = "VI_CRC_DRC"
            ' Drops the view only if SYSOBJECTS lists a view (TYPE 'V') of that name, so the step
            ' can be rerun without failing on CREATE VIEW.
            Datos.Sql("IF EXISTS (SELECT NAME FROM SYSOBJECTS WHERE NAME = '" & NOM_VIEW & "' AND TYPE = 'V') DROP VIEW " & NOM_VIEW & " ", "", False, True)
            ' Joins header to detail on three key pairs: DOC to DOC, TIP to TIP, and the header
            ' number to the detail's CDC column. The same shape repeats for CPC, CAC and CFC.
            Datos.Sql("CREATE VIEW " & NOM_VIEW & " AS SELECT * FROM CRC INNER JOIN DRC ON CRC.DOCCRC = DRC.DOCDRC AND CRC.TIPCRC = DRC.TIPDRC AND CRC.NUMCRC = DRC.CDCDRC ", "", False, True)
            NOM_VIEW = "VI_CPC_DPC"
            Datos.Sql("IF EXISTS (SELECT NAME FROM SYSOBJECTS WHERE NAME = '" & NOM_VIEW & "' AND TYPE = 'V') DROP VIEW " & NOM_VIEW & " ", "", False, True)
            Datos.Sql("CREATE VIEW " & NOM_VIEW & " AS SELECT * FROM CPC INNER JOIN DPC ON CPC.DOCCPC = DPC.DOCDPC AND CPC.TIPCPC = DPC.TIPDPC AND CPC.NUMCPC = DPC.CDCDPC ", "", False, True)
            NOM_VIEW = "VI_CAC_DAC"
            Datos.Sql("IF EXISTS (SELECT NAME FROM SYSOBJECTS WHERE NAME = '" & NOM_VIEW & "' AND TYPE = 'V') DROP VIEW " & NOM_VIEW & " ", "", False, True)
            Datos.Sql("CREATE VIEW " & NOM_VIEW & " AS SELECT * FROM CAC INNER JOIN DAC ON CAC.DOCCAC = DAC.DOCDAC AND CAC.TIPCAC = DAC.TIPDAC AND CAC.NUMCAC = DAC.CDCDAC ", "", False, True)
            NOM_VIEW = "VI_CFC_DFC"
            Datos.Sql("IF EXISTS (SELECT NAME FROM SYSOBJECTS WHERE NAME = '" & NOM_VIEW & "' AND TYPE = 'V') DROP VIEW " & NOM_VIEW & " ", "", False, True)
            Datos.Sql("CREATE VIEW " & NOM_VIEW & " AS SELECT * FROM CFC INNER JOIN DFC ON CFC.DOCCFC = DFC.DOCDFC AND CFC.TIPCFC = DFC.TIPDFC AND CFC.NUMCFC = DFC.CDCDFC ", "", False, True)

            ' The second group of four views joins the header number to the detail's CDP column
            ' instead of CDC.
            NOM_VIEW = "VI_CRP_DRP"
            Datos.Sql("IF EXISTS (SELECT NAME FROM SYSOBJECTS WHERE NAME = '" & NOM_VIEW & "' AND TYPE = 'V') DROP VIEW " & NOM_VIEW & " ", "", False, True)
            Datos.Sql("CREATE VIEW " & NOM_VIEW & " AS SELECT * FROM CRP INNER JOIN DRP ON CRP.DOCCRP = DRP.DOCDRP AND CRP.TIPCRP = DRP.TIPDRP AND CRP.NUMCRP = DRP.CDPDRP ", "", False, True)
            NOM_VIEW = "VI_CPP_DPP"
            Datos.Sql("IF EXISTS (SELECT NAME FROM SYSOBJECTS WHERE NAME = '" & NOM_VIEW & "' AND TYPE = 'V') DROP VIEW " & NOM_VIEW & " ", "", False, True)
            Datos.Sql("CREATE VIEW " & NOM_VIEW & " AS SELECT * FROM CPP INNER JOIN DPP ON CPP.DOCCPP = DPP.DOCDPP AND CPP.TIPCPP = DPP.TIPDPP AND CPP.NUMCPP = DPP.CDPDPP ", "", False, True)
            NOM_VIEW = "VI_CAP_DAP"
            Datos.Sql("IF EXISTS (SELECT NAME FROM SYSOBJECTS WHERE NAME = '" & NOM_VIEW & "' AND TYPE = 'V') DROP VIEW " & NOM_VIEW & " ", "", False, True)
            Datos.Sql("CREATE VIEW " & NOM_VIEW & " AS SELECT * FROM CAP INNER JOIN DAP ON CAP.DOCCAP = DAP.DOCDAP AND CAP.TIPCAP = DAP.TIPDAP AND CAP.NUMCAP = DAP.CDPDAP ", "", False, True)
            NOM_VIEW = "VI_CFP_DFP"
            Datos.Sql("IF EXISTS (SELECT NAME FROM SYSOBJECTS WHERE NAME = '" & NOM_VIEW & "' AND TYPE = 'V') DROP VIEW " & NOM_VIEW & " ", "", False, True)
            Datos.Sql("CREATE VIEW " & NOM_VIEW & " AS SELECT * FROM CFP INNER JOIN DFP ON CFP.DOCCFP = DFP.DOCDFP AND CFP.TIPCFP = DFP.TIPDFP AND CFP.NUMCFP = DFP.CDPDFP ", "", False, True)
        End If

        ' MiVersion is updated first so that the next upgrade method computes its target from this
        ' new value.
        MiVersion = Version_Nueva
        ' The UPDATE has no WHERE clause, so it overwrites VER in every row of VERSION and
        ' replaces the "X"-marked value.
        Datos.Sql("UPDATE VERSION SET VER = '" & Replace(Version_Nueva, "'", "''") & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & Version_Nueva & " actualizada"
        Application.DoEvents()
    End Sub
    ''' <summary>
    ''' Adds clustered primary keys to CCO and DCO (SQL Server only) and three decimal columns to
    ''' DHO on every engine.
    ''' </summary>
    Public Sub Version_506_507()
        Dim Version_Nueva As String
        Dim i As Integer
        Dim CAMPO As String
        i = Val(Mid(MiVersion, 3, 3)) + 1
        Version_Nueva = Mid(MiVersion, 1, 2) + Format(i, "000")
        Datos.Sql("UPDATE VERSION SET VER = 'X" & Replace(MiVersion, "'", "''") & "'", "", False, True)

        Depura("Actualizando versión " + MiVersion + " a " + Version_Nueva + " " + Datos.Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" + Glo_Catalogo + ") Actualizando versión " + MiVersion + " a " + Version_Nueva + ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then
            On Error Resume Next
        End If
        '------------------------------------
        ' Indexa CCO/DCO por CODCCO
        '------------------------------------
        If SqlServer Then
            ' OBJECT_ID with type 'PK' returns NULL when no primary-key constraint named I_CCO
            ' exists, so the block runs only in that case. It first drops any index already named
            ' I_CCO, because the new constraint creates an index with that name. WITH NOCHECK
            ' applies to the constraint being added.
            Datos.Sql("IF NOT OBJECT_ID('I_CCO','PK') IS NOT NULL BEGIN " +
                      "  IF EXISTS (SELECT NAME FROM SYSINDEXES WHERE NAME = 'I_CCO') DROP INDEX [CCO].[I_CCO] " +
                      "   ALTER TABLE [CCO] WITH NOCHECK ADD CONSTRAINT [I_CCO] PRIMARY KEY CLUSTERED ([CODCCO]) ON [PRIMARY] END", "", False, True)
        End If
        If SqlServer Then
            ' Same pattern for DCO, but with a two-column key (CCODCO, LINDCO). Adding the key
            ' fails if existing rows repeat that pair.
            Datos.Sql("IF NOT OBJECT_ID('I_DCO','PK') IS NOT NULL BEGIN " +
                      "  IF EXISTS (SELECT NAME FROM SYSINDEXES WHERE NAME = 'I_DCO') DROP INDEX [DCO].[I_DCO] " +
                      "   ALTER TABLE [DCO] WITH NOCHECK ADD CONSTRAINT [I_DCO] PRIMARY KEY CLUSTERED ([CCODCO],[LINDCO]) ON [PRIMARY] END", "", False, True)
        End If
        If SqlServer Then
            ' DEFAULT 0 gives existing rows 0.
            CAMPO = "ALTER TABLE DHO ADD DT1DHO DECIMAL DEFAULT 0"
            ' Each ALTER that adds a column goes through Arregla_Sql before execution, while the
            ' view and key statements are sent as written.
            Datos.Sql(Arregla_Sql(CAMPO), "", False, True)
            CAMPO = "ALTER TABLE DHO ADD DT2DHO DECIMAL DEFAULT 0"
            Datos.Sql(Arregla_Sql(CAMPO), "", False, True)
            CAMPO = "ALTER TABLE DHO ADD DT3DHO DECIMAL DEFAULT 0"
            Datos.Sql(Arregla_Sql(CAMPO), "", False, True)
        Else
            ' Outside SQL Server the columns are added without a DEFAULT clause. Adding a column
            ' that already exists raises an error, which is skipped only when Iniciando7 enabled
            ' Resume Next.
            CAMPO = "ALTER TABLE DHO ADD DT1DHO DECIMAL"
            Datos.Sql(Arregla_Sql(CAMPO), "", False, True)
            CAMPO = "ALTER TABLE DHO ADD DT2DHO DECIMAL"
            Datos.Sql(Arregla_Sql(CAMPO), "", False, True)
            CAMPO = "ALTER TABLE DHO ADD DT3DHO DECIMAL"
            Datos.Sql(Arregla_Sql(CAMPO), "", False, True)
        End If

        MiVersion = Version_Nueva
        Datos.Sql("UPDATE VERSION SET VER = '" & Replace(Version_Nueva, "'", "''") & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & Version_Nueva & " actualizada"
        Application.DoEvents()
    End Sub
    ''' <summary>
    ''' Adds the single decimal column PREVDHO to DHO, with DEFAULT 0 only on SQL Server.
    ''' </summary>
    Public Sub Version_505_506()
        Dim Version_Nueva As String
        Dim i As Integer
        Dim CAMPO As String
        ' Same version derivation as the other steps; for example, "AB505" yields "AB506".
        i = Val(Mid(MiVersion, 3, 3)) + 1
        Version_Nueva = Mid(MiVersion, 1, 2) + Format(i, "000")
        Datos.Sql("UPDATE VERSION SET VER = 'X" & Replace(MiVersion, "'", "''") & "'", "", False, True)

        Depura("Actualizando versión " + MiVersion + " a " + Version_Nueva + " " + Datos.Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" + Glo_Catalogo + ") Actualizando versión " + MiVersion + " a " + Version_Nueva + ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then
            On Error Resume Next
        End If
        If SqlServer Then
            ' Uses the same two-branch pattern as the DT1–DT3 columns: a DEFAULT clause on SQL
            ' Server, a bare column elsewhere.
            CAMPO = "ALTER TABLE DHO ADD PREVDHO DECIMAL DEFAULT 0"
            Datos.Sql(Arregla_Sql(CAMPO), "", False, True)
        Else
            CAMPO = "ALTER TABLE DHO ADD PREVDHO DECIMAL"
            Datos.Sql(Arregla_Sql(CAMPO), "", False, True)
        End If

        ' Records the new version so that Version_506_507 starts from it.
        MiVersion = Version_Nueva
        Datos.Sql("UPDATE VERSION SET VER = '" & Replace(Version_Nueva, "'", "''") & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & Version_Nueva & " actualizada"
        Application.DoEvents()
    End Sub
    ''' <summary>
    ''' Adds DO1 and TI1 columns to the eight header tables on every engine, then rebuilds the same
    ''' eight join views as Version_507_508 on SQL Server.
    ''' </summary>
    Public Sub Version_504_505()
        Dim Version_Nueva As String
        Dim i As Integer
        Dim CAMPO As String
        i = Val(Mid(MiVersion, 3, 3)) + 1
        Version_Nueva = Mid(MiVersion, 1, 2) + Format(i, "000")
        Datos.Sql("UPDATE VERSION SET VER = 'X" & Replace(MiVersion, "'", "''") & "'", "", False, True)

        Depura("Actualizando versión " + MiVersion + " a " + Version_Nueva + " " + Datos.Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" + Glo_Catalogo + ") Actualizando versión " + MiVersion + " a " + Version_Nueva + ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then
            On Error Resume Next
        End If
        ' Adds a three-character DO1 column to each of the eight header tables, in the same order
        ' as the views below.
        CAMPO = "ALTER TABLE Crc ADD DO1CRC CHAR(3)"
        Datos.Sql(Arregla_Sql(CAMPO), "", False, True)
        CAMPO = "ALTER TABLE Cpc ADD DO1CPC CHAR(3)"
        Datos.Sql(Arregla_Sql(CAMPO), "", False, True)
        CAMPO = "ALTER TABLE Cac ADD DO1CAC CHAR(3)"
        Datos.Sql(Arregla_Sql(CAMPO), "", False, True)
        CAMPO = "ALTER TABLE Cfc ADD DO1CFC CHAR(3)"
        Datos.Sql(Arregla_Sql(CAMPO), "", False, True)
        CAMPO = "ALTER TABLE Crp ADD DO1CRP CHAR(3)"
        Datos.Sql(Arregla_Sql(CAMPO), "", False, True)
        CAMPO = "ALTER TABLE Cpp ADD DO1CPP CHAR(3)"
        Datos.Sql(Arregla_Sql(CAMPO), "", False, True)
        CAMPO = "ALTER TABLE Cap ADD DO1CAP CHAR(3)"
        Datos.Sql(Arregla_Sql(CAMPO), "", False, True)
        CAMPO = "ALTER TABLE Cfp ADD DO1CFP CHAR(3)"
        Datos.Sql(Arregla_Sql(CAMPO), "", False, True)

        ' Adds a one-character TI1 column to the same eight tables.
        CAMPO = "ALTER TABLE Crc ADD TI1CRC CHAR(1)"
        Datos.Sql(Arregla_Sql(CAMPO), "", False, True)
        CAMPO = "ALTER TABLE Cpc ADD TI1CPC CHAR(1)"
        Datos.Sql(Arregla_Sql(CAMPO), "", False, True)
        CAMPO = "ALTER TABLE Cac ADD TI1CAC CHAR(1)"
        Datos.Sql(Arregla_Sql(CAMPO), "", False, True)
        CAMPO = "ALTER TABLE Cfc ADD TI1CFC CHAR(1)"
        Datos.Sql(Arregla_Sql(CAMPO), "", False, True)
        CAMPO = "ALTER TABLE Crp ADD TI1CRP CHAR(1)"
        Datos.Sql(Arregla_Sql(CAMPO), "", False, True)
        CAMPO = "ALTER TABLE Cpp ADD TI1CPP CHAR(1)"
        Datos.Sql(Arregla_Sql(CAMPO), "", False, True)
        CAMPO = "ALTER TABLE Cap ADD TI1CAP CHAR(1)"
        Datos.Sql(Arregla_Sql(CAMPO), "", False, True)
        CAMPO = "ALTER TABLE Cfp ADD TI1CFP CHAR(1)"
        Datos.Sql(Arregla_Sql(CAMPO), "", False, True)

        '---------------------------------
        ' Crea vistas Autorrelleno de facturas y albaranes
        '----------------------------------
        If SqlServer Then
            ' SQL Server fixes a SELECT * view's column list when the view is created. Recreating
            ' the views after the ALTERs above lets them include the new DO1 and TI1 columns,
            ' which is why this block comes last.
            Dim NOM_VIEW As String
            NOM_VIEW = "VI_CRC_DRC"
            Datos.Sql("IF EXISTS (SELECT NAME FROM SYSOBJECTS WHERE NAME = '" & NOM_VIEW & "' AND TYPE = 'V') DROP VIEW " & NOM_VIEW & " ", "", False, True)
            Datos.Sql("CREATE VIEW " & NOM_VIEW & " AS SELECT * FROM CRC INNER JOIN DRC ON CRC.DOCCRC = DRC.DOCDRC AND CRC.TIPCRC = DRC.TIPDRC AND CRC.NUMCRC = DRC.CDCDRC ", "", False, True)
            NOM_VIEW = "VI_CPC_DPC"
            Datos.Sql("IF EXISTS (SELECT NAME FROM SYSOBJECTS WHERE NAME = '" & NOM_VIEW & "' AND TYPE = 'V') DROP VIEW " & NOM_VIEW & " ", "", False, True)
            Datos.Sql("CREATE VIEW " & NOM_VIEW & " AS SELECT * FROM CPC INNER JOIN DPC ON CPC.DOCCPC = DPC.DOCDPC AND CPC.TIPCPC = DPC.TIPDPC AND CPC.NUMCPC = DPC.CDCDPC ", "", False, True)
            NOM_VIEW = "VI_CAC_DAC"
            Datos.Sql("IF EXISTS (SELECT NAME FROM SYSOBJECTS WHERE NAME = '" & NOM_VIEW & "' AND TYPE = 'V') DROP VIEW " & NOM_VIEW & " ", "", False, True)
            Datos.Sql("CREATE VIEW " & NOM_VIEW & " AS SELECT * FROM CAC INNER JOIN DAC ON CAC.DOCCAC = DAC.DOCDAC AND CAC.TIPCAC = DAC.TIPDAC AND CAC.NUMCAC = DAC.CDCDAC ", "", False, True)
            NOM_VIEW = "VI_CFC_DFC"
            Datos.Sql("IF EXISTS (SELECT NAME FROM SYSOBJECTS WHERE NAME = '" & NOM_VIEW & "' AND TYPE = 'V') DROP VIEW " & NOM_VIEW & " ", "", False, True)
            Datos.Sql("CREATE VIEW " & NOM_VIEW & " AS SELECT * FROM CFC INNER JOIN DFC ON CFC.DOCCFC = DFC.DOCDFC AND CFC.TIPCFC = DFC.TIPDFC AND CFC.NUMCFC = DFC.CDCDFC ", "", False, True)

            ' As in Version_507_508, these four views join on the detail's CDP column rather than
            ' CDC.
            NOM_VIEW = "VI_CRP_DRP"
            Datos.Sql("IF EXISTS (SELECT NAME FROM SYSOBJECTS WHERE NAME = '" & NOM_VIEW & "' AND TYPE = 'V') DROP VIEW " & NOM_VIEW & " ", "", False, True)
            Datos.Sql("CREATE VIEW " & NOM_VIEW & " AS SELECT * FROM CRP INNER JOIN DRP ON CRP.DOCCRP = DRP.DOCDRP AND CRP.TIPCRP = DRP.TIPDRP AND CRP.NUMCRP = DRP.CDPDRP ", "", False, True)
            NOM_VIEW = "VI_CPP_DPP"
            Datos.Sql("IF EXISTS (SELECT NAME FROM SYSOBJECTS WHERE NAME = '" & NOM_VIEW & "' AND TYPE = 'V') DROP VIEW " & NOM_VIEW & " ", "", False, True)
            Datos.Sql("CREATE VIEW " & NOM_VIEW & " AS SELECT * FROM CPP INNER JOIN DPP ON CPP.DOCCPP = DPP.DOCDPP AND CPP.TIPCPP = DPP.TIPDPP AND CPP.NUMCPP = DPP.CDPDPP ", "", False, True)
            NOM_VIEW = "VI_CAP_DAP"
            Datos.Sql("IF EXISTS (SELECT NAME FROM SYSOBJECTS WHERE NAME = '" & NOM_VIEW & "' AND TYPE = 'V') DROP VIEW " & NOM_VIEW & " ", "", False, True)
            Datos.Sql("CREATE VIEW " & NOM_VIEW & " AS SELECT * FROM CAP INNER JOIN DAP ON CAP.DOCCAP = DAP.DOCDAP AND CAP.TIPCAP = DAP.TIPDAP AND CAP.NUMCAP = DAP.CDPDAP ", "", False, True)
            NOM_VIEW = "VI_CFP_DFP"
            Datos.Sql("IF EXISTS (SELECT NAME FROM SYSOBJECTS WHERE NAME = '" & NOM_VIEW & "' AND TYPE = 'V') DROP VIEW " & NOM_VIEW & " ", "", False, True)
            Datos.Sql("CREATE VIEW " & NOM_VIEW & " AS SELECT * FROM CFP INNER JOIN DFP ON CFP.DOCCFP = DFP.DOCDFP AND CFP.TIPCFP = DFP.TIPDFP AND CFP.NUMCFP = DFP.CDPDFP ", "", False, True)
        End If

        ' From here the method finishes exactly like the other steps: it stores the new version,
        ' overwrites every VERSION row, and shows the completed status.
        MiVersion = Version_Nueva
        Datos.Sql("UPDATE VERSION SET VER = '" & Replace(Version_Nueva, "'", "''") & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & Version_Nueva & " actualizada"
        Application.DoEvents()
    End Sub
End Class
