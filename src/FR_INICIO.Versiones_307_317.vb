' Database upgrade steps, one public method per version step, each raising the stored version
' number by one. Every method uses the same frame. It derives the next version from the shared
' MiVersion, marks the VERSION table with an X-prefixed current number, and shows progress on the
' Abriendo label. It then runs its statements through Sql, usually after Arregla_Sql, and finally
' stores the new number in both MiVersion and VERSION. The target comes from MiVersion, not from
' the method name, so each call adds exactly one to whatever MiVersion holds, and the steps must
' be called one at a time in ascending order.
Imports System.Media
Partial Public Class FR_INICIO
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Adds two CFGSEM rows and a TVIAGV column to AGV, then records the next version.
    ''' </summary>
    Public Sub Version_316_317()
        ' Characters 3 to 5 of MiVersion hold the step number. For a MiVersion of "12316", Mid
        ' gives "316", Val gives 316 and Pos becomes 317. A non-numeric slice makes Val return 0,
        ' so Pos becomes 1.
        Dim Pos As Integer = Val(Mid(MiVersion, 3, 3)) + 1
        ' Keeps the first two characters and pads Pos to three digits, so the example yields
        ' "12317". A Pos of 1000 or more formats to four digits and lengthens the string.
        Dim VersionNueva As String = Mid(MiVersion, 1, 2) & Format(Pos, "000")
        ' The X-marked value stays in VERSION until the final UPDATE of the method runs, so a step
        ' that stops partway leaves the marked old number rather than the new one.
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")
        Depura("Actualizando versión " & MiVersion & " a " & VersionNueva & " " & Datos_Catalogo_Usuario)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & VersionNueva & ". Espere..."
        ' The wait cursor and DoEvents let the label repaint before the SQL work holds the UI
        ' thread; nothing in this method restores the cursor.
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        ' Only when Iniciando7 is True are runtime errors skipped, from here to the end of the
        ' method; otherwise an error leaves the method before the new version is written.
        If Iniciando7 Then On Error Resume Next
        Dim S As String

        ' Añadir aquí las actualizaciones de SQL
        Sql("INSERT INTO CFGSEM (CODCFGSEM, DESCFGSEM, CONCFGSEM, AMACFGSEM, ROJCFGSEM, ACCCFGSEM, MENCFGSEM) VALUES ('PEDCLIRET',    'PEDIDOS PENDIENTES MÁS DE X DÍAS',     'SELECT COUNT(*) FROM CPC WHERE ESTCPC < ''X'' AND DATEDIFF(DAY,FECCPC,GETDATE()) > 30',	    '5',	'100',	'(FUN-ABRE-PANTA=M-CPC|(BOT-HER-BUS)(FUN-ASIGNACION=ESTCPC|<X)(FUN-ASIGNACION=FECCPC|<(FUN-CALC-FECHA=!HOY|-|30))(BOT-HER-ACE))',	                                        'Pedidos retraso')",,, True)
        ' Like the row inserted just above, this CFGSEM row pairs a count query with the values
        ' '5' and '100' and an action string. Here the query counts CAR rows with ESTCAR below 'X'
        ' whose FEVCAR is more than 60 days old; the row above uses FECCPC on CPC with 30 days.
        ' Doubled quotes escape the quote inside the SQL literal.
        Sql("INSERT INTO CFGSEM (CODCFGSEM, DESCFGSEM, CONCFGSEM, AMACFGSEM, ROJCFGSEM, ACCCFGSEM, MENCFGSEM) VALUES ('COBROSRET',    'COBROS PENDIENTES MÁS DE X DÍAS',      'SELECT COUNT(*) FROM CAR WHERE ESTCAR < ''X'' AND DATEDIFF(DAY,FEVCAR,GETDATE()) > 60',	    '5',	'100',	'(FUN-ABRE-PANTA=M-CAR|(BOT-HER-BUS)(FUN-ASIGNACION=ESTCAR|<X)(FUN-ASIGNACION=FEVCAR|<(FUN-CALC-FECHA=!HOY|-|60))(BOT-HER-ACE))',	                                        'Cobros retraso')",,, True)
        S = "ALTER TABLE AGV ADD TVIAGV CHAR(1)"
        ' The outcome of this ALTER is not inspected before the version is recorded.
        Sql(Arregla_Sql(S),,, True)


        ' Cambiar aquí el número de versión por el de la actualización
        MiVersion = VersionNueva
        ' Because this write comes last, VERSION loses its X mark only after every statement above
        ' has been issued.
        Sql("UPDATE VERSION SET VER = '" & VersionNueva & "'",,, True)
        ' Fin de actualizaciones
        Abriendo.Text = "Nueva versión " & VersionNueva & " actualizada"
        ' Lets the completion text show before control returns to the caller.
        Application.DoEvents()
    End Sub
    ''' <summary>
    ''' Adds nine columns to AGV, one ALTER per call, with no result checked between them.
    ''' </summary>
    Public Sub Version_315_316()
        Dim Pos As Integer = Val(Mid(MiVersion, 3, 3)) + 1
        Dim VersionNueva As String = Mid(MiVersion, 1, 2) & Format(Pos, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")
        Depura("Actualizando versión " & MiVersion & " a " & VersionNueva & " " & Datos_Catalogo_Usuario)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & VersionNueva & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next
        Dim S As String

        ' Añadir aquí las actualizaciones de SQL
        S = "ALTER TABLE AGV ADD RZSCLIAGV VARCHAR(50)"
        Sql(Arregla_Sql(S),,, True)
        S = "ALTER TABLE AGV ADD CIFCLIAGV VARCHAR(20)"
        Sql(Arregla_Sql(S),,, True)
        S = "ALTER TABLE AGV ADD NOMCLIAGV VARCHAR(50)"
        Sql(Arregla_Sql(S),,, True)
        S = "ALTER TABLE AGV ADD DIRCLIAGV VARCHAR(50)"
        Sql(Arregla_Sql(S),,, True)
        S = "ALTER TABLE AGV ADD POBCLIAGV VARCHAR(35)"
        Sql(Arregla_Sql(S),,, True)
        ' CPOCLIAGV is fixed-width CHAR(8), unlike the VARCHAR columns around it, so shorter
        ' stored values are padded with spaces.
        S = "ALTER TABLE AGV ADD CPOCLIAGV CHAR(8)"
        Sql(Arregla_Sql(S),,, True)
        S = "ALTER TABLE AGV ADD TELCLIAGV VARCHAR(15)"
        Sql(Arregla_Sql(S),,, True)
        S = "ALTER TABLE AGV ADD TE1CLIAGV VARCHAR(15)"
        Sql(Arregla_Sql(S),,, True)
        S = "ALTER TABLE AGV ADD TEXCLIAGV VARCHAR(15)"
        Sql(Arregla_Sql(S),,, True)


        ' Cambiar aquí el número de versión por el de la actualización
        MiVersion = VersionNueva
        Sql("UPDATE VERSION SET VER = '" & VersionNueva & "'",,, True)
        ' Fin de actualizaciones
        Abriendo.Text = "Nueva versión " & VersionNueva & " actualizada"
        Application.DoEvents()
    End Sub
    ''' <summary>
    ''' Redefines six PRA columns as DECIMAL, one ALTER COLUMN per call, with no result check
    ''' between them.
    ''' </summary>
    Public Sub Version_314_315()
        Dim Pos As Integer = Val(Mid(MiVersion, 3, 3)) + 1
        Dim VersionNueva As String = Mid(MiVersion, 1, 2) & Format(Pos, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")
        Depura("Actualizando versión " & MiVersion & " a " & VersionNueva & " " & Datos_Catalogo_Usuario)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & VersionNueva & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next
        Dim S As String

        ' Añadir aquí las actualizaciones de SQL
        S = "ALTER TABLE PRA ALTER COLUMN DT1PRA DECIMAL"
        ' DECIMAL written without precision or scale takes the engine's default for both.
        Sql(Arregla_Sql(S),,, True)
        S = "ALTER TABLE PRA ALTER COLUMN DT2PRA DECIMAL"
        Sql(Arregla_Sql(S),,, True)
        S = "ALTER TABLE PRA ALTER COLUMN DT3PRA DECIMAL"
        Sql(Arregla_Sql(S),,, True)
        S = "ALTER TABLE PRA ALTER COLUMN NETPRA DECIMAL"
        Sql(Arregla_Sql(S),,, True)
        S = "ALTER TABLE PRA ALTER COLUMN CAIPRA DECIMAL"
        Sql(Arregla_Sql(S),,, True)
        S = "ALTER TABLE PRA ALTER COLUMN CAFPRA DECIMAL"
        Sql(Arregla_Sql(S),,, True)

        ' Cambiar aquí el número de versión por el de la actualización
        MiVersion = VersionNueva
        ' Unlike most neighbouring steps, this final UPDATE is called with only the statement
        ' argument.
        Sql("UPDATE VERSION SET VER = '" & VersionNueva & "'")
        ' Fin de actualizaciones
        Abriendo.Text = "Nueva versión " & VersionNueva & " actualizada"
        Application.DoEvents()
    End Sub
    ''' <summary>
    ''' Makes sure USU holds a user row with code TAREAS, inserting it only when missing.
    ''' </summary>
    Public Sub Version_313_314()
        Dim Pos As Integer = Val(Mid(MiVersion, 3, 3)) + 1
        Dim VersionNueva As String = Mid(MiVersion, 1, 2) & Format(Pos, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")
        Depura("Actualizando versión " & MiVersion & " a " & VersionNueva & " " & Datos_Catalogo_Usuario)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & VersionNueva & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next

        ' Añadir aquí las actualizaciones de SQL
        Dim Tbl As DataSet
        ' Looking the row up first means rerunning this step does not insert a second TAREAS user.
        Tbl = Sel("SELECT * FROM USU WHERE CODUSU = 'TAREAS'")
        If Tbl.Tables(0).Rows.Count = 0 Then
            ' New_row supplies a row shaped for USU; only the code, name and password fields are
            ' filled here.
            Dim Reg As DataRow = New_row("USU")
            Reg.Item("CODUSU") = "TAREAS"
            Reg.Item("NOMUSU") = "TAREAS PROGRAMADAS"
            Reg.Item("PASUSU") = "TAREAS"
            ' QuitarNulos is applied to the row before Graba writes it into USU.
            QuitarNulos(Reg)
            Graba("USU", Reg)
        End If

        ' Cambiar aquí el número de versión por el de la actualización
        MiVersion = VersionNueva
        Sql("UPDATE VERSION SET VER = '" & VersionNueva & "'")
        ' Fin de actualizaciones
        Abriendo.Text = "Nueva versión " & VersionNueva & " actualizada"
        Application.DoEvents()
    End Sub
    ''' <summary>
    ''' Adds two ACOM columns, returning early according to Fallo.
    ''' </summary>
    Public Sub Version_312_313()
        Dim Pos As Integer = Val(Mid(MiVersion, 3, 3)) + 1
        Dim VersionNueva As String = Mid(MiVersion, 1, 2) & Format(Pos, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")
        Depura("Actualizando versión " & MiVersion & " a " & VersionNueva & " " & Datos_Catalogo_Usuario)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & VersionNueva & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next
        Dim S As String
        ' Fallo is passed to Sql and read back after each call.
        Dim Fallo As Boolean

        ' Añadir aquí las actualizaciones de SQL
        S = "ALTER TABLE ACOM ADD FEEACOM DATETIME"
        Sql(Arregla_Sql(S),, Fallo, True)
        ' Execution continues only while Fallo is True after the call. When it comes back False,
        ' the method returns without writing the new version, and VERSION keeps the X-marked
        ' number.
        If Not Fallo Then Exit Sub
        S = "ALTER TABLE ACOM ADD HOEACOM DECIMAL"
        Sql(Arregla_Sql(S),, Fallo, True)
        ' The same test follows the second ALTER, so both calls must leave Fallo True for the
        ' version to advance.
        If Not Fallo Then Exit Sub

        ' Cambiar aquí el número de versión por el de la actualización
        MiVersion = VersionNueva
        Sql("UPDATE VERSION SET VER = '" & VersionNueva & "'",,, True)
        ' Fin de actualizaciones
        Abriendo.Text = "Nueva versión " & VersionNueva & " actualizada"
        Application.DoEvents()
    End Sub
    ''' <summary>
    ''' Creates table ACOM and gives it a two-column key on AGEACOM and FICACOM.
    ''' </summary>
    Public Sub Version_311_312()
        Dim Pos As Integer = Val(Mid(MiVersion, 3, 3)) + 1
        Dim VersionNueva As String = Mid(MiVersion, 1, 2) & Format(Pos, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")
        Depura("Actualizando versión " & MiVersion & " a " & VersionNueva & " " & Datos_Catalogo_Usuario)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & VersionNueva & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next
        Dim S As String
        Dim Fallo As Boolean

        ' Añadir aquí las actualizaciones de SQL
        S = "CREATE TABLE ACOM ( AGEACOM INTEGER NOT NULL ,  FICACOM CHAR(6) NOT NULL ,  DATACOM VARCHAR(10) ,  RECACOM CHAR(1) ,  NREACOM CHAR(1) ,  FECACOM DATETIME ,  HORACOM DECIMAL )  "
        Sql(Arregla_Sql(S),, Fallo, True)
        ' Only when Fallo is True after the CREATE does the method go on to build the key.
        If Not Fallo Then Exit Sub
        If SqlServer Then
            ' On SQL Server the pair becomes a clustered primary key, and WITH NOCHECK skips
            ' validating rows already in the table.
            Sql("ALTER TABLE [ACOM] WITH NOCHECK ADD CONSTRAINT [I_ACOM] PRIMARY KEY CLUSTERED ([AGEACOM],[FICACOM]) ON [PRIMARY]")
        Else
            ' Other engines get a unique index with the same name over the same two columns
            ' instead.
            Sql("CREATE UNIQUE INDEX [I_ACOM] ON [ACOM]([AGEACOM],[FICACOM])")
        End If

        ' Cambiar aquí el número de versión por el de la actualización
        MiVersion = VersionNueva
        Sql("UPDATE VERSION SET VER = '" & VersionNueva & "'",,, True)
        ' Fin de actualizaciones
        Abriendo.Text = "Nueva versión " & VersionNueva & " actualizada"
        Application.DoEvents()
    End Sub
    ''' <summary>
    ''' Adds an ALMETX integer column to ETX.
    ''' </summary>
    Public Sub Version_310_311()
        Dim Pos As Integer = Val(Mid(MiVersion, 3, 3)) + 1
        Dim VersionNueva As String = Mid(MiVersion, 1, 2) & Format(Pos, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")
        Depura("Actualizando versión " & MiVersion & " a " & VersionNueva & " " & Datos_Catalogo_Usuario)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & VersionNueva & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next
        Dim S As String
        Dim Fallo As Boolean

        ' Añadir aquí las actualizaciones de SQL
        S = "ALTER TABLE ETX ADD ALMETX INT"
        Sql(Arregla_Sql(S),, Fallo, True)
        ' A False Fallo ends the step here, before the version changes.
        If Not Fallo Then Exit Sub

        ' Cambiar aquí el número de versión por el de la actualización
        MiVersion = VersionNueva
        Sql("UPDATE VERSION SET VER = '" & VersionNueva & "'",,, True)
        ' Fin de actualizaciones
        Abriendo.Text = "Nueva versión " & VersionNueva & " actualizada"
        Application.DoEvents()
    End Sub
    ''' <summary>
    ''' Replaces the DAS check constraint on SQL Server only; other engines just advance the
    ''' version.
    ''' </summary>
    Public Sub Version_309_310()
        Dim Pos As Integer = Val(Mid(MiVersion, 3, 3)) + 1
        Dim VersionNueva As String = Mid(MiVersion, 1, 2) & Format(Pos, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")
        Depura("Actualizando versión " & MiVersion & " a " & VersionNueva & " " & Datos_Catalogo_Usuario)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & VersionNueva & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next

        If SqlServer Then
            ' OBJECT_ID with type 'C' finds an existing check constraint of that name. The drop
            ' therefore runs only when one is present, and the add below cannot collide with an
            ' older copy.
            Sql("IF OBJECT_ID('DAS_RESTRICCIONES','C') IS NOT NULL ALTER TABLE DAS DROP CONSTRAINT DAS_RESTRICCIONES")
            ' WITH NOCHECK adds the rule without testing existing DAS rows. Rows written
            ' afterwards need TIPDAS and CUEDAS to sort after '' and ASIDAS above 0.
            Dim ConstraintSQL As String = "ALTER TABLE DAS WITH NOCHECK ADD CONSTRAINT DAS_RESTRICCIONES CHECK (TIPDAS > '' AND ASIDAS > 0 AND CUEDAS > '')"
            Sql(ConstraintSQL,,, True)
        End If
        ' Cambiar aquí el número de versión por el de la actualización
        MiVersion = VersionNueva
        Sql("UPDATE VERSION SET VER = '" & VersionNueva & "'",,, True)
        ' Fin de actualizaciones
        Abriendo.Text = "Nueva versión " & VersionNueva & " actualizada"
        Application.DoEvents()
    End Sub
    ''' <summary>
    ''' Creates the MESES table and fills it with twelve month names numbered 1 to 12.
    ''' </summary>
    Public Sub Version_308_309()
        Dim Pos As Integer = Val(Mid(MiVersion, 3, 3)) + 1
        Dim VersionNueva As String = Mid(MiVersion, 1, 2) & Format(Pos, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")
        Depura("Actualizando versión " & MiVersion & " a " & VersionNueva & " " & Datos_Catalogo_Usuario)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & VersionNueva & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next

        Dim S As String
        Dim Fallo As Boolean
        ' CODMES is TINYINT, whose 0 to 255 range covers the month numbers.
        S = Arregla_Sql("CREATE TABLE MESES (CODMES TINYINT, NOMMES CHAR(10))")
        Sql(S,, Fallo, True)
        ' Each of the thirteen statements here is followed by the same Fallo test. The method
        ' returns at the first call that leaves Fallo False, which can leave MESES with only some
        ' months and the version unchanged.
        If Not Fallo Then Exit Sub
        S = Arregla_Sql("INSERT INTO MESES VALUES (1, 'Enero')")
        Sql(S,, Fallo, True)
        If Not Fallo Then Exit Sub
        S = Arregla_Sql("INSERT INTO MESES VALUES (2, 'Febrero')")
        Sql(S,, Fallo, True)
        If Not Fallo Then Exit Sub
        S = Arregla_Sql("INSERT INTO MESES VALUES (3, 'Marzo')")
        Sql(S,, Fallo, True)
        If Not Fallo Then Exit Sub
        S = Arregla_Sql("INSERT INTO MESES VALUES (4, 'Abril')")
        Sql(S,, Fallo, True)
        If Not Fallo Then Exit Sub
        S = Arregla_Sql("INSERT INTO MESES VALUES (5, 'Mayo')")
        Sql(S,, Fallo, True)
        If Not Fallo Then Exit Sub
        S = Arregla_Sql("INSERT INTO MESES VALUES (6, 'Junio')")
        Sql(S,, Fallo, True)
        If Not Fallo Then Exit Sub
        S = Arregla_Sql("INSERT INTO MESES VALUES (7, 'Julio')")
        Sql(S,, Fallo, True)
        If Not Fallo Then Exit Sub
        S = Arregla_Sql("INSERT INTO MESES VALUES (8, 'Agosto')")
        Sql(S,, Fallo, True)
        If Not Fallo Then Exit Sub
        S = Arregla_Sql("INSERT INTO MESES VALUES (9, 'Septiembre')")
        Sql(S,, Fallo, True)
        If Not Fallo Then Exit Sub
        S = Arregla_Sql("INSERT INTO MESES VALUES (10, 'Octubre')")
        Sql(S,, Fallo, True)
        If Not Fallo Then Exit Sub
        S = Arregla_Sql("INSERT INTO MESES VALUES (11, 'Noviembre')")
        Sql(S,, Fallo, True)
        If Not Fallo Then Exit Sub
        S = Arregla_Sql("INSERT INTO MESES VALUES (12, 'Diciembre')")
        Sql(S,, Fallo, True)
        ' Only after the December insert passes its Fallo test is the new version written.
        If Not Fallo Then Exit Sub

        ' Cambiar aquí el número de versión por el de la actualización
        MiVersion = VersionNueva
        Sql("UPDATE VERSION SET VER = '" & VersionNueva & "'")
        ' Fin de actualizaciones
        Abriendo.Text = "Nueva versión " & VersionNueva & " actualizada"
        Application.DoEvents()
    End Sub
    ''' <summary>
    ''' Warns the user, then rewrites the ERDATOSCAR parameter in PAR.
    ''' </summary>
    Public Sub Version_307_308()
        Dim Pos As Integer = Val(Mid(MiVersion, 3, 3)) + 1
        Dim VersionNueva As String = Mid(MiVersion, 1, 2) & Format(Pos, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")
        Depura("Actualizando versión " & MiVersion & " a " & VersionNueva & " " & Datos_Catalogo_Usuario)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & VersionNueva & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next
        ' MsgBox blocks until the user dismisses it, so the update starts only after
        ' acknowledgement. Chr(13) splits the message into two lines.
        MsgBox("*** AVISO *** Esta actualización puede tardar algunos minutos" & Chr(13) & "Espere a que termine y no la interrumpa en ningún caso. Puede tardar bastante tiempo")

        ' As an UPDATE, this changes nothing when PAR has no ERDATOSCAR row. The new value is a
        ' comma-separated list of fifteen CAR column names.
        Sql("UPDATE PAR SET VALPAR = 'DOCCAR,TIPCAR,CDCCAR,NRCCAR,FECCAR,FPACAR,FEVCAR,IMPCAR,ESTCAR,CLICAR,LIQCAR,FLICAR,SRECAR,UFMCAR,AGECAR' WHERE CODPAR = 'ERDATOSCAR'",,, True)

        ' Cambiar aquí el número de versión por el de la actualización
        MiVersion = VersionNueva
        ' The new version is recorded whether or not the PAR row existed.
        Sql("UPDATE VERSION SET VER = '" & VersionNueva & "'",,, True)
        ' Fin de actualizaciones
        Abriendo.Text = "Nueva versión " & VersionNueva & " actualizada"
        Application.DoEvents()
    End Sub


End Class
