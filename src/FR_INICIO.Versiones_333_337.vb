' Holds one upgrade step per method, each moving the stored database version up by one and
' applying that step's schema and data changes. Each step follows the same sequence: work out the
' next version from MiVersion, write an X-marked version into VERSION, show progress on the
' Abriendo label, run the changes, then set MiVersion and VERSION to the new value. Every step
' reads MiVersion and leaves it one higher, so calling them in turn advances the version one step
' at a time. All SQL runs through Sql, with Arregla_Sql applied to some of the statements first.
' The SqlServer flag chooses between SQL Server and non-SQL Server statements.
Partial Public Class FR_INICIO
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Refills missing line dates from their header rows, then, only on SQL Server, recreates a set
    ''' of scalar functions that compute per-client totals and a client type code from CAR, COB, BCO
    ''' and CLI.
    ''' </summary>
    Public Sub Version_336_337()
        Dim MiNewVersion As String, nrVer As Integer
        ' 21/05/2025
        nrVer = Val(Mid(MiVersion, 3, 3)) + 1
        MiNewVersion = Mid(MiVersion, 1, 2) + Format(nrVer, "000")
        ' VERSION holds the old number with an X in front until the last UPDATE of this method, so
        ' an interrupted step leaves the X-marked value in place.
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & MiNewVersion & " " & Datos_Catalogo_Usuario(), False)
        Me.Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiNewVersion & ". Espere..."
        ' The wait cursor and DoEvents let the label text repaint before the long run of SQL
        ' statements starts.
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
        System.Windows.Forms.Application.DoEvents()
        ' When Iniciando7 is set, a failing statement is skipped and the step carries on to record
        ' the new version; otherwise no local handler is active, and an exception that reaches
        ' this method leaves it before VERSION is rewritten.
        If Iniciando7 Then
            On Error Resume Next
        End If
        ' Called with True before the two updates and with False after them, so the "#001#"
        ' setting is restored once the dates are filled.
        Deshabilita_Tri_Res("#001#", True)
        ' Copies FECCFA into DF1 and DF2 rows whose date is NULL, matching each line to its CFA
        ' row on document, type and number; rows that already have a date are left alone.
        Sql("UPDATE DF1, CFA SET FECDF1 = FECCFA WHERE (FECDF1 IS NULL) AND DOCDF1 = DOCCFA AND TIPDF1 = TIPCFA AND CFADF1 = NUMCFA", "", False, True)
        Sql("UPDATE DF2, CFA SET FECDF2 = FECCFA WHERE (FECDF2 IS NULL) AND DOCDF2 = DOCCFA AND TIPDF2 = TIPCFA AND CFADF2 = NUMCFA", "", False, True)
        Deshabilita_Tri_Res("#001#", False)
        ' The functions below are created only on SQL Server, so other databases get just the date
        ' fill above.
        If SqlServer Then
            Dim Nombre As String
            ' FN_RIESGO_DEV sums PAGCAR over the client's CAR rows whose bank has RDEVBCO = 'S'
            ' and whose FEVCAR or UFMCAR is at most FN_PAR('RIE') days old; a NULL date makes its
            ' DATEDIFF NULL, so that row then depends only on the other date.
            Nombre = "FN_RIESGO_DEV"
            ' Each function is dropped if present and then created again, so this step can run on
            ' a database that already has an older definition.
            Sql("IF EXISTS (SELECT NAME FROM SYSOBJECTS WHERE NAME = '" & Nombre & "' AND TYPE = 'FN') DROP FUNCTION " & Nombre, "", False, True)
            ' The current date comes from a separate OPENROWSET connection, which needs ad hoc
            ' OPENROWSET allowed on the server. Glo_Dns, Glo_SqlUser and Glo_SqlPass are written
            ' into the function text as they are now, a quote doubled inside the literal. If they
            ' change later, the functions must be recreated. A FEVCAR or UFMCAR in the future gives a negative DATEDIFF, which still
            ' passes the <= test. A NULL CONCAR is treated as '' and the row is kept.
            Sql("CREATE FUNCTION " & Nombre & "(@CLI INT) " &
                "RETURNS DECIMAL(16,9) " &
                "AS " &
                "BEGIN " &
                "DECLARE @TOT DECIMAL(16,9) " &
                "DECLARE @FECHA DATETIME " &
                "SELECT @FECHA = A.FECHA FROM OPENROWSET('SQLOLEDB','" & Replace(Glo_Dns, "'", "''") & "';'" & Replace(Glo_SqlUser, "'", "''") & "';'" & Replace(Glo_SqlPass, "'", "''") & "', 'SELECT GETDATE() FECHA') AS A " &
                "SELECT @TOT = ISNULL(SUM(PAGCAR),0) FROM CAR INNER JOIN BCO ON CAR.BDECAR = BCO.CODBCO    " &
                "WHERE CLICAR = @CLI " &
                "         AND BCO.RDEVBCO = 'S' AND ( DATEDIFF(DAY,FEVCAR,@FECHA) <= DBO.FN_PAR('RIE') OR " &
                "                                      DATEDIFF(DAY,UFMCAR,@FECHA) <= DBO.FN_PAR('RIE') ) " &
                "         AND NOT ( ISNULL(CAR.CONCAR,'') = '3' AND CAR.ESTCAR = 'X' ) " &
                "RETURN @TOT " &
                "END ", "", False, True)
            ' FN_GIRADO sums IMPCOB over the client's COB rows with OPECOB '31'; ISNULL turns an
            ' empty set into 0 rather than NULL.
            Nombre = "FN_GIRADO"
            Sql("IF EXISTS (SELECT NAME FROM SYSOBJECTS WHERE NAME = '" & Nombre & "' AND TYPE = 'FN') DROP FUNCTION " & Nombre, "", False, True)
            Sql("CREATE FUNCTION " & Nombre & "(@CLI INT) " &
                "RETURNS DECIMAL(16,9) " &
                "AS " &
                "BEGIN " &
                "DECLARE @TOT DECIMAL(16,9) " &
                "SELECT @TOT = ISNULL(SUM(IMPCOB),0) FROM COB WHERE CLICOB = @CLI AND OPECOB = '31' " &
                "RETURN @TOT " &
                "END ", "", False, True)
            ' FN_DEVTOT works the same way for OPECOB '33'; FN_TIPO_CLI divides this total by
            ' COMCLI.
            Nombre = "FN_DEVTOT"
            Sql("IF EXISTS (SELECT NAME FROM SYSOBJECTS WHERE NAME = '" & Nombre & "' AND TYPE = 'FN') DROP FUNCTION " & Nombre, "", False, True)
            Sql("CREATE FUNCTION " & Nombre & "(@CLI INT) " &
                "RETURNS DECIMAL(16,9) " &
                "AS " &
                "BEGIN " &
                "DECLARE @TOT DECIMAL(16,9) " &
                "SELECT @TOT = ISNULL(SUM(IMPCOB),0) FROM COB WHERE CLICOB = @CLI AND OPECOB = '33' " &
                "RETURN @TOT " &
                "END ", "", False, True)
            ' FN_DEVSEG adds two amounts. The first covers each receipt key (DOCCOB, TIPCOB,
            ' CDCCOB, NRCCOB) that has more than one OPECOB '33' row for the client. The second
            ' covers CAR rows tied to such a receipt whose VA0CAR is 'COB': it sums the '33' rows
            ' of the COB document named by their VA columns.
            Nombre = "FN_DEVSEG"
            Sql("IF EXISTS (SELECT NAME FROM SYSOBJECTS WHERE NAME = '" & Nombre & "' AND TYPE = 'FN') DROP FUNCTION " & Nombre, "", False, True)
            ' Example: a receipt with three '33' rows of 100 each adds (300/3)*(3-1) = 200,
            ' leaving out the first one. In the cursor part, the inner SUM filters only on the VA
            ' key and OPECOB, not on CLICOB, and @DOC is always 'COB' because of the cursor's
            ' WHERE clause.
            Sql("CREATE FUNCTION " & Nombre & "(@CLI INT) " &
                "RETURNS DECIMAL(16,9) " &
                "AS " &
                "BEGIN " &
                "DECLARE @SEGUNDAS DECIMAL(16,9), @DOC VARCHAR(3), @TIP VARCHAR(1), @CDC INT, @NRC INT " &
                "SET @SEGUNDAS = 0 " &
                "/* RECIBOS QUE TIENEN MÁS DE UNA DEVOLUCIÓN */ " &
                "SELECT @SEGUNDAS = @SEGUNDAS + (SUM(IMPCOB)/COUNT(*))*(COUNT(*)-1) FROM COB " &
                " WHERE CLICOB = @CLI AND OPECOB = '33' GROUP BY DOCCOB, TIPCOB, CDCCOB, NRCCOB HAVING COUNT(*) > 1 " &
                " " &
                "/* RECIBOS QUE TIENEN DEVOLUCION Y QUE HAN IDO A PARAR A UN COB */ " &
                "DECLARE IR CURSOR FOR SELECT DISTINCT VA0CAR, VA1CAR, VA2CAR, VA3CAR FROM CAR INNER JOIN COB ON " &
                "CAR.DOCCAR = COB.DOCCOB AND CAR.TIPCAR = COB.TIPCOB AND CAR.CDCCAR = COB.CDCCOB AND CAR.NRCCAR = COB.NRCCOB     " &
                "WHERE CLICOB = @CLI AND CAR.VA0CAR = 'COB' AND OPECOB = '33' " &
                " OPEN IR " &
                " FETCH NEXT FROM IR INTO @DOC, @TIP, @CDC, @NRC " &
                "WHILE  @@FETCH_STATUS=0 " &
                "  BEGIN " &
                "    SELECT @SEGUNDAS = @SEGUNDAS + ISNULL(SUM(IMPCOB),0) FROM COB WHERE DOCCOB = @DOC AND TIPCOB = @TIP AND CDCCOB = @CDC AND NRCCOB = @NRC " &
                "      AND OPECOB = '33' " &
                "   FETCH NEXT FROM IR INTO @DOC, @TIP, @CDC, @NRC " &
                "  END " &
                " CLOSE IR " &
                " DEALLOCATE IR " &
                "RETURN @SEGUNDAS " &
                "END ", "", False, True)
            ' FN_PTE_PERIODO sums FN_FAL over the four amount columns of the client's CAR rows
            ' whose age in days since FEVCAR falls in the half-open range from @PER1 up to @PER2,
            ' keeping only rows whose ESTCAR sorts below 'X'.
            Nombre = "FN_PTE_PERIODO"
            Sql("IF EXISTS (SELECT NAME FROM SYSOBJECTS WHERE NAME = '" & Nombre & "' AND TYPE = 'FN') DROP FUNCTION " & Nombre, "", False, True)
            ' With @PER1 = 30 and @PER2 = 60, a row 30 days old is counted and one 60 days old is
            ' not, so the ranges 30–60 and 60–10000 used by FN_TIPO_CLI do not overlap.
            Sql("CREATE FUNCTION " & Nombre & "(@CLI INT, @PER1 INT, @PER2 INT) " &
                "RETURNS DECIMAL(16,9) " &
                "AS " &
                "BEGIN " &
                "DECLARE @TOT DECIMAL(16,9) " &
                "DECLARE @FECHA DATETIME " &
                "SELECT @FECHA = A.FECHA FROM OPENROWSET('SQLOLEDB','" & Replace(Glo_Dns, "'", "''") & "';'" & Replace(Glo_SqlUser, "'", "''") & "';'" & Replace(Glo_SqlPass, "'", "''") & "', 'SELECT GETDATE() FECHA') AS A " &
                "SELECT @TOT = ISNULL(SUM(DBO.FN_FAL(CAR.IMPCAR,CAR.PAGCAR,CAR.SGACAR,CAR.GASCAR)),0) FROM CAR     " &
                "WHERE CLICAR = @CLI AND DATEDIFF(DAY,FEVCAR,@FECHA) >= @PER1 AND DATEDIFF(DAY,FEVCAR,@FECHA) < @PER2 AND ESTCAR < 'X' " &
                "RETURN @TOT " &
                "END ", "", False, True)
            ' FN_PTE1_PERIODO is the same calculation restricted to rows with TIPCAR = '1'.
            Nombre = "FN_PTE1_PERIODO"
            Sql("IF EXISTS (SELECT NAME FROM SYSOBJECTS WHERE NAME = '" & Nombre & "' AND TYPE = 'FN') DROP FUNCTION " & Nombre, "", False, True)
            Sql("CREATE FUNCTION " & Nombre & "(@CLI INT, @PER1 INT, @PER2 INT) " &
                "RETURNS DECIMAL(16,9) " &
                "AS " &
                "BEGIN " &
                "DECLARE @TOT DECIMAL(16,9) " &
                "DECLARE @FECHA DATETIME " &
                "SELECT @FECHA = A.FECHA FROM OPENROWSET('SQLOLEDB','" & Replace(Glo_Dns, "'", "''") & "';'" & Replace(Glo_SqlUser, "'", "''") & "';'" & Replace(Glo_SqlPass, "'", "''") & "', 'SELECT GETDATE() FECHA') AS A " &
                "SELECT @TOT = ISNULL(SUM(DBO.FN_FAL(CAR.IMPCAR,CAR.PAGCAR,CAR.SGACAR,CAR.GASCAR)),0) FROM CAR     " &
                "WHERE TIPCAR = '1' AND CLICAR = @CLI AND DATEDIFF(DAY,FEVCAR,@FECHA) >= @PER1 AND DATEDIFF(DAY,FEVCAR,@FECHA) < @PER2 AND ESTCAR < 'X' " &
                "RETURN @TOT " &
                "END ", "", False, True)
            ' FN_VEN12 sums IMPCAR of the client's FAC rows over the twelve whole calendar months
            ' before the current one, using the current year's months before @MES plus the
            ' previous year's months from @MES on.
            Nombre = "FN_VEN12"
            Sql("IF EXISTS (SELECT NAME FROM SYSOBJECTS WHERE NAME = '" & Nombre & "' AND TYPE = 'FN') DROP FUNCTION " & Nombre, "", False, True)
            ' Example: if the current month is 3, months 1–2 of this year and months 3–12 of last
            ' year are counted, which is twelve months, and the current month is left out.
            Sql("CREATE FUNCTION " & Nombre & "(@CLI INT) " &
                "RETURNS DECIMAL(16,9) " &
                "AS " &
                "BEGIN " &
                "DECLARE @TOT DECIMAL(16,9), @ANO INT, @MES INT " &
                "DECLARE @FECHA DATETIME " &
                "SELECT @ANO = YEAR(A.FECHA), @MES = MONTH(A.FECHA), @FECHA = A.FECHA FROM OPENROWSET('SQLOLEDB','" & Replace(Glo_Dns, "'", "''") & "';'" & Replace(Glo_SqlUser, "'", "''") & "';'" & Replace(Glo_SqlPass, "'", "''") & "', 'SELECT GETDATE() FECHA') AS A " &
                "SET @TOT = 0 " &
                "SELECT @TOT = @TOT + ISNULL(SUM(IMPCAR),0) FROM CAR " &
                "WHERE DOCCAR = 'FAC' AND CLICAR = @CLI AND YEAR(FECCAR) = @ANO AND MONTH(FECCAR) < @MES " &
                " " &
                "SELECT @TOT = @TOT + ISNULL(SUM(IMPCAR),0) FROM CAR " &
                "WHERE DOCCAR = 'FAC' AND CLICAR = @CLI AND YEAR(FECCAR) = @ANO-1 AND MONTH(FECCAR) >= @MES " &
                "RETURN @TOT " &
                "END ", "", False, True)
            ' FN_VEN1_12 repeats FN_VEN12 for TIPCAR = '1' rows only; FN_TIPO_CLI compares it with
            ' FN_PTE1_PERIODO.
            Nombre = "FN_VEN1_12"
            Sql("IF EXISTS (SELECT NAME FROM SYSOBJECTS WHERE NAME = '" & Nombre & "' AND TYPE = 'FN') DROP FUNCTION " & Nombre, "", False, True)
            Sql("CREATE FUNCTION " & Nombre & "(@CLI INT) " &
                "RETURNS DECIMAL(16,9) " &
                "AS " &
                "BEGIN " &
                "DECLARE @TOT DECIMAL(16,9), @ANO INT, @MES INT " &
                "DECLARE @FECHA DATETIME " &
                "SELECT @ANO = YEAR(A.FECHA), @MES = MONTH(A.FECHA), @FECHA = A.FECHA FROM OPENROWSET('SQLOLEDB','" & Replace(Glo_Dns, "'", "''") & "';'" & Replace(Glo_SqlUser, "'", "''") & "';'" & Replace(Glo_SqlPass, "'", "''") & "', 'SELECT GETDATE() FECHA') AS A " &
                "SET @TOT = 0 " &
                "SELECT @TOT = @TOT + ISNULL(SUM(IMPCAR),0) FROM CAR " &
                "WHERE TIPCAR = '1' AND DOCCAR = 'FAC' AND CLICAR = @CLI AND YEAR(FECCAR) = @ANO AND MONTH(FECCAR) < @MES " &
                " " &
                "SELECT @TOT = @TOT + ISNULL(SUM(IMPCAR),0) FROM CAR " &
                "WHERE TIPCAR = '1' AND DOCCAR = 'FAC' AND CLICAR = @CLI AND YEAR(FECCAR) = @ANO-1 AND MONTH(FECCAR) >= @MES " &
                "RETURN @TOT " &
                "END ", "", False, True)
            ' FN_TIPO_CLI returns ' ' unless at least one check sets 'D'. Checks only ever set 'D'
            ' and never reset it, so their order does not matter. It calls the functions created
            ' above in this method, so they must be in place before it runs.
            Nombre = "FN_TIPO_CLI"
            Sql("IF EXISTS (SELECT NAME FROM SYSOBJECTS WHERE NAME = '" & Nombre & "' AND TYPE = 'FN') DROP FUNCTION " & Nombre, "", False, True)
            ' If the client has no CLI row, every variable stays NULL, each comparison is unknown,
            ' and ' ' is returned. The ratio checks run only when the divisor is nonzero. Example:
            ' VEN12 = 36500 and a TIPOCLI04 value of 10 give a limit of (36500/365)*10 = 1000 for
            ' PTE30_60. The final check runs only when MAXDISCLI > 0, and a missing
            ' VI_DIAS_SIN_PAGO row leaves the result unchanged.
            Sql("CREATE FUNCTION " & Nombre & "(@CLI INT) " &
                "RETURNS VARCHAR(1) WITH ENCRYPTION " &
                "AS " &
                "BEGIN  " &
                "DECLARE @MAXDIACLI AS INTEGER, @MAXDISCLI AS INTEGER, @IMPCLI DECIMAL(16,9), @COMCLI DECIMAL(16,9), @VEN12 DECIMAL(16,9), @VEN1_12 DECIMAL(16,9), @DEVTOT DECIMAL(16,9), " &
                "@PTE30_60 DECIMAL(16,9), @PTE130_60 DECIMAL(16,9), @PTE60_xx DECIMAL(16,9), @PTE1_60_xx DECIMAL(16,9), @TIPO VARCHAR(1) " &
                "SET @TIPO = ' ' " &
                "SELECT @MAXDIACLI = ISNULL(MAXDIACLI,0), @MAXDISCLI = ISNULL(MAXDISCLI,0), @IMPCLI = IMPCLI, @COMCLI = COMCLI, @VEN12 = DBO.FN_VEN12(CODCLI), @VEN1_12 = DBO.FN_VEN1_12(CODCLI), " &
                "@VEN1_12 = DBO.FN_VEN1_12(CODCLI), @DEVTOT = DBO.FN_DEVTOT(CODCLI), @PTE30_60 = DBO.FN_PTE_PERIODO(CODCLI,30,60), @PTE130_60 = DBO.FN_PTE1_PERIODO(CODCLI,30,60), " &
                "@PTE60_xx = DBO.FN_PTE_PERIODO(CODCLI,60,10000), @PTE1_60_xx = DBO.FN_PTE1_PERIODO(CODCLI,60,10000)  " &
                " FROM CLI WHERE CLI.CODCLI = @CLI  " &
                "/* RATIO DE IMPAGADOS PENDIENTES DE COBRO POR VENTAS ULTIMOS 12 MESES */ " &
                "IF @VEN12 <> 0 " &
                "    IF @IMPCLI / @VEN12 > DBO.FN_PAR('TIPOCLI01') " &
                "       SET @TIPO = 'D' " &
                " " &
                "/* RATIO DE IMPAGADOS TOTALES POR VENTAS TOTALES */ " &
                "IF @COMCLI <> 0 " &
                "    IF @DEVTOT / @COMCLI > DBO.FN_PAR('TIPOCLI02') " &
                "       SET @TIPO = 'D' " &
                " " &
                "/* DEVOLUCIONES PENDIENTES DE COBRO */ " &
                "IF @IMPCLI > DBO.FN_PAR('TIPOCLI03') " &
                "   SET @TIPO = 'D' " &
                " " &
                "/* IMPORTE PTE COBRO DE VENTAS DE ENTRE 30 Y 60 DIAS COMPARADO CON VENTA MEDIA DE X DIAS */ " &
                "IF @PTE30_60 > (@VEN12 / 365) * DBO.FN_PAR('TIPOCLI04') " &
                "   SET @TIPO = 'D' " &
                " " &
                "/* IMPORTE PTE COBRO 1 DE VENTAS DE ENTRE 30 Y 60 DIAS COMPARADO CON VENTA MEDIA DE X DIAS */ " &
                "IF @PTE130_60 > (@VEN1_12 / 365) * DBO.FN_PAR('TIPOCLI05') " &
                "   SET @TIPO = 'D' " &
                " " &
                "/* IMPORTE PTE COBRO DE VENTAS DE MAS DE 60 DIAS */ " &
                "IF @PTE60_xx > DBO.FN_PAR('TIPOCLI06') " &
                "   SET @TIPO = 'D' " &
                " " &
                "/* IMPORTE PTE COBRO DE VENTAS 1 DE MAS DE 60 DIAS */ " &
                "IF @PTE1_60_xx > DBO.FN_PAR('TIPOCLI07') " &
                "   SET @TIPO = 'D' " &
                " " &
                "/* NUMERO MAXIMO DE DIAS DISTINTOS SIN PAGO O ALBARANES PENDIENTES */ " &
                "IF @MAXDISCLI > 0 " &
                "   IF (SELECT DIAS FROM VI_DIAS_SIN_PAGO WHERE CODCLI = @CLI) > @MAXDISCLI " &
                "      SET @TIPO = 'D' " &
                " " &
                "RETURN @TIPO " &
                "END ", "", False, True)
        End If
        ' MiVersion is updated first so that the VERSION row and the next step both see the new
        ' number.
        MiVersion = MiNewVersion
        ' Rewriting VER without the X marks the step as complete.
        Sql("UPDATE VERSION SET VER = '" & MiVersion & "'", "", False, True)
        Me.Abriendo.Text = "Nueva versión " & MiVersion & " actualizada"
        System.Windows.Forms.Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Adds FECEARA to ARA, creates the HINM table with its key, and adds three A_ columns when
    ''' Empresa("IXBERIX") is true.
    ''' </summary>
    Public Sub Version_335_336()
        Dim MiNewVersion As String, nrVer As Integer, SQ As String
        ' 18/07/2024
        nrVer = Val(Mid(MiVersion, 3, 3)) + 1
        MiNewVersion = Mid(MiVersion, 1, 2) + Format(nrVer, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & MiNewVersion & " " & Datos_Catalogo_Usuario(), False)
        Me.Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiNewVersion & ". Espere..."
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
        System.Windows.Forms.Application.DoEvents()
        If Iniciando7 Then
            On Error Resume Next
        End If
        ' When Iniciando7 has turned on Resume Next, a failing ADD, for example because the column
        ' already exists, does not stop the rest of the step.
        SQ = "ALTER TABLE ARA ADD FECEARA DATETIME"
        Sql(Arregla_Sql(SQ), "", False, True)

        ' HINM rows are identified by code and line number; every column except HORHINM and
        ' OBSHINM is NOT NULL.
        SQ = "CREATE TABLE HINM ( CODHINM CHAR(10) NOT NULL , " & _
" LINHINM INTEGER NOT NULL , " & _
" FECHINM DATETIME NOT NULL , " & _
" HORHINM DECIMAL, " & _
" USUHINM CHAR(10) NOT NULL, " & _
" CLVHINM CHAR(2) NOT NULL, " & _
" CANHINM DECIMAL NOT NULL, " & _
" IMPHINM DECIMAL NOT NULL, " & _
" OBSHINM MEMO )  "
        Sql(Arregla_Sql(SQ), "", False, True)
        ' SQL Server gets a clustered primary key, and other databases get a unique index with the
        ' same name and columns, so in both cases a CODHINM/LINHINM pair can appear only once.
        If SqlServer Then
            Sql("ALTER TABLE [HINM] WITH NOCHECK ADD CONSTRAINT [I_HINM] PRIMARY KEY CLUSTERED ([CODHINM],[LINHINM]) ON [PRIMARY]", "", False, True)
        Else
            Sql("CREATE UNIQUE INDEX [I_HINM] ON [HINM]([CODHINM],[LINHINM])", "", False, True)
        End If

        ' These columns exist only where Empresa("IXBERIX") was true when this step ran. Enabling
        ' it afterwards does not add them here.
        If Empresa("IXBERIX") Then
            SQ = "ALTER TABLE DAC ADD A_PESOKDAC CHAR(1)"
            Sql(Arregla_Sql(SQ), "", False, True)
            SQ = "ALTER TABLE ARA ADD A_PESVARA DECIMAL"
            Sql(Arregla_Sql(SQ), "", False, True)
            SQ = "ALTER TABLE ARA ADD A_PROARA INT"
            Sql(Arregla_Sql(SQ), "", False, True)
        End If
        MiVersion = MiNewVersion
        Sql("UPDATE VERSION SET VER = '" & MiVersion & "'", "", False, True)
        Me.Abriendo.Text = "Nueva versión " & MiVersion & " actualizada"
        System.Windows.Forms.Application.DoEvents()
    End Sub

    ''' <summary>
    ''' No schema or data changes; only the version moves up, still through the X-marked
    ''' intermediate value.
    ''' </summary>
    Public Sub Version_334_335()
        Dim MiNewVersion As String, nrVer As Integer
        ' 22/02/2024
        nrVer = Val(Mid(MiVersion, 3, 3)) + 1
        MiNewVersion = Mid(MiVersion, 1, 2) + Format(nrVer, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & MiNewVersion & " " & Datos_Catalogo_Usuario(), False)
        Me.Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiNewVersion & ". Espere..."
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
        System.Windows.Forms.Application.DoEvents()
        If Iniciando7 Then
            On Error Resume Next
        End If

        MiVersion = MiNewVersion
        Sql("UPDATE VERSION SET VER = '" & MiVersion & "'", "", False, True)
        Me.Abriendo.Text = "Nueva versión " & MiVersion & " actualizada"
        System.Windows.Forms.Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Adds the ENVARA column to ARA, the IXBERIX-only A_ columns on ARA and DAP, and the new ENVA
    ''' table.
    ''' </summary>
    Public Sub Version_333_334()
        Dim MiNewVersion As String, nrVer As Integer
        ' 12/04/2023
        nrVer = Val(Mid(MiVersion, 3, 3)) + 1
        MiNewVersion = Mid(MiVersion, 1, 2) + Format(nrVer, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & MiNewVersion & " " & Datos_Catalogo_Usuario(), False)
        Me.Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiNewVersion & ". Espere..."
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
        System.Windows.Forms.Application.DoEvents()
        If Iniciando7 Then
            On Error Resume Next
        End If

        ' ENVARA is CHAR(5), the same width as CODENVA in the ENVA table created below.
        Sql(Arregla_Sql("ALTER TABLE ARA ADD ENVARA CHAR(5)"), "", False, True)
        ' As in the later step, the A_ columns on ARA and DAP are added only when
        ' Empresa("IXBERIX") is true at this point.
        If Empresa("IXBERIX") Then
            Sql(Arregla_Sql("ALTER TABLE ARA ADD A_TARAARA DECIMAL"), "", False, True)
            Sql(Arregla_Sql("ALTER TABLE ARA ADD A_COFARA CHAR(1)"), "", False, True)
            Sql(Arregla_Sql("ALTER TABLE ARA ADD A_TXTPARA VARCHAR(65)"), "", False, True)
            Sql(Arregla_Sql("ALTER TABLE ARA ADD A_TXTIARA VARCHAR(65)"), "", False, True)
            Sql(Arregla_Sql("ALTER TABLE DAP ADD A_TARADAP DECIMAL"), "", False, True)
            Sql(Arregla_Sql("ALTER TABLE DAP ADD A_COFDAP CHAR(1)"), "", False, True)
            Sql(Arregla_Sql("ALTER TABLE DAP ADD A_BOKDAP CHAR(1)"), "", False, True)
            Sql(Arregla_Sql("ALTER TABLE DAP ADD A_TXTVDAP VARCHAR(65)"), "", False, True)
            Sql(Arregla_Sql("ALTER TABLE DAP ADD A_TXTPDAP VARCHAR(65)"), "", False, True)
            Sql(Arregla_Sql("ALTER TABLE DAP ADD A_TXTIDAP VARCHAR(65)"), "", False, True)
            Sql(Arregla_Sql("ALTER TABLE DAP ADD A_PESVDAP DECIMAL"), "", False, True)
        End If

        ' ENVA is keyed by CODENVA; TARAENVA and PVPENVA are required, while DESENVA and CTRENVA
        ' may be NULL.
        Sql(Arregla_Sql("CREATE TABLE ENVA ( CODENVA CHAR(5) NOT NULL , " & _
" DESENVA VARCHAR(35), " & _
" CTRENVA CHAR(1), " & _
" TARAENVA DECIMAL NOT NULL, " & _
" PVPENVA DECIMAL NOT NULL )  "), "", False, True)
        ' As with HINM, the uniqueness of CODENVA comes from a clustered primary key on SQL Server
        ' and from a unique index elsewhere.
        If SqlServer Then
            Sql("ALTER TABLE [ENVA] WITH NOCHECK ADD CONSTRAINT [I_ENVA] PRIMARY KEY CLUSTERED ([CODENVA]) ON [PRIMARY]", "", False, True)
        Else
            Sql("CREATE UNIQUE INDEX [I_ENVA] ON [ENVA]([CODENVA])", "", False, True)
        End If

        ' The new version is recorded whether or not the IXBERIX columns were added, so a later
        ' change of that setting does not rerun this step.
        MiVersion = MiNewVersion
        Sql("UPDATE VERSION SET VER = '" & MiVersion & "'", "", False, True)
        Me.Abriendo.Text = "Nueva versión " & MiVersion & " actualizada"
        System.Windows.Forms.Application.DoEvents()

    End Sub

End Class
