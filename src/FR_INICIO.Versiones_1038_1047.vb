' Upgrades the database schema one version step at a time, as part of the start-up form. Every
' Version_ method runs the same sequence: derive the next version string from the shared
' MiVersion, write an X-prefixed copy of the current version into VERSION, log and show progress,
' run its own DDL through Sql, then store the new version in both MiVersion and VERSION. Each step
' increments whatever MiVersion currently holds, so the steps must be called in ascending order,
' each one after the previous step has finished. Some steps branch on SqlServer, or skip a table
' when Se_Sustituye_Tabla returns True.
Partial Public Class FR_INICIO
  Inherits System.Windows.Forms.Form

  ''' <summary>
  ''' Adds two DECIMAL columns, DUAIIV and DUABAI, to each of CRP, CPP, CAP, CFP and CAS, using the
  ''' sequence shared by every step.
  ''' </summary>
  Public Sub Version_1046_1047()
    Dim NUeva As String
    Dim NumV As Integer
    ' Characters 3 to 6 of MiVersion hold the number, which Val reads and this line increments.
    ' For a two-character prefix followed by 1046, NumV becomes 1047. If that part is not numeric,
    ' Val returns 0 and NumV becomes 1.
    NumV = Val(Mid(MiVersion, 3, 4)) + 1
    ' The first two characters are kept and the number is padded to four digits, so 1047 gives
    ' "1047" and 41 gives "0041". A number above 9999 yields five digits, and the string grows
    ' longer.
    NUeva = Mid(MiVersion, 1, 2) + Format(NumV, "0000")
    ' While the step runs, VERSION holds the current version with a leading X. The clean new value
    ' is written only at the end, so a step that stops partway leaves the X-marked value in the
    ' table.
    Call Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
    Call Depura("Actualizando versión " & MiVersion & " a " & NUeva & " " & Datos_Catalogo_Usuario(), False)
    Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & NUeva & ". Espere..."
    ' The wait cursor and DoEvents let the Abriendo label repaint before the blocking statements
    ' start.
    Cursor.Current = Cursors.WaitCursor
    Application.DoEvents()
    ' With Iniciando7 set, a runtime error raised by any later statement is skipped and execution
    ' resumes at the next statement. One failing ALTER then neither stops the rest nor prevents
    ' the version update. Without it, such an error leaves this method.
    If Iniciando7 Then On Error Resume Next

    Dim Sq As String

    ' Each new column's name ends with its own table's name, for example DUAIIVCRP on CRP. Plain
    ' DECIMAL on SQL Server means precision 18 and scale 0, if the text reaches the server
    ' unchanged.
    Sq = "ALTER TABLE CRP ADD DUAIIVCRP DECIMAL"
    ' The extra parentheses pass Sq by value, so Arregla_Sql cannot alter the variable itself.
    Call Sql(Arregla_Sql((Sq)), "", False, True)

    Sq = "ALTER TABLE CPP ADD DUAIIVCPP DECIMAL"
    Call Sql(Arregla_Sql((Sq)), "", False, True)

    Sq = "ALTER TABLE CAP ADD DUAIIVCAP DECIMAL"
    Call Sql(Arregla_Sql((Sq)), "", False, True)

    Sq = "ALTER TABLE CFP ADD DUAIIVCFP DECIMAL"
    Call Sql(Arregla_Sql((Sq)), "", False, True)

    Sq = "ALTER TABLE CAS ADD DUAIIVCAS DECIMAL"
    Call Sql(Arregla_Sql((Sq)), "", False, True)

    Sq = "ALTER TABLE CRP ADD DUABAICRP DECIMAL"
    Call Sql(Arregla_Sql((Sq)), "", False, True)

    Sq = "ALTER TABLE CPP ADD DUABAICPP DECIMAL"
    Call Sql(Arregla_Sql((Sq)), "", False, True)

    Sq = "ALTER TABLE CAP ADD DUABAICAP DECIMAL"
    Call Sql(Arregla_Sql((Sq)), "", False, True)

    Sq = "ALTER TABLE CFP ADD DUABAICFP DECIMAL"
    Call Sql(Arregla_Sql((Sq)), "", False, True)

    Sq = "ALTER TABLE CAS ADD DUABAICAS DECIMAL"
    Call Sql(Arregla_Sql((Sq)), "", False, True)

    ' MiVersion is set before the final write so that the next step derives its number from the
    ' new value.
    MiVersion = NUeva

    ' This replaces the X-marked value. Reaching this line does not prove every statement
    ' succeeded, because with Iniciando7 set, errors were skipped silently.
    Call Sql("UPDATE VERSION SET VER = '" & NUeva & "'", "", False, True)

    Abriendo.Text = "Nueva versión " & NUeva & " actualizada"
    Application.DoEvents()

  End Sub

  ''' <summary>
  ''' Same sequence as the other steps, with a single change: a 30-character SRESII text column on
  ''' SII.
  ''' </summary>
  Public Sub Version_1045_1046()
    Dim NUeva As String
    Dim NumV As Integer
    NumV = Val(Mid(MiVersion, 3, 4)) + 1
    NUeva = Mid(MiVersion, 1, 2) + Format(NumV, "0000")
    Call Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
    Call Depura("Actualizando versión " & MiVersion & " a " & NUeva & " " & Datos_Catalogo_Usuario(), False)
    Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & NUeva & ". Espere..."
    Cursor.Current = Cursors.WaitCursor
    Application.DoEvents()
    If Iniciando7 Then On Error Resume Next

    Dim Sq As String

    Sq = "ALTER TABLE SII ADD SRESII VARCHAR(30)"
    Call Sql(Arregla_Sql((Sq)), "", False, True)

    MiVersion = NUeva

    Call Sql("UPDATE VERSION SET VER = '" & NUeva & "'", "", False, True)

    Abriendo.Text = "Nueva versión " & NUeva & " actualizada"
    Application.DoEvents()

  End Sub

  ''' <summary>
  ''' Reshapes SII: it adds FECPRESII and HORPRESII, widens ESTREGSII and drops twelve numbered
  ''' columns.
  ''' </summary>
  Public Sub Version_1044_1045()
    Dim NUeva As String
    Dim NumV As Integer
    NumV = Val(Mid(MiVersion, 3, 4)) + 1
    NUeva = Mid(MiVersion, 1, 2) + Format(NumV, "0000")
    Call Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
    Call Depura("Actualizando versión " & MiVersion & " a " & NUeva & " " & Datos_Catalogo_Usuario(), False)
    Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & NUeva & ". Espere..."
    Cursor.Current = Cursors.WaitCursor
    Application.DoEvents()
    If Iniciando7 Then On Error Resume Next

    Dim Sq As String

    ' The PAR row is deleted directly, without Arregla_Sql. If the row is absent, the statement
    ' affects nothing and does not fail.
    Call Sql("DELETE FROM PAR WHERE CODPAR = 'SIIFACREC'", "", False, True)

    Sq = "ALTER TABLE SII ADD FECPRESII DATE"
    Call Sql(Arregla_Sql((Sq)), "", False, True)

    Sq = "ALTER TABLE SII ADD HORPRESII DECIMAL"
    Call Sql(Arregla_Sql((Sq)), "", False, True)

    Sq = "ALTER TABLE SII ALTER COLUMN ESTREGSII VARCHAR(10)"
    Call Sql(Arregla_Sql((Sq)), "", False, True)

    ' The twelve drops cover BAI, PIV and IIV with suffixes 01 to 04. The previous step created
    ' SIIDET, which stores BAI, IVA and IIV values per numbered line instead.
    Sq = "ALTER TABLE SII DROP COLUMN BAI01SII"
    Call Sql(Arregla_Sql((Sq)), "", False, True)

    Sq = "ALTER TABLE SII DROP COLUMN PIV01SII"
    Call Sql(Arregla_Sql((Sq)), "", False, True)

    Sq = "ALTER TABLE SII DROP COLUMN IIV01SII"
    Call Sql(Arregla_Sql((Sq)), "", False, True)

    Sq = "ALTER TABLE SII DROP COLUMN PIV02SII"
    Call Sql(Arregla_Sql((Sq)), "", False, True)

    Sq = "ALTER TABLE SII DROP COLUMN BAI02SII"
    Call Sql(Arregla_Sql((Sq)), "", False, True)

    Sq = "ALTER TABLE SII DROP COLUMN IIV02SII"
    Call Sql(Arregla_Sql((Sq)), "", False, True)

    Sq = "ALTER TABLE SII DROP COLUMN PIV03SII"
    Call Sql(Arregla_Sql((Sq)), "", False, True)

    Sq = "ALTER TABLE SII DROP COLUMN BAI03SII"
    Call Sql(Arregla_Sql((Sq)), "", False, True)

    Sq = "ALTER TABLE SII DROP COLUMN IIV03SII"
    Call Sql(Arregla_Sql((Sq)), "", False, True)

    Sq = "ALTER TABLE SII DROP COLUMN PIV04SII"
    Call Sql(Arregla_Sql((Sq)), "", False, True)

    Sq = "ALTER TABLE SII DROP COLUMN BAI04SII"
    Call Sql(Arregla_Sql((Sq)), "", False, True)

    Sq = "ALTER TABLE SII DROP COLUMN IIV04SII"
    Call Sql(Arregla_Sql((Sq)), "", False, True)

    MiVersion = NUeva

    Call Sql("UPDATE VERSION SET VER = '" & NUeva & "'", "", False, True)

    Abriendo.Text = "Nueva versión " & NUeva & " actualizada"
    Application.DoEvents()

  End Sub

  ''' <summary>
  ''' Creates the SIIDET table with its key, and the FN_ARR_NIF scalar function.
  ''' </summary>
  Public Sub Version_1043_1044()
    Dim NUeva As String
    Dim NumV As Integer
    NumV = Val(Mid(MiVersion, 3, 4)) + 1
    NUeva = Mid(MiVersion, 1, 2) + Format(NumV, "0000")
    Call Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
    Call Depura("Actualizando versión " & MiVersion & " a " & NUeva & " " & Datos_Catalogo_Usuario(), False)
    Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & NUeva & ". Espere..."
    Cursor.Current = Cursors.WaitCursor
    Application.DoEvents()
    If Iniciando7 Then On Error Resume Next

    Dim Sq As String, Arr_Nif As String

    ' The key is register, document, type, number and line. The three DECIMAL(19,6) values per
    ' line are the only nullable columns.
    Sq = "CREATE TABLE SIIDET ( REGSIIDET CHAR(6) NOT NULL , " & _
         " DOCSIIDET CHAR(3) NOT NULL , TIPSIIDET CHAR(1) NOT NULL , NUMSIIDET INTEGER NOT NULL , LINSIIDET INTEGER NOT NULL , IVASIIDET DECIMAL(19,6) , BAISIIDET DECIMAL(19,6) , IIVSIIDET DECIMAL(19,6) )"
    Call Sql(Arregla_Sql((Sq)), "", False, True)
    ' SQL Server gets a clustered primary key named I_SIIDET. Other engines get a unique index of
    ' the same name over the same five columns, so both reject duplicate keys.
    If SqlServer Then
      Call Sql("ALTER TABLE [SIIDET] WITH NOCHECK ADD CONSTRAINT [I_SIIDET] PRIMARY KEY CLUSTERED ([REGSIIDET],[DOCSIIDET],[TIPSIIDET],[NUMSIIDET],[LINSIIDET]) ON [PRIMARY]", "", False, True)
    Else
      Call Sql("CREATE UNIQUE INDEX [I_SIIDET] ON [SIIDET]([REGSIIDET],[DOCSIIDET],[TIPSIIDET],[NUMSIIDET],[LINSIIDET])", "", False, True)
    End If

    Arr_Nif = "FN_ARR_NIF"
    ' An existing scalar function (TYPE 'FN') with this name is dropped first, so rerunning the
    ' step replaces the function instead of failing on CREATE.
    Call Sql("IF EXISTS (SELECT NAME FROM SYSOBJECTS WHERE NAME = '" & Arr_Nif & "' AND TYPE = 'FN') DROP FUNCTION " & Arr_Nif, "", False, True)
    Call Sql("CREATE FUNCTION " & Arr_Nif & " (@NIF VARCHAR(50)) RETURNS VARCHAR(50) WITH ENCRYPTION AS " &
             "BEGIN " &
             " DECLARE @RET VARCHAR(50), @I INTEGER SET @RET = '' SET @I = 1 WHILE @I <= 50 BEGIN   " &
             " IF (SUBSTRING(@NIF,@I,1) >= '0' AND SUBSTRING(@NIF,@I,1) <= '9') OR (SUBSTRING(@NIF,@I,1) >= 'A' AND SUBSTRING(@NIF,@I,1) <= 'Z') OR (SUBSTRING(@NIF,@I,1) >= 'a' AND SUBSTRING(@NIF,@I,1) <= 'z')       " &
             "SET @RET = @RET + SUBSTRING(@NIF,@I,1)  " &
             " SET @I = @I + 1 END  RETURN @RET END ", "", False, True)

    MiVersion = NUeva

    Call Sql("UPDATE VERSION SET VER = '" & NUeva & "'", "", False, True)

    Abriendo.Text = "Nueva versión " & NUeva & " actualizada"
    Application.DoEvents()

  End Sub

  ''' <summary>
  ''' Adds a DECIMAL DUAIVA column to the same five tables that the 1046_1047 step extends with
  ''' DUAIIV and DUABAI.
  ''' </summary>
  Public Sub Version_1042_1043()
    Dim NUeva As String
    Dim NumV As Integer
    NumV = Val(Mid(MiVersion, 3, 4)) + 1
    NUeva = Mid(MiVersion, 1, 2) + Format(NumV, "0000")
    Call Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
    Call Depura("Actualizando versión " & MiVersion & " a " & NUeva & " " & Datos_Catalogo_Usuario(), False)
    Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & NUeva & ". Espere..."
    Cursor.Current = Cursors.WaitCursor
    Application.DoEvents()
    If Iniciando7 Then On Error Resume Next

    Dim Sq As String

    Sq = "ALTER TABLE CRP ADD DUAIVACRP DECIMAL"
    Call Sql(Arregla_Sql((Sq)), "", False, True)

    Sq = "ALTER TABLE CPP ADD DUAIVACPP DECIMAL"
    Call Sql(Arregla_Sql((Sq)), "", False, True)

    Sq = "ALTER TABLE CAP ADD DUAIVACAP DECIMAL"
    Call Sql(Arregla_Sql((Sq)), "", False, True)

    Sq = "ALTER TABLE CFP ADD DUAIVACFP DECIMAL"
    Call Sql(Arregla_Sql((Sq)), "", False, True)

    Sq = "ALTER TABLE CAS ADD DUAIVACAS DECIMAL"
    Call Sql(Arregla_Sql((Sq)), "", False, True)

    MiVersion = NUeva

    Call Sql("UPDATE VERSION SET VER = '" & NUeva & "'", "", False, True)

    Abriendo.Text = "Nueva versión " & NUeva & " actualizada"
    Application.DoEvents()

  End Sub

  ''' <summary>
  ''' Extends PRA, the five CRP to CAS tables, SII, HCLI and HPRO with new columns.
  ''' </summary>
  Public Sub Version_1041_1042()
    Dim NUeva As String
    Dim NumV As Integer
    NumV = Val(Mid(MiVersion, 3, 4)) + 1
    NUeva = Mid(MiVersion, 1, 2) + Format(NumV, "0000")
    Call Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
    Call Depura("Actualizando versión " & MiVersion & " a " & NUeva & " " & Datos_Catalogo_Usuario(), False)
    Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & NUeva & ". Espere..."
    Cursor.Current = Cursors.WaitCursor
    Application.DoEvents()
    If Iniciando7 Then On Error Resume Next

    Dim Sq As String

    ' On SQL Server, the two PRA columns are NOT NULL with defaults, so existing rows receive 1
    ' and 9999999. Elsewhere, they are added nullable without defaults, and existing rows hold
    ' NULL.
    If SqlServer Then
      Sq = "ALTER TABLE PRA ADD ALIPRA INTEGER NOT NULL DEFAULT 1"
      Call Sql(Arregla_Sql((Sq)), "", False, True)

      Sq = "ALTER TABLE PRA ADD ALFPRA INTEGER NOT NULL DEFAULT 9999999"
      Call Sql(Arregla_Sql((Sq)), "", False, True)
    Else
      Sq = "ALTER TABLE PRA ADD ALIPRA INTEGER"
      Call Sql(Arregla_Sql((Sq)), "", False, True)

      Sq = "ALTER TABLE PRA ADD ALFPRA INTEGER"
      Call Sql(Arregla_Sql((Sq)), "", False, True)
    End If


    ' DUA is VARCHAR(25) in every one of the five tables. The DECIMAL DUA columns added by later
    ' steps sit beside it.
    Sq = "ALTER TABLE CRP ADD DUACRP VARCHAR(25)"
    Call Sql(Arregla_Sql((Sq)), "", False, True)

    Sq = "ALTER TABLE CPP ADD DUACPP VARCHAR(25)"
    Call Sql(Arregla_Sql((Sq)), "", False, True)

    Sq = "ALTER TABLE CAP ADD DUACAP VARCHAR(25)"
    Call Sql(Arregla_Sql((Sq)), "", False, True)

    Sq = "ALTER TABLE CFP ADD DUACFP VARCHAR(25)"
    Call Sql(Arregla_Sql((Sq)), "", False, True)

    Sq = "ALTER TABLE CAS ADD DUACAS VARCHAR(25)"
    Call Sql(Arregla_Sql((Sq)), "", False, True)

    Sq = "ALTER TABLE SII ADD FECREGSII DATE"
    Call Sql(Arregla_Sql((Sq)), "", False, True)

    Sq = "ALTER TABLE SII ADD PERSII CHAR(2)"
    Call Sql(Arregla_Sql((Sq)), "", False, True)

    Sq = "ALTER TABLE HCLI ADD ALMHCLI INTEGER"
    Call Sql(Arregla_Sql((Sq)), "", False, True)

    Sq = "ALTER TABLE HPRO ADD ALMHPRO INTEGER"
    Call Sql(Arregla_Sql((Sq)), "", False, True)


    MiVersion = NUeva

    Call Sql("UPDATE VERSION SET VER = '" & NUeva & "'", "", False, True)

    Abriendo.Text = "Nueva versión " & NUeva & " actualizada"
    Application.DoEvents()

  End Sub

  ''' <summary>
  ''' Widens the MAR code and the columns in ART and TC1 that share its type to CHAR(10).
  ''' </summary>
  Public Sub Version_1040_1041()
    Dim NUeva As String
    Dim NumV As Integer
    NumV = Val(Mid(MiVersion, 3, 4)) + 1
    NUeva = Mid(MiVersion, 1, 2) + Format(NumV, "0000")
    Call Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
    Call Depura("Actualizando versión " & MiVersion & " a " & NUeva & " " & Datos_Catalogo_Usuario(), False)
    Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & NUeva & ". Espere..."
    Cursor.Current = Cursors.WaitCursor
    Application.DoEvents()
    If Iniciando7 Then On Error Resume Next

    Dim Sq As String

    ' MAR's key is rebuilt only when Se_Sustituye_Tabla("MAR") returns False. I_MAR is dropped
    ' first because SQL Server refuses to alter a column used by a primary key constraint. CODMAR
    ' is then widened, and the key is re-added.
    If Not Se_Sustituye_Tabla("MAR") Then
      Sq = "ALTER TABLE MAR DROP CONSTRAINT I_MAR"
      Call Sql(Arregla_Sql((Sq)), "", False, True)

      Sq = "ALTER TABLE MAR ALTER COLUMN CODMAR CHAR(10) NOT NULL"
      Call Sql(Arregla_Sql((Sq)), "", False, True)

      Sql("ALTER TABLE [MAR] WITH NOCHECK ADD CONSTRAINT [I_MAR] PRIMARY KEY CLUSTERED ([CODMAR]) ON [PRIMARY]", "", False, True)
    End If

    ' These widenings run whatever Se_Sustituye_Tabla returned, so MARART, DMARTC1 and HMARTC1
    ' become CHAR(10) either way.
    Sq = "ALTER TABLE ART ALTER COLUMN MARART CHAR(10)"
    Call Sql(Arregla_Sql((Sq)), "", False, True)

    Sq = "ALTER TABLE TC1 ALTER COLUMN DMARTC1 CHAR(10)"
    Call Sql(Arregla_Sql((Sq)), "", False, True)

    Sq = "ALTER TABLE TC1 ALTER COLUMN HMARTC1 CHAR(10)"
    Call Sql(Arregla_Sql((Sq)), "", False, True)

    MiVersion = NUeva

    Call Sql("UPDATE VERSION SET VER = '" & NUeva & "'", "", False, True)

    Abriendo.Text = "Nueva versión " & NUeva & " actualizada"
    Application.DoEvents()

  End Sub

  ''' <summary>
  ''' Adds a two-character TIPIDE column to CLI, and also to PRO unless Se_Sustituye_Tabla("PRO")
  ''' returns True.
  ''' </summary>
  Public Sub Version_1039_1040()
    Dim NUeva As String
    Dim NumV As Integer
    NumV = Val(Mid(MiVersion, 3, 4)) + 1
    NUeva = Mid(MiVersion, 1, 2) + Format(NumV, "0000")
    Call Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
    Call Depura("Actualizando versión " & MiVersion & " a " & NUeva & " " & Datos_Catalogo_Usuario(), False)
    Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & NUeva & ". Espere..."
    Cursor.Current = Cursors.WaitCursor
    Application.DoEvents()
    If Iniciando7 Then On Error Resume Next

    Dim Sq As String

    ' NOT NULL with DEFAULT '02' fills every existing CLI row with '02' as the column is added.
    Sq = "ALTER TABLE CLI ADD TIPIDECLI CHAR(2) NOT NULL DEFAULT '02'"
    Call Sql(Arregla_Sql((Sq)), "", False, True)

    If Not Se_Sustituye_Tabla("PRO") Then
      Sq = "ALTER TABLE PRO ADD TIPIDEPRO CHAR(2) NOT NULL DEFAULT '02'"
      Call Sql(Arregla_Sql((Sq)), "", False, True)
    End If

    MiVersion = NUeva

    Call Sql("UPDATE VERSION SET VER = '" & NUeva & "'", "", False, True)

    Abriendo.Text = "Nueva versión " & NUeva & " actualizada"
    Application.DoEvents()

  End Sub

  ''' <summary>
  ''' Adds PTCPRO to PRO unless Se_Sustituye_Tabla("PRO") returns True. DEFAULT 'J' fills every
  ''' existing row with 'J'.
  ''' </summary>
  Public Sub Version_1038_1039()
    Dim NUeva As String
    Dim NumV As Integer
    NumV = Val(Mid(MiVersion, 3, 4)) + 1
    NUeva = Mid(MiVersion, 1, 2) + Format(NumV, "0000")
    Call Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
    Call Depura("Actualizando versión " & MiVersion & " a " & NUeva & " " & Datos_Catalogo_Usuario(), False)
    Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & NUeva & ". Espere..."
    Cursor.Current = Cursors.WaitCursor
    Application.DoEvents()
    If Iniciando7 Then On Error Resume Next

    Dim Sq As String

    If Not Se_Sustituye_Tabla("PRO") Then
      Sq = "ALTER TABLE PRO ADD PTCPRO CHAR(1) NOT NULL DEFAULT 'J'"
      Call Sql(Arregla_Sql((Sq)), "", False, True)
    End If

    MiVersion = NUeva

    Call Sql("UPDATE VERSION SET VER = '" & NUeva & "'", "", False, True)

    Abriendo.Text = "Nueva versión " & NUeva & " actualizada"
    Application.DoEvents()

  End Sub

End Class
