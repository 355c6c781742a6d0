' Upgrades the database schema one version at a time, from 1033 to 1038, with one Sub per step.
' Each Sub reads the shared MiVersion string and works out the next number from it. It stamps the
' VERSION table with an "X"-prefixed marker, runs its DDL and data statements through Sql, and
' then writes the new version and stores it back in MiVersion. Because each step reads the
' MiVersion left by the one before, the steps have to run in ascending order. Later steps also
' rework objects made by earlier ones: Version_1036_1037 replaces the CATFAM columns and
' Version_1035_1036 alters SII, both created in earlier steps.
Imports Meltavia.Datos
Imports Meltavia.Comun_Publico
Imports CrystalDecisions.CrystalReports.Engine
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports Meltavia.Listados_Generales
Imports CrystalDecisions.Shared
Imports CrystalDecisions.ReportSource
Imports System.Net.Mail
Imports Gma.QrCodeNet.Encoding
Imports Microsoft.PointOfService
Imports MailKit
Imports MimeKit
Imports Microsoft.Graph
Imports System.Management

Partial Public Class FR_INICIO
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' Adds twenty more pairs of T/P columns to CES, numbered 21 to 40, plus two integer columns to
    ''' ETX.
    ''' </summary>
    Sub Version_1037_1038()
        Dim MiNvaVer As String
        Dim MiNvoNum As Integer

        ' Characters 3 to 6 of MiVersion are taken as the number and the first two are kept as a
        ' prefix, so a value such as "XY1037" gives 1037 + 1 = 1038 and MiNvaVer "XY1038".
        MiNvoNum = Val(Mid(MiVersion, 3, 4)) + 1
        MiNvaVer = Mid(MiVersion, 1, 2) & Format(MiNvoNum, "0000")

        ' Marks the stored version with a leading "X" before any change is made; the marker stays
        ' in VERSION until the final update at the end of this Sub succeeds.
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)

        Depura("Actualizando versión " & MiVersion & " a " & MiNvaVer & " " & Datos_Catalogo_Usuario(), False)

        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiNvaVer & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        ' Lets the form repaint so the progress text and wait cursor show before the long run of
        ' statements blocks the UI thread.
        Application.DoEvents()

        ' Errors are skipped only when Iniciando7 is true, so each remaining statement still runs
        ' if one fails, for example on a column that already exists. Otherwise the first error
        ' leaves the Sub with VERSION still holding the "X" marker. The marker update above runs
        ' before this handler is set up.
        If Iniciando7 Then On Error Resume Next

        Dim PasSql As String
        Dim IntFic As Short

        ' Twenty passes give forty columns: T21CES to T40CES as VARCHAR(20) and P21CES to P40CES
        ' as DECIMAL, with Format(21,"00") giving "21".
        For IntFic = 21 To 40
            PasSql = "ALTER TABLE CES ADD T" & Format(IntFic, "00") & "CES VARCHAR(20)"
            Sql(Arregla_Sql(PasSql), "", False, True)

            PasSql = "ALTER TABLE CES ADD P" & Format(IntFic, "00") & "CES DECIMAL"
            Sql(Arregla_Sql(PasSql), "", False, True)
        Next

        PasSql = "ALTER TABLE ETX ADD BULTOETX INTEGER"
        Sql(Arregla_Sql(PasSql), "", False, True)

        PasSql = "ALTER TABLE ETX ADD NBUETX INTEGER"
        Sql(Arregla_Sql(PasSql), "", False, True)

        ' MiVersion is updated before the final write so that the next upgrade step computes its
        ' number from this one's result.
        MiVersion = MiNvaVer

        Sql("UPDATE VERSION SET VER = '" & MiNvaVer & "'", "", False, True)

        Abriendo.Text = "Nueva versión " & MiNvaVer & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Replaces the ten CLInnCATFAM columns that Version_1033_1034 created with CLnnCATFAM columns
    ''' of the same VARCHAR(12) type.
    ''' </summary>
    Sub Version_1036_1037()
        Dim MiNvaVer As String
        Dim MiNvoNum As Integer

        ' Same derivation as in every step: for example, "XY1036" gives "XY1037".
        MiNvoNum = Val(Mid(MiVersion, 3, 4)) + 1
        MiNvaVer = Mid(MiVersion, 1, 2) & Format(MiNvoNum, "0000")

        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)

        Depura("Actualizando versión " & MiVersion & " a " & MiNvaVer & " " & Datos_Catalogo_Usuario(), False)

        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiNvaVer & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        ' With Iniciando7 set, a DROP of a column that is not there does not stop the ADDs that
        ' follow.
        If Iniciando7 Then On Error Resume Next

        Dim PasSql As String
        ' All ten drops come before the adds, and dropping a column discards whatever values it
        ' held, so existing CLInn data is not carried into the new CLnn columns.
        PasSql = "ALTER TABLE CATFAM DROP COLUMN CLI01CATFAM"
        Sql(Arregla_Sql(PasSql), "", False, True)

        PasSql = "ALTER TABLE CATFAM DROP COLUMN CLI02CATFAM"
        Sql(Arregla_Sql(PasSql), "", False, True)

        PasSql = "ALTER TABLE CATFAM DROP COLUMN CLI03CATFAM"
        Sql(Arregla_Sql(PasSql), "", False, True)

        PasSql = "ALTER TABLE CATFAM DROP COLUMN CLI04CATFAM"
        Sql(Arregla_Sql(PasSql), "", False, True)

        PasSql = "ALTER TABLE CATFAM DROP COLUMN CLI05CATFAM"
        Sql(Arregla_Sql(PasSql), "", False, True)

        PasSql = "ALTER TABLE CATFAM DROP COLUMN CLI06CATFAM"
        Sql(Arregla_Sql(PasSql), "", False, True)

        PasSql = "ALTER TABLE CATFAM DROP COLUMN CLI07CATFAM"
        Sql(Arregla_Sql(PasSql), "", False, True)

        PasSql = "ALTER TABLE CATFAM DROP COLUMN CLI08CATFAM"
        Sql(Arregla_Sql(PasSql), "", False, True)

        PasSql = "ALTER TABLE CATFAM DROP COLUMN CLI09CATFAM"
        Sql(Arregla_Sql(PasSql), "", False, True)

        PasSql = "ALTER TABLE CATFAM DROP COLUMN CLI10CATFAM"
        Sql(Arregla_Sql(PasSql), "", False, True)

        ' The new columns start empty; nothing here copies data into them.
        PasSql = "ALTER TABLE CATFAM ADD CL01CATFAM VARCHAR(12)"
        Sql(Arregla_Sql(PasSql), "", False, True)

        PasSql = "ALTER TABLE CATFAM ADD CL02CATFAM VARCHAR(12)"
        Sql(Arregla_Sql(PasSql), "", False, True)

        PasSql = "ALTER TABLE CATFAM ADD CL03CATFAM VARCHAR(12)"
        Sql(Arregla_Sql(PasSql), "", False, True)

        PasSql = "ALTER TABLE CATFAM ADD CL04CATFAM VARCHAR(12)"
        Sql(Arregla_Sql(PasSql), "", False, True)

        PasSql = "ALTER TABLE CATFAM ADD CL05CATFAM VARCHAR(12)"
        Sql(Arregla_Sql(PasSql), "", False, True)

        PasSql = "ALTER TABLE CATFAM ADD CL06CATFAM VARCHAR(12)"
        Sql(Arregla_Sql(PasSql), "", False, True)

        PasSql = "ALTER TABLE CATFAM ADD CL07CATFAM VARCHAR(12)"
        Sql(Arregla_Sql(PasSql), "", False, True)

        PasSql = "ALTER TABLE CATFAM ADD CL08CATFAM VARCHAR(12)"
        Sql(Arregla_Sql(PasSql), "", False, True)

        PasSql = "ALTER TABLE CATFAM ADD CL09CATFAM VARCHAR(12)"
        Sql(Arregla_Sql(PasSql), "", False, True)

        PasSql = "ALTER TABLE CATFAM ADD CL10CATFAM VARCHAR(12)"
        Sql(Arregla_Sql(PasSql), "", False, True)

        ' Setting MiVersion here makes the next chained step start from 1037.
        MiVersion = MiNvaVer

        Sql("UPDATE VERSION SET VER = '" & MiNvaVer & "'", "", False, True)

        Abriendo.Text = "Nueva versión " & MiNvaVer & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Sets the hour, total and the four groups of PIV/BAI/IIV columns in SII to DECIMAL(19,6), the
    ''' type Version_1034_1035 declares for them.
    ''' </summary>
    Sub Version_1035_1036()
        Dim MiNvaVer As String
        Dim MiNvoNum As Integer

        ' For example, "XY1035" gives "XY1036".
        MiNvoNum = Val(Mid(MiVersion, 3, 4)) + 1
        MiNvaVer = Mid(MiVersion, 1, 2) & Format(MiNvoNum, "0000")

        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)

        Depura("Actualizando versión " & MiVersion & " a " & MiNvaVer & " " & Datos_Catalogo_Usuario(), False)

        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiNvaVer & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        ' With Iniciando7 set, one ALTER COLUMN failing does not stop the remaining columns from
        ' being altered.
        If Iniciando7 Then On Error Resume Next

        Dim PasSql As String
        PasSql = "ALTER TABLE SII ALTER COLUMN HORSII DECIMAL(19,6)"
        Sql(Arregla_Sql(PasSql), "", False, True)

        PasSql = "ALTER TABLE SII ALTER COLUMN TOTSII DECIMAL(19,6)"
        Sql(Arregla_Sql(PasSql), "", False, True)

        'Poco probable que diera casos de 19 enteros y 2 decimales para el importe, en este error lo ampliamos al máximo
        PasSql = "ALTER TABLE SII ALTER COLUMN PIV01SII DECIMAL(19,6)"
        Sql(Arregla_Sql(PasSql), "", False, True)

        'Poco probable que diera casos de 19 enteros y 2 decimales para la base, en este error lo ampliamos al máximo
        PasSql = "ALTER TABLE SII ALTER COLUMN BAI01SII DECIMAL(19,6)"
        Sql(Arregla_Sql(PasSql), "", False, True)

        'Poco probable que diera casos de 19 enteros y 2 decimales para la cuota, en este error lo ampliamos al máximo
        PasSql = "ALTER TABLE SII ALTER COLUMN IIV01SII DECIMAL(19,6)"
        Sql(Arregla_Sql(PasSql), "", False, True)

        ' Groups 02 to 04 get the same DECIMAL(19,6) widening as group 01 above.
        PasSql = "ALTER TABLE SII ALTER COLUMN PIV02SII DECIMAL(19,6)"
        Sql(Arregla_Sql(PasSql), "", False, True)

        PasSql = "ALTER TABLE SII ALTER COLUMN BAI02SII DECIMAL(19,6)"
        Sql(Arregla_Sql(PasSql), "", False, True)

        PasSql = "ALTER TABLE SII ALTER COLUMN IIV02SII DECIMAL(19,6)"
        Sql(Arregla_Sql(PasSql), "", False, True)

        PasSql = "ALTER TABLE SII ALTER COLUMN PIV03SII DECIMAL(19,6)"
        Sql(Arregla_Sql(PasSql), "", False, True)

        PasSql = "ALTER TABLE SII ALTER COLUMN BAI03SII DECIMAL(19,6)"
        Sql(Arregla_Sql(PasSql), "", False, True)

        PasSql = "ALTER TABLE SII ALTER COLUMN IIV03SII DECIMAL(19,6)"
        Sql(Arregla_Sql(PasSql), "", False, True)

        PasSql = "ALTER TABLE SII ALTER COLUMN PIV04SII DECIMAL(19,6)"
        Sql(Arregla_Sql(PasSql), "", False, True)

        PasSql = "ALTER TABLE SII ALTER COLUMN BAI04SII DECIMAL(19,6)"
        Sql(Arregla_Sql(PasSql), "", False, True)

        PasSql = "ALTER TABLE SII ALTER COLUMN IIV04SII DECIMAL(19,6)"
        Sql(Arregla_Sql(PasSql), "", False, True)

        ' The stored and in-memory version move to 1036 only after all the ALTER COLUMN statements
        ' have been issued.
        MiVersion = MiNvaVer

        Sql("UPDATE VERSION SET VER = '" & MiNvaVer & "'", "", False, True)

        Abriendo.Text = "Nueva versión " & MiNvaVer & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Creates the SII table with a four-column key, using a clustered primary key on SQL Server
    ''' and a unique index on other engines.
    ''' </summary>
    Sub Version_1034_1035()
        'Añade tablas para facturas recibidas
        Dim MiNvaVer As String
        Dim MiNvoNum As Integer

        ' For example, "XY1034" gives "XY1035".
        MiNvoNum = Val(Mid(MiVersion, 3, 4)) + 1
        MiNvaVer = Mid(MiVersion, 1, 2) & Format(MiNvoNum, "0000")

        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)

        Depura("Actualizando versión " & MiVersion & " a " & MiNvaVer & " " & Datos_Catalogo_Usuario(), False)

        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiNvaVer & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        ' With Iniciando7 set, a failing CREATE TABLE, for example because SII already exists,
        ' does not stop the key step or the version update.
        If Iniciando7 Then On Error Resume Next

        Dim PasSql As String
        ' SII holds a header (register, document, type, number, date, hour, total, name, tax id),
        ' four groups of rate/base/amount decimals numbered 01 to 04, and two one-character state
        ' fields.
        PasSql = "CREATE TABLE SII ( REGSII CHAR(6) NOT NULL ,  DOCSII CHAR(3) NOT NULL , TIPSII CHAR(1) NOT NULL , NUMSII INTEGER NOT NULL , FECSII DATE NOT NULL , HORSII DECIMAL(19,6) NOT NULL ,TOTSII DECIMAL(19,6) , NOMSII VARCHAR(150) , NIFSII VARCHAR(50) , PIV01SII DECIMAL(19,6) , BAI01SII DECIMAL(19,6) , IIV01SII DECIMAL(19,6) , PIV02SII DECIMAL(19,6) , BAI02SII DECIMAL(19,6) , IIV02SII DECIMAL(19,6) , PIV03SII DECIMAL(19,6) , BAI03SII DECIMAL(19,6) , IIV03SII DECIMAL(19,6) , PIV04SII DECIMAL(19,6) , BAI04SII DECIMAL(19,6) , IIV04SII DECIMAL(19,6) , ESTREGSII CHAR(1) , ESTCUASII CHAR(1) )"
        Sql(Arregla_Sql(PasSql), "", False, True)

        ' The key statements use bracketed names and engine-specific syntax, so they go straight
        ' to Sql without passing through Arregla_Sql.
        If SqlServer Then
            PasSql = "ALTER TABLE [SII] WITH NOCHECK ADD CONSTRAINT [I_SII] PRIMARY KEY CLUSTERED ([REGSII],[DOCSII],[TIPSII],[NUMSII]) ON [PRIMARY]"
            Sql(PasSql, "", False, True)
        Else
            PasSql = "CREATE UNIQUE INDEX [I_SII] ON [SII]([REGSII],[DOCSII],[TIPSII],[NUMSII])"
            Sql(PasSql, "", False, True)
        End If

        ' From here on MiVersion reads 1035, so the next step derives 1036.
        MiVersion = MiNvaVer

        Sql("UPDATE VERSION SET VER = '" & MiNvaVer & "'", "", False, True)

        Abriendo.Text = "Nueva versión " & MiNvaVer & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Creates the article-relation tables CATFAM, CATART, CATSUS and CATREL with their keys, adds
    ''' five SECnnDES columns to DES, and seeds twenty user parameters in PAR.
    ''' </summary>
    Sub Version_1033_1034()
        Dim MiNvaVer As String
        Dim MiNvoNum As Integer

        ' For example, "XY1033" gives "XY1034".
        MiNvoNum = Val(Mid(MiVersion, 3, 4)) + 1
        MiNvaVer = Mid(MiVersion, 1, 2) & Format(MiNvoNum, "0000")

        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)

        Depura("Actualizando versión " & MiVersion & " a " & MiNvaVer & " " & Datos_Catalogo_Usuario(), False)

        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiNvaVer & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        ' With Iniciando7 set, every CREATE, ALTER and INSERT below is attempted even if an
        ' earlier one fails.
        If Iniciando7 Then On Error Resume Next

        Dim PasSql As String
        'TABLAS PARA CONFIGURACION DE RELACIONES DE ARTICULOS
        PasSql = "CREATE TABLE CATFAM ( CODCATFAM VARCHAR(10) NOT NULL ,  ACTCATFAM CHAR(1) NOT NULL DEFAULT 'S' , DESCATFAM VARCHAR(65) NOT NULL ,CLI01CATFAM VARCHAR(12) , CLI02CATFAM VARCHAR(12) , CLI03CATFAM VARCHAR(12) , CLI04CATFAM VARCHAR(12) , CLI05CATFAM VARCHAR(12) , CLI06CATFAM VARCHAR(12) , CLI07CATFAM VARCHAR(12) , CLI08CATFAM VARCHAR(12) , CLI09CATFAM VARCHAR(12) , CLI10CATFAM VARCHAR(12) )"
        Sql(Arregla_Sql(PasSql), "", False, True)

        ' Each table gets its key right after it is created: a clustered primary key on SQL
        ' Server, or a unique index with the same columns elsewhere.
        If SqlServer Then
            PasSql = "ALTER TABLE [CATFAM] WITH NOCHECK ADD CONSTRAINT [I_CATFAM] PRIMARY KEY CLUSTERED ([CODCATFAM]) ON [PRIMARY]"
            Sql(PasSql, "", False, True)
        Else
            PasSql = "CREATE UNIQUE INDEX [I_CATFAM] ON [CATFAM]([CODCATFAM])"
            Sql(PasSql, "", False, True)
        End If

        ' CATART is keyed only on the integer CODCATART, so the same article can appear in several
        ' families, or more than once, under different codes.
        PasSql = "CREATE TABLE CATART ( CODCATART INTEGER NOT NULL ,  ARTCATART VARCHAR(15) NOT NULL , FAMCATART VARCHAR(10) NOT NULL ,POSCATART INTEGER NOT NULL) "
        Sql(Arregla_Sql(PasSql), "", False, True)

        If SqlServer Then
            PasSql = "ALTER TABLE [CATART] WITH NOCHECK ADD CONSTRAINT [I_CATART] PRIMARY KEY CLUSTERED ([CODCATART]) ON [PRIMARY]"
            Sql(PasSql, "", False, True)
        Else
            PasSql = "CREATE UNIQUE INDEX [I_CATART] ON [CATART]([CODCATART])"
            Sql(PasSql, "", False, True)
        End If

        ' CATSUS and CATREL are keyed on a pair of article codes, so each ordered pair can be
        ' stored only once.
        PasSql = "CREATE TABLE CATSUS ( ARTCATSUS VARCHAR(15) NOT NULL , SUSCATSUS VARCHAR(15) NOT NULL , OBSCATSUS MEMO ) "
        Sql(Arregla_Sql(PasSql), "", False, True)

        If SqlServer Then
            PasSql = "ALTER TABLE [CATSUS] WITH NOCHECK ADD CONSTRAINT [I_CATSUS] PRIMARY KEY CLUSTERED ([ARTCATSUS],[SUSCATSUS]) ON [PRIMARY]"
            Sql(PasSql, "", False, True)
        Else
            PasSql = "CREATE UNIQUE INDEX [I_CATSUS] ON [CATSUS]([ARTCATSUS],[SUSCATSUS])"
            Sql(PasSql, "", False, True)
        End If

        PasSql = "CREATE TABLE CATREL ( ARTCATREL VARCHAR(15) NOT NULL , RELCATREL VARCHAR(15) NOT NULL , OBSCATREL MEMO ) "
        Sql(Arregla_Sql(PasSql), "", False, True)

        If SqlServer Then
            PasSql = "ALTER TABLE [CATREL] WITH NOCHECK ADD CONSTRAINT [I_CATREL] PRIMARY KEY CLUSTERED ([ARTCATREL],[RELCATREL]) ON [PRIMARY]"
            Sql(PasSql, "", False, True)
        Else
            PasSql = "CREATE UNIQUE INDEX [I_CATREL] ON [CATREL]([ARTCATREL],[RELCATREL])"
            Sql(PasSql, "", False, True)
        End If

        ' Adds SEC01DES to SEC05DES to DES as VARCHAR(10), the same width as CODCATFAM.
        PasSql = "ALTER TABLE DES ADD SEC01DES VARCHAR(10)"
        Sql(Arregla_Sql(PasSql), "", False, True)

        PasSql = "ALTER TABLE DES ADD SEC02DES VARCHAR(10)"
        Sql(Arregla_Sql(PasSql), "", False, True)

        PasSql = "ALTER TABLE DES ADD SEC03DES VARCHAR(10)"
        Sql(Arregla_Sql(PasSql), "", False, True)

        PasSql = "ALTER TABLE DES ADD SEC04DES VARCHAR(10)"
        Sql(Arregla_Sql(PasSql), "", False, True)

        PasSql = "ALTER TABLE DES ADD SEC05DES VARCHAR(10)"
        Sql(Arregla_Sql(PasSql), "", False, True)

        Dim idbus As Short
        ' Inserts PARUSU001 to PARUSU020, with Format(1,"000") giving "001". Each row has an empty
        ' VALPAR, USUPAR 'XTODOS' and CATPAR 'USU', and each INSERT is sent directly without
        ' Arregla_Sql.
        For idbus = 1 To 20
            PasSql = "INSERT INTO PAR (CODPAR,VALPAR,NOMPAR,USUPAR,CATPAR) VALUES ('PARUSU" & Format(idbus, "000") & "', '', 'PARUSU" & Format(idbus, "000") & "', 'XTODOS', 'USU')"
            Sql(PasSql, "", False, True)
        Next

        ' The new version is stored last, so the "X" marker written earlier is only replaced once
        ' every statement above has been issued.
        MiVersion = MiNvaVer

        Sql("UPDATE VERSION SET VER = '" & MiNvaVer & "'", "", False, True)

        Abriendo.Text = "Nueva versión " & MiNvaVer & " actualizada"
        Application.DoEvents()
    End Sub

End Class
