' Upgrades the database schema one version step at a time. Each Version_ method reads the shared
' MiVersion string and derives the next version by incrementing its last three digits. It then
' runs, through Sql, the ALTER, CREATE, DROP and PAR-table statements that step needs. Each step
' first writes VERSION.VER as 'X' followed by the old version and shows progress in Abriendo; only
' after its statements does it write the new version and store it back in MiVersion. Because every
' method starts from MiVersion and later steps alter tables made by earlier ones (ETX is created
' in 62_63 and extended in 63_64 and 67_68), the steps have to run in ascending order. When
' Iniciando7 is set, On Error Resume Next lets a step go on past a failing statement.
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports Microsoft.Win32
Imports TipoCrw = CrystalDecisions.Shared.ExportFormatType

Partial Public Class FR_INICIO
    Inherits Form

    Public Sub Version_67_68()
        Dim MiVersI As String
        Dim NumericaI As Integer
        ' Keeps the first two characters and increments the three after them. For MiVersion
        ' "01067", Mid(…,3,3) is "067", Val gives 67, plus 1 is 68, and Format pads it to "068",
        ' giving "01068". Characters after the fifth are dropped. Every step below derives its
        ' target the same way.
        NumericaI = Val(Mid(MiVersion, 3, 3)) + 1
        MiVersI = Mid(MiVersion, 1, 2) & Format(NumericaI, "000")
        ' The 'X' prefix marks the step as started and stays in VERSION until the final UPDATE, so
        ' a step that stops midway leaves VER showing X plus the old version.
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & MiVersI & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiVersI & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        ' DoEvents lets the form repaint the status text and cursor before the run of statements
        ' occupies the UI thread.
        Application.DoEvents()
        ' On Error Resume Next applies only when Iniciando7 is True; otherwise a runtime error in
        ' this sub propagates to the caller and the final version UPDATE is not reached.
        If Iniciando7 Then On Error Resume Next

        ' TXTETX is re-added only for SQL Server because Version_66_67 drops and recreates ETX
        ' there without it; on other databases it already exists from Version_63_64.
        If SqlServer Then
            Sql(Arregla_Sql("ALTER TABLE ETX ADD TXTETX CHAR(50)"), "", False, True)
        End If

        ' These columns are added on every database type; ETX must already exist, either from
        ' Version_62_63 or from the SQL Server rebuild in Version_66_67.
        Sql(Arregla_Sql("ALTER TABLE ETX ADD FECETX DATE"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE ETX ADD DOCETX CHAR(3)"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE ETX ADD TIPETX CHAR(1)"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE ETX ADD NUMETX DECIMAL"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE ETX ADD LINETX DECIMAL"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE ETX ADD EORETX CHAR(1)"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE ETX ADD PREETX DECIMAL"), "", False, True)

        ' Removes every PAR row whose code starts with 'PAR'; the pattern also matches a code that
        ' is exactly 'PAR'.
        Sql("DELETE FROM PAR WHERE CODPAR LIKE 'PAR%'", "", False, True)

        ' MiVersion is advanced so that the next step computes its target from this new value.
        MiVersion = MiVersI
        Sql("UPDATE VERSION SET VER = '" & MiVersI & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & MiVersI & " actualizada"
        Application.DoEvents()
    End Sub


    Public Sub Version_66_67()
        Dim MiVersI As String
        Dim NumericaI As Integer
        Dim Copiado As Boolean
        NumericaI = Val(Mid(MiVersion, 3, 3)) + 1
        MiVersI = Mid(MiVersion, 1, 2) & Format(NumericaI, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & MiVersI & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiVersI & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next

        ' Everything in this step runs only on SQL Server; on other databases the method just
        ' moves the version number forward.
        If SqlServer Then
            ' Dropping ETX discards its rows and the TXTETX column added by Version_63_64, which
            ' is why Version_67_68 adds TXTETX back.
            Sql(Arregla_Sql("DROP TABLE ETX"), "", False, True)
            Sql(Arregla_Sql("CREATE TABLE ETX ( CODETX DECIMAL,  ARTETX CHAR(15),  DESETX CHAR(65),  CANETX DECIMAL )  "), "", False, True)
            Sql("CREATE UNIQUE INDEX [I_ETX] ON [ETX]([CODETX])", "", False, True)

            ' DCP is rebuilt as in Version_60_61, so TRADCP from Version_64_65 is lost with the
            ' drop and has to be added again after the index.
            Sql("DROP TABLE DCP", "", False, True)
            Sql(Arregla_Sql("CREATE TABLE DCP ( ARTDCP CHAR(15),  CLIDCP DECIMAL,  DIEDCP DECIMAL,  NETDCP DECIMAL,  DT1DCP DECIMAL,  DT2DCP DECIMAL,  DT3DCP DECIMAL )  "), "", False, True)
            Sql("CREATE UNIQUE INDEX [I_DCP] ON [DCP]([ARTDCP],[CLIDCP],[DIEDCP])", "", False, True)
            Sql(Arregla_Sql("ALTER TABLE DCP ADD TRADCP DECIMAL"), "", False, True)

            ' DPD is recreated with a unique index over DOCDPD, TIPDPD, NUMDPD and LINDPD, so each
            ' document line appears at most once; CANDPD and TOTDPD are then added to it.
            Sql("DROP TABLE DPD", "", False, True)
            Sql(Arregla_Sql("CREATE TABLE DPD ( DOCDPD CHAR(3),  TIPDPD CHAR(1),  NUMDPD DECIMAL,  LINDPD DECIMAL,  OPEDPD DECIMAL,  ARTDPD CHAR(15),  IMPDPD DECIMAL )  "), "", False, True)
            Sql("CREATE UNIQUE INDEX [I_DPD] ON [DPD]([DOCDPD],[TIPDPD],[NUMDPD],[LINDPD])", "", False, True)
            Sql(Arregla_Sql("ALTER TABLE DPD ADD CANDPD DECIMAL"), "", False, True)
            Sql(Arregla_Sql("ALTER TABLE DPD ADD TOTDPD DECIMAL"), "", False, True)

            ' Each DROP COLUMN/ADD pair re-creates the column as DECIMAL, and the column comes
            ' back without its former values, unlike CANDMO below, which is carried through
            ' CANDMOX.
            Sql(Arregla_Sql("ALTER TABLE ART DROP COLUMN GARART"), "", False, True)
            Sql(Arregla_Sql("ALTER TABLE ART ADD GARART DECIMAL"), "", False, True)

            Sql(Arregla_Sql("ALTER TABLE CES DROP COLUMN TOICES"), "", False, True)
            Sql(Arregla_Sql("ALTER TABLE CES ADD TOICES DECIMAL"), "", False, True)

            Sql(Arregla_Sql("ALTER TABLE ARA DROP COLUMN PESARA"), "", False, True)
            Sql(Arregla_Sql("ALTER TABLE ARA ADD PESARA DECIMAL"), "", False, True)
            Sql(Arregla_Sql("ALTER TABLE ARA DROP COLUMN PEIARA"), "", False, True)
            Sql(Arregla_Sql("ALTER TABLE ARA ADD PEIARA DECIMAL"), "", False, True)
            Sql(Arregla_Sql("ALTER TABLE ARA DROP COLUMN MAXARA"), "", False, True)
            Sql(Arregla_Sql("ALTER TABLE ARA ADD MAXARA DECIMAL"), "", False, True)
            Sql(Arregla_Sql("ALTER TABLE ARA DROP COLUMN MINARA"), "", False, True)
            Sql(Arregla_Sql("ALTER TABLE ARA ADD MINARA DECIMAL"), "", False, True)

            Sql(Arregla_Sql("ALTER TABLE DAP DROP COLUMN PCODAP"), "", False, True)
            Sql(Arregla_Sql("ALTER TABLE DAP ADD PCODAP DECIMAL"), "", False, True)
            Sql(Arregla_Sql("ALTER TABLE DAP DROP COLUMN ICODAP"), "", False, True)
            Sql(Arregla_Sql("ALTER TABLE DAP ADD ICODAP DECIMAL"), "", False, True)

            Sql(Arregla_Sql("ALTER TABLE DES DROP COLUMN TOTDES"), "", False, True)
            Sql(Arregla_Sql("ALTER TABLE DES ADD TOTDES DECIMAL"), "", False, True)

            Sql(Arregla_Sql("ALTER TABLE DIE DROP COLUMN IMPDIE"), "", False, True)
            Sql(Arregla_Sql("ALTER TABLE DIE ADD IMPDIE DECIMAL"), "", False, True)

            ' CANDMO is copied into CANDMOX before it is dropped and re-created as DECIMAL, then
            ' copied back. Dropping it first would lose the quantities, so when the copy fails the
            ' step stops there, the version still marked X.
            Sql(Arregla_Sql("ALTER TABLE DMO ADD CANDMOX DECIMAL"), "", False, True)
            Sql("UPDATE DMO SET CANDMOX = CANDMO", "", Copiado, True)
            ' Leaving here also skips the MiVersion assignment, so the in-memory version stays at
            ' the old value, matching the X marker left in VERSION.
            If Not Copiado Then Exit Sub
            Sql(Arregla_Sql("ALTER TABLE DMO DROP COLUMN CANDMO"), "", False, True)
            Sql(Arregla_Sql("ALTER TABLE DMO ADD CANDMO DECIMAL"), "", False, True)
            Sql("UPDATE DMO SET CANDMO = CANDMOX", "", False, True)
            ' The temporary column is dropped only after the values are back in the new CANDMO.
            Sql(Arregla_Sql("ALTER TABLE DMO DROP COLUMN CANDMOX"), "", False, True)

        End If

        MiVersion = MiVersI
        Sql("UPDATE VERSION SET VER = '" & MiVersI & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & MiVersI & " actualizada"
        Application.DoEvents()
    End Sub

    Public Sub Version_65_66()
        Dim MiVersI As String
        Dim NumericaI As Integer
        NumericaI = Val(Mid(MiVersion, 3, 3)) + 1
        MiVersI = Mid(MiVersion, 1, 2) & Format(NumericaI, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)

        Depura("Actualizando versión " & MiVersion & " a " & MiVersI & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiVersI & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next

        ' Unlike Version_66_67, these rebuilds run on every database type; REPCO1 and REPPA1
        ' return as DECIMAL columns without their former values.
        Sql(Arregla_Sql("ALTER TABLE CO1 DROP COLUMN REPCO1"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE CO1 ADD REPCO1 DECIMAL"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE PA1 DROP COLUMN REPPA1"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE PA1 ADD REPPA1 DECIMAL"), "", False, True)

        MiVersion = MiVersI
        Sql("UPDATE VERSION SET VER = '" & MiVersI & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & MiVersI & " actualizada"
        Application.DoEvents()
    End Sub

    Public Sub Version_64_65()
        Dim MiVersI As String
        Dim NumericaI As Integer
        NumericaI = Val(Mid(MiVersion, 3, 3)) + 1
        MiVersI = Mid(MiVersion, 1, 2) & Format(NumericaI, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & MiVersI & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiVersI & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next

        ' TRADCP is added here for all databases; Version_66_67 repeats it on SQL Server after
        ' rebuilding DCP.
        Sql(Arregla_Sql("ALTER TABLE DCP ADD TRADCP DECIMAL"), "", False, True)

        Sql(Arregla_Sql("ALTER TABLE ENV ADD NUEENV CHAR(1)"), "", False, True)

        MiVersion = MiVersI
        Sql("UPDATE VERSION SET VER = '" & MiVersI & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & MiVersI & " actualizada"
        Application.DoEvents()
    End Sub

    Public Sub Version_63_64()
        Dim MiVersI As String
        Dim NumericaI As Integer
        NumericaI = Val(Mid(MiVersion, 3, 3)) + 1
        MiVersI = Mid(MiVersion, 1, 2) & Format(NumericaI, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & MiVersI & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiVersI & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next

        ' Extends the ETX table created by Version_62_63.
        Sql(Arregla_Sql("ALTER TABLE ETX ADD TXTETX CHAR(50)"), "", False, True)

        MiVersion = MiVersI
        Sql("UPDATE VERSION SET VER = '" & MiVersI & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & MiVersI & " actualizada"
        Application.DoEvents()
    End Sub

    Public Sub Version_62_63()
        Dim MiVersI As String
        Dim NumericaI As Integer
        NumericaI = Val(Mid(MiVersion, 3, 3)) + 1
        MiVersI = Mid(MiVersion, 1, 2) & Format(NumericaI, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & MiVersI & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiVersI & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next

        ' Creates ETX with a unique index on CODETX, so each code appears at most once.
        Sql(Arregla_Sql("CREATE TABLE ETX ( CODETX DECIMAL,  ARTETX CHAR(15),  DESETX CHAR(65),  CANETX DECIMAL )  "), "", False, True)
        Sql("CREATE UNIQUE INDEX [I_ETX] ON [ETX]([CODETX])", "", False, True)

        MiVersion = MiVersI
        Sql("UPDATE VERSION SET VER = '" & MiVersI & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & MiVersI & " actualizada"
        Application.DoEvents()
    End Sub


    Public Sub Version_61_62()
        Dim MiVersI As String
        Dim NumericaI As Integer
        NumericaI = Val(Mid(MiVersion, 3, 3)) + 1
        MiVersI = Mid(MiVersion, 1, 2) & Format(NumericaI, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & MiVersI & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiVersI & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next

        ' The new DEC parameter starts at '2'; the two checks below may raise it to '4' or '6'
        ' from the older D34 and D56 flags.
        Sql("INSERT INTO PAR (CODPAR,VALPAR,NOMPAR) VALUES ('DEC','2','Número decimales en precios')", "", False, True)
        Get_Par(False)
        Dim EsD34 As Boolean = False
        ' Each check reads the first column of the first row returned, and a flag counts as set
        ' only when that value equals "S".
        EsD34 = (Sel("SELECT * FROM PAR WHERE CODPAR = 'D34'", "", "", False, False, "", "", False).Tables(0).Rows(0)(0) = "S")
        If EsD34 Then
            Sql("UPDATE PAR SET VALPAR = '4' WHERE CODPAR = 'DEC'", "", False, True)
        End If
        Dim EsD56 As Boolean = False
        ' D56 is tested after D34, so when both flags are set DEC ends as '6'.
        EsD56 = (Sel("SELECT * FROM PAR WHERE CODPAR = 'D56'", "", "", False, False, "", "", False).Tables(0).Rows(0)(0) = "S")
        If EsD56 Then
            Sql("UPDATE PAR SET VALPAR = '6' WHERE CODPAR = 'DEC'", "", False, True)
        End If

        ' With their meaning carried into DEC, the D34 and D56 rows are removed so that only DEC
        ' remains.
        Sql("DELETE FROM PAR WHERE CODPAR = 'D34'", "", False, True)
        Sql("DELETE FROM PAR WHERE CODPAR = 'D56'", "", False, True)

        MiVersion = MiVersI
        Sql("UPDATE VERSION SET VER = '" & MiVersI & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & MiVersI & " actualizada"
        Application.DoEvents()
    End Sub

    Public Sub Version_60_61()
        Dim MiVersI As String
        Dim NumericaI As Integer
        NumericaI = Val(Mid(MiVersion, 3, 3)) + 1
        MiVersI = Mid(MiVersion, 1, 2) & Format(NumericaI, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & MiVersI & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiVersI & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next

        ' DCP is dropped and created anew, discarding any existing rows; the unique index then
        ' allows one row per combination of ARTDCP, CLIDCP and DIEDCP.
        Sql("DROP TABLE DCP", "", False, True)
        Sql(Arregla_Sql("CREATE TABLE DCP ( ARTDCP CHAR(15),  CLIDCP DECIMAL,  DIEDCP DECIMAL,  NETDCP DECIMAL,  DT1DCP DECIMAL,  DT2DCP DECIMAL,  DT3DCP DECIMAL )  "), "", False, True)
        Sql("CREATE UNIQUE INDEX [I_DCP] ON [DCP]([ARTDCP],[CLIDCP],[DIEDCP])", "", False, True)

        MiVersion = MiVersI
        Sql("UPDATE VERSION SET VER = '" & MiVersI & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & MiVersI & " actualizada"
        Application.DoEvents()
    End Sub
End Class
