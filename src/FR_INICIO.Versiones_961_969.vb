' Brings the database schema forward one version per method, from 961 up to 969, each method doing
' exactly one step. Every step works out the next version from the shared MiVersion, marks the
' VERSION table with an X prefix, and shows progress in the Abriendo label. It then sends its
' ALTER or CREATE statements through Sql, most of them after Arregla_Sql, and finally stores the
' new version both in VERSION and in MiVersion. Because each method reads MiVersion and writes it
' back, they chain only when called in ascending order, each starting from the number the previous
' one left. When Iniciando7 is set, errors raised by the statements do not stop the step.
Imports Gma.QrCodeNet.Encoding
Imports Gma.QrCodeNet.Encoding.Windows.Forms
Imports CrystalDecisions.Shared
Imports CrystalDecisions.CrystalReports.Engine
Imports Microsoft.PointOfService
Imports System.Drawing.Printing
Partial Public Class FR_INICIO
    Inherits System.Windows.Forms.Form

#Region "Actualizaciones"

    Public Sub Version_968_969()
        Dim Version_Nueva As String

        Dim NuevoN As Integer
        Dim AntiguoN As Integer

        ' Mid(MiVersion, 3, 3) takes characters 3 to 5 as the number, and Mid(MiVersion, 1, 2)
        ' keeps the first two characters as the prefix. For example, "AB968" gives 968, then 969,
        ' then "AB969". Format with "000" pads small numbers, so 5 becomes "005". Characters after
        ' the fifth are dropped, a non-numeric slice makes Val return 0 and the result "AB001",
        ' and 999 would give "AB1000".
        AntiguoN = Val(Mid(MiVersion, 3, 3))
        NuevoN = AntiguoN + 1
        Version_Nueva = Mid(MiVersion, 1, 2) & Format(NuevoN, "000")

        ' Until the UPDATE at the end of the method runs, the stored version carries an X in front
        ' of it. A step that stops before that point leaves the marker in the table.
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)

        ' Logs the step with the catalog and user details from Datos_Catalogo_Usuario before any
        ' schema change is made.
        Depura("Actualizando versión " & MiVersion & " a " & Version_Nueva & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " &
                                                                 MiVersion & " a " &
                                                                 Version_Nueva & ". Espere..."
        ' The wait cursor and DoEvents let the label text repaint before the statements below run
        ' on the UI thread.
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        ' On Error Resume Next is switched on only when Iniciando7 is set. Otherwise any error
        ' raised below leaves the method at once, skipping the version update.
        If Iniciando7 Then
            On Error Resume Next
        End If

        Dim Sql_Update As String
        ' The seven ART columns are added only when Se_Sustituye_Tabla("ART") returns False. When
        ' it returns True, ART is not touched in this step.
        If Not Se_Sustituye_Tabla("ART") Then
            Sql_Update = "ALTER TABLE ART ADD DTECIART MEMO"
            Sql(Arregla_Sql(Sql_Update))
            Sql_Update = "ALTER TABLE ART ADD DTECFART MEMO"
            Sql(Arregla_Sql(Sql_Update))
            Sql_Update = "ALTER TABLE ART ADD DTECOART MEMO"
            Sql(Arregla_Sql(Sql_Update))
            Sql_Update = "ALTER TABLE ART ADD CONSART VARCHAR(80)"
            Sql(Arregla_Sql(Sql_Update))
            Sql_Update = "ALTER TABLE ART ADD CONSIART VARCHAR(80)"
            Sql(Arregla_Sql(Sql_Update))
            Sql_Update = "ALTER TABLE ART ADD CONSFART VARCHAR(80)"
            Sql(Arregla_Sql(Sql_Update))
            Sql_Update = "ALTER TABLE ART ADD CONSOART VARCHAR(80)"
            Sql(Arregla_Sql(Sql_Update))
        End If

        ' Unlike the ART columns, the six ETIEAN text columns are added whatever
        ' Se_Sustituye_Tabla returns.
        Sql_Update = "ALTER TABLE ETIEAN ADD TE1AART VARCHAR(65)"
        Sql(Arregla_Sql(Sql_Update))
        Sql_Update = "ALTER TABLE ETIEAN ADD TE1BART VARCHAR(65)"
        Sql(Arregla_Sql(Sql_Update))
        Sql_Update = "ALTER TABLE ETIEAN ADD TE2AART VARCHAR(65)"
        Sql(Arregla_Sql(Sql_Update))
        Sql_Update = "ALTER TABLE ETIEAN ADD TE2BART VARCHAR(65)"
        Sql(Arregla_Sql(Sql_Update))
        Sql_Update = "ALTER TABLE ETIEAN ADD TE3AART VARCHAR(65)"
        Sql(Arregla_Sql(Sql_Update))
        Sql_Update = "ALTER TABLE ETIEAN ADD TE3BART VARCHAR(65)"
        Sql(Arregla_Sql(Sql_Update))

        ' MiVersion is set before VERSION is written, so the next step in the chain computes its
        ' number from 969.
        MiVersion = Version_Nueva
        ' Overwriting VER with the plain new value removes the X marker set at the start of the
        ' step.
        Sql("UPDATE VERSION SET VER = '" & Version_Nueva & "'")

        Abriendo.Text = "Nueva versión " & Version_Nueva & " actualizada"

        Application.DoEvents()
    End Sub


    ''' <summary>
    ''' Besides adding columns, this step drops columns, but only those that are actually present in
    ''' the table.
    ''' </summary>
    Public Sub Version_967_968()
        Dim Version_Nueva As String
        Dim NuevoN As Integer
        Dim AntiguoN As Integer

        AntiguoN = Val(Mid(MiVersion, 3, 3))
        NuevoN = AntiguoN + 1
        Version_Nueva = Mid(MiVersion, 1, 2) & Format(NuevoN, "000")

        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)

        Depura("Actualizando versión " & MiVersion & " a " & Version_Nueva & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " &
                                                                 MiVersion & " a " &
                                                                 Version_Nueva & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then
            On Error Resume Next
        End If

        Dim Sql_Update As String

        Dim Ds As DataSet
        ' WHERE 1=0 returns no rows, only the column list. That list shows whether each column
        ' exists before a DROP COLUMN is sent for it.
        Ds = Sel("SELECT * FROM ETIEAN WHERE 1=0", "", "", False, False, "")
        ' If Sel returns no table, for example when the query fails, both drops are skipped rather
        ' than attempted.
        If Ds.Tables.Count > 0 Then
            If Ds.Tables(0).Columns.IndexOf("CADETIEAN") <> -1 Then
                Sql("ALTER TABLE ETIEAN DROP COLUMN CADETIEAN")
            End If
            ' Each column is checked on its own, so a table that has only one of CADETIEAN and TE2
            ' loses just that one.
            If Ds.Tables(0).Columns.IndexOf("TE2") <> -1 Then
                Sql("ALTER TABLE ETIEAN DROP COLUMN TE2")
            End If
        End If

        ' Ds is reused for ETX, and the same schema-only check guards the drop of TE2ETX.
        Ds = Sel("SELECT * FROM ETX WHERE 1=0", "", "", False, False, "")
        If Ds.Tables.Count > 0 Then
            If Ds.Tables(0).Columns.IndexOf("TE2ETX") <> -1 Then
                Sql("ALTER TABLE ETX DROP COLUMN TE2ETX")
            End If
        End If

        ' These ALTERs go through Arregla_Sql, while the drops above are passed to Sql as written.
        Sql_Update = "ALTER TABLE CPC ADD ESTOPECPC CHAR(1)"
        Sql(Arregla_Sql(Sql_Update))

        ' Both new OPE columns are fixed-width CHAR(10).
        Sql_Update = "ALTER TABLE OPE ADD WEBFRMOPE CHAR(10)"
        Sql(Arregla_Sql(Sql_Update))
        Sql_Update = "ALTER TABLE OPE ADD WEBPASOPE CHAR(10)"
        Sql(Arregla_Sql(Sql_Update))

        MiVersion = Version_Nueva
        Sql("UPDATE VERSION SET VER = '" & Version_Nueva & "'")

        Abriendo.Text = "Nueva versión " & Version_Nueva & " actualizada"

        Application.DoEvents()
    End Sub


    Public Sub Version_966_967()
        Dim Version_Nueva As String

        Dim NuevoN As Integer
        Dim AntiguoN As Integer

        AntiguoN = Val(Mid(MiVersion, 3, 3))
        NuevoN = AntiguoN + 1
        Version_Nueva = Mid(MiVersion, 1, 2) & Format(NuevoN, "000")

        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)

        Depura("Actualizando versión " & MiVersion & " a " & Version_Nueva & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " &
                                                                 MiVersion & " a " &
                                                                 Version_Nueva & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then
            On Error Resume Next
        End If

        Dim Sql_Update As String
        ' Adds one DECIMAL column to CLN and one to PRM, with no check for whether they already
        ' exist.
        Sql_Update = "ALTER TABLE CLN ADD RAPCLN DECIMAL"
        Sql(Arregla_Sql(Sql_Update))
        Sql_Update = "ALTER TABLE PRM ADD COSTRAPRM DECIMAL"
        Sql(Arregla_Sql(Sql_Update))

        MiVersion = Version_Nueva
        Sql("UPDATE VERSION SET VER = '" & Version_Nueva & "'")

        Abriendo.Text = "Nueva versión " & Version_Nueva & " actualizada"

        Application.DoEvents()
    End Sub


    Public Sub Version_965_966()
        Dim Version_Nueva As String

        Dim NuevoN As Integer
        Dim AntiguoN As Integer

        AntiguoN = Val(Mid(MiVersion, 3, 3))
        NuevoN = AntiguoN + 1
        Version_Nueva = Mid(MiVersion, 1, 2) & Format(NuevoN, "000")

        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)

        Depura("Actualizando versión " & MiVersion & " a " & Version_Nueva & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " &
                                                                 MiVersion & " a " &
                                                                 Version_Nueva & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then
            On Error Resume Next
        End If

        Dim Sql_Update As String

        ' Every HCFA column except DESHCFA and OBSHCFA is NOT NULL. This includes the four key
        ' columns indexed below, which a SQL Server primary key requires.
        Sql_Update = "CREATE TABLE HCFA ( DOCHCFA CHAR(3) NOT NULL , " &
                " TIPHCFA CHAR(1) NOT NULL , " &
                " CFAHCFA INTEGER NOT NULL , " &
                " LINHCFA INTEGER NOT NULL , " &
                " FECHCFA DATE NOT NULL , " &
                " HORHCFA DECIMAL NOT NULL , " &
                " USUHCFA CHAR(10) NOT NULL , " &
                " CPTHCFA CHAR(02) NOT NULL , " &
                " DESHCFA VARCHAR(65) , " &
                " OBSHCFA VARCHAR(100) )"
        Sql(Arregla_Sql(Sql_Update))
        ' On SQL Server the key becomes a clustered primary key. Other engines get a unique index
        ' named I_HCFA on the same four columns.
        If SqlServer Then
            Sql("ALTER TABLE [HCFA] WITH NOCHECK ADD " &
                       "CONSTRAINT [I_HCFA] PRIMARY KEY CLUSTERED " &
                             "([DOCHCFA],[TIPHCFA],[CFAHCFA],[LINHCFA]) ON [PRIMARY]")
        Else
            Sql("CREATE UNIQUE INDEX [I_HCFA] ON [HCFA]" &
                               "([DOCHCFA],[TIPHCFA],[CFAHCFA],[LINHCFA])")
        End If

        ' COSDES is keyed by article, client, type and line. The four measure columns and
        ' OBSCOSDES are left nullable.
        Sql_Update = "CREATE TABLE COSDES ( ARTCOSDES VARCHAR(15) NOT NULL , " &
                " CLICOSDES INT NOT NULL , " &
                " TIPCOSDES CHAR(1) NOT NULL , " &
                " LINCOSDES INT NOT NULL , " &
                " MATCOSDES VARCHAR(15) NOT NULL , CANCOSDES DECIMAL, PESCOSDES DECIMAL, IMPCOSDES DECIMAL, OBSCOSDES MEMO )"
        Sql(Arregla_Sql(Sql_Update))
        If SqlServer Then
            Sql("ALTER TABLE [COSDES] WITH NOCHECK ADD " &
                       "CONSTRAINT [I_COSDES] PRIMARY KEY CLUSTERED " &
                             "([ARTCOSDES],[CLICOSDES],[TIPCOSDES],[LINCOSDES]) ON [PRIMARY]")
        Else
            ' Like the SQL Server key, this index covers ARTCOSDES, CLICOSDES, TIPCOSDES and
            ' LINCOSDES.
            Sql("CREATE UNIQUE INDEX [I_COSDES] ON [COSDES]" &
                               "([ARTCOSDES],[CLICOSDES],[TIPCOSDES],[LINCOSDES])")
        End If

        ' Adds one column to each of DES, DF2 and DF1, plus a second one to DES.
        Sql_Update = "ALTER TABLE DES ADD LOTAUTDES CHAR(1)"
        Sql(Arregla_Sql(Sql_Update))
        Sql_Update = "ALTER TABLE DES ADD TOLPORDES DECIMAL"
        Sql(Arregla_Sql(Sql_Update))
        Sql_Update = "ALTER TABLE DF2 ADD TOLPORDF2 DECIMAL"
        Sql(Arregla_Sql(Sql_Update))
        Sql_Update = "ALTER TABLE DF1 ADD COSMERDF1 DECIMAL"
        Sql(Arregla_Sql(Sql_Update))

        MiVersion = Version_Nueva
        Sql("UPDATE VERSION SET VER = '" & Version_Nueva & "'")

        Abriendo.Text = "Nueva versión " & Version_Nueva & " actualizada"

        Application.DoEvents()
    End Sub


    Public Sub Version_964_965()
        Dim Version_Nueva As String

        Dim NuevoN As Integer
        Dim AntiguoN As Integer

        AntiguoN = Val(Mid(MiVersion, 3, 3))
        NuevoN = AntiguoN + 1
        Version_Nueva = Mid(MiVersion, 1, 2) & Format(NuevoN, "000")

        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)

        Depura("Actualizando versión " & MiVersion & " a " & Version_Nueva & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " &
                                                                 MiVersion & " a " &
                                                                 Version_Nueva & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then
            On Error Resume Next
        End If

        Dim Sql_Update As String

        ' CPC and CAC each get the same pair of DECIMAL columns, with names that differ only in
        ' the table suffix.
        Sql_Update = "ALTER TABLE CPC ADD PESAGECPC DECIMAL"
        Sql(Arregla_Sql(Sql_Update))
        Sql_Update = "ALTER TABLE CPC ADD VOLAGECPC DECIMAL"
        Sql(Arregla_Sql(Sql_Update))
        Sql_Update = "ALTER TABLE CAC ADD PESAGECAC DECIMAL"
        Sql(Arregla_Sql(Sql_Update))
        Sql_Update = "ALTER TABLE CAC ADD VOLAGECAC DECIMAL"
        Sql(Arregla_Sql(Sql_Update))

        MiVersion = Version_Nueva
        Sql("UPDATE VERSION SET VER = '" & Version_Nueva & "'")

        Abriendo.Text = "Nueva versión " & Version_Nueva & " actualizada"

        Application.DoEvents()
    End Sub


    Public Sub Version_963_964()
        Dim Version_Nueva As String

        Dim NuevoN As Integer
        Dim AntiguoN As Integer

        AntiguoN = Val(Mid(MiVersion, 3, 3))
        NuevoN = AntiguoN + 1
        Version_Nueva = Mid(MiVersion, 1, 2) & Format(NuevoN, "000")

        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)

        Depura("Actualizando versión " & MiVersion & " a " & Version_Nueva & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " &
                                                                 MiVersion & " a " &
                                                                 Version_Nueva & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then
            On Error Resume Next
        End If

        Dim Sql_Update As String

        ' No DOREE column is declared NOT NULL.
        Sql_Update = "CREATE TABLE DOREE ( SERDOREE CHAR(3), " &
                " NUMDOREE INT, " &
                " LINDOREE INT, " &
                " MODDOREE CHAR(15), " &
                " COLDOREE CHAR(4), " &
                " TALDOREE CHAR(2), " &
                " CANDOREE INT) "
        Sql(Arregla_Sql(Sql_Update))
        ' The same CREATE UNIQUE INDEX is sent for every engine here, with no SqlServer branch as
        ' in the HCFA and HART steps.
        Sql("CREATE UNIQUE INDEX [I_DOREE] ON [DOREE]" &
                               "([SERDOREE],[NUMDOREE],[LINDOREE])")

        MiVersion = Version_Nueva
        Sql("UPDATE VERSION SET VER = '" & Version_Nueva & "'")

        Abriendo.Text = "Nueva versión " & Version_Nueva & " actualizada"

        Application.DoEvents()
    End Sub


    Public Sub Version_962_963()
        Dim Version_Nueva As String

        Dim NuevoN As Integer
        Dim AntiguoN As Integer

        AntiguoN = Val(Mid(MiVersion, 3, 3))
        NuevoN = AntiguoN + 1
        Version_Nueva = Mid(MiVersion, 1, 2) & Format(NuevoN, "000")

        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)

        Depura("Actualizando versión " & MiVersion & " a " & Version_Nueva & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " &
                                                                 MiVersion & " a " &
                                                                 Version_Nueva & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then
            On Error Resume Next
        End If

        ' CAMPOS NUEVOS EN TABLAS

        Sql(Arregla_Sql("ALTER TABLE ARA ADD ARTEARA VARCHAR(30)"))
        ' Each ALTER is passed to Arregla_Sql inline, without going through Sql_Update.
        Sql(Arregla_Sql("ALTER TABLE ARA ADD ELABARA VARCHAR(30)"))
        Sql(Arregla_Sql("ALTER TABLE ARA ADD CONS1ARA VARCHAR(30)"))
        Sql(Arregla_Sql("ALTER TABLE ARA ADD CONS2ARA VARCHAR(30)"))


        ' ETIEAN receives the same four column names and sizes as ARA, ARA suffix included.
        Sql(Arregla_Sql("ALTER TABLE ETIEAN ADD ARTEARA VARCHAR(30)"))
        Sql(Arregla_Sql("ALTER TABLE ETIEAN ADD ELABARA VARCHAR(30)"))
        Sql(Arregla_Sql("ALTER TABLE ETIEAN ADD CONS1ARA VARCHAR(30)"))
        Sql(Arregla_Sql("ALTER TABLE ETIEAN ADD CONS2ARA VARCHAR(30)"))


        ' The version is stored only after all eight ALTERs have run.
        MiVersion = Version_Nueva
        Sql("UPDATE VERSION SET VER = '" & Version_Nueva & "'")

        Abriendo.Text = "Nueva versión " & Version_Nueva & " actualizada"

        Application.DoEvents()
    End Sub


    Public Sub Version_961_962()
        Dim Version_Nueva As String

        Dim NuevoN As Integer
        Dim AntiguoN As Integer

        AntiguoN = Val(Mid(MiVersion, 3, 3))
        NuevoN = AntiguoN + 1
        Version_Nueva = Mid(MiVersion, 1, 2) & Format(NuevoN, "000")

        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)

        Depura("Actualizando versión " & MiVersion & " a " & Version_Nueva & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " &
                                                                 MiVersion & " a " &
                                                                 Version_Nueva & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then
            On Error Resume Next
        End If

        ' CAMPOS NUEVOS EN TABLAS
        Dim Sql_Update As String
        ' LOTDEFART is added to ART only when Se_Sustituye_Tabla("ART") returns False, the same
        ' guard used in the 968 to 969 step.
        If Not Se_Sustituye_Tabla("ART") Then
            Sql_Update = "ALTER TABLE ART ADD LOTDEFART VARCHAR(20)"
            Sql(Arregla_Sql(Sql_Update))
        End If

        ' HART is created with CLIHART defaulting to 0. The columns below are added in separate
        ' ALTER statements after the CREATE.
        Sql_Update = "CREATE TABLE HART ( ARTHART VARCHAR(15) NOT NULL , " &
                " LINHART INTEGER NOT NULL , " &
                " FECHART DATETIME NOT NULL , " &
                " HORHART DECIMAL, " &
                " USUHART CHAR(10) NOT NULL, " &
                " CLIHART INTEGER NOT NULL DEFAULT 0, " &
                " CLVHART CHAR(2) NOT NULL, " &
                " OBSHART MEMO )  "
        Sql(Arregla_Sql(Sql_Update))

        ' AGEHART is nullable and added the same way on every engine, before the engine-specific
        ' columns.
        Sql_Update = "ALTER TABLE HART ADD AGEHART INT"
        Sql(Arregla_Sql(Sql_Update))
        ' On SQL Server the four columns are NOT NULL with a default of '' or 0, so existing rows
        ' receive a value. Other engines add the same columns as nullable with no default.
        If SqlServer Then
            Sql_Update = "ALTER TABLE HART ADD DOCHART CHAR(3) NOT NULL DEFAULT ''"
            Sql(Arregla_Sql(Sql_Update))
            Sql_Update = "ALTER TABLE HART ADD TIPHART CHAR(1) NOT NULL DEFAULT ''"
            Sql(Arregla_Sql(Sql_Update))
            Sql_Update = "ALTER TABLE HART ADD NUMHART INT NOT NULL DEFAULT 0"
            Sql(Arregla_Sql(Sql_Update))
            Sql_Update = "ALTER TABLE HART ADD PROHART INT NOT NULL DEFAULT 0"
            Sql(Arregla_Sql(Sql_Update))
        Else
            Sql_Update = "ALTER TABLE HART ADD DOCHART CHAR(3)"
            Sql(Arregla_Sql(Sql_Update))
            Sql_Update = "ALTER TABLE HART ADD TIPHART CHAR(1)"
            Sql(Arregla_Sql(Sql_Update))
            Sql_Update = "ALTER TABLE HART ADD NUMHART INT"
            Sql(Arregla_Sql(Sql_Update))
            Sql_Update = "ALTER TABLE HART ADD PROHART INT"
            Sql(Arregla_Sql(Sql_Update))

        End If

        ' INDICES
        If SqlServer Then
            ' The key is ARTHART plus LINHART, both declared NOT NULL in the CREATE above. SQL
            ' Server gets a clustered primary key and other engines get a unique index.
            Sql("ALTER TABLE [HART] WITH NOCHECK ADD " &
                           "CONSTRAINT [I_HART] PRIMARY KEY CLUSTERED " &
                                 "([ARTHART],[LINHART]) ON [PRIMARY]")
        Else
            Sql("CREATE UNIQUE INDEX [I_HART] ON [HART]" &
                                   "([ARTHART],[LINHART])")
        End If

        ' FIN

        MiVersion = Version_Nueva
        ' This write follows the index creation, so VERSION still holds the X-marked value while
        ' the index statement runs.
        Sql("UPDATE VERSION SET VER = '" & Version_Nueva & "'")

        Abriendo.Text = "Nueva versión " & Version_Nueva & " actualizada"

        Application.DoEvents()
    End Sub


#End Region

End Class
