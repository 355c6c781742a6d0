' Upgrades the database schema one version step at a time: each method moves the stored version
' forward by exactly one. Every method follows the same sequence. It derives the next version from
' the shared MiVersion and writes an X-prefixed marker to VERSION. It then runs its DDL, choosing
' statements by the SqlServer flag. Finally it updates MiVersion and writes the new version. Each
' step reads the MiVersion left by the previous one, so a caller must run them in ascending order;
' the Abriendo label shows progress to the user.
Partial Public Class FR_INICIO
    Inherits System.Windows.Forms.Form

    Sub Version_633_634()
        Dim NueVer As String
        Dim X As Integer

        ' Characters 3 to 5 of MiVersion are the step counter. For example, a value ending in
        ' "633" gives X = 634, and NueVer is the first two characters followed by "634". A counter
        ' of "999" gives "1000" and a longer string. A non-numeric counter makes Val return 0,
        ' which gives "001".
        X = Val(Mid(MiVersion, 3, 3)) + 1
        NueVer = Mid(MiVersion, 1, 2) & Format(X, "000")

        ' Stores the current version prefixed with X before any schema change. If the method stops
        ' partway, the row holds this marker rather than either version number.
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")

        ' Logs the transition with catalogue and user details. The same text, prefixed by the
        ' catalogue, goes to the progress label.
        Depura("Actualizando versión " & MiVersion & " a " & NueVer & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & NueVer & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        ' Lets the form repaint the label and wait cursor before the ALTER statements run.
        Application.DoEvents()
        If Iniciando7 Then
            ' Once set, this stays active for the rest of the method, so a failing statement, such
            ' as adding a column that already exists, is skipped. The final version write still
            ' runs. Without it, an error raised by Sql leaves the method with the X marker still
            ' stored.
            On Error Resume Next
        End If

        'cambios
        If SqlServer Then
            ' On SQL Server only the percentage column gets NOT NULL DEFAULT 0, so existing rows
            ' receive 0. The other engine adds it nullable with no default.
            Sql(Arregla_Sql("ALTER TABLE CLA ADD TARCLA CHAR(1)"))
            Sql(Arregla_Sql("ALTER TABLE CLA ADD PORCLA DECIMAL NOT NULL DEFAULT 0"))
        Else
            Sql(Arregla_Sql("ALTER TABLE CLA ADD TARCLA CHAR(1)"))
            Sql(Arregla_Sql("ALTER TABLE CLA ADD PORCLA DECIMAL"))
        End If

        ' MiVersion is updated before the final write, so the next upgrade step derives its number
        ' from this one.
        MiVersion = NueVer
        ' Replaces the X marker with the new version, which signals that the step completed.
        Sql("UPDATE VERSION SET VER = '" & NueVer & "'")

        Abriendo.Text = "Nueva versión " & NueVer & " actualizada"
        Application.DoEvents()
    End Sub

    Sub Version_632_633()
        Dim NueVer As String
        Dim X As Integer

        X = Val(Mid(MiVersion, 3, 3)) + 1
        NueVer = Mid(MiVersion, 1, 2) & Format(X, "000")

        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")

        Depura("Actualizando versión " & MiVersion & " a " & NueVer & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & NueVer & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then
            On Error Resume Next
        End If

        'cambios
        If SqlServer Then
            ' On SQL Server the two integer columns become non-null with 0 filled into existing
            ' rows. Elsewhere existing rows get NULL.
            Sql(Arregla_Sql("ALTER TABLE CLA ADD ALICLA INT NOT NULL DEFAULT 0"))
            Sql(Arregla_Sql("ALTER TABLE CLA ADD ALFCLA INT NOT NULL DEFAULT 0"))
        Else
            Sql(Arregla_Sql("ALTER TABLE CLA ADD ALICLA INT"))
            Sql(Arregla_Sql("ALTER TABLE CLA ADD ALFCLA INT"))
        End If

        MiVersion = NueVer
        Sql("UPDATE VERSION SET VER = '" & NueVer & "'")

        Abriendo.Text = "Nueva versión " & NueVer & " actualizada"
        Application.DoEvents()
    End Sub

    Sub Version_631_632()
        Dim NueVer As String, Sql_Aux As String
        Dim X As Integer

        X = Val(Mid(MiVersion, 3, 3)) + 1
        NueVer = Mid(MiVersion, 1, 2) & Format(X, "000")

        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")

        Depura("Actualizando versión " & MiVersion & " a " & NueVer & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & NueVer & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then
            On Error Resume Next
        End If

        'cambios
        Sql_Aux = "CREATE TABLE DCOR ( CCODCOR CHAR(8) NOT NULL, FASDCOR CHAR(5) NOT NULL, LINDCOR INT NOT NULL, PORDCOR DECIMAL NOT NULL, SIOCDCOR CHAR(1) NOT NULL, RIOCDCOR CHAR(1) NOT NULL, CCODESDCOR CHAR(8) NOT NULL, FASDESDCOR CHAR(5) NOT NULL )"
        ' On SQL Server the key is a clustered primary key constraint; other engines get a unique
        ' index of the same name over the same three columns.
        Sql(Arregla_Sql(Sql_Aux))
        If SqlServer Then
            Sql("ALTER TABLE [DCOR] WITH NOCHECK ADD CONSTRAINT [I_DCOR] PRIMARY KEY CLUSTERED ([CCODCOR],[FASDCOR],[LINDCOR]) ON [PRIMARY]")
        Else
            Sql("CREATE UNIQUE INDEX [I_DCOR] ON [DCOR]([CCODCOR],[FASDCOR],[LINDCOR])")
        End If
        Sql(Arregla_Sql("ALTER TABLE CLI ADD CNAECLI VARCHAR(20)"))
        Sql(Arregla_Sql("ALTER TABLE PRO ADD CNAEPRO VARCHAR(20)"))
        If SqlServer Then
            ' The default 'C' fills every existing DVCCO row on SQL Server. On the other engine
            ' the column is added without a default, so existing rows start as NULL.
            Sql(Arregla_Sql("ALTER TABLE DVCCO ADD IOCDVCCO CHAR(1) NOT NULL DEFAULT 'C'"))
        Else
            Sql(Arregla_Sql("ALTER TABLE DVCCO ADD IOCDVCCO CHAR(1)"))
        End If
        ' Runs on both engines after the column exists. Rows whose FASDVCCO starts with 7 become
        ' 'I'; all other rows keep 'C' or NULL depending on the branch above.
        Sql("UPDATE DVCCO SET IOCDVCCO = 'I' WHERE FASDVCCO LIKE '7%'")

        MiVersion = NueVer
        Sql("UPDATE VERSION SET VER = '" & NueVer & "'")

        Abriendo.Text = "Nueva versión " & NueVer & " actualizada"
        Application.DoEvents()
    End Sub

    Sub Version_630_631()
        Dim NueVer As String, Sql_Aux As String
        Dim X As Integer

        X = Val(Mid(MiVersion, 3, 3)) + 1
        NueVer = Mid(MiVersion, 1, 2) & Format(X, "000")

        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")

        Depura("Actualizando versión " & MiVersion & " a " & NueVer & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & NueVer & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then
            On Error Resume Next
        End If

        'cambios
        Sql_Aux = "CREATE TABLE SERCRC ( CODSERCRC CHAR(3) NOT NULL ,  NOMSERCRC CHAR(50) )"
        ' Eight code tables with the same shape follow, each with a three-character code key and a
        ' 50-character name. Each is created and then keyed by a primary key or a unique index,
        ' depending on the engine.
        Sql(Arregla_Sql(Sql_Aux))
        If SqlServer Then
            Sql("ALTER TABLE [SERCRC] WITH NOCHECK ADD CONSTRAINT [I_SERCRC] PRIMARY KEY CLUSTERED ([CODSERCRC]) ON [PRIMARY]")
        Else
            Sql("CREATE UNIQUE INDEX [I_SERCRC] ON [SERCRC]([CODSERCRC])")
        End If
        Sql_Aux = "CREATE TABLE SERCPC ( CODSERCPC CHAR(3) NOT NULL ,  NOMSERCPC CHAR(50) )"
        Sql(Arregla_Sql(Sql_Aux))
        If SqlServer Then
            Sql("ALTER TABLE [SERCPC] WITH NOCHECK ADD CONSTRAINT [I_SERCPC] PRIMARY KEY CLUSTERED ([CODSERCPC]) ON [PRIMARY]")
        Else
            Sql("CREATE UNIQUE INDEX [I_SERCPC] ON [SERCPC]([CODSERCPC])")
        End If
        Sql_Aux = "CREATE TABLE SERCAC ( CODSERCAC CHAR(3) NOT NULL ,  NOMSERCAC CHAR(50) )"
        Sql(Arregla_Sql(Sql_Aux))
        If SqlServer Then
            Sql("ALTER TABLE [SERCAC] WITH NOCHECK ADD CONSTRAINT [I_SERCAC] PRIMARY KEY CLUSTERED ([CODSERCAC]) ON [PRIMARY]")
        Else
            Sql("CREATE UNIQUE INDEX [I_SERCAC] ON [SERCAC]([CODSERCAC])")
        End If
        Sql_Aux = "CREATE TABLE SERCFC ( CODSERCFC CHAR(3) NOT NULL ,  NOMSERCFC CHAR(50) )"
        Sql(Arregla_Sql(Sql_Aux))
        If SqlServer Then
            Sql("ALTER TABLE [SERCFC] WITH NOCHECK ADD CONSTRAINT [I_SERCFC] PRIMARY KEY CLUSTERED ([CODSERCFC]) ON [PRIMARY]")
        Else
            Sql("CREATE UNIQUE INDEX [I_SERCFC] ON [SERCFC]([CODSERCFC])")
        End If
        Sql_Aux = "CREATE TABLE SERCRP ( CODSERCRP CHAR(3) NOT NULL ,  NOMSERCRP CHAR(50) )"
        Sql(Arregla_Sql(Sql_Aux))
        If SqlServer Then
            Sql("ALTER TABLE [SERCRP] WITH NOCHECK ADD CONSTRAINT [I_SERCRP] PRIMARY KEY CLUSTERED ([CODSERCRP]) ON [PRIMARY]")
        Else
            Sql("CREATE UNIQUE INDEX [I_SERCRP] ON [SERCRP]([CODSERCRP])")
        End If
        Sql_Aux = "CREATE TABLE SERCPP ( CODSERCPP CHAR(3) NOT NULL ,  NOMSERCPP CHAR(50) )"
        Sql(Arregla_Sql(Sql_Aux))
        If SqlServer Then
            Sql("ALTER TABLE [SERCPP] WITH NOCHECK ADD CONSTRAINT [I_SERCPP] PRIMARY KEY CLUSTERED ([CODSERCPP]) ON [PRIMARY]")
        Else
            Sql("CREATE UNIQUE INDEX [I_SERCPP] ON [SERCPP]([CODSERCPP])")
        End If
        Sql_Aux = "CREATE TABLE SERCAP ( CODSERCAP CHAR(3) NOT NULL ,  NOMSERCAP CHAR(50) )"
        Sql(Arregla_Sql(Sql_Aux))
        If SqlServer Then
            Sql("ALTER TABLE [SERCAP] WITH NOCHECK ADD CONSTRAINT [I_SERCAP] PRIMARY KEY CLUSTERED ([CODSERCAP]) ON [PRIMARY]")
        Else
            Sql("CREATE UNIQUE INDEX [I_SERCAP] ON [SERCAP]([CODSERCAP])")
        End If
        Sql_Aux = "CREATE TABLE SERCFP ( CODSERCFP CHAR(3) NOT NULL ,  NOMSERCFP CHAR(50) )"
        Sql(Arregla_Sql(Sql_Aux))
        If SqlServer Then
            Sql("ALTER TABLE [SERCFP] WITH NOCHECK ADD CONSTRAINT [I_SERCFP] PRIMARY KEY CLUSTERED ([CODSERCFP]) ON [PRIMARY]")
        Else
            Sql("CREATE UNIQUE INDEX [I_SERCFP] ON [SERCFP]([CODSERCFP])")
        End If

        ' Adds the SERIEDOC parameter for the XTODOS user with the value 'N', so the
        ' document-series option starts disabled.
        Sql("INSERT INTO PAR ( USUPAR,CODPAR, NOMPAR, VALPAR ) VALUES ( 'XTODOS','SERIEDOC','¿Utiliza series de documentos (S/N)?','N')")

        MiVersion = NueVer
        Sql("UPDATE VERSION SET VER = '" & NueVer & "'")

        Abriendo.Text = "Nueva versión " & NueVer & " actualizada"
        Application.DoEvents()
    End Sub

    Sub Version_629_630()
        Dim NueVer As String, Sql_Aux As String
        Dim X As Integer

        X = Val(Mid(MiVersion, 3, 3)) + 1
        NueVer = Mid(MiVersion, 1, 2) & Format(X, "000")

        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")

        Depura("Actualizando versión " & MiVersion & " a " & NueVer & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & NueVer & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then
            On Error Resume Next
        End If

        'cambios 
        Sql_Aux = "ALTER TABLE CLI ADD CODPROCLI VARCHAR(20)"
        ' Adds a single nullable column; no engine-specific branch is needed.
        Sql(Arregla_Sql(Sql_Aux))

        MiVersion = NueVer
        Sql("UPDATE VERSION SET VER = '" & NueVer & "'")

        Abriendo.Text = "Nueva versión " & NueVer & " actualizada"
        Application.DoEvents()
    End Sub

    Sub Version_628_629()
        Dim NueVer As String, Sql_Aux As String
        Dim X As Integer

        X = Val(Mid(MiVersion, 3, 3)) + 1
        NueVer = Mid(MiVersion, 1, 2) & Format(X, "000")

        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")

        Depura("Actualizando versión " & MiVersion & " a " & NueVer & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & NueVer & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then
            On Error Resume Next
        End If

        'cambios aquí
        Sql_Aux = "ALTER TABLE MAQ ADD MATMAQ VARCHAR(50)"
        Sql(Arregla_Sql(Sql_Aux))
        ' Both CFA columns are dropped, one statement each. If a column is already absent, the
        ' drop fails and is skipped only when the error handler above is active.
        Sql_Aux = "ALTER TABLE CFA DROP COLUMN CCOCFA"
        Sql(Arregla_Sql(Sql_Aux))
        Sql_Aux = "ALTER TABLE CFA DROP COLUMN FASCFA"
        Sql(Arregla_Sql(Sql_Aux))

        ' Added without NOT NULL or a default, so existing DMO rows hold NULL in LC1DMO.
        Sql_Aux = "ALTER TABLE DMO ADD LC1DMO DECIMAL"
        Sql(Arregla_Sql(Sql_Aux))

        MiVersion = NueVer
        Sql("UPDATE VERSION SET VER = '" & NueVer & "'")

        Abriendo.Text = "Nueva versión " & NueVer & " actualizada"
        Application.DoEvents()
    End Sub

    Sub Version_627_628()
        Dim NueVer As String, Sql_Aux As String
        Dim X As Integer

        X = Val(Mid(MiVersion, 3, 3)) + 1
        NueVer = Mid(MiVersion, 1, 2) & Format(X, "000")

        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")

        Depura("Actualizando versión " & MiVersion & " a " & NueVer & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & NueVer & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then
            On Error Resume Next
        End If

        'cambios aquí
        Sql(Arregla_Sql("DROP TABLE ARTCCO"))

        Sql_Aux = "ALTER TABLE ALM ADD CCOALM CHAR(8)"
        Sql(Arregla_Sql(Sql_Aux))

        MiVersion = NueVer
        Sql("UPDATE VERSION SET VER = '" & NueVer & "'")

        Abriendo.Text = "Nueva versión " & NueVer & " actualizada"
        Application.DoEvents()
    End Sub

    Sub Version_626_627()
        Dim NueVer As String, Sql_Aux As String
        Dim X As Integer

        X = Val(Mid(MiVersion, 3, 3)) + 1
        NueVer = Mid(MiVersion, 1, 2) & Format(X, "000")

        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")

        Depura("Actualizando versión " & MiVersion & " a " & NueVer & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & NueVer & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then
            On Error Resume Next
        End If

        ' Every key column is NOT NULL, and the cost and stock columns default to 0.
        Sql_Aux = "CREATE TABLE ARTCCO(AÑOARTCCO INT NOT NULL,MESARTCCO INT NOT NULL,CCOARTCCO CHAR(8) NOT NULL,CODARTCCO VARCHAR(15) NOT NULL,LOTARTCCO VARCHAR(20) NOT NULL,COSARTCCO DECIMAL NOT NULL DEFAULT (0),STOARTCCO DECIMAL NOT NULL DEFAULT (0))"
        If SqlServer = False Then
            ' On the non-SQL Server engine the DEFAULT (0) clauses are stripped and the NOT NULL
            ' constraints stay. Inserts there must therefore supply COSARTCCO and STOARTCCO.
            Sql_Aux = Replace(Sql_Aux, "DEFAULT (0)", "")
        End If
        Sql(Arregla_Sql(Sql_Aux))
        If SqlServer Then
            ' The five-column key means one row per year, month, ARTCCO cost-centre code, article
            ' and lot.
            Sql("ALTER TABLE [ARTCCO] WITH NOCHECK ADD CONSTRAINT [I_ARTCCO] PRIMARY KEY CLUSTERED ([AÑOARTCCO],[MESARTCCO],[CCOARTCCO],[CODARTCCO],[LOTARTCCO]) ON [PRIMARY]")
        Else
            Sql("CREATE UNIQUE INDEX [I_ARTCCO] ON [ARTCCO]([AÑOARTCCO],[MESARTCCO],[CCOARTCCO],[CODARTCCO],[LOTARTCCO])")
        End If
        If SqlServer Then
            ' NULL or empty values in the three INM columns are replaced with '0' first. Without
            ' this, the ALTER COLUMN ... NOT NULL below would fail on rows that still hold NULL.
            Sql("UPDATE INM SET CUEINM = '0' WHERE ISNULL(CUEINM,'') = ''")
            Sql("UPDATE INM SET GASINM = '0' WHERE ISNULL(GASINM,'') = ''")
            Sql("UPDATE INM SET ACUINM = '0' WHERE ISNULL(ACUINM,'') = ''")
            ' Narrows or fixes each column as CHAR(10) NOT NULL; this only runs on SQL Server, so
            ' other engines keep their existing definition.
            Sql("ALTER TABLE INM ALTER COLUMN CUEINM CHAR(10) NOT NULL")
            Sql("ALTER TABLE INM ALTER COLUMN GASINM CHAR(10) NOT NULL")
            Sql("ALTER TABLE INM ALTER COLUMN ACUINM CHAR(10) NOT NULL")

        End If
        MiVersion = NueVer
        Sql("UPDATE VERSION SET VER = '" & NueVer & "'")

        ' Shown in the progress label once the step has completed.
        Abriendo.Text = "Nueva versión " & NueVer & " actualizada"
        Application.DoEvents()
    End Sub
End Class
