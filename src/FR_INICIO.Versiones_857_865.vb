' Upgrades the database schema one version at a time, with one sub per step, from 857 up to 865.
' Each sub runs the same sequence: it derives the next version from MiVersion, marks the VERSION
' table with an X-prefixed copy of the current version, logs and shows progress on the form, runs
' its schema statements through Sql, then stores the new version in MiVersion and in VERSION.
' Every step computes its target from the shared MiVersion, not from its own name. So the steps
' only yield the versions they are named for when they run in ascending order, each once.
' Iniciando7 decides whether a failing statement stops a step.
Partial Public Class FR_INICIO
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Adds 42 DECIMAL columns to OPE, named from six prefixes (HOE, HOF, HIAL, HFAL, HICO, HFCO)
    ''' crossed with seven letters (L, M, X, J, V, S, D) and the OPE suffix. It also adds one
    ''' VARCHAR(5) column to each of OPE, CCO and DCO.
    ''' </summary>
    Sub Version_864_865()
        Dim Version_Nueva As String
        Dim Version_Sig As Integer
        Dim sSql As String
        Version_Nueva = ""

        ' Characters 3 to 5 of MiVersion are read as a number and incremented, and the first two
        ' characters are kept. For example "01864" gives Val("864") + 1 = 865, so the result is
        ' "01865". Characters past position 5 are dropped. A non-numeric or missing part gives Val
        ' 0 and a suffix of "001". A suffix of 999 would format as "1000" and lengthen the string.
        Version_Sig = Val(Mid(MiVersion, 3, 3)) + 1
        Version_Nueva = Mid(MiVersion, 1, 2) & Format(Version_Sig, "000")

        ' While the step runs, VER holds the old version prefixed with X. The final UPDATE
        ' replaces it. If an error ends the sub before that, VER stays in the X form.
        sSql = "UPDATE VERSION SET VER = 'X" & MiVersion & "'"
        Call Sql(sSql, "", False, True)

        ' Datos_Catalogo_Usuario is appended so the log line identifies where the upgrade ran. The
        ' False argument is passed unchanged in every step.
        Call Depura("Actualizando versión " & MiVersion & " a " & Version_Nueva & " " & Datos_Catalogo_Usuario(), False)

        ' The label is set before the long run of SQL calls, and DoEvents lets the form repaint it
        ' and the wait cursor first, because the statements run on the UI thread.
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Version_Nueva & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        ' Once this runs, the handler stays active for the rest of the sub. Any statement that
        ' fails, for example adding a column that already exists, is skipped and the next one
        ' runs. Without it, the first failure leaves the sub and the version update at the end
        ' never happens.
        If Iniciando7 = True Then On Error Resume Next
        ''AQUI INSERTAMOS
        Call Sql(Arregla_Sql("ALTER TABLE OPE ADD HOELOPE DECIMAL"), "", False, True)
        Call Sql(Arregla_Sql("ALTER TABLE OPE ADD HOFLOPE DECIMAL"), "", False, True)
        Call Sql(Arregla_Sql("ALTER TABLE OPE ADD HIALLOPE DECIMAL"), "", False, True)
        Call Sql(Arregla_Sql("ALTER TABLE OPE ADD HFALLOPE DECIMAL"), "", False, True)
        Call Sql(Arregla_Sql("ALTER TABLE OPE ADD HICOLOPE DECIMAL"), "", False, True)
        Call Sql(Arregla_Sql("ALTER TABLE OPE ADD HFCOLOPE DECIMAL"), "", False, True)
        Call Sql(Arregla_Sql("ALTER TABLE OPE ADD HOEMOPE DECIMAL"), "", False, True)
        Call Sql(Arregla_Sql("ALTER TABLE OPE ADD HOFMOPE DECIMAL"), "", False, True)
        Call Sql(Arregla_Sql("ALTER TABLE OPE ADD HIALMOPE DECIMAL"), "", False, True)
        Call Sql(Arregla_Sql("ALTER TABLE OPE ADD HFALMOPE DECIMAL"), "", False, True)
        Call Sql(Arregla_Sql("ALTER TABLE OPE ADD HICOMOPE DECIMAL"), "", False, True)
        Call Sql(Arregla_Sql("ALTER TABLE OPE ADD HFCOMOPE DECIMAL"), "", False, True)
        Call Sql(Arregla_Sql("ALTER TABLE OPE ADD HOEXOPE DECIMAL"), "", False, True)
        Call Sql(Arregla_Sql("ALTER TABLE OPE ADD HOFXOPE DECIMAL"), "", False, True)
        Call Sql(Arregla_Sql("ALTER TABLE OPE ADD HIALXOPE DECIMAL"), "", False, True)
        Call Sql(Arregla_Sql("ALTER TABLE OPE ADD HFALXOPE DECIMAL"), "", False, True)
        Call Sql(Arregla_Sql("ALTER TABLE OPE ADD HICOXOPE DECIMAL"), "", False, True)
        Call Sql(Arregla_Sql("ALTER TABLE OPE ADD HFCOXOPE DECIMAL"), "", False, True)
        Call Sql(Arregla_Sql("ALTER TABLE OPE ADD HOEJOPE DECIMAL"), "", False, True)
        Call Sql(Arregla_Sql("ALTER TABLE OPE ADD HOFJOPE DECIMAL"), "", False, True)
        Call Sql(Arregla_Sql("ALTER TABLE OPE ADD HIALJOPE DECIMAL"), "", False, True)
        Call Sql(Arregla_Sql("ALTER TABLE OPE ADD HFALJOPE DECIMAL"), "", False, True)
        Call Sql(Arregla_Sql("ALTER TABLE OPE ADD HICOJOPE DECIMAL"), "", False, True)
        Call Sql(Arregla_Sql("ALTER TABLE OPE ADD HFCOJOPE DECIMAL"), "", False, True)
        Call Sql(Arregla_Sql("ALTER TABLE OPE ADD HOEVOPE DECIMAL"), "", False, True)
        Call Sql(Arregla_Sql("ALTER TABLE OPE ADD HOFVOPE DECIMAL"), "", False, True)
        Call Sql(Arregla_Sql("ALTER TABLE OPE ADD HIALVOPE DECIMAL"), "", False, True)
        Call Sql(Arregla_Sql("ALTER TABLE OPE ADD HFALVOPE DECIMAL"), "", False, True)
        Call Sql(Arregla_Sql("ALTER TABLE OPE ADD HICOVOPE DECIMAL"), "", False, True)
        Call Sql(Arregla_Sql("ALTER TABLE OPE ADD HFCOVOPE DECIMAL"), "", False, True)
        Call Sql(Arregla_Sql("ALTER TABLE OPE ADD HOESOPE DECIMAL"), "", False, True)
        Call Sql(Arregla_Sql("ALTER TABLE OPE ADD HOFSOPE DECIMAL"), "", False, True)
        Call Sql(Arregla_Sql("ALTER TABLE OPE ADD HIALSOPE DECIMAL"), "", False, True)
        Call Sql(Arregla_Sql("ALTER TABLE OPE ADD HFALSOPE DECIMAL"), "", False, True)
        Call Sql(Arregla_Sql("ALTER TABLE OPE ADD HICOSOPE DECIMAL"), "", False, True)
        Call Sql(Arregla_Sql("ALTER TABLE OPE ADD HFCOSOPE DECIMAL"), "", False, True)
        Call Sql(Arregla_Sql("ALTER TABLE OPE ADD HOEDOPE DECIMAL"), "", False, True)
        Call Sql(Arregla_Sql("ALTER TABLE OPE ADD HOFDOPE DECIMAL"), "", False, True)
        Call Sql(Arregla_Sql("ALTER TABLE OPE ADD HIALDOPE DECIMAL"), "", False, True)
        Call Sql(Arregla_Sql("ALTER TABLE OPE ADD HFALDOPE DECIMAL"), "", False, True)
        Call Sql(Arregla_Sql("ALTER TABLE OPE ADD HICODOPE DECIMAL"), "", False, True)
        Call Sql(Arregla_Sql("ALTER TABLE OPE ADD HFCODOPE DECIMAL"), "", False, True)
        ' These three text columns are added to three different tables in the same step.
        Call Sql(Arregla_Sql("ALTER TABLE OPE ADD TALLOPE VARCHAR(5)"), "", False, True)
        Call Sql(Arregla_Sql("ALTER TABLE CCO ADD TALLCCO VARCHAR(5)"), "", False, True)
        Call Sql(Arregla_Sql("ALTER TABLE DCO ADD TALLDCO VARCHAR(5)"), "", False, True)

        ' These calls are sent as written, without Arregla_Sql. They bind the default object
        ' DEF_CERO to four DHO columns through the SQL Server system procedure sp_bindefault, so
        ' on other engines those columns get no bound default from this step.
        If SqlServer = True Then
            Call Sql("exec SP_BINDEFAULT DEF_CERO,'DHO.HINDHO'", "", False, True)
            Call Sql("exec SP_BINDEFAULT DEF_CERO,'DHO.HFIDHO'", "", False, True)
            Call Sql("exec SP_BINDEFAULT DEF_CERO,'DHO.HINRDHO'", "", False, True)
            Call Sql("exec SP_BINDEFAULT DEF_CERO,'DHO.HFIRDHO'", "", False, True)
        End If

        ' MiVersion is updated before VER is written, so the in-memory version already matches the
        ' new one even if the UPDATE below fails while errors are being skipped.
        MiVersion = Version_Nueva
        ' Writing the plain version here clears the X marker set at the start of the step.
        sSql = "UPDATE VERSION SET VER = '" & Version_Nueva & "'"
        Call Sql(sSql, "", False, True)
        Abriendo.Text = "Nueva versión " & Version_Nueva & " actualizada"
        Application.DoEvents()
    End Sub
    ''' <summary>
    ''' Changes the type of CENTCLI and CENTDIE to VARCHAR(20) in place rather than adding new
    ''' columns.
    ''' </summary>
    Sub Version_863_864()
        Dim Version_Nueva As String
        Dim Version_Sig As Integer
        Dim sSql As String
        Version_Nueva = ""

        Version_Sig = Val(Mid(MiVersion, 3, 3)) + 1
        Version_Nueva = Mid(MiVersion, 1, 2) & Format(Version_Sig, "000")

        sSql = "UPDATE VERSION SET VER = 'X" & MiVersion & "'"
        Call Sql(sSql, "", False, True)

        Call Depura("Actualizando versión " & MiVersion & " a " & Version_Nueva & " " & Datos_Catalogo_Usuario(), False)

        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Version_Nueva & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 = True Then On Error Resume Next
        ''AQUI INSERTAMOS
        Call Sql(Arregla_Sql("ALTER TABLE CLI ALTER COLUMN CENTCLI VARCHAR(20)"), "", False, True)
        Call Sql(Arregla_Sql("ALTER TABLE DIE ALTER COLUMN CENTDIE VARCHAR(20)"), "", False, True)

        MiVersion = Version_Nueva
        sSql = "UPDATE VERSION SET VER = '" & Version_Nueva & "'"
        Call Sql(sSql, "", False, True)
        Abriendo.Text = "Nueva versión " & Version_Nueva & " actualizada"
        Application.DoEvents()
    End Sub
    ''' <summary>
    ''' Creates two new tables, CEVE and DEVE, with their keys, and adds two columns to BAL with
    ''' values filled in for existing rows.
    ''' </summary>
    Sub Version_862_863()
        Dim Version_Nueva As String
        Dim Version_Sig As Integer
        Dim sSql As String
        Version_Nueva = ""

        Version_Sig = Val(Mid(MiVersion, 3, 3)) + 1
        Version_Nueva = Mid(MiVersion, 1, 2) & Format(Version_Sig, "000")

        sSql = "UPDATE VERSION SET VER = 'X" & MiVersion & "'"
        Call Sql(sSql, "", False, True)

        Call Depura("Actualizando versión " & MiVersion & " a " & Version_Nueva & " " & Datos_Catalogo_Usuario(), False)

        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Version_Nueva & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 = True Then On Error Resume Next
        ''AQUI INSERTAMOS
        sSql = "CREATE TABLE CEVE ( NUMCEVE INT NOT NULL ,  FECCEVE DATE NOT NULL ,  ESTCEVE CHAR(1) NOT NULL ,  OBSCEVE VARCHAR(65)   ) "
        Call Sql(Arregla_Sql(sSql), "", False, True)
        ' On SQL Server the key is a clustered primary key added WITH NOCHECK. Other engines get
        ' an equivalent unique index under the same name I_CEVE.
        If SqlServer = True Then
            Call Sql("ALTER TABLE [CEVE] WITH NOCHECK ADD CONSTRAINT [I_CEVE] PRIMARY KEY CLUSTERED ([NUMCEVE]) ON [PRIMARY]", "", False, True)
        Else
            Call Sql("CREATE UNIQUE INDEX [I_CEVE] ON [CEVE]([NUMCEVE])", "", False, True)
        End If
        sSql = "CREATE TABLE DEVE ( NUMDEVE INT NOT NULL ,  LINDEVE INT NOT NULL ,  TIPDEVE CHAR(1) NOT NULL ,  AORDEVE INT NOT NULL ,  ADEDEVE INT NOT NULL ,  HORDEVE DECIMAL NOT NULL ,  LOTDEVE VARCHAR(20) ,  ARTDEVE VARCHAR(15) NOT NULL , DESDEVE VARCHAR(65) NULL , CANDEVE DECIMAL NOT NULL ,  DOCGDEVE CHAR(3) ,  TIPGDEVE CHAR(1) ,  NUMGDEVE INTEGER ,  LINGDEVE INTEGER   ) "
        Call Sql(Arregla_Sql(sSql), "", False, True)
        ' DEVE is keyed on NUMDEVE and LINDEVE together, so one number can hold many lines but
        ' each line number appears only once per number.
        If SqlServer = True Then
            Call Sql("ALTER TABLE [DEVE] WITH NOCHECK ADD CONSTRAINT [I_DEVE] PRIMARY KEY CLUSTERED ([NUMDEVE],[LINDEVE]) ON [PRIMARY]", "", False, True)
        Else
            Call Sql("CREATE UNIQUE INDEX [I_DEVE] ON [DEVE]([NUMDEVE],[LINDEVE])", "", False, True)
        End If


        sSql = "ALTER TABLE BAL ADD CLIBAL INTEGER"
        Call Sql(Arregla_Sql(sSql), "", False, True)
        sSql = "ALTER TABLE BAL ADD NUMTICBAL CHAR(1)"
        Call Sql(Arregla_Sql(sSql), "", False, True)
        ' These unfiltered UPDATEs give every existing BAL row 0 and 'N' instead of NULL. Rows
        ' inserted later get no value from here, because the columns were added without defaults.
        Call Sql("UPDATE BAL SET CLIBAL = 0", "", False, True)
        Call Sql("UPDATE BAL SET NUMTICBAL = 'N'", "", False, True)

        MiVersion = Version_Nueva
        sSql = "UPDATE VERSION SET VER = '" & Version_Nueva & "'"
        Call Sql(sSql, "", False, True)
        Abriendo.Text = "Nueva versión " & Version_Nueva & " actualizada"
        Application.DoEvents()
    End Sub
    ''' <summary>
    ''' Adds CAJBAL to BAL with a different definition depending on the engine.
    ''' </summary>
    Sub Version_861_862()
        Dim Version_Nueva As String
        Dim Version_Sig As Integer
        Dim sSql As String
        Version_Nueva = ""

        Version_Sig = Val(Mid(MiVersion, 3, 3)) + 1
        Version_Nueva = Mid(MiVersion, 1, 2) & Format(Version_Sig, "000")

        sSql = "UPDATE VERSION SET VER = 'X" & MiVersion & "'"
        Call Sql(sSql, "", False, True)

        Call Depura("Actualizando versión " & MiVersion & " a " & Version_Nueva & " " & Datos_Catalogo_Usuario(), False)

        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Version_Nueva & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 = True Then On Error Resume Next
        ''AQUI INSERTAMOS
        If SqlServer = True Then
            ' On SQL Server, NOT NULL with DEFAULT 0 fills existing rows with 0. The other branch
            ' adds a nullable column without a default, so existing rows there hold NULL.
            sSql = "ALTER TABLE BAL ADD CAJBAL TINYINT NOT NULL DEFAULT 0"
            Call Sql(Arregla_Sql(sSql), "", False, True)
        Else
            sSql = "ALTER TABLE BAL ADD CAJBAL TINYINT"
            Call Sql(Arregla_Sql(sSql), "", False, True)
        End If

        MiVersion = Version_Nueva
        sSql = "UPDATE VERSION SET VER = '" & Version_Nueva & "'"
        Call Sql(sSql, "", False, True)
        Abriendo.Text = "Nueva versión " & Version_Nueva & " actualizada"
        Application.DoEvents()
    End Sub
    ''' <summary>
    ''' Adds a TINYINT column and a DECIMAL column to CDCTC.
    ''' </summary>
    Sub Version_860_861()
        Dim Version_Nueva As String
        Dim Version_Sig As Integer
        Dim sSql As String
        Version_Nueva = ""

        Version_Sig = Val(Mid(MiVersion, 3, 3)) + 1
        Version_Nueva = Mid(MiVersion, 1, 2) & Format(Version_Sig, "000")

        sSql = "UPDATE VERSION SET VER = 'X" & MiVersion & "'"
        Call Sql(sSql, "", False, True)

        Call Depura("Actualizando versión " & MiVersion & " a " & Version_Nueva & " " & Datos_Catalogo_Usuario(), False)

        ' This step and the earlier ones also hide Buscar_Empresa before showing progress. The two
        ' newer steps above leave it unchanged.
        Buscar_Empresa.Visible = False
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Version_Nueva & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 = True Then On Error Resume Next
        ''AQUI INSERTAMOS

        sSql = "ALTER TABLE CDCTC ADD CAJCDCTC TINYINT"
        Call Sql(Arregla_Sql(sSql), "", False, True)

        sSql = "ALTER TABLE CDCTC ADD HORCDCTC DECIMAL"
        Call Sql(Arregla_Sql(sSql), "", False, True)

        MiVersion = Version_Nueva
        sSql = "UPDATE VERSION SET VER = '" & Version_Nueva & "'"
        Call Sql(sSql, "", False, True)
        Abriendo.Text = "Nueva versión " & Version_Nueva & " actualizada"
        Application.DoEvents()
    End Sub
    ''' <summary>
    ''' Adds a single DECIMAL column, INCMODE, to MODE.
    ''' </summary>
    Sub Version_859_860()
        Dim Version_Nueva As String
        Dim Version_Sig As Integer
        Dim sSql As String
        Version_Nueva = ""

        Version_Sig = Val(Mid(MiVersion, 3, 3)) + 1
        Version_Nueva = Mid(MiVersion, 1, 2) & Format(Version_Sig, "000")

        sSql = "UPDATE VERSION SET VER = 'X" & MiVersion & "'"
        Call Sql(sSql, "", False, True)

        Call Depura("Actualizando versión " & MiVersion & " a " & Version_Nueva & " " & Datos_Catalogo_Usuario(), False)

        Buscar_Empresa.Visible = False
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Version_Nueva & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 = True Then On Error Resume Next
        ''AQUI INSERTAMOS
        sSql = "ALTER TABLE MODE ADD INCMODE DECIMAL"
        Call Sql(Arregla_Sql(sSql), "", False, True)

        MiVersion = Version_Nueva
        sSql = "UPDATE VERSION SET VER = '" & Version_Nueva & "'"
        Call Sql(sSql, "", False, True)
        Abriendo.Text = "Nueva versión " & Version_Nueva & " actualizada"
        Application.DoEvents()
    End Sub
    ''' <summary>
    ''' Adds one INTEGER column to each of eight tables, each column named LINREL plus its table's
    ''' name.
    ''' </summary>
    Sub Version_858_859()
        Dim Version_Nueva As String
        Dim Version_Sig As Integer
        Dim sSql As String
        Version_Nueva = ""

        Version_Sig = Val(Mid(MiVersion, 3, 3)) + 1
        Version_Nueva = Mid(MiVersion, 1, 2) & Format(Version_Sig, "000")

        sSql = "UPDATE VERSION SET VER = 'X" & MiVersion & "'"
        Call Sql(sSql, "", False, True)

        Call Depura("Actualizando versión " & MiVersion & " a " & Version_Nueva & " " & Datos_Catalogo_Usuario(), False)

        Buscar_Empresa.Visible = False
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Version_Nueva & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 = True Then On Error Resume Next
        ''AQUI INSERTAMOS
        sSql = "ALTER TABLE DRC ADD LINRELDRC INTEGER"
        Call Sql(Arregla_Sql(sSql), "", False, True)
        sSql = "ALTER TABLE DPC ADD LINRELDPC INTEGER"
        Call Sql(Arregla_Sql(sSql), "", False, True)
        sSql = "ALTER TABLE DAC ADD LINRELDAC INTEGER"
        Call Sql(Arregla_Sql(sSql), "", False, True)
        sSql = "ALTER TABLE DFC ADD LINRELDFC INTEGER"
        Call Sql(Arregla_Sql(sSql), "", False, True)
        sSql = "ALTER TABLE DRP ADD LINRELDRP INTEGER"
        Call Sql(Arregla_Sql(sSql), "", False, True)
        sSql = "ALTER TABLE DPP ADD LINRELDPP INTEGER"
        Call Sql(Arregla_Sql(sSql), "", False, True)
        sSql = "ALTER TABLE DAP ADD LINRELDAP INTEGER"
        Call Sql(Arregla_Sql(sSql), "", False, True)
        sSql = "ALTER TABLE DFP ADD LINRELDFP INTEGER"
        Call Sql(Arregla_Sql(sSql), "", False, True)

        MiVersion = Version_Nueva
        sSql = "UPDATE VERSION SET VER = '" & Version_Nueva & "'"
        Call Sql(sSql, "", False, True)
        Abriendo.Text = "Nueva versión " & Version_Nueva & " actualizada"
        Application.DoEvents()
    End Sub
    ''' <summary>
    ''' Adds a two-character column, CODGEXART, to ART. It is the smallest of these steps but
    ''' follows the same marker, progress and version sequence.
    ''' </summary>
    Sub Version_857_858()
        Dim Version_Nueva As String
        Dim Version_Sig As Integer
        Dim sSql As String
        Version_Nueva = ""

        Version_Sig = Val(Mid(MiVersion, 3, 3)) + 1
        Version_Nueva = Mid(MiVersion, 1, 2) & Format(Version_Sig, "000")

        sSql = "UPDATE VERSION SET VER = 'X" & MiVersion & "'"
        Call Sql(sSql, "", False, True)

        Call Depura("Actualizando versión " & MiVersion & " a " & Version_Nueva & " " & Datos_Catalogo_Usuario(), False)

        Buscar_Empresa.Visible = False
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Version_Nueva & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 = True Then On Error Resume Next
        ''AQUI INSERTAMOS
        Call Sql(Arregla_Sql("ALTER TABLE ART ADD CODGEXART CHAR(2)"), "", False, True)


        ' The same closing sequence ends every step: memory first, then the VERSION row, then the
        ' final status text repainted through DoEvents.
        MiVersion = Version_Nueva
        sSql = "UPDATE VERSION SET VER = '" & Version_Nueva & "'"
        Call Sql(sSql, "", False, True)
        Abriendo.Text = "Nueva versión " & Version_Nueva & " actualizada"
        Application.DoEvents()
    End Sub
End Class
