' Upgrades the database one patch level per method, each method moving the stored version from one
' number to the next. Every method follows the same sequence. It derives the next version string
' from the shared MiVersion and writes an X-prefixed copy of the current version to VERSION. It
' then logs and shows progress on the Abriendo label, applies its schema or data changes through
' Sql, and finally writes the new number to both MiVersion and VERSION. Each method reads the
' MiVersion left by the previous one, so they must run in ascending order. Some changes branch on
' SqlServer, issuing T-SQL there and a simpler form, or nothing, elsewhere.
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports System.Management
Imports System.IO.File
Imports System.Windows.Forms
Imports System.Data.SqlClient
Imports SigPlus
Imports Meltavia.Comun_Publico
Imports System.Drawing.Printing
Imports SelectPdf
Imports System.Drawing.Imaging
Imports System.Data.OleDb
Imports System.ServiceProcess
Imports Newtonsoft.Json.Linq
Imports System.Net.Http

Partial Public Class FR_INICIO
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Widens three ETX columns to VARCHAR(50); these statements go to Sql directly, without
    ''' passing through Arregla_Sql as most other changes here do.
    ''' </summary>
    Public Sub Version_701_702()
        ' ACTUALIZACION A VERSION 7.02 EN PLAN
        Dim NewVer As String
        Dim I As Integer
        ' Characters 3 to 5 of MiVersion are read as the patch number and incremented, so a value
        ' whose characters 3 to 5 are 701 yields 702. Val returns 0 for non-numeric text, which
        ' would give 001.
        I = Val(Mid(MiVersion, 3, 3)) + 1
        ' The first two characters are carried over unchanged and Format pads the patch number to
        ' three digits, so only the last three digits advance.
        NewVer = Mid(MiVersion, 1, 2) & Format(I, "000")
        ' Before any change, VERSION holds the current version prefixed with X. This marker stays
        ' until the final UPDATE, so a run that stops midway leaves the X value rather than either
        ' version number.
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & NewVer & " " & Datos_Catalogo_Usuario, False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & NewVer & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        ' DoEvents lets the form repaint the Abriendo label and the wait cursor while the UI
        ' thread is busy with the upgrade.
        Application.DoEvents()
        ' Errors are ignored only when Iniciando7 is set, and only from here on. Otherwise an
        ' error raised by a later step leaves the method before MiVersion and VERSION are
        ' advanced, keeping the X marker.
        If Iniciando7 Then On Error Resume Next
        ' ---------------------------------------------------------------
        ' Actualización estructura de datos
        ' ---------------------------------------------------------------

        Sql("ALTER TABLE ETX ALTER COLUMN ARTETX VARCHAR(50)", "", False, True)
        Sql("ALTER TABLE ETX ALTER COLUMN ALOETX VARCHAR(50)", "", False, True)
        Sql("ALTER TABLE ETX ALTER COLUMN ARTFONETX VARCHAR(50)", "", False, True)

        ' Actualiza la versión
        MiVersion = NewVer
        ' Replaces the X marker with the new version. MiVersion was advanced on the line above, so
        ' the next upgrade method derives its own number from this result.
        Sql("UPDATE VERSION SET VER = '" & NewVer & "'", "", False, True)

        Abriendo.Text = "Nueva versión " & NewVer & " actualizada"
        Application.DoEvents()

    End Sub


    ''' <summary>
    ''' Changes CLI columns RE1CLI and RU1CLI to fixed-width CHAR(4), with each statement passed
    ''' through Arregla_Sql first.
    ''' </summary>
    Public Sub Version_700_701()
        ' ACTUALIZACION A VERSION 7.01 EN PLAN
        Dim NewVer As String
        Dim I As Integer
        I = Val(Mid(MiVersion, 3, 3)) + 1
        NewVer = Mid(MiVersion, 1, 2) & Format(I, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & NewVer & " " & Datos_Catalogo_Usuario, False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & NewVer & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        ' Like every upgrade in this file, the error mode depends on Iniciando7, so with it unset
        ' a failure in the CLI alterations stops the chain at this version.
        If Iniciando7 Then On Error Resume Next
        ' ---------------------------------------------------------------
        ' Actualización estructura de datos
        ' ---------------------------------------------------------------

        Sql(Arregla_Sql("ALTER TABLE CLI ALTER COLUMN RE1CLI CHAR(4)"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE CLI ALTER COLUMN RU1CLI CHAR(4)"), "", False, True)

        ' Actualiza la versión
        MiVersion = NewVer
        Sql("UPDATE VERSION SET VER = '" & NewVer & "'", "", False, True)

        Abriendo.Text = "Nueva versión " & NewVer & " actualizada"
        Application.DoEvents()

    End Sub

    ''' <summary>
    ''' Adds KOUDMO and TOTDMO to DMO and fills TOTDMO from CANDMO * UPCDMO, with trigger handling
    ''' only on SQL Server.
    ''' </summary>
    Public Sub Version_699_700()
        ' ACTUALIZACION A VERSION 7.00 EN PLAN
        Dim NewVer As String
        Dim I As Integer
        I = Val(Mid(MiVersion, 3, 3)) + 1
        NewVer = Mid(MiVersion, 1, 2) & Format(I, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & NewVer & " " & Datos_Catalogo_Usuario, False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & NewVer & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next
        ' ---------------------------------------------------------------
        ' Actualización estructura de datos
        ' ---------------------------------------------------------------

        ' Trigger DMO update calculo total linea
        If SqlServer Then
            ' OBJECT_ID with type 'F' returns null unless a foreign key constraint of that name
            ' exists, so the drop is skipped where the constraint is absent.
            Sql("IF OBJECT_ID('FK_CLI_DIE','F') IS NOT NULL ALTER TABLE CLI DROP CONSTRAINT FK_CLI_DIE ", "", False, True)
            ' On SQL Server a NOT NULL column can only be added to a table that has rows if it
            ' carries a DEFAULT; existing rows receive 'U' here and 0 on the next line.
            Sql(Arregla_Sql("ALTER TABLE DMO ADD KOUDMO CHAR(1) NOT NULL DEFAULT 'U'"), "", False, True)
            ' A bare DECIMAL takes SQL Server's default precision and scale of (18,0).
            Sql(Arregla_Sql("ALTER TABLE DMO ADD TOTDMO DECIMAL NOT NULL DEFAULT 0"), "", False, True)
            ' TR_DMO_UPD is disabled so the bulk fill of TOTDMO does not fire it for every row. It
            ' is re-enabled afterwards, even if the UPDATE fails.
            Sql("ALTER TABLE DMO DISABLE TRIGGER TR_DMO_UPD", "", False, True)
            Sql_Y_Reactiva("UPDATE DMO SET TOTDMO = CANDMO * UPCDMO", "ALTER TABLE DMO ENABLE TRIGGER TR_DMO_UPD")
        Else
            ' Other engines get the same columns without NOT NULL or DEFAULT, so existing rows
            ' keep KOUDMO empty; TOTDMO is filled directly, with no trigger disabled around it.
            Sql(Arregla_Sql("ALTER TABLE DMO ADD KOUDMO CHAR(1)"), "", False, True)
            Sql(Arregla_Sql("ALTER TABLE DMO ADD TOTDMO DECIMAL"), "", False, True)
            Sql("UPDATE DMO SET TOTDMO = CANDMO * UPCDMO", "", False, True)
        End If

        ' Actualiza la versión
        MiVersion = NewVer
        Sql("UPDATE VERSION SET VER = '" & NewVer & "'", "", False, True)

        Abriendo.Text = "Nueva versión " & NewVer & " actualizada"
        Application.DoEvents()

    End Sub

    ''' <summary>
    ''' Adds a single-character REQART column to ART.
    ''' </summary>
    Public Sub Version_698_699()
        ' ACTUALIZACION A VERSION 6.99 EN PLAN
        Dim Sql_Tx As String
        Dim NewVer As String
        Dim I As Integer
        I = Val(Mid(MiVersion, 3, 3)) + 1
        NewVer = Mid(MiVersion, 1, 2) & Format(I, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & NewVer & " " & Datos_Catalogo_Usuario, False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & NewVer & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next
        ' ---------------------------------------------------------------
        ' Actualización estructura de datos
        ' ---------------------------------------------------------------

        Sql_Tx = "ALTER TABLE ART ADD REQART CHAR(1)"
        Sql(Arregla_Sql(Sql_Tx), "", False, True)

        ' Actualiza la versión
        MiVersion = NewVer
        Sql("UPDATE VERSION SET VER = '" & NewVer & "'", "", False, True)

        Abriendo.Text = "Nueva versión " & NewVer & " actualizada"
        Application.DoEvents()

    End Sub

    Public Sub Version_697_698()
        ' ACTUALIZACION A VERSION 6.98 EN PLAN
        Dim Sql_Tx As String
        Dim NewVer As String
        Dim I As Integer
        I = Val(Mid(MiVersion, 3, 3)) + 1
        NewVer = Mid(MiVersion, 1, 2) & Format(I, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & NewVer & " " & Datos_Catalogo_Usuario, False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & NewVer & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next
        ' ---------------------------------------------------------------
        ' Actualización estructura de datos
        ' ---------------------------------------------------------------

        If SqlServer Then
            ' HORARIO is created and filled only on SQL Server; on other engines this upgrade just
            ' advances the version.
            Sql_Tx = "CREATE TABLE HORARIO(HOEHORARIO DECIMAL(4,2) NOT NULL)"
            Sql(Sql_Tx, "", False, True)
            ' Fills HORARIO with hour.minute values from 10.00 to 19.50 in steps of 0.10. After
            ' 10.50 the step gives 10.60; a fraction of 0.60 triggers CAST(@I AS INT) + 1 = 11.
            ' Each hour thus contributes six values (.00 to .50), ten hours give 60 rows, and the
            ' loop stops before inserting 20.00.
            Sql_Tx = "DECLARE @I DECIMAL(4,2) " & _
                      "SET @I = 10 " & _
                      "WHILE @I < 20 " & _
                      "BEGIN " & _
                      "	INSERT INTO HORARIO VALUES (@I) " & _
                      "	SET @I = @I + 0.10 " & _
                      "	IF @I - CAST(@I AS INT) >= 0.60 " & _
                      "        SET @I = CAST(@I AS INT) + 1 " & _
                      "END "
            Sql(Sql_Tx, "", False, True)
        End If

        ' Actualiza la versión
        MiVersion = NewVer
        Sql("UPDATE VERSION SET VER = '" & NewVer & "'", "", False, True)

        Abriendo.Text = "Nueva versión " & NewVer & " actualizada"
        Application.DoEvents()

    End Sub

    ''' <summary>
    ''' Has no schema or data changes; it only advances the stored version through the common
    ''' sequence.
    ''' </summary>
    Public Sub Version_696_697()
        ' ACTUALIZACION A VERSION 6.97 EN PLAN
        Dim NewVer As String
        Dim I As Integer
        I = Val(Mid(MiVersion, 3, 3)) + 1
        NewVer = Mid(MiVersion, 1, 2) & Format(I, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & NewVer & " " & Datos_Catalogo_Usuario, False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & NewVer & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next
        ' ---------------------------------------------------------------
        ' Actualización estructura de datos
        ' ---------------------------------------------------------------

        ' Actualiza la versión
        MiVersion = NewVer
        Sql("UPDATE VERSION SET VER = '" & NewVer & "'", "", False, True)

        Abriendo.Text = "Nueva versión " & NewVer & " actualizada"
        Application.DoEvents()

    End Sub

    Public Sub Version_695_696()
        ' ACTUALIZACION A VERSION 6.96 EN PLAN
        Dim NewVer As String
        Dim I As Integer
        I = Val(Mid(MiVersion, 3, 3)) + 1
        NewVer = Mid(MiVersion, 1, 2) & Format(I, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & NewVer & " " & Datos_Catalogo_Usuario, False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & NewVer & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next
        ' ---------------------------------------------------------------
        ' Actualización estructura de datos
        ' ---------------------------------------------------------------

        If Par_Tab.Columns.IndexOf("ULTAPE") = -1 Then
            ' VALPAR starts at '0', which FN_SALDO_REAL below treats as unset and replaces with a
            ' year taken from DAS.
            Sql("INSERT INTO PAR ( USUPAR, CODPAR, NOMPAR, VALPAR, CATPAR ) VALUES ( 'XTODOS', 'ULTAPE','Último ejercicio abierto y no cerrado en contabilidad','0','CONTA')", "", False, True)
            Check_UltApe()
        End If

        If SqlServer Then
            Dim SqlAux_Tx As String
            ' The end year of FN_SALDO_REAL is fixed when the function is created, not when it
            ' runs. If Sql2005("") is true the function takes the current year from GETDATE();
            ' otherwise it takes the ANO parameter.
            If Sql2005("") Then
                SqlAux_Tx = "SELECT @ANOF = YEAR(GETDATE()) "
            Else
                SqlAux_Tx = "SELECT @ANOF = DBO.FN_PAR('ANO') "
            End If
            Dim Nom_Fun As String = "FN_SALDO_REAL"
            ' Dropping an existing function of that name first lets CREATE FUNCTION succeed on a
            ' database that already has it; Nom_Fun keeps both statements on the same name.
            Sql("IF EXISTS (SELECT NAME FROM SYSOBJECTS WHERE NAME = '" & Nom_Fun & "' AND TYPE = 'FN') DROP FUNCTION " & Nom_Fun, "", False, True)
            ' The start year is ULTAPE; if that is 0, the year of the latest DAS row with CONDAS =
            ' 98; if none exists, ISNULL gives 2050, which falls back to ANO. Only that last
            ' SELECT sits under IF @ANOI = 2050, while the MES SELECT always runs. The loop adds
            ' one twelve-month period per year up to @ANOF: with MES = 1 this is months 1 to 12 of
            ' year N; with MES = 4 it is months 4 to 12 of N plus 1 to 3 of N+1.
            Sql("CREATE FUNCTION " & Nom_Fun & " (@CUE VARCHAR(10), @TIPO VARCHAR(1)) RETURNS DECIMAL(16,2) WITH ENCRYPTION AS " & _
                "BEGIN " & _
                " DECLARE @SALDO DECIMAL(16,2), @ANOI INT, @ANOF INT, @I INT, @MES INT " & _
                " SELECT @ANOI = DBO.FN_PAR('ULTAPE') IF @ANOI = 0 BEGIN " & _
                "   SELECT @ANOI = YEAR(ISNULL(MAX(FECDAS),'01-01-2050')) FROM DAS WHERE CONDAS = 98 " & _
                " END IF @ANOI = 2050  " & _
                "  SELECT @ANOI = DBO.FN_PAR('ANO') SELECT @MES = DBO.FN_PAR('MES') " & SqlAux_Tx & _
                " SET @SALDO = 0 " & _
                "SET @I = @ANOI " & _
                "WHILE @I <= @ANOF BEGIN " & _
                "   IF @MES = 1 " & _
                "   BEGIN " & _
                "      SELECT @SALDO = @SALDO + DBO.FN_SALDO(@CUE,@TIPO,@I,01,12,'S','N') " & _
                "   END " & _
                "   ELSE " & _
                "   BEGIN " & _
                "      SELECT @SALDO = @SALDO + DBO.FN_SALDO(@CUE,@TIPO,@I  ,@MES,12    ,'S','N') " & _
                "      SELECT @SALDO = @SALDO + DBO.FN_SALDO(@CUE,@TIPO,@I+1,01  ,@MES-1,'S','N') " & _
                "   END " & _
                "   SET @I = @I + 1 " & _
                "END " & _
                "RETURN @SALDO " & _
                "END ", "", False, True)
        End If

        ' Actualiza la versión
        MiVersion = NewVer
        Sql("UPDATE VERSION SET VER = '" & NewVer & "'", "", False, True)

        Abriendo.Text = "Nueva versión " & NewVer & " actualizada"
        Application.DoEvents()

    End Sub

    ''' <summary>
    ''' Only reruns Check_UltApe besides the version bump; the same call also appears in several
    ''' neighbouring upgrades.
    ''' </summary>
    Public Sub Version_694_695()
        ' ACTUALIZACION A VERSION 6.95 EN PLAN
        Dim NewVer As String
        Dim I As Integer
        I = Val(Mid(MiVersion, 3, 3)) + 1
        NewVer = Mid(MiVersion, 1, 2) & Format(I, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & NewVer & " " & Datos_Catalogo_Usuario, False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & NewVer & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next
        ' ---------------------------------------------------------------
        ' Actualización estructura de datos
        ' ---------------------------------------------------------------

        Check_UltApe()

        ' Actualiza la versión
        MiVersion = NewVer
        Sql("UPDATE VERSION SET VER = '" & NewVer & "'", "", False, True)

        Abriendo.Text = "Nueva versión " & NewVer & " actualizada"
        Application.DoEvents()

    End Sub

    ''' <summary>
    ''' Adds two VARCHAR(12) columns, BDEORICAJ and BDEDESCAJ, to CAJ, each passed through
    ''' Arregla_Sql.
    ''' </summary>
    Public Sub Version_693_694()
        ' ACTUALIZACION A VERSION 6.94 EN PLAN
        Dim Sql_Tx As String
        Dim NewVer As String
        Dim I As Integer
        I = Val(Mid(MiVersion, 3, 3)) + 1
        NewVer = Mid(MiVersion, 1, 2) & Format(I, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & NewVer & " " & Datos_Catalogo_Usuario, False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & NewVer & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next

        ' ---------------------------------------------------------------
        ' Actualización estructura de datos
        ' ---------------------------------------------------------------

        Sql_Tx = "ALTER TABLE CAJ ADD BDEORICAJ VARCHAR(12)"
        Sql(Arregla_Sql(Sql_Tx), "", False, True)

        Sql_Tx = "ALTER TABLE CAJ ADD BDEDESCAJ VARCHAR(12)"
        Sql(Arregla_Sql(Sql_Tx), "", False, True)

        ' Actualiza la versión
        MiVersion = NewVer
        Sql("UPDATE VERSION SET VER = '" & NewVer & "'", "", False, True)

        Abriendo.Text = "Nueva versión " & NewVer & " actualizada"
        Application.DoEvents()

    End Sub

    ''' <summary>
    ''' Like Version_694_695, performs nothing but Check_UltApe and the version bump.
    ''' </summary>
    Public Sub Version_692_693()
        ' ACTUALIZACION A VERSION 6.93 EN PLAN
        Dim NewVer As String
        Dim I As Integer
        I = Val(Mid(MiVersion, 3, 3)) + 1
        NewVer = Mid(MiVersion, 1, 2) & Format(I, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & NewVer & " " & Datos_Catalogo_Usuario, False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & NewVer & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next
        ' ---------------------------------------------------------------
        ' Actualización estructura de datos
        ' ---------------------------------------------------------------

        Check_UltApe()

        ' Actualiza la versión
        MiVersion = NewVer
        Sql("UPDATE VERSION SET VER = '" & NewVer & "'", "", False, True)

        Abriendo.Text = "Nueva versión " & NewVer & " actualizada"
        Application.DoEvents()

    End Sub

    ''' <summary>
    ''' Again only Check_UltApe runs, so a database passing through several of these upgrades calls
    ''' it once per step.
    ''' </summary>
    Public Sub Version_691_692()
        ' ACTUALIZACION A VERSION 6.92 EN PLAN
        Dim NewVer As String
        Dim I As Integer
        I = Val(Mid(MiVersion, 3, 3)) + 1
        NewVer = Mid(MiVersion, 1, 2) & Format(I, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & NewVer & " " & Datos_Catalogo_Usuario, False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & NewVer & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next
        ' ---------------------------------------------------------------
        ' Actualización estructura de datos
        ' ---------------------------------------------------------------

        Check_UltApe()

        ' Actualiza la versión
        MiVersion = NewVer
        Sql("UPDATE VERSION SET VER = '" & NewVer & "'", "", False, True)

        Abriendo.Text = "Nueva versión " & NewVer & " actualizada"
        Application.DoEvents()

    End Sub

    ''' <summary>
    ''' Adds HORART (DECIMAL) to ART and four columns to CFP: CHAR(1), DATETIME, CHAR(10) and
    ''' DECIMAL. It then calls Check_UltApe after the column changes.
    ''' </summary>
    Public Sub Version_690_691()
        ' ACTUALIZACION A VERSION 6.91 EN PLAN
        Dim Sql_Tx As String
        Dim NewVer As String
        Dim I As Integer
        I = Val(Mid(MiVersion, 3, 3)) + 1
        NewVer = Mid(MiVersion, 1, 2) & Format(I, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & NewVer & " " & Datos_Catalogo_Usuario, False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & NewVer & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next
        ' ---------------------------------------------------------------
        ' Actualización estructura de datos
        ' ---------------------------------------------------------------

        Sql(Arregla_Sql("ALTER TABLE ART ADD HORART DECIMAL"), "", False, True)

        Sql_Tx = "ALTER TABLE CFP ADD SUSONCFP CHAR(1)"
        Sql(Arregla_Sql(Sql_Tx), "", False, True)

        Sql_Tx = "ALTER TABLE CFP ADD SUFECCFP DATETIME"
        Sql(Arregla_Sql(Sql_Tx), "", False, True)

        Sql_Tx = "ALTER TABLE CFP ADD SUUSUCFP CHAR(10)"
        Sql(Arregla_Sql(Sql_Tx), "", False, True)

        Sql_Tx = "ALTER TABLE CFP ADD SUHORCFP DECIMAL"
        Sql(Arregla_Sql(Sql_Tx), "", False, True)

        ' Check_UltApe runs after the CFP columns are added, inside the same error mode set by
        ' Iniciando7.
        Check_UltApe()

        ' Actualiza la versión
        MiVersion = NewVer
        Sql("UPDATE VERSION SET VER = '" & NewVer & "'", "", False, True)

        Abriendo.Text = "Nueva versión " & NewVer & " actualizada"
        Application.DoEvents()

    End Sub

    ''' <summary>
    ''' The earliest upgrade in this file; it moves the version to the patch number after 689.
    ''' </summary>
    Public Sub Version_689_690()
        ' ACTUALIZACION A VERSION 6.90 EN PLAN
        Dim Sql_Tx As String
        Dim NewVer As String
        Dim I As Integer
        I = Val(Mid(MiVersion, 3, 3)) + 1
        NewVer = Mid(MiVersion, 1, 2) & Format(I, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & NewVer & " " & Datos_Catalogo_Usuario, False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & NewVer & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next
        ' ---------------------------------------------------------------
        ' Actualización estructura de datos
        ' ---------------------------------------------------------------

        Sql_Tx = "ALTER TABLE DPL DROP COLUMN SSCCDPL"
        ' Drops SSCCDPL from DPL, discarding any data held in that column.
        Sql(Arregla_Sql(Sql_Tx), "", False, True)
        ' Actualiza la versión
        MiVersion = NewVer
        Sql("UPDATE VERSION SET VER = '" & NewVer & "'", "", False, True)

        Abriendo.Text = "Nueva versión " & NewVer & " actualizada"
        Application.DoEvents()

    End Sub


End Class
