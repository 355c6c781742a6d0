' Each method upgrades the database schema by one version step. It derives the next version string
' from the shared MiVersion and writes it to VERSION with an X prefix while the work runs. It then
' logs and shows progress on Abriendo, sends its ALTER/CREATE statements through Sql, and finally
' sets both MiVersion and VERSION to the new value. Every method reads and advances the shared
' MiVersion, so calling them one after another in the order their names give moves the version
' forward step by step. When Iniciando7 is true, statements that raise errors are skipped, so a
' step can be rerun over a schema it already partly changed.
Partial Public Class FR_INICIO
    Inherits System.Windows.Forms.Form

  ''' <summary>
  ''' Adds the TIPVEI column and its TVEI code table, widens text columns on DCO and FAS, and adds
  ''' flag, date and decimal columns to OPE and PRO. It also adds optional ART columns and creates
  ''' the PRODOC table.
  ''' </summary>
  Public Sub Version_983_984()
    Dim MiNueva As String
    Dim Mig As Integer
    ' MiVersion is read as a two-character prefix plus a three-digit number: for "AB983", Mid$(…,
    ' 3, 3) gives "983", Val makes 983 and Mig becomes 984.
    Mig = Val(Mid$(MiVersion, 3, 3)) + 1
    ' Format with "000" keeps leading zeros, so "AB983" becomes "AB984", and a step from 041 would
    ' give "AB042" rather than "AB42".
    MiNueva = Mid$(MiVersion, 1, 2) & Format(Mig, "000")
    ' The X prefix stays in VERSION until the final UPDATE succeeds, so a run that stops midway
    ' leaves the stored value marked rather than claiming either the old or the new version.
    Call Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
    Call Depura("Actualizando versión " & MiVersion & " a " & MiNueva & " " & Datos_Catalogo_Usuario(), False)
    Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiNueva & ". Espere..."
    Cursor.Current = Cursors.WaitCursor
    Application.DoEvents()

    ' Only during Iniciando7 does an error resume at the next statement. Otherwise, the first
    ' exception leaves the method before VERSION is set to the new value.
    If Iniciando7 Then On Error Resume Next

    Dim MiSql As String
    MiSql = "ALTER TABLE VEI ADD TIPVEI CHAR(4)"
    Call Sql(Arregla_Sql(MiSql), "", False, True)

    MiSql = "CREATE TABLE TVEI ( CODTVEI CHAR(4) NOT NULL ,  DESTVEI VARCHAR(65) NOT NULL )"
    Call Sql(Arregla_Sql(MiSql), "", False, True)
    ' SQL Server gets a clustered primary key. Other engines get a unique index with the same name
    ' and columns, so TVEI codes stay unique on either engine.
    If SqlServer Then
      Call Sql("ALTER TABLE [TVEI] WITH NOCHECK ADD CONSTRAINT [I_TVEI] PRIMARY KEY CLUSTERED ([CODTVEI]) ON [PRIMARY]", "", False, True)
    Else
      ' These engine-specific statements go to Sql directly, without passing through Arregla_Sql
      ' as the generic statements do.
      Call Sql("CREATE UNIQUE INDEX [I_TVEI] ON [TVEI]([CODTVEI])", "", False, True)
    End If

    MiSql = "ALTER TABLE DCO ALTER COLUMN TXTDCO VARCHAR(100)"
    Call Sql(Arregla_Sql(MiSql), "", False, True)

    MiSql = "ALTER TABLE FAS ALTER COLUMN DESFAS VARCHAR(100)"
    Call Sql(Arregla_Sql(MiSql), "", False, True)

    MiSql = "ALTER TABLE DCO ADD OBSDCO MEMO"
    Call Sql(Arregla_Sql(MiSql), "", False, True)

    ' The ART columns are added only when Se_Sustituye_Tabla("ART") returns False; the rest of the
    ' step runs either way.
    If Not Se_Sustituye_Tabla("ART") Then
      ' NOT NULL with DEFAULT 'N' lets the column be added to a table that already has rows, each
      ' existing row receiving 'N'.
      MiSql = "ALTER TABLE ART ADD FTECSNART CHAR(1) NOT NULL DEFAULT 'N'"
      Call Sql(Arregla_Sql(MiSql), "", False, True)
      MiSql = "ALTER TABLE ART ADD FTECFEART DATETIME"
      Call Sql(Arregla_Sql(MiSql), "", False, True)
    End If

    MiSql = "ALTER TABLE DPCPREP ADD ESTDPCPREP CHAR(1) NOT NULL DEFAULT 'N'"
    Call Sql(Arregla_Sql(MiSql), "", False, True)

    MiSql = "ALTER TABLE OPE ADD CODPROOPE INTEGER"
    Call Sql(Arregla_Sql(MiSql), "", False, True)
    MiSql = "ALTER TABLE OPE ADD FCAAPMOPE DATETIME"
    Call Sql(Arregla_Sql(MiSql), "", False, True)
    MiSql = "ALTER TABLE OPE ADD ALTAOPE CHAR(1)"
    Call Sql(Arregla_Sql(MiSql), "", False, True)
    MiSql = "ALTER TABLE OPE ADD CONTOPE CHAR(1)"
    Call Sql(Arregla_Sql(MiSql), "", False, True)
    MiSql = "ALTER TABLE OPE ADD FCAEPIOPE DATETIME"
    Call Sql(Arregla_Sql(MiSql), "", False, True)
    MiSql = "ALTER TABLE OPE ADD ACTAOPE CHAR(1)"
    Call Sql(Arregla_Sql(MiSql), "", False, True)
    MiSql = "ALTER TABLE OPE ADD AUTMAQOPE CHAR(1)"
    Call Sql(Arregla_Sql(MiSql), "", False, True)
    MiSql = "ALTER TABLE OPE ADD PRL60OPE CHAR(1)"
    Call Sql(Arregla_Sql(MiSql), "", False, True)
    MiSql = "ALTER TABLE OPE ADD PRL6OPE CHAR(1)"
    Call Sql(Arregla_Sql(MiSql), "", False, True)
    MiSql = "ALTER TABLE OPE ADD PRL20OPE CHAR(1)"
    Call Sql(Arregla_Sql(MiSql), "", False, True)
    MiSql = "ALTER TABLE OPE ADD PRL8OPE CHAR(1)"
    Call Sql(Arregla_Sql(MiSql), "", False, True)
    MiSql = "ALTER TABLE OPE ADD FORALTOPE CHAR(1)"
    Call Sql(Arregla_Sql(MiSql), "", False, True)
    MiSql = "ALTER TABLE OPE ADD FORELEOPE CHAR(1)"
    Call Sql(Arregla_Sql(MiSql), "", False, True)

    MiSql = "ALTER TABLE PRO ADD DOCCIFPRO CHAR(1)"
    Call Sql(Arregla_Sql(MiSql), "", False, True)
    MiSql = "ALTER TABLE PRO ADD DOCIAEPRO CHAR(1)"
    Call Sql(Arregla_Sql(MiSql), "", False, True)
    MiSql = "ALTER TABLE PRO ADD DOCREAPRO CHAR(1)"
    Call Sql(Arregla_Sql(MiSql), "", False, True)
    MiSql = "ALTER TABLE PRO ADD DOCVCPPRO DATETIME"
    Call Sql(Arregla_Sql(MiSql), "", False, True)
    MiSql = "ALTER TABLE PRO ADD DOCVVSPRO DATETIME"
    Call Sql(Arregla_Sql(MiSql), "", False, True)

    MiSql = "ALTER TABLE PRO ADD DOCVSRPRO DATETIME"
    Call Sql(Arregla_Sql(MiSql), "", False, True)
    MiSql = "ALTER TABLE PRO ADD DOCIRCPRO DECIMAL"
    Call Sql(Arregla_Sql(MiSql), "", False, True)
    MiSql = "ALTER TABLE PRO ADD DOCVSCPRO DATETIME"
    Call Sql(Arregla_Sql(MiSql), "", False, True)
    MiSql = "ALTER TABLE PRO ADD DOCCAEPRO DATETIME"
    Call Sql(Arregla_Sql(MiSql), "", False, True)
    MiSql = "ALTER TABLE PRO ADD DOCFSSPRO DATETIME"
    Call Sql(Arregla_Sql(MiSql), "", False, True)
    MiSql = "ALTER TABLE PRO ADD DOCMESPRO CHAR(1)"
    Call Sql(Arregla_Sql(MiSql), "", False, True)

    ' PRODOC has one row per PROPRODOC, year and month, and the key below enforces that triple as
    ' unique.
    MiSql = "CREATE TABLE PRODOC ( PROPRODOC INTEGER NOT NULL ,  AÑOPRODOC INTEGER NOT NULL ,  MESPRODOC INTEGER NOT NULL ,  TCSPRODOC CHAR(1) NOT NULL ,  PTCPRODOC CHAR(1) NOT NULL ,  SALPRODOC CHAR(1) NOT NULL ,  OBSPRODOC VARCHAR(65) NOT NULL )"
    Call Sql(Arregla_Sql(MiSql), "", False, True)
    If SqlServer Then
      Call Sql("ALTER TABLE [PRODOC] WITH NOCHECK ADD CONSTRAINT [I_PRODOC] PRIMARY KEY CLUSTERED ([PROPRODOC],[AÑOPRODOC],[MESPRODOC]) ON [PRIMARY]", "", False, True)
    Else
      Call Sql("CREATE UNIQUE INDEX [I_PRODOC] ON [PRODOC]([PROPRODOC],[AÑOPRODOC],[MESPRODOC])", "", False, True)
    End If

    ' MiVersion is advanced before the closing UPDATE, so the next step method called derives its
    ' version from this new value.
    MiVersion = MiNueva
    Call Sql("UPDATE VERSION SET VER = '" & MiNueva & "'", "", False, True)

    Abriendo.Text = "Nueva versión " & MiNueva & " actualizada"
    Application.DoEvents()
  End Sub
  Public Sub Version_982_983()
    Dim MiNueva As String
    Dim Mig As Integer
    Mig = Val(Mid$(MiVersion, 3, 3)) + 1
    MiNueva = Mid$(MiVersion, 1, 2) & Format(Mig, "000")
    Call Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
    Call Depura("Actualizando versión " & MiVersion & " a " & MiNueva & " " & Datos_Catalogo_Usuario(), False)
    Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiNueva & ". Espere..."
    Cursor.Current = Cursors.WaitCursor
    Application.DoEvents()

    If Iniciando7 Then On Error Resume Next

    Dim MiSql As String
    ' Existing WCPE and WDPE rows get 'PEW' through the default, which is required because these
    ' columns join the primary keys rebuilt below.
    MiSql = "ALTER TABLE WCPE ADD DOCWCPE CHAR(3) NOT NULL DEFAULT 'PEW'"
    Call Sql(Arregla_Sql(MiSql), "", False, True)

    MiSql = "ALTER TABLE WDPE ADD DOCWDPE CHAR(3) NOT NULL DEFAULT 'PEW'"
    Call Sql(Arregla_Sql(MiSql), "", False, True)

    ' TIPWCPE is dropped and re-added as CHAR(1) NOT NULL DEFAULT '0', so any values it held are
    ' replaced by '0' in every existing row.
    MiSql = "ALTER TABLE WCPE DROP COLUMN TIPWCPE"
    Call Sql(Arregla_Sql(MiSql), "", False, True)

    MiSql = "ALTER TABLE WCPE ADD TIPWCPE CHAR(1) NOT NULL DEFAULT '0'"
    Call Sql(Arregla_Sql(MiSql), "", False, True)

    MiSql = "ALTER TABLE WDPE ADD TIPWDPE CHAR(1) NOT NULL DEFAULT '0'"
    Call Sql(Arregla_Sql(MiSql), "", False, True)

    ' The foreign key from WDPE is dropped before I_WCPE, because SQL Server refuses to drop a
    ' primary key that a foreign key still references.
    MiSql = "ALTER TABLE [WDPE] DROP CONSTRAINT [FK_WDPE_WCPE]"
    Call Sql(Arregla_Sql(MiSql), "", False, True)
    MiSql = "ALTER TABLE [WCPE] DROP CONSTRAINT [I_WCPE]"
    Call Sql(Arregla_Sql(MiSql), "", False, True)
    ' The new WCPE key spans DOCWCPE, TIPWCPE and NUMWCPE. The same NUMWCPE may now repeat under a
    ' different document or type code, but no row can repeat all three.
    MiSql = "ALTER TABLE [WCPE] WITH NOCHECK ADD CONSTRAINT [I_WCPE] PRIMARY KEY CLUSTERED ([DOCWCPE],[TIPWCPE],[NUMWCPE]) ON [PRIMARY]"
    Call Sql(Arregla_Sql(MiSql), "", False, True)

    MiSql = "ALTER TABLE [WDPE] DROP CONSTRAINT [I_WDPE]"
    Call Sql(Arregla_Sql(MiSql), "", False, True)
    ' WDPE's key gains the same two leading columns as WCPE, followed by its number and line.
    MiSql = "ALTER TABLE [WDPE] WITH NOCHECK ADD CONSTRAINT [I_WDPE] PRIMARY KEY CLUSTERED ([DOCWDPE],[TIPWDPE],[NUMWDPE],[LINWDPE]) ON [PRIMARY]"
    Call Sql(Arregla_Sql(MiSql), "", False, True)

    MiVersion = MiNueva
    Call Sql("UPDATE VERSION SET VER = '" & MiNueva & "'", "", False, True)

    Abriendo.Text = "Nueva versión " & MiNueva & " actualizada"
    Application.DoEvents()
  End Sub
  Public Sub Version_981_982()
    Dim MiNueva As String
    Dim Mig As Integer
    Mig = Val(Mid$(MiVersion, 3, 3)) + 1
    MiNueva = Mid$(MiVersion, 1, 2) & Format(Mig, "000")
    Call Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
    Dim Mitabla As DataSet
    Call Depura("Actualizando versión " & MiVersion & " a " & MiNueva & " " & Datos_Catalogo_Usuario(), False)
    Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiNueva & ". Espere..."
    Cursor.Current = Cursors.WaitCursor
    Application.DoEvents()

    If Iniciando7 Then On Error Resume Next

    ' Unlike the other steps, this one checks the actual columns first. It reads DPCPREP and adds
    ' UCADPCPREP only if the returned table lacks it.
    Mitabla = Datos.Sel("SELECT * FROM DPCPREP", "", "", False, False, "", "", False)
    ' Columns.IndexOf returns -1 when no column has that name, so a rerun on a schema that already
    ' has UCADPCPREP skips the ALTER.
    If Mitabla.Tables(0).Columns.IndexOf("UCADPCPREP") = -1 Then
      Call Sql("ALTER TABLE DPCPREP ADD UCADPCPREP DECIMAL", "", False, True)
    End If

    MiVersion = MiNueva
    Call Sql("UPDATE VERSION SET VER = '" & MiNueva & "'", "", False, True)

    Abriendo.Text = "Nueva versión " & MiNueva & " actualizada"
    Application.DoEvents()
  End Sub
  Public Sub Version_980_981()
    Dim MiNueva As String
    Dim Mig As Integer
    Mig = Val(Mid$(MiVersion, 3, 3)) + 1
    MiNueva = Mid$(MiVersion, 1, 2) & Format(Mig, "000")
    Call Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
    Call Depura("Actualizando versión " & MiVersion & " a " & MiNueva & " " & Datos_Catalogo_Usuario(), False)
    Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiNueva & ". Espere..."
    Cursor.Current = Cursors.WaitCursor
    Application.DoEvents()

    If Iniciando7 Then On Error Resume Next

    Dim MiSql As String
    ' CANESPOART and PESESPOART follow the same ART guard as the other steps. The ESPO flag
    ' columns on CRC, CPC, CAC and CFC are added unconditionally.
    If Not Se_Sustituye_Tabla("ART") Then
      MiSql = "ALTER TABLE ART ADD CANESPOART DECIMAL"
      Call Sql(Arregla_Sql(MiSql), "", False, True)
      MiSql = "ALTER TABLE ART ADD PESESPOART DECIMAL"
      Call Sql(Arregla_Sql(MiSql), "", False, True)
    End If

    MiSql = "ALTER TABLE CRC ADD ESPOCRC CHAR(1)"
    Call Sql(Arregla_Sql(MiSql), "", False, True)
    MiSql = "ALTER TABLE CPC ADD ESPOCPC CHAR(1)"
    Call Sql(Arregla_Sql(MiSql), "", False, True)
    MiSql = "ALTER TABLE CAC ADD ESPOCAC CHAR(1)"
    Call Sql(Arregla_Sql(MiSql), "", False, True)
    MiSql = "ALTER TABLE CFC ADD ESPOCFC CHAR(1)"
    Call Sql(Arregla_Sql(MiSql), "", False, True)

    MiVersion = MiNueva
    Call Sql("UPDATE VERSION SET VER = '" & MiNueva & "'", "", False, True)

    Abriendo.Text = "Nueva versión " & MiNueva & " actualizada"
    Application.DoEvents()
  End Sub
  Public Sub Version_979_980()
    Dim MiNueva As String
    Dim Mig As Integer
    Mig = Val(Mid$(MiVersion, 3, 3)) + 1
    MiNueva = Mid$(MiVersion, 1, 2) & Format(Mig, "000")
    Call Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
    Call Depura("Actualizando versión " & MiVersion & " a " & MiNueva & " " & Datos_Catalogo_Usuario(), False)
    Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiNueva & ". Espere..."
    Cursor.Current = Cursors.WaitCursor
    Application.DoEvents()

    If Iniciando7 Then On Error Resume Next

    Dim MiSql As String
    ' All ten ART columns, including the two MEMO ones, are added only when
    ' Se_Sustituye_Tabla("ART") returns False.
    If Not Se_Sustituye_Tabla("ART") Then
      MiSql = "ALTER TABLE ART ADD DETIART VARCHAR(65)"
      Call Sql(Arregla_Sql(MiSql), "", False, True)
      MiSql = "ALTER TABLE ART ADD DETIIART VARCHAR(65)"
      Call Sql(Arregla_Sql(MiSql), "", False, True)
      MiSql = "ALTER TABLE ART ADD DETIFART VARCHAR(65)"
      Call Sql(Arregla_Sql(MiSql), "", False, True)
      MiSql = "ALTER TABLE ART ADD DETIAART VARCHAR(65)"
      Call Sql(Arregla_Sql(MiSql), "", False, True)
      MiSql = "ALTER TABLE ART ADD DETITART VARCHAR(65)"
      Call Sql(Arregla_Sql(MiSql), "", False, True)
      MiSql = "ALTER TABLE ART ADD DETIOART VARCHAR(65)"
      Call Sql(Arregla_Sql(MiSql), "", False, True)
      MiSql = "ALTER TABLE ART ADD CONSAART VARCHAR(80)"
      Call Sql(Arregla_Sql(MiSql), "", False, True)
      MiSql = "ALTER TABLE ART ADD CONSTART VARCHAR(80)"
      Call Sql(Arregla_Sql(MiSql), "", False, True)

      MiSql = "ALTER TABLE ART ADD DTECAART MEMO"
      Call Sql(Arregla_Sql(MiSql), "", False, True)
      MiSql = "ALTER TABLE ART ADD DTECTART MEMO"
      Call Sql(Arregla_Sql(MiSql), "", False, True)
    End If

    ' ETIEAN gets an A and a B variant of each DETI*ART name, and these are added whatever
    ' Se_Sustituye_Tabla returns.
    MiSql = "ALTER TABLE ETIEAN ADD DETIAART VARCHAR(65)"
    Call Sql(Arregla_Sql(MiSql), "", False, True)
    MiSql = "ALTER TABLE ETIEAN ADD DETIBART VARCHAR(65)"
    Call Sql(Arregla_Sql(MiSql), "", False, True)
    MiSql = "ALTER TABLE ETIEAN ADD DETIIAART VARCHAR(65)"
    Call Sql(Arregla_Sql(MiSql), "", False, True)
    MiSql = "ALTER TABLE ETIEAN ADD DETIIBART VARCHAR(65)"
    Call Sql(Arregla_Sql(MiSql), "", False, True)
    MiSql = "ALTER TABLE ETIEAN ADD DETIFAART VARCHAR(65)"
    Call Sql(Arregla_Sql(MiSql), "", False, True)
    MiSql = "ALTER TABLE ETIEAN ADD DETIFBART VARCHAR(65)"
    Call Sql(Arregla_Sql(MiSql), "", False, True)
    MiSql = "ALTER TABLE ETIEAN ADD DETIAAART VARCHAR(65)"
    Call Sql(Arregla_Sql(MiSql), "", False, True)
    MiSql = "ALTER TABLE ETIEAN ADD DETIABART VARCHAR(65)"
    Call Sql(Arregla_Sql(MiSql), "", False, True)
    MiSql = "ALTER TABLE ETIEAN ADD DETIOAART VARCHAR(65)"
    Call Sql(Arregla_Sql(MiSql), "", False, True)
    MiSql = "ALTER TABLE ETIEAN ADD DETIOBART VARCHAR(65)"
    Call Sql(Arregla_Sql(MiSql), "", False, True)

    ' The new version reaches VERSION only after every statement above has run or, under
    ' Iniciando7, been skipped on error.
    MiVersion = MiNueva
    Call Sql("UPDATE VERSION SET VER = '" & MiNueva & "'", "", False, True)

    Abriendo.Text = "Nueva versión " & MiNueva & " actualizada"
    Application.DoEvents()
  End Sub

End Class
