' Database upgrade steps, each raising the stored program version by one, from 291 to 296. Every
' step follows the same path: it derives the next version from the shared MiVersion and marks the
' VERSION table with an X-prefixed value. It then logs, shows progress on the Abriendo label,
' applies its schema or data changes, and stores the new version both in MiVersion and in the
' table. Each step reads MiVersion as the previous one left it, so they must run in ascending
' order, one per version. Iniciando7 decides whether errors inside a step are skipped or leave the
' method.
Imports System.IO.Ports
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared

Imports System.Data.SqlClient
Imports System.Runtime.InteropServices
Partial Public Class FR_INICIO

    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' Widens the CAJ columns of eight tables to INT, after warning the user that the change may
    ''' take a long time.
    ''' </summary>
    Sub Version_295_296()
        Dim Ds, Dr As DataSet
        Dim Rw As DataRow
        Dim OKU As Boolean

        Dim version_a As String

        Dim veraux As String
        Dim versiona As Integer

        ' The first two characters of MiVersion are a prefix and characters 3 to 5 hold the
        ' version number. For 02295, Mid gives 295, adding 1 gives 296, and formatting it to three
        ' digits and adding the prefix gives 02296. Val returns 0 for a non-numeric part, which
        ' would yield 001.
        versiona = Val(Mid(MiVersion, 3, 3)) + 1
        version_a = Mid(MiVersion, 1, 2) & Format(versiona, "000")

        ' The X prefix marks the upgrade as in progress. Only the final UPDATE replaces it with
        ' the plain new version, so a step that stops partway leaves the X-marked value in the
        ' table.
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)

        Depura("Actualizando versión " & MiVersion & " a " & version_a & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & version_a & ". Espere..."
        ' The wait cursor and DoEvents let the form repaint the label before the long-running
        ' statements block the UI thread.
        Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
        Application.DoEvents()
        'ACTUALIZAR

        If Iniciando7 Then
            ' When Iniciando7 is set, a statement that raises an error from here on is skipped and
            ' execution continues with the next one. Otherwise the first error leaves the method
            ' before the version is advanced, so the X-marked value stays in the table.
            On Error Resume Next
        End If

        ' The message box is modal, so the ALTER statements below start only after the user closes
        ' it.
        MsgBox("*** AVISO *** Esta actualización conlleva la ampliación de muchos campos de la base de datos" & Chr(13) & "Espere a que termine y no la interrumpa en ningún caso. Puede tardar bastante tiempo")


        ' The same change runs on four tables ending in C here and on four ending in P below. Each
        ' statement goes through Arregla_Sql before execution, unlike the plain ALTER statements
        ' in Version_292_293.
        Sql(Arregla_Sql("ALTER TABLE DRC ALTER COLUMN CAJDRC INT"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE DPC ALTER COLUMN CAJDPC INT"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE DAC ALTER COLUMN CAJDAC INT"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE DFC ALTER COLUMN CAJDFC INT"), "", False, True)

        Sql(Arregla_Sql("ALTER TABLE DRP ALTER COLUMN CAJDRP INT"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE DPP ALTER COLUMN CAJDPP INT"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE DAP ALTER COLUMN CAJDAP INT"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE DFP ALTER COLUMN CAJDFP INT"), "", False, True)

        ' Reduce_Log_Mdf runs once, after all eight column changes and before the new version is
        ' recorded.
        Reduce_Log_Mdf(False)

        ' MiVersion is set before the table write, so the next step computes its target from the
        ' new value.
        MiVersion = version_a
        ' This write overwrites the X-marked value stored at the start of the step.
        Sql("UPDATE VERSION SET VER = '" & version_a & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & version_a & " actualizada"
        Application.DoEvents()
    End Sub
    ''' <summary>
    ''' No changes sit between the ACTUALIZAR marker and the final write, so this step only moves
    ''' the stored version from 294 to 295.
    ''' </summary>
    Sub Version_294_295()
        Dim Ds, Dr As DataSet
        Dim Rw As DataRow
        Dim OKU As Boolean

        Dim version_a As String

        Dim veraux As String
        Dim versiona As Integer

        versiona = Val(Mid(MiVersion, 3, 3)) + 1
        version_a = Mid(MiVersion, 1, 2) & Format(versiona, "000")

        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)

        Depura("Actualizando versión " & MiVersion & " a " & version_a & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & version_a & ". Espere..."
        Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
        Application.DoEvents()
        'ACTUALIZAR

        If Iniciando7 Then
            On Error Resume Next
        End If

        MiVersion = version_a
        Sql("UPDATE VERSION SET VER = '" & version_a & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & version_a & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Like Version_294_295, this step only moves the stored version up by one, with no schema or
    ''' data changes.
    ''' </summary>
    Sub Version_293_294()
        Dim Ds, Dr As DataSet
        Dim Rw As DataRow
        Dim OKU As Boolean

        Dim version_a As String

        Dim veraux As String
        Dim versiona As Integer

        versiona = Val(Mid(MiVersion, 3, 3)) + 1
        version_a = Mid(MiVersion, 1, 2) & Format(versiona, "000")

        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)

        Depura("Actualizando versión " & MiVersion & " a " & version_a & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & version_a & ". Espere..."
        Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
        Application.DoEvents()
        'ACTUALIZAR

        If Iniciando7 Then
            On Error Resume Next
        End If

        MiVersion = version_a
        Sql("UPDATE VERSION SET VER = '" & version_a & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & version_a & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Adds fourteen numbered DECIMAL columns to the PRE table, then advances the version.
    ''' </summary>
    Sub Version_292_293()
        Dim Ds, Dr As DataSet
        Dim Rw As DataRow
        Dim OKU As Boolean

        Dim version_a As String

        Dim veraux As String
        Dim versiona As Integer

        versiona = Val(Mid(MiVersion, 3, 3)) + 1
        version_a = Mid(MiVersion, 1, 2) & Format(versiona, "000")

        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)

        Depura("Actualizando versión " & MiVersion & " a " & version_a & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & version_a & ". Espere..."
        Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
        Application.DoEvents()
        'ACTUALIZAR

        If Iniciando7 Then
            On Error Resume Next
        End If


        ' Each column is added by its own statement, numbered 01 to 14. DECIMAL is given without
        ' precision or scale, so the database defaults apply to all fourteen.
        Sql("ALTER TABLE PRE ADD PrpPre_01 DECIMAL", "", False, True)
        Sql("ALTER TABLE PRE ADD PrpPre_02 DECIMAL", "", False, True)
        Sql("ALTER TABLE PRE ADD PrpPre_03 DECIMAL", "", False, True)
        Sql("ALTER TABLE PRE ADD PrpPre_04 DECIMAL", "", False, True)
        Sql("ALTER TABLE PRE ADD PrpPre_05 DECIMAL", "", False, True)
        Sql("ALTER TABLE PRE ADD PrpPre_06 DECIMAL", "", False, True)
        Sql("ALTER TABLE PRE ADD PrpPre_07 DECIMAL", "", False, True)
        Sql("ALTER TABLE PRE ADD PrpPre_08 DECIMAL", "", False, True)
        Sql("ALTER TABLE PRE ADD PrpPre_09 DECIMAL", "", False, True)
        Sql("ALTER TABLE PRE ADD PrpPre_10 DECIMAL", "", False, True)
        Sql("ALTER TABLE PRE ADD PrpPre_11 DECIMAL", "", False, True)
        Sql("ALTER TABLE PRE ADD PrpPre_12 DECIMAL", "", False, True)
        Sql("ALTER TABLE PRE ADD PrpPre_13 DECIMAL", "", False, True)
        Sql("ALTER TABLE PRE ADD PrpPre_14 DECIMAL", "", False, True)

        MiVersion = version_a
        Sql("UPDATE VERSION SET VER = '" & version_a & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & version_a & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Seeds per-user preference rows in CFGPRE. For each user other than ADMIN, eight keys are
    ''' inserted with value N, each only if that user does not already have it.
    ''' </summary>
    Sub Version_291_292()
        Dim Ds, Dr As DataSet
        Dim Rw As DataRow
        Dim OKU As Boolean

        Dim version_a As String

        Dim veraux As String
        Dim versiona As Integer

        versiona = Val(Mid(MiVersion, 3, 3)) + 1
        version_a = Mid(MiVersion, 1, 2) & Format(versiona, "000")

        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)

        Depura("Actualizando versión " & MiVersion & " a " & version_a & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & version_a & ". Espere..."
        Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
        Application.DoEvents()
        'ACTUALIZAR

        If Iniciando7 Then
            On Error Resume Next
        End If


        Dim Ds2 As DataSet
        Dim Rw2 As DataRow

        ' ADMIN is filtered out by the query, so it receives none of the rows added in this step.
        Ds = Sel("SELECT CODUSU FROM USU WHERE CODUSU <> 'ADMIN'", "", "", False, False, "", "", False)
        For Each Rw In Ds.Tables(0).Rows

            ' Single quotes in the user code are doubled so it can sit inside the SQL literal. The
            ' query only asks whether a row for this user and this key already exists.
            Ds2 = Sel("SELECT USUCFGPRE FROM CFGPRE WHERE USUCFGPRE = '" & Replace(Rw(0) & "", "'", "''") & "' AND CLACFGPRE = 'TXT.M-CRC.UPCDRC.VISTXT'", "", "", False, False, "", "", False)
            ' A row is inserted only when the count is zero, which keeps a repeated run from
            ' creating duplicates for the same user and key.
            If Ds2.Tables(0).Rows.Count = 0 Then
                ' The row is built by New_row for CFGPRE, filled with user, key and value, passed
                ' through QuitarNulos and written by Graba. The same sequence is repeated for each
                ' of the eight keys.
                Rw2 = New_row("CFGPRE")
                Rw2("USUCFGPRE") = Rw(0)
                Rw2("CLACFGPRE") = "TXT.M-CRC.UPCDRC.VISTXT"
                Rw2("VALCFGPRE") = "N"
                QuitarNulos(Rw2, True, False, "")
                Graba("CFGPRE", Rw2, "A", "", False, "", "", "", "", "")
            End If

            ' The keys come in TXT and LBL pairs for four modules, CRC, CPC, CAC and CFC, and
            ' every one gets the value N.
            Ds2 = Sel("SELECT USUCFGPRE FROM CFGPRE WHERE USUCFGPRE = '" & Replace(Rw(0) & "", "'", "''") & "' AND CLACFGPRE = 'LBL.M-CRC.UPCDRC.VISLBL'", "", "", False, False, "", "", False)
            If Ds2.Tables(0).Rows.Count = 0 Then
                Rw2 = New_row("CFGPRE")
                Rw2("USUCFGPRE") = Rw(0)
                Rw2("CLACFGPRE") = "LBL.M-CRC.UPCDRC.VISLBL"
                Rw2("VALCFGPRE") = "N"
                QuitarNulos(Rw2, True, False, "")
                Graba("CFGPRE", Rw2, "A", "", False, "", "", "", "", "")
            End If

            Ds2 = Sel("SELECT USUCFGPRE FROM CFGPRE WHERE USUCFGPRE = '" & Replace(Rw(0) & "", "'", "''") & "' AND CLACFGPRE = 'TXT.M-CPC.UPCDPC.VISTXT'", "", "", False, False, "", "", False)
            If Ds2.Tables(0).Rows.Count = 0 Then
                Rw2 = New_row("CFGPRE")
                Rw2("USUCFGPRE") = Rw(0)
                Rw2("CLACFGPRE") = "TXT.M-CPC.UPCDPC.VISTXT"
                Rw2("VALCFGPRE") = "N"
                QuitarNulos(Rw2, True, False, "")
                Graba("CFGPRE", Rw2, "A", "", False, "", "", "", "", "")
            End If

            Ds2 = Sel("SELECT USUCFGPRE FROM CFGPRE WHERE USUCFGPRE = '" & Replace(Rw(0) & "", "'", "''") & "' AND CLACFGPRE = 'LBL.M-CPC.UPCDPC.VISLBL'", "", "", False, False, "", "", False)
            If Ds2.Tables(0).Rows.Count = 0 Then
                Rw2 = New_row("CFGPRE")
                Rw2("USUCFGPRE") = Rw(0)
                Rw2("CLACFGPRE") = "LBL.M-CPC.UPCDPC.VISLBL"
                Rw2("VALCFGPRE") = "N"
                QuitarNulos(Rw2, True, False, "")
                Graba("CFGPRE", Rw2, "A", "", False, "", "", "", "", "")
            End If

            Ds2 = Sel("SELECT USUCFGPRE FROM CFGPRE WHERE USUCFGPRE = '" & Replace(Rw(0) & "", "'", "''") & "' AND CLACFGPRE = 'TXT.M-CAC.UPCDAC.VISTXT'", "", "", False, False, "", "", False)
            If Ds2.Tables(0).Rows.Count = 0 Then
                Rw2 = New_row("CFGPRE")
                Rw2("USUCFGPRE") = Rw(0)
                Rw2("CLACFGPRE") = "TXT.M-CAC.UPCDAC.VISTXT"
                Rw2("VALCFGPRE") = "N"
                QuitarNulos(Rw2, True, False, "")
                Graba("CFGPRE", Rw2, "A", "", False, "", "", "", "", "")
            End If

            Ds2 = Sel("SELECT USUCFGPRE FROM CFGPRE WHERE USUCFGPRE = '" & Replace(Rw(0) & "", "'", "''") & "' AND CLACFGPRE = 'LBL.M-CAC.UPCDAC.VISLBL'", "", "", False, False, "", "", False)
            If Ds2.Tables(0).Rows.Count = 0 Then
                Rw2 = New_row("CFGPRE")
                Rw2("USUCFGPRE") = Rw(0)
                Rw2("CLACFGPRE") = "LBL.M-CAC.UPCDAC.VISLBL"
                Rw2("VALCFGPRE") = "N"
                QuitarNulos(Rw2, True, False, "")
                Graba("CFGPRE", Rw2, "A", "", False, "", "", "", "", "")
            End If

            ' To add another key, copy one of these blocks and change the key in both the query
            ' and the new row, or the existence check and the insert will disagree.
            Ds2 = Sel("SELECT USUCFGPRE FROM CFGPRE WHERE USUCFGPRE = '" & Replace(Rw(0) & "", "'", "''") & "' AND CLACFGPRE = 'TXT.M-CFC.UPCDFC.VISTXT'", "", "", False, False, "", "", False)
            If Ds2.Tables(0).Rows.Count = 0 Then
                Rw2 = New_row("CFGPRE")
                Rw2("USUCFGPRE") = Rw(0)
                Rw2("CLACFGPRE") = "TXT.M-CFC.UPCDFC.VISTXT"
                Rw2("VALCFGPRE") = "N"
                QuitarNulos(Rw2, True, False, "")
                Graba("CFGPRE", Rw2, "A", "", False, "", "", "", "", "")
            End If

            Ds2 = Sel("SELECT USUCFGPRE FROM CFGPRE WHERE USUCFGPRE = '" & Replace(Rw(0) & "", "'", "''") & "' AND CLACFGPRE = 'LBL.M-CFC.UPCDFC.VISLBL'", "", "", False, False, "", "", False)
            If Ds2.Tables(0).Rows.Count = 0 Then
                Rw2 = New_row("CFGPRE")
                Rw2("USUCFGPRE") = Rw(0)
                Rw2("CLACFGPRE") = "LBL.M-CFC.UPCDFC.VISLBL"
                Rw2("VALCFGPRE") = "N"
                QuitarNulos(Rw2, True, False, "")
                Graba("CFGPRE", Rw2, "A", "", False, "", "", "", "", "")
            End If

        Next Rw

        ' The version is recorded once, after the loop, so the step still advances when the query
        ' returns no users.
        MiVersion = version_a
        Sql("UPDATE VERSION SET VER = '" & version_a & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & version_a & " actualizada"
        Application.DoEvents()
    End Sub


End Class
