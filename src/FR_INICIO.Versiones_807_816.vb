' Upgrades a database schema one version step at a time, each step moving the stored version to
' the next value. Every step reads the shared MiVersion and derives the next version from it. It
' then marks the VERSION table with an X-prefixed copy of the old value, runs its ALTER or CREATE
' statements through Sql and Arregla_Sql, and writes the new value to both MiVersion and VERSION.
' Each step reads MiVersion as the previous step left it, and several steps change columns or
' tables an earlier step created, so the steps must run in ascending order. Progress is shown in
' the Abriendo label while the cursor shows a wait state.
Partial Public Class FR_INICIO
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Adds lot, date and integer columns to DRR and two columns to PAIANI, then widens the
    ''' vendor-name columns of DRR and FANI.
    ''' </summary>
    Sub Version_815_816()
        Dim Nuevo As String
        Dim Contador As Integer

        ' Keeps the first two characters and increments the three after them: a MiVersion of
        ' "08815" gives Contador 816 and Nuevo "08816". A non-numeric segment makes Val return 0,
        ' giving a suffix of 001. A segment of 999 gives 1000, and Format$ with "000" pads without
        ' truncating, so Nuevo grows to six characters.
        Contador = Val(Mid$(MiVersion, 3, 3)) + 1
        Nuevo = Mid$(MiVersion, 1, 2) + Format$(Contador, "000")

        ' Marks the stored version with a leading X before any schema change, so the table shows a
        ' step in progress. The mark is replaced by the new value only at the end of the method.
        Sql("UPDATE VERSION SET VER = 'X" + MiVersion + "'", "", False, True)
        Depura("Actualizando versión " + MiVersion + " a " + Nuevo + " " + Datos_Catalogo_Usuario, False)
        Abriendo.Text = "(" + Glo_Catalogo + ") Actualizando versión " + MiVersion + " a " + Nuevo + ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        ' Lets the form repaint the label and cursor before the statements start.
        Application.DoEvents()
        ' Only when Iniciando7 is set are failed statements skipped so the remaining ones still
        ' run. Otherwise an exception from any statement leaves the method before MiVersion and
        ' VER are advanced, and the X mark stays in place.
        If Iniciando7 Then On Error Resume Next
        Sql(Arregla_Sql("ALTER TABLE DRR ADD LOTPRODRR VARCHAR(20)"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE DRR ADD FNADRR DATE"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE DRR ADD FSADRR DATE"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE DRR ADD PCRDRR INTEGER"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE PAIANI ADD ABRPAIANI CHAR(2)"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE PAIANI ADD ID2PAIANI VARCHAR(30)"), "", False, True)
        ' Both vendor-name columns were created with 20 characters by Version_809_810; these
        ' statements widen them to 40.
        Sql(Arregla_Sql("ALTER TABLE DRR ALTER COLUMN DENVENDRR VARCHAR(40)"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE FANI ALTER COLUMN DENVENFANI VARCHAR(40)"), "", False, True)

        ' Advanced only after all statements have run, so the next step computes its own version
        ' from this one.
        MiVersion = Nuevo
        ' Overwrites the X-marked value written at the start, which ends the in-progress state for
        ' this step.
        Sql("UPDATE VERSION SET VER = '" + Nuevo + "'", "", False, True)
        Abriendo.Text = "Nueva versión " + Nuevo + " actualizada"
        System.Windows.Forms.Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Adds five columns to ARA, each in a separate statement. When errors are resumed, one failing
    ''' column does not stop the rest.
    ''' </summary>
    Sub Version_814_815()
        Dim Nuevo As String
        Dim Contador As Integer

        Contador = Val(Mid$(MiVersion, 3, 3)) + 1
        Nuevo = Mid$(MiVersion, 1, 2) + Format$(Contador, "000")

        Sql("UPDATE VERSION SET VER = 'X" + MiVersion + "'", "", False, True)
        Depura("Actualizando versión " + MiVersion + " a " + Nuevo + " " + Datos_Catalogo_Usuario, False)
        Abriendo.Text = "(" + Glo_Catalogo + ") Actualizando versión " + MiVersion + " a " + Nuevo + ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next
        Sql(Arregla_Sql("ALTER TABLE ARA ADD PAIORIARA INTEGER"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE ARA ADD PUERTOARA VARCHAR(30)"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE ARA ADD ZONPESARA VARCHAR(30)"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE ARA ADD PRESENARA VARCHAR(30)"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE ARA ADD OBTENARA VARCHAR(30)"), "", False, True)

        MiVersion = Nuevo
        Sql("UPDATE VERSION SET VER = '" + Nuevo + "'", "", False, True)
        Abriendo.Text = "Nueva versión " + Nuevo + " actualizada"
        System.Windows.Forms.Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Adds four columns to CFA and creates the two tables SECCFA and SUBCFA, each keyed on its
    ''' code column.
    ''' </summary>
    Sub Version_813_814()
        Dim Nuevo As String
        Dim Contador As Integer
        Dim SqlCmds As String

        Contador = Val(Mid$(MiVersion, 3, 3)) + 1
        Nuevo = Mid$(MiVersion, 1, 2) + Format$(Contador, "000")

        Sql("UPDATE VERSION SET VER = 'X" + MiVersion + "'", "", False, True)
        Depura("Actualizando versión " + MiVersion + " a " + Nuevo + " " + Datos_Catalogo_Usuario, False)
        Abriendo.Text = "(" + Glo_Catalogo + ") Actualizando versión " + MiVersion + " a " + Nuevo + ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next
        Sql(Arregla_Sql("ALTER TABLE CFA ADD FECCARCFA DATE"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE CFA ADD OB1CFA MEMO"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE CFA ADD PR2CFA INTEGER"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE CFA ADD PAGTRACFA CHAR(1)"), "", False, True)

        SqlCmds = "CREATE TABLE SECCFA ( CODSECCFA VARCHAR(10) NOT NULL ,  NOMSECCFA VARCHAR(40) ) "
        Sql(Arregla_Sql(SqlCmds), "", False, True)
        ' SQL Server gets a clustered primary key on the code column. Any other engine gets a
        ' unique index with the same name, so codes stay unique on both.
        If SqlServer Then
            Sql("ALTER TABLE [SECCFA] WITH NOCHECK ADD CONSTRAINT [I_SECCFA] PRIMARY KEY CLUSTERED ([CODSECCFA]) ON [PRIMARY]", "", False, True)
        Else
            Sql("CREATE UNIQUE INDEX [I_SECCFA] ON [SECCFA]([CODSECCFA])", "", False, True)
        End If

        SqlCmds = "CREATE TABLE SUBCFA ( CODSUBCFA VARCHAR(10) NOT NULL ,  NOMSUBCFA VARCHAR(40) ) "
        Sql(Arregla_Sql(SqlCmds), "", False, True)
        If SqlServer Then
            Sql("ALTER TABLE [SUBCFA] WITH NOCHECK ADD CONSTRAINT [I_SUBCFA] PRIMARY KEY CLUSTERED ([CODSUBCFA]) ON [PRIMARY]", "", False, True)
        Else
            Sql("CREATE UNIQUE INDEX [I_SUBCFA] ON [SUBCFA]([CODSUBCFA])", "", False, True)
        End If

        MiVersion = Nuevo
        Sql("UPDATE VERSION SET VER = '" + Nuevo + "'", "", False, True)
        Abriendo.Text = "Nueva versión " + Nuevo + " actualizada"
        System.Windows.Forms.Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Replaces the FECDIEPLA column that Version_811_812 created as INTEGER with a DATE column.
    ''' </summary>
    Sub Version_812_813()
        Dim Nuevo As String
        Dim Contador As Integer

        Contador = Val(Mid$(MiVersion, 3, 3)) + 1
        Nuevo = Mid$(MiVersion, 1, 2) + Format$(Contador, "000")

        Sql("UPDATE VERSION SET VER = 'X" + MiVersion + "'", "", False, True)
        Depura("Actualizando versión " + MiVersion + " a " + Nuevo + " " + Datos_Catalogo_Usuario, False)
        Abriendo.Text = "(" + Glo_Catalogo + ") Actualizando versión " + MiVersion + " a " + Nuevo + ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next
        ' The column is dropped and re-added rather than altered in place, so any values it held
        ' are not carried over to the new column.
        Sql(Arregla_Sql("ALTER TABLE DIEPLA DROP COLUMN FECDIEPLA"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE DIEPLA ADD FECDIEPLA DATE NOT NULL"), "", False, True)

        MiVersion = Nuevo
        Sql("UPDATE VERSION SET VER = '" + Nuevo + "'", "", False, True)
        Abriendo.Text = "Nueva versión " + Nuevo + " actualizada"
        System.Windows.Forms.Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Creates the DIEPLA table, whose rows are unique on the combination of DIEDIEPLA, ORDDIEPLA
    ''' and LINDIEPLA.
    ''' </summary>
    Sub Version_811_812()
        Dim Nuevo As String
        Dim Contador As Integer
        Dim SqlCmds As String

        Contador = Val(Mid$(MiVersion, 3, 3)) + 1
        Nuevo = Mid$(MiVersion, 1, 2) + Format$(Contador, "000")

        Sql("UPDATE VERSION SET VER = 'X" + MiVersion + "'", "", False, True)
        Depura("Actualizando versión " + MiVersion + " a " + Nuevo + " " + Datos_Catalogo_Usuario, False)
        Abriendo.Text = "(" + Glo_Catalogo + ") Actualizando versión " + MiVersion + " a " + Nuevo + ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next
        SqlCmds = "CREATE TABLE DIEPLA ( DIEDIEPLA INTEGER NOT NULL ,  ORDDIEPLA VARCHAR(10) NOT NULL ,  LINDIEPLA INTEGER NOT NULL ,  OPEDIEPLA INTEGER NOT NULL ,  FECDIEPLA INTEGER NOT NULL ,  OBSDIEPLA VARCHAR(100) ) "
        Sql(Arregla_Sql(SqlCmds), "", False, True)
        ' The same three columns form the key on either engine: a clustered primary key on SQL
        ' Server, or a unique index elsewhere.
        If SqlServer Then
            Sql("ALTER TABLE [DIEPLA] WITH NOCHECK ADD CONSTRAINT [I_DIEPLA] PRIMARY KEY CLUSTERED ([DIEDIEPLA],[ORDDIEPLA],[LINDIEPLA]) ON [PRIMARY]", "", False, True)
        Else
            Sql("CREATE UNIQUE INDEX [I_DIEPLA] ON [DIEPLA]([DIEDIEPLA],[ORDDIEPLA],[LINDIEPLA])", "", False, True)
        End If

        MiVersion = Nuevo
        Sql("UPDATE VERSION SET VER = '" + Nuevo + "'", "", False, True)
        Abriendo.Text = "Nueva versión " + Nuevo + " actualizada"
        System.Windows.Forms.Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Removes PSEDRR, which Version_809_810 added, and adds PDEDRR to DRR in its place.
    ''' </summary>
    Sub Version_810_811()
        Dim Nuevo As String
        Dim Contador As Integer
        Dim SqlCmds As String

        Contador = Val(Mid$(MiVersion, 3, 3)) + 1
        Nuevo = Mid$(MiVersion, 1, 2) + Format$(Contador, "000")

        Sql("UPDATE VERSION SET VER = 'X" + MiVersion + "'", "", False, True)
        Depura("Actualizando versión " + MiVersion + " a " + Nuevo + " " + Datos_Catalogo_Usuario, False)
        Abriendo.Text = "(" + Glo_Catalogo + ") Actualizando versión " + MiVersion + " a " + Nuevo + ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next
        SqlCmds = "ALTER TABLE DRR DROP COLUMN PSEDRR "
        Sql(Arregla_Sql(SqlCmds), "", False, True)
        SqlCmds = "ALTER TABLE DRR ADD PDEDRR INTEGER"
        Sql(Arregla_Sql(SqlCmds), "", False, True)

        MiVersion = Nuevo
        Sql("UPDATE VERSION SET VER = '" + Nuevo + "'", "", False, True)
        Abriendo.Text = "Nueva versión " + Nuevo + " actualizada"
        System.Windows.Forms.Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Adds parallel columns to DRR and FANI: a vendor name, a date and four 40-character ET fields
    ''' on each table. DRR also gets three integer columns of its own.
    ''' </summary>
    Sub Version_809_810()
        Dim Nuevo As String
        Dim Contador As Integer
        Dim SqlCmds As String

        Contador = Val(Mid$(MiVersion, 3, 3)) + 1
        Nuevo = Mid$(MiVersion, 1, 2) + Format$(Contador, "000")

        Sql("UPDATE VERSION SET VER = 'X" + MiVersion + "'", "", False, True)
        Depura("Actualizando versión " + MiVersion + " a " + Nuevo + " " + Datos_Catalogo_Usuario, False)
        Abriendo.Text = "(" + Glo_Catalogo + ") Actualizando versión " + MiVersion + " a " + Nuevo + ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next
        SqlCmds = "ALTER TABLE DRR ADD DENVENDRR VARCHAR(20)"
        Sql(Arregla_Sql(SqlCmds), "", False, True)
        SqlCmds = "ALTER TABLE FANI ADD DENVENFANI VARCHAR(20)"
        Sql(Arregla_Sql(SqlCmds), "", False, True)
        SqlCmds = "ALTER TABLE DRR ADD FPRDRR DATE"
        Sql(Arregla_Sql(SqlCmds), "", False, True)
        SqlCmds = "ALTER TABLE FANI ADD FPRFANI DATE"
        Sql(Arregla_Sql(SqlCmds), "", False, True)
        SqlCmds = "ALTER TABLE DRR ADD PNADRR INTEGER"
        Sql(Arregla_Sql(SqlCmds), "", False, True)
        SqlCmds = "ALTER TABLE DRR ADD PSADRR INTEGER"
        Sql(Arregla_Sql(SqlCmds), "", False, True)
        ' This column is dropped again by Version_810_811.
        SqlCmds = "ALTER TABLE DRR ADD PSEDRR INTEGER"
        Sql(Arregla_Sql(SqlCmds), "", False, True)
        SqlCmds = "ALTER TABLE DRR ADD ET1DRR VARCHAR(40)"
        Sql(Arregla_Sql(SqlCmds), "", False, True)
        SqlCmds = "ALTER TABLE DRR ADD ET2DRR VARCHAR(40)"
        Sql(Arregla_Sql(SqlCmds), "", False, True)
        SqlCmds = "ALTER TABLE DRR ADD ET3DRR VARCHAR(40)"
        Sql(Arregla_Sql(SqlCmds), "", False, True)
        SqlCmds = "ALTER TABLE DRR ADD ET4DRR VARCHAR(40)"
        Sql(Arregla_Sql(SqlCmds), "", False, True)
        SqlCmds = "ALTER TABLE FANI ADD ET1FANI VARCHAR(40)"
        Sql(Arregla_Sql(SqlCmds), "", False, True)
        SqlCmds = "ALTER TABLE FANI ADD ET2FANI VARCHAR(40)"
        Sql(Arregla_Sql(SqlCmds), "", False, True)
        SqlCmds = "ALTER TABLE FANI ADD ET3FANI VARCHAR(40)"
        Sql(Arregla_Sql(SqlCmds), "", False, True)
        SqlCmds = "ALTER TABLE FANI ADD ET4FANI VARCHAR(40)"
        Sql(Arregla_Sql(SqlCmds), "", False, True)

        MiVersion = Nuevo
        Sql("UPDATE VERSION SET VER = '" + Nuevo + "'", "", False, True)
        Abriendo.Text = "Nueva versión " + Nuevo + " actualizada"
        System.Windows.Forms.Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Adds three CFA columns whose definitions depend on the database engine.
    ''' </summary>
    Sub Version_808_809()
        Dim Nuevo As String
        Dim Contador As Integer
        Dim SqlCmds As String

        Contador = Val(Mid$(MiVersion, 3, 3)) + 1
        Nuevo = Mid$(MiVersion, 1, 2) + Format$(Contador, "000")

        Sql("UPDATE VERSION SET VER = 'X" + MiVersion + "'", "", False, True)
        Depura("Actualizando versión " + MiVersion + " a " + Nuevo + " " + Datos_Catalogo_Usuario, False)
        Abriendo.Text = "(" + Glo_Catalogo + ") Actualizando versión " + MiVersion + " a " + Nuevo + ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next
        ' On SQL Server the columns are NOT NULL with defaults of an empty string or 0, so
        ' existing rows receive a value when each column is added. On the other engine the same
        ' columns are added as nullable, so existing rows hold NULL.
        If SqlServer Then
            SqlCmds = "ALTER TABLE CFA ADD DOCCAPCFA CHAR(3) NOT NULL DEFAULT ''"
            Sql(Arregla_Sql(SqlCmds), "", False, True)
            SqlCmds = "ALTER TABLE CFA ADD TIPCAPCFA CHAR(1) NOT NULL DEFAULT ''"
            Sql(Arregla_Sql(SqlCmds), "", False, True)
            SqlCmds = "ALTER TABLE CFA ADD NUMCAPCFA INT NOT NULL DEFAULT 0"
            Sql(Arregla_Sql(SqlCmds), "", False, True)
        Else
            SqlCmds = "ALTER TABLE CFA ADD DOCCAPCFA CHAR(3)"
            Sql(Arregla_Sql(SqlCmds), "", False, True)
            SqlCmds = "ALTER TABLE CFA ADD TIPCAPCFA CHAR(1)"
            Sql(Arregla_Sql(SqlCmds), "", False, True)
            SqlCmds = "ALTER TABLE CFA ADD NUMCAPCFA INT"
            Sql(Arregla_Sql(SqlCmds), "", False, True)
        End If

        MiVersion = Nuevo
        Sql("UPDATE VERSION SET VER = '" + Nuevo + "'", "", False, True)
        Abriendo.Text = "Nueva versión " + Nuevo + " actualizada"
        System.Windows.Forms.Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Adds the single integer column DIEDFC to DFC, wrapped in the same version bookkeeping as
    ''' every other step.
    ''' </summary>
    Sub Version_807_808()
        Dim Nuevo As String
        Dim Contador As Integer
        Dim SqlCmds As String

        Contador = Val(Mid$(MiVersion, 3, 3)) + 1
        Nuevo = Mid$(MiVersion, 1, 2) + Format$(Contador, "000")

        Sql("UPDATE VERSION SET VER = 'X" + MiVersion + "'", "", False, True)
        Depura("Actualizando versión " + MiVersion + " a " + Nuevo + " " + Datos_Catalogo_Usuario, False)
        Abriendo.Text = "(" + Glo_Catalogo + ") Actualizando versión " + MiVersion + " a " + Nuevo + ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next
        SqlCmds = "ALTER TABLE DFC ADD DIEDFC INTEGER"
        Sql(Arregla_Sql(SqlCmds), "", False, True)

        MiVersion = Nuevo
        Sql("UPDATE VERSION SET VER = '" + Nuevo + "'", "", False, True)
        Abriendo.Text = "Nueva versión " + Nuevo + " actualizada"
        System.Windows.Forms.Application.DoEvents()
    End Sub

End Class
