' Upgrades a database schema one version step at a time, from 96 to 105, with one Version_ routine
' per step. Each routine works out its target from the shared MiVersion field, not from its own
' name. It marks the VERSION table with an X-prefixed value, runs its CREATE TABLE, CREATE INDEX,
' ALTER TABLE or UPDATE statements through Sql, and then writes the new value to both MiVersion
' and VERSION.VER. Because each routine advances MiVersion, the routines must run in ascending
' order so that each starts from the value the previous one left. Progress is logged through
' Depura and shown on the Abriendo control.
Partial Public Class FR_INICIO
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Creates four tables in two matching pairs. Z11 and Z13 share one column layout, keyed by the
    ''' Pol column alone. Z12 and Z14 share another layout, keyed by Pol plus Lin.
    ''' </summary>
    Sub Version_104_105()
        Dim vVersion As String
        Dim iVer As Integer
        ' The target is characters 3 to 5 of MiVersion plus one, padded to three digits, after the
        ' first two characters. For example, "AB104" gives Mid "104", iVer 105 and vVersion
        ' "AB105". A non-numeric middle makes Val return 0, which gives "001". At 999 the number
        ' grows to four digits, "1000".
        iVer = Val(Mid(MiVersion, 3, 3)) + 1
        vVersion = Mid(MiVersion, 1, 2) & Format(iVer, "000")

        ' The X prefix stays in VER until the final UPDATE at the end of the routine. If the step
        ' stops partway, the stored version keeps this marked value instead of the new one.
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & vVersion & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") " & "Actualizando versión " & MiVersion & " a " & vVersion & ". Espere..."
        ' DoEvents lets the form repaint the status text and wait cursor before the statements
        ' below hold the UI thread.
        Cursor.Current = Cursors.WaitCursor : System.Windows.Forms.Application.DoEvents()
        ' When Iniciando7 is true, a failing statement anywhere later in this routine is skipped
        ' and execution continues, for example a table or index that already exists. When it is
        ' false, errors raised here propagate to the caller.
        If Iniciando7 Then
            On Error Resume Next
        End If
        Dim rs As String
        ' Z11 columns are listed in a fixed order. Z13 below repeats the same names, types and
        ' sizes with its own suffix, so a change to one layout should be mirrored in the other.
        rs = "CREATE TABLE Z11 " &
    "( PolZ11 DECIMAL, " &
    " ClaZ11 CHAR(2), " &
    " SerZ11 CHAR(2), " &
    " NumZ11 CHAR(10), " &
    " CecZ11 DECIMAL, " &
    " CepZ11 DECIMAL, " &
    " FepZ11 DATE, " &
    " FecZ11 DATE, " &
    " Cr1Z11 DECIMAL, " &
    " Cr2Z11 DECIMAL, " &
    " Cr3Z11 DATE, " &
    " NomZ11 CHAR(35), " &
    " Ap1Z11 CHAR(35), " &
    " Ap2Z11 CHAR(35), " &
    " DniZ11 CHAR(15), " &
    " CpoZ11 CHAR(5), " &
    " PobZ11 CHAR(35), " &
    " DirZ11 CHAR(35), " &
    " PorZ11 CHAR(4), " &
    " ViaZ11 CHAR(2), " &
    " MunZ11 DECIMAL, " &
    " RutZ11 DECIMAL, " &
    " EscZ11 CHAR(3), " &
    " PisZ11 CHAR(2), " &
    " PueZ11 CHAR(3), " &
    " BlqZ11 CHAR(4), " &
    " UrbZ11 CHAR(35), " &
    " EdiZ11 CHAR(35), " &
    " TelZ11 CHAR(15), " &
    " UsoZ11 CHAR(2), " &
    " BotZ11 DECIMAL, " &
    " EstZ11 CHAR(1), " &
    " FiaZ11 DECIMAL, " &
    " FebZ11 DATE, " &
    " FidZ11 DECIMAL, " &
    " ObsZ11 CHAR(65), " &
    " NemZ11 CHAR(20), " &
    " CemZ11 CHAR(15), " &
    " EmpZ11 CHAR(15), " &
    " FeiZ11 CHAR(10), " &
    " UniZ11 CHAR(2), " &
    " CsiZ11 CHAR(1), " &
    " CciZ11 CHAR(1), " &
    " CltZ11 CHAR(1), " &
    " CldZ11 CHAR(1), " &
    " EtfZ11 CHAR(1), " &
    " OsiZ11 CHAR(1), " &
    " OciZ11 CHAR(1), " &
    " PoaZ11 CHAR(8), " &
    " FoaZ11 CHAR(10), " &
    " TcoZ11 CHAR(5), " &
    " CviZ11 CHAR(5), " &
    " PtlZ11 CHAR(5), " &
    " CloZ11 CHAR(4), " &
    " CprZ11 CHAR(2), " &
    " NifZ11 CHAR(20), " &
    " EmcZ11 CHAR(20), " &
    " Ui3Z11 DECIMAL, " &
    " k12Z11 DECIMAL, " &
    " Ct1Z11 DECIMAL, " &
    " Ct2Z11 DECIMAL, " &
    " Ct3Z11 DECIMAL, " &
    " AutZ11 CHAR(1), " &
    " ScoZ11 CHAR(1), " &
    " DesZ11 CHAR(1), " &
    " CorZ11 CHAR(1), " &
    " Ob1Z11 CHAR(65) ) "

        ' Table definitions pass through Arregla_Sql before execution. The index statements and
        ' plain UPDATEs in this file go to Sql unchanged.
        Sql(Arregla_Sql(rs), "", False, True)

        ' The unique index on PolZ11 allows at most one row per PolZ11 value. An insert that
        ' repeats a value fails.
        Sql("CREATE UNIQUE INDEX [I_Z11] ON [Z11]([POLZ11])", "", False, True)

        ' Z12 holds several rows per Pol value, told apart by LinZ12. NumZ12 is CHAR(7) here,
        ' while Nu1Z12 keeps the 10-character width of NumZ11.
        rs = "CREATE TABLE Z12 " &
    "( PolZ12 DECIMAL, " &
    " LinZ12 DECIMAL, " &
    " ClaZ12 CHAR(2), " &
    " SerZ12 CHAR(2), " &
    " NumZ12 CHAR(7), " &
    " Cl1Z12 CHAR(2), " &
    " Se1Z12 CHAR(2), " &
    " Nu1Z12 CHAR(10), " &
    " FecZ12 DATE, " &
    " BotZ12 DECIMAL, " &
    " FiaZ12 DECIMAL, " &
    " FebZ12 DATE, " &
    " FidZ12 DECIMAL, " &
    " TsuZ12 CHAR(5), " &
    " Ud1Z12 DECIMAL, " &
    " Ui3Z12 DECIMAL, " &
    " K12Z12 DECIMAL, " &
    " CsrZ12 CHAR(7), " &
    " CcrZ12 CHAR(7), " &
    " CltZ12 CHAR(7), " &
    " CldZ12 CHAR(7), " &
    " OsrZ12 CHAR(7), " &
    " OcrZ12 CHAR(7), " &
    " EstZ12 CHAR(1) ) "

        Sql(Arregla_Sql(rs), "", False, True)

        ' The composite unique key allows the same PolZ12 on many rows only when each row has a
        ' different LinZ12.
        Sql("CREATE UNIQUE INDEX [I_Z12] ON [Z12]([POLZ12],[LINZ12])", "", False, True)

        ' Same layout as Z11, column for column.
        rs = "CREATE TABLE Z13 " &
   "( PolZ13 DECIMAL, " &
   " ClaZ13 CHAR(2), " &
   " SerZ13 CHAR(2), " &
   " NumZ13 CHAR(10), " &
   " CecZ13 DECIMAL, " &
   " CepZ13 DECIMAL, " &
   " FepZ13 DATE, " &
   " FecZ13 DATE, " &
   " Cr1Z13 DECIMAL, " &
   " Cr2Z13 DECIMAL, " &
   " Cr3Z13 DATE, " &
   " NomZ13 CHAR(35), " &
   " Ap1Z13 CHAR(35), " &
   " Ap2Z13 CHAR(35), " &
   " DniZ13 CHAR(15), " &
   " CpoZ13 CHAR(5), " &
   " PobZ13 CHAR(35), " &
   " DirZ13 CHAR(35), " &
   " PorZ13 CHAR(4), " &
   " ViaZ13 CHAR(2), " &
   " MunZ13 DECIMAL, " &
   " RutZ13 DECIMAL, " &
   " EscZ13 CHAR(3), " &
   " PisZ13 CHAR(2), " &
   " PueZ13 CHAR(3), " &
   " BlqZ13 CHAR(4), " &
   " UrbZ13 CHAR(35), " &
   " EdiZ13 CHAR(35), " &
   " TelZ13 CHAR(15), " &
   " UsoZ13 CHAR(2), " &
   " BotZ13 DECIMAL, " &
   " EstZ13 CHAR(1), " &
   " FiaZ13 DECIMAL, " &
   " FebZ13 DATE, " &
   " FidZ13 DECIMAL, " &
   " ObsZ13 CHAR(65), " &
   " NemZ13 CHAR(20), " &
   " CemZ13 CHAR(15), " &
   " EmpZ13 CHAR(15), " &
   " FeiZ13 CHAR(10), " &
   " UniZ13 CHAR(2), " &
   " CsiZ13 CHAR(1), " &
   " CciZ13 CHAR(1), " &
   " CltZ13 CHAR(1), " &
   " CldZ13 CHAR(1), " &
   " EtfZ13 CHAR(1), " &
   " OsiZ13 CHAR(1), " &
   " OciZ13 CHAR(1), " &
   " PoaZ13 CHAR(8), " &
   " FoaZ13 CHAR(10), " &
   " TcoZ13 CHAR(5), " &
   " CviZ13 CHAR(5), " &
   " PtlZ13 CHAR(5), " &
   " CloZ13 CHAR(4), " &
   " CprZ13 CHAR(2), " &
   " NifZ13 CHAR(20), " &
   " EmcZ13 CHAR(20), " &
   " Ui3Z13 DECIMAL, " &
   " k12Z13 DECIMAL, " &
   " Ct1Z13 DECIMAL, " &
   " Ct2Z13 DECIMAL, " &
   " Ct3Z13 DECIMAL, " &
   " AutZ13 CHAR(1), " &
   " ScoZ13 CHAR(1), " &
   " DesZ13 CHAR(1), " &
   " CorZ13 CHAR(1), " &
   " Ob1Z13 CHAR(65) ) "

        Sql(Arregla_Sql(rs), "", False, True)

        Sql("CREATE UNIQUE INDEX [I_Z13] ON [Z13]([POLZ13])", "", False, True)

        ' Same layout as Z12, with the same composite key added below.
        rs = "CREATE TABLE Z14 " &
   "( PolZ14 DECIMAL, " &
   " LinZ14 DECIMAL, " &
   " ClaZ14 CHAR(2), " &
   " SerZ14 CHAR(2), " &
   " NumZ14 CHAR(7), " &
   " Cl1Z14 CHAR(2), " &
   " Se1Z14 CHAR(2), " &
   " Nu1Z14 CHAR(10), " &
   " FecZ14 DATE, " &
   " BotZ14 DECIMAL, " &
   " FiaZ14 DECIMAL, " &
   " FebZ14 DATE, " &
   " FidZ14 DECIMAL, " &
   " TsuZ14 CHAR(5), " &
   " Ud1Z14 DECIMAL, " &
   " Ui3Z14 DECIMAL, " &
   " K12Z14 DECIMAL, " &
   " CsrZ14 CHAR(7), " &
   " CcrZ14 CHAR(7), " &
   " CltZ14 CHAR(7), " &
   " CldZ14 CHAR(7), " &
   " OsrZ14 CHAR(7), " &
   " OcrZ14 CHAR(7), " &
   " EstZ14 CHAR(1) ) "

        Sql(Arregla_Sql(rs), "", False, True)

        Sql("CREATE UNIQUE INDEX [I_Z14] ON [Z14]([POLZ14],[LINZ14])", "", False, True)

        ' MiVersion is updated first so that the next Version_ routine, which reads it, derives
        ' the following step from this one's result.
        MiVersion = vVersion
        ' Overwrites the X-prefixed marker with the plain new version, recording the step as
        ' complete.
        Sql("UPDATE VERSION SET VER = '" & vVersion & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & vVersion & " actualizada"
        System.Windows.Forms.Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Adds a single 15-character column to BCO. Rows that already exist get NULL in it, because no
    ''' default or UPDATE follows.
    ''' </summary>
    Sub Version_103_104()
        Dim vVersion As String
        Dim iVer As Integer
        iVer = Val(Mid(MiVersion, 3, 3)) + 1
        vVersion = Mid(MiVersion, 1, 2) & Format(iVer, "000")

        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & vVersion & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") " & "Actualizando versión " & MiVersion & " a " & vVersion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor : System.Windows.Forms.Application.DoEvents()
        If Iniciando7 Then
            On Error Resume Next
        End If
        Dim rs As String
        rs = "ALTER TABLE BCO ADD CIFBCO CHAR(15)"
        Sql(Arregla_Sql(rs), "", False, True)

        MiVersion = vVersion
        Sql("UPDATE VERSION SET VER = '" & vVersion & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & vVersion & " actualizada"
        System.Windows.Forms.Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Adds the same DECIMAL column to CO1 and PA1, each named with its own table suffix.
    ''' </summary>
    Sub Version_102_103()

        Dim vVersion As String
        Dim iVer As Integer
        iVer = Val(Mid(MiVersion, 3, 3)) + 1
        vVersion = Mid(MiVersion, 1, 2) & Format(iVer, "000")

        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & vVersion & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") " & "Actualizando versión " & MiVersion & " a " & vVersion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor : System.Windows.Forms.Application.DoEvents()
        If Iniciando7 Then
            On Error Resume Next
        End If
        Dim rs As String
        ' Each ALTER runs as a separate statement. With errors ignored, a failure on CO1 does not
        ' stop the PA1 change.
        rs = "ALTER TABLE CO1 ADD IVGCO1 DECIMAL"
        Sql(Arregla_Sql(rs), "", False, True)
        rs = "ALTER TABLE PA1 ADD IVGPA1 DECIMAL"
        Sql(Arregla_Sql(rs), "", False, True)

        MiVersion = vVersion
        Sql("UPDATE VERSION SET VER = '" & vVersion & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & vVersion & " actualizada"
        System.Windows.Forms.Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Adds a 20-character lot column to CLG and POG. Both tables are created in earlier steps (97
    ''' to 98 and 98 to 99), so this step depends on those having run first.
    ''' </summary>
    Sub Version_101_102()

        Dim vVersion As String
        Dim iVer As Integer
        iVer = Val(Mid(MiVersion, 3, 3)) + 1
        vVersion = Mid(MiVersion, 1, 2) & Format(iVer, "000")

        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & vVersion & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") " & "Actualizando versión " & MiVersion & " a " & vVersion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor : System.Windows.Forms.Application.DoEvents()
        If Iniciando7 Then
            On Error Resume Next
        End If
        Dim rs As String
        ' The column width matches LOTETX added in the 100 to 101 step and LOTPOG below.
        rs = "ALTER TABLE CLG ADD LOTCLG CHAR(20)"
        Sql(Arregla_Sql(rs), "", False, True)
        rs = "ALTER TABLE POG ADD LOTPOG CHAR(20)"
        Sql(Arregla_Sql(rs), "", False, True)
        MiVersion = vVersion
        Sql("UPDATE VERSION SET VER = '" & vVersion & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & vVersion & " actualizada"
        System.Windows.Forms.Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Adds a single 20-character column to ETX, leaving existing rows NULL in it.
    ''' </summary>
    Sub Version_100_101()

        Dim vVersion As String
        Dim iVer As Integer
        iVer = Val(Mid(MiVersion, 3, 3)) + 1
        vVersion = Mid(MiVersion, 1, 2) & Format(iVer, "000")

        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & vVersion & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") " & "Actualizando versión " & MiVersion & " a " & vVersion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor : System.Windows.Forms.Application.DoEvents()
        If Iniciando7 Then
            On Error Resume Next
        End If
        Dim rs As String
        rs = "ALTER TABLE ETX ADD LOTETX CHAR(20)"
        Sql(Arregla_Sql(rs), "", False, True)
        MiVersion = vVersion
        Sql("UPDATE VERSION SET VER = '" & vVersion & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & vVersion & " actualizada"
        System.Windows.Forms.Application.DoEvents()
    End Sub


    ''' <summary>
    ''' Fills every blank or missing USUPAR in PAR with the value 'XTODOS'.
    ''' </summary>
    Sub Version_99_100()

        Dim vVersion As String
        Dim iVer As Integer
        iVer = Val(Mid(MiVersion, 3, 3)) + 1
        vVersion = Mid(MiVersion, 1, 2) & Format(iVer, "000")

        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & vVersion & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") " & "Actualizando versión " & MiVersion & " a " & vVersion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor : System.Windows.Forms.Application.DoEvents()
        If Iniciando7 Then
            On Error Resume Next
        End If
        ' IS NULL needs its own statement because comparing NULL with '' or with RTRIM(...) = ''
        ' is never true, so the later updates would skip those rows.
        Sql("UPDATE PAR SET USUPAR = 'XTODOS' WHERE (USUPAR IS NULL) ", "", False, True)
        Sql("UPDATE PAR SET USUPAR = 'XTODOS' WHERE (USUPAR = '') ", "", False, True)
        Sql("UPDATE PAR SET USUPAR = 'XTODOS' WHERE (USUPAR = ' ') ", "", False, True)
        ' RTRIM reduces any run of spaces to an empty string, so this catches blank values of any
        ' length, including those not matched by the two exact comparisons above.
        Sql("UPDATE PAR SET USUPAR = 'XTODOS' WHERE RTRIM(USUPAR) = '' ", "", False, True)
        MiVersion = vVersion
        Sql("UPDATE VERSION SET VER = '" & vVersion & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & vVersion & " actualizada"
        System.Windows.Forms.Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Creates POG and its unique key. Its layout matches CLG from the previous step, with PROPOG
    ''' in place of CLICLG as the first key column.
    ''' </summary>
    Sub Version_98_99()

        Dim vVersion As String
        Dim iVer As Integer
        iVer = Val(Mid(MiVersion, 3, 3)) + 1
        vVersion = Mid(MiVersion, 1, 2) & Format(iVer, "000")

        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & vVersion & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") " & "Actualizando versión " & MiVersion & " a " & vVersion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor : System.Windows.Forms.Application.DoEvents()
        If Iniciando7 Then
            On Error Resume Next
        End If
        Dim rs As String
        ' The MEMO column holds long text beyond the CHAR widths used elsewhere. The DATE and
        ' DECIMAL columns are left without size or precision.
        rs = "CREATE TABLE POG " &
    "( PROPOG DECIMAL, " &
    " ARTPOG CHAR(15), " &
    " AVIPOG MEMO   , " &
    " FVEPOG DATE   , " &
    " FFUPOG DATE   , " &
    " FURPOG DATE   , " &
    " GARPOG CHAR(1), " &
    " MANPOG CHAR(1), " &
    " FMAPOG DATE   , " &
    " MGAPOG DECIMAL, " &
    " MREPOG DECIMAL ) "

        Sql(Arregla_Sql(rs), "", False, True)
        ' The unique pair (PROPOG, ARTPOG) allows one row per combination. The same ARTPOG may
        ' repeat under different PROPOG values.
        Sql("CREATE UNIQUE INDEX [I_POG] ON [POG]([PROPOG],[ARTPOG])", "", False, True)

        MiVersion = vVersion
        Sql("UPDATE VERSION SET VER = '" & vVersion & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & vVersion & " actualizada"
        System.Windows.Forms.Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Creates CLG with its composite key, then adds one column to ART and a group of contact and
    ''' address columns to ENV.
    ''' </summary>
    Sub Version_97_98()

        Dim vVersion As String
        Dim iVer As Integer
        iVer = Val(Mid(MiVersion, 3, 3)) + 1
        vVersion = Mid(MiVersion, 1, 2) & Format(iVer, "000")

        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & vVersion & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") " & "Actualizando versión " & MiVersion & " a " & vVersion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor : System.Windows.Forms.Application.DoEvents()
        If Iniciando7 Then
            On Error Resume Next
        End If
        Dim rs As String
        ' CLG is keyed by CLICLG plus ARTCLG, as enforced by the index created just after.
        rs = "CREATE TABLE CLG " &
    "( CLICLG DECIMAL, " &
    " ARTCLG CHAR(15), " &
    " AVICLG MEMO   , " &
    " FVECLG DATE   , " &
    " FFUCLG DATE   , " &
    " FURCLG DATE   , " &
    " GARCLG CHAR(1), " &
    " MANCLG CHAR(1), " &
    " FMACLG DATE   , " &
    " MGACLG DECIMAL, " &
    " MRECLG DECIMAL ) "

        Sql(Arregla_Sql(rs), "", False, True)
        Sql("CREATE UNIQUE INDEX [I_CLG] ON [CLG]([CLICLG],[ARTCLG])", "", False, True)

        ' REVART is added without a value, so existing ART rows hold NULL there. Contrast this
        ' with NSEART in the 96 to 97 step, which is set to 0 afterwards.
        rs = "ALTER TABLE ART ADD REVART DECIMAL"
        Sql(Arregla_Sql(rs), "", False, True)

        ' The ENV additions run one column per statement. With errors ignored, one column that
        ' already exists or fails does not prevent the others from being added.
        rs = "ALTER TABLE ENV ADD CIFENV CHAR(15)"
        Sql(Arregla_Sql(rs), "", False, True)
        rs = "ALTER TABLE ENV ADD TE1ENV CHAR(15)"
        Sql(Arregla_Sql(rs), "", False, True)
        rs = "ALTER TABLE ENV ADD TE2ENV CHAR(15)"
        Sql(Arregla_Sql(rs), "", False, True)
        rs = "ALTER TABLE ENV ADD TE3ENV CHAR(15)"
        Sql(Arregla_Sql(rs), "", False, True)
        rs = "ALTER TABLE ENV ADD TE4ENV CHAR(15)"
        Sql(Arregla_Sql(rs), "", False, True)
        rs = "ALTER TABLE ENV ADD TT1ENV CHAR(20)"
        Sql(Arregla_Sql(rs), "", False, True)
        rs = "ALTER TABLE ENV ADD TT2ENV CHAR(20)"
        Sql(Arregla_Sql(rs), "", False, True)
        rs = "ALTER TABLE ENV ADD TT3ENV CHAR(20)"
        Sql(Arregla_Sql(rs), "", False, True)
        rs = "ALTER TABLE ENV ADD TT4ENV CHAR(20)"
        Sql(Arregla_Sql(rs), "", False, True)

        rs = "ALTER TABLE ENV ADD DIRENV CHAR(35)"
        Sql(Arregla_Sql(rs), "", False, True)

        rs = "ALTER TABLE ENV ADD CPOENV CHAR(5)"
        Sql(Arregla_Sql(rs), "", False, True)

        rs = "ALTER TABLE ENV ADD POBENV CHAR(35)"
        Sql(Arregla_Sql(rs), "", False, True)

        rs = "ALTER TABLE ENV ADD PROENV CHAR(15)"
        Sql(Arregla_Sql(rs), "", False, True)

        ' MEMO gives ENV a free-text field of the same kind as AVICLG and AVIPOG.
        rs = "ALTER TABLE ENV ADD AVIENV MEMO "
        Sql(Arregla_Sql(rs), "", False, True)

        MiVersion = vVersion
        Sql("UPDATE VERSION SET VER = '" & vVersion & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & vVersion & " actualizada"
        System.Windows.Forms.Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Adds NSEART to ART and sets it to zero on every existing row.
    ''' </summary>
    Sub Version_96_97()

        Dim vVersion As String
        Dim iVer As Integer
        iVer = Val(Mid(MiVersion, 3, 3)) + 1
        vVersion = Mid(MiVersion, 1, 2) & Format(iVer, "000")

        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & vVersion & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") " & "Actualizando versión " & MiVersion & " a " & vVersion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor : System.Windows.Forms.Application.DoEvents()
        If Iniciando7 Then
            On Error Resume Next
        End If
        Dim rs As String
        rs = "ALTER TABLE ART ADD NSEART DECIMAL"
        Sql(Arregla_Sql(rs), "", False, True)

        ' Without this UPDATE, existing rows would hold NULL in the new column. Setting 0 gives
        ' every row a numeric value, and new rows still depend on whatever writes them.
        Sql("UPDATE ART SET NSEART = 0", "", False, True)
        MiVersion = vVersion
        Sql("UPDATE VERSION SET VER = '" & vVersion & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & vVersion & " actualizada"
        System.Windows.Forms.Application.DoEvents()
    End Sub

End Class
