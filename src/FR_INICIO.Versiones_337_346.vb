' Brings a database schema forward one version at a time, from 337 to 346, with one public method
' for each step. Every step follows the same pattern. It derives the next version string from the
' shared MiVersion field, stamps the VERSION table with an X-prefixed copy of the current version
' and shows progress on the Abriendo label. It then runs its schema statements through Datos.Sql
' and finally stores the new version in both MiVersion and the VERSION table. Because each step
' reads the MiVersion left by the step before, the steps must run in ascending order; a step
' called out of order still writes MiVersion plus one, not the number in its name.
Partial Public Class FR_INICIO
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Adds PASCAJM to the CAJM table (created by the 342-343 step) unless
    ''' Se_Sustituye_Tabla("CAJM") is true, and drops two columns each from COB and PAG. The next
    ''' version keeps the first two characters of MiVersion, reads characters 3 to 5 as a number,
    ''' adds one and pads it to three digits, so a MiVersion of "10345" gives "10346".
    ''' </summary>
    Public Sub Version_345_346()

        'Update 345 - 346
        Dim MiPreVersion As String = Mid(MiVersion, 1, 2) & Format(CInt(Val(Mid(MiVersion, 3, 3)) + 1), "000")
        Dim MiSql As String
        ' The VERSION table holds the old version prefixed with X while this step runs, and only
        ' the final UPDATE replaces it, so a step that stops on an error leaves the X-marked value
        ' behind.
        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & MiPreVersion & " " & Datos.Datos_Catalogo_Usuario(), False)
        ' Glo_Catalogo is shown so the user sees which catalogue is being upgraded; DoEvents below
        ' lets the label and wait cursor repaint before the SQL statements run.
        Me.Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiPreVersion & ". Espere..."
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
        Application.DoEvents()

        ' When Iniciando7 is true, any statement that fails from here on is skipped, such as
        ' adding a column that already exists, and the step still reaches its version update; when
        ' it is false, the first error leaves the method and the version is not advanced.
        If Iniciando7 Then
            On Error Resume Next
        End If

        ' The column is added only when Se_Sustituye_Tabla returns False for the table; otherwise
        ' CAJM is left untouched in this step.
        If Not Se_Sustituye_Tabla("CAJM") Then
            MiSql = "ALTER TABLE CAJM ADD PASCAJM CHAR(4)"
            Datos.Sql(Arregla_Sql(MiSql), "", False, True)
        End If

        ' These four drops have no table guard, so they run on every database, and each passes
        ' through Arregla_Sql before execution.
        MiSql = "ALTER TABLE COB DROP COLUMN CUCCOB"
        Datos.Sql(Arregla_Sql(MiSql), "", False, True)
        MiSql = "ALTER TABLE COB DROP COLUMN CUACOB"
        Datos.Sql(Arregla_Sql(MiSql), "", False, True)

        MiSql = "ALTER TABLE PAG DROP COLUMN CUCPAG"
        Datos.Sql(Arregla_Sql(MiSql), "", False, True)
        MiSql = "ALTER TABLE PAG DROP COLUMN CUAPAG"
        Datos.Sql(Arregla_Sql(MiSql), "", False, True)

        ' MiVersion is updated before the database because the next step computes its own target
        ' from MiVersion and must start from this step's result.
        MiVersion = MiPreVersion
        Datos.Sql("UPDATE VERSION SET VER = '" & MiPreVersion & "'", "", False, True)

        Me.Abriendo.Text = "Nueva versión " & MiPreVersion & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Drops DSCART from ART, the column that the 343-344 step adds, unless
    ''' Se_Sustituye_Tabla("ART") is true; both steps use the same guard.
    ''' </summary>
    Public Sub Version_344_345()

        'Update 344 - 345
        Dim MiPreVersion As String = Mid(MiVersion, 1, 2) & Format(CInt(Val(Mid(MiVersion, 3, 3)) + 1), "000")
        Dim MiSql As String
        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & MiPreVersion & " " & Datos.Datos_Catalogo_Usuario(), False)
        Me.Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiPreVersion & ". Espere..."
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then
            On Error Resume Next
        End If

        If Not Se_Sustituye_Tabla("ART") Then
            MiSql = "ALTER TABLE ART DROP COLUMN DSCART"
            Datos.Sql(Arregla_Sql(MiSql), "", False, True)
        End If

        MiVersion = MiPreVersion
        Datos.Sql("UPDATE VERSION SET VER = '" & MiPreVersion & "'", "", False, True)

        Me.Abriendo.Text = "Nueva versión " & MiPreVersion & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Adds the one-character DSCART column to ART, guarded by Se_Sustituye_Tabla as in the other
    ''' ART steps.
    ''' </summary>
    Public Sub Version_343_344()

        'Update 343 - 344
        Dim MiPreVersion As String = Mid(MiVersion, 1, 2) & Format(CInt(Val(Mid(MiVersion, 3, 3)) + 1), "000")
        Dim MiSql As String
        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & MiPreVersion & " " & Datos.Datos_Catalogo_Usuario(), False)
        Me.Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiPreVersion & ". Espere..."
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then
            On Error Resume Next
        End If

        If Not Se_Sustituye_Tabla("ART") Then
            MiSql = "ALTER TABLE ART ADD DSCART CHAR(1)"
            Datos.Sql(Arregla_Sql(MiSql), "", False, True)
        End If

        MiVersion = MiPreVersion
        Datos.Sql("UPDATE VERSION SET VER = '" & MiPreVersion & "'", "", False, True)

        Me.Abriendo.Text = "Nueva versión " & MiPreVersion & " actualizada"
        Application.DoEvents()
    End Sub


    ''' <summary>
    ''' Creates the CAJM table and its key on every database, and changes DFC and ARA only in the
    ''' IXBERIX case.
    ''' </summary>
    Public Sub Version_342_343()

        'Update 342 - 343
        Dim MiPreVersion As String = Mid(MiVersion, 1, 2) & Format(CInt(Val(Mid(MiVersion, 3, 3)) + 1), "000")
        Dim MiSql As String
        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & MiPreVersion & " " & Datos.Datos_Catalogo_Usuario(), False)
        Me.Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiPreVersion & ". Espere..."
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then
            On Error Resume Next
        End If

        ' These changes apply only when Empresa("IXBERIX") is true. Other databases get no DFC or
        ' ARA changes in this step.
        If Empresa("IXBERIX") Then

            MiSql = "ALTER TABLE DFC ADD A_TARADFC DECIMAL"
            Datos.Sql(Arregla_Sql(MiSql), "", False, True)
            ' Nulls are set to 0 first because making A_TARAARA NOT NULL fails while any row still
            ' holds NULL; reversing these two statements would make the ALTER fail.
            MiSql = "UPDATE ARA SET A_TARAARA = 0 WHERE A_TARAARA IS NULL"
            Datos.Sql(Arregla_Sql(MiSql), "", False, True)
            MiSql = "ALTER TABLE ARA ALTER COLUMN A_TARAARA DECIMAL NOT NULL"
            Datos.Sql(Arregla_Sql(MiSql), "", False, True)

        End If

        'NUEVA TABLA DE MOVIMIENTOS DE CAJA
        MiSql = "CREATE TABLE CAJM ( CODCAJM INTEGER NOT NULL ,  NOMCAJM CHAR(35) NOT NULL,  RESCAJM CHAR(8) )  "
        ' CREATE TABLE has no existence check, so on a second run it fails, and it is skipped only
        ' when Iniciando7 has turned on Resume Next.
        Datos.Sql(Arregla_Sql(MiSql), "", False, True)

        ' SQL Server gets a clustered primary key named I_CAJM; other engines get a unique index
        ' with the same name on CODCAJM. These statements are sent directly, not through
        ' Arregla_Sql, and each branch uses the syntax of its own engine.
        If SqlServer Then
            Datos.Sql("ALTER TABLE [CAJM] WITH NOCHECK ADD CONSTRAINT [I_CAJM] PRIMARY KEY CLUSTERED ([CODCAJM]) ON [PRIMARY]", "", False, True)
        Else
            Datos.Sql("CREATE UNIQUE INDEX [I_CAJM] ON [CAJM]([CODCAJM])", "", False, True)
        End If

        MiVersion = MiPreVersion
        Datos.Sql("UPDATE VERSION SET VER = '" & MiPreVersion & "'", "", False, True)

        Me.Abriendo.Text = "Nueva versión " & MiPreVersion & " actualizada"
        Application.DoEvents()
    End Sub


    ''' <summary>
    ''' Adds a decimal HOR column to each of CRP, CPP, CAP and CFP on every database, with no table
    ''' guard.
    ''' </summary>
    Public Sub Version_341_342()

        'Update 341 - 342
        Dim MiPreVersion As String = Mid(MiVersion, 1, 2) & Format(CInt(Val(Mid(MiVersion, 3, 3)) + 1), "000")
        Dim MiSql As String
        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & MiPreVersion & " " & Datos.Datos_Catalogo_Usuario(), False)
        Me.Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiPreVersion & ". Espere..."
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then
            On Error Resume Next
        End If

        MiSql = "ALTER TABLE CRP ADD HORCRP DECIMAL"
        Datos.Sql(Arregla_Sql(MiSql), "", False, True)
        MiSql = "ALTER TABLE CPP ADD HORCPP DECIMAL"
        Datos.Sql(Arregla_Sql(MiSql), "", False, True)
        MiSql = "ALTER TABLE CAP ADD HORCAP DECIMAL"
        Datos.Sql(Arregla_Sql(MiSql), "", False, True)
        MiSql = "ALTER TABLE CFP ADD HORCFP DECIMAL"
        Datos.Sql(Arregla_Sql(MiSql), "", False, True)

        MiVersion = MiPreVersion
        Datos.Sql("UPDATE VERSION SET VER = '" & MiPreVersion & "'", "", False, True)

        Me.Abriendo.Text = "Nueva versión " & MiPreVersion & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Adds the DAC columns only for the Empresa("IXBERIX") database. Other databases move to the
    ''' next version with no change.
    ''' </summary>
    Public Sub Version_340_341()

        'Update 340 - 341
        Dim MiPreVersion As String = Mid(MiVersion, 1, 2) & Format(CInt(Val(Mid(MiVersion, 3, 3)) + 1), "000")
        Dim MiSql As String
        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & MiPreVersion & " " & Datos.Datos_Catalogo_Usuario(), False)
        Me.Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiPreVersion & ". Espere..."
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then
            On Error Resume Next
        End If

        If Empresa("IXBERIX") Then
            MiSql = "ALTER TABLE DAC ADD A_PESADAC CHAR(3)"
            Datos.Sql(Arregla_Sql(MiSql), "", False, True)
            MiSql = "ALTER TABLE DAC ADD A_TARADAC DECIMAL"
            Datos.Sql(Arregla_Sql(MiSql), "", False, True)
        End If

        MiVersion = MiPreVersion
        Datos.Sql("UPDATE VERSION SET VER = '" & MiPreVersion & "'", "", False, True)

        Me.Abriendo.Text = "Nueva versión " & MiPreVersion & " actualizada"
        Application.DoEvents()
    End Sub


    ''' <summary>
    ''' Adds a 35-character variable INC column to CRC, CPC, CAC and CFC; there is no guard, so
    ''' every database receives them.
    ''' </summary>
    Public Sub Version_339_340()

        'Update 339 - 340
        Dim MiPreVersion As String = Mid(MiVersion, 1, 2) & Format(CInt(Val(Mid(MiVersion, 3, 3)) + 1), "000")
        Dim MiSql As String
        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & MiPreVersion & " " & Datos.Datos_Catalogo_Usuario(), False)
        Me.Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiPreVersion & ". Espere..."
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then
            On Error Resume Next
        End If

        MiSql = "ALTER TABLE CRC ADD INCCRC VARCHAR(35)"
        Datos.Sql(Arregla_Sql(MiSql), "", False, True)
        MiSql = "ALTER TABLE CPC ADD INCCPC VARCHAR(35)"
        Datos.Sql(Arregla_Sql(MiSql), "", False, True)
        MiSql = "ALTER TABLE CAC ADD INCCAC VARCHAR(35)"
        Datos.Sql(Arregla_Sql(MiSql), "", False, True)
        MiSql = "ALTER TABLE CFC ADD INCCFC VARCHAR(35)"
        Datos.Sql(Arregla_Sql(MiSql), "", False, True)

        MiVersion = MiPreVersion
        Datos.Sql("UPDATE VERSION SET VER = '" & MiPreVersion & "'", "", False, True)

        Me.Abriendo.Text = "Nueva versión " & MiPreVersion & " actualizada"
        Application.DoEvents()
    End Sub


    ''' <summary>
    ''' Adds PABART to ART under the usual Se_Sustituye_Tabla guard, while the two decimal CLI
    ''' columns are added on every database.
    ''' </summary>
    Public Sub Version_338_339()

        'Update 338 - 339
        Dim MiPreVersion As String = Mid(MiVersion, 1, 2) & Format(CInt(Val(Mid(MiVersion, 3, 3)) + 1), "000")
        Dim MiSql As String
        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & MiPreVersion & " " & Datos.Datos_Catalogo_Usuario(), False)
        Me.Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiPreVersion & ". Espere..."
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then
            On Error Resume Next
        End If

        If Not Se_Sustituye_Tabla("ART") Then
            MiSql = "ALTER TABLE ART ADD PABART CHAR(1)"
            Datos.Sql(Arregla_Sql(MiSql), "", False, True)
        End If

        MiSql = "ALTER TABLE CLI ADD DP1CLI DECIMAL"
        Datos.Sql(Arregla_Sql(MiSql), "", False, True)
        MiSql = "ALTER TABLE CLI ADD DE1CLI DECIMAL"
        Datos.Sql(Arregla_Sql(MiSql), "", False, True)

        MiVersion = MiPreVersion
        Datos.Sql("UPDATE VERSION SET VER = '" & MiPreVersion & "'", "", False, True)

        Me.Abriendo.Text = "Nueva versión " & MiPreVersion & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Creates the HARA table with a four-column key of ARTHARA, ALMHARA, LOTHARA and LINHARA; the
    ''' CREATE passes through Arregla_Sql, which receives the MEMO column type as written.
    ''' </summary>
    Public Sub Version_337_338()

        'UPDATE Nº337 - VERSION 338
        Dim MiPreVersion As String = Mid(MiVersion, 1, 2) & Format(CInt(Val(Mid(MiVersion, 3, 3)) + 1), "000")
        Dim MiSql As String
        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & MiPreVersion & " " & Datos.Datos_Catalogo_Usuario(), False)
        Me.Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiPreVersion & ". Espere..."
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then
            On Error Resume Next
        End If

        'NUEVA TABLA DE HORAS POR ARTICULO
        MiSql = "CREATE TABLE HARA ( ARTHARA CHAR(15) NOT NULL ,  ALMHARA INTEGER NOT NULL ,  LOTHARA CHAR(20) NOT NULL ,  LINHARA INTEGER NOT NULL ,  FECHARA DATETIME NOT NULL ,  HORHARA DECIMAL,  USUHARA CHAR(10) NOT NULL,  OBSHARA MEMO )  "
        Datos.Sql(Arregla_Sql(MiSql), "", False, True)

        ' Same engine split as for CAJM in the 342-343 step: a clustered primary key on SQL Server
        ' and a unique index elsewhere, both over the same four columns in the same order.
        If SqlServer Then
            Datos.Sql("ALTER TABLE [HARA] WITH NOCHECK ADD CONSTRAINT [I_HARA] PRIMARY KEY CLUSTERED ([ARTHARA],[ALMHARA],[LOTHARA],[LINHARA]) ON [PRIMARY]", "", False, True)
        Else
            Datos.Sql("CREATE UNIQUE INDEX [I_HARA] ON [HARA]([ARTHARA],[ALMHARA],[LOTHARA],[LINHARA])", "", False, True)
        End If

        ' As in every step, the new version is written last, so it is stored only once every
        ' statement above has either succeeded or been skipped under Resume Next.
        MiVersion = MiPreVersion
        Datos.Sql("UPDATE VERSION SET VER = '" & MiPreVersion & "'", "", False, True)

        Me.Abriendo.Text = "Nueva versión " & MiPreVersion & " actualizada"
        Application.DoEvents()

    End Sub

End Class
