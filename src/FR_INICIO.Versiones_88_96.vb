' Upgrades the database schema one version step per method, each run in turn during startup. Every
' step derives its target version from the shared MiVersion, marks the VERSION row as in progress,
' runs its DDL and data fixes through Sql, then stores the new version in MiVersion and in
' VERSION. Since each step increments whatever MiVersion holds, the steps must run in ascending
' order, one per stored version. Some statements branch on SqlServer for dialect differences, and
' many go through Arregla_Sql before running. The Abriendo label and the wait cursor show
' progress.
Imports System.Net.Mail
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared

Imports System.Net.Http
Imports System.Net.Http.Headers
Imports Newtonsoft.Json


Imports WinSCP
Imports Gma.QrCodeNet.Encoding.Windows.Render
Imports Gma.QrCodeNet.Encoding
Imports Microsoft.Graph
Imports MailKit
Imports MimeKit
Imports [Select].Pdf
Imports System.Data.SqlTypes
Imports System.Data.SqlClient
Partial Public Class FR_INICIO
    Inherits System.Windows.Forms.Form


    '------------------------------------------------------------------------------------------------------------------------------------------------
    '                                   ACTUALIZACION BASE DE DATOS
    '

    Sub Version_95_96()
        Dim nuevaversion As String
        Dim pos As Integer
        ' Keeps the first two characters and increments the three characters after them. For
        ' example "01095" gives Mid = "095", Val = 95, pos = 96, and the result is "01" & "096" =
        ' "01096". Characters after the fifth are dropped, and a part of 999 would give four
        ' digits.
        pos = Val(Mid(MiVersion, 3, 3)) + 1
        nuevaversion = Mid(MiVersion, 1, 2) & Format(pos, "000")


        ' Writes the current version with an X prefix before any change. If the step stops before
        ' its final update, VERSION keeps the X-prefixed value rather than a valid version.
        Sql("UPDATE VERSION SET VER = '" & "X" & MiVersion & "'", "", False, True)

        Depura("Actualizando versión " & MiVersion & " a " & nuevaversion & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & nuevaversion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        ' Lets the form repaint so the label and the wait cursor appear before the long-running
        ' statements.
        Application.DoEvents()

        ' When Iniciando7 is set, errors are ignored for the rest of the method, so a failed
        ' statement does not stop the step and the version is still advanced.
        If Iniciando7 Then
            On Error Resume Next
        End If



        ' The ALTER may fail when DecCas already exists, so errors are ignored just around it. On
        ' Error GoTo 0 also clears any handler set for Iniciando7, so later failures raise.
        On Error Resume Next
        Sql("ALTER TABLE FAUCAS ADD DecCas CHAR(1)", "", False, True)
        On Error GoTo 0


        ' MiVersion is updated before VERSION is written, so the next step derives its target from
        ' this new value.
        MiVersion = nuevaversion


        Sql("UPDATE VERSION SET VER = '" & nuevaversion & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & nuevaversion & " actualizada"
        Application.DoEvents()

    End Sub

    Sub Version_94_95()
        Dim nuevaversion As String
        Dim pos As Integer
        pos = Val(Mid(MiVersion, 3, 3)) + 1
        nuevaversion = Mid(MiVersion, 1, 2) & Format(pos, "000")


        Sql("UPDATE VERSION SET VER = '" & "X" & MiVersion & "'", "", False, True)

        Depura("Actualizando versión " & MiVersion & " a " & nuevaversion & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & nuevaversion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then
            On Error Resume Next
        End If

        ' All of this step's changes apply only outside SQL Server. On SQL Server, only the
        ' version is advanced.
        If Not SqlServer Then

            ' Dropping and re-adding the column as DECIMAL leaves it empty on every row. Unlike
            ' CANDMO below, no existing values are carried over.
            Sql(Arregla_Sql("ALTER TABLE ETX DROP COLUMN CANETX"), "", False, True)
            Sql(Arregla_Sql("ALTER TABLE ETX ADD CANETX DECIMAL"), "", False, True)

            ' DCP is dropped and rebuilt empty with its unique index. TRADCP is added after the
            ' index, so it is not part of the key.
            Sql("DROP TABLE DCP", "", False, True)
            Sql(Arregla_Sql("CREATE TABLE DCP ( ARTDCP CHAR(15),  CLIDCP DECIMAL,  DIEDCP DECIMAL,  NETDCP DECIMAL,  DT1DCP DECIMAL,  DT2DCP DECIMAL,  DT3DCP DECIMAL )  "), "", False, True)
            Sql("CREATE UNIQUE INDEX [I_DCP] ON [DCP]([ARTDCP],[CLIDCP],[DIEDCP])", "", False, True)
            Sql(Arregla_Sql("ALTER TABLE DCP ADD TRADCP DECIMAL"), "", False, True)

            ' DPD is rebuilt the same way. CANDPD and TOTDPD are added after the unique index on
            ' document, type, number and line.
            Sql("DROP TABLE DPD", "", False, True)
            Sql(Arregla_Sql("CREATE TABLE DPD ( DOCDPD CHAR(3),  TIPDPD CHAR(1),  NUMDPD DECIMAL,  LINDPD DECIMAL,  OPEDPD DECIMAL,  ARTDPD CHAR(15),  IMPDPD DECIMAL )  "), "", False, True)
            Sql("CREATE UNIQUE INDEX [I_DPD] ON [DPD]([DOCDPD],[TIPDPD],[NUMDPD],[LINDPD])", "", False, True)
            Sql(Arregla_Sql("ALTER TABLE DPD ADD CANDPD DECIMAL"), "", False, True)
            Sql(Arregla_Sql("ALTER TABLE DPD ADD TOTDPD DECIMAL"), "", False, True)


            ' Each pair below resets a column to DECIMAL by dropping and re-adding it, discarding
            ' the stored values.
            Sql(Arregla_Sql("ALTER TABLE ART DROP COLUMN GARART"), "", False, True)
            Sql(Arregla_Sql("ALTER TABLE ART ADD GARART DECIMAL"), "", False, True)
            Sql(Arregla_Sql("ALTER TABLE CES DROP COLUMN TOICES"), "", False, True)
            Sql(Arregla_Sql("ALTER TABLE CES ADD TOICES DECIMAL"), "", False, True)
            Sql(Arregla_Sql("ALTER TABLE ARA DROP COLUMN PESARA"), "", False, True)
            Sql(Arregla_Sql("ALTER TABLE ARA ADD PESARA DECIMAL"), "", False, True)
            Sql(Arregla_Sql("ALTER TABLE ARA DROP COLUMN PEIARA"), "", False, True)
            Sql(Arregla_Sql("ALTER TABLE ARA ADD PEIARA DECIMAL"), "", False, True)
            Sql(Arregla_Sql("ALTER TABLE ARA DROP COLUMN MAXARA"), "", False, True)
            Sql(Arregla_Sql("ALTER TABLE ARA ADD MAXARA DECIMAL"), "", False, True)
            Sql(Arregla_Sql("ALTER TABLE ARA DROP COLUMN MINARA"), "", False, True)
            Sql(Arregla_Sql("ALTER TABLE ARA ADD MINARA DECIMAL"), "", False, True)
            Sql(Arregla_Sql("ALTER TABLE DAP DROP COLUMN PCODAP"), "", False, True)
            Sql(Arregla_Sql("ALTER TABLE DAP ADD PCODAP DECIMAL"), "", False, True)
            Sql(Arregla_Sql("ALTER TABLE DAP DROP COLUMN ICODAP"), "", False, True)
            Sql(Arregla_Sql("ALTER TABLE DAP ADD ICODAP DECIMAL"), "", False, True)
            Sql(Arregla_Sql("ALTER TABLE DES DROP COLUMN TOTDES"), "", False, True)
            Sql(Arregla_Sql("ALTER TABLE DES ADD TOTDES DECIMAL"), "", False, True)
            Sql(Arregla_Sql("ALTER TABLE DIE DROP COLUMN IMPDIE"), "", False, True)
            Sql(Arregla_Sql("ALTER TABLE DIE ADD IMPDIE DECIMAL"), "", False, True)


            ' Keeps CANDMO's values while changing its type. They are copied to CANDMOX, the
            ' column is recreated as DECIMAL, the values are copied back, and the temporary column
            ' is removed.
            Sql(Arregla_Sql("ALTER TABLE DMO ADD CANDMOX DECIMAL"), "", False, True)
            Sql("UPDATE DMO SET CANDMOX = CANDMO", "", False, True)
            Sql(Arregla_Sql("ALTER TABLE DMO DROP COLUMN CANDMO"), "", False, True)
            Sql(Arregla_Sql("ALTER TABLE DMO ADD CANDMO DECIMAL"), "", False, True)
            Sql("UPDATE DMO SET CANDMO = CANDMOX", "", False, True)
            Sql(Arregla_Sql("ALTER TABLE DMO DROP COLUMN CANDMOX"), "", False, True)


        End If

        MiVersion = nuevaversion

        Sql("UPDATE VERSION SET VER = '" & nuevaversion & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & nuevaversion & " actualizada"
        Application.DoEvents()

    End Sub


    Sub Version_93_94()
        Dim nuevaversion, sql_s As String
        Dim pos As Integer
        Dim ds As DataSet
        pos = Val(Mid(MiVersion, 3, 3)) + 1
        nuevaversion = Mid(MiVersion, 1, 2) & Format(pos, "000")


        Sql("UPDATE VERSION SET VER = '" & "X" & MiVersion & "'", "", False, True)

        Depura("Actualizando versión " & MiVersion & " a " & nuevaversion & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & nuevaversion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then
            On Error Resume Next
        End If


        ' Removes the ACU rows whose DRNACU lies between 56 and 79 inclusive.
        Sql("DELETE FROM ACU WHERE DRNACU >= 56 AND DRNACU <= 79", "", False, True)
        sql_s = "SELECT * FROM ACU WHERE DRNACU = 999"
        ds = Sel(sql_s, "", "", False, False, "", "", False)
        ' Inserts the row with DRNACU 999 only when none exists, so running the step again does
        ' not add a duplicate.
        If ds.Tables(0).Rows.Count = 0 Then
            Sql("INSERT INTO ACU (NUMACU,DESACU,DRNACU) VALUES (0,'SERIE-CAC-T',999)", "", False, True)
        End If

        ' These three updates together turn null, empty and single-space USUPAR values into
        ' 'XTODOS'.
        Sql("UPDATE PAR SET USUPAR = 'XTODOS' WHERE (USUPAR IS NULL) ", "", False, True)
        Sql("UPDATE PAR SET USUPAR = 'XTODOS' WHERE (USUPAR = '') ", "", False, True)
        Sql("UPDATE PAR SET USUPAR = 'XTODOS' WHERE (USUPAR = ' ') ", "", False, True)

        Sql(Arregla_Sql("ALTER TABLE CO1 ADD VTOCO1 DATE"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE PA1 ADD VTOPA1 DATE"), "", False, True)


        MiVersion = nuevaversion

        Sql("UPDATE VERSION SET VER = '" & nuevaversion & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & nuevaversion & " actualizada"
        Application.DoEvents()

    End Sub


    Sub Version_92_93()
        Dim nuevaversion As String
        Dim pos As Integer
        pos = Val(Mid(MiVersion, 3, 3)) + 1
        nuevaversion = Mid(MiVersion, 1, 2) & Format(pos, "000")


        Sql("UPDATE VERSION SET VER = '" & "X" & MiVersion & "'", "", False, True)

        Depura("Actualizando versión " & MiVersion & " a " & nuevaversion & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & nuevaversion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then
            On Error Resume Next
        End If

        ' The DROP INDEX syntax differs between SQL Server and the other engine. Errors are
        ' ignored so a missing I_PAR does not stop the step. On Error GoTo 0 then cancels any
        ' Iniciando7 handler for the remaining statements.
        On Error Resume Next
        If SqlServer Then
            Sql(Arregla_Sql("DROP INDEX PAR.[I_PAR]"), "", False, True)
        Else
            Sql(Arregla_Sql("DROP INDEX I_PAR ON PAR"), "", False, True)
        End If
        On Error GoTo 0

        ' USUPAR is added and filled on every row before the unique index on (USUPAR, CODPAR) is
        ' created, so no row enters the index with an empty user.
        Sql(Arregla_Sql("ALTER TABLE PAR ADD USUPAR CHAR(10)"), "", False, True)
        Sql(Arregla_Sql("UPDATE PAR SET USUPAR = 'XTODOS'"), "", False, True)
        Sql("CREATE UNIQUE INDEX [I_PAR] ON [PAR]([USUPAR],[CODPAR])", "", False, True)


        MiVersion = nuevaversion

        Sql("UPDATE VERSION SET VER = '" & nuevaversion & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & nuevaversion & " actualizada"
        Application.DoEvents()

    End Sub

    Sub Version_91_92()
        Dim nuevaversion As String
        Dim pos As Integer
        pos = Val(Mid(MiVersion, 3, 3)) + 1
        nuevaversion = Mid(MiVersion, 1, 2) & Format(pos, "000")


        Sql("UPDATE VERSION SET VER = '" & "X" & MiVersion & "'", "", False, True)

        Depura("Actualizando versión " & MiVersion & " a " & nuevaversion & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & nuevaversion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then
            On Error Resume Next
        End If

        Sql(Arregla_Sql("ALTER TABLE ETX ADD USUETX CHAR(10)"), "", False, True)

        MiVersion = nuevaversion

        Sql("UPDATE VERSION SET VER = '" & nuevaversion & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & nuevaversion & " actualizada"
        Application.DoEvents()

    End Sub


    Sub Version_90_91()
        Dim nuevaversion As String
        Dim pos As Integer
        pos = Val(Mid(MiVersion, 3, 3)) + 1
        nuevaversion = Mid(MiVersion, 1, 2) & Format(pos, "000")


        Sql("UPDATE VERSION SET VER = '" & "X" & MiVersion & "'", "", False, True)

        Depura("Actualizando versión " & MiVersion & " a " & nuevaversion & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & nuevaversion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then
            On Error Resume Next
        End If

        ' Applies only on SQL Server. Every CARCFGRAM is reset to 'N' first, then only ADMIN rows
        ' whose FICCFGRAM is in the listed codes get 'S'. Reversing the two updates would leave
        ' every row at 'N'.
        If SqlServer Then
            Sql("UPDATE CFGRAM SET CARCFGRAM = 'N'", "", False, True)
            Sql("UPDATE CFGRAM SET CARCFGRAM = 'S' WHERE USUCFGRAM = 'ADMIN' AND (FICCFGRAM = 'AGE' OR FICCFGRAM = 'ALM' OR FICCFGRAM = 'BCO' OR FICCFGRAM = 'CAD' OR FICCFGRAM = 'CLA' OR FICCFGRAM = 'CLR' OR FICCFGRAM = 'CPT' OR FICCFGRAM = 'DEL' OR FICCFGRAM = 'ENV' OR FICCFGRAM = 'FA1' OR FICCFGRAM = 'FA2' OR FICCFGRAM = 'FA3' OR FICCFGRAM = 'FA4' OR FICCFGRAM = 'FA5' OR FICCFGRAM = 'FA6' OR FICCFGRAM = 'FAM' OR FICCFGRAM = 'FPA' OR FICCFGRAM = 'MON' OR FICCFGRAM = 'OPE' OR FICCFGRAM = 'RUT' OR FICCFGRAM = 'SEC' OR FICCFGRAM = 'SUB' OR FICCFGRAM = 'USU' OR FICCFGRAM = 'TAL' OR FICCFGRAM = 'ZON' )", "", False, True)
        End If


        MiVersion = nuevaversion

        Sql("UPDATE VERSION SET VER = '" & nuevaversion & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & nuevaversion & " actualizada"
        Application.DoEvents()

    End Sub


    Sub Version_89_90()
        Dim nuevaversion As String
        Dim pos As Integer
        pos = Val(Mid(MiVersion, 3, 3)) + 1
        nuevaversion = Mid(MiVersion, 1, 2) & Format(pos, "000")


        Sql("UPDATE VERSION SET VER = '" & "X" & MiVersion & "'", "", False, True)

        Depura("Actualizando versión " & MiVersion & " a " & nuevaversion & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & nuevaversion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then
            On Error Resume Next
        End If

        ' Creates TC3 with a unique index over three of its four columns. COMTC3 is not part of
        ' the key.
        Sql(Arregla_Sql("CREATE TABLE TC3 ( DAGTC3 DECIMAL,  HAGTC3 DECIMAL,  DTOTC3 DECIMAL,  COMTC3 DECIMAL )  "), "", False, True)
        Sql("CREATE UNIQUE INDEX [I_TC3] ON [TC3]([DAGTC3],[HAGTC3],[DTOTC3])", "", False, True)


        MiVersion = nuevaversion

        Sql("UPDATE VERSION SET VER = '" & nuevaversion & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & nuevaversion & " actualizada"
        Application.DoEvents()

    End Sub

    Sub Version_88_89()
        Dim nuevaversion As String
        Dim pos As Integer
        pos = Val(Mid(MiVersion, 3, 3)) + 1
        nuevaversion = Mid(MiVersion, 1, 2) & Format(pos, "000")


        Sql("UPDATE VERSION SET VER = '" & "X" & MiVersion & "'", "", False, True)

        Depura("Actualizando versión " & MiVersion & " a " & nuevaversion & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & nuevaversion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then
            On Error Resume Next
        End If

        ' I_CFGPRE covers CLACFGPRE, which is dropped below, so the index is removed first using
        ' each engine's syntax. No error handler wraps this unless Iniciando7 is set.
        If SqlServer Then
            Sql(Arregla_Sql("DROP INDEX CFGPRE.[I_CFGPRE]"), "", False, True)
        Else
            Sql(Arregla_Sql("DROP INDEX I_CFGPRE ON CFGPRE"), "", False, True)
        End If

        ' Recreates CLACFGPRE as CHAR(200) without losing data. Values are copied to XCLACFGPRE,
        ' the column is dropped and re-added, and then the values are copied back.
        Sql(Arregla_Sql("ALTER TABLE CFGPRE ADD XCLACFGPRE CHAR(200)"), "", False, True)
        Sql(Arregla_Sql("UPDATE CFGPRE SET XCLACFGPRE = CLACFGPRE"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE CFGPRE DROP COLUMN CLACFGPRE"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE CFGPRE ADD CLACFGPRE CHAR(200)"), "", False, True)
        Sql(Arregla_Sql("UPDATE CFGPRE SET CLACFGPRE = XCLACFGPRE"), "", False, True)
        ' The unique index is rebuilt on the recreated column once its values are restored. Only
        ' then is the temporary copy dropped.
        Sql("CREATE UNIQUE INDEX [I_CFGPRE] ON [CFGPRE]([USUCFGPRE],[CLACFGPRE])", "", False, True)
        Sql(Arregla_Sql("ALTER TABLE CFGPRE DROP COLUMN XCLACFGPRE"), "", False, True)


        MiVersion = nuevaversion

        Sql("UPDATE VERSION SET VER = '" & nuevaversion & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & nuevaversion & " actualizada"
        Application.DoEvents()

    End Sub


End Class
