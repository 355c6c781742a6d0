' Schema upgrade steps for the form's startup, each moving the stored database version up by one
' number (544 through 550). Every step follows the same sequence: it derives the next version from
' MiVersion and writes an X-prefixed marker into VERSION. It then logs and shows progress on
' Abriendo, runs its DDL and data changes through Datos.Sql, assigns the new value to MiVersion
' and finally stores the plain new version. Branches on SqlServer choose between SQL Server syntax
' and the other engine's syntax (OLEOBJECT columns, DROP INDEX ... ON). Each step reads MiVersion
' as left by the previous one, so the steps must run one after another in ascending order.
Imports System.ServiceProcess
Imports Meltavia.Datos

Partial Public Class FR_INICIO

    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Adds account, name and AMP columns to DASC, then on SQL Server fills them from the matching
    ''' DAS rows; on the other engine the columns are added but left empty.
    ''' </summary>
    Public Sub Version_549_550()
        Dim SQL As String
        Dim Nueva As String
        Dim NumeroVer As Integer

        'Actualizar Version
        NumeroVer = Val(Mid(MiVersion, 3, 3)) + 1
        ' Worked example: for a MiVersion of "03549", Mid(...,3,3) gives "549", Val plus one gives
        ' 550, and the first two characters are kept, giving "03550". Format pads small numbers,
        ' so 7 becomes "007", while 999 + 1 gives "1000" and makes the string one character
        ' longer.
        Nueva = Mid(MiVersion, 1, 2) + Format(NumeroVer, "000")

        ' Until the UPDATE at the end of the method runs, VERSION holds the old version prefixed
        ' with X. If the step stops partway, the stored value therefore matches neither the old
        ' nor the new plain version.
        SQL = "UPDATE VERSION SET VER = 'X" + MiVersion + "'"
        Datos.Sql(SQL, "", False, True)
        ' The log line records both version numbers and the catalog/user text before any schema
        ' change runs.
        Depura("Actualizando versión " + MiVersion + " a " + Nueva + " " + Datos_Catalogo_Usuario(), False)

        Abriendo.Text = "(" + Glo_Catalogo + ") Actualizando versión " + MiVersion + " a " + Nueva + ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        ' DoEvents repaints the label and cursor before the long-running statements block the UI
        ' thread.
        Application.DoEvents()
        If Iniciando7 Then
            ' Once executed inside this If, the handler stays active for the rest of the method,
            ' so a failing statement (for example adding a column that already exists) is skipped
            ' and the step still reaches the version update. Without Iniciando7, an error leaves
            ' the method before MiVersion changes.
            On Error Resume Next
        End If

        'Cambios en los programas
        SQL = "ALTER TABLE DASC ADD CUEDASC CHAR(10)"
        Datos.Sql(Arregla_Sql(SQL), "", False, True)
        SQL = "ALTER TABLE DASC ADD NOMDASC VARCHAR(50)"
        Datos.Sql(Arregla_Sql(SQL), "", False, True)
        SQL = "ALTER TABLE DASC ADD AMPDASC VARCHAR(35)"
        Datos.Sql(Arregla_Sql(SQL), "", False, True)

        If SqlServer Then
            ' The join matches DASC to DAS on type and entry number. Rows are copied only when the
            ' name or AMP is blank or the AMP differs, and only from DAS rows whose account starts
            ' with 6. UPDATE ... FROM is SQL Server syntax, so this backfill exists only in that
            ' branch.
            SQL = "UPDATE DASC SET CUEDASC = CUEDAS, NOMDASC = NOMDAS, AMPDASC = AMPDAS " _
                & "FROM DASC " _
                & "INNER JOIN DAS ON TIPDASC = TIPDAS AND ASIDASC = ASIDAS " _
                & "WHERE (ISNULL(NOMDASC,'') = '' OR ISNULL(AMPDASC,'') = '' OR ISNULL(AMPDASC,'') <> AMPDAS ) AND CUEDAS LIKE '6%'"
            Datos.Sql(SQL, "", False, True)
            ' Rows filled by the first pass drop out here.
            SQL = "UPDATE DASC SET CUEDASC = CUEDAS, NOMDASC = NOMDAS, AMPDASC = AMPDAS " _
                & "FROM DASC " _
                & "INNER JOIN DAS ON TIPDASC = TIPDAS AND ASIDASC = ASIDAS " _
                & "WHERE (ISNULL(NOMDASC,'') = '' OR ISNULL(AMPDASC,'') = '' OR ISNULL(AMPDASC,'') <> AMPDAS ) AND ISNULL(CUEDASC,'') NOT LIKE '6%'"
            ' This second pass copies from any matching DAS row. If a DASC row joins several DAS
            ' rows, an account starting with 6 written by the first pass is not overwritten here.
            Datos.Sql(SQL, "", False, True)
        End If

        ' MiVersion must change before the next step runs, because that step derives its own
        ' target from it.
        MiVersion = Nueva
        SQL = "UPDATE VERSION SET VER = '" + Nueva + "'"
        Datos.Sql(SQL, "", False, True)

        Abriendo.Text = "Nueva versión " + Nueva + " actualizada"
        Application.DoEvents()

    End Sub
    ''' <summary>
    ''' Creates the EDIF and ESPA tables, each keyed on its ten-character code.
    ''' </summary>
    Public Sub Version_548_549()
        Dim SQL As String
        Dim Nueva As String
        Dim NumeroVer As Integer

        'Actualizar Version
        NumeroVer = Val(Mid(MiVersion, 3, 3)) + 1
        Nueva = Mid(MiVersion, 1, 2) + Format(NumeroVer, "000")

        SQL = "UPDATE VERSION SET VER = 'X" + MiVersion + "'"
        Datos.Sql(SQL, "", False, True)
        Depura("Actualizando versión " + MiVersion + " a " + Nueva + " " + Datos_Catalogo_Usuario(), False)

        Abriendo.Text = "(" + Glo_Catalogo + ") Actualizando versión " + MiVersion + " a " + Nueva + ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then
            On Error Resume Next
        End If

        'Cambios en los programas
        'Edificios
        SQL = "CREATE TABLE EDIF (" _
            & " CODEDIF CHAR(10) NOT NULL, " _
            & " NOMEDIF CHAR(50), " _
            & " DIREDIF CHAR(50), " _
            & " CPOEDIF CHAR(5), " _
            & " POBEDIF CHAR(30), " _
            & " PROEDIF CHAR(30))  "
        ' CODEDIF is NOT NULL because the SQL Server branch makes it a clustered primary key. The
        ' other branch gives the same guarantee through a unique index with the same name, I_EDIF.
        Datos.Sql(Arregla_Sql(SQL), "", False, True)

        If SqlServer Then
            SQL = "ALTER TABLE [EDIF] WITH NOCHECK ADD CONSTRAINT [I_EDIF] PRIMARY KEY CLUSTERED ([CODEDIF]) ON [PRIMARY]"
            Datos.Sql(SQL, "", False, True)
        Else
            SQL = "CREATE UNIQUE INDEX [I_EDIF] ON [EDIF]([CODEDIF])"
            Datos.Sql(SQL, "", False, True)
        End If

        'Espacios
        SQL = "CREATE TABLE ESPA (" _
            & " CODESPA CHAR(10) NOT NULL, " _
            & " EDIFESPA CHAR(10) NOT NULL, " _
            & " TIPESPA CHAR(1), " _
            & " NOMESPA CHAR(50), " _
            & " DIRESPA CHAR(50), " _
            & " CPOESPA CHAR(5), " _
            & " POBESPA CHAR(30), " _
            & " PROESPA CHAR(30))  "
        ' ESPA has its own NOT NULL EDIFESPA column of the same CHAR(10) width as CODEDIF, but
        ' only CODESPA is keyed below.
        Datos.Sql(Arregla_Sql(SQL), "", False, True)

        If SqlServer Then
            SQL = "ALTER TABLE [ESPA] WITH NOCHECK ADD CONSTRAINT [I_ESPA] PRIMARY KEY CLUSTERED ([CODESPA]) ON [PRIMARY]"
            Datos.Sql(SQL, "", False, True)
        Else
            SQL = "CREATE UNIQUE INDEX [I_ESPA] ON [ESPA]([CODESPA])"
            Datos.Sql(SQL, "", False, True)
        End If

        MiVersion = Nueva
        SQL = "UPDATE VERSION SET VER = '" + Nueva + "'"
        Datos.Sql(SQL, "", False, True)

        Abriendo.Text = "Nueva versión " + Nueva + " actualizada"
        Application.DoEvents()

    End Sub
    ''' <summary>
    ''' Redefines the DSUBTC1 and HSUBTC1 columns that Version_546_547 adds to TC1, so that every
    ''' row holds a lower value and an upper value.
    ''' </summary>
    Public Sub Version_547_548()
        Dim SQL As String
        Dim Nueva As String
        Dim NumeroVer As Integer

        'Actualizar Version
        NumeroVer = Val(Mid(MiVersion, 3, 3)) + 1
        Nueva = Mid(MiVersion, 1, 2) + Format(NumeroVer, "000")

        SQL = "UPDATE VERSION SET VER = 'X" + MiVersion + "'"
        Datos.Sql(SQL, "", False, True)
        Depura("Actualizando versión " + MiVersion + " a " + Nueva + " " + Datos_Catalogo_Usuario(), False)

        Abriendo.Text = "(" + Glo_Catalogo + ") Actualizando versión " + MiVersion + " a " + Nueva + ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then
            On Error Resume Next
        End If

        'Cambios en los programas
        SQL = "ALTER TABLE TC1 DROP COLUMN DSUBTC1"
        ' The columns are dropped first so they can be re-added with defaults even though they
        ' already exist. Any values stored in them are lost, and every row receives the default
        ' pair.
        Datos.Sql(SQL, "", False, True)
        SQL = "ALTER TABLE TC1 DROP COLUMN HSUBTC1"
        Datos.Sql(SQL, "", False, True)
        If SqlServer Then
            ' NOT NULL with DEFAULT makes SQL Server fill every existing row as the column is
            ' added: '' for DSUBTC1 and ten 'z' characters for HSUBTC1.
            SQL = "ALTER TABLE TC1 ADD DSUBTC1 CHAR(10) NOT NULL DEFAULT ''"
            Datos.Sql(Arregla_Sql(SQL), "", False, True)
            SQL = "ALTER TABLE TC1 ADD HSUBTC1 CHAR(10) NOT NULL DEFAULT 'zzzzzzzzzz'"
            Datos.Sql(Arregla_Sql(SQL), "", False, True)
        Else
            ' Without the default clause, the columns are added nullable here, and the UPDATE
            ' below fills all rows with ' ' and ten 'z' characters.
            SQL = "ALTER TABLE TC1 ADD DSUBTC1 CHAR(10)"
            Datos.Sql(Arregla_Sql(SQL), "", False, True)
            SQL = "ALTER TABLE TC1 ADD HSUBTC1 CHAR(10)"
            Datos.Sql(Arregla_Sql(SQL), "", False, True)
            SQL = "UPDATE TC1 SET DSUBTC1 = ' ', HSUBTC1 = 'zzzzzzzzzz'"
            Datos.Sql(SQL, "", False, True)
        End If

        MiVersion = Nueva
        SQL = "UPDATE VERSION SET VER = '" + Nueva + "'"
        Datos.Sql(SQL, "", False, True)

        Abriendo.Text = "Nueva versión " + Nueva + " actualizada"
        Application.DoEvents()

    End Sub
    ''' <summary>
    ''' Adds LC1DCO to DCO and the first, plain definition of the two TC1 columns that the next step
    ''' replaces.
    ''' </summary>
    Public Sub Version_546_547()
        Dim SQL As String
        Dim Nueva As String
        Dim NumeroVer As Integer

        'Actualizar Version
        NumeroVer = Val(Mid(MiVersion, 3, 3)) + 1
        Nueva = Mid(MiVersion, 1, 2) + Format(NumeroVer, "000")

        SQL = "UPDATE VERSION SET VER = 'X" + MiVersion + "'"
        Datos.Sql(SQL, "", False, True)
        Depura("Actualizando versión " + MiVersion + " a " + Nueva + " " + Datos_Catalogo_Usuario(), False)

        Abriendo.Text = "(" + Glo_Catalogo + ") Actualizando versión " + MiVersion + " a " + Nueva + ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then
            On Error Resume Next
        End If

        'Cambios en los programas
        SQL = "ALTER TABLE DCO ADD LC1DCO DECIMAL"
        ' DECIMAL with no precision or scale takes the engine's default; on SQL Server that is
        ' decimal(18,0), so no fractional digits are stored.
        Datos.Sql(SQL, "", False, True)

        SQL = "ALTER TABLE TC1 ADD DSUBTC1 CHAR(10)"
        Datos.Sql(SQL, "", False, True)
        SQL = "ALTER TABLE TC1 ADD HSUBTC1 CHAR(10)"
        Datos.Sql(SQL, "", False, True)

        MiVersion = Nueva
        SQL = "UPDATE VERSION SET VER = '" + Nueva + "'"
        Datos.Sql(SQL, "", False, True)

        Abriendo.Text = "Nueva versión " + Nueva + " actualizada"
        Application.DoEvents()
    End Sub
    ''' <summary>
    ''' Widens or redefines every FAS-related code column to CHAR(5). Primary keys, unique indexes
    ''' and foreign keys that cover these columns are removed before the column is altered, because
    ''' SQL Server refuses to alter a column that takes part in them.
    ''' </summary>
    Public Sub Version_545_546()
        Dim SQL As String
        Dim Nueva As String
        Dim NumeroVer As Integer
        Dim DiferentesDecimales As Boolean

        'Version Jalmera 3.3a
        NumeroVer = Val(Mid(MiVersion, 3, 3)) + 1
        Nueva = Mid(MiVersion, 1, 2) + Format(NumeroVer, "000")

        SQL = "UPDATE VERSION SET VER = 'X" + MiVersion + "'"
        Datos.Sql(SQL, "", False, True)
        Depura("Actualizando versión " + MiVersion + " a " + Nueva + " " + Datos_Catalogo_Usuario(), False)

        Abriendo.Text = "(" + Glo_Catalogo + ") Actualizando versión " + MiVersion + " a " + Nueva + ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then
            On Error Resume Next
        End If

        'Ver si hay alguna factura con diferentes de decimal

        'Ir calculando diferencias
        DiferentesDecimales = False

        'Existe DECIMAL desde SQL Server
        If SqlServer Then

            ' DiferentesDecimales becomes True as soon as any of the eight tables below has more
            ' than 10000 rows; once it is True, the remaining counts are not run. For example,
            ' 12000 rows in DRC stops the checks after the first one.
            If Not DiferentesDecimales Then
                If Datos.Sel("SELECT COUNT(*) FROM DRC", "", "", False, False, "", "", False).Tables(0).Rows(0)(0) > 10000 Then
                    DiferentesDecimales = True
                End If
            End If
            If Not DiferentesDecimales Then
                If Datos.Sel("SELECT COUNT(*) FROM DPC", "", "", False, False, "", "", False).Tables(0).Rows(0)(0) > 10000 Then
                    DiferentesDecimales = True
                End If
            End If
            If Not DiferentesDecimales Then
                If Datos.Sel("SELECT COUNT(*) FROM DAC", "", "", False, False, "", "", False).Tables(0).Rows(0)(0) > 10000 Then
                    DiferentesDecimales = True
                End If
            End If
            If Not DiferentesDecimales Then
                If Datos.Sel("SELECT COUNT(*) FROM DFC", "", "", False, False, "", "", False).Tables(0).Rows(0)(0) > 10000 Then
                    DiferentesDecimales = True
                End If
            End If

            If Not DiferentesDecimales Then
                If Datos.Sel("SELECT COUNT(*) FROM DRP", "", "", False, False, "", "", False).Tables(0).Rows(0)(0) > 10000 Then
                    DiferentesDecimales = True
                End If
            End If
            If Not DiferentesDecimales Then
                If Datos.Sel("SELECT COUNT(*) FROM DPP", "", "", False, False, "", "", False).Tables(0).Rows(0)(0) > 10000 Then
                    DiferentesDecimales = True
                End If
            End If
            If Not DiferentesDecimales Then
                If Datos.Sel("SELECT COUNT(*) FROM DAP", "", "", False, False, "", "", False).Tables(0).Rows(0)(0) > 10000 Then
                    DiferentesDecimales = True
                End If
            End If
            If Not DiferentesDecimales Then
                If Datos.Sel("SELECT COUNT(*) FROM DFP", "", "", False, False, "", "", False).Tables(0).Rows(0)(0) > 10000 Then
                    DiferentesDecimales = True
                End If
            End If

        End If

        SQL = "ALTER TABLE HOPE ADD ACTHOPE CHAR(1)"
        Datos.Sql(SQL, "", False, True)

        'Principal: FAS
        If SqlServer Then
            ' The OBJECT_ID guard turns the drop into a no-op when the key is absent, so rerunning
            ' the step does not fail here. The other engine's DROP INDEX has no guard and fails
            ' when the index is missing.
            SQL = "IF OBJECT_ID('I_FAS','PK') IS NOT NULL ALTER TABLE FAS DROP CONSTRAINT I_FAS"
            Datos.Sql(SQL, "", False, True)
        Else
            SQL = "DROP INDEX [I_FAS] ON [FAS]"
            Datos.Sql(SQL, "", False, True)
        End If

        ' NOT NULL is needed for CODFAS to serve again as the primary key that is rebuilt right
        ' below.
        SQL = "ALTER TABLE FAS ALTER COLUMN CODFAS CHAR(5) NOT NULL"
        Datos.Sql(SQL, "", False, True)

        If SqlServer Then
            SQL = "ALTER TABLE [FAS] WITH NOCHECK ADD CONSTRAINT [I_FAS] PRIMARY KEY CLUSTERED ([CODFAS]) ON [PRIMARY]"
            Datos.Sql(SQL, "", False, True)
        Else
            SQL = "CREATE UNIQUE INDEX [I_FAS] ON [FAS]([CODFAS])"
            Datos.Sql(SQL, "", False, True)
        End If

        'Eliminar las claves externas
        If SqlServer Then
            ' The three constraints, and the I_DCO_CCOFAS index below, are removed so that ALTER
            ' COLUMN on DCO.FASDCO is not blocked. On SQL Server, the foreign keys are not
            ' re-added in this step.
            SQL = "IF OBJECT_ID('FK_DVCCO_DCO','F') IS NOT NULL ALTER TABLE DVCCO DROP CONSTRAINT FK_DVCCO_DCO"
            Datos.Sql(SQL, "", False, True)
        Else
            SQL = "DROP INDEX [I_DVCCO] ON [DVCCO]"
            Datos.Sql(SQL, "", False, True)
        End If
        If SqlServer Then
            SQL = "IF OBJECT_ID('FK_DASC_DCO','F') IS NOT NULL ALTER TABLE DASC DROP CONSTRAINT FK_DASC_DCO"
            Datos.Sql(SQL, "", False, True)
        Else
            SQL = "DROP INDEX [I_DASC] ON [DASC]"
            Datos.Sql(SQL, "", False, True)
        End If
        If SqlServer Then
            SQL = "IF OBJECT_ID('FK_MAECCO_DCO','F') IS NOT NULL ALTER TABLE MAECCO DROP CONSTRAINT FK_MAECCO_DCO"
            Datos.Sql(SQL, "", False, True)
        Else
            SQL = "DROP INDEX [I_MAECCO] ON [MAECCO]"
            Datos.Sql(SQL, "", False, True)
        End If

        If SqlServer Then
            ' SYSINDEXES is checked by name, and DROP INDEX uses the table.index form that SQL
            ' Server accepts.
            SQL = "IF EXISTS (SELECT NAME FROM SYSINDEXES WHERE NAME = 'I_DCO_CCOFAS') DROP INDEX DCO.I_DCO_CCOFAS"
            Datos.Sql(SQL, "", False, True)
        End If
        SQL = "ALTER TABLE DCO ALTER COLUMN FASDCO CHAR(5) NOT NULL"
        Datos.Sql(SQL, "", False, True)
        If Not SqlServer Then
            ' The unique indexes dropped above on Access are rebuilt as Version_540_541 made them.
            SQL = "CREATE UNIQUE INDEX [I_DVCCO] ON [DVCCO]([NUMDVCCO],[LINDVCCO])"
            Datos.Sql(SQL, "", False, True)
            SQL = "CREATE UNIQUE INDEX [I_DASC] ON [DASC]([TIPDASC],[ASIDASC],[LINDASC])"
            Datos.Sql(SQL, "", False, True)
            SQL = "CREATE UNIQUE INDEX [I_MAECCO] ON [MAECCO]([CLVMAECCO],[LINMAECCO])"
            Datos.Sql(SQL, "", False, True)
        End If

        'Cambiar las tablas diarias
        If Not DiferentesDecimales Then
            ' These eight columns are changed only when DiferentesDecimales is False; otherwise
            ' they keep their earlier definition.
            SQL = "ALTER TABLE DRC ALTER COLUMN FASDrc CHAR(5)"
            Datos.Sql(SQL, "", False, True)
            SQL = "ALTER TABLE DPC ALTER COLUMN FASDpc CHAR(5)"
            Datos.Sql(SQL, "", False, True)

            SQL = "ALTER TABLE DAC ALTER COLUMN FASDac CHAR(5)"
            Datos.Sql(SQL, "", False, True)
            SQL = "ALTER TABLE DFC ALTER COLUMN FASDfc CHAR(5)"
            Datos.Sql(SQL, "", False, True)

            SQL = "ALTER TABLE DRP ALTER COLUMN FASDrp CHAR(5)"
            Datos.Sql(SQL, "", False, True)
            SQL = "ALTER TABLE DPP ALTER COLUMN FASDpp CHAR(5)"
            Datos.Sql(SQL, "", False, True)

            SQL = "ALTER TABLE DAP ALTER COLUMN FASDap CHAR(5)"
            Datos.Sql(SQL, "", False, True)
            SQL = "ALTER TABLE DFP ALTER COLUMN FASDfp CHAR(5)"
            Datos.Sql(SQL, "", False, True)
        End If

        ' DASC is altered regardless of row counts, unlike the eight tables above.
        SQL = "ALTER TABLE DASC ALTER COLUMN FASDASC CHAR(5)"
        Datos.Sql(SQL, "", False, True)

        If SqlServer Then
            SQL = "IF OBJECT_ID('I_DCOMES','PK') IS NOT NULL ALTER TABLE DCOMES DROP CONSTRAINT I_DCOMES"
            Datos.Sql(SQL, "", False, True)
        Else
            SQL = "DROP INDEX [I_DCOMES] ON [DCOMES]"
            Datos.Sql(SQL, "", False, True)
        End If

        SQL = "ALTER TABLE DCOMES ALTER COLUMN FASDCOMES CHAR(5) NOT NULL"
        Datos.Sql(SQL, "", False, True)

        If SqlServer Then
            ' FASDCOMES is part of this three-column key, which is why the key was dropped before
            ' the column change and why the column is NOT NULL.
            SQL = "ALTER TABLE [DCOMES] WITH NOCHECK ADD CONSTRAINT [I_DCOMES] PRIMARY KEY CLUSTERED ([CCODCOMES],[FASDCOMES],[ANODCOMES]) ON [PRIMARY]"
            Datos.Sql(SQL, "", False, True)
        Else
            SQL = "CREATE UNIQUE INDEX [I_DCOMES] ON [DCOMES]([CCODCOMES],[FASDCOMES],[ANODCOMES])"
            Datos.Sql(SQL, "", False, True)
        End If

        'Otras tablas
        SQL = "ALTER TABLE DHO ALTER COLUMN FASDHO CHAR(5)"
        ' These columns are altered without any constraint being dropped or rebuilt around them.
        Datos.Sql(SQL, "", False, True)
        SQL = "ALTER TABLE DMED ALTER COLUMN FASDMED CHAR(5)"
        Datos.Sql(SQL, "", False, True)
        SQL = "ALTER TABLE DVCCO ALTER COLUMN FASDVCCO CHAR(5)"
        Datos.Sql(SQL, "", False, True)
        SQL = "ALTER TABLE HOPE ALTER COLUMN FASHOPE CHAR(5)"
        Datos.Sql(SQL, "", False, True)
        SQL = "ALTER TABLE MAECCO ALTER COLUMN FASMAECCO CHAR(5)"
        Datos.Sql(SQL, "", False, True)
        SQL = "ALTER TABLE OPE ALTER COLUMN FASOPE CHAR(5)"
        Datos.Sql(SQL, "", False, True)

        ' Called once all the column changes have run and before the new version is stored.
        Reduce_Log_Mdf(False)

        MiVersion = Nueva
        SQL = "UPDATE VERSION SET VER = '" + Nueva + "'"
        Datos.Sql(SQL, "", False, True)

        Abriendo.Text = "Nueva versión " + Nueva + " actualizada"
        Application.DoEvents()

    End Sub
    ''' <summary>
    ''' Adds image and flag columns to CAS and FAUCAS, a group column to CCO and three decimal
    ''' columns to DCO, and creates the GCCO table keyed on a five-character code.
    ''' </summary>
    Public Sub Version_544_545()
        Dim SQL As String
        Dim Nueva As String
        Dim NumeroVer As Integer

        'Actualizar Version
        NumeroVer = Val(Mid(MiVersion, 3, 3)) + 1
        Nueva = Mid(MiVersion, 1, 2) + Format(NumeroVer, "000")

        SQL = "UPDATE VERSION SET VER = 'X" + MiVersion + "'"
        Datos.Sql(SQL, "", False, True)
        Depura("Actualizando versión " + MiVersion + " a " + Nueva + " " + Datos_Catalogo_Usuario(), False)

        Abriendo.Text = "(" + Glo_Catalogo + ") Actualizando versión " + MiVersion + " a " + Nueva + ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then
            On Error Resume Next
        End If

        'Cambios en los programas
        SQL = "ALTER TABLE CAS ADD ISNCAS CHAR(1)"
        Datos.Sql(Arregla_Sql(SQL), "", False, True)
        SQL = "ALTER TABLE FAUCAS ADD ISNCAS CHAR(1)"
        Datos.Sql(Arregla_Sql(SQL), "", False, True)

        If SqlServer Then
            ' The image column type depends on the engine: IMAGE on SQL Server, OLEOBJECT on the
            ' other engine.
            SQL = "ALTER TABLE CAS ADD IMACAS IMAGE"
            Datos.Sql(Arregla_Sql(SQL), "", False, True)
            SQL = "ALTER TABLE FAUCAS ADD IMACAS IMAGE"
            Datos.Sql(Arregla_Sql(SQL), "", False, True)
        Else
            SQL = "ALTER TABLE CAS ADD IMACAS OLEOBJECT"
            Datos.Sql(Arregla_Sql(SQL), "", False, True)
            SQL = "ALTER TABLE FAUCAS ADD IMACAS OLEOBJECT"
            Datos.Sql(Arregla_Sql(SQL), "", False, True)
        End If

        SQL = "ALTER TABLE CCO ADD GRUCCO CHAR(5)"
        ' GRUCCO uses the same CHAR(5) width as CODGCCO in the GCCO table created below.
        Datos.Sql(Arregla_Sql(SQL), "", False, True)

        SQL = "ALTER TABLE DCO ADD CESTDCO DECIMAL"
        Datos.Sql(Arregla_Sql(SQL), "", False, True)
        SQL = "ALTER TABLE DCO ADD PESTDCO DECIMAL"
        Datos.Sql(Arregla_Sql(SQL), "", False, True)
        SQL = "ALTER TABLE DCO ADD TESTDCO DECIMAL"
        Datos.Sql(Arregla_Sql(SQL), "", False, True)

        ' CODGCCO is NOT NULL so that it can become the primary key or unique index added after
        ' the table is created.
        SQL = "CREATE TABLE GCCO (" _
            & " CODGCCO CHAR(5) NOT NULL, " _
            & " DESGCCO CHAR(50) , " _
            & " OBSGCCO MEMO " _
            & " )  "

        'Usar tablas
        Datos.Sql(Arregla_Sql(SQL), "", False, True)

        If SqlServer Then
            SQL = "ALTER TABLE [GCCO] WITH NOCHECK ADD CONSTRAINT [I_GCCO] PRIMARY KEY CLUSTERED ([CODGCCO]) ON [PRIMARY]"
            Datos.Sql(SQL, "", False, True)
        Else
            SQL = "CREATE UNIQUE INDEX [I_GCCO] ON [GCCO]([CODGCCO])"
            Datos.Sql(SQL, "", False, True)
        End If

        MiVersion = Nueva
        SQL = "UPDATE VERSION SET VER = '" + Nueva + "'"
        Datos.Sql(SQL, "", False, True)

        Abriendo.Text = "Nueva versión " + Nueva + " actualizada"
        Application.DoEvents()

    End Sub

End Class
