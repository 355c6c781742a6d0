' Steps the database schema forward one version at a time, with one public method for each
' increment from 846 up to 857. Each method runs the same sequence. It derives the next version
' string from Comun_Publico.MiVersion and marks the VERSION table with an X-prefixed copy of the
' current version. It then shows progress on the form, runs its DDL and data updates through sql,
' and finally stores the new version both in Comun_Publico.MiVersion and in VERSION. Each method
' reads the shared version that the previous one wrote, so they must run in ascending order, once
' per step. When Iniciando7 is set, failing statements are skipped instead of stopping the step.
Partial Public Class FR_INICIO
    Inherits System.Windows.Forms.Form

    Public Sub Version_856_857()
        Dim MiVersion As String
        ' Takes characters 3 to 5 of the current version, converts them with Val and adds one, so
        ' a value such as "AB856" gives 857. A non-numeric middle makes Val return 0, giving 1. A
        ' middle of 999 gives 1000, which Format below keeps as four digits.
        Dim snum As Integer = Val(Mid(Comun_Publico.MiVersion, 3, 3)) + 1
        ' Keeps the first two characters and appends the counter padded to three digits, so
        ' "AB856" becomes "AB857". Any characters after position 5 are dropped.
        MiVersion = Mid(Comun_Publico.MiVersion, 1, 2) + (Format(snum, "000"))
        ' Prefixes the current version with X in VERSION before any schema change. If the step
        ' stops partway, the stored value is no longer a plain version number. Only the final
        ' UPDATE in this method replaces it.
        sql("UPDATE VERSION SET VER = 'X" & Comun_Publico.MiVersion & "'", "", False, True)
        ' Logs the old-to-new transition together with Datos_Catalogo_Usuario before any work
        ' starts.
        Depura("Actualizando versión " & Comun_Publico.MiVersion & " a " & MiVersion & " " & Datos_Catalogo_Usuario(), False)
        Buscar_Empresa.Visible = False
        Abriendo.Text = "(" & Comun_Publico.Glo_Catalogo & ") Actualizando versión " & Comun_Publico.MiVersion & " a " & MiVersion & ". Espere..."
        ' The wait cursor and the label text set above only appear once DoEvents lets the form
        ' repaint before the blocking statements run.
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        ' Errors are ignored only while Iniciando7 is True, so re-running a step whose table or
        ' column already exists still reaches the version write. Otherwise the first failing
        ' statement raises out of the method, and VERSION keeps the X-prefixed value.
        If Iniciando7 Then
            On Error Resume Next
        End If
        ' Every column except CODPOR is nullable. The key is added by a separate statement below
        ' because its syntax differs between engines.
        Dim cTabla As String = "CREATE TABLE POR ( " &
            "CODPOR INTEGER NOT NULL ,  " &
            "ENVIPOR CHAR(2),  " &
            "ENVFPOR CHAR(2),  " &
            "CLIIPOR INTEGER,  " &
            "CLIFPOR INTEGER,  " &
            "TOTIPOR DECIMAL,  " &
            "TOTFPOR DECIMAL,  " &
            "CPOIPOR VARCHAR(8),  " &
            "CPOFPOR VARCHAR(8),  " &
            "CPAIIPOR CHAR(2),  " &
            "CPAIFPOR CHAR(2),  " &
            "PORPOR CHAR(1),  " &
            "FPAIPOR INTEGER,  " &
            "FPAFPOR INTEGER,  " &
            "PESIPOR DECIMAL,  " &
            "PESFPOR DECIMAL,  " &
            "VOLIPOR DECIMAL,  " &
            "VOLFPOR DECIMAL,  " &
            "OBSPOR MEMO,  " &
            "IPOPORPOR CHAR(1),  " &
            "IMPPOR DECIMAL,  " &
            "PORIMPPOR DECIMAL,  " &
            "PORPESPOR DECIMAL,  " &
            "PORVOLPOR DECIMAL " &
            ") "
        ' The CREATE statement goes through Arregla_Sql before execution, while the ALTER and
        ' UPDATE statements later in this method are passed to sql unchanged.
        sql(Arregla_Sql(cTabla), "", False, True)
        ' On SQL Server, uniqueness of CODPOR comes from a clustered primary key named I_POR. On
        ' other engines, a unique index with the same name is created instead. WITH NOCHECK skips
        ' validating existing rows, and the table has none yet.
        If SqlServer Then
            sql("ALTER TABLE [POR] WITH NOCHECK ADD CONSTRAINT [I_POR] PRIMARY KEY CLUSTERED ([CODPOR]) ON [PRIMARY]", "", False, True)
        Else
            sql("CREATE UNIQUE INDEX [I_POR] ON [POR]([CODPOR])", "", False, True)
        End If
        ' Adding the column leaves it NULL in existing rows, so the following UPDATE gives every
        ' row an explicit 0. The ALTER must come first or the UPDATE fails.
        sql("ALTER TABLE BAL ADD BASBAL INTEGER", "", False, True)
        sql("UPDATE BAL SET BASBAL = 0", "", False, True)
        'Grabación del nuevo número de versión
        Comun_Publico.MiVersion = MiVersion
        ' MiVersion has already been updated in memory at this point, so the next step derives its
        ' number from the new value even if this write is skipped under Iniciando7.
        sql("UPDATE VERSION SET VER = '" & MiVersion & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & MiVersion & " actualizada"
        Application.DoEvents()
    End Sub
    ''' <summary>
    ''' Follows the same sequence as Version_856_857 but only creates table PLG, which is keyed on
    ''' CODPLG.
    ''' </summary>
    Public Sub Version_855_856()
        Dim MiVersion As String
        Dim snum As Integer = Val(Mid(Comun_Publico.MiVersion, 3, 3)) + 1
        MiVersion = Mid(Comun_Publico.MiVersion, 1, 2) + (Format(snum, "000"))
        sql("UPDATE VERSION SET VER = 'X" & Comun_Publico.MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & Comun_Publico.MiVersion & " a " & MiVersion & " " & Datos_Catalogo_Usuario(), False)
        Buscar_Empresa.Visible = False
        Abriendo.Text = "(" & Comun_Publico.Glo_Catalogo & ") Actualizando versión " & Comun_Publico.MiVersion & " a " & MiVersion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then
            On Error Resume Next
        End If
        Dim cTabla As String = "CREATE TABLE PLG ( " &
            "CODPLG INTEGER NOT NULL ,  " &
            "FABPLG VARCHAR(5),  " &
            "MOIPLG VARCHAR(30),  " &
            "MOFPLG VARCHAR(30),  " &
            "CATPLG VARCHAR(3),  " &
            "IMPPLG DECIMAL " &
            ") "
        ' As with POR, the CREATE text is passed through Arregla_Sql, and the key is created
        ' separately per engine.
        sql(Arregla_Sql(cTabla), "", False, True)
        ' Uses the same engine split as for POR: a clustered primary key on SQL Server, otherwise
        ' a unique index. Both are named I_PLG.
        If SqlServer Then
            sql("ALTER TABLE [PLG] WITH NOCHECK ADD CONSTRAINT [I_PLG] PRIMARY KEY CLUSTERED ([CODPLG]) ON [PRIMARY]", "", False, True)
        Else
            sql("CREATE UNIQUE INDEX [I_PLG] ON [PLG]([CODPLG])", "", False, True)
        End If
        'Grabación del nuevo número de versión
        Comun_Publico.MiVersion = MiVersion
        ' Writing the incremented version here is what lets the next step in the chain compute its
        ' own number correctly.
        sql("UPDATE VERSION SET VER = '" & MiVersion & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & MiVersion & " actualizada"
        Application.DoEvents()
    End Sub
    ''' <summary>
    ''' Adds DECBAL to BAL and fills it for all existing rows.
    ''' </summary>
    Public Sub Version_854_855()
        Dim MiVersion As String
        Dim snum As Integer = Val(Mid(Comun_Publico.MiVersion, 3, 3)) + 1
        MiVersion = Mid(Comun_Publico.MiVersion, 1, 2) + (Format(snum, "000"))
        sql("UPDATE VERSION SET VER = 'X" & Comun_Publico.MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & Comun_Publico.MiVersion & " a " & MiVersion & " " & Datos_Catalogo_Usuario(), False)
        Buscar_Empresa.Visible = False
        Abriendo.Text = "(" & Comun_Publico.Glo_Catalogo & ") Actualizando versión " & Comun_Publico.MiVersion & " a " & MiVersion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then
            On Error Resume Next
        End If
        sql("ALTER TABLE BAL ADD DECBAL INTEGER", "", False, True)
        ' The new column starts NULL, so every existing row is set to 2 explicitly. Rows inserted
        ' later get no value from this step.
        sql("UPDATE BAL SET DECBAL = 2", "", False, True)
        'Grabación del nuevo número de versión
        Comun_Publico.MiVersion = MiVersion
        sql("UPDATE VERSION SET VER = '" & MiVersion & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & MiVersion & " actualizada"
        Application.DoEvents()
    End Sub
    ''' <summary>
    ''' Adds two CHAR(1) columns without any backfill, so existing rows in CAC and CLP keep NULL in
    ''' them.
    ''' </summary>
    Public Sub Version_853_854()
        Dim MiVersion As String
        Dim snum As Integer = Val(Mid(Comun_Publico.MiVersion, 3, 3)) + 1
        MiVersion = Mid(Comun_Publico.MiVersion, 1, 2) + (Format(snum, "000"))
        sql("UPDATE VERSION SET VER = 'X" & Comun_Publico.MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & Comun_Publico.MiVersion & " a " & MiVersion & " " & Datos_Catalogo_Usuario(), False)
        Buscar_Empresa.Visible = False
        Abriendo.Text = "(" & Comun_Publico.Glo_Catalogo & ") Actualizando versión " & Comun_Publico.MiVersion & " a " & MiVersion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then
            On Error Resume Next
        End If
        ' The two ALTER statements are independent. Under Iniciando7, a failure on CAC does not
        ' prevent the change to CLP.
        sql("ALTER TABLE CAC ADD SITUACAC CHAR(1)", "", False, True)
        sql("ALTER TABLE CLP ADD FACCLP CHAR(1)", "", False, True)
        'Grabación del nuevo número de versión
        Comun_Publico.MiVersion = MiVersion
        sql("UPDATE VERSION SET VER = '" & MiVersion & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & MiVersion & " actualizada"
        Application.DoEvents()
    End Sub
    ''' <summary>
    ''' Widens DI1CLI and DI1PRO in place with ALTER COLUMN, keeping the existing data.
    ''' </summary>
    Public Sub Version_852_853()
        Dim MiVersion As String
        Dim snum As Integer = Val(Mid(Comun_Publico.MiVersion, 3, 3)) + 1
        MiVersion = Mid(Comun_Publico.MiVersion, 1, 2) + (Format(snum, "000"))
        sql("UPDATE VERSION SET VER = 'X" & Comun_Publico.MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & Comun_Publico.MiVersion & " a " & MiVersion & " " & Datos_Catalogo_Usuario(), False)
        Buscar_Empresa.Visible = False
        Abriendo.Text = "(" & Comun_Publico.Glo_Catalogo & ") Actualizando versión " & Comun_Publico.MiVersion & " a " & MiVersion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then
            On Error Resume Next
        End If
        ' These statements go straight to sql without Arregla_Sql, so the ALTER COLUMN text
        ' reaches the database exactly as written.
        sql("ALTER TABLE CLI ALTER COLUMN DI1CLI VARCHAR(100)", "", False, True)
        sql("ALTER TABLE PRO ALTER COLUMN DI1PRO VARCHAR(100)", "", False, True)
        'Grabación del nuevo número de versión
        Comun_Publico.MiVersion = MiVersion
        sql("UPDATE VERSION SET VER = '" & MiVersion & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & MiVersion & " actualizada"
        Application.DoEvents()
    End Sub
    ''' <summary>
    ''' Adds SUFORDBCO to BCO and seeds it from the existing SUFBCO column.
    ''' </summary>
    Public Sub Version_851_852()
        Dim MiVersion As String
        Dim snum As Integer = Val(Mid(Comun_Publico.MiVersion, 3, 3)) + 1
        MiVersion = Mid(Comun_Publico.MiVersion, 1, 2) + (Format(snum, "000"))
        sql("UPDATE VERSION SET VER = 'X" & Comun_Publico.MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & Comun_Publico.MiVersion & " a " & MiVersion & " " & Datos_Catalogo_Usuario(), False)
        Buscar_Empresa.Visible = False
        Abriendo.Text = "(" & Comun_Publico.Glo_Catalogo & ") Actualizando versión " & Comun_Publico.MiVersion & " a " & MiVersion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then
            On Error Resume Next
        End If
        Dim cSql As String = "ALTER TABLE BCO ADD SUFORDBCO CHAR(3)"
        ' The column must exist before the UPDATE below copies into it. The copy then leaves every
        ' existing bank row with the same value in SUFORDBCO as in SUFBCO.
        sql(Arregla_Sql(cSql), "", False, True)
        sql("UPDATE BCO SET SUFORDBCO = SUFBCO", "", False, True)
        'Grabación del nuevo número de versión
        Comun_Publico.MiVersion = MiVersion
        sql("UPDATE VERSION SET VER = '" & MiVersion & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & MiVersion & " actualizada"
        Application.DoEvents()
    End Sub
    ''' <summary>
    ''' Widens a long list of columns across many tables, and in some audit-style tables prefixed
    ''' FAU, to VARCHAR(100).
    ''' </summary>
    Public Sub Version_850_851()
        Dim MiVersion As String
        Dim snum As Integer = Val(Mid(Comun_Publico.MiVersion, 3, 3)) + 1
        MiVersion = Mid(Comun_Publico.MiVersion, 1, 2) + (Format(snum, "000"))
        sql("UPDATE VERSION SET VER = 'X" & Comun_Publico.MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & Comun_Publico.MiVersion & " a " & MiVersion & " " & Datos_Catalogo_Usuario(), False)
        Buscar_Empresa.Visible = False
        Abriendo.Text = "(" & Comun_Publico.Glo_Catalogo & ") Actualizando versión " & Comun_Publico.MiVersion & " a " & MiVersion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then
            On Error Resume Next
        End If
        ' Each ALTER is independent, with no Arregla_Sql. Without Iniciando7, the first statement
        ' that fails, for example one naming a table this database lacks, stops the method before
        ' the version write.
        sql("ALTER TABLE DIE ALTER COLUMN DieDie VARCHAR(100)", "", False, True)
        sql("ALTER TABLE FAUDIE ALTER COLUMN DieDie VARCHAR(100)", "", False, True)
        sql("ALTER TABLE DIP ALTER COLUMN DieDip VARCHAR(100)", "", False, True)
        sql("ALTER TABLE FAUDIP ALTER COLUMN DieDip VARCHAR(100)", "", False, True)
        sql("ALTER TABLE FAUETI ALTER COLUMN DIEFAUETI VARCHAR(100)", "", False, True)
        sql("ALTER TABLE PDDIE ALTER COLUMN DIEPDDIE VARCHAR(100)", "", False, True)
        sql("ALTER TABLE FAUAFC ALTER COLUMN DirAfc VARCHAR(100)", "", False, True)
        sql("ALTER TABLE AFC ALTER COLUMN DirAfc VARCHAR(100)", "", False, True)
        sql("ALTER TABLE FAUAFP ALTER COLUMN DirAfp VARCHAR(100)", "", False, True)
        sql("ALTER TABLE AFP ALTER COLUMN DirAfp VARCHAR(100)", "", False, True)
        sql("ALTER TABLE AGE ALTER COLUMN DirAge VARCHAR(100)", "", False, True)
        sql("ALTER TABLE BCO ALTER COLUMN DirBco VARCHAR(100)", "", False, True)
        sql("ALTER TABLE CCO ALTER COLUMN DIRCCO VARCHAR(100)", "", False, True)
        sql("ALTER TABLE CET ALTER COLUMN DIRCET VARCHAR(100)", "", False, True)
        sql("ALTER TABLE CFGGEN ALTER COLUMN DIRCFGGEN VARCHAR(100)", "", False, True)
        sql("ALTER TABLE CLI ALTER COLUMN DirCli VARCHAR(100)", "", False, True)
        sql("ALTER TABLE FAUCLI ALTER COLUMN DirCli VARCHAR(100)", "", False, True)
        sql("ALTER TABLE AGV ALTER COLUMN DIRCLIAGV VARCHAR(100)", "", False, True)
        sql("ALTER TABLE CLP ALTER COLUMN DIRCLP VARCHAR(100)", "", False, True)
        sql("ALTER TABLE EDIF ALTER COLUMN DIREDIF VARCHAR(100)", "", False, True)
        sql("ALTER TABLE ENV ALTER COLUMN DIRENV VARCHAR(100)", "", False, True)
        sql("ALTER TABLE ESPA ALTER COLUMN DIRESPA VARCHAR(100)", "", False, True)
        sql("ALTER TABLE ETIEAN ALTER COLUMN DIRETI VARCHAR(100)", "", False, True)
        sql("ALTER TABLE ETI ALTER COLUMN DirEti VARCHAR(100)", "", False, True)
        sql("ALTER TABLE ETIP ALTER COLUMN DIRETIP VARCHAR(100)", "", False, True)
        sql("ALTER TABLE FAUETI ALTER COLUMN DIRFAUETI VARCHAR(100)", "", False, True)
        sql("ALTER TABLE OPE ALTER COLUMN DIROPE VARCHAR(100)", "", False, True)
        sql("ALTER TABLE PDCLI ALTER COLUMN DIRPDCLI VARCHAR(100)", "", False, True)
        sql("ALTER TABLE FAUPRO ALTER COLUMN DirPro VARCHAR(100)", "", False, True)
        sql("ALTER TABLE PRO ALTER COLUMN DirPro VARCHAR(100)", "", False, True)
        sql("ALTER TABLE PRP ALTER COLUMN DIRPRP VARCHAR(100)", "", False, True)
        ' Unlike the later steps, this method has no comment before the version write. It still
        ' updates memory first and the table second, in the same order.
        Comun_Publico.MiVersion = MiVersion
        sql("UPDATE VERSION SET VER = '" & MiVersion & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & MiVersion & " actualizada"
        Application.DoEvents()
    End Sub
    ''' <summary>
    ''' Adds the DATE column FECFCPAR to CPAR. From this step down, Buscar_Empresa is not hidden
    ''' during the upgrade.
    ''' </summary>
    Public Sub Version_849_850()
        Dim MiVersion As String
        Dim snum As Integer = Val(Mid(Comun_Publico.MiVersion, 3, 3)) + 1
        MiVersion = Mid(Comun_Publico.MiVersion, 1, 2) + (Format(snum, "000"))
        sql("UPDATE VERSION SET VER = 'X" & Comun_Publico.MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & Comun_Publico.MiVersion & " a " & MiVersion & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Comun_Publico.Glo_Catalogo & ") Actualizando versión " & Comun_Publico.MiVersion & " a " & MiVersion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then
            On Error Resume Next
        End If
        Dim cSql As String = "ALTER TABLE CPAR ADD FECFCPAR DATE"
        ' The statement goes through Arregla_Sql before execution, like the other ADD statements
        ' built in cSql.
        sql(Arregla_Sql(cSql), "", False, True)
        Comun_Publico.MiVersion = MiVersion
        sql("UPDATE VERSION SET VER = '" & MiVersion & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & MiVersion & " actualizada"
        Application.DoEvents()
    End Sub
    ''' <summary>
    ''' Adds two VARCHAR(3) columns to MESA, with no backfill of existing rows.
    ''' </summary>
    Public Sub Version_848_849()
        Dim MiVersion As String
        Dim snum As Integer = Val(Mid(Comun_Publico.MiVersion, 3, 3)) + 1
        MiVersion = Mid(Comun_Publico.MiVersion, 1, 2) + (Format(snum, "000"))
        sql("UPDATE VERSION SET VER = 'X" & Comun_Publico.MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & Comun_Publico.MiVersion & " a " & MiVersion & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Comun_Publico.Glo_Catalogo & ") Actualizando versión " & Comun_Publico.MiVersion & " a " & MiVersion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then
            On Error Resume Next
        End If
        Dim cSql As String = "ALTER TABLE MESA ADD COLOCUMESA VARCHAR(3)"
        ' Runs each column addition as its own statement. Under Iniciando7, an existing COLOCUMESA
        ' therefore does not stop COFOCUMESA from being added.
        sql(Arregla_Sql(cSql), "", False, True)
        cSql = "ALTER TABLE MESA ADD COFOCUMESA VARCHAR(3)"
        sql(Arregla_Sql(cSql), "", False, True)
        Comun_Publico.MiVersion = MiVersion
        sql("UPDATE VERSION SET VER = '" & MiVersion & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & MiVersion & " actualizada"
        Application.DoEvents()
    End Sub
    ''' <summary>
    ''' Adds ZONAGE, a VARCHAR(12) column, to AGE. Existing rows keep NULL in it.
    ''' </summary>
    Public Sub Version_847_848()
        Dim MiVersion As String
        Dim snum As Integer = Val(Mid(Comun_Publico.MiVersion, 3, 3)) + 1
        MiVersion = Mid(Comun_Publico.MiVersion, 1, 2) + (Format(snum, "000"))
        sql("UPDATE VERSION SET VER = 'X" & Comun_Publico.MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & Comun_Publico.MiVersion & " a " & MiVersion & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Comun_Publico.Glo_Catalogo & ") Actualizando versión " & Comun_Publico.MiVersion & " a " & MiVersion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then
            On Error Resume Next
        End If
        Dim cSql As String = "ALTER TABLE AGE ADD ZONAGE VARCHAR(12)"
        sql(Arregla_Sql(cSql), "", False, True)
        Comun_Publico.MiVersion = MiVersion
        sql("UPDATE VERSION SET VER = '" & MiVersion & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & MiVersion & " actualizada"
        Application.DoEvents()
    End Sub
    ''' <summary>
    ''' The lowest step here adds three columns to MESA. After it runs, the shared version has
    ''' advanced by one, ready for Version_847_848.
    ''' </summary>
    Public Sub Version_846_847()
        Dim MiVersion As String
        Dim snum As Integer = Val(Mid(Comun_Publico.MiVersion, 3, 3)) + 1
        MiVersion = Mid(Comun_Publico.MiVersion, 1, 2) + (Format(snum, "000"))
        sql("UPDATE VERSION SET VER = 'X" & Comun_Publico.MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & Comun_Publico.MiVersion & " a " & MiVersion & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Comun_Publico.Glo_Catalogo & ") Actualizando versión " & Comun_Publico.MiVersion & " a " & MiVersion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then
            On Error Resume Next
        End If
        ' cSql is reused for each statement, and each one is executed before it is overwritten, so
        ' all three ALTERs run in order.
        Dim cSql As String = "ALTER TABLE MESA ADD COLIMPMESA VARCHAR(3)"
        sql(Arregla_Sql(cSql), "", False, True)
        cSql = "ALTER TABLE MESA ADD COFIMPMESA VARCHAR(3)"
        sql(Arregla_Sql(cSql), "", False, True)
        ' TARMESA is CHAR(1), while the two columns above are VARCHAR(3). None of them is given a
        ' value for existing rows.
        cSql = "ALTER TABLE MESA ADD TARMESA CHAR(1)"
        sql(Arregla_Sql(cSql), "", False, True)
        Comun_Publico.MiVersion = MiVersion
        ' VERSION holds the X-prefixed value until this write, which replaces it with the new
        ' version that the next step reads.
        sql("UPDATE VERSION SET VER = '" & MiVersion & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & MiVersion & " actualizada"
        Application.DoEvents()
    End Sub
End Class
