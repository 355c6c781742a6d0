' Upgrades the database schema one version number at a time, as part of the startup form. Each
' Version_ method reads the shared MiVersion string and works out the next number from it. It then
' stamps the VERSION table with an X-prefixed copy of the current version and runs its ALTER TABLE
' statements through Arregla_Sql and Datos.Sql. Finally it stores the new version both in
' MiVersion and in the table. Each step takes its starting point from MiVersion rather than from
' its own name, and none checks the value it starts from, so the caller must run the steps in
' ascending order, each once, for the numbers to line up.
Partial Public Class FR_INICIO
    Inherits System.Windows.Forms.Form

#Region " INICIO_A_LA_IZQUIERDA_10_PUNTOS "

    ''' <summary>
    ''' Adds six columns to CAP under the Prescripciones heading. The version bookkeeping around
    ''' them is the same in every method of this region, so a change to that pattern has to be made
    ''' in each method.
    ''' </summary>
    Public Sub Version_935_936()
        Dim Nueva_VERSION As String
        Dim kk As Integer

        ' Val reads characters 3 to 5 of MiVersion as a number. For a value such as "AB935" that
        ' is 935, so kk becomes 936. Text that does not start with digits gives 0, which would
        ' make kk 1.
        kk = Val(Mid(MiVersion, 3, 3)) + 1
        ' Keeps the first two characters and pads kk to at least three digits, so "AB" and 936
        ' give "AB936", and a kk of 7 would give "007".
        Nueva_VERSION = Mid(MiVersion, 1, 2) & Format(kk, "000")

        ' Writes the current version with an X in front before any schema change. While this step
        ' runs, or if it stops part way, VERSION.VER holds a value like "XAB935" instead of a
        ' plain version. This statement, like the closing update, is sent without Arregla_Sql.
        Call Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Call Depura("Actualizando versión " & MiVersion & " a " & Nueva_VERSION & " " & Datos.Datos_Catalogo_Usuario(), False)

        ' Shows the catalog and both version numbers in the Abriendo control while the statements
        ' run.
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Nueva_VERSION & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        ' DoEvents lets the form process pending messages, so the new text and wait cursor are
        ' painted before the blocking statements start.
        Application.DoEvents()

        ' Error skipping is switched on only here and only when Iniciando7 is true. From this line
        ' on, a failing statement, such as adding a column that already exists, is passed over,
        ' and the step still records the new version. With Iniciando7 false, an error leaves the
        ' method before MiVersion and VERSION are updated, so the table keeps the X-prefixed
        ' value.
        If Iniciando7 Then On Error Resume Next

        'Prescripciones
        Call Datos.Sql(Arregla_Sql("ALTER TABLE CAP ADD MAT1CAP VARCHAR(12)"), "", False, True)
        Call Datos.Sql(Arregla_Sql("ALTER TABLE CAP ADD MAT2CAP VARCHAR(12)"), "", False, True)
        Call Datos.Sql(Arregla_Sql("ALTER TABLE CAP ADD CODCONDCAP INTEGER"), "", False, True)
        Call Datos.Sql(Arregla_Sql("ALTER TABLE CAP ADD NOMCONDCAP VARCHAR(50)"), "", False, True)
        Call Datos.Sql(Arregla_Sql("ALTER TABLE CAP ADD DNICONDCAP VARCHAR(20)"), "", False, True)
        Call Datos.Sql(Arregla_Sql("ALTER TABLE CAP ADD CODTRANCAP INTEGER"), "", False, True)

        ' Advancing the shared MiVersion is what lets the next Version_ method compute its own
        ' starting and target numbers.
        MiVersion = Nueva_VERSION
        ' Replaces the X-prefixed marker with the plain new version, which is what marks this step
        ' as finished in the table.
        Call Datos.Sql("UPDATE VERSION SET VER = '" & Nueva_VERSION & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & Nueva_VERSION & " actualizada"
        Application.DoEvents()

    End Sub


    ''' <summary>
    ''' Widens DAC.TPVIMPDAC, which Version_930_931 creates as CHAR(4), to CHAR(6). The step
    ''' therefore depends on the earlier one having run.
    ''' </summary>
    Public Sub Version_934_935()
        Dim Nueva_VERSION As String
        Dim kk As Integer

        kk = Val(Mid(MiVersion, 3, 3)) + 1
        Nueva_VERSION = Mid(MiVersion, 1, 2) & Format(kk, "000")

        Call Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Call Depura("Actualizando versión " & MiVersion & " a " & Nueva_VERSION & " " & Datos.Datos_Catalogo_Usuario(), False)

        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Nueva_VERSION & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        ' With errors skipped, a failed ALTER COLUMN here still lets the version advance while the
        ' column keeps its old size.
        If Iniciando7 Then On Error Resume Next

        'Tabla de articulos Europa: nombre de etiqueta de DAC
        Call Datos.Sql(Arregla_Sql("ALTER TABLE DAC ALTER COLUMN TPVIMPDAC CHAR(6)"), "", False, True)

        MiVersion = Nueva_VERSION
        Call Datos.Sql("UPDATE VERSION SET VER = '" & Nueva_VERSION & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & Nueva_VERSION & " actualizada"
        Application.DoEvents()

    End Sub


    ''' <summary>
    ''' Adds a four-character IBA column to DIE, CAR and CPR. It uses the same column-name pattern
    ''' and size that Version_929_930 applies to CLI and PRO.
    ''' </summary>
    Public Sub Version_933_934()
        Dim Nueva_VERSION As String
        Dim kk As Integer
        Dim _SQL As String

        kk = Val(Mid(MiVersion, 3, 3)) + 1
        Nueva_VERSION = Mid(MiVersion, 1, 2) & Format(kk, "000")

        Call Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Call Depura("Actualizando versión " & MiVersion & " a " & Nueva_VERSION & " " & Datos.Datos_Catalogo_Usuario(), False)

        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Nueva_VERSION & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next

        ' _SQL is reused for each statement, and each assignment replaces the previous text before
        ' it is sent.
        _SQL = "ALTER TABLE DIE ADD IBADIE CHAR(4)"
        Call Datos.Sql(Arregla_Sql(_SQL), "", False, True)
        _SQL = "ALTER TABLE CAR ADD IBACAR CHAR(4)"
        Call Datos.Sql(Arregla_Sql(_SQL), "", False, True)
        _SQL = "ALTER TABLE CPR ADD IBACPR CHAR(4)"
        Call Datos.Sql(Arregla_Sql(_SQL), "", False, True)

        MiVersion = Nueva_VERSION
        Call Datos.Sql("UPDATE VERSION SET VER = '" & Nueva_VERSION & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & Nueva_VERSION & " actualizada"
        Application.DoEvents()

    End Sub


    ''' <summary>
    ''' Changes CAS.DECCAS to CHAR(7), adds matching DEC columns to COB and PAG, and adds RECCPRO to
    ''' PRO with SQL that depends on the SqlServer flag.
    ''' </summary>
    Public Sub Version_932_933()
        Dim Nueva_VERSION As String
        Dim kk As Integer
        Dim _SQL As String

        kk = Val(Mid(MiVersion, 3, 3)) + 1
        Nueva_VERSION = Mid(MiVersion, 1, 2) & Format(kk, "000")

        Call Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Call Depura("Actualizando versión " & MiVersion & " a " & Nueva_VERSION & " " & Datos.Datos_Catalogo_Usuario(), False)

        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Nueva_VERSION & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next

        'Precio neto artículo en los cobros
        _SQL = "ALTER TABLE CAS ALTER COLUMN DECCAS CHAR(7)"
        Call Datos.Sql(Arregla_Sql(_SQL), "", False, True)
        ' DECCOB and DECPAG are created with the same CHAR(7) size that DECCAS is changed to just
        ' before, so the three columns share one width.
        _SQL = "ALTER TABLE COB ADD DECCOB CHAR(7)"
        Call Datos.Sql(Arregla_Sql(_SQL), "", False, True)
        _SQL = "ALTER TABLE PAG ADD DECPAG CHAR(7)"
        Call Datos.Sql(Arregla_Sql(_SQL), "", False, True)

        ' Only the SqlServer branch declares RECCPRO as NOT NULL with a default of 'N'. The other
        ' branch adds the column with neither clause, so code that reads RECCPRO may see different
        ' values for existing rows depending on the engine.
        If SqlServer Then
            Call Datos.Sql(Arregla_Sql("ALTER TABLE PRO ADD RECCPRO CHAR(1) NOT NULL DEFAULT 'N'"), "", False, True)
        Else
            Call Datos.Sql(Arregla_Sql("ALTER TABLE PRO ADD RECCPRO CHAR(1)"), "", False, True)
        End If

        MiVersion = Nueva_VERSION
        Call Datos.Sql("UPDATE VERSION SET VER = '" & Nueva_VERSION & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & Nueva_VERSION & " actualizada"
        Application.DoEvents()

    End Sub


    ''' <summary>
    ''' Adds ten-character WEBFRM columns to USU, CLI and AGE, and a WEBPAS column of the same size
    ''' to AGE only. All four statements go through the same _SQL variable in turn.
    ''' </summary>
    Public Sub Version_931_932()
        Dim Nueva_VERSION As String
        Dim kk As Integer
        Dim _SQL As String

        kk = Val(Mid(MiVersion, 3, 3)) + 1
        Nueva_VERSION = Mid(MiVersion, 1, 2) & Format(kk, "000")

        Call Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Call Depura("Actualizando versión " & MiVersion & " a " & Nueva_VERSION & " " & Datos.Datos_Catalogo_Usuario(), False)

        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Nueva_VERSION & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next

        _SQL = "ALTER TABLE USU ADD WEBFRMUSU CHAR(10)"
        Call Datos.Sql(Arregla_Sql(_SQL), "", False, True)
        _SQL = "ALTER TABLE CLI ADD WEBFRMCLI CHAR(10)"
        Call Datos.Sql(Arregla_Sql(_SQL), "", False, True)
        _SQL = "ALTER TABLE AGE ADD WEBFRMAGE CHAR(10)"
        Call Datos.Sql(Arregla_Sql(_SQL), "", False, True)
        _SQL = "ALTER TABLE AGE ADD WEBPASAGE CHAR(10)"
        Call Datos.Sql(Arregla_Sql(_SQL), "", False, True)

        MiVersion = Nueva_VERSION
        Call Datos.Sql("UPDATE VERSION SET VER = '" & Nueva_VERSION & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & Nueva_VERSION & " actualizada"
        Application.DoEvents()

    End Sub


    ''' <summary>
    ''' Creates DAC.TPVIMPDAC as CHAR(4). Version_934_935 later widens the column to CHAR(6), so the
    ''' two steps must keep their order.
    ''' </summary>
    Public Sub Version_930_931()
        Dim Nueva_VERSION As String
        Dim kk As Integer
        Dim _SQL As String

        kk = Val(Mid(MiVersion, 3, 3)) + 1
        Nueva_VERSION = Mid(MiVersion, 1, 2) & Format(kk, "000")

        Call Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Call Depura("Actualizando versión " & MiVersion & " a " & Nueva_VERSION & " " & Datos.Datos_Catalogo_Usuario(), False)

        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Nueva_VERSION & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next

        _SQL = "ALTER TABLE DAC ADD TPVIMPDAC CHAR(4)"
        Call Datos.Sql(Arregla_Sql(_SQL), "", False, True)

        MiVersion = Nueva_VERSION
        Call Datos.Sql("UPDATE VERSION SET VER = '" & Nueva_VERSION & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & Nueva_VERSION & " actualizada"
        Application.DoEvents()

    End Sub


    ''' <summary>
    ''' Adds four-character IBA columns to CLI and PRO. Later steps extend the same pattern to DIE,
    ''' CAR and CPR.
    ''' </summary>
    Public Sub Version_929_930()
        Dim Nueva_VERSION As String
        Dim kk As Integer
        Dim _SQL As String

        kk = Val(Mid(MiVersion, 3, 3)) + 1
        Nueva_VERSION = Mid(MiVersion, 1, 2) & Format(kk, "000")

        Call Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Call Depura("Actualizando versión " & MiVersion & " a " & Nueva_VERSION & " " & Datos.Datos_Catalogo_Usuario(), False)

        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Nueva_VERSION & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next

        _SQL = "ALTER TABLE CLI ADD IBACLI CHAR(4)"
        Call Datos.Sql(Arregla_Sql(_SQL), "", False, True)
        _SQL = "ALTER TABLE PRO ADD IBAPRO CHAR(4)"
        Call Datos.Sql(Arregla_Sql(_SQL), "", False, True)


        MiVersion = Nueva_VERSION
        Call Datos.Sql("UPDATE VERSION SET VER = '" & Nueva_VERSION & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & Nueva_VERSION & " actualizada"
        Application.DoEvents()

    End Sub


    ''' <summary>
    ''' Adds a second image column and two forty-character text columns to ETX.
    ''' </summary>
    Public Sub Version_928_929()
        Dim Nueva_VERSION As String
        Dim kk As Integer
        Dim _SQL As String

        kk = Val(Mid(MiVersion, 3, 3)) + 1
        Nueva_VERSION = Mid(MiVersion, 1, 2) & Format(kk, "000")

        Call Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Call Depura("Actualizando versión " & MiVersion & " a " & Nueva_VERSION & " " & Datos.Datos_Catalogo_Usuario(), False)

        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Nueva_VERSION & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next

        ' The column type for IMA2ETX is chosen by engine: IMAGE when SqlServer is true, OLEOBJECT
        ' otherwise. The column name is the same in both branches, so later code can refer to
        ' IMA2ETX without knowing the engine.
        If SqlServer Then
            _SQL = "ALTER TABLE ETX ADD IMA2ETX IMAGE"
            Call Datos.Sql(Arregla_Sql(_SQL), "", False, True)
        Else
            _SQL = "ALTER TABLE ETX ADD IMA2ETX OLEOBJECT"
            Call Datos.Sql(Arregla_Sql(_SQL), "", False, True)
        End If

        ' These two columns are added after the branch on both engines, because VARCHAR(40) needs
        ' no engine-specific type.
        Call Datos.Sql(Arregla_Sql("ALTER TABLE ETX ADD E128AETX VARCHAR(40)"), "", False, True)
        Call Datos.Sql(Arregla_Sql("ALTER TABLE ETX ADD E128BETX VARCHAR(40)"), "", False, True)

        MiVersion = Nueva_VERSION
        Call Datos.Sql("UPDATE VERSION SET VER = '" & Nueva_VERSION & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & Nueva_VERSION & " actualizada"
        Application.DoEvents()

    End Sub


    ''' <summary>
    ''' Adds a one-character ISN column and an image column to ETX, following the same engine split
    ''' that Version_928_929 uses for IMA2ETX.
    ''' </summary>
    Public Sub Version_927_928()
        Dim Nueva_VERSION As String
        Dim kk As Integer
        Dim _SQL As String

        kk = Val(Mid(MiVersion, 3, 3)) + 1
        Nueva_VERSION = Mid(MiVersion, 1, 2) & Format(kk, "000")

        Call Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Call Depura("Actualizando versión " & MiVersion & " a " & Nueva_VERSION & " " & Datos.Datos_Catalogo_Usuario(), False)

        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Nueva_VERSION & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next

        _SQL = "ALTER TABLE ETX ADD ISNETX CHAR(1)"
        Call Datos.Sql(Arregla_Sql(_SQL), "", False, True)

        ' IMAETX gets IMAGE when SqlServer is true and OLEOBJECT otherwise. The flag has to be set
        ' correctly before this step runs, because the type decides which statement is sent.
        If SqlServer Then
            _SQL = "ALTER TABLE ETX ADD IMAETX IMAGE"
            Call Datos.Sql(Arregla_Sql(_SQL), "", False, True)
        Else
            _SQL = "ALTER TABLE ETX ADD IMAETX OLEOBJECT"
            Call Datos.Sql(Arregla_Sql(_SQL), "", False, True)
        End If

        MiVersion = Nueva_VERSION
        Call Datos.Sql("UPDATE VERSION SET VER = '" & Nueva_VERSION & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & Nueva_VERSION & " actualizada"
        Application.DoEvents()

    End Sub


    ''' <summary>
    ''' Drops the ETIEAN column TRATEIEAN, which Version_925_926 adds, and adds TRATETIEAN in its
    ''' place. Data held in the dropped column is not copied to the new one.
    ''' </summary>
    Public Sub Version_926_927()
        Dim Nueva_VERSION As String
        Dim kk As Integer

        kk = Val(Mid(MiVersion, 3, 3)) + 1
        Nueva_VERSION = Mid(MiVersion, 1, 2) & Format(kk, "000")

        Call Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Call Depura("Actualizando versión " & MiVersion & " a " & Nueva_VERSION & " " & Datos.Datos_Catalogo_Usuario(), False)

        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Nueva_VERSION & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next

        ' The drop comes before the add. When errors are skipped and TRATEIEAN does not exist, the
        ' drop fails quietly and the add still runs.
        Call Datos.Sql(Arregla_Sql("ALTER TABLE ETIEAN DROP COLUMN TRATEIEAN"), "", False, True)
        Call Datos.Sql(Arregla_Sql("ALTER TABLE ETIEAN ADD TRATETIEAN VARCHAR(30)"), "", False, True)

        MiVersion = Nueva_VERSION
        Call Datos.Sql("UPDATE VERSION SET VER = '" & Nueva_VERSION & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & Nueva_VERSION & " actualizada"
        Application.DoEvents()

    End Sub


    ''' <summary>
    ''' Adds a thirty-character TRAT column to ARA and the ETIEAN column TRATEIEAN, which the next
    ''' step replaces.
    ''' </summary>
    Public Sub Version_925_926()
        Dim Nueva_VERSION As String
        Dim kk As Integer

        kk = Val(Mid(MiVersion, 3, 3)) + 1
        Nueva_VERSION = Mid(MiVersion, 1, 2) & Format(kk, "000")

        Call Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Call Depura("Actualizando versión " & MiVersion & " a " & Nueva_VERSION & " " & Datos.Datos_Catalogo_Usuario(), False)

        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Nueva_VERSION & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next

        Call Datos.Sql(Arregla_Sql("ALTER TABLE ARA ADD TRATARA VARCHAR(30)"), "", False, True)
        Call Datos.Sql(Arregla_Sql("ALTER TABLE ETIEAN ADD TRATEIEAN VARCHAR(30)"), "", False, True)

        MiVersion = Nueva_VERSION
        Call Datos.Sql("UPDATE VERSION SET VER = '" & Nueva_VERSION & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & Nueva_VERSION & " actualizada"
        Application.DoEvents()
    End Sub



    ''' <summary>
    ''' Adds ten C-numbered columns to MODE, then four descriptive columns each to ARA and ETIEAN,
    ''' using the same sizes on both tables.
    ''' </summary>
    Public Sub Version_924_925()
        Dim Nueva_VERSION As String
        Dim kk As Integer
        Dim _SQL As String

        kk = Val(Mid(MiVersion, 3, 3)) + 1
        Nueva_VERSION = Mid(MiVersion, 1, 2) & Format(kk, "000")

        Call Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Call Depura("Actualizando versión " & MiVersion & " a " & Nueva_VERSION & " " & Datos.Datos_Catalogo_Usuario(), False)

        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Nueva_VERSION & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next

        Dim i As Int16
        ' Formats i with two digits to build the names C51MODE through C60MODE, ten CHAR(4)
        ' columns in all. Each one is sent as its own statement, so with errors skipped a failure
        ' on one does not stop the rest.
        For i = 51 To 60
            _SQL = "ALTER TABLE MODE ADD C" & Format(i, "00") & "MODE CHAR(4)"
            Call Datos.Sql(Arregla_Sql(_SQL), "", False, True)
        Next

        ' ARA and ETIEAN get the same four columns with the same sizes (30, 20, 30 and 50), so
        ' values can be copied between them without being cut short.
        Call Datos.Sql(Arregla_Sql("ALTER TABLE ARA ADD VARARA VARCHAR(30)"), "", False, True)
        Call Datos.Sql(Arregla_Sql("ALTER TABLE ARA ADD CALARA VARCHAR(20)"), "", False, True)
        Call Datos.Sql(Arregla_Sql("ALTER TABLE ARA ADD CATARA VARCHAR(30)"), "", False, True)
        Call Datos.Sql(Arregla_Sql("ALTER TABLE ARA ADD ORIARA VARCHAR(50)"), "", False, True)
        Call Datos.Sql(Arregla_Sql("ALTER TABLE ETIEAN ADD VARETIEAN VARCHAR(30)"), "", False, True)
        Call Datos.Sql(Arregla_Sql("ALTER TABLE ETIEAN ADD CALETIEAN VARCHAR(20)"), "", False, True)
        Call Datos.Sql(Arregla_Sql("ALTER TABLE ETIEAN ADD CATETIEAN VARCHAR(30)"), "", False, True)
        Call Datos.Sql(Arregla_Sql("ALTER TABLE ETIEAN ADD ORIETIEAN VARCHAR(50)"), "", False, True)

        MiVersion = Nueva_VERSION
        Call Datos.Sql("UPDATE VERSION SET VER = '" & Nueva_VERSION & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & Nueva_VERSION & " actualizada"
        Application.DoEvents()
    End Sub


#End Region
End Class
