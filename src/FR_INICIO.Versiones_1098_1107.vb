' Each Version_ routine moves the database schema forward one version step by creating tables,
' adding columns or keys, and then recording the new version. All of them run the same sequence.
' They derive the next version string from the shared MiVersion, write an X-prefixed marker into
' VERSION, and show progress on the Abriendo label. Then they run their schema statements and
' finally store the new value in both MiVersion and VERSION.VER. Because the target number is
' computed from MiVersion rather than fixed, each routine only stamps the right version when
' MiVersion already holds its starting version, so they are chained in ascending order. Statements
' go through Datos.Sql, mostly after Arregla_Sql, with SQL Server specific syntax chosen by the
' SqlServer flag.
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports System.Data.SqlClient
Imports Microsoft.PointOfService
Imports SigPlusNET
Imports System.Net.Mail
Imports System.Data.OleDb

Partial Public Class FR_INICIO
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Adds two integer columns to RUT unconditionally and extra columns to CLI and DIE when those
    ''' tables are not being replaced, then calls Version8.Views once the new columns exist.
    ''' </summary>
    Sub Version_1106_1107()
        Dim new_ver As String
        Dim newv As Integer
        ' Characters 3 to 6 hold the numeric part and the first two are kept as a prefix; for
        ' example "AB1106" gives Val("1106") + 1 = 1107, formatted back to "AB1107". Format with
        ' "0000" keeps the width at four digits so the result stays the same length.
        newv = Val(Mid(MiVersion, 3, 4)) + 1
        new_ver = Mid(MiVersion, 1, 2) + Format(newv, "0000")


        ' The stored version becomes "X" plus the old one while changes run, so if the step stops
        ' before the final UPDATE the table holds neither the old nor the new version string.
        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & new_ver & " " & Datos.Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & new_ver & ". Espere..."
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
        Application.DoEvents()


        ' Single-line If: error skipping is switched on only while Iniciando7 is true, so a
        ' failing ALTER (for example a column that already exists) moves on to the next statement;
        ' otherwise the error is raised.
        If Iniciando7 Then On Error Resume Next
        Datos.Sql(Arregla_Sql("ALTER TABLE RUT ADD UBIPINIRUT INTEGER"), "", False, True)
        Datos.Sql(Arregla_Sql("ALTER TABLE RUT ADD UBIPFINRUT INTEGER"), "", False, True)

        ' Columns are added only when Se_Sustituye_Tabla returns False for the table; the RUT
        ' columns above have no such guard.
        If Not Se_Sustituye_Tabla("CLI") Then
            Datos.Sql(Arregla_Sql("ALTER TABLE CLI ADD UBIPEDCLI INTEGER"), "", False, True)
        End If

        If Not Se_Sustituye_Tabla("DIE") Then
            Datos.Sql(Arregla_Sql("ALTER TABLE DIE ADD UBIPEDDIE INTEGER"), "", False, True)
            Datos.Sql(Arregla_Sql("ALTER TABLE DIE ADD RE1DIE CHAR(4)"), "", False, True)
            Datos.Sql(Arregla_Sql("ALTER TABLE DIE ADD RU1DIE CHAR(4)"), "", False, True)
        End If

        Version8.Views()

        ' Actualiza versión
        MiVersion = new_ver
        ' MiVersion is updated first so the next routine in the chain computes its target from
        ' this new value.
        Datos.Sql("UPDATE VERSION SET VER = '" + new_ver + "'", "", False, True)
        Abriendo.Text = "Nueva versión " & new_ver & " actualizada"
        Application.DoEvents()

    End Sub

    ''' <summary>
    ''' Creates table IDITRA and gives it a unique key on the pair CODIDITRA, ORIIDITRA; ORDIDITRA
    ''' is a required integer column alongside the two text columns.
    ''' </summary>
    Sub Version_1105_1106()
        Dim new_ver As String
        Dim newv As Integer
        Dim sql As String
        newv = Val(Mid(MiVersion, 3, 4)) + 1
        new_ver = Mid(MiVersion, 1, 2) + Format(newv, "0000")


        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & new_ver & " " & Datos.Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & new_ver & ". Espere..."
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
        Application.DoEvents()


        If Iniciando7 Then On Error Resume Next
        sql = "CREATE TABLE IDITRA ( CODIDITRA CHAR(02) NOT NULL ,  ORIIDITRA VARCHAR(30) NOT NULL, FINIDITRA VARCHAR(30) NOT NULL, ORDIDITRA " & "INTEGER" & " NOT NULL )"
        Datos.Sql(Arregla_Sql(sql), "", False, True)
        ' SQL Server gets a clustered primary key constraint; other engines get a unique index
        ' with the same name and columns, so uniqueness of the pair holds either way.
        If SqlServer Then
            Datos.Sql("ALTER TABLE [IDITRA] WITH NOCHECK ADD CONSTRAINT [I_IDITRA] PRIMARY KEY CLUSTERED ([CODIDITRA],[ORIIDITRA]) ON [PRIMARY]", "", False, True)
        Else
            Datos.Sql("CREATE UNIQUE INDEX [I_IDITRA] ON [IDITRA]([CODIDITRA],[ORIIDITRA])", "", False, True)
        End If


        ' Actualiza versión
        MiVersion = new_ver
        Datos.Sql("UPDATE VERSION SET VER = '" + new_ver + "'", "", False, True)
        Abriendo.Text = "Nueva versión " & new_ver & " actualizada"
        Application.DoEvents()

    End Sub

    ''' <summary>
    ''' Adds a text and a decimal column to ALM and a decimal column to ARA, each group only when
    ''' its table is not being replaced.
    ''' </summary>
    Sub Version_1104_1105()
        Dim new_ver As String
        Dim newv As Integer
        Dim sql As String
        newv = Val(Mid(MiVersion, 3, 4)) + 1
        new_ver = Mid(MiVersion, 1, 2) + Format(newv, "0000")


        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & new_ver & " " & Datos.Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & new_ver & ". Espere..."
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
        Application.DoEvents()


        If Iniciando7 Then On Error Resume Next

        If Not Se_Sustituye_Tabla("ALM") Then
            sql = "ALTER TABLE ALM ADD DIRSUBALM VARCHAR(25)"
            Datos.Sql(Arregla_Sql(sql), "", False, True)
            ' DECIMAL is given without precision or scale, so the engine's default for that type
            ' applies.
            sql = "ALTER TABLE ALM ADD DIRSUPALM " & "DECIMAL"
            Datos.Sql(Arregla_Sql(sql), "", False, True)
        End If

        If Not Se_Sustituye_Tabla("ARA") Then
            sql = "ALTER TABLE ARA ADD PMCARA " & "DECIMAL"
            Datos.Sql(Arregla_Sql(sql), "", False, True)
        End If

        ' Actualiza versión
        MiVersion = new_ver
        Datos.Sql("UPDATE VERSION SET VER = '" + new_ver + "'", "", False, True)
        Abriendo.Text = "Nueva versión " & new_ver & " actualizada"
        Application.DoEvents()

    End Sub
    ''' <summary>
    ''' Adds two decimal columns each to CLI and PRO under the Se_Sustituye_Tabla guard, and two
    ''' decimal columns to DAP without any guard.
    ''' </summary>
    Sub Version_1103_1104()
        Dim new_ver As String
        Dim newv As Integer
        Dim sql As String
        newv = Val(Mid(MiVersion, 3, 4)) + 1
        new_ver = Mid(MiVersion, 1, 2) + Format(newv, "0000")


        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & new_ver & " " & Datos.Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & new_ver & ". Espere..."
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
        Application.DoEvents()


        If Iniciando7 Then On Error Resume Next

        If Not Se_Sustituye_Tabla("CLI") Then
            sql = "ALTER TABLE CLI ADD TR4CLI " & "DECIMAL"
            Datos.Sql(Arregla_Sql(sql), "", False, True)
            sql = "ALTER TABLE CLI ADD RA4CLI " & "DECIMAL"
            Datos.Sql(Arregla_Sql(sql), "", False, True)
        End If

        If Not Se_Sustituye_Tabla("PRO") Then
            sql = "ALTER TABLE PRO ADD TR4PRO " & "DECIMAL"
            Datos.Sql(Arregla_Sql(sql), "", False, True)
            sql = "ALTER TABLE PRO ADD RA4PRO " & "DECIMAL"
            Datos.Sql(Arregla_Sql(sql), "", False, True)
        End If


        ' These DAP statements run whatever Se_Sustituye_Tabla would say about DAP, so on a rerun
        ' they rely on error skipping when the columns already exist.
        sql = "ALTER TABLE DAP ADD NUMCAJDAP " & "DECIMAL"
        Datos.Sql(Arregla_Sql(sql), "", False, True)
        sql = "ALTER TABLE DAP ADD PESCAJDAP " & "DECIMAL"
        Datos.Sql(Arregla_Sql(sql), "", False, True)


        ' Actualiza versión
        MiVersion = new_ver
        Datos.Sql("UPDATE VERSION SET VER = '" + new_ver + "'", "", False, True)
        Abriendo.Text = "Nueva versión " & new_ver & " actualizada"
        Application.DoEvents()

    End Sub

    ''' <summary>
    ''' The largest step adds address-style text columns to ALM, five VARCHAR(10) columns each to
    ''' ARA and CFA, status, date and hour columns to TLV, and eight one-character flags to CRC.
    ''' Only the ALM and ARA groups are guarded.
    ''' </summary>
    Sub Version_1102_1103()
        Dim new_ver As String
        Dim newv As Integer
        Dim sql As String
        newv = Val(Mid(MiVersion, 3, 4)) + 1
        new_ver = Mid(MiVersion, 1, 2) + Format(newv, "0000")


        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & new_ver & " " & Datos.Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & new_ver & ". Espere..."
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
        Application.DoEvents()


        If Iniciando7 Then On Error Resume Next

        If Not Se_Sustituye_Tabla("ALM") Then
            sql = "ALTER TABLE ALM ADD DIRPROALM VARCHAR(25)"
            Datos.Sql(Arregla_Sql(sql), "", False, True)
            sql = "ALTER TABLE ALM ADD DIRPOBALM VARCHAR(35)"
            Datos.Sql(Arregla_Sql(sql), "", False, True)
            sql = "ALTER TABLE ALM ADD DIRPARALM VARCHAR(35)"
            Datos.Sql(Arregla_Sql(sql), "", False, True)
            sql = "ALTER TABLE ALM ADD DIRPOLALM VARCHAR(35)"
            Datos.Sql(Arregla_Sql(sql), "", False, True)
            sql = "ALTER TABLE ALM ADD DIRPRCALM VARCHAR(35)"
            Datos.Sql(Arregla_Sql(sql), "", False, True)
            sql = "ALTER TABLE ALM ADD DIRRECALM VARCHAR(35)"
            Datos.Sql(Arregla_Sql(sql), "", False, True)
        End If

        If Not Se_Sustituye_Tabla("ARA") Then
            sql = "ALTER TABLE ARA ADD DL01ARA VARCHAR(10)"
            Datos.Sql(Arregla_Sql(sql), "", False, True)
            sql = "ALTER TABLE ARA ADD DL02ARA VARCHAR(10)"
            Datos.Sql(Arregla_Sql(sql), "", False, True)
            sql = "ALTER TABLE ARA ADD DL03ARA VARCHAR(10)"
            Datos.Sql(Arregla_Sql(sql), "", False, True)
            sql = "ALTER TABLE ARA ADD DL04ARA VARCHAR(10)"
            Datos.Sql(Arregla_Sql(sql), "", False, True)
            sql = "ALTER TABLE ARA ADD DL05ARA VARCHAR(10)"
            Datos.Sql(Arregla_Sql(sql), "", False, True)
        End If


        ' CFA gets the same five DL01 to DL05 columns as ARA, but unconditionally.
        sql = "ALTER TABLE CFA ADD DL01CFA VARCHAR(10)"
        Datos.Sql(Arregla_Sql(sql), "", False, True)
        sql = "ALTER TABLE CFA ADD DL02CFA VARCHAR(10)"
        Datos.Sql(Arregla_Sql(sql), "", False, True)
        sql = "ALTER TABLE CFA ADD DL03CFA VARCHAR(10)"
        Datos.Sql(Arregla_Sql(sql), "", False, True)
        sql = "ALTER TABLE CFA ADD DL04CFA VARCHAR(10)"
        Datos.Sql(Arregla_Sql(sql), "", False, True)
        sql = "ALTER TABLE CFA ADD DL05CFA VARCHAR(10)"
        Datos.Sql(Arregla_Sql(sql), "", False, True)


        ' ESTTLV is a two-character code, FECESTTLV a date and HORTLV a decimal, all nullable, so
        ' existing rows simply get nulls.
        sql = "ALTER TABLE TLV ADD ESTTLV CHAR(2)"
        Datos.Sql(Arregla_Sql(sql), "", False, True)
        sql = "ALTER TABLE TLV ADD FECESTTLV DATE"
        Datos.Sql(Arregla_Sql(sql), "", False, True)
        sql = "ALTER TABLE TLV ADD HORTLV DECIMAL"
        Datos.Sql(Arregla_Sql(sql), "", False, True)

        ' Eight CHAR(1) flags are added in sequence; with error skipping on, a failure on one does
        ' not stop the rest.
        sql = "ALTER TABLE CRC ADD PEDSNCRC CHAR(1)"
        Datos.Sql(Arregla_Sql(sql), "", False, True)
        sql = "ALTER TABLE CRC ADD PEDLSNCRC CHAR(1)"
        Datos.Sql(Arregla_Sql(sql), "", False, True)
        sql = "ALTER TABLE CRC ADD PEDMSNCRC CHAR(1)"
        Datos.Sql(Arregla_Sql(sql), "", False, True)
        sql = "ALTER TABLE CRC ADD PEDXSNCRC CHAR(1)"
        Datos.Sql(Arregla_Sql(sql), "", False, True)
        sql = "ALTER TABLE CRC ADD PEDJSNCRC CHAR(1)"
        Datos.Sql(Arregla_Sql(sql), "", False, True)
        sql = "ALTER TABLE CRC ADD PEDVSNCRC CHAR(1)"
        Datos.Sql(Arregla_Sql(sql), "", False, True)
        sql = "ALTER TABLE CRC ADD PEDSSNCRC CHAR(1)"
        Datos.Sql(Arregla_Sql(sql), "", False, True)
        sql = "ALTER TABLE CRC ADD PEDDSNCRC CHAR(1)"
        Datos.Sql(Arregla_Sql(sql), "", False, True)

        ' Actualiza versión
        MiVersion = new_ver
        Datos.Sql("UPDATE VERSION SET VER = '" + new_ver + "'", "", False, True)
        Abriendo.Text = "Nueva versión " & new_ver & " actualizada"
        Application.DoEvents()

    End Sub
    ''' <summary>
    ''' Makes changes only when SqlServer is true; on other engines the routine just advances the
    ''' version.
    ''' </summary>
    Sub Version_1101_1102()
        Dim new_ver As String
        Dim newv As Integer
        newv = Val(Mid(MiVersion, 3, 4)) + 1
        new_ver = Mid(MiVersion, 1, 2) + Format(newv, "0000")


        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & new_ver & " " & Datos.Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & new_ver & ". Espere..."
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
        Application.DoEvents()


        If Iniciando7 Then On Error Resume Next
        If SqlServer Then
            If Not Se_Sustituye_Tabla("ART") Then
                ' Sent straight to Datos.Sql without Arregla_Sql, unlike the column additions in
                ' the other steps, and guarded by Se_Sustituye_Tabla for ART.
                Datos.Sql("ALTER TABLE ART ADD LOTAUTART CHAR(1)", "", False, True)
            End If
            ' Version8.Views runs inside the SqlServer branch, after the ART column is added, and
            ' regardless of whether ART was skipped.
            Version8.Views()
        End If

        ' Actualiza versión
        MiVersion = new_ver
        Datos.Sql("UPDATE VERSION SET VER = '" + new_ver + "'", "", False, True)
        Abriendo.Text = "Nueva versión " & new_ver & " actualizada"
        Application.DoEvents()

    End Sub

    ''' <summary>
    ''' Contains no schema statement; it only writes the marker, then advances MiVersion and VERSION
    ''' to the next number.
    ''' </summary>
    Sub Version_1100_1101()
        Dim new_ver As String
        Dim newv As Integer
        newv = Val(Mid(MiVersion, 3, 4)) + 1
        new_ver = Mid(MiVersion, 1, 2) + Format(newv, "0000")


        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & new_ver & " " & Datos.Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & new_ver & ". Espere..."
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
        Application.DoEvents()


        If Iniciando7 Then On Error Resume Next

        ' Actualiza versión
        MiVersion = new_ver
        Datos.Sql("UPDATE VERSION SET VER = '" + new_ver + "'", "", False, True)
        Abriendo.Text = "Nueva versión " & new_ver & " actualizada"
        Application.DoEvents()

    End Sub
    ''' <summary>
    ''' Reshapes TRAAUT as created in the previous step, replacing the nullable ART01TRAAUT column
    ''' with a required ARTTRAAUT column.
    ''' </summary>
    Sub Version_1099_1100()
        Dim new_ver As String
        Dim newv As Integer
        newv = Val(Mid(MiVersion, 3, 4)) + 1
        new_ver = Mid(MiVersion, 1, 2) + Format(newv, "0000")


        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & new_ver & " " & Datos.Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & new_ver & ". Espere..."
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
        Application.DoEvents()


        If Iniciando7 Then On Error Resume Next

        ' Rows are removed before the NOT NULL column is added, because adding a required column
        ' with no default to a table that already has rows would leave those rows without a value
        ' and the ALTER would be rejected.
        Datos.Sql("DELETE FROM TRAAUT", "", False, True)
        ' Drop then add keeps the same VARCHAR(15) width under the new column name.
        Datos.Sql("ALTER TABLE TRAAUT DROP COLUMN ART01TRAAUT", "", False, True)
        Datos.Sql("ALTER TABLE TRAAUT ADD ARTTRAAUT VARCHAR(15) NOT NULL", "", False, True)

        ' Actualiza versión
        MiVersion = new_ver
        Datos.Sql("UPDATE VERSION SET VER = '" + new_ver + "'", "", False, True)
        Abriendo.Text = "Nueva versión " & new_ver & " actualizada"
        Application.DoEvents()

    End Sub
    ''' <summary>
    ''' Creates TRAAUT with a start date and hour, an end date and hour, a warehouse integer and
    ''' optional article and lot text, keyed on CODTRAAUT.
    ''' </summary>
    Sub Version_1098_1099()
        Dim new_ver As String
        Dim newv As Integer
        Dim sql As String
        newv = Val(Mid(MiVersion, 3, 4)) + 1
        new_ver = Mid(MiVersion, 1, 2) + Format(newv, "0000")


        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & new_ver & " " & Datos.Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & new_ver & ". Espere..."
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
        Application.DoEvents()


        If Iniciando7 Then On Error Resume Next
        ' ART01TRAAUT is created nullable here and is dropped and replaced by ARTTRAAUT in the
        ' next step, so a database upgraded past that step never keeps this column.
        sql = "CREATE TABLE TRAAUT ( CODTRAAUT INTEGER NOT NULL ,  FEITRAAUT DATE NOT NULL, HOITRAAUT DECIMAL NOT NULL, FEFTRAAUT DATE NOT NULL, HOFTRAAUT DECIMAL NOT NULL, ALMTRAAUT INTEGER NOT NULL ,ART01TRAAUT VARCHAR(15) , LOTTRAAUT VARCHAR(20)  )"
        Datos.Sql(Arregla_Sql(sql), "", False, True)
        ' Same pattern as IDITRA: clustered primary key on SQL Server, unique index elsewhere,
        ' both on CODTRAAUT alone.
        If SqlServer Then
            Datos.Sql("ALTER TABLE [TRAAUT] WITH NOCHECK ADD CONSTRAINT [I_TRAAUT] PRIMARY KEY CLUSTERED ([CODTRAAUT]) ON [PRIMARY]", "", False, True)
        Else
            Datos.Sql("CREATE UNIQUE INDEX [I_TRAAUT] ON [TRAAUT]([CODTRAAUT])", "", False, True)
        End If


        ' Actualiza versión
        MiVersion = new_ver
        Datos.Sql("UPDATE VERSION SET VER = '" + new_ver + "'", "", False, True)
        Abriendo.Text = "Nueva versión " & new_ver & " actualizada"
        Application.DoEvents()

    End Sub

End Class
