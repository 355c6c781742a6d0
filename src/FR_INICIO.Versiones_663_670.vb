' Each method moves the database up one version step, from 663 through 670, and they must run in
' ascending order, because each one works out its target from MiVersion as the previous step left
' it. Every step follows the same sequence: work out the next version string, mark the VERSION
' table with an 'X' before the current version, log and show progress, apply its schema or data
' changes, then store the new version in the table and in MiVersion. Only the changes in the
' middle differ between methods.
Imports System
Imports System.Runtime
Imports System.Data
Imports System.Data.SqlClient
Imports System.Math
Imports System.Management

Partial Public Class FR_INICIO
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Removes numbering series from eight series tables when their matching ACU counter row is
    ''' missing or holds zero. The table prefix goes into the lookup text, and the third character
    ''' of each series code goes after it.
    ''' </summary>
    Public Sub Version_669_670()
        'ver 669   -->   ver 670
        Dim MiNumero As Integer
        Dim MiNueva As String
        ' The version is read as a two-character prefix plus a three-digit number. For example,
        ' "AB669" gives 669 + 1 = 670, so MiNueva becomes "AB670". Format with "000" keeps the
        ' number at three digits.
        MiNumero = Val(Mid(MiVersion, 3, 3)) + 1
        MiNueva = Mid(MiVersion, 1, 2) & Format(MiNumero, "000")
        ' From here until the final UPDATE, VER holds 'X' plus the old version, so a step that
        ' stops partway leaves that mark in the table.
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & MiNueva & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiNueva & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        ' Errors are skipped only when Iniciando7 is set. Otherwise a failing statement leaves the
        ' method with VER still marked and MiVersion unchanged.
        If Iniciando7 Then On Error Resume Next
        Dim miDs As DataSet
        Dim miDr As DataRow
        Dim VarSerCrc As Boolean
        ' Each SERCRC code is matched to ACU by its third character. For example, code "R07" looks
        ' up DESACU 'SERIE-CRC-7'. A code shorter than three characters gives an empty character,
        ' so the lookup text is 'SERIE-CRC-'.
        miDs = Sel("SELECT * FROM SERCRC", "", "", False, False, "", "", False)
        For Each miDr In miDs.Tables(0).Rows
            Dim iDsx As DataSet
            iDsx = Sel("SELECT * FROM ACU WHERE DESACU = 'SERIE-CRC-" & Replace(Mid(miDr("CODSERCRC"), 3, 1), "'", "''") & "'", "", "", False, False, "", "", False)
            VarSerCrc = True
            ' A series is kept only when a matching ACU row exists and its NUMACU is nonzero. Only
            ' the first returned row is checked, and the nested If reads NUMACU only after the row
            ' count shows a row exists.
            If iDsx.Tables(0).Rows.Count <> 0 Then If iDsx.Tables(0).Rows(0)("NUMACU") <> 0 Then VarSerCrc = False
            If VarSerCrc Then
                ' The full code is quoted here, with any single quotes doubled, while the lookup
                ' above used only one character of it.
                Sql("DELETE FROM SERCRC WHERE CODSERCRC = '" & Replace(CStr(miDr("CODSERCRC")), "'", "''") & "'", "", False, True)
            End If
        Next
        ' The same keep-or-delete rule is applied to SERCPC, using the 'SERIE-CPC-' prefix.
        miDs = Sel("SELECT * FROM SERCPC", "", "", False, False, "", "", False)
        For Each miDr In miDs.Tables(0).Rows
            Dim iDsx As DataSet
            iDsx = Sel("SELECT * FROM ACU WHERE DESACU = 'SERIE-CPC-" & Replace(Mid(miDr("CODSERCPC"), 3, 1), "'", "''") & "'", "", "", False, False, "", "", False)
            VarSerCrc = True
            If iDsx.Tables(0).Rows.Count <> 0 Then If iDsx.Tables(0).Rows(0)("NUMACU") <> 0 Then VarSerCrc = False
            If VarSerCrc Then
                Sql("DELETE FROM SERCPC WHERE CODSERCPC = '" & Replace(CStr(miDr("CODSERCPC")), "'", "''") & "'", "", False, True)
            End If
        Next
        ' The same rule for SERCAC, using the 'SERIE-CAC-' prefix.
        miDs = Sel("SELECT * FROM SERCAC", "", "", False, False, "", "", False)
        For Each miDr In miDs.Tables(0).Rows
            Dim iDsx As DataSet
            iDsx = Sel("SELECT * FROM ACU WHERE DESACU = 'SERIE-CAC-" & Replace(Mid(miDr("CODSERCAC"), 3, 1), "'", "''") & "'", "", "", False, False, "", "", False)
            VarSerCrc = True
            If iDsx.Tables(0).Rows.Count <> 0 Then If iDsx.Tables(0).Rows(0)("NUMACU") <> 0 Then VarSerCrc = False
            If VarSerCrc Then
                Sql("DELETE FROM SERCAC WHERE CODSERCAC = '" & Replace(CStr(miDr("CODSERCAC")), "'", "''") & "'", "", False, True)
            End If
        Next
        ' The same rule for SERCFC, using the 'SERIE-CFC-' prefix.
        miDs = Sel("SELECT * FROM SERCFC", "", "", False, False, "", "", False)
        For Each miDr In miDs.Tables(0).Rows
            Dim iDsx As DataSet
            iDsx = Sel("SELECT * FROM ACU WHERE DESACU = 'SERIE-CFC-" & Replace(Mid(miDr("CODSERCFC"), 3, 1), "'", "''") & "'", "", "", False, False, "", "", False)
            VarSerCrc = True
            If iDsx.Tables(0).Rows.Count <> 0 Then If iDsx.Tables(0).Rows(0)("NUMACU") <> 0 Then VarSerCrc = False
            If VarSerCrc Then
                Sql("DELETE FROM SERCFC WHERE CODSERCFC = '" & Replace(CStr(miDr("CODSERCFC")), "'", "''") & "'", "", False, True)
            End If
        Next
        ' The same rule for SERCRP, using the 'SERIE-CRP-' prefix.
        miDs = Sel("SELECT * FROM SERCRP", "", "", False, False, "", "", False)
        For Each miDr In miDs.Tables(0).Rows
            Dim iDsx As DataSet
            iDsx = Sel("SELECT * FROM ACU WHERE DESACU = 'SERIE-CRP-" & Replace(Mid(miDr("CODSERCRP"), 3, 1), "'", "''") & "'", "", "", False, False, "", "", False)
            VarSerCrc = True
            If iDsx.Tables(0).Rows.Count <> 0 Then If iDsx.Tables(0).Rows(0)("NUMACU") <> 0 Then VarSerCrc = False
            If VarSerCrc Then
                Sql("DELETE FROM SERCRP WHERE CODSERCRP = '" & Replace(CStr(miDr("CODSERCRP")), "'", "''") & "'", "", False, True)
            End If
        Next
        ' The same rule for SERCPP, using the 'SERIE-CPP-' prefix.
        miDs = Sel("SELECT * FROM SERCPP", "", "", False, False, "", "", False)
        For Each miDr In miDs.Tables(0).Rows
            Dim iDsx As DataSet
            iDsx = Sel("SELECT * FROM ACU WHERE DESACU = 'SERIE-CPP-" & Replace(Mid(miDr("CODSERCPP"), 3, 1), "'", "''") & "'", "", "", False, False, "", "", False)
            VarSerCrc = True
            If iDsx.Tables(0).Rows.Count <> 0 Then If iDsx.Tables(0).Rows(0)("NUMACU") <> 0 Then VarSerCrc = False
            If VarSerCrc Then
                Sql("DELETE FROM SERCPP WHERE CODSERCPP = '" & Replace(CStr(miDr("CODSERCPP")), "'", "''") & "'", "", False, True)
            End If
        Next
        ' The same rule for SERCAP, using the 'SERIE-CAP-' prefix.
        miDs = Sel("SELECT * FROM SERCAP", "", "", False, False, "", "", False)
        For Each miDr In miDs.Tables(0).Rows
            Dim iDsx As DataSet
            iDsx = Sel("SELECT * FROM ACU WHERE DESACU = 'SERIE-CAP-" & Replace(Mid(miDr("CODSERCAP"), 3, 1), "'", "''") & "'", "", "", False, False, "", "", False)
            VarSerCrc = True
            If iDsx.Tables(0).Rows.Count <> 0 Then If iDsx.Tables(0).Rows(0)("NUMACU") <> 0 Then VarSerCrc = False
            If VarSerCrc Then
                Sql("DELETE FROM SERCAP WHERE CODSERCAP = '" & Replace(CStr(miDr("CODSERCAP")), "'", "''") & "'", "", False, True)
            End If
        Next
        ' The same rule for SERCFP, except for the exception checked below.
        miDs = Sel("SELECT * FROM SERCFP", "", "", False, False, "", "", False)
        For Each miDr In miDs.Tables(0).Rows
            Dim iDsx As DataSet
            iDsx = Sel("SELECT * FROM ACU WHERE DESACU = 'SERIE-CFP-" & Replace(Mid(miDr("CODSERCFP"), 3, 1), "'", "''") & "'", "", "", False, False, "", "", False)
            VarSerCrc = True
            If iDsx.Tables(0).Rows.Count <> 0 Then If iDsx.Tables(0).Rows(0)("NUMACU") <> 0 Then VarSerCrc = False
            ' The series coded "FAG" is always kept, even when its ACU counter is missing or zero.
            ' This check runs after the counter check so it can override it.
            If miDr("CODSERCFP") = "FAG" Then VarSerCrc = False
            If VarSerCrc Then
                Sql("DELETE FROM SERCFP WHERE CODSERCFP = '" & Replace(CStr(miDr("CODSERCFP")), "'", "''") & "'", "", False, True)
            End If
        Next
        ' MiVersion is updated before the next step runs, because that step builds its own target
        ' from it.
        MiVersion = MiNueva
        Sql("UPDATE VERSION SET VER = '" & MiNueva & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & MiNueva & " actualizada"
        Application.DoEvents()
    End Sub
    ''' <summary>
    ''' Adds the DIPART column to ART.
    ''' </summary>
    Public Sub Version_668_669()
        'Ver 668   -->   Ver 669
        Dim MiNumero As Integer
        Dim MiNueva As String
        MiNumero = Val(Mid(MiVersion, 3, 3)) + 1
        MiNueva = Mid(MiVersion, 1, 2) & Format(MiNumero, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & MiNueva & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiNueva & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next
        ' On SQL Server, NOT NULL DEFAULT 1 fills existing rows with 1. The other branch adds a
        ' nullable column without a default, so existing rows there keep null.
        If SqlServer Then
           Sql(Arregla_Sql("ALTER TABLE ART ADD DIPART INTEGER NOT NULL DEFAULT 1"), "", False, True)
        Else
           Sql(Arregla_Sql("ALTER TABLE ART ADD DIPART INTEGER"), "", False, True)
        End If
        MiVersion = MiNueva
        Sql("UPDATE VERSION SET VER = '" & MiNueva & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & MiNueva & " actualizada"
        Application.DoEvents()
    End Sub
    ''' <summary>
    ''' Adds SRECCO, NRECCO and the VD0CCO to VD2CCO columns to CCO, and adds TACMAQ to MAQ.
    ''' </summary>
    Public Sub Version_667_668()
        'Ver 667   -->   Ver 668
        Dim MiNumero As Integer
        Dim MiNueva As String
        MiNumero = Val(Mid(MiVersion, 3, 3)) + 1
        MiNueva = Mid(MiVersion, 1, 2) & Format(MiNumero, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & MiNueva & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiNueva & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next
        ' On SQL Server the new columns are NOT NULL with defaults: empty text for SRECCO and
        ' NRECCO, 'N' for TACMAQ. In the other branch they are nullable with no default.
        If SqlServer Then
           Sql(Arregla_Sql("ALTER TABLE CCO ADD SRECCO VARCHAR(30) NOT NULL DEFAULT ''"), "", False, True)
           Sql(Arregla_Sql("ALTER TABLE CCO ADD NRECCO VARCHAR(30) NOT NULL DEFAULT ''"), "", False, True)
           Sql(Arregla_Sql("ALTER TABLE MAQ ADD TACMAQ CHAR(1) NOT NULL DEFAULT 'N'"), "", False, True)
        Else
           Sql(Arregla_Sql("ALTER TABLE CCO ADD SRECCO VARCHAR(30)"), "", False, True)
           Sql(Arregla_Sql("ALTER TABLE CCO ADD NRECCO VARCHAR(30)"), "", False, True)
           Sql(Arregla_Sql("ALTER TABLE MAQ ADD TACMAQ CHAR(1)"), "", False, True)
        End If
        'Modificar tabla añadir campo VD0CCO
        Sql(Arregla_Sql("ALTER TABLE CCO ADD VD0CCO CHAR(3)"), "", False, True)
        ' VD1CCO and VD2CCO are added the same way on both engines, as nullable columns with no
        ' default.
        Sql(Arregla_Sql("ALTER TABLE CCO ADD VD1CCO CHAR(1)"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE CCO ADD VD2CCO INTEGER"), "", False, True)
        MiVersion = MiNueva
        Sql("UPDATE VERSION SET VER = '" & MiNueva & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & MiNueva & " actualizada"
        Application.DoEvents()
    End Sub
    ''' <summary>
    ''' Adds the nullable EMAENV and WEBENV text columns to ENV, the same on both engines.
    ''' </summary>
    Public Sub Version_666_667()
        'Ver 666   -->   Ver 667
        Dim MiNumero As Integer
        Dim MiNueva As String
        MiNumero = Val(Mid(MiVersion, 3, 3)) + 1
        MiNueva = Mid(MiVersion, 1, 2) & Format(MiNumero, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & MiNueva & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiNueva & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next
        Sql(Arregla_Sql("ALTER TABLE ENV ADD EMAENV VARCHAR(50)"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE ENV ADD WEBENV VARCHAR(50)"), "", False, True)
        MiVersion = MiNueva
        Sql("UPDATE VERSION SET VER = '" & MiNueva & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & MiNueva & " actualizada"
        Application.DoEvents()
    End Sub
    ''' <summary>
    ''' Adds the nullable date column FECEMICFP to CFP.
    ''' </summary>
    Public Sub Version_665_666()
        'Ver 665   -->   Ver 666
        Dim MiNumero As Integer
        Dim MiNueva As String
        MiNumero = Val(Mid(MiVersion, 3, 3)) + 1
        MiNueva = Mid(MiVersion, 1, 2) & Format(MiNumero, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & MiNueva & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiNueva & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next
        Sql(Arregla_Sql("ALTER TABLE CFP ADD FECEMICFP DATE"), "", False, True)
        MiVersion = MiNueva
        Sql("UPDATE VERSION SET VER = '" & MiNueva & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & MiNueva & " actualizada"
        Application.DoEvents()
    End Sub
    ''' <summary>
    ''' Sets UNICAJPART to 1 wherever it is null or zero, then on SQL Server adds a foreign key from
    ''' DCOR to DCO.
    ''' </summary>
    Public Sub Version_664_665()
        'Ver 664   -->   Ver 665
        Dim MiNumero As Integer
        Dim MiNueva As String
        MiNumero = Val(Mid(MiVersion, 3, 3)) + 1
        MiNueva = Mid(MiVersion, 1, 2) & Format(MiNumero, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & MiNueva & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiNueva & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next
        ' Both branches select the same rows, null or 0. The first uses ISNULL, which is SQL
        ' Server syntax, and the second spells the condition out.
        If SqlServer Then
           Sql("UPDATE ART SET UNICAJPART = 1 WHERE ISNULL(UNICAJPART,0) = 0", "", False, True)
        Else
           Sql("UPDATE ART SET UNICAJPART = 1 WHERE UNICAJPART IS NULL OR UNICAJPART = 0", "", False, True)
        End If
        If SqlServer Then
            ' The OBJECT_ID test skips adding the constraint if it already exists, so running this
            ' step again does not fail here. WITH NOCHECK adds the key without checking existing
            ' DCOR rows, and NO ACTION blocks deletes and updates on DCO that would leave DCOR
            ' rows without a match. The CCODESDCOR/FASDESDCOR pair references the DCO pair
            ' CCODCO/FASDCO.
            Sql("IF OBJECT_ID('FK_DCOR_DCO','F') IS NULL " &
                      "ALTER TABLE DCOR WITH NOCHECK " &
                      "ADD CONSTRAINT FK_DCOR_DCO " &
                          "FOREIGN KEY (CCODESDCOR,FASDESDCOR) " &
                          "REFERENCES DCO (CCODCO,FASDCO)" &
                            "       ON DELETE NO ACTION " &
                            "ON UPDATE NO ACTION ", "", False, True)
        End If
        MiVersion = MiNueva
        Sql("UPDATE VERSION SET VER = '" & MiNueva & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & MiNueva & " actualizada"
        Application.DoEvents()
    End Sub
    ''' <summary>
    ''' Adds the print flag IMPFACCLI to CLI and sets it to 'S' for every client.
    ''' </summary>
    Public Sub Version_663_664()
        'Ver 663   -->   Ver 664
        Dim MiNumero As Integer
        Dim MiNueva As String
        MiNumero = Val(Mid(MiVersion, 3, 3)) + 1
        MiNueva = Mid(MiVersion, 1, 2) & Format(MiNumero, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & MiNueva & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiNueva & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next
        ' Only the SQL Server branch gives the column a default of 'S'. The other branch leaves
        ' existing rows null.
        If SqlServer Then
           Sql(Arregla_Sql("ALTER TABLE CLI ADD IMPFACCLI CHAR(1) NOT NULL DEFAULT 'S'"), "", False, True)
        Else
           Sql(Arregla_Sql("ALTER TABLE CLI ADD IMPFACCLI CHAR(1)"), "", False, True)
        End If
        ' This runs on both engines, so every existing client ends with 'S' whatever the branch
        ' above did.
        Sql("UPDATE CLI SET IMPFACCLI = 'S'", "", False, True)
        MiVersion = MiNueva
        Sql("UPDATE VERSION SET VER = '" & MiNueva & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & MiNueva & " actualizada"
        Application.DoEvents()
    End Sub
End Class
