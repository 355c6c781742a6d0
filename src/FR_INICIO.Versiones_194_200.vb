' Applies one database schema upgrade per method, each moving the stored version one step forward
' by running a fixed batch of ALTER, CREATE, INSERT, DELETE and UPDATE statements through Sql,
' with most ALTER statements first passed through Arregla_Sql. Every method follows the same
' sequence: derive the next version from the shared MiVersion, write an X-prefixed copy of the
' current version to the VERSION table, log through Depura and show progress in Abriendo, run its
' changes, then store the new version in both MiVersion and VERSION. No method checks which
' version MiVersion holds before applying its statements, so the version written depends only on
' MiVersion's current value and not on which method ran. When Iniciando7 is true, errors are
' ignored from that point to the end of the method, so each statement runs whether or not the ones
' before it failed.
Partial Public Class FR_INICIO
    Inherits System.Windows.Forms.Form

#Region " Código generado por el Diseñador de Windows Forms "

#End Region


    ''' <summary>
    ''' Drops eleven PDDIE columns created by Version_197_198, adds DIEPDDIE, and removes CFGLIS
    ''' rows whose names match nine prefixes.
    ''' </summary>
    Public Sub Version_199_200()
        Dim nuevamiversion As String
        Dim nuevonumero As Integer
        Dim resp As Boolean
        Dim sqlX As String
        Dim errores As Boolean

        resp = True
        errores = False

        ' Characters 3 to 5 of MiVersion hold the step number; for example "AB199" gives "199",
        ' Val gives 199, and adding 1 gives 200. If those characters are not numeric, Val returns
        ' 0 and the result is 1.
        nuevonumero = Val(Mid(MiVersion, 3, 3)) + 1
        ' The first two characters are kept and the number is padded to three digits, so 200
        ' becomes "AB200" and 5 becomes "AB005". A value of 1000 would format as "1000", making
        ' the string one character longer, so a later Mid(…, 3, 3) would read only "100".
        nuevamiversion = Mid(MiVersion, 1, 2) & Format(nuevonumero, "000")

        ' The X-prefixed value stays in VERSION until the final update at the end of the method,
        ' so if any statement in between raises an error and ends the method, the table is left
        ' marked with the X value rather than with either version.
        sqlX = "UPDATE VERSION SET VER = 'X" & MiVersion & "'"
        Sql(sqlX)

        ' errores is False here and is passed as Depura's second argument.
        Depura("Actualizando versión " & MiVersion & " a " & nuevamiversion & " " & Datos_Catalogo_Usuario, errores)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & nuevamiversion & ". Espere..."
        ' DoEvents lets the form repaint the new Abriendo text and the wait cursor before the long
        ' run of statements blocks the UI thread.
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        ' On Error Resume Next stays in force until the method returns once it has run, so when
        ' Iniciando7 is true a failed DROP, for example of a column that is already missing, does
        ' not stop the later statements or the version update.
        If Iniciando7 Then
            On Error Resume Next
        End If
        sqlX = "ALTER TABLE PDDIE DROP COLUMN VIAPDDIE"
        sqlX = Arregla_Sql(sqlX)
        Sql(sqlX, "")
        sqlX = "ALTER TABLE PDDIE DROP COLUMN IMPPDDIE"
        sqlX = Arregla_Sql(sqlX)
        Sql(sqlX, "")
        sqlX = "ALTER TABLE PDDIE DROP COLUMN JEFPDDIE"
        sqlX = Arregla_Sql(sqlX)
        Sql(sqlX, "")
        sqlX = "ALTER TABLE PDDIE DROP COLUMN FPRPDDIE"
        sqlX = Arregla_Sql(sqlX)
        Sql(sqlX, "")
        sqlX = "ALTER TABLE PDDIE DROP COLUMN FINPDDIE"
        sqlX = Arregla_Sql(sqlX)
        Sql(sqlX, "")
        sqlX = "ALTER TABLE PDDIE DROP COLUMN ESTPDDIE"
        sqlX = Arregla_Sql(sqlX)
        Sql(sqlX, "")
        sqlX = "ALTER TABLE PDDIE DROP COLUMN INIPDDIE"
        sqlX = Arregla_Sql(sqlX)
        Sql(sqlX, "")
        sqlX = "ALTER TABLE PDDIE DROP COLUMN EA1PDDIE"
        sqlX = Arregla_Sql(sqlX)
        Sql(sqlX, "")
        sqlX = "ALTER TABLE PDDIE DROP COLUMN EA2PDDIE"
        sqlX = Arregla_Sql(sqlX)
        Sql(sqlX, "")
        sqlX = "ALTER TABLE PDDIE DROP COLUMN TXTPDDIE"
        sqlX = Arregla_Sql(sqlX)
        Sql(sqlX, "")
        sqlX = "ALTER TABLE PDDIE DROP COLUMN PDDIEPDDIE"
        sqlX = Arregla_Sql(sqlX)
        Sql(sqlX, "")
        ' DIEPDDIE is added after the drops above.
        sqlX = "ALTER TABLE PDDIE ADD DIEPDDIE CHAR(35)"
        sqlX = Arregla_Sql(sqlX)
        Sql(sqlX, "")
        ' LIKE 'ARM%' matches every name that begins with ARM, so each DELETE can remove many
        ' rows. These DELETE statements are sent without going through Arregla_Sql.
        sqlX = "DELETE FROM CFGLIS WHERE NOMCFGLIS LIKE 'ARM%'"
        Sql(sqlX, "")
        sqlX = "DELETE FROM CFGLIS WHERE NOMCFGLIS LIKE 'BAL%'"
        Sql(sqlX, "")
        sqlX = "DELETE FROM CFGLIS WHERE NOMCFGLIS LIKE 'EXT%'"
        Sql(sqlX, "")
        sqlX = "DELETE FROM CFGLIS WHERE NOMCFGLIS LIKE 'DIA%'"
        Sql(sqlX, "")
        sqlX = "DELETE FROM CFGLIS WHERE NOMCFGLIS LIKE 'MOV%'"
        Sql(sqlX, "")
        sqlX = "DELETE FROM CFGLIS WHERE NOMCFGLIS LIKE 'REM%'"
        Sql(sqlX, "")
        sqlX = "DELETE FROM CFGLIS WHERE NOMCFGLIS LIKE 'SYS%'"
        Sql(sqlX, "")
        ' This prefix is a single letter, so every CFGLIS name starting with X is removed.
        sqlX = "DELETE FROM CFGLIS WHERE NOMCFGLIS LIKE 'X%'"
        Sql(sqlX, "")
        sqlX = "DELETE FROM CFGLIS WHERE NOMCFGLIS LIKE 'Z0%'"
        Sql(sqlX, "")

        ' MiVersion is updated before VERSION, so a later method in the same run computes its step
        ' from this new value.
        MiVersion = nuevamiversion
        sqlX = "UPDATE VERSION SET VER = '" & nuevamiversion & "'"
        Sql(sqlX)
        Abriendo.Text = "Nueva versión " & nuevamiversion & " actualizada"
        Application.DoEvents()
    End Sub
    ''' <summary>
    ''' Changes PDART.SUBPDART, created as INT NULL in Version_197_198, to CHAR(10).
    ''' </summary>
    Public Sub Version_198_199()
        Dim nuevamiversion As String
        Dim nuevonumero As Integer
        Dim resp As Boolean
        Dim sqlX As String
        Dim errores As Boolean

        resp = True
        errores = False

        nuevonumero = Val(Mid(MiVersion, 3, 3)) + 1
        nuevamiversion = Mid(MiVersion, 1, 2) & Format(nuevonumero, "000")

        sqlX = "UPDATE VERSION SET VER = 'X" & MiVersion & "'"
        Sql(sqlX)

        Depura("Actualizando versión " & MiVersion & " a " & nuevamiversion & " " & Datos_Catalogo_Usuario, errores)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & nuevamiversion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then
            On Error Resume Next
        End If
        sqlX = "ALTER TABLE PDART ALTER COLUMN SUBPDART CHAR(10)"
        sqlX = Arregla_Sql(sqlX)
        Sql(sqlX, "")

        MiVersion = nuevamiversion
        sqlX = "UPDATE VERSION SET VER = '" & nuevamiversion & "'"
        Sql(sqlX)
        Abriendo.Text = "Nueva versión " & nuevamiversion & " actualizada"
        Application.DoEvents()

    End Sub
    ''' <summary>
    ''' Removes one PAR row, creates the PDART, PDCLI, PDDIE, PDCAB and PDDET tables, each with a
    ''' unique index, and adds three columns to ART and CLI.
    ''' </summary>
    Public Sub Version_197_198()
        Dim nuevamiversion As String
        Dim nuevonumero As Integer
        Dim resp As Boolean
        Dim sqlX As String
        Dim errores As Boolean

        resp = True
        errores = False

        nuevonumero = Val(Mid(MiVersion, 3, 3)) + 1
        nuevamiversion = Mid(MiVersion, 1, 2) & Format(nuevonumero, "000")

        sqlX = "UPDATE VERSION SET VER = 'X" & MiVersion & "'"
        Sql(sqlX)

        Depura("Actualizando versión " & MiVersion & " a " & nuevamiversion & " " & Datos_Catalogo_Usuario, errores)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & nuevamiversion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then
            On Error Resume Next
        End If
        ' Targets only the row whose CODPAR is exactly 'AVI-PEDPRO'; no row matching is not an
        ' error.
        sqlX = "DELETE FROM PAR WHERE CODPAR = 'AVI-PEDPRO'"
        Sql(sqlX, "")


        ' CREATE TABLE has no existence check, so it raises an error if PDART already exists. When
        ' Iniciando7 is true, that error is skipped and the existing table is left as it is.
        sqlX = "CREATE TABLE PDART (CODPDART NVARCHAR (15) NOT NULL, DESPDART NVARCHAR (65), EANPDART NVARCHAR (20), FAMPDART INT NULL, CO1PDART NVARCHAR (15), BLQPDART NVARCHAR (1) NULL, PV1PDART FLOAT NULL, PV2PDART FLOAT NULL, PV3PDART FLOAT NULL, PV4PDART FLOAT NULL, ENVPDART NVARCHAR (10), MEDPDART NVARCHAR (2), PESPDART FLOAT, IVAPDART NVARCHAR (1), DT1PDART FLOAT NULL, IOFPDART DATETIME NULL, FOFPDART DATETIME NULL, OF1PDART FLOAT NULL, OF2PDART FLOAT NULL, OF3PDART NVARCHAR (15) NULL, OF4PDART FLOAT NULL, ESTPDART NVARCHAR (1) NULL, SUBPDART INT NULL, VOLPDART FLOAT NULL);"
        Sql(sqlX, "")
        ' Each unique index is created right after its table because it needs the table to exist;
        ' its column list is the key that prevents duplicates.
        sqlX = "CREATE UNIQUE INDEX I_PDART ON PDART(CODPDART)"
        Sql(sqlX, "")

        sqlX = "CREATE TABLE PDCLI (CODPDCLI INT NOT NULL, RZSPDCLI NVARCHAR (35), CIFPDCLI NVARCHAR (15),NOMPDCLI NVARCHAR (35), DIRPDCLI NVARCHAR (35), POBPDCLI NVARCHAR (35), PROPDCLI NVARCHAR (12), CPOPDCLI NVARCHAR (5), TELPDCLI NVARCHAR (12), TARPDCLI NVARCHAR (1), FPAPDCLI INT NULL, D1PPDCLI INT NULL, D2PPDCLI INT NULL, D3PPDCLI INT NULL, DCOPDCLI FLOAT NULL, DPPPDCLI FLOAT NULL , DESPDCLI FLOAT NULL, REQPDCLI NVARCHAR (1), ENVPDCLI NVARCHAR (2), VIAPDCLI NVARCHAR (2), DELPDCLI NVARCHAR (2), RUTPDCLI NVARCHAR (2) , BLQPDCLI NVARCHAR (1), AGEPDCLI INT NULL,	TE1PDCLI NVARCHAR (12), TEXPDCLI NVARCHAR (12), PAIPDCLI NVARCHAR (12), EMAPDCLI NVARCHAR (35),WEBPDCLI NVARCHAR (50), ENTPDCLI NVARCHAR (4), SUCPDCLI NVARCHAR (4), DIGPDCLI NVARCHAR (2), CCBPDCLI NVARCHAR (10),TIPPDCLI NVARCHAR (12), IVAPDCLI NVARCHAR (1), PORPDCLI NVARCHAR (1), OBSPDCLI NVARCHAR (60), PERPDCLI NVARCHAR (25), CGOPDCLI NVARCHAR (25), RETPDCLI FLOAT NULL) ;"
        Sql(sqlX, "")
        sqlX = "CREATE UNIQUE INDEX I_PDCLI ON PDCLI(CODPDCLI)"
        Sql(sqlX, "")

        sqlX = "CREATE TABLE PDDIE (CLIPDDIE INT NOT NULL, CODPDDIE INT NOT NULL, POEPDDIE NVARCHAR (35), PREPDDIE NVARCHAR (12), PDDIEPDDIE NVARCHAR (35), CPEPDDIE NVARCHAR (5), TELPDDIE NVARCHAR (12), TE1PDDIE NVARCHAR (12), TEXPDDIE NVARCHAR (12),DESPDDIE NVARCHAR (35), PAIPDDIE NVARCHAR (12), VIAPDDIE NVARCHAR (2), EA1PDDIE NVARCHAR (13), EA2PDDIE NVARCHAR (13), EMAPDDIE NVARCHAR (35), PERPDDIE NVARCHAR (35), CGOPDDIE NVARCHAR (25), TXTPDDIE NTEXT, IMPPDDIE FLOAT NULL, JEFPDDIE NCHAR (35),	FPRPDDIE DATETIME NULL,	INIPDDIE DATETIME NULL, FINPDDIE DATETIME NULL, ESTPDDIE NCHAR (1)) ;"
        Sql(sqlX, "")
        ' PDDIE rows are unique per CLIPDDIE and CODPDDIE pair, so one CLIPDDIE value can have
        ' many CODPDDIE entries.
        sqlX = "CREATE UNIQUE INDEX I_PDDIE ON PDDIE(CLIPDDIE, CODPDDIE)"
        Sql(sqlX, "")

        sqlX = "CREATE TABLE PDCAB (DOCPDCAB NVARCHAR (3) NOT NULL, TIPPDCAB NVARCHAR (1) NOT NULL, NUMPDCAB INT NOT NULL,	ESTPDCAB NVARCHAR (1), FECPDCAB DATETIME NULL, CLIPDCAB INT NULL, DIEPDCAB INT NULL, SREPDCAB NVARCHAR (20), NREPDCAB NVARCHAR (20),FPAPDCAB INT NULL, DCOPDCAB FLOAT NULL, DPPPDCAB FLOAT NULL, DESPDCAB FLOAT NULL, PORPDCAB NVARCHAR (1), FEEPDCAB DATETIME NULL, TXTPDCAB NVARCHAR (60), IVAPDCAB NVARCHAR (1), REQPDCAB NVARCHAR (1), SERPDCAB NVARCHAR (1), BAIPDCAB FLOAT NULL, BRUPDCAB FLOAT NULL, IDCPDCAB FLOAT NULL, IDEPDCAB FLOAT NULL, IDPPDCAB FLOAT NULL, IIVPDCAB FLOAT NULL, IREPDCAB FLOAT NULL, TOTPDCAB FLOAT NULL, IV0PDCAB NVARCHAR(1), MONPDCAB INT NULL, DIVPDCAB FLOAT NULL) ;"
        Sql(sqlX, "")
        ' PDCAB is keyed by document, type and number, and PDDET adds LINPDDET to the same three
        ' columns, so each PDDET row is one numbered line within the PDCAB row that shares those
        ' values.
        sqlX = "CREATE UNIQUE INDEX I_PDCAB ON PDCAB(DOCPDCAB, TIPPDCAB, NUMPDCAB)"
        Sql(sqlX, "")

        sqlX = "CREATE TABLE PDDET (DOCPDDET NVARCHAR (3) NOT NULL, TIPPDDET NVARCHAR (1) NOT NULL, NUMPDDET INT NOT NULL,	LINPDDET INT NOT NULL, CODPDDET NVARCHAR (15), CANPDDET FLOAT NULL, PREPDDET FLOAT NULL, DT1PDDET FLOAT NULL, DESPDDET NVARCHAR (65), ALMPDDET INT NULL,	DT2PDDET FLOAT NULL, DT3PDDET FLOAT NULL, TOTPDDET FLOAT NULL) ;"
        Sql(sqlX, "")
        sqlX = "CREATE UNIQUE INDEX I_PDDET ON PDDET(DOCPDDET, TIPPDDET, NUMPDDET, LINPDDET)"
        Sql(sqlX, "")

        ' Unlike the CREATE statements above, these ALTER statements go through Arregla_Sql before
        ' running.
        sqlX = "ALTER TABLE ART ADD AODART CHAR(1)"
        sqlX = Arregla_Sql(sqlX)
        Sql(sqlX, "")
        sqlX = "ALTER TABLE CLI ADD IM1FPACLI DECIMAL"
        sqlX = Arregla_Sql(sqlX)
        Sql(sqlX, "")
        sqlX = "ALTER TABLE CLI ADD CODFP1CLI INT"
        sqlX = Arregla_Sql(sqlX)
        Sql(sqlX, "")

        MiVersion = nuevamiversion
        sqlX = "UPDATE VERSION SET VER = '" & nuevamiversion & "'"
        Sql(sqlX)
        Abriendo.Text = "Nueva versión " & nuevamiversion & " actualizada"
        Application.DoEvents()

    End Sub

    ''' <summary>
    ''' Inserts three CFGSEM rows with fixed codes, each holding a COUNT query, two numeric strings
    ''' and an action string.
    ''' </summary>
    Public Sub Version_196_197()
        Dim nuevamiversion As String
        Dim nuevonumero As Integer
        Dim resp As Boolean
        Dim sqlX As String
        Dim errores As Boolean

        resp = True
        errores = False

        nuevonumero = Val(Mid(MiVersion, 3, 3)) + 1
        nuevamiversion = Mid(MiVersion, 1, 2) & Format(nuevonumero, "000")

        sqlX = "UPDATE VERSION SET VER = 'X" & MiVersion & "'"
        Sql(sqlX)

        Depura("Actualizando versión " & MiVersion & " a " & nuevamiversion & " " & Datos_Catalogo_Usuario, errores)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & nuevamiversion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then
            On Error Resume Next
        End If

        ' Inside the SQL literal, '' is an escaped single quote, so CONCFGSEM is stored as SELECT
        ' COUNT(*) FROM CPP WHERE ESTCPP < 'X' AND FEECPP < !HOYSEL. The tabs and spaces between
        ' values lie outside the literals and are not stored.
        sqlX = "INSERT INTO CFGSEM (CODCFGSEM, DESCFGSEM, CONCFGSEM, AMACFGSEM, ROJCFGSEM, ACCCFGSEM, MENCFGSEM) VALUES ('PEDPRORET1',    	'PEDIDOS PROVEEDOR CON RETRASO',                                          	'SELECT COUNT(*) FROM CPP WHERE ESTCPP < ''X'' AND FEECPP < !HOYSEL',       '1',	'10',	'(FUN-ABRE-PANTA=M-CPP|(BOT-HER-BUS)(FUN-ASIGNACION=ESTCPP|<X)(FUN-ASIGNACION=FEECPP|<!HOY)(BOT-HER-ACE))',	                                        'Ped.Pro retraso')"
        Sql(sqlX, "")
        ' This row uses the same query as PEDPRORET1 but a different action string,
        ' (FUN-AVI-PEDPRO=).
        sqlX = "INSERT INTO CFGSEM (CODCFGSEM, DESCFGSEM, CONCFGSEM, AMACFGSEM, ROJCFGSEM, ACCCFGSEM, MENCFGSEM) VALUES ('PEDPRORET2',    	'PEDIDOS PROVEEDOR CON RETRASO MENSAJE',                                    'SELECT COUNT(*) FROM CPP WHERE ESTCPP < ''X'' AND FEECPP < !HOYSEL',       '1',	'10',	'(FUN-AVI-PEDPRO=)',	                                                                                                                            'Ped.Pro retraso')"
        Sql(sqlX, "")
        ' The PEDCLIPEN query has no date condition; it counts CPC rows whose ESTCPC sorts below
        ' 'X'.
        sqlX = "INSERT INTO CFGSEM (CODCFGSEM, DESCFGSEM, CONCFGSEM, AMACFGSEM, ROJCFGSEM, ACCCFGSEM, MENCFGSEM) VALUES ('PEDCLIPEN',    	'PEDIDOS CLIENTE PENDIENTES',                                          	    'SELECT COUNT(*) FROM CPC WHERE ESTCPC < ''X''',                            '1',	'10',	'(FUN-ABRE-PANTA=M-CPC|(BOT-HER-BUS)(FUN-ASIGNACION=ESTCPC|<X)(BOT-HER-ACE))',	                                                                    'Ped.Cli pendien.')"
        Sql(sqlX, "")
        MiVersion = nuevamiversion
        sqlX = "UPDATE VERSION SET VER = '" & nuevamiversion & "'"
        Sql(sqlX)
        Abriendo.Text = "Nueva versión " & nuevamiversion & " actualizada"
        Application.DoEvents()

    End Sub

    ''' <summary>
    ''' Widens several email and PER columns and adds the DIFCCFP and DIFCCFC columns to CFP and
    ''' CFC.
    ''' </summary>
    Public Sub Version_195_196()
        Dim nuevamiversion As String
        Dim nuevonumero As Integer
        Dim resp As Boolean
        Dim sqlX As String
        Dim errores As Boolean

        resp = True
        errores = False

        nuevonumero = Val(Mid(MiVersion, 3, 3)) + 1
        nuevamiversion = Mid(MiVersion, 1, 2) & Format(nuevonumero, "000")

        sqlX = "UPDATE VERSION SET VER = 'X" & MiVersion & "'"
        Sql(sqlX)

        Depura("Actualizando versión " & MiVersion & " a " & nuevamiversion & " " & Datos_Catalogo_Usuario, errores)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & nuevamiversion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then
            On Error Resume Next
        End If
        sqlX = "ALTER TABLE CLP ALTER COLUMN EMACLP CHAR(50)"
        sqlX = Arregla_Sql(sqlX)
        Sql(sqlX, "")
        sqlX = "ALTER TABLE PRP ALTER COLUMN EMAPRP CHAR(50)"
        sqlX = Arregla_Sql(sqlX)
        Sql(sqlX, "")

        sqlX = "ALTER TABLE CLI ALTER COLUMN PERCLI CHAR(40)"
        sqlX = Arregla_Sql(sqlX)
        Sql(sqlX, "")
        sqlX = "ALTER TABLE PRO ALTER COLUMN PERPRO CHAR(40)"
        sqlX = Arregla_Sql(sqlX)
        Sql(sqlX, "")
        sqlX = "ALTER TABLE DIE ALTER COLUMN PERDIE CHAR(40)"
        sqlX = Arregla_Sql(sqlX)
        Sql(sqlX, "")
        sqlX = "ALTER TABLE DIP ALTER COLUMN PERDIP CHAR(40)"
        sqlX = Arregla_Sql(sqlX)
        Sql(sqlX, "")

        ' The new DECIMAL column has no default, so existing CFP rows hold NULL until the UPDATE
        ' that follows. The ADD must run first or the UPDATE refers to a column that does not
        ' exist.
        sqlX = "ALTER TABLE CFP ADD DIFCCFP DECIMAL"
        sqlX = Arregla_Sql(sqlX)
        Sql(sqlX, "")
        sqlX = "UPDATE CFP SET DIFCCFP = 0"
        sqlX = Arregla_Sql(sqlX)
        Sql(sqlX, "")
        ' CFC goes through the same two steps, add the column and then set existing rows to 0.
        sqlX = "ALTER TABLE CFC ADD DIFCCFC DECIMAL"
        sqlX = Arregla_Sql(sqlX)
        Sql(sqlX, "")
        sqlX = "UPDATE CFC SET DIFCCFC = 0"
        sqlX = Arregla_Sql(sqlX)
        Sql(sqlX, "")

        MiVersion = nuevamiversion
        sqlX = "UPDATE VERSION SET VER = '" & nuevamiversion & "'"
        Sql(sqlX)
        Abriendo.Text = "Nueva versión " & nuevamiversion & " actualizada"
        Application.DoEvents()

    End Sub
    ''' <summary>
    ''' Adds the DOC1CFP, TIP1CFP and NUM1CFP columns to CFP and then drops FAC1CFP.
    ''' </summary>
    Public Sub Version_194_195()
        Dim nuevamiversion As String
        Dim nuevonumero As Integer
        Dim resp As Boolean
        Dim sqlX As String
        Dim errores As Boolean

        resp = True
        errores = False

        nuevonumero = Val(Mid(MiVersion, 3, 3)) + 1
        nuevamiversion = Mid(MiVersion, 1, 2) & Format(nuevonumero, "000")

        sqlX = "UPDATE VERSION SET VER = 'X" & MiVersion & "'"
        Sql(sqlX)

        Depura("Actualizando versión " & MiVersion & " a " & nuevamiversion & " " & Datos_Catalogo_Usuario, errores)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & nuevamiversion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then
            On Error Resume Next
        End If
        ' The three new columns have the same types as the document, type and number key columns
        ' of PDCAB: CHAR(3), CHAR(1) and INT.
        sqlX = "ALTER TABLE CFP ADD DOC1CFP CHAR(3)"
        sqlX = Arregla_Sql(sqlX)
        Sql(sqlX, "")
        sqlX = "ALTER TABLE CFP ADD TIP1CFP CHAR(1)"
        sqlX = Arregla_Sql(sqlX)
        Sql(sqlX, "")
        sqlX = "ALTER TABLE CFP ADD NUM1CFP INT"
        sqlX = Arregla_Sql(sqlX)
        Sql(sqlX, "")
        ' No statement copies FAC1CFP values into the new columns before this drop, so the
        ' column's data is removed with it.
        sqlX = "ALTER TABLE CFP DROP COLUMN FAC1CFP"
        sqlX = Arregla_Sql(sqlX)
        Sql(sqlX, "")

        MiVersion = nuevamiversion
        sqlX = "UPDATE VERSION SET VER = '" & nuevamiversion & "'"
        Sql(sqlX)
        Abriendo.Text = "Nueva versión " & nuevamiversion & " actualizada"
        Application.DoEvents()
    End Sub

End Class
