' Holds the schema upgrade steps that move the database from one version number to the next, run
' on the FR_INICIO form while it shows progress. Every step has the same shape. It derives the
' next version from Comun_Publico.MiVersion, stamps the VERSION table with an 'X'-prefixed copy of
' the current version, and runs its DDL and data statements through Datos.Sql. It then stores the
' new version in memory and in VERSION. The new version is always MiVersion plus one, whatever the
' method is named, so the caller must invoke the steps one after another in ascending order.
' Several statements branch on Comun_Publico.SqlServer to use different key or default syntax per
' engine.
Partial Public Class FR_INICIO
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Adds IBAOPE to OPE and creates the CEXT table keyed by code and the DEXT table keyed by code
    ''' plus article, then for one company seeds CEXT from PAR.
    ''' </summary>
    Public Sub Version_996_997()
        Dim VerB As String
        Dim VerC As Integer
        ' Characters 3 to 5 of MiVersion are the number and the first two are kept as a prefix.
        ' For "01996", Mid gives "996", VerC becomes 997 and VerB is "01" & "997" = "01997".
        ' Format pads short values, so 5 becomes "005".
        VerC = Val(Mid(Comun_Publico.MiVersion, 3, 3)) + 1
        VerB = Mid(Comun_Publico.MiVersion, 1, 2) & Format(VerC, "000")

        ' Marks the VERSION row with an X before the current version. VerB replaces it only after
        ' every statement below has run, so a run that stops partway leaves the X-prefixed value
        ' in the table.
        Datos.Sql("UPDATE VERSION SET VER = 'X" & Comun_Publico.MiVersion & "'", "", False, True)
        Comun_Publico.Depura("Actualizando versión " & Comun_Publico.MiVersion & " a " & VerB & " " & Datos.Datos_Catalogo_Usuario(), False)
        ' DoEvents lets the form repaint the Abriendo text and the wait cursor before the
        ' following statements keep the form busy.
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & Comun_Publico.MiVersion & " a " & VerB & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        ' The error handler is enabled only when Iniciando7 is set. In that case a failing
        ' statement, such as adding a column that already exists, is skipped and the step still
        ' advances the version. Otherwise an exception raised here propagates to the caller before
        ' the version lines run.
        If Iniciando7 Then
            On Error Resume Next
        End If

        Dim Sql As String
        Sql = "ALTER TABLE OPE ADD IBAOPE CHAR(4)"
        Datos.Sql(Comun_Publico.Arregla_Sql(Sql), "", False, True)

        ' CEXT holds a code, a name and a price per entry; DEXT below holds a price per code and
        ' article.
        Sql = "CREATE TABLE CEXT ( CODCEXT VARCHAR(10) NOT NULL , " &
              " NOMCEXT VARCHAR(65) NOT NULL , " &
              " PRECEXT DECIMAL NOT NULL )"
        Datos.Sql(Comun_Publico.Arregla_Sql(Sql), "", False, True)
        ' SQL Server gets a clustered primary key on CODCEXT; other engines get a unique index on
        ' the same column, so codes stay unique on either engine.
        If Comun_Publico.SqlServer Then
            Datos.Sql("ALTER TABLE [CEXT] WITH NOCHECK ADD CONSTRAINT [I_CEXT] PRIMARY KEY CLUSTERED ([CODCEXT]) ON [PRIMARY]", "", False, True)
        Else
            Datos.Sql("CREATE UNIQUE INDEX [I_CEXT] ON [CEXT]([CODCEXT])", "", False, True)
        End If

        Sql = "CREATE TABLE DEXT ( CODDEXT VARCHAR(10) NOT NULL , " &
              " ARTDEXT VARCHAR(15) NOT NULL , " &
              " PREDEXT DECIMAL NOT NULL )"
        Datos.Sql(Comun_Publico.Arregla_Sql(Sql), "", False, True)
        ' Same branching as for CEXT, with the key spanning CODDEXT and ARTDEXT, so one code may
        ' list many articles but each article only once.
        If Comun_Publico.SqlServer Then
            Datos.Sql("ALTER TABLE [DEXT] WITH NOCHECK ADD CONSTRAINT [I_DEXT] PRIMARY KEY CLUSTERED ([CODDEXT],[ARTDEXT]) ON [PRIMARY]", "", False, True)
        Else
            Datos.Sql("CREATE UNIQUE INDEX [I_DEXT] ON [DEXT]([CODDEXT],[ARTDEXT])", "", False, True)
        End If

        ' Only for the company matched by this Empresa check, each TPVVAR parameter becomes a CEXT
        ' row. The code is CODPAR with the TPVVAR text removed, so 'TPVVAR3' becomes '3'. VALPAR
        ' becomes the name and the price starts at 0. Rows whose value is 'EXTRA LIBRE' or '0' are
        ' left out.
        If Comun_Publico.Empresa("SOLNIEVE") Then
            Datos.Sql("INSERT INTO CEXT (CODCEXT, NOMCEXT, PRECEXT) SELECT REPLACE(CODPAR,'TPVVAR',''), VALPAR, 0 FROM PAR WHERE CODPAR LIKE 'TPVVAR%' AND VALPAR <> 'EXTRA LIBRE' AND VALPAR <> '0'", "", False, True)
        End If


        ' Memory is updated before the table; both must change so that the next step derives its
        ' version from this one.
        Comun_Publico.MiVersion = VerB
        Datos.Sql("UPDATE VERSION SET VER = '" & VerB & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & VerB & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Adds the decimal columns DIXDF3, DIYDF3 and DIZDF3 to DF3, with the same version bookkeeping
    ''' as the other steps.
    ''' </summary>
    Public Sub Version_995_996()
        Dim VerB As String
        Dim VerC As Integer
        VerC = Val(Mid(Comun_Publico.MiVersion, 3, 3)) + 1
        VerB = Mid(Comun_Publico.MiVersion, 1, 2) & Format(VerC, "000")

        Datos.Sql("UPDATE VERSION SET VER = 'X" & Comun_Publico.MiVersion & "'", "", False, True)
        Comun_Publico.Depura("Actualizando versión " & Comun_Publico.MiVersion & " a " & VerB & " " & Datos.Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & Comun_Publico.MiVersion & " a " & VerB & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then
            On Error Resume Next
        End If
        Datos.Sql(Comun_Publico.Arregla_Sql("ALTER TABLE DF3 ADD DIXDF3 DECIMAL"), "", False, True)
        Datos.Sql(Comun_Publico.Arregla_Sql("ALTER TABLE DF3 ADD DIYDF3 DECIMAL"), "", False, True)
        Datos.Sql(Comun_Publico.Arregla_Sql("ALTER TABLE DF3 ADD DIZDF3 DECIMAL"), "", False, True)

        Comun_Publico.MiVersion = VerB
        Datos.Sql("UPDATE VERSION SET VER = '" & VerB & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & VerB & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Widens the LOTPRO columns of DRP, DPP, DAP, DFP and ARA from the VARCHAR(20) that
    ''' Version_993_994 creates to VARCHAR(40), so it relies on that step having run first. It also
    ''' adds TIPCESDF2 to DF2.
    ''' </summary>
    Public Sub Version_994_995()
        Dim VerB As String
        Dim VerC As Integer
        VerC = Val(Mid(Comun_Publico.MiVersion, 3, 3)) + 1
        VerB = Mid(Comun_Publico.MiVersion, 1, 2) & Format(VerC, "000")

        Datos.Sql("UPDATE VERSION SET VER = 'X" & Comun_Publico.MiVersion & "'", "", False, True)
        Comun_Publico.Depura("Actualizando versión " & Comun_Publico.MiVersion & " a " & VerB & " " & Datos.Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & Comun_Publico.MiVersion & " a " & VerB & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then
            On Error Resume Next
        End If
        Datos.Sql(Comun_Publico.Arregla_Sql("ALTER TABLE DRP ALTER COLUMN LOTPRODRP VARCHAR(40)"), "", False, True)
        Datos.Sql(Comun_Publico.Arregla_Sql("ALTER TABLE DPP ALTER COLUMN LOTPRODPP VARCHAR(40)"), "", False, True)
        Datos.Sql(Comun_Publico.Arregla_Sql("ALTER TABLE DAP ALTER COLUMN LOTPRODAP VARCHAR(40)"), "", False, True)
        Datos.Sql(Comun_Publico.Arregla_Sql("ALTER TABLE DFP ALTER COLUMN LOTPRODFP VARCHAR(40)"), "", False, True)
        Datos.Sql(Comun_Publico.Arregla_Sql("ALTER TABLE ARA ALTER COLUMN LOTPROARA VARCHAR(40)"), "", False, True)
        Datos.Sql(Comun_Publico.Arregla_Sql("ALTER TABLE DF2 ADD TIPCESDF2 CHAR(1)"), "", False, True)
        Comun_Publico.MiVersion = VerB
        Datos.Sql("UPDATE VERSION SET VER = '" & VerB & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & VerB & " actualizada"
        Application.DoEvents()
    End Sub
    ''' <summary>
    ''' Adds a VARCHAR(20) LOTPRO column to DRP, DPP, DAP, DFP and ARA, plus a set of WEB and IMACAT
    ''' columns to MODE. The MEMO types go through Arregla_Sql like every other ALTER here.
    ''' </summary>
    Public Sub Version_993_994()
        Dim VerB As String
        Dim VerC As Integer
        VerC = Val(Mid(Comun_Publico.MiVersion, 3, 3)) + 1
        VerB = Mid(Comun_Publico.MiVersion, 1, 2) & Format(VerC, "000")

        Datos.Sql("UPDATE VERSION SET VER = 'X" & Comun_Publico.MiVersion & "'", "", False, True)
        Comun_Publico.Depura("Actualizando versión " & Comun_Publico.MiVersion & " a " & VerB & " " & Datos.Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & Comun_Publico.MiVersion & " a " & VerB & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then
            On Error Resume Next
        End If
        Datos.Sql(Comun_Publico.Arregla_Sql("ALTER TABLE DRP ADD LOTPRODRP VARCHAR(20)"), "", False, True)
        Datos.Sql(Comun_Publico.Arregla_Sql("ALTER TABLE DPP ADD LOTPRODPP VARCHAR(20)"), "", False, True)
        Datos.Sql(Comun_Publico.Arregla_Sql("ALTER TABLE DAP ADD LOTPRODAP VARCHAR(20)"), "", False, True)
        Datos.Sql(Comun_Publico.Arregla_Sql("ALTER TABLE DFP ADD LOTPRODFP VARCHAR(20)"), "", False, True)
        Datos.Sql(Comun_Publico.Arregla_Sql("ALTER TABLE ARA ADD LOTPROARA VARCHAR(20)"), "", False, True)
        Datos.Sql(Comun_Publico.Arregla_Sql("ALTER TABLE MODE ADD WEBACTMODE CHAR(1)"), "", False, True)
        Datos.Sql(Comun_Publico.Arregla_Sql("ALTER TABLE MODE ADD WEBCODMODE INTEGER"), "", False, True)
        Datos.Sql(Comun_Publico.Arregla_Sql("ALTER TABLE MODE ADD WEBDESMODE VARCHAR(150)"), "", False, True)
        Datos.Sql(Comun_Publico.Arregla_Sql("ALTER TABLE MODE ADD WEBDSSMODE MEMO"), "", False, True)
        Datos.Sql(Comun_Publico.Arregla_Sql("ALTER TABLE MODE ADD WEBDELMODE MEMO"), "", False, True)
        Datos.Sql(Comun_Publico.Arregla_Sql("ALTER TABLE MODE ADD WEBCATMODE VARCHAR(30)"), "", False, True)
        Datos.Sql(Comun_Publico.Arregla_Sql("ALTER TABLE MODE ADD WEBPOSMODE VARCHAR(30)"), "", False, True)
        Datos.Sql(Comun_Publico.Arregla_Sql("ALTER TABLE MODE ADD IMACATMODE CHAR(1)"), "", False, True)

        Comun_Publico.MiVersion = VerB
        Datos.Sql("UPDATE VERSION SET VER = '" & VerB & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & VerB & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Adds TEMBCPC to CPC and D347CAS to CAS, with engine-specific syntax for TEMBCPC.
    ''' </summary>
    Public Sub Version_992_993()
        Dim VerB As String
        Dim VerC As Integer
        VerC = Val(Mid(Comun_Publico.MiVersion, 3, 3)) + 1
        VerB = Mid(Comun_Publico.MiVersion, 1, 2) & Format(VerC, "000")

        Datos.Sql("UPDATE VERSION SET VER = 'X" & Comun_Publico.MiVersion & "'", "", False, True)
        Comun_Publico.Depura("Actualizando versión " & Comun_Publico.MiVersion & " a " & VerB & " " & Datos.Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & Comun_Publico.MiVersion & " a " & VerB & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then
            On Error Resume Next
        End If

        ' On SQL Server, TEMBCPC is NOT NULL with default '1', which fills existing rows with '1'.
        ' The other branch adds it nullable with no default, so existing rows there hold NULL.
        If Comun_Publico.SqlServer Then
            Datos.Sql(Comun_Publico.Arregla_Sql("ALTER TABLE CPC ADD TEMBCPC CHAR(1) NOT NULL DEFAULT '1'"), "", False, True)
        Else
            Datos.Sql(Comun_Publico.Arregla_Sql("ALTER TABLE CPC ADD TEMBCPC CHAR(1)"), "", False, True)
        End If
        ' D347CAS uses the same NOT NULL DEFAULT 'S' on both engines, so every existing row gets
        ' 'S'.
        Datos.Sql(Comun_Publico.Arregla_Sql("ALTER TABLE CAS ADD D347CAS CHAR(1) NOT NULL DEFAULT 'S'"), "", False, True)

        Comun_Publico.MiVersion = VerB
        Datos.Sql("UPDATE VERSION SET VER = '" & VerB & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & VerB & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Adds TEXWDPE to WDPE and PRICPC to CPC, then makes the ALM and COD columns of DF1 and DF2
    ''' NOT NULL.
    ''' </summary>
    Public Sub Version_991_992()
        Dim VerB As String
        Dim VerC As Integer
        VerC = Val(Mid(Comun_Publico.MiVersion, 3, 3)) + 1
        VerB = Mid(Comun_Publico.MiVersion, 1, 2) & Format(VerC, "000")

        Datos.Sql("UPDATE VERSION SET VER = 'X" & Comun_Publico.MiVersion & "'", "", False, True)
        Comun_Publico.Depura("Actualizando versión " & Comun_Publico.MiVersion & " a " & VerB & " " & Datos.Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & Comun_Publico.MiVersion & " a " & VerB & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then
            On Error Resume Next
        End If
        Datos.Sql(Comun_Publico.Arregla_Sql("ALTER TABLE WDPE ADD TEXWDPE VARCHAR(50)"), "", False, True)
        Datos.Sql(Comun_Publico.Arregla_Sql("ALTER TABLE CPC ADD PRICPC CHAR(1)"), "", False, True)
        ' Nulls are filled before each ALTER COLUMN to NOT NULL, because that alter fails while
        ' any row still holds NULL. A row with ALMDF1 and CODDF1 both NULL becomes 1 and '-'. The
        ' DF2 block below repeats the same order.
        Datos.Sql("UPDATE DF1 SET ALMDF1 = 1 WHERE ALMDF1 IS NULL", "", False, True)
        Datos.Sql("UPDATE DF1 SET CODDF1 = '-' WHERE CODDF1 IS NULL", "", False, True)
        ' Runs only after the two updates above have cleared every NULL in these columns.
        Datos.Sql(Comun_Publico.Arregla_Sql("ALTER TABLE DF1 ALTER COLUMN ALMDF1 INTEGER NOT NULL"), "", False, True)
        Datos.Sql(Comun_Publico.Arregla_Sql("ALTER TABLE DF1 ALTER COLUMN CODDF1 VARCHAR(15) NOT NULL"), "", False, True)
        Datos.Sql("UPDATE DF2 SET ALMDF2 = 1 WHERE ALMDF2 IS NULL", "", False, True)
        Datos.Sql("UPDATE DF2 SET CODDF2 = '-' WHERE CODDF2 IS NULL", "", False, True)
        Datos.Sql(Comun_Publico.Arregla_Sql("ALTER TABLE DF2 ALTER COLUMN ALMDF2 INTEGER NOT NULL"), "", False, True)
        Datos.Sql(Comun_Publico.Arregla_Sql("ALTER TABLE DF2 ALTER COLUMN CODDF2 VARCHAR(15) NOT NULL"), "", False, True)

        Comun_Publico.MiVersion = VerB
        Datos.Sql("UPDATE VERSION SET VER = '" & VerB & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & VerB & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Drops a long list of ART columns, only on engines other than SQL Server. On SQL Server the
    ''' step only advances the version.
    ''' </summary>
    Public Sub Version_990_991()
        Dim VerB As String
        Dim VerC As Integer
        VerC = Val(Mid(Comun_Publico.MiVersion, 3, 3)) + 1
        VerB = Mid(Comun_Publico.MiVersion, 1, 2) & Format(VerC, "000")

        Datos.Sql("UPDATE VERSION SET VER = 'X" & Comun_Publico.MiVersion & "'", "", False, True)
        Comun_Publico.Depura("Actualizando versión " & Comun_Publico.MiVersion & " a " & VerB & " " & Datos.Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & Comun_Publico.MiVersion & " a " & VerB & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then
            On Error Resume Next
        End If
        ' Each drop is a separate statement, so with the error handler on, a column that is
        ' already gone is skipped without stopping the rest.
        If Not SqlServer Then
            Datos.Sql("ALTER TABLE ART DROP COLUMN FTECFEART", "", False, True)
            Datos.Sql("ALTER TABLE ART DROP COLUMN FTECSNART", "", False, True)

            Datos.Sql("ALTER TABLE ART DROP COLUMN PESESPOART", "", False, True)
            Datos.Sql("ALTER TABLE ART DROP COLUMN CANSPOART", "", False, True)
            Datos.Sql("ALTER TABLE ART DROP COLUMN DTECTART", "", False, True)
            Datos.Sql("ALTER TABLE ART DROP COLUMN DTECAART", "", False, True)
            Datos.Sql("ALTER TABLE ART DROP COLUMN CONSTART", "", False, True)

            Datos.Sql("ALTER TABLE ART DROP COLUMN CONSAART", "", False, True)
            Datos.Sql("ALTER TABLE ART DROP COLUMN DETIOART", "", False, True)
            Datos.Sql("ALTER TABLE ART DROP COLUMN DETIAART", "", False, True)
            Datos.Sql("ALTER TABLE ART DROP COLUMN DETIFART", "", False, True)
            Datos.Sql("ALTER TABLE ART DROP COLUMN DETIIART", "", False, True)
            Datos.Sql("ALTER TABLE ART DROP COLUMN DETIART", "", False, True)
            Datos.Sql("ALTER TABLE ART DROP COLUMN CONSOART", "", False, True)

            Datos.Sql("ALTER TABLE ART DROP COLUMN CONSIART", "", False, True)
            Datos.Sql("ALTER TABLE ART DROP COLUMN DETITART", "", False, True)
            Datos.Sql("ALTER TABLE ART DROP COLUMN CONSFART", "", False, True)
            Datos.Sql("ALTER TABLE ART DROP COLUMN DETIART", "", False, True)
            Datos.Sql("ALTER TABLE ART DROP COLUMN DTECOART", "", False, True)
            Datos.Sql("ALTER TABLE ART DROP COLUMN DTECIART", "", False, True)
            Datos.Sql("ALTER TABLE ART DROP COLUMN DTECFART", "", False, True)
            Datos.Sql("ALTER TABLE ART DROP COLUMN IMACATART", "", False, True)

            Datos.Sql("ALTER TABLE ART DROP COLUMN DIXMASART", "", False, True)
            Datos.Sql("ALTER TABLE ART DROP COLUMN DIYMASART", "", False, True)
            Datos.Sql("ALTER TABLE ART DROP COLUMN DIZMASART", "", False, True)
            Datos.Sql("ALTER TABLE ART DROP COLUMN VOLMASART", "", False, True)

            Datos.Sql("ALTER TABLE ART DROP COLUMN DIXINNART", "", False, True)
            Datos.Sql("ALTER TABLE ART DROP COLUMN DIYINNART", "", False, True)
            Datos.Sql("ALTER TABLE ART DROP COLUMN DIZINNART", "", False, True)
            Datos.Sql("ALTER TABLE ART DROP COLUMN VOLINNART", "", False, True)

            Datos.Sql("ALTER TABLE ART DROP COLUMN WEBACTART", "", False, True)
            Datos.Sql("ALTER TABLE ART DROP COLUMN WEBCODART", "", False, True)
            Datos.Sql("ALTER TABLE ART DROP COLUMN WEBDESART", "", False, True)
            Datos.Sql("ALTER TABLE ART DROP COLUMN WEBDSSART", "", False, True)
            Datos.Sql("ALTER TABLE ART DROP COLUMN WEBDELART", "", False, True)
            Datos.Sql("ALTER TABLE ART DROP COLUMN WEBCATART", "", False, True)
            Datos.Sql("ALTER TABLE ART DROP COLUMN WEBPOSART", "", False, True)
            Datos.Sql("ALTER TABLE ART DROP COLUMN CONSART", "", False, True)

        End If

        ' Runs on both engines, so the version advances even when no column was dropped.
        Comun_Publico.MiVersion = VerB
        Datos.Sql("UPDATE VERSION SET VER = '" & VerB & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & VerB & " actualizada"
        Application.DoEvents()
    End Sub
End Class
