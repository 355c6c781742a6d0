' Holds the consecutive schema-upgrade steps of FR_INICIO, each moving the stored database version
' up by one and applying its own ALTERs, index change, update or seed rows. Every step follows one
' sequence: derive the next version from the form-level MiVersion, write the old version with an X
' prefix into VERSION, log through Depura and show progress on the Abriendo label, run its
' changes, then set MiVersion and write the new version to VERSION. Each step computes its target
' from MiVersion, not from its method name, so the steps must be called in ascending order, each
' after the previous one has updated MiVersion. How errors are handled depends on Iniciando7: when
' it is True, On Error Resume Next skips a failing statement and the step still records the new
' version.
Imports Meltavia.Datos

Partial Public Class FR_INICIO

    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Last step in this group: sets SELCFGRAM to '*' in the CFGRAM rows whose FICCFGRAM is 'AGE';
    ''' running it again writes the same value, so a repeat changes nothing further.
    ''' </summary>
    Public Sub Version_128_129()
        Dim VersionNueva As String
        Dim VerNum As Integer
        Dim VerUno As Double
        Dim SqlAux As String
        ' Reads the three characters after the two-character prefix. Example: MiVersion "01128"
        ' gives VerUno 128, VerNum 129 and VersionNueva "01129", whatever the method name says.
        VerUno = Val(Mid(MiVersion, 3, 3))
        ' The Double sum is converted implicitly to the Integer VerNum; for the whole numbers Val
        ' returns from three digits this is exact.
        VerNum = VerUno + 1
        ' The "000" format pads to three digits, so 9 + 1 gives "010" and 99 + 1 gives "100"; a
        ' result above 999 would produce four digits and a longer version string.
        VersionNueva = Mid(MiVersion, 1, 2) & Format(VerNum, "000")
        ' Written before any change. If the sub leaves early on an error before the final UPDATE,
        ' VERSION keeps this X-prefixed old value rather than either plain version.
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & VersionNueva & " " & Datos_Catalogo_Usuario(), False)
        Me.Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & VersionNueva & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        ' DoEvents lets the form repaint the Abriendo label and show the wait cursor before the
        ' SQL calls below run.
        Application.DoEvents()
        'SQL SERVER
        If Iniciando7 = True Then
            ' With Iniciando7 True, a statement that fails below, such as an ALTER adding a column
            ' that already exists, is skipped and the step still records VersionNueva; otherwise
            ' an error raised by a call ends the sub at that point.
            On Error Resume Next
        End If
        'CYNONIA.2
        SqlAux = "UPDATE CFGRAM SET SELCFGRAM = '*' WHERE FICCFGRAM = 'AGE'"
        Sql(Arregla_Sql(SqlAux), "", False, True)
        ' MiVersion is updated before the final UPDATE so that the next step, which derives its
        ' target from MiVersion, starts from this version.
        MiVersion = VersionNueva
        ' Overwrites the X-marked value; it is reached only when no unhandled error has left the
        ' sub earlier.
        Sql("UPDATE VERSION SET VER = '" & VersionNueva & "'", "", False, True)
        Me.Abriendo.Text = "Nueva versión " & VersionNueva & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Adds the decimal column VOLFAUETI to FAUETI. Running it again fails on the existing column,
    ''' and that failure is skipped only when Iniciando7 is True.
    ''' </summary>
    Public Sub Version_127_128()
        Dim VersionNueva As String
        Dim VerNum As Integer
        Dim VerUno As Double
        Dim SqlAux As String
        VerUno = Val(Mid(MiVersion, 3, 3))
        VerNum = VerUno + 1
        VersionNueva = Mid(MiVersion, 1, 2) & Format(VerNum, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & VersionNueva & " " & Datos_Catalogo_Usuario(), False)
        Me.Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & VersionNueva & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        'SQL SERVER
        If Iniciando7 = True Then
            On Error Resume Next
        End If
        'CYNONIA.2
        SqlAux = "ALTER TABLE FAUETI ADD VOLFAUETI DECIMAL"
        Sql(Arregla_Sql(SqlAux), "", False, True)
        MiVersion = VersionNueva
        Sql("UPDATE VERSION SET VER = '" & VersionNueva & "'", "", False, True)
        Me.Abriendo.Text = "Nueva versión " & VersionNueva & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Adds VOLETI to ETI for every database, and TXTLAVATUN to LAVATUN only when Empresa("LAVAN")
    ''' is True. Both statements go to Sql as written, without the Arregla_Sql call that the ALTERs
    ''' in the other steps use.
    ''' </summary>
    Public Sub Version_126_127()
        Dim VersionNueva As String
        Dim VerNum As Integer
        Dim VerUno As Double
        Dim SqlAux As String
        VerUno = Val(Mid(MiVersion, 3, 3))
        VerNum = VerUno + 1
        VersionNueva = Mid(MiVersion, 1, 2) & Format(VerNum, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & VersionNueva & " " & Datos_Catalogo_Usuario(), False)
        Me.Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & VersionNueva & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        'SQL SERVER
        If Iniciando7 = True Then
            On Error Resume Next
        End If
        'CYNONIA.2
        Sql("ALTER TABLE ETI ADD VOLETI DECIMAL", "", False, True)
        'LAVANDERIAS: PESO DE LA TIPOLOGÍA
        If Empresa("LAVAN") Then
            ' On SQL Server a DECIMAL with no precision is DECIMAL(18,0), so a column created by
            ' this text stores no fractional digits.
            Sql("ALTER TABLE LAVATUN ADD TXTLAVATUN DECIMAL", "", False, True)
        End If
        MiVersion = VersionNueva
        Sql("UPDATE VERSION SET VER = '" & VersionNueva & "'", "", False, True)
        Me.Abriendo.Text = "Nueva versión " & VersionNueva & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Adds an HOE and an OPE decimal column to each of CRC, CPC, CAC and CFC. Each column has its
    ''' own ALTER, so under Iniciando7 a column that already exists does not stop the remaining
    ''' ones.
    ''' </summary>
    Public Sub Version_125_126()
        Dim VersionNueva As String
        Dim VerNum As Integer
        Dim VerUno As Double
        Dim SqlAux As String
        VerUno = Val(Mid(MiVersion, 3, 3))
        VerNum = VerUno + 1
        VersionNueva = Mid(MiVersion, 1, 2) & Format(VerNum, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & VersionNueva & " " & Datos_Catalogo_Usuario(), False)
        Me.Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & VersionNueva & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        'SQL SERVER
        If Iniciando7 = True Then
            On Error Resume Next
        End If
        'CYNONIA.2: TIEMPOS CREACIÓN
        SqlAux = "ALTER TABLE CRC ADD HOECRC DECIMAL"
        Sql(Arregla_Sql(SqlAux), "", False, True)
        SqlAux = "ALTER TABLE CRC ADD OPECRC DECIMAL"
        Sql(Arregla_Sql(SqlAux), "", False, True)
        SqlAux = "ALTER TABLE CPC ADD HOECPC DECIMAL"
        Sql(Arregla_Sql(SqlAux), "", False, True)
        SqlAux = "ALTER TABLE CPC ADD OPECPC DECIMAL"
        Sql(Arregla_Sql(SqlAux), "", False, True)
        SqlAux = "ALTER TABLE CAC ADD HOECAC DECIMAL"
        Sql(Arregla_Sql(SqlAux), "", False, True)
        SqlAux = "ALTER TABLE CAC ADD OPECAC DECIMAL"
        Sql(Arregla_Sql(SqlAux), "", False, True)
        SqlAux = "ALTER TABLE CFC ADD HOECFC DECIMAL"
        Sql(Arregla_Sql(SqlAux), "", False, True)
        SqlAux = "ALTER TABLE CFC ADD OPECFC DECIMAL"
        Sql(Arregla_Sql(SqlAux), "", False, True)

        MiVersion = VersionNueva
        Sql("UPDATE VERSION SET VER = '" & VersionNueva & "'", "", False, True)
        Me.Abriendo.Text = "Nueva versión " & VersionNueva & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Adds CONCO1 to CO1 and CONPA1 to PA1, both as decimal columns, each in a separate statement.
    ''' </summary>
    Public Sub Version_124_125()
        Dim VersionNueva As String
        Dim VerNum As Integer
        Dim VerUno As Double
        Dim SqlAux As String
        VerUno = Val(Mid(MiVersion, 3, 3))
        VerNum = VerUno + 1
        VersionNueva = Mid(MiVersion, 1, 2) & Format(VerNum, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & VersionNueva & " " & Datos_Catalogo_Usuario(), False)
        Me.Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & VersionNueva & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        'SQL SERVER
        If Iniciando7 = True Then
            On Error Resume Next
        End If
        'CYNONIA.2: COLOR EN ENVASES Y PALÉS
        SqlAux = "ALTER TABLE CO1 ADD CONCO1 DECIMAL"
        Sql(Arregla_Sql(SqlAux), "", False, True)
        SqlAux = "ALTER TABLE PA1 ADD CONPA1 DECIMAL"
        Sql(Arregla_Sql(SqlAux), "", False, True)
        MiVersion = VersionNueva
        Sql("UPDATE VERSION SET VER = '" & VersionNueva & "'", "", False, True)
        Me.Abriendo.Text = "Nueva versión " & VersionNueva & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Adds NDECA1 and NHACA1 to CA1 as CHAR(50). CHAR is fixed-length, so shorter values are
    ''' stored padded with spaces to 50 characters.
    ''' </summary>
    Public Sub Version_123_124()
        Dim VersionNueva As String
        Dim VerNum As Integer
        Dim VerUno As Double
        Dim SqlAux As String
        VerUno = Val(Mid(MiVersion, 3, 3))
        VerNum = VerUno + 1
        VersionNueva = Mid(MiVersion, 1, 2) & Format(VerNum, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & VersionNueva & " " & Datos_Catalogo_Usuario(), False)
        Me.Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & VersionNueva & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        'SQL SERVER
        If Iniciando7 = True Then
            On Error Resume Next
        End If
        'CYNONIA.2: IDIOMA EN TÉRMINOS
        SqlAux = "ALTER TABLE CA1 ADD NDECA1 CHAR(50)"
        Sql(Arregla_Sql(SqlAux), "", False, True)
        SqlAux = "ALTER TABLE CA1 ADD NHACA1 CHAR(50)"
        Sql(Arregla_Sql(SqlAux), "", False, True)
        MiVersion = VersionNueva
        Sql("UPDATE VERSION SET VER = '" & VersionNueva & "'", "", False, True)
        Me.Abriendo.Text = "Nueva versión " & VersionNueva & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' On SQL Server only, replaces index I_PAR on PAR with a unique index over (USUPAR, CODPAR)
    ''' when PAR allows it, then adds six columns to CFGLIS: ORICFGLIS as CHAR(1) and the other five
    ''' as DECIMAL.
    ''' </summary>
    Public Sub Version_122_123()
        Dim VersionNueva As String
        Dim VerNum As Integer
        Dim VerUno As Double
        Dim SqlAux As String
        VerUno = Val(Mid(MiVersion, 3, 3))
        VerNum = VerUno + 1
        VersionNueva = Mid(MiVersion, 1, 2) & Format(VerNum, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & VersionNueva & " " & Datos_Catalogo_Usuario(), False)
        Me.Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & VersionNueva & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        'SQL SERVER
        If Iniciando7 = True Then
            On Error Resume Next
        End If
        'CYNONIA.2
        On Error Resume Next
        If SqlServer = True Then
            ' A unique index on (USUPAR, CODPAR) cannot be built while PAR holds duplicate pairs,
            ' so then I_PAR is kept as it is rather than dropped.
            If Sel("SELECT USUPAR, CODPAR FROM PAR GROUP BY USUPAR, CODPAR HAVING COUNT(*) > 1", "", "", False, False, "", "", False).Tables(0).Rows.Count = 0 Then
                ' The old I_PAR is dropped first because CREATE INDEX fails when an index of that
                ' name already exists on the table.
                SqlAux = "DROP INDEX PAR.[I_PAR]"
                Sql(Arregla_Sql(SqlAux), "", False, True)
                ' Sent without Arregla_Sql and written with SQL Server bracket quoting, which fits
                ' because this block runs only when SqlServer is True.
                Sql("CREATE UNIQUE INDEX [I_PAR] ON [PAR]([USUPAR],[CODPAR])", "", False, True)
            End If
        End If
        ' From here on errors are trapped only when Iniciando7 is True; otherwise an error raised by
        ' an ALTER below leaves the sub with the stored version still carrying the X mark.
        On Error GoTo 0
        If Iniciando7 = True Then
            On Error Resume Next
        End If
        SqlAux = "ALTER TABLE CFGLIS ADD PAPCFGLIS DECIMAL"
        Sql(Arregla_Sql(SqlAux), "", False, True)
        SqlAux = "ALTER TABLE CFGLIS ADD ORICFGLIS CHAR(1)"
        Sql(Arregla_Sql(SqlAux), "", False, True)
        SqlAux = "ALTER TABLE CFGLIS ADD MIZCFGLIS DECIMAL"
        Sql(Arregla_Sql(SqlAux), "", False, True)
        SqlAux = "ALTER TABLE CFGLIS ADD MDECFGLIS DECIMAL"
        Sql(Arregla_Sql(SqlAux), "", False, True)
        SqlAux = "ALTER TABLE CFGLIS ADD MSUCFGLIS DECIMAL"
        Sql(Arregla_Sql(SqlAux), "", False, True)
        SqlAux = "ALTER TABLE CFGLIS ADD MINCFGLIS DECIMAL"
        Sql(Arregla_Sql(SqlAux), "", False, True)
        MiVersion = VersionNueva
        Sql("UPDATE VERSION SET VER = '" & VersionNueva & "'", "", False, True)
        Me.Abriendo.Text = "Nueva versión " & VersionNueva & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' When Empresa("ERES") is True, rebuilds PprDpc on DPC by dropping it and adding it again as
    ''' DECIMAL. Any values the column held are lost, and the new column is NULL in every existing
    ''' row.
    ''' </summary>
    Public Sub Version_121_122()
        Dim VersionNueva As String
        Dim VerNum As Integer
        Dim VerUno As Double
        Dim SqlAux As String
        VerUno = Val(Mid(MiVersion, 3, 3))
        VerNum = VerUno + 1
        VersionNueva = Mid(MiVersion, 1, 2) & Format(VerNum, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & VersionNueva & " " & Datos_Catalogo_Usuario(), False)
        Me.Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & VersionNueva & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        'SQL SERVER
        If Iniciando7 = True Then
            On Error Resume Next
        End If
        'CYNONIA.2
        If Empresa("ERES") = True Then
            ' If PprDpc does not exist, this DROP fails. Under Iniciando7 that error is skipped
            ' and the ADD below still runs.
            SqlAux = "ALTER TABLE DPC DROP COLUMN PprDpc"
            Sql(Arregla_Sql(SqlAux), "", False, True)
            SqlAux = "ALTER TABLE DPC ADD PprDpc DECIMAL"
            Sql(Arregla_Sql(SqlAux), "", False, True)
        End If
        MiVersion = VersionNueva
        Sql("UPDATE VERSION SET VER = '" & VersionNueva & "'", "", False, True)
        Me.Abriendo.Text = "Nueva versión " & VersionNueva & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Adds ALOETX as CHAR(35) and TE1ETX as CHAR(20) to ETX, one ALTER each.
    ''' </summary>
    Public Sub Version_120_121()
        Dim VersionNueva As String
        Dim VerNum As Integer
        Dim VerUno As Double
        Dim SqlAux As String
        VerUno = Val(Mid(MiVersion, 3, 3))
        VerNum = VerUno + 1
        VersionNueva = Mid(MiVersion, 1, 2) & Format(VerNum, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & VersionNueva & " " & Datos_Catalogo_Usuario(), False)
        Me.Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & VersionNueva & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        'SQL SERVER
        If Iniciando7 = True Then
            On Error Resume Next
        End If
        'CYNONIA.2
        SqlAux = "ALTER TABLE ETX ADD ALOETX CHAR(35)"
        Sql(Arregla_Sql(SqlAux), "", False, True)
        SqlAux = "ALTER TABLE ETX ADD TE1ETX CHAR(20)"
        Sql(Arregla_Sql(SqlAux), "", False, True)
        MiVersion = VersionNueva
        Sql("UPDATE VERSION SET VER = '" & VersionNueva & "'", "", False, True)
        Me.Abriendo.Text = "Nueva versión " & VersionNueva & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Adds a CHAR(25) column, named Vdl followed by the table name, to eight tables: DRC, DPC,
    ''' DAC, DFC, DRP, DPP, DAP and DFP.
    ''' </summary>
    Public Sub Version_119_120()
        Dim VersionNueva As String
        Dim VerNum As Integer
        Dim VerUno As Double
        Dim SqlAux As String
        VerUno = Val(Mid(MiVersion, 3, 3))
        VerNum = VerUno + 1
        VersionNueva = Mid(MiVersion, 1, 2) & Format(VerNum, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & VersionNueva & " " & Datos_Catalogo_Usuario(), False)
        Me.Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & VersionNueva & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        'SQL SERVER
        If Iniciando7 = True Then
            On Error Resume Next
        End If
        'CYNONIA.2
        SqlAux = "ALTER TABLE DRC ADD VdlDrc CHAR(25)"
        Sql(Arregla_Sql(SqlAux), "", False, True)
        SqlAux = "ALTER TABLE DPC ADD VdlDpc CHAR(25)"
        Sql(Arregla_Sql(SqlAux), "", False, True)
        SqlAux = "ALTER TABLE DAC ADD VdlDac CHAR(25)"
        Sql(Arregla_Sql(SqlAux), "", False, True)
        SqlAux = "ALTER TABLE DFC ADD VdlDfc CHAR(25)"
        Sql(Arregla_Sql(SqlAux), "", False, True)
        SqlAux = "ALTER TABLE DRP ADD VdlDrp CHAR(25)"
        Sql(Arregla_Sql(SqlAux), "", False, True)
        SqlAux = "ALTER TABLE DPP ADD VdlDpp CHAR(25)"
        Sql(Arregla_Sql(SqlAux), "", False, True)
        SqlAux = "ALTER TABLE DAP ADD VdlDap CHAR(25)"
        Sql(Arregla_Sql(SqlAux), "", False, True)
        SqlAux = "ALTER TABLE DFP ADD VdlDfp CHAR(25)"
        Sql(Arregla_Sql(SqlAux), "", False, True)
        MiVersion = VersionNueva
        Sql("UPDATE VERSION SET VER = '" & VersionNueva & "'", "", False, True)
        Me.Abriendo.Text = "Nueva versión " & VersionNueva & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Seeds ACU with one row for DRNACU 997 and one for 998, each with NUMACU 0. Each row is
    ''' inserted only when no row with that DRNACU exists, so running the step twice adds no
    ''' duplicates.
    ''' </summary>
    Public Sub Version_118_119()
        Dim VersionNueva As String
        Dim VerNum As Integer
        Dim VerUno As Double
        Dim SqlAux As String, rs As DataSet
        VerUno = Val(Mid(MiVersion, 3, 3))
        VerNum = VerUno + 1
        VersionNueva = Mid(MiVersion, 1, 2) & Format(VerNum, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & VersionNueva & " " & Datos_Catalogo_Usuario(), False)
        Me.Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & VersionNueva & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        'SQL SERVER
        If Iniciando7 = True Then
            On Error Resume Next
        End If
        'CYNONIA.2
        rs = Sel("SELECT * FROM ACU WHERE DRNACU = 997", "", "", False, False, "", "", False)
        If rs.Tables(0).Rows.Count = 0 Then
            Sql("INSERT INTO ACU (NUMACU,DESACU,DRNACU) VALUES (0,'SERIE-CRC-R',997)", "", False, True)
        End If
        rs = Sel("SELECT * FROM ACU WHERE DRNACU = 998", "", "", False, False, "", "", False)
        If rs.Tables(0).Rows.Count = 0 Then
            Sql("INSERT INTO ACU (NUMACU,DESACU,DRNACU) VALUES (0,'SERIE-CFC-R',998)", "", False, True)
        End If
        MiVersion = VersionNueva
        Sql("UPDATE VERSION SET VER = '" & VersionNueva & "'", "", False, True)
        Me.Abriendo.Text = "Nueva versión " & VersionNueva & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' First step in this group: adds GRUUSU as CHAR(10) to USU, passed through Arregla_Sql like
    ''' the other ALTERs.
    ''' </summary>
    Public Sub Version_117_118()
        Dim VersionNueva As String
        Dim VerNum As Integer
        Dim VerUno As Double
        Dim SqlAux As String
        VerUno = Val(Mid(MiVersion, 3, 3))
        VerNum = VerUno + 1
        VersionNueva = Mid(MiVersion, 1, 2) & Format(VerNum, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & VersionNueva & " " & Datos_Catalogo_Usuario(), False)
        Me.Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & VersionNueva & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        'SQL SERVER
        If Iniciando7 = True Then
            On Error Resume Next
        End If
        'CYNONIA.2
        SqlAux = "ALTER TABLE USU ADD GRUUSU CHAR(10)"
        Sql(Arregla_Sql(SqlAux), "", False, True)
        MiVersion = VersionNueva
        Sql("UPDATE VERSION SET VER = '" & VersionNueva & "'", "", False, True)
        Me.Abriendo.Text = "Nueva versión " & VersionNueva & " actualizada"
        Application.DoEvents()
    End Sub

End Class
