' Brings a database schema forward one version step per method, as part of the start-up form. Each
' Version_ method derives the next version number from the shared MiVersion field, stamps the
' VERSION table with an "X"-prefixed marker, runs its table and column changes through Sql, then
' writes the new number to both VERSION and MiVersion. Every step reads MiVersion as the previous
' step left it, so the steps need to run one after another in the order their schema changes are
' meant to apply. Progress is shown on the Abriendo label, with DoEvents letting it repaint. The
' Iniciando7 flag decides whether a failing statement is skipped or ends the step.
Partial Public Class FR_INICIO
    Inherits System.Windows.Forms.Form

#Region "Actualiza Varios"

    ''' <summary>
    ''' Advances the schema one step: creates the CAM table and its key, adds columns to CCO, DRP
    ''' and the DTEC columns of several detail tables, then records the new version. None of the DDL
    ''' checks whether the object already exists, so a second run depends on the error mode chosen
    ''' below.
    ''' </summary>
    Sub Version_952_953()

        '=======================================================================
        '   Nueva Versión
        '=======================================================================
        Dim Nueva_Version As String
        Dim Pos As Integer
        ' Only characters 3 to 5 of MiVersion are read as the counter, and the first two are kept
        ' as a prefix. For example, "AB952" gives Pos 953 and Nueva_Version "AB953". Val returns 0
        ' for empty or non-numeric text, so such a counter yields "001".
        Pos = Val(Mid(MiVersion, 3, 3)) + 1
        ' Format pads to three digits, so 9 becomes "009". At 1000 there is no padding left and
        ' the version string grows by one character.
        Nueva_Version = Mid(MiVersion, 1, 2) & Format(Pos, "000")

        '=======================================================================
        '   Actualización de Numerador para indicar que se actualiza Ver Nueva_Version
        '=======================================================================
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        ' At this point the VERSION row holds "X" followed by the old version. That value differs
        ' from any plain version number and stays in place until the closing UPDATE runs, so a
        ' step cut short leaves the marker in the table. The transition text, plus
        ' Datos_Catalogo_Usuario(), is passed to Depura.
        Depura("Actualizando versión " & MiVersion & " a " & Nueva_Version & " " & Datos_Catalogo_Usuario(), False)
        ' The label text is set before the slow DDL starts. The DoEvents call below is what lets
        ' it repaint while the UI thread is busy.
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & _
            Nueva_Version & ". Espere..."

        '=======================================================================
        '   Actualización a Nueva_Version
        '=======================================================================
        Cursor.Current = Cursors.WaitCursor
        ' DoEvents processes pending window messages so that the label change and the wait cursor
        ' show before the blocking SQL calls run.
        Application.DoEvents()

        ' With Iniciando7 True, On Error Resume Next makes any statement that throws be skipped,
        ' such as adding a column that already exists, and the next one run. With it False, no
        ' handler is set here, so an error raised out of Sql leaves the method before the final
        ' UPDATE and the X marker remains.
        If Iniciando7 = True Then
            On Error Resume Next
        End If

        '---------------------------------------------------------------------------------------------------------------------
        'CREA TABLA CAMIONES
        '---------------------------------------------------------------------------------------------------------------------
        Sql(Arregla_Sql("CREATE TABLE CAM ( CODCAM INTEGER NOT NULL ,  NOMCAM VARCHAR(65) NOT NULL ,  OBSCAM TEXT  )"), "", False, True)
        ' The key for CAM depends on the engine. On SQL Server it is a clustered primary key named
        ' I_CAM on CODCAM; otherwise it is a unique index with the same name. Either way CODCAM
        ' values cannot repeat, and this has to follow the CREATE TABLE because both statements
        ' refer to CAM.
        If SqlServer = True Then
            Sql("ALTER TABLE [CAM] WITH NOCHECK ADD CONSTRAINT [I_CAM] PRIMARY KEY CLUSTERED ([CODCAM]) ON [PRIMARY]", "", False, True)
        Else
            Sql("CREATE UNIQUE INDEX [I_CAM] ON [CAM]([CODCAM])", "", False, True)
        End If
        '---------------------------------------------------------------------------------------------------------------------
        'PEDIDOS DE CLIENTES
        '---------------------------------------------------------------------------------------------------------------------
        Sql(Arregla_Sql("ALTER TABLE CCO ADD MARCCO CHAR(5)"), "", False, True)
        ' CCO receives its two columns in separate statements, so one can succeed while the other
        ' fails and is skipped. Every DDL statement in this method is passed through Arregla_Sql
        ' before reaching Sql.
        Sql(Arregla_Sql("ALTER TABLE CCO ADD CAMCCO INTEGER"), "", False, True)
        '---------------------------------------------------------------------------------------------------------------------
        'PDVPUB
        '---------------------------------------------------------------------------------------------------------------------
        Sql(Arregla_Sql("ALTER TABLE DRP ADD MARDRP DECIMAL"), "", False, True)
        ' The type words in these strings (DECIMAL, MEMO, and TEXT above) go through Arregla_Sql.
        ' By contrast, the ALTER COLUMN, ART and CLI statements in the other steps are handed
        ' straight to Sql.
        Sql(Arregla_Sql("ALTER TABLE DRP ADD PVPDRP DECIMAL"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE DRP ADD DTECDRP MEMO"), "", False, True)
        '---------------------------------------------------------------------------------------------------------------------
        'PEDIDOS DE PROVEEDORES
        '---------------------------------------------------------------------------------------------------------------------
        Sql(Arregla_Sql("ALTER TABLE DPP ADD DTECDPP MEMO"), "", False, True)
        '---------------------------------------------------------------------------------------------------------------------
        'ALBARANES DE PROVEEDOR
        '---------------------------------------------------------------------------------------------------------------------
        Sql(Arregla_Sql("ALTER TABLE DAP ADD DTECDAP MEMO"), "", False, True)
        '---------------------------------------------------------------------------------------------------------------------
        'FACTURAS DE PROVEEDOR
        '---------------------------------------------------------------------------------------------------------------------
        Sql(Arregla_Sql("ALTER TABLE DFP ADD DTECDFP MEMO"), "", False, True)
        '---------------------------------------------------------------------------------------------------------------------
        'RECEPCIONES DE CLIENTE
        '---------------------------------------------------------------------------------------------------------------------
        Sql(Arregla_Sql("ALTER TABLE DRC ADD DTECDRC MEMO"), "", False, True)
        '---------------------------------------------------------------------------------------------------------------------
        'PEDIDO DE CLIENTE
        '---------------------------------------------------------------------------------------------------------------------
        Sql(Arregla_Sql("ALTER TABLE DPC ADD DTECDPC MEMO"), "", False, True)
        '---------------------------------------------------------------------------------------------------------------------
        'ALBARANES DE CLIENTE
        '---------------------------------------------------------------------------------------------------------------------
        Sql(Arregla_Sql("ALTER TABLE DAC ADD DTECDAC MEMO"), "", False, True)
        '---------------------------------------------------------------------------------------------------------------------
        'FACTURAS DE CLIENTE
        '---------------------------------------------------------------------------------------------------------------------
        Sql(Arregla_Sql("ALTER TABLE DFC ADD DTECDFC MEMO"), "", False, True)
        '=======================================================================
        '   NUMERADOR A Nueva_Version
        '=======================================================================
        MiVersion = Nueva_Version
        ' MiVersion is updated before the table so that a later step in the same run computes its
        ' number from this one; for example, "AB953" would then lead to "AB954". Writing the plain
        ' value replaces the X marker, which marks the step as finished.
        Sql("UPDATE VERSION SET VER = '" & Nueva_Version & "'", "", False, True)
        ' This is the final status text for the step; the DoEvents below repaints it, since the
        ' method runs on the UI thread.
        Abriendo.Text = "Nueva versión " & Nueva_Version & " actualizada"
        Application.DoEvents()

    End Sub

    ''' <summary>
    ''' The smallest step: it adds DESCLN to CLN, wrapped in the same marker write, error mode and
    ''' version write as the other steps.
    ''' </summary>
    Sub Version_951_952()

        '=======================================================================
        '   Nueva Versión
        '=======================================================================
        Dim Nueva_Version As String
        Dim Pos As Integer
        ' Each call advances the number by one from MiVersion as it stands at call time, whatever
        ' the method's name. The methods therefore have to be called in the intended sequence,
        ' each exactly once.
        Pos = Val(Mid(MiVersion, 3, 3)) + 1
        Nueva_Version = Mid(MiVersion, 1, 2) & Format(Pos, "000")

        '=======================================================================
        '   Actualización de Numerador para indicar que se actualiza Ver Nueva_Version
        '=======================================================================
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & Nueva_Version & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & _
            Nueva_Version & ". Espere..."

        '=======================================================================
        '   Actualización a Nueva_Version
        '=======================================================================
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        ' The single ALTER below either succeeds, is skipped, or ends the step before the version
        ' write, depending on Iniciando7.
        If Iniciando7 = True Then
            On Error Resume Next
        End If

        '---------------------------------------------------------------------------------------------------------------------
        'CLIENTES
        '---------------------------------------------------------------------------------------------------------------------
        Sql(Arregla_Sql("ALTER TABLE CLN ADD DESCLN VARCHAR(65)"), "", False, True)
        '=======================================================================
        '   NUMERADOR A Nueva_Version
        '=======================================================================
        MiVersion = Nueva_Version
        ' Once this UPDATE runs, the X marker written at the start of the method is replaced by
        ' the new plain version.
        Sql("UPDATE VERSION SET VER = '" & Nueva_Version & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & Nueva_Version & " actualizada"
        Application.DoEvents()

    End Sub

    ''' <summary>
    ''' Adds four CRC columns, one statement each. When errors are being skipped, some of them may
    ''' end up existing while others do not.
    ''' </summary>
    Sub Version_950_951()

        '=======================================================================
        '   Nueva Versión
        '=======================================================================
        Dim Nueva_Version As String
        Dim Pos As Integer
        ' For example, "AB950" gives Pos 951 and Nueva_Version "AB951". The prefix is copied
        ' unchanged.
        Pos = Val(Mid(MiVersion, 3, 3)) + 1
        Nueva_Version = Mid(MiVersion, 1, 2) & Format(Pos, "000")

        '=======================================================================
        '   Actualización de Numerador para indicar que se actualiza Ver Nueva_Version
        '=======================================================================
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & Nueva_Version & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & _
            Nueva_Version & ". Espere..."

        '=======================================================================
        '   Actualización a Nueva_Version
        '=======================================================================
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 = True Then
            On Error Resume Next
        End If

        '---------------------------------------------------------------------------------------------------------------------
        'RECEPCIONES DE CLIENTE
        'Añade campos para Importación del pedido de ventas
        '---------------------------------------------------------------------------------------------------------------------
        Sql(Arregla_Sql("ALTER TABLE CRC ADD IMSONCRC CHAR(1)"), "", False, True)
        ' The DATETIME and DECIMAL type words here also pass through Arregla_Sql, like the CHAR
        ' columns around them.
        Sql(Arregla_Sql("ALTER TABLE CRC ADD IMFECCRC DATETIME"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE CRC ADD IMUSUCRC CHAR(10)"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE CRC ADD IMHORCRC DECIMAL"), "", False, True)
        '=======================================================================
        '   NUMERADOR A Nueva_Version
        '=======================================================================
        MiVersion = Nueva_Version
        ' From here on, a later step reads the incremented MiVersion rather than the value this
        ' method started with.
        Sql("UPDATE VERSION SET VER = '" & Nueva_Version & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & Nueva_Version & " actualizada"
        Application.DoEvents()

    End Sub

    ''' <summary>
    ''' Widens two RZS columns, adds ART columns only under a condition, then adds one column to
    ''' ETIEAN and four to CLI. Every statement in this method calls Sql directly, without
    ''' Arregla_Sql.
    ''' </summary>
    Sub Version_949_950()

        '=======================================================================
        '   Nueva Versión
        '=======================================================================
        Dim Nueva_Version As String
        Dim Pos As Integer
        Pos = Val(Mid(MiVersion, 3, 3)) + 1
        ' For example, "AB949" gives Pos 950 and Nueva_Version "AB950".
        Nueva_Version = Mid(MiVersion, 1, 2) & Format(Pos, "000")

        '=======================================================================
        '   Actualización de Numerador para indicar que se actualiza Ver Nueva_Version
        '=======================================================================
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & Nueva_Version & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & _
            Nueva_Version & ". Espere..."

        '=======================================================================
        '   Actualización a Nueva_Version
        '=======================================================================
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 = True Then
            On Error Resume Next
        End If

        '---------------------------------------------------------------------------------------------------------------------
        'AFECTADOS:
        'Se amplía a 50 caracteres la Razón Social
        '---------------------------------------------------------------------------------------------------------------------
        Sql("ALTER TABLE AFC ALTER COLUMN RZSAFC VARCHAR(50)", "", False, True)
        ' ALTER COLUMN restates the full column type, here VARCHAR(50) for both RZSAFC and RZSAFP.
        ' Each table is changed in its own statement.
        Sql("ALTER TABLE AFP ALTER COLUMN RZSAFP VARCHAR(50)", "", False, True)
        '---------------------------------------------------------------------------------------------------------------------
        'ART
        '---------------------------------------------------------------------------------------------------------------------
        If Se_Sustituye_Tabla("ART") = False Then
            ' ART is altered only when Se_Sustituye_Tabla("ART") returns False. When it returns
            ' True, both columns are skipped here and nothing else in this step adds them.
            Sql("ALTER TABLE ART ADD BLQPVPART CHAR(1)", "", False, True)
            Sql("ALTER TABLE ART ADD FORETIART VARCHAR(15)", "", False, True)
        End If
        '---------------------------------------------------------------------------------------------------------------------
        'Vencimiento de Etiquetas
        'ETIEAN
        '---------------------------------------------------------------------------------------------------------------------
        Sql("ALTER TABLE ETIEAN ADD CADETIEAN SMALLDATETIME", "", False, True)

        '---------------------------------------------------------------------------------------------------------------------
        'SEPA
        'CLI
        '---------------------------------------------------------------------------------------------------------------------
        Sql("ALTER TABLE CLI ADD SEPAB2BCLI CHAR(1)", "", False, True)
        ' The CLI columns are added one per statement. The date column uses SMALLDATETIME, the
        ' same type as CADETIEAN above.
        Sql("ALTER TABLE CLI ADD SEPACODCLI VARCHAR(15)", "", False, True)
        Sql("ALTER TABLE CLI ADD SEPAORDCLI VARCHAR(15)", "", False, True)
        Sql("ALTER TABLE CLI ADD SEPAFECCLI SMALLDATETIME", "", False, True)

        '=======================================================================
        '   NUMERADOR A Nueva_Version
        '=======================================================================
        MiVersion = Nueva_Version
        ' MiVersion and the VERSION row receive the same value, so both hold the finished version.
        Sql("UPDATE VERSION SET VER = '" & Nueva_Version & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & Nueva_Version & " actualizada"
        Application.DoEvents()

    End Sub

    ''' <summary>
    ''' Widens phone-related columns to VARCHAR(30) across many tables, including their FAU-prefixed
    ''' counterparts, with one ALTER COLUMN statement per column, then records the new version.
    ''' </summary>
    Sub Version_948_949()

        '=======================================================================
        '   Nueva Versión
        '=======================================================================
        Dim Nueva_Version As String
        Dim Pos As Integer
        Pos = Val(Mid(MiVersion, 3, 3)) + 1
        ' For example, "AB948" gives Pos 949 and Nueva_Version "AB949".
        Nueva_Version = Mid(MiVersion, 1, 2) & Format(Pos, "000")

        '=======================================================================
        '   Actualización de Numerador para indicar que se actualiza Ver Nueva_Version
        '=======================================================================
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & Nueva_Version & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & _
            Nueva_Version & ". Espere..."

        '=======================================================================
        '   Actualización a Nueva_Version
        '=======================================================================
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 = True Then
            ' In this mode, a table or column that is missing from a given database is passed over
            ' and the rest of the long list still runs.
            On Error Resume Next
        End If
        '=======================================================================
        '   Teléfonos a 30 caracteres
        '=======================================================================

        Sql("ALTER TABLE AFC ALTER COLUMN TelAfc VARCHAR(30)", "", False, True)
        ' Each statement is independent, so adding or removing one affects no other. The blank
        ' lines only group the statements by table, and the case of the column names varies
        ' between tables as written.
        Sql("ALTER TABLE AFC ALTER COLUMN TexAfc VARCHAR(30)", "", False, True)
        Sql("ALTER TABLE AFP ALTER COLUMN TelAfp VARCHAR(30)", "", False, True)
        Sql("ALTER TABLE AFP ALTER COLUMN TexAfp VARCHAR(30)", "", False, True)

        Sql("ALTER TABLE AGE ALTER COLUMN TE1AGE VARCHAR(30)", "", False, True)
        Sql("ALTER TABLE AGE ALTER COLUMN TelAge VARCHAR(30)", "", False, True)
        Sql("ALTER TABLE AGE ALTER COLUMN TexAge VARCHAR(30)", "", False, True)

        Sql("ALTER TABLE AGV ALTER COLUMN TE1CLIAGV VARCHAR(30)", "", False, True)
        Sql("ALTER TABLE AGV ALTER COLUMN TELCLIAGV VARCHAR(30)", "", False, True)
        Sql("ALTER TABLE AGV ALTER COLUMN TEXCLIAGV VARCHAR(30)", "", False, True)

        Sql("ALTER TABLE BCO ALTER COLUMN TelBco VARCHAR(30)", "", False, True)
        Sql("ALTER TABLE BCO ALTER COLUMN TexBco VARCHAR(30)", "", False, True)

        Sql("ALTER TABLE CCO ALTER COLUMN TE1CCO VARCHAR(30)", "", False, True)
        Sql("ALTER TABLE CCO ALTER COLUMN TELCCO VARCHAR(30)", "", False, True)
        Sql("ALTER TABLE CCO ALTER COLUMN TEXCCO VARCHAR(30)", "", False, True)

        Sql("ALTER TABLE CET ALTER COLUMN TE1CET VARCHAR(30)", "", False, True)
        Sql("ALTER TABLE CET ALTER COLUMN TELCET VARCHAR(30)", "", False, True)

        Sql("ALTER TABLE CLI ALTER COLUMN Te1Cli VARCHAR(30)", "", False, True)
        Sql("ALTER TABLE CLI ALTER COLUMN TelCli VARCHAR(30)", "", False, True)
        Sql("ALTER TABLE CLI ALTER COLUMN TexCli VARCHAR(30)", "", False, True)

        Sql("ALTER TABLE CLP ALTER COLUMN TE1CLP VARCHAR(30)", "", False, True)
        Sql("ALTER TABLE CLP ALTER COLUMN TE2CLP VARCHAR(30)", "", False, True)
        Sql("ALTER TABLE CLP ALTER COLUMN TE3CLP VARCHAR(30)", "", False, True)

        Sql("ALTER TABLE COND ALTER COLUMN TE1COND VARCHAR(30)", "", False, True)
        Sql("ALTER TABLE COND ALTER COLUMN TELCOND VARCHAR(30)", "", False, True)

        Sql("ALTER TABLE DIE ALTER COLUMN Te1Die VARCHAR(30)", "", False, True)
        Sql("ALTER TABLE DIE ALTER COLUMN TelDie VARCHAR(30)", "", False, True)
        Sql("ALTER TABLE DIE ALTER COLUMN TexDie VARCHAR(30)", "", False, True)

        Sql("ALTER TABLE DIP ALTER COLUMN Te1Dip VARCHAR(30)", "", False, True)
        Sql("ALTER TABLE DIP ALTER COLUMN TelDip VARCHAR(30)", "", False, True)
        Sql("ALTER TABLE DIP ALTER COLUMN TexDip VARCHAR(30)", "", False, True)

        Sql("ALTER TABLE ENV ALTER COLUMN TE1ENV VARCHAR(30)", "", False, True)
        Sql("ALTER TABLE ENV ALTER COLUMN TE2ENV VARCHAR(30)", "", False, True)
        Sql("ALTER TABLE ENV ALTER COLUMN TE3ENV VARCHAR(30)", "", False, True)
        Sql("ALTER TABLE ENV ALTER COLUMN TE4ENV VARCHAR(30)", "", False, True)

        Sql("ALTER TABLE ETIEAN ALTER COLUMN TEL VARCHAR(30)", "", False, True)
        Sql("ALTER TABLE ETX ALTER COLUMN TE1ETX VARCHAR(30)", "", False, True)

        ' The FAU tables repeat the column names of AFC, AFP, CLI, DIE, DIP and PRO. Each widening
        ' is applied to both the base table and its FAU copy, so both end up with the same width.
        Sql("ALTER TABLE FAUAFC ALTER COLUMN TelAfc VARCHAR(30)", "", False, True)
        Sql("ALTER TABLE FAUAFC ALTER COLUMN TexAfc VARCHAR(30)", "", False, True)

        Sql("ALTER TABLE FAUAFP ALTER COLUMN TelAfp VARCHAR(30)", "", False, True)
        Sql("ALTER TABLE FAUAFP ALTER COLUMN TexAfp VARCHAR(30)", "", False, True)

        Sql("ALTER TABLE FAUCLI ALTER COLUMN Te1Cli VARCHAR(30)", "", False, True)
        Sql("ALTER TABLE FAUCLI ALTER COLUMN TelCli VARCHAR(30)", "", False, True)
        Sql("ALTER TABLE FAUCLI ALTER COLUMN TexCli VARCHAR(30)", "", False, True)

        Sql("ALTER TABLE FAUDIE ALTER COLUMN Te1Die VARCHAR(30)", "", False, True)
        Sql("ALTER TABLE FAUDIE ALTER COLUMN TelDie VARCHAR(30)", "", False, True)
        Sql("ALTER TABLE FAUDIE ALTER COLUMN TexDie VARCHAR(30)", "", False, True)

        Sql("ALTER TABLE FAUDIP ALTER COLUMN Te1Dip VARCHAR(30)", "", False, True)
        Sql("ALTER TABLE FAUDIP ALTER COLUMN TelDip VARCHAR(30)", "", False, True)
        Sql("ALTER TABLE FAUDIP ALTER COLUMN TexDip VARCHAR(30)", "", False, True)

        Sql("ALTER TABLE FAUPRO ALTER COLUMN Te1Pro VARCHAR(30)", "", False, True)
        Sql("ALTER TABLE FAUPRO ALTER COLUMN TelPro VARCHAR(30)", "", False, True)
        Sql("ALTER TABLE FAUPRO ALTER COLUMN TexPro VARCHAR(30)", "", False, True)

        ' OPE has the most columns changed of any table, seven in all, each in its own statement.
        Sql("ALTER TABLE OPE ALTER COLUMN Te1Ope VARCHAR(30)", "", False, True)
        Sql("ALTER TABLE OPE ALTER COLUMN Te2Ope VARCHAR(30)", "", False, True)
        Sql("ALTER TABLE OPE ALTER COLUMN Te3Ope VARCHAR(30)", "", False, True)
        Sql("ALTER TABLE OPE ALTER COLUMN Te4Ope VARCHAR(30)", "", False, True)
        Sql("ALTER TABLE OPE ALTER COLUMN Te5Ope VARCHAR(30)", "", False, True)
        Sql("ALTER TABLE OPE ALTER COLUMN TELOPE VARCHAR(30)", "", False, True)
        Sql("ALTER TABLE OPE ALTER COLUMN TEMOPE VARCHAR(30)", "", False, True)

        Sql("ALTER TABLE PDCLI ALTER COLUMN TE1PDCLI VARCHAR(30)", "", False, True)
        Sql("ALTER TABLE PDCLI ALTER COLUMN TELPDCLI VARCHAR(30)", "", False, True)
        Sql("ALTER TABLE PDCLI ALTER COLUMN TEXPDCLI VARCHAR(30)", "", False, True)

        Sql("ALTER TABLE PDDIE ALTER COLUMN TE1PDDIE VARCHAR(30)", "", False, True)
        Sql("ALTER TABLE PDDIE ALTER COLUMN TELPDDIE VARCHAR(30)", "", False, True)
        Sql("ALTER TABLE PDDIE ALTER COLUMN TEXPDDIE VARCHAR(30)", "", False, True)

        Sql("ALTER TABLE PRO ALTER COLUMN Te1Pro VARCHAR(30)", "", False, True)
        Sql("ALTER TABLE PRO ALTER COLUMN TelPro VARCHAR(30)", "", False, True)
        Sql("ALTER TABLE PRO ALTER COLUMN TexPro VARCHAR(30)", "", False, True)

        Sql("ALTER TABLE PRP ALTER COLUMN TE1PRP VARCHAR(30)", "", False, True)
        Sql("ALTER TABLE PRP ALTER COLUMN TE2PRP VARCHAR(30)", "", False, True)
        Sql("ALTER TABLE PRP ALTER COLUMN TE3PRP VARCHAR(30)", "", False, True)

        ' Z05, Z11 and Z13 each have a single column widened.
        Sql("ALTER TABLE Z05 ALTER COLUMN TelZ05 VARCHAR(30)", "", False, True)
        Sql("ALTER TABLE Z11 ALTER COLUMN TelZ11 VARCHAR(30)", "", False, True)
        Sql("ALTER TABLE Z13 ALTER COLUMN TelZ13 VARCHAR(30)", "", False, True)

        '=======================================================================
        '   NUMERADOR A Nueva_Version
        '=======================================================================
        MiVersion = Nueva_Version
        ' This write clears the X marker that was stamped at the start of the method. If the
        ' process stops anywhere before this line, the marker stays in place.
        Sql("UPDATE VERSION SET VER = '" & Nueva_Version & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & Nueva_Version & " actualizada"
        ' DoEvents lets the completion text paint before control returns to whichever code runs
        ' the next step.
        Application.DoEvents()

    End Sub

#End Region

End Class
