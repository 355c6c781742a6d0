' Upgrades the database schema and parameters from version 246 to 257, one step per public sub.
' Every sub runs the same sequence: it derives the next version from the shared MiVersion and
' writes an X-prefixed copy of the current version to the VERSION table. It then shows progress on
' the Abriendo label, applies its own changes through Sql, and stores the new version in both
' MiVersion and VERSION. Each sub computes its target from MiVersion, not from its own name, so
' callers must run them in ascending order, starting with the one that matches the current
' version. The subs appear newest first.
Partial Public Class FR_INICIO
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Like every sub here, this one acts on whatever MiVersion holds, so it must only be called
    ''' when MiVersion ends in 256.
    ''' </summary>
    Public Sub Version_256_257()

        'Cambios programa
        Dim NewVersion As String
        Dim bNum As Integer
        ' Characters 3 to 5 of MiVersion are the step number, and the first two are kept as a
        ' prefix; for example "01256" gives bNum 257 and NewVersion "01257". Format pads to at
        ' least three digits, so a step of 999 would produce "1000" and lengthen the string.
        bNum = Val(Mid(MiVersion, 3, 3)) + 1
        NewVersion = Mid(MiVersion, 1, 2) & Format(bNum, "000")

        ' VERSION is marked with a leading X before any change is made and is only rewritten to
        ' the plain new version at the end, so if the sub stops partway the stored value still
        ' carries the X.
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")
        Depura("Actualizando versión " & MiVersion & " a " & NewVersion & " " & Datos_Catalogo_Usuario())
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & NewVersion & ". Espere..."
        ' The wait cursor is set here and is not restored in this sub; DoEvents lets the label
        ' text and cursor repaint before the blocking SQL calls begin.
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        ' Errors are skipped only when Iniciando7 is True, which lets the remaining changes and
        ' the version bump still run; otherwise the first failing statement leaves the sub with
        ' VERSION still holding the X-marked value.
        If Iniciando7 Then On Error Resume Next

        Sql(Arregla_Sql("ALTER TABLE ENTFARM ADD MAXENTFARM DECIMAL"))

        Sql(Arregla_Sql("ALTER TABLE ENTFARM ADD FIJENTFARM DECIMAL"))

        Sql(Arregla_Sql("ALTER TABLE CPP ADD FENVCPP DATE"))


        ' MiVersion must advance before returning, so that the next sub computes its step from 257
        ' rather than 256.
        MiVersion = NewVersion
        Sql("UPDATE VERSION SET VER = '" & NewVersion & "'")
        Abriendo.Text = "Nueva versión " & NewVersion & " actualizada"
        Application.DoEvents()


    End Sub

    ''' <summary>
    ''' This step makes no schema or data changes and only moves the stored version forward by one.
    ''' </summary>
    Public Sub Version_255_256()

        'Cambios programa
        Dim NewVersion As String
        Dim bNum As Integer
        bNum = Val(Mid(MiVersion, 3, 3)) + 1
        NewVersion = Mid(MiVersion, 1, 2) & Format(bNum, "000")

        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")
        Depura("Actualizando versión " & MiVersion & " a " & NewVersion & " " & Datos_Catalogo_Usuario())
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & NewVersion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next



        MiVersion = NewVersion
        Sql("UPDATE VERSION SET VER = '" & NewVersion & "'")
        Abriendo.Text = "Nueva versión " & NewVersion & " actualizada"
        Application.DoEvents()


    End Sub

    Public Sub Version_254_255()

        'Cambios programa
        Dim NewVersion As String
        Dim bNum As Integer
        bNum = Val(Mid(MiVersion, 3, 3)) + 1
        NewVersion = Mid(MiVersion, 1, 2) & Format(bNum, "000")

        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")
        Depura("Actualizando versión " & MiVersion & " a " & NewVersion & " " & Datos_Catalogo_Usuario())
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & NewVersion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next

        ' The column is added first and then filled with 'N' so that existing rows get a value;
        ' when errors are skipped, the UPDATE runs even if the ALTER failed because the column
        ' already existed.
        Sql(Arregla_Sql("ALTER TABLE MAE ADD BLQEMAE CHAR(1)"))
        Sql("UPDATE MAE SET BLQEMAE = 'N'")

        Sql(Arregla_Sql("ALTER TABLE DPP ADD FALDPP DECIMAL"))

        Sql(Arregla_Sql("ALTER TABLE CPP ADD AUTCPP CHAR(1)"))
        ' AUTCPP follows the same add-then-fill order as BLQEMAE, while FECACPP is added and given
        ' no value by this sub.
        Sql("UPDATE CPP SET AUTCPP = 'N'")
        Sql(Arregla_Sql("ALTER TABLE CPP ADD FECACPP DATE"))

        Sql(Arregla_Sql("ALTER TABLE CLI ADD TICPCLI CHAR(1)"))
        Sql("UPDATE CLI SET TICPCLI = 'N'")

        MiVersion = NewVersion
        Sql("UPDATE VERSION SET VER = '" & NewVersion & "'")
        Abriendo.Text = "Nueva versión " & NewVersion & " actualizada"
        Application.DoEvents()


    End Sub

    Public Sub Version_253_254()

        'Cambios programa
        Dim NewVersion As String
        Dim bNum As Integer
        bNum = Val(Mid(MiVersion, 3, 3)) + 1
        NewVersion = Mid(MiVersion, 1, 2) & Format(bNum, "000")

        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")
        Depura("Actualizando versión " & MiVersion & " a " & NewVersion & " " & Datos_Catalogo_Usuario())
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & NewVersion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next

        ' Each new ART column is initialised right after it is created: the numeric IMP3ART to 0
        ' and the flag FAC3ART to 'N'.
        Sql(Arregla_Sql("ALTER TABLE ART ADD IMP3ART DECIMAL"))
        Sql("UPDATE ART SET IMP3ART = 0")
        Sql(Arregla_Sql("ALTER TABLE ART ADD FAC3ART CHAR(1)"))
        Sql("UPDATE ART SET FAC3ART = 'N'")

        MiVersion = NewVersion
        Sql("UPDATE VERSION SET VER = '" & NewVersion & "'")
        Abriendo.Text = "Nueva versión " & NewVersion & " actualizada"
        Application.DoEvents()


    End Sub
    Public Sub Version_252_253()

        'Cambios programa
        Dim NewVersion As String
        Dim bNum As Integer
        bNum = Val(Mid(MiVersion, 3, 3)) + 1
        NewVersion = Mid(MiVersion, 1, 2) & Format(bNum, "000")

        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")
        Depura("Actualizando versión " & MiVersion & " a " & NewVersion & " " & Datos_Catalogo_Usuario())
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & NewVersion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next

        ' The description is rewritten only for the row whose CODPAR is AVIEXINEG, while the width
        ' change that follows applies to the VALPAR column for every PAR row.
        Sql("UPDATE PAR SET NOMPAR = 'Tanto por cien de negativos en existencias (100 no avisa)' WHERE CODPAR = 'AVIEXINEG'")
        Sql(Arregla_Sql("ALTER TABLE PAR ALTER COLUMN VALPAR CHAR(150)"))

        MiVersion = NewVersion
        Sql("UPDATE VERSION SET VER = '" & NewVersion & "'")
        Abriendo.Text = "Nueva versión " & NewVersion & " actualizada"
        Application.DoEvents()


    End Sub

    Public Sub Version_251_252()

        'Cambios programa
        Dim NewVersion As String
        Dim bNum As Integer
        bNum = Val(Mid(MiVersion, 3, 3)) + 1
        NewVersion = Mid(MiVersion, 1, 2) & Format(bNum, "000")

        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")
        Depura("Actualizando versión " & MiVersion & " a " & NewVersion & " " & Datos_Catalogo_Usuario())
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & NewVersion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next

        ' Contadores propios Importación facturas
        Dim i As Short
        Dim Ds As DataSet
        ' Searches DRNACU values from 1902 upward for the first one with no ACU row and inserts a
        ' single SERIE-CFP-I counter there with NUMACU 0. If 1902 is free it is used at once, and
        ' if every value up to 3000 is taken nothing is inserted.
        For i = 1902 To 3000
            Ds = Sel("SELECT * FROM ACU WHERE DRNACU = " & i)
            If Ds.Tables(0).Rows.Count = 0 Then
                Sql("INSERT INTO ACU (NUMACU,DESACU,DRNACU) VALUES (0,'SERIE-CFP-I'," & i & ")")
                Exit For
            End If
        Next i

        ' The IMPCONT row is inserted for XTODOS with value 'N' whether or not the search above
        ' inserted a counter.
        Sql("INSERT INTO PAR (CODPAR,USUPAR,VALPAR,NOMPAR) VALUES ('IMPCONT','XTODOS','N','Utiliza contador SERIE-CFP-I para facturas importación (S/N)')")

        MiVersion = NewVersion
        Sql("UPDATE VERSION SET VER = '" & NewVersion & "'")
        Abriendo.Text = "Nueva versión " & NewVersion & " actualizada"
        Application.DoEvents()


    End Sub
    Public Sub Version_250_251()

        'Cambios programa
        Dim NewVersion As String
        Dim bNum As Integer
        bNum = Val(Mid(MiVersion, 3, 3)) + 1
        NewVersion = Mid(MiVersion, 1, 2) & Format(bNum, "000")

        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")
        Depura("Actualizando versión " & MiVersion & " a " & NewVersion & " " & Datos_Catalogo_Usuario())
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & NewVersion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next

        ' Garantía para que aparezca en el listado cuándo hay artículos con garantía
        Dim Ds As DataSet
        ' Each of the three counts independently sets GAR to S when any row in CAC, CFC or ART has
        ' a positive guarantee value, so Graba_Par may be called up to three times. When all
        ' counts are zero, GAR is left as it was.
        Ds = Sel("SELECT COUNT(*) FROM CAC WHERE GARCAC > 0")
        If Ds.Tables(0).Rows(0).Item(0) > 0 Then
            Graba_Par("GAR", "S")
        End If
        Ds = Sel("SELECT COUNT(*) FROM CFC WHERE GARCFC > 0")
        If Ds.Tables(0).Rows(0).Item(0) > 0 Then
            Graba_Par("GAR", "S")
        End If
        Ds = Sel("SELECT COUNT(*) FROM ART WHERE GARART > 0")
        If Ds.Tables(0).Rows(0).Item(0) > 0 Then
            Graba_Par("GAR", "S")
        End If

        MiVersion = NewVersion
        Sql("UPDATE VERSION SET VER = '" & NewVersion & "'")
        Abriendo.Text = "Nueva versión " & NewVersion & " actualizada"
        Application.DoEvents()


    End Sub
    Public Sub Version_249_250()

        'Cambios programa
        Dim NewVersion As String
        Dim bNum As Integer
        bNum = Val(Mid(MiVersion, 3, 3)) + 1
        NewVersion = Mid(MiVersion, 1, 2) & Format(bNum, "000")

        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")
        Depura("Actualizando versión " & MiVersion & " a " & NewVersion & " " & Datos_Catalogo_Usuario())
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & NewVersion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next

        ' Only one column, NDISTMARA, is added in this step.
        Sql(Arregla_Sql("ALTER TABLE ARA ADD NDISTMARA INT"))
        MiVersion = NewVersion
        Sql("UPDATE VERSION SET VER = '" & NewVersion & "'")
        Abriendo.Text = "Nueva versión " & NewVersion & " actualizada"
        Application.DoEvents()


    End Sub
    Public Sub Version_248_249()

        'Cambios programa
        Dim NewVersion As String
        Dim bNum As Integer
        bNum = Val(Mid(MiVersion, 3, 3)) + 1
        NewVersion = Mid(MiVersion, 1, 2) & Format(bNum, "000")

        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")
        Depura("Actualizando versión " & MiVersion & " a " & NewVersion & " " & Datos_Catalogo_Usuario())
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & NewVersion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next

        Sql(Arregla_Sql("ALTER TABLE CFGTAR ADD DESCFGTAR VARCHAR(65)"))
        ' Dropping DEPPRO and DETPRO removes whatever data those PRO columns held, and re-running
        ' these statements cannot bring it back.
        Sql(Arregla_Sql("ALTER TABLE PRO DROP COLUMN DEPPRO"))
        Sql(Arregla_Sql("ALTER TABLE PRO DROP COLUMN DETPRO"))
        Sql(Arregla_Sql("ALTER TABLE ARA ADD PSCARA DECIMAL"))
        Sql(Arregla_Sql("ALTER TABLE ARA ADD PSPARA DECIMAL"))

        ' These three ARA columns are added with no initial values.
        Sql(Arregla_Sql("ALTER TABLE ARA ADD BLQSTMARA CHAR(1)"))
        Sql(Arregla_Sql("ALTER TABLE ARA ADD DISSTMARA INT"))
        Sql(Arregla_Sql("ALTER TABLE ARA ADD DIASTMARA INT"))

        MiVersion = NewVersion
        Sql("UPDATE VERSION SET VER = '" & NewVersion & "'")
        Abriendo.Text = "Nueva versión " & NewVersion & " actualizada"
        Application.DoEvents()


    End Sub
    Public Sub Version_247_248()

        'Cambios programa
        Dim NewVersion As String
        Dim bNum As Integer
        bNum = Val(Mid(MiVersion, 3, 3)) + 1
        NewVersion = Mid(MiVersion, 1, 2) & Format(bNum, "000")

        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")
        Depura("Actualizando versión " & MiVersion & " a " & NewVersion & " " & Datos_Catalogo_Usuario())
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & NewVersion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next

        ' Creates the header table CRR. The definition passes through Arregla_Sql before
        ' execution, while the key statements below are sent to Sql directly.
        Sql(Arregla_Sql("CREATE TABLE CRR ( NUMCRR INT NOT NULL,  PROCRR INT,  FECCRR DATE, " &
                                           " EMPCRR CHAR(3),  OBSCRR MEMO,  DIECRR INT, " &
                                           " VA0CRR CHAR(3),  VA1CRR CHAR(1),  VA2CRR CHAR(3), " &
                                           " VA3CRR INT)  "))

        ' On SQL Server the key is a clustered primary key constraint; otherwise a unique index
        ' named I_CRR is created, so NUMCRR values stay unique either way.
        If SqlServer Then
            Sql("ALTER TABLE [CRR] WITH NOCHECK ADD CONSTRAINT [I_CRR] PRIMARY KEY CLUSTERED ([NUMCRR]) ON [PRIMARY]")
        Else
            Sql("CREATE UNIQUE INDEX [I_CRR] ON [CRR]([NUMCRR])")
        End If

        ' DRR rows are keyed by the pair NUMDRR and LINDRR, which allows many lines per NUMDRR
        ' while keeping each line number unique within it.
        Sql(Arregla_Sql("CREATE TABLE DRR ( NUMDRR INT NOT NULL,  LINDRR INT NOT NULL, " &
                         " ARTDRR CHAR(15),  CANDRR DECIMAL ,  ASIDRR DECIMAL )  "))
        If SqlServer Then
            Sql("ALTER TABLE [DRR] WITH NOCHECK ADD CONSTRAINT [I_DRR] PRIMARY KEY CLUSTERED ([NUMDRR],[LINDRR]) ON [PRIMARY]")
        Else
            Sql("CREATE UNIQUE INDEX [I_DRR] ON [DRR]([NUMDRR],[LINDRR])")
        End If
        MiVersion = NewVersion
        Sql("UPDATE VERSION SET VER = '" & NewVersion & "'")
        Abriendo.Text = "Nueva versión " & NewVersion & " actualizada"
        Application.DoEvents()


    End Sub
    Public Sub Version_246_247()

        'Cambios programa
        Dim NewVersion As String
        Dim bNum As Integer
        bNum = Val(Mid(MiVersion, 3, 3)) + 1
        NewVersion = Mid(MiVersion, 1, 2) & Format(bNum, "000")

        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")
        Depura("Actualizando versión " & MiVersion & " a " & NewVersion & " " & Datos_Catalogo_Usuario())
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & NewVersion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next

        ' SELAGC is filled with 'N' for existing rows, while TIPASIAGC and NUMASIAGC below are
        ' added without values.
        Sql(Arregla_Sql("ALTER TABLE AGC ADD SELAGC CHAR(1)"))
        Sql("UPDATE AGC SET SELAGC = 'N'")

        Sql(Arregla_Sql("ALTER TABLE AGC ADD TIPASIAGC CHAR(1)"))
        Sql(Arregla_Sql("ALTER TABLE AGC ADD NUMASIAGC INT"))

        ' After this, MiVersion ends in 247, which is the starting point Version_247_248 expects.
        MiVersion = NewVersion
        Sql("UPDATE VERSION SET VER = '" & NewVersion & "'")
        Abriendo.Text = "Nueva versión " & NewVersion & " actualizada"
        Application.DoEvents()


    End Sub

End Class
