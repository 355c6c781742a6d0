' Schema upgrade steps for the FR_INICIO form, one Sub per step, each moving the database one
' version forward. Every step computes the next version from the shared MiVersion and writes an
' X-prefixed copy of the current version to VERSION. It then shows progress on Abriendo, sends its
' statements to Datos.Sql (often via Arregla_Sql and split on SqlServer), and finally saves the
' new version both in MiVersion and in VERSION. Because each step reads MiVersion as the previous
' one left it, calling them in ascending order makes the stored version advance one step at a
' time. Later steps depend on objects that earlier ones create or add, such as the WCPE and WDPE
' tables or the VERART column.
Imports System.Data.OleDb
Imports System.Security.Cryptography
Partial Public Class FR_INICIO
    Inherits System.Windows.Forms.Form

#Region " Código generado por el Diseñador de Windows Forms "
#End Region

    ''' <summary>
    ''' Adds the TIMFPA and GREFPA columns to FPA and PDEBCO to BCO, flags some FPA rows, seeds one
    ''' PAR row, then advances the stored version by one.
    ''' </summary>
    Public Sub Version_591_592()
        ' ------------------------------------------------------------------------------
        ' Actualizaciones y reparaciones
        '
        ' ------------------------------------------------------------------------------
        Dim Sql As String
        ' Siguiente holds the version this step moves to; it is built only from MiVersion, the
        ' value shared by every step in the class.
        Dim Siguiente As String
        ' Incrementa version
        Dim Aux As Integer ' suma uno mas la version
        ' Mid(MiVersion, 3, 3) takes the three characters after a two-character prefix; with
        ' MiVersion = "05591" as an example, Aux = 1 + 591 = 592 and Siguiente = "05" & "592" =
        ' "05592". Format "000" keeps leading zeros (5 becomes "005"), and if those characters are
        ' not numeric Val yields 0, so Aux becomes 1.
        Aux = 1 + Val(Mid(MiVersion, 3, 3))
        Siguiente = Mid(MiVersion, 1, 2) & Format(Aux, "000")
        ' The current version is stored with an X in front before any change runs, and it is
        ' replaced by Siguiente only at the end, so a run that stops in between leaves the
        ' X-marked value in VERSION.
        Sql = "UPDATE VERSION SET VER = 'X" & MiVersion & "'"
        Datos.Sql(Sql, "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & Siguiente & " " & Datos_Catalogo_Usuario(), False)

        ' avisa en pantalla
        Abriendo.Text = "(" & Glo_Catalogo & ") " & "Actualizando versión " & MiVersion & " a " & Siguiente & ". Espere..."
        ' The busy cursor and the DoEvents pass let the form paint the new label text before the
        ' statements below run.
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        ' actualiza
        If Iniciando7 Then On Error Resume Next

        ' With Iniciando7 set, the On Error Resume Next above stays in force for the rest of the
        ' Sub, so a failing statement (for example, adding a column that already exists) is
        ' skipped and the next one runs. Otherwise an error raised here leaves the Sub before the
        ' new version is saved.
        If SqlServer Then

            ' On SQL Server the new columns are NOT NULL with a default, so existing FPA and BCO
            ' rows receive 'N' or 0; the other branch adds them without NOT NULL or a default,
            ' leaving existing rows null.
            sql = "ALTER TABLE FPA ADD TIMFPA CHAR(1) NOT NULL DEFAULT 'N'"
            sql = Arregla_Sql(sql)
            Datos.Sql(sql, "", False, True)

            sql = "ALTER TABLE FPA ADD GREFPA DECIMAL NOT NULL DEFAULT 0"
            sql = Arregla_Sql(sql)
            Datos.Sql(sql, "", False, True)

            sql = "ALTER TABLE BCO ADD PDEBCO DECIMAL NOT NULL DEFAULT 0"
            sql = Arregla_Sql(sql)
            Datos.Sql(sql, "", False, True)

        Else

            sql = "ALTER TABLE FPA ADD TIMFPA CHAR(1)"
            sql = Arregla_Sql(sql)
            Datos.Sql(sql, "", False, True)

            sql = "ALTER TABLE FPA ADD GREFPA DECIMAL"
            sql = Arregla_Sql(sql)
            Datos.Sql(sql, "", False, True)

            sql = "ALTER TABLE BCO ADD PDEBCO DECIMAL"
            sql = Arregla_Sql(sql)
            Datos.Sql(sql, "", False, True)

        End If

        ' Runs on both engines once the column exists: each FPA row whose DESFPA contains PAGAR
        ' anywhere (% on both sides) gets TIMFPA = 'S'. Other rows keep 'N' on SQL Server or null
        ' elsewhere. This UPDATE and the INSERT below go to Datos.Sql without Arregla_Sql.
        sql = "UPDATE FPA SET TIMFPA = 'S' WHERE DESFPA LIKE '%PAGAR%'"
        Datos.Sql(sql, "", False, True)

        ' Seeds one PAR row for XTODOS whose value is text with a comma as decimal separator;
        ' running the step again issues the same INSERT again.
        sql = "INSERT INTO PAR ( USUPAR,CODPAR, NOMPAR, VALPAR ) VALUES ( 'XTODOS','EURIBOR','Valor actual del EURIBOR','5,486')"
        Datos.Sql(sql, "", False, True)

        ' guarda nueva version
        MiVersion = Siguiente
        ' MiVersion is updated first so that a following step computes its own Siguiente from this
        ' one; the UPDATE then overwrites the X-marked value with the plain new version.
        Sql = "UPDATE VERSION SET VER = '" & Siguiente & "'"
        Datos.Sql(Sql, "", False, True)

        ' avisa en pantalla
        Abriendo.Text = "Nueva versión " & Siguiente & " actualizada"
        ' This DoEvents paints the completion text before control returns to the caller.
        Application.DoEvents()

    End Sub

    ''' <summary>
    ''' On SQL Server only, replaces the DTTWCPE column that Version_589_590 added to WDPE with a
    ''' column named DTTWDPE; on the other engine this step just advances the version.
    ''' </summary>
    Public Sub Version_590_591()
        ' ------------------------------------------------------------------------------
        ' Actualizaciones y reparaciones
        '
        ' ------------------------------------------------------------------------------
        Dim Sql As String
        Dim Siguiente As String
        ' Incrementa version
        Dim Aux As Integer ' suma uno mas la version
        ' The derivation is the same as in the other steps: for example, "05590" gives Aux = 591
        ' and Siguiente = "05591".
        Aux = 1 + Val(Mid(MiVersion, 3, 3))
        Siguiente = Mid(MiVersion, 1, 2) & Format(Aux, "000")
        Sql = "UPDATE VERSION SET VER = 'X" & MiVersion & "'"
        Datos.Sql(Sql, "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & Siguiente & " " & Datos_Catalogo_Usuario(), False)

        ' avisa en pantalla
        Abriendo.Text = "(" & Glo_Catalogo & ") " & "Actualizando versión " & MiVersion & " a " & Siguiente & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        ' actualiza
        If Iniciando7 Then On Error Resume Next

        If SqlServer Then

            ' The column added in Version_589_590 is dropped, then DTTWDPE is added without NOT
            ' NULL, so existing WDPE rows hold null in it. With Iniciando7 set, a DROP that fails
            ' because the column is absent does not stop the ADD.
            sql = "ALTER TABLE WDPE DROP COLUMN DTTWCPE"
            sql = Arregla_Sql(sql)
            Datos.Sql(sql, "", False, True)

            sql = "ALTER TABLE WDPE ADD DTTWDPE DECIMAL"
            sql = Arregla_Sql(sql)
            Datos.Sql(sql, "", False, True)
        End If


        ' guarda nueva version
        MiVersion = Siguiente
        Sql = "UPDATE VERSION SET VER = '" & Siguiente & "'"
        Datos.Sql(Sql, "", False, True)

        ' avisa en pantalla
        Abriendo.Text = "Nueva versión " & Siguiente & " actualizada"
        Application.DoEvents()

    End Sub

    ''' <summary>
    ''' Creates table WDES on both engines with its key on CODWDES, and on SQL Server extends WCPE
    ''' and WDPE, which Version_584_585 creates only there.
    ''' </summary>
    Public Sub Version_589_590()
        ' ------------------------------------------------------------------------------
        ' Actualizaciones y reparaciones
        '
        ' ------------------------------------------------------------------------------
        Dim Sql As String
        Dim Siguiente As String
        ' Incrementa version
        Dim Aux As Integer ' suma uno mas la version
        Aux = 1 + Val(Mid(MiVersion, 3, 3))
        Siguiente = Mid(MiVersion, 1, 2) & Format(Aux, "000")
        Sql = "UPDATE VERSION SET VER = 'X" & MiVersion & "'"
        Datos.Sql(Sql, "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & Siguiente & " " & Datos_Catalogo_Usuario(), False)

        ' avisa en pantalla
        Abriendo.Text = "(" & Glo_Catalogo & ") " & "Actualizando versión " & MiVersion & " a " & Siguiente & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        ' actualiza
        If Iniciando7 Then On Error Resume Next

        ' WDES
        sql = "CREATE TABLE WDES ( CODWDES INTEGER NOT NULL , " & _
              " TIPWDES VARCHAR(20) NOT NULL , " & _
              " FICWDES VARCHAR(50) NOT NULL , " & _
              " ACTWDES CHAR(1) NOT NULL , " & _
              " FECWDES DATE NOT NULL , " & _
              " TXTWDES MEMO )"
        ' The CREATE TABLE text, with MEMO for TXTWDES, goes through Arregla_Sql before it runs,
        ' while the key statements below are sent as written in each engine's own syntax.
        sql = Arregla_Sql(sql) : Datos.Sql(sql, "", False, True)
        ' SQL Server gets a clustered primary key named I_WDES and the other engine a unique index
        ' of the same name on CODWDES, so on both a duplicate CODWDES is rejected.
        If SqlServer Then
            sql = "ALTER TABLE [WDES] WITH NOCHECK ADD CONSTRAINT [I_WDES] PRIMARY KEY CLUSTERED ([CODWDES]) ON [PRIMARY]"
            Datos.Sql(sql, "", False, True)
        Else
            sql = "CREATE UNIQUE INDEX [I_WDES] ON [WDES]([CODWDES])"
            Datos.Sql(sql, "", False, True)
        End If

        ' These additions run only on SQL Server, matching WCPE and WDPE existing only there. Only
        ' ESTWDPE is NOT NULL; its default 'P' is written into each existing WDPE row.
        If SqlServer Then

            sql = "ALTER TABLE WCPE ADD ENVWCPE CHAR(2)"
            sql = Arregla_Sql(sql)
            Datos.Sql(sql, "", False, True)

            sql = "ALTER TABLE WCPE ADD NREWCPE VARCHAR(20)"
            sql = Arregla_Sql(sql)
            Datos.Sql(sql, "", False, True)

            ' The DTTWCPE column added to WDPE here is dropped again by Version_590_591.
            sql = "ALTER TABLE WDPE ADD DTTWCPE DECIMAL"
            sql = Arregla_Sql(sql)
            Datos.Sql(sql, "", False, True)

            If SqlServer Then
                sql = "ALTER TABLE WDPE ADD ESTWDPE CHAR(1) NOT NULL DEFAULT 'P'"
                sql = Arregla_Sql(sql)
                Datos.Sql(sql, "", False, True)
            Else
                sql = "ALTER TABLE WDPE ADD ESTWDPE CHAR(1)"
                sql = Arregla_Sql(sql)
                Datos.Sql(sql, "", False, True)
            End If
        End If


        ' guarda nueva version
        MiVersion = Siguiente
        Sql = "UPDATE VERSION SET VER = '" & Siguiente & "'"
        Datos.Sql(Sql, "", False, True)

        ' avisa en pantalla
        Abriendo.Text = "Nueva versión " & Siguiente & " actualizada"
        Application.DoEvents()

    End Sub

    ''' <summary>
    ''' Adds VERART to ART only on the non-SQL Server engine; SQL Server databases receive that
    ''' column in Version_583_584.
    ''' </summary>
    Public Sub Version_588_589()
        ' ------------------------------------------------------------------------------
        ' Actualizaciones y reparaciones
        '
        ' ------------------------------------------------------------------------------
        Dim Sql As String
        Dim Siguiente As String
        ' Incrementa version
        Dim Aux As Integer ' suma uno mas la version
        ' For example, "05588" gives Aux = 589 and Siguiente = "05589".
        Aux = 1 + Val(Mid(MiVersion, 3, 3))
        Siguiente = Mid(MiVersion, 1, 2) & Format(Aux, "000")
        Sql = "UPDATE VERSION SET VER = 'X" & MiVersion & "'"
        Datos.Sql(Sql, "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & Siguiente & " " & Datos_Catalogo_Usuario(), False)

        ' avisa en pantalla
        Abriendo.Text = "(" & Glo_Catalogo & ") " & "Actualizando versión " & MiVersion & " a " & Siguiente & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        ' actualiza
        If Iniciando7 Then On Error Resume Next

        ' Without NOT NULL, existing ART rows hold null in VERART on this engine, while the SQL
        ' Server column from Version_583_584 defaults to 0.
        If Not SqlServer Then
            sql = "ALTER TABLE ART ADD VERART DECIMAL"
            sql = Arregla_Sql(sql)
            Datos.Sql(sql, "", False, True)
        End If

        ' guarda nueva version
        MiVersion = Siguiente
        Sql = "UPDATE VERSION SET VER = '" & Siguiente & "'"
        Datos.Sql(Sql, "", False, True)

        ' avisa en pantalla
        Abriendo.Text = "Nueva versión " & Siguiente & " actualizada"
        Application.DoEvents()

    End Sub

    ''' <summary>
    ''' Makes no database change: it shows a notice and still advances the stored version by one.
    ''' </summary>
    Public Sub Version_587_588()
        ' ------------------------------------------------------------------------------
        ' Actualizaciones y reparaciones
        '
        ' ------------------------------------------------------------------------------
        Dim Sql As String
        Dim Siguiente As String
        ' Incrementa version
        Dim Aux As Integer ' suma uno mas la version
        Aux = 1 + Val(Mid(MiVersion, 3, 3))
        Siguiente = Mid(MiVersion, 1, 2) & Format(Aux, "000")
        Sql = "UPDATE VERSION SET VER = 'X" & MiVersion & "'"
        Datos.Sql(Sql, "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & Siguiente & " " & Datos_Catalogo_Usuario(), False)

        ' avisa en pantalla
        Abriendo.Text = "(" & Glo_Catalogo & ") " & "Actualizando versión " & MiVersion & " a " & Siguiente & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        ' actualiza
        If Iniciando7 Then On Error Resume Next

        ' MsgBox is modal, so the step waits until the user closes it. The text says this
        ' chart-of-accounts step is no longer provided and that the ITE and RIT files must be
        ' loaded from a more up-to-date company.
        MsgBox("ESTA VERSIÓN QUE CREA EL PLAN CONTABLE YA NO ESTÁ DISPONIBLE. DEBERÁ CARGAR LOS FICHEROS ITE y RIT DE OTRA EMPRESA MÁS ACTUALIZADA.")

        ' guarda nueva version
        MiVersion = Siguiente
        Sql = "UPDATE VERSION SET VER = '" & Siguiente & "'"
        Datos.Sql(Sql, "", False, True)

        ' avisa en pantalla
        Abriendo.Text = "Nueva versión " & Siguiente & " actualizada"
        Application.DoEvents()

    End Sub

    ''' <summary>
    ''' Has the same effect as Version_587_588: a notice, then the version moves from its current
    ''' value to the next.
    ''' </summary>
    Public Sub Version_586_587()
        ' ------------------------------------------------------------------------------
        ' Actualizaciones y reparaciones
        '
        ' ------------------------------------------------------------------------------
        Dim Sql As String
        Dim Siguiente As String
        ' Incrementa version
        Dim Aux As Integer ' suma uno mas la version
        Aux = 1 + Val(Mid(MiVersion, 3, 3))
        Siguiente = Mid(MiVersion, 1, 2) & Format(Aux, "000")
        Sql = "UPDATE VERSION SET VER = 'X" & MiVersion & "'"
        Datos.Sql(Sql, "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & Siguiente & " " & Datos_Catalogo_Usuario(), False)

        ' avisa en pantalla
        Abriendo.Text = "(" & Glo_Catalogo & ") " & "Actualizando versión " & MiVersion & " a " & Siguiente & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        ' actualiza
        If Iniciando7 Then On Error Resume Next

        ' This is the same notice as in Version_587_588; nothing in the database is touched
        ' between the X marker and the final version write.
        MsgBox("ESTA VERSIÓN QUE CREA EL PLAN CONTABLE YA NO ESTÁ DISPONIBLE. DEBERÁ CARGAR LOS FICHEROS ITE y RIT DE OTRA EMPRESA MÁS ACTUALIZADA.")

        ' guarda nueva version
        MiVersion = Siguiente
        Sql = "UPDATE VERSION SET VER = '" & Siguiente & "'"
        Datos.Sql(Sql, "", False, True)

        ' avisa en pantalla
        Abriendo.Text = "Nueva versión " & Siguiente & " actualizada"
        Application.DoEvents()

    End Sub

    ''' <summary>
    ''' On SQL Server, replaces the scalar function FN_CCU_DAST; on the other engine only the
    ''' version advances.
    ''' </summary>
    Public Sub Version_585_586()
        ' ------------------------------------------------------------------------------
        ' Actualizaciones y reparaciones
        '
        ' ------------------------------------------------------------------------------
        Dim Sql As String
        Dim Siguiente As String
        ' Incrementa version
        Dim Aux As Integer ' suma uno mas la version
        Aux = 1 + Val(Mid(MiVersion, 3, 3))
        Siguiente = Mid(MiVersion, 1, 2) & Format(Aux, "000")
        Sql = "UPDATE VERSION SET VER = 'X" & MiVersion & "'"
        Datos.Sql(Sql, "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & Siguiente & " " & Datos_Catalogo_Usuario(), False)

        ' avisa en pantalla
        Abriendo.Text = "(" & Glo_Catalogo & ") " & "Actualizando versión " & MiVersion & " a " & Siguiente & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        ' actualiza
        If Iniciando7 Then On Error Resume Next

        If SqlServer Then
            ' funciones del query
            Dim fun As String
            Dim crfun As String

            ' saca la cuenta de anticipo de la factura
            fun = "FN_CCU_DAST"
            ' Dropping the function first, when SYSOBJECTS lists it with TYPE = 'FN', lets the
            ' CREATE FUNCTION below succeed on a rerun instead of failing on an existing name.
            sql = "IF EXISTS (SELECT NAME FROM SYSOBJECTS WHERE NAME = '" & fun & "' AND TYPE = 'FN') DROP FUNCTION " & fun
            Datos.Sql(sql, "", False, True)
            ' The function returns the highest CUEDAST among DAST rows with TIPDAST = @TIP and
            ' ASIDAST = @ASI whose account also appears as CUEBCO in BCO, skipping @CUENTA. For
            ' example, bank accounts 5720001 and 5720002 on the entry with @CUENTA = 5720001 give
            ' 5720002. With no match, MAX yields null and ISNULL returns an empty string. WITH
            ' ENCRYPTION keeps the definition text unreadable in the catalog.
            crfun = "CREATE FUNCTION " & fun & " (@TIP VARCHAR(1), @ASI INT, @CUENTA VARCHAR(10)) RETURNS VARCHAR(10) WITH ENCRYPTION AS " & _
                    "BEGIN " & _
                    " DECLARE @CUE VARCHAR(10) " & _
                    "SELECT @CUE = ISNULL(MAX(CUEDAST),'') FROM DAST INNER JOIN BCO ON CUEDAST = CUEBCO WHERE TIPDAST = @TIP AND ASIDAST = @ASI AND CUEDAST <> @CUENTA " & _
                    "RETURN @CUE END "
            ' The CREATE FUNCTION text is sent as written, without Arregla_Sql.
            Datos.Sql(crfun, "", False, True)
        End If

        ' guarda nueva version
        MiVersion = Siguiente
        Sql = "UPDATE VERSION SET VER = '" & Siguiente & "'"
        Datos.Sql(Sql, "", False, True)

        ' avisa en pantalla
        Abriendo.Text = "Nueva versión " & Siguiente & " actualizada"
        Application.DoEvents()

    End Sub

    ''' <summary>
    ''' On SQL Server, drops and recreates WCPE, keyed by NUMWCPE, and WDPE, keyed by the pair
    ''' NUMWDPE and LINWDPE; later steps add columns to both.
    ''' </summary>
    Public Sub Version_584_585()
        ' ------------------------------------------------------------------------------
        ' Actualizaciones y reparaciones
        '
        ' ------------------------------------------------------------------------------
        Dim Sql As String
        Dim Siguiente As String
        ' Incrementa version
        Dim Aux As Integer ' suma uno mas la version
        Aux = 1 + Val(Mid(MiVersion, 3, 3))
        Siguiente = Mid(MiVersion, 1, 2) & Format(Aux, "000")
        Sql = "UPDATE VERSION SET VER = 'X" & MiVersion & "'"
        Datos.Sql(Sql, "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & Siguiente & " " & Datos_Catalogo_Usuario(), False)

        ' avisa en pantalla
        Abriendo.Text = "(" & Glo_Catalogo & ") " & "Actualizando versión " & MiVersion & " a " & Siguiente & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        ' actualiza
        If Iniciando7 Then On Error Resume Next

        If SqlServer Then

            ' OBJECT_ID with type 'U' matches only a user table, so the DROP runs only when WCPE
            ' exists. Any rows it held are gone, and the CREATE below starts an empty table.
            sql = "IF OBJECT_ID('WCPE','U') IS NOT NULL DROP TABLE WCPE"
            Datos.Sql(sql, "", False, True)
            ' The vbTab characters only space out the statement text; SQL Server reads them as
            ' whitespace.
            sql = "CREATE TABLE [dbo].[WCPE]( " & _
                vbTab & "[NUMWCPE] [int] NOT NULL, " & _
                vbTab & "[CLIWCPE] [int] NOT NULL, " & _
                vbTab & "[FECWCPE] [datetime] NOT NULL, " & _
                vbTab & "[REFWCPE] [char](30) NOT NULL, " & _
                vbTab & "[ESTWCPE] [char](1) NOT NULL) "
            Datos.Sql(sql, "", False, True)
            sql = "ALTER TABLE [WCPE] WITH NOCHECK ADD CONSTRAINT [I_WCPE] PRIMARY KEY CLUSTERED ([NUMWCPE]) ON [PRIMARY]"
            Datos.Sql(sql, "", False, True)

            sql = "IF OBJECT_ID('WDPE','U') IS NOT NULL DROP TABLE WDPE"
            Datos.Sql(sql, "", False, True)
            sql = "CREATE TABLE [dbo].[WDPE]( " & _
                vbTab & "[NUMWDPE] [int] NOT NULL, " & _
                vbTab & "[LINWDPE] [int] NOT NULL, " & _
                vbTab & "[ARTWDPE] [nchar](15) NOT NULL, " & _
                vbTab & "[CANWDPE] [decimal](9, 0) NOT NULL ) "
            Datos.Sql(sql, "", False, True)
            ' The composite key allows many rows per NUMWDPE as long as LINWDPE differs: (7,1) and
            ' (7,2) are accepted, a second (7,1) is not.
            sql = "ALTER TABLE [WDPE] WITH NOCHECK ADD CONSTRAINT [I_WDPE] PRIMARY KEY CLUSTERED ([NUMWDPE],[LINWDPE]) ON [PRIMARY]"
            Datos.Sql(sql, "", False, True)

        End If

        ' guarda nueva version
        MiVersion = Siguiente
        Sql = "UPDATE VERSION SET VER = '" & Siguiente & "'"
        Datos.Sql(Sql, "", False, True)

        ' avisa en pantalla
        Abriendo.Text = "Nueva versión " & Siguiente & " actualizada"
        Application.DoEvents()

    End Sub

    ''' <summary>
    ''' On SQL Server, either adds VERART to ART or, when the table is to be substituted and
    ''' Haz_Susti_Tablas is set, calls Version8.Views(). The other engine gets VERART in
    ''' Version_588_589.
    ''' </summary>
    Public Sub Version_583_584()
        ' ------------------------------------------------------------------------------
        ' Actualizaciones y reparaciones
        '
        ' ------------------------------------------------------------------------------
        Dim Sql As String
        Dim Siguiente As String
        ' Incrementa version
        Dim Aux As Integer ' suma uno mas la version
        Aux = 1 + Val(Mid(MiVersion, 3, 3))
        Siguiente = Mid(MiVersion, 1, 2) & Format(Aux, "000")
        Sql = "UPDATE VERSION SET VER = 'X" & MiVersion & "'"
        Datos.Sql(Sql, "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & Siguiente & " " & Datos_Catalogo_Usuario(), False)

        ' avisa en pantalla
        Abriendo.Text = "(" & Glo_Catalogo & ") " & "Actualizando versión " & MiVersion & " a " & Siguiente & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        ' actualiza
        If Iniciando7 Then On Error Resume Next

        If SqlServer Then

            ' NOT NULL DEFAULT 0 puts 0 into each existing ART row. When Se_Sustituye_Tabla("ART")
            ' is True but Haz_Susti_Tablas is False, neither branch runs and ART is left
            ' unchanged.
            If Not Se_Sustituye_Tabla("ART") Then
                sql = "ALTER TABLE ART ADD VERART DECIMAL NOT NULL DEFAULT 0"
                sql = Arregla_Sql(sql)
                Datos.Sql(sql, "", False, True)

            ElseIf Haz_Susti_Tablas Then

                Version8.Views()
            End If
        End If

        ' guarda nueva version
        MiVersion = Siguiente
        Sql = "UPDATE VERSION SET VER = '" & Siguiente & "'"
        Datos.Sql(Sql, "", False, True)

        ' avisa en pantalla
        Abriendo.Text = "Nueva versión " & Siguiente & " actualizada"
        Application.DoEvents()

    End Sub

    ''' <summary>
    ''' Where either Empresa check passes, creates tables M_ECO, M_CPT and M_SUB, each keyed on its
    ''' CODM_ column; elsewhere only the version advances.
    ''' </summary>
    Public Sub Version_582_583()
        ' ------------------------------------------------------------------------------
        ' Actualizaciones y reparaciones
        '
        ' ------------------------------------------------------------------------------
        Dim Sql As String
        Dim Siguiente As String
        ' Incrementa version
        Dim Aux As Integer ' suma uno mas la version
        Aux = 1 + Val(Mid(MiVersion, 3, 3))
        Siguiente = Mid(MiVersion, 1, 2) & Format(Aux, "000")
        Sql = "UPDATE VERSION SET VER = 'X" & MiVersion & "'"
        Datos.Sql(Sql, "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & Siguiente & " " & Datos_Catalogo_Usuario(), False)

        ' avisa en pantalla
        Abriendo.Text = "(" & Glo_Catalogo & ") " & "Actualizando versión " & MiVersion & " a " & Siguiente & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        ' actualiza
        If Iniciando7 Then On Error Resume Next

        ' Or evaluates both Empresa calls even when the first returns True. The CREATE statements
        ' are written once for both engines and pass through Arregla_Sql before they run.
        If Empresa("GARBEBEX") Or Empresa("LORLALIO") Then

            sql = "CREATE TABLE M_ECO ( CODM_ECO INTEGER NOT NULL ,  EJEM_ECO INTEGER NOT NULL ,  MESM_ECO INTEGER NOT NULL ,  CPTM_ECO CHAR(3) NOT NULL ,  SUBM_ECO CHAR(3) NOT NULL ,  CCOM_ECO CHAR(6) NOT NULL ,  OPEM_ECO INTEGER, " & _
                  " INGM_ECO DECIMAL NOT NULL , GASM_ECO DECIMAL NOT NULL , OBSM_ECO MEMO )"
            sql = Arregla_Sql(sql) : Datos.Sql(sql, "", False, True)
            ' As in Version_589_590, SQL Server gets a clustered primary key and the other engine
            ' a unique index with the same I_ name.
            If SqlServer Then
                sql = "ALTER TABLE [M_ECO] WITH NOCHECK ADD CONSTRAINT [I_M_ECO] PRIMARY KEY CLUSTERED ([CODM_ECO]) ON [PRIMARY]"
                Datos.Sql(sql, "", False, True)
            Else
                sql = "CREATE UNIQUE INDEX [I_M_ECO] ON [M_ECO]([CODM_ECO])"
                Datos.Sql(sql, "", False, True)
            End If

            ' M_CPT and M_SUB are keyed by three-character codes, the same CHAR(3) size as
            ' CPTM_ECO and SUBM_ECO in M_ECO; no foreign key links the tables.
            sql = "CREATE TABLE M_CPT ( CODM_CPT CHAR(3) NOT NULL ,  DESM_CPT CHAR(35) NOT NULL )"
            sql = Arregla_Sql(sql) : Datos.Sql(sql, "", False, True)
            If SqlServer Then
                sql = "ALTER TABLE [M_CPT] WITH NOCHECK ADD CONSTRAINT [I_M_CPT] PRIMARY KEY CLUSTERED ([CODM_CPT]) ON [PRIMARY]"
                Datos.Sql(sql, "", False, True)
            Else
                sql = "CREATE UNIQUE INDEX [I_M_CPT] ON [M_CPT]([CODM_CPT])"
                Datos.Sql(sql, "", False, True)
            End If

            sql = "CREATE TABLE M_SUB ( CODM_SUB CHAR(3) NOT NULL ,  DESM_SUB CHAR(35) NOT NULL )"
            sql = Arregla_Sql(sql) : Datos.Sql(sql, "", False, True)
            If SqlServer Then
                sql = "ALTER TABLE [M_SUB] WITH NOCHECK ADD CONSTRAINT [I_M_SUB] PRIMARY KEY CLUSTERED ([CODM_SUB]) ON [PRIMARY]"
                Datos.Sql(sql, "", False, True)
            Else
                sql = "CREATE UNIQUE INDEX [I_M_SUB] ON [M_SUB]([CODM_SUB])"
                Datos.Sql(sql, "", False, True)
            End If

        End If


        ' guarda nueva version
        MiVersion = Siguiente
        Sql = "UPDATE VERSION SET VER = '" & Siguiente & "'"
        Datos.Sql(Sql, "", False, True)

        ' avisa en pantalla
        Abriendo.Text = "Nueva versión " & Siguiente & " actualizada"
        Application.DoEvents()

    End Sub

    ''' <summary>
    ''' Another notice-only step: the message is shown and the version advances with no database
    ''' change.
    ''' </summary>
    Public Sub Version_581_582()
        ' ------------------------------------------------------------------------------
        ' Actualizaciones y reparaciones
        '
        ' ------------------------------------------------------------------------------
        Dim Sql As String
        Dim Siguiente As String
        ' Incrementa version
        Dim Aux As Integer ' suma uno mas la version
        Aux = 1 + Val(Mid(MiVersion, 3, 3))
        Siguiente = Mid(MiVersion, 1, 2) & Format(Aux, "000")
        Sql = "UPDATE VERSION SET VER = 'X" & MiVersion & "'"
        Datos.Sql(Sql, "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & Siguiente & " " & Datos_Catalogo_Usuario(), False)

        ' avisa en pantalla
        Abriendo.Text = "(" & Glo_Catalogo & ") " & "Actualizando versión " & MiVersion & " a " & Siguiente & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        ' actualiza
        If Iniciando7 Then On Error Resume Next

        MsgBox("ESTA VERSIÓN QUE CREA EL PLAN CONTABLE YA NO ESTÁ DISPONIBLE. DEBERÁ CARGAR LOS FICHEROS ITE y RIT DE OTRA EMPRESA MÁS ACTUALIZADA.")

        ' guarda nueva version
        MiVersion = Siguiente
        ' As in every step, this final write stores Siguiente without the X, marking this step as
        ' finished in VERSION.
        Sql = "UPDATE VERSION SET VER = '" & Siguiente & "'"
        Datos.Sql(Sql, "", False, True)

        ' avisa en pantalla
        Abriendo.Text = "Nueva versión " & Siguiente & " actualizada"
        Application.DoEvents()

    End Sub

End Class
