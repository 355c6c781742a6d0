' Five schema-upgrade steps for the start-up form, each moving the stored database version forward
' by one. Each step derives its target version from MiVersion, writes an X-prefixed marker into
' VERSION and shows progress on Abriendo. It then runs its DDL and data statements through Sql,
' most after passing them through Arregla_Sql, and finally stores the new version both in VERSION
' and in MiVersion. Because each step reads the MiVersion left by the previous one, the steps have
' to run in ascending order, 550 to 551 first and 554 to 555 last. SqlServer picks SQL Server
' syntax or the MSACCESS alternative wherever the two differ.
Imports CrystalDecisions.CrystalReports.Engine
Imports System.Security.Cryptography

Imports System.Data.SqlClient
Imports MailKit

Imports CrystalDecisions.Shared
Imports CrystalDecisions
Imports System.Data.OleDb

Partial Public Class FR_INICIO
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Upgrades 554 to 555 in three parts. It widens cost-center code columns to CHAR(6) in the
    ''' account tables and in the document tables, adds AMPDVCCO to DVCCO, and moves the
    ''' per-operation columns of OPE into the new OPECC table.
    ''' </summary>
    Public Sub Version_554_555()

        Dim Mi_Sel_Text_Version As String
        Dim Mi_Version_7 As Integer
        Dim Mi_Anyo As String

        Dim MiSql As String

        Dim RegistrosDrc As Boolean

        ' The target keeps the first two characters of MiVersion and adds one to characters 3 to
        ' 5. For example "07554" gives Val("554")+1 = 555, formatted "555", so the target is
        ' "07555". If the number reaches 999, Format yields "1000" and the version string grows by
        ' one character.
        Mi_Version_7 = Val(Mid(MiVersion, 3, 3)) + 1
        Mi_Anyo = Mid(MiVersion, 1, 2)

        Mi_Sel_Text_Version = Mi_Anyo & Format(Mi_Version_7, "000")

        ' The stored version gets an X prefix while the step runs. The plain value is written back
        ' only at the end, so a run that stops part-way leaves the X marker in VERSION.
        MiSql = "UPDATE VERSION SET VER = 'X" & MiVersion & "'"
        Sql(MiSql, "", False, True)

        ' Para depuracion
        Comun_Publico.Depura("Actualizando versión " & MiVersion & " a " & Mi_Sel_Text_Version & " " & Datos_Catalogo_Usuario(), False)

        Abriendo.Text = "(" & Comun_Publico.Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Mi_Sel_Text_Version & ". Espere..."
        ' The wait cursor and DoEvents let the form repaint the status label before the long run
        ' of statements blocks the UI thread.
        System.Windows.Forms.Cursor.Current = Cursors.WaitCursor
        System.Windows.Forms.Application.DoEvents()

        ' Once executed, On Error Resume Next stays in force for the rest of the procedure. When
        ' Iniciando7 is true, any statement that fails, for example because a column or index
        ' already exists, is skipped and the step continues; otherwise errors are not suppressed
        ' here.
        If Iniciando7 Then
            On Error Resume Next
        End If

        'creo que esto ya no viene del 552 ????
        RegistrosDrc = False
        'En sql 2005 no existe este problema
        If SqlServer Then
            ' Each count runs only while RegistrosDrc is still False, so the first table found
            ' with more than 10000 rows stops the remaining counts. On Access the flag stays False
            ' and every document table is altered further down.
            If Not RegistrosDrc Then If Sel("SELECT COUNT(*) FROM DRC", "", "", False, False, "", "", False).Tables(0).Rows(0).Item(0) > 10000 Then RegistrosDrc = True
            If Not RegistrosDrc Then If Sel("SELECT COUNT(*) FROM DPC", "", "", False, False, "", "", False).Tables(0).Rows(0).Item(0) > 10000 Then RegistrosDrc = True
            If Not RegistrosDrc Then If Sel("SELECT COUNT(*) FROM DAC", "", "", False, False, "", "", False).Tables(0).Rows(0).Item(0) > 10000 Then RegistrosDrc = True
            If Not RegistrosDrc Then If Sel("SELECT COUNT(*) FROM DFC", "", "", False, False, "", "", False).Tables(0).Rows(0).Item(0) > 10000 Then RegistrosDrc = True
            If Not RegistrosDrc Then If Sel("SELECT COUNT(*) FROM DRP", "", "", False, False, "", "", False).Tables(0).Rows(0).Item(0) > 10000 Then RegistrosDrc = True
            If Not RegistrosDrc Then If Sel("SELECT COUNT(*) FROM DPP", "", "", False, False, "", "", False).Tables(0).Rows(0).Item(0) > 10000 Then RegistrosDrc = True
            If Not RegistrosDrc Then If Sel("SELECT COUNT(*) FROM DAP", "", "", False, False, "", "", False).Tables(0).Rows(0).Item(0) > 10000 Then RegistrosDrc = True
            If Not RegistrosDrc Then If Sel("SELECT COUNT(*) FROM DFP", "", "", False, False, "", "", False).Tables(0).Rows(0).Item(0) > 10000 Then RegistrosDrc = True
        End If

        ' Tablas de cuentas y cambiar longitud del código de cuenta
        MiSql = "ALTER TABLE CCO DROP CONSTRAINT I_CCO"
        ' The unique index on CODCCO is dropped before the column is altered, because the engine
        ' refuses to change a column an index depends on. It is recreated right after with the new
        ' CHAR(6) type.
        Sql(MiSql, "", False, True)
        MiSql = "ALTER TABLE CCO ALTER COLUMN CODCCO CHAR(6) NOT NULL"
        Sql(MiSql, "", False, True)
        MiSql = "CREATE UNIQUE INDEX [I_CCO] ON [CCO]([CODCCO])"
        Sql(MiSql, "", False, True)

        ' I_DCO covers CCODCO, so it must go before CCODCO is widened. It is rebuilt further down
        ' on (CCODCO, LINDCO).
        MiSql = "ALTER TABLE DCO DROP CONSTRAINT I_DCO"
        Sql(MiSql, "", False, True)


        ' The objects on DVCCO, DASC and MAECCO that tie them to DCO are removed before DCO is
        ' altered. On SQL Server these are foreign keys, each dropped only when OBJECT_ID finds
        ' it, so a rerun does not fail. On Access the unique indexes of those tables are dropped
        ' instead and rebuilt a few statements later.
        If SqlServer Then
            'SQLServer
            ' borro debajo un primera Failed to its indexable type
            MiSql = "IF OBJECT_ID('FK_DVCCO_DCO','F') IS NOT NULL ALTER TABLE DVCCO DROP CONSTRAINT FK_DVCCO_DCO"
            Sql(MiSql, "", False, True)
        Else
            ' Aquí durante la actualización siempre me daba un error, por eso omito los try.
            MiSql = "DROP INDEX [I_DVCCO] ON [DVCCO]"
            Sql(MiSql, "", False, True)
        End If
        If SqlServer Then
            'SQLServer
            ' borro debajo un primera Failed to its indexable type
            MiSql = "IF OBJECT_ID('FK_DASC_DCO','F') IS NOT NULL ALTER TABLE DASC DROP CONSTRAINT FK_DASC_DCO"
            Sql(MiSql, "", False, True)
        Else
            ' Aquí durante la actualización siempre me daba un error, por eso omito los try.
            MiSql = "DROP INDEX [I_DASC] ON [DASC]"
            Sql(MiSql, "", False, True)
        End If
        If SqlServer Then
            ' SQLServer
            ' borro debajo un primera Failed to its indexable type
            MiSql = "IF OBJECT_ID('FK_MAECCO_DCO','F') IS NOT NULL ALTER TABLE MAECCO DROP CONSTRAINT FK_MAECCO_DCO"
            Sql(MiSql, "", False, True)
        Else
            MiSql = "DROP INDEX [I_MAECCO] ON [MAECCO]"
            Sql(MiSql, "", False, True)
        End If
        'En sql 2005 no existe este problema
        If SqlServer Then
            ' Borrada en 5.90 por indexada
            MiSql = "IF EXISTS (SELECT NAME FROM SYSINDEXES WHERE NAME = 'I_DCO_CCOFAS') DROP INDEX DCO.I_DCO_CCOFAS"
            ' The sysindexes check makes the drop a no-op when the index is absent, which keeps
            ' this statement harmless on a database where it was already removed.
            Sql(MiSql, "", False, True)
        End If

        ' NOT NULL is kept on the widened column because it is part of the unique key rebuilt on
        ' the next statement.
        MiSql = "ALTER TABLE DCO ALTER COLUMN CCODCO CHAR(6) NOT NULL"
        Sql(MiSql, "", False, True)
        MiSql = "CREATE UNIQUE INDEX [I_DCO] ON [DCO]([CCODCO],[LINDCO])"
        Sql(MiSql, "", False, True)
        If Not SqlServer Then
            ' The unique indexes dropped above on Access are rebuilt as Version_540_541 made them.
            MiSql = "CREATE UNIQUE INDEX [I_DVCCO] ON [DVCCO]([NUMDVCCO],[LINDVCCO])"
            Sql(MiSql, "", False, True)
            MiSql = "CREATE UNIQUE INDEX [I_DASC] ON [DASC]([TIPDASC],[ASIDASC],[LINDASC])"
            Sql(MiSql, "", False, True)
            MiSql = "CREATE UNIQUE INDEX [I_MAECCO] ON [MAECCO]([CLVMAECCO],[LINMAECCO])"
            Sql(MiSql, "", False, True)
        End If

        ' The eight document tables are altered only when none of them held more than 10000 rows
        ' in the SQL Server counts above. Otherwise their cost-center columns keep their current
        ' size.
        If Not RegistrosDrc Then

            MiSql = "ALTER TABLE DRC ALTER COLUMN CcoDrc CHAR(6)"
            Sql(MiSql, "", False, True)
            MiSql = "ALTER TABLE DPC ALTER COLUMN CcoDpc CHAR(6)"
            Sql(MiSql, "", False, True)
            MiSql = "ALTER TABLE DAC ALTER COLUMN CcoDac CHAR(6)"
            Sql(MiSql, "", False, True)
            MiSql = "ALTER TABLE DFC ALTER COLUMN CcoDfc CHAR(6)"
            Sql(MiSql, "", False, True)
            MiSql = "ALTER TABLE DRP ALTER COLUMN CcoDrp CHAR(6)"
            Sql(MiSql, "", False, True)
            MiSql = "ALTER TABLE DPP ALTER COLUMN CcoDpp CHAR(6)"
            Sql(MiSql, "", False, True)
            MiSql = "ALTER TABLE DAP ALTER COLUMN CcoDap CHAR(6)"
            Sql(MiSql, "", False, True)
            MiSql = "ALTER TABLE DFP ALTER COLUMN CcoDfp CHAR(6)"
            Sql(MiSql, "", False, True)

        End If

        '¿?¿?¿? OJO han metido CCODHO y HOPE en el 755 y estra longitud¿?¿?¿?
        MiSql = "ALTER TABLE DHO ALTER COLUMN CCODHO CHAR(6)"
        ' DHO and HOPE are widened unconditionally, with no row-count guard, on both engines.
        Sql(MiSql, "", False, True)

        MiSql = "ALTER TABLE HOPE ALTER COLUMN CCOHOPE CHAR(6)"
        Sql(MiSql, "", False, True)

        'Siguiente en el 766
        MiSql = "ALTER TABLE DVCCO ADD AMPDVCCO VARCHAR(35)"
        ' A plain ADD COLUMN; if the column already exists it fails, and it is skipped only under
        ' the error handling set above.
        Sql(MiSql, "", False, True)

        'ALTERT  de OPE para OPECC de los excel V7.5.5 ================================
        ' en 7.5.4 se añadió tabla OPECC hay que añadirlas como en 5.5 con el 5.5.5

        'sentencias Sql a pelo por que el excel toma todo como una columna y da errores en los lógicos
        MiSql = "CREATE TABLE OPECC ( OPEOPECC INTEGER NOT NULL ,  LINOPECC INTEGER NOT NULL  )"
        ' OPECC starts with just its two key columns; the data columns are added one statement at
        ' a time below.
        MiSql = Arregla_Sql(MiSql)
        Sql(MiSql, "", False, True)


        ' Both branches create the key named I_OPECC on (OPEOPECC, LINOPECC). SQL Server gets a
        ' clustered primary key; Access gets a unique index.
        If SqlServer Then
            ' SQLServer
            ' OJO puede sul caerse por duplicar indices
            ' The target table 'XXXXXXX' of the DELETE statement is not updatable
            MiSql = "ALTER TABLE [OPECC] WITH NOCHECK ADD CONSTRAINT [I_OPECC] PRIMARY KEY CLUSTERED ([OPEOPECC],[LINOPECC]) ON [PRIMARY]"
            Sql(MiSql, "", False, True)
        Else
            ' MSACCESS
            MiSql = "CREATE UNIQUE INDEX [I_OPECC] ON [OPECC]([OPEOPECC],[LINOPECC])"
            Sql(MiSql, "", False, True)
        End If


        ' Each column is added in its own statement, so under On Error Resume Next one failing
        ' column does not stop the rest from being added. The column names mirror the OPE columns
        ' copied into them below.
        MiSql = "ALTER TABLE OPECC ADD TRLOPECC CHAR(1)"
        MiSql = Arregla_Sql(MiSql)
        Sql(MiSql, "", False, True)

        MiSql = "ALTER TABLE OPECC ADD TRMOPECC CHAR(1)"
        MiSql = Arregla_Sql(MiSql)
        Sql(MiSql, "", False, True)

        MiSql = "ALTER TABLE OPECC ADD TRXOPECC CHAR(1)"
        MiSql = Arregla_Sql(MiSql)
        Sql(MiSql, "", False, True)

        MiSql = "ALTER TABLE OPECC ADD TRJOPECC CHAR(1)"
        MiSql = Arregla_Sql(MiSql)
        Sql(MiSql, "", False, True)

        MiSql = "ALTER TABLE OPECC ADD TRVOPECC CHAR(1)"
        MiSql = Arregla_Sql(MiSql)
        Sql(MiSql, "", False, True)

        MiSql = "ALTER TABLE OPECC ADD TRSOPECC CHAR(1)"
        MiSql = Arregla_Sql(MiSql)
        Sql(MiSql, "", False, True)

        MiSql = "ALTER TABLE OPECC ADD TRDOPECC CHAR(1)"
        MiSql = Arregla_Sql(MiSql)
        Sql(MiSql, "", False, True)

        MiSql = "ALTER TABLE OPECC ADD FEC1IOPECC DATE"
        MiSql = Arregla_Sql(MiSql)
        Sql(MiSql, "", False, True)

        MiSql = "ALTER TABLE OPECC ADD T1IOPECC DECIMAL"
        MiSql = Arregla_Sql(MiSql)
        Sql(MiSql, "", False, True)

        MiSql = "ALTER TABLE OPECC ADD T1FOPECC DECIMAL"
        MiSql = Arregla_Sql(MiSql)
        Sql(MiSql, "", False, True)

        MiSql = "ALTER TABLE OPECC ADD T2IOPECC DECIMAL"
        MiSql = Arregla_Sql(MiSql)
        Sql(MiSql, "", False, True)

        MiSql = "ALTER TABLE OPECC ADD T2FOPECC DECIMAL"
        MiSql = Arregla_Sql(MiSql)
        Sql(MiSql, "", False, True)

        MiSql = "ALTER TABLE OPECC ADD TRFIOPECC CHAR(1)"
        MiSql = Arregla_Sql(MiSql)
        Sql(MiSql, "", False, True)

        MiSql = "ALTER TABLE OPECC ADD FECFIOPECC DATE"
        MiSql = Arregla_Sql(MiSql)
        Sql(MiSql, "", False, True)

        MiSql = "ALTER TABLE OPECC ADD TURCOPECC CHAR(1)"
        MiSql = Arregla_Sql(MiSql)
        Sql(MiSql, "", False, True)

        MiSql = "ALTER TABLE OPECC ADD CCOOPECC CHAR(6)"
        MiSql = Arregla_Sql(MiSql)
        Sql(MiSql, "", False, True)

        MiSql = "ALTER TABLE OPECC ADD FASOPECC CHAR(5)"
        MiSql = Arregla_Sql(MiSql)
        Sql(MiSql, "", False, True)

        ' The values an OPE row holds in these columns become its line 1 in OPECC.
        MiSql = "INSERT INTO OPECC (OPEOPECC, LINOPECC, TRLOPECC, TRMOPECC, TRXOPECC, TRJOPECC, TRVOPECC, TRSOPECC, TRDOPECC, FEC1IOPECC, T1IOPECC, T1FOPECC, T2IOPECC, T2FOPECC, TRFIOPECC, FECFIOPECC, TURCOPECC, CCOOPECC, FASOPECC) " &
                "SELECT CODOPE, 1, TRLOPE, TRMOPE, TRXOPE, TRJOPE, TRVOPE, TRSOPE, TRDOPE, FEC1IOPE, T1IOPE, T1FOPE, T2IOPE, T2FOPE, TRFIOPE, FECFIOPE, TURCOPE, CCOOPE, FASOPE FROM OPE " &
                "WHERE TRLOPE IS NOT NULL OR TRMOPE IS NOT NULL OR TRXOPE IS NOT NULL OR TRJOPE IS NOT NULL OR TRVOPE IS NOT NULL OR TRSOPE IS NOT NULL OR TRDOPE IS NOT NULL " &
                "OR FEC1IOPE IS NOT NULL OR T1IOPE IS NOT NULL OR T1FOPE IS NOT NULL OR T2IOPE IS NOT NULL OR T2FOPE IS NOT NULL OR TRFIOPE IS NOT NULL " &
                "OR FECFIOPE IS NOT NULL OR TURCOPE IS NOT NULL OR CCOOPE IS NOT NULL OR FASOPE IS NOT NULL"
        ' An OPE row whose listed columns are all NULL gets no OPECC row. This copy must run
        ' before the DROP COLUMN statements that follow, otherwise the values would be lost. On a
        ' rerun the OPE columns no longer exist and this statement fails.
        Sql(MiSql, "", False, True)

        MiSql = "ALTER TABLE OPE DROP COLUMN TRLOPE "
        MiSql = Arregla_Sql(MiSql)
        ' From here the per-operation columns are removed from OPE; the values they held were
        ' copied into OPECC above.
        Sql(MiSql, "", False, True)

        MiSql = "ALTER TABLE OPE DROP COLUMN TRMOPE "
        MiSql = Arregla_Sql(MiSql)
        Sql(MiSql, "", False, True)

        MiSql = "ALTER TABLE OPE DROP COLUMN TRXOPE "
        MiSql = Arregla_Sql(MiSql)
        Sql(MiSql, "", False, True)

        MiSql = "ALTER TABLE OPE DROP COLUMN TRJOPE "
        MiSql = Arregla_Sql(MiSql)
        Sql(MiSql, "", False, True)

        MiSql = "ALTER TABLE OPE DROP COLUMN TRVOPE "
        MiSql = Arregla_Sql(MiSql)
        Sql(MiSql, "", False, True)

        MiSql = "ALTER TABLE OPE DROP COLUMN TRSOPE "
        MiSql = Arregla_Sql(MiSql)
        Sql(MiSql, "", False, True)

        MiSql = "ALTER TABLE OPE DROP COLUMN TRDOPE "
        MiSql = Arregla_Sql(MiSql)
        Sql(MiSql, "", False, True)

        MiSql = "ALTER TABLE OPE DROP COLUMN FEC1IOPE"
        MiSql = Arregla_Sql(MiSql)
        Sql(MiSql, "", False, True)

        MiSql = "ALTER TABLE OPE DROP COLUMN T1IOPE "
        MiSql = Arregla_Sql(MiSql)
        Sql(MiSql, "", False, True)

        MiSql = "ALTER TABLE OPE DROP COLUMN T1FOPE "
        MiSql = Arregla_Sql(MiSql)
        Sql(MiSql, "", False, True)

        MiSql = "ALTER TABLE OPE DROP COLUMN T2IOPE "
        MiSql = Arregla_Sql(MiSql)
        Sql(MiSql, "", False, True)

        MiSql = "ALTER TABLE OPE DROP COLUMN T2FOPE "
        MiSql = Arregla_Sql(MiSql)
        Sql(MiSql, "", False, True)

        MiSql = "ALTER TABLE OPE DROP COLUMN TRFIOPE "
        MiSql = Arregla_Sql(MiSql)
        Sql(MiSql, "", False, True)

        MiSql = "ALTER TABLE OPE DROP COLUMN FECFIOPE "
        MiSql = Arregla_Sql(MiSql)
        Sql(MiSql, "", False, True)

        MiSql = "ALTER TABLE OPE DROP COLUMN TURCOPE "
        MiSql = Arregla_Sql(MiSql)
        Sql(MiSql, "", False, True)

        MiSql = "ALTER TABLE OPE DROP COLUMN CCOOPE "
        MiSql = Arregla_Sql(MiSql)
        Sql(MiSql, "", False, True)

        ' FASOPE is the last of the moved columns; after this OPE no longer holds any of the
        ' values now stored in OPECC.
        MiSql = "ALTER TABLE OPE DROP COLUMN FASOPE "
        MiSql = Arregla_Sql(MiSql)
        Sql(MiSql, "", False, True)

        ' END VERSION: 
        ' ====================================================================================================================
        ' Actualizamos Nombre versión
        ' ====================================================================================================================

        MiVersion = Mi_Sel_Text_Version
        ' MiVersion is updated before the VERSION row, so the next upgrade step called derives its
        ' own target from this new value.
        MiSql = "UPDATE VERSION SET VER = '" & Mi_Sel_Text_Version & "'"
        Sql(MiSql, "", False, True)

        ' The status label now shows the finished version; DoEvents repaints it before the next
        ' step starts.
        Abriendo.Text = "Nueva versión " & Mi_Sel_Text_Version & " actualizada"
        Application.DoEvents()

    End Sub

    ''' <summary>
    ''' Upgrades 553 to 554 by adding the PESETX decimal column to ETX, with the same version
    ''' bookkeeping as the other steps.
    ''' </summary>
    Public Sub Version_553_554()

        'Nuevo para hacer bien los pesos
        Dim Mi_Sel_Text_Version As String
        Dim Mi_Version_7 As Integer
        Dim Mi_Anyo As String

        Dim MiSql As String


        Mi_Version_7 = Val(Mid(MiVersion, 3, 3)) + 1
        Mi_Anyo = Mid(MiVersion, 1, 2)

        Mi_Sel_Text_Version = Mi_Anyo & Format(Mi_Version_7, "000")

        ' The X marker is set before any schema change so that an interrupted run can be told
        ' apart from a finished one by the VERSION value.
        MiSql = "UPDATE VERSION SET VER = 'X" & MiVersion & "'"
        Sql(MiSql, "", False, True)

        ' Para depuracion
        Comun_Publico.Depura("Actualizando versión " & MiVersion & " a " & Mi_Sel_Text_Version & " " & Datos_Catalogo_Usuario(), False)

        Abriendo.Text = "(" & Comun_Publico.Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Mi_Sel_Text_Version & ". Espere..."
        System.Windows.Forms.Cursor.Current = Cursors.WaitCursor
        System.Windows.Forms.Application.DoEvents()

        ' With Iniciando7 set, a failure of the single ALTER below, such as the column already
        ' existing, does not stop the version from being advanced.
        If Iniciando7 Then
            On Error Resume Next
        End If


        'de esta manera funciona sin restricciones de MoveNext = EOF ... :
        MiSql = "ALTER TABLE ETX ADD PESETX DECIMAL"
        ' The statement goes through Arregla_Sql before Sql runs it, as every other added column
        ' in this file does.
        MiSql = Arregla_Sql(MiSql)
        Sql(MiSql, "", False, True)


        ' END VERSION: 
        ' ====================================================================================================================
        ' Actualizamos Nombre versión
        ' ====================================================================================================================

        MiVersion = Mi_Sel_Text_Version
        MiSql = "UPDATE VERSION SET VER = '" & Mi_Sel_Text_Version & "'"
        ' The final UPDATE replaces the X-prefixed value with the new version.
        Sql(MiSql, "", False, True)

        Abriendo.Text = "Nueva versión " & Mi_Sel_Text_Version & " actualizada"
        Application.DoEvents()

    End Sub

    ''' <summary>
    ''' Upgrades 552 to 553 by adding the one-character ENLCLI column to CLI.
    ''' </summary>
    Public Sub Version_552_553()

        Dim Mi_Sel_Text_Version As String
        Dim Mi_Version_7 As Integer
        Dim Mi_Anyo As String

        Dim MiSql As String


        Mi_Version_7 = Val(Mid(MiVersion, 3, 3)) + 1
        Mi_Anyo = Mid(MiVersion, 1, 2)

        Mi_Sel_Text_Version = Mi_Anyo & Format(Mi_Version_7, "000")

        MiSql = "UPDATE VERSION SET VER = 'X" & MiVersion & "'"
        Sql(MiSql, "", False, True)

        ' Para depuracion
        Comun_Publico.Depura("Actualizando versión " & MiVersion & " a " & Mi_Sel_Text_Version & " " & Datos_Catalogo_Usuario(), False)

        Abriendo.Text = "(" & Comun_Publico.Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Mi_Sel_Text_Version & ". Espere..."
        System.Windows.Forms.Cursor.Current = Cursors.WaitCursor
        System.Windows.Forms.Application.DoEvents()

        If Iniciando7 Then
            On Error Resume Next
        End If


        'de esta manera funciona sin restricciones de MoveNext = EOF ... :
        MiSql = "ALTER TABLE CLI ADD ENLCLI CHAR(1)"
        ' A single ALTER with no SqlServer branch; the same text is sent to both engines after
        ' Arregla_Sql.
        MiSql = Arregla_Sql(MiSql)
        Sql(MiSql, "", False, True)


        ' END VERSION: 
        ' ====================================================================================================================
        ' Actualizamos Nombre versión
        ' ====================================================================================================================

        MiVersion = Mi_Sel_Text_Version
        MiSql = "UPDATE VERSION SET VER = '" & Mi_Sel_Text_Version & "'"
        ' Writing the plain version here is what marks the step as complete in the database.
        Sql(MiSql, "", False, True)

        Abriendo.Text = "Nueva versión " & Mi_Sel_Text_Version & " actualizada"
        Application.DoEvents()

    End Sub

    ''' <summary>
    ''' Upgrades 551 to 552 by creating the LTRA table, keyed on CODLTRA, with a code column and a
    ''' text column.
    ''' </summary>
    Public Sub Version_551_552()

        'Tabla letras 7.5.2
        Dim Mi_Sel_Text_Version As String
        Dim Mi_Version_7 As Integer
        Dim Mi_Anyo As String

        Dim MiSql As String


        Mi_Version_7 = Val(Mid(MiVersion, 3, 3)) + 1
        Mi_Anyo = Mid(MiVersion, 1, 2)

        Mi_Sel_Text_Version = Mi_Anyo & Format(Mi_Version_7, "000")

        MiSql = "UPDATE VERSION SET VER = 'X" & MiVersion & "'"
        Sql(MiSql, "", False, True)

        ' Para depuracion
        Comun_Publico.Depura("Actualizando versión " & MiVersion & " a " & Mi_Sel_Text_Version & " " & Datos_Catalogo_Usuario(), False)

        Abriendo.Text = "(" & Comun_Publico.Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Mi_Sel_Text_Version & ". Espere..."
        System.Windows.Forms.Cursor.Current = Cursors.WaitCursor
        System.Windows.Forms.Application.DoEvents()

        If Iniciando7 Then
            On Error Resume Next
        End If


        ' The two branches differ only in the length of TXTLTRA: 300 on SQL Server and 250
        ' otherwise.
        If SqlServer Then
            'ver en el catalogo si esta modificada habra que mirar
            ' no hace falta por que siempre es nueva

            MiSql = "CREATE TABLE LTRA ( CODLTRA INT NOT NULL, " _
           & " CPTLTRA CHAR(5), " _
           & " TXTLTRA VARCHAR(300))  "
            MiSql = Arregla_Sql(MiSql)
            Sql(MiSql, "", False, True)

        Else
            'NO MODIFICADO
            ' No pongo 230 que parece una linea
            MiSql = "CREATE TABLE LTRA ( CODLTRA INT NOT NULL, " _
           & " CPTLTRA CHAR(5), " _
           & " TXTLTRA VARCHAR(250))  "
            MiSql = Arregla_Sql(MiSql)
            Sql(MiSql, "", False, True)
        End If

        ' The key is named I_LTRA on both engines: a clustered primary key on SQL Server and a
        ' unique index on Access, each over CODLTRA alone.
        If SqlServer Then
            ' SQLServer
            ' OJO puede sul caerse por duplicar indices
            ' The target table 'XXXXXXX' of the DELETE statement is not updatable
            MiSql = "ALTER TABLE [LTRA] WITH NOCHECK ADD CONSTRAINT [I_LTRA] PRIMARY KEY CLUSTERED ([CODLTRA]) ON [PRIMARY]"
            Sql(MiSql, "", False, True)
        Else
            ' MSACCES
            MiSql = "CREATE UNIQUE INDEX [I_LTRA] ON [LTRA]([CODLTRA])"
            Sql(MiSql, "", False, True)
        End If


        ' END VERSION: 
        ' ====================================================================================================================
        ' Actualizamos Nombre versión
        ' ====================================================================================================================

        MiVersion = Mi_Sel_Text_Version
        MiSql = "UPDATE VERSION SET VER = '" & Mi_Sel_Text_Version & "'"
        ' MiVersion was set just above, so this writes the same value that the next step will read
        ' from memory.
        Sql(MiSql, "", False, True)

        Abriendo.Text = "Nueva versión " & Mi_Sel_Text_Version & " actualizada"
        Application.DoEvents()

    End Sub

    ''' <summary>
    ''' Upgrades 550 to 551 by adding four columns to ETX: two short descriptions, a decimal
    ''' quantity and a 20-character text field.
    ''' </summary>
    Public Sub Version_550_551()

        Dim Mi_Sel_Text_Version As String
        Dim Mi_Version_7 As Integer
        Dim Mi_Anyo As String

        Dim MiSql As String


        Mi_Version_7 = Val(Mid(MiVersion, 3, 3)) + 1
        Mi_Anyo = Mid(MiVersion, 1, 2)

        Mi_Sel_Text_Version = Mi_Anyo & Format(Mi_Version_7, "000")

        MiSql = "UPDATE VERSION SET VER = 'X" & MiVersion & "'"
        Sql(MiSql, "", False, True)

        ' Para depuracion
        Comun_Publico.Depura("Actualizando versión " & MiVersion & " a " & Mi_Sel_Text_Version & " " & Datos_Catalogo_Usuario(), False)

        Abriendo.Text = "(" & Comun_Publico.Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Mi_Sel_Text_Version & ". Espere..."
        System.Windows.Forms.Cursor.Current = Cursors.WaitCursor
        System.Windows.Forms.Application.DoEvents()

        If Iniciando7 Then
            On Error Resume Next
        End If


        'de esta manera funciona sin restricciones de MoveNext = EOF ... :
        MiSql = "ALTER TABLE ETX ADD DES130ETX VARCHAR(30)"
        ' Each column is added separately, so when errors are being ignored an existing column
        ' does not block the others.
        MiSql = Arregla_Sql(MiSql)
        Sql(MiSql, "", False, True)

        MiSql = "ALTER TABLE ETX ADD DES235ETX VARCHAR(30)"
        MiSql = Arregla_Sql(MiSql)
        Sql(MiSql, "", False, True)

        MiSql = "ALTER TABLE ETX ADD CANLOTETX DECIMAL"
        MiSql = Arregla_Sql(MiSql)
        Sql(MiSql, "", False, True)

        MiSql = "ALTER TABLE ETX ADD SRECLNETX VARCHAR(20)"
        MiSql = Arregla_Sql(MiSql)
        Sql(MiSql, "", False, True)

        ' END VERSION: 
        ' ====================================================================================================================
        ' Actualizamos Nombre versión
        ' ====================================================================================================================

        MiVersion = Mi_Sel_Text_Version
        MiSql = "UPDATE VERSION SET VER = '" & Mi_Sel_Text_Version & "'"
        ' As in the other steps, the X marker set at the start is cleared only if execution
        ' reaches this point.
        Sql(MiSql, "", False, True)

        Abriendo.Text = "Nueva versión " & Mi_Sel_Text_Version & " actualizada"
        Application.DoEvents()

    End Sub


End Class
