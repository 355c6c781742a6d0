' Upgrades the database schema one version step at a time, in methods that share a single pattern.
' Each method derives the next version number from the shared MiVersion value, not from its own
' name. It marks the stored VERSION row with a leading X, logs the step through Depura and shows
' progress on Abriendo. It then runs that step's DDL and finally stores and adopts the new number.
' Because each method reads MiVersion and advances it by one, a caller must run them in ascending
' order, and each only once per step.
Imports System
Imports System.Data
Imports System.Data.OleDb

Partial Public Class FR_INICIO
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Rebuilds the default on CAS.HOYCAS under a known name, DEFAULT_HOYCAS. It does this only on
    ''' SQL Server and only when the metadata query returns a table.
    ''' </summary>
    Public Sub Version_1055_1056()
        Dim MiNewVersion As String
        Dim otro As Integer
        ' Characters 3 to 6 are parsed with Val and incremented, then re-padded to four digits
        ' after the first two characters. For example, a value whose digits are "1055" keeps its
        ' two leading characters and ends in "1056". At 9999 the result would be five digits long.
        otro = Val(Mid(MiVersion, 3, 4)) + 1
        MiNewVersion = Mid(MiVersion, 1, 2) & Format(otro, "0000")
        ' Until the final UPDATE runs, the stored version carries a leading X. A run that stops
        ' partway therefore leaves a marked value instead of a normal version.
        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & MiNewVersion & " " & Datos.Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiNewVersion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        ' Lets the form repaint the status label and wait cursor before the long-running DDL
        ' blocks the UI thread.
        Application.DoEvents()
        If Iniciando7 Then
            ' On Error Resume Next takes effect only when this line executes. With Iniciando7 set,
            ' a failing statement, such as adding a column that already exists, is skipped and the
            ' step still completes. Otherwise the error propagates to the caller and the version
            ' is never advanced.
            On Error Resume Next
        End If
        '20240116
        If SqlServer Then
            Dim Ds As DataSet
            Dim Constrain As String
            ' SQL Server gives default constraints generated names, so the existing one is found
            ' through sys.objects by its parent table CAS and a name containing HOYCAS.
            Ds = Datos.Sel("SELECT OBJECT_NAME(OBJECT_ID) AS NameofConstraint FROM sys.objects WHERE OBJECT_NAME(parent_object_id) = 'CAS' AND type_desc = 'DEFAULT_CONSTRAINT' AND OBJECT_NAME(OBJECT_ID) LIKE '%HOYCAS%'", "", "", False, False, "", "", False)
            If Ds.Tables.Count > 0 Then
                If Ds.Tables(0).Rows.Count > 0 Then
                    ' Only the first matching constraint is dropped. A column can have only one
                    ' default, so there should be at most one row.
                    Constrain = "ALTER TABLE CAS DROP " & Ds.Tables(0).Rows(0)(0)
                    Datos.Sql(Constrain, "", False, True)
                End If
                Ds = Datos.Sel("SELECT OBJECT_NAME(OBJECT_ID) AS NameofConstraint FROM sys.objects WHERE OBJECT_NAME(parent_object_id) = 'CAS' AND type_desc = 'DEFAULT_CONSTRAINT' AND OBJECT_NAME(OBJECT_ID) LIKE '%HOYCAS%'", "", "", False, False, "", "", False)
                ' The CONVERT(date, ...) form stores the current date without the time of day.
                Constrain = "ALTER TABLE CAS ADD CONSTRAINT DEFAULT_HOYCAS DEFAULT CONVERT(date, GETDATE()) FOR HOYCAS"
                Datos.Sql(Constrain, "", False, True)
                Ds = Datos.Sel("SELECT OBJECT_NAME(OBJECT_ID) AS NameofConstraint FROM sys.objects WHERE OBJECT_NAME(parent_object_id) = 'CAS' AND type_desc = 'DEFAULT_CONSTRAINT' AND OBJECT_NAME(OBJECT_ID) LIKE '%HOYCAS%'", "", "", False, False, "", "", False)
                ' If the date-only default could not be created and no HOYCAS default exists, the
                ' plain GETDATE() default is added instead.
                If Ds.Tables(0).Rows.Count = 0 Then
                    Constrain = "ALTER TABLE CAS ADD CONSTRAINT DEFAULT_HOYCAS DEFAULT GETDATE() FOR HOYCAS"
                    Datos.Sql(Constrain, "", False, True)
                End If
            End If
        End If

        ' MiVersion is updated before the stored row so that the next upgrade method in the
        ' sequence computes its number from this new value.
        MiVersion = MiNewVersion
        Datos.Sql("UPDATE VERSION SET VER = '" & MiNewVersion & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & MiNewVersion & " actualizada"
        Application.DoEvents()
    End Sub

    Public Sub Version_1054_1055()
        Dim MiNewVersion As String
        Dim otro As Integer
        otro = Val(Mid(MiVersion, 3, 4)) + 1
        MiNewVersion = Mid(MiVersion, 1, 2) & Format(otro, "0000")
        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & MiNewVersion & " " & Datos.Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiNewVersion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then
            On Error Resume Next
        End If
        '12/05/2023
        If SqlServer Then
            Dim FUNC_NOM As String
            Dim FUNC_DEL As String
            Dim FUNC_CRE As String

            FUNC_NOM = "FN_LAST_SII_HPRO"
            ' The function is dropped if it exists and then recreated, so the step can run again
            ' without a "function already exists" failure.
            FUNC_DEL = "IF EXISTS (SELECT NAME FROM SYSOBJECTS WHERE NAME = '" & FUNC_NOM & "' AND TYPE = 'FN') DROP FUNCTION " & FUNC_NOM
            Datos.Sql(FUNC_DEL, "", False, True)
            ' The function first looks up a line number in HPRO for the given document, type and
            ' number whose key starts with S. If several rows match, the assignment keeps
            ' whichever row SQL Server returns last, because there is no ORDER BY. It then returns
            ' that line's OBSHPRO. When no row matches, the result stays an empty string.
            FUNC_CRE = "CREATE FUNCTION " & FUNC_NOM & " " &
                    "(@DOC CHAR(3), @TIP CHAR(1), @NUM INT) " &
                    "RETURNS VARCHAR(200) WITH ENCRYPTION AS " &
                    "BEGIN " &
                    "    DECLARE @RESULT VARCHAR(200), @LINHPRO INTEGER " &
                    "    SET @RESULT = '' " &
                    "    SET @LINHPRO = 0 " &
                    "    SELECT @LINHPRO = ISNULL(LINHPRO,0) FROM HPRO WHERE DOCHPRO = @DOC AND TIPHPRO = @TIP AND NUMHPRO = @NUM AND CLVHPRO LIKE 'S%'" &
                    "    IF @LINHPRO <> 0" &
                    "        SELECT @RESULT = OBSHPRO FROM HPRO WHERE DOCHPRO = @DOC AND TIPHPRO = @TIP AND NUMHPRO = @NUM AND LINHPRO = @LINHPRO" &
                    "    RETURN @RESULT " &
                    "END "
            Datos.Sql(FUNC_CRE, "", False, True)

            FUNC_NOM = "FN_LAST_SII_HCLI"
            FUNC_DEL = "IF EXISTS (SELECT NAME FROM SYSOBJECTS WHERE NAME = '" & FUNC_NOM & "' AND TYPE = 'FN') DROP FUNCTION " & FUNC_NOM
            Datos.Sql(FUNC_DEL, "", False, True)
            ' This mirrors FN_LAST_SII_HPRO but reads the same fields from HCLI, so both functions
            ' take the same three parameters and return VARCHAR(200).
            FUNC_CRE = "CREATE FUNCTION " & FUNC_NOM & " " &
                    "(@DOC CHAR(3), @TIP CHAR(1), @NUM INT) " &
                    "RETURNS VARCHAR(200) WITH ENCRYPTION AS " &
                    "BEGIN " &
                    "    DECLARE @RESULT VARCHAR(200), @LINHCLI INTEGER " &
                    "    SET @RESULT = '' " &
                    "    SET @LINHCLI = 0 " &
                    "    SELECT @LINHCLI = ISNULL(LINHCLI,0) FROM HCLI WHERE DOCHCLI = @DOC AND TIPHCLI = @TIP AND NUMHCLI = @NUM AND CLVHCLI LIKE 'S%'" &
                    "    IF @LINHCLI <> 0" &
                    "        SELECT @RESULT = OBSHCLI FROM HCLI WHERE DOCHCLI = @DOC AND TIPHCLI = @TIP AND NUMHCLI = @NUM AND LINHCLI = @LINHCLI" &
                    "    RETURN @RESULT " &
                    "END "
            Datos.Sql(FUNC_CRE, "", False, True)
        End If


        MiVersion = MiNewVersion
        Datos.Sql("UPDATE VERSION SET VER = '" & MiNewVersion & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & MiNewVersion & " actualizada"
        Application.DoEvents()
    End Sub

    Public Sub Version_1053_1054()
        Dim MiNewVersion As String
        Dim otro As Integer
        otro = Val(Mid(MiVersion, 3, 4)) + 1
        MiNewVersion = Mid(MiVersion, 1, 2) & Format(otro, "0000")
        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)

        Depura("Actualizando versión " & MiVersion & " a " & MiNewVersion & " " & Datos.Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiNewVersion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then
            On Error Resume Next
        End If
        'AÑADIMOS A LA TABLA SII EL IDTYPESII (DNI,NIF)
        Dim Sql As String
        ' The column is added nullable on every engine, so rows that existed before this version
        ' hold NULL in IDTYPESII.
        Sql = "ALTER TABLE SII ADD IDTYPESII CHAR(2)"
        Datos.Sql(Arregla_Sql(Sql), "", False, True)
        ' Version8.Views runs only after the ALTER has been attempted.
        Version8.Views()

        MiVersion = MiNewVersion
        Datos.Sql("UPDATE VERSION SET VER = '" & MiNewVersion & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & MiNewVersion & " actualizada"
        Application.DoEvents()
    End Sub

    Public Sub Version_1052_1053()
        Dim MiNewVersion As String
        Dim otro As Integer
        otro = Val(Mid(MiVersion, 3, 4)) + 1
        MiNewVersion = Mid(MiVersion, 1, 2) & Format(otro, "0000")
        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)

        Depura("Actualizando versión " & MiVersion & " a " & MiNewVersion & " " & Datos.Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiNewVersion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then
            On Error Resume Next
        End If
        Dim Sql As String
        If SqlServer Then
            ' On SQL Server, NOT NULL with a DEFAULT fills every existing row. Existing rows get
            ' an empty DTIPCLIPOR and HTIPCLIPOR set to twelve Z characters, exactly the column
            ' width.
            Sql = "ALTER TABLE POR ADD DTIPCLIPOR CHAR(12) NOT NULL DEFAULT ''"
            Datos.Sql(Arregla_Sql(Sql), "", False, True)
            Sql = "ALTER TABLE POR ADD HTIPCLIPOR CHAR(12) NOT NULL DEFAULT 'ZZZZZZZZZZZZ'"
            Datos.Sql(Arregla_Sql(Sql), "", False, True)
        Else
            ' On other engines the columns are nullable with no default, so existing rows get
            ' NULL. Code that reads DTIPCLIPOR or HTIPCLIPOR must therefore cope with both NULL
            ' and the SQL Server defaults.
            Sql = "ALTER TABLE POR ADD DTIPCLIPOR CHAR(12)"
            Datos.Sql(Arregla_Sql(Sql), "", False, True)
            Sql = "ALTER TABLE POR ADD HTIPCLIPOR CHAR(12)"
            Datos.Sql(Arregla_Sql(Sql), "", False, True)
        End If

        MiVersion = MiNewVersion
        Datos.Sql("UPDATE VERSION SET VER = '" & MiNewVersion & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & MiNewVersion & " actualizada"
        Application.DoEvents()
    End Sub


    Public Sub Version_1051_1052()
        Dim MiNewVersion As String
        Dim otro As Integer
        otro = Val(Mid(MiVersion, 3, 4)) + 1
        MiNewVersion = Mid(MiVersion, 1, 2) & Format(otro, "0000")
        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)

        Depura("Actualizando versión " & MiVersion & " a " & MiNewVersion & " " & Datos.Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiNewVersion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then
            On Error Resume Next
        End If
        Dim Sql As String
        ' Both SII columns are nullable CHAR(2), so rows from earlier versions hold NULL in them.
        Sql = "ALTER TABLE SII ADD CREOTSII CHAR(2)"
        Datos.Sql(Arregla_Sql(Sql), "", False, True)
        Sql = "ALTER TABLE SII ADD TIPFACSII CHAR(2)"
        Datos.Sql(Arregla_Sql(Sql), "", False, True)

        MiVersion = MiNewVersion
        Datos.Sql("UPDATE VERSION SET VER = '" & MiNewVersion & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & MiNewVersion & " actualizada"
        Application.DoEvents()
    End Sub


    Public Sub Version_1050_1051()
        Dim MiNewVersion As String
        Dim otro As Integer
        otro = Val(Mid(MiVersion, 3, 4)) + 1
        MiNewVersion = Mid(MiVersion, 1, 2) & Format(otro, "0000")
        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)

        Depura("Actualizando versión " & MiVersion & " a " & MiNewVersion & " " & Datos.Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiNewVersion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then
            On Error Resume Next
        End If
        Dim Sql As String
        If SqlServer Then
            ' DECIMAL with no precision takes the engine default, which on SQL Server is (18,0),
            ' so these columns hold whole numbers only. Existing rows are set to 0.
            Sql = "ALTER TABLE DES ADD DPESDES DECIMAL NOT NULL DEFAULT 0"
            Datos.Sql(Arregla_Sql(Sql), "", False, True)
            Sql = "ALTER TABLE DES ADD HPESDES DECIMAL NOT NULL DEFAULT 0"
            Datos.Sql(Arregla_Sql(Sql), "", False, True)
        Else
            ' Without NOT NULL or DEFAULT, existing DES rows get NULL in DPESDES and HPESDES
            ' instead of 0.
            Sql = "ALTER TABLE DES ADD DPESDES DECIMAL"
            Datos.Sql(Arregla_Sql(Sql), "", False, True)
            Sql = "ALTER TABLE DES ADD HPESDES DECIMAL"
            Datos.Sql(Arregla_Sql(Sql), "", False, True)
        End If

        MiVersion = MiNewVersion
        Datos.Sql("UPDATE VERSION SET VER = '" & MiNewVersion & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & MiNewVersion & " actualizada"
        Application.DoEvents()
    End Sub

    Public Sub Version_1049_1050()
        Dim MiNewVersion As String
        Dim otro As Integer
        otro = Val(Mid(MiVersion, 3, 4)) + 1
        MiNewVersion = Mid(MiVersion, 1, 2) & Format(otro, "0000")
        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)

        Depura("Actualizando versión " & MiVersion & " a " & MiNewVersion & " " & Datos.Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiNewVersion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then
            On Error Resume Next
        End If
        Dim Sql As String
        Dim Cont As Int16
        Cont = 1
        Do
            ' Do...Loop Until tests after the body, so Cont runs from 1 to 12. That produces
            ' PV01M01 through PV12M01, with the two-digit format keeping the names a fixed length.
            Sql = "ALTER TABLE M01 ADD PV" & Format(Cont, "00") & "M01 DECIMAL"
            Datos.Sql(Arregla_Sql(Sql), "", False, True)
            Cont += 1
        Loop Until Cont > 12
        Cont = 1
        Do
            ' The counter is reset to 1 before this second loop, adding PC01M01 through PC12M01.
            ' Together the two loops give M01 24 new nullable DECIMAL columns.
            Sql = "ALTER TABLE M01 ADD PC" & Format(Cont, "00") & "M01 DECIMAL"
            Datos.Sql(Arregla_Sql(Sql), "", False, True)
            Cont += 1
        Loop Until Cont > 12

        MiVersion = MiNewVersion
        Datos.Sql("UPDATE VERSION SET VER = '" & MiNewVersion & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & MiNewVersion & " actualizada"
        Application.DoEvents()
    End Sub


    Public Sub Version_1048_1049()
        Dim MiNewVersion As String
        Dim otro As Integer
        otro = Val(Mid(MiVersion, 3, 4)) + 1
        MiNewVersion = Mid(MiVersion, 1, 2) & Format(otro, "0000")
        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)

        Depura("Actualizando versión " & MiVersion & " a " & MiNewVersion & " " & Datos.Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiNewVersion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then
            On Error Resume Next
        End If
        Dim Sql As String
        ' CFP, CAS and PRO each get a CREOT column following the table-suffix naming pattern. The
        ' statements are independent of one another, so their order does not matter.
        Sql = "ALTER TABLE CFP ADD CREOTCFP CHAR(2)"
        Datos.Sql(Arregla_Sql(Sql), "", False, True)
        Sql = "ALTER TABLE CAS ADD CREOTCAS CHAR(2)"
        Datos.Sql(Arregla_Sql(Sql), "", False, True)
        Sql = "ALTER TABLE PRO ADD CREOTPRO CHAR(2)"
        Datos.Sql(Arregla_Sql(Sql), "", False, True)

        MiVersion = MiNewVersion
        Datos.Sql("UPDATE VERSION SET VER = '" & MiNewVersion & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & MiNewVersion & " actualizada"
        Application.DoEvents()
    End Sub


    Public Sub Version_1047_1048()
        Dim MiNewVersion As String
        Dim otro As Integer
        otro = Val(Mid(MiVersion, 3, 4)) + 1
        MiNewVersion = Mid(MiVersion, 1, 2) & Format(otro, "0000")
        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)

        Depura("Actualizando versión " & MiVersion & " a " & MiNewVersion & " " & Datos.Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiNewVersion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then
            On Error Resume Next
        End If
        Dim Sql As String

        ' CPC gets six MEMO signature columns, FIRMA1CPC through FIRMA6CPC. Each statement goes
        ' through Arregla_Sql before it runs.
        Sql = "ALTER TABLE CPC ADD FIRMA1CPC MEMO"
        Datos.Sql(Arregla_Sql(Sql), "", False, True)
        Sql = "ALTER TABLE CPC ADD FIRMA2CPC MEMO"
        Datos.Sql(Arregla_Sql(Sql), "", False, True)
        Sql = "ALTER TABLE CPC ADD FIRMA3CPC MEMO"
        Datos.Sql(Arregla_Sql(Sql), "", False, True)
        Sql = "ALTER TABLE CPC ADD FIRMA4CPC MEMO"
        Datos.Sql(Arregla_Sql(Sql), "", False, True)
        Sql = "ALTER TABLE CPC ADD FIRMA5CPC MEMO"
        Datos.Sql(Arregla_Sql(Sql), "", False, True)
        Sql = "ALTER TABLE CPC ADD FIRMA6CPC MEMO"
        Datos.Sql(Arregla_Sql(Sql), "", False, True)

        ' WCPE gets only FIRMA4 to FIRMA6.
        Sql = "ALTER TABLE WCPE ADD FIRMA4WCPE MEMO"
        Datos.Sql(Arregla_Sql(Sql), "", False, True)
        Sql = "ALTER TABLE WCPE ADD FIRMA5WCPE MEMO"
        Datos.Sql(Arregla_Sql(Sql), "", False, True)
        Sql = "ALTER TABLE WCPE ADD FIRMA6WCPE MEMO"
        Datos.Sql(Arregla_Sql(Sql), "", False, True)

        ' CAC likewise gets only FIRMA4 to FIRMA6.
        Sql = "ALTER TABLE CAC ADD FIRMA4CAC MEMO"
        Datos.Sql(Arregla_Sql(Sql), "", False, True)
        Sql = "ALTER TABLE CAC ADD FIRMA5CAC MEMO"
        Datos.Sql(Arregla_Sql(Sql), "", False, True)
        Sql = "ALTER TABLE CAC ADD FIRMA6CAC MEMO"
        Datos.Sql(Arregla_Sql(Sql), "", False, True)

        MiVersion = MiNewVersion
        ' The UPDATE sets VER without the X marker, which signals that this step completed.
        Datos.Sql("UPDATE VERSION SET VER = '" & MiNewVersion & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & MiNewVersion & " actualizada"
        Application.DoEvents()
    End Sub


End Class
