' Each method upgrades the database schema by one version step, and every one follows the same
' sequence. It derives the next version from MiVersion and marks the stored VERSION row with a
' leading 'X'. It logs through Depura, shows progress on Abriendo, and runs its schema and data
' statements through Datos.Sql. It then writes the new version to both MiVersion and the VERSION
' table. Because each method reads MiVersion as its starting point and advances it by exactly one,
' calls must run in ascending order, each starting from the version its name upgrades from.
Partial Public Class FR_INICIO
    Inherits System.Windows.Forms.Form

#Region " Windows Form Designer generated code "
#End Region

#Region " Actualizar la versión "


    Sub Version_116_117()
        Dim Ag As Integer
        Dim NuevaVersion As String

        ' Takes characters 3 to 5 of MiVersion as the step number, adds one and keeps the first
        ' two characters as a prefix, e.g. "01116" gives Ag = 117 and NuevaVersion "01117"; Format
        ' pads to at least three digits, so 999 would become "1000".
        Ag = Val(Mid(MiVersion, 3, 3)) + 1
        NuevaVersion = Mid(MiVersion, 1, 2) & Format(Ag, "000")

        ' Until the final update below, the stored version reads as 'X' plus the old version, so a
        ' run that stops partway leaves a marked value rather than either plain version.
        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)


        Depura("Actualizando versión " & MiVersion & " a " & NuevaVersion & " " & Datos.Datos_Catalogo_Usuario(), False)

        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & NuevaVersion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        ' Lets the form repaint the progress text and wait cursor before the statements below
        ' block the thread.
        Application.DoEvents()

        ' When Iniciando7 is set, any failing statement from here to the end of the method is
        ' skipped and execution continues; otherwise an error leaves the method before the new
        ' version is recorded.
        If Iniciando7 Then On Error Resume Next

        ' The CREATE TABLE goes through Arregla_Sql, while the index statement after it runs
        ' unchanged; the unique index makes CODCTS a key with no duplicate values.
        Datos.Sql(Arregla_Sql("CREATE TABLE CTS ( CODCTS DECIMAL,  ACCCTS CHAR(15),  USUCTS CHAR(8),  HORCTS CHAR(25),  TXTCTS CHAR(250) )  "), "", False, True)
        Datos.Sql("CREATE UNIQUE INDEX [I_CTS] ON [CTS]([CODCTS])", "", False, True)


        ' MiVersion moves on before the database write, so under Resume Next the in-memory version
        ' advances even if this update fails.
        MiVersion = NuevaVersion
        Datos.Sql("UPDATE VERSION SET VER = '" & NuevaVersion & "'", "", False, True)

        Abriendo.Text = "Nueva versión " & NuevaVersion & " actualizada"
        Application.DoEvents()
    End Sub

    Sub Version_115_116()
        Dim Ag As Integer
        Dim NuevaVersion As String

        Ag = Val(Mid(MiVersion, 3, 3)) + 1
        NuevaVersion = Mid(MiVersion, 1, 2) & Format(Ag, "000")

        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)


        Depura("Actualizando versión " & MiVersion & " a " & NuevaVersion & " " & Datos.Datos_Catalogo_Usuario(), False)

        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & NuevaVersion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next

        ' The index rebuild applies only to SQL Server databases; other engines just get the
        ' version bump.
        If SqlServer Then
            ' Error skipping is switched on here regardless of Iniciando7, so a DROP that fails
            ' because the index is absent still lets the CREATE run.
            On Error Resume Next

            ' The old index is dropped first because CREATE INDEX with an existing name would
            ' fail; the new one is unique over six RE1 columns.
            Datos.Sql("DROP INDEX RE1.[I_RE1]", "", False, True)
            Datos.Sql("CREATE UNIQUE INDEX [I_RE1] ON [RE1]([BDERE1],[NRERE1],[DOCRE1],[TIPRE1],[CDCRE1],[NRCRE1])", "", False, True)
            ' This turns off all error skipping for the rest of the method, including any set by
            ' Iniciando7, so a failure in the version update below is raised.
            On Error GoTo 0
        End If

        MiVersion = NuevaVersion
        Datos.Sql("UPDATE VERSION SET VER = '" & NuevaVersion & "'", "", False, True)

        Abriendo.Text = "Nueva versión " & NuevaVersion & " actualizada"
        Application.DoEvents()
    End Sub

    Sub Version_114_115()
        Dim Ag As Integer
        Dim NuevaVersion As String

        Ag = Val(Mid(MiVersion, 3, 3)) + 1
        NuevaVersion = Mid(MiVersion, 1, 2) & Format(Ag, "000")

        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)


        Depura("Actualizando versión " & MiVersion & " a " & NuevaVersion & " " & Datos.Datos_Catalogo_Usuario(), False)

        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & NuevaVersion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next

        ' Adds a memo column to CO1 here and to PA1 on the next line, with no data filled in.
        Datos.Sql(Arregla_Sql("ALTER TABLE CO1 ADD AVICO1 MEMO"), "", False, True)
        Datos.Sql(Arregla_Sql("ALTER TABLE PA1 ADD AVIPA1 MEMO"), "", False, True)

        MiVersion = NuevaVersion
        Datos.Sql("UPDATE VERSION SET VER = '" & NuevaVersion & "'", "", False, True)

        Abriendo.Text = "Nueva versión " & NuevaVersion & " actualizada"
        Application.DoEvents()
    End Sub
    Sub Version_113_114()
        Dim Ag As Integer
        Dim NuevaVersion As String

        Ag = Val(Mid(MiVersion, 3, 3)) + 1
        NuevaVersion = Mid(MiVersion, 1, 2) & Format(Ag, "000")

        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)


        Depura("Actualizando versión " & MiVersion & " a " & NuevaVersion & " " & Datos.Datos_Catalogo_Usuario(), False)

        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & NuevaVersion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next
        ' Only databases for which Empresa("ERES") is true get the new DPC column; all others just
        ' advance the version.
        If Empresa("ERES") Then
            Datos.Sql(Arregla_Sql("ALTER TABLE DPC ADD RprDpc DECIMAL"), "", False, True)
        End If
        MiVersion = NuevaVersion
        Datos.Sql("UPDATE VERSION SET VER = '" & NuevaVersion & "'", "", False, True)

        Abriendo.Text = "Nueva versión " & NuevaVersion & " actualizada"
        Application.DoEvents()
    End Sub
    Sub Version_112_113()
        Dim Ag As Integer
        Dim NuevaVersion As String

        Ag = Val(Mid(MiVersion, 3, 3)) + 1
        NuevaVersion = Mid(MiVersion, 1, 2) & Format(Ag, "000")

        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)


        Depura("Actualizando versión " & MiVersion & " a " & NuevaVersion & " " & Datos.Datos_Catalogo_Usuario(), False)

        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & NuevaVersion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next
        ' The address-copy columns are added for every database except those where Empresa("HOLI")
        ' is true.
        If Not Empresa("HOLI") Then

            ' Adds five second-address columns to CLI with the same sizes as their source columns,
            ' so the copy below fits without truncation.
            Datos.Sql(Arregla_Sql("ALTER TABLE CLI ADD DI1CLI CHAR(50)"), "", False, True)
            Datos.Sql(Arregla_Sql("ALTER TABLE CLI ADD PO1CLI CHAR(50)"), "", False, True)
            Datos.Sql(Arregla_Sql("ALTER TABLE CLI ADD PR1CLI CHAR(35)"), "", False, True)
            Datos.Sql(Arregla_Sql("ALTER TABLE CLI ADD CP1CLI CHAR(5)"), "", False, True)
            Datos.Sql(Arregla_Sql("ALTER TABLE CLI ADD PA1CLI CHAR(35)"), "", False, True)

            ' Must run after the ALTERs above; seeds each new column from its existing
            ' counterpart. If the columns already existed and the ALTERs failed under Resume Next,
            ' this still overwrites them with the current values.
            Datos.Sql(Arregla_Sql("UPDATE CLI SET DI1CLI = DIRCLI, PO1CLI = POBCLI, PR1CLI = PROCLI, CP1CLI = CPOCLI, PA1CLI = PAICLI"), "", False, True)

            ' Repeats the same add-and-copy pattern for PRO, column for column.
            Datos.Sql(Arregla_Sql("ALTER TABLE PRO ADD DI1PRO CHAR(50)"), "", False, True)
            Datos.Sql(Arregla_Sql("ALTER TABLE PRO ADD PO1PRO CHAR(50)"), "", False, True)
            Datos.Sql(Arregla_Sql("ALTER TABLE PRO ADD PR1PRO CHAR(35)"), "", False, True)
            Datos.Sql(Arregla_Sql("ALTER TABLE PRO ADD CP1PRO CHAR(5)"), "", False, True)
            Datos.Sql(Arregla_Sql("ALTER TABLE PRO ADD PA1PRO CHAR(35)"), "", False, True)

            Datos.Sql(Arregla_Sql("UPDATE PRO SET DI1PRO = DIRPRO, PO1PRO = POBPRO, PR1PRO = PROPRO, CP1PRO = CPOPRO, PA1PRO = PAIPRO"), "", False, True)
        End If
        MiVersion = NuevaVersion
        Datos.Sql("UPDATE VERSION SET VER = '" & NuevaVersion & "'", "", False, True)

        Abriendo.Text = "Nueva versión " & NuevaVersion & " actualizada"
        Application.DoEvents()
    End Sub

    Sub Version_111_112()
        Dim Ag As Integer
        Dim NuevaVersion As String

        Ag = Val(Mid(MiVersion, 3, 3)) + 1
        NuevaVersion = Mid(MiVersion, 1, 2) & Format(Ag, "000")

        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)


        Depura("Actualizando versión " & MiVersion & " a " & NuevaVersion & " " & Datos.Datos_Catalogo_Usuario(), False)

        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & NuevaVersion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next
        ' As in the later ERES step, only these databases get the extra DPC column.
        If Empresa("ERES") Then
            Datos.Sql(Arregla_Sql("ALTER TABLE DPC ADD PprDpc DECIMAL"), "", False, True)
        End If
        MiVersion = NuevaVersion
        Datos.Sql("UPDATE VERSION SET VER = '" & NuevaVersion & "'", "", False, True)

        Abriendo.Text = "Nueva versión " & NuevaVersion & " actualizada"
        Application.DoEvents()
    End Sub
    Sub Version_110_111()
        Dim Ag As Integer
        Dim NuevaVersion As String

        Ag = Val(Mid(MiVersion, 3, 3)) + 1
        NuevaVersion = Mid(MiVersion, 1, 2) & Format(Ag, "000")

        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)


        Depura("Actualizando versión " & MiVersion & " a " & NuevaVersion & " " & Datos.Datos_Catalogo_Usuario(), False)

        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & NuevaVersion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next
        ' Both CLG and POG get the new date column, but only CLG is filled below; POG rows are not
        ' updated.
        Datos.Sql(Arregla_Sql("ALTER TABLE CLG ADD FFMCLG DATE"), "", False, True)
        Datos.Sql(Arregla_Sql("ALTER TABLE POG ADD FFMPOG DATE"), "", False, True)
        ' Fills the new date from FMACLG plus thirty times MMACLG (added in the 107 to 108 step),
        ' e.g. MMACLG = 2 adds 60 to FMACLG, which engines that add numbers to dates as days read
        ' as 60 days.
        Datos.Sql("UPDATE CLG SET FFMCLG = FMACLG +  ( MMACLG * 30 )", "", False, True)

        MiVersion = NuevaVersion
        Datos.Sql("UPDATE VERSION SET VER = '" & NuevaVersion & "'", "", False, True)

        Abriendo.Text = "Nueva versión " & NuevaVersion & " actualizada"
        Application.DoEvents()
    End Sub
    Sub Version_109_110()
        Dim Ag As Integer
        Dim NuevaVersion As String

        Ag = Val(Mid(MiVersion, 3, 3)) + 1
        NuevaVersion = Mid(MiVersion, 1, 2) & Format(Ag, "000")

        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)


        Depura("Actualizando versión " & MiVersion & " a " & NuevaVersion & " " & Datos.Datos_Catalogo_Usuario(), False)

        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & NuevaVersion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next
        ' Adds the matching date column to CLG and POG; only CLG is filled from existing data.
        Datos.Sql(Arregla_Sql("ALTER TABLE CLG ADD FFGCLG DATE"), "", False, True)
        Datos.Sql(Arregla_Sql("ALTER TABLE POG ADD FFGPOG DATE"), "", False, True)
        ' Computes FFGCLG as FVECLG plus thirty times MGACLG, e.g. MGACLG = 12 adds 360; both
        ' source columns come from the table as recreated in the 105 to 106 step.
        Datos.Sql("UPDATE CLG SET FFGCLG = FVECLG +  ( MGACLG * 30 )", "", False, True)

        MiVersion = NuevaVersion
        Datos.Sql("UPDATE VERSION SET VER = '" & NuevaVersion & "'", "", False, True)

        Abriendo.Text = "Nueva versión " & NuevaVersion & " actualizada"
        Application.DoEvents()
    End Sub
    Sub Version_108_109()
        Dim Ag As Integer
        Dim NuevaVersion As String

        Ag = Val(Mid(MiVersion, 3, 3)) + 1
        NuevaVersion = Mid(MiVersion, 1, 2) & Format(Ag, "000")

        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)


        Depura("Actualizando versión " & MiVersion & " a " & NuevaVersion & " " & Datos.Datos_Catalogo_Usuario(), False)

        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & NuevaVersion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next
        ' Runs only where Empresa("LAVAN") is true, and the statement goes to Datos.Sql directly
        ' without Arregla_Sql.
        If Empresa("LAVAN") Then Datos.Sql("ALTER TABLE CLN ADD SMTCLN DOUBLE", "", False, True)
        MiVersion = NuevaVersion
        Datos.Sql("UPDATE VERSION SET VER = '" & NuevaVersion & "'", "", False, True)

        Abriendo.Text = "Nueva versión " & NuevaVersion & " actualizada"
        Application.DoEvents()
    End Sub
    Sub Version_107_108()
        Dim Ag As Integer
        Dim NuevaVersion As String

        Ag = Val(Mid(MiVersion, 3, 3)) + 1
        NuevaVersion = Mid(MiVersion, 1, 2) & Format(Ag, "000")

        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)


        Depura("Actualizando versión " & MiVersion & " a " & NuevaVersion & " " & Datos.Datos_Catalogo_Usuario(), False)

        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & NuevaVersion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next
        ' Adds a numeric MMA column to CLG and POG; the 110 to 111 step later reads MMACLG to
        ' compute FFMCLG.
        Datos.Sql(Arregla_Sql("ALTER TABLE CLG ADD MMACLG DECIMAL"), "", False, True)
        Datos.Sql(Arregla_Sql("ALTER TABLE POG ADD MMAPOG DECIMAL"), "", False, True)
        MiVersion = NuevaVersion
        Datos.Sql("UPDATE VERSION SET VER = '" & NuevaVersion & "'", "", False, True)

        Abriendo.Text = "Nueva versión " & NuevaVersion & " actualizada"
        Application.DoEvents()
    End Sub
    Sub Version_106_107()
        Dim Ag As Integer
        Dim NuevaVersion As String

        Ag = Val(Mid(MiVersion, 3, 3)) + 1
        NuevaVersion = Mid(MiVersion, 1, 2) & Format(Ag, "000")

        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)


        Depura("Actualizando versión " & MiVersion & " a " & NuevaVersion & " " & Datos.Datos_Catalogo_Usuario(), False)

        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & NuevaVersion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()


        If Iniciando7 Then On Error Resume Next
        ' Adds a one-character column to ART; the next statement sets it to 'N' only for the row
        ' with code ZVARIOS-SIN and leaves every other row untouched.
        Datos.Sql(Arregla_Sql("ALTER TABLE ART ADD RETART CHAR(1)"), "", False, True)
        Datos.Sql("UPDATE ART SET RETART = 'N' WHERE CODART = 'ZVARIOS-SIN' ", "", False, True)
        MiVersion = NuevaVersion
        Datos.Sql("UPDATE VERSION SET VER = '" & NuevaVersion & "'", "", False, True)


        Abriendo.Text = "Nueva versión " & NuevaVersion & " actualizada"
        Application.DoEvents()
    End Sub
    Sub Version_105_106()
        Dim Ag As Integer
        Dim NuevaVersion As String

        Ag = Val(Mid(MiVersion, 3, 3)) + 1
        NuevaVersion = Mid(MiVersion, 1, 2) & Format(Ag, "000")

        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)


        Depura("Actualizando versión " & MiVersion & " a " & NuevaVersion & " " & Datos.Datos_Catalogo_Usuario(), False)

        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & NuevaVersion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()


        ' From here errors are skipped only when Iniciando7 is set, which lets the DROP pass on
        ' databases where the table does not exist yet.
        If Iniciando7 Then On Error Resume Next
        ' Dropping and recreating CLG discards every existing row; the new layout carries the
        ' columns that steps 107 to 111 later extend and read.
        Datos.Sql("DROP TABLE CLG", "", False, True)
        Datos.Sql(Arregla_Sql("CREATE TABLE CLG ( CLICLG DECIMAL,  DIECLG DECIMAL,  ARTCLG CHAR(15),  LOTCLG CHAR(15),  AVICLG MEMO   ,  FVECLG DATE   ,  FFUCLG DATE   ,  FURCLG DATE   ,  GARCLG CHAR(1),  MANCLG CHAR(1),  FMACLG DATE   ,  MGACLG DECIMAL,  MRECLG DECIMAL ) "), "", False, True)
        ' The unique index makes client, DIE, article and lot together a key, so rows repeating
        ' all four values cannot be stored.
        Datos.Sql("CREATE UNIQUE INDEX [I_CLG] ON [CLG]([CLICLG],[DIECLG],[ARTCLG],[LOTCLG])", "", False, True)
        ' POG is rebuilt the same way as CLG, with PRO in place of CLI and a matching four-column
        ' unique index.
        Datos.Sql("DROP TABLE POG", "", False, True)
        Datos.Sql(Arregla_Sql("CREATE TABLE POG ( PROPOG DECIMAL,  DIEPOG DECIMAL,  ARTPOG CHAR(15),  LOTPOG CHAR(15),  AVIPOG MEMO   ,  FVEPOG DATE   ,  FFUPOG DATE   ,  FURPOG DATE   ,  GARPOG CHAR(1),  MANPOG CHAR(1),  FMAPOG DATE   ,  MGAPOG DECIMAL,  MREPOG DECIMAL ) "), "", False, True)
        Datos.Sql("CREATE UNIQUE INDEX [I_POG] ON [POG]([PROPOG],[DIEPOG],[ARTPOG],[LOTPOG])", "", False, True)
        ' Each method ends the same way: the new version is kept in memory, written to VERSION,
        ' replacing the 'X' marker, and announced on Abriendo.
        MiVersion = NuevaVersion
        Datos.Sql("UPDATE VERSION SET VER = '" & NuevaVersion & "'", "", False, True)

        Abriendo.Text = "Nueva versión " & NuevaVersion & " actualizada"
        Application.DoEvents()
    End Sub
#End Region
End Class
