' Five schema-upgrade steps, each advancing the database's stored version by exactly one. Every
' step runs the same sequence: it derives the next version from MiVersion and marks the VERSION
' row with an 'X' prefix. It then logs through Depura, shows progress on Abriendo, and runs its
' ALTER or INSERT statements through Sql. Finally it writes the new version to MiVersion and to
' VERSION. Because each step reads MiVersion and leaves it one higher, calling the steps back to
' back in ascending order chains them; none of them checks that MiVersion actually matches the
' step it belongs to.
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports System.Management
Imports System.ServiceProcess
Imports Newtonsoft.Json
Imports System
Imports System.Net.Mail


Partial Public Class FR_INICIO
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Seeds three PAR parameters and adds twenty decimal columns, PVT01MODE through PVT20MODE, to
    ''' MODE.
    ''' </summary>
    Public Sub Version_407_408()
        Dim Nueva As String
        Dim N As Integer

        ' Characters 3 to 5 of MiVersion are the step number. For example "AB407" gives Val("407")
        ' = 407, N = 408 and Nueva = "AB408". If those characters are not numeric, Val yields 0
        ' and Nueva ends in "001". If they are "999", N = 1000 formats to four digits and Nueva
        ' grows by one character.
        N = Val(Mid(MiVersion, 3, 3)) + 1
        Nueva = Mid(MiVersion, 1, 2) & Format(N, "000")
        ' The old version is stored with an 'X' prefix before any schema change, so the row shows
        ' an unfinished upgrade until the final UPDATE overwrites it.
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & Nueva & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Nueva & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        ' Lets the form repaint the label and cursor before the long run of synchronous statements
        ' blocks the message loop.
        Application.DoEvents()

        ' The error handler is set only while Iniciando7 is true; then a failing statement, such
        ' as a column that already exists, is skipped and the rest still run. Otherwise any error
        ' raised below leaves the method before MiVersion and VERSION are updated, so the 'X'
        ' marker remains.
        If Iniciando7 Then On Error Resume Next


        ' Values are inserted as text under user 'XTODOS'; unlike the ALTER statements, these
        ' inserts and the VERSION updates are not passed through Arregla_Sql.
        Sql("INSERT INTO PAR (CODPAR,USUPAR,VALPAR,NOMPAR) VALUES ('TYCMAXMOD','XTODOS','5','Dígitos para el Modelo')", "", False, True)
        Sql("INSERT INTO PAR (CODPAR,USUPAR,VALPAR,NOMPAR) VALUES ('TYCMAXCOL','XTODOS','3','Dígitos para el Color')", "", False, True)
        Sql("INSERT INTO PAR (CODPAR,USUPAR,VALPAR,NOMPAR) VALUES ('TYCMAXTAL','XTODOS','2','Dígitos para la Talla')", "", False, True)

        Dim tCadena As String

        ' The SQL Server branch declares the columns NOT NULL DEFAULT 0, so existing MODE rows
        ' read 0. The other branch adds plain nullable DECIMAL columns with no default, so
        ' existing rows hold NULL there.
        If SqlServer Then
            tCadena = "ALTER TABLE MODE ADD PVT01MODE DECIMAL NOT NULL DEFAULT 0"
            ' Each column is added by its own statement, so under the resume-next handler one
            ' failure does not keep the remaining columns from being added.
            Sql(Arregla_Sql(tCadena), "", False, True)
            tCadena = "ALTER TABLE MODE ADD PVT02MODE DECIMAL NOT NULL DEFAULT 0"
            Sql(Arregla_Sql(tCadena), "", False, True)
            tCadena = "ALTER TABLE MODE ADD PVT03MODE DECIMAL NOT NULL DEFAULT 0"
            Sql(Arregla_Sql(tCadena), "", False, True)
            tCadena = "ALTER TABLE MODE ADD PVT04MODE DECIMAL NOT NULL DEFAULT 0"
            Sql(Arregla_Sql(tCadena), "", False, True)
            tCadena = "ALTER TABLE MODE ADD PVT05MODE DECIMAL NOT NULL DEFAULT 0"
            Sql(Arregla_Sql(tCadena), "", False, True)
            tCadena = "ALTER TABLE MODE ADD PVT06MODE DECIMAL NOT NULL DEFAULT 0"
            Sql(Arregla_Sql(tCadena), "", False, True)
            tCadena = "ALTER TABLE MODE ADD PVT07MODE DECIMAL NOT NULL DEFAULT 0"
            Sql(Arregla_Sql(tCadena), "", False, True)
            tCadena = "ALTER TABLE MODE ADD PVT08MODE DECIMAL NOT NULL DEFAULT 0"
            Sql(Arregla_Sql(tCadena), "", False, True)
            tCadena = "ALTER TABLE MODE ADD PVT09MODE DECIMAL NOT NULL DEFAULT 0"
            Sql(Arregla_Sql(tCadena), "", False, True)
            tCadena = "ALTER TABLE MODE ADD PVT10MODE DECIMAL NOT NULL DEFAULT 0"
            Sql(Arregla_Sql(tCadena), "", False, True)
            tCadena = "ALTER TABLE MODE ADD PVT11MODE DECIMAL NOT NULL DEFAULT 0"
            Sql(Arregla_Sql(tCadena), "", False, True)
            tCadena = "ALTER TABLE MODE ADD PVT12MODE DECIMAL NOT NULL DEFAULT 0"
            Sql(Arregla_Sql(tCadena), "", False, True)
            tCadena = "ALTER TABLE MODE ADD PVT13MODE DECIMAL NOT NULL DEFAULT 0"
            Sql(Arregla_Sql(tCadena), "", False, True)
            tCadena = "ALTER TABLE MODE ADD PVT14MODE DECIMAL NOT NULL DEFAULT 0"
            Sql(Arregla_Sql(tCadena), "", False, True)
            tCadena = "ALTER TABLE MODE ADD PVT15MODE DECIMAL NOT NULL DEFAULT 0"
            Sql(Arregla_Sql(tCadena), "", False, True)
            tCadena = "ALTER TABLE MODE ADD PVT16MODE DECIMAL NOT NULL DEFAULT 0"
            Sql(Arregla_Sql(tCadena), "", False, True)
            tCadena = "ALTER TABLE MODE ADD PVT17MODE DECIMAL NOT NULL DEFAULT 0"
            Sql(Arregla_Sql(tCadena), "", False, True)
            tCadena = "ALTER TABLE MODE ADD PVT18MODE DECIMAL NOT NULL DEFAULT 0"
            Sql(Arregla_Sql(tCadena), "", False, True)
            tCadena = "ALTER TABLE MODE ADD PVT19MODE DECIMAL NOT NULL DEFAULT 0"
            Sql(Arregla_Sql(tCadena), "", False, True)
            tCadena = "ALTER TABLE MODE ADD PVT20MODE DECIMAL NOT NULL DEFAULT 0"
            Sql(Arregla_Sql(tCadena), "", False, True)
        Else
            tCadena = "ALTER TABLE MODE ADD PVT01MODE DECIMAL"
            Sql(Arregla_Sql(tCadena), "", False, True)
            tCadena = "ALTER TABLE MODE ADD PVT02MODE DECIMAL"
            Sql(Arregla_Sql(tCadena), "", False, True)
            tCadena = "ALTER TABLE MODE ADD PVT03MODE DECIMAL"
            Sql(Arregla_Sql(tCadena), "", False, True)
            tCadena = "ALTER TABLE MODE ADD PVT04MODE DECIMAL"
            Sql(Arregla_Sql(tCadena), "", False, True)
            tCadena = "ALTER TABLE MODE ADD PVT05MODE DECIMAL"
            Sql(Arregla_Sql(tCadena), "", False, True)
            tCadena = "ALTER TABLE MODE ADD PVT06MODE DECIMAL"
            Sql(Arregla_Sql(tCadena), "", False, True)
            tCadena = "ALTER TABLE MODE ADD PVT07MODE DECIMAL"
            Sql(Arregla_Sql(tCadena), "", False, True)
            tCadena = "ALTER TABLE MODE ADD PVT08MODE DECIMAL"
            Sql(Arregla_Sql(tCadena), "", False, True)
            tCadena = "ALTER TABLE MODE ADD PVT09MODE DECIMAL"
            Sql(Arregla_Sql(tCadena), "", False, True)
            tCadena = "ALTER TABLE MODE ADD PVT10MODE DECIMAL"
            Sql(Arregla_Sql(tCadena), "", False, True)
            tCadena = "ALTER TABLE MODE ADD PVT11MODE DECIMAL"
            Sql(Arregla_Sql(tCadena), "", False, True)
            tCadena = "ALTER TABLE MODE ADD PVT12MODE DECIMAL"
            Sql(Arregla_Sql(tCadena), "", False, True)
            tCadena = "ALTER TABLE MODE ADD PVT13MODE DECIMAL"
            Sql(Arregla_Sql(tCadena), "", False, True)
            tCadena = "ALTER TABLE MODE ADD PVT14MODE DECIMAL"
            Sql(Arregla_Sql(tCadena), "", False, True)
            tCadena = "ALTER TABLE MODE ADD PVT15MODE DECIMAL"
            Sql(Arregla_Sql(tCadena), "", False, True)
            tCadena = "ALTER TABLE MODE ADD PVT16MODE DECIMAL"
            Sql(Arregla_Sql(tCadena), "", False, True)
            tCadena = "ALTER TABLE MODE ADD PVT17MODE DECIMAL"
            Sql(Arregla_Sql(tCadena), "", False, True)
            tCadena = "ALTER TABLE MODE ADD PVT18MODE DECIMAL"
            Sql(Arregla_Sql(tCadena), "", False, True)
            tCadena = "ALTER TABLE MODE ADD PVT19MODE DECIMAL"
            Sql(Arregla_Sql(tCadena), "", False, True)
            tCadena = "ALTER TABLE MODE ADD PVT20MODE DECIMAL"
            Sql(Arregla_Sql(tCadena), "", False, True)
        End If

        ' MiVersion is advanced in memory before the database write, so a following step in the
        ' same run computes from the new value.
        MiVersion = Nueva
        ' Replaces the 'X' marker with the new version, closing the upgrade started at the top of
        ' the method.
        Sql("UPDATE VERSION SET VER = '" & Nueva & "'", "", False, True) : Abriendo.Text = "Nueva versión " & Nueva & " actualizada"
        Application.DoEvents()

    End Sub
    ''' <summary>
    ''' Adds the X, Y and Z decimal columns to DF1, but only when table substitution is on and ARA
    ''' is one of the substituted tables.
    ''' </summary>
    Public Sub Version_406_407()
        Dim Nueva As String
        Dim N As Integer

        N = Val(Mid(MiVersion, 3, 3)) + 1
        Nueva = Mid(MiVersion, 1, 2) & Format(N, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & Nueva & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Nueva & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next


        Dim tCadena As String

        ' This is the opposite condition to the one used by Version_403_404, which adds the same
        ' DF1 columns only when ARA is not substituted. Across the two steps, DF1 therefore
        ' receives these columns in either case.
        If Haz_Susti_Tablas Then
            If Se_Sustituye_Tabla("ARA") Then
                ' On SQL Server the columns get DEFAULT 0 but, unlike those in Version_407_408,
                ' are not declared NOT NULL. Elsewhere they are added with no default.
                If SqlServer Then
                    tCadena = "ALTER TABLE DF1 ADD DIXDF1 DECIMAL DEFAULT 0"
                    Sql(Arregla_Sql(tCadena), "", False, True)
                    tCadena = "ALTER TABLE DF1 ADD DIYDF1 DECIMAL DEFAULT 0"
                    Sql(Arregla_Sql(tCadena), "", False, True)
                    tCadena = "ALTER TABLE DF1 ADD DIZDF1 DECIMAL DEFAULT 0"
                    Sql(Arregla_Sql(tCadena), "", False, True)
                Else
                    tCadena = "ALTER TABLE DF1 ADD DIXDF1 DECIMAL"
                    Sql(Arregla_Sql(tCadena), "", False, True)
                    tCadena = "ALTER TABLE DF1 ADD DIYDF1 DECIMAL"
                    Sql(Arregla_Sql(tCadena), "", False, True)
                    tCadena = "ALTER TABLE DF1 ADD DIZDF1 DECIMAL"
                    Sql(Arregla_Sql(tCadena), "", False, True)
                End If
            End If
        End If

        MiVersion = Nueva
        Sql("UPDATE VERSION SET VER = '" & Nueva & "'", "", False, True) : Abriendo.Text = "Nueva versión " & Nueva & " actualizada"
        Application.DoEvents()


    End Sub
    ''' <summary>
    ''' Adds a single 25-character text column, PROCCO, to CCO.
    ''' </summary>
    Public Sub Version_405_406()
        Dim Nueva As String
        Dim N As Integer

        N = Val(Mid(MiVersion, 3, 3)) + 1
        Nueva = Mid(MiVersion, 1, 2) & Format(N, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & Nueva & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Nueva & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next

        ' CCO
        Dim tCadena As String

        ' One statement serves both database engines, so there is no SqlServer branch in this
        ' step.
        tCadena = "ALTER TABLE CCO ADD PROCCO VARCHAR(25)"
        Sql(Arregla_Sql(tCadena), "", False, True)

        MiVersion = Nueva
        Sql("UPDATE VERSION SET VER = '" & Nueva & "'", "", False, True) : Abriendo.Text = "Nueva versión " & Nueva & " actualizada"
        Application.DoEvents()


    End Sub
    ''' <summary>
    ''' Adds six text columns to CCO for address, town, postal code and three phone-style fields.
    ''' </summary>
    Public Sub Version_404_405()
        Dim Nueva As String
        Dim N As Integer

        N = Val(Mid(MiVersion, 3, 3)) + 1
        Nueva = Mid(MiVersion, 1, 2) & Format(N, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & Nueva & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Nueva & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next

        ' CCO
        Dim tCadena As String

        ' The columns are added one statement at a time and in the same way for every engine. With
        ' the resume-next handler active, a column that already exists does not stop the others
        ' from being added.
        tCadena = "ALTER TABLE CCO ADD DIRCCO VARCHAR(50)"
        Sql(Arregla_Sql(tCadena), "", False, True)

        tCadena = "ALTER TABLE CCO ADD POBCCO VARCHAR(35)"
        Sql(Arregla_Sql(tCadena), "", False, True)

        tCadena = "ALTER TABLE CCO ADD CPOCCO CHAR(8)"
        Sql(Arregla_Sql(tCadena), "", False, True)

        tCadena = "ALTER TABLE CCO ADD TELCCO VARCHAR(15)"
        Sql(Arregla_Sql(tCadena), "", False, True)

        tCadena = "ALTER TABLE CCO ADD TE1CCO VARCHAR(15)"
        Sql(Arregla_Sql(tCadena), "", False, True)

        tCadena = "ALTER TABLE CCO ADD TEXCCO VARCHAR(15)"
        Sql(Arregla_Sql(tCadena), "", False, True)


        MiVersion = Nueva
        Sql("UPDATE VERSION SET VER = '" & Nueva & "'", "", False, True) : Abriendo.Text = "Nueva versión " & Nueva & " actualizada"
        Application.DoEvents()


    End Sub
    ''' <summary>
    ''' Adds the X, Y and Z decimal columns to both ARA and DF1 unless ARA is flagged for table
    ''' substitution.
    ''' </summary>
    Public Sub Version_403_404()
        Dim Nueva As String
        Dim N As Integer

        N = Val(Mid(MiVersion, 3, 3)) + 1
        Nueva = Mid(MiVersion, 1, 2) & Format(N, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & Nueva & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Nueva & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next

        ' ARA
        Dim tCadena As String

        Dim Se_sustituyen As Boolean


        ' Starts true, so the columns are added by default; it turns false only when
        ' Haz_Susti_Tablas is on and Se_Sustituye_Tabla reports ARA. For example, with
        ' substitution off, Se_Sustituye_Tabla is never called and all six columns are added.
        Se_sustituyen = True                                            ' Comparar
        If Haz_Susti_Tablas Then
            If Se_Sustituye_Tabla("ARA") Then
                Se_sustituyen = False                                   ' Comparar
            End If
        End If

        If Se_sustituyen Then
            ' As in the other steps, SQL Server gets DEFAULT 0, while the other engine gets bare
            ' DECIMAL columns with no default.
            If SqlServer Then
                tCadena = "ALTER TABLE ARA ADD DIXARA DECIMAL DEFAULT 0"
                Sql(Arregla_Sql(tCadena), "", False, True)
                tCadena = "ALTER TABLE ARA ADD DIYARA DECIMAL DEFAULT 0"
                Sql(Arregla_Sql(tCadena), "", False, True)
                tCadena = "ALTER TABLE ARA ADD DIZARA DECIMAL DEFAULT 0"
                Sql(Arregla_Sql(tCadena), "", False, True)
                ' DF1 gets its columns under the same ARA-based condition as ARA itself;
                ' Version_406_407 covers the case where ARA is substituted.
                tCadena = "ALTER TABLE DF1 ADD DIXDF1 DECIMAL DEFAULT 0"
                Sql(Arregla_Sql(tCadena), "", False, True)
                tCadena = "ALTER TABLE DF1 ADD DIYDF1 DECIMAL DEFAULT 0"
                Sql(Arregla_Sql(tCadena), "", False, True)
                tCadena = "ALTER TABLE DF1 ADD DIZDF1 DECIMAL DEFAULT 0"
                Sql(Arregla_Sql(tCadena), "", False, True)
            Else
                tCadena = "ALTER TABLE ARA ADD DIXARA DECIMAL"
                Sql(Arregla_Sql(tCadena), "", False, True)
                tCadena = "ALTER TABLE ARA ADD DIYARA DECIMAL"
                Sql(Arregla_Sql(tCadena), "", False, True)
                tCadena = "ALTER TABLE ARA ADD DIZARA DECIMAL"
                Sql(Arregla_Sql(tCadena), "", False, True)
                tCadena = "ALTER TABLE DF1 ADD DIXDF1 DECIMAL"
                Sql(Arregla_Sql(tCadena), "", False, True)
                tCadena = "ALTER TABLE DF1 ADD DIYDF1 DECIMAL"
                Sql(Arregla_Sql(tCadena), "", False, True)
                tCadena = "ALTER TABLE DF1 ADD DIZDF1 DECIMAL"
                Sql(Arregla_Sql(tCadena), "", False, True)
            End If
        End If

        ' Same closing sequence as every step: MiVersion first, then the VERSION row, so the 'X'
        ' marker written at the start is cleared only after all statements have run.
        MiVersion = Nueva
        Sql("UPDATE VERSION SET VER = '" & Nueva & "'", "", False, True) : Abriendo.Text = "Nueva versión " & Nueva & " actualizada"
        Application.DoEvents()


    End Sub


End Class
