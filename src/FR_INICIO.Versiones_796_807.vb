' Upgrades the database schema one step at a time: each public method raises the stored version
' number by one and adds or changes columns along the way. Every method follows the same path. It
' derives the next version from MiVersion, writes MiVersion with an X in front into the VERSION
' table, and shows progress on the Abriendo label. It then runs its ALTER TABLE statements through
' Arregla_Sql and SQL, and finally sets MiVersion and the VERSION row to the new value. Because
' each step reads MiVersion as the previous step left it, the methods must run in ascending order,
' each starting where the one before ended.
Partial Public Class FR_INICIO
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Adds six CHAR(1) columns and one INT column to ARA, all declared without NOT NULL or
    ''' DEFAULT.
    ''' </summary>
    Public Sub Version_806_807()
        Dim NewVersion As String
        Dim MiV As Integer
        Dim SC As String
        Dim BD As String
        ' Characters 3 to 5 of MiVersion are read as a number and incremented, while the first two
        ' characters are kept as a prefix. For a value such as "ab806", Mid$ gives "806", MiV
        ' becomes 807 and NewVersion becomes "ab807". Val returns 0 for text that is not numeric,
        ' which would give "001". A value of "999" would give "1000", making the version one
        ' character longer.
        MiV = Val(Mid$(MiVersion, 3, 3)) + 1
        NewVersion = Mid$(MiVersion, 1, 2) & Format(MiV, "000")
        ' The current version is stored with an X in front before any schema change runs. If the
        ' method stops part way, the VERSION row holds neither the old plain value nor the new
        ' one.
        SC = "UPDATE VERSION SET VER = 'X" & MiVersion & "'"
        BD = ""
        ' This VERSION update goes straight to SQL, while the ALTER statements below pass through
        ' Arregla_Sql first. The empty BD argument matches the literal "" that every later call
        ' passes.
        SQL(SC, BD, False, True)
        Depura("Actualizando versión " & MiVersion & " a " & NewVersion & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & NewVersion & ". Espere..."
        ' The wait cursor and DoEvents let the form repaint the new label text before the
        ' statements below run on this same thread.
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        ' Errors are ignored from here on only when Iniciando7 is True. In that case a failed
        ' ALTER, such as one for a column that already exists, is skipped and the method still
        ' records the new version. When Iniciando7 is False, the first error leaves the method
        ' with the X-prefixed version still stored.
        If Iniciando7 Then On Error Resume Next
        SC = "ALTER TABLE ARA ADD HIESUFARA CHAR(1)"
        SQL(Arregla_Sql(SC), "", False, True)
        SC = "ALTER TABLE ARA ADD DESRECARA CHAR(1)"
        SQL(Arregla_Sql(SC), "", False, True)
        SC = "ALTER TABLE ARA ADD ORGLEPARA CHAR(1)"
        SQL(Arregla_Sql(SC), "", False, True)
        SC = "ALTER TABLE ARA ADD CONPARARA CHAR(1)"
        SQL(Arregla_Sql(SC), "", False, True)
        SC = "ALTER TABLE ARA ADD ANAMERARA CHAR(1)"
        SQL(Arregla_Sql(SC), "", False, True)
        SC = "ALTER TABLE ARA ADD CERHISARA CHAR(1)"
        SQL(Arregla_Sql(SC), "", False, True)
        SC = "ALTER TABLE ARA ADD NUMPACARA INT"
        SQL(Arregla_Sql(SC), "", False, True)
        ' MiVersion is updated before the closing UPDATE, so the next method in the chain derives
        ' its number from the new value.
        MiVersion = NewVersion
        ' Storing the plain new version replaces the X-prefixed value written at the start; within
        ' this method, no other statement clears it.
        SC = "UPDATE VERSION SET VER = '" & NewVersion & "'"
        SQL(SC, "", False, True)
        Abriendo.Text = "Nueva versión " & NewVersion & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Adds three columns to HPRO: CHAR(3), CHAR(1) and INT, with their definitions chosen by
    ''' database engine.
    ''' </summary>
    Public Sub Version_805_806()
        Dim NewVersion As String
        Dim MiV As Integer
        Dim SC As String
        Dim BD As String
        MiV = Val(Mid$(MiVersion, 3, 3)) + 1
        NewVersion = Mid$(MiVersion, 1, 2) & Format(MiV, "000")
        SC = "UPDATE VERSION SET VER = 'X" & MiVersion & "'"
        BD = ""
        SQL(SC, BD, False, True)
        Depura("Actualizando versión " & MiVersion & " a " & NewVersion & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & NewVersion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next
        ' On SQL Server the columns are NOT NULL with an empty-string or zero default, so existing
        ' rows receive those values. The other branch adds the same three columns as plain
        ' declarations without NOT NULL or DEFAULT.
        If SqlServer Then
            SC = "ALTER TABLE HPRO ADD DOCHPRO CHAR(3) NOT NULL DEFAULT ''"
            SQL(Arregla_Sql(SC), "", False, True)
            SC = "ALTER TABLE HPRO ADD TIPHPRO CHAR(1) NOT NULL DEFAULT ''"
            SQL(Arregla_Sql(SC), "", False, True)
            SC = "ALTER TABLE HPRO ADD NUMHPRO INT NOT NULL DEFAULT 0"
            SQL(Arregla_Sql(SC), "", False, True)
        Else
            SC = "ALTER TABLE HPRO ADD DOCHPRO CHAR(3)"
            SQL(Arregla_Sql(SC), "", False, True)
            SC = "ALTER TABLE HPRO ADD TIPHPRO CHAR(1)"
            SQL(Arregla_Sql(SC), "", False, True)
            SC = "ALTER TABLE HPRO ADD NUMHPRO INT"
            SQL(Arregla_Sql(SC), "", False, True)
        End If
        MiVersion = NewVersion
        SC = "UPDATE VERSION SET VER = '" & NewVersion & "'"
        SQL(SC, "", False, True)
        Abriendo.Text = "Nueva versión " & NewVersion & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Adds one column to DAC and otherwise repeats the same version bookkeeping as the other
    ''' steps.
    ''' </summary>
    Public Sub Version_804_805()
        Dim NewVersion As String
        Dim MiV As Integer
        Dim SC As String
        Dim BD As String
        MiV = Val(Mid$(MiVersion, 3, 3)) + 1
        NewVersion = Mid$(MiVersion, 1, 2) & Format(MiV, "000")
        SC = "UPDATE VERSION SET VER = 'X" & MiVersion & "'"
        BD = ""
        SQL(SC, BD, False, True)
        Depura("Actualizando versión " & MiVersion & " a " & NewVersion & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & NewVersion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next
        ' DECIMAL is written without precision or scale, so the column takes the engine's default
        ' precision and scale.
        SC = "ALTER TABLE DAC ADD RECANDAC DECIMAL"
        SQL(Arregla_Sql(SC), "", False, True)
        MiVersion = NewVersion
        SC = "UPDATE VERSION SET VER = '" & NewVersion & "'"
        SQL(SC, "", False, True)
        Abriendo.Text = "Nueva versión " & NewVersion & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Adds one column each to DAC, PRO and ENV.
    ''' </summary>
    Public Sub Version_803_804()
        Dim NewVersion As String
        Dim MiV As Integer
        Dim SC As String
        Dim BD As String
        MiV = Val(Mid$(MiVersion, 3, 3)) + 1
        NewVersion = Mid$(MiVersion, 1, 2) & Format(MiV, "000")
        SC = "UPDATE VERSION SET VER = 'X" & MiVersion & "'"
        BD = ""
        SQL(SC, BD, False, True)
        Depura("Actualizando versión " & MiVersion & " a " & NewVersion & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & NewVersion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next
        ' Each statement is sent separately. When errors are ignored, a failure on one table does
        ' not stop the others from being altered.
        SC = "ALTER TABLE DAC ADD LOTPRODAC VARCHAR(20)"
        SQL(Arregla_Sql(SC), "", False, True)
        SC = "ALTER TABLE PRO ADD CLIPRO VARCHAR(15)"
        SQL(Arregla_Sql(SC), "", False, True)
        SC = "ALTER TABLE ENV ADD ABRENV VARCHAR(10)"
        SQL(Arregla_Sql(SC), "", False, True)
        MiVersion = NewVersion
        SC = "UPDATE VERSION SET VER = '" & NewVersion & "'"
        SQL(SC, "", False, True)
        Abriendo.Text = "Nueva versión " & NewVersion & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Adds columns to DPC and TC1 and widens an existing AEA column.
    ''' </summary>
    Public Sub Version_802_803()
        Dim NewVersion As String
        Dim MiV As Integer
        Dim SC As String
        Dim BD As String
        MiV = Val(Mid$(MiVersion, 3, 3)) + 1
        NewVersion = Mid$(MiVersion, 1, 2) & Format(MiV, "000")
        SC = "UPDATE VERSION SET VER = 'X" & MiVersion & "'"
        BD = ""
        SQL(SC, BD, False, True)
        Depura("Actualizando versión " & MiVersion & " a " & NewVersion & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & NewVersion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next
        SC = "ALTER TABLE DPC ADD LOTPRODPC VARCHAR(20)"
        SQL(Arregla_Sql(SC), "", False, True)
        ' Unlike the additions around it, this statement redefines the existing DESAEA column as
        ' VARCHAR(65) instead of adding a new one.
        SC = "ALTER TABLE AEA ALTER COLUMN DESAEA VARCHAR(65)"
        SQL(Arregla_Sql(SC), "", False, True)
        SC = "ALTER TABLE TC1 ADD PVPTC1 CHAR(1)"
        SQL(Arregla_Sql(SC), "", False, True)

        MiVersion = NewVersion
        SC = "UPDATE VERSION SET VER = '" & NewVersion & "'"
        SQL(SC, "", False, True)
        Abriendo.Text = "Nueva versión " & NewVersion & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' The largest step in this file: eleven statements across ten tables.
    ''' </summary>
    Public Sub Version_801_802()
        Dim NewVersion As String
        Dim MiV As Integer
        Dim SC As String
        Dim BD As String
        MiV = Val(Mid$(MiVersion, 3, 3)) + 1
        NewVersion = Mid$(MiVersion, 1, 2) & Format(MiV, "000")
        SC = "UPDATE VERSION SET VER = 'X" & MiVersion & "'"
        BD = ""
        SQL(SC, BD, False, True)
        Depura("Actualizando versión " & MiVersion & " a " & NewVersion & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & NewVersion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next
        ' The same TASA column pattern is added to eight tables, DRC, DPC, DAC, DFC, DRP, DPP, DAP
        ' and DFP, each as DECIMAL with no precision. CLI and ART follow with their own columns.
        SC = "ALTER TABLE DRC ADD TASADRC DECIMAL"
        SQL(Arregla_Sql(SC), "", False, True)
        SC = "ALTER TABLE DPC ADD TASADPC DECIMAL"
        SQL(Arregla_Sql(SC), "", False, True)
        SC = "ALTER TABLE DAC ADD TASADAC DECIMAL"
        SQL(Arregla_Sql(SC), "", False, True)
        SC = "ALTER TABLE DFC ADD TASADFC DECIMAL"
        SQL(Arregla_Sql(SC), "", False, True)
        SC = "ALTER TABLE DRP ADD TASADRP DECIMAL"
        SQL(Arregla_Sql(SC), "", False, True)
        SC = "ALTER TABLE DPP ADD TASADPP DECIMAL"
        SQL(Arregla_Sql(SC), "", False, True)
        SC = "ALTER TABLE DAP ADD TASADAP DECIMAL"
        SQL(Arregla_Sql(SC), "", False, True)
        SC = "ALTER TABLE DFP ADD TASADFP DECIMAL"
        SQL(Arregla_Sql(SC), "", False, True)
        SC = "ALTER TABLE CLI ADD TIPDEFCLI CHAR(1)"
        SQL(Arregla_Sql(SC), "", False, True)
        ' ART receives two separate DECIMAL columns, one with CLI and one with PRO in its name.
        SC = "ALTER TABLE ART ADD TASACLIART DECIMAL"
        SQL(Arregla_Sql(SC), "", False, True)
        SC = "ALTER TABLE ART ADD TASAPROART DECIMAL"
        SQL(Arregla_Sql(SC), "", False, True)
        MiVersion = NewVersion
        SC = "UPDATE VERSION SET VER = '" & NewVersion & "'"
        SQL(SC, "", False, True)
        Abriendo.Text = "Nueva versión " & NewVersion & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Adds a CHAR(3), a CHAR(1) and an INTEGER column to DHO.
    ''' </summary>
    Public Sub Version_800_801()
        Dim NewVersion As String
        Dim MiV As Integer
        Dim SC As String
        Dim BD As String
        MiV = Val(Mid$(MiVersion, 3, 3)) + 1
        NewVersion = Mid$(MiVersion, 1, 2) & Format(MiV, "000")
        SC = "UPDATE VERSION SET VER = 'X" & MiVersion & "'"
        BD = ""
        SQL(SC, BD, False, True)
        Depura("Actualizando versión " & MiVersion & " a " & NewVersion & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & NewVersion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next
        SC = "ALTER TABLE DHO ADD DOCCAPDHO CHAR(3)"
        SQL(Arregla_Sql(SC), "", False, True)
        SC = "ALTER TABLE DHO ADD TIPCAPDHO CHAR(1)"
        SQL(Arregla_Sql(SC), "", False, True)
        ' INTEGER is spelled out here, where the other steps write INT.
        SC = "ALTER TABLE DHO ADD NUMCAPDHO INTEGER"
        SQL(Arregla_Sql(SC), "", False, True)
        MiVersion = NewVersion
        SC = "UPDATE VERSION SET VER = '" & NewVersion & "'"
        SQL(SC, "", False, True)
        Abriendo.Text = "Nueva versión " & NewVersion & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Adds the same VARCHAR(15) column pattern to DRP, DPP, DAP and DFP.
    ''' </summary>
    Public Sub Version_799_800()
        Dim NewVersion As String
        Dim MiV As Integer
        Dim SC As String
        Dim BD As String
        MiV = Val(Mid$(MiVersion, 3, 3)) + 1
        NewVersion = Mid$(MiVersion, 1, 2) & Format(MiV, "000")
        SC = "UPDATE VERSION SET VER = 'X" & MiVersion & "'"
        BD = ""
        SQL(SC, BD, False, True)
        Depura("Actualizando versión " & MiVersion & " a " & NewVersion & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & NewVersion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next
        ' These columns get the width of 15 that Version_797_798 gives DIEORD.ORDDIEORD.
        SC = "ALTER TABLE DRP ADD ORDDIEDRP VARCHAR(15)"
        SQL(Arregla_Sql(SC), "", False, True)
        SC = "ALTER TABLE DPP ADD ORDDIEDPP VARCHAR(15)"
        SQL(Arregla_Sql(SC), "", False, True)
        SC = "ALTER TABLE DAP ADD ORDDIEDAP VARCHAR(15)"
        SQL(Arregla_Sql(SC), "", False, True)
        SC = "ALTER TABLE DFP ADD ORDDIEDFP VARCHAR(15)"
        SQL(Arregla_Sql(SC), "", False, True)
        MiVersion = NewVersion
        SC = "UPDATE VERSION SET VER = '" & NewVersion & "'"
        SQL(SC, "", False, True)
        Abriendo.Text = "Nueva versión " & NewVersion & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Adds five columns to DIEORD: two INT, one DATE and two MEMO.
    ''' </summary>
    Public Sub Version_798_799()
        Dim NewVersion As String
        Dim MiV As Integer
        Dim SC As String
        Dim BD As String
        MiV = Val(Mid$(MiVersion, 3, 3)) + 1
        NewVersion = Mid$(MiVersion, 1, 2) & Format(MiV, "000")
        SC = "UPDATE VERSION SET VER = 'X" & MiVersion & "'"
        BD = ""
        SQL(SC, BD, False, True)
        Depura("Actualizando versión " & MiVersion & " a " & NewVersion & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & NewVersion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next
        SC = "ALTER TABLE DIEORD ADD RESDIEORD INT"
        SQL(Arregla_Sql(SC), "", False, True)
        SC = "ALTER TABLE DIEORD ADD JEFDIEORD INT"
        SQL(Arregla_Sql(SC), "", False, True)
        SC = "ALTER TABLE DIEORD ADD FPDIEORD DATE"
        SQL(Arregla_Sql(SC), "", False, True)
        ' Among these steps, this one alone declares MEMO columns, and the text goes through
        ' Arregla_Sql like every other ALTER.
        SC = "ALTER TABLE DIEORD ADD OPSDIEORD MEMO"
        SQL(Arregla_Sql(SC), "", False, True)
        SC = "ALTER TABLE DIEORD ADD DOCDIEORD MEMO"
        SQL(Arregla_Sql(SC), "", False, True)

        MiVersion = NewVersion
        SC = "UPDATE VERSION SET VER = '" & NewVersion & "'"
        SQL(SC, "", False, True)
        Abriendo.Text = "Nueva versión " & NewVersion & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Contains a single statement, which changes an existing column rather than adding one.
    ''' </summary>
    Public Sub Version_797_798()
        Dim NewVersion As String
        Dim MiV As Integer
        Dim SC As String
        Dim BD As String
        MiV = Val(Mid$(MiVersion, 3, 3)) + 1
        NewVersion = Mid$(MiVersion, 1, 2) & Format(MiV, "000")
        SC = "UPDATE VERSION SET VER = 'X" & MiVersion & "'"
        BD = ""
        SQL(SC, BD, False, True)
        Depura("Actualizando versión " & MiVersion & " a " & NewVersion & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & NewVersion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next
        ' Redefines ORDDIEORD as VARCHAR(15) NOT NULL. On an engine that refuses the change, for
        ' example because existing rows hold NULL in that column, the failure is skipped only when
        ' Iniciando7 is True.
        SC = "ALTER TABLE DIEORD ALTER COLUMN ORDDIEORD VARCHAR(15) NOT NULL"
        SQL(Arregla_Sql(SC), "", False, True)
        MiVersion = NewVersion
        SC = "UPDATE VERSION SET VER = '" & NewVersion & "'"
        SQL(SC, "", False, True)
        Abriendo.Text = "Nueva versión " & NewVersion & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Adds a CHAR(1) column, with a definition that depends on the engine, and two DATE columns to
    ''' DIEORD.
    ''' </summary>
    Public Sub Version_796_797()
        Dim NewVersion As String
        Dim MiV As Integer
        Dim SC As String
        Dim BD As String
        MiV = Val(Mid$(MiVersion, 3, 3)) + 1
        NewVersion = Mid$(MiVersion, 1, 2) & Format(MiV, "000")
        SC = "UPDATE VERSION SET VER = 'X" & MiVersion & "'"
        BD = ""
        SQL(SC, BD, False, True)
        Depura("Actualizando versión " & MiVersion & " a " & NewVersion & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & NewVersion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next
        ' Only the SQL Server branch makes ESTDIEORD NOT NULL with the default 'P', so existing
        ' rows there receive 'P'. The other branch adds the column without NOT NULL or DEFAULT.
        If SqlServer Then
            SC = "ALTER TABLE DIEORD ADD ESTDIEORD CHAR(1) NOT NULL DEFAULT 'P'" 'PENDIENTE
            SQL(Arregla_Sql(SC), "", False, True)
        Else
            SC = "ALTER TABLE DIEORD ADD ESTDIEORD CHAR(1)"
            SQL(Arregla_Sql(SC), "", False, True)
        End If
        ' The two DATE columns are added after the branch, so both engines get the same
        ' definitions.
        SC = "ALTER TABLE DIEORD ADD FIDIEORD DATE"
        SQL(Arregla_Sql(SC), "", False, True)
        SC = "ALTER TABLE DIEORD ADD FFDIEORD DATE"
        SQL(Arregla_Sql(SC), "", False, True)
        MiVersion = NewVersion
        SC = "UPDATE VERSION SET VER = '" & NewVersion & "'"
        SQL(SC, "", False, True)
        Abriendo.Text = "Nueva versión " & NewVersion & " actualizada"
        Application.DoEvents()
    End Sub

End Class
