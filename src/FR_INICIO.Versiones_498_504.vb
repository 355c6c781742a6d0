' Each method raises the database schema by one version step. It marks the VERSION row with an 'X'
' prefix, logs the step and shows progress on the Abriendo label, then runs a batch of schema and
' data statements through Sql. Finally it stores the new version in both MiVersion and the VERSION
' table. All methods read and write the shared MiVersion and derive the next number from it, not
' from their names, so they only produce the right result when run in ascending order, each after
' the previous one has updated MiVersion. SqlServer picks engine-specific statements, and
' Iniciando7 decides whether a failing statement is skipped or ends the step.
Imports Meltavia.Comun
Imports System.Data.SqlClient
Imports CrystalDecisions.CrystalReports.Engine

Partial Public Class FR_INICIO
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Widens the cost-centre code (CODCCO and its references) to CHAR(5), adds CANDHO to DHO
    ''' filled from HORDHO, and rebuilds the CHO/DHO view, warning first when the data is large.
    ''' </summary>
    Public Sub Version_503_504()
        ' Characters 3-5 of MiVersion are the step number and characters 1-2 are kept as a prefix,
        ' e.g. "01503" gives Mv = 504 and NuevaMv = "01504". Non-numeric characters make Val
        ' return 0, giving "xx001".
        Dim Mv As Integer = Val(Mid(MiVersion, 3, 3)) + 1
        Dim NuevaMv As String
        NuevaMv = Mid(MiVersion, 1, 2) & Format(Mv, "000")
        ' Until the final UPDATE below overwrites it, VERSION holds an X-prefixed value that
        ' differs from any completed version string.
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & NuevaMv & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & NuevaMv & ". Espere..."
        ' The wait cursor and DoEvents let the label repaint before the long statements block the
        ' UI thread.
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        ' Only while Iniciando7 is true are statement errors skipped. Otherwise an error leaves
        ' the method with VERSION still X-prefixed and MiVersion unchanged.
        If Iniciando7 = True Then On Error Resume Next
        Dim opera1 As String
        ' H becomes True if any of the eight detail tables holds more than 10000 rows. Each later
        ' check is guarded by H = False, so counting stops at the first large table.
        Dim H As Boolean = False
        If SqlServer = True Then
            If H = False Then
                ' The first cell of the returned DataSet is the COUNT(*) value, compared to 10000
                ' through late binding on Object.
                If Sel("SELECT COUNT(*) FROM DRC", "", "", False, False, "", "", False).Tables(0).Rows(0).Item(0) > 10000 Then H = True
            End If
            If H = False Then
                If Sel("SELECT COUNT(*) FROM DPC", "", "", False, False, "", "", False).Tables(0).Rows(0).Item(0) > 10000 Then H = True
            End If
            If H = False Then
                If Sel("SELECT COUNT(*) FROM DAC", "", "", False, False, "", "", False).Tables(0).Rows(0).Item(0) > 10000 Then H = True
            End If
            If H = False Then
                If Sel("SELECT COUNT(*) FROM DFC", "", "", False, False, "", "", False).Tables(0).Rows(0).Item(0) > 10000 Then H = True
            End If
            If H = False Then
                If Sel("SELECT COUNT(*) FROM DRP", "", "", False, False, "", "", False).Tables(0).Rows(0).Item(0) > 10000 Then H = True
            End If
            If H = False Then
                If Sel("SELECT COUNT(*) FROM DPP", "", "", False, False, "", "", False).Tables(0).Rows(0).Item(0) > 10000 Then H = True
            End If
            If H = False Then
                If Sel("SELECT COUNT(*) FROM DAP", "", "", False, False, "", "", False).Tables(0).Rows(0).Item(0) > 10000 Then H = True
            End If
            If H = False Then
                If Sel("SELECT COUNT(*) FROM DFP", "", "", False, False, "", "", False).Tables(0).Rows(0).Item(0) > 10000 Then H = True
            End If
            ' The MsgBox is modal, so the upgrade waits here until the user dismisses the warning.
            ' It only appears on SQL Server.
            If H = True Then
                MsgBox(MiVersion & " ---> " & NuevaMv & " *** AVISO *** Esta actualización puede tardar algunos minutos" _
                       & vbCr & "Espere a que termine y no la interrumpa en ningún caso. Puede tardar bastante tiempo." _
                       & vbCr & vbCr _
                       & "                 *** Pulse intro para continuar ***")
            End If
        End If


        ' The index on CODCCO is dropped first because SQL Server won't alter a column an index
        ' depends on. It is recreated as unique after the column becomes CHAR(5) NOT NULL.
        Sql("ALTER TABLE CCO DROP CONSTRAINT I_CCO", "", False, True)
        Sql("ALTER TABLE CCO ALTER COLUMN CODCCO CHAR(5) NOT NULL", "", False, True)
        Sql("CREATE UNIQUE INDEX [I_CCO] ON [CCO]([CODCCO])", "", False, True)

        ' Same drop, alter and recreate sequence for DCO, whose unique key spans CCODCO plus
        ' LINDCO.
        Sql("ALTER TABLE DCO DROP CONSTRAINT I_DCO", "", False, True)
        Sql("ALTER TABLE DCO ALTER COLUMN CCODCO CHAR(5) NOT NULL", "", False, True)
        Sql("CREATE UNIQUE INDEX [I_DCO] ON [DCO]([CCODCO],[LINDCO])", "", False, True)

        ' The eight detail tables' cost-centre columns get the same CHAR(5) width as CCO.CODCCO.
        ' They stay nullable, unlike the two key columns above.
        Sql("ALTER TABLE DRC ALTER COLUMN CcoDrc CHAR(5)", "", False, True)
        Sql("ALTER TABLE DPC ALTER COLUMN CcoDpc CHAR(5)", "", False, True)
        Sql("ALTER TABLE DAC ALTER COLUMN CcoDac CHAR(5)", "", False, True)
        Sql("ALTER TABLE DFC ALTER COLUMN CcoDfc CHAR(5)", "", False, True)
        Sql("ALTER TABLE DRP ALTER COLUMN CcoDrp CHAR(5)", "", False, True)
        Sql("ALTER TABLE DPP ALTER COLUMN CcoDpp CHAR(5)", "", False, True)
        Sql("ALTER TABLE DAP ALTER COLUMN CcoDap CHAR(5)", "", False, True)
        Sql("ALTER TABLE DFP ALTER COLUMN CcoDfp CHAR(5)", "", False, True)

        Sql("ALTER TABLE DHO ALTER COLUMN CCODHO CHAR(5)", "", False, True)
        Sql("ALTER TABLE HOPE ALTER COLUMN CCOHOPE CHAR(5)", "", False, True)
        ' On SQL Server the DEFAULT 0 fills new rows. The other engine adds the column without a
        ' default and relies on the UPDATE below for existing rows.
        If SqlServer = True Then
            opera1 = "ALTER TABLE DHO ADD CANDHO DECIMAL DEFAULT 0"
            Sql(Arregla_Sql(opera1), "", False, True)
        Else
            opera1 = "ALTER TABLE DHO ADD CANDHO DECIMAL"
            Sql(Arregla_Sql(opera1), "", False, True)
        End If
        ' Must run after the ADD so the column exists. It seeds CANDHO from HORDHO for every
        ' existing row.
        Sql("UPDATE DHO SET CANDHO = HORDHO", "", False, True)
        If SqlServer = True Then
            Dim Vista As String = "VI_CHO_DHO"
            ' The view is dropped if present so CREATE VIEW doesn't fail on a rerun. It is rebuilt
            ' after CANDHO is added so SELECT * picks up the new column.
            Sql("IF EXISTS (SELECT NAME FROM SYSOBJECTS WHERE NAME = '" & Vista & "' AND TYPE = 'V') DROP VIEW " & Vista & " ", "", False, True)
            Sql("CREATE VIEW " & Vista & " AS SELECT * FROM CHO INNER JOIN DHO ON CHO.NUMCHO = DHO.CHODHO ", "", False, True)
        End If

        ' Called once all heavy ALTER and UPDATE statements of this step have finished.
        Reduce_Log_Mdf(False)
        ' MiVersion is advanced before VERSION is written, so the next method derives its number
        ' from this new value.
        MiVersion = NuevaMv
        Sql("UPDATE VERSION SET VER = '" & NuevaMv & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & NuevaMv & " actualizada"
        Application.DoEvents()
    End Sub
    ''' <summary>
    ''' Sets ITE.TEXITE to VARCHAR(150). It runs after Version_501_502, so the column ends at 150
    ''' after passing through 50.
    ''' </summary>
    Public Sub Version_502_503()
        Dim Mv As Integer = Val(Mid(MiVersion, 3, 3)) + 1
        Dim NuevaMv As String
        NuevaMv = Mid(MiVersion, 1, 2) & Format(Mv, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & NuevaMv & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & NuevaMv & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 = True Then On Error Resume Next
        ' Only one statement, so with errors skipped this step always ends by recording the new
        ' version.
        Sql("ALTER TABLE ITE ALTER COLUMN TEXITE VARCHAR(150)", "", False, True)
        MiVersion = NuevaMv
        Sql("UPDATE VERSION SET VER = '" & NuevaMv & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & NuevaMv & " actualizada"
        Application.DoEvents()
    End Sub
    ''' <summary>
    ''' Sets ITE.TEXITE to VARCHAR(50). Version_502_503 later changes the same column to
    ''' VARCHAR(150).
    ''' </summary>
    Public Sub Version_501_502()
        Dim Mv As Integer = Val(Mid(MiVersion, 3, 3)) + 1
        Dim NuevaMv As String
        NuevaMv = Mid(MiVersion, 1, 2) & Format(Mv, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & NuevaMv & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & NuevaMv & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 = True Then On Error Resume Next
        Sql("ALTER TABLE ITE ALTER COLUMN TEXITE VARCHAR(50)", "", False, True)
        MiVersion = NuevaMv
        Sql("UPDATE VERSION SET VER = '" & NuevaMv & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & NuevaMv & " actualizada"
        Application.DoEvents()
    End Sub
    ''' <summary>
    ''' Widens fourteen columns across fourteen tables to VARCHAR(8), one ALTER per table.
    ''' </summary>
    Public Sub Version_500_501()
        Dim Mv As Integer = Val(Mid(MiVersion, 3, 3)) + 1
        Dim NuevaMv As String
        NuevaMv = Mid(MiVersion, 1, 2) & Format(Mv, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & NuevaMv & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & NuevaMv & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 = True Then On Error Resume Next
        ' After each ALTER the label alternates between the progress text and "Por favor
        ' espere...", and DoEvents keeps the window responsive between statements that may each
        ' take a while.
        Sql("ALTER TABLE Cac ALTER COLUMN EmpCac VARCHAR(8)", "", False, True)
        Abriendo.Text = "Por favor espere..."
        Application.DoEvents()
        Sql("ALTER TABLE Cap ALTER COLUMN EmpCap VARCHAR(8)", "", False, True)
        Abriendo.Text = "Por favor espere..."
        Application.DoEvents()
        Sql("ALTER TABLE Cas ALTER COLUMN UsuCas VARCHAR(8)", "", False, True)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & NuevaMv & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        Sql("ALTER TABLE CEN ALTER COLUMN EMPCEN VARCHAR(8)", "", False, True)
        Abriendo.Text = "Por favor espere..."
        Application.DoEvents()
        Sql("ALTER TABLE Cfa ALTER COLUMN EmpCfa VARCHAR(8)", "", False, True)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & NuevaMv & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        Sql("ALTER TABLE Cfc ALTER COLUMN EmpCfc VARCHAR(8)", "", False, True)
        Abriendo.Text = "Por favor espere..."
        Application.DoEvents()
        Sql("ALTER TABLE Cfp ALTER COLUMN EmpCfp VARCHAR(8)", "", False, True)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & NuevaMv & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        Sql("ALTER TABLE Cpc ALTER COLUMN EmpCpc VARCHAR(8)", "", False, True)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & NuevaMv & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        Sql("ALTER TABLE Cpp ALTER COLUMN EmpCpp VARCHAR(8)", "", False, True)
        Abriendo.Text = "Por favor espere..."
        Application.DoEvents()
        Sql("ALTER TABLE Crc ALTER COLUMN EmpCrc VARCHAR(8)", "", False, True)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & NuevaMv & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        Sql("ALTER TABLE Crp ALTER COLUMN EmpCrp VARCHAR(8)", "", False, True)
        Abriendo.Text = "Por favor espere..."
        Application.DoEvents()
        Sql("ALTER TABLE CRR ALTER COLUMN EMPCRR VARCHAR(8)", "", False, True)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & NuevaMv & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        Sql("ALTER TABLE CDCTC ALTER COLUMN EMPCDCTC VARCHAR(8)", "", False, True)
        Abriendo.Text = "Por favor espere..."
        Application.DoEvents()
        Sql("ALTER TABLE CDPTC ALTER COLUMN EMPCDPTC VARCHAR(8)", "", False, True)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & NuevaMv & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        MiVersion = NuevaMv
        Sql("UPDATE VERSION SET VER = '" & NuevaMv & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & NuevaMv & " actualizada"
        Application.DoEvents()
    End Sub
    ''' <summary>
    ''' Adds NOMVMAE to MAE seeded from NOMMAE, and zeroes the RETEN2 columns of CRC, CPC, CAC and
    ''' CFC.
    ''' </summary>
    Public Sub Version_499_500()
        Dim Mv As Integer = Val(Mid(MiVersion, 3, 3)) + 1
        Dim NuevaMv As String
        NuevaMv = Mid(MiVersion, 1, 2) & Format(Mv, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & NuevaMv & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & NuevaMv & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 = True Then On Error Resume Next
        Dim opera As String
        ' The ADD goes through Arregla_Sql before execution, as do the other ADD statements in
        ' this class.
        opera = "ALTER TABLE MAE ADD NOMVMAE VARCHAR(50)"
        Sql(Arregla_Sql(opera), "", False, True)
        ' The branches differ for NULLs. On SQL Server, ISNULL(...,0) <> 0 touches only rows with
        ' a non-zero value and leaves NULLs as NULL. The other branch sets every row, NULLs
        ' included, to 0.
        If SqlServer = True Then
            ' Only rows whose NOMVMAE is NULL or empty are filled, so values already present
            ' survive a rerun.
            Sql("UPDATE MAE SET NOMVMAE = NOMMAE WHERE ISNULL(NOMVMAE,'') = ''", "", False, True)
            Sql("UPDATE CRC SET RETEN2CRC = 0 WHERE ISNULL(RETEN2CRC,0) <> 0", "", False, True)
            Sql("UPDATE CPC SET RETEN2CPC = 0 WHERE ISNULL(RETEN2CPC,0) <> 0", "", False, True)
            Sql("UPDATE CAC SET RETEN2CAC = 0 WHERE ISNULL(RETEN2CAC,0) <> 0", "", False, True)
            Sql("UPDATE CFC SET RETEN2CFC = 0 WHERE ISNULL(RETEN2CFC,0) <> 0", "", False, True)
        Else
            ' Same filter as the ISNULL form, written with IS NULL OR = '' for the other engine.
            Sql("UPDATE MAE SET NOMVMAE = NOMMAE WHERE NOMVMAE IS NULL OR NOMVMAE = ''", "", False, True)
            Sql("UPDATE CRC SET RETEN2CRC = 0", "", False, True)
            Sql("UPDATE CPC SET RETEN2CPC = 0", "", False, True)
            Sql("UPDATE CAC SET RETEN2CAC = 0", "", False, True)
            Sql("UPDATE CFC SET RETEN2CFC = 0", "", False, True)
        End If

        MiVersion = NuevaMv
        Sql("UPDATE VERSION SET VER = '" & NuevaMv & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & NuevaMv & " actualizada"
        Application.DoEvents()
    End Sub
    ''' <summary>
    ''' Adds the one-character BLQMAE column to MAE.
    ''' </summary>
    Public Sub Version_498_499()
        Dim Mv As Integer = Val(Mid(MiVersion, 3, 3)) + 1
        Dim NuevaMv As String
        NuevaMv = Mid(MiVersion, 1, 2) & Format(Mv, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & NuevaMv & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & NuevaMv & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 = True Then On Error Resume Next
        Dim opera As String
        ' With DEFAULT 'N' on SQL Server, rows inserted later without BLQMAE get 'N'. The other
        ' engine adds the column with no default, and no statement here fills existing rows.
        If SqlServer = True Then
            opera = "ALTER TABLE MAE ADD BLQMAE CHAR(1) DEFAULT 'N'"
            Sql(Arregla_Sql(opera), "", False, True)
        Else
            opera = "ALTER TABLE MAE ADD BLQMAE CHAR(1)"
            Sql(Arregla_Sql(opera), "", False, True)
        End If
        MiVersion = NuevaMv
        Sql("UPDATE VERSION SET VER = '" & NuevaMv & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & NuevaMv & " actualizada"
        Application.DoEvents()
    End Sub

End Class
