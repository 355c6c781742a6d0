Partial Public Class FR_INICIO
    Inherits System.Windows.Forms.Form

#Region "Windows Form Designer generated code "

#End Region
    'ACTUALIZACIONES
    Public Sub Version_903_904()
        ' Upgrades the database from the version in MiVersion to the next one. Nothing here checks
        ' that MiVersion really holds 903. The caller must call it only at that version, or this
        ' script runs on another schema and the number still goes up by one.
        Dim MaxVer As Integer
        Dim NewVer As String
        '
        ' ESTA ES LA VERSION ACTUAL QUE PASARA A SER ANTIGUA
        ' JUSTO DESPUES DE INGRESARLA EN LA TABLA; QUIERE DECIR QUE PARA ESTA VERSION NO SE
        ' ACTUALIZARA         (POR EJEMPLO: 081 PASARA A 082 SIN DAR CABIDA AQUI)
        '
        ' DECLARACIONES PARA EL PROCEDIMIENTO...
        '
        ' INCREMENTA LA VERSION... (PONGA OTRA VERSION A CONTINUACION DEL IF...>VER<>>VER>

        MaxVer = Val(Mid(Comun_Publico.MiVersion, 3, 3)) + 1
        ' The first two characters are kept and the three after them are the counter. For example
        ' "xy903" gives Val("903") + 1 = 904 and "xy904". Text that is not a number makes Val
        ' return 0, so the result ends in "001". At 999 the counter becomes "1000", one character
        ' longer, so the next Mid(…, 3, 3) reads only "100".
        NewVer = Mid(Comun_Publico.MiVersion, 1, 2) & Format(MaxVer, "000")
        '
        Sql("UPDATE VERSION SET VER = 'X" & Comun_Publico.MiVersion & "'", "", False, True)
        ' The log line is written before any schema change, so it appears even if the script below
        ' stops partway.
        Depura("Actualizando versión " & Comun_Publico.MiVersion & " a " & NewVer & " " & Datos_Catalogo_Usuario(), False)
        ' Only this upgrade hides Buscar_Empresa, so the search button cannot be used while the
        ' version changes.
        Buscar_Empresa.Visible = False
        Abriendo.Text = "(" & Comun_Publico.Glo_Catalogo & ") Actualizando versión " & Comun_Publico.MiVersion & " a " & NewVer & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        ' Lets the label and cursor repaint before the long SQL calls block the UI thread.
        Application.DoEvents()
        ' aqui script ...............
        If Comun_Publico.Iniciando7 Then On Error Resume Next '
        ' With Iniciando7 set, a failing statement is skipped and the upgrade still records the
        ' new version. Without it, an error raised here leaves the method before VER is rewritten,
        ' so VER keeps the "X" mark.
        Sql("ALTER TABLE ETIEAN ALTER COLUMN TXT TEXT", "", False, True)
        '
        ' siempre debe quedar unas líneas abajo sin script (anotaciones)
        '
        Comun_Publico.MiVersion = NewVer
        ' This overwrites the "X" mark set at the start. It must stay the last database step so
        ' the mark is cleared only after every script statement has run.
        Sql("UPDATE VERSION SET VER = '" & NewVer & "'", "", False, True)
        ' Progress text for the user. The wait cursor set above is not reset in this method.
        Abriendo.Text = "Nueva versión " & NewVer & " actualizada"
        Application.DoEvents()

    End Sub
    'ACTUALIZACIONES
    Public Sub Version_902_903()
        Dim MaxVer As Integer
        Dim NewVer As String
        '
        ' ESTA ES LA VERSION ACTUAL QUE PASARA A SER ANTIGUA
        ' JUSTO DESPUES DE INGRESARLA EN LA TABLA; QUIERE DECIR QUE PARA ESTA VERSION NO SE
        ' ACTUALIZARA         (POR EJEMPLO: 081 PASARA A 082 SIN DAR CABIDA AQUI)
        '
        ' DECLARACIONES PARA EL PROCEDIMIENTO...
        '
        ' INCREMENTA LA VERSION... (PONGA OTRA VERSION A CONTINUACION DEL IF...>VER<>>VER>

        MaxVer = Val(Mid(Comun_Publico.MiVersion, 3, 3)) + 1
        ' Same derivation as in every upgrade: prefix kept, three-digit counter plus one,
        ' zero-padded.
        NewVer = Mid(Comun_Publico.MiVersion, 1, 2) & Format(MaxVer, "000")
        '
        Sql("UPDATE VERSION SET VER = 'X" & Comun_Publico.MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & Comun_Publico.MiVersion & " a " & NewVer & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Comun_Publico.Glo_Catalogo & ") Actualizando versión " & Comun_Publico.MiVersion & " a " & NewVer & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        ' aqui script ...............
        If Comun_Publico.Iniciando7 Then On Error Resume Next '
        ' Adding a column that already exists fails. It is skipped only when Iniciando7 turned on
        ' Resume Next.
        Sql(Arregla_Sql("ALTER TABLE CLA ADD QUETARCLA CHAR(1)"), "", False, True)
        '
        ' siempre debe quedar unas líneas abajo sin script (anotaciones)
        '
        Comun_Publico.MiVersion = NewVer
        Sql("UPDATE VERSION SET VER = '" & NewVer & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & NewVer & " actualizada"
        Application.DoEvents()

    End Sub
    'ACTUALIZACIONES
    Public Sub Version_901_902()
        Dim MaxVer As Integer
        Dim NewVer As String
        '
        ' ESTA ES LA VERSION ACTUAL QUE PASARA A SER ANTIGUA
        ' JUSTO DESPUES DE INGRESARLA EN LA TABLA; QUIERE DECIR QUE PARA ESTA VERSION NO SE
        ' ACTUALIZARA         (POR EJEMPLO: 081 PASARA A 082 SIN DAR CABIDA AQUI)
        '
        ' DECLARACIONES PARA EL PROCEDIMIENTO...
        '
        ' INCREMENTA LA VERSION... (PONGA OTRA VERSION A CONTINUACION DEL IF...>VER<>>VER>

        MaxVer = Val(Mid(Comun_Publico.MiVersion, 3, 3)) + 1
        NewVer = Mid(Comun_Publico.MiVersion, 1, 2) & Format(MaxVer, "000")
        '
        Sql("UPDATE VERSION SET VER = 'X" & Comun_Publico.MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & Comun_Publico.MiVersion & " a " & NewVer & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Comun_Publico.Glo_Catalogo & ") Actualizando versión " & Comun_Publico.MiVersion & " a " & NewVer & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        ' aqui script ...............
        If Comun_Publico.Iniciando7 Then On Error Resume Next '
        ' Each table is created without a key. The key or unique index is added right after, in a
        ' form that depends on the database engine.
        Sql(Arregla_Sql("CREATE TABLE CLRPRO ( " &
                        "CODCLRPRO VARCHAR(15) NOT NULL,   " &
                        "DESCLRPRO VARCHAR(35), " &
                        "NUECLRPRO VARCHAR(4) " &
                        ")"), "", False, True)
        ' On SQL Server the code becomes a clustered primary key. Other engines get a unique index
        ' with the same name. Either way a duplicate CODCLRPRO is refused.
        If Comun_Publico.SqlServer Then
            ' WITH NOCHECK skips checking rows already in the table. The table was just created,
            ' so it has none.
            Sql("ALTER TABLE CLRPRO WITH NOCHECK ADD " &
            "CONSTRAINT [I_CLRPRO] PRIMARY KEY CLUSTERED (CODCLRPRO) ON [PRIMARY]", "", False, True)
        Else
            Sql("CREATE UNIQUE INDEX I_CLRPRO ON CLRPRO(CODCLRPRO)", "", False, True)
        End If
'
Sql(Arregla_Sql("CREATE TABLE ARTCLR(" &
"	CODARTCLR VARCHAR(10) NOT NULL," &
"	DESARTCLR VARCHAR(35)," &
"	FAMARTCLR INTEGER NOT NULL," &
"	C01ARTCLR VARCHAR(15) NULL," &
"	C02ARTCLR VARCHAR(15) NULL," &
"	C03ARTCLR VARCHAR(15) NULL," &
"	C04ARTCLR VARCHAR(15) NULL," &
"	C05ARTCLR VARCHAR(15) NULL," &
"	C06ARTCLR VARCHAR(15) NULL," &
"	C07ARTCLR VARCHAR(15) NULL," &
"	C08ARTCLR VARCHAR(15) NULL," &
"	C09ARTCLR VARCHAR(15) NULL," &
"	C10ARTCLR VARCHAR(15) NULL," &
"	C11ARTCLR VARCHAR(15) NULL," &
"	C12ARTCLR VARCHAR(15) NULL," &
"	C13ARTCLR VARCHAR(15) NULL," &
"	C14ARTCLR VARCHAR(15) NULL," &
"	C15ARTCLR VARCHAR(15) NULL," &
"	C16ARTCLR VARCHAR(15) NULL," &
"	C17ARTCLR VARCHAR(15) NULL," &
"	C18ARTCLR VARCHAR(15) NULL," &
"	C19ARTCLR VARCHAR(15) NULL," &
"	C20ARTCLR VARCHAR(15) NULL," &
"	C21ARTCLR VARCHAR(15) NULL," &
"	C22ARTCLR VARCHAR(15) NULL," &
"	C23ARTCLR VARCHAR(15) NULL," &
"	C24ARTCLR VARCHAR(15) NULL," &
"	C25ARTCLR VARCHAR(15) NULL," &
"	C26ARTCLR VARCHAR(15) NULL," &
"	C27ARTCLR VARCHAR(15) NULL," &
"	C28ARTCLR VARCHAR(15) NULL," &
"	C29ARTCLR VARCHAR(15) NULL," &
"	C30ARTCLR VARCHAR(15) NULL," &
"	C31ARTCLR VARCHAR(15) NULL," &
"	C32ARTCLR VARCHAR(15) NULL," &
"	C33ARTCLR VARCHAR(15) NULL," &
"	C34ARTCLR VARCHAR(15) NULL," &
"	C35ARTCLR VARCHAR(15) NULL," &
"	C36ARTCLR VARCHAR(15) NULL," &
"	C37ARTCLR VARCHAR(15) NULL," &
"	C38ARTCLR VARCHAR(15) NULL," &
"	C39ARTCLR VARCHAR(15) NULL," &
"	C40ARTCLR VARCHAR(15) NULL," &
"	C41ARTCLR VARCHAR(15) NULL," &
"	C42ARTCLR VARCHAR(15) NULL," &
"	C43ARTCLR VARCHAR(15) NULL," &
"	C44ARTCLR VARCHAR(15) NULL," &
"	C45ARTCLR VARCHAR(15) NULL," &
"	C46ARTCLR VARCHAR(15) NULL," &
"	C47ARTCLR VARCHAR(15) NULL," &
"	C48ARTCLR VARCHAR(15) NULL," &
"	C49ARTCLR VARCHAR(15) NULL," &
"	C50ARTCLR VARCHAR(15) NULL" &
")"
), "", False, True)
' Same engine split as for CLRPRO. CODARTCLR must be unique.
If Comun_Publico.SqlServer Then
    Sql("ALTER TABLE ARTCLR WITH NOCHECK ADD " &
    "CONSTRAINT [I_ARTCLR] PRIMARY KEY CLUSTERED (CODARTCLR) ON [PRIMARY]", "", False, True)
Else
    Sql("CREATE UNIQUE INDEX I_ARTCLR ON ARTCLR(CODARTCLR)", "", False, True)
End If



        '
        ' siempre debe quedar unas líneas abajo sin script (anotaciones)
        '
        Comun_Publico.MiVersion = NewVer
        Sql("UPDATE VERSION SET VER = '" & NewVer & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & NewVer & " actualizada"
        Application.DoEvents()

    End Sub
    'ACTUALIZACIONES
    Public Sub Version_900_901()
        Dim MaxVer As Integer
        Dim NewVer As String
        '
        ' ESTA ES LA VERSION ACTUAL QUE PASARA A SER ANTIGUA
        ' JUSTO DESPUES DE INGRESARLA EN LA TABLA; QUIERE DECIR QUE PARA ESTA VERSION NO SE
        ' ACTUALIZARA         (POR EJEMPLO: 081 PASARA A 082 SIN DAR CABIDA AQUI)
        '
        ' DECLARACIONES PARA EL PROCEDIMIENTO...
        '
        ' INCREMENTA LA VERSION... (PONGA OTRA VERSION A CONTINUACION DEL IF...>VER<>>VER>

        MaxVer = Val(Mid(Comun_Publico.MiVersion, 3, 3)) + 1
        NewVer = Mid(Comun_Publico.MiVersion, 1, 2) & Format(MaxVer, "000")
        '
        Sql("UPDATE VERSION SET VER = 'X" & Comun_Publico.MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & Comun_Publico.MiVersion & " a " & NewVer & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Comun_Publico.Glo_Catalogo & ") Actualizando versión " & Comun_Publico.MiVersion & " a " & NewVer & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        ' aqui script ...............
        If Comun_Publico.Iniciando7 Then On Error Resume Next '
        ' CMOTC holds one row per NUMCMOTC. DMOTC below holds its lines.
        Sql(Arregla_Sql("CREATE TABLE CMOTC ( " &
                        "NUMCMOTC INTEGER NOT NULL,   " &
                        "ESTCMOTC CHAR(1) NOT NULL, " &
                        "EMPCMOTC CHAR(10), " &
                        "FECCMOTC DATE NOT NULL,     " &
                        "HORCMOTC DECIMAL,   " &
                        "NRECMOTC CHAR(20), " &
                        "SRECMOTC CHAR(20), " &
                        "OBSCMOTC TEXT " &
                        ")"), "", False, True)
        If Comun_Publico.SqlServer Then
            Sql("ALTER TABLE CMOTC WITH NOCHECK ADD " &
            "CONSTRAINT [I_CMOTC] PRIMARY KEY CLUSTERED (NUMCMOTC) ON [PRIMARY]", "", False, True)
        Else
            ' Non-SQL Server engines get only a unique index, not a declared primary key.
            Sql("CREATE UNIQUE INDEX I_CMOTC ON CMOTC(NUMCMOTC)", "", False, True)
        End If
        ' The count columns default to 0 and are NOT NULL. Inserts that leave them out store 0
        ' instead of failing.
        Sql(Arregla_Sql("CREATE TABLE DMOTC(" &
"	NUMDMOTC INTEGER NOT NULL," &
"	LINDMOTC INTEGER NOT NULL," &
"	MODDMOTC CHAR(15) NOT NULL," &
"	COLDMOTC CHAR(4) NULL," &
"	AORDMOTC INTEGER NOT NULL," &
"	ADEDMOTC INTEGER NOT NULL," &
"	C01DMOTC INTEGER NOT NULL DEFAULT 0," &
"	C02DMOTC INTEGER NOT NULL DEFAULT 0," &
"	C03DMOTC INTEGER NOT NULL DEFAULT 0," &
"	C04DMOTC INTEGER NOT NULL DEFAULT 0," &
"	C05DMOTC INTEGER NOT NULL DEFAULT 0," &
"	C06DMOTC INTEGER NOT NULL DEFAULT 0," &
"	C07DMOTC INTEGER NOT NULL DEFAULT 0," &
"	C08DMOTC INTEGER NOT NULL DEFAULT 0," &
"	C09DMOTC INTEGER NOT NULL DEFAULT 0," &
"	C10DMOTC INTEGER NOT NULL DEFAULT 0," &
"	C11DMOTC INTEGER NOT NULL DEFAULT 0," &
"	C12DMOTC INTEGER NOT NULL DEFAULT 0," &
"	C13DMOTC INTEGER NOT NULL DEFAULT 0," &
"	C14DMOTC INTEGER NOT NULL DEFAULT 0," &
"	C15DMOTC INTEGER NOT NULL DEFAULT 0," &
"	C16DMOTC INTEGER NOT NULL DEFAULT 0," &
"	C17DMOTC INTEGER NOT NULL DEFAULT 0," &
"	C18DMOTC INTEGER NOT NULL DEFAULT 0," &
"	C19DMOTC INTEGER NOT NULL DEFAULT 0," &
"	C20DMOTC INTEGER NOT NULL DEFAULT 0" &
")"), "", False, True)
        If Comun_Publico.SqlServer Then
            ' The key is the pair (NUMDMOTC, LINDMOTC). A number may repeat across lines, but a
            ' line number may not repeat within the same number.
            Sql("ALTER TABLE DMOTC WITH NOCHECK ADD " &
            "CONSTRAINT [I_DMOTC] PRIMARY KEY CLUSTERED (NUMDMOTC,LINDMOTC) ON [PRIMARY]", "", False, True)
        Else
            ' The same two-column uniqueness, expressed as an index on other engines.
            Sql("CREATE UNIQUE INDEX I_DMOTC ON DMOTC(NUMDMOTC,LINDMOTC)", "", False, True)
        End If


        '
        ' siempre debe quedar unas líneas abajo sin script (anotaciones)
        '
        Comun_Publico.MiVersion = NewVer
        Sql("UPDATE VERSION SET VER = '" & NewVer & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & NewVer & " actualizada"
        Application.DoEvents()

    End Sub
    'ACTUALIZACIONES
    Public Sub Version_899_900()
        Dim MaxVer As Integer
        Dim NewVer As String
        '
        ' ESTA ES LA VERSION ACTUAL QUE PASARA A SER ANTIGUA
        ' JUSTO DESPUES DE INGRESARLA EN LA TABLA; QUIERE DECIR QUE PARA ESTA VERSION NO SE
        ' ACTUALIZARA         (POR EJEMPLO: 081 PASARA A 082 SIN DAR CABIDA AQUI)
        '
        ' DECLARACIONES PARA EL PROCEDIMIENTO...
        '
        ' INCREMENTA LA VERSION... (PONGA OTRA VERSION A CONTINUACION DEL IF...>VER<>>VER>

        MaxVer = Val(Mid(Comun_Publico.MiVersion, 3, 3)) + 1
        NewVer = Mid(Comun_Publico.MiVersion, 1, 2) & Format(MaxVer, "000")
        '
        Sql("UPDATE VERSION SET VER = 'X" & Comun_Publico.MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & Comun_Publico.MiVersion & " a " & NewVer & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Comun_Publico.Glo_Catalogo & ") Actualizando versión " & Comun_Publico.MiVersion & " a " & NewVer & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        ' aqui script ...............
        If Comun_Publico.Iniciando7 Then On Error Resume Next '
        ' Two separate statements, so one can fail and be skipped under Resume Next while the
        ' other still runs.
        Sql(Arregla_Sql("ALTER TABLE ETIEAN ADD EAN128AI VARCHAR(150)"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE ETIEAN ADD EAN128AT VARCHAR(150)"), "", False, True)
        '
        ' siempre debe quedar unas líneas abajo sin script (anotaciones)
        '
        Comun_Publico.MiVersion = NewVer
        Sql("UPDATE VERSION SET VER = '" & NewVer & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & NewVer & " actualizada"
        Application.DoEvents()

    End Sub
    'ACTUALIZACIONES
    Public Sub Version_898_899()
        Dim MaxVer As Integer
        Dim NewVer As String
        '
        ' ESTA ES LA VERSION ACTUAL QUE PASARA A SER ANTIGUA
        ' JUSTO DESPUES DE INGRESARLA EN LA TABLA; QUIERE DECIR QUE PARA ESTA VERSION NO SE
        ' ACTUALIZARA         (POR EJEMPLO: 081 PASARA A 082 SIN DAR CABIDA AQUI)
        '
        ' DECLARACIONES PARA EL PROCEDIMIENTO...
        '
        ' INCREMENTA LA VERSION... (PONGA OTRA VERSION A CONTINUACION DEL IF...>VER<>>VER>

        MaxVer = Val(Mid(Comun_Publico.MiVersion, 3, 3)) + 1
        NewVer = Mid(Comun_Publico.MiVersion, 1, 2) & Format(MaxVer, "000")
        '
        Sql("UPDATE VERSION SET VER = 'X" & Comun_Publico.MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & Comun_Publico.MiVersion & " a " & NewVer & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Comun_Publico.Glo_Catalogo & ") Actualizando versión " & Comun_Publico.MiVersion & " a " & NewVer & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        ' aqui script ...............
        If Comun_Publico.Iniciando7 Then On Error Resume Next '
        Sql(Arregla_Sql("ALTER TABLE DIE ADD RUTDIE CHAR(2)"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE DIP ADD RUTDIP CHAR(2)"), "", False, True)
        '
        ' siempre debe quedar unas líneas abajo sin script (anotaciones)
        '
        Comun_Publico.MiVersion = NewVer
        Sql("UPDATE VERSION SET VER = '" & NewVer & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & NewVer & " actualizada"
        Application.DoEvents()

    End Sub
    'ACTUALIZACIONES
    Public Sub Version_897_898()
        Dim MaxVer As Integer
        Dim NewVer As String
        '
        ' ESTA ES LA VERSION ACTUAL QUE PASARA A SER ANTIGUA
        ' JUSTO DESPUES DE INGRESARLA EN LA TABLA; QUIERE DECIR QUE PARA ESTA VERSION NO SE
        ' ACTUALIZARA         (POR EJEMPLO: 081 PASARA A 082 SIN DAR CABIDA AQUI)
        '
        ' DECLARACIONES PARA EL PROCEDIMIENTO...
        '
        ' INCREMENTA LA VERSION... (PONGA OTRA VERSION A CONTINUACION DEL IF...>VER<>>VER>

        MaxVer = Val(Mid(Comun_Publico.MiVersion, 3, 3)) + 1
        NewVer = Mid(Comun_Publico.MiVersion, 1, 2) & Format(MaxVer, "000")
        '
        Sql("UPDATE VERSION SET VER = 'X" & Comun_Publico.MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & Comun_Publico.MiVersion & " a " & NewVer & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Comun_Publico.Glo_Catalogo & ") Actualizando versión " & Comun_Publico.MiVersion & " a " & NewVer & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        ' aqui script ...............
        If Comun_Publico.Iniciando7 Then On Error Resume Next '
        ' Both ALTER COLUMN statements change the column type on existing data. Values that do not
        ' fit the new type make the statement fail.
        Sql(Arregla_Sql("ALTER TABLE CAR ALTER COLUMN CLACAR VARCHAR(35)"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE CPR ALTER COLUMN CLACPR VARCHAR(35)"), "", False, True)
        '
        ' siempre debe quedar unas líneas abajo sin script (anotaciones)
        '
        Comun_Publico.MiVersion = NewVer
        Sql("UPDATE VERSION SET VER = '" & NewVer & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & NewVer & " actualizada"
        Application.DoEvents()

    End Sub
    'ACTUALIZACIONES
    Public Sub Version_896_897()
        Dim MaxVer As Integer
        Dim NewVer As String
        '
        ' ESTA ES LA VERSION ACTUAL QUE PASARA A SER ANTIGUA
        ' JUSTO DESPUES DE INGRESARLA EN LA TABLA; QUIERE DECIR QUE PARA ESTA VERSION NO SE
        ' ACTUALIZARA         (POR EJEMPLO: 081 PASARA A 082 SIN DAR CABIDA AQUI)
        '
        ' DECLARACIONES PARA EL PROCEDIMIENTO...
        '
        ' INCREMENTA LA VERSION... (PONGA OTRA VERSION A CONTINUACION DEL IF...>VER<>>VER>

        MaxVer = Val(Mid(Comun_Publico.MiVersion, 3, 3)) + 1
        NewVer = Mid(Comun_Publico.MiVersion, 1, 2) & Format(MaxVer, "000")
        '
        Sql("UPDATE VERSION SET VER = 'X" & Comun_Publico.MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & Comun_Publico.MiVersion & " a " & NewVer & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Comun_Publico.Glo_Catalogo & ") Actualizando versión " & Comun_Publico.MiVersion & " a " & NewVer & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        ' aqui script ...............
        If Comun_Publico.Iniciando7 Then On Error Resume Next '
        ' CODWEVE is the only NOT NULL column besides status, date and time. It becomes the key
        ' below.
        Sql(Arregla_Sql("CREATE TABLE WEVE ( " &
                        "CODWEVE INT NOT NULL ,  " &
                        "ESTWEVE CHAR(1) NOT NULL ,  " &
                        "FECWEVE DATE NOT NULL ,  " &
                        "HORWEVE DECIMAL NOT NULL ,  " &
                        "DOCGENWEVE VARCHAR(20) ,  " &
                        "CPTWEVE VARCHAR(5) ,  " &
                        "COPWEVE INTEGER ,  " &
                        "CUEDWEVE VARCHAR(10) ,  " &
                        "CUEHWEVE VARCHAR(10) ,  " &
                        "OBSWEVE VARCHAR(300) ,  " &
                        "IMPWEVE DECIMAL ,  " &
                        "DATOSWEVE VARCHAR(300)  " &
                        ") "), "", False, True)
        ' Same engine split: a clustered primary key on SQL Server, a unique index elsewhere.
        If Comun_Publico.SqlServer Then
            Sql("ALTER TABLE [WEVE] WITH NOCHECK ADD " &
            "CONSTRAINT [I_WEVE] PRIMARY KEY CLUSTERED ([CODWEVE]) ON [PRIMARY]", "", False, True)
        Else
            Sql("CREATE UNIQUE INDEX [I_WEVE] ON [WEVE]([CODWEVE])", "", False, True)
        End If
        '
        ' siempre debe quedar unas líneas abajo sin script (anotaciones)
        '
        Comun_Publico.MiVersion = NewVer
        Sql("UPDATE VERSION SET VER = '" & NewVer & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & NewVer & " actualizada"
        Application.DoEvents()

    End Sub
    'ACTUALIZACIONES
    Public Sub Version_895_896()
        Dim MaxVer As Integer
        Dim NewVer As String
        '
        ' ESTA ES LA VERSION ACTUAL QUE PASARA A SER ANTIGUA
        ' JUSTO DESPUES DE INGRESARLA EN LA TABLA; QUIERE DECIR QUE PARA ESTA VERSION NO SE
        ' ACTUALIZARA         (POR EJEMPLO: 081 PASARA A 082 SIN DAR CABIDA AQUI)
        '
        ' DECLARACIONES PARA EL PROCEDIMIENTO...
        '
        ' INCREMENTA LA VERSION... (PONGA OTRA VERSION A CONTINUACION DEL IF...>VER<>>VER>

        MaxVer = Val(Mid(Comun_Publico.MiVersion, 3, 3)) + 1
        NewVer = Mid(Comun_Publico.MiVersion, 1, 2) & Format(MaxVer, "000")
        '
        Sql("UPDATE VERSION SET VER = 'X" & Comun_Publico.MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & Comun_Publico.MiVersion & " a " & NewVer & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Comun_Publico.Glo_Catalogo & ") Actualizando versión " & Comun_Publico.MiVersion & " a " & NewVer & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        ' aqui script ...............
        If Comun_Publico.Iniciando7 Then On Error Resume Next '
        Sql(Arregla_Sql("ALTER TABLE ART ADD MINCLIART DECIMAL"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE ART ADD MINPROART DECIMAL"), "", False, True)
        '
        ' siempre debe quedar unas líneas abajo sin script (anotaciones)
        '
        Comun_Publico.MiVersion = NewVer
        Sql("UPDATE VERSION SET VER = '" & NewVer & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & NewVer & " actualizada"
        Application.DoEvents()

    End Sub
    'ACTUALIZACIONES
    Public Sub Version_894_895()
        Dim MaxVer As Integer
        Dim NewVer As String
        '
        ' ESTA ES LA VERSION ACTUAL QUE PASARA A SER ANTIGUA
        ' JUSTO DESPUES DE INGRESARLA EN LA TABLA; QUIERE DECIR QUE PARA ESTA VERSION NO SE
        ' ACTUALIZARA         (POR EJEMPLO: 081 PASARA A 082 SIN DAR CABIDA AQUI)
        '
        ' DECLARACIONES PARA EL PROCEDIMIENTO...
        '
        ' INCREMENTA LA VERSION... (PONGA OTRA VERSION A CONTINUACION DEL IF...>VER<>>VER>

        MaxVer = Val(Mid(Comun_Publico.MiVersion, 3, 3)) + 1
        NewVer = Mid(Comun_Publico.MiVersion, 1, 2) & Format(MaxVer, "000")
        '
        Sql("UPDATE VERSION SET VER = 'X" & Comun_Publico.MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & Comun_Publico.MiVersion & " a " & NewVer & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Comun_Publico.Glo_Catalogo & ") Actualizando versión " & Comun_Publico.MiVersion & " a " & NewVer & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        ' aqui script ...............
        If Comun_Publico.Iniciando7 Then On Error Resume Next '
        ' The new column is nullable, so existing CDPTC rows get NULL.
        Sql(Arregla_Sql("ALTER TABLE CDPTC ADD MOTCDPTC CHAR(15)"), "", False, True)
        ' The ALTER makes MODDDPTCS NOT NULL. Existing NULL values in that column make it fail.
        Sql(Arregla_Sql("ALTER TABLE DDPTCS ALTER COLUMN MODDDPTCS VARCHAR(15) NOT NULL"), "", False, True)
        ' Changing from a fixed-length type to VARCHAR keeps the padding spaces already stored.
        ' This trim must run after the ALTER, and it has no WHERE clause, so it touches every row.
        Sql(Arregla_Sql("UPDATE DDPTCS SET MODDDPTCS = RTRIM(MODDDPTCS)"), "", False, True)
        '
        ' siempre debe quedar unas líneas abajo sin script (anotaciones)
        '
        Comun_Publico.MiVersion = NewVer
        Sql("UPDATE VERSION SET VER = '" & NewVer & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & NewVer & " actualizada"
        Application.DoEvents()

    End Sub
    'ACTUALIZACIONES
    Public Sub Version_893_894()
        Dim MaxVer As Integer
        Dim NewVer As String
        '
        ' ESTA ES LA VERSION ACTUAL QUE PASARA A SER ANTIGUA
        ' JUSTO DESPUES DE INGRESARLA EN LA TABLA; QUIERE DECIR QUE PARA ESTA VERSION NO SE
        ' ACTUALIZARA         (POR EJEMPLO: 081 PASARA A 082 SIN DAR CABIDA AQUI)
        '
        ' DECLARACIONES PARA EL PROCEDIMIENTO...
        '
        ' INCREMENTA LA VERSION... (PONGA OTRA VERSION A CONTINUACION DEL IF...>VER<>>VER>

        MaxVer = Val(Mid(Comun_Publico.MiVersion, 3, 3)) + 1
        NewVer = Mid(Comun_Publico.MiVersion, 1, 2) & Format(MaxVer, "000")
        '
        Sql("UPDATE VERSION SET VER = 'X" & Comun_Publico.MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & Comun_Publico.MiVersion & " a " & NewVer & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Comun_Publico.Glo_Catalogo & ") Actualizando versión " & Comun_Publico.MiVersion & " a " & NewVer & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        ' aqui script ...............
        If Comun_Publico.Iniciando7 Then On Error Resume Next '
        ' SQL Server refuses ALTER COLUMN on a column that an index depends on. The index is
        ' dropped first, and only on SQL Server.
        If Comun_Publico.SqlServer Then
            ' The drop must come before the ALTER below. If the index is already gone, the
            ' statement fails and is skipped only under Resume Next.
            Sql(Arregla_Sql("DROP INDEX [DDPTC].[I_DDPTC_MODCOL]"), "", False, True)
        End If
        ' Becoming NOT NULL fails if any MODDDPTC is NULL.
        Sql(Arregla_Sql("ALTER TABLE DDPTC ALTER COLUMN MODDDPTC VARCHAR(15) NOT NULL"), "", False, True)
        ' Runs after the type change so the stored padding is removed from every row. The index
        ' dropped above is not recreated in this upgrade.
        Sql(Arregla_Sql("UPDATE DDPTC SET MODDDPTC = RTRIM(MODDDPTC)"), "", False, True)
        '
        ' siempre debe quedar unas líneas abajo sin script (anotaciones)
        '
        Comun_Publico.MiVersion = NewVer
        ' The final write of the new version replaces the "X" marker left at the start.
        Sql("UPDATE VERSION SET VER = '" & NewVer & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & NewVer & " actualizada"
        Application.DoEvents()

    End Sub
End Class
