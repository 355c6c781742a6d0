' Schema upgrade steps for the application database, each moving the stored version forward by
' exactly one number. Every method follows the same path: it derives the next version from
' MiVersion, writes the current version prefixed with X to the VERSION table, logs and shows
' progress, runs its DDL statements, and then stores the new version and updates MiVersion so the
' next step starts from it. Each DDL statement is passed through Arregla_Sql before Sql runs it,
' and branches on SqlServer choose engine-specific syntax. The target comes from MiVersion rather
' than from the method name, so the steps only match their names when run in ascending order.
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.ReportSource
Imports CrystalDecisions.Shared
Imports System.Web
Imports Gma.QrCodeNet.Encoding
Imports System.Drawing.Imaging
Imports Microsoft.PointOfService
Imports CrystalDecisions.Windows.Forms
Imports Microsoft.Reporting.WinForms
Imports MailKit
Imports MimeKit
Imports MimeKit.Text
Imports Microsoft.Graph
Imports System.Management

Partial Public Class FR_INICIO

    ''' <summary>
    ''' Adds two decimal columns to CCO, with a zero default only on SQL Server.
    ''' </summary>
    Public Sub Version_580_581()
        Dim MiNewVer As String
        Dim x As Integer
        ' Characters 3 to 5 of MiVersion hold the step number, and the first two characters are
        ' kept as a prefix; for example, 01580 gives x = 581 and MiNewVer = 01581. Format pads to
        ' three digits but does not truncate, so 999 would become the four-digit 1000.
        x = Val(Mid(MiVersion, 3, 3)) + 1
        MiNewVer = Mid(MiVersion, 1, 2) & Format(x, "000")
        ' Until the final update, the stored value is X plus the old version, so a run that stops
        ' partway leaves a marker that differs from any completed version.
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & MiNewVer & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiNewVer & ". Espere..."
        ' Application.DoEvents lets the form repaint the label and cursor before the blocking
        ' statements start.
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        ' When Iniciando7 is set, On Error Resume Next stays active for the rest of the method. A
        ' failing statement, such as adding a column that already exists, is then skipped and the
        ' version is still advanced. Otherwise the first error leaves the method with the X marker
        ' still stored.
        If Iniciando7 Then On Error Resume Next

        Dim Sentencia As String
        If SqlServer Then
            ' NOT NULL DEFAULT 0 fills existing rows with zero. Plain DECIMAL on SQL Server means
            ' precision 18 and scale 0, so no fractional digits are kept.
            Sentencia = "ALTER TABLE CCO ADD PHORCCO DECIMAL NOT NULL DEFAULT 0"
            Sql(Arregla_Sql(Sentencia), "", False, True)
            Sentencia = "ALTER TABLE CCO ADD PMATCCO DECIMAL NOT NULL DEFAULT 0"
            Sql(Arregla_Sql(Sentencia), "", False, True)
        Else
            ' Other engines get the column without a constraint or default, so existing rows start
            ' out null rather than zero.
            Sentencia = "ALTER TABLE CCO ADD PHORCCO DECIMAL"
            Sql(Arregla_Sql(Sentencia), "", False, True)
            Sentencia = "ALTER TABLE CCO ADD PMATCCO DECIMAL"
            Sql(Arregla_Sql(Sentencia), "", False, True)
        End If

        ' MiVersion is only advanced after the DDL has run, and the VERSION row is rewritten
        ' without the X prefix to mark the step complete.
        MiVersion = MiNewVer
        Sql("UPDATE VERSION SET VER = '" & MiVersion & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & MiVersion & " actualizada"
        Application.DoEvents()

    End Sub

    ''' <summary>
    ''' Adds an OBSINM column of type MEMO to INM; this step has no engine branch, so the same
    ''' statement goes through Arregla_Sql on every engine.
    ''' </summary>
    Public Sub Version_579_580()
        Dim MiNewVer As String
        Dim x As Integer
        x = Val(Mid(MiVersion, 3, 3)) + 1
        MiNewVer = Mid(MiVersion, 1, 2) & Format(x, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & MiNewVer & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiNewVer & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next

        Dim Sentencia As String
        Sentencia = "ALTER TABLE INM ADD OBSINM MEMO"
        Sql(Arregla_Sql(Sentencia), "", False, True)

        MiVersion = MiNewVer
        Sql("UPDATE VERSION SET VER = '" & MiVersion & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & MiVersion & " actualizada"
        Application.DoEvents()

    End Sub

    ''' <summary>
    ''' Reverses the previous step: it drops the SUB columns from the eight header tables, rebuilds
    ''' the joined views on SQL Server, and drops FSUB.
    ''' </summary>
    Public Sub Version_578_579()
        Dim MiNewVer As String
        Dim x As Integer
        x = Val(Mid(MiVersion, 3, 3)) + 1
        MiNewVer = Mid(MiVersion, 1, 2) & Format(x, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & MiNewVer & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiNewVer & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next

        Dim Sentencia As String
        Sentencia = "ALTER TABLE Crc DROP COLUMN SUBCRC"
        Sql(Arregla_Sql(Sentencia), "", False, True)
        Sentencia = "ALTER TABLE Cpc DROP COLUMN SUBCPC"
        Sql(Arregla_Sql(Sentencia), "", False, True)
        Sentencia = "ALTER TABLE Cac DROP COLUMN SUBCAC"
        Sql(Arregla_Sql(Sentencia), "", False, True)
        Sentencia = "ALTER TABLE Cfc DROP COLUMN SUBCFC"
        Sql(Arregla_Sql(Sentencia), "", False, True)
        Sentencia = "ALTER TABLE Crp DROP COLUMN SUBCRP"
        Sql(Arregla_Sql(Sentencia), "", False, True)
        Sentencia = "ALTER TABLE Cpp DROP COLUMN SUBCPP"
        Sql(Arregla_Sql(Sentencia), "", False, True)
        Sentencia = "ALTER TABLE Cap DROP COLUMN SUBCAP"
        Sql(Arregla_Sql(Sentencia), "", False, True)
        Sentencia = "ALTER TABLE Cfp DROP COLUMN SUBCFP"
        Sql(Arregla_Sql(Sentencia), "", False, True)
        ' The views are recreated after the columns are dropped. A SQL Server view defined with
        ' SELECT * keeps the column list it had when it was created, so it would no longer resolve
        ' the removed columns.
        If SqlServer Then
            Dim VISTA As String
            VISTA = "VI_CRC_DRC"
            ' Checking sysobjects for type V first lets the drop go ahead whether or not the view
            ' exists, so the step can be rerun.
            Sql("IF EXISTS (SELECT NAME FROM SYSOBJECTS WHERE NAME = '" & VISTA & "' AND TYPE = 'V') DROP VIEW " & VISTA & " ", "", False, True)
            ' Each view joins a header table to its detail table on document, type and number. In
            ' the first four views the header number matches CDC in the detail table; in the last
            ' four it matches CDP.
            Sql("CREATE VIEW " & VISTA & " AS SELECT * FROM CRC INNER JOIN DRC ON CRC.DOCCRC = DRC.DOCDRC AND CRC.TIPCRC = DRC.TIPDRC AND CRC.NUMCRC = DRC.CDCDRC ", "", False, True)
            VISTA = "VI_CPC_DPC"
            Sql("IF EXISTS (SELECT NAME FROM SYSOBJECTS WHERE NAME = '" & VISTA & "' AND TYPE = 'V') DROP VIEW " & VISTA & " ", "", False, True)
            Sql("CREATE VIEW " & VISTA & " AS SELECT * FROM CPC INNER JOIN DPC ON CPC.DOCCPC = DPC.DOCDPC AND CPC.TIPCPC = DPC.TIPDPC AND CPC.NUMCPC = DPC.CDCDPC ", "", False, True)
            VISTA = "VI_CAC_DAC"
            Sql("IF EXISTS (SELECT NAME FROM SYSOBJECTS WHERE NAME = '" & VISTA & "' AND TYPE = 'V') DROP VIEW " & VISTA & " ", "", False, True)
            Sql("CREATE VIEW " & VISTA & " AS SELECT * FROM CAC INNER JOIN DAC ON CAC.DOCCAC = DAC.DOCDAC AND CAC.TIPCAC = DAC.TIPDAC AND CAC.NUMCAC = DAC.CDCDAC ", "", False, True)
            VISTA = "VI_CFC_DFC"
            Sql("IF EXISTS (SELECT NAME FROM SYSOBJECTS WHERE NAME = '" & VISTA & "' AND TYPE = 'V') DROP VIEW " & VISTA & " ", "", False, True)
            Sql("CREATE VIEW " & VISTA & " AS SELECT * FROM CFC INNER JOIN DFC ON CFC.DOCCFC = DFC.DOCDFC AND CFC.TIPCFC = DFC.TIPDFC AND CFC.NUMCFC = DFC.CDCDFC ", "", False, True)
            VISTA = "VI_CRP_DRP"
            Sql("IF EXISTS (SELECT NAME FROM SYSOBJECTS WHERE NAME = '" & VISTA & "' AND TYPE = 'V') DROP VIEW " & VISTA & " ", "", False, True)
            Sql("CREATE VIEW " & VISTA & " AS SELECT * FROM CRP INNER JOIN DRP ON CRP.DOCCRP = DRP.DOCDRP AND CRP.TIPCRP = DRP.TIPDRP AND CRP.NUMCRP = DRP.CDPDRP ", "", False, True)
            VISTA = "VI_CPP_DPP"
            Sql("IF EXISTS (SELECT NAME FROM SYSOBJECTS WHERE NAME = '" & VISTA & "' AND TYPE = 'V') DROP VIEW " & VISTA & " ", "", False, True)
            Sql("CREATE VIEW " & VISTA & " AS SELECT * FROM CPP INNER JOIN DPP ON CPP.DOCCPP = DPP.DOCDPP AND CPP.TIPCPP = DPP.TIPDPP AND CPP.NUMCPP = DPP.CDPDPP ", "", False, True)
            VISTA = "VI_CAP_DAP"
            Sql("IF EXISTS (SELECT NAME FROM SYSOBJECTS WHERE NAME = '" & VISTA & "' AND TYPE = 'V') DROP VIEW " & VISTA & " ", "", False, True)
            Sql("CREATE VIEW " & VISTA & " AS SELECT * FROM CAP INNER JOIN DAP ON CAP.DOCCAP = DAP.DOCDAP AND CAP.TIPCAP = DAP.TIPDAP AND CAP.NUMCAP = DAP.CDPDAP ", "", False, True)
            VISTA = "VI_CFP_DFP"
            Sql("IF EXISTS (SELECT NAME FROM SYSOBJECTS WHERE NAME = '" & VISTA & "' AND TYPE = 'V') DROP VIEW " & VISTA & " ", "", False, True)
            Sql("CREATE VIEW " & VISTA & " AS SELECT * FROM CFP INNER JOIN DFP ON CFP.DOCCFP = DFP.DOCDFP AND CFP.TIPCFP = DFP.TIPDFP AND CFP.NUMCFP = DFP.CDPDFP ", "", False, True)
        End If
        ' FSUB is dropped last, after the columns and views; a failure here is only skipped when
        ' Iniciando7 has enabled Resume Next.
        Sentencia = "DROP TABLE FSUB"
        Sql(Arregla_Sql(Sentencia), "", False, True)

        MiVersion = MiNewVer
        Sql("UPDATE VERSION SET VER = '" & MiVersion & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & MiVersion & " actualizada"
        Application.DoEvents()

    End Sub

    ''' <summary>
    ''' Adds a two-character SUB column to each of the eight header tables, then rebuilds the joined
    ''' views so they include it.
    ''' </summary>
    Public Sub Version_577_578()
        Dim MiNewVer As String
        Dim x As Integer
        x = Val(Mid(MiVersion, 3, 3)) + 1
        MiNewVer = Mid(MiVersion, 1, 2) & Format(x, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & MiNewVer & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiNewVer & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next

        Dim Sentencia As String
        Sentencia = "ALTER TABLE Crc ADD SUBCRC CHAR(2)"
        Sql(Arregla_Sql(Sentencia), "", False, True)
        Sentencia = "ALTER TABLE Cpc ADD SUBCPC CHAR(2)"
        Sql(Arregla_Sql(Sentencia), "", False, True)
        Sentencia = "ALTER TABLE Cac ADD SUBCAC CHAR(2)"
        Sql(Arregla_Sql(Sentencia), "", False, True)
        Sentencia = "ALTER TABLE Cfc ADD SUBCFC CHAR(2)"
        Sql(Arregla_Sql(Sentencia), "", False, True)
        Sentencia = "ALTER TABLE Crp ADD SUBCRP CHAR(2)"
        Sql(Arregla_Sql(Sentencia), "", False, True)
        Sentencia = "ALTER TABLE Cpp ADD SUBCPP CHAR(2)"
        Sql(Arregla_Sql(Sentencia), "", False, True)
        Sentencia = "ALTER TABLE Cap ADD SUBCAP CHAR(2)"
        Sql(Arregla_Sql(Sentencia), "", False, True)
        Sentencia = "ALTER TABLE Cfp ADD SUBCFP CHAR(2)"
        Sql(Arregla_Sql(Sentencia), "", False, True)

        ' The rebuild is needed because SELECT * views on SQL Server keep the column list captured
        ' at creation. Without the drop and create, the new SUB columns would not appear through
        ' the views.
        If SqlServer Then
            Dim VISTA As String
            VISTA = "VI_CRC_DRC"
            Sql("IF EXISTS (SELECT NAME FROM SYSOBJECTS WHERE NAME = '" & VISTA & "' AND TYPE = 'V') DROP VIEW " & VISTA & " ", "", False, True)
            Sql("CREATE VIEW " & VISTA & " AS SELECT * FROM CRC INNER JOIN DRC ON CRC.DOCCRC = DRC.DOCDRC AND CRC.TIPCRC = DRC.TIPDRC AND CRC.NUMCRC = DRC.CDCDRC ", "", False, True)
            VISTA = "VI_CPC_DPC"
            Sql("IF EXISTS (SELECT NAME FROM SYSOBJECTS WHERE NAME = '" & VISTA & "' AND TYPE = 'V') DROP VIEW " & VISTA & " ", "", False, True)
            Sql("CREATE VIEW " & VISTA & " AS SELECT * FROM CPC INNER JOIN DPC ON CPC.DOCCPC = DPC.DOCDPC AND CPC.TIPCPC = DPC.TIPDPC AND CPC.NUMCPC = DPC.CDCDPC ", "", False, True)
            VISTA = "VI_CAC_DAC"
            Sql("IF EXISTS (SELECT NAME FROM SYSOBJECTS WHERE NAME = '" & VISTA & "' AND TYPE = 'V') DROP VIEW " & VISTA & " ", "", False, True)
            Sql("CREATE VIEW " & VISTA & " AS SELECT * FROM CAC INNER JOIN DAC ON CAC.DOCCAC = DAC.DOCDAC AND CAC.TIPCAC = DAC.TIPDAC AND CAC.NUMCAC = DAC.CDCDAC ", "", False, True)
            VISTA = "VI_CFC_DFC"
            Sql("IF EXISTS (SELECT NAME FROM SYSOBJECTS WHERE NAME = '" & VISTA & "' AND TYPE = 'V') DROP VIEW " & VISTA & " ", "", False, True)
            Sql("CREATE VIEW " & VISTA & " AS SELECT * FROM CFC INNER JOIN DFC ON CFC.DOCCFC = DFC.DOCDFC AND CFC.TIPCFC = DFC.TIPDFC AND CFC.NUMCFC = DFC.CDCDFC ", "", False, True)
            VISTA = "VI_CRP_DRP"
            Sql("IF EXISTS (SELECT NAME FROM SYSOBJECTS WHERE NAME = '" & VISTA & "' AND TYPE = 'V') DROP VIEW " & VISTA & " ", "", False, True)
            Sql("CREATE VIEW " & VISTA & " AS SELECT * FROM CRP INNER JOIN DRP ON CRP.DOCCRP = DRP.DOCDRP AND CRP.TIPCRP = DRP.TIPDRP AND CRP.NUMCRP = DRP.CDPDRP ", "", False, True)
            VISTA = "VI_CPP_DPP"
            Sql("IF EXISTS (SELECT NAME FROM SYSOBJECTS WHERE NAME = '" & VISTA & "' AND TYPE = 'V') DROP VIEW " & VISTA & " ", "", False, True)
            Sql("CREATE VIEW " & VISTA & " AS SELECT * FROM CPP INNER JOIN DPP ON CPP.DOCCPP = DPP.DOCDPP AND CPP.TIPCPP = DPP.TIPDPP AND CPP.NUMCPP = DPP.CDPDPP ", "", False, True)
            VISTA = "VI_CAP_DAP"
            Sql("IF EXISTS (SELECT NAME FROM SYSOBJECTS WHERE NAME = '" & VISTA & "' AND TYPE = 'V') DROP VIEW " & VISTA & " ", "", False, True)
            Sql("CREATE VIEW " & VISTA & " AS SELECT * FROM CAP INNER JOIN DAP ON CAP.DOCCAP = DAP.DOCDAP AND CAP.TIPCAP = DAP.TIPDAP AND CAP.NUMCAP = DAP.CDPDAP ", "", False, True)
            VISTA = "VI_CFP_DFP"
            Sql("IF EXISTS (SELECT NAME FROM SYSOBJECTS WHERE NAME = '" & VISTA & "' AND TYPE = 'V') DROP VIEW " & VISTA & " ", "", False, True)
            Sql("CREATE VIEW " & VISTA & " AS SELECT * FROM CFP INNER JOIN DFP ON CFP.DOCCFP = DFP.DOCDFP AND CFP.TIPCFP = DFP.TIPDFP AND CFP.NUMCFP = DFP.CDPDFP ", "", False, True)
        End If

        ' As in the other steps, the in-memory and stored versions move forward together only
        ' after all statements have run.
        MiVersion = MiNewVer
        Sql("UPDATE VERSION SET VER = '" & MiVersion & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & MiVersion & " actualizada"
        Application.DoEvents()

    End Sub

End Class
