' Upgrades the database schema and data one version step at a time, each public method moving the
' stored version number up by one. Every method follows the same order: derive the next number
' from MiVersion, mark the VERSION row with an X prefix, log the step and show it on Abriendo, run
' its statements, then write the new number to both MiVersion and VERSION. Each step reads
' MiVersion as the previous step left it, so calling them in ascending order gives consecutive
' numbers. None checks that MiVersion matches the step its name describes. Statements written only
' for SQL Server run only when SqlServer is set.
Partial Public Class FR_INICIO
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Adds a DECIMAL column to CLI, CRC, CPC, CAC and CFC, then on SQL Server drops and recreates
    ''' eight VI_ join views. SQL Server fixes the column list of a SELECT * view when the view is
    ''' created. Rebuilding VI_CRC_DRC, VI_CPC_DPC, VI_CAC_DAC and VI_CFC_DFC here is what makes the
    ''' new RETEN2 columns visible through them.
    ''' </summary>
    Public Sub Version_497_498()

        '---------- nUEVA VERSIÓN 7.98 POST
        Dim Tabla As String
        Dim Orden As String
        Dim MiNewVer As String

        Dim NumVer As Integer
        ' Mid(MiVersion, 3, 3) takes characters three to five as the step number, and the first
        ' two characters are kept as a prefix. For example, "10497" gives 497, then 498, then
        ' "10498". Val returns 0 for non-numeric text, which gives "001". From 999, Format gives
        ' "1000" and the version string grows by one character.
        NumVer = Val(Mid(MiVersion, 3, 3)) + 1
        MiNewVer = Mid(MiVersion, 1, 2) & Format(NumVer, "000")

        ' Until the final UPDATE runs, VER holds the old number prefixed with X. A run that stops
        ' partway therefore leaves neither the old nor the new version stored.
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & MiNewVer & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiNewVer & ". Espere..."
        ' DoEvents lets the form repaint the label and the wait cursor before the statements below
        ' keep the UI thread busy.
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        ' When Iniciando7 is set, a runtime error in any later statement is skipped and execution
        ' continues with the next line, so the step still reaches the version update. Without the
        ' flag, an error leaves this procedure with VER still X-prefixed.
        If Iniciando7 Then On Error Resume Next

        Orden = "ALTER TABLE CLI ADD RET2CLI DECIMAL"
        ' The ALTER statements go through Arregla_Sql before being run. The T-SQL in the SqlServer
        ' branch below is sent exactly as written.
        Orden = Arregla_Sql(Orden)
        Sql(Orden, "", False, True)
        Orden = "ALTER TABLE CRC ADD RETEN2CRC DECIMAL"
        Orden = Arregla_Sql(Orden)
        Sql(Orden, "", False, True)
        Orden = "ALTER TABLE CPC ADD RETEN2CPC DECIMAL"
        Orden = Arregla_Sql(Orden)
        Sql(Orden, "", False, True)
        Orden = "ALTER TABLE CAC ADD RETEN2CAC DECIMAL"
        Orden = Arregla_Sql(Orden)
        Sql(Orden, "", False, True)
        Orden = "ALTER TABLE CFC ADD RETEN2CFC DECIMAL"
        Orden = Arregla_Sql(Orden)
        Sql(Orden, "", False, True)

        If SqlServer Then
            Tabla = "VI_CRC_DRC"
            ' IF EXISTS looks in sysobjects for a view (type 'V') with this name. The DROP is
            ' skipped when no such view exists, so this block can run again safely.
            Orden = "IF EXISTS (SELECT NAME FROM SYSOBJECTS WHERE NAME = '" & Tabla & "' AND TYPE = 'V') DROP VIEW " & Tabla & " "
            Sql(Orden, "", False, True)
            ' The four views built from the C-prefixed tables join on DOC and TIP and match the
            ' header's NUM column to the detail table's CDC column.
            Orden = "CREATE VIEW " & Tabla & " AS SELECT * FROM CRC INNER JOIN DRC ON CRC.DOCCRC = DRC.DOCDRC AND CRC.TIPCRC = DRC.TIPDRC AND CRC.NUMCRC = DRC.CDCDRC "
            Sql(Orden, "", False, True)
            Tabla = "VI_CPC_DPC"
            Orden = "IF EXISTS (SELECT NAME FROM SYSOBJECTS WHERE NAME = '" & Tabla & "' AND TYPE = 'V') DROP VIEW " & Tabla & " "
            Sql(Orden, "", False, True)
            Orden = "CREATE VIEW " & Tabla & " AS SELECT * FROM CPC INNER JOIN DPC ON CPC.DOCCPC = DPC.DOCDPC AND CPC.TIPCPC = DPC.TIPDPC AND CPC.NUMCPC = DPC.CDCDPC "
            Sql(Orden, "", False, True)
            Tabla = "VI_CAC_DAC"
            Orden = "IF EXISTS (SELECT NAME FROM SYSOBJECTS WHERE NAME = '" & Tabla & "' AND TYPE = 'V') DROP VIEW " & Tabla & " "
            Sql(Orden, "", False, True)
            Orden = "CREATE VIEW " & Tabla & " AS SELECT * FROM CAC INNER JOIN DAC ON CAC.DOCCAC = DAC.DOCDAC AND CAC.TIPCAC = DAC.TIPDAC AND CAC.NUMCAC = DAC.CDCDAC "
            Sql(Orden, "", False, True)
            Tabla = "VI_CFC_DFC"
            Orden = "IF EXISTS (SELECT NAME FROM SYSOBJECTS WHERE NAME = '" & Tabla & "' AND TYPE = 'V') DROP VIEW " & Tabla & " "
            Sql(Orden, "", False, True)
            Orden = "CREATE VIEW " & Tabla & " AS SELECT * FROM CFC INNER JOIN DFC ON CFC.DOCCFC = DFC.DOCDFC AND CFC.TIPCFC = DFC.TIPDFC AND CFC.NUMCFC = DFC.CDCDFC "
            Sql(Orden, "", False, True)
            Tabla = "VI_CRP_DRP"
            Orden = "IF EXISTS (SELECT NAME FROM SYSOBJECTS WHERE NAME = '" & Tabla & "' AND TYPE = 'V') DROP VIEW " & Tabla & " "
            Sql(Orden, "", False, True)
            ' The four P-prefixed views match NUM to the detail table's CDP column instead of CDC.
            Orden = "CREATE VIEW " & Tabla & " AS SELECT * FROM CRP INNER JOIN DRP ON CRP.DOCCRP = DRP.DOCDRP AND CRP.TIPCRP = DRP.TIPDRP AND CRP.NUMCRP = DRP.CDPDRP "
            Sql(Orden, "", False, True)
            Tabla = "VI_CPP_DPP"
            Orden = "IF EXISTS (SELECT NAME FROM SYSOBJECTS WHERE NAME = '" & Tabla & "' AND TYPE = 'V') DROP VIEW " & Tabla & " "
            Sql(Orden, "", False, True)
            Orden = "CREATE VIEW " & Tabla & " AS SELECT * FROM CPP INNER JOIN DPP ON CPP.DOCCPP = DPP.DOCDPP AND CPP.TIPCPP = DPP.TIPDPP AND CPP.NUMCPP = DPP.CDPDPP "
            Sql(Orden, "", False, True)
            Tabla = "VI_CAP_DAP"
            Orden = "IF EXISTS (SELECT NAME FROM SYSOBJECTS WHERE NAME = '" & Tabla & "' AND TYPE = 'V') DROP VIEW " & Tabla & " "
            Sql(Orden, "", False, True)
            Orden = "CREATE VIEW " & Tabla & " AS SELECT * FROM CAP INNER JOIN DAP ON CAP.DOCCAP = DAP.DOCDAP AND CAP.TIPCAP = DAP.TIPDAP AND CAP.NUMCAP = DAP.CDPDAP "
            Sql(Orden, "", False, True)
            Tabla = "VI_CFP_DFP"
            Orden = "IF EXISTS (SELECT NAME FROM SYSOBJECTS WHERE NAME = '" & Tabla & "' AND TYPE = 'V') DROP VIEW " & Tabla & " "
            Sql(Orden, "", False, True)
            Orden = "CREATE VIEW " & Tabla & " AS SELECT * FROM CFP INNER JOIN DFP ON CFP.DOCCFP = DFP.DOCDFP AND CFP.TIPCFP = DFP.TIPDFP AND CFP.NUMCFP = DFP.CDPDFP "
            Sql(Orden, "", False, True)
        End If

        ' MiVersion is updated before VERSION is written. The next step in a chain therefore
        ' derives its number from this one even if the write below fails.
        MiVersion = MiNewVer
        Sql("UPDATE VERSION SET VER = '" & MiNewVer & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & MiNewVer & " actualizada"
        Application.DoEvents()

    End Sub
    ''' <summary>
    ''' Adds the VARCHAR(12) column NUBCOCLI to CLI, with the same version marking and progress
    ''' display as the other steps.
    ''' </summary>
    Public Sub Version_496_497()

        '---------- nUEVA VERSIÓN 7.97 POST
        Dim Orden As String
        Dim MiNewVer As String

        Dim NumVer As Integer
        NumVer = Val(Mid(MiVersion, 3, 3)) + 1
        MiNewVer = Mid(MiVersion, 1, 2) & Format(NumVer, "000")

        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & MiNewVer & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiNewVer & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        ' When Iniciando7 is set, a failure of the single ALTER below does not stop the version
        ' from advancing.
        If Iniciando7 Then On Error Resume Next

        Orden = "ALTER TABLE CLI ADD NUBCOCLI VARCHAR(12)"
        Orden = Arregla_Sql(Orden)
        Sql(Orden, "", False, True)

        MiVersion = MiNewVer
        Sql("UPDATE VERSION SET VER = '" & MiNewVer & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & MiNewVer & " actualizada"
        Application.DoEvents()

    End Sub
    ''' <summary>
    ''' Adds three columns to OPE (CHAR(1), INT and DATE), then creates two PAR parameter rows if
    ''' they are not already present.
    ''' </summary>
    Public Sub Version_495_496()

        '---------- nUEVA VERSIÓN 7.96 POST
        Dim Orden As String
        Dim MiNewVer As String

        Dim NumVer As Integer
        NumVer = Val(Mid(MiVersion, 3, 3)) + 1
        MiNewVer = Mid(MiVersion, 1, 2) & Format(NumVer, "000")

        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & MiNewVer & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiNewVer & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next

        Orden = "ALTER TABLE OPE ADD TROTAOPE CHAR(1)"
        Orden = Arregla_Sql(Orden)
        Sql(Orden, "", False, True)

        Orden = "ALTER TABLE OPE ADD ULTTAOPE INT"
        Orden = Arregla_Sql(Orden)
        Sql(Orden, "", False, True)

        Orden = "ALTER TABLE OPE ADD FECTAOPE DATE"
        Orden = Arregla_Sql(Orden)
        Sql(Orden, "", False, True)

        ' The check looks up the parameter code among Par_Tab's column names and inserts only when
        ' it is absent, so a repeated run adds no second PAR row for ENLAVIDIE. The new row uses
        ' USUPAR 'XTODOS' and a default value of 'S'.
        If Par_Tab.Columns.IndexOf("ENLAVIDIE") = -1 Then Sql("INSERT INTO PAR ( USUPAR,CODPAR, NOMPAR, VALPAR ) VALUES ( 'XTODOS','ENLAVIDIE','Avisa direcciones de envio distintas en enlace de documentos (S/N).','S')", "", False, True)
        ' Guarded the same way as ENLAVIDIE, but with a default value of 'N'.
        If Par_Tab.Columns.IndexOf("FECENLDOP") = -1 Then Sql("INSERT INTO PAR ( USUPAR,CODPAR, NOMPAR, VALPAR ) VALUES ( 'XTODOS','FECENLDOP','Mantener fecha del documento origen en enlace de proveedores (S/N).','N')", "", False, True)

        MiVersion = MiNewVer
        Sql("UPDATE VERSION SET VER = '" & MiNewVer & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & MiNewVer & " actualizada"
        Application.DoEvents()

    End Sub
    ''' <summary>
    ''' Changes the types of OBSCLA in CLA and OBSPRA in PRA to MEMO. No data is touched.
    ''' </summary>
    Public Sub Version_494_495()

        '---------- nUEVA VERSIÓN 7.95 POST
        Dim Orden As String
        Dim MiNewVer As String

        Dim NumVer As Integer
        NumVer = Val(Mid(MiVersion, 3, 3)) + 1
        MiNewVer = Mid(MiVersion, 1, 2) & Format(NumVer, "000")

        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & MiNewVer & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiNewVer & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next

        ' This type is passed through Arregla_Sql like the other schema statements, before Sql
        ' runs it.
        Orden = "ALTER TABLE CLA ALTER COLUMN OBSCLA MEMO"
        Orden = Arregla_Sql(Orden)
        Sql(Orden, "", False, True)

        Orden = "ALTER TABLE PRA ALTER COLUMN OBSPRA MEMO"
        Orden = Arregla_Sql(Orden)
        Sql(Orden, "", False, True)

        MiVersion = MiNewVer
        Sql("UPDATE VERSION SET VER = '" & MiNewVer & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & MiNewVer & " actualizada"
        Application.DoEvents()

    End Sub
    ''' <summary>
    ''' Adds four DECIMAL columns to AGC, sets them to zero, and on SQL Server fills them with a
    ''' share of the matching CFC amounts.
    ''' </summary>
    Public Sub Version_493_494()

        '---------- nUEVA VERSIÓN 7.94 POST
        Dim Orden As String
        Dim MiNewVer As String

        Dim NumVer As Integer
        NumVer = Val(Mid(MiVersion, 3, 3)) + 1
        MiNewVer = Mid(MiVersion, 1, 2) & Format(NumVer, "000")

        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & MiNewVer & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiNewVer & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next

        Orden = "ALTER TABLE AGC ADD BRUAGC DECIMAL"
        Orden = Arregla_Sql(Orden)
        Sql(Orden, "", False, True)

        Orden = "ALTER TABLE AGC ADD IDCAGC DECIMAL"
        Orden = Arregla_Sql(Orden)
        Sql(Orden, "", False, True)

        Orden = "ALTER TABLE AGC ADD IDPAGC DECIMAL"
        Orden = Arregla_Sql(Orden)
        Sql(Orden, "", False, True)

        Orden = "ALTER TABLE AGC ADD IDEAGC DECIMAL"
        Orden = Arregla_Sql(Orden)
        Sql(Orden, "", False, True)

        ' The zeroing runs on every backend before the SQL Server fill. AGC rows that the fill
        ' does not reach keep 0 rather than an empty value.
        Sql("UPDATE AGC SET BRUAGC = 0, IDCAGC = 0, IDPAGC = 0, IDEAGC = 0", "", False, True)

        If SqlServer Then
            ' The subquery groups AGC rows joined to CAR and CFC by DOC, TIP and NUM. It divides
            ' the largest CFC amount by the number of joined rows. For example, a group of three
            ' rows with MAX(BRUCFC) = 300 gives XBRU = 100. The outer join matches only on DOC,
            ' TIP and NUM, so every AGC row with that key receives the share, including rows with
            ' no CAR match.
            Orden = "UPDATE AGC SET AGC.BRUAGC = XBRU, AGC.IDCAGC = XIDC, AGC.IDPAGC = XIDP, AGC.IDEAGC = XIDE FROM AGC INNER JOIN " &
                "(SELECT DOCAGC AS DOC, TIPAGC AS TIP, NUMAGC AS NUM, MAX(BRUCFC)/COUNT(*) AS XBRU, MAX(IDCCFC)/COUNT(*) AS XIDC, MAX(IDPCFC)/COUNT(*) AS XIDP, MAX(IDECFC)/COUNT(*) AS XIDE " &
                "FROM AGC INNER JOIN CAR ON DOCAGC = DOCCAR AND TIPAGC = TIPCAR AND NUMAGC = CDCCAR AND NRCAGC = NRCCAR " &
                "INNER JOIN CFC ON DOCAGC = DOCCFC AND TIPAGC = TIPCFC AND NUMAGC = NUMCFC GROUP BY DOCAGC, TIPAGC, NUMAGC) X " &
                "ON AGC.DOCAGC = X.DOC AND AGC.TIPAGC = X.TIP AND AGC.NUMAGC = X.NUM "
            ' This fill runs only on SQL Server. Other backends keep the zeros set above.
            Sql(Orden, "", False, True)
        End If

        MiVersion = MiNewVer
        Sql("UPDATE VERSION SET VER = '" & MiNewVer & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & MiNewVer & " actualizada"
        Application.DoEvents()

    End Sub
    ''' <summary>
    ''' Runs four SQL Server updates that fill or lengthen the CUECAR and CUEDAS values toward ten
    ''' characters. Other backends only advance the version.
    ''' </summary>
    Public Sub Version_492_493()

        '---------- nUEVA VERSIÓN 7.93 POST
        Dim MiNewVer As String

        Dim NumVer As Integer
        NumVer = Val(Mid(MiVersion, 3, 3)) + 1
        MiNewVer = Mid(MiVersion, 1, 2) & Format(NumVer, "000")

        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & MiNewVer & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiNewVer & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next

        If SqlServer Then
            ' For CAR rows seen through VI_CAR_COB with an empty CUECAR and a non-zero ASIACOB,
            ' this copies CUEDAS from the DAS row with the same TIP, whose ASIDAS equals ASIACOB
            ' and whose NOMDAS equals the client's NOMCLI.
            Sql("UPDATE CAR SET CAR.CUECAR = CUEDAS FROM VI_CAR_COB CAR INNER JOIN CLI ON CLICAR = CODCLI INNER JOIN DAS ON TIPCAR = TIPDAS AND ASIACOB = ASIDAS AND NOMDAS = NOMCLI WHERE ISNULL(CAR.CUECAR,'') = '' AND ISNULL(ASIACOB,0) <> 0", "", False, True)
            ' A non-empty CUECAR shorter than ten characters keeps its own text and takes the rest
            ' from CUEDAS, starting at the position just after it. For example, CUECAR "4300" and
            ' CUEDAS "4300000123" give SUBSTRING from 5 for 6 characters, so "000123" is appended
            ' and the result is "4300000123". This and the previous update read DAS before the
            ' next statement changes it.
            Sql("UPDATE CAR SET CAR.CUECAR = RTRIM(RTRIM(CAR.CUECAR)+SUBSTRING(RTRIM(CUEDAS),LEN(CAR.CUECAR)+1,10-LEN(CAR.CUECAR))) FROM VI_CAR_COB CAR INNER JOIN CLI ON CLICAR = CODCLI INNER JOIN DAS ON TIPCAR = TIPDAS AND ASIACOB = ASIDAS AND NOMDAS = NOMCLI WHERE ISNULL(CAR.CUECAR,'') <> '' AND LEN(CAR.CUECAR) < 10 AND ISNULL(ASIACOB,0) <> 0", "", False, True)
            ' A CUEDAS shorter than ten characters is padded with the right-aligned, zero-filled
            ' CODCLI of the client whose NOMCLI matches. For example, "4300" and CODCLI 123 take
            ' the rightmost six characters of "0000000000123" and give "4300000123". If CODCLI is
            ' longer than the remaining width, RIGHT drops its leading digits.
            Sql("UPDATE DAS SET CUEDAS = RTRIM(CUEDAS)+LTRIM(RIGHT('0000000000'+CAST(CODCLI AS VARCHAR(10)),10-LEN(CUEDAS))) FROM DAS INNER JOIN CLI ON NOMDAS = NOMCLI WHERE LEN(CUEDAS) < 10", "", False, True)
            ' Runs last and falls back to the client's CUECLI. It covers CAR rows still empty
            ' after the DAS-based updates, and shorter ones when CUECLI has exactly ten
            ' characters.
            Sql("UPDATE CAR SET CUECAR = CUECLI FROM CAR INNER JOIN CLI ON CAR.CLICAR = CLI.CODCLI WHERE ISNULL(CUECAR,'') = '' OR ( LEN(CUECAR) < 10 AND LEN(CUECLI) = 10 )", "", False, True)
        End If

        MiVersion = MiNewVer
        Sql("UPDATE VERSION SET VER = '" & MiNewVer & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & MiNewVer & " actualizada"
        Application.DoEvents()

    End Sub
    ''' <summary>
    ''' On SQL Server, drops and recreates the same eight VI_ views as Version_497_498 without
    ''' changing any columns. Recreating them refreshes the column list each SELECT * view holds.
    ''' </summary>
    Public Sub Version_491_492()

        '---------- nUEVA VERSIÓN 7.92 POST
        Dim Tabla As String
        Dim Orden As String
        Dim MiNewVer As String

        Dim NumVer As Integer
        NumVer = Val(Mid(MiVersion, 3, 3)) + 1
        MiNewVer = Mid(MiVersion, 1, 2) & Format(NumVer, "000")

        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & MiNewVer & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiNewVer & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next

        ' The same drop-if-exists and create pairs as in Version_497_498, so this block can also
        ' run again safely.
        If SqlServer Then
            Tabla = "VI_CRC_DRC"
            Orden = "IF EXISTS (SELECT NAME FROM SYSOBJECTS WHERE NAME = '" & Tabla & "' AND TYPE = 'V') DROP VIEW " & Tabla & " "
            Sql(Orden, "", False, True)
            Orden = "CREATE VIEW " & Tabla & " AS SELECT * FROM CRC INNER JOIN DRC ON CRC.DOCCRC = DRC.DOCDRC AND CRC.TIPCRC = DRC.TIPDRC AND CRC.NUMCRC = DRC.CDCDRC "
            Sql(Orden, "", False, True)
            Tabla = "VI_CPC_DPC"
            Orden = "IF EXISTS (SELECT NAME FROM SYSOBJECTS WHERE NAME = '" & Tabla & "' AND TYPE = 'V') DROP VIEW " & Tabla & " "
            Sql(Orden, "", False, True)
            Orden = "CREATE VIEW " & Tabla & " AS SELECT * FROM CPC INNER JOIN DPC ON CPC.DOCCPC = DPC.DOCDPC AND CPC.TIPCPC = DPC.TIPDPC AND CPC.NUMCPC = DPC.CDCDPC "
            Sql(Orden, "", False, True)
            Tabla = "VI_CAC_DAC"
            Orden = "IF EXISTS (SELECT NAME FROM SYSOBJECTS WHERE NAME = '" & Tabla & "' AND TYPE = 'V') DROP VIEW " & Tabla & " "
            Sql(Orden, "", False, True)
            Orden = "CREATE VIEW " & Tabla & " AS SELECT * FROM CAC INNER JOIN DAC ON CAC.DOCCAC = DAC.DOCDAC AND CAC.TIPCAC = DAC.TIPDAC AND CAC.NUMCAC = DAC.CDCDAC "
            Sql(Orden, "", False, True)
            Tabla = "VI_CFC_DFC"
            Orden = "IF EXISTS (SELECT NAME FROM SYSOBJECTS WHERE NAME = '" & Tabla & "' AND TYPE = 'V') DROP VIEW " & Tabla & " "
            Sql(Orden, "", False, True)
            Orden = "CREATE VIEW " & Tabla & " AS SELECT * FROM CFC INNER JOIN DFC ON CFC.DOCCFC = DFC.DOCDFC AND CFC.TIPCFC = DFC.TIPDFC AND CFC.NUMCFC = DFC.CDCDFC "
            Sql(Orden, "", False, True)
            Tabla = "VI_CRP_DRP"
            Orden = "IF EXISTS (SELECT NAME FROM SYSOBJECTS WHERE NAME = '" & Tabla & "' AND TYPE = 'V') DROP VIEW " & Tabla & " "
            Sql(Orden, "", False, True)
            Orden = "CREATE VIEW " & Tabla & " AS SELECT * FROM CRP INNER JOIN DRP ON CRP.DOCCRP = DRP.DOCDRP AND CRP.TIPCRP = DRP.TIPDRP AND CRP.NUMCRP = DRP.CDPDRP "
            Sql(Orden, "", False, True)
            Tabla = "VI_CPP_DPP"
            Orden = "IF EXISTS (SELECT NAME FROM SYSOBJECTS WHERE NAME = '" & Tabla & "' AND TYPE = 'V') DROP VIEW " & Tabla & " "
            Sql(Orden, "", False, True)
            Orden = "CREATE VIEW " & Tabla & " AS SELECT * FROM CPP INNER JOIN DPP ON CPP.DOCCPP = DPP.DOCDPP AND CPP.TIPCPP = DPP.TIPDPP AND CPP.NUMCPP = DPP.CDPDPP "
            Sql(Orden, "", False, True)
            Tabla = "VI_CAP_DAP"
            Orden = "IF EXISTS (SELECT NAME FROM SYSOBJECTS WHERE NAME = '" & Tabla & "' AND TYPE = 'V') DROP VIEW " & Tabla & " "
            Sql(Orden, "", False, True)
            Orden = "CREATE VIEW " & Tabla & " AS SELECT * FROM CAP INNER JOIN DAP ON CAP.DOCCAP = DAP.DOCDAP AND CAP.TIPCAP = DAP.TIPDAP AND CAP.NUMCAP = DAP.CDPDAP "
            Sql(Orden, "", False, True)
            Tabla = "VI_CFP_DFP"
            Orden = "IF EXISTS (SELECT NAME FROM SYSOBJECTS WHERE NAME = '" & Tabla & "' AND TYPE = 'V') DROP VIEW " & Tabla & " "
            Sql(Orden, "", False, True)
            Orden = "CREATE VIEW " & Tabla & " AS SELECT * FROM CFP INNER JOIN DFP ON CFP.DOCCFP = DFP.DOCDFP AND CFP.TIPCFP = DFP.TIPDFP AND CFP.NUMCFP = DFP.CDPDFP "
            Sql(Orden, "", False, True)
        End If

        ' MiVersion is advanced before VERSION is written, as in every step, so a following step
        ' continues from the new number.
        MiVersion = MiNewVer
        Sql("UPDATE VERSION SET VER = '" & MiNewVer & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & MiNewVer & " actualizada"
        Application.DoEvents()

    End Sub

End Class
