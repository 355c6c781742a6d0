' Applies a chain of one-step database upgrades, each taking the stored version up by one (1163 to
' 1174 in the method names). Every method follows the same sequence: derive the next version from
' MiVersion, mark the VERSION row with an X prefix, log through Depura and show progress in
' Abriendo, run its ALTER, INSERT or CREATE statements through Sql, sometimes rebuild views with
' Version8.Views, then store the new version in MiVersion and in the VERSION table. Each method
' increments whatever MiVersion holds without checking it, so the versions in the method names
' only hold when the methods run in ascending order. Later steps rely on earlier ones: the view
' created in Version_1173_1174 reads the VF columns added to CFC by Version_1163_1164 and to CAC
' by Version_1171_1172, and Version_1172_1173 drops the LABCODE column added by Version_1171_1172.
Partial Public Class FR_INICIO
    Inherits System.Windows.Forms.Form

    Public Sub Version_1173_1174()
        Dim NvaVer As String
        Dim Nve As Integer

        ' Takes the four characters after the two-character prefix as the number; for example, a
        ' MiVersion of '011173' gives Val('1173') + 1 = 1174. Val stops at the first non-numeric
        ' character and returns 0 when there are no digits, so a malformed value would yield 1.
        Nve = Val(Mid(MiVersion, 3, 4)) + 1

        ' Keeps the prefix and pads the number back to four digits, so '01' & '1174' gives
        ' '011174'. A number above 9999 would come out with five digits and lengthen the string.
        NvaVer = Mid(MiVersion, 1, 2) & Format(Nve, "0000")

        ' Marks the stored version with a leading X while the step runs. If the step stops before
        ' the final UPDATE, the table keeps this marked value rather than either the old or the
        ' new version.
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & NvaVer & " " & Datos_Catalogo_Usuario, False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & NvaVer & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        ' Only when Iniciando7 is set are errors skipped for the rest of this method, for example
        ' an ALTER that adds a column which already exists. Otherwise an error raised here ends
        ' the method before the new version is written.
        If Iniciando7 Then
            On Error Resume Next
        End If

        Dim Vai As String = "VI_VF" 'Las vistas para el informe de VF
        ' The view is dropped only when SYSOBJECTS lists a view of that name, so the CREATE below
        ' also works on a database where the view already exists.
        Sql("IF EXISTS (SELECT NAME FROM SYSOBJECTS WHERE NAME = '" & Vai & "' AND TYPE = 'V') DROP VIEW " & Vai, "", False, True)
        ' Stacks the CFC rows whose VD0CFC is not TIC (ISNULL keeps rows where it is null) with
        ' the CAC rows whose DOCCAC is TIC. FIC tags each row with its source table, and the
        ' columns are renamed to shared names so both halves of the UNION ALL line up.
        Sql("CREATE VIEW " & Vai & " WITH ENCRYPTION AS SELECT 'CFC' AS FIC, DOCCFC AS DOC, TIPCFC AS TIP, NUMCFC AS NUM, VFHUECFC AS VFHUE, VFHANTCFC AS VFANT, VFESTCFC AS VFEST, FECCFC AS FEC, HORCFC AS HOR, CLICFC AS CLI, IIVCFC AS IIV, TOTCFC AS TOT FROM CFC WHERE ISNULL(VD0CFC,'') <> 'TIC' UNION ALL SELECT 'CAC' AS FIC, DOCCAC AS DOC, TIPCAC AS TIP, NUMCAC AS NUM, VFHUECAC AS VFHUE, VFHANTCAC AS VFANT, VFESTCAC AS VFEST, FECCAC AS FEC, HORCAC AS HOR, CLICAC AS CLI, IIVCAC AS IIV, TOTCAC AS TOT FROM CAC WHERE DOCCAC = 'TIC' ", "", False, True)
        ' MiVersion is advanced before the final UPDATE, so the next step builds on the new value
        ' even if that write is skipped under Resume Next.
        MiVersion = NvaVer
        Sql("UPDATE VERSION SET VER = '" & NvaVer & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & NvaVer & " actualizada"
        Application.DoEvents()
    End Sub

    Public Sub Version_1172_1173()
        Dim NvaVer As String
        Dim Nve As Integer

        Nve = Val(Mid(MiVersion, 3, 4)) + 1

        NvaVer = Mid(MiVersion, 1, 2) & Format(Nve, "0000")

        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & NvaVer & " " & Datos_Catalogo_Usuario, False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & NvaVer & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then
            On Error Resume Next
        End If

        ' PARCHE PUBLICADO EL 13/09/2023
        Sql(Arregla_Sql("ALTER TABLE MODE DROP COLUMN LABCODE"), "", False, True)
        ' Together with the DROP above, this replaces the LABCODE column added by
        ' Version_1171_1172 with LABCODMODE. Values held in LABCODE are not copied into the new
        ' column.
        Sql(Arregla_Sql("ALTER TABLE MODE ADD LABCODMODE VARCHAR(5)"), "", False, True)

        ' Views are rebuilt only when MODE holds at least one row. The COUNT(*) result is read
        ' from the first cell of the first table and converted with CInt.
        If CInt(Sel("SELECT COUNT(*) FROM MODE", "", "", False, False, "", "", False).Tables(0).Rows(0).Item(0)) > 0 Then Version8.Views()
        MiVersion = NvaVer
        Sql("UPDATE VERSION SET VER = '" & NvaVer & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & NvaVer & " actualizada"
        Application.DoEvents()
    End Sub

    Public Sub Version_1171_1172()
        Dim NvaVer As String
        Dim Nve As Integer

        Nve = Val(Mid(MiVersion, 3, 4)) + 1

        NvaVer = Mid(MiVersion, 1, 2) & Format(Nve, "0000")

        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & NvaVer & " " & Datos_Catalogo_Usuario, False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & NvaVer & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then
            On Error Resume Next
        End If

        ' PARCHE PUBLICADO EL 02/02/2023
        Sql(Arregla_Sql("ALTER TABLE CORTC ADD IMSONCORTC CHAR(1)"), "", False, True)
        ' Each column is added by its own statement, so under Resume Next a column that already
        ' exists fails on its own and the remaining ALTERs in this method still run.
        Sql(Arregla_Sql("ALTER TABLE CORTC ADD IMFECCORTC DATETIME"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE CORTC ADD IMUSUCORTC CHAR(10)"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE CORTC ADD IMHORCORTC DECIMAL"), "", False, True)

        Sql(Arregla_Sql("ALTER TABLE DIEMODE ADD REFDIEMODE VARCHAR(30)"), "", False, True)

        Sql(Arregla_Sql("ALTER TABLE MODE ADD BLQEANMODE CHAR(1)"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE MODE ADD LABCODE VARCHAR(5)"), "", False, True)

        ' Gives CAC the same four VF columns that CFC received in Version_1163_1164; the view in
        ' Version_1173_1174 reads both sets under common names.
        Sql(Arregla_Sql("ALTER TABLE CAC ADD VFQRCAC IMAGE"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE CAC ADD VFHUECAC CHAR(64)"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE CAC ADD VFHANTCAC CHAR(64)"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE CAC ADD VFESTCAC CHAR(2)"), "", False, True)

        Sql(Arregla_Sql("ALTER TABLE USU ADD BLQUSU CHAR(1)"), "", False, True)
        ' Unlike several other steps, this one rebuilds views with no condition, after all of its
        ' columns are in place.
        Version8.Views()
        MiVersion = NvaVer
        Sql("UPDATE VERSION SET VER = '" & NvaVer & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & NvaVer & " actualizada"
        Application.DoEvents()
    End Sub


    Public Sub Version_1170_1171()
        Dim NvaVer As String
        Dim Nve As Integer

        Nve = Val(Mid(MiVersion, 3, 4)) + 1

        NvaVer = Mid(MiVersion, 1, 2) & Format(Nve, "0000")

        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & NvaVer & " " & Datos_Catalogo_Usuario, False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & NvaVer & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then
            On Error Resume Next
        End If

        ' ---------------------------------
        ' PARCHE LOCALIZADO EN UN CLIENTE
        ' ---------------------------------

        Dim NumSer As Short
        ' Format with '00' does not shorten three-digit numbers, so the loop adds 100 columns,
        ' U100ARTCLR through U199ARTCLR. These statements are passed to Sql directly, without
        ' Arregla_Sql.
        For NumSer = 100 To 199
            Sql("ALTER TABLE ARTCLR ADD U" & Format(NumSer, "00") & "ARTCLR VARCHAR(6)", "", False, True)
        Next
        ' Views are rebuilt only when Empresa returns true for the key TYCLOYBE.
        If Empresa("TYCLOYBE") Then Version8.Views()
        MiVersion = NvaVer
        Sql("UPDATE VERSION SET VER = '" & NvaVer & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & NvaVer & " actualizada"
        Application.DoEvents()
    End Sub

    Public Sub Version_1169_1170()
        Dim NvaVer As String
        Dim Nve As Integer

        Nve = Val(Mid(MiVersion, 3, 4)) + 1

        NvaVer = Mid(MiVersion, 1, 2) & Format(Nve, "0000")

        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & NvaVer & " " & Datos_Catalogo_Usuario, False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & NvaVer & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then
            On Error Resume Next
        End If

        ' ---------------------------------
        ' PARCHE LOCALIZADO EN UN CLIENTE
        ' ---------------------------------
        Dim NumSer As Short
        ' Same loop as in Version_1170_1171 but with prefix C and VARCHAR(15), adding C100ARTCLR
        ' through C199ARTCLR.
        For NumSer = 100 To 199
            Sql("ALTER TABLE ARTCLR ADD C" & Format(NumSer, "00") & "ARTCLR VARCHAR(15)", "", False, True)
        Next
        ' Uses the same Empresa condition as the previous step before rebuilding views.
        If Empresa("TYCLOYBE") Then Version8.Views()
        MiVersion = NvaVer
        Sql("UPDATE VERSION SET VER = '" & NvaVer & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & NvaVer & " actualizada"
        Application.DoEvents()
    End Sub

    Public Sub Version_1168_1169()
        Dim NvaVer As String
        Dim Nve As Integer

        Nve = Val(Mid(MiVersion, 3, 4)) + 1

        NvaVer = Mid(MiVersion, 1, 2) & Format(Nve, "0000")

        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & NvaVer & " " & Datos_Catalogo_Usuario, False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & NvaVer & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then
            On Error Resume Next
        End If

        ' ---------------------------------
        ' PARCHE LOCALIZADO EN UN CLIENTE
        ' ---------------------------------

        Dim T As DataSet = Sel("SELECT * FROM DFP WHERE 1=0", "", "", False, False, "", "", False)
        ' The WHERE 1=0 query above returns no rows but still carries the table's column list, so
        ' IndexOf tells whether F_PESBDFP exists (it returns -1 when the column is absent).
        ' F_ORIDFP is added only when it is present.
        If T.Tables(0).Columns.IndexOf("F_PESBDFP") <> -1 Then
            Sql("ALTER TABLE DFP ADD F_ORIDFP VARCHAR(50)", "", False, True)
            ' The view rebuild here also requires SqlServer to be true; when the F_PESBDFP column
            ' is missing, this step changes nothing but the version.
            If SqlServer Then Version8.Views()
        End If
        MiVersion = NvaVer
        Sql("UPDATE VERSION SET VER = '" & NvaVer & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & NvaVer & " actualizada"
        Application.DoEvents()
    End Sub

    Public Sub Version_1167_1168()
        Dim NvaVer As String
        Dim Nve As Integer

        Nve = Val(Mid(MiVersion, 3, 4)) + 1

        NvaVer = Mid(MiVersion, 1, 2) & Format(Nve, "0000")

        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & NvaVer & " " & Datos_Catalogo_Usuario, False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & NvaVer & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then
            On Error Resume Next
        End If

        ' ---------------------------------
        ' PARCHE LOCALIZADO EN UN CLIENTE
        ' ---------------------------------

        Sql(Arregla_Sql("ALTER TABLE CFA ADD CODDF1CFA VARCHAR(15)"), "", False, True)
        ' Follows the CFA column above with a USU column on each of DF1 and DF2; views are then
        ' rebuilt whatever the tables contain.
        Sql(Arregla_Sql("ALTER TABLE DF1 ADD USUDF1 CHAR(10)"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE DF2 ADD USUDF2 CHAR(10)"), "", False, True)
        Version8.Views()
        MiVersion = NvaVer
        Sql("UPDATE VERSION SET VER = '" & NvaVer & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & NvaVer & " actualizada"
        Application.DoEvents()
    End Sub

    Public Sub Version_1166_1167()
        Dim NvaVer As String
        Dim Nve As Integer

        Nve = Val(Mid(MiVersion, 3, 4)) + 1

        NvaVer = Mid(MiVersion, 1, 2) & Format(Nve, "0000")

        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & NvaVer & " " & Datos_Catalogo_Usuario, False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & NvaVer & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then
            On Error Resume Next
        End If

        ' ---------------------------------
        ' PARCHE LOCALIZADO EN UN CLIENTE
        ' ---------------------------------

        Sql("INSERT INTO PAR (CODPAR,VALPAR,NOMPAR,USUPAR,CATPAR) VALUES ('CE5', '" & Replace(Par("CE1"), "'", "''") & "', 'Cuenta para el recargo de equivalencia tipo 5', 'XTODOS', 'CIVA')", "", False, True)
        ' Seeds the new parameters CE5 and CE6 with the current value of CE1, and CG5 and CG6 with
        ' the value of CC1. Single quotes are doubled so each value stays inside its SQL literal;
        ' for example, a'b becomes a''b.
        Sql("INSERT INTO PAR (CODPAR,VALPAR,NOMPAR,USUPAR,CATPAR) VALUES ('CE6', '" & Replace(Par("CE1"), "'", "''") & "', 'Cuenta para el recargo de equivalencia tipo 6', 'XTODOS', 'CIVA')", "", False, True)
        Sql("INSERT INTO PAR (CODPAR,VALPAR,NOMPAR,USUPAR,CATPAR) VALUES ('CG5', '" & Replace(Par("CC1"), "'", "''") & "', 'Cuenta para el Recargo soportado tipo 5', 'XTODOS', 'CIVA')", "", False, True)
        Sql("INSERT INTO PAR (CODPAR,VALPAR,NOMPAR,USUPAR,CATPAR) VALUES ('CG6', '" & Replace(Par("CC1"), "'", "''") & "', 'Cuenta para el Recargo soportado tipo 6', 'XTODOS', 'CIVA')", "", False, True)

        ' This step only adds PAR rows and does not rebuild views.
        MiVersion = NvaVer
        Sql("UPDATE VERSION SET VER = '" & NvaVer & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & NvaVer & " actualizada"
        Application.DoEvents()
    End Sub

    Public Sub Version_1165_1166()
        Dim NvaVer As String
        Dim Nve As Integer

        Nve = Val(Mid(MiVersion, 3, 4)) + 1

        NvaVer = Mid(MiVersion, 1, 2) & Format(Nve, "0000")

        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & NvaVer & " " & Datos_Catalogo_Usuario, False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & NvaVer & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then
            On Error Resume Next
        End If
        ' After this column is added, the check below rebuilds views only when SELECT TOP 1 on
        ' DPCPREP returns a row, that is, only when the table is not empty.
        Sql(Arregla_Sql("ALTER TABLE DPCPREP ADD OPEDPCPREP CHAR(10)"), "", False, True)

        ' ---------------------------------
        ' PARCHE LOCALIZADO EN UN CLIENTE
        ' ---------------------------------

        If Sel("SELECT TOP 1 * FROM DPCPREP", "", "", False, False, "", "", False).Tables(0).Rows.Count > 0 Then Version8.Views()

        MiVersion = NvaVer
        Sql("UPDATE VERSION SET VER = '" & NvaVer & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & NvaVer & " actualizada"
        Application.DoEvents()
    End Sub

    Public Sub Version_1164_1165()
        Dim NvaVer As String
        Dim Nve As Integer

        Nve = Val(Mid(MiVersion, 3, 4)) + 1

        NvaVer = Mid(MiVersion, 1, 2) & Format(Nve, "0000")

        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & NvaVer & " " & Datos_Catalogo_Usuario, False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & NvaVer & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then
            On Error Resume Next
        End If

        ' ---------------------------------
        ' PARCHE LOCALIZADO EN UN CLIENTE
        ' ---------------------------------

        Sql(Arregla_Sql("ALTER TABLE DPK ADD PR1SCRDPK DECIMAL(19,6)"), "", False, True)
        ' Along with PR1SCRDPK above, DECIMAL(19,6) allows up to 13 digits before the point and 6
        ' after it. This step does not rebuild views.
        Sql(Arregla_Sql("ALTER TABLE DPK ADD PR2SCRDPK DECIMAL(19,6)"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE DPK ADD ARTSCRDPK VARCHAR(15)"), "", False, True)

        MiVersion = NvaVer
        Sql("UPDATE VERSION SET VER = '" & NvaVer & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & NvaVer & " actualizada"
        Application.DoEvents()
    End Sub

    Public Sub Version_1163_1164()
        Dim NvaVer As String
        Dim Nve As Integer

        Nve = Val(Mid(MiVersion, 3, 4)) + 1

        NvaVer = Mid(MiVersion, 1, 2) & Format(Nve, "0000")

        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & NvaVer & " " & Datos_Catalogo_Usuario, False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & NvaVer & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then
            On Error Resume Next
        End If

        ' ---------------------------------
        ' PARCHE LOCALIZADO EN UN CLIENTE
        ' ---------------------------------

        Sql(Arregla_Sql("ALTER TABLE CFC ADD VFQRCFC IMAGE"), "", False, True)
        ' Along with VFQRCFC above, these CFC columns are read by the VI_VF view that
        ' Version_1173_1174 creates. CHAR(64) pads shorter stored values with trailing spaces.
        Sql(Arregla_Sql("ALTER TABLE CFC ADD VFHUECFC CHAR(64)"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE CFC ADD VFHANTCFC CHAR(64)"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE CFC ADD VFESTCFC CHAR(2)"), "", False, True)

        ' Views are rebuilt only after all four CFC columns have been added.
        Version8.Views()
        MiVersion = NvaVer
        Sql("UPDATE VERSION SET VER = '" & NvaVer & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & NvaVer & " actualizada"
        Application.DoEvents()
    End Sub
End Class
