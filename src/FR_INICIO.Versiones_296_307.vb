' Steps a database schema forward one version at a time. Each Version method marks the VERSION row
' with an X-prefixed copy of the current version, shows progress on Abriendo and logs through
' Depura, then runs its ALTER or CREATE statements through Datos.Sql, most of them passed through
' Arregla_Sql first. When a step finishes, it advances the shared MiVersion and writes it back.
' None of the methods compares MiVersion with the numbers in its name: each computes the next
' version from whatever MiVersion holds, so the caller must invoke them in ascending order, once
' per step.
Imports System.Data.OleDb

Partial Public Class FR_INICIO
    Inherits System.Windows.Forms.Form

#Disable Warning BC42105 ' La función no devuelve un valor en todas las vías de acceso de código
    Public Sub Version_306_307()


        Dim Nueva As String, Ver As Integer
        ' Characters 3 to 5 of MiVersion hold the numeric part; Val reads them and one is added.
        ' For example, "AB306" gives Mid "306", so Ver is 307 and Nueva is "AB307". Format pads to
        ' three digits, so "AB005" becomes "AB006". At 999 it yields "1000", and Nueva grows to
        ' six characters.
        Ver = Val(Mid(MiVersion, 3, 3)) + 1
        Nueva = Mid(MiVersion, 1, 2) + Format(Ver, "000")


        ' This is written before any schema change, so while the step runs VER holds 'X' plus the
        ' old version. An early Exit Sub below leaves it that way, with MiVersion unchanged,
        ' because only the final UPDATE replaces it.
        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)

        Depura("Actualizando versión " & MiVersion & " a " & Nueva & " " & Datos.Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Nueva & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        ' Lets the form repaint, so the label text and the wait cursor show before the statements
        ' below block the thread.
        Application.DoEvents()

        ' A runtime error skips to the next statement only when Iniciando7 is set; otherwise it
        ' propagates to the caller. Failures that Datos.Sql reports through Resul are handled
        ' separately by the checks below.
        If Iniciando7 Then On Error Resume Next
        Dim SQL As String
        Dim Resul As Boolean

        SQL = "ALTER TABLE CO1 ADD ORDCO1 INT" 'La clave del catálogo estaba en el número y mensualidad del recibo
        SQL = Arregla_Sql(SQL)
        ' Resul is read after the call as the success flag. On False the method returns before
        ' MiVersion and VER are advanced, so the second column is never attempted.
        Datos.Sql(SQL, "", Resul, True)
        If Resul = False Then Exit Sub

        SQL = "ALTER TABLE PA1 ADD ORDPA1 INT" 'La clave del Catalogo estaba en el master y en el número HOV
        SQL = Arregla_Sql(SQL)
        Datos.Sql(SQL, "", Resul, True)
        If Resul = False Then Exit Sub

        ' Reached only when every checked statement succeeded; the shared MiVersion now feeds the
        ' next step's calculation.
        MiVersion = Nueva

        ' Replaces the X-marked value with the new version, which closes the step; the outcome of
        ' this write is not checked.
        Datos.Sql("UPDATE VERSION SET VER = '" & Nueva & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & Nueva & " actualizada"
        Application.DoEvents()
    End Sub
    ''' <summary>
    ''' Adds the one-character columns VARDES and VARDF2, then the four DECIMAL columns CA1CES to
    ''' CA4CES, in that order. The first reported failure ends the step, so later columns are not
    ''' added and VER stays X-marked.
    ''' </summary>
    Public Sub Version_305_306()


        Dim Nueva As String, Ver As Integer
        Ver = Val(Mid(MiVersion, 3, 3)) + 1
        Nueva = Mid(MiVersion, 1, 2) + Format(Ver, "000")


        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)

        Depura("Actualizando versión " & MiVersion & " a " & Nueva & " " & Datos.Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Nueva & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next
        Dim SQL As String
        Dim Resul As Boolean

        SQL = "ALTER TABLE DES ADD VARDES CHAR(1)"
        SQL = Arregla_Sql(SQL)
        Datos.Sql(SQL, "", Resul, True)
        If Resul = False Then Exit Sub

        SQL = "ALTER TABLE DF2 ADD VARDF2 CHAR(1)"
        SQL = Arregla_Sql(SQL)
        Datos.Sql(SQL, "", Resul, True)
        If Resul = False Then Exit Sub

        SQL = "ALTER TABLE CES ADD CA1CES DECIMAL"
        SQL = Arregla_Sql(SQL)
        Datos.Sql(SQL, "", Resul, True)
        If Resul = False Then Exit Sub

        SQL = "ALTER TABLE CES ADD CA2CES DECIMAL"
        SQL = Arregla_Sql(SQL)
        Datos.Sql(SQL, "", Resul, True)
        If Resul = False Then Exit Sub

        SQL = "ALTER TABLE CES ADD CA3CES DECIMAL"
        SQL = Arregla_Sql(SQL)
        Datos.Sql(SQL, "", Resul, True)
        If Resul = False Then Exit Sub

        SQL = "ALTER TABLE CES ADD CA4CES DECIMAL"
        SQL = Arregla_Sql(SQL)
        Datos.Sql(SQL, "", Resul, True)
        If Resul = False Then Exit Sub

        MiVersion = Nueva

        Datos.Sql("UPDATE VERSION SET VER = '" & Nueva & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & Nueva & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Creates VCLI, keyed on CLIVCLI plus LINVCLI. The O_INF table and two CLI columns are added
    ''' only when Empresa("OFTA") returns true.
    ''' </summary>
    Public Sub Version_304_305()
        Dim Nueva As String, Ver As Integer
        Ver = Val(Mid(MiVersion, 3, 3)) + 1
        Nueva = Mid(MiVersion, 1, 2) + Format(Ver, "000")


        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)

        Depura("Actualizando versión " & MiVersion & " a " & Nueva & " " & Datos.Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Nueva & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next
        Dim SQL As String
        Dim Resul As Boolean

        SQL = "CREATE TABLE VCLI ( CLIVCLI INTEGER NOT NULL ,  LINVCLI SMALLINT NOT NULL ,  FECVCLI DATETIME NOT NULL ,  " &
                            "HORVCLI DECIMAL NOT NULL ,  OBSVCLI MEMO )  "
        SQL = Arregla_Sql(SQL)
        Datos.Sql(SQL, "", Resul, True)
        If Resul = False Then Exit Sub

        ' On SQL Server the key is a clustered primary key; on any other engine a unique index
        ' covers the same two columns. The result is ignored either way, so a failed key does not
        ' block the version bump.
        If SqlServer Then
            ' These key and index statements are sent as written, without going through
            ' Arregla_Sql.
            SQL = "ALTER TABLE [VCLI] WITH NOCHECK ADD CONSTRAINT [I_VCLI] PRIMARY KEY CLUSTERED ([CLIVCLI],[LINVCLI]) ON [PRIMARY]"
            Datos.Sql(SQL, "", False, True)
        Else
            SQL = "CREATE UNIQUE INDEX [I_VCLI] ON [VCLI]([CLIVCLI],[LINVCLI])"
            Datos.Sql(SQL, "", False, True)
        End If

        ' The O_INF statements run only when Empresa returns true for this argument; otherwise the
        ' step advances with VCLI alone. Each statement inside is checked and can end the step.
        If Empresa("OFTA") Then

            SQL = "CREATE TABLE O_INF ( CLIO_INF INTEGER NOT NULL ,  LINO_INF SMALLINT NOT NULL ,  FECO_INF DATETIME NOT NULL ,  " &
                "ANTPO_INF MEMO ,  ANTFO_INF MEMO ,  EXAO_INF MEMO ,  AGSODO_INF MEMO ,  AGSOIO_INF MEMO ,  AGCODO_INF MEMO ,  " &
                "AGCOIO_INF MEMO ,  BIOODO_INF MEMO ,  BIOOIO_INF MEMO ,  TENODO_INF MEMO ,  TENOIO_INF MEMO ,  MOTOEO_INF MEMO ,  " &
                "MOTOIO_INF MEMO ,  FONO_INF MEMO ,  DIAGO_INF MEMO ,  ACTIO_INF MEMO ,  INCIO_INF MEMO )  "
            SQL = Arregla_Sql(SQL)
            Datos.Sql(SQL, "", Resul, True)
            If Resul = False Then Exit Sub

            SQL = "ALTER TABLE [O_INF] WITH NOCHECK ADD CONSTRAINT [I_O_INF] PRIMARY KEY CLUSTERED ([CLIO_INF],[LINO_INF]) ON [PRIMARY]"
            ' Unlike the VCLI key, this constraint uses SQL Server syntax on every engine and its
            ' result is checked. If it fails, the step ends after O_INF has already been created,
            ' without adding the CLI columns.
            Datos.Sql(SQL, "", Resul, True)
            If Resul = False Then Exit Sub

            SQL = "ALTER TABLE CLI ADD O_SCLI CHAR(1)"
            SQL = Arregla_Sql(SQL)
            Datos.Sql(SQL, "", Resul, True)
            If Resul = False Then Exit Sub

            SQL = "ALTER TABLE CLI ADD O_FNCLI DATETIME"
            SQL = Arregla_Sql(SQL)
            Datos.Sql(SQL, "", Resul, True)
            If Resul = False Then Exit Sub
        End If

        MiVersion = Nueva

        Datos.Sql("UPDATE VERSION SET VER = '" & Nueva & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & Nueva & " actualizada"
        Application.DoEvents()
    End Sub


    ''' <summary>
    ''' Widens CLACAJ in CAJ to CHAR(3) and turns REECFGPRE in CFGPRE into a MEMO column. Neither
    ''' outcome is checked, so the version advances even if both statements fail.
    ''' </summary>
    Public Sub Version_303_304()
        Dim Nueva As String, Ver As Integer
        Ver = Val(Mid(MiVersion, 3, 3)) + 1
        Nueva = Mid(MiVersion, 1, 2) + Format(Ver, "000")


        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)

        Depura("Actualizando versión " & MiVersion & " a " & Nueva & " " & Datos.Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Nueva & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next
        Dim SQL As String
        Dim Resul As Boolean

        SQL = "ALTER TABLE CAJ ALTER COLUMN CLACAJ CHAR(3)"
        SQL = Arregla_Sql(SQL)
        Datos.Sql(SQL, "", False, True)

        SQL = "ALTER TABLE CFGPRE ALTER COLUMN REECFGPRE MEMO"
        SQL = Arregla_Sql(SQL)
        Datos.Sql(SQL, "", False, True)

        MiVersion = Nueva

        Datos.Sql("UPDATE VERSION SET VER = '" & Nueva & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & Nueva & " actualizada"
        Application.DoEvents()
    End Sub
    ''' <summary>
    ''' Creates M04, keyed on CLIM04, ANOM04 and ARTM04, with twelve UV and twelve IV DECIMAL
    ''' columns numbered 01 to 12. No result in this step is checked.
    ''' </summary>
    Public Sub Version_302_303()

        Dim Nueva As String, Ver As Integer
        Ver = Val(Mid(MiVersion, 3, 3)) + 1
        Nueva = Mid(MiVersion, 1, 2) + Format(Ver, "000")


        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)

        Depura("Actualizando versión " & MiVersion & " a " & Nueva & " " & Datos.Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Nueva & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next
        Dim SQL As String
        Dim Resul As Boolean


        SQL = "CREATE TABLE M04 ( CLIM04 INTEGER NOT NULL ,  ANOM04 INTEGER NOT NULL ,  ARTM04 CHAR(15) NOT NULL ,  UV01M04 DECIMAL,  UV02M04 DECIMAL,  " &
            "UV03M04 DECIMAL,  UV04M04 DECIMAL,  UV05M04 DECIMAL,  UV06M04 DECIMAL,  UV07M04 DECIMAL,  UV08M04 DECIMAL,  " &
            "UV09M04 DECIMAL,  UV10M04 DECIMAL,  UV11M04 DECIMAL,  UV12M04 DECIMAL,  IV01M04 DECIMAL,  IV02M04 DECIMAL,  " &
            "IV03M04 DECIMAL,  IV04M04 DECIMAL,  IV05M04 DECIMAL,  IV06M04 DECIMAL,  IV07M04 DECIMAL,  IV08M04 DECIMAL,  " &
            "IV09M04 DECIMAL,  IV10M04 DECIMAL,  IV11M04 DECIMAL,  IV12M04 DECIMAL )  "
        SQL = Arregla_Sql(SQL)
        Datos.Sql(SQL, "", False, True)
        ' The engine split matches the VCLI key in Version_304_305: a clustered primary key on SQL
        ' Server, a unique index elsewhere.
        If SqlServer Then
            SQL = "ALTER TABLE [M04] WITH NOCHECK ADD CONSTRAINT [I_M04] PRIMARY KEY CLUSTERED ([CLIM04],[ANOM04],[ARTM04]) ON [PRIMARY]"
            Datos.Sql(SQL, "", False, True)
        Else
            SQL = "CREATE UNIQUE INDEX [I_M04] ON [M04]([CLIM04],[ANOM04],[ARTM04])"
            Datos.Sql(SQL, "", False, True)
        End If

        MiVersion = Nueva

        Datos.Sql("UPDATE VERSION SET VER = '" & Nueva & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & Nueva & " actualizada"
        Application.DoEvents()
    End Sub
    ''' <summary>
    ''' Adds REECFGPRE as VARCHAR(200). Version_303_304 later converts this same column to MEMO, so
    ''' the two steps must run in that order.
    ''' </summary>
    Public Sub Version_301_302()


        Dim Nueva As String, Ver As Integer
        Ver = Val(Mid(MiVersion, 3, 3)) + 1
        Nueva = Mid(MiVersion, 1, 2) + Format(Ver, "000")


        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)

        Depura("Actualizando versión " & MiVersion & " a " & Nueva & " " & Datos.Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Nueva & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next
        Dim SQL As String
        Dim Resul As Boolean

        'Añadimos el campo que indica si se pueden hacer reemplazos de artículos en la doctrina

        SQL = Arregla_Sql("ALTER TABLE CFGPRE ADD REECFGPRE VARCHAR(200)")
        Datos.Sql(SQL, "", False, True)


        MiVersion = Nueva

        Datos.Sql("UPDATE VERSION SET VER = '" & Nueva & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & Nueva & " actualizada"
        Application.DoEvents()
    End Sub


    ''' <summary>
    ''' Makes no schema change: it only marks VER, logs, updates the label and advances the version
    ''' by one.
    ''' </summary>
    Public Sub Version_300_301()

        Dim Nueva As String, Ver As Integer
        Ver = Val(Mid(MiVersion, 3, 3)) + 1
        Nueva = Mid(MiVersion, 1, 2) + Format(Ver, "000")


        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)

        Depura("Actualizando versión " & MiVersion & " a " & Nueva & " " & Datos.Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Nueva & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next
        Dim SQL As String
        Dim Resul As Boolean

        MiVersion = Nueva

        Datos.Sql("UPDATE VERSION SET VER = '" & Nueva & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & Nueva & " actualizada"
        Application.DoEvents()
    End Sub
    ''' <summary>
    ''' Like Version_300_301, this step changes only the recorded version and the progress display.
    ''' </summary>
    Public Sub Version_299_300()

        Dim Nueva As String, Ver As Integer
        Ver = Val(Mid(MiVersion, 3, 3)) + 1
        Nueva = Mid(MiVersion, 1, 2) + Format(Ver, "000")


        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)

        Depura("Actualizando versión " & MiVersion & " a " & Nueva & " " & Datos.Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Nueva & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next
        Dim SQL As String
        Dim Resul As Boolean

        MiVersion = Nueva

        Datos.Sql("UPDATE VERSION SET VER = '" & Nueva & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & Nueva & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Adds SU1BCO to BCO and fills it from SUFBCO for every row.
    ''' </summary>
    Public Sub Version_298_299()
        Dim Nueva As String, Ver As Integer
        Ver = Val(Mid(MiVersion, 3, 3)) + 1
        Nueva = Mid(MiVersion, 1, 2) + Format(Ver, "000")


        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)

        Depura("Actualizando versión " & MiVersion & " a " & Nueva & " " & Datos.Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Nueva & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next
        Dim SQL As String
        Dim Resul As Boolean

        SQL = "ALTER TABLE BCO ADD SU1BCO CHAR(3)"
        SQL = Arregla_Sql(SQL)
        ' The ALTER result is ignored, so the copy below runs either way, and the UPDATE's outcome
        ' is ignored too; the version advances in every case.
        Datos.Sql(SQL, "", False, True)

        'y volcamos los datos
        Datos.Sql("UPDATE BCO SET SU1BCO = SUFBCO", "", False, True)

        MiVersion = Nueva

        Datos.Sql("UPDATE VERSION SET VER = '" & Nueva & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & Nueva & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Creates BLQ with seven columns and no key or index; the result is not checked.
    ''' </summary>
    Public Sub Version_297_298()
        Dim Nueva As String, Ver As Integer
        Ver = Val(Mid(MiVersion, 3, 3)) + 1
        Nueva = Mid(MiVersion, 1, 2) + Format(Ver, "000")


        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)

        Depura("Actualizando versión " & MiVersion & " a " & Nueva & " " & Datos.Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Nueva & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next
        Dim SQL As String
        Dim Resul As Boolean


        ' MsgBox is modal, so the step waits here until the user dismisses the warning before any
        ' statement runs.
        MsgBox("*** AVISO *** Esta actualización conlleva la ampliación de muchos campos de la base de datos" & Chr(13) &
               "Espere a que termine y no la interrumpa en ningún caso. Puede tardar bastante tiempo")

        SQL = "CREATE TABLE BLQ (" &
                            "FICBLQ CHAR(5) ," &
                            "DOCBLQ CHAR(3) ," &
                            "TIPBLQ CHAR(1) ," &
                            "NUMBLQ INT ," &
                            "USUBLQ CHAR (10), " &
                            "EMPBLQ CHAR (10), " &
                            "CAJBLQ TINYINT) "
        SQL = Arregla_Sql(SQL)
        Datos.Sql(SQL, "", False, True)

        MiVersion = Nueva

        Datos.Sql("UPDATE VERSION SET VER = '" & Nueva & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & Nueva & " actualizada"
        Application.DoEvents()
    End Sub


    ''' <summary>
    ''' Converts PrpPre_01 through PrpPre_14 in PRE to DECIMAL, one statement per column. Every
    ''' result is ignored, so a failing column stops neither the rest nor the version bump.
    ''' </summary>
    Public Sub Version_296_297()
        Dim Nueva As String, Ver As Integer
        Ver = Val(Mid(MiVersion, 3, 3)) + 1
        Nueva = Mid(MiVersion, 1, 2) + Format(Ver, "000")


        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)

        Depura("Actualizando versión " & MiVersion & " a " & Nueva & " " & Datos.Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Nueva & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next
        Dim SQL As String
        Dim Resul As Boolean


        SQL = Arregla_Sql("ALTER TABLE PRE ALTER COLUMN PrpPre_01 DECIMAL")
        Datos.Sql(SQL, "", False, True)

        SQL = Arregla_Sql("ALTER TABLE PRE ALTER COLUMN PrpPre_02 DECIMAL")
        Datos.Sql(SQL, "", False, True)

        SQL = Arregla_Sql("ALTER TABLE PRE ALTER COLUMN PrpPre_03 DECIMAL")
        Datos.Sql(SQL, "", False, True)

        SQL = Arregla_Sql("ALTER TABLE PRE ALTER COLUMN PrpPre_04 DECIMAL")
        Datos.Sql(SQL, "", False, True)


        SQL = Arregla_Sql("ALTER TABLE PRE ALTER COLUMN PrpPre_05 DECIMAL")
        Datos.Sql(SQL, "", False, True)

        SQL = Arregla_Sql("ALTER TABLE PRE ALTER COLUMN PrpPre_06 DECIMAL")
        Datos.Sql(SQL, "", False, True)

        SQL = Arregla_Sql("ALTER TABLE PRE ALTER COLUMN PrpPre_07 DECIMAL")
        Datos.Sql(SQL, "", False, True)

        SQL = Arregla_Sql("ALTER TABLE PRE ALTER COLUMN PrpPre_08 DECIMAL")
        Datos.Sql(SQL, "", False, True)

        SQL = Arregla_Sql("ALTER TABLE PRE ALTER COLUMN PrpPre_09 DECIMAL")
        Datos.Sql(SQL, "", False, True)

        SQL = Arregla_Sql("ALTER TABLE PRE ALTER COLUMN PrpPre_10 DECIMAL")
        Datos.Sql(SQL, "", False, True)

        SQL = Arregla_Sql("ALTER TABLE PRE ALTER COLUMN PrpPre_11 DECIMAL")
        Datos.Sql(SQL, "", False, True)

        SQL = Arregla_Sql("ALTER TABLE PRE ALTER COLUMN PrpPre_12 DECIMAL")
        Datos.Sql(SQL, "", False, True)

        SQL = Arregla_Sql("ALTER TABLE PRE ALTER COLUMN PrpPre_13 DECIMAL")
        Datos.Sql(SQL, "", False, True)

        SQL = Arregla_Sql("ALTER TABLE PRE ALTER COLUMN PrpPre_14 DECIMAL")
        Datos.Sql(SQL, "", False, True)

        MiVersion = Nueva

        Datos.Sql("UPDATE VERSION SET VER = '" & Nueva & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & Nueva & " actualizada"
        Application.DoEvents()
    End Sub

End Class
