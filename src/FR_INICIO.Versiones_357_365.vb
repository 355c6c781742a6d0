' Upgrades the database schema one version step at a time, each routine moving the stored version
' from its current value to the next. Every step takes the same path: it derives the next version
' from MiVersion, marks the VERSION row with an X prefix, runs its DDL through Datos.Sql
' (branching on SqlServer where the engines differ), then stores the new number in both MiVersion
' and VERSION. The steps share MiVersion, SqlServer and Iniciando7. They must run in ascending
' order, because each one computes its target from MiVersion rather than from its own name. Later
' steps also rely on earlier ones, such as the ACUINM columns summed by the functions created for
' 359.
Partial Public Class FR_INICIO
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Expects MiVersion to end in 364, and adds the OBJA table keyed by its first three columns.
    ''' </summary>
    Sub Version_364_365()
        Dim MV As String, MV1 As Integer
        Dim SQL As String
        ' Characters 3 to 5 of MiVersion hold the step number and the first two are kept as a
        ' prefix. For "01364", Mid gives "364", Val gives 364, plus one gives 365, and MV becomes
        ' "01" & "365" = "01365". Format "000" keeps three digits for small values, so "01099"
        ' becomes "01100".
        MV1 = CInt(Val(Mid(MiVersion, 3, 3)) + 1)
        MV = Mid(MiVersion, 1, 2) & Format(MV1, "000")
        ' The X-prefixed marker stays in VERSION until the UPDATE at the end of the routine. If an
        ' error escapes any call in between, the stored version keeps the X and no longer equals a
        ' plain version number.
        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & MV & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MV & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        ' DoEvents lets the label text and the wait cursor repaint before the DDL statements
        ' start.
        Application.DoEvents()
        ' Errors are suppressed only when Iniciando7 is True. In that case a failing statement,
        ' for example adding a column that already exists, is skipped and the step still reaches
        ' the version update. When it is False, errors propagate to the caller.
        If Iniciando7 Then
            On Error Resume Next
        End If
        SQL = "CREATE TABLE OBJA ( AGEOBJA INTEGER NOT NULL ,  ANOOBJA INTEGER NOT NULL ,  MESOBJA INTEGER NOT NULL ,  IMPOBJA DECIMAL NOT NULL )  "
        Datos.Sql(Arregla_Sql(SQL), "", False, True)
        ' SQL Server gets a clustered primary key and the other engine a unique index. Both are
        ' named I_OBJA over the same three columns, so uniqueness is enforced the same way on
        ' both. These statements go to Datos.Sql directly, not through Arregla_Sql.
        If SqlServer = True Then
            Datos.Sql("ALTER TABLE [OBJA] WITH NOCHECK ADD CONSTRAINT [I_OBJA] PRIMARY KEY CLUSTERED ([AGEOBJA],[ANOOBJA],[MESOBJA]) ON [PRIMARY]", "", False, True)
        Else
            Datos.Sql("CREATE UNIQUE INDEX [I_OBJA] ON [OBJA]([AGEOBJA],[ANOOBJA],[MESOBJA])", "", False, True)
        End If
        ' MiVersion is set before the VERSION row so that a step called next starts from the new
        ' number.
        MiVersion = MV
        Datos.Sql("UPDATE VERSION SET VER = '" & MV & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & MV & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Expects MiVersion to end in 363, and adds the decimal columns HOEOPE and HOFOPE to OPE.
    ''' </summary>
    Sub Version_363_364()
        Dim MV As String, MV1 As Integer
        Dim SQL As String
        MV1 = CInt(Val(Mid(MiVersion, 3, 3)) + 1)
        MV = Mid(MiVersion, 1, 2) & Format(MV1, "000")
        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & MV & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MV & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then
            On Error Resume Next
        End If
        ' On SQL Server, NOT NULL DEFAULT 0 fills existing OPE rows with 0. The other branch adds
        ' nullable columns, so existing rows there hold NULL in both columns.
        If SqlServer = True Then
            SQL = "ALTER TABLE OPE ADD HOEOPE DECIMAL NOT NULL DEFAULT 0"
            Datos.Sql(Arregla_Sql(SQL), "", False, True)
            SQL = "ALTER TABLE OPE ADD HOFOPE DECIMAL NOT NULL DEFAULT 0"
            Datos.Sql(Arregla_Sql(SQL), "", False, True)
        Else
            SQL = "ALTER TABLE OPE ADD HOEOPE DECIMAL"
            Datos.Sql(Arregla_Sql(SQL), "", False, True)
            SQL = "ALTER TABLE OPE ADD HOFOPE DECIMAL"
            Datos.Sql(Arregla_Sql(SQL), "", False, True)
        End If
        MiVersion = MV
        Datos.Sql("UPDATE VERSION SET VER = '" & MV & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & MV & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Expects MiVersion to end in 362, and adds the 200-character ARTSOPE column to OPE with the
    ''' same statement on both engines.
    ''' </summary>
    Sub Version_362_363()
        Dim MV As String, MV1 As Integer
        Dim SQL As String
        MV1 = CInt(Val(Mid(MiVersion, 3, 3)) + 1)
        MV = Mid(MiVersion, 1, 2) & Format(MV1, "000")
        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & MV & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MV & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then
            On Error Resume Next
        End If
        SQL = "ALTER TABLE OPE ADD ARTSOPE CHAR(200)"
        Datos.Sql(Arregla_Sql(SQL), "", False, True)
        MiVersion = MV
        Datos.Sql("UPDATE VERSION SET VER = '" & MV & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & MV & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Expects MiVersion to end in 361. It adds two ART columns, then creates, extends and keys
    ''' TRO, then adds one column each to CES, CEN, CRR, DEN and DRR.
    ''' </summary>
    Sub Version_361_362()
        Dim MV As String, MV1 As Integer
        Dim SQL As String
        MV1 = CInt(Val(Mid(MiVersion, 3, 3)) + 1)
        MV = Mid(MiVersion, 1, 2) & Format(MV1, "000")
        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & MV & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MV & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then
            On Error Resume Next
        End If
        SQL = "ALTER TABLE ART ADD TROTART CHAR(10)"
        Datos.Sql(Arregla_Sql(SQL), "", False, True)
        SQL = "ALTER TABLE ART ADD TRONART INTEGER"
        Datos.Sql(Arregla_Sql(SQL), "", False, True)
        ' TRO has to exist before the ALTER statements and the key below, which all target it.
        SQL = "CREATE TABLE TRO ( TIPTRO CHAR(10) NOT NULL ,  NUMTRO INTEGER NOT NULL ,  DIXTRO DECIMAL NOT NULL ,  DIYTRO DECIMAL NOT NULL ,  OBSTRO MEMO ,  NUXTRO INTEGER NOT NULL ,  NUYTRO INTEGER NOT NULL ,  NUTTRO INTEGER NOT NULL ,  SEXTRO DECIMAL NOT NULL ,  SEYTRO DECIMAL NOT NULL ,  SALTRO CHAR(5) ,  FORTRO CHAR(20) )  "
        Datos.Sql(Arregla_Sql(SQL), "", False, True)
        SQL = "ALTER TABLE TRO ADD ISNTRO CHAR(1)"
        Datos.Sql(Arregla_Sql(SQL), "", False, True)
        ' The image column type depends on the engine: IMAGE on SQL Server, OLEOBJECT otherwise.
        If SqlServer = True Then
            SQL = "ALTER TABLE TRO ADD IMATRO IMAGE"
            Datos.Sql(Arregla_Sql(SQL), "", False, True)
        Else
            SQL = "ALTER TABLE TRO ADD IMATRO OLEOBJECT"
            Datos.Sql(Arregla_Sql(SQL), "", False, True)
        End If
        ' TIPTRO and NUMTRO are declared NOT NULL in the CREATE TABLE above, which the SQL Server
        ' primary key on them requires.
        If SqlServer = True Then
            Datos.Sql("ALTER TABLE [TRO] WITH NOCHECK ADD CONSTRAINT [I_TRO] PRIMARY KEY CLUSTERED ([TIPTRO],[NUMTRO]) ON [PRIMARY]", "", False, True)
        Else
            Datos.Sql("CREATE UNIQUE INDEX [I_TRO] ON [TRO]([TIPTRO],[NUMTRO])", "", False, True)
        End If
        SQL = "ALTER TABLE CES ADD PTROCES CHAR(1)"
        Datos.Sql(Arregla_Sql(SQL), "", False, True)
        SQL = "ALTER TABLE CEN ADD SRECEN CHAR(20)"
        Datos.Sql(Arregla_Sql(SQL), "", False, True)
        SQL = "ALTER TABLE CRR ADD SRECRR CHAR(20)"
        Datos.Sql(Arregla_Sql(SQL), "", False, True)
        SQL = "ALTER TABLE DEN ADD DESDEN CHAR(65)"
        Datos.Sql(Arregla_Sql(SQL), "", False, True)
        SQL = "ALTER TABLE DRR ADD DESDRR CHAR(65)"
        Datos.Sql(Arregla_Sql(SQL), "", False, True)
        ' Reached even if some of the statements above failed, provided Iniciando7 suppressed the
        ' errors.
        MiVersion = MV
        Datos.Sql("UPDATE VERSION SET VER = '" & MV & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & MV & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Expects MiVersion to end in 360, and adds five one-character columns, PBI1FPA to PBI5FPA, to
    ''' FPA.
    ''' </summary>
    Sub Version_360_361()
        Dim MV As String, MV1 As Integer
        Dim SQL As String
        MV1 = CInt(Val(Mid(MiVersion, 3, 3)) + 1)
        MV = Mid(MiVersion, 1, 2) & Format(MV1, "000")
        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & MV & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MV & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then
            On Error Resume Next
        End If
        SQL = "ALTER TABLE FPA ADD PBI1FPA CHAR(1)"
        Datos.Sql(Arregla_Sql(SQL), "", False, True)
        SQL = "ALTER TABLE FPA ADD PBI2FPA CHAR(1)"
        Datos.Sql(Arregla_Sql(SQL), "", False, True)
        SQL = "ALTER TABLE FPA ADD PBI3FPA CHAR(1)"
        Datos.Sql(Arregla_Sql(SQL), "", False, True)
        SQL = "ALTER TABLE FPA ADD PBI4FPA CHAR(1)"
        Datos.Sql(Arregla_Sql(SQL), "", False, True)
        SQL = "ALTER TABLE FPA ADD PBI5FPA CHAR(1)"
        Datos.Sql(Arregla_Sql(SQL), "", False, True)
        MiVersion = MV
        Datos.Sql("UPDATE VERSION SET VER = '" & MV & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & MV & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Expects MiVersion to end in 359. Only on SQL Server does it create FN_MARGEN; on the other
    ''' engine the step just bumps the version.
    ''' </summary>
    Sub Version_359_360()
        Dim MV As String, MV1 As Integer
        Dim SQL As String
        MV1 = CInt(Val(Mid(MiVersion, 3, 3)) + 1)
        MV = Mid(MiVersion, 1, 2) & Format(MV1, "000")
        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & MV & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MV & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then
            On Error Resume Next
        End If
        If SqlServer = True Then
            SQL = "FN_MARGEN"
            ' The SYSOBJECTS check with TYPE 'FN' drops an existing scalar function of the same
            ' name, so the CREATE below does not collide when the step is repeated.
            Datos.Sql("IF EXISTS (SELECT NAME FROM SYSOBJECTS WHERE NAME = '" & SQL & "' AND TYPE = 'FN') DROP FUNCTION " & SQL, "", False, True)
            ' A margin of 0 or 999.99 is replaced by parameter 'MG'+@QUE_MARGEN, and if that is
            ' also 0, @PVP is returned unrounded. A margin below 999 gives cost plus that percent,
            ' 999.11 gives @PRECIO_PROV, 999.12 gives @COSTE, and other values keep @PVP. If
            ' parameter IVM is 'S', the result is multiplied by 1 plus the IV1, IV2 or IV3 percent
            ' chosen by @TIVA; any other @TIVA leaves the multiplier at 1. The result is then
            ' rounded to DEC decimals. Example: cost 10, margin 25, TIVA '1', IV1 21, DEC 2 gives
            ' 12.5 × 1.21 = 15.125, rounded to 15.13.
            Datos.Sql("CREATE FUNCTION " & SQL & "(@QUE_MARGEN VARCHAR(1), @MARGEN DECIMAL(16,9), @COSTE DECIMAL(16,9), @PRECIO_PROV DECIMAL(16,9), @TIVA VARCHAR(1), @PVP DECIMAL(16,9), @PRO INTEGER) RETURNS DECIMAL(16,9) WITH ENCRYPTION" _
            & " AS BEGIN " _
            & " DECLARE @RESULT DECIMAL(16,9), @MARGEN_ADIC DECIMAL(16,9), @DEC INT" _
            & " SELECT @DEC = CAST(DBO.FN_PAR('DEC') AS INT) " _
            & " IF @MARGEN = 0 OR @MARGEN = 999.99 " _
            & " BEGIN " _
            & "    SET @MARGEN = DBO.FN_PAR('MG'+@QUE_MARGEN) " _
            & "    IF @MARGEN = 0 " _
            & "       RETURN @PVP " _
            & " END   " _
            & " SELECT @RESULT = @PVP" _
            & " SET @MARGEN_ADIC = 1" _
            & " IF DBO.FN_PAR('IVM') = 'S' " _
            & " BEGIN " _
            & " /* HAGO ESTE ROLLO PORQUE LA CONVERSIÓN IMPLÍCITA DEL DBO.FN_PAR('IV1') A NÚMERO SÓLO FUNCIONA DE ESTA FORMA */" _
            & "    IF @TIVA = '1' " _
            & "     BEGIN " _
            & "        SET @MARGEN_ADIC = DBO.FN_PAR('IV1') " _
            & "      SET @MARGEN_ADIC = 1 + (@MARGEN_ADIC / 100) " _
            & "   END " _
            & "     IF @TIVA = '2' " _
            & "     BEGIN " _
            & "        SET @MARGEN_ADIC = DBO.FN_PAR('IV2') " _
            & "      SET @MARGEN_ADIC = 1 + (@MARGEN_ADIC / 100) " _
            & "   END " _
            & "     IF @TIVA = '3' " _
            & "     BEGIN " _
            & "        SET @MARGEN_ADIC = DBO.FN_PAR('IV3') " _
            & "      SET @MARGEN_ADIC = 1 + (@MARGEN_ADIC / 100) " _
            & "   END " _
            & "  END " _
            & "  " _
            & " IF @MARGEN < 999 " _
            & " BEGIN " _
            & "   SET @RESULT = @COSTE * ( 1 + (@MARGEN / 100))" _
            & " END " _
            & " ELSE" _
            & " BEGIN " _
            & "    IF @MARGEN = 999.11 SET @RESULT = @PRECIO_PROV " _
            & "    IF @MARGEN = 999.12 SET @RESULT = @COSTE " _
            & " END " _
            & "  " _
            & " SET @RESULT = @RESULT * @MARGEN_ADIC " _
            & "   SET @RESULT = ROUND(@RESULT,@DEC) " _
            & "  RETURN @RESULT" _
            & " END  ", "", False, True)
        End If
        ' Runs on both engines, so the version advances even where no function was created.
        MiVersion = MV
        Datos.Sql("UPDATE VERSION SET VER = '" & MV & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & MV & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Expects MiVersion to end in 358. On SQL Server it creates three scalar functions that read
    ''' one INM row by CODINM.
    ''' </summary>
    Sub Version_358_359()
        Dim MV As String, MV1 As Integer
        Dim SQL As String
        MV1 = CInt(Val(Mid(MiVersion, 3, 3)) + 1)
        MV = Mid(MiVersion, 1, 2) & Format(MV1, "000")
        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & MV & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MV & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then
            On Error Resume Next
        End If
        If SqlServer = True Then
            SQL = "FN_INM_DOTACIONES"
            Datos.Sql("IF EXISTS (SELECT NAME FROM SYSOBJECTS WHERE NAME = '" & SQL & "' AND TYPE = 'FN') DROP FUNCTION " & SQL, "", False, True)
            ' FN_INM_DOTACIONES sums IMPINM_1 to IMPINM_50 of the matching row and leaves out
            ' IMPINM_0, which Version_357_358 copies into ACUINM_0 before dropping it. If no row
            ' matches, or any summed column is NULL, the result is NULL.
            Datos.Sql("CREATE FUNCTION " & SQL & " (@COD VARCHAR(15)) RETURNS DECIMAL(16,2) " _
            & " AS  " _
            & " BEGIN  " _
            & " DECLARE @VALOR DECIMAL(16,2)" _
            & " SELECT @VALOR = IMPINM_1+IMPINM_2+IMPINM_3+IMPINM_4+IMPINM_5+IMPINM_6+IMPINM_7+IMPINM_8+IMPINM_9+IMPINM_10" _
            & " +IMPINM_11+IMPINM_12+IMPINM_13+IMPINM_14+IMPINM_15+IMPINM_16+IMPINM_17+IMPINM_18+IMPINM_19+IMPINM_20" _
            & " +IMPINM_21+IMPINM_22+IMPINM_23+IMPINM_24+IMPINM_25+IMPINM_26+IMPINM_27+IMPINM_28+IMPINM_29+IMPINM_30" _
            & " +IMPINM_31+IMPINM_32+IMPINM_33+IMPINM_34+IMPINM_35+IMPINM_36+IMPINM_37+IMPINM_38+IMPINM_39+IMPINM_40" _
            & " +IMPINM_41+IMPINM_42+IMPINM_43+IMPINM_44+IMPINM_45+IMPINM_46+IMPINM_47+IMPINM_48+IMPINM_49+IMPINM_50" _
            & " FROM INM WHERE CODINM = @COD" _
            & " RETURN @VALOR" _
            & " END ", "", False, True)
            ' FN_INM_VALOR adds COSINM to the total of the HINM rows for the same code. ISNULL
            ' turns "no history rows" into 0, so a NULL result only comes from a missing INM row
            ' or a NULL COSINM. Example: COSINM 1000 with history amounts 200 and -50 returns
            ' 1150.
            SQL = "FN_INM_VALOR"
            Datos.Sql("IF EXISTS (SELECT NAME FROM SYSOBJECTS WHERE NAME = '" & SQL & "' AND TYPE = 'FN') DROP FUNCTION " & SQL, "", False, True)
            Datos.Sql("CREATE FUNCTION " & SQL & " (@COD VARCHAR(15)) RETURNS DECIMAL(16,2) " _
            & " AS  " _
            & " BEGIN  " _
            & " DECLARE @VALOR DECIMAL(16,2), @VARIACIONES DECIMAL(16,2)" _
            & " SELECT @VALOR = COSINM FROM INM WHERE CODINM = @COD" _
            & " SELECT @VARIACIONES = ISNULL(SUM(IMPHINM),0) FROM HINM WHERE CODHINM = @COD" _
            & " SET @VALOR = @VALOR + @VARIACIONES" _
            & " RETURN @VALOR" _
            & " END ", "", False, True)
            ' FN_INM_AMORTIZADO is the DOTACIONES sum plus ACUINM_0 to ACUINM_50, so it relies on
            ' the 51 columns added by Version_357_358.
            SQL = "FN_INM_AMORTIZADO"
            Datos.Sql("IF EXISTS (SELECT NAME FROM SYSOBJECTS WHERE NAME = '" & SQL & "' AND TYPE = 'FN') DROP FUNCTION " & SQL, "", False, True)
            Datos.Sql("CREATE FUNCTION " & SQL & " (@COD VARCHAR(15)) RETURNS DECIMAL(16,2) " _
            & " AS  " _
            & " BEGIN  " _
            & " DECLARE @VALOR DECIMAL(16,2)" _
            & " SELECT @VALOR = IMPINM_1+IMPINM_2+IMPINM_3+IMPINM_4+IMPINM_5+IMPINM_6+IMPINM_7+IMPINM_8+IMPINM_9+IMPINM_10" _
            & " +IMPINM_11+IMPINM_12+IMPINM_13+IMPINM_14+IMPINM_15+IMPINM_16+IMPINM_17+IMPINM_18+IMPINM_19+IMPINM_20" _
            & " +IMPINM_21+IMPINM_22+IMPINM_23+IMPINM_24+IMPINM_25+IMPINM_26+IMPINM_27+IMPINM_28+IMPINM_29+IMPINM_30" _
            & " +IMPINM_31+IMPINM_32+IMPINM_33+IMPINM_34+IMPINM_35+IMPINM_36+IMPINM_37+IMPINM_38+IMPINM_39+IMPINM_40" _
            & " +IMPINM_41+IMPINM_42+IMPINM_43+IMPINM_44+IMPINM_45+IMPINM_46+IMPINM_47+IMPINM_48+IMPINM_49+IMPINM_50" _
            & " +ACUINM_0 +ACUINM_1+ACUINM_2+ACUINM_3+ACUINM_4+ACUINM_5+ACUINM_6+ACUINM_7+ACUINM_8+ACUINM_9+ACUINM_10" _
            & " +ACUINM_11+ACUINM_12+ACUINM_13+ACUINM_14+ACUINM_15+ACUINM_16+ACUINM_17+ACUINM_18+ACUINM_19+ACUINM_20" _
            & " +ACUINM_21+ACUINM_22+ACUINM_23+ACUINM_24+ACUINM_25+ACUINM_26+ACUINM_27+ACUINM_28+ACUINM_29+ACUINM_30" _
            & " +ACUINM_31+ACUINM_32+ACUINM_33+ACUINM_34+ACUINM_35+ACUINM_36+ACUINM_37+ACUINM_38+ACUINM_39+ACUINM_40" _
            & " +ACUINM_41+ACUINM_42+ACUINM_43+ACUINM_44+ACUINM_45+ACUINM_46+ACUINM_47+ACUINM_48+ACUINM_49+ACUINM_50" _
            & " FROM INM WHERE CODINM = @COD" _
            & " RETURN @VALOR" _
            & " END ", "", False, True)
        End If

        MiVersion = MV
        Datos.Sql("UPDATE VERSION SET VER = '" & MV & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & MV & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Expects MiVersion to end in 357. It replaces INM's IMPINM_0 column with the 51 columns
    ''' ACUINM_0 to ACUINM_50, carrying the IMPINM_0 values into ACUINM_0.
    ''' </summary>
    Sub Version_357_358()
        Dim MV As String, MV1 As Integer
        Dim SQL As String, i As Integer, iDS As DataSet
        Dim Copiado As Boolean
        MV1 = CInt(Val(Mid(MiVersion, 3, 3)) + 1)
        MV = Mid(MiVersion, 1, 2) & Format(MV1, "000")
        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & MV & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MV & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then
            On Error Resume Next
        End If
        ' The loop runs from 0 to 50 inclusive, so it adds 51 columns. On SQL Server, DEFAULT 0
        ' fills existing rows. The other branch has no default, so each ADD is followed by an
        ' UPDATE that turns NULLs into 0.
        For i = 0 To 50
            If SqlServer = True Then
                SQL = "ALTER TABLE INM ADD ACUINM_" & i & " DECIMAL NOT NULL DEFAULT 0"
                Datos.Sql(Arregla_Sql(SQL), "", False, True)
            Else
                SQL = "ALTER TABLE INM ADD ACUINM_" & i & " DECIMAL NOT NULL"
                Datos.Sql(Arregla_Sql(SQL), "", False, True)
                Datos.Sql("UPDATE INM SET ACUINM_" & i & " = 0 WHERE ACUINM_" & i & " IS NULL", "", False, True)
            End If
        Next
        ' IMPINM_0 NULLs become 0 first, so the copy below never puts NULL into the NOT NULL
        ' ACUINM_0.
        Datos.Sql("UPDATE INM SET IMPINM_0 = 0 WHERE IMPINM_0 IS NULL", "", False, True)
        ' Copiado is passed where the other calls pass False. IMPINM_0 is dropped only if Copiado
        ' is True after this call, so the old column stays unless the copy is reported as done.
        Datos.Sql("UPDATE INM SET ACUINM_0 = IMPINM_0", "", Copiado, True)
        If Copiado Then
            ' SQL Server refuses to drop a column that still has a default constraint bound to it.
            ' The code therefore looks up a constraint on INM whose name contains IMPINM_0 and
            ' drops the first match before dropping the column.
            If SqlServer = True Then
                iDS = Datos.Sel("SELECT NAME FROM SYSOBJECTS WHERE PARENT_OBJ = OBJECT_ID('INM') AND NAME LIKE '%IMPINM_0%'", "", "", False, False, "", "", False)
                If iDS.Tables(0).Rows.Count > 0 Then
                    Datos.Sql("ALTER TABLE INM DROP CONSTRAINT " & iDS.Tables(0).Rows(0).Item(0), "", False, True)
                End If
            End If
            ' Passes through Arregla_Sql for both engines, after the SQL Server-only constraint
            ' removal above.
            SQL = "ALTER TABLE INM DROP COLUMN IMPINM_0"
            Datos.Sql(Arregla_Sql(SQL), "", False, True)
        End If
        ' MiVersion advances even when Copiado was False and IMPINM_0 was kept.
        MiVersion = MV
        Datos.Sql("UPDATE VERSION SET VER = '" & MV & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & MV & " actualizada"
        Application.DoEvents()
    End Sub

End Class
