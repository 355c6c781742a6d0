' Upgrades the database one version step at a time, each Version_x_y sub applying the schema and
' parameter changes for one step. Every sub runs the same sequence: it derives the next version
' string from the shared MiVersion, stores an X-prefixed copy of the current version in VERSION,
' logs and shows progress on the Abriendo label, sends its ALTER, CREATE, INSERT or UPDATE
' statements through Sql, and then writes the new version to both MiVersion and VERSION. Each sub
' simply increments whatever MiVersion holds and never checks it against its own name. The calls
' must therefore come in ascending order, one per step, or a step's changes get recorded under the
' wrong number. SqlServer selects engine-specific statements in some steps, and Iniciando7 decides
' whether failing statements are skipped or end the step.
Partial Public Class FR_INICIO
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Adds a VARCHAR(12) column to each of five tables (CAR, PRO, CLI, AGE, DIE), one statement
    ''' per table. When Iniciando7 is true, a failure on one table does not stop the others.
    ''' </summary>
    Sub Version_245_246()

        Dim nuevaversion As String = ""
        ' Takes characters 3 to 5 of MiVersion as the step number and adds one. For a version made
        ' of two leading characters followed by '245', Val gives 245, septima is 246 and
        ' nuevaversion is those two characters plus '246'. A missing or non-numeric part makes Val
        ' return 0, so the new suffix is '001'. At 999 the result is 1000 and the string grows by
        ' one character.
        Dim septima As Integer = Val(Mid(MiVersion, 3, 3)) + 1
        nuevaversion = Mid(MiVersion, 1, 2) & Format(septima, "000")
        ' Marks the stored version with a leading X before any change runs. Only the last
        ' statement of the sub replaces it with the new number, so a step that stops part-way
        ' leaves the X-marked value in VERSION rather than either version number.
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)

        Depura("Actualizando versión " & MiVersion & " a " & nuevaversion & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & nuevaversion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        ' Lets the form repaint so the Abriendo message and wait cursor appear before the
        ' statements below hold the UI thread.
        Application.DoEvents()

        ' When Iniciando7 is true, any runtime error raised by the statements below is skipped and
        ' the step still records the new version. When it is false, the first error leaves the
        ' sub, so MiVersion keeps the old value and VERSION stays X-marked. The X update and the
        ' Depura call above are not covered by this handler.
        If Iniciando7 Then On Error Resume Next

        Dim sql_string As String


        sql_string = "ALTER TABLE CAR ADD BICCAR VARCHAR(12)"
        Sql(Arregla_Sql(sql_string), "", False, True)
        sql_string = "ALTER TABLE PRO ADD BICPRO VARCHAR(12)"
        Sql(Arregla_Sql(sql_string), "", False, True)
        sql_string = "ALTER TABLE CLI ADD BICCLI VARCHAR(12)"
        Sql(Arregla_Sql(sql_string), "", False, True)
        sql_string = "ALTER TABLE AGE ADD BICAGE VARCHAR(12)"
        Sql(Arregla_Sql(sql_string), "", False, True)
        sql_string = "ALTER TABLE DIE ADD BICDIE VARCHAR(12)"
        Sql(Arregla_Sql(sql_string), "", False, True)

        ' MiVersion is advanced before the final VERSION update, so the next step sub starts from
        ' this new number; the subs read only MiVersion and never reread VERSION.
        MiVersion = nuevaversion
        Sql("UPDATE VERSION SET VER = '" & nuevaversion & "'", "", False, True)
        ' The closing message drops the catalogue prefix shown at the start of the step.
        Abriendo.Text = "Nueva versión " & nuevaversion & " actualizada"
        Application.DoEvents()

    End Sub

    ''' <summary>
    ''' Adds the decimal column CA2ARL to ARL and fills it from CADARL, but only when the engine is
    ''' not SQL Server.
    ''' </summary>
    Sub Version_244_245()

        Dim nuevaversion As String = ""
        Dim septima As Integer = Val(Mid(MiVersion, 3, 3)) + 1
        nuevaversion = Mid(MiVersion, 1, 2) & Format(septima, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)

        Depura("Actualizando versión " & MiVersion & " a " & nuevaversion & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & nuevaversion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next

        Dim sql_string As String


        sql_string = "ALTER TABLE ARL ADD CA2ARL DECIMAL"
        Sql(Arregla_Sql(sql_string), "", False, True)
        If Not SqlServer Then
            ' Adds the month divided by 100 to the year, so on an engine whose / keeps the
            ' fraction, a CADARL in March 2021 gives 2021 + 3/100 = 2021.03. Rows where ISDATE is
            ' not 1 are left untouched, and under SQL Server this step fills no rows at all. The
            ' statement is sent as written, not through Arregla_Sql.
            Sql("UPDATE ARL SET CA2ARL = YEAR(CADARL) + ( MONTH(CADARL) / 100 ) WHERE ISDATE(CADARL) = 1", "", False, True)
        End If

        MiVersion = nuevaversion
        Sql("UPDATE VERSION SET VER = '" & nuevaversion & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & nuevaversion & " actualizada"
        Application.DoEvents()

    End Sub

    ''' <summary>
    ''' Adds PORROY to ROY and creates the ENTFARM table, keyed by its five-character code
    ''' CODENTFARM.
    ''' </summary>
    Sub Version_243_244()

        Dim nuevaversion As String = ""
        Dim septima As Integer = Val(Mid(MiVersion, 3, 3)) + 1
        nuevaversion = Mid(MiVersion, 1, 2) & Format(septima, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)

        Depura("Actualizando versión " & MiVersion & " a " & nuevaversion & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & nuevaversion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next

        Dim sql_string As String


        sql_string = "ALTER TABLE ROY ADD PORROY DECIMAL"
        Sql(Arregla_Sql(sql_string), "", False, True)

        sql_string = "CREATE TABLE ENTFARM ( CODENTFARM CHAR(5) NOT NULL, " & _
                " NOMENTFARM VARCHAR(50), PORENTFARM DECIMAL ) "
        Sql(Arregla_Sql(sql_string), "", False, True)
        ' The key is built per engine and sent without Arregla_Sql. SQL Server gets a clustered
        ' primary-key constraint named I_ENTFARM, and the other engine gets a unique index of the
        ' same name. Either way, a second row with the same CODENTFARM is refused.
        If SqlServer Then
            Sql("ALTER TABLE [ENTFARM] WITH NOCHECK ADD CONSTRAINT [I_ENTFARM] PRIMARY KEY CLUSTERED ([CODENTFARM]) ON [PRIMARY]", "", False, True)
        Else
            Sql("CREATE UNIQUE INDEX [I_ENTFARM] ON [ENTFARM]([CODENTFARM])", "", False, True)
        End If

        MiVersion = nuevaversion
        Sql("UPDATE VERSION SET VER = '" & nuevaversion & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & nuevaversion & " actualizada"
        Application.DoEvents()

    End Sub

    ''' <summary>
    ''' Adds the 65-character OBSDORTE column to DORTE, the only change in this step.
    ''' </summary>
    Sub Version_242_243()

        Dim nuevaversion As String = ""
        Dim septima As Integer = Val(Mid(MiVersion, 3, 3)) + 1
        nuevaversion = Mid(MiVersion, 1, 2) & Format(septima, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)

        Depura("Actualizando versión " & MiVersion & " a " & nuevaversion & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & nuevaversion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next

        Dim sql_string As String


        sql_string = "ALTER TABLE DORTE ADD OBSDORTE VARCHAR(65)"
        Sql(Arregla_Sql(sql_string), "", False, True)

        MiVersion = nuevaversion
        Sql("UPDATE VERSION SET VER = '" & nuevaversion & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & nuevaversion & " actualizada"
        Application.DoEvents()

    End Sub

    ''' <summary>
    ''' Seeds PAR with e-mail parameters, all under USUPAR 'XTODOS'. They cover the mail server, the
    ''' own address, the default attachment format, and one report file for each client and supplier
    ''' document type (quote, order, delivery note, invoice).
    ''' </summary>
    Sub Version_241_242()

        Dim nuevaversion As String = ""
        Dim septima As Integer = Val(Mid(MiVersion, 3, 3)) + 1
        nuevaversion = Mid(MiVersion, 1, 2) & Format(septima, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)

        Depura("Actualizando versión " & MiVersion & " a " & nuevaversion & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & nuevaversion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next

        ' These INSERT statements go to Sql as written, without Arregla_Sql, and nothing checks
        ' for rows that already exist. If one fails while Iniciando7 is true, the following
        ' inserts still run.
        Sql("INSERT INTO PAR (CODPAR,USUPAR,VALPAR,NOMPAR) VALUES ('EMASMTP','XTODOS','mail.servidor.com','Smtp usado para envío de mensajes')", "", False, True)
        Sql("INSERT INTO PAR (CODPAR,USUPAR,VALPAR,NOMPAR) VALUES ('EMAEMAIL','XTODOS','miemail@servidor.com','Mi dirección de e-mail')", "", False, True)
        Sql("INSERT INTO PAR (CODPAR,USUPAR,VALPAR,NOMPAR) VALUES ('EMAFORMAT','XTODOS','PDF','Formato por defecto para enviar documentos por e-mail')", "", False, True)
        Sql("INSERT INTO PAR (CODPAR,USUPAR,VALPAR,NOMPAR) VALUES ('EMAPRECLI','XTODOS','CRC_010.RPT','Formato presupuesto cliente para enviar por e-mail')", "", False, True)
        Sql("INSERT INTO PAR (CODPAR,USUPAR,VALPAR,NOMPAR) VALUES ('EMAPEDCLI','XTODOS','CPC_010.RPT','Formato pedido cliente para enviar por e-mail')", "", False, True)
        Sql("INSERT INTO PAR (CODPAR,USUPAR,VALPAR,NOMPAR) VALUES ('EMAALBCLI','XTODOS','CAC_010.RPT','Formato albarán cliente para enviar por e-mail')", "", False, True)
        Sql("INSERT INTO PAR (CODPAR,USUPAR,VALPAR,NOMPAR) VALUES ('EMAFACCLI','XTODOS','CFC_010.RPT','Formato factura cliente para enviar por e-mail')", "", False, True)
        Sql("INSERT INTO PAR (CODPAR,USUPAR,VALPAR,NOMPAR) VALUES ('EMAPREPRO','XTODOS','CRP_010.RPT','Formato presupuesto proveedor para enviar por e-mail')", "", False, True)
        Sql("INSERT INTO PAR (CODPAR,USUPAR,VALPAR,NOMPAR) VALUES ('EMAPEDPRO','XTODOS','CPP_010.RPT','Formato pedido proveedor para enviar por e-mail')", "", False, True)
        Sql("INSERT INTO PAR (CODPAR,USUPAR,VALPAR,NOMPAR) VALUES ('EMAALBPRO','XTODOS','CAP_010.RPT','Formato albarán proveedor para enviar por e-mail')", "", False, True)
        Sql("INSERT INTO PAR (CODPAR,USUPAR,VALPAR,NOMPAR) VALUES ('EMAFACPRO','XTODOS','CFP_010.RPT','Formato factura proveedor para enviar por e-mail')", "", False, True)

        MiVersion = nuevaversion
        Sql("UPDATE VERSION SET VER = '" & nuevaversion & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & nuevaversion & " actualizada"
        Application.DoEvents()

    End Sub

    ''' <summary>
    ''' Adds two decimal columns, MIFFPA and MIVFPA, to FPA in separate statements, so one can
    ''' succeed without the other.
    ''' </summary>
    Sub Version_240_241()

        Dim nuevaversion As String = ""
        Dim septima As Integer = Val(Mid(MiVersion, 3, 3)) + 1
        nuevaversion = Mid(MiVersion, 1, 2) & Format(septima, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)

        Depura("Actualizando versión " & MiVersion & " a " & nuevaversion & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & nuevaversion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next

        Dim sql_string As String


        sql_string = "ALTER TABLE FPA ADD MIFFPA DECIMAL"
        Sql(Arregla_Sql(sql_string), "", False, True)

        sql_string = "ALTER TABLE FPA ADD MIVFPA DECIMAL"
        Sql(Arregla_Sql(sql_string), "", False, True)

        MiVersion = nuevaversion
        Sql("UPDATE VERSION SET VER = '" & nuevaversion & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & nuevaversion & " actualizada"
        Application.DoEvents()

    End Sub

    ''' <summary>
    ''' Changes RE1.LIBRE1 to VARCHAR(50) and rewrites the description text of the COBFEC parameter.
    ''' </summary>
    Sub Version_239_240()

        Dim nuevaversion As String = ""
        Dim septima As Integer = Val(Mid(MiVersion, 3, 3)) + 1
        nuevaversion = Mid(MiVersion, 1, 2) & Format(septima, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)

        Depura("Actualizando versión " & MiVersion & " a " & nuevaversion & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & nuevaversion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next

        Dim sql_string As String


        sql_string = "ALTER TABLE RE1 ALTER COLUMN LIBRE1 VARCHAR(50)"
        Sql(Arregla_Sql(sql_string), "", False, True)

        ' Only NOMPAR changes here: the VALPAR already stored for COBFEC is kept, and the
        ' statement skips Arregla_Sql.
        Sql("UPDATE PAR SET NOMPAR = 'Fecha cobros defecto ( !HOY, @FEVCAR )' WHERE CODPAR = 'COBFEC'", "", False, True)

        MiVersion = nuevaversion
        Sql("UPDATE VERSION SET VER = '" & nuevaversion & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & nuevaversion & " actualizada"
        Application.DoEvents()

    End Sub

    ''' <summary>
    ''' Adds the decimal columns CUESALDES and UNIFABDES to DES, each in its own statement.
    ''' </summary>
    Sub Version_238_239()

        Dim nuevaversion As String = ""
        Dim septima As Integer = Val(Mid(MiVersion, 3, 3)) + 1
        nuevaversion = Mid(MiVersion, 1, 2) & Format(septima, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)

        Depura("Actualizando versión " & MiVersion & " a " & nuevaversion & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & nuevaversion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next

        Dim sql_string As String


        sql_string = "ALTER TABLE DES ADD CUESALDES DECIMAL"
        Sql(Arregla_Sql(sql_string), "", False, True)

        sql_string = "ALTER TABLE DES ADD UNIFABDES DECIMAL"
        Sql(Arregla_Sql(sql_string), "", False, True)

        MiVersion = nuevaversion
        Sql("UPDATE VERSION SET VER = '" & nuevaversion & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & nuevaversion & " actualizada"
        Application.DoEvents()

    End Sub

    ''' <summary>
    ''' Adds the fixed ten-character CUEDES column to DES, the only change in this step.
    ''' </summary>
    Sub Version_237_238()

        Dim nuevaversion As String = ""
        Dim septima As Integer = Val(Mid(MiVersion, 3, 3)) + 1
        nuevaversion = Mid(MiVersion, 1, 2) & Format(septima, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)

        Depura("Actualizando versión " & MiVersion & " a " & nuevaversion & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & nuevaversion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next

        Dim sql_string As String

        sql_string = "ALTER TABLE DES ADD CUEDES CHAR(10)"
        Sql(Arregla_Sql(sql_string), "", False, True)

        MiVersion = nuevaversion
        Sql("UPDATE VERSION SET VER = '" & nuevaversion & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & nuevaversion & " actualizada"
        Application.DoEvents()

    End Sub

    ''' <summary>
    ''' Adds PGAS1BCO to BCO and then sets it to 0 on every existing row.
    ''' </summary>
    Sub Version_236_237()

        Dim nuevaversion As String = ""
        Dim septima As Integer = Val(Mid(MiVersion, 3, 3)) + 1
        nuevaversion = Mid(MiVersion, 1, 2) & Format(septima, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)

        Depura("Actualizando versión " & MiVersion & " a " & nuevaversion & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & nuevaversion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next

        Dim sql_string As String


        sql_string = "ALTER TABLE BCO ADD PGAS1BCO DECIMAL"
        Sql(Arregla_Sql(sql_string), "", False, True)
        ' The ALTER gives no default, so without this update the BCO rows present at upgrade time
        ' would hold NULL in the new column. The UPDATE goes to Sql directly, without Arregla_Sql.
        Sql("UPDATE BCO SET PGAS1BCO = 0", "", False, True)

        MiVersion = nuevaversion
        Sql("UPDATE VERSION SET VER = '" & nuevaversion & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & nuevaversion & " actualizada"
        Application.DoEvents()

    End Sub

    ''' <summary>
    ''' Changes ETI.DIRETI to CHAR(50) through ALTER COLUMN, the only statement of this step.
    ''' </summary>
    Sub Version_235_236()

        Dim nuevaversion As String = ""
        Dim septima As Integer = Val(Mid(MiVersion, 3, 3)) + 1
        nuevaversion = Mid(MiVersion, 1, 2) & Format(septima, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)

        Depura("Actualizando versión " & MiVersion & " a " & nuevaversion & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & nuevaversion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next

        Dim sql_string As String


        sql_string = "ALTER TABLE ETI ALTER COLUMN DIRETI CHAR(50)"
        Sql(Arregla_Sql(sql_string), "", False, True)

        MiVersion = nuevaversion
        Sql("UPDATE VERSION SET VER = '" & nuevaversion & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & nuevaversion & " actualizada"
        Application.DoEvents()

    End Sub

    ''' <summary>
    ''' Adds a three-character SUFBCO column to BCO, fills it for existing rows, and renames the
    ''' description of the AMP parameter.
    ''' </summary>
    Sub Version_234_235()

        Dim nuevaversion As String = ""
        Dim septima As Integer = Val(Mid(MiVersion, 3, 3)) + 1
        nuevaversion = Mid(MiVersion, 1, 2) & Format(septima, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)

        Depura("Actualizando versión " & MiVersion & " a " & nuevaversion & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & nuevaversion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next

        Dim sql_string As String


        sql_string = "ALTER TABLE BCO ADD SUFBCO CHAR(3)"
        Sql(Arregla_Sql(sql_string), "", False, True)
        ' Gives every bank row present at upgrade time the suffix '000', so the new column holds a
        ' value instead of NULL.
        Sql("UPDATE BCO SET SUFBCO = '000'", "", False, True)

        ' Touches only the description text; the value stored for AMP is left as it was.
        Sql("UPDATE PAR SET NOMPAR = 'Ampliación en enlace contable' WHERE CODPAR = 'AMP'", "", False, True)

        MiVersion = nuevaversion
        Sql("UPDATE VERSION SET VER = '" & nuevaversion & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & nuevaversion & " actualizada"
        Application.DoEvents()

    End Sub

    ''' <summary>
    ''' Adds the one-character TIPIPRO column to PRO. As the earliest step here, the version it
    ''' records is the one Version_234_235 then increments.
    ''' </summary>
    Sub Version_233_234()

        Dim nuevaversion As String = ""
        Dim septima As Integer = Val(Mid(MiVersion, 3, 3)) + 1
        nuevaversion = Mid(MiVersion, 1, 2) & Format(septima, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)

        Depura("Actualizando versión " & MiVersion & " a " & nuevaversion & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & nuevaversion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next

        Dim sql_string As String


        sql_string = "ALTER TABLE PRO ADD TIPIPRO CHAR(1)"
        Sql(Arregla_Sql(sql_string), "", False, True)

        MiVersion = nuevaversion
        ' Recording the new number in VERSION is the last database call, so it runs only after
        ' every statement above has either succeeded or been skipped under Iniciando7.
        Sql("UPDATE VERSION SET VER = '" & nuevaversion & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & nuevaversion & " actualizada"
        Application.DoEvents()

    End Sub

End Class
