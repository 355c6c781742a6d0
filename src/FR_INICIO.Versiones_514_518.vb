' Schema upgrade steps for the FR_INICIO form, each moving the database from one version number to
' the next. Every step follows the same sequence. It derives the next version from
' Comun_Publico.MiVersion and stamps the VERSION table with an X-prefixed copy of the current
' version. It logs and shows progress on the Abriendo label, then runs its ALTER, INSERT or UPDATE
' statements through Datos.Sql. Finally it stores the new version both in MiVersion and in
' VERSION. Each step reads and rewrites the shared MiVersion, so the steps must be called in
' ascending order, 514 to 515 first and 517 to 518 last.
Imports System.Data.OleDb
Imports CrystalDecisions.CrystalReports.Engine
Imports System.ServiceProcess
Imports System.Management
Imports Microsoft.PointOfService
Imports AxEpelOcx

Partial Public Class FR_INICIO
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Adds a date column to DAC and two single-character columns to OPE. It recreates the two
    ''' image columns on OPE with a type that depends on the database engine, and rebuilds the
    ''' CAC-DAC view on SQL Server.
    ''' </summary>
    Public Sub Version_517_518()
        Dim MiVersionNew As String
        Dim Sql As String
        Dim Version As Integer

        ' Characters 3 to 5 of MiVersion are the step number and the first two are kept as a
        ' prefix. If characters 3 to 5 are 517, Val gives 517, plus one is 518, and Format pads it
        ' to three digits, so only those three characters change. Val returns 0 for non-numeric
        ' text, which would give 001, and 999 would become the four-digit 1000. The target version
        ' comes from MiVersion, not from the method name.
        Version = Val(Mid(Comun_Publico.MiVersion, 3, 3)) + 1
        MiVersionNew = Mid(Comun_Publico.MiVersion, 1, 2) & Format(Version, "000")
        ' The X-prefixed value stays in VERSION until the final UPDATE at the end of the method. A
        ' run that stops partway therefore leaves a value that matches neither the old nor the new
        ' version.
        Sql = "UPDATE VERSION SET VER = 'X" & Comun_Publico.MiVersion & "'"
        Call Datos.Sql(Sql, "", False, True)

        ' Logs the step along with Datos.Datos_Catalogo_Usuario. The statements below run on the
        ' UI thread, so DoEvents lets the label and wait cursor repaint before they block.
        Call Comun_Publico.Depura("Actualizando versión " & Comun_Publico.MiVersion & " a " & MiVersionNew & " " & Datos.Datos_Catalogo_Usuario, False)
        Abriendo.Text = "(" & Comun_Publico.Glo_Catalogo & ") Actualizando versión " & Comun_Publico.MiVersion & " a " & MiVersionNew & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        ' Errors from the statements below are skipped only when Iniciando7 is set, which lets the
        ' step continue past, for example, adding a column that already exists. Otherwise an error
        ' raised by Datos.Sql leaves the method before the version is advanced.
        If Comun_Publico.Iniciando7 Then
            On Error Resume Next
        End If

        ' The ALTER ... ADD statements go through Comun_Publico.Arregla_Sql before running. The
        ' DROP, view and INSERT statements in this method go to Datos.Sql as written.
        Sql = "ALTER TABLE DAC ADD REFECDAC DATE"
        Sql = Comun_Publico.Arregla_Sql(Sql)
        Call Datos.Sql(Sql, "", False, True)

        Sql = "ALTER TABLE OPE ADD ISNOPE CHAR(1)"
        Sql = Comun_Publico.Arregla_Sql(Sql)
        Call Datos.Sql(Sql, "", False, True)

        Sql = "ALTER TABLE OPE ADD ISNDNIOPE CHAR(1)"
        Sql = Comun_Publico.Arregla_Sql(Sql)
        Call Datos.Sql(Sql, "", False, True)

        ' On SQL Server, IMADNI1OPE is dropped and both image columns are added as IMAGE. On the
        ' other path, IMADNI2OPE is dropped and both are added as OLEOBJECT. Dropping a column
        ' before adding it again discards whatever it held.
        If Comun_Publico.SqlServer Then
            Sql = "ALTER TABLE OPE DROP COLUMN IMADNI1OPE"
            Call Datos.Sql(Sql, "", False, True)
            Sql = "ALTER TABLE OPE ADD IMADNI1OPE IMAGE"
            Sql = Comun_Publico.Arregla_Sql(Sql)
            Call Datos.Sql(Sql, "", False, True)

            Sql = "ALTER TABLE OPE ADD IMADNI2OPE IMAGE"
            Sql = Comun_Publico.Arregla_Sql(Sql)
            Call Datos.Sql(Sql, "", False, True)
        Else
            Sql = "ALTER TABLE OPE DROP COLUMN IMADNI2OPE"
            Call Datos.Sql(Sql, "", False, True)
            Sql = "ALTER TABLE OPE ADD IMADNI1OPE OLEOBJECT"
            Sql = Comun_Publico.Arregla_Sql(Sql)
            Call Datos.Sql(Sql, "", False, True)

            Sql = "ALTER TABLE OPE ADD IMADNI2OPE OLEOBJECT"
            Sql = Comun_Publico.Arregla_Sql(Sql)
            Call Datos.Sql(Sql, "", False, True)
        End If

        ' A view built with SELECT * keeps the column list it had when it was created. The CAC-DAC
        ' view is therefore dropped and recreated so it exposes the column just added to DAC. The
        ' SYSOBJECTS check with TYPE 'V' runs the drop only when the view exists, so the first run
        ' does not fail.
        If Comun_Publico.SqlServer Then
            Dim Tabla As String = "VI_CAC_DAC"
            Sql = "IF EXISTS (SELECT NAME FROM SYSOBJECTS WHERE NAME = '" & Tabla & "' AND TYPE = 'V') DROP VIEW " & Tabla & " "
            Call Datos.Sql(Sql, "", False, True)
            Sql = "CREATE VIEW " & Tabla & " AS SELECT * FROM CAC INNER JOIN DAC ON CAC.DOCCAC = DAC.DOCDAC AND CAC.TIPCAC = DAC.TIPDAC AND CAC.NUMCAC = DAC.CDCDAC "
            Call Datos.Sql(Sql, "", False, True)
        End If

        ' MiVersion is updated in memory before the database. The next step computed from it
        ' starts from the new value even if this final UPDATE fails under Resume Next.
        Comun_Publico.MiVersion = MiVersionNew
        Sql = "UPDATE VERSION SET VER = '" & MiVersionNew & "'"
        Call Datos.Sql(Sql, "", False, True)

        Abriendo.Text = "Nueva versión " & MiVersionNew & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Adds three columns to DAC, rebuilds the CAC-DAC view on SQL Server so it includes them, and
    ''' drops CONALMENV from ENV.
    ''' </summary>
    Public Sub Version_516_517()
        Dim MiVersionNew As String
        Dim Sql As String
        Dim Version As Integer

        Version = Val(Mid(Comun_Publico.MiVersion, 3, 3)) + 1
        MiVersionNew = Mid(Comun_Publico.MiVersion, 1, 2) & Format(Version, "000")
        Sql = "UPDATE VERSION SET VER = 'X" & Comun_Publico.MiVersion & "'"
        Call Datos.Sql(Sql, "", False, True)

        ' Same logging, progress text and wait cursor as the other steps, built from the version
        ' numbers computed just above.
        Call Comun_Publico.Depura("Actualizando versión " & Comun_Publico.MiVersion & " a " & MiVersionNew & " " & Datos.Datos_Catalogo_Usuario, False)
        Abriendo.Text = "(" & Comun_Publico.Glo_Catalogo & ") Actualizando versión " & Comun_Publico.MiVersion & " a " & MiVersionNew & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Comun_Publico.Iniciando7 Then
            On Error Resume Next
        End If

        Sql = "ALTER TABLE DAC ADD RESONDAC CHAR(1)"
        Sql = Comun_Publico.Arregla_Sql(Sql)
        Call Datos.Sql(Sql, "", False, True)

        Sql = "ALTER TABLE DAC ADD REHORDAC DECIMAL"
        Sql = Comun_Publico.Arregla_Sql(Sql)
        Call Datos.Sql(Sql, "", False, True)

        Sql = "ALTER TABLE DAC ADD REUSUDAC CHAR(10)"
        Sql = Comun_Publico.Arregla_Sql(Sql)
        Call Datos.Sql(Sql, "", False, True)

        ' Same drop-and-recreate of VI_CAC_DAC as in Version_517_518, needed here because DAC has
        ' just gained RESONDAC, REHORDAC and REUSUDAC.
        If Comun_Publico.SqlServer Then
            Dim Tabla As String = "VI_CAC_DAC"
            Sql = "IF EXISTS (SELECT NAME FROM SYSOBJECTS WHERE NAME = '" & Tabla & "' AND TYPE = 'V') DROP VIEW " & Tabla & " "
            Call Datos.Sql(Sql, "", False, True)
            Sql = "CREATE VIEW " & Tabla & " AS SELECT * FROM CAC INNER JOIN DAC ON CAC.DOCCAC = DAC.DOCDAC AND CAC.TIPCAC = DAC.TIPDAC AND CAC.NUMCAC = DAC.CDCDAC "
            Call Datos.Sql(Sql, "", False, True)
        End If

        ' Removes the CONALMENV column that Version_515_516 adds and fills. Unlike the other DROP
        ' statements in this file, this one also passes through Arregla_Sql.
        Sql = "ALTER TABLE ENV DROP COLUMN CONALMENV"
        Sql = Comun_Publico.Arregla_Sql(Sql)
        Call Datos.Sql(Sql, "", False, True)

        ' Commits the step: the in-memory version and the VERSION row both move to the new number,
        ' replacing the X-prefixed value written at the start.
        Comun_Publico.MiVersion = MiVersionNew
        Sql = "UPDATE VERSION SET VER = '" & MiVersionNew & "'"
        Call Datos.Sql(Sql, "", False, True)

        Abriendo.Text = "Nueva versión " & MiVersionNew & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Adds the single-character CONALMENV column to ENV and sets it on every existing row.
    ''' </summary>
    Public Sub Version_515_516()
        Dim MiVersionNew As String
        Dim Sql As String
        Dim Version As Integer

        Version = Val(Mid(Comun_Publico.MiVersion, 3, 3)) + 1
        MiVersionNew = Mid(Comun_Publico.MiVersion, 1, 2) & Format(Version, "000")
        Sql = "UPDATE VERSION SET VER = 'X" & Comun_Publico.MiVersion & "'"
        Call Datos.Sql(Sql, "", False, True)

        Call Comun_Publico.Depura("Actualizando versión " & Comun_Publico.MiVersion & " a " & MiVersionNew & " " & Datos.Datos_Catalogo_Usuario, False)
        Abriendo.Text = "(" & Comun_Publico.Glo_Catalogo & ") Actualizando versión " & Comun_Publico.MiVersion & " a " & MiVersionNew & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Comun_Publico.Iniciando7 Then
            On Error Resume Next
        End If

        Sql = "ALTER TABLE ENV ADD CONALMENV CHAR(1)"
        Sql = Comun_Publico.Arregla_Sql(Sql)
        Call Datos.Sql(Sql, "", False, True)

        ' With no WHERE clause, every ENV row gets N, so rows that existed before the column was
        ' added hold N rather than the value the new column starts with.
        Sql = "UPDATE ENV SET CONALMENV = 'N'"
        Sql = Comun_Publico.Arregla_Sql(Sql)
        Call Datos.Sql(Sql, "", False, True)

        Comun_Publico.MiVersion = MiVersionNew
        Sql = "UPDATE VERSION SET VER = '" & MiVersionNew & "'"
        Call Datos.Sql(Sql, "", False, True)

        Abriendo.Text = "Nueva versión " & MiVersionNew & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Seeds the CAT table with code and description pairs and recreates FESTOPE on OPE as an
    ''' integer column.
    ''' </summary>
    Public Sub Version_514_515()
        Dim MiVersionNew As String
        Dim Sql As String
        Dim Version As Integer

        Version = Val(Mid(Comun_Publico.MiVersion, 3, 3)) + 1
        MiVersionNew = Mid(Comun_Publico.MiVersion, 1, 2) & Format(Version, "000")
        Sql = "UPDATE VERSION SET VER = 'X" & Comun_Publico.MiVersion & "'"
        Call Datos.Sql(Sql, "", False, True)

        Call Comun_Publico.Depura("Actualizando versión " & Comun_Publico.MiVersion & " a " & MiVersionNew & " " & Datos.Datos_Catalogo_Usuario, False)
        Abriendo.Text = "(" & Comun_Publico.Glo_Catalogo & ") Actualizando versión " & Comun_Publico.MiVersion & " a " & MiVersionNew & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Comun_Publico.Iniciando7 Then
            On Error Resume Next
        End If

        ' Codes are text literals running consecutively from 18 to 93, 76 rows in all, each
        ' inserted by its own statement. When Iniciando7 enables Resume Next, a failure on one row
        ' does not stop the others; without it, the first failing insert ends the step and the
        ' version stays unchanged.
        Sql = "INSERT INTO CAT (CODCAT, DESCAT) VALUES ('18', 'ADMINISTRACIÓN')"
        Call Datos.Sql(Sql, "", False, True)
        Sql = "INSERT INTO CAT (CODCAT, DESCAT) VALUES ('19', 'ADMINISTRACIÓN DE SISTEMA')"
        Call Datos.Sql(Sql, "", False, True)
        Sql = "INSERT INTO CAT (CODCAT, DESCAT) VALUES ('20', 'AGRICULTURA')"
        Call Datos.Sql(Sql, "", False, True)
        Sql = "INSERT INTO CAT (CODCAT, DESCAT) VALUES ('21', 'AGRÓNOMOS')"
        Call Datos.Sql(Sql, "", False, True)
        Sql = "INSERT INTO CAT (CODCAT, DESCAT) VALUES ('22', 'ALMACENAJE Y MANIPULACIÓN DE MATERIALES')"
        Call Datos.Sql(Sql, "", False, True)
        Sql = "INSERT INTO CAT (CODCAT, DESCAT) VALUES ('23', 'ANALISTA')"
        Call Datos.Sql(Sql, "", False, True)
        Sql = "INSERT INTO CAT (CODCAT, DESCAT) VALUES ('24', 'APAREJADOR-ARQUITECTO TÉCNICO')"
        Call Datos.Sql(Sql, "", False, True)
        Sql = "INSERT INTO CAT (CODCAT, DESCAT) VALUES ('25', 'AREA DIRECTIVA')"
        Call Datos.Sql(Sql, "", False, True)
        Sql = "INSERT INTO CAT (CODCAT, DESCAT) VALUES ('26', 'ARQUITECTO SUPERIOR')"
        Call Datos.Sql(Sql, "", False, True)
        Sql = "INSERT INTO CAT (CODCAT, DESCAT) VALUES ('27', 'ARTE')"
        Call Datos.Sql(Sql, "", False, True)
        Sql = "INSERT INTO CAT (CODCAT, DESCAT) VALUES ('28', 'ARTES GRÁFICAS')"
        Call Datos.Sql(Sql, "", False, True)
        Sql = "INSERT INTO CAT (CODCAT, DESCAT) VALUES ('29', 'AUXILIARES SANITARIOS')"
        Call Datos.Sql(Sql, "", False, True)
        Sql = "INSERT INTO CAT (CODCAT, DESCAT) VALUES ('30', 'BANCA')"
        Call Datos.Sql(Sql, "", False, True)
        Sql = "INSERT INTO CAT (CODCAT, DESCAT) VALUES ('31', 'CAMAREROS')"
        Call Datos.Sql(Sql, "", False, True)
        Sql = "INSERT INTO CAT (CODCAT, DESCAT) VALUES ('32', 'CAZA Y PESCA')"
        Call Datos.Sql(Sql, "", False, True)
        Sql = "INSERT INTO CAT (CODCAT, DESCAT) VALUES ('33', 'CIENCIAS')"
        Call Datos.Sql(Sql, "", False, True)
        Sql = "INSERT INTO CAT (CODCAT, DESCAT) VALUES ('34', 'COCINA Y PREPARACIÓN DE ALIMENTOS')"
        Call Datos.Sql(Sql, "", False, True)
        Sql = "INSERT INTO CAT (CODCAT, DESCAT) VALUES ('35', 'COMERCIAL / VENTAS')"
        Call Datos.Sql(Sql, "", False, True)
        Sql = "INSERT INTO CAT (CODCAT, DESCAT) VALUES ('36', 'COMPRAS')"
        Call Datos.Sql(Sql, "", False, True)
        Sql = "INSERT INTO CAT (CODCAT, DESCAT) VALUES ('37', 'CONSTRUCCIÓN - ACABADOS')"
        Call Datos.Sql(Sql, "", False, True)
        Sql = "INSERT INTO CAT (CODCAT, DESCAT) VALUES ('38', 'CONSTRUCCIÓN - OBRA')"
        Call Datos.Sql(Sql, "", False, True)
        Sql = "INSERT INTO CAT (CODCAT, DESCAT) VALUES ('39', 'CONSULTORÍA / ASESORÍA')"
        Call Datos.Sql(Sql, "", False, True)
        Sql = "INSERT INTO CAT (CODCAT, DESCAT) VALUES ('40', 'CONTABILIDAD')"
        Call Datos.Sql(Sql, "", False, True)
        Sql = "INSERT INTO CAT (CODCAT, DESCAT) VALUES ('41', 'CONTROL DE CALIDAD')"
        Call Datos.Sql(Sql, "", False, True)
        Sql = "INSERT INTO CAT (CODCAT, DESCAT) VALUES ('42', 'CUIDADO DE PERSONAS / CANGUROS')"
        Call Datos.Sql(Sql, "", False, True)
        Sql = "INSERT INTO CAT (CODCAT, DESCAT) VALUES ('43', 'CULTURA')"
        Call Datos.Sql(Sql, "", False, True)
        Sql = "INSERT INTO CAT (CODCAT, DESCAT) VALUES ('44', 'DELINEANTE')"
        Call Datos.Sql(Sql, "", False, True)
        Sql = "INSERT INTO CAT (CODCAT, DESCAT) VALUES ('45', 'DEPENDIENTES')"
        Call Datos.Sql(Sql, "", False, True)
        Sql = "INSERT INTO CAT (CODCAT, DESCAT) VALUES ('46', 'DEPORTES')"
        Call Datos.Sql(Sql, "", False, True)
        Sql = "INSERT INTO CAT (CODCAT, DESCAT) VALUES ('47', 'DERECHO / ASESORÍA LEGAL')"
        Call Datos.Sql(Sql, "", False, True)
        Sql = "INSERT INTO CAT (CODCAT, DESCAT) VALUES ('48', 'DESARROLLO DE CIRCUITOS')"
        Call Datos.Sql(Sql, "", False, True)
        Sql = "INSERT INTO CAT (CODCAT, DESCAT) VALUES ('49', 'DESARROLLO DE SOFTWARE')"
        Call Datos.Sql(Sql, "", False, True)
        Sql = "INSERT INTO CAT (CODCAT, DESCAT) VALUES ('50', 'DIRECTORES / JEFES /ENCARGADOS')"
        Call Datos.Sql(Sql, "", False, True)
        Sql = "INSERT INTO CAT (CODCAT, DESCAT) VALUES ('51', 'DISEÑO DE INTERIORES')"
        Call Datos.Sql(Sql, "", False, True)
        Sql = "INSERT INTO CAT (CODCAT, DESCAT) VALUES ('52', 'DISEÑO DE MODA')"
        Call Datos.Sql(Sql, "", False, True)
        Sql = "INSERT INTO CAT (CODCAT, DESCAT) VALUES ('53', 'DISEÑO GRÁFICO')"
        Call Datos.Sql(Sql, "", False, True)
        Sql = "INSERT INTO CAT (CODCAT, DESCAT) VALUES ('54', 'ENFERMERÍA')"
        Call Datos.Sql(Sql, "", False, True)
        Sql = "INSERT INTO CAT (CODCAT, DESCAT) VALUES ('55', 'ESTÉTICA')"
        Call Datos.Sql(Sql, "", False, True)
        Sql = "INSERT INTO CAT (CODCAT, DESCAT) VALUES ('56', 'FARMACIA')"
        Call Datos.Sql(Sql, "", False, True)
        Sql = "INSERT INTO CAT (CODCAT, DESCAT) VALUES ('57', 'FINANZAS')"
        Call Datos.Sql(Sql, "", False, True)
        Sql = "INSERT INTO CAT (CODCAT, DESCAT) VALUES ('58', 'FÍSICA')"
        Call Datos.Sql(Sql, "", False, True)
        Sql = "INSERT INTO CAT (CODCAT, DESCAT) VALUES ('59', 'FORMACIÓN DE PREESCOLAR, PRIMARIA Y SECUNDARIA')"
        Call Datos.Sql(Sql, "", False, True)
        Sql = "INSERT INTO CAT (CODCAT, DESCAT) VALUES ('60', 'FORMACIÓN SUPERIOR')"
        Call Datos.Sql(Sql, "", False, True)
        Sql = "INSERT INTO CAT (CODCAT, DESCAT) VALUES ('61', 'GANADERIA')"
        Call Datos.Sql(Sql, "", False, True)
        Sql = "INSERT INTO CAT (CODCAT, DESCAT) VALUES ('62', 'HOSTELERIA')"
        Call Datos.Sql(Sql, "", False, True)
        Sql = "INSERT INTO CAT (CODCAT, DESCAT) VALUES ('63', 'IMAGEN Y SONIDO')"
        Call Datos.Sql(Sql, "", False, True)
        Sql = "INSERT INTO CAT (CODCAT, DESCAT) VALUES ('64', 'INFORMÁTICA EN GENERAL')"
        Call Datos.Sql(Sql, "", False, True)
        Sql = "INSERT INTO CAT (CODCAT, DESCAT) VALUES ('65', 'INGENIERÍA INDUSTRIAL')"
        Call Datos.Sql(Sql, "", False, True)
        Sql = "INSERT INTO CAT (CODCAT, DESCAT) VALUES ('66', 'INGENIERÍA METALÚRGICA Y DE MATERIALES')"
        Call Datos.Sql(Sql, "", False, True)
        Sql = "INSERT INTO CAT (CODCAT, DESCAT) VALUES ('67', 'INGENIEROS OTROS')"
        Call Datos.Sql(Sql, "", False, True)
        Sql = "INSERT INTO CAT (CODCAT, DESCAT) VALUES ('68', 'INSTALACIONES / ELECTRICIDAD')"
        Call Datos.Sql(Sql, "", False, True)
        Sql = "INSERT INTO CAT (CODCAT, DESCAT) VALUES ('69', 'LIMPIEZA')"
        Call Datos.Sql(Sql, "", False, True)
        Sql = "INSERT INTO CAT (CODCAT, DESCAT) VALUES ('70', 'LOGÍSTICA Y DISTRIBUCIÓN')"
        Call Datos.Sql(Sql, "", False, True)
        Sql = "INSERT INTO CAT (CODCAT, DESCAT) VALUES ('71', 'MANTENIMIENTO DE INSTALACIONES')"
        Call Datos.Sql(Sql, "", False, True)
        Sql = "INSERT INTO CAT (CODCAT, DESCAT) VALUES ('72', 'MARKETING')"
        Call Datos.Sql(Sql, "", False, True)
        Sql = "INSERT INTO CAT (CODCAT, DESCAT) VALUES ('73', 'MANTENIMIENTO DE MAQUINARIA')"
        Call Datos.Sql(Sql, "", False, True)
        Sql = "INSERT INTO CAT (CODCAT, DESCAT) VALUES ('74', 'MECÁNICOS / PLANCHISTAS / OTROS')"
        Call Datos.Sql(Sql, "", False, True)
        Sql = "INSERT INTO CAT (CODCAT, DESCAT) VALUES ('75', 'MEDICINA - PROFESIONALES DE LA SALUD')"
        Call Datos.Sql(Sql, "", False, True)
        Sql = "INSERT INTO CAT (CODCAT, DESCAT) VALUES ('76', 'MENSAJERÍA')"
        Call Datos.Sql(Sql, "", False, True)
        Sql = "INSERT INTO CAT (CODCAT, DESCAT) VALUES ('77', 'MONTADORES Y FABRICANTES')"
        Call Datos.Sql(Sql, "", False, True)
        Sql = "INSERT INTO CAT (CODCAT, DESCAT) VALUES ('78', 'MUNDO DEL ESPECTÁCULO')"
        Call Datos.Sql(Sql, "", False, True)
        Sql = "INSERT INTO CAT (CODCAT, DESCAT) VALUES ('79', 'PELUQUERIA')"
        Call Datos.Sql(Sql, "", False, True)
        Sql = "INSERT INTO CAT (CODCAT, DESCAT) VALUES ('80', 'PUBLICIDAD')"
        Call Datos.Sql(Sql, "", False, True)
        Sql = "INSERT INTO CAT (CODCAT, DESCAT) VALUES ('81', 'RECURSOS HUMANOS')"
        Call Datos.Sql(Sql, "", False, True)
        Sql = "INSERT INTO CAT (CODCAT, DESCAT) VALUES ('82', 'RELACIONES PÚBLICAS')"
        Call Datos.Sql(Sql, "", False, True)
        Sql = "INSERT INTO CAT (CODCAT, DESCAT) VALUES ('83', 'SECRETARIADO')"
        Call Datos.Sql(Sql, "", False, True)
        Sql = "INSERT INTO CAT (CODCAT, DESCAT) VALUES ('84', 'SEGURIDAD / VIGILANCIA')"
        Call Datos.Sql(Sql, "", False, True)
        Sql = "INSERT INTO CAT (CODCAT, DESCAT) VALUES ('85', 'SEGUROS')"
        Call Datos.Sql(Sql, "", False, True)
        Sql = "INSERT INTO CAT (CODCAT, DESCAT) VALUES ('86', 'TELECOMUNICACIONES')"
        Call Datos.Sql(Sql, "", False, True)
        Sql = "INSERT INTO CAT (CODCAT, DESCAT) VALUES ('87', 'TELEMARKETING / TELEOPERADOR')"
        Call Datos.Sql(Sql, "", False, True)
        Sql = "INSERT INTO CAT (CODCAT, DESCAT) VALUES ('88', 'TURISMO')"
        Call Datos.Sql(Sql, "", False, True)
        Sql = "INSERT INTO CAT (CODCAT, DESCAT) VALUES ('89', 'VETERINARIA')"
        Call Datos.Sql(Sql, "", False, True)
        Sql = "INSERT INTO CAT (CODCAT, DESCAT) VALUES ('90', 'FONTANERIA')"
        Call Datos.Sql(Sql, "", False, True)
        Sql = "INSERT INTO CAT (CODCAT, DESCAT) VALUES ('91', 'ALBAÑILERIA')"
        Call Datos.Sql(Sql, "", False, True)
        Sql = "INSERT INTO CAT (CODCAT, DESCAT) VALUES ('92', 'PINTURA')"
        Call Datos.Sql(Sql, "", False, True)
        Sql = "INSERT INTO CAT (CODCAT, DESCAT) VALUES ('93', 'ELECTRICIDAD')"
        Call Datos.Sql(Sql, "", False, True)

        ' FESTOPE is dropped and added again as INT, which changes its type and clears any values
        ' it held. Under Resume Next, a failed drop, such as when the column does not exist, still
        ' lets the add run.
        Sql = "ALTER TABLE OPE DROP COLUMN FESTOPE"
        Call Datos.Sql(Sql, "", False, True)
        Sql = "ALTER TABLE OPE ADD FESTOPE INT"
        Sql = Comun_Publico.Arregla_Sql(Sql)
        Call Datos.Sql(Sql, "", False, True)

        ' Only here does VERSION leave its X-prefixed value. A step that ends early without Resume
        ' Next never reaches this point, so MiVersion and VERSION both keep the old number.
        Comun_Publico.MiVersion = MiVersionNew
        Sql = "UPDATE VERSION SET VER = '" & MiVersionNew & "'"
        Call Datos.Sql(Sql, "", False, True)

        Abriendo.Text = "Nueva versión " & MiVersionNew & " actualizada"
        Application.DoEvents()
    End Sub

End Class
