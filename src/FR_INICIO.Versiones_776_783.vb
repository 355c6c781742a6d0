' Database schema upgrade steps, each moving the version stored in table VERSION forward by
' exactly one. Every sub follows the same sequence. It derives the next number from the shared
' MiVersion, marks VERSION with an X-prefixed value, and logs and shows progress. It then runs its
' DDL through Sql, copies the new number into MiVersion and writes it back to VERSION. The
' SqlServer flag chooses between SQL Server and non-SQL Server statements. Iniciando7 decides
' whether statement errors are skipped. The number written comes from MiVersion, not from the
' sub's name, so each step relies on MiVersion holding its starting version.
Partial Public Class FR_INICIO
    Inherits System.Windows.Forms.Form

    Sub Version_782_783()
        Dim MiNVersion As String
        Dim NVersion As Integer
        ' Characters 3 to 5 of MiVersion are read as the numeric part. For example, if they are
        ' "782", Val gives 782 and NVersion becomes 783. Val stops at the first non-digit and
        ' returns 0 for text with no leading number, which would give 1.
        NVersion = Val(Mid(MiVersion, 3, 3)) + 1
        ' The first two characters are kept and the number is padded to at least three digits, so
        ' "782" becomes the same prefix plus "783". Format with "000" sets a minimum width, so 999
        ' + 1 yields the four digits "1000".
        MiNVersion = Mid(MiVersion, 1, 2) & Format(NVersion, "000")
        ' The X-prefixed old version is written before any schema change. If the step stops part
        ' way, VERSION holds this marked value rather than either clean number.
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & MiNVersion & " " & Datos_Catalogo_Usuario, False)
        ' The label shows the catalogue and both version numbers. The wait cursor and DoEvents let
        ' the label repaint before the slow DDL calls start.
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiNVersion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        ' When Iniciando7 is True, any runtime error in the remaining lines is skipped and
        ' execution moves to the next statement. An ALTER or CREATE on an already existing object
        ' then does not end the step. When it is False, errors are not suppressed here.
        If Iniciando7 Then On Error Resume Next
        ' Schema statements go through Arregla_Sql before Sql. The version UPDATEs and the DROP
        ' TABLE in Version_780_781 are sent unchanged.
        Sql(Arregla_Sql("ALTER TABLE CMED ADD DIECMED INTEGER"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE DMED ADD DESDMED VARCHAR(65)"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE DHO ADD DESMATDHO VARCHAR(65)"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE DHO ADD CANMATDHO DECIMAL"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE DHO ADD ALMMATDHO INTEGER"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE DHO ADD LOTMATDHO VARCHAR(20)"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE DHO ADD PESMATDHO DECIMAL"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE DHO ADD UPCMATDHO DECIMAL"), "", False, True)
        ' DIEORD links a DIECMED-style integer to a ten-character order code. Its key is the pair
        ' of both columns.
        Sql(Arregla_Sql("CREATE TABLE DIEORD ( DIEDIEORD INTEGER NOT NULL ,  ORDDIEORD VARCHAR(10) NOT NULL ,  DESDIEORD MEMO ) "), "", False, True)
        ' Both branches give the key the same name, I_DIEORD, over the same columns. On SQL Server
        ' it is a clustered primary key; otherwise it is a unique index.
        If SqlServer Then
            Sql(Arregla_Sql("ALTER TABLE [DIEORD] WITH NOCHECK ADD CONSTRAINT [I_DIEORD] PRIMARY KEY CLUSTERED ([DIEDIEORD],[ORDDIEORD]) ON [PRIMARY]"), "", False, True)
        Else
            Sql(Arregla_Sql("CREATE UNIQUE INDEX [I_DIEORD] ON [DIEORD]([DIEDIEORD],[ORDDIEORD])"), "", False, True)
        End If
        ' MiVersion is updated before VERSION is written, so a following step computes its number
        ' from this new value.
        MiVersion = MiNVersion
        ' Writing the plain new number replaces the X marker set at the start of the sub.
        Sql("UPDATE VERSION SET VER = '" & MiNVersion & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & MiNVersion & " actualizada"
        Application.DoEvents()
    End Sub
    Sub Version_781_782()
        Dim MiNVersion As String
        Dim NVersion As Integer
        NVersion = Val(Mid(MiVersion, 3, 3)) + 1
        MiNVersion = Mid(MiVersion, 1, 2) & Format(NVersion, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & MiNVersion & " " & Datos_Catalogo_Usuario, False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiNVersion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next
        ' Three decimal columns are added to DRC with no defaults, so existing rows get NULL in
        ' each.
        Sql(Arregla_Sql("ALTER TABLE DRC ADD PVPDRC DECIMAL"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE DRC ADD HORDRC DECIMAL"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE DRC ADD PVPHORDRC DECIMAL"), "", False, True)
        MiVersion = MiNVersion
        Sql("UPDATE VERSION SET VER = '" & MiNVersion & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & MiNVersion & " actualizada"
        Application.DoEvents()
    End Sub
    Sub Version_780_781()
        Dim MiNVersion As String
        Dim NVersion As Integer
        NVersion = Val(Mid(MiVersion, 3, 3)) + 1
        MiNVersion = Mid(MiVersion, 1, 2) & Format(NVersion, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & MiNVersion & " " & Datos_Catalogo_Usuario, False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiNVersion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next
        ' Dropping WCFAMAT discards its rows and the layout from Version_779_780. The table is
        ' recreated with DESWCFAMAT in place of LINWCFAMAT and without POSWCFAMAT. When Iniciando7
        ' is set, a missing table does not stop the step.
        Sql("DROP TABLE WCFAMAT", "", False, True)
        ' The recreated WCFAMAT keeps the key (USUWCFAMAT, CODWCFAMAT), so each user has at most
        ' one row per code.
        Sql(Arregla_Sql("CREATE TABLE WCFAMAT ( USUWCFAMAT CHAR(10) NOT NULL ,  CODWCFAMAT VARCHAR(15) NOT NULL ,  DESWCFAMAT VARCHAR(65) ,  EXIWCFAMAT DECIMAL NOT NULL ,  NECWCFAMAT DECIMAL NOT NULL ) "), "", False, True)
        If SqlServer Then
            Sql(Arregla_Sql("ALTER TABLE [WCFAMAT] WITH NOCHECK ADD CONSTRAINT [I_WCFAMAT] PRIMARY KEY CLUSTERED ([USUWCFAMAT],[CODWCFAMAT]) ON [PRIMARY]"), "", False, True)
        Else
            Sql(Arregla_Sql("CREATE UNIQUE INDEX [I_WCFAMAT] ON [WCFAMAT]([USUWCFAMAT],[CODWCFAMAT])"), "", False, True)
        End If
        MiVersion = MiNVersion
        Sql("UPDATE VERSION SET VER = '" & MiNVersion & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & MiNVersion & " actualizada"
        Application.DoEvents()
    End Sub
    Sub Version_779_780()
        Dim MiNVersion As String
        Dim NVersion As Integer
        NVersion = Val(Mid(MiVersion, 3, 3)) + 1
        MiNVersion = Mid(MiVersion, 1, 2) & Format(NVersion, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & MiNVersion & " " & Datos_Catalogo_Usuario, False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiNVersion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next
        ' WCFADPC holds one row per user, document, type, document number and line. The five key
        ' columns below make that combination unique.
        Sql(Arregla_Sql("CREATE TABLE WCFADPC ( USUWCFADPC CHAR(10) NOT NULL ,  DOCWCFADPC CHAR(3) NOT NULL ,  TIPWCFADPC CHAR(1) NOT NULL ,  CDCWCFADPC INTEGER NOT NULL ,  LINWCFADPC INTEGER NOT NULL ,  CLIWCFADPC INTEGER NOT NULL ,  NOMWCFADPC VARCHAR(50) ,  FECWCFADPC DATE ,  FEEWCFADPC DATE ,  CODWCFADPC VARCHAR(15) NOT NULL ,  DESWCFADPC VARCHAR(65) ,  CANWCFADPC INTEGER NOT NULL ) "), "", False, True)
        If SqlServer Then
            Sql(Arregla_Sql("ALTER TABLE [WCFADPC] WITH NOCHECK ADD CONSTRAINT [I_WCFADPC] PRIMARY KEY CLUSTERED ([USUWCFADPC],[DOCWCFADPC],[TIPWCFADPC],[CDCWCFADPC],[LINWCFADPC]) ON [PRIMARY]"), "", False, True)
        Else
            Sql(Arregla_Sql("CREATE UNIQUE INDEX [I_WCFADPC] ON [WCFADPC]([USUWCFADPC],[DOCWCFADPC],[TIPWCFADPC],[CDCWCFADPC],[LINWCFADPC])"), "", False, True)
        End If

        ' This is the first WCFAMAT layout. Version_780_781 drops it and builds a different one.
        Sql(Arregla_Sql("CREATE TABLE WCFAMAT ( USUWCFAMAT CHAR(10) NOT NULL ,  CODWCFAMAT VARCHAR(15) NOT NULL ,  LINWCFAMAT INT NOT NULL ,  EXIWCFAMAT DECIMAL NOT NULL ,  NECWCFAMAT DECIMAL NOT NULL ,  POSWCFAMAT DECIMAL NOT NULL ) "), "", False, True)
        If SqlServer Then
            Sql(Arregla_Sql("ALTER TABLE [WCFAMAT] WITH NOCHECK ADD CONSTRAINT [I_WCFAMAT] PRIMARY KEY CLUSTERED ([USUWCFAMAT],[CODWCFAMAT]) ON [PRIMARY]"), "", False, True)
        Else
            Sql(Arregla_Sql("CREATE UNIQUE INDEX [I_WCFAMAT] ON [WCFAMAT]([USUWCFAMAT],[CODWCFAMAT])"), "", False, True)
        End If

        MiVersion = MiNVersion
        Sql("UPDATE VERSION SET VER = '" & MiNVersion & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & MiNVersion & " actualizada"
        Application.DoEvents()
    End Sub
    Sub Version_778_779()
        Dim MiNVersion As String
        Dim NVersion As Integer
        NVersion = Val(Mid(MiVersion, 3, 3)) + 1
        MiNVersion = Mid(MiVersion, 1, 2) & Format(NVersion, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & MiNVersion & " " & Datos_Catalogo_Usuario, False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiNVersion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next
        ' TCOM is a two-character code lookup table. Its width matches TCOMART, which is added to
        ' ART further down.
        Sql(Arregla_Sql("CREATE TABLE TCOM ( CODTCOM CHAR(2) NOT NULL ,  DESTCOM VARCHAR(65) )"), "", False, True)
        If SqlServer Then
            Sql(Arregla_Sql("ALTER TABLE [TCOM] WITH NOCHECK ADD CONSTRAINT [I_TCOM] PRIMARY KEY CLUSTERED ([CODTCOM]) ON [PRIMARY]"), "", False, True)
        Else
            Sql(Arregla_Sql("CREATE UNIQUE INDEX [I_TCOM] ON [TCOM]([CODTCOM])"), "", False, True)
        End If
        ' A single seed row is inserted. Running this step again would collide with the I_TCOM
        ' key, and the insert would fail.
        Sql(Arregla_Sql("INSERT INTO TCOM VALUES ('M1', 'MOLDES RECUPERABLES')"), "", False, True)
        ' TRA codes are three characters, the same width as CODTRADES, CODTRADF4, ITRAWDF4,
        ' FTRAWDF4 and CODTRADF1.
        Sql(Arregla_Sql("CREATE TABLE TRA ( CODTRA CHAR(3) NOT NULL ,  DESTRA VARCHAR(65) , LIB1TRA CHAR(2) )"), "", False, True)
        If SqlServer Then
            Sql(Arregla_Sql("ALTER TABLE [TRA] WITH NOCHECK ADD CONSTRAINT [I_TRA] PRIMARY KEY CLUSTERED ([CODTRA]) ON [PRIMARY]"), "", False, True)
        Else
            Sql(Arregla_Sql("CREATE UNIQUE INDEX [I_TRA] ON [TRA]([CODTRA])"), "", False, True)
        End If
        ' TRADES is keyed by article, client, type and line, so one article/client pair can hold
        ' several numbered rows.
        Sql(Arregla_Sql("CREATE TABLE TRADES ( ARTTRADES VARCHAR(15) NOT NULL ,  CLITRADES INT NOT NULL ,  TIPTRADES CHAR(1) NOT NULL ,  LINTRADES INT NOT NULL ,  CODTRADES CHAR(3) , OBSTRADES MEMO )"), "", False, True)
        If SqlServer Then
            Sql(Arregla_Sql("ALTER TABLE [TRADES] WITH NOCHECK ADD CONSTRAINT [I_TRADES] PRIMARY KEY CLUSTERED ([ARTTRADES],[CLITRADES],[TIPTRADES],[LINTRADES]) ON [PRIMARY]"), "", False, True)
        Else
            Sql(Arregla_Sql("CREATE UNIQUE INDEX [I_TRADES] ON [TRADES]([ARTTRADES],[CLITRADES],[TIPTRADES],[LINTRADES])"), "", False, True)
        End If
        ' DF4 is keyed like a document line (DOCDF4, TIPDF4, CFADF4, LINDF4). It records start and
        ' finish date, hour and user, plus a state character. Both hour columns are NOT NULL.
        Sql(Arregla_Sql("CREATE TABLE DF4 ( DOCDF4 CHAR(3) NOT NULL ,  TIPDF4 CHAR(1) NOT NULL ,  CFADF4 INTEGER NOT NULL ,  LINDF4 INTEGER NOT NULL ,  DF1DF4 VARCHAR(15) NOT NULL ,  CODTRADF4 CHAR(3) NOT NULL ,  FECINIDF4 DATE ,  HORINIDF4 DECIMAL NOT NULL ,  USUINIDF4 CHAR(10) ,  FECFINDF4 DATE ,  HORFINDF4 DECIMAL NOT NULL ,  USUFINDF4 CHAR(10) ,  ESTDF4 CHAR(1) NOT NULL ,  OBSDF4 MEMO )"), "", False, True)
        If SqlServer Then
            Sql(Arregla_Sql("ALTER TABLE [DF4] WITH NOCHECK ADD CONSTRAINT [I_DF4] PRIMARY KEY CLUSTERED ([DOCDF4],[TIPDF4],[CFADF4],[LINDF4]) ON [PRIMARY]"), "", False, True)
        Else
            Sql(Arregla_Sql("CREATE UNIQUE INDEX [I_DF4] ON [DF4]([DOCDF4],[TIPDF4],[CFADF4],[LINDF4])"), "", False, True)
        End If
        ' WDF4 is keyed only by user and line number. Each user's rows are numbered independently,
        ' and the DF4 key columns are stored as plain data.
        Sql(Arregla_Sql("CREATE TABLE WDF4 ( USUWDF4 CHAR(10) NOT NULL ,  LINWDF4 INT NOT NULL ,  DOCDF4WDF4 CHAR(3) NOT NULL ,  TIPDF4WDF4 CHAR(1) NOT NULL ,  CFADF4WDF4 INTEGER NOT NULL ,  LINDF4WDF4 INTEGER NOT NULL ,  DF1DF4WDF4 VARCHAR(15) NOT NULL ,  ITRAWDF4 CHAR(3) NOT NULL ,  FTRAWDF4 CHAR(3) NOT NULL ,  OBSWDF4 MEMO )"), "", False, True)
        If SqlServer Then
            Sql(Arregla_Sql("ALTER TABLE [WDF4] WITH NOCHECK ADD CONSTRAINT [I_WDF4] PRIMARY KEY CLUSTERED ([USUWDF4],[LINWDF4]) ON [PRIMARY]"), "", False, True)
        Else
            Sql(Arregla_Sql("CREATE UNIQUE INDEX [I_WDF4] ON [WDF4]([USUWDF4],[LINWDF4])"), "", False, True)
        End If

        ' These columns are added as nullable with no defaults, so existing ART and DF1 rows get
        ' NULL.
        Sql(Arregla_Sql("ALTER TABLE ART ADD TCOMART CHAR(2)"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE DF1 ADD CODTRADF1 CHAR(3)"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE DF1 ADD FULTRADF1 DATE"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE DF1 ADD HORTRADF1 DECIMAL"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE DF1 ADD USUTRADF1 CHAR(10)"), "", False, True)

        ' DF1DF2 is changed to VARCHAR(15), the same type as DF1DF4 and DF1DF4WDF4.
        Sql(Arregla_Sql("ALTER TABLE DF2 ALTER COLUMN DF1DF2 VARCHAR(15)"), "", False, True)

        MiVersion = MiNVersion
        Sql("UPDATE VERSION SET VER = '" & MiNVersion & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & MiNVersion & " actualizada"
        Application.DoEvents()
    End Sub
    Sub Version_777_778()
        Dim MiNVersion As String
        Dim NVersion As Integer
        NVersion = Val(Mid(MiVersion, 3, 3)) + 1
        MiNVersion = Mid(MiVersion, 1, 2) & Format(NVersion, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & MiNVersion & " " & Datos_Catalogo_Usuario, False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiNVersion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next
        ' On SQL Server the new box column is NOT NULL with default 0, so existing CAR and CPR
        ' rows receive 0. In the other branch the column is nullable and existing rows stay NULL.
        If SqlServer Then
            Sql(Arregla_Sql("ALTER TABLE CAR ADD CAJCAR INT NOT NULL DEFAULT 0"), "", False, True)
            Sql(Arregla_Sql("ALTER TABLE CPR ADD CAJCPR INT NOT NULL DEFAULT 0"), "", False, True)
        Else
            Sql(Arregla_Sql("ALTER TABLE CAR ADD CAJCAR INT"), "", False, True)
            Sql(Arregla_Sql("ALTER TABLE CPR ADD CAJCPR INT"), "", False, True)
        End If

        ' The view is only rebuilt on SQL Server. No view is created on the other database.
        If SqlServer Then
            Dim MiVista As String
            MiVista = "VI_PEND_CLI"
            ' The existing view is looked up in SYSOBJECTS with type 'V' and dropped first, so the
            ' CREATE VIEW below does not fail on an existing name.
            Sql("IF EXISTS (SELECT NAME FROM SYSOBJECTS WHERE NAME = '" & MiVista & "' AND TYPE = 'V') DROP VIEW " & MiVista, "", False, True)
            ' VI_PEND_CLI stacks CAC rows over CAR rows with UNION ALL, so duplicates are kept.
            ' CAC rows whose document starts with "TI" or whose state is 'X' are excluded. CAR
            ' rows with state 'X' are excluded. The CAR total comes from DBO.FN_FAL over four
            ' amount columns. This definition adds the CAJ column that Version_776_777 lacked.
            Sql("CREATE VIEW " & MiVista & " AS " &
            "SELECT DOC, TIP, NUM, FEC, TOT, EST, CLI, CAJ FROM " &
            "(SELECT DOCCAC AS DOC, TIPCAC AS TIP, NUMCAC AS NUM, FECCAC AS FEC, TOTCAC AS TOT, ESTCAC AS EST, CLICAC AS CLI, CAJCAC AS CAJ FROM CAC WHERE SUBSTRING(DOCCAC,1,2) <> 'TI' AND ESTCAC <> 'X') CAC UNION ALL " &
            "(SELECT DOCCAR AS DOC, TIPCAR AS TIP, CDCCAR AS NUM, FECCAR AS FEC, DBO.FN_FAL(IMPCAR,PAGCAR,SGACAR,GASCAR) AS TOT, ESTCAR AS EST, CLICAR AS CLI, CAJCAR AS CAJ FROM CAR WHERE ESTCAR <> 'X') ", "", False, True)
        End If
        MiVersion = MiNVersion
        Sql("UPDATE VERSION SET VER = '" & MiNVersion & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & MiNVersion & " actualizada"
        Application.DoEvents()
    End Sub
    Sub Version_776_777()
        Dim MiNVersion As String
        Dim NVersion As Integer
        NVersion = Val(Mid(MiVersion, 3, 3)) + 1
        MiNVersion = Mid(MiVersion, 1, 2) & Format(NVersion, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & MiNVersion & " " & Datos_Catalogo_Usuario, False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiNVersion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next
        ' The view body depends on dbo.FN_FAL and SYSOBJECTS, so it is only issued when SqlServer
        ' is True.
        If SqlServer Then
            Dim MiVista As String
            MiVista = "VI_PEND_CLI"
            Sql("IF EXISTS (SELECT NAME FROM SYSOBJECTS WHERE NAME = '" & MiVista & "' AND TYPE = 'V') DROP VIEW " & MiVista, "", False, True)
            ' This earlier definition has no CAJ column and no "TI" filter on CAC. Version_777_778
            ' drops and replaces it.
            Sql("CREATE VIEW " & MiVista & " AS " &
            "SELECT DOC, TIP, NUM, FEC, TOT, EST, CLI FROM " &
            "(SELECT DOCCAC AS DOC, TIPCAC AS TIP, NUMCAC AS NUM, FECCAC AS FEC, TOTCAC AS TOT, ESTCAC AS EST, CLICAC AS CLI FROM CAC WHERE ESTCAC <> 'X') CAC UNION ALL " &
            "(SELECT DOCCAR AS DOC, TIPCAR AS TIP, CDCCAR AS NUM, FECCAR AS FEC, DBO.FN_FAL(IMPCAR,PAGCAR,SGACAR,GASCAR) AS TOT, ESTCAR AS EST, CLICAR AS CLI FROM CAR WHERE ESTCAR <> 'X') ", "", False, True)
        End If
        MiVersion = MiNVersion
        Sql("UPDATE VERSION SET VER = '" & MiNVersion & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & MiNVersion & " actualizada"
        Application.DoEvents()
    End Sub

End Class
