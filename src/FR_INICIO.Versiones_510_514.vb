' Database upgrade steps for the startup form, each moving the stored schema version forward by
' one: 510 to 511, 511 to 512, 512 to 513 and 513 to 514. Every step follows the same path. It
' works out the next version from MiVersion, marks the VERSION row with an X prefix before doing
' any work, logs the change and shows it on the Abriendo label, runs its inserts or DDL through
' Sql, and then writes the new version both to VERSION and to MiVersion. The target version comes
' from MiVersion, not from the method's name, so the steps must be called in ascending order, each
' one after the previous step has finished.
Imports Meltavia.Comun_Publico
Imports Meltavia.Datos
Partial Public Class FR_INICIO
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Loads the fixed code lists for languages, hair colours, study levels, the PER codes,
    ''' activities and categories, then adds three contact and notes columns to OPE.
    ''' </summary>
    Public Sub Version_513_514()
        ' Actualizaciones por cambios en los programas de la versión 510_969
        Dim ver As Integer = Val(Mid(MiVersion, 3, 3)) + 1, nver As String
        nver = Mid(MiVersion, 1, 2) & Format(ver, "000")
        Dim vSql$ = ""
        ' Debe ir al comienzo de la actualización para asegurarse de que se hace un SOLO proceso
        ' de actualización por parte de UN solo usuario
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")
        ' By this point the VERSION row holds "X" followed by the old version, and it keeps that
        ' value until the last statement of the method runs. Depura records the transition
        ' together with the catalogue and user details.
        Depura("Actualizando versión " & MiVersion & " a " & nver & " " & Datos_Catalogo_Usuario())
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & nver & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        ' DoEvents lets the label text and wait cursor repaint before the long run of statements
        ' blocks the UI thread.
        Application.DoEvents()
        ' When Iniciando7 is true, any error in the statements below is skipped and execution
        ' moves to the next line. When it is false, an error leaves the method before MiVersion
        ' and VERSION are updated.
        If Iniciando7 Then On Error Resume Next

        ' Language codes are two-digit, zero-padded strings from '01' to '17', so text order
        ' matches numeric order. Every insert uses the same Sql call shape, with the second
        ' argument omitted, then False, True.
        vSql = "INSERT INTO IDI (CODIDI, DESIDI) VALUES ('01', 'INGLES')"
        Sql(vSql,, False, True)
        vSql = "INSERT INTO IDI (CODIDI, DESIDI) VALUES ('02', 'FRANCES')"
        Sql(vSql,, False, True)
        vSql = "INSERT INTO IDI (CODIDI, DESIDI) VALUES ('03', 'ALEMAN')"
        Sql(vSql,, False, True)
        vSql = "INSERT INTO IDI (CODIDI, DESIDI) VALUES ('04', 'ITALIANO')"
        Sql(vSql,, False, True)
        vSql = "INSERT INTO IDI (CODIDI, DESIDI) VALUES ('05', 'PORTUGUES')"
        Sql(vSql,, False, True)
        vSql = "INSERT INTO IDI (CODIDI, DESIDI) VALUES ('06', 'ESPAÑOL')"
        Sql(vSql,, False, True)
        vSql = "INSERT INTO IDI (CODIDI, DESIDI) VALUES ('07', 'VALENCIANO')"
        Sql(vSql,, False, True)
        vSql = "INSERT INTO IDI (CODIDI, DESIDI) VALUES ('08', 'ARABE')"
        Sql(vSql,, False, True)
        vSql = "INSERT INTO IDI (CODIDI, DESIDI) VALUES ('09', 'JAPONES')"
        Sql(vSql,, False, True)
        vSql = "INSERT INTO IDI (CODIDI, DESIDI) VALUES ('10', 'RUSO')"
        Sql(vSql,, False, True)
        vSql = "INSERT INTO IDI (CODIDI, DESIDI) VALUES ('11', 'HOLANDES')"
        Sql(vSql,, False, True)
        vSql = "INSERT INTO IDI (CODIDI, DESIDI) VALUES ('12', 'CATALAN')"
        Sql(vSql,, False, True)
        vSql = "INSERT INTO IDI (CODIDI, DESIDI) VALUES ('13', 'SUECO')"
        Sql(vSql,, False, True)
        vSql = "INSERT INTO IDI (CODIDI, DESIDI) VALUES ('14', 'EUSKERA')"
        Sql(vSql,, False, True)
        vSql = "INSERT INTO IDI (CODIDI, DESIDI) VALUES ('15', 'UCRANIANO')"
        Sql(vSql,, False, True)
        vSql = "INSERT INTO IDI (CODIDI, DESIDI) VALUES ('16', 'NEERLANDES')"
        Sql(vSql,, False, True)
        vSql = "INSERT INTO IDI (CODIDI, DESIDI) VALUES ('17', 'NORUEGO')"
        Sql(vSql,, False, True)

        ' The CLRP codes are two-letter abbreviations whose descriptions are hair colours.
        vSql = "INSERT INTO CLRP (CODCLRP, DESCLRP) VALUES ('CA', 'CASTAÑO/A')"
        Sql(vSql,, False, True)
        vSql = "INSERT INTO CLRP (CODCLRP, DESCLRP) VALUES ('MO', 'MORENO/A')"
        Sql(vSql,, False, True)
        vSql = "INSERT INTO CLRP (CODCLRP, DESCLRP) VALUES ('PE', 'PELIRROJO/A')"
        Sql(vSql,, False, True)
        vSql = "INSERT INTO CLRP (CODCLRP, DESCLRP) VALUES ('RU', 'RUBIO/A')"
        Sql(vSql,, False, True)

        ' The study-level codes run from '01' to '08'. '07' GRADUADO ESCOLAR sits after the higher
        ' levels, so code order is not level order.
        vSql = "INSERT INTO NEST (CODNEST, DESNEST) VALUES ('01', 'SIN ESTUDIOS')"
        Sql(vSql,, False, True)
        vSql = "INSERT INTO NEST (CODNEST, DESNEST) VALUES ('02', 'SECUNDARIA OBLIGATORIA (HASTA 2º BUP)')"
        Sql(vSql,, False, True)
        vSql = "INSERT INTO NEST (CODNEST, DESNEST) VALUES ('03', 'BACHILLERATO O FP GRADO MEDIO (COU O FP1)')"
        Sql(vSql,, False, True)
        vSql = "INSERT INTO NEST (CODNEST, DESNEST) VALUES ('04', 'FP GRADO SUPERIOR (FP2)')"
        Sql(vSql,, False, True)
        vSql = "INSERT INTO NEST (CODNEST, DESNEST) VALUES ('05', 'ESTUDIOS MEDIOS (DIPLOMATURAS, ETC.)')"
        Sql(vSql,, False, True)
        vSql = "INSERT INTO NEST (CODNEST, DESNEST) VALUES ('06', 'ESTUDIOS SUPERIORES (LICEN., INGENIEROS, ETC.)')"
        Sql(vSql,, False, True)
        vSql = "INSERT INTO NEST (CODNEST, DESNEST) VALUES ('07', 'GRADUADO ESCOLAR')"
        Sql(vSql,, False, True)
        vSql = "INSERT INTO NEST (CODNEST, DESNEST) VALUES ('08', 'OTROS')"
        Sql(vSql,, False, True)

        ' The PER codes are single digits '1' to '7' that map to the descriptions A1, A2, B1, B2,
        ' C, D and E.
        vSql = "INSERT INTO PER (CODPER, DESPER) VALUES ('1', 'A1')"
        Sql(vSql,, False, True)
        vSql = "INSERT INTO PER (CODPER, DESPER) VALUES ('2', 'A2')"
        Sql(vSql,, False, True)
        vSql = "INSERT INTO PER (CODPER, DESPER) VALUES ('3', 'B1')"
        Sql(vSql,, False, True)
        vSql = "INSERT INTO PER (CODPER, DESPER) VALUES ('4', 'B2')"
        Sql(vSql,, False, True)
        vSql = "INSERT INTO PER (CODPER, DESPER) VALUES ('5', 'C')"
        Sql(vSql,, False, True)
        vSql = "INSERT INTO PER (CODPER, DESPER) VALUES ('6', 'D')"
        Sql(vSql,, False, True)
        vSql = "INSERT INTO PER (CODPER, DESPER) VALUES ('7', 'E')"
        Sql(vSql,, False, True)

        ' The activity codes are zero-padded from '01' to '21', in roughly alphabetical order of
        ' description.
        vSql = "INSERT INTO ACT (CODACT, DESACT) VALUES ('01', 'ANIMALES')"
        Sql(vSql,, False, True)
        vSql = "INSERT INTO ACT (CODACT, DESACT) VALUES ('02', 'NIÑOS')"
        Sql(vSql,, False, True)
        vSql = "INSERT INTO ACT (CODACT, DESACT) VALUES ('03', 'ANIMACION')"
        Sql(vSql,, False, True)
        vSql = "INSERT INTO ACT (CODACT, DESACT) VALUES ('04', 'AAPARCACOCHES')"
        Sql(vSql,, False, True)
        vSql = "INSERT INTO ACT (CODACT, DESACT) VALUES ('05', 'AUTOMOCION')"
        Sql(vSql,, False, True)
        vSql = "INSERT INTO ACT (CODACT, DESACT) VALUES ('06', 'BAILE')"
        Sql(vSql,, False, True)
        vSql = "INSERT INTO ACT (CODACT, DESACT) VALUES ('07', 'BRICOLAJE')"
        Sql(vSql,, False, True)
        vSql = "INSERT INTO ACT (CODACT, DESACT) VALUES ('08', 'CAMARERO')"
        Sql(vSql,, False, True)
        vSql = "INSERT INTO ACT (CODACT, DESACT) VALUES ('09', 'COORDINADOR')"
        Sql(vSql,, False, True)
        vSql = "INSERT INTO ACT (CODACT, DESACT) VALUES ('10', 'DEGUSTACION')"
        Sql(vSql,, False, True)
        vSql = "INSERT INTO ACT (CODACT, DESACT) VALUES ('11', 'DEPORTES')"
        Sql(vSql,, False, True)
        vSql = "INSERT INTO ACT (CODACT, DESACT) VALUES ('12', 'DISFRACES')"
        Sql(vSql,, False, True)
        vSql = "INSERT INTO ACT (CODACT, DESACT) VALUES ('13', 'ESCULTURA')"
        Sql(vSql,, False, True)
        vSql = "INSERT INTO ACT (CODACT, DESACT) VALUES ('14', 'ENOLOGIA')"
        Sql(vSql,, False, True)
        vSql = "INSERT INTO ACT (CODACT, DESACT) VALUES ('15', 'FIESTAS NOCHE')"
        Sql(vSql,, False, True)
        vSql = "INSERT INTO ACT (CODACT, DESACT) VALUES ('16', 'JARDINERIA')"
        Sql(vSql,, False, True)
        vSql = "INSERT INTO ACT (CODACT, DESACT) VALUES ('17', 'MUSICA')"
        Sql(vSql,, False, True)
        vSql = "INSERT INTO ACT (CODACT, DESACT) VALUES ('18', 'PATINAJE')"
        Sql(vSql,, False, True)
        vSql = "INSERT INTO ACT (CODACT, DESACT) VALUES ('19', 'TABACO')"
        Sql(vSql,, False, True)
        vSql = "INSERT INTO ACT (CODACT, DESACT) VALUES ('20', 'TELEFONIA')"
        Sql(vSql,, False, True)
        vSql = "INSERT INTO ACT (CODACT, DESACT) VALUES ('21', 'VENTAS')"
        Sql(vSql,, False, True)

        ' The category codes are not padded ('1' to '17'). Sorted as text, '10' to '17' come
        ' before '2', so any ordering by code text differs from numeric order.
        vSql = "INSERT INTO CAT (CODCAT, DESCAT) VALUES ('1', 'AZAFATO/A CONGRESO')"
        Sql(vSql,, False, True)
        vSql = "INSERT INTO CAT (CODCAT, DESCAT) VALUES ('2', 'AZAFATO/A PROMOCION')"
        Sql(vSql,, False, True)
        vSql = "INSERT INTO CAT (CODCAT, DESCAT) VALUES ('3', 'AZAFATO/A IMAGEN')"
        Sql(vSql,, False, True)
        vSql = "INSERT INTO CAT (CODCAT, DESCAT) VALUES ('4', 'AZAFATO/A IMAGEN NOCHE')"
        Sql(vSql,, False, True)
        vSql = "INSERT INTO CAT (CODCAT, DESCAT) VALUES ('5', 'COORDINADOR/A')"
        Sql(vSql,, False, True)
        vSql = "INSERT INTO CAT (CODCAT, DESCAT) VALUES ('6', 'CONDUCTOR/A')"
        Sql(vSql,, False, True)
        vSql = "INSERT INTO CAT (CODCAT, DESCAT) VALUES ('7', 'MODELO')"
        Sql(vSql,, False, True)
        vSql = "INSERT INTO CAT (CODCAT, DESCAT) VALUES ('8', 'MONTADOR/A')"
        Sql(vSql,, False, True)
        vSql = "INSERT INTO CAT (CODCAT, DESCAT) VALUES ('9', 'PATINADOR/A')"
        Sql(vSql,, False, True)
        vSql = "INSERT INTO CAT (CODCAT, DESCAT) VALUES ('10', 'TRADUCTOR/A')"
        Sql(vSql,, False, True)
        vSql = "INSERT INTO CAT (CODCAT, DESCAT) VALUES ('11', 'PROFESIONAL')"
        Sql(vSql,, False, True)
        vSql = "INSERT INTO CAT (CODCAT, DESCAT) VALUES ('12', 'PROMOTORA')"
        Sql(vSql,, False, True)
        vSql = "INSERT INTO CAT (CODCAT, DESCAT) VALUES ('13', 'PROMOTORA IMAGEN')"
        Sql(vSql,, False, True)
        vSql = "INSERT INTO CAT (CODCAT, DESCAT) VALUES ('14', 'GO-GÓ')"
        Sql(vSql,, False, True)
        vSql = "INSERT INTO CAT (CODCAT, DESCAT) VALUES ('15', 'EVENTOS')"
        Sql(vSql,, False, True)
        vSql = "INSERT INTO CAT (CODCAT, DESCAT) VALUES ('16', 'VISITAS GUIADAS')"
        Sql(vSql,, False, True)
        vSql = "INSERT INTO CAT (CODCAT, DESCAT) VALUES ('17', 'ACTORES')"
        Sql(vSql,, False, True)

        ' Unlike the INSERTs, the ALTER statements are first passed through Arregla_Sql, and its
        ' result is what Sql executes. The third column uses the MEMO type.
        vSql = Arregla_Sql("ALTER TABLE OPE ADD EMAOPE VARCHAR(50)")
        Sql(vSql,, False, True)
        vSql = Arregla_Sql("ALTER TABLE OPE ADD WEBOPE VARCHAR(50)")
        Sql(vSql,, False, True)
        vSql = Arregla_Sql("ALTER TABLE OPE ADD OBSOPE MEMO")
        Sql(vSql,, False, True)

        ' MiVersion is updated before the VERSION row, because the next upgrade step computes its
        ' own target from MiVersion. Writing VERSION without the X prefix releases the marker set
        ' at the start.
        MiVersion = nver
        Sql("UPDATE VERSION SET VER = '" & nver & "'")
        Abriendo.Text = "Nueva versión " & nver & " actualizada"
        Application.DoEvents()
    End Sub
    ''' <summary>
    ''' Adds a CHAR(1) column REPCLI and a CHAR(2) column RE1CLI to CLI, with no data changes.
    ''' </summary>
    Public Sub Version_512_513()
        ' Actualizaciones por cambios en los programas de la versión 510_969
        Dim ver As Integer = Val(Mid(MiVersion, 3, 3)) + 1, nver As String
        nver = Mid(MiVersion, 1, 2) & Format(ver, "000")
        Dim vSql$ = ""
        ' Debe ir al comienzo de la actualización para asegurarse de que se hace un SOLO proceso
        ' de actualización por parte de UN solo usuario
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")
        Depura("Actualizando versión " & MiVersion & " a " & nver & " " & Datos_Catalogo_Usuario())
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & nver & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        ' The same conditional error skipping as in the other steps, so a failed ALTER does not
        ' stop the version bump when Iniciando7 is set.
        If Iniciando7 Then On Error Resume Next

        vSql = Arregla_Sql("ALTER TABLE CLI ADD REPCLI CHAR(1)")
        Sql(vSql,, False, True)
        vSql = Arregla_Sql("ALTER TABLE CLI ADD RE1CLI CHAR(2)")
        Sql(vSql,, False, True)

        ' This closing sequence is identical in every step: the in-memory version, then the
        ' database row, then the status label.
        MiVersion = nver
        Sql("UPDATE VERSION SET VER = '" & nver & "'")
        Abriendo.Text = "Nueva versión " & nver & " actualizada"
        Application.DoEvents()
    End Sub
    ''' <summary>
    ''' Adds eleven VARCHAR(10) columns to MAQ: IN2MAQ to IN6MAQ, GASMAQ, and GA2MAQ to GA6MAQ.
    ''' </summary>
    Public Sub Version_511_512()
        ' Actualizaciones por cambios en los programas de la versión 510_969
        Dim ver As Integer = Val(Mid(MiVersion, 3, 3)) + 1, nver As String
        nver = Mid(MiVersion, 1, 2) & Format(ver, "000")
        Dim vSql$ = ""
        ' Debe ir al comienzo de la actualización para asegurarse de que se hace un SOLO proceso
        ' de actualización por parte de UN solo usuario
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")
        Depura("Actualizando versión " & MiVersion & " a " & nver & " " & Datos_Catalogo_Usuario())
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & nver & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next

        ' Each column is added by its own statement, so under On Error Resume Next one column that
        ' fails to be added does not prevent the others.
        vSql = Arregla_Sql("ALTER TABLE MAQ ADD IN2MAQ VARCHAR(10)")
        Sql(vSql,, False, True)
        vSql = Arregla_Sql("ALTER TABLE MAQ ADD IN3MAQ VARCHAR(10)")
        Sql(vSql,, False, True)
        vSql = Arregla_Sql("ALTER TABLE MAQ ADD IN4MAQ VARCHAR(10)")
        Sql(vSql,, False, True)
        vSql = Arregla_Sql("ALTER TABLE MAQ ADD IN5MAQ VARCHAR(10)")
        Sql(vSql,, False, True)
        vSql = Arregla_Sql("ALTER TABLE MAQ ADD IN6MAQ VARCHAR(10)")
        Sql(vSql,, False, True)
        vSql = Arregla_Sql("ALTER TABLE MAQ ADD GASMAQ VARCHAR(10)")
        Sql(vSql,, False, True)
        vSql = Arregla_Sql("ALTER TABLE MAQ ADD GA2MAQ VARCHAR(10)")
        Sql(vSql,, False, True)
        vSql = Arregla_Sql("ALTER TABLE MAQ ADD GA3MAQ VARCHAR(10)")
        Sql(vSql,, False, True)
        vSql = Arregla_Sql("ALTER TABLE MAQ ADD GA4MAQ VARCHAR(10)")
        Sql(vSql,, False, True)
        vSql = Arregla_Sql("ALTER TABLE MAQ ADD GA5MAQ VARCHAR(10)")
        Sql(vSql,, False, True)
        vSql = Arregla_Sql("ALTER TABLE MAQ ADD GA6MAQ VARCHAR(10)")
        Sql(vSql,, False, True)

        ' From here the step closes the same way as the others, with MiVersion taking the 512
        ' value.
        MiVersion = nver
        Sql("UPDATE VERSION SET VER = '" & nver & "'")
        Abriendo.Text = "Nueva versión " & nver & " actualizada"
        Application.DoEvents()
    End Sub
    ''' <summary>
    ''' Replaces the SQL Server scalar function FN_SALDO_12_MESES. On other back ends this step
    ''' changes nothing except the version.
    ''' </summary>
    Public Sub Version_510_511()
        ' Actualizaciones por cambios en los programas de la versión 510_969
        Dim ver As Integer = Val(Mid(MiVersion, 3, 3)) + 1, nver As String
        nver = Mid(MiVersion, 1, 2) & Format(ver, "000")
        Dim vSql$ = ""
        ' Debe ir al comienzo de la actualización para asegurarse de que se hace un SOLO proceso
        ' de actualización por parte de UN solo usuario
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")
        Depura("Actualizando versión " & MiVersion & " a " & nver & " " & Datos_Catalogo_Usuario())
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & nver & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next

        ' The function is created only when SqlServer is true. Otherwise the version still
        ' advances, so a later switch of back end would not get the function from this step.
        If SqlServer Then
            Dim nomf As String = "FN_SALDO_12_MESES"
            ' The existing function is dropped first, looked up in SYSOBJECTS with type 'FN'
            ' (scalar function), so that the CREATE below does not fail when it already exists.
            vSql = "IF EXISTS (SELECT NAME FROM SYSOBJECTS WHERE NAME = '" & nomf & "' AND TYPE = 'FN') DROP FUNCTION " & nomf
            Sql(vSql,, False, True)
            ' The function returns the sum of two FN_SALDO calls covering the twelve months before
            ' @MESACT. The first call covers year @ANO-1 from @MESACT to @WMES, and the second
            ' covers year @ANOF from month 1 to @MESF. For example, @MESACT=4 gives months 4 to 12
            ' of the prior year plus months 1 to 3 of @ANO. With @MESACT=1, @MESF wraps to 12 and
            ' @ANOF becomes @ANO-1, so the second call spans that whole year, while the first call
            ' gets end month 0. WITH ENCRYPTION stores the definition so its text cannot be read
            ' from the catalogue.
            vSql = "CREATE FUNCTION " & nomf & " (@CUE VARCHAR(10), @TIPO VARCHAR(1), @ANO INT, @MESACT INT) RETURNS DECIMAL(16,2) WITH ENCRYPTION " _
                & "AS BEGIN " _
                & " DECLARE @WMES INT, @SALDO DECIMAL(16,2), @ANOI INT, @ANOF INT, @MESI INT, @MESF INT " _
                & " SET @ANOI = @ANO - 1 " _
                & "SET @ANOF = @ANO " _
                & "SET @MESI = @MESACT " _
                & "SET @MESF = @MESACT - 1 " _
                & "IF @MESF = 0 " _
                & "BEGIN " _
                & "   SET @MESF = 12 " _
                & "   SET @ANOF = @ANOF - 1 " _
                & "END " _
                & " IF @MESI = 01 SET @WMES = 00 " _
                & "IF @MESI <> 01 SET @WMES = 12 " _
                & "SELECT @SALDO = DBO.FN_SALDO(@CUE,@TIPO,@ANOI,@MESI,@WMES,'N','N') + DBO.FN_SALDO(@CUE,@TIPO,@ANOF,01,@MESF,'N','N') " _
                & "RETURN @SALDO " _
                & "END "
            ' The function body is passed to Sql as one string. Parameters are named @CUE, @TIPO,
            ' @ANO and @MESACT, and the return type is DECIMAL(16,2).
            Sql(vSql,, False, True)
        End If

        ' MiVersion is advanced to the 511 value, so the next step, Version_511_512, starts from
        ' it.
        MiVersion = nver
        Sql("UPDATE VERSION SET VER = '" & nver & "'")
        ' The final label text confirms the new version once the VERSION row has been written.
        Abriendo.Text = "Nueva versión " & nver & " actualizada"
        Application.DoEvents()
    End Sub
End Class
