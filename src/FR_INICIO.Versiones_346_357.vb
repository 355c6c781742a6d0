' Schema upgrade steps that move a company database forward one version at a time, each adding
' columns, tables, a view or seed rows. Every step reads the shared MiVersion, keeps its first two
' characters and adds one to the three-digit number after them, so the steps are chained in
' ascending order and each relies on the previous one having updated MiVersion. While a step runs,
' the VERSION table holds the old version with an X in front, and it is overwritten with the new
' number only after the step's statements are issued. The SqlServer flag chooses between
' engine-specific statements, and Iniciando7 decides whether failing statements are skipped or
' raised.
Imports Gma.QrCodeNet.Encoding

Partial Public Class FR_INICIO
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' The target version comes from MiVersion, not from this method's name, so calling it out of
    ''' order would still just add one to whatever MiVersion holds.
    ''' </summary>
    Sub Version_356_357()
        Dim VersionNueva As String
        Dim Cab As String
        Dim Nume As Integer

        ' Characters 3 to 5 of MiVersion are read as the step number: a version whose characters 3
        ' to 5 are 356 gives Nume 357, and VersionNueva keeps the same two leading characters
        ' followed by 357. Val returns 0 on non-digits, giving 001, and 999 would give the
        ' four-digit 1000.
        Nume = Val(Mid(MiVersion, 3, 3)) + 1
        VersionNueva = Mid(MiVersion, 1, 2) & Format(Nume, "000")
        ' The X prefix marks the database as mid-upgrade; if a statement raises before the final
        ' UPDATE, the stored version stays X-prefixed instead of naming either version.
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")
        Depura("Actualizando versión " & MiVersion & " a " & VersionNueva & " " & Datos_Catalogo_Usuario)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & VersionNueva & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        ' DoEvents lets the form repaint the label and the wait cursor before the blocking SQL
        ' starts.
        Application.DoEvents()
        If Iniciando7 Then
            ' Once executed, On Error Resume Next covers the rest of the procedure, so failing
            ' statements, such as adding a column that already exists on a rerun, are skipped.
            ' When Iniciando7 is false, the first error leaves the method and the final version
            ' write never happens.
            On Error Resume Next
        End If
        If SqlServer Then
            ' SQL Server gets DEFAULT 0, so existing rows receive a value for the NOT NULL column;
            ' the other branch states no default.
            Cab = "ALTER TABLE INM ADD IMPINM_0 DECIMAL NOT NULL DEFAULT 0"
            Sql(Arregla_Sql(Cab))
        Else
            Cab = "ALTER TABLE INM ADD IMPINM_0 DECIMAL NOT NULL"
            Sql(Arregla_Sql(Cab))
        End If
        ' MiVersion changes in memory before the table is written, so the next step in the chain
        ' reads the new number even if the VERSION write is skipped under Resume Next.
        MiVersion = VersionNueva
        ' Writing the plain new number replaces the X-prefixed marker and closes the step.
        Sql("UPDATE VERSION SET VER = '" & VersionNueva & "'")
        Abriendo.Text = "Nueva versión " & VersionNueva & " actualizada"
        Application.DoEvents()
    End Sub

    Sub Version_355_356()
        Dim VersionNueva As String
        Dim Clave As String
        Dim Nume As Integer

        Nume = Val(Mid(MiVersion, 3, 3)) + 1
        VersionNueva = Mid(MiVersion, 1, 2) & Format(Nume, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")
        Depura("Actualizando versión " & MiVersion & " a " & VersionNueva & " " & Datos_Catalogo_Usuario)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & VersionNueva & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then
            On Error Resume Next
        End If

        If SqlServer Then
            Clave = "VI_DIARIO"
            ' Dropping any existing view of that name first lets the step be rerun without CREATE
            ' VIEW failing. The view is built only on SQL Server; other engines just advance the
            ' version.
            Sql("IF EXISTS (SELECT NAME FROM SYSOBJECTS WHERE NAME = '" & Clave & "' AND TYPE = 'V') DROP VIEW " & Clave)
            ' The CASE signs the amount by COADAS: an IMPDAS of 100 with D stays 100 and with H
            ' becomes -100, and any other code yields NULL because there is no ELSE. The inner
            ' join keeps only DAS lines whose TIPDAS and ASIDAS match a CAS header.
            Sql("CREATE VIEW " & Clave & " AS " &
                "SELECT TIPDAS, ASIDAS, LINDAS, DIADAS, CUEDAS, NOMDAS, FECDAS, COADAS, CONDAS, AMPDAS, JUSDAS,  " &
                "CASE COADAS WHEN 'D' THEN IMPDAS WHEN 'H' THEN -IMPDAS END " &
                "AS IMPDAS, QUEDAS, IVADAS, PUNDAS, DOCCAS, EORCAS, NUMCAS, JUSCAS, CLACAS, USUCAS, DECCAS, " &
                "ASIORDCAS, NUMORDCAS " &
                "FROM DAS INNER JOIN CAS " &
                "ON DAS.TIPDAS = CAS.TIPCAS AND DAS.ASIDAS = CAS.ASICAS ")
        End If

        MiVersion = VersionNueva
        Sql("UPDATE VERSION SET VER = '" & VersionNueva & "'")
        Abriendo.Text = "Nueva versión " & VersionNueva & " actualizada"
        Application.DoEvents()
    End Sub

    Sub Version_354_355()
        Dim VersionNueva As String
        Dim Cab As String
        Dim Nume As Integer

        Nume = Val(Mid(MiVersion, 3, 3)) + 1
        VersionNueva = Mid(MiVersion, 1, 2) & Format(Nume, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")
        Depura("Actualizando versión " & MiVersion & " a " & VersionNueva & " " & Datos_Catalogo_Usuario)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & VersionNueva & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then
            On Error Resume Next
        End If
        If SqlServer Then
            ' Both MCA integer columns are added NOT NULL, and only the SQL Server form supplies
            ' DEFAULT 0 for rows already present.
            Cab = "ALTER TABLE MCA ADD ASIMCA INTEGER NOT NULL DEFAULT 0"
            Sql(Arregla_Sql(Cab))
            Cab = "ALTER TABLE MCA ADD ASFMCA INTEGER NOT NULL DEFAULT 0"
            Sql(Arregla_Sql(Cab))
        Else
            Cab = "ALTER TABLE MCA ADD ASIMCA INTEGER NOT NULL"
            Sql(Arregla_Sql(Cab))
            Cab = "ALTER TABLE MCA ADD ASFMCA INTEGER NOT NULL"
            Sql(Arregla_Sql(Cab))
        End If
        MiVersion = VersionNueva
        Sql("UPDATE VERSION SET VER = '" & VersionNueva & "'")
        Abriendo.Text = "Nueva versión " & VersionNueva & " actualizada"
        Application.DoEvents()
    End Sub

    Sub Version_353_354()
        Dim VersionNueva As String
        Dim Cab As String
        Dim Nume As Integer

        Nume = Val(Mid(MiVersion, 3, 3)) + 1
        VersionNueva = Mid(MiVersion, 1, 2) & Format(Nume, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")
        Depura("Actualizando versión " & MiVersion & " a " & VersionNueva & " " & Datos_Catalogo_Usuario)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & VersionNueva & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then
            On Error Resume Next
        End If
        ' These two MCA columns are nullable and added the same way on every engine, so no
        ' SqlServer branch is needed.
        Cab = "ALTER TABLE MCA ADD EORMCA CHAR(1)"
        Sql(Arregla_Sql(Cab))
        Cab = "ALTER TABLE MCA ADD SREMCA CHAR(20)"
        Sql(Arregla_Sql(Cab))
        MiVersion = VersionNueva
        Sql("UPDATE VERSION SET VER = '" & VersionNueva & "'")
        Abriendo.Text = "Nueva versión " & VersionNueva & " actualizada"
        Application.DoEvents()
    End Sub

    Sub Version_352_353()
        Dim VersionNueva As String
        Dim Cab As String
        Dim Clave As String
        Dim Nume As Integer

        Nume = Val(Mid(MiVersion, 3, 3)) + 1
        VersionNueva = Mid(MiVersion, 1, 2) & Format(Nume, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")
        Depura("Actualizando versión " & MiVersion & " a " & VersionNueva & " " & Datos_Catalogo_Usuario)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & VersionNueva & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then
            On Error Resume Next
        End If
        ' MCA is created here, and the two later steps only add columns to it, so they depend on
        ' this step having run first.
        Cab = "CREATE TABLE MCA ( " &
            "CODMCA INTEGER NOT NULL , " &
            " FECMCA DATE NOT NULL, " &
            " CAJMCA INTEGER NOT NULL , " &
            " USUMCA CHAR(10) NOT NULL , " &
            " EMPMCA CHAR(10) , " &
            " CLAMCA CHAR(3) NOT NULL , " &
            " CPTMCA CHAR(35) , " &
            " IMPMCA DECIMAL NOT NULL , " &
            " HORMCA DECIMAL NOT NULL , " &
            " CTRMCA INTEGER NOT NULL , " &
            " DOCMCA CHAR(3) , " &
            " TIPMCA CHAR(3) , " &
            " NUMMCA INTEGER , " &
            " NRCMCA INTEGER , " &
            " BDEMCA CHAR(12) )  "
        Sql(Arregla_Sql(Cab))
        If SqlServer Then
            ' CODMCA becomes the unique key, as a clustered primary key on SQL Server and as a
            ' unique index elsewhere, so duplicate CODMCA values are rejected on either engine.
            Clave = "ALTER TABLE [MCA] WITH NOCHECK ADD CONSTRAINT [I_MCA] PRIMARY KEY CLUSTERED ([CODMCA]) ON [PRIMARY]"
            Sql(Clave)
        Else
            Clave = "CREATE UNIQUE INDEX [I_MCA] ON [MCA]([CODMCA])"
            Sql(Clave)
        End If
        MiVersion = VersionNueva
        Sql("UPDATE VERSION SET VER = '" & VersionNueva & "'")
        Abriendo.Text = "Nueva versión " & VersionNueva & " actualizada"
        Application.DoEvents()
    End Sub

    Sub Version_351_352()
        Dim VersionNueva As String
        Dim Cab As String
        Dim Clave As String
        Dim Nume As Integer
        Dim Seleccion As System.Data.DataSet

        Nume = Val(Mid(MiVersion, 3, 3)) + 1
        VersionNueva = Mid(MiVersion, 1, 2) & Format(Nume, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")
        Depura("Actualizando versión " & MiVersion & " a " & VersionNueva & " " & Datos_Catalogo_Usuario)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & VersionNueva & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then
            On Error Resume Next
        End If
        ' The three CFP columns are nullable, so existing rows keep NULL in them.
        Cab = "ALTER TABLE CFP ADD TOOCFP DECIMAL"
        Sql(Arregla_Sql(Cab))
        Cab = "ALTER TABLE CFP ADD FEOCFP DATE"
        Sql(Arregla_Sql(Cab))
        Cab = "ALTER TABLE CFP ADD NUOCFP INT"
        Sql(Arregla_Sql(Cab))

        Clave = "SELECT * FROM ACU WHERE DRNACU = 995"
        Seleccion = Datos.Sel(Clave, "", "", False, False, "", "", False)
        ' The ACU row with DRNACU 995 is inserted with NUMACU 0 only when none exists, so
        ' rerunning the step never duplicates it.
        If Seleccion.Tables(0).Rows.Count = 0 Then
            Sql("INSERT INTO ACU (NUMACU,DESACU,DRNACU) VALUES (0,'SERIE-CRP-R',995)")
        End If
        Clave = "SELECT * FROM ACU WHERE DRNACU = 996"
        Seleccion = Datos.Sel(Clave, "", "", False, False, "", "", False)
        ' Same check-then-insert for DRNACU 996.
        If Seleccion.Tables(0).Rows.Count = 0 Then
            Sql("INSERT INTO ACU (NUMACU,DESACU,DRNACU) VALUES (0,'SERIE-CFP-R',996)")
        End If

        MiVersion = VersionNueva
        Sql("UPDATE VERSION SET VER = '" & VersionNueva & "'")
        Abriendo.Text = "Nueva versión " & VersionNueva & " actualizada"
        Application.DoEvents()
    End Sub

    Sub Version_350_351()
        Dim VersionNueva As String
        Dim Cab As String
        Dim Nume As Integer

        Nume = Val(Mid(MiVersion, 3, 3)) + 1
        VersionNueva = Mid(MiVersion, 1, 2) & Format(Nume, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")
        Depura("Actualizando versión " & MiVersion & " a " & VersionNueva & " " & Datos_Catalogo_Usuario)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & VersionNueva & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then
            On Error Resume Next
        End If

        ' This runs only when Empresa("IXBERIX") is true, and before the TC1 changes.
        If Empresa("IXBERIX") Then
            Version8.Comprobaciones_V8()
        End If
        If SqlServer Then
            ' On SQL Server the defaults fill existing TC1 rows: DPRTC1 with 0, HPRTC1 with
            ' 9999999, DCATTC1 with an empty string and HCATTC1 with 'zzzzz'.
            Cab = "ALTER TABLE TC1 ADD DPRTC1 INT NOT NULL DEFAULT 0"
            Sql(Arregla_Sql(Cab))
            Cab = "ALTER TABLE TC1 ADD HPRTC1 INT NOT NULL DEFAULT 9999999"
            Sql(Arregla_Sql(Cab))
            Cab = "ALTER TABLE TC1 ADD DCATTC1 CHAR(5) NOT NULL DEFAULT ''"
            Sql(Arregla_Sql(Cab))
            Cab = "ALTER TABLE TC1 ADD HCATTC1 CHAR(5) NOT NULL DEFAULT 'zzzzz'"
            Sql(Arregla_Sql(Cab))
        Else
            Cab = "ALTER TABLE TC1 ADD DPRTC1 INT"
            Sql(Arregla_Sql(Cab))
            Cab = "ALTER TABLE TC1 ADD HPRTC1 INT"
            Sql(Arregla_Sql(Cab))
            Cab = "ALTER TABLE TC1 ADD DCATTC1 CHAR(5)"
            Sql(Arregla_Sql(Cab))
            Cab = "ALTER TABLE TC1 ADD HCATTC1 CHAR(5)"
            Sql(Arregla_Sql(Cab))
            ' With no defaults on this engine, this UPDATE fills the new columns on every existing
            ' row; DCATTC1 gets a single space here.
            Sql("UPDATE TC1 SET DPRTC1 = 0, HPRTC1 = 9999999, DCATTC1 = ' ', HCATTC1 = 'zzzzz'")
        End If
        ' Runs on both engines: NULL ESTTC1 values become a single space, and other values are
        ' left as they are.
        Sql("UPDATE TC1 SET ESTTC1 = ' ' WHERE ESTTC1 IS NULL")
        MiVersion = VersionNueva
        Sql("UPDATE VERSION SET VER = '" & VersionNueva & "'")
        Abriendo.Text = "Nueva versión " & VersionNueva & " actualizada"
        Application.DoEvents()
    End Sub

    Sub Version_349_350()
        Dim VersionNueva As String
        Dim Nume As Integer

        Nume = Val(Mid(MiVersion, 3, 3)) + 1
        VersionNueva = Mid(MiVersion, 1, 2) & Format(Nume, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")
        Depura("Actualizando versión " & MiVersion & " a " & VersionNueva & " " & Datos_Catalogo_Usuario)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & VersionNueva & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then
            On Error Resume Next
        End If

        ' When Empresa("IXBERIX") is false, this step only moves the version number on.
        If Empresa("IXBERIX") Then
            ' Copies PESDAP and PREDAP into A_PESIARA and A_PRECARA where ARTARA, ALMARA and
            ' LOTARA match CODDAP, ALMDAP and LOTDAP; ARA rows with no DAP match keep their
            ' values.
            Sql(Arregla_Sql("UPDATE ARA SET A_PESIARA = PESDAP, A_PRECARA = PREDAP FROM ARA INNER JOIN DAP ON ARA.ARTARA = DAP.CODDAP AND ARA.ALMARA = DAP.ALMDAP AND ARA.LOTARA = DAP.LOTDAP"))
            ' Comprobaciones_V8 runs after the ARA update, so it sees the copied values.
            Version8.Comprobaciones_V8()
        End If
        MiVersion = VersionNueva
        Sql("UPDATE VERSION SET VER = '" & VersionNueva & "'")
        Abriendo.Text = "Nueva versión " & VersionNueva & " actualizada"
        Application.DoEvents()
    End Sub

    Sub Version_348_349()
        Dim VersionNueva As String
        Dim Nume As Integer

        Nume = Val(Mid(MiVersion, 3, 3)) + 1
        VersionNueva = Mid(MiVersion, 1, 2) & Format(Nume, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")
        Depura("Actualizando versión " & MiVersion & " a " & VersionNueva & " " & Datos_Catalogo_Usuario)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & VersionNueva & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then
            On Error Resume Next
        End If
        ' Both columns are nullable and added on every engine, so rows already in COB and PAG hold
        ' NULL in them.
        Sql(Arregla_Sql("ALTER TABLE COB ADD CTRCOB INT"))
        Sql(Arregla_Sql("ALTER TABLE PAG ADD CTRPAG INT"))
        MiVersion = VersionNueva
        Sql("UPDATE VERSION SET VER = '" & VersionNueva & "'")
        Abriendo.Text = "Nueva versión " & VersionNueva & " actualizada"
        Application.DoEvents()
    End Sub

    Sub Version_347_348()
        Dim VersionNueva As String
        Dim Nume As Integer

        Nume = Val(Mid(MiVersion, 3, 3)) + 1
        VersionNueva = Mid(MiVersion, 1, 2) & Format(Nume, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")
        Depura("Actualizando versión " & MiVersion & " a " & VersionNueva & " " & Datos_Catalogo_Usuario)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & VersionNueva & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then
            On Error Resume Next
        End If
        Sql(Arregla_Sql("ALTER TABLE MAE ADD AGRMAE CHAR(3)"))
        Sql(Arregla_Sql("CREATE TABLE AGR ( " &
                        "CODAGR CHAR(3) NOT NULL , " & " " &
                        "NOMAGR CHAR(35) NOT NULL )  "))
        If SqlServer Then
            ' Each new table gets its code column as unique key, as a clustered primary key on SQL
            ' Server and as a unique index elsewhere.
            Sql("ALTER TABLE [AGR] WITH NOCHECK ADD CONSTRAINT [I_AGR] PRIMARY KEY CLUSTERED ([CODAGR]) ON [PRIMARY]")
        Else
            Sql("CREATE UNIQUE INDEX [I_AGR] ON [AGR]([CODAGR])")
        End If
        Sql(Arregla_Sql("CREATE TABLE EMP ( " &
                        "CODEMP CHAR(3) NOT NULL , " & " " &
                        "NOMEMP CHAR(35) NOT NULL , " & " " &
                        "CATEMP CHAR(15) )  "))
        If SqlServer Then
            Sql("ALTER TABLE [EMP] WITH NOCHECK ADD CONSTRAINT [I_EMP] PRIMARY KEY CLUSTERED ([CODEMP]) ON [PRIMARY]")
        Else
            Sql("CREATE UNIQUE INDEX [I_EMP] ON [EMP]([CODEMP])")
        End If
        ' Seeds code '1' unconditionally. On a rerun the unique key on CODEMP rejects it, which
        ' Resume Next skips and which otherwise raises out of the step before the version is
        ' written.
        Sql("INSERT INTO EMP VALUES ('1','LOCAL','')")
        MiVersion = VersionNueva
        Sql("UPDATE VERSION SET VER = '" & VersionNueva & "'")
        Abriendo.Text = "Nueva versión " & VersionNueva & " actualizada"
        Application.DoEvents()
    End Sub

    Sub Version_346_347()
        Dim VersionNueva As String
        Dim Nume As Integer
        Nume = Val(Mid(MiVersion, 3, 3)) + 1
        VersionNueva = Mid(MiVersion, 1, 2) & Format(Nume, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")
        Depura("Actualizando versión " & MiVersion & " a " & VersionNueva & " " & Datos_Catalogo_Usuario)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & VersionNueva & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then
            On Error Resume Next
        End If
        ' Unlike other steps, DEFAULT 0 is used here on every engine. Nothing changes unless
        ' Empresa("IXBERIX") is true.
        If Empresa("IXBERIX") Then
            ' NOT NULL with DEFAULT 0 means rows already in ARA hold 0 in both new columns.
            Sql(Arregla_Sql("ALTER TABLE ARA ADD A_VENARA DECIMAL NOT NULL DEFAULT 0"))
            Sql(Arregla_Sql("ALTER TABLE ARA ADD A_COMARA DECIMAL NOT NULL DEFAULT 0"))
            Version8.Comprobaciones_V8()
        End If
        MiVersion = VersionNueva
        Sql("UPDATE VERSION SET VER = '" & VersionNueva & "'")
        Abriendo.Text = "Nueva versión " & VersionNueva & " actualizada"
        Application.DoEvents()
    End Sub

End Class
