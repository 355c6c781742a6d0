' Upgrades the database schema one version step per method, in the same form class that shows
' startup progress. Every method runs the same sequence. It derives the next version from
' MiVersion and writes the current version prefixed with 'X' into VERSION. It then logs, shows
' progress in Abriendo, runs its DDL or DML through Datos.Sql, and finally stores the new version
' in both MiVersion and VERSION. The methods must run in ascending order: each reads the MiVersion
' left by the previous one, and later steps alter tables that earlier steps create.
Imports Meltavia.Comun_Publico
Imports CrystalDecisions.Shared
Imports CrystalDecisions.CrystalReports.Engine

Partial Public Class FR_INICIO


    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Adds eighteen discount-account parameters to PAR and fourteen account columns to FAM, then
    ''' seeds the new FAM columns from the existing sales and purchase accounts.
    ''' </summary>
    Public Sub Version_36_37()


        Dim MiNuevaversion, Sql, res2 As String
        Dim t1 As Integer


        ' Keeps the first two characters and increments the three characters at positions 3 to 5;
        ' for example "01036" gives Mid "036", t1 = 37, and a new version of "01037". Any
        ' characters after position 5 are discarded, and a value above 999 would format with more
        ' than three digits.
        t1 = Val(Mid(MiVersion, 3, 3)) + 1
        MiNuevaversion = Mid(MiVersion, 1, 2) & Format(t1, "000")
        ' Marks VERSION with 'X' plus the old version before any schema change, so a run that
        ' stops partway leaves the marked value rather than either version number.
        Sql = "UPDATE VERSION SET VER = 'X" & MiVersion & "'"
        Datos.Sql(Sql, "", False, True)
        ' Logs the step together with the catalog and user text returned by
        ' Datos.Datos_Catalogo_Usuario.
        Depura("Actualizando versión " & MiVersion & " a " & MiNuevaversion & " " & Datos.Datos_Catalogo_Usuario(), False)

        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiNuevaversion & ". Espere..."
        ' DoEvents lets the label and wait cursor repaint before the statements below block the UI
        ' thread.
        Cursor.Current = Cursors.WaitCursor : Application.DoEvents()

        ' Errors are ignored only while Iniciando7 is set. Otherwise the first failing statement
        ' raises, MiVersion keeps its old value and VERSION keeps the 'X' mark.
        If Iniciando7 Then On Error Resume Next

        ' Each row is created with a single-space VALPAR. Codes combine three discount kinds (CO
        ' commercial, PP prompt payment, ES special) with V for sales or C for purchases, and SIN,
        ' COM or EXT for exempt, community and extra-community operations: 6 prefixes × 3 suffixes
        ' gives 18 rows.
        Sql = "INSERT INTO PAR (CODPAR,VALPAR,NOMPAR) VALUES ('VCO-SIN',' ','Cuenta Descuento Comercial Ventas Exentas IVA')"
        Datos.Sql(Sql, "", False, True)
        Sql = "INSERT INTO PAR (CODPAR,VALPAR,NOMPAR) VALUES ('VCO-COM',' ','Cuenta Descuento Comercial Ventas Comunitarias')"
        Datos.Sql(Sql, "", False, True)
        Sql = "INSERT INTO PAR (CODPAR,VALPAR,NOMPAR) VALUES ('VCO-EXT',' ','Cuenta Descuento Comercial Ventas Extracomunitarias')"
        Datos.Sql(Sql, "", False, True)

        Sql = "INSERT INTO PAR (CODPAR,VALPAR,NOMPAR) VALUES ('VPP-SIN',' ','Cuenta Descuento Pronto pago Ventas Exentas IVA')"
        Datos.Sql(Sql, "", False, True)
        Sql = "INSERT INTO PAR (CODPAR,VALPAR,NOMPAR) VALUES ('VPP-COM',' ','Cuenta Descuento Pronto pago Ventas Comunitarias')"
        Datos.Sql(Sql, "", False, True)
        Sql = "INSERT INTO PAR (CODPAR,VALPAR,NOMPAR) VALUES ('VPP-EXT',' ','Cuenta Descuento Pronto pago Ventas Extracomunitarias')"
        Datos.Sql(Sql, "", False, True)

        Sql = "INSERT INTO PAR (CODPAR,VALPAR,NOMPAR) VALUES ('VES-SIN',' ','Cuenta Descuento Especial Ventas Exentas IVA')"
        Datos.Sql(Sql, "", False, True)
        Sql = "INSERT INTO PAR (CODPAR,VALPAR,NOMPAR) VALUES ('VES-COM',' ','Cuenta Descuento Especial Ventas Comunitarias')"
        Datos.Sql(Sql, "", False, True)
        Sql = "INSERT INTO PAR (CODPAR,VALPAR,NOMPAR) VALUES ('VES-EXT',' ','Cuenta Descuento Especial Ventas Extracomunitarias')"
        Datos.Sql(Sql, "", False, True)

        Sql = "INSERT INTO PAR (CODPAR,VALPAR,NOMPAR) VALUES ('CCO-SIN',' ','Cuenta Descuento Comercial Compras Exentas IVA')"
        Datos.Sql(Sql, "", False, True)
        Sql = "INSERT INTO PAR (CODPAR,VALPAR,NOMPAR) VALUES ('CCO-COM',' ','Cuenta Descuento Comercial Compras Comunitarias')"
        Datos.Sql(Sql, "", False, True)
        Sql = "INSERT INTO PAR (CODPAR,VALPAR,NOMPAR) VALUES ('CCO-EXT',' ','Cuenta Descuento Comercial Compras Extracomunitarias')"
        Datos.Sql(Sql, "", False, True)

        Sql = "INSERT INTO PAR (CODPAR,VALPAR,NOMPAR) VALUES ('CPP-SIN',' ','Cuenta Descuento Pronto pago Compras Exentas IVA')"
        Datos.Sql(Sql, "", False, True)
        Sql = "INSERT INTO PAR (CODPAR,VALPAR,NOMPAR) VALUES ('CPP-COM',' ','Cuenta Descuento Pronto pago Compras Comunitarias')"
        Datos.Sql(Sql, "", False, True)
        Sql = "INSERT INTO PAR (CODPAR,VALPAR,NOMPAR) VALUES ('CPP-EXT',' ','Cuenta Descuento Pronto pago Compras Extracomunitarias')"
        Datos.Sql(Sql, "", False, True)

        Sql = "INSERT INTO PAR (CODPAR,VALPAR,NOMPAR) VALUES ('CES-SIN',' ','Cuenta Descuento Especial Compras Exentas IVA')"
        Datos.Sql(Sql, "", False, True)
        Sql = "INSERT INTO PAR (CODPAR,VALPAR,NOMPAR) VALUES ('CES-COM',' ','Cuenta Descuento Especial Compras Comunitarias')"
        Datos.Sql(Sql, "", False, True)
        Sql = "INSERT INTO PAR (CODPAR,VALPAR,NOMPAR) VALUES ('CES-EXT',' ','Cuenta Descuento Especial Compras Extracomunitarias')"
        Datos.Sql(Sql, "", False, True)

        '----------------------------
        Sql = "ALTER TABLE FAM ADD VE1FAM CHAR(10)"
        ' Each new FAM column is CHAR(10) and is passed through Arregla_Sql before execution, as
        ' every ALTER ADD and CREATE TABLE in this class is except those in Version_32_33 and
        ' Version_31_32.
        Datos.Sql(Arregla_Sql(Sql), "", False, True)
        Sql = "ALTER TABLE FAM ADD VE2FAM CHAR(10)"
        Datos.Sql(Arregla_Sql(Sql), "", False, True)
        Sql = "ALTER TABLE FAM ADD VE3FAM CHAR(10)"
        Datos.Sql(Arregla_Sql(Sql), "", False, True)
        Sql = "ALTER TABLE FAM ADD CO1FAM CHAR(10)"
        Datos.Sql(Arregla_Sql(Sql), "", False, True)
        Sql = "ALTER TABLE FAM ADD CO2FAM CHAR(10)"
        Datos.Sql(Arregla_Sql(Sql), "", False, True)
        Sql = "ALTER TABLE FAM ADD CO3FAM CHAR(10)"
        Datos.Sql(Arregla_Sql(Sql), "", False, True)
        Sql = "ALTER TABLE FAM ADD DEVFAM CHAR(10)"
        Datos.Sql(Arregla_Sql(Sql), "", False, True)
        Sql = "ALTER TABLE FAM ADD DV1FAM CHAR(10)"
        Datos.Sql(Arregla_Sql(Sql), "", False, True)
        Sql = "ALTER TABLE FAM ADD DV2FAM CHAR(10)"
        Datos.Sql(Arregla_Sql(Sql), "", False, True)
        Sql = "ALTER TABLE FAM ADD DV3FAM CHAR(10)"
        Datos.Sql(Arregla_Sql(Sql), "", False, True)
        Sql = "ALTER TABLE FAM ADD DECFAM CHAR(10)"
        Datos.Sql(Arregla_Sql(Sql), "", False, True)
        Sql = "ALTER TABLE FAM ADD DC1FAM CHAR(10)"
        Datos.Sql(Arregla_Sql(Sql), "", False, True)
        Sql = "ALTER TABLE FAM ADD DC2FAM CHAR(10)"
        Datos.Sql(Arregla_Sql(Sql), "", False, True)
        Sql = "ALTER TABLE FAM ADD DC3FAM CHAR(10)"
        Datos.Sql(Arregla_Sql(Sql), "", False, True)

        ' Must run after the ALTERs above. It copies VENFAM into the seven new sales-side columns
        ' (VE1 to VE3, DEV, DV1 to DV3), so existing families start with their current sales
        ' account everywhere.
        Sql = "UPDATE FAM SET VE1FAM = VENFAM, VE2FAM = VENFAM, VE3FAM = VENFAM, DEVFAM = VENFAM, DV1FAM = VENFAM, DV2FAM = VENFAM, DV3FAM = VENFAM"
        Datos.Sql(Sql, "", False, True)
        ' Copies COMFAM into the seven purchase-side columns (CO1 to CO3, DEC, DC1 to DC3), the
        ' mirror of the sales update.
        Sql = "UPDATE FAM SET CO1FAM = COMFAM, CO2FAM = COMFAM, CO3FAM = COMFAM, DECFAM = COMFAM, DC1FAM = COMFAM, DC2FAM = COMFAM, DC3FAM = COMFAM"
        Datos.Sql(Sql, "", False, True)

        ' MiVersion changes before VERSION is written, so the next Version_ method computes its
        ' step from this new value.
        MiVersion = MiNuevaversion
        Sql = "UPDATE VERSION SET VER = '" & MiNuevaversion & "'"
        Datos.Sql(Sql, "", False, True)
        ' Replaces the "Espere..." text with the finished version once VERSION holds the new
        ' value.
        Abriendo.Text = "Nueva versión " & MiNuevaversion & " actualizada"
        Application.DoEvents()


    End Sub


    ''' <summary>
    ''' Adds a one-character column to both CLI and PRO.
    ''' </summary>
    Public Sub Version_35_36()


        Dim MiNuevaversion, Sql, res2 As String
        Dim t1 As Integer


        ' Same derivation as in every step: positions 3 to 5 plus one, prefixed by the first two
        ' characters.
        t1 = Val(Mid(MiVersion, 3, 3)) + 1
        MiNuevaversion = Mid(MiVersion, 1, 2) & Format(t1, "000")
        Sql = "UPDATE VERSION SET VER = 'X" & MiVersion & "'"
        Datos.Sql(Sql, "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & MiNuevaversion & " " & Datos.Datos_Catalogo_Usuario(), False)

        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiNuevaversion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor : Application.DoEvents()

        ' Without Iniciando7, a failure on either ALTER stops the step before the version is
        ' advanced.
        If Iniciando7 Then On Error Resume Next


        ' CLI gains VALCLI and PRO gains VALPRO, both CHAR(1); no existing rows are filled in.
        Sql = "ALTER TABLE CLI ADD VALCLI CHAR(1)"
        Datos.Sql(Arregla_Sql(Sql), "", False, True)
        Sql = "ALTER TABLE PRO ADD VALPRO CHAR(1)"
        Datos.Sql(Arregla_Sql(Sql), "", False, True)

        ' Advancing MiVersion here is what lets Version_36_37 run next.
        MiVersion = MiNuevaversion
        Sql = "UPDATE VERSION SET VER = '" & MiNuevaversion & "'"
        Datos.Sql(Sql, "", False, True)
        Abriendo.Text = "Nueva versión " & MiNuevaversion & " actualizada"
        Application.DoEvents()

    End Sub


    ''' <summary>
    ''' Extends the OTR, DPA and CPA tables created by Version_33_34 and removes OTR's HOROTR
    ''' column.
    ''' </summary>
    Public Sub Version_34_35()


        Dim MiNuevaversion, Sql, res2 As String
        Dim t1 As Integer


        ' Next version from positions 3 to 5, as in the other steps.
        t1 = Val(Mid(MiVersion, 3, 3)) + 1
        MiNuevaversion = Mid(MiVersion, 1, 2) & Format(t1, "000")
        Sql = "UPDATE VERSION SET VER = 'X" & MiVersion & "'"
        Datos.Sql(Sql, "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & MiNuevaversion & " " & Datos.Datos_Catalogo_Usuario(), False)

        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiNuevaversion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor : Application.DoEvents()

        ' With Iniciando7 set, the ALTERs below continue past individual failures.
        If Iniciando7 Then On Error Resume Next


        ' Adds four DECIMAL columns, PV1OTR to PV4OTR, to OTR, which Version_33_34 created.
        Sql = "ALTER TABLE OTR ADD PV1OTR DECIMAL"
        Datos.Sql(Arregla_Sql(Sql), "", False, True)
        Sql = "ALTER TABLE OTR ADD PV2OTR DECIMAL"
        Datos.Sql(Arregla_Sql(Sql), "", False, True)
        Sql = "ALTER TABLE OTR ADD PV3OTR DECIMAL"
        Datos.Sql(Arregla_Sql(Sql), "", False, True)
        Sql = "ALTER TABLE OTR ADD PV4OTR DECIMAL"
        Datos.Sql(Arregla_Sql(Sql), "", False, True)
        ' Drops HOROTR, a column Version_33_34 defined in CREATE TABLE OTR; this statement is sent
        ' without Arregla_Sql.
        Sql = "ALTER TABLE OTR DROP COLUMN HOROTR "
        Datos.Sql(Sql, "", False, True)

        ' DPA gains TARDPA CHAR(1) and, below, CPA gains OPECPA DECIMAL.
        Sql = "ALTER TABLE DPA ADD TARDPA CHAR(1)"
        Datos.Sql(Arregla_Sql(Sql), "", False, True)

        Sql = "ALTER TABLE CPA ADD OPECPA DECIMAL"
        Datos.Sql(Arregla_Sql(Sql), "", False, True)

        ' Stores the new version only after all the ALTERs above have been attempted.
        MiVersion = MiNuevaversion
        Sql = "UPDATE VERSION SET VER = '" & MiNuevaversion & "'"
        Datos.Sql(Sql, "", False, True)
        Abriendo.Text = "Nueva versión " & MiNuevaversion & " actualizada"
        Application.DoEvents()

    End Sub


    ''' <summary>
    ''' Adds columns to OPE and DIE, then creates five new tables (OTR, CPA, DPA, CONCAP, CONPAR),
    ''' each with a unique index.
    ''' </summary>
    Public Sub Version_33_34()


        Dim MiNuevaversion, Sql, res2 As String
        Dim t1 As Integer


        ' Same next-version derivation from MiVersion positions 3 to 5.
        t1 = Val(Mid(MiVersion, 3, 3)) + 1
        MiNuevaversion = Mid(MiVersion, 1, 2) & Format(t1, "000")
        Sql = "UPDATE VERSION SET VER = 'X" & MiVersion & "'"
        Datos.Sql(Sql, "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & MiNuevaversion & " " & Datos.Datos_Catalogo_Usuario(), False)

        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiNuevaversion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor : Application.DoEvents()


        ' Error suppression depends on Iniciando7, as in every step.
        If Iniciando7 Then On Error Resume Next

        ' OPE gains ESTOPE CHAR(1), CONOPE CHAR(35) and FFCOPE DATE.
        Sql = "ALTER TABLE OPE ADD ESTOPE CHAR(1)"
        Datos.Sql(Arregla_Sql(Sql), "", False, True)
        Sql = "ALTER TABLE OPE ADD CONOPE CHAR(35)"
        Datos.Sql(Arregla_Sql(Sql), "", False, True)
        Sql = "ALTER TABLE OPE ADD FFCOPE DATE"
        Datos.Sql(Arregla_Sql(Sql), "", False, True)

        ' DIE gains a MEMO text column, a DECIMAL amount column, a CHAR(35) column, three DATE
        ' columns and ESTDIE CHAR(1).
        Sql = "ALTER TABLE DIE ADD TXTDIE MEMO"
        Datos.Sql(Arregla_Sql(Sql), "", False, True)
        Sql = "ALTER TABLE DIE ADD IMPDIE DECIMAL"
        Datos.Sql(Arregla_Sql(Sql), "", False, True)
        Sql = "ALTER TABLE DIE ADD JEFDIE CHAR(35)"
        Datos.Sql(Arregla_Sql(Sql), "", False, True)
        Sql = "ALTER TABLE DIE ADD FPRDIE DATE"
        Datos.Sql(Arregla_Sql(Sql), "", False, True)
        Sql = "ALTER TABLE DIE ADD INIDIE DATE"
        Datos.Sql(Arregla_Sql(Sql), "", False, True)
        Sql = "ALTER TABLE DIE ADD FINDIE DATE"
        Datos.Sql(Arregla_Sql(Sql), "", False, True)
        Sql = "ALTER TABLE DIE ADD ESTDIE CHAR(1)"
        Datos.Sql(Arregla_Sql(Sql), "", False, True)

        'tablas

        Sql = "CREATE TABLE OTR ( " &
        "OPEOTR DECIMAL, " &
        " CAPOTR CHAR(15), " &
        " PAROTR CHAR(15), " &
        " HOROTR DECIMAL, " &
        " UNIOTR DECIMAL )  "
        ' OTR is created with five columns, including HOROTR, which Version_34_35 drops again.
        Datos.Sql(Arregla_Sql(Sql), "", False, True)

        ' The unique index rejects a second OTR row with the same OPEOTR, CAPOTR and PAROTR
        ' combination.
        Sql = "CREATE UNIQUE INDEX [I_OTR] ON [OTR]([OPEOTR],[CAPOTR],[PAROTR])"
        Datos.Sql(Sql, "", False, True)


        Sql = "CREATE TABLE CPA ( " &
        "DOCCPA CHAR(3), " &
        " TIPCPA CHAR(1), " &
        " NUMCPA DECIMAL, " &
        " CLICPA DECIMAL, " &
        " DIECPA DECIMAL, " &
        " OBSCPA MEMO, " &
        " EMPCPA CHAR(10), " &
        " FECCPA DATE )  "
        ' CPA is keyed by document code, type and number through the index below.
        Datos.Sql(Arregla_Sql(Sql), "", False, True)

        Sql = "CREATE UNIQUE INDEX [I_CPA] ON [CPA]([DOCCPA],[TIPCPA],[NUMCPA])"
        Datos.Sql(Sql, "", False, True)

        ' DPA's key repeats CPA's three key columns and adds LINDPA, so several DPA rows can share
        ' one DOCCPA, TIPCPA and NUMCPA combination.
        Sql = "CREATE TABLE DPA ( " &
        "DOCDPA CHAR(3), " &
        " TIPDPA CHAR(1), " &
        " NUMDPA DECIMAL, " &
        " LINDPA DECIMAL, " &
        " OPEDPA DECIMAL, " &
        " HORDPA DECIMAL, " &
        " CANDPA DECIMAL, " &
        " CAPDPA CHAR(15), " &
        " PARDPA CHAR(15), " &
        " TXTDPA MEMO, " &
        " PHODPA DECIMAL, " &
        " PCADPA DECIMAL )  "
        Datos.Sql(Arregla_Sql(Sql), "", False, True)

        ' Unique on four columns: a repeated line number under the same document key is rejected.
        Sql = "CREATE UNIQUE INDEX [I_DPA] ON [DPA]([DOCDPA],[TIPDPA],[NUMDPA],[LINDPA])"
        Datos.Sql(Sql, "", False, True)

        Sql = "CREATE TABLE CONCAP ( " &
        "CODCONCAP CHAR(15), " &
        " DESCONCAP CHAR(65) )  "
        ' CONCAP pairs a 15-character code with a 65-character description and is unique on the
        ' code.
        Datos.Sql(Arregla_Sql(Sql), "", False, True)

        Sql = "CREATE UNIQUE INDEX [I_CONCAP] ON [CONCAP]([CODCONCAP])"
        Datos.Sql(Sql, "", False, True)

        Sql = "CREATE TABLE CONPAR ( " &
        "CAPCONPAR CHAR(15), " &
        " CODCONPAR CHAR(15), " &
        " DESCONPAR CHAR(65) )  "
        ' CONPAR is unique on CAPCONPAR plus CODCONPAR, so the same CODCONPAR may appear under
        ' different CAPCONPAR values.
        Datos.Sql(Arregla_Sql(Sql), "", False, True)

        Sql = "CREATE UNIQUE INDEX [I_CONPAR] ON [CONPAR]([CAPCONPAR],[CODCONPAR])"
        Datos.Sql(Sql, "", False, True)

        ' Records the new version once all five tables and their indexes have been attempted.
        MiVersion = MiNuevaversion
        Sql = "UPDATE VERSION SET VER = '" & MiNuevaversion & "'"
        Datos.Sql(Sql, "", False, True)
        Abriendo.Text = "Nueva versión " & MiNuevaversion & " actualizada"
        Application.DoEvents()

    End Sub


    ''' <summary>
    ''' Creates the CFGSQL table and its unique index on CODCFGSQL.
    ''' </summary>
    Public Sub Version_32_33()


        Dim MiNuevaversion, Sql, res2 As String
        Dim t1 As Integer


        ' Next version from MiVersion positions 3 to 5.
        t1 = Val(Mid(MiVersion, 3, 3)) + 1
        MiNuevaversion = Mid(MiVersion, 1, 2) & Format(t1, "000")
        Sql = "UPDATE VERSION SET VER = 'X" & MiVersion & "'"
        Datos.Sql(Sql, "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & MiNuevaversion & " " & Datos.Datos_Catalogo_Usuario(), False)

        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiNuevaversion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor : Application.DoEvents()


        ' Error suppression applies only during Iniciando7.
        If Iniciando7 Then On Error Resume Next


        ' CODCFGSQL is a 35-character code; the other two columns are MEMO text.
        Sql = "CREATE TABLE CFGSQL ( " &
        "CODCFGSQL CHAR(35), " &
        " DESCFGSQL MEMO, " &
        " INSCFGSQL MEMO )  "
        ' This step adapts types inline instead of calling Arregla_Sql: on SQL Server each " MEMO"
        ' becomes " NTEXT" before execution.
        If SqlServer Then
            Sql = Replace(Sql, " DATE", " SMALLDATETIME")
            Sql = Replace(Sql, " MEMO", " NTEXT")
        End If
        Datos.Sql(Sql, "", False, True)

        ' Uniqueness on CODCFGSQL means a configuration code can be stored only once.
        Sql = "CREATE UNIQUE INDEX [I_CFGSQL] ON [CFGSQL]([CODCFGSQL])"
        Datos.Sql(Sql, "", False, True)


        ' Advancing the version here lets Version_33_34 run next.
        MiVersion = MiNuevaversion
        Sql = "UPDATE VERSION SET VER = '" & MiNuevaversion & "'"
        Datos.Sql(Sql, "", False, True)
        Abriendo.Text = "Nueva versión " & MiNuevaversion & " actualizada"
        Application.DoEvents()

    End Sub

    ''' <summary>
    ''' Recreates REPCO1 in CO1 and REPPA1 in PA1 as DECIMAL columns.
    ''' </summary>
    Public Sub Version_31_32()


        Dim MiNuevaversion, Sql, res2 As String
        Dim t1 As Integer


        ' Next version from positions 3 to 5, as in the other steps.
        t1 = Val(Mid(MiVersion, 3, 3)) + 1
        MiNuevaversion = Mid(MiVersion, 1, 2) & Format(t1, "000")
        Sql = "UPDATE VERSION SET VER = 'X" & MiVersion & "'"
        Datos.Sql(Sql, "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & MiNuevaversion & " " & Datos.Datos_Catalogo_Usuario(), False)

        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiNuevaversion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor : Application.DoEvents()


        ' With Iniciando7 set, a DROP that fails because the column is absent is skipped and the
        ' ADD still runs.
        If Iniciando7 Then On Error Resume Next


        ' Dropping before adding discards any existing REPCO1 and REPPA1 values; the columns come
        ' back empty as DECIMAL.
        Sql = "ALTER TABLE CO1 DROP COLUMN REPCO1 "
        Datos.Sql(Sql, "", False, True)
        Sql = "ALTER TABLE PA1 DROP COLUMN REPPA1 "
        Datos.Sql(Sql, "", False, True)


        Sql = "ALTER TABLE CO1 ADD REPCO1 DECIMAL"
        If SqlServer Then
            Sql = Replace(Sql, " DATE", " SMALLDATETIME")
        End If
        ' The ADD for CO1 is sent without Arregla_Sql, after the SqlServer-only replacement above.
        Datos.Sql(Sql, "", False, True)

        Sql = "ALTER TABLE PA1 ADD REPPA1 DECIMAL"
        If SqlServer Then
            Sql = Replace(Sql, " DATE", " SMALLDATETIME")
        End If
        ' PA1 receives the same DECIMAL column as CO1, by the same route.
        Datos.Sql(Sql, "", False, True)


        ' First step in this class: the version it stores is the starting point for Version_32_33.
        MiVersion = MiNuevaversion
        Sql = "UPDATE VERSION SET VER = '" & MiNuevaversion & "'"
        Datos.Sql(Sql, "", False, True)
        Abriendo.Text = "Nueva versión " & MiNuevaversion & " actualizada"
        Application.DoEvents()

    End Sub


End Class
