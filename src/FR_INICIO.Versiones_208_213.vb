' Upgrades the database schema one version step at a time, with one method per step from 208→209
' up to 212→213. Each method follows the same order. It reads the global MiVersion and computes
' the next version string. It writes an X-prefixed marker into the VERSION table and shows
' progress on the Abriendo label. It then runs a series of statements through Datos.Sql, passing
' DDL through Arregla_Sql first. Finally it stores the new version both in MiVersion and in
' VERSION. Besides MiVersion, the methods share the globals Glo_Catalogo, Iniciando7 and
' SqlServer, and because each step reads MiVersion as its starting point, the steps must run in
' ascending order.
Partial Public Class FR_INICIO
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Step 212→213. After a warning, it inserts four PAR rows under user XTODOS. It then widens
    ''' name and address columns of CLI, DIE, MAE, DAS, PRO and DIP to CHAR(50), one statement per
    ''' column.
    ''' </summary>
    Sub Version_212_213()
        ' MsgBox is modal, so in this step nothing is written to the database until the user
        ' dismisses the warning, not even the version marker.
        MsgBox("*** AVISO *** Esta actualización conlleva la ampliación de muchos campos de la base de datos" + vbCr +
        "Espere a que termine y no la interrumpa en ningún caso. Puede tardar bastante tiempo")
        Dim MiVersionNueva As String
        Dim VersionNumero As Integer
        Dim Sql As String
        Dim error_al_ejecutar As Boolean
        Dim no_mostrar_error_respuesta As Boolean
        ' Characters 3 to 5 of MiVersion are read as the numeric part and incremented. For
        ' example, "12212" gives Val("212") = 212, plus 1, so 213. If those characters are not
        ' numeric, Val returns 0 and the result is 1.
        VersionNumero = Val(Mid(MiVersion, 3, 3)) + 1
        ' The first two characters are kept as they are, and Format pads the number to three
        ' digits. For example, 7 becomes "007", so "12006" turns into "12007". At 999, the number
        ' becomes "1000" and the string grows to six characters.
        MiVersionNueva = Mid(MiVersion, 1, 2) + Format(VersionNumero, "000")

        ' This marker is written before any schema change and is replaced only by the final
        ' UPDATE. While the step runs, and after an interrupted run, VERSION holds "X" followed by
        ' the old version.
        Sql = "UPDATE VERSION SET VER = 'X" + MiVersion + "'"
        ' Both flags are set back to the same values before every Datos.Sql call, so each
        ' statement starts from the same state. The method never reads the error flag afterwards,
        ' and execution moves on to the next statement either way.
        error_al_ejecutar = False : no_mostrar_error_respuesta = True
        Datos.Sql(Sql, "", error_al_ejecutar, no_mostrar_error_respuesta)

        ' Logs the transition together with the catalog and user text returned by
        ' Datos.Datos_Catalogo_Usuario, before any change is applied.
        Depura("Actualizando versión " + MiVersion + " a " + MiVersionNueva + " " + Datos.Datos_Catalogo_Usuario(), False)

        ' Shows the catalog name and both versions, so the user can see which database is being
        ' upgraded.
        Abriendo.Text = "(" + Glo_Catalogo + ") Actualizando versión " + MiVersion + " a " + MiVersionNueva + ". Espere..."

        ' The wait cursor plus DoEvents lets the form repaint the label and cursor before the long
        ' blocking statements begin.
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        ' Only when Iniciando7 is true does On Error Resume Next take effect. From here to the end
        ' of the method, a runtime error then skips to the next statement instead of leaving the
        ' sub.
        If Iniciando7 Then On Error Resume Next ' Para el iniciando


        ' These inserts are sent as written, without Arregla_Sql, which this file applies only to
        ' DDL. Codes and values are fixed literals. Whether an insert succeeds or not, for example
        ' when the code already exists, the method simply goes on.
        Sql = "INSERT INTO PAR (CODPAR,USUPAR,VALPAR,NOMPAR) VALUES ('CIVAEXP1','XTODOS','4724000001','Cuenta IVA Exportación')"
        error_al_ejecutar = False : no_mostrar_error_respuesta = True
        Datos.Sql(Sql, "", error_al_ejecutar, no_mostrar_error_respuesta)
        Sql = "INSERT INTO PAR (CODPAR,USUPAR,VALPAR,NOMPAR) VALUES ('CIVAEXP2','XTODOS','4774000001','Cuenta IVA Export. Compensación')"
        error_al_ejecutar = False : no_mostrar_error_respuesta = True
        Datos.Sql(Sql, "", error_al_ejecutar, no_mostrar_error_respuesta)
        Sql = "INSERT INTO PAR (CODPAR,USUPAR,VALPAR,NOMPAR) VALUES ('CIVAIMP1','XTODOS','4774000001','Cuenta IVA Importación')"
        error_al_ejecutar = False : no_mostrar_error_respuesta = True
        Datos.Sql(Sql, "", error_al_ejecutar, no_mostrar_error_respuesta)
        Sql = "INSERT INTO PAR (CODPAR,USUPAR,VALPAR,NOMPAR) VALUES ('CIVAIMP2','XTODOS','4724000001','Cuenta IVA Import. Compensación')"
        error_al_ejecutar = False : no_mostrar_error_respuesta = True
        Datos.Sql(Sql, "", error_al_ejecutar, no_mostrar_error_respuesta)

        ' ALTER COLUMN statements go through Arregla_Sql before execution, as does every ALTER,
        ' DROP INDEX and CREATE INDEX in this file. Each column is altered in its own call, so one
        ' failure does not stop the others.
        Sql = "ALTER TABLE CLI ALTER COLUMN RZSCLI CHAR(50)"
        Sql = Arregla_Sql(Sql)
        error_al_ejecutar = False : no_mostrar_error_respuesta = True
        Datos.Sql(Sql, "", error_al_ejecutar, no_mostrar_error_respuesta)
        Sql = "ALTER TABLE CLI ALTER COLUMN NOMCLI CHAR(50)"
        Sql = Arregla_Sql(Sql)
        error_al_ejecutar = False : no_mostrar_error_respuesta = True
        Datos.Sql(Sql, "", error_al_ejecutar, no_mostrar_error_respuesta)
        Sql = "ALTER TABLE CLI ALTER COLUMN DIRCLI CHAR(50)"
        Sql = Arregla_Sql(Sql)
        error_al_ejecutar = False : no_mostrar_error_respuesta = True
        Datos.Sql(Sql, "", error_al_ejecutar, no_mostrar_error_respuesta)
        Sql = "ALTER TABLE DIE ALTER COLUMN DIEDIE CHAR(50)"
        Sql = Arregla_Sql(Sql)
        error_al_ejecutar = False : no_mostrar_error_respuesta = True
        Datos.Sql(Sql, "", error_al_ejecutar, no_mostrar_error_respuesta)
        Sql = "ALTER TABLE DIE ALTER COLUMN DESDIE CHAR(50)"
        Sql = Arregla_Sql(Sql)
        error_al_ejecutar = False : no_mostrar_error_respuesta = True
        Datos.Sql(Sql, "", error_al_ejecutar, no_mostrar_error_respuesta)
        Sql = "ALTER TABLE MAE ALTER COLUMN NOMMAE CHAR(50)"
        Sql = Arregla_Sql(Sql)
        error_al_ejecutar = False : no_mostrar_error_respuesta = True
        Datos.Sql(Sql, "", error_al_ejecutar, no_mostrar_error_respuesta)
        Sql = "ALTER TABLE DAS ALTER COLUMN NOMDAS CHAR(50)"
        Sql = Arregla_Sql(Sql)
        error_al_ejecutar = False : no_mostrar_error_respuesta = True
        Datos.Sql(Sql, "", error_al_ejecutar, no_mostrar_error_respuesta)
        Sql = "ALTER TABLE PRO ALTER COLUMN RZSPRO CHAR(50)"
        Sql = Arregla_Sql(Sql)
        error_al_ejecutar = False : no_mostrar_error_respuesta = True
        Datos.Sql(Sql, "", error_al_ejecutar, no_mostrar_error_respuesta)
        Sql = "ALTER TABLE PRO ALTER COLUMN NOMPRO CHAR(50)"
        Sql = Arregla_Sql(Sql)
        error_al_ejecutar = False : no_mostrar_error_respuesta = True
        Datos.Sql(Sql, "", error_al_ejecutar, no_mostrar_error_respuesta)
        Sql = "ALTER TABLE PRO ALTER COLUMN DIRPRO CHAR(50)"
        Sql = Arregla_Sql(Sql)
        error_al_ejecutar = False : no_mostrar_error_respuesta = True
        Datos.Sql(Sql, "", error_al_ejecutar, no_mostrar_error_respuesta)
        Sql = "ALTER TABLE DIP ALTER COLUMN DIEDIP CHAR(50)"
        Sql = Arregla_Sql(Sql)
        error_al_ejecutar = False : no_mostrar_error_respuesta = True
        Datos.Sql(Sql, "", error_al_ejecutar, no_mostrar_error_respuesta)
        Sql = "ALTER TABLE DIP ALTER COLUMN DESDIP CHAR(50)"
        Sql = Arregla_Sql(Sql)
        error_al_ejecutar = False : no_mostrar_error_respuesta = True
        Datos.Sql(Sql, "", error_al_ejecutar, no_mostrar_error_respuesta)


        ' The global is advanced before the final UPDATE, so any code that reads MiVersion after
        ' this step starts from the new value.
        MiVersion = MiVersionNueva
        ' Replaces the X-prefixed marker with the plain new version, which ends the step in the
        ' database.
        Sql = "UPDATE VERSION SET VER = '" + MiVersionNueva + "'"
        error_al_ejecutar = False : no_mostrar_error_respuesta = True
        Datos.Sql(Sql, "", error_al_ejecutar, no_mostrar_error_respuesta)
        ' Reports completion and lets the label repaint before control returns.
        Abriendo.Text = "Nueva versión " + MiVersionNueva + " actualizada"
        Application.DoEvents()
    End Sub
    ''' <summary>
    ''' Step 211→212. It adds two DECIMAL columns, HUMDMO and TEMDMO, to DMO. It uses the same
    ''' marker, progress and finalisation sequence as the other steps, but shows no warning dialog.
    ''' </summary>
    Sub Version_211_212()
        Dim MiVersionNueva As String
        Dim Sql As String
        Dim VersionNumero As Integer
        Dim error_al_ejecutar As Boolean
        Dim no_mostrar_error_respuesta As Boolean
        ' Same derivation as the other steps. For example, "12211" becomes "12212".
        VersionNumero = Val(Mid(MiVersion, 3, 3)) + 1
        MiVersionNueva = Mid(MiVersion, 1, 2) + Format(VersionNumero, "000")

        ' Marks VERSION with the X-prefixed old version until the final UPDATE below.
        Sql = "UPDATE VERSION SET VER = 'X" + MiVersion + "'"
        error_al_ejecutar = False : no_mostrar_error_respuesta = True
        Datos.Sql(Sql, "", error_al_ejecutar, no_mostrar_error_respuesta)

        Depura("Actualizando versión " + MiVersion + " a " + MiVersionNueva + " " + Datos.Datos_Catalogo_Usuario(), False)

        Abriendo.Text = "(" + Glo_Catalogo + ") Actualizando versión " + MiVersion + " a " + MiVersionNueva + ". Espere..."

        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        ' With Iniciando7 set, runtime errors in the rest of the method continue at the next
        ' statement.
        If Iniciando7 Then On Error Resume Next ' Para el iniciando

        ' DECIMAL has no precision or scale here, so the engine's default applies unless
        ' Arregla_Sql changes the text. ADD fails if the column already exists; the step still
        ' continues to the next statement.
        Sql = "ALTER TABLE DMO ADD HUMDMO DECIMAL"
        Sql = Arregla_Sql(Sql)
        error_al_ejecutar = False : no_mostrar_error_respuesta = True
        Datos.Sql(Sql, "", error_al_ejecutar, no_mostrar_error_respuesta)

        Sql = "ALTER TABLE DMO ADD TEMDMO DECIMAL"
        Sql = Arregla_Sql(Sql)
        error_al_ejecutar = False : no_mostrar_error_respuesta = True
        Datos.Sql(Sql, "", error_al_ejecutar, no_mostrar_error_respuesta)


        ' Advances the global first, then clears the marker in VERSION with the new value.
        MiVersion = MiVersionNueva
        Sql = "UPDATE VERSION SET VER = '" + MiVersionNueva + "'"
        error_al_ejecutar = False : no_mostrar_error_respuesta = True
        Datos.Sql(Sql, "", error_al_ejecutar, no_mostrar_error_respuesta)
        Abriendo.Text = "Nueva versión " + MiVersionNueva + " actualizada"
        Application.DoEvents()
    End Sub
    ''' <summary>
    ''' Step 210→211. It resizes the phone-type columns TE1, TEL and TEX across CLI, DIE, DIP,
    ''' PDDIE, PDCLI, PRO, AFC and AFP to one common width. It also adds CPEAGE CHAR(8) to AGE.
    ''' </summary>
    Sub Version_210_211()
        Dim MiVersionNueva As String
        Dim CamposTelefonos As String
        Dim Sql As String
        Dim VersionNumero As Integer
        Dim error_al_ejecutar As Boolean
        Dim no_mostrar_error_respuesta As Boolean
        ' For example, "12210" becomes "12211".
        VersionNumero = Val(Mid(MiVersion, 3, 3)) + 1
        MiVersionNueva = Mid(MiVersion, 1, 2) + Format(VersionNumero, "000")

        ' The marker is written before the warning below, so VERSION already holds the X-prefixed
        ' value while the dialog waits.
        Sql = "UPDATE VERSION SET VER = 'X" + MiVersion + "'"
        error_al_ejecutar = False : no_mostrar_error_respuesta = True
        Datos.Sql(Sql, "", error_al_ejecutar, no_mostrar_error_respuesta)

        Depura("Actualizando versión " + MiVersion + " a " + MiVersionNueva + " " + Datos.Datos_Catalogo_Usuario(), False)

        Abriendo.Text = "(" + Glo_Catalogo + ") Actualizando versión " + MiVersion + " a " + MiVersionNueva + ". Espere..."

        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next ' Para el iniciando

        ' This warning comes after the marker and progress label, unlike steps 212→213, 209→210
        ' and 208→209, which show it before computing the version.
        MsgBox("*** AVISO *** Esta actualización conlleva la ampliación de muchos campos de la base de datos" + vbCr +
       "Espere a que termine y no la interrumpa en ningún caso. Puede tardar bastante tiempo")
        ' The width is kept as text because it is joined straight into the DDL strings below.
        CamposTelefonos = "15"
        ' The width is 25 when Empresa("FLORES") is true or when the catalog name contains FLORES
        ' in any letter case, because UCase is applied before InStr. Otherwise it stays 15. For
        ' example, a catalog "Flores_2" gives CHAR(25), and "Central" gives CHAR(15).
        If Empresa("FLORES") Or InStr(UCase(Glo_Catalogo), "FLORES") > 0 Then CamposTelefonos = "25"

        ' With width "15" this builds "ALTER TABLE CLI ALTER COLUMN TE1CLI CHAR(15)". Every column
        ' below uses the same CamposTelefonos value, so all these fields end up the same width.
        Sql = "ALTER TABLE CLI ALTER COLUMN TE1CLI CHAR(" + CamposTelefonos + ")"
        Sql = Arregla_Sql(Sql)
        error_al_ejecutar = False : no_mostrar_error_respuesta = True
        Datos.Sql(Sql, "", error_al_ejecutar, no_mostrar_error_respuesta)

        Sql = "ALTER TABLE DIE ALTER COLUMN TE1DIE CHAR(" + CamposTelefonos + ")"
        Sql = Arregla_Sql(Sql)
        error_al_ejecutar = False : no_mostrar_error_respuesta = True
        Datos.Sql(Sql, "", error_al_ejecutar, no_mostrar_error_respuesta)

        Sql = "ALTER TABLE DIP ALTER COLUMN TE1DIP CHAR(" + CamposTelefonos + ")"
        Sql = Arregla_Sql(Sql)
        error_al_ejecutar = False : no_mostrar_error_respuesta = True
        Datos.Sql(Sql, "", error_al_ejecutar, no_mostrar_error_respuesta)

        Sql = "ALTER TABLE PDDIE ALTER COLUMN TE1PDDIE CHAR(" + CamposTelefonos + ")"
        Sql = Arregla_Sql(Sql)
        error_al_ejecutar = False : no_mostrar_error_respuesta = True
        Datos.Sql(Sql, "", error_al_ejecutar, no_mostrar_error_respuesta)

        Sql = "ALTER TABLE PDCLI ALTER COLUMN TE1PDCLI CHAR(" + CamposTelefonos + ")"
        Sql = Arregla_Sql(Sql)
        error_al_ejecutar = False : no_mostrar_error_respuesta = True
        Datos.Sql(Sql, "", error_al_ejecutar, no_mostrar_error_respuesta)

        Sql = "ALTER TABLE PRO ALTER COLUMN TE1PRO CHAR(" + CamposTelefonos + ")"
        Sql = Arregla_Sql(Sql)
        error_al_ejecutar = False : no_mostrar_error_respuesta = True
        Datos.Sql(Sql, "", error_al_ejecutar, no_mostrar_error_respuesta)

        Sql = "ALTER TABLE CLI ALTER COLUMN TELCLI CHAR(" + CamposTelefonos + ")"
        Sql = Arregla_Sql(Sql)
        error_al_ejecutar = False : no_mostrar_error_respuesta = True
        Datos.Sql(Sql, "", error_al_ejecutar, no_mostrar_error_respuesta)

        Sql = "ALTER TABLE DIE ALTER COLUMN TELDIE CHAR(" + CamposTelefonos + ")"
        Sql = Arregla_Sql(Sql)
        error_al_ejecutar = False : no_mostrar_error_respuesta = True
        Datos.Sql(Sql, "", error_al_ejecutar, no_mostrar_error_respuesta)

        Sql = "ALTER TABLE DIP ALTER COLUMN TELDIP CHAR(" + CamposTelefonos + ")"
        Sql = Arregla_Sql(Sql)
        error_al_ejecutar = False : no_mostrar_error_respuesta = True
        Datos.Sql(Sql, "", error_al_ejecutar, no_mostrar_error_respuesta)

        Sql = "ALTER TABLE PDCLI ALTER COLUMN TELPDCLI CHAR(" + CamposTelefonos + ")"
        Sql = Arregla_Sql(Sql)
        error_al_ejecutar = False : no_mostrar_error_respuesta = True
        Datos.Sql(Sql, "", error_al_ejecutar, no_mostrar_error_respuesta)

        Sql = "ALTER TABLE PDDIE ALTER COLUMN TELPDDIE CHAR(" + CamposTelefonos + ")"
        Sql = Arregla_Sql(Sql)
        error_al_ejecutar = False : no_mostrar_error_respuesta = True
        Datos.Sql(Sql, "", error_al_ejecutar, no_mostrar_error_respuesta)

        Sql = "ALTER TABLE PRO ALTER COLUMN TELPRO CHAR(" + CamposTelefonos + ")"
        Sql = Arregla_Sql(Sql)
        error_al_ejecutar = False : no_mostrar_error_respuesta = True
        Datos.Sql(Sql, "", error_al_ejecutar, no_mostrar_error_respuesta)

        ' AFC and AFP get both TEX and TEL columns at the same width as the client and supplier
        ' tables.
        Sql = "ALTER TABLE AFC ALTER COLUMN TEXAFC CHAR(" + CamposTelefonos + ")"
        Sql = Arregla_Sql(Sql)
        error_al_ejecutar = False : no_mostrar_error_respuesta = True
        Datos.Sql(Sql, "", error_al_ejecutar, no_mostrar_error_respuesta)

        Sql = "ALTER TABLE AFP ALTER COLUMN TEXAFP CHAR(" + CamposTelefonos + ")"
        Sql = Arregla_Sql(Sql)
        error_al_ejecutar = False : no_mostrar_error_respuesta = True
        Datos.Sql(Sql, "", error_al_ejecutar, no_mostrar_error_respuesta)

        Sql = "ALTER TABLE AFC ALTER COLUMN TELAFC CHAR(" + CamposTelefonos + ")"
        Sql = Arregla_Sql(Sql)
        error_al_ejecutar = False : no_mostrar_error_respuesta = True
        Datos.Sql(Sql, "", error_al_ejecutar, no_mostrar_error_respuesta)

        Sql = "ALTER TABLE AFP ALTER COLUMN TELAFP CHAR(" + CamposTelefonos + ")"
        Sql = Arregla_Sql(Sql)
        error_al_ejecutar = False : no_mostrar_error_respuesta = True
        Datos.Sql(Sql, "", error_al_ejecutar, no_mostrar_error_respuesta)

        Sql = "ALTER TABLE CLI ALTER COLUMN TEXCLI CHAR(" + CamposTelefonos + ")"
        Sql = Arregla_Sql(Sql)
        error_al_ejecutar = False : no_mostrar_error_respuesta = True
        Datos.Sql(Sql, "", error_al_ejecutar, no_mostrar_error_respuesta)

        Sql = "ALTER TABLE DIE ALTER COLUMN TEXDIE CHAR(" + CamposTelefonos + ")"
        Sql = Arregla_Sql(Sql)
        error_al_ejecutar = False : no_mostrar_error_respuesta = True
        Datos.Sql(Sql, "", error_al_ejecutar, no_mostrar_error_respuesta)

        Sql = "ALTER TABLE DIP ALTER COLUMN TEXDIP CHAR(" + CamposTelefonos + ")"
        Sql = Arregla_Sql(Sql)
        error_al_ejecutar = False : no_mostrar_error_respuesta = True
        Datos.Sql(Sql, "", error_al_ejecutar, no_mostrar_error_respuesta)

        Sql = "ALTER TABLE PDCLI ALTER COLUMN TEXPDCLI CHAR(" + CamposTelefonos + ")"
        Sql = Arregla_Sql(Sql)
        error_al_ejecutar = False : no_mostrar_error_respuesta = True
        Datos.Sql(Sql, "", error_al_ejecutar, no_mostrar_error_respuesta)

        Sql = "ALTER TABLE PDDIE ALTER COLUMN TEXPDDIE CHAR(" + CamposTelefonos + ")"
        Sql = Arregla_Sql(Sql)
        error_al_ejecutar = False : no_mostrar_error_respuesta = True
        Datos.Sql(Sql, "", error_al_ejecutar, no_mostrar_error_respuesta)

        Sql = "ALTER TABLE PRO ALTER COLUMN TEXPRO CHAR(" + CamposTelefonos + ")"
        Sql = Arregla_Sql(Sql)
        error_al_ejecutar = False : no_mostrar_error_respuesta = True
        Datos.Sql(Sql, "", error_al_ejecutar, no_mostrar_error_respuesta)

        ' The only column added in this step. As with any ADD, it fails if CPEAGE already exists,
        ' and the method moves on.
        Sql = "ALTER TABLE AGE ADD CPEAGE CHAR(8)"
        Sql = Arregla_Sql(Sql)
        error_al_ejecutar = False : no_mostrar_error_respuesta = True
        Datos.Sql(Sql, "", error_al_ejecutar, no_mostrar_error_respuesta)


        ' Advances MiVersion, then replaces the marker with the new version.
        MiVersion = MiVersionNueva
        Sql = "UPDATE VERSION SET VER = '" + MiVersionNueva + "'"
        error_al_ejecutar = False : no_mostrar_error_respuesta = True
        Datos.Sql(Sql, "", error_al_ejecutar, no_mostrar_error_respuesta)
        Abriendo.Text = "Nueva versión " + MiVersionNueva + " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Step 209→210. It changes five columns in MAE, CLI and PRO to CHAR(8).
    ''' </summary>
    Sub Version_209_210()
        Dim MiVersionNueva As String
        Dim Sql As String
        Dim VersionNumero As Integer
        Dim error_al_ejecutar As Boolean
        Dim no_mostrar_error_respuesta As Boolean
        ' The warning comes first, so dismissing it is needed before any version computation or
        ' database write happens.
        MsgBox("*** AVISO *** Esta actualización conlleva la ampliación de muchos campos de la base de datos" + vbCr +
        "Espere a que termine y no la interrumpa en ningún caso. Puede tardar bastante tiempo")

        ' For example, "12209" becomes "12210".
        VersionNumero = Val(Mid(MiVersion, 3, 3)) + 1
        MiVersionNueva = Mid(MiVersion, 1, 2) + Format(VersionNumero, "000")

        ' Marks VERSION with the X-prefixed old version for the length of the step.
        Sql = "UPDATE VERSION SET VER = 'X" + MiVersion + "'"
        error_al_ejecutar = False : no_mostrar_error_respuesta = True
        Datos.Sql(Sql, "", error_al_ejecutar, no_mostrar_error_respuesta)

        Depura("Actualizando versión " + MiVersion + " a " + MiVersionNueva + " " + Datos.Datos_Catalogo_Usuario(), False)

        Abriendo.Text = "(" + Glo_Catalogo + ") Actualizando versión " + MiVersion + " a " + MiVersionNueva + ". Espere..."

        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        ' With Iniciando7 set, any runtime error from here on continues at the next statement.
        If Iniciando7 Then On Error Resume Next ' Para el iniciando

        ' Each column is passed through Arregla_Sql and executed on its own.
        Sql = "ALTER TABLE MAE ALTER COLUMN CPOMAE CHAR(8)"
        Sql = Arregla_Sql(Sql)
        error_al_ejecutar = False : no_mostrar_error_respuesta = True
        Datos.Sql(Sql, "", error_al_ejecutar, no_mostrar_error_respuesta)
        Sql = "ALTER TABLE CLI ALTER COLUMN CP1CLI CHAR(8)"
        Sql = Arregla_Sql(Sql)
        error_al_ejecutar = False : no_mostrar_error_respuesta = True
        Datos.Sql(Sql, "", error_al_ejecutar, no_mostrar_error_respuesta)
        Sql = "ALTER TABLE PRO ALTER COLUMN CP1PRO CHAR(8)"
        Sql = Arregla_Sql(Sql)
        error_al_ejecutar = False : no_mostrar_error_respuesta = True
        Datos.Sql(Sql, "", error_al_ejecutar, no_mostrar_error_respuesta)
        Sql = "ALTER TABLE CLI ALTER COLUMN CPOCLI CHAR(8)"
        Sql = Arregla_Sql(Sql)
        error_al_ejecutar = False : no_mostrar_error_respuesta = True
        Datos.Sql(Sql, "", error_al_ejecutar, no_mostrar_error_respuesta)
        Sql = "ALTER TABLE PRO ALTER COLUMN CPOPRO CHAR(8)"
        Sql = Arregla_Sql(Sql)
        error_al_ejecutar = False : no_mostrar_error_respuesta = True
        Datos.Sql(Sql, "", error_al_ejecutar, no_mostrar_error_respuesta)

        ' Advances the global, then writes the plain new version to VERSION.
        MiVersion = MiVersionNueva
        Sql = "UPDATE VERSION SET VER = '" + MiVersionNueva + "'"
        error_al_ejecutar = False : no_mostrar_error_respuesta = True
        Datos.Sql(Sql, "", error_al_ejecutar, no_mostrar_error_respuesta)
        Abriendo.Text = "Nueva versión " + MiVersionNueva + " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Step 208→209. It sets CIF columns of several tables and OPE.DNIOPE to CHAR(20), and adds
    ''' BCEAGE CHAR(30) to AGE. It sets a long list of columns to CHAR(8), rebuilds the CPO index
    ''' around its key change on SQL Server, and removes two PAR rows.
    ''' </summary>
    Sub Version_208_209()
        Dim MiVersionNueva As String
        Dim Sql As String
        Dim VersionNumero As Integer
        Dim error_al_ejecutar As Boolean
        Dim no_mostrar_error_respuesta As Boolean
        ' The warning is shown before anything is computed or written.
        MsgBox("*** AVISO *** Esta actualización conlleva la ampliación de muchos campos de la base de datos" + vbCr +
        "Espere a que termine y no la interrumpa en ningún caso. Puede tardar bastante tiempo")

        ' For example, "12208" becomes "12209".
        VersionNumero = Val(Mid(MiVersion, 3, 3)) + 1
        MiVersionNueva = Mid(MiVersion, 1, 2) + Format(VersionNumero, "000")

        ' Marks VERSION with the X-prefixed old version until the final UPDATE.
        Sql = "UPDATE VERSION SET VER = 'X" + MiVersion + "'"
        error_al_ejecutar = False : no_mostrar_error_respuesta = True
        Datos.Sql(Sql, "", error_al_ejecutar, no_mostrar_error_respuesta)

        Depura("Actualizando versión " + MiVersion + " a " + MiVersionNueva + " " + Datos.Datos_Catalogo_Usuario(), False)

        Abriendo.Text = "(" + Glo_Catalogo + ") Actualizando versión " + MiVersion + " a " + MiVersionNueva + ". Espere..."

        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        ' With Iniciando7 set, runtime errors continue at the next statement for the rest of the
        ' step.
        If Iniciando7 Then On Error Resume Next ' Para el iniciando

        ' Nine CIF columns, in AFC, AFP, AGE, BCO, CLI, ENV, MAE, PDCLI and PRO, get the same
        ' CHAR(20) type, one call each.
        Sql = "ALTER TABLE AFC ALTER COLUMN CIFAFC CHAR(20)"
        Sql = Arregla_Sql(Sql)
        error_al_ejecutar = False : no_mostrar_error_respuesta = True
        Datos.Sql(Sql, "", error_al_ejecutar, no_mostrar_error_respuesta)
        Sql = "ALTER TABLE AFP ALTER COLUMN CIFAFP CHAR(20)"
        Sql = Arregla_Sql(Sql)
        error_al_ejecutar = False : no_mostrar_error_respuesta = True
        Datos.Sql(Sql, "", error_al_ejecutar, no_mostrar_error_respuesta)
        Sql = "ALTER TABLE AGE ALTER COLUMN CIFAGE CHAR(20)"
        Sql = Arregla_Sql(Sql)
        error_al_ejecutar = False : no_mostrar_error_respuesta = True
        Datos.Sql(Sql, "", error_al_ejecutar, no_mostrar_error_respuesta)
        Sql = "ALTER TABLE BCO ALTER COLUMN CIFBCO CHAR(20)"
        Sql = Arregla_Sql(Sql)
        error_al_ejecutar = False : no_mostrar_error_respuesta = True
        Datos.Sql(Sql, "", error_al_ejecutar, no_mostrar_error_respuesta)
        Sql = "ALTER TABLE CLI ALTER COLUMN CIFCLI CHAR(20)"
        Sql = Arregla_Sql(Sql)
        error_al_ejecutar = False : no_mostrar_error_respuesta = True
        Datos.Sql(Sql, "", error_al_ejecutar, no_mostrar_error_respuesta)
        Sql = "ALTER TABLE ENV ALTER COLUMN CIFENV CHAR(20)"
        Sql = Arregla_Sql(Sql)
        error_al_ejecutar = False : no_mostrar_error_respuesta = True
        Datos.Sql(Sql, "", error_al_ejecutar, no_mostrar_error_respuesta)
        Sql = "ALTER TABLE MAE ALTER COLUMN CIFMAE CHAR(20)"
        Sql = Arregla_Sql(Sql)
        error_al_ejecutar = False : no_mostrar_error_respuesta = True
        Datos.Sql(Sql, "", error_al_ejecutar, no_mostrar_error_respuesta)
        Sql = "ALTER TABLE PDCLI ALTER COLUMN CIFPDCLI CHAR(20)"
        Sql = Arregla_Sql(Sql)
        error_al_ejecutar = False : no_mostrar_error_respuesta = True
        Datos.Sql(Sql, "", error_al_ejecutar, no_mostrar_error_respuesta)
        Sql = "ALTER TABLE PRO ALTER COLUMN CIFPRO CHAR(20)"
        Sql = Arregla_Sql(Sql)
        error_al_ejecutar = False : no_mostrar_error_respuesta = True
        Datos.Sql(Sql, "", error_al_ejecutar, no_mostrar_error_respuesta)

        ' DNIOPE gets the same CHAR(20) type as the CIF columns above.
        Sql = "ALTER TABLE OPE ALTER COLUMN DNIOPE CHAR(20)"
        Sql = Arregla_Sql(Sql)
        error_al_ejecutar = False : no_mostrar_error_respuesta = True
        Datos.Sql(Sql, "", error_al_ejecutar, no_mostrar_error_respuesta)

        ' The only ADD in this step. If BCEAGE already exists, the statement fails and the step
        ' continues.
        Sql = "ALTER TABLE AGE ADD BCEAGE CHAR(30)"
        Sql = Arregla_Sql(Sql)
        error_al_ejecutar = False : no_mostrar_error_respuesta = True
        Datos.Sql(Sql, "", error_al_ejecutar, no_mostrar_error_respuesta)

        ' From here, the CPI, CPF, CPO and CPE columns across many tables are all set to CHAR(8),
        ' the same type used in step 209→210.
        Sql = "ALTER TABLE CLA ALTER COLUMN CPICLA CHAR(8)"
        Sql = Arregla_Sql(Sql)
        error_al_ejecutar = False : no_mostrar_error_respuesta = True
        Datos.Sql(Sql, "", error_al_ejecutar, no_mostrar_error_respuesta)
        Sql = "ALTER TABLE CLA ALTER COLUMN CPFCLA CHAR(8)"
        Sql = Arregla_Sql(Sql)
        error_al_ejecutar = False : no_mostrar_error_respuesta = True
        Datos.Sql(Sql, "", error_al_ejecutar, no_mostrar_error_respuesta)

        Sql = "ALTER TABLE AFC ALTER COLUMN CPOAFC CHAR(8)"
        Sql = Arregla_Sql(Sql)
        error_al_ejecutar = False : no_mostrar_error_respuesta = True
        Datos.Sql(Sql, "", error_al_ejecutar, no_mostrar_error_respuesta)
        Sql = "ALTER TABLE AFP ALTER COLUMN CPOAFP CHAR(8)"
        Sql = Arregla_Sql(Sql)
        error_al_ejecutar = False : no_mostrar_error_respuesta = True
        Datos.Sql(Sql, "", error_al_ejecutar, no_mostrar_error_respuesta)
        Sql = "ALTER TABLE AGE ALTER COLUMN CPOAGE CHAR(8)"
        Sql = Arregla_Sql(Sql)
        error_al_ejecutar = False : no_mostrar_error_respuesta = True
        Datos.Sql(Sql, "", error_al_ejecutar, no_mostrar_error_respuesta)
        Sql = "ALTER TABLE BCO ALTER COLUMN CPOBCO CHAR(8)"
        Sql = Arregla_Sql(Sql)
        error_al_ejecutar = False : no_mostrar_error_respuesta = True
        Datos.Sql(Sql, "", error_al_ejecutar, no_mostrar_error_respuesta)
        Sql = "ALTER TABLE CET ALTER COLUMN CPOCET CHAR(8)"
        Sql = Arregla_Sql(Sql)
        error_al_ejecutar = False : no_mostrar_error_respuesta = True
        Datos.Sql(Sql, "", error_al_ejecutar, no_mostrar_error_respuesta)
        Sql = "ALTER TABLE CLI ALTER COLUMN CPECLI CHAR(8)"
        Sql = Arregla_Sql(Sql)
        error_al_ejecutar = False : no_mostrar_error_respuesta = True
        Datos.Sql(Sql, "", error_al_ejecutar, no_mostrar_error_respuesta)
        Sql = "ALTER TABLE DIE ALTER COLUMN CPEDIE CHAR(8)"
        Sql = Arregla_Sql(Sql)
        error_al_ejecutar = False : no_mostrar_error_respuesta = True
        Datos.Sql(Sql, "", error_al_ejecutar, no_mostrar_error_respuesta)
        Sql = "ALTER TABLE DIP ALTER COLUMN CPEDIP CHAR(8)"
        Sql = Arregla_Sql(Sql)
        error_al_ejecutar = False : no_mostrar_error_respuesta = True
        Datos.Sql(Sql, "", error_al_ejecutar, no_mostrar_error_respuesta)
        Sql = "ALTER TABLE ENV ALTER COLUMN CPOENV CHAR(8)"
        Sql = Arregla_Sql(Sql)
        error_al_ejecutar = False : no_mostrar_error_respuesta = True
        Datos.Sql(Sql, "", error_al_ejecutar, no_mostrar_error_respuesta)
        Sql = "ALTER TABLE ETI ALTER COLUMN CPOETI CHAR(8)"
        Sql = Arregla_Sql(Sql)
        error_al_ejecutar = False : no_mostrar_error_respuesta = True
        Datos.Sql(Sql, "", error_al_ejecutar, no_mostrar_error_respuesta)
        Sql = "ALTER TABLE OPE ALTER COLUMN CPOOPE CHAR(8)"
        Sql = Arregla_Sql(Sql)
        error_al_ejecutar = False : no_mostrar_error_respuesta = True
        Datos.Sql(Sql, "", error_al_ejecutar, no_mostrar_error_respuesta)
        Sql = "ALTER TABLE PRO ALTER COLUMN CPOPRO CHAR(8)"
        Sql = Arregla_Sql(Sql)
        error_al_ejecutar = False : no_mostrar_error_respuesta = True
        Datos.Sql(Sql, "", error_al_ejecutar, no_mostrar_error_respuesta)
        Sql = "ALTER TABLE PDDIE ALTER COLUMN CPEPDDIE CHAR(8)"
        Sql = Arregla_Sql(Sql)
        error_al_ejecutar = False : no_mostrar_error_respuesta = True
        Datos.Sql(Sql, "", error_al_ejecutar, no_mostrar_error_respuesta)

        ' On SQL Server, ALTER COLUMN is rejected while an index depends on the column, so I_CPO
        ' is dropped first. On other engines this block and the matching re-create are skipped.
        If SqlServer Then
            Sql = "DROP INDEX [CPO].[I_CPO]"
            Sql = Arregla_Sql(Sql)
            error_al_ejecutar = False : no_mostrar_error_respuesta = True
            Datos.Sql(Sql, "", error_al_ejecutar, no_mostrar_error_respuesta)
        End If

        ' This runs on every engine. On SQL Server it relies on the index drop just above having
        ' succeeded.
        Sql = "ALTER TABLE CPO ALTER COLUMN CODCPO CHAR(8)"
        Sql = Arregla_Sql(Sql)
        error_al_ejecutar = False : no_mostrar_error_respuesta = True
        Datos.Sql(Sql, "", error_al_ejecutar, no_mostrar_error_respuesta)

        ' Rebuilds I_CPO as a unique index on the altered CODCPO. The order drop, alter, create
        ' must be kept; otherwise the alter fails, or the index ends up missing.
        If SqlServer Then
            Sql = "CREATE UNIQUE INDEX [I_CPO] ON [CPO]([CODCPO])"
            Sql = Arregla_Sql(Sql)
            error_al_ejecutar = False : no_mostrar_error_respuesta = True
            Datos.Sql(Sql, "", error_al_ejecutar, no_mostrar_error_respuesta)
        End If


        ' These deletes remove the parameter codes D34 and D56. When no row matches, they affect
        ' zero rows and the step continues.
        Sql = "DELETE FROM PAR WHERE CODPAR = 'D34'"
        error_al_ejecutar = False : no_mostrar_error_respuesta = True
        Datos.Sql(Sql, "", error_al_ejecutar, no_mostrar_error_respuesta)
        Sql = "DELETE FROM PAR WHERE CODPAR = 'D56'"
        error_al_ejecutar = False : no_mostrar_error_respuesta = True
        Datos.Sql(Sql, "", error_al_ejecutar, no_mostrar_error_respuesta)

        ' Advances the global, then replaces the X-prefixed marker with the new version, which
        ' completes the step.
        MiVersion = MiVersionNueva
        Sql = "UPDATE VERSION SET VER = '" + MiVersionNueva + "'"
        error_al_ejecutar = False : no_mostrar_error_respuesta = True
        Datos.Sql(Sql, "", error_al_ejecutar, no_mostrar_error_respuesta)
        ' Shows completion and repaints the label before returning.
        Abriendo.Text = "Nueva versión " + MiVersionNueva + " actualizada"
        Application.DoEvents()
    End Sub


End Class
