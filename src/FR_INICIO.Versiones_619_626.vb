' Upgrades the database schema one version step at a time, each Version_X_Y sub moving the shared
' MiVersion value to the next number. Every step follows the same path: it computes the next
' version string, marks the VERSION row with an X prefix, logs, and shows progress on the Abriendo
' label. It then runs its schema statements through Datos.Sql and writes the new version to both
' MiVersion and the VERSION row. Statements branch on SqlServer, using clustered primary-key
' constraints there and same-named unique indexes elsewhere. Because each step leaves MiVersion
' one higher, calling the steps in ascending order walks the schema forward, and later steps
' reshape the DPY and DPYMES tables built by earlier ones.
Partial Public Class FR_INICIO
    Inherits System.Windows.Forms.Form
    ''' <summary>
    ''' Rebuilds DPYMES with an integer CODDPYMES in place of the CHAR(8) code that Version_623_624
    ''' created; the DROP discards any rows the table held.
    ''' </summary>
    Sub Version_625_626()
        Dim MiNuevaVersion As String
        Dim MiVer As Integer
        Dim Sql As String

        ' Chars 3 to 5 of MiVersion hold the step number. For a version of 01625, Mid gives 625,
        ' Val gives 625 and the sum is 626. A non-numeric part makes Val return 0, so the result
        ' would be 1.
        MiVer = Val(Mid(MiVersion, 3, 3)) + 1

        ' Keeps the first two chars and pads the number to three digits, so 01625 becomes 01626; a
        ' number of 999 would give 1000, making the string one char longer.
        MiNuevaVersion = Mid(MiVersion, 1, 2) & Format(MiVer, "000")

        ' Marks the VERSION row with X plus the old version before any change. The row keeps this
        ' mark until the UPDATE at the end of this sub runs, so a run that stops in between leaves
        ' the marked value stored.
        Sql = "UPDATE VERSION SET VER = 'X" & MiVersion & "'"
        Call Datos.Sql(Sql, "", False, True)

        ' Logs the old and new version together with the text from Datos.Datos_Catalogo_Usuario
        ' before any schema change.
        Depura("Actualizando versión " & MiVersion & " a " & MiNuevaVersion & " " & Datos.Datos_Catalogo_Usuario(), False)

        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiNuevaVersion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        ' Lets the form repaint the label and wait cursor before the statements run on the same
        ' thread.
        Application.DoEvents()

        ' Failing statements are skipped only while Iniciando7 is set, so the step still reaches
        ' the version write; otherwise a raised error leaves the sub at that statement with the X
        ' mark still stored.
        If Iniciando7 Then On Error Resume Next

        'LOS CÓDIGOS A ACTUALIZAR
        Sql = "DROP TABLE DPYMES"
        ' The drop must come before CREATE TABLE, which would otherwise find DPYMES already
        ' present.
        Call Datos.Sql(Sql, "", False, True)


        Sql = "CREATE TABLE DPYMES(CODDPYMES INT NOT NULL,FASDPYMES CHAR(5) NOT NULL,ANODPYMES INT NOT NULL,TR01DPYMES DECIMAL NOT NULL DEFAULT (0),TR02DPYMES DECIMAL NOT NULL DEFAULT (0),TR03DPYMES DECIMAL NOT NULL DEFAULT (0),TR04DPYMES DECIMAL NOT NULL DEFAULT (0),TR05DPYMES DECIMAL NOT NULL DEFAULT (0),TR06DPYMES DECIMAL NOT NULL DEFAULT (0),TR07DPYMES DECIMAL NOT NULL DEFAULT (0),TR08DPYMES DECIMAL NOT NULL DEFAULT (0),TR09DPYMES DECIMAL NOT NULL DEFAULT (0),TR10DPYMES DECIMAL NOT NULL DEFAULT (0),TR11DPYMES DECIMAL NOT NULL DEFAULT (0),TR12DPYMES DECIMAL NOT NULL DEFAULT (0),TF01DPYMES DECIMAL NOT NULL DEFAULT (0),TF02DPYMES DECIMAL NOT NULL DEFAULT (0),TF03DPYMES DECIMAL NOT NULL DEFAULT (0),TF04DPYMES DECIMAL NOT NULL DEFAULT (0),TF05DPYMES DECIMAL NOT NULL DEFAULT (0),TF06DPYMES DECIMAL NOT NULL DEFAULT (0),TF07DPYMES DECIMAL NOT NULL DEFAULT (0),TF08DPYMES DECIMAL NOT NULL DEFAULT (0),TF09DPYMES DECIMAL NOT NULL DEFAULT (0),TF10DPYMES DECIMAL NOT NULL DEFAULT (0),TF11DPYMES DECIMAL NOT NULL DEFAULT (0),TF12DPYMES DECIMAL NOT NULL DEFAULT (0))"
        ' Outside SQL Server the DEFAULT (0) clauses are removed, leaving the 24 month columns NOT
        ' NULL with no default, so inserts there must supply every TR and TF value.
        If Not SqlServer Then Sql = Replace(Sql, "DEFAULT (0)", "")
        Sql = Arregla_Sql(Sql)
        Call Datos.Sql(Sql, "", False, True)

        ' SQL Server gets a clustered primary key; other engines get a unique index under the same
        ' name I_DPYMES. Both allow one row per code, FASDPYMES and year.
        If SqlServer Then
            Sql = "ALTER TABLE [DPYMES] WITH NOCHECK ADD CONSTRAINT [I_DPYMES] PRIMARY KEY CLUSTERED ([CODDPYMES],[FASDPYMES],[ANODPYMES]) ON [PRIMARY]"
            Call Datos.Sql(Sql, "", False, True)
        Else
            Sql = "CREATE UNIQUE INDEX [I_DPYMES] ON [DPYMES]([CODDPYMES],[FASDPYMES],[ANODPYMES])"
            Call Datos.Sql(Sql, "", False, True)
        End If

        ' MiVersion advances here so the next step computes from the new number; the UPDATE then
        ' replaces the X mark with it.
        MiVersion = MiNuevaVersion
        Sql = "UPDATE VERSION SET VER = '" & MiNuevaVersion & "'"
        Call Datos.Sql(Sql, "", False, True)

        Abriendo.Text = "Nueva versión " & MiNuevaVersion & " actualizada"
        Application.DoEvents()
    End Sub



    ''' <summary>
    ''' Adds FASDPY to DPY and rekeys DPY on CODDPY plus FASDPY; it also adds CYCGRUCLI to CLI.
    ''' </summary>
    Sub Version_624_625()
        Dim MiNuevaVersion As String
        Dim MiVer As Integer
        Dim Sql As String

        MiVer = Val(Mid(MiVersion, 3, 3)) + 1

        MiNuevaVersion = Mid(MiVersion, 1, 2) & Format(MiVer, "000")

        Sql = "UPDATE VERSION SET VER = 'X" & MiVersion & "'"
        Call Datos.Sql(Sql, "", False, True)

        Depura("Actualizando versión " & MiVersion & " a " & MiNuevaVersion & " " & Datos.Datos_Catalogo_Usuario(), False)

        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiNuevaVersion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next

        'LOS CÓDIGOS A ACTUALIZAR
        Sql = "ALTER TABLE DPY ADD FASDPY CHAR(5) NOT NULL"
        ' On SQL Server the DEFAULT '' gives existing DPY rows an empty FASDPY, which a NOT NULL
        ' column added to a filled table needs; other engines get no default.
        If SqlServer Then Sql = Sql & " DEFAULT ''"
        Call Datos.Sql(Sql, "", False, True)

        Sql = "ALTER TABLE CLI ADD CYCGRUCLI VARCHAR(10)"
        Call Datos.Sql(Sql, "", False, True)


        ' The old single-column key is removed before the new one is added because both use the
        ' name I_DPY; each branch drops it in the form Version_623_624 created on that engine.
        If SqlServer Then
            Sql = "ALTER TABLE [DPY] DROP CONSTRAINT [I_DPY]"
            Call Datos.Sql(Sql, "", False, True)
        Else
            Sql = "DROP INDEX [I_DPY] ON [DPY]"
            Call Datos.Sql(Sql, "", False, True)
        End If


        ' The new key spans CODDPY and FASDPY, so one code may appear once per FASDPY value.
        If SqlServer Then
            Sql = "ALTER TABLE [DPY] WITH NOCHECK ADD CONSTRAINT [I_DPY] PRIMARY KEY CLUSTERED ([CODDPY],[FASDPY]) ON [PRIMARY]"
            Call Datos.Sql(Sql, "", False, True)
        Else
            Sql = "CREATE UNIQUE INDEX [I_DPY] ON [DPY]([CODDPY],[FASDPY])"
            Call Datos.Sql(Sql, "", False, True)
        End If


        MiVersion = MiNuevaVersion
        Sql = "UPDATE VERSION SET VER = '" & MiNuevaVersion & "'"
        Call Datos.Sql(Sql, "", False, True)

        Abriendo.Text = "Nueva versión " & MiNuevaVersion & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Widens name and serial columns in FAM, CO1 and PA1. It then creates DPY keyed on CODDPY, and
    ''' DPYMES keyed on code, FASDPYMES and year.
    ''' </summary>
    Sub Version_623_624()
        Dim MiNuevaVersion As String
        Dim MiVer As Integer
        Dim Sql As String

        MiVer = Val(Mid(MiVersion, 3, 3)) + 1

        MiNuevaVersion = Mid(MiVersion, 1, 2) & Format(MiVer, "000")

        Sql = "UPDATE VERSION SET VER = 'X" & MiVersion & "'"
        Call Datos.Sql(Sql, "", False, True)

        Depura("Actualizando versión " & MiVersion & " a " & MiNuevaVersion & " " & Datos.Datos_Catalogo_Usuario(), False)

        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiNuevaVersion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next

        'LOS CÓDIGOS A ACTUALIZAR

        Sql = "ALTER TABLE FAM ALTER COLUMN NOMFAM VARCHAR (50)"
        Call Datos.Sql(Sql, "", False, True)

        Sql = "ALTER TABLE CO1 ALTER COLUMN SRECO1 VARCHAR(30)"
        Call Datos.Sql(Sql, "", False, True)

        Sql = "ALTER TABLE PA1 ALTER COLUMN SREPA1 VARCHAR(30)"
        Call Datos.Sql(Sql, "", False, True)

        ' DPY is created without a key clause; the key is added separately below in the form each
        ' engine uses.
        Sql = "CREATE TABLE DPY ( CODDPY INT NOT NULL,  CRRDPY DECIMAL,  PRRRDPY DECIMAL,  TRRDPY DECIMAL,  TRREORDPY DECIMAL,  CPRDPY DECIMAL,  PPRRDPY DECIMAL,  TPRDPY DECIMAL,  CESTDPY DECIMAL,  PESTDPY DECIMAL,  TESTDPY DECIMAL,  CFRDPY DECIMAL,  PFRRDPY DECIMAL,  TFRDPY DECIMAL) "
        Sql = Arregla_Sql(Sql)
        Call Datos.Sql(Sql, "", False, True)

        If SqlServer Then
            Sql = "ALTER TABLE [DPY] WITH NOCHECK ADD CONSTRAINT [I_DPY] PRIMARY KEY CLUSTERED ([CODDPY]) ON [PRIMARY]"
            Call Datos.Sql(Sql, "", False, True)
        Else
            Sql = "CREATE UNIQUE INDEX [I_DPY] ON [DPY]([CODDPY])"
            Call Datos.Sql(Sql, "", False, True)
        End If

        ' This DPYMES has CODDPYMES as CHAR(8); Version_625_626 drops it and recreates it with an
        ' INT code.
        Sql = "CREATE TABLE DPYMES(CODDPYMES CHAR(8) NOT NULL,FASDPYMES CHAR(5) NOT NULL,ANODPYMES INT NOT NULL,TR01DPYMES DECIMAL NOT NULL DEFAULT (0),TR02DPYMES DECIMAL NOT NULL DEFAULT (0),TR03DPYMES DECIMAL NOT NULL DEFAULT (0),TR04DPYMES DECIMAL NOT NULL DEFAULT (0),TR05DPYMES DECIMAL NOT NULL DEFAULT (0),TR06DPYMES DECIMAL NOT NULL DEFAULT (0),TR07DPYMES DECIMAL NOT NULL DEFAULT (0),TR08DPYMES DECIMAL NOT NULL DEFAULT (0),TR09DPYMES DECIMAL NOT NULL DEFAULT (0),TR10DPYMES DECIMAL NOT NULL DEFAULT (0),TR11DPYMES DECIMAL NOT NULL DEFAULT (0),TR12DPYMES DECIMAL NOT NULL DEFAULT (0),TF01DPYMES DECIMAL NOT NULL DEFAULT (0),TF02DPYMES DECIMAL NOT NULL DEFAULT (0),TF03DPYMES DECIMAL NOT NULL DEFAULT (0),TF04DPYMES DECIMAL NOT NULL DEFAULT (0),TF05DPYMES DECIMAL NOT NULL DEFAULT (0),TF06DPYMES DECIMAL NOT NULL DEFAULT (0),TF07DPYMES DECIMAL NOT NULL DEFAULT (0),TF08DPYMES DECIMAL NOT NULL DEFAULT (0),TF09DPYMES DECIMAL NOT NULL DEFAULT (0),TF10DPYMES DECIMAL NOT NULL DEFAULT (0),TF11DPYMES DECIMAL NOT NULL DEFAULT (0),TF12DPYMES DECIMAL NOT NULL DEFAULT (0))"
        If Not SqlServer Then Sql = Replace(Sql, "DEFAULT (0)", "")
        Sql = Arregla_Sql(Sql)
        Call Datos.Sql(Sql, "", False, True)

        If SqlServer Then
            Sql = "ALTER TABLE [DPYMES] WITH NOCHECK ADD CONSTRAINT [I_DPYMES] PRIMARY KEY CLUSTERED ([CODDPYMES],[FASDPYMES],[ANODPYMES]) ON [PRIMARY]"
            Call Datos.Sql(Sql, "", False, True)
        Else
            Sql = "CREATE UNIQUE INDEX [I_DPYMES] ON [DPYMES]([CODDPYMES],[FASDPYMES],[ANODPYMES])"
            Call Datos.Sql(Sql, "", False, True)
        End If

        MiVersion = MiNuevaVersion
        Sql = "UPDATE VERSION SET VER = '" & MiNuevaVersion & "'"
        Call Datos.Sql(Sql, "", False, True)

        Abriendo.Text = "Nueva versión " & MiNuevaVersion & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Widens the SRE and JUS columns of CAR and CPR to VARCHAR(30).
    ''' </summary>
    Sub Version_622_623()
        Dim MiNuevaVersion As String
        Dim MiVer As Integer
        Dim Sql As String

        MiVer = Val(Mid(MiVersion, 3, 3)) + 1

        MiNuevaVersion = Mid(MiVersion, 1, 2) & Format(MiVer, "000")

        Sql = "UPDATE VERSION SET VER = 'X" & MiVersion & "'"
        Call Datos.Sql(Sql, "", False, True)

        Depura("Actualizando versión " & MiVersion & " a " & MiNuevaVersion & " " & Datos.Datos_Catalogo_Usuario(), False)

        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiNuevaVersion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next

        'LOS CÓDIGOS A ACTUALIZAR
        Sql = "ALTER TABLE CAR ALTER COLUMN SRECAR VARCHAR (30)"
        Call Datos.Sql(Sql, "", False, True)
        Sql = "ALTER TABLE CPR ALTER COLUMN SRECPR VARCHAR (30)"
        Call Datos.Sql(Sql, "", False, True)

        Sql = "ALTER TABLE CAR ALTER COLUMN JUSCAR VARCHAR (30)"
        Call Datos.Sql(Sql, "", False, True)
        Sql = "ALTER TABLE CPR ALTER COLUMN JUSCPR VARCHAR (30)"
        Call Datos.Sql(Sql, "", False, True)

        MiVersion = MiNuevaVersion
        Sql = "UPDATE VERSION SET VER = '" & MiNuevaVersion & "'"
        Call Datos.Sql(Sql, "", False, True)

        Abriendo.Text = "Nueva versión " & MiNuevaVersion & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Sets the NRE and SRE columns of eight tables to VARCHAR(30) NOT NULL, and the JUS columns of
    ''' CAS and DAS to VARCHAR(30) without NOT NULL.
    ''' </summary>
    Sub Version_621_622()
        Dim MiNuevaVersion As String
        Dim MiVer As Integer
        Dim Sql As String

        MiVer = Val(Mid(MiVersion, 3, 3)) + 1

        MiNuevaVersion = Mid(MiVersion, 1, 2) & Format(MiVer, "000")

        Sql = "UPDATE VERSION SET VER = 'X" & MiVersion & "'"
        Call Datos.Sql(Sql, "", False, True)

        Depura("Actualizando versión " & MiVersion & " a " & MiNuevaVersion & " " & Datos.Datos_Catalogo_Usuario(), False)

        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiNuevaVersion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next

        'LOS CÓDIGOS A ACTUALIZAR
        Sql = "ALTER TABLE CRC ALTER COLUMN NRECRC VARCHAR (30) NOT NULL"
        ' On SQL Server an ALTER COLUMN to NOT NULL fails if the column already holds a null; such
        ' a failure is skipped only under Iniciando7.
        Call Datos.Sql(Sql, "", False, True)
        Sql = "ALTER TABLE CRC ALTER COLUMN SRECRC VARCHAR (30) NOT NULL"
        Call Datos.Sql(Sql, "", False, True)

        Sql = "ALTER TABLE CPC ALTER COLUMN NRECPC VARCHAR (30) NOT NULL"
        Call Datos.Sql(Sql, "", False, True)
        Sql = "ALTER TABLE CPC ALTER COLUMN SRECPC VARCHAR (30) NOT NULL"
        Call Datos.Sql(Sql, "", False, True)

        Sql = "ALTER TABLE CAC ALTER COLUMN NRECAC VARCHAR (30) NOT NULL"
        Call Datos.Sql(Sql, "", False, True)
        Sql = "ALTER TABLE CAC ALTER COLUMN SRECAC VARCHAR (30) NOT NULL"
        Call Datos.Sql(Sql, "", False, True)

        Sql = "ALTER TABLE CFC ALTER COLUMN NRECFC VARCHAR (30) NOT NULL"
        Call Datos.Sql(Sql, "", False, True)
        Sql = "ALTER TABLE CFC ALTER COLUMN SRECFC VARCHAR (30) NOT NULL"
        Call Datos.Sql(Sql, "", False, True)

        Sql = "ALTER TABLE CRP ALTER COLUMN NRECRP VARCHAR (30) NOT NULL"
        Call Datos.Sql(Sql, "", False, True)
        Sql = "ALTER TABLE CRP ALTER COLUMN SRECRP VARCHAR (30) NOT NULL"
        Call Datos.Sql(Sql, "", False, True)

        Sql = "ALTER TABLE CPP ALTER COLUMN NRECPP VARCHAR (30) NOT NULL"
        Call Datos.Sql(Sql, "", False, True)
        Sql = "ALTER TABLE CPP ALTER COLUMN SRECPP VARCHAR (30) NOT NULL"
        Call Datos.Sql(Sql, "", False, True)

        Sql = "ALTER TABLE CAP ALTER COLUMN NRECAP VARCHAR (30) NOT NULL"
        Call Datos.Sql(Sql, "", False, True)
        Sql = "ALTER TABLE CAP ALTER COLUMN SRECAP VARCHAR (30) NOT NULL"
        Call Datos.Sql(Sql, "", False, True)

        Sql = "ALTER TABLE CFP ALTER COLUMN NRECFP VARCHAR (30) NOT NULL"
        Call Datos.Sql(Sql, "", False, True)
        Sql = "ALTER TABLE CFP ALTER COLUMN SRECFP VARCHAR (30) NOT NULL"
        Call Datos.Sql(Sql, "", False, True)

        Sql = "ALTER TABLE CAS ALTER COLUMN JUSCAS VARCHAR (30)"
        Call Datos.Sql(Sql, "", False, True)

        Sql = "ALTER TABLE DAS ALTER COLUMN JUSDAS VARCHAR (30)"
        Call Datos.Sql(Sql, "", False, True)

        MiVersion = MiNuevaVersion
        Sql = "UPDATE VERSION SET VER = '" & MiNuevaVersion & "'"
        Call Datos.Sql(Sql, "", False, True)

        Abriendo.Text = "Nueva versión " & MiNuevaVersion & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Adds two account columns to FAS and creates KMAQ keyed on MAQKMAQ and LINKMAQ.
    ''' </summary>
    Sub Version_620_621()
        Dim MiNuevaVersion As String
        Dim MiVer As Integer
        Dim Sql As String

        MiVer = Val(Mid(MiVersion, 3, 3)) + 1

        MiNuevaVersion = Mid(MiVersion, 1, 2) & Format(MiVer, "000")

        Sql = "UPDATE VERSION SET VER = 'X" & MiVersion & "'"
        Call Datos.Sql(Sql, "", False, True)

        Depura("Actualizando versión " & MiVersion & " a " & MiNuevaVersion & " " & Datos.Datos_Catalogo_Usuario(), False)

        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiNuevaVersion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next

        'LOS CÓDIGOS A ACTUALIZAR
        Sql = "ALTER TABLE FAS ADD CUECOMFAS CHAR(10)"
        Sql = Arregla_Sql(Sql)
        Call Datos.Sql(Sql, "", False, True)

        Sql = "ALTER TABLE FAS ADD CUEVENFAS CHAR(10)"
        Sql = Arregla_Sql(Sql)
        Call Datos.Sql(Sql, "", False, True)

        Sql = "CREATE TABLE KMAQ ( MAQKMAQ INT NOT NULL ,  LINKMAQ INT NOT NULL ,  FECKMAQ DATE NOT NULL ,  HORKMAQ DECIMAL NOT NULL ,  CANKMAQ DECIMAL NOT NULL )"
        Sql = Arregla_Sql(Sql)
        Call Datos.Sql(Sql, "", False, True)

        ' FECKMAQ is not part of the key, so each machine and line pair holds a single row
        ' whatever its date.
        If SqlServer Then
            Sql = "ALTER TABLE [KMAQ] WITH NOCHECK ADD CONSTRAINT [I_KMAQ] PRIMARY KEY CLUSTERED ([MAQKMAQ],[LINKMAQ]) ON [PRIMARY]"
            Call Datos.Sql(Sql, "", False, True)
        Else
            Sql = "CREATE UNIQUE INDEX [I_KMAQ] ON [KMAQ]([MAQKMAQ],[LINKMAQ])"
            Call Datos.Sql(Sql, "", False, True)
        End If

        MiVersion = MiNuevaVersion
        Sql = "UPDATE VERSION SET VER = '" & MiNuevaVersion & "'"
        Call Datos.Sql(Sql, "", False, True)

        Abriendo.Text = "Nueva versión " & MiNuevaVersion & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Normalizes DIE.ESTDIE to A or N and binds a default of A on SQL Server. It also adds DIECLI
    ''' integer columns to DRP, DPP, DAP and DFP.
    ''' </summary>
    Sub Version_619_620()
        Dim MiNuevaVersion As String
        Dim MiVer As Integer
        Dim Sql As String

        MiVer = Val(Mid(MiVersion, 3, 3)) + 1

        MiNuevaVersion = Mid(MiVersion, 1, 2) & Format(MiVer, "000")

        Sql = "UPDATE VERSION SET VER = 'X" & MiVersion & "'"
        Call Datos.Sql(Sql, "", False, True)

        Depura("Actualizando versión " & MiVersion & " a " & MiNuevaVersion & " " & Datos.Datos_Catalogo_Usuario(), False)

        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiNuevaVersion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next

        'LOS CÓDIGOS A ACTUALIZAR
        Sql = "UPDATE DIE SET ESTDIE = 'A' WHERE (ESTDIE IS NULL) OR (ESTDIE <> 'A' AND ESTDIE <> 'N')"
        ' After this UPDATE, ESTDIE holds only A or N: nulls and any other value become A.
        Call Datos.Sql(Sql, "", False, True)
        If SqlServer Then
            'CREAR CONSTRAINT PARA ESTDIE
            Dim Ds As DataSet = Datos.Sel("SELECT NAME FROM SYSOBJECTS WHERE NAME = 'DEF_A' AND XTYPE = 'D'", "", "", False, False, "", "", False)
            If Ds.Tables(0).Rows.Count = 0 Then Datos.Sql("CREATE DEFAULT DEF_A AS 'A'", "", False, True)
            ' Binding DEF_A to DIE.ESTDIE makes inserts that omit ESTDIE store A; the bind runs
            ' whether the default was just created or already existed.
            Datos.Sql("exec SP_BINDEFAULT DEF_A,'DIE.ESTDIE'", "", False, True)
        End If

        ' The four ALTERs add the same integer column, named with each table's suffix, to DRP,
        ' DPP, DAP and DFP.
        Sql = "ALTER TABLE DRP ADD DIECLIDRP INTEGER"
        Sql = Arregla_Sql(Sql)
        Call Datos.Sql(Sql, "", False, True)

        Sql = "ALTER TABLE DPP ADD DIECLIDPP INTEGER"
        Sql = Arregla_Sql(Sql)
        Call Datos.Sql(Sql, "", False, True)

        Sql = "ALTER TABLE DAP ADD DIECLIDAP INTEGER"
        Sql = Arregla_Sql(Sql)
        Call Datos.Sql(Sql, "", False, True)

        Sql = "ALTER TABLE DFP ADD DIECLIDFP INTEGER"
        Sql = Arregla_Sql(Sql)
        Call Datos.Sql(Sql, "", False, True)


        ' As in every step, the shared version advances before the VERSION row is rewritten
        ' without its X mark.
        MiVersion = MiNuevaVersion
        Sql = "UPDATE VERSION SET VER = '" & MiNuevaVersion & "'"
        Call Datos.Sql(Sql, "", False, True)

        Abriendo.Text = "Nueva versión " & MiNuevaVersion & " actualizada"
        Application.DoEvents()
    End Sub


End Class
