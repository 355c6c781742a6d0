' Step-by-step upgrades of the application database schema, each method raising the stored version
' by one step. Every Version_ method follows the same sequence: it derives the target version from
' the shared MiVersion, overwrites the VERSION table with the old version prefixed by "X", logs
' the step and shows it on the Abriendo label, runs its DDL through Arregla_Sql and Datos.SQL, and
' finally assigns MiVersion and writes the new value. The target comes from MiVersion rather than
' from the method name, so the methods have to run in ascending order, one per step. Behaviour
' also depends on the shared flags Iniciando7, SqlServer and Haz_Susti_Tablas. Sql_Sin_Susti runs
' one statement with Haz_Susti_Tablas switched off for that call.
Imports WinSCP
Imports [Select].Pdf
Imports Newtonsoft.Json
Partial Public Class FR_INICIO
    Inherits System.Windows.Forms.Form

#Region "Actualizaciones"
    ''' <summary>
    ''' Adds column CODORITAR to TAR. The header is identical in every Version_ method; the comments
    ''' here explain it once for all of them.
    ''' </summary>
    Public Sub Version_1114_1115()
        Dim SQL As String
        Dim Mikopia As Integer
        Dim MiHora As String
        Dim Minueva As String

        ' Characters 3 to 6 of MiVersion form the step counter. For example, if MiVersion is
        ' "101114", Mid gives "1114", Val gives 1114, and adding one gives 1115. If those
        ' characters are not numeric, Val yields 0, so the counter becomes 1.
        Mikopia = Val(Mid(MiVersion, 3, 4)) + 1
        ' The "0000" format pads the counter to at least four digits, so 7 becomes "0007". A
        ' counter of 9999 plus one gives "10000", which has five digits and makes the version
        ' string one character longer.
        MiHora = CStr(Format(Mikopia, "0000"))
        ' The first two characters are kept unchanged. In the example above, "10" joined with
        ' "1115" gives Minueva = "101115".
        Minueva = Mid(MiVersion, 1, 2) & MiHora

        ' Until the final UPDATE at the end of the method runs, VERSION holds "X" followed by the
        ' old version. A run that stops partway therefore leaves a value that matches no plain
        ' version string.
        SQL = "UPDATE VERSION SET VER = 'X" & MiVersion & "'"
        Datos.SQL(SQL, "", False, True)

        ' The log line records the old and new versions together with whatever
        ' Datos.Datos_Catalogo_Usuario returns.
        Depura("Actualizando versión " & MiVersion & " a " & Minueva & " " & Datos.Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Minueva & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        ' DoEvents lets the form repaint the label and cursor before the blocking database work
        ' starts.
        Application.DoEvents()

        ' The error handler is installed only while Iniciando7 is true. In that case a failing
        ' statement, such as adding a column that already exists, is skipped and the method still
        ' commits the new version. When Iniciando7 is false, the first failing statement ends the
        ' method, and VERSION keeps the "X"-prefixed value.
        If Iniciando7 Then On Error Resume Next
        '===================================================================================================================
        SQL = Arregla_Sql("ALTER TABLE TAR ADD CODORITAR VARCHAR(30)")
        ' This statement runs with no table guard, unlike the column additions in the other steps
        ' that check Se_Sustituye_Tabla.
        Datos.SQL(SQL, "", False, True)
        '===================================================================================================================
        MiVersion = Minueva
        ' MiVersion is set before the write, so the next Version_ method in the sequence computes
        ' its target from this new value.
        SQL = "UPDATE VERSION SET VER = '" & Minueva & "'"
        Datos.SQL(SQL, "", False, True)
        Abriendo.Text = "Nueva versión " & Minueva & " actualizada"
        Application.DoEvents()
    End Sub
    ''' <summary>
    ''' Adds FORCADART to ART on SQL Server, then calls Version8.Views() before committing the
    ''' version.
    ''' </summary>
    Public Sub Version_1113_1114()
        Dim SQL As String
        Dim Mikopia As Integer
        Dim MiHora As String
        Dim Minueva As String

        Mikopia = Val(Mid(MiVersion, 3, 4)) + 1
        MiHora = CStr(Format(Mikopia, "0000"))
        Minueva = Mid(MiVersion, 1, 2) & MiHora

        SQL = "UPDATE VERSION SET VER = 'X" & MiVersion & "'"
        Datos.SQL(SQL, "", False, True)

        Depura("Actualizando versión " & MiVersion & " a " & Minueva & " " & Datos.Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Minueva & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next
        '===================================================================================================================
        If SqlServer And Not Se_Sustituye_Tabla("ART") Then
            ' The column is added only when SqlServer is true and Se_Sustituye_Tabla("ART")
            ' returns False; in every other case this step makes no schema change but still
            ' advances the version.
            SQL = Arregla_Sql("ALTER TABLE ART ADD FORCADART VARCHAR(10)")
            Datos.SQL(SQL, "", False, True)
        End If
        '===================================================================================================================
        Version8.Views()

        MiVersion = Minueva
        SQL = "UPDATE VERSION SET VER = '" & Minueva & "'"
        Datos.SQL(SQL, "", False, True)
        Abriendo.Text = "Nueva versión " & Minueva & " actualizada"
        Application.DoEvents()
    End Sub
    ''' <summary>
    ''' Adds seven two-character RUT columns to DIE. The letters L, M, X, J, V, S and D differ only
    ''' in the column name.
    ''' </summary>
    Public Sub Version_1112_1113()
        Dim SQL As String
        Dim Mikopia As Integer
        Dim MiHora As String
        Dim Minueva As String

        Mikopia = Val(Mid(MiVersion, 3, 4)) + 1
        MiHora = CStr(Format(Mikopia, "0000"))
        Minueva = Mid(MiVersion, 1, 2) & MiHora

        SQL = "UPDATE VERSION SET VER = 'X" & MiVersion & "'"
        Datos.SQL(SQL, "", False, True)

        Depura("Actualizando versión " & MiVersion & " a " & Minueva & " " & Datos.Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Minueva & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next
        '===================================================================================================================
        If Not Se_Sustituye_Tabla("DIE") Then
            ' All seven ALTERs sit under one Se_Sustituye_Tabla("DIE") check, so either none of
            ' them is attempted or each of them is. Each still fails or is skipped on its own
            ' according to Iniciando7.
            SQL = Arregla_Sql("ALTER TABLE DIE ADD RUTLDIE CHAR(2)")
            Datos.SQL(SQL, "", False, True)

            SQL = Arregla_Sql("ALTER TABLE DIE ADD RUTMDIE CHAR(2)")
            Datos.SQL(SQL, "", False, True)

            SQL = Arregla_Sql("ALTER TABLE DIE ADD RUTXDIE CHAR(2)")
            Datos.SQL(SQL, "", False, True)

            SQL = Arregla_Sql("ALTER TABLE DIE ADD RUTJDIE CHAR(2)")
            Datos.SQL(SQL, "", False, True)

            SQL = Arregla_Sql("ALTER TABLE DIE ADD RUTVDIE CHAR(2)")
            Datos.SQL(SQL, "", False, True)

            SQL = Arregla_Sql("ALTER TABLE DIE ADD RUTSDIE CHAR(2)")
            Datos.SQL(SQL, "", False, True)

            SQL = Arregla_Sql("ALTER TABLE DIE ADD RUTDDIE CHAR(2)")
            Datos.SQL(SQL, "", False, True)
        End If
        '===================================================================================================================
        MiVersion = Minueva
        SQL = "UPDATE VERSION SET VER = '" & Minueva & "'"
        Datos.SQL(SQL, "", False, True)
        Abriendo.Text = "Nueva versión " & Minueva & " actualizada"
        Application.DoEvents()
    End Sub
    ''' <summary>
    ''' Replaces the I_ETX and I_ETIEAN constraints with unique indexes of the same names over the
    ''' code and user columns.
    ''' </summary>
    Public Sub Version_1111_1112()
        Dim SQL As String
        Dim Mikopia As Integer
        Dim MiHora As String
        Dim Minueva As String

        Mikopia = Val(Mid(MiVersion, 3, 4)) + 1
        MiHora = CStr(Format(Mikopia, "0000"))
        Minueva = Mid(MiVersion, 1, 2) & MiHora

        SQL = "UPDATE VERSION SET VER = 'X" & MiVersion & "'"
        Datos.SQL(SQL, "", False, True)

        Depura("Actualizando versión " & MiVersion & " a " & Minueva & " " & Datos.Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Minueva & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next
        '===================================================================================================================
        SQL = "ALTER TABLE ETX DROP CONSTRAINT I_ETX"
        ' The constraint is dropped first so that the index can reuse the name I_ETX. If the drop
        ' fails while Iniciando7 is true, execution continues and the CREATE below runs against
        ' whatever object already has that name.
        SQL = Arregla_Sql(SQL)
        Datos.SQL(SQL, "", False, True)

        ' The bracketed CREATE INDEX statements are sent to Datos.SQL as written, without passing
        ' through Arregla_Sql. The resulting index allows the same CODETX under different USUETX
        ' values, but rejects duplicate pairs.
        SQL = "CREATE UNIQUE INDEX [I_ETX] ON [ETX]([CODETX],[USUETX])"
        Datos.SQL(SQL, "", False, True)
        '===================================================================================================================
        SQL = "ALTER TABLE ETIEAN DROP CONSTRAINT I_ETIEAN"
        ' This repeats the drop-then-create sequence for ETIEAN, keyed on CODETIEAN together with
        ' USUETIEAN.
        SQL = Arregla_Sql(SQL)
        Datos.SQL(SQL, "", False, True)

        SQL = "CREATE UNIQUE INDEX [I_ETIEAN] ON [ETIEAN]([CODETIEAN],[USUETIEAN])"
        Datos.SQL(SQL, "", False, True)
        '===================================================================================================================
        MiVersion = Minueva
        SQL = "UPDATE VERSION SET VER = '" & Minueva & "'"
        Datos.SQL(SQL, "", False, True)
        Abriendo.Text = "Nueva versión " & Minueva & " actualizada"
        Application.DoEvents()
    End Sub
    ''' <summary>
    ''' Adds two certificate columns to PRO, widens PUNART in ART and refreshes the views.
    ''' </summary>
    Public Sub Version_1110_1111()
        Dim SQL As String
        Dim Mikopia As Integer
        Dim MiHora As String
        Dim Minueva As String

        Mikopia = Val(Mid(MiVersion, 3, 4)) + 1
        MiHora = CStr(Format(Mikopia, "0000"))
        Minueva = Mid(MiVersion, 1, 2) & MiHora

        SQL = "UPDATE VERSION SET VER = 'X" & MiVersion & "'"
        Datos.SQL(SQL, "", False, True)

        Depura("Actualizando versión " & MiVersion & " a " & Minueva & " " & Datos.Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Minueva & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next
        '===================================================================================================================
        If Not Se_Sustituye_Tabla("PRO") Then
            ' Only the PRO additions are guarded by Se_Sustituye_Tabla. The ART change below runs
            ' in every case.
            SQL = "ALTER TABLE PRO ADD CERSN01PRO CHAR(1)"
            SQL = Arregla_Sql(SQL)
            Datos.SQL(SQL, "", False, True)

            SQL = "ALTER TABLE PRO ADD CERFE01PRO DATETIME"
            SQL = Arregla_Sql(SQL)
            Datos.SQL(SQL, "", False, True)
        End If
        '===================================================================================================================
        SQL = "ALTER TABLE ART ALTER COLUMN PUNART DECIMAL(19,6)"
        ' This changes the type of an existing column rather than adding one. DECIMAL(19,6) keeps
        ' six digits after the decimal point.
        SQL = Arregla_Sql(SQL)
        Datos.SQL(SQL, "", False, True)
        '===================================================================================================================
        Version8.Views()
        '===================================================================================================================
        MiVersion = Minueva
        SQL = "UPDATE VERSION SET VER = '" & Minueva & "'"
        Datos.SQL(SQL, "", False, True)
        Abriendo.Text = "Nueva versión " & Minueva & " actualizada"
        Application.DoEvents()
    End Sub
    ''' <summary>
    ''' The largest step: it adds about thirty PRO columns, creates the CRCPRO and DRCPRO tables
    ''' with keys that depend on the engine, adds BLQARTPRA to PRA, and refreshes the views.
    ''' </summary>
    Public Sub Version_1109_1110()
        Dim SQL As String
        Dim Mikopia As Integer
        Dim MiHora As String
        Dim Minueva As String

        Mikopia = Val(Mid(MiVersion, 3, 4)) + 1
        MiHora = CStr(Format(Mikopia, "0000"))
        Minueva = Mid(MiVersion, 1, 2) & MiHora

        SQL = "UPDATE VERSION SET VER = 'X" & MiVersion & "'"
        Datos.SQL(SQL, "", False, True)

        Depura("Actualizando versión " & MiVersion & " a " & Minueva & " " & Datos.Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Minueva & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next
        '===================================================================================================================
        If Not Se_Sustituye_Tabla("PRO") Then
            ' The ALTERs in this block are independent of one another. With Iniciando7 true, a
            ' column that already exists only skips its own statement, so rerunning the step on a
            ' partly upgraded PRO still adds the missing columns.
            SQL = "ALTER TABLE PRO ADD HOMOPRO CHAR(1)"
            SQL = Arregla_Sql(SQL)
            Datos.SQL(SQL, "", False, True)

            ' CERTX01 to CERTX10 are VARCHAR(30); the matching CERSN columns below are CHAR(1) and
            ' the CERFE columns are DATETIME. CERSN01PRO and CERFE01PRO are added by the next
            ' step, Version_1110_1111, not here.
            SQL = "ALTER TABLE PRO ADD CERTX01PRO VARCHAR(30)"
            SQL = Arregla_Sql(SQL)
            Datos.SQL(SQL, "", False, True)

            SQL = "ALTER TABLE PRO ADD CERTX02PRO VARCHAR(30)"
            SQL = Arregla_Sql(SQL)
            Datos.SQL(SQL, "", False, True)

            SQL = "ALTER TABLE PRO ADD CERTX03PRO VARCHAR(30)"
            SQL = Arregla_Sql(SQL)
            Datos.SQL(SQL, "", False, True)

            SQL = "ALTER TABLE PRO ADD CERTX04PRO VARCHAR(30)"
            SQL = Arregla_Sql(SQL)
            Datos.SQL(SQL, "", False, True)

            SQL = "ALTER TABLE PRO ADD CERTX05PRO VARCHAR(30)"
            SQL = Arregla_Sql(SQL)
            Datos.SQL(SQL, "", False, True)

            SQL = "ALTER TABLE PRO ADD CERTX06PRO VARCHAR(30)"
            SQL = Arregla_Sql(SQL)
            Datos.SQL(SQL, "", False, True)

            SQL = "ALTER TABLE PRO ADD CERTX07PRO VARCHAR(30)"
            SQL = Arregla_Sql(SQL)
            Datos.SQL(SQL, "", False, True)

            SQL = "ALTER TABLE PRO ADD CERTX08PRO VARCHAR(30)"
            SQL = Arregla_Sql(SQL)
            Datos.SQL(SQL, "", False, True)

            SQL = "ALTER TABLE PRO ADD CERTX09PRO VARCHAR(30)"
            SQL = Arregla_Sql(SQL)
            Datos.SQL(SQL, "", False, True)

            SQL = "ALTER TABLE PRO ADD CERTX10PRO VARCHAR(30)"
            SQL = Arregla_Sql(SQL)
            Datos.SQL(SQL, "", False, True)

            SQL = "ALTER TABLE PRO ADD CERSN02PRO CHAR(1)"
            SQL = Arregla_Sql(SQL)
            Datos.SQL(SQL, "", False, True)

            SQL = "ALTER TABLE PRO ADD CERSN03PRO CHAR(1)"
            SQL = Arregla_Sql(SQL)
            Datos.SQL(SQL, "", False, True)

            SQL = "ALTER TABLE PRO ADD CERSN04PRO CHAR(1)"
            SQL = Arregla_Sql(SQL)
            Datos.SQL(SQL, "", False, True)

            SQL = "ALTER TABLE PRO ADD CERSN05PRO CHAR(1)"
            SQL = Arregla_Sql(SQL)
            Datos.SQL(SQL, "", False, True)

            SQL = "ALTER TABLE PRO ADD CERSN06PRO CHAR(1)"
            SQL = Arregla_Sql(SQL)
            Datos.SQL(SQL, "", False, True)

            SQL = "ALTER TABLE PRO ADD CERSN07PRO CHAR(1)"
            SQL = Arregla_Sql(SQL)
            Datos.SQL(SQL, "", False, True)

            SQL = "ALTER TABLE PRO ADD CERSN08PRO CHAR(1)"
            SQL = Arregla_Sql(SQL)
            Datos.SQL(SQL, "", False, True)

            SQL = "ALTER TABLE PRO ADD CERSN09PRO CHAR(1)"
            SQL = Arregla_Sql(SQL)
            Datos.SQL(SQL, "", False, True)

            SQL = "ALTER TABLE PRO ADD CERSN10PRO CHAR(1)"
            SQL = Arregla_Sql(SQL)
            Datos.SQL(SQL, "", False, True)

            SQL = "ALTER TABLE PRO ADD CERFE02PRO DATETIME"
            SQL = Arregla_Sql(SQL)
            Datos.SQL(SQL, "", False, True)

            SQL = "ALTER TABLE PRO ADD CERFE03PRO DATETIME"
            SQL = Arregla_Sql(SQL)
            Datos.SQL(SQL, "", False, True)

            SQL = "ALTER TABLE PRO ADD CERFE04PRO DATETIME"
            SQL = Arregla_Sql(SQL)
            Datos.SQL(SQL, "", False, True)

            SQL = "ALTER TABLE PRO ADD CERFE05PRO DATETIME"
            SQL = Arregla_Sql(SQL)
            Datos.SQL(SQL, "", False, True)

            SQL = "ALTER TABLE PRO ADD CERFE06PRO DATETIME"
            SQL = Arregla_Sql(SQL)
            Datos.SQL(SQL, "", False, True)

            SQL = "ALTER TABLE PRO ADD CERFE07PRO DATETIME"
            SQL = Arregla_Sql(SQL)
            Datos.SQL(SQL, "", False, True)

            SQL = "ALTER TABLE PRO ADD CERFE08PRO DATETIME"
            SQL = Arregla_Sql(SQL)
            Datos.SQL(SQL, "", False, True)

            SQL = "ALTER TABLE PRO ADD CERFE09PRO DATETIME"
            SQL = Arregla_Sql(SQL)
            Datos.SQL(SQL, "", False, True)

            SQL = "ALTER TABLE PRO ADD CERFE10PRO DATETIME"
            SQL = Arregla_Sql(SQL)
            Datos.SQL(SQL, "", False, True)

            ' The ANA and FTEC columns and CALETIQPRO follow the same pattern and sit under the
            ' same PRO guard.
            SQL = "ALTER TABLE PRO ADD ANASNPRO CHAR(1)"
            SQL = Arregla_Sql(SQL)
            Datos.SQL(SQL, "", False, True)

            SQL = "ALTER TABLE PRO ADD ANAFECPRO DATETIME"
            SQL = Arregla_Sql(SQL)
            Datos.SQL(SQL, "", False, True)

            SQL = "ALTER TABLE PRO ADD ANAPERPRO VARCHAR(20)"
            SQL = Arregla_Sql(SQL)
            Datos.SQL(SQL, "", False, True)

            SQL = "ALTER TABLE PRO ADD FTEC1PRO CHAR(1)"
            SQL = Arregla_Sql(SQL)
            Datos.SQL(SQL, "", False, True)

            SQL = "ALTER TABLE PRO ADD FTEC2PRO CHAR(1)"
            SQL = Arregla_Sql(SQL)
            Datos.SQL(SQL, "", False, True)

            SQL = "ALTER TABLE PRO ADD CALETIQPRO CHAR(1)"
            SQL = Arregla_Sql(SQL)
            Datos.SQL(SQL, "", False, True)
        End If
        '===================================================================================================================
        SQL = "CREATE TABLE CRCPRO ( NUMCRCPRO INTEGER NOT NULL ,  PROCRCPRO INTEGER NOT NULL , ENVCRCPRO CHAR(2) NOT NULL , FECCRCPRO DATE NOT NULL , OBSCRCPRO TEXT )"
        SQL = Arregla_Sql(SQL)
        Datos.SQL(SQL, "", False, True)

        ' Both branches key CRCPRO on NUMCRCPRO under the same name, I_CRCPRO. On SQL Server the
        ' key is a clustered primary key added WITH NOCHECK; on other engines it is a unique
        ' index. Neither statement goes through Arregla_Sql.
        If SqlServer Then
            SQL = "ALTER TABLE [CRCPRO] WITH NOCHECK ADD CONSTRAINT [I_CRCPRO] PRIMARY KEY CLUSTERED ([NUMCRCPRO]) ON [PRIMARY]"
            Datos.SQL(SQL, "", False, True)
        Else
            SQL = "CREATE UNIQUE INDEX [I_CRCPRO] ON [CRCPRO]([NUMCRCPRO])"
            Datos.SQL(SQL, "", False, True)
        End If
        '===================================================================================================================
        SQL = "CREATE TABLE DRCPRO ( NUMDRCPRO INTEGER NOT NULL ,  LINDRCPRO INTEGER NOT NULL ,  CLIDRCPRO INTEGER NOT NULL ,  NOMDRCPRO VARCHAR(50) ,  DIEDRCPRO INTEGER NOT NULL ,  DDIDRCPRO VARCHAR(50) , " & _
                                        "ARTEDRCPRO VARCHAR(15) NOT NULL , DESEDRCPRO VARCHAR(65) , CAJEDRCPRO DECIMAL , UNIEDRCPRO DECIMAL , CANEDRCPRO DECIMAL , COSEDRCPRO DECIMAL , " & _
                                        "PREEDRCPRO DECIMAL , DOCEDRCPRO CHAR(3) , TIPEDRCPRO CHAR(1) , NUMEDRCPRO INTEGER , LINEDRCPRO INTEGER , LOTEDRCPRO VARCHAR(20)  )"
        SQL = Arregla_Sql(SQL)
        ' DRCPRO has many nullable DECIMAL columns without precision, and its key is set
        ' separately just below.
        Datos.SQL(SQL, "", False, True)

        ' The key on DRCPRO is the pair (NUMDRCPRO, LINDRCPRO), so one number may have many lines,
        ' but a line number cannot repeat within the same number.
        If SqlServer Then
            SQL = "ALTER TABLE [DRCPRO] WITH NOCHECK ADD CONSTRAINT [I_DRCPRO] PRIMARY KEY CLUSTERED ([NUMDRCPRO],[LINDRCPRO]) ON [PRIMARY]"
            Datos.SQL(SQL, "", False, True)
        Else
            SQL = "CREATE UNIQUE INDEX [I_DRCPRO] ON [DRCPRO]([NUMDRCPRO],[LINDRCPRO])"
            Datos.SQL(SQL, "", False, True)
        End If
        '===================================================================================================================
        SQL = "ALTER TABLE PRA ADD BLQARTPRA CHAR(1)"
        SQL = Arregla_Sql(SQL)
        Datos.SQL(SQL, "", False, True)
        '===================================================================================================================
        Version8.Views()
        '===================================================================================================================
        MiVersion = Minueva
        SQL = "UPDATE VERSION SET VER = '" & Minueva & "'"
        Datos.SQL(SQL, "", False, True)
        Abriendo.Text = "Nueva versión " & Minueva & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Creates COP_ORICOP3 and fills it with three rows, using codes 1 to 3.
    ''' </summary>
    Public Sub Version_1108_1109()
        Dim SQL As String
        Dim Mikopia As Integer
        Dim MiHora As String
        Dim Minueva As String

        Mikopia = Val(Mid(MiVersion, 3, 4)) + 1
        MiHora = CStr(Format(Mikopia, "0000"))
        Minueva = Mid(MiVersion, 1, 2) & MiHora

        SQL = "UPDATE VERSION SET VER = 'X" & MiVersion & "'"
        Datos.SQL(SQL, "", False, True)

        Depura("Actualizando versión " & MiVersion & " a " & Minueva & " " & Datos.Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Minueva & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next
        '===================================================================================================================
        SQL = "CREATE TABLE COP_ORICOP3 (COD SMALLINT, DES CHAR(20)) " & _
              "INSERT INTO COP_ORICOP3 VALUES (1, 'ORIGINAL') " & _
              "INSERT INTO COP_ORICOP3 VALUES (2, 'COPIA1') " & _
              "INSERT INTO COP_ORICOP3 VALUES (3, 'COPIA2') "
        ' The CREATE TABLE and the three INSERTs travel as one string with no separators, so
        ' Datos.SQL receives them as a single batch. Sql_Sin_Susti keeps Haz_Susti_Tablas off
        ' while Arregla_Sql processes it.
        Sql_Sin_Susti(SQL)
        '===================================================================================================================
        MiVersion = Minueva
        SQL = "UPDATE VERSION SET VER = '" & Minueva & "'"
        Datos.SQL(SQL, "", False, True)
        Abriendo.Text = "Nueva versión " & Minueva & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Runs one statement through Arregla_Sql and Datos.SQL with Haz_Susti_Tablas forced to False.
    ''' The caller's setting is restored afterwards.
    ''' </summary>
    Private Sub Sql_Sin_Susti(ByVal SQL As String)
        ' The current flag is saved before it is cleared, so the restore puts back the caller's
        ' value, whether that was True or False.
        Dim Umi As Boolean = Haz_Susti_Tablas
        Haz_Susti_Tablas = False
        Try
            SQL = Arregla_Sql(SQL)
            Datos.SQL(SQL, "", False, True)
        Finally
            ' The restore sits in Finally, so it runs even when Arregla_Sql or Datos.SQL throws.
            ' The exception still reaches the caller, where On Error Resume Next may swallow it if
            ' it is active.
            Haz_Susti_Tablas = Umi
        End Try
    End Sub

    ''' <summary>
    ''' Adds three CATFAM columns: a one-character flag, an image column and a memo column.
    ''' </summary>
    Public Sub Version_1107_1108()
        Dim SQL As String
        Dim Mikopia As Integer
        Dim MiHora As String
        Dim Minueva As String

        Mikopia = Val(Mid(MiVersion, 3, 4)) + 1
        MiHora = CStr(Format(Mikopia, "0000"))
        Minueva = Mid(MiVersion, 1, 2) & MiHora

        SQL = "UPDATE VERSION SET VER = 'X" & MiVersion & "'"
        Datos.SQL(SQL, "", False, True)

        Depura("Actualizando versión " & MiVersion & " a " & Minueva & " " & Datos.Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Minueva & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next
        '===================================================================================================================
        SQL = "ALTER TABLE CATFAM ADD ISNCCATFAM CHAR(1)"
        SQL = Arregla_Sql(SQL)
        Datos.SQL(SQL, "", False, True)

        ' The image column gets IMAGE on SQL Server and OLEOBJECT on other engines. Both
        ' statements still pass through Arregla_Sql.
        If SqlServer Then
            SQL = "ALTER TABLE CATFAM ADD IMACCATFAM IMAGE"
            SQL = Arregla_Sql(SQL)
            Datos.SQL(SQL, "", False, True)
        Else
            SQL = "ALTER TABLE CATFAM ADD IMACCATFAM OLEOBJECT"
            SQL = Arregla_Sql(SQL)
            Datos.SQL(SQL, "", False, True)
        End If

        ' MEMO is sent through Arregla_Sql on both engines, with no SqlServer branch, unlike the
        ' image column above.
        SQL = "ALTER TABLE CATFAM ADD WDESCATFAM MEMO"
        SQL = Arregla_Sql(SQL)
        Datos.SQL(SQL, "", False, True)
        '===================================================================================================================
        MiVersion = Minueva
        SQL = "UPDATE VERSION SET VER = '" & Minueva & "'"
        Datos.SQL(SQL, "", False, True)
        Abriendo.Text = "Nueva versión " & Minueva & " actualizada"
        Application.DoEvents()

    End Sub
#End Region

End Class
