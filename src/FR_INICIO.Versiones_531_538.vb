' Upgrades the database schema one step at a time, with each Version_ routine moving the stored
' version number up by one. Every routine follows the same path: it derives the next version
' string from MiVersion, writes an 'X'-prefixed marker into VERSION, logs with Depura and shows
' progress in Abriendo, runs its schema statements through Sql (usually after Arregla_Sql), then
' stores the new version in both VERSION and MiVersion. The routines never compare MiVersion with
' the numbers in their names, so the next number comes only from the current MiVersion. The shared
' flags SqlServer, Iniciando7 and Glo_Resumen choose which statements run and how errors are
' handled.
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.Environment
Imports System.Security.Cryptography
Imports EpelOfiCs
Imports SigPlusNET
Imports CrystalDecisions.Shared
Imports CrystalDecisions.CrystalReports.Engine
Imports Meltavia.Utilidades
Imports System.Net.Mail
Imports MailKit.Net.Smtp
Imports MimeKit
Imports MimeKit.Utils
Imports Newtonsoft.Json
Imports System.Net.Http
Imports MailKit
Imports Microsoft.Kiota.Abstractions.Authentication

Partial Public Class FR_INICIO
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Adds FECTESCAS to CAS and FAUCAS, rebuilds the CAS/DAS views on SQL Server, and creates the
    ''' DAST table with a key on type, entry and line.
    ''' </summary>
    Sub Version_537_538()

        Dim q As String
        Dim Temporal As Integer
        ' Mid from position 3 keeps everything after the two-character prefix; for "AB537" Val
        ' gives 537, so Temporal is 538 and q becomes "AB538". Format "000" pads small values
        ' ("AB007"), and a non-numeric tail gives Val 0 and so "AB001".
        Temporal = Val(Mid(MiVersion, 3)) + 1
        q = Mid(MiVersion, 1, 2) & Format(Temporal, "000")
        ' The 'X' marker is written before any change, so VERSION only returns to a plain number
        ' after the final update. If an exception escapes, VER keeps 'X' followed by the old
        ' version.
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")
        Depura("Actualizando versión " & MiVersion & " a " & q & " " & Datos_Catalogo_Usuario)
        Me.Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & q & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        ' Only while Iniciando7 is set are errors skipped, so statements that fail on a rerun (a
        ' column or table that already exists) do not stop the step. Otherwise the first failure
        ' leaves the routine.
        If Iniciando7 Then On Error Resume Next

        Dim Resultado As String

        Resultado = "ALTER TABLE CAS ADD FECTESCAS DATETIME"
        Sql(Arregla_Sql(Resultado))

        Resultado = "ALTER TABLE FAUCAS ADD FECTESCAS DATETIME"
        Sql(Arregla_Sql(Resultado))


        ' On SQL Server, a view declared with SELECT * keeps the column list it had when created,
        ' so both views are dropped and recreated to pick up the new FECTESCAS column. Checking
        ' SYSOBJECTS first lets the drop run when the view is absent.
        If SqlServer Then

            Dim vista As String

            vista = "VI_CAS_DAS"
            Sql("IF EXISTS (SELECT NAME FROM SYSOBJECTS WHERE NAME = '" & vista & "' AND TYPE = 'V') DROP VIEW " & vista & " ")
            Sql("CREATE VIEW " & vista & " AS" & _
                " SELECT * FROM CAS INNER JOIN DAS ON CAS.TIPCAS = DAS.TIPDAS AND CAS.ASICAS = DAS.ASIDAS ")

            vista = "VI_DIARIO"
            Sql("IF EXISTS (SELECT NAME FROM SYSOBJECTS WHERE NAME = '" & vista & "' AND TYPE = 'V') DROP VIEW " & vista)
            ' The CASE turns IMPDAS into a signed amount: 'D' rows keep their value, 'H' rows are
            ' negated, and any other COADAS gives NULL because there is no ELSE branch.
            Sql("CREATE VIEW " & vista & " AS" & _
                " SELECT TIPDAS, ASIDAS, LINDAS, DIADAS, CUEDAS, NOMDAS, FECDAS, COADAS, CONDAS, AMPDAS, JUSDAS, " & _
                " CASE COADAS WHEN 'D' THEN IMPDAS WHEN 'H' THEN -IMPDAS END AS IMPDAS, QUEDAS, IVADAS, PUNDAS, DOCCAS, EORCAS, NUMCAS, JUSCAS, CLACAS, USUCAS, DECCAS, ASIORDCAS, NUMORDCAS" & _
                " FROM DAS INNER JOIN CAS ON DAS.TIPDAS = CAS.TIPCAS AND DAS.ASIDAS = CAS.ASICAS ")

        End If

        Resultado = "CREATE TABLE DAST ( " & _
                                  "TIPDAST CHAR(1) NOT NULL , " & _
                                  " ASIDAST INT NOT NULL , " & _
                                  " LINDAST INT NOT NULL , " & _
                                  " CUEDAST CHAR(10) NOT NULL , " & _
                                  " IMPDAST DECIMAL NOT NULL , " & _
                                  "COADAST CHAR(1) NOT NULL , " & _
                                  " TIPORDAST CHAR(1) , " & _
                                  " ASIORDAST INT , " & _
                                  " LINORDAST INT " & _
                           " ) "

        Sql(Arregla_Sql(Resultado))


        ' SQL Server gets a clustered primary key; other engines get a unique index on the same
        ' three columns, so duplicate type/entry/line rows are rejected either way.
        If SqlServer = True Then

            Sql("ALTER TABLE [DAST] WITH NOCHECK ADD CONSTRAINT [I_DAST] PRIMARY KEY CLUSTERED ([TIPDAST],[ASIDAST],[LINDAST]) ON [PRIMARY]")

        Else

            Sql("CREATE UNIQUE INDEX [I_DAST] ON [DAST]([TIPDAST],[ASIDAST],[LINDAST])")

        End If


        ' MiVersion is updated before the final write, so the next routine in the chain derives
        ' its number from this step's result.
        MiVersion = q
        Sql("UPDATE VERSION SET VER = '" & MiVersion & "'")
        Me.Abriendo.Text = "Nueva versión " & q & " actualizada"
        Application.DoEvents()

    End Sub

    ''' <summary>
    ''' Creates the DASBOR table, whose columns mirror the detail-line fields and add date, time and
    ''' user columns at the front.
    ''' </summary>
    Sub Version_536_537()

        Dim q As String
        Dim Temporal As Integer
        Temporal = Val(Mid(MiVersion, 3)) + 1
        q = Mid(MiVersion, 1, 2) & Format(Temporal, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")
        Depura("Actualizando versión " & MiVersion & " a " & q & " " & Datos_Catalogo_Usuario)
        Me.Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & q & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next

        Dim Resultado As String

        Resultado = "CREATE TABLE DASBOR(" & _
                  "	FECBDASBOR smalldatetime ," & _
                  "	HORBDASBOR decimal ," & _
                  "	USUBDASBOR char(10) ," & _
                  "	TipDASBOR char(1) ," & _
                  "	AsiDASBOR int ," & _
                  "	LinDASBOR int ," & _
                  "	DiaDASBOR char(3) ," & _
                  "	CueDASBOR char(10) ," & _
                  "	NomDASBOR varchar(50) ," & _
                  "	FecDASBOR smalldatetime ," & _
                  "	CoaDASBOR char(1) ," & _
                  "	ConDASBOR int ," & _
                  "	AmpDASBOR varchar(35) ," & _
                  "	JusDASBOR varchar(20) ," & _
                  "	ImpDASBOR decimal ," & _
                  "	QueDASBOR char(1) ," & _
                  "	IvaDASBOR decimal ," & _
                  "	PunDASBOR char(1) " & _
                  ")"
        ' UCase turns the whole statement, including column names and types, into upper case
        ' before Arregla_Sql adjusts it.
        Resultado = UCase(Resultado)
        Sql(Arregla_Sql(Resultado))

        MiVersion = q
        Sql("UPDATE VERSION SET VER = '" & MiVersion & "'")
        Me.Abriendo.Text = "Nueva versión " & q & " actualizada"
        Application.DoEvents()

    End Sub


    ''' <summary>
    ''' Adds RESEMP to EMP and, on SQL Server, may fill it for company 1.
    ''' </summary>
    Sub Version_535_536()

        Dim q As String
        Dim Temporal As Integer
        Temporal = Val(Mid(MiVersion, 3)) + 1
        q = Mid(MiVersion, 1, 2) & Format(Temporal, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")
        Depura("Actualizando versión " & MiVersion & " a " & q & " " & Datos_Catalogo_Usuario)
        Me.Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & q & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next

        Dim Resultado As String

        Resultado = "ALTER TABLE EMP ADD RESEMP VARCHAR(200)"
        Sql(Arregla_Sql(Resultado))

        If SqlServer = True Then
            ' The fill is skipped when the working directory is RESUMEN or Glo_Resumen is set. The
            ' SQL itself writes the value only when a database named CCH0 exists on the server,
            ' and only to the row with CODEMP = 1.
            If Glo_EmpDir <> "RESUMEN" And Glo_Resumen = False Then
                Sql("IF 1 = (SELECT COUNT(*) FROM MASTER..SYSDATABASES WHERE NAME = 'CCH0') " & _
                             "UPDATE EMP SET RESEMP = 'CCH0,CELDA,PROFESA' WHERE CODEMP = 1")
            End If
        End If

        MiVersion = q
        Sql("UPDATE VERSION SET VER = '" & MiVersion & "'")
        Me.Abriendo.Text = "Nueva versión " & q & " actualizada"
        Application.DoEvents()

    End Sub


    ''' <summary>
    ''' On SQL Server, drops the FK_DES_CES constraint if present and copies each article's KOUART
    ''' into the matching KOU column of eight detail tables.
    ''' </summary>
    Sub Version_534_535()

        Dim q As String
        Dim Temporal As Integer
        Temporal = Val(Mid(MiVersion, 3)) + 1
        q = Mid(MiVersion, 1, 2) & Format(Temporal, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")
        Depura("Actualizando versión " & MiVersion & " a " & q & " " & Datos_Catalogo_Usuario)
        Me.Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & q & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next

        Dim Resultado As String
        Dim CodArt As DataSet, I As Integer, Tabla As String

        Tabla = ""

        If SqlServer = True Then

            ' OBJECT_ID with type 'F' makes the drop conditional, so a rerun where the constraint
            ' is already gone sends no failing statement.
            Sql("IF OBJECT_ID('FK_DES_CES','F') IS NOT NULL ALTER TABLE DES DROP CONSTRAINT FK_DES_CES ")

            CodArt = Sel("SELECT CODART FROM ART WHERE KOUART = 'K'")
            ' Both counts are checked, so the loop runs only when the query returned a table with
            ' at least one article marked 'K'. With none, no table is touched.
            If CodArt.Tables.Count > 0 Then
                If CodArt.Tables(0).Rows.Count > 0 Then
                    ' Each pass builds every name from the three-letter code: for "DRC" it uses
                    ' trigger TR_DRC_UPD, column KOUDRC and join column CODDRC.
                    For I = 1 To 8
                        Select Case I
                            Case 1
                                Tabla = "DRC"
                            Case 2
                                Tabla = "DPC"
                            Case 3
                                Tabla = "DAC"
                            Case 4
                                Tabla = "DFC"
                            Case 5
                                Tabla = "DRP"
                            Case 6
                                Tabla = "DPP"
                            Case 7
                                Tabla = "DAP"
                            Case 8
                                Tabla = "DFP"
                        End Select
                        ' The update trigger is switched off around the bulk update so it does not
                        ' fire for every changed row, then switched back on.
                        Sql("ALTER TABLE " & Tabla & " DISABLE TRIGGER TR_" & Tabla & "_UPD")
                        ' ISNULL makes a NULL KOU value compare as '', so NULL rows are updated
                        ' too, while rows already holding 'U' or 'K' keep their value.
                        Sql("UPDATE " & Tabla & " SET KOU" & Tabla & " = KOUART FROM " & Tabla & " INNER JOIN ART ON COD" & Tabla & " = CODART WHERE ISNULL(KOU" & Tabla & ",'') NOT IN ('U','K')")
                        Sql("ALTER TABLE " & Tabla & " ENABLE TRIGGER TR_" & Tabla & "_UPD")
                    Next
                End If
            End If

        End If

        MiVersion = q
        Sql("UPDATE VERSION SET VER = '" & MiVersion & "'")
        Me.Abriendo.Text = "Nueva versión " & q & " actualizada"
        Application.DoEvents()

    End Sub


    ''' <summary>
    ''' Adds four cost columns to DHO and rebuilds the CHO/DHO view so they appear in it.
    ''' </summary>
    Sub Version_533_534()

        Dim q As String
        Dim Temporal As Integer
        Temporal = Val(Mid(MiVersion, 3)) + 1
        q = Mid(MiVersion, 1, 2) & Format(Temporal, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")
        Depura("Actualizando versión " & MiVersion & " a " & q & " " & Datos_Catalogo_Usuario)
        Me.Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & q & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next

        Dim Resultado As String

        If SqlServer = True Then

            ' On SQL Server the columns are NOT NULL DEFAULT 0, so existing rows receive 0; on
            ' other engines they are added nullable with no default.
            Resultado = "ALTER TABLE DHO ADD COSBMAQDHO DECIMAL NOT NULL DEFAULT 0"
            Sql(Arregla_Sql(Resultado))

            Resultado = "ALTER TABLE DHO ADD COSAMAQDHO DECIMAL NOT NULL DEFAULT 0"
            Sql(Arregla_Sql(Resultado))

            Resultado = "ALTER TABLE DHO ADD COSGMAQDHO DECIMAL NOT NULL DEFAULT 0"
            Sql(Arregla_Sql(Resultado))

            Resultado = "ALTER TABLE DHO ADD COSGOPEDHO DECIMAL NOT NULL DEFAULT 0"
            Sql(Arregla_Sql(Resultado))

        Else

            Resultado = "ALTER TABLE DHO ADD COSBMAQDHO DECIMAL"
            Sql(Arregla_Sql(Resultado))

            Resultado = "ALTER TABLE DHO ADD COSAMAQDHO DECIMAL"
            Sql(Arregla_Sql(Resultado))

            Resultado = "ALTER TABLE DHO ADD COSGMAQDHO DECIMAL"
            Sql(Arregla_Sql(Resultado))

            Resultado = "ALTER TABLE DHO ADD COSGOPEDHO DECIMAL"
            Sql(Arregla_Sql(Resultado))

        End If

        If SqlServer = True Then

            Dim vista As String

            ' The view is recreated because its SELECT * list was fixed when it was last created
            ' and would not include the new DHO columns.
            vista = "VI_CHO_DHO"
            Sql("IF EXISTS (SELECT NAME FROM SYSOBJECTS WHERE NAME = '" & vista & "' AND TYPE = 'V') DROP VIEW " & vista & " ")
            Sql("CREATE VIEW " & vista & " AS" & _
                " SELECT * FROM CHO INNER JOIN DHO ON CHO.NUMCHO = DHO.CHODHO ")

        End If

        MiVersion = q
        Sql("UPDATE VERSION SET VER = '" & MiVersion & "'")
        Me.Abriendo.Text = "Nueva versión " & q & " actualizada"
        Application.DoEvents()

    End Sub


    ''' <summary>
    ''' Adds three DHO columns and then rebuilds VI_CHO_DHO in the same way as the following step.
    ''' </summary>
    Sub Version_532_533()

        Dim q As String
        Dim Temporal As Integer
        Temporal = Val(Mid(MiVersion, 3)) + 1
        q = Mid(MiVersion, 1, 2) & Format(Temporal, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")
        Depura("Actualizando versión " & MiVersion & " a " & q & " " & Datos_Catalogo_Usuario)
        Me.Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & q & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next

        Dim Resultado As String

        If SqlServer = True Then

            ' DEFAULT '' and DEFAULT 0 fill existing rows on SQL Server; the non-SQL Server branch
            ' adds the same columns nullable.
            Resultado = "ALTER TABLE DHO ADD DOCCACDHO CHAR(3) NOT NULL DEFAULT ''"
            Sql(Arregla_Sql(Resultado))

            Resultado = "ALTER TABLE DHO ADD TIPCACDHO CHAR(1) NOT NULL DEFAULT ''"
            Sql(Arregla_Sql(Resultado))

            Resultado = "ALTER TABLE DHO ADD NUMCACDHO INT NOT NULL DEFAULT 0"
            Sql(Arregla_Sql(Resultado))

        Else

            Resultado = "ALTER TABLE DHO ADD DOCCACDHO CHAR(3)"
            Sql(Arregla_Sql(Resultado))

            Resultado = "ALTER TABLE DHO ADD TIPCACDHO CHAR(1)"
            Sql(Arregla_Sql(Resultado))

            Resultado = "ALTER TABLE DHO ADD NUMCACDHO INT"
            Sql(Arregla_Sql(Resultado))

        End If

        If SqlServer = True Then

            Dim vista As String

            vista = "VI_CHO_DHO"
            Sql("IF EXISTS (SELECT NAME FROM SYSOBJECTS WHERE NAME = '" & vista & "' AND TYPE = 'V') DROP VIEW " & vista & " ")
            Sql("CREATE VIEW " & vista & " AS" & _
                " SELECT * FROM CHO INNER JOIN DHO ON CHO.NUMCHO = DHO.CHODHO ")

        End If

        MiVersion = q
        Sql("UPDATE VERSION SET VER = '" & MiVersion & "'")
        Me.Abriendo.Text = "Nueva versión " & q & " actualizada"
        Application.DoEvents()

    End Sub

    ''' <summary>
    ''' On SQL Server it rebuilds views through Version8.Views; on other engines it only moves the
    ''' version number forward.
    ''' </summary>
    Sub Version_531_532()

        Dim q As String
        Dim Temporal As Integer
        Temporal = Val(Mid(MiVersion, 3)) + 1
        q = Mid(MiVersion, 1, 2) & Format(Temporal, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")
        Depura("Actualizando versión " & MiVersion & " a " & q & " " & Datos_Catalogo_Usuario)
        Me.Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & q & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next

        If SqlServer = True Then

            ' When Se_Sustituye_Tabla("ART") and Haz_Susti_Tablas both return true, Version8.Views
            ' runs here, and it then runs again on the next line regardless. So in that case it
            ' runs twice, and once in every other SQL Server case.
            If Se_Sustituye_Tabla("ART") Then : If Haz_Susti_Tablas = True Then : Version8.Views()
            End If : End If
            Version8.Views()

        End If

        MiVersion = q
        Sql("UPDATE VERSION SET VER = '" & MiVersion & "'")
        Me.Abriendo.Text = "Nueva versión " & q & " actualizada"
        Application.DoEvents()

    End Sub

End Class
