' Schema upgrade steps for the application database, each moving the stored version forward by
' exactly one number while the start-up form shows progress. Every step reads the shared
' MiVersion, derives the next version from it, marks the VERSION table with an X-prefixed value,
' runs its DDL, then stores the new version in both MiVersion and the table. Because each step
' only adds one to whatever MiVersion holds, the steps must be called one at a time in ascending
' order (969_970 first, 978_979 last). Later steps also rely on earlier ones, as when OPECPO is
' created in one step and given a new column two steps later.
Partial Public Class FR_INICIO
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Creates the DPCPREP table with its composite key, then moves MiVersion up by one; the suffix
    ''' in the method name is not checked against MiVersion.
    ''' </summary>
    Sub Version_978_979()

        Dim MiNuevaVersion As String                                        'Version en ejecucion para modificar

        Dim VersionAct As Integer                                           'Version en ejecucion para modificar

        Dim Mis_Campos As String

        ' Characters 3 to 5 of MiVersion hold the numeric part, so for a value such as "AB969" Mid
        ' gives "969", Val gives 969 and the result is 970; a non-numeric part makes Val return 0,
        ' giving 1.
        VersionAct = Val(Mid(MiVersion, 3, 3)) + 1

        ' The first two characters are kept and the number is padded to three digits, so "AB969"
        ' becomes "AB970"; a number above 999 comes out as four digits and the string grows by one
        ' character.
        MiNuevaVersion = Mid(MiVersion, 1, 2) & Format(VersionAct, "000")

        ' The X prefix makes the stored value differ from every plain version string while the
        ' step runs, so an interrupted step leaves it in the table until the final UPDATE replaces
        ' it.
        Sql("UPDATE VERSION SET VER = '" & "X" & MiVersion & "'", "", False, True)

        Depura("Actualizando versión " & MiVersion & " a " & MiNuevaVersion & " " & Datos_Catalogo_Usuario, False)

        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiNuevaVersion & ". Espere..."

        ' The wait cursor and DoEvents let the label text above be painted before the schema
        ' statements block the UI thread.
        Cursor.Current = Cursors.WaitCursor

        Application.DoEvents()

        ' Only while Iniciando7 is set does a failing statement, such as adding a column that
        ' already exists, get skipped so the step can still reach the version update; otherwise
        ' the first error leaves the method before MiVersion changes.
        If Iniciando7 Then On Error Resume Next

        '-- DPC -------------------------------------------------------------'

        Mis_Campos = "CREATE TABLE DPCPREP ( " &
                    "DOCDPCPREP CHAR(3) NOT NULL , " &
                    " TIPDPCPREP CHAR(1) NOT NULL , " &
                    " NUMDPCPREP INTEGER NOT NULL , " &
                    " LINDPCPREP INTEGER NOT NULL , " &
                    " FECDPCPREP DATE NOT NULL , " &
                    " HORDPCPREP DECIMAL NOT NULL , " &
                    " ARTDPCPREP VARCHAR(15) NOT NULL , " &
                    " ALMDPCPREP INTEGER NOT NULL , " &
                    " LOTDPCPREP VARCHAR(20) NOT NULL , " &
                    " CAJDPCPREP INTEGER NOT NULL , " &
                    " UNICAJDPCPREP DECIMAL NOT NULL , " &
                    " CANDPCPREP DECIMAL NOT NULL  , " &
                    " PESDPCPREP DECIMAL NOT NULL  , " &
                    " USUDPCPREP CHAR(10) NOT NULL " &
                ")"

        ' DOC, TIP, NUM and LIN together identify one row, which the key added below enforces.
        Sql(Arregla_Sql(Mis_Campos), "", False, True)

        ' SQL Server gets a clustered primary key; other engines get a unique index with the same
        ' name and the same four columns, so uniqueness holds in both cases.
        If SqlServer Then
            Sql("ALTER TABLE [DPCPREP] WITH NOCHECK ADD CONSTRAINT [I_DPCPREP] PRIMARY KEY CLUSTERED ([DOCDPCPREP],[TIPDPCPREP],[NUMDPCPREP],[LINDPCPREP]) ON [PRIMARY]", "", False, True)

        Else
            Sql("CREATE UNIQUE INDEX [I_DPCPREP] ON [DPCPREP]([DOCDPCPREP],[TIPDPCPREP],[NUMDPCPREP],[LINDPCPREP])", "", False, True)

        End If

        ' MiVersion must change before the next step runs, because that step computes its own
        ' target from it.
        MiVersion = MiNuevaVersion

        ' Overwrites the X-marked value written at the start, which signals that this step
        ' finished.
        Sql("UPDATE VERSION SET VER = '" & MiNuevaVersion & "'", "", False, True)

        Abriendo.Text = "Nueva versión " & MiNuevaVersion & " actualizada"

        Application.DoEvents()

    End Sub

    ''' <summary>
    ''' Adds gross-weight and tare columns to DF1 and DF2, using the same column pattern on both
    ''' tables, then moves the version up by one.
    ''' </summary>
    Sub Version_977_978()

        Dim MiNuevaVersion As String                                        'Version en ejecucion para modificar

        Dim VersionAct As Integer                                           'Version en ejecucion para modificar

        Dim Mis_Campos As String

        VersionAct = Val(Mid(MiVersion, 3, 3)) + 1

        MiNuevaVersion = Mid(MiVersion, 1, 2) & Format(VersionAct, "000")

        Sql("UPDATE VERSION SET VER = '" & "X" & MiVersion & "'", "", False, True)

        Depura("Actualizando versión " & MiVersion & " a " & MiNuevaVersion & " " & Datos_Catalogo_Usuario, False)

        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiNuevaVersion & ". Espere..."

        Cursor.Current = Cursors.WaitCursor

        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next

        '-- DF1  -------------------------------------------------------------'

        Mis_Campos = "ALTER TABLE DF1 ADD PESOBDF1 DECIMAL"

        ' Each column is added in its own statement, so with errors being skipped one existing
        ' column does not stop the others from being added.
        Sql(Arregla_Sql(Mis_Campos), "", False, True)

        Mis_Campos = "ALTER TABLE DF1 ADD TARADF1 DECIMAL"

        Sql(Arregla_Sql(Mis_Campos), "", False, True)

        '-- DF2  -------------------------------------------------------------'

        Mis_Campos = "ALTER TABLE DF2 ADD PESOBDF2 DECIMAL"

        Sql(Arregla_Sql(Mis_Campos), "", False, True)

        Mis_Campos = "ALTER TABLE DF2 ADD TARADF2 DECIMAL"

        Sql(Arregla_Sql(Mis_Campos), "", False, True)

        MiVersion = MiNuevaVersion

        Sql("UPDATE VERSION SET VER = '" & MiNuevaVersion & "'", "", False, True)

        Abriendo.Text = "Nueva versión " & MiNuevaVersion & " actualizada"

        Application.DoEvents()

    End Sub


    ''' <summary>
    ''' Adds a twelve-character BIC column to BCO and moves the version up by one.
    ''' </summary>
    Sub Version_976_977()

        Dim MiNuevaVersion As String                                        'Version en ejecucion para modificar

        Dim VersionAct As Integer                                           'Version en ejecucion para modificar

        Dim Mis_Campos As String

        VersionAct = Val(Mid(MiVersion, 3, 3)) + 1

        MiNuevaVersion = Mid(MiVersion, 1, 2) & Format(VersionAct, "000")

        Sql("UPDATE VERSION SET VER = '" & "X" & MiVersion & "'", "", False, True)

        Depura("Actualizando versión " & MiVersion & " a " & MiNuevaVersion & " " & Datos_Catalogo_Usuario, False)

        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiNuevaVersion & ". Espere..."

        Cursor.Current = Cursors.WaitCursor

        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next

        '-- BCO  -------------------------------------------------------------'

        Mis_Campos = "ALTER TABLE BCO ADD BICBCO VARCHAR(12)"

        Sql(Arregla_Sql(Mis_Campos), "", False, True)

        MiVersion = MiNuevaVersion

        Sql("UPDATE VERSION SET VER = '" & MiNuevaVersion & "'", "", False, True)

        Abriendo.Text = "Nueva versión " & MiNuevaVersion & " actualizada"

        Application.DoEvents()

    End Sub

    ''' <summary>
    ''' Adds twenty numbered UPCT columns to MODE and, for one installation only, fills them from
    ''' the matching PV2T columns.
    ''' </summary>
    Sub Version_975_976()

        Dim MiNuevaVersion As String                                        'Version en ejecucion para modificar

        Dim VersionAct As Integer                                           'Version en ejecucion para modificar

        Dim Mis_Campos As String

        VersionAct = Val(Mid(MiVersion, 3, 3)) + 1

        MiNuevaVersion = Mid(MiVersion, 1, 2) & Format(VersionAct, "000")

        Sql("UPDATE VERSION SET VER = '" & "X" & MiVersion & "'", "", False, True)

        Depura("Actualizando versión " & MiVersion & " a " & MiNuevaVersion & " " & Datos_Catalogo_Usuario, False)

        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiNuevaVersion & ". Espere..."

        Cursor.Current = Cursors.WaitCursor

        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next

        '--  TABLA     -----------------------------------------------------------------------------------------------'

        For i As Int16 = 1 To 20

            ' Format with "00" pads the counter, so i = 7 gives UPCT07MODE and i = 20 gives
            ' UPCT20MODE, matching the two-digit names used elsewhere on MODE.
            Mis_Campos = "ALTER TABLE MODE ADD " & "UPCT" & Format(i, "00") & "MODE DECIMAL"

            Sql(Arregla_Sql(Mis_Campos), "", False, True)

        Next

        ' The copy runs only when Empresa matches the given code; for every other installation the
        ' new columns stay empty.
        If Empresa("DRADARIO") Then

            For i As Int16 = 1 To 20

                ' Runs after the column loop because it writes into those columns; for i = 3 it
                ' sets UPCT03MODE from PV2T03MODE across all rows, and any column that could not
                ' be added makes its UPDATE fail and be skipped.
                Sql("UPDATE MODE SET " & "UPCT" & Format(i, "00") & "MODE = PV2T" & Format(i, "00") & "MODE", "", False, True)

            Next

        End If

        MiVersion = MiNuevaVersion

        Sql("UPDATE VERSION SET VER = '" & MiNuevaVersion & "'", "", False, True)

        Abriendo.Text = "Nueva versión " & MiNuevaVersion & " actualizada"

        Application.DoEvents()

    End Sub

    ''' <summary>
    ''' Adds an order column to OPECPO, which only exists once the 972_973 step has created it, so
    ''' this step must run after that one.
    ''' </summary>
    Sub Version_974_975()

        Dim MiNuevaVersion As String                                        'Version en ejecucion para modificar

        Dim VersionAct As Integer                                           'Version en ejecucion para modificar

        Dim Mis_Campos As String

        VersionAct = Val(Mid(MiVersion, 3, 3)) + 1

        MiNuevaVersion = Mid(MiVersion, 1, 2) & Format(VersionAct, "000")

        Sql("UPDATE VERSION SET VER = '" & "X" & MiVersion & "'", "", False, True)

        Depura("Actualizando versión " & MiVersion & " a " & MiNuevaVersion & " " & Datos_Catalogo_Usuario, False)

        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiNuevaVersion & ". Espere..."

        Cursor.Current = Cursors.WaitCursor

        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next

        '-- OPECPO  -------------------------------------------------------------'

        Mis_Campos = "ALTER TABLE OPECPO ADD ORDOPECPO VARCHAR(5)"

        ' If OPECPO were missing, this ALTER would fail and, while errors are skipped, the version
        ' would still advance without the column.
        Sql(Arregla_Sql(Mis_Campos), "", False, True)

        MiVersion = MiNuevaVersion

        Sql("UPDATE VERSION SET VER = '" & MiNuevaVersion & "'", "", False, True)

        Abriendo.Text = "Nueva versión " & MiNuevaVersion & " actualizada"

        Application.DoEvents()

    End Sub


    ''' <summary>
    ''' Adds two EAN-related columns to MODE with different widths, fifteen and two characters, then
    ''' moves the version up by one.
    ''' </summary>
    Sub Version_973_974()

        Dim MiNuevaVersion As String                                        'Version en ejecucion para modificar

        Dim VersionAct As Integer                                           'Version en ejecucion para modificar

        Dim Mis_Campos As String

        VersionAct = Val(Mid(MiVersion, 3, 3)) + 1

        MiNuevaVersion = Mid(MiVersion, 1, 2) & Format(VersionAct, "000")

        Sql("UPDATE VERSION SET VER = '" & "X" & MiVersion & "'", "", False, True)

        Depura("Actualizando versión " & MiVersion & " a " & MiNuevaVersion & " " & Datos_Catalogo_Usuario, False)

        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiNuevaVersion & ". Espere..."

        Cursor.Current = Cursors.WaitCursor

        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next

        '-- MODE  -------------------------------------------------------------'

        Mis_Campos = "ALTER TABLE MODE ADD EANPATMODE VARCHAR(15)"

        Sql(Arregla_Sql(Mis_Campos), "", False, True)

        Mis_Campos = "ALTER TABLE MODE ADD EANCALMODE CHAR(2)"

        Sql(Arregla_Sql(Mis_Campos), "", False, True)

        MiVersion = MiNuevaVersion

        Sql("UPDATE VERSION SET VER = '" & MiNuevaVersion & "'", "", False, True)

        Abriendo.Text = "Nueva versión " & MiNuevaVersion & " actualizada"

        Application.DoEvents()

    End Sub


    ''' <summary>
    ''' Creates the OPECPO table keyed on its code and adds two columns to OPE, then moves the
    ''' version up by one.
    ''' </summary>
    Sub Version_972_973()

        Dim MiNuevaVersion As String                                        'Version en ejecucion para modificar

        Dim VersionAct As Integer                                           'Version en ejecucion para modificar

        Dim Mis_Campos As String

        VersionAct = Val(Mid(MiVersion, 3, 3)) + 1

        MiNuevaVersion = Mid(MiVersion, 1, 2) & Format(VersionAct, "000")

        Sql("UPDATE VERSION SET VER = '" & "X" & MiVersion & "'", "", False, True)

        Depura("Actualizando versión " & MiVersion & " a " & MiNuevaVersion & " " & Datos_Catalogo_Usuario, False)

        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiNuevaVersion & ". Espere..."

        Cursor.Current = Cursors.WaitCursor

        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next

        '-- OPECPO  -------------------------------------------------------------'

        Mis_Campos = "CREATE TABLE OPECPO ( " &
                        "CODOPECPO INTEGER NOT NULL , " &
                        " CPOIOPECPO VARCHAR(8), " &
                        " CPOFOPECPO VARCHAR(8), " &
                        " OPEOPECPO INTEGER ) "

        ' Only the code column is NOT NULL, since it becomes the key; the range and operation
        ' columns accept nulls.
        Sql(Arregla_Sql(Mis_Campos), "", False, True)

        ' Same engine split as for DPCPREP: a clustered primary key on SQL Server, a unique index
        ' with the same name elsewhere.
        If SqlServer Then
            Sql("ALTER TABLE [OPECPO] WITH NOCHECK ADD CONSTRAINT [I_OPECPO] PRIMARY KEY CLUSTERED ([CODOPECPO]) ON [PRIMARY]", "", False, True)

        Else
            Sql("CREATE UNIQUE INDEX [I_OPECPO] ON [OPECPO]([CODOPECPO])", "", False, True)

        End If

        ' The OPE columns do not depend on OPECPO, so they are added even if the table creation
        ' above failed.
        Mis_Campos = "ALTER TABLE OPE ADD HORTRAOPE DECIMAL"

        Sql(Arregla_Sql(Mis_Campos), "", False, True)

        Mis_Campos = "ALTER TABLE OPE ADD HORNUMOPE INTEGER"

        Sql(Arregla_Sql(Mis_Campos), "", False, True)

        MiVersion = MiNuevaVersion

        Sql("UPDATE VERSION SET VER = '" & MiNuevaVersion & "'", "", False, True)

        Abriendo.Text = "Nueva versión " & MiNuevaVersion & " actualizada"

        Application.DoEvents()

    End Sub


    ''' <summary>
    ''' Adds two one-character flags to BAL and three columns to POR, then moves the version up by
    ''' one.
    ''' </summary>
    Sub Version_971_972()

        Dim MiNuevaVersion As String                                        'Version en ejecucion para modificar

        Dim VersionAct As Integer                                           'Version en ejecucion para modificar

        Dim Mis_Campos As String

        VersionAct = Val(Mid(MiVersion, 3, 3)) + 1

        MiNuevaVersion = Mid(MiVersion, 1, 2) & Format(VersionAct, "000")

        Sql("UPDATE VERSION SET VER = '" & "X" & MiVersion & "'", "", False, True)

        Depura("Actualizando versión " & MiVersion & " a " & MiNuevaVersion & " " & Datos_Catalogo_Usuario, False)

        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiNuevaVersion & ". Espere..."

        Cursor.Current = Cursors.WaitCursor

        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next

        '-- BAL -------------------------------------------------------------'

        Mis_Campos = "ALTER TABLE BAL ADD SERBAL CHAR(1)"

        Sql(Arregla_Sql(Mis_Campos), "", False, True)

        Mis_Campos = "ALTER TABLE BAL ADD GENFACBAL CHAR(1)"

        Sql(Arregla_Sql(Mis_Campos), "", False, True)

        '-- POR -------------------------------------------------------------'

        Mis_Campos = "ALTER TABLE POR ADD ALMIPOR INTEGER"

        ' ALMIPOR and ALMFPOR are a pair of integer columns added one after the other.
        Sql(Arregla_Sql(Mis_Campos), "", False, True)

        Mis_Campos = "ALTER TABLE POR ADD ALMFPOR INTEGER"

        Sql(Arregla_Sql(Mis_Campos), "", False, True)

        Mis_Campos = "ALTER TABLE POR ADD IMPCANPOR DECIMAL"

        Sql(Arregla_Sql(Mis_Campos), "", False, True)

        MiVersion = MiNuevaVersion

        Sql("UPDATE VERSION SET VER = '" & MiNuevaVersion & "'", "", False, True)

        Abriendo.Text = "Nueva versión " & MiNuevaVersion & " actualizada"

        Application.DoEvents()

    End Sub
    ''' <summary>
    ''' Adds EAN01MODE to EAN20MODE to MODE, each VARCHAR(15), written out one by one instead of
    ''' with the loop the 975_976 step uses.
    ''' </summary>
    Sub Version_970_971()

        Dim MiNuevaVersion As String                                        'Version en ejecucion para modificar

        Dim VersionAct As Integer                                           'Version en ejecucion para modificar

        Dim Mis_Campos As String

        VersionAct = Val(Mid(MiVersion, 3, 3)) + 1

        MiNuevaVersion = Mid(MiVersion, 1, 2) & Format(VersionAct, "000")

        Sql("UPDATE VERSION SET VER = '" & "X" & MiVersion & "'", "", False, True)

        Depura("Actualizando versión " & MiVersion & " a " & MiNuevaVersion & " " & Datos_Catalogo_Usuario, False)

        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiNuevaVersion & ". Espere..."

        Cursor.Current = Cursors.WaitCursor

        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next

        '-- MODE -------------------------------------------------------------'

        Mis_Campos = "ALTER TABLE MODE ADD EAN01MODE VARCHAR(15)"

        ' Every column gets its own Sql call, so one failure skipped under Iniciando7 does not
        ' prevent the remaining nineteen from being added.
        Sql(Arregla_Sql(Mis_Campos), "", False, True)

        Mis_Campos = "ALTER TABLE MODE ADD EAN02MODE VARCHAR(15)"

        Sql(Arregla_Sql(Mis_Campos), "", False, True)

        Mis_Campos = "ALTER TABLE MODE ADD EAN03MODE VARCHAR(15)"

        Sql(Arregla_Sql(Mis_Campos), "", False, True)

        Mis_Campos = "ALTER TABLE MODE ADD EAN04MODE VARCHAR(15)"

        Sql(Arregla_Sql(Mis_Campos), "", False, True)

        Mis_Campos = "ALTER TABLE MODE ADD EAN05MODE VARCHAR(15)"

        Sql(Arregla_Sql(Mis_Campos), "", False, True)

        Mis_Campos = "ALTER TABLE MODE ADD EAN06MODE VARCHAR(15)"

        Sql(Arregla_Sql(Mis_Campos), "", False, True)

        Mis_Campos = "ALTER TABLE MODE ADD EAN07MODE VARCHAR(15)"

        Sql(Arregla_Sql(Mis_Campos), "", False, True)

        Mis_Campos = "ALTER TABLE MODE ADD EAN08MODE VARCHAR(15)"

        Sql(Arregla_Sql(Mis_Campos), "", False, True)

        Mis_Campos = "ALTER TABLE MODE ADD EAN09MODE VARCHAR(15)"

        Sql(Arregla_Sql(Mis_Campos), "", False, True)

        Mis_Campos = "ALTER TABLE MODE ADD EAN10MODE VARCHAR(15)"

        Sql(Arregla_Sql(Mis_Campos), "", False, True)

        Mis_Campos = "ALTER TABLE MODE ADD EAN11MODE VARCHAR(15)"

        Sql(Arregla_Sql(Mis_Campos), "", False, True)

        Mis_Campos = "ALTER TABLE MODE ADD EAN12MODE VARCHAR(15)"

        Sql(Arregla_Sql(Mis_Campos), "", False, True)

        Mis_Campos = "ALTER TABLE MODE ADD EAN13MODE VARCHAR(15)"

        Sql(Arregla_Sql(Mis_Campos), "", False, True)

        Mis_Campos = "ALTER TABLE MODE ADD EAN14MODE VARCHAR(15)"

        Sql(Arregla_Sql(Mis_Campos), "", False, True)

        Mis_Campos = "ALTER TABLE MODE ADD EAN15MODE VARCHAR(15)"

        Sql(Arregla_Sql(Mis_Campos), "", False, True)

        Mis_Campos = "ALTER TABLE MODE ADD EAN16MODE VARCHAR(15)"

        Sql(Arregla_Sql(Mis_Campos), "", False, True)

        Mis_Campos = "ALTER TABLE MODE ADD EAN17MODE VARCHAR(15)"

        Sql(Arregla_Sql(Mis_Campos), "", False, True)

        Mis_Campos = "ALTER TABLE MODE ADD EAN18MODE VARCHAR(15)"

        Sql(Arregla_Sql(Mis_Campos), "", False, True)

        Mis_Campos = "ALTER TABLE MODE ADD EAN19MODE VARCHAR(15)"

        Sql(Arregla_Sql(Mis_Campos), "", False, True)

        Mis_Campos = "ALTER TABLE MODE ADD EAN20MODE VARCHAR(15)"

        Sql(Arregla_Sql(Mis_Campos), "", False, True)

        ' The version changes only once, after all twenty columns, so the step counts as a single
        ' increment.
        MiVersion = MiNuevaVersion

        Sql("UPDATE VERSION SET VER = '" & MiNuevaVersion & "'", "", False, True)

        Abriendo.Text = "Nueva versión " & MiNuevaVersion & " actualizada"

        Application.DoEvents()


    End Sub

    ''' <summary>
    ''' Adds two quantity columns to CLA and a cost column to CLN, all declared with explicit
    ''' precision, then moves the version up by one.
    ''' </summary>
    Sub Version_969_970()


        Dim MiNuevaVersion As String                                        'Version en ejecucion para modificar

        Dim VersionAct As Integer                                           'Version en ejecucion para modificar

        Dim Mis_Campos As String

        VersionAct = Val(Mid(MiVersion, 3, 3)) + 1

        MiNuevaVersion = Mid(MiVersion, 1, 2) & Format(VersionAct, "000")

        Sql("UPDATE VERSION SET VER = '" & "X" & MiVersion & "'", "", False, True)

        Depura("Actualizando versión " & MiVersion & " a " & MiNuevaVersion & " " & Datos_Catalogo_Usuario, False)

        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiNuevaVersion & ". Espere..."

        Cursor.Current = Cursors.WaitCursor

        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next

        '--  CLA -----------------------------------------------------------------------------------------------'

        Mis_Campos = "ALTER TABLE CLA ADD CANMAXCLA DECIMAL(16,9)"

        ' DECIMAL(16,9) allows sixteen digits, nine of them after the decimal point, so the
        ' largest whole part is seven digits.
        Sql(Arregla_Sql(Mis_Campos), "", False, True)

        Mis_Campos = "ALTER TABLE CLA ADD CANVENCLA DECIMAL(16,9)"

        Sql(Arregla_Sql(Mis_Campos), "", False, True)

        '--  CLN -----------------------------------------------------------------------------------------------'

        Mis_Campos = "ALTER TABLE CLN ADD COSTRACLN DECIMAL(16,9)"

        ' Uses the same precision as the CLA columns above.
        Sql(Arregla_Sql(Mis_Campos), "", False, True)

        ' Like every step, MiVersion is updated before the table so that the next step in the
        ' sequence starts from this result.
        MiVersion = MiNuevaVersion

        Sql("UPDATE VERSION SET VER = '" & MiNuevaVersion & "'", "", False, True)

        Abriendo.Text = "Nueva versión " & MiNuevaVersion & " actualizada"

        ' Lets the form repaint the final message before the caller moves on to the next step.
        Application.DoEvents()

    End Sub

End Class
