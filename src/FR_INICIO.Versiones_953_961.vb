' Schema upgrade steps for the application's database, each moving the stored version forward by
' exactly one. Every step uses the same frame: it derives the next version from the shared
' MiVersion, rewrites VERSION.VER with an 'X' prefix while work is in progress, and sends its
' ALTER or CREATE statements through Sql(Arregla_Sql(...)). It then stores the new number in both
' MiVersion and VERSION and shows it on the Abriendo label. Each step reads MiVersion as the
' previous one left it, so the steps must run in ascending order; Version_957_958 also alters the
' DORTT table that Version_955_956 creates.
Imports Meltavia.Comun_Publico
Imports WinSCP
Imports System.Data.SqlClient

Partial Public Class FR_INICIO
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Adds a CHAR(1) column to each of CRC, CPC, CAC and CFC, and four DECIMAL columns to DAC.
    ''' </summary>
    Public Sub Version_960_961()
        Dim MiEv As String
        Dim mdn As Integer
        ' Takes characters 3 to 5 of MiVersion as the numeric part and adds one, e.g. "01960"
        ' gives Val("960") + 1 = 961. Val yields 0 when no digits lead the text, so a malformed
        ' version gives 1.
        mdn = Val(Mid(MiVersion, 3, 3)) + 1
        ' Keeps the two leading characters and pads the number to three digits, so "01960" becomes
        ' "01961". At 999 the number becomes 1000 and the string grows to six characters.
        MiEv = Mid(MiVersion, 1, 2) & Format(mdn, "000")
        ' Marks VER with an 'X' prefix before any schema change. If the method stops before the
        ' final UPDATE, the stored value stays as e.g. "X01960" rather than a plain version.
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & MiEv & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiEv & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        ' DoEvents lets the form repaint the label and cursor before the following statements
        ' occupy the UI thread.
        Application.DoEvents()

        ' Only while Iniciando7 is True are errors from the rest of the method ignored, so the
        ' step runs to completion. Otherwise a raised error exits before MiVersion and VER are
        ' updated, leaving the 'X' marker stored.
        If Iniciando7 Then On Error Resume Next


        Dim sqlp As String
        ' Each column name is ENVASN plus the table name; Version_959_960 adds the same kind of
        ' column to CLI.
        sqlp = "ALTER TABLE CRC ADD ENVASNCRC CHAR(1)"
        Sql(Arregla_Sql(sqlp), "", False, True)
        sqlp = "ALTER TABLE CPC ADD ENVASNCPC CHAR(1)"
        Sql(Arregla_Sql(sqlp), "", False, True)
        sqlp = "ALTER TABLE CAC ADD ENVASNCAC CHAR(1)"
        Sql(Arregla_Sql(sqlp), "", False, True)
        sqlp = "ALTER TABLE CFC ADD ENVASNCFC CHAR(1)"
        Sql(Arregla_Sql(sqlp), "", False, True)

        ' DAC also gains COUDAC and PRECAJDAC in Version_958_959, so this table receives columns
        ' across several steps.
        sqlp = "ALTER TABLE DAC ADD PVPARTDAC DECIMAL"
        Sql(Arregla_Sql(sqlp), "", False, True)
        sqlp = "ALTER TABLE DAC ADD DT1ARTDAC DECIMAL"
        Sql(Arregla_Sql(sqlp), "", False, True)
        sqlp = "ALTER TABLE DAC ADD DT2ARTDAC DECIMAL"
        Sql(Arregla_Sql(sqlp), "", False, True)
        sqlp = "ALTER TABLE DAC ADD DT3ARTDAC DECIMAL"
        Sql(Arregla_Sql(sqlp), "", False, True)

        ' MiVersion is updated before the final UPDATE so the next step in the chain derives its
        ' target from this new value.
        MiVersion = MiEv
        ' Replaces the 'X'-prefixed marker with the plain new version, which records that the step
        ' reached its end.
        Sql("UPDATE VERSION SET VER = '" & MiEv & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & MiEv & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Adds one CHAR(1) column to CLI; the surrounding version frame is identical to the other
    ''' steps.
    ''' </summary>
    Public Sub Version_959_960()
        Dim MiEv As String
        Dim mdn As Integer
        mdn = Val(Mid(MiVersion, 3, 3)) + 1
        MiEv = Mid(MiVersion, 1, 2) & Format(mdn, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & MiEv & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiEv & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next


        Dim sqlp As String
        sqlp = "ALTER TABLE CLI ADD ENVASNCLI CHAR(1)"
        Sql(Arregla_Sql(sqlp), "", False, True)


        MiVersion = MiEv
        Sql("UPDATE VERSION SET VER = '" & MiEv & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & MiEv & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Adds a CHAR(1) COU column and a DECIMAL PRECAJ column to each of eight tables, DRP, DPP,
    ''' DAP, DFP, DRC, DPC, DAC and DFC, with the table name repeated as the column suffix.
    ''' </summary>
    Public Sub Version_958_959()
        Dim MiEv As String
        Dim mdn As Integer
        mdn = Val(Mid(MiVersion, 3, 3)) + 1
        MiEv = Mid(MiVersion, 1, 2) & Format(mdn, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & MiEv & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiEv & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next


        Dim sqlp As String
        sqlp = "ALTER TABLE DRP ADD COUDRP CHAR(1)"
        Sql(Arregla_Sql(sqlp), "", False, True)
        sqlp = "ALTER TABLE DPP ADD COUDPP CHAR(1)"
        Sql(Arregla_Sql(sqlp), "", False, True)
        sqlp = "ALTER TABLE DAP ADD COUDAP CHAR(1)"
        Sql(Arregla_Sql(sqlp), "", False, True)
        sqlp = "ALTER TABLE DFP ADD COUDFP CHAR(1)"
        Sql(Arregla_Sql(sqlp), "", False, True)
        sqlp = "ALTER TABLE DRC ADD COUDRC CHAR(1)"
        Sql(Arregla_Sql(sqlp), "", False, True)
        sqlp = "ALTER TABLE DPC ADD COUDPC CHAR(1)"
        Sql(Arregla_Sql(sqlp), "", False, True)
        sqlp = "ALTER TABLE DAC ADD COUDAC CHAR(1)"
        Sql(Arregla_Sql(sqlp), "", False, True)
        sqlp = "ALTER TABLE DFC ADD COUDFC CHAR(1)"
        Sql(Arregla_Sql(sqlp), "", False, True)


        ' Second pass over the same eight tables in the same order, adding the DECIMAL columns.
        sqlp = "ALTER TABLE DRP ADD PRECAJDRP DECIMAL"
        Sql(Arregla_Sql(sqlp), "", False, True)
        sqlp = "ALTER TABLE DPP ADD PRECAJDPP DECIMAL"
        Sql(Arregla_Sql(sqlp), "", False, True)
        sqlp = "ALTER TABLE DAP ADD PRECAJDAP DECIMAL"
        Sql(Arregla_Sql(sqlp), "", False, True)
        sqlp = "ALTER TABLE DFP ADD PRECAJDFP DECIMAL"
        Sql(Arregla_Sql(sqlp), "", False, True)
        sqlp = "ALTER TABLE DRC ADD PRECAJDRC DECIMAL"
        Sql(Arregla_Sql(sqlp), "", False, True)
        sqlp = "ALTER TABLE DPC ADD PRECAJDPC DECIMAL"
        Sql(Arregla_Sql(sqlp), "", False, True)
        sqlp = "ALTER TABLE DAC ADD PRECAJDAC DECIMAL"
        Sql(Arregla_Sql(sqlp), "", False, True)
        sqlp = "ALTER TABLE DFC ADD PRECAJDFC DECIMAL"
        Sql(Arregla_Sql(sqlp), "", False, True)


        MiVersion = MiEv
        Sql("UPDATE VERSION SET VER = '" & MiEv & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & MiEv & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Widens MODE.DESMODE and the five DESCO FC columns, and adds new columns to MODE, DESCO and
    ''' DORTT. It also adds 41 DECIMAL columns to CESCO: twenty from each loop plus CTALLCESCO.
    ''' </summary>
    Public Sub Version_957_958()
        Dim MiEv As String
        Dim mdn As Integer
        mdn = Val(Mid(MiVersion, 3, 3)) + 1
        MiEv = Mid(MiVersion, 1, 2) & Format(mdn, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & MiEv & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiEv & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next


        Dim sqlp As String
        sqlp = "ALTER TABLE MODE ALTER COLUMN DESMODE VARCHAR(100)"
        Sql(Arregla_Sql(sqlp), "", False, True)
        sqlp = "ALTER TABLE MODE ADD CLIEMODE VARCHAR(100)"
        Sql(Arregla_Sql(sqlp), "", False, True)
        sqlp = "ALTER TABLE MODE ADD COLEMODE VARCHAR(100)"
        Sql(Arregla_Sql(sqlp), "", False, True)
        ' The column is NOT NULL with a DEFAULT, so SQL Server fills existing MODE rows with 'V'
        ' as it adds it.
        sqlp = "ALTER TABLE MODE ADD TIPOMODE CHAR(1) NOT NULL DEFAULT 'V'"
        Sql(Arregla_Sql(sqlp), "", False, True)

        sqlp = "ALTER TABLE DESCO ALTER COLUMN FC1DESCO VARCHAR(25)"
        Sql(Arregla_Sql(sqlp), "", False, True)
        sqlp = "ALTER TABLE DESCO ALTER COLUMN FC2DESCO VARCHAR(25)"
        Sql(Arregla_Sql(sqlp), "", False, True)
        sqlp = "ALTER TABLE DESCO ALTER COLUMN FC3DESCO VARCHAR(25)"
        Sql(Arregla_Sql(sqlp), "", False, True)
        sqlp = "ALTER TABLE DESCO ALTER COLUMN FC4DESCO VARCHAR(25)"
        Sql(Arregla_Sql(sqlp), "", False, True)
        sqlp = "ALTER TABLE DESCO ALTER COLUMN FC5DESCO VARCHAR(25)"
        Sql(Arregla_Sql(sqlp), "", False, True)
        sqlp = "ALTER TABLE DESCO ADD PORDESCO DECIMAL"
        Sql(Arregla_Sql(sqlp), "", False, True)

        Dim Nse As Short
        ' Builds names from a two-digit counter: Nse = 7 gives P0107CESCO, so this loop adds
        ' P0101CESCO through P0120CESCO.
        For Nse = 1 To 20
            sqlp = "ALTER TABLE CESCO ADD P01" & Format(Nse, "00") & "CESCO DECIMAL"
            Sql(Arregla_Sql(sqlp), "", False, True)
        Next Nse

        ' Same twenty counters with prefix P02, adding P0201CESCO through P0220CESCO.
        For Nse = 1 To 20
            sqlp = "ALTER TABLE CESCO ADD P02" & Format(Nse, "00") & "CESCO DECIMAL"
            Sql(Arregla_Sql(sqlp), "", False, True)
        Next Nse

        sqlp = "ALTER TABLE CESCO ADD CTALLCESCO DECIMAL"
        Sql(Arregla_Sql(sqlp), "", False, True)

        ' DORTT exists only after Version_955_956 has run, which is one reason the steps must be
        ' applied in ascending order.
        sqlp = "ALTER TABLE DORTT ADD PREDORTT DECIMAL"
        Sql(Arregla_Sql(sqlp), "", False, True)

        MiVersion = MiEv
        Sql("UPDATE VERSION SET VER = '" & MiEv & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & MiEv & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Performs no schema change. It only advances the stored version by one, keeping the chain of
    ''' steps contiguous.
    ''' </summary>
    Public Sub Version_956_957()
        Dim MiEv As String
        Dim mdn As Integer
        mdn = Val(Mid(MiVersion, 3, 3)) + 1
        MiEv = Mid(MiVersion, 1, 2) & Format(mdn, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & MiEv & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiEv & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next


        MiVersion = MiEv
        Sql("UPDATE VERSION SET VER = '" & MiEv & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & MiEv & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Creates DORTT and then a unique index on its three key columns.
    ''' </summary>
    Public Sub Version_955_956()
        Dim MiEv As String
        Dim mdn As Integer
        mdn = Val(Mid(MiVersion, 3, 3)) + 1
        MiEv = Mid(MiVersion, 1, 2) & Format(mdn, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & MiEv & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiEv & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next


        Dim sqlp As String
        ' The statement is assembled with line continuations. Each fragment carries its own
        ' leading or trailing spaces, so column definitions stay separated after concatenation.
        sqlp = "CREATE TABLE DORTT ( SERDORTT CHAR(3), " _
            & " NUMDORTT INT, " _
            & " LINDORTT INT," _
            & "  MODDORTT CHAR(15),  COLDORTT CHAR(4), " _
            & " FECDORTT DATE NOT NULL," _
            & "  PRODORTT INTEGER NOT NULL," _
            & "  CLVDORTT CHAR(1)," _
            & "  OBSDORTT VARCHAR(65)," _
            & "  C01DORTT INT," _
            & "  C02DORTT INT," _
            & "  C03DORTT INT," _
            & "  C04DORTT INT," _
            & "  C05DORTT INT," _
            & "  C06DORTT INT," _
            & "  C07DORTT INT," _
            & "  C08DORTT INT," _
            & "  C09DORTT INT," _
            & "  C10DORTT INT," _
            & "  C11DORTT INT," _
            & "  C12DORTT INT," _
            & "  C13DORTT INT," _
            & "  C14DORTT INT," _
            & "  C15DORTT INT," _
            & "  C16DORTT INT," _
            & "  C17DORTT INT," _
            & "  C18DORTT INT," _
            & "  C19DORTT INT," _
            & "  C20DORTT INT) "
        ' DORTT has twenty integer columns, C01DORTT to C20DORTT, alongside key, date and text
        ' fields; FECDORTT and PRODORTT are NOT NULL.
        Sql(Arregla_Sql(sqlp), "", False, True)
        ' The unique index rejects two rows that share SERDORTT, NUMDORTT and LINDORTT. This
        ' statement is sent without Arregla_Sql, unlike the CREATE TABLE above.
        Sql("CREATE UNIQUE INDEX [I_DORTT] ON [DORTT]([SERDORTT],[NUMDORTT],[LINDORTT])", "", False, True)

        MiVersion = MiEv
        Sql("UPDATE VERSION SET VER = '" & MiEv & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & MiEv & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Adds CHAR(1) columns to DRP, DAP, DESCO, DORTM and PRM; DPP and DFP receive no counterpart
    ''' here.
    ''' </summary>
    Public Sub Version_954_955()
        Dim MiEv As String
        Dim mdn As Integer
        mdn = Val(Mid(MiVersion, 3, 3)) + 1
        MiEv = Mid(MiVersion, 1, 2) & Format(mdn, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & MiEv & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiEv & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next

        Dim sqlp As String
        sqlp = "ALTER TABLE DRP ADD ESTDRP CHAR(1)"
        Sql(Arregla_Sql(sqlp), "", False, True)
        sqlp = "ALTER TABLE DAP ADD ESTDAP CHAR(1)"
        Sql(Arregla_Sql(sqlp), "", False, True)
        sqlp = "ALTER TABLE DESCO ADD PRIDESCO CHAR(1)"
        Sql(Arregla_Sql(sqlp), "", False, True)
        sqlp = "ALTER TABLE DORTM ADD PRIDORTM CHAR(1)"
        Sql(Arregla_Sql(sqlp), "", False, True)
        sqlp = "ALTER TABLE PRM ADD BLQPRM CHAR(1)"
        Sql(Arregla_Sql(sqlp), "", False, True)


        MiVersion = MiEv
        Sql("UPDATE VERSION SET VER = '" & MiEv & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & MiEv & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Adds a CHAR(1) column to CLN unconditionally, and to ART depending on Se_Sustituye_Tabla.
    ''' </summary>
    Public Sub Version_953_954()
        Dim MiEv As String
        Dim mdn As Integer
        mdn = Val(Mid(MiVersion, 3, 3)) + 1
        MiEv = Mid(MiVersion, 1, 2) & Format(mdn, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & MiEv & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiEv & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next

        Dim sqlp As String

        sqlp = "ALTER TABLE CLN ADD KOUCLN CHAR(1)"
        Sql(Arregla_Sql(sqlp), "", False, True)
        ' ART is altered only when Se_Sustituye_Tabla("ART") returns False; when it returns True,
        ' this step adds no column to ART.
        If Not Se_Sustituye_Tabla("ART") Then
            sqlp = "ALTER TABLE ART ADD KOUPROART CHAR(1)"
            Sql(Arregla_Sql(sqlp), "", False, True)
        End If

        ' Reached whether or not the ART branch ran, so the version advances in both cases.
        MiVersion = MiEv
        Sql("UPDATE VERSION SET VER = '" & MiEv & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & MiEv & " actualizada"
        Application.DoEvents()
    End Sub

End Class
