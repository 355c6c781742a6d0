' Applies a chain of database schema and parameter upgrades, one method per step, each moving the
' stored version number forward by one. Each method follows the same sequence: it derives the next
' version from the shared MiVersion and marks the VERSION row with an X-prefixed copy of the
' current version. It then shows progress on the Abriendo label, runs its ALTER, CREATE or UPDATE
' statements, and finally stores the new version and updates MiVersion. Each step computes its
' target from MiVersion, not from its own name, so the methods must run one after another in
' ascending order for the stored number to match the changes applied. Many statements branch on
' SqlServer, and only the SQL Server branch gets NOT NULL defaults and a clustered key.
Imports Meltavia.Comun_Publico.Funciones
Imports Meltavia.Comun_Publico
Imports System.Data.OleDb
Imports System.Data.SqlClient

Partial Public Class FR_INICIO
    Inherits Form

    ''' <summary>
    ''' Widens the PAR value column, rewrites the ERDATOSCOB field list, adds two amount columns to
    ''' COB and PAG, and rewrites the ERDATOSART field list for installations that pass the checks
    ''' below.
    ''' </summary>
    Public Sub Version_386_387()
        Dim MSql, N_VERSION As String


        ' Characters three to five of MiVersion hold the step number, and the first two are kept
        ' as a prefix. A value ending in 386 gives NVer 387, and N_VERSION is the same two leading
        ' characters followed by 387. Format "000" keeps three digits, so 7 becomes 007, and
        ' non-numeric characters make Val return 0, giving 001.
        Dim NVer As Integer = Val(Mid(MiVersion, 3, 3)) + 1
        N_VERSION = Mid(MiVersion, 1, 2) & Format(NVer, "000")

        ' Marks the row with an X before any change, so if the method stops before its final
        ' UPDATE, VERSION keeps this marked value instead of claiming either version.
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'",
            "", False, True)

        ' Logged before the work starts, so the attempt is recorded even if a later statement
        ' stops the method.
        Depura("Actualizando versión " & MiVersion & " a " & N_VERSION & " " & Datos_Catalogo_Usuario(), False)

        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & N_VERSION & ". Espere..."

        Cursor.Current = Cursors.WaitCursor
        ' DoEvents lets the label and wait cursor repaint before the statements below hold the UI
        ' thread.
        Application.DoEvents()

        ' Only while Iniciando7 is true are statement errors skipped, so a failing ALTER does not
        ' stop the remaining steps. One example is re-adding a column left by an earlier partial
        ' run. Otherwise an error leaves the method before the new version is stored.
        If Iniciando7 Then On Error Resume Next

        ' --------------------------------------------------------------------
        ' VALOR DE PARAMETROS PASA A 200 POSICIONES
        ' --------------------------------------------------------------------

        MSql = "ALTER TABLE PAR ALTER COLUMN VALPAR CHAR(200)"
        ' The widening must come first so the field lists written to VALPAR below fit: the
        ' ERDATOSCOB list is 171 characters and the longest ERDATOSART list is 192.
        Sql(Arregla_Sql(MSql), "", False, True)

        ' Ajustamos datos rutinas erase
        Datos.Sql("UPDATE PAR SET VALPAR = 'DOCCOB,TIPCOB,CDCCOB,NRCCOB,ORDCOB,CLICOB,FECCOB,FEVCOB,HOYCOB,OPECOB,IMPCOB,BDECOB,AGECOB,OBSCOB,JUSCOB,FPACOB,USUCOB,CAJCOB,HORCOB,ESTCCOB,TALCOB,VIMPCOB,VGASCOB,VPAGCOB' WHERE CODPAR = 'ERDATOSCOB'",
                  "", False, True)

        ' MSSQL
        ' --------------------------------------------------------------------------------------------------------------------
        If SqlServer Then
            ' On SQL Server the new amount columns are NOT NULL with a default of 0, so existing
            ' COB rows get 0 at once. The other branch adds them with no default, so existing rows
            ' there hold null.
            MSql = "ALTER TABLE COB ADD VIMPCOB DECIMAL NOT NULL DEFAULT 0"
            Sql(Arregla_Sql(MSql), "", False, True)
            MSql = "ALTER TABLE COB ADD VGASCOB DECIMAL NOT NULL DEFAULT 0"
            Sql(Arregla_Sql(MSql), "", False, True)
            ' --------------------------------------------------------------------------------------------------------------------
            ' PAGARES
            ' --------------------------------------------------------------------------------------------------------------------
            MSql = "ALTER TABLE PAG ADD VIMPPAG DECIMAL NOT NULL DEFAULT 0"
            ' The same pair of amount columns goes to PAG, with names ending in PAG instead of
            ' COB.
            Sql(Arregla_Sql(MSql), "", False, True)
            MSql = "ALTER TABLE PAG ADD VGASPAG DECIMAL NOT NULL DEFAULT 0"
            Sql(Arregla_Sql(MSql), "", False, True)
            ' --------------------------------------------------------------------------------------------------------------------
        Else
            ' MACCESS
            ' --------------------------------------------------------------------------------------------------------------------
            MSql = "ALTER TABLE COB ADD VIMPCOB DECIMAL"
            ' Plain DECIMAL with no NOT NULL or default, still passed through Arregla_Sql like the
            ' SQL Server statements.
            Sql(Arregla_Sql(MSql), "", False, True)
            MSql = "ALTER TABLE COB ADD VGASCOB DECIMAL"
            Sql(Arregla_Sql(MSql), "", False, True)
            ' --------------------------------------------------------------------------------------------------------------------
            ' PAGARES
            ' --------------------------------------------------------------------------------------------------------------------
            MSql = "ALTER TABLE PAG ADD VIMPPAG DECIMAL"
            Sql(Arregla_Sql(MSql), "", False, True)
            MSql = "ALTER TABLE PAG ADD VGASPAG DECIMAL"
            Sql(Arregla_Sql(MSql), "", False, True)
            ' --------------------------------------------------------------------------------------------------------------------
        End If

        ' Each of the three checks picks an installation by Empresa or by the first two characters
        ' of Glo_EmpDir, and applies only when parameter PORTA is "S". The lists differ only in
        ' their price columns: PV1ART without PV2ART, PV2ART without PV1ART, or both.
        If (Empresa("CELDA") Or Mid(Glo_EmpDir, 1, 2) = "JC") And Par("PORTA") = "S" Then
            Datos.Sql("UPDATE PAR SET VALPAR = 'CODART,EANART,CO1ART,DESART,FAMART,PV1ART,PV3ART,PV4ART,PV5ART,BLQART,AVIART,TE1ART,TE2ART,TARART,DTCLART,ENVART,LOTART,DT1ART,ESTART,DIFART,OF1ART,OF2ART,IOFART,FOFART,LINART,MINCLIART' WHERE CODPAR = 'ERDATOSART'",
                      "", False, True)
        End If
        ' All three blocks write the same ERDATOSART row. If more than one condition holds, the
        ' later block's list replaces the earlier one.
        If (Empresa("BRASADEX") Or Mid(Glo_EmpDir, 1, 2) = "PR") And Par("PORTA") = "S" Then
            Datos.Sql("UPDATE PAR SET VALPAR = 'CODART,EANART,CO1ART,DESART,FAMART,PV2ART,PV3ART,PV4ART,PV5ART,BLQART,AVIART,TE1ART,TE2ART,TARART,DTCLART,ENVART,LOTART,DT1ART,ESTART,DIFART,OF1ART,OF2ART,IOFART,FOFART,LINART,MINCLIART' WHERE CODPAR = 'ERDATOSART'",
                      "", False, True)
        End If
        ' This list is the longest, with 27 names and 192 characters, still within the 200
        ' characters set above.
        If (Empresa("CCH") Or Mid(Glo_EmpDir, 1, 2) = "CC") And Par("PORTA") = "S" Then
            Datos.Sql("UPDATE PAR SET VALPAR = 'CODART,EANART,CO1ART,DESART,FAMART,PV1ART,PV2ART,PV3ART,PV4ART,PV5ART,BLQART,AVIART,TE1ART,TE2ART,TARART,DTCLART,ENVART,LOTART,DT1ART,ESTART,DIFART,OF1ART,OF2ART,IOFART,FOFART,LINART,MINCLIART' WHERE CODPAR = 'ERDATOSART'",
                      "", False, True)
        End If

        ' --------------------------------------------------------------------------------------------------------------------

        MiVersion = N_VERSION
        ' Stored only after every change, replacing the X-marked value. MiVersion is updated first
        ' so the next method in the chain derives its target from this number.
        Sql("UPDATE VERSION SET VER = '" & N_VERSION & "'",
             "", False, True)

        '    ' -FINAL DEL MANTENIMIENTO DE VERSIONES-
        '    ' ********************************************************************************

        Abriendo.Text = "Nueva versión " & N_VERSION & " actualizada"

        ' Repaints the final status text before control returns to the caller.
        Application.DoEvents()

    End Sub
    ''' <summary>
    ''' Adds three discount columns to PRO. There is no SqlServer branch, so both database kinds get
    ''' the same plain DECIMAL columns.
    ''' </summary>
    Public Sub Version_385_386()
        Dim MSql, N_VERSION As String


        ' Same derivation as in Version_386_387, which reads the MiVersion this method stores.
        Dim NVer As Integer = Val(Mid(MiVersion, 3, 3)) + 1
        N_VERSION = Mid(MiVersion, 1, 2) & Format(NVer, "000")

        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'",
             "", False, True)

        Depura("Actualizando versión " & MiVersion & " a " & N_VERSION & " " & Datos_Catalogo_Usuario(), False)

        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & N_VERSION & ". Espere..."

        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        ' Without Iniciando7, an error from any ALTER below leaves the method with VERSION still
        ' X-marked.
        If Iniciando7 Then On Error Resume Next

        ' --------------------------------------------------------------------
        ' CAMPOS DE DESCUENTOS LINEAS 4 5 6
        ' --------------------------------------------------------------------

        MSql = "ALTER TABLE PRO ADD DC1PRO DECIMAL"
        ' Each column gets its own ALTER, so under On Error Resume Next a failure on one does not
        ' prevent the other two from being added.
        Sql(Arregla_Sql(MSql), "", False, True)
        MSql = "ALTER TABLE PRO ADD DP1PRO DECIMAL"
        Sql(Arregla_Sql(MSql), "", False, True)
        MSql = "ALTER TABLE PRO ADD DE1PRO DECIMAL"
        Sql(Arregla_Sql(MSql), "", False, True)

        ' --------------------------------------------------------------------

        MiVersion = N_VERSION
        ' Clears the X mark by storing the next number; Version_386_387 depends on this value.
        Sql("UPDATE VERSION SET VER = '" & N_VERSION & "'",
             "", False, True)

        '    ' -FINAL DEL MANTENIMIENTO DE VERSIONES-
        '    ' ********************************************************************************

        Abriendo.Text = "Nueva versión " & N_VERSION & " actualizada"

        Application.DoEvents()

    End Sub
    ''' <summary>
    ''' Widens DOCBLQ in BLQ and adds a quantity column to DF2, with the same statements on both
    ''' database kinds.
    ''' </summary>
    Public Sub Version_384_385()
        Dim MSql, N_VERSION As String


        Dim NVer As Integer = Val(Mid(MiVersion, 3, 3)) + 1
        N_VERSION = Mid(MiVersion, 1, 2) & Format(NVer, "000")

        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'",
             "", False, True)

        Depura("Actualizando versión " & MiVersion & " a " & N_VERSION & " " & Datos_Catalogo_Usuario(), False)

        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & N_VERSION & ". Espere..."

        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next

        ' --------------------------------------------------------------------
        ' LIBROS BLOQUEADOS DOCUMENTO PASA A 50 POSICIONES PARA PODER USARLO
        ' COMO FORMATO DE DETALLE EDI Y REFERENCIA DE DETALLE EDI
        ' --------------------------------------------------------------------

        MSql = "ALTER TABLE BLQ ALTER COLUMN DOCBLQ CHAR(50) NOT NULL"
        ' The ALTER COLUMN restates NOT NULL because on SQL Server an ALTER COLUMN without it
        ' makes the column nullable.
        Sql(Arregla_Sql(MSql), "", False, True)

        ' --------------------------------------------------------------------
        ' CANTIDAD EN METROS LINEALES
        ' --------------------------------------------------------------------

        MSql = "ALTER TABLE DF2 ADD CANMLDF2 DECIMAL"
        ' Plain DECIMAL with no default, so existing DF2 rows hold null in the new column.
        Sql(Arregla_Sql(MSql), "", False, True)

        ' MiVersion moves forward before the VERSION row, as in every step.
        MiVersion = N_VERSION
        Sql("UPDATE VERSION SET VER = '" & N_VERSION & "'",
             "", False, True)

        '    ' -FINAL DEL MANTENIMIENTO DE VERSIONES-
        '    ' ********************************************************************************

        Abriendo.Text = "Nueva versión " & N_VERSION & " actualizada"

        Application.DoEvents()

    End Sub
    ''' <summary>
    ''' Adds the line-printing flags IMPDF2DES to DES and IMPDF2 to DF2, with a default only on SQL
    ''' Server.
    ''' </summary>
    Public Sub Version_383_384()
        Dim MSql, N_VERSION As String


        Dim NVer As Integer = Val(Mid(MiVersion, 3, 3)) + 1
        N_VERSION = Mid(MiVersion, 1, 2) & Format(NVer, "000")

        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'",
             "", False, True)

        Depura("Actualizando versión " & MiVersion & " a " & N_VERSION & " " & Datos_Catalogo_Usuario(), False)

        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & N_VERSION & ". Espere..."

        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next

        '   ENERO 2020 ---------------------------------------------------
        '---------------------------------------------------------------------------
        ' IMPRESION DE LINEAS DE DOCUMENTO
        ' ---------------------------------------------------------------------------

        If SqlServer Then

            ' On SQL Server the default 'S' applies to rows inserted later. The column allows
            ' nulls and the ALTER has no WITH VALUES, so existing DES and DF2 rows get null.
            MSql = "ALTER TABLE DES ADD IMPDF2DES CHAR(1) DEFAULT 'S'"
            Sql(Arregla_Sql(MSql), "", False, True)

            MSql = "ALTER TABLE DF2 ADD IMPDF2 CHAR(1) DEFAULT 'S'"
            Sql(Arregla_Sql(MSql), "", False, True)
        Else

            ' No default here, so later rows hold null unless the code that inserts them supplies
            ' a value.
            MSql = "ALTER TABLE DES ADD IMPDF2DES CHAR(1)"
            Sql(Arregla_Sql(MSql), "", False, True)

            MSql = "ALTER TABLE DF2 ADD IMPDF2 CHAR(1)"
            Sql(Arregla_Sql(MSql), "", False, True)

        End If


        MiVersion = N_VERSION
        Sql("UPDATE VERSION SET VER = '" & N_VERSION & "'",
             "", False, True)

        '    ' -FINAL DEL MANTENIMIENTO DE VERSIONES-
        '    ' ********************************************************************************

        Abriendo.Text = "Nueva versión " & N_VERSION & " actualizada"

        Application.DoEvents()

    End Sub
    ''' <summary>
    ''' Adds notes columns OBSDF1 and OBSDF2 of type MEMO.
    ''' </summary>
    Public Sub Version_382_383()
        Dim MSql, N_VERSION As String


        Dim NVer As Integer = Val(Mid(MiVersion, 3, 3)) + 1
        N_VERSION = Mid(MiVersion, 1, 2) & Format(NVer, "000")

        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'",
             "", False, True)

        Depura("Actualizando versión " & MiVersion & " a " & N_VERSION & " " & Datos_Catalogo_Usuario(), False)

        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & N_VERSION & ". Espere..."

        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next

        '   ENERO 2020 ---------------------------------------------------
        '---------------------------------------------------------------------------
        ' NOTAS DOCUMENTOS VAN MEMO
        ' ---------------------------------------------------------------------------

        MSql = "ALTER TABLE DF1 ADD OBSDF1 MEMO"
        ' MEMO is used with no SqlServer check, and the same text goes through Arregla_Sql for
        ' both database kinds.
        Sql(Arregla_Sql(MSql), "", False, True)

        MSql = "ALTER TABLE DF2 ADD OBSDF2 MEMO"
        Sql(Arregla_Sql(MSql), "", False, True)


        MiVersion = N_VERSION
        Sql("UPDATE VERSION SET VER = '" & N_VERSION & "'",
             "", False, True)

        '    ' -FINAL DEL MANTENIMIENTO DE VERSIONES-
        '    ' ********************************************************************************

        Abriendo.Text = "Nueva versión " & N_VERSION & " actualizada"

        Application.DoEvents()

    End Sub
    ''' <summary>
    ''' Only appends TALCOB to the ERDATOSCOB list, so no MSql variable is needed.
    ''' </summary>
    Public Sub Version_381_382()
        Dim N_VERSION As String

        Dim NVer As Integer = Val(Mid(MiVersion, 3, 3)) + 1
        N_VERSION = Mid(MiVersion, 1, 2) & Format(NVer, "000")

        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'",
             "", False, True)

        Depura("Actualizando versión " & MiVersion & " a " & N_VERSION & " " & Datos_Catalogo_Usuario(), False)

        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & N_VERSION & ". Espere..."

        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next

        ' TALON CARGOS Y ABONOS
        If SqlServer Then
            ' Runs on SQL Server only. RTRIM removes the CHAR padding before appending, so
            ' 'DOCCOB,TIPCOB' padded to the column width becomes 'DOCCOB,TIPCOB,TALCOB' rather
            ' than having the text land after the spaces. The NOT LIKE '%TALCOB%' condition makes
            ' a repeated run change nothing.
            Sql("UPDATE PAR SET VALPAR = RTRIM(VALPAR) + ',TALCOB' WHERE CODPAR = 'ERDATOSCOB' AND NOT (VALPAR LIKE '%TALCOB%')",
                    "", False, True)
        End If
        ' FIN TALÓN CARGOS Y ABONOS

        MiVersion = N_VERSION
        Sql("UPDATE VERSION SET VER = '" & N_VERSION & "'",
             "", False, True)

        '    ' -FINAL DEL MANTENIMIENTO DE VERSIONES-
        '    ' ********************************************************************************

        Abriendo.Text = "Nueva versión " & N_VERSION & " actualizada"

        Application.DoEvents()

    End Sub
    ''' <summary>
    ''' Adds the decimal column IMHORCPC to CPC, identical for both database kinds.
    ''' </summary>
    Public Sub Version_380_381()
        Dim MSql, N_VERSION As String

        Dim NVer As Integer = Val(Mid(MiVersion, 3, 3)) + 1
        N_VERSION = Mid(MiVersion, 1, 2) & Format(NVer, "000")

        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'",
             "", False, True)

        Depura("Actualizando versión " & MiVersion & " a " & N_VERSION & " " & Datos_Catalogo_Usuario(), False)

        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & N_VERSION & ". Espere..."

        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next

        ' --------------------------------------------------------------------
        '  PASA HORAS DE LA TAREA A LA CUENTA
        ' --------------------------------------------------------------------

        MSql = "ALTER TABLE CPC ADD IMHORCPC DECIMAL"
        ' No default, so existing CPC rows hold null in the new column.
        Sql(Arregla_Sql(MSql), "", False, True)

        ' --------------------------------------------------------------------

        MiVersion = N_VERSION
        Sql("UPDATE VERSION SET VER = '" & N_VERSION & "'",
             "", False, True)

        '    ' -FINAL DEL MANTENIMIENTO DE VERSIONES-
        '    ' ********************************************************************************

        Abriendo.Text = "Nueva versión " & N_VERSION & " actualizada"

        Application.DoEvents()

    End Sub
    ''' <summary>
    ''' Creates table MODPRM and then its unique key on CODMODPRM.
    ''' </summary>
    Public Sub Version_379_380()
        Dim MSql, N_VERSION As String

        Dim NVer As Integer = Val(Mid(MiVersion, 3, 3)) + 1
        N_VERSION = Mid(MiVersion, 1, 2) & Format(NVer, "000")


        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'",
             "", False, True)

        Depura("Actualizando versión " & MiVersion & " a " & N_VERSION & " " & Datos_Catalogo_Usuario(), False)

        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & N_VERSION & ". Espere..."

        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next

        ' --------------------------------------------------------------------
        ' TABLA MODIFICACIONES DE PRECIO
        ' --------------------------------------------------------------------

        MSql = "CREATE TABLE MODPRM ( CODMODPRM INTEGER NOT NULL ,  USUMODPRM CHAR(10) NOT NULL ,  PROMODPRM INTEGER NOT NULL ,  ARTMODPRM VARCHAR(15) NOT NULL ,  DESMODPRM VARCHAR(65) ,  TXTMODPRM VARCHAR(65) ,  FECMODPRM DATE NOT NULL ,  PREMODPRM DECIMAL NOT NULL ,  DT1MODPRM DECIMAL NOT NULL ,  DT2MODPRM DECIMAL NOT NULL ,  DT3MODPRM DECIMAL NOT NULL )  "
        ' The table must exist before the key or index statement below, which refers to it. On a
        ' repeated run the CREATE fails and is skipped only under Iniciando7.
        Sql(Arregla_Sql(MSql), "", False, True)

        If SqlServer Then
            ' SQL Server gets a clustered primary key named I_MODPRM. The other branch gets a
            ' unique index of the same name, so both reject duplicate CODMODPRM values.
            Sql("ALTER TABLE [MODPRM] WITH NOCHECK ADD " &
                "CONSTRAINT [I_MODPRM] PRIMARY KEY CLUSTERED ([CODMODPRM]) ON [PRIMARY]",
                "", False, True)
        Else
            ' Todos los indices son uniques, no permitimos duplicados
            Sql("CREATE UNIQUE INDEX [I_MODPRM] ON [MODPRM]([CODMODPRM])",
                "", False, True)
        End If

        MiVersion = N_VERSION
        Sql("UPDATE VERSION SET VER = '" & N_VERSION & "'",
             "", False, True)

        '    ' -FINAL DEL MANTENIMIENTO DE VERSIONES-
        '    ' ********************************************************************************

        Abriendo.Text = "Nueva versión " & N_VERSION & " actualizada"

        Application.DoEvents()

    End Sub
    ''' <summary>
    ''' Adds the location column UBIHINM to HINM.
    ''' </summary>
    Public Sub Version_378_379()
        Dim MSql, N_VERSION As String
        Dim NVer As Integer = Val(Mid(MiVersion, 3, 3)) + 1
        N_VERSION = Mid(MiVersion, 1, 2) & Format(NVer, "000")


        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'",
             "", False, True)

        Depura("Actualizando versión " & MiVersion & " a " & N_VERSION & " " & Datos_Catalogo_Usuario(), False)

        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & N_VERSION & ". Espere..."

        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next

        ' --------------------------------------------------------------------
        ' UBICAIÓN EN HIN
        ' --------------------------------------------------------------------

        MSql = "ALTER TABLE HINM ADD UBIHINM VARCHAR(20)"
        ' VARCHAR(20) with no default, so existing HINM rows hold null.
        Sql(Arregla_Sql(MSql), "", False, True)

        MiVersion = N_VERSION
        Sql("UPDATE VERSION SET VER = '" & N_VERSION & "'",
             "", False, True)

        '    ' -FINAL DEL MANTENIMIENTO DE VERSIONES-
        '    ' ********************************************************************************

        Abriendo.Text = "Nueva versión " & N_VERSION & " actualizada"

        Application.DoEvents()

    End Sub
    ''' <summary>
    ''' Renames parameter VTO to VTOCLI, creates VTOPRO with the same value, and widens the PAI
    ''' columns to 50 characters in six tables.
    ''' </summary>
    Public Sub Version_377_378()

        Dim MSql, N_VERSION As String
        Dim NVer As Integer = Val(Mid(MiVersion, 3, 3)) + 1
        N_VERSION = Mid(MiVersion, 1, 2) & Format(NVer, "000")


        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'",
             "", False, True)

        Depura("Actualizando versión " & MiVersion & " a " & N_VERSION & " " & Datos_Catalogo_Usuario(), False)

        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & N_VERSION & ". Espere..."

        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next

        ' PARAMETROS CENTRALIZADOS
        Sql("UPDATE PAR SET CODPAR = 'VTOCLI', NOMPAR = 'Detalla apuntes/vencimientos en asientos facturas clientes' WHERE CODPAR = 'VTO'",
                          "", False, True)
        ' The 'N' value, stored with USUPAR XTODOS, lasts only until the next two statements copy
        ' the VTOCLI value over it.
        Sql("INSERT INTO PAR (CODPAR,USUPAR,VALPAR,NOMPAR) VALUES ('VTOPRO','XTODOS','N','Detalla apuntes/vencimientos en asientos facturas proveedores')",
                             "", False, True)
        ' Must run after the rename above, because VTOCLI exists only once VTO has been renamed.
        ' Rows(0) needs at least one VTOCLI row.
        Dim Rs As DataSet = Sel("SELECT VALPAR FROM PAR WHERE CODPAR = 'VTOCLI'",
               "", "", False, False, "", "", False)
        ' Appending "" turns a DBNull value into an empty string, and Replace doubles single
        ' quotes so the value stays a valid SQL literal: S stays S, and O'X becomes O''X. VTOPRO
        ' ends with the first VTOCLI row's value.
        Sql("UPDATE PAR SET VALPAR = '" & Replace(Rs.Tables(0).Rows(0).Item(0) & "", "'", "''") & "' WHERE CODPAR = 'VTOPRO'",
                       "", False, True)

        ' Each table gets its own ALTER, so under Iniciando7 a failure on one table does not block
        ' the other five.
        MSql = "ALTER TABLE CLI ALTER COLUMN PAICLI VARCHAR(50)"
        Sql(Arregla_Sql(MSql), "", False, True)
        MSql = "ALTER TABLE DIE ALTER COLUMN PAIDIE VARCHAR(50)"
        Sql(Arregla_Sql(MSql), "", False, True)
        MSql = "ALTER TABLE PDCLI ALTER COLUMN PAIPDCLI VARCHAR(50)"
        Sql(Arregla_Sql(MSql), "", False, True)
        MSql = "ALTER TABLE PDDIE ALTER COLUMN PAIPDDIE VARCHAR(50)"
        Sql(Arregla_Sql(MSql), "", False, True)

        ' The supplier-side PAI columns in PRO and DIP get the same 50-character width as the
        ' client-side ones above.
        MSql = "ALTER TABLE PRO ALTER COLUMN PAIPRO VARCHAR(50)"
        Sql(Arregla_Sql(MSql), "", False, True)
        MSql = "ALTER TABLE DIP ALTER COLUMN PAIDIP VARCHAR(50)"
        Sql(Arregla_Sql(MSql), "", False, True)
        ' FIN PAIS EN LUGAR DE ESTADO



        MiVersion = N_VERSION
        ' The new version is stored only after the parameter copy and all six widenings have run.
        Sql("UPDATE VERSION SET VER = '" & N_VERSION & "'",
             "", False, True)

        '    ' -FINAL DEL MANTENIMIENTO DE VERSIONES-
        '    ' ********************************************************************************

        Abriendo.Text = "Nueva versión " & N_VERSION & " actualizada"

        ' Repaints the final status text before the caller continues with the next step.
        Application.DoEvents()

    End Sub


End Class
