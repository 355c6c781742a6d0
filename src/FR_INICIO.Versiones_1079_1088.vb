' Schema upgrade steps for the application's database, with one method per step, each raising the
' stored version counter by exactly one. Every method follows the same path. It derives the next
' version string from MiVersion and writes an X-prefixed copy of the current version to the
' VERSION table. It then shows progress on the Abriendo label and runs its ALTER TABLE statements,
' some of them only on SQL Server or after further checks. Finally it stores the new version in
' both MiVersion and the VERSION table. The shared MiVersion field links consecutive calls, so the
' steps must run one after another from oldest to newest, and each only when the stored version
' matches its starting number.
Partial Public Class FR_INICIO
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Step 1087 to 1088 adds three columns to CFP. Nothing checks that MiVersion ends in 1087. The
    ''' target number is derived from MiVersion alone, so calling this at any other version would
    ''' still bump the counter by one while making this step's changes.
    ''' </summary>
    Public Sub Version_1087_1088()
        Dim Numerico As Integer
        Dim Nueva_Version As String
        Dim Qué As String
        Dim Donde As String
        ' Characters 3 to 6 of MiVersion hold the four-digit counter. For example, MiVersion
        ' "XY1087" gives Mid = "1087", Val = 1087 and Numerico = 1088. Val returns 0 for a
        ' non-numeric slice, which would make Numerico 1.
        Numerico = (Val(Mid(MiVersion, 3, 4))) + 1
        ' Keeps the first two characters and pads the counter back to four digits, so "XY1087"
        ' becomes "XY1088". A counter of 9999 would format as "10000", making the string one
        ' character longer and shifting the slice that the next call reads.
        Nueva_Version = Mid(MiVersion, 1, 2) & Format(Numerico, "0000")
        ' Marks the stored version with a leading X before any schema change runs. The plain value
        ' is written back only at the end, so a run that stops part way leaves the X-marked value
        ' in VERSION.
        Qué = "UPDATE VERSION SET VER = 'X" & MiVersion & "'"
        Sql(Qué, "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & Nueva_Version & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Nueva_Version & ". Espere..."
        ' The wait cursor and DoEvents let the label text repaint before the statements below
        ' start running on this thread.
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        ' Errors are skipped only when Iniciando7 is True. In that case each failing statement is
        ' passed over and the next one runs, and this stays in effect until End Sub, so the final
        ' version update also runs. When Iniciando7 is False, an error raised by a later statement
        ' leaves the method before MiVersion or VERSION is advanced.
        If Iniciando7 Then On Error Resume Next

        'INICIO VERSIÓN 1087-1088
        Qué = "ALTER TABLE CFP ADD CIFSIICFP VARCHAR(20)"
        ' Each statement goes through Arregla_Sql first, and the returned text in Donde, not Qué,
        ' is what Sql executes.
        Donde = Arregla_Sql(Qué)
        Sql(Donde, "", False, True)
        Qué = "ALTER TABLE CFP ADD NOMSIICFP VARCHAR(50)"
        Donde = Arregla_Sql(Qué)
        Sql(Donde, "", False, True)
        Qué = "ALTER TABLE CFP ADD CPAISIICFP CHAR(2)"
        Donde = Arregla_Sql(Qué)
        Sql(Donde, "", False, True)
        'FIN VERSION 1087-1088

        MiVersion = Nueva_Version
        ' Runs after MiVersion is set, so the X marker disappears from VERSION only once control
        ' reaches this point.
        Qué = "UPDATE VERSION SET VER = '" & Nueva_Version & "'"
        Sql(Qué, "", False, True)
        ' Replaces the waiting message when the step finishes, and DoEvents lets the label show it
        ' at once.
        Abriendo.Text = "Nueva versión " & Nueva_Version & " actualizada"
        Application.DoEvents()
    End Sub
    ''' <summary>
    ''' Step 1086 to 1087 adds a one-character column and an image column to both CPP and CRP.
    ''' </summary>
    Public Sub Version_1086_1087()
        Dim Numerico As Integer
        Dim Nueva_Version As String
        Dim Qué As String
        Dim Donde As String
        Numerico = (Val(Mid(MiVersion, 3, 4))) + 1
        Nueva_Version = Mid(MiVersion, 1, 2) & Format(Numerico, "0000")
        Qué = "UPDATE VERSION SET VER = 'X" & MiVersion & "'"
        Sql(Qué, "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & Nueva_Version & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Nueva_Version & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next
        'INICIO VERSIÓN 1086-1087
        Qué = "ALTER TABLE CPP ADD ISNCPP CHAR(1)"
        Donde = Arregla_Sql(Qué)
        Sql(Donde, "", False, True)
        ' The image column's type depends on the engine: IMAGE when SqlServer is True, OLEOBJECT
        ' otherwise. The other statements in this step run unchanged on both engines.
        If SqlServer Then
            Qué = "ALTER TABLE CPP ADD IMACPP IMAGE"
            Donde = Arregla_Sql(Qué)
            Sql(Donde, "", False, True)
        Else
            Qué = "ALTER TABLE CPP ADD IMACPP OLEOBJECT"
            Donde = Arregla_Sql(Qué)
            Sql(Donde, "", False, True)
        End If

        ' The same pair of columns as for CPP, repeated for CRP with the same engine switch.
        Qué = "ALTER TABLE CRP ADD ISNCRP CHAR(1)"
        Donde = Arregla_Sql(Qué)
        Sql(Donde, "", False, True)
        If SqlServer Then
            Qué = "ALTER TABLE CRP ADD IMACRP IMAGE"
            Donde = Arregla_Sql(Qué)
            Sql(Donde, "", False, True)
        Else
            Qué = "ALTER TABLE CRP ADD IMACRP OLEOBJECT"
            Donde = Arregla_Sql(Qué)
            Sql(Donde, "", False, True)
        End If

        'FIN VERSIÓN 1086-1087

        MiVersion = Nueva_Version
        Qué = "UPDATE VERSION SET VER = '" & Nueva_Version & "'"
        Sql(Qué, "", False, True)
        Abriendo.Text = "Nueva versión " & Nueva_Version & " actualizada"
        Application.DoEvents()
    End Sub
    ''' <summary>
    ''' Step 1085 to 1086 adds a date column and three text columns to CAS, all passed through
    ''' Arregla_Sql.
    ''' </summary>
    Public Sub Version_1085_1086()
        Dim Numerico As Integer
        Dim Nueva_Version As String
        Dim Qué As String
        Dim Donde As String
        Numerico = (Val(Mid(MiVersion, 3, 4))) + 1
        Nueva_Version = Mid(MiVersion, 1, 2) & Format(Numerico, "0000")
        Qué = "UPDATE VERSION SET VER = 'X" & MiVersion & "'"
        Sql(Qué, "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & Nueva_Version & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Nueva_Version & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next

        'INICIO VERSIÓN 1085-1086
        Qué = "ALTER TABLE CAS ADD FECLIQCAS SMALLDATETIME"
        Donde = Arregla_Sql(Qué)
        Sql(Donde, "", False, True)
        Qué = "ALTER TABLE CAS ADD CIFSIICAS VARCHAR(20)"
        Donde = Arregla_Sql(Qué)
        Sql(Donde, "", False, True)
        Qué = "ALTER TABLE CAS ADD NOMSIICAS VARCHAR(50)"
        Donde = Arregla_Sql(Qué)
        Sql(Donde, "", False, True)
        Qué = "ALTER TABLE CAS ADD CPAISIICAS CHAR(2)"
        Donde = Arregla_Sql(Qué)
        Sql(Donde, "", False, True)
        'FIN VERSIÓN 1085-1086

        MiVersion = Nueva_Version
        Qué = "UPDATE VERSION SET VER = '" & Nueva_Version & "'"
        Sql(Qué, "", False, True)
        Abriendo.Text = "Nueva versión " & Nueva_Version & " actualizada"
        Application.DoEvents()
    End Sub
    ''' <summary>
    ''' Step 1084 to 1085 adds two one-character columns to CFA. These statements run exactly as
    ''' written, without passing through Arregla_Sql, so this method declares no Donde.
    ''' </summary>
    Public Sub Version_1084_1085()
        Dim Numerico As Integer
        Dim Nueva_Version As String
        Dim Qué As String
        Numerico = (Val(Mid(MiVersion, 3, 4))) + 1
        Nueva_Version = Mid(MiVersion, 1, 2) & Format(Numerico, "0000")
        Qué = "UPDATE VERSION SET VER = 'X" & MiVersion & "'"
        Sql(Qué, "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & Nueva_Version & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Nueva_Version & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next

        'INICIO VERSIÓN 1084-1085
        Qué = "ALTER TABLE CFA ADD DF3MODCFA CHAR(1)"
        Sql(Qué, "", False, True)
        Qué = "ALTER TABLE CFA ADD DF5MODCFA CHAR(1)"
        Sql(Qué, "", False, True)
        'FIN VERSIÓN 1084-1085

        MiVersion = Nueva_Version
        Qué = "UPDATE VERSION SET VER = '" & Nueva_Version & "'"
        Sql(Qué, "", False, True)
        Abriendo.Text = "Nueva versión " & Nueva_Version & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Step 1083 to 1084 adds seven VARCHAR(50) columns to CLI, but only on SQL Server.
    ''' </summary>
    Public Sub Version_1083_1084()
        Dim Numerico As Integer
        Dim Nueva_Version As String
        Dim Qué As String
        Numerico = (Val(Mid(MiVersion, 3, 4))) + 1
        Nueva_Version = Mid(MiVersion, 1, 2) & Format(Numerico, "0000")
        Qué = "UPDATE VERSION SET VER = 'X" & MiVersion & "'"
        Sql(Qué, "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & Nueva_Version & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Nueva_Version & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next

        'INICIO VERSIÓN 1083-1084
        If SqlServer Then
            If Not Se_Sustituye_Tabla("CLI") Then
                Qué = "ALTER TABLE CLI ADD EFAC01CLI VARCHAR(50)"
                Sql(Qué, "", False, True)
                Qué = "ALTER TABLE CLI ADD EFAC02CLI VARCHAR(50)"
                Sql(Qué, "", False, True)
                Qué = "ALTER TABLE CLI ADD EFAC03CLI VARCHAR(50)"
                Sql(Qué, "", False, True)
                Qué = "ALTER TABLE CLI ADD EFAC04CLI VARCHAR(50)"
                Sql(Qué, "", False, True)
                Qué = "ALTER TABLE CLI ADD EFAC05CLI VARCHAR(50)"
                Sql(Qué, "", False, True)
                Qué = "ALTER TABLE CLI ADD EFAC06CLI VARCHAR(50)"
                Sql(Qué, "", False, True)
                Qué = "ALTER TABLE CLI ADD EFAC07CLI VARCHAR(50)"
                Sql(Qué, "", False, True)
            End If
        End If
        'FIN VERSIÓN 1083-1084

        MiVersion = Nueva_Version
        Qué = "UPDATE VERSION SET VER = '" & Nueva_Version & "'"
        Sql(Qué, "", False, True)
        Abriendo.Text = "Nueva versión " & Nueva_Version & " actualizada"
        Application.DoEvents()
    End Sub
    ''' <summary>
    ''' Step 1082 to 1083 adds F_PIEZDAC to DAC and a matching list entry, only when
    ''' Sustituye_Pantalla("M-CAC") returns "M-CAC-FRUT". On every other result the step changes
    ''' nothing but the version.
    ''' </summary>
    Public Sub Version_1082_1083()
        Dim Numerico As Integer
        Dim Nueva_Version As String
        Dim Qué As String
        Numerico = (Val(Mid(MiVersion, 3, 4))) + 1
        Nueva_Version = Mid(MiVersion, 1, 2) & Format(Numerico, "0000")
        Qué = "UPDATE VERSION SET VER = 'X" & MiVersion & "'"
        Sql(Qué, "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & Nueva_Version & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Nueva_Version & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next

        'INICIO VERSIÓN 1082-1083
        If Sustituye_Pantalla("M-CAC") = "M-CAC-FRUT" Then
            Dim Ds As DataSet
            ' WHERE 1=0 returns no rows but still fills in the column schema, which is all the
            ' check below needs.
            Qué = "SELECT * FROM DAC WHERE 1=0"
            Ds = Sel(Qué, "", "", False, False, "", "", False)
            ' IndexOf returns -1 only when the column is absent, so the list entry and the column
            ' are added together once. A repeated run finds F_PIEZDAC and skips both, unlike the
            ' unchecked ALTER statements in the other steps.
            If Ds.Tables(0).Columns.IndexOf("F_PIEZDAC") = -1 Then
                Añade_Lista("LIS.M-CAC-FRUT.DAC", "F_PIEZDAC", "N.Piezas", "40")
                Qué = "ALTER TABLE DAC ADD F_PIEZDAC DECIMAL(19,6)"
                Sql(Qué, "", False, True)
            End If
        End If
        'FIN VERSIÓN 1082-1083

        MiVersion = Nueva_Version
        Qué = "UPDATE VERSION SET VER = '" & Nueva_Version & "'"
        Sql(Qué, "", False, True)
        Abriendo.Text = "Nueva versión " & Nueva_Version & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Step 1081 to 1082 adds two integer columns to CMO and a VARCHAR(50) column to ALM.
    ''' </summary>
    Public Sub Version_1081_1082()
        Dim Numerico As Integer
        Dim Nueva_Version As String
        Dim Qué As String
        Dim Donde As String
        Numerico = (Val(Mid(MiVersion, 3, 4))) + 1
        Nueva_Version = Mid(MiVersion, 1, 2) & Format(Numerico, "0000")
        Qué = "UPDATE VERSION SET VER = 'X" & MiVersion & "'"
        Sql(Qué, "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & Nueva_Version & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Nueva_Version & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next

        'INICIO VERSIÓN 1081-1082
        Qué = "ALTER TABLE CMO ADD AORCMO INTEGER"
        Donde = Arregla_Sql(Qué)
        Sql(Donde, "", False, True)
        Qué = "ALTER TABLE CMO ADD ADECMO INTEGER"
        Donde = Arregla_Sql(Qué)
        Sql(Donde, "", False, True)
        Qué = "ALTER TABLE ALM ADD EMAALM VARCHAR(50)"
        Donde = Arregla_Sql(Qué)
        Sql(Donde, "", False, True)

        'FIN VERSIÓN 1081-1082

        MiVersion = Nueva_Version
        Qué = "UPDATE VERSION SET VER = '" & Nueva_Version & "'"
        Sql(Qué, "", False, True)
        Abriendo.Text = "Nueva versión " & Nueva_Version & " actualizada"
        Application.DoEvents()
    End Sub
    ''' <summary>
    ''' Step 1080 to 1081 adds twenty integer columns, ALM01MODE to ALM20MODE, to MODE on SQL Server
    ''' only, then may call Version8.Views. On other engines only the version is advanced.
    ''' </summary>
    Public Sub Version_1080_1081()
        Dim Numerico As Integer
        Dim Nueva_Version As String
        Dim Qué As String
        Dim Donde As String
        Numerico = (Val(Mid(MiVersion, 3, 4))) + 1
        Nueva_Version = Mid(MiVersion, 1, 2) & Format(Numerico, "0000")
        Qué = "UPDATE VERSION SET VER = 'X" & MiVersion & "'"
        Sql(Qué, "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & Nueva_Version & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Nueva_Version & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next

        'INICIO VERSIÓN 1080-1081
        If SqlServer Then
            ' NOT NULL DEFAULT 0 lets SQL Server add the column to a table that already has rows,
            ' filling each existing row with 0.
            Qué = "ALTER TABLE MODE ADD ALM01MODE INTEGER NOT NULL DEFAULT 0"
            Donde = Arregla_Sql(Qué)
            Sql(Donde, "", False, True)
            Qué = "ALTER TABLE MODE ADD ALM02MODE INTEGER NOT NULL DEFAULT 0"
            Donde = Arregla_Sql(Qué)
            Sql(Donde, "", False, True)
            Qué = "ALTER TABLE MODE ADD ALM03MODE INTEGER NOT NULL DEFAULT 0"
            Donde = Arregla_Sql(Qué)
            Sql(Donde, "", False, True)
            Qué = "ALTER TABLE MODE ADD ALM04MODE INTEGER NOT NULL DEFAULT 0"
            Donde = Arregla_Sql(Qué)
            Sql(Donde, "", False, True)
            Qué = "ALTER TABLE MODE ADD ALM05MODE INTEGER NOT NULL DEFAULT 0"
            Donde = Arregla_Sql(Qué)
            Sql(Donde, "", False, True)
            Qué = "ALTER TABLE MODE ADD ALM06MODE INTEGER NOT NULL DEFAULT 0"
            Donde = Arregla_Sql(Qué)
            Sql(Donde, "", False, True)
            Qué = "ALTER TABLE MODE ADD ALM07MODE INTEGER NOT NULL DEFAULT 0"
            Donde = Arregla_Sql(Qué)
            Sql(Donde, "", False, True)
            Qué = "ALTER TABLE MODE ADD ALM08MODE INTEGER NOT NULL DEFAULT 0"
            Donde = Arregla_Sql(Qué)
            Sql(Donde, "", False, True)
            Qué = "ALTER TABLE MODE ADD ALM09MODE INTEGER NOT NULL DEFAULT 0"
            Donde = Arregla_Sql(Qué)
            Sql(Donde, "", False, True)
            Qué = "ALTER TABLE MODE ADD ALM10MODE INTEGER NOT NULL DEFAULT 0"
            Donde = Arregla_Sql(Qué)
            Sql(Donde, "", False, True)
            Qué = "ALTER TABLE MODE ADD ALM11MODE INTEGER NOT NULL DEFAULT 0"
            Donde = Arregla_Sql(Qué)
            Sql(Donde, "", False, True)
            Qué = "ALTER TABLE MODE ADD ALM12MODE INTEGER NOT NULL DEFAULT 0"
            Donde = Arregla_Sql(Qué)
            Sql(Donde, "", False, True)
            Qué = "ALTER TABLE MODE ADD ALM13MODE INTEGER NOT NULL DEFAULT 0"
            Donde = Arregla_Sql(Qué)
            Sql(Donde, "", False, True)
            Qué = "ALTER TABLE MODE ADD ALM14MODE INTEGER NOT NULL DEFAULT 0"
            Donde = Arregla_Sql(Qué)
            Sql(Donde, "", False, True)
            Qué = "ALTER TABLE MODE ADD ALM15MODE INTEGER NOT NULL DEFAULT 0"
            Donde = Arregla_Sql(Qué)
            Sql(Donde, "", False, True)
            Qué = "ALTER TABLE MODE ADD ALM16MODE INTEGER NOT NULL DEFAULT 0"
            Donde = Arregla_Sql(Qué)
            Sql(Donde, "", False, True)
            Qué = "ALTER TABLE MODE ADD ALM17MODE INTEGER NOT NULL DEFAULT 0"
            Donde = Arregla_Sql(Qué)
            Sql(Donde, "", False, True)
            Qué = "ALTER TABLE MODE ADD ALM18MODE INTEGER NOT NULL DEFAULT 0"
            Donde = Arregla_Sql(Qué)
            Sql(Donde, "", False, True)
            Qué = "ALTER TABLE MODE ADD ALM19MODE INTEGER NOT NULL DEFAULT 0"
            Donde = Arregla_Sql(Qué)
            Sql(Donde, "", False, True)
            Qué = "ALTER TABLE MODE ADD ALM20MODE INTEGER NOT NULL DEFAULT 0"
            Donde = Arregla_Sql(Qué)
            Sql(Donde, "", False, True)
            Dim Ds As DataSet
            ' TOP 10 caps the result at ten rows, so the count test below is True exactly when
            ' MODE has at least ten rows.
            Qué = "SELECT TOP 10 CODMODE FROM MODE"
            Ds = Sel(Qué, "", "", False, False, "", "", False)

            ' For example, with 25 rows in MODE the query returns 10, 10 > 9 holds and
            ' Version8.Views runs. With 9 rows the count is 9 and the call is skipped.
            If Ds.Tables(0).Rows.Count > 9 Then
                Version8.Views()
            End If


        End If
        'FIN VERSIÓN 1080-1081

        MiVersion = Nueva_Version
        Qué = "UPDATE VERSION SET VER = '" & Nueva_Version & "'"
        Sql(Qué, "", False, True)
        Abriendo.Text = "Nueva versión " & Nueva_Version & " actualizada"
        Application.DoEvents()
    End Sub
    ''' <summary>
    ''' Step 1079 to 1080 adds integer columns to HCLI and HPRO and a VARCHAR(50) column to USU.
    ''' </summary>
    Public Sub Version_1079_1080()
        Dim Numerico As Integer
        Dim Nueva_Version As String
        Dim Qué As String
        Dim Donde As String
        Numerico = (Val(Mid(MiVersion, 3, 4))) + 1
        Nueva_Version = Mid(MiVersion, 1, 2) & Format(Numerico, "0000")
        Qué = "UPDATE VERSION SET VER = 'X" & MiVersion & "'"
        Sql(Qué, "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & Nueva_Version & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Nueva_Version & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next

        'INICIO VERSIÓN 1079-1080
        Qué = "ALTER TABLE HCLI ADD OPEHCLI INTEGER"
        Donde = Arregla_Sql(Qué)
        Sql(Donde, "", False, True)
        Qué = "ALTER TABLE HPRO ADD OPEHPRO INTEGER"
        Donde = Arregla_Sql(Qué)
        Sql(Donde, "", False, True)
        Qué = "ALTER TABLE USU ADD EMAUSU VARCHAR(50)"
        Donde = Arregla_Sql(Qué)
        Sql(Donde, "", False, True)
        'FIN VERSIÓN 1079-1080

        MiVersion = Nueva_Version
        Qué = "UPDATE VERSION SET VER = '" & Nueva_Version & "'"
        Sql(Qué, "", False, True)
        Abriendo.Text = "Nueva versión " & Nueva_Version & " actualizada"
        Application.DoEvents()
    End Sub

End Class
