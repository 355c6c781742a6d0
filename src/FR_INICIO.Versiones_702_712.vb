' Upgrades the database schema one version at a time, with one routine per step from 702→703 up to
' 711→712. Each routine derives its target version from the shared MiVersion field, marks the
' VERSION table as in progress, and runs its SQL through Datos. Some statements run only when
' SqlServer is set, and others are adapted with Arregla_Sql. It then writes the new version to
' VERSION and to MiVersion. Because each step reads MiVersion as the previous step left it, the
' steps must run in ascending order, one after another.
Partial Public Class FR_INICIO
    Inherits System.Windows.Forms.Form

#Region ""

    ' FUNCIONES ACTUALIZACIÓN DE VERSIONES DE LA BASE DE DATOS *************************
    Sub Version_711_712()
        ' PASO DE VERSION 711 A 712 1-03-2019
        ' ********************************
        Dim Pasos As Integer, Mi_Sql As String, MiVer As String, Respuesta As DataSet, Regis As Boolean
        ' MiVersion is read as two leading characters plus a three-digit counter. For a value such
        ' as "07711", Mid(…,3,3) gives "711", Pasos becomes 712, and MiVer is rebuilt as "07" &
        ' "712" = "07712". The same derivation opens every step below.
        Pasos = Val(Mid(MiVersion, 3, 3)) + 1
        MiVer = Mid(MiVersion, 1, 2) & Format(Pasos, "000")

        ' The stored version is prefixed with 'X' before any change is made. It is replaced by the
        ' plain MiVer only at the end of the step, so a step that stops partway leaves a marked
        ' value that matches no finished version.
        Mi_Sql = "UPDATE VERSION SET VER = 'X" & MiVersion & "'" : Datos.Sql(Mi_Sql, , , True)
        ' Depura records which step is running and for which catalog and user, before any schema
        ' change is attempted.
        Depura("Actualizando versión " & MiVersion & " a " & MiVer & " " & Datos.Datos_Catalogo_Usuario, False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiVer & ". Espere..."
        ' DoEvents lets the status label and wait cursor repaint before the blocking SQL calls
        ' that follow.
        Cursor.Current = Cursors.WaitCursor : Application.DoEvents()
        ' Errors are ignored only while Iniciando7 is set. In that case a failing statement, such
        ' as adding a column that already exists, is skipped, and the step still reaches the final
        ' version update. Without the flag, the first error leaves the routine before the new
        ' version is written.
        If Iniciando7 Then On Error Resume Next

        ' The row count of DASBOR decides whether to warn the user first. The DELETE and the
        ' trigger below touch this table, so above 100000 rows a blocking message box asks the
        ' user not to interrupt the step.
        Mi_Sql = "SELECT COUNT(*) FROM DASBOR" : Respuesta = Datos.Sel(Mi_Sql)
        If Respuesta.Tables(0).Rows(0).Item(0) > 100000 Then MsgBox(MiVersion & " ---> " & MiVer & " *** AVISO *** Esta actualización conlleva operaciones con gran volumen de datos " & vbCr & "Espere a que termine y no la interrumpa en ningún caso. Puede tardar bastante tiempo." & vbCr & vbCr & "                 *** Pulse intro para continuar ***")

        ' SP_BINDEFAULT binds the DEF_N default to CFP.SUSONCFP. This call runs only on SQL Server.
        If SqlServer Then
            Mi_Sql = "exec SP_BINDEFAULT DEF_N,'CFP.SUSONCFP'" : Datos.Sql(Mi_Sql, , , True)
        End If


        ' These five columns hold the new account, sign, amount and date of a changed DAS line,
        ' plus a date taken from CAS. The trigger created below inserts into them, so they are
        ' added before the trigger is created.
        Mi_Sql = Arregla_Sql("ALTER TABLE DASBOR ADD CUENDASBOR CHAR(10)") : Datos.Sql(Mi_Sql, , , True)
        Mi_Sql = Arregla_Sql("ALTER TABLE DASBOR ADD COANDASBOR CHAR(1)") : Datos.Sql(Mi_Sql, , , True)
        Mi_Sql = Arregla_Sql("ALTER TABLE DASBOR ADD IMPNDASBOR DECIMAL") : Datos.Sql(Mi_Sql, , , True)
        Mi_Sql = Arregla_Sql("ALTER TABLE DASBOR ADD FECNDASBOR DATE") : Datos.Sql(Mi_Sql, , , True)
        Mi_Sql = Arregla_Sql("ALTER TABLE DASBOR ADD FECTDASBOR DATE") : Datos.Sql(Mi_Sql, , , True)

        If SqlServer Then
            ' This removes DASBOR rows whose account, sign and amount still equal the current DAS
            ' line with the same type, entry and line number. Those rows record no change in those
            ' three fields. A row whose DAS line no longer exists is kept, because the join finds
            ' no match for it.
            Mi_Sql = "DELETE D FROM DASBOR D INNER JOIN DAS ON TIPDASBOR = TIPDAS AND ASIDASBOR = ASIDAS AND LINDASBOR = LINDAS WHERE CUEDASBOR = CUEDAS AND COADASBOR = COADAS AND IMPDASBOR = IMPDAS"
            Datos.Sql(Mi_Sql, , , True)

            Dim Tr As String
            Tr = "TR_DAS_UPD"
            ' Any existing TR_DAS_UPD trigger is dropped first, so the CREATE that follows does
            ' not fail when this step runs against a database that already has it.
            Mi_Sql = "IF EXISTS (SELECT NAME FROM SYSOBJECTS WHERE NAME = '" & Tr & "' AND TYPE = 'TR') DROP TRIGGER " & Tr : Datos.Sql(Mi_Sql, , , True)
            ' On each UPDATE of DAS, the trigger pairs DELETED and INSERTED rows on type, entry
            ' and line, and joins CAS on type and entry. A row is logged to DASBOR only if
            ' account, sign, amount or date changed. The log holds the old values, the new ones
            ' and CAS.FECTESCAS, stamped by the FN_FECHA, FN_HORA and FN_USUARIO functions. A line
            ' with no CAS row is not logged, and a change to or from NULL does not satisfy <>
            ' either. If any old or new row has CONDAS = 98, PAR 'ULTAPE' is set to the year of
            ' the latest such FECDAS. When no CONDAS = 98 rows remain, ISNULL supplies a date
            ' whose year is 2050.
            Mi_Sql = "CREATE TRIGGER " & Tr & " ON DAS FOR UPDATE AS" & _
                "    DECLARE @ANOI INT" & _
                " SET NOCOUNT ON " & _
                " /* INSERTAR EN DASBOR LOS MODIFICADOS */ INSERT INTO DASBOR " & _
                " (FECBDASBOR, HORBDASBOR, USUBDASBOR, TIPDASBOR, ASIDASBOR, LINDASBOR, DIADASBOR, CUEDASBOR, NOMDASBOR, FECDASBOR, COADASBOR, CONDASBOR, AMPDASBOR, JUSDASBOR, IMPDASBOR, QUEDASBOR, IVADASBOR, PUNDASBOR, CUENDASBOR, COANDASBOR, IMPNDASBOR, FECNDASBOR, FECTDASBOR ) SELECT DBO.FN_FECHA(GETDATE()), DBO.FN_HORA(), DBO.FN_USUARIO(), DELETED.TIPDAS, DELETED.ASIDAS, DELETED.LINDAS, DELETED.DIADAS, DELETED.CUEDAS, DELETED.NOMDAS, DELETED.FECDAS, DELETED.COADAS, DELETED.CONDAS, DELETED.AMPDAS, DELETED.JUSDAS, DELETED.IMPDAS, DELETED.QUEDAS, DELETED.IVADAS, DELETED.PUNDAS, INSERTED.CUEDAS, INSERTED.COADAS, INSERTED.IMPDAS, INSERTED.FECDAS, CAS.FECTESCAS FROM DELETED INNER JOIN INSERTED ON DELETED.TIPDAS = INSERTED.TIPDAS AND DELETED.ASIDAS = INSERTED.ASIDAS AND DELETED.LINDAS = INSERTED.LINDAS INNER JOIN CAS ON INSERTED.TIPDAS = CAS.TIPCAS AND INSERTED.ASIDAS = CAS.ASICAS WHERE DELETED.CUEDAS <> INSERTED.CUEDAS OR DELETED.COADAS <> INSERTED.COADAS OR DELETED.IMPDAS <> INSERTED.IMPDAS OR DELETED.FECDAS <> INSERTED.FECDAS  IF (SELECT COUNT(*) FROM INSERTED WHERE CONDAS = 98 ) > 0 BEGIN   " & _
                " SELECT @ANOI = YEAR(ISNULL(MAX(FECDAS),'01-01-2050')) FROM DAS WHERE CONDAS = 98 " & _
                "    UPDATE PAR SET VALPAR = @ANOI WHERE CODPAR = 'ULTAPE' END " & _
                " IF (SELECT COUNT(*) FROM DELETED WHERE CONDAS = 98 ) > 0 BEGIN   " & _
                " SELECT @ANOI = YEAR(ISNULL(MAX(FECDAS),'01-01-2050')) FROM DAS WHERE CONDAS = 98 " & _
                "    UPDATE PAR SET VALPAR = @ANOI WHERE CODPAR = 'ULTAPE' END " & _
                " "
            Datos.Sql(Mi_Sql, , , True)
        End If


        ' MiVersion and VERSION are updated together. This clears the 'X' marker and gives the
        ' next step the value it derives its own target from.
        MiVersion = MiVer : Mi_Sql = "UPDATE VERSION SET VER = '" & MiVer & "'" : Datos.Sql(Mi_Sql, , , True)
        Abriendo.Text = "Nueva versión " & MiVer & " actualizada" : Application.DoEvents()

    End Sub

    ''' <summary>
    ''' Moves the version from 710 to 711 with no schema or data change. Only the in-progress
    ''' marker, the log entry and the final version update run.
    ''' </summary>
    Sub Version_710_711()
        ' PASO DE VERSION 710 A 711 20-10-2018
        ' ********************************
        Dim Pasos As Integer, Mi_Sql As String, MiVer As String, Respuesta As DataSet, Regis As Boolean
        Pasos = Val(Mid(MiVersion, 3, 3)) + 1
        MiVer = Mid(MiVersion, 1, 2) & Format(Pasos, "000")

        Mi_Sql = "UPDATE VERSION SET VER = 'X" & MiVersion & "'" : Datos.Sql(Mi_Sql, , , True)
        Depura("Actualizando versión " & MiVersion & " a " & MiVer & " " & Datos.Datos_Catalogo_Usuario, False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiVer & ". Espere..."
        Cursor.Current = Cursors.WaitCursor : Application.DoEvents()
        If Iniciando7 Then On Error Resume Next

        MiVersion = MiVer : Mi_Sql = "UPDATE VERSION SET VER = '" & MiVer & "'" : Datos.Sql(Mi_Sql, , , True)
        Abriendo.Text = "Nueva versión " & MiVer & " actualizada" : Application.DoEvents()

    End Sub

    ''' <summary>
    ''' Moves the version from 709 to 710. On databases other than SQL Server it changes three
    ''' column types. On every engine it then zeroes the economic totals of each OPE row whose
    ''' ESTOPE is not 'A'.
    ''' </summary>
    Sub Version_709_710()
        ' PASO DE VERSION 709 A 710 5-02-2018
        ' ********************************
        Dim Pasos As Integer, Mi_Sql As String, MiVer As String, Respuesta As DataSet, Regis As Boolean
        Pasos = Val(Mid(MiVersion, 3, 3)) + 1
        MiVer = Mid(MiVersion, 1, 2) & Format(Pasos, "000")

        Mi_Sql = "UPDATE VERSION SET VER = 'X" & MiVersion & "'" : Datos.Sql(Mi_Sql, , , True)
        Depura("Actualizando versión " & MiVersion & " a " & MiVer & " " & Datos.Datos_Catalogo_Usuario, False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiVer & ". Espere..."
        Cursor.Current = Cursors.WaitCursor : Application.DoEvents()
        If Iniciando7 Then On Error Resume Next

        ' These ALTER COLUMN statements are passed through Arregla_Sql and run only when SqlServer
        ' is false, so SQL Server schemas keep their current types.
        If Not SqlServer Then
            ' En firebird y bajo rdp los campos de tipo INM pueden dar problemas con GRUINM tipo SMALLINT
            Mi_Sql = Arregla_Sql("ALTER TABLE INM ALTER COLUMN GRUINM CHAR(2)") : Datos.Sql(Mi_Sql, , , True)
            ' Each column change is sent as a separate statement. If errors are being ignored, one
            ' failure does not stop the next change.
            Mi_Sql = Arregla_Sql("ALTER TABLE CLI ALTER COLUMN TTACLI INTEGER") : Datos.Sql(Mi_Sql, , , True)
            Mi_Sql = Arregla_Sql("ALTER TABLE CLI ALTER COLUMN BCECLI CHAR(30)") : Datos.Sql(Mi_Sql, , , True)
        End If

        ' COMO UNA OPERACIÓN PUEDE TENER VARIAS LINEAS Y CADA LINEA VA REPARTIDA EN VARIAS OFERTAS HAY QUE ACUMULAR
        ' LOS DATOS ECONOMICOS MANUALMENTE PÁRA NO TENER PROBLEMAS CON LAS RECTIFICACIONES Y NO SE PUEDE HACER CON
        ' EL GALLETA PORQUE SUSTITUYE EL VALOR, POR LO TANTO INICIALIZAMOS LOS CAMPOS ECONOMICOS DE LAS OPERACIONES 
        Mi_Sql = "UPDATE OPE SET IN1OPE = 0, IN2OPE = 0, IN3OPE = 0, IN4OPE = 0, PTSOPE = 0, IN6OPE = 0, IMP01OPE = 0, GAS01OPE = 0, IMP11OPE = 0, GAS11OPE = 0, IN5OPE = 0, IN7OPE = 0 WHERE ESTOPE <> 'A'" : Datos.Sql(Mi_Sql, , , True)

        MiVersion = MiVer : Mi_Sql = "UPDATE VERSION SET VER = '" & MiVer & "'" : Datos.Sql(Mi_Sql, , , True)
        Abriendo.Text = "Nueva versión " & MiVer & " actualizada" : Application.DoEvents()

    End Sub

    ''' <summary>
    ''' Moves the version from 708 to 709. It adds four decimal columns to NOM, then resets the same
    ''' OPE totals as the 709→710 step, for operations whose ESTOPE is not 'A'.
    ''' </summary>
    Sub Version_708_709()
        ' PASO DE VERSION 708 A 709 15-01-2018
        ' ********************************
        Dim Pasos As Integer, Mi_Sql As String, MiVer As String, Respuesta As DataSet, Regis As Boolean
        Pasos = Val(Mid(MiVersion, 3, 3)) + 1
        MiVer = Mid(MiVersion, 1, 2) & Format(Pasos, "000")

        Mi_Sql = "UPDATE VERSION SET VER = 'X" & MiVersion & "'" : Datos.Sql(Mi_Sql, , , True)
        Depura("Actualizando versión " & MiVersion & " a " & MiVer & " " & Datos.Datos_Catalogo_Usuario, False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiVer & ". Espere..."
        Cursor.Current = Cursors.WaitCursor : Application.DoEvents()
        If Iniciando7 Then On Error Resume Next


        ' On SQL Server the new NOM columns are NOT NULL DEFAULT 0, so existing rows get 0. On the
        ' other engine they are added without a default, so existing rows hold NULL, and code that
        ' sums them must allow for that.
        If SqlServer Then
            Mi_Sql = Arregla_Sql("ALTER TABLE NOM ADD IMP01NOM DECIMAL NOT NULL DEFAULT 0") : Datos.Sql(Mi_Sql, , , True)
            Mi_Sql = Arregla_Sql("ALTER TABLE NOM ADD GAS01NOM DECIMAL NOT NULL DEFAULT 0") : Datos.Sql(Mi_Sql, , , True)
            Mi_Sql = Arregla_Sql("ALTER TABLE NOM ADD IMP11NOM DECIMAL NOT NULL DEFAULT 0") : Datos.Sql(Mi_Sql, , , True)
            Mi_Sql = Arregla_Sql("ALTER TABLE NOM ADD GAS11NOM DECIMAL NOT NULL DEFAULT 0") : Datos.Sql(Mi_Sql, , , True)
        Else
            Mi_Sql = Arregla_Sql("ALTER TABLE NOM ADD IMP01NOM DECIMAL") : Datos.Sql(Mi_Sql, , , True)
            Mi_Sql = Arregla_Sql("ALTER TABLE NOM ADD GAS01NOM DECIMAL") : Datos.Sql(Mi_Sql, , , True)
            Mi_Sql = Arregla_Sql("ALTER TABLE NOM ADD IMP11NOM DECIMAL") : Datos.Sql(Mi_Sql, , , True)
            Mi_Sql = Arregla_Sql("ALTER TABLE NOM ADD GAS11NOM DECIMAL") : Datos.Sql(Mi_Sql, , , True)
        End If

        ' COMO UNA OPERACIÓN PUEDE TENER VARIAS LINEAS Y CADA LINEA VA REPARTIDA EN VARIAS OFERTAS HAY QUE ACUMULAR
        ' LOS DATOS ECONOMICOS MANUALMENTE PÁRA NO TENER PROBLEMAS CON LAS RECTIFICACIONES Y NO SE PUEDE HACER CON
        ' EL GALLETA PORQUE SUSTITUYE EL VALOR, POR LO TANTO INICIALIZAMOS LOS CAMPOS ECONOMICOS DE LAS OPERACIONES 
        Mi_Sql = "UPDATE OPE SET IN1OPE = 0, IN2OPE = 0, IN3OPE = 0, IN4OPE = 0, PTSOPE = 0, IN6OPE = 0, IMP01OPE = 0, GAS01OPE = 0, IMP11OPE = 0, GAS11OPE = 0, IN5OPE = 0, IN7OPE = 0 WHERE ESTOPE <> 'A'" : Datos.Sql(Mi_Sql, , , True)

        MiVersion = MiVer : Mi_Sql = "UPDATE VERSION SET VER = '" & MiVer & "'" : Datos.Sql(Mi_Sql, , , True)
        Abriendo.Text = "Nueva versión " & MiVer & " actualizada" : Application.DoEvents()

    End Sub

    ''' <summary>
    ''' Moves the version from 707 to 708 by widening CFGTAR.DESCFGTAR to VARCHAR(150).
    ''' </summary>
    Sub Version_707_708()
        ' PASO DE VERSION 707 A 708 8-01-2018
        ' ********************************
        Dim Pasos As Integer, Mi_Sql As String, MiVer As String, Respuesta As DataSet, Regis As Boolean
        Pasos = Val(Mid(MiVersion, 3, 3)) + 1
        MiVer = Mid(MiVersion, 1, 2) & Format(Pasos, "000")

        Mi_Sql = "UPDATE VERSION SET VER = 'X" & MiVersion & "'" : Datos.Sql(Mi_Sql, , , True)
        Depura("Actualizando versión " & MiVersion & " a " & MiVer & " " & Datos.Datos_Catalogo_Usuario, False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiVer & ". Espere..."
        Cursor.Current = Cursors.WaitCursor : Application.DoEvents()
        If Iniciando7 Then On Error Resume Next


        ' This statement is not passed through Arregla_Sql, unlike the column changes in other
        ' steps, so the same text is sent whatever engine is in use.
        Mi_Sql = "ALTER TABLE CFGTAR ALTER COLUMN DESCFGTAR VARCHAR(150)" : Datos.Sql(Mi_Sql, , , True)


        MiVersion = MiVer : Mi_Sql = "UPDATE VERSION SET VER = '" & MiVer & "'" : Datos.Sql(Mi_Sql, , , True)
        Abriendo.Text = "Nueva versión " & MiVer & " actualizada" : Application.DoEvents()

    End Sub

    ''' <summary>
    ''' Moves the version from 706 to 707 by adding a three-character COD3SUB column to SUB. The
    ''' column holds the first three characters of CODSUB.
    ''' </summary>
    Sub Version_706_707()
        ' PASO DE VERSION 706 A 707 19-12-2017
        ' ********************************
        Dim Pasos As Integer, Mi_Sql As String, MiVer As String, Respuesta As DataSet, Regis As Boolean
        Pasos = Val(Mid(MiVersion, 3, 3)) + 1
        MiVer = Mid(MiVersion, 1, 2) & Format(Pasos, "000")

        Mi_Sql = "UPDATE VERSION SET VER = 'X" & MiVersion & "'" : Datos.Sql(Mi_Sql, , , True)
        Depura("Actualizando versión " & MiVersion & " a " & MiVer & " " & Datos.Datos_Catalogo_Usuario, False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiVer & ". Espere..."
        Cursor.Current = Cursors.WaitCursor : Application.DoEvents()
        If Iniciando7 Then On Error Resume Next

        ' Genera los nuevos campos del SUB clasificación para optimizar consultas
        Mi_Sql = "ALTER TABLE SUB ADD COD3SUB CHAR(3)" : Datos.Sql(Mi_Sql, , , True)
        ' The backfill runs only on SQL Server. For example, a CODSUB of "12345" gives a COD3SUB
        ' of "123". On the other engine the column is added but left NULL by this step.
        If SqlServer Then
            Mi_Sql = "UPDATE SUB SET COD3SUB = SUBSTRING(CODSUB,1,3)" : Datos.Sql(Mi_Sql, , , True)
        End If

        MiVersion = MiVer : Mi_Sql = "UPDATE VERSION SET VER = '" & MiVer & "'" : Datos.Sql(Mi_Sql, , , True)
        Abriendo.Text = "Nueva versión " & MiVer & " actualizada" : Application.DoEvents()

    End Sub

    ''' <summary>
    ''' Moves the version from 705 to 706. On SQL Server it adds an index on the EST status column
    ''' of each of eight tables. Other engines only get the version bump.
    ''' </summary>
    Sub Version_705_706()
        ' PASO DE VERSION 705 A 706 19-12-2017
        ' ********************************
        Dim Pasos As Integer, Mi_Sql As String, MiVer As String, Respuesta As DataSet, Regis As Boolean
        Pasos = Val(Mid(MiVersion, 3, 3)) + 1
        MiVer = Mid(MiVersion, 1, 2) & Format(Pasos, "000")

        Mi_Sql = "UPDATE VERSION SET VER = 'X" & MiVersion & "'" : Datos.Sql(Mi_Sql, , , True)
        Depura("Actualizando versión " & MiVersion & " a " & MiVer & " " & Datos.Datos_Catalogo_Usuario, False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiVer & ". Espere..."
        Cursor.Current = Cursors.WaitCursor : Application.DoEvents()
        If Iniciando7 Then On Error Resume Next

        ' The CREATE INDEX statements are not guarded by an existence check. If an index already
        ' exists, its statement fails, and the step continues only when Iniciando7 has turned on
        ' error skipping.
        If SqlServer Then
            Mi_Sql = "CREATE INDEX [I_CRC_EST] ON [CRC]([ESTCRC])" : Datos.Sql(Mi_Sql, , , True)
            Mi_Sql = "CREATE INDEX [I_CPC_EST] ON [CPC]([ESTCPC])" : Datos.Sql(Mi_Sql, , , True)
            Mi_Sql = "CREATE INDEX [I_CAC_EST] ON [CAC]([ESTCAC])" : Datos.Sql(Mi_Sql, , , True)
            Mi_Sql = "CREATE INDEX [I_CFC_EST] ON [CFC]([ESTCFC])" : Datos.Sql(Mi_Sql, , , True)
            Mi_Sql = "CREATE INDEX [I_CRP_EST] ON [CRP]([ESTCRP])" : Datos.Sql(Mi_Sql, , , True)
            Mi_Sql = "CREATE INDEX [I_CPP_EST] ON [CPP]([ESTCPP])" : Datos.Sql(Mi_Sql, , , True)
            Mi_Sql = "CREATE INDEX [I_CAP_EST] ON [CAP]([ESTCAP])" : Datos.Sql(Mi_Sql, , , True)
            Mi_Sql = "CREATE INDEX [I_CFP_EST] ON [CFP]([ESTCFP])" : Datos.Sql(Mi_Sql, , , True)
        End If

        MiVersion = MiVer : Mi_Sql = "UPDATE VERSION SET VER = '" & MiVer & "'" : Datos.Sql(Mi_Sql, , , True)
        Abriendo.Text = "Nueva versión " & MiVer & " actualizada" : Application.DoEvents()

    End Sub

    ''' <summary>
    ''' Moves the version from 704 to 705. On SQL Server it indexes the EST columns of CAR and CPR,
    ''' the same way as the 705→706 step.
    ''' </summary>
    Sub Version_704_705()
        ' PASO DE VERSION 704 A 705 8-08-2017
        ' ********************************
        Dim Pasos As Integer, Mi_Sql As String, MiVer As String, Respuesta As DataSet, Regis As Boolean
        Pasos = Val(Mid(MiVersion, 3, 3)) + 1
        MiVer = Mid(MiVersion, 1, 2) & Format(Pasos, "000")

        Mi_Sql = "UPDATE VERSION SET VER = 'X" & MiVersion & "'" : Datos.Sql(Mi_Sql, , , True)
        Depura("Actualizando versión " & MiVersion & " a " & MiVer & " " & Datos.Datos_Catalogo_Usuario, False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiVer & ". Espere..."
        Cursor.Current = Cursors.WaitCursor : Application.DoEvents()
        If Iniciando7 Then On Error Resume Next

        ' The two indexes are created only on SQL Server. There is no existence check, so running
        ' them again relies on the same error handling as the other index statements.
        If SqlServer Then
            Mi_Sql = "CREATE INDEX [I_CAR_EST] ON [CAR]([ESTCAR])" : Datos.Sql(Mi_Sql, , , True)
            Mi_Sql = "CREATE INDEX [I_CPR_EST] ON [CPR]([ESTCPR])" : Datos.Sql(Mi_Sql, , , True)
        End If

        MiVersion = MiVer : Mi_Sql = "UPDATE VERSION SET VER = '" & MiVer & "'" : Datos.Sql(Mi_Sql, , , True)
        Abriendo.Text = "Nueva versión " & MiVer & " actualizada" : Application.DoEvents()

    End Sub

    ''' <summary>
    ''' Moves the version from 703 to 704. On SQL Server it makes HOEHORARIO the clustered primary
    ''' key of HORARIO and drops the FK_PRO_DIP foreign key from PRO.
    ''' </summary>
    Sub Version_703_704()
        ' PASO DE VERSION 703 A 704 29-05-2017
        ' ********************************
        Dim Pasos As Integer, Mi_Sql As String, MiVer As String, Respuesta As DataSet, Regis As Boolean
        Pasos = Val(Mid(MiVersion, 3, 3)) + 1
        MiVer = Mid(MiVersion, 1, 2) & Format(Pasos, "000")

        Mi_Sql = "UPDATE VERSION SET VER = 'X" & MiVersion & "'" : Datos.Sql(Mi_Sql, , , True)
        Depura("Actualizando versión " & MiVersion & " a " & MiVer & " " & Datos.Datos_Catalogo_Usuario, False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiVer & ". Espere..."
        Cursor.Current = Cursors.WaitCursor : Application.DoEvents()
        If Iniciando7 Then On Error Resume Next


        If SqlServer Then
            ' Adding the primary key requires HOEHORARIO to hold unique values. If it does not, or
            ' if a key named I_HORARIO already exists, the statement fails, and that error is
            ' skipped only when Iniciando7 is set.
            Mi_Sql = "ALTER TABLE [HORARIO] WITH NOCHECK ADD CONSTRAINT [I_HORARIO] PRIMARY KEY CLUSTERED ([HOEHORARIO]) ON [PRIMARY]" : Datos.Sql(Mi_Sql, , , True)
        End If

        If SqlServer Then
            ' Esta clave sobra porque la hace coincidir con 5 campos de la tabla PRO, una tabla de pro sin dip no tiene NISCODPAIS y WMSNAME
            Mi_Sql = "IF OBJECT_ID('FK_PRO_DIP','F') IS NOT NULL ALTER TABLE PRO DROP CONSTRAINT FK_PRO_DIP " : Datos.Sql(Mi_Sql, , , True)
        End If


        MiVersion = MiVer : Mi_Sql = "UPDATE VERSION SET VER = '" & MiVer & "'" : Datos.Sql(Mi_Sql, , , True)
        Abriendo.Text = "Nueva versión " & MiVer & " actualizada" : Application.DoEvents()

    End Sub

    ''' <summary>
    ''' Moves the version from 702 to 703 by adding the ARTFON1ETX text column to ETX.
    ''' </summary>
    Sub Version_702_703()
        ' PASO DE VERSION 702 A 703 29-05-2017
        ' ********************************
        Dim Pasos As Integer, Mi_Sql As String, MiVer As String, Respuesta As DataSet, Regis As Boolean
        Pasos = Val(Mid(MiVersion, 3, 3)) + 1
        MiVer = Mid(MiVersion, 1, 2) & Format(Pasos, "000")

        Mi_Sql = "UPDATE VERSION SET VER = 'X" & MiVersion & "'" : Datos.Sql(Mi_Sql, , , True)
        Depura("Actualizando versión " & MiVersion & " a " & MiVer & " " & Datos.Datos_Catalogo_Usuario, False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiVer & ". Espere..."
        Cursor.Current = Cursors.WaitCursor : Application.DoEvents()
        If Iniciando7 Then On Error Resume Next

        ' The statement goes to Datos.Sql without Arregla_Sql, so every engine receives the same
        ' ALTER TABLE text.
        Mi_Sql = "ALTER TABLE ETX ADD ARTFON1ETX VARCHAR(50)" : Datos.Sql(Mi_Sql, , , True)


        ' The step ends the same way as every other: it stores the new version and updates the
        ' status label.
        MiVersion = MiVer : Mi_Sql = "UPDATE VERSION SET VER = '" & MiVer & "'" : Datos.Sql(Mi_Sql, , , True)
        Abriendo.Text = "Nueva versión " & MiVer & " actualizada" : Application.DoEvents()

    End Sub


#End Region

End Class
