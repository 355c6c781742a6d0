' Each method moves the database schema forward by exactly one version step and records the new
' number. Every method follows the same sequence. It first flags the stored version with a leading
' X and shows progress on the Abriendo label. It then runs its schema statements through Sql, and
' finally updates MiVersion and the VERSION table together. The new number is computed from the
' shared MiVersion rather than taken from the method name, so the methods only produce correct
' numbers when called one after another in ascending order.
Imports CrystalDecisions
Imports CrystalDecisions.Shared
Imports CrystalDecisions.CrystalReports
Partial Public Class FR_INICIO
    Inherits System.Windows.Forms.Form

    Public Sub Version_183_184()
        Dim nvaver, so As String
        Dim numver As Integer
        ' Takes characters 3–5 of MiVersion as the step number and adds one. For example, "01183"
        ' gives Val("183") + 1 = 184, and nvaver becomes "01" & "184" = "01184". If those
        ' characters are not numeric, Val returns 0 and the result is step 001.
        numver = Val(Mid(MiVersion, 3, 3)) + 1
        nvaver = Mid(MiVersion, 1, 2) & Format(numver, "000")
        ' Stores the current version with an X prefix before any schema change. If the run stops
        ' before the final UPDATE, the table is left holding this flagged value instead of a plain
        ' version string.
        so = "UPDATE VERSION SET VER = 'X" & MiVersion & "'"
        Sql(so, "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & nvaver & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & nvaver & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        ' Lets the form repaint the label and wait cursor before the schema statements run.
        Application.DoEvents()
        ' Errors are skipped only while iniciando7 is true, so a failed statement (such as adding
        ' a column that already exists) does not stop the step. Otherwise an error leaves the
        ' method before the new version is written, and the X-flagged value stays in place.
        If iniciando7 Then On Error Resume Next
        ' INICIO VERSIÓN  184
        so = "ALTER TABLE CFA ALTER COLUMN TXTCFA MEMO"
        ' Schema statements pass through Arregla_Sql before execution, whereas the VERSION updates
        ' are sent to Sql unchanged.
        Sql(Arregla_Sql(so), "", False, True)
        ' Adds five numbered DECIMAL columns to FPA. Matching CHAR(1) and INT columns with the
        ' same 1–5 numbering follow, giving three parallel groups of five.
        so = "ALTER TABLE FPA ADD PVT1FPA DECIMAL"
        Sql(Arregla_Sql(so), "", False, True)
        so = "ALTER TABLE FPA ADD PVT2FPA DECIMAL"
        Sql(Arregla_Sql(so), "", False, True)
        so = "ALTER TABLE FPA ADD PVT3FPA DECIMAL"
        Sql(Arregla_Sql(so), "", False, True)
        so = "ALTER TABLE FPA ADD PVT4FPA DECIMAL"
        Sql(Arregla_Sql(so), "", False, True)
        so = "ALTER TABLE FPA ADD PVT5FPA DECIMAL"
        Sql(Arregla_Sql(so), "", False, True)
        ' Second group of the FPA set: the single-character columns numbered 1 to 5.
        so = "ALTER TABLE FPA ADD EVT1FPA CHAR(1)"
        Sql(Arregla_Sql(so), "", False, True)
        so = "ALTER TABLE FPA ADD EVT2FPA CHAR(1)"
        Sql(Arregla_Sql(so), "", False, True)
        so = "ALTER TABLE FPA ADD EVT3FPA CHAR(1)"
        Sql(Arregla_Sql(so), "", False, True)
        so = "ALTER TABLE FPA ADD EVT4FPA CHAR(1)"
        Sql(Arregla_Sql(so), "", False, True)
        so = "ALTER TABLE FPA ADD EVT5FPA CHAR(1)"
        Sql(Arregla_Sql(so), "", False, True)
        ' Third group of the FPA set: the integer columns numbered 1 to 5.
        so = "ALTER TABLE FPA ADD DVT1FPA INT"
        Sql(Arregla_Sql(so), "", False, True)
        so = "ALTER TABLE FPA ADD DVT2FPA INT"
        Sql(Arregla_Sql(so), "", False, True)
        so = "ALTER TABLE FPA ADD DVT3FPA INT"
        Sql(Arregla_Sql(so), "", False, True)
        so = "ALTER TABLE FPA ADD DVT4FPA INT"
        Sql(Arregla_Sql(so), "", False, True)
        so = "ALTER TABLE FPA ADD DVT5FPA INT"
        Sql(Arregla_Sql(so), "", False, True)
        ' MiVersion is updated before the next step method runs, because that method derives its
        ' own target number from it.
        MiVersion = nvaver
        ' Replaces the X-flagged value written at the start with the plain new version, marking
        ' this step as complete.
        Sql("UPDATE VERSION SET VER = '" & nvaver & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & nvaver & " actualizada"
        Application.DoEvents()
    End Sub
    Public Sub Version_182_183()
        Dim nvaver, so As String
        Dim numver As Integer
        numver = Val(Mid(MiVersion, 3, 3)) + 1
        nvaver = Mid(MiVersion, 1, 2) & Format(numver, "000")
        so = "UPDATE VERSION SET VER = 'X" & MiVersion & "'"
        Sql(so, "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & nvaver & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & nvaver & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If iniciando7 Then On Error Resume Next
        ' INICIO VERSIÓN  183
        so = "ALTER TABLE MODE ADD INVMODE CHAR(1)"
        Sql(Arregla_Sql(so), "", False, True)
        ' Sets every existing MODE row to 'N', so the new column holds a value on rows created
        ' before this step.
        so = "UPDATE MODE SET INVMODE = 'N'"
        Sql(Arregla_Sql(so), "", False, True)
        ' Same completion sequence as the other steps: memory first, then the stored version, then
        ' the status label.
        MiVersion = nvaver
        Sql("UPDATE VERSION SET VER = '" & nvaver & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & nvaver & " actualizada"
        Application.DoEvents()
    End Sub
    Public Sub Version_181_182()
        Dim nvaver, so As String
        Dim numver As Integer
        numver = Val(Mid(MiVersion, 3, 3)) + 1
        nvaver = Mid(MiVersion, 1, 2) & Format(numver, "000")
        so = "UPDATE VERSION SET VER = 'X" & MiVersion & "'"
        Sql(so, "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & nvaver & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & nvaver & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If iniciando7 Then On Error Resume Next
        ' INICIO VERSIÓN  182
        so = "CREATE TABLE ROY ( ARTROY CHAR(15), " & _
             " AGEROY INT, " & _
             "IMPROY DECIMAL )" & _
             " "
        ' Creates ROY with an article code, an integer key and a decimal amount.
        Sql(Arregla_Sql(so), "", False, True)
        ' The unique index allows at most one ROY row for each ARTROY/AGEROY pair. This statement
        ' goes straight to Sql with bracketed names and does not pass through Arregla_Sql.
        Sql("CREATE UNIQUE INDEX [I_ROY] ON [ROY]([ARTROY],[AGEROY])", "", False, True)
        ' Adds a single-character column to AGC. The statements after it add the same three
        ' DECIMAL columns (PesoN, PesoB, Volumen) to four tables ending in c and then to four
        ' tables ending in p.
        so = "ALTER TABLE AGC ADD MODAGC CHAR(1)"
        Sql(Arregla_Sql(so), "", False, True)
        ' The PesoN column is added to Crc, Cpc, Cac and Cfc.
        so = "ALTER TABLE Crc ADD PesoNCrc DECIMAL"
        Sql(Arregla_Sql(so), "", False, True)
        so = "ALTER TABLE Cpc ADD PesoNCpc DECIMAL"
        Sql(Arregla_Sql(so), "", False, True)
        so = "ALTER TABLE Cac ADD PesoNCac DECIMAL"
        Sql(Arregla_Sql(so), "", False, True)
        so = "ALTER TABLE Cfc ADD PesoNCfc DECIMAL"
        Sql(Arregla_Sql(so), "", False, True)
        ' The PesoB column is added to the same four c-tables.
        so = "ALTER TABLE Crc ADD PesoBCrc DECIMAL"
        Sql(Arregla_Sql(so), "", False, True)
        so = "ALTER TABLE Cpc ADD PesoBCpc DECIMAL"
        Sql(Arregla_Sql(so), "", False, True)
        so = "ALTER TABLE Cac ADD PesoBCac DECIMAL"
        Sql(Arregla_Sql(so), "", False, True)
        so = "ALTER TABLE Cfc ADD PesoBCfc DECIMAL"
        Sql(Arregla_Sql(so), "", False, True)
        ' The Volumen column is added to the same four c-tables.
        so = "ALTER TABLE Crc ADD VolumenCrc DECIMAL"
        Sql(Arregla_Sql(so), "", False, True)
        so = "ALTER TABLE Cpc ADD VolumenCpc DECIMAL"
        Sql(Arregla_Sql(so), "", False, True)
        so = "ALTER TABLE Cac ADD VolumenCac DECIMAL"
        Sql(Arregla_Sql(so), "", False, True)
        so = "ALTER TABLE Cfc ADD VolumenCfc DECIMAL"
        Sql(Arregla_Sql(so), "", False, True)
        ' The same three columns are repeated for the p-tables Crp, Cpp, Cap and Cfp, each column
        ' name ending with its table's name.
        so = "ALTER TABLE Crp ADD PesoNCrp DECIMAL"
        Sql(Arregla_Sql(so), "", False, True)
        so = "ALTER TABLE Cpp ADD PesoNCpp DECIMAL"
        Sql(Arregla_Sql(so), "", False, True)
        so = "ALTER TABLE Cap ADD PesoNCap DECIMAL"
        Sql(Arregla_Sql(so), "", False, True)
        so = "ALTER TABLE Cfp ADD PesoNCfp DECIMAL"
        Sql(Arregla_Sql(so), "", False, True)
        so = "ALTER TABLE Crp ADD PesoBCrp DECIMAL"
        Sql(Arregla_Sql(so), "", False, True)
        so = "ALTER TABLE Cpp ADD PesoBCpp DECIMAL"
        Sql(Arregla_Sql(so), "", False, True)
        so = "ALTER TABLE Cap ADD PesoBCap DECIMAL"
        Sql(Arregla_Sql(so), "", False, True)
        so = "ALTER TABLE Cfp ADD PesoBCfp DECIMAL"
        Sql(Arregla_Sql(so), "", False, True)
        so = "ALTER TABLE Crp ADD VolumenCrp DECIMAL"
        Sql(Arregla_Sql(so), "", False, True)
        so = "ALTER TABLE Cpp ADD VolumenCpp DECIMAL"
        Sql(Arregla_Sql(so), "", False, True)
        so = "ALTER TABLE Cap ADD VolumenCap DECIMAL"
        Sql(Arregla_Sql(so), "", False, True)
        so = "ALTER TABLE Cfp ADD VolumenCfp DECIMAL"
        Sql(Arregla_Sql(so), "", False, True)
        ' The stored version only advances after all table changes above have been attempted.
        MiVersion = nvaver
        Sql("UPDATE VERSION SET VER = '" & nvaver & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & nvaver & " actualizada"
        Application.DoEvents()
    End Sub
    Public Sub Version_180_181()
        Dim nvaver, so As String
        Dim numver As Integer
        numver = Val(Mid(MiVersion, 3, 3)) + 1
        nvaver = Mid(MiVersion, 1, 2) & Format(numver, "000")
        so = "UPDATE VERSION SET VER = 'X" & MiVersion & "'"
        Sql(so, "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & nvaver & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & nvaver & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If iniciando7 Then On Error Resume Next
        ' INICIO VERSIÓN  181
        so = "ALTER TABLE DORTE ADD ETIDORTE CHAR(1)"
        Sql(Arregla_Sql(so), "", False, True)
        ' The completion sequence matches the other steps, so the following step method reads the
        ' new MiVersion.
        MiVersion = nvaver
        Sql("UPDATE VERSION SET VER = '" & nvaver & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & nvaver & " actualizada"
        Application.DoEvents()
    End Sub
    Public Sub Version_179_180()
        Dim nvaver, so As String
        Dim numver As Integer
        numver = Val(Mid(MiVersion, 3, 3)) + 1
        nvaver = Mid(MiVersion, 1, 2) & Format(numver, "000")
        so = "UPDATE VERSION SET VER = 'X" & MiVersion & "'"
        Sql(so, "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & nvaver & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & nvaver & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If iniciando7 Then On Error Resume Next
        ' INICIO VERSIÓN  180
        so = "ALTER TABLE MODE ADD CO11MODE CHAR(25)"
        Sql(Arregla_Sql(so), "", False, True)
        so = "ALTER TABLE MODE ADD CO12MODE CHAR(25)"
        Sql(Arregla_Sql(so), "", False, True)
        so = "ALTER TABLE MODE ADD CO21MODE CHAR(25)"
        Sql(Arregla_Sql(so), "", False, True)
        so = "ALTER TABLE MODE ADD CO22MODE CHAR(25)"
        Sql(Arregla_Sql(so), "", False, True)
        so = "ALTER TABLE MODE ADD CO31MODE CHAR(25)"
        Sql(Arregla_Sql(so), "", False, True)
        so = "ALTER TABLE MODE ADD CO32MODE CHAR(25)"
        Sql(Arregla_Sql(so), "", False, True)
        ' MiVersion and VERSION are updated together, as in every step.
        MiVersion = nvaver
        Sql("UPDATE VERSION SET VER = '" & nvaver & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & nvaver & " actualizada"
        Application.DoEvents()
    End Sub
    Public Sub Version_178_179()
        Dim nvaver, so As String
        Dim numver As Integer
        numver = Val(Mid(MiVersion, 3, 3)) + 1
        nvaver = Mid(MiVersion, 1, 2) & Format(numver, "000")
        so = "UPDATE VERSION SET VER = 'X" & MiVersion & "'"
        Sql(so, "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & nvaver & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & nvaver & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If iniciando7 Then On Error Resume Next
        ' Drops TXT before creating TXD. Under skipped errors, a TXT table that is already gone
        ' does not stop the step.
        so = "DROP TABLE TXT"
        Sql(Arregla_Sql(so), "", False, True)
        ' TXD pairs a ten-character code with a MEMO text column.
        so = "CREATE TABLE TXD ( CODTXD CHAR(10), " & _
             " TXDTXD MEMO )" & _
             " "
        Sql(Arregla_Sql(so), "", False, True)
        ' The unique index on CODTXD allows at most one text row per code.
        Sql("CREATE UNIQUE INDEX [I_TXD] ON [TXD]([CODTXD])", "", False, True)
        MiVersion = nvaver
        ' Clears the X flag by writing the new version, ending this step.
        Sql("UPDATE VERSION SET VER = '" & nvaver & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & nvaver & " actualizada"
        Application.DoEvents()
    End Sub
End Class
