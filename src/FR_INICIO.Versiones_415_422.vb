' Applies a chain of single-step database schema upgrades, and each public method moves the stored
' version number forward by one. Every method follows the same sequence. It derives the next
' version from the shared MiVersion, marks the VERSION table with an "X" prefix, logs and shows
' progress, and runs its DDL or data changes. It then stores the new version in both MiVersion and
' the VERSION table. Each step reads MiVersion at entry and writes it at exit, so running them one
' after another advances the number each time. Statements inside SqlServer branches use SQL
' Server-specific syntax, while most of the others pass through Arregla_Sql first.
Imports System.Net.Mail
Imports System.Security.Cryptography
Imports CrystalDecisions.CrystalReports.Engine

Partial Public Class FR_INICIO
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Creates the CDPTC header table and the DDPTC line table, each with a unique key over its NOT
    ''' NULL columns.
    ''' </summary>
    Public Sub Version_421_422()
        Dim Ver_nueva As String
        Dim i As Integer
        ' Characters 3 to 5 of MiVersion are read as a number and incremented, and the first two
        ' characters are kept as a prefix; for example "AB421" gives 421 + 1 = 422 and a new
        ' version "AB422". A non-numeric middle makes Val return 0, giving "001", and 999 becomes
        ' "1000", which lengthens the string.
        i = Val(Mid(MiVersion, 3, 3)) + 1
        Ver_nueva = Mid(MiVersion, 1, 2) & Format(i, "000")
        ' The old version is written back with an "X" prefix before any change is made, so the
        ' stored value stays marked until the final UPDATE replaces it; a run that stops midway
        ' leaves the marker in place.
        sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & Ver_nueva & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Ver_nueva & ". Espere..."
        ' The wait cursor and DoEvents let the Abriendo label repaint before the long-running
        ' statements start.
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        ' When Iniciando7 is set, any error from here on is skipped and execution continues with
        ' the next statement, so a failing CREATE or ALTER (for example on an object that already
        ' exists) does not stop the version from being advanced; otherwise a raised error leaves
        ' the procedure before the new version is stored.
        If Iniciando7 Then On Error Resume Next
        ' The CREATE text goes through Arregla_Sql before execution; the four NOT NULL columns
        ' (DOC, TIP, SER, NUM) are the ones later used as the key.
        sql(Arregla_Sql("CREATE TABLE CDPTC( " _
            & "	DOCCDPTC CHAR(3) NOT NULL," _
            & "	TIPCDPTC CHAR(1) NOT NULL," _
            & "	SERCDPTC CHAR(3) NOT NULL," _
            & "	NUMCDPTC INTEGER NOT NULL," _
            & "	ESTCDPTC CHAR(1) NULL," _
            & "	FECCDPTC DATE NULL," _
            & "	FEECDPTC DATE NULL," _
            & "	FEVCDPTC DATE NULL," _
            & "	SRECDPTC CHAR(20) NULL," _
            & "	NRECDPTC CHAR(20) NULL," _
            & "	FPACDPTC INTEGER NULL," _
            & "	AGECDPTC INTEGER NULL," _
            & "	COMCDPTC DECIMAL NULL," _
            & "	DCOCDPTC DECIMAL NULL," _
            & "	DPPCDPTC DECIMAL NULL," _
            & "	DESCDPTC DECIMAL NULL," _
            & "	NBUCDPTC INTEGER NULL," _
            & "	EMPCDPTC CHAR(3) NULL," _
            & "	ENVCDPTC CHAR(2) NULL," _
            & "	FMECDPTC CHAR(35) NULL," _
            & "	TXTCDPTC CHAR(60) NULL," _
            & "	PROCDPTC INTEGER NULL," _
            & "	DIECDPTC INTEGER NULL," _
            & "	BA1CDPTC DECIMAL NULL," _
            & "	BA2CDPTC DECIMAL NULL," _
            & "	BA3CDPTC DECIMAL NULL," _
            & "	BA4CDPTC DECIMAL NULL," _
            & "	BRUCDPTC DECIMAL NULL," _
            & "	IDCCDPTC DECIMAL NULL," _
            & "	IDPCDPTC DECIMAL NULL," _
            & "	IDECDPTC DECIMAL NULL," _
            & "	BAICDPTC DECIMAL NULL," _
            & "	IIVCDPTC DECIMAL NULL," _
            & "	IRECDPTC DECIMAL NULL," _
            & "	TOTCDPTC DECIMAL NULL," _
            & "	VD0CDPTC CHAR(3) NULL," _
            & "	VD1CDPTC CHAR(1) NULL," _
            & "	VD2CDPTC CHAR(3) NULL," _
            & "	VD3CDPTC INTEGER NULL," _
            & "	VA0CDPTC CHAR(3) NULL," _
            & "	VA1CDPTC CHAR(1) NULL," _
            & "	VA2CDPTC CHAR(3) NULL," _
            & "	VA3CDPTC INTEGER NULL," _
            & "	IVACDPTC CHAR(1) NULL," _
            & "	REQCDPTC CHAR(1) NULL," _
            & "	IV1CDPTC DECIMAL NULL," _
            & "	RQ1CDPTC DECIMAL NULL," _
            & "	IV2CDPTC DECIMAL NULL," _
            & "	RQ2CDPTC DECIMAL NULL," _
            & "	IV3CDPTC DECIMAL NULL," _
            & "	RQ3CDPTC DECIMAL NULL," _
            & "	PABCDPTC DECIMAL NULL," _
            & "	AVICDPTC ntext NULL," _
            & "	FELCDPTC DATE NULL," _
            & "	PORCDPTC CHAR(1) NULL," _
            & "	FEFCDPTC DATE NULL," _
            & "	SUMAPCDPTC CHAR(1) NULL," _
            & "	IMPOPCDPTC DECIMAL NULL) "), "", False, True)
        ' SQL Server gets a clustered primary key added WITH NOCHECK, and other engines get a
        ' unique index with the same name; either way a second row with the same NUM, SER, DOC and
        ' TIP values is rejected.
        If SqlServer Then
            sql("ALTER TABLE CDPTC WITH NOCHECK ADD CONSTRAINT [I_CDPTC] PRIMARY KEY CLUSTERED (NUMCDPTC,SERCDPTC,DOCCDPTC,TIPCDPTC) ON [PRIMARY]", "", False, True)
        Else
            sql("CREATE UNIQUE INDEX I_CDPTC ON CDPTC(NUMCDPTC,SERCDPTC,DOCCDPTC,TIPCDPTC)", "", False, True)
        End If

        ' DDPTC repeats the four key columns of CDPTC and adds LINDDPTC, so one header key can own
        ' many numbered lines.
        sql(Arregla_Sql("CREATE TABLE DDPTC(" _
            & "	DOCDDPTC CHAR(3) NOT NULL," _
            & "	TIPDDPTC CHAR(1) NOT NULL," _
            & "	SERDDPTC CHAR(3) NOT NULL," _
            & "	NUMDDPTC INTEGER NOT NULL," _
            & "	LINDDPTC INTEGER NOT NULL," _
            & "	MODDDPTC CHAR(15) NULL," _
            & "	COLDDPTC CHAR(4) NULL," _
            & "	ALMDDPTC INTEGER NULL," _
            & "	C01DDPTC INTEGER NULL," _
            & "	C02DDPTC INTEGER NULL," _
            & "	C03DDPTC INTEGER NULL," _
            & "	C04DDPTC INTEGER NULL," _
            & "	C05DDPTC INTEGER NULL," _
            & "	C06DDPTC INTEGER NULL," _
            & "	C07DDPTC INTEGER NULL," _
            & "	C08DDPTC INTEGER NULL," _
            & "	C09DDPTC INTEGER NULL," _
            & "	C10DDPTC INTEGER NULL," _
            & "	C11DDPTC INTEGER NULL," _
            & "	C12DDPTC INTEGER NULL," _
            & "	C13DDPTC INTEGER NULL," _
            & "	C14DDPTC INTEGER NULL," _
            & "	C15DDPTC INTEGER NULL," _
            & "	C16DDPTC INTEGER NULL," _
            & "	C17DDPTC INTEGER NULL," _
            & "	C18DDPTC INTEGER NULL," _
            & "	C19DDPTC INTEGER NULL," _
            & "	C20DDPTC INTEGER NULL," _
            & "	PREDDPTC DECIMAL NULL," _
            & "	DT1DDPTC DECIMAL NULL," _
            & "	S01DDPTC INTEGER NULL," _
            & "	S02DDPTC INTEGER NULL," _
            & "	S03DDPTC INTEGER NULL," _
            & "	S04DDPTC INTEGER NULL," _
            & "	S05DDPTC INTEGER NULL," _
            & "	S06DDPTC INTEGER NULL," _
            & "	S07DDPTC INTEGER NULL," _
            & "	S08DDPTC INTEGER NULL," _
            & "	S09DDPTC INTEGER NULL," _
            & "	S10DDPTC INTEGER NULL," _
            & "	S11DDPTC INTEGER NULL," _
            & "	S12DDPTC INTEGER NULL," _
            & "	S13DDPTC INTEGER NULL," _
            & "	S14DDPTC INTEGER NULL," _
            & "	S15DDPTC INTEGER NULL," _
            & "	S16DDPTC INTEGER NULL," _
            & "	S17DDPTC INTEGER NULL," _
            & "	S18DDPTC INTEGER NULL," _
            & "	S19DDPTC INTEGER NULL," _
            & "	S20DDPTC INTEGER NULL," _
            & "	TOTDDPTC DECIMAL NULL," _
            & "	VDLDDPTC CHAR(25) NULL," _
            & "	SERODDPTC CHAR(3) NULL," _
            & "	NUMODDPTC INTEGER NULL," _
            & "	LINODDPTC INTEGER NULL," _
            & "	DESDDPTC CHAR(65) NULL," _
            & "	CANDDPTC INTEGER NULL," _
            & "	A01DDPTC INTEGER NULL," _
            & "	A02DDPTC INTEGER NULL," _
            & "	A03DDPTC INTEGER NULL," _
            & "	A04DDPTC INTEGER NULL," _
            & "	A05DDPTC INTEGER NULL," _
            & "	A06DDPTC INTEGER NULL," _
            & "	A07DDPTC INTEGER NULL," _
            & "	A08DDPTC INTEGER NULL," _
            & "	A09DDPTC INTEGER NULL," _
            & "	A10DDPTC INTEGER NULL," _
            & "	A11DDPTC INTEGER NULL," _
            & "	A12DDPTC INTEGER NULL," _
            & "	A13DDPTC INTEGER NULL," _
            & "	A14DDPTC INTEGER NULL," _
            & "	A15DDPTC INTEGER NULL," _
            & "	A16DDPTC INTEGER NULL," _
            & "	A17DDPTC INTEGER NULL," _
            & "	A18DDPTC INTEGER NULL," _
            & "	A19DDPTC INTEGER NULL," _
            & "	A20DDPTC INTEGER NULL)"), "", False, True)
        ' The key here leads with LINDDPTC, followed by the header columns in the same order used
        ' for CDPTC, so uniqueness holds per line within one header.
        If SqlServer Then
            sql("ALTER TABLE DDPTC WITH NOCHECK ADD CONSTRAINT [I_DDPTC] PRIMARY KEY CLUSTERED (LINDDPTC,NUMDDPTC,SERDDPTC,DOCDDPTC,TIPDDPTC) ON [PRIMARY]", "", False, True)
        Else
            sql("CREATE UNIQUE INDEX I_DDPTC ON DDPTC(LINDDPTC,NUMDDPTC,SERDDPTC,DOCDDPTC,TIPDDPTC)", "", False, True)
        End If

        ' MiVersion is updated before the VERSION row so that a following upgrade step computes
        ' its own next number from this result.
        MiVersion = Ver_nueva
        ' Overwrites the "X" marker with the new version, closing the step.
        sql("UPDATE VERSION SET VER = '" & Ver_nueva & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & Ver_nueva & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' On SQL Server, recreates three scalar functions that return totals summed through
    ''' DBO.FN_FAL; other engines only get the version bump.
    ''' </summary>
    Public Sub Version_420_421()
        Dim Ver_nueva As String
        Dim i As Integer
        i = Val(Mid(MiVersion, 3, 3)) + 1
        Ver_nueva = Mid(MiVersion, 1, 2) & Format(i, "000")
        sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & Ver_nueva & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Ver_nueva & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next
        If SqlServer Then
            Dim NOMITABLA As String = "FN_PTECIF_CAR"
            ' Looks in SYSOBJECTS for a scalar function (type 'FN') of this name and drops it
            ' first, so the CREATE that follows does not fail when the step runs again.
            sql("IF EXISTS (SELECT NAME FROM SYSOBJECTS WHERE NAME = '" & NOMITABLA & "' AND TYPE = 'FN') DROP FUNCTION " & NOMITABLA, "", False, True)
            ' Sums DBO.FN_FAL over four columns of every CAR row whose CLI record has the given
            ' CIF and whose ESTCAR sorts before 'X'; ISNULL turns the empty-set NULL into 0, so a
            ' CIF with no matching rows returns 0.
            sql("CREATE FUNCTION " & NOMITABLA _
                & "(@CIF VARCHAR(20)) RETURNS DECIMAL(16,4) AS " _
                & "BEGIN " _
                & "DECLARE @TOT DECIMAL(16,4) " _
                & "SELECT @TOT = ISNULL(SUM(DBO.FN_FAL(CAR.IMPCAR,CAR.PAGCAR,CAR.SGACAR,CAR.GASCAR)),0) FROM CAR INNER JOIN CLI ON CAR.CLICAR = CLI.CODCLI  " _
                & "  WHERE CIFCLI = @CIF AND ESTCAR < 'X' " _
                & "RETURN @TOT " _
                & "END ", "", False, True)
            ' Computes the same kind of total on CPR, filtered directly by the code in PROCPR, so
            ' no join is needed.
            NOMITABLA = "FN_PTE_CPR"
            sql("IF EXISTS (SELECT NAME FROM SYSOBJECTS WHERE NAME = '" & NOMITABLA & "' AND TYPE = 'FN') DROP FUNCTION " & NOMITABLA, "", False, True)
            sql("CREATE FUNCTION " & NOMITABLA _
                & "(@PRO INT) RETURNS DECIMAL(16,4) AS " _
                & "BEGIN " _
                & "DECLARE @TOT DECIMAL(16,4) " _
                & "SELECT @TOT = ISNULL(SUM(DBO.FN_FAL(CPR.IMPCPR,CPR.PAGCPR,CPR.SGACPR,CPR.GASCPR)),0) FROM CPR   " _
                & "  WHERE PROCPR = @PRO AND ESTCPR < 'X' " _
                & "RETURN @TOT " _
                & "END ", "", False, True)
            ' Computes a CPR total keyed by CIF, reached through a join from PROCPR to PRO.CODPRO.
            NOMITABLA = "FN_PTECIF_CPR"
            sql("IF EXISTS (SELECT NAME FROM SYSOBJECTS WHERE NAME = '" & NOMITABLA & "' AND TYPE = 'FN') DROP FUNCTION " & NOMITABLA, "", False, True)
            sql("CREATE FUNCTION " & NOMITABLA _
                & "(@CIF VARCHAR(20)) RETURNS DECIMAL(16,4) AS " _
                & "BEGIN " _
                & "DECLARE @TOT DECIMAL(16,4) " _
                & "SELECT @TOT = ISNULL(SUM(DBO.FN_FAL(CPR.IMPCPR,CPR.PAGCPR,CPR.SGACPR,CPR.GASCPR)),0) FROM CPR INNER JOIN PRO ON CPR.PROCPR = PRO.CODPRO  " _
                & "  WHERE CIFPRO = @CIF AND ESTCPR < 'X' " _
                & "RETURN @TOT " _
                & "END ", "", False, True)
        End If
        MiVersion = Ver_nueva
        sql("UPDATE VERSION SET VER = '" & Ver_nueva & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & Ver_nueva & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' On SQL Server, removes a group of columns from USU if they are still present.
    ''' </summary>
    Public Sub Version_419_420()
        Dim Ver_nueva As String
        Dim i As Integer
        i = Val(Mid(MiVersion, 3, 3)) + 1
        Ver_nueva = Mid(MiVersion, 1, 2) & Format(i, "000")
        sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & Ver_nueva & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Ver_nueva & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next
        If SqlServer Then
            ' All USU rows are loaded only to inspect the resulting column list; IndexOf returns
            ' -1 when IMPUSU is absent, which skips the drops on a database where they already
            ' ran.
            Dim ds As DataSet = Sel("SELECT * FROM USU", "", "", False, False, "", "", False)
            If ds.Tables(0).Columns.IndexOf("IMPUSU") <> -1 Then
                ' Only IMPUSU's presence is checked, and the other twenty DROP COLUMN statements
                ' assume their columns are present as well.
                sql("ALTER TABLE USU DROP COLUMN IMPUSU", "", False, True)
                sql("ALTER TABLE USU DROP COLUMN ELEUSU", "", False, True)
                sql("ALTER TABLE USU DROP COLUMN TICUSU", "", False, True)
                sql("ALTER TABLE USU DROP COLUMN RECUSU", "", False, True)
                sql("ALTER TABLE USU DROP COLUMN FPAUSU", "", False, True)
                sql("ALTER TABLE USU DROP COLUMN ARTUSU", "", False, True)
                sql("ALTER TABLE USU DROP COLUMN FAMUSU", "", False, True)
                sql("ALTER TABLE USU DROP COLUMN AGEUSU", "", False, True)
                sql("ALTER TABLE USU DROP COLUMN CLIUSU", "", False, True)
                sql("ALTER TABLE USU DROP COLUMN DIEUSU", "", False, True)
                sql("ALTER TABLE USU DROP COLUMN PROUSU", "", False, True)
                sql("ALTER TABLE USU DROP COLUMN DIPUSU", "", False, True)
                sql("ALTER TABLE USU DROP COLUMN DOCCLIUSU", "", False, True)
                sql("ALTER TABLE USU DROP COLUMN TIPCLIUSU", "", False, True)
                sql("ALTER TABLE USU DROP COLUMN NUMCLIUSU", "", False, True)
                sql("ALTER TABLE USU DROP COLUMN NRCCLIUSU", "", False, True)
                sql("ALTER TABLE USU DROP COLUMN DOCPROUSU", "", False, True)
                sql("ALTER TABLE USU DROP COLUMN TIPPROUSU", "", False, True)
                sql("ALTER TABLE USU DROP COLUMN NUMPROUSU", "", False, True)
                sql("ALTER TABLE USU DROP COLUMN NRCPROUSU", "", False, True)
                sql("ALTER TABLE USU DROP COLUMN CFGLISUSU", "", False, True)
            End If
        End If
        MiVersion = Ver_nueva
        sql("UPDATE VERSION SET VER = '" & Ver_nueva & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & Ver_nueva & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Adds EMACCO and PERCCO to CCO and, on SQL Server, renames matching rows in MAE and DAS.
    ''' </summary>
    Public Sub Version_418_419()
        Dim Ver_nueva As String
        Dim i As Integer
        i = Val(Mid(MiVersion, 3, 3)) + 1
        Ver_nueva = Mid(MiVersion, 1, 2) & Format(i, "000")
        sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & Ver_nueva & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Ver_nueva & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next
        ' These ADD statements carry no existence check, so on a repeated run they depend on the
        ' error handling chosen above.
        sql(Arregla_Sql("ALTER TABLE CCO ADD EMACCO VARCHAR(50)"), "", False, True)
        sql(Arregla_Sql("ALTER TABLE CCO ADD PERCCO VARCHAR(40)"), "", False, True)
        If SqlServer Then
            ' '769%1' matches codes that start with 769 and end in 1, such as '7690000001'. The
            ' NOT LIKE '%ING%' filter leaves names already containing ING untouched, so repeating
            ' the update changes nothing further. The same rule is applied to DAS through CUEDAS.
            sql("UPDATE MAE SET NOMMAE = 'INGRESOS FINANCIEROS' WHERE CLVMAE LIKE '769%1' AND NOMMAE NOT LIKE '%ING%'", "", False, True)
            sql("UPDATE DAS SET NOMDAS = 'INGRESOS FINANCIEROS' WHERE CUEDAS LIKE '769%1' AND NOMDAS NOT LIKE '%ING%'", "", False, True)
        End If
        MiVersion = Ver_nueva
        sql("UPDATE VERSION SET VER = '" & Ver_nueva & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & Ver_nueva & " actualizada"
        Application.DoEvents()
    End Sub
    ''' <summary>
    ''' Adds the integer column AGEHCLI to HCLI.
    ''' </summary>
    Public Sub Version_417_418()
        Dim Ver_nueva As String
        Dim i As Integer
        i = Val(Mid(MiVersion, 3, 3)) + 1
        Ver_nueva = Mid(MiVersion, 1, 2) & Format(i, "000")
        sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & Ver_nueva & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Ver_nueva & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next
        sql(Arregla_Sql("ALTER TABLE HCLI ADD AGEHCLI INT"), "", False, True)
        MiVersion = Ver_nueva
        sql("UPDATE VERSION SET VER = '" & Ver_nueva & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & Ver_nueva & " actualizada"
        Application.DoEvents()
    End Sub
    ''' <summary>
    ''' On SQL Server, changes CCODCO to CHAR(4) NOT NULL, which requires rebuilding the DCO primary
    ''' key around it.
    ''' </summary>
    Public Sub Version_416_417()
        Dim Ver_nueva As String
        Dim i As Integer
        i = Val(Mid(MiVersion, 3, 3)) + 1
        Ver_nueva = Mid(MiVersion, 1, 2) & Format(i, "000")
        sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & Ver_nueva & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Ver_nueva & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next
        If SqlServer Then
            ' The primary key is dropped first because SQL Server will not alter a column that
            ' belongs to an existing primary key constraint. The column must also be NOT NULL
            ' before it can be part of the recreated key.
            sql(Arregla_Sql("ALTER TABLE DCO DROP CONSTRAINT I_DCO"), "", False, True)
            sql(Arregla_Sql("ALTER TABLE DCO ALTER COLUMN CCODCO CHAR(4) NOT NULL"), "", False, True)
            ' Recreates I_DCO under the same name over CCODCO and LINDCO, so uniqueness is per
            ' line within each CCODCO value.
            sql(Arregla_Sql("ALTER TABLE [DCO] WITH NOCHECK ADD CONSTRAINT [I_DCO] PRIMARY KEY CLUSTERED ([CCODCO],[LINDCO]) ON [PRIMARY]"), "", False, True)
        End If
        MiVersion = Ver_nueva
        sql("UPDATE VERSION SET VER = '" & Ver_nueva & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & Ver_nueva & " actualizada"
        Application.DoEvents()
    End Sub
    ''' <summary>
    ''' Adds the DECIMAL column PGADCO to DCO on every engine, passing the statement through
    ''' Arregla_Sql.
    ''' </summary>
    Public Sub Version_415_416()
        Dim Ver_nueva As String
        Dim i As Integer
        i = Val(Mid(MiVersion, 3, 3)) + 1
        Ver_nueva = Mid(MiVersion, 1, 2) & Format(i, "000")
        sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & Ver_nueva & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Ver_nueva & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next
        sql(Arregla_Sql("ALTER TABLE DCO ADD PGADCO DECIMAL"), "", False, True)
        MiVersion = Ver_nueva
        sql("UPDATE VERSION SET VER = '" & Ver_nueva & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & Ver_nueva & " actualizada"
        Application.DoEvents()
    End Sub
End Class
