' Brings a catalog's database schema forward one version step at a time, with each public method
' applying one step's table and column changes. Every method follows the same sequence: derive the
' next version string from the shared MiVersion, write the current version into the VERSION table
' prefixed with X, and show progress in Abriendo. It then runs its statements through Sql, sets
' MiVersion, and stores the new version without the X. Each step reads MiVersion as the previous
' step left it, so the steps have to run one after another in ascending order. When Iniciando7 is
' True, statements that raise are skipped instead of ending the step.
Partial Public Class FR_INICIO
    Inherits System.Windows.Forms.Form

    Public Sub Version_137_138()
        Dim MV As String
        Dim Numero As Integer
        ' Characters 3 to 5 of MiVersion hold the step number. For a value such as "xx137", Mid$
        ' gives "137", Val gives 137, and Numero becomes 138. The target comes from MiVersion, not
        ' from the method name, so a step called out of order still just adds one.
        Numero = Val(Mid$(MiVersion, 3, 3)) + 1
        ' The first two characters are kept and the number is padded to three digits, so "xx137"
        ' becomes "xx138". Format pads but never truncates, so a number of 1000 would give four
        ' digits.
        MV = Mid$(MiVersion, 1, 2) & Format(Numero, "000")
        ' The stored version gets a leading X before any schema change. If the method stops before
        ' the final update, the row stays in that form, showing that this step was started but not
        ' completed.
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & MV & " " & Datos_Catalogo_Usuario, False)
        ' The label names the catalog and both versions while the step runs.
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MV & ". Espere..."
        Cursor.Current = Cursors.WaitCursor

        ' DoEvents lets the form repaint the label and the wait cursor before the schema
        ' statements hold the UI thread.
        Application.DoEvents()
        ' When Iniciando7 is True, every later statement that raises is skipped and the next one
        ' runs, including the final version update. Otherwise the first error leaves the method
        ' with the X-marked version still stored.
        If Iniciando7 Then On Error Resume Next
        Dim CCO As String
        CCO = "CREATE TABLE CCO ( CODCCO CHAR(4), " _
            & " DESCCO CHAR(35), " _
            & " OBSCCO MEMO, " _
            & " PATCCO CHAR(10), " _
            & " NIVCCO DECIMAL ) " _
            & " "
        ' Table creation goes through Arregla_Sql, while the index statement below is passed to
        ' Sql as written.
        Sql(Arregla_Sql(CCO), "", False, True)
        ' The unique index rejects two CCO rows with the same CODCCO. It is created after the
        ' table because it needs the table to exist.
        Sql("CREATE UNIQUE INDEX [I_CCO] ON [CCO]([CODCCO])", "", False, True)

        ' MiVersion is updated first so that the next step method computes its target from this
        ' step's result.
        MiVersion = MV
        ' Storing MV without the X marks the step as complete.
        Sql("UPDATE VERSION SET VER = '" & MV & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & MV & " actualizada"
        Application.DoEvents()
    End Sub

    Public Sub Version_136_137()
        Dim MV As String
        Dim Numero As Integer
        Numero = Val(Mid$(MiVersion, 3, 3)) + 1
        MV = Mid$(MiVersion, 1, 2) & Format(Numero, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & MV & " " & Datos_Catalogo_Usuario, False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MV & ". Espere..."
        Cursor.Current = Cursors.WaitCursor

        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next

        ' Nine OPE columns are added: four decimal (IN1 to IN4) and five CHAR(10) (CN1 to CN5).
        ' Each has its own ALTER, so under Iniciando7 a failure on one does not stop the others.
        Sql(Arregla_Sql("ALTER TABLE OPE ADD IN1OPE DECIMAL"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE OPE ADD IN2OPE DECIMAL"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE OPE ADD IN3OPE DECIMAL"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE OPE ADD IN4OPE DECIMAL"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE OPE ADD CN1OPE CHAR(10)"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE OPE ADD CN2OPE CHAR(10)"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE OPE ADD CN3OPE CHAR(10)"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE OPE ADD CN4OPE CHAR(10)"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE OPE ADD CN5OPE CHAR(10)"), "", False, True)

        MiVersion = MV
        Sql("UPDATE VERSION SET VER = '" & MV & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & MV & " actualizada"
        Application.DoEvents()
    End Sub

    Public Sub Version_135_136()
        Dim MV As String
        Dim Numero As Integer
        Numero = Val(Mid$(MiVersion, 3, 3)) + 1
        MV = Mid$(MiVersion, 1, 2) & Format(Numero, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & MV & " " & Datos_Catalogo_Usuario, False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MV & ". Espere..."
        Cursor.Current = Cursors.WaitCursor

        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next

        ' The same decimal column, suffixed with each table's name, is added to CRC, CPC, CAC and
        ' CFC.
        Sql(Arregla_Sql("ALTER TABLE CRC ADD HOFCRC DECIMAL"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE CPC ADD HOFCPC DECIMAL"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE CAC ADD HOFCAC DECIMAL"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE CFC ADD HOFCFC DECIMAL"), "", False, True)

        MiVersion = MV
        Sql("UPDATE VERSION SET VER = '" & MV & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & MV & " actualizada"
        Application.DoEvents()
    End Sub

    Public Sub Version_134_135()
        Dim MV As String
        Dim Numero As Integer
        Numero = Val(Mid$(MiVersion, 3, 3)) + 1
        MV = Mid$(MiVersion, 1, 2) & Format(Numero, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & MV & " " & Datos_Catalogo_Usuario, False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MV & ". Espere..."
        Cursor.Current = Cursors.WaitCursor

        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next

        ' NORBCO is added to BCO and is then filled for rows that already exist.
        Sql(Arregla_Sql("ALTER TABLE BCO ADD NORBCO DECIMAL"), "", False, True)
        ' Existing BCO rows get NORBCO = 0, so the new column starts with a defined value. This
        ' UPDATE is passed to Sql without Arregla_Sql.
        Sql("UPDATE BCO SET NORBCO = 0", "", False, True)

        Dim COP As String
        COP = "CREATE TABLE COP ( BDECOP CHAR(12), " _
            & " NUMCOP DECIMAL, " _
            & " FECCOP DATE ) " _
            & " "
        Sql(Arregla_Sql(COP), "", False, True)
        ' Each (BDECOP, NUMCOP) pair may appear only once in COP.
        Sql("CREATE UNIQUE INDEX [I_COP] ON [COP]([BDECOP],[NUMCOP])", "", False, True)

        Dim DOP As String
        DOP = "CREATE TABLE DOP ( " _
            & " DOCDOP CHAR(3), " _
            & " TIPDOP CHAR(1), " _
            & " CDPDOP DECIMAL, " _
            & " NRCDOP DECIMAL, " _
            & " VTODOP DATE, " _
            & " FPADOP DECIMAL, " _
            & " PRODOP DECIMAL, " _
            & " NOMDOP CHAR(60), " _
            & " PLADOP CHAR(60), " _
            & " JUSDOP CHAR(20), " _
            & " CLADOP CHAR(20), " _
            & " IMPDOP DECIMAL, " _
            & " BDEDOP CHAR(12), " _
            & " NUMDOP DECIMAL, " _
            & " LINDOP DECIMAL, " _
            & " AUTDOP CHAR(1) ) "
        Sql(Arregla_Sql(DOP), "", False, True)
        ' DOP rows are unique on six columns together: BDEDOP, NUMDOP, DOCDOP, TIPDOP, CDPDOP and
        ' NRCDOP. Its BDEDOP and NUMDOP share their types with the two COP key columns.
        Sql("CREATE UNIQUE INDEX [I_DOP] ON [DOP]([BDEDOP],[NUMDOP],[DOCDOP],[TIPDOP],[CDPDOP],[NRCDOP])", "", False, True)

        MiVersion = MV
        Sql("UPDATE VERSION SET VER = '" & MV & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & MV & " actualizada"
        Application.DoEvents()
    End Sub

    Public Sub Version_133_134()
        Dim MV As String
        Dim Numero As Integer
        Numero = Val(Mid$(MiVersion, 3, 3)) + 1
        MV = Mid$(MiVersion, 1, 2) & Format(Numero, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & MV & " " & Datos_Catalogo_Usuario, False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MV & ". Espere..."
        Cursor.Current = Cursors.WaitCursor

        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next
        ' FELART is added to ART only when Empresa returns True for "INMOB" or "AIG". The rest of
        ' this step runs for every catalog.
        If Empresa("INMOB") Or Empresa("AIG") Then Sql(Arregla_Sql("ALTER TABLE ART ADD FELART DATE"), "", False, True)
        ' A decimal GAR column, suffixed with each table's name, goes into CRC, CPC, CAC and CFC
        ' in the same pattern as the HOF columns of a later step.
        Sql(Arregla_Sql("ALTER TABLE CRC ADD GARCRC DECIMAL"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE CPC ADD GARCPC DECIMAL"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE CAC ADD GARCAC DECIMAL"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE CFC ADD GARCFC DECIMAL"), "", False, True)
        Dim A43 As String
        ' A43 has fifteen columns and is keyed by CODA43 alone, through the unique index created
        ' after the table.
        A43 = "CREATE TABLE A43 ( CODA43 DECIMAL, " _
            & " CUEA43 CHAR(10), " _
            & " FECA43 DATE, " _
            & " FEVA43 DATE, " _
            & " CP1A43 CHAR(10), " _
            & " CP2A43 CHAR(10), " _
            & " DOHA43 CHAR(1), " _
            & " IMPA43 DECIMAL, " _
            & " JUSA43 CHAR(20), " _
            & " RE1A43 CHAR(20), " _
            & " RE2A43 CHAR(20), " _
            & " PUNA43 CHAR(1), " _
            & " TIPA43 CHAR(1), " _
            & " ASIA43 DECIMAL, " _
            & " LINA43 DECIMAL ) " _
            & " "
        Sql(Arregla_Sql(A43), "", False, True)
        ' The index rejects a second A43 row with an existing CODA43.
        Sql("CREATE UNIQUE INDEX [I_A43] ON [A43]([CODA43])", "", False, True)

        MiVersion = MV
        Sql("UPDATE VERSION SET VER = '" & MV & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & MV & " actualizada"
        Application.DoEvents()
    End Sub

    Public Sub Version_132_133()
        Dim MV As String
        Dim Numero As Integer
        Numero = Val(Mid$(MiVersion, 3, 3)) + 1
        MV = Mid$(MiVersion, 1, 2) & Format(Numero, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & MV & " " & Datos_Catalogo_Usuario, False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MV & ". Espere..."
        Cursor.Current = Cursors.WaitCursor

        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next
        ' All eight ART columns depend on the same Empresa check. When it is False, this step
        ' changes no schema but still advances the stored version.
        If Empresa("INMOB") Or Empresa("AIG") Then
            Sql(Arregla_Sql("ALTER TABLE ART ADD CL1ART DECIMAL"), "", False, True)
            Sql(Arregla_Sql("ALTER TABLE ART ADD CL2ART DECIMAL"), "", False, True)

            Sql(Arregla_Sql("ALTER TABLE ART ADD CM1ART DECIMAL"), "", False, True)
            Sql(Arregla_Sql("ALTER TABLE ART ADD CM2ART DECIMAL"), "", False, True)

            Sql(Arregla_Sql("ALTER TABLE ART ADD POBART CHAR(35)"), "", False, True)
            Sql(Arregla_Sql("ALTER TABLE ART ADD LTAART CHAR(1)"), "", False, True)
            Sql(Arregla_Sql("ALTER TABLE ART ADD LTBART CHAR(1)"), "", False, True)
            Sql(Arregla_Sql("ALTER TABLE ART ADD BCOART CHAR(65)"), "", False, True)
        End If
        MiVersion = MV
        Sql("UPDATE VERSION SET VER = '" & MV & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & MV & " actualizada"
        Application.DoEvents()
    End Sub

    Public Sub Version_131_132()
        Dim MV As String
        Dim Numero As Integer
        Numero = Val(Mid$(MiVersion, 3, 3)) + 1
        MV = Mid$(MiVersion, 1, 2) & Format(Numero, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & MV & " " & Datos_Catalogo_Usuario, False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MV & ". Espere..."
        Cursor.Current = Cursors.WaitCursor

        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next
        ' Seven AGE columns are added, one per statement, so under Iniciando7 a column that cannot
        ' be added does not stop the rest.
        Sql(Arregla_Sql("ALTER TABLE AGE ADD ENTAGE CHAR(4)"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE AGE ADD SUCAGE CHAR(4)"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE AGE ADD DIGAGE CHAR(4)"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE AGE ADD CCBAGE CHAR(10)"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE AGE ADD TE1AGE CHAR(15)"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE AGE ADD AVIAGE MEMO"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE AGE ADD PERAGE CHAR(25)"), "", False, True)
        MiVersion = MV
        Sql("UPDATE VERSION SET VER = '" & MV & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & MV & " actualizada"
        Application.DoEvents()
    End Sub

    Public Sub Version_130_131()
        Dim MV As String
        Dim Numero As Integer
        Numero = Val(Mid$(MiVersion, 3, 3)) + 1
        MV = Mid$(MiVersion, 1, 2) & Format(Numero, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & MV & " " & Datos_Catalogo_Usuario, False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MV & ". Espere..."
        Cursor.Current = Cursors.WaitCursor

        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next
        ' A date column is added to CAR, and PAGCO1 and PAGPA1 are removed from CO1 and PA1. Any
        ' values held in the dropped columns are gone after this step.
        Sql(Arregla_Sql("ALTER TABLE CAR ADD FLICAR DATE"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE CO1 DROP COLUMN PAGCO1"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE PA1 DROP COLUMN PAGPA1"), "", False, True)
        MiVersion = MV
        Sql("UPDATE VERSION SET VER = '" & MV & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & MV & " actualizada"
        Application.DoEvents()
    End Sub

    Public Sub Version_129_130()
        Dim MV As String
        Dim Numero As Integer
        Numero = Val(Mid$(MiVersion, 3, 3)) + 1
        MV = Mid$(MiVersion, 1, 2) & Format(Numero, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & MV & " " & Datos_Catalogo_Usuario, False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MV & ". Espere..."
        Cursor.Current = Cursors.WaitCursor

        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next
        ' SRECO1 is recreated as CHAR(20) through a temporary column. The value is copied into
        ' XXXCO1, SRECO1 is dropped and re-added at the new size, the value is copied back, and
        ' XXXCO1 is dropped. The order matters because SRECO1 must be dropped before a column with
        ' the same name can be added.
        Sql(Arregla_Sql("ALTER TABLE CO1 ADD XXXCO1 CHAR(10)"), "", False, True)
        Sql(Arregla_Sql("UPDATE CO1 SET XXXCO1 = SRECO1"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE CO1 DROP COLUMN SRECO1"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE CO1 ADD SRECO1 CHAR(20)"), "", False, True)
        Sql(Arregla_Sql("UPDATE CO1 SET SRECO1 = XXXCO1"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE CO1 DROP COLUMN XXXCO1"), "", False, True)

        ' The same six-step rebuild is done for SREPA1 in PA1, with XXXPA1 as the temporary
        ' column.
        Sql(Arregla_Sql("ALTER TABLE PA1 ADD XXXPA1 CHAR(10)"), "", False, True)
        Sql(Arregla_Sql("UPDATE PA1 SET XXXPA1 = SREPA1"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE PA1 DROP COLUMN SREPA1"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE PA1 ADD SREPA1 CHAR(20)"), "", False, True)
        Sql(Arregla_Sql("UPDATE PA1 SET SREPA1 = XXXPA1"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE PA1 DROP COLUMN XXXPA1"), "", False, True)
        ' The version is advanced only after both rebuilds, so with Iniciando7 False an error in
        ' either one leaves the X-marked version stored.
        MiVersion = MV
        Sql("UPDATE VERSION SET VER = '" & MV & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & MV & " actualizada"
        Application.DoEvents()
    End Sub

End Class
