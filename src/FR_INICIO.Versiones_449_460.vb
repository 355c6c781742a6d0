' Upgrades the database schema one version step at a time, from version 449 to 460, with one
' method per step. Every method runs the same sequence: it works out the next version from the
' shared MiVersion. It then writes an X-prefixed copy of the current version into VERSION and logs
' the step through Depura. It shows progress in the Abriendo label, runs that step's statements
' through Sql (most of them passed through Arregla_Sql first), and finally stores the new version
' both in MiVersion and in VERSION. Each step derives its target from MiVersion and not from its
' own name, so a caller must run the steps in ascending order. Several steps branch on SqlServer
' and emit different DDL for each engine.
Imports CrystalDecisions.Shared
Imports CrystalDecisions.CrystalReports.Engine
Imports System.Data.OleDb
Imports System.Net.Mail

Partial Public Class FR_INICIO
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Fills in missing FECDF1 and FECDF2 dates, then makes both columns DATE NOT NULL. The
    ''' backfill has to come first, because the ALTER cannot succeed while null values remain.
    ''' </summary>
    Public Sub Version_459_460()
        Dim MiNewVersion As String

        ' Characters 3 to 5 of MiVersion hold the step number, and the first two characters are
        ' kept unchanged. For example, "01459" gives Val("459") + 1 = 460, which formats to
        ' "01460". A value of 999 would format to "1000", so the result would become one character
        ' longer.
        Dim Nuevo As Integer = CInt(Val(Mid(MiVersion, 3, 3)) + 1)
        MiNewVersion = Mid(MiVersion, 1, 2) + Format(Nuevo, "000")
        ' Until the final UPDATE runs, VERSION holds the old value prefixed with X. If an
        ' exception leaves the method early, the row keeps that X-prefixed value.
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & MiNewVersion & " " & Datos_Catalogo_Usuario(), False)
        ' Glo_Catalogo is shown in parentheses so the user can see which catalogue is being
        ' upgraded.
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiNewVersion & ". Espere..."

        ' DoEvents lets the form repaint, so the new label text and wait cursor appear before the
        ' long-running statements start.
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        Dim Texto As String
        ' This applies only while Iniciando7 is set: a failing statement after this point is
        ' skipped and execution continues with the next one. Otherwise the error leaves the method
        ' before the version is written back.
        If Iniciando7 Then On Error Resume Next

        ' This call opens a bracket around the date backfill; the matching call with the same key
        ' and False closes it once the updates are done.
        Deshabilita_Tri_Res("#001#", True)
        ' Copies the date from the CFA row with the same document, type and number. DF1 rows with
        ' no matching CFA row stay null here.
        Sql("UPDATE DF1, CFA SET FECDF1 = FECCFA WHERE (FECDF1 IS NULL) AND DOCDF1 = DOCCFA AND TIPDF1 = TIPCFA AND CFADF1 = NUMCFA", "", False, True)
        Sql("UPDATE DF2, CFA SET FECDF2 = FECCFA WHERE (FECDF2 IS NULL) AND DOCDF2 = DOCCFA AND TIPDF2 = TIPCFA AND CFADF2 = NUMCFA", "", False, True)
        ' On SQL Server, any dates still null after the join are set to the current date, so the
        ' NOT NULL change below finds no nulls.
        If SqlServer Then
            Sql("UPDATE DF1 SET FECDF1 = GETDATE() WHERE FECDF1 IS NULL", "", False, True)
            Sql("UPDATE DF2 SET FECDF2 = GETDATE() WHERE FECDF2 IS NULL", "", False, True)
        End If
        Deshabilita_Tri_Res("#001#", False)

        ' Converts each date column to DATE NOT NULL; DF1 and DF2 are handled in the same way.
        Texto = "ALTER TABLE DF1 ALTER COLUMN FECDF1 DATE NOT NULL"
        Sql(Arregla_Sql(Texto), "", False, True)
        Texto = "ALTER TABLE DF2 ALTER COLUMN FECDF2 DATE NOT NULL"
        Sql(Arregla_Sql(Texto), "", False, True)

        ' MiVersion is updated before VERSION is written, so the next step in the chain increments
        ' from the new value.
        MiVersion = MiNewVersion
        Sql("UPDATE VERSION SET VER = '" & MiNewVersion & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & MiNewVersion & " actualizada"
        ' Gives the form one more chance to paint the completion message.
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Adds the ESTDCO and AOPDCO columns to DCO and the AOPCCO column to CCO.
    ''' </summary>
    Public Sub Version_458_459()
        Dim MiNewVersion As String

        Dim Nuevo As Integer = CInt(Val(Mid(MiVersion, 3, 3)) + 1)
        MiNewVersion = Mid(MiVersion, 1, 2) + Format(Nuevo, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & MiNewVersion & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiNewVersion & ". Espere..."

        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        Dim Texto As String
        If Iniciando7 Then On Error Resume Next

        ' On SQL Server the column is added as NOT NULL with default 'P', so existing rows receive
        ' 'P'. On the other engine it is added nullable with no default, so existing rows get
        ' null.
        If SqlServer Then
            Texto = "ALTER TABLE DCO ADD ESTDCO CHAR(1) NOT NULL DEFAULT 'P'"
            Sql(Arregla_Sql(Texto), "", False, True)
        Else
            Texto = "ALTER TABLE DCO ADD ESTDCO CHAR(1)"
            Sql(Arregla_Sql(Texto), "", False, True)
        End If
        ' AOPDCO and AOPCCO are added as nullable single characters on both engines.
        Texto = "ALTER TABLE DCO ADD AOPDCO CHAR(1)"
        Sql(Arregla_Sql(Texto), "", False, True)
        Texto = "ALTER TABLE CCO ADD AOPCCO CHAR(1)"
        Sql(Arregla_Sql(Texto), "", False, True)

        MiVersion = MiNewVersion
        Sql("UPDATE VERSION SET VER = '" & MiNewVersion & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & MiNewVersion & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Adds three grouping columns to DRC, one after another. Each runs as a separate statement, so
    ''' a failure on one does not roll back the others.
    ''' </summary>
    Public Sub Version_457_458()
        Dim MiNewVersion As String

        Dim Nuevo As Integer = CInt(Val(Mid(MiVersion, 3, 3)) + 1)
        MiNewVersion = Mid(MiVersion, 1, 2) + Format(Nuevo, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & MiNewVersion & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiNewVersion & ". Espere..."

        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        Dim Texto As String
        If Iniciando7 Then On Error Resume Next

        Texto = "ALTER TABLE DRC ADD GRUNDRC CHAR(3)"
        Sql(Arregla_Sql(Texto), "", False, True)
        Texto = "ALTER TABLE DRC ADD GRUCDRC CHAR(1)"
        Sql(Arregla_Sql(Texto), "", False, True)
        Texto = "ALTER TABLE DRC ADD GRUIDRC CHAR(1)"
        Sql(Arregla_Sql(Texto), "", False, True)

        MiVersion = MiNewVersion
        Sql("UPDATE VERSION SET VER = '" & MiNewVersion & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & MiNewVersion & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Adds a single integer column, PROVEI, to VEI.
    ''' </summary>
    Public Sub Version_456_457()
        Dim MiNewVersion As String

        Dim Nuevo As Integer = CInt(Val(Mid(MiVersion, 3, 3)) + 1)
        MiNewVersion = Mid(MiVersion, 1, 2) + Format(Nuevo, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & MiNewVersion & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiNewVersion & ". Espere..."

        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        Dim Texto As String
        If Iniciando7 Then On Error Resume Next

        Texto = "ALTER TABLE VEI ADD PROVEI INT"
        Sql(Arregla_Sql(Texto), "", False, True)

        MiVersion = MiNewVersion
        Sql("UPDATE VERSION SET VER = '" & MiNewVersion & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & MiNewVersion & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Adds ARTCESDPAR and CANCESDPAR to DPAR.
    ''' </summary>
    Public Sub Version_455_456()
        Dim MiNewVersion As String

        Dim Nuevo As Integer = CInt(Val(Mid(MiVersion, 3, 3)) + 1)
        MiNewVersion = Mid(MiVersion, 1, 2) + Format(Nuevo, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & MiNewVersion & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiNewVersion & ". Espere..."

        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        Dim Texto As String
        If Iniciando7 Then On Error Resume Next

        Texto = "ALTER TABLE DPAR ADD ARTCESDPAR VARCHAR(15)"
        Sql(Arregla_Sql(Texto), "", False, True)
        Texto = "ALTER TABLE DPAR ADD CANCESDPAR DECIMAL"
        Sql(Arregla_Sql(Texto), "", False, True)

        MiVersion = MiNewVersion
        Sql("UPDATE VERSION SET VER = '" & MiNewVersion & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & MiNewVersion & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Only on SQL Server, rebuilds five join views as SELECT * over their base table pairs; on
    ''' other engines this step only changes the version.
    ''' </summary>
    Public Sub Version_454_455()
        Dim MiNewVersion As String

        Dim Nuevo As Integer = CInt(Val(Mid(MiVersion, 3, 3)) + 1)
        MiNewVersion = Mid(MiVersion, 1, 2) + Format(Nuevo, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & MiNewVersion & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiNewVersion & ". Espere..."

        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next


        ' Each view is dropped only if SYSOBJECTS lists it with type V, and then created again.
        ' Because of this, the step can run whether or not the view already exists.
        If SqlServer Then
            'Ya estaba pero en una la rompíamos si hacía falta
            Dim Vista As String = "VI_CPAR_DPAR"
            Sql("IF EXISTS (SELECT NAME FROM SYSOBJECTS WHERE NAME = '" & Vista & "' AND TYPE = 'V') DROP VIEW " & Vista & " ", "", False, True)
            Sql("CREATE VIEW " & Vista & " AS SELECT * FROM CPAR INNER JOIN DPAR ON CPAR.NUMCPAR = DPAR.NUMDPAR ", "", False, True)

            Vista = "VI_CHO_DHO"
            Sql("IF EXISTS (SELECT NAME FROM SYSOBJECTS WHERE NAME = '" & Vista & "' AND TYPE = 'V') DROP VIEW " & Vista & " ", "", False, True)
            Sql("CREATE VIEW " & Vista & " AS SELECT * FROM CHO INNER JOIN DHO ON CHO.NUMCHO = DHO.CHODHO ", "", False, True)

            Vista = "VI_CES_DES"
            Sql("IF EXISTS (SELECT NAME FROM SYSOBJECTS WHERE NAME = '" & Vista & "' AND TYPE = 'V') DROP VIEW " & Vista & " ", "", False, True)
            Sql("CREATE VIEW " & Vista & " AS SELECT * FROM CES INNER JOIN DES ON CES.ARTCES = DES.ARTDES ", "", False, True)

            'COB, QUE NO ESTABA BIEN CREADA Y TIENES QUE ROMPERLA
            Vista = "VI_CAR_COB"
            Sql("IF EXISTS (SELECT NAME FROM SYSOBJECTS WHERE NAME = '" & Vista & "' AND TYPE = 'V') DROP VIEW " & Vista & " ", "", False, True)
            ' Joins CAR to COB on four columns: document, type and the two number columns. Each
            ' CAR row therefore matches only the COB rows that agree on all four.
            Sql("CREATE VIEW " & Vista & " AS SELECT * FROM CAR INNER JOIN COB ON CAR.DOCCAR = COB.DOCCOB AND CAR.TIPCAR = COB.TIPCOB AND CAR.CDCCAR = COB.CDCCOB AND CAR.NRCCAR = COB.NRCCOB ", "", False, True)

            'PAG, QUE NO ESTABA BIEN CREADA Y TIENES QUE ROMPERLA
            Vista = "VI_CPR_PAG"
            Sql("IF EXISTS (SELECT NAME FROM SYSOBJECTS WHERE NAME = '" & Vista & "' AND TYPE = 'V') DROP VIEW " & Vista & " ", "", False, True)
            ' Built the same way as the COB view, but joining CPR to PAG on their four matching
            ' columns.
            Sql("CREATE VIEW " & Vista & " AS SELECT * FROM CPR INNER JOIN PAG ON CPR.DOCCPR = PAG.DOCPAG AND CPR.TIPCPR = PAG.TIPPAG AND CPR.CDPCPR = PAG.CDPPAG AND CPR.NRCCPR = PAG.NRCPAG ", "", False, True)

        End If

        MiVersion = MiNewVersion
        Sql("UPDATE VERSION SET VER = '" & MiNewVersion & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & MiNewVersion & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Changes the VEI columns only when Empresa returns True for the given code. For every other
    ''' installation, this step only changes the version.
    ''' </summary>
    Public Sub Version_453_454()
        Dim MiNewVersion As String

        Dim Nuevo As Integer = CInt(Val(Mid(MiVersion, 3, 3)) + 1)
        MiNewVersion = Mid(MiVersion, 1, 2) + Format(Nuevo, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & MiNewVersion & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiNewVersion & ". Espere..."

        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        Dim Texto As String
        If Iniciando7 Then On Error Resume Next

        If Empresa("VELLEZA") Then
            ' Seven CHAR(2) columns are added one at a time.
            Texto = "ALTER TABLE VEI ADD A_RULVEI CHAR(2)"
            Sql(Arregla_Sql(Texto), "", False, True)
            Texto = "ALTER TABLE VEI ADD A_RUMVEI CHAR(2)"
            Sql(Arregla_Sql(Texto), "", False, True)
            Texto = "ALTER TABLE VEI ADD A_RUXVEI CHAR(2)"
            Sql(Arregla_Sql(Texto), "", False, True)
            Texto = "ALTER TABLE VEI ADD A_RUJVEI CHAR(2)"
            Sql(Arregla_Sql(Texto), "", False, True)
            Texto = "ALTER TABLE VEI ADD A_RUVVEI CHAR(2)"
            Sql(Arregla_Sql(Texto), "", False, True)
            Texto = "ALTER TABLE VEI ADD A_RUSVEI CHAR(2)"
            Sql(Arregla_Sql(Texto), "", False, True)
            Texto = "ALTER TABLE VEI ADD A_RUDVEI CHAR(2)"
            Sql(Arregla_Sql(Texto), "", False, True)
            ' After the new columns are added, the old A_RUTVEI column is dropped.
            Texto = "ALTER TABLE VEI DROP COLUMN A_RUTVEI"
            Sql(Arregla_Sql(Texto), "", False, True)
        End If

        MiVersion = MiNewVersion
        Sql("UPDATE VERSION SET VER = '" & MiNewVersion & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & MiNewVersion & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Adds the ACTPTOS column to PTOS, the table created in step 450 to 451.
    ''' </summary>
    Public Sub Version_452_453()
        Dim MiNewVersion As String

        Dim Nuevo As Integer = CInt(Val(Mid(MiVersion, 3, 3)) + 1)
        MiNewVersion = Mid(MiVersion, 1, 2) + Format(Nuevo, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & MiNewVersion & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiNewVersion & ". Espere..."

        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        Dim Texto As String
        If Iniciando7 Then On Error Resume Next
        If SqlServer Then
            ' On SQL Server the NOT NULL DEFAULT 'S' clause gives existing PTOS rows the value
            ' 'S'; on the other engine the column is nullable and existing rows stay null.
            Texto = "ALTER TABLE PTOS ADD ACTPTOS CHAR(1) NOT NULL DEFAULT 'S'"
            Sql(Arregla_Sql(Texto), "", False, True)
        Else
            Texto = "ALTER TABLE PTOS ADD ACTPTOS CHAR(1)"
            Sql(Arregla_Sql(Texto), "", False, True)
        End If

        MiVersion = MiNewVersion
        Sql("UPDATE VERSION SET VER = '" & MiNewVersion & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & MiNewVersion & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Adds PRGACOM, a VARCHAR(20) column, to ACOM.
    ''' </summary>
    Public Sub Version_451_452()
        Dim MiNewVersion As String

        Dim Nuevo As Integer = CInt(Val(Mid(MiVersion, 3, 3)) + 1)
        MiNewVersion = Mid(MiVersion, 1, 2) + Format(Nuevo, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & MiNewVersion & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiNewVersion & ". Espere..."

        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        Dim Texto As String
        If Iniciando7 Then On Error Resume Next

        Texto = "ALTER TABLE ACOM ADD PRGACOM VARCHAR(20)"
        Sql(Arregla_Sql(Texto), "", False, True)

        MiVersion = MiNewVersion
        Sql("UPDATE VERSION SET VER = '" & MiNewVersion & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & MiNewVersion & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Creates the PTOS table and its uniqueness rule over NPCPTOS and CLVPTOS.
    ''' </summary>
    Public Sub Version_450_451()
        Dim MiNewVersion As String

        Dim Nuevo As Integer = CInt(Val(Mid(MiVersion, 3, 3)) + 1)
        MiNewVersion = Mid(MiVersion, 1, 2) + Format(Nuevo, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & MiNewVersion & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiNewVersion & ". Espere..."

        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        Dim Texto As String
        If Iniciando7 Then On Error Resume Next

        Texto = "CREATE TABLE PTOS ( NPCPTOS VARCHAR(20) NOT NULL ,  CLVPTOS VARCHAR(10) NOT NULL ,  FEIPTOS DATE NOT NULL ,  FEUPTOS DATE NOT NULL ,  HOUPTOS DECIMAL,  USUPTOS CHAR(10) ,  NUMPTOS INTEGER )  " 'LA I DEBE IR EL ÚLTIMA PARA QUE SI IMPORTAMOS DE NUESTRO EXCEL NO PETE
        Sql(Arregla_Sql(Texto), "", False, True)

        ' SQL Server gets a clustered primary key named I_PTOS, added WITH NOCHECK. The other
        ' engine gets a unique index with the same name. Both reject a repeated NPCPTOS and
        ' CLVPTOS pair, and neither statement goes through Arregla_Sql.
        If SqlServer Then
            Sql("ALTER TABLE [PTOS] WITH NOCHECK ADD CONSTRAINT [I_PTOS] PRIMARY KEY CLUSTERED ([NPCPTOS],[CLVPTOS]) ON [PRIMARY]", "", False, True)
        Else
            Sql("CREATE UNIQUE INDEX [I_PTOS] ON [PTOS]([NPCPTOS],[CLVPTOS])", "", False, True)
        End If
        MiVersion = MiNewVersion
        Sql("UPDATE VERSION SET VER = '" & MiNewVersion & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & MiNewVersion & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' On SQL Server, drops the triggers TR_DAC_PSC and TR_DAP_PSP when SYSOBJECTS lists them with
    ''' type TR. On other engines, this step only changes the version.
    ''' </summary>
    Public Sub Version_449_450()
        Dim MiNewVersion As String

        Dim Nuevo As Integer = CInt(Val(Mid(MiVersion, 3, 3)) + 1)
        MiNewVersion = Mid(MiVersion, 1, 2) + Format(Nuevo, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & MiNewVersion & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiNewVersion & ". Espere..."

        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        Dim Texto As String
        If Iniciando7 Then On Error Resume Next

        ' The existence check means the step still succeeds on a database where either trigger is
        ' already gone.
        If SqlServer Then
            Texto = "IF EXISTS (SELECT NAME FROM SYSOBJECTS WHERE NAME = 'TR_DAC_PSC' AND TYPE = 'TR') DROP TRIGGER TR_DAC_PSC"
            Sql(Arregla_Sql(Texto), "", False, True)
            Texto = "IF EXISTS (SELECT NAME FROM SYSOBJECTS WHERE NAME = 'TR_DAP_PSP' AND TYPE = 'TR') DROP TRIGGER TR_DAP_PSP"
            Sql(Arregla_Sql(Texto), "", False, True)
        End If

        MiVersion = MiNewVersion
        Sql("UPDATE VERSION SET VER = '" & MiNewVersion & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & MiNewVersion & " actualizada"
        Application.DoEvents()
    End Sub

End Class
