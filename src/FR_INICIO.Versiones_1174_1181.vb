' Upgrades the database schema one version step at a time, with one method per step; each method
' adds tables, columns, keys, views or triggers. Every method follows the same sequence. It
' derives the next version from MiVersion and writes an X-prefixed marker into VERSION. It then
' logs the step, shows progress on the Abriendo label and runs its DDL through Sql. Finally it
' stores the new version in both MiVersion and VERSION. The steps must run in ascending order,
' because each one computes its target only from the current MiVersion and does not check which
' step it is.
Imports CrystalDecisions.Shared
Imports Microsoft.VisualBasic
Imports WinSCP
Imports CrystalDecisions.CrystalReports.Engine
Imports Microsoft.PointOfService
Imports System.Security.Cryptography
Imports AxEPELOCXLib
Imports Gma.QrCodeNet.Encoding
Imports System.Net.Mail
Imports System.Security.Cryptography.X509Certificates
Imports System.Management
Imports System.ServiceProcess

Partial Public Class FR_INICIO
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Adds one integer column per size to DDCTC, then rebuilds the views when that table holds
    ''' data.
    ''' </summary>
    Public Sub Version_1180_1181()
        Dim NVER As String
        Dim nv As Integer
        Dim Actos_SQL As String
        Dim Orden_SQL As String
        Dim DS As DataSet
        Dim Error_No_Tratado As Boolean

        ' Characters 3–6 of MiVersion are the step counter; the first two characters are kept
        ' unchanged. For example, a value ending "1180" becomes the same two leading characters
        ' followed by "1181". Val stops at the first non-digit, so a non-numeric counter yields 0
        ' and then "0001". Format "0000" pads to four digits, but 9999 + 1 gives five digits and
        ' lengthens the string.
        nv = Val(Mid(MiVersion, 3, 4)) + 1
        NVER = Mid(MiVersion, 1, 2) & Format(nv, "0000")
        ' The stored version carries an X prefix while this step's statements run. It is replaced
        ' by the clean new value only at the end, so a step that stops midway leaves the
        ' X-prefixed value in VERSION.
        Orden_SQL = "UPDATE VERSION SET VER = 'X" & MiVersion & "'"
        Actos_SQL = ""
        Call Sql(Orden_SQL, Actos_SQL, Error_No_Tratado, True)

        ' Logs the step together with the catalog and user details, before any schema change is
        ' attempted.
        Call Depura("Actualizando versión " & MiVersion & " a " & NVER & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & NVER & ". Espere..."
        ' DoEvents lets the form repaint the label and wait cursor before the statements below,
        ' which run on the UI thread.
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        ' When Iniciando7 is True, any error in the statements below is skipped and execution
        ' moves to the next line. A column or table that already exists then does not stop the
        ' version from advancing. When it is False, an error that reaches this procedure ends it
        ' before the new version is written.
        If Iniciando7 = True Then On Error Resume Next
        ' Column names use a two-digit index, so a Max_Tallas of 3 adds PR01DDCTC, PR02DDCTC and
        ' PR03DDCTC. A value above 99 produces three-digit names, and a value below 1 adds no
        ' columns.
        For i = 1 To Max_Tallas
            Orden_SQL = "ALTER TABLE DDCTC ADD PR" & Format(i, "00") & "DDCTC INTEGER"
            Call Sql(Arregla_Sql(Orden_SQL), "", False, True)
        Next i
        ' The TOP 1 query only tests whether DDCTC has any row; the views are rebuilt only in that
        ' case.
        Orden_SQL = "SELECT TOP 1 * FROM DDCTC"
        DS = Sel(Orden_SQL, "", "", False, False, "", "", False)
        If DS.Tables(0).Rows.Count > 0 Then Call Version8.Views()
        ' MiVersion is updated before VERSION is written, so a following step reads this step's
        ' result as its starting point.
        MiVersion = NVER
        Call Sql("UPDATE VERSION SET VER = '" & NVER & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & NVER & " actualizada"
        Application.DoEvents()
    End Sub


    ''' <summary>
    ''' Creates the ESFTEC, ESFCOM and ESFCER tables, each keyed on the article code, and ESFCOM and
    ''' ESFCER also on a line number.
    ''' </summary>
    Public Sub Version_1179_1180()
        Dim NVER As String
        Dim nv As Integer
        Dim Actos_SQL As String
        Dim Orden_SQL As String
        Dim Error_No_Tratado As Boolean
        nv = Val(Mid(MiVersion, 3, 4)) + 1
        NVER = Mid(MiVersion, 1, 2) & Format(nv, "0000")
        Orden_SQL = "UPDATE VERSION SET VER = 'X" & MiVersion & "'"
        Actos_SQL = ""
        Call Sql(Orden_SQL, Actos_SQL, Error_No_Tratado, True)

        Call Depura("Actualizando versión " & MiVersion & " a " & NVER & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & NVER & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 = True Then On Error Resume Next
        ' Table definitions pass through Arregla_Sql before execution, while the key and index
        ' statements below are sent as written.
        Orden_SQL = "CREATE TABLE ESFTEC ( ARTESFTEC VARCHAR(15) NOT NULL , SUBESFTEC VARCHAR(20) ,  FAMESFTEC INTEGER NOT NULL ,  DIXESFTEC DECIMAL , DIZESFTEC DECIMAL , DIYESFTEC DECIMAL , IM1ESFTEC IMAGE , IM2ESFTEC IMAGE , IM3ESFTEC IMAGE , IM4ESFTEC IMAGE , PESESFTEC DECIMAL , CAPESFTEC DECIMAL , PROESFTEC MEMO , DISESFTEC MEMO , MARESFTEC MEMO  )"
        Call Sql(Arregla_Sql(Orden_SQL), "", False, True)
        ' On SQL Server the key is a clustered primary key added WITH NOCHECK, so existing rows
        ' are not validated against it. On other databases a unique index on the same columns
        ' enforces uniqueness instead.
        If SqlServer = True Then
            Call Sql("ALTER TABLE [ESFTEC] WITH NOCHECK ADD CONSTRAINT [I_ESFTEC] PRIMARY KEY CLUSTERED ([ARTESFTEC]) ON [PRIMARY]", "", False, True)
        Else
            Call Sql("CREATE UNIQUE INDEX [I_ESFTEC] ON [ESFTEC]([ARTESFTEC])", "", False, True)
        End If
        ' ESFCOM is keyed on article plus line, so one article can hold many component lines.
        Orden_SQL = "CREATE TABLE ESFCOM ( ARTESFCOM VARCHAR(15) NOT NULL , LINESFCOM INTEGER NOT NULL ,  TIPESFCOM VARCHAR(20) NOT NULL ,  CANESFCOM DECIMAL NOT NULL ,  MATESFCOM VARCHAR(65) NOT NULL ,  DIZESFCOM DECIMAL , DIXESFCOM DECIMAL , DIYESFCOM DECIMAL  )"
        Call Sql(Arregla_Sql(Orden_SQL), "", False, True)
        If SqlServer = True Then
            Call Sql("ALTER TABLE [ESFCOM] WITH NOCHECK ADD CONSTRAINT [I_ESFCOM] PRIMARY KEY CLUSTERED ([ARTESFCOM],[LINESFCOM]) ON [PRIMARY]", "", False, True)
        Else
            Call Sql("CREATE UNIQUE INDEX [I_ESFCOM] ON [ESFCOM]([ARTESFCOM],[LINESFCOM])", "", False, True)
        End If
        ' ESFCER uses the same article-plus-line key shape as ESFCOM, with one description per
        ' line.
        Orden_SQL = "CREATE TABLE ESFCER ( ARTESFCER VARCHAR(15) NOT NULL , LINESFCER INTEGER NOT NULL ,  DESESFCER VARCHAR(65) NOT NULL  )"
        Call Sql(Arregla_Sql(Orden_SQL), "", False, True)
        If SqlServer = True Then
            Call Sql("ALTER TABLE [ESFCER] WITH NOCHECK ADD CONSTRAINT [I_ESFCER] PRIMARY KEY CLUSTERED ([ARTESFCER],[LINESFCER]) ON [PRIMARY]", "", False, True)
        Else
            Call Sql("CREATE UNIQUE INDEX [I_ESFCER] ON [ESFCER]([ARTESFCER],[LINESFCER])", "", False, True)
        End If
        MiVersion = NVER
        Call Sql("UPDATE VERSION SET VER = '" & NVER & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & NVER & " actualizada"
        Application.DoEvents()

    End Sub


    ''' <summary>
    ''' Adds the same three decimal columns to each of five tables; each new column name ends with
    ''' its table's name.
    ''' </summary>
    Public Sub Version_1178_1179()
        Dim NVER As String
        Dim nv As Integer
        Dim Actos_SQL As String
        Dim Orden_SQL As String
        Dim Error_No_Tratado As Boolean

        nv = Val(Mid(MiVersion, 3, 4)) + 1
        NVER = Mid(MiVersion, 1, 2) & Format(nv, "0000")
        Orden_SQL = "UPDATE VERSION SET VER = 'X" & MiVersion & "'"
        Actos_SQL = ""
        Call Sql(Orden_SQL, Actos_SQL, Error_No_Tratado, True)

        Call Depura("Actualizando versión " & MiVersion & " a " & NVER & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & NVER & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 = True Then On Error Resume Next

        ' The IIV2 column goes to CRP, CPP, CAP, CFP and CAS in turn; the BAI2 and IVA2 groups
        ' below repeat the same five tables.
        Orden_SQL = "ALTER TABLE CRP ADD DUAIIV2CRP DECIMAL"
        Call Sql(Arregla_Sql(Orden_SQL), "", False, True)
        Orden_SQL = "ALTER TABLE CPP ADD DUAIIV2CPP DECIMAL"
        Call Sql(Arregla_Sql(Orden_SQL), "", False, True)
        Orden_SQL = "ALTER TABLE CAP ADD DUAIIV2CAP DECIMAL"
        Call Sql(Arregla_Sql(Orden_SQL), "", False, True)
        Orden_SQL = "ALTER TABLE CFP ADD DUAIIV2CFP DECIMAL"
        Call Sql(Arregla_Sql(Orden_SQL), "", False, True)
        Orden_SQL = "ALTER TABLE CAS ADD DUAIIV2CAS DECIMAL"
        Call Sql(Arregla_Sql(Orden_SQL), "", False, True)

        Orden_SQL = "ALTER TABLE CRP ADD DUABAI2CRP DECIMAL"
        Call Sql(Arregla_Sql(Orden_SQL), "", False, True)
        Orden_SQL = "ALTER TABLE CPP ADD DUABAI2CPP DECIMAL"
        Call Sql(Arregla_Sql(Orden_SQL), "", False, True)
        Orden_SQL = "ALTER TABLE CAP ADD DUABAI2CAP DECIMAL"
        Call Sql(Arregla_Sql(Orden_SQL), "", False, True)
        Orden_SQL = "ALTER TABLE CFP ADD DUABAI2CFP DECIMAL"
        Call Sql(Arregla_Sql(Orden_SQL), "", False, True)
        Orden_SQL = "ALTER TABLE CAS ADD DUABAI2CAS DECIMAL"
        Call Sql(Arregla_Sql(Orden_SQL), "", False, True)

        Orden_SQL = "ALTER TABLE CRP ADD DUAIVA2CRP DECIMAL"
        Call Sql(Arregla_Sql(Orden_SQL), "", False, True)
        Orden_SQL = "ALTER TABLE CPP ADD DUAIVA2CPP DECIMAL"
        Call Sql(Arregla_Sql(Orden_SQL), "", False, True)
        Orden_SQL = "ALTER TABLE CAP ADD DUAIVA2CAP DECIMAL"
        Call Sql(Arregla_Sql(Orden_SQL), "", False, True)
        Orden_SQL = "ALTER TABLE CFP ADD DUAIVA2CFP DECIMAL"
        Call Sql(Arregla_Sql(Orden_SQL), "", False, True)
        Orden_SQL = "ALTER TABLE CAS ADD DUAIVA2CAS DECIMAL"
        Call Sql(Arregla_Sql(Orden_SQL), "", False, True)

        ' Unlike the 1180→1181 step, the views are rebuilt here unconditionally, after all fifteen
        ' columns have been attempted.
        Call Version8.Views()
        MiVersion = NVER
        Call Sql("UPDATE VERSION SET VER = '" & NVER & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & NVER & " actualizada"
        Application.DoEvents()

    End Sub

    ''' <summary>
    ''' Creates the DATO table with a six-column composite key.
    ''' </summary>
    Public Sub Version_1177_1178()
        Dim NVER As String
        Dim nv As Integer
        Dim Actos_SQL As String
        Dim Orden_SQL As String
        Dim Error_No_Tratado As Boolean

        nv = Val(Mid(MiVersion, 3, 4)) + 1
        NVER = Mid(MiVersion, 1, 2) & Format(nv, "0000")
        Orden_SQL = "UPDATE VERSION SET VER = 'X" & MiVersion & "'"
        Actos_SQL = ""
        Call Sql(Orden_SQL, Actos_SQL, Error_No_Tratado, True)

        Call Depura("Actualizando versión " & MiVersion & " a " & NVER & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & NVER & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 = True Then On Error Resume Next

        ' A TXTDATO value is identified by all six key columns together. Two rows may differ only
        ' in CLVDATO, so one line can hold several keyed texts.
        Orden_SQL = "CREATE TABLE DATO ( EORDATO CHAR(1) NOT NULL ,  DOCDATO CHAR(3) NOT NULL , TIPDATO CHAR(1) NOT NULL , NUMDATO INTEGER NOT NULL , LINDATO VARCHAR(7) NOT NULL , CLVDATO VARCHAR(10) NOT NULL , TXTDATO VARCHAR(250) )"
        Call Sql(Arregla_Sql(Orden_SQL), "", False, True)
        If SqlServer = True Then
            Call Sql("ALTER TABLE [DATO] WITH NOCHECK ADD CONSTRAINT [I_DATO] PRIMARY KEY CLUSTERED ([EORDATO],[DOCDATO],[TIPDATO],[NUMDATO],[LINDATO],[CLVDATO]) ON [PRIMARY]", "", False, True)
        Else
            Call Sql("CREATE UNIQUE INDEX [I_DATO] ON [DATO]([EORDATO],[DOCDATO],[TIPDATO],[NUMDATO],[LINDATO],[CLVDATO])", "", False, True)
        End If

        MiVersion = NVER
        Call Sql("UPDATE VERSION SET VER = '" & NVER & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & NVER & " actualizada"
        Application.DoEvents()

    End Sub

    ''' <summary>
    ''' Installs triggers only under specific conditions; otherwise the step just advances the
    ''' version.
    ''' </summary>
    Public Sub Version_1176_1177()
        Dim NVER As String
        Dim nv As Integer
        Dim Actos_SQL As String
        Dim Orden_SQL As String
        Dim Error_No_Tratado As Boolean

        nv = Val(Mid(MiVersion, 3, 4)) + 1
        NVER = Mid(MiVersion, 1, 2) & Format(nv, "0000")
        Orden_SQL = "UPDATE VERSION SET VER = 'X" & MiVersion & "'"
        Actos_SQL = ""
        Call Sql(Orden_SQL, Actos_SQL, Error_No_Tratado, True)

        Call Depura("Actualizando versión " & MiVersion & " a " & NVER & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & NVER & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 = True Then On Error Resume Next


        ' Triggers_VeriFactu runs only on SQL Server and only when Par("VF") returns "P" or "S".
        ' Any other value, or another database engine, leaves the schema unchanged here.
        If SqlServer = True Then
            If Par("VF") = "P" Or Par("VF") = "S" Then
                Call Version8.Triggers_VeriFactu()
            End If
        End If

        MiVersion = NVER
        Call Sql("UPDATE VERSION SET VER = '" & NVER & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & NVER & " actualizada"
        Application.DoEvents()

    End Sub
    ''' <summary>
    ''' Creates five tables, but only on SQL Server and only when the company setting checked below
    ''' holds.
    ''' </summary>
    Public Sub Version_1175_1176()
        Dim NVER As String
        Dim nv As Integer
        Dim Actos_SQL As String
        Dim Orden_SQL As String
        Dim Error_No_Tratado As Boolean

        nv = Val(Mid(MiVersion, 3, 4)) + 1
        NVER = Mid(MiVersion, 1, 2) & Format(nv, "0000")
        Orden_SQL = "UPDATE VERSION SET VER = 'X" & MiVersion & "'"
        Actos_SQL = ""
        Call Sql(Orden_SQL, Actos_SQL, Error_No_Tratado, True)

        Call Depura("Actualizando versión " & MiVersion & " a " & NVER & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & NVER & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 = True Then On Error Resume Next

        ' VB's And does not short-circuit, so Empresa("CARGOCAN") is evaluated even when SqlServer
        ' is False. There is no Else branch, so on other engines no tables are created, yet the
        ' version still advances below.
        If SqlServer = True And Empresa("CARGOCAN") Then
            Orden_SQL = "CREATE TABLE PTO ( CODPTO VARCHAR(3) NOT NULL ,  NOMPTO VARCHAR(35) ,  TXTPTO CHAR(1) )  "
            Call Sql(Arregla_Sql(Orden_SQL), "", False, True)
            ' Each table in this block gets a clustered primary key straight after creation, with
            ' no unique-index alternative.
            Call Sql("ALTER TABLE [PTO] WITH NOCHECK ADD CONSTRAINT [I_PTO] PRIMARY KEY CLUSTERED ([CODPTO]) ON [PRIMARY]", "", False, True)

            Orden_SQL = "CREATE TABLE CCAR ( CODCCAR INTEGER NOT NULL ,  ORDCCAR INTEGER ,  ENVCCAR VARCHAR(2) ,  BUQCCAR VARCHAR(20) ,  BULCCAR INTEGER ,  FA1CCAR VARCHAR(2) ,  FECCCCAR SMALLDATETIME ,  DIACCAR CHAR(1) ,  HORCCAR VARCHAR(6) ,  CLICCAR INTEGER ,  ORICCAR VARCHAR(3) ,  DESCCAR VARCHAR(3) ,  FECECCAR SMALLDATETIME ,  FA3CCAR VARCHAR(2) ,  TAMCCAR INTEGER ,  FA2CCAR VARCHAR(200) ,  OBSCCAR MEMO )  "
            Call Sql(Arregla_Sql(Orden_SQL), "", False, True)
            Call Sql("ALTER TABLE [CCAR] WITH NOCHECK ADD CONSTRAINT [I_CCAR] PRIMARY KEY CLUSTERED ([CODCCAR]) ON [PRIMARY]", "", False, True)

            ' DCAR is keyed on code plus line, so each CCAR code can own several DCAR lines
            ' through CODDCAR.
            Orden_SQL = "CREATE TABLE DCAR ( CODDCAR INTEGER NOT NULL ,  LINDCAR INTEGER NOT NULL ,  FA2DCAR VARCHAR(4) ,  KILDCAR INTEGER )  "
            Call Sql(Arregla_Sql(Orden_SQL), "", False, True)
            Call Sql("ALTER TABLE [DCAR] WITH NOCHECK ADD CONSTRAINT [I_DCAR] PRIMARY KEY CLUSTERED ([CODDCAR],[LINDCAR]) ON [PRIMARY]", "", False, True)

            ' CARTRA uses a ten-character text key, unlike the integer keys of CCAR and DCAR.
            Orden_SQL = "CREATE TABLE CARTRA ( CODCARTRA  varchar(10) NOT NULL,EXPCARTRA  varchar(35),RECCARTRA  varchar(35),MERCARTRA  varchar(35),NBUCARTRA  varchar(35),VOLCARTRA  varchar(35),PESCARTRA  varchar(35),TRACARTRA  varchar(35),FECCARTRA SMALLDATETIME,DESCARTRA  varchar(35),NBLCARTRA  varchar(50),BFOCARTRA INTEGER,NAVCARTRA  varchar(35),FFACARTRA SMALLDATETIME,NFACARTRA INTEGER,OBSCARTRA  varchar(65),PR1CARTRA INTEGER,IM1CARTRA INTEGER,PR2CARTRA INTEGER,IM2CARTRA INTEGER,PR3CARTRA INTEGER,IM3CARTRA INTEGER,PR4CARTRA INTEGER,IM4CARTRA INTEGER,PR5CARTRA INTEGER,IM5CARTRA INTEGER,PR6CARTRA INTEGER,IM6CARTRA INTEGER,CO1CARTRA  varchar(35),CO2CARTRA  varchar(35),CO3CARTRA  varchar(35),CO4CARTRA  varchar(35),CO5CARTRA  varchar(35),CO6CARTRA  varchar(35),NO1CARTRA  varchar(35),NO2CARTRA  varchar(35),NO3CARTRA  varchar(35),NO4CARTRA  varchar(35),NO5CARTRA  varchar(35),NO6CARTRA  varchar(35) )  "
            Call Sql(Arregla_Sql(Orden_SQL), "", False, True)
            Call Sql("ALTER TABLE [CARTRA] WITH NOCHECK ADD CONSTRAINT [I_CARTRA] PRIMARY KEY CLUSTERED ([CODCARTRA]) ON [PRIMARY]", "", False, True)

            Orden_SQL = "CREATE TABLE CARAG1 ( CODCARAG1 integer NOT NULL, NOMCARAG1 VARCHAR(15), AP1CARAG1 VARCHAR(15), AP2CARAG1 VARCHAR(15), NIFCARAG1 VARCHAR(10), DIRCARAG1 VARCHAR(30), POBCARAG1 VARCHAR(20), PROCARAG1 VARCHAR(20), CPOCARAG1 VARCHAR(5), TELCARAG1 VARCHAR(15), FAXCARAG1 VARCHAR(15), PLACARAG1 VARCHAR(20), COTCARAG1 VARCHAR(20), SEGCARAG1 VARCHAR(20), AGECARAG1 VARCHAR(40), OBSCARAG1 VARCHAR(50), PERCARAG1 VARCHAR(30), FPCARAG1 VARCHAR(15), CONCARAG1 VARCHAR(15), BANCARAG1 VARCHAR(30), DIBCARAG1 VARCHAR(30), PBCARAG1 VARCHAR(20), CBCARAG1 VARCHAR(20), PR1CARAG1 DECIMAL(16,9), PR2CARAG1 DECIMAL(16,9), PR3CARAG1 DECIMAL(16,9), PR4CARAG1 DECIMAL(16,9), TEGCARAG1 VARCHAR(15), FAGCARAG1 VARCHAR(15), DIGCARAG1 VARCHAR(40), PRGCARAG1 VARCHAR(20), POGCARAG1 VARCHAR(20), CPGCARAG1 VARCHAR(5),  )  "
            Call Sql(Arregla_Sql(Orden_SQL), "", False, True)
            Call Sql("ALTER TABLE [CARAG1] WITH NOCHECK ADD CONSTRAINT [I_CARAG1] PRIMARY KEY CLUSTERED ([CODCARAG1]) ON [PRIMARY]", "", False, True)

        End If
        ' The version advances whether or not the SQL Server block ran.
        MiVersion = NVER
        Call Sql("UPDATE VERSION SET VER = '" & NVER & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & NVER & " actualizada"
        Application.DoEvents()

    End Sub


    ''' <summary>
    ''' Creates the HDHO table, keyed on number plus line.
    ''' </summary>
    Public Sub Version_1174_1175()
        Dim NVER As String
        Dim nv As Integer
        Dim Actos_SQL As String
        Dim Orden_SQL As String
        Dim Error_No_Tratado As Boolean

        nv = Val(Mid(MiVersion, 3, 4)) + 1
        NVER = Mid(MiVersion, 1, 2) & Format(nv, "0000")
        Orden_SQL = "UPDATE VERSION SET VER = 'X" & MiVersion & "'"
        Actos_SQL = ""
        Call Sql(Orden_SQL, Actos_SQL, Error_No_Tratado, True)

        Call Depura("Actualizando versión " & MiVersion & " a " & NVER & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & NVER & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 = True Then On Error Resume Next


        ' FECHDHO, USUHDHO and CLVHDHO are NOT NULL, so every row must carry a date, a user and a
        ' two-character key. HORHDHO and OBSHDHO may be empty.
        Orden_SQL = "CREATE TABLE HDHO ( NUMHDHO INTEGER NOT NULL ,  LINHDHO INTEGER NOT NULL ,  FECHDHO DATETIME NOT NULL ,  HORHDHO DECIMAL,  USUHDHO CHAR(10) NOT NULL,  CLVHDHO CHAR(2) NOT NULL,  OBSHDHO MEMO )  "
        Call Sql(Arregla_Sql(Orden_SQL), "", False, True)
        ' The same engine split as in the other table-creating steps applies: a clustered primary
        ' key on SQL Server, otherwise a unique index.
        If SqlServer = True Then
            Call Sql("ALTER TABLE [HDHO] WITH NOCHECK ADD CONSTRAINT [I_HDHO] PRIMARY KEY CLUSTERED ([NUMHDHO],[LINHDHO]) ON [PRIMARY]", "", False, True)
        Else
            Call Sql("CREATE UNIQUE INDEX [I_HDHO] ON [HDHO]([NUMHDHO],[LINHDHO])", "", False, True)
        End If

        ' From here the next step in the sequence reads this step's result as its starting
        ' version.
        MiVersion = NVER
        Call Sql("UPDATE VERSION SET VER = '" & NVER & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & NVER & " actualizada"
        Application.DoEvents()

    End Sub

End Class
