' Holds seven database upgrade steps, each of which moves the stored schema version forward by
' exactly one. Every step follows the same sequence. It derives the next version from MiVersion
' and stamps the VERSION row with "X" plus the current version. It then shows progress and runs
' its DDL or data statements through Datos.Sql. Finally it writes the new version into both
' MiVersion and the VERSION table. Because each step computes its target from MiVersion instead of
' from its own name, the steps must run in ascending order, each one after the previous step has
' updated MiVersion.
Partial Public Class FR_INICIO
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Fills in the six columns per table that Version_1161_1162 adds, so that step must already
    ''' have run. NULL BA6 values become 0, while IV6 and RQ6 are overwritten with 2 and 0.26 on
    ''' every row whose status is not 'X', even rows that already hold a value.
    ''' </summary>
    Public Sub Version_1162_1163()
        Dim NvaVersion$
        ' Characters 1–2 are kept as a prefix and characters 3–6 are read as the number. For
        ' example, prefix "PP" with "1162" gives 1163, which is formatted back as "PP1163". Val
        ' stops at the first non-digit, so a non-numeric tail yields 0 and the next version is
        ' "PP0001".
        Dim Mi_nummero% = Val(Mid$(MiVersion, 3, 4)) + 1
        NvaVersion = Mid$(MiVersion, 1, 2) & Format$(Mi_nummero, "0000")
        ' Written before any change, so a stored version that starts with "X" shows that this step
        ' began but never reached its final version update.
        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & NvaVersion & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") " & "Actualizando versión " & MiVersion & " a " & NvaVersion & ". Espere..."
        ' The wait cursor plus DoEvents lets the new label text paint before the synchronous
        ' statements below occupy the UI thread.
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        ' When Iniciando7 is set, each failing statement is skipped and the step still advances
        ' the version. Otherwise the first error leaves the method, VERSION keeps its "X" marker
        ' and MiVersion stays unchanged.
        If Iniciando7 Then On Error Resume Next

        ' These four statements cover the C-suffixed tables; the four statements after the IV6/RQ6
        ' block repeat the same pattern for the P-suffixed tables.
        Datos.Sql("UPDATE CRC SET BA6CRC = 0 WHERE BA6CRC IS NULL AND EstCrc <> 'X'", "", False, True)
        Datos.Sql("UPDATE CPC SET BA6CPC = 0 WHERE BA6CPC IS NULL AND EstCpc <> 'X'", "", False, True)
        Datos.Sql("UPDATE CAC SET BA6CAC = 0 WHERE BA6CAC IS NULL AND EstCac <> 'X'", "", False, True)
        Datos.Sql("UPDATE CFC SET BA6CFC = 0 WHERE BA6CFC IS NULL AND ESTCFC <> 'X'", "", False, True)
        ' Unlike the BA6 statements there is no IS NULL filter here, so any earlier IV6/RQ6 value
        ' on a non-'X' row is replaced.
        Datos.Sql("UPDATE CRC SET IV6CRC = 2, RQ6CRC = 0.26 WHERE EstCrc <> 'X'", "", False, True)
        Datos.Sql("UPDATE CPC SET IV6CPC = 2, RQ6CPC = 0.26 WHERE EstCpc <> 'X'", "", False, True)
        Datos.Sql("UPDATE CAC SET IV6CAC = 2, RQ6CAC = 0.26 WHERE EstCac <> 'X'", "", False, True)
        Datos.Sql("UPDATE CFC SET IV6CFC = 2, RQ6CFC = 0.26 WHERE EstCfc <> 'X'", "", False, True)
        Datos.Sql("UPDATE CRP SET BA6CRP = 0 WHERE BA6CRP IS NULL AND EstCrP <> 'X'", "", False, True)
        Datos.Sql("UPDATE CPP SET BA6CPP = 0 WHERE BA6CPP IS NULL AND EstCpP <> 'X'", "", False, True)
        Datos.Sql("UPDATE CAP SET BA6CAP = 0 WHERE BA6CAP IS NULL AND EstCaP <> 'X'", "", False, True)
        Datos.Sql("UPDATE CFP SET BA6CFP = 0 WHERE BA6CFP IS NULL AND ESTCFP <> 'X'", "", False, True)
        Datos.Sql("UPDATE CRP SET IV6CRP = 2, RQ6CRP = 0.26 WHERE EstCrP <> 'X'", "", False, True)
        Datos.Sql("UPDATE CPP SET IV6CPP = 2, RQ6CPP = 0.26 WHERE EstCpP <> 'X'", "", False, True)
        Datos.Sql("UPDATE CAP SET IV6CAP = 2, RQ6CAP = 0.26 WHERE EstCaP <> 'X'", "", False, True)
        Datos.Sql("UPDATE CFP SET IV6CFP = 2, RQ6CFP = 0.26 WHERE EstCfP <> 'X'", "", False, True)

        ' Views runs after the schema or data changes in the three newest steps only; the four
        ' older steps do not call it.
        Views()

        ' MiVersion must change before the next step runs, because that step reads it to compute
        ' its own target. The following UPDATE clears the "X" marker.
        MiVersion = NvaVersion
        Datos.Sql("UPDATE VERSION SET VER = '" & NvaVersion & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & NvaVersion & " actualizada"
        Application.DoEvents()
    End Sub
    ''' <summary>
    ''' Adds the IV6, RQ6 and BA6 DECIMAL(19,6) columns to eight tables and to FAUCDC, adds two
    ''' columns to WDPE, and recreates the FN_CLVHCLI SQL function.
    ''' </summary>
    Public Sub Version_1161_1162()
        Dim NvaVersion$
        Dim Mi_nummero% = Val(Mid$(MiVersion, 3, 4)) + 1
        NvaVersion = Mid$(MiVersion, 1, 2) & Format$(Mi_nummero, "0000")
        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & NvaVersion & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") " & "Actualizando versión " & MiVersion & " a " & NvaVersion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next

        Dim Sq$
        ' Each ALTER passes through Arregla_Sql before execution. On a rerun the ADD of an
        ' existing column raises an error, which the step only survives when Iniciando7 is set.
        Sq = "ALTER TABLE CRC ADD IV6CRC DECIMAL(19,6)"
        Datos.Sql(Arregla_Sql(Sq), "", False, True)
        Sq = "ALTER TABLE CRC ADD RQ6CRC DECIMAL(19,6)"
        Datos.Sql(Arregla_Sql(Sq), "", False, True)
        Sq = "ALTER TABLE CRC ADD BA6CRC DECIMAL(19,6)"
        Datos.Sql(Arregla_Sql(Sq), "", False, True)
        Sq = "ALTER TABLE CPC ADD IV6CPC DECIMAL(19,6)"
        Datos.Sql(Arregla_Sql(Sq), "", False, True)
        Sq = "ALTER TABLE CPC ADD RQ6CPC DECIMAL(19,6)"
        Datos.Sql(Arregla_Sql(Sq), "", False, True)
        Sq = "ALTER TABLE CPC ADD BA6CPC DECIMAL(19,6)"
        Datos.Sql(Arregla_Sql(Sq), "", False, True)
        Sq = "ALTER TABLE CAC ADD IV6CAC DECIMAL(19,6)"
        Datos.Sql(Arregla_Sql(Sq), "", False, True)
        Sq = "ALTER TABLE CAC ADD RQ6CAC DECIMAL(19,6)"
        Datos.Sql(Arregla_Sql(Sq), "", False, True)
        Sq = "ALTER TABLE CAC ADD BA6CAC DECIMAL(19,6)"
        Datos.Sql(Arregla_Sql(Sq), "", False, True)
        Sq = "ALTER TABLE CFC ADD IV6CFC DECIMAL(19,6)"
        Datos.Sql(Arregla_Sql(Sq), "", False, True)
        Sq = "ALTER TABLE CFC ADD RQ6CFC DECIMAL(19,6)"
        Datos.Sql(Arregla_Sql(Sq), "", False, True)
        Sq = "ALTER TABLE CFC ADD BA6CFC DECIMAL(19,6)"
        Datos.Sql(Arregla_Sql(Sq), "", False, True)
        Sq = "ALTER TABLE CRP ADD IV6CRP DECIMAL(19,6)"
        Datos.Sql(Arregla_Sql(Sq), "", False, True)
        Sq = "ALTER TABLE CRP ADD RQ6CRP DECIMAL(19,6)"
        Datos.Sql(Arregla_Sql(Sq), "", False, True)
        Sq = "ALTER TABLE CRP ADD BA6CRP DECIMAL(19,6)"
        Datos.Sql(Arregla_Sql(Sq), "", False, True)
        Sq = "ALTER TABLE CPP ADD IV6CPP DECIMAL(19,6)"
        Datos.Sql(Arregla_Sql(Sq), "", False, True)
        Sq = "ALTER TABLE CPP ADD RQ6CPP DECIMAL(19,6)"
        Datos.Sql(Arregla_Sql(Sq), "", False, True)
        Sq = "ALTER TABLE CPP ADD BA6CPP DECIMAL(19,6)"
        Datos.Sql(Arregla_Sql(Sq), "", False, True)
        Sq = "ALTER TABLE CAP ADD IV6CAP DECIMAL(19,6)"
        Datos.Sql(Arregla_Sql(Sq), "", False, True)
        Sq = "ALTER TABLE CAP ADD RQ6CAP DECIMAL(19,6)"
        Datos.Sql(Arregla_Sql(Sq), "", False, True)
        Sq = "ALTER TABLE CAP ADD BA6CAP DECIMAL(19,6)"
        Datos.Sql(Arregla_Sql(Sq), "", False, True)
        Sq = "ALTER TABLE CFP ADD IV6CFP DECIMAL(19,6)"
        Datos.Sql(Arregla_Sql(Sq), "", False, True)
        Sq = "ALTER TABLE CFP ADD RQ6CFP DECIMAL(19,6)"
        Datos.Sql(Arregla_Sql(Sq), "", False, True)
        Sq = "ALTER TABLE CFP ADD BA6CFP DECIMAL(19,6)"
        Datos.Sql(Arregla_Sql(Sq), "", False, True)
        Sq = "ALTER TABLE FAUCDC ADD IV6FAUCDC DECIMAL(19,6)"
        Datos.Sql(Arregla_Sql(Sq), "", False, True)
        Sq = "ALTER TABLE FAUCDC ADD RQ6FAUCDC DECIMAL(19,6)"
        Datos.Sql(Arregla_Sql(Sq), "", False, True)
        Sq = "ALTER TABLE FAUCDC ADD BA6FAUCDC DECIMAL(19,6)"
        Datos.Sql(Arregla_Sql(Sq), "", False, True)
        ' The two WDPE columns get the same DECIMAL(19,6) type as the tax-style columns above.
        Sq = "ALTER TABLE WDPE ADD PESWDPE DECIMAL(19,6)"
        Datos.Sql(Arregla_Sql(Sq), "", False, True)
        Sq = "ALTER TABLE WDPE ADD F_PIEZWDPE DECIMAL(19,6)"
        Datos.Sql(Arregla_Sql(Sq), "", False, True)

        Dim FNC$
        FNC = "FN_CLVHCLI"
        ' Dropping any existing scalar function (sysobjects type 'FN') first lets the CREATE below
        ' succeed when this step is repeated. Both statements use SQL Server syntax and go to
        ' Datos.Sql without Arregla_Sql.
        Datos.Sql("IF EXISTS (SELECT NAME FROM SYSOBJECTS WHERE NAME = '" & FNC & "' AND TYPE = 'FN') DROP FUNCTION " & FNC, "", False, True)
        ' Maps a two-character code to a label. Each IF is tested independently with no ELSE, but
        ' the codes are distinct, so at most one matches. '00', NULL and unlisted codes return the
        ' empty string. The longest label has 19 characters, which fits the VARCHAR(20) return
        ' type even though @RET is declared wider.
        Sq = "CREATE FUNCTION " & FNC & " (@CLVHCLI CHAR(2)) RETURNS VARCHAR(20) WITH ENCRYPTION AS " &
          "BEGIN " &
          "DECLARE @RET VARCHAR(30) SET @RET = '' " &
          "IF @CLVHCLI = '00'    SET @RET = '' " &
          "IF @CLVHCLI = '01'    SET @RET = 'RECLAMACIÓN' " &
          "IF @CLVHCLI = '02'    SET @RET = 'ERROR DEL CLIENTE' " &
          "IF @CLVHCLI = '03'    SET @RET = 'ERROR DE TRANSPORTE' " &
          "IF @CLVHCLI = '04'    SET @RET = 'ERROR DE FÁBRICA' " &
          "IF @CLVHCLI = '05'    SET @RET = 'ERROR DE MONTAJE' " &
          "IF @CLVHCLI = '06'    SET @RET = 'RECONFIRMAC.PEDIDO' " &
          "IF @CLVHCLI = '07'    SET @RET = 'TAREA PENDIENTE' " &
          "IF @CLVHCLI = '08'    SET @RET = 'INCIDENCIA ABIERTA' " &
          "IF @CLVHCLI = '09'    SET @RET = 'INCIDENCIA CERRADA' " &
          "IF @CLVHCLI = '10'    SET @RET = 'LLAMADA TELEFÓNICA' " &
          "IF @CLVHCLI = '11'    SET @RET = 'PROSPECTO COMERCIAL' " &
          "IF @CLVHCLI = '12'    SET @RET = 'EMAIL' " &
          "IF @CLVHCLI = '13'    SET @RET = 'EVENTO' " &
          "IF @CLVHCLI = '14'    SET @RET = 'CRÉDITO Y CAUCIÓN' " &
          "IF @CLVHCLI = '15'    SET @RET = 'LEADS / OFERTAS' " &
          "IF @CLVHCLI = 'SE'    SET @RET = 'SII ENVÍO FACTURA' " &
          "IF @CLVHCLI = 'SX'    SET @RET = 'SII ENVÍO OK' " &
          "IF @CLVHCLI = 'SR'    SET @RET = 'SII ENVÍO ERROR' " &
          "IF @CLVHCLI = 'SD'    SET @RET = 'SII ENVÍO DUPLICADO' " &
          "RETURN @RET " &
          "END "
        Datos.Sql(Sq, "", False, True)

        Views()

        MiVersion = NvaVersion
        Datos.Sql("UPDATE VERSION SET VER = '" & NvaVersion & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & NvaVersion & " actualizada"
        Application.DoEvents()
    End Sub


    ''' <summary>
    ''' Widens four text columns in CDCTC and CDPTC to 40 characters and adds a 20-character column
    ''' to CLI and to PRO.
    ''' </summary>
    Public Sub Version_1160_1161()
        Dim NvaVersion$
        Dim Mi_nummero% = Val(Mid$(MiVersion, 3, 4)) + 1
        NvaVersion = Mid$(MiVersion, 1, 2) & Format$(Mi_nummero, "0000")
        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & NvaVersion & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") " & "Actualizando versión " & MiVersion & " a " & NvaVersion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next

        Dim Sq$
        ' ALTER COLUMN keeps existing data as long as every stored value fits the new length,
        ' which is guaranteed here because the statements only widen.
        Sq = "ALTER TABLE CDCTC ALTER COLUMN NRECDCTC VARCHAR(40)"
        Datos.Sql(Arregla_Sql(Sq), "", False, True)
        Sq = "ALTER TABLE CDPTC ALTER COLUMN NRECDPTC VARCHAR(40)"
        Datos.Sql(Arregla_Sql(Sq), "", False, True)
        Sq = "ALTER TABLE CDCTC ALTER COLUMN SRECDCTC VARCHAR(40)"
        Datos.Sql(Arregla_Sql(Sq), "", False, True)
        Sq = "ALTER TABLE CDPTC ALTER COLUMN SRECDPTC VARCHAR(40)"
        Datos.Sql(Arregla_Sql(Sq), "", False, True)

        Sq = "ALTER TABLE CLI ADD RGSCLI VARCHAR(20)"
        Datos.Sql(Arregla_Sql(Sq), "", False, True)
        Sq = "ALTER TABLE PRO ADD RGSPRO VARCHAR(20)"
        Datos.Sql(Arregla_Sql(Sq), "", False, True)

        Views()

        MiVersion = NvaVersion
        Datos.Sql("UPDATE VERSION SET VER = '" & NvaVersion & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & NvaVersion & " actualizada"
        Application.DoEvents()
    End Sub
    ''' <summary>
    ''' Adds one column to CCO and an INTEGER/SMALLDATETIME column pair to each of USU and OPE. This
    ''' step does not call Views.
    ''' </summary>
    Public Sub Version_1159_1160()
        Dim NvaVersion$
        Dim Mi_nummero% = Val(Mid$(MiVersion, 3, 4)) + 1
        NvaVersion = Mid$(MiVersion, 1, 2) & Format$(Mi_nummero, "0000")
        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & NvaVersion & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") " & "Actualizando versión " & MiVersion & " a " & NvaVersion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next

        Dim Sq$
        ' EMPCCO is fixed-width CHAR(10), so stored values are padded with spaces to ten
        ' characters.
        Sq = "ALTER TABLE CCO ADD EMPCCO CHAR(10)"
        Datos.Sql(Arregla_Sql(Sq), "", False, True)

        ' USU and OPE receive matching CAMPAS/FULPAS column pairs, one integer and one
        ' SMALLDATETIME, which holds dates to the minute.
        Sq = "ALTER TABLE USU ADD CAMPASUSU INTEGER"
        Datos.Sql(Arregla_Sql(Sq), "", False, True)

        Sq = "ALTER TABLE USU ADD FULPASUSU SMALLDATETIME"
        Datos.Sql(Arregla_Sql(Sq), "", False, True)

        Sq = "ALTER TABLE OPE ADD CAMPASOPE INTEGER"
        Datos.Sql(Arregla_Sql(Sq), "", False, True)

        Sq = "ALTER TABLE OPE ADD FULPASOPE SMALLDATETIME"
        Datos.Sql(Arregla_Sql(Sq), "", False, True)

        MiVersion = NvaVersion
        Datos.Sql("UPDATE VERSION SET VER = '" & NvaVersion & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & NvaVersion & " actualizada"
        Application.DoEvents()
    End Sub
    ''' <summary>
    ''' Creates the DECLA table and gives it a unique key on its four NOT NULL columns, using a
    ''' different statement for each database engine.
    ''' </summary>
    Public Sub Version_1158_1159()
        Dim NvaVersion$
        Dim Mi_nummero% = Val(Mid$(MiVersion, 3, 4)) + 1
        NvaVersion = Mid$(MiVersion, 1, 2) & Format$(Mi_nummero, "0000")
        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & NvaVersion & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") " & "Actualizando versión " & MiVersion & " a " & NvaVersion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next

        Dim Sq$
        ' IMPDECLA is a bare DECIMAL, which on SQL Server defaults to precision 18 and scale 0, so
        ' fractional amounts would be rounded on insert.
        Sq = "CREATE TABLE DECLA ( " &
        "MODDECLA VARCHAR(5) NOT NULL , " & " EJEDECLA CHAR(4) NOT NULL , " & " PERDECLA VARCHAR(3) NOT NULL , " & " CASDECLA VARCHAR(5) NOT NULL , " & " IMPDECLA DECIMAL , OBSDECLA VARCHAR(150)  )"
        Datos.Sql(Arregla_Sql(Sq), "", False, True)
        ' SQL Server gets a clustered primary key; the other branch builds a unique index on the
        ' same four columns. Either way duplicate key combinations are rejected. Neither statement
        ' passes through Arregla_Sql.
        If SqlServer Then
            Datos.Sql("ALTER TABLE [DECLA] WITH NOCHECK ADD CONSTRAINT [I_DECLA] PRIMARY KEY CLUSTERED ([MODDECLA],[EJEDECLA],[PERDECLA],[CASDECLA]) ON [PRIMARY]", "", False, True)
        Else
            Datos.Sql("CREATE UNIQUE INDEX [I_DECLA] ON [DECLA]([MODDECLA],[EJEDECLA],[PERDECLA],[CASDECLA])", "", False, True)
        End If

        MiVersion = NvaVersion
        Datos.Sql("UPDATE VERSION SET VER = '" & NvaVersion & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & NvaVersion & " actualizada"
        Application.DoEvents()
    End Sub
    ''' <summary>
    ''' Adds a single decimal column to POR.
    ''' </summary>
    Public Sub Version_1157_1158()
        Dim NvaVersion$
        Dim Mi_nummero% = Val(Mid$(MiVersion, 3, 4)) + 1
        NvaVersion = Mid$(MiVersion, 1, 2) & Format$(Mi_nummero, "0000")
        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & NvaVersion & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") " & "Actualizando versión " & MiVersion & " a " & NvaVersion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next

        Dim Sq$
        ' As with IMPDECLA, a DECIMAL without precision has scale 0 on SQL Server, so this column
        ' stores whole numbers only.
        Sq = "ALTER TABLE POR ADD IMP3POR DECIMAL"
        Datos.Sql(Arregla_Sql(Sq), "", False, True)

        MiVersion = NvaVersion
        Datos.Sql("UPDATE VERSION SET VER = '" & NvaVersion & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & NvaVersion & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Adds a single one-character column to CLP; this is the oldest step here and must run before
    ''' the others.
    ''' </summary>
    Public Sub Version_1156_1157()
        Dim NvaVersion$
        Dim Mi_nummero% = Val(Mid$(MiVersion, 3, 4)) + 1
        NvaVersion = Mid$(MiVersion, 1, 2) & Format$(Mi_nummero, "0000")
        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & NvaVersion & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") " & "Actualizando versión " & MiVersion & " a " & NvaVersion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next

        Dim Sq$
        ' CHAR(1) holds one character; a longer value is rejected or truncated depending on the
        ' engine's settings.
        Sq = "ALTER TABLE CLP ADD PRECLP CHAR(1)"
        Datos.Sql(Arregla_Sql(Sq), "", False, True)

        MiVersion = NvaVersion
        Datos.Sql("UPDATE VERSION SET VER = '" & NvaVersion & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & NvaVersion & " actualizada"
        Application.DoEvents()
    End Sub

End Class
