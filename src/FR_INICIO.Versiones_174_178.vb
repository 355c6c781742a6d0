' Upgrades a stored database schema and its configuration rows one version step at a time, each
' Version_ method moving from the version held in MiVersion to the next number. Every step runs in
' the same order: it derives the target version string, stamps the VERSION table with the current
' version prefixed by X, and shows progress on the Abriendo label. It then runs its schema and
' data statements through Sql, sets MiVersion and writes the new version to VERSION. The
' X-prefixed value stays in VERSION until that final UPDATE, so a step that stops part way leaves
' the marker behind. When Iniciando7 is true, On Error Resume Next lets a step skip statements
' that fail and still reach the version write.
Partial Public Class FR_INICIO
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Rebuilds the SEM01 to SEM10 rows of PAR and the whole CFGSEM table, using delete-then-insert
    ''' in both places so that a repeated run ends with the same rows instead of duplicates.
    ''' </summary>
    Sub Version_177_178()
        Dim El_Fichero As String
        Dim Nueva_Version As Integer

        ' Characters 3 to 5 of MiVersion hold the numeric part: if they are 177, Val gives 177 and
        ' the target becomes 178. If that text is not numeric, Val returns 0 and the target number
        ' becomes 1.
        Nueva_Version = Val(Mid(MiVersion, 3, 3)) + 1
        ' The first two characters are kept and the number is zero-padded to three digits, so 178
        ' stays "178" and 5 would become "005". A number of 1000 or more is written with all its
        ' digits and makes the string longer.
        El_Fichero = Mid(MiVersion, 1, 2) & Format(Nueva_Version, "000")

        ' The current version is stored with an X in front before any change runs, so until the
        ' UPDATE at the end of this method VERSION shows that this step started but has not
        ' completed.
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & El_Fichero & " " & Datos_Catalogo_Usuario(), False)

        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & El_Fichero & ". Espere..."
        ' The wait cursor and DoEvents let the label text repaint before the long run of blocking
        ' Sql calls begins.
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        ' A failing statement is skipped only when Iniciando7 is set. Otherwise any exception that
        ' reaches this method ends it before MiVersion and VERSION are moved on, leaving the X
        ' marker in place.
        If Iniciando7 Then On Error Resume Next

        ' Each SEM code is deleted before being inserted again below, so rerunning the step does
        ' not add duplicate rows to PAR.
        Sql("DELETE FROM PAR WHERE CODPAR = 'SEM01'", "", False, True)
        Sql("DELETE FROM PAR WHERE CODPAR = 'SEM02'", "", False, True)
        Sql("DELETE FROM PAR WHERE CODPAR = 'SEM03'", "", False, True)
        Sql("DELETE FROM PAR WHERE CODPAR = 'SEM04'", "", False, True)
        Sql("DELETE FROM PAR WHERE CODPAR = 'SEM05'", "", False, True)
        Sql("DELETE FROM PAR WHERE CODPAR = 'SEM06'", "", False, True)
        Sql("DELETE FROM PAR WHERE CODPAR = 'SEM07'", "", False, True)
        Sql("DELETE FROM PAR WHERE CODPAR = 'SEM08'", "", False, True)
        Sql("DELETE FROM PAR WHERE CODPAR = 'SEM09'", "", False, True)
        Sql("DELETE FROM PAR WHERE CODPAR = 'SEM10'", "", False, True)
        ' The VALPAR of each SEM row names a CODCFGSEM code inserted below. ENTREGAS and RECEPCION
        ' get CFGSEM rows but no SEM slot here.
        Sql("INSERT INTO PAR (USUPAR, CODPAR, VALPAR, NOMPAR) VALUES ('ADMIN','SEM01','COBROS','Semáforo 01')", "", False, True)
        Sql("INSERT INTO PAR (USUPAR, CODPAR, VALPAR, NOMPAR) VALUES ('ADMIN','SEM02','IMPORTECOB','Semáforo 02')", "", False, True)
        Sql("INSERT INTO PAR (USUPAR, CODPAR, VALPAR, NOMPAR) VALUES ('ADMIN','SEM03','DEVOLUCION','Semáforo 03')", "", False, True)
        Sql("INSERT INTO PAR (USUPAR, CODPAR, VALPAR, NOMPAR) VALUES ('ADMIN','SEM04','REMESAS','Semáforo 04')", "", False, True)
        Sql("INSERT INTO PAR (USUPAR, CODPAR, VALPAR, NOMPAR) VALUES ('ADMIN','SEM05','IMPORTEREM','Semáforo 05')", "", False, True)
        Sql("INSERT INTO PAR (USUPAR, CODPAR, VALPAR, NOMPAR) VALUES ('ADMIN','SEM06','PAGOS','Semáforo 06')", "", False, True)
        Sql("INSERT INTO PAR (USUPAR, CODPAR, VALPAR, NOMPAR) VALUES ('ADMIN','SEM07','IMPORTEPAG','Semáforo 07')", "", False, True)
        Sql("INSERT INTO PAR (USUPAR, CODPAR, VALPAR, NOMPAR) VALUES ('ADMIN','SEM08','PENDFAC','Semáforo 08')", "", False, True)
        Sql("INSERT INTO PAR (USUPAR, CODPAR, VALPAR, NOMPAR) VALUES ('ADMIN','SEM09','CONTABCLI','Semáforo 09')", "", False, True)
        Sql("INSERT INTO PAR (USUPAR, CODPAR, VALPAR, NOMPAR) VALUES ('ADMIN','SEM10','CONTABPRO','Semáforo 10')", "", False, True)

        ' The whole CFGSEM table is emptied first, so every existing row is removed, including any
        ' row whose code is not re-created below.
        Sql("DELETE FROM CFGSEM", "", False, True)
        ' Each CFGSEM row stores a SQL query that returns one number (a COUNT or a SUM), two
        ' threshold strings with the second higher than the first in every row, an action string
        ' and a short label. Quotes inside the stored query are doubled as ''X'' so the literal
        ' survives this INSERT.
        Sql("INSERT INTO CFGSEM (CODCFGSEM, DESCFGSEM, CONCFGSEM, AMACFGSEM, ROJCFGSEM, ACCCFGSEM, MENCFGSEM) VALUES ('COBROS', " & _
            "	'RECIBOS PENDIENTES', " & _
            "	'SELECT COUNT(*) FROM CAR WHERE ESTCAR < ''X''', " & _
            "	'400', " & _
            "	'500', " & _
            "	'(FUN-ABRE-PANTA=M-CO1|(BOT-BUSCAR))', " & _
            "	'Cobros pendientes')", "", False, True)
        Sql("INSERT INTO CFGSEM (CODCFGSEM, DESCFGSEM, CONCFGSEM, AMACFGSEM, ROJCFGSEM, ACCCFGSEM, MENCFGSEM) VALUES ('CONTABCLI', " & _
            "	'FACTURAS DE CLIENTE PENDIENTES DE ENLAZAR A CONTABILIDAD', " & _
            "	'SELECT COUNT(*) FROM CFC WHERE ESTCFC < ''X''', " & _
            "	'10', " & _
            "	'100', " & _
            "	'(FUN-ABRE-PANTA=U-CLI-CON|)', " & _
            "	'Contab. Clientes')", "", False, True)
        Sql("INSERT INTO CFGSEM (CODCFGSEM, DESCFGSEM, CONCFGSEM, AMACFGSEM, ROJCFGSEM, ACCCFGSEM, MENCFGSEM) VALUES ('CONTABPRO', " & _
            "	'FACTURAS DE PROVEED PENDIENTES DE ENLAZAR A CONTABILIDAD', " & _
            "	'SELECT COUNT(*) FROM CFP WHERE ESTCFP < ''X''', " & _
            "	'10', " & _
            "	'100', " & _
            "	'(FUN-ABRE-PANTA=U-PRO-CON|)', " & _
            "	'Contab. Proveed.')", "", False, True)
        Sql("INSERT INTO CFGSEM (CODCFGSEM, DESCFGSEM, CONCFGSEM, AMACFGSEM, ROJCFGSEM, ACCCFGSEM, MENCFGSEM) VALUES ('DEVOLUCION'," & _
            "	'DEVOLUCIONES', " & _
            "	'SELECT COUNT(*) FROM CAR WHERE ESTCAR = ''D''', " & _
            "	'10', " & _
            "	'100', " & _
            "	'(FUN-ABRE-PANTA=M-CAR|(BOT-HER-BUS)(FUN-ASIGNACION=ESTCAR|D)(BOT-HER-ACE))', " & _
            "	'Devoluciones')", "", False, True)
        ' The extra " " piece only adds whitespace between values and does not change the count of
        ' seven columns.
        Sql("INSERT INTO CFGSEM (CODCFGSEM, DESCFGSEM, CONCFGSEM, AMACFGSEM, ROJCFGSEM, ACCCFGSEM, MENCFGSEM) VALUES ('ENTREGAS', " & _
            " " & _
            "	'ENTREGA DE PEDIDOS PENDIENTE', " & _
            "	'SELECT COUNT(*) FROM CPC WHERE ESTCPC < ''X''', " & _
            "	'500', " & _
            "	'800', " & _
            "	'(FUN-ABRE-PANTA=M-CPC|(BOT-HER-BUS)(FUN-ASIGNACION=ESTCPC|<X)(BOT-HER-ACE))', " & _
            "	'Entrega pedidos')", "", False, True)
        Sql("INSERT INTO CFGSEM (CODCFGSEM, DESCFGSEM, CONCFGSEM, AMACFGSEM, ROJCFGSEM, ACCCFGSEM, MENCFGSEM) VALUES ('IMPORTECOB', " & _
            "	'IMPORTE TOTAL PENDIENTE DE COBRO', " & _
            "	'SELECT SUM(IMPCAR) FROM CAR WHERE ESTCAR < ''X''',   '10000','50000', " & _
            " " & _
            "	'(FUN-ABRE-PANTA=M-CAR|(BOT-HER-BUS)(FUN-ASIGNACION=ESTCAR|<X)(BOT-HER-ACE))', " & _
            "	'Importe cobros')", "", False, True)
        Sql("INSERT INTO CFGSEM (CODCFGSEM, DESCFGSEM, CONCFGSEM, AMACFGSEM, ROJCFGSEM, ACCCFGSEM, MENCFGSEM) VALUES ('IMPORTEPAG', " & _
            "	'IMPORTE TOTAL PENDIENTE DE PAGO', " & _
            "	'SELECT SUM(IMPCPR) FROM CPR WHERE ESTCPR < ''X''',   '10000','50000', " & _
            " " & _
            "	'(FUN-ABRE-PANTA=M-CPR|(BOT-HER-BUS)(FUN-ASIGNACION=ESTCPR|<X)(BOT-HER-ACE))', " & _
            "	'Importe pagos')", "", False, True)
        Sql("INSERT INTO CFGSEM (CODCFGSEM, DESCFGSEM, CONCFGSEM, AMACFGSEM, ROJCFGSEM, ACCCFGSEM, MENCFGSEM) VALUES ('IMPORTEREM', " & _
            "	'IMPORTE DE RECIBOS PENDIENTES DE SER REMESADOS', " & _
            "	'SELECT SUM(IMPCAR) FROM CAR WHERE ESTCAR = ''B''',   '10000','50000', " & _
            " " & _
            "	'(FUN-ABRE-PANTA=M-RE1|)', " & _
            "	'Importe remesar')", "", False, True)
        Sql("INSERT INTO CFGSEM (CODCFGSEM, DESCFGSEM, CONCFGSEM, AMACFGSEM, ROJCFGSEM, ACCCFGSEM, MENCFGSEM) VALUES ('PAGOS', " & _
            "	'PAGOS PENDIENTES', " & _
            "	'SELECT COUNT(*) FROM CPR WHERE ESTCPR < ''X''', " & _
            "	'300', " & _
            "	'700', " & _
            "	'(FUN-ABRE-PANTA=M-PA1|(BOT-BUSCAR))', " & _
            "	'Pagos pendientes')", "", False, True)
        Sql("INSERT INTO CFGSEM (CODCFGSEM, DESCFGSEM, CONCFGSEM, AMACFGSEM, ROJCFGSEM, ACCCFGSEM, MENCFGSEM) VALUES ('PENDFAC', " & _
            "	'ALBARANES PENDIENTES DE FACTURAR', " & _
            "	'SELECT COUNT(*) FROM CAC WHERE ESTCAC < ''X''', " & _
            "	'500', " & _
            "	'800', " & _
            "	'(FUN-ABRE-PANTA=U-DOC-ENL|(BOT-EALBFAC))', " & _
            "	'Pendiente facturar')", "", False, True)
        Sql("INSERT INTO CFGSEM (CODCFGSEM, DESCFGSEM, CONCFGSEM, AMACFGSEM, ROJCFGSEM, ACCCFGSEM, MENCFGSEM) VALUES ('RECEPCION', " & _
            "	'RECEPCIÓN DE PEDIDOS DE PROVEEDOR', " & _
            "	'SELECT COUNT(*) FROM CPP WHERE ESTCPP < ''X''', " & _
            "	'500', " & _
            "	'800', " & _
            "	'(FUN-ABRE-PANTA=M-CPP|(BOT-HER-BUS)(FUN-ASIGNACION=ESTCPP|<X)(BOT-HER-ACE))', " & _
            "	'Recepción pedidos')", "", False, True)
        Sql("INSERT INTO CFGSEM (CODCFGSEM, DESCFGSEM, CONCFGSEM, AMACFGSEM, ROJCFGSEM, ACCCFGSEM, MENCFGSEM) VALUES ('REMESAS', " & _
            "	'RECIBOS REMESADOS PENDIENTE DE CONTABILIZAR', " & _
            "	'SELECT COUNT(*) FROM CAR WHERE ESTCAR = ''R''', " & _
            "	'10', " & _
            "	'100', " & _
            "	'(FUN-ABRE-PANTA=U-REM-CON|)', " & _
            "	'Remesas contab.')", "", False, True)

        ' MiVersion is set to the target here, and a following step derives its own target from
        ' this value.
        MiVersion = El_Fichero

        ' Writing the plain version without the X marker is what records this step as complete.
        Sql("UPDATE VERSION SET VER = '" & El_Fichero & "'", "", False, True)

        Abriendo.Text = "Nueva versión " & El_Fichero & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Adds four CHAR(10) columns to CLI and creates the TXT table keyed uniquely on CODTXT. It
    ''' also swaps PRICDCTC in CDCTC for the date column FEFCDCTC and adds ALBDHO to DHO, filling it
    ''' for existing rows.
    ''' </summary>
    Sub Version_176_177()
        Dim El_Fichero As String
        Dim Nueva_Version As Integer

        Nueva_Version = Val(Mid(MiVersion, 3, 3)) + 1
        El_Fichero = Mid(MiVersion, 1, 2) & Format(Nueva_Version, "000")

        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & El_Fichero & " " & Datos_Catalogo_Usuario(), False)

        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & El_Fichero & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next

        ' Schema statements pass through Arregla_Sql before reaching Sql. Plain UPDATE, INSERT and
        ' DELETE statements and the bracketed index statement go to Sql unchanged.
        Sql(Arregla_Sql("ALTER TABLE CLI ADD TXRCLI CHAR(10)"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE CLI ADD TXPCLI CHAR(10)"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE CLI ADD TXACLI CHAR(10)"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE CLI ADD TXFCLI CHAR(10)"), "", False, True)

        Sql(Arregla_Sql("CREATE TABLE TXT ( " & _
                        "CODTXT CHAR(10), " & _
                        " TXTTXT MEMO " & _
                        ") "), "", False, True)
        ' The index can be built only after TXT exists. Because it is unique, a second row with
        ' the same CODTXT fails to insert.
        Sql("CREATE UNIQUE INDEX [I_TXT] ON [TXT]([CODTXT])", "", False, True)

        ' Dropping PRICDCTC discards its data, and nothing here copies that data into FEFCDCTC.
        Sql(Arregla_Sql("ALTER TABLE CDCTC DROP COLUMN PRICDCTC"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE CDCTC ADD FEFCDCTC DATE"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE DHO ADD ALBDHO CHAR(1)"), "", False, True)
        ' This runs after the ADD so that the column exists. With no WHERE clause, every DHO row
        ' present at this point gets 'S'.
        Sql("UPDATE DHO SET ALBDHO = 'S'", "", False, True)

        MiVersion = El_Fichero

        Sql("UPDATE VERSION SET VER = '" & El_Fichero & "'", "", False, True)

        Abriendo.Text = "Nueva versión " & El_Fichero & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Adds date, code and integer columns to several tables, then sets CARCFGRAM to 'N' for the
    ''' CFGRAM rows whose FICCFGRAM is FA1 to FA6.
    ''' </summary>
    Sub Version_175_176()
        Dim El_Fichero As String
        Dim Nueva_Version As Integer

        Nueva_Version = Val(Mid(MiVersion, 3, 3)) + 1
        El_Fichero = Mid(MiVersion, 1, 2) & Format(Nueva_Version, "000")

        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & El_Fichero & " " & Datos_Catalogo_Usuario(), False)

        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & El_Fichero & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next
        Sql(Arregla_Sql("ALTER TABLE AGC ADD FELAGC DATE"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE AGE ADD FEAAGE DATE"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE AGE ADD FEBAGE DATE"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE PRO ADD CCOPRO CHAR(10)"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE ART ADD PACART CHAR(3)"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE DRC ADD PacDrc CHAR(4)"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE DPC ADD PacDpc CHAR(4)"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE DAC ADD PacDac CHAR(4)"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE DFC ADD PacDfc CHAR(4)"), "", False, True)
        ' AG2DIE to AG6DIE are added in five separate statements, so under Resume Next a failure
        ' on one does not stop the others.
        Sql(Arregla_Sql("ALTER TABLE DIE ADD AG2DIE INT"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE DIE ADD AG3DIE INT"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE DIE ADD AG4DIE INT"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE DIE ADD AG5DIE INT"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE DIE ADD AG6DIE INT"), "", False, True)

        ' Rows whose FICCFGRAM is not FA1 to FA6 are left unchanged, and a code with no matching
        ' row simply updates nothing.
        Sql("UPDATE CFGRAM SET CARCFGRAM = 'N' WHERE FICCFGRAM = 'FA1'", "", False, True)
        Sql("UPDATE CFGRAM SET CARCFGRAM = 'N' WHERE FICCFGRAM = 'FA2'", "", False, True)
        Sql("UPDATE CFGRAM SET CARCFGRAM = 'N' WHERE FICCFGRAM = 'FA3'", "", False, True)
        Sql("UPDATE CFGRAM SET CARCFGRAM = 'N' WHERE FICCFGRAM = 'FA4'", "", False, True)
        Sql("UPDATE CFGRAM SET CARCFGRAM = 'N' WHERE FICCFGRAM = 'FA5'", "", False, True)
        Sql("UPDATE CFGRAM SET CARCFGRAM = 'N' WHERE FICCFGRAM = 'FA6'", "", False, True)

        MiVersion = El_Fichero

        Sql("UPDATE VERSION SET VER = '" & El_Fichero & "'", "", False, True)

        Abriendo.Text = "Nueva versión " & El_Fichero & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Adds ISNART and a binary column IMAART to ART, choosing the column type by the database
    ''' engine in use.
    ''' </summary>
    Sub Version_174_175()
        Dim El_Fichero As String
        Dim Nueva_Version As Integer

        Nueva_Version = Val(Mid(MiVersion, 3, 3)) + 1
        El_Fichero = Mid(MiVersion, 1, 2) & Format(Nueva_Version, "000")

        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & El_Fichero & " " & Datos_Catalogo_Usuario(), False)

        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & El_Fichero & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next
        Sql(Arregla_Sql("ALTER TABLE ART ADD ISNART CHAR(1)"), "", False, True)
        ' SqlServer selects the type name: IMAGE when it is true, OLEOBJECT otherwise. Both
        ' statements still pass through Arregla_Sql.
        If SqlServer Then
            Sql(Arregla_Sql("ALTER TABLE ART ADD IMAART IMAGE"), "", False, True)
        Else
            Sql(Arregla_Sql("ALTER TABLE ART ADD IMAART OLEOBJECT"), "", False, True)
        End If

        ' As in the other steps, the in-memory version moves on first and then the database copy
        ' is written without the X marker.
        MiVersion = El_Fichero

        Sql("UPDATE VERSION SET VER = '" & El_Fichero & "'", "", False, True)

        Abriendo.Text = "Nueva versión " & El_Fichero & " actualizada"
        Application.DoEvents()
    End Sub

End Class
