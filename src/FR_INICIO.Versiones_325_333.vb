' Upgrades the database schema one version at a time: each public method moves the stored version
' forward by one step and applies that step's table, column, index or function changes. Every
' method follows the same sequence. It derives the next version from MiVersion and rewrites the
' VERSION row with an 'X' prefix. It shows progress on the Abriendo label and runs its statements
' through Datos.Sql, most of them first passed through Arregla_Sql. It then stores the new version
' and assigns it to MiVersion. Because NewVer is computed from MiVersion, each method assumes
' MiVersion already holds the version it upgrades from.
Partial Public Class FR_INICIO
    Inherits System.Windows.Forms.Form

    Public Sub Version_332_333()
        Dim NewVer As String
        Dim Ver As Integer

        ' Characters 3 to 5 of MiVersion hold the numeric part of the version. If they are "332",
        ' Ver becomes 333, and NewVer is the first two characters followed by "333". Format "000"
        ' pads to three digits, so 5 + 1 gives "006". Val of non-numeric text is 0, which gives
        ' "001".
        Ver = Val(Mid$(MiVersion, 3, 3)) + 1
        NewVer = Mid$(MiVersion, 1, 2) + Format(Ver, "000")
        ' Prefixing the stored version with 'X' marks the step as in progress. Only the UPDATE at
        ' the end of the method writes the clean new version, so a run that stops partway leaves
        ' 'X' plus the old version in VERSION.
        Datos.Sql("UPDATE VERSION SET VER = 'X" + MiVersion + "'", "", False, True)

        Depura("Actualizando versión " + MiVersion + " a " + NewVer + " " + Datos.Datos_Catalogo_Usuario, False)
        Me.Abriendo.Text = "(" + Glo_Catalogo + ") Actualizando versión " + MiVersion + " a " + NewVer + ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        ' DoEvents lets the label text and wait cursor repaint before the schema statements block
        ' the UI thread.
        Application.DoEvents()

        ' Only when Iniciando7 is true do errors in the statements below get skipped, so a column
        ' or table that already exists does not halt the step. Otherwise the first failing
        ' statement raises out of the method, and the version is not advanced.
        If Iniciando7 Then On Error Resume Next
        Dim sq As String
        sq = "ALTER TABLE DAP ADD HORDAP DECIMAL"
        Dim instruccionSQL As String
        ' The DDL goes through Arregla_Sql before execution. The key statements in the branch
        ' below are sent exactly as written, with engine-specific syntax chosen by SqlServer
        ' instead.
        instruccionSQL = Arregla_Sql(sq)
        Datos.Sql(instruccionSQL, "", False, True)

        sq = "CREATE TABLE HOPE ( OPEHOPE INTEGER NOT NULL , " _
      & " LINHOPE INTEGER NOT NULL , " _
      & " FECHOPE DATETIME NOT NULL , " _
      & " HORHOPE DECIMAL, " _
      & " USUHOPE CHAR(10) NOT NULL, " _
      & " ARTHOPE CHAR(15) NOT NULL, " _
      & " CLVHOPE CHAR(2) NOT NULL, " _
      & " CANHOPE DECIMAL NOT NULL, " _
      & " IMPHOPE DECIMAL NOT NULL, " _
      & " OBSHOPE MEMO ) " _
      & " "
        instruccionSQL = Arregla_Sql(sq)
        Datos.Sql(instruccionSQL, "", False, True)
        ' Both branches make the pair (OPEHOPE, LINHOPE) unique in HOPE. On SQL Server it becomes
        ' a clustered primary key; on other engines it becomes a unique index with the same name.
        If SqlServer Then
            sq = "ALTER TABLE [HOPE] WITH NOCHECK ADD CONSTRAINT [I_HOPE] PRIMARY KEY CLUSTERED ([OPEHOPE],[LINHOPE]) ON [PRIMARY]"
            Datos.Sql(sq, "", False, True)
        Else
            instruccionSQL = "CREATE UNIQUE INDEX [I_HOPE] ON [HOPE]([OPEHOPE],[LINHOPE])"
            Datos.Sql(instruccionSQL, "", False, True)
        End If

        ' MiVersion is updated in memory as well as in VERSION, so a following step computes its
        ' NewVer from this one's result.
        MiVersion = NewVer
        Datos.Sql("UPDATE VERSION SET VER = '" + NewVer + "'", "", False, True)
        Me.Abriendo.Text = "Nueva versión " + NewVer + " actualizada"
        Application.DoEvents()
    End Sub

    Public Sub Version_331_332()
        Dim NewVer As String
        Dim Ver As Integer

        Ver = Val(Mid$(MiVersion, 3, 3)) + 1
        NewVer = Mid$(MiVersion, 1, 2) + Format(Ver, "000")
        Datos.Sql("UPDATE VERSION SET VER = 'X" + MiVersion + "'", "", False, True)

        Depura("Actualizando versión " + MiVersion + " a " + NewVer + " " + Datos.Datos_Catalogo_Usuario, False)
        Me.Abriendo.Text = "(" + Glo_Catalogo + ") Actualizando versión " + MiVersion + " a " + NewVer + ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next

        ' The four functions are created only on SQL Server. On other engines this step only
        ' advances the version number.
        If SqlServer Then

            Dim nomFUN As String
            Dim sq As String

            nomFUN = "FN_RIESGO_DEV"
            ' CREATE FUNCTION fails if the name already exists, so any scalar function of that
            ' name (SYSOBJECTS type 'FN') is dropped first. This lets the step be rerun.
            sq = "IF EXISTS (SELECT NAME FROM SYSOBJECTS WHERE NAME = '" + nomFUN + "' AND TYPE = 'FN') DROP FUNCTION " + nomFUN
            Datos.Sql(sq, "", False, True)
            ' Glo_Dns, Glo_SqlUser and Glo_SqlPass are pasted into the function text at creation
            ' (a quote doubled inside the literal),
            ' so the stored function keeps those values until it is recreated. The current date is
            ' read through a separate OPENROWSET query, not by calling GETDATE() in the body. The
            ' function sums PAGCAR of the client's CAR rows whose bank has RDEVBCO = 'S' and whose
            ' FEVCAR or UFMCAR is within FN_PAR('RIE') days of today. Rows with CONCAR '3' and
            ' ESTCAR 'X' are skipped, and it returns 0 when nothing matches.
            sq = "CREATE FUNCTION " + nomFUN + "(@CLI INT) RETURNS DECIMAL(16,9) AS " _
               + "BEGIN DECLARE @TOT DECIMAL(16,9), @FECHA DATETIME " _
               + "SELECT @FECHA = A.FECHA FROM OPENROWSET('SQLOLEDB','" + Replace(Glo_Dns, "'", "''") + "';'" + Replace(Glo_SqlUser, "'", "''") + "';'" + Replace(Glo_SqlPass, "'", "''") + "', 'SELECT GETDATE() FECHA') AS a " _
               + "SELECT @TOT = ISNULL(SUM(PAGCAR),0) " _
               + "FROM CAR INNER JOIN BCO ON CAR.BDECAR = BCO.CODBCO " _
               + "   WHERE CLICAR = @CLI " _
               + "         AND BCO.RDEVBCO = 'S' AND ( DATEDIFF(DAY,FEVCAR,@FECHA) <= DBO.FN_PAR('RIE') OR " _
               + "                                      DATEDIFF(DAY,UFMCAR,@FECHA) <= DBO.FN_PAR('RIE') ) " _
               + "         AND NOT ( ISNULL(CAR.CONCAR,'') = '3' AND CAR.ESTCAR = 'X' ) " _
               + "RETURN @TOT END "
            Datos.Sql(sq, "", False, True)


            nomFUN = "FN_GIRADO"
            sq = "IF EXISTS (SELECT NAME FROM SYSOBJECTS WHERE NAME = '" + nomFUN + "' AND TYPE = 'FN') DROP FUNCTION " + nomFUN
            Datos.Sql(sq, "", False, True)
            ' FN_GIRADO returns the sum of IMPCOB over the client's COB rows with OPECOB '31'. The
            ' ISNULL makes it 0 rather than NULL when the client has no such rows.
            sq = "CREATE FUNCTION " + nomFUN + "(@CLI INT) RETURNS DECIMAL(16,9) AS " _
               + "BEGIN DECLARE @TOT DECIMAL(16,9) " _
               + "SELECT @TOT = ISNULL(SUM(IMPCOB),0) FROM COB WHERE CLICOB = @CLI AND OPECOB = '31' " _
               + "RETURN @TOT END "
            Datos.Sql(sq, "", False, True)

            nomFUN = "FN_DEVTOT"
            sq = "IF EXISTS (SELECT NAME FROM SYSOBJECTS WHERE NAME = '" + nomFUN + "' AND TYPE = 'FN') DROP FUNCTION " + nomFUN
            Datos.Sql(sq, "", False, True)
            ' FN_DEVTOT has the same shape as FN_GIRADO but sums the COB rows with OPECOB '33'.
            sq = "CREATE FUNCTION " + nomFUN + "(@CLI INT) RETURNS DECIMAL(16,9) AS " _
               + "BEGIN DECLARE @TOT DECIMAL(16,9) " _
               + "SELECT @TOT = ISNULL(SUM(IMPCOB),0) FROM COB WHERE CLICOB = @CLI AND OPECOB = '33' " _
               + "RETURN @TOT END "
            Datos.Sql(sq, "", False, True)

            nomFUN = "FN_PTE_PERIODO"
            sq = "IF EXISTS (SELECT NAME FROM SYSOBJECTS WHERE NAME = '" + nomFUN + "' AND TYPE = 'FN') DROP FUNCTION " + nomFUN
            Datos.Sql(sq, "", False, True)
            ' FN_PTE_PERIODO sums FN_FAL(IMPCAR, PAGCAR, SGACAR, GASCAR) over the client's CAR
            ' rows with ESTCAR below 'X' whose FEVCAR age in days falls in the half-open range
            ' from @PER1 up to, but not including, @PER2. With @PER1 = 30 and @PER2 = 60, a row 45
            ' days old counts but one 60 days old does not. The SUM has no ISNULL, so the result
            ' is NULL when no row matches. Today's date comes from the same OPENROWSET lookup
            ' described for FN_RIESGO_DEV, with the connection values embedded.
            sq = "CREATE FUNCTION " + nomFUN + "(@CLI INT, @PER1 INT, @PER2 INT) RETURNS DECIMAL(16,9) AS " _
               + "BEGIN DECLARE @TOT DECIMAL(16,9), @FECHA DATETIME " _
               + "SELECT @FECHA = a.FECHA FROM OPENROWSET('SQLOLEDB','" + Replace(Glo_Dns, "'", "''") + "';'" + Replace(Glo_SqlUser, "'", "''") + "';'" + Replace(Glo_SqlPass, "'", "''") + "', 'SELECT GETDATE() FECHA') AS a " _
               + "SELECT @TOT = SUM(DBO.FN_FAL(CAR.IMPCAR,CAR.PAGCAR,CAR.SGACAR,CAR.GASCAR)) FROM CAR " _
               + "    WHERE CLICAR = @CLI AND DATEDIFF(DAY,FEVCAR,@FECHA) >= @PER1 AND DATEDIFF(DAY,FEVCAR,@FECHA) < @PER2 AND ESTCAR < 'X' " _
               + "RETURN @TOT END "
            Datos.Sql(sq, "", False, True)

        End If

        MiVersion = NewVer
        Datos.Sql("UPDATE VERSION SET VER = '" + NewVer + "'", "", False, True)
        Me.Abriendo.Text = "Nueva versión " + NewVer + " actualizada"
        Application.DoEvents()
    End Sub

    Public Sub Version_330_331()

        Dim NewVer As String
        Dim Ver As Integer

        Ver = Val(Mid$(MiVersion, 3, 3)) + 1
        NewVer = Mid$(MiVersion, 1, 2) + Format(Ver, "000")
        Datos.Sql("UPDATE VERSION SET VER = 'X" + MiVersion + "'", "", False, True)

        Depura("Actualizando versión " + MiVersion + " a " + NewVer + " " + Datos.Datos_Catalogo_Usuario, False)
        Me.Abriendo.Text = "(" + Glo_Catalogo + ") Actualizando versión " + MiVersion + " a " + NewVer + ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next
        Dim sq, instruccionSQL As String

        ' CANTDES is added without NOT NULL and without a backfill, so existing DES rows get NULL
        ' in it.
        sq = "ALTER TABLE DES ADD CANTDES DECIMAL"
        instruccionSQL = Arregla_Sql(sq)
        Datos.Sql(instruccionSQL, "", False, True)

        MiVersion = NewVer
        Datos.Sql("UPDATE VERSION SET VER = '" + NewVer + "'", "", False, True)
        Me.Abriendo.Text = "Nueva versión " + NewVer + " actualizada"
        Application.DoEvents()
    End Sub

    Public Sub Version_329_330()

        Dim NewVer As String
        Dim Ver As Integer

        Ver = Val(Mid$(MiVersion, 3, 3)) + 1
        NewVer = Mid$(MiVersion, 1, 2) + Format(Ver, "000")
        Datos.Sql("UPDATE VERSION SET VER = 'X" + MiVersion + "'", "", False, True)

        Depura("Actualizando versión " + MiVersion + " a " + NewVer + " " + Datos.Datos_Catalogo_Usuario, False)
        Me.Abriendo.Text = "(" + Glo_Catalogo + ") Actualizando versión " + MiVersion + " a " + NewVer + ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next
        Dim sq, instruccionSQL As String

        ' The three DPCM columns are added as nullable with no backfill, so existing rows keep
        ' NULL in them.
        sq = "ALTER TABLE DPCM ADD CANORIDPCM DECIMAL"
        instruccionSQL = Arregla_Sql(sq)
        Datos.Sql(instruccionSQL, "", False, True)

        sq = "ALTER TABLE DPCM ADD ARTDPCM CHAR(15)"
        instruccionSQL = Arregla_Sql(sq)
        Datos.Sql(instruccionSQL, "", False, True)

        sq = "ALTER TABLE DPCM ADD DESDPCM VARCHAR(65)"
        instruccionSQL = Arregla_Sql(sq)
        Datos.Sql(instruccionSQL, "", False, True)

        MiVersion = NewVer
        Datos.Sql("UPDATE VERSION SET VER = '" + NewVer + "'", "", False, True)
        Me.Abriendo.Text = "Nueva versión " + NewVer + " actualizada"
        Application.DoEvents()
    End Sub

    Public Sub Version_328_329()

        Dim NewVer As String
        Dim Ver As Integer

        Ver = Val(Mid$(MiVersion, 3, 3)) + 1
        NewVer = Mid$(MiVersion, 1, 2) + Format(Ver, "000")
        Datos.Sql("UPDATE VERSION SET VER = 'X" + MiVersion + "'", "", False, True)

        Depura("Actualizando versión " + MiVersion + " a " + NewVer + " " + Datos.Datos_Catalogo_Usuario, False)
        Me.Abriendo.Text = "(" + Glo_Catalogo + ") Actualizando versión " + MiVersion + " a " + NewVer + ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next
        Dim sq, instruccionSQL As String

        ' COPDF2DES stays nullable after this step. The UPDATE below sets it to 'S' on every
        ' existing DES row, and new rows get whatever the inserting code supplies.
        sq = "ALTER TABLE DES ADD COPDF2DES CHAR(1)"
        instruccionSQL = Arregla_Sql(sq)
        Datos.Sql(instruccionSQL, "", False, True)

        ' The backfill is sent to Datos.Sql directly, without Arregla_Sql.
        sq = "UPDATE DES SET COPDF2DES = 'S'"
        Datos.Sql(sq, "", False, True)

        ' FN_RIESGO_DEV is defined here only on SQL Server. It uses the same filters as the
        ' definition in Version_331_332: banks with RDEVBCO 'S', FEVCAR or UFMCAR within
        ' FN_PAR('RIE') days, and CONCAR '3' with ESTCAR 'X' excluded. Here the client filter
        ' comes last. Version_331_332 drops and recreates the function under the same name.
        If SqlServer Then
            Dim nomFUN As String
            nomFUN = "FN_RIESGO_DEV"
            sq = "IF EXISTS (SELECT NAME FROM SYSOBJECTS WHERE NAME = '" + nomFUN + "' AND TYPE = 'FN') DROP FUNCTION " + nomFUN
            Datos.Sql(sq, "", False, True)
            sq = "CREATE FUNCTION " + nomFUN + "(@CLI INT) RETURNS DECIMAL(16,9) AS " _
               + "BEGIN DECLARE @TOT DECIMAL(16,9), @FECHA DATETIME " _
               + "SELECT @FECHA = a.FECHA FROM OPENROWSET('SQLOLEDB','" + Replace(Glo_Dns, "'", "''") + "';'" + Replace(Glo_SqlUser, "'", "''") + "';'" + Replace(Glo_SqlPass, "'", "''") + "', 'SELECT GETDATE() FECHA') AS a " _
               + "SELECT @TOT = ISNULL(SUM(PAGCAR),0) " _
               + "FROM CAR INNER JOIN BCO ON CAR.BDECAR = BCO.CODBCO    WHERE " _
               + "BCO.RDEVBCO = 'S' AND ( DATEDIFF(DAY,FEVCAR,@FECHA) <= DBO.FN_PAR('RIE') OR DATEDIFF(DAY,UFMCAR,@FECHA) <= DBO.FN_PAR('RIE') )  " _
               + "  AND NOT ( ISNULL(CAR.CONCAR,'') = '3' AND CAR.ESTCAR = 'X' )  " _
               + "  AND CLICAR = @CLI RETURN @TOT END "
            Datos.Sql(sq, "", False, True)
        End If

        MiVersion = NewVer
        Datos.Sql("UPDATE VERSION SET VER = '" + NewVer + "'", "", False, True)
        Me.Abriendo.Text = "Nueva versión " + NewVer + " actualizada"
        Application.DoEvents()
    End Sub


    Public Sub Version_327_328()

        Dim NewVer As String
        Dim Ver As Integer

        Ver = Val(Mid$(MiVersion, 3, 3)) + 1
        NewVer = Mid$(MiVersion, 1, 2) + Format(Ver, "000")
        Datos.Sql("UPDATE VERSION SET VER = 'X" + MiVersion + "'", "", False, True)

        Depura("Actualizando versión " + MiVersion + " a " + NewVer + " " + Datos.Datos_Catalogo_Usuario, False)
        Me.Abriendo.Text = "(" + Glo_Catalogo + ") Actualizando versión " + MiVersion + " a " + NewVer + ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next
        Dim sq, instruccionSQL As String

        ' Each VCLI column is added in three statements: add it as nullable, fill every existing
        ' row, then alter it to NOT NULL. The fill must come before the ALTER COLUMN, because NOT
        ' NULL cannot be applied while existing rows hold NULL. The fill values are 'S' here, '-'
        ' for ARTVCLI and 0 for the decimal columns.
        sq = "ALTER TABLE VCLI ADD ASIVCLI CHAR(1)"
        instruccionSQL = Arregla_Sql(sq)
        Datos.Sql(instruccionSQL, "", False, True)
        sq = "UPDATE VCLI SET ASIVCLI = 'S'"
        instruccionSQL = Arregla_Sql(sq)
        Datos.Sql(instruccionSQL, "", False, True)
        sq = "ALTER TABLE VCLI ALTER COLUMN ASIVCLI CHAR(1) NOT NULL"
        instruccionSQL = Arregla_Sql(sq)
        Datos.Sql(instruccionSQL, "", False, True)

        ' The '-' fill gives ARTVCLI a non-null value for existing rows so the NOT NULL change
        ' below can succeed.
        sq = "ALTER TABLE VCLI ADD ARTVCLI CHAR(15)"
        instruccionSQL = Arregla_Sql(sq)
        Datos.Sql(instruccionSQL, "", False, True)
        sq = "UPDATE VCLI SET ARTVCLI = '-'"
        instruccionSQL = Arregla_Sql(sq)
        Datos.Sql(instruccionSQL, "", False, True)
        sq = "ALTER TABLE VCLI ALTER COLUMN ARTVCLI CHAR(15) NOT NULL"
        instruccionSQL = Arregla_Sql(sq)
        Datos.Sql(instruccionSQL, "", False, True)

        ' CANVCLI, DT1VCLI, IMPVCLI and TOTVCLI repeat the same add, zero-fill and NOT NULL
        ' sequence.
        sq = "ALTER TABLE VCLI ADD CANVCLI DECIMAL"
        instruccionSQL = Arregla_Sql(sq)
        Datos.Sql(instruccionSQL, "", False, True)
        sq = "UPDATE VCLI SET CANVCLI = 0"
        instruccionSQL = Arregla_Sql(sq)
        Datos.Sql(instruccionSQL, "", False, True)
        sq = "ALTER TABLE VCLI ALTER COLUMN CANVCLI DECIMAL NOT NULL"
        instruccionSQL = Arregla_Sql(sq)
        Datos.Sql(instruccionSQL, "", False, True)

        sq = "ALTER TABLE VCLI ADD DT1VCLI DECIMAL"
        instruccionSQL = Arregla_Sql(sq)
        Datos.Sql(instruccionSQL, "", False, True)
        sq = "UPDATE VCLI SET DT1VCLI = 0"
        instruccionSQL = Arregla_Sql(sq)
        Datos.Sql(instruccionSQL, "", False, True)
        sq = "ALTER TABLE VCLI ALTER COLUMN DT1VCLI DECIMAL NOT NULL"
        instruccionSQL = Arregla_Sql(sq)
        Datos.Sql(instruccionSQL, "", False, True)

        sq = "ALTER TABLE VCLI ADD IMPVCLI DECIMAL"
        instruccionSQL = Arregla_Sql(sq)
        Datos.Sql(instruccionSQL, "", False, True)
        sq = "UPDATE VCLI SET IMPVCLI = 0"
        instruccionSQL = Arregla_Sql(sq)
        Datos.Sql(instruccionSQL, "", False, True)
        sq = "ALTER TABLE VCLI ALTER COLUMN IMPVCLI DECIMAL NOT NULL"
        instruccionSQL = Arregla_Sql(sq)
        Datos.Sql(instruccionSQL, "", False, True)

        sq = "ALTER TABLE VCLI ADD TOTVCLI DECIMAL"
        instruccionSQL = Arregla_Sql(sq)
        Datos.Sql(instruccionSQL, "", False, True)
        sq = "UPDATE VCLI SET TOTVCLI = 0"
        instruccionSQL = Arregla_Sql(sq)
        Datos.Sql(instruccionSQL, "", False, True)
        sq = "ALTER TABLE VCLI ALTER COLUMN TOTVCLI DECIMAL NOT NULL"
        instruccionSQL = Arregla_Sql(sq)
        Datos.Sql(instruccionSQL, "", False, True)

        MiVersion = NewVer
        Datos.Sql("UPDATE VERSION SET VER = '" + NewVer + "'", "", False, True)
        Me.Abriendo.Text = "Nueva versión " + NewVer + " actualizada"
        Application.DoEvents()
    End Sub

    Public Sub Version_326_327()

        Dim NewVer As String
        Dim Ver As Integer

        Ver = Val(Mid$(MiVersion, 3, 3)) + 1
        NewVer = Mid$(MiVersion, 1, 2) + Format(Ver, "000")
        Datos.Sql("UPDATE VERSION SET VER = 'X" + MiVersion + "'", "", False, True)

        Depura("Actualizando versión " + MiVersion + " a " + NewVer + " " + Datos.Datos_Catalogo_Usuario, False)
        Me.Abriendo.Text = "(" + Glo_Catalogo + ") Actualizando versión " + MiVersion + " a " + NewVer + ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next
        Dim sq, instruccionSQL As String

        ' FECDF1 is added as nullable. The UPDATE below then fills it for DF1 rows that have a
        ' matching CFA row.
        sq = "ALTER TABLE DF1 ADD FECDF1 DATETIME"
        instruccionSQL = Arregla_Sql(sq)
        Datos.Sql(instruccionSQL, "", False, True)

        ' Deshabilita_Tri_Res is called with "#001#" and True before the bulk UPDATE, and with
        ' False right after it, so the copy runs between the two calls. If Iniciando7 enables
        ' error skipping, the second call still runs when the UPDATE fails.
        Version7.Deshabilita_Tri_Res("#001#", True)
        ' FECDF1 is copied from FECCFA of the CFA row matching on document (DOCDF1 = DOCCFA), type
        ' (TIPDF1 = TIPCFA) and number (CFADF1 = NUMCFA). DF1 rows with no match keep NULL. This
        ' multi-table UPDATE form is sent without Arregla_Sql.
        sq = "UPDATE DF1,CFA SET FECDF1 = FECCFA WHERE DOCDF1 = DOCCFA AND TIPDF1 = TIPCFA AND CFADF1 = NUMCFA"
        Datos.Sql(sq, "", False, True)
        Version7.Deshabilita_Tri_Res("#001#", False)

        MiVersion = NewVer
        Datos.Sql("UPDATE VERSION SET VER = '" + NewVer + "'", "", False, True)
        Me.Abriendo.Text = "Nueva versión " + NewVer + " actualizada"
        Application.DoEvents()
    End Sub


    Public Sub Version_325_326()

        Dim NewVer As String
        Dim Ver As Integer

        Ver = Val(Mid$(MiVersion, 3, 3)) + 1
        NewVer = Mid$(MiVersion, 1, 2) + Format(Ver, "000")
        Datos.Sql("UPDATE VERSION SET VER = 'X" + MiVersion + "'", "", False, True)

        Depura("Actualizando versión " + MiVersion + " a " + NewVer + " " + Datos.Datos_Catalogo_Usuario, False)
        Me.Abriendo.Text = "(" + Glo_Catalogo + ") Actualizando versión " + MiVersion + " a " + NewVer + ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next
        Dim sq, instruccionSQL As String

        ' The three ART columns are added only when Se_Sustituye_Tabla("ART") returns False. The
        ' CES column below is added in either case.
        If Not Se_Sustituye_Tabla("ART") Then
            sq = "ALTER TABLE ART ADD DIXART DECIMAL"
            instruccionSQL = Arregla_Sql(sq)
            Datos.Sql(instruccionSQL, "", False, True)
            sq = "ALTER TABLE ART ADD DIYART DECIMAL"
            instruccionSQL = Arregla_Sql(sq)
            Datos.Sql(instruccionSQL, "", False, True)
            sq = "ALTER TABLE ART ADD DIZART DECIMAL"
            instruccionSQL = Arregla_Sql(sq)
            Datos.Sql(instruccionSQL, "", False, True)
        End If

        sq = "ALTER TABLE CES ADD CANCES DECIMAL"
        instruccionSQL = Arregla_Sql(sq)
        Datos.Sql(instruccionSQL, "", False, True)

        MiVersion = NewVer
        Datos.Sql("UPDATE VERSION SET VER = '" + NewVer + "'", "", False, True)
        Me.Abriendo.Text = "Nueva versión " + NewVer + " actualizada"
        Application.DoEvents()

    End Sub

End Class
