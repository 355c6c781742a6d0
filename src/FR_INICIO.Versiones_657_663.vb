' Runs database schema upgrades, one version step per public Sub, and records the new version when
' each step finishes. Every Sub follows the same sequence. It derives the next version string from
' the shared MiVersion value and stores an X-prefixed marker in VERSION. It then reports progress
' through Depura and the Abriendo label, optionally suppresses errors, and applies its table or
' data changes through Sql, with separate statements for SqlServer and the other backend. Last, it
' writes the new version and updates MiVersion. Because each step only adds one to the current
' MiVersion, calling order decides which changes run under which number.
Partial Public Class FR_INICIO
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Sets UNICAJART to 1 wherever it is zero or empty, then adds UNICAJPART to ART and fills it
    ''' from UNICAJART.
    ''' </summary>
    Public Sub Version_662_663()
        'new versiones----------------------------------------------------------------------------------------------------
        Dim Mi_Ver As Integer, MiVersion1 As String
        ' Mid(MiVersion, 3, 3) reads characters three to five, and Val turns them into a number.
        ' The next line keeps the first two characters and pads the incremented number to three
        ' digits, so a value ending in 662 becomes the same prefix followed by 663. Past 999,
        ' Format yields four digits and the string grows to six characters.
        Mi_Ver = Val(Mid(MiVersion, 3, 3)) + 1
        MiVersion1 = Mid(MiVersion, 1, 2) & Format(Mi_Ver, "000")

        ' The current version is stored with a leading "X" before any change is made. The plain
        ' new version replaces it only at the end, so a step that stops part-way leaves the
        ' X-prefixed value in VERSION.
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")

        Depura("Actualizando versión " & MiVersion & " a " & MiVersion1 & " " & Datos_Catalogo_Usuario)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiVersion1 & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        ' Error suppression is turned on only when Iniciando7 is True. Failing statements, such as
        ' adding a column that already exists, are then skipped and the step still reaches the
        ' final version update. When Iniciando7 is False, an error raised by any call leaves the
        ' Sub before the version is written.
        If Iniciando7 Then
            On Error Resume Next
        End If


        'Actualizando versión ART UNICAJPART
        Sql("UPDATE ART SET UNICAJART = 1 WHERE UNICAJART = 0 OR UNICAJART IS NULL")
        If SqlServer Then
            ' On SQL Server the new column gets DEFAULT 1. The other branch adds it without a
            ' default.
            Sql(Arregla_Sql("ALTER TABLE ART ADD UNICAJPART DECIMAL DEFAULT 1"))
            ' Rows with UNICAJART = 1 keep the column default, and every other row takes its
            ' UNICAJART value. For example, a row with UNICAJART 12 ends with UNICAJPART 12.
            Sql("UPDATE ART SET UNICAJPART = UNICAJART WHERE ISNULL(UNICAJART,0) <> 1")
        Else
            Sql(Arregla_Sql("ALTER TABLE ART ADD UNICAJPART DECIMAL"))
            Sql("UPDATE ART SET UNICAJPART = UNICAJART WHERE UNICAJART <> 1 OR UNICAJART IS NULL")
        End If

        ' MiVersion is advanced in memory before it is written, so a following step in the same
        ' run derives its target from the new number.
        MiVersion = MiVersion1
        Sql("UPDATE VERSION SET VER = '" & MiVersion & "'")

        Abriendo.Text = "Nueva versión " & MiVersion1 & " actualizada"
        Application.DoEvents()
        Exit Sub

    End Sub

    ''' <summary>
    ''' Adds ACTINM to INM and copies BLQINM into it.
    ''' </summary>
    Public Sub Version_661_662()
        'new versiones----------------------------------------------------------------------------------------------------
        Dim Mi_Ver As Integer, MiVersion1 As String
        Mi_Ver = Val(Mid(MiVersion, 3, 3)) + 1
        MiVersion1 = Mid(MiVersion, 1, 2) & Format(Mi_Ver, "000")

        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")

        Depura("Actualizando versión " & MiVersion & " a " & MiVersion1 & " " & Datos_Catalogo_Usuario)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiVersion1 & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then
            On Error Resume Next
        End If


        'Actualizando versión INM ACTINM
        If SqlServer Then
            ' NOT NULL DEFAULT 'S' on SQL Server fills existing rows with 'S'. The other branch
            ' adds a nullable column with no default.
            Sql(Arregla_Sql("ALTER TABLE INM ADD ACTINM CHAR(1) NOT NULL DEFAULT 'S'"))
        Else
            Sql(Arregla_Sql("ALTER TABLE INM ADD ACTINM CHAR(1)"))
        End If
        ' Runs on both backends and overwrites ACTINM on every row with BLQINM. After this step,
        ' existing rows hold their BLQINM value whatever default was applied above.
        Sql("UPDATE INM SET ACTINM = BLQINM")

        MiVersion = MiVersion1
        Sql("UPDATE VERSION SET VER = '" & MiVersion & "'")

        Abriendo.Text = "Nueva versión " & MiVersion1 & " actualizada"
        Application.DoEvents()
        Exit Sub

    End Sub

    ''' <summary>
    ''' Creates the CFGEXP table and its unique key.
    ''' </summary>
    Public Sub Version_660_661()
        'new versiones----------------------------------------------------------------------------------------------------
        Dim Mi_Ver As Integer, MiVersion1 As String
        Mi_Ver = Val(Mid(MiVersion, 3, 3)) + 1
        MiVersion1 = Mid(MiVersion, 1, 2) & Format(Mi_Ver, "000")

        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")

        Depura("Actualizando versión " & MiVersion & " a " & MiVersion1 & " " & Datos_Catalogo_Usuario)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiVersion1 & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then
            On Error Resume Next
        End If


        'Actualizando versión CFGEXP
        Dim Sql_Phrase As String
        Sql_Phrase = "CREATE TABLE CFGEXP(CODCFGEXP CHAR(15) NOT NULL,USUCFGEXP CHAR(10) NOT NULL,LINCFGEXP INT NOT NULL,NOMCFGEXP VARCHAR(35),COLCFGEXP MEMO NOT NULL,CAMCFGEXP MEMO NOT NULL)"
        If SqlServer = False Then
            Sql_Phrase = Replace(Sql_Phrase, "DEFAULT (0)", "")
        End If
        Sql(Arregla_Sql(Sql_Phrase))
        If SqlServer Then
            ' SQL Server gets a clustered primary key on CODCFGEXP, USUCFGEXP and LINCFGEXP. The
            ' other backend gets a unique index over the same three columns, so on both a given
            ' combination can appear only once.
            Sql("ALTER TABLE [CFGEXP] WITH NOCHECK ADD CONSTRAINT [I_CFGEXP] PRIMARY KEY CLUSTERED ([CODCFGEXP],[USUCFGEXP],[LINCFGEXP]) ON [PRIMARY]")
        Else
            Sql("CREATE UNIQUE INDEX [I_CFGEXP] ON [CFGEXP]([CODCFGEXP],[USUCFGEXP],[LINCFGEXP])")
        End If


        MiVersion = MiVersion1
        Sql("UPDATE VERSION SET VER = '" & MiVersion & "'")

        Abriendo.Text = "Nueva versión " & MiVersion1 & " actualizada"
        Application.DoEvents()
        Exit Sub

    End Sub

    ''' <summary>
    ''' Rebuilds DPCL with an extra key column, LLLDPCL.
    ''' </summary>
    Public Sub Version_659_660()
        'new versiones----------------------------------------------------------------------------------------------------
        Dim Mi_Ver As Integer, MiVersion1 As String
        Mi_Ver = Val(Mid(MiVersion, 3, 3)) + 1
        MiVersion1 = Mid(MiVersion, 1, 2) & Format(Mi_Ver, "000")

        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")

        Depura("Actualizando versión " & MiVersion & " a " & MiVersion1 & " " & Datos_Catalogo_Usuario)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiVersion1 & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then
            On Error Resume Next
        End If


        'Actualizando versión DPCL
        Sql("DROP TABLE DPCL")
        Dim Sql_Phrase As String
        Sql_Phrase = "CREATE TABLE DPCL(DOCDPCL CHAR(3) NOT NULL,TIPDPCL CHAR(1) NOT NULL,CDCDPCL INT NOT NULL,LINDPCL INT NOT NULL,LLLDPCL INT NOT NULL,CODDPCL CHAR(15) NOT NULL,CANDPCL DECIMAL NOT NULL,EANDPCL CHAR(13) NOT NULL)"
        If SqlServer = False Then
            Sql_Phrase = Replace(Sql_Phrase, "DEFAULT (0)", "")
        End If
        Sql(Arregla_Sql(Sql_Phrase))
        If SqlServer Then
            ' With a five-column key, two rows may share DOCDPCL, TIPDPCL, CDCDPCL and LINDPCL as
            ' long as LLLDPCL differs.
            Sql("ALTER TABLE [DPCL] WITH NOCHECK ADD CONSTRAINT [I_DPCL] PRIMARY KEY CLUSTERED ([DOCDPCL],[TIPDPCL],[CDCDPCL],[LINDPCL],[LLLDPCL]) ON [PRIMARY]")
        Else
            Sql("CREATE UNIQUE INDEX [I_DPCL] ON [DPCL]([DOCDPCL],[TIPDPCL],[CDCDPCL],[LINDPCL],[LLLDPCL])")
        End If

        MiVersion = MiVersion1
        Sql("UPDATE VERSION SET VER = '" & MiVersion & "'")

        Abriendo.Text = "Nueva versión " & MiVersion1 & " actualizada"
        Application.DoEvents()
        Exit Sub

    End Sub

    ''' <summary>
    ''' Creates DPCL with a four-column key.
    ''' </summary>
    Public Sub Version_658_659()
        'new versiones----------------------------------------------------------------------------------------------------
        Dim Mi_Ver As Integer, MiVersion1 As String
        Mi_Ver = Val(Mid(MiVersion, 3, 3)) + 1
        MiVersion1 = Mid(MiVersion, 1, 2) & Format(Mi_Ver, "000")

        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")

        Depura("Actualizando versión " & MiVersion & " a " & MiVersion1 & " " & Datos_Catalogo_Usuario)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiVersion1 & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then
            On Error Resume Next
        End If


        'Actualizando versión DPCL
        Dim Sql_Phrase As String
        ' When steps run in order, the next step drops and rebuilds this table, so this layout is
        ' only an intermediate state.
        Sql_Phrase = "CREATE TABLE DPCL(DOCDPCL CHAR(3) NOT NULL,TIPDPCL CHAR(1) NOT NULL,CDCDPCL INT NOT NULL,LINDPCL INT NOT NULL,CODDPCL CHAR(15) NOT NULL,CANDPCL DECIMAL NOT NULL,EANDPCL CHAR(13) NOT NULL)"
        If SqlServer = False Then
            Sql_Phrase = Replace(Sql_Phrase, "DEFAULT (0)", "")
        End If
        Sql(Arregla_Sql(Sql_Phrase))
        If SqlServer Then
            Sql("ALTER TABLE [DPCL] WITH NOCHECK ADD CONSTRAINT [I_DPCL] PRIMARY KEY CLUSTERED ([DOCDPCL],[TIPDPCL],[CDCDPCL],[LINDPCL]) ON [PRIMARY]")
        Else
            Sql("CREATE UNIQUE INDEX [I_DPCL] ON [DPCL]([DOCDPCL],[TIPDPCL],[CDCDPCL],[LINDPCL])")
        End If


        MiVersion = MiVersion1
        Sql("UPDATE VERSION SET VER = '" & MiVersion & "'")

        Abriendo.Text = "Nueva versión " & MiVersion1 & " actualizada"
        Application.DoEvents()
        Exit Sub

    End Sub

    ''' <summary>
    ''' When parameter SERIEDOC is "S", deletes document series whose matching ACU counter is
    ''' missing or zero, across eight series tables.
    ''' </summary>
    Public Sub Version_657_658()
        'new versiones----------------------------------------------------------------------------------------------------
        Dim Mi_Ver As Integer, MiVersion1 As String
        Mi_Ver = Val(Mid(MiVersion, 3, 3)) + 1
        MiVersion1 = Mid(MiVersion, 1, 2) & Format(Mi_Ver, "000")

        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")


        ' DsA holds all rows of the series table being checked and is reused for each of the eight
        ' tables. DsB holds the ACU lookup for one series row.
        Dim DsA As DataSet, DsB As DataSet
        Dim Registro As DataRow
        Dim Mayor1 As Boolean

        Depura("Actualizando versión " & MiVersion & " a " & MiVersion1 & " " & Datos_Catalogo_Usuario)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiVersion1 & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then
            On Error Resume Next
        End If


        'Actualizando versión SERIES DE DOCUMENTOS
        If Par("SERIEDOC") = "S" Then
            'CRC
            DsA = Datos.Sel("SELECT * FROM SERCRC")
            ' Each series is matched to an ACU row by DESACU, built from 'SERIE-', the table tag
            ' and the third character of the series code. For example, a SERCRC code whose third
            ' character is B is looked up as 'SERIE-CRC-B'.
            For Each Registro In DsA.Tables(0).Rows
                DsB = Datos.Sel("SELECT * FROM ACU WHERE DESACU = 'SERIE-CRC-" & Replace(Mid(Registro!CODSERCRC, 3, 1), "'", "''") & "'")
                ' Mayor1 starts True and becomes False only when a counter row exists and its
                ' NUMACU is nonzero. Only the first matching ACU row is checked. A series with
                ' counter 37 is kept, and one with no counter or a zero counter is deleted.
                Mayor1 = True
                If DsB.Tables(0).Rows.Count <> 0 Then
                    If DsB.Tables(0).Rows(0)!NUMACU <> 0 Then
                        Mayor1 = False
                    End If
                End If
                If Mayor1 Then
                    ' Single quotes in the code are doubled before it is embedded, as in the
                    ' lookup, so a code containing an apostrophe still forms a valid literal.
                    Sql("DELETE FROM SERCRC WHERE CODSERCRC = '" & Replace(Registro!CODSERCRC & "", "'", "''") & "'")
                End If
            Next
            'CPC
            DsA = Datos.Sel("SELECT * FROM SERCPC")
            ' Same check-and-delete pass as for SERCRC, applied to SERCPC with the 'SERIE-CPC-'
            ' prefix. The following blocks repeat it for SERCAC, SERCFC, SERCRP, SERCPP and
            ' SERCAP.
            For Each Registro In DsA.Tables(0).Rows
                DsB = Datos.Sel("SELECT * FROM ACU WHERE DESACU = 'SERIE-CPC-" & Replace(Mid(Registro!CODSERCPC, 3, 1), "'", "''") & "'")
                Mayor1 = True
                If DsB.Tables(0).Rows.Count <> 0 Then
                    If DsB.Tables(0).Rows(0)!NUMACU <> 0 Then
                        Mayor1 = False
                    End If
                End If
                If Mayor1 Then
                    Sql("DELETE FROM SERCPC WHERE CODSERCPC = '" & Replace(Registro!CODSERCPC & "", "'", "''") & "'")
                End If
            Next
            'CAC
            DsA = Datos.Sel("SELECT * FROM SERCAC")
            For Each Registro In DsA.Tables(0).Rows
                DsB = Datos.Sel("SELECT * FROM ACU WHERE DESACU = 'SERIE-CAC-" & Replace(Mid(Registro!CODSERCAC, 3, 1), "'", "''") & "'")
                Mayor1 = True
                If DsB.Tables(0).Rows.Count <> 0 Then
                    If DsB.Tables(0).Rows(0)!NUMACU <> 0 Then
                        Mayor1 = False
                    End If
                End If
                If Mayor1 Then
                    Sql("DELETE FROM SERCAC WHERE CODSERCAC = '" & Replace(Registro!CODSERCAC & "", "'", "''") & "'")
                End If
            Next
            'CFC
            DsA = Datos.Sel("SELECT * FROM SERCFC")
            For Each Registro In DsA.Tables(0).Rows
                DsB = Datos.Sel("SELECT * FROM ACU WHERE DESACU = 'SERIE-CFC-" & Replace(Mid(Registro!CODSERCFC, 3, 1), "'", "''") & "'")
                Mayor1 = True
                If DsB.Tables(0).Rows.Count <> 0 Then
                    If DsB.Tables(0).Rows(0)!NUMACU <> 0 Then
                        Mayor1 = False
                    End If
                End If
                If Mayor1 Then
                    Sql("DELETE FROM SERCFC WHERE CODSERCFC = '" & Replace(Registro!CODSERCFC & "", "'", "''") & "'")
                End If
            Next
            'CRP
            DsA = Datos.Sel("SELECT * FROM SERCRP")
            For Each Registro In DsA.Tables(0).Rows
                DsB = Datos.Sel("SELECT * FROM ACU WHERE DESACU = 'SERIE-CRP-" & Replace(Mid(Registro!CODSERCRP, 3, 1), "'", "''") & "'")
                Mayor1 = True
                If DsB.Tables(0).Rows.Count <> 0 Then
                    If DsB.Tables(0).Rows(0)!NUMACU <> 0 Then
                        Mayor1 = False
                    End If
                End If
                If Mayor1 Then
                    Sql("DELETE FROM SERCRP WHERE CODSERCRP = '" & Replace(Registro!CODSERCRP & "", "'", "''") & "'")
                End If
            Next
            'CPP
            DsA = Datos.Sel("SELECT * FROM SERCPP")
            For Each Registro In DsA.Tables(0).Rows
                DsB = Datos.Sel("SELECT * FROM ACU WHERE DESACU = 'SERIE-CPP-" & Replace(Mid(Registro!CODSERCPP, 3, 1), "'", "''") & "'")
                Mayor1 = True
                If DsB.Tables(0).Rows.Count <> 0 Then
                    If DsB.Tables(0).Rows(0)!NUMACU <> 0 Then
                        Mayor1 = False
                    End If
                End If
                If Mayor1 Then
                    Sql("DELETE FROM SERCPP WHERE CODSERCPP = '" & Replace(Registro!CODSERCPP & "", "'", "''") & "'")
                End If
            Next
            'CAP
            DsA = Datos.Sel("SELECT * FROM SERCAP")
            For Each Registro In DsA.Tables(0).Rows
                DsB = Datos.Sel("SELECT * FROM ACU WHERE DESACU = 'SERIE-CAP-" & Replace(Mid(Registro!CODSERCAP, 3, 1), "'", "''") & "'")
                Mayor1 = True
                If DsB.Tables(0).Rows.Count <> 0 Then
                    If DsB.Tables(0).Rows(0)!NUMACU <> 0 Then
                        Mayor1 = False
                    End If
                End If
                If Mayor1 Then
                    Sql("DELETE FROM SERCAP WHERE CODSERCAP = '" & Replace(Registro!CODSERCAP & "", "'", "''") & "'")
                End If
            Next
            'CFP
            DsA = Datos.Sel("SELECT * FROM SERCFP")
            ' SERCFP follows the same pass, with one exception applied after the counter check.
            For Each Registro In DsA.Tables(0).Rows
                DsB = Datos.Sel("SELECT * FROM ACU WHERE DESACU = 'SERIE-CFP-" & Replace(Mid(Registro!CODSERCFP, 3, 1), "'", "''") & "'")
                Mayor1 = True
                If DsB.Tables(0).Rows.Count <> 0 Then
                    If DsB.Tables(0).Rows(0)!NUMACU <> 0 Then
                        Mayor1 = False
                    End If
                End If
                ' The series coded "FAG" overrides the counter result and is never deleted, even
                ' with no counter or a zero counter.
                If Registro!CODSERCFP = "FAG" Then 'SIEMPRE ACTUALIZAR
                    Mayor1 = False
                End If
                If Mayor1 Then
                    Sql("DELETE FROM SERCFP WHERE CODSERCFP = '" & Replace(Registro!CODSERCFP & "", "'", "''") & "'")
                End If
            Next
        End If


        ' The version is written whether or not SERIEDOC is "S", so with the parameter off this
        ' step only advances the number.
        MiVersion = MiVersion1
        Sql("UPDATE VERSION SET VER = '" & MiVersion & "'")


        Abriendo.Text = "Nueva versión " & MiVersion1 & " actualizada"
        Application.DoEvents()
        Exit Sub

    End Sub


End Class
