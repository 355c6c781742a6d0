' Schema and data upgrade steps that move the database version forward one number at a time, from
' 429 to 440, with one method per step. Each step works out the next version from MiVersion and
' marks the VERSION row with an 'X' before the old value. It then runs its ALTER TABLE or data
' statements through Sql, usually after Arregla_Sql, and finally stores the new number in both
' MiVersion and VERSION. The steps must run in ascending order, because each one reads the
' MiVersion left by the step before it. SqlServer picks between column definitions with NOT NULL
' DEFAULT and plain nullable columns for Access. When Iniciando7 is set, any failing statement is
' skipped and the step still finishes.
Partial Public Class FR_INICIO
    Inherits System.Windows.Forms.Form

    Public Sub Version_439_440()
        Dim PS As String
        Dim PE As String
        Dim PIni As Integer
        ' Characters 3 to 5 of MiVersion hold the three-digit step number; for "04439", Mid gives
        ' "439", so PIni is 440 and PS becomes "04440". A non-numeric middle makes Val return 0,
        ' so PS ends in "001".
        PIni = Val(Mid(MiVersion, 3, 3)) + 1
        PS = Mid(MiVersion, 1, 2) & Format(PIni, "000")
        ' The 'X' prefix stays in VERSION until the final UPDATE of this method replaces it, so a
        ' step that stops partway leaves the row marked.
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        ' Logs the source version, the target version and the catalog/user details before any
        ' schema change runs.
        Depura("Actualizando versión " & MiVersion & " a " & PS & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & PS & ". Espere..."
        System.Windows.Forms.Cursor.Current = Cursors.WaitCursor
        ' DoEvents repaints the label and the wait cursor before the long-running statements block
        ' the UI thread.
        System.Windows.Forms.Application.DoEvents()
        ' With Iniciando7 set, errors such as adding a column that already exists are skipped, and
        ' the step still records PS. Without it, an error raised here leaves MiVersion unchanged
        ' and the 'X' marker in VERSION.
        If Iniciando7 Then
            On Error Resume Next
        End If
        '------------------TsC
        PE = "ALTER TABLE CDCTC ADD MOTCDCTC CHAR(15)"
        ' Adds a nullable 15-character column, with the same statement on both engines.
        Sql(Arregla_Sql(PE), "", False, True)
        '------------------PRA
        If SqlServer Then
            ' On SQL Server, NOT NULL DEFAULT fills every existing PRA row with '' here and with
            ' 'ZZZZZZZZZZ' in the next column.
            PE = "ALTER TABLE PRA ADD SUIPRA CHAR(10) NOT NULL DEFAULT ''"
            Sql(Arregla_Sql(PE), "", False, True)
            PE = "ALTER TABLE PRA ADD SUFPRA CHAR(10) NOT NULL DEFAULT 'ZZZZZZZZZZ'"
            Sql(Arregla_Sql(PE), "", False, True)
        Else
            '-----Access
            PE = "ALTER TABLE PRA ADD SUIPRA CHAR(10)"
            Sql(Arregla_Sql(PE), "", False, True)
            PE = "ALTER TABLE PRA ADD SUFPRA CHAR(10)"
            Sql(Arregla_Sql(PE), "", False, True)
        End If
        ' MiVersion must change before the next step runs, because that step derives its own
        ' target from this value.
        MiVersion = PS
        Sql("UPDATE VERSION SET VER = '" & PS & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & PS & " actualizada"
        System.Windows.Forms.Application.DoEvents()
    End Sub

    Public Sub Version_438_439()
        Dim PS As String
        Dim PE As String
        Dim PIni As Integer
        PIni = Val(Mid(MiVersion, 3, 3)) + 1
        PS = Mid(MiVersion, 1, 2) & Format(PIni, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & PS & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & PS & ". Espere..."
        System.Windows.Forms.Cursor.Current = Cursors.WaitCursor
        System.Windows.Forms.Application.DoEvents()
        If Iniciando7 Then
            On Error Resume Next
        End If
        '------------------PRO
        PE = "ALTER TABLE PRO ADD PRECPRO CHAR(1)"
        Sql(Arregla_Sql(PE), "", False, True)
        PE = "ALTER TABLE PRO ADD DRECPRO CHAR(1)"
        Sql(Arregla_Sql(PE), "", False, True)
        MiVersion = PS
        Sql("UPDATE VERSION SET VER = '" & PS & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & PS & " actualizada"
        System.Windows.Forms.Application.DoEvents()
    End Sub

    Public Sub Version_437_438()
        Dim PS As String
        Dim PE As String
        Dim PIni As Integer
        PIni = Val(Mid(MiVersion, 3, 3)) + 1
        PS = Mid(MiVersion, 1, 2) & Format(PIni, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & PS & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & PS & ". Espere..."
        System.Windows.Forms.Cursor.Current = Cursors.WaitCursor
        System.Windows.Forms.Application.DoEvents()
        If Iniciando7 Then
            On Error Resume Next
        End If
        '---------Rellena los bloqueos nulos que ya estaban puestos
        Sql("UPDATE DORTC SET BLQDORTC = 'N' WHERE BLQDORTC IS NULL OR (BLQDORTC <> 'N' AND BLQDORTC <> 'S' AND BLQDORTC <> 'X')", "", False, True)
        '----------Desc. artículo para reposi
        PE = "ALTER TABLE DHO ADD DESARTDHO VARCHAR(65)"
        Sql(Arregla_Sql(PE), "", False, True)
        '------------------ARA
        Sql("DELETE FROM ARA WHERE ENTARA = 0 AND SALARA = 0 AND ALMARA IN (SELECT CODALM FROM ALM WHERE PROALM <> 0)", "", False, True)
        ' This runs after the ARA cleanup. A store deleted here has no ARA row with movement, and
        ' its zero rows were just removed, so no ARA row is left pointing at it.
        Sql("DELETE FROM ALM WHERE PROALM <> 0 AND CODALM NOT IN (SELECT DISTINCT ALMARA FROM ARA WHERE ENTARA <> 0 OR SALARA <> 0)", "", False, True)
        MiVersion = PS
        Sql("UPDATE VERSION SET VER = '" & PS & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & PS & " actualizada"
        System.Windows.Forms.Application.DoEvents()
    End Sub

    Public Sub Version_436_437()
        Dim PS As String
        Dim PE As String
        Dim PIni As Integer
        PIni = Val(Mid(MiVersion, 3, 3)) + 1
        PS = Mid(MiVersion, 1, 2) & Format(PIni, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & PS & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & PS & ". Espere..."
        System.Windows.Forms.Cursor.Current = Cursors.WaitCursor
        System.Windows.Forms.Application.DoEvents()
        If Iniciando7 Then
            On Error Resume Next
        End If
        '------------------ALM
        If SqlServer Then
            ' SQL Server fills existing ALM rows with 0. Access adds PROALM as nullable, and the
            ' later "PROALM <> 0" filters skip those NULL rows.
            PE = "ALTER TABLE ALM ADD PROALM INT NOT NULL DEFAULT 0"
            Sql(Arregla_Sql(PE), "", False, True)
        Else
            PE = "ALTER TABLE ALM ADD PROALM INT"
            Sql(Arregla_Sql(PE), "", False, True)
        End If
        ' This changes the type of an existing column rather than adding one, so it can fail if
        ' stored names do not fit the new definition; with Iniciando7 set, that failure is
        ' skipped.
        PE = "ALTER TABLE ALM ALTER COLUMN NOMALM VARCHAR(50)"
        Sql(Arregla_Sql(PE), "", False, True)
        '------------------PRO
        PE = "ALTER TABLE PRO ADD DEPPRO CHAR(1)"
        Sql(Arregla_Sql(PE), "", False, True)
        MiVersion = PS
        Sql("UPDATE VERSION SET VER = '" & PS & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & PS & " actualizada"
        System.Windows.Forms.Application.DoEvents()
    End Sub

    Public Sub Version_435_436()
        Dim PS As String
        Dim PE As String
        Dim PIni As Integer
        PIni = Val(Mid(MiVersion, 3, 3)) + 1
        PS = Mid(MiVersion, 1, 2) & Format(PIni, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & PS & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & PS & ". Espere..."
        System.Windows.Forms.Cursor.Current = Cursors.WaitCursor
        System.Windows.Forms.Application.DoEvents()
        If Iniciando7 Then
            On Error Resume Next
        End If
        '------------------CLP
        PE = "ALTER TABLE CLP ADD DIRCLP VARCHAR(50)"
        Sql(Arregla_Sql(PE), "", False, True)
        PE = "ALTER TABLE CLP ADD POBCLP VARCHAR(35)"
        Sql(Arregla_Sql(PE), "", False, True)
        PE = "ALTER TABLE CLP ADD CPOCLP VARCHAR(8)"
        Sql(Arregla_Sql(PE), "", False, True)
        PE = "ALTER TABLE CLP ADD PROCLP VARCHAR(12)"
        Sql(Arregla_Sql(PE), "", False, True)
        '------------------PRP 
        PE = "ALTER TABLE PRP ADD DIRPRP VARCHAR(50)"
        Sql(Arregla_Sql(PE), "", False, True)
        PE = "ALTER TABLE PRP ADD POBPRP VARCHAR(35)"
        Sql(Arregla_Sql(PE), "", False, True)
        PE = "ALTER TABLE PRP ADD CPOPRP VARCHAR(8)"
        Sql(Arregla_Sql(PE), "", False, True)
        ' The PRP counterpart of PROCLP is named PRVPRP, so code that reads these columns must use
        ' the differing name.
        PE = "ALTER TABLE PRP ADD PRVPRP VARCHAR(12)"
        Sql(Arregla_Sql(PE), "", False, True)
        MiVersion = PS
        Sql("UPDATE VERSION SET VER = '" & PS & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & PS & " actualizada"
        System.Windows.Forms.Application.DoEvents()
    End Sub

    Public Sub Version_434_435()
        Dim PS As String
        Dim PE As String
        Dim PIni As Integer
        PIni = Val(Mid(MiVersion, 3, 3)) + 1
        PS = Mid(MiVersion, 1, 2) & Format(PIni, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & PS & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & PS & ". Espere..."
        System.Windows.Forms.Cursor.Current = Cursors.WaitCursor
        System.Windows.Forms.Application.DoEvents()
        If Iniciando7 Then
            On Error Resume Next
        End If
        '-------------------Opcion ER
        Sql("UPDATE PAR SET VALPAR = RTRIM(VALPAR)+',VPAGCOB' WHERE CODPAR = 'ERDATOSCOB' AND VALPAR NOT LIKE '%VPAGCOB%'", "", False, True)
        ' Only VIMPPAG is checked, so a list that already holds VIMPPAG but lacks VGASPAG or
        ' VPAGPAG is not changed.
        Sql("UPDATE PAR SET VALPAR = RTRIM(VALPAR)+',VIMPPAG,VGASPAG,VPAGPAG' WHERE CODPAR = 'ERDATOSPAG' AND VALPAR NOT LIKE '%VIMPPAG%'", "", False, True)
        MiVersion = PS
        Sql("UPDATE VERSION SET VER = '" & PS & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & PS & " actualizada"
        System.Windows.Forms.Application.DoEvents()
    End Sub

    Public Sub Version_433_434()
        Dim PS As String
        Dim PE As String
        Dim PIni As Integer
        PIni = Val(Mid(MiVersion, 3, 3)) + 1
        PS = Mid(MiVersion, 1, 2) & Format(PIni, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & PS & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & PS & ". Espere..."
        System.Windows.Forms.Cursor.Current = Cursors.WaitCursor
        System.Windows.Forms.Application.DoEvents()
        If Iniciando7 Then
            On Error Resume Next
        End If
        '------------------CLA
        If SqlServer Then
            ' SQL Server fills existing CLA rows with '' and 'ZZZZZZZZZZ' through NOT NULL
            ' DEFAULT, matching the PRA columns added in Version_439_440.
            PE = "ALTER TABLE CLA ADD SUICLA CHAR(10) NOT NULL DEFAULT ''"
            Sql(Arregla_Sql(PE), "", False, True)
            PE = "ALTER TABLE CLA ADD SUFCLA CHAR(10) NOT NULL DEFAULT 'ZZZZZZZZZZ'"
            Sql(Arregla_Sql(PE), "", False, True)
        Else
            '-----Access
            PE = "ALTER TABLE CLA ADD SUICLA CHAR(10)"
            Sql(Arregla_Sql(PE), "", False, True)
            PE = "ALTER TABLE CLA ADD SUFCLA CHAR(10)"
            Sql(Arregla_Sql(PE), "", False, True)
        End If

        MiVersion = PS
        Sql("UPDATE VERSION SET VER = '" & PS & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & PS & " actualizada"
        System.Windows.Forms.Application.DoEvents()
    End Sub


    Public Sub Version_432_433()
        Dim PS As String
        Dim PE As String
        Dim PIni As Integer
        PIni = Val(Mid(MiVersion, 3, 3)) + 1
        PS = Mid(MiVersion, 1, 2) & Format(PIni, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & PS & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & PS & ". Espere..."
        System.Windows.Forms.Cursor.Current = Cursors.WaitCursor
        System.Windows.Forms.Application.DoEvents()
        If Iniciando7 Then
            On Error Resume Next
        End If
        '------------------DORTC
        If SqlServer Then
            ' Without NOT NULL, SQL Server applies DEFAULT 'N' only to new inserts, and existing
            ' DORTC rows get NULL; Version_437_438 later sets those to 'N'.
            PE = "ALTER TABLE DORTC ADD BLQDORTC CHAR(1) DEFAULT 'N'"
            Sql(Arregla_Sql(PE), "", False, True)
        Else
            '-----Access
            PE = "ALTER TABLE DORTC ADD BLQDORTC CHAR(1)"
            Sql(Arregla_Sql(PE), "", False, True)
        End If

        MiVersion = PS
        Sql("UPDATE VERSION SET VER = '" & PS & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & PS & " actualizada"
        System.Windows.Forms.Application.DoEvents()
    End Sub


    Public Sub Version_431_432()
        Dim PS As String
        Dim PE As String
        Dim PIni As Integer
        PIni = Val(Mid(MiVersion, 3, 3)) + 1
        PS = Mid(MiVersion, 1, 2) & Format(PIni, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & PS & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & PS & ". Espere..."
        System.Windows.Forms.Cursor.Current = Cursors.WaitCursor
        System.Windows.Forms.Application.DoEvents()
        If Iniciando7 Then
            On Error Resume Next
        End If
        '------------------CAP
        PE = "ALTER TABLE CAP ADD OPECAP INT"
        Sql(Arregla_Sql(PE), "", False, True)
        MiVersion = PS
        Sql("UPDATE VERSION SET VER = '" & PS & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & PS & " actualizada"
        System.Windows.Forms.Application.DoEvents()
    End Sub

    Public Sub Version_430_431()
        Dim PS As String
        Dim PE As String
        Dim PIni As Integer
        PIni = Val(Mid(MiVersion, 3, 3)) + 1
        PS = Mid(MiVersion, 1, 2) & Format(PIni, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & PS & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & PS & ". Espere..."
        System.Windows.Forms.Cursor.Current = Cursors.WaitCursor
        System.Windows.Forms.Application.DoEvents()
        If Iniciando7 Then
            On Error Resume Next
        End If
        '--------------------------Elimina unique Fotos de articulos
        If SqlServer Then
            ' OBJECT_ID with type 'F' finds the foreign key only if it exists, so the DROP runs
            ' once and reruns do nothing. On Access this step only advances the version.
            Sql("IF OBJECT_ID('FK_ART_TRO','F') IS NOT NULL ALTER TABLE ART DROP CONSTRAINT FK_ART_TRO ", "", False, True)
        End If
        MiVersion = PS
        Sql("UPDATE VERSION SET VER = '" & PS & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & PS & " actualizada"
        System.Windows.Forms.Application.DoEvents()
    End Sub

    Public Sub Version_429_430()
        Dim PS As String
        Dim PE As String
        Dim PIni As Integer
        PIni = Val(Mid(MiVersion, 3, 3)) + 1
        PS = Mid(MiVersion, 1, 2) & Format(PIni, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & PS & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & PS & ". Espere..."
        System.Windows.Forms.Cursor.Current = Cursors.WaitCursor
        System.Windows.Forms.Application.DoEvents()
        If Iniciando7 Then
            On Error Resume Next
        End If
        ' Both observation columns are nullable VARCHAR(50), with no engine-specific branch.
        PE = "ALTER TABLE CLA ADD OBSCLA VARCHAR(50)"
        Sql(Arregla_Sql(PE), "", False, True)
        PE = "ALTER TABLE PRA ADD OBSPRA VARCHAR(50)"
        Sql(Arregla_Sql(PE), "", False, True)
        MiVersion = PS
        ' Writing PS without the 'X' prefix marks step 430 as complete in VERSION.
        Sql("UPDATE VERSION SET VER = '" & PS & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & PS & " actualizada"
        System.Windows.Forms.Application.DoEvents()
    End Sub

End Class
