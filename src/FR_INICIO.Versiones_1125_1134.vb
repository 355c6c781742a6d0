' Upgrades the database schema one version number at a time, with each public sub moving the
' stored version from one four-digit number to the next. Every sub follows the same sequence: it
' computes the next version string from the shared MiVersion field, marks the VERSION table with
' an "X"-prefixed copy of the current version, shows progress on the Abriendo control, runs its
' DDL through Sql (mostly via Arregla_Sql), and finally writes the new number to both MiVersion
' and VERSION. Each sub reads MiVersion and leaves it incremented, so calling them in ascending
' order walks a database through consecutive versions. Later steps drop and recreate tables made
' by earlier ones, as with PMC and CINCAJ, so rows in those tables are not carried over.
Partial Public Class FR_INICIO
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Creates the DMCH table. Its key order is NUMDMCH, LINDMCH, TIPDMCH, DOCDMCH, which differs
    ''' from the column order of the table.
    ''' </summary>
    Public Sub [Version_1133_1134]()
        Dim MiVersionNueva As String
        Dim SqlQ As String
        ' The new version keeps the first two characters and adds one to the four characters after
        ' them, padded to four digits. For example, "AB1133" gives Val("1133") = 1133, plus one is
        ' 1134, so the result is "AB1134"; "AB0099" gives "AB0100". Any characters past the sixth
        ' are dropped.
        MiVersionNueva = Microsoft.VisualBasic.Left(MiVersion, 2) & Format(CInt([Val](Microsoft.VisualBasic.Mid(MiVersion, 3, 4)) + 1), "0000")
        ' This runs before any change, so until the final update the stored value matches neither
        ' the old nor the new version.
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")
        Depura("Actualizando versión " & MiVersion & " a " & MiVersionNueva & " " & Datos_Catalogo_Usuario)
        ' The progress text names the catalogue and both versions. The DoEvents call below lets
        ' the label and the wait cursor repaint before the SQL blocks the UI thread.
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiVersionNueva & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        ' When Iniciando7 is set, every later failing statement in this sub is skipped, so DDL
        ' that fails on an existing or missing object does not stop the step and the version is
        ' still advanced. Without it, the first error leaves the sub with VERSION still holding
        ' the "X" value and MiVersion unchanged.
        If Iniciando7 Then On Error Resume Next
        SqlQ = "CREATE TABLE DMCH ( DOCDMCH CHAR(3) NOT NULL ,  TIPDMCH CHAR(1) NOT NULL ,  NUMDMCH INTEGER NOT NULL ,  LINDMCH INTEGER NOT NULL ,  CODDMCH VARCHAR(15) NOT NULL ,  LOTDMCH VARCHAR(20) NOT NULL ,  OPCDMCH CHAR(1) NOT NULL ,  CAJDMCH INTEGER NOT NULL ,  HORDMCH DECIMAL NOT NULL )"
        ' Arregla_Sql is applied to the CREATE TABLE text but not to the bracketed key statements
        ' below, which go to Sql as written.
        Sql(Arregla_Sql(SqlQ))
        ' SQL Server gets a clustered primary key added WITH NOCHECK. Other back ends get a unique
        ' index with the same name and columns, so uniqueness holds on both.
        If SqlServer Then
            Sql("ALTER TABLE [DMCH] WITH NOCHECK ADD CONSTRAINT [I_DMCH] PRIMARY KEY CLUSTERED ([NUMDMCH],[LINDMCH],[TIPDMCH],[DOCDMCH]) ON [PRIMARY]")
        Else
            Sql("CREATE UNIQUE INDEX [I_DMCH] ON [DMCH]([NUMDMCH],[LINDMCH],[TIPDMCH],[DOCDMCH])")
        End If
        ' MiVersion is updated before VERSION is written, so a following step computes its number
        ' from this one's result.
        MiVersion = MiVersionNueva
        ' This final write replaces the "X" marker. It runs only once every earlier statement has
        ' either succeeded or been skipped.
        Sql("UPDATE VERSION SET VER = '" & MiVersionNueva & "'")
        Abriendo.Text = "Nueva versión " & MiVersionNueva & " actualizada"
        Application.DoEvents()
    End Sub
    ''' <summary>
    ''' Replaces the CINCAJ table created by Version_1127_1128: the integer key NUMCINCAJ becomes
    ''' the 12-character CODCINCAJ, and DPCPREP gains CINDPCPREP of the same width.
    ''' </summary>
    Public Sub [Version_1132_1133]()
        Dim MiVersionNueva As String
        Dim SqlQ As String
        MiVersionNueva = Microsoft.VisualBasic.Left(MiVersion, 2) & Format(CInt([Val](Microsoft.VisualBasic.Mid(MiVersion, 3, 4)) + 1), "0000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")
        Depura("Actualizando versión " & MiVersion & " a " & MiVersionNueva & " " & Datos_Catalogo_Usuario)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiVersionNueva & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next
        ' Dropping first discards the existing CINCAJ rows. Where the table is absent this
        ' statement fails, and it is passed over only when Iniciando7 is set.
        Sql("DROP TABLE CINCAJ")
        SqlQ = "CREATE TABLE CINCAJ ( CODCINCAJ CHAR(12) NOT NULL ,  ENTCINCAJ CHAR(02) NOT NULL ,  SALCINCAJ CHAR(02) NOT NULL ,  PEDCINCAJ INTEGER NOT NULL ,  CAJCINCAJ INTEGER NOT NULL ,  FECCINCAJ DATE NOT NULL ,  HORCINCAJ DECIMAL NOT NULL ,  USUCINCAJ CHAR(10) NOT NULL ,  ESTCINCAJ CHAR(01) NOT NULL )"
        Sql(Arregla_Sql(SqlQ))
        If SqlServer Then
            Sql("ALTER TABLE [CINCAJ] WITH NOCHECK ADD CONSTRAINT [I_CINCAJ] PRIMARY KEY CLUSTERED ([CODCINCAJ]) ON [PRIMARY]")
        Else
            Sql("CREATE UNIQUE INDEX [I_CINCAJ] ON [CINCAJ]([CODCINCAJ])")
        End If
        ' The new column has no NOT NULL, so existing DPCPREP rows accept it with nulls.
        SqlQ = "ALTER TABLE DPCPREP ADD CINDPCPREP CHAR(12)"
        Sql(Arregla_Sql(SqlQ))
        ' Views runs after both schema changes and before the new version is stored.
        Views()
        MiVersion = MiVersionNueva
        Sql("UPDATE VERSION SET VER = '" & MiVersionNueva & "'")
        Abriendo.Text = "Nueva versión " & MiVersionNueva & " actualizada"
        Application.DoEvents()
    End Sub
    ''' <summary>
    ''' Rebuilds the VI_LOTES_DIAS view. Dropping it first lets the CREATE VIEW succeed when an
    ''' older definition exists.
    ''' </summary>
    Public Sub [Version_1131_1132]()
        Dim MiVersionNueva As String
        Dim SqlViewName As String
        MiVersionNueva = Microsoft.VisualBasic.Left(MiVersion, 2) & Format(CInt([Val](Microsoft.VisualBasic.Mid(MiVersion, 3, 4)) + 1), "0000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")
        Depura("Actualizando versión " & MiVersion & " a " & MiVersionNueva & " " & Datos_Catalogo_Usuario)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiVersionNueva & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next
        SqlViewName = "VI_LOTES_DIAS"
        ' The existence check looks in SYSOBJECTS for a view (TYPE 'V') of this name, so the DROP
        ' runs only when the view is present and a first run does not fail here.
        Sql("IF EXISTS (SELECT NAME FROM SYSOBJECTS WHERE NAME = '" & SqlViewName & "' AND TYPE = 'V') DROP VIEW " & SqlViewName)
        ' The view merges VI_XEYS rows with EOR = 'E' and every DPCPREP row, renaming the DPCPREP
        ' columns to ARTICULO, LOTE, FECHA and ALMACEN. DISTINCT over the UNION ALL leaves one row
        ' per article, lot, date and warehouse combination found in either source.
        Sql("CREATE VIEW " & SqlViewName & " AS " _
          & "SELECT DISTINCT ARTICULO, LOTE, FECHA, ALMACEN FROM " _
          & " (SELECT ARTICULO, LOTE, FECHA, ALMACEN FROM VI_XEYS WHERE EOR = 'E' " _
          & " UNION ALL " _
          & " SELECT ARTDPCPREP AS ARTICULO, LOTDPCPREP AS LOTE, FECDPCPREP AS FECHA, ALMDPCPREP AS ALMACEN FROM DPCPREP) X " _
          & " ")
        MiVersion = MiVersionNueva
        Sql("UPDATE VERSION SET VER = '" & MiVersionNueva & "'")
        Abriendo.Text = "Nueva versión " & MiVersionNueva & " actualizada"
        Application.DoEvents()
    End Sub
    ''' <summary>
    ''' Changes no schema. It only marks, logs and advances the stored version, which keeps the
    ''' numbering continuous.
    ''' </summary>
    Public Sub [Version_1130_1131]()
        Dim MiVersionNueva As String
        MiVersionNueva = Microsoft.VisualBasic.Left(MiVersion, 2) & Format(CInt([Val](Microsoft.VisualBasic.Mid(MiVersion, 3, 4)) + 1), "0000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")
        Depura("Actualizando versión " & MiVersion & " a " & MiVersionNueva & " " & Datos_Catalogo_Usuario)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiVersionNueva & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next
        MiVersion = MiVersionNueva
        Sql("UPDATE VERSION SET VER = '" & MiVersionNueva & "'")
        Abriendo.Text = "Nueva versión " & MiVersionNueva & " actualizada"
        Application.DoEvents()
    End Sub
    Public Sub [Version_1129_1130]()
        Dim MiVersionNueva As String
        Dim SqlQ As String
        MiVersionNueva = Microsoft.VisualBasic.Left(MiVersion, 2) & Format(CInt([Val](Microsoft.VisualBasic.Mid(MiVersion, 3, 4)) + 1), "0000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")
        Depura("Actualizando versión " & MiVersion & " a " & MiVersionNueva & " " & Datos_Catalogo_Usuario)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiVersionNueva & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next
        ' The PMC table created by Version_1128_1129 is dropped here and replaced with a different
        ' layout, so its rows are lost. The new key is date, warehouse and article.
        Sql("DROP TABLE PMC")
        ' PMCPMC uses DECIMAL(19,6), the only column in this file with an explicit precision and
        ' scale.
        SqlQ = "CREATE TABLE PMC ( FECPMC DATE NOT NULL ,  ALMPMC INTEGER NOT NULL ,  ARTPMC VARCHAR(15) NOT NULL ,  PMCPMC DECIMAL(19,6) NOT NULL  )"
        Sql(Arregla_Sql(SqlQ))
        If SqlServer Then
            Sql("ALTER TABLE [PMC] WITH NOCHECK ADD CONSTRAINT [I_PMC] PRIMARY KEY CLUSTERED ([FECPMC],[ALMPMC],[ARTPMC]) ON [PRIMARY]")
        Else
            Sql("CREATE UNIQUE INDEX [I_PMC] ON [PMC]([FECPMC],[ALMPMC],[ARTPMC])")
        End If
        MiVersion = MiVersionNueva
        Sql("UPDATE VERSION SET VER = '" & MiVersionNueva & "'")
        Abriendo.Text = "Nueva versión " & MiVersionNueva & " actualizada"
        Application.DoEvents()
    End Sub
    ''' <summary>
    ''' Creates a PMC table keyed on NUMPMC and LINPMC. A later step replaces it.
    ''' </summary>
    Public Sub [Version_1128_1129]()
        Dim MiVersionNueva As String
        Dim SqlQ As String
        MiVersionNueva = Microsoft.VisualBasic.Left(MiVersion, 2) & Format(CInt([Val](Microsoft.VisualBasic.Mid(MiVersion, 3, 4)) + 1), "0000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")
        Depura("Actualizando versión " & MiVersion & " a " & MiVersionNueva & " " & Datos_Catalogo_Usuario)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiVersionNueva & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next
        ' The columns follow the same pattern as HPAR in Version_1126_1127. Only DESPMC and OBSPMC
        ' accept nulls.
        SqlQ = "CREATE TABLE PMC ( FECPMC DATE NOT NULL ,  NUMPMC INTEGER NOT NULL ,  LINPMC INTEGER NOT NULL ,  HORPMC DECIMAL NOT NULL ,  USUPMC CHAR(10) NOT NULL ,  CPTPMC CHAR(02) NOT NULL ,  DESPMC VARCHAR(65) ,  OBSPMC VARCHAR(100) )"
        Sql(Arregla_Sql(SqlQ))
        If SqlServer Then
            Sql("ALTER TABLE [PMC] WITH NOCHECK ADD CONSTRAINT [I_PMC] PRIMARY KEY CLUSTERED ([NUMPMC],[LINPMC]) ON [PRIMARY]")
        Else
            Sql("CREATE UNIQUE INDEX [I_PMC] ON [PMC]([NUMPMC],[LINPMC])")
        End If
        MiVersion = MiVersionNueva
        Sql("UPDATE VERSION SET VER = '" & MiVersionNueva & "'")
        Abriendo.Text = "Nueva versión " & MiVersionNueva & " actualizada"
        Application.DoEvents()
    End Sub
    ''' <summary>
    ''' Creates CINCAJ, keyed on the integer NUMCINCAJ, and CINSAL, keyed on its two-character
    ''' SALCINSAL.
    ''' </summary>
    Public Sub [Version_1127_1128]()
        Dim MiVersionNueva As String
        Dim SqlQ As String
        MiVersionNueva = Microsoft.VisualBasic.Left(MiVersion, 2) & Format(CInt([Val](Microsoft.VisualBasic.Mid(MiVersion, 3, 4)) + 1), "0000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")
        Depura("Actualizando versión " & MiVersion & " a " & MiVersionNueva & " " & Datos_Catalogo_Usuario)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiVersionNueva & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next
        SqlQ = "CREATE TABLE CINCAJ ( NUMCINCAJ INTEGER NOT NULL ,  ENTCINCAJ CHAR(02) NOT NULL ,  SALCINCAJ CHAR(02) NOT NULL ,  PEDCINCAJ INTEGER NOT NULL ,  CAJCINCAJ INTEGER NOT NULL ,  FECCINCAJ DATE NOT NULL ,  HORCINCAJ DECIMAL NOT NULL ,  USUCINCAJ CHAR(10) NOT NULL ,  ESTCINCAJ CHAR(01) NOT NULL )"
        Sql(Arregla_Sql(SqlQ))
        If SqlServer Then
            Sql("ALTER TABLE [CINCAJ] WITH NOCHECK ADD CONSTRAINT [I_CINCAJ] PRIMARY KEY CLUSTERED ([NUMCINCAJ]) ON [PRIMARY]")
        Else
            Sql("CREATE UNIQUE INDEX [I_CINCAJ] ON [CINCAJ]([NUMCINCAJ])")
        End If
        ' CINSAL has only two columns and is keyed on SALCINSAL, so each code holds a single
        ' ESTCINSAL value.
        SqlQ = "CREATE TABLE CINSAL ( SALCINSAL CHAR(02) NOT NULL ,  ESTCINSAL CHAR(01) NOT NULL )"
        Sql(Arregla_Sql(SqlQ))
        If SqlServer Then
            Sql("ALTER TABLE [CINSAL] WITH NOCHECK ADD CONSTRAINT [I_CINSAL] PRIMARY KEY CLUSTERED ([SALCINSAL]) ON [PRIMARY]")
        Else
            Sql("CREATE UNIQUE INDEX [I_CINSAL] ON [CINSAL]([SALCINSAL])")
        End If
        MiVersion = MiVersionNueva
        Sql("UPDATE VERSION SET VER = '" & MiVersionNueva & "'")
        Abriendo.Text = "Nueva versión " & MiVersionNueva & " actualizada"
        Application.DoEvents()
    End Sub
    ''' <summary>
    ''' Creates the HPAR table, keyed on NUMHPAR and LINHPAR.
    ''' </summary>
    Public Sub [Version_1126_1127]()
        Dim MiVersionNueva As String
        Dim SqlQ As String
        MiVersionNueva = Microsoft.VisualBasic.Left(MiVersion, 2) & Format(CInt([Val](Microsoft.VisualBasic.Mid(MiVersion, 3, 4)) + 1), "0000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")
        Depura("Actualizando versión " & MiVersion & " a " & MiVersionNueva & " " & Datos_Catalogo_Usuario)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiVersionNueva & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next
        ' DESHPAR and OBSHPAR are the only columns without NOT NULL, so rows can be stored without
        ' a description or observation.
        SqlQ = "CREATE TABLE HPAR ( NUMHPAR INTEGER NOT NULL ,  LINHPAR INTEGER NOT NULL ,  FECHPAR DATE NOT NULL ,  HORHPAR DECIMAL NOT NULL ,  USUHPAR CHAR(10) NOT NULL ,  CPTHPAR CHAR(02) NOT NULL ,  DESHPAR VARCHAR(65) ,  OBSHPAR VARCHAR(100) )"
        Sql(Arregla_Sql(SqlQ))
        If SqlServer Then
            Sql("ALTER TABLE [HPAR] WITH NOCHECK ADD CONSTRAINT [I_HPAR] PRIMARY KEY CLUSTERED ([NUMHPAR],[LINHPAR]) ON [PRIMARY]")
        Else
            Sql("CREATE UNIQUE INDEX [I_HPAR] ON [HPAR]([NUMHPAR],[LINHPAR])")
        End If
        MiVersion = MiVersionNueva
        Sql("UPDATE VERSION SET VER = '" & MiVersionNueva & "'")
        Abriendo.Text = "Nueva versión " & MiVersionNueva & " actualizada"
        Application.DoEvents()
    End Sub
    Public Sub [Version_1125_1126]()
        Dim MiVersionNueva As String
        Dim SqlQ As String
        MiVersionNueva = Microsoft.VisualBasic.Left(MiVersion, 2) & Format(CInt([Val](Microsoft.VisualBasic.Mid(MiVersion, 3, 4)) + 1), "0000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")
        Depura("Actualizando versión " & MiVersion & " a " & MiVersionNueva & " " & Datos_Catalogo_Usuario)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiVersionNueva & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next
        ' Each column is its own ALTER statement. With Iniciando7 set, a column that already
        ' exists fails alone and the rest are still added.
        SqlQ = "ALTER TABLE POR ADD TR1DPOR DECIMAL"
        ' The columns are added without NOT NULL, so existing POR rows take nulls instead of
        ' causing the ALTER to fail.
        Sql(Arregla_Sql(SqlQ))
        SqlQ = "ALTER TABLE POR ADD TR1HPOR DECIMAL"
        Sql(Arregla_Sql(SqlQ))
        SqlQ = "ALTER TABLE POR ADD TR1IPOR DECIMAL"
        Sql(Arregla_Sql(SqlQ))
        SqlQ = "ALTER TABLE POR ADD TR2DPOR DECIMAL"
        Sql(Arregla_Sql(SqlQ))
        SqlQ = "ALTER TABLE POR ADD TR2HPOR DECIMAL"
        Sql(Arregla_Sql(SqlQ))
        SqlQ = "ALTER TABLE POR ADD TR2IPOR DECIMAL"
        Sql(Arregla_Sql(SqlQ))
        SqlQ = "ALTER TABLE POR ADD TR3DPOR DECIMAL"
        Sql(Arregla_Sql(SqlQ))
        SqlQ = "ALTER TABLE POR ADD TR3HPOR DECIMAL"
        Sql(Arregla_Sql(SqlQ))
        SqlQ = "ALTER TABLE POR ADD TR3IPOR DECIMAL"
        Sql(Arregla_Sql(SqlQ))
        SqlQ = "ALTER TABLE POR ADD TR4DPOR DECIMAL"
        Sql(Arregla_Sql(SqlQ))
        SqlQ = "ALTER TABLE POR ADD TR4HPOR DECIMAL"
        Sql(Arregla_Sql(SqlQ))
        SqlQ = "ALTER TABLE POR ADD TR4IPOR DECIMAL"
        Sql(Arregla_Sql(SqlQ))
        SqlQ = "ALTER TABLE POR ADD TR5DPOR DECIMAL"
        Sql(Arregla_Sql(SqlQ))
        SqlQ = "ALTER TABLE POR ADD TR5HPOR DECIMAL"
        Sql(Arregla_Sql(SqlQ))
        SqlQ = "ALTER TABLE POR ADD TR5IPOR DECIMAL"
        Sql(Arregla_Sql(SqlQ))
        SqlQ = "ALTER TABLE POR ADD TR6DPOR DECIMAL"
        Sql(Arregla_Sql(SqlQ))
        SqlQ = "ALTER TABLE POR ADD TR6HPOR DECIMAL"
        Sql(Arregla_Sql(SqlQ))
        SqlQ = "ALTER TABLE POR ADD TR6IPOR DECIMAL"
        Sql(Arregla_Sql(SqlQ))
        SqlQ = "ALTER TABLE POR ADD TR7DPOR DECIMAL"
        Sql(Arregla_Sql(SqlQ))
        SqlQ = "ALTER TABLE POR ADD TR7HPOR DECIMAL"
        Sql(Arregla_Sql(SqlQ))
        SqlQ = "ALTER TABLE POR ADD TR7IPOR DECIMAL"
        Sql(Arregla_Sql(SqlQ))
        SqlQ = "ALTER TABLE POR ADD TR8DPOR DECIMAL"
        Sql(Arregla_Sql(SqlQ))
        SqlQ = "ALTER TABLE POR ADD TR8HPOR DECIMAL"
        Sql(Arregla_Sql(SqlQ))
        SqlQ = "ALTER TABLE POR ADD TR8IPOR DECIMAL"
        Sql(Arregla_Sql(SqlQ))
        SqlQ = "ALTER TABLE POR ADD TR9DPOR DECIMAL"
        Sql(Arregla_Sql(SqlQ))
        SqlQ = "ALTER TABLE POR ADD TR9HPOR DECIMAL"
        Sql(Arregla_Sql(SqlQ))
        SqlQ = "ALTER TABLE POR ADD TR9IPOR DECIMAL"
        Sql(Arregla_Sql(SqlQ))
        ' Reached only after all 27 ALTER statements have run, or after the failing ones were
        ' skipped under Iniciando7.
        MiVersion = MiVersionNueva
        Sql("UPDATE VERSION SET VER = '" & MiVersionNueva & "'")
        Abriendo.Text = "Nueva versión " & MiVersionNueva & " actualizada"
        Application.DoEvents()
    End Sub
End Class
