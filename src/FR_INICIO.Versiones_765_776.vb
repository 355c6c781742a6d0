' Upgrades the database schema one version step at a time, from 765 through 776 in the last three
' digits, with one method per step. Every method follows the same sequence: derive the next
' version from the shared MiVersion, stamp the VERSION row with an "X" prefix, log and show
' progress, run its ALTER or CREATE statements through Arregla_Sql and Sql, then store the new
' version and copy it into MiVersion. Each target is computed from MiVersion rather than from the
' method name, so a step produces the version its name describes only when the steps run in
' ascending order. SqlServer picks engine-specific DDL, and Iniciando7 decides whether statement
' errors are skipped.
Partial Public Class FR_INICIO
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Moves the schema from 775 to 776 by changing one column type in BAL. The target comes from
    ''' MiVersion, so MiVersion is expected to end in 775 when this runs.
    ''' </summary>
    Public Sub Version_775_776()
        Dim MiSql As String
        Dim T1 As Integer
        Dim UltimaVersion As String
        ' The next version keeps the first two characters and increments the three digits that
        ' start at position 3, padded to three. For example, "07775" gives Val("775") = 775, T1 =
        ' 776, and "07" & "776" = "07776". After 999 the formatted number becomes "1000", so the
        ' result grows to six characters.
        T1 = Val(Mid(MiVersion, 3, 3)) + 1
        MiSql = Mid(MiVersion, 1, 2) & Format(T1, "000")
        UltimaVersion = MiSql
        ' Until the closing UPDATE runs, the stored version carries an "X" in front of the old
        ' number. A run that stops partway therefore leaves that marker in the VERSION table
        ' instead of a finished version.
        MiSql = "UPDATE VERSION SET VER = " & "'" & "X" & MiVersion & "'"
        Call Sql(MiSql, "", False, True)
        ' Depura records the step, with the text from Datos_Catalogo_Usuario, before any schema
        ' change runs.
        Call Depura("Actualizando versión " & MiVersion & " a " & UltimaVersion & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & UltimaVersion & ". Espere..."
        ' The wait cursor and DoEvents let the label repaint before the DDL statements keep the UI
        ' thread busy.
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        'Cambios de esta versión
        If Iniciando7 Then On Error Resume Next
        ' When Iniciando7 is set, the handler above lets a failing statement, such as one that
        ' adds a column already present, fall through to the next one, so the version is still
        ' written. Without that handler, an exception that reaches this method leaves it before
        ' the version update.
        MiSql = Arregla_Sql("ALTER TABLE BAL ALTER COLUMN OPEBAL MEMO")
        Call Sql(MiSql, "", False, True)


        'Version
        MiVersion = UltimaVersion
        ' MiVersion already holds the new value here. This write replaces the "X" marker, and the
        ' next step in the chain computes its target from this version.
        MiSql = "UPDATE VERSION SET VER = " & "'" & MiVersion & "'"
        Call Sql(MiSql, "", False, True)
        ' The label ends on the new version number, and DoEvents lets it show before the caller
        ' continues.
        Abriendo.Text = "Nueva versión " & UltimaVersion & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Moves 774 to 775 by adding a flag column and an image column to CRC.
    ''' </summary>
    Public Sub Version_774_775()
        Dim MiSql As String
        Dim T1 As Integer
        Dim UltimaVersion As String
        T1 = Val(Mid(MiVersion, 3, 3)) + 1
        MiSql = Mid(MiVersion, 1, 2) & Format(T1, "000")
        UltimaVersion = MiSql
        MiSql = "UPDATE VERSION SET VER = " & "'" & "X" & MiVersion & "'"
        Call Sql(MiSql, "", False, True)
        Call Depura("Actualizando versión " & MiVersion & " a " & UltimaVersion & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & UltimaVersion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        'Cambios de esta versión
        If Iniciando7 Then On Error Resume Next
        ' Both engines get the same ISNCRC column. Only the image column type differs: IMAGE on
        ' SQL Server and the Access-style OLEOBJECT otherwise.
        If SqlServer Then
            MiSql = "ALTER TABLE CRC ADD ISNCRC CHAR(1)"
            MiSql = Arregla_Sql(MiSql)
            Call Sql(MiSql, "", False, True)

            MiSql = "ALTER TABLE CRC ADD IMACRC IMAGE"
            MiSql = Arregla_Sql(MiSql)
            Call Sql(MiSql, "", False, True)
        Else
            MiSql = "ALTER TABLE CRC ADD ISNCRC CHAR(1)"
            MiSql = Arregla_Sql(MiSql)
            Call Sql(MiSql, "", False, True)

            MiSql = "ALTER TABLE CRC ADD IMACRC OLEOBJECT"
            MiSql = Arregla_Sql(MiSql)
            Call Sql(MiSql, "", False, True)
        End If

        'Version
        MiVersion = UltimaVersion
        MiSql = "UPDATE VERSION SET VER = " & "'" & MiVersion & "'"
        Call Sql(MiSql, "", False, True)
        Abriendo.Text = "Nueva versión " & UltimaVersion & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Moves 773 to 774 by adding two text columns and two image columns to IMA.
    ''' </summary>
    Public Sub Version_773_774()
        Dim MiSql As String
        Dim T1 As Integer
        Dim UltimaVersion As String
        T1 = Val(Mid(MiVersion, 3, 3)) + 1
        MiSql = Mid(MiVersion, 1, 2) & Format(T1, "000")
        UltimaVersion = MiSql
        MiSql = "UPDATE VERSION SET VER = " & "'" & "X" & MiVersion & "'"
        Call Sql(MiSql, "", False, True)
        Call Depura("Actualizando versión " & MiVersion & " a " & UltimaVersion & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & UltimaVersion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        'Cambios de esta versión
        If Iniciando7 Then On Error Resume Next

        ' FORIMA and OBSIMA are added the same way on both engines, before the engine-specific
        ' image columns.
        MiSql = Arregla_Sql("ALTER TABLE IMA ADD FORIMA CHAR(20)")
        Call Sql(MiSql, "", False, True)
        MiSql = Arregla_Sql("ALTER TABLE IMA ADD OBSIMA CHAR(200)")
        Call Sql(MiSql, "", False, True)

        ' IMA1IMA and IMA2IMA take IMAGE on SQL Server and OLEOBJECT otherwise, the same choice as
        ' in the CRC step.
        If SqlServer Then
            MiSql = "ALTER TABLE IMA ADD IMA1IMA IMAGE"
            MiSql = Arregla_Sql(MiSql)
            Call Sql(MiSql, "", False, True)

            MiSql = "ALTER TABLE IMA ADD IMA2IMA IMAGE"
            MiSql = Arregla_Sql(MiSql)
            Call Sql(MiSql, "", False, True)
        Else
            MiSql = "ALTER TABLE IMA ADD IMA1IMA OLEOBJECT"
            MiSql = Arregla_Sql(MiSql)
            Call Sql(MiSql, "", False, True)

            MiSql = "ALTER TABLE IMA ADD IMA2IMA OLEOBJECT"
            MiSql = Arregla_Sql(MiSql)
            Call Sql(MiSql, "", False, True)
        End If

        'Version
        MiVersion = UltimaVersion
        MiSql = "UPDATE VERSION SET VER = " & "'" & MiVersion & "'"
        Call Sql(MiSql, "", False, True)
        Abriendo.Text = "Nueva versión " & UltimaVersion & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Moves 772 to 773 by adding the integer column CODIMADRC to DRC.
    ''' </summary>
    Public Sub Version_772_773()
        Dim MiSql As String
        Dim T1 As Integer
        Dim UltimaVersion As String
        T1 = Val(Mid(MiVersion, 3, 3)) + 1
        MiSql = Mid(MiVersion, 1, 2) & Format(T1, "000")
        UltimaVersion = MiSql
        MiSql = "UPDATE VERSION SET VER = " & "'" & "X" & MiVersion & "'"
        Call Sql(MiSql, "", False, True)
        Call Depura("Actualizando versión " & MiVersion & " a " & UltimaVersion & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & UltimaVersion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        'Cambios de esta versión
        If Iniciando7 Then On Error Resume Next

        If SqlServer Then
            ' On SQL Server, NOT NULL with DEFAULT 0 fills every existing DRC row with 0. The
            ' other branch adds a nullable column with no default, so existing rows there hold
            ' null.
            MiSql = Arregla_Sql("ALTER TABLE DRC ADD CODIMADRC INT NOT NULL DEFAULT 0")
            Call Sql(MiSql, "", False, True)
        Else
            MiSql = Arregla_Sql("ALTER TABLE DRC ADD CODIMADRC INT")
            Call Sql(MiSql, "", False, True)
        End If

        'Version
        MiVersion = UltimaVersion
        MiSql = "UPDATE VERSION SET VER = " & "'" & MiVersion & "'"
        Call Sql(MiSql, "", False, True)
        Abriendo.Text = "Nueva versión " & UltimaVersion & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Moves 771 to 772 by adding the CHAR(1) column ESTAGV to AGV.
    ''' </summary>
    Public Sub Version_771_772()
        Dim MiSql As String
        Dim T1 As Integer
        Dim UltimaVersion As String
        T1 = Val(Mid(MiVersion, 3, 3)) + 1
        MiSql = Mid(MiVersion, 1, 2) & Format(T1, "000")
        UltimaVersion = MiSql
        MiSql = "UPDATE VERSION SET VER = " & "'" & "X" & MiVersion & "'"
        Call Sql(MiSql, "", False, True)
        Call Depura("Actualizando versión " & MiVersion & " a " & UltimaVersion & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & UltimaVersion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        'Cambios de esta versión
        If Iniciando7 Then On Error Resume Next

        If SqlServer Then
            ' Existing AGV rows get 'P' through the default on SQL Server. On the other engine,
            ' ESTAGV starts as null in existing rows, so readers of this column can meet either
            ' value.
            MiSql = Arregla_Sql("ALTER TABLE AGV ADD ESTAGV CHAR(1) NOT NULL DEFAULT 'P'")
            Call Sql(MiSql, "", False, True)
        Else
            MiSql = Arregla_Sql("ALTER TABLE AGV ADD ESTAGV CHAR(1)")
            Call Sql(MiSql, "", False, True)
        End If

        'Version
        MiVersion = UltimaVersion
        MiSql = "UPDATE VERSION SET VER = " & "'" & MiVersion & "'"
        Call Sql(MiSql, "", False, True)
        Abriendo.Text = "Nueva versión " & UltimaVersion & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Moves 770 to 771 by adding CARCLI to CLI and CARPRO to PRO.
    ''' </summary>
    Public Sub Version_770_771()
        Dim MiSql As String
        Dim T1 As Integer
        Dim UltimaVersion As String
        T1 = Val(Mid(MiVersion, 3, 3)) + 1
        MiSql = Mid(MiVersion, 1, 2) & Format(T1, "000")
        UltimaVersion = MiSql
        MiSql = "UPDATE VERSION SET VER = " & "'" & "X" & MiVersion & "'"
        Call Sql(MiSql, "", False, True)
        Call Depura("Actualizando versión " & MiVersion & " a " & UltimaVersion & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & UltimaVersion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        'Cambios de esta versión
        If Iniciando7 Then On Error Resume Next

        If SqlServer Then
            ' The empty-string default on a CHAR(1) column fills existing CLI and PRO rows with a
            ' padded blank on SQL Server. The other branch leaves those rows null.
            MiSql = Arregla_Sql("ALTER TABLE CLI ADD CARCLI CHAR(1) NOT NULL DEFAULT ''")
            Call Sql(MiSql, "", False, True)
            MiSql = Arregla_Sql("ALTER TABLE PRO ADD CARPRO CHAR(1) NOT NULL DEFAULT ''")
            Call Sql(MiSql, "", False, True)
        Else
            MiSql = Arregla_Sql("ALTER TABLE CLI ADD CARCLI CHAR(1)")
            Call Sql(MiSql, "", False, True)
            MiSql = Arregla_Sql("ALTER TABLE PRO ADD CARPRO CHAR(1)")
            Call Sql(MiSql, "", False, True)
        End If

        'Version
        MiVersion = UltimaVersion
        MiSql = "UPDATE VERSION SET VER = " & "'" & MiVersion & "'"
        Call Sql(MiSql, "", False, True)
        Abriendo.Text = "Nueva versión " & UltimaVersion & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Moves 769 to 770 by adding EPEDCLI to CLI and two columns to MAR.
    ''' </summary>
    Public Sub Version_769_770()
        Dim MiSql As String
        Dim T1 As Integer
        Dim UltimaVersion As String
        T1 = Val(Mid(MiVersion, 3, 3)) + 1
        MiSql = Mid(MiVersion, 1, 2) & Format(T1, "000")
        UltimaVersion = MiSql
        MiSql = "UPDATE VERSION SET VER = " & "'" & "X" & MiVersion & "'"
        Call Sql(MiSql, "", False, True)
        Call Depura("Actualizando versión " & MiVersion & " a " & UltimaVersion & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & UltimaVersion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        'Cambios de esta versión
        If Iniciando7 Then On Error Resume Next

        ' EPEDCLI is added with the same statement on both engines, outside the engine check.
        MiSql = Arregla_Sql("ALTER TABLE CLI ADD EPEDCLI CHAR(1)")
        Call Sql(MiSql, "", False, True)

        ' Both outer branches add ISNMAR and then choose the IMAMAR type with a second SqlServer
        ' test. The result is IMAGE on SQL Server and OLEOBJECT otherwise.
        If SqlServer Then
            MiSql = Arregla_Sql("ALTER TABLE MAR ADD ISNMAR CHAR(1)")
            Call Sql(MiSql, "", False, True)
            If SqlServer Then
                MiSql = Arregla_Sql("ALTER TABLE MAR ADD IMAMAR IMAGE")
                Call Sql(MiSql, "", False, True)
            Else
                MiSql = Arregla_Sql("ALTER TABLE MAR ADD IMAMAR OLEOBJECT")
                Call Sql(MiSql, "", False, True)
            End If
        Else
            MiSql = Arregla_Sql("ALTER TABLE MAR ADD ISNMAR CHAR(1)")
            Call Sql(MiSql, "", False, True)
            If SqlServer Then
                MiSql = Arregla_Sql("ALTER TABLE MAR ADD IMAMAR IMAGE")
                Call Sql(MiSql, "", False, True)
            Else
                MiSql = Arregla_Sql("ALTER TABLE MAR ADD IMAMAR OLEOBJECT")
                Call Sql(MiSql, "", False, True)
            End If
        End If

        'Version
        MiVersion = UltimaVersion
        MiSql = "UPDATE VERSION SET VER = " & "'" & MiVersion & "'"
        Call Sql(MiSql, "", False, True)
        Abriendo.Text = "Nueva versión " & UltimaVersion & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Moves 768 to 769 by widening DENARA and PEHARA in ARA to VARCHAR(20) and adding ULRCES to
    ''' CES.
    ''' </summary>
    Public Sub Version_768_769()
        Dim MiSql As String
        Dim T1 As Integer
        Dim UltimaVersion As String
        T1 = Val(Mid(MiVersion, 3, 3)) + 1
        MiSql = Mid(MiVersion, 1, 2) & Format(T1, "000")
        UltimaVersion = MiSql
        MiSql = "UPDATE VERSION SET VER = " & "'" & "X" & MiVersion & "'"
        Call Sql(MiSql, "", False, True)
        Call Depura("Actualizando versión " & MiVersion & " a " & UltimaVersion & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & UltimaVersion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        'Cambios de esta versión
        If Iniciando7 Then On Error Resume Next

        MiSql = Arregla_Sql("ALTER TABLE ARA ALTER COLUMN DENARA VARCHAR(20)")
        Call Sql(MiSql, "", False, True)
        MiSql = Arregla_Sql("ALTER TABLE ARA ALTER COLUMN PEHARA VARCHAR(20)")
        Call Sql(MiSql, "", False, True)
        MiSql = Arregla_Sql("ALTER TABLE CES ADD ULRCES VARCHAR(20)")
        Call Sql(MiSql, "", False, True)
        'Version
        MiVersion = UltimaVersion
        MiSql = "UPDATE VERSION SET VER = " & "'" & MiVersion & "'"
        Call Sql(MiSql, "", False, True)
        Abriendo.Text = "Nueva versión " & UltimaVersion & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Moves 767 to 768 by creating NECFAB and DF3, each followed by its own key statement.
    ''' </summary>
    Public Sub Version_767_768()
        Dim MiSql As String
        Dim T1 As Integer
        Dim UltimaVersion As String
        T1 = Val(Mid(MiVersion, 3, 3)) + 1
        MiSql = Mid(MiVersion, 1, 2) & Format(T1, "000")
        UltimaVersion = MiSql
        MiSql = "UPDATE VERSION SET VER = " & "'" & "X" & MiVersion & "'"
        Call Sql(MiSql, "", False, True)
        Call Depura("Actualizando versión " & MiVersion & " a " & UltimaVersion & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & UltimaVersion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        'Cambios de esta versión
        If Iniciando7 Then On Error Resume Next

        ' NECFAB is created without a key. The key is added by a separate statement afterwards, so
        ' the table still exists if that second statement fails and is skipped under Iniciando7.
        MiSql = Arregla_Sql("CREATE TABLE NECFAB ( CODNECFAB INTEGER NOT NULL , " & _
                            " USUNECFAB CHAR(10) NOT NULL , " & _
                            " ARTNECFAB VARCHAR(15) NOT NULL , " & _
                            " DESNECFAB VARCHAR(65) , " & _
                            " ALMNECFAB INTEGER NOT NULL , " & _
                            " NECCNECFAB DECIMAL NOT NULL , " & _
                            " FABCNECFAB DECIMAL NOT NULL , " & _
                            " NECPNECFAB DECIMAL NOT NULL , " & _
                            " FABPNECFAB DECIMAL NOT NULL )")
        Call Sql(MiSql, "", False, True)
        ' SQL Server gets a clustered primary key named I_NECFAB on CODNECFAB, and the other
        ' engine gets a unique index with the same name, so CODNECFAB values must be unique either
        ' way. These statements use bracketed names and do not pass through Arregla_Sql.
        If SqlServer Then
            MiSql = "ALTER TABLE [NECFAB] WITH NOCHECK ADD CONSTRAINT [I_NECFAB] PRIMARY KEY CLUSTERED ([CODNECFAB]) ON [PRIMARY]"
            Call Sql(MiSql, "", False, True)
        Else
            MiSql = "CREATE UNIQUE INDEX [I_NECFAB] ON [NECFAB]([CODNECFAB])"
            Call Sql(MiSql, "", False, True)
        End If

        ' DF3 is keyed by DOCDF3, TIPDF3, CFADF3 and LINDF3 together, so any combination of those
        ' four values can appear only once.
        MiSql = Arregla_Sql("CREATE TABLE DF3 ( DOCDF3 CHAR(3) NOT NULL , " & _
                            " TIPDF3 CHAR(1) NOT NULL , " & _
                            " CFADF3 INTEGER NOT NULL , " & _
                            " LINDF3 INTEGER NOT NULL , " & _
                            " FECDF3 DATE NOT NULL , " & _
                            " HORDF3 DECIMAL NOT NULL , " & _
                            " USUDF3 CHAR(10) NOT NULL , " & _
                            " CODDF3 VARCHAR(15) NOT NULL , " & _
                            " DESDF3 VARCHAR(65) , " & _
                            " ALMDF3 INTEGER NOT NULL , " & _
                            " LOTDF3 VARCHAR(20) NOT NULL , " & _
                            " CANDF3 DECIMAL NOT NULL  , " & _
                            " PESDF3 DECIMAL NOT NULL )")
        Call Sql(MiSql, "", False, True)
        ' This follows the NECFAB pattern: a clustered primary key on SQL Server and a unique
        ' index elsewhere, both named I_DF3, over the same four columns in the same order.
        If SqlServer Then
            MiSql = "ALTER TABLE [DF3] WITH NOCHECK ADD CONSTRAINT [I_DF3] PRIMARY KEY CLUSTERED ([DOCDF3],[TIPDF3],[CFADF3],[LINDF3]) ON [PRIMARY]"
            Call Sql(MiSql, "", False, True)
        Else
            MiSql = "CREATE UNIQUE INDEX [I_DF3] ON [DF3]([DOCDF3],[TIPDF3],[CFADF3],[LINDF3])"
            Call Sql(MiSql, "", False, True)
        End If
        'Version
        MiVersion = UltimaVersion
        MiSql = "UPDATE VERSION SET VER = " & "'" & MiVersion & "'"
        Call Sql(MiSql, "", False, True)
        Abriendo.Text = "Nueva versión " & UltimaVersion & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Moves 766 to 767 by adding CFACES to CES and filling it for existing rows.
    ''' </summary>
    Public Sub Version_766_767()
        Dim MiSql As String
        Dim T1 As Integer
        Dim UltimaVersion As String
        T1 = Val(Mid(MiVersion, 3, 3)) + 1
        MiSql = Mid(MiVersion, 1, 2) & Format(T1, "000")
        UltimaVersion = MiSql
        MiSql = "UPDATE VERSION SET VER = " & "'" & "X" & MiVersion & "'"
        Call Sql(MiSql, "", False, True)
        Call Depura("Actualizando versión " & MiVersion & " a " & UltimaVersion & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & UltimaVersion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        'Cambios de esta versión
        If Iniciando7 Then On Error Resume Next

        MiSql = Arregla_Sql("ALTER TABLE CES ADD CFACES CHAR(1)")
        Call Sql(MiSql, "", False, True)

        ' CFACES is added with no default, so this UPDATE sets every existing CES row to 'N'. It
        ' has to run after the ALTER, because it fails if the column is missing.
        MiSql = "UPDATE CES SET CFACES = 'N'"
        Call Sql(MiSql, "", False, True)

        'Version
        MiVersion = UltimaVersion
        MiSql = "UPDATE VERSION SET VER = " & "'" & MiVersion & "'"
        Call Sql(MiSql, "", False, True)
        Abriendo.Text = "Nueva versión " & UltimaVersion & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Moves 765 to 766 by widening NRECFA and SRECFA in CFA to VARCHAR(30).
    ''' </summary>
    Public Sub Version_765_766()
        Dim MiSql As String
        Dim T1 As Integer
        Dim UltimaVersion As String
        T1 = Val(Mid(MiVersion, 3, 3)) + 1
        MiSql = Mid(MiVersion, 1, 2) & Format(T1, "000")
        UltimaVersion = MiSql
        MiSql = "UPDATE VERSION SET VER = " & "'" & "X" & MiVersion & "'"
        Call Sql(MiSql, "", False, True)
        Call Depura("Actualizando versión " & MiVersion & " a " & UltimaVersion & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & UltimaVersion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        'Cambios de esta versión
        If Iniciando7 Then On Error Resume Next

        ' Both changes redefine existing columns in place through Arregla_Sql, with no
        ' engine-specific branch.
        MiSql = Arregla_Sql("ALTER TABLE CFA ALTER COLUMN NRECFA VARCHAR(30)")
        Call Sql(MiSql, "", False, True)

        MiSql = Arregla_Sql("ALTER TABLE CFA ALTER COLUMN SRECFA VARCHAR(30)")
        Call Sql(MiSql, "", False, True)

        'Version
        MiVersion = UltimaVersion
        MiSql = "UPDATE VERSION SET VER = " & "'" & MiVersion & "'"
        Call Sql(MiSql, "", False, True)
        Abriendo.Text = "Nueva versión " & UltimaVersion & " actualizada"
        Application.DoEvents()
    End Sub

End Class
