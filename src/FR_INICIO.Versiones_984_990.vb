' Partial form code that upgrades the database schema one version step per method, each applying a
' small set of DDL changes and then stamping the new version. Every method reads the shared
' MiVersion to work out its target, so the target comes from the current value and not from the
' method's name. The VERSION row is set to "X" plus the current version first and only moved to
' the new version at the end. MiVersion is then advanced, so calling the methods in ascending
' order chains the steps. The Abriendo label shows progress and the SqlServer flag picks the SQL
' dialect where the engines differ.
Partial Public Class FR_INICIO
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Adds 80 VARCHAR(15) columns to MODE for EAN128 codes, only when SqlServer is set, then
    ''' advances the version by one.
    ''' </summary>
    Public Sub Version_989_990()
        Dim VersionNueva As String
        Dim int_VersionNum As Integer
        ' Characters three to five of MiVersion are read as a number and incremented; the first
        ' two characters are kept. For example, a version whose characters three to five are "989"
        ' yields 990, and Format pads it back to "990".
        int_VersionNum = CInt(Val(Mid(MiVersion, 3, 3)) + 1)
        VersionNueva = Mid(MiVersion, 1, 2) & Format(int_VersionNum, "000")
        ' The VERSION row holds the old version with an X prefix while the steps run, and keeps
        ' that prefix until the final update at the end of the method replaces it.
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        ' Logs the step together with whatever Datos_Catalogo_Usuario returns, so each upgrade can
        ' be traced per catalogue and user.
        Depura("Actualizando versión " & MiVersion & " a " & VersionNueva & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & VersionNueva & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        ' Lets pending window messages run so the label text and wait cursor show before the
        ' schema statements start.
        Application.DoEvents()
        Dim SentenciaSql As String
        'SQL SERVER> CAMPOS PARA LA EAN128. USADO PARA LA COMERCIALIZADORA
        If Iniciando7 Then On Error Resume Next
        ' On other engines no EAN columns are added, but the version is still advanced below.
        If SqlServer Then
            Dim i As Int16
            ' Each pass adds twenty columns named EAN, the pass number, a two-digit index and
            ' MODE. For example, pass 2 adds EAN201MODE through EAN220MODE, and four passes give
            ' 80 columns in all.
            For i = 1 To 4
                SentenciaSql = "ALTER TABLE MODE ADD EAN" & i & "01MODE VARCHAR(15)"
                Sql(Arregla_Sql(SentenciaSql), "", False, True)
                SentenciaSql = "ALTER TABLE MODE ADD EAN" & i & "02MODE VARCHAR(15)"
                Sql(Arregla_Sql(SentenciaSql), "", False, True)
                SentenciaSql = "ALTER TABLE MODE ADD EAN" & i & "03MODE VARCHAR(15)"
                Sql(Arregla_Sql(SentenciaSql), "", False, True)
                SentenciaSql = "ALTER TABLE MODE ADD EAN" & i & "04MODE VARCHAR(15)"
                Sql(Arregla_Sql(SentenciaSql), "", False, True)
                SentenciaSql = "ALTER TABLE MODE ADD EAN" & i & "05MODE VARCHAR(15)"
                Sql(Arregla_Sql(SentenciaSql), "", False, True)
                SentenciaSql = "ALTER TABLE MODE ADD EAN" & i & "06MODE VARCHAR(15)"
                Sql(Arregla_Sql(SentenciaSql), "", False, True)
                SentenciaSql = "ALTER TABLE MODE ADD EAN" & i & "07MODE VARCHAR(15)"
                Sql(Arregla_Sql(SentenciaSql), "", False, True)
                SentenciaSql = "ALTER TABLE MODE ADD EAN" & i & "08MODE VARCHAR(15)"
                Sql(Arregla_Sql(SentenciaSql), "", False, True)
                SentenciaSql = "ALTER TABLE MODE ADD EAN" & i & "09MODE VARCHAR(15)"
                Sql(Arregla_Sql(SentenciaSql), "", False, True)
                SentenciaSql = "ALTER TABLE MODE ADD EAN" & i & "10MODE VARCHAR(15)"
                Sql(Arregla_Sql(SentenciaSql), "", False, True)
                SentenciaSql = "ALTER TABLE MODE ADD EAN" & i & "11MODE VARCHAR(15)"
                Sql(Arregla_Sql(SentenciaSql), "", False, True)
                SentenciaSql = "ALTER TABLE MODE ADD EAN" & i & "12MODE VARCHAR(15)"
                Sql(Arregla_Sql(SentenciaSql), "", False, True)
                SentenciaSql = "ALTER TABLE MODE ADD EAN" & i & "13MODE VARCHAR(15)"
                Sql(Arregla_Sql(SentenciaSql), "", False, True)
                SentenciaSql = "ALTER TABLE MODE ADD EAN" & i & "14MODE VARCHAR(15)"
                Sql(Arregla_Sql(SentenciaSql), "", False, True)
                SentenciaSql = "ALTER TABLE MODE ADD EAN" & i & "15MODE VARCHAR(15)"
                Sql(Arregla_Sql(SentenciaSql), "", False, True)
                SentenciaSql = "ALTER TABLE MODE ADD EAN" & i & "16MODE VARCHAR(15)"
                Sql(Arregla_Sql(SentenciaSql), "", False, True)
                SentenciaSql = "ALTER TABLE MODE ADD EAN" & i & "17MODE VARCHAR(15)"
                Sql(Arregla_Sql(SentenciaSql), "", False, True)
                SentenciaSql = "ALTER TABLE MODE ADD EAN" & i & "18MODE VARCHAR(15)"
                Sql(Arregla_Sql(SentenciaSql), "", False, True)
                SentenciaSql = "ALTER TABLE MODE ADD EAN" & i & "19MODE VARCHAR(15)"
                Sql(Arregla_Sql(SentenciaSql), "", False, True)
                SentenciaSql = "ALTER TABLE MODE ADD EAN" & i & "20MODE VARCHAR(15)"
                Sql(Arregla_Sql(SentenciaSql), "", False, True)
            Next
        End If

        'Quitar la X para empezar (X0.99.889) ejecuciones desde 0.99.890
        MiVersion = VersionNueva
        ' This runs after every ALTER. When Iniciando7 makes errors resume, the version is stamped
        ' even if some columns could not be added.
        Sql("UPDATE VERSION SET VER = '" & VersionNueva & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & VersionNueva & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Creates CFAC, with one row per CODCFAC, and DFAC, with lines keyed by CODDFAC and LINDFAC,
    ''' then advances the version.
    ''' </summary>
    Public Sub Version_988_989()
        Dim VersionNueva As String
        Dim int_VersionNum As Integer
        int_VersionNum = CInt(Val(Mid(MiVersion, 3, 3)) + 1)
        VersionNueva = Mid(MiVersion, 1, 2) & Format(int_VersionNum, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & VersionNueva & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & VersionNueva & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        Dim SentenciaSql As String
        'CONTROL DE FACTURAS COBRADAS
        If Iniciando7 Then On Error Resume Next
        ' All five CFAC columns are NOT NULL, so any insert must supply each of them.
        SentenciaSql = "CREATE TABLE CFAC ( CODCFAC INTEGER NOT NULL , " &
                                    " EORCFAC CHAR(1) NOT NULL , " &
                                    " CUECFAC VARCHAR(10) NOT NULL , " &
                                    " TIPCFAC CHAR(1) NOT NULL , " &
                                    " BOTCFAC CHAR(1) NOT NULL )"
        Sql(Arregla_Sql(SentenciaSql), "", False, True)

        ' The key statements use bracketed names and skip Arregla_Sql. SQL Server gets a clustered
        ' primary key, and other engines get a unique index on the same column.
        If SqlServer Then
            Sql("ALTER TABLE [CFAC] WITH NOCHECK ADD CONSTRAINT [I_CFAC] PRIMARY KEY CLUSTERED ([CODCFAC]) ON [PRIMARY]", "", False, True)
        Else
            Sql("CREATE UNIQUE INDEX [I_CFAC] ON [CFAC]([CODCFAC])", "", False, True)
        End If

        ' Only the first five DFAC columns are required. The amount, collection and CAS fields may
        ' be left null until they are filled.
        SentenciaSql = "CREATE TABLE DFAC ( CODDFAC INTEGER NOT NULL , " &
                                    " LINDFAC INTEGER NOT NULL , " &
                                    " FECDFAC DATE NOT NULL , " &
                                    " CUEDFAC VARCHAR(10) NOT NULL , " &
                                    " JUSDFAC VARCHAR(30) NOT NULL , " &
                                    " AMPDFAC VARCHAR(35) NOT NULL , " &
                                    " IMP1DFAC DECIMAL, " &
                                    " IMP2DFAC DECIMAL, " &
                                    " IMP3DFAC DECIMAL, " &
                                    " COBDFAC CHAR(1), " &
                                    " FCODFAC DATE, " &
                                    " ASICASDFAC INTEGER, " &
                                    " NUMCASDFAC INTEGER )"
        Sql(Arregla_Sql(SentenciaSql), "", False, True)
        ' The key is the pair of CODDFAC and LINDFAC, so line numbers may repeat across different
        ' CODDFAC values but not within one.
        If SqlServer Then
            Sql("ALTER TABLE [DFAC] WITH NOCHECK ADD CONSTRAINT [I_DFAC] PRIMARY KEY CLUSTERED ([CODDFAC],[LINDFAC]) ON [PRIMARY]", "", False, True)
        Else
            Sql("CREATE UNIQUE INDEX [I_DFAC] ON [DFAC]([CODDFAC],[LINDFAC])", "", False, True)
        End If

        'Quitar la X para empezar (X0.99.889) ejecuciones desde 0.99.890
        MiVersion = VersionNueva
        Sql("UPDATE VERSION SET VER = '" & VersionNueva & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & VersionNueva & " actualizada"
        Application.DoEvents()


    End Sub

    ''' <summary>
    ''' Adds selection, agent, signature, size and data-protection columns, then backfills the
    ''' selection flags and advances the version.
    ''' </summary>
    Public Sub Version_987_988()
        Dim VersionNueva As String
        Dim int_VersionNum As Integer
        int_VersionNum = CInt(Val(Mid(MiVersion, 3, 3)) + 1)
        VersionNueva = Mid(MiVersion, 1, 2) & Format(int_VersionNum, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & VersionNueva & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & VersionNueva & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        Dim SentenciaSql As String
        If Iniciando7 Then On Error Resume Next
        'CLP: obligatorio
        SentenciaSql = "ALTER TABLE CLP ADD SELCLP CHAR(1)"
        ' SELCLP and SELPRP must exist before the later updates, which set them to 'S' only where
        ' they are still null.
        Sql(Arregla_Sql(SentenciaSql), "", False, True)
        'PRP: obligatorio
        SentenciaSql = "ALTER TABLE PRP ADD SELPRP CHAR(1)"
        Sql(Arregla_Sql(SentenciaSql), "", False, True)
        ' AGEUSU: Código de agente para usuario
        SentenciaSql = "ALTER TABLE USU ADD AGEUSU INTEGER"
        Sql(Arregla_Sql(SentenciaSql), "", False, True)
        ' FIRMA3WCPE: Firma adicional de la carta de porte
        SentenciaSql = "ALTER TABLE WCPE ADD FIRMA3WCPE MEMO"
        Sql(Arregla_Sql(SentenciaSql), "", False, True)
        'DIXWDPE: Medida x
        SentenciaSql = "ALTER TABLE WDPE ADD DIXWDPE DECIMAL"
        Sql(Arregla_Sql(SentenciaSql), "", False, True)
        'DIYWDPE: Medida y
        SentenciaSql = "ALTER TABLE WDPE ADD DIYWDPE DECIMAL"
        Sql(Arregla_Sql(SentenciaSql), "", False, True)
        'DIZWDPE: Medida z
        SentenciaSql = "ALTER TABLE WDPE ADD DIZWDPE DECIMAL"
        Sql(Arregla_Sql(SentenciaSql), "", False, True)
        'CLI/PRO: Ley de protección de datos
        If SqlServer Then
            ' On SQL Server the NOT NULL DEFAULT gives existing CLI and PRO rows 'N' when the
            ' column is added.
            SentenciaSql = "ALTER TABLE CLI ADD LOPDCLI CHAR(1) NOT NULL DEFAULT 'N'"
            Sql(Arregla_Sql(SentenciaSql), "", False, True)
            SentenciaSql = "ALTER TABLE PRO ADD LOPDPRO CHAR(1) NOT NULL DEFAULT 'N'"
            Sql(Arregla_Sql(SentenciaSql), "", False, True)
        Else
            ' On other engines the column is nullable with no default, so existing rows keep null,
            ' and nothing below backfills LOPDCLI or LOPDPRO.
            SentenciaSql = "ALTER TABLE CLI ADD LOPDCLI CHAR(1)"
            Sql(Arregla_Sql(SentenciaSql), "", False, True)
            SentenciaSql = "ALTER TABLE PRO ADD LOPDPRO CHAR(1)"
            Sql(Arregla_Sql(SentenciaSql), "", False, True)
        End If
        'CLP: SELEC
        Sql("UPDATE CLP SET SELCLP = 'S' WHERE SELCLP IS NULL", "", False, True)
        'PRP: SELEC
        Sql("UPDATE PRP SET SELPRP = 'S' WHERE SELPRP IS NULL", "", False, True)

        'Quitar la X para empezar (X0.99.889) ejecuciones desde 0.99.890
        MiVersion = VersionNueva
        ' MiVersion has already been advanced, so a later step started in the same run derives its
        ' target from this new value.
        Sql("UPDATE VERSION SET VER = '" & VersionNueva & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & VersionNueva & " actualizada"
        Application.DoEvents()


    End Sub

    ''' <summary>
    ''' Adds two MEMO signature columns to WCPE and advances the version. Each ALTER is sent on its
    ''' own, so when errors resume, a failure on the first does not stop the second.
    ''' </summary>
    Public Sub Version_986_987()
        Dim VersionNueva As String
        Dim int_VersionNum As Integer
        int_VersionNum = CInt(Val(Mid(MiVersion, 3, 3)) + 1)
        VersionNueva = Mid(MiVersion, 1, 2) & Format(int_VersionNum, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & VersionNueva & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & VersionNueva & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        Dim SentenciaSql As String
        If Iniciando7 Then On Error Resume Next
        SentenciaSql = "ALTER TABLE WCPE ADD FIRMA1WCPE MEMO"
        Sql(Arregla_Sql(SentenciaSql), "", False, True)

        SentenciaSql = "ALTER TABLE WCPE ADD FIRMA2WCPE MEMO"
        Sql(Arregla_Sql(SentenciaSql), "", False, True)
        'Quitar la X para empezar (X0.99.889) ejecuciones desde 0.99.890
        MiVersion = VersionNueva
        Sql("UPDATE VERSION SET VER = '" & VersionNueva & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & VersionNueva & " actualizada"
        Application.DoEvents()


    End Sub

    ''' <summary>
    ''' Adds a single MEMO column, FIRMAWCPE, to WCPE and advances the version. The statement goes
    ''' through Arregla_Sql like the other column changes.
    ''' </summary>
    Public Sub Version_985_986()
        Dim VersionNueva As String
        Dim int_VersionNum As Integer
        int_VersionNum = CInt(Val(Mid(MiVersion, 3, 3)) + 1)
        VersionNueva = Mid(MiVersion, 1, 2) & Format(int_VersionNum, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & VersionNueva & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & VersionNueva & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        Dim SentenciaSql As String
        'FIRMAWCPE: texto con firmas cartas de porte
        If Iniciando7 Then On Error Resume Next
        SentenciaSql = "ALTER TABLE WCPE ADD FIRMAWCPE MEMO"
        Sql(Arregla_Sql(SentenciaSql), "", False, True)

        'Quitar la X para empezar (X0.99.889) ejecuciones desde 0.99.890
        MiVersion = VersionNueva
        ' As in every step, the plain new version overwrites the X-marked value written at the
        ' start of the method.
        Sql("UPDATE VERSION SET VER = '" & VersionNueva & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & VersionNueva & " actualizada"
        Application.DoEvents()


    End Sub
    ''' <summary>
    ''' Removes ACTAOPE from OPE and adds ACIOPE, then advances the version.
    ''' </summary>
    Public Sub Version_984_985()
        Dim VersionNueva As String
        Dim int_VersionNum As Integer
        int_VersionNum = CInt(Val(Mid(MiVersion, 3, 3)) + 1)
        VersionNueva = Mid(MiVersion, 1, 2) & Format(int_VersionNum, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & VersionNueva & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & VersionNueva & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        Dim SentenciaSql As String
        'ACTAOPE: Sin utilidad. Borrar. Perfecto justificante NO disponible
        'ACIOPE: Imprimir acta independiente como factura.
        If Iniciando7 Then On Error Resume Next
        ' If the column is already gone, this statement fails. When Iniciando7 is set, execution
        ' resumes at the next statement, so ACIOPE is still added.
        SentenciaSql = "ALTER TABLE OPE DROP COLUMN ACTAOPE"
        Sql(Arregla_Sql(SentenciaSql), "", False, True)

        ' ACIOPE is nullable with no default, so existing OPE rows start with null in it.
        SentenciaSql = "ALTER TABLE OPE ADD ACIOPE CHAR(1)"
        Sql(Arregla_Sql(SentenciaSql), "", False, True)
        'Quitar la X para empezar (X0.99.889) ejecuciones desde 0.99.890
        MiVersion = VersionNueva
        ' Once written, the non-prefixed value marks this step as finished in the VERSION row.
        Sql("UPDATE VERSION SET VER = '" & VersionNueva & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & VersionNueva & " actualizada"
        Application.DoEvents()


    End Sub

End Class
