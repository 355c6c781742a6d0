' Upgrades the database schema one version step at a time. Each public method adds or widens
' columns, creates small lookup tables or corrects data, then records the new version. Every
' method follows the same sequence: it reads the shared MiVersion string and derives the next
' version from it, then marks the VERSION row with an X prefix and shows progress in the Abriendo
' label. It then runs its own statements, updates MiVersion and stores the plain new version.
' Because each method takes its target from MiVersion rather than from its own name, the methods
' must run in ascending order, one per step, so each change lines up with the version it records.
' SqlServer chooses between SQL Server syntax and the other engine's syntax wherever the two
' differ.
Partial Public Class FR_INICIO
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Adds the ADMUSU flag column to USU and the ORDCFGLIS integer column to CFGLIS; it changes no
    ''' data.
    ''' </summary>
    Public Sub Version_688_689()
        ' ----------------------------------------------
        ' Version 12.0
        Dim Nueva_Version As String
        '
        Dim Versiones As Integer = Val(Mid(MiVersion, 3, 3)) + 1
        ' Keeps the first two characters and replaces characters three to five with the
        ' incremented number, padded to three digits. For MiVersion "12688", Mid gives "688",
        ' Versiones becomes 689 and Nueva_Version becomes "12689". A non-numeric middle makes Val
        ' return 0, which gives "001". At 999 the result is "1000", so the string grows by one
        ' character.
        Nueva_Version = Mid(MiVersion, 1, 2) & Format(Versiones, "000")
        '
        Call SQl("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & Nueva_Version & " " & Datos_Catalogo_Usuario(), False)
        ' The catalog name in parentheses shows which catalog is being upgraded while the
        ' statements run.
        Abriendo.Text = "(" & Glo_Catalogo & ") " & "Actualizando versión " & MiVersion & " a " & Nueva_Version & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        ' DoEvents lets the form repaint the label and the wait cursor before the statements below
        ' block the UI thread.
        Application.DoEvents()
        ' When Iniciando7 is set, any failing statement from here on is skipped and the method
        ' still reaches the version update, for example an ALTER that adds a column already
        ' present. Without it, an error reaching this method stops it while the X-marked version
        ' is still stored. The statements above this line are not covered either way.
        If Iniciando7 Then On Error Resume Next
        '
        ' Administrador para asignar usuarios nuevos de Braletro con Simular o sin IVA
        Call SQl(Arregla_Sql("ALTER TABLE USU ADD ADMUSU CHAR(1)"), "", False, True)
        ' Each ALTER stands alone, so skipping one under Iniciando7 does not stop the next.
        Call SQl(Arregla_Sql("ALTER TABLE CFGLIS ADD ORDCFGLIS INTEGER"), "", False, True)
        '
        MiVersion = Nueva_Version
        ' Reached only after every change above. It replaces the X-marked value with the plain new
        ' version. MiVersion is assigned just before this, so the next step method derives its
        ' target from this version.
        Call SQl("UPDATE VERSION SET VER = '" & Nueva_Version & "'", "", False, True)
        ' The final label text drops the catalog prefix and reports only the version now stored.
        Abriendo.Text = "Nueva versión " & Nueva_Version & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Adds EDIALBCLI, DPTO and CENT columns to CLI, matching DPTO and CENT columns to DIE, and two
    ''' columns to DPL.
    ''' </summary>
    Public Sub Version_687_688()
        ' ----------------------------------------------
        ' Version 12.0
        Dim Nueva_Version As String
        '
        Dim Versiones As Integer = Val(Mid(MiVersion, 3, 3)) + 1
        ' Same derivation as every step: from "12687" it produces "12688". The target comes from
        ' MiVersion, so calling this method out of order would record a different version than its
        ' name suggests.
        Nueva_Version = Mid(MiVersion, 1, 2) & Format(Versiones, "000")
        '
        Call SQl("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & Nueva_Version & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") " & "Actualizando versión " & MiVersion & " a " & Nueva_Version & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        ' A column that already exists makes its ALTER fail. With Iniciando7 set, that failure is
        ' skipped and the remaining ALTERs still run.
        If Iniciando7 Then On Error Resume Next
        '
        'CLIENTES EDITAR ALBARANES
        'COBROS DEVOLUCIONES TAMBIEN DE OTRAS CAJAS ,NO SOLO CAJA GENERAL
        'SERVIDOR REMOTO CONSULTAS , LA RUTA TIENE QUE SER VISIBLA LA RED MAPEADA
        '
        Call SQl(Arregla_Sql("ALTER TABLE CLI ADD EDIALBCLI CHAR(1)"), "", False, True)
        ' CLI and DIE get VARCHAR(10) columns of the same shape, one per table, named with each
        ' table's suffix.
        Call SQl(Arregla_Sql("ALTER TABLE CLI ADD DPTOCLI VARCHAR(10)"), "", False, True)
        Call SQl(Arregla_Sql("ALTER TABLE DIE ADD DPTODIE VARCHAR(10)"), "", False, True)
        ' SQl and Sql are the same call, because Visual Basic identifiers are case-insensitive.
        Call Sql(Arregla_Sql("ALTER TABLE CLI ADD CENTCLI VARCHAR(10)"), "", False, True)
        Call Sql(Arregla_Sql("ALTER TABLE DIE ADD CENTDIE VARCHAR(10)"), "", False, True)
        ' DPL gets an INTEGER and a VARCHAR(20) column; existing rows are left with no value in
        ' either.
        Call Sql(Arregla_Sql("ALTER TABLE DPL ADD IDEMBDPL INTEGER"), "", False, True)
        Call Sql(Arregla_Sql("ALTER TABLE DPL ADD SSCCDPL VARCHAR(20)"), "", False, True)
        '
        MiVersion = Nueva_Version
        Call SQl("UPDATE VERSION SET VER = '" & Nueva_Version & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & Nueva_Version & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Changes the type of RETOPE on OPE to DECIMAL. Version_685_686 adds that column, so this step
    ''' must run after it.
    ''' </summary>
    Public Sub Version_686_687()
        ' ----------------------------------------------
        ' Version 12.0
        Dim Nueva_Version As String
        '
        Dim Versiones As Integer = Val(Mid(MiVersion, 3, 3)) + 1
        Nueva_Version = Mid(MiVersion, 1, 2) & Format(Versiones, "000")
        '
        Call SQl("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & Nueva_Version & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") " & "Actualizando versión " & MiVersion & " a " & Nueva_Version & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next
        '
        ' Longitud mas de 255
        '
        Call SQl(Arregla_Sql("ALTER TABLE OPE ALTER COLUMN RETOPE DECIMAL"), "", False, True)
        '
        MiVersion = Nueva_Version
        Call SQl("UPDATE VERSION SET VER = '" & Nueva_Version & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & Nueva_Version & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Adds CLITEMB to TEMB, which Version_684_685 creates, and adds RETOPE to OPE using a
    ''' different form on each engine.
    ''' </summary>
    Public Sub Version_685_686()
        ' ----------------------------------------------
        ' Version 12.0
        Dim Nueva_Version As String
        '
        Dim Versiones As Integer = Val(Mid(MiVersion, 3, 3)) + 1
        Nueva_Version = Mid(MiVersion, 1, 2) & Format(Versiones, "000")
        '
        Call SQl("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & Nueva_Version & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") " & "Actualizando versión " & MiVersion & " a " & Nueva_Version & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next
        '
        Call SQl(Arregla_Sql("ALTER TABLE TEMB ADD CLITEMB VARCHAR(20)"), "", False, True)
        '
        ' En origenes No actualiza datos
        '
        If SqlServer Then
            ' On SQL Server, NOT NULL DEFAULT 0 fills every existing OPE row with 0 as the column
            ' is added.
            Call SQl(Arregla_Sql("ALTER TABLE OPE ADD RETOPE DECIMAL NOT NULL DEFAULT 0"), "", False, True)
        Else
            ' The other engine gets a nullable column with no default, so existing OPE rows hold
            ' NULL there.
            Call SQl(Arregla_Sql("ALTER TABLE OPE ADD RETOPE DECIMAL"), "", False, True)
        End If
        '
        MiVersion = Nueva_Version
        Call SQl("UPDATE VERSION SET VER = '" & Nueva_Version & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & Nueva_Version & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Adds MODETI to ETI, TEMBCAC to CAC and TEMBDPL to DPL. It also creates TEMB and seeds it
    ''' with two rows.
    ''' </summary>
    Public Sub Version_684_685()
        ' ----------------------------------------------
        ' Version 12.0
        Dim Nueva_Version As String
        '
        Dim Versiones As Integer = Val(Mid(MiVersion, 3, 3)) + 1
        Nueva_Version = Mid(MiVersion, 1, 2) & Format(Versiones, "000")
        '
        Call SQl("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & Nueva_Version & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") " & "Actualizando versión " & MiVersion & " a " & Nueva_Version & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next
        '
        ' Para imprimir embalaje en etiquetas ventana
        '
        Call SQl(Arregla_Sql("ALTER TABLE ETI ADD MODETI CHAR(1)"), "", False, True)
        '
        If SqlServer Then
            ' On SQL Server, existing CAC rows receive '1', which matches the code of the first
            ' row inserted into TEMB below.
            Call Sql(Arregla_Sql("ALTER TABLE CAC ADD TEMBCAC CHAR(1) NOT NULL DEFAULT '1'"), "", False, True)
        Else
            ' Elsewhere the TEMBCAC column is nullable with no default, so existing CAC rows stay
            ' NULL.
            Call Sql(Arregla_Sql("ALTER TABLE CAC ADD TEMBCAC CHAR(1)"), "", False, True)
        End If
        '
        Dim Crear As String = "CREATE TABLE TEMB(CODTEMB CHAR(1) NOT NULL,DESTEMB VARCHAR(30) NOT NULL,OBSTEMB MEMO)"
        If Not SqlServer Then Crear = Replace(Crear, "DEFAULT (0)", "")
        ' TEMB is created without a key; the next statement adds one in engine-specific syntax.
        Call Sql(Arregla_Sql(Crear), "", False, True)
        If SqlServer Then
            ' SQL Server gets a clustered primary key named I_TEMB on CODTEMB. The other engine
            ' gets a unique index with the same name, so both reject duplicate codes.
            Call Sql("ALTER TABLE [TEMB] WITH NOCHECK ADD CONSTRAINT [I_TEMB] PRIMARY KEY CLUSTERED ([CODTEMB]) ON [PRIMARY]", "", False, True)
        Else
            ' This statement is passed to Sql directly rather than through Arregla_Sql, using
            ' bracketed names.
            Call Sql("CREATE UNIQUE INDEX [I_TEMB] ON [TEMB]([CODTEMB])", "", False, True)
        End If
        ' Seeds TEMB with codes '1' and 'N'. Because CODTEMB is unique, running these inserts
        ' again fails on the duplicate key. That failure is skipped only when Iniciando7 is set.
        Call Sql("INSERT INTO TEMB VALUES ('1','1 BULTO','')", "", False, True)
        Call Sql("INSERT INTO TEMB VALUES ('N','NORMAL','EMBALAJE HABITUAL 1 BULTO')", "", False, True)
        '
        Call Sql(Arregla_Sql("ALTER TABLE DPL ADD TEMBDPL CHAR(1)"), "", False, True)
        '
        MiVersion = Nueva_Version
        Call SQl("UPDATE VERSION SET VER = '" & Nueva_Version & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & Nueva_Version & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Widens the justification columns on RE1, COB and PAG to VARCHAR(30).
    ''' </summary>
    Public Sub Version_683_684()
        ' ----------------------------------------------
        ' Version 12.0
        Dim Nueva_Version As String
        '
        Dim Versiones As Integer = Val(Mid(MiVersion, 3, 3)) + 1
        Nueva_Version = Mid(MiVersion, 1, 2) & Format(Versiones, "000")
        '
        Call SQl("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & Nueva_Version & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") " & "Actualizando versión " & MiVersion & " a " & Nueva_Version & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next
        '
        ' Amplia tamaño Motivo Regularización
        '
        Call SQl(Arregla_Sql("ALTER TABLE RE1 ALTER COLUMN JUSRE1 VARCHAR(30)"), "", False, True)
        ' Amplia Factura para que pueda poner 'NO COBRABLE PORTUGAL' y 'PENDIENTE VERIFICAR RECIBO 02LV..'
        Call SQl(Arregla_Sql("ALTER TABLE COB ALTER COLUMN JUSCOB VARCHAR(30)"), "", False, True)
        ' PAG is widened to the same length as COB, so the two stay equal.
        Call SQl(Arregla_Sql("ALTER TABLE PAG ALTER COLUMN JUSPAG VARCHAR(30)"), "", False, True)
        '
        MiVersion = Nueva_Version
        Call SQl("UPDATE VERSION SET VER = '" & Nueva_Version & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & Nueva_Version & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Adds three DECIMAL columns to DEN and the same three to DRR, each named with its table's
    ''' suffix.
    ''' </summary>
    Public Sub Version_682_683()
        ' ----------------------------------------------
        ' Version 12.0
        Dim Nueva_Version As String
        '
        Dim Versiones As Integer = Val(Mid(MiVersion, 3, 3)) + 1
        ' From "12682" this gives "12683", the version recorded once the six columns below are
        ' added.
        Nueva_Version = Mid(MiVersion, 1, 2) & Format(Versiones, "000")
        '
        Call SQl("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & Nueva_Version & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") " & "Actualizando versión " & MiVersion & " a " & Nueva_Version & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next
        '
        Call SQl(Arregla_Sql("ALTER TABLE DEN ADD PESDEN DECIMAL"), "", False, True)
        Call SQl(Arregla_Sql("ALTER TABLE DEN ADD CAJDEN DECIMAL"), "", False, True)
        Call SQl(Arregla_Sql("ALTER TABLE DEN ADD UNICAJDEN DECIMAL"), "", False, True)
        Call SQl(Arregla_Sql("ALTER TABLE DRR ADD PESDRR DECIMAL"), "", False, True)
        Call SQl(Arregla_Sql("ALTER TABLE DRR ADD CAJDRR DECIMAL"), "", False, True)
        Call SQl(Arregla_Sql("ALTER TABLE DRR ADD UNICAJDRR DECIMAL"), "", False, True)
        '
        MiVersion = Nueva_Version
        Call SQl("UPDATE VERSION SET VER = '" & Nueva_Version & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & Nueva_Version & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Inserts a PAR row for USUPAR 'XTODOS' with code EFECOB in category CAR. Its value is copied
    ''' from Par("EFE") at upgrade time.
    ''' </summary>
    Public Sub Version_681_682()
        ' ----------------------------------------------
        ' Version 12.0
        Dim Nueva_Version As String
        '
        Dim Versiones As Integer = Val(Mid(MiVersion, 3, 3)) + 1
        ' Any characters before position three pass through unchanged; only the three-digit part
        ' is incremented.
        Nueva_Version = Mid(MiVersion, 1, 2) & Format(Versiones, "000")
        '
        Call SQl("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & Nueva_Version & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") " & "Actualizando versión " & MiVersion & " a " & Nueva_Version & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        ' The PAR insert below is a single statement, so when Iniciando7 is set its failure leaves
        ' PAR without the EFECOB row and the version is still advanced.
        If Iniciando7 Then On Error Resume Next
        '
        Call SQl("INSERT INTO PAR ( USUPAR, CODPAR, NOMPAR, VALPAR,CATPAR ) VALUES ( 'XTODOS', 'EFECOB','Diversifica Cartera de Efectos en talones/pagarés de clientes','" & Replace(Par("EFE"), "'", "''") & "','CAR')", "", False, True)
        '
        MiVersion = Nueva_Version
        ' The copied EFE value had its single quotes doubled so that it fits inside the SQL string
        ' literal.
        Call SQl("UPDATE VERSION SET VER = '" & Nueva_Version & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & Nueva_Version & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Widens ARTETX on ETX to VARCHAR(30). Unlike most steps, this statement is passed to SQl
    ''' directly rather than through Arregla_Sql.
    ''' </summary>
    Public Sub Version_680_681()
        ' ----------------------------------------------
        ' Version 12.0
        Dim Nueva_Version As String
        '
        Dim Versiones As Integer = Val(Mid(MiVersion, 3, 3)) + 1
        Nueva_Version = Mid(MiVersion, 1, 2) & Format(Versiones, "000")
        '
        Call SQl("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & Nueva_Version & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") " & "Actualizando versión " & MiVersion & " a " & Nueva_Version & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next
        '
        ' En origenes No actualiza datos,
        '
        Call SQl("ALTER TABLE ETX ALTER COLUMN ARTETX VARCHAR(30)", "", False, True)
        '
        MiVersion = Nueva_Version
        Call SQl("UPDATE VERSION SET VER = '" & Nueva_Version & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & Nueva_Version & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Adds the EMAFACAGE flag column to AGE. Existing agents are left with no value in it.
    ''' </summary>
    Public Sub Version_679_680()
        ' ----------------------------------------------
        ' Version 12.0
        Dim Nueva_Version As String
        '
        Dim Versiones As Integer = Val(Mid(MiVersion, 3, 3)) + 1
        Nueva_Version = Mid(MiVersion, 1, 2) & Format(Versiones, "000")
        '
        Call SQl("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & Nueva_Version & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") " & "Actualizando versión " & MiVersion & " a " & Nueva_Version & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next
        '
        ' Flag EMAFACAGE para crear registro email en tabla BUZ para ser enviado el email de la factura
        ' desde bucle leer buz en servidor web 1h (Apoya.VB)
        '
        Dim Crear As String = "ALTER TABLE AGE ADD EMAFACAGE CHAR(1)"
        ' Crear holds a single ALTER here and goes through Arregla_Sql like the other column
        ' additions.
        Call SQl(Arregla_Sql(Crear), "", False, True)
        '
        MiVersion = Nueva_Version
        Call SQl("UPDATE VERSION SET VER = '" & Nueva_Version & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & Nueva_Version & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Creates EST with a three-character code as its key; no rows are inserted into it.
    ''' </summary>
    Public Sub Version_678_679()
        ' ----------------------------------------------
        ' Version 12.0
        Dim Nueva_Version As String
        '
        Dim Versiones As Integer = Val(Mid(MiVersion, 3, 3)) + 1
        Nueva_Version = Mid(MiVersion, 1, 2) & Format(Versiones, "000")
        '
        Call SQl("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & Nueva_Version & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") " & "Actualizando versión " & MiVersion & " a " & Nueva_Version & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next
        '
        ' Estado Moda nuevo ESTATE
        '
        Dim Crear As String = "CREATE TABLE EST(CODEST CHAR(3) NOT NULL,NOMEST VARCHAR(50) NOT NULL,OBSEST MEMO)"
        If Not SqlServer Then Crear = Replace(Crear, "DEFAULT (0)", "")
        ' EST is created keyless first, then given its key in the branch below.
        Call SQl(Arregla_Sql(Crear), "", False, True)
        If SqlServer Then
            ' As with TEMB, SQL Server gets a clustered primary key and the other engine a unique
            ' index, both named I_EST.
            Call SQl("ALTER TABLE [EST] WITH NOCHECK ADD CONSTRAINT [I_EST] PRIMARY KEY CLUSTERED ([CODEST]) ON [PRIMARY]", "", False, True)
        Else
            Call SQl("CREATE UNIQUE INDEX [I_EST] ON [EST]([CODEST])", "", False, True)
        End If
        '
        MiVersion = Nueva_Version
        Call SQl("UPDATE VERSION SET VER = '" & Nueva_Version & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & Nueva_Version & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Changes only data, and only on SQL Server; on the other engine the step just advances the
    ''' version.
    ''' </summary>
    Public Sub Version_677_678()
        ' ----------------------------------------------
        ' Version 12.0
        Dim Nueva_Version As String
        '
        Dim Versiones As Integer = Val(Mid(MiVersion, 3, 3)) + 1
        Nueva_Version = Mid(MiVersion, 1, 2) & Format(Versiones, "000")
        '
        Call SQl("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & Nueva_Version & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") " & "Actualizando versión " & MiVersion & " a " & Nueva_Version & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next
        '
        ' Relacion mayor
        '
        If SqlServer Then ' EN SQL
            ' ISDATE is a SQL Server function, which is why this runs only under the SqlServer
            ' guard. Rows with nonzero NETCLN whose start and end both fail ISDATE get a fixed,
            ' wide start and end range. A row where only one of the two is invalid is left
            ' unchanged. The literals are written day first.
            Call SQl("UPDATE CLN SET FEICLN = '01/01/1900', FEFCLN = '31/12/2100' WHERE NETCLN <> 0 AND ISDATE(FEICLN) = 0 AND ISDATE(FEFCLN) = 0", "", False, True)
        End If
        '
        MiVersion = Nueva_Version
        ' Advances the version on both engines, even though only SQL Server received the data
        ' change.
        Call SQl("UPDATE VERSION SET VER = '" & Nueva_Version & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & Nueva_Version & " actualizada"
        ' DoEvents repaints the label with the completed version before control returns to the
        ' caller.
        Application.DoEvents()
    End Sub

End Class
