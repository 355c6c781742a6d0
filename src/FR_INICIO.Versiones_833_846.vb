' Upgrades the database schema one version at a time, with each Version_X_Y routine moving the
' stored version from X to Y. Every routine follows the same path: it derives the next version
' from MiVersion, writes an X-prefixed copy of the current version into VERSION, logs through
' Depura and shows progress in Abriendo. It then runs its DDL through Datos.Sql and finally stores
' the new version in both MiVersion and VERSION. Because each routine reads MiVersion as its
' starting point, they must run in ascending order, each after the previous one has finished.
Imports System.Drawing.Printing
Imports System.Net.Sockets
Imports System.Math

Partial Public Class FR_INICIO
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Changes the type of AEA.CANAEA to DECIMAL; like every step here, it ends by persisting the
    ''' incremented version.
    ''' </summary>
    Sub Version_845_846()
        ' Keeps characters 1–2 of MiVersion as a prefix and takes characters 3–5 as the number;
        ' for example, if those characters are "845", Val gives 845 and MiVer becomes 846. Val
        ' returns 0 for non-numeric text, so a malformed value yields 1.
        Dim MiVer As Integer = Val(Mid(MiVersion, 3, 3)) + 1
        ' Format "000" pads the number back to three digits, so 846 stays "846" and 7 becomes
        ' "007". At 999 the result would be "1000", making the version one character longer.
        Dim Ver As String = Mid(MiVersion, 1, 2) + Format(MiVer, "000")
        ' The UPDATE has no WHERE clause, so every row of VERSION gets the X-prefixed old version.
        ' If the step stops before the final UPDATE, the stored value is left marked rather than
        ' equal to a plain version.
        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & Ver & " " & Datos_Catalogo_Usuario(), False)

        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Ver & ". Espere..."

        ' The wait cursor and DoEvents let the status label repaint before the DDL statements
        ' start.
        Cursor.Current = Cursors.WaitCursor
        System.Windows.Forms.Application.DoEvents()
        ' Errors are skipped only when Iniciando7 is set, and only from this point on; the version
        ' marker and log calls above still raise normally.
        If Iniciando7 Then On Error Resume Next

        Dim qu = "ALTER TABLE AEA ALTER COLUMN CANAEA DECIMAL"
        ' DDL goes through Arregla_Sql before execution, while the VERSION updates are passed as
        ' written.
        Datos.Sql(Arregla_Sql(qu), "", False, True)
        ' MiVersion changes before the final UPDATE so that the next step in the chain derives its
        ' version from this one.
        MiVersion = Ver
        Datos.Sql("UPDATE VERSION SET VER = '" & Ver & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & Ver & " actualizada"
        System.Windows.Forms.Application.DoEvents()
    End Sub
    ''' <summary>
    ''' Adds DESCLICPO as a DECIMAL column to CPO.
    ''' </summary>
    Sub Version_844_845()
        Dim MiVer As Integer = Val(Mid(MiVersion, 3, 3)) + 1
        Dim Ver As String = Mid(MiVersion, 1, 2) + Format(MiVer, "000")
        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & Ver & " " & Datos_Catalogo_Usuario(), False)

        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Ver & ". Espere..."

        Cursor.Current = Cursors.WaitCursor
        System.Windows.Forms.Application.DoEvents()
        If Iniciando7 Then On Error Resume Next

        Dim qu = "ALTER TABLE CPO ADD DESCLICPO DECIMAL"
        Datos.Sql(Arregla_Sql(qu), "", False, True)
        MiVersion = Ver
        Datos.Sql("UPDATE VERSION SET VER = '" & Ver & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & Ver & " actualizada"
        System.Windows.Forms.Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Adds the MESACAC column to CAC and registers a new TPV parameter in PAR.
    ''' </summary>
    Sub Version_843_844()
        Dim MiVer As Integer = Val(Mid(MiVersion, 3, 3)) + 1
        Dim Ver As String = Mid(MiVersion, 1, 2) + Format(MiVer, "000")
        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & Ver & " " & Datos_Catalogo_Usuario(), False)

        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Ver & ". Espere..."

        Cursor.Current = Cursors.WaitCursor
        System.Windows.Forms.Application.DoEvents()
        If Iniciando7 Then On Error Resume Next

        ' VARCHAR(3) matches the width of CODMESA in the MESA table created by Version_842_843.
        Dim qu = "ALTER TABLE CAC ADD MESACAC VARCHAR(3)"
        Datos.Sql(Arregla_Sql(qu), "", False, True)

        ' A plain INSERT with no existence check and no Arregla_Sql call; VALPAR is left empty,
        ' with USUPAR 'XTODOS' and CATPAR 'TPV'.
        Datos.Sql("INSERT INTO PAR ( USUPAR, CODPAR, NOMPAR, VALPAR, CATPAR ) VALUES ( 'XTODOS', 'TPVTACSIS','TPV Táctil por (E)empleados o (M)mesas','','TPV')", "", False, True)
        MiVersion = Ver
        Datos.Sql("UPDATE VERSION SET VER = '" & Ver & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & Ver & " actualizada"
        System.Windows.Forms.Application.DoEvents()
    End Sub



    ''' <summary>
    ''' Creates the MESA table and gives it a unique key on CODMESA.
    ''' </summary>
    Sub Version_842_843()
        Dim MiVer As Integer = Val(Mid(MiVersion, 3, 3)) + 1
        Dim Ver As String = Mid(MiVersion, 1, 2) + Format(MiVer, "000")
        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & Ver & " " & Datos_Catalogo_Usuario(), False)

        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Ver & ". Espere..."

        Cursor.Current = Cursors.WaitCursor
        System.Windows.Forms.Application.DoEvents()
        If Iniciando7 Then On Error Resume Next

        ' The statement is built with MEMO for DESMESA and sent through Arregla_Sql like the other
        ' DDL.
        Dim qu = "CREATE TABLE MESA ( CODMESA VARCHAR(3) NOT NULL ,  " +
            "TXTMESA VARCHAR(20),  " +
            "POXMESA INTEGER,  " +
            "POYMESA INTEGER,  " +
            "TAXMESA INTEGER,  " +
            "TAYMESA INTEGER,  " +
            "FNOMESA VARCHAR(20),  " +
            "FTAMESA INTEGER,  " +
            "FTIMESA CHAR(1),  " +
            "COLMESA VARCHAR(3),  " +
            "COFMESA VARCHAR(3),  " +
            "DESMESA MEMO ) "
        Datos.Sql(Arregla_Sql(qu), "", False, True)

        ' SqlServer selects the key form. SQL Server gets a clustered primary key constraint, and
        ' the other engine gets a unique index; both are named I_MESA on CODMESA.
        If SqlServer Then
            Datos.Sql("ALTER TABLE [MESA] WITH NOCHECK ADD CONSTRAINT [I_MESA] PRIMARY KEY CLUSTERED ([CODMESA]) ON [PRIMARY]", "", False, True)
        Else
            Datos.Sql("CREATE UNIQUE INDEX [I_MESA] ON [MESA]([CODMESA])", "", False, True)
        End If

        MiVersion = Ver
        Datos.Sql("UPDATE VERSION SET VER = '" & Ver & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & Ver & " actualizada"
        System.Windows.Forms.Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Rebuilds IRIS with a composite key on CODIRIS and TIPIRIS.
    ''' </summary>
    Sub Version_841_842()
        Dim MiVer As Integer = Val(Mid(MiVersion, 3, 3)) + 1
        Dim Ver As String = Mid(MiVersion, 1, 2) + Format(MiVer, "000")
        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & Ver & " " & Datos_Catalogo_Usuario(), False)

        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Ver & ". Espere..."

        Cursor.Current = Cursors.WaitCursor
        System.Windows.Forms.Application.DoEvents()
        If Iniciando7 Then On Error Resume Next

        ' The table is dropped before being recreated, so any rows already in IRIS are not carried
        ' into the new definition.
        Datos.Sql("DROP TABLE IRIS", "", False, True)

        ' Unlike Version_839_840, which added TIPIRIS as a nullable column, this definition makes
        ' TIPIRIS NOT NULL because it is part of the key. DESIRIS is 100 wide, as in
        ' Version_840_841.
        Dim qu = "CREATE TABLE IRIS ( CODIRIS VARCHAR(3) NOT NULL ,  TIPIRIS CHAR(1) NOT NULL ,  DESIRIS VARCHAR(100),  OBSIRIS MEMO ) "
        Datos.Sql(Arregla_Sql(qu), "", False, True)

        ' The key now spans two columns, so each CODIRIS value may appear once per TIPIRIS value.
        If SqlServer Then
            Datos.Sql("ALTER TABLE [IRIS] WITH NOCHECK ADD CONSTRAINT [I_IRIS] PRIMARY KEY CLUSTERED ([CODIRIS],[TIPIRIS]) ON [PRIMARY]", "", False, True)
        Else
            Datos.Sql("CREATE UNIQUE INDEX [I_IRIS] ON [IRIS]([CODIRIS],[TIPIRIS])", "", False, True)
        End If

        MiVersion = Ver
        Datos.Sql("UPDATE VERSION SET VER = '" & Ver & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & Ver & " actualizada"
        System.Windows.Forms.Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Widens IRIS.DESIRIS and adds FABSUB to SUB.
    ''' </summary>
    Sub Version_840_841()
        Dim MiVer As Integer = Val(Mid(MiVersion, 3, 3)) + 1
        Dim Ver As String = Mid(MiVersion, 1, 2) + Format(MiVer, "000")
        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & Ver & " " & Datos_Catalogo_Usuario(), False)

        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Ver & ". Espere..."

        Cursor.Current = Cursors.WaitCursor
        System.Windows.Forms.Application.DoEvents()
        If Iniciando7 Then On Error Resume Next

        ' DESIRIS was created as VARCHAR(50) by Version_838_839; this widens it to 100.
        Dim qu = "ALTER TABLE IRIS ALTER COLUMN DESIRIS VARCHAR(100)"
        Datos.Sql(Arregla_Sql(qu), "", False, True)

        qu = "ALTER TABLE SUB ADD FABSUB VARCHAR(5)"
        Datos.Sql(Arregla_Sql(qu), "", False, True)

        MiVersion = Ver
        Datos.Sql("UPDATE VERSION SET VER = '" & Ver & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & Ver & " actualizada"
        System.Windows.Forms.Application.DoEvents()
    End Sub
    ''' <summary>
    ''' Adds TIPIRIS to IRIS as a nullable one-character column.
    ''' </summary>
    Sub Version_839_840()
        Dim MiVer As Integer = Val(Mid(MiVersion, 3, 3)) + 1
        Dim Ver As String = Mid(MiVersion, 1, 2) + Format(MiVer, "000")
        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & Ver & " " & Datos_Catalogo_Usuario(), False)

        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Ver & ". Espere..."

        Cursor.Current = Cursors.WaitCursor
        System.Windows.Forms.Application.DoEvents()
        If Iniciando7 Then On Error Resume Next

        Dim qu = "ALTER TABLE IRIS ADD TIPIRIS CHAR(1)"
        Datos.Sql(Arregla_Sql(qu), "", False, True)

        MiVersion = Ver
        Datos.Sql("UPDATE VERSION SET VER = '" & Ver & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & Ver & " actualizada"
        System.Windows.Forms.Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Creates the first IRIS table with a single-column key on CODIRIS.
    ''' </summary>
    Sub Version_838_839()
        Dim MiVer As Integer = Val(Mid(MiVersion, 3, 3)) + 1
        Dim Ver As String = Mid(MiVersion, 1, 2) + Format(MiVer, "000")
        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & Ver & " " & Datos_Catalogo_Usuario(), False)

        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Ver & ". Espere..."

        Cursor.Current = Cursors.WaitCursor
        System.Windows.Forms.Application.DoEvents()
        If Iniciando7 Then On Error Resume Next

        Dim qu = "CREATE TABLE IRIS ( CODIRIS VARCHAR(3) NOT NULL ,  DESIRIS VARCHAR(50),  OBSIRIS MEMO ) "
        Datos.Sql(Arregla_Sql(qu), "", False, True)

        ' Same engine split as for MESA: a clustered primary key on SQL Server, otherwise a unique
        ' index, both named I_IRIS.
        If SqlServer Then
            Datos.Sql("ALTER TABLE [IRIS] WITH NOCHECK ADD CONSTRAINT [I_IRIS] PRIMARY KEY CLUSTERED ([CODIRIS]) ON [PRIMARY]", "", False, True)
        Else
            Datos.Sql("CREATE UNIQUE INDEX [I_IRIS] ON [IRIS]([CODIRIS])", "", False, True)
        End If

        MiVersion = Ver
        Datos.Sql("UPDATE VERSION SET VER = '" & Ver & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & Ver & " actualizada"
        System.Windows.Forms.Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Widens COB.CLACOB and PAG.CLAPAG to 35 characters.
    ''' </summary>
    Sub Version_837_838()
        Dim MiVer As Integer = Val(Mid(MiVersion, 3, 3)) + 1
        Dim Ver As String = Mid(MiVersion, 1, 2) + Format(MiVer, "000")
        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & Ver & " " & Datos_Catalogo_Usuario(), False)

        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Ver & ". Espere..."

        Cursor.Current = Cursors.WaitCursor
        System.Windows.Forms.Application.DoEvents()
        If Iniciando7 Then On Error Resume Next

        Datos.Sql(Arregla_Sql("ALTER TABLE COB ALTER COLUMN CLACOB VARCHAR(35)"), "", False, True)
        Datos.Sql(Arregla_Sql("ALTER TABLE PAG ALTER COLUMN CLAPAG VARCHAR(35)"), "", False, True)

        MiVersion = Ver
        Datos.Sql("UPDATE VERSION SET VER = '" & Ver & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & Ver & " actualizada"
        System.Windows.Forms.Application.DoEvents()
    End Sub
    ''' <summary>
    ''' Moves ART3ARTOPE out of OPE and into ARTOPE, then runs Comprobaciones_V8.
    ''' </summary>
    Sub Version_836_837()
        Dim MiVer As Integer = Val(Mid(MiVersion, 3, 3)) + 1
        Dim Ver As String = Mid(MiVersion, 1, 2) + Format(MiVer, "000")
        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & Ver & " " & Datos_Catalogo_Usuario(), False)

        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Ver & ". Espere..."

        Cursor.Current = Cursors.WaitCursor
        System.Windows.Forms.Application.DoEvents()
        If Iniciando7 Then On Error Resume Next

        ' Version_835_836 added ART3ARTOPE to OPE; this step adds it to ARTOPE first and only then
        ' drops it from OPE.
        Dim qu = "ALTER TABLE ARTOPE ADD ART3ARTOPE CHAR(15)"
        Datos.Sql(Arregla_Sql(qu), "", False, True)
        qu = "ALTER TABLE OPE DROP COLUMN ART3ARTOPE"
        Datos.Sql(Arregla_Sql(qu), "", False, True)
        ' Comprobaciones_V8 runs after the column move and before the new version is recorded.
        Call Comprobaciones_V8()

        MiVersion = Ver
        Datos.Sql("UPDATE VERSION SET VER = '" & Ver & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & Ver & " actualizada"
        System.Windows.Forms.Application.DoEvents()
    End Sub
    ''' <summary>
    ''' Adds ART3OPEC to OPEC and ART3ARTOPE to OPE, both CHAR(15).
    ''' </summary>
    Sub Version_835_836()
        Dim MiVer As Integer = Val(Mid(MiVersion, 3, 3)) + 1
        Dim Ver As String = Mid(MiVersion, 1, 2) + Format(MiVer, "000")
        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & Ver & " " & Datos_Catalogo_Usuario(), False)

        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Ver & ". Espere..."

        Cursor.Current = Cursors.WaitCursor
        System.Windows.Forms.Application.DoEvents()
        If Iniciando7 Then On Error Resume Next

        Dim qu = "ALTER TABLE OPEC ADD ART3OPEC CHAR(15)"
        Datos.Sql(Arregla_Sql(qu), "", False, True)
        qu = "ALTER TABLE OPE ADD ART3ARTOPE CHAR(15)"
        Datos.Sql(Arregla_Sql(qu), "", False, True)

        MiVersion = Ver
        Datos.Sql("UPDATE VERSION SET VER = '" & Ver & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & Ver & " actualizada"
        System.Windows.Forms.Application.DoEvents()
    End Sub
    ''' <summary>
    ''' Adds two web columns to ART unless Se_Sustituye_Tabla reports that ART is replaced.
    ''' </summary>
    Sub Version_834_835()
        Dim MiVer As Integer = Val(Mid(MiVersion, 3, 3)) + 1
        Dim Ver As String = Mid(MiVersion, 1, 2) + Format(MiVer, "000")
        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & Ver & " " & Datos_Catalogo_Usuario(), False)

        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Ver & ". Espere..."

        Cursor.Current = Cursors.WaitCursor
        System.Windows.Forms.Application.DoEvents()
        If Iniciando7 Then On Error Resume Next

        ' When Se_Sustituye_Tabla("ART") is true, both ALTERs are skipped, but the version is
        ' still advanced below.
        If Not Se_Sustituye_Tabla("ART") Then
            Datos.Sql(Arregla_Sql("ALTER TABLE ART ADD WEBCATART VARCHAR(30)"), "", False, True)
            Datos.Sql(Arregla_Sql("ALTER TABLE ART ADD WEBPOSART VARCHAR(30)"), "", False, True)
        End If

        MiVersion = Ver
        Datos.Sql("UPDATE VERSION SET VER = '" & Ver & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & Ver & " actualizada"
        System.Windows.Forms.Application.DoEvents()
    End Sub
    ''' <summary>
    ''' Widens CO1.CLACO1 and PA1.CLAPA1 to 35 characters and adds BASTC1 to TC1.
    ''' </summary>
    Sub Version_833_834()
        Dim MiVer As Integer = Val(Mid(MiVersion, 3, 3)) + 1
        Dim Ver As String = Mid(MiVersion, 1, 2) + Format(MiVer, "000")
        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & Ver & " " & Datos_Catalogo_Usuario(), False)

        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Ver & ". Espere..."

        Cursor.Current = Cursors.WaitCursor
        System.Windows.Forms.Application.DoEvents()
        If Iniciando7 Then On Error Resume Next

        ' These use the same 35-character width that Version_837_838 applies to COB and PAG.
        Datos.Sql(Arregla_Sql("ALTER TABLE CO1 ALTER COLUMN CLACO1 VARCHAR(35)"), "", False, True)
        Datos.Sql(Arregla_Sql("ALTER TABLE PA1 ALTER COLUMN CLAPA1 VARCHAR(35)"), "", False, True)

        Datos.Sql(Arregla_Sql("ALTER TABLE TC1 ADD BASTC1 CHAR(1)"), "", False, True)

        MiVersion = Ver
        Datos.Sql("UPDATE VERSION SET VER = '" & Ver & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & Ver & " actualizada"
        System.Windows.Forms.Application.DoEvents()
    End Sub
End Class
