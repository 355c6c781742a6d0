' Schema upgrade steps that each move the stored database version forward by one step, from 634 to
' 642. Every step repeats the same frame: it derives the next version from MiVersion, writes an
' X-marked version to VERSION, logs with Depura and shows progress in Abriendo. It then runs its
' own DDL or DML through Sql and finally stores the new version in both MiVersion and VERSION.
' Each sub computes its target from the shared MiVersion rather than from its own name, so the
' subs must run in ascending order, one call per step. Statements for SQL Server only sit under
' SqlServer checks, while portable ones go through Arregla_Sql.
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports System.Web.HttpUtility
Imports Gma.QrCodeNet.Encoding.Windows.Forms
Imports System.ServiceProcess
Imports System.Data.SqlClient

Partial Public Class FR_INICIO
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Recreates the scalar function FN_VIMPCOB on SQL Server; other engines only get the version
    ''' bump.
    ''' </summary>
    Sub Version_641_642()
        Dim OldV As String
        ' Mid takes characters 3 to 5 as the step number and the first two are kept as a prefix:
        ' for example "AB641" gives 641 + 1 = 642 and the new value "AB642". A non-numeric middle
        ' makes Val return 0, giving "AB001".
        Dim NNV As Integer = Val(Mid(MiVersion, 3, 3)) + 1
        OldV = Mid(MiVersion, 1, 2) & Format(NNV, "000")
        ' The X prefix stays in VERSION while the step's statements run, and the plain value is
        ' written only at the end, so an interrupted step leaves the marked value behind.
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & OldV & " " & Datos_Catalogo_Usuario(), False)
        Me.Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & OldV & ". Espere..."
        Windows.Forms.Cursor.Current = Cursors.WaitCursor : Application.DoEvents()
        ' When Iniciando7 is true, a failing statement does not stop the sub, so the final version
        ' write still happens. Otherwise an exception leaves the X-marked version in place.
        If Iniciando7 Then On Error Resume Next
        If SqlServer Then
            Dim NombreO As String = "FN_VIMPCOB"
            ' Dropping first lets the following CREATE succeed when the function already exists;
            ' TYPE 'FN' limits the match to scalar functions.
            Sql("IF EXISTS (SELECT NAME FROM SYSOBJECTS WHERE NAME = '" & NombreO & "' AND TYPE = 'FN') DROP FUNCTION " & NombreO, "", False, True)
            ' The outer ISNULL makes the function return 0 when no COB row matches the four keys,
            ' and the inner one counts NULL VIMPCOB values as 0. WITH ENCRYPTION hides the
            ' definition in the server catalog.
            Sql("CREATE FUNCTION " & NombreO & " (@DOC CHAR(3), @TIP CHAR(1), @CDC INT, @NRC INT) RETURNS DECIMAL(16,5) WITH ENCRYPTION " &
                    "AS BEGIN " &
                    "    DECLARE @RESULT DECIMAL(16,5) " &
                    "   SELECT @RESULT = ISNULL(SUM(ISNULL(VIMPCOB,0)),0) FROM COB WHERE DOCCOB = @DOC AND TIPCOB = @TIP AND CDCCOB = @CDC AND NRCCOB = @NRC " &
                    "   RETURN @RESULT END ", "", False, True)
        End If
        ' MiVersion must change before the next step runs, because that step derives its own
        ' target from this value.
        MiVersion = OldV
        Sql("UPDATE VERSION SET VER = '" & OldV & "'", "", False, True)
        Me.Abriendo.Text = "Nueva versión " & OldV & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Builds the view VI_DIAS_SIN_PAGO on SQL Server and adds the FFINOPECC date column to OPECC
    ''' on every engine.
    ''' </summary>
    Sub Version_640_641()
        Dim OldV As String
        Dim NNV As Integer = Val(Mid(MiVersion, 3, 3)) + 1
        OldV = Mid(MiVersion, 1, 2) & Format(NNV, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & OldV & " " & Datos_Catalogo_Usuario(), False)
        Me.Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & OldV & ". Espere..."
        Windows.Forms.Cursor.Current = Cursors.WaitCursor : Application.DoEvents()
        If Iniciando7 Then On Error Resume Next
        If SqlServer Then
            Dim NombreO As String = "VI_DIAS_SIN_PAGO"
            ' TYPE 'V' restricts the drop to a view of that name.
            Sql("IF EXISTS (SELECT NAME FROM SYSOBJECTS WHERE NAME = '" & NombreO & "' AND TYPE = 'V') DROP VIEW " & NombreO, "", False, True)
            ' The view counts, per client, the distinct dates found in CAC and CAR, skipping rows
            ' whose status is 'X'. A date present in both tables appears twice after UNION ALL but
            ' COUNT(DISTINCT) counts it once. The second SELECT's alias CAR is ignored, because
            ' union column names come from the first SELECT.
            Sql("CREATE VIEW " & NombreO & " AS SELECT COUNT(DISTINCT FEC) AS DIAS, CLI AS CODCLI FROM " &
                "(SELECT DISTINCT FECCAC AS FEC, CLICAC AS CLI FROM CAC WHERE ESTCAC <> 'X' UNION ALL SELECT DISTINCT FECCAR AS FEC, CLICAR AS CAR FROM CAR WHERE ESTCAR <> 'X') X " &
                "GROUP BY CLI", "", False, True)
        End If
        ' Unlike the view, this column is added whatever the engine.
        Sql(Arregla_Sql("ALTER TABLE OPECC ADD FFINOPECC DATE"), "", False, True)
        MiVersion = OldV
        Sql("UPDATE VERSION SET VER = '" & OldV & "'", "", False, True)
        Me.Abriendo.Text = "Nueva versión " & OldV & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Adds the integer column PROFACPRO to PRO.
    ''' </summary>
    Sub Version_639_640()
        Dim OldV As String
        Dim NNV As Integer = Val(Mid(MiVersion, 3, 3)) + 1
        OldV = Mid(MiVersion, 1, 2) & Format(NNV, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & OldV & " " & Datos_Catalogo_Usuario(), False)
        Me.Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & OldV & ". Espere..."
        Windows.Forms.Cursor.Current = Cursors.WaitCursor : Application.DoEvents()
        If Iniciando7 Then On Error Resume Next
        Sql(Arregla_Sql("ALTER TABLE PRO ADD PROFACPRO INT"), "", False, True)
        MiVersion = OldV
        Sql("UPDATE VERSION SET VER = '" & OldV & "'", "", False, True)
        Me.Abriendo.Text = "Nueva versión " & OldV & " actualizada"
        Application.DoEvents()
    End Sub

    Sub Version_638_639()
        Dim OldV As String
        Dim NNV As Integer = Val(Mid(MiVersion, 3, 3)) + 1
        OldV = Mid(MiVersion, 1, 2) & Format(NNV, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & OldV & " " & Datos_Catalogo_Usuario(), False)
        Me.Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & OldV & ". Espere..."
        Windows.Forms.Cursor.Current = Cursors.WaitCursor : Application.DoEvents()
        If Iniciando7 Then On Error Resume Next
        ' Changes JUSDASBOR to VARCHAR(30); the statement is sent as written, without Arregla_Sql.
        Sql("ALTER TABLE DASBOR ALTER COLUMN JUSDASBOR VARCHAR(30)", "", False, True)
        MiVersion = OldV
        Sql("UPDATE VERSION SET VER = '" & OldV & "'", "", False, True)
        Me.Abriendo.Text = "Nueva versión " & OldV & " actualizada"
        Application.DoEvents()
    End Sub

    Sub Version_637_638()
        Dim OldV As String
        Dim NNV As Integer = Val(Mid(MiVersion, 3, 3)) + 1
        OldV = Mid(MiVersion, 1, 2) & Format(NNV, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & OldV & " " & Datos_Catalogo_Usuario(), False)
        Me.Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & OldV & ". Espere..."
        Windows.Forms.Cursor.Current = Cursors.WaitCursor : Application.DoEvents()
        If Iniciando7 Then On Error Resume Next
        ' On SQL Server the column is NOT NULL with DEFAULT 0, so existing rows receive 0.
        ' Elsewhere it is added nullable. DECIMAL without precision takes the engine default,
        ' which on SQL Server is DECIMAL(18,0).
        If SqlServer Then
            Sql(Arregla_Sql("ALTER TABLE DCOR ADD IMPDCOR DECIMAL NOT NULL DEFAULT 0"), "", False, True)
        Else
            Sql(Arregla_Sql("ALTER TABLE DCOR ADD IMPDCOR DECIMAL"), "", False, True)
        End If
        MiVersion = OldV
        Sql("UPDATE VERSION SET VER = '" & OldV & "'", "", False, True)
        Me.Abriendo.Text = "Nueva versión " & OldV & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Makes six text columns of DHO and DMO non-nullable on SQL Server, adds client columns to CLI
    ''' and WEBN, and seeds seven TIPOCLI parameters.
    ''' </summary>
    Sub Version_636_637()
        Dim OldV As String
        Dim NNV As Integer = Val(Mid(MiVersion, 3, 3)) + 1
        OldV = Mid(MiVersion, 1, 2) & Format(NNV, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & OldV & " " & Datos_Catalogo_Usuario(), False)
        Me.Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & OldV & ". Espere..."
        Windows.Forms.Cursor.Current = Cursors.WaitCursor : Application.DoEvents()
        If Iniciando7 Then On Error Resume Next
        ' Each column follows a fixed order: fill NULLs with '', bind the DEF_BLANCO default, then
        ' alter to NOT NULL. The ALTER would fail if any NULL remained, so the UPDATE must come
        ' first.
        If SqlServer Then
            Sql("UPDATE DHO SET CCODHO = '' WHERE CCODHO IS NULL", "", False, True)
            Sql("exec SP_BINDEFAULT DEF_BLANCO,'DHO.CCODHO'", "", False, True)
            Sql("ALTER TABLE DHO ALTER COLUMN CCODHO CHAR(8) NOT NULL", "", False, True)
            Sql("UPDATE DHO SET FASDHO = '' WHERE FASDHO IS NULL", "", False, True)
            Sql("exec SP_BINDEFAULT DEF_BLANCO,'DHO.FASDHO'", "", False, True)
            Sql("ALTER TABLE DHO ALTER COLUMN FASDHO CHAR(5) NOT NULL", "", False, True)
            Sql("UPDATE DMO SET CCOORIDMO = '' WHERE CCOORIDMO IS NULL", "", False, True)
            Sql("exec SP_BINDEFAULT DEF_BLANCO,'DMO.CCOORIDMO'", "", False, True)
            Sql("ALTER TABLE DMO ALTER COLUMN CCOORIDMO CHAR(8) NOT NULL", "", False, True)
            Sql("UPDATE DMO SET FASORIDMO = '' WHERE FASORIDMO IS NULL", "", False, True)
            Sql("exec SP_BINDEFAULT DEF_BLANCO,'DMO.FASORIDMO'", "", False, True)
            Sql("ALTER TABLE DMO ALTER COLUMN FASORIDMO CHAR(5) NOT NULL", "", False, True)
            Sql("UPDATE DMO SET CCODESDMO = '' WHERE CCODESDMO IS NULL", "", False, True)
            Sql("exec SP_BINDEFAULT DEF_BLANCO,'DMO.CCODESDMO'", "", False, True)
            Sql("ALTER TABLE DMO ALTER COLUMN CCODESDMO CHAR(8) NOT NULL", "", False, True)
            Sql("UPDATE DMO SET FASDESDMO = '' WHERE FASDESDMO IS NULL", "", False, True)
            Sql("exec SP_BINDEFAULT DEF_BLANCO,'DMO.FASDESDMO'", "", False, True)
            Sql("ALTER TABLE DMO ALTER COLUMN FASDESDMO CHAR(5) NOT NULL", "", False, True)
        End If
        Sql(Arregla_Sql("ALTER TABLE CLI ADD DPERCLI INT"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE CLI ADD DINICLI DATE"), "", False, True)
        ' Only clients with a non-empty REPCLI get DPERCLI = 7, and ISNULL treats a NULL REPCLI as
        ' empty. Other clients keep NULL, and on other engines every client does.
        If SqlServer Then Sql("UPDATE CLI SET DPERCLI = 7 WHERE ISNULL(REPCLI,'') <> ''", "", False, True)
        Sql(Arregla_Sql("ALTER TABLE CLI ADD NDI2CLI INT"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE CLI ADD NMI2CLI INT"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE CLI ADD NDF2CLI INT"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE CLI ADD NMF2CLI INT"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE CLI ADD MAXDIACLI INT"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE CLI ADD MAXDISCLI INT"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE WEBN ADD TIPWEBN CHAR(1)"), "", False, True)
        ' The parameters are stored for user XTODOS, and their thresholds (ratios such as 0.2,
        ' amounts such as 1500) are kept as text in VALPAR.
        Sql("INSERT INTO PAR ( USUPAR,CODPAR, NOMPAR, VALPAR ) VALUES ( 'XTODOS','TIPOCLI01','RATIO DE IMPAGADOS PENDIENTES DE COBRO POR VENTAS ULTIMOS 12 MESES','0.2')", "", False, True)
        Sql("INSERT INTO PAR ( USUPAR,CODPAR, NOMPAR, VALPAR ) VALUES ( 'XTODOS','TIPOCLI02','RATIO DE IMPAGADOS TOTALES POR VENTAS TOTALES','0.2')", "", False, True)
        Sql("INSERT INTO PAR ( USUPAR,CODPAR, NOMPAR, VALPAR ) VALUES ( 'XTODOS','TIPOCLI03','DEVOLUCIONES PENDIENTES DE COBRO','1500')", "", False, True)
        Sql("INSERT INTO PAR ( USUPAR,CODPAR, NOMPAR, VALPAR ) VALUES ( 'XTODOS','TIPOCLI04','IMPORTE PTE COBRO DE VENTAS DE ENTRE 30 Y 60 DIAS COMPARADO CON VENTA MEDIA DE X DIAS','15')", "", False, True)
        Sql("INSERT INTO PAR ( USUPAR,CODPAR, NOMPAR, VALPAR ) VALUES ( 'XTODOS','TIPOCLI05','IMPORTE PTE COBRO 1 DE VENTAS DE ENTRE 30 Y 60 DIAS COMPARADO CON VENTA MEDIA DE X DIAS','15')", "", False, True)
        Sql("INSERT INTO PAR ( USUPAR,CODPAR, NOMPAR, VALPAR ) VALUES ( 'XTODOS','TIPOCLI06','IMPORTE PTE COBRO DE VENTAS DE MAS DE 60 DIAS','0')", "", False, True)
        Sql("INSERT INTO PAR ( USUPAR,CODPAR, NOMPAR, VALPAR ) VALUES ( 'XTODOS','TIPOCLI07','IMPORTE PTE COBRO DE VENTAS 1 DE MAS DE 60 DIAS','0')", "", False, True)
        MiVersion = OldV
        Sql("UPDATE VERSION SET VER = '" & OldV & "'", "", False, True)
        Me.Abriendo.Text = "Nueva versión " & OldV & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Creates the tables MAQMES and OPEMES, each unique on year, month and code.
    ''' </summary>
    Sub Version_635_636()
        Dim OldV As String
        Dim NNV As Integer = Val(Mid(MiVersion, 3, 3)) + 1
        OldV = Mid(MiVersion, 1, 2) & Format(NNV, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & OldV & " " & Datos_Catalogo_Usuario(), False)
        Me.Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & OldV & ". Espere..."
        Windows.Forms.Cursor.Current = Cursors.WaitCursor : Application.DoEvents()
        If Iniciando7 Then On Error Resume Next
        Dim SentO As String = "CREATE TABLE MAQMES(AÑOMAQMES INT NOT NULL,MESMAQMES INT NOT NULL,CODMAQMES INT NOT NULL,AMOMAQMES DECIMAL NOT NULL,HORMAQMES DECIMAL NOT NULL,COSAMAQMES DECIMAL NOT NULL,COSBMAQMES DECIMAL NOT NULL)"
        If Not SqlServer Then SentO = Replace(SentO, "DEFAULT (0)", "")
        Sql(Arregla_Sql(SentO), "", False, True)
        If SqlServer Then
            ' SQL Server gets a clustered composite primary key. The other engine gets a unique
            ' index on the same three columns, which enforces the same uniqueness.
            Sql("ALTER TABLE [MAQMES] WITH NOCHECK ADD CONSTRAINT [I_MAQMES] PRIMARY KEY CLUSTERED ([AÑOMAQMES],[MESMAQMES],[CODMAQMES]) ON [PRIMARY]", "", False, True)
        Else
            Sql("CREATE UNIQUE INDEX [I_MAQMES] ON [MAQMES]([AÑOMAQMES],[MESMAQMES],[CODMAQMES])", "", False, True)
        End If
        SentO = "CREATE TABLE OPEMES(AÑOOPEMES INT NOT NULL,MESOPEMES INT NOT NULL,CODOPEMES INT NOT NULL,HOROPEMES DECIMAL NOT NULL,COSGOPEMES DECIMAL NOT NULL)"
        If Not SqlServer Then SentO = Replace(SentO, "DEFAULT (0)", "")
        Sql(Arregla_Sql(SentO), "", False, True)
        If SqlServer Then
            Sql("ALTER TABLE [OPEMES] WITH NOCHECK ADD CONSTRAINT [I_OPEMES] PRIMARY KEY CLUSTERED ([AÑOOPEMES],[MESOPEMES],[CODOPEMES]) ON [PRIMARY]", "", False, True)
        Else
            Sql("CREATE UNIQUE INDEX [I_OPEMES] ON [OPEMES]([AÑOOPEMES],[MESOPEMES],[CODOPEMES])", "", False, True)
        End If
        MiVersion = OldV
        Sql("UPDATE VERSION SET VER = '" & OldV & "'", "", False, True)
        Me.Abriendo.Text = "Nueva versión " & OldV & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' On SQL Server, drops a constraint on DCO whose name contains ESTDCO, looking the name up in
    ''' SYSOBJECTS rather than using a fixed one.
    ''' </summary>
    Sub Version_634_635()
        Dim OldV As String
        Dim NNV As Integer = Val(Mid(MiVersion, 3, 3)) + 1
        OldV = Mid(MiVersion, 1, 2) & Format(NNV, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & OldV & " " & Datos_Catalogo_Usuario(), False)
        Me.Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & OldV & ". Espere..."
        Windows.Forms.Cursor.Current = Cursors.WaitCursor : Application.DoEvents()
        If Iniciando7 Then On Error Resume Next
        If SqlServer Then
            If SqlServer Then
                ' This local string named Sql hides the Sql method inside the block, which is why
                ' the drop below calls Datos.Sql explicitly.
                Dim Sql As String = "SELECT NAME FROM SYSOBJECTS WHERE PARENT_OBJ = OBJECT_ID('DCO') AND NAME LIKE '%ESTDCO%'"
                Dim Ds As DataSet
                Ds = Datos.Sel(Sql, "", "", False, False, "", "", False)
                ' With no matching constraint nothing is dropped; with several, only the first
                ' returned row is dropped.
                If Ds.Tables(0).Rows.Count > 0 Then
                    Datos.Sql("ALTER TABLE DCO DROP CONSTRAINT " & Ds.Tables(0).Rows(0)(0), "", False, True)
                End If
            End If
        End If
        MiVersion = OldV
        Sql("UPDATE VERSION SET VER = '" & OldV & "'", "", False, True)
        Me.Abriendo.Text = "Nueva versión " & OldV & " actualizada"
        Application.DoEvents()
    End Sub

End Class
