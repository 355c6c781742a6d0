Option Explicit On
Partial Module Version8
  ''' <summary>
  ''' Upgrade step that rebuilds the bound defaults (CREATE DEFAULT objects attached with
  ''' sp_bindefault). It clears the old margin defaults on ART, creates every default it needs, then
  ''' binds them column by column. The order matters: constraints and bindings come off before their
  ''' defaults are dropped, and every default exists before anything binds to it.
  ''' </summary>
  Private Sub Valores_Defecto()
    ' L is a Short counter reused by every loop in this method: 1 to 6 for the margins, 0 to 9 for
    ' the LT columns of ART and of CLI and PRO, 1 to 20 for the numbered families, and 1 to 14 for
    ' PRE. Each For statement sets its own start value, so no loop depends on where the previous
    ' one stopped. Joined with & it gives unpadded digits, and Format(L, "00") is used wherever a
    ' two-digit suffix is needed.
    Dim L As Short
    ' Tabla holds the complete SQL text of the next statement, whatever its name suggests. That
    ' text can be a catalog query, an ALTER TABLE, a DROP or CREATE DEFAULT, or an SP_BINDEFAULT
    ' or SP_UNBINDEFAULT call. It is overwritten before every Datos.Sql or Datos.Sel call, and
    ' every table and column name is written straight into the text.
    Dim Tabla As String
    ' Sub_Tabla is the second argument of every Datos call. It is set to an empty string before
    ' each call, and no statement in this method gives it any other value.
    Dim Sub_Tabla As String
    ' Ignora and Reg_Ctr are the two flag variables passed to Datos.Sql, and each is reassigned
    ' just before the call that uses it. In the Datos.Sel lookups, whichever of the two holds
    ' False at that point goes in the fifth position.
    Dim Ignora As Boolean
    ' Nulo is passed in only three places: the ART constraint drops, the six SP_UNBINDEFAULT calls
    ' on the ART margin columns, and the six margin binds that close the ART block.
    Dim Nulo As Boolean
    ' RsT1 takes the result of each catalog lookup and is replaced by the next one. Only Tables(0)
    ' is read. Its row count decides whether a default is created, and in the constraint loop its
    ' first column supplies each constraint name.
    Dim RsT1 As DataSet
    Dim Reg_Ctr As Boolean
    ' Respuesta gates the ART, ARA and PRM bind blocks. It is set back to True before each of
    ' those checks, and only a positive replacement check turns it False.
    Dim Respuesta As Boolean
    ' Margen holds one margin parameter at a time, after commas have become dots. Its text is
    ' copied straight into a CREATE DEFAULT statement, so only values that pass the numeric test
    ' below reach SQL.
    Dim Margen As String
    ' Valor is passed to every Datos.Sel call in this method and is reset to an empty string
    ' before each one.
    Dim Valor As Object

    ' A bound default cannot be bound to a column that already has a DEFAULT constraint, so any
    ' such constraint on a margin column must be dropped first. PARENT_OBJ = OBJECT_ID('ART')
    ' limits the search to constraints owned by ART. Standalone CREATE DEFAULT objects also have
    ' XTYPE 'D' but no parent table, so the DEF_* objects are not picked up here.
    Tabla = "SELECT NAME FROM SYSOBJECTS WHERE XTYPE = 'D' AND PARENT_OBJ = OBJECT_ID('ART') AND NAME LIKE '%MG%ART%'"
    ' The LIKE pattern matches any name that has MG somewhere before ART. Every default constraint
    ' on ART whose name has that shape is therefore dropped, not only constraints on MG1ART to
    ' MG6ART. A default constraint on ART named without MG before ART is left in place.
    Sub_Tabla = ""
    Ignora = False
    Valor = ""
    ' Every catalog lookup in this method calls Datos.Sel with the same arguments: the query,
    ' Sub_Tabla, an empty string, False, a flag variable holding False, Valor, an empty string and
    ' False. Only the query text changes from one lookup to the next.
    RsT1 = Datos.Sel(Tabla, Sub_Tabla, "", False, Ignora, Valor, "", False)
    ' No row means ART has no margin constraints, so this step does nothing and the unbinds below
    ' still run.
    If RsT1.Tables(0).Rows.Count > 0 Then
      ' All constraint names are read into RsT1 before the first drop runs, so dropping one
      ' constraint does not disturb the loop over the rest. Example: two matching rows give two
      ' ALTER TABLE ART DROP CONSTRAINT statements, sent in the order the catalog returned them.
      For Each Fila As DataRow In RsT1.Tables(0).Rows
        ' The constraint name comes from the catalog, not from a literal. Doubling any closing
        ' bracket keeps it a valid bracketed identifier, so a name containing "]" still produces
        ' one well-formed statement.
        Tabla = "ALTER TABLE ART DROP CONSTRAINT [" & Replace(CStr(Fila.Item(0)), "]", "]]") & "]"
        Sub_Tabla = ""
        Ignora = False
        ' Nulo is never assigned in this method, so it starts as Boolean False. These calls pass
        ' Nulo and Ignora, not the False/True pair used by most other calls.
        Datos.Sql(Tabla, Sub_Tabla, Nulo, Ignora)
      Next
    End If
    ' SQL Server refuses DROP DEFAULT while the default is still bound to any column. Each margin
    ' column therefore has to be unbound before the DEF_MARGEN drops below can succeed.
    Tabla = "EXEC SP_UNBINDEFAULT 'ART.MG1ART'"
    ' Sub_Tabla and Ignora are reset before each unbind, even though neither changes across these
    ' six calls. Each block therefore sets everything it passes, and any one block can be moved or
    ' removed without changing what the others send.
    Sub_Tabla = ""
    Ignora = False
    Datos.Sql(Tabla, Sub_Tabla, Nulo, Ignora)
    ' These unbinds have no IF EXISTS test, unlike the DROP DEFAULT statements below. Each one is
    ' sent whether or not the column currently has a bound default, and what happens in the
    ' unbound case is left to SP_UNBINDEFAULT and Datos.Sql.
    Tabla = "EXEC SP_UNBINDEFAULT 'ART.MG2ART'"
    Sub_Tabla = ""
    Ignora = False
    Datos.Sql(Tabla, Sub_Tabla, Nulo, Ignora)
    Tabla = "EXEC SP_UNBINDEFAULT 'ART.MG3ART'"
    Sub_Tabla = ""
    Ignora = False
    Datos.Sql(Tabla, Sub_Tabla, Nulo, Ignora)
    Tabla = "EXEC SP_UNBINDEFAULT 'ART.MG4ART'"
    Sub_Tabla = ""
    Ignora = False
    Datos.Sql(Tabla, Sub_Tabla, Nulo, Ignora)
    ' The column digit is the only difference between these six blocks. MG1ART to MG6ART are the
    ' same columns that the ART block later rebinds to DEF_MARGEN1 to DEF_MARGEN6, digit for
    ' digit.
    Tabla = "EXEC SP_UNBINDEFAULT 'ART.MG5ART'"
    Sub_Tabla = ""
    Ignora = False
    Datos.Sql(Tabla, Sub_Tabla, Nulo, Ignora)
    Tabla = "EXEC SP_UNBINDEFAULT 'ART.MG6ART'"
    Sub_Tabla = ""
    Ignora = False
    Datos.Sql(Tabla, Sub_Tabla, Nulo, Ignora)
    ' Each drop is wrapped in IF EXISTS, so it does nothing on a database that never had that
    ' default. DEF_MARGEN (no digit) is dropped as well, although only DEF_MARGEN1 to DEF_MARGEN6
    ' are recreated.
    Tabla = "IF EXISTS (SELECT NAME FROM SYSOBJECTS WHERE NAME = 'DEF_MARGEN' AND TYPE = 'D') DROP DEFAULT DEF_MARGEN"
    Sub_Tabla = ""
    Ignora = False
    Reg_Ctr = True
    ' Every call sets the flags it passes immediately beforehand, so nothing left over from an
    ' earlier call reaches the next one.
    Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    ' The unbinds above release each DEF_MARGEN default only from the MGnART columns of ART. The
    ' IF EXISTS test looks the name up across the whole database, with no table filter.
    Tabla = "IF EXISTS (SELECT NAME FROM SYSOBJECTS WHERE NAME = 'DEF_MARGEN1' AND TYPE = 'D') DROP DEFAULT DEF_MARGEN1"
    Sub_Tabla = ""
    ' Throughout this method the two flags swap places between calls, but the values that reach
    ' Datos.Sql are the same every time: False as third argument, True as fourth. Keep that pair
    ' if one of these calls is edited.
    Reg_Ctr = False
    Ignora = True
    Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
    ' In SYSOBJECTS, TYPE = 'D' covers both standalone defaults and DEFAULT constraints. A
    ' constraint that happened to be named DEF_MARGEN2 would also satisfy this test and lead to
    ' the DROP DEFAULT being sent.
    Tabla = "IF EXISTS (SELECT NAME FROM SYSOBJECTS WHERE NAME = 'DEF_MARGEN2' AND TYPE = 'D') DROP DEFAULT DEF_MARGEN2"
    Sub_Tabla = ""
    Ignora = False
    Reg_Ctr = True
    Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    Tabla = "IF EXISTS (SELECT NAME FROM SYSOBJECTS WHERE NAME = 'DEF_MARGEN3' AND TYPE = 'D') DROP DEFAULT DEF_MARGEN3"
    Sub_Tabla = ""
    Reg_Ctr = False
    Ignora = True
    Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
    Tabla = "IF EXISTS (SELECT NAME FROM SYSOBJECTS WHERE NAME = 'DEF_MARGEN4' AND TYPE = 'D') DROP DEFAULT DEF_MARGEN4"
    Sub_Tabla = ""
    Ignora = False
    Reg_Ctr = True
    Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    Tabla = "IF EXISTS (SELECT NAME FROM SYSOBJECTS WHERE NAME = 'DEF_MARGEN5' AND TYPE = 'D') DROP DEFAULT DEF_MARGEN5"
    Sub_Tabla = ""
    Reg_Ctr = False
    Ignora = True
    Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
    ' DEF_MARGEN6 is the last of the drops. From here until the loop below recreates them, none of
    ' DEF_MARGEN1 to DEF_MARGEN6 exists, and the ART margin columns have no bound default.
    Tabla = "IF EXISTS (SELECT NAME FROM SYSOBJECTS WHERE NAME = 'DEF_MARGEN6' AND TYPE = 'D') DROP DEFAULT DEF_MARGEN6"
    Sub_Tabla = ""
    Ignora = False
    Reg_Ctr = True
    Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    ' Recreates DEF_MARGEN1 to DEF_MARGEN6 from the parameters DEFMG1ART to DEFMG6ART. A margin is
    ' only created when its parameter passes both checks below; a blank or non-numeric parameter
    ' leaves that DEF_MARGEN absent, and the matching bind further down then names a default that
    ' does not exist.
    For L = 1 To 6
      ' Commas become dots so the value is written into the SQL text with a dot as decimal
      ' separator. Example: a parameter of "12,5" gives Margen = "12.5".
      Margen = Cadena(Replace(Par("DEFMG" & L & "ART"), ",", "."))
      ' VB's And does not short-circuit, so Nada is called even when IsNumeric has already
      ' returned False. Both tests must agree before a margin default is created. Example: a
      ' parameter of "abc" fails IsNumeric, so no CREATE is sent for that L.
      If IsNumeric(Margen) And Not Nada(Margen, False) Then
        ' Example: L = 3 with Margen "12.5" gives CREATE DEFAULT DEF_MARGEN3 AS '12.5'. The value
        ' is a quoted literal, and SQL Server converts it to the type of the column it is later
        ' bound to.
        Tabla = "CREATE DEFAULT DEF_MARGEN" & L & " AS '" & Margen & "'"
        Sub_Tabla = ""
        Reg_Ctr = False
        Ignora = True
        ' Each pass creates at most one default. If all six parameters pass, DEF_MARGEN1 to
        ' DEF_MARGEN6 all exist afterwards. If only DEFMG2ART passes, DEF_MARGEN2 is the only
        ' margin default created.
        Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
      End If
    Next L
    ' Avisa_Error is set only after the drops and the margin loop, so it applies to every
    ' statement from here to the end of the method and to none of those before.
    Avisa_Error = True
    ' Only DEF_CERO is looked up, but the block below creates DEF_CERO, DEF_BLANCO and DEF_P
    ' together. If DEF_CERO exists, none of the three is created, even when DEF_BLANCO or DEF_P is
    ' absent.
    Tabla = "SELECT NAME FROM SYSOBJECTS WHERE NAME = 'DEF_CERO' AND XTYPE = 'D'"
    Sub_Tabla = ""
    Ignora = False
    Valor = ""
    ' XTYPE 'D' also covers DEFAULT constraints, and this query has no PARENT_OBJ filter. Any
    ' default object named DEF_CERO, standalone or constraint, therefore counts as present and
    ' skips the whole creation block.
    RsT1 = Datos.Sel(Tabla, Sub_Tabla, "", False, Ignora, Valor, "", False)
    ' CREATE DEFAULT fails on an existing name, so each create below is guarded by a lookup. This
    ' lets the step run again on a database that already has these objects.
    If RsT1.Tables(0).Rows.Count = 0 Then
      ' DEF_CERO is bound to more columns than any other default here. It covers the numbered
      ' DDCTC, DDPTC, ARACO, DORTC and DORTE families, the M01 to M06 groups, the PRE loop, and
      ' most of the amount columns of ART, ARA, CAR, CPR and the header and line tables.
      Tabla = "CREATE DEFAULT DEF_CERO AS '0'"
      Sub_Tabla = ""
      Ignora = False
      Reg_Ctr = True
      Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
      ' An empty-string default for character columns. Inserts that omit the column get '' instead
      ' of NULL.
      Tabla = "CREATE DEFAULT DEF_BLANCO AS ''"
      ' DEF_BLANCO is bound to DESART, CATART, EANART and CO1ART, to the LT columns of ART, CLI
      ' and PRO, to NRE, SRE, VDL and LOT, and to LOCARA and BCECLI.
      Sub_Tabla = ""
      Reg_Ctr = False
      Ignora = True
      Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
      ' DEF_P is bound to only eight columns, the EST column of each of the eight header tables.
      Tabla = "CREATE DEFAULT DEF_P AS 'P'"
      Sub_Tabla = ""
      Ignora = False
      Reg_Ctr = True
      Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    End If
    ' From here on, each default has its own existence check, so each one is created independently
    ' of the others.
    Tabla = "SELECT NAME FROM SYSOBJECTS WHERE NAME = 'DEF_U' AND XTYPE = 'D'"
    Sub_Tabla = ""
    Reg_Ctr = False
    Valor = ""
    ' Each remaining lookup has its own If. A default found by name is left as it is, even if its
    ' definition differs from what the CREATE would produce. Example: an existing DEF_U defined
    ' with another value keeps that value, and MEDART is bound to it unchanged.
    RsT1 = Datos.Sel(Tabla, Sub_Tabla, "", False, Reg_Ctr, Valor, "", False)
    If RsT1.Tables(0).Rows.Count = 0 Then
      ' DEF_U is bound to one column only, ART.MEDART.
      Tabla = "CREATE DEFAULT DEF_U AS 'U'"
      Sub_Tabla = ""
      Reg_Ctr = False
      Ignora = True
      Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
    End If
    Tabla = "SELECT NAME FROM SYSOBJECTS WHERE NAME = 'DEF_UNO' AND XTYPE = 'D'"
    Sub_Tabla = ""
    Ignora = False
    Valor = ""
    RsT1 = Datos.Sel(Tabla, Sub_Tabla, "", False, Ignora, Valor, "", False)
    If RsT1.Tables(0).Rows.Count = 0 Then
      ' DEF_UNO supplies 1 to six ART count and unit columns, to the UNI column of the eight line
      ' tables, and to DIE, AGE and FPA on the eight header tables.
      Tabla = "CREATE DEFAULT DEF_UNO AS '1'"
      Sub_Tabla = ""
      Ignora = False
      Reg_Ctr = True
      Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    End If
    Tabla = "SELECT NAME FROM SYSOBJECTS WHERE NAME = 'DEF_S' AND XTYPE = 'D'"
    Sub_Tabla = ""
    Reg_Ctr = False
    Valor = ""
    RsT1 = Datos.Sel(Tabla, Sub_Tabla, "", False, Reg_Ctr, Valor, "", False)
    If RsT1.Tables(0).Rows.Count = 0 Then
      ' DEF_S is bound to five ART columns, to DCO.PARDCO and DCO.ESTDCO, and, only when
      ' Empresa("MORA") is true, to three ARA columns.
      Tabla = "CREATE DEFAULT DEF_S AS 'S'"
      Sub_Tabla = ""
      Reg_Ctr = False
      Ignora = True
      Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
    End If
    Tabla = "SELECT NAME FROM SYSOBJECTS WHERE NAME = 'DEF_X' AND XTYPE = 'D'"
    Sub_Tabla = ""
    Ignora = False
    Valor = ""
    RsT1 = Datos.Sel(Tabla, Sub_Tabla, "", False, Ignora, Valor, "", False)
    If RsT1.Tables(0).Rows.Count = 0 Then
      ' DEF_X is bound to exactly two columns, COB.ESTCCOB and PAG.ESTCPAG.
      Tabla = "CREATE DEFAULT DEF_X AS 'X'"
      Sub_Tabla = ""
      Ignora = False
      Reg_Ctr = True
      Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    End If
    Tabla = "SELECT NAME FROM SYSOBJECTS WHERE NAME = 'DEF_N' AND XTYPE = 'D'"
    Sub_Tabla = ""
    Reg_Ctr = False
    Valor = ""
    RsT1 = Datos.Sel(Tabla, Sub_Tabla, "", False, Reg_Ctr, Valor, "", False)
    If RsT1.Tables(0).Rows.Count = 0 Then
      ' DEF_N is bound to ISNART and ESTART, to the IMSON, SUSON and EMSON columns of the header
      ' tables, and to PUNDAS, BLQINM, BLQEMAE and SGACAR. It also covers the BLQ and ADE columns
      ' of CLI, the three BLQ columns of ART and BLQPRO.
      Tabla = "CREATE DEFAULT DEF_N AS 'N'"
      Sub_Tabla = ""
      Reg_Ctr = False
      Ignora = True
      Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
    End If
    Tabla = "SELECT NAME FROM SYSOBJECTS WHERE NAME = 'DEF_A' AND XTYPE = 'D'"
    Sub_Tabla = ""
    Ignora = False
    Valor = ""
    RsT1 = Datos.Sel(Tabla, Sub_Tabla, "", False, Ignora, Valor, "", False)
    If RsT1.Tables(0).Rows.Count = 0 Then
      ' DEF_A is bound to one column only, DIE.ESTDIE.
      Tabla = "CREATE DEFAULT DEF_A AS 'A'"
      Sub_Tabla = ""
      Ignora = False
      Reg_Ctr = True
      Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    End If
    ' The defaults 000, 0000 and 00000 are quoted strings. Bound to a character column they keep
    ' their leading zeros; bound to a numeric column they become 0.
    Tabla = "SELECT NAME FROM SYSOBJECTS WHERE NAME = 'DEF_3CEROS' AND XTYPE = 'D'"
    Sub_Tabla = ""
    Reg_Ctr = False
    Valor = ""
    RsT1 = Datos.Sel(Tabla, Sub_Tabla, "", False, Reg_Ctr, Valor, "", False)
    If RsT1.Tables(0).Rows.Count = 0 Then
      Tabla = "CREATE DEFAULT DEF_3CEROS AS '000'"
      Sub_Tabla = ""
      Reg_Ctr = False
      Ignora = True
      Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
    End If
    Tabla = "SELECT NAME FROM SYSOBJECTS WHERE NAME = 'DEF_4CEROS' AND XTYPE = 'D'"
    Sub_Tabla = ""
    Ignora = False
    Valor = ""
    RsT1 = Datos.Sel(Tabla, Sub_Tabla, "", False, Ignora, Valor, "", False)
    If RsT1.Tables(0).Rows.Count = 0 Then
      ' DEF_4CEROS is bound to three columns: CAR.ENTCAR, CPR.ENTCPR and CLI.ENTCLI.
      Tabla = "CREATE DEFAULT DEF_4CEROS AS '0000'"
      Sub_Tabla = ""
      Ignora = False
      Reg_Ctr = True
      Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    End If
    Tabla = "SELECT NAME FROM SYSOBJECTS WHERE NAME = 'DEF_5CEROS' AND XTYPE = 'D'"
    Sub_Tabla = ""
    Reg_Ctr = False
    Valor = ""
    RsT1 = Datos.Sel(Tabla, Sub_Tabla, "", False, Reg_Ctr, Valor, "", False)
    If RsT1.Tables(0).Rows.Count = 0 Then
      ' DEF_5CEROS is bound to the two DHO columns near the end of this method.
      Tabla = "CREATE DEFAULT DEF_5CEROS AS '00000'"
      Sub_Tabla = ""
      Reg_Ctr = False
      Ignora = True
      Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
    End If
    ' Respuesta starts True on each use and only turns False when table replacement is on and this
    ' table is one being replaced. A False value skips the whole block of binds for that table.
    Respuesta = True
    ' The ART, ARA and PRM blocks check Haz_Susti_Tablas before asking Se_Sustituye_Tabla. The
    ' CLI, PRO, DIE, CLN and MAE binds ask Se_Sustituye_Tabla directly, whatever Haz_Susti_Tablas
    ' says.
    If Haz_Susti_Tablas Then
      ' Example: with Haz_Susti_Tablas False, Se_Sustituye_Tabla is never called here and the ART
      ' binds run. With it True, they run only when Se_Sustituye_Tabla("ART") returns False.
      If Se_Sustituye_Tabla("ART") Then Respuesta = False
    End If
    If Respuesta Then
      ' Binds for the ART columns. Every default named here has been created or confirmed above,
      ' except DEF_MARGEN1 to DEF_MARGEN6, which depend on their parameters.
      Tabla = "exec SP_BINDEFAULT DEF_BLANCO,'ART.DESART'"
      ' Every bind comes after the whole creation section. A bind moved above that section could
      ' name a default that does not yet exist on a fresh database.
      Sub_Tabla = ""
      Ignora = False
      Reg_Ctr = True
      Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
      ' INVART, DTCART, DTPART, TARART and IMPART all take DEF_S. New rows that omit these five
      ' columns get 'S' in each of them.
      Tabla = "exec SP_BINDEFAULT DEF_S,'ART.INVART'"
      Sub_Tabla = ""
      Reg_Ctr = False
      Ignora = True
      Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
      Tabla = "exec SP_BINDEFAULT DEF_U,'ART.MEDART'"
      Sub_Tabla = ""
      Ignora = False
      Reg_Ctr = True
      Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
      Tabla = "exec SP_BINDEFAULT DEF_S,'ART.DTCART'"
      Sub_Tabla = ""
      Reg_Ctr = False
      Ignora = True
      Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
      Tabla = "exec SP_BINDEFAULT DEF_S,'ART.DTPART'"
      Sub_Tabla = ""
      Ignora = False
      Reg_Ctr = True
      Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
      Tabla = "exec SP_BINDEFAULT DEF_S,'ART.TARART'"
      Sub_Tabla = ""
      Reg_Ctr = False
      Ignora = True
      Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
      Tabla = "exec SP_BINDEFAULT DEF_S,'ART.IMPART'"
      Sub_Tabla = ""
      Ignora = False
      Reg_Ctr = True
      Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
      ' CATART, EANART and CO1ART join DESART on the blank default. Rows inserted without them get
      ' an empty string rather than NULL.
      Tabla = "exec SP_BINDEFAULT DEF_BLANCO,'ART.CATART'"
      Sub_Tabla = ""
      Reg_Ctr = False
      Ignora = True
      Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
      Tabla = "exec SP_BINDEFAULT DEF_BLANCO,'ART.EANART'"
      Sub_Tabla = ""
      Ignora = False
      Reg_Ctr = True
      Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
      Tabla = "exec SP_BINDEFAULT DEF_BLANCO,'ART.CO1ART'"
      Sub_Tabla = ""
      Reg_Ctr = False
      Ignora = True
      Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
      ' ISNART and ESTART both take DEF_N, so inserts that omit them store 'N'.
      Tabla = "exec SP_BINDEFAULT DEF_N,'ART.ISNART'"
      Sub_Tabla = ""
      Ignora = False
      Reg_Ctr = True
      Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
      Tabla = "exec SP_BINDEFAULT DEF_N,'ART.ESTART'"
      Sub_Tabla = ""
      Reg_Ctr = False
      Ignora = True
      Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
      ' Ten columns, LT0ART to LT9ART, all get the blank default. Example: L = 4 gives
      ' 'ART.LT4ART'.
      For L = 0 To 9
        ' L is joined without Format here, so the suffix is a single digit from 0 to 9. That gives
        ' LT0ART to LT9ART, unlike the two-digit names built with Format(L, "00") in the DDCTC and
        ' PRE loops.
        Tabla = "exec SP_BINDEFAULT DEF_BLANCO,'ART.LT" & L & "ART'"
        Sub_Tabla = ""
        Ignora = False
        Reg_Ctr = True
        Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
      Next
      ' Count and unit columns default to 1 rather than 0.
      Tabla = "exec SP_BINDEFAULT DEF_UNO,'ART.DENUNMART'"
      Sub_Tabla = ""
      Reg_Ctr = False
      Ignora = True
      Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
      ' Six ART columns take DEF_UNO: DENUNMART, UNCART, UNPART, UNMART, IVAART and FAMART.
      Tabla = "exec SP_BINDEFAULT DEF_UNO,'ART.UNCART'"
      Sub_Tabla = ""
      Ignora = False
      Reg_Ctr = True
      Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
      Tabla = "exec SP_BINDEFAULT DEF_UNO,'ART.UNPART'"
      Sub_Tabla = ""
      Reg_Ctr = False
      Ignora = True
      Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
      Tabla = "exec SP_BINDEFAULT DEF_UNO,'ART.UNMART'"
      Sub_Tabla = ""
      Ignora = False
      Reg_Ctr = True
      Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
      Tabla = "exec SP_BINDEFAULT DEF_UNO,'ART.IVAART'"
      Sub_Tabla = ""
      Reg_Ctr = False
      Ignora = True
      Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
      Tabla = "exec SP_BINDEFAULT DEF_UNO,'ART.FAMART'"
      Sub_Tabla = ""
      Ignora = False
      Reg_Ctr = True
      Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
      ' Quantity, price and accumulator columns of ART default to 0.
      Tabla = "exec SP_BINDEFAULT DEF_CERO,'ART.HORART'"
      ' Fourteen ART columns, HORART through TCAART, are bound to DEF_CERO, one statement each and
      ' in no required order, because each statement touches a single column.
      Sub_Tabla = ""
      Reg_Ctr = False
      Ignora = True
      Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
      Tabla = "exec SP_BINDEFAULT DEF_CERO,'ART.UC1ART'"
      Sub_Tabla = ""
      Ignora = False
      Reg_Ctr = True
      Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
      Tabla = "exec SP_BINDEFAULT DEF_CERO,'ART.PSCART'"
      Sub_Tabla = ""
      Reg_Ctr = False
      Ignora = True
      Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
      Tabla = "exec SP_BINDEFAULT DEF_CERO,'ART.PSPART'"
      Sub_Tabla = ""
      Ignora = False
      Reg_Ctr = True
      Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
      Tabla = "exec SP_BINDEFAULT DEF_CERO,'ART.UPVART'"
      Sub_Tabla = ""
      Reg_Ctr = False
      Ignora = True
      Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
      Tabla = "exec SP_BINDEFAULT DEF_CERO,'ART.PMVART'"
      Sub_Tabla = ""
      Ignora = False
      Reg_Ctr = True
      Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
      Tabla = "exec SP_BINDEFAULT DEF_CERO,'ART.UPCART'"
      Sub_Tabla = ""
      Reg_Ctr = False
      Ignora = True
      Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
      Tabla = "exec SP_BINDEFAULT DEF_CERO,'ART.PMCART'"
      Sub_Tabla = ""
      Ignora = False
      Reg_Ctr = True
      Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
      Tabla = "exec SP_BINDEFAULT DEF_CERO,'ART.SALART'"
      Sub_Tabla = ""
      Reg_Ctr = False
      Ignora = True
      Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
      Tabla = "exec SP_BINDEFAULT DEF_CERO,'ART.ENTART'"
      Sub_Tabla = ""
      Ignora = False
      Reg_Ctr = True
      Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
      Tabla = "exec SP_BINDEFAULT DEF_CERO,'ART.UVAART'"
      Sub_Tabla = ""
      Reg_Ctr = False
      Ignora = True
      Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
      Tabla = "exec SP_BINDEFAULT DEF_CERO,'ART.TVAART'"
      Sub_Tabla = ""
      Ignora = False
      Reg_Ctr = True
      Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
      Tabla = "exec SP_BINDEFAULT DEF_CERO,'ART.UCAART'"
      Sub_Tabla = ""
      Reg_Ctr = False
      Ignora = True
      Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
      Tabla = "exec SP_BINDEFAULT DEF_CERO,'ART.TCAART'"
      Sub_Tabla = ""
      Ignora = False
      Reg_Ctr = True
      Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
      ' Margin binds are the last ART step, after DEF_MARGEN1 to DEF_MARGEN6 were dropped and
      ' possibly recreated above. Any margin whose parameter was blank or non-numeric has no
      ' default at this point.
      Tabla = "exec SP_BINDEFAULT DEF_MARGEN1,'ART.MG1ART'"
      ' Each MGnART column is paired with the DEF_MARGEN of the same digit, which reverses the six
      ' unbinds sent at the start of the method. Example: MG4ART gets DEF_MARGEN4, whose value
      ' came from the DEFMG4ART parameter.
      Sub_Tabla = ""
      Ignora = False
      Datos.Sql(Tabla, Sub_Tabla, Nulo, Ignora)
      Tabla = "exec SP_BINDEFAULT DEF_MARGEN2,'ART.MG2ART'"
      Sub_Tabla = ""
      Ignora = False
      Datos.Sql(Tabla, Sub_Tabla, Nulo, Ignora)
      Tabla = "exec SP_BINDEFAULT DEF_MARGEN3,'ART.MG3ART'"
      Sub_Tabla = ""
      Ignora = False
      Datos.Sql(Tabla, Sub_Tabla, Nulo, Ignora)
      Tabla = "exec SP_BINDEFAULT DEF_MARGEN4,'ART.MG4ART'"
      Sub_Tabla = ""
      Ignora = False
      Datos.Sql(Tabla, Sub_Tabla, Nulo, Ignora)
      Tabla = "exec SP_BINDEFAULT DEF_MARGEN5,'ART.MG5ART'"
      Sub_Tabla = ""
      Ignora = False
      Datos.Sql(Tabla, Sub_Tabla, Nulo, Ignora)
      Tabla = "exec SP_BINDEFAULT DEF_MARGEN6,'ART.MG6ART'"
      Sub_Tabla = ""
      Ignora = False
      Datos.Sql(Tabla, Sub_Tabla, Nulo, Ignora)
    End If
    ' One loop handles the ten blank-defaulted LT columns of both CLI and PRO. Example: L = 0
    ' binds 'CLI.LT0CLI' and 'PRO.LT0PRO'. Each table is checked for replacement on every pass, so
    ' a table being replaced gets none of its ten binds.
    For L = 0 To 9
      ' Se_Sustituye_Tabla is called twenty times in this loop, ten times for CLI and ten for PRO.
      ' If its answer for a table changed partway through, only some of that table's LT columns
      ' would be bound.
      If Not Se_Sustituye_Tabla("CLI") Then
        Tabla = "exec SP_BINDEFAULT DEF_BLANCO,'CLI.LT" & L & "CLI'"
        Sub_Tabla = ""
        Ignora = False
        Reg_Ctr = True
        Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
      End If
      If Not Se_Sustituye_Tabla("PRO") Then
        Tabla = "exec SP_BINDEFAULT DEF_BLANCO,'PRO.LT" & L & "PRO'"
        Sub_Tabla = ""
        Reg_Ctr = False
        Ignora = True
        Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
      End If
    Next L
    ' DIE is checked for replacement directly, without looking at Haz_Susti_Tablas.
    If Not Se_Sustituye_Tabla("DIE") Then
      ' ESTDIE is the only column bound to DEF_A, so a DIE row inserted without it gets 'A'.
      Tabla = "exec SP_BINDEFAULT DEF_A,'DIE.ESTDIE'"
      Sub_Tabla = ""
      Ignora = False
      Reg_Ctr = True
      Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    End If
    ' L runs from 1 to 20 and is formatted with two digits, so names run from 01 to 20. Example: L
    ' = 7 gives 'DDCTC.C07DDCTC' and 'ARACO.PC07ARACO'. Each pass binds 13 columns, 260 in all,
    ' with no replacement check.
    For L = 1 To 20
      ' DDCTC gets four numbered families (C, S, A, SS) while DDPTC gets only two (C, S). Add a
      ' new family to each table separately.
      Tabla = "exec SP_BINDEFAULT DEF_CERO,'DDCTC.C" & Format(L, "00") & "DDCTC'"
      ' Format(L, "00") pads single digits: L = 1 gives "01", and L = 20 gives "20". L never
      ' passes 20, so every suffix is exactly two digits and no name ever gets three.
      Sub_Tabla = ""
      Reg_Ctr = False
      Ignora = True
      Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
      ' Within one pass the four DDCTC families are bound in the order C, S, A, SS, all with the
      ' same two-digit number. Example: L = 15 binds C15DDCTC, S15DDCTC, A15DDCTC and SS15DDCTC.
      Tabla = "exec SP_BINDEFAULT DEF_CERO,'DDCTC.S" & Format(L, "00") & "DDCTC'"
      Sub_Tabla = ""
      Ignora = False
      Reg_Ctr = True
      Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
      Tabla = "exec SP_BINDEFAULT DEF_CERO,'DDCTC.A" & Format(L, "00") & "DDCTC'"
      Sub_Tabla = ""
      Reg_Ctr = False
      Ignora = True
      Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
      Tabla = "exec SP_BINDEFAULT DEF_CERO,'DDCTC.SS" & Format(L, "00") & "DDCTC'"
      Sub_Tabla = ""
      Ignora = False
      Reg_Ctr = True
      Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
      ' DDPTC repeats only the C and S families of DDCTC, with its own table name as the suffix.
      ' Example: L = 3 gives C03DDPTC and S03DDPTC.
      Tabla = "exec SP_BINDEFAULT DEF_CERO,'DDPTC.C" & Format(L, "00") & "DDPTC'"
      Sub_Tabla = ""
      Reg_Ctr = False
      Ignora = True
      Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
      Tabla = "exec SP_BINDEFAULT DEF_CERO,'DDPTC.S" & Format(L, "00") & "DDPTC'"
      Sub_Tabla = ""
      Ignora = False
      Reg_Ctr = True
      Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
      ' ARACO has seven numbered families: E, S, F, O, M, PC and PP.
      Tabla = "exec SP_BINDEFAULT DEF_CERO,'ARACO.E" & Format(L, "00") & "ARACO'"
      ' The seven ARACO binds in one pass share the same number. Example: L = 20 ends with
      ' PP20ARACO, the last ARACO column bound by the loop.
      Sub_Tabla = ""
      Reg_Ctr = False
      Ignora = True
      Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
      Tabla = "exec SP_BINDEFAULT DEF_CERO,'ARACO.S" & Format(L, "00") & "ARACO'"
      Sub_Tabla = ""
      Ignora = False
      Reg_Ctr = True
      Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
      Tabla = "exec SP_BINDEFAULT DEF_CERO,'ARACO.F" & Format(L, "00") & "ARACO'"
      Sub_Tabla = ""
      Reg_Ctr = False
      Ignora = True
      Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
      Tabla = "exec SP_BINDEFAULT DEF_CERO,'ARACO.O" & Format(L, "00") & "ARACO'"
      Sub_Tabla = ""
      Ignora = False
      Reg_Ctr = True
      Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
      Tabla = "exec SP_BINDEFAULT DEF_CERO,'ARACO.M" & Format(L, "00") & "ARACO'"
      Sub_Tabla = ""
      Reg_Ctr = False
      Ignora = True
      Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
      Tabla = "exec SP_BINDEFAULT DEF_CERO,'ARACO.PC" & Format(L, "00") & "ARACO'"
      Sub_Tabla = ""
      Ignora = False
      Reg_Ctr = True
      Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
      Tabla = "exec SP_BINDEFAULT DEF_CERO,'ARACO.PP" & Format(L, "00") & "ARACO'"
      Sub_Tabla = ""
      Reg_Ctr = False
      Ignora = True
      Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
      ' DORTC gets O and F, and DORTE gets only C, for each of the twenty numbers.
      Tabla = "exec SP_BINDEFAULT DEF_CERO,'DORTC.O" & Format(L, "00") & "DORTC'"
      ' DORTC binds O before F in each pass, and DORTE gets its single C column last, so each pass
      ' ends on DORTE.
      Sub_Tabla = ""
      Ignora = False
      Reg_Ctr = True
      Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
      Tabla = "exec SP_BINDEFAULT DEF_CERO,'DORTC.F" & Format(L, "00") & "DORTC'"
      Sub_Tabla = ""
      Reg_Ctr = False
      Ignora = True
      Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
      Tabla = "exec SP_BINDEFAULT DEF_CERO,'DORTE.C" & Format(L, "00") & "DORTE'"
      Sub_Tabla = ""
      Ignora = False
      Reg_Ctr = True
      Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    Next L
    ' M01 has four groups of twelve numbered columns (UV, IV, UC, IC), all defaulting to 0. The
    ' suffixes 01 to 12 are written out, not generated by a loop.
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'M01.UV01M01'"
    ' The 48 M01 binds are written out one statement each, with no counter. A new number has to be
    ' added by hand to every group that should carry it.
    Sub_Tabla = ""
    Reg_Ctr = False
    Ignora = True
    Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'M01.UV02M01'"
    Sub_Tabla = ""
    Ignora = False
    Reg_Ctr = True
    Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'M01.UV03M01'"
    Sub_Tabla = ""
    Reg_Ctr = False
    Ignora = True
    Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'M01.UV04M01'"
    Sub_Tabla = ""
    Ignora = False
    Reg_Ctr = True
    Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'M01.UV05M01'"
    Sub_Tabla = ""
    Reg_Ctr = False
    Ignora = True
    Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'M01.UV06M01'"
    Sub_Tabla = ""
    Ignora = False
    Reg_Ctr = True
    Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'M01.UV07M01'"
    Sub_Tabla = ""
    Reg_Ctr = False
    Ignora = True
    Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'M01.UV08M01'"
    Sub_Tabla = ""
    Ignora = False
    Reg_Ctr = True
    Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'M01.UV09M01'"
    Sub_Tabla = ""
    Reg_Ctr = False
    Ignora = True
    Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'M01.UV10M01'"
    Sub_Tabla = ""
    Ignora = False
    Reg_Ctr = True
    Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'M01.UV11M01'"
    Sub_Tabla = ""
    Reg_Ctr = False
    Ignora = True
    Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'M01.UV12M01'"
    Sub_Tabla = ""
    Ignora = False
    Reg_Ctr = True
    Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    ' IV01M01 starts the second M01 group, right after UV12M01. Every M table below lists its
    ' groups in the same relative order, UV, IV, UC, IC, keeping only the groups it carries.
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'M01.IV01M01'"
    Sub_Tabla = ""
    Reg_Ctr = False
    Ignora = True
    Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'M01.IV02M01'"
    Sub_Tabla = ""
    Ignora = False
    Reg_Ctr = True
    Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'M01.IV03M01'"
    Sub_Tabla = ""
    Reg_Ctr = False
    Ignora = True
    Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'M01.IV04M01'"
    Sub_Tabla = ""
    Ignora = False
    Reg_Ctr = True
    Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'M01.IV05M01'"
    Sub_Tabla = ""
    Reg_Ctr = False
    Ignora = True
    Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'M01.IV06M01'"
    Sub_Tabla = ""
    Ignora = False
    Reg_Ctr = True
    Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'M01.IV07M01'"
    Sub_Tabla = ""
    Reg_Ctr = False
    Ignora = True
    Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'M01.IV08M01'"
    Sub_Tabla = ""
    Ignora = False
    Reg_Ctr = True
    Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'M01.IV09M01'"
    Sub_Tabla = ""
    Reg_Ctr = False
    Ignora = True
    Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'M01.IV10M01'"
    Sub_Tabla = ""
    Ignora = False
    Reg_Ctr = True
    Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'M01.IV11M01'"
    Sub_Tabla = ""
    Reg_Ctr = False
    Ignora = True
    Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'M01.IV12M01'"
    Sub_Tabla = ""
    Ignora = False
    Reg_Ctr = True
    Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    ' The UC group of M01 runs UC01 to UC12 and is followed by IC01 to IC12. These are the same
    ' two groups M06 carries on its own.
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'M01.UC01M01'"
    Sub_Tabla = ""
    Reg_Ctr = False
    Ignora = True
    Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'M01.UC02M01'"
    Sub_Tabla = ""
    Ignora = False
    Reg_Ctr = True
    Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'M01.UC03M01'"
    Sub_Tabla = ""
    Reg_Ctr = False
    Ignora = True
    Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'M01.UC04M01'"
    Sub_Tabla = ""
    Ignora = False
    Reg_Ctr = True
    Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'M01.UC05M01'"
    Sub_Tabla = ""
    Reg_Ctr = False
    Ignora = True
    Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'M01.UC06M01'"
    Sub_Tabla = ""
    Ignora = False
    Reg_Ctr = True
    Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'M01.UC07M01'"
    Sub_Tabla = ""
    Reg_Ctr = False
    Ignora = True
    Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'M01.UC08M01'"
    Sub_Tabla = ""
    Ignora = False
    Reg_Ctr = True
    Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'M01.UC09M01'"
    Sub_Tabla = ""
    Reg_Ctr = False
    Ignora = True
    Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'M01.UC10M01'"
    Sub_Tabla = ""
    Ignora = False
    Reg_Ctr = True
    Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'M01.UC11M01'"
    Sub_Tabla = ""
    Reg_Ctr = False
    Ignora = True
    Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'M01.UC12M01'"
    Sub_Tabla = ""
    Ignora = False
    Reg_Ctr = True
    Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'M01.IC01M01'"
    Sub_Tabla = ""
    Reg_Ctr = False
    Ignora = True
    Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'M01.IC02M01'"
    Sub_Tabla = ""
    Ignora = False
    Reg_Ctr = True
    Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'M01.IC03M01'"
    Sub_Tabla = ""
    Reg_Ctr = False
    Ignora = True
    Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'M01.IC04M01'"
    Sub_Tabla = ""
    Ignora = False
    Reg_Ctr = True
    Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'M01.IC05M01'"
    Sub_Tabla = ""
    Reg_Ctr = False
    Ignora = True
    Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'M01.IC06M01'"
    Sub_Tabla = ""
    Ignora = False
    Reg_Ctr = True
    Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'M01.IC07M01'"
    Sub_Tabla = ""
    Reg_Ctr = False
    Ignora = True
    Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'M01.IC08M01'"
    Sub_Tabla = ""
    Ignora = False
    Reg_Ctr = True
    Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'M01.IC09M01'"
    Sub_Tabla = ""
    Reg_Ctr = False
    Ignora = True
    Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'M01.IC10M01'"
    Sub_Tabla = ""
    Ignora = False
    Reg_Ctr = True
    Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'M01.IC11M01'"
    Sub_Tabla = ""
    Reg_Ctr = False
    Ignora = True
    Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'M01.IC12M01'"
    Sub_Tabla = ""
    Ignora = False
    Reg_Ctr = True
    Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    ' M04 and M05 get only the UV and IV groups of twelve; M06 below gets only UC and IC. Keep
    ' these sets per table when adding columns.
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'M04.UV01M04'"
    ' M04 has 24 binds, UV01 to UV12 and then IV01 to IV12, all with DEF_CERO.
    Sub_Tabla = ""
    Reg_Ctr = False
    Ignora = True
    Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'M04.UV02M04'"
    Sub_Tabla = ""
    Ignora = False
    Reg_Ctr = True
    Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'M04.UV03M04'"
    Sub_Tabla = ""
    Reg_Ctr = False
    Ignora = True
    Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'M04.UV04M04'"
    Sub_Tabla = ""
    Ignora = False
    Reg_Ctr = True
    Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'M04.UV05M04'"
    Sub_Tabla = ""
    Reg_Ctr = False
    Ignora = True
    Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'M04.UV06M04'"
    Sub_Tabla = ""
    Ignora = False
    Reg_Ctr = True
    Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'M04.UV07M04'"
    Sub_Tabla = ""
    Reg_Ctr = False
    Ignora = True
    Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'M04.UV08M04'"
    Sub_Tabla = ""
    Ignora = False
    Reg_Ctr = True
    Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'M04.UV09M04'"
    Sub_Tabla = ""
    Reg_Ctr = False
    Ignora = True
    Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'M04.UV10M04'"
    Sub_Tabla = ""
    Ignora = False
    Reg_Ctr = True
    Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'M04.UV11M04'"
    Sub_Tabla = ""
    Reg_Ctr = False
    Ignora = True
    Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'M04.UV12M04'"
    Sub_Tabla = ""
    Ignora = False
    Reg_Ctr = True
    Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'M04.IV01M04'"
    Sub_Tabla = ""
    Reg_Ctr = False
    Ignora = True
    Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'M04.IV02M04'"
    Sub_Tabla = ""
    Ignora = False
    Reg_Ctr = True
    Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'M04.IV03M04'"
    Sub_Tabla = ""
    Reg_Ctr = False
    Ignora = True
    Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'M04.IV04M04'"
    Sub_Tabla = ""
    Ignora = False
    Reg_Ctr = True
    Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'M04.IV05M04'"
    Sub_Tabla = ""
    Reg_Ctr = False
    Ignora = True
    Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'M04.IV06M04'"
    Sub_Tabla = ""
    Ignora = False
    Reg_Ctr = True
    Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'M04.IV07M04'"
    Sub_Tabla = ""
    Reg_Ctr = False
    Ignora = True
    Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'M04.IV08M04'"
    Sub_Tabla = ""
    Ignora = False
    Reg_Ctr = True
    Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'M04.IV09M04'"
    Sub_Tabla = ""
    Reg_Ctr = False
    Ignora = True
    Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'M04.IV10M04'"
    Sub_Tabla = ""
    Ignora = False
    Reg_Ctr = True
    Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'M04.IV11M04'"
    Sub_Tabla = ""
    Reg_Ctr = False
    Ignora = True
    Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'M04.IV12M04'"
    Sub_Tabla = ""
    Ignora = False
    Reg_Ctr = True
    Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    ' M05 repeats M04 exactly: UV01 to UV12, then IV01 to IV12, with only the table suffix changed
    ' to M05.
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'M05.UV01M05'"
    Sub_Tabla = ""
    Reg_Ctr = False
    Ignora = True
    Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'M05.UV02M05'"
    Sub_Tabla = ""
    Ignora = False
    Reg_Ctr = True
    Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'M05.UV03M05'"
    Sub_Tabla = ""
    Reg_Ctr = False
    Ignora = True
    Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'M05.UV04M05'"
    Sub_Tabla = ""
    Ignora = False
    Reg_Ctr = True
    Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'M05.UV05M05'"
    Sub_Tabla = ""
    Reg_Ctr = False
    Ignora = True
    Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'M05.UV06M05'"
    Sub_Tabla = ""
    Ignora = False
    Reg_Ctr = True
    Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'M05.UV07M05'"
    Sub_Tabla = ""
    Reg_Ctr = False
    Ignora = True
    Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'M05.UV08M05'"
    Sub_Tabla = ""
    Ignora = False
    Reg_Ctr = True
    Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'M05.UV09M05'"
    Sub_Tabla = ""
    Reg_Ctr = False
    Ignora = True
    Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'M05.UV10M05'"
    Sub_Tabla = ""
    Ignora = False
    Reg_Ctr = True
    Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'M05.UV11M05'"
    Sub_Tabla = ""
    Reg_Ctr = False
    Ignora = True
    Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'M05.UV12M05'"
    Sub_Tabla = ""
    Ignora = False
    Reg_Ctr = True
    Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'M05.IV01M05'"
    Sub_Tabla = ""
    Reg_Ctr = False
    Ignora = True
    Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'M05.IV02M05'"
    Sub_Tabla = ""
    Ignora = False
    Reg_Ctr = True
    Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'M05.IV03M05'"
    Sub_Tabla = ""
    Reg_Ctr = False
    Ignora = True
    Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'M05.IV04M05'"
    Sub_Tabla = ""
    Ignora = False
    Reg_Ctr = True
    Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'M05.IV05M05'"
    Sub_Tabla = ""
    Reg_Ctr = False
    Ignora = True
    Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'M05.IV06M05'"
    Sub_Tabla = ""
    Ignora = False
    Reg_Ctr = True
    Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'M05.IV07M05'"
    Sub_Tabla = ""
    Reg_Ctr = False
    Ignora = True
    Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'M05.IV08M05'"
    Sub_Tabla = ""
    Ignora = False
    Reg_Ctr = True
    Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'M05.IV09M05'"
    Sub_Tabla = ""
    Reg_Ctr = False
    Ignora = True
    Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'M05.IV10M05'"
    Sub_Tabla = ""
    Ignora = False
    Reg_Ctr = True
    Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'M05.IV11M05'"
    Sub_Tabla = ""
    Reg_Ctr = False
    Ignora = True
    Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'M05.IV12M05'"
    Sub_Tabla = ""
    Ignora = False
    Reg_Ctr = True
    Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    ' M06 carries only the UC and IC groups, 24 binds, and none of UV or IV.
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'M06.UC01M06'"
    ' M06 follows the M01 UC and IC groups statement for statement, with M06 in place of M01 in
    ' both the table and the column suffix.
    Sub_Tabla = ""
    Reg_Ctr = False
    Ignora = True
    Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'M06.UC02M06'"
    Sub_Tabla = ""
    Ignora = False
    Reg_Ctr = True
    Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'M06.UC03M06'"
    Sub_Tabla = ""
    Reg_Ctr = False
    Ignora = True
    Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'M06.UC04M06'"
    Sub_Tabla = ""
    Ignora = False
    Reg_Ctr = True
    Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'M06.UC05M06'"
    Sub_Tabla = ""
    Reg_Ctr = False
    Ignora = True
    Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'M06.UC06M06'"
    Sub_Tabla = ""
    Ignora = False
    Reg_Ctr = True
    Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'M06.UC07M06'"
    Sub_Tabla = ""
    Reg_Ctr = False
    Ignora = True
    Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'M06.UC08M06'"
    Sub_Tabla = ""
    Ignora = False
    Reg_Ctr = True
    Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'M06.UC09M06'"
    Sub_Tabla = ""
    Reg_Ctr = False
    Ignora = True
    Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'M06.UC10M06'"
    Sub_Tabla = ""
    Ignora = False
    Reg_Ctr = True
    Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'M06.UC11M06'"
    Sub_Tabla = ""
    Reg_Ctr = False
    Ignora = True
    Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'M06.UC12M06'"
    Sub_Tabla = ""
    Ignora = False
    Reg_Ctr = True
    Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'M06.IC01M06'"
    Sub_Tabla = ""
    Reg_Ctr = False
    Ignora = True
    Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'M06.IC02M06'"
    Sub_Tabla = ""
    Ignora = False
    Reg_Ctr = True
    Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'M06.IC03M06'"
    Sub_Tabla = ""
    Reg_Ctr = False
    Ignora = True
    Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'M06.IC04M06'"
    Sub_Tabla = ""
    Ignora = False
    Reg_Ctr = True
    Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'M06.IC05M06'"
    Sub_Tabla = ""
    Reg_Ctr = False
    Ignora = True
    Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'M06.IC06M06'"
    Sub_Tabla = ""
    Ignora = False
    Reg_Ctr = True
    Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'M06.IC07M06'"
    Sub_Tabla = ""
    Reg_Ctr = False
    Ignora = True
    Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'M06.IC08M06'"
    Sub_Tabla = ""
    Ignora = False
    Reg_Ctr = True
    Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'M06.IC09M06'"
    Sub_Tabla = ""
    Reg_Ctr = False
    Ignora = True
    Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'M06.IC10M06'"
    Sub_Tabla = ""
    Ignora = False
    Reg_Ctr = True
    Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'M06.IC11M06'"
    Sub_Tabla = ""
    Reg_Ctr = False
    Ignora = True
    Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'M06.IC12M06'"
    Sub_Tabla = ""
    Ignora = False
    Reg_Ctr = True
    Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    ' From here the same column is bound across eight header tables with suffixes CRC, CPC, CAC,
    ' CFC, CRP, CPP, CAP and CFP. Not every column exists on all eight: IMSON is bound only on
    ' CPC, CAC and CFC.
    Tabla = "exec SP_BINDEFAULT DEF_N,'CPC.IMSONCPC'"
    ' IMSON is bound on CPC, CAC and CFC, in that order. CRC and the four C*P tables get no IMSON
    ' binding in this method.
    Sub_Tabla = ""
    Reg_Ctr = False
    Ignora = True
    Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
    Tabla = "exec SP_BINDEFAULT DEF_N,'CAC.IMSONCAC'"
    Sub_Tabla = ""
    Ignora = False
    Reg_Ctr = True
    Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    Tabla = "exec SP_BINDEFAULT DEF_N,'CFC.IMSONCFC'"
    Sub_Tabla = ""
    Reg_Ctr = False
    Ignora = True
    Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
    ' All eight header tables get P as the default for their EST column.
    Tabla = "exec SP_BINDEFAULT DEF_P,'CRC.ESTCRC'"
    ' EST is the only header column that takes DEF_P. The eight statements run CRC, CPC, CAC, CFC,
    ' CRP, CPP, CAP, CFP, the order every full eight-table group in this method follows.
    Sub_Tabla = ""
    Ignora = False
    Reg_Ctr = True
    Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    Tabla = "exec SP_BINDEFAULT DEF_P,'CPC.ESTCPC'"
    Sub_Tabla = ""
    Reg_Ctr = False
    Ignora = True
    Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
    Tabla = "exec SP_BINDEFAULT DEF_P,'CAC.ESTCAC'"
    Sub_Tabla = ""
    Ignora = False
    Reg_Ctr = True
    Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    Tabla = "exec SP_BINDEFAULT DEF_P,'CFC.ESTCFC'"
    Sub_Tabla = ""
    Reg_Ctr = False
    Ignora = True
    Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
    Tabla = "exec SP_BINDEFAULT DEF_P,'CRP.ESTCRP'"
    Sub_Tabla = ""
    Ignora = False
    Reg_Ctr = True
    Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    Tabla = "exec SP_BINDEFAULT DEF_P,'CPP.ESTCPP'"
    Sub_Tabla = ""
    Reg_Ctr = False
    Ignora = True
    Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
    Tabla = "exec SP_BINDEFAULT DEF_P,'CAP.ESTCAP'"
    Sub_Tabla = ""
    Ignora = False
    Reg_Ctr = True
    Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    Tabla = "exec SP_BINDEFAULT DEF_P,'CFP.ESTCFP'"
    Sub_Tabla = ""
    Reg_Ctr = False
    Ignora = True
    Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
    ' SUSON is bound on CFP only.
    Tabla = "exec SP_BINDEFAULT DEF_N,'CFP.SUSONCFP'"
    ' SUSONCFP is the only SUSON column in this method, and it takes 'N' like IMSON and EMSON.
    Sub_Tabla = ""
    Ignora = False
    Reg_Ctr = True
    Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    ' MON, DES, DPP, DCO and BAI are bound to 0 on all eight header tables.
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'CRC.MONCRC'"
    ' MON is bound to 0 on all eight header tables in the standard order, as are DES, DPP, DCO and
    ' BAI further down.
    Sub_Tabla = ""
    Reg_Ctr = False
    Ignora = True
    Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'CPC.MONCPC'"
    Sub_Tabla = ""
    Ignora = False
    Reg_Ctr = True
    Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'CAC.MONCAC'"
    Sub_Tabla = ""
    Reg_Ctr = False
    Ignora = True
    Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'CFC.MONCFC'"
    Sub_Tabla = ""
    Ignora = False
    Reg_Ctr = True
    Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'CRP.MONCRP'"
    Sub_Tabla = ""
    Reg_Ctr = False
    Ignora = True
    Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'CPP.MONCPP'"
    Sub_Tabla = ""
    Ignora = False
    Reg_Ctr = True
    Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'CAP.MONCAP'"
    Sub_Tabla = ""
    Reg_Ctr = False
    Ignora = True
    Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'CFP.MONCFP'"
    Sub_Tabla = ""
    Ignora = False
    Reg_Ctr = True
    Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    ' NRE and SRE are two blank-defaulted character columns present on all eight header tables.
    Tabla = "exec SP_BINDEFAULT DEF_BLANCO,'CRC.NRECRC'"
    ' NRE and SRE are bound table by table, NRE then SRE for each table. The MON, DES, DPP, DCO
    ' and BAI groups instead take one column across all eight tables at a time.
    Sub_Tabla = ""
    Reg_Ctr = False
    Ignora = True
    Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
    Tabla = "exec SP_BINDEFAULT DEF_BLANCO,'CRC.SRECRC'"
    Sub_Tabla = ""
    Ignora = False
    Reg_Ctr = True
    Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    Tabla = "exec SP_BINDEFAULT DEF_BLANCO,'CPC.NRECPC'"
    Sub_Tabla = ""
    Reg_Ctr = False
    Ignora = True
    Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
    Tabla = "exec SP_BINDEFAULT DEF_BLANCO,'CPC.SRECPC'"
    Sub_Tabla = ""
    Ignora = False
    Reg_Ctr = True
    Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    Tabla = "exec SP_BINDEFAULT DEF_BLANCO,'CAC.NRECAC'"
    Sub_Tabla = ""
    Reg_Ctr = False
    Ignora = True
    Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
    Tabla = "exec SP_BINDEFAULT DEF_BLANCO,'CAC.SRECAC'"
    Sub_Tabla = ""
    Ignora = False
    Reg_Ctr = True
    Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    Tabla = "exec SP_BINDEFAULT DEF_BLANCO,'CFC.NRECFC'"
    Sub_Tabla = ""
    Reg_Ctr = False
    Ignora = True
    Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
    Tabla = "exec SP_BINDEFAULT DEF_BLANCO,'CFC.SRECFC'"
    Sub_Tabla = ""
    Ignora = False
    Reg_Ctr = True
    Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    Tabla = "exec SP_BINDEFAULT DEF_BLANCO,'CRP.NRECRP'"
    Sub_Tabla = ""
    Reg_Ctr = False
    Ignora = True
    Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
    Tabla = "exec SP_BINDEFAULT DEF_BLANCO,'CRP.SRECRP'"
    Sub_Tabla = ""
    Ignora = False
    Reg_Ctr = True
    Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    Tabla = "exec SP_BINDEFAULT DEF_BLANCO,'CPP.NRECPP'"
    Sub_Tabla = ""
    Reg_Ctr = False
    Ignora = True
    Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
    Tabla = "exec SP_BINDEFAULT DEF_BLANCO,'CPP.SRECPP'"
    Sub_Tabla = ""
    Ignora = False
    Reg_Ctr = True
    Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    Tabla = "exec SP_BINDEFAULT DEF_BLANCO,'CAP.NRECAP'"
    Sub_Tabla = ""
    Reg_Ctr = False
    Ignora = True
    Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
    Tabla = "exec SP_BINDEFAULT DEF_BLANCO,'CAP.SRECAP'"
    Sub_Tabla = ""
    Ignora = False
    Reg_Ctr = True
    Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    Tabla = "exec SP_BINDEFAULT DEF_BLANCO,'CFP.NRECFP'"
    Sub_Tabla = ""
    Reg_Ctr = False
    Ignora = True
    Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
    Tabla = "exec SP_BINDEFAULT DEF_BLANCO,'CFP.SRECFP'"
    Sub_Tabla = ""
    Ignora = False
    Reg_Ctr = True
    Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    ' DES on the eight header tables takes 0, in the same CRC-to-CFP order as MON.
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'CRC.DESCRC'"
    Sub_Tabla = ""
    Reg_Ctr = False
    Ignora = True
    Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'CPC.DESCPC'"
    Sub_Tabla = ""
    Ignora = False
    Reg_Ctr = True
    Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'CAC.DESCAC'"
    Sub_Tabla = ""
    Reg_Ctr = False
    Ignora = True
    Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'CFC.DESCFC'"
    Sub_Tabla = ""
    Ignora = False
    Reg_Ctr = True
    Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'CRP.DESCRP'"
    Sub_Tabla = ""
    Reg_Ctr = False
    Ignora = True
    Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'CPP.DESCPP'"
    Sub_Tabla = ""
    Ignora = False
    Reg_Ctr = True
    Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'CAP.DESCAP'"
    Sub_Tabla = ""
    Reg_Ctr = False
    Ignora = True
    Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'CFP.DESCFP'"
    Sub_Tabla = ""
    Ignora = False
    Reg_Ctr = True
    Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    ' DPP takes 0 on all eight header tables.
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'CRC.DPPCRC'"
    Sub_Tabla = ""
    Reg_Ctr = False
    Ignora = True
    Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'CPC.DPPCPC'"
    Sub_Tabla = ""
    Ignora = False
    Reg_Ctr = True
    Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'CAC.DPPCAC'"
    Sub_Tabla = ""
    Reg_Ctr = False
    Ignora = True
    Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'CFC.DPPCFC'"
    Sub_Tabla = ""
    Ignora = False
    Reg_Ctr = True
    Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'CRP.DPPCRP'"
    Sub_Tabla = ""
    Reg_Ctr = False
    Ignora = True
    Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'CPP.DPPCPP'"
    Sub_Tabla = ""
    Ignora = False
    Reg_Ctr = True
    Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'CAP.DPPCAP'"
    Sub_Tabla = ""
    Reg_Ctr = False
    Ignora = True
    Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'CFP.DPPCFP'"
    Sub_Tabla = ""
    Ignora = False
    Reg_Ctr = True
    Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    ' DCO takes 0 on all eight header tables. These are the DCO columns of the header tables, not
    ' the DCO table bound further down with DEF_S.
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'CRC.DCOCRC'"
    Sub_Tabla = ""
    Reg_Ctr = False
    Ignora = True
    Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'CPC.DCOCPC'"
    Sub_Tabla = ""
    Ignora = False
    Reg_Ctr = True
    Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'CAC.DCOCAC'"
    Sub_Tabla = ""
    Reg_Ctr = False
    Ignora = True
    Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'CFC.DCOCFC'"
    Sub_Tabla = ""
    Ignora = False
    Reg_Ctr = True
    Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'CRP.DCOCRP'"
    Sub_Tabla = ""
    Reg_Ctr = False
    Ignora = True
    Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'CPP.DCOCPP'"
    Sub_Tabla = ""
    Ignora = False
    Reg_Ctr = True
    Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'CAP.DCOCAP'"
    Sub_Tabla = ""
    Reg_Ctr = False
    Ignora = True
    Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'CFP.DCOCFP'"
    Sub_Tabla = ""
    Ignora = False
    Reg_Ctr = True
    Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    ' BAI closes the five zero-default groups on the header tables: MON, DES, DPP, DCO, BAI.
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'CRC.BAICRC'"
    Sub_Tabla = ""
    Reg_Ctr = False
    Ignora = True
    Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'CPC.BAICPC'"
    Sub_Tabla = ""
    Ignora = False
    Reg_Ctr = True
    Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'CAC.BAICAC'"
    Sub_Tabla = ""
    Reg_Ctr = False
    Ignora = True
    Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'CFC.BAICFC'"
    Sub_Tabla = ""
    Ignora = False
    Reg_Ctr = True
    Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'CRP.BAICRP'"
    Sub_Tabla = ""
    Reg_Ctr = False
    Ignora = True
    Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'CPP.BAICPP'"
    Sub_Tabla = ""
    Ignora = False
    Reg_Ctr = True
    Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'CAP.BAICAP'"
    Sub_Tabla = ""
    Reg_Ctr = False
    Ignora = True
    Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'CFP.BAICFP'"
    Sub_Tabla = ""
    Ignora = False
    Reg_Ctr = True
    Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    ' EMSON is bound on six header tables. CAP and CFP are not included.
    Tabla = "exec SP_BINDEFAULT DEF_N,'CRC.EMSONCRC'"
    Sub_Tabla = ""
    Reg_Ctr = False
    Ignora = True
    Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
    ' EMSON runs through CRC, CPC, CAC and CFC first. After the single RETEN2CFC bind it resumes
    ' on CRP and CPP, giving six tables in all.
    Tabla = "exec SP_BINDEFAULT DEF_N,'CPC.EMSONCPC'"
    Sub_Tabla = ""
    Ignora = False
    Reg_Ctr = True
    Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    Tabla = "exec SP_BINDEFAULT DEF_N,'CAC.EMSONCAC'"
    Sub_Tabla = ""
    Reg_Ctr = False
    Ignora = True
    Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
    Tabla = "exec SP_BINDEFAULT DEF_N,'CFC.EMSONCFC'"
    Sub_Tabla = ""
    Ignora = False
    Reg_Ctr = True
    Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    ' RETEN2 is bound on CFC only.
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'CFC.RETEN2CFC'"
    ' RETEN2CFC sits between the two halves of the EMSON group. Its position has no effect on the
    ' outcome, because each bind touches only its own column.
    Sub_Tabla = ""
    Reg_Ctr = False
    Ignora = True
    Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
    ' EMSON resumes here on CRP and then CPP, which completes the six tables that carry it.
    Tabla = "exec SP_BINDEFAULT DEF_N,'CRP.EMSONCRP'"
    Sub_Tabla = ""
    Ignora = False
    Reg_Ctr = True
    Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    Tabla = "exec SP_BINDEFAULT DEF_N,'CPP.EMSONCPP'"
    Sub_Tabla = ""
    Reg_Ctr = False
    Ignora = True
    Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
    ' From here the same pattern repeats on the eight line tables with suffixes DRC to DFP, named
    ' by column prefix plus table name. Example: prefix PRE on table DAC gives 'DAC.PREDAC'.
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'DRC.PREDRC'"
    ' PRE is the first line-table column bound, to 0 on DRC, DPC, DAC, DFC, DRP, DPP, DAP and DFP.
    ' This is the same order the later line-table groups follow.
    Sub_Tabla = ""
    Ignora = False
    Reg_Ctr = True
    Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'DPC.PREDPC'"
    Sub_Tabla = ""
    Reg_Ctr = False
    Ignora = True
    Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'DAC.PREDAC'"
    Sub_Tabla = ""
    Ignora = False
    Reg_Ctr = True
    Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'DFC.PREDFC'"
    Sub_Tabla = ""
    Reg_Ctr = False
    Ignora = True
    Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'DRP.PREDRP'"
    Sub_Tabla = ""
    Ignora = False
    Reg_Ctr = True
    Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'DPP.PREDPP'"
    Sub_Tabla = ""
    Reg_Ctr = False
    Ignora = True
    Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'DAP.PREDAP'"
    Sub_Tabla = ""
    Ignora = False
    Reg_Ctr = True
    Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'DFP.PREDFP'"
    Sub_Tabla = ""
    Reg_Ctr = False
    Ignora = True
    Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
    ' VDL is bound blank on DDCTC and DDPTC as well as on the eight line tables.
    Tabla = "exec SP_BINDEFAULT DEF_BLANCO,'DDCTC.VDLDDCTC'"
    ' VDL covers ten tables: DDCTC and DDPTC first, then the eight line tables. The column suffix
    ' is always the full table name, so DDCTC gives VDLDDCTC.
    Sub_Tabla = ""
    Ignora = False
    Reg_Ctr = True
    Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    Tabla = "exec SP_BINDEFAULT DEF_BLANCO,'DDPTC.VDLDDPTC'"
    Sub_Tabla = ""
    Reg_Ctr = False
    Ignora = True
    Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
    Tabla = "exec SP_BINDEFAULT DEF_BLANCO,'DRC.VDLDRC'"
    Sub_Tabla = ""
    Ignora = False
    Reg_Ctr = True
    Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    Tabla = "exec SP_BINDEFAULT DEF_BLANCO,'DPC.VDLDPC'"
    Sub_Tabla = ""
    Reg_Ctr = False
    Ignora = True
    Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
    Tabla = "exec SP_BINDEFAULT DEF_BLANCO,'DAC.VDLDAC'"
    Sub_Tabla = ""
    Ignora = False
    Reg_Ctr = True
    Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    Tabla = "exec SP_BINDEFAULT DEF_BLANCO,'DFC.VDLDFC'"
    Sub_Tabla = ""
    Reg_Ctr = False
    Ignora = True
    Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
    Tabla = "exec SP_BINDEFAULT DEF_BLANCO,'DRP.VDLDRP'"
    Sub_Tabla = ""
    Ignora = False
    Reg_Ctr = True
    Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    Tabla = "exec SP_BINDEFAULT DEF_BLANCO,'DPP.VDLDPP'"
    Sub_Tabla = ""
    Reg_Ctr = False
    Ignora = True
    Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
    Tabla = "exec SP_BINDEFAULT DEF_BLANCO,'DAP.VDLDAP'"
    Sub_Tabla = ""
    Ignora = False
    Reg_Ctr = True
    Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    Tabla = "exec SP_BINDEFAULT DEF_BLANCO,'DFP.VDLDFP'"
    Sub_Tabla = ""
    Reg_Ctr = False
    Ignora = True
    Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
    ' LOT on the eight line tables is bound here and bound again further down. Binding a default
    ' to a column that already has one replaces the earlier binding, so the second pass leaves the
    ' same result.
    Tabla = "exec SP_BINDEFAULT DEF_BLANCO,'DRC.LOTDRC'"
    ' This is the first of the two LOT passes, over the same eight line tables in the same order
    ' as the second.
    Sub_Tabla = ""
    Ignora = False
    Reg_Ctr = True
    Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    Tabla = "exec SP_BINDEFAULT DEF_BLANCO,'DPC.LOTDPC'"
    Sub_Tabla = ""
    Reg_Ctr = False
    Ignora = True
    Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
    Tabla = "exec SP_BINDEFAULT DEF_BLANCO,'DAC.LOTDAC'"
    Sub_Tabla = ""
    Ignora = False
    Reg_Ctr = True
    Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    Tabla = "exec SP_BINDEFAULT DEF_BLANCO,'DFC.LOTDFC'"
    Sub_Tabla = ""
    Reg_Ctr = False
    Ignora = True
    Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
    Tabla = "exec SP_BINDEFAULT DEF_BLANCO,'DRP.LOTDRP'"
    Sub_Tabla = ""
    Ignora = False
    Reg_Ctr = True
    Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    Tabla = "exec SP_BINDEFAULT DEF_BLANCO,'DPP.LOTDPP'"
    Sub_Tabla = ""
    Reg_Ctr = False
    Ignora = True
    Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
    Tabla = "exec SP_BINDEFAULT DEF_BLANCO,'DAP.LOTDAP'"
    Sub_Tabla = ""
    Ignora = False
    Reg_Ctr = True
    Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    Tabla = "exec SP_BINDEFAULT DEF_BLANCO,'DFP.LOTDFP'"
    Sub_Tabla = ""
    Reg_Ctr = False
    Ignora = True
    Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
    ' Line units default to 1, while quantity, total and price default to 0.
    Tabla = "exec SP_BINDEFAULT DEF_UNO,'DRC.UNIDRC'"
    ' UNI takes DEF_UNO on all eight line tables, so line rows that omit it start with 1.
    Sub_Tabla = ""
    Reg_Ctr = False
    Ignora = True
    Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
    Tabla = "exec SP_BINDEFAULT DEF_UNO,'DPC.UNIDPC'"
    Sub_Tabla = ""
    Ignora = False
    Reg_Ctr = True
    Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    Tabla = "exec SP_BINDEFAULT DEF_UNO,'DAC.UNIDAC'"
    Sub_Tabla = ""
    Reg_Ctr = False
    Ignora = True
    Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
    Tabla = "exec SP_BINDEFAULT DEF_UNO,'DFC.UNIDFC'"
    Sub_Tabla = ""
    Ignora = False
    Reg_Ctr = True
    Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    Tabla = "exec SP_BINDEFAULT DEF_UNO,'DRP.UNIDRP'"
    Sub_Tabla = ""
    Reg_Ctr = False
    Ignora = True
    Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
    Tabla = "exec SP_BINDEFAULT DEF_UNO,'DPP.UNIDPP'"
    Sub_Tabla = ""
    Ignora = False
    Reg_Ctr = True
    Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    Tabla = "exec SP_BINDEFAULT DEF_UNO,'DAP.UNIDAP'"
    Sub_Tabla = ""
    Reg_Ctr = False
    Ignora = True
    Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
    Tabla = "exec SP_BINDEFAULT DEF_UNO,'DFP.UNIDFP'"
    Sub_Tabla = ""
    Ignora = False
    Reg_Ctr = True
    Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    ' CAN takes 0 on the eight line tables. DMO, DF1 and DF2 get their own CAN binds further down.
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'DRC.CANDRC'"
    Sub_Tabla = ""
    Reg_Ctr = False
    Ignora = True
    Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'DPC.CANDPC'"
    Sub_Tabla = ""
    Ignora = False
    Reg_Ctr = True
    Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'DAC.CANDAC'"
    Sub_Tabla = ""
    Reg_Ctr = False
    Ignora = True
    Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'DFC.CANDFC'"
    Sub_Tabla = ""
    Ignora = False
    Reg_Ctr = True
    Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'DRP.CANDRP'"
    Sub_Tabla = ""
    Reg_Ctr = False
    Ignora = True
    Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'DPP.CANDPP'"
    Sub_Tabla = ""
    Ignora = False
    Reg_Ctr = True
    Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'DAP.CANDAP'"
    Sub_Tabla = ""
    Reg_Ctr = False
    Ignora = True
    Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'DFP.CANDFP'"
    Sub_Tabla = ""
    Ignora = False
    Reg_Ctr = True
    Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    ' TOT takes 0 on the eight line tables in the standard order.
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'DRC.TOTDRC'"
    Sub_Tabla = ""
    Reg_Ctr = False
    Ignora = True
    Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'DPC.TOTDPC'"
    Sub_Tabla = ""
    Ignora = False
    Reg_Ctr = True
    Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'DAC.TOTDAC'"
    Sub_Tabla = ""
    Reg_Ctr = False
    Ignora = True
    Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'DFC.TOTDFC'"
    Sub_Tabla = ""
    Ignora = False
    Reg_Ctr = True
    Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'DRP.TOTDRP'"
    Sub_Tabla = ""
    Reg_Ctr = False
    Ignora = True
    Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'DPP.TOTDPP'"
    Sub_Tabla = ""
    Ignora = False
    Reg_Ctr = True
    Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'DAP.TOTDAP'"
    Sub_Tabla = ""
    Reg_Ctr = False
    Ignora = True
    Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'DFP.TOTDFP'"
    Sub_Tabla = ""
    Ignora = False
    Reg_Ctr = True
    Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    ' DMO, DF1 and DF2 are bound one column at a time and are not part of the eight-table pattern.
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'DMO.CANDMO'"
    ' DMO, DF1 and DF2 each get CAN, and DMO also gets PES. DF1 and DF2 receive their only other
    ' binding, LOT, near the end.
    Sub_Tabla = ""
    Reg_Ctr = False
    Ignora = True
    Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'DF1.CANDF1'"
    Sub_Tabla = ""
    Ignora = False
    Reg_Ctr = True
    Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'DF2.CANDF2'"
    Sub_Tabla = ""
    Reg_Ctr = False
    Ignora = True
    Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
    ' PESDMO is bound here, separate from the PES group of the eight line tables bound further
    ' down.
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'DMO.PESDMO'"
    Sub_Tabla = ""
    Ignora = False
    Reg_Ctr = True
    Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    ' CA1 takes 0 on all eight line tables.
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'DRC.CA1DRC'"
    Sub_Tabla = ""
    Reg_Ctr = False
    Ignora = True
    Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'DPC.CA1DPC'"
    Sub_Tabla = ""
    Ignora = False
    Reg_Ctr = True
    Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'DAC.CA1DAC'"
    Sub_Tabla = ""
    Reg_Ctr = False
    Ignora = True
    Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'DFC.CA1DFC'"
    Sub_Tabla = ""
    Ignora = False
    Reg_Ctr = True
    Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'DRP.CA1DRP'"
    Sub_Tabla = ""
    Reg_Ctr = False
    Ignora = True
    Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'DPP.CA1DPP'"
    Sub_Tabla = ""
    Ignora = False
    Reg_Ctr = True
    Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'DAP.CA1DAP'"
    Sub_Tabla = ""
    Reg_Ctr = False
    Ignora = True
    Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'DFP.CA1DFP'"
    Sub_Tabla = ""
    Ignora = False
    Reg_Ctr = True
    Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    ' DT3, DT2 and DT1 are bound in that order on every line table; the order has no effect on the
    ' outcome.
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'DRC.DT3DRC'"
    Sub_Tabla = ""
    Reg_Ctr = False
    Ignora = True
    Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'DPC.DT3DPC'"
    Sub_Tabla = ""
    Ignora = False
    Reg_Ctr = True
    Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'DAC.DT3DAC'"
    Sub_Tabla = ""
    Reg_Ctr = False
    Ignora = True
    Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'DFC.DT3DFC'"
    Sub_Tabla = ""
    Ignora = False
    Reg_Ctr = True
    Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'DRP.DT3DRP'"
    Sub_Tabla = ""
    Reg_Ctr = False
    Ignora = True
    Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'DPP.DT3DPP'"
    Sub_Tabla = ""
    Ignora = False
    Reg_Ctr = True
    Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'DAP.DT3DAP'"
    Sub_Tabla = ""
    Reg_Ctr = False
    Ignora = True
    Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'DFP.DT3DFP'"
    Sub_Tabla = ""
    Ignora = False
    Reg_Ctr = True
    Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    ' DT2 repeats the DT3 pattern across the eight line tables.
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'DRC.DT2DRC'"
    Sub_Tabla = ""
    Reg_Ctr = False
    Ignora = True
    Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'DPC.DT2DPC'"
    Sub_Tabla = ""
    Ignora = False
    Reg_Ctr = True
    Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'DAC.DT2DAC'"
    Sub_Tabla = ""
    Reg_Ctr = False
    Ignora = True
    Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'DFC.DT2DFC'"
    Sub_Tabla = ""
    Ignora = False
    Reg_Ctr = True
    Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'DRP.DT2DRP'"
    Sub_Tabla = ""
    Reg_Ctr = False
    Ignora = True
    Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'DPP.DT2DPP'"
    Sub_Tabla = ""
    Ignora = False
    Reg_Ctr = True
    Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'DAP.DT2DAP'"
    Sub_Tabla = ""
    Reg_Ctr = False
    Ignora = True
    Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'DFP.DT2DFP'"
    Sub_Tabla = ""
    Ignora = False
    Reg_Ctr = True
    Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    ' DT1 is the last of the three DT groups. WDPE binds its own DT1 to DT3 columns at the very
    ' end of the method, in ascending order.
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'DRC.DT1DRC'"
    Sub_Tabla = ""
    Reg_Ctr = False
    Ignora = True
    Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'DPC.DT1DPC'"
    Sub_Tabla = ""
    Ignora = False
    Reg_Ctr = True
    Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'DAC.DT1DAC'"
    Sub_Tabla = ""
    Reg_Ctr = False
    Ignora = True
    Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'DFC.DT1DFC'"
    Sub_Tabla = ""
    Ignora = False
    Reg_Ctr = True
    Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'DRP.DT1DRP'"
    Sub_Tabla = ""
    Reg_Ctr = False
    Ignora = True
    Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'DPP.DT1DPP'"
    Sub_Tabla = ""
    Ignora = False
    Reg_Ctr = True
    Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'DAP.DT1DAP'"
    Sub_Tabla = ""
    Reg_Ctr = False
    Ignora = True
    Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'DFP.DT1DFP'"
    Sub_Tabla = ""
    Ignora = False
    Reg_Ctr = True
    Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    ' PES on the eight line tables takes 0, which matches the separate PESDMO bind above.
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'DRC.PESDRC'"
    Sub_Tabla = ""
    Reg_Ctr = False
    Ignora = True
    Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'DPC.PESDPC'"
    Sub_Tabla = ""
    Ignora = False
    Reg_Ctr = True
    Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'DAC.PESDAC'"
    Sub_Tabla = ""
    Reg_Ctr = False
    Ignora = True
    Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'DFC.PESDFC'"
    Sub_Tabla = ""
    Ignora = False
    Reg_Ctr = True
    Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'DRP.PESDRP'"
    Sub_Tabla = ""
    Reg_Ctr = False
    Ignora = True
    Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'DPP.PESDPP'"
    Sub_Tabla = ""
    Ignora = False
    Reg_Ctr = True
    Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'DAP.PESDAP'"
    Sub_Tabla = ""
    Reg_Ctr = False
    Ignora = True
    Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'DFP.PESDFP'"
    Sub_Tabla = ""
    Ignora = False
    Reg_Ctr = True
    Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    ' DIE, AGE and FPA default to 1 on all eight header tables.
    Tabla = "exec SP_BINDEFAULT DEF_UNO,'CRC.DIECRC'"
    ' The four C*C header tables take DIE, AGE and FPA in that order. The four C*P tables follow
    ' with the same three columns.
    Sub_Tabla = ""
    Reg_Ctr = False
    Ignora = True
    Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
    Tabla = "exec SP_BINDEFAULT DEF_UNO,'CPC.DIECPC'"
    Sub_Tabla = ""
    Ignora = False
    Reg_Ctr = True
    Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    Tabla = "exec SP_BINDEFAULT DEF_UNO,'CAC.DIECAC'"
    Sub_Tabla = ""
    Reg_Ctr = False
    Ignora = True
    Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
    Tabla = "exec SP_BINDEFAULT DEF_UNO,'CFC.DIECFC'"
    Sub_Tabla = ""
    Ignora = False
    Reg_Ctr = True
    Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    Tabla = "exec SP_BINDEFAULT DEF_UNO,'CRC.AGECRC'"
    Sub_Tabla = ""
    Reg_Ctr = False
    Ignora = True
    Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
    Tabla = "exec SP_BINDEFAULT DEF_UNO,'CPC.AGECPC'"
    Sub_Tabla = ""
    Ignora = False
    Reg_Ctr = True
    Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    Tabla = "exec SP_BINDEFAULT DEF_UNO,'CAC.AGECAC'"
    Sub_Tabla = ""
    Reg_Ctr = False
    Ignora = True
    Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
    Tabla = "exec SP_BINDEFAULT DEF_UNO,'CFC.AGECFC'"
    Sub_Tabla = ""
    Ignora = False
    Reg_Ctr = True
    Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    Tabla = "exec SP_BINDEFAULT DEF_UNO,'CRC.FPACRC'"
    Sub_Tabla = ""
    Reg_Ctr = False
    Ignora = True
    Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
    Tabla = "exec SP_BINDEFAULT DEF_UNO,'CPC.FPACPC'"
    Sub_Tabla = ""
    Ignora = False
    Reg_Ctr = True
    Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    Tabla = "exec SP_BINDEFAULT DEF_UNO,'CAC.FPACAC'"
    Sub_Tabla = ""
    Reg_Ctr = False
    Ignora = True
    Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
    Tabla = "exec SP_BINDEFAULT DEF_UNO,'CFC.FPACFC'"
    Sub_Tabla = ""
    Ignora = False
    Reg_Ctr = True
    Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    ' The C*P half starts here, with DIE on CRP, CPP, CAP and CFP, followed by AGE and FPA.
    Tabla = "exec SP_BINDEFAULT DEF_UNO,'CRP.DIECRP'"
    Sub_Tabla = ""
    Reg_Ctr = False
    Ignora = True
    Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
    Tabla = "exec SP_BINDEFAULT DEF_UNO,'CPP.DIECPP'"
    Sub_Tabla = ""
    Ignora = False
    Reg_Ctr = True
    Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    Tabla = "exec SP_BINDEFAULT DEF_UNO,'CAP.DIECAP'"
    Sub_Tabla = ""
    Reg_Ctr = False
    Ignora = True
    Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
    Tabla = "exec SP_BINDEFAULT DEF_UNO,'CFP.DIECFP'"
    Sub_Tabla = ""
    Ignora = False
    Reg_Ctr = True
    Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    Tabla = "exec SP_BINDEFAULT DEF_UNO,'CRP.AGECRP'"
    Sub_Tabla = ""
    Reg_Ctr = False
    Ignora = True
    Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
    Tabla = "exec SP_BINDEFAULT DEF_UNO,'CPP.AGECPP'"
    Sub_Tabla = ""
    Ignora = False
    Reg_Ctr = True
    Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    Tabla = "exec SP_BINDEFAULT DEF_UNO,'CAP.AGECAP'"
    Sub_Tabla = ""
    Reg_Ctr = False
    Ignora = True
    Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
    Tabla = "exec SP_BINDEFAULT DEF_UNO,'CFP.AGECFP'"
    Sub_Tabla = ""
    Ignora = False
    Reg_Ctr = True
    Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    Tabla = "exec SP_BINDEFAULT DEF_UNO,'CRP.FPACRP'"
    Sub_Tabla = ""
    Reg_Ctr = False
    Ignora = True
    Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
    Tabla = "exec SP_BINDEFAULT DEF_UNO,'CPP.FPACPP'"
    Sub_Tabla = ""
    Ignora = False
    Reg_Ctr = True
    Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    Tabla = "exec SP_BINDEFAULT DEF_UNO,'CAP.FPACAP'"
    Sub_Tabla = ""
    Reg_Ctr = False
    Ignora = True
    Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
    Tabla = "exec SP_BINDEFAULT DEF_UNO,'CFP.FPACFP'"
    Sub_Tabla = ""
    Ignora = False
    Reg_Ctr = True
    Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    ' Repeats the LOT binds made earlier on the eight line tables.
    Tabla = "exec SP_BINDEFAULT DEF_BLANCO,'DRC.LOTDRC'"
    ' These eight statements match the first LOT pass column for column and default for default,
    ' so the resulting bindings are the same as after that pass.
    Sub_Tabla = ""
    Reg_Ctr = False
    Ignora = True
    Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
    Tabla = "exec SP_BINDEFAULT DEF_BLANCO,'DPC.LOTDPC'"
    Sub_Tabla = ""
    Ignora = False
    Reg_Ctr = True
    Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    Tabla = "exec SP_BINDEFAULT DEF_BLANCO,'DAC.LOTDAC'"
    Sub_Tabla = ""
    Reg_Ctr = False
    Ignora = True
    Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
    Tabla = "exec SP_BINDEFAULT DEF_BLANCO,'DFC.LOTDFC'"
    Sub_Tabla = ""
    Ignora = False
    Reg_Ctr = True
    Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    Tabla = "exec SP_BINDEFAULT DEF_BLANCO,'DRP.LOTDRP'"
    Sub_Tabla = ""
    Reg_Ctr = False
    Ignora = True
    Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
    Tabla = "exec SP_BINDEFAULT DEF_BLANCO,'DPP.LOTDPP'"
    Sub_Tabla = ""
    Ignora = False
    Reg_Ctr = True
    Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    Tabla = "exec SP_BINDEFAULT DEF_BLANCO,'DAP.LOTDAP'"
    Sub_Tabla = ""
    Reg_Ctr = False
    Ignora = True
    Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
    Tabla = "exec SP_BINDEFAULT DEF_BLANCO,'DFP.LOTDFP'"
    Sub_Tabla = ""
    Ignora = False
    Reg_Ctr = True
    Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    ' DF1 and DF2 get their LOT binding only here.
    Tabla = "exec SP_BINDEFAULT DEF_BLANCO,'DF1.LOTDF1'"
    ' DF1 and DF2 take the blank LOT default like the eight line tables, with one statement each.
    Sub_Tabla = ""
    Ignora = False
    Reg_Ctr = True
    Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    Tabla = "exec SP_BINDEFAULT DEF_BLANCO,'DF2.LOTDF2'"
    Sub_Tabla = ""
    Reg_Ctr = False
    Ignora = True
    Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
    ' ARA is skipped only when table replacement is on and ARA is one of the tables being
    ' replaced.
    Respuesta = True
    ' This is the same two-step test as for ART. Replacement is only consulted when
    ' Haz_Susti_Tablas is true.
    If Haz_Susti_Tablas Then
      If Se_Sustituye_Tabla("ARA") Then Respuesta = False
    End If
    If Respuesta Then
      ' Twelve ARA columns, ENTARA through UPCARA, take DEF_CERO before the single blank LOCARA
      ' bind.
      Tabla = "exec SP_BINDEFAULT DEF_CERO,'ARA.ENTARA'"
      Sub_Tabla = ""
      Ignora = False
      Reg_Ctr = True
      Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
      Tabla = "exec SP_BINDEFAULT DEF_CERO,'ARA.SALARA'"
      Sub_Tabla = ""
      Reg_Ctr = False
      Ignora = True
      Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
      Tabla = "exec SP_BINDEFAULT DEF_CERO,'ARA.INIARA'"
      Sub_Tabla = ""
      Ignora = False
      Reg_Ctr = True
      Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
      Tabla = "exec SP_BINDEFAULT DEF_CERO,'ARA.MINARA'"
      Sub_Tabla = ""
      Reg_Ctr = False
      Ignora = True
      Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
      Tabla = "exec SP_BINDEFAULT DEF_CERO,'ARA.MAXARA'"
      Sub_Tabla = ""
      Ignora = False
      Reg_Ctr = True
      Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
      Tabla = "exec SP_BINDEFAULT DEF_CERO,'ARA.PESARA'"
      Sub_Tabla = ""
      Reg_Ctr = False
      Ignora = True
      Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
      Tabla = "exec SP_BINDEFAULT DEF_CERO,'ARA.PSCARA'"
      Sub_Tabla = ""
      Ignora = False
      Reg_Ctr = True
      Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
      Tabla = "exec SP_BINDEFAULT DEF_CERO,'ARA.PSPARA'"
      Sub_Tabla = ""
      Reg_Ctr = False
      Ignora = True
      Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
      Tabla = "exec SP_BINDEFAULT DEF_CERO,'ARA.FABARA'"
      Sub_Tabla = ""
      Ignora = False
      Reg_Ctr = True
      Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
      Tabla = "exec SP_BINDEFAULT DEF_CERO,'ARA.PEIARA'"
      Sub_Tabla = ""
      Reg_Ctr = False
      Ignora = True
      Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
      Tabla = "exec SP_BINDEFAULT DEF_CERO,'ARA.CA2ARA'"
      Sub_Tabla = ""
      Ignora = False
      Reg_Ctr = True
      Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
      Tabla = "exec SP_BINDEFAULT DEF_CERO,'ARA.UPCARA'"
      Sub_Tabla = ""
      Reg_Ctr = False
      Ignora = True
      Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
      ' LOCARA is the only blank-defaulted ARA column; every other ARA column defaults to 0.
      Tabla = "exec SP_BINDEFAULT DEF_BLANCO,'ARA.LOCARA'"
      Sub_Tabla = ""
      Ignora = False
      Reg_Ctr = True
      Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    End If
    ' Runs only when Empresa("MORA") is true. The three ARA binds inside this block are not
    ' covered by the ARA replacement check above, so they run even when ARA is being replaced.
    If Empresa("MORA") Then
      ' DEF_MENOS18 is created only when missing, so reruns do not fail. Unlike the other
      ' defaults, it is created only inside this block.
      Tabla = "SELECT NAME FROM SYSOBJECTS WHERE NAME = 'DEF_MENOS18' AND TYPE = 'D'"
      ' This lookup filters on TYPE, while the earlier lookups use XTYPE. For a default object
      ' both columns of SYSOBJECTS hold 'D', so either filter finds DEF_MENOS18 when it exists.
      Sub_Tabla = ""
      Ignora = False
      Valor = ""
      RsT1 = Datos.Sel(Tabla, Sub_Tabla, "", False, Ignora, Valor, "", False)
      ' The lookup is repeated on every run where Empresa("MORA") is true. A database where that
      ' flag becomes true on a later run gets DEF_MENOS18 created then, if it is still missing.
      If RsT1.Tables(0).Rows.Count = 0 Then
        ' The negative value is a quoted literal, converted to the column type when the default is
        ' applied.
        Tabla = "CREATE DEFAULT DEF_MENOS18 AS '-18'"
        Sub_Tabla = ""
        Reg_Ctr = False
        Ignora = True
        Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
      End If
      ' These three binds use DEF_S, which was created or confirmed in the creation section
      ' whatever Empresa("MORA") returns. HIESUFARA, ORGLEPARA and CONPARARA each get 'S'.
      Tabla = "exec SP_BINDEFAULT DEF_S,'ARA.HIESUFARA'"
      Sub_Tabla = ""
      Ignora = False
      Reg_Ctr = True
      Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
      Tabla = "exec SP_BINDEFAULT DEF_S,'ARA.ORGLEPARA'"
      Sub_Tabla = ""
      Reg_Ctr = False
      Ignora = True
      Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
      Tabla = "exec SP_BINDEFAULT DEF_S,'ARA.CONPARARA'"
      Sub_Tabla = ""
      Ignora = False
      Reg_Ctr = True
      Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    End If
    ' DCO binds run for every database, with no replacement check.
    Tabla = "exec SP_BINDEFAULT DEF_S,'DCO.PARDCO'"
    ' PARDCO and ESTDCO both take DEF_S, so DCO rows inserted without them store 'S'.
    Sub_Tabla = ""
    Reg_Ctr = False
    Ignora = True
    Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
    Tabla = "exec SP_BINDEFAULT DEF_S,'DCO.ESTDCO'"
    Sub_Tabla = ""
    Ignora = False
    Reg_Ctr = True
    Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    ' CLN is checked for replacement directly, without looking at Haz_Susti_Tablas.
    If Not Se_Sustituye_Tabla("CLN") Then
      ' PSCCLN is the only CLN column bound in this method.
      Tabla = "exec SP_BINDEFAULT DEF_CERO,'CLN.PSCCLN'"
      Sub_Tabla = ""
      Reg_Ctr = False
      Ignora = True
      Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
    End If
    ' Respuesta is reset before the PRM check so the ARA result does not carry over.
    Respuesta = True
    ' Example: with Haz_Susti_Tablas True and Se_Sustituye_Tabla("PRM") True, Respuesta becomes
    ' False and PSPPRM is not bound. Any other combination binds it.
    If Haz_Susti_Tablas Then
      If Se_Sustituye_Tabla("PRM") Then Respuesta = False
    End If
    If Respuesta Then
      Tabla = "exec SP_BINDEFAULT DEF_CERO,'PRM.PSPPRM'"
      Sub_Tabla = ""
      Ignora = False
      Reg_Ctr = True
      Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    End If
    ' L runs from 1 to 14, two digits after an underscore. Example: L = 9 gives 'PRE.PROPRE_09'
    ' and 'PRE.HEPPRE_09'. Each pass binds five columns, 70 in all, with no replacement check.
    For L = 1 To 14
      ' Here the number follows an underscore at the end of the name instead of sitting before the
      ' table suffix. L = 14 gives PROPRE_14, and the two-digit format covers all fourteen values.
      Tabla = "exec SP_BINDEFAULT DEF_CERO,'PRE.PROPRE_" & Format(L, "00") & "'"
      Sub_Tabla = ""
      Reg_Ctr = False
      Ignora = True
      Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
      Tabla = "exec SP_BINDEFAULT DEF_CERO,'PRE.DEOPRE_" & Format(L, "00") & "'"
      Sub_Tabla = ""
      Ignora = False
      Reg_Ctr = True
      Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
      Tabla = "exec SP_BINDEFAULT DEF_CERO,'PRE.HEOPRE_" & Format(L, "00") & "'"
      Sub_Tabla = ""
      Reg_Ctr = False
      Ignora = True
      Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
      Tabla = "exec SP_BINDEFAULT DEF_CERO,'PRE.DEPPRE_" & Format(L, "00") & "'"
      Sub_Tabla = ""
      Ignora = False
      Reg_Ctr = True
      Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
      Tabla = "exec SP_BINDEFAULT DEF_CERO,'PRE.HEPPRE_" & Format(L, "00") & "'"
      Sub_Tabla = ""
      Reg_Ctr = False
      Ignora = True
      Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
    Next L
    ' ESTCCOB and ESTCPAG default to X.
    Tabla = "exec SP_BINDEFAULT DEF_X,'COB.ESTCCOB'"
    ' ESTCCOB and ESTCPAG are the only columns bound to DEF_X.
    Sub_Tabla = ""
    Ignora = False
    Reg_Ctr = True
    Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    Tabla = "exec SP_BINDEFAULT DEF_X,'PAG.ESTCPAG'"
    Sub_Tabla = ""
    Reg_Ctr = False
    Ignora = True
    Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
    ' DAS and INM are bound with no replacement check, and MAE only when it is not being replaced.
    Tabla = "exec SP_BINDEFAULT DEF_N,'DAS.PUNDAS'"
    ' PUNDAS and BLQINM take 'N' with no replacement check. BLQEMAE below takes 'N' only when MAE
    ' is not being replaced.
    Sub_Tabla = ""
    Ignora = False
    Reg_Ctr = True
    Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    Tabla = "exec SP_BINDEFAULT DEF_N,'INM.BLQINM'"
    Sub_Tabla = ""
    Reg_Ctr = False
    Ignora = True
    Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
    If Not Se_Sustituye_Tabla("MAE") Then
      Tabla = "exec SP_BINDEFAULT DEF_N,'MAE.BLQEMAE'"
      Sub_Tabla = ""
      Ignora = False
      Reg_Ctr = True
      Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    End If
    ' ENTCAR and ENTCPR default to '0000'. In a character column this keeps four characters rather
    ' than a single zero.
    Tabla = "exec SP_BINDEFAULT DEF_4CEROS,'CAR.ENTCAR'"
    ' ENTCAR is bound first among the CAR columns. The CPR and CLI blocks below bind their ENT
    ' columns to DEF_4CEROS the same way.
    Sub_Tabla = ""
    Reg_Ctr = False
    Ignora = True
    Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
    ' Seven CAR columns, IMPCAR through MONCAR, take DEF_CERO, and CL1CAR follows with the same
    ' default. NRECAR takes 0 here, while the NRE columns of the header tables take the blank
    ' default.
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'CAR.IMPCAR'"
    Sub_Tabla = ""
    Ignora = False
    Reg_Ctr = True
    Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'CAR.PAGCAR'"
    Sub_Tabla = ""
    Reg_Ctr = False
    Ignora = True
    Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'CAR.CONCAR'"
    Sub_Tabla = ""
    Ignora = False
    Reg_Ctr = True
    Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'CAR.GASCAR'"
    Sub_Tabla = ""
    Reg_Ctr = False
    Ignora = True
    Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'CAR.NRECAR'"
    Sub_Tabla = ""
    Ignora = False
    Reg_Ctr = True
    Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'CAR.COMCAR'"
    Sub_Tabla = ""
    Reg_Ctr = False
    Ignora = True
    Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'CAR.MONCAR'"
    Sub_Tabla = ""
    Ignora = False
    Reg_Ctr = True
    Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'CAR.CL1CAR'"
    Sub_Tabla = ""
    Reg_Ctr = False
    Ignora = True
    Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
    ' SGACAR is the only CAR column bound to DEF_N.
    Tabla = "exec SP_BINDEFAULT DEF_N,'CAR.SGACAR'"
    Sub_Tabla = ""
    Ignora = False
    Reg_Ctr = True
    Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    ' CPR receives the same set of columns as CAR above, except CL1 and SGA, which are bound only
    ' on CAR.
    Tabla = "exec SP_BINDEFAULT DEF_4CEROS,'CPR.ENTCPR'"
    Sub_Tabla = ""
    Reg_Ctr = False
    Ignora = True
    Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
    ' Six CPR columns, IMPCPR through MONCPR, take DEF_CERO in the same order as their CAR
    ' counterparts.
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'CPR.IMPCPR'"
    Sub_Tabla = ""
    Ignora = False
    Reg_Ctr = True
    Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'CPR.PAGCPR'"
    Sub_Tabla = ""
    Reg_Ctr = False
    Ignora = True
    Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'CPR.CONCPR'"
    Sub_Tabla = ""
    Ignora = False
    Reg_Ctr = True
    Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'CPR.GASCPR'"
    Sub_Tabla = ""
    Reg_Ctr = False
    Ignora = True
    Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'CPR.NRECPR'"
    Sub_Tabla = ""
    Ignora = False
    Reg_Ctr = True
    Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'CPR.COMCPR'"
    Sub_Tabla = ""
    Reg_Ctr = False
    Ignora = True
    Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'CPR.MONCPR'"
    Sub_Tabla = ""
    Ignora = False
    Reg_Ctr = True
    Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    ' Second CLI block: it checks Se_Sustituye_Tabla again without Haz_Susti_Tablas, so it follows
    ' the same rule as the LT loop above.
    If Not Se_Sustituye_Tabla("CLI") Then
      ' BLQCLI and ADECLI take 'N', BCECLI takes the blank default, and ENTCLI takes '0000'. That
      ' is four binds, all skipped together when CLI is being replaced.
      Tabla = "exec SP_BINDEFAULT DEF_N,'CLI.BLQCLI'"
      Sub_Tabla = ""
      Reg_Ctr = False
      Ignora = True
      Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
      Tabla = "exec SP_BINDEFAULT DEF_BLANCO,'CLI.BCECLI'"
      Sub_Tabla = ""
      Ignora = False
      Reg_Ctr = True
      Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
      ' ENTCLI uses the same four-zero default as ENTCAR and ENTCPR.
      Tabla = "exec SP_BINDEFAULT DEF_4CEROS,'CLI.ENTCLI'"
      Sub_Tabla = ""
      Reg_Ctr = False
      Ignora = True
      Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
      Tabla = "exec SP_BINDEFAULT DEF_N,'CLI.ADECLI'"
      Sub_Tabla = ""
      Ignora = False
      Reg_Ctr = True
      Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    End If
    ' These three ART binds check Se_Sustituye_Tabla without Haz_Susti_Tablas. The main ART block
    ' above checks both, so the two blocks can disagree about whether ART is skipped.
    If Not Se_Sustituye_Tabla("ART") Then
      ' Example: with Haz_Susti_Tablas False and Se_Sustituye_Tabla("ART") True, the main ART
      ' block runs but these three BLQ binds are skipped.
      Tabla = "exec SP_BINDEFAULT DEF_N,'ART.BLQART'"
      Sub_Tabla = ""
      Reg_Ctr = False
      Ignora = True
      Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
      Tabla = "exec SP_BINDEFAULT DEF_N,'ART.BLQCLIART'"
      Sub_Tabla = ""
      Ignora = False
      Reg_Ctr = True
      Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
      Tabla = "exec SP_BINDEFAULT DEF_N,'ART.BLQPROART'"
      Sub_Tabla = ""
      Reg_Ctr = False
      Ignora = True
      Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
    End If
    ' PRO is checked here and in the LT loop with the same direct call.
    If Not Se_Sustituye_Tabla("PRO") Then
      ' BLQPRO is the only PRO column bound outside the LT loop.
      Tabla = "exec SP_BINDEFAULT DEF_N,'PRO.BLQPRO'"
      Sub_Tabla = ""
      Ignora = False
      Reg_Ctr = True
      Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    End If
    ' Both DHO columns default to the five-character '00000'.
    Tabla = "exec SP_BINDEFAULT DEF_5CEROS,'DHO.CCODHO'"
    ' CCODHO and FASDHO are the only columns bound to DEF_5CEROS.
    Sub_Tabla = ""
    Reg_Ctr = False
    Ignora = True
    Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
    Tabla = "exec SP_BINDEFAULT DEF_5CEROS,'DHO.FASDHO'"
    Sub_Tabla = ""
    Ignora = False
    Reg_Ctr = True
    Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)

    ' WDPE discount columns default to 0, with no replacement check. This is the last statement of
    ' the upgrade step.
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'WDPE.DT1WDPE'"
    ' WDPE binds DT1, DT2 and DT3 in ascending order, while the line tables bind DT3 first. Each
    ' statement touches one column, so either order gives the same result.
    Sub_Tabla = ""
    Reg_Ctr = False
    Ignora = True
    Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'WDPE.DT2WDPE'"
    Sub_Tabla = ""
    Ignora = False
    Reg_Ctr = True
    Datos.Sql(Tabla, Sub_Tabla, Ignora, Reg_Ctr)
    Tabla = "exec SP_BINDEFAULT DEF_CERO,'WDPE.DT3WDPE'"
    Sub_Tabla = ""
    Reg_Ctr = False
    Ignora = True
    Datos.Sql(Tabla, Sub_Tabla, Reg_Ctr, Ignora)
  End Sub
End Module
