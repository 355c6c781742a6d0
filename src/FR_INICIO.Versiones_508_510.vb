' Two schema-upgrade steps on the startup form each raise the stored database version number by
' one. Both follow the same sequence: derive the next version from the shared MiVersion, write an
' X-prefixed marker into the VERSION table, log and show progress on Abriendo, run their schema
' and data statements through Datos.Sql, then store the new version in MiVersion and in VERSION.
' Neither step checks MiVersion's current value, so each step adds one to whatever number is
' there, and calling them in sequence chains them because each rewrites MiVersion. Statements
' branch on SqlServer to pick column types and key syntax for the two database backends.
Partial Public Class FR_INICIO
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Adds many columns to OPE, then creates six code tables (two-character code plus description)
    ''' and four link tables that pair one of those codes with an integer OPE value.
    ''' </summary>
    Public Sub Version_509_510()
        Dim MiNewVersion As String

        ' Characters 3 to 5 of MiVersion hold the number and the first two are kept as they are.
        ' For a value like XY509, Val("509") + 1 gives 510 and Format pads to three digits, giving
        ' XY510. If those characters do not start with digits, Val yields 0 and the result ends in
        ' 001. At 999 the sum is 1000, which Format writes with four digits, so the version string
        ' grows by one character.
        Dim MiNewNumero As Integer = Val(Mid(MiVersion, 3, 3)) + 1
        MiNewVersion = Mid(MiVersion, 1, 2) + Format(MiNewNumero, "000")

        ' While the upgrade runs, the stored value is the old version with an X in front. The
        ' plain new version replaces it only at the very end, so if the method stops early the
        ' table holds neither the old nor the new version.
        Dim Sql As String = "UPDATE VERSION SET VER = 'X" + MiVersion + "'"

        Call Datos.Sql(Sql, "", False, True)
        ' Progress goes to the log with the catalog and user from Datos_Catalogo_Usuario and to
        ' the Abriendo label, which also shows Glo_Catalogo.
        Call Depura("Actualizando versión " + MiVersion + " a " + MiNewVersion + " " + Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" + Glo_Catalogo + ") Actualizando versión " + MiVersion + " a " + MiNewVersion + ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        ' Lets the form repaint the label and the wait cursor before the long run of statements
        ' starts.
        System.Windows.Forms.Application.DoEvents()

        ' When Iniciando7 is true, a statement that raises an error is skipped and the next one
        ' runs. A repeat run over a database that already has some of these columns or tables
        ' therefore still reaches the final version update. When it is false, a raised error
        ' leaves the method before that update and the X marker stays.
        If Iniciando7 Then On Error Resume Next
        ' Each new OPE column goes through Arregla_Sql before Datos.Sql, and every statement runs
        ' on its own. A failure on one column does not undo the columns added before it.
        Sql = "ALTER TABLE OPE ADD FNAOPE DATE"
        Call Datos.Sql(Arregla_Sql(Sql), "", False, True)
        Sql = "ALTER TABLE OPE ADD PAIOPE VARCHAR(50)"
        Call Datos.Sql(Arregla_Sql(Sql), "", False, True)
        Sql = "ALTER TABLE OPE ADD NOMPAOPE VARCHAR(50)"
        Call Datos.Sql(Arregla_Sql(Sql), "", False, True)
        Sql = "ALTER TABLE OPE ADD NOMMAOPE VARCHAR(50)"
        Call Datos.Sql(Arregla_Sql(Sql), "", False, True)
        Sql = "ALTER TABLE OPE ADD ESTCIVOPE CHAR(1)"
        Call Datos.Sql(Arregla_Sql(Sql), "", False, True)
        Sql = "ALTER TABLE OPE ADD MEDESTOPE DECIMAL"
        Call Datos.Sql(Arregla_Sql(Sql), "", False, True)
        Sql = "ALTER TABLE OPE ADD MEDPESOPE DECIMAL"
        Call Datos.Sql(Arregla_Sql(Sql), "", False, True)
        Sql = "ALTER TABLE OPE ADD MEDTPAOPE CHAR(10)"
        Call Datos.Sql(Arregla_Sql(Sql), "", False, True)
        Sql = "ALTER TABLE OPE ADD MEDTCUOPE CHAR(10)"
        Call Datos.Sql(Arregla_Sql(Sql), "", False, True)
        Sql = "ALTER TABLE OPE ADD MEDTCAOPE CHAR(10)"
        Call Datos.Sql(Arregla_Sql(Sql), "", False, True)
        Sql = "ALTER TABLE OPE ADD CLRPOPE CHAR(2)"
        Call Datos.Sql(Arregla_Sql(Sql), "", False, True)
        Sql = "ALTER TABLE OPE ADD FEBOPE DATE"
        Call Datos.Sql(Arregla_Sql(Sql), "", False, True)
        Sql = "ALTER TABLE OPE ADD PUNOPE DECIMAL"
        Call Datos.Sql(Arregla_Sql(Sql), "", False, True)
        Sql = "ALTER TABLE OPE ADD COCHOPE CHAR(1)"
        Call Datos.Sql(Arregla_Sql(Sql), "", False, True)
        Sql = "ALTER TABLE OPE ADD MOTOOPE CHAR(1)"
        Call Datos.Sql(Arregla_Sql(Sql), "", False, True)
        Sql = "ALTER TABLE OPE ADD NESTOPE CHAR(2)"
        Call Datos.Sql(Arregla_Sql(Sql), "", False, True)
        Sql = "ALTER TABLE OPE ADD FESTOPE DATE"
        Call Datos.Sql(Arregla_Sql(Sql), "", False, True)
        Sql = "ALTER TABLE OPE ADD CURSOPE MEMO"
        Call Datos.Sql(Arregla_Sql(Sql), "", False, True)
        Sql = "ALTER TABLE OPE ADD NOFIOPE CHAR(1)"
        Call Datos.Sql(Arregla_Sql(Sql), "", False, True)
        Sql = "ALTER TABLE OPE ADD NINTOPE CHAR(1)"
        Call Datos.Sql(Arregla_Sql(Sql), "", False, True)
        Sql = "ALTER TABLE OPE ADD MANIOPE CHAR(1)"
        Call Datos.Sql(Arregla_Sql(Sql), "", False, True)
        ' Twenty-one CHAR(1) columns follow one pattern: T, then one of L M X J V S D, then one of
        ' M T N, then OPE. The double space after ADD does not change the statement.
        Sql = "ALTER TABLE OPE ADD  TLMOPE CHAR(1)"
        Call Datos.Sql(Arregla_Sql(Sql), "", False, True)
        Sql = "ALTER TABLE OPE ADD  TMMOPE CHAR(1)"
        Call Datos.Sql(Arregla_Sql(Sql), "", False, True)
        Sql = "ALTER TABLE OPE ADD  TXMOPE CHAR(1)"
        Call Datos.Sql(Arregla_Sql(Sql), "", False, True)
        Sql = "ALTER TABLE OPE ADD  TJMOPE CHAR(1)"
        Call Datos.Sql(Arregla_Sql(Sql), "", False, True)
        Sql = "ALTER TABLE OPE ADD  TVMOPE CHAR(1)"
        Call Datos.Sql(Arregla_Sql(Sql), "", False, True)
        Sql = "ALTER TABLE OPE ADD  TSMOPE CHAR(1)"
        Call Datos.Sql(Arregla_Sql(Sql), "", False, True)
        Sql = "ALTER TABLE OPE ADD  TDMOPE CHAR(1)"
        Call Datos.Sql(Arregla_Sql(Sql), "", False, True)
        Sql = "ALTER TABLE OPE ADD  TLTOPE CHAR(1)"
        Call Datos.Sql(Arregla_Sql(Sql), "", False, True)
        Sql = "ALTER TABLE OPE ADD  TMTOPE CHAR(1)"
        Call Datos.Sql(Arregla_Sql(Sql), "", False, True)
        Sql = "ALTER TABLE OPE ADD  TXTOPE CHAR(1)"
        Call Datos.Sql(Arregla_Sql(Sql), "", False, True)
        Sql = "ALTER TABLE OPE ADD  TJTOPE CHAR(1)"
        Call Datos.Sql(Arregla_Sql(Sql), "", False, True)
        Sql = "ALTER TABLE OPE ADD  TVTOPE CHAR(1)"
        Call Datos.Sql(Arregla_Sql(Sql), "", False, True)
        Sql = "ALTER TABLE OPE ADD  TSTOPE CHAR(1)"
        Call Datos.Sql(Arregla_Sql(Sql), "", False, True)
        Sql = "ALTER TABLE OPE ADD  TDTOPE CHAR(1)"
        Call Datos.Sql(Arregla_Sql(Sql), "", False, True)
        Sql = "ALTER TABLE OPE ADD  TLNOPE CHAR(1)"
        Call Datos.Sql(Arregla_Sql(Sql), "", False, True)
        Sql = "ALTER TABLE OPE ADD  TMNOPE CHAR(1)"
        Call Datos.Sql(Arregla_Sql(Sql), "", False, True)
        Sql = "ALTER TABLE OPE ADD  TXNOPE CHAR(1)"
        Call Datos.Sql(Arregla_Sql(Sql), "", False, True)
        Sql = "ALTER TABLE OPE ADD  TJNOPE CHAR(1)"
        Call Datos.Sql(Arregla_Sql(Sql), "", False, True)
        Sql = "ALTER TABLE OPE ADD  TVNOPE CHAR(1)"
        Call Datos.Sql(Arregla_Sql(Sql), "", False, True)
        Sql = "ALTER TABLE OPE ADD  TSNOPE CHAR(1)"
        Call Datos.Sql(Arregla_Sql(Sql), "", False, True)
        Sql = "ALTER TABLE OPE ADD  TDNOPE CHAR(1)"
        Call Datos.Sql(Arregla_Sql(Sql), "", False, True)
        ' The five image columns are IMAGE on SQL Server and OLEOBJECT otherwise. The first column
        ' is named IMADNI1OPE in the SQL Server branch and IMADNI2OPE in the other, so the name
        ' that exists depends on the backend.
        If SqlServer Then
            Sql = "ALTER TABLE OPE ADD IMADNI1OPE IMAGE"
            Call Datos.Sql(Arregla_Sql(Sql), "", False, True)
            Sql = "ALTER TABLE OPE ADD IMA1OPE IMAGE"
            Call Datos.Sql(Arregla_Sql(Sql), "", False, True)
            Sql = "ALTER TABLE OPE ADD IMA2OPE IMAGE"
            Call Datos.Sql(Arregla_Sql(Sql), "", False, True)
            Sql = "ALTER TABLE OPE ADD IMA3OPE IMAGE"
            Call Datos.Sql(Arregla_Sql(Sql), "", False, True)
            Sql = "ALTER TABLE OPE ADD IMA4OPE IMAGE"
            Call Datos.Sql(Arregla_Sql(Sql), "", False, True)
        Else
            Sql = "ALTER TABLE OPE ADD IMADNI2OPE OLEOBJECT"
            Call Datos.Sql(Arregla_Sql(Sql), "", False, True)
            Sql = "ALTER TABLE OPE ADD IMA1OPE OLEOBJECT"
            Call Datos.Sql(Arregla_Sql(Sql), "", False, True)
            Sql = "ALTER TABLE OPE ADD IMA2OPE OLEOBJECT"
            Call Datos.Sql(Arregla_Sql(Sql), "", False, True)
            Sql = "ALTER TABLE OPE ADD IMA3OPE OLEOBJECT"
            Call Datos.Sql(Arregla_Sql(Sql), "", False, True)
            Sql = "ALTER TABLE OPE ADD IMA4OPE OLEOBJECT"
            Call Datos.Sql(Arregla_Sql(Sql), "", False, True)
        End If
        ' Each code table is created first and keyed just after it, so the key statement assumes
        ' the table exists. Under Resume Next, a failed CREATE on an existing table still lets the
        ' key statement run against that table.
        Sql = "CREATE TABLE CLRP ( CODCLRP CHAR(2) NOT NULL , " +
              " DESCLRP VARCHAR(50) ) " +
              " "
        Call Datos.Sql(Arregla_Sql(Sql), "", False, True)
        If SqlServer Then
            ' Key statements skip Arregla_Sql, unlike the CREATE TABLE before them, so their
            ' bracketed syntax reaches the database as written. SQL Server gets a clustered
            ' primary key and the other backend a unique index. Either way a duplicate CODCLRP is
            ' rejected.
            Sql = "ALTER TABLE [CLRP] WITH NOCHECK ADD CONSTRAINT [I_CLRP] PRIMARY KEY CLUSTERED ([CODCLRP]) ON [PRIMARY]"
            Call Datos.Sql(Sql, "", False, True)
        Else
            Sql = "CREATE UNIQUE INDEX [I_CLRP] ON [CLRP]([CODCLRP])"
            Call Datos.Sql(Sql, "", False, True)
        End If
        ' CAT, PER, NEST, IDI and ACT repeat the CLRP shape exactly: CHAR(2) NOT NULL code,
        ' VARCHAR(50) description, keyed on the code.
        Sql = "CREATE TABLE CAT ( CODCAT CHAR(2) NOT NULL , " +
         " DESCAT VARCHAR(50) ) " +
         " "
        Call Datos.Sql(Arregla_Sql(Sql), "", False, True)
        If SqlServer Then
            Sql = "ALTER TABLE [CAT] WITH NOCHECK ADD CONSTRAINT [I_CAT] PRIMARY KEY CLUSTERED ([CODCAT]) ON [PRIMARY]"
            Call Datos.Sql(Sql, "", False, True)
        Else
            Sql = "CREATE UNIQUE INDEX [I_CAT] ON [CAT]([CODCAT])"
            Call Datos.Sql(Sql, "", False, True)
        End If
        Sql = "CREATE TABLE PER ( CODPER CHAR(2) NOT NULL , " +
        " DESPER VARCHAR(50) ) " +
        " "
        Call Datos.Sql(Arregla_Sql(Sql), "", False, True)
        If SqlServer Then
            Sql = "ALTER TABLE [PER] WITH NOCHECK ADD CONSTRAINT [I_PER] PRIMARY KEY CLUSTERED ([CODPER]) ON [PRIMARY]"
            Call Datos.Sql(Sql, "", False, True)
        Else
            Sql = "CREATE UNIQUE INDEX [I_PER] ON [PER]([CODPER])"
            Call Datos.Sql(Sql, "", False, True)
        End If
        Sql = "CREATE TABLE NEST ( CODNEST CHAR(2) NOT NULL , " +
        " DESNEST VARCHAR(50) ) " +
        " "
        Call Datos.Sql(Arregla_Sql(Sql), "", False, True)
        If SqlServer Then
            Sql = "ALTER TABLE [NEST] WITH NOCHECK ADD CONSTRAINT [I_NEST] PRIMARY KEY CLUSTERED ([CODNEST]) ON [PRIMARY]"
            Call Datos.Sql(Sql, "", False, True)
        Else
            Sql = "CREATE UNIQUE INDEX [I_NEST] ON [NEST]([CODNEST])"
            Call Datos.Sql(Sql, "", False, True)
        End If

        Sql = "CREATE TABLE IDI ( CODIDI CHAR(2) NOT NULL , " +
            " DESIDI VARCHAR(50) ) " +
            " "
        Call Datos.Sql(Arregla_Sql(Sql), "", False, True)
        If SqlServer Then
            Sql = "ALTER TABLE [IDI] WITH NOCHECK ADD CONSTRAINT [I_IDI] PRIMARY KEY CLUSTERED ([CODIDI]) ON [PRIMARY]"
            Call Datos.Sql(Sql, "", False, True)
        Else
            Sql = "CREATE UNIQUE INDEX [I_IDI] ON [IDI]([CODIDI])"
            Call Datos.Sql(Sql, "", False, True)
        End If
        Sql = "CREATE TABLE ACT ( CODACT CHAR(2) NOT NULL , " +
            " DESACT VARCHAR(50) ) " +
            " "
        Call Datos.Sql(Arregla_Sql(Sql), "", False, True)
        If SqlServer Then
            Sql = "ALTER TABLE [ACT] WITH NOCHECK ADD CONSTRAINT [I_ACT] PRIMARY KEY CLUSTERED ([CODACT]) ON [PRIMARY]"
            Call Datos.Sql(Sql, "", False, True)
        Else
            Sql = "CREATE UNIQUE INDEX [I_ACT] ON [ACT]([CODACT])"
            Call Datos.Sql(Sql, "", False, True)
        End If

        ' Link tables use a two-column key of code plus OPE integer. An OPE value can appear with
        ' many codes, but each code/OPE pair can appear only once.
        Sql = "CREATE TABLE COPE ( CATCOPE CHAR(2) NOT NULL , " +
          " OPECOPE INT NOT NULL ) " +
          " "
        Call Datos.Sql(Arregla_Sql(Sql), "", False, True)
        If SqlServer Then
            Sql = "ALTER TABLE [COPE] WITH NOCHECK ADD CONSTRAINT [I_COPE] PRIMARY KEY CLUSTERED ([CATCOPE],[OPECOPE]) ON [PRIMARY]"
            Call Datos.Sql(Sql, "", False, True)
        Else
            Sql = "CREATE UNIQUE INDEX [I_COPE] ON [COPE]([CATCOPE],[OPECOPE])"
            Call Datos.Sql(Sql, "", False, True)
        End If

        Sql = "CREATE TABLE POPE ( PERPOPE CHAR(2) NOT NULL , " +
        " OPEPOPE INT NOT NULL ) " +
        " "
        Call Datos.Sql(Arregla_Sql(Sql), "", False, True)
        If SqlServer Then
            Sql = "ALTER TABLE [POPE] WITH NOCHECK ADD CONSTRAINT [I_POPE] PRIMARY KEY CLUSTERED ([PERPOPE],[OPEPOPE]) ON [PRIMARY]"
            Call Datos.Sql(Sql, "", False, True)
        Else
            Sql = "CREATE UNIQUE INDEX [I_POPE] ON [POPE]([PERPOPE],[OPEPOPE])"
            Call Datos.Sql(Sql, "", False, True)
        End If

        Sql = "CREATE TABLE AOPE ( ACTAOPE CHAR(2) NOT NULL , " +
       " OPEAOPE INT NOT NULL ) " +
       " "
        Call Datos.Sql(Arregla_Sql(Sql), "", False, True)
        If SqlServer Then
            Sql = "ALTER TABLE [AOPE] WITH NOCHECK ADD CONSTRAINT [I_AOPE] PRIMARY KEY CLUSTERED ([ACTAOPE],[OPEAOPE]) ON [PRIMARY]"
            Call Datos.Sql(Sql, "", False, True)
        Else
            Sql = "CREATE UNIQUE INDEX [I_AOPE] ON [AOPE]([ACTAOPE],[OPEAOPE])"
            Call Datos.Sql(Sql, "", False, True)
        End If
        ' IOPE follows the same link shape and adds two nullable one-character columns that are
        ' not part of its key.
        Sql = "CREATE TABLE IOPE ( IDIIOPE CHAR(2) NOT NULL , " +
      " OPEIOPE INT NOT NULL, " +
      " NIVIOPE CHAR(1) , " +
      " EVAIOPE CHAR(1) ) " +
      " "
        Call Datos.Sql(Arregla_Sql(Sql), "", False, True)
        If SqlServer Then
            Sql = "ALTER TABLE [IOPE] WITH NOCHECK ADD CONSTRAINT [I_IOPE] PRIMARY KEY CLUSTERED ([IDIIOPE],[OPEIOPE]) ON [PRIMARY]"
            Call Datos.Sql(Sql, "", False, True)
        Else
            Sql = "CREATE UNIQUE INDEX [I_IOPE] ON [IOPE]([IDIIOPE],[OPEIOPE])"
            Call Datos.Sql(Sql, "", False, True)
        End If


        ' MiVersion is updated before the table write, so a later step called after this one
        ' derives its number from the new value.
        MiVersion = MiNewVersion
        Sql = "UPDATE VERSION SET VER = '" + MiNewVersion + "'"
        Call Datos.Sql(Sql, "", False, True)
        ' The label now reports success. Nothing in this method restores the cursor set to
        ' WaitCursor earlier.
        Abriendo.Text = "Nueva versión " + MiNewVersion + " actualizada"
        System.Windows.Forms.Application.DoEvents()
    End Sub
    ''' <summary>
    ''' Adds a one-character column TALBCO to BCO and sets it to S for the single bank code T. It
    ''' uses the same version increment, X marker and error handling as Version_509_510.
    ''' </summary>
    Public Sub Version_508_509()
        Dim MiNewVersion As String

        Dim MiNewNumero As Integer = Val(Mid(MiVersion, 3, 3)) + 1
        MiNewVersion = Mid(MiVersion, 1, 2) + Format(MiNewNumero, "000")

        Dim Sql As String = "UPDATE VERSION SET VER = 'X" + MiVersion + "'"

        Call Datos.Sql(Sql, "", False, True)
        Call Depura("Actualizando versión " + MiVersion + " a " + MiNewVersion + " " + Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" + Glo_Catalogo + ") Actualizando versión " + MiVersion + " a " + MiNewVersion + ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        System.Windows.Forms.Application.DoEvents()

        If Iniciando7 Then On Error Resume Next
        If SqlServer Then
            ' Only the SQL Server branch declares DEFAULT 'N', which supplies the value for rows
            ' inserted later without TALBCO. The other backend's column has no default.
            Sql = "ALTER TABLE BCO ADD TALBCO CHAR(1) DEFAULT 'N'"
            Call Datos.Sql(Arregla_Sql(Sql), "", False, True)
        Else
            Sql = "ALTER TABLE BCO ADD TALBCO CHAR(1)"
            Call Datos.Sql(Arregla_Sql(Sql), "", False, True)
        End If

        ' This update runs on both backends and after either form of the ALTER. Only rows with
        ' CODBCO = 'T' are set. Other rows keep whatever value the ALTER gave them.
        Sql = "UPDATE BCO SET TALBCO = 'S' WHERE CODBCO= 'T'"
        Call Datos.Sql(Sql, "", False, True)

        ' Storing the new version here and in VERSION is what lets a following step, such as
        ' Version_509_510, start from this result.
        MiVersion = MiNewVersion
        Sql = "UPDATE VERSION SET VER = '" + MiNewVersion + "'"
        Call Datos.Sql(Sql, "", False, True)
        Abriendo.Text = "Nueva versión " + MiNewVersion + " actualizada"
        System.Windows.Forms.Application.DoEvents()
    End Sub
End Class
