' Schema upgrade steps for the database, each moving the stored version number forward by one.
' Every method reads the shared MiVersion, derives the next number, and writes an X-prefixed copy
' of the current version into VERSION. It then shows progress on the Abriendo label and runs its
' ALTER, CREATE or UPDATE statements through Sql, most of them passed through Arregla_Sql first.
' Finally it stores the new number in both VERSION and MiVersion. Because each method takes its
' target from MiVersion and updates it at the end, calling them one after another advances the
' database one step per call.
Partial Public Class FR_INICIO

    Public Sub Version_618_619()
        Dim Nva As String
        Dim Indice As Integer
        ' Characters 3 to 5 of MiVersion are the running number and the first two are kept as a
        ' prefix. For example, "06618" gives Indice 619 and Nva "06619". Val returns 0 for
        ' non-numeric text, which would give "06001", and an Indice of 1000 or more makes Nva six
        ' characters long.
        Indice = Val(Mid(MiVersion, 3, 3)) + 1
        Nva = Mid(MiVersion, 1, 2) & Format(Indice, "000")

        ' Marks the upgrade as in progress. Until the final UPDATE runs, VERSION holds the old
        ' number with an X prefix, so a run that stops midway leaves neither the old nor the new
        ' version stored. The statement has no WHERE clause, so it rewrites every row of VERSION.
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & Nva & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Nva & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        ' Lets the form repaint so the new label text and wait cursor appear before the
        ' long-running statements block the thread.
        Application.DoEvents()

        If Iniciando7 Then
            'On Error Resume Next
        End If

        Dim Sentencia As String
        If SqlServer Then
            ' UPDATE ... FROM with a JOIN is SQL Server syntax, which is why it only runs when
            ' SqlServer is set. It copies LOCART into LOCARA only for warehouse 1 rows whose
            ' LOCARA is still null or empty, so values already set are never overwritten. It also
            ' runs whether or not ARA is being replaced.
            Sentencia = "UPDATE ARA SET LOCARA = LOCART " & _
                        "FROM ART INNER JOIN ARA ON ARTARA = CODART " & _
                        "WHERE ALMARA = 1 AND ISNULL(LOCARA,'') = '' AND ISNULL(LOCART,'') <> ''"
            Sql(Sentencia, "", False, True)
        End If

        Sentencia = "ALTER TABLE DF2 ADD HORDF2 DECIMAL"
        Sql(Arregla_Sql(Sentencia), "", False, True)
        ' When Se_Sustituye_Tabla returns True for ART, these two columns are not added here. The
        ' same rule applies to ARA below.
        If Not Se_Sustituye_Tabla("ART") Then
            Sentencia = "ALTER TABLE ART ADD COPIMAART VARCHAR(15)"
            Sql(Arregla_Sql(Sentencia), "", False, True)
            Sentencia = "ALTER TABLE ART ADD DTPVART VARCHAR(35)"
            Sql(Arregla_Sql(Sentencia), "", False, True)
        End If
        If Not Se_Sustituye_Tabla("ARA") Then
            Sentencia = "ALTER TABLE ARA ADD PORSERARA DECIMAL"
            Sql(Arregla_Sql(Sentencia), "", False, True)
        End If

        Sentencia = "ALTER TABLE CLI ADD CYCDIACLI INTEGER"
        Sql(Arregla_Sql(Sentencia), "", False, True)
        Sentencia = "ALTER TABLE CLI ADD CYCANOCLI CHAR(1)"
        Sql(Arregla_Sql(Sentencia), "", False, True)

        ' Actualizar numero de version
        MiVersion = Nva
        Sql("UPDATE VERSION SET VER = '" & Nva & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & Nva & " actualizada"
        Application.DoEvents()
    End Sub


    Public Sub Version_617_618()
        Dim Nva As String
        Dim Indice As Integer
        Indice = Val(Mid(MiVersion, 3, 3)) + 1
        Nva = Mid(MiVersion, 1, 2) & Format(Indice, "000")

        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & Nva & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Nva & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then
            'On Error Resume Next
        End If

        ' Tabla OPEHOR
        Dim Sentencia As String
        ' Creates the table before any key or index is defined, because the constraint below
        ' refers to it.
        Sentencia = "CREATE TABLE OPEHOR " & _
                    "( CODOPEHOR INT NOT NULL , " & _
                    " OPEOPEHOR INT NOT NULL , " & _
                    " FECOPEHOR DATE NOT NULL , " & _
                    " HINOPEHOR DECIMAL NOT NULL , " & _
                    " HFIOPEHOR DECIMAL NOT NULL " & _
                    ")"
        Sql(Arregla_Sql(Sentencia), "", False, True)
        ' SQL Server gets a clustered primary key on CODOPEHOR. Any other engine gets a unique
        ' index on the same column instead, so CODOPEHOR stays unique either way.
        If SqlServer Then
            Sql("ALTER TABLE [OPEHOR] WITH NOCHECK ADD CONSTRAINT [I_OPEHOR] PRIMARY KEY CLUSTERED ([CODOPEHOR]) ON [PRIMARY]", "", False, True)
        Else
            Sql("CREATE UNIQUE INDEX [I_OPEHOR] ON [OPEHOR]([CODOPEHOR])", "", False, True)
        End If

        ' Actualizar numero de version
        MiVersion = Nva
        Sql("UPDATE VERSION SET VER = '" & Nva & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & Nva & " actualizada"
        Application.DoEvents()
    End Sub

    Public Sub Version_616_617()
        Dim Nva As String
        Dim Indice As Integer
        Indice = Val(Mid(MiVersion, 3, 3)) + 1
        Nva = Mid(MiVersion, 1, 2) & Format(Indice, "000")

        ' Same in-progress marker as in the other steps. This step changes no schema, so the
        ' marker is replaced almost at once.
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & Nva & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Nva & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then
            'On Error Resume Next
        End If

        ' Actualizar numero de version
        MiVersion = Nva
        Sql("UPDATE VERSION SET VER = '" & Nva & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & Nva & " actualizada"
        Application.DoEvents()
    End Sub

    Public Sub Version_615_616()
        Dim Nva As String
        Dim Indice As Integer
        Indice = Val(Mid(MiVersion, 3, 3)) + 1
        Nva = Mid(MiVersion, 1, 2) & Format(Indice, "000")

        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & Nva & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Nva & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then
            'On Error Resume Next
        End If

        Dim Sentencia As String
        ' Four columns are added to CAC, one statement each. Every statement is passed through
        ' Arregla_Sql before execution.
        Sentencia = "ALTER TABLE CAC ADD IMSONCAC CHAR(1)"
        Sql(Arregla_Sql(Sentencia), "", False, True)
        Sentencia = "ALTER TABLE CAC ADD IMFECCAC DATETIME"
        Sql(Arregla_Sql(Sentencia), "", False, True)
        Sentencia = "ALTER TABLE CAC ADD IMUSUCAC CHAR(10)"
        Sql(Arregla_Sql(Sentencia), "", False, True)
        Sentencia = "ALTER TABLE CAC ADD IMHORCAC DECIMAL"
        Sql(Arregla_Sql(Sentencia), "", False, True)

        ' Actualizar numero de version
        MiVersion = Nva
        Sql("UPDATE VERSION SET VER = '" & Nva & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & Nva & " actualizada"
        Application.DoEvents()
    End Sub


    Public Sub Version_614_615()
        Dim Nva As String
        Dim Indice As Integer
        Indice = Val(Mid(MiVersion, 3, 3)) + 1
        Nva = Mid(MiVersion, 1, 2) & Format(Indice, "000")

        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & Nva & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Nva & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then
            'On Error Resume Next
        End If

        Dim Sentencia As String
        ' Adds to CFC the same four-column set that the following step adds to CAC, with the table
        ' suffix changed to CFC.
        Sentencia = "ALTER TABLE CFC ADD IMSONCFC CHAR(1)"
        Sql(Arregla_Sql(Sentencia), "", False, True)
        Sentencia = "ALTER TABLE CFC ADD IMFECCFC DATETIME"
        Sql(Arregla_Sql(Sentencia), "", False, True)
        Sentencia = "ALTER TABLE CFC ADD IMUSUCFC CHAR(10)"
        Sql(Arregla_Sql(Sentencia), "", False, True)
        Sentencia = "ALTER TABLE CFC ADD IMHORCFC DECIMAL"
        Sql(Arregla_Sql(Sentencia), "", False, True)

        ' Actualizar numero de version
        MiVersion = Nva
        Sql("UPDATE VERSION SET VER = '" & Nva & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & Nva & " actualizada"
        Application.DoEvents()
    End Sub


    Public Sub Version_613_614()
        Dim Nva As String
        Dim Indice As Integer
        Indice = Val(Mid(MiVersion, 3, 3)) + 1
        Nva = Mid(MiVersion, 1, 2) & Format(Indice, "000")

        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & Nva & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Nva & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then
            'On Error Resume Next
        End If
        Dim Sentencia As String
        ' UPCDMO is the only column in this step that carries a DEFAULT, set to 0. The CHAR(8) and
        ' CHAR(5) pairs are added to both DMO and CFA.
        Sentencia = "ALTER TABLE DMO ADD UPCDMO DECIMAL DEFAULT 0"
        Sql(Arregla_Sql(Sentencia), "", False, True)
        Sentencia = "ALTER TABLE DMO ADD CCOORIDMO CHAR(8)"
        Sql(Arregla_Sql(Sentencia), "", False, True)
        Sentencia = "ALTER TABLE DMO ADD FASORIDMO CHAR(5)"
        Sql(Arregla_Sql(Sentencia), "", False, True)
        Sentencia = "ALTER TABLE DMO ADD CCODESDMO CHAR(8)"
        Sql(Arregla_Sql(Sentencia), "", False, True)
        Sentencia = "ALTER TABLE DMO ADD FASDESDMO CHAR(5)"
        Sql(Arregla_Sql(Sentencia), "", False, True)
        Sentencia = "ALTER TABLE CFA ADD CCOCFA CHAR(8)"
        Sql(Arregla_Sql(Sentencia), "", False, True)
        Sentencia = "ALTER TABLE CFA ADD FASCFA CHAR(5)"
        Sql(Arregla_Sql(Sentencia), "", False, True)

        ' Actualizar numero de version
        MiVersion = Nva
        Sql("UPDATE VERSION SET VER = '" & Nva & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & Nva & " actualizada"
        Application.DoEvents()
    End Sub


    Public Sub Version_612_613()
        Dim Nva As String
        Dim Indice As Integer
        Indice = Val(Mid(MiVersion, 3, 3)) + 1
        Nva = Mid(MiVersion, 1, 2) & Format(Indice, "000")

        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & Nva & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Nva & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then
            'On Error Resume Next
        End If

        Dim Sentencia As String
        ' CRP and CPP each receive the same three columns, with the suffix matching the table.
        Sentencia = "ALTER TABLE CRP ADD EMSONCRP CHAR(1)"
        Sql(Arregla_Sql(Sentencia), "", False, True)
        Sentencia = "ALTER TABLE CRP ADD EMFECCRP DATETIME"
        Sql(Arregla_Sql(Sentencia), "", False, True)
        Sentencia = "ALTER TABLE CRP ADD EMUSUCRP CHAR(10)"
        Sql(Arregla_Sql(Sentencia), "", False, True)
        Sentencia = "ALTER TABLE CPP ADD EMSONCPP CHAR(1)"
        Sql(Arregla_Sql(Sentencia), "", False, True)
        Sentencia = "ALTER TABLE CPP ADD EMFECCPP DATETIME"
        Sql(Arregla_Sql(Sentencia), "", False, True)
        Sentencia = "ALTER TABLE CPP ADD EMUSUCPP CHAR(10)"
        Sql(Arregla_Sql(Sentencia), "", False, True)
        Sentencia = "ALTER TABLE DIE ADD IVADIE CHAR(1)"
        Sql(Arregla_Sql(Sentencia), "", False, True)

        ' Nuevo starts True and turns False only when Se_Sustituye_Tabla reports that ARA is being
        ' replaced. In that case neither the column nor its initial values are added here.
        Dim Nuevo As Boolean : Nuevo = True
        If Se_Sustituye_Tabla("ARA") Then Nuevo = False
        If Nuevo Then
            Sentencia = "ALTER TABLE ARA ADD LOCARA VARCHAR(12)"
            Sql(Arregla_Sql(Sentencia), "", False, True)
            ' Dejarla igual que en el articulo
            If SqlServer Then
                ' Seeds LOCARA from the article's LOCART for warehouse 1 rows, on SQL Server only.
                ' There is no check on LOCARA here because the column was added just before this
                ' statement. The later step repeats the copy with that check, to fill rows left
                ' empty.
                Sentencia = "UPDATE ARA SET LOCARA = LOCART " & _
                            "FROM ARA INNER JOIN ART ON ARTARA = CODART " & _
                            "WHERE ALMARA = 1 AND ISNULL(LOCART,'') <> ''"
                Sql(Sentencia, "", False, True)
            End If
        End If


        ' Actualizar numero de version
        MiVersion = Nva
        Sql("UPDATE VERSION SET VER = '" & Nva & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & Nva & " actualizada"
        Application.DoEvents()
    End Sub

    Public Sub Version_611_612()
        Dim Nva As String
        Dim Indice As Integer
        Indice = Val(Mid(MiVersion, 3, 3)) + 1
        Nva = Mid(MiVersion, 1, 2) & Format(Indice, "000")

        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & Nva & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Nva & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then
            'On Error Resume Next
        End If

        Dim Sentencia As String
        ' This step's only schema change is one DECIMAL column on DFP.
        Sentencia = "ALTER TABLE DFP ADD ICODFP DECIMAL"
        Sql(Arregla_Sql(Sentencia), "", False, True)

        ' Actualizar numero de version
        MiVersion = Nva
        ' Stores the new number without the X prefix, which ends the in-progress marker written at
        ' the start of the method.
        Sql("UPDATE VERSION SET VER = '" & Nva & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & Nva & " actualizada"
        Application.DoEvents()
    End Sub


End Class
