' Brings the database schema forward one version at a time, with one routine per step from 518 to
' 526, each run against the current catalogue. Every routine derives the next version number from
' the shared MiVersion, and writes the old number with an 'X' prefix into VERSION while it works.
' It logs the step through Depura, shows progress in Abriendo, and sends its schema statements
' through Arregla_Sql and Sql. Finally it stores the new number in both MiVersion and VERSION. The
' steps must run in ascending order, because later ones rely on earlier ones, such as 523_524
' dropping the ARRDHO column that 521_522 adds.
Imports System.Net.Mail
Imports System.Data.SqlClient
Imports System.Security.Cryptography
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports System.Drawing.Printing
Imports Microsoft.VisualBasic.CompilerServices
Imports CrystalDecisions.Windows.Forms
Imports System.Math
Imports System.Net.Mime
Imports System.Management
Imports System.Data.OleDb
Imports System.Runtime.InteropServices.ComTypes

Partial Public Class FR_INICIO
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Adds transfer-style single-character flags and date, decimal and code columns to OPE, moving
    ''' the schema from 525 to 526.
    ''' </summary>
    Sub Version_525_526()
        Dim Nueva_Version As String
        Dim Pos As Integer

        ' Characters 3 to 5 of MiVersion hold the numeric part, and the first two characters are
        ' kept as a prefix; for example "AB525" gives Pos 526 and Nueva_Version "AB526". If those
        ' characters are not digits, Val returns 0 and the new version ends in "001".
        Pos = Val(Mid(MiVersion, 3, 3)) + 1
        Nueva_Version = Mid(MiVersion, 1, 2) & Format(Pos, "000")

        ' Writes the current version with an 'X' prefix first, so an upgrade that stops partway
        ' leaves VERSION holding neither the old nor the new number.
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)

        Depura("Actualizando versión " & MiVersion & " a " & Nueva_Version & " " & Datos_Catalogo_Usuario(), False)

        Abriendo.Text = "(" & Glo_Catalogo & ") " & "Actualizando versión " & MiVersion & " a " & Nueva_Version & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        ' When Iniciando7 is true, any failing statement below is skipped and execution continues,
        ' so an ALTER for a column that already exists does not halt the step; when it is false
        ' there is no handler here and an error goes to the caller.
        If Iniciando7 Then On Error Resume Next

        Sql(Arregla_Sql("ALTER TABLE OPE ADD TRLOPE CHAR(1)"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE OPE ADD TRMOPE CHAR(1)"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE OPE ADD TRXOPE CHAR(1)"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE OPE ADD TRJOPE CHAR(1)"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE OPE ADD TRVOPE CHAR(1)"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE OPE ADD TRSOPE CHAR(1)"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE OPE ADD TRDOPE CHAR(1)"), "", False, True)

        ' DECIMAL is given with no precision or scale, so the engine's default applies to these
        ' time-like columns.
        Sql(Arregla_Sql("ALTER TABLE OPE ADD FEC1IOPE DATE"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE OPE ADD T1IOPE DECIMAL"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE OPE ADD T1FOPE DECIMAL"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE OPE ADD T2IOPE DECIMAL"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE OPE ADD T2FOPE DECIMAL"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE OPE ADD TRFIOPE CHAR(1)"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE OPE ADD FECFIOPE DATE"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE OPE ADD TURCOPE CHAR(1)"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE OPE ADD CCOOPE CHAR(5)"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE OPE ADD FASOPE CHAR(4)"), "", False, True)

        ' MiVersion is updated before VERSION so that the next routine in the chain derives its
        ' number from the value just reached.
        MiVersion = Nueva_Version
        Sql("UPDATE VERSION SET VER = '" & Nueva_Version & "'", "", False, True)

        Abriendo.Text = "Nueva versión " & Nueva_Version & " actualizada"
        Application.DoEvents()

    End Sub

    ''' <summary>
    ''' Widens the e-mail columns of four tables to 150 characters, adds ART flags, adds a BCO
    ''' column and, on SQL Server, removes a foreign key on DES.
    ''' </summary>
    Sub Version_524_525()
        Dim Nueva_Version As String
        Dim Pos As Integer

        Pos = Val(Mid(MiVersion, 3, 3)) + 1
        Nueva_Version = Mid(MiVersion, 1, 2) & Format(Pos, "000")

        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)

        Depura("Actualizando versión " & MiVersion & " a " & Nueva_Version & " " & Datos_Catalogo_Usuario(), False)

        Abriendo.Text = "(" & Glo_Catalogo & ") " & "Actualizando versión " & MiVersion & " a " & Nueva_Version & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next

        Sql(Arregla_Sql("ALTER TABLE CLI ALTER COLUMN EMACLI VARCHAR(150)"), "", False, True)

        Sql(Arregla_Sql("ALTER TABLE PRO ALTER COLUMN EMAPRO VARCHAR(150)"), "", False, True)

        Sql(Arregla_Sql("ALTER TABLE DIE ALTER COLUMN EMADIE VARCHAR(150)"), "", False, True)

        Sql(Arregla_Sql("ALTER TABLE DIP ALTER COLUMN EMADIP VARCHAR(150)"), "", False, True)

        ' When both Haz_Susti_Tablas and Se_Sustituye_Tabla("ART") are true, the three ART columns
        ' are not added and execution jumps straight to the BCO change.
        If Haz_Susti_Tablas Then
            If Se_Sustituye_Tabla("ART") Then
                GoTo Ya_Esta
            End If
        End If

        Sql(Arregla_Sql("ALTER TABLE ART ADD AGRSNART CHAR(1)"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE ART ADD AGRMART CHAR(1)"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE ART ADD AGRVART CHAR(1)"), "", False, True)

Ya_Esta:
        Sql(Arregla_Sql("ALTER TABLE BCO ADD AVIBCO MEMO"), "", False, True)

        ' OBJECT_ID with type 'F' finds a foreign-key constraint, so the drop runs only if
        ' FK_DES_CES exists and a rerun does not fail; other engines skip this step entirely.
        If SqlServer Then Sql("IF OBJECT_ID('FK_DES_CES','F') IS NOT NULL ALTER TABLE DES DROP CONSTRAINT FK_DES_CES", "", False, True)

        MiVersion = Nueva_Version
        Sql("UPDATE VERSION SET VER = '" & Nueva_Version & "'", "", False, True)

        Abriendo.Text = "Nueva versión " & Nueva_Version & " actualizada"
        Application.DoEvents()

    End Sub

    ''' <summary>
    ''' Adjusts CPAR and DPAR columns and, on SQL Server, rebuilds three join views so they reflect
    ''' the new columns.
    ''' </summary>
    Sub Version_523_524()
        Dim Nueva_Version As String
        Dim Pos As Integer

        Pos = Val(Mid(MiVersion, 3, 3)) + 1
        Nueva_Version = Mid(MiVersion, 1, 2) & Format(Pos, "000")

        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)

        Depura("Actualizando versión " & MiVersion & " a " & Nueva_Version & " " & Datos_Catalogo_Usuario(), False)

        Abriendo.Text = "(" & Glo_Catalogo & ") " & "Actualizando versión " & MiVersion & " a " & Nueva_Version & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next

        Sql(Arregla_Sql("ALTER TABLE CPAR ADD MODCPAR CHAR(1)"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE DPAR ADD TUODPAR CHAR(1)"), "", False, True)
        ' Removes ARRDHO, added in step 521_522, and then adds ARRDPAR with the same CHAR(25)
        ' size; values in ARRDHO are not carried over to the new column.
        Sql(Arregla_Sql("ALTER TABLE DPAR DROP COLUMN ARRDHO"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE DPAR ADD ARRDPAR CHAR(25)"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE CPAR ADD TXTCPAR VARCHAR(65)"), "", False, True)

        ' Each view is dropped if present before being created, because CREATE VIEW fails when the
        ' name exists; recreating a SELECT * view also makes SQL Server pick up the columns added
        ' above.
        If SqlServer Then
            Dim MiVIEW As String
            MiVIEW = "VI_CPAR_DPAR"
            Sql("IF EXISTS (SELECT NAME FROM SYSOBJECTS WHERE NAME = '" & MiVIEW & "' AND TYPE = 'V') DROP VIEW " & MiVIEW & " ", "", False, True)
            Sql("CREATE VIEW " & MiVIEW & " AS SELECT * FROM CPAR INNER JOIN DPAR ON CPAR.NUMCPAR = DPAR.NUMDPAR ", "", False, True)
            MiVIEW = "VI_CHO_DHO"
            Sql("IF EXISTS (SELECT NAME FROM SYSOBJECTS WHERE NAME = '" & MiVIEW & "' AND TYPE = 'V') DROP VIEW " & MiVIEW & " ", "", False, True)
            Sql("CREATE VIEW " & MiVIEW & " AS SELECT * FROM CHO INNER JOIN DHO ON CHO.NUMCHO = DHO.CHODHO ", "", False, True)
            MiVIEW = "VI_CES_DES"
            Sql("IF EXISTS (SELECT NAME FROM SYSOBJECTS WHERE NAME = '" & MiVIEW & "' AND TYPE = 'V') DROP VIEW " & MiVIEW & " ", "", False, True)
            Sql("CREATE VIEW " & MiVIEW & " AS SELECT * FROM CES INNER JOIN DES ON CES.ARTCES = DES.ARTDES ", "", False, True)
        End If

        MiVersion = Nueva_Version
        Sql("UPDATE VERSION SET VER = '" & Nueva_Version & "'", "", False, True)

        Abriendo.Text = "Nueva versión " & Nueva_Version & " actualizada"
        Application.DoEvents()

    End Sub

    ''' <summary>
    ''' Adds two VARCHAR(15) columns to MAQ.
    ''' </summary>
    Sub Version_522_523()
        Dim Nueva_Version As String
        Dim Pos As Integer

        Pos = Val(Mid(MiVersion, 3, 3)) + 1
        Nueva_Version = Mid(MiVersion, 1, 2) & Format(Pos, "000")

        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)

        Depura("Actualizando versión " & MiVersion & " a " & Nueva_Version & " " & Datos_Catalogo_Usuario(), False)

        Abriendo.Text = "(" & Glo_Catalogo & ") " & "Actualizando versión " & MiVersion & " a " & Nueva_Version & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next

        Sql(Arregla_Sql("ALTER TABLE MAQ ADD ARTCLIMAQ VARCHAR(15)"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE MAQ ADD ARTPROMAQ VARCHAR(15)"), "", False, True)

        MiVersion = Nueva_Version
        Sql("UPDATE VERSION SET VER = '" & Nueva_Version & "'", "", False, True)

        Abriendo.Text = "Nueva versión " & Nueva_Version & " actualizada"
        Application.DoEvents()

    End Sub

    ''' <summary>
    ''' Adds price, document-reference and concept columns to DPAR, including ARRDHO, which a later
    ''' step replaces.
    ''' </summary>
    Sub Version_521_522()
        Dim Pos As Integer
        Dim Nueva_Version As String

        Pos = Val(Mid(MiVersion, 3, 3)) + 1
        Nueva_Version = Mid(MiVersion, 1, 2) & Format(Pos, "000")

        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)

        Depura("Actualizando versión " & MiVersion & " a " & Nueva_Version & " " & Datos_Catalogo_Usuario(), False)

        Abriendo.Text = "(" & Glo_Catalogo & ") " & "Actualizando versión " & MiVersion & " a " & Nueva_Version & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next

        ' Only on SQL Server does PREDPAR get DEFAULT 0; elsewhere existing DPAR rows hold NULL in
        ' the new column.
        If SqlServer Then
            Sql(Arregla_Sql("ALTER TABLE DPAR ADD PREDPAR DECIMAL DEFAULT 0"), "", False, True)
        Else
            Sql(Arregla_Sql("ALTER TABLE DPAR ADD PREDPAR DECIMAL"), "", False, True)
        End If
        Sql(Arregla_Sql("ALTER TABLE DPAR ADD DOCCFADPAR CHAR(3)"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE DPAR ADD TIPCFADPAR CHAR(1)"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE DPAR ADD NUMCFADPAR INTEGER"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE DPAR ADD CPTDPAR CHAR(30)"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE DPAR ADD ARRDHO CHAR(25)"), "", False, True)

        MiVersion = Nueva_Version
        Sql("UPDATE VERSION SET VER = '" & Nueva_Version & "'", "", False, True)

        Abriendo.Text = "Nueva versión " & Nueva_Version & " actualizada"
        Application.DoEvents()

    End Sub

    ''' <summary>
    ''' Makes no schema change; it shows the message and still advances the version, so the chain
    ''' continues past this step.
    ''' </summary>
    Sub Version_520_521()
        Dim Pos As Integer
        Dim Nueva_Version As String

        Pos = Val(Mid(MiVersion, 3, 3)) + 1
        Nueva_Version = Mid(MiVersion, 1, 2) & Format(Pos, "000")

        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)

        Depura("Actualizando versión " & MiVersion & " a " & Nueva_Version & " " & Datos_Catalogo_Usuario(), False)

        Abriendo.Text = "(" & Glo_Catalogo & ") " & "Actualizando versión " & MiVersion & " a " & Nueva_Version & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next

        ' The message box blocks until the user closes it, pausing the whole upgrade sequence at
        ' this point.
        MsgBox("ESTA VERSIÓN QUE CREA EL PLAN CONTABLE YA NO ESTÁ DISPONIBLE. DEBERÁ CARGAR LOS FICHEROS ITE y RIT DE OTRA EMPRESA MÁS ACTUALIZADA.")

        MiVersion = Nueva_Version
        Sql("UPDATE VERSION SET VER = '" & Nueva_Version & "'", "", False, True)

        Abriendo.Text = "Nueva versión " & Nueva_Version & " actualizada"
        Application.DoEvents()

    End Sub

    ''' <summary>
    ''' Like step 520_521, this only shows the message and then moves the stored version up by one.
    ''' </summary>
    Sub Version_519_520()
        Dim Pos As Integer
        Dim Nueva_Version As String

        Pos = Val(Mid(MiVersion, 3, 3)) + 1
        Nueva_Version = Mid(MiVersion, 1, 2) & Format(Pos, "000")

        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)

        Depura("Actualizando versión " & MiVersion & " a " & Nueva_Version & " " & Datos_Catalogo_Usuario(), False)

        Abriendo.Text = "(" & Glo_Catalogo & ") " & "Actualizando versión " & MiVersion & " a " & Nueva_Version & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next

        MsgBox("ESTA VERSIÓN QUE CREA EL PLAN CONTABLE YA NO ESTÁ DISPONIBLE. DEBERÁ CARGAR LOS FICHEROS ITE y RIT DE OTRA EMPRESA MÁS ACTUALIZADA.")

        MiVersion = Nueva_Version
        Sql("UPDATE VERSION SET VER = '" & Nueva_Version & "'", "", False, True)

        Abriendo.Text = "Nueva versión " & Nueva_Version & " actualizada"
        Application.DoEvents()

    End Sub


    ''' <summary>
    ''' Adds SCOZ03 if it is missing, drops two OPE columns and fills NOMVMAE from NOMMAE in MAE.
    ''' </summary>
    Sub Version_518_519()
        Dim Pos As Integer
        Dim Nueva_Version As String

        Dim Rse As System.Data.DataSet

        Pos = Val(Mid(MiVersion, 3, 3)) + 1
        Nueva_Version = Mid(MiVersion, 1, 2) & Format(Pos, "000")

        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)

        Depura("Actualizando versión " & MiVersion & " a " & Nueva_Version & " " & Datos_Catalogo_Usuario(), False)

        Abriendo.Text = "(" & Glo_Catalogo & ") " & "Actualizando versión " & MiVersion & " a " & Nueva_Version & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next

        ' The whole Z03 table is read only so its column list can be inspected; IndexOf returns -1
        ' when SCOZ03 is absent, and only then is the ALTER run.
        Rse = Sel("SELECT * FROM Z03", "", "", False, False, "", "", False)
        If Rse.Tables(0).Columns.IndexOf("SCOZ03") = -1 Then
            Sql(Arregla_Sql("ALTER TABLE Z03 ADD SCOZ03 CHAR(1)"), "", False, True)
        End If

        Sql(Arregla_Sql("ALTER TABLE OPE DROP COLUMN ISNOPE"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE OPE DROP COLUMN ISNDNIOPE"), "", False, True)

        ' With no WHERE clause, every MAE row has NOMVMAE overwritten by its NOMMAE value.
        Sql("UPDATE MAE SET NOMVMAE = NOMMAE", "", False, True)

        MiVersion = Nueva_Version
        Sql("UPDATE VERSION SET VER = '" & Nueva_Version & "'", "", False, True)

        ' This status line differs from the other steps' and tells the user a further preparation
        ' stage follows.
        Abriendo.Text = "Nueva versión " & Nueva_Version & " actualizada. PREPARANDO PLAN CONTABLE...Espere..."
        Application.DoEvents()

    End Sub

End Class
