' Upgrades a database schema one version step per routine. Each routine reads the shared MiVersion
' string, computes the next number, runs its own table changes or inserts through Sql, and then
' stores the new value both in MiVersion and in the VERSION table. Each routine adds one to
' whatever MiVersion holds, so the label it writes comes from the current value rather than from
' its name. Later routines also alter tables that earlier ones create, such as CO1 and PA1. The
' shared Iniciando7 flag, set in Version_01_02, decides whether runtime errors in most routines
' are skipped.
Partial Public Class FR_INICIO
    Inherits System.Windows.Forms.Form

    Sub Version_08_09()
        Dim nuevaVersion As String
        Dim siguiente As Integer

        siguiente = Val(Mid(MiVersion, 3, 3)) + 1
        nuevaVersion = Mid(MiVersion, 1, 2) & Format(siguiente, "000")

        ' Writes the old number prefixed with X before any change runs. If the routine stops
        ' before the final UPDATE, the table keeps this X value instead of either plain version.
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & nuevaVersion & " " & Datos_Catalogo_Usuario(), False)

        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & nuevaVersion & ". Espere..."
        ' The wait cursor and DoEvents let the status label repaint before the SQL calls block the
        ' form.
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        ' With Iniciando7 True, any runtime error in the remaining statements is skipped and
        ' execution continues with the next line. One failing ALTER therefore does not stop the
        ' rest or the final version stamp.
        If Iniciando7 Then On Error Resume Next

        ' The table is only created when Empresa("LAVAN") returns True. Otherwise this step just
        ' advances the version number.
        If Empresa("LAVAN") = True Then
            ' The table is created without columns and each column is added by its own ALTER. The
            ' unique index comes last because it needs CODLAVATUN to exist.
            Sql("CREATE TABLE LAVATUN", "", False, True)
            Sql("ALTER TABLE LAVATUN ADD CODLAVATUN DOUBLE", "", False, True)
            Sql("ALTER TABLE LAVATUN ADD PESLAVATUN DOUBLE", "", False, True)
            Sql("ALTER TABLE LAVATUN ADD CLILAVATUN DOUBLE", "", False, True)
            Sql("ALTER TABLE LAVATUN ADD NETLAVATUN DOUBLE", "", False, True)
            Sql("ALTER TABLE LAVATUN ADD HORLAVATUN CHAR(10)", "", False, True)
            Sql("ALTER TABLE LAVATUN ADD FECLAVATUN DATE", "", False, True)
            Sql("CREATE UNIQUE INDEX [I_LAVATUN] ON [LAVATUN]([CODLAVATUN])", "", False, True)
        End If

        ' MiVersion changes before the final write, so whichever routine runs next computes its
        ' number from this new value.
        MiVersion = nuevaVersion
        Sql("UPDATE VERSION SET VER = '" & nuevaVersion & "'", "", False, True)

        Abriendo.Text = "Nueva versión " & nuevaVersion & " actualizada"
        Application.DoEvents()
    End Sub


    ''' <summary>
    ''' Makes no schema change. It only writes the X marker, advances the counter and stamps the new
    ''' number.
    ''' </summary>
    Sub Version_07_08()

        Dim nuevaVersion As String
        Dim siguiente As Integer

        siguiente = Val(Mid(MiVersion, 3, 3)) + 1
        nuevaVersion = Mid(MiVersion, 1, 2) & Format(siguiente, "000")

        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & nuevaVersion & " " & Datos_Catalogo_Usuario(), False)

        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & nuevaVersion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next


        MiVersion = nuevaVersion


        Sql("UPDATE VERSION SET VER = '" & nuevaVersion & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & nuevaVersion & " actualizada"
        Application.DoEvents()
    End Sub

    Sub Version_06_07()

        Dim nuevaVersion As String
        Dim siguiente As Integer

        siguiente = Val(Mid(MiVersion, 3, 3)) + 1
        nuevaVersion = Mid(MiVersion, 1, 2) & Format(siguiente, "000")

        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & nuevaVersion & " " & Datos_Catalogo_Usuario(), False)

        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & nuevaVersion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next


        ' These columns go into CO1 and PA1, which Version_04_05 creates. If that routine has not
        ' run, these statements fail, and the failure is skipped only when Iniciando7 is True.
        Sql("ALTER TABLE CO1 ADD AUTCO1 CHAR(1)", "", False, True)
        Sql("ALTER TABLE PA1 ADD AUTPA1 CHAR(1)", "", False, True)

        MiVersion = nuevaVersion


        Sql("UPDATE VERSION SET VER = '" & nuevaVersion & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & nuevaVersion & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Sets no status text, wait cursor or On Error line. An error raised from these Sql calls is
    ''' not suppressed by this routine, and the label keeps its earlier text until the end.
    ''' </summary>
    Sub Version_05_06()

        Dim nuevaVersion As String
        Dim siguiente As Integer

        siguiente = Val(Mid(MiVersion, 3, 3)) + 1
        nuevaVersion = Mid(MiVersion, 1, 2) & Format(siguiente, "000")

        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & nuevaVersion & " " & Datos_Catalogo_Usuario(), False)

        If Empresa("LAVAN") = True Then
            Sql("CREATE TABLE EVE", "", False, True)
            Sql("ALTER TABLE EVE ADD NUMEVE DOUBLE", "", False, True)
            Sql("ALTER TABLE EVE ADD ARTEVE CHAR(15)", "", False, True)
            Sql("ALTER TABLE EVE ADD EXIEVE DOUBLE", "", False, True)
            Sql("ALTER TABLE EVE ADD CANEVE DOUBLE", "", False, True)
            Sql("ALTER TABLE EVE ADD CLIEVE DOUBLE", "", False, True)
            Sql("ALTER TABLE EVE ADD RETEVE DOUBLE", "", False, True)
            Sql("ALTER TABLE EVE ADD FEFEVE DATE", "", False, True)
            ' The key is the pair NUMEVE and ARTEVE, so one NUMEVE may appear once for each
            ' distinct ARTEVE.
            Sql("CREATE UNIQUE INDEX [I_EVE] ON [EVE]([NUMEVE],[ARTEVE])", "", False, True)
        End If

        MiVersion = nuevaVersion
        Sql("UPDATE VERSION SET VER = '" & nuevaVersion & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & nuevaVersion & " actualizada"
        Application.DoEvents()
    End Sub

    Sub Version_04_05()

        Dim nuevaVersion As String
        Dim siguiente As Integer

        siguiente = Val(Mid(MiVersion, 3, 3)) + 1
        nuevaVersion = Mid(MiVersion, 1, 2) & Format(siguiente, "000")

        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & nuevaVersion & " " & Datos_Catalogo_Usuario(), False)

        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & nuevaVersion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next

        ' CO1 and PA1 are built with parallel column layouts that differ only in the suffix, apart
        ' from CDCCO1 against CDPPA1. Both are created before the version is stamped.
        Sql("CREATE TABLE CO1", "", False, True)
        Sql("ALTER TABLE CO1 ADD USUCO1 CHAR(8)", "", False, True)
        Sql("ALTER TABLE CO1 ADD CODCO1 DOUBLE", "", False, True)
        Sql("ALTER TABLE CO1 ADD DOCCO1 CHAR(3)", "", False, True)
        Sql("ALTER TABLE CO1 ADD TIPCO1 CHAR(1)", "", False, True)
        Sql("ALTER TABLE CO1 ADD CDCCO1 DOUBLE", "", False, True)
        Sql("ALTER TABLE CO1 ADD NRCCO1 DOUBLE", "", False, True)
        Sql("ALTER TABLE CO1 ADD BDECO1 CHAR(12)", "", False, True)
        Sql("ALTER TABLE CO1 ADD IMPCO1 DOUBLE", "", False, True)
        Sql("ALTER TABLE CO1 ADD FECCO1 DATE", "", False, True)
        Sql("ALTER TABLE CO1 ADD JUSCO1 CHAR(10)", "", False, True)
        Sql("ALTER TABLE CO1 ADD CLACO1 CHAR(20)", "", False, True)
        Sql("ALTER TABLE CO1 ADD TALCO1 DOUBLE", "", False, True)
        Sql("ALTER TABLE CO1 ADD FEVCO1 DATE", "", False, True)
        Sql("ALTER TABLE CO1 ADD FPACO1 DOUBLE", "", False, True)
        Sql("ALTER TABLE CO1 ADD ESTCO1 CHAR(1)", "", False, True)
        Sql("ALTER TABLE CO1 ADD SRECO1 CHAR(10)", "", False, True)
        Sql("ALTER TABLE CO1 ADD OPECO1 CHAR(1)", "", False, True)
        Sql("ALTER TABLE CO1 ADD GASCO1 DOUBLE", "", False, True)
        Sql("ALTER TABLE CO1 ADD REPCO1 CHAR(1)", "", False, True)
        Sql("ALTER TABLE CO1 ADD TICCO1 CHAR(1)", "", False, True)
        Sql("ALTER TABLE CO1 ADD ASCCO1 DOUBLE", "", False, True)
        ' The key is the pair USUCO1 and CODCO1, so the same CODCO1 may repeat under different
        ' USUCO1 values but not within one.
        Sql("CREATE UNIQUE INDEX [I_CO1] ON [CO1]([USUCO1],[CODCO1])", "", False, True)

        Sql("CREATE TABLE PA1", "", False, True)
        Sql("ALTER TABLE PA1 ADD USUPA1 CHAR(8)", "", False, True)
        Sql("ALTER TABLE PA1 ADD CODPA1 DOUBLE", "", False, True)
        Sql("ALTER TABLE PA1 ADD DOCPA1 CHAR(3)", "", False, True)
        Sql("ALTER TABLE PA1 ADD TIPPA1 CHAR(1)", "", False, True)
        Sql("ALTER TABLE PA1 ADD CDPPA1 DOUBLE", "", False, True)
        Sql("ALTER TABLE PA1 ADD NRCPA1 DOUBLE", "", False, True)
        Sql("ALTER TABLE PA1 ADD BDEPA1 CHAR(12)", "", False, True)
        Sql("ALTER TABLE PA1 ADD IMPPA1 DOUBLE", "", False, True)
        Sql("ALTER TABLE PA1 ADD FECPA1 DATE", "", False, True)
        Sql("ALTER TABLE PA1 ADD JUSPA1 CHAR(10)", "", False, True)
        Sql("ALTER TABLE PA1 ADD CLAPA1 CHAR(20)", "", False, True)
        Sql("ALTER TABLE PA1 ADD TALPA1 DOUBLE", "", False, True)
        Sql("ALTER TABLE PA1 ADD FEVPA1 DATE", "", False, True)
        Sql("ALTER TABLE PA1 ADD FPAPA1 DOUBLE", "", False, True)
        Sql("ALTER TABLE PA1 ADD ESTPA1 CHAR(1)", "", False, True)
        Sql("ALTER TABLE PA1 ADD SREPA1 CHAR(10)", "", False, True)
        Sql("ALTER TABLE PA1 ADD OPEPA1 CHAR(1)", "", False, True)
        Sql("ALTER TABLE PA1 ADD GASPA1 DOUBLE", "", False, True)
        Sql("ALTER TABLE PA1 ADD REPPA1 CHAR(1)", "", False, True)
        Sql("ALTER TABLE PA1 ADD TICPA1 CHAR(1)", "", False, True)
        Sql("ALTER TABLE PA1 ADD ASCPA1 DOUBLE", "", False, True)
        Sql("CREATE UNIQUE INDEX [I_PA1] ON [PA1]([USUPA1],[CODPA1])", "", False, True)

        MiVersion = nuevaVersion


        Sql("UPDATE VERSION SET VER = '" & nuevaVersion & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & nuevaVersion & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Like Version_05_06, it has no On Error line and no status update before the ALTER
    ''' statements. The CLN columns are only added when Empresa("LAVAN") is True.
    ''' </summary>
    Sub Version_03_04()

        Dim nuevaVersion As String
        Dim siguiente As Integer

        siguiente = Val(Mid(MiVersion, 3, 3)) + 1
        nuevaVersion = Mid(MiVersion, 1, 2) & Format(siguiente, "000")

        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & nuevaVersion & " " & Datos_Catalogo_Usuario(), False)

        If Empresa("LAVAN") = True Then
            Sql("ALTER TABLE CLN ADD COBCLN CHAR(1)", "", False, True)
            Sql("ALTER TABLE CLN ADD K_EXICLN DOUBLE", "", False, True)
            Sql("ALTER TABLE CLN ADD MPCCLN DOUBLE", "", False, True)
            Sql("ALTER TABLE CLN ADD PV1CLN DOUBLE", "", False, True)
            Sql("ALTER TABLE CLN ADD PV2CLN DOUBLE", "", False, True)
            Sql("ALTER TABLE CLN ADD MINCLN DOUBLE", "", False, True)
            Sql("ALTER TABLE CLN ADD RENCLN DOUBLE", "", False, True)
        End If

        MiVersion = nuevaVersion
        Sql("UPDATE VERSION SET VER = '" & nuevaVersion & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & nuevaVersion & " actualizada"
        Application.DoEvents()
    End Sub

    Sub Version_02_03()

        Dim nuevaVersion As String
        Dim siguiente As Integer

        siguiente = Val(Mid(MiVersion, 3, 3)) + 1
        nuevaVersion = Mid(MiVersion, 1, 2) & Format(siguiente, "000")

        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & nuevaVersion & " " & Datos_Catalogo_Usuario(), False)

        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & nuevaVersion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next

        ' Error skipping is turned on regardless of Iniciando7, so a failing insert does not
        ' prevent the next two.
        On Error Resume Next
        Sql("INSERT INTO PAR (CODPAR, VALPAR, NOMPAR) VALUES ('HUE','N','Gestión de huecos')", "", False, True)
        Sql("INSERT INTO PAR (CODPAR, VALPAR, NOMPAR) VALUES ('AMP','1','Ampliación en asientos')", "", False, True)
        Sql("INSERT INTO PAR (CODPAR, VALPAR, NOMPAR) VALUES ('INT','1','Asiento Intrastat')", "", False, True)
        On Error GoTo 0

        MiVersion = nuevaVersion
        Sql("UPDATE VERSION SET VER = '" & nuevaVersion & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & nuevaVersion & " actualizada"
        Application.DoEvents()
    End Sub

    Sub Version_01_02()

        Dim nuevaVersion As String
        Dim siguiente As Integer

        siguiente = Val(Mid(MiVersion, 3, 3)) + 1
        nuevaVersion = Mid(MiVersion, 1, 2) & Format(siguiente, "000")

        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & nuevaVersion & " " & Datos_Catalogo_Usuario(), False)

        Iniciando7 = True

        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & nuevaVersion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next

        ' The configuration tables are dropped one by one. Because errors are being skipped here,
        ' a table that does not exist does not halt the remaining drops and ALTERs.
        Sql("DROP TABLE CFGTRA", "", False, True)
        Sql("DROP TABLE CFGPRE", "", False, True)
        Sql("DROP TABLE CFGTAR", "", False, True)
        Sql("DROP TABLE CFGLIS", "", False, True)
        Sql("DROP TABLE CFGRAM", "", False, True)
        Sql("DROP TABLE CFGGEN", "", False, True)
        Sql("ALTER TABLE CES ADD PROCES CHAR(1)", "", False, True)
        Sql("ALTER TABLE DES ADD MEDDES CHAR(2)", "", False, True)
        Sql("ALTER TABLE ARA ADD FABARA DOUBLE", "", False, True)

        MiVersion = nuevaVersion
        Sql("UPDATE VERSION SET VER = '" & nuevaVersion & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & nuevaVersion & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Writes no X marker, sets no wait cursor and runs no schema change. It only computes the next
    ''' number, records it and stamps it in VERSION.
    ''' </summary>
    Sub Version_00_01()
        Dim nuevaVersion As String
        Dim siguiente As Integer

        siguiente = Val(Mid(MiVersion, 3, 3)) + 1
        nuevaVersion = Mid(MiVersion, 1, 2) & Format(siguiente, "000")

        Depura("Actualizando versión " & MiVersion & " a " & nuevaVersion & " " & Datos_Catalogo_Usuario(), False)

        ' As in the other routines, MiVersion is advanced before the UPDATE, so both hold the same
        ' value once the call returns.
        MiVersion = nuevaVersion
        Sql("UPDATE VERSION SET VER = '" & nuevaVersion & "'", "", False, True)

        Abriendo.Text = "Nueva versión " & nuevaVersion & " actualizada"
        Application.DoEvents()
    End Sub

End Class
